using AlreLor.LogParser.InputFormats;
using System;
using System.Data.SQLite; // nuget package

namespace AlreLor.PortableLogParser.Common
{
    /// <summary>
    /// Represents a forward-only enumerator over parsed log records.
    /// </summary>
    public class ParsingModuleVirtualCursor : SQLiteVirtualTableCursor
    {
        private bool endOfEnumerator = false;
        private ILogParserInputContext m_reader = null;

        /// <summary>
        /// Constructor of the parsing module virtual cursor
        /// </summary>
        /// <param name="table"></param>
        public ParsingModuleVirtualCursor(ParsingModuleVirtualTable table) : base(table)
        {
            m_reader = table.OpenReader();
            MoveNext();
        }

        /// <summary>
        /// Moves to the next record
        /// </summary>
        public virtual bool MoveNext()
        {
            CheckDisposed();
            CheckClosed();

            if(m_reader == null)
            { // if the input is not being opened
                endOfEnumerator = true;
                return false;
            }

            endOfEnumerator = !m_reader.ReadRecord();
            if (!endOfEnumerator)
                NextRowIndex(); // advance row index

            return !endOfEnumerator;
        }

        private bool m_filtered = false;

        /// <summary>
        /// Starts the scan again from the first record; SQLite asks for that each time it re-runs
        /// the cursor (xFilter), e.g. for every outer row of a join. The first request finds the
        /// cursor already on its first record.
        /// </summary>
        public virtual void Restart()
        {
            if (m_filtered)
            {
                Close();
                m_reader = ((ParsingModuleVirtualTable)Table).OpenReader();
                MoveNext();
            }
            m_filtered = true;
        }

        /// <summary>
        /// Gets the current "enumerated" record.
        /// </summary>
        public virtual ILogParserInputContext Current
        {
            get
            {
                CheckDisposed();
                CheckClosed();

                if (m_reader == null)
                    return null;

                return m_reader;
            }
        }

        /// <summary>
        /// Returns a value indicating whether the cursor has reached
        /// the end of the enumeration.
        /// </summary>
        public virtual bool EndOfEnumerator
        {
            get
            {
                CheckDisposed();
                CheckClosed();

                return endOfEnumerator;
            }
        }

        /// <summary>
        /// Returns a valud indicating whether the cursor has been opened.
        /// </summary>
        public virtual bool IsOpen
        {
            get { CheckDisposed(); return m_reader != null; }
        }

        /// <summary>
        /// Closes the cursor.
        /// </summary>
        public virtual void Close()
        {
            if (m_reader != null)
            {
                m_reader.CloseInput(false);
                m_reader = null;
            }
        }

        /// <summary>
        /// Throws an exception if the cursor is not open.
        /// </summary>
        public virtual void CheckClosed()
        {
            CheckDisposed();

            if (!IsOpen)
                throw new InvalidOperationException("virtual table cursor is closed");
        }

        /// <summary>
        /// Hook for checking whether the cursor has been disposed.
        /// </summary>
        private void CheckDisposed()
        {
        }

        #region IDisposable "Pattern" Members
        private bool disposed;
        ///<summary>
        ///This method performs all object cleanup.
        ///</summary>
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (!disposed)
                    Close();
            }
            finally
            {
                base.Dispose(disposing);
                disposed = true;
            }
        }
        #endregion
    }
}
