/*
 * Set operations on two tables: Intersect (distinct rows of t1 also found in t2, compared by
 * position), Product (every t1 row with every t2 row) and an inner Join on key columns. Columns of
 * t2 whose names t1 already has get a number suffix; the join keys of t2 are not repeated.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace AlreLor.Utilities
{
    public static class DataTableOperations
    {
        /// <summary>
        /// Rows are compared through RowKey, so columns are matched by position, not by name, and
        /// values by their invariant text; the result has t1's columns. Example: t1 rows (1,a),
        /// (1,a), (2,b) and t2 row (1,a) give one row (1,a), because seen admits each key only
        /// once.
        /// </summary>
        public static DataTable Intersect(DataTable t1, DataTable t2)
        {
            var result = t1.Clone();
            var keys2 = new HashSet<string>(t2.Rows.Cast<DataRow>().Select(RowKey));
            var seen = new HashSet<string>();
            foreach (DataRow r in t1.Rows)
            {
                var k = RowKey(r);
                if (keys2.Contains(k) && seen.Add(k))
                    result.ImportRow(r);
            }
            return result;
        }

        public static DataTable Product(DataTable t1, DataTable t2)
        {
            // With no skipped columns and a match that always holds, every pairing is kept. For
            // example, 3 rows by 4 rows give 12 rows with the columns of both tables.
            return Combine(t1, t2, new DataColumn[0], (r1, r2) => true);
        }

        public static DataTable Join(DataTable t1, DataTable t2, DataColumn t1Col, DataColumn t2Col)
        {
            return Join(t1, t2, new[] { t1Col }, new[] { t2Col });
        }

        public static DataTable Join(DataTable t1, DataTable t2, DataColumn[] t1Cols, DataColumn[] t2Cols)
        {
            if (t1Cols.Length != t2Cols.Length)
                throw new ArgumentException("Both tables need the same number of join columns.");
            // A pair matches when, for each key pair, the values are Equal or have the same
            // Convert.ToString text, so an Int32 5 joins a string "5". DBNull equals DBNull, so
            // rows whose keys are both empty join too.
            return Combine(t1, t2, t2Cols, (r1, r2) =>
            {
                for (var i = 0; i < t1Cols.Length; i++)
                    if (!Equals(r1[t1Cols[i]], r2[t2Cols[i]]) &&
                        Convert.ToString(r1[t1Cols[i]]) != Convert.ToString(r2[t2Cols[i]]))
                        return false;
                return true;
            });
        }

        private static DataTable Combine(DataTable t1, DataTable t2, DataColumn[] skip2, Func<DataRow, DataRow, bool> match)
        {
            var result = t1.Clone();
            // Clone copies t1's primary key and constraints. They are dropped because one t1 row
            // can appear many times in the result, and with a key LoadDataRow would update the row
            // holding that key instead of adding one.
            result.PrimaryKey = null;
            result.Constraints.Clear();
            var cols2 = t2.Columns.Cast<DataColumn>().Where(c => !skip2.Contains(c)).ToList();
            foreach (var c in cols2)
            {
                var name = c.ColumnName;
                var i = 1;
                // Example: if the result already has Id and Id1, t2's Id is added as Id2.
                while (result.Columns.Contains(name))
                    name = c.ColumnName + i++;
                result.Columns.Add(name, c.DataType);
            }
            result.BeginLoadData();
            foreach (DataRow r1 in t1.Rows)
                foreach (DataRow r2 in t2.Rows)
                {
                    if (!match(r1, r2)) continue;
                    // The values are t1's in column order, then t2's kept columns in the order
                    // they were added above, so they line up with the result's columns.
                    var values = r1.ItemArray.Concat(cols2.Select(c => r2[c])).ToArray();
                    result.LoadDataRow(values, true);
                }
            result.EndLoadData();
            return result;
        }

        private static string RowKey(DataRow r)
        {
            return string.Join("\u0001", r.ItemArray.Select(v => v == null || v == DBNull.Value ? "\u0000" : Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture)));
        }
    }
}
