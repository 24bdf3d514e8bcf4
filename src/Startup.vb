''' <summary>
''' Console start of TORX.
''' TORX KEY &lt;mode&gt; &lt;key&gt; &lt;text&gt; prints Shield.Protect's OutKey.
''' TORX MPI|WIFI &lt;socket&gt; &lt;tester&gt; &lt;receiver&gt; [&lt;bitrate&gt; [&lt;mode&gt;]] opens the interface,
''' prints its serial, then sends each line of hex bytes from standard input with WriteCAN (the
''' first byte is WriteCAN's first argument) until the input ends or a line says quit; a line
''' restart calls Restart.
''' </summary>
Module Startup
    Sub Main(ByVal args() As String)
        If args(0).ToUpper = "KEY" Then
            Dim Protect As New Shield.Protect
            Protect.Mode = CByte(args(1))
            Protect.Key = args(2)
            Protect.SubKey = args(3)
            Console.WriteLine(Protect.OutKey)
            Return
        End If

        Dim Device As Devices.BRP = Nothing
        Try
            Device = Connect(args)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Environment.Exit(1)
        End Try
        Console.WriteLine(Device.Serial)
        Dim Line As String = Console.ReadLine()
        Do Until Line Is Nothing OrElse Line.Trim.ToLower = "quit"
            If Line.Trim.ToLower = "restart" Then
                Device.Restart()
            ElseIf Line.Trim <> "" Then
                Try
                    Dim Request() As Byte = Line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) Convert.ToByte(s, 16)).ToArray
                    Dim Answer() As Byte = Device.WriteCAN(Request(0), Request.Skip(1).ToArray)
                    Dim Text As String = ""
                    If Answer IsNot Nothing Then Text = BitConverter.ToString(Answer).Replace("-", " ") & " "
                    Console.WriteLine(vbLf & Text & Device.ErrorCAN.ToString)
                Catch ex As FormatException
                    Console.WriteLine(ex.Message)
                End Try
            End If
            Line = Console.ReadLine()
        Loop
        Device.Close()
    End Sub

    ''' <summary>
    ''' Creates the driver that args(0) names, sets it from the other arguments as Main takes them
    ''' and opens it.
    ''' </summary>
    Function Connect(ByVal args() As String) As Devices.BRP
        Dim Device As Devices.BRP
        If args(0).ToUpper = "MPI" Then Device = New Devices.MPI Else Device = New Devices.WIFI
        Device.Socket = args(1)
        Device.Tester = Convert.ToUInt32(args(2), 16)
        Dim Receiver As UInt32 = Convert.ToUInt32(args(3), 16)
        Device.Receiver = Receiver
        Device.Filter = Receiver
        Device.Mask = &H7FF
        Device.BitRate = If(args.Length > 4, args(4), "250")
        Device.Mode = args.Length > 5 AndAlso CBool(args(5))
        Device.Open()
        Return Device
    End Function
End Module
