' The MDB jobs that Mono can run: the dialog and the backup of the MDB settings (it has no OleDb for the rest).
Imports DBLogging

Public Class MDBTests
    Public Sub New()
        ' Each test starts with no HealthMonitor key at all, so every value it reads back was
        ' stored either by the test itself or by the code under test.
        Settings.Clear()
    End Sub

    <Fact>
    Public Sub TheDialogPicksAFileAndSavesAndCancelKeepsItOpen()
        Store("MDB\FileName", "/tmp/stored.mdb") : Store("MDB\StayConnected", "True")
        ' The GUID gives a new file name in the temp folder, so it cannot match the name already
        ' stored.
        Dim Picked As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".mdb")
        Dim Logging As New Universal
        Dim Shown As String = ""
        Run(Sub() Logging.Configure("MDB"),
            OnForm(Of MDBFrm)(Sub(Form)
                                  Shown = Field(Form, "TextBoxMDBFileName").Text
                                  Press(Form, "Button1")
                              End Sub),
            OnWindow("Select file for DB Logging", Sub(Dialog)
                                                       ' The dialog's file name box is found by its default
                                                       ' text and overwritten with Picked before Save is
                                                       ' pressed.
                                                       Dialog.Controls.OfType(Of ComboBox)().First(Function(Box) Box.Text = "HealthMonitor_DB.mdb").Text = Picked
                                                       Press(Dialog, "Save")
                                                   End Sub),
            OnForm(Of MDBFrm)(Sub(Form) Form.Close()),
            Answer("save parameters", "Cancel"),
            OnForm(Of MDBFrm)(Sub(Form) Form.Close()),
            Answer("save parameters", "Yes"))
        Assert.Equal("/tmp/stored.mdb", Shown)
        Assert.Equal(Picked, Stored("MDB\FileName"))
        ' Saving also stores Type and Enabled, which this test never stored itself.
        Assert.Equal("MDB", Stored("Type"))
        Assert.Equal("True", Stored("Enabled"))
    End Sub

    <Fact>
    Public Sub AnMDBSetupIsExportedAndImportedBack()
        Store("Type", "MDB") : Store("Enabled", "True")
        Store("MDB\FileName", "/var/lib/hm.mdb") : Store("MDB\StayConnected", "False")
        Dim Backup As New Xml.XmlDocument
        ' ExportParameters gives an element owned by another document, so a deep ImportNode copies
        ' it into Backup before it can become the root.
        Backup.AppendChild(Backup.ImportNode(New Universal().ExportParameters(), True))
        Dim FileName As String = IO.Path.GetTempFileName()
        Backup.Save(FileName)

        ' Clearing first means the values asserted next can only have come from the file.
        Settings.Clear()
        Assert.True(New Universal().ImportParameters(FileName))
        Assert.Equal("MDB", Stored("Type"))
        Assert.Equal("/var/lib/hm.mdb", Stored("MDB\FileName"))
        Assert.Equal("False", Stored("MDB\StayConnected"))
    End Sub
End Class
