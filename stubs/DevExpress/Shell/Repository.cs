// Stand-in for DevExpress.XtraEditors.Repository and DevExpress.XtraEditors.Controls (editor settings, editor buttons, items).
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraEditors.Controls;

namespace DevExpress.XtraEditors.Controls
{
    public enum BorderStyles { Default, NoBorder, Simple, Flat, HotFlat, UltraFlat, Style3D, Office2003 }
    public enum ButtonPredefines { Ellipsis, Glyph, Close, Right, Left, Up, Down, OK, Plus, Minus, Undo, Redo, Delete, Separator, Combo, DropDown, SpinUp, SpinDown, SpinRight, SpinLeft, Search, Clear }
    public enum CheckStyles { Standard, Radio, UserDefined, Style1, Style2 }
    public enum PictureSizeMode { Clip, Stretch, Zoom, StretchHorizontal, StretchVertical, Squeeze }
    public enum PopupMenuStyle { Default, Classic, RadialMenu }
    public enum TextEditStyles { Standard, DisableTextEditor, HideTextEditor }
    public enum FilterButtonShowMode { Default, Button, SmartTag }
    public enum ShowDropDown { SingleClick, DoubleClick, Never }

    public class EditorButtonImageOptions
    {
        public Image Image { get; set; }
        public Utils.Svg.SvgImage SvgImage { get; set; }
        public Size SvgImageSize { get; set; }
        public ImageList Images { get; set; }
        public int ImageIndex { get; set; } = -1;
        public ImageAlignToText Location { get; set; }
    }

    /// <summary>One button of a button editor.</summary>
    public class EditorButton
    {
        public EditorButton() : this(ButtonPredefines.Ellipsis) { }
        public EditorButton(ButtonPredefines kind) { Kind = kind; }
        public EditorButton(ButtonPredefines kind, string caption) : this(kind) { Caption = caption; }
        /// <summary>
        /// The four appearance arguments are accepted but never stored, so Appearance stays at its
        /// default, unlike DevExpress, whose constructor applies the given normal, hovered, pressed
        /// and disabled appearances to the button.
        /// </summary>
        public EditorButton(ButtonPredefines kind, string caption, int width, bool enabled, bool visible, bool isLeft, EditorButtonImageOptions imageOptions,
            KeyShortcut shortcut, AppearanceObject appearance, AppearanceObject appearanceHovered, AppearanceObject appearancePressed, AppearanceObject appearanceDisabled,
            string toolTip, object tag, SuperToolTip superTip, ToolTipAnchor toolTipAnchor) : this(kind, caption)
        {
            Width = width; Enabled = enabled; Visible = visible; IsLeft = isLeft;
            if (imageOptions != null) ImageOptions = imageOptions;
            Shortcut = shortcut; ToolTip = toolTip; Tag = tag; SuperTip = superTip; ToolTipAnchor = toolTipAnchor;
        }
        public ButtonPredefines Kind { get; set; }
        public string Caption { get; set; } = "";
        public int Width { get; set; } = -1;
        public bool Enabled { get; set; } = true;
        public bool Visible { get; set; } = true;
        public bool IsLeft { get; set; }
        public bool IsDefaultButton { get; set; }
        public EditorButtonImageOptions ImageOptions { get; private set; } = new EditorButtonImageOptions();
        public KeyShortcut Shortcut { get; set; }
        public string ToolTip { get; set; }
        public object Tag { get; set; }
        public SuperToolTip SuperTip { get; set; }
        public ToolTipAnchor ToolTipAnchor { get; set; }
        public AppearanceObject Appearance { get; } = new AppearanceObject();
        public int Index { get; internal set; }
        internal string ButtonText
        {
            get
            {
                if (!string.IsNullOrEmpty(Caption)) return Caption;
                switch (Kind)
                {
                    case ButtonPredefines.Ellipsis: return "…";
                    case ButtonPredefines.Combo: case ButtonPredefines.DropDown: case ButtonPredefines.Down: return "▾";
                    case ButtonPredefines.Close: case ButtonPredefines.Delete: case ButtonPredefines.Clear: return "×";
                    case ButtonPredefines.Plus: return "+";
                    case ButtonPredefines.Minus: return "−";
                    case ButtonPredefines.OK: return "✓";
                    case ButtonPredefines.Search: return "⌕";
                    case ButtonPredefines.SpinUp: case ButtonPredefines.Up: return "▴";
                    case ButtonPredefines.SpinDown: return "▾";
                    default: return "…";
                }
            }
        }
    }

    public class EditorButtonCollection : Collection<EditorButton>
    {
        public event EventHandler CollectionChanged;
        public void AddRange(EditorButton[] buttons) { foreach (var b in buttons) Add(b); }
        protected override void InsertItem(int index, EditorButton item) { base.InsertItem(index, item); Reindex(); }
        protected override void RemoveItem(int index) { base.RemoveItem(index); Reindex(); }
        protected override void ClearItems() { base.ClearItems(); Reindex(); }
        protected override void SetItem(int index, EditorButton item) { base.SetItem(index, item); Reindex(); }
        private void Reindex() { for (int i = 0; i < Count; i++) this[i].Index = i; CollectionChanged?.Invoke(this, EventArgs.Empty); }
    }

    public class ButtonPressedEventArgs : EventArgs
    {
        public ButtonPressedEventArgs(EditorButton button) { Button = button; }
        public EditorButton Button { get; }
    }

    public class ImageComboBoxItem
    {
        public ImageComboBoxItem() { }
        public ImageComboBoxItem(object value) { Value = value; Description = Convert.ToString(value); }
        public ImageComboBoxItem(string description, object value) { Description = description; Value = value; }
        public ImageComboBoxItem(string description, int imageIndex) { Description = description; Value = description; ImageIndex = imageIndex; }
        public ImageComboBoxItem(string description, object value, int imageIndex) { Description = description; Value = value; ImageIndex = imageIndex; }
        public string Description { get; set; }
        public object Value { get; set; }
        public int ImageIndex { get; set; } = -1;
        public override string ToString() => Description;
    }

    /// <summary>Items of a combo box editor; raises CollectionChanged so the editor can show them.</summary>
    public class ComboBoxItemCollection : Collection<object>
    {
        public event EventHandler CollectionChanged;
        private int _update;
        public void AddRange(object[] items) { BeginUpdate(); try { foreach (var i in items) Add(i); } finally { EndUpdate(); } }
        public void AddRange(System.Collections.ICollection items) { BeginUpdate(); try { foreach (var i in items) Add(i); } finally { EndUpdate(); } }
        public void BeginUpdate() => _update++;
        public void EndUpdate() { if (--_update <= 0) { _update = 0; Changed(); } }
        private void Changed() { if (_update == 0) CollectionChanged?.Invoke(this, EventArgs.Empty); }
        protected override void InsertItem(int index, object item) { base.InsertItem(index, item); Changed(); }
        protected override void RemoveItem(int index) { base.RemoveItem(index); Changed(); }
        protected override void ClearItems() { base.ClearItems(); Changed(); }
        protected override void SetItem(int index, object item) { base.SetItem(index, item); Changed(); }
    }

    public class ImageComboBoxItemCollection : ComboBoxItemCollection
    {
        public void Add(string description, object value, int imageIndex) => Add(new ImageComboBoxItem(description, value, imageIndex));
        public void AddEnum(Type enumType) { foreach (var v in Enum.GetValues(enumType)) Add(new ImageComboBoxItem(v.ToString(), v, -1)); }
        public void AddEnum(Type enumType, bool addEnumeratorIntegerValues) { foreach (var v in Enum.GetValues(enumType)) Add(new ImageComboBoxItem(v.ToString(), addEnumeratorIntegerValues ? (object)Convert.ToInt32(v) : v, -1)); }
        public ImageComboBoxItem GetItem(object value) { foreach (var o in this) if (o is ImageComboBoxItem i && Equals(i.Value, value)) return i; return null; }
    }
}

namespace DevExpress.XtraEditors.Repository
{
    public enum ExportMode { Default, Value, DisplayText }

    public class MaskProperties
    {
        public string EditMask { get; set; } = "";
        public Mask.MaskType MaskType { get; set; }
        public bool UseMaskAsDisplayFormat { get; set; }
        public bool SaveLiteral { get; set; } = true;
        public bool IgnoreMaskBlank { get; set; } = true;
        public char PlaceHolder { get; set; } = '_';
        public System.Globalization.CultureInfo Culture { get; set; }
    }

    /// <summary>Editor settings shared by an editor control or a grid/tree column; formats values into display text.</summary>
    public class RepositoryItem : Component, ISupportInitialize
    {
        private bool _readOnly;
        public string Name { get; set; }
        public object Tag { get; set; }
        public bool ReadOnly { get => _readOnly; set { _readOnly = value; OnPropertiesChanged(); } }
        public bool AutoHeight { get; set; } = true;
        public bool AllowFocused { get; set; } = true;
        public bool AllowMouseWheel { get; set; } = true;
        public DefaultBoolean AllowHtmlDraw { get; set; }
        public string NullText { get; set; } = "";
        public BorderStyles BorderStyle { get; set; }
        public ExportMode ExportMode { get; set; }
        public AppearanceObject Appearance { get; } = new AppearanceObject();
        public AppearanceObject AppearanceReadOnly { get; } = new AppearanceObject();
        public AppearanceObject AppearanceFocused { get; } = new AppearanceObject();
        public AppearanceObject AppearanceDisabled { get; } = new AppearanceObject();
        public FormatInfo DisplayFormat { get; } = new FormatInfo();
        public FormatInfo EditFormat { get; } = new FormatInfo();
        public virtual string EditorTypeName => GetType().Name.Replace("RepositoryItem", "");
        public event EventHandler PropertiesChanged;
        public event EventHandler EditValueChanged;
        internal void RaiseEditValueChanged(object sender) => EditValueChanged?.Invoke(sender, EventArgs.Empty);
        protected internal void OnPropertiesChanged() { if (_init == 0) PropertiesChanged?.Invoke(this, EventArgs.Empty); }
        private int _init;
        public void BeginInit() => _init++;
        public void EndInit() { if (--_init <= 0) { _init = 0; OnPropertiesChanged(); } }
        public virtual string GetDisplayText(object editValue) => GetDisplayText(DisplayFormat, editValue);
        public virtual string GetDisplayText(FormatInfo format, object editValue)
        {
            if (editValue == null || editValue == DBNull.Value) return NullText ?? "";
            return (format ?? DisplayFormat).GetDisplayText(editValue);
        }
        /// <summary>
        /// Only the name, read-only flag, null text, export mode and the string and type of both
        /// formats are copied here, unlike DevExpress, whose Assign copies the item's full
        /// settings, appearances included; Clone inherits the same gap.
        /// </summary>
        public virtual void Assign(RepositoryItem item)
        {
            if (item == null) return;
            Name = item.Name; ReadOnly = item.ReadOnly; NullText = item.NullText; ExportMode = item.ExportMode;
            DisplayFormat.FormatString = item.DisplayFormat.FormatString; DisplayFormat.FormatType = item.DisplayFormat.FormatType;
            EditFormat.FormatString = item.EditFormat.FormatString; EditFormat.FormatType = item.EditFormat.FormatType;
        }
        public virtual RepositoryItem Clone() { var r = (RepositoryItem)Activator.CreateInstance(GetType()); r.Assign(this); return r; }
        public virtual Control CreateEditor() => new TextEdit();
    }

    public class RepositoryItemCollection : Collection<RepositoryItem>
    {
        public void AddRange(RepositoryItem[] items) { foreach (var i in items) Add(i); }
        public RepositoryItem this[string name] { get { foreach (var i in this) if (i.Name == name) return i; return null; } }
        public T Add<T>() where T : RepositoryItem, new() { var t = new T(); Add(t); return t; }
    }

    public class RepositoryItemTextEdit : RepositoryItem
    {
        private bool _useSys;
        private char _pwd;
        public MaskProperties Mask { get; } = new MaskProperties();
        public string NullValuePrompt { get; set; } = "";
        public bool NullValuePromptShowForEmptyValue { get; set; }
        public bool UseSystemPasswordChar { get => _useSys; set { _useSys = value; OnPropertiesChanged(); } }
        public char PasswordChar { get => _pwd; set { _pwd = value; OnPropertiesChanged(); } }
        public DefaultBoolean AllowNullInput { get; set; }
        public int MaxLength { get; set; }
        public CharacterCasing CharacterCasing { get; set; }
        public bool UseReadOnlyAppearance { get; set; } = true;
        public HorzAlignment HAlignment { get; set; }
        public bool ValidateOnEnterKey { get; set; }
        /// <summary>Text shown while editing: EditFormat if set, else the mask's format if used as display format, else the plain value.</summary>
        public virtual string GetEditText(object value)
        {
            if (value == null || value == DBNull.Value) return "";
            if (!string.IsNullOrEmpty(EditFormat.FormatString) && EditFormat.FormatType != FormatType.None) return EditFormat.GetDisplayText(value);
            if (Mask.UseMaskAsDisplayFormat && !string.IsNullOrEmpty(Mask.EditMask) && (Mask.MaskType == XtraEditors.Mask.MaskType.Numeric || Mask.MaskType == XtraEditors.Mask.MaskType.DateTime) && value is IFormattable f)
            { try { return f.ToString(Mask.EditMask, CultureInfo.CurrentCulture); } catch (FormatException) { } }
            return Convert.ToString(value, CultureInfo.CurrentCulture);
        }
        public override string GetDisplayText(FormatInfo format, object editValue)
        {
            if (editValue != null && editValue != DBNull.Value && Mask.UseMaskAsDisplayFormat && !string.IsNullOrEmpty(Mask.EditMask) && editValue is IFormattable f && (Mask.MaskType == XtraEditors.Mask.MaskType.Numeric || Mask.MaskType == XtraEditors.Mask.MaskType.DateTime))
            { try { return f.ToString(Mask.EditMask, CultureInfo.CurrentCulture); } catch (FormatException) { } }
            return base.GetDisplayText(format, editValue);
        }
        /// <summary>Turns typed text into the edit value: numbers or dates for the matching mask kinds, the text otherwise.</summary>
        public virtual object ParseEditText(string text)
        {
            if (Mask.MaskType == XtraEditors.Mask.MaskType.Numeric)
                return decimal.TryParse(text, NumberStyles.Any, CultureInfo.CurrentCulture, out var d) ? (object)d : (string.IsNullOrEmpty(text) ? null : text);
            if (Mask.MaskType == XtraEditors.Mask.MaskType.DateTime)
                return DateTime.TryParse(text, CultureInfo.CurrentCulture, DateTimeStyles.None, out var dt) ? (object)dt : (string.IsNullOrEmpty(text) ? null : text);
            return text;
        }
        public override Control CreateEditor() => new TextEdit();
    }

    public class RepositoryItemMemoEdit : RepositoryItemTextEdit
    {
        public bool WordWrap { get; set; } = true;
        public ScrollBars ScrollBars { get; set; } = ScrollBars.Vertical;
        public bool AcceptsTab { get; set; }
        public override Control CreateEditor() => new MemoEdit();
    }

    public class RepositoryItemButtonEdit : RepositoryItemTextEdit
    {
        private TextEditStyles _style;
        public RepositoryItemButtonEdit() { Buttons.CollectionChanged += (s, e) => OnPropertiesChanged(); }
        public EditorButtonCollection Buttons { get; } = new EditorButtonCollection();
        public TextEditStyles TextEditStyle { get => _style; set { _style = value; OnPropertiesChanged(); } }
        public event ButtonPressedEventHandler ButtonClick;
        public event ButtonPressedEventHandler ButtonPressed;
        public void RaiseButtonClick(object sender, ButtonPressedEventArgs e) { ButtonPressed?.Invoke(sender, e); ButtonClick?.Invoke(sender, e); }
        public override Control CreateEditor() { var b = new ButtonEdit(); b.Properties.Assign(this); foreach (var eb in Buttons) b.Properties.Buttons.Add(eb); b.Properties.ButtonClick += (s, e) => RaiseButtonClick(s, e); return b; }
    }

    public class RepositoryItemComboBox : RepositoryItemButtonEdit
    {
        public ComboBoxItemCollection Items { get; protected set; } = new ComboBoxItemCollection();
        public int DropDownRows { get; set; } = 7;
        public bool Sorted { get; set; }
        public bool CycleOnDblClick { get; set; } = true;
        public bool ImmediatePopup { get; set; }
        public ShowDropDown ShowDropDown { get; set; }
        /// <summary>
        /// Nothing in this stub ever raises this event, unlike DevExpress, which raises it when the
        /// selected item of the combo box changes.
        /// </summary>
        public event EventHandler SelectedIndexChanged;
        public override Control CreateEditor() { var c = new ComboBoxEdit(); foreach (var i in Items) c.Properties.Items.Add(i); return c; }
    }

    public class RepositoryItemImageComboBox : RepositoryItemComboBox
    {
        public RepositoryItemImageComboBox() { base.Items = new ImageComboBoxItemCollection(); }
        public new ImageComboBoxItemCollection Items => (ImageComboBoxItemCollection)base.Items;
        public object SmallImages { get; set; }
        public object LargeImages { get; set; }
        public override string GetDisplayText(FormatInfo format, object editValue)
        {
            var item = Items.GetItem(editValue);
            return item != null ? item.Description : base.GetDisplayText(format, editValue);
        }
    }

    /// <summary>
    /// These two items inherit the combo box CreateEditor, so they create a plain ComboBoxEdit,
    /// unlike DevExpress, which creates a FontEdit and an MRUEdit.
    /// </summary>
    public class RepositoryItemFontEdit : RepositoryItemComboBox { }
    public class RepositoryItemMRUEdit : RepositoryItemComboBox { }

    public class RepositoryItemDateEdit : RepositoryItemButtonEdit
    {
        public string EditMask { get => Mask.EditMask; set => Mask.EditMask = value; }
        public DateTime MinValue { get; set; } = DateTime.MinValue;
        public DateTime MaxValue { get; set; } = DateTime.MaxValue;
        public override Control CreateEditor() => new DateEdit();
    }

    public class RepositoryItemSpinEdit : RepositoryItemButtonEdit
    {
        public bool IsFloatValue { get; set; } = true;
        public decimal MinValue { get; set; }
        public decimal MaxValue { get; set; }
        public decimal Increment { get; set; } = 1m;
        public override Control CreateEditor() => new SpinEdit();
        public override object ParseEditText(string text)
        {
            if (!decimal.TryParse(text, NumberStyles.Any, CultureInfo.CurrentCulture, out var d)) return null;
            if (MaxValue > MinValue) d = Math.Min(MaxValue, Math.Max(MinValue, d));
            return IsFloatValue ? d : Math.Round(d);
        }
    }

    public class RepositoryItemHyperLinkEdit : RepositoryItemButtonEdit
    {
        public bool SingleClick { get; set; }
        public bool StartLinkOnClickingEmptySpace { get; set; } = true;
        public string Caption { get; set; }
        public Color LinkColor { get; set; } = Color.Blue;
        /// <summary>
        /// Nothing in this stub raises OpenLink, and CreateEditor is inherited from the button
        /// edit, so it creates a ButtonEdit, unlike DevExpress, which raises the event when a link
        /// is opened and creates a HyperLinkEdit.
        /// </summary>
        public event EventHandler OpenLink;
    }

    public class RepositoryItemCheckEdit : RepositoryItem
    {
        private string _caption = "";
        private bool _allowGrayed;
        public string Caption { get => _caption; set { _caption = value ?? ""; OnPropertiesChanged(); } }
        public bool AllowGrayed { get => _allowGrayed; set { _allowGrayed = value; OnPropertiesChanged(); } }
        public CheckStyles CheckStyle { get; set; }
        public int RadioGroupIndex { get; set; } = -1;
        public object ValueChecked { get; set; } = true;
        public object ValueUnchecked { get; set; } = false;
        public object ValueGrayed { get; set; }
        public HorzAlignment GlyphAlignment { get; set; }
        public override string GetDisplayText(FormatInfo format, object editValue) => editValue is bool b ? (b ? "Checked" : "Unchecked") : base.GetDisplayText(format, editValue);
        public override Control CreateEditor() => new CheckEdit();
    }

    public class RepositoryItemPictureEdit : RepositoryItem
    {
        private PictureSizeMode _size;
        public PictureSizeMode SizeMode { get => _size; set { _size = value; OnPropertiesChanged(); } }
        public bool ShowMenu { get; set; } = true;
        public Utils.DefaultBoolean ShowZoomSubMenu { get; set; }
        public override Control CreateEditor() => new PictureEdit();
    }

    /// <summary>
    /// No CreateEditor override exists here, so the base gives a TextEdit, unlike DevExpress, which
    /// creates a MarqueeProgressBarControl for this item.
    /// </summary>
    public class RepositoryItemMarqueeProgressBar : RepositoryItem
    {
        public int MarqueeAnimationSpeed { get; set; } = 100;
        public bool ShowTitle { get; set; }
    }

    /// <summary>
    /// CreateEditor is inherited from the button edit, so this item yields a ButtonEdit, unlike
    /// DevExpress, which creates a SearchControl.
    /// </summary>
    public class RepositoryItemSearchControl : RepositoryItemButtonEdit
    {
        public object Client { get; set; }
        public bool ShowMRUButton { get; set; }
        public bool ShowClearButton { get; set; } = true;
        public bool ShowSearchButton { get; set; } = true;
        public int FindDelay { get; set; } = 1000;
    }

    public class ClearButton : EditorButton { public ClearButton() : base(ButtonPredefines.Clear) { } }
    public class SearchButton : EditorButton { public SearchButton() : base(ButtonPredefines.Search) { } }
    public class MRUButton : EditorButton { public MRUButton() : base(ButtonPredefines.DropDown) { } }
}
