/*
 * Wraps a TextReader and returns records instead of lines from ReadLine, according to
 * RecordTextReaderOptions. There are three modes: one line per record, the whole input as one
 * record, or multi-line records bounded by header and footer matches. In multi-line mode, a header
 * that ends the current record is pushed into a queue and read again by the next call, so no line
 * is lost between calls. Each finished record goes through the optional transformation regex and
 * then the filter list, and filtered records are skipped. Character-level reads and ReadToEnd pass
 * straight through to the source and bypass both the record logic and the queue.
 */
#region Using Directives

using AlreLor.Utilities;
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Drawing.Design;
using System.IO;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading.Tasks;

#pragma warning disable CS3005
#endregion

namespace AlreLor.InputOutput
{
    [Serializable]
    [ComVisible(true)]
    public class RecordTextReader : TextReader
    {
        #region OData

        private RecordTextReaderOptions _Options;

        /// <summary>
        /// Counts records returned by ReadLine. In multi-line mode, records dropped by filters are
        /// not counted.
        /// </summary>
        public long CurrentRecordNumber { get; private set; } = 0;
        /// <summary>
        /// Taken from the source when it is an AdvancedTextReader, otherwise incremented by one. In
        /// multi-line mode it is updated only on header and footer lines, not on body lines.
        /// </summary>
        public long CurrentLineNumber { get; private set; } = 0;

        public RecordTextReaderOptions Options
        {
            get { return _Options;}
            set { _Options = value; }
        }

        /// <summary>
        /// Set only by the constructors that build their own StreamReader. The finalizer checks it
        /// before disposing the source.
        /// </summary>
        private bool disposeSource;
        private TextReader source;
        /// <summary>
        /// Holds a header line that closed the previous record, so the next ReadLine starts with
        /// it. It also serves as the lock object for the async wrappers.
        /// </summary>
        private Queue<string> queue = new Queue<string>();

        private Regex _transformRegex;

        #endregion

        #region Constructors

        public RecordTextReader(Stream stream)
        {
            if (stream == null)
            {
                throw new ArgumentNullException(nameof(stream));
            }
            if (!stream.CanRead)
            {
                throw new ArgumentException("The stream is not readable.");
            }
            // The reader decodes as UTF-8 but switches encoding if the stream starts with a byte
            // order mark.
            this.source = new StreamReader(stream, Encoding.UTF8, true);
            this.disposeSource = true;
        }


        public RecordTextReader(Stream stream, RecordTextReaderOptions options)
        {
            if (stream == null)
            {
                throw new ArgumentNullException(nameof(stream));
            }
            if (!stream.CanRead)
            {
                throw new ArgumentException("The stream is not readable.");
            }
            this.source = new StreamReader(stream, Encoding.UTF8, true);
            this.disposeSource = true;
            this.Options = options;
        }

        public RecordTextReader(TextReader reader)
        {
            if (reader == null)
            {
                throw new ArgumentNullException("reader");
            }
            // The given reader is used as it is. disposeSource stays false, but Dispose(bool)
            // still disposes it.
            this.source = reader;
        }

        public RecordTextReader(TextReader reader, RecordTextReaderOptions options)
        {
            if (reader == null)
            {
                throw new ArgumentNullException("reader");
            }
            this.source = reader;
            this.Options = options;
        }


        ~RecordTextReader()
        {
            Dispose(false);
            if (this.disposeSource)
            {
                if (this.source != null)
                {
                    this.source.Dispose();
                }
            }
        }

        #endregion

        #region Overrides

        public override int Peek()
        {
            return source.Peek();
        }

        public override int Read()
        {
            return source.Read();
        }

        public override int Read([In, Out]  char[] buffer, int index, int count)
        {
            return source.Read(buffer, index, count);
        }

        public override int ReadBlock([In, Out]  char[] buffer, int index, int count)
        {
            return source.ReadBlock(buffer, index, count);
        }

        /// <summary>
        /// Returns null when there are no options, no transformation configuration or only a blank
        /// pattern. Otherwise the regex is built on first use and the same instance is kept
        /// afterwards.
        /// </summary>
        private Regex TransformRegex
        {
            get
            {
                if (Options == null)
                {
                    return null;
                }
                if (Options.TransformationRegExConfiguration == null)
                {
                    return null;
                }
                if (string.IsNullOrWhiteSpace(Options.TransformationRegExConfiguration.RegExPattern))
                {
                    return null;
                }
                if (_transformRegex == null)
                {
                    _transformRegex = Options.TransformationRegExConfiguration.MakeRegex(true);
                }
                return _transformRegex;
            }
        }

        public override string ReadLine()
        {
            if (source == null)
            {
                throw new ObjectDisposedException(nameof(RecordTextReader), "Cannot read from a closed stream.");
            }
            // The separator used to join lines inside a record. It falls back to
            // Environment.NewLine when there are no options or when the options give no separator
            // chars.
            var LineSeparatorChars = Options?.LineSeparatorChars ?? Environment.NewLine.ToCharArray();
            // With no options at all, the reader behaves as a plain line reader. The counters
            // still advance on every call, including the call that returns null at end of input.
            if (Options == null || Options.RecordType == RecordTextReaderOptions.RecordTextReaderTypeEnum.SingleLineRecord)
            {
                if (source is AdvancedTextReader)
                {
                    CurrentLineNumber = ((AdvancedTextReader)source).CurrentLineNumber;
                }
                else
                {
                    CurrentLineNumber++;
                }
                CurrentRecordNumber++;
                return source.ReadLine();
            }
            if (Options.RecordType == RecordTextReaderOptions.RecordTextReaderTypeEnum.EntireFileIsOneRecord)
            {
                // The whole input is returned once. Every later call returns null because the
                // record counter is already 1.
                if (CurrentRecordNumber == 1)
                    return null;
                CurrentLineNumber = 1;
                CurrentRecordNumber = 1;
                return source.ReadToEnd();
            }
            var result = new StringBuilder();
            string s = null;
            bool firstLine = true;
            bool line_ok = true;
            // line_ok starts false unless RecordHeader is non-null and its MatchingType is None. A
            // null RecordHeader also makes this comparison true. While line_ok is false, body
            // lines are dropped until a header is seen.
            if (Options.RecordHeader?.MatchingType != StringMatchingConfiguration.MatchingCondition.None)
            {
                line_ok = false;
            }
            while (true)
            {
                if (queue.Count > 0)
                {
                    // A header pushed back by the previous call is read before any new line from
                    // the source.
                    s = queue.Dequeue();
                }
                else
                {
                    s = source.ReadLine();
                }
                if (s == null)
                // end of file or stream. We are done, but need to return what we got so far.
                {
                    break;
                }
                // check if the line starts a new record
                if (Options.RecordHeader?.IsMatch(s) == true)
                // Yes, we are matching header configurations (start of record) and this is a head to the new record? (is valid line)
                {
                    // A header seen after lines were already collected ends the current record.
                    // For example, with lines H1, a, b, H2, where headers begin with H, the first
                    // call returns H1, a and b joined by the separator, and H2 is queued for the
                    // next call.
                    if (!firstLine)
                    // we were in the middle of something
                    {
                        queue.Enqueue(s);
                        // return the string.

                        var retval = result.ToString();
                        if (TransformRegex != null)
                        {
                            retval = TransformRegex.Replace(retval, Options.TrasformationReplacementString);
                        }
                        // A filtered record is discarded and collection starts over. Because the
                        // header was queued, the next pass takes it from the queue and opens a
                        // fresh record.
                        if (FilterThisLine(ref retval))
                        {
                            if (Options.RecordHeader?.MatchingType != StringMatchingConfiguration.MatchingCondition.None)
                            {
                                line_ok = false;
                            }
                            result.Clear();
                            firstLine = true;
                            // Filtered out. Continue to read
                            continue;
                        }
                        CurrentRecordNumber++;
                        return retval;
                    }
                    if (source is AdvancedTextReader)
                    {
                        CurrentLineNumber = ((AdvancedTextReader) source).CurrentLineNumber;
                    }
                    else
                    {
                        CurrentLineNumber++;
                    }
                    // The header always starts a record and resets line_ok, but its text is kept
                    // only when IncludeRecordHeaderLine is set.
                    if (Options.IncludeRecordHeaderLine)
                    {
                        if (result.Length > 0)
                        {
                            result.Append(LineSeparatorChars);
                        }
                        result.Append(s);
                    }
                    line_ok = true;
                    firstLine = false;
                }
                else 
                // no, this is not a new record, It's just a normal record that belongs to the record we are reading
                {
                    // The footer check runs only on lines that are not headers, so a line matching
                    // both is treated as a header.
                    if (Options.RecordFooter?.IsMatch(s) == true)
                    // Yes, we are matching header configurations (end of record) and this is a this record is end line and we are done
                    {
                        if (Options.IncludeRecordFooterLine)
                        {
                            if (result.Length > 0)
                            {
                                result.Append(LineSeparatorChars);
                            }
                            result.Append(s);
                        }
                        // The footer is consumed here and not queued, so the next call starts with
                        // the line after it.
                        if (source is AdvancedTextReader)
                        {
                            CurrentLineNumber = ((AdvancedTextReader) source).CurrentLineNumber;
                        }
                        else
                        {
                            CurrentLineNumber++;
                        }
                        var retval = result.ToString();
                        if (TransformRegex != null)
                        {
                            retval = TransformRegex.Replace(retval, Options.TrasformationReplacementString);
                        }
                        if (FilterThisLine(ref retval))
                        {
                            // After a filtered footer-terminated record, line_ok goes back to
                            // false when header matching is in effect, so lines up to the next
                            // header are skipped.
                            if (Options.RecordHeader?.MatchingType != StringMatchingConfiguration.MatchingCondition.None)
                            {
                                line_ok = false;
                            }
                            result.Clear();
                            firstLine = true;
                            continue;
                        }
                        CurrentRecordNumber++;
                        return retval;
                    }
                    // Ordinary lines are kept only inside an open record, or always when no header
                    // condition applies.
                    if (line_ok)
                    {
                        if (result.Length > 0)
                        {
                            result.Append(LineSeparatorChars);
                        }
                        result.Append(s);
                    }
                }
            }
            // At end of input, the unfinished record is discarded unless RecordFooter is non-null
            // with MatchingType None. A null RecordFooter also makes this comparison true, so in
            // that case null is returned.
            if (Options.RecordFooter?.MatchingType != StringMatchingConfiguration.MatchingCondition.None)
            {
                return null; // We need footer end, but it was not found. Ignore what we got and return null. We are done.
            }
            // Nothing was collected and the source is exhausted, so the end of records is
            // reported.
            if (result.Length == 0 && s == null)
            {
                return null; // nothing in buffer, End of stream
            }
            {
                var retval = result.ToString();
                if (TransformRegex != null)
                {
                    retval = TransformRegex.Replace(retval, Options.TrasformationReplacementString);
                }
                if (FilterThisLine(ref retval))
                {
                    if (Options.RecordHeader?.MatchingType != StringMatchingConfiguration.MatchingCondition.None)
                    {
                        line_ok = false;
                    }
                    // A final record that is filtered out yields null directly, because the source
                    // is already exhausted.
                    return null;
                }
                CurrentRecordNumber++;
                return retval;
            }
        }

        /// <summary>
        /// Returns true when any configured filter matches, meaning the record should be dropped.
        /// With no options or an empty list, nothing is dropped. The first match stops the loop.
        /// </summary>
        private bool FilterThisLine(ref string line)
        {
            if (Options == null)
            {
                return false;
            }
            if (Options.Filters != null)
            {
                if (Options.Filters.Count > 0)
                {
                    foreach (StringMatchingConfiguration cfg in Options.Filters)
                    {
                        if (cfg.IsMatch(line))
                        {
                            return true;
                        }
                    }
                }
            }
            return false;
        }

        public override string ReadToEnd()
        {
            // Reads the rest of the source directly, so any header still held in the queue is not
            // included.
            return this.source.ReadToEnd();
        }

        public Task<int> ReadAsync()
        {
            // Each async method wraps the matching synchronous call in a task. The finally block
            // starts that task before the method returns, so the caller always receives a task
            // that is already running on the default scheduler.
            var task = new Task<int>(() => { return Read(); });
            lock (queue)
            {
                try
                {
                    return task;
                }
                finally
                {
                    task.Start();
                }
            }
        }
        [ComVisible(false)]
        public override Task<int> ReadAsync([In, Out] char[] buffer, int index, int count)
        {
            var task = new Task<int>(() => { return Read(buffer, index, count); });
            lock (queue)
            {
                try
                {
                    return task;
                }
                finally
                {
                    task.Start();
                }

            }
        }
        [ComVisible(false)]
        public override Task<string> ReadLineAsync()
        {
            var task = new Task<string>(() => { return ReadLine(); });
            lock (queue)
            {
                try
                {
                    return task;
                }
                finally
                {
                    task.Start();
                }

            }
        }
        [ComVisible(false)]
        public override Task<int> ReadBlockAsync([In, Out] char[] buffer, int index, int count)
        {
            var task = new Task<int>(() => { return ReadBlock(buffer, index, count); });
            lock (queue)
            {
                try
                {
                    return task;
                }
                finally
                {
                    task.Start();
                }

            }
        }
        [ComVisible(false)]
        public override Task<string> ReadToEndAsync()
        {
            var task = new Task<string>(() => { return ReadToEnd(); });
            lock (queue)
            {
                try
                {
                    return task;
                }
                finally
                {
                    task.Start();
                }
            }
        }

        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);
            // After disposal, the source is null, so ReadLine throws ObjectDisposedException.
            queue = null;
            if (source != null)
            {
                source.Dispose();
                source = null;
            }
        }

        #endregion


    }
}
