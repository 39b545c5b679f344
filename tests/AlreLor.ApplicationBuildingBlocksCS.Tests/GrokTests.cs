/*
 * Checks that grok aliases load from a patterns folder and expand into regexes, both through
 * GrokRegExConfiguration.MakeRegex and through RegExValueExtractor, and that plain regexes still
 * work when the folder is missing. Each test points
 * GrokAliasesCollection.DefaultGrokPatternsDirectory at a folder and calls Reset before using
 * Current. In finally, each test puts back null and resets again, so later tests see the default
 * aliases.
 */
using System.IO;
using AlreLor.InputOutput.ValueExtractors;
using AlreLor.TextUtils;
using Xunit;

namespace AlreLor.ApplicationBuildingBlocksCS.Tests
{
    /// <summary>GrokAliasesCollection.Current is shared state, so these tests stay in one class (run in turn).</summary>
    public class GrokTests
    {
        [Fact]
        public void GrokAliases_ExpandFromPatternsFolder()
        {
            using (var tmp = new TempFolder())
            {
                // PAIRX nests the other two aliases under the capture names key and value, so
                // expanding %{PAIRX} needs aliases resolved inside aliases, and the # line must be
                // skipped.
                tmp.File("test.grokpatterns", "# comment\nNUMX \\d+\nWORDX \\w+\nPAIRX %{WORDX:key}=%{NUMX:value}\n");
                tmp.File("plain.regexpatterns", "ONLYREGEX \\d\n");
                GrokAliasesCollection.DefaultGrokPatternsDirectory = tmp.Path;
                GrokAliasesCollection.Reset();
                try
                {
                    Assert.Equal(2, GrokAliasesCollection.Current.Categories.Count);
                    var cfg = new GrokRegExConfiguration { RegExPattern = "^%{PAIRX}$" };
                    var m = cfg.MakeRegex().Match("abc=12");
                    Assert.True(m.Success);
                    Assert.Equal("abc", m.Groups["key"].Value);
                    Assert.Equal("12", m.Groups["value"].Value);
                    // The resolver is expected to leave %{ONLYREGEX} unchanged, so a name defined
                    // only in the .regexpatterns file is not a grok alias.
                    Assert.Equal("%{ONLYREGEX}", GrokAliasesCollection.Current.Resolver.ResolveToRegex("%{ONLYREGEX}"));

                    // The __INTEGER suffix on the capture name is expected to make GetValue(1)
                    // return the long 3 rather than the text "3".
                    var ve = new RegExValueExtractor(new GrokRegExConfiguration { RegExPattern = @"%{WORDX:name}\s%{NUMX:count__INTEGER}" }, "en-US");
                    ve.Init();
                    ve.SetObject("apples 3");
                    Assert.Equal("apples", ve.GetValue(0));
                    Assert.Equal(3L, ve.GetValue(1));
                }
                finally
                {
                    GrokAliasesCollection.DefaultGrokPatternsDirectory = null;
                    GrokAliasesCollection.Reset();
                }
            }
        }

        [Fact]
        public void MakeRegex_WorksWhenThePatternsFolderIsMissing()
        {
            GrokAliasesCollection.DefaultGrokPatternsDirectory = Path.Combine(Path.GetTempPath(), "no-such-grok-folder");
            GrokAliasesCollection.Reset();
            try
            {
                var m = new GrokRegExConfiguration { RegExPattern = @"(?<n>\d+)" }.MakeRegex().Match("a 42");
                Assert.Equal("42", m.Groups["n"].Value);
            }
            finally
            {
                GrokAliasesCollection.DefaultGrokPatternsDirectory = null;
                GrokAliasesCollection.Reset();
            }
        }
    }
}
