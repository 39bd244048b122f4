' The MySQL jobs against the MariaDB server that .ci/run starts, with the login it makes; its password
' holds ; and =, which the connection string must quote.
Imports DBLogging
Imports MySql.Data.MySqlClient

Public Class MySQLTests
    Private Const Server As String = "127.0.0.1", Login As String = "dblogging", Password As String = "db;log=ging"

    Public Sub New()
        Settings.Clear()
        ' Dropping HMTest gives each test a server without it; otherwise the dialog's create step
        ' and the plain CREATE DATABASE in Configured would meet an existing database.
        Query("DROP DATABASE IF EXISTS HMTest")
    End Sub

    ''' <summary>
    ''' The connection names no database, so a query must qualify its tables; ExecuteScalar gives
    ''' the first column of the first row, or Nothing when there are no rows.
    ''' </summary>
    Private Shared Function Query(ByVal Sql As String) As Object
        Using Connection As New MySqlConnection(New MySqlConnectionStringBuilder With {.Server = Server, .UserID = Login, .Password = Password}.ConnectionString)
            Connection.Open()
            Return New MySqlCommand(Sql, Connection).ExecuteScalar()
        End Using
    End Function

    Private Shared Sub Fill(ByVal Form As Form, ByVal Pass As String)
        Field(Form, "TextBoxMySqlServerName").Text = Server
        Field(Form, "TextBoxDBName").Text = "HMTest"
        Field(Form, "TextBoxSqlLoginAccount").Text = Login
        Field(Form, "TextBoxSqlLoginPassword").Text = Pass
        Press(Form, "ButtonTestConnect")
    End Sub

    <Fact>
    Public Sub TheDialogTestsTheConnectionCreatesTheDatabaseAndSaves()
        Store("MySQL\ServerName", "stored.example")
        Dim Logging As New Universal
        Dim Shown As String = ""
        Run(Sub() Logging.Configure("MySQL"),
            OnForm(Of MySQLForm)(Sub(Form)
                                     Shown = Field(Form, "TextBoxMySqlServerName").Text
                                     ' A wrong password first, so the dialog must report the
                                     ' failure before the real one is tried.
                                     Fill(Form, "wrong")
                                 End Sub),
            Answer("Connection failed", "OK"),
            OnForm(Of MySQLForm)(Sub(Form) Fill(Form, Password)),
            Answer("doesn't exist", "Yes"),
            Answer("created succesfully", "OK"),
            OnForm(Of MySQLForm)(Sub(Form) Form.Close()),
            Answer("save parameters", "Cancel"),
            OnForm(Of MySQLForm)(Sub(Form) Form.Close()),
            Answer("save parameters", "Yes"))
        Assert.Equal("stored.example", Shown)
        ' SHOW DATABASES LIKE returns the name only if the dialog really created the database.
        Assert.Equal("HMTest", Query("SHOW DATABASES LIKE 'HMTest'"))
        Assert.Equal("MySQL", Stored("Type"))
        Assert.Equal("True", Stored("Enabled"))
        Assert.Equal(Server, Stored("MySQL\ServerName"))
        ' The password round-trips exactly, including its ; and =.
        Assert.Equal(Password, Stored("MySQL\Password"))
    End Sub

    ''' <summary>
    ''' The database is created empty, so the first Log must create the Ping table itself.
    ''' </summary>
    Private Shared Function Configured() As Universal
        Query("CREATE DATABASE HMTest")
        Store("Type", "MySQL") : Store("Enabled", "True")
        Store("MySQL\ServerName", Server) : Store("MySQL\Database", "HMTest") : Store("MySQL\Login", Login)
        Store("MySQL\Password", Password) : Store("MySQL\StayConnected", "False")
        Return New Universal
    End Function

    <Fact>
    Public Sub LogCreatesTheChecksTableWithThePluginsFieldsThenMarksRecovery()
        ' The Ping plug-in adds Latency of type Number and Address of type String255.
        Plugin("Ping", "Number", "Latency", "String255", "Address")
        Dim Logging As Universal = Configured()
        Logging.Log("host1", "Ping", 1, "it's slow", {{"Latency", "", "12"}, {"Address", "", "10.0.0.1"}})
        Logging.Log("host1", "Ping", 2, "down", New String(-1, 2) {})
        Logging.Log("host2", "Ping", 2, "down", New String(-1, 2) {})
        ' MySQL's COUNT(*) comes back as a Long, hence 3L.
        Assert.Equal(3L, Query("SELECT COUNT(*) FROM HMTest.Ping"))
        Assert.Equal("10.0.0.1", Query("SELECT Address FROM HMTest.Ping WHERE Latency = 12 AND MessageString = 'its slow'"))

        Logging.Log("host1", "Ping", 3, "up", New String(-1, 2) {})
        ' The result 3 log for host1 marks its two earlier rows Recovered with a date; host2's row
        ' is left alone.
        Assert.Equal(2L, Query("SELECT COUNT(*) FROM HMTest.Ping WHERE Recovered AND RecoveredDate IS NOT NULL AND HostName = 'host1'"))
        Assert.Equal(0L, Query("SELECT COUNT(*) FROM HMTest.Ping WHERE Recovered AND HostName = 'host2'"))
    End Sub

    <Fact>
    Public Sub LogRefusesABadHostOrCheckNameAndWritesNothing()
        Dim Logged As String() = LogRefused(Configured())
        ' No table exists in HMTest, so none of the four refused calls got as far as creating one.
        Assert.Equal(0L, Query("SELECT COUNT(*) FROM information_schema.TABLES WHERE TABLE_SCHEMA = 'HMTest'"))
        Assert.Equal(2, Logged.Count(Function(Line) Line.EndsWith("HostName parameter is invalid")))
        Assert.Equal(2, Logged.Count(Function(Line) Line.EndsWith("CheckName parameter is invalid")))
    End Sub
End Class
