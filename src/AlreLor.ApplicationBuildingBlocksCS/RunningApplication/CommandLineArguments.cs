/*
 * Named arguments of a command line or of an LPL properties string, as written by
 * SerializationHelpers.GetCommandLineParametersFromObject: -Name:value, -Obj.Prop:"a b" (a doubled
 * quote inside stands for one quote), ON/OFF for booleans. Values are returned as written (still
 * C#-escaped); a name without ':' is a switch with the value "true"; a word without '-' is kept
 * under its own text with an empty value. Names ignore case; a later name wins.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace AlreLor.RunningApplication
{
    public class CommandLineArguments
    {
        public Dictionary<string, string> Arguments { get; } = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        /// <summary>Parses a whole command line (several lines are allowed).</summary>
        public CommandLineArguments(string commandLine)
        {
            foreach (var token in Tokenize(commandLine ?? ""))
                AddToken(token);
        }

        /// <summary>Each element is one argument, already split by the shell.</summary>
        public CommandLineArguments(string[] args)
        {
            if (args == null) return;
            foreach (var arg in args)
            {
                var a = arg?.Trim();
                if (string.IsNullOrEmpty(a)) continue;
                var colon = a.IndexOf(':');
                if (a.StartsWith("-") && colon > 0)
                {
                    var value = a.Substring(colon + 1);
                    if (value.Length >= 2 && value.StartsWith("\"") && value.EndsWith("\""))
                        value = value.Substring(1, value.Length - 2).Replace("\"\"", "\"");
                    Add(a.Substring(0, colon), value);
                }
                else
                    AddToken(a);
            }
        }

        /// <summary>The value of the named argument, or null when it is absent.</summary>
        public string this[string name]
        {
            get
            {
                string value;
                if (name != null && Arguments.TryGetValue(name, out value))
                    return value;
                return null;
            }
        }

        private void AddToken(string token)
        {
            if (token.StartsWith("-") && token.Length > 1)
            {
                var colon = token.IndexOf(':');
                if (colon > 0)
                    Add(token.Substring(0, colon), token.Substring(colon + 1));
                else
                    Add(token, "true");
            }
            else
                Arguments[token] = "";
        }

        private void Add(string name, string value)
        {
            name = name.TrimStart('-');
            if (name.Length > 0)
                Arguments[name] = value;
        }

        /// <summary>
        /// Splits at white space outside quotes. Quotes are dropped, and a doubled quote stands for
        /// one quote character (inside or outside a quoted part), so -a:"x ""y""" gives -a:x "y".
        /// </summary>
        private static IEnumerable<string> Tokenize(string s)
        {
            var sb = new StringBuilder();
            var inQuotes = false;
            var hasToken = false;
            for (var i = 0; i < s.Length; i++)
            {
                var c = s[i];
                if (c == '"')
                {
                    hasToken = true;
                    if (i + 1 < s.Length && s[i + 1] == '"')
                    {
                        sb.Append('"');
                        i++;
                    }
                    else
                        inQuotes = !inQuotes;
                }
                else if (char.IsWhiteSpace(c) && !inQuotes)
                {
                    if (hasToken) yield return sb.ToString();
                    sb.Clear();
                    hasToken = false;
                }
                else
                {
                    sb.Append(c);
                    hasToken = true;
                }
            }
            if (hasToken) yield return sb.ToString();
        }
    }
}
