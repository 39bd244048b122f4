' Keeps the SQL Server logging settings in module-level fields, loads them from and saves them to
' a registry key, and moves them to and from XML backup elements. It also writes check results
' into one table per check. Settings reach the fields through MSSQLReadValues or MSSQLImport, and
' ConnectionString turns them into a connection string for both test and live connections.
' MSSQLExecuteLog inserts one row per result, or marks open rows as recovered when Result is 3,
' and opens the shared connection on demand through StartConn. When the check's table is missing,
' it builds the table from the plugin's field list and runs the statement once more.
Imports System.Data.SqlClient
Module MSSQL
    ''' <summary>
    ''' The six Priv_MSSQL fields are the shared settings read by every connection and query method.
    ''' An edit takes effect on the next ConnectionString call, which StartConn makes each time it
    ''' runs.
    ''' </summary>
    Public Priv_MSSQLServerName As String = ""
    Public Priv_MSSQLDatabase As String = ""
    Public Priv_MSSQLLogin As String = ""
    Public Priv_MSSQLPassword As String = ""
    Public Priv_MSSQLUseIntegratedSecurity As Boolean = False
    Public Priv_MSSQLStayConnected As Boolean = True

    ''' <summary>
    ''' Shared connection used by StartConn, StopConn and MSSQLExecuteLog. MSSQLTestConnection
    ''' declares its own local connection, so a test never opens or closes this one.
    ''' </summary>
    Private MSSQLConn As New SqlConnection
    ''' <summary>
    ''' Holds the text of the latest caught exception; each new error overwrites it rather than
    ''' appending.
    ''' </summary>
    Private MSSQLLastLog As String = ""

    ''' <summary>
    ''' Reads the settings in a fixed order and stops at the first read that fails, so the fields
    ''' read before it are already changed while the later ones keep their previous values.
    ''' </summary>
    Public Function MSSQLReadValues() As Boolean
        'Read HKLM values
        Try
            If ReadValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\MSSQL\ServerName", Priv_MSSQLServerName) = False Then Return False
            If ReadValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\MSSQL\Database", Priv_MSSQLDatabase) = False Then Return False
            If ReadValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\MSSQL\Login", Priv_MSSQLLogin) = False Then Return False
            If ReadValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\MSSQL\Password", Priv_MSSQLPassword) = False Then Return False
            If ReadValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\MSSQL\UseIntegratedSecurity", Priv_MSSQLUseIntegratedSecurity) = False Then Return False
            If ReadValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\MSSQL\StayConnected", Priv_MSSQLStayConnected) = False Then Return False
            Return True
        Catch ex As Exception
            TextFileLogging(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Saves the six MSSQL settings, then the shared Type and Enabled settings under the parent
    ''' DBLogging key. A failing write stops the sequence, and the keys written before it stay
    ''' written.
    ''' </summary>
    Public Function MSSQLWriteValues() As Boolean
        'Write HKLM values
        Try
            If WriteStringValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\MSSQL\ServerName", Priv_MSSQLServerName) = False Then Return False
            If WriteStringValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\MSSQL\Database", Priv_MSSQLDatabase) = False Then Return False
            If WriteStringValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\MSSQL\Login", Priv_MSSQLLogin) = False Then Return False
            If WriteStringValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\MSSQL\Password", Priv_MSSQLPassword) = False Then Return False
            If WriteStringValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\MSSQL\UseIntegratedSecurity", Priv_MSSQLUseIntegratedSecurity) = False Then Return False
            If WriteStringValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\MSSQL\StayConnected", Priv_MSSQLStayConnected) = False Then Return False

            'Writing universal values
            If WriteStringValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\Type", Priv_Type) = False Then Return False
            If WriteStringValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\Enabled", Priv_Enabled) = False Then Return False

            Return True
        Catch ex As Exception
            TextFileLogging(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A first pass checks that all six parameters are present, using SearchParameter's "**Error**"
    ''' marker. Only when none is missing and Simulate is False does a second pass copy them into
    ''' the fields, so a partial backup leaves the current settings untouched.
    ''' </summary>
    Public Function MSSQLImport(ByVal FileName As String, Optional ByVal Simulate As Boolean = False) As Boolean
        'Import backup
        Try
            Dim doc As New System.Xml.XmlDocument
            doc.Load(FileName)
            Dim paramissing As Boolean = False

            Dim valuetemp As String
            valuetemp = SearchParameter(doc, "MSSQLServerName")
            If valuetemp = "**Error**" Then paramissing = True
            valuetemp = SearchParameter(doc, "MSSQLDatabase")
            If valuetemp = "**Error**" Then paramissing = True
            valuetemp = SearchParameter(doc, "MSSQLLogin")
            If valuetemp = "**Error**" Then paramissing = True
            valuetemp = SearchParameter(doc, "MSSQLPassword")
            If valuetemp = "**Error**" Then paramissing = True
            valuetemp = SearchParameter(doc, "MSSQLUseIntegratedSecurity")
            If valuetemp = "**Error**" Then paramissing = True
            valuetemp = SearchParameter(doc, "MSSQLStayConnected")
            If valuetemp = "**Error**" Then paramissing = True

            If Simulate = False And paramissing = False Then
                Priv_MSSQLStayConnected = SearchParameter(doc, "MSSQLStayConnected")
                Priv_MSSQLUseIntegratedSecurity = SearchParameter(doc, "MSSQLUseIntegratedSecurity")
                Priv_MSSQLServerName = SearchParameter(doc, "MSSQLServerName")
                Priv_MSSQLDatabase = SearchParameter(doc, "MSSQLDatabase")
                Priv_MSSQLLogin = SearchParameter(doc, "MSSQLLogin")
                Priv_MSSQLPassword = SearchParameter(doc, "MSSQLPassword")

            End If

            ' With Simulate True this reports whether the file is complete and changes nothing.
            Return Not paramissing
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Function


    ''' <summary>
    ''' Builds a detached DBLogging element owned by a new XmlDocument. Its element names match the
    ''' ones MSSQLImport searches for, plus DBLoggingEnabled and DBLoggingType for the shared
    ''' settings. A caller adding it to another XmlDocument must pass it through ImportNode first.
    ''' </summary>
    Public Function MSSQLExport() As System.Xml.XmlElement
        Try
            'Setting elements
            Dim newDoc As New System.Xml.XmlDocument

            Dim MasterElement As System.Xml.XmlElement = newDoc.CreateElement("DBLogging")
            CreateAppendElement(MasterElement, "DBLoggingEnabled", Priv_Enabled)
            CreateAppendElement(MasterElement, "DBLoggingType", Priv_Type)
            CreateAppendElement(MasterElement, "MSSQLServerName", Priv_MSSQLServerName)
            CreateAppendElement(MasterElement, "MSSQLDatabase", Priv_MSSQLDatabase)
            CreateAppendElement(MasterElement, "MSSQLLogin", Priv_MSSQLLogin)
            CreateAppendElement(MasterElement, "MSSQLPassword", Priv_MSSQLPassword)
            CreateAppendElement(MasterElement, "MSSQLUseIntegratedSecurity", Priv_MSSQLUseIntegratedSecurity)
            CreateAppendElement(MasterElement, "MSSQLStayConnected", Priv_MSSQLStayConnected)
            Return MasterElement
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Doubles any closing bracket inside the name, so "a]b" becomes "[a]]b]" and is read as a
    ''' single identifier.
    ''' </summary>
    Private Function QuoteName(ByVal name As String) As String
        'Returns a bracketed SQL identifier
        Return "[" & Replace(name, "]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Runs on a connection the caller has already opened. A SqlException is shown in a message box
    ''' and stored in MSSQLLastLog instead of being thrown; other exceptions propagate.
    ''' </summary>
    Private Sub CreateDB(ByVal MSSQLConn As SqlConnection, ByVal database_name As String)
        'Executes CREATE DB query and  raise informative error if a problem occur
        Dim strSQL As String = "CREATE DATABASE " & QuoteName(database_name)
        Dim sqltcmd As New SqlCommand(strSQL, MSSQLConn)
        Try
            sqltcmd.ExecuteNonQuery()
            MsgBox("Database created succesfully !", MsgBoxStyle.OkOnly + MsgBoxStyle.Information, "HealthMonitor")
        Catch sqlex As SqlException
            MsgBox("Create Database fail" + vbCrLf + sqlex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "HealthMonitor Interface")
            MSSQLLastLog = sqlex.ToString
        End Try
    End Sub

    ''' <summary>
    ''' Switches the connection to the configured database with USE, then asks the plugin engine for
    ''' the check's extra columns and appends them after the fixed columns. An unknown column type
    ''' is logged and returns before any CREATE TABLE runs.
    ''' </summary>
    Private Sub CreateTableSchema(ByVal MSSQLConn As SqlConnection, ByVal table_name As String)
        'This function will query the openconnection to retrieve the database structure and if possible create a table as required
        Dim sqlCmd As New SqlClient.SqlCommand
        ' Opens the connection when it is closed, so the USE below runs on a live session.
        If MSSQLConn.State <> ConnectionState.Open Then MSSQLConn.Open()

        'Selecting DB to use

        Dim strSQL As String = "USE " & QuoteName(Priv_MSSQLDatabase)

        Try
            sqlCmd.Connection = MSSQLConn
            sqlCmd.CommandText = strSQL
            sqlCmd.ExecuteNonQuery()
        Catch sqlex As SqlException
            TextFileLogging("Use database fail" & vbCrLf & sqlex.Message)
            MSSQLLastLog = sqlex.ToString
        End Try

        'Gets the database scheme from the plugin engine
        Dim pEngine As New PluginMGMT.PluginEngine
        ' Each MasterArray row holds a type name in column 0 and a column name in column 1.
        Dim MasterArray(,) As String = pEngine.LoadPluginTableFields(table_name)

        Dim AdditionalFields As String = ""
        Dim counter As Integer
        ' Walks the rows from last to first, so the columns appear in reverse list order. For
        ' example, rows (Number,A),(Text,B) give ",[B] [Text] NULL,[A] [int] NULL". An empty array
        ' adds nothing.
        For counter = MasterArray.GetLength(0) To 1 Step -1
            Select Case MasterArray(counter - 1, 0)
                Case "Number"
                    AdditionalFields &= "," & QuoteName(MasterArray(counter - 1, 1)) & " [int] NULL"
                Case "String255"
                    AdditionalFields &= "," & QuoteName(MasterArray(counter - 1, 1)) & " [nvarchar] (255) NULL"
                Case "Text"
                    AdditionalFields &= "," & QuoteName(MasterArray(counter - 1, 1)) & " [Text] NULL"
                Case Else
                    TextFileLogging("Failed to create DB Structure" & vbCrLf & "Additional Field Type: " & MasterArray(counter - 1, 0))
                    Return
            End Select
        Next

        ' These fixed columns are shared by every check table, and the INSERT and UPDATE in
        ' MSSQLExecuteLog rely on their names. Recovered defaults to 0, which the UPDATE uses to
        ' find open rows.
        strSQL = "CREATE TABLE [dbo].[" & table_name & "] ( [ID] [int] IDENTITY (1, 1) NOT NULL , [HostName] [nvarchar] (64) NOT NULL , [Result] [int] NOT NULL , [MessageString] [nvarchar] (255) NULL , [CheckDate] [datetime] NOT NULL , [Recovered] [bit] NOT NULL DEFAULT (0), [RecoveredDate] [datetime] NULL " & AdditionalFields & ") ON [PRIMARY]"

        Try
            sqlCmd.Connection = MSSQLConn
            sqlCmd.CommandText = strSQL
            sqlCmd.ExecuteNonQuery()

        Catch sqlex As SqlException
            TextFileLogging("Failed to create DB Structure" & vbCrLf & sqlex.Message)
            MSSQLLastLog = sqlex.ToString
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when USE on the configured database succeeds, and closes the connection only in
    ''' that case. Any exception yields False. With an empty database name, only a message is shown,
    ''' and the function falls through to the default False.
    ''' </summary>
    Private Function CheckDBExistance(ByVal MSSQLConn As SqlConnection) As Boolean
        'Checks the database existance, credentials, permissions etc
        Dim sqlCmd As New SqlClient.SqlCommand

        If Priv_MSSQLDatabase = "" Then
            MsgBox("Missing database name")
        Else
            Try
                Dim strSQL As String = "USE " & QuoteName(Priv_MSSQLDatabase)
                sqlCmd.Connection = MSSQLConn
                sqlCmd.CommandText = strSQL
                sqlCmd.ExecuteNonQuery()
                MSSQLConn.Close()
                Return True
            Catch ex As Exception
                Return False
            End Try
        End If
    End Function

    ''' <summary>
    ''' No database is named in the connection string. Queries reach it through USE or a three-part
    ''' name. Example: server SRV1, login hm, password x;y gives "Data Source=SRV1;User
    ''' ID=hm;Password="x;y"": the builder quotes a value that holds ; or =.
    ''' </summary>
    Private Function ConnectionString() As String
        'Returns the connectionstring for the current configuration
        Dim ConnStr As String
        Dim Builder As New SqlConnectionStringBuilder
        ' Integrated security takes precedence: when it is set, Login and Password are ignored.
        ' The missing-value branches return plain text instead of a connection string.
        If Priv_MSSQLServerName = "" Then
            ConnStr = "Missing SQLServerName"
        Else
            Builder.DataSource = Priv_MSSQLServerName
            If Priv_MSSQLUseIntegratedSecurity = True Then
                Builder.IntegratedSecurity = True
                ConnStr = Builder.ConnectionString
            ElseIf Priv_MSSQLLogin = "" Then
                ConnStr = "Missing Login"
            ElseIf Priv_MSSQLUseIntegratedSecurity = False Then
                Builder.UserID = Priv_MSSQLLogin
                Builder.Password = Priv_MSSQLPassword
                ConnStr = Builder.ConnectionString
            End If
        End If
        Return ConnStr
    End Function

    ''' <summary>
    ''' Opens a private connection from the current field values, so edits can be tested before they
    ''' are saved. It returns text that reports which path was taken. Only SqlException is caught
    ''' here.
    ''' </summary>
    Public Function MSSQLTestConnection() As String
        'Test a connection as the configuration stands on the current machine without writing HKLM/HKLM
        Dim MSSQLConn As New SqlConnection
        Try
            ' An empty login stops the test here even when integrated security is selected.
            If Priv_MSSQLServerName = "" Or Priv_MSSQLLogin = "" Then
                Return "Missing parameters"
            End If
            Dim sqlConStr As String = ConnectionString()
            MSSQLConn.ConnectionString = sqlConStr
            ' Open raises a SqlException for an unreachable server or bad credentials; the handler
            ' below returns its full text.
            MSSQLConn.Open()

            If CheckDBExistance(MSSQLConn) = False Then

                ' CreateDB runs on this same open connection, because CheckDBExistance closes the
                ' connection only on success.
                If MsgBox("Database doesn't exist, do you want to create it now ?", vbYesNo, "HealthMonitor") = vbYes Then
                    CreateDB(MSSQLConn, Priv_MSSQLDatabase)
                    MSSQLConn.Close()
                    Return "DB Created"
                Else
                    MSSQLConn.Close()
                    Return "DB Missing"
                End If
            End If

            Return "Test connection completed succesfully"
        Catch sqlex As SqlException
            MSSQLLastLog = sqlex.ToString
            Return "Connection failed" & vbCrLf & MSSQLLastLog
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the connection string from the current fields on every call. Failures are logged
    ''' and stored in MSSQLLastLog rather than raised, so MSSQLConn is left closed.
    ''' </summary>
    Public Sub StartConn()
        'starts the mssql connection
        Try
            MSSQLConn.ConnectionString = ConnectionString()
            MSSQLConn.Open()
        Catch ex As Exception
            TextFileLogging(ex.ToString)
            MSSQLLastLog = ex.ToString
        End Try
    End Sub

    ''' <summary>
    ''' Closes only an open connection, so calling it again does nothing.
    ''' </summary>
    Public Sub StopConn()
        'stops the mssql connection
        Try
            If MSSQLConn.State = ConnectionState.Open Then MSSQLConn.Close()
        Catch ex As Exception
            TextFileLogging(ex.ToString)
            MSSQLLastLog = ex.ToString
        End Try
    End Sub

    ''' <summary>
    ''' Validates the inputs, then builds either an INSERT of a new result row or, when Result is 3,
    ''' an UPDATE of this host's open rows. All values go in as parameters, but the table and column
    ''' names are spliced into the statement text. Errors are logged, never raised.
    ''' </summary>
    Public Sub MSSQLExecuteLog(ByVal Hostname As String, ByVal CheckName As String, ByVal Result As Integer, ByVal MessageString As String, ByVal LogValues(,) As String)
        'Executes the logging INSERT query to the database
        Dim query As String = ""
        Dim sqlCmd As New SqlClient.SqlCommand

        Try
            'Checking table Input
            If Hostname = "" Or Len(Hostname) > 64 Then
                TextFileLogging("HostName parameter is invalid")
                Return
            End If
            Hostname = Replace(Hostname, "'", "")
            ' CheckName is placed inside brackets without QuoteName, so it is limited to 25
            ' characters and rejected if it holds a quote, #, space, * or ;.
            If CheckName = "" Or Len(CheckName) > 25 Or InStr(CheckName, "'") <> 0 Or InStr(CheckName, "#") <> 0 Or InStr(CheckName, " ") <> 0 Or InStr(CheckName, "*") <> 0 Or InStr(CheckName, ";") <> 0 Then
                TextFileLogging("CheckName parameter is invalid")
                Return
            End If

            ' Cut to fit the nvarchar(255) MessageString column; for example, a 300-character
            ' message keeps its first 255 characters.
            If Len(MessageString) > 255 Then MessageString = Left(MessageString, 255)
            MessageString = Replace(MessageString, "'", "")

            sqlCmd.Parameters.AddWithValue("@HostName", Hostname)

            Dim AdditionalFields, AddFieldsValues As String
            'Prepare Additional fields forLogValues Array
            If Result <> 3 Then
                AdditionalFields = ""
                AddFieldsValues = ""
                Dim counter As Integer
                ' Each LogValues row holds the column name at index 0 and the value at index 2.
                ' Parameters are numbered by the loop counter, so with two rows, row 1's column
                ' pairs with @Value2 and row 0's with @Value1. A Nothing value is sent as an empty
                ' string.
                For counter = LogValues.GetLength(0) To 1 Step -1
                    AdditionalFields &= ", " & QuoteName(LogValues(counter - 1, 0))
                    AddFieldsValues &= ",@Value" & counter
                    sqlCmd.Parameters.AddWithValue("@Value" & counter, If(LogValues(counter - 1, 2), ""))
                Next
                sqlCmd.Parameters.AddWithValue("@Result", Result)
                sqlCmd.Parameters.AddWithValue("@MessageString", If(MessageString, ""))
                ' GETDATE() stamps CheckDate with the server's clock, not the caller's.
                query = "INSERT INTO " & QuoteName(Priv_MSSQLDatabase) & ".[dbo].[" & CheckName & "]" & "([HostName], [Result], [MessageString], [CheckDate]" & AdditionalFields & ")" & " VALUES(@HostName, @Result, @MessageString,  GETDATE() " & AddFieldsValues & ")"
            Else
                ' Result 3 adds no row; it sets Recovered and RecoveredDate on every unrecovered
                ' row for this host. LogValues and MessageString are not used on this path.
                query = "UPDATE " & QuoteName(Priv_MSSQLDatabase) & ".[dbo].[" & CheckName & "] SET " & vbCrLf _
                & " [Recovered] = 1, " & vbCrLf _
                & " [RecoveredDate] = GETDATE() " & vbCrLf _
                & " WHERE [HostName] = @HostName" & " AND [Recovered] = 0"
            End If

            ' The shared connection opens on first use. With StayConnected True it stays open
            ' between calls; otherwise it is closed at the end.
            If MSSQLConn.State <> ConnectionState.Open Then
                StartConn()
            End If
            sqlCmd.Connection = MSSQLConn
            sqlCmd.CommandText = query
            Try
                sqlCmd.ExecuteNonQuery()
            Catch sqlex As SqlException
                ' Error 208, invalid object name, means the check's table does not exist. The
                ' table is then created and the same statement is run once more, and any failure
                ' of that retry is logged. Error 913 is logged as a missing database.
                If sqlex.Number = 208 Then
                    CreateTableSchema(MSSQLConn, CheckName)
                    If query <> "" Then
                        Try
                            sqlCmd.CommandText = query
                            sqlCmd.ExecuteNonQuery()
                        Catch ex As Exception
                            TextFileLogging(ex.ToString)
                        End Try
                    End If

                ElseIf sqlex.Number = 913 Then
                    TextFileLogging("Failed to log, DB doesn't exist")

                Else
                    TextFileLogging(sqlex.ToString)
                End If
            End Try
            sqlCmd.Dispose()
            ' With StayConnected False, the connection is closed after each call, so the next call
            ' reopens it through StartConn with fresh settings.
            If Priv_MSSQLStayConnected = False Then StopConn()
        Catch ex As Exception
            TextFileLogging(ex.ToString)
            MSSQLLastLog = ex.ToString
        End Try
    End Sub
End Module
