' Stand-in for the Windows Script Host shell object (ProgId "Wscript.Shell"), which Mono lacks.
' Only RegWrite and RegRead, handed on to Microsoft.Win32.Registry; a name is "HIVE\key\...\value".
Imports Microsoft.Win32

Namespace WScript
    <System.Runtime.InteropServices.ProgId("Wscript.Shell")>
    Public Class Shell
        Public Sub RegWrite(ByVal Name As String, ByVal Value As Object, Optional ByVal Type As String = "REG_SZ")
            If Type <> "REG_SZ" Then Throw New NotSupportedException("Registry type " & Type)
            Using Key As RegistryKey = Hive(Name).CreateSubKey(KeyPath(Name))
                Key.SetValue(ValueName(Name), CStr(Value))
            End Using
        End Sub

        ''' <summary>
        ''' A key or value that isn't there throws, as the shell object does.
        ''' </summary>
        Public Function RegRead(ByVal Name As String) As Object
            Using Key As RegistryKey = Hive(Name).OpenSubKey(KeyPath(Name))
                Dim Value As Object = If(Key Is Nothing, Nothing, Key.GetValue(ValueName(Name)))
                If Value Is Nothing Then Throw New ArgumentException("Unable to open registry key " & Name)
                Return Value
            End Using
        End Function

        Private Shared Function Hive(ByVal Name As String) As RegistryKey
            Select Case Name.Substring(0, Name.IndexOf("\"c)).ToUpperInvariant()
                Case "HKLM", "HKEY_LOCAL_MACHINE" : Return Registry.LocalMachine
                Case "HKCU", "HKEY_CURRENT_USER" : Return Registry.CurrentUser
            End Select
            Throw New ArgumentException("Unknown registry root in " & Name)
        End Function

        Private Shared Function KeyPath(ByVal Name As String) As String
            Dim First As Integer = Name.IndexOf("\"c) + 1
            Return Name.Substring(First, Name.LastIndexOf("\"c) - First)
        End Function

        Private Shared Function ValueName(ByVal Name As String) As String
            Return Name.Substring(Name.LastIndexOf("\"c) + 1)
        End Function
    End Class
End Namespace
