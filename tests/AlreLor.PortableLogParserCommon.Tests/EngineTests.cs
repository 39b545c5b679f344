/*
 * Checks the ParsingModule virtual table against the ways SQLite uses cursors: several cursors at
 * once, repeated reads, a table kept in a file database and reopened, and adapters left to the
 * finalizer. The Numbers statement creates table n over the numbers 1 to 3, with Number and Words
 * columns.
 */
using System;
using System.Data.SQLite;
using System.Runtime.CompilerServices;
using Xunit;

namespace AlreLor.PortableLogParserCommon.Tests
{
    public class EngineTests
    {
        const string Numbers = "CREATE VIRTUAL TABLE n USING ParsingModule('1,3', '-i:Numbers');";

        [Fact]
        public void SelfJoin_EveryCursorReadsAllRows()
        {
            using (var cnn = Db.Open())
            {
                // Two cursors over n in one statement: 3 × 3 = 9 rows only if each cursor reads
                // all three rows on its own.
                Assert.Equal(9, Db.Query(cnn, Numbers + "SELECT a.Number, b.Number FROM n a, n b").Rows.Count);
                // The subquery opens a second cursor while the outer one is still reading.
                Assert.Equal(3, Db.Query(cnn, "SELECT * FROM n WHERE Number IN (SELECT Number FROM n)").Rows.Count);
            }
        }

        [Fact]
        public void SecondSelect_ReadsTheRowsAgain()
        {
            using (var cnn = Db.Open())
            {
                Assert.Equal(3, Db.Query(cnn, Numbers + "SELECT * FROM n").Rows.Count);
                var again = Db.Query(cnn, "SELECT Number, Words FROM n ORDER BY Number DESC");
                Assert.Equal(3, again.Rows.Count);
                Assert.Equal("three", again.Rows[0]["Words"]);
            }
        }

        [Fact]
        public void FileDatabase_TableReadAfterReconnect()
        {
            var file = System.IO.Path.Combine(Db.TempDir(), "q.db");
            using (var cnn = Db.Open(file))
                Db.Query(cnn, Numbers);
            // The CREATE is stored in the file, so the new connection finds n, and the module that
            // Db adds on open serves it again.
            using (var cnn = Db.Open(file))
                Assert.Equal(3, Db.Query(cnn, "SELECT * FROM n").Rows.Count);
        }

        [Fact]
        public void AdapterOutlivingItsConnection_DoesNotCrash()
        {
            for (int i = 0; i < 3; i++)
                LeaveAdapterOpen();
            // Two rounds of collecting and waiting let the finalizers of the abandoned adapters
            // and connections run before the next connection uses the module.
            GC.Collect();
            GC.WaitForPendingFinalizers();
            GC.Collect();
            GC.WaitForPendingFinalizers();
            // 1 + 2 + 3 = 6, returned as a SQLite integer (long).
            Assert.Equal(6L, Db.Scalar(Numbers + "SELECT SUM(Number) FROM n"));
        }

        /// <summary>
        /// NoInlining keeps the connection and adapter locals in their own frame, so they are
        /// unreachable once this returns.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        static void LeaveAdapterOpen()
        {
            // As the data-source dialog does: the adapter is left to the finalizer.
            var query = new AlreLor.PortableLogParser.Common.QueryBuilder { DataSourcePath = "1,5", InputType = "Numbers", Limit = 1 }.GetQuery();
            var cnn = Db.Open();
            var da = new SQLiteDataAdapter(query, cnn);
            Assert.Equal(1, da.Fill(new System.Data.DataSet()));
            cnn.Close();
        }
    }
}
