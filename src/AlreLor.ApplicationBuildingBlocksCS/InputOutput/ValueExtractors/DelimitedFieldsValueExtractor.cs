/*
 * Splits one text record into string fields by a delimiter, honouring quotes and escapes, and
 * builds the field list from a header row. Init must run first: it tokenizes the header with the
 * same reader, derives each field's name and type (a __DATETIME, __INTEGER or __REAL suffix picks
 * the type and is cut off), makes names unique, and applies header replacements that rename source
 * columns. Parse then assigns the record's tokens to Fields by position and stops at Fields.Count.
 * NextToken skips white space, then reads either a quoted value up to its matching end quote or a
 * plain value up to the delimiter; ReadTokens collects tokens until one marks the end of the
 * record. Options keeps each character as editable text over an internal char or int form that the
 * reader compares with StringReader.Peek results.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using AlreLor.Utilities;

namespace AlreLor.InputOutput.ValueExtractors
{
	public class DelimitedFieldsValueExtractor : StringValueExtractorBase
	{
		/// <summary>
		/// In each public string property, '\0' in the internal value means not set and reads back
		/// as empty text; space and tab read back as the words "space" and "tab".
		/// </summary>
		public class Options
		{
			/// <summary>
			/// Defaults to the double quote.
			/// </summary>
			internal char QuoteCharacterInternal { get; set; } = '\"';

			[Description("If value is wrapped in quotes set the quotation char (usually double quotes). If there is delimiter between" + " the quotes the delimiter will be part of the field. Quotes in the field can be escaped with escape character (ex. \\\" in the field will be translated to \"). " +" You can use 'tab','space' or any C# string syntax to escape special characters (ex. \\t for tabs, \\\\ for \\, \\\" for \", etc..)")]
			[DefaultValue(@"\""")]
			public String QuoteCharacter
			{
				get
				{
					if (QuoteCharacterInternal == '\0')
						return "";
					else if (QuoteCharacterInternal == ' ')
						return "space";
					else if (QuoteCharacterInternal == '\t')
						return "tab";
					else
						return QuoteCharacterInternal.ToString().ToEscapedCSharpLiteral();
				}
				set
				{
					// Cleared before the new value is read; value must not be null, because it is
					// trimmed.
					QuoteCharacterInternal = '\0';
					value = value.Trim();
					if (String.IsNullOrEmpty(value))
					{
						QuoteCharacterInternal = '\0';
					}
					if (value.Equals("space", StringComparison.OrdinalIgnoreCase))
						QuoteCharacterInternal = ' ';
					else if (value.Equals("tab", StringComparison.OrdinalIgnoreCase))
						QuoteCharacterInternal = '\t';
					else
						QuoteCharacterInternal = value.CharFromCSharpLiteral();
				}
			}

			/// <summary>
			/// Stored as int codes so they compare directly with StringReader.Peek results, which
			/// are -1 at the end. Start and end characters pair up by position.
			/// </summary>
			internal Int32[] QuoteCharactersStartInternal { get; set; }

			[Description("Specifies the start quotation characters for values enclosed in quotes (e.g., [(<). If not set, QuoteCharacter is used. If a delimiter is present within quotes, it is considered part of the field. Escape characters within the field (e.g., \\\" translates to \") are supported. Use 'tab', 'space', or standard C# string syntax for special characters (e.g., \\t for tab, \\\\ for backslash, \\\" for quote, etc.).")]
			[DefaultValue("")]
			public String StartQuoteCharacters
			{
				get
				{
					// When the first character is a space or tab, the word is returned even if
					// more characters follow.
					if (QuoteCharactersStartInternal is null || QuoteCharactersStartInternal.Length == 0)
						return "";
					else if (QuoteCharactersStartInternal[0] == '\0')
						return "";
					else if (QuoteCharactersStartInternal[0] == ' ')
						return "space";
					else if (QuoteCharactersStartInternal[0] == '\t')
						return "tab";
					else
						return new string(QuoteCharactersStartInternal.Select(code => (Char)code).ToArray()).ToEscapedCSharpLiteral();
				}
				set
				{
					QuoteCharactersStartInternal = null;
					value = value.Trim();
					if (String.IsNullOrEmpty(value))
					{
						QuoteCharactersStartInternal = null;
					}
					if (value.Equals("space", StringComparison.OrdinalIgnoreCase))
						QuoteCharactersStartInternal = new Int32[] { ' ' };
					else if (value.Equals("tab", StringComparison.OrdinalIgnoreCase))
						QuoteCharactersStartInternal = new Int32[] { '\t' };
					else
						QuoteCharactersStartInternal = value.StringFromCSharpLiteral().Select(x => (Int32)x).ToArray();
				}
			}

			/// <summary>
			/// The entry at index k closes the start character at index k: with start "[(" and end
			/// "])", '[' closes with ']' and '(' closes with ')'.
			/// </summary>
			internal Int32[] QuoteCharactersEndInternal { get; set; }

			[Description("Specifies the start quotation characters for values enclosed in quotes (e.g., ])>). If not set, QuoteCharacter is used. If a delimiter is present within quotes, it is considered part of the field. Escape characters within the field (e.g., \\\" translates to \") are supported. Use 'tab', 'space', or standard C# string syntax for special characters (e.g., \\t for tab, \\\\ for backslash, \\\" for quote, etc.).")]
			[DefaultValue("")]
			public String EndQuoteCharacter
			{
				get
				{
					if (QuoteCharactersEndInternal is null || QuoteCharactersEndInternal.Length == 0)
						return "";
					else if (QuoteCharactersEndInternal[0] == '\0')
						return "";
					else if (QuoteCharactersEndInternal[0] == ' ')
						return "space";
					else if (QuoteCharactersEndInternal[0] == '\t')
						return "tab";
					else
						return new string(QuoteCharactersEndInternal.Select(code => (Char)code).ToArray()).ToEscapedCSharpLiteral();
				}
				set
				{
					QuoteCharactersEndInternal = null;
					value = value.Trim();
					if (String.IsNullOrEmpty(value))
					{
						QuoteCharactersEndInternal = null;
					}
					if (value.Equals("space", StringComparison.OrdinalIgnoreCase))
						QuoteCharactersEndInternal = new Int32[] { ' ' };
					else if (value.Equals("tab", StringComparison.OrdinalIgnoreCase))
						QuoteCharactersEndInternal = new Int32[] { '\t' };
					else
						QuoteCharactersEndInternal = value.StringFromCSharpLiteral().Select(x => (Int32)x).ToArray();
				}
			}



			/// <summary>
			/// Defaults to backslash. It only acts inside quoted text, right before an end-quote
			/// character (see ReadTo).
			/// </summary>
			internal Char EscapeCharacterInternal { get; set; } = '\\';

			[Description("Escape the quotation characters with this char. Usual escape char is \\." +
				" You can use 'tab','space' or any C# string syntax to escape special characters (ex. \\t for tabs, \\\\ for \\, \\\" for \", etc..)")]
			[DefaultValue(@"\\")]
			public String EscapeCharacter
			{
				get
				{
					if (EscapeCharacterInternal == '\0')
						return "";
					else if (EscapeCharacterInternal == ' ')
						return "space";
					else if (EscapeCharacterInternal == '\t')
						return "tab";
					else
						return EscapeCharacterInternal.ToString().ToEscapedCSharpLiteral();
				}
				set
				{
					value = value.Trim();
					if (String.IsNullOrEmpty(value))
					{
						EscapeCharacterInternal = '\0';
					}
					if (value.Equals("space", StringComparison.OrdinalIgnoreCase))
						EscapeCharacterInternal = ' ';
					else if (value.Equals("tab", StringComparison.OrdinalIgnoreCase))
						EscapeCharacterInternal = '\t';
					else
						EscapeCharacterInternal = value.CharFromCSharpLiteral();
				}
			}

			/// <summary>
			/// Defaults to comma. '\0' turns splitting off, so the whole record is one field.
			/// </summary>
			internal  Char DelimiterCharacterInternal { get; set; } = ',';

			[Description("Field delimiter character. You can use 'tab','space' or any C# string syntax to escape special characters (ex. \\t for tabs, \\\\ for \\, \\\" for \", etc..). Leave empty to read entire line.")]
			[DefaultValue(",")]
			public String DelimiterCharacter
			{
				get
				{
					if (DelimiterCharacterInternal == '\0')
						return "";
					else if (DelimiterCharacterInternal == ' ')
						return "space";
					else if (DelimiterCharacterInternal == '\t')
						return "tab";
					else
						return DelimiterCharacterInternal.ToString().ToEscapedCSharpLiteral();
				}
				set
				{
					value = value.Trim();
					if (String.IsNullOrEmpty(value))
					{
						DelimiterCharacterInternal = '\0';
					}
					if (value.Equals("space", StringComparison.OrdinalIgnoreCase))
						DelimiterCharacterInternal = ' ';
					else if (value.Equals("tab", StringComparison.OrdinalIgnoreCase))
						DelimiterCharacterInternal = '\t';
					else
						DelimiterCharacterInternal = value.CharFromCSharpLiteral();
				}
			}

			[Description("First record is header that contains field names.")]
			[DefaultValue(true)]
			public Boolean HasHeaderRow { get; set; } = true;

			public Boolean LineHasDelimiter(string s)
			{
				// Plain containment that ignores quoting, so a delimiter inside quotes still
				// counts.
				return s.Contains(this.DelimiterCharacterInternal);
			}

			public Char GetDelimiterChar()
			{
				return this.DelimiterCharacterInternal;
			}

			public override string ToString()
			{
				return $"{nameof(Options)} (QuoteCharacter = {QuoteCharacter}, EscapeCharacter = {EscapeCharacter}, DelimiterCharacter = {DelimiterCharacter})";
			}
		}
		/// <summary>
		/// Header text tokenized by Init; when it is null or blank, no fields are built.
		/// </summary>
		private String m_HeaderRow;
		/// <summary>
		/// Text of the form "(a, b) as c", read by the regex in Init.
		/// </summary>
		private String m_HeaderReplacements;
		Options m_options;

		/// <summary>
		/// convertCulture goes to the base constructor; Init passes the resulting
		/// ConversionCultureInfo to every converter.
		/// </summary>
		public DelimitedFieldsValueExtractor(Options options, String header = null, String convertCulture = null, String headerReplacements = null) : base(convertCulture)
		{
			this.m_options = options;
			this.m_HeaderRow = header;
			this.m_HeaderReplacements = headerReplacements;
		}

		protected override void Parse(string s)
		{
			// Without a delimiter, the whole record goes into field 0 unsplit.
			if (m_options.DelimiterCharacterInternal == '\0')
			{
				this.SetFieldValue(0, s);
				return;
			}

			var reader = new StringReader(s);
			var tokens = this.ReadTokens(reader);
			var i = 0;

			// Tokens beyond Fields.Count are ignored. When there are fewer tokens, the remaining
			// fields are not set by this call.
			foreach (var token in tokens)
			{
				this.SetFieldValue(i, token.Content);
				++i;
				if (i >= this.Fields.Count)
					return;
			}
		}

		public override void Init()
		{
			// Maps a source column name, compared without case, to its replacement name.
			Dictionary<String, String> combineFieldsNames = null;
			if (!String.IsNullOrWhiteSpace(this.m_HeaderReplacements))
			{
				// Each match is a parenthesised comma list, then "as", then a name of letters,
				// digits, _ [ ] ( ) - + or \,. The lazy .*? makes the first ')' end the list, so
				// "(First, Last) as FullName" maps First and Last to FullName.
				foreach (Match m in Regex.Matches(this.m_HeaderReplacements, @"(\((?<fields>.*?)\)\s*as\s*(?<CombinedFieldName>(?:[a-zA-Z0-9_\[\]\(\)\-\+]|(\\,))+))",
										RegexOptions.Singleline | RegexOptions.CultureInvariant | RegexOptions.IgnoreCase))
				{
					// An escaped "\," is swapped for a placeholder so Split(',') keeps it inside
					// one name, and it is turned back into a comma below. For example, "(a\,b, c)
					// as d" yields the names "a,b" and "c".
					var fieldParenthesis = m.Groups["fields"]?.Value?.Trim().Replace(@"\,", "__THIS_IS_PACEHOLDER_FOR_ESCAPED_COMMA__");
					// In the replacement name, "\," simply becomes a comma.
					var combinedFieldName = m.Groups["CombinedFieldName"]?.Value?.Trim().Replace(@"\,", ",");
					if (!String.IsNullOrWhiteSpace(fieldParenthesis) && !String.IsNullOrWhiteSpace(combinedFieldName))
					{
						if (combineFieldsNames == null)
							combineFieldsNames = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
						foreach (var fName in fieldParenthesis.Split(','))
						{
							var f = fName.Trim().Replace("__THIS_IS_PACEHOLDER_FOR_ESCAPED_COMMA__", ",");
							// When a source name is listed twice, the later mapping wins.
							combineFieldsNames[f] = combinedFieldName;
						}
					}
				}
			}

			// The header is read with the same Options, so quoted header names and custom
			// delimiters work.
			StringReader reader = new StringReader(this.m_HeaderRow ?? String.Empty);
			var headerTokens = this.ReadTokens(reader);
			// Fields is recreated on each call, so calling Init again discards the earlier fields.
			this.Fields = new List<FieldBase>();

			// One-based column counter used for FieldN names.
			int i = 1;
			if (this.Fields.Count == 0)
			{
				if (!String.IsNullOrWhiteSpace(this.m_HeaderRow))
				{
					foreach (var token in headerTokens)
					{
						var thisFieldType = typeof(String);
                        // When HasHeaderRow is false, the token's text is ignored and only its
                        // position counts.
                        var fieldName = this.m_options.HasHeaderRow ? token.Content.Trim() : $"Field{i}";
                        if (String.IsNullOrWhiteSpace(fieldName))
                            fieldName = $"Field{i}";

                        // Suffixes match without case: "Amount__REAL" gives a Double field named
                        // Amount.
                        if (fieldName.EndsWith("__DATETIME", StringComparison.OrdinalIgnoreCase))
                            thisFieldType = typeof(DateTime);
                        else if (fieldName.EndsWith("__INTEGER", StringComparison.OrdinalIgnoreCase))
                            thisFieldType = typeof(Int64);
                        else if (fieldName.EndsWith("__REAL", StringComparison.OrdinalIgnoreCase))
                            thisFieldType = typeof(Double);

                        // Cuts at the last "__", so "a__b__INTEGER" gives "a__b".
                        if (thisFieldType != typeof(string))
                            fieldName = fieldName.Substring(0, fieldName.LastIndexOf("__", StringComparison.OrdinalIgnoreCase));

                        String tName = fieldName;
						int j = 1;

						// Names clash, without case, with reserved names and with earlier fields.
						// Three "Name" columns become Name, Name1 and Name2: the third tries Name,
						// then Name1, and settles on Name2.
						while (IsReservedFieldName(tName) || this.Fields.Any(f => String.Compare(f.FieldName, tName, true) == 0))
						{
							tName = $"{fieldName}{j}";
							++j;
						}

						fieldName = tName;

                        // The lookup uses the already de-duplicated name, so a second "Name"
                        // column is found only if "Name1" is listed. The replacement's own suffix
                        // sets the type, and the source suffix is dropped. The replacement is
                        // de-duplicated again, so First and Last both mapped to FullName become
                        // the separate fields FullName and FullName1.
                        if (combineFieldsNames != null)
                        {
                            // On a miss, TryGetValue sets fieldName to null; the assignment after
                            // this block restores it from tName.
                            if (combineFieldsNames.TryGetValue(tName, out fieldName))
                            {
                                thisFieldType = typeof(String);
                                if (fieldName.EndsWith("__DATETIME", StringComparison.OrdinalIgnoreCase))
                                    thisFieldType = typeof(DateTime);
                                else if (fieldName.EndsWith("__INTEGER", StringComparison.OrdinalIgnoreCase))
                                    thisFieldType = typeof(Int64);
                                else if (fieldName.EndsWith("__REAL", StringComparison.OrdinalIgnoreCase))
                                    thisFieldType = typeof(Double);

                                if (thisFieldType != typeof(string))
                                    fieldName = fieldName.Substring(0, fieldName.LastIndexOf("__", StringComparison.OrdinalIgnoreCase));

                                tName = fieldName;
                                j = 1;

                                while (IsReservedFieldName(tName) || this.Fields.Any(f => String.Compare(f.FieldName, tName, true) == 0))
                                {
                                    tName = $"{fieldName}{j}";
                                    ++j;
                                }
                            }

                            fieldName = tName;
                        }

                        // String fields get a null converter from GetDefaultConverter; the caption
                        // is the final name.
                        var field = new FieldBase()
						{
							FieldName = fieldName,
							FieldType = thisFieldType,
							Converter = ConvertHelpers.GetDefaultConverter(fieldName, thisFieldType, this.ConversionCultureInfo),
							FieldCaption = fieldName
						};

						this.Fields.Add(field);

						++i;
					}
				}
			}
		}

		/// <summary>
		/// Reads tokens until one of type EndOfRecord. "a," gives the token "a" followed by an
		/// empty EndOfRecord token, so a trailing delimiter adds an empty last field.
		/// </summary>
		private IList<Token> ReadTokens(StringReader reader)
		{
			var results = new List<Token>();

			if (m_options.DelimiterCharacterInternal == '\0')
			{
				results.Add(new Token(TokenType.Token, reader.ReadToEnd()));
				return results;
			}

			Token token;
			do
			{
				token = this.NextToken(reader);
				if (token == null)
					break;
				results.Add(token);
			} while (token.Type != TokenType.EndOfRecord);

			return results;
		}

		private Token NextToken(StringReader reader)
		{
			// Leading white space is dropped, but the delimiter never counts as white space, so
			// tab and space delimiters still split.
			this.Skip(reader);
			String content = String.Empty;

			var i = reader.Peek();
			// A delimiter right at the start is an empty field: "a,,b" gives "a", "", "b".
			if (i == m_options.DelimiterCharacterInternal)
			{
				reader.Read();
				return new Token(TokenType.Token);
			}

			// The end quote is the end character at the same index as the opening start character.
			// A start character without a pair, or the plain QuoteCharacter, closes with
			// QuoteCharacterInternal.
			if (this.IsQuoteCharacterStart(i))
			{
                int endQoute = m_options.QuoteCharacterInternal;
                if (m_options.QuoteCharactersStartInternal?.Length > 0 && m_options.QuoteCharactersEndInternal?.Length > 0)
                {
                    var ix = Array.IndexOf(m_options.QuoteCharactersStartInternal, i);
                    if (ix >= 0 && ix < m_options.QuoteCharactersEndInternal.Length)
                        endQoute = m_options.QuoteCharactersEndInternal[ix];
                }

                content = this.ReadQuoted(reader, endQoute);
				// After the closing quote, only white space and one delimiter are consumed. Other
				// text is left for the next token, so "\"a\"b,c" gives "a", "b", "c".
				this.Skip(reader);

				if (this.IsEndOfStream(reader.Peek()))
					return new Token(TokenType.EndOfRecord, content);

				if (this.IsDelimiter(reader.Peek()))
					reader.Read();

				return new Token(TokenType.Token, content);
			}

			if (this.IsEndOfStream(i))
				return new Token(TokenType.EndOfRecord);

			// Plain values are trimmed at both ends, but quoted values keep their inner spaces, so
			// "\" a \"" gives " a ".
			content = this.ReadTo(reader, m_options.DelimiterCharacterInternal).Trim();
			this.Skip(reader);

			if (this.IsEndOfStream(reader.Peek()))
				return new Token(TokenType.EndOfRecord, content);

			if (this.IsDelimiter(reader.Peek()))
				reader.Read();

			return new Token(TokenType.Token, content);
		}

		/// <summary>
		/// Consumes the opening character, the text and the closing character. A closing character
		/// that is immediately repeated adds one literal quote and continues, so "a""b" in quotes
		/// gives a"b. Without a closing quote, the value runs to the end of the text.
		/// </summary>
		private String ReadQuoted(StringReader reader, int endQuoteChar)
		{
			reader.Read();
			var str = this.ReadTo(reader, endQuoteChar);

			reader.Read();
			if (reader.Peek() != endQuoteChar)
				return str;

			var builder = new StringBuilder(str);
			do
			{
				builder.Append((Char)reader.Read());
				builder.Append(this.ReadTo(reader, endQuoteChar));
				reader.Read();
			} while (reader.Peek() == endQuoteChar);

			return builder.ToString();
		}

		/// <summary>
		/// Stops before readTo without consuming it, or at the end. When readTo is an end quote, an
		/// escape character followed by any end-quote character is dropped and the quote is kept,
		/// so \" inside quotes gives ". Outside quotes, escape characters stay as written.
		/// </summary>
		public String ReadTo(StringReader reader, int readTo)
		{
			var builder = new StringBuilder();

			while (reader.Peek() != -1 && reader.Peek() != readTo)
			{
				var c = (Char)reader.Read();

				if (this.IsEscapeCharacter(c) && this.IsQuoteCharacterEnd(readTo) && this.IsQuoteCharacterEnd(reader.Peek()))
				{
					builder.Append((Char)reader.Read());
					continue;
				}

				builder.Append(c);
			}

			return builder.ToString();
		}

		private void Skip(StringReader reader)
		{
			while (this.IsWhiteSpace(reader.Peek()))
				reader.Read();
		}

		/// <summary>
		/// Any listed start character or the single QuoteCharacter opens a quoted value; virtual so
		/// subclasses can change it.
		/// </summary>
		protected virtual Boolean IsQuoteCharacterStart(Int32 c)
		{
			if(this.m_options.QuoteCharactersStartInternal != null && this.m_options.QuoteCharactersStartInternal.Contains(c))
				return true;
			return c == this.m_options.QuoteCharacterInternal;
		}

		/// <summary>
		/// Also used by ReadTo to decide whether an escape applies.
		/// </summary>
		protected virtual Boolean IsQuoteCharacterEnd(Int32 c)
		{
			if (this.m_options.QuoteCharactersEndInternal != null && this.m_options.QuoteCharactersEndInternal.Contains(c))
				return true;
			return c == this.m_options.QuoteCharacterInternal;
		}

		private Boolean IsEscapeCharacter(Int32 c)
		{
			return c == this.m_options.EscapeCharacterInternal;
		}

		/// <summary>
		/// StringReader.Peek returns -1 at the end of the text.
		/// </summary>
		private Boolean IsEndOfStream(Int32 c)
		{
			return c == -1;
		}

		private Boolean IsDelimiter(Int32 c)
		{
			return c == this.m_options.DelimiterCharacterInternal;
		}

		private Boolean IsWhiteSpace(Int32 c)
		{
			if (this.IsDelimiter(c))
				return false;

			// Space, tab, CR and LF.
			return c == 32 || c == 9 || c == 13 || c == 10;
		}

		private enum TokenType
		{
			Token,
			EndOfRecord
		}

		/// <summary>
		/// Content is empty for empty fields; the type EndOfRecord marks the record's last token,
		/// which may still carry content.
		/// </summary>
		private class Token
		{
			public readonly TokenType Type;
			public readonly String Content;

			public Token(TokenType type)
				: this(type, String.Empty)
			{
			}

			public Token(TokenType type, String content)
			{
				this.Type = type;
				this.Content = content;
			}
		}

	}

}
