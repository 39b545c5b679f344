using AlreLor.LogParser.InputFormats;
using System;
using System.Data.SQLite; // nuget
using System.Text;

namespace AlreLor.PortableLogParser.Common
{
    /// <summary>
    /// This is the parser module which conects the SQLite3 to the input we want to parse
    /// </summary>
    public class ParsingModule : SQLiteModuleCommon
    {
        private ParsingModuleVirtualTable m_table = null;

        // WARNING! Do not change the class name! Logparser hardcodes some string for the class name while parsing the input query!
        public ParsingModule()
            : base("ParsingModule")
        {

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
            object oField = InputReader.GetValue(index);

            if (oField == null)
            {
                context.SetNull();
                return SQLiteErrorCode.Ok;
            }

            switch ((FieldType)InputReader.GetFieldType(index))
            {
                case FieldType.INTEGER:
                    if (oField is Int64)
                        context.SetInt64((Int64)oField);
                    else
                        context.SetInt(Convert.ToInt32(oField));
                    break;
                case FieldType.REAL:
                    context.SetDouble(Convert.ToDouble(oField));
                    break;
                case FieldType.DATETIME:
                    context.SetString(((DateTime)oField).ToString("o"));
                    break;
                default:
                    context.SetString(oField.ToString());
                    break;
            }

            return SQLiteErrorCode.Ok;
        }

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
                        case FieldType.INTEGER:
                            returnValue.Append(" INTEGER");
                            break;
                        case FieldType.REAL:
                            returnValue.Append(" REAL");
                            break;
                        case FieldType.DATETIME:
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

        public override SQLiteErrorCode Create(SQLiteConnection connection, IntPtr pClientData, string[] arguments, ref SQLiteVirtualTable table, ref string error)
        {
            m_table = new ParsingModuleVirtualTable(arguments);

            // declare the target table using a SQL CREATE TABLE statement
            string sql = GetSqlForDeclareTable();
            if (DeclareTable(connection, sql, ref error) == SQLiteErrorCode.Ok)
            {
                table = m_table;
                return SQLiteErrorCode.Ok;
            }

            m_table = null;
            return SQLiteErrorCode.Error;
        }

        public override SQLiteErrorCode Open(SQLiteVirtualTable table, ref SQLiteVirtualTableCursor cursor)
        {
            ParsingModuleVirtualTable lpTable = (ParsingModuleVirtualTable)table;
            lpTable.Reset();
            cursor = new ParsingModuleVirtualCursor(lpTable);
            return SQLiteErrorCode.Ok;
        }

        public override SQLiteErrorCode Connect(SQLiteConnection connection, IntPtr pClientData, string[] arguments, ref SQLiteVirtualTable table, ref string error)
        {
            // declare the target table using a SQL CREATE TABLE statement
            string sql = GetSqlForDeclareTable();
            if (DeclareTable(connection, sql, ref error) == SQLiteErrorCode.Ok)
            {
                table = new SQLiteVirtualTable(arguments);
                return SQLiteErrorCode.Ok;
            }

            return SQLiteErrorCode.Error;
        }

        public override SQLiteErrorCode Disconnect(SQLiteVirtualTable table)
        {
            table.Dispose();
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
            return SQLiteErrorCode.Ok;
        }

        public override SQLiteErrorCode Next(SQLiteVirtualTableCursor cursor)
        {
            ParsingModuleVirtualCursor lpCursor = cursor as ParsingModuleVirtualCursor;
            if (lpCursor == null)
                return CursorTypeMismatchError(cursor, typeof(SQLiteVirtualTableCursorEnumerator));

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
            rowId = nRowIndex;
            return SQLiteErrorCode.Ok;
        }
    }
}
