// Stand-in for the DevExpress PDF export: lays a document's paragraphs and tables out on pages with PDFsharp.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using PdfSharp.Drawing;
using PdfSharp.Fonts;
using PdfSharp.Pdf;

namespace DevExpress.XtraPrinting
{
    internal static class PdfWriter
    {
        const double Margin = 36;

        public static void Write(DocumentContent content, Stream stream, PdfDocumentOptions props)
        {
            SystemFontResolver.EnsureInstalled();
            var doc = new PdfDocument();
            doc.Info.Title = props?.Title ?? "";
            doc.Info.Author = props?.Author ?? "";
            doc.Info.Subject = props?.Subject ?? "";
            doc.Info.Keywords = props?.Keywords ?? "";
            doc.Info.Creator = props?.Application ?? "";
            var state = new PageState(doc);
            foreach (var b in content.Blocks)
            {
                if (b is TextBlock t) state.Paragraph(t.Text, t.Bold, t.Size);
                else if (b is TableBlock tb) state.Table(tb.Table);
                else if (b is PageBreakBlock) state.NewPage();
            }
            state.Finish();
            doc.Save(stream, false);
        }

        private sealed class PageState
        {
            private readonly PdfDocument _doc;
            private XGraphics _g;
            private PdfPage _page;
            private double _y;
            public PageState(PdfDocument doc) { _doc = doc; }
            double Bottom => _page.Height.Point - Margin;
            double Width => _page.Width.Point - 2 * Margin;
            public void NewPage()
            {
                _g?.Dispose();
                _page = _doc.AddPage();
                _g = XGraphics.FromPdfPage(_page);
                _y = Margin;
            }
            void Ensure(double h) { if (_page == null || _y + h > Bottom) NewPage(); }
            public void Finish() { if (_page == null) NewPage(); _g?.Dispose(); _g = null; }

            public void Paragraph(string text, bool bold, float size)
            {
                Ensure(size * 1.6);
                var font = new XFont("Arial", Math.Max(6, size), bold ? XFontStyleEx.Bold : XFontStyleEx.Regular);
                foreach (var line in Wrap(text ?? "", font, Width))
                {
                    double h = font.GetHeight();
                    Ensure(h);
                    _g.DrawString(line, font, XBrushes.Black, new XRect(Margin, _y, Width, h), XStringFormats.TopLeft);
                    _y += h;
                }
                _y += 4;
            }

            public void Table(ExportTable t)
            {
                if (_page == null) NewPage();
                int n = t.Headers.Count;
                if (n == 0) return;
                var font = new XFont("Arial", 7, XFontStyleEx.Regular);
                var bold = new XFont("Arial", 7, XFontStyleEx.Bold);
                double lh = font.GetHeight() + 2;
                // Column widths follow the longest text of each column (first 200 rows), scaled to the page width.
                var weights = new double[n];
                for (int i = 0; i < n; i++)
                    weights[i] = Math.Min(40, Math.Max(4, Math.Max((t.Headers[i] ?? "").Length, t.Texts.Take(200).Select(r => (r[i] ?? "").Length).DefaultIfEmpty(0).Max())));
                double total = weights.Sum();
                var widths = weights.Select(w => Width * w / total).ToArray();
                void Row(string[] cells, XFont f, bool header)
                {
                    Ensure(lh);
                    double x = Margin;
                    if (header) _g.DrawRectangle(XBrushes.LightGray, Margin, _y, Width, lh);
                    for (int i = 0; i < n; i++)
                    {
                        string s = Fit((cells[i] ?? "").Replace("\r", " ").Replace("\n", " "), f, widths[i] - 3);
                        _g.DrawString(s, f, XBrushes.Black, new XRect(x + 1.5, _y + 1, widths[i] - 3, lh), XStringFormats.TopLeft);
                        x += widths[i];
                    }
                    _g.DrawLine(XPens.Gray, Margin, _y + lh, Margin + Width, _y + lh);
                    _y += lh;
                }
                Row(t.Headers.ToArray(), bold, true);
                foreach (var r in t.Texts)
                {
                    if (_y + lh > Bottom) { NewPage(); Row(t.Headers.ToArray(), bold, true); }
                    Row(r, font, false);
                }
                _y += 8;
            }

            string Fit(string s, XFont f, double w)
            {
                if (_g.MeasureString(s, f).Width <= w) return s;
                int lo = 0, hi = s.Length;
                while (lo < hi) { int mid = (lo + hi + 1) / 2; if (_g.MeasureString(s.Substring(0, mid) + "…", f).Width <= w) lo = mid; else hi = mid - 1; }
                return s.Substring(0, lo) + "…";
            }
            IEnumerable<string> Wrap(string text, XFont f, double w)
            {
                foreach (var para in text.Replace("\r\n", "\n").Split('\n'))
                {
                    var words = para.Split(' ');
                    string line = "";
                    foreach (var word in words)
                    {
                        string cand = line.Length == 0 ? word : line + " " + word;
                        if (line.Length > 0 && _g.MeasureString(cand, f).Width > w) { yield return line; line = word; }
                        else line = cand;
                    }
                    yield return line;
                }
            }
        }
    }

    /// <summary>Finds TrueType fonts in the system font folders for PDFsharp (Arial where present, else DejaVu Sans or any .ttf).</summary>
    internal sealed class SystemFontResolver : IFontResolver
    {
        private static readonly object s_lock = new object();
        private static bool s_checked;
        private readonly Dictionary<string, string> _files = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        public static void EnsureInstalled()
        {
            lock (s_lock)
            {
                if (s_checked) return;
                s_checked = true;
                if (GlobalFontSettings.FontResolver != null) return;
                var r = new SystemFontResolver();
                if (r._files.Count > 0) GlobalFontSettings.FontResolver = r;
            }
        }
        private SystemFontResolver()
        {
            var dirs = new List<string> { Environment.GetFolderPath(Environment.SpecialFolder.Fonts), "/usr/share/fonts", "/usr/local/share/fonts", "/Library/Fonts", "/System/Library/Fonts" };
            var all = new List<string>();
            foreach (var d in dirs.Where(d => !string.IsNullOrEmpty(d) && Directory.Exists(d)))
                try { all.AddRange(Directory.GetFiles(d, "*.ttf", SearchOption.AllDirectories)); } catch (Exception) { }
            string Pick(params string[] names) => names.Select(n => all.FirstOrDefault(f => string.Equals(Path.GetFileName(f), n, StringComparison.OrdinalIgnoreCase))).FirstOrDefault(f => f != null);
            string regular = Pick("arial.ttf", "LiberationSans-Regular.ttf", "DejaVuSans.ttf") ?? all.FirstOrDefault();
            string boldFile = Pick("arialbd.ttf", "LiberationSans-Bold.ttf", "DejaVuSans-Bold.ttf") ?? regular;
            if (regular != null) { _files["R"] = regular; _files["B"] = boldFile; }
        }
        public FontResolverInfo ResolveTypeface(string familyName, bool isBold, bool isItalic) => new FontResolverInfo(isBold ? "B" : "R");
        public byte[] GetFont(string faceName) => File.ReadAllBytes(_files.TryGetValue(faceName, out var f) ? f : _files["R"]);
    }
}
