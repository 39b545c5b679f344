// Stand-in for DevExpress.XtraBars.Docking and Docking2010: dock panels are captioned panels docked in the form; tabbed documents are MDI children with a tab strip.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace DevExpress.XtraBars.Docking
{
    public enum DockingStyle { Float, Top, Bottom, Left, Right, Fill }
    public enum DockVisibility { Visible, Hidden, AutoHide }

    public class DockPanelOptions { public bool AllowDockAsTabbedDocument { get; set; } = true; public bool ShowCloseButton { get; set; } = true; public bool ShowAutoHideButton { get; set; } = true; public bool ShowMaximizeButton { get; set; } = true; public bool AllowFloating { get; set; } = true; }
    public class DockPanelImageOptions { public Image Image { get; set; } public Utils.Svg.SvgImage SvgImage { get; set; } }
    public class DockingOptions { public bool ShowCaptionImage { get; set; } public bool HideImmediatelyOnAutoHide { get; set; } public bool ShowCloseButton { get; set; } = true; }

    /// <summary>The area of a dock panel that holds its controls.</summary>
    public class ControlContainer : Panel
    {
        public ControlContainer() { Dock = System.Windows.Forms.DockStyle.Fill; }
        public DockPanel Panel => Parent as DockPanel;
    }

    /// <summary>A captioned panel docked to one side of the manager's form; Visibility shows, hides or auto-hides it.</summary>
    public class DockPanel : ContainerControl
    {
        private DockingStyle _dock = DockingStyle.Left;
        private DockVisibility _visibility = DockVisibility.Visible;
        private readonly Label _caption = new Label { Dock = System.Windows.Forms.DockStyle.Top, Height = 20, TextAlign = ContentAlignment.MiddleLeft, BackColor = SystemColors.ActiveCaption, ForeColor = SystemColors.ActiveCaptionText, Padding = new Padding(4, 0, 0, 0) };
        private readonly Button _close = new Button { Text = "×", Dock = System.Windows.Forms.DockStyle.Right, Width = 20, FlatStyle = FlatStyle.Flat, TabStop = false };
        public DockPanel()
        {
            _close.FlatAppearance.BorderSize = 0;
            _caption.Controls.Add(_close);
            _close.Click += (s, e) => { var c = new DockPanelCancelEventArgs(this); ClosingPanel?.Invoke(this, c); if (!c.Cancel) { Visibility = DockVisibility.Hidden; ClosedPanel?.Invoke(this, new DockPanelEventArgs(this)); } };
            Controls.Add(_caption);
            // An auto-hidden panel here is only shrunk to its caption, and a caption click makes
            // it Visible for good. In DevExpress it moves to a tab at the form edge, slides out on
            // hover and slides back when it loses focus.
            _caption.Click += (s, e) => { if (_visibility == DockVisibility.AutoHide) Visibility = DockVisibility.Visible; };
            base.Dock = System.Windows.Forms.DockStyle.Left;
            Size = new Size(200, 200);
        }
        public DockManager DockManager { get; internal set; }
        public Guid ID { get; set; }
        public DockPanelImageOptions ImageOptions { get; } = new DockPanelImageOptions();
        public DockPanelOptions Options { get; } = new DockPanelOptions();
        public Size OriginalSize { get; set; }
        public DockingStyle SavedDock { get; set; }
        public int SavedIndex { get; set; }
        public DockPanel SavedParent { get; set; }
        public string Hint { get; set; }
        public string TabText { get; set; }
        public ControlContainer ControlContainer => Controls.OfType<ControlContainer>().FirstOrDefault();
        public new DockingStyle Dock
        {
            get => _dock;
            set
            {
                _dock = value;
                switch (value)
                {
                    case DockingStyle.Top: base.Dock = System.Windows.Forms.DockStyle.Top; break;
                    case DockingStyle.Bottom: base.Dock = System.Windows.Forms.DockStyle.Bottom; break;
                    case DockingStyle.Right: base.Dock = System.Windows.Forms.DockStyle.Right; break;
                    case DockingStyle.Fill: base.Dock = System.Windows.Forms.DockStyle.Fill; break;
                    // Float only clears WinForms docking, so the panel stays inside the form at
                    // its current location. DevExpress moves a floating panel into its own float
                    // form.
                    case DockingStyle.Float: base.Dock = System.Windows.Forms.DockStyle.None; break;
                    default: base.Dock = System.Windows.Forms.DockStyle.Left; break;
                }
            }
        }
        public override string Text { get => base.Text; set { base.Text = value; _caption.Text = value; } }
        public DockVisibility Visibility
        {
            get => _visibility;
            set
            {
                if (_visibility == value && (value == DockVisibility.Hidden || Parent != null)) return;
                _visibility = value;
                if (value == DockVisibility.Hidden) Visible = false;
                else { DockManager?.Place(this); Visible = true; Collapse(value == DockVisibility.AutoHide); }
                VisibilityChanged?.Invoke(this, new VisibilityChangedEventArgs(this, value));
            }
        }
        // An auto-hidden panel shrinks to its caption bar; a click on the caption shows it again.
        private Size _shownSize = Size.Empty;
        private void Collapse(bool collapse)
        {
            if (collapse && _shownSize.IsEmpty) { _shownSize = Size; if (_dock == DockingStyle.Top || _dock == DockingStyle.Bottom) Height = _caption.Height; else Width = _caption.Height; }
            else if (!collapse && !_shownSize.IsEmpty) { Size = _shownSize; _shownSize = Size.Empty; }
        }
        public new void Show() => Visibility = DockVisibility.Visible;
        public new void Hide() => Visibility = DockVisibility.Hidden;
        public void Close() => Visibility = DockVisibility.Hidden;
        /// <summary>
        /// Here this sets the panel Hidden, so it leaves the layout. In DevExpress it only removes
        /// an auto-hidden panel that has slid out, without the animation, and the panel stays
        /// auto-hidden.
        /// </summary>
        public void HideImmediately() => Visibility = DockVisibility.Hidden;
        public event VisibilityChangedEventHandler VisibilityChanged;
        public event DockPanelCancelEventHandler ClosingPanel;
        public event DockPanelEventHandler ClosedPanel;
        protected override void OnControlAdded(ControlEventArgs e) { base.OnControlAdded(e); _caption.SendToBack(); if (e.Control is ControlContainer cc) cc.BringToFront(); }
    }
    public delegate void VisibilityChangedEventHandler(object sender, VisibilityChangedEventArgs e);
    public class VisibilityChangedEventArgs : DockPanelEventArgs { public VisibilityChangedEventArgs(DockPanel p, DockVisibility v) : base(p) { Visibility = v; } public DockVisibility Visibility { get; } }
    public delegate void DockPanelEventHandler(object sender, DockPanelEventArgs e);
    public class DockPanelEventArgs : EventArgs { public DockPanelEventArgs(DockPanel p) { Panel = p; } public DockPanel Panel { get; } }
    public delegate void DockPanelCancelEventHandler(object sender, DockPanelCancelEventArgs e);
    public class DockPanelCancelEventArgs : CancelEventArgs { public DockPanelCancelEventArgs(DockPanel p) { Panel = p; } public DockPanel Panel { get; } }

    public class DockPanelCollection : Collection<DockPanel>
    {
        private readonly DockManager _m;
        internal DockPanelCollection(DockManager m) { _m = m; }
        public void AddRange(DockPanel[] panels) { foreach (var p in panels) Add(p); }
        public DockPanel this[string text] => this.FirstOrDefault(p => p.Text == text || p.Name == text);
        protected override void InsertItem(int index, DockPanel item) { base.InsertItem(index, item); item.DockManager = _m; }
    }

    /// <summary>Knows the form and its dock panels; shows a panel by docking it into the form.</summary>
    public class DockManager : Component, ISupportInitialize
    {
        public DockManager() { RootPanels = new DockPanelCollection(this); HiddenPanels = new DockPanelCollection(this); }
        public DockManager(IContainer container) : this() { container?.Add(this); }
        public ContainerControl Form { get; set; }
        public object MenuManager { get; set; }
        public object Images { get; set; }
        public DockingOptions DockingOptions { get; } = new DockingOptions();
        public DockPanelCollection RootPanels { get; }
        public DockPanelCollection HiddenPanels { get; }
        public List<string> TopZIndexControls { get; } = new List<string>();
        public IEnumerable<DockPanel> Panels => RootPanels.Concat(HiddenPanels).Distinct();
        public BarAndDockingController Controller { get; set; }
        public DockPanel ActivePanel { get; set; }
        public void BeginInit() { }
        public void EndInit() { foreach (var p in HiddenPanels) if (p.Visibility == DockVisibility.Hidden) p.Visible = false; }
        public DockPanel AddPanel(DockingStyle dock) { var p = new DockPanel { Dock = dock }; RootPanels.Add(p); Place(p); return p; }
        public void RemovePanel(DockPanel panel) { RootPanels.Remove(panel); HiddenPanels.Remove(panel); panel.Parent?.Controls.Remove(panel); }
        /// <summary>
        /// These bodies are empty, so nothing is deferred and each change to a panel lays out the
        /// form at once. DevExpress holds back layout updates between BeginUpdate and EndUpdate.
        /// </summary>
        public void BeginUpdate() { }
        public void EndUpdate() { }
        public void ForceInitialize() { }

        /// <summary>Adds the panel to the form (if needed) so that it docks after the top bars/ribbon and before fill controls.</summary>
        internal void Place(DockPanel p)
        {
            if (Form == null) return;
            if (p.Dock == DockingStyle.Float && p.SavedDock != DockingStyle.Float) p.Dock = p.SavedDock;
            if (p.Parent == null)
            {
                if (!p.OriginalSize.IsEmpty) p.Size = p.OriginalSize;
                Form.Controls.Add(p);
            }
            if (!RootPanels.Contains(p)) RootPanels.Add(p);
            HiddenPanels.Remove(p);
            // Docking runs from the last control to the first: keep panels after the top strips and before fill controls.
            p.BringToFront();
            foreach (Control c in Form.Controls.Cast<Control>().ToList())
                if (c.Dock == System.Windows.Forms.DockStyle.Fill || c is MdiClient) c.BringToFront();
        }
    }
}

namespace DevExpress.XtraBars.Docking2010
{
    public class BaseViewCollection : Collection<Views.BaseView> { public void AddRange(Views.BaseView[] views) { foreach (var v in views) Add(v); } }

    /// <summary>Shows MDI children of its form through its view (tabs).</summary>
    public class DocumentManager : Component, ISupportInitialize
    {
        private Views.BaseView _view;
        public DocumentManager() { }
        public DocumentManager(IContainer container) { container?.Add(this); }
        private Form _mdiParent;
        // Every MDI child the form shows becomes a document of the view, as the manager does with the children of its MdiParent.
        public Form MdiParent { get => _mdiParent; set { _mdiParent = value; if (value != null) value.MdiChildActivate += (s, e) => { var c = value.ActiveMdiChild; if (c != null && c.Visible && _view != null && !_view.Documents.Any(d => d.Control == c)) _view.AddDocument(c); }; } }
        public ContainerControl ContainerControl { get; set; }
        public object MenuManager { get; set; }
        public Views.BaseView View { get => _view; set { _view = value; if (value != null) value.Manager = this; } }
        public BaseViewCollection ViewCollection { get; } = new BaseViewCollection();
        public void BeginInit() { }
        public void EndInit() { foreach (var v in ViewCollection) v.Manager = this; }
    }
}

namespace DevExpress.XtraBars.Docking2010.Views
{
    /// <summary>One shown window of a document view.</summary>
    public class BaseDocument
    {
        private Image _image;
        private string _caption;
        internal BaseDocument(BaseView view, Control control) { View = view; Control = control; _caption = control?.Text; }
        public BaseView View { get; }
        public Control Control { get; }
        public Form Form => Control as Form;
        public Image Image { get => _image; set { _image = value; View.UpdateTabs(); } }
        public string Caption { get => string.IsNullOrEmpty(_caption) ? Control?.Text : _caption; set { _caption = value; View.UpdateTabs(); } }
        public object Tag { get; set; }
        public bool IsVisible => Control != null && Control.Visible;
    }

    public class BaseView : Component, ISupportInitialize
    {
        public BaseView() { }
        public BaseView(IContainer container) { container?.Add(this); }
        public DocumentManager Manager { get; internal set; }
        public List<BaseDocument> Documents { get; } = new List<BaseDocument>();
        public BaseDocument ActiveDocument => Documents.FirstOrDefault(d => Manager?.MdiParent?.ActiveMdiChild == d.Control);
        public void BeginInit() { }
        public void EndInit() { }
        internal virtual void UpdateTabs() { }

        /// <summary>Makes the form an MDI child of the manager's form and shows it as a document.</summary>
        public BaseDocument AddDocument(Control control)
        {
            var existing = Documents.FirstOrDefault(d => d.Control == control);
            if (existing != null) return existing;
            var doc = new BaseDocument(this, control);
            Documents.Add(doc);
            if (control is Form f)
            {
                var parent = Manager?.MdiParent;
                if (parent != null && parent.IsMdiContainer && f.MdiParent == null) f.MdiParent = parent;
                if (f.MdiParent != null) f.WindowState = FormWindowState.Maximized;
                f.TextChanged += (s, e) => UpdateTabs();
                f.Activated += (s, e) => UpdateTabs();
                f.VisibleChanged += (s, e) => { if (!f.Visible && Documents.Remove(doc)) UpdateTabs(); };
                f.FormClosed += (s, e) => { Documents.Remove(doc); UpdateTabs(); DocumentClosed?.Invoke(this, new DocumentEventArgs(doc)); };
            }
            DocumentAdded?.Invoke(this, new DocumentEventArgs(doc));
            UpdateTabs();
            return doc;
        }
        public BaseDocument AddDocument(Control control, string caption) { var d = AddDocument(control); d.Caption = caption; return d; }
        public void ActivateDocument(Control control) { if (control is Form f) f.Activate(); else control?.Focus(); }
        public event DocumentEventHandler DocumentAdded;
        public event DocumentEventHandler DocumentClosed;
    }
    public delegate void DocumentEventHandler(object sender, DocumentEventArgs e);
    public class DocumentEventArgs : EventArgs { public DocumentEventArgs(BaseDocument d) { Document = d; } public BaseDocument Document { get; } }
}

namespace DevExpress.XtraBars.Docking2010.Views.Tabbed
{
    /// <summary>
    /// Nothing here creates this type, because BaseView.AddDocument builds plain BaseDocument
    /// objects even for a TabbedView. A cast of a TabbedView document to Document therefore fails,
    /// while DevExpress's TabbedView holds Document objects.
    /// </summary>
    public class Document : BaseDocument { internal Document(BaseView v, Control c) : base(v, c) { } }

    /// <summary>Documents as tabs: a strip docked at the top of the MDI area with one button per document; a click activates it.</summary>
    public class TabbedView : BaseView
    {
        private ToolStrip _tabs;
        public TabbedView() { }
        public TabbedView(IContainer container) : base(container) { }
        internal override void UpdateTabs()
        {
            var parent = Manager?.MdiParent;
            if (parent == null || parent.IsDisposed) return;
            if (_tabs == null || _tabs.IsDisposed)
            {
                _tabs = new ToolStrip { Dock = DockStyle.Top, GripStyle = ToolStripGripStyle.Hidden, Name = "TabbedViewHeader" };
                parent.Controls.Add(_tabs);
                _tabs.BringToFront();
                foreach (Control c in parent.Controls.Cast<Control>().ToList()) if (c is MdiClient || c.Dock == DockStyle.Fill) c.BringToFront();
            }
            foreach (var i in _tabs.Items.Cast<ToolStripItem>().ToList()) i.Dispose();
            _tabs.Items.Clear();
            foreach (var d in Documents)
            {
                var doc = d;
                // Each tab is a plain ToolStripButton that only activates its document on click.
                // It has no close button, and tabs cannot be dragged or reordered as DevExpress
                // document tabs can.
                var b = new ToolStripButton(d.Caption, d.Image) { Checked = parent.ActiveMdiChild == d.Control };
                b.Click += (s, e) => ActivateDocument(doc.Control);
                _tabs.Items.Add(b);
            }
            _tabs.Visible = Documents.Count > 0;
        }
    }
}
