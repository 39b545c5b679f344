Imports DevExpress.XtraEditors
Imports AlreLor.WinForms

''' <summary>
''' The file sharing wizard with the file senders of the program.
''' </summary>
Public Class SharingTests

    <Fact>
    Public Sub SharingWizard_ExportsAndCopiesFilesWithTheLocalFolderSender()
        Dim mb = SetUpServices()
        Dim dir = NewTempFolder()
        Dim target = Path.Combine(dir, "shared")
        Dim source = Path.Combine(dir, "report.txt")
        Using frm As New frmFileSharingWizard()
            frm.Files = New List(Of frmFileSharingWizard.FileExportDelegate) From {
                New frmFileSharingWizard.FileExportDelegate With {.FilePath = source, .ExportDelegate = Sub(f) File.WriteAllText(f, "rows")}}
            frm.Show()
            Application.DoEvents()
            Dim services = frm.Controls.OfType(Of ComboBox)().Single()
            Assert.True(services.Items.Count >= 2)
            services.SelectedItem = services.Items.Cast(Of Object)().Single(Function(s) s.GetType().Name = "LocalFileSender")
            CallByName(services.SelectedItem, "FolderName", CallType.Set, target)
            frm.Controls.OfType(Of SimpleButton)().Single(Function(b) b.Text = "Share").PerformClick()
            Dim until = Date.Now.AddSeconds(20)
            While frm.DialogResult <> DialogResult.OK AndAlso Date.Now < until
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            End While
            Assert.Equal("rows", File.ReadAllText(Path.Combine(target, "report.txt")))
            Assert.Contains(mb.Shown, Function(m) m.Contains(target))
        End Using
    End Sub

End Class
