Imports Port = Textlink.net.TL_Mainform.ComPort_Set_typ

Public Class AllgemeinefktTests
    <Fact>
    Public Sub Encoders_GiveFourBytesMostSignificantFirst()
        ' Every encoder returns four characters, most significant byte first; narrower types fill
        ' the leading bytes and pad with zeros. For example, 300 is 1*256+44, so the 16-bit form
        ' is "1 44 0 0" and the 32-bit form is "0 0 1 44".
        Assert.Equal("255 0 0 0", Codes(Encode_Bool(True)))
        Assert.Equal("0 0 0 0", Codes(Encode_Bool(False)))
        Assert.Equal("255 0 0 0", Codes(Encode_Integer8(-1)))
        Assert.Equal("1 44 0 0", Codes(Encode_Integer16(300)))
        Assert.Equal("255 255 0 0", Codes(Encode_Integer16(-1)))
        Assert.Equal("0 0 1 44", Codes(Encode_Integer32(300)))
        Assert.Equal("255 255 0 0", Codes(Encode_Unsigned16(65535)))
        Assert.Equal("128 0 0 0", Codes(Encode_Unsigned32(2147483648L)))
        ' 1.5 as an IEEE 754 single is 3FC00000 hex, which is 63 192 0 0.
        Assert.Equal("63 192 0 0", Codes(Encode_floating_point(1.5F)))
        ' A 32-character bit string with only its first and last bits set packs to 128 0 0 1.
        Assert.Equal("128 0 0 1", Codes(Encode_BitString("1" & New String("0"c, 30) & "1")))
    End Sub

    <Fact>
    Public Sub Converters_HexTimePageAndBinary()
        Assert.Equal("41FF00", DecString2HexString("A" & Chr(255) & Chr(0)))
        Assert.Equal("012C", Format_DecString2HexString("300", 4))
        Assert.Equal("-1", Format_DecString2HexString("3x", 4))
        Assert.Equal(26D, HexString2DecZahl("1a"))
        ' 10 h, 29 min and 1 s give 36000000 + 1740000 + 1000 = 37741000 ms. A one-digit hour
        ' gives -1 instead.
        Assert.Equal(37741000L, Get_ms_aus_ZeitStr("10:29:01"))
        Assert.Equal(-1L, Get_ms_aus_ZeitStr("1:29:01"))
        Assert.Equal(12S, Seitenfilter("12" & vbCrLf & "x"))
        Assert.True(IsBinary("0110"))
        Assert.False(IsBinary("012"))
        Dim vor, nach As Byte
        ' For "-12.5" the sign counts as a place before the point, so three before and one after.
        Assert.True(AnalyseFloat("-12.5", vor, nach))
        Assert.Equal({3, 1}, {CInt(vor), CInt(nach)})
        Assert.False(AnalyseFloat("x", vor, nach))
    End Sub

    <Fact>
    Public Sub SpecialCharacterCounts_AndComPortSettings()
        Dim s = "a" & Chr(24) & "b" & Chr(20) & vbCrLf
        ' Of the six characters, the two control codes and CR LF make four for
        ' Count_Sonderzeichen, while Count_Sonderzeichen2 counts only one.
        Assert.Equal(4, Count_Sonderzeichen(s))
        Assert.Equal(1, Count_Sonderzeichen2(s))
        ' Fills the shared ComPort_Set_typ fields in the order port, speed, data bits, parity,
        ' stop bits, buffer size.
        Split_ComPortsettings("3,19200,7,E,2,4096")
        Assert.Equal("3 19200 7 E 2 4096", String.Join(" ", Port.iPort, Port.ioSpeed, Port.ioData, Port.ioParity, Port.ioStop, Port.comBufferSize))
    End Sub
End Class
