/*
 * Walks every result set of a SQLite reader and calls overridable hooks in a fixed order: the
 * header once, then for each set a table header, a record header, text and footer per row, and a
 * table footer, and finally the footer. All hooks do nothing by default, so subclasses override
 * only the parts they need. Any hook may close the reader, and a check after each hook stops the
 * walk at that point. CurrentSetFieldsCount is refreshed per set for the hooks to read.
 */
using System.Data.SQLite;

namespace AlreLor.PortableLogParser.Common.Outputers
{
    public abstract class CommonOutputer : OutputerBase
    {
        public bool IgnoreEmptyResults { get; set; }

        protected virtual void WriteHeader(SQLiteDataReader reader)
        {
        }

        protected virtual void WriteTableHeader(SQLiteDataReader reader, int resultIndex)
        {
        }

        protected virtual void WriteRecordHeader(SQLiteDataReader reader, long recordIndex)
        {
        }

        protected virtual void WriteRecordText(SQLiteDataReader reader, long recordIndex)
        {
        }

        protected virtual void WriteRecordFooter(SQLiteDataReader reader, long recordIndex)
        {
        }

        protected virtual void WriteTableFooter(SQLiteDataReader reader, int resultIndex)
        {
        }

        protected virtual void WriteFooter(SQLiteDataReader reader)
        {
        }

        protected int CurrentSetFieldsCount { get; set; }

        public override void OutputWriter(SQLiteDataReader reader)
        {
            int resultIndex = 0;
            WriteHeader(reader);
            // If WriteHeader closed the reader, nothing else is written, not even the footer.
            if (reader.IsClosed) return;

            bool hasMoreResults = true;
            while (hasMoreResults)
            {
                // Record numbers are 1-based and restart with each result set.
                long recordIndex = 1;
                CurrentSetFieldsCount = reader.FieldCount;

                // With IgnoreEmptyResults set, a set without rows gets no table header or footer
                // but still advances resultIndex; e.g. for three sets with the middle one empty,
                // only indexes 0 and 2 are written.
                bool writeTable = !IgnoreEmptyResults || reader.HasRows;
                if (writeTable)
                {
                    WriteTableHeader(reader, resultIndex);
                    if (reader.IsClosed) break;

                    while (reader.Read())
                    {
                        WriteRecordHeader(reader, recordIndex);
                        if (reader.IsClosed) break;

                        WriteRecordText(reader, recordIndex);
                        if (reader.IsClosed) break;

                        WriteRecordFooter(reader, recordIndex);
                        if (reader.IsClosed) break;

                        recordIndex++;
                    }
                }

                // Any break taken here still reaches WriteFooter below, with the reader closed.
                if (reader.IsClosed) break;

                if (writeTable)
                {
                    WriteTableFooter(reader, resultIndex);
                    if (reader.IsClosed) break;
                }

                hasMoreResults = reader.NextResult();
                resultIndex++;
            }

            WriteFooter(reader);
            if (reader.IsClosed) return;
        }
    }
}
