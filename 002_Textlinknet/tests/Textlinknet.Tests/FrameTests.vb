Imports System.Linq

Public Class FrameTests
    <Fact>
    Public Sub Modbus_ReadAndCommEventFrames_EndWithCrcLowByteFirst()
        ' The frame builders read Global_BusAdresse, which is shared state, for the first byte, so
        ' each test sets it before building.
        TL_Mainform.Global_BusAdresse = 1
        ' Address 1, function 3, start register 0 0, count 0 10, then the two CRC bytes.
        Assert.Equal("1 3 0 0 0 10 197 205", Codes(Create_Read_ModBus_Register(0, 10)))
        Assert.Equal("1 11 65 231", Codes(Create_fetch_comm_event_counter()))
    End Sub

    <Fact>
    Public Sub Modbus_TextFrame_PadsToWholeRegistersFromRegister1()
        TL_Mainform.Global_BusAdresse = 1
        ' Function 16 writes from register 1. "AB" and "ABC" both take two registers (four bytes),
        ' zero-filled after the text, so only the CRC differs.
        Assert.Equal("1 16 0 1 0 2 4 65 66 0 0 134 75", Codes(GetModBusStr("AB")))
        Assert.Equal("1 16 0 1 0 2 4 65 66 67 0 183 123", Codes(GetModBusStr("ABC")))
    End Sub

    <Fact>
    Public Sub Modbus_PageRecallFrame_WithAndWithoutPage()
        TL_Mainform.Global_BusAdresse = 1
        Assert.Equal("1 16 0 0 0 1 2 0 0 166 80", Codes(Create_PMR("x", 0, False)))
        TL_Mainform.Global_BusAdresse = 7
        ' Clearing the codes of variables 1 to 8 of page 3 leaves variable 1 as the only variable
        ' data in the frame.
        For i = 1 To 8
            TL_Mainform.TLVariable(i, 3).Code = ""
        Next
        TL_Mainform.TLVariable(1, 3).Code = Encode_Unsigned8(42)
        TL_Mainform.TLVariable(1, 3).VTyp = 5
        ' The 18 registers hold 36 data bytes: the eight shown plus 28 zeros.
        Assert.Equal("7 16 0 0 0 18 36 192 0 0 3 0 42 0 0" & String.Concat(Enumerable.Repeat(" 0", 28)) & " 56 48", Codes(Create_PMR("x", 3, True)))
    End Sub

    <Fact>
    Public Sub Profibus_InitAndSlaveSetupTelegrams()
        ' The check byte is the sum of the data bytes modulo 256: 5+1+73 = 79. In the next line,
        ' 131+129+93+60+62 = 475, less 256 gives 219. Setup telegrams carry 131 and 129, which are
        ' 3 and 1 with the top bit set.
        Assert.Equal("16 5 1 73 79 22", Codes(MakeInitTelegramm(5)))
        Assert.Equal("104 5 5 104 131 129 93 60 62 219 22", Codes(makeDiagnoseAnforderung(3)))
        Assert.Equal("104 5 5 104 131 129 125 60 62 251 22", Codes(makeAbschlussDiagnoseAnforderung(3)))
        Assert.StartsWith("104 12 12 104 131 129 125 61 62 128 10 1 11 16 3 0 ", Codes(makeSlaveParametrieren(3)))
        Assert.StartsWith("104 8 8 104 131 129 93 62 62 128 33 81 ", Codes(makeSlaveKonfigurieren(3)))
    End Sub

    <Fact>
    Public Sub Profibus_DataTelegram_Pads34_AlternatesOrder_SumsData()
        Dim a = ProfibusSendText(3, "Hi"), b = ProfibusSendText(3, "Hi")
        For Each t In {a, b}
            ' 4 header bytes, address 3, source 1, the control byte, 34 data bytes, the check byte
            ' and the end byte make 43. The length byte 37 ('%') counts the three bytes plus the
            ' data.
            Assert.Equal(43, t.Length)
            Assert.StartsWith("h%%h" & Chr(3) & Chr(1), t)
            ' Check byte: 3+1+93+72+105 = 274, which is 18 modulo 256. With control byte 125 the
            ' sum is 306, which gives 50.
            Assert.Equal("Hi" & New String(Chr(0), 32) & If(t(6) = "]"c, Chr(18), Chr(50)) & Chr(22), t.Substring(7))
        Next
        ' Consecutive telegrams alternate the control byte between 93 and 125. Which comes first
        ' depends on toggle state left by earlier calls, so only the pair is compared.
        Assert.Equal({"]"c, "}"c}, {a(6), b(6)}.OrderBy(Function(c) c))
    End Sub
End Class
