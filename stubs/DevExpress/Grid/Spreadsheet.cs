// Stand-in for DevExpress.Spreadsheet (Workbook, Worksheet, Table): an in-memory workbook loaded from and saved to xlsx with the Open XML SDK, or to .xls (BIFF8) through XlsBiff.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using DevExpress.XtraPrinting;

namespace DevExpress.Spreadsheet
{
    /// <summary>
    /// Holds a workbook in memory and moves it to and from files through XlsBiff and TableWriters.
    /// Each worksheet stores its values in a dictionary. The key is the row shifted left 20 bits,
    /// combined with the column, so GetDataRange recovers the extents by splitting the keys again.
    /// LoadDocument copies the whole stream into memory and picks the reader by checking for a
    /// compound file. It then clears the sheets and rebuilds them from the values and column widths
    /// that were read. SaveDocument turns each sheet into a SheetModel through ToModel, carrying
    /// cell rows, column widths, wrapping, font sizes and tables, and hands the list to the writer
    /// chosen by the format.
    /// </summary>
    public enum DocumentFormat { Undefined, Xlsx, Xls, Xlsm, Csv, Text, OpenXml = Xlsx }
    public enum SpreadsheetVerticalAlignment { Top, Center, Bottom, Justify, Distributed }
    public enum SpreadsheetHorizontalAlignment { General, Left, Center, Right, Fill, Justify, CenterContinuous, Distributed }
    public enum BuiltInTableStyleId
    {
        TableStyleLight1, TableStyleLight2, TableStyleLight3, TableStyleLight4, TableStyleLight5, TableStyleLight6, TableStyleLight7, TableStyleLight8, TableStyleLight9,
        TableStyleLight10, TableStyleLight11, TableStyleLight12, TableStyleLight13, TableStyleLight14, TableStyleLight15, TableStyleLight16, TableStyleLight17,
        TableStyleLight18, TableStyleLight19, TableStyleLight20, TableStyleLight21, TableStyleMedium1, TableStyleMedium2, TableStyleMedium3, TableStyleMedium4,
        TableStyleMedium9, TableStyleDark1
    }

    public class DocumentProperties
    {
        public string Application { get; set; } = "";
        public string Author { get; set; } = "";
        public string Category { get; set; } = "";
        public string Company { get; set; } = "";
        public string Description { get; set; } = "";
        public string Keywords { get; set; } = "";
        public string Subject { get; set; } = "";
        public string Title { get; set; } = "";
        public DateTime Created { get; set; } = DateTime.Now;
    }

    public interface IWorkbook : IDisposable
    {
        WorksheetCollection Worksheets { get; }
        DocumentProperties DocumentProperties { get; }
    }

    /// <summary>A workbook of worksheets; loads and saves xlsx files.</summary>
    public class Workbook : IWorkbook
    {
        public Workbook() { Worksheets = new WorksheetCollection(this); Worksheets.Add("Sheet1"); }
        public WorksheetCollection Worksheets { get; }
        public DocumentProperties DocumentProperties { get; } = new DocumentProperties();
        public TableStyleCollection TableStyles { get; } = new TableStyleCollection();

        public bool LoadDocument(string fileName) => LoadDocument(fileName, DocumentFormat.Undefined);
        public bool LoadDocument(string fileName, DocumentFormat format) { using (var fs = File.OpenRead(fileName)) return LoadDocument(fs, format); }
        /// <summary>Loads an xlsx package or a BIFF8 .xls workbook (told apart by the content).</summary>
        public bool LoadDocument(Stream stream, DocumentFormat format)
        {
            // The format argument is ignored here, since the reader is chosen from the content
            // alone, and the method returns true or throws; the library's LoadDocument honours a
            // given format and reports a failed load by returning false.
            var ms = new MemoryStream(); stream.CopyTo(ms); var data = ms.ToArray(); ms.Position = 0;
            var sheets = XlsBiff.IsCompoundFile(data) ? XlsBiff.Read(data) : TableWriters.ReadWorkbook(ms);
            Worksheets.ClearAll();
            foreach (var s in sheets)
            {
                var ws = Worksheets.Add(s.Name);
                for (int r = 0; r < s.Rows.Count; r++)
                    for (int c = 0; c < s.Rows[r].Length; c++)
                        if (s.Rows[r][c] != null) ws.SetValue(r, c, s.Rows[r][c]);
                foreach (var kv in s.ColumnWidths) ws.Columns[kv.Key].WidthInCharacters = kv.Value;
            }
            if (Worksheets.Count == 0) Worksheets.Add("Sheet1");
            return true;
        }
        public void SaveDocument(string fileName) => SaveDocument(fileName, DocumentFormat.Xlsx);
        public void SaveDocument(string fileName, DocumentFormat format) { using (var fs = File.Create(fileName)) SaveDocument(fs, format); }
        /// <summary>Writes every worksheet, its tables and the document properties as xlsx (as BIFF8 cells for Xls).</summary>
        public void SaveDocument(Stream stream, DocumentFormat format)
        {
            var models = Worksheets.Cast<Worksheet>().Select(w => w.ToModel()).ToList();
            var p = DocumentProperties;
            var opts = new XlDocumentOptions { Application = p.Application, Author = p.Author, Category = p.Category, Company = p.Company, Comments = p.Description, Tags = p.Keywords, Subject = p.Subject, Title = p.Title };
            if (format == DocumentFormat.Xls) XlsBiff.Write(models, stream); else TableWriters.WriteWorkbook(models, stream, opts);
        }
        /// <summary>
        /// BeginUpdate and EndUpdate do nothing in this stub, unlike the library, where changes
        /// between them are batched until EndUpdate; Dispose likewise releases nothing here.
        /// </summary>
        public void BeginUpdate() { }
        public void EndUpdate() { }
        public void Dispose() { }
    }

    public class WorksheetCollection : IEnumerable<Worksheet>
    {
        private readonly Workbook _owner;
        private readonly List<Worksheet> _list = new List<Worksheet>();
        private Worksheet _active;
        internal WorksheetCollection(Workbook owner) { _owner = owner; }
        public int Count => _list.Count;
        public Worksheet this[int index] => _list[index];
        public Worksheet this[string name] => _list.FirstOrDefault(w => string.Equals(w.Name, name, StringComparison.OrdinalIgnoreCase));
        public Worksheet ActiveWorksheet { get => _active ?? _list.FirstOrDefault(); set => _active = value; }
        public Worksheet Add() => Add(null);
        /// <summary>Adds an empty sheet; a name already in the workbook (ignoring case) is refused, as Excel needs unique names.</summary>
        public Worksheet Add(string name)
        {
            if (!string.IsNullOrWhiteSpace(name) && this[name] != null) throw new ArgumentException("A worksheet with this name already exists: " + name, nameof(name));
            string n = string.IsNullOrWhiteSpace(name) ? "Sheet" + (_list.Count + 1) : name;
            string b = n; int i = 2;
            while (this[n] != null) n = b + " (" + i++ + ")";
            var ws = new Worksheet(_owner, n);
            _list.Add(ws);
            return ws;
        }
        public void RemoveAt(int index) { var w = _list[index]; _list.RemoveAt(index); if (_active == w) _active = null; }
        public void Remove(Worksheet sheet) { _list.Remove(sheet); if (_active == sheet) _active = null; }
        internal void ClearAll() { _list.Clear(); _active = null; }
        public IEnumerator<Worksheet> GetEnumerator() => _list.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => _list.GetEnumerator();
    }

    /// <summary>A sheet: cell values, column formatting and tables.</summary>
    public class Worksheet
    {
        private readonly Dictionary<long, object> _cells = new Dictionary<long, object>();
        internal Worksheet(Workbook wb, string name) { Workbook = wb; Name = name; Columns = new ColumnCollection(this); Rows = new RowCollection(this); Tables = new TableCollection(this); }
        public Workbook Workbook { get; }
        public string Name { get; set; }
        public ColumnCollection Columns { get; }
        public RowCollection Rows { get; }
        public TableCollection Tables { get; }
        public WorksheetHeaderFooterOptions HeaderFooterOptions { get; } = new WorksheetHeaderFooterOptions();
        public Range this[string reference] => Range(reference);
        public Cell Cells(int row, int column) => new Cell(this, row, column);

        static long Key(int r, int c) => ((long)r << 20) | (uint)c;
        internal object GetValue(int r, int c) => _cells.TryGetValue(Key(r, c), out var v) ? v : null;
        internal void SetValue(int r, int c, object v) { if (v == null || v is DBNull) _cells.Remove(Key(r, c)); else _cells[Key(r, c)] = v; }
        internal IEnumerable<KeyValuePair<long, object>> AllCells => _cells;

        public Range Range(string reference)
        {
            var parts = reference.Split(':');
            Parse(parts[0], out int r1, out int c1);
            int r2 = r1, c2 = c1;
            if (parts.Length > 1) Parse(parts[1], out r2, out c2);
            return new Range(this, Math.Min(r1, r2), Math.Min(c1, c2), Math.Max(r1, r2), Math.Max(c1, c2));
        }
        static void Parse(string a1, out int row, out int col)
        {
            int i = 0, c = 0;
            while (i < a1.Length && char.IsLetter(a1[i])) { c = c * 26 + char.ToUpperInvariant(a1[i]) - 'A' + 1; i++; }
            col = c - 1;
            row = int.Parse(a1.Substring(i)) - 1;
        }

        /// <summary>The smallest range from A1 that holds every non-empty cell.</summary>
        public Range GetDataRange()
        {
            int maxR = 0, maxC = 0;
            foreach (var k in _cells.Keys) { maxR = Math.Max(maxR, (int)(k >> 20)); maxC = Math.Max(maxC, (int)(k & 0xFFFFF)); }
            return new Range(this, 0, 0, maxR, maxC);
        }
        public Range GetUsedRange() => GetDataRange();

        /// <summary>Copies another sheet's cells, column formats and tables into this one.</summary>
        public void CopyFrom(Worksheet source)
        {
            _cells.Clear();
            foreach (var kv in source._cells) _cells[kv.Key] = kv.Value;
            Columns.CopyFrom(source.Columns);
            Tables.Clear();
            foreach (var t in source.Tables) Tables.Add(new Range(this, t.Range.TopRowIndex, t.Range.LeftColumnIndex, t.Range.BottomRowIndex, t.Range.RightColumnIndex), t.HasHeaders).CopyFrom(t);
        }

        /// <summary>Cell rows with the widths, wrapping, font sizes and tables set on the sheet.</summary>
        internal SheetModel ToModel()
        {
            var m = new SheetModel { Name = Name };
            var range = _cells.Count > 0 ? GetDataRange() : null;
            if (range != null)
                for (int r = 0; r <= range.BottomRowIndex; r++)
                {
                    var vals = new object[range.RightColumnIndex + 1];
                    for (int c = 0; c < vals.Length; c++) vals[c] = GetValue(r, c);
                    m.Rows.Add(vals);
                }
            foreach (var kv in Columns.Items)
            {
                if (kv.Value.WidthInCharacters > 0) m.ColumnWidths[kv.Key] = kv.Value.WidthInCharacters;
                if (kv.Value.Alignment.WrapText) m.WrapColumns.Add(kv.Key);
                if (kv.Value.Font.Size > 0) m.ColumnFontSizes[kv.Key] = kv.Value.Font.Size;
            }
            foreach (var t in Tables)
                m.Tables.Add(new TableModel { Name = t.Name, FirstRow = t.Range.TopRowIndex, LastRow = Math.Max(t.Range.BottomRowIndex, t.Range.TopRowIndex + 1), FirstColumn = t.Range.LeftColumnIndex, LastColumn = t.Range.RightColumnIndex, HasHeaders = t.HasHeaders, ShowTotals = t.ShowTotals, StyleName = t.Style?.Name ?? "TableStyleMedium2" });
            return m;
        }
    }

    public class WorksheetHeaderFooterOptions
    {
        public bool DifferentFirst { get; set; }
        public bool DifferentOddEven { get; set; }
    }

    public class Cell
    {
        private readonly Worksheet _ws;
        internal Cell(Worksheet ws, int row, int column) { _ws = ws; RowIndex = row; ColumnIndex = column; }
        public int RowIndex { get; }
        public int ColumnIndex { get; }
        public CellValue Value { get => new CellValue(_ws.GetValue(RowIndex, ColumnIndex)); set => _ws.SetValue(RowIndex, ColumnIndex, value?.ObjectValue); }
        public void SetValue(object value) => _ws.SetValue(RowIndex, ColumnIndex, value);
        public string DisplayText => Convert.ToString(_ws.GetValue(RowIndex, ColumnIndex));
    }
    public class CellValue
    {
        public CellValue(object value) { ObjectValue = value is DBNull ? null : value; }
        public object ObjectValue { get; }
        public bool IsEmpty => ObjectValue == null;
        public bool IsText => ObjectValue is string;
        public bool IsNumeric => ObjectValue != null && !(ObjectValue is string) && !(ObjectValue is bool) && !(ObjectValue is DateTime);
        public string TextValue => ObjectValue as string;
        public double NumericValue => IsNumeric ? Convert.ToDouble(ObjectValue) : 0;
        public DateTime DateTimeValue => ObjectValue is DateTime d ? d : DateTime.MinValue;
        public bool BooleanValue => ObjectValue is bool b && b;
        public override string ToString() => Convert.ToString(ObjectValue);
        public static implicit operator CellValue(string s) => new CellValue(s);
        public static implicit operator CellValue(double d) => new CellValue(d);
        public static implicit operator CellValue(DateTime d) => new CellValue(d);
        public static implicit operator CellValue(bool b) => new CellValue(b);
    }

    /// <summary>A rectangle of cells, indices from 0.</summary>
    public class Range
    {
        internal Range(Worksheet ws, int top, int left, int bottom, int right) { Worksheet = ws; TopRowIndex = top; LeftColumnIndex = left; BottomRowIndex = bottom; RightColumnIndex = right; }
        public Worksheet Worksheet { get; }
        public int TopRowIndex { get; }
        public int LeftColumnIndex { get; }
        public int BottomRowIndex { get; }
        public int RightColumnIndex { get; }
        public int RowCount => BottomRowIndex - TopRowIndex + 1;
        public int ColumnCount => RightColumnIndex - LeftColumnIndex + 1;
        public string GetReferenceA1() => TableWriters.ColumnName(LeftColumnIndex) + (TopRowIndex + 1) + ":" + TableWriters.ColumnName(RightColumnIndex) + (BottomRowIndex + 1);
        public CellValue Value { get => new CellValue(Worksheet.GetValue(TopRowIndex, LeftColumnIndex)); set => Worksheet.SetValue(TopRowIndex, LeftColumnIndex, value?.ObjectValue); }
        public Cell this[int row, int column] => new Cell(Worksheet, TopRowIndex + row, LeftColumnIndex + column);
    }

    public class SpreadsheetFont
    {
        public double Size { get; set; }
        public bool Bold { get; set; }
        public string Name { get; set; } = "";
    }
    public class Alignment
    {
        public bool WrapText { get; set; }
        public SpreadsheetVerticalAlignment Vertical { get; set; } = SpreadsheetVerticalAlignment.Bottom;
        public SpreadsheetHorizontalAlignment Horizontal { get; set; }
    }
    /// <summary>Formatting of one column.</summary>
    public class Column
    {
        internal Column(int index) { Index = index; }
        public int Index { get; }
        public double WidthInCharacters { get; set; }
        public double Width { get => WidthInCharacters * 7; set => WidthInCharacters = value / 7; }
        public bool Visible { get; set; } = true;
        public Alignment Alignment { get; } = new Alignment();
        public SpreadsheetFont Font { get; } = new SpreadsheetFont();
        internal void CopyFrom(Column c)
        {
            WidthInCharacters = c.WidthInCharacters; Visible = c.Visible;
            Alignment.WrapText = c.Alignment.WrapText; Alignment.Vertical = c.Alignment.Vertical; Alignment.Horizontal = c.Alignment.Horizontal;
            Font.Size = c.Font.Size; Font.Bold = c.Font.Bold; Font.Name = c.Font.Name;
        }
    }
    public class ColumnCollection
    {
        private readonly Worksheet _ws;
        internal readonly SortedDictionary<int, Column> Items = new SortedDictionary<int, Column>();
        internal ColumnCollection(Worksheet ws) { _ws = ws; }
        public Column this[int index] { get { if (!Items.TryGetValue(index, out var c)) Items[index] = c = new Column(index); return c; } }
        public Column this[string name] { get { int c = 0; foreach (char ch in name) c = c * 26 + char.ToUpperInvariant(ch) - 'A' + 1; return this[c - 1]; } }
        /// <summary>Sets each column's width to fit its longest text (at most 100 characters).</summary>
        public void AutoFit(int first, int last)
        {
            var range = _ws.GetDataRange();
            for (int c = first; c <= last; c++)
            {
                int len = 0;
                for (int r = 0; r <= range.BottomRowIndex; r++)
                {
                    var v = _ws.GetValue(r, c);
                    if (v == null) continue;
                    string s = v is DateTime d ? d.ToString("yyyy-MM-dd HH:mm:ss") : Convert.ToString(v);
                    foreach (var line in s.Split('\n')) len = Math.Max(len, line.Length);
                }
                this[c].WidthInCharacters = Math.Min(100, Math.Max(8, len + 2));
            }
        }
        internal void CopyFrom(ColumnCollection other) { Items.Clear(); foreach (var kv in other.Items) this[kv.Key].CopyFrom(kv.Value); }
    }
    public class Row { internal Row(int index) { Index = index; } public int Index { get; } public double Height { get; set; } public bool Visible { get; set; } = true; }
    public class RowCollection
    {
        private readonly Worksheet _ws;
        private readonly Dictionary<int, Row> _rows = new Dictionary<int, Row>();
        internal RowCollection(Worksheet ws) { _ws = ws; }
        public Row this[int index] { get { if (!_rows.TryGetValue(index, out var r)) _rows[index] = r = new Row(index); return r; } }
        /// <summary>
        /// Row AutoFit has an empty body here, so row heights stay as they were set, unlike the
        /// library, which fits each row's height to its content.
        /// </summary>
        public void AutoFit(int first, int last) { }
    }

    public class TableStyle
    {
        internal TableStyle(string name) { Name = name; }
        public string Name { get; }
        /// <summary>
        /// BuiltIn is fixed at true here, even for a style fetched by an arbitrary name, unlike the
        /// library, where a custom style reports false.
        /// </summary>
        public bool BuiltIn => true;
    }
    public class TableStyleCollection
    {
        public TableStyle this[BuiltInTableStyleId id] => new TableStyle(id.ToString());
        public TableStyle this[string name] => new TableStyle(name);
        public TableStyle DefaultStyle => new TableStyle("TableStyleMedium2");
    }

    /// <summary>A table over a range of a sheet (written as an Excel table with filter buttons and a style).</summary>
    public class Table
    {
        internal Table(Range range, bool hasHeaders, string name) { Range = range; HasHeaders = hasHeaders; Name = name; }
        public Range Range { get; }
        public bool HasHeaders { get; }
        public string Name { get; set; }
        public bool ShowTotals { get; set; }
        public bool ShowHeaders => HasHeaders;
        public TableStyle Style { get; set; }
        public Range DataRange => new Range(Range.Worksheet, Range.TopRowIndex + (HasHeaders ? 1 : 0), Range.LeftColumnIndex, Range.BottomRowIndex, Range.RightColumnIndex);
        internal void CopyFrom(Table t) { ShowTotals = t.ShowTotals; Style = t.Style; }
    }
    public class TableCollection : IEnumerable<Table>
    {
        private readonly Worksheet _ws;
        private readonly List<Table> _list = new List<Table>();
        internal TableCollection(Worksheet ws) { _ws = ws; }
        public int Count => _list.Count;
        public Table this[int index] => _list[index];
        public Table Add(Range range, bool hasHeaders)
        {
            var t = new Table(range, hasHeaders, "Table" + (_list.Count + 1)) { Style = new TableStyle("TableStyleMedium2") };
            _list.Add(t);
            return t;
        }
        public Table Add(Range range, string name, bool hasHeaders) { var t = Add(range, hasHeaders); t.Name = name; return t; }
        public void Remove(Table t) => _list.Remove(t);
        internal void Clear() => _list.Clear();
        public IEnumerator<Table> GetEnumerator() => _list.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => _list.GetEnumerator();
    }
}
