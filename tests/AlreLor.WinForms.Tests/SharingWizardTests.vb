Imports DevExpress.XtraEditors
Imports AlreLor.WinForms

''' <summary>
''' The grid's Share command through the file sharing wizard: the wizard writes the checked
''' formats with the grid's export delegates and hands them to the local-folder sender.
''' </summary>
Public Class SharingWizardTests

    ''' <summary>
    ''' Runs the grid's Share command. While its wizard is open, picks the local-folder sender,
    ''' keeps only the given formats checked and clicks Share, as a user would; closes the wizard
    ''' if it is still open when the sending is over. Returns whether the wizard closed itself.
    ''' </summary>
    Private Shared Function ShareFromGrid(folder As String, overwrite As Boolean, ParamArray formats As String()) As Boolean
        Dim grid As New DataGridControl() With {.Caption = "Events"}
        grid.DataSource = SampleTable()
        Dim wizard As frmFileSharingWizard = Nothing
        Dim clicked = False
        Dim closedByTest = False
        Using timer As New Timer() With {.Interval = 50}
            AddHandler timer.Tick,
                Sub()
                    wizard = Application.OpenForms.OfType(Of frmFileSharingWizard)().FirstOrDefault()
                    Dim shareButton = wizard?.Controls.OfType(Of SimpleButton)().Single(Function(b) b.Text = "Share")
                    If wizard Is Nothing OrElse Not wizard.Visible OrElse Not shareButton.CanSelect Then Return
                    Dim services = wizard.Controls.OfType(Of ComboBox)().Single()
                    If services.Items.Count = 0 Then Return
                    If Not clicked Then
                        Dim files = wizard.Controls.OfType(Of CheckedListBox)().Single()
                        For i = 0 To files.Items.Count - 1
                            files.SetItemChecked(i, formats.Contains(Path.GetExtension(files.Items(i).ToString()).TrimStart("."c)))
                        Next
                        services.SelectedItem = services.Items.Cast(Of Object)().Single(Function(s) s.GetType().Name = "LocalFileSender")
                        CallByName(services.SelectedItem, "FolderName", CallType.Set, folder)
                        CallByName(services.SelectedItem, "Overwrite", CallType.Set, overwrite)
                        shareButton.PerformClick()
                        clicked = True
                    ElseIf shareButton.Enabled Then
                        closedByTest = True
                        wizard.Close()
                    End If
                End Sub
            timer.Start()
            grid.ExecuteToolbarCommand(DataGridControl.ToolbarCommands.Share.ToString())
        End Using
        Assert.True(clicked)
        Return Not closedByTest
    End Function

    <Fact>
    Public Sub Share_WritesCheckedFormatsAndLocalFolderSenderDeliversThem()
        Dim mb = SetUpServices()
        Dim target = Path.Combine(NewTempFolder(), "shared")
        Assert.True(ShareFromGrid(target, False, "csv", "xlsx"))
        Assert.Equal({"Events.csv", "Events.xlsx"}, Directory.GetFiles(target).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Dim csv = File.ReadAllLines(Path.Combine(target, "Events.csv"))
        Assert.Equal(4, csv.Length)
        Assert.Contains("Warning", csv(2))
        Assert.Contains(mb.Shown, Function(m) m.StartsWith("Information|") AndAlso m.Contains(target))
    End Sub

    <Fact>
    Public Sub Share_SenderErrorIsShownAndWizardStaysOpen()
        Dim mb = SetUpServices()
        Dim target = NewTempFolder()
        File.WriteAllText(Path.Combine(target, "Events.csv"), "older")
        Assert.False(ShareFromGrid(target, False, "csv"))
        Assert.Equal("older", File.ReadAllText(Path.Combine(target, "Events.csv")))
        Assert.Contains(mb.Shown, Function(m) m.StartsWith("Error|"))
    End Sub

End Class
