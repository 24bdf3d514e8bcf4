Namespace Devices
''' <summary>
''' Base class of the CAN interface drivers (MPI, WIFI): opens the interface, sends a diagnostic
''' request to the control unit and gives back its answer.
''' </summary>
Friend MustInherit Class BRP
    ''' <summary>
    ''' Outcome of the last WriteCAN. Besides these, ErrorCAN holds the negative response code
    ''' (0x10 to 0xFF) that the control unit sent.
    ''' </summary>
    Public Enum CanError
        OK = 0
        No_Responding = 1
    End Enum

    Public MustOverride Sub Open()
    Public MustOverride Sub Close()
    Public MustOverride Sub Restart()
    Public MustOverride Property Socket() As String
    Public MustOverride Property Filter() As UInt32
    Public MustOverride Property Mask() As UInt32
    Public MustOverride Property BitRate() As String
    Public MustOverride ReadOnly Property State() As Boolean
    Public MustOverride ReadOnly Property Serial() As String
    Public MustOverride Property Mode() As Boolean
    Public MustOverride Property Receiver() As UInt32
    Public MustOverride Property Tester() As UInt32
    Public MustOverride ReadOnly Property InData() As Boolean
    Public MustOverride ReadOnly Property ErrorCAN() As CanError
    Public MustOverride WriteOnly Property Delay() As UInt32
    Public MustOverride ReadOnly Property Busy() As Boolean
    Public MustOverride Function WriteCAN(ByVal delay As UInt32, ByVal data As Byte()) As Byte()
End Class
End Namespace
