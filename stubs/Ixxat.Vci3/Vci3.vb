' Stand-in for the IXXAT VCI 3 .NET library (namespaces Ixxat.Vci3, Ixxat.Vci3.Bal and
' Ixxat.Vci3.Bal.Can), which no package registry serves; it holds only what src/Devices/MPI.vb
' calls. Its one device has one CAN line, line 0, whose frames travel as UDP datagrams on loopback
' to and from port 35001, where the vehicle stand-in (stubs/Vehicle) listens. A datagram is one
' frame: its identifier in 4 bytes, high byte first, then its data bytes.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Ixxat.Vci3.Bal
Imports Ixxat.Vci3.Bal.Can

Namespace Ixxat.Vci3
    Public Class VciServer
        Public Shared Function GetDeviceManager() As IVciDeviceManager
            Return New DeviceManager
        End Function
    End Class

    Public Interface IVciDeviceManager
        Function GetDeviceList() As IVciDeviceList
    End Interface

    Public Interface IVciDeviceList
        Inherits IEnumerable
    End Interface

    Public Interface IVciDevice
        Inherits IDisposable
        ReadOnly Property UniqueHardwareId As Object
        Function OpenBusAccessLayer() As IBalObject
    End Interface

    Friend Class DeviceManager
        Implements IVciDeviceManager, IVciDeviceList

        Public Function GetDeviceList() As IVciDeviceList Implements IVciDeviceManager.GetDeviceList
            Return Me
        End Function

        ''' <summary>Lists the one loopback device.</summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New IVciDevice() {New Device}.GetEnumerator
        End Function
    End Class

    Friend Class Device
        Implements IVciDevice
        Private Line As CanLine

        ''' <summary>A Guid whose bytes 1 to 8 hold the serial number's characters.</summary>
        Public ReadOnly Property UniqueHardwareId As Object Implements IVciDevice.UniqueHardwareId
            Get
                Dim Id(15) As Byte
                Text.Encoding.ASCII.GetBytes("HW000001", 0, 8, Id, 1)
                Return New Guid(Id)
            End Get
        End Property

        Public Function OpenBusAccessLayer() As IBalObject Implements IVciDevice.OpenBusAccessLayer
            If Line Is Nothing Then Line = New CanLine
            Return Line
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If Line IsNot Nothing Then Line.Close()
        End Sub
    End Class
End Namespace

Namespace Ixxat.Vci3.Bal
    Public Interface IBalObject
        Function OpenSocket(ByVal portNumber As Byte, ByVal socketType As Type) As Object
    End Interface

    ''' <summary>
    ''' The device's CAN line and its bus access layer: a UDP socket on loopback. Frames pass only
    ''' while the line is started, and come in only when the acceptance filter lets them through.
    ''' </summary>
    Friend Class CanLine
        Implements IBalObject
        Friend Const VehiclePort As Integer = 35001
        Private ReadOnly Client As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
        Private ReadOnly Clock As Stopwatch = Stopwatch.StartNew
        Friend Started As Boolean
        Friend Code, Mask As UInteger
        Friend Reader As CanReader

        Friend Sub New()
            Dim Receiver As New Thread(AddressOf Receive) With {.IsBackground = True}
            Receiver.Start()
        End Sub

        Public Function OpenSocket(ByVal portNumber As Byte, ByVal socketType As Type) As Object Implements IBalObject.OpenSocket
            If portNumber <> 0 Then Throw New ArgumentOutOfRangeException("portNumber", "The device has one CAN line, line 0.")
            If socketType Is GetType(ICanChannel) Then Return New CanChannel(Me)
            If socketType Is GetType(ICanControl) Then Return New CanControl(Me)
            Throw New NotSupportedException(socketType.Name)
        End Function

        Friend Function Send(ByVal message As CanMessage) As Boolean
            If Not Started Then Return False
            Dim Datagram(3 + message.DataLength) As Byte
            For i As Integer = 0 To 3
                Datagram(i) = CByte((message.Identifier >> (24 - 8 * i)) And &HFF)
            Next
            For i As Integer = 0 To message.DataLength - 1
                Datagram(4 + i) = message(i)
            Next
            Client.Send(Datagram, Datagram.Length, New IPEndPoint(IPAddress.Loopback, VehiclePort))
            Return True
        End Function

        ''' <summary>Takes the datagrams one after the other, so frames reach the FIFO in the order they came.</summary>
        Private Sub Receive()
            Do
                Dim Datagram() As Byte
                Dim Sender As IPEndPoint = Nothing
                Try
                    Datagram = Client.Receive(Sender)
                Catch ex As Exception
                    Return       ' the line was closed
                End Try
                If Not Started OrElse Reader Is Nothing OrElse Datagram.Length < 4 OrElse Datagram.Length > 12 Then Continue Do
                Dim Message As New CanMessage With {.FrameType = CanMsgFrameType.Data, .DataLength = Datagram.Length - 4, .TimeStamp = Clock.ElapsedMilliseconds}
                For i As Integer = 0 To 3
                    Message.Identifier = Message.Identifier << 8 Or Datagram(i)
                Next
                If (Message.Identifier And Mask) <> (Code And Mask) Then Continue Do
                For i As Integer = 0 To Message.DataLength - 1
                    Message(i) = Datagram(4 + i)
                Next
                Reader.Put(Message)
            Loop
        End Sub

        Friend Sub Close()
            Started = False
            Client.Close()
        End Sub
    End Class
End Namespace

Namespace Ixxat.Vci3.Bal.Can
    Public Enum CanBitrate
        Cia250KBit
        Cia500KBit
    End Enum

    Public Enum CanOperatingModes
        Standard
    End Enum

    Public Enum CanFilter
        Std
    End Enum

    Public Enum CanMsgFrameType
        Data
    End Enum

    Public Structure CanMessage
        Private Bytes As ULong      ' the 8 data bytes, byte 0 lowest; a value, so a default message holds them too
        Public Property Identifier As UInteger
        Public Property DataLength As Byte
        Public Property FrameType As CanMsgFrameType
        Public Property RemoteTransmissionRequest As Boolean
        Public Property TimeStamp As UInteger

        Public Property Data(ByVal index As Integer) As Byte
            Get
                If index < 0 OrElse index > 7 Then Throw New IndexOutOfRangeException
                Return CByte((Bytes >> (8 * index)) And &HFFUL)
            End Get
            Set(ByVal value As Byte)
                If index < 0 OrElse index > 7 Then Throw New IndexOutOfRangeException
                Bytes = (Bytes And Not (&HFFUL << (8 * index))) Or (CULng(value) << (8 * index))
            End Set
        End Property

        Default Public Property Item(ByVal index As Integer) As Byte
            Get
                Return Data(index)
            End Get
            Set(ByVal value As Byte)
                Data(index) = value
            End Set
        End Property
    End Structure

    Public Interface ICanChannel
        Inherits IDisposable
        Sub Initialize(ByVal receiveFifoSize As UShort, ByVal transmitFifoSize As UShort, ByVal exclusive As Boolean)
        Function GetMessageReader() As ICanMessageReader
        Function GetMessageWriter() As ICanMessageWriter
        Sub Activate()
    End Interface

    Public Interface ICanMessageReader
        Inherits IDisposable
        Property Threshold As UShort
        Sub AssignEvent(ByVal signal As AutoResetEvent)
        Function ReadMessage(ByRef message As CanMessage) As Boolean
    End Interface

    Public Interface ICanMessageWriter
        Inherits IDisposable
        Property Threshold As UShort
        Function SendMessage(ByVal message As CanMessage) As Boolean
    End Interface

    Public Interface ICanControl
        Inherits IDisposable
        Sub InitLine(ByVal mode As CanOperatingModes, ByVal bitrate As CanBitrate)
        Sub SetAccFilter(ByVal filter As CanFilter, ByVal code As UInteger, ByVal mask As UInteger)
        Sub StartLine()
        Sub StopLine()
    End Interface

    ''' <summary>A channel on the line: once activated, its reader takes the frames that come in.</summary>
    Friend Class CanChannel
        Implements ICanChannel
        Private Line As CanLine
        Private FifoSize As Integer
        Private Reader As CanReader

        Friend Sub New(ByVal line As CanLine)
            Me.Line = line
        End Sub

        ''' <summary>
        ''' Only the receive FIFO size is kept. The transmit FIFO size and the exclusive flag are
        ''' ignored, and frames go straight to the socket; the VCI library instead sets up a
        ''' transmit FIFO of the given size.
        ''' </summary>
        Public Sub Initialize(ByVal receiveFifoSize As UShort, ByVal transmitFifoSize As UShort, ByVal exclusive As Boolean) Implements ICanChannel.Initialize
            FifoSize = receiveFifoSize
        End Sub

        Public Function GetMessageReader() As ICanMessageReader Implements ICanChannel.GetMessageReader
            Reader = New CanReader(FifoSize)
            Return Reader
        End Function

        Public Function GetMessageWriter() As ICanMessageWriter Implements ICanChannel.GetMessageWriter
            Return New CanWriter(Line)
        End Function

        Public Sub Activate() Implements ICanChannel.Activate
            Line.Reader = Reader
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Line.Reader Is Reader Then Line.Reader = Nothing
        End Sub
    End Class

    ''' <summary>
    ''' The receive FIFO. Its event is signalled while the FIFO holds a frame, once per frame.
    ''' </summary>
    Friend Class CanReader
        Implements ICanMessageReader
        Private ReadOnly Fifo As New Queue(Of CanMessage)
        Private ReadOnly Size As Integer
        Private Signal As AutoResetEvent

        Friend Sub New(ByVal size As Integer)
            Me.Size = size
        End Sub

        ''' <summary>
        ''' The threshold is stored but never read. The event is set for each frame put in the FIFO,
        ''' whereas in the VCI library it is set when the FIFO's fill level reaches the threshold.
        ''' </summary>
        Public Property Threshold As UShort Implements ICanMessageReader.Threshold

        Public Sub AssignEvent(ByVal signal As AutoResetEvent) Implements ICanMessageReader.AssignEvent
            Me.Signal = signal
        End Sub

        Friend Sub Put(ByVal message As CanMessage)
            SyncLock Fifo
                If Fifo.Count >= Size Then Return       ' overrun: the frame is lost
                Fifo.Enqueue(message)
                If Signal IsNot Nothing Then Signal.Set()
            End SyncLock
        End Sub

        Public Function ReadMessage(ByRef message As CanMessage) As Boolean Implements ICanMessageReader.ReadMessage
            SyncLock Fifo
                If Fifo.Count = 0 Then Return False
                message = Fifo.Dequeue
                If Fifo.Count > 0 AndAlso Signal IsNot Nothing Then Signal.Set()
                Return True
            End SyncLock
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock Fifo
                Fifo.Clear()
                Signal = Nothing
            End SyncLock
        End Sub
    End Class

    Friend Class CanWriter
        Implements ICanMessageWriter
        Private Line As CanLine

        Friend Sub New(ByVal line As CanLine)
            Me.Line = line
        End Sub

        Public Property Threshold As UShort Implements ICanMessageWriter.Threshold

        ''' <summary>Puts a copy of the frame on the line; False while the line is stopped.</summary>
        Public Function SendMessage(ByVal message As CanMessage) As Boolean Implements ICanMessageWriter.SendMessage
            Return Line.Send(message)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Line = Nothing
        End Sub
    End Class

    Friend Class CanControl
        Implements ICanControl
        Private Line As CanLine

        Friend Sub New(ByVal line As CanLine)
            Me.Line = line
        End Sub

        ''' <summary>Stops the line; the loopback line has no bit timing to set.</summary>
        Public Sub InitLine(ByVal mode As CanOperatingModes, ByVal bitrate As CanBitrate) Implements ICanControl.InitLine
            Line.Started = False
        End Sub

        ''' <summary>A frame passes when its identifier matches code in every bit that mask sets.</summary>
        Public Sub SetAccFilter(ByVal filter As CanFilter, ByVal code As UInteger, ByVal mask As UInteger) Implements ICanControl.SetAccFilter
            Line.Code = code
            Line.Mask = mask
        End Sub

        Public Sub StartLine() Implements ICanControl.StartLine
            Line.Started = True
        End Sub

        Public Sub StopLine() Implements ICanControl.StopLine
            Line.Started = False
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Line.Started = False
        End Sub
    End Class
End Namespace
