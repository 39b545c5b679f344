/*
 * Describes a regex pattern and its option switches in a form a property grid can edit, and builds
 * Regex objects from them. GetRegExOptions and SetRegExOptions convert between the boolean
 * properties and RegexOptions. The MakeRegex overloads build the regex either directly or, when
 * UseGrokAliases is set, through the shared GrokAliasesCollection.Current, which loads alias files
 * on first use.
 */
using System.ComponentModel;
using System.Text.RegularExpressions;

namespace AlreLor.TextUtils
{
	[Editor("AlreLor.WinForms.RegExBuilder.PropertyGridEditor_RegularExpressionConfigurationBuilder, AlreLor.RegExBuilder", typeof(System.Drawing.Design.UITypeEditor))]
	public class GrokRegExConfiguration
	{
		[ DefaultValue("")]
		[Editor("AlreLor.WinForms.RegExBuilder.PropertyGridEditor_RegularExpressionStringBuilder, AlreLor.RegExBuilder", typeof(System.Drawing.Design.UITypeEditor))]
		public string RegExPattern { get; set; } = "";

		[DefaultValue(true)]
		public bool IgnoreCase { get; set; } = true;

		[DefaultValue(true)]
		public bool IgnorePatternWhitespace { get; set; } = true;

		[DefaultValue(true)]
		public bool ExplicitCapture { get; set; } = true;

		[DefaultValue(true)]
		public bool Multiline { get; set; } = true;

		[DefaultValue(true)]
		public bool Singleline { get; set; } = true;

		[DefaultValue(true)]
		public bool CultureInvariant { get; set; } = true;

		[DefaultValue(false)]
		public bool RightToLeft { get; set; }  = false;


		[DefaultValue(false)]
		public bool ECMAScript { get; set; } = false;

		[DefaultValue(true)]
		public bool UseGrokAliases { get; set; } = true;

		public RegexOptions GetRegExOptions()
		{
			// With the defaults, the result is IgnoreCase, ExplicitCapture,
			// IgnorePatternWhitespace, Multiline, Singleline and CultureInvariant.
			RegexOptions LMyOptions = RegexOptions.None;
			if (IgnoreCase)
				LMyOptions = LMyOptions | RegexOptions.IgnoreCase;
			if (ECMAScript)
				LMyOptions = LMyOptions | RegexOptions.ECMAScript;
			if (ExplicitCapture)
				LMyOptions = LMyOptions | RegexOptions.ExplicitCapture;
			if (IgnorePatternWhitespace)
				LMyOptions = LMyOptions | RegexOptions.IgnorePatternWhitespace;
			if (Multiline)
				LMyOptions = LMyOptions | RegexOptions.Multiline;
			if (Singleline)
				LMyOptions = LMyOptions | RegexOptions.Singleline;
			if (RightToLeft)
				LMyOptions = LMyOptions | RegexOptions.RightToLeft;
			if (CultureInvariant == true)
				LMyOptions = LMyOptions | RegexOptions.CultureInvariant;

			return LMyOptions;
		}

		public void SetRegExOptions(RegexOptions TheOptions)
		{
			// This is the inverse of GetRegExOptions. Bits with no matching property, such as
			// Compiled, are dropped.
			IgnoreCase = (TheOptions & RegexOptions.IgnoreCase) != 0;
			ECMAScript = (TheOptions & RegexOptions.ECMAScript) != 0;
			ExplicitCapture = (TheOptions & RegexOptions.ExplicitCapture) != 0;
			IgnorePatternWhitespace = (TheOptions & RegexOptions.IgnorePatternWhitespace) != 0;
			Multiline = (TheOptions & RegexOptions.Multiline) != 0;
			Singleline = (TheOptions & RegexOptions.Singleline) != 0;
			RightToLeft = (TheOptions & RegexOptions.RightToLeft) != 0;
			CultureInvariant = (TheOptions & RegexOptions.CultureInvariant) != 0;
		}

		public Regex MakeRegex(string pattern, bool Compiled = true)
		{
			// The pattern is stored, so it also becomes the value that ToString and later
			// MakeRegex calls use.
			RegExPattern = pattern;
			return MakeRegex(Compiled);
		}

		public Regex MakeRegex(bool Compiled = true)
		{
			RegexOptions Options = GetRegExOptions();
			if (Compiled)
				Options = Options | RegexOptions.Compiled;
			Regex MyRegEx;
			if (UseGrokAliases)
			{
				// Resolution here does not name unnamed groups, so only placeholders written as
				// %{NAME:column} become named groups.
				MyRegEx = GrokAliasesCollection.Current.GetRegex(RegExPattern, Options);
			}
			else
			{
				MyRegEx = new Regex(RegExPattern, Options);
			}
			return MyRegEx;
		}

		public Regex MakeRegex(RegexOptions options)
		{
			// The given options are used as passed, ignoring the flag properties and adding no
			// Compiled flag.
			Regex MyRegEx;
			if (UseGrokAliases)
			{
				MyRegEx = GrokAliasesCollection.Current.GetRegex(RegExPattern, options);
			}
			else
			{
				MyRegEx = new Regex(RegExPattern, options);
			}
			return MyRegEx;
		}

		public override string ToString()
		{
			return RegExPattern;
		}

	}

}
