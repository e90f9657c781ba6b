' Builds serial request frames as strings, one character per byte. Each frame holds a bus address
' from TL_Mainform.Global_BusAdresse, a function code, header and payload bytes, then a two-byte
' checksum. Each builder turns the frame into hex text with Allgemeinefkt helpers and passes it to
' getcrc. getcrc parses the hex back into a 1-based byte array and hands it to crc16, and the
' builder appends the result. Create_PMR takes its payload from TL_Mainform.TLVariable for the
' chosen page. Option Strict is not on here, and this code relies on that for Chr(Len(APDU) / 2)
' and for indexing the Object tables in crc16.
Option Explicit On 
Module Modbus_fkt
    'Modbus Funktion
    Public Const modbus_cmd_preset_multiple_registers As Short = 16
    Public Const modbus_cmd_read_holding_registers As Short = 3
    Public Const modbus_cmd_fetch_comm_event_counter As Short = 11

    Public Const Modbus_Testzeichen As String = ".."

    Public Function GetModBusStr(ByRef eingang As String) As String


        Dim aHexstr As String
        Dim crc As Integer
        Dim aSend As String 'Seriellebuchstaben
        Dim loop_i As Short
        Dim Sendeanforderung As String
        Dim APDU As String

        APDU = eingang
        ' Pads the payload with zeros to an even length that is always at least one byte longer. A
        ' length of 3 gets one zero and becomes 4 bytes, or 2 registers. A length of 4 gets two
        ' zeros and becomes 6 bytes, or 3 registers.
        If (Len(APDU) Mod 2) = 0 Then
            APDU = APDU & Chr(0) & Chr(0) 'Strom muss 0 gestellt werden
        Else
            APDU = APDU & Chr(0)  'Strom muss 0 gestellt werden
        End If
        ' The frame is the address, function 16, start register 0/1, register count 0/(Len / 2),
        ' byte count Len, then the payload. Because the length is even, CInt(Len / 2) is exact.
        aSend = Chr(TL_Mainform.Global_BusAdresse) & Chr(modbus_cmd_preset_multiple_registers) & Chr(0) & Chr(1) & Chr(0) & Chr(CInt(Len(APDU) / 2)) & Chr(Len(APDU)) & APDU

        aHexstr = ""
        For loop_i = 1 To Len(aSend)
            aHexstr = aHexstr & Allgemeinefkt.Format_DecString2HexString(CStr(Asc(Mid(aSend, loop_i, 1))), 2)
        Next loop_i
        crc = getcrc(aHexstr)
        ' crc16 returns uchCRCL * 256 + uchCRCH, so crc Mod 256 puts uchCRCH on the wire first and
        ' Int(crc / 256) puts uchCRCL second. For example, 0x1234 is sent as 0x34 and then 0x12.
        Sendeanforderung = aSend & Chr(crc Mod 256) & Chr(Int(crc / 256))
        Return Sendeanforderung


    End Function

    Public Function Create_Read_ModBus_Register(ByRef Startadresse As Short, ByRef Anzahl_Register As Byte) As String
        Dim aHexstr As String
        Dim crc As Integer
        Dim aSend As String 'Seriellebuchstaben
        Dim loop_i As Short
        Dim Sendeanforderung As String

        ' The request is the address, function 3, the start address with its high byte fixed at 0,
        ' and the register count with its high byte fixed at 0. That is six bytes, plus the two
        ' checksum bytes.
        aSend = Chr(TL_Mainform.Global_BusAdresse) & Chr(modbus_cmd_read_holding_registers) & Chr(0) & Chr(Startadresse) & Chr(0) & Chr(Anzahl_Register)


        aHexstr = ""
        For loop_i = 1 To Len(aSend)
            aHexstr = aHexstr & Allgemeinefkt.Format_DecString2HexString(CStr(Asc(Mid(aSend, loop_i, 1))), 2)
        Next loop_i
        crc = getcrc(aHexstr)
        Sendeanforderung = aSend & Chr(crc Mod 256) & Chr(Int(crc / 256))
        Return Sendeanforderung

    End Function

    ''' <summary>
    ''' This frame has only the address and function 11, so getcrc sees four hex characters, or two
    ''' bytes. The returned string is four characters long.
    ''' </summary>
    Public Function Create_fetch_comm_event_counter() As String
        
        Dim aHexstr As String
        Dim crc As Integer
        Dim aSend As String 'Seriellebuchstaben
        Dim loop_i As Short
        Dim Sendeanforderung As String
        aSend = Chr(TL_Mainform.Global_BusAdresse) & Chr(modbus_cmd_fetch_comm_event_counter)

        aHexstr = ""
        For loop_i = 1 To Len(aSend)
            aHexstr = aHexstr & Allgemeinefkt.Format_DecString2HexString(CStr(Asc(Mid(aSend, loop_i, 1))), 2)
        Next loop_i
        crc = getcrc(aHexstr)
        Sendeanforderung = aSend & Chr(crc Mod 256) & Chr(Int(crc / 256))
        Return Sendeanforderung
    End Function

    ''' <summary>
    ''' With PageNr above 0, it writes the page's eight variable slots starting at register 0. With
    ''' PageNr 0, it writes a single zero register instead. Set_DA only chooses the first payload
    ''' byte, 192 instead of 128.
    ''' </summary>
    Public Function Create_PMR(ByVal Text As String, ByVal PageNr As Byte, ByVal Set_DA As Boolean) As String

        Dim aHexstr As String
        Dim crc As Integer
        Dim aSend As String 'Seriellebuchstaben
        Dim loop_i As Integer
        Dim Sendeanforderung As String

        Dim APDU As String
        Dim Text_rev_String As String ' Speicher für das Umkehrstring

        If PageNr > 0 Then

            If Set_DA Then
                APDU = Chr(192)
            Else
                APDU = Chr(128) 'steht im PDU auf 0 und muss auf 128 gesetzt werden
            End If

            APDU = APDU & Chr(0) 'Strom muss 0 gestellt werden
            APDU = APDU & Chr(0) 'Strom muss 0 gestellt werden

            APDU = APDU & Chr(PageNr) 'Seitennummer aktuell

            ' Each slot TLVariable(loop_i, PageNr) adds its Code, and an empty Code adds four zero
            ' bytes. A page with all eight slots empty gives 4 + 32 = 36 bytes, 18 registers and a
            ' byte count of 36.
            For loop_i = 1 To 8
                If TL_Mainform.TLVariable(loop_i, PageNr).Code = "" Then
                    APDU = APDU & Chr(0) & Chr(0) & Chr(0) & Chr(0)
                Else

                    ' For VTyp 1, 2 and 5, the Code goes through Tausche_HI_LO_Byte and then
                    ' StrMirror before it is appended. Any other VTyp appends Code unchanged.
                    Select Case TL_Mainform.TLVariable(loop_i, PageNr).VTyp
                        Case 1
                            Text_rev_String = Allgemeinefkt.Tausche_HI_LO_Byte(TL_Mainform.TLVariable(loop_i, PageNr).Code)
                            APDU = APDU & Allgemeinefkt.StrMirror(Text_rev_String) 'Two Byte'
                        Case 2
                            Text_rev_String = Allgemeinefkt.Tausche_HI_LO_Byte(TL_Mainform.TLVariable(loop_i, PageNr).Code)
                            APDU = APDU & Allgemeinefkt.StrMirror(Text_rev_String) 'Two Byte'
                        Case 5
                            Text_rev_String = Allgemeinefkt.Tausche_HI_LO_Byte(TL_Mainform.TLVariable(loop_i, PageNr).Code)
                            APDU = APDU & Allgemeinefkt.StrMirror(Text_rev_String) 'Two Byte'
                        Case Else
                            APDU = APDU & TL_Mainform.TLVariable(loop_i, PageNr).Code 'Four Byte
                    End Select

                End If
            Next


            ' Only odd lengths get one zero, so the register count Len / 2 below is a whole
            ' number.
            If (Len(APDU) Mod 2) = 0 Then
                APDU = APDU
            Else
                APDU = APDU & Chr(0)  'Strom muss 0 gestellt werden
            End If

            ' The start register here is 0, while GetModBusStr writes to register 1.
            aSend = Chr(TL_Mainform.Global_BusAdresse) & Chr(modbus_cmd_preset_multiple_registers) & Chr(0) & Chr(0) & Chr(0) & Chr(Len(APDU) / 2) & Chr(APDU.Length) & APDU

            ' DecString2HexString stands in for the per-character loop the other builders use.
            ' getcrc reads its output two characters per byte.
            aHexstr = Allgemeinefkt.DecString2HexString(aSend)
            crc = getcrc(aHexstr)
            Sendeanforderung = aSend & Chr(crc Mod 256) & Chr(Int(crc / 256))
        Else
            ' For page 0, the two zero bytes make one register with a byte count of 2, which gives
            ' ten bytes in total with the checksum.
            APDU = Chr(0) & Chr(0) '2 Byte Payload'
            aSend = Chr(TL_Mainform.Global_BusAdresse) & Chr(modbus_cmd_preset_multiple_registers) & Chr(0) & Chr(0) & Chr(0) & Chr(Len(APDU) / 2) & Chr(APDU.Length) & APDU

            aHexstr = Allgemeinefkt.DecString2HexString(aSend)
            crc = getcrc(aHexstr)
            Sendeanforderung = aSend & Chr(crc Mod 256) & Chr(Int(crc / 256))
        End If

        Return Sendeanforderung
    End Function

    ''' <summary>
    ''' Parses Hexstr two characters at a time into CRCDateiBytes, starting at index 1. Index 0 is
    ''' left unused to match crc16's 1-based loop. The array spans indices 0 to 500, so at most 500
    ''' bytes (1000 hex characters) fit, and more throws IndexOutOfRangeException.
    ''' </summary>
    Public Function getcrc(ByRef Hexstr As String) As Integer
        Dim CRCDateiBytes(500) As Byte
        Dim I As Integer
        Dim L As Integer
        Dim Ausgang As Integer

        I = 0

        Do While I < Len(Hexstr)
            L = Convert.ToInt32(Allgemeinefkt.HexString2DecZahl(Mid(Hexstr, I + 1, 2)))
            CRCDateiBytes(I / 2 + 1) = CByte(L)
            I = I + 2
        Loop

        Ausgang = crc16(CRCDateiBytes, CShort(((I - 2) / 2 + 1)))

        Return Ausgang

    End Function

    ''' <summary>
    ''' Reads BYTES(1) through BYTES(lange) and ignores index 0. The two Object tables each have 256
    ''' entries and are indexed by uchCRC.
    ''' </summary>
    Public Function crc16(ByRef BYTES() As Byte, ByRef lange As Short) As Integer
        Dim crcValue As Integer
        Dim CRCH As Object = New Object() { _
                    &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, _
                    &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, _
                    &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, _
                    &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, _
                    &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, _
                    &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, _
                    &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, _
                    &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, _
                    &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, _
                    &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, _
                    &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, _
                    &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, _
                    &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, _
                    &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, _
                    &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, _
                    &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40}
        Dim CRCL As Object = New Object() { _
                    &H0, &HC0, &HC1, &H1, &HC3, &H3, &H2, &HC2, &HC6, &H6, &H7, &HC7, &H5, &HC5, &HC4, &H4, _
                    &HCC, &HC, &HD, &HCD, &HF, &HCF, &HCE, &HE, &HA, &HCA, &HCB, &HB, &HC9, &H9, &H8, &HC8, _
                    &HD8, &H18, &H19, &HD9, &H1B, &HDB, &HDA, &H1A, &H1E, &HDE, &HDF, &H1F, &HDD, &H1D, &H1C, &HDC, _
                    &H14, &HD4, &HD5, &H15, &HD7, &H17, &H16, &HD6, &HD2, &H12, &H13, &HD3, &H11, &HD1, &HD0, &H10, _
                    &HF0, &H30, &H31, &HF1, &H33, &HF3, &HF2, &H32, &H36, &HF6, &HF7, &H37, &HF5, &H35, &H34, &HF4, _
                    &H3C, &HFC, &HFD, &H3D, &HFF, &H3F, &H3E, &HFE, &HFA, &H3A, &H3B, &HFB, &H39, &HF9, &HF8, &H38, _
                    &H28, &HE8, &HE9, &H29, &HEB, &H2B, &H2A, &HEA, &HEE, &H2E, &H2F, &HEF, &H2D, &HED, &HEC, &H2C, _
                    &HE4, &H24, &H25, &HE5, &H27, &HE7, &HE6, &H26, &H22, &HE2, &HE3, &H23, &HE1, &H21, &H20, &HE0, _
                    &HA0, &H60, &H61, &HA1, &H63, &HA3, &HA2, &H62, &H66, &HA6, &HA7, &H67, &HA5, &H65, &H64, &HA4, _
                    &H6C, &HAC, &HAD, &H6D, &HAF, &H6F, &H6E, &HAE, &HAA, &H6A, &H6B, &HAB, &H69, &HA9, &HA8, &H68, _
                    &H78, &HB8, &HB9, &H79, &HBB, &H7B, &H7A, &HBA, &HBE, &H7E, &H7F, &HBF, &H7D, &HBD, &HBC, &H7C, _
                    &HB4, &H74, &H75, &HB5, &H77, &HB7, &HB6, &H76, &H72, &HB2, &HB3, &H73, &HB1, &H71, &H70, &HB0, _
                    &H50, &H90, &H91, &H51, &H93, &H53, &H52, &H92, &H96, &H56, &H57, &H97, &H55, &H95, &H94, &H54, _
                    &H9C, &H5C, &H5D, &H9D, &H5F, &H9F, &H9E, &H5E, &H5A, &H9A, &H9B, &H5B, &H99, &H59, &H58, &H98, _
                    &H88, &H48, &H49, &H89, &H4B, &H8B, &H8A, &H4A, &H4E, &H8E, &H8F, &H4F, &H8D, &H4D, &H4C, &H8C, _
                    &H44, &H84, &H85, &H45, &H87, &H47, &H46, &H86, &H82, &H42, &H43, &H83, &H41, &H81, &H80, &H40}
        Dim i As Integer
        Dim uchCRC As Integer
        Dim uchCRCH As Integer
        Dim uchCRCL As Integer

        'initialisiere den CRC - 16 Wert mit 0xFFFF
        uchCRCH = &HFF ' init_value
        uchCRCL = &HFF ' init_value
        ' computiere den crc 16
        For i = &H1 To lange

            ' For each byte, the input byte is xored with the current uchCRCH to get the table
            ' index. The new uchCRCH is the old uchCRCL xored with a CRCH entry, and the new
            ' uchCRCL comes straight from CRCL.
            uchCRC = uchCRCH Xor BYTES(i)
            uchCRCH = uchCRCL Xor CRCH(uchCRC)
            uchCRCL = CRCL(uchCRC)

        Next i

        ' uchCRCL goes into the high byte and uchCRCH into the low byte, and the frame builders
        ' rely on this order when they split the value.
        crcValue = uchCRCL * 256 + uchCRCH
        Return crcValue

    End Function


End Module
