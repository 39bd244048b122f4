' Stand-in for Microsoft SQL Server, which can't be had here: a small TDS server on 127.0.0.1 that
' speaks enough of the protocol for System.Data.SqlClient under Mono (PRELOGIN without encryption,
' LOGIN7 with a SQL login, SQL batches and sp_executesql RPCs with nvarchar and int parameters), and
' runs the statements of DBLogging's MSSQL module on databases kept in memory (SqlEngine.vb).
' It prints each statement it runs, with its parameter values and its result.
' Start: mono MSSQLServer.exe PORT LOGIN PASSWORD
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Module Program
    Sub Main(ByVal Args() As String)
        Dim Server As New TdsServer(CInt(Args(0)), Args(1), Args(2), Console.Out)
        Console.WriteLine("Listening on 127.0.0.1," & Server.Port)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module

Public Class TdsServer
    Private ReadOnly Listener As TcpListener
    Private ReadOnly Login, Password As String
    Private ReadOnly Engine As SqlEngine

    ''' <summary>Starts listening on 127.0.0.1; port 0 takes a free one, which Port then tells.</summary>
    Public Sub New(ByVal Port As Integer, ByVal Login As String, ByVal Password As String, ByVal Output As TextWriter)
        Me.Login = Login
        Me.Password = Password
        Engine = New SqlEngine(Output)
        Listener = New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Dim Accepting As New Threading.Thread(AddressOf Accept) With {.IsBackground = True}
        Accepting.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(Listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Private Sub Accept()
        Do
            Dim Client As TcpClient = Listener.AcceptTcpClient()
            Dim Session As New Threading.Thread(Sub() Serve(Client)) With {.IsBackground = True}
            Session.Start()
        Loop
    End Sub

    Private Sub Serve(ByVal Client As TcpClient)
        Dim Database As String = "master"
        Using Client
            Dim Stream As NetworkStream = Client.GetStream()
            Try
                Do
                    Dim Type As Byte
                    Dim Body() As Byte = ReadMessage(Stream, Type)
                    Dim Reply As New TokenWriter
                    Select Case Type
                        Case &H12 ' PRELOGIN
                            Reply.PreLogin()
                        Case &H10 ' LOGIN7
                            Dim User As String = LoginField(Body, 40, False)
                            If User <> Login Or LoginField(Body, 44, True) <> Password Then
                                Reply.SqlError(18456, 14, "Login failed for user '" & User & "'.")
                                Reply.Done(&HFD, &H2, 0)
                                Send(Stream, Reply)
                                Return
                            End If
                            Reply.LoginAck()
                        Case &H1 ' SQL batch
                            Run(Reply, UnicodeAt(Body, HeadersLength(Body), Body.Length - HeadersLength(Body)), New Dictionary(Of String, Object), Database, &HFD)
                        Case &H3 ' RPC: sp_executesql
                            Dim Parameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                            Dim Statement As String = ReadRpc(Body, Parameters)
                            Run(Reply, Statement, Parameters, Database, &HFE)
                        Case &H6 ' attention
                            Reply.Done(&HFD, &H20, 0)
                        Case Else
                            Return
                    End Select
                    Send(Stream, Reply)
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ''' <summary>A batch ends in DONE; an RPC in DONEINPROC, RETURNSTATUS and DONEPROC.</summary>
    Private Sub Run(ByVal Reply As TokenWriter, ByVal Statement As String, ByVal Parameters As Dictionary(Of String, Object), ByRef Database As String, ByVal DoneToken As Byte)
        Try
            Dim Count As Integer = Engine.Execute(Statement, Parameters, Database)
            Dim Status As UShort = If(Count >= 0, &H10US, 0US)
            If DoneToken = &HFE Then
                Reply.Done(&HFF, Status, Math.Max(Count, 0))
                Reply.ReturnStatus()
                Reply.Done(&HFE, 0, 0)
            Else
                Reply.Done(&HFD, Status, Math.Max(Count, 0))
            End If
        Catch ex As SqlError
            Reply.SqlError(ex.Number, 16, ex.Message)
            Reply.Done(DoneToken, &H2, 0)
        End Try
    End Sub

    ''' <summary>Reads the packets of one message up to the one marked end of message.</summary>
    Private Shared Function ReadMessage(ByVal Stream As Stream, ByRef Type As Byte) As Byte()
        Dim Message As New MemoryStream
        Do
            Dim Header() As Byte = ReadExactly(Stream, 8)
            Type = Header(0)
            Message.Write(ReadExactly(Stream, Header(2) * 256 + Header(3) - 8), 0, Header(2) * 256 + Header(3) - 8)
            If (Header(1) And 1) = 1 Then Return Message.ToArray()
        Loop
    End Function

    Private Shared Function ReadExactly(ByVal Stream As Stream, ByVal Count As Integer) As Byte()
        Dim Buffer(Count - 1) As Byte
        Dim Done As Integer = 0
        While Done < Count
            Dim Read As Integer = Stream.Read(Buffer, Done, Count - Done)
            If Read = 0 Then Throw New EndOfStreamException()
            Done += Read
        End While
        Return Buffer
    End Function

    Private Shared Sub Send(ByVal Stream As Stream, ByVal Reply As TokenWriter)
        Dim Body() As Byte = Reply.ToArray()
        Dim Packet(Body.Length + 7) As Byte
        Packet(0) = &H4 ' tabular result
        Packet(1) = &H1 ' end of message
        Packet(2) = CByte(Packet.Length >> 8)
        Packet(3) = CByte(Packet.Length And &HFF)
        Packet(6) = 1
        Array.Copy(Body, 0, Packet, 8, Body.Length)
        Stream.Write(Packet, 0, Packet.Length)
    End Sub

    ''' <summary>A LOGIN7 string by its offset and length pair; the password is obfuscated by the protocol.</summary>
    Private Shared Function LoginField(ByVal Body() As Byte, ByVal Pair As Integer, ByVal Obfuscated As Boolean) As String
        Dim Offset As Integer = BitConverter.ToUInt16(Body, Pair)
        Dim Bytes(BitConverter.ToUInt16(Body, Pair + 2) * 2 - 1) As Byte
        Array.Copy(Body, Offset, Bytes, 0, Bytes.Length)
        If Obfuscated Then
            For Index As Integer = 0 To Bytes.Length - 1
                Dim Value As Integer = Bytes(Index) Xor &HA5
                Bytes(Index) = CByte(((Value << 4) Or (Value >> 4)) And &HFF)
            Next
        End If
        Return Encoding.Unicode.GetString(Bytes)
    End Function

    Private Shared Function HeadersLength(ByVal Body() As Byte) As Integer
        Return CInt(BitConverter.ToUInt32(Body, 0))
    End Function

    Private Shared Function UnicodeAt(ByVal Body() As Byte, ByVal Offset As Integer, ByVal Length As Integer) As String
        Return Encoding.Unicode.GetString(Body, Offset, Length)
    End Function

    ''' <summary>
    ''' Reads an sp_executesql call: the statement, the parameter list, then the named values.
    ''' </summary>
    Private Shared Function ReadRpc(ByVal Body() As Byte, ByVal Parameters As Dictionary(Of String, Object)) As String
        Dim Position As Integer = HeadersLength(Body)
        Dim NameLength As Integer = BitConverter.ToUInt16(Body, Position)
        Position += If(NameLength = &HFFFF, 4, 2 + NameLength * 2) + 2 ' procedure id or name, then option flags
        Dim Values As New List(Of Object)
        While Position < Body.Length
            Dim Name As String = UnicodeAt(Body, Position + 1, Body(Position) * 2)
            Position += 1 + Body(Position) * 2 + 1 ' name, then status flags
            Dim Value As Object = ReadValue(Body, Position)
            If Values.Count >= 2 Then Parameters(Name) = Value
            Values.Add(Value)
        End While
        Return CStr(Values(0))
    End Function

    Private Shared Function ReadValue(ByVal Body() As Byte, ByRef Position As Integer) As Object
        Dim Type As Byte = Body(Position)
        Select Case Type
            Case &HE7, &HEF ' NVARCHAR, NCHAR: max length, collation, length, UTF-16
                Position += 1 + 2 + 5
                Dim Length As Integer = BitConverter.ToUInt16(Body, Position)
                Position += 2
                If Length = &HFFFF Then Return Nothing
                Position += Length
                Return UnicodeAt(Body, Position - Length, Length)
            Case &H26 ' INTN: max length, length, little-endian integer
                Dim Length As Integer = Body(Position + 2)
                Position += 3 + Length
                Select Case Length
                    Case 0 : Return Nothing
                    Case 1 : Return CInt(Body(Position - 1))
                    Case 2 : Return CInt(BitConverter.ToInt16(Body, Position - 2))
                    Case 4 : Return BitConverter.ToInt32(Body, Position - 4)
                    Case Else : Return BitConverter.ToInt64(Body, Position - 8)
                End Select
        End Select
        Throw New NotSupportedException("Parameter type " & Type)
    End Function
End Class

''' <summary>Builds the tokens of one reply.</summary>
Friend Class TokenWriter
    Private ReadOnly Buffer As New MemoryStream

    Public Function ToArray() As Byte()
        Return Buffer.ToArray()
    End Function

    Private Sub Bytes(ByVal ParamArray Values() As Byte)
        Buffer.Write(Values, 0, Values.Length)
    End Sub

    Private Sub Number(ByVal Value As Long, ByVal Size As Integer)
        Bytes(BitConverter.GetBytes(Value).Take(Size).ToArray())
    End Sub

    ''' <summary>A string with its length in characters, in one byte (B_VARCHAR) or two (US_VARCHAR).</summary>
    Private Sub Text(ByVal Value As String, ByVal LengthSize As Integer)
        Number(Value.Length, LengthSize)
        Bytes(Encoding.Unicode.GetBytes(Value))
    End Sub

    ''' <summary>A token whose two-byte length precedes its content.</summary>
    Private Sub Token(ByVal Type As Byte, ByVal Content As Action(Of TokenWriter))
        Dim Inner As New TokenWriter
        Content(Inner)
        Dim Data() As Byte = Inner.ToArray()
        Bytes(Type)
        Number(Data.Length, 2)
        Bytes(Data)
    End Sub

    ''' <summary>Version 15.0, encryption not supported, instance valid, no MARS.</summary>
    Public Sub PreLogin()
        Bytes(0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF)
        Bytes(15, 0, 0, 0, 0, 0, 2, 0, 0)
    End Sub

    ''' <summary>The collation and database, then LOGINACK for TDS 7.4, then DONE.</summary>
    Public Sub LoginAck()
        Token(&HE3, Sub(T)
                        T.Bytes(7, 5, &H9, &H4, &HD0, 0, &H34, 0)
                    End Sub)
        Token(&HE3, Sub(T)
                        T.Bytes(1)
                        T.Text("master", 1)
                        T.Text("", 1)
                    End Sub)
        Token(&HAD, Sub(T)
                        T.Bytes(1, &H74, 0, 0, &H4)
                        T.Text("Microsoft SQL Server", 1)
                        T.Bytes(15, 0, 0, 0)
                    End Sub)
        Done(&HFD, 0, 0)
    End Sub

    Public Sub SqlError(ByVal ErrorNumber As Integer, ByVal Severity As Byte, ByVal Message As String)
        Token(&HAA, Sub(T)
                        T.Number(ErrorNumber, 4)
                        T.Bytes(1, Severity)
                        T.Text(Message, 2)
                        T.Text("MSSQLServer", 1)
                        T.Text("", 1)
                        T.Number(1, 4)
                    End Sub)
    End Sub

    ''' <summary>DONE (FD), DONEPROC (FE) or DONEINPROC (FF); status 2 is an error, 0x10 a valid count.</summary>
    Public Sub Done(ByVal Type As Byte, ByVal Status As UShort, ByVal Count As Long)
        Bytes(Type)
        Number(Status, 2)
        Number(0, 2)
        Number(Count, 8)
    End Sub

    Public Sub ReturnStatus()
        Bytes(&H79, 0, 0, 0, 0)
    End Sub
End Class
