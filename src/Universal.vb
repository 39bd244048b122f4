' Keeps one process-wide database-logging setting, an enabled flag and a backend type string, and
' routes configuration, logging, XML import and export, and registry persistence to backend
' routines chosen by that type. The two values live in the Universal_Private module, so every
' Universal instance shares them. The constructor loads them from the registry. Log,
' ImportParameters and ExportParameters dispatch on the current type, and ReadValues and
' WriteValues handle the shared pair before delegating to the matching backend's registry routine.
Option Explicit On

Imports System
Imports Microsoft.Win32
Imports System.Collections
Imports System.Xml
Imports PluginMGMT

Public Class Universal
    Public ReadOnly Property Enabled() As Boolean
        Get
            Return Priv_Enabled
        End Get
    End Property
    Public ReadOnly Property type() As String
        Get
            Return Priv_Type
        End Get
    End Property
    ''' <summary>
    ''' Any failure in ReadValues, including a backend's own read, leaves logging disabled with type
    ''' None.
    ''' </summary>
    Public Sub New()
        If Not ReadValues() Then
            Priv_Enabled = False
            Priv_Type = "None"
        End If
    End Sub
    ''' <summary>
    ''' Choosing "None" asks for confirmation only when a backend is configured. Confirming clears
    ''' both shared values and writes them to the registry, and they take effect after a service
    ''' restart. Any other named type opens that backend's settings form modally.
    ''' </summary>
    Public Sub Configure(ByVal Type As String)
        Select Case Type
            Case "None"
                If Priv_Type = "None" Then
                    MsgBox("There is nothing to configure...", MsgBoxStyle.Exclamation, "HealthMonitor")
                    Exit Sub
                End If
                If (MsgBox("Do you want to disable DBLogging ?", MsgBoxStyle.YesNo, "HealthMonitor") = MsgBoxResult.Yes) Then
                    Priv_Enabled = False
                    Priv_Type = "None"
                    WriteValues()
                    MsgBox("Database logging disabled" + Chr(13) + Chr(10) + "in order to apply settings restart the service !", MsgBoxStyle.Information, "HealthMonitor")
                End If
            Case "MSSQL"
                Dim MSSQL As New MSSQLForm
                MSSQL.ShowDialog()
            Case "MySQL"
                Dim MySQL As New MySQLForm
                MySQL.ShowDialog()
            Case "MDB"
                Dim MDB As New MDBFrm
                MDB.ShowDialog()
            Case "Oracle"
        End Select
    End Sub
    Public Sub Log(ByVal Hostname As String, ByVal CheckName As String, ByVal Result As Integer, ByVal MessageString As String, ByVal LogValues(,) As String)
        ' When logging is disabled the entry is dropped before any backend is touched.
        If Not Priv_Enabled Then Exit Sub
        Select Case Priv_Type
            Case "MSSQL"
                MSSQLExecuteLog(Hostname, CheckName, Result, MessageString, LogValues)
            Case "MySQL"
                MySQLExecuteLog(Hostname, CheckName, Result, MessageString, LogValues)
            Case "MDB"
                ' The MDB backend is not given the LogValues table.
                MDBExecuteLog(Hostname, CheckName, Result, MessageString)
            Case "Oracle"
        End Select
    End Sub
    ''' <summary>
    ''' Simulate reads the file without changing the shared values or the registry, and the result
    ''' comes from the backend's own import.
    ''' </summary>
    Public Function ImportParameters(ByVal FileName As String, Optional ByVal Simulate As Boolean = False) As Boolean
        Try
            Dim xmldoc As New XmlDocument()
            xmldoc.Load(FileName)
            Dim Errors As Boolean = False
            If SearchParameter(xmldoc, "DBLoggingEnabled") = "**Error**" Then Errors = True
            If SearchParameter(xmldoc, "DBLoggingType") = "**Error**" Then Errors = True
            ' Both elements must be readable before either value is replaced, so a file missing
            ' one of them leaves the pair unchanged.
            If (Not Simulate) And (Not Errors) Then
                Priv_Enabled = CBool(SearchParameter(xmldoc, "DBLoggingEnabled"))
                Priv_Type = SearchParameter(xmldoc, "DBLoggingType")
            End If
        Catch ex As Exception
            ' A load or conversion failure is only shown, and the backend step below still runs
            ' with the unchanged type.
            MsgBox(ex.ToString)
        End Try
        ' Dispatch uses the type just imported, or the previous one when Simulate was set or the
        ' file was rejected. For example, with Simulate True and type "MySQL", only
        ' MySQLImport(FileName, True) runs and nothing is persisted. A real, successful import
        ' writes only that backend's registry values, not the shared flag and type.
        Select Case Priv_Type
            Case "MSSQL"
                ' Only the MSSQL, MySQL and MDB branches assign a result; every other type returns
                ' the Boolean default, False.
                ImportParameters = MSSQLImport(FileName, Simulate)
                If (Not Simulate) And ImportParameters Then
                    MSSQLWriteValues()
                End If
            Case "MySQL"
                ImportParameters = MySQLImport(FileName, Simulate)
                If (Not Simulate) And ImportParameters Then
                    MySQLWriteValues()
                End If
            Case "MDB"
                ImportParameters = MDBImport(FileName, Simulate)
                If (Not Simulate) And ImportParameters Then
                    MDBWriteValues()
                End If
            Case "Oracle"
        End Select
    End Function
    Public Function ExportParameters() As XmlElement
        Select Case Priv_Type
            Case "MSSQL"
                Return MSSQLExport()
            Case "MySQL"
                Return MySQLExport()
            Case "MDB"
                Return MDBExport()
            Case "Oracle"
            ' "None" and any unknown type export only the enabled flag and the type.
            Case Else
                Return NoneExport()
        End Select
    End Function
End Class

''' <summary>
''' These module-level fields are shared by every Universal instance in the process.
''' </summary>
Friend Module Universal_Private
    Public Priv_Enabled As Boolean = False
    Public Priv_Type As String = "None"

#Region "Registry"
    Public Function ReadValues() As Boolean
        Try
            ' Both shared values must be read before dispatch, and a failed read returns False
            ' without consulting any backend.
            If Not Generic.ReadValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\Type", Priv_Type) Then ReadValues = False : Exit Function
            If Not Generic.ReadValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\Enabled", Priv_Enabled) Then ReadValues = False : Exit Function
            Select Case Priv_Type
                ' Type None forces the flag off even when the registry stores it as enabled.
                Case "None"
                    Priv_Enabled = False
                    ReadValues = True
                    Exit Function
                Case "MSSQL"
                    ReadValues = MSSQLReadValues()
                    Exit Function
                Case "MySQL"
                    ReadValues = MySQLReadValues()
                    Exit Function
                Case "MDB"
                    ReadValues = MDBReadValues()
                    Exit Function
                Case "Oracle"
                    Exit Function
            End Select
        Catch ex As Exception
            ' Exceptions here go to the text log rather than a message box, and the read reports
            ' failure.
            Generic.TextFileLogging(ex.ToString)
            ReadValues = False
        End Try
    End Function
    Public Function WriteValues() As Boolean
        Try
            If Not Generic.WriteStringValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\Type", Priv_Type) Then WriteValues = False : Exit Function
            ' The flag is stored as the string form of the Boolean, "True" or "False".
            If Not Generic.WriteStringValue("HKLM\SOFTWARE\HealthMonitor\DBLogging\Enabled", CStr(Priv_Enabled)) Then WriteValues = False : Exit Function
            ' Type None stores nothing beyond the two shared values.
            Select Case Priv_Type
                Case "None"
                    WriteValues = True
                    Exit Function
                Case "MSSQL"
                    WriteValues = MSSQLWriteValues()
                    Exit Function
                Case "MySQL"
                    WriteValues = MySQLWriteValues()
                    Exit Function
                Case "MDB"
                    WriteValues = MDBWriteValues()
                    Exit Function
                Case "Oracle"
                    Exit Function
            End Select
        Catch ex As Exception
            Generic.TextFileLogging(ex.ToString)
            WriteValues = False
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Builds a DBLogging element holding the flag and the type as child elements. The element
    ''' belongs to a new XmlDocument, so a caller placing it in another document must import it
    ''' first. If an exception occurs, the message is shown and Nothing is returned.
    ''' </summary>
    Public Function NoneExport() As XmlElement
        Try
            Dim xmldoc As New XmlDocument()
            Dim xmlelem As XmlElement
            xmlelem = xmldoc.CreateElement("DBLogging")
            Generic.CreateAppendElement(xmlelem, "DBLoggingEnabled", CStr(Priv_Enabled))
            Generic.CreateAppendElement(xmlelem, "DBLoggingType", Priv_Type)
            NoneExport = xmlelem
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Function
End Module
