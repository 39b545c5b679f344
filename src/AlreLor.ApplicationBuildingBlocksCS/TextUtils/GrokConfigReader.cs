/*
 * Loads alias definitions from pattern files in a folder into a GrokAliasesCollection. It reads
 * every *.regexpatterns file and then every *.grokpatterns file, and the two kinds differ only in
 * the IsGrokAlias flag they set. Every alias goes into one flat list and also into a category
 * named after its file.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace AlreLor.TextUtils
{
	public static class GrokConfigReader
	{
		public static GrokAliasesCollection ReadPatternsFromDirectory(string dirPath)
		{
			try
			{
				if (string.IsNullOrEmpty(dirPath))
				{
					// An empty path means the application base directory.
					dirPath = AppDomain.CurrentDomain.BaseDirectory;
				}

				GrokAliasesCollection Collection = new GrokAliasesCollection();
				List<GrokAlias> LMyAliases = new List<GrokAlias>();
				string[] files = Directory.GetFiles(dirPath, "*.regexpatterns");
				foreach (string file in files)
				{
					try
					{
						using (FileStream stream = File.OpenRead(file))
						{
							List<GrokAlias> LMyAliases2 = new List<GrokAlias>();
							foreach (GrokAlias item in ParseStream(stream, false))
							{
								LMyAliases.Add(item);
								LMyAliases2.Add(item);
							}

							// A .grokpatterns file with the same base name as a .regexpatterns
							// file replaces that category, but the aliases from both files stay in
							// the flat list.
							Collection.Categories[Path.GetFileNameWithoutExtension(file)] = LMyAliases2;
						}
					}
					catch
					{
						// Without a debugger attached, a bad file is skipped and the other files
						// still load. Aliases yielded from that file before the failure stay in
						// the flat list.
						if (System.Diagnostics.Debugger.IsAttached)
							throw;
					}
				}

				files = Directory.GetFiles(dirPath, "*.grokpatterns");
				foreach (string file in files)
				{
					try
					{
						using (FileStream stream = File.OpenRead(file))
						{
							List<GrokAlias> LMyAliases2 = new List<GrokAlias>();

							foreach (GrokAlias item in ParseStream(stream, true))
							{
								LMyAliases.Add(item);
								LMyAliases2.Add(item);
							}
							Collection.Categories[Path.GetFileNameWithoutExtension(file)] = LMyAliases2;
						}
					}
					catch
					{
						if (System.Diagnostics.Debugger.IsAttached)
							throw;
					}
				}

				Collection.GrokAliases = LMyAliases;
				return Collection;
			}
			catch (Exception)
			{
				if (System.Diagnostics.Debugger.IsAttached)
					throw;
			}
			// Null is returned only when the folder itself cannot be listed and no debugger is
			// attached.
			return null;
		}

		private static IEnumerable<GrokAlias> ParseStream(Stream stream, bool IsGrokAliasesFile)
		{
			using (var reader = new StreamReader(stream))
			{
				while (!reader.EndOfStream)
				{
					var line = reader.ReadLine();
					if (line != null)
					{
						int split = line.IndexOf(' ');
						// Each line must be a name, one space, then the pattern. Lines starting
						// with # or with a space, and lines without a space, are skipped.
						if (split > 0 && line[0] != '#')
						{
							var key = line.Substring(0, split);
							var expr = line.Substring(split + 1).Replace(" ", " ");
							yield return new GrokAlias { Name = key, RegexPattern = expr, IsGrokAlias = IsGrokAliasesFile };
						}
					}
				}
			}
		}

		public static IEnumerable<GrokAlias> ParseConfigFile(string filename, bool IsGrokAliasesFile)
		{
			using (var stream = File.OpenRead(filename))
				return ParseStream(stream, IsGrokAliasesFile).ToList();
		}
	}
}
