' Tests Shield.Protect through a helper that sets Mode, Key and SubKey on a new instance and
' returns OutKey, then compares the result with fixed strings.
Imports Xunit

Public Class ProtectTests
    Private Shared Function OutKey(ByVal mode As Byte, ByVal text As String, Optional ByVal key As String = "PASSWORD") As String
        Dim Protect As New Shield.Protect
        Protect.Mode = mode
        Protect.Key = key
        Protect.SubKey = text
        Return Protect.OutKey
    End Function

    <Fact>
    Sub EncryptsAndDecryptsWithDes()
        Assert.Equal("41D351FB7C2CA667", OutKey(0, "SERIAL01"))
        ' Mode 1 applied to mode 0's output returns the original text.
        Assert.Equal("SERIAL01", OutKey(1, "41D351FB7C2CA667"))
    End Sub

    <Fact>
    Sub PadsAShortKeyOrTextWithZeros()
        Assert.Equal("B718BEC886CAA632", OutKey(0, "SERIAL01", "PASS"))
        Assert.Equal("16A0264848E4B6E8", OutKey(0, "SER"))
    End Sub

    <Fact>
    Sub GivesNothingForTextThatIsNotHex()
        ' An empty result, not an exception, is expected here.
        Assert.Equal("", OutKey(1, "SERIAL01SERIAL01"))
    End Sub
End Class
