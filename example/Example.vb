' Does the host's part: creates Universal, prints its state, and makes the one call its command line names.
Module Example
    <STAThread>
    Sub Main(ByVal Args() As String)
        Dim Logging As New DBLogging.Universal
        Console.WriteLine("Enabled: " & Logging.Enabled & ", type: " & Logging.type)
        If Args.Length = 0 Then
            Console.WriteLine("Usage: Example.exe configure None|MSSQL|MySQL|MDB | log HOST CHECK RESULT MESSAGE [NAME=VALUE ...] | export FILE | import FILE [simulate]")
            Return
        End If
        Select Case Args(0)
            Case "configure"
                Logging.Configure(Args(1))
            Case "log"
                ' Each NAME=VALUE becomes a row of LogValues: column 0 the name, column 2 the value.
                Dim Values(Args.Length - 6, 2) As String
                For Row As Integer = 0 To Args.Length - 6
                    Dim Pair() As String = Args(5 + Row).Split(New Char() {"="c}, 2)
                    Values(Row, 0) = Pair(0)
                    Values(Row, 2) = Pair(1)
                Next
                Logging.Log(Args(1), Args(2), CInt(Args(3)), Args(4), Values)
            Case "export"
                Dim Doc As New System.Xml.XmlDocument
                Doc.AppendChild(Doc.ImportNode(Logging.ExportParameters(), True))
                Doc.Save(Args(1))
            Case "import"
                Console.WriteLine("Imported: " & Logging.ImportParameters(Args(1), Args.Length > 2))
        End Select
    End Sub
End Module
