' Displays an event-log dashboard package in a ribbon form and handles the commands for it. A path
' is opened through a password retry loop, and the first dashboard in the package is handed to the
' viewer control. Ribbon clicks are dispatched by item tag or caption to export, print, refresh,
' share, designer and data-extraction routines, and every click finishes by notifying Main.
' Sharing writes temporary exports that are deleted afterwards. The viewer's context menu on a
' dashboard item gains two entries that open a grid of the item's or the clicked value's
' underlying data.
Imports DevExpress.XtraBars.Ribbon
Imports System.Reflection
Imports CommonServiceProviders
Imports DevExpress.XtraBars
Imports EventLogObserverCommon
Imports AlreLor.Extensions
Imports AlreLor.WinForms
Imports DevExpress.DashboardCommon

Public Class frmDashboardView
    ''' <summary>
    ''' The first attempt uses an empty password. Each WrongPasswordException prompts for a new
    ''' password and retries, until the file opens or the user enters an empty string, which leaves
    ''' without opening anything. Any other exception from OpenFile propagates to the caller.
    ''' </summary>
    Public Sub OpenFile(path As String)
        Dim password As String = ""
        Dim thisProject As EventLogObserverFile = Nothing
        While True
            Try
                thisProject = EventLogObserverFile.OpenFile(path, password)
            Catch ex As DevExpress.Compression.WrongPasswordException
                password = InputBox.ShowPasswordBox("Please enter valid password to open this file", "Password protected dashboard")
                If password = "" Then Exit Sub
                Continue While ' try again with new value of pass
            End Try
            ' Reached only when OpenFile did not throw, so the loop ends after a successful open.
            Exit While
        End While
        If thisProject IsNot Nothing Then
            OpenFile(thisProject)
        End If

    End Sub

    ''' <summary>
    ''' OpenedFile is set before Dashboard, and only the first dashboard object in the package is
    ''' shown. The caption is the trimmed dashboard title, or the package's file name when the title
    ''' is blank or only spaces.
    ''' </summary>
    Public Sub OpenFile([file] As EventLogObserverFile)
        ucDashboardViewerEx.OpenedFile = [file]
        ucDashboardViewerEx.Dashboard = [file].DashboardObjects(0)
        Me.Text = If(ucDashboardViewerEx.Dashboard.Title.Text.Trim <> "", ucDashboardViewerEx.Dashboard.Title.Text.Trim, System.IO.Path.GetFileName([file].Path))
    End Sub

    ''' <summary>
    ''' Selects the main form's ribbon page whose text matches this form's own page. It searches
    ''' Pages first, then MergedPages, and if neither matches, SelectPage receives Nothing.
    ''' </summary>
    Private Sub frm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Dim pageName As String = RibbonPage1.Text
        Dim mainRibbon As RibbonControl = GlobalAppProperties.MainForm?.RibbonControl1
        If mainRibbon IsNot Nothing Then
            Dim page As RibbonPage = mainRibbon.Pages.GetPageByText(pageName)
            If page Is Nothing Then page = mainRibbon.MergedPages.GetPageByText(pageName)
            mainRibbon.SelectPage(page)
        End If
    End Sub

    ''' <summary>
    ''' A non-null Tag takes precedence over the Caption as the command key. Only BarButtonItem
    ''' clicks are dispatched, and unmatched keys do nothing. Reflection-wrapped errors are reported
    ''' by their inner exception. The Finally block notifies Main even after an error or an
    ''' unmatched click.
    ''' </summary>
    Private Sub RibbonControl1_ItemClick(sender As Object, e As ItemClickEventArgs) Handles RibbonControl1.ItemClick
        Try
            Dim caption As String = ""
            If e.Item.Tag IsNot Nothing Then ' Look at the label's tag property
                caption = e.Item.Tag.ToString
            Else
                caption = e.Item.Caption
            End If
            If TypeOf e.Item Is BarButtonItem Then
                Select Case caption
                    Case "Copy Dashboard Image To Clipboard"
                        ' With a debugger attached, this command calls OpenViewDatasourceForm
                        ' instead of copying the image.
                        If Debugger.IsAttached Then
                            OpenViewDatasourceForm()
                        Else
                            ucDashboardViewerEx.CopyDashboardToClipboard()
                        End If
                    Case "Save Dashboard Image to File"
                        ucDashboardViewerEx.ExportImage("", True)
                    Case "Save Dashboard Document"
                        ' The document name is the form caption with invalid file-name characters
                        ' removed, for example "Q1: Sales" becomes "Q1 Sales".
                        ucDashboardViewerEx.ExportDocument(Text.ReplaceAll(System.IO.Path.GetInvalidFileNameChars, ""), True)
                    Case "Run Designer"
                        ' When the designer reports True, the package is reopened from disk, which
                        ' runs the password prompt loop again.
                        If ucDashboardViewerEx.RunDesigner Then
                            OpenFile(ucDashboardViewerEx.OpenedFile.Path)
                        End If
                    Case "Refresh"
                        ucDashboardViewerEx.ReloadData()
                    Case "Print"
                        ucDashboardViewerEx.PrintPreview()
                    Case "Share"
                        OpenShareDialogBox()
                    Case "Extract Data Files"
                        ExtractDataFiles()
                End Select
            End If
        Catch ex As TargetInvocationException
            CommonServiceProviders.ExceptionHandler.HandleAppException(ex.InnerException)
        Catch ex As Exception
            CommonServiceProviders.ExceptionHandler.HandleAppException(ex)
        Finally
            Main.OnApplicationCommandFinished(Me)
        End Try
    End Sub

    Private Sub OpenViewDatasourceForm()
    End Sub

    ''' <summary>
    ''' Shows an info message instead of a grid when there is no dataset or it has zero rows.
    ''' Otherwise the window title truncates the item name and dashboard title to 15 characters.
    ''' </summary>
    Private Sub OpenUnderlayingDataForm(dashboardItemName As String,
                                        dashboardUnderlyingDataSet As DashboardUnderlyingDataSet)
        If dashboardUnderlyingDataSet Is Nothing OrElse dashboardUnderlyingDataSet.RowCount <= 0 Then
            GlobalAppProperties.MessageBoxes.ShowInfo(
                $"There is no underlying data selected item: '{dashboardItemName}' [{ucDashboardViewerEx.Dashboard.Title.Text}]",
                "")
        Else
            Dim frmDataset As New frmDataView()
            frmDataset.Text = $"Data for {dashboardItemName.TruncateForDisplay(15, True)} [{ucDashboardViewerEx.Dashboard.Title.Text.TruncateForDisplay(15, True)}]"
            frmDataset.UcDatasetGridView1.DataSource = dashboardUnderlyingDataSet
            GlobalAppProperties.MyAppForms.OpenForm(frmDataset, False, True)
        End If
    End Sub

    ''' <summary>
    ''' Builds four export descriptors in the temp folder, all named after the sanitized caption:
    ''' JPEG, PNG, PDF, and a copy of the package file itself. Each delegate receives the target
    ''' path. The Finally block deletes whichever of those files exist, even if the wizard throws.
    ''' </summary>
    Private Sub OpenShareDialogBox()
        Dim prefix As String = Text.Trim.ReplaceAll(IO.Path.GetInvalidFileNameChars, "")
        Dim exportTableCollection As New List(Of frmFileSharingWizard.FileExportDelegate)
        Try
            Dim jpegImageFile As String = IO.Path.Combine(IO.Path.GetTempPath, prefix & ".jpg")
            Dim pngImageFile As String = IO.Path.Combine(IO.Path.GetTempPath, prefix & ".png")
            Dim pathPdf As String = IO.Path.Combine(IO.Path.GetTempPath, prefix & ".pdf")
            Dim tempLplFilePath As String = IO.Path.Combine(IO.Path.GetTempPath, prefix & ".EventLogObserver")
            exportTableCollection.Add(New frmFileSharingWizard.FileExportDelegate With {
                                          .FilePath = jpegImageFile,
                                          .ExportDelegate = Sub(filepath As String) ucDashboardViewerEx.ExportImage(filepath, False)
                                      })

            exportTableCollection.Add(New frmFileSharingWizard.FileExportDelegate With {
                                          .FilePath = pngImageFile,
                                          .ExportDelegate = Sub(filepath As String) ucDashboardViewerEx.ExportImage(filepath, False)
                                      })

            exportTableCollection.Add(New frmFileSharingWizard.FileExportDelegate With {
                                          .FilePath = pathPdf,
                                          .ExportDelegate = Sub(filepath As String) ucDashboardViewerEx.ExportDocument(filepath, False)
                                      })

            exportTableCollection.Add(New frmFileSharingWizard.FileExportDelegate With {
                                        .FilePath = tempLplFilePath,
                                        .ExportDelegate = Sub(filepath As String) IO.File.Copy(ucDashboardViewerEx.OpenedFile.Path, filepath, True)
                                      })

            CommonUiDialogs.ShowFileSharingWizard(exportTableCollection, False)
        Finally
            For Each ite As frmFileSharingWizard.FileExportDelegate In exportTableCollection
                If IO.File.Exists(ite.FilePath) Then IO.File.Delete(ite.FilePath)
            Next
        End Try
    End Sub

    ''' <summary>
    ''' Created lazily on the first full-screen click and reused afterwards.
    ''' </summary>
    Private m_FullScreenState As FullScreenState = Nothing
    Private Sub BarButtonItem11_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonItem11.ItemClick
        If m_FullScreenState Is Nothing Then m_FullScreenState = New FullScreenState
        m_FullScreenState.FullScreen(Me)
        RibbonControl1.Minimized = True
    End Sub

    ''' <summary>
    ''' With no data files in the package, the method informs the user and stops. Otherwise, each
    ''' file gets its own save dialog. Cancelling skips only that file, and the copy overwrites an
    ''' existing target.
    ''' </summary>
    Private Sub ExtractDataFiles()
        If ucDashboardViewerEx.OpenedFile.DataFiles.Length = 0 Then
            GlobalAppProperties.MessageBoxes.ShowInfo($"I am sorry, but there are no data files included in {GlobalProperties.AppContext.ApplicationName} file package. You can add data files to the package from the Dashboard Editor when saving the file and checking the right option.", "")
            Exit Sub
        End If
        For Each dataSourceEtxractFilePath As String In ucDashboardViewerEx.OpenedFile.DataFiles
            Using fileBrowser As New SaveFileDialog()
            fileBrowser.FileName = IO.Path.GetFileName(dataSourceEtxractFilePath)
            ' DefaultExt expects no leading dot, so ".csv" becomes "csv".
            fileBrowser.DefaultExt = IO.Path.GetExtension(dataSourceEtxractFilePath).TrimStart("."c)
            fileBrowser.AddExtension = True
            fileBrowser.Filter = "All files (*.*)|*.*"
            If fileBrowser.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                IO.File.Copy(dataSourceEtxractFilePath, fileBrowser.FileName, True)
            End If
            End Using
        Next
        GlobalAppProperties.MessageBoxes.ShowInfo($"All data files are saved in the chosen location", "")
    End Sub

    ''' <summary>
    ''' The dashboard is disposed before the viewer that shows it. Disposal errors are swallowed,
    ''' except that they are rethrown while a debugger is attached.
    ''' </summary>
    Private Sub frmDashboardView_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        'dispose all controls bound to data source views
        Try
            ucDashboardViewerEx.Dashboard.Dispose()
            ucDashboardViewerEx.Dispose()
        Catch ex As Exception
            If Debugger.IsAttached Then Throw
        End Try
    End Sub

    ''' <summary>
    ''' Menu items are added only when the right-click lands on a dashboard item. Both handlers
    ''' capture e, so they use the item name and hit-test data from the moment the menu opened.
    ''' </summary>
    Private Sub ucDashboardViewerEx_PopupMenuShowing(sender As Object, e As DevExpress.DashboardWin.DashboardPopupMenuShowingEventArgs) Handles ucDashboardViewerEx.PopupMenuShowing
        If e.DashboardArea = DevExpress.DashboardWin.DashboardArea.DashboardItem Then
            Dim menuItem As New DevExpress.XtraBars.BarButtonItem()
            menuItem.Caption = "Show underlying data for the Item"
            AddHandler menuItem.ItemClick, Sub(s, e1)
                                               Try
                                                   OpenUnderlayingDataForm(e.DashboardItemName, ucDashboardViewerEx.GetUnderlyingData(e.DashboardItemName))
                                               Catch ex As Exception
                                                   GlobalProperties.ExceptionHandler.HandleAppException(ex)
                                               End Try
                                           End Sub
            ' BeginGroup draws a separator between the viewer's own entries and the added ones.
            e.Menu.AddItem(menuItem).BeginGroup = True

            menuItem = New DevExpress.XtraBars.BarButtonItem()
            menuItem.Caption = "Show underlying data for the Value"
            AddHandler menuItem.ItemClick, Sub(s, e1)
                                               Try
                                                   ' The cast to DashboardItemMouseHitTestEventArgs is
                                                   ' unchecked. If it fails, the exception is caught
                                                   ' and reported like any other error.
                                                   OpenUnderlayingDataForm($"value in {e.DashboardItemName}", CType(e, DevExpress.DashboardWin.DashboardItemMouseHitTestEventArgs).GetUnderlyingData)
                                               Catch ex As Exception
                                                   GlobalProperties.ExceptionHandler.HandleAppException(ex)
                                               End Try
                                           End Sub
            e.Menu.AddItem(menuItem)
        End If


    End Sub
End Class
