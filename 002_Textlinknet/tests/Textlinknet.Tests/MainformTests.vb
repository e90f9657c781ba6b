Imports System.Linq
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Drives TL_Mainform the way its menus, tool bar and dialogs call it.</summary>
Public Module Ui
    ''' <summary>
    ''' Show runs the form's load. Setting Global_Busprotokoll afterwards makes every test start
    ''' with protocol 0, whatever the load chose.
    ''' </summary>
    Public Function NewForm() As TL_Mainform
        Dim f As New TL_Mainform
        f.Show()
        TL_Mainform.Global_Busprotokoll = 0
        Return f
    End Function

    ''' <summary>
    ''' Finds the button by caption and calls the tool bar's protected OnButtonClick, which raises
    ''' the same ButtonClick event a mouse click does. An unknown caption throws ArgumentException
    ''' with that caption.
    ''' </summary>
    Public Sub Tool(ByVal f As TL_Mainform, ByVal name As String)
        For Each b As ToolBarButton In f.ToolBar1.Buttons
            If b.Text = name Then Call0(f.ToolBar1, "OnButtonClick", New ToolBarButtonClickEventArgs(b)) : Return
        Next
        Throw New ArgumentException(name)
    End Sub

    ''' <summary>
    ''' Looks the method up by name alone among public and non-public instance methods, which lets
    ''' tests reach protected handlers such as OnKeyDown and WndProc.
    ''' </summary>
    Public Function Call0(ByVal o As Object, ByVal name As String, ParamArray args() As Object) As Object
        Return o.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(o, args)
    End Function

    ''' <summary>Runs act on the first visible form that wanted picks as soon as it is up (a modal dialog opened by open).</summary>
    Public Sub OnForm(ByVal wanted As Func(Of Form, Boolean), ByVal act As Action(Of Form), ByVal open As Action)
        ' An exception from act is kept here and rethrown, wrapped as "in dialog", after open
        ' returns, so it fails the test instead of surfacing inside the dialog's message loop.
        Dim err As Exception = Nothing
        ' A Windows Forms timer ticks on the UI thread, also inside the modal loop that open
        ' starts; this is how act runs while open has not returned.
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               For Each frm As Form In Application.OpenForms
                                   If Not frm.Visible OrElse Not wanted(frm) Then Continue For
                                   ' Stopping first makes act run only once, even if the form
                                   ' stays open.
                                   t.Stop()
                                   Try
                                       act(frm)
                                   Catch ex As Exception
                                       err = ex
                                   End Try
                                   Return
                               Next
                           End Sub
        ' The timer must be running before open, because open does not return until the dialog
        ' closes. If no wanted form appears and nothing closes the dialog, the test waits there.
        t.Start()
        open()
        t.Dispose()
        If err IsNot Nothing Then Throw New Exception("in dialog", err)
    End Sub

    ''' <summary>Runs act on the VariForm as soon as the modal dialog is up, then closes it with Cancel if act left it open.</summary>
    Public Sub OnDialog(ByVal act As Action(Of VariForm), ByVal open As Action)
        OnForm(Function(frm) TypeOf frm Is VariForm,
               Sub(frm)
                   Dim d = DirectCast(frm, VariForm)
                   Try
                       act(d)
                   Finally
                       ' Pressing Cancel when act left the dialog visible lets the modal call
                       ' inside open return.
                       If d.Visible Then d.ButtonCancel.PerformClick()
                   End Try
               End Sub, open)
    End Sub

    ''' <summary>Answers the next file dialog with path (typed into its file name box, then Open or Save) while open runs.</summary>
    Public Sub OnFileDialog(ByVal path As String, ByVal open As Action)
        ' Mono's file dialog goes to the desktop folder when the folder it was last in is gone, and stops at a
        ' message box when there is no desktop folder either (a home without one, as on a build machine).
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory))
        ' Mono shows the dialog as a private DialogForm whose owner field holds the FileDialog.
        ' Its private file name box and Open/Save button are reached through reflection.
        OnForm(Function(frm) frm.GetType().Name = "DialogForm",
               Sub(frm)
                   Dim d = frm.GetType().GetField("owner", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(frm)
                   Dim field = Function(name As String) GetType(FileDialog).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(d)
                   DirectCast(field("fileNameComboBox"), ComboBox).Text = path
                   DirectCast(field("openSaveButton"), Button).PerformClick()
               End Sub, open)
    End Sub

    ''' <summary>Types text into box key by key as the keyboard does (vbCr: Enter).</summary>
    Public Sub TypeKeys(ByVal box As TextBox, ByVal text As String)
        For Each c In text
            ' Each character goes to the box's WndProc as WM_CHAR (0x102) with its code in wParam,
            ' so the box treats it as typed; vbCr acts as Enter.
            Call0(box, "WndProc", Message.Create(box.Handle, &H102, New IntPtr(AscW(c)), IntPtr.Zero)) 'WM_CHAR
        Next
    End Sub

    Public Function Codes(ByVal s As String) As String
        ' Turns each character into its Asc code, space-separated, so byte strings such as frames
        ' compare and print as numbers.
        Return String.Join(" ", Array.ConvertAll(s.ToCharArray(), Function(c) CStr(Asc(c))))
    End Function
End Module

''' <summary>
''' xUnit builds a new instance for each test and disposes it afterwards, so each test gets its own
''' shown form and temporary folder. The shared TL_Mainform fields such as TLVariable still carry
''' over between tests.
''' </summary>
Public Class MainformTests
    Implements IDisposable
    Private ReadOnly f As TL_Mainform = NewForm()
    ''' <summary>
    ''' Gets a unique folder under the temp path, which Dispose deletes with its contents.
    ''' </summary>
    Private ReadOnly folder As String = Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "tl_" & Guid.NewGuid().ToString("N"))).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        f.Hide()
        f.Dispose()
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub Start_ShowsMenusAndProtocolInStatusBar()
        ' Checks that the main menu has exactly these five items, that status panel 3 ends with
        ' the port speed, and that the page selector lists 255 pages.
        Assert.Equal({"File", "Edit", "TA125", "Settings", "?"}, Array.ConvertAll(f.MainMenu1.MenuItems.Cast(Of MenuItem).ToArray(), Function(m) m.Text))
        Assert.EndsWith(" : " & TL_Mainform.ComPort_Set_typ.ioSpeed, f.StatusBar_main.Panels(3).Text)
        Assert.Equal(255, f.CB_Pageselect.Items.Count)
    End Sub

    <Fact>
    Public Sub EditPage_LongLineIsCutAt40WithRightMargin_AndPreviewed()
        f.TextBoxPage.Text = New String("a"c, 45)
        ' A 45-character line is cut at 40 and ends with the right-margin code. The preview shows
        ' the same line.
        Assert.Equal(New String("a"c, 40) & TL_Mainform.Code_RechterRand, f.TextBoxPage.Lines(0))
        Assert.Equal(New String("a"c, 40) & TL_Mainform.Code_RechterRand, f.RTFBox_Anzeige.Text.TrimEnd())
    End Sub

    <Fact>
    Public Sub PageSelect_KeepsEachPageText_AndBoundsTheNumber()
        f.TextBoxPage.Text = "Page one"
        ' Index 1 is page 2. Switching stores the editor text under the old page and loads the new
        ' page's text, which is empty here.
        f.CB_Pageselect.SelectedIndex = 1
        Assert.Equal("", f.TextBoxPage.Text)
        f.TextBoxPage.Text = "Page two"
        f.CB_Pageselect.SelectedIndex = 0
        Assert.Equal("Page one", f.TextBoxPage.Text)
        f.CB_Pageselect.SelectedIndex = 1
        Assert.Equal("Page two", f.TextBoxPage.Text)
        ' ActualPage is the selector index plus one.
        Assert.Equal(2, CInt(TL_Mainform.ActualPage))
        ' Typing a number and pressing Enter bounds it: 0 becomes 1, 300 becomes 255, and a
        ' non-number also becomes 255.
        For Each c In {({"0", "1"}), ({"300", "255"}), ({"x", "255"})}
            f.CB_Pageselect.Text = c(0)
            Call0(f.CB_Pageselect, "OnKeyDown", New KeyEventArgs(Keys.Enter))
            Assert.Equal(c(1), f.CB_Pageselect.Text)
        Next
    End Sub

    <Fact>
    Public Sub EditPage_TypedWithEnter_KeepsItsLinesInPreviewAndTa125Code()
        ' The characters go through WM_CHAR, so the box's own Enter handling makes the line
        ' breaks.
        TypeKeys(f.TextBoxPage, "Line 1" & vbCr & "Line 2" & vbCr & "Line 3" & vbCr & "Line 4")
        Assert.Equal({"Line 1", "Line 2", "Line 3", "Line 4"}, f.RTFBox_Anzeige.Lines)
        f.MenuItem_CodeCopy.PerformClick()
        ' Code copy puts Clear_Page before the text and separates the lines with CR LF.
        Assert.Equal(TL_Mainform.Clear_Page & "Line 1" & vbCrLf & "Line 2" & vbCrLf & "Line 3" & vbCrLf & "Line 4", Clipboard.GetText())
    End Sub

    <Fact>
    Public Sub CopyCutAndPaste_OfTheSelection()
        f.TextBoxPage.Text = "Hello World"
        f.TextBoxPage.Select(0, 5)
        f.MenuItem_Copy.PerformClick()
        Assert.Equal("Hello", Clipboard.GetText())
        f.TextBoxPage.Select(5, 6)
        f.MenuItem_Cut.PerformClick()
        ' Cut removes " World" and leaves it on the clipboard, so the paste at position 0 puts it
        ' before "Hello".
        Assert.Equal("Hello", f.TextBoxPage.Text)
        f.TextBoxPage.Select(0, 0)
        f.MenuItem_Paste.PerformClick()
        Assert.Equal(" WorldHello", f.TextBoxPage.Text)
    End Sub

    <Fact>
    Public Sub MarkUp_BlinkXxlAndDigitalOutputButtons()
        f.TextBoxPage.Text = "ABCDEF"
        ' With no selection, the 2Hz button changes nothing.
        Tool(f, "2Hz")
        Assert.Equal("ABCDEF", f.TextBoxPage.Text) 'no selection: nothing to mark
        f.TextBoxPage.Select(1, 2)
        Tool(f, "2Hz")
        ' The selected "BC" is wrapped with Chr(24) before it and Chr(19) after it, and the
        ' preview hides both codes.
        Assert.Equal("A" & Chr(24) & "BC" & Chr(19) & "DEF", f.TextBoxPage.Text)
        Assert.Equal("ABCDEF", f.RTFBox_Anzeige.Text.TrimEnd())
        f.TextBoxPage.Text = "ABCDEF"
        f.TextBoxPage.Select(0, 1)
        Tool(f, "4Hz")
        ' 4Hz marks with Chr(18) in place of Chr(24) and closes with the same Chr(19).
        Assert.Equal(Chr(18) & "A" & Chr(19) & "BCDEF", f.TextBoxPage.Text)
        f.TextBoxPage.Text = "AB"
        Tool(f, "XXL")
        ' After Text is set there is no selection. XXL then puts Chr(17) at the start, and a
        ' second press removes it.
        Assert.Equal(Chr(17) & "AB", f.TextBoxPage.Text)
        Tool(f, "XXL")
        Assert.Equal("AB", f.TextBoxPage.Text)
        'CDO closes, ODO opens; pressing the other switches, pressing the same again removes the code
        For Each st In {({"CDO", Chr(22) & "AB"}), ({"ODO", Chr(21) & "AB"}), ({"CDO", Chr(22) & "AB"}), ({"CDO", "AB"}), ({"ODO", Chr(21) & "AB"}), ({"ODO", "AB"})}
            Tool(f, st(0))
            Assert.Equal(st(1), f.TextBoxPage.Text)
        Next
    End Sub

    <Fact>
    Public Sub CodeCopy_PutsTa125CodeOnClipboard_RightMarginAndOutputsConverted()
        For Each v In {({1, 4, 2, 8}), ({2, 3, 0, 5})}
            ' Each row sets variable v(0) of page 1 to length v(1), v(2) decimals and type v(3).
            TL_Mainform.TLVariable(v(0), 1).VLaenge = CByte(v(1))
            TL_Mainform.TLVariable(v(0), 1).Nkomma = CByte(v(2))
            TL_Mainform.TLVariable(v(0), 1).VTyp = CByte(v(3))
        Next
        f.TextBoxPage.Text = Chr(17) & "A" & Chr(24) & "B" & Chr(19) & Chr(26) & "2"
        f.MenuItem_CodeCopy.PerformClick()
        Dim esc = Chr(27)
        ' Chr(17) becomes ESC[1m, Chr(24) becomes ESC[5m and Chr(19) becomes ESC[25m. Chr(26)
        ' followed by "2" becomes ESC[2;3;0;5V, which is variable 2 with the length, decimals and
        ' type set above.
        Assert.Equal(TL_Mainform.Clear_Page & esc & "[1mA" & esc & "[5mB" & esc & "[25m" & esc & "[2;3;0;5V", Clipboard.GetText())
        'the right margin drops the line break after it; a variable code without number is variable 1
        Assert.Equal("ab" & esc & "[0X" & esc & "[1X" & esc & "[6mz" & esc & "[1;4;2;8Vy",
                     f.Sendetext_generieren("a" & Chr(20) & vbCrLf & "b" & Chr(21) & Chr(22) & Chr(18) & "z" & Chr(26) & "xy"))
    End Sub

    <Fact>
    Public Sub SaveThenOpen_GivesPagesAndVariablesBack()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "tl_" & Guid.NewGuid().ToString("N") & ".tlk")
        f.TextBoxPage.Text = "First page " & Chr(26) & "1"
        TL_Mainform.TLVariable(1, 1).VLaenge = 3
        TL_Mainform.TLVariable(1, 1).VTyp = 5
        TL_Mainform.TLVariable(1, 1).Inhalt = "42"
        f.CB_Pageselect.SelectedIndex = 2
        f.TextBoxPage.Text = "Third"
        f.Text = path 'a file already named: File > Save writes it without a dialog
        f.MenuItem_save.PerformClick()
        Assert.True(IO.File.Exists(path))

        Dim g = NewForm()
        Try
            'File_Open after its dialog returned the name
            g.RTFBox_Anzeige.LoadFile(path)
            g.Text = path
            ' The private loader fills the page and variable arrays from the text loaded into the
            ' preview box; it is reached through Call0.
            Call0(g, "DateiInhalt2PageArray_u_VariArray")
            Assert.Equal("First page " & Chr(26) & "1", g.TextBoxPage.Text)
            Assert.Equal("42", TL_Mainform.TLVariable(1, 1).Inhalt)
            ' Opening rebuilds the variable's code from its content and type: "42" of type 5 gives
            ' the same bytes as Encode_Unsigned8(42).
            Assert.Equal(Codes(Encode_Unsigned8(42)), Codes(TL_Mainform.TLVariable(1, 1).Code))
            Assert.StartsWith("V1=42", g.TextBoxVari.Text)
            g.CB_Pageselect.SelectedIndex = 2
            Assert.Equal("Third", g.TextBoxPage.Text)
        Finally
            ' The second form and the file are removed even when an assertion fails.
            g.Hide() : g.Dispose() : IO.File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub New_AfterOpen_TakesBackTheNameAndThePages()
        Dim path = IO.Path.Combine(folder, "A.tlk")
        f.TextBoxPage.Text = "Page of A"
        f.Text = path
        f.MenuItem_save.PerformClick()
        Dim g = NewForm()
        Try
            ' Answers g's Open dialog with the file saved just before. g then takes the path as
            ' its title and shows page 1.
            OnFileDialog(path, Sub() g.MenuItem_open.PerformClick())
            Assert.Equal({path, "Page of A"}, {g.Text, g.TextBoxPage.Text})
            g.MenuItem_new.PerformClick()
            ' New brings the title back to "Textlink" and empties the page.
            Assert.Equal({"Textlink", ""}, {g.Text, g.TextBoxPage.Text})
        Finally
            g.Hide() : g.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub SaveAsThenSave_WritesTheNewFileOnly()
        Dim a = IO.Path.Combine(folder, "A.tlk"), b = IO.Path.Combine(folder, "B.tlk")
        f.TextBoxPage.Text = "Page of A"
        f.Text = a
        f.MenuItem_save.PerformClick()
        ' Save As through its dialog switches the document to B, so the next Save writes only B
        ' and leaves A as saved before.
        OnFileDialog(b, Sub() f.MenuItem_saveas.PerformClick())
        Assert.Equal(b, f.Text)
        f.TextBoxPage.Text = "Changed"
        f.MenuItem_save.PerformClick()
        Assert.DoesNotContain("Changed", File.ReadAllText(a))
        Assert.Contains("Changed", File.ReadAllText(b))
    End Sub

    <Fact>
    Public Sub Open_AfterALargerDocument_ShowsOnlyTheFilesPagesFromPage1()
        Dim path = IO.Path.Combine(folder, "Two.tlk")
        f.TextBoxPage.Text = "Two 1"
        f.CB_Pageselect.SelectedIndex = 1
        f.TextBoxPage.Text = "Two 2"
        f.Text = path
        f.MenuItem_save.PerformClick()
        ' Gives page 3 and variable 2 of page 3 content that the two-page file does not have.
        f.CB_Pageselect.SelectedIndex = 2
        f.TextBoxPage.Text = "Old 3"
        TL_Mainform.TLVariable(2, 3).Inhalt = "Old"
        f.CB_Pageselect.SelectedIndex = 1
        OnFileDialog(path, Sub() f.MenuItem_open.PerformClick())
        ' Opening selects page 1 and clears what the file does not hold: the text of page 3 and
        ' its variable.
        Assert.Equal({"1", "Two 1", "1", ""}, {f.CB_Pageselect.Text, f.TextBoxPage.Text, CStr(TL_Mainform.ActualPage), TL_Mainform.TLVariable(2, 3).Inhalt})
        f.CB_Pageselect.SelectedIndex = 1
        Assert.Equal("Two 2", f.TextBoxPage.Text)
        f.CB_Pageselect.SelectedIndex = 2
        Assert.Equal("", f.TextBoxPage.Text)
    End Sub

    <Fact>
    Public Sub About_ShowsProgramAndVersion()
        ' The User helper answers the About box and keeps its text, and there must be exactly one.
        Using user As New SerialTests.User()
            f.MenuItem_About.PerformClick()
            Assert.StartsWith("Textlink Version ", user.Messages.Single())
        End Using
    End Sub
End Class
