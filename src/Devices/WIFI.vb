' Connects the BRP device interface to an adapter reached over TCP at mSocket, port 35000, that is
' driven by text AT commands and exchanges frames as hex text. Open resets the adapter and
' configures it from the stored filter, mask, receiver, tester, bit rate and timeout. WriteCAN
' turns a request into hex bytes, sends it through Write and decodes the hex reply with Decode. It
' sends extra frames for long requests, reads long replies through ReadLongData and waits out busy
' replies through WaitOk. Every exchange goes through Write, which blocks until the prompt arrives
' and pumps UI messages while it waits.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace Devices
Friend Class WIFI
    Inherits BRP
    Private OBDsrv As TcpClient
    Private OBDStream As NetworkStream
    ''' <summary>
    ''' IP address text, parsed by IPAddress.Parse in Open and when Write reconnects.
    ''' </summary>
    Private mSocket As String = "192.168.0.10"
    ''' <summary>
    ''' Filter, mask, receiver and tester are kept as three hex digits, in the form sent in AT
    ''' commands.
    ''' </summary>
    Private mFilter As String
    Private mMask As String
    Private mBitRate As String
    Private mState As Boolean
    Private mReceiver As String
    Private mInData As Boolean
    Private mMessage As String
    Private mErrorCAN As CanError
    Private mTester As String
    Private mBusy As Boolean
    ''' <summary>
    ''' Frame bytes for WriteCAN and ReadLongData, sent as 16 hex digits.
    ''' </summary>
    Private OutData(7) As Byte
    ''' <summary>
    ''' Timeout sent to the adapter with AT ST as two hex digits.
    ''' </summary>
    Private mDelay As UInt32 = 10
    Dim Decode As New Decode
    Private mType As UInteger
    Private mMode As Boolean

    ''' <summary>
    ''' Sends one command line ended by CR and returns the reply with CRs and the prompt removed. If
    ''' the write fails, the connection is opened again once and the command resent. If 10 s pass
    ''' with no byte before the prompt, what came so far is returned.
    ''' </summary>
    Private Function Write(ByVal data As String) As String
        Dim sRecivedByte As String = ""
        Dim arrRecivedByte(1) As Byte
        data = data & Chr(13)
        Dim bArr() As Byte = System.Text.Encoding.ASCII.GetBytes(data)
        Try
            OBDStream.Write(bArr, 0, bArr.Length)
        Catch ex As Exception
            OBDsrv.Close()
            OBDsrv = New TcpClient
            'Łączymy się do zdalnego urządzenia
            OBDsrv.Connect(IPAddress.Parse(mSocket), 35000)
            OBDStream = OBDsrv.GetStream()
            OBDStream.Write(bArr, 0, bArr.Length)
        End Try
        OBDStream.Flush()
WaitForBytes:
        Dim i As Int32 = 1000
        ' Each read waits up to 1000 × 10 ms = 10 s for bytes, pumping UI messages; reading
        ' repeats until a '>' has been received or a wait ends with no byte.
        Do Until OBDsrv.Available <> 0 Or i = 0
            Thread.Sleep(10)
            Application.DoEvents()
            i = i - 1
        Loop
        ' Reads exactly the bytes available at that moment; when a '>' comes in a later packet the
        ' wait starts again, so a reply split across packets is joined.
        Dim NumRecivedByte As Int32 = OBDsrv.Available()
        ' After a wait that timed out, this size is 0, the read takes nothing, and the loop ends
        ' below.
        Array.Resize(arrRecivedByte, NumRecivedByte)
        OBDStream.Read(arrRecivedByte, 0, NumRecivedByte)
        sRecivedByte = sRecivedByte & System.Text.Encoding.ASCII.GetString(arrRecivedByte).Replace(Chr(13), "")
        If sRecivedByte.Contains(">") = False And NumRecivedByte <> 0 Then GoTo WaitForBytes
        sRecivedByte = sRecivedByte.Replace(">", "")
        Return sRecivedByte
    End Function


#Region "Overrides method"

    ''' <summary>
    ''' Connects, then sends the setup commands in order; each Write returns only after the prompt,
    ''' so one command finishes before the next starts. State becomes True only after the last one.
    ''' </summary>
    Public Overrides Sub Open()
        mState = False
        OBDsrv = New TcpClient
        ' Łączymy się do zdalnego urządzenia
        OBDsrv.Connect(IPAddress.Parse(mSocket), 35000)
        OBDStream = OBDsrv.GetStream()
        ' The reset reply must contain "1.4" or Open closes the connection and throws, leaving
        ' State False.
        If Not Write("AT Z").Contains("1.4") Then Close() : Throw New ApplicationException("Error")
        Write("AT E0")
        Write("AT L0")
        Write("AT BRD 08")         ' Set baud rate divisor to 8
        Write("AT BRT 01")       ' Set baud rate timer to 1
        If mBitRate = "500" Then
            Write("AT SP 6")         ' Set protocol to 500 kHz CAN
        Else
            Write("AT SP 8")         ' Set protocol to 250 kHz CAN
        End If
        ' The setters' text is inserted unchanged: Filter = &H7E8, for example, sends "AT CF 7E8".
        Write("AT CF " & mFilter)       ' Set Filter
        Write("AT CM " & mMask)       ' Set Mask
        Write("AT CRA " & mReceiver)    ' Set receive address filter
        Write("AT SH " & mTester)        ' Set the header used for sending
        Write("AT FC SH " & mTester)     ' Update the SH value used for flow control header
        Write("AT CAF0")

        Write("AT S0")
        ' The default mDelay of 10 is sent as "AT ST 0A".
        Write(String.Format("AT ST {0:X2}", mDelay))       ' Set timeout
        mState = True
    End Sub

    ''' <summary>
    ''' Errors are ignored, so Close also works on a connection that is already gone or was never
    ''' opened.
    ''' </summary>
    Public Overrides Sub Close()
        Try
            OBDStream.Close()
            OBDsrv.Close()
        Catch ex As Exception
        End Try
        mState = False
    End Sub

    ''' <summary>
    ''' Closes and reopens only when the TCP connection has dropped; otherwise the settings already
    ''' sent are kept.
    ''' </summary>
    Public Overrides Sub Restart()
        mState = False
        If OBDsrv.Connected = False Then Close() : Open()

        mState = True
    End Sub

    Public Overrides Property Socket() As String
        Get
            Return mSocket
        End Get
        Set(ByVal value As String)
            mSocket = value
        End Set
    End Property

    ''' <summary>
    ''' Turns the stored hex text back into a number with Decode.TextToByte, reading its first two
    ''' bytes high byte first. Mask, Receiver and Tester use the same scheme.
    ''' </summary>
    Public Overrides Property Filter() As UInt32
        Get
            Dim DataByte() As Byte
            DataByte = Decode.TextToByte(mFilter)
            Return CUInt(DataByte(0) * 256 + DataByte(1))
        End Get
        Set(ByVal value As UInt32)
            mFilter = String.Format("{0:X3}", value)
        End Set
    End Property

    Public Overrides Property Mask() As UInt32
        Get
            Dim DataByte() As Byte
            DataByte = Decode.TextToByte(mMask)
            Return CUInt(DataByte(0) * 256 + DataByte(1))
        End Get
        Set(ByVal value As UInt32)
            mMask = String.Format("{0:X3}", value)
        End Set
    End Property

    ''' <summary>
    ''' When connected, the new rate is sent at once: "500" selects protocol 6, and any other text
    ''' selects protocol 8.
    ''' </summary>
    Public Overrides Property BitRate() As String
        Get
            Return mBitRate
        End Get
        Set(ByVal value As String)
            mBitRate = value
            If mState = True Then
                If mBitRate = "500" Then
                    Write("AT SP 6")         ' Set protocol to 500 kHz CAN
                Else
                    Write("AT SP 8")         ' Set protocol to 250 kHz CAN
                End If
            End If
        End Set
    End Property

    Public Overrides ReadOnly Property State() As Boolean
        Get
            Return mState
        End Get
    End Property

    Public Overrides ReadOnly Property Serial() As String
        Get
            Return Write("AT @2")
        End Get
    End Property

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
            Dim DataByte() As Byte
            DataByte = Decode.TextToByte(mReceiver)
            Return CUInt(DataByte(0) * 256 + DataByte(1))
        End Get
        Set(ByVal value As UInt32)
            mReceiver = String.Format("{0:X3}", value)
        End Set
    End Property

    Public Overrides Property Tester() As UInt32
        Get

            Dim DataByte() As Byte
            DataByte = Decode.TextToByte(mTester)
            Return CUInt(DataByte(0) * 256 + DataByte(1))
        End Get
        Set(ByVal value As UInt32)
            mTester = String.Format("{0:X3}", value)
        End Set
    End Property

    ''' <summary>
    ''' Returns mInData and resets it to False, so a given True is reported only once.
    ''' </summary>
    Public Overrides ReadOnly Property InData() As Boolean
        Get
            InData = mInData
            mInData = False
        End Get
    End Property

    Public Overrides ReadOnly Property ErrorCAN() As CanError
        Get
            Return mErrorCAN
        End Get
    End Property

    ''' <summary>
    ''' When connected, the new timeout is sent at once as two hex digits.
    ''' </summary>
    Public Overrides WriteOnly Property Delay() As UInt32
        Set(ByVal value As UInt32)
            mDelay = value
            If mState Then
                Write(String.Format("AT ST {0:X2}", mDelay))
            End If
        End Set
    End Property

    Public Overrides ReadOnly Property Busy() As Boolean
        Get
            Return mBusy
        End Get
    End Property


    ''' <summary>
    ''' Sends data as hex text and returns the reply payload, starting with the reply code, or
    ''' Nothing with ErrorCAN set. Here every frame starts with the delay byte, whatever Mode says.
    ''' A reply shorter than 16 hex characters, one 8-byte frame, counts as no answer.
    ''' </summary>
    Public Overrides Function WriteCAN(ByVal delay As UInt32, ByVal data As Byte()) As Byte()
        Dim bShortTimeout As Boolean
        Dim Count As UInt32
        Dim itmp1, itmp2 As Byte
        Dim sMessage As String = ""
        Dim data2() As Byte
        mBusy = True
        Count = 3
        mErrorCAN = CanError.No_Responding
SendFirstFrame:
        If data.Length > 6 Then        'multiframe
            ' The delay is converted to a byte, so a value above 255 makes the conversion throw.
            OutData(0) = delay
            OutData(1) = 16
            OutData(2) = CType(data.Length, Byte)
            itmp1 = 0               'wskazanie na dane
            itmp2 = 33              '21h   
            ' The first frame carries 5 data bytes. Example: 12 bytes leave 7, which go in
            ' consecutive frames of 6 and 1.
            For i As Byte = 3 To 7
                OutData(i) = data(itmp1)
                itmp1 += 1
            Next
            sMessage = Write(BitConverter.ToString(OutData).Replace("-", ""))
            If sMessage.Length < 16 Then
                Count -= 1
                If Count = 0 Then
                    mBusy = False
                    Return Nothing
                End If
                GoTo SendFirstFrame
            End If
            sMessage = ""
            ' When more than one consecutive frame follows, the adapter timeout is cut to 1 while
            ' they are sent and restored before the last one. The sends before it then wait only
            ' the short timeout for a reply.
            If data.Length - itmp1 > 6 Then
                bShortTimeout = True
                Write("AT ST 01")
            End If

SendNextFrame:
            OutData(0) = delay
            OutData(1) = itmp2
            ' The last frame stops after the final data byte; any remaining OutData bytes keep
            ' their values from the previous frame.
            For i As Byte = 2 To 7
                OutData(i) = data(itmp1)
                itmp1 += 1
                If itmp1 > data.Length - 1 Then Exit For
            Next
            ' Consecutive frames are numbered 0x21 to 0x2F, then from 0x20 again.
            itmp2 = &H20 Or ((itmp2 + 1) And &HF)
            If data.Length - itmp1 = 0 And bShortTimeout Then
                bShortTimeout = False
                Write(String.Format("AT ST {0:X2}", mDelay))
            End If
            ' Only the reply to the last frame is kept for CheckAnswer.
            sMessage = Write(BitConverter.ToString(OutData).Replace("-", ""))
            If itmp1 <= data.Length - 1 Then
                GoTo SendNextFrame
            End If
CheckAnswer:
            If sMessage.Length < 16 Then      'brak danych
                mErrorCAN = CanError.No_Responding
                mBusy = False
                Return Nothing
            Else      'jest 
                data2 = Decode.TextToByte(sMessage)
                ' Byte 2 is the reply code after the delay and length bytes; masking with &HBF
                ' clears bit &H40 before it is compared with the request's first byte.
                If (data2(2) And &HBF) = data(0) Then
                    ' A length byte of 0, or one larger than the number of decoded bytes after it,
                    ' is rejected.
                    If data2(1) = 0 OrElse data2(1) > data2.Length - 2 Then
                        mErrorCAN = CanError.No_Responding
                        mBusy = False
                        Return Nothing
                    End If
                    mErrorCAN = CanError.OK

                    Dim data3(data2(1) - 1) As Byte
                    For i As Byte = 0 To data2(1) - 1
                        data3(i) = data2(i + 2)
                    Next i
                    mBusy = False
                    Return data3
                Else
                    ' ErrorCAN takes byte 4 of the reply before the busy check, so it still holds
                    ' &H78 while WaitOk runs.
                    mErrorCAN = data2(4)
                    ' Counts as busy only when the length byte is 3 and byte 4 is &H78; the text
                    ' WaitOk returns is then checked again.
                    If data2(1) = 3 And data2(4) = &H78 Then      'BUSY, trzeba czekac
                        sMessage = Me.WaitOk()
                        GoTo CheckAnswer
                    Else
                        mBusy = False
                        Return Nothing
                    End If
                End If
            End If
        Else  'ramka 'single
            ' Single-frame text is the delay and the length as two hex digits each, then each data
            ' byte; delay 0 and {&H10,&H03} give "00021003".
            sMessage = String.Format("{0:X2}{1:X2}", delay, data.Length)
            For i As Byte = 0 To data.Length - 1
                sMessage = String.Format("{0}{1:X2}", sMessage, data(i))
            Next

            sMessage = Write(sMessage)
CheckSingleAnswer:
            If sMessage.Length < 16 Then      'brak danych
                mErrorCAN = CanError.No_Responding
                mBusy = False
                Return Nothing

            Else      'jest 
                ' Only the last 16 hex characters, the final frame of the reply, are decoded.
                sMessage = sMessage.Substring(sMessage.Length - 16, 16)
                data2 = Decode.TextToByte(sMessage)
                ' A length byte of &H10 marks the first frame of a multi-frame reply.
                If data2(1) = &H10 Then
                    Return ReadLongData(data2)
                End If
                If (data2(2) And &HBF) = data(0) Then
                    If data2(1) = 0 OrElse data2(1) > data2.Length - 2 Then
                        mErrorCAN = CanError.No_Responding
                        mBusy = False
                        Return Nothing
                    End If
                    mErrorCAN = CanError.OK

                    Dim data3(data2(1) - 1) As Byte
                    For i As Byte = 0 To data2(1) - 1
                        data3(i) = data2(i + 2)
                    Next i
                    mBusy = False
                    Return data3
                Else
                    mErrorCAN = data2(4)
                    If data2(1) = 3 And data2(4) = &H78 Then      'BUSY, trzeba czekac
                        sMessage = Me.WaitOk()
                        GoTo CheckSingleAnswer
                    Else
                        mBusy = False
                        Return Nothing
                    End If
                End If
            End If
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' data holds the first frame: delay, &amp;H10, total length, then 5 bytes. The result holds
    ''' the total length minus 2 bytes, leaving out the two after the length byte. Bytes 5 to 7
    ''' become its first three bytes. A go-ahead frame is sent next. Then bytes 2 to 7 of each
    ''' 8-byte group in the reply are appended. Example: total 20 gives 18 bytes: 3, then 6, 6 and
    ''' 3.
    ''' </summary>
    Private Function ReadLongData(ByVal data As Byte()) As Byte()
        Dim itmp As Int32
        Dim itmpb, itmpw As Byte
        Dim sMessage As String

        If data(2) < 6 Then
            mErrorCAN = CanError.No_Responding
            mBusy = False
            Return Nothing
        End If
        Dim data2(data(2) - 3) As Byte
        itmpb = 3
        itmpw = data(2) - 2
        data2(0) = data(5)
        data2(1) = data(6)
        data2(2) = data(7)
        ' Go-ahead frame 01 30 00 01; bytes 4 to 7 keep whatever earlier frames left.
        OutData(0) = 1
        OutData(1) = 48
        OutData(2) = 0
        OutData(3) = 1

        Thread.Sleep(50)
        sMessage = Write(String.Format("{0:X2}{1:X2}{2:X2}{3:X2}{4:X2}{5:X2}{6:X2}{7:X2}", OutData(0), OutData(1), OutData(2), OutData(3), OutData(4), OutData(5), OutData(6), OutData(7)))
        ' Only an empty reply counts as missing; every consecutive frame comes back in this one
        ' Write reply.
        If sMessage.Length = 0 Then      'brak na wiadomosc
            mErrorCAN = CanError.No_Responding
            mBusy = False
            Return Nothing
        End If

        Dim data3() As Byte

        data3 = Decode.TextToByte(sMessage)
        mErrorCAN = CanError.OK
        mBusy = False
        itmp = 2

        ' Stops as soon as itmpb reaches the expected length. If the reply holds fewer groups, the
        ' array is returned with its unfilled bytes left at zero.
        For icnt As Double = 1 To data3.Length / 8
            For i As Byte = 2 To 7

                data2(itmpb) = data3(itmp)
                itmpb += 1
                itmp += 1
                If itmpb = itmpw Then
                    Return data2
                End If
            Next
            ' Skips the delay and sequence bytes that open the next 8-byte group.
            itmp += 2
        Next
        Return data2

    End Function

    ''' <summary>
    ''' Repeats up to 20 exchanges while the last frame's length byte is 3 and returns the first
    ''' frame with another length, or an empty text, which WriteCAN takes as no answer.
    ''' </summary>
    Private Function WaitOk() As String
        Dim sMessage As String
        For icnt As Int32 = 20 To 1 Step -1
            sMessage = Write("CF00")
            If sMessage.Length >= 16 Then
                sMessage = sMessage.Substring(sMessage.Length - 16, 16)
                If CDbl(sMessage.Substring(2, 2)) = 3 Then
                    If icnt = 0 Then Exit Function
                Else
                    Return sMessage
                End If
            End If
        Next

        Return ""
    End Function
#End Region
End Class
End Namespace
