' Moves MySQL connection settings between the Priv_ fields and the form's controls. On load,
' MySQLReadValues fills the fields and SetValues copies them into the controls. RetrieveValues
' copies the controls back, rejecting an empty server name and defaulting an empty database name.
' Closing and the test button both call RetrieveValues first, so the fields hold the edited values
' before MySQLWriteValues or MySQLTestConnection runs.
Partial Public Class MySQLForm

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private Sub MySQLForm_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        'sauvegarde des valeurs
        If RetrieveValues() Then
            ' The prompt only appears when RetrieveValues succeeds, so an empty server name skips
            ' saving altogether.
            Select Case MsgBox("Do you want to save parameters ?", MsgBoxStyle.YesNoCancel, "HealthMonitor")
                ' Setting e.Cancel keeps the form open; No closes it without writing.
                Case MsgBoxResult.Cancel : e.Cancel = True : Exit Sub
                Case MsgBoxResult.No : Exit Select
                Case MsgBoxResult.Yes
                    ' Setting these just before writing means a Yes always stores the settings as
                    ' an enabled MySQL entry.
                    Priv_Type = "MySQL"
                    Priv_Enabled = True
                    MySQLWriteValues()
            End Select
        End If
    End Sub
    Private Sub MySQLForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'lecture des valeurs
        Try
            ' Reading must come before SetValues, or the controls would show the fields' earlier
            ' contents.
            MySQLReadValues()
            SetValues()
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    Private Function RetrieveValues() As Boolean
        Try
            Priv_MySQLServerName = TextBoxMySqlServerName.Text
            If Priv_MySQLServerName = "" Then
                MsgBox("MySQL Server Name is empty...")
                Return False
            End If
            Priv_MySQLDatabase = TextBoxDBName.Text
            If Priv_MySQLDatabase = "" Then
                MsgBox("Database Name is empty, it will be set to HealthMonitor")
                ' The default is also written back to the text box, so the form shows the value
                ' that will be saved.
                Priv_MySQLDatabase = "HealthMonitor"
                TextBoxDBName.Text = "HealthMonitor"
            End If
            Priv_MySQLLogin = TextBoxSqlLoginAccount.Text
            Priv_MySQLPassword = TextBoxSqlLoginPassword.Text
            Priv_MySQLStayConnected = CheckBox2.Checked
            Return True
        Catch ex As Exception
            ' An exception counts as failed validation, so callers neither save nor test.
            Return False
        End Try
    End Function

    Private Sub SetValues()
        Try
            TextBoxMySqlServerName.Text = Priv_MySQLServerName
            TextBoxDBName.Text = Priv_MySQLDatabase
            TextBoxSqlLoginAccount.Text = Priv_MySQLLogin
            TextBoxSqlLoginPassword.Text = Priv_MySQLPassword
            CheckBox2.Checked = Priv_MySQLStayConnected
        Catch ex As Exception
            ' Errors here are only logged to a file, while the load handler shows them in a
            ' message box.
            TextFileLogging(ex.ToString)
        End Try
    End Sub

    Private Sub ButtonTestConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonTestConnect.Click
        If RetrieveValues() Then
            Dim S As String
            S = MySQLTestConnection()
            ' Every result other than these two strings, such as an error text, is shown to the
            ' user.
            If Not (S = "DB Missing" Or S = "DB Created") Then
                MsgBox(S, MsgBoxStyle.Information, "HealthMonitor")
            End If
        End If
    End Sub


End Class
