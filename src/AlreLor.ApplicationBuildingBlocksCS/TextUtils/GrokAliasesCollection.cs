/*
 * Holds all loaded aliases, the same aliases grouped by source file, and a resolver built from
 * them. A shared instance is loaded lazily from DefaultGrokPatternsDirectory, and Reset forces the
 * next read of Current to load again.
 */
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace AlreLor.TextUtils
{
	public class GrokAliasesCollection
	{
		private static GrokAliasesCollection m_Current;
		public List<GrokAlias> GrokAliases { get; set; } = new List<GrokAlias>();

		public GrokAliasResolver Resolver { get; set; }
		/// <summary>
		/// Resolver is only assigned by the Current accessors, so an instance built any other way
		/// needs Resolver set before GetRegex is called.
		/// </summary>
		public Regex GetRegex(string pattern)
		{
			return new Regex(Resolver.ResolveToRegex(pattern));
		}

		public Regex GetRegex(string pattern, RegexOptions options)
		{
			return new Regex(Resolver.ResolveToRegex(pattern), options);
		}

		public Dictionary<string, List<GrokAlias>> Categories { get; set; } = new Dictionary<string, List<GrokAlias>>();

		public static string DefaultGrokPatternsDirectory { get; set; }

		public static void Reset()
		{
			m_Current = null;
		}

		public static GrokAliasesCollection Current
		{
			get
			{
				if (m_Current == null)
				{
					m_Current = GrokConfigReader.ReadPatternsFromDirectory(DefaultGrokPatternsDirectory);
					if (m_Current == null)
						m_Current = new GrokAliasesCollection();

					m_Current.Resolver = new GrokAliasResolver(m_Current.GrokAliases);

				}
				return m_Current;
			}

			set
			{
				m_Current = value;
				// The resolver copies the aliases into its own dictionary now, so later changes to
				// GrokAliases are not seen until Current is assigned again or reloaded.
				m_Current.Resolver = new GrokAliasResolver(m_Current.GrokAliases);
			}
		}
	}
}
