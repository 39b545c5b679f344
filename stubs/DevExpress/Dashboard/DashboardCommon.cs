// Stand-in for DevExpress.DashboardCommon: the dashboard model (title, items, data sources) and its XML layout.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace DevExpress.DashboardCommon.Native
{
    public interface IDashboardComponent
    {
        string Name { get; set; }
        string ComponentName { get; set; }
    }
}

namespace DevExpress.DashboardCommon
{
    using DevExpress.DashboardCommon.Native;

    public enum CalculatedFieldType { Object, String, Integer, Decimal, DateTime, Boolean }
    public enum DataProcessingMode { Client, Server }
    public enum GridColumnWidthMode { AutoFitToGrid, AutoFitToContents, Manual }
    public enum GridDimensionColumnDisplayMode { Value, Image }

    /// <summary>A collection that tells its dashboard when it changes.</summary>
    public class DashboardCollection<T> : Collection<T>
    {
        internal event EventHandler Changed;
        protected void OnChanged() { Changed?.Invoke(this, EventArgs.Empty); }
        protected override void InsertItem(int index, T item) { base.InsertItem(index, item); OnChanged(); }
        protected override void RemoveItem(int index) { base.RemoveItem(index); OnChanged(); }
        protected override void SetItem(int index, T item) { base.SetItem(index, item); OnChanged(); }
        protected override void ClearItems() { base.ClearItems(); OnChanged(); }
        public void AddRange(IEnumerable<T> items) { foreach (var i in items) Add(i); }
    }

    public class DashboardTitle
    {
        public string Text { get; set; } = "Dashboard";
        public bool Visible { get; set; } = true;
    }

    public class CalculatedField
    {
        public CalculatedField() { }
        public CalculatedField(string expression, string name) { Expression = expression; Name = name; }
        public string Name { get; set; }
        public string Expression { get; set; }
        public string DataMember { get; set; }
        public CalculatedFieldType DataType { get; set; }
    }

    public class CalculatedFieldCollection : DashboardCollection<CalculatedField>
    {
        public CalculatedField this[string name] => this.FirstOrDefault(f => string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase));
        public CalculatedField Add(string dataMember, string expression, string name, CalculatedFieldType fieldType)
        {
            var f = new CalculatedField(expression, name) { DataMember = dataMember, DataType = fieldType };
            Add(f);
            return f;
        }
    }

    public interface IDashboardDataSource : IDashboardComponent
    {
        object Data { get; set; }
        CalculatedFieldCollection CalculatedFields { get; }
        Type GetFieldSourceType(string dataMember, string queryName);
    }

    /// <summary>Field lookup and row access shared by every data source kind.</summary>
    internal static class DataSourceHelper
    {
        /// <summary>The table a data source item reads: a DataTable, a DataSet member, a DataView or a list of objects.</summary>
        public static DataTable GetTable(object data, string dataMember)
        {
            switch (data)
            {
                case null: return null;
                case DataTable t: return t;
                case DataView v: return v.ToTable();
                case DataSet ds:
                    if (!string.IsNullOrEmpty(dataMember) && ds.Tables.Contains(dataMember)) return ds.Tables[dataMember];
                    return ds.Tables.Count > 0 ? ds.Tables[0] : null;
                case IListSource ls: return GetTable(ls.GetList(), dataMember);
                case IEnumerable e when !(data is string):
                    var items = e.Cast<object>().ToList();
                    var props = items.Count > 0 ? TypeDescriptor.GetProperties(items[0]) : null;
                    var table = new DataTable();
                    if (props == null) return table;
                    foreach (PropertyDescriptor p in props)
                        table.Columns.Add(p.Name, Nullable.GetUnderlyingType(p.PropertyType) ?? p.PropertyType);
                    foreach (var item in items)
                        table.Rows.Add(props.Cast<PropertyDescriptor>().Select(p => p.GetValue(item) ?? DBNull.Value).ToArray());
                    return table;
                default: return null;
            }
        }

        static DataTable SourceTable(IDashboardDataSource ds, string dataMember) =>
            ds is DataAccess.Sql.SqlDataSource sql ? sql.GetResultTable(dataMember)
            : ds is DataAccess.Excel.ExcelDataSource xls ? xls.Result ?? xls.Schema
            : GetTable(ds.Data, dataMember);

        public static XElement SchemaToXml(IEnumerable<DataTable> tables) =>
            new XElement("Schema", tables.Where(t => t != null).Select(t => new XElement("Table", new XAttribute("Name", t.TableName ?? ""),
                t.Columns.Cast<DataColumn>().Select(c => new XElement("Field", new XAttribute("Name", c.ColumnName), new XAttribute("Type", c.DataType.FullName))))));

        public static List<DataTable> SchemaFromXml(XElement schema) =>
            (schema?.Elements("Table") ?? Enumerable.Empty<XElement>()).Select(t =>
            {
                var table = new DataTable((string)t.Attribute("Name"));
                foreach (var f in t.Elements("Field"))
                    table.Columns.Add((string)f.Attribute("Name"), Type.GetType((string)f.Attribute("Type") ?? "") ?? typeof(string));
                return table;
            }).ToList();

        public static Type FieldType(IDashboardDataSource ds, string field, string dataMember)
        {
            if (string.IsNullOrEmpty(field)) return null;
            var calc = ds.CalculatedFields?.FirstOrDefault(f => f.Name == field && (string.IsNullOrEmpty(f.DataMember) || string.IsNullOrEmpty(dataMember) || f.DataMember == dataMember));
            if (calc != null) return typeof(object);
            var table = SourceTable(ds, dataMember);
            if (table == null) return null;
            var col = table.Columns.Cast<DataColumn>().FirstOrDefault(c => c.ColumnName == field);
            return col?.DataType;
        }

        /// <summary>A copy of the source rows with the calculated fields of the member added as columns.</summary>
        public static DataTable GetRows(IDashboardDataSource ds, string dataMember)
        {
            if (ds == null) return null;
            var table = SourceTable(ds, dataMember);
            if (table == null) return null;
            var fields = ds.CalculatedFields.Where(f => (string.IsNullOrEmpty(f.DataMember) || string.IsNullOrEmpty(dataMember) || f.DataMember == dataMember)
                && !table.Columns.Contains(f.Name)).ToList();
            if (fields.Count == 0) return table;
            table = table.Copy();
            foreach (var f in fields)
            {
                // Calculated fields are evaluated here with DataColumn expression syntax, and one
                // that does not parse becomes an empty column. DevExpress evaluates them with its
                // own criteria language instead.
                try { table.Columns.Add(f.Name, typeof(object), f.Expression); }
                catch (Exception) { table.Columns.Add(f.Name, typeof(object)); }
            }
            return table;
        }
    }

    /// <summary>A data source over an object the program supplies (DataTable, DataSet, list).</summary>
    public class DashboardObjectDataSource : IDashboardDataSource
    {
        public DashboardObjectDataSource() { }
        public DashboardObjectDataSource(string name) { Name = name; }
        public DashboardObjectDataSource(string name, object dataSource) { Name = name; DataSource = dataSource; }
        public string Name { get; set; }
        public string ComponentName { get; set; }
        public object DataSource { get; set; }
        public string DataMember { get; set; }
        public object Data { get => DataSource; set => DataSource = value; }
        public CalculatedFieldCollection CalculatedFields { get; } = new CalculatedFieldCollection();
        public Type GetFieldSourceType(string dataMember, string queryName) => DataSourceHelper.FieldType(this, dataMember, queryName);
        public override string ToString() => Name ?? ComponentName;
    }

    /// <summary>A data source created straight from a data object.</summary>
    public class DataSource : DashboardObjectDataSource
    {
        public DataSource() { }
        public DataSource(object data) { Data = data; }
        public DataSource(string name, object data) { Name = name; Data = data; }
    }

    public class DashboardSqlDataSource : DataAccess.Sql.SqlDataSource, IDashboardDataSource
    {
        public DashboardSqlDataSource() { }
        public DashboardSqlDataSource(string name) { Name = name; }
        public DashboardSqlDataSource(string name, string connectionName) { Name = name; ConnectionName = connectionName; }
        public string ComponentName { get; set; }
        public DataProcessingMode DataProcessingMode { get; set; }
        public CalculatedFieldCollection CalculatedFields { get; } = new CalculatedFieldCollection();
        public object Data { get => Result; set => Result = value as DataSet ?? (value is DataTable t ? WrapTable(t) : null); }
        public Type GetFieldSourceType(string dataMember, string queryName) => DataSourceHelper.FieldType(this, dataMember, queryName);
        /// <summary>"ResultSchema": one ViewDescriptor per query, from the last fill.</summary>
        public T GetHiddenProperty<T>(string name) where T : class
        {
            if (name != "ResultSchema") return null;
            var views = new List<DataAccess.Native.ViewDescriptor>();
            foreach (var q in Queries)
                views.Add(DataAccess.Native.ViewDescriptor.FromTable(q.Name, GetResultTable(q.Name)));
            return views as T;
        }
        static DataSet WrapTable(DataTable t) { var ds = new DataSet(); ds.Tables.Add(t.Copy()); return ds; }
        public override string ToString() => Name ?? ComponentName;
    }

    public class DashboardExcelDataSource : DataAccess.Excel.ExcelDataSource, IDashboardDataSource
    {
        public DashboardExcelDataSource() { }
        public DashboardExcelDataSource(string name) { Name = name; }
        public string ComponentName { get; set; }
        public CalculatedFieldCollection CalculatedFields { get; } = new CalculatedFieldCollection();
        public object Data { get => Result; set => Result = value as DataTable; }
        public Type GetFieldSourceType(string dataMember, string queryName) => DataSourceHelper.FieldType(this, dataMember, queryName);
        /// <summary>"ResultSchema": the fields of the sheet, filled if need be.</summary>
        public T GetHiddenProperty<T>(string name) where T : class
        {
            if (name != "ResultSchema") return null;
            if (Result == null && Schema == null) try { Fill(); } catch (Exception) { }
            return DataAccess.Native.ViewDescriptor.FromTable(Name, Result ?? Schema) as T;
        }
        public override string ToString() => Name ?? ComponentName;
    }

    public class DataSourceCollection : DashboardCollection<IDashboardDataSource>
    {
        /// <summary>The source with that component name, or Nothing.</summary>
        public IDashboardDataSource this[string componentName] =>
            this.FirstOrDefault(d => string.Equals(d.ComponentName, componentName, StringComparison.Ordinal));
        protected override void InsertItem(int index, IDashboardDataSource item)
        {
            if (string.IsNullOrEmpty(item.ComponentName))
            {
                int n = 1;
                while (this[$"dashboardDataSource{n}"] != null) n++;
                item.ComponentName = $"dashboardDataSource{n}";
            }
            if (string.IsNullOrEmpty(item.Name)) item.Name = item.ComponentName;
            base.InsertItem(index, item);
        }
    }

    public class Dimension
    {
        public Dimension() { }
        public Dimension(string dataMember) { DataMember = dataMember; }
        /// <summary>
        /// The id argument is ignored in this stub, so the dimension gets no identifier from it;
        /// DevExpress keeps it as the dimension's unique ID.
        /// </summary>
        public Dimension(string id, string dataMember) { DataMember = dataMember; }
        public string DataMember { get; set; }
        public string Name { get; set; }
        public string DisplayName => string.IsNullOrEmpty(Name) ? DataMember : Name;
    }

    public class DimensionCollection : DashboardCollection<Dimension> { }

    public class GridColumnBase
    {
        public string Name { get; set; }
    }

    public class GridDimensionColumn : GridColumnBase
    {
        public GridDimensionColumn() : this(new Dimension()) { }
        public GridDimensionColumn(Dimension dimension) { Dimension = dimension; }
        public Dimension Dimension { get; set; }
        public GridDimensionColumnDisplayMode DisplayMode { get; set; }
    }

    public class GridColumnCollection : DashboardCollection<GridColumnBase> { }

    public class GridOptions
    {
        public bool ShowHorizontalLines { get; set; } = true;
        public bool ShowVerticalLines { get; set; } = true;
        public bool ShowColumnHeaders { get; set; } = true;
        public bool WordWrap { get; set; }
        public GridColumnWidthMode ColumnWidthMode { get; set; }
    }

    /// <summary>Any dashboard item; items the stand-in has no own type for keep their kind and caption.</summary>
    public class DashboardItem : IDashboardComponent
    {
        public string Name { get; set; }
        public string ComponentName { get; set; }
        internal virtual string NamePrefix => GetType().Name.Substring(0, 1).ToLower() + GetType().Name.Substring(1);
        public override string ToString() => Name ?? ComponentName;
    }

    /// <summary>An item bound to a data source; its dimension collections are found by name for the layout XML.</summary>
    public class DataDashboardItem : DashboardItem
    {
        public IDashboardDataSource DataSource { get; set; }
        public string DataMember { get; set; }
        public DimensionCollection HiddenDimensions { get; } = new DimensionCollection();
        internal virtual IEnumerable<KeyValuePair<string, DimensionCollection>> DimensionSets()
        {
            yield return new KeyValuePair<string, DimensionCollection>("HiddenDimensions", HiddenDimensions);
        }
        /// <summary>The dimensions the item groups its data by, first the ones it shows.</summary>
        internal IEnumerable<Dimension> AllDimensions()
        {
            foreach (var set in DimensionSets().Reverse()) foreach (var d in set.Value) yield return d;
        }
    }

    public class GridDashboardItem : DataDashboardItem
    {
        public GridColumnCollection Columns { get; } = new GridColumnCollection();
        public GridOptions GridOptions { get; } = new GridOptions();
    }

    public class PivotDashboardItem : DataDashboardItem
    {
        public DimensionCollection Columns { get; } = new DimensionCollection();
        public DimensionCollection Rows { get; } = new DimensionCollection();
        internal override IEnumerable<KeyValuePair<string, DimensionCollection>> DimensionSets() =>
            base.DimensionSets().Concat(new[] { Pair("Columns", Columns), Pair("Rows", Rows) });
        static KeyValuePair<string, DimensionCollection> Pair(string n, DimensionCollection c) => new KeyValuePair<string, DimensionCollection>(n, c);
    }

    public class SeriesDashboardItem : DataDashboardItem
    {
        public DimensionCollection SeriesDimensions { get; } = new DimensionCollection();
        internal override IEnumerable<KeyValuePair<string, DimensionCollection>> DimensionSets() =>
            base.DimensionSets().Concat(new[] { new KeyValuePair<string, DimensionCollection>("SeriesDimensions", SeriesDimensions) });
    }

    public class ChartDashboardItemBase : SeriesDashboardItem
    {
        public DimensionCollection Arguments { get; } = new DimensionCollection();
        internal override IEnumerable<KeyValuePair<string, DimensionCollection>> DimensionSets() =>
            base.DimensionSets().Concat(new[] { new KeyValuePair<string, DimensionCollection>("Arguments", Arguments) });
    }

    public class ChartDashboardItem : ChartDashboardItemBase { }

    public class TreemapDashboardItem : DataDashboardItem
    {
        public DimensionCollection Arguments { get; } = new DimensionCollection();
        internal override IEnumerable<KeyValuePair<string, DimensionCollection>> DimensionSets() =>
            base.DimensionSets().Concat(new[] { new KeyValuePair<string, DimensionCollection>("Arguments", Arguments) });
    }

    public class FilterElementDashboardItem : DataDashboardItem
    {
        public DimensionCollection FilterDimensions { get; } = new DimensionCollection();
        internal override IEnumerable<KeyValuePair<string, DimensionCollection>> DimensionSets() =>
            base.DimensionSets().Concat(new[] { new KeyValuePair<string, DimensionCollection>("FilterDimensions", FilterDimensions) });
    }

    public class GeoPointMapDashboardItemBase : DataDashboardItem
    {
        public DimensionCollection TooltipDimensions { get; } = new DimensionCollection();
        internal override IEnumerable<KeyValuePair<string, DimensionCollection>> DimensionSets() =>
            base.DimensionSets().Concat(new[] { new KeyValuePair<string, DimensionCollection>("TooltipDimensions", TooltipDimensions) });
    }

    public class DashboardItemCollection : DashboardCollection<DashboardItem>
    {
        public DashboardItem this[string componentName] => this.FirstOrDefault(i => i.ComponentName == componentName);
        protected override void InsertItem(int index, DashboardItem item)
        {
            if (string.IsNullOrEmpty(item.ComponentName))
            {
                int n = 1;
                while (this[item.NamePrefix + n] != null) n++;
                item.ComponentName = item.NamePrefix + n;
            }
            if (string.IsNullOrEmpty(item.Name)) item.Name = item.ComponentName;
            base.InsertItem(index, item);
        }
    }

    /// <summary>The dashboard: title, items and data sources, saved to and loaded from an XML layout.</summary>
    public class Dashboard : Component
    {
        public Dashboard()
        {
            Items.Changed += (s, e) => OnChanged();
            DataSources.Changed += (s, e) => OnChanged();
        }

        public DashboardTitle Title { get; } = new DashboardTitle();
        public DashboardItemCollection Items { get; } = new DashboardItemCollection();
        public DataSourceCollection DataSources { get; } = new DataSourceCollection();

        int m_Loading;
        internal event EventHandler Changed;
        /// <summary>Raised after a layout was loaded, so that viewers load the data sources again.</summary>
        internal event EventHandler LayoutLoaded;
        internal void OnChanged() { if (m_Loading == 0) Changed?.Invoke(this, EventArgs.Empty); }

        public void SaveToXml(string path)
        {
            using (var fs = File.Create(path)) SaveToXml(fs);
        }

        public void SaveToXml(Stream stream)
        {
            ToXml().Save(stream);
        }

        public void LoadFromXml(string path)
        {
            using (var fs = File.OpenRead(path)) LoadFromXml(fs);
        }

        public void LoadFromXml(Stream stream)
        {
            var doc = XDocument.Load(stream);
            m_Loading++;
            try { FromXml(doc); }
            finally { m_Loading--; }
            if (LayoutLoaded != null) LayoutLoaded(this, EventArgs.Empty); else OnChanged();
        }

        public XDocument ToXml()
        {
            var root = new XElement("Dashboard",
                new XElement("Title", new XAttribute("Text", Title.Text ?? ""), new XAttribute("Visible", Title.Visible)));
            var sources = new XElement("DataSources");
            foreach (var ds in DataSources)
            {
                XElement el;
                if (ds is DashboardSqlDataSource sql)
                {
                    el = new XElement("SqlDataSource", new XAttribute("ConnectionName", sql.ConnectionName ?? ""),
                        new XAttribute("DataProcessingMode", sql.DataProcessingMode));
                    if (sql.ConnectionParameters != null) el.Add(new XElement("Connection", new XAttribute("ConnectionString", sql.ConnectionParameters.GetConnectionString() ?? "")));
                    foreach (var q in sql.Queries) el.Add(q.ToXml());
                    if (sql.Schema != null) el.Add(DataSourceHelper.SchemaToXml(sql.Schema.Tables.Cast<DataTable>()));
                }
                else if (ds is DashboardExcelDataSource xls)
                {
                    el = new XElement("ExcelDataSource", new XAttribute("FileName", xls.FileName ?? ""), xls.SourceOptions.ToXml());
                    if (xls.Schema != null) el.Add(DataSourceHelper.SchemaToXml(new[] { xls.Schema }));
                }
                else
                {
                    el = new XElement("ObjectDataSource");
                    if (ds is DashboardObjectDataSource od && !string.IsNullOrEmpty(od.DataMember)) el.Add(new XAttribute("DataMember", od.DataMember));
                }
                el.ReplaceAttributes(new object[] { new XAttribute("ComponentName", ds.ComponentName ?? ""), new XAttribute("Name", ds.Name ?? "") }.Concat(el.Attributes().ToList()).ToArray());
                if (ds.CalculatedFields.Count > 0)
                    el.Add(new XElement("CalculatedFields", ds.CalculatedFields.Select(f => new XElement("CalculatedField",
                        new XAttribute("Name", f.Name ?? ""), new XAttribute("Expression", f.Expression ?? ""),
                        new XAttribute("DataMember", f.DataMember ?? ""), new XAttribute("DataType", f.DataType)))));
                sources.Add(el);
            }
            root.Add(sources);
            var items = new XElement("Items");
            foreach (var item in Items)
            {
                var el = new XElement(item.GetType().Name, new XAttribute("ComponentName", item.ComponentName ?? ""), new XAttribute("Name", item.Name ?? ""));
                if (item is DataDashboardItem data)
                {
                    if (data.DataSource != null) el.Add(new XAttribute("DataSource", data.DataSource.ComponentName ?? ""));
                    if (data.DataMember != null) el.Add(new XAttribute("DataMember", data.DataMember));
                    foreach (var set in data.DimensionSets())
                        if (set.Value.Count > 0)
                            el.Add(new XElement(set.Key, set.Value.Select(DimensionToXml)));
                }
                if (item is GridDashboardItem grid)
                {
                    var o = grid.GridOptions;
                    el.Add(new XElement("GridOptions", new XAttribute("ShowHorizontalLines", o.ShowHorizontalLines),
                        new XAttribute("ShowVerticalLines", o.ShowVerticalLines), new XAttribute("ShowColumnHeaders", o.ShowColumnHeaders),
                        new XAttribute("WordWrap", o.WordWrap), new XAttribute("ColumnWidthMode", o.ColumnWidthMode)));
                    el.Add(new XElement("GridColumns", grid.Columns.OfType<GridDimensionColumn>().Select(c =>
                        new XElement("GridDimensionColumn", new XAttribute("DisplayMode", c.DisplayMode), DimensionToXml(c.Dimension)))));
                }
                items.Add(el);
            }
            root.Add(items);
            return new XDocument(root);
        }

        static XElement DimensionToXml(Dimension d) =>
            new XElement("Dimension", new XAttribute("DataMember", d?.DataMember ?? ""), d?.Name == null ? null : new XAttribute("Name", d.Name));

        static Dimension DimensionFromXml(XElement e) =>
            new Dimension((string)e.Attribute("DataMember")) { Name = (string)e.Attribute("Name") };

        static T EnumAttr<T>(XElement e, string name, T def) where T : struct =>
            Enum.TryParse((string)e.Attribute(name), out T v) ? v : def;

        /// <summary>Replaces the title, items and data sources with those of the layout.</summary>
        public void FromXml(XDocument doc)
        {
            var root = doc.Root;
            if (root == null || root.Name.LocalName != "Dashboard") throw new InvalidDataException("The file is not a dashboard layout.");
            var title = root.Element("Title");
            Title.Text = (string)title?.Attribute("Text") ?? "";
            Title.Visible = (bool?)title?.Attribute("Visible") ?? true;
            Items.Clear();
            DataSources.Clear();
            foreach (var el in root.Element("DataSources")?.Elements() ?? Enumerable.Empty<XElement>())
            {
                IDashboardDataSource ds;
                switch (el.Name.LocalName)
                {
                    case "SqlDataSource":
                        var sql = new DashboardSqlDataSource { ConnectionName = (string)el.Attribute("ConnectionName"),
                            DataProcessingMode = EnumAttr(el, "DataProcessingMode", DataProcessingMode.Client) };
                        foreach (var q in el.Elements("Query")) sql.Queries.Add(DataAccess.Sql.SqlQuery.FromXml(q));
                        var cs = (string)el.Element("Connection")?.Attribute("ConnectionString");
                        if (cs != null) sql.ConnectionParameters = new DataAccess.ConnectionParameters.CustomStringConnectionParameters(cs);
                        if (el.Element("Schema") != null) { var set = new DataSet(); foreach (var t in DataSourceHelper.SchemaFromXml(el.Element("Schema"))) set.Tables.Add(t); sql.Schema = set; }
                        ds = sql;
                        break;
                    case "ExcelDataSource":
                        var xls = new DashboardExcelDataSource { FileName = (string)el.Attribute("FileName") };
                        xls.SourceOptions.FromXml(el.Element("SourceOptions"));
                        xls.Schema = DataSourceHelper.SchemaFromXml(el.Element("Schema")).FirstOrDefault();
                        ds = xls;
                        break;
                    default:
                        ds = new DashboardObjectDataSource { DataMember = (string)el.Attribute("DataMember") };
                        break;
                }
                ds.ComponentName = (string)el.Attribute("ComponentName");
                ds.Name = (string)el.Attribute("Name");
                foreach (var f in el.Element("CalculatedFields")?.Elements("CalculatedField") ?? Enumerable.Empty<XElement>())
                    ds.CalculatedFields.Add(new CalculatedField((string)f.Attribute("Expression"), (string)f.Attribute("Name"))
                    {
                        DataMember = string.IsNullOrEmpty((string)f.Attribute("DataMember")) ? null : (string)f.Attribute("DataMember"),
                        DataType = EnumAttr(f, "DataType", CalculatedFieldType.Object)
                    });
                DataSources.Add(ds);
            }
            foreach (var el in root.Element("Items")?.Elements() ?? Enumerable.Empty<XElement>())
            {
                var type = typeof(DashboardItem).Assembly.GetType("DevExpress.DashboardCommon." + el.Name.LocalName);
                var item = type != null && typeof(DashboardItem).IsAssignableFrom(type)
                    ? (DashboardItem)Activator.CreateInstance(type) : new DashboardItem();
                item.ComponentName = (string)el.Attribute("ComponentName");
                item.Name = (string)el.Attribute("Name");
                if (item is DataDashboardItem data)
                {
                    data.DataSource = DataSources[(string)el.Attribute("DataSource") ?? ""];
                    data.DataMember = (string)el.Attribute("DataMember");
                    foreach (var set in data.DimensionSets())
                        foreach (var d in el.Element(set.Key)?.Elements("Dimension") ?? Enumerable.Empty<XElement>())
                            set.Value.Add(DimensionFromXml(d));
                }
                if (item is GridDashboardItem grid)
                {
                    var o = el.Element("GridOptions");
                    if (o != null)
                    {
                        grid.GridOptions.ShowHorizontalLines = (bool?)o.Attribute("ShowHorizontalLines") ?? true;
                        grid.GridOptions.ShowVerticalLines = (bool?)o.Attribute("ShowVerticalLines") ?? true;
                        grid.GridOptions.ShowColumnHeaders = (bool?)o.Attribute("ShowColumnHeaders") ?? true;
                        grid.GridOptions.WordWrap = (bool?)o.Attribute("WordWrap") ?? false;
                        grid.GridOptions.ColumnWidthMode = EnumAttr(o, "ColumnWidthMode", GridColumnWidthMode.AutoFitToGrid);
                    }
                    foreach (var c in el.Element("GridColumns")?.Elements("GridDimensionColumn") ?? Enumerable.Empty<XElement>())
                        grid.Columns.Add(new GridDimensionColumn(DimensionFromXml(c.Element("Dimension") ?? new XElement("Dimension")))
                        { DisplayMode = EnumAttr(c, "DisplayMode", GridDimensionColumnDisplayMode.Value) });
                }
                Items.Add(item);
            }
        }
    }

    /// <summary>The rows behind a dashboard item or a clicked value.</summary>
    public class DashboardUnderlyingDataSet : DataTable
    {
        /// <summary>
        /// This stub's underlying data set is a DataTable, unlike DevExpress, where
        /// DashboardUnderlyingDataSet is its own list type rather than a DataTable.
        /// </summary>
        public DashboardUnderlyingDataSet() { }
        internal DashboardUnderlyingDataSet(DataTable source, IEnumerable<DataRow> rows)
        {
            TableName = source?.TableName ?? "";
            if (source == null) return;
            foreach (DataColumn c in source.Columns) Columns.Add(c.ColumnName, c.DataType);
            foreach (var r in rows) ImportRow(r);
        }
        public int RowCount => Rows.Count;
    }

    public class DataLoadingEventArgs : EventArgs
    {
        public DataLoadingEventArgs(string dataSourceName, string componentName) { DataSourceName = dataSourceName; DataSourceComponentName = componentName; }
        public string DataSourceName { get; }
        public string DataSourceComponentName { get; }
        public object Data { get; set; }
    }

    public class DashboardConfigureDataConnectionEventArgs : EventArgs
    {
        public DashboardConfigureDataConnectionEventArgs(string connectionName, DataAccess.ConnectionParameters.DataConnectionParametersBase parameters)
        { ConnectionName = connectionName; ConnectionParameters = parameters; }
        public string ConnectionName { get; }
        public string DataSourceName { get; set; }
        public DataAccess.ConnectionParameters.DataConnectionParametersBase ConnectionParameters { get; set; }
    }

    public class DashboardConnectionErrorEventArgs : EventArgs
    {
        public DashboardConnectionErrorEventArgs(string connectionName, Exception exception) { ConnectionName = connectionName; Exception = exception; }
        public string ConnectionName { get; }
        public Exception Exception { get; }
        public bool Handled { get; set; }
        public bool Cancel { get; set; }
    }

    /// <summary>A dimension value of a clicked point.</summary>
    public class DimensionValue
    {
        internal DimensionValue(object value) { Value = value; }
        public object Value { get; }
        public string DisplayText => Value == null || Value is DBNull ? "" : Convert.ToString(Value);
    }

    public class MeasureValue
    {
        internal MeasureValue(object value) { Value = value; }
        public object Value { get; }
        public string DisplayText => Convert.ToString(Value);
    }
}
