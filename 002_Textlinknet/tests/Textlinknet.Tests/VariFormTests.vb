Imports System.Collections.Generic
Imports System.Linq

''' <summary>
''' Drives the variable dialog, VariForm, both through a main form and directly. Each test gets its
''' own TL_Mainform. The dialog tests pass OnDialog a handler that fills in and confirms the dialog,
''' followed by the toolbar action that opens it. The direct tests call the length clamp
''' VLaenge_begrenzer and the type check Variablen_Typ_Test_u_write on a fresh VariForm. The bus
''' protocol and the variable table are shared through TL_Mainform, so they outlast a single test.
''' </summary>
Public Class VariFormTests
    Implements IDisposable
    Private ReadOnly f As TL_Mainform = NewForm()

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Some tests set the shared protocol to 2, so it is put back to 0 here to stop it leaking
        ' into later tests.
        TL_Mainform.Global_Busprotokoll = 0
        f.Hide()
        f.Dispose()
    End Sub

    <Fact>
    Public Sub InsertVariable_PutsCodeInPage_ValueInBoxAndPreview_EditKeepsIt()
        f.TextBoxPage.Text = "T="
        OnDialog(Sub(d)
                     d.V1.Text = "21"
                     d.CB_V1_type.SelectedIndex = 5 'Unsigned8: length 4 is put back to its maximum 3
                     d.ButtonOk.PerformClick()
                 End Sub, Sub() Tool(f, "SetV"))
        ' The page keeps Chr(26) plus the variable number in place of the value, while the preview
        ' shows the value itself.
        Assert.Equal("T=" & Chr(26) & "1", f.TextBoxPage.Text)
        Assert.Equal("T=21", f.RTFBox_Anzeige.Text.TrimEnd())
        Assert.StartsWith("V1=21 ", f.TextBoxVari.Text)
        Assert.Equal(3, CInt(TL_Mainform.TLVariable(1, 1).VLaenge))
        Assert.Equal("21 0 0 0", Codes(TL_Mainform.TLVariable(1, 1).Code))
        ' After variable 1 is stored, the current variable moves on to slot 2.
        Assert.Equal(2, TL_Mainform.ActualVari)

        Dim seen = ""
        ' Opening the dialog again with "Vari" must show the stored value, type index and clamped
        ' length, so seen becomes "21|5|3".
        OnDialog(Sub(d)
                     seen = d.V1.Text & "|" & d.CB_V1_type.SelectedIndex & "|" & d.VLen1.Text
                     d.ButtonOk.PerformClick()
                 End Sub, Sub() Tool(f, "Vari"))
        Assert.Equal("21|5|3", seen)
        Assert.Equal("21", TL_Mainform.TLVariable(1, 1).Inhalt)
    End Sub

    <Fact>
    Public Sub InsertVariable_RefusesTooLongLengthAndValueOutOfType()
        f.TextBoxPage.Text = "T="
        Dim steps As New List(Of String)
        OnDialog(Sub(d)
                     d.V2.Text = "abc"
                     d.CB_V2_type.SelectedIndex = 5 'choosing the type already refuses text for a number
                     steps.Add(d.V2.Text)
                     d.V2.Text = "300"
                     d.VLen2.Text = ""
                     d.ButtonOk.PerformClick()
                     ' An empty length is replaced by 1 and keeps the focus, and the dialog stays
                     ' open.
                     steps.Add(d.VLen2.Text & "," & (d.ActiveControl Is d.VLen2) & "," & d.Visible)
                     d.VLen2.Text = "9"
                     ' A length of 9 is cut to 3, the Unsigned8 maximum, and the dialog still
                     ' stays open.
                     d.ButtonOk.PerformClick()
                     steps.Add(d.VLen2.Text & "," & (d.ActiveControl Is d.VLen2) & "," & d.Visible)
                     ' 300 is out of range for Unsigned8, so it becomes "0" and the focus moves to
                     ' the value box.
                     d.ButtonOk.PerformClick()
                     steps.Add(d.V2.Text & "," & (d.ActiveControl Is d.V2) & "," & d.Visible)
                 End Sub, Sub() Tool(f, "SetV"))
        Assert.Equal({"", "1,True,True", "3,True,True", "0,True,True"}, steps)
        ' Every confirm was refused, so nothing is inserted and variable 2 stays empty.
        Assert.Equal("T=", f.TextBoxPage.Text)
        Assert.Equal("", TL_Mainform.TLVariable(2, 1).Inhalt)
    End Sub

    <Fact>
    Public Sub LengthBounds_PerType_FromTheCharacterCodeTables()
        Dim d As New VariForm
        For Each p As Short In {0, 2}
            TL_Mainform.Global_Busprotokoll = p
            ' A request of 0 returns each type's minimum and a request of 99 returns its maximum,
            ' for types 0 to 10.
            Dim mins = Enumerable.Range(0, 11).Select(Function(t) d.VLaenge_begrenzer(0, CByte(t)))
            Dim maxs = Enumerable.Range(0, 11).Select(Function(t) d.VLaenge_begrenzer(99, CByte(t)))
            Assert.Equal({1, 1, 2, 2, 2, 1, 1, 1, 3, 8, 1}, mins)
            Assert.Equal({4, 1, 4, 6, 11, 3, 5, 10, 12, 8, 8}, maxs)
            ' A request of 5 for type 8 lies inside 3..12 and is kept as it is.
            Assert.Equal(5, d.VLaenge_begrenzer(5, 8))
        Next
    End Sub

    <Theory>
    <InlineData(0, "Hello", True, "Hello", "Hello")>
    <InlineData(1, "1", True, "1", "255 0 0 0")>
    <InlineData(1, "2", False, "0", "")>
    <InlineData(1, "x", False, "", "")>
    <InlineData(2, "-128", True, "-128", "128 0 0 0")>
    <InlineData(2, "128", False, "0", "")>
    <InlineData(2, "a", False, "", "")>
    <InlineData(3, "-300", True, "-300", "254 212 0 0")>
    <InlineData(3, "32768", False, "0", "")>
    <InlineData(4, "-2", True, "-2", "255 255 255 254")>
    <InlineData(4, "2147483648", False, "0", "")>
    <InlineData(5, "255", True, "255", "255 0 0 0")>
    <InlineData(5, "300", False, "0", "")>
    <InlineData(6, "65535", True, "65535", "255 255 0 0")>
    <InlineData(6, "65536", False, "0", "")>
    <InlineData(7, "4294967295", True, "4294967295", "255 255 255 255")>
    <InlineData(7, "4294967296", False, "0", "")>
    <InlineData(8, "12.5", True, "12,5", "65 72 0 0")>
    <InlineData(8, "z", False, "", "")>
    <InlineData(9, "12:30:00", True, "12:30:00", "2 174 165 64")>
    <InlineData(9, "1230", False, "hh-mm-ss", "")>
    <InlineData(10, "1000000001", True, "10000000", "128 64 0 0")>
    <InlineData(10, "102", False, "0", "")>
    <InlineData(10, "ab", False, "", "")>
    Public Sub TypeTest_AcceptsOrRefusesEachType(typ As Integer, value As String, ok As Boolean, shown As String, code As String)
        Dim d As New VariForm
        ' The length is set to the type's maximum so that valid values are not cut.
        Dim v As New TL_Mainform.TL_vari_typ With {.VLaenge = CByte(d.VLaenge_begrenzer(99, CByte(typ)))}
        Dim input = value
        Assert.Equal(ok, d.Variablen_Typ_Test_u_write(v, CByte(typ), input, d.V1))
        ' Whether the check accepts or refuses, the box's MaxLength follows the stored length.
        Assert.Equal(CInt(v.VLaenge), d.V1.MaxLength)
        If ok Then
            Assert.Equal(shown, v.Inhalt)
            ' Text (type 0) is stored as it was typed; every other type is compared as its list of
            ' code bytes.
            Assert.Equal(code, If(typ = 0, v.Code, Codes(v.Code)))
        Else
            ' On refusal the input is rewritten: "0" when out of range, "" when not a number, and
            ' "hh-mm-ss" for a malformed time. No code is written.
            Assert.Equal(shown, input)
            Assert.Null(v.Code)
        End If
    End Sub

    <Fact>
    Public Sub TypeTest_FloatingPoint_TakesTheDotUnderAnEnglishCultureToo()
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' The old culture is restored in Finally so the change cannot reach other tests.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Try
            Dim d As New VariForm
            Dim v As New TL_Mainform.TL_vari_typ With {.VLaenge = 8}
            Assert.True(d.Variablen_Typ_Test_u_write(v, 8, "12.5", d.V1))
            Assert.Equal("65 72 0 0", Codes(v.Code))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub TypeTest_Profibus_CutsValueToMaximumLength()
        TL_Mainform.Global_Busprotokoll = 2
        Dim d As New VariForm
        Dim v As New TL_Mainform.TL_vari_typ With {.VLaenge = 4}
        Dim input = "Hello"
        ' Under protocol 2 the text is cut to VLaenge, so "Hello" with length 4 gives "Hell".
        Assert.True(d.Variablen_Typ_Test_u_write(v, 0, input, d.V1))
        Assert.Equal("Hell", v.Inhalt)
    End Sub
End Class
