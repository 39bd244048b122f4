' The MS SQL Server jobs against the stand-in server of stubs/MSSQLServer, started here on a free port.
Imports DBLogging

Public Class MSSQLTests
    ' The password holds ; and =, which the connection string must quote.
    Private Const Login As String = "hm", Password As String = "se;cr=et"
    ''' <summary>
    ''' Output is shared by every test in the class and holds what the server writes; the
    ''' Synchronized wrapper makes each write thread-safe.
    ''' </summary>
    Private Shared ReadOnly Output As New IO.StringWriter
    ''' <summary>
    ''' Shared fields start in textual order, so Output exists before the server is built, and Port
    ''' already holds the chosen port when ServerName is formed as host,port.
    ''' </summary>
    Private Shared ReadOnly Server As New TdsServer(0, Login, Password, IO.TextWriter.Synchronized(Output))
    Private Shared ReadOnly ServerName As String = "127.0.0.1," & Server.Port

    Public Sub New()
        Settings.Clear()
        ' Emptying Output here means each test's assertions see only the traffic from that test.
        Output.GetStringBuilder().Clear()
    End Sub

    ''' <summary>
    ''' The first call passes a wrong password and the second passes the real one, so the dialog
    ''' goes through both a failed and a passing connection test.
    ''' </summary>
    Private Shared Sub Fill(ByVal Form As Form, ByVal Pass As String)
        Field(Form, "TextBoxSqlServerName").Text = ServerName
        Field(Form, "TextBoxDBName").Text = "HMDialog"
        Field(Form, "TextBoxSqlLoginAccount").Text = Login
        Field(Form, "TextBoxSqlLoginPassword").Text = Pass
        Press(Form, "ButtonTestConnect")
    End Sub

    <Fact>
    Public Sub TheDialogTestsTheConnectionCreatesTheDatabaseAndSaves()
        Store("MSSQL\ServerName", "stored.example")
        Dim Logging As New Universal
        Dim Shown As String = "", LoginEnabledWhenTrusted As Boolean = True
        Run(Sub() Logging.Configure("MSSQL"),
            OnForm(Of MSSQLForm)(Sub(Form)
                                     Shown = Field(Form, "TextBoxSqlServerName").Text
                                     CType(Field(Form, "CheckBox1"), CheckBox).Checked = True
                                     LoginEnabledWhenTrusted = Field(Form, "TextBoxSqlLoginAccount").Enabled Or Field(Form, "TextBoxSqlLoginPassword").Enabled
                                     ' It is unchecked again so that Fill's login and password are
                                     ' the ones tested.
                                     CType(Field(Form, "CheckBox1"), CheckBox).Checked = False
                                     Fill(Form, "wrong")
                                 End Sub),
            Answer("Connection failed", "OK"),
            OnForm(Of MSSQLForm)(Sub(Form) Fill(Form, Password)),
            Answer("doesn't exist", "Yes"),
            Answer("created succesfully", "OK"),
            OnForm(Of MSSQLForm)(Sub(Form) Form.Close()),
            Answer("save parameters", "Cancel"),
            OnForm(Of MSSQLForm)(Sub(Form) Form.Close()),
            Answer("save parameters", "Yes"))
        Assert.Equal("stored.example", Shown)
        Assert.False(LoginEnabledWhenTrusted)
        ' Answering Yes to the missing database must send CREATE DATABASE for the name typed into
        ' the form.
        Assert.Contains("CREATE DATABASE [HMDialog]", Output.ToString())
        Assert.Equal("MSSQL", Stored("Type"))
        Assert.Equal("True", Stored("Enabled"))
        Assert.Equal(ServerName, Stored("MSSQL\ServerName"))
        Assert.Equal("HMDialog", Stored("MSSQL\Database"))
        ' The password is stored exactly as typed, including its ; and =.
        Assert.Equal(Password, Stored("MSSQL\Password"))
    End Sub

    ''' <summary>
    ''' The database is created directly over SqlClient, with the builder quoting the password, and
    ''' the stored settings then point at it.
    ''' </summary>
    Private Shared Function Configured(ByVal Database As String) As Universal
        Using Connection As New SqlClient.SqlConnection(New SqlClient.SqlConnectionStringBuilder With {.DataSource = ServerName, .UserID = Login, .Password = Password}.ConnectionString)
            Connection.Open()
            Call New SqlClient.SqlCommand("CREATE DATABASE [" & Database & "]", Connection).ExecuteNonQuery()
        End Using
        Store("Type", "MSSQL") : Store("Enabled", "True")
        Store("MSSQL\ServerName", ServerName) : Store("MSSQL\Database", Database) : Store("MSSQL\Login", Login)
        Store("MSSQL\Password", Password) : Store("MSSQL\UseIntegratedSecurity", "False") : Store("MSSQL\StayConnected", "False")
        ' Setup traffic is cleared so the checks see only what Log sends.
        Output.GetStringBuilder().Clear()
        Return New Universal
    End Function

    <Fact>
    Public Sub LogCreatesTheChecksTableWithThePluginsFieldsThenMarksRecovery()
        ' The Disk plug-in adds FreeMB of type Number and Volumes of type Text.
        Plugin("Disk", "Number", "FreeMB", "Text", "Volumes")
        Dim Logging As Universal = Configured("HMLog")
        ' Each extra field is a row of three strings: field name, an empty middle entry, then the
        ' value.
        Logging.Log("host1", "Disk", 1, "low", {{"FreeMB", "", "12"}, {"Volumes", "", "C:"}})
        ' New String(-1, 2) {} has zero rows of three columns, so this call logs no extra fields.
        Logging.Log("host1", "Disk", 2, "full", New String(-1, 2) {})
        Logging.Log("host2", "Disk", 2, "full", New String(-1, 2) {})
        Logging.Log("host1", "Disk", 3, "ok", New String(-1, 2) {})

        Dim Ran As String = Output.ToString()
        ' The first Log finds no Disk table (Msg 208) and creates it.
        Assert.Contains("Msg 208: Invalid object name '[HMLog].[dbo].[Disk]'.", Ran)
        ' Number becomes int and Text stays Text, and the columns come in reverse plug-in order;
        ' Volumes is bound as @Value2 and FreeMB as @Value1.
        Assert.Contains("[RecoveredDate] [datetime] NULL ,[Volumes] [Text] NULL,[FreeMB] [int] NULL) ON [PRIMARY]", Ran)
        Assert.Contains("[CheckDate], [Volumes], [FreeMB]) VALUES(@HostName, @Result, @MessageString,  GETDATE() ,@Value2,@Value1)" & vbLf &
                        "    @HostName = N'host1'" & vbLf & "    @Value2 = N'C:'" & vbLf & "    @Value1 = N'12'", Ran)
        ' Three inserts each report one row; the final result 3 for host1 updates its two earlier
        ' rows, while host2's row stays unchanged.
        Assert.Equal(3, Ran.Split({vbLf}, StringSplitOptions.None).Count(Function(Line) Line.StartsWith("(1 row affected)")))
        Assert.EndsWith("(2 rows affected)", Ran.Trim())
    End Sub

    <Fact>
    Public Sub LogRefusesABadHostOrCheckNameAndSendsNothing()
        Dim Logged As String() = LogRefused(Configured("HMRefused"))
        ' The server records nothing, so none of the refused calls opened a connection.
        Assert.Equal("", Output.ToString())
        ' LogRefused makes four calls: an empty and a 65-character host, then Ping;DROP and a
        ' 26-character check name.
        Assert.Equal(2, Logged.Count(Function(Line) Line.EndsWith("HostName parameter is invalid")))
        Assert.Equal(2, Logged.Count(Function(Line) Line.EndsWith("CheckName parameter is invalid")))
    End Sub
End Class
