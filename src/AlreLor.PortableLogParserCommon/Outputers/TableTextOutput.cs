/*
 * Writes each result set as tab-separated text: a banner with the set number and table name, a
 * header row of column names led by "RowNo.", then one line per record led by its 1-based number.
 * DateTime values go through GenericObjectSerializer.DateTimeToReadableString, and other values
 * through ToString. Null and DBNull values write nothing, but their tab is still written, so the
 * columns stay aligned.
 */
using System;
using System.Data.SQLite;

using AlreLor.Utilities;

namespace AlreLor.PortableLogParser.Common.Outputers
{
    public class TableTextOutput : TextOutput
    {
        protected override void WriteTableHeader(SQLiteDataReader reader, int resultIndex)
        {
            // The name comes from the first column's source table; with no columns or a blank name
            // it falls back to e.g. "Table 2" for resultIndex 1.
            string tableName = reader.FieldCount > 0 ? reader.GetTableName(0) : null;
            if (string.IsNullOrWhiteSpace(tableName)) tableName = $"Table {resultIndex + 1}";

            TextWriter.WriteLine("---------------------------------------");
            TextWriter.WriteLine($"{resultIndex + 1}: {tableName}");
            TextWriter.WriteLine("---------------------------------------");

            // firstLine is cleared once the leading cell is written, so every data column, the
            // first included, is preceded by a tab.
            bool firstLine = true;
            TextWriter.Write("RowNo.");
            firstLine = false;
            // CurrentSetFieldsCount was set by CommonOutputer for this result set before this hook
            // ran.
            for (int j = 0; j < CurrentSetFieldsCount; j++)
            {
                if (!firstLine)
                {
                    TextWriter.Write("\t");
                }

                object value = reader.GetName(j);
                if (value != null && value != DBNull.Value)
                {
                    TextWriter.Write(value.ToString());
                }

                firstLine = false;
            }
            TextWriter.WriteLine();
        }

        protected override void WriteRecordText(SQLiteDataReader reader, long recordIndex)
        {
            bool firstLine = true;
            TextWriter.Write($"{recordIndex}");
            firstLine = false;
            for (int j = 0; j < CurrentSetFieldsCount; j++)
            {
                if (!firstLine)
                {
                    TextWriter.Write("\t");
                }

                object value = reader.GetValue(j);
                if (value != null && value != DBNull.Value)
                {
                    if (value is DateTime)
                    {
                        TextWriter.Write(GenericObjectSerializer.DateTimeToReadableString((DateTime)value));
                    }
                    else
                    {
                        TextWriter.Write(value.ToString());
                    }
                }

                firstLine = false;
            }

            TextWriter.WriteLine();
        }
    }
}
