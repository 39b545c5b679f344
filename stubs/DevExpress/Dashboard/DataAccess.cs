// Stand-in for DevExpress.DataAccess: SQL and Excel data sources, connections, their XML, and a text filter editor.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data;
using System.Data.Common;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml.Linq;

namespace DevExpress.DataAccess
{
    public enum DocumentLoadingBehavior { Prompt, LoadAsIs, LoadSafely }
}

namespace DevExpress.DataAccess.Wizard
{
    public enum SensitiveInfoSavingBehavior { Prompt, Always, Never }
}

namespace DevExpress.DataAccess.UI.Wizard
{
    [Flags]
    public enum SqlDataProviders { None = 0, SQLite = 1, MSSqlServer = 2, All = 0xFFFF }
}

namespace DevExpress.DataAccess.Wizard.Model
{
    public interface IDataConnection
    {
        string Name { get; set; }
        bool StoreConnectionNameOnly { get; set; }
    }
}

namespace DevExpress.DataAccess.Wizard.Services
{
    using DevExpress.DataAccess.Sql;
    using DevExpress.DataAccess.Wizard.Model;

    public interface IConnectionStorageService
    {
        bool CanSaveConnection { get; }
        bool Contains(string connectionName);
        IEnumerable<SqlDataConnection> GetConnections();
        void SaveConnection(string connectionName, IDataConnection connection, bool saveCredentials);
    }
}

namespace DevExpress.DataAccess.ConnectionParameters
{
    public abstract class DataConnectionParametersBase
    {
        /// <summary>The connection string this kind of parameters stands for.</summary>
        public abstract string GetConnectionString();
    }

    public class CustomStringConnectionParameters : DataConnectionParametersBase
    {
        public CustomStringConnectionParameters() { }
        public CustomStringConnectionParameters(string connectionString) { ConnectionString = connectionString; }
        public string ConnectionString { get; set; }
        public override string GetConnectionString() => ConnectionString;
    }
}

namespace DevExpress.DataAccess.Native
{
    public class FieldDescriptor
    {
        public FieldDescriptor(string name, Type type) { Name = name; Type = type; }
        public string Name { get; }
        public Type Type { get; }
    }

    /// <summary>The fields of one view (table or query result).</summary>
    public class ViewDescriptor : List<FieldDescriptor>
    {
        public ViewDescriptor(string name) { Name = name; }
        public string Name { get; }
        internal static ViewDescriptor FromTable(string name, DataTable table)
        {
            var v = new ViewDescriptor(name);
            if (table != null) foreach (DataColumn c in table.Columns) v.Add(new FieldDescriptor(c.ColumnName, c.DataType));
            return v;
        }
    }
}

namespace DevExpress.DataAccess.Sql
{
    using DevExpress.DataAccess.ConnectionParameters;
    using DevExpress.DataAccess.Wizard.Model;

    public class SqlDataConnection : IDataConnection
    {
        public SqlDataConnection() { }
        public SqlDataConnection(string name, DataConnectionParametersBase connectionParameters) { Name = name; ConnectionParameters = connectionParameters; }
        public string Name { get; set; }
        public bool StoreConnectionNameOnly { get; set; }
        [TypeConverter(typeof(ExpandableObjectConverter))]
        public DataConnectionParametersBase ConnectionParameters { get; set; }
        public string ConnectionString => ConnectionParameters?.GetConnectionString();
        public DataConnectionParametersBase CreateDataConnectionParameters() =>
            ConnectionParameters == null ? null : new CustomStringConnectionParameters(ConnectionParameters.GetConnectionString());

        /// <summary>Opens an ADO.NET connection for the "XpoProvider=..." style connection string.</summary>
        internal static DbConnection Open(string connectionString)
        {
            var b = new DbConnectionStringBuilder { ConnectionString = connectionString ?? "" };
            string provider = b.ContainsKey("XpoProvider") ? Convert.ToString(b["XpoProvider"]) : "SQLite";
            b.Remove("XpoProvider");
            Type type;
            // Only the MSSqlServer and SQLite providers get a connection here, and any other
            // XpoProvider value throws NotSupportedException, whereas DevExpress data access also
            // connects to many other database providers.
            if (provider.Equals("MSSqlServer", StringComparison.OrdinalIgnoreCase))
                type = typeof(System.Data.SqlClient.SqlConnection);
            else if (provider.StartsWith("SQLite", StringComparison.OrdinalIgnoreCase))
                type = Type.GetType("System.Data.SQLite.SQLiteConnection, System.Data.SQLite")
                    ?? Type.GetType("Mono.Data.Sqlite.SqliteConnection, Mono.Data.Sqlite, Version=4.0.0.0, Culture=neutral, PublicKeyToken=0738eb9f132ed756");
            else type = null;
            if (type == null) throw new NotSupportedException($"No data provider for '{provider}'.");
            var conn = (DbConnection)Activator.CreateInstance(type);
            conn.ConnectionString = b.ConnectionString;
            conn.Open();
            return conn;
        }
    }

    public abstract class SqlQuery
    {
        public string Name { get; set; }
        internal abstract XElement ToXml();
        /// <summary>
        /// Every Query element becomes a custom SQL query and its Type attribute is not read,
        /// whereas DevExpress also restores select and stored-procedure queries from their own
        /// elements.
        /// </summary>
        internal static SqlQuery FromXml(XElement e) =>
            new CustomSqlQuery((string)e.Attribute("Name"), (string)e.Element("Sql") ?? "");
    }

    public class CustomSqlQuery : SqlQuery
    {
        public CustomSqlQuery() { }
        public CustomSqlQuery(string name, string sql) { Name = name; Sql = sql; }
        public string Sql { get; set; }
        internal override XElement ToXml() =>
            new XElement("Query", new XAttribute("Type", "CustomSqlQuery"), new XAttribute("Name", Name ?? ""), new XElement("Sql", Sql ?? ""));
    }

    public class SqlQueryCollection : Collection<SqlQuery>
    {
        public SqlQuery this[string name] => this.FirstOrDefault(q => q.Name == name);
        public void AddRange(IEnumerable<SqlQuery> queries) { foreach (var q in queries) Add(q); }
    }

    /// <summary>A data source that runs its queries over one connection; each query gives a table named after it.</summary>
    /// <summary>Bound as a list source, it gives the tables of its last fill (or their empty schema); a DataMember names the query.</summary>
    public class SqlDataSource : Component, IListSource
    {
        bool IListSource.ContainsListCollection => true;
        IList IListSource.GetList() => ((IListSource)(Result ?? Schema ?? new DataSet())).GetList();
        public SqlDataSource() { }
        public SqlDataSource(string connectionName) { ConnectionName = connectionName; }
        public SqlDataSource(DataConnectionParametersBase connectionParameters) { ConnectionParameters = connectionParameters; }
        public SqlDataSource(string connectionName, DataConnectionParametersBase connectionParameters)
        { ConnectionName = connectionName; ConnectionParameters = connectionParameters; }

        public string Name { get; set; }
        public string ConnectionName { get; set; }
        public DataConnectionParametersBase ConnectionParameters { get; set; }
        public SqlQueryCollection Queries { get; } = new SqlQueryCollection();
        DataSet m_Result;
        /// <summary>The tables of the last fill, one per query.</summary>
        public DataSet Result { get => m_Result; protected set { m_Result = value; if (value != null) Schema = value.Clone(); } }
        /// <summary>Empty tables with the columns of the last fill (also kept in the dashboard XML).</summary>
        internal DataSet Schema { get; set; }

        public SqlDataConnection Connection => new SqlDataConnection(ConnectionName, ConnectionParameters);

        public XElement SaveToXml()
        {
            var root = new XElement("SqlDataSource", new XAttribute("Name", Name ?? ""));
            var conn = new XElement("Connection", new XAttribute("Name", ConnectionName ?? ""));
            if (ConnectionParameters != null)
                conn.Add(new XAttribute("ConnectionString", ConnectionParameters.GetConnectionString() ?? ""));
            root.Add(conn);
            foreach (var q in Queries) root.Add(q.ToXml());
            return root;
        }

        public void LoadFromXml(XElement element)
        {
            if (element == null || element.Name.LocalName != "SqlDataSource") throw new FormatException("Not a SQL data source definition.");
            if (element.Attribute("Name") != null && !string.IsNullOrEmpty((string)element.Attribute("Name"))) Name = (string)element.Attribute("Name");
            var conn = element.Element("Connection");
            if (conn != null)
            {
                if (!string.IsNullOrEmpty((string)conn.Attribute("Name"))) ConnectionName = (string)conn.Attribute("Name");
                var cs = (string)conn.Attribute("ConnectionString");
                ConnectionParameters = cs == null ? null : new CustomStringConnectionParameters(cs);
            }
            Queries.Clear();
            foreach (var q in element.Elements("Query")) Queries.Add(SqlQuery.FromXml(q));
        }

        public void Fill() => Fill(ConnectionParameters);

        /// <summary>Runs every query over a connection built from the parameters.</summary>
        internal void Fill(DataConnectionParametersBase parameters)
        {
            // With no connection parameters this throws at once and does not look ConnectionName
            // up in the application's configuration file, as DevExpress does for a data source
            // created with a connection name only.
            if (parameters == null) throw new InvalidOperationException($"The connection '{ConnectionName}' has no parameters.");
            var result = new DataSet();
            using (var conn = SqlDataConnection.Open(parameters.GetConnectionString()))
            {
                // Only custom SQL queries run; a query of any other type is passed over without
                // error and adds no table, whereas DevExpress also builds and runs select and
                // stored-procedure queries.
                foreach (var q in Queries.OfType<CustomSqlQuery>())
                {
                    using (var cmd = conn.CreateCommand())
                    {
                        cmd.CommandText = q.Sql;
                        var table = new DataTable(q.Name ?? "Query");
                        using (var reader = cmd.ExecuteReader()) table.Load(reader);
                        result.Tables.Add(table);
                    }
                }
            }
            Result = result;
        }

        internal DataTable GetResultTable(string queryName)
        {
            var set = Result ?? Schema;
            if (set == null || set.Tables.Count == 0) return null;
            if (!string.IsNullOrEmpty(queryName)) return set.Tables.Contains(queryName) ? set.Tables[queryName] : null;
            return set.Tables[0];
        }
    }
}

namespace DevExpress.DataAccess.Excel
{
    public class ExcelSourceOptions
    {
        public bool UseFirstRowAsHeader { get; set; } = true;
        public bool SkipEmptyRows { get; set; } = true;
        /// <summary>Sheet to read from a workbook; the first one when empty.</summary>
        public string WorksheetName { get; set; }
        /// <summary>Separator for text files; by extension (tab for .tsv, else comma) when empty.</summary>
        public string ValueSeparator { get; set; }

        internal XElement ToXml() => new XElement("SourceOptions", new XAttribute("UseFirstRowAsHeader", UseFirstRowAsHeader),
            new XAttribute("SkipEmptyRows", SkipEmptyRows), new XAttribute("WorksheetName", WorksheetName ?? ""), new XAttribute("ValueSeparator", ValueSeparator ?? ""));
        internal void FromXml(XElement e)
        {
            if (e == null) return;
            UseFirstRowAsHeader = (bool?)e.Attribute("UseFirstRowAsHeader") ?? true;
            SkipEmptyRows = (bool?)e.Attribute("SkipEmptyRows") ?? true;
            WorksheetName = (string)e.Attribute("WorksheetName");
            ValueSeparator = (string)e.Attribute("ValueSeparator");
        }
    }

    /// <summary>A data source over a csv/tsv text file or an xlsx workbook sheet.</summary>
    public class ExcelDataSource : Component
    {
        public string Name { get; set; }
        public string FileName { get; set; }
        public ExcelSourceOptions SourceOptions { get; set; } = new ExcelSourceOptions();
        DataTable m_Result;
        public DataTable Result { get => m_Result; protected set { m_Result = value; if (value != null) Schema = value.Clone(); } }
        /// <summary>An empty table with the columns of the last fill (also kept in the dashboard XML).</summary>
        internal DataTable Schema { get; set; }

        /// <summary>Reads the file: a sheet of an xlsx or .xls workbook (through the export engine's Open XML and BIFF8 readers) or a delimited text file.</summary>
        public void Fill()
        {
            var ext = Path.GetExtension(FileName ?? "").ToLowerInvariant();
            List<object[]> rows;
            if (ext == ".xlsx" || ext == ".xls")
            {
                var data = File.ReadAllBytes(FileName);
                var sheets = DevExpress.XtraPrinting.XlsBiff.IsCompoundFile(data) ? DevExpress.XtraPrinting.XlsBiff.Read(data)
                    : DevExpress.XtraPrinting.TableWriters.ReadWorkbook(new MemoryStream(data));
                var sheet = sheets.FirstOrDefault(x => string.Equals(x.Name, SourceOptions.WorksheetName, StringComparison.OrdinalIgnoreCase)) ?? sheets.FirstOrDefault();
                rows = sheet?.Rows ?? new List<object[]>();
            }
            else rows = ReadText(FileName, string.IsNullOrEmpty(SourceOptions.ValueSeparator) ? (ext == ".tsv" ? '\t' : ',') : SourceOptions.ValueSeparator[0])
                    .Select(r => r.Cast<object>().ToArray()).ToList();
            bool Empty(object v) => v == null || (v is string str && string.IsNullOrWhiteSpace(str));
            if (SourceOptions.SkipEmptyRows) rows = rows.Where(r => r.Any(c => !Empty(c))).ToList();
            var table = new DataTable(Path.GetFileNameWithoutExtension(FileName));
            int width = rows.Count == 0 ? 0 : rows.Max(r => r.Length);
            var header = SourceOptions.UseFirstRowAsHeader && rows.Count > 0 ? rows[0] : new object[0];
            var body = rows.Skip(SourceOptions.UseFirstRowAsHeader ? 1 : 0).ToList();
            for (int i = 0; i < width; i++)
            {
                string name = i < header.Length && !Empty(header[i]) ? Convert.ToString(header[i]).Trim() : "Column" + (i + 1);
                string unique = name; int n = 1;
                while (table.Columns.Contains(unique)) unique = name + "_" + (++n);
                // A column keeps the cells' type when every cell has the same one, else it holds text.
                var types = body.Select(r => i < r.Length ? r[i] : null).Where(v => !Empty(v)).Select(v => v.GetType()).Distinct().ToList();
                table.Columns.Add(unique, types.Count == 1 ? types[0] : typeof(string));
            }
            foreach (var r in body)
                table.Rows.Add(Enumerable.Range(0, width).Select(i =>
                {
                    object v = i < r.Length ? r[i] : null;
                    if (Empty(v) && !(v is string && table.Columns[i].DataType == typeof(string))) return DBNull.Value;
                    return table.Columns[i].DataType == typeof(string) ? Convert.ToString(v) : v;
                }).ToArray());
            Result = table;
        }

        static List<string[]> ReadText(string path, char sep)
        {
            var result = new List<string[]>();
            var text = File.ReadAllText(path);
            var row = new List<string>(); var cell = new StringBuilder(); bool quoted = false;
            for (int i = 0; i < text.Length; i++)
            {
                char c = text[i];
                if (quoted)
                {
                    if (c == '"' && i + 1 < text.Length && text[i + 1] == '"') { cell.Append('"'); i++; }
                    else if (c == '"') quoted = false;
                    else cell.Append(c);
                }
                else if (c == '"' && cell.Length == 0) quoted = true;
                else if (c == sep) { row.Add(cell.ToString()); cell.Clear(); }
                else if (c == '\n' || c == '\r')
                {
                    if (c == '\r' && i + 1 < text.Length && text[i + 1] == '\n') i++;
                    row.Add(cell.ToString()); cell.Clear(); result.Add(row.ToArray()); row.Clear();
                }
                else cell.Append(c);
            }
            if (cell.Length > 0 || row.Count > 0) { row.Add(cell.ToString()); result.Add(row.ToArray()); }
            return result;
        }
    }
}

namespace DevExpress.XtraFilterEditor
{
    public enum FilterEditorActiveView { Visual, Text }
}

namespace DevExpress.DataAccess.UI
{
    /// <summary>A filter editor that edits the criteria text, with the source's fields listed beside it.</summary>
    public class FilterEditorControl : UserControl
    {
        readonly TextBox m_Text = new TextBox { Multiline = true, Dock = DockStyle.Fill, ScrollBars = ScrollBars.Vertical };
        readonly ListBox m_Fields = new ListBox { Dock = DockStyle.Right, Width = 140 };
        object m_Source;

        public FilterEditorControl()
        {
            Controls.Add(m_Text);
            Controls.Add(m_Fields);
            m_Fields.DoubleClick += (s, e) =>
            {
                if (m_Fields.SelectedItem == null) return;
                var insert = "[" + m_Fields.SelectedItem + "]";
                int at = m_Text.SelectionStart;
                m_Text.Text = m_Text.Text.Insert(at, insert);
                m_Text.SelectionStart = at + insert.Length;
            };
        }

        public string FilterString { get => m_Text.Text; set => m_Text.Text = value ?? ""; }

        /// <summary>The table (or view, data set) whose columns the filter may name.</summary>
        public object SourceControl
        {
            get => m_Source;
            set
            {
                m_Source = value;
                m_Fields.Items.Clear();
                var table = value as DataTable ?? (value as DataView)?.Table ?? ((value as DataSet)?.Tables.Count > 0 ? ((DataSet)value).Tables[0] : null);
                if (table != null) foreach (DataColumn c in table.Columns) m_Fields.Items.Add(c.ColumnName);
            }
        }

        /// <summary>
        /// Kept but never read: the control shows only the criteria text box, whereas the
        /// DevExpress filter editor switches between a visual tree of conditions and the text view.
        /// </summary>
        public XtraFilterEditor.FilterEditorActiveView ActiveView { get; set; } = XtraFilterEditor.FilterEditorActiveView.Text;
        /// <summary>
        /// These appearance and menu settings are only stored and change nothing on screen, whereas
        /// DevExpress applies them to its visual condition tree.
        /// </summary>
        public System.Drawing.Color AppearanceEmptyValueColor { get; set; }
        public System.Drawing.Color AppearanceFieldNameColor { get; set; }
        public System.Drawing.Color AppearanceGroupOperatorColor { get; set; }
        public System.Drawing.Color AppearanceOperatorColor { get; set; }
        public System.Drawing.Color AppearanceValueColor { get; set; }
        public DevExpress.Utils.DefaultBoolean ShowCustomFunctions { get; set; }
        public DevExpress.XtraEditors.DateTimeFunctionsShowMode ShowDateTimeFunctions { get; set; }
        public bool ShowFunctions { get; set; }
        public bool ShowOperandTypeIcon { get; set; }
        public bool UseMenuForOperandsAndOperators { get; set; }
    }
}
