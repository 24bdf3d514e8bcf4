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
        Process = Process.Start(New ProcessStartInfo("mono", """" & Program & """ " & args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Process.StandardOutput.ReadLine()       ' "Vehicle ready: ..."
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.Kill()
        Process.WaitForExit()
    End Sub
End Class

Public Class VehicleWithoutAddress
    Inherits Vehicle

    Public Sub New()
        MyBase.New("7E0 7E8 False")
    End Sub
End Class

Public Class DeviceTests
    Implements IClassFixture(Of Vehicle)

    Private Shared ReadOnly Vin() As Byte = Text.Encoding.ASCII.GetBytes("TORX TEST VIN 017")

    ''' <summary>Opens the driver as the start does, runs the job on it and closes it.</summary>
    Friend Shared Sub Run(ByVal job As Action(Of Devices.BRP), ParamArray args() As String)
        Dim Device As Devices.BRP = Startup.Connect(args)
        Try
            job(Device)
        Finally
            Device.Close()
        End Try
    End Sub

    Private Shared Sub Run(ByVal kind As String, ByVal job As Action(Of Devices.BRP))
        Run(job, kind, If(kind = "MPI", "0", "127.0.0.1"), "7E0", "7E8")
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
                      Assert.Equal(New Byte() {&H6E, 1, 0}, device.WriteCAN(1, New Byte() {&H2E, 1, 0, &HAA, &HBB}))
                      Assert.Equal(New Byte() {&H62, 1, 0, &HAA, &HBB}, device.WriteCAN(1, New Byte() {&H22, 1, 0}))
                      Assert.Equal(Devices.BRP.CanError.OK, device.ErrorCAN)
                  End Sub)
    End Sub

    ''' <summary>A long read gives the identifier's low byte and the value.</summary>
    <Theory, InlineData("WIFI"), InlineData("MPI")>
    Sub WritesAndReadsSeveralFrames(ByVal kind As String)
        Run(kind, Sub(device) WriteAndReadVin(device))
    End Sub

    Friend Shared Sub WriteAndReadVin(ByVal device As Devices.BRP)
        device.WriteCAN(1, New Byte() {&H2E, &HF1, &H90}.Concat(Vin).ToArray)
        Assert.Equal(Devices.BRP.CanError.OK, device.ErrorCAN)
        Assert.Equal(New Byte() {&H90}.Concat(Vin), device.WriteCAN(1, New Byte() {&H22, &HF1, &H90}))
    End Sub

    <Theory, InlineData("WIFI"), InlineData("MPI")>
    Sub GivesTheNegativeResponseCode(ByVal kind As String)
        Run(kind, Sub(device)
                      Assert.Null(device.WriteCAN(1, New Byte() {&H22, &H12, &H34}))
                      Assert.Equal(CType(&H31, Devices.BRP.CanError), device.ErrorCAN)
                  End Sub)
    End Sub

    <Theory, InlineData("WIFI"), InlineData("MPI")>
    Sub WaitsForAPendingAnswer(ByVal kind As String)
        Run(kind, Sub(device) Assert.Equal(New Byte() {&H71, 1, 2, 3}, device.WriteCAN(1, New Byte() {&H31, 1, 2, 3})))
    End Sub

    <Theory, InlineData("WIFI", "127.0.0.1"), InlineData("MPI", "0")>
    Sub GivesNoRespondingWhenNoUnitAnswers(ByVal kind As String, ByVal socket As String)
        Run(Sub(device)
                Assert.Null(device.WriteCAN(1, New Byte() {&H22, &HF1, &H90}))
                Assert.Equal(Devices.BRP.CanError.No_Responding, device.ErrorCAN)
            End Sub, kind, socket, "7E1", "7E9")
    End Sub

    <Fact>
    Sub WifiOpenFailsWhereNoAdapterListens()
        Assert.ThrowsAny(Of Net.Sockets.SocketException)(Sub() Startup.Connect({"WIFI", "127.0.0.2", "7E0", "7E8"}))
    End Sub
End Class

Public Class DeviceWithoutAddressTests
    Implements IClassFixture(Of VehicleWithoutAddress)

    <Fact>
    Sub MpiInModeTrueWritesAndReadsSeveralFrames()
        DeviceTests.Run(AddressOf DeviceTests.WriteAndReadVin, "MPI", "0", "7E0", "7E8", "500", "True")
    End Sub
End Class
