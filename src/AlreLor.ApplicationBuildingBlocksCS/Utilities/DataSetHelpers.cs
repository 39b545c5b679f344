/*
 * Moves result tables into one data set: each table is detached from its old data set, named
 * (tableName when given, else its own name) and made unique in the target (Name, Name1, Name2...).
 */
using System.Data;
using System.Linq;

namespace AlreLor.Utilities
{
    public static class DataSetHelpers
    {
        public static void MoveTablesToDataSet(DataSet target, DataSet source, string tableName)
        {
            if (source == null) return;
            foreach (var table in source.Tables.Cast<DataTable>().ToList())
                MoveTablesToDataSet(target, table, tableName);
        }

        public static void MoveTablesToDataSet(DataSet target, DataTable table, string tableName)
        {
            if (table == null || target == null) return;
            table.DataSet?.Tables.Remove(table);
            var name = string.IsNullOrWhiteSpace(tableName) ? table.TableName : tableName;
            if (string.IsNullOrWhiteSpace(name)) name = "Table";
            var unique = name;
            var i = 1;
            while (target.Tables.Contains(unique))
                unique = name + i++;
            table.TableName = unique;
            target.Tables.Add(table);
        }
    }
}
