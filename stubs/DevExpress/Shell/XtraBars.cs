// Stand-in for DevExpress.XtraBars (bar manager, bars, bar items, popup menus, alerts, skin gallery helper) over WinForms ToolStrips.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraBars.Ribbon;

namespace DevExpress.XtraBars
{
    public enum BarDockStyle { None, Left, Top, Right, Bottom, Standalone }
    public enum BarItemLinkAlignment { Default, Left, Right }
    public enum BarItemVisibility { Always, Never, OnlyInCustomizing, OnlyInRuntime }
    public enum BarStaticItemSize { None, Content, Spring }
    public enum PopupShowMode { Default, Classic, Inplace }
    public enum BarButtonStyle { Default, Check, DropDown, CheckDropDown }
    public enum BarItemPaintStyle { Standard, Caption, CaptionInMenu, CaptionGlyph }

    public delegate void ItemClickEventHandler(object sender, ItemClickEventArgs e);
    public class ItemClickEventArgs : EventArgs
    {
        public ItemClickEventArgs(BarItem item, BarItemLink link) { Item = item; Link = link; }
        public BarItem Item { get; }
        public BarItemLink Link { get; }
    }

    public delegate void ShortcutItemClickEventHandler(object sender, ShortcutItemClickEventArgs e);
    public class ShortcutItemClickEventArgs : CancelEventArgs
    {
        public ShortcutItemClickEventArgs(BarItem item, BarShortcut shortcut) { Item = item; Shortcut = shortcut; }
        public BarItem Item { get; }
        public BarShortcut Shortcut { get; }
    }

    /// <summary>A keyboard shortcut of a bar item.</summary>
    public class BarShortcut
    {
        public static readonly BarShortcut Empty = new BarShortcut(Keys.None);
        public BarShortcut() : this(Keys.None) { }
        public BarShortcut(Keys key) { Key = key; }
        public BarShortcut(Shortcut shortcut) { Key = (Keys)(int)shortcut; }
        public BarShortcut(Keys key1, Keys key2) { Key = key1; SecondKey = key2; }
        public Keys Key { get; }
        public Keys SecondKey { get; }
        public bool IsExist => Key != Keys.None;
        public string DisplayString => Key == Keys.None ? "" : new KeysConverter().ConvertToString(Key);
        public override string ToString() => DisplayString;
    }

    public class BarItemImageOptions
    {
        internal event EventHandler Changed;
        private Image _image, _large;
        private Utils.Svg.SvgImage _svg;
        public Image Image { get => _image; set { _image = value; Changed?.Invoke(this, EventArgs.Empty); } }
        public Image LargeImage { get => _large; set { _large = value; Changed?.Invoke(this, EventArgs.Empty); } }
        public Utils.Svg.SvgImage SvgImage { get => _svg; set { _svg = value; Changed?.Invoke(this, EventArgs.Empty); } }
        public Size SvgImageSize { get; set; }
        public int ImageIndex { get; set; } = -1;
        public int LargeImageIndex { get; set; } = -1;
        public bool AllowGlyphSkinning { get; set; }
    }

    public class BarItemAppearance
    {
        public AppearanceObject Normal { get; } = new AppearanceObject();
        public AppearanceObject Hovered { get; } = new AppearanceObject();
        public AppearanceObject Pressed { get; } = new AppearanceObject();
        public AppearanceObject Disabled { get; } = new AppearanceObject();
    }

    /// <summary>Base of all bar and ribbon commands. Shown through ToolStrip items that follow its state; a click raises ItemClick on the item and its manager.</summary>
    [ToolboxItem(false)]
    public class BarItem : Component
    {
        private string _caption = "";
        private bool _enabled = true;
        private BarItemVisibility _visibility;
        private object _tag;
        private string _hint;
        internal readonly List<ToolStripItem> Views = new List<ToolStripItem>();
        /// <summary>The ToolStrip items currently showing this item.</summary>
        public IReadOnlyList<ToolStripItem> ToolStripItems => Views.AsReadOnly();
        internal readonly List<BarItemLink> OwnLinks = new List<BarItemLink>();
        public BarItem() { ImageOptions.Changed += (s, e) => UpdateViews(); }
        public BarItem(BarManager manager) : this() { manager?.Items.Add(this); }
        public BarItem(BarManager manager, string caption) : this(manager) { Caption = caption; }

        public BarManager Manager { get; internal set; }
        public string Name { get; set; }
        public int Id { get; set; }
        public string Caption { get => _caption; set { _caption = value ?? ""; UpdateViews(); } }
        public string Description { get; set; }
        public string Hint { get => _hint; set { _hint = value; UpdateViews(); } }
        public bool Enabled { get => _enabled; set { _enabled = value; UpdateViews(); } }
        public BarItemVisibility Visibility { get => _visibility; set { _visibility = value; UpdateViews(); } }
        public object Tag { get => _tag; set => _tag = value; }
        public Guid CategoryGuid { get; set; }
        public BarShortcut ItemShortcut { get; set; } = BarShortcut.Empty;
        public DefaultBoolean ShowItemShortcut { get; set; }
        public RibbonItemStyles RibbonStyle { get; set; } = RibbonItemStyles.All;
        public BarItemPaintStyle PaintStyle { get; set; }
        public SuperToolTip SuperTip { get; set; }
        public BarItemImageOptions ImageOptions { get; } = new BarItemImageOptions();
        public BarItemAppearance ItemAppearance { get; } = new BarItemAppearance();
        public AppearanceObject Appearance => ItemAppearance.Normal;
        public Image Glyph { get => ImageOptions.Image; set => ImageOptions.Image = value; }
        public Image LargeGlyph { get => ImageOptions.LargeImage; set => ImageOptions.LargeImage = value; }
        public int ImageIndex { get => ImageOptions.ImageIndex; set => ImageOptions.ImageIndex = value; }
        public int LargeImageIndex { get => ImageOptions.LargeImageIndex; set => ImageOptions.LargeImageIndex = value; }
        /// <summary>
        /// Each call wraps the item's own link list in a new collection with no owner. Links added
        /// through it get no holder and refresh no view. In DevExpress this collection is
        /// read-only.
        /// </summary>
        public BarItemLinkCollection Links => new BarItemLinkCollection(null, OwnLinks);
        public bool IsVisible => _visibility != BarItemVisibility.Never && _visibility != BarItemVisibility.OnlyInCustomizing;

        public event ItemClickEventHandler ItemClick;
        /// <summary>
        /// ItemDoubleClick is never raised here; only PerformClick raises events, and it raises
        /// ItemPress and ItemClick. DevExpress raises ItemDoubleClick when a link is
        /// double-clicked.
        /// </summary>
        public event ItemClickEventHandler ItemDoubleClick;
        public event ItemClickEventHandler ItemPress;

        /// <summary>Clicks the item as the user would.</summary>
        public virtual void PerformClick() => PerformClick(OwnLinks.FirstOrDefault());
        internal virtual void PerformClick(BarItemLink link)
        {
            if (!_enabled) return;
            var e = new ItemClickEventArgs(this, link);
            ItemPress?.Invoke(this, e);
            OnClick(link);
            ItemClick?.Invoke(this, e);
            var ribbon = FindRibbon(link);
            if (ribbon != null) ribbon.RaiseItemClick(e);
            else Manager?.RaiseItemClick(e);
        }
        protected virtual void OnClick(BarItemLink link) { }
        internal RibbonControl FindRibbon(BarItemLink link)
        {
            if (Manager is RibbonBarManager rbm) return rbm.Ribbon;
            var l = link ?? OwnLinks.FirstOrDefault();
            return l?.Holder?.OwnerRibbon;
        }
        internal BarManager FindManager(BarItemLink link) => Manager ?? (link ?? OwnLinks.FirstOrDefault())?.Holder?.OwnerManager;

        // ---- rendering ----
        internal Image ViewImage(bool large) => large ? (ImageOptions.LargeImage ?? ImageOptions.Image ?? ImageFromIndex()) : (ImageOptions.Image ?? ImageOptions.LargeImage ?? ImageFromIndex());
        private Image ImageFromIndex()
        {
            var imgs = FindManager(null)?.Images;
            // Only ImageIndex into the manager's Images is used here. LargeImageIndex and
            // LargeImages are never read, so a large view with no LargeImage falls back to the
            // small indexed image. DevExpress takes large views from LargeImages.
            int i = ImageOptions.ImageIndex;
            if (i < 0 || imgs == null) return null;
            if (imgs is ImageList il) return i < il.Images.Count ? il.Images[i] : null;
            if (imgs is ImageCollection ic) return ic[i];
            if (imgs is SharedImageCollection sic) return sic.ImageSource?[i];
            // Any other image source, an SvgImageCollection among them, gives no image in this
            // stub. DevExpress also draws indexed glyphs from an SvgImageCollection.
            return null;
        }
        internal virtual ToolStripItem CreateView(BarItemLink link, bool inMenu, bool large)
        {
            ToolStripItem v = inMenu ? (ToolStripItem)new ToolStripMenuItem() : new ToolStripButton();
            v.Click += (s, e) => PerformClick(link);
            return Register(v, large);
        }
        protected internal ToolStripItem Register(ToolStripItem v, bool large)
        {
            v.Tag = this;
            if (large) { v.TextImageRelation = TextImageRelation.ImageAboveText; v.ImageScaling = ToolStripItemImageScaling.None; }
            Views.Add(v);
            v.Disposed += (s, e) => Views.Remove(v);
            ApplyView(v);
            return v;
        }
        protected internal void UpdateViews() { foreach (var v in Views.ToArray()) ApplyView(v); }
        protected virtual void ApplyView(ToolStripItem v)
        {
            v.Text = Caption;
            v.Enabled = _enabled;
            v.Visible = IsVisible;
            v.Image = ViewImage(v.TextImageRelation == TextImageRelation.ImageAboveText);
            v.ToolTipText = SuperTip?.ToString() is string st && st.Length > 0 ? st : (_hint ?? Description ?? Caption);
            if (v is ToolStripMenuItem mi && ItemShortcut.IsExist) mi.ShortcutKeyDisplayString = ItemShortcut.DisplayString;
            // Tool bars of a BarManager show only the glyph of items that have one; menus and ribbons show both.
            bool imageOnly = v.Image != null && !(v.Owner is ToolStripDropDownMenu) && (string.IsNullOrEmpty(Caption) || v.Owner?.Tag is Bar);
            if (v is ToolStripButton || v is ToolStripDropDownItem) v.DisplayStyle = imageOnly ? ToolStripItemDisplayStyle.Image : ToolStripItemDisplayStyle.ImageAndText;
        }
        internal void NotifyStructureChanged() { foreach (var l in OwnLinks) l.Holder?.OnLinksChanged(); }
    }

    public class BarBaseButtonItem : BarItem
    {
        public BarBaseButtonItem() { }
        public BarBaseButtonItem(BarManager manager, string caption) : base(manager, caption) { }
        public bool AllowAllUp { get; set; }
        public int GroupIndex { get; set; }
    }

    public class BarButtonItem : BarBaseButtonItem
    {
        private bool _down;
        public BarButtonItem() { }
        public BarButtonItem(BarManager manager, string caption) : base(manager, caption) { }
        public BarButtonItem(BarManager manager, string caption, int imageIndex) : base(manager, caption) { ImageIndex = imageIndex; }
        public BarButtonStyle ButtonStyle { get; set; }
        public bool Down { get => _down; set { _down = value; UpdateViews(); } }
        public PopupControl DropDownControl { get; set; }
        public bool ActAsDropDown { get; set; }
        public bool DropDownEnabled { get; set; } = true;
        public event EventHandler DownChanged;
        protected override void OnClick(BarItemLink link)
        {
            if (ButtonStyle == BarButtonStyle.Check || ButtonStyle == BarButtonStyle.CheckDropDown) { Down = !Down; DownChanged?.Invoke(this, EventArgs.Empty); }
        }
        internal override ToolStripItem CreateView(BarItemLink link, bool inMenu, bool large)
        {
            if (DropDownControl is PopupMenu pm && !inMenu)
            {
                var sb = new ToolStripSplitButton();
                sb.ButtonClick += (s, e) => PerformClick(link);
                sb.DropDownOpening += (s, e) => { sb.DropDownItems.Clear(); BarRender.Fill(sb.DropDownItems, pm.ItemLinks, true); };
                sb.DropDownItems.Add(new ToolStripMenuItem("…"));
                return Register(sb, large);
            }
            return base.CreateView(link, inMenu, large);
        }
        protected override void ApplyView(ToolStripItem v)
        {
            base.ApplyView(v);
            if (v is ToolStripButton b) b.Checked = _down;
            if (v is ToolStripMenuItem m) m.Checked = _down;
        }
    }

    /// <summary>A toggle command: a click flips Checked, raises CheckedChanged, then ItemClick.</summary>
    public class BarCheckItem : BarBaseButtonItem
    {
        private bool _checked;
        public BarCheckItem() { }
        public BarCheckItem(BarManager manager) : base(manager, "") { }
        public BarCheckItem(BarManager manager, bool check) : base(manager, "") { _checked = check; }
        public BarCheckItem(BarManager manager, string caption) : base(manager, caption) { }
        public BarCheckItem(BarManager manager, bool check, string caption) : base(manager, caption) { _checked = check; }
        public bool Checked
        {
            get => _checked;
            set { if (_checked == value) return; _checked = value; UpdateViews(); CheckedChanged?.Invoke(this, new ItemClickEventArgs(this, OwnLinks.FirstOrDefault())); }
        }
        public CheckBoxVisibility CheckBoxVisibility { get; set; }
        public event ItemClickEventHandler CheckedChanged;
        protected override void OnClick(BarItemLink link) => Checked = !Checked;
        protected override void ApplyView(ToolStripItem v)
        {
            base.ApplyView(v);
            if (v is ToolStripButton b) b.Checked = _checked;
            if (v is ToolStripMenuItem m) m.Checked = _checked;
        }
    }
    public enum CheckBoxVisibility { None, BeforeText, AfterText }

    public class BarStaticItem : BarItem
    {
        public BarStaticItem() { }
        public BarItemLinkAlignment Alignment { get; set; }
        public DefaultBoolean AllowHtmlText { get; set; }
        public BarStaticItemSize AutoSize { get; set; } = BarStaticItemSize.Content;
        public StringAlignment TextAlignment { get; set; }
        public int Width { get; set; }
        public int LeftIndent { get; set; }
        public int RightIndent { get; set; }
        public event HyperlinkClickEventHandler HyperlinkClick;
        internal override ToolStripItem CreateView(BarItemLink link, bool inMenu, bool large)
        {
            var l = new ToolStripLabel();
            if (Alignment == BarItemLinkAlignment.Right) l.Alignment = ToolStripItemAlignment.Right;
            // The view created above is always a plain ToolStripLabel, never a
            // ToolStripStatusLabel, so Spring is never applied and the label keeps its content
            // width. DevExpress stretches a Spring static item over the free space of the bar.
            if (AutoSize == BarStaticItemSize.Spring && l is ToolStripStatusLabel sl) sl.Spring = true;
            l.Click += (s, e) => OnLabelClick();
            return Register(l, false);
        }
        private void OnLabelClick()
        {
            var m = System.Text.RegularExpressions.Regex.Match(Caption ?? "", "<href\\s*=\\s*\"?([^\">]*)\"?\\s*>(.*?)</href>", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
            if (m.Success) HyperlinkClick?.Invoke(this, new HyperlinkClickEventArgs(m.Groups[1].Value, m.Groups[2].Value));
            PerformClick();
        }
        protected override void ApplyView(ToolStripItem v)
        {
            base.ApplyView(v);
            bool html = AllowHtmlText == DefaultBoolean.True || (Caption ?? "").Contains("<href");
            if (html) v.Text = System.Text.RegularExpressions.Regex.Replace(Caption ?? "", "<[^>]+>", "");
            if (v is ToolStripLabel l) l.IsLink = (Caption ?? "").Contains("<href");
        }
    }

    public class BarHeaderItem : BarStaticItem { }

    /// <summary>A command that holds other links (a submenu).</summary>
    public class BarLinkContainerItem : BarItem, ILinksOwner
    {
        public BarLinkContainerItem() { ItemLinks = new BarItemLinkCollection(this); }
        public BarLinkContainerItem(BarManager manager, string caption) : base(manager, caption) { ItemLinks = new BarItemLinkCollection(this); }
        public BarItemLinkCollection ItemLinks { get; }
        public BarItemLink AddItem(BarItem item) => ItemLinks.Add(item);
        public void AddItems(BarItem[] items) { foreach (var i in items) ItemLinks.Add(i); }
        public BarItemLink InsertItem(BarItemLink before, BarItem item) => ItemLinks.Insert(before, item);
        public void ClearLinks() => ItemLinks.Clear();
        public LinksInfo LinksPersistInfo { get; } = new LinksInfo();
        public void BeginUpdate() { }
        public void EndUpdate() { }
        RibbonControl ILinksOwner.OwnerRibbon => FindRibbon(null);
        BarManager ILinksOwner.OwnerManager => FindManager(null);
        void ILinksOwner.OnLinksChanged() { RebuildViews(); NotifyStructureChanged(); }
        internal override ToolStripItem CreateView(BarItemLink link, bool inMenu, bool large)
        {
            ToolStripDropDownItem v = inMenu ? (ToolStripDropDownItem)new ToolStripMenuItem() : new ToolStripDropDownButton();
            v.DropDownOpening += (s, e) => OnDropDownOpening(v);
            Fill(v);
            return Register(v, large);
        }
        protected virtual void OnDropDownOpening(ToolStripDropDownItem v) { Popup?.Invoke(this, EventArgs.Empty); }
        protected virtual void Fill(ToolStripDropDownItem v) { v.DropDownItems.Clear(); BarRender.Fill(v.DropDownItems, ItemLinks, true); }
        private void RebuildViews() { foreach (var v in Views.OfType<ToolStripDropDownItem>().ToArray()) Fill(v); }
        public event EventHandler Popup;
    }

    public class BarSubItem : BarLinkContainerItem
    {
        public BarSubItem() { }
        public BarSubItem(BarManager manager, string caption) : base(manager, caption) { }
        public BarSubItem(BarManager manager, string caption, BarItem[] items) : base(manager, caption) { AddItems(items); }
        public MenuDrawMode MenuDrawMode { get; set; }
    }
    public enum MenuDrawMode { Default, LargeImagesText, SmallImagesText, LargeImagesTextDescription }

    public class BarListItem : BarLinkContainerItem
    {
        public List<string> Strings { get; } = new List<string>();
        public int ItemIndex { get; set; } = -1;
        public event ListItemClickEventHandler ListItemClick;
        protected override void Fill(ToolStripDropDownItem v)
        {
            base.Fill(v);
            for (int i = 0; i < Strings.Count; i++)
            {
                int idx = i;
                var mi = new ToolStripMenuItem(Strings[i]) { Checked = i == ItemIndex };
                mi.Click += (s, e) => { ItemIndex = idx; ListItemClick?.Invoke(this, new ListItemClickEventArgs(idx)); };
                v.DropDownItems.Add(mi);
            }
        }
    }
    public delegate void ListItemClickEventHandler(object sender, ListItemClickEventArgs e);
    public class ListItemClickEventArgs : EventArgs { public ListItemClickEventArgs(int index) { Index = index; } public int Index { get; } }

    /// <summary>Lists the MDI child windows of the manager's form; choosing one activates it.</summary>
    public class BarDockingMenuItem : BarLinkContainerItem
    {
        protected override void OnDropDownOpening(ToolStripDropDownItem v)
        {
            base.OnDropDownOpening(v);
            v.DropDownItems.Clear();
            Form form = (FindRibbon(null)?.FindForm()) ?? (FindManager(null)?.Form as Control)?.FindForm();
            if (form == null) return;
            foreach (var child in form.MdiChildren)
            {
                var f = child;
                var mi = new ToolStripMenuItem(f.Text) { Checked = form.ActiveMdiChild == f };
                mi.Click += (s, e) => f.Activate();
                v.DropDownItems.Add(mi);
            }
            if (v.DropDownItems.Count == 0) v.DropDownItems.Add(new ToolStripMenuItem("(no windows)") { Enabled = false });
        }
        protected override void Fill(ToolStripDropDownItem v) { if (v.DropDownItems.Count == 0) v.DropDownItems.Add(new ToolStripMenuItem("(no windows)") { Enabled = false }); }
    }

    public class BarButtonGroup : BarLinkContainerItem { }

    /// <summary>A bar item that hosts an editor from a repository item.</summary>
    public class BarEditItem : BarItem
    {
        private object _value;
        public BarEditItem() { }
        public BarEditItem(BarManager manager, XtraEditors.Repository.RepositoryItem edit) : base(manager) { Edit = edit; }
        public XtraEditors.Repository.RepositoryItem Edit { get; set; }
        public object EditValue { get => _value; set { _value = value; foreach (var v in Views.OfType<ToolStripControlHost>()) if (v.Control is XtraEditors.BaseEdit be && !Equals(be.EditValue, value)) be.EditValue = value; EditValueChanged?.Invoke(this, EventArgs.Empty); } }
        public int EditWidth { get; set; } = 100;
        public int EditHeight { get; set; }
        public event EventHandler EditValueChanged;
        /// <summary>
        /// ShownEditor and HiddenEditor are never raised in this stub, since the hosted editor is
        /// always shown. DevExpress raises them as the in-place editor opens and closes.
        /// </summary>
        public event EventHandler ShownEditor;
        public event EventHandler HiddenEditor;
        internal override ToolStripItem CreateView(BarItemLink link, bool inMenu, bool large)
        {
            var ctl = Edit?.CreateEditor() ?? new XtraEditors.TextEdit();
            ctl.Width = EditWidth;
            if (ctl is XtraEditors.BaseEdit be) { be.EditValue = _value; be.EditValueChanged += (s, e) => { if (!Equals(_value, be.EditValue)) EditValue = be.EditValue; }; }
            var host = new ToolStripControlHost(ctl) { AutoSize = false, Width = EditWidth };
            return Register(host, false);
        }
        protected override void ApplyView(ToolStripItem v) { v.Enabled = Enabled; v.Visible = IsVisible; v.ToolTipText = Hint ?? Caption; }
    }

    /// <summary>A gallery drop-down; choosing an entry raises GalleryItemClick with the entry.</summary>
    public class RibbonGalleryBarItem : BarItem
    {
        public RibbonGalleryBarItem() { }
        public RibbonGalleryBarItem(BarManager manager) : base(manager) { }
        public GalleryControlGallery Gallery { get; } = new GalleryControlGallery();
        public event GalleryItemClickEventHandler GalleryItemClick;
        /// <summary>
        /// GalleryPopupClose is never raised here, even when the drop-down closes; DevExpress
        /// raises it when the gallery popup closes.
        /// </summary>
        public event EventHandler GalleryPopupClose;
        internal void RaiseGalleryItemClick(GalleryItem item)
        {
            foreach (var gr in Gallery.Groups) foreach (var gi in gr.Items) gi.Checked = gi == item;
            GalleryItemClick?.Invoke(this, new GalleryItemClickEventArgs(this, item));
        }
        public void PerformGalleryItemClick(GalleryItem item) => RaiseGalleryItemClick(item);
        internal override ToolStripItem CreateView(BarItemLink link, bool inMenu, bool large)
        {
            ToolStripDropDownItem v = inMenu ? (ToolStripDropDownItem)new ToolStripMenuItem() : new ToolStripDropDownButton();
            v.DropDownOpening += (s, e) => FillGallery(v);
            v.DropDownItems.Add(new ToolStripMenuItem("…"));
            return Register(v, large);
        }
        private void FillGallery(ToolStripDropDownItem v)
        {
            v.DropDownItems.Clear();
            foreach (var gr in Gallery.Groups)
            {
                if (v.DropDownItems.Count > 0) v.DropDownItems.Add(new ToolStripSeparator());
                foreach (var gi in gr.Items)
                {
                    var item = gi;
                    var mi = new ToolStripMenuItem(gi.Caption, gi.ImageOptions.Image) { Checked = gi.Checked };
                    mi.Click += (s, e) => RaiseGalleryItemClick(item);
                    v.DropDownItems.Add(mi);
                }
            }
        }
    }

    public class SkinRibbonGalleryBarItem : RibbonGalleryBarItem { }
    public class SkinDropDownButtonItem : BarSubItem { }
    public class SkinPaletteRibbonGalleryBarItem : RibbonGalleryBarItem { }

    public class LinkPersistInfo
    {
        public LinkPersistInfo(BarItem item) { Item = item; }
        public LinkPersistInfo(BarItem item, bool beginGroup) { Item = item; BeginGroup = beginGroup; }
        public BarItem Item { get; }
        public bool BeginGroup { get; set; }
    }
    public class LinksInfo : Collection<LinkPersistInfo>
    {
        internal Action<LinkPersistInfo> OnAdd;
        public void AddRange(LinkPersistInfo[] infos) { foreach (var i in infos) Add(i); }
        protected override void InsertItem(int index, LinkPersistInfo item) { base.InsertItem(index, item); OnAdd?.Invoke(item); }
    }

    internal interface ILinksOwner
    {
        RibbonControl OwnerRibbon { get; }
        BarManager OwnerManager { get; }
        void OnLinksChanged();
    }

    /// <summary>One appearance of an item inside a bar, menu or ribbon group.</summary>
    public class BarItemLink
    {
        private bool _beginGroup;
        internal BarItemLink(BarItem item, ILinksOwner holder) { Item = item; Holder = holder; }
        public BarItem Item { get; }
        internal ILinksOwner Holder { get; set; }
        public bool BeginGroup { get => _beginGroup; set { _beginGroup = value; Holder?.OnLinksChanged(); } }
        public int ItemId => Item?.Id ?? 0;
        public string Caption => Item?.Caption;
        /// <summary>
        /// Visible is read only by BarRender while a holder is being filled. Changing it afterwards
        /// rebuilds nothing, so the link stays shown or hidden until the next rebuild. DevExpress
        /// updates the link at once.
        /// </summary>
        public bool Visible { get; set; } = true;
        public string KeyTip { get; set; }
        public RibbonItemStyles RibbonStyle { get; set; }
        public object Data { get; set; }
        /// <summary>
        /// Focus does nothing in this stub; DevExpress moves keyboard focus to the link.
        /// </summary>
        public void Focus() { }
    }
    public class BarCheckItemLink : BarItemLink { internal BarCheckItemLink(BarItem item, ILinksOwner holder) : base(item, holder) { } public new BarCheckItem Item => (BarCheckItem)base.Item; }
    public class BarButtonItemLink : BarItemLink { internal BarButtonItemLink(BarItem item, ILinksOwner holder) : base(item, holder) { } }

    public class BarItemLinkCollection : IEnumerable<BarItemLink>
    {
        private readonly List<BarItemLink> _links;
        private readonly ILinksOwner _owner;
        internal BarItemLinkCollection(ILinksOwner owner) : this(owner, new List<BarItemLink>()) { }
        internal BarItemLinkCollection(ILinksOwner owner, List<BarItemLink> links) { _owner = owner; _links = links; }
        public int Count => _links.Count;
        public BarItemLink this[int index] => _links[index];
        public BarItemLink Add(BarItem item) => Insert(_links.Count, item, false);
        public BarItemLink Add(BarItem item, bool beginGroup) => Insert(_links.Count, item, beginGroup);
        public BarItemLink Add(BarItem item, bool beginGroup, string keyTip) { var l = Insert(_links.Count, item, beginGroup); l.KeyTip = keyTip; return l; }
        public BarItemLink Add(BarItem item, string keyTip) { var l = Insert(_links.Count, item, false); l.KeyTip = keyTip; return l; }
        public BarItemLink Insert(int index, BarItem item) => Insert(index, item, false);
        internal BarItemLink Insert(BarItemLink before, BarItem item) => Insert(before == null ? _links.Count : Math.Max(0, _links.IndexOf(before)), item, false);
        private BarItemLink Insert(int index, BarItem item, bool beginGroup)
        {
            BarItemLink link = item is BarCheckItem ? new BarCheckItemLink(item, _owner) : item is BarButtonItem ? new BarButtonItemLink(item, _owner) : new BarItemLink(item, _owner);
            link.BeginGroupSilently(beginGroup);
            _links.Insert(Math.Min(Math.Max(index, 0), _links.Count), link);
            item.OwnLinks.Add(link);
            _owner?.OnLinksChanged();
            return link;
        }
        public void AddRange(BarItem[] items) { foreach (var i in items) Insert(_links.Count, i, false); }
        public void Remove(BarItemLink link) { if (_links.Remove(link)) { link.Item?.OwnLinks.Remove(link); _owner?.OnLinksChanged(); } }
        public void Remove(BarItem item) { foreach (var l in _links.Where(x => x.Item == item).ToList()) Remove(l); }
        public void RemoveAt(int index) => Remove(_links[index]);
        public void Clear() { foreach (var l in _links) l.Item?.OwnLinks.Remove(l); _links.Clear(); _owner?.OnLinksChanged(); }
        public bool Contains(BarItem item) => _links.Any(l => l.Item == item);
        public IEnumerator<BarItemLink> GetEnumerator() => _links.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    internal static class BarLinkExt
    {
        internal static void BeginGroupSilently(this BarItemLink link, bool value)
        {
            var h = link.Holder; link.Holder = null; link.BeginGroup = value; link.Holder = h;
        }
    }

    /// <summary>Turns links into ToolStrip items.</summary>
    internal static class BarRender
    {
        internal static void Fill(ToolStripItemCollection target, IEnumerable<BarItemLink> links, bool inMenu, bool large = false)
        {
            foreach (var link in links)
            {
                if (link.Item == null || !link.Visible) continue;
                if (link.BeginGroup && target.Count > 0) target.Add(new ToolStripSeparator());
                var v = link.Item.CreateView(link, inMenu, large && (link.Item.RibbonStyle & RibbonItemStyles.Large) != 0);
                target.Add(v);
            }
        }
    }

    public class BarItems : IEnumerable<BarItem>
    {
        private readonly List<BarItem> _items = new List<BarItem>();
        private readonly BarManager _manager;
        internal BarItems(BarManager manager) { _manager = manager; }
        public int Count => _items.Count;
        public BarItem this[int index] => _items[index];
        public BarItem this[string name] => _items.FirstOrDefault(i => i.Name == name);
        public int Add(BarItem item)
        {
            if (item == null) return -1;
            if (!_items.Contains(item)) _items.Add(item);
            if (item.Manager == null) item.Manager = _manager;
            if (_manager != null && item.Id == 0 && !_manager.InInit) item.Id = _manager.GetNewItemId();
            return _items.IndexOf(item);
        }
        public void AddRange(BarItem[] items) { foreach (var i in items) Add(i); }
        public void Remove(BarItem item) { _items.Remove(item); if (item != null && item.Manager == _manager) item.Manager = null; }
        public bool Contains(BarItem item) => _items.Contains(item);
        public BarItem FindById(int id) => _items.FirstOrDefault(i => i.Id == id);
        public BarItem FindByName(string name) => this[name];
        public void Clear() => _items.Clear();
        public IEnumerator<BarItem> GetEnumerator() => _items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>Something that holds links: bars and popup menus.</summary>
    public class BarLinksHolder : Component, ILinksOwner
    {
        private int _update;
        public BarLinksHolder() { ItemLinks = new BarItemLinkCollection(this); }
        public BarItemLinkCollection ItemLinks { get; }
        public string Name { get; set; }
        public virtual BarManager Manager { get; set; }
        public BarItemLink AddItem(BarItem item) { EnsureManagerItem(item); return ItemLinks.Add(item); }
        public void AddItems(BarItem[] items) { foreach (var i in items) AddItem(i); }
        public BarItemLink InsertItem(BarItemLink before, BarItem item) { EnsureManagerItem(item); return ItemLinks.Insert(before, item); }
        public void ClearLinks() => ItemLinks.Clear();
        private void EnsureManagerItem(BarItem item) { if (item != null && item.Manager == null && Manager != null) Manager.Items.Add(item); }
        public void BeginUpdate() => _update++;
        public void EndUpdate() { if (--_update <= 0) { _update = 0; OnLinksChanged(); } }
        RibbonControl ILinksOwner.OwnerRibbon => OwnerRibbonCore;
        BarManager ILinksOwner.OwnerManager => Manager;
        protected virtual RibbonControl OwnerRibbonCore => (Manager as RibbonBarManager)?.Ribbon;
        void ILinksOwner.OnLinksChanged() => OnLinksChanged();
        internal void OnLinksChanged() { if (_update == 0) LinksChanged(); }
        protected virtual void LinksChanged() { }
    }

    public class BarOptions
    {
        public bool AllowQuickCustomization { get; set; } = true;
        public bool AllowRename { get; set; }
        public bool DisableClose { get; set; }
        public bool DisableCustomization { get; set; }
        public bool DrawDragBorder { get; set; } = true;
        public bool DrawSizeGrip { get; set; }
        public bool UseWholeRow { get; set; }
        public bool MultiLine { get; set; }
        public bool AllowCollapse { get; set; }
    }

    /// <summary>A tool bar of a BarManager, shown as a ToolStrip in the matching dock control.</summary>
    public class Bar : BarLinksHolder
    {
        internal ToolStrip Strip;
        public Bar() { LinksPersistInfo.OnAdd = i => AddItem(i.Item).BeginGroupSilently(i.BeginGroup); }
        public Bar(BarManager manager) : this() { manager?.Bars.Add(this); }
        public Bar(BarManager manager, string name) : this(manager) { BarName = name; Text = name; }
        public string BarName { get; set; }
        public string Text { get; set; }
        public int DockCol { get; set; }
        public int DockRow { get; set; }
        public BarDockStyle DockStyle { get; set; } = BarDockStyle.Top;
        public Point FloatLocation { get; set; }
        public Size FloatSize { get; set; }
        public bool Visible { get => _visible; set { _visible = value; if (Strip != null) Strip.Visible = value; } }
        private bool _visible = true;
        public BarOptions OptionsBar { get; } = new BarOptions();
        public LinksInfo LinksPersistInfo { get; } = new LinksInfo();
        public bool IsMainMenu => Manager?.MainMenu == this;
        public bool IsStatusBar => Manager?.StatusBar == this;
        protected override void LinksChanged() => Rebuild();
        internal void Rebuild()
        {
            if (Strip == null) return;
            Strip.SuspendLayout();
            foreach (ToolStripItem i in Strip.Items.Cast<ToolStripItem>().ToList()) i.Dispose();
            Strip.Items.Clear();
            Strip.Tag = this;
            BarRender.Fill(Strip.Items, ItemLinks, false);
            foreach (var l in ItemLinks) l.Item?.UpdateViews();
            Strip.ResumeLayout();
        }
    }

    public class Bars : Collection<Bar>
    {
        private readonly BarManager _manager;
        internal Bars(BarManager m) { _manager = m; }
        public void AddRange(Bar[] bars) { foreach (var b in bars) Add(b); }
        public Bar this[string name] => this.FirstOrDefault(b => b.BarName == name);
        protected override void InsertItem(int index, Bar item) { base.InsertItem(index, item); item.Manager = _manager; _manager.LayoutBars(); }
    }

    public class BarDockControls : Collection<BarDockControl>
    {
        private readonly BarManager _manager;
        internal BarDockControls(BarManager m) { _manager = m; }
        protected override void InsertItem(int index, BarDockControl item) { base.InsertItem(index, item); item.Manager = _manager; }
    }

    /// <summary>The strip along one side of a form that holds the manager's bars.</summary>
    [ToolboxItem(false)]
    public class BarDockControl : Panel
    {
        public BarDockControl() { }
        public BarManager Manager { get; set; }
        public BarDockStyle DockStyle => Dock == System.Windows.Forms.DockStyle.Top ? BarDockStyle.Top : Dock == System.Windows.Forms.DockStyle.Bottom ? BarDockStyle.Bottom : Dock == System.Windows.Forms.DockStyle.Left ? BarDockStyle.Left : Dock == System.Windows.Forms.DockStyle.Right ? BarDockStyle.Right : BarDockStyle.None;
    }
    public class StandaloneBarDockControl : BarDockControl { }

    public class BarAndDockingController : Component, ISupportInitialize
    {
        public void BeginInit() { }
        public void EndInit() { }
        public BarAndDockingController() { }
        public BarAndDockingController(IContainer c) { c?.Add(this); }
        public PropertiesBar PropertiesBar { get; } = new PropertiesBar();
        public PropertiesRibbon PropertiesRibbon { get; } = new PropertiesRibbon();
        public PropertiesDocking PropertiesDocking { get; } = new PropertiesDocking();
    }
    public class PropertiesBar { public DefaultBoolean ScaleIcons { get; set; } public bool AllowLinkLighting { get; set; } }
    public class PropertiesRibbon { public DefaultBoolean ScaleIcons { get; set; } public DefaultBoolean ScaleGalleryItems { get; set; } }
    public class PropertiesDocking { public bool ShowCaptionImage { get; set; } }
    public class DefaultBarAndDockingController : Component
    {
        public DefaultBarAndDockingController() { }
        public DefaultBarAndDockingController(IContainer c) { c?.Add(this); }
        public BarAndDockingController Controller { get; set; } = new BarAndDockingController();
    }

    /// <summary>Holds bars and items of a form; bars are shown as ToolStrips; item shortcuts raise ShortcutItemClick (cancellable) and then the click.</summary>
    public class BarManager : Component, ISupportInitialize
    {
        private Control _form;
        private int _init;
        private ShortcutFilter _filter;
        public BarManager() { Items = new BarItems(this); Bars = new Bars(this); DockControls = new BarDockControls(this); }
        public BarManager(IContainer container) : this() { container?.Add(this); }
        public BarItems Items { get; }
        public Bars Bars { get; }
        public BarDockControls DockControls { get; }
        public XtraEditors.Repository.RepositoryItemCollection RepositoryItems { get; } = new XtraEditors.Repository.RepositoryItemCollection();
        public object Images { get; set; }
        public object LargeImages { get; set; }
        public int MaxItemId { get; set; }
        public bool AllowCustomization { get; set; } = true;
        public bool AllowMoveBarOnToolbar { get; set; } = true;
        public bool AllowQuickCustomization { get; set; } = true;
        public bool AllowShowToolbarsPopup { get; set; } = true;
        public bool ShowFullMenus { get; set; }
        public bool ShowScreenTipsInToolbars { get; set; } = true;
        public Bar MainMenu { get; set; }
        public Bar StatusBar { get; set; }
        public BarAndDockingController Controller { get; set; }
        public Control Form { get => _form; set { if (_form == value) return; _form = value; HookForm(); LayoutBars(); } }
        internal bool InInit => _init > 0;
        public event ItemClickEventHandler ItemClick;
        public event ItemClickEventHandler ItemPress;
        public event ShortcutItemClickEventHandler ShortcutItemClick;
        /// <summary>
        /// HighlightedLinkChanged is never raised here; DevExpress raises it as the highlighted
        /// link changes under the mouse or keyboard.
        /// </summary>
        public event EventHandler HighlightedLinkChanged;
        internal int GetNewItemId() => ++MaxItemId;
        internal virtual void RaiseItemClick(ItemClickEventArgs e) { ItemPress?.Invoke(this, e); ItemClick?.Invoke(this, e); }
        public void BeginInit() => _init++;
        public void EndInit() { if (--_init <= 0) { _init = 0; LayoutBars(); } }
        public void ForceInitialize() { _init = 0; LayoutBars(); }
        public void BeginUpdate() => _init++;
        public void EndUpdate() => EndInit();
        public void ForceLinkCreate() => LayoutBars();

        /// <summary>Puts each bar's ToolStrip in the dock control of its side (or in the form).</summary>
        internal void LayoutBars()
        {
            if (_init > 0 || _form == null) return;
            var hosts = new HashSet<Control>();
            foreach (var bar in Bars.OrderByDescending(b => b.DockRow).ThenByDescending(b => b.DockCol))
            {
                if (bar.Strip == null)
                {
                    bar.Strip = bar.IsStatusBar ? new StatusStrip() : new ToolStrip { GripStyle = ToolStripGripStyle.Hidden };
                    bar.Strip.Visible = bar.Visible;
                    bar.Strip.SizeChanged += (s, e) => FitDockControls();
                }
                var side = bar.DockStyle;
                Control host = DockControls.FirstOrDefault(d => d.DockStyle == side) ?? _form;
                bar.Strip.Dock = side == BarDockStyle.Bottom ? DockStyle.Bottom : side == BarDockStyle.Left ? DockStyle.Left : side == BarDockStyle.Right ? DockStyle.Right : DockStyle.Top;
                if (bar.Strip.Parent != host) host.Controls.Add(bar.Strip);
                // Docking runs from the last control to the first, so row 0 ends up nearest the edge.
                bar.Strip.SendToBack();
                hosts.Add(host);
                bar.Rebuild();
            }
            FitDockControls();
        }

        /// <summary>Sizes each dock control to the bars it holds.</summary>
        private void FitDockControls()
        {
            foreach (var dc in DockControls)
            {
                var strips = Bars.Where(b => b.Visible && b.Strip != null && b.Strip.Parent == dc).Select(b => b.Strip).ToList();
                if (dc.DockStyle == BarDockStyle.Left || dc.DockStyle == BarDockStyle.Right) dc.Width = strips.Sum(t => t.Width);
                else dc.Height = strips.Sum(t => t.Height);
            }
        }

        private void HookForm()
        {
            if (_filter != null) { Application.RemoveMessageFilter(_filter); _filter = null; }
            if (_form == null || DesignMode) return;
            _filter = new ShortcutFilter(this);
            Application.AddMessageFilter(_filter);
            _form.Disposed += (s, e) => { if (_filter != null) { Application.RemoveMessageFilter(_filter); _filter = null; } };
        }
        protected override void Dispose(bool disposing) { if (disposing && _filter != null) { Application.RemoveMessageFilter(_filter); _filter = null; } base.Dispose(disposing); }

        /// <summary>Runs the item whose shortcut is the given key; returns true when one was found.</summary>
        public bool ProcessShortcut(Keys keyData)
        {
            // Only Key is compared; SecondKey is never checked. A two-key shortcut therefore fires
            // on its first key alone, whereas DevExpress waits for the second key before running
            // the item.
            var item = Items.FirstOrDefault(i => i.ItemShortcut != null && i.ItemShortcut.IsExist && i.ItemShortcut.Key == keyData && i.Enabled && i.IsVisible);
            if (item == null) return false;
            var e = new ShortcutItemClickEventArgs(item, item.ItemShortcut);
            ShortcutItemClick?.Invoke(this, e);
            if (e.Cancel) return false;
            item.PerformClick();
            return true;
        }

        private sealed class ShortcutFilter : IMessageFilter
        {
            private readonly BarManager _m;
            public ShortcutFilter(BarManager m) { _m = m; }
            public bool PreFilterMessage(ref Message msg)
            {
                const int WM_KEYDOWN = 0x100, WM_SYSKEYDOWN = 0x104;
                if (msg.Msg != WM_KEYDOWN && msg.Msg != WM_SYSKEYDOWN) return false;
                var form = _m._form;
                if (form == null || form.IsDisposed || !form.Visible) return false;
                var target = Control.FromHandle(msg.HWnd);
                if (target == null || (target != form && !form.Contains(target))) return false;
                var key = (Keys)(int)(long)msg.WParam | Control.ModifierKeys;
                return _m.ProcessShortcut(key);
            }
        }
    }

    /// <summary>Base of controls that drop down from a button.</summary>
    public class PopupControl : BarLinksHolder { }

    public class PopupMenuBase : PopupControl
    {
        public PopupMenuBase() { }
        public PopupMenuBase(BarManager manager) { Manager = manager; }
        public event CancelEventHandler BeforePopup;
        public event EventHandler Popup;
        public event EventHandler CloseUp;
        public bool Visible { get; private set; }
        /// <summary>The menu as a WinForms context menu (what ShowPopup shows).</summary>
        public ContextMenuStrip CreateContextMenuStrip()
        {
            var cms = new ContextMenuStrip();
            BarRender.Fill(cms.Items, ItemLinks, true);
            cms.Closed += (s, e) => { Visible = false; CloseUp?.Invoke(this, EventArgs.Empty); };
            return cms;
        }
        /// <summary>Shows the menu at a screen point.</summary>
        public void ShowPopup(Point screenPoint)
        {
            var c = new CancelEventArgs();
            BeforePopup?.Invoke(this, c);
            if (c.Cancel) return;
            var cms = CreateContextMenuStrip();
            Visible = true;
            Popup?.Invoke(this, EventArgs.Empty);
            cms.Show(screenPoint);
        }
        public void ShowPopup(BarManager manager, Point screenPoint) { if (Manager == null) Manager = manager; ShowPopup(screenPoint); }
        /// <summary>
        /// HidePopup only clears Visible: the ContextMenuStrip shown by ShowPopup stays open and
        /// CloseUp is not raised. In DevExpress, HidePopup closes the menu.
        /// </summary>
        public void HidePopup() { Visible = false; }
    }

    public class PopupMenu : PopupMenuBase
    {
        public PopupMenu() { }
        public PopupMenu(IContainer container) { container?.Add(this); }
        public PopupMenu(BarManager manager) : base(manager) { }
        public Ribbon.RibbonControl Ribbon { get; set; }
        public MenuDrawMode MenuDrawMode { get; set; }
        public string MenuCaption { get; set; }
        public bool ShowCaption { get; set; }
        protected override RibbonControl OwnerRibbonCore => Ribbon ?? base.OwnerRibbonCore;
        public override BarManager Manager { get => base.Manager ?? Ribbon?.Manager; set => base.Manager = value; }
    }
}

namespace DevExpress.XtraBars.Alerter
{
    public enum AlertFormShowingEffect { FadeIn, SlideHorizontal, SlideVertical, MoveHorizontal, MoveVertical }
    public enum AlertFormLocation { TopLeft, TopRight, BottomLeft, BottomRight }

    public class AlertInfo
    {
        public AlertInfo(string caption, string text) { Caption = caption; Text = text; }
        public AlertInfo(string caption, string text, Image image) : this(caption, text) { Image = image; }
        public string Caption { get; set; }
        public string Text { get; set; }
        public Image Image { get; set; }
        public object Tag { get; set; }
    }

    public delegate void AlertClickEventHandler(object sender, AlertClickEventArgs e);
    public class AlertClickEventArgs : EventArgs
    {
        public AlertClickEventArgs(AlertInfo info, AlertForm form) { Info = info; AlertForm = form; }
        public AlertInfo Info { get; }
        public AlertForm AlertForm { get; }
    }

    /// <summary>A small notification window near the bottom-right corner of the screen; closes itself after the control's delay.</summary>
    public class AlertForm : Form
    {
        private readonly Timer _timer = new Timer();
        internal AlertForm(AlertControl owner, AlertInfo info)
        {
            Info = info;
            FormBorderStyle = FormBorderStyle.FixedToolWindow;
            ShowInTaskbar = false; TopMost = true; StartPosition = FormStartPosition.Manual;
            Text = info.Caption ?? "";
            Size = new Size(320, owner.AutoHeight ? 90 : 110);
            var lbl = new Label { Text = info.Text ?? "", Dock = DockStyle.Fill, Padding = new Padding(info.Image != null ? 44 : 6, 6, 6, 6), Cursor = owner.AllowHotTrack ? Cursors.Hand : Cursors.Default };
            Controls.Add(lbl);
            if (info.Image != null) Controls.Add(new PictureBox { Image = info.Image, Location = new Point(6, 6), Size = new Size(32, 32), SizeMode = PictureBoxSizeMode.Zoom });
            lbl.Click += (s, e) => owner.RaiseAlertClick(this);
            var wa = Screen.PrimaryScreen?.WorkingArea ?? new Rectangle(0, 0, 1024, 768);
            // FormLocation and FormShowingEffect are ignored. Alerts always stack upward from the
            // bottom-right of the primary screen, each one a window height plus 4 pixels above the
            // last, and none is animated. DevExpress honours both settings.
            Location = new Point(wa.Right - Width - 8, wa.Bottom - Height - 8 - owner.AlertFormList.Count * (Height + 4));
            _timer.Interval = Math.Max(500, owner.AutoFormDelay);
            _timer.Tick += (s, e) => { _timer.Stop(); Close(); };
            Shown += (s, e) => _timer.Start();
            FormClosed += (s, e) => { _timer.Dispose(); owner.AlertFormList.Remove(this); };
        }
        public AlertInfo Info { get; }
    }

    public class AlertControl : Component
    {
        public AlertControl() { }
        public AlertControl(IContainer container) { container?.Add(this); }
        public List<AlertForm> AlertFormList { get; } = new List<AlertForm>();
        public bool AllowHotTrack { get; set; } = true;
        public int AutoFormDelay { get; set; } = 7000;
        public bool AutoHeight { get; set; }
        public AlertFormShowingEffect FormShowingEffect { get; set; }
        public AlertFormLocation FormLocation { get; set; } = AlertFormLocation.BottomRight;
        public bool ShowToolTips { get; set; }
        public bool ShowPinButton { get; set; } = true;
        public bool ShowCloseButton { get; set; } = true;
        public bool AllowHtmlText { get; set; }
        public event AlertClickEventHandler AlertClick;
        public event EventHandler FormLoad;
        internal void RaiseAlertClick(AlertForm form) => AlertClick?.Invoke(this, new AlertClickEventArgs(form.Info, form));
        public void Show(Form owner, string caption, string text) => Show(owner, new AlertInfo(caption, text));
        public void Show(Form owner, string caption, string text, Image image) => Show(owner, new AlertInfo(caption, text, image));
        /// <summary>
        /// hotTrackedText is dropped; the AlertInfo gets no hot-tracked text. DevExpress shows that
        /// text when the pointer is over the alert.
        /// </summary>
        public void Show(Form owner, string caption, string text, string hotTrackedText, Image image) => Show(owner, new AlertInfo(caption, text, image));
        public void Show(Form owner, string caption, string text, string hotTrackedText, Image image, object tag) => Show(owner, new AlertInfo(caption, text, image) { Tag = tag });
        public void Show(Form owner, AlertInfo info)
        {
            var f = new AlertForm(this, info);
            AlertFormList.Add(f);
            FormLoad?.Invoke(this, EventArgs.Empty);
            if (owner != null && !owner.IsDisposed) f.Show(owner); else f.Show();
        }
    }
}

namespace DevExpress.XtraBars.Helpers
{
    /// <summary>Fills gallery items with the skin (or palette) names; choosing one applies it to the default look and feel.</summary>
    public static class SkinHelper
    {
        /// <summary>
        /// This fixed palette list is offered whatever the current skin. DevExpress lists the
        /// palettes that the active skin defines.
        /// </summary>
        private static readonly string[] Palettes = { "Colorful", "Black", "Dark Gray", "White", "Darkness", "Office White" };
        public static void InitSkinGallery(RibbonGalleryBarItem gallery) => InitSkinGallery(gallery, false, false);
        public static void InitSkinGallery(RibbonGalleryBarItem gallery, bool useDefaultCustomSkins) => InitSkinGallery(gallery, useDefaultCustomSkins, false);
        /// <summary>
        /// useDefaultCustomSkins is ignored, so the names come only from
        /// SkinManager.Default.SkinNames. The shorter overloads pass false for allowChangeSkin, so
        /// their galleries apply no skin when an entry is chosen. In DevExpress, the one-argument
        /// overload already switches the skin on a click.
        /// </summary>
        public static void InitSkinGallery(RibbonGalleryBarItem gallery, bool useDefaultCustomSkins, bool allowChangeSkin)
        {
            if (gallery == null) return;
            var group = new GalleryItemGroup { Caption = "Skins" };
            foreach (var name in Skins.SkinManager.Default.SkinNames) group.Items.Add(new GalleryItem { Caption = name, Tag = name, Checked = name == LookAndFeel.UserLookAndFeel.Default.SkinName });
            gallery.Gallery.Groups.Clear();
            gallery.Gallery.Groups.Add(group);
            if (allowChangeSkin) gallery.GalleryItemClick += (s, e) => LookAndFeel.UserLookAndFeel.Default.SetSkinStyle(Convert.ToString(e.Item.Tag));
        }
        public static void InitSkinPaletteGallery(RibbonGalleryBarItem gallery) => InitSkinPaletteGallery(gallery, false, false);
        public static void InitSkinPaletteGallery(RibbonGalleryBarItem gallery, bool useDefault, bool allowChange)
        {
            if (gallery == null) return;
            var group = new GalleryItemGroup { Caption = "Palettes" };
            // The palettes apply to every skin here, so the gallery (disabled in designers until a skin is known) is enabled.
            gallery.Enabled = true;
            if (string.IsNullOrEmpty(gallery.Caption)) gallery.Caption = "Palette";
            foreach (var p in Palettes) group.Items.Add(new GalleryItem { Caption = p, Tag = p, Checked = p == LookAndFeel.UserLookAndFeel.Default.ActivePaletteName });
            gallery.Gallery.Groups.Clear();
            gallery.Gallery.Groups.Add(group);
            if (allowChange) gallery.GalleryItemClick += (s, e) => LookAndFeel.UserLookAndFeel.Default.SetSkinStyle(LookAndFeel.UserLookAndFeel.Default.SkinName, Convert.ToString(e.Item.Tag));
        }
    }
}
