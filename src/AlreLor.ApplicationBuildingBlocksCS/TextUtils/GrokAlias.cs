/*
 * One named pattern read from a *.grokpatterns or *.regexpatterns file; only grok aliases are
 * expanded by GrokAliasResolver.
 */
namespace AlreLor.TextUtils
{
    public class GrokAlias
    {
        public string Name { get; set; }
        public string RegexPattern { get; set; }
        public bool IsGrokAlias { get; set; }

        public override string ToString()
        {
            return Name + " " + RegexPattern;
        }
    }
}
