/*
 * Expands grok placeholders of the form %{NAME} or %{NAME:column} into plain regex text, using a
 * case-insensitive table of aliases. Replacement passes repeat so that aliases defined in terms of
 * other aliases are fully expanded.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace AlreLor.TextUtils
{
	public class GrokAliasResolver
	{
		private readonly Dictionary<string, string> _aliases;
		/// <summary>
		/// With ExplicitCapture, fieldname and column_name are still numbered 1 and 2, and the
		/// replacement code reads them by those numbers.
		/// </summary>
		private readonly Regex _regGrokAliasPatternEx = new Regex(@"%{(?<fieldname>\w+)(?::(?<column_name>\w+)){0,1}}",
			RegexOptions.IgnoreCase | RegexOptions.ExplicitCapture | RegexOptions.Compiled);

		public GrokAliasResolver(IEnumerable<GrokAlias> regexAliases)
		{
			_aliases = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
			// Only aliases flagged IsGrokAlias are kept. When a name appears twice, the later
			// pattern wins.
			foreach (var alias in regexAliases)
				if (alias.IsGrokAlias)
					_aliases[alias.Name] = alias.RegexPattern;
		}

		public string ResolveToRegex(string aliasedPattern, bool bNameUnnamedGroups = false)
		{
			// For example, %{IPORHOST} becomes %{IPORHOST:IPORHOST}, so every alias later turns
			// into a named group.
			if (bNameUnnamedGroups)  // replace patterns similar to this: (%{IPORHOST}:%{POSINT})
				aliasedPattern = Regex.Replace(aliasedPattern, @"%{(?<fieldname>\w+)(?::(?<column_name>\w+)){0,1}}",
						m => "%{" + m.Groups[1].Value + ":" + (string.IsNullOrEmpty(m.Groups[2].Value) ? m.Groups[1].Value : m.Groups[2].Value) + "}",
						RegexOptions.IgnoreCase | RegexOptions.ExplicitCapture);

			bool foundMatch = false;

			int loopDetection = 0;
			do
			{
				foundMatch = false;
				// For example, %{NUM:n} with NUM defined as \d+ becomes (?<n>\d+). Placeholders
				// inside the inserted text are handled on the next pass.
				aliasedPattern = _regGrokAliasPatternEx.Replace(aliasedPattern, match =>
				{
					string result;
					if (_aliases.TryGetValue(match.Groups[1].Value, out result))
					{
						foundMatch = true;
						if (String.IsNullOrEmpty(match.Groups[2].Value))
							return result;
						else
							return "(?<" + match.Groups[2].Value + ">" + result + ")";
					}

					return match.Value;
				});
				var remainingMatch = _regGrokAliasPatternEx.Match(aliasedPattern);
				// Looping stops once a pass replaces nothing or no placeholder is left. Unknown
				// names stay in the text unchanged, and they end the loop once nothing else gets
				// replaced.
				foundMatch = remainingMatch.Success && foundMatch;

				loopDetection++;
				// After 101 passes, the text of the placeholder still left is reported.
				if (loopDetection > 100)
					throw new Exception("Probably circular dependency detected while replacing string placeholder (alias): " + remainingMatch.Value);
			} while (foundMatch);

			return aliasedPattern;
		}
	}
}
