// Stand-in for DevExpress.Utils (appearance, formats, tooltips, image collections, menus, MVVM registration) over plain WinForms.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;

namespace DevExpress.Utils
{
    public enum DefaultBoolean { True, False, Default }
    public enum HorzAlignment { Default, Near, Center, Far }
    public enum VertAlignment { Default, Top, Center, Bottom }
    public enum WordWrap { Default, Wrap, NoWrap }
    public enum Trimming { Default, None, Character, Word, EllipsisCharacter, EllipsisWord, EllipsisPath }
    public enum FormatType { None, Numeric, DateTime, Custom }
    public enum ToolTipAnchor { Default, Object, Cursor }
    public enum EditorShowMode { Default, MouseDown, MouseUp, Click, MouseDownFocused }

    public class TextOptions
    {
        public HorzAlignment HAlignment { get; set; }
        public VertAlignment VAlignment { get; set; }
        public WordWrap WordWrap { get; set; }
        public Trimming Trimming { get; set; }
    }

    public class AppearanceOptions
    {
        public bool UseFont { get; set; }
        public bool UseForeColor { get; set; }
        public bool UseBackColor { get; set; }
        public bool UseBorderColor { get; set; }
        public bool UseTextOptions { get; set; }
        public bool UseImage { get; set; }
    }

    /// <summary>Colours, font and text layout of one visual element.</summary>
    public class AppearanceObject
    {
        private Font _font;
        private Color _foreColor = Color.Empty, _backColor = Color.Empty;
        public event EventHandler Changed;
        public AppearanceOptions Options { get; } = new AppearanceOptions();
        public TextOptions TextOptions { get; } = new TextOptions();
        public Font Font { get => _font ?? Control.DefaultFont; set { _font = value; Options.UseFont = value != null; OnChanged(); } }
        public Color ForeColor { get => _foreColor; set { _foreColor = value; Options.UseForeColor = !value.IsEmpty; OnChanged(); } }
        public Color BackColor { get => _backColor; set { _backColor = value; Options.UseBackColor = !value.IsEmpty; OnChanged(); } }
        public Color BackColor2 { get; set; }
        public Color BorderColor { get; set; }
        public Image Image { get; set; }
        /// <summary>
        /// Reset clears only the font and the two colours. Options, TextOptions, BackColor2,
        /// BorderColor and Image keep their values, and Changed is not raised. In DevExpress, Reset
        /// returns all of the appearance's settings to their defaults.
        /// </summary>
        public void Reset() { _font = null; _foreColor = Color.Empty; _backColor = Color.Empty; }
        /// <summary>
        /// Assign copies the font, the two colours and the text options. It leaves the Options
        /// flags, BackColor2, BorderColor and Image unchanged and raises no Changed. DevExpress
        /// copies every appearance setting, the Use flags included.
        /// </summary>
        public void Assign(AppearanceObject other)
        {
            if (other == null) return;
            _font = other._font; _foreColor = other._foreColor; _backColor = other._backColor;
            TextOptions.HAlignment = other.TextOptions.HAlignment; TextOptions.VAlignment = other.TextOptions.VAlignment;
            TextOptions.WordWrap = other.TextOptions.WordWrap; TextOptions.Trimming = other.TextOptions.Trimming;
        }
        /// <summary>Applies the colours and font set here to a WinForms control.</summary>
        public void ApplyTo(Control c)
        {
            if (c == null) return;
            if (_font != null) c.Font = _font;
            if (!_foreColor.IsEmpty) c.ForeColor = _foreColor;
            if (!_backColor.IsEmpty) c.BackColor = _backColor;
        }
        protected void OnChanged() => Changed?.Invoke(this, EventArgs.Empty);
    }

    public class SerializableAppearanceObject : AppearanceObject { }

    /// <summary>Format string and kind used to turn a value into display text.</summary>
    public class FormatInfo
    {
        public string FormatString { get; set; } = "";
        public FormatType FormatType { get; set; }
        public IFormatProvider Format { get; set; }
        public string GetDisplayText(object val)
        {
            if (val == null || val == DBNull.Value) return "";
            if (FormatType == FormatType.None || string.IsNullOrEmpty(FormatString)) return Convert.ToString(val);
            string fmt = FormatString.Contains("{") ? FormatString : "{0:" + FormatString + "}";
            try { return string.Format(Format, fmt, val); } catch (FormatException) { return Convert.ToString(val); }
        }
    }

    public abstract class BaseToolTipItem { }
    public class ToolTipItem : BaseToolTipItem { public string Text { get; set; } public Image Image { get; set; } }
    public class ToolTipTitleItem : ToolTipItem { }
    public class ToolTipSeparatorItem : BaseToolTipItem { }
    public class ToolTipItemCollection : List<BaseToolTipItem>
    {
        public ToolTipItem Add(string text) { var i = new ToolTipItem { Text = text }; Add(i); return i; }
        public void AddRange(BaseToolTipItem[] items) => base.AddRange(items);
    }
    /// <summary>A tooltip made of several text items; its text is the items' texts, one a line.</summary>
    public class SuperToolTip
    {
        public ToolTipItemCollection Items { get; } = new ToolTipItemCollection();
        public override string ToString()
        {
            var parts = new List<string>();
            foreach (var i in Items) if (i is ToolTipItem t && !string.IsNullOrEmpty(t.Text)) parts.Add(t.Text);
            return string.Join(Environment.NewLine, parts);
        }
    }

    public class KeyShortcut
    {
        public KeyShortcut(Keys key) { Key = key; }
        public Keys Key { get; }
        public static readonly KeyShortcut Empty = new KeyShortcut(Keys.None);
        public override string ToString() => Key == Keys.None ? "" : new KeysConverter().ConvertToString(Key);
    }

    public class DXMouseEventArgs : MouseEventArgs
    {
        public DXMouseEventArgs(MouseButtons button, int clicks, int x, int y, int delta) : base(button, clicks, x, y, delta) { }
        public bool Handled { get; set; }
        public static DXMouseEventArgs GetMouseArgs(MouseEventArgs e) => e as DXMouseEventArgs ?? new DXMouseEventArgs(e.Button, e.Clicks, e.X, e.Y, e.Delta);
    }

    public class HyperlinkInfo { public string NavigateUri { get; set; } public string Text { get; set; } }

    public class HyperlinkClickEventArgs : EventArgs
    {
        public HyperlinkClickEventArgs() { }
        public HyperlinkClickEventArgs(string link, string text) { Link = link; Text = text; Hyperlink = new HyperlinkInfo { NavigateUri = link, Text = text }; }
        public bool Handled { get; set; }
        public string Link { get; set; }
        public string Text { get; set; }
        public HyperlinkInfo Hyperlink { get; set; } = new HyperlinkInfo();
        public MouseEventArgs MouseArgs { get; set; }
    }
    public delegate void HyperlinkClickEventHandler(object sender, HyperlinkClickEventArgs e);

    /// <summary>Image list with keys; also used where an image source is expected.</summary>
    public class ImageCollection : Component, ISupportInitialize
    {
        public ImageCollection() { }
        public ImageCollection(IContainer container) { container?.Add(this); }
        public ImageCollection(bool isDpiAware) { IsDpiAware = isDpiAware; }
        public bool IsDpiAware { get; set; }
        private readonly ImageList _list = new ImageList { ColorDepth = ColorDepth.Depth32Bit };
        public ImageList.ImageCollection Images => _list.Images;
        public Size ImageSize { get => _list.ImageSize; set => _list.ImageSize = value; }
        ImageCollectionStreamer _stream;
        /// <summary>Set (as the designer does from its resources), it replaces the images with the streamer's.</summary>
        public ImageCollectionStreamer ImageStream
        {
            get => _stream;
            set { _stream = value; if (value == null) return; _list.Images.Clear(); foreach (var i in value.Images) _list.Images.Add(i); }
        }
        public ImageList ImageList => _list;
        public void AddImage(Image image) { if (image != null) _list.Images.Add(image); }
        public void AddImage(Image image, string key) { if (image != null) _list.Images.Add(key, image); }
        public int Count => _list.Images.Count;
        public Image this[int index] => index >= 0 && index < _list.Images.Count ? _list.Images[index] : null;
        public void BeginInit() { }
        public void EndInit() { }
    }
    /// <summary>The images of an image collection as stored in resources: repeated [Int32 little-endian length][image file bytes].</summary>
    [TypeConverter(typeof(ImageCollectionStreamerConverter))]
    public class ImageCollectionStreamer
    {
        public ImageCollectionStreamer() { }
        public ImageCollectionStreamer(object owner) { if (owner is ImageCollection c) foreach (Image i in c.Images) Images.Add(i); }
        public List<Image> Images { get; } = new List<Image>();
        public static ImageCollectionStreamer FromBytes(byte[] data)
        {
            var s = new ImageCollectionStreamer();
            using (var r = new BinaryReader(new MemoryStream(data ?? new byte[0])))
                while (r.BaseStream.Length - r.BaseStream.Position >= 4)
                {
                    int len = r.ReadInt32();
                    if (len < 0 || len > r.BaseStream.Length - r.BaseStream.Position) throw new InvalidDataException("The image stream is damaged.");
                    using (var img = Image.FromStream(new MemoryStream(r.ReadBytes(len)))) s.Images.Add(new Bitmap(img));
                }
            return s;
        }
        public byte[] ToBytes()
        {
            var ms = new MemoryStream();
            using (var w = new BinaryWriter(ms))
                foreach (var i in Images)
                {
                    var one = new MemoryStream();
                    i.Save(one, System.Drawing.Imaging.ImageFormat.Png);
                    w.Write((int)one.Length); w.Write(one.ToArray());
                }
            return ms.ToArray();
        }
    }
    public class ImageCollectionStreamerConverter : TypeConverter
    {
        public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType) => sourceType == typeof(byte[]) || base.CanConvertFrom(context, sourceType);
        public override bool CanConvertTo(ITypeDescriptorContext context, Type destinationType) => destinationType == typeof(byte[]) || base.CanConvertTo(context, destinationType);
        public override object ConvertFrom(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value) =>
            value is byte[] b ? ImageCollectionStreamer.FromBytes(b) : base.ConvertFrom(context, culture, value);
        public override object ConvertTo(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value, Type destinationType) =>
            destinationType == typeof(byte[]) && value is ImageCollectionStreamer s ? s.ToBytes() : base.ConvertTo(context, culture, value, destinationType);
    }

    public class SharedImageCollection : Component, ISupportInitialize
    {
        public SharedImageCollection() { }
        public SharedImageCollection(IContainer container) { container?.Add(this); }
        public ImageCollection ImageSource { get; set; } = new ImageCollection();
        public Control ParentControl { get; set; }
        public void BeginInit() { }
        public void EndInit() { }
    }

    /// <summary>Named vector images; a name is added with the address it was taken from.</summary>
    public class SvgImageCollection : Component, ISupportInitialize, IEnumerable
    {
        public SvgImageCollection() { }
        public SvgImageCollection(IContainer container) { container?.Add(this); }
        private readonly List<KeyValuePair<string, Svg.SvgImage>> _items = new List<KeyValuePair<string, Svg.SvgImage>>();
        public Size ImageSize { get; set; } = new Size(16, 16);
        /// <summary>
        /// The uri is ignored: the entry gets an SvgImage that holds only the name. DevExpress
        /// loads the vector image from that resource address.
        /// </summary>
        public void Add(string name, string uri) => _items.Add(new KeyValuePair<string, Svg.SvgImage>(name, new Svg.SvgImage(name)));
        public void Add(string name, Svg.SvgImage image) => _items.Add(new KeyValuePair<string, Svg.SvgImage>(name, image));
        public int Count => _items.Count;
        public Svg.SvgImage this[int index] => _items[index].Value;
        public Svg.SvgImage this[string name] { get { foreach (var kv in _items) if (kv.Key == name) return kv.Value; return null; } }
        public Image GetImage(int index) => index >= 0 && index < _items.Count ? _items[index].Value.Render(ImageSize) : null;
        public IEnumerator GetEnumerator() => _items.Select(kv => kv.Value).GetEnumerator();
        public void BeginInit() { }
        public void EndInit() { }
    }

    /// <summary>Placeholder for the skin's image set (the code only passes it around).</summary>
    public class Images { }

    public static class PlacementHelper
    {
        /// <summary>Places a rectangle of the given size inside bounds at the given alignment.</summary>
        public static Rectangle Arrange(Size size, Rectangle bounds, ContentAlignment alignment)
        {
            int w = Math.Min(size.Width, bounds.Width), h = Math.Min(size.Height, bounds.Height);
            int x = bounds.X, y = bounds.Y;
            switch (alignment)
            {
                case ContentAlignment.TopCenter: case ContentAlignment.MiddleCenter: case ContentAlignment.BottomCenter: x += (bounds.Width - w) / 2; break;
                case ContentAlignment.TopRight: case ContentAlignment.MiddleRight: case ContentAlignment.BottomRight: x = bounds.Right - w; break;
            }
            switch (alignment)
            {
                case ContentAlignment.MiddleLeft: case ContentAlignment.MiddleCenter: case ContentAlignment.MiddleRight: y += (bounds.Height - h) / 2; break;
                case ContentAlignment.BottomLeft: case ContentAlignment.BottomCenter: case ContentAlignment.BottomRight: y = bounds.Bottom - h; break;
            }
            return new Rectangle(x, y, w, h);
        }
    }

}

namespace DevExpress.Utils.Svg
{
    /// <summary>A vector image; here it keeps its name (or SVG text) and renders a plain glyph with its initial.</summary>
    public class SvgImage
    {
        public SvgImage() { }
        public SvgImage(string name) { Name = name; }
        /// <summary>
        /// The stream's text is kept as Source and never parsed; Render does not read it.
        /// </summary>
        public SvgImage(Stream stream) { using (var r = new StreamReader(stream)) Source = r.ReadToEnd(); }
        public string Name { get; set; }
        public string Source { get; set; }
        public double Width { get; set; } = 16;
        public double Height { get; set; } = 16;
        public static SvgImage FromFile(string path) { using (var s = File.OpenRead(path)) return new SvgImage(s) { Name = Path.GetFileNameWithoutExtension(path) }; }
        public static SvgImage FromStream(Stream stream) => new SvgImage(stream);
        /// <summary>
        /// Draws a placeholder glyph from the name through ImageResourceCache.MakeGlyph instead of
        /// rendering the SVG markup as DevExpress does. An image read from a stream has no Name, so
        /// its glyph depends on no image data at all.
        /// </summary>
        public Image Render(Size size) => global::DevExpress.Images.ImageResourceCache.MakeGlyph(Name ?? "", size);
        /// <summary>
        /// The palette argument is ignored, so no palette colours reach the image, unlike
        /// DevExpress, where the palette recolours the SVG.
        /// </summary>
        public Image Render(object palette, double scale) => Render(new Size((int)(Width * scale), (int)(Height * scale)));
    }
}

namespace DevExpress.Utils.Design
{
    public interface ISvgPaletteProvider { }
    public enum ImageSize { Any, Size16x16, Size32x32 }
    public enum ImageType { Colored, Office2013, Office2013BlackAndWhite, NoColorAsColor, Svg, GrayScaled }
}

namespace DevExpress.Utils.CommonDialogs
{
    public enum FolderBrowserDialogStyle { Default, Compact, Wide }
}

namespace DevExpress.Utils.VisualEffects
{
    public enum GuideFlyoutLocation { Default, Top, Bottom, Left, Right }
}

namespace DevExpress.Utils.Behaviors
{
    public class BehaviorManager : Component, ISupportInitialize
    {
        public BehaviorManager() { }
        public BehaviorManager(IContainer container) { container?.Add(this); }
        public void BeginInit() { }
        public void EndInit() { }
    }
}

namespace DevExpress.Utils.MVVM
{
    /// <summary>Registration of the default dialog services; the stand-in records which kinds were registered.</summary>
    public static class MVVMContext
    {
        /// <summary>
        /// No dialog service is registered anywhere, unlike DevExpress. The skinnable and compact
        /// variants add the same key as their plain counterparts, so the set cannot tell them
        /// apart.
        /// </summary>
        public static readonly System.Collections.Generic.HashSet<string> RegisteredServices = new System.Collections.Generic.HashSet<string>();
        public static void RegisterXtraMessageBoxService() => RegisteredServices.Add("XtraMessageBox");
        public static void RegisterFolderBrowserDialogService() => RegisteredServices.Add("FolderBrowserDialog");
        public static void RegisterCompactSkinnableFolderBrowserDialogService() => RegisteredServices.Add("FolderBrowserDialog");
        public static void RegisterOpenFileDialogService() => RegisteredServices.Add("OpenFileDialog");
        public static void RegisterSkinnableOpenFileDialogService() => RegisteredServices.Add("OpenFileDialog");
        public static void RegisterSaveFileDialogService() => RegisteredServices.Add("SaveFileDialog");
        public static void RegisterSkinnableSaveFileDialogService() => RegisteredServices.Add("SaveFileDialog");
        public static void RegisterXtraDialogService() => RegisteredServices.Add("XtraDialog");
    }
}
