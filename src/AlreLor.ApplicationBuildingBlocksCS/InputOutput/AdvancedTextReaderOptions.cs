/*
 * Holds the settings that MultiFileTextReader hands to each AdvancedTextReader it opens: line
 * separators, lines to skip at the start and end, end-of-line, start-of-line and multi-line
 * comment markers, the code page and extra line filters. The separator and comment-marker
 * properties keep two forms of one value. The setter stores the text as typed and also converts it
 * through StringFromCSharpLiteral into a char array. Internal read-only accessors expose that
 * array. The array is rebuilt only inside the setter, so the text and the array always change
 * together. The DefaultValue and Description attributes are metadata for designers and property
 * grids.
 */
#region Using Directives

using AlreLor.Utilities;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Drawing.Design;
using System.Text;

#endregion

namespace AlreLor.InputOutput
{
    /// <summary>
    /// The converter is named by a string, so it is resolved by name at run time and this assembly
    /// needs no compile-time reference to the WinForms assembly.
    /// </summary>
    [TypeConverter("AlreLor.WinForms.PropertyGrid.PropertyHelper_CommandLineParamsTypeExpander, AlreLor.WinForms")]
    public class AdvancedTextReaderOptions
    {
        #region OData
        /// <summary>
        /// Holds the text exactly as assigned. Its char-array twin below is derived from it only in
        /// the LineSeparator setter.
        /// </summary>
        private string _LineSeparator;
        private char[] _LineSeparatorChars;
        [DefaultValue("")]
        [Description("By default s line is defined as a sequence of characters followed by a carriage return ('\\r'), a line feed ('\\n'), or a carriage return immediately followed by a line feed. The resulting string does not contain the terminating carriage return and/or line feed.")]
        public string LineSeparator
        {
            get { return _LineSeparator; }
            set
            {
                _LineSeparator = value;
                // Three cases leave the char array null: null, empty, or the literal
                // four-character text backslash-r-backslash-n. That text is compared before any
                // conversion, so typing the escaped form of CR LF counts the same as leaving the
                // separator unset.
                if (string.IsNullOrEmpty(_LineSeparator) || _LineSeparator == "\\r\\n")
                {
                    _LineSeparatorChars = null;
                }
                else
                {
                    // The conversion happens once per assignment, so readers get a ready array
                    // from LineSeparatorChars and do not need to convert the text again.
                    _LineSeparatorChars = _LineSeparator.StringFromCSharpLiteral().ToCharArray();
                }
            }
        }

        /// <summary>
        /// Returns the stored array itself rather than a copy, so a caller that changes its
        /// elements changes the setting. The value is null when no custom separator is set.
        /// </summary>
        internal char[] LineSeparatorChars => _LineSeparatorChars;

        [Description("Empty lines will be  ignored when reading the text stream line by line.")]
        [DefaultValue(false)]
        public bool IgnoreEmptyLines { get; set; } = false;


        [Description("Skip first N lines of each file when reading text stream.")]
        [DefaultValue(0L)]
        public uint SkipFirstLines { get; set; } = 0;


        [Description("Ignore last N lines of each file when reading text stream.")]
        [DefaultValue(0L)]
        public uint IgnoreLastLines { get; set; } = 0;


        /// <summary>
        /// The backing field starts as null, so EndOfLineComment reads as null until it is
        /// assigned, even though DefaultValue says empty.
        /// </summary>
        private string _EndOfLineComment;
        private char[] _EndOfLineCommentChars;
        [Description("Ignore text after this string till the end of line (like // in C++ or -- in SQL)")]
        [DefaultValue("")]
        public string EndOfLineComment
        {
            get { return _EndOfLineComment; }
            set
            {
                _EndOfLineComment = value;
                // The same rule as LineSeparator, except there is no CR LF special case here: any
                // non-empty text is converted and cached.
                if (string.IsNullOrEmpty(_EndOfLineComment))
                {
                    _EndOfLineCommentChars = null;
                }
                else
                {
                    _EndOfLineCommentChars = _EndOfLineComment.StringFromCSharpLiteral().ToCharArray();
                }
            }
        }


        internal char[] EndOfLineCommentChars => _EndOfLineCommentChars;


        [Description("How to compare strings for comment settings (ex. case sensitive or not)")]
        [DefaultValue(StringComparison.OrdinalIgnoreCase)]
        public StringComparison StringComparisonType { get; set; } = StringComparison.OrdinalIgnoreCase;

        [Description("Ignore each line that starts with this string (ex. REM in Basic or # in W3C logs)")]
        [DefaultValue("")]
        public string StartOfLineComment { get; set; } = "";

        [Description("Should the reader ignore spaces at the beginning of line when looking for a start of line comment.")]
        [DefaultValue(true)]
        public bool StartOfLineCommentCanStartWithSpaces { get; set; } = true;

        private string _MultilineCommentStart;
        private char[] _MultilineCommentStartChars;
        [Description("Ignore all text (including new lines) between MultilineCommentStart and MultilineCommentEnd (like /* ... */ in C++)")]
        [DefaultValue("")]
        public string MultilineCommentStart
        {
            get { return _MultilineCommentStart; }
            set
            {
                _MultilineCommentStart = value;
                // Null or empty clears the cached array. MultilineCommentStart and
                // MultilineCommentEnd are cached independently, so either one can be set without
                // the other.
                if (string.IsNullOrEmpty(_MultilineCommentStart))
                {
                    _MultilineCommentStartChars = null;
                }
                else
                {
                    _MultilineCommentStartChars = _MultilineCommentStart.StringFromCSharpLiteral().ToCharArray();
                }
            }
        }


        internal char[] MultilineCommentStartChars => _MultilineCommentStartChars;

        private string _MultilineCommentEnd;
        private char[] _MultilineCommentEndChars;
        [Description("Ignore all text (including new lines) between MultilineCommentStart and MultilineCommentEnd (like /* ... */ in C++)")]
        [DefaultValue("")]
        public string MultilineCommentEnd
        {
            get { return _MultilineCommentEnd; }
            set
            {
                _MultilineCommentEnd = value;
                // Converted the same way as MultilineCommentStart. No check here ties the two
                // markers together.
                if (string.IsNullOrEmpty(_MultilineCommentEnd))
                {
                    _MultilineCommentEndChars = null;
                }
                else
                {
                    _MultilineCommentEndChars = _MultilineCommentEnd.StringFromCSharpLiteral().ToCharArray();
                }
            }
        }


        internal char[] MultilineCommentEndChars => _MultilineCommentEndChars;


        /// <summary>
        /// Stays null until Filters is first read.
        /// </summary>
        private List<StringMatchingConfiguration> _LineFilters;

        [Description("Code page of the log files. Default is UTF-8 (65001).")]
        [DefaultValue(65001)]
        public int CodePage { get; set; } = Encoding.UTF8.CodePage;

        [Description("Advanced line filters (in case you need additional filters to ignore text lines). Most users won't need this.")]
        [TypeConverter(typeof(CollectionConverter))]
        public List<StringMatchingConfiguration> Filters
        {
            get
            {
                // Lazy creation means the getter never returns null. Assigning null just makes the
                // next read create a fresh empty list, so any earlier entries are lost.
                if (_LineFilters == null)
                {
                    _LineFilters = new List<StringMatchingConfiguration>();
                }
                return _LineFilters;
            }
            set { _LineFilters = value; }
        }


        #endregion

        #region Overrides

        /// <summary>
        /// Returns a fixed label whatever the settings are.
        /// </summary>
        public override string ToString()
        {
            return "Advanced Text Reader Configuration";
        }

        #endregion
    }
}
