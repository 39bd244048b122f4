''' <summary>
''' Edits MDB connection settings kept in shared Priv_ variables. On load, MDBReadValues fills those
''' variables and SetValues copies them into the controls. RetrieveValues copies the controls back
''' and rejects an empty file name. When the form closes, Yes saves through MDBWriteValues and
''' Cancel keeps the form open. The test button checks the values before calling MDBTestConnection,
''' and the file dialog fills the path box.
''' </summary>
Public Class MDBFrm
    Inherits System.Windows.Forms.Form
    Private Sub MDBForm_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' An empty file name makes RetrieveValues return False, so the form closes without asking.
        ' Answering No also closes without saving.
        If RetrieveValues() = True Then
            Select Case MsgBox("Do you want to save parameters ?", MsgBoxStyle.YesNoCancel, "HealthMonitor")

                Case MsgBoxResult.Cancel
                    e.Cancel = True
                    Exit Sub
                Case MsgBoxResult.Yes
                    ' Marks the settings as MDB type and enabled before MDBWriteValues runs.
                    Priv_Type = "MDB"
                    Priv_Enabled = True
                    MDBWriteValues()
            End Select
        End If
    End Sub
    Private Sub MDBForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            ' The read must run before SetValues so the controls show the stored values. Any
            ' exception is shown in a message box.
            MDBReadValues()
            SetValues()
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

    End Sub
    Private Function RetrieveValues() As Boolean
        Dim ret As Boolean

        Try

            ' The shared file name is overwritten even when it is empty, so a failed check still
            ' changes it.
            Priv_MDBFileName = TextBoxMDBFileName.Text
            If Priv_MDBFileName = "" Then
                MsgBox("MDB File Name is empty...")
                ret = False
                GoTo process_error
            End If

            Priv_MDBStayConnected = Me.CheckBox2.Checked
            ret = True
        Catch ex As Exception
            ret = False
        End Try
process_error:
        Return ret
    End Function
    Private Sub SetValues()
        Try
            TextBoxMDBFileName.Text = Priv_MDBFileName
            Me.CheckBox2.Checked = Priv_MDBStayConnected
        Catch ex As Exception
            TextFileLogging(ex.ToString)
        End Try
    End Sub
    Private Sub ButtonTestConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonTestConnect.Click
        Dim str As String
        If RetrieveValues() = True Then

            str = MDBTestConnection()

            ' These two results show no message here. Any other returned string is shown as
            ' information.
            If str = "DB Missing" Or str = "DB Created" Then
                Exit Sub
            Else
                MsgBox(str, MsgBoxStyle.Information, "HealthMonitor")
                Exit Sub
            End If

        End If

    End Sub

    Private Sub SaveFileDialog1_FileOk(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles SaveFileDialog1.FileOk
        TextBoxMDBFileName.Text = SaveFileDialog1.FileName
    End Sub
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' The dialog opens in the running assembly's folder. The FileOk handler copies the chosen
        ' path into the text box.
        Me.SaveFileDialog1.InitialDirectory = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)

        SaveFileDialog1.ShowDialog()
    End Sub

End Class
