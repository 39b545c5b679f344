/*
 * Runs the module's SQL functions against a one-row table t, so each SELECT expression is
 * evaluated once and Row returns the results in column order. Booleans come back as 1L or 0L, and
 * NULL comes back as DBNull.Value.
 */
using System;
using Xunit;

namespace AlreLor.PortableLogParserCommon.Tests
{
    public class FunctionTests
    {
        /// <summary>
        /// The source '1,1' gives exactly one row; Rows[0] would throw on an empty result.
        /// </summary>
        static object[] Row(string select) => Db.Query(
            "CREATE VIRTUAL TABLE t USING ParsingModule('1,1', '-i:Numbers'); SELECT " + select + " FROM t").Rows[0].ItemArray;

        [Fact]
        public void PathFunctions()
        {
            var r = Row("EXTRACT_FILENAME('/var/log/app.log'), EXTRACT_EXTENSION('/var/log/app.log'), PATH_CHANGE_EXTENSION('app.log', '.txt'), PATH_COMBINE('/var', 'log'), PATH_IS_ROOTED('/var')");
            Assert.Equal(new object[] { "app.log", "log", "app.txt", "/var/log", 1L }, r);
        }

        [Fact]
        public void TokenFunctions_WithAndWithoutDelimiter()
        {
            // Token indexes count from 0, -1 counts from the end, and the delimiter defaults to a
            // comma. EXTRACT_PREFIX('a,b,c', 1) keeps tokens 0..1, giving "a,b". EXTRACT_SUFFIX
            // keeps token 1 onwards, giving "b,c". With '|' and 2 the suffix is "c".
            var r = Row("EXTRACT_TOKEN('a,b,c', 1), EXTRACT_TOKEN('a;b;c', -1, ';'), EXTRACT_PREFIX('a,b,c', 1), EXTRACT_SUFFIX('a,b,c', 1), EXTRACT_SUFFIX('a|b|c', 2, '|'), Is_Null_Or_Whitespace('  ')");
            Assert.Equal(new object[] { "b", "c", "a,b", "b,c", "c", 1L }, r);
            // A NULL index gives NULL instead of failing the query.
            Assert.Equal(new object[] { DBNull.Value, DBNull.Value, DBNull.Value }, Row("EXTRACT_TOKEN('a,b', NULL), EXTRACT_PREFIX('a,b', NULL), EXTRACT_SUFFIX('a,b', NULL)"));
        }

        [Fact]
        public void DateFunctions()
        {
            // Dt_ParseExact reads day-first text by its format. Dt_ToString also works without the
            // culture argument.
            var r = Row("Dt_ToString(Dt_ParseExact('18/12/2026 10:30', 'dd/MM/yyyy HH:mm', 'en-US'), 'yyyy-MM-dd HH:mm', 'en-US'), Dt_ToString(Dt_Parse('2026-01-02', 'en-US'), 'yyyyMMdd')");
            Assert.Equal(new object[] { "2026-12-18 10:30", "20260102" }, r);
        }

        [Fact]
        public void RegExFunctions()
        {
            // Rx_Replace replaces every match, so "1" and "22" each become "#". The matches "1",
            // "22" and "333" give a count of 3.
            var r = Row(@"Rx_Is_Match('user=bob id=42', 'id=\d+'), Rx_Replace('a1b22', '\d+', '#'), Rx_Get_Group_Value('id=42', 'id=(?<n>\d+)', 'n'), Rx_Matches_Count('a1b22c333', '\d+'), Rx_Is_Match('abc', '^\d+$')");
            Assert.Equal(new object[] { 1L, "a#b#", "42", 3L, 0L }, r);
        }

        [Fact]
        public void GrokAliases_FromTheShippedPatterns()
        {
            // %{WORD:k} and %{INT:num} expand to named groups before matching. Comparing
            // Rx_Grok_To_RegEx('%{INT}') with its input gives 0, so the alias is rewritten.
            var r = Row("GROK('user=alice id=42', '%{WORD:k}=%{WORD:v}'), Rx_Get_Group_Value('id=42', 'id=%{INT:num}', 'num'), Rx_Grok_To_RegEx('%{INT}') = '%{INT}'");
            Assert.Equal(new object[] { 1L, "42", 0L }, r);
        }
    }
}
