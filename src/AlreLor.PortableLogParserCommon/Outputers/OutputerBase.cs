using System;
using System.Data;
using System.Data.SQLite;

namespace AlreLor.PortableLogParser.Common.Outputers
{
    public abstract class OutputerBase
    {
        /// <summary>
        /// Defines whether this outputer needs a full dataset as input;
        /// Otherwise it prefers to output by SQLiteReader
        /// </summary>
        public virtual bool RequireDataset { get; set; }

        /// <summary>
        /// Output text by SQLiteReader.
        /// If the outputer requires a full dataset as input, then it is supposed to throw a NotImplementedException;
        /// If the outputer doesn't take SQLiteReader as input, then it is supposed to throw a NotImplementedException.
        /// </summary>
        public virtual void OutputWriter(SQLiteDataReader reader)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Dataset outputer.
        /// If the outputer doesn't require a full dataset as input,
        /// then it is supposed to throw a NotImplementedException.
        /// </summary>
        public virtual void OutputWriter(DataSet ds)
        {
            throw new NotImplementedException();
        }
    }
}
