' Part of the SQL Server stand-in (see TdsServer.vb): databases and tables kept in memory, and the
' statements that DBLogging's MSSQL module sends: USE, CREATE DATABASE, CREATE TABLE, INSERT, and
' the UPDATE that marks rows recovered. Names compare without regard to case, as SQL Server's do.
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>A SQL Server error: its number and message go back to the client.</summary>
Public Class SqlError
    Inherits Exception
    Public ReadOnly Number As Integer

    Public Sub New(ByVal Number As Integer, ByVal Message As String)
        MyBase.New(Message)
        Me.Number = Number
    End Sub
End Class

Friend Class Column
    Public Name As String
    Public Identity As Boolean
    Public DefaultValue As Object
End Class

Friend Class Table
    Public ReadOnly Columns As New List(Of Column)
    Public ReadOnly Rows As New List(Of Dictionary(Of String, Object))
    Public NextIdentity As Integer = 1
End Class

Friend Class SqlEngine
    Private Const Name As String = "(?:\[(?:[^\]]|\]\])+\]|\w+)"
    Private ReadOnly Databases As New Dictionary(Of String, Dictionary(Of String, Table))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Output As TextWriter

    Public Sub New(ByVal Output As TextWriter)
        Me.Output = Output
        Databases("master") = New Dictionary(Of String, Table)(StringComparer.OrdinalIgnoreCase)
    End Sub

    ''' <summary>Runs one statement; gives the rows it touched, or -1 where it touches none.</summary>
    Public Function Execute(ByVal Statement As String, ByVal Parameters As Dictionary(Of String, Object), ByRef Database As String) As Integer
        SyncLock Databases
            Output.WriteLine(Statement.Trim() & String.Concat(Parameters.Select(Function(P) vbLf & "    " & P.Key & " = " & Literal(P.Value))))
            Try
                Dim Count As Integer = Run(Statement.Trim(), Parameters, Database)
                If Count >= 0 Then Output.WriteLine("(" & Count & If(Count = 1, " row", " rows") & " affected)")
                Return Count
            Catch ex As SqlError
                Output.WriteLine("Msg " & ex.Number & ": " & ex.Message)
                Throw
            End Try
        End SyncLock
    End Function

    Private Function Run(ByVal Sql As String, ByVal Parameters As Dictionary(Of String, Object), ByRef Database As String) As Integer
        Const Options As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
        Dim Target As String = "(?<name>" & Name & "(?:\s*\.\s*" & Name & ")*)"
        Dim M As Match = Regex.Match(Sql, "^USE\s+(?<db>" & Name & ")$", Options)
        If M.Success Then
            Database = Unquote(M.Groups("db").Value)
            Tables(Database)
            Return -1
        End If
        M = Regex.Match(Sql, "^CREATE\s+DATABASE\s+(?<db>" & Name & ")$", Options)
        If M.Success Then
            Dim NewName As String = Unquote(M.Groups("db").Value)
            If Databases.ContainsKey(NewName) Then Throw New SqlError(1801, "Database '" & NewName & "' already exists. Choose a different database name.")
            Databases(NewName) = New Dictionary(Of String, Table)(StringComparer.OrdinalIgnoreCase)
            Return -1
        End If
        M = Regex.Match(Sql, "^CREATE\s+TABLE\s+" & Target & "\s*\((?<columns>.*)\)(?:\s*ON\s+\[PRIMARY\])?$", Options)
        If M.Success Then
            Dim Parts() As String = NameParts(M.Groups("name").Value)
            ' The schema part of a two- or three-part name is dropped here and in FindTable, so
            ' every table sits in one namespace per database, unlike SQL Server, where the schema
            ' picks where the table lives.
            Dim Owner As Dictionary(Of String, Table) = Tables(If(Parts.Length = 3, Parts(0), Database))
            Dim TableName As String = Parts.Last()
            If Owner.ContainsKey(TableName) Then Throw New SqlError(2714, "There is already an object named '" & TableName & "' in the database.")
            Dim NewTable As New Table
            For Each Definition As String In SplitList(M.Groups("columns").Value)
                ' The DEFAULT expression is evaluated once, when the table is created, so DEFAULT
                ' (GETDATE()) gives every later row the creation time, whereas SQL Server
                ' evaluates it for each inserted row.
                Dim DefaultMatch As Match = Regex.Match(Definition, "DEFAULT\s*\(+(?<value>[^()]*)\)+", Options)
                ' Types, NULL rules and constraints in the definition are dropped and only the
                ' name, IDENTITY and DEFAULT are kept, so any value is stored as given, unlike SQL
                ' Server, which checks and converts it.
                NewTable.Columns.Add(New Column With {
                    .Name = Unquote(Regex.Match(Definition, Name).Value),
                    .Identity = Regex.IsMatch(Definition, "\bIDENTITY\b", Options),
                    .DefaultValue = If(DefaultMatch.Success, Evaluate(DefaultMatch.Groups("value").Value, Parameters), Nothing)})
            Next
            Owner(TableName) = NewTable
            Return -1
        End If
        M = Regex.Match(Sql, "^INSERT\s+INTO\s+" & Target & "\s*\((?<columns>[^)]*)\)\s*VALUES\s*\((?<values>.*)\)$", Options)
        If M.Success Then
            Dim Into As Table = FindTable(M.Groups("name").Value, Database)
            Dim Names As List(Of String) = SplitList(M.Groups("columns").Value).Select(AddressOf Unquote).ToList()
            Dim Values As List(Of String) = SplitList(M.Groups("values").Value)
            ' Too few values also gives error 109 here, while SQL Server reports error 110 for
            ' that case.
            If Names.Count <> Values.Count Then Throw New SqlError(109, "There are more columns in the INSERT statement than values specified in the VALUES clause.")
            Dim Row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each Field As Column In Into.Columns
                Row(Field.Name) = Field.DefaultValue
                If Field.Identity Then Row(Field.Name) = Into.NextIdentity : Into.NextIdentity += 1
            Next
            For Index As Integer = 0 To Names.Count - 1
                ' A value given for an IDENTITY column replaces the generated one, where SQL
                ' Server rejects it unless IDENTITY_INSERT is on.
                Row(FindColumn(Into, Names(Index))) = Evaluate(Values(Index), Parameters)
            Next
            Into.Rows.Add(Row)
            Return 1
        End If
        M = Regex.Match(Sql, "^UPDATE\s+" & Target & "\s+SET\s+(?<set>.*?)\s+WHERE\s+(?<where>.*)$", Options)
        If M.Success Then
            Dim Updated As Table = FindTable(M.Groups("name").Value, Database)
            ' WHERE is read only as column = value tests joined by AND, where SQL Server takes any
            ' search condition.
            Dim Conditions = Regex.Split(M.Groups("where").Value, "\s+AND\s+", Options).Select(Function(Text) Assignment(Updated, Text, Parameters)).ToList()
            Dim Changes = SplitList(M.Groups("set").Value).Select(Function(Text) Assignment(Updated, Text, Parameters)).ToList()
            Dim Count As Integer = 0
            For Each Row In Updated.Rows.Where(Function(R) Conditions.All(Function(C) Same(R(C.Key), C.Value))).ToList()
                For Each Change In Changes
                    Row(Change.Key) = Change.Value
                Next
                Count += 1
            Next
            Return Count
        End If
        ' Any other statement, even one SQL Server would run, fails with error 102.
        Throw New SqlError(102, "Incorrect syntax near '" & Sql.Split(" "c)(0) & "'.")
    End Function

    Private Function Tables(ByVal Database As String) As Dictionary(Of String, Table)
        If Not Databases.ContainsKey(Database) Then Throw New SqlError(911, "Database '" & Database & "' does not exist. Make sure that the name is entered correctly.")
        Return Databases(Database)
    End Function

    ''' <summary>[db].[schema].[table], [schema].[table] or [table]; the schema is always dbo.</summary>
    Private Function FindTable(ByVal Target As String, ByVal Database As String) As Table
        Dim Parts() As String = NameParts(Target)
        Dim Owner As Dictionary(Of String, Table) = Tables(If(Parts.Length = 3, Parts(0), Database))
        If Not Owner.ContainsKey(Parts.Last()) Then Throw New SqlError(208, "Invalid object name '" & Target & "'.")
        Return Owner(Parts.Last())
    End Function

    Private Function FindColumn(ByVal Owner As Table, ByVal ColumnName As String) As String
        Dim Found As Column = Owner.Columns.FirstOrDefault(Function(C) String.Equals(C.Name, ColumnName, StringComparison.OrdinalIgnoreCase))
        If Found Is Nothing Then Throw New SqlError(207, "Invalid column name '" & ColumnName & "'.")
        Return Found.Name
    End Function

    ''' <summary>"[column] = value", as in SET and WHERE.</summary>
    Private Function Assignment(ByVal Owner As Table, ByVal Text As String, ByVal Parameters As Dictionary(Of String, Object)) As KeyValuePair(Of String, Object)
        Dim Equal As Integer = Text.IndexOf("="c)
        Return New KeyValuePair(Of String, Object)(FindColumn(Owner, Unquote(Text.Substring(0, Equal).Trim())), Evaluate(Text.Substring(Equal + 1), Parameters))
    End Function

    Private Shared Function Evaluate(ByVal Expression As String, ByVal Parameters As Dictionary(Of String, Object)) As Object
        Dim Text As String = Expression.Trim()
        If Text.StartsWith("@") Then
            If Not Parameters.ContainsKey(Text) Then Throw New SqlError(137, "Must declare the scalar variable """ & Text & """.")
            Return Parameters(Text)
        End If
        If Text.Equals("GETDATE()", StringComparison.OrdinalIgnoreCase) Then Return DateTime.Now
        If Text.Equals("NULL", StringComparison.OrdinalIgnoreCase) Then Return Nothing
        Dim Quoted As Match = Regex.Match(Text, "^N?'(?<text>(?:[^']|'')*)'$")
        If Quoted.Success Then Return Quoted.Groups("text").Value.Replace("''", "'")
        Dim Value As Integer
        ' Only whole-number literals are read; decimal, date or binary literals that SQL Server
        ' accepts fail with error 102.
        If Integer.TryParse(Text, Value) Then Return Value
        Throw New SqlError(102, "Incorrect syntax near '" & Text & "'.")
    End Function

    ''' <summary>SQL equality: NULL equals nothing, text compares without regard to case.</summary>
    Private Shared Function Same(ByVal Left As Object, ByVal Right As Object) As Boolean
        If Left Is Nothing Or Right Is Nothing Then Return False
        If TypeOf Left Is String Or TypeOf Right Is String Then Return String.Equals(CStr(Left), CStr(Right), StringComparison.OrdinalIgnoreCase)
        Return Convert.ToDecimal(Left) = Convert.ToDecimal(Right)
    End Function

    Private Shared Function Literal(ByVal Value As Object) As String
        If Value Is Nothing Then Return "NULL"
        If TypeOf Value Is String Then Return "N'" & CStr(Value).Replace("'", "''") & "'"
        Return CStr(Value)
    End Function

    Private Shared Function NameParts(ByVal Target As String) As String()
        Return Regex.Matches(Target, Name).Cast(Of Match)().Select(Function(Part) Unquote(Part.Value)).ToArray()
    End Function

    Private Shared Function Unquote(ByVal Identifier As String) As String
        Dim Text As String = Identifier.Trim()
        If Text.StartsWith("[") Then Return Text.Substring(1, Text.Length - 2).Replace("]]", "]")
        Return Text
    End Function

    ''' <summary>Splits a list at the commas outside parentheses and quotes.</summary>
    Private Shared Function SplitList(ByVal Text As String) As List(Of String)
        Dim Items As New List(Of String)
        Dim Depth As Integer = 0, Quoted As Boolean = False, Start As Integer = 0
        For Index As Integer = 0 To Text.Length - 1
            Select Case Text(Index)
                Case "'"c : Quoted = Not Quoted
                Case "("c : If Not Quoted Then Depth += 1
                Case ")"c : If Not Quoted Then Depth -= 1
                Case ","c
                    If Not Quoted And Depth = 0 Then Items.Add(Text.Substring(Start, Index - Start).Trim()) : Start = Index + 1
            End Select
        Next
        Items.Add(Text.Substring(Start).Trim())
        Return Items.Where(Function(Item) Item <> "").ToList()
    End Function
End Class
