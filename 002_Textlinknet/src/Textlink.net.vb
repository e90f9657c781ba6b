''' <summary>
''' Helpers that convert between decimal, hex and binary text and pack values into 4-character
''' strings, one byte per character, with zero characters filling the unused positions. The 16- and
''' 32-bit encoders call Format_DecString2HexString to get a fixed-width hex string, cut it into
''' two-digit pairs and turn each pair back into a byte with HexString2DecZahl, so the most
''' significant byte comes first. Other routines parse time strings, count control characters, and
''' split a comma-separated port setting string into the fields of TL_Mainform.ComPort_Set_typ.
''' </summary>
Module Allgemeinefkt
    Private Const hexChars As String = "0123456789ABCDEF"
    Public Function dec2hex16bit(ByVal DZ As Short) As String
        ' The high digit comes from Int(DZ / 16) and the low digit from the remainder, for values
        ' 0 to 255; e.g. 171 gives Int(10.69) = 10 → "A" and 171 - 160 = 11 → "B", so the result
        ' is "AB".
        dec2hex16bit = Mid$(hexChars, Int(DZ / 16) + 1, 1) & Mid$(hexChars, DZ - Int(DZ / 16) * 16 + 1, 1)
    End Function

    Public Function DecString2HexString(ByVal s As String) As String
        Dim b As String
        b = ""
        For k = 1 To s.Length
            ' Each character code becomes two hex digits, so the output is twice as long as the
            ' input; "AB" gives "4142".
            b = b & dec2hex16bit(Asc(Mid(s, k, 1)))
        Next k
        DecString2HexString = b
    End Function
    Public Function hexwert(ByRef hexziffer As String) As Short

        ' Decimal digits go through CShort, and only the letters A to F are mapped; any other
        ' input leaves the default return value 0.
        If IsNumeric(hexziffer) Then

            hexwert = CShort(hexziffer)

        Else

            ' The parameter is ByRef, so when a variable is passed, the caller's variable is
            ' uppercased too.
            hexziffer = UCase(hexziffer)

            Select Case hexziffer
                Case "A"
                    hexwert = 10
                Case "B"
                    hexwert = 11
                Case "C"
                    hexwert = 12
                Case "D"
                    hexwert = 13
                Case "E"
                    hexwert = 14
                Case "F"
                    hexwert = 15
            End Select
        End If
    End Function

    Public Function HexString2DecZahl(ByVal hexString As String) As Decimal

        Dim i, l As Integer
        Dim summe As Decimal
        ' After mirroring, position l holds the digit whose weight is 16^(l-1); "1F" becomes "F1",
        ' so position 2 gives 1 * 16 and position 1 gives 15, for a total of 31.
        hexString = StrMirror(hexString)
        l = Len(hexString)
        summe = 0
        Do While l > 0

            Dim iWert As Long
            i = hexwert(Mid(hexString, l, 1))
            iWert = CLng(16 ^ (l - 1)) * i
            summe = summe + iWert
            l = l - 1
        Loop
        HexString2DecZahl = summe

    End Function

    Public Function StrMirror(ByRef InString As String) As String
        Dim i As Short
        Dim temp As String
        temp = ""
        ' Reads the input from its last character to its first, so "abc" becomes "cba".
        For i = 1 To Len(InString)
            temp = temp & Mid(InString, Len(InString) + 1 - i, 1)
        Next i
        StrMirror = temp
    End Function

    Public Function Format_DecString2HexString(ByVal s As String, ByVal laenge As Byte) As String
        'Gibt den Dezimalstring in Hexadezimaler Notation mit entsprechender Feldlänge zurück. (laengen anpassung)
        Dim i As Short
        Dim Temp_Puffer As String
        Dim V_Hex(8) As Long
        Dim x As Long

        For i = 1 To 8
            ' V_Hex(i) holds the place value of the i-th hex digit counted from the right: 1, 16,
            ' 256, and so on up to 16^7.
            V_Hex(i) = 16 ^ (i - 1)
        Next i
        V_Hex(0) = 0

        'Zur Zeit wird nur die Konvertierung von vorzeichenlosen ganzen Zelen unterstützt. Max länge ist 9 Stellen. Das ergibt sich durch den Umstand dass es keine LongWert gibt der mehr als 4 Byte gross ist.
        If IsNumeric(s) And s.Length < 11 Then       'Wenn ich die Zeichenkette in eine Zahl umwandeln kann und weniger als 11 zeichen dann Kovertieren
            x = s
            Temp_Puffer = ""
            ' Repeated division from the highest place down; e.g. "300" with laenge 4 gives 0
            ' (4096), 1 (256, remainder 44), 2 (16, remainder 12), then C, so the result is
            ' "012C".
            For i = laenge To 1 Step -1
                Temp_Puffer = Temp_Puffer & Mid(hexChars, 1 + Int(x / V_Hex(i)), 1)
                x = x - Int(x / V_Hex(i)) * V_Hex(i)
            Next i
            Format_DecString2HexString = Temp_Puffer
            Exit Function
        End If
        Format_DecString2HexString = "-1"
    End Function

    Public Function Encode_Bool(ByVal BV As Boolean) As String
        'wandelt einen Boolean in einen 4 Byte String wobei der erste Byte den Wert 255 für true oder 0 für false enthält, die restlichen drei Byte haben den Wert 0
        If BV Then
            Encode_Bool = Chr(255) + Chr(0) + Chr(0) + Chr(0)
        Else
            Encode_Bool = Chr(0) + Chr(0) + Chr(0) + Chr(0)
        End If
    End Function

    Public Function Encode_Integer8(ByVal Var As Integer) As String

        ' Negative values are mapped to their two's complement byte, so -1 becomes Chr(255); the
        ' value always sits in the first character.
        If Var > -1 Then
            Encode_Integer8 = Chr(Var) + Chr(0) + Chr(0) + Chr(0)
        Else
            Encode_Integer8 = Chr(256 + Var) + Chr(0) + Chr(0) + Chr(0)
        End If
    End Function
    Public Function Encode_Integer16(ByVal Var As Integer) As String

        ' Maps negative values into the unsigned 16-bit range; -2 becomes 65534, which gives
        ' "FFFE", then Chr(255) + Chr(254) + two zero characters.
        If Var <= -1 Then
            Var = 65536 + Var
        End If

        Dim TempPuf As String
        ' Var is passed as decimal text through implicit conversion, and 4 digits give exactly two
        ' byte pairs.
        TempPuf = Format_DecString2HexString(Var, 4)
        Encode_Integer16 = Chr(HexString2DecZahl(Mid(TempPuf, 1, 2))) + Chr(HexString2DecZahl(Mid(TempPuf, 3, 2))) + Chr(0) + Chr(0)

    End Function

    Public Function Encode_Integer32(ByVal Var As Long) As String

        If Var <= -1 Then
            ' Var is a Long, so adding 2^32 fits; -1 becomes 4294967295, i.e. "FFFFFFFF" and four
            ' Chr(255) characters.
            Var = 4294967296 + Var
        End If

        Dim TempPuf As String
        TempPuf = Format_DecString2HexString(Var, 8)
        Encode_Integer32 = Chr(HexString2DecZahl(Mid(TempPuf, 1, 2))) + Chr(HexString2DecZahl(Mid(TempPuf, 3, 2))) + Chr(HexString2DecZahl(Mid(TempPuf, 5, 2))) + Chr(HexString2DecZahl(Mid(TempPuf, 7, 2)))

    End Function

    Public Function Encode_Unsigned8(ByVal Var As Long) As String
        Encode_Unsigned8 = Chr(Var) + Chr(0) + Chr(0) + Chr(0)
    End Function

    Public Function Encode_Unsigned16(ByVal Var As Integer) As String
        Dim TempPuf As String
        ' Same byte layout as Encode_Integer16 but without sign mapping: 300 gives "012C", i.e.
        ' Chr(1) + Chr(44) + two zero characters.
        TempPuf = Format_DecString2HexString(Var, 4)
        Encode_Unsigned16 = Chr(HexString2DecZahl(Mid(TempPuf, 1, 2))) + Chr(HexString2DecZahl(Mid(TempPuf, 3, 2))) + Chr(0) + Chr(0)
    End Function

    Public Function Encode_Unsigned32(ByVal Var As Long) As String
        Dim TempPuf As String
        TempPuf = Format_DecString2HexString(Var, 8)
        Encode_Unsigned32 = Chr(HexString2DecZahl(Mid(TempPuf, 1, 2))) + Chr(HexString2DecZahl(Mid(TempPuf, 3, 2))) + Chr(HexString2DecZahl(Mid(TempPuf, 5, 2))) + Chr(HexString2DecZahl(Mid(TempPuf, 7, 2)))
    End Function

    Public Function Encode_floating_point(ByVal Var As Single) As String

        Dim DArray(3) As Byte
        ' GetBytes returns the bytes in machine order, so on little-endian platforms DArray(0) is
        ' the least significant byte; reversing them puts the most significant first, e.g. 1.0
        ' gives bytes 3F 80 00 00.
        DArray = BitConverter.GetBytes(Var)
        Encode_floating_point = (Chr(DArray(3)) & Chr(DArray(2)) & Chr(DArray(1)) & Chr(DArray(0)))
    End Function
    Public Function Encode_BitString(ByVal Var As String) As String

        Dim DualArray(3) As String
        ' Pads Var on the right with "0" up to 32 characters, writing back through ByRef;
        ' characters beyond 32 are ignored by the Mid calls below.
        FillUpWithChars(Var, "0", 32)
        DualArray(0) = Mid(Var, 1, 8)
        DualArray(1) = Mid(Var, 9, 8)
        DualArray(2) = Mid(Var, 17, 8)
        DualArray(3) = Mid(Var, 25, 8)

        Dim TempPuf As String
        TempPuf = ""
        Dim i As Integer
        For i = 0 To 3
            ' Dualzahl2DecimalZahl treats its first character as the lowest bit, so each group is
            ' mirrored first; "10000000" becomes "00000001", which gives 128.
            TempPuf = TempPuf & Chr(Dualzahl2DecimalZahl(StrMirror(DualArray(i))))
        Next i
        Encode_BitString = TempPuf

    End Function

    Public Function Count_Sonderzeichen(ByVal InputStr As String) As Integer
        Dim x As Integer
        Dim Schritt As Integer
        x = 0
        For Schritt = 1 To InputStr.Length
            ' Counts every character whose code is below 32.
            If Asc(Mid(InputStr, Schritt, 1)) < 32 Then
                x = x + 1
            End If
        Next Schritt

        Count_Sonderzeichen = x
    End Function

    Public Function Count_Sonderzeichen2(ByVal InputStr As String) As Integer
        Dim x As Integer
        Dim Schritt As Integer
        x = 0
        For Schritt = 1 To InputStr.Length
            If Asc(Mid(InputStr, Schritt, 1)) < 32 Then
                ' Same count as Count_Sonderzeichen but skips CR, LF and the character with code
                ' 20.
                If Not Mid(InputStr, Schritt, 1) = vbCr AndAlso Not Mid(InputStr, Schritt, 1) = vbLf AndAlso Not Mid(InputStr, Schritt, 1) = Chr(20) Then
                    x = x + 1
                End If
            End If
        Next Schritt
        Count_Sonderzeichen2 = x
    End Function

    Public Sub inc(ByRef a As Integer)
        a = a + 1
    End Sub

    Public Function Seitenfilter(ByVal E As String) As Short
        Dim i As Integer
        Dim temp As String
        Dim a As String
        temp = ""
        ' Collects characters up to the first LF or CR, so "12" + vbCrLf gives 12; an empty prefix
        ' leaves an empty string, which CShort cannot convert.
        For i = 1 To E.Length
            a = Mid(E, i, 1)
            Select Case a
                Case Chr(10)
                    Exit For
                Case Chr(13)
                    Exit For
                Case Else
                    temp = temp & a
            End Select
        Next
        Seitenfilter = CShort(temp)
    End Function
    Public Sub Split_ComPortsettings(ByVal Comportsettings As String)
        Dim i As Integer

        ' Expects six fields: port, speed, data bits, parity, stop bits and buffer size;
        ' "1,9600,8,N,1,1024" fills them in that order, and every field except the last must end
        ' with a comma. i is the 1-based position of the comma.
        i = Comportsettings.IndexOf(",") + 1
        ' This Mid keeps the comma, and Val stops reading there; the later fields take i - 1
        ' characters instead.
        TL_Mainform.ComPort_Set_typ.iPort = Val(Mid(Comportsettings, 1, i))
        ' Drops the field just read together with its comma.
        Comportsettings = Mid(Comportsettings, i + 1)
        i = Comportsettings.IndexOf(",") + 1
        TL_Mainform.ComPort_Set_typ.ioSpeed = CInt(Mid(Comportsettings, 1, i - 1))
        Comportsettings = Mid(Comportsettings, i + 1)
        i = Comportsettings.IndexOf(",") + 1
        TL_Mainform.ComPort_Set_typ.ioData = Val(Mid(Comportsettings, 1, i - 1))
        Comportsettings = Mid(Comportsettings, i + 1)
        i = Comportsettings.IndexOf(",") + 1
        TL_Mainform.ComPort_Set_typ.ioParity = Mid(Comportsettings, 1, i - 1)
        Comportsettings = Mid(Comportsettings, i + 1)
        i = Comportsettings.IndexOf(",") + 1
        TL_Mainform.ComPort_Set_typ.ioStop = Val(Mid(Comportsettings, 1, i - 1))
        Comportsettings = Mid(Comportsettings, i + 1)
        TL_Mainform.ComPort_Set_typ.comBufferSize = CInt(Comportsettings)

    End Sub
    Public Function Dualzahl2DecimalZahl(ByVal var As String) As Byte
        ' Berechnet aus 8bit Dualzahl eine Dezimalzahl
        Dim Dezimal, i As Integer
        Dezimal = 0
        For i = 1 To var.Length
            ' The character at position i has weight 2^(i-1), so "101" gives 1 + 0 + 4 = 5; CByte
            ' needs the sum to stay within 0 to 255.
            Dezimal = Dezimal + CInt(2 ^ (i - 1)) * CInt(Mid(var, i, 1))
        Next i
        Dualzahl2DecimalZahl = CByte(Dezimal)
    End Function
    Public Function FillUpWithChars(ByRef Einstr As String, ByVal Zeichen As String, ByVal EndLaenge As Integer) As String
        ' überprüft ob eine Vorgegebe Zeichenkette bereits die vorgegebene Endlänge erreicht hat.
        ' Falls nicht wird sie mit dem Übergebenen Zeichen bis zur Endlänge aufgefüllt.
        Do While (Einstr.Length < EndLaenge)
            ' Appends to the right; with a multi-character Zeichen the result can end up longer
            ' than EndLaenge.
            Einstr = Einstr & Zeichen
        Loop
        FillUpWithChars = Einstr
    End Function
    Public Function IsBinary(ByVal Einstr As String) As Boolean
        ' Überprüft ob es sich um eine Binäre Zeichenkette handelt
        Dim i As Integer
        IsBinary = True

        ' An empty string skips the loop and returns True.
        For i = 1 To Einstr.Length

            Select Case Mid(Einstr, i, 1)
                Case "0"
                Case "1"
                Case Else
                    IsBinary = False
                    Exit Function
            End Select
        Next
    End Function
    Public Function AnalyseFloat(ByVal Var As String, ByRef vorkom As Byte, ByRef nachkom As Byte) As Boolean
        ' Überprüft ab der Parameter Var auf Float-Value entspricht
        ' Übergibt die Anzahl der Vor- und Nachkommawerte

        ' Rückweisung sollte der Paramtert nicht nummerisch senn
        AnalyseFloat = True

        ' A non-numeric Var returns False and leaves vorkom and nachkom unchanged.
        If IsNumeric(Var) Then
            Dim i As Integer


            ' Suche nach dem Punkt als Seperationszeichen
            i = Var.IndexOf(".")
            ' The point is checked before the comma; "12.345" gives vorkom 2 and nachkom 3, and a
            ' leading sign counts as a pre-decimal position, so "-1.5" gives vorkom 2.
            If i = -1 Then
                ' Falls der Punkt nicht vorhanden ist suche nach dem Komma als Seperationszeichen
                i = Var.IndexOf(",")
                ' Kein Komme oder Punkt es handelt sich daher um einen Integer
                If i = -1 Then
                    nachkom = 0
                    vorkom = Var.Length
                Else
                    ' Einheitenbestimmung
                    nachkom = Var.Length - i - 1
                    vorkom = i
                End If
            Else
                ' Einheitenbestimmung
                nachkom = Var.Length - i - 1
                vorkom = i
            End If


        Else
            Return (False)
        End If
    End Function

    Public Function Get_ms_aus_ZeitStr(ByVal Zeit As String) As Long
        ' Gibt die Zeit von der Format: "10:29:01" in Millisekunden.

        Dim iSecond As Long
        Dim iMinute As Long
        Dim iHour As Long
        Dim s_min_h As String

        ' Only the length is checked, not the separators; any other length returns -1.
        If Zeit.Length = 8 Then

            s_min_h = Mid(Zeit, 1, 2)
            iHour = s_min_h

            s_min_h = Mid(Zeit, 4, 2)
            iMinute = s_min_h

            s_min_h = Mid(Zeit, 7, 2)
            iSecond = s_min_h

            ' "10:29:01" gives 1000 + 29 * 60000 + 10 * 3600000 = 37741000.
            Get_ms_aus_ZeitStr = (iSecond * 1000) + (iMinute * 60 * 1000) + (iHour * 60 * 60 * 1000)
        Else
            Get_ms_aus_ZeitStr = -1
        End If

    End Function
    Public Function Tausche_HI_LO_Byte(ByVal E As String) As String
        ' Swaps the two 2-character halves of a 4-digit hex string, so "12AB" becomes "AB12";
        ' characters after the fourth are dropped.
        Tausche_HI_LO_Byte = Mid(E, 3, 2) & Mid(E, 1, 2)
    End Function
End Module
