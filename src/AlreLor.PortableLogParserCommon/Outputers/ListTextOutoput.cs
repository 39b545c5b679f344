/*
 * Writes SQLite query results as plain text in a list layout: each result set gets a dashed banner
 * with its one-based index and a table name, each record gets a "Record: n --->" line, then one
 * "name:<tab>value" line per field and a blank line after. These overrides supply the per-set,
 * per-record and per-field text, while TextWriter and CurrentSetFieldsCount come from the
 * TextOutput base.
 */
using System;
using System.Data.Common;
using System.Data.SQLite;

namespace AlreLor.PortableLogParser.Common.Outputers
{
    public class ListTextOutoput : TextOutput
    {
        /// <summary>
        /// When true, fields holding null or DBNull are skipped entirely. When false, their name
        /// and tab are still printed, followed by an empty value.
        /// </summary>
        public bool IgnoreNullFields { get; set; } = true;

        protected override void WriteTableHeader(SQLiteDataReader reader, int resultIndex)
        {
            // The source table of the first column names the whole set. A set with zero columns,
            // or one whose first column reports no table, falls back to "Table n" with n
            // one-based, so resultIndex 0 gives "Table 1".
            var tableName = reader.FieldCount > 0 ? reader.GetTableName(0) : null;
            if(string.IsNullOrWhiteSpace(tableName))
            {
                tableName = string.Format("Table {0}", resultIndex + 1);
            }

            TextWriter.WriteLine("---------------------------------------");
            TextWriter.WriteLine(string.Format("{0}: {1}", resultIndex + 1, tableName));
            TextWriter.WriteLine("---------------------------------------");
        }

        protected override void WriteRecordHeader(SQLiteDataReader reader, long recordIndex)
        {
            TextWriter.WriteLine(string.Format("Record: {0} --->", recordIndex));
        }

        protected override void WriteRecordFooter(SQLiteDataReader reader, long recordIndex)
        {
            TextWriter.WriteLine();
        }

        protected override void WriteRecordText(SQLiteDataReader reader, long recordIndex)
        {
            // The bound is CurrentSetFieldsCount from the base class, not reader.FieldCount.
            for (int fieldIndex = 0; fieldIndex < CurrentSetFieldsCount; fieldIndex++)
            {
                var fieldValue = reader.GetValue(fieldIndex);
                if (IgnoreNullFields &&
                    (fieldValue == null || fieldValue == DBNull.Value))
                {
                    continue;
                }

                TextWriter.Write(reader.GetName(fieldIndex) + ":\t");
                // A null value reaches this point only when IgnoreNullFields is false, and then
                // nothing follows the tab.
                if (fieldValue != null && fieldValue != DBNull.Value)
                {
                    // DateTime values go through the shared readable formatter; every other type
                    // uses its own ToString.
                    if (fieldValue is DateTime)
                    {
                        TextWriter.Write(AlreLor.Utilities.GenericObjectSerializer.DateTimeToReadableString((DateTime)fieldValue));
                    }
                    else
                    {
                        TextWriter.Write(fieldValue.ToString());
                    }
                }

                TextWriter.WriteLine();
            }
        }
    }
}
