' Integration tests that run Vehicle.exe as a separate process and drive both the MPI and WIFI
' drivers against it through Startup.Connect. Each test opens a driver with Run, sends UDS
' requests with WriteCAN, and checks both the returned bytes and ErrorCAN. A class fixture gives
' each test class its own Vehicle process, which is killed when the class ends. AdapterLossTests
' instead starts and kills its own process inside the test, so that it can remove the adapter
' while a driver is connected.
Imports System.IO
Imports Xunit

' The drivers share the vehicle stand-in's ports, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Starts the vehicle stand-in (stubs/Vehicle) for a test class and stops it after.</summary>
Public Class Vehicle
    Implements IDisposable
    Private ReadOnly Process As Process

    Public Sub New()
        Me.New("")
    End Sub

    Protected Sub New(ByVal args As String)
        Dim Program As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Vehicle.exe")
        ' Vehicle prints its ready line only after it has bound UDP 35001 and started listening on
        ' TCP 35000. Blocking on that line here means no test can try to connect before the ports
        ' exist.
        Process = Process.Start(New ProcessStartInfo("mono", """" & Program & """ " & args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Process.StandardOutput.ReadLine()       ' "Vehicle ready: ..."
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Vehicle serves until it is stopped, so it has to be killed. Waiting for it to exit frees
        ' its ports before the next fixture starts another process on them.
        Process.Kill()
        Process.WaitForExit()
    End Sub
End Class

Public Class VehicleWithoutAddress
    Inherits Vehicle

    Public Sub New()
        ' Keeps the default ids 7E0 and 7E8, but the ECU then expects and sends frames with no
        ' leading address byte.
        MyBase.New("7E0 7E8 False")
    End Sub
End Class

Public Class DeviceTests
    Implements IClassFixture(Of Vehicle)

    ''' <summary>
    ''' Seventeen bytes, the same length as the VIN already in the ECU's table under F190, so
    ''' reading it back proves that the write replaced the old value.
    ''' </summary>
    Private Shared ReadOnly Vin() As Byte = Text.Encoding.ASCII.GetBytes("TORX TEST VIN 017")
    ' Long enough that the request needs more than 15 consecutive frames in both modes.
    Private Shared ReadOnly Calibration() As Byte = Enumerable.Range(0, 120).Select(Function(i) CByte(i)).ToArray

    ''' <summary>Opens the driver as the start does, runs the job on it and closes it.</summary>
    Friend Shared Sub Run(ByVal job As Action(Of Devices.BRP), ParamArray args() As String)
        ' Parses the arguments just as the console start does. The Finally block closes the device
        ' even when an assertion fails, so the next test can open the interface again.
        Dim Device As Devices.BRP = Startup.Connect(args)
        Try
            job(Device)
        Finally
            Device.Close()
        End Try
    End Sub

    Friend Shared Sub Run(ByVal kind As String, ByVal job As Action(Of Devices.BRP))
        ' The socket is 0 for MPI and the loopback address for WIFI. The ids 7E0 and 7E8 match
        ' Vehicle's defaults, so the ECU answers.
        Run(job, kind, If(kind = "MPI", "0", "127.0.0.1"), "7E0", "7E8")
    End Sub

    ''' <summary>Runs the job on another thread and fails when it has not ended within the seconds given.</summary>
    Friend Shared Sub Within(ByVal seconds As Integer, ByVal job As Action)
        ' If the wait times out, the job keeps running on its pool thread; only the assertion
        ' fails.
        Assert.True(Task.Run(job).Wait(seconds * 1000), "The job did not end in time.")
    End Sub

    <Theory, InlineData("WIFI", "OBD000001"), InlineData("MPI", "HW000001")>
    Sub OpensAndGivesTheSerial(ByVal kind As String, ByVal serial As String)
        Run(kind, Sub(device)
                      Assert.True(device.State)
                      Assert.Equal(serial, device.Serial)
                  End Sub)
    End Sub

    <Theory, InlineData("WIFI"), InlineData("MPI")>
    Sub WritesAndReadsASingleFrame(ByVal kind As String)
        Run(kind, Sub(device)
                      ' Closing and then reopening checks that a driver can be opened a second
                      ' time on the same interface.
                      device.Close()
                      device.Open()
                      Threading.Thread.Sleep(100)       ' the requests come a little after Open
                      ' The write puts AA BB under 0100, and the ECU answers 6E 01 00. The read
                      ' then gives 62 01 00 AA BB. Both answers fit in a single frame and come
                      ' back whole.
                      Assert.Equal(New Byte() {&H6E, 1, 0}, device.WriteCAN(1, New Byte() {&H2E, 1, 0, &HAA, &HBB}))
                      Assert.Equal(New Byte() {&H62, 1, 0, &HAA, &HBB}, device.WriteCAN(1, New Byte() {&H22, 1, 0}))
                      Assert.Equal(Devices.BRP.CanError.OK, device.ErrorCAN)
                  End Sub)
    End Sub

    ''' <summary>A long read gives the identifier's low byte and the value.</summary>
    <Theory, InlineData("WIFI"), InlineData("MPI")>
    Sub WritesAndReadsSeveralFrames(ByVal kind As String)
        Run(kind, Sub(device) WriteAndReadRecords(device))
    End Sub

    Friend Shared Sub WriteAndReadRecords(ByVal device As Devices.BRP)
        ' The read answers are 62 F1 90 plus 17 bytes and 62 F1 A0 plus 120 bytes. Both are longer
        ' than one frame, so each arrives as a first frame, a flow control exchange and
        ' consecutive frames.
        For Each Record As Byte() In {New Byte() {&HF1, &H90}.Concat(Vin).ToArray, New Byte() {&HF1, &HA0}.Concat(Calibration).ToArray}
            device.WriteCAN(1, New Byte() {&H2E}.Concat(Record).ToArray)
            Assert.Equal(Devices.BRP.CanError.OK, device.ErrorCAN)
            ' For a long answer WriteCAN starts at the identifier's low byte. For the VIN this
            ' means 90 followed by the 17 VIN bytes, which is Record.Skip(1).
            Assert.Equal(Record.Skip(1), device.WriteCAN(1, New Byte() {&H22}.Concat(Record.Take(2)).ToArray))
        Next
    End Sub

    <Theory, InlineData("WIFI"), InlineData("MPI")>
    Sub GivesTheNegativeResponseCode(ByVal kind As String)
        Run(kind, Sub(device)
                      ' Identifier 1234 is not in the ECU's table, so the ECU answers 7F 22 31.
                      ' WriteCAN then gives Nothing and reports 0x31 through ErrorCAN.
                      Assert.Null(device.WriteCAN(1, New Byte() {&H22, &H12, &H34}))
                      Assert.Equal(CType(&H31, Devices.BRP.CanError), device.ErrorCAN)
                  End Sub)
    End Sub

    <Theory, InlineData("WIFI"), InlineData("MPI")>
    Sub WaitsForAPendingAnswer(ByVal kind As String)
        ' The ECU first answers 7F 31 78 (pending), then 71 01 02 03 about 250 ms later. The
        ' driver must keep waiting past the pending code to return the final answer.
        Run(kind, Sub(device) Assert.Equal(New Byte() {&H71, 1, 2, 3}, device.WriteCAN(1, New Byte() {&H31, 1, 2, 3})))
    End Sub

    <Theory, InlineData("WIFI", "127.0.0.1"), InlineData("MPI", "0")>
    Sub GivesNoRespondingWhenNoUnitAnswers(ByVal kind As String, ByVal socket As String)
        Run(Sub(device)
                ' The ECU takes only frames with id 7E0, so a request sent on 7E1 is never
                ' answered.
                Assert.Null(device.WriteCAN(1, New Byte() {&H22, &HF1, &H90}))
                Assert.Equal(Devices.BRP.CanError.No_Responding, device.ErrorCAN)
            End Sub, kind, socket, "7E1", "7E9")
    End Sub

    ''' <summary>Routine start 81 asks for no positive answer; MPI sends the request three times, then gives up.</summary>
    <Theory, InlineData("WIFI"), InlineData("MPI")>
    Sub GivesNoRespondingWhenALongRequestGetsNoAnswer(ByVal kind As String)
        Within(10, Sub() Run(kind, Sub(device)
                                       ' Bit 0x80 in 81 makes the ECU return without sending any
                                       ' answer. Within bounds the driver's waiting and retries to
                                       ' 10 s.
                                       Assert.Null(device.WriteCAN(1, New Byte() {&H31, &H81, 1, 2, 3, 4, 5}))
                                       Assert.Equal(Devices.BRP.CanError.No_Responding, device.ErrorCAN)
                                   End Sub))
    End Sub

    <Fact>
    Sub OpenFailsWhereNoInterfaceIs()
        Assert.ThrowsAny(Of Net.Sockets.SocketException)(Sub() Startup.Connect({"WIFI", "127.0.0.2", "7E0", "7E8"}))
        Assert.Throws(Of ApplicationException)(Sub() Startup.Connect({"MPI", "1", "7E0", "7E8"}))
    End Sub
End Class

''' <summary>Routine FF00 answers pending at once and ends after 5 s; its own vehicle keeps the late answer from other tests.</summary>
Public Class SlowRoutineTests
    Implements IClassFixture(Of Vehicle)

    <Theory, InlineData(4), InlineData(7)>
    Sub WifiGivesNoRespondingWhenTheAnswerStaysPending(ByVal length As Integer)
        DeviceTests.Run("WIFI", Sub(device)
                                    ' Both requests start 31 01 FF 00. The ECU therefore answers
                                    ' pending at once but sends its final answer only after 5000
                                    ' ms. The driver must give up with No_Responding before then;
                                    ' Take(4) and Take(7) try a short and a longer form of the
                                    ' request.
                                    Assert.Null(device.WriteCAN(1, New Byte() {&H31, 1, &HFF, 0, 1, 2, 3}.Take(length).ToArray))
                                    Assert.Equal(Devices.BRP.CanError.No_Responding, device.ErrorCAN)
                                End Sub)
    End Sub
End Class

Public Class AdapterLossTests
    <Fact>
    Sub WifiGivesNoRespondingWhenTheAdapterIsGone()
        ' Not a class fixture, so the test itself can kill the process while the driver is still
        ' connected.
        Dim Vehicle As New Vehicle
        DeviceTests.Within(30, Sub() DeviceTests.Run("WIFI", Sub(device)
                                                                 Vehicle.Dispose()
                                                                 Assert.Null(device.WriteCAN(1, New Byte() {&H22, &HF1, &H90}))
                                                                 Assert.Equal(Devices.BRP.CanError.No_Responding, device.ErrorCAN)
                                                             End Sub))
    End Sub
End Class

Public Class DeviceWithoutAddressTests
    Implements IClassFixture(Of VehicleWithoutAddress)

    <Fact>
    Sub MpiInModeTrueWritesAndReadsSeveralFrames()
        ' Pairs the MPI driver in mode True, at bitrate 500, with the Vehicle that sends and
        ' expects no address byte. It runs the same long write and read as
        ' WritesAndReadsSeveralFrames.
        DeviceTests.Run(AddressOf DeviceTests.WriteAndReadRecords, "MPI", "0", "7E0", "7E8", "500", "True")
    End Sub
End Class
