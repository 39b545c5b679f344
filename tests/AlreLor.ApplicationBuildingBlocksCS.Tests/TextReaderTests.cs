/*
 * Tests the line filtering of AdvancedTextReader: skipped header and trailer lines, start-of-line,
 * end-of-line and block comments, empty lines and custom separators. It also tests character-level
 * Peek, Read and Match, RecordTextReader grouping lines into records by a header rule and filters,
 * and each StringMatchingConfiguration condition. Readers are built over UTF-8 bytes in a
 * MemoryStream, and Lines drains any TextReader until ReadLine gives null.
 */
using System.IO;
using System.Text;
using AlreLor.InputOutput;
using Xunit;

namespace AlreLor.ApplicationBuildingBlocksCS.Tests
{
    public class TextReaderTests
    {
        private static AdvancedTextReader Reader(string text, AdvancedTextReaderOptions options = null)
        {
            return new AdvancedTextReader(new MemoryStream(Encoding.UTF8.GetBytes(text)), options);
        }

        private static string[] Lines(TextReader r)
        {
            var list = new System.Collections.Generic.List<string>();
            string line;
            while ((line = r.ReadLine()) != null) list.Add(line);
            return list.ToArray();
        }

        [Fact]
        public void ReadLine_SkipsHeaderTrailerCommentsAndEmptyLines()
        {
            var options = new AdvancedTextReaderOptions
            {
                SkipFirstLines = 1,
                IgnoreLastLines = 1,
                StartOfLineComment = "#",
                IgnoreEmptyLines = true,
                EndOfLineComment = "//",
            };
            // Traced: "header" falls to SkipFirstLines and "one // note" becomes "one " with its
            // space kept. The indented # line counts as a comment and the empty line is dropped.
            // The block comment spans the line break and leaves "two  three" with two spaces, and
            // "trailer" falls to IgnoreLastLines.
            var text = "header\none // note\n  # comment\n\ntwo /* block\nstill */ three\ntrailer\n";
            options.MultilineCommentStart = "/*";
            options.MultilineCommentEnd = "*/";
            Assert.Equal(new[] { "one ", "two  three" }, Lines(Reader(text, options)));
        }

        [Fact]
        public void ReadLine_CustomTwoCharSeparatorWithEndOfLineComment()
        {
            var options = new AdvancedTextReaderOptions { LineSeparator = "|;", EndOfLineComment = "#" };
            // The # comment runs only up to the separator, so a2 and a3 still come through after
            // "a1#note".
            Assert.Equal(new[] { "a1", "a2", "a3" }, Lines(Reader("a1#note|;a2|;a3", options)));
        }

        [Fact]
        public void ReadLine_CustomSeparatorKeepsTheLastLineWhole()
        {
            var options = new AdvancedTextReaderOptions { LineSeparator = "|;", EndOfLineComment = "#" };
            // The last line has no separator after it, yet its comment is still cut off, giving
            // a2.
            Assert.Equal(new[] { "a1", "a2" }, Lines(Reader("a1|;a2#note", options)));
            // a partial three-character separator at the end stays part of the last line
            Assert.Equal(new[] { "a", "b<|x" }, Lines(Reader("a<|>b<|x", new AdvancedTextReaderOptions { LineSeparator = "<|>" })));
        }

        [Fact]
        public void Peek_DoesNotLoseCharacters()
        {
            var r = Reader("abc\ndef");
            Assert.Equal('a', r.Peek());
            Assert.Equal('a', r.Read());
            // Match is expected not to consume anything, since ReadLine afterwards still returns
            // "bc".
            Assert.True(r.Match("bc"));
            Assert.Equal("bc", r.ReadLine());
            Assert.Equal("def", r.ReadLine());
            Assert.Null(r.ReadLine());

            // Read by character skips a block comment whole.
            r = Reader("a/*x*/b/**/c", new AdvancedTextReaderOptions { MultilineCommentStart = "/*", MultilineCommentEnd = "*/" });
            var read = new StringBuilder();
            for (int c = r.Read(); c >= 0; c = r.Read()) read.Append((char)c);
            Assert.Equal("abc", read.ToString());
        }

        [Fact]
        public void RecordTextReader_JoinsLinesUntilTheNextHeader()
        {
            // LineSeparator holds the two characters backslash and n, yet records come back joined
            // by a real newline, so the separator is expected to be read as an escaped literal.
            var options = new RecordTextReaderOptions { RecordType = RecordTextReaderOptions.RecordTextReaderTypeEnum.MultiLineRecord, LineSeparator = "\\n" };
            options.RecordHeader.MatchingType = StringMatchingConfiguration.MatchingCondition.MatchIfBeginsWith;
            options.RecordHeader.MatchingString = "2024";
            options.Filters.Add(new StringMatchingConfiguration { MatchingType = StringMatchingConfiguration.MatchingCondition.MatchIfContains, MatchingString = "DEBUG" });
            // Three headers start records: the indented line joins the first record, and the
            // filter drops the DEBUG record. CurrentRecordNumber is then expected to be 2, the
            // number of records returned rather than the three in the text.
            var text = "2024 one\n  more\n2024 DEBUG two\n2024 three\n";
            using (var r = new RecordTextReader(Reader(text), options))
            {
                Assert.Equal(new[] { "2024 one\n  more", "2024 three" }, Lines(r));
                Assert.Equal(2, r.CurrentRecordNumber);
            }
        }

        [Fact]
        public void RecordTextReader_EntireFileIsOneRecord()
        {
            var options = new RecordTextReaderOptions { RecordType = RecordTextReaderOptions.RecordTextReaderTypeEnum.EntireFileIsOneRecord };
            // A plain StringReader serves as the source, so RecordTextReader takes any TextReader.
            using (var r = new RecordTextReader(new StringReader("a\nb"), options))
            {
                Assert.Equal("a\nb", r.ReadLine());
                Assert.Null(r.ReadLine());
            }
        }

        /// <summary>
        /// MatchIfContains finds "err" in "ERROR", so that check ignores case;
        /// MatchIfNotEnclosedWith holds when the closing # is missing; None gives false even for
        /// equal text.
        /// </summary>
        [Theory]
        [InlineData(StringMatchingConfiguration.MatchingCondition.MatchIfContains, "err", "an ERROR here", true)]
        [InlineData(StringMatchingConfiguration.MatchingCondition.MatchIfBeginsWith, "an", "an ERROR here", true)]
        [InlineData(StringMatchingConfiguration.MatchingCondition.MatchIfDoesNotBeginsWith, "an", "an ERROR here", false)]
        [InlineData(StringMatchingConfiguration.MatchingCondition.MatchIfEndsWith, "here", "an ERROR here", true)]
        [InlineData(StringMatchingConfiguration.MatchingCondition.MatchIfEnclosed, "#", "# x #", true)]
        [InlineData(StringMatchingConfiguration.MatchingCondition.MatchIfNotEnclosedWith, "#", "# x", true)]
        [InlineData(StringMatchingConfiguration.MatchingCondition.MatchRegularExpression, @"^\d+\s\w+$", "12 ab", true)]
        [InlineData(StringMatchingConfiguration.MatchingCondition.DoesNotMatchRegex, @"^\d+$", "12", false)]
        [InlineData(StringMatchingConfiguration.MatchingCondition.None, "x", "x", false)]
        public void StringMatching_Conditions(StringMatchingConfiguration.MatchingCondition condition, string selector, string line, bool expected)
        {
            var cfg = new StringMatchingConfiguration { MatchingType = condition, MatchingString = selector };
            Assert.Equal(expected, cfg.IsMatch(line));
        }
    }
}
