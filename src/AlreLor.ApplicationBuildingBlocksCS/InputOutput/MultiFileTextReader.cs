/*
 * Presents a list of file or stream URIs as one continuous TextReader. It opens them one at a
 * time, in array order, through StreamFactory.GetStream, wrapping each in an AdvancedTextReader
 * with the shared options. Read and ReadLine both use the same loop: when the current reader is
 * missing or at end of stream, they dispose it and open the next one. They return end of input
 * only after the last URI is exhausted. Running totals of lines and characters span all streams.
 */
#region Using Directives

using System;
using System.IO;
using AlreLor.Utilities;

#endregion

namespace AlreLor.InputOutput
{
    public class MultiFileTextReader : TextReader
    {
        /// <summary>
        /// Returns the internal array itself, not a copy. Changing its elements changes which URIs
        /// are opened later.
        /// </summary>
        public string[] URIs
        {
            get { return _streamURIs; }
        }

        public AdvancedTextReader CurrentReader
        {
            get { return _currentReader; }
        }

        #region Members

        private AdvancedTextReaderOptions Options { get; set; }
        private readonly string[] _streamURIs;
        /// <summary>
        /// Index of the next URI to open. LoadNextStream post-increments it, so once a stream is
        /// open it points one past that stream.
        /// </summary>
        private int _currentStreamIndex;
        private AdvancedTextReader _currentReader;

        #endregion

        #region OData

        public long TotalLines
        {
            get { return _TotalLines; }
        }

        public long TotalChars
        {
            get { return _TotalChars; }
        }

        private long _TotalLines;
        private long _TotalChars;

        #endregion

        #region Methods

        /// <summary>
        /// Subtracts one because of the post-increment. For example, after the first stream opens
        /// the index is 1 and the name is URIs[0]. This is valid only once a stream has been
        /// loaded.
        /// </summary>
        public string GetCurrenStreamName()
        {
            return _streamURIs[_currentStreamIndex - 1];
        }

        private AdvancedTextReader LoadNextStream()
        {
            // Returns null once every URI has been used, which is how the read loops detect the
            // end of all input.
            return _currentStreamIndex >= _streamURIs.Length ? null : new AdvancedTextReader(StreamFactory.GetStream(_streamURIs[_currentStreamIndex++]), Options);
        }

        #endregion

        #region Constructors

        public MultiFileTextReader(string[] streamURIs, AdvancedTextReaderOptions options = null)
        {
            if (streamURIs == null)
            {
                throw new ArgumentNullException("streamURIs");
            }
            Options = options;
            _streamURIs = streamURIs;
            // The first stream is opened in the constructor, so errors from opening it surface
            // here. An empty array leaves the reader null, and the first Read then returns -1.
            if (_streamURIs.Length > 0)
            {
                _currentReader = LoadNextStream();
            }
        }

        #endregion

        #region Overrides

        public override int Read()
        {
            // Keeps advancing past streams that are already at their end, disposing each one, so
            // empty files are skipped without returning anything.
            while (_currentReader == null || _currentReader.EndOfStream)
            {
                if (_currentReader != null)
                {
                    if (_currentReader.EndOfStream)
                    {
                        _currentReader.Dispose();
                    }
                }
                _currentReader = LoadNextStream();
                if (_currentReader == null)
                {
                    return -1;
                }
            }
            var retval = _currentReader.Read(); // do not increment line unless it was a line
            // Counts one character per successful call. The -1 end-of-input path returns before
            // this line.
            _TotalChars++;
            return retval;
        }

        public override string ReadLine()
        {
            while (_currentReader == null || _currentReader.EndOfStream)
            {
                if (_currentReader != null)
                {
                    if (_currentReader.EndOfStream)
                    {
                        _currentReader.Dispose();
                    }
                }
                _currentReader = LoadNextStream();
                if (_currentReader == null)
                {
                    return null;
                }
            }
            var retval = _currentReader.ReadLine();
            // A null line from the current reader means nothing more came from it, so the call
            // repeats, and the loop above then moves on to the next stream.
            if (retval == null) return ReadLine();
            _TotalLines++;
            // Adds only the returned text, so line terminators are not included in TotalChars.
            _TotalChars += retval.Length;
            return retval;
        }

        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);
            // Only the reader open at this moment needs disposing here. The read loops already
            // disposed the exhausted ones.
            if (_currentReader != null)
            {
                _currentReader.Dispose();
            }
        }

        #endregion
    }
}
