// Stand-in for DevExpress.XtraGrid (GridControl, columns, format conditions, menus, find panel): a control that shows its main view in a DataGridView.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using DevExpress.Data;
using DevExpress.Data.Filtering;
using DevExpress.Utils;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Controls;
using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraGrid.Views.Grid;
using DevExpress.XtraGrid.Views.Grid.ViewInfo;
using DevExpress.XtraPrinting;

namespace DevExpress.Data
{
    public enum ColumnSortOrder { None, Ascending, Descending }
}

namespace DevExpress.XtraGrid
{
    public enum ColumnSortMode { Default, Value, DisplayText, Custom }
    public enum FormatConditionEnum { None, Equal, NotEqual, Between, NotBetween, Less, Greater, GreaterOrEqual, LessOrEqual, Expression }

    /// <summary>Grid control: holds the data source and views and shows the main view in a DataGridView, with an optional find panel above it.</summary>
    public class GridControl : UserControl, ISupportInitialize
    {
        public const int InvalidRowHandle = -2147483648;
        public const int AutoFilterRowHandle = -2147483646;
        public const int NewItemRowHandle = -2147483647;

        private object _dataSource;
        private string _dataMember = "";
        private BaseView _mainView, _focusedView;
        private readonly GridDisplay _display;
        private FindControl _findPanel;

        public GridControl()
        {
            _display = new GridDisplay(this) { Dock = DockStyle.Fill };
            FilterRow = new AutoFilterRowPanel(this, _display) { Dock = DockStyle.Top, Height = 24, Visible = false };
            Controls.Add(_display);
            Controls.Add(FilterRow);
            EmbeddedNavigator = new DevExpress.XtraEditors.ControlNavigator { Dock = DockStyle.Bottom, Visible = false, NavigatableControl = this };
            Controls.Add(EmbeddedNavigator);
            ViewCollection = new ViewRepositoryCollection(this);
            Size = new Size(400, 200);
        }

        public ViewRepositoryCollection ViewCollection { get; }
        public ViewRepositoryCollection Views => ViewCollection;
        public RepositoryItemCollection RepositoryItems { get; } = new RepositoryItemCollection();
        public DevExpress.XtraEditors.ControlNavigator EmbeddedNavigator { get; }
        private bool _useNavigator;
        public bool UseEmbeddedNavigator { get => _useNavigator; set { _useNavigator = value; EmbeddedNavigator.Visible = value; } }
        /// <summary>
        /// Only stores the flag, and nothing in this stub reads it. In the XtraGrid it limits
        /// detail views to the relations that have pattern views defined.
        /// </summary>
        public bool ShowOnlyPredefinedDetails { get; set; }
        /// <summary>
        /// Returns the one shared default look-and-feel object, so changing it here changes it for
        /// every control. In the XtraGrid each GridControl has its own LookAndFeel object.
        /// </summary>
        public DevExpress.LookAndFeel.UserLookAndFeel LookAndFeel => DevExpress.LookAndFeel.UserLookAndFeel.Default;
        public object MenuManager { get; set; }
        /// <summary>
        /// Always true in this stub. In the XtraGrid it reports whether the printing library is
        /// available.
        /// </summary>
        public bool IsPrintingAvailable => true;

        public event ViewFocusEventHandler FocusedViewChanged;
        public event ViewOperationEventHandler ViewRegistered;
        public event ViewOperationEventHandler ViewRemoved;
        public event EventHandler DataSourceChanged;

        [DefaultValue(null), AttributeProvider(typeof(IListSource))]
        public object DataSource
        {
            get => _dataSource;
            set
            {
                if (ReferenceEquals(_dataSource, value)) return;
                _dataSource = value;
                OnDataSourceChanged();
            }
        }
        [DefaultValue("")]
        public string DataMember
        {
            get => _dataMember;
            set { value = value ?? ""; if (_dataMember == value) return; _dataMember = value; OnDataSourceChanged(); }
        }
        private void OnDataSourceChanged()
        {
            foreach (var v in AllViews().OfType<ColumnView>()) v.OnDataSourceChanged();
            DataSourceChanged?.Invoke(this, EventArgs.Empty);
        }
        public void RefreshDataSource()
        {
            foreach (var v in AllViews().OfType<ColumnView>()) v.RefreshData();
        }
        private IEnumerable<BaseView> AllViews() => ViewCollection.Cast<BaseView>().Concat(_mainView != null && !ViewCollection.Contains(_mainView) ? new[] { _mainView } : new BaseView[0]);

        public BaseView MainView
        {
            get => _mainView;
            set
            {
                if (_mainView == value) return;
                _mainView = value;
                if (value != null)
                {
                    if (!ViewCollection.Contains(value)) ViewCollection.Add(value);
                    if (value.GridControl != this) value.GridControl = this;
                }
                var prev = _focusedView;
                _focusedView = value;
                UpdateDisplay(value);
                if (prev != value) FocusedViewChanged?.Invoke(this, new ViewFocusEventArgs(prev, value));
            }
        }
        public BaseView FocusedView
        {
            get => _focusedView ?? _mainView;
            set
            {
                if (value == null || value == _focusedView) return;
                var prev = _focusedView;
                _focusedView = value;
                FocusedViewChanged?.Invoke(this, new ViewFocusEventArgs(prev, value));
            }
        }
        public BaseView DefaultView => _mainView;
        internal void RaiseViewRegistered(BaseView v) => ViewRegistered?.Invoke(this, new ViewOperationEventArgs(v));
        internal void RaiseViewRemoved(BaseView v) => ViewRemoved?.Invoke(this, new ViewOperationEventArgs(v));
        /// <summary>
        /// Always builds a GridView and uses the argument as that view's Name. In the XtraGrid the
        /// argument names the kind of view to create.
        /// </summary>
        public BaseView CreateView(string name) => new GridView(this) { Name = name };

        // ---- display ----
        internal GridDisplay Display => _display;
        internal AutoFilterRowPanel FilterRow { get; }
        internal void UpdateDisplay(BaseView view) { if (view == _mainView) _display.Rebuild(); }
        /// <summary>Rebuilds the display once on the UI thread after the list changed (rows may come in from another thread).</summary>
        internal void RequestDisplayUpdate(BaseView view)
        {
            if (view != _mainView) return;
            if (!_display.IsHandleCreated) { if (!InvokeRequired) _display.Rebuild(); return; }
            if (_rebuildPending) return;
            _rebuildPending = true;
            try { _display.BeginInvoke((Action)(() => { _rebuildPending = false; _display.Rebuild(); })); }
            catch (InvalidOperationException) { _rebuildPending = false; }
        }
        private volatile bool _rebuildPending;
        internal void SyncSelectionToDisplay(ColumnView view) { if (view == _mainView) _display.PushSelection(); }
        internal void SyncFocusToDisplay(ColumnView view) { if (view == _mainView) _display.PushFocus(); }
        /// <summary>Hit info for a point in this control's coordinates.</summary>
        internal GridHitInfo CalcHitInfo(GridView view, Point pt)
        {
            if (view != _mainView) return new GridHitInfo(view, pt);
            var hi = _display.HitInfo(view, new Point(pt.X - _display.Left, pt.Y - _display.Top));
            hi.HitPoint = pt;
            return hi;
        }
        internal void ShowFindPanel(ColumnView view, FindControl panel)
        {
            if (panel == null || view != _mainView) return;
            if (_findPanel != panel)
            {
                if (_findPanel != null) Controls.Remove(_findPanel);
                _findPanel = panel;
                panel.Dock = DockStyle.Top;
                Controls.Add(panel);
                Controls.SetChildIndex(panel, Controls.Count - 1);
                Controls.SetChildIndex(_display, 0);
            }
            panel.Visible = true;
        }
        internal void HideFindPanel(FindControl panel) { if (panel != null) panel.Visible = false; }

        // ---- exports: the main view's rows and visible columns ----
        private BaseView ExportView => _mainView ?? throw new InvalidOperationException("The grid has no view.");
        public void ExportToXlsx(string filePath) => ExportView.ExportToXlsx(filePath);
        public void ExportToXlsx(string filePath, XlsxExportOptions options) => ExportView.ExportToXlsx(filePath, options);
        public void ExportToXlsx(Stream stream, XlsxExportOptions options) => ExportView.ExportToXlsx(stream, options);
        public void ExportToXls(string filePath) => ExportView.ExportToXls(filePath);
        public void ExportToXls(string filePath, XlsExportOptions options) => ExportView.ExportToXls(filePath, options);
        public void ExportToXls(Stream stream, XlsExportOptions options) => ExportView.ExportToXls(stream, options);
        public void ExportToCsv(string filePath) => ExportView.ExportToCsv(filePath);
        public void ExportToCsv(string filePath, CsvExportOptions options) => ExportView.ExportToCsv(filePath, options);
        public void ExportToCsv(Stream stream, CsvExportOptions options) => ExportView.ExportToCsv(stream, options);
        public void ExportToText(string filePath) => ExportView.ExportToText(filePath);
        public void ExportToText(string filePath, TextExportOptions options) => ExportView.ExportToText(filePath, options);
        public void ExportToText(Stream stream, TextExportOptions options) => ExportView.ExportToText(stream, options);
        public void ExportToHtml(string filePath) => ExportView.ExportToHtml(filePath);
        public void ExportToHtml(string filePath, HtmlExportOptions options) => ExportView.ExportToHtml(filePath, options);
        public void ExportToMht(string filePath) => ExportView.ExportToMht(filePath);
        public void ExportToMht(string filePath, MhtExportOptions options) => ExportView.ExportToMht(filePath, options);
        public void ExportToRtf(string filePath) => ExportView.ExportToRtf(filePath);
        public void ExportToRtf(string filePath, RtfExportOptions options) => ExportView.ExportToRtf(filePath, options);
        public void ExportToDocx(string filePath) => ExportView.ExportToDocx(filePath);
        public void ExportToDocx(string filePath, DocxExportOptions options) => ExportView.ExportToDocx(filePath, options);
        public void ExportToPdf(string filePath) => ExportView.ExportToPdf(filePath);
        public void ExportToPdf(string filePath, PdfExportOptions options) => ExportView.ExportToPdf(filePath, options);
        public void ExportToPdf(Stream stream, PdfExportOptions options) => ExportView.ExportToPdf(stream, options);
        public void Print() => ExportView.Print();
        public void ShowPrintPreview() => ExportView.ShowPrintPreview();
        public void ShowRibbonPrintPreview() => ExportView.ShowRibbonPrintPreview();
        internal DocumentContent GetPrintContent() => new DocumentContent(_mainView?.GetExportTable(false) ?? new ExportTable());

        /// <summary>
        /// Empty in this stub, so nothing is forced to load. In the XtraGrid it makes the control
        /// finish its initialization at once.
        /// </summary>
        public void ForceInitialize() { }
        public void BeginInit() { }
        public void EndInit() { _display.Rebuild(); }
        public void BeginUpdate() => _mainView?.BeginUpdate();
        public void EndUpdate() => _mainView?.EndUpdate();
    }

    /// <summary>The grid's views (main view and registered others).</summary>
    public class ViewRepositoryCollection : CollectionBase
    {
        private readonly GridControl _owner;
        internal ViewRepositoryCollection(GridControl owner) { _owner = owner; }
        public BaseView this[int index] => (BaseView)List[index];
        public int Add(BaseView view) { if (view.GridControl != _owner) view.GridControl = _owner; return List.Add(view); }
        public void AddRange(BaseView[] views) { foreach (var v in views) if (!Contains(v)) Add(v); }
        public bool Contains(BaseView view) => List.Contains(view);
        public void Remove(BaseView view) { List.Remove(view); _owner.RaiseViewRemoved(view); }
    }

    /// <summary>A rule that colours the cells or rows whose value (or expression) meets a condition.</summary>
    public class StyleFormatCondition
    {
        private string _expression = "";
        private CriteriaOperator _parsed;
        public StyleFormatCondition() { }
        public StyleFormatCondition(FormatConditionEnum condition) { Condition = condition; }
        public StyleFormatCondition(FormatConditionEnum condition, GridColumn column, object tag, object val1) { Condition = condition; Column = column; Tag = tag; Value1 = val1; }
        public StyleFormatCondition(FormatConditionEnum condition, GridColumn column, object tag, object val1, object val2) : this(condition, column, tag, val1) { Value2 = val2; }
        public StyleFormatCondition(FormatConditionEnum condition, object tag, AppearanceObject appearance, object val1, object val2, GridColumn column, bool applyToRow)
        { Condition = condition; Tag = tag; if (appearance != null) Appearance.Assign(appearance); Value1 = val1; Value2 = val2; Column = column; ApplyToRow = applyToRow; }

        public string Name { get; set; } = "";
        public FormatConditionEnum Condition { get; set; }
        public string Expression { get => _expression; set { _expression = value ?? ""; _parsed = null; } }
        public object Value1 { get; set; }
        public object Value2 { get; set; }
        public bool ApplyToRow { get; set; }
        public bool Enabled { get; set; } = true;
        public object Tag { get; set; }
        public GridColumn Column { get; set; }
        public string ColumnName { get; set; } = "";
        public AppearanceObject Appearance { get; } = new AppearanceObject();
        internal string ResolveColumnField(ColumnView view)
        {
            if (Column != null) return Column.FieldName;
            if (string.IsNullOrEmpty(ColumnName)) return null;
            var c = view?.Columns.ColumnByName(ColumnName) ?? view?.Columns.ColumnByFieldName(ColumnName);
            return c?.FieldName ?? ColumnName;
        }
        /// <summary>Whether a row meets this condition; <paramref name="getValue"/> gives a field's value.</summary>
        public bool IsFit(Func<string, object> getValue, string columnField)
        {
            if (Condition == FormatConditionEnum.None) return false;
            if (Condition == FormatConditionEnum.Expression)
            {
                if (string.IsNullOrWhiteSpace(_expression)) return false;
                if (_parsed == null) _parsed = CriteriaOperator.Parse(_expression);
                return _parsed.Fit(getValue);
            }
            if (columnField == null) return false;
            var prop = new OperandProperty(columnField);
            CriteriaOperator op;
            switch (Condition)
            {
                case FormatConditionEnum.Equal: op = new BinaryOperator(prop, new OperandValue(Value1), BinaryOperatorType.Equal); break;
                case FormatConditionEnum.NotEqual: op = new BinaryOperator(prop, new OperandValue(Value1), BinaryOperatorType.NotEqual); break;
                case FormatConditionEnum.Less: op = new BinaryOperator(prop, new OperandValue(Value1), BinaryOperatorType.Less); break;
                case FormatConditionEnum.Greater: op = new BinaryOperator(prop, new OperandValue(Value1), BinaryOperatorType.Greater); break;
                case FormatConditionEnum.LessOrEqual: op = new BinaryOperator(prop, new OperandValue(Value1), BinaryOperatorType.LessOrEqual); break;
                case FormatConditionEnum.GreaterOrEqual: op = new BinaryOperator(prop, new OperandValue(Value1), BinaryOperatorType.GreaterOrEqual); break;
                case FormatConditionEnum.Between: op = new BetweenOperator(prop, new OperandValue(Value1), new OperandValue(Value2)); break;
                default: op = new UnaryOperator(UnaryOperatorType.Not, new BetweenOperator(prop, new OperandValue(Value1), new OperandValue(Value2))); break;
            }
            return op.Fit(getValue);
        }
    }
    public class FormatConditionBase : StyleFormatCondition { }

    public class StyleFormatConditionCollection : CollectionBase
    {
        private readonly ColumnView _view;
        internal StyleFormatConditionCollection(ColumnView view) { _view = view; }
        public StyleFormatCondition this[int index] => (StyleFormatCondition)List[index];
        public StyleFormatCondition this[string name] => List.Cast<StyleFormatCondition>().FirstOrDefault(c => c.Name == name);
        public int Add(StyleFormatCondition condition) { int i = List.Add(condition); _view?.LayoutChanged(); return i; }
        public void AddRange(StyleFormatCondition[] conditions) { foreach (var c in conditions) List.Add(c); _view?.LayoutChanged(); }
        public void Remove(StyleFormatCondition condition) { List.Remove(condition); _view?.LayoutChanged(); }
        public bool Contains(StyleFormatCondition condition) => List.Contains(condition);
        protected override void OnClearComplete() => _view?.LayoutChanged();
    }
    public class GridFormatRule { public string Name { get; set; } = ""; public GridColumn Column { get; set; } public bool Enabled { get; set; } = true; }
    public class GridFormatRuleCollection : Collection<GridFormatRule> { }
}

namespace DevExpress.XtraGrid.Columns
{
    public enum AutoFilterCondition { Default, Like, Equals, Contains, BeginsWith, EndsWith, DoesNotContain, DoesNotEqual, Greater, GreaterOrEqual, Less, LessOrEqual }
    public enum FixedStyle { None, Left, Right }

    public class OptionsColumn
    {
        public bool AllowEdit { get; set; } = true;
        public bool ReadOnly { get; set; }
        public bool AllowSort { get; set; } = true;
        public bool AllowMove { get; set; } = true;
        public bool AllowSize { get; set; } = true;
        public bool ShowInCustomizationForm { get; set; } = true;
    }

    /// <summary>A column of a view: the field it shows, how it looks and, for calculated columns, its expression.</summary>
    public class GridColumn : Component
    {
        private string _fieldName = "", _name = "", _caption = "", _editName = "", _unboundExpression = "";
        private bool _visible = true;
        private int _visibleIndex = -1, _width = 75, _sortIndex = -1;
        private DevExpress.Data.ColumnSortOrder _sortOrder;
        private FixedStyle _fixed;
        private RepositoryItem _edit;
        private CriteriaOperator _parsedExpression;
        private Dictionary<int, object> _unboundValues;
        internal GridColumnCollection Collection;

        public GridColumn() { }
        public ColumnView View => Collection?.View;
        public string FieldName { get => _fieldName; set { _fieldName = value ?? ""; Collection?.ResetFieldCache(); View?.RefreshData(); } }
        public string Name { get => _name; set => _name = value ?? ""; }
        public string Caption { get => _caption; set { _caption = value ?? ""; View?.LayoutChanged(); } }
        public string CustomizationCaption { get; set; } = "";
        /// <summary>Caption, or the field name when the caption is empty.</summary>
        public string GetCaption() => string.IsNullOrEmpty(_caption) ? _fieldName : _caption;
        public string GetTextCaption() => GetCaption();
        public string ToolTip { get; set; } = "";
        public object Tag { get; set; }
        public int AbsoluteIndex => Collection?.IndexOf(this) ?? -1;
        public bool Visible
        {
            get => _visible;
            set
            {
                if (_visible == value) return;
                _visible = value;
                if (value && _visibleIndex < 0) _visibleIndex = Collection == null ? 0 : Collection.Where(c => c._visible && c != this).Select(c => c._visibleIndex).DefaultIfEmpty(-1).Max() + 1;
                if (!value) _visibleIndex = -1;
                View?.LayoutChanged();
                View?.RaiseColumnPositionChanged();
            }
        }
        public int VisibleIndex
        {
            get => _visible ? _visibleIndex : -1;
            set
            {
                if (value < 0) { Visible = false; return; }
                _visible = true;
                if (Collection != null)
                {
                    var order = Collection.Where(c => c._visible && c != this).OrderBy(c => c._visibleIndex).ToList();
                    order.Insert(Math.Min(value, order.Count), this);
                    for (int i = 0; i < order.Count; i++) order[i]._visibleIndex = i;
                }
                else _visibleIndex = value;
                View?.LayoutChanged();
                View?.RaiseColumnPositionChanged();
            }
        }
        internal int VisibleIndexInternal { set => _visibleIndex = value; }
        internal bool VisibleInternal { set => _visible = value; }
        public int Width { get => _width; set { _width = Math.Max(1, value); View?.LayoutChanged(); } }
        public int MinWidth { get; set; } = 20;
        public int MaxWidth { get; set; }
        public FixedStyle Fixed { get => _fixed; set { _fixed = value; View?.LayoutChanged(); } }
        /// <summary>
        /// Only stores the index, so rows are never grouped in this stub. In the XtraGrid a value
        /// of 0 or more groups the view's rows by this column.
        /// </summary>
        public int GroupIndex { get; set; } = -1;
        public DevExpress.Data.ColumnSortOrder SortOrder
        {
            get => _sortOrder;
            set
            {
                _sortOrder = value;
                if (value == DevExpress.Data.ColumnSortOrder.None) _sortIndex = -1;
                else if (_sortIndex < 0) _sortIndex = Collection == null ? 0 : Collection.Where(c => c != this && c._sortOrder != DevExpress.Data.ColumnSortOrder.None).Count();
                View?.OnSortChanged();
            }
        }
        public int SortIndex { get => _sortIndex; set { _sortIndex = value; if (value < 0) _sortOrder = DevExpress.Data.ColumnSortOrder.None; else if (_sortOrder == DevExpress.Data.ColumnSortOrder.None) _sortOrder = DevExpress.Data.ColumnSortOrder.Ascending; View?.OnSortChanged(); } }
        internal DevExpress.Data.ColumnSortOrder SortOrderInternal { set => _sortOrder = value; }
        internal int SortIndexInternal { set => _sortIndex = value; }
        public ColumnSortMode SortMode { get; set; }
        public OptionsColumn OptionsColumn { get; } = new OptionsColumn();
        public AppearanceObject AppearanceCell { get; } = new AppearanceObject();
        public AppearanceObject AppearanceHeader { get; } = new AppearanceObject();
        public FormatInfo DisplayFormat { get; } = new FormatInfo();
        public bool ShowUnboundExpressionMenu { get; set; }

        public DevExpress.Data.UnboundColumnType UnboundType { get; set; }
        public string UnboundExpression
        {
            get => _unboundExpression;
            set { _unboundExpression = value ?? ""; _parsedExpression = null; View?.RefreshData(); }
        }
        internal CriteriaOperator ParsedUnboundExpression => _parsedExpression ?? (_parsedExpression = CriteriaOperator.Parse(_unboundExpression));
        internal object GetStoredUnboundValue(int sourceIndex) => _unboundValues != null && _unboundValues.TryGetValue(sourceIndex, out var v) ? v : null;
        internal void SetStoredUnboundValue(int sourceIndex, object value) { (_unboundValues ?? (_unboundValues = new Dictionary<int, object>()))[sourceIndex] = value; }

        /// <summary>Type of the values: the source field's type, or the unbound type for calculated columns.</summary>
        public Type ColumnType
        {
            get
            {
                switch (UnboundType)
                {
                    case DevExpress.Data.UnboundColumnType.Integer: return typeof(int);
                    case DevExpress.Data.UnboundColumnType.Decimal: return typeof(decimal);
                    case DevExpress.Data.UnboundColumnType.DateTime: return typeof(DateTime);
                    case DevExpress.Data.UnboundColumnType.String: return typeof(string);
                    case DevExpress.Data.UnboundColumnType.Boolean: return typeof(bool);
                    case DevExpress.Data.UnboundColumnType.Object: return typeof(object);
                }
                return View?.GetFieldType(_fieldName) ?? typeof(object);
            }
        }

        public RepositoryItem ColumnEdit { get => _edit; set { _edit = value; _editName = value?.Name ?? ""; } }
        /// <summary>Name of the grid's repository item used as this column's editor.</summary>
        public string ColumnEditName
        {
            get => _edit?.Name ?? _editName;
            set
            {
                _editName = value ?? "";
                var items = View?.GridControl?.RepositoryItems;
                _edit = items == null || _editName.Length == 0 ? null : items[_editName];
            }
        }

        /// <summary>Text shown for a value: DisplayFormat when set, else the editor's, else the value as text.</summary>
        public string GetDisplayText(object value)
        {
            if (value == null || value is DBNull) return "";
            if (DisplayFormat.FormatType != FormatType.None && !string.IsNullOrEmpty(DisplayFormat.FormatString))
                return DisplayFormat.GetDisplayText(value);
            if (_edit != null) return _edit.GetDisplayText(value) ?? "";
            return Convert.ToString(value, CultureInfo.CurrentCulture);
        }

        public void BestFit() => (View as GridView)?.BestFitColumns();
        public override string ToString() => GetCaption();
    }

    /// <summary>The columns of a view.</summary>
    public class GridColumnCollection : CollectionBase, IEnumerable<GridColumn>
    {
        internal readonly ColumnView View;
        internal GridColumnCollection(ColumnView view) { View = view; }
        public GridColumn this[int index] => (GridColumn)List[index];
        /// <summary>A column by name, else by field name; Nothing when there is none.</summary>
        public GridColumn this[string fieldName] => ColumnByName(fieldName) ?? ColumnByFieldName(fieldName);
        private Dictionary<string, GridColumn> _byField;
        internal void ResetFieldCache() => _byField = null;
        /// <summary>The column showing a field (exact name first, then ignoring case); Nothing when there is none.</summary>
        public GridColumn ColumnByFieldName(string fieldName)
        {
            if (fieldName == null) return null;
            var map = _byField;
            if (map == null)
            {
                map = new Dictionary<string, GridColumn>(StringComparer.Ordinal);
                foreach (GridColumn c in InnerList) if (!map.ContainsKey(c.FieldName)) map[c.FieldName] = c;
                _byField = map;
            }
            if (map.TryGetValue(fieldName, out var col)) return col;
            foreach (GridColumn c in InnerList) if (string.Equals(c.FieldName, fieldName, StringComparison.OrdinalIgnoreCase)) return c;
            return null;
        }
        public GridColumn ColumnByName(string name) => this.FirstOrDefault(c => string.Equals(c.Name, name, StringComparison.Ordinal));
        public GridColumn AddField(string fieldName)
        {
            // The new column ends up visible because AddField sets Visible to true. In the
            // XtraGrid, AddField leaves the column hidden and AddVisible is the call that shows
            // it.
            var c = new GridColumn { FieldName = fieldName, Name = UniqueName("col" + MakeName(fieldName)) };
            Add(c);
            c.Visible = true;
            return c;
        }
        public GridColumn AddVisible(string fieldName) => AddField(fieldName);
        public GridColumn AddVisible(string fieldName, string caption) { var c = AddField(fieldName); c.Caption = caption; return c; }
        public int Add(GridColumn column)
        {
            _byField = null;
            column.Collection = this;
            int i = List.Add(column);
            if (column.Visible && column.VisibleIndex < 0) column.VisibleIndexInternal = this.Where(c => c != column && c.Visible).Select(c => c.VisibleIndex).DefaultIfEmpty(-1).Max() + 1;
            View?.RefreshData();
            return i;
        }
        public void AddRange(GridColumn[] columns) { foreach (var c in columns) Add(c); }
        public void Remove(GridColumn column) { List.Remove(column); View?.RefreshData(); }
        public bool Contains(GridColumn column) => List.Contains(column);
        public int IndexOf(GridColumn column) => List.IndexOf(column);
        protected override void OnRemoveComplete(int index, object value) { _byField = null; ((GridColumn)value).Collection = null; }
        protected override void OnClear() { _byField = null; foreach (GridColumn c in InnerList) c.Collection = null; }
        protected override void OnClearComplete() => View?.RefreshData();
        public new IEnumerator<GridColumn> GetEnumerator() { foreach (GridColumn c in InnerList.ToArray()) yield return c; }
        private static string MakeName(string s) => new string((s ?? "").Where(ch => char.IsLetterOrDigit(ch) || ch == '_').ToArray());
        private string UniqueName(string baseName)
        {
            string n = baseName; int i = 1;
            while (this.Any(c => c.Name == n)) n = baseName + (i++);
            return n;
        }
    }

    public class GridColumnReadOnlyCollection : ReadOnlyCollection<GridColumn>
    {
        public GridColumnReadOnlyCollection(IEnumerable<GridColumn> columns) : base(columns.ToList()) { }
    }
}

namespace DevExpress.XtraGrid.Menu
{
    /// <summary>A grid popup menu for a view.</summary>
    public class GridViewMenu : DevExpress.Utils.Menu.DXPopupMenu
    {
        public GridViewMenu(GridView view) { View = view; }
        public GridView View { get; }
        public virtual void Init(GridHitInfo hitInfo) { }
    }
    /// <summary>The column header menu: sort, hide and find commands of one column.</summary>
    public class GridViewColumnMenu : GridViewMenu
    {
        public GridViewColumnMenu(GridView view) : base(view) { }
        internal GridColumn ColumnInternal;
        public GridColumn Column => ColumnInternal;
        internal void AddDefaultItems()
        {
            var col = ColumnInternal;
            var v = View;
            if (col == null || v == null) return;
            Items.Add(new DevExpress.Utils.Menu.DXMenuItem("Sort Ascending", (s, e) => { v.ClearSortingKeep(col); col.SortOrder = DevExpress.Data.ColumnSortOrder.Ascending; }) { Tag = DevExpress.XtraGrid.Localization.GridStringId.MenuColumnSortAscending });
            Items.Add(new DevExpress.Utils.Menu.DXMenuItem("Sort Descending", (s, e) => { v.ClearSortingKeep(col); col.SortOrder = DevExpress.Data.ColumnSortOrder.Descending; }) { Tag = DevExpress.XtraGrid.Localization.GridStringId.MenuColumnSortDescending });
            Items.Add(new DevExpress.Utils.Menu.DXMenuItem("Clear Sorting", (s, e) => v.ClearSorting()) { Tag = DevExpress.XtraGrid.Localization.GridStringId.MenuColumnClearSorting });
            Items.Add(new DevExpress.Utils.Menu.DXMenuItem("Hide This Column", (s, e) => col.Visible = false) { BeginGroup = true, Tag = DevExpress.XtraGrid.Localization.GridStringId.MenuColumnRemoveColumn });
            Items.Add(new DevExpress.Utils.Menu.DXMenuItem("Column Chooser", (s, e) => v.ShowCustomization()) { Tag = DevExpress.XtraGrid.Localization.GridStringId.MenuColumnColumnCustomization });
            Items.Add(new DevExpress.Utils.Menu.DXMenuItem("Best Fit", (s, e) => col.BestFit()) { Tag = DevExpress.XtraGrid.Localization.GridStringId.MenuColumnBestFit });
            Items.Add(new DevExpress.Utils.Menu.DXMenuItem("Filter Editor...", (s, e) => v.ShowFilterEditor(col)) { BeginGroup = true, Tag = DevExpress.XtraGrid.Localization.GridStringId.MenuColumnFilterEditor });
            Items.Add(new DevExpress.Utils.Menu.DXMenuItem("Show Find Panel", (s, e) => v.ShowFindPanel()) { Tag = DevExpress.XtraGrid.Localization.GridStringId.MenuColumnFindFilterShow });
        }
    }
}

namespace DevExpress.XtraGrid.Views.Grid
{
    public static class GridViewSortExtensions
    {
        /// <summary>Clears the sort of every column but <paramref name="keep"/>.</summary>
        internal static void ClearSortingKeep(this GridView view, GridColumn keep)
        {
            foreach (var c in view.Columns) if (c != keep) { c.SortOrderInternal = DevExpress.Data.ColumnSortOrder.None; c.SortIndexInternal = -1; }
        }
    }
}

namespace DevExpress.XtraGrid.Localization
{
    public enum GridStringId
    {
        MenuFooterSum, MenuFooterMin, MenuFooterMax, MenuFooterCount, MenuFooterAverage, MenuFooterNone, MenuColumnSortAscending, MenuColumnSortDescending,
        MenuColumnClearSorting, MenuColumnGroup, MenuColumnUnGroup, MenuColumnColumnCustomization, MenuColumnBestFit, MenuColumnFilter, MenuColumnClearFilter,
        MenuColumnBestFitAllColumns, MenuGroupPanelFullExpand, MenuGroupPanelFullCollapse, MenuGroupPanelClearGrouping, MenuColumnGroupBox,
        MenuColumnRemoveColumn, MenuColumnFilterEditor, MenuColumnFindFilterShow, MenuColumnFindFilterHide, MenuColumnAutoFilterRowShow, MenuColumnAutoFilterRowHide,
    }
}

namespace DevExpress.XtraGrid.Controls
{
    /// <summary>The find panel: a text box whose text filters the view's rows, with Find and Clear buttons in a layout control.</summary>
    public class FindControl : DevExpress.XtraEditors.XtraUserControl
    {
        protected FindPanelLayoutControl layoutControl1;
        private readonly TextBox _findEdit;
        private readonly Timer _delay;
        private bool _settingText;

        public FindControl(ColumnView view, object properties)
        {
            View = view;
            Height = 40;
            layoutControl1 = new FindPanelLayoutControl { Dock = DockStyle.Fill, Name = "layoutControl1" };
            var btClose = new Button { Name = "btClose", Text = "X", Width = 26, Height = 26 };
            _findEdit = new TextBox { Name = "teFind", Width = 260 };
            var btFind = new Button { Name = "btFind", Text = "Find", Width = 70, Height = 26 };
            var btClear = new Button { Name = "btClear", Text = "Clear", Width = 70, Height = 26 };
            layoutControl1.AddItem("itmClose", btClose).Padding = new DevExpress.XtraLayout.Utils.Padding(4);
            layoutControl1.AddItem("itmFind", _findEdit).Padding = new DevExpress.XtraLayout.Utils.Padding(6);
            layoutControl1.AddItem("itmFindBtn", btFind).Padding = new DevExpress.XtraLayout.Utils.Padding(4);
            layoutControl1.AddItem("itmClearBtn", btClear).Padding = new DevExpress.XtraLayout.Utils.Padding(4);
            Controls.Add(layoutControl1);
            _delay = new Timer { Interval = Math.Max(100, (view?.OptionsFind.FindDelay).GetValueOrDefault(700)) };
            _delay.Tick += (s, e) => { _delay.Stop(); ApplyFind(); };
            _findEdit.TextChanged += (s, e) => { if (_settingText) return; if (View?.OptionsFind.FindMode == DevExpress.XtraEditors.FindMode.FindClick) return; _delay.Stop(); _delay.Start(); };
            _findEdit.KeyDown += (s, e) => { if (e.KeyCode == Keys.Enter) { _delay.Stop(); ApplyFind(); e.Handled = true; } else if (e.KeyCode == Keys.Escape) View?.HideFindPanel(); };
            btFind.Click += (s, e) => ApplyFind();
            btClear.Click += (s, e) => { SetText(""); View?.ApplyFindFilter(""); };
            btClose.Click += (s, e) => View?.HideFindPanel();
        }
        public ColumnView View { get; }
        public string FindFilterText => _findEdit.Text;
        internal void SetText(string text) { _settingText = true; try { _findEdit.Text = text ?? ""; } finally { _settingText = false; } }
        internal void FocusFindEdit() { if (_findEdit.IsHandleCreated) _findEdit.Focus(); }
        protected virtual void ApplyFind() => View?.ApplyFindFilter(_findEdit.Text);
        protected override void Dispose(bool disposing) { if (disposing) _delay.Dispose(); base.Dispose(disposing); }
    }

    /// <summary>The find panel's layout: finds its controls by name.</summary>
    public class FindPanelLayoutControl : DevExpress.XtraLayout.LayoutControl
    {
        public Control GetControlByName(string name) => Controls.Find(name ?? "", true).FirstOrDefault();
    }
}
