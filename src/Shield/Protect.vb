' Transforms one 8-byte block under a text password and returns the result as text, with a Mode
' byte choosing the direction and the text formats. A caller sets Mode first, then Key and SubKey,
' and then reads OutKey. The SubKey setter parses its text into block bytes by the Mode already
' set, and records whether parsing succeeded. OutKey passes the password and those bytes to
' GenerateKey, which gets 32 round-key words from GeneratePassKey and runs sixteen Feistel rounds
' over the block. Mode 0 reads raw characters, uses the round keys in forward order and emits 16
' hex digits; any other Mode reads hex, uses them in reverse and emits 8 characters, so a Mode 0
' result fed back under another Mode with the same Key restores the zero-padded block.
Namespace Shield
Public Class Protect

    ''' <summary>
    ''' Zero selects character input, forward key order and hex output; every other value selects
    ''' hex input, reversed key order and character output.
    ''' </summary>
    Private mMode As Byte
    ''' <summary>
    ''' Password text; OutKey reads its Length, so it must be assigned before OutKey is read, and an
    ''' empty value makes OutKey return an empty string.
    ''' </summary>
    Private mKey As String
    ''' <summary>
    ''' Block bytes parsed from SubKey at whatever length the text gave; GenerateKey pads or cuts
    ''' its own copy to eight bytes.
    ''' </summary>
    Private mSubKey() As Byte
    ''' <summary>
    ''' True only after a SubKey assignment parsed completely; OutKey returns an empty string while
    ''' it is False.
    ''' </summary>
    Private fSubkey As Boolean

    Public WriteOnly Property Mode() As Byte
        Set(ByVal value As Byte)
            Me.mMode = value
        End Set
    End Property

    Public WriteOnly Property Key() As String
        Set(ByVal value As String)
            Me.mKey = value
        End Set
    End Property

    ''' <summary>
    ''' Parses according to the current mMode, so Mode must be set before this; changing Mode later
    ''' does not reparse the stored bytes.
    ''' </summary>
    Public WriteOnly Property SubKey() As String
        Set(ByVal value As String)
            ' Cleared first so that a failing parse leaves the flag False even after an earlier
            ' successful assignment.
            Me.fSubkey = False
            Try
                If mMode = 0 Then
                    ' Character mode: one byte per character, taken from Asc.
                    ReDim Me.mSubKey(value.Length - 1)
                    For i As UInteger = 0 To value.Length - 1
                        Me.mSubKey(i) = Asc(value.Substring(i, 1))
                    Next
                    Me.fSubkey = True
                Else
                    ' Hex mode: two digits per byte, so "0AFF" gives a bound of 4 / 2 - 1 = 1 and
                    ' the bytes &H0A and &HFF; the division is floating point and ReDim rounds the
                    ' bound.
                    ReDim Me.mSubKey(value.Length / 2 - 1)
                    For i As UInteger = 0 To Me.mSubKey.Length - 1
                        ' A pair that is not hex makes Byte.Parse throw, and the Catch turns any
                        ' such exception into fSubkey False.
                        Me.mSubKey(i) = Byte.Parse(value.Substring(i * 2, 2), Globalization.NumberStyles.HexNumber)
                    Next
                    Me.fSubkey = True
                End If

            Catch ex As Exception
                Me.fSubkey = False
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Recomputes the transform on every read, using the current Key, Mode and last parsed SubKey.
    ''' </summary>
    Public ReadOnly Property OutKey() As String
        Get
            ' Both conditions are always evaluated, so mKey must have been assigned before this
            ' runs.
            If Me.mKey.Length = 0 Or Me.fSubkey = False Then Return ""
            ' GenerateKey always returns eight bytes.
            Dim tmp() As Byte = GenerateKey(Me.mKey, Me.mSubKey)

            Dim Result As String = ""
            For i As UInteger = 0 To tmp.Length - 1
                If (mMode = 0) Then
                    ' Hex gives one or two uppercase digits; a single digit gets a leading zero,
                    ' so 10 becomes "A" and is written "0A", and the whole result is 16
                    ' characters.
                    If Hex(tmp(i)).Length = 2 Then
                        Result = Result & Hex(tmp(i))
                    Else
                        Result = Result & "0" & Hex(tmp(i))
                    End If
                Else
                    ' One character per byte through Chr, the form the Mode 0 SubKey parser reads
                    ' back with Asc.
                    Result = Result & Chr(tmp(i))
                End If
            Next
            Return Result
        End Get
    End Property

    ''' <summary>
    ''' Each round feeds one half through two groups of four 64-entry tables, each indexed by six
    ''' bits of a key-mixed word, and XORs the combined outputs into the other half; the two halves
    ''' alternate roles for sixteen rounds.
    ''' </summary>
    Private Function GenerateKey(ByVal Password As String, ByVal Block() As Byte) As Byte()
        '*** SBox 7
        Dim SP7() As UInteger = _
        {2097152, 69206018, 67110914, 0, 2048, 67110914, 2099202, 69208064, _
            69208066, 2097152, 0, 67108866, 2, 67108864, 69206018, 2050, _
            67110912, 2099202, 2097154, 67110912, 67108866, 69206016, 69208064, 2097154, _
            69206016, 2048, 2050, 69208066, 2099200, 2, 67108864, 2099200, _
            67108864, 2099200, 2097152, 67110914, 67110914, 69206018, 69206018, 2, _
            2097154, 67108864, 67110912, 2097152, 69208064, 2050, 2099202, 69208064, _
            2050, 67108866, 69208066, 69206016, 2099200, 0, 2, 69208066, _
            0, 2099202, 69206016, 2048, 67108866, 67110912, 2048, 2097154}
        '*** SBox 5
        Dim SP5() As UInteger = _
        {256, 34078976, 34078720, 1107296512, 524288, 256, 1073741824, 34078720, _
            1074266368, 524288, 33554688, 1074266368, 1107296512, 1107820544, 524544, 1073741824, _
            33554432, 1074266112, 1074266112, 0, 1073742080, 1107820800, 1107820800, 33554688, _
            1107820544, 1073742080, 0, 1107296256, 34078976, 33554432, 1107296256, 524544, _
            524288, 1107296512, 256, 33554432, 1073741824, 34078720, 1107296512, 1074266368, _
            33554688, 1073741824, 1107820544, 34078976, 1074266368, 256, 33554432, 1107820544, _
            1107820800, 524544, 1107296256, 1107820800, 34078720, 0, 1074266112, 1107296256, _
            524544, 33554688, 1073742080, 524288, 0, 1074266112, 34078976, 1073742080}
        '*** SBox 3
        Dim SP3() As UInteger = _
        {520, 134349312, 0, 134348808, 134218240, 0, 131592, 134218240, _
            131080, 134217736, 134217736, 131072, 134349320, 131080, 134348800, 520, _
            134217728, 8, 134349312, 512, 131584, 134348800, 134348808, 131592, _
            134218248, 131584, 131072, 134218248, 8, 134349320, 512, 134217728, _
            134349312, 134217728, 131080, 520, 131072, 134349312, 134218240, 0, _
            512, 131080, 134349320, 134218240, 134217736, 512, 0, 134348808, _
            134218248, 131072, 134217728, 134349320, 8, 131592, 131584, 134217736, _
            134348800, 134218248, 520, 134348800, 131592, 8, 134348808, 131584}
        '*** SBox 1
        Dim SP1() As UInteger = _
        {16843776, 0, 65536, 16843780, 16842756, 66564, 4, 65536, _
            1024, 16843776, 16843780, 1024, 16778244, 16842756, 16777216, 4, _
            1028, 16778240, 16778240, 66560, 66560, 16842752, 16842752, 16778244, _
            65540, 16777220, 16777220, 65540, 0, 1028, 66564, 16777216, _
            65536, 16843780, 4, 16842752, 16843776, 16777216, 16777216, 1024, _
            16842756, 65536, 66560, 16777220, 1024, 4, 16778244, 66564, _
            16843780, 65540, 16842752, 16778244, 16777220, 1028, 66564, 16843776, _
            1028, 16778240, 16778240, 0, 65540, 66560, 0, 16842756}
        '*** SBox 8
        Dim SP8() As UInteger = _
        {268439616, 4096, 262144, 268701760, 268435456, 268439616, 64, 268435456, _
            262208, 268697600, 268701760, 266240, 268701696, 266304, 4096, 64, _
            268697600, 268435520, 268439552, 4160, 266240, 262208, 268697664, 268701696, _
            4160, 0, 0, 268697664, 268435520, 268439552, 266304, 262144, _
            266304, 262144, 268701696, 4096, 64, 268697664, 4096, 266304, _
            268439552, 64, 268435520, 268697600, 268697664, 268435456, 262144, 268439616, _
            0, 268701760, 262208, 268435520, 268697600, 268439552, 268439616, 0, _
            268701760, 266240, 266240, 4160, 4160, 262208, 268435456, 268701696}
        '*** SBox 6
        Dim SP6() As UInteger = _
        {536870928, 541065216, 16384, 541081616, 541065216, 16, 541081616, 4194304, _
            536887296, 4210704, 4194304, 536870928, 4194320, 536887296, 536870912, 16400, _
            0, 4194320, 536887312, 16384, 4210688, 536887312, 16, 541065232, _
            541065232, 0, 4210704, 541081600, 16400, 4210688, 541081600, 536870912, _
            536887296, 16, 541065232, 4210688, 541081616, 4194304, 16400, 536870928, _
            4194304, 536887296, 536870912, 16400, 536870928, 541081616, 4210688, 541065216, _
            4210704, 541081600, 0, 541065232, 16, 16384, 541065216, 4210704, _
            16384, 4194320, 536887312, 0, 541081600, 536870912, 4194320, 536887312}
        '*** SBox 4
        Dim SP4() As UInteger = _
        {8396801, 8321, 8321, 128, 8396928, 8388737, 8388609, 8193, _
            0, 8396800, 8396800, 8396929, 129, 0, 8388736, 8388609, _
            1, 8192, 8388608, 8396801, 128, 8388608, 8193, 8320, _
            8388737, 1, 8320, 8388736, 8192, 8396928, 8396929, 129, _
            8388736, 8388609, 8396800, 8396929, 129, 0, 0, 8396800, _
            8320, 8388736, 8388737, 1, 8396801, 8321, 8321, 128, _
            8396929, 129, 1, 8192, 8388609, 8193, 8396928, 8388737, _
            8193, 8320, 8388608, 8396801, 128, 8388608, 8192, 8396928}
        '*** SBox 2
        Dim SP2() As UInteger = _
        {2148565024, 2147516416, 32768, 1081376, 1048576, 32, 2148532256, 2147516448, _
            2147483680, 2148565024, 2148564992, 2147483648, 2147516416, 1048576, 32, 2148532256, _
            1081344, 1048608, 2147516448, 0, 2147483648, 32768, 1081376, 2148532224, _
            1048608, 2147483680, 0, 1081344, 32800, 2148564992, 2148532224, 32800, _
            0, 1081376, 2148532256, 1048576, 2147516448, 2148532224, 2148564992, 32768, _
            2148532224, 2147516416, 32, 2148565024, 1081376, 32, 32768, 2147483648, _
            32800, 2148564992, 1048576, 2147483680, 1048608, 2147516448, 2147483680, 1048608, _
            1081344, 0, 2147516416, 32800, 2147483648, 2148532256, 2148565024, 1081344}

        ' The Flag is mMode and only changes the order of the 32 words; the rounds below always
        ' read indexes 0 to 31 in sequence.
        Dim KeyArray() As Integer = GeneratePassKey(Password, mMode)

        Dim ValLeft As UInteger, ValRight As UInteger
        Dim Temp As UInteger, Rotated As UInteger
        '*** One 8-byte block: a shorter text is padded with zeros
        ReDim Preserve Block(7)
        ' ReDim Preserve above only replaces the local Block reference, so mSubKey keeps its
        ' length; bytes past the eighth are dropped. The block is packed big-endian, bytes 0 to 3
        ' into ValLeft and 4 to 7 into ValRight.
        ValLeft = CUInt(Block(0)) << &H18 Or CUInt(Block(1)) << 16 Or CUInt(Block(2)) << 8 Or Block(3)
        ValRight = CUInt(Block(4)) << &H18 Or CUInt(Block(5)) << 16 Or CUInt(Block(6)) << 8 Or Block(7)
        ' Each masked exchange swaps, between the halves, the bits selected by the mask where they
        ' differ: Temp collects those differences, and XORing it into both sides swaps them. These
        ' four and the one after the rotation form the opening bit rearrangement.
        Temp = (ValLeft >> 4 Xor ValRight) And &HF0F0F0FL : ValRight = ValRight Xor Temp : ValLeft = ValLeft Xor (Temp << 4)
        Temp = (ValLeft >> 16 Xor ValRight) And &HFFFFL : ValRight = ValRight Xor Temp : ValLeft = ValLeft Xor (Temp << 16)
        Temp = (ValRight >> 2 Xor ValLeft) And &H33333333L : ValLeft = ValLeft Xor Temp : ValRight = ValRight Xor (Temp << 2)
        Temp = (ValRight >> 8 Xor ValLeft) And &HFF00FFL : ValLeft = ValLeft Xor Temp : ValRight = ValRight Xor (Temp << 8)
        ' Rotates ValRight left by one: the doubling happens in Long, so it cannot overflow, the
        ' shift up and back down by 32 keeps the low 32 bits, and OR-ing in ValRight >> 31 puts
        ' the top bit at the bottom.
        Rotated = CULng(ValRight * 2) << 32 >> 32
        ValRight = Rotated And &HFFFFFFFF Or ValRight >> 31
        ' Swaps the bits at the &HAAAAAAAA positions where the two halves differ.
        Temp = (ValLeft Xor ValRight) And &HAAAAAAAAL : ValLeft = ValLeft Xor Temp : ValRight = ValRight Xor Temp
        ' ValLeft gets the same one-bit rotation, finished after Temp is taken from ValRight.
        Rotated = CULng(ValLeft * 2) << 32 >> 32
        ' Round 0, first step: ValRight rotated right by four, mixed with key word 0; the low six
        ' bits of each byte index SP7, SP5, SP3 and SP1. Masking to six bits loses nothing from
        ' the key because every key byte is below &H40.
        Temp = (ValRight >> 4 Or ValRight << 28) Xor KeyArray(0)
        ValLeft = Rotated And &HFFFFFFFF Or ValLeft >> 31
        ValLeft = ValLeft Xor SP7(Temp And &H3F) Xor SP5((Temp >> 8) And &H3F) Xor SP3((Temp >> 16) And &H3F) Xor SP1((Temp >> 24) And &H3F)
        ' Second step of the round: unrotated ValRight with the odd key word, indexing SP8, SP6,
        ' SP4 and SP2; both results XOR into ValLeft.
        Temp = KeyArray(1) Xor ValRight
        ValLeft = ValLeft Xor SP8(Temp And &H3F) Xor SP6((Temp >> 8) And &H3F) Xor SP4((Temp >> 16) And &H3F) Xor SP2((Temp >> 24) And &H3F)
        ' Roles swap each round: here ValLeft feeds the tables and ValRight absorbs them. Round r,
        ' counting from 0, always uses key words 2r and 2r+1.
        Temp = (ValLeft >> 4 Or ValLeft << 28) Xor KeyArray(2)
        ValRight = ValRight Xor SP7(Temp And &H3F) Xor SP5((Temp >> 8) And &H3F) Xor SP3((Temp >> 16) And &H3F) Xor SP1((Temp >> 24) And &H3F)
        Temp = ValLeft Xor KeyArray(3)
        ValRight = ValRight Xor SP8(Temp And &H3F) Xor SP6((Temp >> 8) And &H3F) Xor SP4((Temp >> 16) And &H3F) Xor SP2((Temp >> 24) And &H3F)
        Temp = (ValRight >> 4 Or ValRight << 28) Xor KeyArray(4)
        ValLeft = ValLeft Xor SP7(Temp And &H3F) Xor SP5((Temp >> 8) And &H3F) Xor SP3((Temp >> 16) And &H3F) Xor SP1((Temp >> 24) And &H3F)
        Temp = ValRight Xor KeyArray(5)
        ValLeft = ValLeft Xor SP8(Temp And &H3F) Xor SP6((Temp >> 8) And &H3F) Xor SP4((Temp >> 16) And &H3F) Xor SP2((Temp >> 24) And &H3F)
        Temp = (ValLeft >> 4 Or ValLeft << 28) Xor KeyArray(6)
        ValRight = ValRight Xor SP7(Temp And &H3F) Xor SP5((Temp >> 8) And &H3F) Xor SP3((Temp >> 16) And &H3F) Xor SP1((Temp >> 24) And &H3F)
        Temp = KeyArray(7) Xor ValLeft
        ValRight = ValRight Xor SP8(Temp And &H3F) Xor SP6((Temp >> 8) And &H3F) Xor SP4((Temp >> 16) And &H3F) Xor SP2((Temp >> 24) And &H3F)
        Temp = (ValRight >> 4 Or ValRight << 28) Xor KeyArray(8)
        ValLeft = ValLeft Xor SP7(Temp And &H3F) Xor SP5((Temp >> 8) And &H3F) Xor SP3((Temp >> 16) And &H3F) Xor SP1((Temp >> 24) And &H3F)
        Temp = ValRight Xor KeyArray(9)
        ValLeft = ValLeft Xor SP8(Temp And &H3F) Xor SP6((Temp >> 8) And &H3F) Xor SP4((Temp >> 16) And &H3F) Xor SP2((Temp >> 24) And &H3F)
        Temp = (ValLeft >> 4 Or ValLeft << 28) Xor KeyArray(10)
        ValRight = ValRight Xor SP7(Temp And &H3F) Xor SP5((Temp >> 8) And &H3F) Xor SP3((Temp >> 16) And &H3F) Xor SP1((Temp >> 24) And &H3F)
        Temp = KeyArray(11) Xor ValLeft
        ValRight = ValRight Xor SP8(Temp And &H3F) Xor SP6((Temp >> 8) And &H3F) Xor SP4((Temp >> 16) And &H3F) Xor SP2((Temp >> 24) And &H3F)
        Temp = (ValRight >> 4 Or ValRight << 28) Xor KeyArray(12)
        ValLeft = ValLeft Xor SP7(Temp And &H3F) Xor SP5((Temp >> 8) And &H3F) Xor SP3((Temp >> 16) And &H3F) Xor SP1((Temp >> 24) And &H3F)
        Temp = ValRight Xor KeyArray(13)
        ValLeft = ValLeft Xor SP8(Temp And &H3F) Xor SP6((Temp >> 8) And &H3F) Xor SP4((Temp >> 16) And &H3F) Xor SP2((Temp >> 24) And &H3F)
        Temp = (ValLeft >> 4 Or ValLeft << 28) Xor KeyArray(14)
        ValRight = ValRight Xor SP7(Temp And &H3F) Xor SP5((Temp >> 8) And &H3F) Xor SP3((Temp >> 16) And &H3F) Xor SP1((Temp >> 24) And &H3F)
        Temp = KeyArray(15) Xor ValLeft
        ValRight = ValRight Xor SP8(Temp And &H3F) Xor SP6((Temp >> 8) And &H3F) Xor SP4((Temp >> 16) And &H3F) Xor SP2((Temp >> 24) And &H3F)
        Temp = (ValRight >> 4 Or ValRight << 28) Xor KeyArray(16)
        ValLeft = ValLeft Xor SP7(Temp And &H3F) Xor SP5((Temp >> 8) And &H3F) Xor SP3((Temp >> 16) And &H3F) Xor SP1((Temp >> 24) And &H3F)
        Temp = ValRight Xor KeyArray(17)
        ValLeft = ValLeft Xor SP8(Temp And &H3F) Xor SP6((Temp >> 8) And &H3F) Xor SP4((Temp >> 16) And &H3F) Xor SP2((Temp >> 24) And &H3F)
        Temp = (ValLeft >> 4 Or ValLeft << 28) Xor KeyArray(18)
        ValRight = ValRight Xor SP7(Temp And &H3F) Xor SP5((Temp >> 8) And &H3F) Xor SP3((Temp >> 16) And &H3F) Xor SP1((Temp >> 24) And &H3F)
        Temp = KeyArray(19) Xor ValLeft
        ValRight = ValRight Xor SP8(Temp And &H3F) Xor SP6((Temp >> 8) And &H3F) Xor SP4((Temp >> 16) And &H3F) Xor SP2((Temp >> 24) And &H3F)
        Temp = (ValRight >> 4 Or ValRight << 28) Xor KeyArray(20)
        ValLeft = ValLeft Xor SP7(Temp And &H3F) Xor SP5((Temp >> 8) And &H3F) Xor SP3((Temp >> 16) And &H3F) Xor SP1((Temp >> 24) And &H3F)
        Temp = ValRight Xor KeyArray(21)
        ValLeft = ValLeft Xor SP8(Temp And &H3F) Xor SP6((Temp >> 8) And &H3F) Xor SP4((Temp >> 16) And &H3F) Xor SP2((Temp >> 24) And &H3F)
        Temp = (ValLeft >> 4 Or ValLeft << 28) Xor KeyArray(22)
        ValRight = ValRight Xor SP7(Temp And &H3F) Xor SP5((Temp >> 8) And &H3F) Xor SP3((Temp >> 16) And &H3F) Xor SP1((Temp >> 24) And &H3F)
        Temp = KeyArray(23) Xor ValLeft
        ValRight = ValRight Xor SP8(Temp And &H3F) Xor SP6((Temp >> 8) And &H3F) Xor SP4((Temp >> 16) And &H3F) Xor SP2((Temp >> 24) And &H3F)
        Temp = (ValRight >> 4 Or ValRight << 28) Xor KeyArray(24)
        ValLeft = ValLeft Xor SP7(Temp And &H3F) Xor SP5((Temp >> 8) And &H3F) Xor SP3((Temp >> 16) And &H3F) Xor SP1((Temp >> 24) And &H3F)
        Temp = ValRight Xor KeyArray(25)
        ValLeft = ValLeft Xor SP8(Temp And &H3F) Xor SP6((Temp >> 8) And &H3F) Xor SP4((Temp >> 16) And &H3F) Xor SP2((Temp >> 24) And &H3F)
        Temp = (ValLeft >> 4 Or ValLeft << 28) Xor KeyArray(26)
        ValRight = ValRight Xor SP7(Temp And &H3F) Xor SP5((Temp >> 8) And &H3F) Xor SP3((Temp >> 16) And &H3F) Xor SP1((Temp >> 24) And &H3F)
        Temp = KeyArray(27) Xor ValLeft
        ValRight = ValRight Xor SP8(Temp And &H3F) Xor SP6((Temp >> 8) And &H3F) Xor SP4((Temp >> 16) And &H3F) Xor SP2((Temp >> 24) And &H3F)
        Temp = (ValRight >> 4 Or ValRight << 28) Xor KeyArray(28)
        ValLeft = ValLeft Xor SP7(Temp And &H3F) Xor SP5((Temp >> 8) And &H3F) Xor SP3((Temp >> 16) And &H3F) Xor SP1((Temp >> 24) And &H3F)
        Temp = ValRight Xor KeyArray(29)
        ValLeft = ValLeft Xor SP8(Temp And &H3F) Xor SP6((Temp >> 8) And &H3F) Xor SP4((Temp >> 16) And &H3F) Xor SP2((Temp >> 24) And &H3F)
        Temp = (ValLeft >> 4 Or ValLeft << 28) Xor KeyArray(30)
        ValRight = ValRight Xor SP7(Temp And &H3F) Xor SP5((Temp >> 8) And &H3F) Xor SP3((Temp >> 16) And &H3F) Xor SP1((Temp >> 24) And &H3F)
        ' The last round ends in ValRight with no half swap after it; the output order below makes
        ' up for that.
        Temp = KeyArray(31) Xor ValLeft
        ValRight = ValRight Xor SP8(Temp And &H3F) Xor SP6((Temp >> 8) And &H3F) Xor SP4((Temp >> 16) And &H3F) Xor SP2((Temp >> 24) And &H3F)
        ' Rotates both halves right by one to undo the opening rotations; the exchanges that
        ' follow repeat the opening ones in reverse order with roles flipped, inverting the
        ' opening rearrangement.
        ValRight = ValRight << 31 Or ValRight >> 1
        Temp = (ValLeft Xor ValRight) And &HAAAAAAAAL : ValLeft = ValLeft Xor Temp : ValRight = ValRight Xor Temp
        ValLeft = ValLeft >> 1 Or ValLeft << 31
        Temp = (ValLeft >> 8 Xor ValRight) And &HFF00FFL : ValRight = ValRight Xor Temp : ValLeft = ValLeft Xor (Temp << 8)
        Temp = (ValLeft >> 2 Xor ValRight) And &H33333333L : ValRight = ValRight Xor Temp : ValLeft = ValLeft Xor (Temp << 2)
        Temp = (ValRight >> 16 Xor ValLeft) And &HFFFFL : ValLeft = ValLeft Xor Temp : ValRight = ValRight Xor (Temp << 16)
        Temp = (ValRight >> 4 Xor ValLeft) And &HF0F0F0FL : ValLeft = ValLeft Xor Temp : ValRight = ValRight Xor (Temp << 4)
        Dim CharEx(7) As Byte
        ' Halves are written ValRight first, then ValLeft, each big-endian; every value is shifted
        ' or masked to at most eight bits, so CByte cannot overflow.
        CharEx(0) = CByte(ValRight >> &H18)
        CharEx(1) = CByte((ValRight >> 16) And &HFFL)
        CharEx(2) = CByte((ValRight >> 8) And &HFFL)
        CharEx(3) = CByte(ValRight And &HFFL)
        CharEx(4) = CByte(ValLeft >> &H18)
        CharEx(5) = CByte((ValLeft >> 16) And &HFFL)
        CharEx(6) = CByte((ValLeft >> 8) And &HFFL)
        CharEx(7) = CByte(ValLeft And &HFFL)
        Return CharEx
    End Function

    ''' <summary>
    ''' Builds 32 round-key words, two per round, from the first eight password bytes. A Flag of 0
    ''' reads the shift table forward; any other Flag reads it backward, so round KeyNo gets the key
    ''' that round 15 - KeyNo gets under Flag 0.
    ''' </summary>
    Private Function GeneratePassKey(ByVal Password As String, ByVal Flag As Byte) As Integer()
        '*** The array of Initial key selector
        Dim K_ISK() As Byte = _
        {57, 49, 41, 33, 25, 17, 9, 1, 58, 50, 42, 34, _
            26, 18, 10, 2, 59, 51, 43, 35, 27, 19, 11, 3, _
            60, 52, 44, 36, 63, 55, 47, 39, 31, 23, 15, 7, _
            62, 54, 46, 38, 30, 22, 14, 6, 61, 53, 45, 37, _
            29, 21, 13, 5, 28, 20, 12, 4}
        '*** The array of bit mask
        Dim K_bM() As Byte = {&H80, &H0, _
            &H40, &H0, _
            &H20, &H0, _
            &H10, &H0, _
            &H8, &H0, _
            &H4, &H0, _
            &H2, &H0, _
            &H1, &H0}
        '*** The array of Left key shift Count
        Dim SK_lsc() As Byte = {1, 2, 4, 6, 8, 10, 12, 14, 15, 17, 19, 21, 23, 25, 27, 28}
        '*** The matrix of Final Bit Shifter
        Dim SK_FBS() As Byte = _
        {14, 17, 11, 24, 1, 5, _
            3, 28, 15, 6, 21, 10, _
            23, 19, 12, 4, 26, 8, _
            16, 7, 27, 20, 13, 2, _
            41, 52, 31, 37, 47, 55, _
            30, 40, 51, 45, 33, 48, _
            44, 49, 39, 56, 34, 53, _
            46, 42, 50, 36, 29, 32}

        ' SKey1 holds 56 selected bits as 0 or 1. SKey2 holds them after rotation, 1-based to
        ' match the SK_FBS entries, so index 0 is unused. SKey3 holds one round's eight groups of
        ' six bits.
        Dim SKey1(55) As Byte
        Dim SKey2(56) As Byte
        Dim SKey3(7) As Byte
        Dim SubKey(31) As Integer
        Dim Bit As Byte
        Dim kar As Char()
        kar = Password.ToCharArray
        '*** A key shorter than 8 characters is padded with zeros
        Dim Temp(Math.Max(Password.Length, 8) - 1) As Byte
        ' Each character code is shifted left one bit inside its byte, dropping its top bit and
        ' leaving bit 0 zero. The largest K_ISK entry is 63, so only bytes 0 to 7 are read and
        ' characters past the eighth do not change the keys.
        For i As Byte = 0 To Password.Length - 1
            Temp(i) = Asc(kar(i))
            Temp(i) = Temp(i) << 1
        Next i
        Dim x As Byte = 0
        Dim Pos As Byte, BitNo As Byte, Cur As Byte
        Do
            ' Entries are 1-based bit numbers counted from the most significant bit of Temp(0): 57
            ' becomes Pos 56, byte 56 >> 3 = 7, bit 56 And 7 = 0, mask K_bM(0) = &H80.
            Pos = K_ISK(x)             '*** Save true position
            Pos = Pos - 1              '*** Change to real position
            BitNo = Pos                '*** Save it to BitNo
            BitNo = BitNo And 7        '*** Using for get bit mask
            Bit = 1                    '*** Set simple bit
            Pos = Pos >> 3             '*** find actual place
            Cur = Temp(Pos)            '*** load the true byte
            ' Masks sit at even K_bM indexes with zeros between them, hence BitNo * 2.
            Cur = Cur And K_bM(BitNo * 2)
            If Cur = 0 Then Bit = Bit - 1  '*** Get the bit state
            SKey1(x) = Bit
            ' The loop ends once x passes &H37, after filling SKey1(0) through SKey1(55).
            x = x + 1
        Loop Until x > &H37

        '*** Loop Process for each Sub Key
        Dim KeyNo As Byte = 0
        ' One pass per round key, KeyNo 0 to 15.
        Do
            Dim Idx As Byte, Sum As Byte
            Dim Tmp1 As Integer
            ' Cleared each pass because bits are only ORed into SKey3.
            For y As Byte = 0 To 7
                SKey3(y) = &H0
            Next y
            For y As Byte = 0 To &H37
                If Flag = 0 Then
                    Idx = KeyNo
                Else
                    Idx = &HF - KeyNo
                End If
                ' SK_lsc holds the total left rotation for that round, so each pass rotates SKey1
                ' afresh and nothing carries from one round to the next.
                Sum = SK_lsc(Idx) + y
                Idx = Sum
                ' Each 28-bit half rotates within itself: indexes for y below 28 wrap at 28, the
                ' rest wrap at 56. For KeyNo 0 (shift 1), y = 27 gives Sum 28 and reads SKey1(0);
                ' y = 55 gives Sum 56 and reads SKey1(28). The largest Sum, 28 + 55, fits in a
                ' Byte.
                Bit = &H1C
                If y >= &H1C Then Bit = Bit + &H1C
                If Bit <= Idx Then Idx = Sum - &H1C Else Idx = Sum
                SKey2(y + 1) = SKey1(Idx)
            Next y
            For y As Byte = 0 To &H2F
                ' SK_FBS picks 48 of the 56 rotated bits by 1-based index; output bit y goes to
                ' group y \ 6 at position y Mod 6, most significant first.
                Idx = SK_FBS(y)
                If SKey2(Idx) Then
                    Idx = y Mod &H6
                    ' Masks shifted right by two run from &H20 down to &H01, so each SKey3 byte
                    ' keeps six bits right-aligned; y = 7 gives K_bM(2) >> 2 = &H10 in SKey3(1).
                    Bit = K_bM(Idx * 2)
                    Bit = Bit >> 2
                    SKey3(Int(y / &H6)) = SKey3(Int(y / &H6)) Or Bit
                End If
            Next y
            ' Even groups make the even word and odd groups the odd word; group g lands in the
            ' byte that GenerateKey sends to the table commented SBox g+1. Every byte is below
            ' &H40, so the words stay positive.
            Tmp1 = CInt(SKey3(0)) << 24 Or CInt(SKey3(2)) << 16 Or CInt(SKey3(4)) << 8 Or SKey3(6)
            SubKey(KeyNo * 2) = Tmp1
            Tmp1 = CInt(SKey3(1)) << 24 Or CInt(SKey3(3)) << 16 Or CInt(SKey3(5)) << 8 Or SKey3(7)
            SubKey(KeyNo * 2 + 1) = Tmp1
            KeyNo = KeyNo + 1
        Loop Until KeyNo > &HF
        ' Entries 2r and 2r+1 belong to round r.
        Return SubKey
    End Function

End Class
End Namespace
