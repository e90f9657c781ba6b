Partial Class VariForm
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents Label13 As System.Windows.Forms.Label

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.V1 = New System.Windows.Forms.TextBox
        Me.ButtonOk = New System.Windows.Forms.Button
        Me.ButtonCancel = New System.Windows.Forms.Button
        Me.V2 = New System.Windows.Forms.TextBox
        Me.V4 = New System.Windows.Forms.TextBox
        Me.V3 = New System.Windows.Forms.TextBox
        Me.V7 = New System.Windows.Forms.TextBox
        Me.V6 = New System.Windows.Forms.TextBox
        Me.V5 = New System.Windows.Forms.TextBox
        Me.V8 = New System.Windows.Forms.TextBox
        Me.CB_V1_type = New System.Windows.Forms.ComboBox
        Me.CB_V2_type = New System.Windows.Forms.ComboBox
        Me.CB_V3_type = New System.Windows.Forms.ComboBox
        Me.CB_V4_type = New System.Windows.Forms.ComboBox
        Me.CB_V5_type = New System.Windows.Forms.ComboBox
        Me.CB_V6_type = New System.Windows.Forms.ComboBox
        Me.CB_V7_type = New System.Windows.Forms.ComboBox
        Me.CB_V8_type = New System.Windows.Forms.ComboBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label10 = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.VLen1 = New System.Windows.Forms.TextBox
        Me.VLen2 = New System.Windows.Forms.TextBox
        Me.VLen3 = New System.Windows.Forms.TextBox
        Me.VLen4 = New System.Windows.Forms.TextBox
        Me.VLen5 = New System.Windows.Forms.TextBox
        Me.VLen6 = New System.Windows.Forms.TextBox
        Me.VLen7 = New System.Windows.Forms.TextBox
        Me.VLen8 = New System.Windows.Forms.TextBox
        Me.Label12 = New System.Windows.Forms.Label
        Me.M1 = New System.Windows.Forms.Label
        Me.M2 = New System.Windows.Forms.Label
        Me.M3 = New System.Windows.Forms.Label
        Me.M4 = New System.Windows.Forms.Label
        Me.M5 = New System.Windows.Forms.Label
        Me.M6 = New System.Windows.Forms.Label
        Me.M7 = New System.Windows.Forms.Label
        Me.M8 = New System.Windows.Forms.Label
        Me.Label13 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'V1
        '
        Me.V1.Location = New System.Drawing.Point(56, 48)
        Me.V1.MaxLength = 32
        Me.V1.Name = "V1"
        Me.V1.Size = New System.Drawing.Size(112, 20)
        Me.V1.TabIndex = 0
        '
        'ButtonOk
        '
        Me.ButtonOk.Location = New System.Drawing.Point(144, 294)
        Me.ButtonOk.Name = "ButtonOk"
        Me.ButtonOk.Size = New System.Drawing.Size(56, 24)
        Me.ButtonOk.TabIndex = 1
        Me.ButtonOk.Text = "Ok"
        '
        'ButtonCancel
        '
        Me.ButtonCancel.Location = New System.Drawing.Point(216, 294)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.Size = New System.Drawing.Size(56, 24)
        Me.ButtonCancel.TabIndex = 1
        Me.ButtonCancel.Text = "Cancel"
        '
        'V2
        '
        Me.V2.Location = New System.Drawing.Point(56, 72)
        Me.V2.MaxLength = 32
        Me.V2.Name = "V2"
        Me.V2.Size = New System.Drawing.Size(112, 20)
        Me.V2.TabIndex = 0
        '
        'V4
        '
        Me.V4.Location = New System.Drawing.Point(56, 120)
        Me.V4.MaxLength = 32
        Me.V4.Name = "V4"
        Me.V4.Size = New System.Drawing.Size(112, 20)
        Me.V4.TabIndex = 0
        '
        'V3
        '
        Me.V3.Location = New System.Drawing.Point(56, 96)
        Me.V3.MaxLength = 32
        Me.V3.Name = "V3"
        Me.V3.Size = New System.Drawing.Size(112, 20)
        Me.V3.TabIndex = 0
        '
        'V7
        '
        Me.V7.Location = New System.Drawing.Point(56, 192)
        Me.V7.MaxLength = 32
        Me.V7.Name = "V7"
        Me.V7.Size = New System.Drawing.Size(112, 20)
        Me.V7.TabIndex = 0
        '
        'V6
        '
        Me.V6.Location = New System.Drawing.Point(56, 168)
        Me.V6.MaxLength = 32
        Me.V6.Name = "V6"
        Me.V6.Size = New System.Drawing.Size(112, 20)
        Me.V6.TabIndex = 0
        '
        'V5
        '
        Me.V5.Location = New System.Drawing.Point(56, 144)
        Me.V5.MaxLength = 32
        Me.V5.Name = "V5"
        Me.V5.Size = New System.Drawing.Size(112, 20)
        Me.V5.TabIndex = 0
        '
        'V8
        '
        Me.V8.Location = New System.Drawing.Point(56, 216)
        Me.V8.MaxLength = 32
        Me.V8.Name = "V8"
        Me.V8.Size = New System.Drawing.Size(112, 20)
        Me.V8.TabIndex = 0
        '
        'CB_V1_type
        '
        Me.CB_V1_type.Items.AddRange(New Object() {"Visible-String", "Boolean", "Integer8", "Integer16", "Integer32", "Unsigned8", "Unsigned16", "Unsigned32", "Floating-Point", "Time-of-Day", "Bit-string"})
        Me.CB_V1_type.Location = New System.Drawing.Point(184, 48)
        Me.CB_V1_type.Name = "CB_V1_type"
        Me.CB_V1_type.Size = New System.Drawing.Size(88, 21)
        Me.CB_V1_type.TabIndex = 2
        Me.CB_V1_type.Text = "Type"
        '
        'CB_V2_type
        '
        Me.CB_V2_type.Items.AddRange(New Object() {"Visible-String", "Boolean", "Integer8", "Integer16", "Integer32", "Unsigned8", "Unsigned16", "Unsigned32", "Floating-Point", "Time-of-Day", "Bit-string"})
        Me.CB_V2_type.Location = New System.Drawing.Point(184, 72)
        Me.CB_V2_type.Name = "CB_V2_type"
        Me.CB_V2_type.Size = New System.Drawing.Size(88, 21)
        Me.CB_V2_type.TabIndex = 2
        Me.CB_V2_type.Text = "Type"
        '
        'CB_V3_type
        '
        Me.CB_V3_type.Items.AddRange(New Object() {"Visible-String", "Boolean", "Integer8", "Integer16", "Integer32", "Unsigned8", "Unsigned16", "Unsigned32", "Floating-Point", "Time-of-Day", "Bit-string"})
        Me.CB_V3_type.Location = New System.Drawing.Point(184, 96)
        Me.CB_V3_type.Name = "CB_V3_type"
        Me.CB_V3_type.Size = New System.Drawing.Size(88, 21)
        Me.CB_V3_type.TabIndex = 2
        Me.CB_V3_type.Text = "Type"
        '
        'CB_V4_type
        '
        Me.CB_V4_type.Items.AddRange(New Object() {"Visible-String", "Boolean", "Integer8", "Integer16", "Integer32", "Unsigned8", "Unsigned16", "Unsigned32", "Floating-Point", "Time-of-Day", "Bit-string"})
        Me.CB_V4_type.Location = New System.Drawing.Point(184, 120)
        Me.CB_V4_type.Name = "CB_V4_type"
        Me.CB_V4_type.Size = New System.Drawing.Size(88, 21)
        Me.CB_V4_type.TabIndex = 2
        Me.CB_V4_type.Text = "Type"
        '
        'CB_V5_type
        '
        Me.CB_V5_type.Items.AddRange(New Object() {"Visible-String", "Boolean", "Integer8", "Integer16", "Integer32", "Unsigned8", "Unsigned16", "Unsigned32", "Floating-Point", "Time-of-Day", "Bit-string"})
        Me.CB_V5_type.Location = New System.Drawing.Point(184, 144)
        Me.CB_V5_type.Name = "CB_V5_type"
        Me.CB_V5_type.Size = New System.Drawing.Size(88, 21)
        Me.CB_V5_type.TabIndex = 2
        Me.CB_V5_type.Text = "Type"
        '
        'CB_V6_type
        '
        Me.CB_V6_type.Items.AddRange(New Object() {"Visible-String", "Boolean", "Integer8", "Integer16", "Integer32", "Unsigned8", "Unsigned16", "Unsigned32", "Floating-Point", "Time-of-Day", "Bit-string"})
        Me.CB_V6_type.Location = New System.Drawing.Point(184, 168)
        Me.CB_V6_type.Name = "CB_V6_type"
        Me.CB_V6_type.Size = New System.Drawing.Size(88, 21)
        Me.CB_V6_type.TabIndex = 2
        Me.CB_V6_type.Text = "Type"
        '
        'CB_V7_type
        '
        Me.CB_V7_type.Items.AddRange(New Object() {"Visible-String", "Boolean", "Integer8", "Integer16", "Integer32", "Unsigned8", "Unsigned16", "Unsigned32", "Floating-Point", "Time-of-Day", "Bit-string"})
        Me.CB_V7_type.Location = New System.Drawing.Point(184, 192)
        Me.CB_V7_type.Name = "CB_V7_type"
        Me.CB_V7_type.Size = New System.Drawing.Size(88, 21)
        Me.CB_V7_type.TabIndex = 2
        Me.CB_V7_type.Text = "Type"
        '
        'CB_V8_type
        '
        Me.CB_V8_type.Items.AddRange(New Object() {"Visible-String", "Boolean", "Integer8", "Integer16", "Integer32", "Unsigned8", "Unsigned16", "Unsigned32", "Floating-Point", "Time-of-Day", "Bit-string"})
        Me.CB_V8_type.Location = New System.Drawing.Point(184, 216)
        Me.CB_V8_type.Name = "CB_V8_type"
        Me.CB_V8_type.Size = New System.Drawing.Size(88, 21)
        Me.CB_V8_type.TabIndex = 2
        Me.CB_V8_type.Text = "Type"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(32, 48)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(16, 16)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "1"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(32, 72)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(16, 16)
        Me.Label3.TabIndex = 3
        Me.Label3.Text = "2"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(32, 96)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(16, 16)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "3"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(32, 120)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(16, 16)
        Me.Label5.TabIndex = 3
        Me.Label5.Text = "4"
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(32, 144)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(16, 16)
        Me.Label6.TabIndex = 3
        Me.Label6.Text = "5"
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(32, 168)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(16, 16)
        Me.Label7.TabIndex = 3
        Me.Label7.Text = "6"
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(32, 192)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(16, 16)
        Me.Label8.TabIndex = 3
        Me.Label8.Text = "7"
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(32, 216)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(16, 16)
        Me.Label9.TabIndex = 3
        Me.Label9.Text = "8"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(30, 24)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(138, 16)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Variable"
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(184, 24)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(80, 16)
        Me.Label10.TabIndex = 4
        Me.Label10.Text = "Variable Type"
        '
        'Label11
        '
        Me.Label11.Location = New System.Drawing.Point(288, 24)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(64, 16)
        Me.Label11.TabIndex = 4
        Me.Label11.Text = "Var. Length"
        '
        'VLen1
        '
        Me.VLen1.Location = New System.Drawing.Point(296, 48)
        Me.VLen1.MaxLength = 2
        Me.VLen1.Name = "VLen1"
        Me.VLen1.Size = New System.Drawing.Size(24, 20)
        Me.VLen1.TabIndex = 0
        Me.VLen1.Text = "4"
        '
        'VLen2
        '
        Me.VLen2.Location = New System.Drawing.Point(296, 72)
        Me.VLen2.MaxLength = 2
        Me.VLen2.Name = "VLen2"
        Me.VLen2.Size = New System.Drawing.Size(24, 20)
        Me.VLen2.TabIndex = 0
        Me.VLen2.Text = "4"
        '
        'VLen3
        '
        Me.VLen3.Location = New System.Drawing.Point(296, 96)
        Me.VLen3.MaxLength = 2
        Me.VLen3.Name = "VLen3"
        Me.VLen3.Size = New System.Drawing.Size(24, 20)
        Me.VLen3.TabIndex = 0
        Me.VLen3.Text = "4"
        '
        'VLen4
        '
        Me.VLen4.Location = New System.Drawing.Point(296, 120)
        Me.VLen4.MaxLength = 2
        Me.VLen4.Name = "VLen4"
        Me.VLen4.Size = New System.Drawing.Size(24, 20)
        Me.VLen4.TabIndex = 0
        Me.VLen4.Text = "4"
        '
        'VLen5
        '
        Me.VLen5.Location = New System.Drawing.Point(296, 144)
        Me.VLen5.MaxLength = 2
        Me.VLen5.Name = "VLen5"
        Me.VLen5.Size = New System.Drawing.Size(24, 20)
        Me.VLen5.TabIndex = 0
        Me.VLen5.Text = "4"
        '
        'VLen6
        '
        Me.VLen6.Location = New System.Drawing.Point(296, 168)
        Me.VLen6.MaxLength = 2
        Me.VLen6.Name = "VLen6"
        Me.VLen6.Size = New System.Drawing.Size(24, 20)
        Me.VLen6.TabIndex = 0
        Me.VLen6.Text = "4"
        '
        'VLen7
        '
        Me.VLen7.Location = New System.Drawing.Point(296, 192)
        Me.VLen7.MaxLength = 2
        Me.VLen7.Name = "VLen7"
        Me.VLen7.Size = New System.Drawing.Size(24, 20)
        Me.VLen7.TabIndex = 0
        Me.VLen7.Text = "4"
        '
        'VLen8
        '
        Me.VLen8.Location = New System.Drawing.Point(296, 216)
        Me.VLen8.MaxLength = 2
        Me.VLen8.Name = "VLen8"
        Me.VLen8.Size = New System.Drawing.Size(24, 20)
        Me.VLen8.TabIndex = 0
        Me.VLen8.Text = "4"
        '
        'Label12
        '
        Me.Label12.Location = New System.Drawing.Point(352, 24)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(88, 16)
        Me.Label12.TabIndex = 4
        Me.Label12.Text = "Max Length"
        '
        'M1
        '
        Me.M1.Location = New System.Drawing.Point(352, 48)
        Me.M1.Name = "M1"
        Me.M1.Size = New System.Drawing.Size(56, 16)
        Me.M1.TabIndex = 4
        Me.M1.Text = "Max"
        '
        'M2
        '
        Me.M2.Location = New System.Drawing.Point(352, 72)
        Me.M2.Name = "M2"
        Me.M2.Size = New System.Drawing.Size(56, 16)
        Me.M2.TabIndex = 4
        Me.M2.Text = "Max"
        '
        'M3
        '
        Me.M3.Location = New System.Drawing.Point(352, 96)
        Me.M3.Name = "M3"
        Me.M3.Size = New System.Drawing.Size(56, 16)
        Me.M3.TabIndex = 4
        Me.M3.Text = "Max"
        '
        'M4
        '
        Me.M4.Location = New System.Drawing.Point(352, 120)
        Me.M4.Name = "M4"
        Me.M4.Size = New System.Drawing.Size(56, 16)
        Me.M4.TabIndex = 4
        Me.M4.Text = "Max"
        '
        'M5
        '
        Me.M5.Location = New System.Drawing.Point(352, 144)
        Me.M5.Name = "M5"
        Me.M5.Size = New System.Drawing.Size(56, 16)
        Me.M5.TabIndex = 4
        Me.M5.Text = "Max "
        '
        'M6
        '
        Me.M6.Location = New System.Drawing.Point(352, 168)
        Me.M6.Name = "M6"
        Me.M6.Size = New System.Drawing.Size(56, 16)
        Me.M6.TabIndex = 4
        Me.M6.Text = "Max "
        '
        'M7
        '
        Me.M7.Location = New System.Drawing.Point(352, 192)
        Me.M7.Name = "M7"
        Me.M7.Size = New System.Drawing.Size(56, 16)
        Me.M7.TabIndex = 4
        Me.M7.Text = "Max "
        '
        'M8
        '
        Me.M8.Location = New System.Drawing.Point(352, 216)
        Me.M8.Name = "M8"
        Me.M8.Size = New System.Drawing.Size(56, 16)
        Me.M8.TabIndex = 4
        Me.M8.Text = "Max "
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(53, 257)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(258, 13)
        Me.Label13.TabIndex = 5
        Me.Label13.Text = "Variables will be trunced to Var.Length automatically !"
        '
        'VariForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(424, 352)
        Me.Controls.Add(Me.Label13)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.CB_V1_type)
        Me.Controls.Add(Me.ButtonOk)
        Me.Controls.Add(Me.V1)
        Me.Controls.Add(Me.V2)
        Me.Controls.Add(Me.V4)
        Me.Controls.Add(Me.V3)
        Me.Controls.Add(Me.V7)
        Me.Controls.Add(Me.V6)
        Me.Controls.Add(Me.V5)
        Me.Controls.Add(Me.V8)
        Me.Controls.Add(Me.ButtonCancel)
        Me.Controls.Add(Me.CB_V2_type)
        Me.Controls.Add(Me.CB_V3_type)
        Me.Controls.Add(Me.CB_V4_type)
        Me.Controls.Add(Me.CB_V5_type)
        Me.Controls.Add(Me.CB_V6_type)
        Me.Controls.Add(Me.CB_V7_type)
        Me.Controls.Add(Me.CB_V8_type)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.VLen1)
        Me.Controls.Add(Me.VLen2)
        Me.Controls.Add(Me.VLen3)
        Me.Controls.Add(Me.VLen4)
        Me.Controls.Add(Me.VLen5)
        Me.Controls.Add(Me.VLen6)
        Me.Controls.Add(Me.VLen7)
        Me.Controls.Add(Me.VLen8)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.M1)
        Me.Controls.Add(Me.M2)
        Me.Controls.Add(Me.M3)
        Me.Controls.Add(Me.M4)
        Me.Controls.Add(Me.M5)
        Me.Controls.Add(Me.M6)
        Me.Controls.Add(Me.M7)
        Me.Controls.Add(Me.M8)
        Me.MaximumSize = New System.Drawing.Size(584, 388)
        Me.MinimumSize = New System.Drawing.Size(384, 344)
        Me.Name = "VariForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Edit Variable"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ButtonOk As System.Windows.Forms.Button
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button
    Public WithEvents V1 As System.Windows.Forms.TextBox
    Public WithEvents V2 As System.Windows.Forms.TextBox
    Public WithEvents V4 As System.Windows.Forms.TextBox
    Public WithEvents V3 As System.Windows.Forms.TextBox
    Public WithEvents V7 As System.Windows.Forms.TextBox
    Public WithEvents V6 As System.Windows.Forms.TextBox
    Public WithEvents V5 As System.Windows.Forms.TextBox
    Public WithEvents V8 As System.Windows.Forms.TextBox
    Friend WithEvents CB_V1_type As System.Windows.Forms.ComboBox
    Friend WithEvents CB_V2_type As System.Windows.Forms.ComboBox
    Friend WithEvents CB_V3_type As System.Windows.Forms.ComboBox
    Friend WithEvents CB_V4_type As System.Windows.Forms.ComboBox
    Friend WithEvents CB_V5_type As System.Windows.Forms.ComboBox
    Friend WithEvents CB_V6_type As System.Windows.Forms.ComboBox
    Friend WithEvents CB_V7_type As System.Windows.Forms.ComboBox
    Friend WithEvents CB_V8_type As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Public WithEvents VLen1 As System.Windows.Forms.TextBox
    Public WithEvents VLen3 As System.Windows.Forms.TextBox
    Public WithEvents VLen2 As System.Windows.Forms.TextBox
    Public WithEvents VLen4 As System.Windows.Forms.TextBox
    Public WithEvents VLen5 As System.Windows.Forms.TextBox
    Public WithEvents VLen6 As System.Windows.Forms.TextBox
    Public WithEvents VLen7 As System.Windows.Forms.TextBox
    Public WithEvents VLen8 As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents M1 As System.Windows.Forms.Label
    Friend WithEvents M2 As System.Windows.Forms.Label
    Friend WithEvents M3 As System.Windows.Forms.Label
    Friend WithEvents M4 As System.Windows.Forms.Label
    Friend WithEvents M5 As System.Windows.Forms.Label
    Friend WithEvents M6 As System.Windows.Forms.Label
    Friend WithEvents M7 As System.Windows.Forms.Label
    Friend WithEvents M8 As System.Windows.Forms.Label

End Class
