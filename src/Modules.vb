' Stores and loads database-logging settings and writes check results into a Jet database file
' through OLE DB. Generic supplies the shared helpers: an append-only text log in the application
' folder, registry reads and writes through the scripting shell, and XPath lookups under a
' DBLogging element. MDB keeps the file name and stay-connected flag in module fields, loads or
' saves them via the registry, imports or exports them as XML, and holds one shared connection
' that MDBExecuteLog creates on first use. Each check name maps to its own table; an insert that
' fails with one particular error code creates that table and retries, and the connection is
' closed after each insert unless stay-connected is set.
Option Explicit On
Imports System.Xml
Imports System.Data.OleDb


Module Generic
    Public Function TextFileLogging(ByVal MessageString As String)
        Try
            Dim o As Object
            Dim fso As Object
            fso = CreateObject("Scripting.FileSystemObject")
            ' Mode 8 appends and True creates the file when absent, so every call adds one
            ' timestamped entry and a separator line; any exception is swallowed, so logging
            ' failures never reach the caller.
            o = fso.OpenTextFile(System.AppDomain.CurrentDomain.BaseDirectory + "\log.txt", 8, True) ' 8 = Append, True=Create if not there.
            o.writeline(Now() & vbCrLf & "DBLogging: " & MessageString & vbCrLf & "-------------------------")
            o.Close()
        Catch ex As Exception

        End Try
    End Function
    ' ========================================================================
    ' reg.bas
    '
    ' Registry functions
    ' ========================================================================


    Public Function WriteStringValue(ByVal KeyName As String, ByVal KeyValue As String) As Boolean
        ' ......................................................................
        ' Writes a string KeyValue to KeyName. If it doesn't exist, it will be
        ' created.
        ' ......................................................................
        Dim oShell As Object
        ' rv starts True and is cleared only when CreateObject or RegWrite throws, which is also
        ' logged with the key name.
        Dim rv As Boolean = True
        Try
            oShell = CreateObject("Wscript.Shell")
            oShell.RegWrite(KeyName, KeyValue, "REG_SZ")
        Catch ex As Exception
            rv = False
            TextFileLogging("Failed to Write registry value: " & KeyName)
        End Try
        Return rv
    End Function

    ''' <summary>
    ''' KeyValue is ByRef: on success it receives the registry value and True is returned; on
    ''' failure it keeps its previous value, the key is logged, and False is returned.
    ''' </summary>
    Public Function ReadValue(ByVal KeyName As String, ByRef KeyValue As String) As Boolean
        ' ......................................................................
        ' Gets the string value of KeyName, in the name of "value". It's is
        ' passed back to the calling routine in "value"
        ' ......................................................................
        Dim rv As Boolean = False
        Dim oShell As Object
        Try
            oShell = CreateObject("Wscript.Shell")
            KeyValue = oShell.RegRead(KeyName)
            rv = True
        Catch ex As Exception
            TextFileLogging("Failed to Read registry value: " & KeyName)
        End Try
        Return rv
    End Function

    Public Function SearchParameter(ByVal Doc As XmlDocument, ByVal ParameterName As String) As String
        'Return the value of a searched parameter
        Dim nodList As XmlNode
        Try
            ' A missing node makes SelectSingleNode return Nothing, reading InnerText then throws,
            ' and the caller gets the "**Error**" marker after a message box.
            nodList = Doc.SelectSingleNode("//DBLogging/" & ParameterName)
            Return nodList.InnerText
        Catch e As Exception
            MsgBox("Failed importing parameter: " & ParameterName & vbCrLf & e.ToString, MsgBoxStyle.Exclamation, "HealthMonitor")
            ' MDBImport compares against this exact string to detect a missing parameter.
            Return "**Error**"
        End Try
    End Function

    Public Function SearchParameterArray(ByVal Doc As XmlDocument, ByVal ParameterName As String) As String()
        'Return the value of a searched parameter/s as array
        Dim nodList As XmlNode
        Dim nodeList As XmlNodeList
        Dim Parameters As String

        Try
            Parameters = ""
            nodeList = Doc.SelectNodes("//DBLogging/" & ParameterName)
            For Each nodList In nodeList
                ' Inner texts are joined with ';' and split again later, so a value that itself
                ' contains ';' comes back as several elements.
                Parameters = Parameters & nodList.InnerText & ";"
            Next nodList
            If Parameters <> "" Then
                ' The trailing separator is removed first so no empty last element appears; nodes
                ' "a" and "b;c" give "a;b;c;", then "a;b;c", then three elements.
                Parameters = Parameters.Remove(Parameters.Length - 1, 1)
                Return Parameters.Split(";"c)
            Else
                ' An empty array comes back only when no node matches; one node with empty text
                ' yields a single empty string.
                Return Array.CreateInstance(GetType(String), 0)
            End If
        Catch e1 As Exception
            ' After the message box the function reaches its end and returns Nothing rather than
            ' an array.
            MsgBox("Error importing parameter:" & ParameterName)
        End Try

    End Function

    ''' <summary>
    ''' The element is created in the parent's owning document and appended as its last child; text
    ''' is set only when innerText is given, so Nothing leaves an empty element.
    ''' </summary>
    Public Function CreateAppendElement(ByVal parentNode As XmlNode, ByVal name As String, Optional ByVal innerText As String = Nothing) As XmlElement ' funzione per creare e aggiungere elementi con inner text
        Dim elem As XmlElement = parentNode.OwnerDocument.CreateElement(name)
        If innerText IsNot Nothing Then
            elem.InnerText = innerText
        End If
        parentNode.AppendChild(elem)
        Return elem
    End Function

End Module

Module MDB
''' <summary>
''' Shared connection reused across MDBExecuteLog calls; it stays Nothing until the first log call
''' creates it.
''' </summary>
Dim MDBConn As OleDbConnection
    Public Priv_MDBFileName As String = ""
    ''' <summary>
    ''' When False, MDBExecuteLog closes the shared connection after each insert.
    ''' </summary>
    Public Priv_MDBStayConnected As Boolean = True
    ''' <summary>
    ''' Holds the text of the latest exception from the database routines; MDBTestConnection
    ''' includes it in its failure message.
    ''' </summary>
    Dim MDBLastLog As String = ""
    Public Function MDBReadValues() As Boolean
        Try

            ' A failed read stops the load at once, so a failed first read leaves both fields
            ' unchanged.
            If Not ReadValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\MDB\FileName", Priv_MDBFileName) Then Return False
            ' The Boolean field passed to the ByRef String parameter is converted to text going in
            ' and the returned text, such as "False", back to Boolean afterwards; text that cannot
            ' convert throws and ends in the Catch, returning False.
            If Not ReadValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\MDB\StayConnected", Priv_MDBStayConnected) Then Return False
            Return True
        Catch ex As Exception
            TextFileLogging(ex.ToString)
            Return False
        End Try
    End Function
    Public Function MDBWriteValues() As Boolean
        Try
            If Not WriteStringValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\MDB\FileName", Priv_MDBFileName) Then Return False
            ' The Boolean flag is stored as its string form, such as "True"; type and enabled are
            ' saved alongside so one call persists the whole configuration.
            If Not WriteStringValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\MDB\StayConnected", Priv_MDBStayConnected) Then Return False
            If Not WriteStringValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\Type", Priv_Type) Then Return False
            If Not WriteStringValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\Enabled", Priv_Enabled) Then Return False
            Return True
        Catch ex As Exception
            TextFileLogging(ex.ToString)
            Return False
        End Try
    End Function

    Public Function MDBImport(ByVal FileName As String, Optional ByVal Simulate As Boolean = False) As Boolean
        Try
            Dim Doc As XmlDocument = New XmlDocument
            Doc.Load(FileName)
            Dim ParamMissing As Boolean = False
            Dim Value As String

            ' Both parameters are probed first so a missing one is reported before any field
            ' changes; fields are assigned only when both exist and Simulate is False.
            Value = SearchParameter(Doc, "MDBFileName") : If Value = "**Error**" Then ParamMissing = True
            Value = SearchParameter(Doc, "MDBStayConnected") : If Value = "**Error**" Then ParamMissing = True

            If Not Simulate And Not ParamMissing Then
                ' The XML text is converted to Boolean here; text that cannot convert throws, the
                ' exception is shown, and the function returns its default False.
                Priv_MDBStayConnected = SearchParameter(Doc, "MDBStayConnected")
                Priv_MDBFileName = SearchParameter(Doc, "MDBFileName")
            End If
            Return Not ParamMissing
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' root is never attached to Doc, so the caller gets a detached element owned by Doc and must
    ''' import it before adding it to another document.
    ''' </summary>
    Public Function MDBExport() As XmlElement
        Try
            Dim Doc As XmlDocument
            Dim root As XmlElement
            Doc = New XmlDocument
            root = Doc.CreateElement("DBLogging")

            CreateAppendElement(root, "DBLoggingEnabled", Priv_Enabled)
            CreateAppendElement(root, "DBLoggingType", Priv_Type)
            CreateAppendElement(root, "MDBFileName", Priv_MDBFileName)
            CreateAppendElement(root, "MDBStayConnected", Priv_MDBStayConnected)
            Return root
        Catch ex As Exception
            ' On error the message is shown and Nothing is returned.
            MsgBox(ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' ADOX Catalog.Create builds an empty database file at dbPath with the Jet provider; failures
    ''' are shown to the user and kept in MDBLastLog.
    ''' </summary>
    Private Sub CreateDB(ByVal dbPath As String)
        Try
            Dim cat As New ADOX.Catalog
            cat.Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & dbPath)
            MsgBox("Database created succesfully !", MsgBoxStyle.Information, "HealthMonitor")
        Catch e As Exception
            MsgBox("Create Database fail" & vbCrLf & e.Message, MsgBoxStyle.Critical, "HealthMonitor Interface")
            MDBLastLog = e.ToString
        End Try
    End Sub
    Private Sub CreateTableSchema(ByVal MDBConn As OleDbConnection, ByVal table_name As String)
        Dim MDBCmd As OleDbCommand = New OleDbCommand

        ' The connection is opened here if needed and left open afterwards.
        If MDBConn.State <> ConnectionState.Open Then MDBConn.Open()

        ' Columns match the INSERT in MDBExecuteLog; table_name sits inside brackets, and
        ' MDBExecuteLog rejects check names containing ']' before they reach here.
        Dim Cmd As String = "CREATE TABLE [" & table_name & "]" & _
                        " ( [ID] int IDENTITY  NOT NULL , [HostName] varchar(64) NOT NULL , [Result] int NOT NULL , [MessageString] varchar(255) NULL , [CheckDate] datetime NOT NULL )"
        Try
            MDBCmd = New OleDbCommand(Cmd, MDBConn)
            MDBCmd.ExecuteNonQuery()
        Catch ex As OleDbException
            TextFileLogging("Failed to create DB Structure" & vbCrLf & ex.Message)
            MDBLastLog = ex.ToString
        End Try
    End Sub
    ''' <summary>
    ''' Any error from Open counts as a missing database. On success the connection is closed again.
    ''' </summary>
    Private Function CheckDBExistance(ByVal MDBConn As OleDbConnection) As Boolean
        Try
            MDBConn.Open()
            MDBConn.Close()
            Return True
        Catch e As Exception
            Return False
        End Try
    End Function

    Private Function ConnectionString() As String
        ' Without a file name a plain message is returned instead of a connection string, so any
        ' open using it fails.
        If Priv_MDBFileName = "" Then Return "Missing File Name"
        Dim Buffer As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=%filename%;"
        ' Example: file C:\data\log.mdb yields the provider string ending in Data
        ' Source=C:\data\log.mdb;.
        Buffer = Replace(Buffer, "%filename%", Priv_MDBFileName)
        Return Buffer
    End Function

    Public Function MDBTestConnection() As String
        Try
            ' Checked before ConnectionString so the caller gets a short status instead of a
            ' failed open.
            If Priv_MDBFileName = "" Then Return "Missing parameters"
            Dim str As String = ConnectionString()
            Dim DBConn As OleDbConnection = New OleDbConnection(str)
            ' Any open failure, not only a missing file, leads to the create prompt.
            If Not CheckDBExistance(DBConn) Then
                If MsgBox("Database doesn't exist, do you want to create it now ?", MsgBoxStyle.YesNo, "HealthMonitor") = MsgBoxResult.Yes Then
                    ' CreateDB reports its own success or failure in a message box.
                    CreateDB(Priv_MDBFileName)
                    DBConn.Close()
                    Return "DB Created"
                Else
                    DBConn.Close()
                    Return "DB Missing"
                End If
            Else
                Return "Test connection completed succesfully"
            End If
        Catch ex As OleDbException
            MDBLastLog = ex.ToString

            Return "Connection failed" & vbCrLf & MDBLastLog
        End Try
    End Function

    Public Sub StartConn()
        Try
            ' Setting ConnectionString requires MDBConn to exist and be closed; a call while it is
            ' Nothing ends in the Catch.
            MDBConn.ConnectionString = ConnectionString()
            MDBConn.Open()
        Catch e As Exception
            TextFileLogging(e.ToString)
            MDBLastLog = e.ToString
        End Try
    End Sub
    Public Sub StopConn()
        Try
            ' Only an open connection is closed, so a call on a closed connection does nothing.
            If MDBConn.State = ConnectionState.Open Then MDBConn.Close()
        Catch e As Exception
            TextFileLogging(e.ToString)
            MDBLastLog = e.ToString
        End Try
    End Sub
    Public Sub MDBExecuteLog(ByVal Hostname As String, ByVal CheckName As String, ByVal Result As Integer, ByVal MessageString As String)
        Dim MDBCmd As OleDbCommand
        Dim str As String = ""

        Try
            ' Host names must be 1 to 64 characters to fit the varchar(64) column; single quotes
            ' are then removed, so "O'Host" is stored as "OHost".
            If Hostname = "" Or Len(Hostname) > 64 Then
                TextFileLogging("HostName parameter is invalid")
                Exit Sub
            Else
                Hostname = Replace(Hostname, "'", "") ' fix input Hostname for SQL query
            End If

            ' The check name becomes a bracketed table name in the SQL text, so it must be 1 to 25
            ' characters with no quote, '#', space, '*', ';' or ']'; any nonzero InStr position
            ' counts as True in the Or chain.
            If (CheckName = "" Or Len(CheckName) > 25) Or InStr(CheckName, "'") Or InStr(CheckName, "#") Or InStr(CheckName, " ") Or InStr(CheckName, "*") Or InStr(CheckName, ";") Or InStr(CheckName, "]") Then
                TextFileLogging("CheckName parameter is invalid")
                Exit Sub
            End If

            ' Messages are cut to 255 characters before quotes are stripped, so stored text can
            ' end up shorter than 255.
            If Len(MessageString) > 255 Then MessageString = Left(MessageString, 255) ' truncate messagestring if its too long.
            MessageString = Replace(MessageString, "'", "")

            ' The three ? markers are bound by position in the order the parameters are added
            ' below; CheckDate comes from the database's NOW.
            str = "INSERT INTO [" & CheckName & "]([HostName], [Result], [MessageString], [CheckDate]) VALUES(?, ?, ?,  NOW )"

            'Create Connection (if needed)
            If MDBConn Is Nothing Then
                ' The first call creates the shared connection from the current file name; later
                ' calls reopen it through StartConn after StopConn closed it.
                MDBConn = New OleDbConnection(ConnectionString)
                MDBConn.Open()
            Else
                If MDBConn.State <> ConnectionState.Open Then StartConn()
            End If

            MDBCmd = New OleDbCommand(str, MDBConn)
            MDBCmd.Parameters.AddWithValue("@HostName", Hostname)
            MDBCmd.Parameters.AddWithValue("@Result", Result)
            ' A Nothing message is bound as an empty string.
            MDBCmd.Parameters.AddWithValue("@MessageString", If(MessageString, ""))
            Try

                MDBCmd.ExecuteNonQuery()

            Catch ex As OleDbException
                ' For this error code the table for CheckName is created and the same command,
                ' parameters still attached, runs once more; any other OLE DB error is only
                ' logged.
                If ex.ErrorCode = -2147217865 Then
                    CreateTableSchema(MDBConn, CheckName)
                    If str <> "" Then

                        Try
                            MDBCmd.CommandText = str
                            MDBCmd.ExecuteNonQuery()
                        Catch e As Exception
                            TextFileLogging(e.ToString)
                        End Try
                    End If
                Else
                    TextFileLogging(ex.ToString)
                End If
            End Try
            ' Disposing the command leaves the shared connection open; it is closed only when
            ' StayConnected is False.
            MDBCmd.Dispose()
            If Not Priv_MDBStayConnected Then StopConn()

        Catch ex As Exception
            TextFileLogging(ex.ToString)
            MDBLastLog = ex.ToString
        End Try
    End Sub
End Module
