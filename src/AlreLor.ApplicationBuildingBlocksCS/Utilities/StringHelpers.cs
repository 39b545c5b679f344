/*
 * Static string utilities for base64 and hex conversion, HTML encoding and decoding, regex-based
 * search, filtering and replacement, padding, casing, wrapping, truncation, hashing and
 * placeholder substitution. The methods share no state and cooperate only by composition:
 * StringToHtml chains WebUtility.HtmlEncode, SpaceToNbsp and NewLineToBreak; HtmlToText chains
 * ReplaceHtmlBreaks, StripTags and WebUtility.HtmlDecode; WordWrap calls GetLine once per output
 * line. Several methods build a fresh Regex from caller text on every call, so words and patterns
 * passed in are read as regular expressions unless the method escapes them. Most methods return
 * null or empty input unchanged, but some read its length directly.
 */
using System;
using System.Text;
using System.IO;
using System.Net;
using System.Security.Cryptography;
using System.Globalization;
using System.Text.RegularExpressions;


using System.Collections.Generic;

namespace AlreLor.Utilities
{

    /// <summary>
    /// This class provides numerous uility methods surrounding manipulating strings
    /// and String arrays.
    /// 
    /// Strings that are heavily used in Web applications for output are most suitable
    /// for this class.
    /// </summary>
    public static class StringHelpers
    {

        /// <summary>
        /// Turns a byte array into a base64 encoded string.
        /// 
        /// You can extract a byte array back from the string with Base64StringToByteArray().
        /// </summary>
        /// <param name="input">Byte Array</param>
        /// <returns>String</returns>
        public static string ByteArrayToBase64String(byte[] input) => Convert.ToBase64String(input, Base64FormattingOptions.None);

        /// <summary>
        /// Turns a base64 encoded byte array into the proper byte array
        /// </summary>
        /// <param name="input">Base 64 encoded byte string</param>
        /// <returns>Byte array</returns>
        public static byte[] Base64StringToByteArray(string input)
        {
            //RegEx to extract base 64 content if the data: uri format is detected
            Regex urixFormat = new Regex("data:(?<mime>[\\w\\/\\-\\.]+);\\s*(?<encoding>\\w+),\\s*(?<data>.*?)[\\'\\\"]",
                                         RegexOptions.CultureInvariant | RegexOptions.IgnoreCase | RegexOptions.ExplicitCapture | RegexOptions.Singleline);

            // The pattern only matches a data URI whose payload is followed by a closing quote, as
            // when it is copied out of an HTML attribute; a bare base64 string gives no match and
            // an empty data group.
            Match uriMatch = urixFormat.Match(input);
            string mimetype = uriMatch.Groups["mime"].Value;
            string encoding = uriMatch.Groups["encoding"].Value;
            string data = uriMatch.Groups["data"].Value;

            // The payload replaces the input only when a data URI was found; otherwise the whole
            // input is decoded.
            if (!string.IsNullOrWhiteSpace(data))
                input = data;

            // Strips every whitespace character, including the line breaks of wrapped base64 text.
            input = Regex.Replace(input, @"\s+", ""); // must strip whitespace for this to work!!

            // Maps the URL-safe alphabet back to standard base64: '_' becomes '/' and '-' becomes
            // '+'.
            input = input.Trim().Replace(" ", "+").Replace('_', '/').Replace('-', '+');
            // Existing padding is dropped and recomputed below, so input with or without trailing
            // '=' decodes the same.
            input = input.TrimEnd(new char[] { '=' });

            // Pad with trailing '='s
            switch (input.Length % 4)
            {
                // A remainder of 1 gets no padding, and Convert.FromBase64String then throws
                // FormatException.
                case 0:
                    break;// No pad chars in this case
                // Two leftover characters encode one byte and need two pad characters, e.g. "YQ"
                // becomes "YQ==" and decodes to the byte for 'a'.
                case 2:
                    input += "==";
                    break; // Two pad chars
                // Three leftover characters encode two bytes: "YWI" becomes "YWI=" and decodes to
                // the bytes for "ab".
                case 3:
                    input += "=";
                    break; // One pad char
            }

            // Characters outside the base64 alphabet make Convert.FromBase64String throw
            // FormatException.
            return Convert.FromBase64String(input);
        }

        /// <summary>
        /// Case insensitive string replacement for target string.
        /// Does a non intelligent search with no conservation of case of the original string (replaced with new case)
        /// (ie. a simple contains replacement)
        /// </summary>
        /// <param name="input">Input String</param>
        /// <param name="oldValue">Old Value</param>
        /// <param name="newValue">New Value</param>
        /// <returns>string</returns>
        public static string CaseInsenstiveReplace(string input, string oldValue, string newValue)
        {

            // The pattern is a regular expression, so characters such as '.' or '(' act as regex
            // syntax.
            Regex regEx = new Regex(oldValue, RegexOptions.IgnoreCase | RegexOptions.Multiline);
            // Every match is replaced, and $ tokens in the replacement are expanded by
            // Regex.Replace.
            string result = regEx.Replace(input, newValue);

            return result;
        }

        /// <summary>
        /// Filters Input and removes non-word text
        /// </summary>
        /// <param name="input">Input string to be parsed</param>
        /// <param name="filterWords">List of indivudally passed words to be filtered</param>
        /// <returns>string with words removed</returns>
        public static string FilterWords(string input, params string[] filterWords) => FilterWords(input, (char)0, filterWords);

        /// <summary>
        /// Filters Input and removes non-word text
        /// </summary>
        /// <param name="input">Input string to be parsed</param>
        /// <param name="filterWords">List of indivudally passed words to be filtered</param>
        /// <returns>string with words removed</returns>
        /// <param name="mask">You may optionally send a mask character such as '*'. 
        /// The length of the input text will be preserved and the filtered words will be
        /// replaced with an equal number of mask characters.
        /// </param>
        public static string FilterWords(string input, char mask, params string[] filterWords)
        {

            // (char)0 is the no-mask value passed by the overload without a mask, in which case
            // matches are deleted instead of masked.
            string maskString = mask == 0 ? string.Empty : mask.ToString();
            string maskStr = maskString;

            foreach (string filter in filterWords)
            {
                // Each filter word is used as a case-insensitive regex pattern, not as literal
                // text.
                Regex regEx = new Regex(filter, RegexOptions.IgnoreCase | RegexOptions.Multiline);

                if (maskString.Length > 0)
                {
                    // The mask is repeated once per character of the filter pattern, so filtering
                    // "darn" with '*' gives "****"; for a pattern with regex syntax the pattern's
                    // length, not the matched text's, sets the mask length.
                    for (int count = 1; count < filter.Length; count++)
                        maskStr += maskString;
                }

                input = regEx.Replace(input, maskStr);
                // Reset to a single mask char so the next filter's mask is built from scratch.
                maskStr = maskString;
            }
            return input;
        }



        /// <summary>
        /// Returns the matches of the keywords provided in the Input string.
        /// Multiple words are provided as a list of individual params.
        /// 
        /// Case insensitive matching.
        /// </summary>
        /// <param name="input">Input string to check for words</param>
        /// <param name="hasWords">Params list of words to check</param>
        /// <returns>Collection of matches</returns>
        public static MatchCollection HasWords(string input, params string[] hasWords)
        {

            // Capacity is only a starting size; the builder grows as the alternation is appended.
            StringBuilder sb = new StringBuilder(hasWords.Length + 50);

            foreach (string word in hasWords)
            {
                // Each word is trimmed and HTML-encoded before it becomes a branch, so '&' in a
                // word is searched for as "&amp;", and the rest of the word is read as regex
                // syntax.
                sb.AppendFormat(@"({0})|", HtmlSpecialEntitiesEncode(word.Trim()));
            }

            // The trailing '|' is removed so the alternation has no empty branch; for the words
            // "cat" and "dog" the pattern is (cat)|(dog).
            Regex regEx = new Regex(sb.ToString().TrimEnd('|'), RegexOptions.IgnoreCase | RegexOptions.Multiline);

            // Matching ignores case; an empty word list gives an empty pattern, which matches at
            // every position.
            return regEx.Matches(input);
        }

        /// <summary>
        /// Takes a string and HTML Encodes it, spaces to nbsp and new lines to breaks
        /// </summary>
        /// <param name="s">String to convert</param>
        /// <returns>String</returns>
        public static string StringToHtml(string s) => NewLineToBreak(SpaceToNbsp(WebUtility.HtmlEncode(s)));

        /// <summary>
        /// Lightweight HtmlEncode implementation that replaces the useless default .NET one
        /// </summary>
        /// <param name="text">Input text to encode</param>
        /// <returns>Encoded string</returns>
        public static string HtmlEncode(string text)
        {
            // Null passes through, so callers can chain the result.
            if (text == null)
                return null;

            // Capacity is the input length; entities make the output longer and the builder grows
            // as needed.
            StringBuilder builder = new StringBuilder(text.Length);
            int len = text.Length;
            for (int i = 0; i < len; i++)
            {
                // Only <, >, double quote and & get named entities; single quotes and other ASCII
                // characters are copied unchanged.
                switch (text[i])
                {
                    case '<':
                        builder.Append("&lt;");
                        break;
                    case '>':
                        builder.Append("&gt;");
                        break;
                    case '"':
                        builder.Append("&quot;");
                        break;
                    case '&':
                        builder.Append("&amp;");
                        break;
                    default:
                        // chars >159 are encoded as numeric entities
                        if (text[i] > 159)
                        {
                            // decimal numeric entity
                            builder.Append("&#");
                            // For example 'é' (233) becomes "&#233;"; the value is the UTF-16 code
                            // unit, so each half of a surrogate pair gets its own entity, and
                            // InvariantCulture keeps the digits free of culture formatting.
                            builder.Append(((int)text[i]).ToString(CultureInfo.InvariantCulture));
                            builder.Append(";");
                        }
                        else
                            builder.Append(text[i]);
                        break;
                }
            }
            return builder.ToString();
        }


        /// <summary>
        /// Lightweight HtmlDecode implementation that replaces the useless .NET 1.1 one
        /// </summary>
        /// <param name="text">Input text to decode</param>
        /// <returns>Decoded string</returns>
        public static string HtmlDecode(string text)
        {
            if (text == null)
                return null;

            // Only the four named entities HtmlEncode emits are reversed, and numeric ones such as
            // "&#233;" stay as they are; "&amp;" is replaced last so that "&amp;lt;" becomes
            // "&lt;" and not "<".
            return text.Replace("&lt;", "<").Replace("&gt;", ">").Replace("&quot;", "\"").Replace("&amp;", "&");

        }
        /// <summary>
        /// Returns an HTML Entity encoded string (&lt; mapped tp &amp;lt; and so on) of an
        /// input string.
        /// </summary>
        /// <param name="input">String to be encoded</param>
        /// <returns>Encoded String</returns>
        public static string HtmlSpecialEntitiesEncode(string input) => HtmlEncode(input);

        /// <summary>
        /// Returns an HTML Unicode Entity Decoded string (converts HTML entities
        /// back into their normal representation).
        /// </summary>
        /// <param name="input">String to be decoded</param>
        /// <returns>Decoded String</returns>
        public static string HtmlSpecialEntitiesDecode(string input) => HtmlDecode(input);

        /// <summary>
        /// Create an MD5 hash string as returned by Performance hash tools
        /// </summary>
        /// <param name="input">Value to be hashed</param>
        /// <returns>Hash String</returns>
        public static string MD5String(string input)
        {
            var md5 = MD5.Create();
            // Encoding.Default is the system ANSI code page on .NET Framework, so non-ASCII input
            // can hash differently on machines with different code pages.
            byte[] buffer = md5.ComputeHash(Encoding.Default.GetBytes(input));
            StringBuilder sb = new StringBuilder();
            for (int i = 0; i < buffer.Length; i++)
            {
                // Each byte becomes two lowercase hex digits, giving a 32-character string for
                // MD5's 16 bytes.
                sb.Append(buffer[i].ToString("x2"));
            }

            return sb.ToString();
        }

        /// <summary>
        /// Verifies an MD5 passed hash against the generated hash of a passed string
        /// </summary>
        /// <param name="input">Input string to check for hash</param>
        /// <param name="hash">Hash value to be tested.</param>
        public static bool MD5VerifyString(string input, string hash)
        {
            string output = MD5String(input);
            // The comparison ignores case, so an uppercase hash, such as one from ToHexString,
            // also verifies.
            StringComparer carIComparer = StringComparer.OrdinalIgnoreCase;

            if (carIComparer.Compare(output, hash) == 0)
                return true;

            return false;
        }



        /// <summary>
        /// Pads a string left with spaces (as HTML spaces!).
        /// </summary>
        /// <param name="input">String to pad</param>
        /// <param name="totalSpaces">number of total spaces to pad</param>
        /// <returns>Padded string</returns>
        public static string PadLeftHtmlSpaces(string input, int totalSpaces)
        {
            string space = "&nbsp;";
            // Width is counted in characters of the encoded text, six per "&nbsp;", and PadLeft
            // appends the entity after the input until that width is reached: "ab" with 2 spaces
            // targets 12 and returns "ab&nbsp;&nbsp;" (14 characters, since no cut-off is
            // applied).
            return PadLeft(input, space, totalSpaces * space.Length);
        }

        /// <summary>
        /// Pads a string to make an total length string using pad text (left padding).
        /// </summary>
        /// <param name="input">text to pad</param>
        /// <param name="pad">text to pad with eg. "*",". ","&nbsp;"(nonbreaking space in HTML)</param>
        /// <param name="totalWidth">Total width of the output string</param>
        /// <returns>Padded string</returns>
        public static string PadLeft(string input, string pad, int totalWidth)
            => PadLeft(input, pad, totalWidth, false);


        /// <summary>
        /// Pads a string to make an total length string using pad text (left padding).
        /// 
        /// If you need to pad with Spaces in an HTML control, pass the pad text as &nbsp;
        /// </summary>
        /// <param name="input">text to pad</param>
        /// <param name="pad">text to pad with eg. "*",". ","&nbsp;"(nonbreaking space in HTML)</param>
        /// <param name="totalWidth">Total width of the output string</param>
        /// <param name="cutOff">
        /// if true makes sure that the resulting string is never longer
        /// that total Width (the pad data is 'cut off')
        /// </param>
        /// <returns>Padded string</returns>
        public static string PadLeft(string input, string pad, int totalWidth, bool cutOff)
        {
            // Input already at or past the width is returned unchanged even when cutOff is set, so
            // cutOff never shortens the input itself.
            if (input.Length >= totalWidth)
                return input;

            int padWidth = pad.Length;

            string output = input;
            // Pad text is appended after the input, and the length is checked before each append,
            // so without cutOff the result can exceed totalWidth by up to pad.Length - 1.
            for (; output.Length < totalWidth; output += pad)
            { }

            // With cutOff the excess pad is trimmed: PadLeft("ab", "*-", 5, true) builds "ab*-*-"
            // and returns "ab*-*".
            if (cutOff)
                output = output.Substring(0, totalWidth);

            return output;
        }

        /// <summary>
        /// Pads a string left with spaces (as HTML spaces!).
        /// </summary>
        /// <param name="input">String to pad</param>
        /// <param name="totalSpaces">number of total spaces to pad to the left (also cuts off length at total width)</param>
        /// <returns>Padded string</returns>
        public static string PadRightHtmlSpaces(string input, int totalSpaces)
        {
            string space = "&nbsp;";
            // Same width calculation as PadLeftHtmlSpaces, six characters per space, but PadRight
            // puts the entities in front of the input.
            return PadRight(input, space, totalSpaces * space.Length);
        }

        /// <summary>
        /// Pads a string to make an total length string using pad text (left padding).
        /// </summary>
        /// <param name="input">text to pad</param>
        /// <param name="pad">text to pad with eg. "*",". ","&nbsp;"(nonbreaking space in HTML)</param>
        /// <param name="totalWidth">Total width of the output string</param>
        /// <returns>Padded string</returns>
        public static string PadRight(string input, string pad, int totalWidth)
            => PadRight(input, pad, totalWidth, false);


        /// <summary>
        /// Pads a string to make an total length string using pad text (left padding).
        /// to HTML then use spaces (" ") for padding.
        /// </summary>
        /// <param name="input">text to pad</param>
        /// <param name="pad">text to pad with eg. "*",". ","&nbsp;"(nonbreaking space in HTML)</param>
        /// <param name="totalWidth">Total width of the output string</param>
        /// <param name="cutOff">
        /// if true makes sure that the resulting string is never longer
        /// that total Width (the pad data is 'cut off')
        /// </param>
        /// <returns>Padded string</returns>
        public static string PadRight(string input, string pad, int totalWidth, bool cutOff)
        {
            // As in PadLeft, input at or beyond the width is returned as it is.
            if (input.Length >= totalWidth)
                return input;

            string output = string.Empty;
            // Builds only the pad run, sized to the missing width totalWidth - input.Length; it
            // can overshoot by part of a pad.
            for (; output.Length < totalWidth - input.Length; output += pad)
            { }

            // The pad run is cut before the input is joined, so the input itself is never
            // truncated: PadRight("ab", "*-", 5, true) gives "*-*ab".
            if (cutOff)
                output = output.Substring(0, totalWidth - input.Length); ;


            // The input goes after the pad, so the padding ends up on the left of the text.
            output += input;

            return output;
        }



        /// <summary>
        /// Removes Newlines and carriage returns from a string. Useful for passing 
        /// strings on as attribute values.
        /// </summary>
        /// <param name="input">Input string</param>
        /// <returns></returns>
        public static string RemoveNewLines(string input)
        {
            if (string.IsNullOrEmpty(input))
                return input;

            // Delegates with addSpace false, so line breaks are removed without replacement.
            return RemoveNewLines(input, false);
        }

        /// <summary>
        /// Removes Newlines and carriage returns from a string and allows you to
        /// optionally replace the newlines with a space (useful for sentences).
        /// </summary>
        /// <param name="input">Input string</param>
        /// <param name="addSpace">if true replaces CRLF pairs with spaces so words don't run together</param>
        /// <returns></returns>
        public static string RemoveNewLines(string input, bool addSpace)
        {
            if (string.IsNullOrEmpty(input))
                return input;

            string replaceWith = string.Empty;
            if (addSpace) replaceWith = " ";

            // Each matched character is replaced on its own, so with addSpace a CRLF pair becomes
            // two spaces, not one.
            Regex regEx = new Regex(@"[\r\n]", RegexOptions.IgnoreCase | RegexOptions.Multiline);
            return regEx.Replace(input, replaceWith);

        }

        /// <summary>
        /// Reverses an input string by converting it to a char array,
        /// reversing the characters and rebuilding the string.
        /// </summary>
        /// <param name="input">Input string</param>
        /// <returns>Reverse string</returns>
        public static string Reverse(string input)
        {
            if (string.IsNullOrEmpty(input))
                return input;

            if (input.Length <= 1)
                return input;

            var charArray = input.ToCharArray();
            var sb = new StringBuilder(charArray.Length);

            // Walks from the last index down to zero, reversing UTF-16 code units one at a time,
            // so a surrogate pair comes out with its halves swapped.
            for (int x = charArray.Length - 1; x > -1; x--)
                sb.Append(charArray[x]);

            return sb.ToString();
        }

        /// <summary>
        /// Turns input text into sentence case where the first character is uppercase
        /// and the rest lower case.
        /// </summary>
        /// <param name="input">input string</param>
        /// <returns>Sentence cased string</returns>
        public static string SentenceCase(string input)
        {
            if (string.IsNullOrEmpty(input))
                return input;

            if (input.Length < 1)
                return input;

            // Lowercasing the whole string first means only the very first character ends up
            // capitalised: "hELLO World" becomes "Hello world"; ToLower and ToUpper use the
            // current culture.
            string lower = input.ToLower();
            return lower[0].ToString().ToUpper() + lower.Substring(1);
        }

        /// <summary>
        /// Replaces spaces with &nbsp; for HTML display so that multi-space
        /// sequences are visible in HTML.
        /// </summary>
        /// <param name="input">Input string to convert</param>
        /// <returns>converted string</returns>
        public static string SpaceToNbsp(string input)
        {
            string html = "&nbsp;";
            // The null-conditional call returns null for null input; every single space is
            // replaced, so runs of spaces keep their width in HTML.
            return input?.Replace(" ", html);
        }

        /// <summary>
        /// Strips HTML tags from a string.
        /// </summary>
        /// <param name="input">input to convert</param>
        /// <returns>converted string</returns>
        public static string StripTags(string input)
        {
            if (string.IsNullOrEmpty(input))
                return input;

            // The lazy quantifier stops at the first '>', and (.|\n) lets a tag span line breaks:
            // "a <b>x</b>" becomes "a x", while a '<' with no later '>' is left in place.
            Regex regEx = new Regex("<(.|\n)+?>");

            return regEx.Replace(input, "");
        }

        /// <summary>
        /// Strips HTML from a string to produce a 'Text Only' equivalent
        /// </summary>
        /// <param name="input">Input string to process</param>
        /// <returns>Output string</returns>
        public static string HtmlToText(string input)
        {
            if (string.IsNullOrEmpty(input))
                return input;

            // Breaks become CRLF before tags are stripped so line structure survives; entities are
            // decoded only afterwards, so encoded text like "&lt;b&gt;" ends up as literal "<b>"
            // rather than being removed as a tag.
            input = StripTags(ReplaceHtmlBreaks(input));
            // WebUtility.HtmlDecode handles named and numeric entities, unlike the local
            // HtmlDecode.
            input = WebUtility.HtmlDecode(input);
            return input;
        }

        /// <summary>
        /// Replaces the various incarnations of HTML linebreaks with CRLF pairs.
        /// </summary>
        /// <param name="input">Input to convert</param>
        /// <returns>converted string</returns>
        public static string ReplaceHtmlBreaks(string input)
        {
            if (string.IsNullOrEmpty(input))
                return input;

            // Matches <br>, <br/> and <br /> with any whitespace before the slash or bracket; the
            // match is case-sensitive, so "<BR>" is left alone.
            return Regex.Replace(input, "(<br\\s*/>)|(<br\\s*>)", "\r\n");
        }


        /// <summary>
        /// For procesing Propertynames. Capitalizes name and inserts a space.
        /// FirstName -> First Name
        /// </summary>
        /// <param name="name"></param>
        /// <returns></returns>
        public static string GetCapitalizedFieldName(string name)
        {
            if (string.IsNullOrEmpty(name)) return name;

            StringBuilder sb = new StringBuilder();

            for (int i = 0; i <= name.Length - 1; i++)
            {
                // A space goes before an uppercase letter or digit only when the previous
                // character is lowercase, so "FirstName2" becomes "First Name 2" and "IDValue"
                // stays unchanged; the first character is never altered, so "firstName" gives
                // "first Name".
                if ((i > 0) && (Char.IsUpper(name[i]) | Char.IsNumber(name[i])) && Char.IsLower(name[i - 1]))
                {
                    sb.Append(" ");
                    sb.Append(name[i]);
                }
                else
                {
                    sb.Append(name[i]);
                }
            }

            return sb.ToString();
        }



        /// <summary>
        /// Takes a string and converts it to title form (Every Word First Letter Capped and
        /// the rest lower cased)
        /// </summary>
        /// <param name="input">Input string to convert</param>
        /// <returns>Converted string</returns>
        public static string TitleCase(string input) => TitleCase(input, true);

        /// <summary>
        /// Takes a string and converts it to title form (Every Word First Letter Capped and
        /// the rest lower cased)
        /// </summary>
        /// <param name="input">Input string to convert</param>
        /// <param name="ignoreShortWords">Ignores common linking words like: a, is, was, the</param>
        /// <returns>Convered string</returns>
        public static string TitleCase(string input, bool ignoreShortWords)
        {
            if (string.IsNullOrEmpty(input)) return input;

            // words stays null when short words are not ignored; the ignoreShortWords test comes
            // first in the condition below, so the null list is never read.
            List<string> words = null;

            if (ignoreShortWords)
            {
                words = new List<string>();
                words.Add("a");
                words.Add("is");
                words.Add("was");
                words.Add("the");
            }

            // Splitting on single spaces yields an empty token for each extra space, and each
            // empty token re-adds one space, so inner runs of spaces keep their length.
            string[] tokens = input.Split(' ');
            StringBuilder sb = new StringBuilder(input.Length);

            foreach (string token in tokens)
            {
                // The short-word test compares text, not position, so a later token equal to the
                // first word is capitalised too; matching short words are appended in their
                // original casing.
                if (token.Length == 0)
                    sb.Append(' ');
                else if (ignoreShortWords && token != tokens[0] && words.Contains(token.ToLower()))
                    sb.Append(token + ' ');
                else
                {
                    // For example "the cat is here" becomes "The Cat is Here": the first word is
                    // always capitalised, and the rest of every capitalised word is lowercased.
                    sb.Append(token[0].ToString().ToUpper());
                    sb.Append(token.Substring(1).ToLower());
                    sb.Append(' ');
                }
            }

            // Trim removes the space added after the last token and any spaces from leading empty
            // tokens.
            return sb.ToString().Trim();
        }

        /// <summary>
        /// Single spaces interwords one or more spaces
        /// </summary>
        /// <param name="input"></param>
        /// <returns></returns>
        public static string TrimIntraWords(string input)
        {
            if (string.IsNullOrEmpty(input))
                return input;

            // Any whitespace run, including tabs and line breaks, becomes one space; leading and
            // trailing whitespace is collapsed but not removed.
            Regex regEx = new Regex(@"[\s]+");
            return regEx.Replace(input, " ");
        }

        /// <summary>
        /// Converts Carriage return and Linefeed pairs into HTML breaks.
        /// </summary>
        /// <param name="input">Input string to convert</param>
        /// <returns>returns an HTML string</returns>
        public static string NewLineToBreak(string input)
        {
            if (string.IsNullOrEmpty(input))
                return input;

            // A whole run of CR and LF characters becomes a single break, so "a\r\n\r\nb" gives
            // "a<br />b" and blank lines are not kept.
            Regex regEx = new Regex(@"[\n\r]+");

            return regEx.Replace(input, "<br />");
        }

        /// <summary>
        /// Attempts to wrap text and doesn't break words
        /// </summary>
        /// <param name="str">text to wrap</param>
        /// <param name="maxLength">Number of characters before wrapping. You can pass 0 to not wrap</param>
        /// <returns></returns>
        public static string WordWrap(string str, int maxLength) => WordWrap(str, maxLength, "");

        /// <summary>
        /// Attempts to wrap text and doesn't break words
        /// </summary>
        /// <param name="str">text to wrap</param>
        /// <param name="maxLength">Number of characters before wrapping. You can pass 0 to not wrap</param>
        /// <returns></returns>
        public static string WordWrap(string str, int maxLength, string prefix)
        {
            // Null or empty input yields an empty string, not null.
            if (string.IsNullOrEmpty(str))
                return "";

            // A non-positive width turns wrapping off, and the prefix is then added once in front.
            if (maxLength <= 0) return prefix + str;

            List<string> lines = new List<string>();
            // Only '\n' splits lines; the Trim below removes a leftover '\r' along with
            // surrounding spaces.
            foreach (string l in str.Split("\n".ToCharArray()))
            {
                string restOfLine = l.Trim();
                do
                {
                    // The available width leaves room for the prefix; the remainder is trimmed and
                    // wrapped again until nothing is left, so "hello world foo" at width 8 gives
                    // the lines "hello", "world" and "foo".
                    string line = GetLine(restOfLine, maxLength - prefix.Length);
                    lines.Add(line);
                    restOfLine = restOfLine.Substring(line.Length).Trim();
                } while (restOfLine.Length > 0);
            }
            // Lines are joined with a newline plus the prefix, so the prefix appears before every
            // line except the first.
            return string.Join(Environment.NewLine + prefix, lines.ToArray());
        }

        /// <summary>
        /// Returns the leading part of str that fits into maxLength, breaking at the last
        /// whitespace at or before index maxLength; that index exists because str is longer than
        /// maxLength past the first check.
        /// </summary>
        private static string GetLine(string str, int maxLength)
        {
            if (str.Length <= maxLength)
                return str;

            for (int i = maxLength; i >= 0; i--)
            {
                // The whitespace itself is left out, and TrimEnd with an empty array removes any
                // other trailing whitespace.
                if (Char.IsWhiteSpace(str[i]))
                    return str.Substring(0, i).TrimEnd(new char[0]);
            }
            // With no whitespace to break at, a word longer than the width is cut hard at
            // maxLength.
            return str.Substring(0, maxLength);
        }


        /// <summary>
        /// Replaces all occurrences of a string, optionally case insensitive.
        /// </summary>
        /// <param name="sourceString">Source string to do replacements on</param>
        /// <param name="oldValue">Old value to replace - 'hello'</param>
        /// <param name="newValue">New Value to replace with - 'HELLO'</param>
        /// <param name="isCaseSensitive">Whether the replacement is case sensitive or not</param>
        /// <returns>updated string</returns>
        public static string ReplaceString(string sourceString, string oldValue, string newValue, bool isCaseSensitive)
        {
            // oldValue is escaped so it matches literally, but newValue is still a regex
            // replacement string, so $ sequences in it are expanded.
            return Regex.Replace(
                sourceString,
                Regex.Escape(oldValue),
                newValue,
                isCaseSensitive ? RegexOptions.None : RegexOptions.IgnoreCase
                );
        }


        /// <summary>
        /// Replaces non Alpha numeric chracters with the specified character
        /// </summary>
        /// <param name="sourceString">The string to replace the string in</param>
        /// <param name="replaceWith">the string to replace non-alphanumeric strings with</param>
        /// <returns></returns>
        public static string ReplaceNonAlphaNumericChars(string sourceString, string replaceWith)
        {
            // ASCII letters, digits, space and hyphen are kept, and each other character,
            // including accented letters, is replaced on its own, so "a.b!" with "_" becomes
            // "a_b_".
            Regex regEx = new Regex("[^a-zA-Z0-9 -]");
            return regEx.Replace(sourceString, replaceWith); ;
        }


        /// <summary>
        /// Parses and replaces embedded placeholders in a string of the format of:
        /// 'Hello #id#. Welcome to #entry#!'
        /// 
        /// The segments between # # are parsed into variable names and then replaced with values from 
        /// the passed in Dictionary
        /// Variable are passed in as a Dictionary of key value pairs where the key is the
        /// variable name and the value its value.
        /// </summary>
        /// <param name="strExpr">String to replace values in - embedded #var# are replaced.</param>
        /// <param name="variables">Dictionary object of key value pairs</param>
        /// <param name="placeholderRegEx">Optionally you can override the placeholder regex that is matched against replacements.
        /// By default # # is used but if you're generating code why not use something more unique.
        /// </param>
        public static string ReplacePlaceholders(string strExpr, Dictionary<string, string> variables, string placeholderRegEx = @"#(\w+)#")
        {
            // The pattern's first capture group must hold the variable name, as \w+ does in the
            // default #(\w+)#.
            Regex regEx = new Regex(placeholderRegEx,
                        RegexOptions.Compiled);

            bool foundMatch = false;

            int i = 0;
            // Replacement repeats so that values which contain placeholders themselves get
            // expanded: with a = "#b#" and b = "x", "#a#" becomes "#b#" on the first pass and "x"
            // on the second.
            do
            {
                foundMatch = false;

                strExpr = regEx.Replace(strExpr,
                   (match) =>
                   {
                       string value;
                       if (variables.TryGetValue(match.Groups[1].Value, out value))
                       {
                           foundMatch = true;
                           return value;
                       }
                       // Unknown names are left in the text as they were.
                       return match.Value;
                   });


                var testMatch = regEx.Match(strExpr);
                // Another pass runs only if this pass replaced something and a placeholder still
                // remains, so text left with only unknown placeholders ends the loop.
                foundMatch = testMatch.Success && foundMatch;
                i++;
                // More than 100 passes means values keep producing placeholders, as when a maps to
                // "#a#", and the loop stops with an exception.
                if (i > 100)
                    throw new Exception("Probably circular dependency detected while replacing string placeholder (alias): " + testMatch.Value);
            } while (foundMatch);


            return strExpr;
        }

        /// <summary>
        /// Converts a Hex string into a byte array
        /// </summary>
        /// <param name="hexString">Hex String (like 343934AF01)</param>
        /// <returns>Binary Value as Byte Array</returns>
        public static byte[] FromHexString(this string hexString)
        {
            // clean up any [0x] or 0x or x ahead of the string
            if (hexString.StartsWith(@"[0x]")) hexString = hexString.Substring(4);
            // The prefix checks are case-sensitive, so "0X" is not stripped.
            if (hexString.StartsWith(@"0x")) hexString = hexString.Substring(2);
            if (hexString.StartsWith(@"x")) hexString = hexString.Substring(1);
            // Dashes as in "1A-2B" and all whitespace are removed, so "0x1A-2B" becomes "1A2B".
            if (hexString.Contains(@"-")) hexString = hexString.Replace(@"-", @"");
            hexString = Regex.Replace(hexString, @"\s", @"");

            // Integer division drops an odd last digit: "ABC" yields one byte, 0xAB.
            byte[] data = new byte[hexString.Length / 2];
            for (int index = 0; index < data.Length; index++)
            {
                string byteValue = hexString.Substring(index * 2, 2);
                // Convert.ToByte with base 16 accepts either case and throws FormatException for a
                // pair that is not hex.
                data[index] = Convert.ToByte(byteValue, 16);
            }
            return data;
        }

        /// <summary>
        /// Converts a byte array to a hex string
        /// </summary>
        /// <param name="bytes">Input array of bytes</param>
        /// <returns>Hex String</returns>
        public static string ToHexString(byte[] bytes)
        {
            var sb = new StringBuilder();
            foreach (var item in bytes)
            {
                // Produces uppercase two-digit pairs that FromHexString reads back: {0x1A, 0x2B}
                // gives "1A2B".
                sb.Append(item.ToString("X2"));
            }

            return sb.ToString();
        }

        /// <summary>
        /// Helper method that checks a string for binary content BEFORE you attempt to create
        /// a string
        /// </summary>
        /// <param name="bytes"></param>
        /// <returns></returns>
        public static string ByteArrayToAsciiString(byte[] bytes, bool bIncludeNewLinesAndTabs = false, char replacWith = '.')
        {
            var sb = new StringBuilder();
            foreach (var item in bytes)
            {
                // Printable ASCII from 32 through 126 is kept; tab (9), LF (10) and CR (13) are
                // kept only when requested, and every other byte, including all values above 127,
                // becomes the replacement char.
                if ((item >= 32 && item <= 126) || (bIncludeNewLinesAndTabs && (item == 9 || item == 10 || item == 13)))
                    sb.Append((char)item);
                else
                    sb.Append(replacWith);
            }
            return sb.ToString();
        }


        /// <summary>
        /// Converts a string into an HEX representation string.
        /// </summary>
        /// <returns>HEX String</returns>
        public static string ToHexString(string str) => ToHexString(Encoding.Unicode.GetBytes(str));




        /// <summary>
        /// Replaces invalid filename characters with safe replacements. Useful for
        /// filenames and also URLs
        /// </summary>
        /// <param name="fname"></param>
        /// <param name="replaceWith"></param>
        /// <returns></returns>
        public static string ReplaceInvalidFileNameChars(string fname, string replaceWith = " ")
        {
            StringBuilder sb = new StringBuilder(fname);
            // Every character from Path.GetInvalidFileNameChars is replaced wherever it appears; a
            // multi-character replaceWith makes the result longer than the input.
            foreach (char fchar in Path.GetInvalidFileNameChars())
            {
                sb.Replace(fchar.ToString(), replaceWith);
            }
            return sb.ToString();
        }



        /// <summary>
        /// String compare function that handles 'natural' sorting as desktop windows does it
        /// so that 1, 11, 2 and 100, 10, 20 are sorted naturally as you'd expect them.
        /// </summary>
        /// <param name="strA"></param>
        /// <param name="strB"></param>
        /// <returns></returns>
        public static int CompareNaturalOrder(string strA, string strB, StringComparison comparisionType)
        {
            int lenA = strA.Length;
            int lenB = strB.Length;

            int same = 0;
            // The shared prefix is compared ordinally, whatever comparisionType says.
            while (same < lenA && same < lenB && strA[same] == strB[same])
                ++same;
            // Step back to the start of any digit run that the shared prefix ends inside.
            while (same > 0 && Char.IsDigit(strA[same - 1]))
                --same;

            // starts after the common string
            int offA = same;
            int offB = same;

            // Measure the digit run in each string, starting where the compared part begins.
            while (offA < lenA && Char.IsDigit(strA[offA]))
                ++offA;
            while (offB < lenB && Char.IsDigit(strB[offB]))
                ++offB;

            // both continue with digits, which we have to compare as numbers
            long numA;
            long numB;
            // Only when both strings continue with digits are those runs compared as numbers:
            // "file2" and "file10" share "file", then 2 < 10 gives -1; digits inside the prefix
            // are included, so "12" and "13" compare 12 with 13, and a run too long
            // for long fails TryParse and falls through.
            if (offA > same && offB > same &&
                long.TryParse(strA.Substring(same, offA - same), out numA) &&
                long.TryParse(strB.Substring(same, offB - same), out numB))
            {
                if (numA < numB) return -1;
                // When the numbers are equal, as with "a01" and "a1", neither branch returns and
                // the whole strings are compared with comparisionType.
                if (numA > numB) return 1;
            }

            // no numeric sequence or same number, compare normally
            return string.Compare(strA, strB, comparisionType);
        }


        /// <summary>
        /// Takes a source string and escapes quotes (" and ') by pre-pending a backslash
        /// to the string.
        /// </summary>
        /// <param name="source">Source string to be escaped</param>
        /// <returns>Escaped string</returns>
        public static string EscapeQuotes(string source)
        {
            var sb = new StringBuilder(source);
            // Only quote characters get a backslash; unlike ToEscapedCSharpLiteral, existing
            // backslashes are not doubled.
            sb.Replace(@"""", @"\""");
            sb.Replace("'", @"\'");
            return sb.ToString();
        }


        /// <summary>
        /// Splits a string on a set of delimiter characters and returns a collection
        /// that includes the delimiter values.
        /// </summary>
        /// <param name="s"></param>
        /// <param name="delimiters"></param>
        public static IList<string> SplitAndKeepDelimiters(string s, params char[] delimiters)
        {
            var tokenList = new List<string>();
            // Null or empty input gives an empty list.
            if (!string.IsNullOrEmpty(s))
            {
                int currIndex = 0;
                do
                {
                    // Each pass finds the next delimiter at or after currIndex, so "a,b;c" split
                    // on ',' and ';' yields a, ',', b, ';', c.
                    int index = s.IndexOfAny(delimiters, currIndex);
                    if (index < 0)
                    {
                        tokenList.Add(s.Substring(currIndex, s.Length - currIndex));
                        break;
                    }
                    // A text token is added only when it is not empty, so "a,,b" produces two
                    // delimiter tokens and no empty string between them.
                    if (index > currIndex)
                    {
                        tokenList.Add(s.Substring(currIndex, index - currIndex));
                    }
                    tokenList.Add(new string(s[index], 1));
                    // A trailing delimiter ends the loop with currIndex equal to the length, so no
                    // empty token follows it.
                    currIndex = index + 1;
                } while (currIndex < s.Length);
            }
            return tokenList;
        }

        /// <summary>
        /// Removes all whitespace in a string.
        /// </summary>
        /// <param name="s">The string to remove whitespaces from.</param>
        public static string RemoveAllWhiteSpace(string s)
        {
            if (string.IsNullOrEmpty(s)) return s;
            StringBuilder sb = new StringBuilder(s.Length);
            for (int j = 0; j < s.Length; j++)
            {
                char ch = s[j];
                // char.IsWhiteSpace covers tabs, line breaks and Unicode spaces as well as
                // ordinary spaces.
                if (!char.IsWhiteSpace(ch))
                {
                    sb.Append(ch);
                }
            }

            return sb.ToString();
        }

        /// <summary>
        /// Removes all occurences of the specified chars from a string.
        /// </summary>
        /// <param name="s">The string to remove chars from.</param>
        /// <param name="chars">Array of the chars to remove.</param>
        public static string RemoveChars(string s, char[] chars)
        {
            if (string.IsNullOrEmpty(s))
                return s;

            StringBuilder sb = new StringBuilder(s.Length);
            for (int j = 0; j < s.Length; j++)
            {
                bool charMatches = false;
                char ch = s[j];
                // Linear scan of the char list for each input character; an empty list keeps every
                // character.
                for (int i = 0; i < chars.Length; i++)
                {
                    if (chars[i] == ch)
                    {
                        charMatches = true;
                        break;
                    }
                }
                if (charMatches == false)
                {
                    sb.Append(ch);
                }
            }

            return sb.ToString();
        }



        /// <summary>
        /// Shortens value to at most maxlength characters before an optional "..." and prefers to
        /// end at a word or punctuation boundary; null and empty input both give string.Empty.
        /// </summary>
        public static string TruncateForDisplay(string value, int maxlength, bool addEllipsis = true)
        {
            if (string.IsNullOrEmpty(value))
                return string.Empty;

            var result = value;

            // The ellipsis is added after the cut, so the returned text can be up to three
            // characters longer than maxlength.
            if (value.Length > maxlength)
            {
                var s = value.Substring(0, maxlength);
                // Break points are tried in a fixed order, last space, then comma, period,
                // semicolon and hyphen, each only if found after position 0, and the break
                // character itself is dropped: "Hello wonderful world" with 12 keeps "Hello
                // wonder", cuts at the space and returns "Hello...".
                if (s.LastIndexOf(' ') > 0)
                    result = s.Substring(0, s.LastIndexOf(' ')) + (addEllipsis ? "..." : "");
                else if (s.LastIndexOf(',') > 0)
                    result = s.Substring(0, s.LastIndexOf(',')) + (addEllipsis ? "..." : "");
                else if (s.LastIndexOf('.') > 0)
                    result = s.Substring(0, s.LastIndexOf('.')) + (addEllipsis ? "..." : "");
                else if (s.LastIndexOf(';') > 0)
                    result = s.Substring(0, s.LastIndexOf(';')) + (addEllipsis ? "..." : "");
                else if (s.LastIndexOf('-') > 0)
                    result = s.Substring(0, s.LastIndexOf('-')) + (addEllipsis ? "..." : "");
                else
                    result = s + (addEllipsis ? "..." : "");
            }

            return result;
        }


    }
}
