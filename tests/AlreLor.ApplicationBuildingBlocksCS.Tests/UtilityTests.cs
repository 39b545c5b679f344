/*
 * Checks string helpers, command-line argument parsing, DataTable and DataSet operations, and the
 * cryptography wrappers. The argument test builds its line with Write, which copies the
 * serializer's quoting, and expects CommandLineArguments to give back each value still as an
 * escaped C# literal. The data tests use small int tables made by Table; t1 holds a duplicate row
 * to show how each operation treats repeats.
 */
using System.Collections.Generic;
using System.Data;
using AlreLor.Cryptography;
using AlreLor.RunningApplication;
using AlreLor.Utilities;
using Xunit;

namespace AlreLor.ApplicationBuildingBlocksCS.Tests
{
    public class UtilityTests
    {
        [Fact]
        public void StringHelpers_EscapesPlaceholdersAndHex()
        {
            var s = "tab\there \"q\" \\ end\r\n";
            // Escaping and then unescaping must give back the tab, quotes, backslash and CR LF
            // unchanged.
            Assert.Equal(s, s.ToEscapedCSharpLiteral().StringFromCSharpLiteral());
            Assert.Equal('\t', "\\t".CharFromCSharpLiteral());
            Assert.Equal("from A to B", StringHelpers.ReplacePlaceholders("from #x# to #y#", new Dictionary<string, string> { { "x", "A" }, { "y", "B" } }));
            // A leading 0x is accepted and skipped.
            Assert.Equal(new byte[] { 0x34, 0xAF, 0x01 }, "0x34AF01".FromHexString());
            // The letter case of the hex output is not fixed by the helper, hence
            // ToUpperInvariant.
            Assert.Equal("34AF01", StringHelpers.ToHexString(new byte[] { 0x34, 0xAF, 0x01 }).ToUpperInvariant());
            Assert.Equal("Hello There", StringHelpers.CaseInsenstiveReplace("Hello world", "WORLD", "There"));
        }

        /// <summary>Writes values the way SerializationHelpers.GetCommandLineParametersFromObject does.</summary>
        private static string Write(string name, string value)
        {
            // Example: say "hi" now escapes to say \"hi\" now, the escaped quotes become doubled
            // quotes, and because of the space the result is then wrapped as "say ""hi"" now".
            var v = value.ToEscapedCSharpLiteral().Replace("\\\"", "\"\"");
            // Only values containing a space are quoted; True and False, in any case, are written
            // as ON and OFF.
            if (v.IndexOf(' ') >= 0) v = "\"" + v + "\"";
            else if (v.ToUpper() == "TRUE") v = "ON";
            else if (v.ToUpper() == "FALSE") v = "OFF";
            return " -" + name + ":" + v;
        }

        [Fact]
        public void CommandLineArguments_ReadsWhatTheSerializerWrites()
        {
            var values = new Dictionary<string, string>
            {
                { "i", "CSV" },
                { "From", @"C:\logs\a b.csv" },
                { "TextReaderOptions.LineSeparator", "\\r\\n" },
                { "Title", "say \"hi\" now" },
                { "Quote", "\"" },
                { "Flag", "True" },
            };
            var line = "";
            foreach (var kv in values) line += Write(kv.Key, kv.Value);
            // The added line break before -Empty: checks that a newline also separates arguments
            // and that an empty value is kept.
            var args = new CommandLineArguments(line + "\n -Empty: ");

            Assert.Equal(values.Count + 1, args.Arguments.Count);
            foreach (var kv in values)
                if (kv.Key != "Flag")
                    Assert.Equal(kv.Value, args[kv.Key].StringFromCSharpLiteral());
            // Lookup ignores the case of the name, and Flag is checked as it was written, ON, not
            // as True.
            Assert.Equal("ON", args["flag"]);
            Assert.Equal("", args["Empty"]);
            Assert.Null(args["missing"]);

            // With an array, each element is one argument, so the space in the path needs no
            // quotes; installapp has no dash and no value, yet it is expected to be found.
            var main = new CommandLineArguments(new[] { "-open:/tmp/a b.evtx", "installapp" });
            Assert.Equal("/tmp/a b.evtx", main["open"]);
            Assert.NotNull(main["installapp"]);
            Assert.Null(main["edit"]);
        }

        private static DataTable Table(string name, string[] cols, params object[][] rows)
        {
            var t = new DataTable(name);
            foreach (var c in cols) t.Columns.Add(c, typeof(int));
            foreach (var r in rows) t.Rows.Add(r);
            return t;
        }

        [Fact]
        public void DataTableOperations_IntersectProductJoin()
        {
            var t1 = Table("t1", new[] { "id", "v" }, new object[] { 1, 10 }, new object[] { 2, 20 }, new object[] { 2, 20 });
            var t2 = Table("t2", new[] { "id", "w" }, new object[] { 2, 20 }, new object[] { 3, 30 });

            var inter = DataTableOperations.Intersect(t1, t2);
            // Only (2,20) appears in both tables, and its duplicate in t1 still gives a single
            // row.
            Assert.Equal(1, inter.Rows.Count);
            Assert.Equal(2, inter.Rows[0]["id"]);

            var product = DataTableOperations.Product(t1, t2);
            // 3 rows times 2 rows give 6; the second id column is renamed id1.
            Assert.Equal(6, product.Rows.Count);
            Assert.Equal(new[] { "id", "v", "id1", "w" }, ColumnNames(product));

            var join = DataTableOperations.Join(t1, t2, t1.Columns[0], t2.Columns[0]);
            // Both t1 rows with id 2 meet the id 2 row of t2, and the join key column appears only
            // once in the result.
            Assert.Equal(2, join.Rows.Count);
            Assert.Equal(new[] { "id", "v", "w" }, ColumnNames(join));
            Assert.Equal(20, join.Rows[0]["w"]);

            var t3 = Table("t3", new[] { "id", "v", "x" }, new object[] { 1, 10, 7 }, new object[] { 1, 11, 8 });
            var join2 = DataTableOperations.Join(t1, t3, new[] { t1.Columns["id"], t1.Columns["v"] }, new[] { t3.Columns["id"], t3.Columns["v"] });
            // Joining on id and v, only t1's (1,10) meets t3's (1,10,7); (1,11,8) has no partner.
            Assert.Equal(1, join2.Rows.Count);
            Assert.Equal(7, join2.Rows[0]["x"]);
        }

        private static string[] ColumnNames(DataTable t)
        {
            var names = new List<string>();
            foreach (DataColumn c in t.Columns) names.Add(c.ColumnName);
            return names.ToArray();
        }

        [Fact]
        public void MoveTablesToDataSet_DetachesAndNamesUniquely()
        {
            var source = new DataSet();
            source.Tables.Add(Table("a", new[] { "x" }));
            source.Tables.Add(Table("b", new[] { "x" }));
            var target = new DataSet();
            target.Tables.Add(Table("Result", new[] { "x" }));

            // The name Result is already taken, so a and b arrive as Result1 and Result2, and
            // source is left empty.
            DataSetHelpers.MoveTablesToDataSet(target, source, "Result");
            Assert.Equal(0, source.Tables.Count);
            Assert.Equal(new[] { "Result", "Result1", "Result2" }, new[] { target.Tables[0].TableName, target.Tables[1].TableName, target.Tables[2].TableName });

            // Given a single table and a null name, the table keeps its own name.
            DataSetHelpers.MoveTablesToDataSet(target, Table("own", new[] { "x" }), null);
            Assert.True(target.Tables.Contains("own"));
        }

        [Fact]
        public void Cryptography_RoundTripAndSha1()
        {
            var secret = "Data Source=db;Password=p@ss; ünï";
            var enc = Symmetric.QuickEncrypt(secret);
            Assert.NotEqual(secret, enc);
            Assert.DoesNotContain("p@ss", enc);
            Assert.Equal(secret, Symmetric.QuickDecrypt(enc));
            Assert.Equal("", Symmetric.QuickDecrypt(""));

            var data = new Data { Text = "abc" };
            // The expected value is the standard SHA-1 digest of "abc", in uppercase hex.
            Assert.Equal("A9993E364706816ABA3E25717850C26C9CD0D89D", new Hash(Hash.Provider.SHA1).Calculate(data).Hex);
        }
    }
}
