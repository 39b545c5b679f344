/*
 * Gives the tests SQLite connections that already have the ParsingModule virtual table module,
 * plus helpers for queries and temp folders. The static constructor subscribes to the process-wide
 * SQLiteConnection.Changed event. From the first use of Db on, every connection that opens gets
 * the module added.
 */
using System;
using System.Data;
using System.Data.SQLite;
using System.IO;
using AlreLor.PortableLogParser.Common;

namespace AlreLor.PortableLogParserCommon.Tests
{
    /// <summary>Opens connections with the parsing module registered on open, as the program's start does.</summary>
    public static class Db
    {
        static Db()
        {
            SQLiteConnection.Changed += (sender, e) =>
            {
                if (e.EventType == SQLiteConnectionEventType.Opened)
                    ((SQLiteConnection)sender).CreateModule(new ParsingModule());
            };
        }

        /// <summary>
        /// With ":memory:" each connection has its own empty database, so a virtual table created
        /// on one connection is not seen by another.
        /// </summary>
        public static SQLiteConnection Open(string dataSource = ":memory:")
        {
            var cnn = new SQLiteConnection($"Data Source={dataSource};Version=3;");
            cnn.Open();
            return cnn;
        }

        public static DataTable Query(SQLiteConnection cnn, string sql)
        {
            var dt = new DataTable();
            using (var da = new SQLiteDataAdapter(sql, cnn))
                da.Fill(dt);
            return dt;
        }

        /// <summary>
        /// Opens and closes its own in-memory connection, so the SQL must create any table it reads
        /// within the same call.
        /// </summary>
        public static DataTable Query(string sql)
        {
            using (var cnn = Open())
                return Query(cnn, sql);
        }

        public static object Scalar(string sql)
        {
            using (var cnn = Open())
            using (var cmd = new SQLiteCommand(sql, cnn))
                return cmd.ExecuteScalar();
        }

        /// <summary>
        /// A new GUID-named folder under the temp path; nothing here deletes it.
        /// </summary>
        public static string TempDir()
        {
            var dir = Path.Combine(Path.GetTempPath(), "lpt" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }
    }
}
