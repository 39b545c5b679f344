// Stand-in for DevExpress.XtraRichEdit: a rich-edit control over a WinForms RichTextBox (rtf, plain text, html as text).
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace DevExpress.XtraRichEdit.API.Native
{
    public enum InsertOptions { MatchDestinationFormatting, KeepSourceFormatting, KeepTextOnly }

    public class DocumentPosition
    {
        internal DocumentPosition(int pos) { ToInt = pos; }
        public int ToInt { get; }
        public override string ToString() => ToInt.ToString();
    }

    public class DocumentRange
    {
        internal DocumentRange(int start, int length) { Start = new DocumentPosition(start); End = new DocumentPosition(start + length); Length = length; }
        public DocumentPosition Start { get; }
        public DocumentPosition End { get; }
        public int Length { get; }
    }

    /// <summary>The document of a RichEditControl: its text and appending to it.</summary>
    public class Document
    {
        readonly RichEditControl m_Owner;
        internal Document(RichEditControl owner) { m_Owner = owner; }
        RichTextBox Box => m_Owner.TextBox;

        public string Text { get => Box.Text; set => m_Owner.Text = value; }
        public string RtfText { get => m_Owner.RtfText; set => m_Owner.RtfText = value; }
        public string HtmlText { get => m_Owner.HtmlText; set => m_Owner.HtmlText = value; }
        public DocumentRange Range => new DocumentRange(0, Box.TextLength);
        public DocumentPosition CaretPosition => new DocumentPosition(Box.SelectionStart);
        public DocumentRange Selection => new DocumentRange(Box.SelectionStart, Box.SelectionLength);
        public int Length => Box.TextLength;

        public DocumentRange AppendText(string text)
        {
            int start = Box.TextLength;
            Box.AppendText(text ?? "");
            Box.SelectionStart = Box.TextLength;
            return new DocumentRange(start, Box.TextLength - start);
        }

        /// <summary>Appends the HTML as plain text (tags dropped, line breaks kept); each &lt;a href&gt; stays a hyperlink of the control.</summary>
        public DocumentRange AppendHtmlText(string html)
        {
            int start = Box.TextLength, last = 0;
            html = html ?? "";
            // Appended piece by piece so that link positions are those of the box (which may count a line break as one character).
            foreach (Match m in Regex.Matches(html, @"<a\s[^>]*?href\s*=\s*(?:'(?<u>[^']*)'|""(?<u>[^""]*)""|(?<u>[^\s>]+))[^>]*>(?<t>.*?)</a\s*>", RegexOptions.IgnoreCase | RegexOptions.Singleline))
            {
                AppendText(RichEditControl.HtmlToText(html.Substring(last, m.Index - last)));
                var link = AppendText(RichEditControl.HtmlToText(m.Groups["t"].Value));
                m_Owner.AddLink(link.Start.ToInt, link.Length, WebUtility.HtmlDecode(m.Groups["u"].Value));
                last = m.Index + m.Length;
            }
            AppendText(RichEditControl.HtmlToText(html.Substring(last)));
            return new DocumentRange(start, Box.TextLength - start);
        }

        public DocumentRange AppendRtfText(string rtf)
        {
            int start = Box.TextLength;
            Box.SelectionStart = start;
            Box.SelectionLength = 0;
            Box.SelectedRtf = rtf ?? "";
            return new DocumentRange(start, Box.TextLength - start);
        }

        public string GetText(DocumentRange range) =>
            Box.Text.Substring(range.Start.ToInt, Math.Min(range.Length, Math.Max(0, Box.TextLength - range.Start.ToInt)));

        public void Delete(DocumentRange range)
        {
            Box.SelectionStart = range.Start.ToInt;
            Box.SelectionLength = range.Length;
            bool ro = Box.ReadOnly;
            Box.ReadOnly = false;
            Box.SelectedText = "";
            Box.ReadOnly = ro;
            m_Owner.ShiftLinks(range.Start.ToInt, range.Length);
        }
    }
}

namespace DevExpress.XtraRichEdit.Export.Html
{
    public enum CssPropertiesExportType { Style, Link, Inline }
}

namespace DevExpress.XtraRichEdit.Design
{
    public class RepositoryItemRichEditFontSizeEdit : DevExpress.XtraEditors.Repository.RepositoryItem { }
}

namespace DevExpress.XtraRichEdit.Forms.Design
{
    public class RepositoryItemBorderLineStyle : DevExpress.XtraEditors.Repository.RepositoryItem { }
    public class RepositoryItemBorderLineWeight : DevExpress.XtraEditors.Repository.RepositoryItem { }
    public class RepositoryItemFloatingObjectOutlineWeight : DevExpress.XtraEditors.Repository.RepositoryItem { }
}

namespace DevExpress.XtraRichEdit
{
    using DevExpress.XtraRichEdit.API.Native;

    public enum DocumentCapability { Default, Disabled, Enabled, Hidden }
    public enum DocumentLayoutUnit { Document, Twip, Pixel }
    public enum RichEditBaseValueSource { Auto, Document, Control }
    public enum RichEditScrollbarVisibility { Auto, Visible, Hidden }
    public enum RichEditViewType { PrintLayout, Draft, Simple }
    public enum DocumentFormat { Undefined, PlainText, Rtf, Html, OpenXml, Mht, Doc }

    public class Hyperlink
    {
        internal Hyperlink(string uri) { NavigateUri = uri; }
        public string NavigateUri { get; set; }
    }

    public class HyperlinkClickEventArgs : EventArgs
    {
        public HyperlinkClickEventArgs(Hyperlink hyperlink) { Hyperlink = hyperlink; }
        public Hyperlink Hyperlink { get; }
        public bool Handled { get; set; }
        public Keys ModifierKeys { get; set; }
    }

    /// <summary>
    /// Every capability here is only stored and never read. Copy, paste, drag, popup menu, zooming
    /// and the rest stay as the RichTextBox does them. In DevExpress these settings enable, disable
    /// or hide the commands.
    /// </summary>
    public class BehaviorOptions
    {
        public DocumentCapability Copy { get; set; }
        public DocumentCapability CreateNew { get; set; }
        public DocumentCapability Cut { get; set; }
        public DocumentCapability Drag { get; set; }
        public DocumentCapability Drop { get; set; }
        public RichEditBaseValueSource FontSource { get; set; }
        public DocumentCapability Open { get; set; }
        public DocumentCapability Paste { get; set; }
        public DocumentCapability Printing { get; set; }
        public DocumentCapability Save { get; set; }
        public DocumentCapability SaveAs { get; set; }
        public DocumentCapability ShowPopupMenu { get; set; }
        public DocumentCapability Zooming { get; set; }
    }

    public class CopyPasteOptions { public InsertOptions InsertOptions { get; set; } }
    public class HtmlExportOptions
    {
        public Export.Html.CssPropertiesExportType CssPropertiesExportType { get; set; }
        public bool DefaultCharacterPropertiesExportToCss { get; set; }
        public bool EmbedImages { get; set; }
    }
    public class ExportOptions { public HtmlExportOptions Html { get; } = new HtmlExportOptions(); }
    public class ScrollbarOptions { public RichEditScrollbarVisibility Visibility { get; set; } }
    public class HyperlinkOptions
    {
        public Keys ModifierKeys { get; set; } = Keys.Control;
        public bool ShowToolTip { get; set; } = true;
    }
    public class SimpleViewLayoutOptions { public bool AllowTablesToExtendIntoMargins { get; set; } }
    public class LayoutOptions { public SimpleViewLayoutOptions SimpleView { get; } = new SimpleViewLayoutOptions(); }

    /// <summary>
    /// The stub keeps scrollbar visibility, paste insert options, HTML export settings and layout
    /// options but never reads them. In DevExpress they change the display, pasting and export.
    /// </summary>
    public class RichEditControlOptions
    {
        public BehaviorOptions Behavior { get; } = new BehaviorOptions();
        public CopyPasteOptions CopyPaste { get; } = new CopyPasteOptions();
        public ExportOptions Export { get; } = new ExportOptions();
        public ScrollbarOptions HorizontalScrollbar { get; } = new ScrollbarOptions();
        public ScrollbarOptions VerticalScrollbar { get; } = new ScrollbarOptions();
        public HyperlinkOptions Hyperlinks { get; } = new HyperlinkOptions();
        public LayoutOptions Layout { get; } = new LayoutOptions();
    }

    public class SimpleView
    {
        readonly RichEditControl m_Owner;
        internal SimpleView(RichEditControl owner) { m_Owner = owner; }
        public bool AdjustColorsToSkins { get; set; }
        public bool AllowDisplayLineNumbers { get; set; }
        public bool WordWrap { get => m_Owner.TextBox.WordWrap; set => m_Owner.TextBox.WordWrap = value; }
    }

    public class RichEditViewRepository
    {
        internal RichEditViewRepository(RichEditControl owner) { SimpleView = new SimpleView(owner); }
        public SimpleView SimpleView { get; }
    }

    /// <summary>A rich text editor: a RichTextBox with the document, options and load/save calls the program uses.</summary>
    public class RichEditControl : UserControl
    {
        internal readonly RichTextBox TextBox = new RichTextBox { Dock = DockStyle.Fill, BorderStyle = BorderStyle.None, DetectUrls = false, HideSelection = false };
        int m_UpdateCount;
        /// <summary>Display text and target of the hyperlink fields of the last rtf loaded.</summary>
        readonly List<KeyValuePair<string, string>> m_Links = new List<KeyValuePair<string, string>>();
        /// <summary>Hyperlinks appended as HTML: start, length and target in the text.</summary>
        readonly List<Tuple<int, int, string>> m_LinkRanges = new List<Tuple<int, int, string>>();

        /// <summary>Marks the text range as a hyperlink (shown blue and underlined).</summary>
        internal void AddLink(int start, int length, string uri)
        {
            if (length <= 0) return;
            m_LinkRanges.Add(Tuple.Create(start, length, uri));
            int ss = TextBox.SelectionStart, sl = TextBox.SelectionLength;
            TextBox.Select(start, length);
            TextBox.SelectionColor = System.Drawing.Color.Blue;
            TextBox.SelectionFont = new System.Drawing.Font(TextBox.SelectionFont ?? TextBox.Font, System.Drawing.FontStyle.Underline);
            TextBox.Select(ss, sl);
            if (sl == 0 && ss == TextBox.TextLength) { TextBox.SelectionColor = TextBox.ForeColor; TextBox.SelectionFont = TextBox.Font; }
        }

        /// <summary>After a deletion of the range, drops the links in it and moves those behind it.</summary>
        internal void ShiftLinks(int start, int length)
        {
            for (int i = m_LinkRanges.Count - 1; i >= 0; i--)
            {
                var l = m_LinkRanges[i];
                if (l.Item1 + l.Item2 <= start) continue;
                if (l.Item1 >= start + length) m_LinkRanges[i] = Tuple.Create(l.Item1 - length, l.Item2, l.Item3);
                else m_LinkRanges.RemoveAt(i);
            }
        }

        public RichEditControl()
        {
            Controls.Add(TextBox);
            Document = new Document(this);
            Views = new RichEditViewRepository(this);
            TextBox.MouseUp += TextBox_MouseUp;
            TextBox.TextChanged += (s, e) => { if (TextBox.TextLength == 0) m_LinkRanges.Clear(); OnTextChanged(e); };
        }

        void SetRtf(string rtf)
        {
            m_Links.Clear();
            m_LinkRanges.Clear();
            foreach (Match m in Regex.Matches(rtf, @"HYPERLINK\s+""(?<url>[^""]*)""[^}]*\}\s*\}?\s*\{\\fldrslt\s*(?<res>(\{[^{}]*\}|[^{}])*)\}"))
            {
                var text = Regex.Replace(m.Groups["res"].Value, @"\\[a-zA-Z]+-?\d* ?|[{}]", "").Trim();
                if (text.Length > 0) m_Links.Add(new KeyValuePair<string, string>(text, m.Groups["url"].Value));
            }
            // Hyperlink fields are shown as their display text (the box would drop them).
            TextBox.Rtf = Regex.Replace(rtf, @"\{\\field\s*\{\\\*\\fldinst\s*(\{[^{}]*\}|[^{}])*\}\s*\{\\fldrslt\s*(?<res>(\{[^{}]*\}|[^{}])*)\}\s*\}", "{${res}}");
            m_Rtf = rtf;
            m_RtfShownText = TextBox.Text;
        }

        string m_Rtf, m_RtfShownText;

        /// <summary>The rtf as last set while the text is unchanged (so fields and placeholders survive), else the box's rtf.</summary>
        string GetRtf() => m_Rtf != null && TextBox.Text == m_RtfShownText ? m_Rtf : TextBox.Rtf;

        /// <summary>A click (with the hyperlink modifier keys) on a hyperlink field's text or on a URL in the text raises HyperlinkClick.</summary>
        void TextBox_MouseUp(object sender, MouseEventArgs e)
        {
            if (e.Button != MouseButtons.Left || TextBox.SelectionLength > 0 || Control.ModifierKeys != Options.Hyperlinks.ModifierKeys) return;
            string text = TextBox.Text;
            int index = TextBox.GetCharIndexFromPosition(e.Location);
            if (index < 0 || index >= text.Length) return;
            foreach (var l in m_LinkRanges)
                if (index >= l.Item1 && index < l.Item1 + l.Item2) { OnHyperlinkClick(l.Item3); return; }
            foreach (var link in m_Links)
                for (int at = text.IndexOf(link.Key, StringComparison.Ordinal); at >= 0; at = text.IndexOf(link.Key, at + 1, StringComparison.Ordinal))
                    if (index >= at && index < at + link.Key.Length) { OnHyperlinkClick(link.Value); return; }
            foreach (Match m in Regex.Matches(text, @"\b(https?|ftp|file|mailto)://[^\s""<>]+|\bmailto:[^\s""<>]+"))
                if (index >= m.Index && index < m.Index + m.Length) { OnHyperlinkClick(m.Value); return; }
        }

        public Document Document { get; }
        public RichEditControlOptions Options { get; } = new RichEditControlOptions();
        public RichEditViewRepository Views { get; }
        /// <summary>
        /// ActiveViewType, LayoutUnit and ShowCaretInReadOnly only hold a value; the view and units
        /// never change as they do in DevExpress.
        /// </summary>
        public RichEditViewType ActiveViewType { get; set; }
        public DocumentLayoutUnit LayoutUnit { get; set; }
        public bool ShowCaretInReadOnly { get; set; } = true;
        public bool ReadOnly { get => TextBox.ReadOnly; set => TextBox.ReadOnly = value; }
        public bool Modified { get => TextBox.Modified; set => TextBox.Modified = value; }

        public event EventHandler<HyperlinkClickEventArgs> HyperlinkClick;

        [Browsable(true), EditorBrowsable(EditorBrowsableState.Always), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        public override string Text { get => TextBox.Text; set { m_LinkRanges.Clear(); TextBox.Text = value ?? ""; } }

        public string RtfText
        {
            get => GetRtf();
            set
            {
                if (value != null && value.TrimStart().StartsWith("{\\rtf")) SetRtf(value);
                else { m_LinkRanges.Clear(); TextBox.Text = value ?? ""; }
            }
        }

        /// <summary>The text as a simple HTML document; set from HTML, the text is kept without tags.</summary>
        public string HtmlText
        {
            // The getter gives only the text, encoded, with each line break as a br tag, so fonts,
            // colours and links are lost. DevExpress exports the formatted document as HTML.
            get => "<html><body>" + WebUtility.HtmlEncode(TextBox.Text).Replace("\r\n", "\n").Replace("\n", "<br/>\r\n") + "</body></html>";
            set { m_LinkRanges.Clear(); TextBox.Text = ""; Document.AppendHtmlText(value); }
        }

        /// <summary>
        /// Only layout is suspended, so the box still repaints on each change. DevExpress
        /// BeginUpdate holds off redrawing until the matching EndUpdate.
        /// </summary>
        public void BeginUpdate() { if (m_UpdateCount++ == 0) TextBox.SuspendLayout(); }
        public void EndUpdate() { if (m_UpdateCount > 0 && --m_UpdateCount == 0) { TextBox.ResumeLayout(); TextBox.Invalidate(); } }

        public void ScrollToCaret()
        {
            // The caret is moved to the end of the text before scrolling, unlike DevExpress, which
            // scrolls to the caret where it already is.
            TextBox.SelectionStart = TextBox.TextLength;
            TextBox.ScrollToCaret();
        }

        public void CreateNewDocument() { m_LinkRanges.Clear(); TextBox.Clear(); }

        public bool LoadDocument(string fileName) => LoadDocument(fileName, FormatOf(fileName));

        public bool LoadDocument(string fileName, DocumentFormat format)
        {
            using (var fs = File.OpenRead(fileName)) return LoadDocument(fs, format);
        }

        public bool LoadDocument(Stream stream) => LoadDocument(stream, DocumentFormat.Undefined);

        /// <summary>Reads rtf, html or plain text; an undefined format is told from the content.</summary>
        public bool LoadDocument(Stream stream, DocumentFormat format)
        {
            string content;
            using (var reader = new StreamReader(stream, Encoding.UTF8, true, 4096, true)) content = reader.ReadToEnd();
            if (format == DocumentFormat.Undefined)
            {
                var head = content.TrimStart();
                format = head.StartsWith("{\\rtf") ? DocumentFormat.Rtf : head.StartsWith("<") ? DocumentFormat.Html : DocumentFormat.PlainText;
            }
            m_LinkRanges.Clear();
            // Only Rtf and Html content is parsed. OpenXml, Doc and Mht content is put in as plain
            // text, and true comes back in every case, unlike DevExpress, which reads those
            // formats.
            if (format == DocumentFormat.Rtf) SetRtf(content);
            else if (format == DocumentFormat.Html) HtmlText = content;
            else TextBox.Text = content;
            return true;
        }

        public void SaveDocument(string fileName, DocumentFormat format)
        {
            using (var fs = File.Create(fileName)) SaveDocument(fs, format);
        }

        public void SaveDocument(Stream stream, DocumentFormat format)
        {
            // Any format but Rtf and Html, OpenXml, Doc and Mht among them, is written as the
            // plain text. DevExpress writes each in its own format.
            string content = format == DocumentFormat.Rtf ? GetRtf() : format == DocumentFormat.Html ? HtmlText : TextBox.Text;
            var bytes = new UTF8Encoding(false).GetBytes(content);
            stream.Write(bytes, 0, bytes.Length);
        }

        protected virtual void OnHyperlinkClick(string uri)
        {
            var e = new HyperlinkClickEventArgs(new Hyperlink(uri)) { ModifierKeys = Control.ModifierKeys };
            // Handled is never read after the event, so a click that no handler deals with opens
            // nothing, unlike DevExpress, which follows the link itself when Handled stays false.
            HyperlinkClick?.Invoke(this, e);
        }

        static DocumentFormat FormatOf(string fileName)
        {
            switch (Path.GetExtension(fileName ?? "").ToLowerInvariant())
            {
                case ".rtf": return DocumentFormat.Rtf;
                case ".htm": case ".html": return DocumentFormat.Html;
                case ".txt": return DocumentFormat.PlainText;
                default: return DocumentFormat.Undefined;
            }
        }

        /// <summary>HTML to plain text: block ends and breaks become new lines, tags are dropped, entities decoded.</summary>
        internal static string HtmlToText(string html)
        {
            if (string.IsNullOrEmpty(html)) return "";
            var s = Regex.Replace(html, @"<(script|style|head)[^>]*>.*?</\1>", "", RegexOptions.IgnoreCase | RegexOptions.Singleline);
            s = Regex.Replace(s, @"\r?\n", "");
            s = Regex.Replace(s, @"<br\s*/?>|</p>|</div>|</tr>|</li>|</h[1-6]>", "\r\n", RegexOptions.IgnoreCase);
            s = Regex.Replace(s, @"</td>|</th>", "\t", RegexOptions.IgnoreCase);
            s = Regex.Replace(s, @"<[^>]+>", "");
            return WebUtility.HtmlDecode(s);
        }
    }
}
