Option Strict Off
Option Explicit On

Partial Class MDBFrm
#Region "Windows Form Designer generated code "
	Public Sub New()
		MyBase.New()
        InitializeComponent()
	End Sub
	Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
    Friend WithEvents GroupBox15 As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBox2 As System.Windows.Forms.CheckBox
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents TextBoxMDBFileName As System.Windows.Forms.TextBox
    Friend WithEvents ButtonTestConnect As System.Windows.Forms.Button
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(MDBFrm))
        Me.GroupBox15 = New System.Windows.Forms.GroupBox
        Me.Button1 = New System.Windows.Forms.Button
        Me.CheckBox2 = New System.Windows.Forms.CheckBox
        Me.TextBoxMDBFileName = New System.Windows.Forms.TextBox
        Me.Label18 = New System.Windows.Forms.Label
        Me.ButtonTestConnect = New System.Windows.Forms.Button
        Me.Label20 = New System.Windows.Forms.Label
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.GroupBox15.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox15
        '
        Me.GroupBox15.Controls.Add(Me.Button1)
        Me.GroupBox15.Controls.Add(Me.CheckBox2)
        Me.GroupBox15.Controls.Add(Me.TextBoxMDBFileName)
        Me.GroupBox15.Controls.Add(Me.Label18)
        Me.GroupBox15.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.GroupBox15.Location = New System.Drawing.Point(24, 16)
        Me.GroupBox15.Name = "GroupBox15"
        Me.GroupBox15.Size = New System.Drawing.Size(328, 120)
        Me.GroupBox15.TabIndex = 3
        Me.GroupBox15.TabStop = False
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(256, 40)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(22, 20)
        Me.Button1.TabIndex = 11
        Me.Button1.Text = "..."
        '
        'CheckBox2
        '
        Me.CheckBox2.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.CheckBox2.Location = New System.Drawing.Point(24, 72)
        Me.CheckBox2.Name = "CheckBox2"
        Me.CheckBox2.Size = New System.Drawing.Size(248, 24)
        Me.CheckBox2.TabIndex = 10
        Me.CheckBox2.Text = "Keep connection open (use it with remote DB)"
        '
        'TextBoxMDBFileName
        '
        Me.TextBoxMDBFileName.Location = New System.Drawing.Point(24, 40)
        Me.TextBoxMDBFileName.Name = "TextBoxMDBFileName"
        Me.TextBoxMDBFileName.Size = New System.Drawing.Size(224, 20)
        Me.TextBoxMDBFileName.TabIndex = 3
        Me.TextBoxMDBFileName.Text = ""
        '
        'Label18
        '
        Me.Label18.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label18.Location = New System.Drawing.Point(24, 23)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(93, 12)
        Me.Label18.TabIndex = 2
        Me.Label18.Text = "File Name:"
        '
        'ButtonTestConnect
        '
        Me.ButtonTestConnect.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.ButtonTestConnect.Location = New System.Drawing.Point(144, 216)
        Me.ButtonTestConnect.Name = "ButtonTestConnect"
        Me.ButtonTestConnect.Size = New System.Drawing.Size(113, 24)
        Me.ButtonTestConnect.TabIndex = 11
        Me.ButtonTestConnect.Text = "Test Connection"
        '
        'Label20
        '
        Me.Label20.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label20.Location = New System.Drawing.Point(32, 152)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(304, 48)
        Me.Label20.TabIndex = 12
        Me.Label20.Text = "Test Connection button will check for the existance of DB and will check all the" & _
            " structure inside it.  If your DB is already existing, the Test Connection button" & _
            " will check its structure."
        '
        'SaveFileDialog1
        '
        Me.SaveFileDialog1.DefaultExt = "*.mdb"
        Me.SaveFileDialog1.FileName = "HealthMonitor_DB.mdb"
        Me.SaveFileDialog1.Filter = "File mdb|*.mdb|All files|*.*"
        Me.SaveFileDialog1.Title = "Select file for DB Logging"
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(368, 22)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(280, 152)
        Me.PictureBox1.TabIndex = 13
        Me.PictureBox1.TabStop = False
        '
        'MDBFrm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(664, 262)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.ButtonTestConnect)
        Me.Controls.Add(Me.Label20)
        Me.Controls.Add(Me.GroupBox15)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "MDBFrm"
        Me.Text = "MS Access Configuration"
        Me.GroupBox15.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
#End Region
End Class
