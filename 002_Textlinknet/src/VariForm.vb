''' <summary>
''' Edits the eight variables of the current page in a dialog where each row has a value box, a type
''' combo box and a length box, all loaded from TLVariable(slot, ActualPage) on Load. Changing a
''' type clamps that row's length through VLaenge_begrenzer and re-checks its value through
''' Variablen_Typ_Test_u_write, which encodes the text into TL_Vari.Code for the chosen type. OK
''' first validates all eight lengths, then writes all eight values, then stores the highlighted row
''' in ActualVari; a failure stops with focus on the faulty box. Rows are highlighted only when the
''' caption is "Set Variable", and Ok_pressed records whether OK ran to the end.
''' </summary>
Public Class VariForm

    Dim Dummy As String
    ''' <summary>
    ''' Stays False unless ButtonOk_Click gets through every check; Cancel sets it False explicitly.
    ''' </summary>
    Public Ok_pressed As Boolean = False

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub


    ''' <summary>
    ''' Fills the controls of each row from the page's stored variables. Setting Text and
    ''' SelectedIndex here fires the TextChanged and SelectedIndexChanged handlers, so rows get
    ''' highlighted and values re-checked while loading.
    ''' </summary>
    Private Sub VariForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Hier sollen einmal die bereits irgendwie deklarierten Variablen eingelesen werden.

        Dim CV(8)
        ' The arrays map slot numbers 1 to 8 onto the named controls; index 0 stays empty, so
        ' every loop over them must start at 1.
        CV(1) = V1
        CV(2) = V2
        CV(3) = V3
        CV(4) = V4
        CV(5) = V5
        CV(6) = V6
        CV(7) = V7
        CV(8) = V8
        Dim I As Integer
        I = 1
        Do
            CV(I).Text = TLVariable(I, ActualPage).Inhalt
            I = I + 1
        Loop Until I > 8


        'Die Variablentypen einlesen.

        CB_V1_type.SelectedIndex = TLVariable(1, ActualPage).VTyp
        CB_V2_type.SelectedIndex = TLVariable(2, ActualPage).VTyp
        CB_V3_type.SelectedIndex = TLVariable(3, ActualPage).VTyp
        CB_V4_type.SelectedIndex = TLVariable(4, ActualPage).VTyp
        CB_V5_type.SelectedIndex = TLVariable(5, ActualPage).VTyp
        CB_V6_type.SelectedIndex = TLVariable(6, ActualPage).VTyp
        CB_V7_type.SelectedIndex = TLVariable(7, ActualPage).VTyp
        CB_V8_type.SelectedIndex = TLVariable(8, ActualPage).VTyp

        ' The length boxes are filled after the type boxes, so the stored lengths override
        ' whatever the type handlers already wrote into them.
        Dim CL(8)
        CL(1) = VLen1
        CL(2) = VLen2
        CL(3) = VLen3
        CL(4) = VLen4
        CL(5) = VLen5
        CL(6) = VLen6
        CL(7) = VLen7
        CL(8) = VLen8

        Dim L As Integer
        I = 1
        Do
            L = TLVariable(I, ActualPage).VLaenge
            ' A stored length of 0 or less counts as unset; the box then shows 4, which OK later
            ' clamps to the type's limits.
            If L > 0 Then
                CL(I).Text = L
            Else
                CL(I).Text = 4    'Standardwert
            End If
            I = I + 1
        Loop Until I > 8

        ' Runs last so the stored active slot wins over the highlight that each TextChanged above
        ' moved onto the box it changed.
        Enable_VariNr(ActualVari)

        ' No space is inserted, so page 3 shows "Variables of page3".
        Label2.Text = "Variables of page" & ActualPage


    End Sub

    ''' <summary>
    ''' Highlights one value box with the Info colour and resets the other seven; ButtonOk_Click
    ''' later finds the active slot by that colour. ANr must be 1 to 8. Nothing happens unless the
    ''' caption is exactly "Set Variable", so in other modes no box is highlighted and OK leaves
    ''' ActualVari as it was.
    ''' </summary>
    Private Sub Enable_VariNr(ByVal ANr As Integer) 'Je nach ANr wird die zugehörige Variable aktiviert.


        Dim CV(8)

        If Me.Text <> "Set Variable" Then Exit Sub 'Nur wenn Set geändert werden soll. 

        CV(1) = V1
        CV(2) = V2
        CV(3) = V3
        CV(4) = V4
        CV(5) = V5
        CV(6) = V6
        CV(7) = V7
        CV(8) = V8

        Dim I As Integer
        I = 1
        Do
            CV(I).Backcolor = System.Windows.Forms.Control.DefaultBackColor
            I = I + 1
        Loop Until I > 8

        CV(ANr).BackColor = System.Drawing.SystemColors.Info

    End Sub


    ''' <summary>
    ''' Typing in a box makes it the active slot; V2 to V8 below do the same for their rows.
    ''' </summary>
    Private Sub V1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles V1.TextChanged
        Enable_VariNr(1)
    End Sub
    Private Sub V2_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles V2.TextChanged
        Enable_VariNr(2)
    End Sub
    Private Sub V3_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles V3.TextChanged
        Enable_VariNr(3)
    End Sub
    Private Sub V4_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles V4.TextChanged
        Enable_VariNr(4)
    End Sub
    Private Sub V5_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles V5.TextChanged
        Enable_VariNr(5)
    End Sub
    Private Sub V6_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles V6.TextChanged
        Enable_VariNr(6)
    End Sub
    Private Sub V7_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles V7.TextChanged
        Enable_VariNr(7)
    End Sub
    Private Sub V8_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles V8.TextChanged
        Enable_VariNr(8)
    End Sub

    Private Sub V_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles V1.KeyPress, V2.KeyPress, V3.KeyPress, V4.KeyPress, V5.KeyPress, V6.KeyPress, V7.KeyPress, V8.KeyPress
        ' Enter in any value box runs the whole OK path, including its checks and closing the
        ' form.
        If e.KeyChar = ChrW(Keys.Return) Then   'Return-Taste.

            ButtonOk_Click(sender, e)

        End If
    End Sub


    ''' <summary>
    ''' Clamps the length box to the new type's limits, shows in M1 the value that a request for 99
    ''' is clamped to, and re-checks the value box. The check writes into TLVariable(0, 0), not the
    ''' page's slot; what it changes here is V1's MaxLength and, because V1.Text is passed ByRef and
    ''' copied back, possibly V1's text.
    ''' </summary>
    Private Sub CB_V1_type_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CB_V1_type.SelectedIndexChanged
        VLen1.Text = VLaenge_begrenzer(Val(VLen1.Text), CB_V1_type.SelectedIndex)
        M1.Text = VLaenge_begrenzer(99, CB_V1_type.SelectedIndex)
        Me.Variablen_Typ_Test_u_write(TLVariable(0, 0), CB_V1_type.SelectedIndex, V1.Text, V1)
    End Sub

    ''' <summary>
    ''' Same steps as row 1, for row 2; rows 3 to 8 below follow the same pattern.
    ''' </summary>
    Private Sub CB_V2_type_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CB_V2_type.SelectedIndexChanged
        VLen2.Text = VLaenge_begrenzer(Val(VLen2.Text), CB_V2_type.SelectedIndex)
        M2.Text = VLaenge_begrenzer(99, CB_V2_type.SelectedIndex)
        Me.Variablen_Typ_Test_u_write(TLVariable(0, 0), CB_V2_type.SelectedIndex, V2.Text, V2)

    End Sub

    Private Sub CB_V3_type_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CB_V3_type.SelectedIndexChanged
        VLen3.Text = VLaenge_begrenzer(Val(VLen3.Text), CB_V3_type.SelectedIndex)
        M3.Text = VLaenge_begrenzer(99, CB_V3_type.SelectedIndex)
        Me.Variablen_Typ_Test_u_write(TLVariable(0, 0), CB_V3_type.SelectedIndex, V3.Text, V3)

    End Sub

    Private Sub CB_V4_type_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CB_V4_type.SelectedIndexChanged
        VLen4.Text = VLaenge_begrenzer(Val(VLen4.Text), CB_V4_type.SelectedIndex)
        M4.Text = VLaenge_begrenzer(99, CB_V4_type.SelectedIndex)
        Me.Variablen_Typ_Test_u_write(TLVariable(0, 0), CB_V4_type.SelectedIndex, V4.Text, V4)

    End Sub

    Private Sub CB_V5_type_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CB_V5_type.SelectedIndexChanged
        VLen5.Text = VLaenge_begrenzer(Val(VLen5.Text), CB_V5_type.SelectedIndex)
        M5.Text = VLaenge_begrenzer(99, CB_V5_type.SelectedIndex)
        Me.Variablen_Typ_Test_u_write(TLVariable(0, 0), CB_V5_type.SelectedIndex, V5.Text, V5)

    End Sub

    Private Sub CB_V6_type_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CB_V6_type.SelectedIndexChanged
        VLen6.Text = VLaenge_begrenzer(Val(VLen6.Text), CB_V6_type.SelectedIndex)
        M6.Text = VLaenge_begrenzer(99, CB_V6_type.SelectedIndex)
        Me.Variablen_Typ_Test_u_write(TLVariable(0, 0), CB_V6_type.SelectedIndex, V6.Text, V6)

    End Sub

    Private Sub CB_V7_type_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CB_V7_type.SelectedIndexChanged
        VLen7.Text = VLaenge_begrenzer(Val(VLen7.Text), CB_V7_type.SelectedIndex)
        M7.Text = VLaenge_begrenzer(99, CB_V7_type.SelectedIndex)
        Me.Variablen_Typ_Test_u_write(TLVariable(0, 0), CB_V7_type.SelectedIndex, V7.Text, V7)

    End Sub

    Private Sub CB_V8_type_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CB_V8_type.SelectedIndexChanged
        VLen8.Text = VLaenge_begrenzer(Val(VLen8.Text), CB_V8_type.SelectedIndex)
        M8.Text = VLaenge_begrenzer(99, CB_V8_type.SelectedIndex)
        Me.Variablen_Typ_Test_u_write(TLVariable(0, 0), CB_V8_type.SelectedIndex, V8.Text, V8)

    End Sub

    ''' <summary>
    ''' Commits the dialog in three passes over rows 1 to 8: lengths, then values, then the active
    ''' slot. A failing pass returns with the form still open.
    ''' </summary>
    Private Sub ButtonOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOk.Click
        'Wenn der Button ok gedrückt wurde sollte eine
        'Quellvariable gewählt sein.
        'Erst mal die Werte setzen. (Zeichenkettenlaenge setzen.)

        Dim CV(8), CB(8), CL(8)
        CV(1) = V1
        CV(2) = V2
        CV(3) = V3
        CV(4) = V4
        CV(5) = V5
        CV(6) = V6
        CV(7) = V7
        CV(8) = V8
        CB(1) = CB_V1_type
        CB(2) = CB_V2_type
        CB(3) = CB_V3_type
        CB(4) = CB_V4_type
        CB(5) = CB_V5_type
        CB(6) = CB_V6_type
        CB(7) = CB_V7_type
        CB(8) = CB_V8_type
        CL(1) = VLen1
        CL(2) = VLen2
        CL(3) = VLen3
        CL(4) = VLen4
        CL(5) = VLen5
        CL(6) = VLen6
        CL(7) = VLen7
        CL(8) = VLen8


        Dim Laenge_neu As Integer

        Dim I As Integer

        Dim ok As Boolean   'Um zu sehen ob das Setzen erfolgreich war. 

        I = 1
        Do
            ' Val turns non-numeric text into 0, so "abc" becomes the type's minimum length.
            Laenge_neu = VLaenge_begrenzer(Val(CL(I).text), CB(I).SelectedIndex)

            ' Accepts the text only when it already lies inside the limits; otherwise the clamped
            ' number replaces it and the user must press OK again. Rows before the failing one
            ' already have their new VLaenge stored.
            If IsNumeric(CL(I).text) AndAlso CInt(CL(I).text) = Laenge_neu Then
                'Alles ok.
                TLVariable(I, ActualPage).VLaenge = Laenge_neu
            Else
                'Etwas war nicht okey.  Ausgabe der neuen Laenge und Focus.
                CL(I).text = Laenge_neu
                CL(I).focus()
                Exit Sub
            End If
            I = I + 1
            'Achtung geht nur bis #8
            'Wenn neue Variablen hinzukommen ergänzen.
        Loop Until I > 8

        'Wenn wir jetzt hier sind dann sollte alles richtig geprüft sein.
        'Nun können alle Variablen beschrieben werden.


        I = 1
        Do
            ' Lengths are stored first because this write cuts Inhalt to TL_Vari.VLaenge. The
            ' first failing row stops the loop; earlier rows stay written and the failing box
            ' keeps focus.
            ok = Me.Variablen_Typ_Test_u_write(TLVariable(I, ActualPage), CB(I).SelectedIndex, CV(I).Text, CV(I))
            If ok Then
                I = I + 1
            Else
                Exit Sub
            End If


        Loop Until I > 8

        'Nun wird geschaut welche Variable aktiviert wurde.
        'Der Rest sollte beim erstellen von HTTP-get kein Problem darstellen.

        Dim F As Color  'Temporäre Variable
        I = 1
        Do
            ' The first box still carrying the Info colour becomes ActualVari; if none does,
            ' ActualVari keeps its old value.
            F = CV(I).BackColor
            If F.Equals(System.Drawing.SystemColors.Info) Then
                'Hier ist einfärbung der ausgewählten Vari.
                ActualVari = I

                Exit Do

            End If

            I = I + 1
        Loop Until I > 8
        Ok_pressed = True
        Me.Close()
        'Schliesst wieder ohne Warning

    End Sub

    Private Sub ButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCancel.Click
        ' Slots written by an earlier OK attempt that failed part way are not rolled back here.
        Ok_pressed = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' Clamps a requested length into the range allowed for a type. Both bounds are the character
    ''' codes at position typ + 1 of the table strings, so type 0 reads the first character, and the
    ''' maximum table depends on Global_Busprotokoll. The maximum is checked last, so it wins if the
    ''' bounds cross. With a minimum of 1 and a maximum of 10, 0 gives 1, 5 gives 5 and 50 gives 10.
    ''' Because typ is a Byte, the combo box must have a selection.
    ''' </summary>
    Function VLaenge_begrenzer(ByVal wert As Integer, ByVal typ As Byte) As Integer
        'Wenn die Werte außerhalb der möglichen Typwerte sind dann wird automatisch
        'der Grenzwert zurückgegeben.

        Dim Laenge_min As Integer       'Damit der variableinhalt in die variable passt.
        Dim Laenge_max As Integer       'Damit der Profibusaufbau passt.
        Dim ausgabe As Integer
        ausgabe = wert

        Laenge_min = Asc(Mid(String_Min_Var_Len, typ + 1, 1)) 'Man nimmt die ACSII-Codes als Tabelle.

        If Global_Busprotokoll = 0 Then
            Laenge_max = Asc(Mid(String_Max_Var_Len, typ + 1, 1))
        Else
            Laenge_max = Asc(Mid(String_Max_Var_Len_Profi, typ + 1, 1))
        End If

        If wert < Laenge_min Then
            'Grenzenwerte verletzt.
            ausgabe = Laenge_min
        End If

        If wert > Laenge_max Then
            'Grenzenwerte verletzt.
            ausgabe = Laenge_max
        End If

        Return ausgabe


    End Function

    ''' <summary>
    ''' Checks text against type VTyp, stores the encoded form in TL_Vari.Code and a display copy in
    ''' TL_Vari.Inhalt, and returns True only on success. On failure it replaces VInhalt with "0",
    ''' "" or a placeholder and focuses Element; VInhalt is ByRef, so the caller's text changes too.
    ''' VTyp and Nkomma are written to TL_Vari even when the check fails.
    ''' </summary>
    Function Variablen_Typ_Test_u_write(ByRef TL_Vari As TL_vari_typ, ByVal VTyp As Byte, ByRef VInhalt As String, ByVal Element As Object) As Boolean
        Dim Vorkomma As Integer
        Dim Zaehler As Integer
        Dim ergebnis As Boolean = False 'Schauen ob alles richtig verlief.

        If Global_Busprotokoll = 0 Then

            ' Element is late bound, so it must offer MaxLength and Focus; the limit is read from
            ' the same table as in VLaenge_begrenzer.
            Element.maxlength = Asc(Mid(String_Max_Var_Len, VTyp + 1, 1))    'Max länge einstellen
        Else
            Element.maxlength = Asc(Mid(String_Max_Var_Len_Profi, VTyp + 1, 1))
            ' Only under a non-zero protocol is the text cut to that maximum before it is checked.
            Vinhalt = Mid(VInhalt, 1, Asc(Mid(String_Max_Var_Len_Profi, VTyp + 1, 1))) 'Überschüssigen Ballast abschneiden.
        End If

        TL_Vari.Nkomma = 0  'Default auf null gesetzt.

        TL_Vari.VTyp = VTyp 'Welche Typ gewählt wurde.
        Select Case VTyp

            Case 0 'Visible-String
                'Alles OK
                TL_Vari.Code = VInhalt
                TL_Vari.Inhalt = VInhalt
                ergebnis = True

            Case 1 'Boolean

                ' Only the first character counts: "1abc" is stored as true, while "5" turns the
                ' text into "0".
                If IsNumeric(Mid(VInhalt, 1, 1)) Then
                    Select Case CInt(Mid(VInhalt, 1, 1))
                        Case 0
                            TL_Vari.Code = Encode_Bool(False)
                            TL_Vari.Inhalt = "0"
                            ergebnis = True
                        Case 1
                            TL_Vari.Code = Encode_Bool(True)
                            TL_Vari.Inhalt = "1"
                            ergebnis = True
                        Case Else
                            VInhalt = "0"
                            Element.Focus()
                    End Select
                Else
                    VInhalt = ""
                    Element.Focus()
                End If

            Case 2 'Integer8
                Dim Zahl As Long
                If IsNumeric(VInhalt) Then
                    Zahl = CLng(Math.Max(Math.Min(CDbl(VInhalt), 1.0E+10), -1.0E+10))   ' held beyond every range: a value too large for a Long is refused below, not thrown
                    ' CLng rounds, so "12.7" becomes 13 and is accepted, while "300" is out of
                    ' range and turns the text into "0".
                    If Zahl >= -128 And Zahl <= 127 Then
                        TL_Vari.Code = Encode_Integer8(Zahl)
                        ' Inhalt is cut to the stored length: with VLaenge 3, the value -100 is
                        ' kept as "-10".
                        TL_Vari.Inhalt = Mid(Zahl.ToString, 1, TL_Vari.VLaenge)
                        ergebnis = True
                    Else
                        'Außerhalb der Grenzen.
                        VInhalt = "0"
                        Element.Focus()
                    End If
                Else
                    'Sonst ist was nicht in ordnung.
                    VInhalt = ""
                    Element.Focus()
                End If

            Case 3 'Integer16
                Dim Zahl As Long
                If IsNumeric(VInhalt) Then
                    ' Clamped the same way as Integer8 so CLng cannot overflow, then checked
                    ' against the 16-bit range.
                    Zahl = CLng(Math.Max(Math.Min(CDbl(VInhalt), 1.0E+10), -1.0E+10))
                    If Zahl >= -32768 And Zahl <= 32767 Then
                        TL_Vari.Code = Encode_Integer16(Zahl)
                        TL_Vari.Inhalt = Mid(Zahl.ToString, 1, TL_Vari.VLaenge)
                        ergebnis = True
                    Else
                        'Außerhalb der Grenzen.
                        VInhalt = "0"
                        Element.Focus()
                    End If
                Else
                    'Sonst ist was nicht in ordnung.
                    VInhalt = ""
                    Element.Focus()
                End If

            Case 4 'Integer32
                Dim Zahl As Long
                If IsNumeric(VInhalt) Then
                    Zahl = CLng(Math.Max(Math.Min(CDbl(VInhalt), 1.0E+10), -1.0E+10))
                    If Zahl >= -2147483648L And Zahl <= 2147483647L Then
                        TL_Vari.Code = Encode_Integer32(Zahl)
                        TL_Vari.Inhalt = Mid(Zahl.ToString, 1, TL_Vari.VLaenge)
                        ergebnis = True
                    Else
                        'Außerhalb der Grenzen.
                        VInhalt = "0"
                        Element.Focus()
                    End If
                Else
                    'Sonst ist was nicht in ordnung.
                    VInhalt = ""
                    Element.Focus()
                End If


            Case 5 'Unsigned8
                If IsNumeric(VInhalt) Then
                    ' Clamped to plus or minus 1e9 so CInt, whose range is smaller than Long's,
                    ' cannot overflow; negative numbers are then refused by the range check.
                    Zaehler = CInt(Math.Max(Math.Min(CDbl(VInhalt), 1.0E+9), -1.0E+9))
                    If Zaehler >= 0 And Zaehler <= 255 Then
                        TL_Vari.Code = Encode_Unsigned8(Zaehler)
                        'Inhalt abschneiden so das die Vari immer in die Länge reinpasst.
                        TL_Vari.Inhalt = Mid(Zaehler.ToString, 1, TL_Vari.VLaenge)
                        ergebnis = True
                    Else
                        'Außerhalb der Grenzen.
                        VInhalt = "0"
                        Element.Focus()
                    End If
                Else
                    'Sonst ist was nicht in ordnung.
                    VInhalt = ""
                    Element.Focus()
                End If

            Case 6 'Unsigned16
                If IsNumeric(VInhalt) Then
                    Zaehler = CInt(Math.Max(Math.Min(CDbl(VInhalt), 1.0E+9), -1.0E+9))
                    If Zaehler >= 0 And Zaehler <= 65535 Then
                        TL_Vari.Code = Encode_Unsigned16(Zaehler)
                        TL_Vari.Inhalt = Mid(Zaehler.ToString, 1, TL_Vari.VLaenge)
                        ergebnis = True
                    Else
                        'Außerhalb der Grenzen.

                        VInhalt = "0"
                        Element.Focus()
                    End If
                Else
                    'Sonst ist was nicht in ordnung.
                    VInhalt = ""
                    Element.Focus()
                End If

            Case 7 'Unsigned32
                Dim Zahl As Long
                If IsNumeric(VInhalt) Then
                    Zahl = CLng(Math.Max(Math.Min(CDbl(VInhalt), 1.0E+10), -1.0E+10))
                    If Zahl >= 0 And Zahl <= 4294967295L Then
                        TL_Vari.Code = Encode_Unsigned32(Zahl)
                        TL_Vari.Inhalt = Mid(Zahl.ToString, 1, TL_Vari.VLaenge)
                        ergebnis = True
                    Else
                        'Außerhalb der Grenzen.
                        VInhalt = "0"
                        Element.Focus()
                    End If
                Else
                    'Sonst ist was nicht in ordnung.
                    VInhalt = ""
                    Element.Focus()
                End If

            Case 8 'Floating-Point
                If IsNumeric(VInhalt) Then
                    ' Dots become the current culture's decimal separator before CSng converts the
                    ' text.
                    VInhalt = VInhalt.Replace(".", Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)
                    Dim Wert As Single
                    Wert = CSng(VInhalt)
                    If Wert >= Single.MinValue And Wert <= Single.MaxValue Then
                        TL_Vari.Code = Encode_floating_point(Wert)
                        TL_Vari.Inhalt = Mid(Wert.ToString, 1, TL_Vari.VLaenge)

                        'Nun wird noch ausgerechnet wieviele Kommastellen relevant sind.
                        AnalyseFloat(Wert.ToString, Vorkomma, Zaehler)
                        ' Zaehler, filled by AnalyseFloat from the formatted value, is kept as
                        ' Nkomma; every other type leaves Nkomma at 0.
                        TL_Vari.Nkomma = Zaehler
                        ergebnis = True
                    Else
                        'AUßerhalb der grenzen.
                        VInhalt = "0"
                        Element.Focus()
                    End If
                Else
                    'Sonst ist was nicht in ordnung.
                    VInhalt = ""
                    Element.Focus()
                End If


            Case 9 'Time-of-Day
                'aktuelle uhrzeit wird als TIME OF DAY angezeigt und gesetzt.
                If VInhalt Like "##?##?##" Then
                    Dim tage As Long
                    ' The pattern asks for two digits, any character, two digits, any character,
                    ' two digits, so "12:30:45" and "12-30-45" both pass; the number from
                    ' Get_ms_aus_ZeitStr is then encoded as an unsigned 32-bit value.
                    tage = Get_ms_aus_ZeitStr(VInhalt)
                    If (tage >= 0 And tage <= 4294967296L) Then
                        TL_Vari.Code = Encode_Unsigned32(tage)
                        TL_Vari.Inhalt = Mid(VInhalt, 1, TL_Vari.VLaenge)
                        ergebnis = True
                    Else
                        'gilt im Profibusstandard zum Beispiel nicht.
                        'nach 2036 geht es im Profibusprotokoll nicht weiter.
                        VInhalt = "0"
                        Element.Focus()
                    End If
                Else
                    'sonst ist es keine Uhrzeit. 
                    VInhalt = "hh-mm-ss"
                    ' On a wrong format the box shows the placeholder "hh-mm-ss" and the result
                    ' stays False.
                    Element.Focus() 'Zerstört Formatierung
                End If

            Case 10 'Bit-string
                ' The text is cut to 32 characters first, then it must be numeric and pass
                ' IsBinary before Encode_BitString runs.
                VInhalt = Mid(VInhalt, 1, 32) 'Um schritts auf max. 32 bit zu kommen.
                If IsNumeric(VInhalt) Then
                    If IsBinary(VInhalt) Then
                        TL_Vari.Code = Encode_BitString(VInhalt)
                        TL_Vari.Inhalt = Mid(VInhalt, 1, TL_Vari.VLaenge)
                        ergebnis = True
                    Else
                        'Etwas was nichtin ordnung.
                        VInhalt = "0"
                        Element.Focus()
                    End If
                Else
                    'Sonst ist was nicht in ordnung.
                    VInhalt = ""

                    Element.Focus() 'Zerstört formatierung
                End If

        End Select

        ' A VTyp above 10 matches no case, so the result stays False and the box is not focused.
        Return ergebnis
    End Function

End Class
