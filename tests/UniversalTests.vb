' The settings jobs, through Universal as the host calls it: load, disable, export and import.
Imports DBLogging
Imports Microsoft.Win32

Public Class UniversalTests
    Public Sub New()
        Settings.Clear()
    End Sub

    ''' <summary>
    ''' A complete MySQL setup; tests then remove or override parts of it.
    ''' </summary>
    Private Shared Sub StoreMySQL()
        Store("Type", "MySQL") : Store("Enabled", "True")
        Store("MySQL\ServerName", "db.example") : Store("MySQL\Database", "HM") : Store("MySQL\Login", "hm")
        Store("MySQL\Password", "secret") : Store("MySQL\StayConnected", "False")
    End Sub

    <Fact>
    Public Sub NewLoadsTheStoredTypeFlagAndSettings()
        StoreMySQL()
        Dim Logging As New Universal
        Assert.True(Logging.Enabled)
        Assert.Equal("MySQL", Logging.type)
        Assert.Equal("db.example", Logging.ExportParameters().SelectSingleNode("MySQLServerName").InnerText)
    End Sub

    <Fact>
    Public Sub AFailedReadOrTypeNoneLeavesLoggingDisabled()
        StoreMySQL()
        ' Type and Enabled remain stored, but the MySQL settings are gone, so the load fails and
        ' the object falls back to disabled with type None.
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\HealthMonitor\DBLogging\MySQL")
        Dim Logging As New Universal
        Assert.False(Logging.Enabled)
        Assert.Equal("None", Logging.type)

        ' Type None alone disables logging, even though Enabled is still True.
        Store("Type", "None")
        Assert.False(New Universal().Enabled)
    End Sub

    <Fact>
    Public Sub ConfigureNoneStoresNoneOnceConfirmed()
        StoreMySQL()
        Dim Logging As New Universal
        ' Answering No leaves the stored type as it was.
        Run(Sub() Logging.Configure("None"), Answer("disable DBLogging", "No"))
        Assert.Equal("MySQL", Stored("Type"))

        ' Yes stores None with Enabled False, turns off Enabled on the live object, and is
        ' followed by a restart notice.
        Run(Sub() Logging.Configure("None"), Answer("disable DBLogging", "Yes"), Answer("restart the service", "OK"))
        Assert.Equal("None", Stored("Type"))
        Assert.Equal("False", Stored("Enabled"))
        Assert.False(Logging.Enabled)

        ' Once the type is None, configuring None again only reports there is nothing to
        ' configure.
        Run(Sub() Logging.Configure("None"), Answer("nothing to configure", "OK"))
    End Sub

    <Fact>
    Public Sub ExportGivesTheStoredTypesSettings()
        StoreMySQL()
        Dim Exported As Xml.XmlElement = New Universal().ExportParameters()
        ' The two general entries come first, then the type's settings, each named as the type
        ' followed by the setting.
        Assert.Equal({"DBLoggingEnabled", "DBLoggingType", "MySQLServerName", "MySQLDatabase", "MySQLLogin", "MySQLPassword", "MySQLStayConnected"},
                     Exported.ChildNodes.Cast(Of Xml.XmlNode).Select(Function(Node) Node.Name))
        Assert.Equal("secret", Exported.SelectSingleNode("MySQLPassword").InnerText)

        Settings.Clear()
        ' With nothing stored, only the two general entries are exported.
        Assert.Equal(2, New Universal().ExportParameters().ChildNodes.Count)
    End Sub

    <Fact>
    Public Sub ImportStoresAFilesSettingsAndSimulateOnlyChecksIt()
        Dim Logging As New Universal
        Dim Backup As String = SettingsFile("DBLoggingEnabled", "True", "DBLoggingType", "MySQL", "MySQLServerName", "db.example",
                                            "MySQLDatabase", "HM", "MySQLLogin", "hm", "MySQLPassword", "secret", "MySQLStayConnected", "True")
        Assert.True(Logging.ImportParameters(Backup))
        Assert.Equal("MySQL", Stored("Type"))
        Assert.Equal("True", Stored("Enabled"))
        Assert.Equal("secret", Stored("MySQL\Password"))

        Dim Other As String = SettingsFile("DBLoggingEnabled", "True", "DBLoggingType", "MySQL", "MySQLServerName", "other",
                                           "MySQLDatabase", "HM", "MySQLLogin", "hm", "MySQLPassword", "secret", "MySQLStayConnected", "True")
        ' With simulate True the file is only checked: the call succeeds, but neither the registry
        ' nor the object's settings change.
        Assert.True(Logging.ImportParameters(Other, True))
        Assert.Equal("db.example", Stored("MySQL\ServerName"))
        Assert.Equal("db.example", Logging.ExportParameters().SelectSingleNode("MySQLServerName").InnerText)
    End Sub

    <Fact>
    Public Sub ImportOfAFileThatLacksAParameterChangesNothing()
        StoreMySQL()
        Dim Logging As New Universal
        Dim Incomplete As String = SettingsFile("DBLoggingEnabled", "True", "DBLoggingType", "MySQL", "MySQLServerName", "other",
                                             "MySQLDatabase", "HM", "MySQLLogin", "hm", "MySQLStayConnected", "True")
        Dim Imported As Boolean = True
        ' The file lacks MySQLPassword, and the message naming it is acknowledged; the import
        ' fails and the stored server name is not overwritten.
        Run(Sub() Imported = Logging.ImportParameters(Incomplete), Answer("MySQLPassword", "OK"))
        Assert.False(Imported)
        Assert.Equal("db.example", Stored("MySQL\ServerName"))
    End Sub
End Class
