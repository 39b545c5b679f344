// Stand-in for DevExpress.XtraGrid views (BaseView/ColumnView/GridView): rows, columns, filter, find, sort, selection and layout over a DataTable, DataView or list.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml.Linq;
using DevExpress.Data;
using DevExpress.Data.Filtering;
using DevExpress.Utils;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Controls;
using DevExpress.XtraGrid.Views.Grid;
using DevExpress.XtraPrinting;

namespace DevExpress.XtraGrid.Views.Base
{
    /// <summary>
    /// Imitates the grid views over a DataTable, DataView, DataSet table or plain list. ColumnView
    /// turns the grid's data source into one list and builds a cached list of source indices that
    /// pass the filter and find text, sorted by the sort columns. Each row handle is a position in
    /// that cached list. Focus, selection, cell values, exports and the XML layout all read rows
    /// through it, and it is dropped and rebuilt whenever the data, filter, find text or sorting
    /// change.
    /// </summary>
    public delegate void ViewFocusEventHandler(object sender, ViewFocusEventArgs e);
    public class ViewFocusEventArgs : EventArgs
    {
        public ViewFocusEventArgs(BaseView prev, BaseView view) { PreviousView = prev; View = view; }
        public BaseView PreviousView { get; }
        public BaseView View { get; }
    }
    public delegate void ViewOperationEventHandler(object sender, ViewOperationEventArgs e);
    public class ViewOperationEventArgs : EventArgs
    {
        public ViewOperationEventArgs(BaseView view) { View = view; }
        public BaseView View { get; }
    }
    public delegate void FocusedRowChangedEventHandler(object sender, FocusedRowChangedEventArgs e);
    public class FocusedRowChangedEventArgs : EventArgs
    {
        public FocusedRowChangedEventArgs(int prevFocusedRowHandle, int focusedRowHandle) { PrevFocusedRowHandle = prevFocusedRowHandle; FocusedRowHandle = focusedRowHandle; }
        public int PrevFocusedRowHandle { get; }
        public int FocusedRowHandle { get; }
    }
    public delegate void CellValueChangedEventHandler(object sender, CellValueChangedEventArgs e);
    public class CellValueChangedEventArgs : EventArgs
    {
        public CellValueChangedEventArgs(int rowHandle, GridColumn column, object value) { RowHandle = rowHandle; Column = column; Value = value; }
        public int RowHandle { get; }
        public GridColumn Column { get; }
        public object Value { get; }
    }

    public enum ShowButtonModeEnum { Default, ShowAlways, ShowForFocusedRow, ShowForFocusedCell, ShowOnlyInEditor }

    /// <summary>One selected cell: its row handle and column.</summary>
    public class GridCell
    {
        public GridCell(int rowHandle, GridColumn column) { RowHandle = rowHandle; Column = column; }
        public int RowHandle { get; }
        public GridColumn Column { get; }
    }

    /// <summary>Base of the views: owner grid, update locks, events and layout/exports entry points.</summary>
    public abstract class BaseView : Component, ISupportInitialize
    {
        private GridControl _grid;
        private int _updateLock;
        public GridControl GridControl
        {
            get => _grid;
            set { if (_grid == value) return; _grid = value; OnGridControlChanged(); }
        }
        protected virtual void OnGridControlChanged() { }
        public string Name { get; set; } = "";
        public virtual string ViewCaption { get; set; } = "";
        public bool IsDisposing { get; private set; }
        public virtual int RowCount => 0;
        public object Tag { get; set; }
        public bool IsLocked => _updateLock > 0;

        public event KeyEventHandler KeyDown;
        public event KeyEventHandler KeyUp;
        public event KeyPressEventHandler KeyPress;
        public event MouseEventHandler MouseDown;
        public event MouseEventHandler MouseUp;
        public event MouseEventHandler MouseMove;
        public event EventHandler Click;
        public event EventHandler DoubleClick;
        public event EventHandler GotFocus;
        public event EventHandler LostFocus;
        public event EventHandler Layout;
        internal void RaiseKeyDown(KeyEventArgs e) => KeyDown?.Invoke(this, e);
        internal void RaiseKeyUp(KeyEventArgs e) => KeyUp?.Invoke(this, e);
        internal void RaiseKeyPress(KeyPressEventArgs e) => KeyPress?.Invoke(this, e);
        internal void RaiseMouseDown(MouseEventArgs e) => MouseDown?.Invoke(this, e);
        internal void RaiseMouseUp(MouseEventArgs e) => MouseUp?.Invoke(this, e);
        internal void RaiseMouseMove(MouseEventArgs e) => MouseMove?.Invoke(this, e);
        internal void RaiseClick(EventArgs e) => Click?.Invoke(this, e);
        internal void RaiseDoubleClick(EventArgs e) => DoubleClick?.Invoke(this, e);
        internal void RaiseGotFocus() => GotFocus?.Invoke(this, EventArgs.Empty);
        internal void RaiseLostFocus() => LostFocus?.Invoke(this, EventArgs.Empty);

        public virtual void BeginUpdate() => _updateLock++;
        public virtual void EndUpdate() { if (_updateLock > 0) _updateLock--; if (_updateLock == 0) LayoutChanged(); }
        public virtual void CancelUpdate() { if (_updateLock > 0) _updateLock--; }
        public virtual void BeginDataUpdate() => BeginUpdate();
        public virtual void EndDataUpdate() { RefreshData(); EndUpdate(); }
        public virtual void BeginSort() => BeginUpdate();
        public virtual void EndSort() { RefreshData(); EndUpdate(); }
        public virtual void BeginSelection() => BeginUpdate();
        public virtual void EndSelection() => EndUpdate();
        public virtual void RefreshData() => LayoutChanged();
        public virtual void LayoutChanged()
        {
            if (_updateLock > 0) return;
            GridControl?.UpdateDisplay(this);
            Layout?.Invoke(this, EventArgs.Empty);
        }
        public virtual void Invalidate() => GridControl?.Invalidate(true);
        public virtual void Focus() => GridControl?.Focus();

        // ---- layout ----
        public virtual void SaveLayoutToStream(Stream stream) { }
        public virtual void RestoreLayoutFromStream(Stream stream) { }
        public virtual void SaveLayoutToXml(string xmlFile) { using (var fs = File.Create(xmlFile)) SaveLayoutToStream(fs); }
        public virtual void RestoreLayoutFromXml(string xmlFile) { using (var fs = File.OpenRead(xmlFile)) RestoreLayoutFromStream(fs); }
        public virtual void SaveLayoutToRegistry(string path)
        {
            using (var ms = new MemoryStream())
            {
                SaveLayoutToStream(ms);
                using (var key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(RegistrySubKey(path)))
                    key?.SetValue(Name ?? "View", Convert.ToBase64String(ms.ToArray()));
            }
        }
        public virtual void RestoreLayoutFromRegistry(string path)
        {
            using (var key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(RegistrySubKey(path)))
            {
                if (!(key?.GetValue(Name ?? "View") is string s)) return;
                using (var ms = new MemoryStream(Convert.FromBase64String(s))) RestoreLayoutFromStream(ms);
            }
        }
        static string RegistrySubKey(string path) => path.StartsWith("HKEY_CURRENT_USER\\", StringComparison.OrdinalIgnoreCase) ? path.Substring(18) : path;

        // ---- exports and printing ----
        internal virtual ExportTable GetExportTable(bool useValues) => new ExportTable();
        internal virtual bool ExportSelectedRowsOnly => false;
        public void ExportToText(string filePath) => ExportToText(filePath, new TextExportOptions());
        public void ExportToText(string filePath, TextExportOptions options) => TableWriters.WriteText(GetExportTable(options?.TextExportMode == TextExportMode.Value), filePath, options ?? new TextExportOptions());
        public void ExportToText(Stream stream, TextExportOptions options) => TableWriters.WriteText(GetExportTable(options?.TextExportMode == TextExportMode.Value), stream, options ?? new TextExportOptions());
        public void ExportToCsv(string filePath) => ExportToCsv(filePath, new CsvExportOptions());
        public void ExportToCsv(string filePath, CsvExportOptions options) => TableWriters.WriteText(GetExportTable(options?.TextExportMode == TextExportMode.Value), filePath, options ?? new CsvExportOptions());
        public void ExportToCsv(Stream stream, CsvExportOptions options) => TableWriters.WriteText(GetExportTable(options?.TextExportMode == TextExportMode.Value), stream, options ?? new CsvExportOptions());
        public void ExportToXlsx(string filePath) => ExportToXlsx(filePath, new XlsxExportOptions());
        public void ExportToXlsx(string filePath, XlsxExportOptions options) { using (var fs = File.Create(filePath)) ExportToXlsx(fs, options); }
        public void ExportToXlsx(Stream stream, XlsxExportOptions options) => TableWriters.WriteXlsx(new[] { GetExportTable(true) }, stream, (options ?? new XlsxExportOptions()).DocumentOptions);
        public void ExportToXls(string filePath) => ExportToXls(filePath, new XlsExportOptions());
        public void ExportToXls(string filePath, XlsExportOptions options) { using (var fs = File.Create(filePath)) ExportToXls(fs, options); }
        /// <summary>
        /// The options argument is ignored in this stub, so settings such as the sheet name or the
        /// export mode have no effect, unlike the library, which applies the XlsExportOptions;
        /// values are always exported, never display text.
        /// </summary>
        public void ExportToXls(Stream stream, XlsExportOptions options) => TableWriters.WriteXls(new[] { GetExportTable(true) }, stream);
        public void ExportToHtml(string filePath) => ExportToHtml(filePath, new HtmlExportOptions());
        public void ExportToHtml(string filePath, HtmlExportOptions options) => File.WriteAllText(filePath, TableWriters.Html(new DocumentContent(GetExportTable(false)), options?.Title ?? ViewCaption), new UTF8Encoding(false));
        public void ExportToMht(string filePath) => ExportToMht(filePath, new MhtExportOptions());
        public void ExportToMht(string filePath, MhtExportOptions options) => TableWriters.WriteMht(new DocumentContent(GetExportTable(false)), filePath, options?.Title ?? ViewCaption);
        public void ExportToRtf(string filePath) => ExportToRtf(filePath, new RtfExportOptions());
        /// <summary>
        /// The RtfExportOptions argument is ignored in this stub, so the file is always written the
        /// same way as ASCII text, whatever the options hold.
        /// </summary>
        public void ExportToRtf(string filePath, RtfExportOptions options) => File.WriteAllText(filePath, TableWriters.Rtf(new DocumentContent(GetExportTable(false))), Encoding.ASCII);
        public void ExportToDocx(string filePath) => ExportToDocx(filePath, new DocxExportOptions());
        public void ExportToDocx(string filePath, DocxExportOptions options) => TableWriters.WriteDocx(new DocumentContent(GetExportTable(false)), filePath, options?.DocumentOptions);
        public void ExportToPdf(string filePath) => ExportToPdf(filePath, new PdfExportOptions());
        public void ExportToPdf(string filePath, PdfExportOptions options) => TableWriters.WritePdf(new DocumentContent(GetExportTable(false)), filePath, options?.DocumentOptions);
        public void ExportToPdf(Stream stream, PdfExportOptions options) => TableWriters.WritePdf(new DocumentContent(GetExportTable(false)), stream, options?.DocumentOptions);

        public virtual void Print() => PrintHelper.Print(new DocumentContent(GetExportTable(false)), false);
        public virtual void PrintDialog() => PrintHelper.Print(new DocumentContent(GetExportTable(false)), true);
        public virtual void ShowPrintPreview() => PrintHelper.ShowPreview(new DocumentContent(GetExportTable(false)), ViewCaption);
        /// <summary>
        /// Opens the same print preview as ShowPrintPreview in this stub, unlike the library, which
        /// shows a ribbon-style preview window.
        /// </summary>
        public virtual void ShowRibbonPrintPreview() => ShowPrintPreview();
        /// <summary>
        /// Always true in this stub, unlike the library, where this depends on whether the printing
        /// library can be loaded.
        /// </summary>
        public virtual bool IsPrintingAvailable => true;

        public void BeginInit() => BeginUpdate();
        public void EndInit() => EndUpdate();
        protected override void Dispose(bool disposing)
        {
            IsDisposing = true;
            base.Dispose(disposing);
        }
    }

    /// <summary>A view with columns over the grid's data: the row list (filtered, found, sorted), cell values, selection and focus.</summary>
    public abstract class ColumnView : BaseView
    {
        public const int InvalidRowHandle = GridControl.InvalidRowHandle;
        private readonly GridColumnCollection _columns;
        private IList _list;
        private PropertyDescriptorCollection _props;
        private IBindingList _bindingList;
        private List<int> _rows;
        private string _freeFilter = "";
        private CriteriaOperator _filterCriteria;
        private readonly Dictionary<GridColumn, CriteriaOperator> _autoFilters = new Dictionary<GridColumn, CriteriaOperator>();
        private string _findText = "";
        private int _focusedRow = InvalidRowHandle;
        private readonly SortedSet<int> _selectedRows = new SortedSet<int>();
        private readonly List<GridCell> _selectedCells = new List<GridCell>();
        private bool _findPanelVisible;
        internal FindControl FindPanel;

        protected ColumnView()
        {
            _columns = new GridColumnCollection(this);
            FormatConditions = new StyleFormatConditionCollection(this);
        }

        public GridColumnCollection Columns => _columns;
        public GridColumnReadOnlyCollection VisibleColumns => new GridColumnReadOnlyCollection(_columns.Where(c => c.Visible).OrderBy(c => c.VisibleIndex < 0 ? int.MaxValue : c.VisibleIndex).ThenBy(c => c.AbsoluteIndex));
        public GridColumnReadOnlyCollection SortedColumns => new GridColumnReadOnlyCollection(_columns.Where(c => c.SortOrder != ColumnSortOrder.None).OrderBy(c => c.SortIndex < 0 ? int.MaxValue : c.SortIndex));
        public StyleFormatConditionCollection FormatConditions { get; }
        public GridFormatRuleCollection FormatRules { get; } = new GridFormatRuleCollection();
        public GridColumn FocusedColumn { get; set; }
        public bool ActiveFilterEnabled { get; set; } = true;

        public event EventHandler ColumnFilterChanged;
        public event EventHandler ColumnPositionChanged;
        public event FocusedRowChangedEventHandler FocusedRowChanged;
        public event EventHandler FocusedColumnChanged;
        public event DevExpress.Data.SelectionChangedEventHandler SelectionChanged;
        public event EventHandler DataSourceChanged;
        public event CellValueChangedEventHandler CellValueChanged;
        internal void RaiseColumnPositionChanged() => ColumnPositionChanged?.Invoke(this, EventArgs.Empty);

        // ---------------- data source ----------------
        protected override void OnGridControlChanged() => OnDataSourceChanged();

        internal void OnDataSourceChanged()
        {
            if (_bindingList != null) _bindingList.ListChanged -= OnListChanged;
            _list = null; _props = null; _bindingList = null;
            var ds = GridControl?.DataSource;
            if (ds != null)
            {
                string member = GridControl.DataMember ?? "";
                if (ds is DataSet set)
                {
                    DataTable t = member.Length == 0 ? (set.Tables.Count > 0 ? set.Tables[0] : null) : (set.Tables.Contains(member) ? set.Tables[member] : null);
                    if (t != null) _list = t.DefaultView;
                    else { try { _list = ListBindingHelper.GetList(ds, member) as IList; } catch (ArgumentException) { _list = null; } }
                }
                else if (ds is DataTable dt) _list = dt.DefaultView;
                else
                {
                    try { _list = ListBindingHelper.GetList(ds, member) as IList; } catch (ArgumentException) { _list = null; }
                    if (_list == null && member.Length == 0) _list = (ds as IEnumerable)?.Cast<object>().ToList();
                }
                if (_list != null) _props = ListBindingHelper.GetListItemProperties(_list);
                _bindingList = _list as IBindingList;
                if (_bindingList != null) _bindingList.ListChanged += OnListChanged;
            }
            _rows = null;
            _selectedRows.Clear(); _selectedCells.Clear();
            if (_columns.Count == 0 && _props != null) PopulateColumns();
            _focusedRow = InvalidRowHandle;
            if (RowCount > 0) { _focusedRow = 0; _selectedRows.Add(0); }
            DataSourceChanged?.Invoke(this, EventArgs.Empty);
            LayoutChanged();
        }
        private void OnListChanged(object sender, ListChangedEventArgs e)
        {
            if (e.ListChangedType == ListChangedType.PropertyDescriptorAdded || e.ListChangedType == ListChangedType.PropertyDescriptorDeleted || e.ListChangedType == ListChangedType.PropertyDescriptorChanged)
                _props = ListBindingHelper.GetListItemProperties(_list);
            _rows = null;
            if (!IsLocked) GridControl?.RequestDisplayUpdate(this);
        }
        /// <summary>The list rows come from (a DataView for tables).</summary>
        public object DataSource => _list;
        internal PropertyDescriptorCollection SourceProperties => _props;
        public int DataRowCount => RowCount;

        public virtual void PopulateColumns()
        {
            BeginUpdate();
            try
            {
                _columns.Clear();
                if (_props == null) return;
                foreach (PropertyDescriptor p in _props)
                {
                    var c = _columns.AddField(p.Name);
                    c.Caption = p.DisplayName;
                }
            }
            finally { EndUpdate(); }
        }
        /// <summary>
        /// The given data source is ignored in this stub: columns are always built from the view's
        /// current source properties, unlike the library, which builds them from the object passed
        /// in.
        /// </summary>
        public void PopulateColumns(object dataSource) => PopulateColumns();
        public override void RefreshData() { _rows = null; base.RefreshData(); }

        // ---------------- rows ----------------
        internal List<int> Rows
        {
            get
            {
                if (_rows == null) _rows = BuildRows();
                return _rows;
            }
        }
        /// <summary>
        /// No group rows are built here: columns with a group index keep it only for the layout.
        /// The library instead groups rows by such columns and gives group rows negative handles,
        /// so every handle in this stub is a data row.
        /// </summary>
        private List<int> BuildRows()
        {
            var result = new List<int>();
            if (_list == null) return result;
            int n = _list.Count;
            var filter = ActiveFilterEnabled ? GetFilterCriteria() : null;
            string[] words = OptionsFind.Behavior == DevExpress.XtraEditors.FindPanelBehavior.Search ? new string[0] : SplitFindText(_findText);
            GridColumn[] findCols = words.Length > 0 ? FindColumns() : null;
            for (int i = 0; i < n; i++)
            {
                int src = i;
                if (filter != null)
                {
                    bool fit;
                    try { fit = filter.Fit(name => GetSourceValue(src, name)); } catch (Exception) { fit = false; }
                    if (!fit) continue;
                }
                if (words.Length > 0 && !MatchesFind(src, words, findCols)) continue;
                result.Add(i);
            }
            var sorted = SortedColumns.ToList();
            if (sorted.Count > 0)
            {
                var keys = result.ToDictionary(r => r, r => sorted.Select(c => GetSourceValue(r, c.FieldName)).ToArray());
                result.Sort((a, b) =>
                {
                    for (int k = 0; k < sorted.Count; k++)
                    {
                        int c = CompareValues(keys[a][k], keys[b][k]);
                        if (c != 0) return sorted[k].SortOrder == ColumnSortOrder.Descending ? -c : c;
                    }
                    return a.CompareTo(b);
                });
            }
            return result;
        }
        internal static int CompareValues(object a, object b)
        {
            a = a is DBNull ? null : a; b = b is DBNull ? null : b;
            if (a == null) return b == null ? 0 : -1;
            if (b == null) return 1;
            if (a.GetType() == b.GetType() && a is IComparable ca) return ca.CompareTo(b);
            try { return Convert.ToDecimal(a, CultureInfo.InvariantCulture).CompareTo(Convert.ToDecimal(b, CultureInfo.InvariantCulture)); }
            catch (Exception) { return string.Compare(Convert.ToString(a, CultureInfo.CurrentCulture), Convert.ToString(b, CultureInfo.CurrentCulture), StringComparison.CurrentCulture); }
        }

        public override int RowCount => Rows.Count;
        public bool IsValidRowHandle(int rowHandle) => rowHandle >= 0 && rowHandle < RowCount;
        /// <summary>
        /// Every valid handle counts as a data row in this stub, because no group rows exist; in
        /// the library, group row handles give false here.
        /// </summary>
        public bool IsDataRow(int rowHandle) => IsValidRowHandle(rowHandle);
        public int GetDataSourceRowIndex(int rowHandle) => IsValidRowHandle(rowHandle) ? Rows[rowHandle] : InvalidRowHandle;
        public int GetRowHandle(int dataSourceIndex) { int i = Rows.IndexOf(dataSourceIndex); return i < 0 ? InvalidRowHandle : i; }
        /// <summary>
        /// Visible index and row handle are the same number in this stub, since rows are never
        /// grouped or collapsed; the library maps between them once rows are grouped.
        /// </summary>
        public int GetVisibleIndex(int rowHandle) => rowHandle;
        public int GetVisibleRowHandle(int visibleIndex) => visibleIndex;
        public object GetRow(int rowHandle) => IsValidRowHandle(rowHandle) ? _list[Rows[rowHandle]] : null;
        public DataRow GetDataRow(int rowHandle) => (GetRow(rowHandle) as DataRowView)?.Row;
        public DataRow GetFocusedDataRow() => GetDataRow(FocusedRowHandle);
        public object GetFocusedRow() => GetRow(FocusedRowHandle);

        /// <summary>Value of a field (bound or unbound column) in the list's row at <paramref name="sourceIndex"/>.</summary>
        internal object GetSourceValue(int sourceIndex, string fieldName) => GetSourceValue(sourceIndex, fieldName, 0);
        private object GetSourceValue(int sourceIndex, string fieldName, int depth)
        {
            if (_list == null || sourceIndex < 0 || sourceIndex >= _list.Count || fieldName == null) return null;
            var col = _columns.ColumnByFieldName(fieldName);
            if (col != null && col.UnboundType != UnboundColumnType.Bound)
                return GetUnboundValue(sourceIndex, col, depth);
            object item = _list[sourceIndex];
            if (item is DataRowView drv)
            {
                var t = drv.Row.Table;
                int ci = t.Columns.IndexOf(fieldName);
                if (ci >= 0) { var v = drv.Row.RowState == DataRowState.Deleted ? null : drv.Row[ci]; return v is DBNull ? null : v; }
            }
            var p = _props?.Find(fieldName, true);
            if (p == null) return null;
            var r = p.GetValue(item);
            return r is DBNull ? null : r;
        }
        private object GetUnboundValue(int sourceIndex, GridColumn col, int depth)
        {
            if (string.IsNullOrEmpty(col.UnboundExpression) || depth > 16) return col.GetStoredUnboundValue(sourceIndex);
            try
            {
                var op = col.ParsedUnboundExpression;
                var v = op?.Evaluate(name => GetSourceValue(sourceIndex, name, depth + 1));
                return ConvertUnbound(v, col.UnboundType);
            }
            catch (Exception) { return null; }
        }
        private static object ConvertUnbound(object v, UnboundColumnType t)
        {
            if (v == null) return null;
            var inv = CultureInfo.InvariantCulture;
            try
            {
                switch (t)
                {
                    case UnboundColumnType.Integer: return Convert.ToInt32(v, inv);
                    case UnboundColumnType.Decimal: return Convert.ToDecimal(v, inv);
                    case UnboundColumnType.DateTime: return Convert.ToDateTime(v, inv);
                    case UnboundColumnType.String: return Convert.ToString(v, CultureInfo.CurrentCulture);
                    case UnboundColumnType.Boolean: return Convert.ToBoolean(v, inv);
                    default: return v;
                }
            }
            catch (Exception) { return null; }
        }
        internal Type GetFieldType(string fieldName)
        {
            var p = _props?.Find(fieldName ?? "", true);
            return p?.PropertyType;
        }

        public object GetRowCellValue(int rowHandle, GridColumn column) => column == null ? null : GetRowCellValue(rowHandle, column.FieldName);
        public object GetRowCellValue(int rowHandle, string fieldName) => IsValidRowHandle(rowHandle) ? GetSourceValue(Rows[rowHandle], fieldName) : null;
        public object GetListSourceRowCellValue(int listSourceRowIndex, string fieldName) => GetSourceValue(listSourceRowIndex, fieldName);
        public object GetListSourceRowCellValue(int listSourceRowIndex, GridColumn column) => GetSourceValue(listSourceRowIndex, column?.FieldName);
        public object GetFocusedRowCellValue(string fieldName) => GetRowCellValue(FocusedRowHandle, fieldName);
        public object GetFocusedRowCellValue(GridColumn column) => GetRowCellValue(FocusedRowHandle, column);
        public virtual string GetRowCellDisplayText(int rowHandle, GridColumn column) => column == null ? "" : column.GetDisplayText(GetRowCellValue(rowHandle, column));
        public string GetRowCellDisplayText(int rowHandle, string fieldName) => GetRowCellDisplayText(rowHandle, _columns.ColumnByFieldName(fieldName));
        public string GetFocusedRowCellDisplayText(GridColumn column) => GetRowCellDisplayText(FocusedRowHandle, column);

        public virtual void SetRowCellValue(int rowHandle, GridColumn column, object value)
        {
            if (!IsValidRowHandle(rowHandle) || column == null) return;
            int src = Rows[rowHandle];
            if (column.UnboundType != UnboundColumnType.Bound) column.SetStoredUnboundValue(src, value);
            else
            {
                object item = _list[src];
                if (item is DataRowView drv && drv.Row.Table.Columns.Contains(column.FieldName)) drv.Row[column.FieldName] = value ?? DBNull.Value;
                else _props?.Find(column.FieldName, true)?.SetValue(item, value);
            }
            CellValueChanged?.Invoke(this, new CellValueChangedEventArgs(rowHandle, column, value));
            LayoutChanged();
        }
        public void SetRowCellValue(int rowHandle, string fieldName, object value) => SetRowCellValue(rowHandle, _columns.ColumnByFieldName(fieldName), value);

        // ---------------- focus ----------------
        public int FocusedRowHandle
        {
            get => _focusedRow >= RowCount ? (RowCount > 0 ? RowCount - 1 : InvalidRowHandle) : _focusedRow;
            set
            {
                int nv = RowCount == 0 ? InvalidRowHandle : Math.Max(0, Math.Min(value, RowCount - 1));
                if (value == InvalidRowHandle) nv = InvalidRowHandle;
                int prev = _focusedRow;
                if (prev == nv) return;
                _focusedRow = nv;
                if (!(this is GridView gv && gv.OptionsSelection.MultiSelect))
                {
                    _selectedRows.Clear(); _selectedCells.Clear();
                    if (nv >= 0) _selectedRows.Add(nv);
                    GridControl?.SyncSelectionToDisplay(this);
                }
                GridControl?.SyncFocusToDisplay(this);
                FocusedRowChanged?.Invoke(this, new FocusedRowChangedEventArgs(prev, nv));
            }
        }
        internal void SetFocusedRowFromDisplay(int rowHandle, GridColumn column)
        {
            if (column != null && column != FocusedColumn) { FocusedColumn = column; FocusedColumnChanged?.Invoke(this, EventArgs.Empty); }
            if (rowHandle == _focusedRow) return;
            int prev = _focusedRow;
            _focusedRow = rowHandle;
            FocusedRowChanged?.Invoke(this, new FocusedRowChangedEventArgs(prev, rowHandle));
        }
        public void MoveFirst() => FocusedRowHandle = 0;
        public void MoveLast() => FocusedRowHandle = RowCount - 1;
        public void MoveNext() { if (FocusedRowHandle < RowCount - 1) FocusedRowHandle = FocusedRowHandle + 1; }
        public void MovePrev() { if (FocusedRowHandle > 0) FocusedRowHandle = FocusedRowHandle - 1; }
        public void MoveBy(int delta) => FocusedRowHandle = Math.Max(0, FocusedRowHandle + delta);

        // ---------------- selection ----------------
        internal bool CellSelectMode => this is GridView gv && gv.OptionsSelection.MultiSelect && gv.OptionsSelection.MultiSelectMode == GridMultiSelectMode.CellSelect;
        public int SelectedRowsCount => GetSelectedRows().Length;
        public bool IsRowSelected(int rowHandle) => GetSelectedRows().Contains(rowHandle);
        public int[] GetSelectedRows()
        {
            IEnumerable<int> rows = _selectedRows;
            if (CellSelectMode && _selectedCells.Count > 0) rows = rows.Concat(_selectedCells.Select(c => c.RowHandle));
            var result = rows.Where(IsValidRowHandle).Distinct().OrderBy(r => r).ToArray();
            return result;
        }
        public GridCell[] GetSelectedCells()
        {
            if (CellSelectMode && _selectedCells.Count > 0)
                return _selectedCells.Where(c => IsValidRowHandle(c.RowHandle)).OrderBy(c => c.RowHandle).ThenBy(c => c.Column.VisibleIndex).ToArray();
            var cols = VisibleColumns.ToList();
            return GetSelectedRows().SelectMany(r => cols.Select(c => new GridCell(r, c))).ToArray();
        }
        public GridColumn[] GetSelectedCells(int rowHandle) => GetSelectedCells().Where(c => c.RowHandle == rowHandle).Select(c => c.Column).ToArray();
        public virtual void SelectRow(int rowHandle)
        {
            if (!IsValidRowHandle(rowHandle)) return;
            if (CellSelectMode) foreach (var c in VisibleColumns) AddCell(rowHandle, c);
            _selectedRows.Add(rowHandle);
            SelectionUpdated(DevExpress.Data.CollectionChangeAction.Add, rowHandle);
        }
        public void SelectRows(int startRowHandle, int endRowHandle)
        {
            BeginSelection();
            for (int r = Math.Min(startRowHandle, endRowHandle); r <= Math.Max(startRowHandle, endRowHandle); r++) SelectRow(r);
            EndSelection();
        }
        public virtual void UnselectRow(int rowHandle)
        {
            _selectedRows.Remove(rowHandle);
            _selectedCells.RemoveAll(c => c.RowHandle == rowHandle);
            SelectionUpdated(DevExpress.Data.CollectionChangeAction.Remove, rowHandle);
        }
        public virtual void SelectAll()
        {
            _selectedRows.Clear(); _selectedCells.Clear();
            for (int r = 0; r < RowCount; r++) _selectedRows.Add(r);
            if (CellSelectMode) { var cols = VisibleColumns.ToList(); for (int r = 0; r < RowCount; r++) foreach (var c in cols) _selectedCells.Add(new GridCell(r, c)); }
            SelectionUpdated(DevExpress.Data.CollectionChangeAction.Refresh, -1);
        }
        public virtual void ClearSelection()
        {
            _selectedRows.Clear(); _selectedCells.Clear();
            SelectionUpdated(DevExpress.Data.CollectionChangeAction.Refresh, -1);
        }
        public void SelectCell(int rowHandle, GridColumn column) { if (IsValidRowHandle(rowHandle) && column != null) { AddCell(rowHandle, column); if (!CellSelectMode) _selectedRows.Add(rowHandle); SelectionUpdated(DevExpress.Data.CollectionChangeAction.Add, rowHandle); } }
        public void UnselectCell(int rowHandle, GridColumn column) { _selectedCells.RemoveAll(c => c.RowHandle == rowHandle && c.Column == column); SelectionUpdated(DevExpress.Data.CollectionChangeAction.Remove, rowHandle); }
        public void SelectCells(int startRowHandle, GridColumn startColumn, int endRowHandle, GridColumn endColumn)
        {
            var cols = VisibleColumns.ToList();
            int c1 = cols.IndexOf(startColumn), c2 = cols.IndexOf(endColumn);
            if (c1 < 0 || c2 < 0) { cols = new List<GridColumn> { startColumn, endColumn }.Where(c => c != null).Distinct().ToList(); c1 = 0; c2 = cols.Count - 1; }
            int r1 = Math.Max(0, Math.Min(startRowHandle, endRowHandle)), r2 = Math.Min(RowCount - 1, Math.Max(startRowHandle, endRowHandle));
            for (int r = r1; r <= r2; r++)
            {
                for (int c = Math.Min(c1, c2); c <= Math.Max(c1, c2); c++) AddCell(r, cols[c]);
                if (!CellSelectMode) _selectedRows.Add(r);
            }
            SelectionUpdated(DevExpress.Data.CollectionChangeAction.Refresh, -1);
        }
        private void AddCell(int row, GridColumn col) { if (!_selectedCells.Any(c => c.RowHandle == row && c.Column == col)) _selectedCells.Add(new GridCell(row, col)); }
        private void SelectionUpdated(DevExpress.Data.CollectionChangeAction action, int row)
        {
            GridControl?.SyncSelectionToDisplay(this);
            SelectionChanged?.Invoke(this, new DevExpress.Data.SelectionChangedEventArgs(action, row));
        }
        /// <summary>Takes the selection the user made on the display.</summary>
        internal void SetSelectionFromDisplay(IEnumerable<int> rows, IEnumerable<GridCell> cells)
        {
            _selectedRows.Clear(); _selectedCells.Clear();
            foreach (var r in rows) _selectedRows.Add(r);
            _selectedCells.AddRange(cells);
            SelectionChanged?.Invoke(this, new DevExpress.Data.SelectionChangedEventArgs(DevExpress.Data.CollectionChangeAction.Refresh, -1));
        }
        internal IEnumerable<int> SelectedRowSet => _selectedRows;
        internal IEnumerable<GridCell> SelectedCellSet => _selectedCells;

        // ---------------- filter ----------------
        /// <summary>The filter in criteria syntax: the free filter and every column's auto-filter value, joined with And.</summary>
        public string ActiveFilterString
        {
            get
            {
                var parts = new List<string>();
                if (!string.IsNullOrWhiteSpace(_freeFilter)) parts.Add(_freeFilter.Trim());
                foreach (var kv in _autoFilters) parts.Add(kv.Value.ToString());
                if (parts.Count == 0) return "";
                if (parts.Count == 1) return parts[0];
                return string.Join(" And ", parts.Select(p => "(" + p + ")"));
            }
            set
            {
                string v = value ?? "";
                var parsed = CriteriaOperator.Parse(v);
                _freeFilter = v;
                _filterCriteria = parsed;
                _autoFilters.Clear();
                OnFilterChanged();
            }
        }
        public CriteriaOperator ActiveFilterCriteria
        {
            get => GetFilterCriteria();
            set { _autoFilters.Clear(); _filterCriteria = value; _freeFilter = value?.ToString() ?? ""; OnFilterChanged(); }
        }
        public ViewFilter ActiveFilter => new ViewFilter(this);
        private CriteriaOperator GetFilterCriteria()
        {
            var ops = new List<CriteriaOperator>();
            if (_filterCriteria != null) ops.Add(_filterCriteria);
            ops.AddRange(_autoFilters.Values);
            return CriteriaOperator.And(ops.ToArray());
        }
        private void OnFilterChanged()
        {
            ResetRowsAndFocus();
            LayoutChanged();
            ColumnFilterChanged?.Invoke(this, EventArgs.Empty);
        }
        public void ClearColumnsFilter()
        {
            _freeFilter = ""; _filterCriteria = null; _autoFilters.Clear();
            OnFilterChanged();
        }
        public void ClearColumnFilter(GridColumn column) { if (column != null && _autoFilters.Remove(column)) OnFilterChanged(); }
        /// <summary>Sets one column's auto-filter value; Nothing removes it. Default means Contains for text and Equals otherwise.</summary>
        public void SetAutoFilterValue(GridColumn column, object value, AutoFilterCondition condition)
        {
            if (column == null) return;
            _autoFilters.Remove(column);
            if (value != null && !(value is DBNull) && !(value is string s0 && s0.Length == 0))
            {
                var prop = new OperandProperty(column.FieldName);
                bool text = value is string;
                if (text && condition == AutoFilterCondition.Default)
                {
                    // Typed text for a non-text column is compared as a value of the column's type.
                    var t = Nullable.GetUnderlyingType(column.ColumnType) ?? column.ColumnType;
                    if (t != typeof(string) && t != typeof(object))
                        try { value = Convert.ChangeType(value, t, CultureInfo.CurrentCulture); text = false; } catch (Exception) { }
                }
                var val = new OperandValue(value);
                CriteriaOperator op;
                switch (condition)
                {
                    case AutoFilterCondition.Like: op = new BinaryOperator(prop, new OperandValue(Convert.ToString(value) + "%"), BinaryOperatorType.Like); break;
                    case AutoFilterCondition.Equals: op = new BinaryOperator(prop, val, BinaryOperatorType.Equal); break;
                    case AutoFilterCondition.DoesNotEqual: op = new BinaryOperator(prop, val, BinaryOperatorType.NotEqual); break;
                    case AutoFilterCondition.BeginsWith: op = new FunctionOperator(FunctionOperatorType.StartsWith, prop, val); break;
                    case AutoFilterCondition.EndsWith: op = new FunctionOperator(FunctionOperatorType.EndsWith, prop, val); break;
                    case AutoFilterCondition.Contains: op = new FunctionOperator(FunctionOperatorType.Contains, prop, val); break;
                    case AutoFilterCondition.DoesNotContain: op = new UnaryOperator(UnaryOperatorType.Not, new FunctionOperator(FunctionOperatorType.Contains, prop, val)); break;
                    case AutoFilterCondition.Greater: op = new BinaryOperator(prop, val, BinaryOperatorType.Greater); break;
                    case AutoFilterCondition.GreaterOrEqual: op = new BinaryOperator(prop, val, BinaryOperatorType.GreaterOrEqual); break;
                    case AutoFilterCondition.Less: op = new BinaryOperator(prop, val, BinaryOperatorType.Less); break;
                    case AutoFilterCondition.LessOrEqual: op = new BinaryOperator(prop, val, BinaryOperatorType.LessOrEqual); break;
                    default: op = text ? (CriteriaOperator)new FunctionOperator(FunctionOperatorType.Contains, prop, val) : new BinaryOperator(prop, val, BinaryOperatorType.Equal); break;
                }
                _autoFilters[column] = op;
            }
            OnFilterChanged();
        }
        public object GetAutoFilterValue(GridColumn column) => column != null && _autoFilters.TryGetValue(column, out var op) ? (op as BinaryOperator)?.RightOperand is OperandValue v ? v.Value : (op as FunctionOperator)?.Operands.Skip(1).OfType<OperandValue>().FirstOrDefault()?.Value : null;
        /// <summary>
        /// Does nothing in this stub, unlike the library, which resets each column's auto-filter
        /// condition to its default.
        /// </summary>
        public virtual void ResetAutoFilterConditions() { }

        // ---------------- find panel ----------------
        public string FindFilterText { get => _findText; set => ApplyFindFilter(value); }
        public void ApplyFindFilter(string filter)
        {
            string v = filter ?? "";
            if (FindPanel != null && FindPanel.FindFilterText != v) FindPanel.SetText(v);
            if (v == _findText) return;
            _findText = v;
            ResetRowsAndFocus();
            LayoutChanged();
        }
        public bool IsFindPanelVisible => _findPanelVisible;
        public virtual void ShowFindPanel()
        {
            if (FindPanel == null || FindPanel.IsDisposed) FindPanel = CreateFindPanel(null);
            _findPanelVisible = true;
            GridControl?.ShowFindPanel(this, FindPanel);
            FindPanel?.FocusFindEdit();
        }
        public virtual void HideFindPanel()
        {
            _findPanelVisible = false;
            if (FindPanel != null) GridControl?.HideFindPanel(FindPanel);
            if (OptionsFind.ClearFindOnClose) ApplyFindFilter("");
        }
        protected virtual FindControl CreateFindPanel(object findPanelProperties) => new FindControl(this, findPanelProperties);
        public ColumnViewOptionsFind OptionsFind { get; } = new ColumnViewOptionsFind();

        private static string[] SplitFindText(string text)
        {
            if (string.IsNullOrWhiteSpace(text)) return new string[0];
            var words = new List<string>();
            var sb = new StringBuilder();
            bool quoted = false;
            foreach (char ch in text.Trim())
            {
                if (ch == '"') { quoted = !quoted; continue; }
                if (char.IsWhiteSpace(ch) && !quoted) { if (sb.Length > 0) { words.Add(sb.ToString()); sb.Clear(); } continue; }
                sb.Append(ch);
            }
            if (sb.Length > 0) words.Add(sb.ToString());
            return words.ToArray();
        }
        /// <summary>Whether a cell's text holds one of the find words (the display marks such cells).</summary>
        internal bool IsFindMatch(GridColumn column, string text)
        {
            if (string.IsNullOrEmpty(text) || string.IsNullOrWhiteSpace(_findText)) return false;
            if (!(OptionsFind.HighlightFindResults || OptionsFind.Behavior == DevExpress.XtraEditors.FindPanelBehavior.Search)) return false;
            foreach (var w in SplitFindText(_findText))
            {
                int colon = w.IndexOf(':');
                string word = colon > 0 && colon < w.Length - 1 ? w.Substring(colon + 1) : w;
                if (text.IndexOf(word, StringComparison.CurrentCultureIgnoreCase) >= 0) return true;
            }
            return false;
        }
        private GridColumn[] FindColumns()
        {
            string spec = OptionsFind.FindFilterColumns;
            var visible = _columns.Where(c => c.Visible).ToArray();
            if (string.IsNullOrEmpty(spec) || spec == "*") return visible;
            var names = new HashSet<string>(spec.Split(';').Select(s => s.Trim()), StringComparer.OrdinalIgnoreCase);
            return _columns.Where(c => names.Contains(c.FieldName)).ToArray();
        }
        /// <summary>Every word must occur in some column's display text ("col:word" limits it to columns whose caption or field starts with col).</summary>
        private bool MatchesFind(int sourceIndex, string[] words, GridColumn[] cols)
        {
            foreach (var w in words)
            {
                string word = w;
                IEnumerable<GridColumn> searchCols = cols;
                int colon = w.IndexOf(':');
                if (colon > 0 && colon < w.Length - 1)
                {
                    string prefix = w.Substring(0, colon);
                    var limited = cols.Where(c => (c.GetCaption() ?? "").StartsWith(prefix, StringComparison.OrdinalIgnoreCase) || c.FieldName.StartsWith(prefix, StringComparison.OrdinalIgnoreCase)).ToArray();
                    if (limited.Length > 0) { searchCols = limited; word = w.Substring(colon + 1); }
                }
                bool found = false;
                foreach (var c in searchCols)
                {
                    string text = c.GetDisplayText(GetSourceValue(sourceIndex, c.FieldName));
                    if (text != null && text.IndexOf(word, StringComparison.CurrentCultureIgnoreCase) >= 0) { found = true; break; }
                }
                if (!found) return false;
            }
            return true;
        }

        // ---------------- sorting ----------------
        public void ClearSorting()
        {
            foreach (var c in _columns) { c.SortOrderInternal = ColumnSortOrder.None; c.SortIndexInternal = -1; }
            RefreshData();
        }
        internal void OnSortChanged() { _rows = null; if (!IsLocked) LayoutChanged(); }

        // ---------------- conditions ----------------
        /// <summary>Back and fore colours the format conditions give a cell (row-wide ones first).</summary>
        internal void ApplyFormatConditions(int rowHandle, GridColumn column, AppearanceObject target)
        {
            if (!IsValidRowHandle(rowHandle)) return;
            int src = Rows[rowHandle];
            foreach (StyleFormatCondition c in FormatConditions)
            {
                if (!c.Enabled || c.Condition == FormatConditionEnum.None) continue;
                if (!c.ApplyToRow && column != null && c.Column != null && c.Column != column) continue;
                if (!c.ApplyToRow && c.Column == null && !string.IsNullOrEmpty(c.ColumnName) && column != null && column.Name != c.ColumnName && column.FieldName != c.ColumnName) continue;
                bool fit;
                try { fit = c.IsFit(name => GetSourceValue(src, name), c.ResolveColumnField(this)); } catch (Exception) { fit = false; }
                if (!fit) continue;
                if (c.Appearance.Options.UseBackColor) target.BackColor = c.Appearance.BackColor;
                if (c.Appearance.Options.UseForeColor) target.ForeColor = c.Appearance.ForeColor;
                if (c.Appearance.Options.UseFont) target.Font = c.Appearance.Font;
            }
        }

        // ---------------- layout ----------------
        public OptionsLayoutGrid OptionsLayout { get; } = new OptionsLayoutGrid();
        public override void SaveLayoutToStream(Stream stream) => GridLayoutSerializer.Save(this, stream);
        public override void RestoreLayoutFromStream(Stream stream) => GridLayoutSerializer.Restore(this, stream);
        internal virtual void SaveOptions(XElement e) { }
        internal virtual void RestoreOptions(XElement e) { }
        internal string FreeFilterString { get => _freeFilter; set { _freeFilter = value ?? ""; _filterCriteria = CriteriaOperator.Parse(_freeFilter); } }
        internal void RestoreFilter(string filter) { _autoFilters.Clear(); FreeFilterString = filter; ResetRowsAndFocus(); }
        /// <summary>After the rows change: the first row is focused and selected.</summary>
        private void ResetRowsAndFocus()
        {
            _rows = null;
            _selectedRows.Clear(); _selectedCells.Clear();
            _focusedRow = RowCount > 0 ? 0 : InvalidRowHandle;
            if (_focusedRow == 0) _selectedRows.Add(0);
        }

        // ---------------- exports ----------------
        internal override ExportTable GetExportTable(bool useValues)
        {
            var t = new ExportTable { Title = ViewCaption };
            var cols = VisibleColumns.ToList();
            foreach (var c in cols) { t.Headers.Add(c.GetCaption()); t.Types.Add(c.ColumnType); }
            IEnumerable<int> handles = ExportSelectedRowsOnly ? GetSelectedRows() : Enumerable.Range(0, RowCount);
            foreach (int h in handles)
            {
                var vals = new object[cols.Count];
                var texts = new string[cols.Count];
                for (int i = 0; i < cols.Count; i++)
                {
                    vals[i] = GetRowCellValue(h, cols[i]);
                    texts[i] = GetRowCellDisplayText(h, cols[i]) ?? "";
                }
                t.Values.Add(vals);
                t.Texts.Add(texts);
            }
            return t;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && _bindingList != null) _bindingList.ListChanged -= OnListChanged;
            base.Dispose(disposing);
        }
    }

    /// <summary>The view's active filter as an object.</summary>
    public class ViewFilter
    {
        private readonly ColumnView _view;
        internal ViewFilter(ColumnView view) { _view = view; }
        public string Expression => _view.ActiveFilterString;
        public CriteriaOperator Criteria => _view.ActiveFilterCriteria;
        public bool IsEmpty => string.IsNullOrEmpty(_view.ActiveFilterString);
        public void Clear() => _view.ClearColumnsFilter();
        public override string ToString() => Expression;
    }

    public class ColumnViewOptionsFind
    {
        public bool AllowFindPanel { get; set; } = true;
        public bool AlwaysVisible { get; set; }
        public bool ClearFindOnClose { get; set; } = true;
        public bool HighlightFindResults { get; set; } = true;
        public bool ShowCloseButton { get; set; } = true;
        public bool ShowClearButton { get; set; } = true;
        public bool ShowFindButton { get; set; } = true;
        public bool SearchInPreview { get; set; }
        public int FindDelay { get; set; } = 1000;
        public string FindFilterColumns { get; set; } = "*";
        public string FindNullPrompt { get; set; } = "Enter text to search...";
        public DevExpress.XtraEditors.FindPanelBehavior Behavior { get; set; }
        public DevExpress.XtraEditors.FindMode FindMode { get; set; }
        public FindPanelParserKind ParserKind { get; set; }
        public FilterCondition Condition { get; set; }
    }

    public class OptionsLayoutGrid
    {
        public bool StoreAllOptions { get; set; }
        public bool StoreAppearance { get; set; }
        public bool StoreDataSettings { get; set; } = true;
        public bool StoreVisualOptions { get; set; } = true;
        public bool StoreFormatRules { get; set; }
        public string LayoutVersion { get; set; } = "";
        public OptionsColumnLayout Columns { get; } = new OptionsColumnLayout();
    }
    public class OptionsColumnLayout
    {
        public bool AddNewColumns { get; set; } = true;
        public bool RemoveOldColumns { get; set; } = true;
        public bool StoreAllOptions { get; set; }
        public bool StoreAppearance { get; set; }
        public bool StoreLayout { get; set; } = true;
    }

    /// <summary>Writes and reads a view's layout (columns, sort, filter, format conditions, view options) as XML.</summary>
    internal static class GridLayoutSerializer
    {
        public static void Save(ColumnView view, Stream stream)
        {
            var root = new XElement("GridLayout", new XAttribute("Version", view.OptionsLayout.LayoutVersion ?? ""));
            var cols = new XElement("Columns");
            foreach (var c in view.Columns)
                cols.Add(new XElement("Column",
                    new XAttribute("Name", c.Name ?? ""), new XAttribute("FieldName", c.FieldName ?? ""), new XAttribute("Caption", c.Caption ?? ""),
                    new XAttribute("Visible", c.Visible), new XAttribute("VisibleIndex", c.VisibleIndex), new XAttribute("Width", c.Width),
                    new XAttribute("Fixed", c.Fixed), new XAttribute("UnboundType", c.UnboundType), new XAttribute("UnboundExpression", c.UnboundExpression ?? ""),
                    new XAttribute("FormatType", c.DisplayFormat.FormatType), new XAttribute("FormatString", c.DisplayFormat.FormatString ?? ""),
                    new XAttribute("SortOrder", c.SortOrder), new XAttribute("SortIndex", c.SortIndex), new XAttribute("GroupIndex", c.GroupIndex),
                    new XAttribute("ColumnEditName", c.ColumnEditName ?? ""),
                    new XAttribute("BackColor", ColorText(c.AppearanceCell.BackColor)), new XAttribute("ForeColor", ColorText(c.AppearanceCell.ForeColor))));
            root.Add(cols);
            root.Add(new XElement("Filter", view.ActiveFilterString ?? ""));
            var conds = new XElement("FormatConditions");
            foreach (StyleFormatCondition f in view.FormatConditions)
                conds.Add(new XElement("Condition",
                    new XAttribute("Name", f.Name ?? ""), new XAttribute("ColumnName", f.Column?.Name ?? f.ColumnName ?? ""), new XAttribute("Condition", f.Condition),
                    new XAttribute("Expression", f.Expression ?? ""), new XAttribute("ApplyToRow", f.ApplyToRow), new XAttribute("Enabled", f.Enabled),
                    ValueElement("Value1", f.Value1), ValueElement("Value2", f.Value2),
                    new XAttribute("BackColor", f.Appearance.Options.UseBackColor ? ColorText(f.Appearance.BackColor) : ""),
                    new XAttribute("ForeColor", f.Appearance.Options.UseForeColor ? ColorText(f.Appearance.ForeColor) : "")));
            root.Add(conds);
            var opts = new XElement("Options");
            view.SaveOptions(opts);
            root.Add(opts);
            var doc = new XDocument(root);
            var bytes = Encoding.UTF8.GetBytes(doc.ToString(SaveOptions.DisableFormatting));
            stream.Write(bytes, 0, bytes.Length);
        }

        public static void Restore(ColumnView view, Stream stream)
        {
            XDocument doc;
            using (var reader = new StreamReader(stream, Encoding.UTF8, true, 4096, true)) doc = XDocument.Parse(reader.ReadToEnd());
            var root = doc.Root;
            // Only the stub's own XML form, with a GridLayout root, is read here; the stub also
            // writes that form, not the library's layout format. A layout file saved by the real
            // library is therefore rejected with this exception instead of being restored.
            if (root == null || root.Name != "GridLayout") throw new InvalidDataException("Not a grid layout.");
            view.BeginUpdate();
            try
            {
                var old = view.Columns.ToList();
                var restored = new List<GridColumn>();
                view.Columns.Clear();
                foreach (var e in root.Element("Columns")?.Elements("Column") ?? Enumerable.Empty<XElement>())
                {
                    var c = view.Columns.AddField((string)e.Attribute("FieldName") ?? "");
                    c.Name = (string)e.Attribute("Name") ?? c.Name;
                    c.Caption = (string)e.Attribute("Caption") ?? "";
                    c.UnboundType = Enum<UnboundColumnType>(e, "UnboundType");
                    c.UnboundExpression = (string)e.Attribute("UnboundExpression") ?? "";
                    c.DisplayFormat.FormatType = Enum<FormatType>(e, "FormatType");
                    c.DisplayFormat.FormatString = (string)e.Attribute("FormatString") ?? "";
                    c.Fixed = Enum<FixedStyle>(e, "Fixed");
                    c.Width = (int?)e.Attribute("Width") ?? c.Width;
                    c.SortOrderInternal = Enum<ColumnSortOrder>(e, "SortOrder");
                    c.SortIndexInternal = (int?)e.Attribute("SortIndex") ?? -1;
                    c.GroupIndex = (int?)e.Attribute("GroupIndex") ?? -1;
                    var editName = (string)e.Attribute("ColumnEditName");
                    if (!string.IsNullOrEmpty(editName)) c.ColumnEditName = editName;
                    var back = ParseColor((string)e.Attribute("BackColor")); if (!back.IsEmpty) c.AppearanceCell.BackColor = back;
                    var fore = ParseColor((string)e.Attribute("ForeColor")); if (!fore.IsEmpty) c.AppearanceCell.ForeColor = fore;
                    c.VisibleIndexInternal = (int?)e.Attribute("VisibleIndex") ?? -1;
                    c.VisibleInternal = (bool?)e.Attribute("Visible") ?? true;
                    restored.Add(c);
                }
                if (view.OptionsLayout.Columns.AddNewColumns)
                    foreach (var o in old)
                        if (!restored.Any(r => r.Name == o.Name || r.FieldName == o.FieldName)) view.Columns.Add(o);
                view.FormatConditions.Clear();
                foreach (var e in root.Element("FormatConditions")?.Elements("Condition") ?? Enumerable.Empty<XElement>())
                {
                    var f = new StyleFormatCondition
                    {
                        Name = (string)e.Attribute("Name") ?? "",
                        ColumnName = (string)e.Attribute("ColumnName") ?? "",
                        Condition = Enum<FormatConditionEnum>(e, "Condition"),
                        Expression = (string)e.Attribute("Expression") ?? "",
                        ApplyToRow = (bool?)e.Attribute("ApplyToRow") ?? false,
                        Enabled = (bool?)e.Attribute("Enabled") ?? true,
                        Value1 = ReadValue(e.Element("Value1")),
                        Value2 = ReadValue(e.Element("Value2")),
                    };
                    var back = ParseColor((string)e.Attribute("BackColor")); if (!back.IsEmpty) f.Appearance.BackColor = back;
                    var fore = ParseColor((string)e.Attribute("ForeColor")); if (!fore.IsEmpty) f.Appearance.ForeColor = fore;
                    view.FormatConditions.Add(f);
                }
                view.RestoreFilter(root.Element("Filter")?.Value ?? "");
                var opts = root.Element("Options");
                if (opts != null) view.RestoreOptions(opts);
            }
            finally { view.EndUpdate(); }
            view.RefreshData();
        }

        static T Enum<T>(XElement e, string attr) where T : struct => System.Enum.TryParse((string)e.Attribute(attr) ?? "", out T v) ? v : default(T);
        static string ColorText(Color c) => c.IsEmpty ? "" : c.ToArgb().ToString("X8", CultureInfo.InvariantCulture);
        static Color ParseColor(string s) => string.IsNullOrEmpty(s) ? Color.Empty : Color.FromArgb(int.Parse(s, NumberStyles.HexNumber, CultureInfo.InvariantCulture));
        static XElement ValueElement(string name, object v)
        {
            v = v is DBNull ? null : v;
            if (v == null) return new XElement(name);
            return new XElement(name, new XAttribute("Type", v.GetType().FullName), Convert.ToString(v is DateTime d ? d.ToString("o", CultureInfo.InvariantCulture) : v, CultureInfo.InvariantCulture));
        }
        static object ReadValue(XElement e)
        {
            var tn = (string)e?.Attribute("Type");
            if (tn == null) return null;
            var t = Type.GetType(tn) ?? typeof(string);
            try
            {
                if (t == typeof(DateTime)) return DateTime.Parse(e.Value, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind);
                if (t.IsEnum) return System.Enum.Parse(t, e.Value);
                return Convert.ChangeType(e.Value, t, CultureInfo.InvariantCulture);
            }
            catch (Exception) { return e.Value; }
        }
    }
}
