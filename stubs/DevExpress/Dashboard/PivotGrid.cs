// Stand-in for DevExpress.XtraPivotGrid: a pivot of the data source by row, column and data fields, shown in a DataGridView.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml.Linq;

namespace DevExpress.XtraPivotGrid
{
    public enum PivotArea { RowArea, ColumnArea, FilterArea, DataArea }
    public enum PivotRowTotalsLocation { Near, Far, Tree }
    public enum PivotTotalsLocation { Near, Far }
    public enum PivotSummaryType { Count, Sum, Min, Max, Average }

    public class PivotGridFieldOptions
    {
        /// <summary>
        /// Only stored and written to the layout; no menu item for the expression editor appears on
        /// the field, as it does in DevExpress when this is on.
        /// </summary>
        public bool ShowUnboundExpressionMenu { get; set; }
    }

    public class PivotGridField : Component
    {
        public PivotGridField() { }
        public PivotGridField(string fieldName, PivotArea area) { FieldName = fieldName; Area = area; }
        public string Name { get; set; }
        string m_FieldName, m_Caption; PivotArea m_Area; int m_AreaIndex = -1; bool m_Visible = true; PivotSummaryType m_SummaryType = PivotSummaryType.Sum;
        /// <summary>The control the field belongs to; a change of what the pivot is computed from recomputes it.</summary>
        internal PivotGridControl Owner { get; set; }
        T Set<T>(T value) { Owner?.RefreshData(); return value; }
        public string FieldName { get => m_FieldName; set { m_FieldName = value; Set(0); } }
        public string Caption { get => m_Caption; set { m_Caption = value; Set(0); } }
        public PivotArea Area { get => m_Area; set { m_Area = value; Set(0); } }
        public int AreaIndex { get => m_AreaIndex; set { m_AreaIndex = value; Set(0); } }
        public bool Visible { get => m_Visible; set { m_Visible = value; Set(0); } }
        public PivotSummaryType SummaryType { get => m_SummaryType; set { m_SummaryType = value; Set(0); } }
        public DevExpress.Data.UnboundColumnType UnboundType { get; set; }
        public string UnboundExpression { get; set; }
        public string UnboundFieldName { get; set; }
        public PivotGridFieldOptions Options { get; } = new PivotGridFieldOptions();
        public object Tag { get; set; }
        internal string DisplayName => string.IsNullOrEmpty(Caption) ? FieldName : Caption;
        public override string ToString() => DisplayName;
    }

    public class PivotGridFieldCollection : Collection<PivotGridField>
    {
        readonly PivotGridControl m_Owner;
        internal PivotGridFieldCollection(PivotGridControl owner) { m_Owner = owner; }
        /// <summary>The field with that field name, name or caption, or Nothing.</summary>
        public PivotGridField this[string name] => this.FirstOrDefault(f => f.FieldName == name) ?? this.FirstOrDefault(f => f.Name == name || f.Caption == name);
        public PivotGridField Add(string fieldName, PivotArea area) { var f = new PivotGridField(fieldName, area); Add(f); return f; }
        public void AddRange(PivotGridField[] fields) { foreach (var f in fields) Add(f); }
        protected override void InsertItem(int index, PivotGridField item) { base.InsertItem(index, item); item.Owner = m_Owner; m_Owner.RefreshData(); }
        protected override void RemoveItem(int index) { this[index].Owner = null; base.RemoveItem(index); m_Owner.RefreshData(); }
        protected override void ClearItems() { foreach (var f in this) f.Owner = null; base.ClearItems(); m_Owner.RefreshData(); }
    }

    /// <summary>Totals and lines of the pivot; a change recomputes the control's pivot.</summary>
    public class PivotGridOptionsView
    {
        readonly PivotGridControl m_Owner;
        internal PivotGridOptionsView(PivotGridControl owner) { m_Owner = owner; }
        PivotTotalsLocation m_ColLoc = PivotTotalsLocation.Far; PivotRowTotalsLocation m_RowLoc = PivotRowTotalsLocation.Far;
        bool m_ColGrand = true, m_ColTotals = true, m_RowGrand = true, m_RowTotals = true, m_Horz = true, m_Vert = true;
        void Changed() => m_Owner?.RefreshData();
        public PivotTotalsLocation ColumnTotalsLocation { get => m_ColLoc; set { m_ColLoc = value; Changed(); } }
        public PivotRowTotalsLocation RowTotalsLocation { get => m_RowLoc; set { m_RowLoc = value; Changed(); } }
        public bool ShowColumnGrandTotals { get => m_ColGrand; set { m_ColGrand = value; Changed(); } }
        public bool ShowColumnTotals { get => m_ColTotals; set { m_ColTotals = value; Changed(); } }
        public bool ShowRowGrandTotals { get => m_RowGrand; set { m_RowGrand = value; Changed(); } }
        public bool ShowRowTotals { get => m_RowTotals; set { m_RowTotals = value; Changed(); } }
        public bool ShowHorzLines { get => m_Horz; set { m_Horz = value; Changed(); } }
        public bool ShowVertLines { get => m_Vert; set { m_Vert = value; Changed(); } }
    }

    public class PivotGridOptionsBehavior { public bool CopyToClipboardWithFieldValues { get; set; } }
    public class PivotGridOptionsData { public bool CaseSensitive { get; set; } = true; }

    public class PivotGridCells
    {
        readonly PivotGridControl m_Owner;
        internal PivotGridCells(PivotGridControl owner) { m_Owner = owner; }
        public int ColumnCount => m_Owner.Result?.Columns.Count ?? 0;
        public int RowCount => m_Owner.Result?.Rows.Count ?? 0;
        Rectangle m_Selection;

        /// <summary>The selected block of cells (columns X.., rows Y..); set, it selects those cells in the grid; cleared when the user selects.</summary>
        public Rectangle Selection
        {
            get => m_Selection;
            set
            {
                var g = m_Owner.Grid;
                g.ClearSelection();
                for (int r = Math.Max(0, value.Top); r < Math.Min(value.Bottom, g.Rows.Count); r++)
                    for (int c = Math.Max(0, value.Left); c < Math.Min(value.Right, g.Columns.Count); c++) g.Rows[r].Cells[c].Selected = true;
                m_Selection = value;
            }
        }
        internal void ClearSelection() => m_Selection = Rectangle.Empty;

        /// <summary>Copies the selected cells as tab-separated text, with the field values (headers) if the option says so.</summary>
        public void CopySelectionToClipboard()
        {
            var text = m_Owner.SelectionText();
            if (!string.IsNullOrEmpty(text)) Clipboard.SetText(text);
        }
    }

    /// <summary>A pivot table: rows grouped by the row fields, one column per column-field value and data field.</summary>
    public class PivotGridControl : UserControl
    {
        internal readonly DataGridView Grid = new DataGridView
        {
            Dock = DockStyle.Fill, ReadOnly = true, AllowUserToAddRows = false, AllowUserToDeleteRows = false,
            SelectionMode = DataGridViewSelectionMode.CellSelect, RowHeadersVisible = false, BackgroundColor = SystemColors.Window
        };
        object m_DataSource;
        int m_UpdateCount;

        public PivotGridControl()
        {
            Fields = new PivotGridFieldCollection(this);
            OptionsView = new PivotGridOptionsView(this);
            Cells = new PivotGridCells(this);
            Controls.Add(Grid);
            Grid.CellMouseDown += (s, e) => Cells.ClearSelection();
            Grid.KeyDown += (s, e) => Cells.ClearSelection();
        }

        public PivotGridFieldCollection Fields { get; }
        public PivotGridCells Cells { get; }
        public PivotGridOptionsView OptionsView { get; }
        public PivotGridOptionsBehavior OptionsBehavior { get; } = new PivotGridOptionsBehavior();
        public PivotGridOptionsData OptionsData { get; } = new PivotGridOptionsData();
        public string DataMember { get; set; }
        public object DataSource { get => m_DataSource; set { m_DataSource = value; RefreshData(); } }
        /// <summary>The computed pivot shown in the grid.</summary>
        internal DataTable Result { get; private set; }

        public void BeginUpdate() => m_UpdateCount++;
        public void EndUpdate() { if (m_UpdateCount > 0 && --m_UpdateCount == 0) RefreshData(); }

        /// <summary>Puts a field for every column of the data source in the filter area.</summary>
        public void RetrieveFields()
        {
            var t = SourceTable();
            if (t == null) return;
            BeginUpdate();
            Fields.Clear();
            foreach (DataColumn c in t.Columns) Fields.Add(new PivotGridField(c.ColumnName, PivotArea.FilterArea) { Caption = c.Caption });
            EndUpdate();
        }

        public void RefreshData()
        {
            if (m_UpdateCount > 0) return;
            Result = Compute();
            Cells?.ClearSelection();
            Grid.DataSource = Result;
            Grid.CellBorderStyle = OptionsView.ShowHorzLines && OptionsView.ShowVertLines ? DataGridViewCellBorderStyle.Single
                : OptionsView.ShowHorzLines ? DataGridViewCellBorderStyle.SingleHorizontal
                : OptionsView.ShowVertLines ? DataGridViewCellBorderStyle.SingleVertical : DataGridViewCellBorderStyle.None;
        }

        DataTable SourceTable()
        {
            var t = m_DataSource is DataSet ds && !string.IsNullOrEmpty(DataMember) && ds.Tables.Contains(DataMember) ? ds.Tables[DataMember]
                : DevExpress.DashboardCommon.DataSourceHelper.GetTable(m_DataSource, DataMember);
            if (t == null) return null;
            t = t.Copy();
            foreach (var f in Fields.Where(f => !string.IsNullOrEmpty(f.UnboundExpression) && !t.Columns.Contains(f.FieldName ?? "")))
            {
                // The expression is in the criteria language, as the grid's calculated columns: each row's value, null where it fails.
                var col = t.Columns.Add(f.FieldName, UnboundClr(f));
                DevExpress.Data.Filtering.CriteriaOperator op = null;
                try { op = DevExpress.Data.Filtering.CriteriaOperator.Parse(f.UnboundExpression); } catch (Exception) { }
                foreach (DataRow r in t.Rows)
                {
                    object v = null;
                    try { v = op?.Evaluate(n => t.Columns.Contains(n) && !(r[n] is DBNull) ? r[n] : null); if (v != null && col.DataType == typeof(decimal)) v = Convert.ToDecimal(v, System.Globalization.CultureInfo.InvariantCulture); } catch (Exception) { v = null; }
                    r[col] = v ?? DBNull.Value;
                }
            }
            return t;
        }

        /// <summary>
        /// Only the Decimal unbound type gets a typed column; every other UnboundType, Integer,
        /// DateTime, String and Boolean included, gives an object column, whereas DevExpress types
        /// the column by UnboundType.
        /// </summary>
        static Type UnboundClr(PivotGridField f) => f.UnboundType == DevExpress.Data.UnboundColumnType.Decimal ? typeof(decimal) : typeof(object);

        /// <summary>The visible fields of the area: those without an AreaIndex in the order added, each with one put at that position.</summary>
        IEnumerable<PivotGridField> InArea(PivotArea area)
        {
            var inArea = Fields.Where(f => f.Visible && f.Area == area).ToList();
            var list = inArea.Where(f => f.AreaIndex < 0).ToList();
            foreach (var f in inArea.Where(f => f.AreaIndex >= 0).OrderBy(f => f.AreaIndex)) list.Insert(Math.Min(f.AreaIndex, list.Count), f);
            return list;
        }

        DataTable Compute()
        {
            var result = new DataTable("Pivot");
            var src = SourceTable();
            if (src == null) return result;
            var cmp = OptionsData.CaseSensitive ? StringComparer.Ordinal : StringComparer.OrdinalIgnoreCase;
            // Fields in the filter area take no part in the result and no filter values are
            // applied, so every source row is summarised, unlike DevExpress, where filtering on a
            // field limits the rows the pivot counts.
            var rowFields = InArea(PivotArea.RowArea).Where(f => src.Columns.Contains(f.FieldName ?? "")).ToList();
            var colFields = InArea(PivotArea.ColumnArea).Where(f => src.Columns.Contains(f.FieldName ?? "")).ToList();
            var dataFields = InArea(PivotArea.DataArea).Where(f => src.Columns.Contains(f.FieldName ?? "")).ToList();
            var rows = src.Rows.Cast<DataRow>().ToList();
            string Key(DataRow r, List<PivotGridField> fs) => string.Join(" | ", fs.Select(f => Convert.ToString(r[f.FieldName])));

            string Str(DataRow r, PivotGridField f) => Convert.ToString(r[f.FieldName]);
            bool Matches(DataRow r, List<PivotGridField> fs, string[] prefix) { for (int i = 0; i < prefix.Length; i++) if (!cmp.Equals(Str(r, fs[i]), prefix[i])) return false; return true; }
            // The value combinations of the fields, in order, each group's total (a shorter prefix) before or after its members as asked.
            List<string[]> Entries(List<PivotGridField> fs, int level, string[] prefix, List<DataRow> rs, bool totals, bool near)
            {
                var list = new List<string[]>();
                foreach (var v in rs.Select(r => Str(r, fs[level])).Distinct(cmp).OrderBy(x => x, cmp))
                {
                    var p = prefix.Concat(new[] { v }).ToArray();
                    if (level == fs.Count - 1) { list.Add(p); continue; }
                    var children = Entries(fs, level + 1, p, rs.Where(r => cmp.Equals(Str(r, fs[level]), v)).ToList(), totals, near);
                    if (totals && near) list.Add(p);
                    list.AddRange(children);
                    if (totals && !near) list.Add(p);
                }
                return list;
            }

            foreach (var f in rowFields) result.Columns.Add(Unique(result, f.DisplayName), typeof(string));
            var valueColumns = new List<Tuple<string[], PivotGridField, string>>();
            void AddValueColumn(string[] colKey, PivotGridField df, string caption)
            {
                var name = Unique(result, caption);
                result.Columns.Add(name, typeof(object)).ExtendedProperties["PivotTotal"] = colKey == null || colKey.Length < colFields.Count;
                valueColumns.Add(Tuple.Create(colKey, df, name));
            }
            var measures = dataFields.Count > 0 ? dataFields.Cast<PivotGridField>().ToList() : new List<PivotGridField> { null };
            bool colNear = OptionsView.ColumnTotalsLocation == PivotTotalsLocation.Near;
            void AddGrandColumns() { if (colFields.Count > 0 && OptionsView.ShowColumnGrandTotals) foreach (var df in measures) AddValueColumn(null, df, "Grand Total" + (df == null ? "" : " - " + df.DisplayName)); }
            if (colNear) AddGrandColumns();
            var colKeys = colFields.Count == 0 ? new List<string[]> { new string[0] } : Entries(colFields, 0, new string[0], rows, OptionsView.ShowColumnTotals, colNear);
            foreach (var ck in colKeys)
            {
                var caption = ck.Length == 0 ? "" : ck.Length < colFields.Count ? string.Join(" | ", ck) + " Total" : string.Join(" | ", ck);
                foreach (var df in measures)
                    AddValueColumn(ck, df, string.Join(" - ", new[] { caption, df?.DisplayName ?? (caption == "" ? "Count" : "") }.Where(x => x != "")));
            }
            if (!colNear) AddGrandColumns();

            object Summary(IEnumerable<DataRow> rs, PivotGridField df)
            {
                if (df == null || df.SummaryType == PivotSummaryType.Count) return rs.Count(r => df == null || !(r[df.FieldName] is DBNull));
                var values = rs.Select(r => r[df.FieldName]).Where(v => !(v is DBNull)).Select(v => { try { return (decimal?)Convert.ToDecimal(v); } catch (Exception) { return null; } })
                    .Where(v => v.HasValue).Select(v => v.Value).ToList();
                if (values.Count == 0) return DBNull.Value;
                switch (df.SummaryType)
                {
                    case PivotSummaryType.Min: return values.Min();
                    case PivotSummaryType.Max: return values.Max();
                    case PivotSummaryType.Average: return values.Average();
                    default: return values.Sum();
                }
            }

            var totalRows = new HashSet<int>();
            result.ExtendedProperties["PivotTotalRows"] = totalRows;
            void AddRow(IEnumerable<DataRow> rs, string[] labels, bool total)
            {
                if (total) totalRows.Add(result.Rows.Count);
                var list = rs.ToList();
                var values = new List<object>(labels);
                foreach (var vc in valueColumns)
                {
                    var part = vc.Item1 == null || colFields.Count == 0 ? list : list.Where(r => Matches(r, colFields, vc.Item1)).ToList();
                    values.Add(part.Count == 0 ? DBNull.Value : Summary(part, vc.Item2));
                }
                result.Rows.Add(values.ToArray());
            }

            // Tree puts group totals before their members as Near does, and the grand total row
            // goes last as with Far; row values stay in flat columns, one per row field, rather
            // than in the indented tree DevExpress draws for this setting.
            bool rowNear = OptionsView.RowTotalsLocation != PivotRowTotalsLocation.Far;
            void AddGrandRow() { if (OptionsView.ShowRowGrandTotals && rowFields.Count > 0) AddRow(rows, rowFields.Select((f, i) => i == 0 ? "Grand Total" : "").ToArray(), true); }
            if (OptionsView.RowTotalsLocation == PivotRowTotalsLocation.Near) AddGrandRow();
            if (rowFields.Count == 0) { if (rows.Count > 0) AddRow(rows, new string[0], false); }
            else
                foreach (var rk in Entries(rowFields, 0, new string[0], rows, OptionsView.ShowRowTotals, rowNear))
                    AddRow(rows.Where(r => Matches(r, rowFields, rk)),
                        rowFields.Select((f, i) => i < rk.Length - 1 || (i == rk.Length - 1 && rk.Length == rowFields.Count) ? rk[i] : i == rk.Length - 1 ? rk[i] + " Total" : "").ToArray(), rk.Length < rowFields.Count);
            if (OptionsView.RowTotalsLocation != PivotRowTotalsLocation.Near) AddGrandRow();
            return result;
        }

        static string Unique(DataTable t, string name)
        {
            name = string.IsNullOrEmpty(name) ? "Column" : name;
            string u = name; int n = 1;
            while (t.Columns.Contains(u)) u = name + " (" + (++n) + ")";
            return u;
        }

        /// <summary>The pivot as computed, for a chart of its cells.</summary>
        internal DataTable ChartTable()
        {
            if (Result == null) RefreshData();
            var t = Result.Copy();
            var totals = Result.ExtendedProperties["PivotTotalRows"] as HashSet<int>;
            for (int i = t.Rows.Count - 1; i >= 0; i--) if (totals != null && totals.Contains(i)) t.Rows.RemoveAt(i);
            foreach (var c in Result.Columns.Cast<DataColumn>().Where(c => c.ExtendedProperties["PivotTotal"] is bool b && b)) t.Columns.Remove(c.ColumnName);
            return t;
        }

        internal string SelectionText()
        {
            var sel = Cells.Selection;
            if (!sel.IsEmpty && Result != null)
            {
                // The block set through Cells.Selection, read from the pivot itself (the grid has no rows until it is shown).
                var cs = Enumerable.Range(Math.Max(0, sel.Left), Math.Max(0, Math.Min(sel.Right, Result.Columns.Count) - Math.Max(0, sel.Left))).ToList();
                var rs = Enumerable.Range(Math.Max(0, sel.Top), Math.Max(0, Math.Min(sel.Bottom, Result.Rows.Count) - Math.Max(0, sel.Top))).ToList();
                if (cs.Count == 0 || rs.Count == 0) return "";
                var b = new StringBuilder();
                if (OptionsBehavior.CopyToClipboardWithFieldValues) b.AppendLine(string.Join("\t", cs.Select(c => Result.Columns[c].Caption)));
                foreach (var r in rs) b.AppendLine(string.Join("\t", cs.Select(c => Result.Rows[r][c] is DBNull ? "" : Convert.ToString(Result.Rows[r][c]))));
                return b.ToString();
            }
            var cells = Grid.SelectedCells.Cast<DataGridViewCell>().ToList();
            if (cells.Count == 0) return "";
            var cols = cells.Select(c => c.ColumnIndex).Distinct().OrderBy(i => i).ToList();
            var rws = cells.Select(c => c.RowIndex).Distinct().OrderBy(i => i).ToList();
            var sb = new StringBuilder();
            if (OptionsBehavior.CopyToClipboardWithFieldValues)
                sb.AppendLine(string.Join("\t", cols.Select(c => Grid.Columns[c].HeaderText)));
            foreach (var r in rws)
                sb.AppendLine(string.Join("\t", cols.Select(c => cells.Any(x => x.RowIndex == r && x.ColumnIndex == c) ? Convert.ToString(Grid.Rows[r].Cells[c].FormattedValue) : "")));
            return sb.ToString();
        }

        public void SaveLayoutToXml(string path) { using (var fs = File.Create(path)) SaveLayoutToXml(fs); }
        public void SaveLayoutToStream(Stream stream) => SaveLayoutToXml(stream);

        /// <summary>Writes the fields and view options.</summary>
        public void SaveLayoutToXml(Stream stream)
        {
            var v = OptionsView;
            new XDocument(new XElement("PivotGridLayout",
                new XElement("OptionsView", new XAttribute("ColumnTotalsLocation", v.ColumnTotalsLocation), new XAttribute("RowTotalsLocation", v.RowTotalsLocation),
                    new XAttribute("ShowColumnGrandTotals", v.ShowColumnGrandTotals), new XAttribute("ShowColumnTotals", v.ShowColumnTotals),
                    new XAttribute("ShowRowGrandTotals", v.ShowRowGrandTotals), new XAttribute("ShowRowTotals", v.ShowRowTotals),
                    new XAttribute("ShowHorzLines", v.ShowHorzLines), new XAttribute("ShowVertLines", v.ShowVertLines),
                    new XAttribute("CaseSensitive", OptionsData.CaseSensitive)),
                new XElement("Fields", Fields.Select(f => new XElement("Field",
                    new XAttribute("Name", f.Name ?? ""), new XAttribute("FieldName", f.FieldName ?? ""), new XAttribute("Caption", f.Caption ?? ""),
                    new XAttribute("Area", f.Area), new XAttribute("AreaIndex", f.AreaIndex), new XAttribute("Visible", f.Visible),
                    new XAttribute("SummaryType", f.SummaryType), new XAttribute("UnboundType", f.UnboundType),
                    new XAttribute("UnboundExpression", f.UnboundExpression ?? ""),
                    new XAttribute("ShowUnboundExpressionMenu", f.Options.ShowUnboundExpressionMenu)))))).Save(stream);
        }

        public void RestoreLayoutFromXml(string path) { using (var fs = File.OpenRead(path)) RestoreLayoutFromXml(fs); }
        public void RestoreLayoutFromStream(Stream stream) => RestoreLayoutFromXml(stream);

        /// <summary>Replaces the fields and view options with those saved.</summary>
        public void RestoreLayoutFromXml(Stream stream)
        {
            var root = XDocument.Load(stream).Root;
            if (root?.Name.LocalName != "PivotGridLayout") throw new InvalidDataException("The file is not a pivot grid layout.");
            T E<T>(XElement e, string n, T d) where T : struct => Enum.TryParse((string)e.Attribute(n), out T x) ? x : d;
            BeginUpdate();
            try
            {
                var v = root.Element("OptionsView");
                if (v != null)
                {
                    OptionsView.ColumnTotalsLocation = E(v, "ColumnTotalsLocation", PivotTotalsLocation.Far);
                    OptionsView.RowTotalsLocation = E(v, "RowTotalsLocation", PivotRowTotalsLocation.Far);
                    OptionsView.ShowColumnGrandTotals = (bool?)v.Attribute("ShowColumnGrandTotals") ?? true;
                    OptionsView.ShowColumnTotals = (bool?)v.Attribute("ShowColumnTotals") ?? true;
                    OptionsView.ShowRowGrandTotals = (bool?)v.Attribute("ShowRowGrandTotals") ?? true;
                    OptionsView.ShowRowTotals = (bool?)v.Attribute("ShowRowTotals") ?? true;
                    OptionsView.ShowHorzLines = (bool?)v.Attribute("ShowHorzLines") ?? true;
                    OptionsView.ShowVertLines = (bool?)v.Attribute("ShowVertLines") ?? true;
                    OptionsData.CaseSensitive = (bool?)v.Attribute("CaseSensitive") ?? true;
                }
                Fields.Clear();
                foreach (var f in root.Element("Fields")?.Elements("Field") ?? Enumerable.Empty<XElement>())
                {
                    var field = new PivotGridField((string)f.Attribute("FieldName"), E(f, "Area", PivotArea.FilterArea))
                    {
                        Name = (string)f.Attribute("Name"), Caption = (string)f.Attribute("Caption"),
                        AreaIndex = (int?)f.Attribute("AreaIndex") ?? -1, Visible = (bool?)f.Attribute("Visible") ?? true,
                        SummaryType = E(f, "SummaryType", PivotSummaryType.Sum),
                        UnboundType = E(f, "UnboundType", default(DevExpress.Data.UnboundColumnType)),
                        UnboundExpression = string.IsNullOrEmpty((string)f.Attribute("UnboundExpression")) ? null : (string)f.Attribute("UnboundExpression"),
                    };
                    field.Options.ShowUnboundExpressionMenu = (bool?)f.Attribute("ShowUnboundExpressionMenu") ?? false;
                    Fields.Add(field);
                }
            }
            finally { EndUpdate(); }
        }

        /// <summary>A dialog to edit the field's expression as text, with the source columns to pick from.</summary>
        public bool ShowUnboundExpressionEditor(PivotGridField field)
        {
            using (var form = new Form { Text = "Expression Editor - " + field.DisplayName, Width = 520, Height = 320, StartPosition = FormStartPosition.CenterParent })
            {
                var text = new TextBox { Multiline = true, Dock = DockStyle.Fill, Text = field.UnboundExpression ?? "" };
                var list = new ListBox { Dock = DockStyle.Right, Width = 160 };
                var t = SourceTable();
                if (t != null) foreach (DataColumn c in t.Columns) if (c.ColumnName != field.FieldName) list.Items.Add(c.ColumnName);
                list.DoubleClick += (s, e) => { if (list.SelectedItem != null) text.SelectedText = "[" + list.SelectedItem + "]"; };
                var buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, Height = 34 };
                var ok = new Button { Text = "OK", DialogResult = DialogResult.OK };
                var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
                buttons.Controls.AddRange(new Control[] { cancel, ok });
                form.Controls.AddRange(new Control[] { text, list, buttons });
                form.AcceptButton = ok; form.CancelButton = cancel;
                if (form.ShowDialog(FindForm()) != DialogResult.OK) return false;
                field.UnboundExpression = text.Text;
                RefreshData();
                return true;
            }
        }

        /// <summary>The pivot as the export engine's table (headers, typed values and display texts).</summary>
        internal DevExpress.XtraPrinting.ExportTable ExportTable()
        {
            if (Result == null) RefreshData();
            var t = new DevExpress.XtraPrinting.ExportTable { Title = Result.TableName };
            foreach (DataColumn c in Result.Columns) { t.Headers.Add(c.Caption); t.Types.Add(c.DataType); }
            foreach (DataRow r in Result.Rows)
            {
                t.Values.Add(r.ItemArray.Select(v => v is DBNull ? null : v).ToArray());
                t.Texts.Add(r.ItemArray.Select(v => v is DBNull ? "" : Convert.ToString(v)).ToArray());
            }
            return t;
        }

        DevExpress.XtraPrinting.DocumentContent ExportDocument() => new DevExpress.XtraPrinting.DocumentContent(ExportTable());
        string ExportTitle => FindForm()?.Text ?? "Pivot Grid";

        public void ExportToCsv(string path) => DevExpress.XtraPrinting.TableWriters.WriteText(ExportTable(), path, new DevExpress.XtraPrinting.CsvExportOptions());
        public void ExportToText(string path) => DevExpress.XtraPrinting.TableWriters.WriteText(ExportTable(), path, new DevExpress.XtraPrinting.TextExportOptions());
        public void ExportToHtml(string path) => File.WriteAllText(path, DevExpress.XtraPrinting.TableWriters.Html(ExportDocument(), ExportTitle), new UTF8Encoding(false));
        public void ExportToMht(string path) => DevExpress.XtraPrinting.TableWriters.WriteMht(ExportDocument(), path, ExportTitle);
        public void ExportToRtf(string path) => File.WriteAllText(path, DevExpress.XtraPrinting.TableWriters.Rtf(ExportDocument()), Encoding.ASCII);
        public void ExportToXls(string path) { using (var fs = File.Create(path)) DevExpress.XtraPrinting.TableWriters.WriteXls(new[] { ExportTable() }, fs); }
        public void ExportToXlsx(string path)
        {
            using (var fs = File.Create(path))
                DevExpress.XtraPrinting.TableWriters.WriteXlsx(new[] { ExportTable() }, fs, new DevExpress.XtraPrinting.XlDocumentOptions());
        }
        public void ExportToPdf(string path) =>
            DevExpress.XtraPrinting.TableWriters.WritePdf(ExportDocument(), path, new DevExpress.XtraPrinting.PdfDocumentOptions());

        public void ExportToImage(string path)
        {
            int w = Math.Max(Width, 200), h = Math.Max(Height, 100);
            using (var bmp = new Bitmap(w, h))
            {
                Grid.DrawToBitmap(bmp, new Rectangle(0, 0, w, h)); // Mono draws no child controls into a parent's bitmap
                bmp.Save(path, ImageFormat.Png);
            }
        }
    }
}
