<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TL_Mainform
    Inherits System.Windows.Forms.Form

    'Form überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem3 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem4 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem9 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem12 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem13 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem15 As System.Windows.Forms.MenuItem
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TextBoxPage As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents ToolBar1 As System.Windows.Forms.ToolBar
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents TB_DI As System.Windows.Forms.ToolBar
    Friend WithEvents ToolBarButton1 As System.Windows.Forms.ToolBarButton
    Friend WithEvents ToolBarButton2 As System.Windows.Forms.ToolBarButton
    Friend WithEvents ToolBarButton3 As System.Windows.Forms.ToolBarButton
    Friend WithEvents ToolBarButton4 As System.Windows.Forms.ToolBarButton
    Friend WithEvents ToolBarButton5 As System.Windows.Forms.ToolBarButton
    Friend WithEvents ToolBarButton6 As System.Windows.Forms.ToolBarButton
    Friend WithEvents ToolBarButton7 As System.Windows.Forms.ToolBarButton
    Friend WithEvents ToolBarButton8 As System.Windows.Forms.ToolBarButton
    Friend WithEvents ToolBarButton9 As System.Windows.Forms.ToolBarButton
    Friend WithEvents ToolBarButton10 As System.Windows.Forms.ToolBarButton
    Friend WithEvents ToolBarButton11 As System.Windows.Forms.ToolBarButton
    Friend WithEvents ToolBarButton12 As System.Windows.Forms.ToolBarButton
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents TBB_Open As System.Windows.Forms.ToolBarButton
    Friend WithEvents TBB_Save As System.Windows.Forms.ToolBarButton
    Friend WithEvents TBB_New As System.Windows.Forms.ToolBarButton
    Friend WithEvents ToolBarButton13 As System.Windows.Forms.ToolBarButton
    Friend WithEvents TBB_Print As System.Windows.Forms.ToolBarButton
    Friend WithEvents ToolBarButton14 As System.Windows.Forms.ToolBarButton
    Friend WithEvents TBB_Blink2Hz As System.Windows.Forms.ToolBarButton
    Friend WithEvents TBB_Blink4Hz As System.Windows.Forms.ToolBarButton
    Friend WithEvents TBB_BigFont As System.Windows.Forms.ToolBarButton
    Friend WithEvents ToolBarButton15 As System.Windows.Forms.ToolBarButton
    Friend WithEvents TBB_CheckLink As System.Windows.Forms.ToolBarButton
    Friend WithEvents TBB_Upload As System.Windows.Forms.ToolBarButton
    Friend WithEvents RTFBox_Anzeige As System.Windows.Forms.RichTextBox
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents StatusBarPanel1 As System.Windows.Forms.StatusBarPanel
    Friend WithEvents StatusBarPanel2 As System.Windows.Forms.StatusBarPanel
    Friend WithEvents SendeTimer As System.Windows.Forms.Timer
    Friend WithEvents StatusBarPanel3 As System.Windows.Forms.StatusBarPanel
    Friend WithEvents TBB_SetVari As System.Windows.Forms.ToolBarButton
    Friend WithEvents ToolBarButton16 As System.Windows.Forms.ToolBarButton
    Friend WithEvents TBB_Edit_Vari As System.Windows.Forms.ToolBarButton
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents CB_PageRecall As System.Windows.Forms.ComboBox
    Friend WithEvents CB_online As System.Windows.Forms.CheckBox
    Public WithEvents TextBoxVari As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents StatusBarPanel4 As System.Windows.Forms.StatusBarPanel
    Friend WithEvents StatusBar_main As System.Windows.Forms.StatusBar
    Friend WithEvents Timer_Profibus_zyklus As System.Windows.Forms.Timer
    Friend WithEvents RichTextBox1 As System.Windows.Forms.RichTextBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents TBB_ClearPages As System.Windows.Forms.ToolBarButton
    Friend WithEvents MenuItem_new As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem_open As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem_save As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem_saveas As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem_exit As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem10 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem14 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem20 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem_Cut As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem_Paste As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem_CodeCopy As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem_InsertVari As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem_EditVari As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem_Copy As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem_CheckConnection As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem_Upload As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem_Erase As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem_Settings As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem5 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem_About As System.Windows.Forms.MenuItem
    Public WithEvents LB_DO As System.Windows.Forms.ListBox
    Friend WithEvents TBB_DOC As System.Windows.Forms.ToolBarButton
    Friend WithEvents TBB_DOO As System.Windows.Forms.ToolBarButton
    Friend WithEvents ToolBarButton17 As System.Windows.Forms.ToolBarButton
    Public WithEvents CB_Pageselect As System.Windows.Forms.ComboBox
    Public WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents Label_DI As System.Windows.Forms.Label

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.TextBoxPage = New System.Windows.Forms.TextBox
        Me.MainMenu1 = New System.Windows.Forms.MainMenu(Me.components)
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.MenuItem_new = New System.Windows.Forms.MenuItem
        Me.MenuItem_open = New System.Windows.Forms.MenuItem
        Me.MenuItem9 = New System.Windows.Forms.MenuItem
        Me.MenuItem_save = New System.Windows.Forms.MenuItem
        Me.MenuItem_saveas = New System.Windows.Forms.MenuItem
        Me.MenuItem12 = New System.Windows.Forms.MenuItem
        Me.MenuItem13 = New System.Windows.Forms.MenuItem
        Me.MenuItem15 = New System.Windows.Forms.MenuItem
        Me.MenuItem_exit = New System.Windows.Forms.MenuItem
        Me.MenuItem2 = New System.Windows.Forms.MenuItem
        Me.MenuItem_Copy = New System.Windows.Forms.MenuItem
        Me.MenuItem_Cut = New System.Windows.Forms.MenuItem
        Me.MenuItem_Paste = New System.Windows.Forms.MenuItem
        Me.MenuItem10 = New System.Windows.Forms.MenuItem
        Me.MenuItem_CodeCopy = New System.Windows.Forms.MenuItem
        Me.MenuItem14 = New System.Windows.Forms.MenuItem
        Me.MenuItem_InsertVari = New System.Windows.Forms.MenuItem
        Me.MenuItem_EditVari = New System.Windows.Forms.MenuItem
        Me.MenuItem3 = New System.Windows.Forms.MenuItem
        Me.MenuItem_CheckConnection = New System.Windows.Forms.MenuItem
        Me.MenuItem20 = New System.Windows.Forms.MenuItem
        Me.MenuItem_Upload = New System.Windows.Forms.MenuItem
        Me.MenuItem_Erase = New System.Windows.Forms.MenuItem
        Me.MenuItem4 = New System.Windows.Forms.MenuItem
        Me.MenuItem_Settings = New System.Windows.Forms.MenuItem
        Me.MenuItem5 = New System.Windows.Forms.MenuItem
        Me.MenuItem_About = New System.Windows.Forms.MenuItem
        Me.Label1 = New System.Windows.Forms.Label
        Me.CB_Pageselect = New System.Windows.Forms.ComboBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.ToolBar1 = New System.Windows.Forms.ToolBar
        Me.TBB_New = New System.Windows.Forms.ToolBarButton
        Me.TBB_Open = New System.Windows.Forms.ToolBarButton
        Me.TBB_Save = New System.Windows.Forms.ToolBarButton
        Me.ToolBarButton13 = New System.Windows.Forms.ToolBarButton
        Me.TBB_Print = New System.Windows.Forms.ToolBarButton
        Me.ToolBarButton14 = New System.Windows.Forms.ToolBarButton
        Me.TBB_Blink2Hz = New System.Windows.Forms.ToolBarButton
        Me.TBB_Blink4Hz = New System.Windows.Forms.ToolBarButton
        Me.TBB_BigFont = New System.Windows.Forms.ToolBarButton
        Me.ToolBarButton16 = New System.Windows.Forms.ToolBarButton
        Me.TBB_SetVari = New System.Windows.Forms.ToolBarButton
        Me.TBB_Edit_Vari = New System.Windows.Forms.ToolBarButton
        Me.ToolBarButton15 = New System.Windows.Forms.ToolBarButton
        Me.TBB_CheckLink = New System.Windows.Forms.ToolBarButton
        Me.TBB_Upload = New System.Windows.Forms.ToolBarButton
        Me.TBB_ClearPages = New System.Windows.Forms.ToolBarButton
        Me.ToolBarButton17 = New System.Windows.Forms.ToolBarButton
        Me.TBB_DOC = New System.Windows.Forms.ToolBarButton
        Me.TBB_DOO = New System.Windows.Forms.ToolBarButton
        Me.StatusBar_main = New System.Windows.Forms.StatusBar
        Me.StatusBarPanel1 = New System.Windows.Forms.StatusBarPanel
        Me.StatusBarPanel2 = New System.Windows.Forms.StatusBarPanel
        Me.StatusBarPanel3 = New System.Windows.Forms.StatusBarPanel
        Me.StatusBarPanel4 = New System.Windows.Forms.StatusBarPanel
        Me.SendeTimer = New System.Windows.Forms.Timer(Me.components)
        Me.Label3 = New System.Windows.Forms.Label
        Me.TB_DI = New System.Windows.Forms.ToolBar
        Me.ToolBarButton1 = New System.Windows.Forms.ToolBarButton
        Me.ToolBarButton2 = New System.Windows.Forms.ToolBarButton
        Me.ToolBarButton3 = New System.Windows.Forms.ToolBarButton
        Me.ToolBarButton4 = New System.Windows.Forms.ToolBarButton
        Me.ToolBarButton5 = New System.Windows.Forms.ToolBarButton
        Me.ToolBarButton6 = New System.Windows.Forms.ToolBarButton
        Me.ToolBarButton7 = New System.Windows.Forms.ToolBarButton
        Me.ToolBarButton8 = New System.Windows.Forms.ToolBarButton
        Me.ToolBarButton9 = New System.Windows.Forms.ToolBarButton
        Me.ToolBarButton10 = New System.Windows.Forms.ToolBarButton
        Me.ToolBarButton11 = New System.Windows.Forms.ToolBarButton
        Me.ToolBarButton12 = New System.Windows.Forms.ToolBarButton
        Me.Label4 = New System.Windows.Forms.Label
        Me.LB_DO = New System.Windows.Forms.ListBox
        Me.RTFBox_Anzeige = New System.Windows.Forms.RichTextBox
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog
        Me.TextBoxVari = New System.Windows.Forms.TextBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.CB_PageRecall = New System.Windows.Forms.ComboBox
        Me.CB_online = New System.Windows.Forms.CheckBox
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.CB_show = New System.Windows.Forms.Button
        Me.RichTextBox1 = New System.Windows.Forms.RichTextBox
        Me.Timer_Profibus_zyklus = New System.Windows.Forms.Timer(Me.components)
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.Label_DI = New System.Windows.Forms.Label
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.Label5 = New System.Windows.Forms.Label
        Me.CB_Clear = New System.Windows.Forms.Button
        CType(Me.StatusBarPanel1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.StatusBarPanel2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.StatusBarPanel3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.StatusBarPanel4, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.SuspendLayout()
        '
        'TextBoxPage
        '
        Me.TextBoxPage.Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBoxPage.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.TextBoxPage.Location = New System.Drawing.Point(104, 40)
        Me.TextBoxPage.MaxLength = 200
        Me.TextBoxPage.Multiline = True
        Me.TextBoxPage.Name = "TextBoxPage"
        Me.TextBoxPage.Size = New System.Drawing.Size(432, 74)
        Me.TextBoxPage.TabIndex = 1
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem1, Me.MenuItem2, Me.MenuItem3, Me.MenuItem4, Me.MenuItem5})
        '
        'MenuItem1
        '
        Me.MenuItem1.Index = 0
        Me.MenuItem1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem_new, Me.MenuItem_open, Me.MenuItem9, Me.MenuItem_save, Me.MenuItem_saveas, Me.MenuItem12, Me.MenuItem13, Me.MenuItem15, Me.MenuItem_exit})
        Me.MenuItem1.Text = "File"
        '
        'MenuItem_new
        '
        Me.MenuItem_new.Index = 0
        Me.MenuItem_new.Text = "New"
        '
        'MenuItem_open
        '
        Me.MenuItem_open.Index = 1
        Me.MenuItem_open.Text = "Open .."
        '
        'MenuItem9
        '
        Me.MenuItem9.Index = 2
        Me.MenuItem9.Text = "-"
        '
        'MenuItem_save
        '
        Me.MenuItem_save.Index = 3
        Me.MenuItem_save.Text = "Save"
        '
        'MenuItem_saveas
        '
        Me.MenuItem_saveas.Index = 4
        Me.MenuItem_saveas.Text = "Save as .."
        '
        'MenuItem12
        '
        Me.MenuItem12.Index = 5
        Me.MenuItem12.Text = "-"
        '
        'MenuItem13
        '
        Me.MenuItem13.Index = 6
        Me.MenuItem13.Text = "Print"
        '
        'MenuItem15
        '
        Me.MenuItem15.Index = 7
        Me.MenuItem15.Text = "-"
        '
        'MenuItem_exit
        '
        Me.MenuItem_exit.Index = 8
        Me.MenuItem_exit.Text = "Exit"
        '
        'MenuItem2
        '
        Me.MenuItem2.Index = 1
        Me.MenuItem2.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem_Copy, Me.MenuItem_Cut, Me.MenuItem_Paste, Me.MenuItem10, Me.MenuItem_CodeCopy, Me.MenuItem14, Me.MenuItem_InsertVari, Me.MenuItem_EditVari})
        Me.MenuItem2.Text = "Edit"
        '
        'MenuItem_Copy
        '
        Me.MenuItem_Copy.Index = 0
        Me.MenuItem_Copy.Text = "Copy"
        '
        'MenuItem_Cut
        '
        Me.MenuItem_Cut.Index = 1
        Me.MenuItem_Cut.Text = "Cut"
        '
        'MenuItem_Paste
        '
        Me.MenuItem_Paste.Index = 2
        Me.MenuItem_Paste.Text = "Paste"
        '
        'MenuItem10
        '
        Me.MenuItem10.Index = 3
        Me.MenuItem10.Text = "-"
        '
        'MenuItem_CodeCopy
        '
        Me.MenuItem_CodeCopy.Index = 4
        Me.MenuItem_CodeCopy.Text = "TA125Code -> Clipboard"
        '
        'MenuItem14
        '
        Me.MenuItem14.Index = 5
        Me.MenuItem14.Text = "-"
        '
        'MenuItem_InsertVari
        '
        Me.MenuItem_InsertVari.Index = 6
        Me.MenuItem_InsertVari.Text = "Insert Variable .."
        '
        'MenuItem_EditVari
        '
        Me.MenuItem_EditVari.Index = 7
        Me.MenuItem_EditVari.Text = "Edit Variables .."
        '
        'MenuItem3
        '
        Me.MenuItem3.Index = 2
        Me.MenuItem3.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem_CheckConnection, Me.MenuItem20, Me.MenuItem_Upload, Me.MenuItem_Erase})
        Me.MenuItem3.Text = "TA125"
        '
        'MenuItem_CheckConnection
        '
        Me.MenuItem_CheckConnection.Index = 0
        Me.MenuItem_CheckConnection.Text = "Check Connection"
        '
        'MenuItem20
        '
        Me.MenuItem20.Index = 1
        Me.MenuItem20.Text = "-"
        '
        'MenuItem_Upload
        '
        Me.MenuItem_Upload.Index = 2
        Me.MenuItem_Upload.Text = "Upload Pages to TA125"
        '
        'MenuItem_Erase
        '
        Me.MenuItem_Erase.Index = 3
        Me.MenuItem_Erase.Text = "Erase Pages in TA125"
        '
        'MenuItem4
        '
        Me.MenuItem4.Index = 3
        Me.MenuItem4.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem_Settings})
        Me.MenuItem4.Text = "Settings"
        '
        'MenuItem_Settings
        '
        Me.MenuItem_Settings.Index = 0
        Me.MenuItem_Settings.Text = "Serial-Interface Settings .."
        '
        'MenuItem5
        '
        Me.MenuItem5.Index = 4
        Me.MenuItem5.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem_About})
        Me.MenuItem5.Text = "?"
        '
        'MenuItem_About
        '
        Me.MenuItem_About.Index = 0
        Me.MenuItem_About.Text = "About"
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(104, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(376, 16)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "1 2 3 4"
        '
        'CB_Pageselect
        '
        Me.CB_Pageselect.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CB_Pageselect.ItemHeight = 17
        Me.CB_Pageselect.Location = New System.Drawing.Point(8, 40)
        Me.CB_Pageselect.Name = "CB_Pageselect"
        Me.CB_Pageselect.Size = New System.Drawing.Size(80, 24)
        Me.CB_Pageselect.TabIndex = 5
        Me.CB_Pageselect.Text = "1"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(8, 72)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(88, 16)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Page Select"
        '
        'ToolBar1
        '
        Me.ToolBar1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.ToolBar1.Buttons.AddRange(New System.Windows.Forms.ToolBarButton() {Me.TBB_New, Me.TBB_Open, Me.TBB_Save, Me.ToolBarButton13, Me.TBB_Print, Me.ToolBarButton14, Me.TBB_Blink2Hz, Me.TBB_Blink4Hz, Me.TBB_BigFont, Me.ToolBarButton16, Me.TBB_SetVari, Me.TBB_Edit_Vari, Me.ToolBarButton15, Me.TBB_CheckLink, Me.TBB_Upload, Me.TBB_ClearPages, Me.ToolBarButton17, Me.TBB_DOC, Me.TBB_DOO})
        Me.ToolBar1.ButtonSize = New System.Drawing.Size(40, 40)
        Me.ToolBar1.DropDownArrows = True
        Me.ToolBar1.Location = New System.Drawing.Point(0, 0)
        Me.ToolBar1.Name = "ToolBar1"
        Me.ToolBar1.ShowToolTips = True
        Me.ToolBar1.Size = New System.Drawing.Size(608, 44)
        Me.ToolBar1.TabIndex = 7
        '
        'TBB_New
        '
        Me.TBB_New.Name = "TBB_New"
        Me.TBB_New.Text = "New"
        Me.TBB_New.ToolTipText = "New "
        '
        'TBB_Open
        '
        Me.TBB_Open.Name = "TBB_Open"
        Me.TBB_Open.Tag = "1"
        Me.TBB_Open.Text = "Open"
        Me.TBB_Open.ToolTipText = "Open Textlink-File "
        '
        'TBB_Save
        '
        Me.TBB_Save.Name = "TBB_Save"
        Me.TBB_Save.Text = "Save"
        Me.TBB_Save.ToolTipText = "Save Textlink-File "
        '
        'ToolBarButton13
        '
        Me.ToolBarButton13.Name = "ToolBarButton13"
        Me.ToolBarButton13.Style = System.Windows.Forms.ToolBarButtonStyle.Separator
        '
        'TBB_Print
        '
        Me.TBB_Print.Name = "TBB_Print"
        Me.TBB_Print.Text = "Print"
        Me.TBB_Print.ToolTipText = "Print Pages"
        '
        'ToolBarButton14
        '
        Me.ToolBarButton14.Name = "ToolBarButton14"
        Me.ToolBarButton14.Style = System.Windows.Forms.ToolBarButtonStyle.Separator
        '
        'TBB_Blink2Hz
        '
        Me.TBB_Blink2Hz.Name = "TBB_Blink2Hz"
        Me.TBB_Blink2Hz.Text = "2Hz"
        Me.TBB_Blink2Hz.ToolTipText = "2Hz Text blinking"
        '
        'TBB_Blink4Hz
        '
        Me.TBB_Blink4Hz.Name = "TBB_Blink4Hz"
        Me.TBB_Blink4Hz.Text = "4Hz"
        Me.TBB_Blink4Hz.ToolTipText = "4Hz Text blinking"
        '
        'TBB_BigFont
        '
        Me.TBB_BigFont.Name = "TBB_BigFont"
        Me.TBB_BigFont.Text = "XXL"
        Me.TBB_BigFont.ToolTipText = "Toggle Normal Font to Big font"
        '
        'ToolBarButton16
        '
        Me.ToolBarButton16.Name = "ToolBarButton16"
        Me.ToolBarButton16.Style = System.Windows.Forms.ToolBarButtonStyle.Separator
        '
        'TBB_SetVari
        '
        Me.TBB_SetVari.Name = "TBB_SetVari"
        Me.TBB_SetVari.Text = "SetV"
        Me.TBB_SetVari.ToolTipText = "Insert Variable into Page"
        '
        'TBB_Edit_Vari
        '
        Me.TBB_Edit_Vari.Name = "TBB_Edit_Vari"
        Me.TBB_Edit_Vari.Text = "Vari"
        Me.TBB_Edit_Vari.ToolTipText = "Edit Variables"
        '
        'ToolBarButton15
        '
        Me.ToolBarButton15.Name = "ToolBarButton15"
        Me.ToolBarButton15.Style = System.Windows.Forms.ToolBarButtonStyle.Separator
        '
        'TBB_CheckLink
        '
        Me.TBB_CheckLink.Name = "TBB_CheckLink"
        Me.TBB_CheckLink.Text = "CHK"
        Me.TBB_CheckLink.ToolTipText = "Check Link to TI/TA125"
        '
        'TBB_Upload
        '
        Me.TBB_Upload.Name = "TBB_Upload"
        Me.TBB_Upload.Text = "UPL"
        Me.TBB_Upload.ToolTipText = "Upload all pages to TA125"
        '
        'TBB_ClearPages
        '
        Me.TBB_ClearPages.Name = "TBB_ClearPages"
        Me.TBB_ClearPages.Text = "CLP"
        Me.TBB_ClearPages.ToolTipText = "Clears all Pages on TA125"
        '
        'ToolBarButton17
        '
        Me.ToolBarButton17.Name = "ToolBarButton17"
        Me.ToolBarButton17.Style = System.Windows.Forms.ToolBarButtonStyle.Separator
        '
        'TBB_DOC
        '
        Me.TBB_DOC.Name = "TBB_DOC"
        Me.TBB_DOC.Text = "CDO"
        Me.TBB_DOC.ToolTipText = "Closes the Digital output on TA125 on the actual page"
        '
        'TBB_DOO
        '
        Me.TBB_DOO.Name = "TBB_DOO"
        Me.TBB_DOO.Text = "ODO"
        Me.TBB_DOO.ToolTipText = "Opens the Digital output on TA125 on the actual page"
        '
        'StatusBar_main
        '
        Me.StatusBar_main.Location = New System.Drawing.Point(0, 436)
        Me.StatusBar_main.Name = "StatusBar_main"
        Me.StatusBar_main.Panels.AddRange(New System.Windows.Forms.StatusBarPanel() {Me.StatusBarPanel1, Me.StatusBarPanel2, Me.StatusBarPanel3, Me.StatusBarPanel4})
        Me.StatusBar_main.ShowPanels = True
        Me.StatusBar_main.Size = New System.Drawing.Size(608, 24)
        Me.StatusBar_main.TabIndex = 8
        Me.StatusBar_main.Text = "StatusBar1"
        '
        'StatusBarPanel1
        '
        Me.StatusBarPanel1.Name = "StatusBarPanel1"
        Me.StatusBarPanel1.Text = "100%"
        '
        'StatusBarPanel2
        '
        Me.StatusBarPanel2.Name = "StatusBarPanel2"
        Me.StatusBarPanel2.Text = "Idle"
        '
        'StatusBarPanel3
        '
        Me.StatusBarPanel3.Name = "StatusBarPanel3"
        Me.StatusBarPanel3.Text = "Offline"
        Me.StatusBarPanel3.Width = 120
        '
        'StatusBarPanel4
        '
        Me.StatusBarPanel4.Name = "StatusBarPanel4"
        Me.StatusBarPanel4.Text = "Bus"
        '
        'SendeTimer
        '
        Me.SendeTimer.Interval = 1000
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 56)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(88, 24)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "Digital Output"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TB_DI
        '
        Me.TB_DI.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TB_DI.Buttons.AddRange(New System.Windows.Forms.ToolBarButton() {Me.ToolBarButton1, Me.ToolBarButton2, Me.ToolBarButton3, Me.ToolBarButton4, Me.ToolBarButton5, Me.ToolBarButton6, Me.ToolBarButton7, Me.ToolBarButton8, Me.ToolBarButton9, Me.ToolBarButton10, Me.ToolBarButton11, Me.ToolBarButton12})
        Me.TB_DI.Cursor = System.Windows.Forms.Cursors.No
        Me.TB_DI.Dock = System.Windows.Forms.DockStyle.None
        Me.TB_DI.DropDownArrows = True
        Me.TB_DI.Location = New System.Drawing.Point(104, 90)
        Me.TB_DI.Name = "TB_DI"
        Me.TB_DI.ShowToolTips = True
        Me.TB_DI.Size = New System.Drawing.Size(456, 42)
        Me.TB_DI.TabIndex = 9
        '
        'ToolBarButton1
        '
        Me.ToolBarButton1.Name = "ToolBarButton1"
        Me.ToolBarButton1.Text = "DI1"
        '
        'ToolBarButton2
        '
        Me.ToolBarButton2.Name = "ToolBarButton2"
        Me.ToolBarButton2.Text = "DI2"
        '
        'ToolBarButton3
        '
        Me.ToolBarButton3.Name = "ToolBarButton3"
        Me.ToolBarButton3.Text = "DI3"
        '
        'ToolBarButton4
        '
        Me.ToolBarButton4.Name = "ToolBarButton4"
        Me.ToolBarButton4.Text = "DI4"
        '
        'ToolBarButton5
        '
        Me.ToolBarButton5.Name = "ToolBarButton5"
        Me.ToolBarButton5.Text = "DI5"
        '
        'ToolBarButton6
        '
        Me.ToolBarButton6.Name = "ToolBarButton6"
        Me.ToolBarButton6.Text = "DI6"
        '
        'ToolBarButton7
        '
        Me.ToolBarButton7.Name = "ToolBarButton7"
        Me.ToolBarButton7.Text = "DI7"
        '
        'ToolBarButton8
        '
        Me.ToolBarButton8.Name = "ToolBarButton8"
        Me.ToolBarButton8.Text = "DI8"
        '
        'ToolBarButton9
        '
        Me.ToolBarButton9.Name = "ToolBarButton9"
        Me.ToolBarButton9.Text = "DI9"
        '
        'ToolBarButton10
        '
        Me.ToolBarButton10.Name = "ToolBarButton10"
        Me.ToolBarButton10.Text = "DI10"
        '
        'ToolBarButton11
        '
        Me.ToolBarButton11.Name = "ToolBarButton11"
        Me.ToolBarButton11.Text = "DI11"
        '
        'ToolBarButton12
        '
        Me.ToolBarButton12.Name = "ToolBarButton12"
        Me.ToolBarButton12.Text = "DI12"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(8, 96)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(88, 24)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "Digital inputs"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LB_DO
        '
        Me.LB_DO.ItemHeight = 13
        Me.LB_DO.Items.AddRange(New Object() {"open", "closed"})
        Me.LB_DO.Location = New System.Drawing.Point(104, 56)
        Me.LB_DO.Name = "LB_DO"
        Me.LB_DO.Size = New System.Drawing.Size(72, 17)
        Me.LB_DO.TabIndex = 10
        '
        'RTFBox_Anzeige
        '
        Me.RTFBox_Anzeige.BackColor = System.Drawing.SystemColors.Info
        Me.RTFBox_Anzeige.Cursor = System.Windows.Forms.Cursors.Default
        Me.RTFBox_Anzeige.Location = New System.Drawing.Point(104, 24)
        Me.RTFBox_Anzeige.Name = "RTFBox_Anzeige"
        Me.RTFBox_Anzeige.ReadOnly = True
        Me.RTFBox_Anzeige.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.Horizontal
        Me.RTFBox_Anzeige.Size = New System.Drawing.Size(432, 74)
        Me.RTFBox_Anzeige.TabIndex = 11
        Me.RTFBox_Anzeige.Text = ""
        '
        'TextBoxVari
        '
        Me.TextBoxVari.AcceptsReturn = True
        Me.TextBoxVari.BackColor = System.Drawing.SystemColors.Control
        Me.TextBoxVari.Font = New System.Drawing.Font("Courier New", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBoxVari.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.TextBoxVari.Location = New System.Drawing.Point(104, 160)
        Me.TextBoxVari.Multiline = True
        Me.TextBoxVari.Name = "TextBoxVari"
        Me.TextBoxVari.ReadOnly = True
        Me.TextBoxVari.Size = New System.Drawing.Size(432, 72)
        Me.TextBoxVari.TabIndex = 1
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(8, 16)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(80, 24)
        Me.Label6.TabIndex = 6
        Me.Label6.Text = "Page Recall "
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'CB_PageRecall
        '
        Me.CB_PageRecall.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CB_PageRecall.ItemHeight = 17
        Me.CB_PageRecall.Location = New System.Drawing.Point(104, 16)
        Me.CB_PageRecall.Name = "CB_PageRecall"
        Me.CB_PageRecall.Size = New System.Drawing.Size(72, 24)
        Me.CB_PageRecall.TabIndex = 5
        Me.CB_PageRecall.Text = "1"
        '
        'CB_online
        '
        Me.CB_online.BackColor = System.Drawing.SystemColors.Control
        Me.CB_online.Enabled = False
        Me.CB_online.Location = New System.Drawing.Point(530, 32)
        Me.CB_online.Name = "CB_online"
        Me.CB_online.Size = New System.Drawing.Size(56, 16)
        Me.CB_online.TabIndex = 13
        Me.CB_online.Text = "Online"
        Me.CB_online.UseVisualStyleBackColor = False
        Me.CB_online.Visible = False
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.CB_Clear)
        Me.GroupBox1.Controls.Add(Me.CB_show)
        Me.GroupBox1.Controls.Add(Me.CB_online)
        Me.GroupBox1.Controls.Add(Me.RichTextBox1)
        Me.GroupBox1.Location = New System.Drawing.Point(8, 48)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(592, 64)
        Me.GroupBox1.TabIndex = 14
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "TA125"
        '
        'CB_show
        '
        Me.CB_show.Location = New System.Drawing.Point(12, 27)
        Me.CB_show.Name = "CB_show"
        Me.CB_show.Size = New System.Drawing.Size(94, 25)
        Me.CB_show.TabIndex = 14
        Me.CB_show.Text = "Show Display"
        Me.CB_show.UseVisualStyleBackColor = True
        '
        'RichTextBox1
        '
        Me.RichTextBox1.BackColor = System.Drawing.SystemColors.Control
        Me.RichTextBox1.Font = New System.Drawing.Font("Courier New", 42.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RichTextBox1.Location = New System.Drawing.Point(334, 24)
        Me.RichTextBox1.Name = "RichTextBox1"
        Me.RichTextBox1.ReadOnly = True
        Me.RichTextBox1.Size = New System.Drawing.Size(80, 24)
        Me.RichTextBox1.TabIndex = 11
        Me.RichTextBox1.Text = ""
        Me.RichTextBox1.Visible = False
        '
        'Timer_Profibus_zyklus
        '
        Me.Timer_Profibus_zyklus.Interval = 250
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.RTFBox_Anzeige)
        Me.GroupBox2.Controls.Add(Me.Label_DI)
        Me.GroupBox2.Location = New System.Drawing.Point(8, 8)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(560, 112)
        Me.GroupBox2.TabIndex = 16
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Local Preview"
        '
        'Label_DI
        '
        Me.Label_DI.Location = New System.Drawing.Point(8, 32)
        Me.Label_DI.Name = "Label_DI"
        Me.Label_DI.Size = New System.Drawing.Size(48, 16)
        Me.Label_DI.TabIndex = 18
        Me.Label_DI.Text = "DI:"
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Location = New System.Drawing.Point(8, 120)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(592, 296)
        Me.TabControl1.TabIndex = 17
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.GroupBox2)
        Me.TabPage1.Controls.Add(Me.GroupBox3)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Size = New System.Drawing.Size(584, 270)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Edit"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.Label1)
        Me.GroupBox3.Controls.Add(Me.TextBoxPage)
        Me.GroupBox3.Controls.Add(Me.CB_Pageselect)
        Me.GroupBox3.Controls.Add(Me.Label2)
        Me.GroupBox3.Location = New System.Drawing.Point(8, 128)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(560, 128)
        Me.GroupBox3.TabIndex = 16
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Edit Text"
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.Label4)
        Me.TabPage2.Controls.Add(Me.Label6)
        Me.TabPage2.Controls.Add(Me.CB_PageRecall)
        Me.TabPage2.Controls.Add(Me.Label3)
        Me.TabPage2.Controls.Add(Me.TB_DI)
        Me.TabPage2.Controls.Add(Me.LB_DO)
        Me.TabPage2.Controls.Add(Me.TextBoxVari)
        Me.TabPage2.Controls.Add(Me.Label5)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Size = New System.Drawing.Size(584, 270)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "TA125 Control"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(8, 160)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(88, 32)
        Me.Label5.TabIndex = 6
        Me.Label5.Text = "Local Variables"
        '
        'CB_Clear
        '
        Me.CB_Clear.Location = New System.Drawing.Point(119, 27)
        Me.CB_Clear.Name = "CB_Clear"
        Me.CB_Clear.Size = New System.Drawing.Size(94, 25)
        Me.CB_Clear.TabIndex = 15
        Me.CB_Clear.Text = "Clear Display"
        Me.CB_Clear.UseVisualStyleBackColor = True
        '
        'TL_Mainform
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(608, 460)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.StatusBar_main)
        Me.Controls.Add(Me.ToolBar1)
        Me.Controls.Add(Me.GroupBox1)
        Me.MaximumSize = New System.Drawing.Size(624, 496)
        Me.Menu = Me.MainMenu1
        Me.MinimumSize = New System.Drawing.Size(616, 496)
        Me.Name = "TL_Mainform"
        Me.Text = "Textlink"
        CType(Me.StatusBarPanel1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.StatusBarPanel2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.StatusBarPanel3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.StatusBarPanel4, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents CB_show As System.Windows.Forms.Button
    Friend WithEvents CB_Clear As System.Windows.Forms.Button

End Class
