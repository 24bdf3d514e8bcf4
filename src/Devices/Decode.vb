Namespace Devices
''' <summary>
''' Turns the hex text of the WiFi adapter's answers and settings into bytes.
''' </summary>
Friend Class Decode
    ''' <summary>
    ''' Two hex digits a byte; text of odd length reads as if a 0 led it, so "7E0" gives 07 E0.
    ''' </summary>
    Public Function TextToByte(ByVal text As String) As Byte()
        If text.Length Mod 2 = 1 Then text = "0" & text
        Dim data(text.Length \ 2 - 1) As Byte
        For i As Int32 = 0 To data.Length - 1
            data(i) = Byte.Parse(text.Substring(i * 2, 2), Globalization.NumberStyles.HexNumber)
        Next
        Return data
    End Function
End Class
End Namespace
