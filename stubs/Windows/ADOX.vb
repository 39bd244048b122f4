' Stand-in for ADOX.Catalog, the Windows COM library of the Access database engine, which can't be
' had here. Create only makes the empty file that the connect string's Data Source names.
Imports System.Data.Common
Imports System.IO

Namespace ADOX
    Public Class Catalog
        Public Sub Create(ByVal ConnectString As String)
            Dim Builder As New DbConnectionStringBuilder()
            Builder.ConnectionString = ConnectString
            Dim FileName As String = CStr(Builder("Data Source"))
            If File.Exists(FileName) Then Throw New IOException("Database already exists: " & FileName)
            File.Create(FileName).Close()
        End Sub
    End Class
End Namespace
