// Stand-in for DevExpress.XtraEditors (forms, user controls, editors over plain WinForms controls, message box, dialogs).
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraEditors
{
    public enum ColumnFilterPopupMode { Default, Classic, Excel }
    public enum FilterCriteriaDisplayStyle { Default, Text, Visual }
    public enum FilterEditorViewMode { Visual, Text, VisualAndText, TextAndVisual }
    public enum FindMode { Default, Always, FindClick }
    public enum FindPanelBehavior { Default, Filter, Search }
    public enum LabelAutoSizeMode { Default, None, Horizontal, Vertical }
    public enum NavigatorButtonsTextLocation { None, Begin, Center, End }
    public enum ScrollUIMode { Default, Desktop, Touch, Fluent }
    public enum SplitFixedPanel { None, Panel1, Panel2 }
    public enum WaitAnimationOptions { Default, Indicator, Panel }
    public enum DateTimeFunctionsShowMode { Default, AccordingToFilterType, Always, Never }

    /// <summary>Application-wide look settings; the stand-in keeps the values.</summary>
    public static class WindowsFormsSettings
    {
        /// <summary>
        /// These settings are only stored here and nothing in this stub reads them back, so
        /// changing them alters no drawing or scaling, unlike DevExpress, where they change how its
        /// controls look and behave.
        /// </summary>
        public static DefaultBoolean AllowAutoScale { get; set; }
        public static DefaultBoolean AllowDefaultSvgImages { get; set; }
        public static bool AllowDpiScale { get; set; }
        public static ColumnFilterPopupMode ColumnFilterPopupMode { get; set; }
        public static bool DefaultAllowHtmlDraw { get; set; }
        public static Font DefaultFont { get; set; } = Control.DefaultFont;
        public static Font DefaultMenuFont { get; set; } = SystemFonts.MenuFont ?? Control.DefaultFont;
        public static FilterCriteriaDisplayStyle FilterCriteriaDisplayStyle { get; set; }
        public static PopupMenuStyle PopupMenuStyle { get; set; }
        public static ScrollUIMode ScrollUIMode { get; set; }
        public static LookAndFeel.TouchUIMode TouchUIMode { get; set; }
        public static DefaultBoolean UseAdvancedFilterEditorControl { get; set; }
        public static bool DirectXPaint { get; private set; }
        public static bool DpiAware { get; private set; }
        /// <summary>
        /// This stub only records the call and draws as before, unlike DevExpress, which switches
        /// its controls to DirectX rendering.
        /// </summary>
        public static void ForceDirectXPaint() => DirectXPaint = true;
        /// <summary>
        /// This stub only sets the flag, unlike DevExpress, which makes the process DPI-aware.
        /// </summary>
        public static void SetDPIAware() => DpiAware = true;
    }

    public class XtraBaseForm : Form
    {
        public XtraBaseForm() { Font = WindowsFormsSettings.DefaultFont; }
        /// <summary>
        /// Every form here returns the one shared default look-and-feel object, unlike DevExpress,
        /// where each form has its own LookAndFeel that can be changed apart from the default.
        /// </summary>
        public LookAndFeel.UserLookAndFeel LookAndFeel => DevExpress.LookAndFeel.UserLookAndFeel.Default;
    }

    public class FormIconOptions { public Image Image { get; set; } public Utils.Svg.SvgImage SvgImage { get; set; } public bool ShowIcon { get; set; } = true; }

    public class XtraForm : XtraBaseForm
    {
        public FormIconOptions IconOptions { get; } = new FormIconOptions();
        public bool AllowFormSkin { get; set; } = true;
        public Color FormBorderColor { get; set; }
        public AppearanceObject Appearance { get; } = new AppearanceObject();
    }

    public class XtraUserControl : UserControl
    {
        /// <summary>
        /// As on XtraBaseForm, every user control shares the default look-and-feel object instead
        /// of having its own.
        /// </summary>
        public LookAndFeel.UserLookAndFeel LookAndFeel => DevExpress.LookAndFeel.UserLookAndFeel.Default;
        public AppearanceObject Appearance { get; } = new AppearanceObject();
    }

    public class XtraScrollableControl : ScrollableControl { }

    // ---------------- editors ----------------

    /// <summary>Base of the editors: a control that hosts one WinForms editor, with EditValue and repository Properties.</summary>
    public abstract class BaseEdit : Control, ISupportInitialize
    {
        private object _editValue;
        protected BaseEdit() { SetStyle(ControlStyles.Selectable, true); }
        protected Control Inner { get; private set; }
        protected void Host(Control inner)
        {
            Inner = inner;
            inner.Dock = DockStyle.Fill;
            Controls.Add(inner);
            inner.KeyDown += (s, e) => OnKeyDown(e);
            inner.KeyUp += (s, e) => OnKeyUp(e);
            inner.KeyPress += (s, e) => OnKeyPress(e);
            inner.Click += (s, e) => OnClick(e);
            inner.DoubleClick += (s, e) => OnDoubleClick(e);
            inner.MouseDown += (s, e) => OnMouseDown(e);
            inner.MouseUp += (s, e) => OnMouseUp(e);
            inner.GotFocus += (s, e) => OnGotFocus(e);
            inner.LostFocus += (s, e) => OnLostFocus(e);
            inner.Validating += (s, e) => OnValidating(e);
            inner.TextChanged += (s, e) => OnInnerTextChanged();
        }
        public RepositoryItem Properties => PropertiesCore;
        protected abstract RepositoryItem PropertiesCore { get; }
        public event EventHandler EditValueChanged;
        public event ChangingEventHandler EditValueChanging;
        public virtual object EditValue
        {
            get => _editValue;
            set
            {
                if (Equals(_editValue, value)) return;
                var ch = new ChangingEventArgs(_editValue, value);
                EditValueChanging?.Invoke(this, ch);
                if (ch.Cancel) return;
                _editValue = value;
                _syncing = true;
                try { ShowEditValue(value); } finally { _syncing = false; }
                OnEditValueChanged();
            }
        }
        private bool _syncing;
        protected virtual void ShowEditValue(object value) { if (Inner != null) Inner.Text = Properties.GetDisplayText(value); }
        protected virtual void OnInnerTextChanged()
        {
            base.OnTextChanged(EventArgs.Empty);
            if (_syncing) return;
            var parsed = ParseText(Inner.Text);
            if (!Equals(_editValue, parsed)) { _editValue = parsed; OnEditValueChanged(); }
        }
        protected virtual object ParseText(string text) => text;
        protected virtual void OnEditValueChanged() => EditValueChanged?.Invoke(this, EventArgs.Empty);
        public override string Text
        {
            get => Inner != null ? Inner.Text : base.Text;
            set { if (Inner != null) Inner.Text = value; else base.Text = value; }
        }
        public bool ReadOnly { get => Properties.ReadOnly; set { Properties.ReadOnly = value; ApplyReadOnly(value); } }
        protected virtual void ApplyReadOnly(bool value) { if (Inner != null) Inner.Enabled = !value || Inner is TextBoxBase; if (Inner is TextBoxBase tb) tb.ReadOnly = value; }
        /// <summary>
        /// ToolTip, SuperTip, MenuManager and BorderStyle are only stored and never shown or
        /// applied, unlike DevExpress, where a tooltip appears on hover and the border style
        /// changes the editor's frame.
        /// </summary>
        public string ToolTip { get; set; }
        public SuperToolTip SuperTip { get; set; }
        public object MenuManager { get; set; }
        public BorderStyles BorderStyle { get; set; }
        public virtual void SelectAll() { (Inner as TextBoxBase)?.SelectAll(); }
        public bool IsModified { get; set; }
        /// <summary>
        /// BeginInit and EndInit are empty, so nothing is deferred between them and every property
        /// takes effect at once.
        /// </summary>
        public void BeginInit() { }
        public void EndInit() { }
        public void DoValidate() => OnValidating(new CancelEventArgs());
        protected override void OnGotFocus(EventArgs e) { base.OnGotFocus(e); if (Inner != null && !Inner.Focused) Inner.Focus(); }
        protected override Size DefaultSize => new Size(100, 20);
    }

    public delegate void ChangingEventHandler(object sender, ChangingEventArgs e);
    public class ChangingEventArgs : CancelEventArgs
    {
        public ChangingEventArgs(object oldValue, object newValue) { OldValue = oldValue; NewValue = newValue; }
        public object OldValue { get; }
        public object NewValue { get; set; }
    }

    public class TextEdit : BaseEdit
    {
        protected readonly TextBox TextBox;
        private readonly RepositoryItemTextEdit _props;
        public TextEdit() : this(new RepositoryItemTextEdit()) { }
        protected TextEdit(RepositoryItemTextEdit props)
        {
            _props = props;
            TextBox = new TextBox { BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle };
            Host(TextBox);
            props.PropertiesChanged += (s, e) => ApplyProperties();
        }
        public new RepositoryItemTextEdit Properties => _props;
        protected override RepositoryItem PropertiesCore => _props;
        protected virtual void ApplyProperties()
        {
            TextBox.UseSystemPasswordChar = _props.UseSystemPasswordChar;
            if (_props.PasswordChar != '\0') TextBox.PasswordChar = _props.PasswordChar;
            TextBox.ReadOnly = _props.ReadOnly;
            if (_props.MaxLength > 0) TextBox.MaxLength = _props.MaxLength;
            TextBox.CharacterCasing = _props.CharacterCasing;
        }
        protected override void ShowEditValue(object value) => TextBox.Text = _props.GetEditText(value);
        protected override object ParseText(string text) => _props.ParseEditText(text);
        public string SelectedText { get => TextBox.SelectedText; set => TextBox.SelectedText = value; }
        public int SelectionStart { get => TextBox.SelectionStart; set => TextBox.SelectionStart = value; }
        public int SelectionLength { get => TextBox.SelectionLength; set => TextBox.SelectionLength = value; }
        public void Select(int start, int length) => TextBox.Select(start, length);
        public void DeselectAll() => TextBox.DeselectAll();
        public void ScrollToCaret() => TextBox.ScrollToCaret();
        /// <summary>The text box inside the editor.</summary>
        public TextBox MaskBox => TextBox;
    }

    public class MemoEdit : TextEdit
    {
        public MemoEdit() : base(new RepositoryItemMemoEdit()) { TextBox.Multiline = true; TextBox.ScrollBars = ScrollBars.Both; TextBox.WordWrap = true; TextBox.AcceptsReturn = true; }
        public new RepositoryItemMemoEdit Properties => (RepositoryItemMemoEdit)base.Properties;
        public string[] Lines { get => TextBox.Lines; set => TextBox.Lines = value; }
    }

    public delegate void ButtonPressedEventHandler(object sender, ButtonPressedEventArgs e);

    /// <summary>A text box with the editor buttons of Properties.Buttons on its right side.</summary>
    public class ButtonEdit : TextEdit
    {
        private readonly FlowLayoutPanel _buttons = new FlowLayoutPanel { Dock = DockStyle.Right, AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink, WrapContents = false, Margin = Padding.Empty, Padding = Padding.Empty };
        public ButtonEdit() : this(new RepositoryItemButtonEdit()) { }
        protected ButtonEdit(RepositoryItemButtonEdit props) : base(props)
        {
            Controls.Add(_buttons);
            props.Buttons.CollectionChanged += (s, e) => BuildButtons();
            props.ButtonClick += (s, e) => ButtonClick?.Invoke(this, e);
            BuildButtons();
        }
        public new RepositoryItemButtonEdit Properties => (RepositoryItemButtonEdit)base.Properties;
        public event ButtonPressedEventHandler ButtonClick;
        public event ButtonPressedEventHandler ButtonPressed;
        protected virtual void BuildButtons()
        {
            _buttons.Controls.Clear();
            foreach (EditorButton eb in Properties.Buttons)
            {
                if (!eb.Visible) continue;
                var b = new Button { Text = eb.ButtonText, Width = eb.Width > 0 ? eb.Width : 22, Height = 20, Enabled = eb.Enabled, Margin = Padding.Empty, Tag = eb, FlatStyle = FlatStyle.System, TabStop = false };
                if (eb.ImageOptions.Image != null) { b.Image = eb.ImageOptions.Image; b.Text = ""; }
                var btn = eb;
                b.Click += (s, e) => PerformClick(btn);
                _buttons.Controls.Add(b);
            }
        }
        public void PerformClick(EditorButton button)
        {
            // In this stub ButtonPressed fires just before ButtonClick on the same completed
            // click, whereas DevExpress raises ButtonPressed when the button is pressed down and
            // ButtonClick only when the click completes.
            var e = new ButtonPressedEventArgs(button);
            ButtonPressed?.Invoke(this, e);
            Properties.RaiseButtonClick(this, e);
        }
    }

    public class ComboBoxEdit : BaseEdit
    {
        protected readonly ComboBox Combo;
        private readonly RepositoryItemComboBox _props;
        public ComboBoxEdit() : this(new RepositoryItemComboBox()) { }
        protected ComboBoxEdit(RepositoryItemComboBox props)
        {
            _props = props;
            Combo = new ComboBox { DropDownStyle = ComboBoxStyle.DropDown };
            Host(Combo);
            props.Items.CollectionChanged += (s, e) => RefreshItems();
            props.PropertiesChanged += (s, e) => Combo.DropDownStyle = props.TextEditStyle == TextEditStyles.Standard ? ComboBoxStyle.DropDown : ComboBoxStyle.DropDownList;
            Combo.SelectedIndexChanged += (s, e) => { if (!_refreshing) { SyncFromSelection(); OnSelectedIndexChanged(EventArgs.Empty); } };
        }
        private bool _refreshing;
        public new RepositoryItemComboBox Properties => _props;
        protected override RepositoryItem PropertiesCore => _props;
        protected virtual void RefreshItems()
        {
            _refreshing = true;
            try
            {
                var text = Combo.Text;
                Combo.Items.Clear();
                foreach (var i in _props.Items) Combo.Items.Add(i ?? "");
                int idx = IndexOfValue(EditValue);
                if (idx >= 0) Combo.SelectedIndex = idx; else if (Combo.DropDownStyle == ComboBoxStyle.DropDown) Combo.Text = text;
            }
            finally { _refreshing = false; }
        }
        protected virtual int IndexOfValue(object value)
        {
            if (value == null) return -1;
            for (int i = 0; i < _props.Items.Count; i++) if (Equals(_props.Items[i], value) || Equals(Convert.ToString(_props.Items[i]), Convert.ToString(value))) return i;
            return -1;
        }
        protected virtual object ValueAt(int index) => index >= 0 && index < _props.Items.Count ? _props.Items[index] : null;
        private void SyncFromSelection() { var v = ValueAt(Combo.SelectedIndex); if (Combo.SelectedIndex >= 0) base.EditValue = v; }
        protected override void ShowEditValue(object value)
        {
            int idx = IndexOfValue(value), old = Combo.SelectedIndex;
            _refreshing = true;
            try { if (idx >= 0) Combo.SelectedIndex = idx; else { Combo.SelectedIndex = -1; if (Combo.DropDownStyle == ComboBoxStyle.DropDown) Combo.Text = _props.GetDisplayText(value); } }
            finally { _refreshing = false; }
            if (old != Combo.SelectedIndex) OnSelectedIndexChanged(EventArgs.Empty);
        }
        protected override object ParseText(string text) { int idx = Combo.SelectedIndex; return idx >= 0 && ValueAt(idx) != null && Convert.ToString(ValueAt(idx)) == text ? ValueAt(idx) : (object)text; }
        public int SelectedIndex
        {
            get => Combo.SelectedIndex;
            set { if (value >= 0 && value < _props.Items.Count) EditValue = ValueAt(value); else EditValue = null; }
        }
        public object SelectedItem { get => SelectedIndex >= 0 ? ValueAt(SelectedIndex) : null; set => EditValue = value; }
        public string SelectedText { get => Combo.SelectedText; set => Combo.SelectedText = value; }
        public int SelectionStart { get => Combo.SelectionStart; set => Combo.SelectionStart = value; }
        public event EventHandler SelectedIndexChanged;
        public event EventHandler SelectedValueChanged;
        protected virtual void OnSelectedIndexChanged(EventArgs e) { SelectedIndexChanged?.Invoke(this, e); SelectedValueChanged?.Invoke(this, e); }
        public void ShowPopup() => Combo.DroppedDown = true;
        public void ClosePopup() => Combo.DroppedDown = false;
    }

    public class ImageComboBoxEdit : ComboBoxEdit
    {
        public ImageComboBoxEdit() : base(new RepositoryItemImageComboBox()) { }
        public new RepositoryItemImageComboBox Properties => (RepositoryItemImageComboBox)base.Properties;
        protected override void RefreshItems()
        {
            Combo.BeginUpdate();
            try { Combo.Items.Clear(); foreach (var i in Properties.Items) Combo.Items.Add(i is ImageComboBoxItem ic ? ic.Description : Convert.ToString(i)); }
            finally { Combo.EndUpdate(); }
            int idx = IndexOfValue(EditValue);
            if (idx >= 0) Combo.SelectedIndex = idx;
        }
        protected override int IndexOfValue(object value)
        {
            for (int i = 0; i < Properties.Items.Count; i++)
                if (Properties.Items[i] is ImageComboBoxItem ic && (Equals(ic.Value, value) || (ic.Value != null && value != null && Convert.ToString(ic.Value) == Convert.ToString(value)))) return i;
            return -1;
        }
        protected override object ValueAt(int index) => index >= 0 && index < Properties.Items.Count ? (Properties.Items[index] as ImageComboBoxItem)?.Value : null;
    }

    public class DateEdit : ButtonEdit
    {
        /// <summary>
        /// This stub has no calendar dropdown, unlike DevExpress, whose DateEdit opens a calendar
        /// to pick the date; here the date is entered only as text parsed by ParseText.
        /// </summary>
        public DateEdit() : base(new RepositoryItemDateEdit()) { }
        public new RepositoryItemDateEdit Properties => (RepositoryItemDateEdit)base.Properties;
        public DateTime DateTime { get => EditValue is DateTime d ? d : DateTime.MinValue; set => EditValue = value; }
        protected override object ParseText(string text)
        {
            if (string.IsNullOrWhiteSpace(text)) return null;
            var fmt = Properties.EditFormat.FormatString;
            if (!string.IsNullOrEmpty(fmt) && DateTime.TryParseExact(text, fmt, CultureInfo.CurrentCulture, DateTimeStyles.None, out var d1)) return d1;
            return DateTime.TryParse(text, CultureInfo.CurrentCulture, DateTimeStyles.None, out var d) ? (object)d : text;
        }
    }

    public class SpinEdit : ButtonEdit
    {
        public SpinEdit() : base(new RepositoryItemSpinEdit()) { }
        public new RepositoryItemSpinEdit Properties => (RepositoryItemSpinEdit)base.Properties;
        public decimal Value { get => EditValue == null ? 0m : Convert.ToDecimal(EditValue, CultureInfo.CurrentCulture); set => EditValue = value; }
        protected override object ParseText(string text) => decimal.TryParse(text, NumberStyles.Any, CultureInfo.CurrentCulture, out var d) ? (object)d : null;
    }

    public class CheckEdit : BaseEdit
    {
        private readonly CheckBox _box;
        private readonly RepositoryItemCheckEdit _props;
        public CheckEdit()
        {
            _props = new RepositoryItemCheckEdit();
            _box = new CheckBox { AutoSize = false };
            Host(_box);
            _props.PropertiesChanged += (s, e) => { _box.Text = _props.Caption ?? ""; _box.ThreeState = _props.AllowGrayed; _box.Appearance = System.Windows.Forms.Appearance.Normal; };
            _box.CheckStateChanged += (s, e) => OnBoxChanged();
            base.EditValue = false;
        }
        public new RepositoryItemCheckEdit Properties => _props;
        protected override RepositoryItem PropertiesCore => _props;
        private bool _inSync;
        private void OnBoxChanged()
        {
            if (_inSync) return;
            _inSync = true;
            try { base.EditValue = _box.CheckState == CheckState.Indeterminate ? null : (object)_box.Checked; } finally { _inSync = false; }
            AfterCheckChange();
        }
        private void AfterCheckChange()
        {
            if (_props.CheckStyle == CheckStyles.Radio && _box.Checked && Parent != null)
                foreach (Control c in Parent.Controls)
                    if (c != this && c is CheckEdit other && other.Properties.CheckStyle == CheckStyles.Radio && other.Properties.RadioGroupIndex == _props.RadioGroupIndex) other.Checked = false;
            CheckedChanged?.Invoke(this, EventArgs.Empty);
            CheckStateChanged?.Invoke(this, EventArgs.Empty);
        }
        protected override void ShowEditValue(object value)
        {
            if (_inSync) return;
            _inSync = true;
            try
            {
                if (value == null || value == DBNull.Value) _box.CheckState = _props.AllowGrayed ? CheckState.Indeterminate : CheckState.Unchecked;
                else _box.Checked = value is bool b ? b : Convert.ToBoolean(value, CultureInfo.InvariantCulture);
            }
            finally { _inSync = false; }
            AfterCheckChange();
        }
        protected override void OnInnerTextChanged() { }
        public bool Checked { get => _box.Checked; set => EditValue = value; }
        public CheckState CheckState { get => _box.CheckState; set { if (value == CheckState.Indeterminate) EditValue = null; else EditValue = value == CheckState.Checked; } }
        public override string Text { get => _props.Caption; set => _props.Caption = value; }
        public event EventHandler CheckedChanged;
        public event EventHandler CheckStateChanged;
        protected override Size DefaultSize => new Size(75, 19);
    }

    public class PictureEdit : BaseEdit
    {
        private readonly PictureBox _pic = new PictureBox { SizeMode = PictureBoxSizeMode.Zoom };
        private readonly RepositoryItemPictureEdit _props = new RepositoryItemPictureEdit();
        public PictureEdit() { Host(_pic); _props.PropertiesChanged += (s, e) => _pic.SizeMode = _props.SizeMode == PictureSizeMode.Stretch ? PictureBoxSizeMode.StretchImage : _props.SizeMode == PictureSizeMode.Clip ? PictureBoxSizeMode.Normal : PictureBoxSizeMode.Zoom; }
        public new RepositoryItemPictureEdit Properties => _props;
        protected override RepositoryItem PropertiesCore => _props;
        public Image Image { get => _pic.Image; set => EditValue = value; }
        protected override void ShowEditValue(object value)
        {
            if (value is Image img) _pic.Image = img;
            else if (value is byte[] bytes && bytes.Length > 0) { try { _pic.Image = Image.FromStream(new System.IO.MemoryStream(bytes)); } catch (ArgumentException) { _pic.Image = null; } }
            else _pic.Image = null;
        }
        protected override void OnInnerTextChanged() { }
    }

    public class MarqueeProgressBarControl : BaseEdit
    {
        private readonly ProgressBar _bar = new ProgressBar { Style = ProgressBarStyle.Marquee, MarqueeAnimationSpeed = 30 };
        private readonly RepositoryItemMarqueeProgressBar _props = new RepositoryItemMarqueeProgressBar();
        public MarqueeProgressBarControl() { Host(_bar); }
        public new RepositoryItemMarqueeProgressBar Properties => _props;
        protected override RepositoryItem PropertiesCore => _props;
        protected override void ShowEditValue(object value) { }
        protected override void OnInnerTextChanged() { }
    }

    public interface ISearchControlClient { void ApplyFindFilter(string text); }

    /// <summary>A search box; typing applies the text as a find filter to its Client.</summary>
    public class SearchControl : ButtonEdit
    {
        public SearchControl() : base(new RepositoryItemSearchControl())
        {
            EditValueChanged += (s, e) => (Client as ISearchControlClient)?.ApplyFindFilter(Text);
            Properties.ButtonClick += (s, e) => { if (e.Button is ClearButton) Text = ""; else (Client as ISearchControlClient)?.ApplyFindFilter(Text); };
        }
        public new RepositoryItemSearchControl Properties => (RepositoryItemSearchControl)base.Properties;
        public object Client { get => Properties.Client; set => Properties.Client = value; }
    }

    // ---------------- simple controls ----------------

    public class SimpleButtonImageOptions
    {
        private readonly Button _owner;
        internal SimpleButtonImageOptions(Button owner) { _owner = owner; }
        public Image Image { get => _owner.Image; set { _owner.Image = value; if (value != null) _owner.TextImageRelation = TextImageRelation.ImageBeforeText; } }
        /// <summary>
        /// SvgImage, SvgImageSize, Location, ImageList and ImageIndex are stored but never drawn;
        /// only Image reaches the button, unlike DevExpress, which also draws SVG and image-list
        /// images at the chosen location.
        /// </summary>
        public Utils.Svg.SvgImage SvgImage { get; set; }
        public Size SvgImageSize { get; set; }
        public ImageLocation Location { get; set; }
        public ImageList ImageList { get; set; }
        public int ImageIndex { get; set; } = -1;
    }
    public enum ImageLocation { Default, TopCenter, MiddleCenter, MiddleLeft, MiddleRight, BottomCenter }

    public class BaseButton : Button
    {
        private readonly ToolTip _tt = new ToolTip();
        private string _toolTip;
        public string ToolTip { get => _toolTip; set { _toolTip = value; _tt.SetToolTip(this, value); } }
        public SuperToolTip SuperTip { get; set; }
        public AppearanceObject Appearance { get; } = new AppearanceObject();
        public bool AllowFocus { get => GetStyle(ControlStyles.Selectable); set => SetStyle(ControlStyles.Selectable, value); }
    }

    public class SimpleButton : BaseButton
    {
        public SimpleButton() { ImageOptions = new SimpleButtonImageOptions(this); UseVisualStyleBackColor = true; }
        // Mono draws no text in a button too low for its text line, so a larger font makes the button taller.
        protected override void OnFontChanged(EventArgs e) { base.OnFontChanged(e); if (Height < Font.Height + 9) Height = Font.Height + 9; }
        public SimpleButtonImageOptions ImageOptions { get; }
        public bool AllowHtmlDraw { get; set; }
    }

    public class DropDownButton : SimpleButton { public object DropDownControl { get; set; } }

    /// <summary>A label; with AllowHtmlString, simple markup is stripped and &lt;href&gt; links raise HyperlinkClick.</summary>
    public class LabelControl : Label
    {
        private string _raw = "";
        private readonly ToolTip _tt = new ToolTip();
        private string _toolTip;
        public LabelControl() { AutoSize = true; Appearance.Changed += (s, e) => Appearance.ApplyTo(this); }
        public AppearanceObject Appearance { get; } = new AppearanceObject();
        public bool AllowHtmlString { get => _html; set { _html = value; Text = _raw; } }
        private bool _html;
        public DefaultBoolean AllowHtmlStringDefault { get; set; }
        public LabelAutoSizeMode AutoSizeMode { get => _asm; set { _asm = value; AutoSize = value == LabelAutoSizeMode.Default || value == LabelAutoSizeMode.Horizontal; FitHeight(); } }
        /// <summary>With vertical auto-size the text wraps at the current width and the height follows it.</summary>
        private void FitHeight()
        {
            if (_asm != LabelAutoSizeMode.Vertical || Width <= 0) return;
            int h = TextRenderer.MeasureText(base.Text.Length == 0 ? " " : base.Text, Font, new Size(Math.Max(1, Width - Padding.Horizontal), int.MaxValue), TextFormatFlags.WordBreak).Height + Padding.Vertical;
            if (h > 0 && h != Height) Height = h;
        }
        protected override void OnSizeChanged(EventArgs e) { base.OnSizeChanged(e); FitHeight(); }
        protected override void OnTextChanged(EventArgs e) { base.OnTextChanged(e); FitHeight(); }
        private LabelAutoSizeMode _asm;
        public new BorderStyles BorderStyle { get; set; }
        public string ToolTip { get => _toolTip; set { _toolTip = value; _tt.SetToolTip(this, value); } }
        public SuperToolTip SuperTip { get; set; }
        public ImageAlignToText ImageAlignToText { get; set; }
        public LabelControlImageOptions ImageOptions { get; } = new LabelControlImageOptions();
        public LineOrientation LineOrientation { get; set; }
        public LineStyle LineLocation { get; set; }
        public event HyperlinkClickEventHandler HyperlinkClick;
        public override string Text
        {
            get => _raw;
            set { _raw = value ?? ""; base.Text = AllowHtmlString || _raw.Contains("<href") ? StripMarkup(_raw) : _raw; }
        }
        /// <summary>
        /// With AllowHtmlString the tags are removed and the plain text is shown, unlike
        /// DevExpress, which renders formatting tags such as bold, italic and color.
        /// </summary>
        internal static string StripMarkup(string s) => Regex.Replace(s ?? "", "<[^>]+>", "").Replace("&lt;", "<").Replace("&gt;", ">").Replace("&amp;", "&");
        internal IEnumerable<KeyValuePair<string, string>> Links()
        {
            foreach (Match m in Regex.Matches(_raw ?? "", "<href\\s*=\\s*\"?([^\">]*)\"?\\s*>(.*?)</href>", RegexOptions.IgnoreCase | RegexOptions.Singleline))
                yield return new KeyValuePair<string, string>(m.Groups[1].Value, StripMarkup(m.Groups[2].Value));
        }
        protected override void OnClick(EventArgs e)
        {
            base.OnClick(e);
            var link = Links().FirstOrDefault();
            // Any click on the label raises HyperlinkClick with the first link, or with the whole
            // text for a HyperlinkLabelControl, whereas DevExpress raises it only when the click
            // lands on the link.
            if (link.Key != null || this is HyperlinkLabelControl)
                RaiseHyperlinkClick(new HyperlinkClickEventArgs(link.Key ?? base.Text, link.Value ?? base.Text));
        }
        protected void RaiseHyperlinkClick(HyperlinkClickEventArgs e) => HyperlinkClick?.Invoke(this, e);
    }
    public enum ImageAlignToText { None, LeftCenter, LeftTop, RightCenter, TopCenter, BottomCenter }
    public enum LineOrientation { Default, Horizontal, Vertical }
    public enum LineStyle { Default, Center, Bottom }
    public class LabelControlImageOptions { public Image Image { get; set; } public Utils.Svg.SvgImage SvgImage { get; set; } }

    public class HyperlinkLabelControl : LabelControl
    {
        public HyperlinkLabelControl() { Cursor = Cursors.Hand; ForeColor = Color.RoyalBlue; }
        public bool LineVisible { get; set; }
        public bool ShowLineShadow { get; set; }
    }

    public class PanelControl : Panel, ISupportInitialize
    {
        public AppearanceObject Appearance { get; } = new AppearanceObject();
        public new BorderStyles BorderStyle { get => _bs; set { _bs = value; base.BorderStyle = value == BorderStyles.NoBorder ? System.Windows.Forms.BorderStyle.None : System.Windows.Forms.BorderStyle.FixedSingle; } }
        private BorderStyles _bs;
        public void BeginInit() { }
        public void EndInit() { }
    }

    /// <summary>A panel with a caption bar showing its Text.</summary>
    public class GroupControl : PanelControl
    {
        public GroupControl() { Padding = new Padding(2, 22, 2, 2); SetStyle(ControlStyles.ResizeRedraw, true); }
        public bool ShowCaption { get; set; } = true;
        public AppearanceObject AppearanceCaption { get; } = new AppearanceObject();
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            if (!ShowCaption) return;
            var r = new Rectangle(0, 0, Width, 20);
            using (var b = new SolidBrush(SystemColors.ControlLight)) e.Graphics.FillRectangle(b, r);
            TextRenderer.DrawText(e.Graphics, Text, Font, new Rectangle(4, 0, Width - 8, 20), ForeColor, TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis);
        }
        protected override void OnTextChanged(EventArgs e) { base.OnTextChanged(e); Invalidate(); }
    }

    /// <summary>Two panels with a splitter; Horizontal = panels side by side.</summary>
    public class SplitContainerControl : SplitContainer
    {
        public SplitContainerControl() { Orientation = Orientation.Vertical; SplitterMoved += (s, e) => { if (!_applying) _pos = -1; }; }
        public bool Horizontal { get => Orientation == Orientation.Vertical; set => Orientation = value ? Orientation.Vertical : Orientation.Horizontal; }
        public new SplitFixedPanel FixedPanel { get => (SplitFixedPanel)(int)base.FixedPanel; set => base.FixedPanel = (System.Windows.Forms.FixedPanel)(int)value; }
        /// <summary>The size of the fixed panel (Panel2 when it is the fixed one, else Panel1); kept through resizes until the user moves the splitter.</summary>
        public int SplitterPosition
        {
            get => base.FixedPanel == System.Windows.Forms.FixedPanel.Panel2 ? Extent - SplitterDistance - SplitterWidth : SplitterDistance;
            set { _pos = value; ApplyPosition(); }
        }
        private int _pos = -1;
        private bool _applying;
        private int Extent => Orientation == Orientation.Vertical ? Width : Height;
        private void ApplyPosition()
        {
            if (_pos < 0) return;
            int d = base.FixedPanel == System.Windows.Forms.FixedPanel.Panel2 ? Extent - _pos - SplitterWidth : _pos;
            _applying = true;
            try { SplitterDistance = Math.Max(0, d); } catch (InvalidOperationException) { } catch (ArgumentException) { }
            finally { _applying = false; }
        }
        protected override void OnSizeChanged(EventArgs e) { base.OnSizeChanged(e); ApplyPosition(); }

        public bool IsSplitterFixed2 { get; set; }
        public SplitPanelVisibility PanelVisibility
        {
            get => _pv;
            set { _pv = value; Panel1Collapsed = value == SplitPanelVisibility.Panel2; Panel2Collapsed = value == SplitPanelVisibility.Panel1; }
        }
        private SplitPanelVisibility _pv;
        public bool Collapsed { get => Panel2Collapsed; set => Panel2Collapsed = value; }
    }
    public enum SplitPanelVisibility { Both, Panel1, Panel2 }

    public class ListBoxControl : ListBox, ISupportInitialize
    {
        public void BeginInit() { }
        public void EndInit() { }
    }

    public class CheckedListBoxItem
    {
        public CheckedListBoxItem() { }
        public CheckedListBoxItem(object value) { Value = value; }
        public CheckedListBoxItem(object value, bool isChecked) { Value = value; CheckState = isChecked ? CheckState.Checked : CheckState.Unchecked; }
        public CheckedListBoxItem(object value, string description) { Value = value; Description = description; }
        public CheckedListBoxItem(object value, string description, CheckState state) { Value = value; Description = description; CheckState = state; }
        public object Value { get; set; }
        public string Description { get; set; }
        public CheckState CheckState { get; set; }
        public override string ToString() => Description ?? Convert.ToString(Value);
    }

    public class CheckedListBoxControl : CheckedListBox, ISupportInitialize
    {
        public CheckedListBoxControl() { Items = new CheckedListBoxItemCollection(this); }
        public new CheckedListBoxItemCollection Items { get; }
        public void CheckAll() { for (int i = 0; i < base.Items.Count; i++) SetItemChecked(i, true); }
        public void UnCheckAll() { for (int i = 0; i < base.Items.Count; i++) SetItemChecked(i, false); }
        public void BeginInit() { }
        public void EndInit() { }
        internal ObjectCollection BaseItems => base.Items;
        public List<object> GetCheckedValues() { var l = new List<object>(); foreach (var o in CheckedItems) l.Add(o is CheckedListBoxItem c ? c.Value : o); return l; }
    }
    public class CheckedListBoxItemCollection : IEnumerable<object>
    {
        private readonly CheckedListBoxControl _owner;
        internal CheckedListBoxItemCollection(CheckedListBoxControl owner) { _owner = owner; }
        public int Count => _owner.BaseItems.Count;
        public object this[int index] => _owner.BaseItems[index];
        public int Add(object item) { var st = item is CheckedListBoxItem c ? c.CheckState : CheckState.Unchecked; int i = _owner.BaseItems.Add(item); _owner.SetItemCheckState(i, st); return i; }
        public int Add(object value, bool isChecked) { int i = _owner.BaseItems.Add(value); _owner.SetItemChecked(i, isChecked); return i; }
        public void AddRange(object[] items) { foreach (var i in items) Add(i); }
        public void AddRange(CheckedListBoxItem[] items) { foreach (var i in items) Add(i); }
        public void Clear() => _owner.BaseItems.Clear();
        public void Remove(object item) => _owner.BaseItems.Remove(item);
        public IEnumerator<object> GetEnumerator() { foreach (var o in _owner.BaseItems) yield return o; }
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => GetEnumerator();
    }

    // ---------------- navigator ----------------

    public class NavigatorButton
    {
        internal NavigatorButton(string hint) { Hint = hint; }
        public bool Visible { get; set; } = true;
        public bool Enabled { get; set; } = true;
        public string Hint { get; set; }
        public int ImageIndex { get; set; } = -1;
    }
    public class NavigatorButtons
    {
        public NavigatorButton First { get; } = new NavigatorButton("First");
        public NavigatorButton PrevPage { get; } = new NavigatorButton("Previous Page");
        public NavigatorButton Prev { get; } = new NavigatorButton("Previous");
        public NavigatorButton Next { get; } = new NavigatorButton("Next");
        public NavigatorButton NextPage { get; } = new NavigatorButton("Next Page");
        public NavigatorButton Last { get; } = new NavigatorButton("Last");
        public NavigatorButton Append { get; } = new NavigatorButton("Append");
        public NavigatorButton Remove { get; } = new NavigatorButton("Delete");
        public NavigatorButton Edit { get; } = new NavigatorButton("Edit");
        public NavigatorButton EndEdit { get; } = new NavigatorButton("End Edit");
        public NavigatorButton CancelEdit { get; } = new NavigatorButton("Cancel Edit");
    }
    /// <summary>A row navigator; moves the position of the BindingContext of its NavigatableControl's data.</summary>
    public class ControlNavigator : Control
    {
        public NavigatorButtons Buttons { get; } = new NavigatorButtons();
        public NavigatorButtonsTextLocation TextLocation { get; set; }
        public string TextStringFormat { get; set; } = "Record {0} of {1}";
        /// <summary>
        /// This navigator draws no buttons and never moves a record position; Buttons, TextLocation
        /// and NavigatableControl are only stored, unlike DevExpress, whose ControlNavigator shows
        /// buttons that move through its NavigatableControl's records.
        /// </summary>
        public object NavigatableControl { get; set; }
        public bool ShowToolTips { get; set; }
        protected override Size DefaultSize => new Size(200, 24);
    }

    // ---------------- message box ----------------

    public class XtraMessageBoxArgs
    {
        public XtraMessageBoxArgs() { }
        public XtraMessageBoxArgs(IWin32Window owner, string text, string caption, DialogResult[] buttons, Icon icon, int defaultButtonIndex)
        { Owner = owner; Text = text; Caption = caption; Buttons = buttons; Icon = icon; DefaultButtonIndex = defaultButtonIndex; }
        public IWin32Window Owner { get; set; }
        public string Text { get; set; }
        public string Caption { get; set; }
        public DialogResult[] Buttons { get; set; }
        public Icon Icon { get; set; }
        public Image ImageOptions { get; set; }
        public int DefaultButtonIndex { get; set; }
        public DefaultBoolean AllowHtmlText { get; set; }
        /// <summary>
        /// AutoCloseTimeout is stored but never read, so the box stays open until a button is
        /// pressed, unlike DevExpress, which closes it once the timeout passes.
        /// </summary>
        public int AutoCloseTimeout { get; set; }
        public event EventHandler<XtraMessageShowingArgs> Showing;
        internal void RaiseShowing(XtraMessageShowingArgs e) => Showing?.Invoke(this, e);
    }

    public class XtraMessageShowingArgs : EventArgs
    {
        internal XtraMessageShowingArgs(XtraMessageBoxForm form) { Form = form; }
        public XtraMessageBoxForm Form { get; }
        public List<SimpleButton> Buttons => Form.Controls.OfType<SimpleButton>().ToList();
    }

    /// <summary>The form the message box shows: icon, text and one button per result.</summary>
    public class XtraMessageBoxForm : XtraForm
    {
        internal XtraMessageBoxForm(XtraMessageBoxArgs args)
        {
            Text = args.Caption ?? "";
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MinimizeBox = false; MaximizeBox = false; ShowInTaskbar = false;
            StartPosition = args.Owner != null ? FormStartPosition.CenterParent : FormStartPosition.CenterScreen;
            string text = args.AllowHtmlText == DefaultBoolean.True ? LabelControl.StripMarkup(args.Text) : (args.Text ?? "");
            int left = 12;
            if (args.Icon != null)
            {
                Controls.Add(new PictureBox { Image = args.Icon.ToBitmap(), Location = new Point(12, 12), Size = new Size(32, 32), SizeMode = PictureBoxSizeMode.CenterImage });
                left = 56;
            }
            var label = new LabelControl { Text = text, Location = new Point(left, 14), AutoSize = false };
            // Wrapped at 560 pixels (Mono's auto-sized label does not wrap at its MaximumSize).
            var size = TextRenderer.MeasureText(text.Length == 0 ? " " : text, label.Font, new Size(560, int.MaxValue), TextFormatFlags.WordBreak);
            label.Size = size;
            Controls.Add(label);
            var results = args.Buttons == null || args.Buttons.Length == 0 ? new[] { DialogResult.OK } : args.Buttons;
            int top = Math.Max(52, 14 + size.Height + 16);
            int bw = 80, gap = 8, total = results.Length * bw + (results.Length - 1) * gap;
            int width = Math.Max(Math.Max(left + size.Width + 20, total + 24), 260);
            int x = (width - total) / 2;
            for (int i = 0; i < results.Length; i++)
            {
                var b = new SimpleButton { Text = ButtonText(results[i]), DialogResult = results[i], Location = new Point(x + i * (bw + gap), top), Size = new Size(bw, 26) };
                Controls.Add(b);
                if (i == Math.Min(Math.Max(args.DefaultButtonIndex, 0), results.Length - 1)) AcceptButton = b;
                if (results[i] == DialogResult.Cancel || results[i] == DialogResult.No && !results.Contains(DialogResult.Cancel)) CancelButton = b;
            }
            ClientSize = new Size(width, top + 26 + 12);
        }
        private static string ButtonText(DialogResult r)
        {
            switch (r) { case DialogResult.OK: return "OK"; case DialogResult.Cancel: return "Cancel"; case DialogResult.Abort: return "Abort"; case DialogResult.Retry: return "Retry"; case DialogResult.Ignore: return "Ignore"; case DialogResult.Yes: return "Yes"; case DialogResult.No: return "No"; default: return r.ToString(); }
        }
    }

    /// <summary>Shows a modal message form and returns the result of the button pressed.</summary>
    public static class XtraMessageBox
    {
        public static bool SmartTextWrap { get; set; }
        /// <summary>
        /// These global flags are never read here, so a message box strips markup only when the
        /// AllowHtmlText of its own arguments is True, unlike DevExpress, where the static
        /// AllowHtmlText sets the default for all message boxes.
        /// </summary>
        public static bool AllowHtmlText { get; set; }

        public static DialogResult Show(XtraMessageBoxArgs args)
        {
            using (var f = new XtraMessageBoxForm(args))
            {
                args.RaiseShowing(new XtraMessageShowingArgs(f));
                if (args.Owner is Form of) f.Owner = of;
                return args.Owner != null && !(args.Owner is Form) ? f.ShowDialog(args.Owner) : f.ShowDialog();
            }
        }
        public static DialogResult Show(string text) => Show(null, text, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1);
        public static DialogResult Show(string text, string caption) => Show(null, text, caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1);
        public static DialogResult Show(string text, string caption, MessageBoxButtons buttons) => Show(null, text, caption, buttons, MessageBoxIcon.None, MessageBoxDefaultButton.Button1);
        public static DialogResult Show(string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon) => Show(null, text, caption, buttons, icon, MessageBoxDefaultButton.Button1);
        public static DialogResult Show(string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon, MessageBoxDefaultButton defaultButton) => Show(null, text, caption, buttons, icon, defaultButton);
        public static DialogResult Show(IWin32Window owner, string text) => Show(owner, text, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1);
        public static DialogResult Show(IWin32Window owner, string text, string caption) => Show(owner, text, caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1);
        public static DialogResult Show(IWin32Window owner, string text, string caption, MessageBoxButtons buttons) => Show(owner, text, caption, buttons, MessageBoxIcon.None, MessageBoxDefaultButton.Button1);
        public static DialogResult Show(IWin32Window owner, string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon) => Show(owner, text, caption, buttons, icon, MessageBoxDefaultButton.Button1);
        public static DialogResult Show(IWin32Window owner, string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon, MessageBoxDefaultButton defaultButton)
        {
            int def = defaultButton == MessageBoxDefaultButton.Button2 ? 1 : defaultButton == MessageBoxDefaultButton.Button3 ? 2 : 0;
            return Show(new XtraMessageBoxArgs(owner, text, caption, MessageBoxButtonsToDialogResults(buttons), MessageBoxIconToIcon(icon), def));
        }
        public static DialogResult Show(string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon, DefaultBoolean allowHtmlText)
        {
            var a = new XtraMessageBoxArgs(null, text, caption, MessageBoxButtonsToDialogResults(buttons), MessageBoxIconToIcon(icon), 0) { AllowHtmlText = allowHtmlText };
            return Show(a);
        }
        public static DialogResult Show(IWin32Window owner, string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon, MessageBoxDefaultButton defaultButton, DefaultBoolean allowHtmlText)
        {
            int def = defaultButton == MessageBoxDefaultButton.Button2 ? 1 : defaultButton == MessageBoxDefaultButton.Button3 ? 2 : 0;
            return Show(new XtraMessageBoxArgs(owner, text, caption, MessageBoxButtonsToDialogResults(buttons), MessageBoxIconToIcon(icon), def) { AllowHtmlText = allowHtmlText });
        }

        internal static DialogResult[] MessageBoxButtonsToDialogResults(MessageBoxButtons buttons)
        {
            switch (buttons)
            {
                case MessageBoxButtons.OKCancel: return new[] { DialogResult.OK, DialogResult.Cancel };
                case MessageBoxButtons.AbortRetryIgnore: return new[] { DialogResult.Abort, DialogResult.Retry, DialogResult.Ignore };
                case MessageBoxButtons.YesNoCancel: return new[] { DialogResult.Yes, DialogResult.No, DialogResult.Cancel };
                case MessageBoxButtons.YesNo: return new[] { DialogResult.Yes, DialogResult.No };
                case MessageBoxButtons.RetryCancel: return new[] { DialogResult.Retry, DialogResult.Cancel };
                default: return new[] { DialogResult.OK };
            }
        }
        internal static Icon MessageBoxIconToIcon(MessageBoxIcon icon)
        {
            switch (icon)
            {
                case MessageBoxIcon.Error: return SystemIcons.Error;
                case MessageBoxIcon.Question: return SystemIcons.Question;
                case MessageBoxIcon.Warning: return SystemIcons.Warning;
                case MessageBoxIcon.Information: return SystemIcons.Information;
                default: return null;
            }
        }
    }

    // ---------------- dialogs ----------------

    public abstract class XtraCommonDialogBase : Component
    {
        public string Title { get; set; }
        /// <summary>
        /// DefaultViewMode is stored but never passed on, because the dialogs below show the
        /// standard system dialogs; in DevExpress it picks the starting view of the skinned file
        /// dialog.
        /// </summary>
        public Dialogs.Core.View.ViewMode DefaultViewMode { get; set; }
        public abstract DialogResult ShowDialog();
        public abstract DialogResult ShowDialog(IWin32Window owner);
    }

    public class XtraOpenFileDialog : XtraCommonDialogBase
    {
        public string FileName { get; set; } = "";
        public string[] FileNames { get; private set; } = new string[0];
        public string Filter { get; set; } = "";
        public int FilterIndex { get; set; } = 1;
        public string InitialDirectory { get; set; }
        public bool Multiselect { get; set; }
        public bool RestoreDirectory { get; set; }
        public bool CheckFileExists { get; set; } = true;
        public string DefaultExt { get; set; }
        public override DialogResult ShowDialog() => ShowDialog(null);
        public override DialogResult ShowDialog(IWin32Window owner)
        {
            using (var d = new OpenFileDialog { FileName = FileName ?? "", Filter = Filter ?? "", FilterIndex = FilterIndex, InitialDirectory = InitialDirectory ?? "", Multiselect = Multiselect, RestoreDirectory = RestoreDirectory, CheckFileExists = CheckFileExists, Title = Title ?? "", DefaultExt = DefaultExt ?? "" })
            {
                var r = owner == null ? d.ShowDialog() : d.ShowDialog(owner);
                if (r == DialogResult.OK) { FileName = d.FileName; FileNames = d.FileNames; FilterIndex = d.FilterIndex; }
                return r;
            }
        }
    }

    public class XtraSaveFileDialog : XtraCommonDialogBase
    {
        public string FileName { get; set; } = "";
        public string Filter { get; set; } = "";
        public int FilterIndex { get; set; } = 1;
        public string InitialDirectory { get; set; }
        public bool RestoreDirectory { get; set; }
        public bool CheckFileExists { get; set; }
        public bool OverwritePrompt { get; set; } = true;
        public string DefaultExt { get; set; }
        public bool AddExtension { get; set; } = true;
        public override DialogResult ShowDialog() => ShowDialog(null);
        public override DialogResult ShowDialog(IWin32Window owner)
        {
            using (var d = new SaveFileDialog { FileName = FileName ?? "", Filter = Filter ?? "", FilterIndex = FilterIndex, InitialDirectory = InitialDirectory ?? "", RestoreDirectory = RestoreDirectory, CheckFileExists = CheckFileExists, OverwritePrompt = OverwritePrompt, Title = Title ?? "", DefaultExt = DefaultExt ?? "", AddExtension = AddExtension })
            {
                var r = owner == null ? d.ShowDialog() : d.ShowDialog(owner);
                if (r == DialogResult.OK) { FileName = d.FileName; FilterIndex = d.FilterIndex; }
                return r;
            }
        }
    }

    public class XtraFolderBrowserDialog : XtraCommonDialogBase
    {
        public string Description { get; set; } = "";
        public string SelectedPath { get; set; } = "";
        public bool ShowNewFolderButton { get; set; } = true;
        /// <summary>
        /// DialogStyle is ignored and the system folder browser is always shown, unlike DevExpress,
        /// where this style chooses between its own folder dialog layouts.
        /// </summary>
        public Utils.CommonDialogs.FolderBrowserDialogStyle DialogStyle { get; set; }
        public Environment.SpecialFolder RootFolder { get; set; } = Environment.SpecialFolder.Desktop;
        public override DialogResult ShowDialog() => ShowDialog(null);
        public override DialogResult ShowDialog(IWin32Window owner)
        {
            using (var d = new FolderBrowserDialog { Description = Description ?? "", SelectedPath = SelectedPath ?? "", ShowNewFolderButton = ShowNewFolderButton, RootFolder = RootFolder })
            {
                var r = owner == null ? d.ShowDialog() : d.ShowDialog(owner);
                if (r == DialogResult.OK) SelectedPath = d.SelectedPath;
                return r;
            }
        }
    }
}

namespace DevExpress.Dialogs.Core.View
{
    public enum ViewMode { Default, Details, List, Tiles, SmallIcons, MediumIcons, LargeIcons, ExtraLargeIcons, Content }
}

namespace DevExpress.XtraEditors.Annotations
{
    public enum ScrollAnnotationKind { None, Custom, FocusedRow, SearchResult, Error, All }
}

namespace DevExpress.XtraEditors.Mask
{
    public enum MaskType { None, DateTime, DateTimeAdvancingCaret, Numeric, RegEx, Regular, Simple, Custom, TimeSpan }
}

namespace DevExpress.XtraEditors.DXErrorProvider
{
    public enum ErrorType { None, Default, Information, Warning, Critical, User1, User2 }

    /// <summary>Error marks next to controls, over the WinForms ErrorProvider.</summary>
    public class DXErrorProvider : Component, ISupportInitialize
    {
        private readonly ErrorProvider _p = new ErrorProvider { BlinkStyle = ErrorBlinkStyle.NeverBlink };
        private readonly Dictionary<Control, string> _errors = new Dictionary<Control, string>();
        private readonly Dictionary<Control, ErrorType> _types = new Dictionary<Control, ErrorType>();
        public DXErrorProvider() { }
        public DXErrorProvider(IContainer container) { container?.Add(this); }
        public DXErrorProvider(ContainerControl parent) { ContainerControl = parent; }
        public ContainerControl ContainerControl { get => _p.ContainerControl; set => _p.ContainerControl = value; }
        public void SetError(Control control, string text) => SetError(control, text, _types.TryGetValue(control, out var t) ? t : ErrorType.Default);
        public void SetError(Control control, string text, ErrorType type)
        {
            if (control == null) return;
            if (string.IsNullOrEmpty(text)) _errors.Remove(control); else _errors[control] = text;
            _types[control] = type;
            // Every error type shows the same single ErrorProvider icon, unlike DevExpress, which
            // shows a different icon for information, warning and critical errors.
            _p.SetError(control, text ?? "");
        }
        public void SetErrorType(Control control, ErrorType type) { if (control != null) _types[control] = type; }
        public string GetError(Control control) => control != null && _errors.TryGetValue(control, out var s) ? s : "";
        public ErrorType GetErrorType(Control control) => control != null && _types.TryGetValue(control, out var t) ? t : ErrorType.None;
        public bool HasErrors => _errors.Count > 0;
        public void ClearErrors() { foreach (var c in _errors.Keys.ToList()) _p.SetError(c, ""); _errors.Clear(); }
        public void BeginInit() { }
        public void EndInit() { }
        protected override void Dispose(bool disposing) { if (disposing) _p.Dispose(); base.Dispose(disposing); }
    }
}

namespace DevExpress.XtraEditors.Design
{
    /// <summary>Editor for a format condition's expression: a text box with the current expression, OK and Cancel.</summary>
    public class ConditionExpressionEditorForm : XtraForm
    {
        private readonly TextBox _text = new TextBox { Multiline = true, ScrollBars = ScrollBars.Vertical, Dock = DockStyle.Fill, AcceptsReturn = true };
        public ConditionExpressionEditorForm(object condition, object menuManager)
        {
            Text = "Expression Editor";
            Size = new Size(520, 320);
            var pnl = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, Height = 36 };
            var cancel = new SimpleButton { Text = "Cancel", DialogResult = DialogResult.Cancel };
            var ok = new SimpleButton { Text = "OK", DialogResult = DialogResult.OK };
            pnl.Controls.Add(cancel); pnl.Controls.Add(ok);
            Controls.Add(_text); Controls.Add(pnl);
            AcceptButton = ok; CancelButton = cancel;
            var p = condition?.GetType().GetProperty("Expression");
            _text.Text = p != null ? Convert.ToString(p.GetValue(condition, null)) : "";
        }
        public string Expression { get => _text.Text; set => _text.Text = value; }
    }
}
