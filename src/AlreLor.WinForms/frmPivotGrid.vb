' Hosts the pivot browser control BrowserPivot2 in a ribbon form and turns ribbon clicks and check
' items into grid operations. Button clicks go through RibbonControl1_ItemClick, which picks a
' command string from the item's Tag or Caption and passes it to ExecuteCommand, a Select Case
' dispatcher over the export, layout, clipboard, field and sharing routines. The check items
' mirror pivotGrid OptionsView and OptionsData settings: the Load handler copies the grid's
' current options into them, and each CheckedChanged handler writes its item's state back. Several
' file-producing paths skip their work when the trial-expired flag is set, and the Shown handler
' closes the form in that case.
Imports System.IO
Imports System.Windows
Imports DevExpress.Data
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraLayout
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraEditors
Imports AlreLor.Services
Imports AlreLor.Extensions
Imports AlreLor.Services.UI

Public Class frmPivotGrid

    ''' <summary>
    ''' Reads the grid's current options into the ribbon check items so the ribbon starts out
    ''' matching the grid rather than the designer defaults.
    ''' </summary>
    Private Sub frmPivotGrid_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        BrowserPivot2.Dock = DockStyle.Fill


        ' Starts with the chart group collapsed and the field list open.
        BrowserPivot2.grpPivotChar.Expanded = False
        BrowserPivot2.grpFields.Expanded = True
        chkCompact.Checked = BrowserPivot2.pivotGrid.OptionsView.RowTotalsLocation = PivotRowTotalsLocation.Tree
        chkShowColumnTotals.Checked = BrowserPivot2.pivotGrid.OptionsView.ShowColumnTotals
        chkShowRowTotals.Checked = BrowserPivot2.pivotGrid.OptionsView.ShowRowTotals
        chkShowRowGrandTotals.Checked = BrowserPivot2.pivotGrid.OptionsView.ShowRowGrandTotals
        btnShowColumnGrandTotals.Checked = BrowserPivot2.pivotGrid.OptionsView.ShowColumnGrandTotals
        chkColumnTotalsPositionLeft.Checked = CBool(BrowserPivot2.pivotGrid.OptionsView.ColumnTotalsLocation = DevExpress.XtraPivotGrid.PivotTotalsLocation.Near)
        chkCaseSensitive.Checked = BrowserPivot2.pivotGrid.OptionsData.CaseSensitive
        chkHrizonatalLines.Checked = BrowserPivot2.pivotGrid.OptionsView.ShowHorzLines
        btnVerticalLines.Checked = BrowserPivot2.pivotGrid.OptionsView.ShowVertLines

        ' Tree (compact) row totals and top/bottom placement exclude each other, so in tree mode
        ' the top button is cleared; otherwise it is checked only for Near, and Far leaves it
        ' unchecked.
        If BrowserPivot2.pivotGrid.OptionsView.RowTotalsLocation = PivotRowTotalsLocation.Tree Then
            chkCompact.Checked = True
            btnRowTotalsTop.Checked = False
        Else
            chkCompact.Checked = False
            btnRowTotalsTop.Checked = BrowserPivot2.pivotGrid.OptionsView.RowTotalsLocation = PivotRowTotalsLocation.Near
        End If

    End Sub


    Private Sub frmPivotGrid_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' Because of the null-conditional operator, a missing Extensions object gives Nothing,
        ' which does not equal True, so the form stays open in that case.
        If GlobalProperties.AppContext.Extensions?.IsTrialExpired = True Then
            Me.Close()
        End If
    End Sub
#Region " BarItems generic  events"
    Private Sub RibbonControl1_ItemClick(sender As Object, e As ItemClickEventArgs) Handles RibbonControl1.ItemClick
        Try
            If TypeOf e.Item Is BarButtonItem Then
                ' Tag takes precedence over Caption: an item captioned "Export" with Tag "Export
                ' view" runs ExportView. Non-button items such as the check items are ignored here
                ' and handled by their own CheckedChanged events.
                ExecuteCommand(If(String.IsNullOrEmpty(e.Item.Tag?.ToString()), e.Item.Caption, e.Item.Tag.ToString()))
            End If
        Catch ex As Reflection.TargetInvocationException
            GlobalProperties.ExceptionHandler.HandleAppException(ex.InnerException)
        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub

#End Region
    ''' <summary>
    ''' Whatever object is given is assigned directly as the pivot browser's data source.
    ''' </summary>
    Public Sub LoadData(ByVal value As Object)
        BrowserPivot2.DataSource = value
    End Sub

    Private Sub ExecuteCommand(ByVal cmd As String)
        ' Clears the globally collected exception list before each command so that only errors
        ' from this command remain in it.
        GlobalExcStackReportingException.GlobalExceptionStackService?.Exceptions.Clear()
        ' Command strings must match the Tag or Caption exactly, including spelling and case; an
        ' unmatched string falls through and does nothing.
        Select Case cmd
            Case "Export"
                Export()
            Case "Export view"
                ExportView()

            Case "Save Layout"
                SaveLayout()
            Case "Load Layout"
                ' Passing an empty name makes LoadLayout prompt for a file.
                LoadLayout("")
            Case "Clear layout"
                ClearLayout()
            Case "SaveChart"
                BrowserPivot2.PivotChartControl1.SaveChart("")
            Case "Copy Chart Image To Clipboard"
                BrowserPivot2.PivotChartControl1.CopyChartToClipboard()
            Case "Copy grid to clipboard"
                CopyGridDataToClipboard()
            Case "PrintGrid"
                ' Collapses the field list so the print preview of the layout control shows the
                ' grid and chart without it.
                BrowserPivot2.grpFields.Expanded = False
                BrowserPivot2.LayoutControl1.ShowRibbonPrintPreview()
            Case "Copy selection w/ headers"
                ' The copy-with-headers option is forced only for this copy; Finally restores the
                ' user's setting even if the copy throws.
                Dim oldValue As Boolean = BrowserPivot2.pivotGrid.OptionsBehavior.CopyToClipboardWithFieldValues
                Try
                    BrowserPivot2.pivotGrid.OptionsBehavior.CopyToClipboardWithFieldValues = True
                    BrowserPivot2.pivotGrid.Cells.CopySelectionToClipboard()
                Finally
                    BrowserPivot2.pivotGrid.OptionsBehavior.CopyToClipboardWithFieldValues = oldValue
                End Try

            Case "Copy selection w/o headers"
                Dim oldValue As Boolean = BrowserPivot2.pivotGrid.OptionsBehavior.CopyToClipboardWithFieldValues
                Try
                    BrowserPivot2.pivotGrid.OptionsBehavior.CopyToClipboardWithFieldValues = False
                    BrowserPivot2.pivotGrid.Cells.CopySelectionToClipboard()
                Finally
                    BrowserPivot2.pivotGrid.OptionsBehavior.CopyToClipboardWithFieldValues = oldValue
                End Try
            Case "Add Filed"
                AddField()
            Case "Share"
                OpenShareDialogBox()
            Case "Send by email"
                OpenSendMailDialogBox()
            Case "togleFields"
                BrowserPivot2.grpFields.Expanded = Not BrowserPivot2.grpFields.Expanded
            Case "togleChart"
                BrowserPivot2.grpPivotChar.Expanded = Not BrowserPivot2.grpPivotChar.Expanded
        End Select
    End Sub

#Region "export and print"
    ''' <summary>
    ''' Exports only the pivot grid, choosing the exporter from the chosen file's extension,
    ''' case-insensitively.
    ''' </summary>
    Private Sub Export()

        Dim fname As String = ServiceProviders.Instance.GetProvider(Of ICommonDialogsService)().ShowSaveFile(Me.Text, "Excel 2007 file (*.xlsx)|*.xlsx|Excel file (*.xls)|*.xls|PDF document (*.pdf)|*.pdf|Text file (*.txt)|*.txt|HTML file (*.html)|*.html|Image (*.png)|*.png|Web Archive, single file (*.mht)|*.mht|Rich Text Format (*.rtf)|*.rtf|Comma Separated Values (CSV) file (*.csv)|*.csv", Nothing, 0)
        ' A cancelled dialog returns Nothing, and an expired trial also stops the export.
        If fname IsNot Nothing AndAlso GlobalProperties.AppContext.Extensions.IsTrialExpired = False Then
            GlobalProperties.AppForms.StatusBarText = "Saving file..."
            With BrowserPivot2.pivotGrid

                If fname.EndsWith("xlsx", StringComparison.OrdinalIgnoreCase) Then
                    .ExportToXlsx(fname)
                ElseIf fname.EndsWith("xls", StringComparison.OrdinalIgnoreCase) Then
                    .ExportToXls(fname)
                ElseIf fname.EndsWith("pdf", StringComparison.OrdinalIgnoreCase) Then
                    .ExportToPdf(fname)
                ElseIf fname.EndsWith("txt", StringComparison.OrdinalIgnoreCase) Then
                    .ExportToText(fname)
                ElseIf fname.EndsWith("html", StringComparison.OrdinalIgnoreCase) Then
                    .ExportToHtml(fname)
                ElseIf fname.EndsWith("png", StringComparison.OrdinalIgnoreCase) Then
                    .ExportToImage(fname)
                ElseIf fname.EndsWith("mht", StringComparison.OrdinalIgnoreCase) Then
                    .ExportToMht(fname)
                ElseIf fname.EndsWith("rtf", StringComparison.OrdinalIgnoreCase) Then
                    .ExportToRtf(fname)
                ElseIf fname.EndsWith("csv", StringComparison.OrdinalIgnoreCase) Then
                    .ExportToCsv(fname)
                Else
                    .ExportToText(fname)
                End If
                ' Reached only when the export did not throw.
                HelpersUI.ReportFileSaved(fname)


            End With
        End If
    End Sub

    ''' <summary>
    ''' Exports the whole layout control, including the chart group, rather than the grid alone;
    ''' image and CSV are not offered here, and 3 is passed as the dialog's last argument instead of
    ''' 0.
    ''' </summary>
    Private Sub ExportView()
        Dim fname As String = ServiceProviders.Instance.GetProvider(Of ICommonDialogsService)().ShowSaveFile(Me.Text, "Excel 2007 file (*.xlsx)|*.xlsx|Excel file (*.xls)|*.xls|PDF document (*.pdf)|*.pdf|Text file (*.txt)|*.txt|HTML file (*.html)|*.html|Web Archive, single file (*.mht)|*.mht|Rich Text Format (*.rtf)|*.rtf", Nothing, 3)
        If fname IsNot Nothing AndAlso GlobalProperties.AppContext.Extensions.IsTrialExpired = False Then
            GlobalProperties.AppForms.StatusBarText = "Saving file..."
            ' Collapses the field list before exporting so that it is not part of the exported
            ' view.
            BrowserPivot2.grpFields.Expanded = False
            With BrowserPivot2.LayoutControl1

                If fname.EndsWith("xlsx", StringComparison.OrdinalIgnoreCase) Then
                    .ExportToXlsx(fname)
                ElseIf fname.EndsWith("xls", StringComparison.OrdinalIgnoreCase) Then
                    .ExportToXls(fname)
                ElseIf fname.EndsWith("pdf", StringComparison.OrdinalIgnoreCase) Then
                    .ExportToPdf(fname)
                ElseIf fname.EndsWith("txt", StringComparison.OrdinalIgnoreCase) Then
                    .ExportToText(fname)
                ElseIf fname.EndsWith("html", StringComparison.OrdinalIgnoreCase) Then
                    .ExportToHtml(fname)
                ElseIf fname.EndsWith("mht", StringComparison.OrdinalIgnoreCase) Then
                    .ExportToMht(fname)
                ElseIf fname.EndsWith("rtf", StringComparison.OrdinalIgnoreCase) Then
                    .ExportToRtf(fname)
                Else
                    .ExportToText(fname)
                End If
                HelpersUI.ReportFileSaved(fname)


            End With
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Writes the grid layout as XML to the chosen file, then raises LayoutSaved with that path;
    ''' nothing happens if the dialog is cancelled.
    ''' </summary>
    Private Sub SaveLayout()
        Dim fname As String = ServiceProviders.Instance.GetProvider(Of ICommonDialogsService)().ShowSaveFile(Me.Text, "Pivot Grid layout file (*.lplpglf)|*.lplpglf", Nothing, 0)

        If fname IsNot Nothing Then
            BrowserPivot2.pivotGrid.SaveLayoutToXml(fname)
            RaiseEvent LayoutSaved(Me, fname)
        End If
    End Sub

    ''' <summary>
    ''' With an empty name the user is prompted for a file; the returned string is the path that was
    ''' restored, or "" when the dialog was cancelled. A given non-empty path is restored without
    ''' prompting.
    ''' </summary>
    Public Function LoadLayout(ByVal fname As String) As String
        Try
            If fname = "" Then
                Dim resFname As String = ServiceProviders.Instance.GetProvider(Of ICommonDialogsService)().ShowOpenFile("Pivot Grid layout file (*.lplpglf)|*.lplpglf", 0, Nothing)
                If resFname IsNot Nothing Then
                    fname = resFname
                Else
                    fname = ""
                End If
            End If

            ' When the restore throws, the exception is reported as a warning and fname is still
            ' returned.
            If fname <> "" Then BrowserPivot2.pivotGrid.RestoreLayoutFromXml(fname)
        Catch ex As Exception ' Catch appearance file was not compatible with grid
            GlobalProperties.ExceptionHandler.HandleWarningException(ex)
        End Try
        Return fname
    End Function

    ''' <summary>
    ''' Resets the view through BrowserPivot2 only after the user confirms; failures are reported as
    ''' warnings.
    ''' </summary>
    Public Sub ClearLayout()
        Try
            If GlobalProperties.MessageBoxes.ShowConfirm("Are you sure you want to reset the current view?", "") Then
                BrowserPivot2.ClearLayout()
            End If
        Catch ex As Exception ' Catch appearance file was not compatible with grid
            GlobalProperties.ExceptionHandler.HandleWarningException(ex)
        End Try
    End Sub
#Region "Events"

    ''' <summary>
    ''' Raised by SaveLayout after a successful write, carrying the saved file path.
    ''' </summary>
    Public Event LayoutSaved(sender As frmPivotGrid, ByVal fileName As String)
#End Region


    ''' <summary>
    ''' Blocked when the trial has expired; otherwise delegates the copy to the pivot browser.
    ''' </summary>
    Protected Sub CopyGridDataToClipboard()
        If GlobalProperties.AppContext.Extensions.IsTrialExpired = True Then Exit Sub
        BrowserPivot2.CopyToClipboard()
    End Sub


    ''' <summary>
    ''' Prompts for a name for a new calculated field, asking again while the name already exists;
    ''' an empty answer ends the method without adding anything.
    ''' </summary>
    Public Sub AddField()
        Dim result As String = ""
        Do
            result = InputBox.Show("Please enter column name. After adding you should right click on the new field to set the formula expression and/or fields properties.", "New formula column", "Formula column")
            If result = "" Then
                Exit Sub
            End If
            ' Pivot field lookup by name returns Nothing when no field has that name, so a
            ' non-Nothing result means a duplicate.
            If BrowserPivot2.pivotGrid.Fields(result) IsNot Nothing Then

                GlobalProperties.MessageBoxes.ShowError("Field with name '" & result & "' already exists. Please choose different column name", "")

            End If
        Loop While BrowserPivot2.pivotGrid.Fields(result) IsNot Nothing
        ' The new field starts as an unbound decimal in the data area with the constant expression
        ' "0", so it shows zeros until the expression editor opened below sets a real formula.
        Dim pf As New PivotGridField(result, PivotArea.DataArea)
        pf.UnboundType = UnboundColumnType.Decimal
        pf.UnboundExpression = "0"
        ' Keeps the expression editor in the field's context menu so the formula can be changed
        ' later.
        pf.Options.ShowUnboundExpressionMenu = True
        pf.Visible = True

        BrowserPivot2.pivotGrid.Fields.Add(pf)
        BrowserPivot2.pivotGrid.ShowUnboundExpressionEditor(pf)

    End Sub

    ''' <summary>
    ''' Builds two temporary export targets named after the form title, with invalid file-name
    ''' characters passed through ReplaceAll, and hands them to the sharing wizard as deferred
    ''' delegates, so each file is written only when the wizard invokes its delegate.
    ''' </summary>
    Private Sub OpenShareDialogBox()

        Dim fname As String = Me.Text.Trim.ReplaceAll(IO.Path.GetInvalidFileNameChars, " ")
        Dim exportFiles As List(Of frmFileSharingWizard.FileExportDelegate) = New List(Of frmFileSharingWizard.FileExportDelegate)
        Dim xlsxFname = IO.Path.Combine(IO.Path.GetTempPath, fname & ".xlsx")
        Dim pdfFname = IO.Path.Combine(IO.Path.GetTempPath, fname & ".pdf")

        exportFiles.Add(New frmFileSharingWizard.FileExportDelegate() With {
            .FilePath = xlsxFname,
            .ExportDelegate = Sub(filePath As String)
                                  BrowserPivot2.pivotGrid.ExportToXlsx(filePath)
                              End Sub
                        })
        exportFiles.Add(New frmFileSharingWizard.FileExportDelegate() With {
            .FilePath = pdfFname,
            .ExportDelegate = Sub(filePath As String)
                                  ' The PDF export covers the whole layout, so the field list is
                                  ' collapsed first to keep it out of the document.
                                  BrowserPivot2.grpFields.Expanded = False
                                  BrowserPivot2.LayoutControl1.ExportToPdf(filePath)
                              End Sub
                        })
        CommonUiDialogs.ShowFileSharingWizard(exportFiles, True)

    End Sub
    ''' <summary>
    ''' Exports the grid to a temporary xlsx named after the form title and opens the email client
    ''' with it.
    ''' </summary>
    Private Sub OpenSendMailDialogBox()
        If GlobalProperties.AppContext.Extensions?.IsTrialExpired = True Then Exit Sub
        Dim fname As String = Me.Text.Trim.ReplaceAll(IO.Path.GetInvalidFileNameChars, " ")
        Dim xlsxFname = IO.Path.Combine(IO.Path.GetTempPath, fname & ".xlsx")
        Try
            fname = IO.Path.Combine(IO.Path.GetTempPath, fname)

            BrowserPivot2.pivotGrid.ExportToXlsx(xlsxFname)
            CommonUiDialogs.ShowEmailClient(xlsxFname, True)
        Finally
            If IO.File.Exists(xlsxFname) Then
                IO.File.Delete(xlsxFname)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Each of these handlers copies one check item's state into the matching grid option.
    ''' </summary>
    Private Sub chkShowColumnTotals_CheckedChanged(sender As Object, e As ItemClickEventArgs) Handles chkShowColumnTotals.CheckedChanged
        BrowserPivot2.pivotGrid.OptionsView.ShowColumnTotals = chkShowColumnTotals.Checked
    End Sub

    Private Sub chkShowRowTotals_CheckedChanged(sender As Object, e As ItemClickEventArgs) Handles chkShowRowTotals.CheckedChanged
        BrowserPivot2.pivotGrid.OptionsView.ShowRowTotals = chkShowRowTotals.Checked
    End Sub

    ''' <summary>
    ''' Tree row totals are only shown when row totals are on, so compact mode forces them on;
    ''' leaving compact mode restores Near or Far from the top button and the row totals setting
    ''' from its own check item.
    ''' </summary>
    Private Sub chkCompact_CheckedChanged(sender As Object, e As ItemClickEventArgs) Handles chkCompact.CheckedChanged
        If chkCompact.Checked = True Then
            BrowserPivot2.pivotGrid.OptionsView.ShowRowTotals = True
            BrowserPivot2.pivotGrid.OptionsView.RowTotalsLocation = PivotRowTotalsLocation.Tree
        Else
            BrowserPivot2.pivotGrid.OptionsView.RowTotalsLocation = If(btnRowTotalsTop.Checked, PivotRowTotalsLocation.Near, PivotRowTotalsLocation.Far)
            BrowserPivot2.pivotGrid.OptionsView.ShowRowTotals = chkShowRowTotals.Checked
        End If
    End Sub

    ''' <summary>
    ''' Checked puts row totals at Near, unchecked at Far; compact is then cleared because tree mode
    ''' would replace the chosen placement.
    ''' </summary>
    Private Sub btnRowTotalsTop_CheckedChanged(sender As Object, e As ItemClickEventArgs) Handles btnRowTotalsTop.CheckedChanged
        If btnRowTotalsTop.Checked = True Then
            BrowserPivot2.pivotGrid.OptionsView.RowTotalsLocation = PivotRowTotalsLocation.Near
        Else
            BrowserPivot2.pivotGrid.OptionsView.RowTotalsLocation = PivotRowTotalsLocation.Far
        End If
        chkCompact.Checked = False
    End Sub

    ''' <summary>
    ''' Checked puts column totals at Near (left), unchecked at Far.
    ''' </summary>
    Private Sub chkColumnTotalsPositionLeft_CheckedChanged(sender As Object, e As ItemClickEventArgs) Handles chkColumnTotalsPositionLeft.CheckedChanged
        BrowserPivot2.pivotGrid.OptionsView.ColumnTotalsLocation = If(chkColumnTotalsPositionLeft.Checked, DevExpress.XtraPivotGrid.PivotTotalsLocation.Near, DevExpress.XtraPivotGrid.PivotTotalsLocation.Far)
    End Sub

    ''' <summary>
    ''' Despite its name, this handler syncs the case-sensitive check item with
    ''' OptionsData.CaseSensitive.
    ''' </summary>
    Private Sub chkValuesPositionRows_CheckedChanged(sender As Object, e As ItemClickEventArgs) Handles chkCaseSensitive.CheckedChanged
        BrowserPivot2.pivotGrid.OptionsData.CaseSensitive = chkCaseSensitive.Checked
    End Sub

    Private Sub btnShowColumnGrandTotals_CheckedChanged(sender As Object, e As ItemClickEventArgs) Handles btnShowColumnGrandTotals.CheckedChanged
        BrowserPivot2.pivotGrid.OptionsView.ShowColumnGrandTotals = btnShowColumnGrandTotals.Checked
    End Sub

    Private Sub chkShowRowGrandTotals_CheckedChanged(sender As Object, e As ItemClickEventArgs) Handles chkShowRowGrandTotals.CheckedChanged
        BrowserPivot2.pivotGrid.OptionsView.ShowRowGrandTotals = chkShowRowGrandTotals.Checked
    End Sub

    Private Sub chkHrizonatalLines_CheckedChanged(sender As Object, e As ItemClickEventArgs) Handles chkHrizonatalLines.CheckedChanged
        BrowserPivot2.pivotGrid.OptionsView.ShowHorzLines = chkHrizonatalLines.Checked
    End Sub

    Private Sub btnVerticalLines_CheckedChanged(sender As Object, e As ItemClickEventArgs) Handles btnVerticalLines.CheckedChanged
        BrowserPivot2.pivotGrid.OptionsView.ShowVertLines = btnVerticalLines.Checked
    End Sub


End Class
