// Stand-in for the DevExpress export engine: writes tables and documents as text/csv, xlsx (Open XML SDK), html, mht, rtf, docx (Open XML SDK) and pdf (PDFsharp).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using S = DocumentFormat.OpenXml.Spreadsheet;
using W = DocumentFormat.OpenXml.Wordprocessing;

namespace DevExpress.XtraPrinting
{
    /// <summary>One worksheet to write: cell rows, column widths and tables.</summary>
    internal sealed class SheetModel
    {
        public string Name = "Sheet1";
        public List<object[]> Rows = new List<object[]>();
        public Dictionary<int, double> ColumnWidths = new Dictionary<int, double>();
        public HashSet<int> WrapColumns = new HashSet<int>();
        public Dictionary<int, double> ColumnFontSizes = new Dictionary<int, double>();
        public bool BoldFirstRow;
        public List<TableModel> Tables = new List<TableModel>();
    }
    internal sealed class TableModel
    {
        public string Name;
        public int FirstRow, LastRow, FirstColumn, LastColumn;
        public bool HasHeaders = true, ShowTotals;
        public string StyleName = "TableStyleMedium2";
    }

    internal static class TableWriters
    {
        static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

        // ---------------- delimited text ----------------
        public static string Quote(string s, string sep, bool quote)
        {
            s = s ?? "";
            if (!quote) return s;
            if (s.Contains(sep) || s.Contains("\"") || s.Contains("\r") || s.Contains("\n")) return "\"" + s.Replace("\"", "\"\"") + "\"";
            return s;
        }
        public static void WriteText(ExportTable t, string path, TextExportOptionsBase o) { using (var fs = File.Create(path)) WriteText(t, fs, o); }
        public static void WriteText(ExportTable t, Stream stream, TextExportOptionsBase o)
        {
            var enc = o.Encoding ?? Encoding.UTF8;
            if (!o.Preamble && enc is UTF8Encoding) enc = new UTF8Encoding(false);
            string sep = o.Separator ?? "\t";
            using (var w = new StreamWriter(stream, enc, 65536, true))
            {
                w.Write(string.Join(sep, t.Headers.Select(h => Quote(h, sep, o.QuoteStringsWithSeparators))));
                w.Write("\r\n");
                for (int r = 0; r < t.Texts.Count; r++)
                {
                    var cells = o.TextExportMode == TextExportMode.Value ? t.Values[r].Select(ValueText) : t.Texts[r];
                    w.Write(string.Join(sep, cells.Select(c => Quote(c, sep, o.QuoteStringsWithSeparators))));
                    w.Write("\r\n");
                }
            }
        }
        static string ValueText(object v) => v == null || v is DBNull ? "" : Convert.ToString(v, CultureInfo.CurrentCulture);

        // ---------------- xlsx ----------------
        public static void WriteXlsx(IEnumerable<ExportTable> tables, Stream stream, XlDocumentOptions props) => WriteWorkbook(Sheets(tables), stream, props);
        public static void WriteXls(IEnumerable<ExportTable> tables, Stream stream) => XlsBiff.Write(Sheets(tables), stream);
        static List<SheetModel> Sheets(IEnumerable<ExportTable> tables)
        {
            var sheets = new List<SheetModel>();
            foreach (var t in tables)
            {
                var s = new SheetModel { Name = string.IsNullOrWhiteSpace(t.Title) ? "Sheet" : t.Title, BoldFirstRow = true };
                s.Rows.Add(t.Headers.Cast<object>().ToArray());
                s.Rows.AddRange(t.Values);
                for (int c = 0; c < t.Headers.Count; c++)
                    s.ColumnWidths[c] = Math.Min(60, Math.Max(8, Math.Max((t.Headers[c] ?? "").Length, t.Texts.Take(200).Select(r => (r[c] ?? "").Length).DefaultIfEmpty(0).Max()) + 2));
                sheets.Add(s);
            }
            return sheets;
        }

        static string Clean(string s)
        {
            if (s == null) return "";
            var sb = new StringBuilder(s.Length);
            for (int i = 0; i < s.Length; i++)
            {
                char c = s[i];
                if (char.IsHighSurrogate(c) && i + 1 < s.Length && char.IsLowSurrogate(s[i + 1])) { sb.Append(c).Append(s[++i]); continue; }
                if (char.IsSurrogate(c)) continue;
                if (c < 0x20 && c != '\t' && c != '\n' && c != '\r') continue;
                if (c == '\uFFFE' || c == '\uFFFF') continue;
                sb.Append(c);
            }
            return sb.Length > 32767 ? sb.ToString(0, 32767) : sb.ToString();
        }
        public static string ColumnName(int index)
        {
            var sb = new StringBuilder();
            index++;
            while (index > 0) { int m = (index - 1) % 26; sb.Insert(0, (char)('A' + m)); index = (index - 1) / 26; }
            return sb.ToString();
        }
        static string SheetName(string name, HashSet<string> used)
        {
            var n = new string((name ?? "Sheet").Select(ch => "\\/?:*[]".IndexOf(ch) >= 0 ? ' ' : ch).ToArray()).Trim();
            if (n.Length == 0) n = "Sheet";
            if (n.Length > 31) n = n.Substring(0, 31);
            string b = n; int i = 2;
            while (!used.Add(n.ToUpperInvariant())) { string suffix = " (" + (i++) + ")"; n = (b.Length + suffix.Length > 31 ? b.Substring(0, 31 - suffix.Length) : b) + suffix; }
            return n;
        }

        /// <summary>Writes sheets (typed cells, widths, tables) and document properties as an xlsx package.</summary>
        public static void WriteWorkbook(IList<SheetModel> sheets, Stream stream, XlDocumentOptions props)
        {
            using (var doc = SpreadsheetDocument.Create(stream, SpreadsheetDocumentType.Workbook))
            {
                var wbPart = doc.AddWorkbookPart();
                wbPart.Workbook = new S.Workbook();
                var styles = wbPart.AddNewPart<WorkbookStylesPart>();
                styles.Stylesheet = BuildStylesheet(sheets);
                var sheetsEl = new S.Sheets();
                var used = new HashSet<string>();
                uint sheetId = 1, tableId = 1;
                var tableNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                foreach (var sm in sheets.Count > 0 ? sheets : new List<SheetModel> { new SheetModel() })
                {
                    var wsPart = wbPart.AddNewPart<WorksheetPart>();
                    var ws = new S.Worksheet();
                    int maxCols = sm.Rows.Select(r => r.Length).DefaultIfEmpty(0).Max();
                    if (maxCols > 0)
                    {
                        var cols = new S.Columns();
                        for (int c = 0; c < maxCols; c++)
                        {
                            double w = sm.ColumnWidths.TryGetValue(c, out var cw) ? cw : 12;
                            cols.Append(new S.Column { Min = (uint)(c + 1), Max = (uint)(c + 1), Width = w, CustomWidth = true });
                        }
                        ws.Append(cols);
                    }
                    var data = new S.SheetData();
                    for (int r = 0; r < sm.Rows.Count; r++)
                    {
                        var row = new S.Row { RowIndex = (uint)(r + 1) };
                        var vals = sm.Rows[r];
                        for (int c = 0; c < vals.Length; c++)
                        {
                            var cell = MakeCell(vals[c], ColumnName(c) + (r + 1), StyleIndex(sm, r, c, vals[c]));
                            if (cell != null) row.Append(cell);
                        }
                        data.Append(row);
                    }
                    ws.Append(data);
                    if (sm.Tables.Count > 0)
                    {
                        var parts = new S.TableParts { Count = (uint)sm.Tables.Count };
                        foreach (var tm in sm.Tables)
                        {
                            var tPart = wsPart.AddNewPart<TableDefinitionPart>();
                            string name = tm.Name;
                            if (string.IsNullOrEmpty(name) || !tableNames.Add(name)) { name = "Table" + tableId; while (!tableNames.Add(name)) name += "_"; }
                            string reference = ColumnName(tm.FirstColumn) + (tm.FirstRow + 1) + ":" + ColumnName(tm.LastColumn) + (tm.LastRow + 1);
                            var table = new S.Table { Id = tableId++, Name = name, DisplayName = name, Reference = reference, TotalsRowShown = false };
                            if (tm.HasHeaders) table.Append(new S.AutoFilter { Reference = reference });
                            var tcs = new S.TableColumns { Count = (uint)(tm.LastColumn - tm.FirstColumn + 1) };
                            var headerNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                            for (int c = tm.FirstColumn; c <= tm.LastColumn; c++)
                            {
                                string h = tm.HasHeaders && tm.FirstRow < sm.Rows.Count && c < sm.Rows[tm.FirstRow].Length ? Convert.ToString(sm.Rows[tm.FirstRow][c], Inv) : null;
                                h = Clean(string.IsNullOrWhiteSpace(h) ? "Column" + (c - tm.FirstColumn + 1) : h);
                                string b = h; int k = 2;
                                while (!headerNames.Add(h)) h = b + k++;
                                if (tm.HasHeaders && tm.FirstRow < sm.Rows.Count && c < sm.Rows[tm.FirstRow].Length) sm.Rows[tm.FirstRow][c] = h;
                                tcs.Append(new S.TableColumn { Id = (uint)(c - tm.FirstColumn + 1), Name = h });
                            }
                            table.Append(tcs);
                            table.Append(new S.TableStyleInfo { Name = tm.StyleName, ShowRowStripes = true, ShowColumnStripes = false, ShowFirstColumn = false, ShowLastColumn = false });
                            tPart.Table = table;
                            parts.Append(new S.TablePart { Id = wsPart.GetIdOfPart(tPart) });
                        }
                        ws.Append(parts);
                    }
                    wsPart.Worksheet = ws;
                    sheetsEl.Append(new S.Sheet { Id = wbPart.GetIdOfPart(wsPart), SheetId = sheetId++, Name = SheetName(sm.Name, used) });
                }
                wbPart.Workbook.Append(sheetsEl);
                SetProperties(doc, props?.Title, props?.Author, props?.Subject, props?.Category, props?.Tags, props?.Comments);
                var ext = doc.AddExtendedFilePropertiesPart();
                ext.Properties = new DocumentFormat.OpenXml.ExtendedProperties.Properties(
                    new DocumentFormat.OpenXml.ExtendedProperties.Application(Clean(props?.Application ?? "")),
                    new DocumentFormat.OpenXml.ExtendedProperties.Company(Clean(props?.Company ?? "")));
            }
        }
        static void SetProperties(OpenXmlPackage doc, string title, string author, string subject, string category, string keywords, string description)
        {
            var p = doc.PackageProperties;
            if (!string.IsNullOrEmpty(title)) p.Title = Clean(title);
            if (!string.IsNullOrEmpty(author)) p.Creator = Clean(author);
            if (!string.IsNullOrEmpty(subject)) p.Subject = Clean(subject);
            if (!string.IsNullOrEmpty(category)) p.Category = Clean(category);
            if (!string.IsNullOrEmpty(keywords)) p.Keywords = Clean(keywords);
            if (!string.IsNullOrEmpty(description)) p.Description = Clean(description);
            p.Created = DateTime.UtcNow;
        }

        // Style indices: 0 default, 1 date-time, 2 bold, 3 date; then per (wrap, font size) column styles.
        static S.Stylesheet BuildStylesheet(IList<SheetModel> sheets)
        {
            var fonts = new S.Fonts(new S.Font(new S.FontSize { Val = 11 }, new S.FontName { Val = "Calibri" }),
                                    new S.Font(new S.Bold(), new S.FontSize { Val = 11 }, new S.FontName { Val = "Calibri" }));
            var fills = new S.Fills(new S.Fill(new S.PatternFill { PatternType = S.PatternValues.None }), new S.Fill(new S.PatternFill { PatternType = S.PatternValues.Gray125 }));
            var borders = new S.Borders(new S.Border(new S.LeftBorder(), new S.RightBorder(), new S.TopBorder(), new S.BottomBorder(), new S.DiagonalBorder()));
            var numFmts = new S.NumberingFormats(new S.NumberingFormat { NumberFormatId = 164, FormatCode = "yyyy-mm-dd hh:mm:ss" });
            var xfs = new S.CellFormats(
                new S.CellFormat { FontId = 0, FillId = 0, BorderId = 0, NumberFormatId = 0 },
                new S.CellFormat { FontId = 0, FillId = 0, BorderId = 0, NumberFormatId = 164, ApplyNumberFormat = true },
                new S.CellFormat { FontId = 1, FillId = 0, BorderId = 0, NumberFormatId = 0, ApplyFont = true },
                new S.CellFormat { FontId = 0, FillId = 0, BorderId = 0, NumberFormatId = 14, ApplyNumberFormat = true });
            s_extraStyles.Clear();
            foreach (var sm in sheets)
                foreach (int c in sm.WrapColumns.Concat(sm.ColumnFontSizes.Keys).Distinct())
                {
                    var key = Tuple.Create(sm.WrapColumns.Contains(c), sm.ColumnFontSizes.TryGetValue(c, out var fs) ? fs : 0);
                    if (s_extraStyles.ContainsKey(key)) continue;
                    uint fontId = 0;
                    if (key.Item2 > 0) { fonts.Append(new S.Font(new S.FontSize { Val = key.Item2 }, new S.FontName { Val = "Calibri" })); fontId = (uint)fonts.ChildElements.Count - 1; }
                    var xf = new S.CellFormat { FontId = fontId, FillId = 0, BorderId = 0, NumberFormatId = 0, ApplyFont = fontId != 0, ApplyAlignment = true };
                    xf.Append(new S.Alignment { WrapText = key.Item1, Vertical = S.VerticalAlignmentValues.Top });
                    xfs.Append(xf);
                    s_extraStyles[key] = (uint)xfs.ChildElements.Count - 1;
                }
            return new S.Stylesheet(numFmts, fonts, fills, borders, xfs);
        }
        [ThreadStatic] static Dictionary<Tuple<bool, double>, uint> s_extraStylesField;
        static Dictionary<Tuple<bool, double>, uint> s_extraStyles => s_extraStylesField ?? (s_extraStylesField = new Dictionary<Tuple<bool, double>, uint>());
        static uint StyleIndex(SheetModel sm, int r, int c, object v)
        {
            if (r == 0 && sm.BoldFirstRow) return 2;
            if (v is DateTime d) return d.TimeOfDay == TimeSpan.Zero ? 3u : 1u;
            if (v is DateTimeOffset) return 1;
            if (sm.WrapColumns.Contains(c) || sm.ColumnFontSizes.ContainsKey(c))
                return s_extraStyles.TryGetValue(Tuple.Create(sm.WrapColumns.Contains(c), sm.ColumnFontSizes.TryGetValue(c, out var fs) ? fs : 0), out var i) ? i : 0;
            return 0;
        }
        static S.Cell MakeCell(object v, string reference, uint style)
        {
            if (v is DBNull) v = null;
            var cell = new S.Cell { CellReference = reference };
            if (style != 0) cell.StyleIndex = style;
            switch (v)
            {
                case null: return style != 0 ? cell : null;
                case bool b: cell.DataType = S.CellValues.Boolean; cell.CellValue = new S.CellValue(b ? "1" : "0"); break;
                case DateTime d: cell.CellValue = new S.CellValue(SafeOADate(d).ToString("R", Inv)); break;
                case DateTimeOffset o: cell.CellValue = new S.CellValue(SafeOADate(o.DateTime).ToString("R", Inv)); break;
                case TimeSpan ts: cell.CellValue = new S.CellValue(ts.TotalDays.ToString("R", Inv)); break;
                case byte _: case sbyte _: case short _: case ushort _: case int _: case uint _: case long _: case ulong _: case decimal _:
                    cell.CellValue = new S.CellValue(Convert.ToString(v, Inv)); break;
                case float f when !float.IsNaN(f) && !float.IsInfinity(f): cell.CellValue = new S.CellValue(((double)f).ToString("R", Inv)); break;
                case double db when !double.IsNaN(db) && !double.IsInfinity(db): cell.CellValue = new S.CellValue(db.ToString("R", Inv)); break;
                default:
                    cell.DataType = S.CellValues.InlineString;
                    cell.InlineString = new S.InlineString(new S.Text(Clean(Convert.ToString(v, CultureInfo.CurrentCulture))) { Space = SpaceProcessingModeValues.Preserve });
                    break;
            }
            return cell;
        }
        static double SafeOADate(DateTime d) { try { return d.ToOADate(); } catch (OverflowException) { return 0; } }

        /// <summary>Reads every sheet of an xlsx package: cell values by row (numbers, text, booleans, dates).</summary>
        public static List<SheetModel> ReadWorkbook(Stream stream)
        {
            var result = new List<SheetModel>();
            using (var doc = SpreadsheetDocument.Open(stream, false))
            {
                var wb = doc.WorkbookPart;
                if (wb?.Workbook?.Sheets == null) return result;
                var shared = wb.SharedStringTablePart?.SharedStringTable?.Elements<S.SharedStringItem>().Select(i => i.InnerText).ToList() ?? new List<string>();
                var xfs = wb.WorkbookStylesPart?.Stylesheet?.CellFormats?.Elements<S.CellFormat>().ToList() ?? new List<S.CellFormat>();
                var customFmts = wb.WorkbookStylesPart?.Stylesheet?.NumberingFormats?.Elements<S.NumberingFormat>().ToDictionary(n => n.NumberFormatId.Value, n => n.FormatCode?.Value ?? "") ?? new Dictionary<uint, string>();
                foreach (var sheet in wb.Workbook.Sheets.Elements<S.Sheet>())
                {
                    var sm = new SheetModel { Name = sheet.Name?.Value ?? "Sheet" };
                    var wsPart = (WorksheetPart)wb.GetPartById(sheet.Id);
                    var rows = new SortedDictionary<int, SortedDictionary<int, object>>();
                    foreach (var row in wsPart.Worksheet.Descendants<S.Row>())
                        foreach (var cell in row.Elements<S.Cell>())
                        {
                            ParseRef(cell.CellReference?.Value, out int r, out int c);
                            if (r < 0) r = (int)(row.RowIndex?.Value ?? 1) - 1;
                            if (!rows.TryGetValue(r, out var dict)) rows[r] = dict = new SortedDictionary<int, object>();
                            dict[c] = ReadCell(cell, shared, xfs, customFmts);
                        }
                    foreach (var col in wsPart.Worksheet.Descendants<S.Column>())
                        if (col.Width != null) for (uint i = col.Min.Value; i <= col.Max.Value && i < 16384; i++) sm.ColumnWidths[(int)i - 1] = col.Width.Value;
                    int maxRow = rows.Count > 0 ? rows.Keys.Max() : -1;
                    int maxCol = rows.Count > 0 ? rows.Values.SelectMany(d => d.Keys).DefaultIfEmpty(-1).Max() : -1;
                    for (int r = 0; r <= maxRow; r++)
                    {
                        var vals = new object[maxCol + 1];
                        if (rows.TryGetValue(r, out var d)) foreach (var kv in d) vals[kv.Key] = kv.Value;
                        sm.Rows.Add(vals);
                    }
                    result.Add(sm);
                }
            }
            return result;
        }
        static void ParseRef(string reference, out int row, out int col)
        {
            row = -1; col = 0;
            if (string.IsNullOrEmpty(reference)) return;
            int i = 0, c = 0;
            while (i < reference.Length && char.IsLetter(reference[i])) { c = c * 26 + (char.ToUpperInvariant(reference[i]) - 'A' + 1); i++; }
            col = c - 1;
            if (int.TryParse(reference.Substring(i), out var r)) row = r - 1;
        }
        static object ReadCell(S.Cell cell, List<string> shared, List<S.CellFormat> xfs, Dictionary<uint, string> fmts)
        {
            string raw = cell.CellValue?.Text;
            var type = cell.DataType?.Value;
            if (type == S.CellValues.InlineString) return cell.InlineString?.InnerText ?? "";
            if (raw == null) return null;
            if (type == S.CellValues.SharedString) return int.TryParse(raw, out var si) && si < shared.Count ? shared[si] : "";
            if (type == S.CellValues.Boolean) return raw == "1";
            if (type == S.CellValues.String || type == S.CellValues.Error) return raw;
            if (!double.TryParse(raw, NumberStyles.Float, Inv, out var num)) return raw;
            uint style = cell.StyleIndex?.Value ?? 0;
            if (style < xfs.Count)
            {
                uint fmt = xfs[(int)style].NumberFormatId?.Value ?? 0;
                bool isDate = (fmt >= 14 && fmt <= 22) || (fmt >= 45 && fmt <= 47) || (fmts.TryGetValue(fmt, out var code) && IsDateFormat(code));
                if (isDate) { try { return DateTime.FromOADate(num); } catch (ArgumentException) { } }
            }
            if (num == Math.Floor(num) && Math.Abs(num) < 1e15) return num >= int.MinValue && num <= int.MaxValue ? (object)(int)num : (long)num;
            return num;
        }
        static bool IsDateFormat(string code)
        {
            var c = System.Text.RegularExpressions.Regex.Replace(code ?? "", "\"[^\"]*\"|\\[[^\\]]*\\]", "").ToLowerInvariant();
            return c.IndexOfAny(new[] { 'y', 'd' }) >= 0 || (c.Contains("h") && c.Contains("m"));
        }

        // ---------------- html / mht ----------------
        public static string Html(DocumentContent content, string title)
        {
            var sb = new StringBuilder();
            sb.Append("<!DOCTYPE html>\r\n<html><head><meta charset=\"utf-8\"><title>").Append(WebUtility.HtmlEncode(title ?? "")).Append("</title>\r\n");
            sb.Append("<style>table{border-collapse:collapse;font-family:sans-serif;font-size:9pt}th,td{border:1px solid #999;padding:2px 4px;vertical-align:top}th{background:#eee}</style></head><body>\r\n");
            foreach (var b in content.Blocks)
            {
                if (b is TextBlock t) sb.Append(t.Bold ? "<h3>" : "<p>").Append(WebUtility.HtmlEncode(t.Text).Replace("\n", "<br/>")).Append(t.Bold ? "</h3>" : "</p>").Append("\r\n");
                else if (b is TableBlock tb)
                {
                    sb.Append("<table>\r\n<tr>");
                    foreach (var h in tb.Table.Headers) sb.Append("<th>").Append(WebUtility.HtmlEncode(h ?? "")).Append("</th>");
                    sb.Append("</tr>\r\n");
                    foreach (var r in tb.Table.Texts)
                    {
                        sb.Append("<tr>");
                        foreach (var c in r) sb.Append("<td>").Append(WebUtility.HtmlEncode(c ?? "").Replace("\r\n", "<br/>").Replace("\n", "<br/>")).Append("</td>");
                        sb.Append("</tr>\r\n");
                    }
                    sb.Append("</table>\r\n");
                }
                else if (b is PageBreakBlock) sb.Append("<div style=\"page-break-after:always\"></div>\r\n");
            }
            sb.Append("</body></html>\r\n");
            return sb.ToString();
        }
        public static void WriteMht(DocumentContent content, string path, string title)
        {
            string html = Html(content, title);
            string boundary = "----=_NextPart_" + Guid.NewGuid().ToString("N");
            var sb = new StringBuilder();
            sb.Append("From: <Saved by the program>\r\nSubject: ").Append(title ?? "").Append("\r\nMIME-Version: 1.0\r\n");
            sb.Append("Content-Type: multipart/related; type=\"text/html\"; boundary=\"").Append(boundary).Append("\"\r\n\r\n");
            sb.Append("This is a multi-part message in MIME format.\r\n\r\n--").Append(boundary).Append("\r\n");
            sb.Append("Content-Type: text/html; charset=\"utf-8\"\r\nContent-Transfer-Encoding: base64\r\nContent-Location: file:///index.html\r\n\r\n");
            string b64 = Convert.ToBase64String(Encoding.UTF8.GetBytes(html));
            for (int i = 0; i < b64.Length; i += 76) sb.Append(b64, i, Math.Min(76, b64.Length - i)).Append("\r\n");
            sb.Append("\r\n--").Append(boundary).Append("--\r\n");
            File.WriteAllText(path, sb.ToString(), Encoding.ASCII);
        }

        // ---------------- rtf ----------------
        static string RtfText(string s)
        {
            var sb = new StringBuilder();
            foreach (char c in s ?? "")
            {
                if (c == '\\' || c == '{' || c == '}') sb.Append('\\').Append(c);
                else if (c == '\n') sb.Append("\\line ");
                else if (c == '\r') continue;
                else if (c == '\t') sb.Append("\\tab ");
                else if (c < 0x20) continue;
                else if (c > 127) sb.Append("\\u").Append(((int)c > 32767 ? (int)c - 65536 : c).ToString(Inv)).Append('?');
                else sb.Append(c);
            }
            return sb.ToString();
        }
        public static string Rtf(DocumentContent content)
        {
            var sb = new StringBuilder("{\\rtf1\\ansi\\deff0{\\fonttbl{\\f0 Arial;}}{\\colortbl;\\red0\\green0\\blue0;}\\fs18\r\n");
            foreach (var b in content.Blocks)
            {
                if (b is TextBlock t) sb.Append("\\pard\\plain\\fs").Append(((int)(t.Size * 2)).ToString(Inv)).Append(t.Bold ? "\\b " : " ").Append(RtfText(t.Text)).Append(t.Bold ? "\\b0" : "").Append("\\par\r\n");
                else if (b is TableBlock tb)
                {
                    var tab = tb.Table;
                    int n = Math.Max(1, tab.Headers.Count);
                    int width = Math.Max(600, 9600 / n);
                    void Row(IEnumerable<string> cells, bool bold)
                    {
                        sb.Append("\\trowd\\trgaph60");
                        for (int i = 1; i <= n; i++) sb.Append("\\clbrdrt\\brdrs\\clbrdrl\\brdrs\\clbrdrb\\brdrs\\clbrdrr\\brdrs\\cellx").Append((i * width).ToString(Inv));
                        sb.Append("\r\n");
                        foreach (var c in cells) sb.Append("\\pard\\intbl\\fs16").Append(bold ? "\\b " : " ").Append(RtfText(c)).Append(bold ? "\\b0" : "").Append("\\cell ");
                        sb.Append("\\row\r\n");
                    }
                    Row(tab.Headers, true);
                    foreach (var r in tab.Texts) Row(r, false);
                    sb.Append("\\pard\\par\r\n");
                }
                else if (b is PageBreakBlock) sb.Append("\\page\r\n");
            }
            sb.Append("}");
            return sb.ToString();
        }

        // ---------------- docx ----------------
        public static void WriteDocx(DocumentContent content, string path, DocxDocumentOptions props)
        {
            using (var doc = WordprocessingDocument.Create(path, WordprocessingDocumentType.Document))
            {
                var main = doc.AddMainDocumentPart();
                var body = new W.Body();
                foreach (var b in content.Blocks)
                {
                    if (b is TextBlock t)
                    {
                        var rp = new W.RunProperties();
                        if (t.Bold) rp.Append(new W.Bold());
                        rp.Append(new W.FontSize { Val = ((int)(t.Size * 2)).ToString(Inv) });
                        body.Append(new W.Paragraph(new W.Run(rp, new W.Text(Clean(t.Text)) { Space = SpaceProcessingModeValues.Preserve })));
                    }
                    else if (b is TableBlock tb)
                    {
                        var table = new W.Table();
                        var bd = new W.TableBorders(
                            new W.TopBorder { Val = W.BorderValues.Single, Size = 4 }, new W.BottomBorder { Val = W.BorderValues.Single, Size = 4 },
                            new W.LeftBorder { Val = W.BorderValues.Single, Size = 4 }, new W.RightBorder { Val = W.BorderValues.Single, Size = 4 },
                            new W.InsideHorizontalBorder { Val = W.BorderValues.Single, Size = 4 }, new W.InsideVerticalBorder { Val = W.BorderValues.Single, Size = 4 });
                        table.Append(new W.TableProperties(bd, new W.TableWidth { Type = W.TableWidthUnitValues.Pct, Width = "5000" }));
                        W.TableRow MakeRow(IEnumerable<string> cells, bool bold)
                        {
                            var tr = new W.TableRow();
                            foreach (var c in cells)
                            {
                                var rp = new W.RunProperties(new W.FontSize { Val = "16" });
                                if (bold) rp.PrependChild(new W.Bold());
                                tr.Append(new W.TableCell(new W.Paragraph(new W.Run(rp, new W.Text(Clean(c)) { Space = SpaceProcessingModeValues.Preserve }))));
                            }
                            return tr;
                        }
                        table.Append(MakeRow(tb.Table.Headers, true));
                        foreach (var r in tb.Table.Texts) table.Append(MakeRow(r, false));
                        body.Append(table);
                        body.Append(new W.Paragraph());
                    }
                    else if (b is PageBreakBlock) body.Append(new W.Paragraph(new W.Run(new W.Break { Type = W.BreakValues.Page })));
                }
                main.Document = new W.Document(body);
                SetProperties(doc, props?.Title, props?.Author, props?.Subject, props?.Category, props?.Keywords, props?.Comments);
            }
        }

        // ---------------- pdf ----------------
        public static void WritePdf(DocumentContent content, string path, PdfDocumentOptions props) { using (var fs = File.Create(path)) WritePdf(content, fs, props); }
        public static void WritePdf(DocumentContent content, Stream stream, PdfDocumentOptions props) => PdfWriter.Write(content, stream, props);
    }
}
