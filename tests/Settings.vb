' The stored settings under HKLM\SOFTWARE\HealthMonitor\DBLogging, read and written the way the host's installer would.
Imports Microsoft.Win32

Friend Module Settings
    Friend Sub Clear()
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\HealthMonitor", False)
    End Sub

    ''' <summary>Name is the value's path below DBLogging, for example "MySQL\ServerName".</summary>
    Friend Sub Store(ByVal Name As String, ByVal Value As String)
        Registry.SetValue(Key(Name), Name.Substring(Name.LastIndexOf("\") + 1), Value)
    End Sub

    Friend Function Stored(ByVal Name As String) As String
        Return CStr(Registry.GetValue(Key(Name), Name.Substring(Name.LastIndexOf("\") + 1), Nothing))
    End Function

    Private Function Key(ByVal Name As String) As String
        Dim Path As String = "HKEY_LOCAL_MACHINE\SOFTWARE\HealthMonitor\DBLogging\" & Name
        Return Path.Substring(0, Path.LastIndexOf("\"))
    End Function

    ''' <summary>Writes a settings file of the shape ExportParameters gives.</summary>
    Friend Function SettingsFile(ByVal ParamArray NamesAndValues() As String) As String
        Dim Root As New XElement("DBLogging")
        For Index As Integer = 0 To NamesAndValues.Length - 1 Step 2
            Root.Add(New XElement(NamesAndValues(Index), NamesAndValues(Index + 1)))
        Next
        Dim FileName As String = IO.Path.GetTempFileName()
        Root.Save(FileName)
        Return FileName
    End Function
End Module

Friend Module Files
    ''' <summary>Writes the plug-in file that gives Check its extra fields: type, name, type, name...</summary>
    Friend Sub Plugin(ByVal Check As String, ByVal ParamArray TypesAndNames() As String)
        Dim Root As New XElement("DBLogging")
        For Index As Integer = 0 To TypesAndNames.Length - 1 Step 2
            Root.Add(New XElement("FieldType", TypesAndNames(Index)), New XElement("FieldName", TypesAndNames(Index + 1)))
        Next
        IO.Directory.CreateDirectory(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Plugins"))
        Root.Save(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Plugins", Check & ".xml"))
    End Sub

    ''' <summary>The lines of log.txt beside the assembly, which is then removed.</summary>
    Friend Function TakeLog() As String()
        Dim FileName As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "log.txt")
        If Not IO.File.Exists(FileName) Then Return {}
        TakeLog = IO.File.ReadAllLines(FileName)
        IO.File.Delete(FileName)
    End Function

    ''' <summary>
    ''' Logs with an empty and a too long host name, then a refused and a too long check name; gives
    ''' the lines that this wrote to log.txt.
    ''' </summary>
    Friend Function LogRefused(ByVal Logging As DBLogging.Universal) As String()
        TakeLog()
        For Each Bad As String() In {({"", "Ping"}), ({New String("h"c, 65), "Ping"}), ({"host1", "Ping;DROP"}), ({"host1", New String("c"c, 26)})}
            Logging.Log(Bad(0), Bad(1), 1, "m", New String(-1, 2) {})
        Next
        Return TakeLog()
    End Function
End Module
