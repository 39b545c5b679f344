// Stand-in helper for the DevExpress export engine: writes a DataTable or a picture as csv, text, html, mht, rtf, xls, xlsx or pdf files.
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Security;
using System.Text;

namespace DevExpress.DashboardCommon.Native
{
    internal static class TableExport
    {
        static string Cell(object v) => v == null || v is DBNull ? "" : Convert.ToString(v, CultureInfo.CurrentCulture);

        static IEnumerable<string[]> Lines(DataTable t, bool header = true)
        {
            if (header) yield return t.Columns.Cast<DataColumn>().Select(c => c.Caption).ToArray();
            foreach (DataRow r in t.Rows) yield return r.ItemArray.Select(Cell).ToArray();
        }

        public static void Csv(DataTable t, string path) => File.WriteAllText(path, string.Join("\r\n", Lines(t).Select(l =>
            string.Join(",", l.Select(c => c.IndexOfAny(new[] { ',', '"', '\r', '\n' }) >= 0 ? "\"" + c.Replace("\"", "\"\"") + "\"" : c)))) + "\r\n", new UTF8Encoding(true));

        public static string Tsv(DataTable t, bool header) => string.Join("\r\n", Lines(t, header).Select(l => string.Join("\t", l)));

        public static void Text(DataTable t, string path) => File.WriteAllText(path, Tsv(t, true) + "\r\n", new UTF8Encoding(true));

        public static string HtmlTable(DataTable t)
        {
            var sb = new StringBuilder("<table border=\"1\" cellspacing=\"0\" cellpadding=\"3\">\r\n<tr>");
            foreach (DataColumn c in t.Columns) sb.Append("<th>").Append(WebUtility.HtmlEncode(c.Caption)).Append("</th>");
            sb.Append("</tr>\r\n");
            foreach (DataRow r in t.Rows)
                sb.Append("<tr>").Append(string.Concat(r.ItemArray.Select(v => "<td>" + WebUtility.HtmlEncode(Cell(v)) + "</td>"))).Append("</tr>\r\n");
            return sb.Append("</table>").ToString();
        }

        public static string HtmlDocument(DataTable t) =>
            "<!DOCTYPE html>\r\n<html><head><meta charset=\"utf-8\"><title>" + WebUtility.HtmlEncode(t.TableName) + "</title></head><body>\r\n" + HtmlTable(t) + "\r\n</body></html>\r\n";

        public static void Html(DataTable t, string path) => File.WriteAllText(path, HtmlDocument(t), new UTF8Encoding(false));

        public static void Mht(DataTable t, string path)
        {
            var html = Convert.ToBase64String(Encoding.UTF8.GetBytes(HtmlDocument(t)), Base64FormattingOptions.InsertLineBreaks);
            File.WriteAllText(path, "MIME-Version: 1.0\r\nContent-Type: multipart/related; boundary=\"----=_NextPart\"\r\n\r\n------=_NextPart\r\n" +
                "Content-Type: text/html; charset=\"utf-8\"\r\nContent-Transfer-Encoding: base64\r\nContent-Location: file:///index.html\r\n\r\n" + html + "\r\n------=_NextPart--\r\n");
        }

        static string RtfEscape(string s)
        {
            var sb = new StringBuilder();
            foreach (char ch in s)
            {
                if (ch == '\\' || ch == '{' || ch == '}') sb.Append('\\').Append(ch);
                else if (ch == '\n') sb.Append("\\line ");
                else if (ch == '\r') { }
                else if (ch > 127) sb.Append("\\u").Append((short)ch).Append('?');
                else sb.Append(ch);
            }
            return sb.ToString();
        }

        public static void Rtf(DataTable t, string path)
        {
            var sb = new StringBuilder("{\\rtf1\\ansi\\deff0{\\fonttbl{\\f0 Arial;}}\\fs18\r\n");
            int n = Math.Max(1, t.Columns.Count), width = 9000 / n;
            foreach (var line in Lines(t))
            {
                sb.Append("\\trowd");
                for (int i = 1; i <= n; i++) sb.Append("\\clbrdrt\\brdrs\\clbrdrb\\brdrs\\clbrdrl\\brdrs\\clbrdrr\\brdrs\\cellx").Append(i * width);
                foreach (var c in line) sb.Append("\\pard\\intbl ").Append(RtfEscape(c)).Append("\\cell");
                sb.Append("\\row\r\n");
            }
            File.WriteAllText(path, sb.Append('}').ToString(), Encoding.ASCII);
        }

        /// <summary>Excel 2003 XML spreadsheet (opens in Excel as .xls).</summary>
        public static void Xls(DataTable t, string path)
        {
            var sb = new StringBuilder("<?xml version=\"1.0\"?>\r\n<?mso-application progid=\"Excel.Sheet\"?>\r\n<Workbook xmlns=\"urn:schemas-microsoft-com:office:spreadsheet\" xmlns:ss=\"urn:schemas-microsoft-com:office:spreadsheet\">\r\n<Worksheet ss:Name=\"Sheet1\"><Table>\r\n");
            bool first = true;
            foreach (var line in Lines(t))
            {
                sb.Append("<Row>");
                for (int i = 0; i < line.Length; i++)
                {
                    bool num = !first && IsNumeric(t.Columns[i].DataType);
                    sb.Append("<Cell><Data ss:Type=\"").Append(num ? "Number" : "String").Append("\">")
                      .Append(SecurityElement.Escape(num ? NumberText(t.Rows, i, line[i]) : line[i])).Append("</Data></Cell>");
                }
                sb.Append("</Row>\r\n");
                first = false;
            }
            File.WriteAllText(path, sb.Append("</Table></Worksheet>\r\n</Workbook>\r\n").ToString(), new UTF8Encoding(false));
        }

        static string NumberText(DataRowCollection rows, int col, string display) =>
            decimal.TryParse(display, NumberStyles.Any, CultureInfo.CurrentCulture, out var d) ? d.ToString(CultureInfo.InvariantCulture) : "0";

        static bool IsNumeric(Type t) => t == typeof(int) || t == typeof(long) || t == typeof(short) || t == typeof(byte) || t == typeof(decimal)
            || t == typeof(double) || t == typeof(float) || t == typeof(uint) || t == typeof(ulong) || t == typeof(ushort);

        static string ColName(int i) { var s = ""; i++; while (i > 0) { int m = (i - 1) % 26; s = (char)('A' + m) + s; i = (i - 1) / 26; } return s; }

        /// <summary>A minimal Office Open XML workbook with one sheet (inline strings, numbers as numbers).</summary>
        public static void Xlsx(DataTable t, string path)
        {
            var sheet = new StringBuilder("<?xml version=\"1.0\" encoding=\"UTF-8\" standalone=\"yes\"?><worksheet xmlns=\"http://schemas.openxmlformats.org/spreadsheetml/2006/main\"><sheetData>");
            int r = 1;
            foreach (var line in Lines(t))
            {
                sheet.Append("<row r=\"").Append(r).Append("\">");
                for (int i = 0; i < line.Length; i++)
                {
                    string refName = ColName(i) + r;
                    object raw = r > 1 ? t.Rows[r - 2][i] : null;
                    if (raw != null && !(raw is DBNull) && IsNumeric(t.Columns[i].DataType))
                        sheet.Append("<c r=\"").Append(refName).Append("\"><v>").Append(Convert.ToString(raw, CultureInfo.InvariantCulture)).Append("</v></c>");
                    else
                        sheet.Append("<c r=\"").Append(refName).Append("\" t=\"inlineStr\"><is><t>").Append(SecurityElement.Escape(line[i])).Append("</t></is></c>");
                }
                sheet.Append("</row>");
                r++;
            }
            sheet.Append("</sheetData></worksheet>");
            if (File.Exists(path)) File.Delete(path);
            using (var zip = ZipFile.Open(path, ZipArchiveMode.Create))
            {
                void Put(string name, string content) { using (var w = new StreamWriter(zip.CreateEntry(name).Open(), new UTF8Encoding(false))) w.Write(content); }
                Put("[Content_Types].xml", "<?xml version=\"1.0\" encoding=\"UTF-8\"?><Types xmlns=\"http://schemas.openxmlformats.org/package/2006/content-types\"><Default Extension=\"rels\" ContentType=\"application/vnd.openxmlformats-package.relationships+xml\"/><Default Extension=\"xml\" ContentType=\"application/xml\"/><Override PartName=\"/xl/workbook.xml\" ContentType=\"application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml\"/><Override PartName=\"/xl/worksheets/sheet1.xml\" ContentType=\"application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml\"/></Types>");
                Put("_rels/.rels", "<?xml version=\"1.0\" encoding=\"UTF-8\"?><Relationships xmlns=\"http://schemas.openxmlformats.org/package/2006/relationships\"><Relationship Id=\"rId1\" Type=\"http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument\" Target=\"xl/workbook.xml\"/></Relationships>");
                Put("xl/workbook.xml", "<?xml version=\"1.0\" encoding=\"UTF-8\"?><workbook xmlns=\"http://schemas.openxmlformats.org/spreadsheetml/2006/main\" xmlns:r=\"http://schemas.openxmlformats.org/officeDocument/2006/relationships\"><sheets><sheet name=\"Sheet1\" sheetId=\"1\" r:id=\"rId1\"/></sheets></workbook>");
                Put("xl/_rels/workbook.xml.rels", "<?xml version=\"1.0\" encoding=\"UTF-8\"?><Relationships xmlns=\"http://schemas.openxmlformats.org/package/2006/relationships\"><Relationship Id=\"rId1\" Type=\"http://schemas.openxmlformats.org/officeDocument/2006/relationships/worksheet\" Target=\"worksheets/sheet1.xml\"/></Relationships>");
                Put("xl/worksheets/sheet1.xml", sheet.ToString());
            }
        }

        public static void PdfText(DataTable t, string path, string title) =>
            Pdf.WriteText(path, title, Lines(t).Select(l => string.Join("   ", l)).ToList());
    }

    /// <summary>Writes minimal PDF files: lines of text in Helvetica, or one picture per page.</summary>
    internal static class Pdf
    {
        public static void WriteText(string path, string title, IList<string> lines)
        {
            const int perPage = 60;
            var pages = new List<byte[]>();
            for (int p = 0; p == 0 || p * perPage < lines.Count; p++)
            {
                var sb = new StringBuilder("BT /F1 9 Tf 36 806 Td 12 TL\n");
                foreach (var line in lines.Skip(p * perPage).Take(perPage))
                    sb.Append('(').Append(Escape(line.Length > 150 ? line.Substring(0, 150) : line)).Append(") '\n");
                sb.Append("ET\n");
                pages.Add(Encoding.GetEncoding(1252).GetBytes(sb.ToString()));
            }
            Write(path, title, pages, null, 595, 842);
        }

        /// <summary>One page the size of the picture, with the picture drawn over it (JPEG data).</summary>
        public static void WriteImage(string path, string title, Image image)
        {
            byte[] jpeg;
            using (var ms = new MemoryStream()) { image.Save(ms, ImageFormat.Jpeg); jpeg = ms.ToArray(); }
            int w = image.Width, h = image.Height;
            var content = Encoding.ASCII.GetBytes($"q {w} 0 0 {h} 0 0 cm /Im1 Do Q\n");
            Write(path, title, new List<byte[]> { content }, Tuple.Create(jpeg, w, h), w, h);
        }

        static string Escape(string s)
        {
            var sb = new StringBuilder();
            foreach (char c in s)
            {
                if (c == '(' || c == ')' || c == '\\') sb.Append('\\').Append(c);
                else if (c < 32) sb.Append(' ');
                else sb.Append(c > 255 ? '?' : c);
            }
            return sb.ToString();
        }

        static void Write(string path, string title, List<byte[]> pageContents, Tuple<byte[], int, int> image, int width, int height)
        {
            var objects = new List<byte[]>();
            int fontId = 3, imageId = 4, firstPage = 5;
            var kids = string.Join(" ", Enumerable.Range(0, pageContents.Count).Select(i => $"{firstPage + 2 * i} 0 R"));
            objects.Add(Ascii("<< /Type /Catalog /Pages 2 0 R >>"));
            objects.Add(Ascii($"<< /Type /Pages /Kids [{kids}] /Count {pageContents.Count} >>"));
            objects.Add(Ascii("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>"));
            if (image != null)
                objects.Add(Concat(Ascii($"<< /Type /XObject /Subtype /Image /Width {image.Item2} /Height {image.Item3} /ColorSpace /DeviceRGB /BitsPerComponent 8 /Filter /DCTDecode /Length {image.Item1.Length} >>\nstream\n"), image.Item1, Ascii("\nendstream")));
            else objects.Add(Ascii("<< >>"));
            for (int i = 0; i < pageContents.Count; i++)
            {
                string xobj = image != null ? $" /XObject << /Im1 {imageId} 0 R >>" : "";
                objects.Add(Ascii($"<< /Type /Page /Parent 2 0 R /MediaBox [0 0 {width} {height}] /Resources << /Font << /F1 {fontId} 0 R >>{xobj} >> /Contents {firstPage + 2 * i + 1} 0 R >>"));
                objects.Add(Concat(Ascii($"<< /Length {pageContents[i].Length} >>\nstream\n"), pageContents[i], Ascii("\nendstream")));
            }
            objects.Add(Ascii($"<< /Title ({Escape(title ?? "")}) /Producer (Event Log Observer) >>"));
            using (var fs = File.Create(path))
            {
                var offsets = new List<long>();
                fs.Write(Ascii("%PDF-1.4\n"), 0, 9);
                for (int i = 0; i < objects.Count; i++)
                {
                    offsets.Add(fs.Position);
                    var head = Ascii($"{i + 1} 0 obj\n");
                    fs.Write(head, 0, head.Length);
                    fs.Write(objects[i], 0, objects[i].Length);
                    var tail = Ascii("\nendobj\n");
                    fs.Write(tail, 0, tail.Length);
                }
                long xref = fs.Position;
                var sb = new StringBuilder($"xref\n0 {objects.Count + 1}\n0000000000 65535 f \n");
                foreach (var o in offsets) sb.Append(o.ToString("D10")).Append(" 00000 n \n");
                sb.Append($"trailer\n<< /Size {objects.Count + 1} /Root 1 0 R /Info {objects.Count} 0 R >>\nstartxref\n{xref}\n%%EOF\n");
                var end = Ascii(sb.ToString());
                fs.Write(end, 0, end.Length);
            }
        }

        static byte[] Ascii(string s) => Encoding.GetEncoding(1252).GetBytes(s);
        static byte[] Concat(params byte[][] parts) => parts.SelectMany(p => p).ToArray();
    }
}
