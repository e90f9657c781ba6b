Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Linq
Imports System.Reflection
Imports System.Text

''' <summary>
''' Textlink.net on COM7 (kernel32 stand-in: the file COM7 in the working folder, a new one for each test) against
''' the TA125 stand-in, which links its pseudo-terminal there, through SBasisDiag and TL_Mainform as the menus call them.
''' </summary>
Public Class SerialTests
    ''' <summary>
    ''' This address goes to TA125.exe on its command line and is also set as Global_BusAdresse, so
    ''' both sides use 5.
    ''' </summary>
    Private Const Address As Byte = 5

    ' Starts the TA125 stand-in in one protocol on COM7 in a new working folder (no protocol: none, COM7 absent).
    Private NotInheritable Class StandIn
        Implements IDisposable
        ''' <summary>
        ''' folder is the working folder that Dispose returns to; work is the new folder made for
        ''' this test.
        ''' </summary>
        Private ReadOnly folder As String = Environment.CurrentDirectory, work As String
        Private ReadOnly process As Process
        ''' <summary>
        ''' Output lines arrive on other threads, so every access to log goes through SyncLock.
        ''' </summary>
        Private ReadOnly log As New StringBuilder()

        Public Sub New(protocol As String, busprotocol As Short, Optional options As String = "")
            ' Each test runs in a new working folder, so a COM7 file from one test never reaches
            ' the next.
            Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ta125-" & Guid.NewGuid().ToString("N"))).FullName
            Dim link As String = Path.Combine(Environment.CurrentDirectory, "COM7")
            work = Environment.CurrentDirectory
            ' Profibus uses even parity and the other protocols use none; both use port 7 at 9600
            ' baud with a 512 buffer.
            TL_Mainform.ComPort_Settings = If(busprotocol = 2, "7,9600,8,E,1,512", "7,9600,8,N,1,512")
            TL_Mainform.Global_Busprotokoll = busprotocol
            TL_Mainform.Global_BusAdresse = Address
            ' With no protocol, nothing is started and no COM7 file exists, so the port is absent.
            If protocol Is Nothing Then Exit Sub
            Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TA125.exe")
            ' Runs TA125.exe from the test output folder under mono, passing the COM7 path,
            ' protocol, address and any extra options.
            process = New Process With {.StartInfo = New ProcessStartInfo("mono", """" & exe & """ --com """ & link & """ --protocol " & protocol & " --address " & Address & options) With
                {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}}
            AddHandler process.OutputDataReceived, AddressOf Collect
            AddHandler process.ErrorDataReceived, AddressOf Collect
            process.Start()
            ' Asynchronous reading may only begin after Start. Both streams feed the same log.
            process.BeginOutputReadLine()
            process.BeginErrorReadLine()
            ' Allows up to 20 seconds for the process to report "Serial side". On failure, the
            ' message carries all output so far.
            Assert.True(WaitFor("Serial side"), "stand-in did not start: " & Output)
        End Sub

        Private Sub Collect(sender As Object, e As DataReceivedEventArgs)
            SyncLock log
                ' At the end of a stream Data is Nothing, and only a line break is added.
                log.AppendLine(e.Data)
            End SyncLock
        End Sub

        Public ReadOnly Property Output As String
            Get
                SyncLock log
                    Return log.ToString()
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Polls every 50 ms until the text appears and returns False after 20 seconds. Each poll
        ''' copies the whole log under the lock.
        ''' </summary>
        Public Function WaitFor(text As String) As Boolean
            Dim until As Date = Now.AddSeconds(20)
            While Not Output.Contains(text)
                If Now > until Then Return False
                Threading.Thread.Sleep(50)
            End While
            Return True
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The working folder is restored first, so the folder being deleted is no longer the
            ' current one.
            Environment.CurrentDirectory = folder
            Try
                ' Dispose can run twice when a test disposes early and Using disposes again. The
                ' second Kill or Delete then throws InvalidOperationException or IOException, and
                ' both are ignored.
                If process IsNot Nothing Then process.Kill() : process.WaitForExit(5000)
                Directory.Delete(work, True)
            Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is IOException
            End Try
        End Sub
    End Class

    ' Answers every message box with Yes (OK) as a user would, keeping its text; cancels the progress box on request.
    Friend NotInheritable Class User
        Implements IDisposable
        ''' <summary>
        ''' Holds the text of every message box seen, in the order the boxes were answered.
        ''' </summary>
        Public ReadOnly Messages As New List(Of String)
        ''' <summary>
        ''' While set, each tick presses Cancel on every open Busy_Box.
        ''' </summary>
        Public CancelProgress As Boolean
        ''' <summary>
        ''' A Windows Forms timer ticks on the UI thread, also inside modal loops, so it reaches
        ''' boxes shown by calls that have not returned yet.
        ''' </summary>
        Private WithEvents Clock As New Timer With {.Interval = 100, .Enabled = True}

        Private Sub Clock_Tick(sender As Object, e As EventArgs) Handles Clock.Tick
            ' The open forms are copied first, because closing a box changes Application.OpenForms
            ' during the loop.
            For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                If f.GetType().Name = "MessageBoxForm" Then
                    ' Mono's message box form keeps its text in the private msgbox_text field.
                    Messages.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                    ' Setting DialogResult closes the modal box with Yes.
                    f.DialogResult = DialogResult.Yes
                ElseIf CancelProgress AndAlso TypeOf f Is Busy_Box Then
                    DirectCast(f, Busy_Box).ButtonCancel.PerformClick()
                End If
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Clock.Dispose()
        End Sub
    End Class

    Private Shared Function ShowMainform() As TL_Mainform
        ' Copies are taken before the constructor and Show run, so the values can be written back
        ' once loading is done.
        Dim settings As String = TL_Mainform.ComPort_Settings, protocol As Short = TL_Mainform.Global_Busprotokoll
        Dim form As New TL_Mainform()
        form.Show()
        ' MainForm_Load reads the saved settings: the test's ones count.
        TL_Mainform.ComPort_Settings = settings
        TL_Mainform.Global_Busprotokoll = protocol
        ' The address is also set after load, to match the one TA125.exe was started with.
        TL_Mainform.Global_BusAdresse = Address
        Return form
    End Function

    <Fact>
    Public Sub StxEtx_CheckConnection_FindsTheTa125()
        Using standIn As New StandIn("stx", 0), user As New User(), form As TL_Mainform = ShowMainform()
            form.MenuItem_CheckConnection.PerformClick()
            ' Panel 2 shows the link state, and the only message is the success report.
            Assert.Equal("Online", form.StatusBar_main.Panels(2).Text)
            Assert.Equal({"Connection to TA125 is ok"}, user.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub Modbus_Verbindungschnelltest_GetsTheTextWriteAcknowledged()
        Using standIn As New StandIn("modbus", 1), user As New User(), dialog As New SBasisDiag()
            ' Chr(6) comes back when the Modbus text write is acknowledged, and TA125.exe logs
            ' what it received.
            Assert.Equal(Chr(6), dialog.Verbindungschnelltest(1))
            Assert.True(standIn.WaitFor("TA125 received: .." & vbLf), standIn.Output)
            Assert.Empty(user.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub Profibus_InitSlave_MakesTheSlaveReadyForDataExchange()
        Using standIn As New StandIn("profibus", 2), user As New User(), dialog As New SBasisDiag()
            ' "2": the TI125 answers the init telegram, the slave is not yet parameterised and configured.
            Assert.Equal("2", dialog.Verbindungschnelltest(2))
            ' The init button works from the protocol chosen in the dialog, so Profibus is set
            ' first.
            dialog.ZW_Busprotokoll = SBasisDiag.Busprotocol.profibus
            dialog.Button_initSlave_Click(dialog.Button_initSlave, EventArgs.Empty)
            Assert.Equal("Slave ready", dialog.Button_initSlave.Text)
            ' After init, the same check returns Chr(6).
            Assert.Equal(Chr(6), dialog.Verbindungschnelltest(2))
            Assert.Empty(user.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub StxEtx_UploadThenPageRecall_ShowsTheStoredPage()
        Using standIn As New StandIn("stx", 0), user As New User(), form As TL_Mainform = ShowMainform()
            form.TextBoxPage.Text = "Hello TA125"
            ' port 8 is absent: nothing is sent, and the next upload on port 7 still goes out
            TL_Mainform.ComPort_Settings = "8,9600,8,N,1,512"
            ' With port 8 set, the upload sends nothing. Port 7 is set again before the next
            ' upload.
            form.MenuItem_Upload.PerformClick()
            TL_Mainform.ComPort_Settings = "7,9600,8,N,1,512"
            ' UPL pressed with the mouse: the tool bar lets the mouse go before it uploads, so Cancel can take a click
            Dim held As Boolean = True
            ' held records whether the tool bar still had the mouse captured at the moment the
            ' upload disabled the page box.
            AddHandler form.TextBoxPage.EnabledChanged, Sub() If Not form.TextBoxPage.Enabled Then held = form.ToolBar1.Capture
            Dim upl As Drawing.Rectangle = form.ToolBar1.Buttons.Cast(Of ToolBarButton).Single(Function(b) b.Text = "UPL").Rectangle
            ' lParam packs y in the high word and x in the low word, giving a point 5 pixels
            ' inside the UPL button.
            Dim at As New IntPtr((upl.Y + 5) << 16 Or (upl.X + 5))
            ' wParam 1 marks the left button. The down/up pair goes straight to the tool bar's
            ' WndProc, as a real click would.
            Call0(form.ToolBar1, "WndProc", Message.Create(form.ToolBar1.Handle, &H201, New IntPtr(1), at)) 'WM_LBUTTONDOWN
            Call0(form.ToolBar1, "WndProc", Message.Create(form.ToolBar1.Handle, &H202, IntPtr.Zero, at))   'WM_LBUTTONUP
            Assert.False(held)
            ' The first upload of the pair receives the clear-page sequence, and page 1 is stored
            ' with the editor text.
            Assert.True(standIn.WaitFor("TA125 received: <ESC>[2J<ESC>[H<ESC>[0m " & vbLf), standIn.Output)
            Assert.Contains("TA125 page 1 stored: <ESC>[2J<ESC>[H<ESC>[0mHello TA125" & vbLf, standIn.Output)
            ' The output length at this point marks where the recall's own output begins.
            Dim recalled As Integer = standIn.Output.Length
            form.CB_PageRecall.SelectedIndex = 0
            ' Index 0 recalls page 1 with ESC[1T, and the page text then shows in the TA125.exe
            ' output.
            Assert.True(standIn.WaitFor("TA125 received: <ESC>[1T"), standIn.Output)
            Assert.Contains("  |Hello TA125 ", standIn.Output.Substring(recalled))
            ' the variables sent with a recalled page are its own, not those of the page in the editor
            TL_Mainform.TLVariable(1, 2).Inhalt = "Two"
            form.CB_PageRecall.SelectedIndex = 1
            ' Recalling page 2 sends variable 1 of page 2, "Two", between STX and ETX.
            Assert.True(standIn.WaitFor("TA125 received: <ESC>[1v<STX>Two<ETX>"), standIn.Output)
            Assert.Empty(user.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub StxEtx_Erase_ErasesPagesUntilCancelled()
        Using standIn As New StandIn("stx", 0), user As New User(), form As TL_Mainform = ShowMainform()
            ' The progress box is cancelled as soon as a tick sees it, which is after the
            ' confirmation has been answered Yes.
            user.CancelProgress = True
            form.MenuItem_Erase.PerformClick()
            Assert.Equal({"Are you sure to erase all Pages on TA125?"}, user.Messages)
            ' Erasing began with page 1 and stopped before reaching page 255.
            Assert.True(standIn.WaitFor("TA125 page 1 erased"), standIn.Output)
            Assert.DoesNotContain("TA125 page 255 erased", standIn.Output)
        End Using
    End Sub

    <Fact>
    Public Sub Modbus_ShowAndClearDisplay_ReachTheTa125()
        Using standIn As New StandIn("modbus", 1), user As New User(), form As TL_Mainform = ShowMainform()
            form.TextBoxPage.Text = "Hello TA125"
            ' Show sends the clear-page sequence and the page text; Clear sends the sequence
            ' alone.
            form.CB_show.PerformClick()
            Assert.True(standIn.WaitFor("TA125 received: <ESC>[2J<ESC>[H<ESC>[0mHello TA125" & vbLf), standIn.Output)
            form.CB_Clear.PerformClick()
            Assert.True(standIn.WaitFor("TA125 received: <ESC>[2J<ESC>[H<ESC>[0m" & vbLf), standIn.Output)
            Assert.Empty(user.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub Profibus_CheckConnectionInitsAndGoesOnline_ShowsTheDigitalInputs()
        ' --di 0x0A5 sets the digital inputs to 165.
        Using standIn As New StandIn("profibus", 2, " --di 0x0A5"), user As New User(), form As TL_Mainform = ShowMainform()
            ' the handshake's toggle bit as at the program's start (another test's telegrams leave it either way)
            GetType(TL_Mainform).Assembly.GetType("Textlink.net.Profibus").GetField("Trans_hs_new", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, False)
            form.MenuItem_CheckConnection.PerformClick()
            ' Pumps messages for up to 10 seconds until panel 1 reads "Accomplished".
            Dim until As Date = Now.AddSeconds(10)
            While form.StatusBar_main.Panels(1).Text <> "Accomplished" AndAlso Now < until
                Application.DoEvents()
            End While
            Assert.Equal("DI:165", form.Label_DI.Text)
            ' 165 is 10100101 in binary. The first eight buttons show those bits and the other
            ' four stay up.
            Assert.Equal("101001010000", String.Concat(form.TB_DI.Buttons.Cast(Of ToolBarButton).Select(Function(b) If(b.Pushed, "1", "0"))))
            form.Akt_DI_Felder("68070768" & "05" & "03" & "08" & "8A" & "5A" & "00" & "5A")   ' a status byte with a letter digit
            ' The inputs in this telegram are 5A hex, which is 90.
            Assert.Equal("DI:90", form.Label_DI.Text)
            ' The first message asks whether to init the slave and is answered Yes; the second
            ' reports the slave ready.
            Assert.Equal(2, user.Messages.Count)
            Assert.EndsWith("Try to Init the slave?", user.Messages(0))
            Assert.Equal("Slave ready", user.Messages(1))
        End Using
    End Sub

    <Fact>
    Public Sub Profibus_Upload_EndsWhenTheSlaveIsGone()
        Using standIn As New StandIn("profibus", 2), user As New User(), form As TL_Mainform = ShowMainform(), dialog As New SBasisDiag()
            dialog.ZW_Busprotokoll = SBasisDiag.Busprotocol.profibus
            dialog.Button_initSlave_Click(dialog.Button_initSlave, EventArgs.Empty)
            form.TextBoxPage.Text = "One"
            form.CB_Pageselect.SelectedIndex = 1
            ' Page 2 is four full lines of 40 characters.
            form.TextBoxPage.Text = String.Join(vbCrLf, Enumerable.Repeat(New String("2"c, 40), 4))
            ' a page recalled on the control tab does not stand in for the pages uploaded from the edit tab
            form.TabControl1.SelectedIndex = 1
            form.CB_PageRecall.SelectedIndex = 0
            form.TabControl1.SelectedIndex = 0
            ' the stand-in ends once page 1 is stored; past 30 s the test itself lets the upload go
            Dim released As Boolean, until As Date = Now.AddSeconds(30)
            ' Ticks while the upload runs. Once page 1 is stored it ends TA125.exe. After 30
            ' seconds it stops the upload itself by setting StopBefehl, pushing Paketzähler past
            ' MaxPaketzähler and marking released.
            Dim watch As New Timer With {.Interval = 100, .Enabled = True}
            AddHandler watch.Tick, Sub()
                                       If standIn.Output.Contains("TA125 page 1 stored") Then standIn.Dispose()
                                       If Now > until Then released = True : TL_Mainform.StopBefehl = True : TL_Mainform.Paketzähler = TL_Mainform.MaxPaketzähler + 1
                                   End Sub
            form.MenuItem_Upload.PerformClick()
            watch.Dispose()
            ' released still False means the upload ended on its own after TA125.exe was gone.
            Assert.False(released, "the upload waited on for a slave that was gone")
            ' Page 1 went out with the editor text, not with the recalled page.
            Assert.Contains("TA125 page 1 stored: <ESC>[2J<ESC>[H<ESC>[0mOne", standIn.Output)
        End Using
    End Sub

    ' Turns the mouse wheel over a one-line list to its end and clicks the item it then shows: its last entry.
    Private Shared Sub ChooseLast(list As ListBox)
        ' One wheel notch (delta -120) per item scrolls the one-line list at least to its end.
        For Each e As MouseEventArgs In Enumerable.Repeat(New MouseEventArgs(MouseButtons.None, 0, 5, 5, -120), list.Items.Count)
            Call0(list, "OnMouseWheel", e)
        Next
        ' A left click at (5,5) then picks the item showing at the top.
        Dim click As New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)
        Call0(list, "OnMouseDown", click)
        Call0(list, "OnMouseUp", click)
    End Sub

    <Fact>
    Public Sub Settings_ChosenAndTakenWithOkOnThePortTab_AreKeptBetweenStarts()
        ' Keeps the application's stored settings so Finally can put them back, because this test
        ' saves new ones.
        Dim saved As String(,) = GetAllSettings("TL_Mainform", "Settings")
        Using standIn As New StandIn(Nothing, 0), user As New User()
            ' The file is made in the current working folder, which StandIn created for this test.
            File.Create("COM12").Close()   ' port 12 for the kernel32 stand-in
            Try
                Using form As TL_Mainform = ShowMainform(), dialog As New SBasisDiag()
                    dialog.Show()
                    dialog.TabControl1.SelectedTab = dialog.TabPage2
                    ' The last protocol, parity and port entries are Profibus, odd and 12, as the
                    ' second start shows.
                    ChooseLast(dialog.ListBox_Busprotocol)
                    dialog.TabControl1.SelectedTab = dialog.TabPage1
                    ChooseLast(dialog.ListBoxParity)
                    ChooseLast(dialog.ListBoxPort)
                    ' OK takes and saves the choices, and closing the form ends the first start.
                    dialog.ButtonOK.PerformClick()
                    form.Close()
                End Using
                ' A new form and dialog read the saved settings as at a fresh start. ShowMainform
                ' is not used, so nothing overrides them.
                Using form As New TL_Mainform(), dialog As New SBasisDiag()
                    form.Show()
                    dialog.Show()
                    Assert.Equal({"Profibus DP : 9600", "odd", "12", CStr(Address)}, {form.StatusBar_main.Panels(3).Text,
                        dialog.ListBoxParity.Items(dialog.ListBoxParity.TopIndex), dialog.ListBoxPort.Items(dialog.ListBoxPort.TopIndex), dialog.TBBusAdresse.Text})
                    ' Testing the port opens COM12 from the file made above.
                    dialog.Button_testPort.PerformClick()
                    Assert.Equal("Port 12 OK", dialog.lbCCommAntwort.Text)
                    dialog.TabControl1.SelectedTab = dialog.TabPage2
                    Assert.Equal("Profibus", dialog.ListBox_Busprotocol.Items(dialog.ListBox_Busprotocol.TopIndex))
                End Using
            Finally
                ' Removes the settings the test wrote, then writes the kept pairs back. With none
                ' kept, the loop runs from 0 to -1, so not at all.
                If GetAllSettings("TL_Mainform", "Settings") IsNot Nothing Then DeleteSetting("TL_Mainform")
                For i As Integer = 0 To If(saved Is Nothing, -1, saved.GetUpperBound(0))
                    SaveSetting("TL_Mainform", "Settings", saved(i, 0), saved(i, 1))
                Next
            End Try
            Assert.Empty(user.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub Settings_TestAt300Baud_FindsTheTa125AndKeepsTheSpeed()
        Using standIn As New StandIn("stx", 0), user As New User(), dialog As New SBasisDiag()
            dialog.Show()
            ' On the one-line list, TopIndex picks the entry, and index 0 is 300 baud.
            dialog.ListBoxBaud.TopIndex = 0   ' 300 baud, the first of the list
            dialog.TabControl1.SelectedTab = dialog.TabPage2
            dialog.ButtonTest.PerformClick()
            Assert.Equal("The connection to TA125 is Ok", dialog.Failure_Label.Text)
            ' A successful test keeps the chosen speed in ComPort_Settings.
            Assert.StartsWith("7,300,", TL_Mainform.ComPort_Settings)
        End Using
    End Sub

    <Fact>
    Public Sub NoPort_TestAndCheckConnection_ReportNoConnection()
        Using standIn As New StandIn(Nothing, 0), user As New User(), form As TL_Mainform = ShowMainform(), dialog As New SBasisDiag()
            dialog.Show()
            dialog.TabControl1.SelectedTab = dialog.TabPage2
            dialog.ButtonTest.PerformClick()
            ' Without COM7 the port test fails. The connection check then goes Offline with the
            ' two messages below.
            Assert.Equal("not ready", dialog.lbCCommAntwort.Text)
            Assert.Equal("Serial port is not ready", dialog.Failure_Label.Text)
            form.MenuItem_CheckConnection.PerformClick()
            Assert.Equal("Offline", form.StatusBar_main.Panels(2).Text)
            Assert.Equal({"ComPort is not available", "No Connection to TA125"}, user.Messages)
        End Using
    End Sub
End Class
