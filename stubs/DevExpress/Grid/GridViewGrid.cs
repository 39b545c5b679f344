// Stand-in for DevExpress.XtraGrid.Views.Grid (GridView, its options, events and hit info).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml.Linq;
using DevExpress.Utils;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Menu;
using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraGrid.Views.Grid.ViewInfo;

namespace DevExpress.XtraGrid.Views.Grid
{
    /// <summary>
    /// Builds the grid view's option objects, event arguments and hit info, and raises the styling,
    /// scroll-annotation, indicator-drawing and menu events to whatever handlers are attached. The
    /// constructor hands the view to OptionsView and OptionsSelection, so setting MultiSelect,
    /// MultiSelectMode, ShowIndicator, ShowColumnHeaders or ShowAutoFilterRow calls LayoutChanged.
    /// A cell's appearance starts from the format conditions, after which RowStyle and then
    /// RowCellStyle handlers change the same AppearanceObject. Several commands open plain WinForms
    /// dialogs, and part of OptionsView and OptionsSelection plus the caption is written to and
    /// read from XML attributes.
    /// </summary>
    public enum DetailMode { Default, Classic, Embedded }
    public enum GridBestFitMode { Default, Fast, Full }
    public enum GridEditingMode { Default, Inplace, EditForm, EditFormInplace, EditFormInplaceHideCurrentRow }
    public enum GridMenuType { User, Summary, Column, Group, Row }
    public enum GridMultiSelectMode { RowSelect, CellSelect, CheckBoxRowSelect }
    public enum GroupFooterShowMode { Hidden, VisibleIfExpanded, VisibleAlways }
    public enum NewItemRowPosition { None, Top, Bottom }

    public delegate void RowStyleEventHandler(object sender, RowStyleEventArgs e);
    public class RowStyleEventArgs : EventArgs
    {
        public RowStyleEventArgs(int rowHandle, AppearanceObject appearance) { RowHandle = rowHandle; Appearance = appearance; }
        public int RowHandle { get; }
        public AppearanceObject Appearance { get; }
        public bool HighPriority { get; set; }
    }
    public delegate void RowCellStyleEventHandler(object sender, RowCellStyleEventArgs e);
    public class RowCellStyleEventArgs : EventArgs
    {
        public RowCellStyleEventArgs(int rowHandle, GridColumn column, AppearanceObject appearance) { RowHandle = rowHandle; Column = column; Appearance = appearance; }
        public int RowHandle { get; }
        public GridColumn Column { get; }
        public AppearanceObject Appearance { get; }
    }

    public class GridScrollAnnotationInfo
    {
        public Color Color { get; set; }
        public int RowHandle { get; set; }
    }
    public delegate void GridCustomScrollAnnotationsEventHandler(object sender, GridCustomScrollAnnotationsEventArgs e);
    public class GridCustomScrollAnnotationsEventArgs : EventArgs
    {
        public List<GridScrollAnnotationInfo> Annotations { get; set; }
    }

    public delegate void PopupMenuShowingEventHandler(object sender, PopupMenuShowingEventArgs e);
    public class PopupMenuShowingEventArgs : EventArgs
    {
        public PopupMenuShowingEventArgs(GridMenuType menuType, GridViewMenu menu, GridHitInfo hitInfo, Point point) { MenuType = menuType; Menu = menu; HitInfo = hitInfo; Point = point; }
        public GridMenuType MenuType { get; }
        public GridViewMenu Menu { get; set; }
        public GridHitInfo HitInfo { get; }
        public Point Point { get; }
        public bool Allow { get; set; } = true;
    }

    public class IndicatorObjectInfoArgs
    {
        public string DisplayText { get; set; } = "";
        public int ImageIndex { get; set; } = -1;
        public bool IsRowIndicator { get; set; } = true;
        public Rectangle Bounds { get; set; }
    }
    /// <summary>Draws on the graphics of the cell being painted.</summary>
    public class GraphicsCache
    {
        public GraphicsCache(Graphics g) { Graphics = g; }
        public Graphics Graphics { get; }
        public void DrawImageUnscaled(Image image, Rectangle bounds) { if (image != null) Graphics.DrawImageUnscaled(image, bounds); }
        public void DrawImage(Image image, Rectangle bounds) { if (image != null) Graphics.DrawImage(image, bounds); }
        public void DrawString(string s, Font font, Brush brush, Rectangle bounds) => Graphics.DrawString(s, font, brush, bounds);
        public void FillRectangle(Color color, Rectangle bounds) { using (var b = new SolidBrush(color)) Graphics.FillRectangle(b, bounds); }
    }
    public delegate void RowIndicatorCustomDrawEventHandler(object sender, RowIndicatorCustomDrawEventArgs e);
    public class RowIndicatorCustomDrawEventArgs : EventArgs
    {
        private readonly Action _defaultDraw;
        public RowIndicatorCustomDrawEventArgs(GraphicsCache cache, int rowHandle, Rectangle bounds, IndicatorObjectInfoArgs info, Action defaultDraw)
        { Cache = cache; RowHandle = rowHandle; Bounds = bounds; Info = info; _defaultDraw = defaultDraw; }
        public GraphicsCache Cache { get; }
        public Graphics Graphics => Cache?.Graphics;
        public int RowHandle { get; }
        public Rectangle Bounds { get; }
        public IndicatorObjectInfoArgs Info { get; }
        public bool Handled { get; set; }
        public void DefaultDraw() => _defaultDraw?.Invoke();
    }

    // ---------------- options ----------------
    public class GridOptionsBehavior
    {
        public DefaultBoolean AllowAddRows { get; set; }
        public DefaultBoolean AllowDeleteRows { get; set; }
        public DefaultBoolean AllowFixedGroups { get; set; }
        public DevExpress.Data.CacheRowValuesMode CacheValuesOnRowUpdating { get; set; }
        public bool Editable { get; set; } = true;
        public bool ReadOnly { get; set; }
        public GridEditingMode EditingMode { get; set; }
        public EditorShowMode EditorShowMode { get; set; }
        public bool AutoPopulateColumns { get; set; } = true;
    }
    public class GridOptionsClipboard
    {
        public DevExpress.Export.ClipboardMode ClipboardMode { get; set; }
        public DefaultBoolean CopyColumnHeaders { get; set; }
        public DevExpress.Export.ProgressMode ShowProgress { get; set; }
        public DefaultBoolean AllowFormattedMode { get; set; }
    }
    public class GridOptionsCustomization
    {
        public bool AllowColumnMoving { get; set; } = true;
        public bool AllowColumnResizing { get; set; } = true;
        public bool AllowFilter { get; set; } = true;
        public bool AllowGroup { get; set; } = true;
        public bool AllowQuickHideColumns { get; set; } = true;
        public bool AllowRowSizing { get; set; }
        public bool AllowSort { get; set; } = true;
    }
    public class GridOptionsDetail
    {
        public bool AllowZoomDetail { get; set; } = true;
        public bool AutoZoomDetail { get; set; }
        public DetailMode DetailMode { get; set; }
        public bool EnableDetailToolTip { get; set; }
        public bool EnableMasterViewMode { get; set; } = true;
        public bool ShowDetailTabs { get; set; } = true;
        public DefaultBoolean ShowEmbeddedDetailIndent { get; set; }
        public bool SmartDetailExpand { get; set; } = true;
        public bool SmartDetailHeight { get; set; }
    }
    public class GridOptionsFilter
    {
        public bool AllowColumnMRUFilterList { get; set; } = true;
        public bool AllowFilterEditor { get; set; } = true;
        public bool AllowMRUFilterList { get; set; } = true;
        public bool AllowMultiSelectInCheckedFilterPopup { get; set; } = true;
        public DevExpress.XtraEditors.ColumnFilterPopupMode ColumnFilterPopupMode { get; set; }
        public DevExpress.XtraEditors.FilterEditorViewMode DefaultFilterEditorView { get; set; }
        public bool ShowAllTableValuesInCheckedFilterPopup { get; set; }
        public bool ShowAllTableValuesInFilterPopup { get; set; }
        public bool UseNewCustomFilterDialog { get; set; }
    }
    public class GridOptionsHint
    {
        public bool ShowCellHints { get; set; } = true;
        public bool ShowColumnHeaderHints { get; set; } = true;
        public bool ShowFooterHints { get; set; } = true;
    }
    public class GridOptionsMenu
    {
        public bool EnableColumnMenu { get; set; } = true;
        public bool EnableFooterMenu { get; set; } = true;
        public bool EnableGroupPanelMenu { get; set; } = true;
        public bool ShowAutoFilterRowItem { get; set; } = true;
        public bool ShowConditionalFormattingItem { get; set; }
        public bool ShowFooterItem { get; set; }
        public bool ShowGroupSummaryEditorItem { get; set; }
    }
    public class GridOptionsPrint
    {
        public bool AllowCancelPrintExport { get; set; } = true;
        public bool AutoWidth { get; set; } = true;
        public bool EnableAppearanceEvenRow { get; set; }
        public bool EnableAppearanceOddRow { get; set; }
        public bool ExpandAllDetails { get; set; }
        public bool ExpandAllGroups { get; set; } = true;
        public bool PrintDetails { get; set; }
        public bool PrintFilterInfo { get; set; }
        public bool PrintFixedColumnsOnEveryPage { get; set; }
        public bool PrintFooter { get; set; } = true;
        public bool PrintGroupFooter { get; set; } = true;
        public bool PrintHeader { get; set; } = true;
        public bool PrintHorzLines { get; set; } = true;
        public bool PrintPreview { get; set; }
        public bool PrintSelectedRowsOnly { get; set; }
        public bool PrintVertLines { get; set; } = true;
        public bool ShowPrintExportProgress { get; set; } = true;
        public bool UsePrintStyles { get; set; } = true;
    }
    public class GridOptionsScrollAnnotations
    {
        public DefaultBoolean ShowCustomAnnotations { get; set; }
        public DefaultBoolean ShowErrors { get; set; }
        public DefaultBoolean ShowFocusedRow { get; set; }
        public DefaultBoolean ShowSelectedRows { get; set; }
    }
    public class GridOptionsSelection
    {
        internal GridView View;
        private bool _multi;
        private GridMultiSelectMode _mode;
        public bool EnableAppearanceFocusedCell { get; set; } = true;
        public bool EnableAppearanceFocusedRow { get; set; } = true;
        public bool MultiSelect { get => _multi; set { _multi = value; View?.LayoutChanged(); } }
        public GridMultiSelectMode MultiSelectMode { get => _mode; set { _mode = value; View?.LayoutChanged(); } }
        public DefaultBoolean ShowCheckBoxSelectorInPrintExport { get; set; }
        public bool UseIndicatorForSelection { get; set; } = true;
    }
    public class GridOptionsView
    {
        internal GridView View;
        private bool _showIndicator = true, _showColumnHeaders = true, _showAutoFilterRow;
        public bool AllowCellMerge { get; set; }
        public int BestFitMaxRowCount { get; set; } = -1;
        public GridBestFitMode BestFitMode { get; set; }
        public bool ColumnAutoWidth { get; set; } = true;
        public bool EnableAppearanceEvenRow { get; set; }
        public bool EnableAppearanceOddRow { get; set; }
        public GroupFooterShowMode GroupFooterShowMode { get; set; }
        public DevExpress.XtraEditors.Controls.FilterButtonShowMode HeaderFilterButtonShowMode { get; set; }
        public NewItemRowPosition NewItemRowPosition { get; set; }
        public bool RowAutoHeight { get; set; }
        public bool ShowAutoFilterRow { get => _showAutoFilterRow; set { _showAutoFilterRow = value; View?.LayoutChanged(); } }
        public ShowButtonModeEnum ShowButtonMode { get; set; }
        public bool ShowColumnHeaders { get => _showColumnHeaders; set { _showColumnHeaders = value; View?.LayoutChanged(); } }
        public bool ShowFooter { get; set; }
        public bool ShowGroupPanel { get; set; } = true;
        public bool ShowGroupedColumns { get; set; }
        public DefaultBoolean ShowHorizontalLines { get; set; }
        public bool ShowIndicator { get => _showIndicator; set { _showIndicator = value; View?.LayoutChanged(); } }
        public DefaultBoolean ShowVerticalLines { get; set; }
        public DevExpress.XtraEditors.WaitAnimationOptions WaitAnimationOptions { get; set; }
    }
    public class GridViewAppearances
    {
        public AppearanceObject HeaderPanel { get; } = new AppearanceObject();
        public AppearanceObject Row { get; } = new AppearanceObject();
        public AppearanceObject OddRow { get; } = new AppearanceObject();
        public AppearanceObject EvenRow { get; } = new AppearanceObject();
        public AppearanceObject FocusedRow { get; } = new AppearanceObject();
        public AppearanceObject SelectedRow { get; } = new AppearanceObject();
        public AppearanceObject FooterPanel { get; } = new AppearanceObject();
        public AppearanceObject GroupRow { get; } = new AppearanceObject();
    }

    /// <summary>The table view: columns in a grid, with the options, events and commands the program uses.</summary>
    public class GridView : ColumnView
    {
        public GridView() { OptionsView.View = this; OptionsSelection.View = this; }
        public GridView(GridControl ownerGrid) : this() { GridControl = ownerGrid; }

        public GridOptionsBehavior OptionsBehavior { get; } = new GridOptionsBehavior();
        public GridOptionsClipboard OptionsClipboard { get; } = new GridOptionsClipboard();
        public GridOptionsCustomization OptionsCustomization { get; } = new GridOptionsCustomization();
        public GridOptionsDetail OptionsDetail { get; } = new GridOptionsDetail();
        public GridOptionsFilter OptionsFilter { get; } = new GridOptionsFilter();
        public GridOptionsHint OptionsHint { get; } = new GridOptionsHint();
        public GridOptionsMenu OptionsMenu { get; } = new GridOptionsMenu();
        public GridOptionsPrint OptionsPrint { get; } = new GridOptionsPrint();
        public GridOptionsScrollAnnotations OptionsScrollAnnotations { get; } = new GridOptionsScrollAnnotations();
        public GridOptionsSelection OptionsSelection { get; } = new GridOptionsSelection();
        public GridOptionsView OptionsView { get; } = new GridOptionsView();
        public GridViewAppearances Appearance { get; } = new GridViewAppearances();
        public GridViewAppearances AppearancePrint { get; } = new GridViewAppearances();
        public int IndicatorWidth { get; set; } = -1;
        public int DetailHeight { get; set; } = 350;
        public int RowHeight { get; set; } = -1;
        public int TopRowIndex { get; set; }
        public string GroupPanelText { get; set; } = "";
        public string NewItemRowText { get; set; } = "";

        public event RowStyleEventHandler RowStyle;
        public event RowCellStyleEventHandler RowCellStyle;
        public event GridCustomScrollAnnotationsEventHandler CustomScrollAnnotation;
        public event RowIndicatorCustomDrawEventHandler CustomDrawRowIndicator;
        public event PopupMenuShowingEventHandler PopupMenuShowing;
        public event EventHandler EndGrouping;
        public event EventHandler StartGrouping;
        public event EventHandler ShowCustomizationForm;
        public event EventHandler HideCustomizationForm;

        internal override bool ExportSelectedRowsOnly => OptionsPrint.PrintSelectedRowsOnly;

        /// <summary>The appearance a cell gets from the format conditions, RowStyle and RowCellStyle.</summary>
        public AppearanceObject GetCellAppearance(int rowHandle, GridColumn column)
        {
            var app = new AppearanceObject();
            ApplyFormatConditions(rowHandle, column, app);
            var e = new RowStyleEventArgs(rowHandle, app);
            RowStyle?.Invoke(this, e);
            RowCellStyle?.Invoke(this, new RowCellStyleEventArgs(rowHandle, column, app));
            return app;
        }
        internal bool HasRowStyleHandlers => RowStyle != null || RowCellStyle != null || FormatConditions.Count > 0;
        internal void RaiseCustomDrawRowIndicator(RowIndicatorCustomDrawEventArgs e) => CustomDrawRowIndicator?.Invoke(this, e);
        internal bool HasCustomDrawRowIndicator => CustomDrawRowIndicator != null;

        /// <summary>Asks the handlers for the custom scroll annotations (rows with their colours).</summary>
        public List<GridScrollAnnotationInfo> GetScrollAnnotations()
        {
            var e = new GridCustomScrollAnnotationsEventArgs();
            CustomScrollAnnotation?.Invoke(this, e);
            return (e.Annotations ?? new List<GridScrollAnnotationInfo>()).Where(a => IsValidRowHandle(a.RowHandle)).OrderBy(a => a.RowHandle).ToList();
        }
        public void RefreshScrollAnnotations() => LayoutChanged();
        /// <summary>
        /// The kind argument is ignored and only a relayout follows, unlike DevExpress, which
        /// refreshes the annotations of the given kind.
        /// </summary>
        public void RefreshScrollAnnotations(DevExpress.XtraEditors.Annotations.ScrollAnnotationKind kind) => LayoutChanged();
        /// <summary>
        /// The kind argument is ignored here: the focus moves to the next row from
        /// CustomScrollAnnotation whatever kind is asked for. DevExpress moves to the next
        /// annotation of the given kind.
        /// </summary>
        public void MoveToNextScrollAnnotation(DevExpress.XtraEditors.Annotations.ScrollAnnotationKind kind)
        {
            var next = GetScrollAnnotations().FirstOrDefault(a => a.RowHandle > FocusedRowHandle);
            if (next != null) { ClearSelection(); FocusedRowHandle = next.RowHandle; SelectRow(next.RowHandle); }
        }
        public void MoveToPrevScrollAnnotation(DevExpress.XtraEditors.Annotations.ScrollAnnotationKind kind)
        {
            var prev = GetScrollAnnotations().LastOrDefault(a => a.RowHandle < FocusedRowHandle);
            if (prev != null) { ClearSelection(); FocusedRowHandle = prev.RowHandle; SelectRow(prev.RowHandle); }
        }

        /// <summary>Raises PopupMenuShowing and shows the menu the handlers left; false when nothing was shown.</summary>
        internal bool ShowMenu(GridMenuType type, GridHitInfo hit, Point pt)
        {
            GridViewMenu menu = type == GridMenuType.Column ? new GridViewColumnMenu(this) { ColumnInternal = hit.Column } : new GridViewMenu(this);
            if (type == GridMenuType.Column) ((GridViewColumnMenu)menu).AddDefaultItems();
            var e = new PopupMenuShowingEventArgs(type, menu, hit, pt);
            PopupMenuShowing?.Invoke(this, e);
            if (!e.Allow || e.Menu == null || e.Menu.Items.Count == 0) return false;
            new DevExpress.Utils.Menu.SkinMenuManager().ShowPopupMenu(e.Menu, GridControl, pt);
            return true;
        }

        /// <summary>What is under a point of the grid control (column header, row indicator, cell).</summary>
        public GridHitInfo CalcHitInfo(Point pt) => GridControl?.CalcHitInfo(this, pt) ?? new GridHitInfo(this, pt);
        public GridHitInfo CalcHitInfo(int x, int y) => CalcHitInfo(new Point(x, y));

        public void CopyToClipboard()
        {
            string text = GetClipboardText();
            if (string.IsNullOrEmpty(text)) return;
            Clipboard.SetDataObject(text, true);
        }
        /// <summary>The selected cells as tab-separated lines (with a header line when CopyColumnHeaders is True).</summary>
        public string GetClipboardText()
        {
            var cells = GetSelectedCells();
            if (cells.Length == 0) return "";
            var cols = cells.Select(c => c.Column).Distinct().OrderBy(c => c.VisibleIndex).ToList();
            var sb = new StringBuilder();
            if (OptionsClipboard.CopyColumnHeaders != DefaultBoolean.False)
                sb.Append(string.Join("\t", cols.Select(c => c.GetCaption()))).Append("\r\n");
            foreach (var g in cells.GroupBy(c => c.RowHandle).OrderBy(g => g.Key))
            {
                var inRow = new HashSet<GridColumn>(g.Select(c => c.Column));
                sb.Append(string.Join("\t", cols.Select(c => inRow.Contains(c) ? GetRowCellDisplayText(g.Key, c) ?? "" : ""))).Append("\r\n");
            }
            return sb.ToString();
        }

        /// <summary>Adds a calculated (unbound) column named <paramref name="fieldName"/>.</summary>
        public GridColumn AddUnboundColumn(string fieldName, string caption)
        {
            var c = Columns.AddField(fieldName);
            c.Caption = caption;
            c.UnboundType = DevExpress.Data.UnboundColumnType.Object;
            c.Visible = true;
            return c;
        }

        public void BestFitColumns() => BestFitColumns(false);
        public void BestFitColumns(bool fast)
        {
            using (var bmp = new Bitmap(1, 1))
            using (var g = Graphics.FromImage(bmp))
            {
                var font = GridControl?.Font ?? Control.DefaultFont;
                int max = OptionsView.BestFitMaxRowCount > 0 ? Math.Min(OptionsView.BestFitMaxRowCount, RowCount) : Math.Min(RowCount, fast ? 200 : 1000);
                foreach (var c in VisibleColumns)
                {
                    float w = g.MeasureString(c.GetCaption() ?? "", font).Width + 24;
                    for (int r = 0; r < max; r++) w = Math.Max(w, g.MeasureString(GetRowCellDisplayText(r, c) ?? "", font).Width + 10);
                    c.Width = (int)Math.Min(Math.Ceiling(w), 600);
                }
            }
            LayoutChanged();
        }
        /// <summary>
        /// These four bodies are empty, so master rows and groups never expand or collapse in this
        /// stub. In DevExpress these calls change which detail or group rows are shown.
        /// </summary>
        public void ExpandMasterRow(int rowHandle) { }
        public void CollapseMasterRow(int rowHandle) { }
        public void ExpandAllGroups() { }
        public void CollapseAllGroups() { }
        public void ClearGrouping()
        {
            foreach (var c in Columns) c.GroupIndex = -1;
            EndGrouping?.Invoke(this, EventArgs.Empty);
        }
        /// <summary>
        /// Does nothing in this stub. DevExpress removes the cell errors set on the focused row.
        /// </summary>
        public void ClearColumnErrors() { }
        public void ClearDocument() { }
        /// <summary>
        /// Only turns the grid control's wait cursor on or off. DevExpress shows or hides a loading
        /// panel over the view.
        /// </summary>
        public void ShowLoadingPanel() { if (GridControl != null) GridControl.UseWaitCursor = true; }
        public void HideLoadingPanel() { if (GridControl != null) GridControl.UseWaitCursor = false; }
        /// <summary>
        /// The editor calls have empty bodies, and PostEditor always returns true. In DevExpress
        /// these calls open, close and save the in-place editor, and PostEditor returns false when
        /// the value fails validation.
        /// </summary>
        public void ShowEditor() { }
        public void HideEditor() { }
        public void CloseEditor() { }
        public bool PostEditor() => true;
        /// <summary>
        /// Empty in this stub, whereas DevExpress validates and saves the focused row.
        /// </summary>
        public void UpdateCurrentRow() { }

        /// <summary>Column chooser: a list of the columns whose checks set Visible.</summary>
        public void ShowCustomization()
        {
            ShowCustomizationForm?.Invoke(this, EventArgs.Empty);
            // This is a modal dialog, so the call blocks and HideCustomizationForm is raised only
            // after it closes. DevExpress shows a non-modal Customization Form and returns at
            // once.
            using (var f = new Form { Text = "Customization", Width = 300, Height = 400, StartPosition = FormStartPosition.CenterParent, ShowInTaskbar = false })
            {
                var list = new CheckedListBox { Dock = DockStyle.Fill, CheckOnClick = true };
                var cols = Columns.ToList();
                foreach (var c in cols) list.Items.Add(c.GetCaption(), c.Visible);
                list.ItemCheck += (s, e) => cols[e.Index].Visible = e.NewValue == CheckState.Checked;
                f.Controls.Add(list);
                f.ShowDialog(GridControl?.FindForm());
            }
            HideCustomizationForm?.Invoke(this, EventArgs.Empty);
        }
        /// <summary>
        /// Empty body. DevExpress closes an open Customization Form.
        /// </summary>
        public void HideCustomization() { }

        /// <summary>Filter editor: the filter string in a text box; OK applies it.</summary>
        public void ShowFilterEditor(GridColumn defaultColumn)
        {
            // The filter is edited as raw criteria text in a text box, unlike the visual filter
            // editor DevExpress opens. Cancel keeps the old filter. Text that is not blank goes
            // through CriteriaOperator.Parse before it is applied.
            string text = EditTextDialog("Filter Editor", ActiveFilterString, "Filter (criteria syntax, e.g. [Level] = 'Error' And Contains([Message], 'disk')):");
            if (text != null) ActiveFilterString = text;
        }
        /// <summary>Expression editor of a calculated column: its UnboundExpression in a text box.</summary>
        public void ShowUnboundExpressionEditor(GridColumn column)
        {
            if (column == null) return;
            string text = EditTextDialog("Expression Editor", column.UnboundExpression, "Expression for " + column.GetCaption() + " (e.g. [Price] * [Quantity]):");
            if (text != null) { column.UnboundExpression = text; RefreshData(); }
        }
        /// <summary>Edit form of the focused row: its fields and values.</summary>
        public void ShowPopupEditForm()
        {
            if (!IsValidRowHandle(FocusedRowHandle)) return;
            using (var f = new Form { Text = "Edit Form", Width = 500, Height = 400, StartPosition = FormStartPosition.CenterParent, ShowInTaskbar = false })
            {
                // The focused row is shown as a two-column table of captions and display texts,
                // rather than the DevExpress edit form with the columns' editors. When a Value
                // cell ends editing, its value goes to SetRowCellValue for the row that was
                // focused when the form opened.
                var grid = new DataGridView { Dock = DockStyle.Fill, AllowUserToAddRows = false, ReadOnly = !OptionsBehavior.Editable || OptionsBehavior.ReadOnly, AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill };
                grid.Columns.Add("Field", "Field");
                grid.Columns.Add("Value", "Value");
                grid.Columns[0].ReadOnly = true;
                var cols = VisibleColumns.ToList();
                foreach (var c in cols) grid.Rows.Add(c.GetCaption(), GetRowCellDisplayText(FocusedRowHandle, c));
                f.Controls.Add(grid);
                int row = FocusedRowHandle;
                grid.CellEndEdit += (s, e) => { if (e.ColumnIndex == 1) SetRowCellValue(row, cols[e.RowIndex], grid[1, e.RowIndex].Value); };
                f.ShowDialog(GridControl?.FindForm());
            }
        }
        private string EditTextDialog(string caption, string text, string prompt)
        {
            using (var f = new Form { Text = caption, Width = 520, Height = 240, StartPosition = FormStartPosition.CenterParent, ShowInTaskbar = false, MinimizeBox = false, MaximizeBox = false })
            {
                var lbl = new Label { Text = prompt, Dock = DockStyle.Top, Height = 34 };
                var tb = new TextBox { Multiline = true, Dock = DockStyle.Fill, Text = text ?? "", ScrollBars = ScrollBars.Vertical };
                var panel = new FlowLayoutPanel { Dock = DockStyle.Bottom, Height = 36, FlowDirection = FlowDirection.RightToLeft };
                var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
                var ok = new Button { Text = "OK", DialogResult = DialogResult.OK };
                panel.Controls.Add(cancel); panel.Controls.Add(ok);
                f.Controls.Add(tb); f.Controls.Add(lbl); f.Controls.Add(panel);
                f.AcceptButton = ok; f.CancelButton = cancel;
                if (f.ShowDialog(GridControl?.FindForm()) != DialogResult.OK) return null;
                if (!string.IsNullOrWhiteSpace(tb.Text)) DevExpress.Data.Filtering.CriteriaOperator.Parse(tb.Text);
                return tb.Text;
            }
        }

        internal override void SaveOptions(XElement e)
        {
            e.Add(new XAttribute("ShowAutoFilterRow", OptionsView.ShowAutoFilterRow), new XAttribute("ShowFooter", OptionsView.ShowFooter),
                new XAttribute("ShowGroupPanel", OptionsView.ShowGroupPanel), new XAttribute("ShowIndicator", OptionsView.ShowIndicator),
                new XAttribute("ShowColumnHeaders", OptionsView.ShowColumnHeaders), new XAttribute("ColumnAutoWidth", OptionsView.ColumnAutoWidth),
                new XAttribute("RowAutoHeight", OptionsView.RowAutoHeight), new XAttribute("AllowCellMerge", OptionsView.AllowCellMerge),
                new XAttribute("GroupFooterShowMode", OptionsView.GroupFooterShowMode), new XAttribute("MultiSelect", OptionsSelection.MultiSelect),
                new XAttribute("MultiSelectMode", OptionsSelection.MultiSelectMode), new XAttribute("ViewCaption", ViewCaption ?? ""));
        }
        internal override void RestoreOptions(XElement e)
        {
            bool B(string n, bool d) => (bool?)e.Attribute(n) ?? d;
            OptionsView.ShowAutoFilterRow = B("ShowAutoFilterRow", OptionsView.ShowAutoFilterRow);
            OptionsView.ShowFooter = B("ShowFooter", OptionsView.ShowFooter);
            OptionsView.ShowGroupPanel = B("ShowGroupPanel", OptionsView.ShowGroupPanel);
            OptionsView.ShowIndicator = B("ShowIndicator", OptionsView.ShowIndicator);
            OptionsView.ShowColumnHeaders = B("ShowColumnHeaders", OptionsView.ShowColumnHeaders);
            OptionsView.ColumnAutoWidth = B("ColumnAutoWidth", OptionsView.ColumnAutoWidth);
            OptionsView.RowAutoHeight = B("RowAutoHeight", OptionsView.RowAutoHeight);
            OptionsView.AllowCellMerge = B("AllowCellMerge", OptionsView.AllowCellMerge);
            OptionsSelection.MultiSelect = B("MultiSelect", OptionsSelection.MultiSelect);
            if (Enum.TryParse((string)e.Attribute("GroupFooterShowMode") ?? "", out GroupFooterShowMode gf)) OptionsView.GroupFooterShowMode = gf;
            if (Enum.TryParse((string)e.Attribute("MultiSelectMode") ?? "", out GridMultiSelectMode ms)) OptionsSelection.MultiSelectMode = ms;
            var cap = (string)e.Attribute("ViewCaption");
            if (!string.IsNullOrEmpty(cap)) ViewCaption = cap;
        }
    }
}

namespace DevExpress.XtraGrid.Views.Grid.ViewInfo
{
    public enum GridHitTest { None, Column, ColumnEdge, ColumnFilterButton, ColumnPanel, Row, RowCell, RowIndicator, RowEdge, EmptyRow, GroupPanel, Footer, FilterPanel, VScrollBar, HScrollBar }

    /// <summary>What lies under a point: the view, row handle, column and area.</summary>
    public class GridHitInfo
    {
        public GridHitInfo() { }
        public GridHitInfo(DevExpress.XtraGrid.Views.Grid.GridView view, Point hitPoint) { View = view; HitPoint = hitPoint; }
        public DevExpress.XtraGrid.Views.Grid.GridView View { get; internal set; }
        public Point HitPoint { get; internal set; }
        public GridHitTest HitTest { get; internal set; }
        public int RowHandle { get; internal set; } = GridControl.InvalidRowHandle;
        public GridColumn Column { get; internal set; }
        public bool InRow => HitTest == GridHitTest.Row || HitTest == GridHitTest.RowCell || HitTest == GridHitTest.RowIndicator || HitTest == GridHitTest.RowEdge;
        public bool InRowCell => HitTest == GridHitTest.RowCell;
        public bool InColumn => HitTest == GridHitTest.Column || HitTest == GridHitTest.ColumnFilterButton || HitTest == GridHitTest.ColumnEdge;
        public bool InColumnPanel => InColumn;
        public bool IsValid => View != null;
    }
}
