/*
 * Converts between plain strings and the text of C# literals. StringFromCSharpLiteral walks the
 * input with one hand-advanced index, copying ordinary characters and turning each backslash
 * escape into a single char. CharFromCSharpLiteral reuses it and insists on exactly one resulting
 * character. StringFromVerbatimLiteral handles the verbatim form, whose only escape is a doubled
 * quote. ToEscapedCSharpLiteral goes the other way, and every escape it emits is one the unescaper
 * accepts, so escaping and then unescaping returns the original text. Most malformed escapes are
 * reported as ArgumentException carrying the whole source string.
 */
using System.Text;
using System.Globalization;
using System;

namespace AlreLor.Utilities
{
    /// <summary>
    /// Provides parsing logic to figure out the string value of a C# style string as it
    /// appears in source code.  Reverses the effect of 
    /// Microsoft.CSharp.CSharpCodeGenerator.QuoteSnippetStringCStyle).
    /// </summary>
    public static class StringFromCSharp
    {
        /// <summary>
        /// Return the string given that it appears as a C# literal, Unescapes the string
        /// </summary>
        /// <param name="source">
        /// A string as it appears in C# source code, with all escape sequences 
        /// (e.g., "\t", "\x0009", and "\u0009") and without quotes.
        /// </param>
        /// <returns>
        /// The string value represented by source.
        /// </returns>
        public static string StringFromCSharpLiteral(this string source)
        {
            // Null and empty input are returned unchanged rather than rejected.
            if (string.IsNullOrEmpty(source))
                return source;

            // Capacity is the source length because every escape sequence shrinks to a single
            // char, so the result is never longer than the input.
            StringBuilder builder = new StringBuilder(source.Length);

            // The index is advanced by hand: each escape branch leaves p on the last character of
            // its sequence, and the shared increment at the bottom of the loop then steps past it.
            for (int p = 0; p < source.Length; )
            {
                char c = source[p];
                if (c == '\\')
                {
                    // Step onto the character after the backslash; a trailing lone backslash has
                    // nothing to escape and is rejected.
                    p++;
                    if (p >= source.Length)
                        throw new ArgumentException("Missing escape sequence in CSharp string: " + source);

                    // Each recognised escape letter replaces c with the character it stands for,
                    // so the value appended at the bottom of the loop is the unescaped char, not
                    // the letter.
                    switch (source[p])
                    {
                        case '\'':
                            c = '\'';
                            break;
                        case '"':
                            c = '"';
                            break;
                        case '\\':
                            c = '\\';
                            break;
                        case '0':
                            c = '\0';
                            break;
                        case 'a':
                            c = '\a';
                            break;
                        case 'b':
                            c = '\b';
                            break;
                        case 'f':
                            c = '\f';
                            break;
                        case 'n':
                            c = '\n';
                            break;
                        case 'r':
                            c = '\r';
                            break;
                        case 't':
                            c = '\t';
                            break;
                        case 'v':
                            c = '\v';
                            break;
                        case 'x':
                            // The \x form takes one to four hex digits and stops at the first
                            // non-hex character, so "\x41g" yields 'A' followed by 'g', while
                            // "\x41B" reads all three digits as 0x41B.
                            StringBuilder unicodeString = new StringBuilder(10);
                            p++;
                            if (p >= source.Length)
                                throw new ArgumentException("Missing escape sequence in CSharp string: " + source);
                            c = source[p];
                            // The nested checks read at most four digits; each level moves p
                            // forward only after a digit was accepted, so p ends just past the
                            // last digit taken.
                            if (
                                char.IsDigit(c)
                                || ((c >= 'a') && (c <= 'f'))
                                || ((c >= 'A') && (c <= 'F')))
                            {
                                unicodeString.Append(c);
                                p++;
                                if (p < source.Length)
                                {
                                    c = source[p];
                                    if (
                                        char.IsDigit(c)
                                        || ((c >= 'a') && (c <= 'f'))
                                        || ((c >= 'A') && (c <= 'F')))
                                    {
                                        unicodeString.Append(c);
                                        p++;
                                        if (p < source.Length)
                                        {
                                            c = source[p];
                                            if (
                                                char.IsDigit(c)
                                                || ((c >= 'a') && (c <= 'f'))
                                                || ((c >= 'A') && (c <= 'F')))
                                            {
                                                unicodeString.Append(c);
                                                p++;
                                                if (p < source.Length)
                                                {
                                                    c = source[p];
                                                    if (
                                                        char.IsDigit(c)
                                                        || ((c >= 'a') && (c <= 'f'))
                                                        || ((c >= 'A') && (c <= 'F')))
                                                    {
                                                        unicodeString.Append(c);
                                                        p++;
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                            // If no hex digit followed the x, the builder is empty and int.Parse
                            // throws FormatException, which is not turned into an
                            // ArgumentException here.
                            c = (char)int.Parse(unicodeString.ToString(), NumberStyles.HexNumber);
                            // Step back onto the last digit so the loop's own increment lands on
                            // the first character after the sequence.
                            p--;
                            break;
                        case 'u':
                            p++;
                            if ((p + 3) >= source.Length)
                                throw new ArgumentException("Unrecognized escape sequence in CSharp string: " + source);
                            try
                            {
                                // A FormatException from a non-hex character is a SystemException,
                                // so the catch below rethrows it as ArgumentException.
                                c = (char)uint.Parse(source.Substring(p, 4), NumberStyles.HexNumber);
                                // Advance to the fourth digit; the loop increment moves past it.
                                p += 3;
                            }
                            catch (SystemException)
                            {
                                throw new ArgumentException("Unrecognized escape sequence in CSharp string: " + source);
                            }
                            break;
                        // The \U form reads eight hex digits, but only values up to 0xFFFF fit in
                        // one char, so "\U00000041" gives 'A' and anything above that range is
                        // rejected.
                        case 'U':
                            p++;
                            if ((p + 7) >= source.Length)
                                throw new ArgumentException("Unrecognized escape sequence in CSharp string: " + source);
                            try
                            {
                                uint unicodeValue = uint.Parse(source.Substring(p, 8), NumberStyles.HexNumber);
                                // The ArgumentException thrown here also derives from
                                // SystemException, so the catch below intercepts it and throws a
                                // new one with the same message.
                                if (unicodeValue > 0xffff)
                                    throw new ArgumentException("Unrecognized escape sequence in CSharp string: " + source);
                                c = (char)unicodeValue;
                                // Advance to the eighth digit; the loop increment moves past it.
                                p += 7;
                            }
                            catch (SystemException)
                            {
                                throw new ArgumentException("Unrecognized escape sequence in CSharp string: " + source);
                            }
                            break;
                        // Any other character after a backslash is not recognised and throws.
                        default:
                            throw new ArgumentException("Unrecognized escape sequence in CSharp string: " + source);
                    }

                }
                // Reached both for plain characters and after an escape, so exactly one char is
                // appended per iteration.
                p++;
                builder.Append(c);
            }

            return builder.ToString();
        }

        /// <summary>
        /// Returns the C# verbatim string given the string literal, includes double double quotes ie: "text"
        /// </summary>
        /// <param name="source">
        /// A string as it appears in C# source code, with all escape sequences 
        /// (e.g., "\t", "\x0009", and "\u0009") and with only double double quotes
        /// ie: "text"
        /// </param>
        /// <returns>
        /// The string value represented by source.
        /// </returns>
        public static string StringFromVerbatimLiteral(string source)
        {
            // Unlike StringFromCSharpLiteral there is no null or empty guard, so null input throws
            // NullReferenceException at source.Length.
            StringBuilder builder = new StringBuilder(source.Length);

            for (int p = 0; p < source.Length; )
            {
                char c = source[p];
                // Inside a verbatim literal the only escape is a doubled quote, so the text say
                // ""hi"" becomes say "hi".
                if (c == '"')
                {
                    p++;
                    if (p >= source.Length)
                        throw new ArgumentException("Missing escape sequence in CSharp verbatim: " + source);

                    // The quote must be immediately followed by a second quote; a lone quote,
                    // including one at the very end, throws ArgumentException.
                    if (source[p] == '"')
                    {
                        c = '"';
                    }
                    else
                    {
                        throw new ArgumentException("Unrecognized escape sequence in CSharp verbatim string: " + source);
                    }

                }
                // When a pair was read, p sits on its second quote, so this step skips it and only
                // one quote is appended.
                p++;
                builder.Append(c);
            }

            return builder.ToString();
        }

        /// <summary>
        /// Return the char by unescaping a C#-style character literal as would
        /// appear in source code.  The string should not start or end with single
        /// quotes.
        /// 
        /// Reverses the effect of 
        /// Microsoft.CSharp.CSharpCodeGenerator.ToLiteralCSharpChar.
        /// </summary>
        /// <param name="source">
        /// A string as it appears in C# source code (e.g., "\t"), without
        /// the single quotes.
        /// </param>
        /// <returns>
        /// The character value represented by source.
        /// </returns>
        public static char CharFromCSharpLiteral(this string source)
        {
            // Empty or null input yields the null character instead of throwing.
            if (string.IsNullOrEmpty(source))
                return (char)0;

            // Reuses the string unescaper, so every escape form it accepts works here too, for
            // example "\t" or "\x41".
            string str = StringFromCSharpLiteral(source);

            // A literal that unescapes to zero or several chars, such as "ab", is not a single
            // char and is rejected.
            if (str.Length != 1)
                throw new ArgumentException("Invalid char literal in CSharp literal string: " + source);

            return str[0];
        }

        /// <summary>
        /// C# Escapes a string so it shows as a proper C# string.
        /// </summary>
        /// <param name="source">An unescaped C# string</param>
        /// <param name="quoted">Optionally the string can be quoted with double quotes</param>
        /// <returns>C# Escaped verbatim string</returns>
        public static string ToEscapedCSharpLiteral(this string source, bool quoted = false)
        {
            // Capacity allows for the two optional quotes; escapes can still grow the builder
            // beyond it.
            StringBuilder b = new StringBuilder(source.Length + 2);

            if (quoted)
                b.Append("\"");

            // Every escape emitted below is one StringFromCSharpLiteral understands, so passing
            // the unquoted result back through it restores the input.
            foreach (char c in source)
            {
                switch (c)
                {
                    // Single quotes are escaped too, so the output also works inside a char
                    // literal.
                    case '\'':
                        b.Append("\\'");
                        break;
                    case '\"':
                        b.Append("\\\"");
                        break;
                    case '\\':
                        b.Append("\\\\");
                        break;
                    case '\0':
                        b.Append("\\0");
                        break;
                    case '\a':
                        b.Append("\\a");
                        break;
                    case '\b':
                        b.Append("\\b");
                        break;
                    case '\f':
                        b.Append("\\f");
                        break;
                    case '\n':
                        b.Append("\\n");
                        break;
                    case '\r':
                        b.Append("\\r");
                        break;
                    case '\t':
                        b.Append("\\t");
                        break;
                    case '\v':
                        b.Append("\\v");
                        break;
                    default:
                        if (char.GetUnicodeCategory(c) == UnicodeCategory.Control)
                        {
                            b.Append("\\u");
                            b.Append(((ushort)c).ToString("x4"));
                        }
                        else
                        {
                            b.Append(c);
                        }
                        break;
                }
            }

            if (quoted)
                b.Append("\"");

            return b.ToString();
        }

    }
}
