/*
 * Wraps a StreamReader in a TextReader that can look any number of characters ahead and test the
 * upcoming text against strings, and that can strip comments, skip leading lines, withhold
 * trailing lines and drop filtered lines. Peeked characters wait in a queue of ints, and the read
 * paths take queued characters before asking the StreamReader for more, so lookahead loses no
 * input. Read removes character-level comments. ReadLine splits lines either with
 * StreamReader.ReadLine or by calling Read and looking for a custom separator, then strips
 * line-level comments and filters the result. Settings come from AdvancedTextReaderOptions, and
 * several of them are read on the first Read or ReadLine and cached in fields.
 */
using AlreLor.ApplicationBuildingBlocksCS;
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading.Tasks;

namespace AlreLor.InputOutput
{
    [Serializable]
    [ComVisible(true)]
    public class AdvancedTextReader : TextReader
    {
        /// <summary>
        /// Holds the most recent lines so that the final IgnoreLastLines lines are never returned;
        /// null until ReadLine creates it, and reset to null when Options is replaced.
        /// </summary>
        private Queue<string> _LinesBufferToIgnore;

        private AdvancedTextReaderOptions _Options;
        /// <summary>Gets the current line number starting form 0.</summary>
        public int CurrentLineNumber { get; private set; }

        /// <summary>
        /// Lines still to drop from the start of the input; -1 means the count has not yet been
        /// loaded from Options.SkipFirstLines, which ReadLine does on its next call.
        /// </summary>
        int _ReminingLinesToSkip = -1;
        
        public AdvancedTextReaderOptions Options
        {
            get { return _Options; }
            // Resetting the skip counter and the trailing-line buffer makes the next ReadLine
            // rebuild both from the new options; any lines held in the old buffer are discarded.
            set
            {
                _Options = value;
                _ReminingLinesToSkip = -1; 
                _LinesBufferToIgnore = null;
            }
        }

        /// <summary>
        /// Creates and owns the StreamReader (disposeSource), decoding as UTF-8 unless a byte order
        /// mark says otherwise.
        /// </summary>
        public AdvancedTextReader(Stream stream)
        {
            if (stream == null)
                throw new ArgumentNullException("stream");
            if (!stream.CanRead)
                throw new ArgumentException("The stream is not readable.");
            this.source = new StreamReader(stream, System.Text.Encoding.UTF8, true);
            this.disposeSource = true;
        }

        public AdvancedTextReader(Stream stream, AdvancedTextReaderOptions options)
        {
            if (stream == null)
                throw new ArgumentNullException("stream");
            if (!stream.CanRead)
                throw new ArgumentException("The stream is not readable.");
            // Without options the encoding is UTF-8, otherwise it comes from options.CodePage; in
            // both cases a byte order mark at the start of the stream takes precedence.
            this.source = new StreamReader(stream, options == null ? System.Text.Encoding.UTF8 : System.Text.Encoding.GetEncoding(options.CodePage), true);
            this.disposeSource = true;
            this.Options = options;
        }

        /// <summary>
        /// Uses the given StreamReader with its own encoding; disposeSource stays false.
        /// </summary>
        public AdvancedTextReader(StreamReader reader)
        {
            if (reader == null)
                throw new ArgumentNullException("reader");
            this.source = reader;
        }

        public AdvancedTextReader(StreamReader reader, AdvancedTextReaderOptions options)
        {
            if (reader == null)
                throw new ArgumentNullException("reader");
            this.source = reader;
            this.Options = options;
        }

        /// <summary>
        /// Runs Dispose(false) and then disposes an owned source; any exception is swallowed so
        /// that none escapes on the finalizer thread.
        /// </summary>
        ~AdvancedTextReader()
        {
            try
            {
                this.Dispose(false);
                if (!this.disposeSource || this.source == null)
                    return;
                this.source.Dispose();
            }
            catch (Exception)
            {
                
            }
        }

        /// <summary>
        /// True only when a constructor built the StreamReader from a Stream; the finalizer reads
        /// it.
        /// </summary>
        private bool disposeSource;
        private StreamReader source;
        /// <summary>
        /// Set by the first Peek and never cleared; from then on the default Read and ReadLine
        /// paths go through the queue instead of calling the StreamReader directly, so peeked
        /// characters come out first.
        /// </summary>
        private bool _peekUsed;

        public virtual Stream BaseStream
        {
            get
            {
                return this.source.BaseStream;
            }
        }

        /// <summary>
        /// True only when no peeked characters are queued and the StreamReader has no more input.
        /// </summary>
        public bool EndOfStream
        {
            get
            {
                return this.queue.Count == 0 && this.source.EndOfStream;
            }
        }

        /// <summary>
        /// Drops both the StreamReader's buffered data and any peeked characters, as needed after
        /// moving BaseStream's position; CurrentLineNumber and the line buffers are left as they
        /// are.
        /// </summary>
        public void DiscardBufferedData()
        {
            this.source.DiscardBufferedData();
            this.queue.Clear();
        }

        public override int Peek()
        {
            // Looks one character ahead without consuming it, returning -1 at end of stream.
            return this.Peek(1);
        }

        /// <summary>
        /// Returns the character at the 1-based lookahead position, or -1 if the stream ends first.
        /// When the queue is short, it reads up to position more characters into it. For example,
        /// with an empty queue Peek(3) reads three characters and returns the third. Nothing is
        /// consumed, so later reads return those characters in order.
        /// </summary>
        public int Peek(int position)
        {
            if (this.queue == null)
                throw new ObjectDisposedException("AdvancedTextReader", "Cannot read from a closed stream.");
            if (position < 1)
                throw new ArgumentOutOfRangeException("position", "Must be 1 or higher.");

            _peekUsed = true;
            if (this.queue.Count < position)
                for (int index = 0; index < position; ++index)
                {
                    int num = source.Read();
                    if (num == -1)
                        break;
                    this.queue.Enqueue(num);
                }
            if (this.queue.Count < position)
                return -1;
            // ElementAt walks the queue from its head, so position 1 is the oldest queued
            // character.
            return this.queue.ElementAt<int>(position - 1);
        }

        /// <summary>
        /// Builds the string by calling Peek for each position from position to position + length -
        /// 1. The result is shorter if the stream ends early: with two characters left and length
        /// 5, it is 2 characters long.
        /// </summary>
        public string Peek(int position, int length)
        {
            if (queue == null)
                throw new ObjectDisposedException("AdvancedTextReader", "Cannot read from a closed stream.");
            if (position < 1)
                throw new ArgumentOutOfRangeException("position", "Must be 1 or higher.");
            if (length < 1)
                throw new ArgumentOutOfRangeException("length", "Must be 1 or higher.");
            var str = new System.Text.StringBuilder();
            for (var i = position; i < position + length; i++)
            {
                var localPeek = Peek(i);
                if (localPeek == -1) break;
                str.Append((char)localPeek);
            }
            return str.ToString();
        }

        /// <summary>
        /// Match a static string in the reader postion stream (case sesitive)
        /// </summary>
        /// <param name="text">The strig to match against the stream</param>
        /// <returns>true if a macth is found</returns>
        public bool Match(string text)
        {
            return Match(text, 1, true);
        }

        /// <summary>
        /// Match a static string against the stream starting at the given peek position (case sensitive)
        /// </summary>
        /// <param name="text">The strig to match against the stream</param>
        /// <returns>true if a macth is found</returns>
        public bool Match(string text, int position)
        {
            return Match(text, position, true);
        }


        public bool Match(string text, bool isCaseSensitive)
        {
            return Match(text, 1, isCaseSensitive);
        }

        /// <summary>
        /// Compares text with the same number of upcoming characters, starting at position, without
        /// consuming any. Null or empty text never matches, and case-insensitive mode lower-cases
        /// both sides.
        /// </summary>
        public bool Match(string text, int position, bool isCaseSensitive)
        {
            if (queue == null)
                throw new ObjectDisposedException("AdvancedTextReader", "Cannot read from a closed stream.");

            if (text == null || text.Length == 0)
                return false;
            // Near end of stream the peeked string is shorter than text, so the comparison fails.
            var cd = Peek(position, text.Length);
            if (!isCaseSensitive)
                return text.ToLower() == cd.ToLower();
            else return text == cd;
        }

        /// <summary>
        /// Match a static character array against the stream at the current position (case sensitive)
        /// </summary>
        /// <param name="text">The character array to match agains the stream</param>
        /// <returns>true if a macth is found</returns>
        public bool Match(char[] text) 
        {
            return Match(text, 1, true);
        }

        /// <summary>
        /// Match a static character array against the stream starting at the given peek position (case sensitive)
        /// </summary>
        /// <param name="text">The character array to match agains the stream</param>
        /// <param name="position"></param>
        /// <returns>true if a macth is found</returns>
        public bool Match(char[] text, int position)
        {
            return Match(text, position, true);
        }

        /// <summary>
        /// Compares text[i] with Peek(position + i) and returns false at the first mismatch or at
        /// end of stream; null or empty arrays never match, and nothing is consumed.
        /// </summary>
        public bool Match(char[] text, int position, bool isCaseSensitive)
        {
            if (queue == null)
                throw new ObjectDisposedException("AdvancedTextReader", "Cannot read from a closed stream.");

            if (text == null || text.Length == 0)
                return false;
            int localPeek = Peek(position);
            if (localPeek == -1)
                return false;
            if (!isCaseSensitive)
            {
                if (char.ToLower(text[0]) != char.ToLower((char)localPeek))
                    return false;
            }else if (text[0] != (char)localPeek)
                return false;

            for (int i = 1; i < text.Length; i++)
            {
                localPeek = Peek(i + position);
                if (localPeek == -1)
                    return false; //end of stream
                if (!isCaseSensitive)
                {
                    if (char.ToLower(text[i]) != char.ToLower((char)localPeek))
                        return false;
                }else if ((char)localPeek != text[i])
                    return false;
            }
            return true;
        }

        public bool MatchesAnyOf(params string[] values)
        {
            return MatchesAnyOf(1, true, values);
        }

        public bool MatchesAnyOf(int position, params string[] values)
        {
            return MatchesAnyOf(position, true, values);
        }

        public bool MatchesAnyOf(bool isCaseSensitive, params string[] values)
        {
            return MatchesAnyOf(1, isCaseSensitive, values);
        }

        /// <summary>
        /// Tries the values in order and returns true at the first one that matches at position; a
        /// null or empty entry simply fails to match.
        /// </summary>
        public bool MatchesAnyOf(int position, bool isCaseSensitive, params string[] values)
        {
            if (values == null)
                throw new ArgumentNullException("values");

            if (position < 1)
                throw new ArgumentOutOfRangeException("position", "Must be 1 or higher.");

            foreach (var item in values)
            {
                if(Match(item, position, isCaseSensitive))
                    return true;
            }
            return false;
        }


        public bool MatchesAnyOf(IEnumerable<string> values)
        {
            return MatchesAnyOf(true, values);
        }

        /// <summary>
        /// Same as the params form, but always matches at position 1.
        /// </summary>
        public bool MatchesAnyOf(bool isCaseSensitive, IEnumerable<string> values)
        {
            if (values == null)
                throw new ArgumentNullException("values");
            
            foreach (var item in values)
            {
                if (Match(item, isCaseSensitive))
                    return true;
            }
            return false;
        }
        
        /// <summary>
        /// Cached on the first Read: true when the options define no character-level comment
        /// markers, which lets Read skip all comment handling.
        /// </summary>
        private bool? useDefaultCharReadFromStreamReader;
        /// <summary>
        /// Cached on the first ReadLine: true when the line separator is absent or is \r, \n or
        /// \r\n, which StreamReader.ReadLine already splits on.
        /// </summary>
        private bool? _useDefaultStreamReaderReadLine;
        
        public override int Read()
        {
            // Computed once, on the first call; replacing Options later does not recompute it.
            if(!useDefaultCharReadFromStreamReader.HasValue)
                useDefaultCharReadFromStreamReader = 
                    Options == null ||
                    ((Options.MultilineCommentStartChars == null || Options.MultilineCommentStartChars.Length == 0) &&
                    (Options.EndOfLineCommentChars == null || Options.EndOfLineCommentChars.Length == 0)
                    );

            // Before any peek the queue is empty, so reading straight from the StreamReader gives
            // the same result; after a peek, queued characters must come first.
            if (useDefaultCharReadFromStreamReader == true)
            {
                if (!_peekUsed)
                    return source.Read();
                else return ReadInternal();
            }
            
            if (this.queue == null)
                throw new ObjectDisposedException("AdvancedTextReader", "Cannot read from a closed stream.");

            // Match on a null array returns false, so an unset marker simply skips this block.
            if (this.Match(Options?.MultilineCommentStartChars))
            {
                for (int i = 0; i < Options.MultilineCommentStartChars.Length && !EndOfStream; i++)
                {
                    ReadInternal();
                }
                // Without an end marker, or if it never appears, the rest of the stream is
                // consumed.
                while (!EndOfStream && !Match(Options.MultilineCommentEndChars))
                    ReadInternal();
                if(!EndOfStream)
                    for (int i = 0; i < Options.MultilineCommentEndChars.Length && !EndOfStream; i++)
                    {
                        ReadInternal();
                    }
            }

            // Checked after the block comment, so a block comment followed directly by an
            // end-of-line comment is removed as well. Only Length - 1 marker characters are read
            // here; the loop below consumes the rest of the marker together with the comment text.
            if (Match(Options?.EndOfLineCommentChars))
            {
                for (int i = 0; i < Options.EndOfLineCommentChars.Length - 1 && !EndOfStream; i++)
                {
                    ReadInternal();
                }
                while (!EndOfStream)
                {
                    var peekChar = Peek();
                    // Without a custom separator, stops at any of the standard Unicode line-break
                    // characters. The break itself stays unread, so the final ReadInternal returns
                    // it.
                    if (Options?.LineSeparatorChars == null || Options.LineSeparatorChars.Length==0)
                    {
                        if ((peekChar == '\n') || (peekChar == '\v') || (peekChar == '\f') || (peekChar == '\r')
                                || (peekChar == '\x85') || (peekChar == '\x2028') || (peekChar == '\x2029'))
                            break;
                    }else if(Options.LineSeparatorChars[0] == peekChar)
                    {
                        // A multi-character separator matches when its first character is next and
                        // each later character equals Peek(i + 1); for \r\n that means checking
                        // Peek(1) and Peek(2).
                        bool match = true;
                        for (int i = 1; i < Options.LineSeparatorChars.Length; i++)
                        {
                            if (Options.LineSeparatorChars[i] != Peek(i + 1)) { match = false; break; }
                        }
                        if (match) break;
                    }
                    ReadInternal();
                }
            }
            return ReadInternal();
        }

        /// <summary>
        /// Takes the oldest peeked character if there is one, otherwise reads from the
        /// StreamReader, with no comment handling.
        /// </summary>
        private int ReadInternal()
        {
            if (this.queue.Count > 0)
                return this.queue.Dequeue();
            return source.Read();
        }


        /// <summary>
        /// Copies queued characters into the buffer first. If the queue is empty, the whole request
        /// goes straight to the StreamReader, with no comment skipping. Otherwise the remainder
        /// comes from the base implementation, which calls Read once per character. For example,
        /// with two queued characters and count 5, both are copied, 3 more are requested, and the
        /// result is 2 plus however many were read.
        /// </summary>
        public override int Read([In, Out] char[] buffer, int index, int count)
        {
            if (this.source == null)
                throw new ObjectDisposedException("AdvancedTextReader", "Cannot read from a closed stream.");
            if (buffer == null)
                throw new ArgumentNullException("buffer");
            if (index < 0)
                throw new ArgumentOutOfRangeException("index", "Is less than zero.");
            if (count < 0)
                throw new ArgumentOutOfRangeException("count", "Is less than zero.");
            // Written as a subtraction so that index + count cannot overflow.
            if (index > buffer.Length - count)
                throw new ArgumentException("index + count > buffer.Length");
            if (this.queue.Count == 0)
                return this.source.Read(buffer, index, count);
            int num = 0;
            for (; num < count; ++num)
            {
                if (this.queue.Count == 0)
                    break;
                buffer[num + index] = (char)this.queue.Dequeue();
            }
            if (count == num)
                return count;
            return num + base.Read(buffer, num + index, count - num);
        }

        /// <summary>
        /// Drains the queue the same way as Read(char[], int, int), but the rest comes from the
        /// base ReadBlock, which keeps reading until count characters have been read or the stream
        /// ends.
        /// </summary>
        public override int ReadBlock([In, Out] char[] buffer, int index, int count)
        {
            if (this.source == null)
                throw new ObjectDisposedException("AdvancedTextReader", "Cannot read from a closed stream.");
            if (buffer == null)
                throw new ArgumentNullException("buffer");
            if (index < 0)
                throw new ArgumentOutOfRangeException("index", "Is less than zero.");
            if (count < 0)
                throw new ArgumentOutOfRangeException("count", "Is less than zero.");
            if (index > buffer.Length - count)
                throw new ArgumentException("index + count > buffer.Length");
            if (this.queue.Count == 0)
                return base.ReadBlock(buffer, index, count);
            int num = 0;
            for (; num < count; ++num)
            {
                if (this.queue.Count == 0)
                    break;
                buffer[num + index] = (char)this.queue.Dequeue();
            }
            if (count == num)
                return count;
            return num + base.ReadBlock(buffer, num + index, count - num);
        }

        /// <summary>
        /// Returns true when ReadLine should drop the line: an empty line when IgnoreEmptyLines is
        /// set, a line starting with StartOfLineComment (optionally after leading whitespace), or a
        /// line that any filter matches. It runs after comment stripping, so a line holding only an
        /// end-of-line comment becomes empty and IgnoreEmptyLines drops it. The ref parameter is
        /// not changed.
        /// </summary>
        private bool FilterThisLine(ref string line)
        {
            if (Options == null)
                return false;
            if(Options.IgnoreEmptyLines && string.IsNullOrEmpty(line))
            {
                return true;
            }

            if (!string.IsNullOrEmpty(Options.StartOfLineComment))
            {
                if (Options.StartOfLineCommentCanStartWithSpaces)
                {
                    if (line.TrimStart().StartsWith(Options.StartOfLineComment, Options.StringComparisonType))
                        return true;
                }
                else if (line.StartsWith(Options.StartOfLineComment, Options.StringComparisonType))
                    return true;
            }

            if(Options.Filters!=null && Options.Filters.Count > 0)
            {
                foreach (var filterEntry in Options.Filters)
                {
                    if (filterEntry.IsMatch(line))
                        return true;
                }
            }
            return false;

        }

        /// <summary>
        /// Reads one raw line, applies the skip-first and ignore-last rules, and returns null at
        /// end of stream. Lines come from StreamReader.ReadLine when the separator is a standard
        /// one; otherwise they are built from Read using Options.LineSeparatorChars, so on that
        /// path character-level comments are already gone.
        /// </summary>
        private string ReadLineInternal()
        {
            while(true)
            {
                if (EndOfStream)
                    return null;
                string line = null;
                if (_useDefaultStreamReaderReadLine == true)
                {
                    // The base ReadLine reads through this class's Read and Peek, so characters
                    // waiting in the queue are included.
                    if(_peekUsed)
                        line = base.ReadLine();
                    else line = source.ReadLine();
                }
                else
                {
                    var sb = new System.Text.StringBuilder();
                    while (!EndOfStream)
                    {
                        var ci = Read();
                        if (ci == -1) break;
                        var cd = (char)ci;
                        // At a possible separator start, Peek(i) checks the remaining separator
                        // characters, which are then consumed without being added to the line. For
                        // example, separator ;; on input a;;b gives the line a and leaves b for
                        // the next line.
                        if (Options.LineSeparatorChars[0] == cd)
                        {
                            bool match = true;
                            for (int i = 1; i < Options.LineSeparatorChars.Length; i++)
                            {
                                var ch = Peek(i);
                                if (Options.LineSeparatorChars[i] != ch) { match = false; break; }                                
                            }
                            if (match)
                            {
                                for (int i = 1; i < Options.LineSeparatorChars.Length && !EndOfStream; i++)
                                {
                                    Read();
                                }
                                break;
                            }
                        }
                        sb.Append(cd);
                    }
                    line = sb.ToString();
                }
                // Counts every physical line, including lines that are later skipped, withheld or
                // swallowed by a multi-line comment.
                if (line != null)
                    CurrentLineNumber += 1;

                // Skipped lines are counted but never returned.
                if (_ReminingLinesToSkip > 0)
                {
                    _ReminingLinesToSkip -= 1;
                    continue;
                }

                // Delays each line by IgnoreLastLines lines. With 2, lines A, B, C, D return A and
                // B, while C and D are still buffered when the stream ends. With IgnoreLastLines
                // 0, each line passes straight through.
                if (_LinesBufferToIgnore != null)
                {
                    _LinesBufferToIgnore.Enqueue(line);
                    if (_LinesBufferToIgnore.Count <= Options.IgnoreLastLines)
                    {
                        continue;
                    }
                    else
                    {
                        line = _LinesBufferToIgnore.Dequeue();
                    }
                }
                return line;
            }
        }

        /// <summary>Reads a line.  A line is defined as a sequence of characters followed by
        ///   a line feed ("\n"), a carriage return ("\r"), or a carriage return immediately
        ///   followed by a line feed ("\r\n").</summary>
        /// <returns>A string containing the next line from the reader, or null
        ///   if all the characters have been read.</returns>
        /// <exception cref="T:System.ObjectDisposedException">StringReader is closed.</exception>
        public override string ReadLine()
        {
            // Returns the next line after skipping, comment removal and filtering, or null at end
            // of stream. On the first call it loads the skip count, creates the trailing-line
            // buffer when needed, and decides whether StreamReader.ReadLine can split the lines.
            if (this.source == null)
                throw new ObjectDisposedException("AdvancedTextReader", "Cannot read from a closed stream.");

            // The -1 sentinel means this loads only once for each Options value.
            if(_ReminingLinesToSkip<0 && Options!=null)
                _ReminingLinesToSkip = (int)Options.SkipFirstLines;

            if(_LinesBufferToIgnore == null && Options!= null)
            {
                // The buffer is also created when a block comment end is set; if IgnoreLastLines
                // is 0, it then passes lines straight through.
                if (Options.IgnoreLastLines > 0 || !string.IsNullOrWhiteSpace(Options.MultilineCommentEnd))
                    _LinesBufferToIgnore = new Queue<string>();
            }

            if (!_useDefaultStreamReaderReadLine.HasValue)
                _useDefaultStreamReaderReadLine = 
                    Options == null || 
                    Options.LineSeparatorChars == null || 
                    Options.LineSeparatorChars.Length == 0 || 
                    (
                        (Options.LineSeparatorChars.Length == 1 && (Options.LineSeparatorChars[0] == '\r' || Options.LineSeparatorChars[0] == '\n')) ||
                        (Options.LineSeparatorChars.Length == 2 && Options.LineSeparatorChars[0] == '\r' && Options.LineSeparatorChars[1] == '\n')
                    );

            string lineStr=null;
            do
            {
                lineStr = ReadLineInternal();
                if (lineStr == null) return null;

                if (Options != null)
                {
                    if (!string.IsNullOrWhiteSpace(Options.EndOfLineComment))
                    {
                        // Everything from the first end-of-line marker to the end of the line is
                        // removed, using Options.StringComparisonType.
                        var indexOf = lineStr.IndexOf(Options.EndOfLineComment, Options.StringComparisonType);
                        if (indexOf >= 0)
                            lineStr = lineStr.Remove(indexOf);
                    }

                    if (!string.IsNullOrWhiteSpace(Options.MultilineCommentStart))
                    {
                        var start = Options?.MultilineCommentStart;
                        // Without an explicit end marker, the comment ends at LineSeparator, or
                        // else at Environment.NewLine.
                        var end = !string.IsNullOrWhiteSpace(Options?.MultilineCommentEnd) ? Options?.MultilineCommentEnd 
                                    : (!string.IsNullOrWhiteSpace(Options?.LineSeparator) ? Options?.LineSeparator 
                                    : Environment.NewLine);
                        bool findMore = true;
                        while (findMore)
                        {
                            findMore = false;
                            lineStr = BlockCommentStrip(start, end, lineStr);
                            if (lineStr.IndexOf(start, Options.StringComparisonType) >= 0)
                            {
                                lineStr = ConsumeMultulineComment(start, end, lineStr);
                                findMore = true;
                            }
                        }
                    }
                }
            } while (FilterThisLine(ref lineStr));

            return lineStr;
        }

        /// <summary>
        /// Removes each start-to-end pair found within the line, searching for the end from the
        /// start position. It stops at the first start that has no end after it, leaving that one
        /// for ConsumeMultulineComment.
        /// </summary>
        private string BlockCommentStrip(string commentStart, string commentEnd, string lineStr)
        {
            int startIndex;
            while ((startIndex = lineStr.IndexOf(commentStart, Options.StringComparisonType)) > -1)
            {
                var endIndex = lineStr.IndexOf(commentEnd, startIndex, Options.StringComparisonType);
                if (endIndex < 0)
                    break;
                lineStr = lineStr.Remove(startIndex, endIndex - startIndex + commentEnd.Length);
            }
            return lineStr;
        }

        /// <summary>
        /// Cuts the line at the first opening marker, then reads raw lines through ReadLineInternal
        /// until one contains the end marker, and appends whatever follows that marker. The lines
        /// in between are dropped, though they still pass through the line counter and the
        /// trailing-line buffer. If no end is found before end of stream, only the cut text is
        /// returned.
        /// </summary>
        private string ConsumeMultulineComment(string commentStart, string commentEnd, string lineStr)
        {
            var startIndex = lineStr.IndexOf(commentStart, Options.StringComparisonType);

            if (startIndex < 0)
                return lineStr;

            lineStr = lineStr.Remove(startIndex);
            string nextLine = null;
            while ((nextLine = this.ReadLineInternal()) != null)
            {
                var endIndex = nextLine.IndexOf(commentEnd, Options.StringComparisonType);
                if (endIndex >= 0)
                {
                    nextLine = nextLine.Remove(0, endIndex + commentEnd.Length);
                    lineStr += nextLine;
                    break;
                }
            }
            return lineStr;
        }

        /// <summary>Reads all characters from the current position to the end of the TextReader.</summary>
        /// <returns>A string containing all characters from the current position to the end of
        ///   the TextReader.</returns>
        /// <exception cref="T:System.ObjectDisposedException">StringReader is closed.</exception>
        public override string ReadToEnd()
        {
            // With options, rebuilds the text line by line through ReadLine so that every filter
            // and comment rule applies. After each line, including the last, it appends
            // LineSeparatorChars, or Environment.NewLine through AppendLine. Without options, the
            // base TextReader implementation is used.
            if (this.queue == null)
                throw new ObjectDisposedException("AdvancedTextReader", "Cannot read from a closed stream.");
            if (Options != null)
            {
                var str = new System.Text.StringBuilder();
                while (!EndOfStream)
                {
                    var line = ReadLine();
                    if (line != null) str.Append(line);
                    if (Options.LineSeparatorChars != null)
                        str.Append(Options.LineSeparatorChars);
                    else str.AppendLine();
                }
                return str.ToString();
            }
            return base.ReadToEnd();
        }

        /// <summary>
        /// <para>Reads a character asynchronously. If no character is available, the returned task result is -1.</para>
        /// </summary>
        /// <returns>A Task representing a Read operation.</returns>
        /// <exception cref="ObjectDisposedException">StringReader is closed.</exception>
        public Task<int> ReadAsync()
        {
            // Runs Read on a thread-pool task. The lock on the queue is held only while the task
            // is started, not while it reads. The lock throws on a disposed reader, because the
            // queue is then null.
            lock (this.queue)
            {
                return Task.Run(() => {
                        return Read();
                    }
                    );
            }
        }

        /// <summary>
        /// <para>Reads a maximum of count characters asynchronously, starting at the index index.</para>
        /// </summary>
        /// <returns>A Task representing a Read operation.</returns>
        [ComVisible(false)]
        public override Task<int> ReadAsync([In, Out]char[] buffer, int index, int count)
        {
            // Same pattern as ReadAsync(): the lock covers only starting the task that calls
            // Read(buffer, index, count).
            lock (this.queue)
            {
                return Task.Run(() =>
                {
                    return Read(buffer, index, count);
                }
                    );
            }
        }


        /// <summary>
        /// <para>Reads a line.</para>
        /// </summary>
        /// <returns>A Task representing a Read operation.</returns>
        [ComVisible(false)]
        public override Task<string> ReadLineAsync()
        {
            // Same pattern: the task runs ReadLine outside the lock.
            lock (this.queue)
            {
                return Task.Run(() =>
                {
                    return ReadLine();
                }
                    );
            }
        }

        /// <summary>
        /// <para>Reads a maximum of count characters from the current stream asynchronously and writes the data to buffer, beginning at index position.</para>
        /// </summary>
        /// <returns>A Task representing a Read operation.</returns>
        [ComVisible(false)]
        public override Task<int> ReadBlockAsync([In, Out]char[] buffer, int index, int count)
        {
            // Same pattern: the task runs ReadBlock outside the lock.
            lock (this.queue)
            {
                return Task.Run(() =>
                {
                    return ReadBlock(buffer, index, count);
                }
                    );
            }
        }

        /// <summary>
        /// <para>Reads all characters from the current position to the end of the stream asynchronously.</para>
        /// </summary>
        /// <returns>A Task representing a Read operation.</returns>
        [ComVisible(false)]
        public override Task<string> ReadToEndAsync()
        {
            // Same pattern: the task runs ReadToEnd outside the lock.
            lock (this.queue)
            {
                return Task.Run(() =>
                {
                    return ReadToEnd();
                }
                    );
            }
        }

        /// <summary>
        /// Lookahead buffer of peeked characters stored as ints; it is null once the reader is
        /// disposed, and the methods treat that as the closed state.
        /// </summary>
        private Queue<int> queue = new Queue<int>();

        /// <summary>
        /// Nulling the queue marks the reader closed for the checks in Peek, Match, Read and
        /// ReadToEnd. The StreamReader is then disposed and cleared, whether or not this class
        /// created it. Exceptions are swallowed.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            try
            {
                base.Dispose(disposing);
                this.queue = null;
                if (this.source == null)
                    return;
                this.source.Dispose();
                this.source = null;
            }
            catch (Exception)
            {
            	
            }    
        }
    }
}
