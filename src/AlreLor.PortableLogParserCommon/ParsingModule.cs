/*
 * Serves SQLite's virtual-table callbacks over a log reader. Create and Connect build a
 * ParsingModuleVirtualTable from the module arguments, which opens the input. They then declare
 * columns taken from the reader's field names and types. Open makes a cursor for each scan, Filter
 * restarts it, Next and Eof advance and test it, and Column converts the current record's field
 * into a SQLite value. m_table must be assigned before GetSqlForDeclareTable runs, because that
 * method reads its reader. A static set keeps modules with live tables reachable until SQLite
 * disconnects them.
 */
using AlreLor.LogParser.InputFormats;
using System;
using System.Collections.Generic;
using System.Data.SQLite; // nuget
using System.Text;

namespace AlreLor.PortableLogParser.Common
{
    /// <summary>
    /// This is the parser module which conects the SQLite3 to the input we want to parse
    /// </summary>
    public class ParsingModule : SQLiteModuleCommon
    {
        /// <summary>
        /// This is replaced on every Create or Connect, so it refers only to the latest table.
        /// </summary>
        private ParsingModuleVirtualTable m_table = null;

        // WARNING! Do not change the class name! Logparser hardcodes some string for the class name while parsing the input query!
        public ParsingModule()
            : base("ParsingModule")
        {

        }

        private static readonly HashSet<ParsingModule> s_modulesInUse = new HashSet<ParsingModule>();
        private int m_tablesInUse = 0;

        /// <summary>
        /// A command or adapter left undisposed keeps the database open after its connection has
        /// closed and dropped the module, and SQLite calls the module again when the command is
        /// finalized. So a module with tables stays referenced here until SQLite has disconnected them
        /// (it is let go at the next table creation, after SQLite is done with it).
        /// </summary>
        private void TableInUse(bool added)
        {
            // One lock guards both the shared set and every module's counter, because pruning
            // reads other modules' counters.
            lock (s_modulesInUse)
            {
                if (added)
                {
                    // Modules whose tables have all been disconnected are dropped here, not in the
                    // disconnect path.
                    s_modulesInUse.RemoveWhere(x => x.m_tablesInUse <= 0);
                    m_tablesInUse++;
                    s_modulesInUse.Add(this);
                }
                else
                    m_tablesInUse--;
            }
        }

        public override SQLiteErrorCode Begin(SQLiteVirtualTable table)
        {
            return SQLiteErrorCode.Ok;
        }

        public override SQLiteErrorCode Close(SQLiteVirtualTableCursor cursor)
        {
            ParsingModuleVirtualCursor lpCursor = cursor as ParsingModuleVirtualCursor;
            if (lpCursor == null)
                return CursorTypeMismatchError(cursor, typeof(ParsingModuleVirtualCursor));

            lpCursor.Close();
            return SQLiteErrorCode.Ok;
        }

        protected virtual SQLiteErrorCode CursorEndOfEnumeratorError(SQLiteVirtualTableCursor cursor)
        {
            SetCursorError(cursor, "already hit end of enumerator");
            return SQLiteErrorCode.Error;
        }

        public override SQLiteErrorCode Column(SQLiteVirtualTableCursor cursor, SQLiteContext context, int index)
        {
            ParsingModuleVirtualCursor lpCursor = cursor as ParsingModuleVirtualCursor;
            if (lpCursor == null)
                return CursorTypeMismatchError(cursor, typeof(SQLiteVirtualTableCursorEnumerator));

            if (lpCursor.EndOfEnumerator)
                return CursorEndOfEnumeratorError(cursor);

            ILogParserInputContext InputReader = lpCursor.Current;
            // index is the column position in the order GetSqlForDeclareTable declared, which is
            // the reader's field order.
            object oField = InputReader.GetValue(index);

            // A null value becomes SQL NULL, whatever the declared type.
            if (oField == null)
            {
                context.SetNull();
                return SQLiteErrorCode.Ok;
            }

            switch ((FieldType)InputReader.GetFieldType(index))
            {
                case FieldType.Integer:
                    // An Int64 is kept at 64 bits. Anything else goes through Convert.ToInt32, so
                    // a UInt32 of 3000000000 throws OverflowException.
                    if (oField is Int64)
                        context.SetInt64((Int64)oField);
                    else
                        context.SetInt(Convert.ToInt32(oField));
                    break;
                case FieldType.Real:
                    context.SetDouble(Convert.ToDouble(oField));
                    break;
                case FieldType.Timestamp:
                    // Written as round-trip "o" text. QueryBuilder compares TimeCreated against a
                    // string in the same format, so text order matches time order for values of
                    // the same kind. A value that is not a DateTime throws InvalidCastException.
                    context.SetString(((DateTime)oField).ToString("o"));
                    break;
                default:
                    context.SetString(oField.ToString());
                    break;
            }

            return SQLiteErrorCode.Ok;
        }

        /// <summary>
        /// For fields Time (Timestamp) and Msg (other), this gives: CREATE TABLE
        /// "ParsingModule"("Time" DATETIME, "Msg" TEXT). A reader with zero fields gives empty
        /// parentheses.
        /// </summary>
        protected override string GetSqlForDeclareTable()
        {
            using (SQLiteCommandBuilder builder = new SQLiteCommandBuilder())
            {
                StringBuilder returnValue = new StringBuilder();
                returnValue.Append("CREATE TABLE ");
                returnValue.Append(builder.QuoteIdentifier(this.Name));
                returnValue.Append("(");

                ILogParserInputContext inputReader = m_table.Reader;
                int fieldCount = inputReader.GetFieldCount();
                bool first = true;

                for (int i = 0; i < fieldCount; i++)
                {
                    if (!first)
                        returnValue.Append(", ");

                    returnValue.Append(builder.QuoteIdentifier(inputReader.GetFieldName(i)));

                    switch ((FieldType)inputReader.GetFieldType(i))
                    {
                        case FieldType.Integer:
                            returnValue.Append(" INTEGER");
                            break;
                        case FieldType.Real:
                            returnValue.Append(" REAL");
                            break;
                        case FieldType.Timestamp:
                            returnValue.Append(" DATETIME");
                            break;
                        default:
                            returnValue.Append(" TEXT");
                            break;
                    }

                    first = false;
                }

                returnValue.Append(")");

                return returnValue.ToString();
            }
        }

        /// <summary>
        /// SQLite calls this for CREATE VIRTUAL TABLE. The arguments are parsed by
        /// ParsingModuleVirtualTable, which throws if fewer than four are given.
        /// </summary>
        public override SQLiteErrorCode Create(SQLiteConnection connection, IntPtr pClientData, string[] arguments, ref SQLiteVirtualTable table, ref string error)
        {
            m_table = new ParsingModuleVirtualTable(arguments);

            // declare the target table using a SQL CREATE TABLE statement
            string sql = GetSqlForDeclareTable();
            if (DeclareTable(connection, sql, ref error) == SQLiteErrorCode.Ok)
            {
                table = m_table;
                // The table is counted only once it has been handed to SQLite, so each later
                // Disconnect or Destroy balances one increment.
                TableInUse(true);
                return SQLiteErrorCode.Ok;
            }

            // The table's constructor opened the input; nothing else closes it.
            m_table.Reader.CloseInput(false);
            m_table.Dispose();
            m_table = null;
            return SQLiteErrorCode.Error;
        }

        public override SQLiteErrorCode Filter(SQLiteVirtualTableCursor cursor, int indexNumber, string indexString, SQLiteValue[] values)
        {
            ParsingModuleVirtualCursor lpCursor = cursor as ParsingModuleVirtualCursor;
            if (lpCursor == null)
                return CursorTypeMismatchError(cursor, typeof(ParsingModuleVirtualCursor));

            // The first filter keeps the record the cursor constructor already read. Later filters
            // reopen the input and start from the first record again.
            lpCursor.Restart();
            return SQLiteErrorCode.Ok;
        }

        public override SQLiteErrorCode Open(SQLiteVirtualTable table, ref SQLiteVirtualTableCursor cursor)
        {
            // Reset rewinds the table's own reader only while no cursor has taken it yet.
            ParsingModuleVirtualTable lpTable = (ParsingModuleVirtualTable)table;
            lpTable.Reset();
            // The cursor constructor reads the first record, so Eof and Column are valid right
            // after Open.
            cursor = new ParsingModuleVirtualCursor(lpTable);
            return SQLiteErrorCode.Ok;
        }

        /// <summary>
        /// SQLite calls this instead of Create when an already declared virtual table is attached
        /// again, for example on a new connection.
        /// </summary>
        public override SQLiteErrorCode Connect(SQLiteConnection connection, IntPtr pClientData, string[] arguments, ref SQLiteVirtualTable table, ref string error)
        {
            m_table = new ParsingModuleVirtualTable(arguments);
            // declare the target table using a SQL CREATE TABLE statement
            string sql = GetSqlForDeclareTable();
            if (DeclareTable(connection, sql, ref error) == SQLiteErrorCode.Ok)
            {
                table = m_table;
                TableInUse(true);
                return SQLiteErrorCode.Ok;
            }

            m_table.Reader.CloseInput(false);
            return SQLiteErrorCode.Error;
        }

        public override SQLiteErrorCode Disconnect(SQLiteVirtualTable table)
        {
            // Disconnect and Destroy each dispose the table and decrement the counter that Create
            // or Connect raised.
            table.Dispose();
            TableInUse(false);
            return SQLiteErrorCode.Ok;
        }

        public override bool Eof(SQLiteVirtualTableCursor cursor)
        {
            ParsingModuleVirtualCursor lpCursor = cursor as ParsingModuleVirtualCursor;
            if (lpCursor == null)
                return ResultCodeToEofResult(CursorTypeMismatchError(cursor, typeof(SQLiteVirtualTableCursorEnumerator)));

            return lpCursor.EndOfEnumerator;
        }

        public override SQLiteErrorCode Destroy(SQLiteVirtualTable table)
        {
            table.Dispose();
            TableInUse(false);
            return SQLiteErrorCode.Ok;
        }

        public override SQLiteErrorCode Next(SQLiteVirtualTableCursor cursor)
        {
            ParsingModuleVirtualCursor lpCursor = cursor as ParsingModuleVirtualCursor;
            if (lpCursor == null)
                return CursorTypeMismatchError(cursor, typeof(SQLiteVirtualTableCursorEnumerator));

            // Calling Next after the last record is reported as an error rather than ignored.
            if (lpCursor.EndOfEnumerator)
                return CursorEndOfEnumeratorError(cursor);

            lpCursor.MoveNext();
            return SQLiteErrorCode.Ok;
        }

        public override SQLiteErrorCode RowId(SQLiteVirtualTableCursor cursor, ref long rowId)
        {
            ParsingModuleVirtualCursor lpCursor = cursor as ParsingModuleVirtualCursor;
            if (lpCursor == null)
                return CursorTypeMismatchError(cursor, typeof(SQLiteVirtualTableCursorEnumerator));

            if (lpCursor.EndOfEnumerator)
                return CursorEndOfEnumeratorError(cursor);

            int nRowIndex = cursor != null ? cursor.GetRowIndex() : 0;
            // The row id is the cursor's row index, which MoveNext advances once for each record
            // read.
            rowId = nRowIndex;
            return SQLiteErrorCode.Ok;
        }
    }
}
