Option Explicit On

Partial Class SBasisDiag
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ListBoxParity = New System.Windows.Forms.ListBox()
        Me.LabelParity = New System.Windows.Forms.Label()
        Me.ListBoxStop = New System.Windows.Forms.ListBox()
        Me.LabelStop = New System.Windows.Forms.Label()
        Me.ListBoxBaud = New System.Windows.Forms.ListBox()
        Me.LabelSpeed = New System.Windows.Forms.Label()
        Me.ListBoxDataBits = New System.Windows.Forms.ListBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.ButtonOK = New System.Windows.Forms.Button()
        Me.ButtonCancel = New System.Windows.Forms.Button()
        Me.LabelPortNr = New System.Windows.Forms.Label()
        Me.ListBoxPort = New System.Windows.Forms.ListBox()
        Me.lbCCommAntwort = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.ListBox_Busprotocol = New System.Windows.Forms.ListBox()
        Me.LabelBaud = New System.Windows.Forms.Label()
        Me.LabelBusAdress = New System.Windows.Forms.Label()
        Me.TBBusAdresse = New System.Windows.Forms.TextBox()
        Me.ButtonTest = New System.Windows.Forms.Button()
        Me.Timer_Displays = New System.Windows.Forms.Timer(Me.components)
        Me.Button_initSlave = New System.Windows.Forms.Button()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.Button_testPort = New System.Windows.Forms.Button()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.Button_protokoll_aktivieren = New System.Windows.Forms.Button()
        Me.CB_SaveModbus = New System.Windows.Forms.CheckBox()
        Me.Failure_Label = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.SuspendLayout()
        '
        'ListBoxParity
        '
        Me.ListBoxParity.IntegralHeight = False
        Me.ListBoxParity.ItemHeight = 12
        Me.ListBoxParity.Items.AddRange(New Object() {"none", "even", "odd"})
        Me.ListBoxParity.Location = New System.Drawing.Point(160, 120)
        Me.ListBoxParity.Name = "ListBoxParity"
        Me.ListBoxParity.Size = New System.Drawing.Size(64, 16)
        Me.ListBoxParity.TabIndex = 6
        '
        'LabelParity
        '
        Me.LabelParity.Location = New System.Drawing.Point(96, 120)
        Me.LabelParity.Name = "LabelParity"
        Me.LabelParity.Size = New System.Drawing.Size(48, 16)
        Me.LabelParity.TabIndex = 7
        Me.LabelParity.Text = "Parity"
        Me.LabelParity.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'ListBoxStop
        '
        Me.ListBoxStop.IntegralHeight = False
        Me.ListBoxStop.ItemHeight = 12
        Me.ListBoxStop.Items.AddRange(New Object() {"1bit", "2bit"})
        Me.ListBoxStop.Location = New System.Drawing.Point(160, 144)
        Me.ListBoxStop.Name = "ListBoxStop"
        Me.ListBoxStop.Size = New System.Drawing.Size(64, 16)
        Me.ListBoxStop.TabIndex = 6
        '
        'LabelStop
        '
        Me.LabelStop.Location = New System.Drawing.Point(80, 144)
        Me.LabelStop.Name = "LabelStop"
        Me.LabelStop.Size = New System.Drawing.Size(64, 16)
        Me.LabelStop.TabIndex = 7
        Me.LabelStop.Text = "Stop"
        Me.LabelStop.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'ListBoxBaud
        '
        Me.ListBoxBaud.IntegralHeight = False
        Me.ListBoxBaud.ItemHeight = 12
        Me.ListBoxBaud.Items.AddRange(New Object() {"300", "600", "1200", "2400", "4800", "9600", "19200", "38400"})
        Me.ListBoxBaud.Location = New System.Drawing.Point(160, 72)
        Me.ListBoxBaud.Name = "ListBoxBaud"
        Me.ListBoxBaud.Size = New System.Drawing.Size(64, 16)
        Me.ListBoxBaud.TabIndex = 6
        '
        'LabelSpeed
        '
        Me.LabelSpeed.Location = New System.Drawing.Point(104, 72)
        Me.LabelSpeed.Name = "LabelSpeed"
        Me.LabelSpeed.Size = New System.Drawing.Size(40, 16)
        Me.LabelSpeed.TabIndex = 7
        Me.LabelSpeed.Text = "Speed"
        Me.LabelSpeed.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'ListBoxDataBits
        '
        Me.ListBoxDataBits.IntegralHeight = False
        Me.ListBoxDataBits.ItemHeight = 12
        Me.ListBoxDataBits.Items.AddRange(New Object() {"7bit", "8bit"})
        Me.ListBoxDataBits.Location = New System.Drawing.Point(160, 96)
        Me.ListBoxDataBits.Name = "ListBoxDataBits"
        Me.ListBoxDataBits.Size = New System.Drawing.Size(64, 16)
        Me.ListBoxDataBits.TabIndex = 6
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(80, 96)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(64, 16)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "Data Bits"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'ButtonOK
        '
        Me.ButtonOK.Location = New System.Drawing.Point(224, 240)
        Me.ButtonOK.Name = "ButtonOK"
        Me.ButtonOK.Size = New System.Drawing.Size(64, 24)
        Me.ButtonOK.TabIndex = 0
        Me.ButtonOK.Text = "Ok"
        '
        'ButtonCancel
        '
        Me.ButtonCancel.Location = New System.Drawing.Point(304, 240)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.Size = New System.Drawing.Size(64, 24)
        Me.ButtonCancel.TabIndex = 0
        Me.ButtonCancel.Text = "Cancel"
        '
        'LabelPortNr
        '
        Me.LabelPortNr.Location = New System.Drawing.Point(104, 32)
        Me.LabelPortNr.Name = "LabelPortNr"
        Me.LabelPortNr.Size = New System.Drawing.Size(40, 16)
        Me.LabelPortNr.TabIndex = 9
        Me.LabelPortNr.Text = "Port"
        Me.LabelPortNr.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'ListBoxPort
        '
        Me.ListBoxPort.IntegralHeight = False
        Me.ListBoxPort.ItemHeight = 12
        Me.ListBoxPort.Items.AddRange(New Object() {"1", "2", "3", "4", "5", "6", "7", "8", "9", "10", "11", "12"})
        Me.ListBoxPort.Location = New System.Drawing.Point(160, 32)
        Me.ListBoxPort.Name = "ListBoxPort"
        Me.ListBoxPort.Size = New System.Drawing.Size(64, 16)
        Me.ListBoxPort.TabIndex = 6
        '
        'lbCCommAntwort
        '
        Me.lbCCommAntwort.Location = New System.Drawing.Point(232, 32)
        Me.lbCCommAntwort.Name = "lbCCommAntwort"
        Me.lbCCommAntwort.Size = New System.Drawing.Size(72, 16)
        Me.lbCCommAntwort.TabIndex = 10
        '
        'Label5
        '
        Me.Label5.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Label5.Location = New System.Drawing.Point(112, 24)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(72, 16)
        Me.Label5.TabIndex = 11
        Me.Label5.Text = "Bus-Protocol"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'ListBox_Busprotocol
        '
        Me.ListBox_Busprotocol.ItemHeight = 13
        Me.ListBox_Busprotocol.Items.AddRange(New Object() {"STX/ETX", "Modbus", "Profibus"})
        Me.ListBox_Busprotocol.Location = New System.Drawing.Point(200, 24)
        Me.ListBox_Busprotocol.Name = "ListBox_Busprotocol"
        Me.ListBox_Busprotocol.Size = New System.Drawing.Size(76, 17)
        Me.ListBox_Busprotocol.TabIndex = 12
        '
        'LabelBaud
        '
        Me.LabelBaud.Location = New System.Drawing.Point(232, 72)
        Me.LabelBaud.Name = "LabelBaud"
        Me.LabelBaud.Size = New System.Drawing.Size(64, 16)
        Me.LabelBaud.TabIndex = 13
        Me.LabelBaud.Text = "Baud"
        Me.LabelBaud.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LabelBusAdress
        '
        Me.LabelBusAdress.Location = New System.Drawing.Point(120, 64)
        Me.LabelBusAdress.Name = "LabelBusAdress"
        Me.LabelBusAdress.Size = New System.Drawing.Size(64, 16)
        Me.LabelBusAdress.TabIndex = 7
        Me.LabelBusAdress.Text = "Bus adress"
        Me.LabelBusAdress.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'TBBusAdresse
        '
        Me.TBBusAdresse.Location = New System.Drawing.Point(200, 64)
        Me.TBBusAdresse.MaxLength = 3
        Me.TBBusAdresse.Name = "TBBusAdresse"
        Me.TBBusAdresse.Size = New System.Drawing.Size(64, 20)
        Me.TBBusAdresse.TabIndex = 14
        Me.TBBusAdresse.Text = "1"
        '
        'ButtonTest
        '
        Me.ButtonTest.Location = New System.Drawing.Point(280, 64)
        Me.ButtonTest.Name = "ButtonTest"
        Me.ButtonTest.Size = New System.Drawing.Size(72, 24)
        Me.ButtonTest.TabIndex = 0
        Me.ButtonTest.Text = "Test "
        '
        'Timer_Displays
        '
        Me.Timer_Displays.Interval = 4000
        '
        'Button_initSlave
        '
        Me.Button_initSlave.Enabled = False
        Me.Button_initSlave.Location = New System.Drawing.Point(280, 104)
        Me.Button_initSlave.Name = "Button_initSlave"
        Me.Button_initSlave.Size = New System.Drawing.Size(72, 24)
        Me.Button_initSlave.TabIndex = 15
        Me.Button_initSlave.Text = "Init Profibus"
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Location = New System.Drawing.Point(8, 16)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(376, 208)
        Me.TabControl1.TabIndex = 18
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.Button_testPort)
        Me.TabPage1.Controls.Add(Me.Label3)
        Me.TabPage1.Controls.Add(Me.ListBoxDataBits)
        Me.TabPage1.Controls.Add(Me.LabelSpeed)
        Me.TabPage1.Controls.Add(Me.ListBoxBaud)
        Me.TabPage1.Controls.Add(Me.LabelStop)
        Me.TabPage1.Controls.Add(Me.ListBoxStop)
        Me.TabPage1.Controls.Add(Me.LabelParity)
        Me.TabPage1.Controls.Add(Me.ListBoxParity)
        Me.TabPage1.Controls.Add(Me.LabelBaud)
        Me.TabPage1.Controls.Add(Me.lbCCommAntwort)
        Me.TabPage1.Controls.Add(Me.ListBoxPort)
        Me.TabPage1.Controls.Add(Me.LabelPortNr)
        Me.TabPage1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Size = New System.Drawing.Size(368, 182)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Serial Interface"
        '
        'Button_testPort
        '
        Me.Button_testPort.Location = New System.Drawing.Point(24, 24)
        Me.Button_testPort.Name = "Button_testPort"
        Me.Button_testPort.Size = New System.Drawing.Size(64, 24)
        Me.Button_testPort.TabIndex = 14
        Me.Button_testPort.Text = "Port Test"
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.Button_protokoll_aktivieren)
        Me.TabPage2.Controls.Add(Me.CB_SaveModbus)
        Me.TabPage2.Controls.Add(Me.ButtonTest)
        Me.TabPage2.Controls.Add(Me.Button_initSlave)
        Me.TabPage2.Controls.Add(Me.ListBox_Busprotocol)
        Me.TabPage2.Controls.Add(Me.Label5)
        Me.TabPage2.Controls.Add(Me.LabelBusAdress)
        Me.TabPage2.Controls.Add(Me.TBBusAdresse)
        Me.TabPage2.Controls.Add(Me.Failure_Label)
        Me.TabPage2.Controls.Add(Me.Label2)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Size = New System.Drawing.Size(368, 182)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Protocol"
        '
        'Button_protokoll_aktivieren
        '
        Me.Button_protokoll_aktivieren.Location = New System.Drawing.Point(280, 24)
        Me.Button_protokoll_aktivieren.Name = "Button_protokoll_aktivieren"
        Me.Button_protokoll_aktivieren.Size = New System.Drawing.Size(72, 24)
        Me.Button_protokoll_aktivieren.TabIndex = 17
        Me.Button_protokoll_aktivieren.Text = "Set"
        '
        'CB_SaveModbus
        '
        Me.CB_SaveModbus.Enabled = False
        Me.CB_SaveModbus.Location = New System.Drawing.Point(8, 16)
        Me.CB_SaveModbus.Name = "CB_SaveModbus"
        Me.CB_SaveModbus.Size = New System.Drawing.Size(96, 32)
        Me.CB_SaveModbus.TabIndex = 16
        Me.CB_SaveModbus.Text = "Save Modbus Protokoll"
        '
        'Failure_Label
        '
        Me.Failure_Label.BackColor = System.Drawing.SystemColors.Info
        Me.Failure_Label.Location = New System.Drawing.Point(16, 152)
        Me.Failure_Label.Name = "Failure_Label"
        Me.Failure_Label.Size = New System.Drawing.Size(336, 24)
        Me.Failure_Label.TabIndex = 7
        Me.Failure_Label.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Failure_Label.Visible = False
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(152, 104)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(112, 24)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Initialize Slave to Data exchange mode"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'SBasisDiag
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(400, 285)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.ButtonOK)
        Me.Controls.Add(Me.ButtonCancel)
        Me.Name = "SBasisDiag"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Serial I/O"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ListBoxParity As System.Windows.Forms.ListBox
    Friend WithEvents LabelParity As System.Windows.Forms.Label
    Friend WithEvents ListBoxStop As System.Windows.Forms.ListBox
    Friend WithEvents LabelStop As System.Windows.Forms.Label
    Friend WithEvents ListBoxBaud As System.Windows.Forms.ListBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents ButtonOK As System.Windows.Forms.Button
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button
    Friend WithEvents ListBoxDataBits As System.Windows.Forms.ListBox
    Friend WithEvents LabelPortNr As System.Windows.Forms.Label
    Friend WithEvents ListBoxPort As System.Windows.Forms.ListBox
    Friend WithEvents lbCCommAntwort As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents ListBox_Busprotocol As System.Windows.Forms.ListBox
    Friend WithEvents LabelSpeed As System.Windows.Forms.Label
    Friend WithEvents LabelBaud As System.Windows.Forms.Label
    Friend WithEvents LabelBusAdress As System.Windows.Forms.Label
    Friend WithEvents TBBusAdresse As System.Windows.Forms.TextBox
    Friend WithEvents ButtonTest As System.Windows.Forms.Button
    Friend WithEvents Button_initSlave As System.Windows.Forms.Button
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents Button_testPort As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Timer_Displays As System.Windows.Forms.Timer
    Friend WithEvents CB_SaveModbus As System.Windows.Forms.CheckBox
    Friend WithEvents Button_protokoll_aktivieren As System.Windows.Forms.Button
    Friend WithEvents Failure_Label As System.Windows.Forms.Label
#End Region
End Class
