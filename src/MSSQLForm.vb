' Edits SQL Server connection settings kept in the Priv_ values. Loading reads the stored settings
' with MSSQLReadValues and copies them into the controls. Closing or testing copies the controls
' back through RetrieveValues, which also validates them. On close, the save prompt appears only
' when validation passes.
Imports System.Data.SqlClient
Partial Public Class MSSQLForm

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private Sub MSSQLForm_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Dim aux As Boolean
        ' If validation fails, its message has already been shown, and the form closes without
        ' prompting or saving.
        aux = RetrieveValues()
        If aux = True Then
            Select Case MsgBox("Do you want to save parameters ?", MsgBoxStyle.YesNoCancel, "HealthMonitor")
                Case MsgBoxResult.Cancel
                    e.Cancel = True
                    Exit Sub
                Case MsgBoxResult.Yes
                    ' Type and enabled flag are set before MSSQLWriteValues so they are written
                    ' too; answering No closes without writing.
                    Priv_Type = "MSSQL"
                    Priv_Enabled = True
                    Call MSSQLWriteValues()
            End Select
        End If
    End Sub

    Private Sub MSSQLForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Call MSSQLReadValues()
            Call SetValues()
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    Private Function RetrieveValues() As Boolean
        Try
            Priv_MSSQLServerName = TextBoxSqlServerName.Text
            ' Values are assigned as they are read, so a later failure leaves earlier Priv_ values
            ' already updated.
            If Priv_MSSQLServerName = "" Then
                MsgBox("SQL Server Name is empty...")
                Return False
            End If
            Priv_MSSQLDatabase = TextBoxDBName.Text
            If Priv_MSSQLDatabase = "" Then
                MsgBox("Database Name is empty, it will be set to " & "HealthMonitor")
                Priv_MSSQLDatabase = "HealthMonitor"
                TextBoxDBName.Text = "HealthMonitor"
            End If
            Priv_MSSQLLogin = TextBoxSqlLoginAccount.Text
            Priv_MSSQLPassword = TextBoxSqlLoginPassword.Text
            Priv_MSSQLUseIntegratedSecurity = CheckBox1.Checked
            ' A login is required only without integrated security; an empty password always
            ' passes.
            If Priv_MSSQLUseIntegratedSecurity = False And Priv_MSSQLLogin = "" Then
                MsgBox("SQL Login is empty...")
                Return False
            End If
            Priv_MSSQLStayConnected = CheckBox2.Checked
            Return True
        Catch ex As Exception
            ' Any exception counts as invalid input, with no message shown.
            Return False
        End Try
    End Function

    Private Sub SetValues()
        Try
            TextBoxSqlServerName.Text = Priv_MSSQLServerName
            TextBoxDBName.Text = Priv_MSSQLDatabase
            TextBoxSqlLoginAccount.Text = Priv_MSSQLLogin
            TextBoxSqlLoginPassword.Text = Priv_MSSQLPassword
            CheckBox1.Checked = Priv_MSSQLUseIntegratedSecurity
            CheckBox2.Checked = Priv_MSSQLStayConnected
        Catch ex As Exception
            TextFileLogging(ex.ToString)
        End Try
    End Sub

    Private Sub CheckBox1_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
        ' Login and password apply only to SQL authentication, so they are disabled while
        ' integrated security is checked.
        TextBoxSqlLoginAccount.Enabled = Not (CheckBox1.Checked)
        TextBoxSqlLoginPassword.Enabled = Not (CheckBox1.Checked)
    End Sub

    Private Sub ButtonTestConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonTestConnect.Click
        Dim aux As String
        If RetrieveValues() Then
            aux = MSSQLTestConnection()
            ' The "DB Missing" and "DB Created" results are not shown here; any other result
            ' string is displayed.
            If aux <> "DB Missing" And aux <> "DB Created" Then
                MsgBox(aux, MsgBoxStyle.Information, "HealthMonitor")
            End If
        End If
    End Sub
End Class
