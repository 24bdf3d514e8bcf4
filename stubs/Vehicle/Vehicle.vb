' Stand-in for the vehicle side of TORX, since no ECU, CAN bus or WiFi OBD adapter exists here: one
' control unit (ECU) that speaks UDS over ISO-TP, reached through the CAN line of the Ixxat.Vci3
' stand-in (UDP datagrams on 127.0.0.1 port 35001) and through a WiFi OBD adapter (AT commands on
' TCP 127.0.0.1 port 35000). It serves until it is stopped.
' Vehicle [<request id> [<response id> [<address>]]]: hex CAN ids, 7E0 and 7E8 when left out;
' address False when frames carry no leading address byte, True when left out.
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Vehicle
    Const CanPort As Integer = 35001
    Const AdapterPort As Integer = 35000
    Private Request As UInteger = &H7E0
    Private Response As UInteger = &H7E8
    Private Ecu As ControlUnit

    Sub Main(ByVal args() As String)
        If args.Length > 0 Then Request = Convert.ToUInt32(args(0), 16)
        If args.Length > 1 Then Response = Convert.ToUInt32(args(1), 16)
        Ecu = New ControlUnit(args.Length < 3 OrElse CBool(args(2)))
        Dim Line As New UdpClient(New IPEndPoint(IPAddress.Loopback, CanPort))
        Dim Listener As New TcpListener(IPAddress.Loopback, AdapterPort)
        Listener.Start()
        Dim LineThread As New Thread(AddressOf ServeLine) With {.IsBackground = True}
        LineThread.Start(Line)
        Console.WriteLine("Vehicle ready: ECU {0:X3}/{1:X3}, CAN line on UDP port {2}, adapter on TCP port {3}", Request, Response, CanPort, AdapterPort)
        Do
            Dim AdapterThread As New Thread(AddressOf ServeAdapter) With {.IsBackground = True}
            AdapterThread.Start(Listener.AcceptTcpClient())
        Loop
    End Sub

    ''' <summary>
    ''' The CAN line: a datagram is one frame, its identifier in 4 bytes, high byte first, then its
    ''' data. Frames with the request id go to the ECU, whose frames go back to their sender.
    ''' </summary>
    Sub ServeLine(ByVal client As Object)
        Dim Line As UdpClient = client
        Do
            Dim Sender As IPEndPoint = Nothing
            Dim Datagram() As Byte = Line.Receive(Sender)
            If Datagram.Length < 4 OrElse (CUInt(Datagram(0)) << 24 Or CUInt(Datagram(1)) << 16 Or CUInt(Datagram(2)) << 8 Or Datagram(3)) <> Request Then Continue Do
            Ecu.Receive(Datagram.Skip(4).ToArray,
                Sub(frame)
                    Dim Out() As Byte = New Byte() {CByte(Response >> 24), CByte(Response >> 16 And &HFF), CByte(Response >> 8 And &HFF), CByte(Response And &HFF)}.Concat(frame).ToArray
                    Line.Send(Out, Out.Length, Sender)
                End Sub)
        Loop
    End Sub

    ''' <summary>
    ''' The WiFi OBD adapter: one command a line, ended by CR; every answer ends with the '>'
    ''' prompt. A line of hex digits goes out as one frame with the SH id; the answer is each frame
    ''' with the CRA id that comes within the ST wait after the last one, one line a frame.
    ''' </summary>
    Sub ServeAdapter(ByVal connection As Object)
        Dim Client As TcpClient = connection
        Dim Stream As NetworkStream = Client.GetStream
        Dim SendId, ReceiveId As UInteger
        Dim Wait As Integer = &H32 * 4
        Dim Inbox As New BlockingCollection(Of Byte())     ' frames kept for the next answer
        Dim Command As New Text.StringBuilder
        Do
            Dim c As Integer = Stream.ReadByte
            If c < 0 Then Exit Do
            If c <> 13 Then
                Command.Append(ChrW(c))
                Continue Do
            End If
            Dim Line As String = Command.ToString.Replace(" ", "").ToUpper
            Command.Clear()
            Dim Answer As String = "OK"
            If Line.StartsWith("AT") Then
                Line = Line.Substring(2)
                If Line = "Z" Then
                    Answer = "WiFi OBD v1.4"
                ElseIf Line = "@2" Then
                    Answer = "OBD000001"
                ElseIf Line.StartsWith("SH") Then
                    SendId = Convert.ToUInt32(Line.Substring(2), 16)
                ElseIf Line.StartsWith("CRA") Then
                    ReceiveId = Convert.ToUInt32(Line.Substring(3), 16)
                ElseIf Line.StartsWith("ST") Then
                    Wait = Convert.ToInt32(Line.Substring(2), 16) * 4
                End If
            ElseIf Line.Length > 0 AndAlso Line.Length Mod 2 = 0 AndAlso Line.All(AddressOf Uri.IsHexDigit) Then
                Dim Frame() As Byte = Enumerable.Range(0, Line.Length \ 2).Select(Function(i) Convert.ToByte(Line.Substring(i * 2, 2), 16)).ToArray
                If SendId = Request Then
                    Ecu.Receive(Frame,
                        Sub(reply)
                            If Response = ReceiveId Then Inbox.Add(reply)
                        End Sub)
                End If
                Dim Frames As New List(Of String)
                Dim Received() As Byte = Nothing
                Do While Inbox.TryTake(Received, Wait)
                    Frames.Add(BitConverter.ToString(Received).Replace("-", ""))
                Loop
                Answer = If(Frames.Count = 0, "NO DATA", String.Join(vbCr, Frames))
            Else
                Answer = "?"
            End If
            Dim Bytes() As Byte = Text.Encoding.ASCII.GetBytes(Answer & vbCr & ">")
            Stream.Write(Bytes, 0, Bytes.Length)
        Loop
        Client.Close()
    End Sub
End Module

''' <summary>
''' The ECU: ISO-TP frames padded to 8 bytes, and four UDS services answering from a small table
''' that starts with a 17-character VIN under F190.
''' </summary>
Class ControlUnit
    Private ReadOnly Address As Boolean      ' frames carry a leading address byte, echoed in answers
    Private ReadOnly Table As New Dictionary(Of Integer, Byte()) From {{&HF190, Text.Encoding.ASCII.GetBytes("VEHICLE0STANDIN01")}}
    Private Reply As Action(Of Byte())      ' sends a frame back to the tester
    Private AddressByte As Byte
    Private Request As List(Of Byte)         ' a multi-frame request being put together
    Private Length, Sequence As Integer
    Private Rest As Queue(Of Byte)           ' what a long answer sends after the flow control

    Sub New(ByVal address As Boolean)
        Me.Address = address
    End Sub

    ''' <summary>Takes one frame from the tester; frames that it cannot read are ignored.</summary>
    Sub Receive(ByVal frame() As Byte, ByVal reply As Action(Of Byte()))
        SyncLock Me
            Dim Offset As Integer = If(Address, 1, 0)
            If frame.Length < Offset + 2 Then Return
            Dim Pci As Byte = frame(Offset)
            Dim Data() As Byte = frame.Skip(Offset + 1).ToArray
            Select Case Pci >> 4
                Case 0          ' single frame
                    If (Pci And &HF) = 0 OrElse (Pci And &HF) > Data.Length Then Return
                    Me.Reply = reply
                    AddressByte = frame(0)
                    Answer(Data.Take(Pci And &HF).ToArray)
                Case 1          ' first frame: answered with a flow control
                    Length = CInt(Pci And &HF) << 8 Or Data(0)
                    Request = Data.Skip(1).Take(Length).ToList
                    Sequence = 1
                    Me.Reply = reply
                    AddressByte = frame(0)
                    Send(New Byte() {&H30, 0, 0})
                Case 2          ' consecutive frame
                    If Request Is Nothing OrElse (Pci And &HF) <> (Sequence And &HF) Then Return
                    Request.AddRange(Data.Take(Length - Request.Count))
                    Sequence += 1
                    If Request.Count = Length Then
                        Dim Complete() As Byte = Request.ToArray
                        Request = Nothing
                        Answer(Complete)
                    End If
                Case 3          ' flow control: the rest of a long answer, STmin ms apart
                    If Rest Is Nothing OrElse Data.Length < 2 Then Return
                    Dim Number As Integer = 1
                    Do While Rest.Count > 0
                        Thread.Sleep(If(Data(1) <= 127, Data(1), 1))
                        Dim Part As New List(Of Byte) From {CByte(&H20 Or (Number And &HF))}
                        Do While Rest.Count > 0 AndAlso Part.Count < 8 - Offset
                            Part.Add(Rest.Dequeue)
                        Loop
                        Send(Part.ToArray)
                        Number += 1
                    Loop
                    Rest = Nothing
            End Select
        End SyncLock
    End Sub

    Private Sub Answer(ByVal service() As Byte)
        Dim Id As Integer = 0
        If service.Length >= 3 Then Id = CInt(service(1)) << 8 Or service(2)
        Select Case service(0)
            Case &H22           ' ReadDataByIdentifier
                If service.Length = 3 AndAlso Table.ContainsKey(Id) Then
                    Respond(New Byte() {&H62, service(1), service(2)}.Concat(Table(Id)).ToArray)
                Else
                    Respond(New Byte() {&H7F, &H22, &H31})
                End If
            Case &H2E           ' WriteDataByIdentifier
                If service.Length < 4 Then
                    Respond(New Byte() {&H7F, &H2E, &H13})
                Else
                    Table(Id) = service.Skip(3).ToArray
                    Respond(New Byte() {&H6E, service(1), service(2)})
                End If
            Case &H31           ' RoutineControl: pending at once, done 250 ms later (FF00, erase memory: 5 s)
                If service.Length > 1 AndAlso (service(1) And &H80) <> 0 Then Return     ' answer suppressed
                Respond(New Byte() {&H7F, &H31, &H78})
                Dim Tester As Action(Of Byte()) = Reply
                Dim Sender As Byte = AddressByte
                Dim Done As New Thread(
                    Sub()
                        Thread.Sleep(If(service.Length >= 4 AndAlso service(2) = &HFF AndAlso service(3) = 0, 5000, 250))
                        SyncLock Me
                            Reply = Tester
                            AddressByte = Sender
                            Respond(New Byte() {&H71}.Concat(service.Skip(1)).ToArray)
                        End SyncLock
                    End Sub)
                Done.Start()
            Case Else
                Respond(New Byte() {&H7F, service(0), &H11})
        End Select
    End Sub

    ''' <summary>A single frame where the answer fits, else a first frame that waits for flow control.</summary>
    Private Sub Respond(ByVal answer() As Byte)
        Dim Room As Integer = 7 - If(Address, 1, 0)
        If answer.Length <= Room Then
            Send(New Byte() {CByte(answer.Length)}.Concat(answer).ToArray)
        Else
            Send(New Byte() {CByte(&H10 Or (answer.Length >> 8)), CByte(answer.Length And &HFF)}.Concat(answer.Take(Room - 1)).ToArray)
            Rest = New Queue(Of Byte)(answer.Skip(Room - 1))
        End If
    End Sub

    Private Sub Send(ByVal data() As Byte)
        Dim Frame As New List(Of Byte)
        If Address Then Frame.Add(AddressByte)
        Frame.AddRange(data)
        Do While Frame.Count < 8
            Frame.Add(0)
        Loop
        Reply(Frame.ToArray)
    End Sub
End Class
