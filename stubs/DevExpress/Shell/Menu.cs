// Stand-in for DevExpress.Utils.Menu (DX menu items and popup menus), shown as WinForms ContextMenuStrips.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace DevExpress.Utils.Menu
{
    public class DXMenuItemImageOptions
    {
        public Image Image { get; set; }
        public Image LargeImage { get; set; }
        public Svg.SvgImage SvgImage { get; set; }
    }

    public delegate void DXMenuItemEventHandler(object sender, DXMenuItemEventArgs e);
    public class DXMenuItemEventArgs : EventArgs
    {
        public DXMenuItemEventArgs(DXMenuItem item) { Item = item; }
        public DXMenuItem Item { get; }
    }

    public class DXMenuItem
    {
        public DXMenuItem() { }
        public DXMenuItem(string caption) { Caption = caption; }
        public DXMenuItem(string caption, EventHandler click) : this(caption) { if (click != null) Click += click; }
        public DXMenuItem(string caption, EventHandler click, Image image) : this(caption, click) { ImageOptions.Image = image; }
        public DXMenuItem(string caption, EventHandler click, Image image, Image largeImage) : this(caption, click, image) { ImageOptions.LargeImage = largeImage; }
        public string Caption { get; set; }
        public bool BeginGroup { get; set; }
        public bool Enabled { get; set; } = true;
        public bool Visible { get; set; } = true;
        public object Tag { get; set; }
        public Keys Shortcut { get; set; }
        public DXMenuItemImageOptions ImageOptions { get; } = new DXMenuItemImageOptions();
        public Image Image { get => ImageOptions.Image; set => ImageOptions.Image = value; }
        public DXSubMenuItem Collection { get; internal set; }
        public event EventHandler Click;
        /// <summary>Runs the item's own Click handlers, then tells every popup menu it sits in.</summary>
        public virtual void PerformClick()
        {
            OnClick();
            for (var p = Collection; p != null; p = p.Collection)
                if (p is DXPopupMenu pm) pm.RaiseItemClick(this);
        }
        protected virtual void OnClick() => Click?.Invoke(this, EventArgs.Empty);
        public void GenerateClickEvent() => PerformClick();

        internal virtual ToolStripItem CreateToolStripItem()
        {
            var mi = new ToolStripMenuItem(Caption ?? "", ImageOptions.Image) { Enabled = Enabled, Visible = Visible, Tag = this, ShortcutKeys = IsValidShortcut(Shortcut) ? Shortcut : Keys.None };
            mi.Click += (s, e) => PerformClick();
            return mi;
        }
        private static bool IsValidShortcut(Keys k) => k != Keys.None && ToolStripManager.IsValidShortcut(k);
    }

    public class DXMenuCheckItem : DXMenuItem
    {
        public DXMenuCheckItem() { }
        public DXMenuCheckItem(string caption) : base(caption) { }
        public DXMenuCheckItem(string caption, bool check) : base(caption) { Checked = check; }
        public DXMenuCheckItem(string caption, bool check, Image image, EventHandler checkedChanged) : base(caption, null, image) { Checked = check; if (checkedChanged != null) CheckedChanged += checkedChanged; }
        public bool Checked { get; set; }
        public event EventHandler CheckedChanged;
        public override void PerformClick()
        {
            Checked = !Checked;
            CheckedChanged?.Invoke(this, EventArgs.Empty);
            base.PerformClick();
        }
        internal override ToolStripItem CreateToolStripItem()
        {
            var mi = (ToolStripMenuItem)base.CreateToolStripItem();
            mi.Checked = Checked;
            return mi;
        }
    }

    public class DXMenuItemCollection : List<DXMenuItem>
    {
        private readonly DXSubMenuItem _owner;
        public DXMenuItemCollection(DXSubMenuItem owner) { _owner = owner; }
        public new void Add(DXMenuItem item) { item.Collection = _owner; base.Add(item); }
        public new void Insert(int index, DXMenuItem item) { item.Collection = _owner; base.Insert(index, item); }
        public void AddRange(DXMenuItem[] items) { foreach (var i in items) Add(i); }
    }

    public class DXSubMenuItem : DXMenuItem
    {
        public DXSubMenuItem() { Items = new DXMenuItemCollection(this); }
        public DXSubMenuItem(string caption) : base(caption) { Items = new DXMenuItemCollection(this); }
        public DXMenuItemCollection Items { get; }
        public event EventHandler BeforePopup;
        internal void OnBeforePopup() => BeforePopup?.Invoke(this, EventArgs.Empty);

        internal void FillItems(ToolStripItemCollection target)
        {
            foreach (var item in Items)
            {
                if (!item.Visible) continue;
                if (item.BeginGroup && target.Count > 0) target.Add(new ToolStripSeparator());
                target.Add(item.CreateToolStripItem());
            }
        }
        internal override ToolStripItem CreateToolStripItem()
        {
            var mi = new ToolStripMenuItem(Caption ?? "", ImageOptions.Image) { Enabled = Enabled, Tag = this };
            // BeforePopup is raised here, while the whole menu is being built and before the
            // submenu is ever opened; DevExpress raises it only when the submenu is about to be
            // shown.
            OnBeforePopup();
            FillItems(mi.DropDownItems);
            return mi;
        }
    }

    public enum MenuViewType { Menu, RibbonMiniToolbar, Toolbar }

    /// <summary>A popup menu; shown by SkinMenuManager.ShowPopupMenu as a ContextMenuStrip.</summary>
    public class DXPopupMenu : DXSubMenuItem
    {
        public DXPopupMenu() { }
        public DXPopupMenu(Control owner) { OwnerControl = owner; }
        public Control OwnerControl { get; set; }
        /// <summary>
        /// MenuViewType is stored but ignored, and every menu shows as a plain context menu;
        /// DevExpress can also show a menu as a toolbar or a ribbon mini toolbar.
        /// </summary>
        public MenuViewType MenuViewType { get; set; }
        public event DXMenuItemEventHandler ItemClick;
        public event EventHandler CloseUp;
        internal void RaiseItemClick(DXMenuItem item) => ItemClick?.Invoke(this, new DXMenuItemEventArgs(item));
        internal void RaiseCloseUp() => CloseUp?.Invoke(this, EventArgs.Empty);

        public ContextMenuStrip CreateContextMenuStrip()
        {
            var cms = new ContextMenuStrip();
            OnBeforePopup();
            FillItems(cms.Items);
            cms.Closed += (s, e) => RaiseCloseUp();
            return cms;
        }
        public void ShowPopup(Control control, Point pos) => CreateContextMenuStrip().Show(control ?? OwnerControl, pos);
    }

    /// <summary>Shows DX popup menus over a control.</summary>
    public class SkinMenuManager
    {
        public SkinMenuManager() { }
        /// <summary>
        /// The look-and-feel object is only stored, so menus show in the plain WinForms style;
        /// DevExpress's SkinMenuManager paints them with the given skin.
        /// </summary>
        public SkinMenuManager(object lookAndFeel) { LookAndFeel = lookAndFeel; }
        public object LookAndFeel { get; }
        public void ShowPopupMenu(DXPopupMenu menu, Control control, Point pos)
        {
            if (menu == null) return;
            menu.ShowPopup(control, pos);
        }
    }
}
