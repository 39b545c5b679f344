// Stand-in for DevExpress.XtraTab, XtraLayout, XtraWizard, XtraSplashScreen and XtraVerticalGrid over plain WinForms controls.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Text;
using System.Linq;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraEditors.Controls;

namespace DevExpress.XtraTab
{
    public enum TabHeaderLocation { Top, Bottom, Left, Right }
    public enum TabButtonShowMode { Default, Always, Never, WhenNeeded }
    public enum ClosePageButtonShowMode { Default, InActiveTabPageHeader, InAllTabPageHeaders, InTabControlHeader }

    public delegate void TabPageChangedEventHandler(object sender, TabPageChangedEventArgs e);
    public class TabPageChangedEventArgs : EventArgs { public TabPageChangedEventArgs(XtraTabPage prevPage, XtraTabPage page) { PrevPage = prevPage; Page = page; } public XtraTabPage PrevPage { get; } public XtraTabPage Page { get; } }
    public delegate void TabPageChangingEventHandler(object sender, TabPageChangingEventArgs e);
    public class TabPageChangingEventArgs : TabPageChangedEventArgs { public TabPageChangingEventArgs(XtraTabPage prev, XtraTabPage page) : base(prev, page) { } public bool Cancel { get; set; } }

    /// <summary>One page of an XtraTabControl: a panel with a header text.</summary>
    public class XtraTabPage : Panel
    {
        private bool _pageVisible = true;
        public XtraTabPage() { Dock = DockStyle.Fill; }
        public XtraTabPage(string text) : this() { Text = text; }
        public bool PageVisible { get => _pageVisible; set { _pageVisible = value; TabControl?.UpdateHeaders(); } }
        public bool PageEnabled { get; set; } = true;
        public string Tooltip { get; set; }
        public Image Image { get => ImageOptions.Image; set => ImageOptions.Image = value; }
        public XtraBars.BarItemImageOptions ImageOptions { get; } = new XtraBars.BarItemImageOptions();
        public AppearanceObject Appearance { get; } = new AppearanceObject();
        public XtraTabControl TabControl { get; internal set; }
        public override string Text { get => base.Text; set { base.Text = value; TabControl?.UpdateHeaders(); } }
    }

    public class XtraTabPageCollection : IEnumerable<XtraTabPage>
    {
        private readonly List<XtraTabPage> _list = new List<XtraTabPage>();
        private readonly XtraTabControl _owner;
        internal XtraTabPageCollection(XtraTabControl owner) { _owner = owner; }
        public int Count => _list.Count;
        public XtraTabPage this[int index] => _list[index];
        public XtraTabPage Add() => Add("");
        public XtraTabPage Add(string text) { var p = new XtraTabPage(text); Add(p); return p; }
        public void Add(XtraTabPage page) => Insert(_list.Count, page);
        public void AddRange(XtraTabPage[] pages) { foreach (var p in pages) Add(p); }
        public void Insert(int index, XtraTabPage page)
        {
            if (_list.Contains(page)) return;
            page.TabControl = _owner;
            _list.Insert(Math.Min(Math.Max(0, index), _list.Count), page);
            _owner.PageAdded(page);
        }
        public void Remove(XtraTabPage page) { if (_list.Remove(page)) _owner.PageRemoved(page); }
        public void RemoveAt(int index) => Remove(_list[index]);
        public void Clear() { foreach (var p in _list.ToList()) Remove(p); }
        public int IndexOf(XtraTabPage page) => _list.IndexOf(page);
        public bool Contains(XtraTabPage page) => _list.Contains(page);
        public IEnumerator<XtraTabPage> GetEnumerator() => _list.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>Tabs: a strip of page headers (top or bottom) and the selected page shown below it.</summary>
    public class XtraTabControl : Control, ISupportInitialize
    {
        private readonly ToolStrip _strip = new ToolStrip { GripStyle = ToolStripGripStyle.Hidden, Dock = DockStyle.Top, RenderMode = ToolStripRenderMode.System };
        private readonly Panel _body = new Panel { Dock = DockStyle.Fill };
        private XtraTabPage _selected;
        private TabHeaderLocation _loc;
        private DefaultBoolean _showHeader = DefaultBoolean.Default;
        public XtraTabControl() { TabPages = new XtraTabPageCollection(this); Controls.Add(_body); Controls.Add(_strip); }
        public XtraTabPageCollection TabPages { get; }
        /// <summary>
        /// Only Bottom moves the header strip; Left and Right leave it at the top, where DevExpress
        /// would put the headers along the side.
        /// </summary>
        public TabHeaderLocation HeaderLocation { get => _loc; set { _loc = value; _strip.Dock = value == TabHeaderLocation.Bottom ? DockStyle.Bottom : DockStyle.Top; } }
        public DefaultBoolean ShowTabHeader { get => _showHeader; set { _showHeader = value; UpdateHeaders(); } }
        /// <summary>
        /// These border, close-button, multi-line and image-list settings are stored but never
        /// applied to the header strip or the pages, unlike DevExpress.
        /// </summary>
        public BorderStyles BorderStyle { get; set; }
        public BorderStyles BorderStylePage { get; set; }
        public ClosePageButtonShowMode ClosePageButtonShowMode { get; set; }
        public bool MultiLine { get; set; }
        public object Images { get; set; }
        public event TabPageChangedEventHandler SelectedPageChanged;
        public event TabPageChangingEventHandler SelectedPageChanging;
        /// <summary>
        /// No close buttons are drawn, so nothing in this stub raises CloseButtonClick; DevExpress
        /// raises it when a page's close button is clicked.
        /// </summary>
        public event EventHandler CloseButtonClick;
        public XtraTabPage SelectedTabPage
        {
            get => _selected;
            set
            {
                if (_selected == value || (value != null && !TabPages.Contains(value))) return;
                var ch = new TabPageChangingEventArgs(_selected, value);
                SelectedPageChanging?.Invoke(this, ch);
                if (ch.Cancel) return;
                var prev = _selected;
                _selected = value;
                foreach (var p in TabPages) p.Visible = p == value;
                value?.BringToFront();
                UpdateHeaders();
                SelectedPageChanged?.Invoke(this, new TabPageChangedEventArgs(prev, value));
            }
        }
        public int SelectedTabPageIndex { get => _selected == null ? -1 : TabPages.IndexOf(_selected); set => SelectedTabPage = value >= 0 && value < TabPages.Count ? TabPages[value] : null; }
        public void BeginInit() { }
        public void EndInit() { UpdateHeaders(); }
        internal void PageAdded(XtraTabPage page)
        {
            page.Dock = DockStyle.Fill;
            page.Visible = false;
            _body.Controls.Add(page);
            if (_selected == null) SelectedTabPage = page; else UpdateHeaders();
        }
        internal void PageRemoved(XtraTabPage page)
        {
            _body.Controls.Remove(page);
            page.TabControl = null;
            if (_selected == page) { _selected = null; SelectedTabPage = TabPages.FirstOrDefault(p => p.PageVisible); }
            UpdateHeaders();
        }
        internal void UpdateHeaders()
        {
            foreach (var i in _strip.Items.Cast<ToolStripItem>().ToList()) i.Dispose();
            _strip.Items.Clear();
            foreach (var p in TabPages)
            {
                if (!p.PageVisible) continue;
                var page = p;
                var b = new ToolStripButton(p.Text, p.ImageOptions.Image) { Checked = p == _selected, ToolTipText = p.Tooltip, Enabled = p.PageEnabled };
                b.Click += (s, e) => SelectedTabPage = page;
                _strip.Items.Add(b);
            }
            _strip.Visible = _showHeader != DefaultBoolean.False && _strip.Items.Count > 0;
        }
        protected override void OnControlAdded(ControlEventArgs e)
        {
            base.OnControlAdded(e);
            if (e.Control is XtraTabPage p) { Controls.Remove(p); TabPages.Add(p); }
        }
        protected override Size DefaultSize => new Size(300, 200);
    }
}

namespace DevExpress.XtraLayout
{
    public enum ItemDragDropMode { Default, Allow, Disable }
    public enum SizeConstraintsType { Default, SupportHorzAlignment, Custom }
    public enum LayoutVisibility { Always, Never, OnlyInCustomization, OnlyInRuntime }

    public class OptionsCustomizationForm { public bool ShowPropertyGrid { get; set; } public bool ShowLayoutTreeView { get; set; } = true; }
    public class BaseLayoutItemOptionsCustomization { public ItemDragDropMode AllowDrag { get; set; } public ItemDragDropMode AllowDrop { get; set; } }

    public abstract class BaseLayoutItem : Component
    {
        public string Name { get; set; }
        public string Text { get; set; }
        public bool TextVisible { get; set; } = true;
        public LayoutVisibility Visibility { get; set; }
        public Size Size { get; set; }
        public Point Location { get; set; }
        public Utils.Padding Padding { get; set; } = new Utils.Padding(0);
        public Utils.Padding Spacing { get; set; } = new Utils.Padding(0);
        public string ParentName { get; set; }
        public LayoutControlGroup Parent { get; internal set; }
        public LayoutControl Owner { get; internal set; }
        public AppearanceObject AppearanceItemCaption { get; } = new AppearanceObject();
        public BaseLayoutItemOptionsCustomization OptionsCustomization { get; } = new BaseLayoutItemOptionsCustomization();
        public bool AllowHtmlStringInCaption { get; set; }
        public object Tag { get; set; }
    }

    /// <summary>A cell of a layout that holds one control.</summary>
    public class LayoutControlItem : BaseLayoutItem
    {
        public LayoutControlItem() { }
        public LayoutControlItem(LayoutControl layout, Control control) { Owner = layout; Control = control; }
        public Control Control { get; set; }
        public SizeConstraintsType SizeConstraintsType { get; set; }
        public Size MaxSize { get; set; }
        public Size MinSize { get; set; }
        public bool TrimClientAreaToControl { get; set; }
        public bool StartNewLine { get; set; }
        public ContentAlignment ControlAlignment { get; set; } = ContentAlignment.MiddleCenter;
        public TextLocation TextLocation { get; set; }
    }
    public enum TextLocation { Default, Top, Left, Bottom, Right }
    public class EmptySpaceItem : BaseLayoutItem { }
    public class SplitterItem : BaseLayoutItem { }

    public class LayoutGroupItemCollection : Collection<BaseLayoutItem> { public void AddRange(BaseLayoutItem[] items) { foreach (var i in items) Add(i); } }

    /// <summary>A group of layout items; collapsing hides its controls.</summary>
    public class LayoutControlGroup : BaseLayoutItem, ISupportInitialize
    {
        private bool _expanded = true;
        public LayoutGroupItemCollection Items { get; } = new LayoutGroupItemCollection();
        /// <summary>
        /// Collapsing hides only the controls of items directly in this group, and controls in
        /// nested groups stay visible; DevExpress hides the whole collapsed group. No group
        /// caption, border or expand button is drawn, so GroupBordersVisible and
        /// ExpandButtonVisible have no effect.
        /// </summary>
        public bool Expanded { get => _expanded; set { _expanded = value; foreach (var i in Items.OfType<LayoutControlItem>()) if (i.Control != null) i.Control.Visible = value; Owner?.PerformLayout(); } }
        public bool GroupBordersVisible { get; set; } = true;
        public bool ExpandButtonVisible { get; set; }
        public DefaultBoolean EnableIndentsWithoutBorders { get; set; }
        public bool AllowDrawBackground { get; set; } = true;
        public bool AllowDropGroup { get; set; }
        public LayoutControlItem AddItem(string text, Control control) { var i = new LayoutControlItem(Owner, control) { Text = text, Parent = this }; Items.Add(i); Owner?.AddControl(control); return i; }
        public LayoutControlGroup AddGroup(string text) { var g = new LayoutControlGroup { Text = text, Owner = Owner, Parent = this }; Items.Add(g); return g; }
        public void BeginInit() { }
        public void EndInit() { }
    }
    public class TabbedControlGroup : BaseLayoutItem { }

    /// <summary>Lays its items out in rows from left to right; StartNewLine starts a new row.</summary>
    public class LayoutControl : ContainerControl, ISupportInitialize
    {
        public LayoutControl() { Root = new LayoutControlGroup { Name = "Root", Owner = this }; }
        public LayoutControlGroup Root { get; set; }
        /// <summary>
        /// AllowCustomization and OptionsCustomizationForm are stored, but no customization form
        /// ever opens, unlike in DevExpress.
        /// </summary>
        public bool AllowCustomization { get; set; }
        public OptionsCustomizationForm OptionsCustomizationForm { get; } = new OptionsCustomizationForm();
        public IEnumerable<LayoutControlItem> AllItems => Walk(Root).OfType<LayoutControlItem>();
        private static IEnumerable<BaseLayoutItem> Walk(LayoutControlGroup g) { foreach (var i in g.Items) { yield return i; if (i is LayoutControlGroup sub) foreach (var x in Walk(sub)) yield return x; } }
        internal void AddControl(Control c) { if (c != null && c.Parent != this) Controls.Add(c); PerformLayout(); }
        public LayoutControlItem GetItemByControl(Control control) => AllItems.FirstOrDefault(i => i.Control == control);
        public LayoutControlItem AddItem(string text, Control control) => Root.AddItem(text, control);
        public LayoutControlItem AddItem(string text, Control control, BaseLayoutItem baseItem, Utils.InsertType insertType)
        {
            var item = new LayoutControlItem(this, control) { Text = text, Name = text };
            var group = baseItem?.Parent ?? Root;
            item.Parent = group;
            int idx = baseItem != null ? group.Items.IndexOf(baseItem) : -1;
            if (idx < 0) group.Items.Add(item);
            else group.Items.Insert(insertType == Utils.InsertType.Left || insertType == Utils.InsertType.Top ? idx : idx + 1, item);
            // Left and Top both insert before the base item, and Right and Bottom insert after it.
            // Only Bottom starts a new row, so Top leaves the item on the base item's row, where
            // DevExpress places it above.
            if (insertType == Utils.InsertType.Bottom) item.StartNewLine = true;
            AddControl(control);
            return item;
        }
        public LayoutControlGroup AddGroup(string text) => Root.AddGroup(text);
        public void BeginUpdate() => SuspendLayout();
        public void EndUpdate() => ResumeLayout(true);
        public void BeginInit() { }
        public void EndInit() { PerformLayout(); }

        /// <summary>The data of the items shown (collapsed groups left out): pivot grids, grids, charts and lists, each a table headed by its group's caption.</summary>
        List<XtraPrinting.ExportTable> ExportTables()
        {
            var tables = new List<XtraPrinting.ExportTable>();
            void Add(XtraPrinting.ExportTable t, string caption) { if (t == null) return; if (!string.IsNullOrEmpty(caption)) t.Title = caption; tables.Add(t); }
            void FromControl(Control c, string caption)
            {
                switch (c)
                {
                    case XtraPivotGrid.PivotGridControl p: Add(p.ExportTable(), caption); return;
                    case XtraGrid.GridControl g: Add(g.MainView?.GetExportTable(false), caption); return;
                    case XtraCharts.ChartControl ch: Add(ch.ExportTable(), caption); return;
                    case ListBox lb:
                        var t = new XtraPrinting.ExportTable(); t.Headers.Add(caption ?? lb.Name); t.Types.Add(typeof(string));
                        foreach (var i in lb.Items) { var x = lb.GetItemText(i); t.Values.Add(new object[] { x }); t.Texts.Add(new[] { x }); }
                        Add(t, caption); return;
                }
                foreach (Control child in c.Controls) FromControl(child, caption);
            }
            void Walk(LayoutControlGroup g)
            {
                if (!g.Expanded) return;
                foreach (var i in g.Items)
                {
                    if (i is LayoutControlGroup sub) Walk(sub);
                    else if (i is LayoutControlItem li && li.Control != null && li.Visibility != LayoutVisibility.Never && li.Visibility != LayoutVisibility.OnlyInCustomization)
                        FromControl(li.Control, string.IsNullOrEmpty(li.Text) ? g.Text : li.Text);
                }
            }
            Walk(Root);
            return tables;
        }
        XtraPrinting.DocumentContent ExportContent()
        {
            var doc = new XtraPrinting.DocumentContent();
            foreach (var t in ExportTables()) { doc.AddText(t.Title, true, 12); doc.AddTable(t); }
            return doc;
        }
        string ExportTitle => FindForm()?.Text ?? Name;

        /// <summary>
        /// These exports write only the data of pivot grids, grids, charts and list boxes found in
        /// the layout, and they leave out other editors and the item captions; DevExpress exports
        /// the layout as it looks.
        /// </summary>
        public void ExportToXlsx(string filePath) { using (var fs = File.Create(filePath)) XtraPrinting.TableWriters.WriteXlsx(ExportTables(), fs, new XtraPrinting.XlDocumentOptions()); }
        public void ExportToXls(string filePath) { using (var fs = File.Create(filePath)) XtraPrinting.TableWriters.WriteXls(ExportTables(), fs); }
        public void ExportToPdf(string filePath) => XtraPrinting.TableWriters.WritePdf(ExportContent(), filePath, new XtraPrinting.PdfDocumentOptions());
        public void ExportToText(string filePath) => File.WriteAllText(filePath, ExportContent().ToPlainText("\t"), new UTF8Encoding(false));
        public void ExportToHtml(string filePath) => File.WriteAllText(filePath, XtraPrinting.TableWriters.Html(ExportContent(), ExportTitle), new UTF8Encoding(false));
        public void ExportToMht(string filePath) => XtraPrinting.TableWriters.WriteMht(ExportContent(), filePath, ExportTitle);
        public void ExportToRtf(string filePath) => File.WriteAllText(filePath, XtraPrinting.TableWriters.Rtf(ExportContent()), Encoding.ASCII);
        public void ShowRibbonPrintPreview() => XtraPrinting.PrintHelper.ShowPreview(ExportContent(), ExportTitle);
        /// <summary>
        /// Items are placed at their controls' own sizes in simple rows, and no captions are drawn
        /// beside controls. Size, Location, Spacing, ControlAlignment, TextLocation and
        /// SizeConstraintsType are ignored, whereas DevExpress lays items out to fill the control
        /// and draws their text.
        /// </summary>
        protected override void OnLayout(LayoutEventArgs e)
        {
            base.OnLayout(e);
            int x = 0, y = 0, rowH = 0;
            foreach (var item in AllItems)
            {
                var c = item.Control;
                if (c == null || !c.Visible || c.Parent != this) continue;
                var size = c.Size;
                if (!item.MinSize.IsEmpty) size = new Size(Math.Max(size.Width, item.MinSize.Width), Math.Max(size.Height, item.MinSize.Height));
                if (!item.MaxSize.IsEmpty) size = new Size(Math.Min(size.Width, item.MaxSize.Width), Math.Min(size.Height, item.MaxSize.Height));
                if (item.StartNewLine || (x > 0 && x + size.Width > ClientSize.Width)) { x = 0; y += rowH; rowH = 0; }
                c.Bounds = new Rectangle(x + item.Padding.Left, y + item.Padding.Top, size.Width, size.Height);
                x += size.Width + item.Padding.Left + item.Padding.Right;
                rowH = Math.Max(rowH, size.Height + item.Padding.Top + item.Padding.Bottom);
            }
        }
    }
}

namespace DevExpress.XtraLayout.Utils
{
    public enum InsertType { Left, Right, Top, Bottom }
    public struct Padding
    {
        public Padding(int all) { Left = Top = Right = Bottom = all; }
        public Padding(int left, int right, int top, int bottom) { Left = left; Right = right; Top = top; Bottom = bottom; }
        public int Left { get; set; }
        public int Right { get; set; }
        public int Top { get; set; }
        public int Bottom { get; set; }
        public int All { get => Left == Right && Right == Top && Top == Bottom ? Left : -1; set { Left = Right = Top = Bottom = value; } }
    }
}

namespace DevExpress.XtraWizard
{
    public enum Direction { Forward, Backward }
    public enum WizardStyle { Wizard97, WizardAero }

    public class WizardPageChangingEventArgs : CancelEventArgs
    {
        public WizardPageChangingEventArgs(BaseWizardPage prevPage, BaseWizardPage page, Direction direction) { PrevPage = prevPage; Page = page; Direction = direction; }
        public BaseWizardPage PrevPage { get; }
        public BaseWizardPage Page { get; set; }
        public Direction Direction { get; }
    }
    public delegate void WizardPageChangingEventHandler(object sender, WizardPageChangingEventArgs e);
    public class WizardPageChangedEventArgs : EventArgs { public WizardPageChangedEventArgs(BaseWizardPage prev, BaseWizardPage page, Direction d) { PrevPage = prev; Page = page; Direction = d; } public BaseWizardPage PrevPage { get; } public BaseWizardPage Page { get; } public Direction Direction { get; } }
    public delegate void WizardPageChangedEventHandler(object sender, WizardPageChangedEventArgs e);
    public class WizardCommandButtonClickEventArgs : EventArgs { public WizardCommandButtonClickEventArgs(BaseWizardPage page) { Page = page; } public BaseWizardPage Page { get; } public bool Handled { get; set; } }
    public delegate void WizardCommandButtonClickEventHandler(object sender, WizardCommandButtonClickEventArgs e);

    public class BaseWizardPage : Panel
    {
        public BaseWizardPage() { Dock = DockStyle.Fill; }
        public bool AllowBack { get; set; } = true;
        public bool AllowNext { get; set; } = true;
        public bool AllowCancel { get; set; } = true;
        public bool AllowFinish { get; set; } = true;
        public WizardControl Owner => Parent as WizardControl ?? Parent?.Parent as WizardControl;
        internal virtual string Header => Text;
        internal virtual string SubHeader => "";
    }
    public class WizardPage : BaseWizardPage
    {
        public string DescriptionText { get; set; } = "";
        internal override string SubHeader => DescriptionText;
    }
    public class BaseWelcomeWizardPage : BaseWizardPage
    {
        protected readonly Label Body = new Label { Dock = DockStyle.Top, AutoSize = false, Height = 160, Padding = new Padding(8) };
        private readonly Label _title = new Label { Dock = DockStyle.Top, Height = 36, Font = new Font(Control.DefaultFont.FontFamily, 12f, FontStyle.Bold), Padding = new Padding(8, 8, 0, 0) };
        public BaseWelcomeWizardPage() { Controls.Add(Body); Controls.Add(_title); }
        public override string Text { get => base.Text; set { base.Text = value; _title.Text = value; } }
        public string ProceedText { get; set; } = "";
    }
    public class WelcomeWizardPage : BaseWelcomeWizardPage
    {
        private string _intro = "";
        public string IntroductionText { get => _intro; set { _intro = value ?? ""; Body.Text = _intro + Environment.NewLine + Environment.NewLine + ProceedText; } }
    }
    public class CompletionWizardPage : BaseWelcomeWizardPage
    {
        private string _finish = "";
        public CompletionWizardPage() { AllowBack = true; }
        public string FinishText { get => _finish; set { _finish = value ?? ""; Body.Text = _finish; } }
    }

    public class WizardPageCollection : Collection<BaseWizardPage>
    {
        private readonly WizardControl _owner;
        internal WizardPageCollection(WizardControl owner) { _owner = owner; }
        public void AddRange(BaseWizardPage[] pages) { foreach (var p in pages) Add(p); }
        protected override void InsertItem(int index, BaseWizardPage item) { base.InsertItem(index, item); _owner.PageAdded(item); }
    }

    /// <summary>Shows one page at a time with a header and Back/Next/Cancel/Finish buttons; page changes go through SelectedPageChanging.</summary>
    public class WizardControl : Control, ISupportInitialize
    {
        private readonly Panel _head = new Panel { Dock = DockStyle.Top, Height = 54, BackColor = SystemColors.Window };
        private readonly Label _title = new Label { Dock = DockStyle.Top, Height = 24, Font = new Font(Control.DefaultFont, FontStyle.Bold), Padding = new Padding(8, 6, 0, 0) };
        private readonly Label _desc = new Label { Dock = DockStyle.Fill, Padding = new Padding(16, 2, 0, 0) };
        private readonly FlowLayoutPanel _buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, Height = 38, FlowDirection = FlowDirection.RightToLeft, Padding = new Padding(4) };
        private readonly Panel _body = new Panel { Dock = DockStyle.Fill };
        private readonly Button _back = new Button { Text = "< Back" }, _next = new Button { Text = "Next >" }, _cancel = new Button { Text = "Cancel" };
        private BaseWizardPage _selected;
        public WizardControl()
        {
            Pages = new WizardPageCollection(this);
            _head.Controls.Add(_desc); _head.Controls.Add(_title);
            _buttons.Controls.Add(_cancel); _buttons.Controls.Add(_next); _buttons.Controls.Add(_back);
            Controls.Add(_body); Controls.Add(_buttons); Controls.Add(_head);
            _back.Click += (s, e) => SelectPrevPage();
            _next.Click += (s, e) => { if (IsLast) Finish(); else SelectNextPage(); };
            _cancel.Click += (s, e) => { var c = new CancelEventArgs(); CancelClick?.Invoke(this, c); if (!c.Cancel) FindForm()?.Close(); };
        }
        public WizardPageCollection Pages { get; }
        /// <summary>
        /// WizardStyle and Image are stored but never applied, so every page shows the same header
        /// panel and button bar, without the Aero look or the header image that DevExpress offers.
        /// </summary>
        public WizardStyle WizardStyle { get; set; }
        /// <summary>
        /// PreviousText and CancelText are never copied to the buttons, which keep the captions
        /// from their initializers; NextText and FinishText take effect only when the next page is
        /// shown.
        /// </summary>
        public string NextText { get; set; } = "Next >";
        public string PreviousText { get; set; } = "< Back";
        public string FinishText { get; set; } = "Finish";
        public string CancelText { get; set; } = "Cancel";
        public Image Image { get; set; }
        public event WizardPageChangingEventHandler SelectedPageChanging;
        public event WizardPageChangedEventHandler SelectedPageChanged;
        public event CancelEventHandler FinishClick;
        public event CancelEventHandler CancelClick;
        public event WizardCommandButtonClickEventHandler NextClick;
        public event WizardCommandButtonClickEventHandler PrevClick;
        public BaseWizardPage SelectedPage { get => _selected; set => Show(value, Direction.Forward, false); }
        public int SelectedPageIndex => _selected == null ? -1 : Pages.IndexOf(_selected);
        private bool IsLast => _selected != null && Pages.IndexOf(_selected) == Pages.Count - 1;
        public void BeginInit() { }
        public void EndInit() { if (_selected == null && Pages.Count > 0) Show(Pages[0], Direction.Forward, false); }
        internal void PageAdded(BaseWizardPage p)
        {
            p.Dock = DockStyle.Fill;
            p.Visible = false;
            if (p.Parent != _body) _body.Controls.Add(p);
            if (_selected == null) Show(p, Direction.Forward, false);
        }
        protected override void OnControlAdded(ControlEventArgs e)
        {
            base.OnControlAdded(e);
            if (e.Control is BaseWizardPage p) { Controls.Remove(p); _body.Controls.Add(p); p.Visible = p == _selected; }
        }
        public void SelectNextPage()
        {
            if (_selected == null) return;
            var c = new WizardCommandButtonClickEventArgs(_selected); NextClick?.Invoke(this, c); if (c.Handled) return;
            int i = Pages.IndexOf(_selected);
            if (i + 1 < Pages.Count) Show(Pages[i + 1], Direction.Forward, true);
        }
        public void SelectPrevPage()
        {
            if (_selected == null) return;
            var c = new WizardCommandButtonClickEventArgs(_selected); PrevClick?.Invoke(this, c); if (c.Handled) return;
            int i = Pages.IndexOf(_selected);
            if (i > 0) Show(Pages[i - 1], Direction.Backward, true);
        }
        private void Finish()
        {
            var c = new CancelEventArgs();
            FinishClick?.Invoke(this, c);
            if (!c.Cancel) { var f = FindForm(); if (f != null) { if (f.Modal) f.DialogResult = DialogResult.OK; f.Close(); } }
        }
        private void Show(BaseWizardPage page, Direction dir, bool raise)
        {
            if (page == null) return;
            var prev = _selected;
            if (raise)
            {
                var e = new WizardPageChangingEventArgs(prev, page, dir);
                SelectedPageChanging?.Invoke(this, e);
                if (e.Cancel || e.Page == null) return;
                page = e.Page;
            }
            _selected = page;
            foreach (var p in Pages) p.Visible = p == page;
            page.BringToFront();
            _title.Text = page.Header;
            _desc.Text = page.SubHeader;
            _head.Visible = !(page is BaseWelcomeWizardPage);
            bool last = IsLast;
            _back.Enabled = page.AllowBack && Pages.IndexOf(page) > 0;
            _next.Text = last ? FinishText : NextText;
            _next.Enabled = last ? page.AllowFinish : page.AllowNext;
            _cancel.Enabled = page.AllowCancel;
            if (raise || prev != page) SelectedPageChanged?.Invoke(this, new WizardPageChangedEventArgs(prev, page, dir));
        }
        protected override Size DefaultSize => new Size(500, 360);
    }
}

namespace DevExpress.XtraSplashScreen
{
    /// <summary>A borderless start-up form; commands sent to it arrive in ProcessCommand.</summary>
    public class SplashScreen : XtraEditors.XtraForm
    {
        public SplashScreen() { FormBorderStyle = FormBorderStyle.None; StartPosition = FormStartPosition.CenterScreen; ShowInTaskbar = false; TopMost = true; }
        public virtual void ProcessCommand(Enum cmd, object arg) { }
        public bool ShowMode { get; set; }
    }

    public class SplashScreenManagerProperties { public int ClosingDelay { get; set; } public bool UseFadeInEffect { get; set; } = true; public bool UseFadeOutEffect { get; set; } = true; }

    /// <summary>Shows and closes the splash form (on the calling thread).</summary>
    public class SplashScreenManager : Component
    {
        private static Form _form;
        public static SplashScreenManager Default { get; private set; } = new SplashScreenManager();
        public SplashScreenManagerProperties Properties { get; } = new SplashScreenManagerProperties();
        public static bool IsSplashFormVisible => _form != null && !_form.IsDisposed && _form.Visible;
        public Form ActiveSplashFormTypeInfo => _form;
        public static void ShowForm(Type type) => ShowForm(null, type, true, true);
        public static void ShowForm(Form parent, Type type) => ShowForm(parent, type, true, true);
        /// <summary>
        /// The parent form, both fade flags and the fade options in Properties are ignored. The
        /// form is created and shown on the calling thread, so it repaints only when that thread
        /// handles messages, whereas DevExpress runs splash forms on a thread of their own.
        /// </summary>
        public static void ShowForm(Form parent, Type type, bool useFadeIn, bool useFadeOut)
        {
            CloseFormNow();
            _form = (Form)Activator.CreateInstance(type);
            _form.Show();
            _form.Refresh();
        }
        public static void CloseForm() => CloseForm(false);
        public static void CloseForm(bool throwExceptionIfAlreadyClosed)
        {
            if (_form == null) { if (throwExceptionIfAlreadyClosed) throw new InvalidOperationException("Splash form has already been closed"); return; }
            int delay = Default.Properties.ClosingDelay;
            var f = _form;
            _form = null;
            if (delay > 0 && !f.IsDisposed)
            {
                var t = new Timer { Interval = delay };
                t.Tick += (s, e) => { t.Stop(); t.Dispose(); if (!f.IsDisposed) { f.Close(); f.Dispose(); } };
                t.Start();
            }
            else if (!f.IsDisposed) { f.Close(); f.Dispose(); }
        }
        private static void CloseFormNow() { if (_form != null && !_form.IsDisposed) { _form.Close(); _form.Dispose(); } _form = null; }
        public void SendCommand(Enum cmd, object arg) { if (_form is SplashScreen s && !s.IsDisposed) s.ProcessCommand(cmd, arg); }
        /// <summary>
        /// Both do nothing in this stub; DevExpress shows and closes a wait form here.
        /// </summary>
        public static void ShowWaitForm() { }
        public static void CloseWaitForm() { }
    }
}

namespace DevExpress.XtraVerticalGrid
{
    public class PGridOptionsBehavior { public bool AllowDynamicRowLoading { get; set; } = true; public bool UseDefaultEditorsCollection { get; set; } = true; public bool Editable { get; set; } = true; public bool ResizeRowHeaders { get; set; } = true; }
    public class PGridOptionsFind { public string FindFilterColumns { get; set; } = "*"; public bool Visible { get; set; } public bool ShowCloseButton { get; set; } = true; }
    public class PGridOptionsView { public int MinRowAutoHeight { get; set; } public bool ShowRootCategories { get; set; } = true; public bool ShowFocusedFrame { get; set; } = true; }

    /// <summary>Edits the public properties of SelectedObject (over the WinForms PropertyGrid); the row menu raises PopupMenuShowing with the row.</summary>
    public class PropertyGridControl : Control, ISupportInitialize, XtraEditors.ISearchControlClient
    {
        private readonly PropertyGrid _grid = new PropertyGrid { Dock = DockStyle.Fill, ToolbarVisible = false, HelpVisible = false };
        public PropertyGridControl()
        {
            Controls.Add(_grid);
            _grid.SelectedGridItemChanged += (s, e) => { FocusedRowChanged?.Invoke(this, EventArgs.Empty); };
            _grid.PropertyValueChanged += (s, e) => CellValueChanged?.Invoke(this, new Events.CellValueChangedEventArgs(Rows.Wrap(e.ChangedItem), e.ChangedItem?.Value));
            _grid.MouseUp += (s, e) => { if (e.Button == MouseButtons.Right) ShowRowMenu(e.Location); };
            foreach (Control c in _grid.Controls) c.MouseUp += (s, e) => { if (e.Button == MouseButtons.Right) ShowRowMenu(PointToClient(((Control)s).PointToScreen(e.Location))); };
        }
        public PropertyGrid InnerGrid => _grid;
        /// <summary>
        /// Editable and the other behavior, find and view options are stored but never passed to
        /// the inner PropertyGrid, so rows stay editable and no find panel appears, unlike in
        /// DevExpress.
        /// </summary>
        public PGridOptionsBehavior OptionsBehavior { get; } = new PGridOptionsBehavior();
        public PGridOptionsFind OptionsFind { get; } = new PGridOptionsFind();
        public PGridOptionsView OptionsView { get; } = new PGridOptionsView();
        public object SelectedObject
        {
            get => _grid.SelectedObject;
            set { _grid.SelectedObject = value; DataSourceChanged?.Invoke(this, EventArgs.Empty); }
        }
        public object[] SelectedObjects { get => _grid.SelectedObjects; set { _grid.SelectedObjects = value; DataSourceChanged?.Invoke(this, EventArgs.Empty); } }
        public Rows.RowCollectionAccessor Rows => new Rows.RowCollectionAccessor(_grid);
        public Rows.BaseRow FocusedRow => Rows.Wrap(_grid.SelectedGridItem);
        public Rows.BaseRow GetRowByFieldName(string fieldName) => Rows.Find(fieldName);
        public event EventHandler DataSourceChanged;
        public event EventHandler FocusedRowChanged;
        public event Events.PopupMenuShowingEventHandler PopupMenuShowing;
        public event Events.CellValueChangedEventHandler CellValueChanged;
        public void RetrieveFields() => _grid.Refresh();
        public void UpdateRows() => _grid.Refresh();
        public void ExpandAllRows() => _grid.ExpandAllGridItems();
        // Mono's CollapseAllGridItems walks every child of every item and never ends on object graphs that point back to themselves (a column's View).
        public void CollapseAllRows() { foreach (var r in Rows.All().Reverse().ToList()) if (r.GridItem.Expandable && r.GridItem.GridItemType != GridItemType.Category) r.GridItem.Expanded = false; }
        public void BeginInit() { }
        public void EndInit() { }
        /// <summary>
        /// Only the first row whose caption contains the text gets selected, and the search covers
        /// just rows that are expanded or under categories. No rows are hidden, whereas DevExpress
        /// filters the grid down to the matching rows, and an empty text clears nothing here.
        /// </summary>
        public void ApplyFindFilter(string text)
        {
            if (string.IsNullOrEmpty(text)) return;
            var row = Rows.All().FirstOrDefault(r => (r.Properties.Caption ?? "").IndexOf(text, StringComparison.CurrentCultureIgnoreCase) >= 0);
            if (row?.GridItem != null) row.GridItem.Select();
        }
        internal void ShowRowMenu(Point pt)
        {
            var menu = new Utils.Menu.DXPopupMenu(this);
            var e = new Events.PopupMenuShowingEventArgs(Rows.Wrap(_grid.SelectedGridItem), menu, pt);
            PopupMenuShowing?.Invoke(this, e);
            if (e.Allow && menu.Items.Count > 0) menu.ShowPopup(this, pt);
        }
        protected override Size DefaultSize => new Size(250, 300);
    }

    /// <summary>Shows the description of the focused row of a property grid.</summary>
    public class PropertyDescriptionControl : Control
    {
        private readonly Label _caption = new Label { Dock = DockStyle.Top, Height = 18, Font = new Font(Control.DefaultFont, FontStyle.Bold) };
        private readonly Label _text = new Label { Dock = DockStyle.Fill };
        private PropertyGridControl _grid;
        public PropertyDescriptionControl() { Controls.Add(_text); Controls.Add(_caption); }
        public PropertyGridControl PropertyGrid
        {
            get => _grid;
            set { _grid = value; if (value != null) { value.FocusedRowChanged += (s, e) => Show(value.InnerGrid.SelectedGridItem); } }
        }
        private void Show(GridItem item) { _caption.Text = item?.Label ?? ""; _text.Text = item?.PropertyDescriptor?.Description ?? ""; }
    }
}

namespace DevExpress.XtraVerticalGrid.Rows
{
    public class RowProperties
    {
        internal RowProperties(GridItem item) { Item = item; }
        internal GridItem Item { get; }
        public string Caption => Item?.Label;
        public string FieldName => Item?.PropertyDescriptor?.Name ?? Item?.Label;
        public object Value => Item?.Value;
        public bool ReadOnly => Item?.PropertyDescriptor?.IsReadOnly ?? true;
        public Type RowType => Item?.PropertyDescriptor?.PropertyType;
        /// <summary>
        /// RowEdit is stored but never used, so the inner PropertyGrid chooses each row's editor
        /// itself; in DevExpress, RowEdit sets the editor.
        /// </summary>
        public XtraEditors.Repository.RepositoryItem RowEdit { get; set; }
    }
    /// <summary>A row of the property grid (a property or a category), with its parent row.</summary>
    public class BaseRow
    {
        internal BaseRow(GridItem item) { GridItem = item; Properties = new RowProperties(item); }
        internal GridItem GridItem { get; }
        public RowProperties Properties { get; }
        public BaseRow ParentRow => GridItem?.Parent == null || GridItem.Parent.GridItemType == GridItemType.Root ? null : new BaseRow(GridItem.Parent);
        public IEnumerable<BaseRow> ChildRows => GridItem == null ? Enumerable.Empty<BaseRow>() : GridItem.GridItems.Cast<GridItem>().Select(g => new BaseRow(g));
        public bool Expanded { get => GridItem?.Expanded ?? false; set { if (GridItem != null && GridItem.Expandable) GridItem.Expanded = value; } }
        /// <summary>
        /// Visible is kept on each wrapper object and never reaches the grid. Every Rows call wraps
        /// the items anew, so setting it hides nothing, unlike in DevExpress.
        /// </summary>
        public bool Visible { get; set; } = true;
        public string Name => Properties.FieldName;
        public override bool Equals(object obj) => obj is BaseRow r && r.GridItem == GridItem;
        public override int GetHashCode() => GridItem?.GetHashCode() ?? 0;
    }
    public class CategoryRow : BaseRow { internal CategoryRow(GridItem i) : base(i) { } }
    public class EditorRow : BaseRow { internal EditorRow(GridItem i) : base(i) { } }

    public class RowCollectionAccessor : IEnumerable<BaseRow>
    {
        private readonly PropertyGrid _grid;
        internal RowCollectionAccessor(PropertyGrid grid) { _grid = grid; }
        /// <summary>
        /// Rows are found by climbing from the selected grid item, so with nothing selected the
        /// collection is empty even while an object is shown; in DevExpress, rows do not depend on
        /// focus.
        /// </summary>
        private GridItem Root { get { var g = _grid.SelectedGridItem; while (g?.Parent != null) g = g.Parent; return g; } }
        internal BaseRow Wrap(GridItem item) => item == null ? null : item.GridItemType == GridItemType.Category ? new CategoryRow(item) : (BaseRow)new EditorRow(item);
        internal IEnumerable<BaseRow> All()
        {
            var root = Root;
            if (root == null) yield break;
            var stack = new Stack<GridItem>(root.GridItems.Cast<GridItem>().Reverse());
            while (stack.Count > 0)
            {
                var g = stack.Pop();
                yield return Wrap(g);
                if (g.Expanded || g.GridItemType == GridItemType.Category) foreach (GridItem c in g.GridItems.Cast<GridItem>().Reverse()) stack.Push(c);
            }
        }
        internal BaseRow Find(string fieldName) => All().FirstOrDefault(r => r.Properties.FieldName == fieldName);
        public int Count => Root?.GridItems.Count ?? 0;
        public IEnumerator<BaseRow> GetEnumerator() => (Root == null ? Enumerable.Empty<BaseRow>() : Root.GridItems.Cast<GridItem>().Select(Wrap)).GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}

namespace DevExpress.XtraVerticalGrid.Events
{
    public class PopupMenuShowingEventArgs : EventArgs
    {
        public PopupMenuShowingEventArgs(Rows.BaseRow row, Utils.Menu.DXPopupMenu menu, Point point) { Row = row; Menu = menu; Point = point; }
        public Rows.BaseRow Row { get; }
        public Utils.Menu.DXPopupMenu Menu { get; }
        public Point Point { get; }
        public bool Allow { get; set; } = true;
    }
    public delegate void PopupMenuShowingEventHandler(object sender, PopupMenuShowingEventArgs e);
    public class CellValueChangedEventArgs : EventArgs { public CellValueChangedEventArgs(Rows.BaseRow row, object value) { Row = row; Value = value; } public Rows.BaseRow Row { get; } public object Value { get; } }
    public delegate void CellValueChangedEventHandler(object sender, CellValueChangedEventArgs e);
}
