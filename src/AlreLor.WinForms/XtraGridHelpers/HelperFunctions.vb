' Puts DevExpress GridView instances into a standard browse-only setup or an editable setup, and
' gives each column an editor and display format suited to its data. SetGridForEditing first
' applies the full SetGridForViewOnly baseline and then overrides only the behaviour, navigator
' and customization options that editing needs. FormatColumns registers a fixed set of named
' repository editors on the grid control before calling FormatColumn for each column. FormatColumn
' assigns those editors by name only, so the names it uses must already exist in the control's
' RepositoryItems. For date and text columns the choice depends on sampled cell values, so the
' view should already hold its data. Two lookup functions scan row handles for cells equal to a
' given value.
Option Strict On
Option Explicit On
Imports DevExpress.XtraGrid.Views.Grid
Namespace XtraGridHelpers
''' <summary>
''' Only shared members and a private constructor, so the class is used without creating an
''' instance.
''' </summary>
Public NotInheritable Class HelperFunctions
    Private Sub New()
    End Sub
#Region "New Standard GridHelper Methods"
    ''' <summary>
    ''' Any option not set here keeps its view-only value from SetGridForViewOnly. Each call
    ''' attaches one more PopupMenuShowing handler to the view.
    ''' </summary>
    Public Shared Sub SetGridForEditing(gview As GridView)
        ' The view-only baseline runs first because it also enables the embedded navigator
        ' configured below. It wraps its own changes in BeginUpdate/EndUpdate, but the overrides
        ' that follow here run outside that block.
        SetGridForViewOnly(gview)
        ' Shows the record counter text plus the Cancel and Remove buttons, and hides the paging
        ' buttons that view-only mode turned on. Append stays hidden from the baseline.
        With gview.GridControl.EmbeddedNavigator
            .TextLocation = DevExpress.XtraEditors.NavigatorButtonsTextLocation.End
            .TextStringFormat = "{0} of {1}"
            .Buttons.CancelEdit.Visible = True
            .Buttons.Remove.Visible = True
            .Buttons.NextPage.Visible = False
            .Buttons.PrevPage.Visible = False
        End With
        With gview
            .OptionsBehavior.Editable = True
            .OptionsBehavior.ReadOnly = False
            .OptionsBehavior.AllowAddRows = DevExpress.Utils.DefaultBoolean.True
            .OptionsBehavior.AllowDeleteRows = DevExpress.Utils.DefaultBoolean.True
            ' The Append button stays hidden, so this new-item row at the bottom is the way users
            ' add rows.
            .OptionsView.NewItemRowPosition = NewItemRowPosition.Bottom
            .OptionsBehavior.EditorShowMode = DevExpress.Utils.EditorShowMode.MouseUp
            .OptionsView.ShowFooter = False
            .OptionsView.RowAutoHeight = True
            .OptionsFind.AlwaysVisible = False
            .OptionsFilter.AllowFilterEditor = False
            ' Column moving, filtering and grouping are locked so the editing layout stays fixed
            ' while rows are entered.
            .OptionsCustomization.AllowQuickHideColumns = False
            .OptionsCustomization.AllowColumnMoving = False
            .OptionsCustomization.AllowFilter = False
            .OptionsCustomization.AllowGroup = False
            .OptionsMenu.ShowAutoFilterRowItem = False
            .OptionsMenu.ShowConditionalFormattingItem = False
            .OptionsMenu.ShowFooterItem = False
            .OptionsCustomization.AllowGroup = False
            .OptionsView.ShowGroupPanel = False
        End With
        ' The handler reads AllowGroup each time a menu opens, so turning grouping back on later
        ' makes the hidden items show again. Menus other than the column header menu fail the
        ' TryCast and pass through untouched. Errors go to the debug exception handler rather than
        ' out of the event.
        AddHandler gview.PopupMenuShowing, Sub(sender As Object, e As PopupMenuShowingEventArgs)
                                               Try
                                                   Dim mnu = TryCast(e.Menu, DevExpress.XtraGrid.Menu.GridViewColumnMenu)
                                                   If mnu Is Nothing Then Return
                                                   For Each obj As DevExpress.Utils.Menu.DXMenuItem In mnu.Items
                                                       If Not gview.OptionsCustomization.AllowGroup Then
                                                           ' Tag is typed Object, so the GridStringId values
                                                           ' are boxed and compared with Object.Equals, which
                                                           ' matches on both enum type and value.
                                                           If Object.Equals(obj.Tag, CObj(CType(37, DevExpress.XtraGrid.Localization.GridStringId))) OrElse Object.Equals(obj.Tag, CObj(CType(76, DevExpress.XtraGrid.Localization.GridStringId))) Then
                                                               obj.Visible = False
                                                           End If
                                                       End If
                                                   Next
                                               Catch ex As Exception
                                                   GlobalProperties.ExceptionHandler.HandleDebugException(ex)
                                               End Try
                                           End Sub


    End Sub
    ''' <summary>
    ''' BeginUpdate and EndUpdate sit in Try/Finally, so the view is released from update mode even
    ''' when a setting throws partway through.
    ''' </summary>
    Public Shared Sub SetGridForViewOnly(gview As GridView)
        Try
            gview.BeginUpdate()
            gview.OptionsFind.AllowFindPanel = True
            gview.OptionsFind.AlwaysVisible = False
            gview.OptionsFind.ClearFindOnClose = True
            gview.OptionsFind.HighlightFindResults = True
            gview.OptionsFind.ShowCloseButton = True
            ' With FindMode Always, a search starts on its own once typing pauses for 700
            ' milliseconds. The "*" filter below makes it search every column.
            gview.OptionsFind.FindDelay = 700
            gview.OptionsFind.FindFilterColumns = "*"
            gview.OptionsFind.FindMode = DevExpress.XtraEditors.FindMode.Always
            gview.OptionsFind.ShowClearButton = True
            gview.OptionsFind.ShowFindButton = True
            gview.OptionsFind.SearchInPreview = False
            ' gridView.OptionsFilter
            gview.OptionsFilter.AllowColumnMRUFilterList = True
            gview.OptionsFilter.AllowMRUFilterList = True
            gview.OptionsFilter.AllowFilterEditor = True
            gview.OptionsFilter.AllowMultiSelectInCheckedFilterPopup = True
            gview.OptionsFilter.DefaultFilterEditorView = DevExpress.XtraEditors.FilterEditorViewMode.Text
            gview.OptionsFilter.ShowAllTableValuesInCheckedFilterPopup = True
            gview.OptionsFilter.ShowAllTableValuesInFilterPopup = True
            gview.OptionsFilter.UseNewCustomFilterDialog = True
            ' gridView.OptionsSelection
            gview.OptionsSelection.MultiSelect = True
            gview.OptionsSelection.UseIndicatorForSelection = True
            gview.OptionsSelection.EnableAppearanceFocusedCell = False
            gview.OptionsSelection.EnableAppearanceFocusedRow = True
            gview.OptionsSelection.MultiSelectMode = GridMultiSelectMode.CellSelect
            ' gridView.OptionsView
            gview.OptionsView.ColumnAutoWidth = False
            gview.OptionsView.RowAutoHeight = True
            gview.OptionsView.HeaderFilterButtonShowMode = DevExpress.XtraEditors.Controls.FilterButtonShowMode.SmartTag
            gview.OptionsView.EnableAppearanceEvenRow = True
            gview.OptionsView.EnableAppearanceOddRow = True
            gview.OptionsView.ShowIndicator = True
            gview.OptionsView.ShowFooter = True
            gview.OptionsView.ShowGroupPanel = False
            gview.OptionsView.WaitAnimationOptions = DevExpress.XtraEditors.WaitAnimationOptions.Indicator
            gview.OptionsView.GroupFooterShowMode = GroupFooterShowMode.VisibleAlways
            gview.OptionsView.NewItemRowPosition = NewItemRowPosition.None
            ' gridView.OptionsCustomization
            gview.OptionsCustomization.AllowColumnMoving = True
            gview.OptionsCustomization.AllowColumnResizing = True
            gview.OptionsCustomization.AllowFilter = True
            gview.OptionsCustomization.AllowGroup = True
            gview.OptionsCustomization.AllowQuickHideColumns = False
            gview.OptionsCustomization.AllowRowSizing = False
            gview.OptionsCustomization.AllowSort = True
            gview.OptionsHint.ShowCellHints = True
            gview.OptionsHint.ShowColumnHeaderHints = True
            gview.OptionsHint.ShowFooterHints = True
            ' gridView.OptionsBehavior
            gview.OptionsBehavior.CacheValuesOnRowUpdating = DevExpress.Data.CacheRowValuesMode.CacheAll
            gview.OptionsBehavior.AllowAddRows = DevExpress.Utils.DefaultBoolean.False
            gview.OptionsBehavior.AllowDeleteRows = DevExpress.Utils.DefaultBoolean.False
            gview.OptionsBehavior.AllowFixedGroups = DevExpress.Utils.DefaultBoolean.False
            gview.OptionsBehavior.ReadOnly = True
            ' gridView.OptionsClipboard
            gview.OptionsClipboard.CopyColumnHeaders = DevExpress.Utils.DefaultBoolean.True
            gview.OptionsClipboard.ClipboardMode = DevExpress.Export.ClipboardMode.Formatted
            ' gridView.OptionsPrint
            gview.OptionsPrint.UsePrintStyles = True
            gview.OptionsPrint.AllowCancelPrintExport = True
            gview.OptionsPrint.AutoWidth = True
            ' The export progress window is shown only when the process runs interactively, so a
            ' run without a desktop session gets no progress UI.
            gview.OptionsPrint.ShowPrintExportProgress = Environment.UserInteractive
            ' gridView.AppearancePrint.HeaderPanel
            gview.AppearancePrint.HeaderPanel.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Top
            gview.AppearancePrint.HeaderPanel.TextOptions.WordWrap = DevExpress.Utils.WordWrap.NoWrap
            gview.AppearancePrint.Row.TextOptions.WordWrap = DevExpress.Utils.WordWrap.NoWrap
            gview.AppearancePrint.OddRow.TextOptions.WordWrap = DevExpress.Utils.WordWrap.NoWrap
            ' gridView.Appearance
            gview.Appearance.HeaderPanel.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Top
            gview.Appearance.HeaderPanel.TextOptions.WordWrap = DevExpress.Utils.WordWrap.NoWrap
            gview.OptionsPrint.AutoWidth = True
            gview.OptionsMenu.ShowConditionalFormattingItem = True
            gview.OptionsMenu.ShowGroupSummaryEditorItem = True
            ' Saved layouts carry appearance, format rules and all options. The two Columns flags
            ' control how a restored layout's column set is merged with the view's current
            ' columns.
            gview.OptionsLayout.StoreAppearance = True
            gview.OptionsLayout.StoreFormatRules = True
            gview.OptionsLayout.StoreAllOptions = True
            gview.OptionsLayout.Columns.StoreAppearance = True
            gview.OptionsLayout.Columns.StoreAllOptions = True
            gview.OptionsLayout.Columns.AddNewColumns = True
            gview.OptionsLayout.Columns.RemoveOldColumns = False
            ' SetGridForEditing depends on this line, because it changes navigator buttons without
            ' enabling the navigator itself.
            gview.GridControl.UseEmbeddedNavigator = True
            With gview.GridControl.EmbeddedNavigator
                .TextLocation = DevExpress.XtraEditors.NavigatorButtonsTextLocation.End
                .TextStringFormat = "{0} of {1}"
                .Buttons.Edit.Visible = False
                .Buttons.First.Visible = True
                .Buttons.Last.Visible = True
                .Buttons.NextPage.Visible = True
                .Buttons.PrevPage.Visible = True
                .Buttons.EndEdit.Visible = False
                .Buttons.Append.Visible = False
                .Buttons.Remove.Visible = False
                .Buttons.CancelEdit.Visible = False
            End With
        Finally
            gview.EndUpdate()
        End Try
    End Sub
#End Region
#Region "New Custom Grid Helper Methods"
    ''' <summary>
    ''' An explicit NullReferenceException is thrown when grid is Nothing, before anything is
    ''' touched. Resize controls whether column widths are fitted after formatting.
    ''' </summary>
    Public Shared Sub FormatColumns(grid As GridView, Resize As Boolean)
        If grid Is Nothing Then Throw New NullReferenceException("Parameter 'grid' is null!")
        ' The indicator widens by 10 pixels per digit of the current row count, plus 9. For
        ' example, 1234 rows gives 4 digits and a width of 49. The width is computed from RowCount
        ' at call time only.
        grid.IndicatorWidth = 10 * grid.RowCount.ToString.Length + 9
        ' Each editor is added only when no item with that name exists yet. Repeat calls therefore
        ' reuse the existing items, and an item already registered under the same name keeps its
        ' own settings.
        If grid.GridControl.RepositoryItems("textMultilineEdit") Is Nothing Then
            Dim txt As New AlreLor.WinForms.Misc.RepositoryItemMultiLineButtonEdit
            txt.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Top
            txt.Name = "textMultilineEdit"
            txt.ExportMode = DevExpress.XtraEditors.Repository.ExportMode.DisplayText
            ' The sender is the in-place editor. Its text and read-only state are passed to the
            ' multi-line text dialog service. A Nothing result leaves the cell text unchanged, and
            ' failures go to the application exception handler.
            AddHandler txt.ButtonClick, Sub(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs)
                                            Try
                                                Dim gv = CType(sender, DevExpress.XtraEditors.BaseEdit)
                                                gv.Properties.ExportMode = DevExpress.XtraEditors.Repository.ExportMode.DisplayText
                                                Dim newv = ServiceProviders.Instance.GetProvider(Of AlreLor.Services.UI.ICommonDialogsService).ShowMultiLineTextEditor(gv.Text, gv.ReadOnly)
                                                If newv IsNot Nothing Then
                                                    gv.Text = newv
                                                End If

                                            Catch ex As Exception
                                                GlobalProperties.ExceptionHandler.HandleAppException(ex)
                                            End Try
                                        End Sub
            grid.GridControl.RepositoryItems.Add(txt)
        End If
        If grid.GridControl.RepositoryItems("textEdit") Is Nothing Then


            Dim txt As New DevExpress.XtraEditors.Repository.RepositoryItemTextEdit
            txt.Name = "textEdit"
            grid.GridControl.RepositoryItems.Add(txt)
        End If
        If grid.GridControl.RepositoryItems("textIntegerEdit") Is Nothing Then
            Dim txt As New DevExpress.XtraEditors.Repository.RepositoryItemTextEdit
            txt.Name = "textIntegerEdit"
            ' With MaskType None, no input mask is enforced while editing; the mask string is only
            ' kept on the item. The column's DisplayFormat, set in FormatColumn, controls how
            ' values look.
            txt.Mask.EditMask = "#,##0"
            txt.Mask.UseMaskAsDisplayFormat = False
            txt.Mask.MaskType = DevExpress.XtraEditors.Mask.MaskType.None
            grid.GridControl.RepositoryItems.Add(txt)
        End If
        If grid.GridControl.RepositoryItems("textIntegerEditNoFormat") Is Nothing Then
            Dim txt As New DevExpress.XtraEditors.Repository.RepositoryItemTextEdit
            txt.Name = "textIntegerEditNoFormat"
            txt.Mask.EditMask = "####"
            txt.Mask.UseMaskAsDisplayFormat = False
            txt.Mask.MaskType = DevExpress.XtraEditors.Mask.MaskType.None
            grid.GridControl.RepositoryItems.Add(txt)
        End If
        If grid.GridControl.RepositoryItems("textDecimalEdit") Is Nothing Then
            Dim txt As New DevExpress.XtraEditors.Repository.RepositoryItemTextEdit
            txt.Name = "textDecimalEdit"
            txt.Mask.EditMask = "#,##0.00##"
            txt.Mask.UseMaskAsDisplayFormat = False
            txt.Mask.MaskType = DevExpress.XtraEditors.Mask.MaskType.None
            grid.GridControl.RepositoryItems.Add(txt)
        End If
        If grid.GridControl.RepositoryItems("textFullDateTimeEdit") Is Nothing Then
            Dim txt As New DevExpress.XtraEditors.Repository.RepositoryItemTextEdit
            ' Unlike the numeric editors, the date and time editors use a DateTime mask, so input
            ' is constrained to the given pattern while editing.
            txt.Mask.MaskType = DevExpress.XtraEditors.Mask.MaskType.DateTime
            txt.Mask.EditMask = "yyyy-MM-dd HH:mm:ss.fff"
            txt.Mask.UseMaskAsDisplayFormat = False
            txt.Name = "textFullDateTimeEdit"
            grid.GridControl.RepositoryItems.Add(txt)
        End If
        If grid.GridControl.RepositoryItems("textTimeEditHHMMSS") Is Nothing Then
            Dim txt As New DevExpress.XtraEditors.Repository.RepositoryItemTextEdit
            txt.Mask.MaskType = DevExpress.XtraEditors.Mask.MaskType.DateTime
            txt.Mask.EditMask = "HH:mm:ss"
            txt.Mask.UseMaskAsDisplayFormat = False
            txt.Name = "textTimeEditHHMMSS"
            grid.GridControl.RepositoryItems.Add(txt)
        End If
        If grid.GridControl.RepositoryItems("textTimeEditHHMMSSFFF") Is Nothing Then
            Dim txt As New DevExpress.XtraEditors.Repository.RepositoryItemTextEdit
            txt.Mask.MaskType = DevExpress.XtraEditors.Mask.MaskType.DateTime
            txt.Mask.EditMask = "HH:mm:ss.fff"
            txt.Mask.UseMaskAsDisplayFormat = False
            txt.Name = "textTimeEditHHMMSSFFF"
            grid.GridControl.RepositoryItems.Add(txt)
        End If
        If grid.GridControl.RepositoryItems("textDateEdit") Is Nothing Then
            Dim txt As New DevExpress.XtraEditors.Repository.RepositoryItemTextEdit
            txt.Mask.MaskType = DevExpress.XtraEditors.Mask.MaskType.DateTime
            txt.Name = "textDateEdit"
            ' "d" is the culture's short date pattern, so the editing layout follows the current
            ' culture.
            txt.Mask.EditMask = "d"
            txt.Mask.UseMaskAsDisplayFormat = False
            grid.GridControl.RepositoryItems.Add(txt)
        End If

        If grid.GridControl.RepositoryItems("textCheckEdit") Is Nothing Then
            Dim txt As New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
            txt.Name = "textCheckEdit"
            ' AllowGrayed gives the check box a third, indeterminate state for cells that hold no
            ' Boolean value.
            txt.AllowGrayed = True
            grid.GridControl.RepositoryItems.Add(txt)
        End If
        If grid.GridControl.RepositoryItems("textUrlEdit") Is Nothing Then
            Dim txt As New DevExpress.XtraEditors.Repository.RepositoryItemHyperLinkEdit
            ' The link is not started by clicking the empty space beside the text, and a single
            ' click does not start it either.
            txt.StartLinkOnClickingEmptySpace = False
            txt.SingleClick = False
            txt.Name = "textUrlEdit"
            txt.Mask.EditMask = ""
            txt.Mask.UseMaskAsDisplayFormat = False
            grid.GridControl.RepositoryItems.Add(txt)
        End If
        ' Runs after every editor above is registered, because FormatColumn only sets
        ' ColumnEditName strings.
        For Each col As DevExpress.XtraGrid.Columns.GridColumn In grid.Columns
            FormatColumn(col)
        Next
        ' Column widths are fitted only after editors and formats are assigned, so the measurement
        ' uses the final display text.
        If Resize Then
            grid.BestFitColumns(True)
        End If
    End Sub
    ''' <summary>
    ''' The column's data type picks an editor name and alignment. A display format string is set
    ''' only when the column has none, so a preset format survives. Date and text columns read up to
    ''' maxRowsToCheck rows of the view to decide.
    ''' </summary>
    Public Shared Sub FormatColumn(ByRef col As DevExpress.XtraGrid.Columns.GridColumn)
        Dim maxRowsToCheck As Integer = 50
        col.AppearanceCell.TextOptions.WordWrap = DevExpress.Utils.WordWrap.NoWrap
        col.AppearanceHeader.TextOptions.WordWrap = DevExpress.Utils.WordWrap.NoWrap
        ' Boolean and nullable Boolean columns are centred and use the three-state check editor.
        If col.ColumnType Is GetType(Boolean) OrElse col.ColumnType Is GetType(Boolean?) Then
            col.AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
            col.AppearanceCell.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Top
            col.ColumnEditName = "textCheckEdit"
        ElseIf col.ColumnType Is GetType(Integer) OrElse col.ColumnType Is GetType(Long) OrElse col.ColumnType Is GetType(Integer?) OrElse col.ColumnType Is GetType(Long?) OrElse col.ColumnType Is GetType(Byte) OrElse col.ColumnType Is GetType(Byte?) OrElse col.ColumnType Is GetType(Short) OrElse col.ColumnType Is GetType(Short?) Then
            col.AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
            col.AppearanceCell.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Top
            ' The field name is compared in lower case. For the two named id fields, FormatType
            ' None shows the value unformatted (12345, not 12,345), and the editor's mask has no
            ' group separator.
            Select Case col.FieldName.ToLower
                Case "eventid", "processid"
                    col.ColumnEditName = "textIntegerEditNoFormat"
                    col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.None
                Case Else
                    col.ColumnEditName = "textIntegerEdit"
                    col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric
            End Select
            ' In a culture that groups with commas, 1234567 shows as 1,234,567 under this default.
            If String.IsNullOrEmpty(col.DisplayFormat.FormatString) Then
                col.DisplayFormat.FormatString = "#,##0"
            End If
        ElseIf col.ColumnType Is GetType(Double) OrElse col.ColumnType Is GetType(Decimal) OrElse col.ColumnType Is GetType(Double?) OrElse col.ColumnType Is GetType(Decimal?) Then
            col.AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
            col.AppearanceCell.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Top
            col.ColumnEditName = "textDecimalEdit"
            col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric
            ' The format shows at least two and at most four decimals: 1234.5 shows as 1,234.50
            ' and 3.14159 as 3.1416.
            If String.IsNullOrEmpty(col.DisplayFormat.FormatString) Then
                col.DisplayFormat.FormatString = "#,##0.00##"
            End If
        ElseIf col.ColumnType Is GetType(DateTimeOffset) OrElse col.ColumnType Is GetType(DateTimeOffset?) Then
            ' DateTimeOffset values always get the full date-time editor and, when no format is
            ' set, the general "G" pattern, without sampling any rows.
            col.AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
            col.AppearanceCell.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Top
            col.ColumnEditName = "textFullDateTimeEdit"
            If String.IsNullOrEmpty(col.DisplayFormat.FormatString) Then
                col.DisplayFormat.FormatString = "G"
            End If
        ElseIf col.ColumnType Is GetType(TimeSpan) OrElse col.ColumnType Is GetType(TimeSpan?) Then
            ' TimeSpan columns are handled here with the full date-time editor and a "G" default,
            ' and skip the sampling done for Date columns.
            col.AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
            col.AppearanceCell.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Top
            col.ColumnEditName = "textFullDateTimeEdit"
            If String.IsNullOrEmpty(col.DisplayFormat.FormatString) Then
                col.DisplayFormat.FormatString = "G"
            End If
        ElseIf col.ColumnType Is GetType(Date) OrElse col.ColumnType Is GetType(Date?) OrElse col.ColumnType Is GetType(Date) OrElse col.ColumnType Is GetType(Date?) OrElse col.ColumnType Is GetType(TimeSpan) OrElse col.ColumnType Is GetType(TimeSpan?) Then
            col.AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
            col.AppearanceCell.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Top
            Dim dateFormat As String = ""
            ' The upper bound is inclusive, and the guard on the next line stops at the last row.
            ' The loop therefore reads the first min(RowCount, 51) rows.
            For i As Integer = 0 To Math.Min(maxRowsToCheck, col.View.RowCount)
                If col.View.RowCount - 1 < i Then Exit For
                Dim obj = col.View.GetRowCellValue(i, col)
                ' Nothing and DBNull cells are skipped. If every sampled cell is empty, no format
                ' is picked and the column falls through to the full date-time editor.
                If obj IsNot Nothing AndAlso Not IsDBNull(obj) Then
                    Dim dt As Date
                    If col.ColumnType Is GetType(TimeSpan) OrElse col.ColumnType Is GetType(TimeSpan?) Then
                        Dim ts = CType(obj, TimeSpan)
                        ' The ticks become a date in year 1. Adding 1899 years moves it to 1
                        ' January 1900, so the time-only checks below apply; for example, 01:30:00
                        ' becomes 1900-01-01 01:30:00.
                        dt = New Date(ts.Ticks, DateTimeKind.Local)
                        dt = dt.AddYears(1899)
                    Else
                        dt = CDate(obj)
                    End If
                    ' Midnight-free values on 1 January of 1900, 1970 or year 1 are treated as
                    ' pure times. The first kind seen sticks, with one exception: milliseconds
                    ' upgrade "T". For example, rows 1900-01-01 08:00 then 2020-05-01 00:00 end as
                    ' "T", because "d" is set only while nothing else has been chosen.
                    If (dt.Day = 1 And dt.Month = 1 And (dt.Year = 1900 OrElse dt.Year = 1970 OrElse dt.Year = 1)) And dt.Millisecond = 0 Then 'time format: HH:mm:ss
                        If dateFormat = "" Then
                            dateFormat = "T"
                        End If
                    ElseIf (dt.Day = 1 And dt.Month = 1 And (dt.Year = 1900 OrElse dt.Year = 1970 OrElse dt.Year = 1)) And dt.Millisecond > 0 Then  'time format: HH:mm:ss.fff
                        If dateFormat = "" OrElse dateFormat = "T" Then
                            dateFormat = "HH:mm:ss.fff"
                        End If
                    ElseIf dt.Hour = 0 And dt.Minute = 0 And dt.Second = 0 And dt.Millisecond = 0 Then 'date format: yyyy-MM-dd
                        If dateFormat = "" Then
                            dateFormat = "d"
                        End If
                    ElseIf dt.Millisecond <> 0 Then
                        ' A real date with milliseconds needs the widest format, so sampling stops
                        ' here. The next branch sets "G" for any other timed date unless this
                        ' format was already chosen.
                        dateFormat = "yyyy-MM-dd HH:mm:ss.fff"
                        Exit For
                    ElseIf Not dateFormat = "yyyy-MM-dd HH:mm:ss.fff" Then
                        dateFormat = "G"
                    End If
                End If
            Next
            ' Each chosen format maps to its matching named editor, and the general or empty cases
            ' use the full date-time editor.
            If dateFormat = "T" Then
                col.ColumnEditName = "textTimeEditHHMMSS"
            ElseIf dateFormat = "HH:mm:ss.fff" Then
                col.ColumnEditName = "textTimeEditHHMMSSFFF"
            ElseIf dateFormat = "d" Then
                col.ColumnEditName = "textDateEdit"
            Else

                col.ColumnEditName = "textFullDateTimeEdit"
            End If
            ' Custom is used unless the column is already set to DateTime, so the chosen pattern
            ' is applied as a custom string.
            If col.DisplayFormat.FormatType <> DevExpress.Utils.FormatType.DateTime Then
                col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Custom
            End If
            ' This only fills an empty format string. If no rows had values, the chosen format is
            ' also empty and the string stays unset.
            If String.IsNullOrEmpty(col.DisplayFormat.FormatString) Then
                col.DisplayFormat.FormatString = dateFormat
            End If
        Else
            ' Any other type is handled by sampling display text to choose a URL, single-line or
            ' multi-line editor.
            col.AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
            col.AppearanceCell.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Top
            Dim useMLE As Boolean = False
            Dim allRowsEmpty As Boolean = True
            Dim val As String
            ' The counter starts at the sample size and drops by one per well-formed absolute URL,
            ' so reaching zero means every sampled row was a URL. An empty cell never decrements
            ' it: 49 URLs plus one empty row leaves 1, which gives a plain text editor.
            Dim monitoredRowCounter As Integer = Math.Min(maxRowsToCheck, col.View.RowCount)
            For i As Integer = 0 To Math.Min(maxRowsToCheck, col.View.RowCount) - 1
                ' Display text is tested, so what users see decides the editor, not the raw value.
                val = CType(col.View.GetRowCellDisplayText(i, col), String)
                If Not String.IsNullOrEmpty(val) Then
                    allRowsEmpty = False
                    Dim validUrl As Boolean = Uri.IsWellFormedUriString(val, UriKind.Absolute)
                    If validUrl Then
                        monitoredRowCounter -= 1
                    ElseIf val.Length > 80 OrElse val.Contains(vbCrLf) Then
                        useMLE = True
                        Exit For
                    End If
                End If
            Next
            ' With zero rows the counter already starts at 0, and the allRowsEmpty check keeps an
            ' empty grid from getting the URL editor.
            If Not allRowsEmpty AndAlso monitoredRowCounter = 0 Then
                col.ColumnEditName = "textUrlEdit"
            ElseIf Not useMLE Then
                col.ColumnEditName = "textEdit"
            Else
                col.ColumnEditName = "textMultilineEdit"
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns the first row handle from 0 to RowCount - 1 whose cell in Column equals value, in
    ''' current view order. It returns Integer.MinValue when nothing matches, so callers must test
    ''' for that rather than for a negative handle.
    ''' </summary>
    Public Shared Function GetRowHandleByColumnValue(view As GridView, Column As DevExpress.XtraGrid.Columns.GridColumn, value As Object) As Integer
        Dim invalidHandle As Integer = Integer.MinValue
        For i As Integer = 0 To view.RowCount - 1
            Dim rowcellvalue = CObj(view.GetRowCellValue(i, Column))
            ' Object.Equals treats Nothing on both sides as a match and compares boxed values by
            ' type: a boxed Integer 5 does not equal a boxed Long 5.
            If Object.Equals(rowcellvalue, value) Then
                Return i
            End If
        Next
        Return invalidHandle
    End Function
    ''' <summary>
    ''' Collects every matching row handle in ascending order, and returns an empty list when none
    ''' match.
    ''' </summary>
    Public Shared Function GetRowHandlesByColumnValue(view As GridView, Column As DevExpress.XtraGrid.Columns.GridColumn, value As Object) As List(Of Integer)
        Dim retVal As New List(Of Integer)
        For i As Integer = 0 To view.RowCount - 1
            Dim rowcellvalue = view.GetRowCellValue(i, Column)
            ' A value of Nothing matches only cells that return Nothing. A DBNull cell is a real
            ' object, so it matches only when value is DBNull too.
            If rowcellvalue Is Nothing AndAlso value Is Nothing Then
                retVal.Add(i)
            ElseIf rowcellvalue IsNot Nothing AndAlso rowcellvalue.Equals(value) Then
                retVal.Add(i)
            End If
        Next
        Return retVal
    End Function
#End Region

End Class
End Namespace
