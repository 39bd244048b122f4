''' <summary>
''' Keeps the MySQL logging settings in module-level fields, loads and saves them through the
''' registry, and imports or exports them as XML. It also writes check results to one MySQL table
''' per check. ConnectionString builds a server-level connection string with no database in it, so
''' every statement that touches a table is preceded by USE with Priv_MySQLDatabase. MySQLExecuteLog
''' is the main path: it cleans its inputs and builds an INSERT or a recovery UPDATE. It then opens
''' the shared MySQLConn through StartConn if needed, creates a missing table through
''' CreateTableSchema and retries once, and closes the connection through StopConn unless
''' Priv_MySQLStayConnected is set. MySQLTestConnection uses its own connection to check the server
''' and database, and can create the database after asking the user.
''' </summary>
Module MySQL

    Public Priv_MySQLServerName As String = ""
    Public Priv_MySQLDatabase As String = ""
    Public Priv_MySQLLogin As String = ""
    Public Priv_MySQLPassword As String = ""
    Public Priv_MySQLStayConnected As Boolean = False
    ''' <summary>
    ''' Shared connection used by StartConn, StopConn and MySQLExecuteLog; it stays open between log
    ''' calls only while Priv_MySQLStayConnected is True.
    ''' </summary>
    Public MySQLConn As New ByteFX.Data.MySqlClient.MySqlConnection

#Region " Property I/O "

    ''' <summary>
    ''' Reads the five settings in order and returns False at the first failed ReadValue. Fields
    ''' read before that point already hold their new values, and later fields keep their old ones.
    ''' </summary>
    Public Function MySQLReadValues() As Boolean
        Try
            If Not (ReadValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\MySQL\ServerName", Priv_MySQLServerName)) Then Return False
            If Not (ReadValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\MySQL\Database", Priv_MySQLDatabase)) Then Return False
            If Not (ReadValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\MySQL\Login", Priv_MySQLLogin)) Then Return False
            If Not (ReadValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\MySQL\Password", Priv_MySQLPassword)) Then Return False
            If Not (ReadValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\MySQL\StayConnected", Priv_MySQLStayConnected)) Then Return False
            Return True
        Catch ex As Exception
            TextFileLogging(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same early-stop pattern as MySQLWriteValues' reader, but it also writes the shared Type and
    ''' Enabled values, so one save fills in every key under DBLogging.
    ''' </summary>
    Public Function MySQLWriteValues() As Boolean
        Try
            If Not (WriteStringValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\MySQL\ServerName", Priv_MySQLServerName)) Then Return False
            If Not (WriteStringValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\MySQL\Database", Priv_MySQLDatabase)) Then Return False
            If Not (WriteStringValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\MySQL\Login", Priv_MySQLLogin)) Then Return False
            If Not (WriteStringValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\MySQL\Password", Priv_MySQLPassword)) Then Return False
            If Not (WriteStringValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\MySQL\StayConnected", Priv_MySQLStayConnected)) Then Return False

            'Adding the common parameters that hasn't been added because no common parameters found or old version installed
            If Not (WriteStringValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\Type", Priv_Type)) Then Return False
            If Not (WriteStringValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\Enabled", Priv_Enabled)) Then Return False
            Return True
        Catch ex As Exception
            TextFileLogging(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' All five parameters are checked before anything is assigned, so the settings change only
    ''' when the file holds every one of them. On an exception the message box is shown and the
    ''' function falls through to its default return of False.
    ''' </summary>
    Public Function MySQLImport(ByVal FileName As String, Optional ByVal Simulate As Boolean = False) As Boolean
        'FileName = the file to import from
        'Simulate = don't configure, just test return true if all parameters are present or false if not
        'Return value: True for succes, False for failure
        Try
            Dim doc As New Xml.XmlDocument
            Dim Missing_Param As Boolean = False
            Dim Value_Test As String

            doc.Load(FileName)

            Value_Test = SearchParameter(doc, "MySQLServerName")
            ' SearchParameter hands back "**Error**" for a parameter it cannot find; Missing_Param
            ' stays set once any of the five is missing.
            If Value_Test = "**Error**" Then Missing_Param = True

            Value_Test = SearchParameter(doc, "MySQLDatabase")
            If Value_Test = "**Error**" Then Missing_Param = True

            Value_Test = SearchParameter(doc, "MySQLLogin")
            If Value_Test = "**Error**" Then Missing_Param = True

            Value_Test = SearchParameter(doc, "MySQLPassword")
            If Value_Test = "**Error**" Then Missing_Param = True

            Value_Test = SearchParameter(doc, "MySQLStayConnected")
            If Value_Test = "**Error**" Then Missing_Param = True

            If Not (Simulate) And Not (Missing_Param) Then
                ' The text is converted implicitly to Boolean, so a value such as "abc" throws and
                ' lands in the Catch. Because this assignment comes first, no other field is
                ' changed in that case.
                Priv_MySQLStayConnected = SearchParameter(doc, "MySQLStayConnected")
                Priv_MySQLServerName = SearchParameter(doc, "MySQLServerName")
                Priv_MySQLDatabase = SearchParameter(doc, "MySQLDatabase")
                Priv_MySQLLogin = SearchParameter(doc, "MySQLLogin")
                Priv_MySQLPassword = SearchParameter(doc, "MySQLPassword")
            End If

            Return Not (Missing_Param)
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' The element belongs to a new local XmlDocument, so a caller appending it to another document
    ''' has to import it first. On an exception the function returns Nothing.
    ''' </summary>
    Public Function MySQLExport() As Xml.XmlElement
        Try
            Dim doc As New Xml.XmlDocument
            Dim default_log_element As Xml.XmlElement

            default_log_element = doc.CreateElement("DBLogging")

            CreateAppendElement(default_log_element, "DBLoggingEnabled", Priv_Enabled)
            CreateAppendElement(default_log_element, "DBLoggingType", Priv_Type)
            CreateAppendElement(default_log_element, "MySQLServerName", Priv_MySQLServerName)
            CreateAppendElement(default_log_element, "MySQLDatabase", Priv_MySQLDatabase)
            CreateAppendElement(default_log_element, "MySQLLogin", Priv_MySQLLogin)
            CreateAppendElement(default_log_element, "MySQLPassword", Priv_MySQLPassword)
            CreateAppendElement(default_log_element, "MySQLStayConnected", Priv_MySQLStayConnected)

            Return default_log_element
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Function

#End Region

#Region " Database Schema "

    ''' <summary>
    ''' Holds the full text of the last exception caught by the schema, connection and logging
    ''' routines; each catch overwrites it and nothing here clears it.
    ''' </summary>
    Public MySQLLastLog As String = ""

    Private Function QuoteIdentifier(ByVal name As String) As String
        ' Wraps a name in backticks and doubles any backtick inside it, e.g. a`b becomes `a``b`.
        Return "`" & Replace(name, "`", "``") & "`"
    End Function

    Private Function QuoteString(ByVal value As String) As String
        ' Doubles backslashes, then doubles single quotes, e.g. C:\x's becomes 'C:\\x''s'.
        Return "'" & Replace(Replace(value, "\", "\\"), "'", "''") & "'"
    End Function

    ''' <summary>
    ''' The database name is inserted into the statement as-is. Success and failure are both
    ''' reported by message box, and a failure is also kept in MySQLLastLog.
    ''' </summary>
    Private Sub CreateDB(ByVal SQLConn As ByteFX.Data.MySqlClient.MySqlConnection, ByVal database_name As String)
        Dim SQL_Text As String = "CREATE DATABASE " & database_name
        Dim MySQLCmd As New ByteFX.Data.MySqlClient.MySqlCommand(SQL_Text, SQLConn)

        Try
            MySQLCmd.ExecuteNonQuery()
            MsgBox("Database created succesfully !", MsgBoxStyle.OKOnly + MsgBoxStyle.Information, "HealthMonitor")
        Catch SQLEx As ByteFX.Data.MySqlClient.MySqlException
            MsgBox("Create Database fail" & vbCrLf & SQLEx.Message, MsgBoxStyle.OKOnly + MsgBoxStyle.Critical, "HealthMonitor Interface")
            MySQLLastLog = SQLEx.ToString
        End Try

    End Sub

    ''' <summary>
    ''' Builds a check's table from fixed columns plus any extra columns the plugin declares for
    ''' that table name; MySQLExecuteLog calls it when an insert or update finds no table.
    ''' </summary>
    Private Sub CreateTableSchema(ByVal SQLConn As ByteFX.Data.MySqlClient.MySqlConnection, ByVal table_name As String)
        Dim SQL_Text As String
        Dim MySQLCmd As New ByteFX.Data.MySqlClient.MySqlCommand
        Dim MySQLPluginTable As PluginMGMT.PluginEngine

        ' StartConn opens the shared MySQLConn, which is the connection MySQLExecuteLog passes in
        ' here.
        If SQLConn.State <> ConnectionState.Open Then
            StartConn()
        End If

        ' Change the final database used for executing
        '----------------------------------------------
        SQL_Text = "USE " & Priv_MySQLDatabase
        ' A failed USE is only logged; the CREATE TABLE below still runs against whatever database
        ' the connection has selected, if any.
        Try
            MySQLCmd.Connection = SQLConn
            MySQLCmd.CommandText = SQL_Text

            MySQLCmd.ExecuteNonQuery()
        Catch msgEx As ByteFX.Data.MySqlClient.MySqlException
            TextFileLogging("Use database fail" & vbCrLf & msgEx.Message)
            MySQLLastLog = msgEx.ToString
        End Try

        Dim PluginAdditionalFields(,) As String
        Dim adf As Integer
        MySQLPluginTable = New PluginMGMT.PluginEngine
        ' Each row holds a type keyword in column 0 and a field name in column 1.
        PluginAdditionalFields = MySQLPluginTable.LoadPluginTableFields(table_name)

        Dim AdditionalFields As String = ""

        'Preparing to add the additional fields into the createtable SQL statement
        'The functions loads the additional fields table from the plugin's XML file
        'Decoding the fieldtype language into a text to be added onto the statement

        For adf = PluginAdditionalFields.GetLength(0) To 1 Step -1
            ' Walks the rows from last to first, so extra columns come out in reverse order, e.g.
            ' rows (Number, Load) and (Text, Detail) give ",`Detail` text NULL,`Load` int NULL".
            Select Case PluginAdditionalFields(adf - 1, 0)
                Case "Number"
                    AdditionalFields &= "," & QuoteIdentifier(PluginAdditionalFields(adf - 1, 1)) & " int NULL"
                Case "String255"
                    AdditionalFields &= "," & QuoteIdentifier(PluginAdditionalFields(adf - 1, 1)) & " varchar (255) NULL"
                Case "Text"
                    AdditionalFields &= "," & QuoteIdentifier(PluginAdditionalFields(adf - 1, 1)) & " text NULL"
                Case Else
                    TextFileLogging("Failed to create DB Structure" & vbCrLf & "Additional Field Type: " & PluginAdditionalFields(adf - 1, 0))
                    ' One unknown type aborts the whole table creation, so no table is made and
                    ' the retry in MySQLExecuteLog fails again.
                    Exit Sub
            End Select
        Next

        ' HostName 64 and MessageString 255 match the limits MySQLExecuteLog enforces. Recovered
        ' and RecoveredDate are only set by its recovery UPDATE.
        SQL_Text = "CREATE TABLE  " & QuoteIdentifier(table_name) & " ("
        SQL_Text &= "ID int AUTO_INCREMENT PRIMARY KEY NOT NULL , "
        SQL_Text &= "HostName varchar (64) NOT NULL , "
        SQL_Text &= "Result int NOT NULL , "
        SQL_Text &= "MessageString varchar (255) NULL , "
        SQL_Text &= "CheckDate datetime NOT NULL , "
        SQL_Text &= "Recovered boolean NOT NULL DEFAULT '0', "
        SQL_Text &= "RecoveredDate datetime NULL " & AdditionalFields
        SQL_Text &= ") "

        Try
            MySQLCmd.Connection = SQLConn
            MySQLCmd.CommandText = SQL_Text

            MySQLCmd.ExecuteNonQuery()
        Catch msgEx As ByteFX.Data.MySqlClient.MySqlException
            TextFileLogging("Failed to create DB Structure" & vbCrLf & msgEx.Message)
            MySQLLastLog = msgEx.ToString
        End Try

    End Sub

    ''' <summary>
    ''' An empty database name shows a message and returns the default False, which the caller reads
    ''' as a missing database. On success the passed connection is closed; on failure it is left
    ''' open so CreateDB can use it.
    ''' </summary>
    Private Function CheckDBExistance(ByVal SQLConn As ByteFX.Data.MySqlClient.MySqlConnection) As Boolean
        'Return value: True for OK and False for DB Missing
        Dim SQL_Text As String
        Dim MySQLCmd As New ByteFX.Data.MySqlClient.MySqlCommand

        If Priv_MySQLDatabase = "" Then
            MsgBox("Missing database name")
            Exit Function
        End If

        Try
            SQL_Text = "USE " & Priv_MySQLDatabase

            MySQLCmd.Connection = SQLConn
            MySQLCmd.CommandText = SQL_Text

            MySQLCmd.ExecuteNonQuery()
            SQLConn.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' The server, login and password go into the string, but no database. When the server or login
    ''' is empty, a readable message is returned in place of a connection string.
    ''' </summary>
    Private Function ConnectionString() As String
        If Priv_MySQLServerName = "" Then
            Return "Missing MySQL Server Name"
        Else
            If Priv_MySQLLogin = "" Then Return "Missing Login"
            Dim Builder As New ByteFX.Data.MySqlClient.MySqlConnectionStringBuilder
            Builder.Server = Priv_MySQLServerName
            Builder.UserID = Priv_MySQLLogin
            Builder.Password = Priv_MySQLPassword
            Return Builder.ConnectionString
        End If
    End Function

    ''' <summary>
    ''' Returns status text for the interface rather than a Boolean. Only MySqlException is caught,
    ''' so other exceptions reach the caller.
    ''' </summary>
    Public Function MySQLTestConnection() As String
        Dim ConnStr As String
        Dim SQLConn As New ByteFX.Data.MySqlClient.MySqlConnection
        Try
            If (Priv_MySQLServerName = "") Or (Priv_MySQLLogin = "") Then Return "Missing parameters"
            ConnStr = ConnectionString()
            SQLConn.ConnectionString = ConnStr
            ' Uses a local connection, so the shared MySQLConn is not affected by the test.
            SQLConn.Open()

            'Test if DB exist
            If Not (CheckDBExistance(SQLConn)) Then
                If MsgBox("Database doesn't exist, do you want to create it now ?", MsgBoxStyle.YesNo, "HealthMonitor") = MsgBoxResult.Yes Then
                    CreateDB(SQLConn, Priv_MySQLDatabase)
                    SQLConn.Close()
                    Return "DB Created"
                Else
                    SQLConn.Close()
                    Return "DB Missing"
                End If
            End If

            ' Reached only after CheckDBExistance succeeded, which has already closed the
            ' connection.
            Return "Test connection completed succesfully"

        Catch ex As ByteFX.Data.MySqlClient.MySqlException
            MySQLLastLog = ex.ToString
            Return "Connection failed" & vbCrLf & MySQLLastLog
        End Try
    End Function

#Region " Log Execution "

    ''' <summary>
    ''' A failed open is logged and recorded but not rethrown; callers carry on, and their next
    ''' command then fails on the closed connection.
    ''' </summary>
    Public Sub StartConn()
        Try
            MySQLConn.ConnectionString = ConnectionString()
            MySQLConn.Open()
        Catch ex As Exception
            TextFileLogging(ex.ToString)
            MySQLLastLog = ex.ToString
        End Try
    End Sub

    Public Sub StopConn()
        Try
            If MySQLConn.State = ConnectionState.Open Then
                MySQLConn.Close()
            End If
        Catch ex As Exception
            TextFileLogging(ex.ToString)
            MySQLLastLog = ex.ToString
        End Try
    End Sub

    ''' <summary>
    ''' Result 3 marks recovery; any other value adds a row. LogValues rows supply a column name in
    ''' column 0 and its value in column 2; column 1 is not read here.
    ''' </summary>
    Public Sub MySQLExecuteLog(ByVal Hostname As String, ByVal CheckName As String, ByVal Result As Integer, ByVal MessageString As String, ByVal LogValues(,) As String)

        Dim SQL_Text As String = ""

        Dim Col As Integer
        Dim MySQLCmd As New ByteFX.Data.MySqlClient.MySqlCommand

        Try


            ' The 64 limit matches the HostName column and is checked before the escaping below.
            If Hostname = "" Or Len(Hostname) > 64 Then
                TextFileLogging("HostName parameter is invalid")
                Exit Sub
            End If
            ' Quotes are dropped, not escaped, e.g. O'Brien-PC is stored as OBrien-PC.
            Hostname = Replace(Hostname, "'", "")
            Hostname = Replace(Hostname, "\", "\\")

            ' CheckName becomes the table name. InStr returns a position, so any nonzero result
            ' counts as True and rejects the name.
            If CheckName = "" Or Len(CheckName) > 25 Or InStr(CheckName, "'") Or InStr(CheckName, "#") Or InStr(CheckName, " ") Or InStr(CheckName, "*") Or InStr(CheckName, ";") Then
                TextFileLogging("CheckName parameter is invalid")
                Exit Sub
            End If

            ' Cut to 255 characters to fit the MessageString column.
            If Len(MessageString) > 255 Then MessageString = Left(MessageString, 255)
            MessageString = Replace(MessageString, "'", "")
            MessageString = Replace(MessageString, "\", "\\")

            If Result <> 3 Then
                Dim AdditionalFields As String = ""
                Dim AdditionalValues As String = ""

                ' e.g. a single row ("CPU", x, "85") adds ", `CPU`" to the column list and ",'85'"
                ' to the values.
                For Col = LogValues.GetLength(0) To 1 Step -1
                    AdditionalFields &= ", " & QuoteIdentifier(LogValues(Col - 1, 0))
                    AdditionalValues &= "," & QuoteString(LogValues(Col - 1, 2))
                Next

                ' USE and INSERT are sent as one batch because the connection string selects no
                ' database.
                SQL_Text = "USE " & Priv_MySQLDatabase & "; " & _
                    "INSERT INTO  " & QuoteIdentifier(CheckName) & " (HostName, Result, MessageString, CheckDate" & AdditionalFields & ") VALUES('" & Hostname & "', " & _
                    Result & ", '" & MessageString & "', " & _
                    " NOW() " & AdditionalValues & ")"
            Else
                ' Marks every not-yet-recovered row for this host in this check's table in one
                ' statement; if there are none, no rows change.
                SQL_Text = "USE " & Priv_MySQLDatabase & "; " & _
                       "UPDATE  " & QuoteIdentifier(CheckName) & " " & _
                       "SET " & vbCrLf & _
                       " Recovered = true, " & vbCrLf & _
                       " RecoveredDate = NOW() " & vbCrLf & _
                       " WHERE HostName = '" & Hostname & "' AND Recovered = False"
            End If

            ' The shared connection is reused if an earlier call left it open.
            If MySQLConn.State <> ConnectionState.Open Then
                StartConn()
            End If

            MySQLCmd.Connection = MySQLConn
            MySQLCmd.CommandText = SQL_Text

            Try
                MySQLCmd.ExecuteNonQuery()
            Catch msgEx As ByteFX.Data.MySqlClient.MySqlException
                ' Error 1146 means the table is missing. The table is created and the same
                ' statement is run once more; a second failure goes only to the text log.
                If msgEx.Number = 1146 Then
                    'DB Table doesn't Exist, we need to create it
                    CreateTableSchema(MySQLConn, CheckName)

                    If SQL_Text <> "" Then
                        Try
                            MySQLCmd.CommandText = SQL_Text
                            MySQLCmd.ExecuteNonQuery()
                        Catch ex As Exception
                            TextFileLogging(ex.ToString)
                        End Try
                    End If

                ElseIf msgEx.Number = 913 Then
                    'Data base doesn't exist, we won't log then
                    TextFileLogging("Failed to log, DB doesn't exist")
                Else
                    TextFileLogging(msgEx.ToString)
                End If
            End Try

            ' Closes after every call unless StayConnected is set. An exception other than
            ' MySqlException in the command skips this, and the connection stays open.
            If Priv_MySQLStayConnected = False Then
                StopConn()
            End If

        Catch ex As Exception
            ' Catches anything else, e.g. a LogValues of Nothing when Result is not 3, which makes
            ' GetLength throw.
            TextFileLogging(ex.ToString)
            MySQLLastLog = ex.ToString
        End Try

    End Sub

#End Region
End Module
