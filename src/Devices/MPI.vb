' Connects the BRP device interface to a CAN adapter through the IXXAT VCI library. Open takes the
' first installed VCI device and opens a channel and a controller on the socket number. It then
' starts a background thread that queues every received frame whose identifier equals Receiver.
' WriteCAN builds 8-byte frames addressed to Tester and sends them through the shared writer, then
' polls the queue through ReadCAN and InData for the reply. The VCI objects, the thread and the
' receive event are Shared, so all instances use the same channel. Close stops the thread and
' disposes those objects, while Restart only reinitialises the controller line.
Imports Ixxat.Vci3
Imports Ixxat.Vci3.Bal
Imports Ixxat.Vci3.Bal.Can
Imports System.Threading

Namespace Devices
Friend Class MPI  'IXXAT CAN Devices
    Inherits BRP
    Event MsgCAN(ByVal Message As CanMessage)
    'parametry dla ixxat
    Shared mDevice As IVciDevice = Nothing      'Manager urzadzen
    ''' <summary>
    ''' The shared VCI handles below are filled by SelectDevice and InitSocket and released together
    ''' by FinalizeApp.
    ''' </summary>
    Shared mCanCtl As ICanControl = Nothing     'Kontroler CAN
    Shared mCanChn As ICanChannel = Nothing     'Channel CAN
    Shared mWriter As ICanMessageWriter = Nothing   'Writer
    Shared mReader As ICanMessageReader = Nothing   'Reader
    Shared rxThread As Thread
    ''' <summary>
    ''' Stop flag for ReceiveThreadFunc: any nonzero value ends its loop. Open and Close write it
    ''' through Interlocked.
    ''' </summary>
    Dim mMustQuit As Long = 0
    Shared mRxEvent As AutoResetEvent
    'parametry w BRP
    Private mMode As Boolean
    ''' <summary>
    ''' Socket number, converted to a byte for both OpenSocket calls.
    ''' </summary>
    Private mSocket As UInteger = 0
    ''' <summary>
    ''' Standard-identifier acceptance code and mask passed to SetAccFilter by InitSocket and
    ''' Restart.
    ''' </summary>
    Private mFilter As UInteger = 0
    Private mMask As UInteger = 0
    Private mBitRate As CanBitrate = CanBitrate.Cia250KBit
    Private mState As Boolean
    ''' <summary>
    ''' Identifier kept by the receive thread; frames with any other identifier are read and
    ''' dropped.
    ''' </summary>
    Private mReceiver As UInteger
    ''' <summary>
    ''' Hand-off between the receive thread, which adds frames, and InData, which removes them one
    ''' at a time.
    ''' </summary>
    Private mFrames As New Concurrent.ConcurrentQueue(Of CanMessage)
    ''' <summary>
    ''' Frame most recently taken by InData; WriteCAN and ReadLongData parse their replies from it.
    ''' </summary>
    Private mMessage As CanMessage
    Private mErrorCAN As CanError
    Private mTester As UInteger
    Private mBusy As Boolean
    ''' <summary>
    ''' Single frame buffer reused for every frame WriteCAN and ReadLongData send, so any byte a
    ''' frame does not set keeps its value from the previous frame.
    ''' </summary>
    Dim OutData As CanMessage
    ''' <summary>
    ''' Number of extra 10 ms polls in ReadCAN: the default 50 gives 51 polls, about 0.5 s.
    ''' </summary>
    Private mDelay As UInteger = 50
    Private mType As UInteger

    ''' <summary>
    ''' Takes the first device the VCI device manager lists and keeps it in the shared mDevice. It
    ''' returns True when any step throws and False otherwise. The manager, list and enumerator are
    ''' disposed in every case, but mDevice is kept for InitSocket.
    ''' </summary>
    Private Function SelectDevice() As Boolean
        Dim mDevMng As IVciDeviceManager = Nothing     'device manager
        Dim mDevLst As IVciDeviceList = Nothing       'list of VCi devices
        Dim enu As IEnumerator = Nothing           'enumerates devices
        Dim result As Boolean
        Try
            ' get the device manager
            mDevMng = VciServer.GetDeviceManager
            ' get a list of all installed Vci devices
            mDevLst = mDevMng.GetDeviceList
            ' get the enumerator of that list
            enu = mDevLst.GetEnumerator
            ' get the first device (if there is any)
            enu.MoveNext()
            ' get the device from the enumerator (if any)
            mDevice = enu.Current
        Catch ex As Exception
            ' True means failure; Open turns it into an exception.
            result = True
        Finally
            DisposeVciObject(mDevMng)
            DisposeVciObject(mDevLst)
            DisposeVciObject(enu)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Opens the bus access layer of mDevice, then the channel and the controller on mSocket. The
    ''' channel is initialised, given a reader with its event and a writer, and activated before the
    ''' controller line is started with mBitRate and the filter. Returns True if any step throws;
    ''' objects opened before the failure stay in the shared fields.
    ''' </summary>
    Private Function InitSocket() As Boolean
        Dim mBalObj As IBalObject = Nothing        'BalObject
        Dim result As Boolean
        Try
            ' Open a Bus Access Layer (Bal)
            mBalObj = mDevice.OpenBusAccessLayer
            ' Open a CAN channel
            mCanChn = mBalObj.OpenSocket(CByte(mSocket), GetType(ICanChannel))
            ' Initialize the channel
            mCanChn.Initialize(1024, 128, False)
            'Create a message reader
            mReader = mCanChn.GetMessageReader()
            ' Set reader threshold for event signaling
            mReader.Threshold = 1
            ' Allocate an AutoResetEvent and assign it to the reader
            mRxEvent = New AutoResetEvent(False)
            ' With a threshold of 1 the event is signalled when a frame arrives; frames that arrive
            ' together wake ReceiveThreadFunc once, so it reads until the FIFO is empty.
            mReader.AssignEvent(mRxEvent)
            ' Create a message writer
            mWriter = mCanChn.GetMessageWriter
            ' Set writer threshold for event signaling
            mWriter.Threshold = 1
            ' Activate the channel
            mCanChn.Activate()
            ' Open CAN controller (set bit rate etc.)
            mCanCtl = mBalObj.OpenSocket(CByte(mSocket), GetType(ICanControl))
            ' Initialize the controller
            mCanCtl.InitLine(CanOperatingModes.Standard, mBitRate)
            ' Set acceptance filters
            mCanCtl.SetAccFilter(CanFilter.Std, mFilter, mMask)
            ' Start the CAN controller
            mCanCtl.StartLine()
        Catch ex As Exception
            result = True
        Finally
            ' Only the bus access layer is released here; the channel, controller, reader and
            ' writer stay in the shared fields until FinalizeApp.
            DisposeVciObject(mBalObj)
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Logs the time stamp, identifier, length and all eight data bytes to the console, then passes
    ''' the frame to the shared writer.
    ''' </summary>
    Private Shared Sub Write(ByVal CanMsg As CanMessage)
        Console.Write(vbLf & "Time: {0,10} ID: {1,3:X} DLC: {2,1} Data: ", CanMsg.TimeStamp, CanMsg.Identifier, CanMsg.DataLength)
        For i As Int32 = 0 To 7
            Console.Write("{0,2:X} ", CanMsg(i))
        Next i
        mWriter.SendMessage(CanMsg)

    End Sub


    ''' <summary>
    ''' Runs on rxThread until mMustQuit becomes nonzero; the 10 ms timeout lets the flag be checked
    ''' even when no frame arrives. Only data frames that are not remote requests and carry
    ''' mReceiver as identifier are logged and queued. Every other frame is read and discarded.
    ''' </summary>
    Private Sub ReceiveThreadFunc()
        Do
            If mRxEvent.WaitOne(10, False) Then
                Dim Message As CanMessage

                ' Read the messages
                Do While mReader.ReadMessage(Message)

                    ' check the frame type
                    If Message.FrameType = CanMsgFrameType.Data Then

                        If Message.RemoteTransmissionRequest = False Then
                            If (Message.Identifier = mReceiver) Then

                                Console.Write(vbLf & "Time: {0,10} ID: {1,3:X} DLC: {2,1} Data: ", Message.TimeStamp, Message.Identifier, Message.DataLength)
                                For i As Int32 = 0 To 7
                                    Console.Write("{0,2:X} ", Message(i))
                                Next i
                                ' Frames wait in mFrames until InData takes them, so none is
                                ' lost when several arrive before ReadCAN polls.
                                mFrames.Enqueue(Message)
                                ' A pause of 10 ms follows each accepted frame, so a burst of n
                                ' accepted frames takes at least n × 10 ms to drain.
                                Thread.Sleep(10)
                            End If
                        End If
                    End If

                Loop
            End If
        Loop Until mMustQuit <> 0

    End Sub

#Region "Overrides Method"
    ''' <summary>
    ''' Order matters: device, then socket, then State, then a new receive thread on every call. A
    ''' failure throws ApplicationException before State becomes True.
    ''' </summary>
    Public Overrides Sub Open()
        'szukaj interface
        ' SelectDevice returns True on failure.
        If SelectDevice() Then Throw New ApplicationException("No Find Device")

        If InitSocket() Then
            Throw New ApplicationException("No Init Socket")
        End If
        mState = True
        ' Close left mMustQuit set; clear it so the new receive thread keeps running.
        Interlocked.Exchange(mMustQuit, 0)
        rxThread = New Thread(AddressOf ReceiveThreadFunc)
        rxThread.Start()
    End Sub

    ''' <summary>
    ''' Clearing mState first makes WriteCAN stop passing frames to Write.
    ''' </summary>
    Public Overrides Sub Close()
        mState = False
        ' The receive loop checks mMustQuit after each wait, so Join returns within about one 10
        ' ms wait plus any frames being handled.
        Interlocked.Exchange(mMustQuit, 1)

        If Not (IsNothing(rxThread)) Then
            rxThread.Join()
        End If
        ' Disposal comes after Join, so the receive thread no longer uses the reader or the event
        ' when they are released.
        FinalizeApp()
    End Sub
    ''' <summary>
    ''' Restarts only the controller line, keeping the channel, thread and queue. If StopLine
    ''' throws, Restart returns with State left False.
    ''' </summary>
    Public Overrides Sub Restart()
        mState = False
        Try
            mCanCtl.StopLine()
        Catch ex As Exception
            Exit Sub
        End Try
        ' Re-applies mBitRate, mFilter and mMask, so changes made through the properties after
        ' Open take effect here.
        mCanCtl.InitLine(CanOperatingModes.Standard, mBitRate)
        ' Set acceptance filters
        mCanCtl.SetAccFilter(CanFilter.Std, mFilter, mMask)
        mCanCtl.StartLine()
        mState = True
    End Sub
    ''' <summary>
    ''' Disposes the reader and writer before the channel and controller, then the device and the
    ''' event. The shared fields still hold their references afterwards, because DisposeVciObject
    ''' clears only its ByVal parameter.
    ''' </summary>
    Private Shared Sub FinalizeApp()
        ' Dispose all the VCI objects
        DisposeVciObject(mReader)
        DisposeVciObject(mWriter)
        DisposeVciObject(mCanChn)
        DisposeVciObject(mCanCtl)
        DisposeVciObject(mDevice)
        DisposeVciObject(mRxEvent)
    End Sub

    ''' <summary>
    ''' Disposes obj when it implements IDisposable; anything else, including Nothing, is ignored.
    ''' </summary>
    Private Shared Sub DisposeVciObject(ByVal obj As Object)
        If obj IsNot Nothing Then
            Dim Disposable = TryCast(obj, IDisposable)
            If Disposable IsNot Nothing Then
                Disposable.Dispose()
                obj = Nothing
            End If
        End If
    End Sub
    ''' <summary>
    ''' Exposed as text but stored as UInteger, so each get and set converts, and text that is not a
    ''' number throws on set.
    ''' </summary>
    Public Overrides Property Socket() As String
        Get
            Return mSocket
        End Get
        Set(ByVal value As String)
            mSocket = value
        End Set
    End Property

    Public Overrides Property Filter() As UInt32
        Get
            Return mFilter
        End Get
        Set(ByVal value As UInt32)
            mFilter = value
        End Set
    End Property

    Public Overrides Property Mask() As UInt32
        Get
            Return mMask
        End Get
        Set(ByVal value As UInt32)
            mMask = value
        End Set
    End Property

    ''' <summary>
    ''' Only "250" and "500" are recognised: any other text selects 250 kbit/s, and the getter
    ''' reports "250" for any other stored rate. A change takes effect at the next Open or Restart.
    ''' </summary>
    Public Overrides Property BitRate() As String
        Get
            Select Case mBitRate
                Case CanBitrate.Cia250KBit
                    Return "250"
                Case CanBitrate.Cia500KBit
                    Return "500"
                Case Else : Return "250"
            End Select
        End Get
        Set(ByVal value As String)
            Select Case value
                Case "250" : mBitRate = CanBitrate.Cia250KBit
                Case "500" : mBitRate = CanBitrate.Cia500KBit
                Case Else : mBitRate = CanBitrate.Cia250KBit
            End Select
        End Set
    End Property

    Public Overrides ReadOnly Property State() As Boolean
        Get
            Return mState
        End Get
    End Property

    ''' <summary>
    ''' A string hardware id is returned unchanged. Any other id is cast to Guid, and bytes 1 to 8
    ''' of its byte array become characters through Chr. Needs mDevice from a successful Open.
    ''' </summary>
    Public Overrides ReadOnly Property Serial() As String
        Get
            Dim bArr() As Byte
            Dim sRet As String
            If mDevice.UniqueHardwareId.GetType.ToString = "System.String" Then
                sRet = CStr(mDevice.UniqueHardwareId)
            Else
                sRet = ""
                bArr = CType(mDevice.UniqueHardwareId, System.Guid).ToByteArray
                For i As UInt32 = 1 To 8
                    sRet = sRet & Chr(bArr(i))
                Next
            End If
            Return sRet
        End Get
    End Property

    ''' <summary>
    ''' When False, every frame WriteCAN and ReadLongData build or parse carries one extra leading
    ''' byte (the delay argument when sending), which shifts every offset by one.
    ''' </summary>
    Public Overrides Property Mode() As Boolean
        Get
            Return mMode
        End Get
        Set(ByVal value As Boolean)
            mMode = value
        End Set
    End Property

    Public Overrides Property Receiver() As UInt32
        Get
            Return mReceiver
        End Get
        Set(ByVal value As UInt32)
            mReceiver = value
        End Set
    End Property
    Public Overrides Property Tester() As UInt32
        Get
            Return mTester
        End Get
        Set(ByVal value As UInt32)
            mTester = value
        End Set
    End Property
    ''' <summary>
    ''' Reading this property takes the oldest received frame into mMessage and is False when none
    ''' waits, so each received frame is reported once. ReadCAN relies on this.
    ''' </summary>
    Public Overrides ReadOnly Property InData() As Boolean
        Get
            InData = mFrames.TryDequeue(mMessage)
        End Get
    End Property

    Public Overrides ReadOnly Property ErrorCAN() As CanError
        Get
            Return mErrorCAN
        End Get
    End Property

    Public Overrides WriteOnly Property Delay() As UInt32
        Set(ByVal value As UInt32)
            mDelay = value
        End Set
    End Property
    Public Overrides ReadOnly Property Busy() As Boolean
        Get
            Return mBusy
        End Get
    End Property


    ''' <summary>
    ''' Sends data to mTester and returns the reply payload, or Nothing with the outcome in
    ''' ErrorCAN. Up to 6 bytes go in one frame: an optional delay byte, a length byte, then the
    ''' data. Longer data goes as a first frame, then consecutive frames once any reply has arrived,
    ''' then a wait for a matching reply. Count allows three attempts at the first frame when no
    ''' reply comes.
    ''' </summary>
    Public Overrides Function WriteCAN(ByVal delay As UInt32, ByVal data As Byte()) As Byte()
        Dim itmp, Count As UInt32
        Dim itmp1, itmp2 As Byte
        mBusy = True
        Count = 3
        OutData.Identifier = mTester
        OutData.FrameType = CanMsgFrameType.Data
        OutData.DataLength = 8
        ' Stays No_Responding unless a reply is matched below.
        mErrorCAN = CanError.No_Responding
SendFirstFrame:
        ' Example with mMode False and 10 bytes: the first frame is delay,16,10,d0..d4, and the
        ' one consecutive frame is delay,&H21,d5..d9. With mMode True the first frame holds
        ' 16,10,d0..d5.
        If data.Length > 6 Then        'multiframe
            itmp = 0
            If Not mMode Then
                OutData.Data(itmp) = CType(delay, Byte)
                itmp += 1
            End If

            OutData.Data(itmp) = 16
            itmp += 1
            OutData.Data(itmp) = CType(data.Length, Byte)
            itmp += 1
            itmp1 = 0               'wskazanie na dane
            ' Consecutive frames are numbered from 0x21 to 0x2F, then from 0x20 again, one per frame.
            itmp2 = 33              '21h   
            Do Until itmp = 8
                OutData.Data(itmp) = data(itmp1)
                itmp1 += 1
                itmp += 1
            Loop

            If mState Then Write(OutData)

            ' Whatever frame arrives next counts as the go-ahead for the consecutive frames; only
            ' its arrival is checked, not its contents.
            If ReadCAN() = False Then      'brak odpowiedzi
                Count -= 1
                If Count <> 0 Then GoTo SendFirstFrame
                Return Nothing
            End If
            'wysylanie kolejnych ramek
SendNextFrame:
            itmp = 0
            If Not mMode Then
                OutData.Data(itmp) = CType(delay, Byte)
                itmp += 1
            End If
            OutData.Data(itmp) = itmp2
            itmp += 1
            Do Until itmp = 8
                OutData.Data(itmp) = data(itmp1)
                itmp1 += 1
                itmp += 1
                If itmp1 > data.Length - 1 Then Exit Do
            Loop
            ' Example: &H21 becomes &H22, and &H2F becomes &H20, because only the low nibble
            ' counts up and wraps.
            itmp2 = &H20 Or ((itmp2 + 1) And &HF)
            If mState Then Write(OutData)

            If itmp1 <= data.Length - 1 Then GoTo SendNextFrame
ReadAnswer:
            If ReadCAN() = False Then      'brak odpowiedzi
                Count -= 1
                If Count <> 0 Then GoTo SendFirstFrame
                Return Nothing
            Else

                If Not mMode Then
                    itmp = 2
                Else : itmp = 1
                End If
                ' The reply code sits just after the length byte, at offset 2, or at 1 when mMode
                ' is True. Masking with &HBF clears bit &H40, so a code of &H62 matches a request
                ' starting with &H22.
                If (mMessage.Data(itmp) And &HBF) = data(0) Then ' And &HBF do odebrania najstarszego bitu
                    mErrorCAN = CanError.OK
                    GoTo Done
                Else
                    ' A code that does not match is followed two bytes later by an error byte. Any
                    ' value other than &H78 becomes ErrorCAN. &H78 waits 1 s and reads again
                    ' without resending.
                    If mMessage.Data(itmp + 2) <> &H78 Then
                        mErrorCAN = mMessage.Data(itmp + 2)
' A matched code also jumps here, so the multi-frame path returns Nothing both on success and on
' an error code, leaving only ErrorCAN to tell them apart.
Done:
                        mBusy = False
                        Return Nothing

                    Else      'BUSY, trzeba czekac
                        Thread.Sleep(1000)
                        GoTo ReadAnswer
                    End If
                End If
            End If
        Else  'ramka 'single
            ' With mMode True, itmp keeps its initial 0, so the length byte goes first. Example:
            ' mMode False, delay 5 and data {&H22,&HF1,&H90} give 05 03 22 F1 90; bytes 5 to 7
            ' keep their earlier values.
            If Not mMode Then
                OutData.Data(0) = CType(delay, Byte)
                itmp = 1
            End If
            OutData.Data(itmp) = CType(data.Length, Byte) 'szerokosc ramki
            itmp += 1
            For i As Byte = 0 To data.Length - 1
                OutData.Data(i + itmp) = data(i)
            Next
            If mState Then Write(OutData)

ReadSingleAnswer:
            ' Unlike the multi-frame path, a missing reply is not followed by a resend.
            If ReadCAN() = False Then      'brak odpowiedzi
                mErrorCAN = CanError.No_Responding
                Return Nothing

            Else      'odebrano dane

                itmp = 0
                If Not mMode Then itmp += 1
                ' A length byte of &H10 marks the first frame of a longer reply, which
                ' ReadLongData collects.
                If mMessage.Data(itmp) = &H10 Then
                    Return ReadLongData()
                End If

                If (mMessage.Data(itmp + 1) And &HBF) = data(0) Then

                    ' Rejects a length of 0, or one that would run past the 8-byte frame: at most
                    ' 6 payload bytes when mMode is False, 7 when True.
                    If mMessage.Data(itmp) = 0 OrElse mMessage.Data(itmp) > 7 - itmp Then
                        mErrorCAN = CanError.No_Responding
                        mBusy = False
                        Return Nothing
                    End If
                    mErrorCAN = CanError.OK
                    ' The returned array holds as many bytes as the length byte says, starting
                    ' with the reply code; length 3 gives the code plus two bytes.
                    Dim data2(mMessage.Data(itmp) - 1) As Byte

                    For i As Byte = 0 To mMessage.Data(itmp) - 1
                        data2(i) = mMessage.Data(i + itmp + 1)
                    Next i
                    mBusy = False
                    Return data2
                Else
                    ' For a code that does not match, the error byte is three bytes after the
                    ' length byte.
                    If Not mMode Then
                        itmp = 4
                    Else : itmp = 3
                    End If

                    If mMessage.Data(itmp) <> &H78 Then
                        mErrorCAN = mMessage.Data(itmp)
                        mBusy = False
                        Return Nothing
                    Else
                        ' &H78 waits 3 s and reads again, with no limit on how many times.
                        Thread.Sleep(3000)
                        GoTo ReadSingleAnswer
                    End If
                End If

            End If
        End If

        Return Nothing
    End Function
    ''' <summary>
    ''' Collects a long reply, starting from the first frame in mMessage. The array holds the length
    ''' byte's value minus 2 bytes, leaving out the two bytes that follow the length byte. Example:
    ''' mMode False and length 20 give 18 bytes. The first frame supplies 3 of them, and three
    ''' consecutive frames supply 6, 6 and 3.
    ''' </summary>
    Private Function ReadLongData() As Byte()
        Dim itmp As UInt32
        Dim itmpb, itmpn As Byte

        itmp = 1
        If Not mMode Then itmp += 1
        ' Lengths below 6 count as no response.
        If mMessage.Data(itmp) < 6 Then
            mErrorCAN = CanError.No_Responding
            mBusy = False
            Return Nothing
        End If
        Dim data2(mMessage.Data(itmp) - 3) As Byte
        itmpb = 0
        itmpn = data2.Length
        itmp = itmp + 3
        Do Until itmp = 8
            data2(itmpb) = mMessage.Data(itmp)
            itmpb += 1
            itmp += 1
            itmpn -= 1
        Loop
        ' Go-ahead frame: 48 (&H30), 0, 1, preceded by a 1 when mMode is False. The remaining
        ' bytes keep whatever the last sent frame left.
        If Not mMode Then
            OutData.Data(0) = 1
            OutData.Data(1) = 48
            OutData.Data(2) = 0
            OutData.Data(3) = 1
        Else
            OutData.Data(0) = 48
            OutData.Data(1) = 0
            OutData.Data(2) = 1
        End If

        If mState Then Write(OutData)
ReadNextFrame:
        ' Each pass reads one consecutive frame; its sequence byte is skipped without being
        ' checked.
        If ReadCAN() = False Then      'brak na wiadomosc
            mErrorCAN = CanError.No_Responding
            Return Nothing
        End If
        mErrorCAN = CanError.OK

        mBusy = False
        ' Copies bytes 2 to 7 (mMode False) or 1 to 7 (mMode True) of each frame, stopping as soon
        ' as itmpn, the count still missing, reaches 0.
        If Not mMode Then
            For i As Byte = 2 To 7
                data2(itmpb) = mMessage.Data(i)
                itmpb += 1
                itmpn -= 1
                If itmpn = 0 Then
                    Return data2
                End If

            Next
        Else
            For i As Byte = 1 To 7
                data2(itmpb) = mMessage.Data(i)
                itmpb += 1
                itmpn -= 1
                If itmpn = 0 Then
                    Return data2
                End If
            Next

        End If
        GoTo ReadNextFrame
    End Function


    ''' <summary>
    ''' Polls InData mDelay + 1 times, 10 ms apart, pumping UI messages between polls; True means a
    ''' frame was moved into mMessage. ErrorCAN is set to No_Responding first, so callers must set
    ''' it themselves on success.
    ''' </summary>
    Private Function ReadCAN() As Boolean        'odczyt z biblioteki
        mErrorCAN = CanError.No_Responding


        For i As UInt32 = 0 To mDelay
            If InData = True Then Return True
            Application.DoEvents()
            Thread.Sleep(10)
            mBusy = False
        Next
        Return False
    End Function
#End Region
End Class
End Namespace
