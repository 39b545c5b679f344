/*
 * Chooses the destination for each call, either a new StreamWriter on TextFile, which overwrites
 * that file, or Console.Out when TextFile is empty, and then runs the base walk. The finally block
 * always flushes, but disposes only a file writer, so the console stays open.
 */
using System;
using System.Data.SQLite;
using System.IO;

namespace AlreLor.PortableLogParser.Common.Outputers
{
    public abstract class TextOutput : CommonOutputer
    {
        /// <summary>
        /// Output file path; empty writes to the standard output.
        /// </summary>
        public string TextFile { get; set; } = "";

        protected TextWriter TextWriter { get; set; }

        public override void OutputWriter(SQLiteDataReader reader)
        {
            bool toFile = !string.IsNullOrEmpty(TextFile);
            TextWriter = toFile ? new StreamWriter(TextFile) : Console.Out;
            try
            {
                base.OutputWriter(reader);
            }
            finally
            {
                TextWriter.Flush();
                if (toFile) TextWriter.Dispose();
            }
        }
    }
}
