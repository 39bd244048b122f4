Partial Public Class MySQLForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents TextBoxSqlLoginAccount As System.Windows.Forms.TextBox
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents TextBoxSqlLoginPassword As System.Windows.Forms.TextBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents GroupBox15 As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBox2 As System.Windows.Forms.CheckBox
    Friend WithEvents TextBoxDBName As System.Windows.Forms.TextBox
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents TextBoxMySqlServerName As System.Windows.Forms.TextBox
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents ButtonTestConnect As System.Windows.Forms.Button
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(MySQLForm))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.TextBoxSqlLoginAccount = New System.Windows.Forms.TextBox
        Me.Label17 = New System.Windows.Forms.Label
        Me.TextBoxSqlLoginPassword = New System.Windows.Forms.TextBox
        Me.Label16 = New System.Windows.Forms.Label
        Me.GroupBox15 = New System.Windows.Forms.GroupBox
        Me.CheckBox2 = New System.Windows.Forms.CheckBox
        Me.TextBoxDBName = New System.Windows.Forms.TextBox
        Me.Label19 = New System.Windows.Forms.Label
        Me.TextBoxMySqlServerName = New System.Windows.Forms.TextBox
        Me.Label18 = New System.Windows.Forms.Label
        Me.ButtonTestConnect = New System.Windows.Forms.Button
        Me.Label20 = New System.Windows.Forms.Label
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox15.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.TextBoxSqlLoginAccount)
        Me.GroupBox1.Controls.Add(Me.Label17)
        Me.GroupBox1.Controls.Add(Me.TextBoxSqlLoginPassword)
        Me.GroupBox1.Controls.Add(Me.Label16)
        Me.GroupBox1.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.GroupBox1.Location = New System.Drawing.Point(24, 152)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(296, 96)
        Me.GroupBox1.TabIndex = 14
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Authentication"
        '
        'TextBoxSqlLoginAccount
        '
        Me.TextBoxSqlLoginAccount.Location = New System.Drawing.Point(120, 28)
        Me.TextBoxSqlLoginAccount.Name = "TextBoxSqlLoginAccount"
        Me.TextBoxSqlLoginAccount.Size = New System.Drawing.Size(144, 20)
        Me.TextBoxSqlLoginAccount.TabIndex = 5
        Me.TextBoxSqlLoginAccount.Text = ""
        '
        'Label17
        '
        Me.Label17.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label17.Location = New System.Drawing.Point(24, 32)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(93, 16)
        Me.Label17.TabIndex = 4
        Me.Label17.Text = "Login Account:"
        '
        'TextBoxSqlLoginPassword
        '
        Me.TextBoxSqlLoginPassword.Location = New System.Drawing.Point(120, 60)
        Me.TextBoxSqlLoginPassword.Name = "TextBoxSqlLoginPassword"
        Me.TextBoxSqlLoginPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.TextBoxSqlLoginPassword.Size = New System.Drawing.Size(144, 20)
        Me.TextBoxSqlLoginPassword.TabIndex = 7
        Me.TextBoxSqlLoginPassword.Text = ""
        '
        'Label16
        '
        Me.Label16.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label16.Location = New System.Drawing.Point(24, 64)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(93, 16)
        Me.Label16.TabIndex = 6
        Me.Label16.Text = "Login Password:"
        '
        'GroupBox15
        '
        Me.GroupBox15.Controls.Add(Me.CheckBox2)
        Me.GroupBox15.Controls.Add(Me.TextBoxDBName)
        Me.GroupBox15.Controls.Add(Me.Label19)
        Me.GroupBox15.Controls.Add(Me.TextBoxMySqlServerName)
        Me.GroupBox15.Controls.Add(Me.Label18)
        Me.GroupBox15.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.GroupBox15.Location = New System.Drawing.Point(24, 16)
        Me.GroupBox15.Name = "GroupBox15"
        Me.GroupBox15.Size = New System.Drawing.Size(296, 121)
        Me.GroupBox15.TabIndex = 13
        Me.GroupBox15.TabStop = False
        Me.GroupBox15.Text = "Server"
        '
        'CheckBox2
        '
        Me.CheckBox2.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.CheckBox2.Location = New System.Drawing.Point(24, 88)
        Me.CheckBox2.Name = "CheckBox2"
        Me.CheckBox2.Size = New System.Drawing.Size(240, 24)
        Me.CheckBox2.TabIndex = 10
        Me.CheckBox2.Text = "Keep connection open (use it with remote DB)"
        '
        'TextBoxDBName
        '
        Me.TextBoxDBName.Location = New System.Drawing.Point(120, 53)
        Me.TextBoxDBName.Name = "TextBoxDBName"
        Me.TextBoxDBName.Size = New System.Drawing.Size(144, 20)
        Me.TextBoxDBName.TabIndex = 9
        Me.TextBoxDBName.Text = "HealthMonitor"
        '
        'Label19
        '
        Me.Label19.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label19.Location = New System.Drawing.Point(24, 56)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(93, 12)
        Me.Label19.TabIndex = 8
        Me.Label19.Text = "Database Name:"
        '
        'TextBoxMySqlServerName
        '
        Me.TextBoxMySqlServerName.Location = New System.Drawing.Point(120, 21)
        Me.TextBoxMySqlServerName.Name = "TextBoxMySqlServerName"
        Me.TextBoxMySqlServerName.Size = New System.Drawing.Size(144, 20)
        Me.TextBoxMySqlServerName.TabIndex = 3
        Me.TextBoxMySqlServerName.Text = ""
        '
        'Label18
        '
        Me.Label18.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label18.Location = New System.Drawing.Point(24, 23)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(93, 12)
        Me.Label18.TabIndex = 2
        Me.Label18.Text = "Server Name:"
        '
        'ButtonTestConnect
        '
        Me.ButtonTestConnect.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.ButtonTestConnect.Location = New System.Drawing.Point(192, 272)
        Me.ButtonTestConnect.Name = "ButtonTestConnect"
        Me.ButtonTestConnect.Size = New System.Drawing.Size(113, 24)
        Me.ButtonTestConnect.TabIndex = 11
        Me.ButtonTestConnect.Text = "Test Connection"
        '
        'Label20
        '
        Me.Label20.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label20.Location = New System.Drawing.Point(360, 192)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(216, 88)
        Me.Label20.TabIndex = 15
        Me.Label20.Text = "Test Connection button will check for the existance of DB and will check all the s" & _
        "tructure inside it.  If your DB is already existing, the Test Connection button " & _
        "will check its structure."
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(360, 24)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(200, 152)
        Me.PictureBox1.TabIndex = 16
        Me.PictureBox1.TabStop = False
        '
        'MySQLForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(600, 318)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.GroupBox15)
        Me.Controls.Add(Me.ButtonTestConnect)
        Me.Controls.Add(Me.Label20)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "MySQLForm"
        Me.Text = "MySQL Configuration"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox15.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
