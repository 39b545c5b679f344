// Stand-in for DevExpress.XtraTreeList: a tree of nodes with column values, shown over a WinForms TreeView with a column header.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraTreeList.Columns;
using DevExpress.XtraTreeList.Nodes;

namespace DevExpress.XtraTreeList
{
    public enum DragNodesMode { None, Single, Multiple, Standard, Advanced }
    public enum DropNodesMode { Default, Standard, Advanced }
    public enum DrawFocusRectStyle { None, CellFocus, RowFocus, RowFullFocus }
    public enum ShowButtonModeEnum { Default, ShowAlways, ShowForFocusedRow, ShowForFocusedCell, ShowOnlyInEditor }
    public enum HitInfoType { None, Cell, Button, StateImage, SelectImage, Column, ColumnPanel, Empty, RowIndicator, Row }

    public class TreeListOptionsBehavior { public bool Editable { get; set; } = true; public bool ReadOnly { get; set; } public bool EnableFiltering { get; set; } public bool AllowExpandOnDblClick { get; set; } = true; public bool PopulateServiceColumns { get; set; } public bool AutoPopulateColumns { get; set; } = true; }
    public class TreeListOptionsCustomization { public bool AllowBandMoving { get; set; } = true; public bool AllowBandResizing { get; set; } = true; public bool AllowColumnMoving { get; set; } = true; public bool AllowColumnResizing { get; set; } = true; public bool AllowFilter { get; set; } = true; public bool AllowQuickHideColumns { get; set; } = true; public bool AllowSort { get; set; } = true; }
    public class TreeListOptionsDragAndDrop { public bool AcceptOuterNodes { get; set; } public bool CanCloneNodesOnDrop { get; set; } public DragNodesMode DragNodesMode { get; set; } public DropNodesMode DropNodesMode { get; set; } public bool ExpandNodeOnDrag { get; set; } = true; }
    public class TreeListOptionsFilter { public bool AllowFilterEditor { get; set; } = true; public bool AllowColumnMRUFilterList { get; set; } = true; }
    public class TreeListOptionsFind { public bool AllowFindPanel { get; set; } public bool ExpandNodesOnIncrementalSearch { get; set; } public bool AlwaysVisible { get; set; } }
    public class TreeListOptionsMenu { public bool EnableColumnMenu { get; set; } = true; public bool EnableFooterMenu { get; set; } = true; public bool EnableNodeMenu { get; set; } = true; public bool ShowAutoFilterRowItem { get; set; } = true; public bool ShowConditionalFormattingItem { get; set; } public bool ShowFooterItem { get; set; } }
    public class TreeListOptionsNavigation { public bool AutoFocusNewNode { get; set; } public bool AutoMoveRowFocus { get; set; } }
    public class TreeListOptionsSelection { public bool EnableAppearanceFocusedCell { get; set; } = true; public bool EnableAppearanceFocusedRow { get; set; } = true; public bool InvertSelection { get; set; } public bool MultiSelect { get; set; } public bool SelectNodesOnRightClick { get; set; } public bool UseIndicatorForSelection { get; set; } public TreeListMultiSelectMode MultiSelectMode { get; set; } }
    public enum TreeListMultiSelectMode { RowSelect, CellSelect }
    public class TreeListOptionsView
    {
        internal event EventHandler Changed;
        private bool _checks, _caption;
        public bool AutoWidth { get; set; } = true;
        public DrawFocusRectStyle FocusRectStyle { get; set; }
        public bool ShowCaption { get => _caption; set { _caption = value; Changed?.Invoke(this, EventArgs.Empty); } }
        public bool ShowCheckBoxes { get => _checks; set { _checks = value; Changed?.Invoke(this, EventArgs.Empty); } }
        public bool ShowHorzLines { get; set; } = true;
        public bool ShowIndicator { get; set; } = true;
        public bool ShowVertLines { get; set; } = true;
        public bool ShowColumns { get; set; } = true;
        public bool ShowRoot { get; set; } = true;
        public bool ShowSummaryFooter { get; set; }
        public bool ShowAutoFilterRow { get; set; }
    }

    public class TreeListHitInfo
    {
        public TreeListNode Node { get; internal set; }
        public TreeListColumn Column { get; internal set; }
        public HitInfoType HitInfoType { get; internal set; }
        public bool InRow => Node != null;
        public bool InRowCell => Node != null && Column != null;
        public bool InColumn => HitInfoType == HitInfoType.Column;
        public Point MousePoint { get; internal set; }
    }

    public delegate void BeforeExpandEventHandler(object sender, BeforeExpandEventArgs e);
    public class NodeEventArgs : EventArgs { public NodeEventArgs(TreeListNode node) { Node = node; } public TreeListNode Node { get; } }
    public delegate void NodeEventHandler(object sender, NodeEventArgs e);
    public class BeforeExpandEventArgs : NodeEventArgs { public BeforeExpandEventArgs(TreeListNode node) : base(node) { } public bool CanExpand { get; set; } = true; }
    public class BeforeCollapseEventArgs : NodeEventArgs { public BeforeCollapseEventArgs(TreeListNode node) : base(node) { } public bool CanCollapse { get; set; } = true; }
    public delegate void BeforeCollapseEventHandler(object sender, BeforeCollapseEventArgs e);
    public class FocusedNodeChangedEventArgs : NodeEventArgs { public FocusedNodeChangedEventArgs(TreeListNode oldNode, TreeListNode node) : base(node) { OldNode = oldNode; } public TreeListNode OldNode { get; } }
    public delegate void FocusedNodeChangedEventHandler(object sender, FocusedNodeChangedEventArgs e);
    public class CustomColumnDisplayTextEventArgs : EventArgs
    {
        public CustomColumnDisplayTextEventArgs(TreeListNode node, TreeListColumn column, object value, string displayText) { Node = node; Column = column; Value = value; DisplayText = displayText; }
        public TreeListNode Node { get; }
        public TreeListColumn Column { get; }
        public object Value { get; }
        public string DisplayText { get; set; }
    }
    public delegate void CustomColumnDisplayTextEventHandler(object sender, CustomColumnDisplayTextEventArgs e);
    public class CheckNodeEventArgs : NodeEventArgs { public CheckNodeEventArgs(TreeListNode node, CheckState prev, CheckState state) : base(node) { PrevState = prev; State = state; } public CheckState PrevState { get; } public CheckState State { get; set; } public bool CanCheck { get; set; } = true; }
    public delegate void CheckNodeEventHandler(object sender, CheckNodeEventArgs e);

    public class TreeListMultiSelection : IEnumerable<TreeListNode>
    {
        private readonly List<TreeListNode> _list = new List<TreeListNode>();
        private readonly TreeList _tl;
        internal TreeListMultiSelection(TreeList tl) { _tl = tl; }
        public int Count => _list.Count;
        public TreeListNode this[int index] => _list[index];
        public void Add(TreeListNode node) { if (node != null && !_list.Contains(node)) { if (!_tl.OptionsSelection.MultiSelect) _list.Clear(); _list.Add(node); _tl.RaiseSelectionChanged(); } }
        public void Remove(TreeListNode node) { if (_list.Remove(node)) _tl.RaiseSelectionChanged(); }
        public void Clear() { if (_list.Count == 0) return; _list.Clear(); _tl.RaiseSelectionChanged(); }
        public void Set(TreeListNode node) { _list.Clear(); if (node != null) _list.Add(node); _tl.RaiseSelectionChanged(); }
        public bool Contains(TreeListNode node) => _list.Contains(node);
        internal void RemoveSilently(TreeListNode node) => _list.Remove(node);
        public IEnumerator<TreeListNode> GetEnumerator() => _list.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>
    /// A tree whose nodes carry one value per column. Shown as a TreeView below a header of the visible columns;
    /// each row's text is the display text of its cells (after CustomColumnDisplayText).
    /// </summary>
    public class TreeList : Control, ISupportInitialize, XtraEditors.ISearchControlClient
    {
        private readonly TreeView _tv = new TreeView { Dock = DockStyle.Fill, HideSelection = false, FullRowSelect = true, DrawMode = TreeViewDrawMode.OwnerDrawText, BorderStyle = BorderStyle.None };
        private readonly Panel _header = new Panel { Dock = DockStyle.Top, Height = 20 };
        private TreeListNode _focused;
        private int _update, _nextId;
        private bool _syncing;
        private string _findText = "";
        private object _dataSource;
        public TreeList()
        {
            Nodes = new TreeListNodes(this, null);
            Columns = new TreeListColumnCollection(this);
            Selection = new TreeListMultiSelection(this);
            Controls.Add(_tv); Controls.Add(_header);
            _header.Paint += PaintHeader;
            _tv.DrawNode += DrawNode;
            _tv.BeforeExpand += OnTvBeforeExpand;
            _tv.AfterExpand += (s, e) => { if (e.Node.Tag is TreeListNode n) { n.SetExpandedSilently(true); AfterExpand?.Invoke(this, new NodeEventArgs(n)); } };
            _tv.AfterCollapse += (s, e) => { if (e.Node.Tag is TreeListNode n) { n.SetExpandedSilently(false); AfterCollapse?.Invoke(this, new NodeEventArgs(n)); } };
            _tv.AfterSelect += (s, e) => { if (!_syncing && e.Node?.Tag is TreeListNode n) FocusedNode = n; };
            _tv.AfterCheck += (s, e) => { if (!_syncing && e.Node?.Tag is TreeListNode n) n.SetCheckFromView(e.Node.Checked); };
            _tv.NodeMouseClick += (s, e) => { if (e.Button == MouseButtons.Right && OptionsSelection.SelectNodesOnRightClick && e.Node?.Tag is TreeListNode n) FocusedNode = n; };
            _tv.MouseClick += (s, e) => OnMouseClick(Translate(e));
            _tv.MouseDoubleClick += (s, e) => OnMouseDoubleClick(Translate(e));
            _tv.MouseDown += (s, e) => OnMouseDown(Translate(e));
            _tv.MouseUp += (s, e) => OnMouseUp(Translate(e));
            _tv.Click += (s, e) => OnClick(e);
            _tv.DoubleClick += (s, e) => OnDoubleClick(e);
            _tv.KeyDown += (s, e) => OnKeyDown(e);
            _tv.KeyUp += (s, e) => OnKeyUp(e);
            _tv.KeyPress += (s, e) => OnKeyPress(e);
            _tv.ItemDrag += (s, e) => OnItemDrag(e);
            OptionsView.Changed += (s, e) => { _tv.CheckBoxes = OptionsView.ShowCheckBoxes; };
        }
        private MouseEventArgs Translate(MouseEventArgs e) { var p = PointToClient(_tv.PointToScreen(e.Location)); return new MouseEventArgs(e.Button, e.Clicks, p.X, p.Y, e.Delta); }
        protected virtual void OnItemDrag(ItemDragEventArgs e) { }

        public TreeListNodes Nodes { get; }
        public TreeListColumnCollection Columns { get; }
        public TreeListMultiSelection Selection { get; }
        public XtraEditors.Repository.RepositoryItemCollection RepositoryItems { get; } = new XtraEditors.Repository.RepositoryItemCollection();
        public TreeListOptionsBehavior OptionsBehavior { get; } = new TreeListOptionsBehavior();
        public TreeListOptionsCustomization OptionsCustomization { get; } = new TreeListOptionsCustomization();
        public TreeListOptionsDragAndDrop OptionsDragAndDrop { get; } = new TreeListOptionsDragAndDrop();
        public TreeListOptionsFilter OptionsFilter { get; } = new TreeListOptionsFilter();
        public TreeListOptionsFind OptionsFind { get; } = new TreeListOptionsFind();
        public TreeListOptionsMenu OptionsMenu { get; } = new TreeListOptionsMenu();
        public TreeListOptionsNavigation OptionsNavigation { get; } = new TreeListOptionsNavigation();
        public TreeListOptionsSelection OptionsSelection { get; } = new TreeListOptionsSelection();
        public TreeListOptionsView OptionsView { get; } = new TreeListOptionsView();
        public TreeListAppearanceCollection Appearance { get; } = new TreeListAppearanceCollection();
        public object ColumnsImageList { get; set; }
        public object SelectImageList { get => _selImages; set { _selImages = value; _tv.ImageList = ToImageList(value); } }
        private object _selImages;
        public object StateImageList { get; set; }
        public int FixedLineWidth { get; set; }
        public ShowButtonModeEnum ShowButtonMode { get; set; }
        public string KeyFieldName { get; set; } = "ID";
        public string ParentFieldName { get; set; } = "ParentID";
        public string Caption { get; set; }
        public int AllNodesCount { get { int c = 0; NodesIterator(n => c++); return c; } }
        public TreeListColumn FocusedColumn { get; set; }
        public event BeforeExpandEventHandler BeforeExpand;
        public event NodeEventHandler AfterExpand;
        public event BeforeCollapseEventHandler BeforeCollapse;
        public event NodeEventHandler AfterCollapse;
        public event FocusedNodeChangedEventHandler FocusedNodeChanged;
        public event NodeEventHandler AfterCheckNode;
        public event CheckNodeEventHandler BeforeCheckNode;
        public event CustomColumnDisplayTextEventHandler CustomColumnDisplayText;
        public event EventHandler SelectionChanged;
        public event EventHandler DataSourceChanged;
        public event NodeEventHandler NodeChanged;

        private static ImageList ToImageList(object images)
        {
            if (images is ImageList il) return il;
            if (images is ImageCollection ic) return ic.ImageList;
            if (images is SvgImageCollection svg)
            {
                var list = new ImageList { ColorDepth = ColorDepth.Depth32Bit, ImageSize = new Size(16, 16) };
                for (int i = 0; i < svg.Count; i++) list.Images.Add(svg.GetImage(i));
                return list;
            }
            return null;
        }

        // ---------- data ----------
        internal int NextId() => _nextId++;
        public TreeListNode AppendNode(object nodeData, TreeListNode parentNode) => AppendNode(nodeData, parentNode, null);
        public TreeListNode AppendNode(object nodeData, TreeListNode parentNode, object tag)
        {
            var node = new TreeListNode(this, parentNode);
            node.Tag = tag;
            if (nodeData is object[] arr) { for (int i = 0; i < arr.Length && i < Columns.Count; i++) node.SetValueSilently(Columns[i], arr[i]); }
            else if (nodeData is System.Data.DataRow dr) { foreach (var c in Columns) if (dr.Table.Columns.Contains(c.FieldName)) node.SetValueSilently(c, dr[c.FieldName]); }
            else if (nodeData != null && Columns.Count > 0) node.SetValueSilently(Columns.VisibleOrdered().FirstOrDefault() ?? Columns[0], nodeData);
            (parentNode?.Nodes ?? Nodes).AddInternal(node);
            // A tree with nodes always has a focused node: the first one added, unless new nodes take the focus.
            if (OptionsNavigation.AutoFocusNewNode || _focused == null) FocusedNode = node;
            return node;
        }
        public TreeListNode AppendNode(object nodeData, int parentNodeId) => AppendNode(nodeData, FindNodeByID(parentNodeId));
        public void DeleteNode(TreeListNode node)
        {
            if (node == null) return;
            (node.ParentNode?.Nodes ?? Nodes).Remove(node);
        }
        public void ClearNodes() { Nodes.Clear(); _focused = null; Selection.Clear(); }
        public void ClearFocusedColumn() => FocusedColumn = null;
        public void ClearDocument() { }
        public void ClearColumnErrors() { }
        public void ClearSorting() { foreach (var c in Columns) c.SortOrder = SortOrder.None; }
        public object DataSource { get => _dataSource; set { _dataSource = value; LoadDataSource(); DataSourceChanged?.Invoke(this, EventArgs.Empty); } }
        public string DataMember { get; set; }
        /// <summary>Builds nodes from a DataTable/DataView/list using KeyFieldName and ParentFieldName when present (flat otherwise).</summary>
        private void LoadDataSource()
        {
            Nodes.Clear();
            if (_dataSource == null) return;
            System.Data.DataTable table = _dataSource as System.Data.DataTable ?? (_dataSource as System.Data.DataView)?.Table ?? (_dataSource as System.Data.DataSet)?.Tables.Cast<System.Data.DataTable>().FirstOrDefault(t => string.IsNullOrEmpty(DataMember) || t.TableName == DataMember);
            if (table == null) return;
            if (Columns.Count == 0 && OptionsBehavior.AutoPopulateColumns)
                foreach (System.Data.DataColumn dc in table.Columns) Columns.Add(new TreeListColumn { FieldName = dc.ColumnName, Caption = dc.ColumnName, Visible = dc.ColumnName != KeyFieldName && dc.ColumnName != ParentFieldName });
            bool hier = table.Columns.Contains(KeyFieldName) && table.Columns.Contains(ParentFieldName);
            var byKey = new Dictionary<object, TreeListNode>();
            var pending = new List<KeyValuePair<System.Data.DataRow, TreeListNode>>();
            BeginUpdate();
            try
            {
                foreach (System.Data.DataRow r in table.Rows)
                {
                    var n = AppendNode(r, (TreeListNode)null);
                    if (hier) { byKey[r[KeyFieldName]] = n; pending.Add(new KeyValuePair<System.Data.DataRow, TreeListNode>(r, n)); }
                }
                foreach (var kv in pending)
                    if (byKey.TryGetValue(kv.Key[ParentFieldName], out var parent) && parent != kv.Value) { Nodes.RemoveInternal(kv.Value); kv.Value.ParentNode = parent; parent.Nodes.AddInternal(kv.Value); }
            }
            finally { EndUpdate(); }
        }
        public void RefreshDataSource() => LoadDataSource();
        public void PopulateColumns() => LoadDataSource();

        public TreeListNode FocusedNode
        {
            get => _focused;
            set
            {
                if (_focused == value) return;
                var old = _focused;
                _focused = value;
                if (value != null) Selection.Set(value);
                if (value?.View != null && _tv.SelectedNode != value.View) { _syncing = true; try { _tv.SelectedNode = value.View; } finally { _syncing = false; } }
                FocusedNodeChanged?.Invoke(this, new FocusedNodeChangedEventArgs(old, value));
            }
        }
        public void SetFocusedNode(TreeListNode node) => FocusedNode = node;
        public TreeListNode FindNode(Predicate<TreeListNode> match) { TreeListNode found = null; NodesIterator(n => { if (found == null && match(n)) found = n; }); return found; }
        public TreeListNode FindNodeByID(int id) => FindNode(n => n.Id == id);
        public TreeListNode FindNodeByFieldValue(string fieldName, object value) => FindNode(n => Equals(n.GetValue(fieldName), value));
        public TreeListNode FindNodeByKeyID(object key) => FindNodeByFieldValue(KeyFieldName, key);
        public void NodesIterator(Action<TreeListNode> action) { void Walk(TreeListNodes ns) { foreach (var n in ns.ToList()) { action(n); Walk(n.Nodes); } } Walk(Nodes); }
        public List<TreeListNode> GetNodeList() { var l = new List<TreeListNode>(); NodesIterator(l.Add); return l; }
        public void ExpandAll() => NodesIterator(n => { if (n.HasChildren) n.Expanded = true; });
        public void CollapseAll() => NodesIterator(n => n.Expanded = false);
        public void SelectAll() { foreach (var n in GetNodeList()) Selection.Add(n); }
        public void BeginUpdate() { _update++; _tv.BeginUpdate(); }
        public void EndUpdate() { _tv.EndUpdate(); if (--_update <= 0) { _update = 0; RebuildView(); } }
        public void BeginUnboundLoad() => BeginUpdate();
        public void EndUnboundLoad() => EndUpdate();
        public void BeginInit() { }
        public void EndInit() { }
        public void ForceInitialize() => RebuildView();
        public void RefreshNode(TreeListNode node) => node?.UpdateView();
        public void LayoutChanged() { _header.Invalidate(); _tv.Invalidate(); }
        public void BestFitColumns() => LayoutChanged();
        public void ApplyFindFilter(string text) { _findText = text ?? ""; RebuildView(); if (OptionsFind.ExpandNodesOnIncrementalSearch && _findText.Length > 0) _tv.ExpandAll(); }
        public string FindFilterText => _findText;

        public TreeListHitInfo CalcHitInfo(Point pt)
        {
            var tvPt = _tv.PointToClient(PointToScreen(pt));
            var hi = new TreeListHitInfo { MousePoint = pt };
            if (_header.Bounds.Contains(pt)) { hi.HitInfoType = HitInfoType.Column; hi.Column = ColumnAtX(pt.X); return hi; }
            var tn = _tv.GetNodeAt(tvPt);
            if (tn?.Tag is TreeListNode n && tvPt.Y >= tn.Bounds.Top && tvPt.Y < tn.Bounds.Bottom)
            {
                hi.Node = n;
                var h = _tv.HitTest(tvPt);
                hi.HitInfoType = h.Location == TreeViewHitTestLocations.PlusMinus ? HitInfoType.Button : h.Location == TreeViewHitTestLocations.StateImage ? HitInfoType.StateImage : h.Location == TreeViewHitTestLocations.Image ? HitInfoType.SelectImage : HitInfoType.Cell;
                hi.Column = ColumnAtX(pt.X);
            }
            else hi.HitInfoType = HitInfoType.Empty;
            return hi;
        }
        private TreeListColumn ColumnAtX(int x)
        {
            int left = 0;
            foreach (var c in Columns.VisibleOrdered()) { int w = ColumnWidth(c); if (x >= left && x < left + w) return c; left += w; }
            return null;
        }
        private int ColumnWidth(TreeListColumn c) => Math.Max(c.MinWidth, c.Width > 0 ? c.Width : 75);

        internal void RaiseSelectionChanged() => SelectionChanged?.Invoke(this, EventArgs.Empty);
        internal void RaiseAfterCheck(TreeListNode n) => AfterCheckNode?.Invoke(this, new NodeEventArgs(n));
        internal bool RaiseBeforeCheck(TreeListNode n, CheckState prev, CheckState state) { var e = new CheckNodeEventArgs(n, prev, state); BeforeCheckNode?.Invoke(this, e); return e.CanCheck; }
        internal void RaiseNodeChanged(TreeListNode n) => NodeChanged?.Invoke(this, new NodeEventArgs(n));
        internal bool RaiseBeforeExpand(TreeListNode n) { var e = new BeforeExpandEventArgs(n); BeforeExpand?.Invoke(this, e); return e.CanExpand; }
        internal void OnNodeRemoved(TreeListNode n, TreeListNode next)
        {
            bool focusedGone = _focused != null && (_focused == n || _focused.IsDescendantOf(n));
            Selection.RemoveSilently(n);
            if (focusedGone) FocusedNode = next;
        }

        /// <summary>The text a cell shows: the value formatted by the column, then passed through CustomColumnDisplayText.</summary>
        public string GetDisplayText(TreeListNode node, TreeListColumn column)
        {
            if (node == null || column == null) return "";
            object v = node.GetValue(column);
            string text = column.ColumnEdit != null ? column.ColumnEdit.GetDisplayText(column.Format, v) : column.Format.GetDisplayText(v);
            var e = new CustomColumnDisplayTextEventArgs(node, column, v, text);
            CustomColumnDisplayText?.Invoke(this, e);
            return e.DisplayText ?? "";
        }

        // ---------- view ----------
        internal bool Updating => _update > 0;
        internal void RebuildView()
        {
            if (_update > 0) return;
            _syncing = true;
            try
            {
                _tv.BeginUpdate();
                _tv.Nodes.Clear();
                AddViews(_tv.Nodes, Nodes);
                if (_focused?.View != null) _tv.SelectedNode = _focused.View;
                _tv.EndUpdate();
            }
            finally { _syncing = false; }
            _header.Invalidate();
        }
        /// <summary>The nodes in shown order: by the sorted column's value when a column has a sort order.</summary>
        private IEnumerable<TreeListNode> Ordered(TreeListNodes nodes)
        {
            var sc = Columns.Where(c => c.SortOrder != SortOrder.None).OrderBy(c => c.SortIndex < 0 ? int.MaxValue : c.SortIndex).FirstOrDefault();
            if (sc == null) return nodes;
            var cmp = Comparer<object>.Create(CompareValues);
            return sc.SortOrder == SortOrder.Descending ? nodes.OrderByDescending(n => n.GetValue(sc), cmp) : nodes.OrderBy(n => n.GetValue(sc), cmp);
        }
        private static int CompareValues(object a, object b)
        {
            if (a == null || a == DBNull.Value) return b == null || b == DBNull.Value ? 0 : -1;
            if (b == null || b == DBNull.Value) return 1;
            if (a.GetType() == b.GetType() && a is IComparable ca) return ca.CompareTo(b);
            return string.Compare(Convert.ToString(a, CultureInfo.CurrentCulture), Convert.ToString(b, CultureInfo.CurrentCulture), StringComparison.CurrentCulture);
        }
        internal bool IsSorted => Columns.Any(c => c.SortOrder != SortOrder.None);
        private void AddViews(TreeNodeCollection target, TreeListNodes nodes)
        {
            foreach (var n in Ordered(nodes))
            {
                n.View = null;
                if (_findText.Length > 0 && !n.MatchesFind(_findText)) continue;
                var tn = n.CreateView();
                target.Add(tn);
                if (n.Nodes.Count > 0) AddViews(tn.Nodes, n.Nodes);
                else if (n.HasChildren) tn.Nodes.Add(new TreeNode("") { Tag = null });
                if (n.Expanded) tn.Expand();
            }
        }
        internal void AddView(TreeListNode n)
        {
            if (_update > 0 || _findText.Length > 0 || IsSorted) { if (_update == 0) RebuildView(); return; }
            TreeNodeCollection target = n.ParentNode == null ? _tv.Nodes : n.ParentNode.View?.Nodes;
            if (target == null) return;
            _syncing = true;
            try
            {
                if (n.ParentNode?.View != null) foreach (TreeNode d in n.ParentNode.View.Nodes.Cast<TreeNode>().Where(t => t.Tag == null).ToList()) d.Remove();
                var tn = n.CreateView();
                target.Add(tn);
                if (n.HasChildren && n.Nodes.Count == 0) tn.Nodes.Add(new TreeNode(""));
            }
            finally { _syncing = false; }
        }
        private void OnTvBeforeExpand(object sender, TreeViewCancelEventArgs e)
        {
            if (_syncing || !(e.Node.Tag is TreeListNode n)) return;
            if (!RaiseBeforeExpand(n)) { e.Cancel = true; return; }
            if (n.Nodes.Count == 0 && !n.HasChildren) e.Cancel = true;
        }
        internal void SetViewExpanded(TreeListNode n, bool expanded)
        {
            if (n.View == null) return;
            bool was = _syncing;
            _syncing = true;
            try
            {
                if (expanded && n.Nodes.Count > 0) foreach (TreeNode d in n.View.Nodes.Cast<TreeNode>().Where(t => t.Tag == null).ToList()) d.Remove();
                if (expanded) n.View.Expand(); else n.View.Collapse();
            }
            finally { _syncing = was; }
        }
        internal string RowText(TreeListNode n)
        {
            var first = Columns.VisibleOrdered().FirstOrDefault();
            return first == null ? Convert.ToString(n.GetValue(0)) : GetDisplayText(n, first);
        }
        private void DrawNode(object sender, DrawTreeNodeEventArgs e)
        {
            if (!(e.Node.Tag is TreeListNode n) || e.Bounds.Width <= 0) { e.DrawDefault = true; return; }
            bool sel = (e.State & TreeNodeStates.Selected) != 0;
            var back = sel ? SystemColors.Highlight : _tv.BackColor;
            var fore = sel ? SystemColors.HighlightText : _tv.ForeColor;
            var cols = Columns.VisibleOrdered().ToList();
            int firstWidth = cols.Count > 0 ? ColumnWidth(cols[0]) : _tv.Width;
            var textRect = new Rectangle(e.Bounds.X, e.Bounds.Y, Math.Max(0, firstWidth - e.Bounds.X), e.Bounds.Height);
            using (var b = new SolidBrush(back)) e.Graphics.FillRectangle(b, new Rectangle(e.Bounds.X, e.Bounds.Y, _tv.ClientSize.Width - e.Bounds.X, e.Bounds.Height));
            TextRenderer.DrawText(e.Graphics, e.Node.Text, _tv.Font, textRect, fore, TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix);
            int x = firstWidth;
            for (int i = 1; i < cols.Count; i++)
            {
                int w = ColumnWidth(cols[i]);
                TextRenderer.DrawText(e.Graphics, GetDisplayText(n, cols[i]), _tv.Font, new Rectangle(x + 2, e.Bounds.Y, w - 4, e.Bounds.Height), fore, TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix);
                x += w;
            }
        }
        private void PaintHeader(object sender, PaintEventArgs e)
        {
            e.Graphics.Clear(SystemColors.Control);
            int x = 0;
            foreach (var c in Columns.VisibleOrdered())
            {
                int w = ColumnWidth(c);
                ControlPaint.DrawBorder3D(e.Graphics, new Rectangle(x, 0, w, _header.Height), Border3DStyle.Etched, Border3DSide.Right | Border3DSide.Bottom);
                TextRenderer.DrawText(e.Graphics, c.GetCaption(), Font, new Rectangle(x + 3, 0, w - 6, _header.Height), SystemColors.ControlText, TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis);
                x += w;
            }
        }
        internal void ColumnsChanged() { _header.Visible = OptionsView.ShowColumns && Columns.VisibleOrdered().Count() > 1; _header.Invalidate(); _tv.Invalidate(); }
        internal void InvalidateView() => _tv.Invalidate();
        protected override Size DefaultSize => new Size(200, 200);
    }

    public class TreeListAppearanceCollection
    {
        public AppearanceObject Row { get; } = new AppearanceObject();
        public AppearanceObject FocusedRow { get; } = new AppearanceObject();
        public AppearanceObject SelectedRow { get; } = new AppearanceObject();
        public AppearanceObject HeaderPanel { get; } = new AppearanceObject();
        public AppearanceObject Empty { get; } = new AppearanceObject();
    }
}

namespace DevExpress.XtraTreeList.Nodes
{
    public class TreeListNodes : IEnumerable<TreeListNode>
    {
        private readonly List<TreeListNode> _list = new List<TreeListNode>();
        private readonly TreeList _tl;
        private readonly TreeListNode _owner;
        internal TreeListNodes(TreeList tl, TreeListNode owner) { _tl = tl; _owner = owner; }
        public int Count => _list.Count;
        public TreeListNode this[int index] => _list[index];
        public TreeListNode FirstNode => _list.FirstOrDefault();
        public TreeListNode LastNode => _list.LastOrDefault();
        public TreeList TreeList => _tl;
        public TreeListNode ParentNode => _owner;
        public TreeListNode Add(object nodeData) => _tl.AppendNode(nodeData, _owner);
        public TreeListNode Add(object[] nodeData) => _tl.AppendNode(nodeData, _owner);
        internal void AddInternal(TreeListNode n) { _list.Add(n); _tl.AddView(n); }
        internal void RemoveInternal(TreeListNode n) { _list.Remove(n); }
        public void Remove(TreeListNode node)
        {
            int i = _list.IndexOf(node);
            if (i < 0) return;
            _list.RemoveAt(i);
            _tl.OnNodeRemoved(node, i < _list.Count ? _list[i] : i > 0 ? _list[i - 1] : _owner);
            node.View?.Remove();
            node.View = null;
            _owner?.RefreshExpander();
        }
        public void RemoveAt(int index) => Remove(_list[index]);
        public void Clear()
        {
            foreach (var n in _list.ToList()) { _tl.OnNodeRemoved(n, _owner); n.View?.Remove(); n.View = null; }
            _list.Clear();
            if (_owner == null) _tl.RebuildView();
        }
        public int IndexOf(TreeListNode n) => _list.IndexOf(n);
        public bool Contains(TreeListNode n) => _list.Contains(n);
        public IEnumerator<TreeListNode> GetEnumerator() => _list.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>One row of a TreeList: its column values, child nodes, tag, images and state.</summary>
    public class TreeListNode
    {
        private readonly Dictionary<TreeListColumn, object> _values = new Dictionary<TreeListColumn, object>();
        private readonly Dictionary<string, object> _extra = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        private bool _expanded, _hasChildren, _selected;
        private CheckState _check;
        private int _imageIndex = -1, _selectImageIndex = -1;
        internal TreeNode View;
        internal TreeListNode(TreeList tl, TreeListNode parent) { TreeList = tl; ParentNode = parent; Nodes = new TreeListNodes(tl, this); Id = tl.NextId(); }
        public TreeList TreeList { get; }
        public TreeListNode ParentNode { get; internal set; }
        public TreeListNodes Nodes { get; }
        public TreeListNodes RootNodes => TreeList.Nodes;
        public int Id { get; }
        public object Tag { get; set; }
        public int Level => ParentNode == null ? 0 : ParentNode.Level + 1;
        public bool HasChildren { get => _hasChildren || Nodes.Count > 0; set { _hasChildren = value; if (View != null && value && View.Nodes.Count == 0) View.Nodes.Add(new TreeNode("")); if (View != null && !value) foreach (TreeNode d in View.Nodes.Cast<TreeNode>().Where(t => t.Tag == null).ToList()) d.Remove(); } }
        public bool Expanded
        {
            get => _expanded;
            set
            {
                if (value == _expanded) return;
                if (value && !TreeList.RaiseBeforeExpand(this)) return;
                _expanded = value;
                TreeList.SetViewExpanded(this, value);
            }
        }
        internal void SetExpandedSilently(bool v) => _expanded = v;
        internal void RefreshExpander() { if (View != null && _hasChildren && View.Nodes.Count == 0) View.Nodes.Add(new TreeNode("")); }
        public void Expand() => Expanded = true;
        public void Collapse() => Expanded = false;
        public void ExpandAll() { Expanded = true; foreach (var n in Nodes) n.ExpandAll(); }
        public bool Visible { get; set; } = true;
        public bool Focused => TreeList.FocusedNode == this;
        public int ImageIndex { get => _imageIndex; set { _imageIndex = value; if (View != null) View.ImageIndex = value; } }
        public int SelectImageIndex { get => _selectImageIndex; set { _selectImageIndex = value; if (View != null) View.SelectedImageIndex = value >= 0 ? value : _imageIndex; } }
        public int StateImageIndex { get; set; } = -1;
        public bool Selected
        {
            get => _selected || TreeList.Selection.Contains(this);
            set { _selected = value; if (value) TreeList.Selection.Add(this); else TreeList.Selection.Remove(this); }
        }
        public CheckState CheckState
        {
            get => _check;
            set
            {
                if (_check == value) return;
                if (!TreeList.RaiseBeforeCheck(this, _check, value)) return;
                _check = value;
                if (View != null && View.Checked != (value == CheckState.Checked)) View.Checked = value == CheckState.Checked;
                TreeList.RaiseAfterCheck(this);
            }
        }
        public bool Checked { get => _check == CheckState.Checked; set => CheckState = value ? CheckState.Checked : CheckState.Unchecked; }
        internal void SetCheckFromView(bool isChecked) => CheckState = isChecked ? CheckState.Checked : CheckState.Unchecked;
        public TreeListNode FirstNode => Nodes.FirstNode;
        public TreeListNode LastNode => Nodes.LastNode;
        public TreeListNode NextNode { get { var s = ParentNode?.Nodes ?? TreeList.Nodes; int i = s.IndexOf(this); return i >= 0 && i + 1 < s.Count ? s[i + 1] : null; } }
        public TreeListNode PrevNode { get { var s = ParentNode?.Nodes ?? TreeList.Nodes; int i = s.IndexOf(this); return i > 0 ? s[i - 1] : null; } }
        public TreeListNode RootNode => ParentNode == null ? this : ParentNode.RootNode;
        internal bool IsDescendantOf(TreeListNode n) { for (var p = ParentNode; p != null; p = p.ParentNode) if (p == n) return true; return false; }

        private TreeListColumn Resolve(object columnID)
        {
            switch (columnID)
            {
                case TreeListColumn c: return c;
                case int i: return i >= 0 && i < TreeList.Columns.Count ? TreeList.Columns[i] : null;
                case string s: return TreeList.Columns.ColumnByFieldName(s) ?? TreeList.Columns.ColumnByName(s);
                default: return null;
            }
        }
        public object GetValue(object columnID)
        {
            var c = Resolve(columnID);
            if (c != null) return _values.TryGetValue(c, out var v) ? v : null;
            return columnID is string s && _extra.TryGetValue(s, out var x) ? x : null;
        }
        public void SetValue(object columnID, object value)
        {
            SetValueSilently(columnID, value);
            UpdateView();
            TreeList.RaiseNodeChanged(this);
        }
        internal void SetValueSilently(object columnID, object value)
        {
            var c = Resolve(columnID);
            if (c != null) _values[c] = value;
            else if (columnID is string s) _extra[s] = value;
        }
        public object this[object columnID] { get => GetValue(columnID); set => SetValue(columnID, value); }
        public string GetDisplayText(object columnID) => TreeList.GetDisplayText(this, Resolve(columnID));
        public bool IsVisible => View != null;
        public void Remove() => (ParentNode?.Nodes ?? TreeList.Nodes).Remove(this);

        internal TreeNode CreateView()
        {
            View = new TreeNode(TreeList.RowText(this)) { Tag = this, ImageIndex = _imageIndex, SelectedImageIndex = _selectImageIndex >= 0 ? _selectImageIndex : _imageIndex, Checked = _check == CheckState.Checked };
            return View;
        }
        internal void UpdateView() { if (View != null) { View.Text = TreeList.RowText(this); TreeList.InvalidateView(); } }
        internal bool MatchesFind(string text)
        {
            foreach (var c in TreeList.Columns.VisibleOrdered())
                if (TreeList.GetDisplayText(this, c).IndexOf(text, StringComparison.CurrentCultureIgnoreCase) >= 0) return true;
            return Nodes.Any(n => n.MatchesFind(text));
        }
        public override string ToString() => TreeList.RowText(this);
    }
}

namespace DevExpress.XtraTreeList.Columns
{
    public class TreeListOptionsColumn { public bool AllowEdit { get; set; } = true; public bool AllowFocus { get; set; } = true; public bool AllowMove { get; set; } = true; public bool AllowMoveToCustomizationForm { get; set; } = true; public bool AllowSort { get; set; } = true; public bool AllowSize { get; set; } = true; public bool ReadOnly { get; set; } public bool ShowInCustomizationForm { get; set; } = true; public bool FixedWidth { get; set; } }
    public class TreeListOptionsColumnFilter { public bool AllowAutoFilter { get; set; } = true; public bool AllowFilter { get; set; } = true; }

    /// <summary>A column of a TreeList: field name, caption, format, width and visibility.</summary>
    public class TreeListColumn : Component
    {
        private bool _visible;
        private int _visibleIndex = -1, _width = 75;
        private string _caption;
        internal TreeList TreeListInternal;
        public TreeList TreeList => TreeListInternal;
        public string Name { get; set; }
        public string FieldName { get; set; } = "";
        public string Caption { get => _caption; set { _caption = value; TreeListInternal?.ColumnsChanged(); } }
        public bool Visible { get => _visible; set { _visible = value; if (value && _visibleIndex < 0) _visibleIndex = TreeListInternal?.Columns.VisibleOrdered().Count() ?? 0; if (!value) _visibleIndex = -1; TreeListInternal?.ColumnsChanged(); } }
        public int VisibleIndex { get => _visibleIndex; set { _visibleIndex = value; _visible = value >= 0; TreeListInternal?.ColumnsChanged(); } }
        public int Width { get => _width; set { _width = value; TreeListInternal?.ColumnsChanged(); } }
        public int MinWidth { get; set; } = 20;
        public int AbsoluteIndex => TreeListInternal?.Columns.IndexOf(this) ?? -1;
        public FormatInfo Format { get; } = new FormatInfo();
        public XtraEditors.Repository.RepositoryItem ColumnEdit { get; set; }
        public AppearanceObject AppearanceCell { get; } = new AppearanceObject();
        public AppearanceObject AppearanceHeader { get; } = new AppearanceObject();
        public TreeListOptionsColumn OptionsColumn { get; } = new TreeListOptionsColumn();
        public TreeListOptionsColumnFilter OptionsFilter { get; } = new TreeListOptionsColumnFilter();
        public object SortMode { get; set; }
        public SortOrder SortOrder { get => _sort; set { _sort = value; TreeListInternal?.RebuildView(); } }
        private SortOrder _sort;
        public int SortIndex { get; set; } = -1;
        public Type UnboundType { get; set; }
        public object Tag { get; set; }
        public string GetCaption() => string.IsNullOrEmpty(_caption) ? FieldName : _caption;
        public void BestFit() { }
    }

    public class TreeListColumnCollection : IEnumerable<TreeListColumn>
    {
        private readonly List<TreeListColumn> _list = new List<TreeListColumn>();
        private readonly TreeList _tl;
        internal TreeListColumnCollection(TreeList tl) { _tl = tl; }
        public int Count => _list.Count;
        public TreeListColumn this[int index] => _list[index];
        public TreeListColumn this[string fieldName] => ColumnByFieldName(fieldName);
        public TreeListColumn Add() { var c = new TreeListColumn(); Add(c); return c; }
        public void Add(TreeListColumn column) { column.TreeListInternal = _tl; _list.Add(column); _tl.ColumnsChanged(); }
        public TreeListColumn AddField(string fieldName) { var c = new TreeListColumn { FieldName = fieldName, Caption = fieldName }; Add(c); return c; }
        public TreeListColumn AddVisible(string fieldName) { var c = AddField(fieldName); c.Visible = true; return c; }
        public void AddRange(TreeListColumn[] columns) { foreach (var c in columns) Add(c); }
        public void Remove(TreeListColumn column) { _list.Remove(column); _tl.ColumnsChanged(); }
        public void Clear() { _list.Clear(); _tl.ColumnsChanged(); }
        public int IndexOf(TreeListColumn c) => _list.IndexOf(c);
        public TreeListColumn ColumnByFieldName(string fieldName) => _list.FirstOrDefault(c => string.Equals(c.FieldName, fieldName, StringComparison.OrdinalIgnoreCase));
        public TreeListColumn ColumnByName(string name) => _list.FirstOrDefault(c => c.Name == name);
        internal IEnumerable<TreeListColumn> VisibleOrdered() => _list.Where(c => c.Visible).OrderBy(c => c.VisibleIndex < 0 ? int.MaxValue : c.VisibleIndex);
        public IEnumerator<TreeListColumn> GetEnumerator() => _list.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
