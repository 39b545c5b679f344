// Stand-in for DevExpress.XtraBars.Ribbon: the ribbon is a control docked at the top with a tab strip of its pages and a ToolStrip of the selected page's groups.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using DevExpress.Utils;

namespace DevExpress.XtraBars.Ribbon
{
    [Flags] public enum RibbonItemStyles { Default = 0, Large = 1, SmallWithText = 2, SmallWithoutText = 4, All = 7 }
    public enum RibbonControlStyle { Default, Office2007, Office2010, Office2013, MacOffice, TabletOffice, OfficeUniversal, Office2019 }
    public enum RibbonMdiMergeStyle { Default, Always, OnlyWhenMaximized, Never }
    public enum ShowPageHeadersMode { Default, Show, ShowOnMultiplePages, Hide }
    public enum RibbonPageGroupState { Auto, Expanded, Collapsed }

    public class RibbonImageOptions : BarItemImageOptions { }

    public class GalleryItemImageOptions { public Image Image { get; set; } public Utils.Svg.SvgImage SvgImage { get; set; } }
    public class GalleryItem
    {
        public GalleryItem() { }
        public GalleryItem(Image image, string caption, string description) { ImageOptions.Image = image; Caption = caption; Description = description; }
        public string Caption { get; set; }
        public string Description { get; set; }
        public object Tag { get; set; }
        public bool Checked { get; set; }
        public bool Visible { get; set; } = true;
        public string Hint { get; set; }
        public GalleryItemImageOptions ImageOptions { get; } = new GalleryItemImageOptions();
        public Image Image { get => ImageOptions.Image; set => ImageOptions.Image = value; }
    }
    public class GalleryItemCollection : List<GalleryItem> { public void AddRange(GalleryItem[] items) => base.AddRange(items); }
    public class GalleryItemGroup
    {
        public string Caption { get; set; }
        public bool Visible { get; set; } = true;
        public GalleryItemCollection Items { get; } = new GalleryItemCollection();
    }
    public class GalleryItemGroupCollection : List<GalleryItemGroup> { public void AddRange(GalleryItemGroup[] groups) => base.AddRange(groups); }
    public class GalleryControlGallery
    {
        public GalleryItemGroupCollection Groups { get; } = new GalleryItemGroupCollection();
        public int ColumnCount { get; set; }
        public int RowCount { get; set; }
        public bool ShowItemText { get; set; }
        public Size ImageSize { get; set; }
        public List<GalleryItem> GetCheckedItems() => Groups.SelectMany(g => g.Items).Where(i => i.Checked).ToList();
        public List<GalleryItem> GetAllItems() => Groups.SelectMany(g => g.Items).ToList();
    }
    public delegate void GalleryItemClickEventHandler(object sender, GalleryItemClickEventArgs e);
    public class GalleryItemClickEventArgs : EventArgs
    {
        public GalleryItemClickEventArgs(object gallery, GalleryItem item) { Gallery = gallery; Item = item; }
        public object Gallery { get; }
        public GalleryItem Item { get; }
    }

    /// <summary>The bar manager of a ribbon: item collection and shortcut handling.</summary>
    public class RibbonBarManager : BarManager
    {
        internal RibbonBarManager(RibbonControl ribbon) { Ribbon = ribbon; }
        public RibbonControl Ribbon { get; }
    }

    public class RibbonPageGroup : Component, ILinksOwner
    {
        private string _text = "";
        private bool _visible = true;
        public RibbonPageGroup() { ItemLinks = new BarItemLinkCollection(this); }
        public RibbonPageGroup(string text) : this() { Text = text; }
        public BarItemLinkCollection ItemLinks { get; }
        public string Name { get; set; }
        public string Text { get => _text; set { _text = value ?? ""; Changed(); } }
        public bool Visible { get => _visible; set { _visible = value; Changed(); } }
        public object Tag { get; set; }
        public RibbonPage Page { get; internal set; }
        public RibbonImageOptions ImageOptions { get; } = new RibbonImageOptions();
        public Image Glyph { get => ImageOptions.Image; set => ImageOptions.Image = value; }
        public bool AllowTextClipping { get; set; } = true;
        public bool ShowCaptionButton { get; set; } = true;
        /// <summary>
        /// The state is only stored here, and every visible group is laid out in full on the page
        /// strip; in DevExpress, Collapsed shows the group as a single drop-down button and Auto
        /// collapses it when the ribbon gets too narrow.
        /// </summary>
        public RibbonPageGroupState State { get; set; }
        public string KeyTip { get; set; }
        public RibbonControl Ribbon => Page?.Ribbon;
        /// <summary>
        /// This event is never raised in the stub, and no caption button is drawn even though
        /// ShowCaptionButton starts as true: the group's text appears only as a gray label.
        /// DevExpress draws a small button in the group caption and raises this event when it is
        /// clicked.
        /// </summary>
        public event EventHandler CaptionButtonClick;
        RibbonControl ILinksOwner.OwnerRibbon => Ribbon;
        BarManager ILinksOwner.OwnerManager => Ribbon?.Manager;
        void ILinksOwner.OnLinksChanged() => Changed();
        private void Changed() => Page?.Changed();
    }

    public class RibbonPageGroupCollection : IEnumerable<RibbonPageGroup>
    {
        private readonly List<RibbonPageGroup> _list = new List<RibbonPageGroup>();
        private readonly RibbonPage _page;
        internal RibbonPageGroupCollection(RibbonPage page) { _page = page; }
        public int Count => _list.Count;
        public RibbonPageGroup this[int index] => _list[index];
        public RibbonPageGroup this[string text] => _list.FirstOrDefault(g => g.Text == text || g.Name == text);
        public int Add(RibbonPageGroup group) { Insert(_list.Count, group); return _list.Count - 1; }
        public RibbonPageGroup Add() { var g = new RibbonPageGroup(); Add(g); return g; }
        public void AddRange(RibbonPageGroup[] groups) { foreach (var g in groups) Add(g); }
        public void Insert(int index, RibbonPageGroup group) { group.Page = _page; _list.Insert(Math.Min(Math.Max(0, index), _list.Count), group); _page.Changed(); }
        public void Remove(RibbonPageGroup group) { if (_list.Remove(group)) { group.Page = null; _page.Changed(); } }
        public void Clear() { foreach (var g in _list) g.Page = null; _list.Clear(); _page.Changed(); }
        public int IndexOf(RibbonPageGroup group) => _list.IndexOf(group);
        public bool Contains(RibbonPageGroup group) => _list.Contains(group);
        public RibbonPageGroup GetGroupByName(string name) => _list.FirstOrDefault(g => g.Name == name);
        public RibbonPageGroup GetGroupByText(string text) => _list.FirstOrDefault(g => g.Text == text);
        public IEnumerator<RibbonPageGroup> GetEnumerator() => _list.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class RibbonPage : Component
    {
        private string _text = "";
        private bool _visible = true;
        public RibbonPage() { Groups = new RibbonPageGroupCollection(this); }
        public RibbonPage(string text) : this() { Text = text; }
        public RibbonPageGroupCollection Groups { get; }
        public string Name { get; set; }
        public string Text { get => _text; set { _text = value ?? ""; Changed(); } }
        public bool Visible { get => _visible; set { _visible = value; Changed(); } }
        public object Tag { get; set; }
        public int MergeOrder { get; set; }
        public string KeyTip { get; set; }
        public RibbonImageOptions ImageOptions { get; } = new RibbonImageOptions();
        public Image Image { get => ImageOptions.Image; set => ImageOptions.Image = value; }
        public RibbonControl Ribbon { get; internal set; }
        public RibbonPageCategory Category { get; internal set; }
        public int PageIndex => Ribbon?.Pages.IndexOf(this) ?? -1;
        internal void Changed() => (Ribbon ?? Category?.Ribbon)?.StructureChanged();
    }

    public class RibbonPageCollection : IEnumerable<RibbonPage>
    {
        private readonly List<RibbonPage> _list = new List<RibbonPage>();
        private readonly RibbonControl _ribbon;
        private readonly RibbonPageCategory _category;
        internal RibbonPageCollection(RibbonControl ribbon, RibbonPageCategory category = null) { _ribbon = ribbon; _category = category; }
        public int Count => _list.Count;
        public RibbonPage this[int index] => _list[index];
        public RibbonPage this[string text] => GetPageByText(text);
        public int Add(RibbonPage page) { Insert(_list.Count, page); return _list.Count - 1; }
        public RibbonPage Add(string text) { var p = new RibbonPage(text); Add(p); return p; }
        public void AddRange(RibbonPage[] pages) { foreach (var p in pages) Add(p); }
        public void Insert(int index, RibbonPage page)
        {
            if (_category != null) page.Category = _category; else page.Ribbon = _ribbon;
            _list.Insert(Math.Min(Math.Max(0, index), _list.Count), page);
            (_ribbon ?? _category?.Ribbon)?.StructureChanged();
        }
        public void Remove(RibbonPage page) { if (_list.Remove(page)) { if (_category == null) page.Ribbon = null; (_ribbon ?? _category?.Ribbon)?.StructureChanged(); } }
        public void Clear() { _list.Clear(); (_ribbon ?? _category?.Ribbon)?.StructureChanged(); }
        public int IndexOf(RibbonPage page) => _list.IndexOf(page);
        public bool Contains(RibbonPage page) => _list.Contains(page);
        public RibbonPage GetPageByText(string text) => _list.FirstOrDefault(p => string.Equals(p.Text, text, StringComparison.Ordinal));
        public RibbonPage GetPageByName(string name) => _list.FirstOrDefault(p => p.Name == name);
        public IEnumerator<RibbonPage> GetEnumerator() => _list.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
        internal static RibbonPageCollection Of(IEnumerable<RibbonPage> pages) { var c = new RibbonPageCollection(null); c._list.AddRange(pages); return c; }
    }

    public class RibbonPageCategory : Component
    {
        private RibbonControl _ribbon;
        public RibbonPageCategory() { Pages = new RibbonPageCollection(null, this); }
        public RibbonPageCategory(string text, Color color) : this() { Text = text; Color = color; }
        public RibbonPageCategory(string text, Color color, bool visible) : this(text, color) { Visible = visible; }
        public RibbonPageCollection Pages { get; }
        public string Name { get; set; }
        public string Text { get; set; }
        public Color Color { get; set; }
        public bool Visible { get => _visible; set { _visible = value; _ribbon?.StructureChanged(); } }
        private bool _visible = true;
        public bool AutoStretchPageHeaders { get; set; }
        public RibbonControl Ribbon { get => _ribbon; internal set => _ribbon = value; }
    }
    public class RibbonPageCategoryCollection : List<RibbonPageCategory>
    {
        private readonly RibbonControl _ribbon;
        internal RibbonPageCategoryCollection(RibbonControl r) { _ribbon = r; }
        public new void Add(RibbonPageCategory c) { c.Ribbon = _ribbon; base.Add(c); _ribbon.StructureChanged(); }
        public void AddRange(RibbonPageCategory[] cs) { foreach (var c in cs) Add(c); }
        public RibbonPageCategory this[string text] => this.FirstOrDefault(c => c.Text == text);
    }

    internal sealed class RibbonLinksHolder : ILinksOwner
    {
        private readonly RibbonControl _r;
        internal RibbonLinksHolder(RibbonControl r) { _r = r; }
        public RibbonControl OwnerRibbon => _r;
        public BarManager OwnerManager => _r.Manager;
        public void OnLinksChanged() => _r.StructureChanged();
    }

    /// <summary>
    /// The ribbon: a control docked at the top showing a tab strip of its visible pages (with the quick-access items)
    /// and a ToolStrip with the groups and items of the selected page. Clicking an item raises the item's ItemClick and the ribbon's ItemClick.
    /// </summary>
    public class RibbonControl : Control, ISupportInitialize
    {
        private readonly ToolStrip _header = new ToolStrip { GripStyle = ToolStripGripStyle.Hidden, Dock = DockStyle.Top, RenderMode = ToolStripRenderMode.System };
        private readonly ToolStrip _page = new ToolStrip { GripStyle = ToolStripGripStyle.Hidden, Dock = DockStyle.Top, ImageScalingSize = new Size(16, 16) };
        private RibbonPage _selected;
        private int _init;
        private bool _dirty = true, _rebuildQueued, _minimized;
        public RibbonControl()
        {
            Manager = new RibbonBarManager(this);
            Pages = new RibbonPageCollection(this);
            PageCategories = new RibbonPageCategoryCollection(this);
            var holder = new RibbonLinksHolder(this);
            QuickToolbarItemLinks = new BarItemLinkCollection(holder);
            PageHeaderItemLinks = new BarItemLinkCollection(holder);
            ExpandCollapseItem = new BarButtonItem { Caption = "Minimize the Ribbon", Name = "ExpandCollapseItem" };
            ExpandCollapseItem.ItemClick += (s, e) => Minimized = !Minimized;
            SearchEditItem = new BarEditItem { Caption = "Search", Name = "SearchEditItem", Visibility = BarItemVisibility.Never };
            Dock = DockStyle.Top;
            Controls.Add(_page);
            Controls.Add(_header);
            _header.SizeChanged += (s, e) => UpdateHeight();
            _page.SizeChanged += (s, e) => UpdateHeight();
        }
        public RibbonBarManager Manager { get; }
        public BarItems Items => Manager.Items;
        public XtraEditors.Repository.RepositoryItemCollection RepositoryItems => Manager.RepositoryItems;
        public RibbonPageCollection Pages { get; }
        public RibbonPageCategoryCollection PageCategories { get; }
        public BarItemLinkCollection QuickToolbarItemLinks { get; }
        public BarItemLinkCollection PageHeaderItemLinks { get; }
        public BarButtonItem ExpandCollapseItem { get; }
        public BarEditItem SearchEditItem { get; }
        public object Images { get => Manager.Images; set => Manager.Images = value; }
        public object LargeImages { get => Manager.LargeImages; set => Manager.LargeImages = value; }
        public int MaxItemId { get => Manager.MaxItemId; set => Manager.MaxItemId = value; }
        public object ApplicationButtonDropDownControl { get; set; }
        public string ApplicationButtonText { get; set; }
        private string _appCaption, _docCaption;
        /// <summary>Shown in the form's title (after the document caption, when there is one).</summary>
        public string ApplicationCaption { get => _appCaption; set { _appCaption = value; ApplyCaption(); } }
        public string ApplicationDocumentCaption { get => _docCaption; set { _docCaption = value; ApplyCaption(); } }
        private void ApplyCaption()
        {
            var f = FindForm();
            if (f == null || string.IsNullOrEmpty(_appCaption) && string.IsNullOrEmpty(_docCaption)) return;
            f.Text = string.IsNullOrEmpty(_docCaption) ? _appCaption : string.IsNullOrEmpty(_appCaption) ? _docCaption : _docCaption + " - " + _appCaption;
        }
        public bool AllowMinimizeRibbon { get; set; } = true;
        /// <summary>
        /// AllowKeyTips and the KeyTip values of pages and groups are only stored, and no key tips
        /// ever appear. DevExpress shows key tip badges on pages and items when Alt is pressed.
        /// </summary>
        public bool AllowKeyTips { get; set; } = true;
        public bool AutoSizeItems { get; set; }
        /// <summary>
        /// RibbonStyle, MdiMergeStyle, PopupShowMode and the DefaultBoolean display options below
        /// are stored but never read when the strips are built, so they change nothing on screen.
        /// DevExpress uses them to change the ribbon's look, its merging and the buttons it shows.
        /// </summary>
        public RibbonControlStyle RibbonStyle { get; set; }
        public RibbonMdiMergeStyle MdiMergeStyle { get; set; }
        public PopupShowMode PopupShowMode { get; set; }
        public ShowPageHeadersMode ShowPageHeadersMode { get => _sph; set { _sph = value; StructureChanged(); } }
        private ShowPageHeadersMode _sph;
        public DefaultBoolean ShowApplicationButton { get; set; }
        public DefaultBoolean ShowPageHeadersInFormCaption { get; set; }
        public DefaultBoolean ShowSearchItem { get; set; }
        public bool ShowExpandCollapseButton { get; set; } = true;
        public DefaultBoolean ShowToolbarCustomizeItem { get; set; }
        /// <summary>
        /// The location is ignored: the quick-access links are always drawn at the start of the tab
        /// strip. In DevExpress, Above or Below moves the toolbar over or under the ribbon, and
        /// Hidden removes it.
        /// </summary>
        public RibbonQuickAccessToolbarLocation ToolbarLocation { get; set; }
        public RibbonStatusBar StatusBar { get; set; }
        public bool ShowQatLocationSelector { get; set; }
        public bool ShowDisplayOptionsMenuButton { get; set; }
        public DefaultBoolean ShowItemCaptionsInQAT { get; set; }
        public DefaultBoolean ShowMoreCommandsButton { get; set; }
        public bool Minimized { get => _minimized; set { _minimized = value; StructureChanged(); } }
        public event ItemClickEventHandler ItemClick;
        public event EventHandler SelectedPageChanged;
        public event RibbonPageChangingEventHandler SelectedPageChanging;
        /// <summary>
        /// Merge and UnMerge are never raised in the stub, since no MDI merging is done. DevExpress
        /// raises them when an MDI child's ribbon is merged into this one or taken out of it.
        /// </summary>
        public event EventHandler Merge;
        public event EventHandler UnMerge;

        internal void RaiseItemClick(ItemClickEventArgs e) { Manager.RaiseItemClick(e); ItemClick?.Invoke(this, e); }

        /// <summary>The pages of the ribbon of the parent form's active MDI child, when there is one.</summary>
        public RibbonPageCollection MergedPages
        {
            get
            {
                var form = FindForm();
                var child = form != null && form.IsMdiContainer ? form.ActiveMdiChild : null;
                var childRibbon = child?.Controls.OfType<RibbonControl>().FirstOrDefault() ?? (child as RibbonForm)?.Ribbon;
                return RibbonPageCollection.Of(childRibbon != null ? childRibbon.Pages.AsEnumerable() : Enumerable.Empty<RibbonPage>());
            }
        }
        /// <summary>
        /// MergeOwner and MergedRibbon always give null here, even while an MDI child is active. In
        /// DevExpress they give the parent ribbon that this ribbon is merged into and the child
        /// ribbon that is merged into this one.
        /// </summary>
        public RibbonControl MergeOwner => null;
        public RibbonControl MergedRibbon => null;

        public RibbonPage SelectedPage
        {
            get => _selected ?? VisiblePages().FirstOrDefault();
            set
            {
                if (_selected == value) return;
                var ch = new RibbonPageChangingEventArgs(value);
                SelectedPageChanging?.Invoke(this, ch);
                if (ch.Cancel) return;
                _selected = value;
                StructureChanged();
                SelectedPageChanged?.Invoke(this, EventArgs.Empty);
            }
        }
        public void SelectPage(RibbonPage page)
        {
            if (page == null) return;
            if (page.Ribbon != null && page.Ribbon != this) { page.Ribbon.SelectPage(page); return; }
            SelectedPage = page;
        }
        public IEnumerable<RibbonPage> TotalPageCategoryPages() => PageCategories.Where(c => c.Visible).SelectMany(c => c.Pages);
        private IEnumerable<RibbonPage> VisiblePages() => Pages.Concat(TotalPageCategoryPages()).Where(p => p.Visible);

        public void BeginInit() { _init++; Manager.BeginInit(); }
        public void EndInit() { Manager.EndInit(); if (--_init <= 0) { _init = 0; StructureChanged(); } }
        public void ForceInitialize() { _init = 0; Rebuild(); }

        internal void StructureChanged()
        {
            _dirty = true;
            if (_init > 0) return;
            if (IsHandleCreated && !_rebuildQueued) { _rebuildQueued = true; BeginInvoke((Action)(() => { _rebuildQueued = false; if (_dirty) Rebuild(); })); }
        }
        protected override void OnHandleCreated(EventArgs e) { base.OnHandleCreated(e); if (_dirty) Rebuild(); }
        protected override void OnParentChanged(EventArgs e) { base.OnParentChanged(e); if (Parent is RibbonForm rf && rf.Ribbon == null) rf.Ribbon = this; Manager.Form = Parent; }

        /// <summary>Builds the tab strip and the selected page's tool strip from the pages, groups and links.</summary>
        internal void Rebuild()
        {
            _dirty = false;
            _header.SuspendLayout(); _page.SuspendLayout();
            DisposeItems(_header); DisposeItems(_page);
            var visible = VisiblePages().ToList();
            var sel = SelectedPage;
            if (sel != null && !visible.Contains(sel)) sel = visible.FirstOrDefault();
            if (ApplicationButtonDropDownControl is PopupMenu app && ShowApplicationButton != DefaultBoolean.False)
            {
                var ab = new ToolStripDropDownButton(string.IsNullOrEmpty(ApplicationButtonText) ? "File" : ApplicationButtonText);
                ab.DropDownOpening += (s, e) => { ab.DropDownItems.Clear(); BarRender.Fill(ab.DropDownItems, app.ItemLinks, true); };
                ab.DropDownItems.Add(new ToolStripMenuItem("…"));
                _header.Items.Add(ab);
            }
            BarRender.Fill(_header.Items, QuickToolbarItemLinks, false);
            if (QuickToolbarItemLinks.Count > 0) _header.Items.Add(new ToolStripSeparator());
            bool showHeaders = ShowPageHeadersMode != ShowPageHeadersMode.Hide && !(ShowPageHeadersMode == ShowPageHeadersMode.ShowOnMultiplePages && visible.Count < 2);
            foreach (var p in visible)
            {
                var page = p;
                if (_minimized)
                {
                    var dd = new ToolStripDropDownButton(p.Text, p.ImageOptions.Image) { ShowDropDownArrow = false };
                    dd.DropDownOpening += (s, e) => { dd.DropDownItems.Clear(); FillPage(dd.DropDownItems, page, true); };
                    dd.DropDownItems.Add(new ToolStripMenuItem("…"));
                    if (showHeaders || visible.Count == 1) _header.Items.Add(dd);
                }
                else if (showHeaders)
                {
                    var tab = new ToolStripButton(p.Text, p.ImageOptions.Image) { Checked = p == sel, CheckOnClick = false };
                    tab.Click += (s, e) => SelectedPage = page;
                    _header.Items.Add(tab);
                }
            }
            foreach (var l in PageHeaderItemLinks)
            {
                if (l.Item == null) continue;
                var v = l.Item.CreateView(l, false, false);
                v.Alignment = ToolStripItemAlignment.Right;
                _header.Items.Add(v);
            }
            if (AllowMinimizeRibbon && ShowExpandCollapseButton)
            {
                var mm = new ToolStripButton(_minimized ? "▾" : "▴") { Alignment = ToolStripItemAlignment.Right, ToolTipText = _minimized ? "Expand the Ribbon" : "Minimize the Ribbon" };
                mm.Click += (s, e) => Minimized = !Minimized;
                _header.Items.Add(mm);
            }
            if (!_minimized && sel != null) FillPage(_page.Items, sel, false);
            _page.Visible = !_minimized && _page.Items.Count > 0;
            _header.Visible = _header.Items.Count > 0;
            _header.ResumeLayout(); _page.ResumeLayout();
            UpdateHeight();
        }
        private static void DisposeItems(ToolStrip s) { foreach (var i in s.Items.Cast<ToolStripItem>().ToList()) i.Dispose(); s.Items.Clear(); }
        private static void FillPage(ToolStripItemCollection target, RibbonPage page, bool inMenu)
        {
            foreach (var g in page.Groups)
            {
                if (!g.Visible) continue;
                if (target.Count > 0) target.Add(new ToolStripSeparator());
                if (!inMenu && !string.IsNullOrEmpty(g.Text)) target.Add(new ToolStripLabel(g.Text) { ForeColor = SystemColors.GrayText, ToolTipText = g.Text });
                BarRender.Fill(target, g.ItemLinks, inMenu, !inMenu);
            }
        }
        private void UpdateHeight()
        {
            int h = (_header.Visible ? _header.PreferredSize.Height : 0) + (_page.Visible ? _page.PreferredSize.Height : 0);
            if (Height != h) Height = h;
        }
        protected override Size DefaultSize => new Size(400, 80);

        /// <summary>The ToolStrip items that currently show an item (for tests and automation).</summary>
        public IEnumerable<ToolStripItem> GetItemViews(BarItem item) { if (_dirty) Rebuild(); return item.Views.ToList(); }
    }
    public enum RibbonQuickAccessToolbarLocation { Default, Above, Below, Hidden }
    public delegate void RibbonPageChangingEventHandler(object sender, RibbonPageChangingEventArgs e);
    public class RibbonPageChangingEventArgs : CancelEventArgs { public RibbonPageChangingEventArgs(RibbonPage page) { Page = page; } public RibbonPage Page { get; } }

    /// <summary>A status bar at the bottom of a ribbon form holding item links.</summary>
    public class RibbonStatusBar : Control, ILinksOwner
    {
        private readonly StatusStrip _strip = new StatusStrip { Dock = DockStyle.Fill, SizingGrip = false };
        private bool _queued;
        public RibbonStatusBar() { ItemLinks = new BarItemLinkCollection(this); Dock = DockStyle.Bottom; Height = 24; Controls.Add(_strip); }
        public BarItemLinkCollection ItemLinks { get; }
        public RibbonControl Ribbon { get; set; }
        RibbonControl ILinksOwner.OwnerRibbon => Ribbon;
        BarManager ILinksOwner.OwnerManager => Ribbon?.Manager;
        void ILinksOwner.OnLinksChanged() { if (IsHandleCreated) { if (!_queued) { _queued = true; BeginInvoke((Action)(() => { _queued = false; Rebuild(); })); } } }
        protected override void OnHandleCreated(EventArgs e) { base.OnHandleCreated(e); Rebuild(); }
        private void Rebuild()
        {
            foreach (var i in _strip.Items.Cast<ToolStripItem>().ToList()) i.Dispose();
            _strip.Items.Clear();
            BarRender.Fill(_strip.Items, ItemLinks, false);
        }
    }

    public class ApplicationMenu : PopupMenu, ISupportInitialize
    {
        public void BeginInit() { }
        public void EndInit() { }
        public ApplicationMenu() { }
        public ApplicationMenu(IContainer container) : base(container) { }
        public bool ShowRightPane { get; set; }
        public int RightPaneWidth { get; set; }
        public Control RightPaneControlContainer { get; set; }
        public Control BottomPaneControlContainer { get; set; }
    }

    /// <summary>
    /// This is a plain Control that keeps only a Ribbon reference and draws nothing, and
    /// BackstageViewTabItem adds nothing to BarItem. The DevExpress backstage view is a full-window
    /// menu with tabs and client panes.
    /// </summary>
    public class BackstageViewControl : Control { public RibbonControl Ribbon { get; set; } }
    public class BackstageViewClientControl : Panel { }
    public class BackstageViewTabItem : BarItem { }

    /// <summary>A form with a ribbon docked at its top.</summary>
    public class RibbonForm : XtraEditors.XtraForm
    {
        private RibbonControl _ribbon;
        public RibbonControl Ribbon { get => _ribbon; set { _ribbon = value; if (value != null && value.Parent == null) Controls.Add(value); } }
        public RibbonStatusBar StatusBar { get; set; }
        /// <summary>
        /// AllowFormGlass, AllowDisplayRibbon and AllowMdiChildButtons are only stored and change
        /// nothing on the form. Setting StatusBar also does not add the status bar to the form's
        /// controls.
        /// </summary>
        public DefaultBoolean AllowFormGlass { get; set; }
        public bool AllowDisplayRibbon { get; set; } = true;
        public bool AllowMdiChildButtons { get; set; } = true;
    }
}
