/*
 * Turns each input string into field values with a regular expression. The constructors build the
 * regex from a grok configuration or from a raw pattern. If no fields were defined, Init makes one
 * field per regex group, taking its type and converter from a suffix on the group name. Parse then
 * runs the regex and passes each field its text through SetFieldValue.
 */
using System;
using System.ComponentModel;
using System.Text.RegularExpressions;
using AlreLor.TextUtils;

namespace AlreLor.InputOutput.ValueExtractors
{
	public class RegExValueExtractor : StringValueExtractorBase
	{

		public enum FieldDetectionTypeEnum
		{
			NamedGroups = 1,
			GroupIndex,
			MatchIndex
		}

		/// <summary>
		/// Chooses how Parse maps field i to text: NamedGroups uses the group named by the field's
		/// FieldName, GroupIndex uses numbered group i of a single match, and MatchIndex uses the
		/// i-th of all matches.
		/// </summary>
		private FieldDetectionTypeEnum FieldsExtractionType { get; set; } = FieldDetectionTypeEnum.NamedGroups;

		private Regex m_RegEx = new Regex("(?<TextLine>.*)", RegexOptions.ExplicitCapture | defaultRegexOptions);	//Default reg ex
		private const RegexOptions defaultRegexOptions = RegexOptions.IgnoreCase | RegexOptions.Multiline | RegexOptions.ExplicitCapture | RegexOptions.Compiled | RegexOptions.IgnorePatternWhitespace;

		/// <summary>
		/// Used to define the parsing regex.
		/// </summary>
		public GrokRegExConfiguration RegExConfiguration { get; set; } = new GrokRegExConfiguration();

		public RegExValueExtractor(GrokRegExConfiguration regexcfg)
		{
			this.m_RegEx = regexcfg.MakeRegex(true);
		}

		public RegExValueExtractor(GrokRegExConfiguration regexcfg, String ConverterCulture) : base(ConverterCulture)
		{
			this.m_RegEx = regexcfg.MakeRegex(true);
		}

		/// <summary>
		/// Passes the options to the configuration, then builds from the raw pattern with
		/// UseGrokAliases off. The default options include IgnorePatternWhitespace, so literal
		/// spaces in the pattern must be escaped.
		/// </summary>
		public RegExValueExtractor(String regexString, RegexOptions optins = defaultRegexOptions)
		{
			this.RegExConfiguration.SetRegExOptions(optins);
			this.RegExConfiguration.RegExPattern = regexString;
			this.RegExConfiguration.UseGrokAliases = false;
			this.m_RegEx = this.RegExConfiguration.MakeRegex(true);
		}


		protected override void Parse(string s)
		{
			for (int i = 0; i < this.Fields.Count; ++i)
			{
				// MatchIndex reruns Matches for every field, and if there are fewer matches than
				// fields, matches[i] throws ArgumentOutOfRangeException.
				if (FieldsExtractionType == FieldDetectionTypeEnum.MatchIndex)
				{
					var matches = m_RegEx.Matches(s);
					this.SetFieldValue(i, matches[i].Value);
				}
				else
				{
					// A failed match or an absent group gives an empty string rather than an
					// exception.
					var mo = m_RegEx.Match(s);
					if (FieldsExtractionType == FieldDetectionTypeEnum.NamedGroups)
						this.SetFieldValue(i, mo.Groups[this.Fields[i].FieldName].Value);
					else   //Group index
						this.SetFieldValue(i, mo.Groups[i].Value);
				}
			}
		}

		public override void Init()
		{
			if (this.Fields.Count == 0)
			{
				if (this.m_RegEx != null)
				{
					String[] colNames = m_RegEx.GetGroupNames();
					foreach (String cn in colNames)
					{
						// Skips group "0", the whole match, so fields come only from the other
						// groups.
						if (cn != "0")
						{
							var thisFieldType = typeof(String);
                            ConverterBase thisColumnConverter = null;
                            String thisFieldName = cn;
                            // Suffixes are matched case-insensitively. For example, "Start__DATE"
                            // becomes a DateTime field with the date-only converter and
                            // "Count__INT" becomes an Int64 field. The __DATETIME, __TIMESTAMP,
                            // __INT and __FLOAT families get no converter here and fall to the
                            // default one below.
                            if (cn.EndsWith("__DATE", StringComparison.OrdinalIgnoreCase))
							{
								thisFieldType = typeof(DateTime);
                                thisColumnConverter = new ConvertHelpers.DateTimeConverterDateOnly();
							}
							if (cn.EndsWith("__TIME", StringComparison.OrdinalIgnoreCase))
							{
								thisFieldType = typeof(DateTime);
                                thisColumnConverter = new ConvertHelpers.DateTimeConverterTimeOnly();
							}
							if (cn.EndsWith("__BOOL", StringComparison.OrdinalIgnoreCase) || cn.EndsWith("__BOOLEAN", StringComparison.OrdinalIgnoreCase))
							{
								thisFieldType = typeof(Boolean);
                                thisColumnConverter = new ConvertHelpers.BooleanConverter();
							}
							if (cn.EndsWith("__DATETIME", StringComparison.OrdinalIgnoreCase) || cn.EndsWith("__TIMESTAMP", StringComparison.OrdinalIgnoreCase))
								thisFieldType = typeof(DateTime);
							if (cn.EndsWith("__INT", StringComparison.OrdinalIgnoreCase) || cn.EndsWith("__INTEGER", StringComparison.OrdinalIgnoreCase))
								thisFieldType = typeof(Int64);
							if (cn.EndsWith("__FLOAT", StringComparison.OrdinalIgnoreCase) || cn.EndsWith("__REAL", StringComparison.OrdinalIgnoreCase) || cn.EndsWith("__DOUBLE", StringComparison.OrdinalIgnoreCase))
								thisFieldType = typeof(Double);

							// Only recognised suffixes are cut, at the last "__": "Sum__FLOAT"
							// gives "Sum" and "a__b__INT" gives "a__b". An unrecognised name such
							// as "x__TEXT" stays a string field under its full name.
							if (thisFieldType != typeof(string))
								thisFieldName = cn.Substring(0, cn.LastIndexOf("__", StringComparison.OrdinalIgnoreCase));

                            if (thisColumnConverter == null)
                                thisColumnConverter = ConvertHelpers.GetDefaultConverter(thisFieldName, thisFieldType, this.ConversionCultureInfo);

                            // FieldName keeps the full group name, suffix included, because Parse
                            // looks groups up by it. The stripped name serves only as the caption
                            // and for choosing the default converter.
                            FieldBase field = new FieldBase()
							{
								FieldName = cn,
								FieldType = thisFieldType,
                                Converter = thisColumnConverter,
								FieldCaption = thisFieldName,
							};

							this.Fields.Add(field);
						}
					}
				}   //if reg_ex!=null
			}   //if columns not defined
		}   //Init
	}   //RegEx adapter
}   //namespace
