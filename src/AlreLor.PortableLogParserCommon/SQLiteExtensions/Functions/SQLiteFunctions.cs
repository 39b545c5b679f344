/*
 * Supplies scalar SQL functions for SQLite: path handling over System.IO.Path, date parsing and
 * formatting, a blank-string test, and delimiter-based token and prefix extraction. Each class
 * carries a SQLiteFunctionAttribute giving its SQL name and argument count, and
 * Helpers.BindAllFunction finds and binds these classes by that attribute. Where one SQL name
 * takes several argument counts, a subclass registers the extra count and delegates to its base
 * Invoke, which reads missing trailing arguments as null through Helpers. Most functions wrap
 * their work in a catch-all, so a bad input becomes SQL NULL (or false) instead of a query error.
 */
using System;
using System.Collections.Generic;
using System.Data.SQLite;

namespace AlreLor.PortableLogParser.Common.SQLiteExtensions.Functions
{
    // http://msdn.microsoft.com/en-us/library/system.io.path_functions(v=VS.80).aspx
    #region string-path Functions
    // Returns the directory information for the specified path string
    [SQLiteFunctionAttribute(Name = "EXTRACT_PATH", Arguments = 1, FuncType = FunctionType.Scalar)]
    class EXTRACT_PATH : SQLiteFunction
    {       
        /// <summary>
        /// Returns the directory part of the path, with one trailing directory separator removed;
        /// blank input gives null.
        /// </summary>
        public override object Invoke(object[] args)
        {
            try
            {
                if (args == null || args.Length == 0)
                    return null;

                var fileName = Helpers.GetStringArgument(args, 0);
                if (string.IsNullOrWhiteSpace(fileName))
                    return null;

                var folder = System.IO.Path.GetDirectoryName(fileName);

                // Trims a final separator so results never end with one, which keeps later
                // PATH_COMBINE calls and string comparisons consistent.
                if (folder.Length > 0 && folder[folder.Length - 1] == System.IO.Path.DirectorySeparatorChar)
                    return folder.Substring(0, folder.Length - 1);
                return folder;
            }
            catch{ /*NOP*/ }
            // Reached after any exception, including when GetDirectoryName returns null for a root
            // path and the Length check throws.
            return null;
        }
    } 

    // Returns the file name and extension of the specified path string.
    [SQLiteFunctionAttribute(Name = "EXTRACT_FILENAME", Arguments = 1, FuncType = FunctionType.Scalar)]
    class EXTRACT_FILENAME : SQLiteFunction
    {
        public override object Invoke(object[] args)
        {
            try
            {
                if (args == null || args.Length == 0)
                    return null;

                var fileName = Helpers.GetStringArgument(args, 0);
                if (string.IsNullOrWhiteSpace(fileName))
                    return null;

                return System.IO.Path.GetFileName(fileName);
            }
            catch { /*NOP*/ }
            return null;
        }
    }

    //Returns the absolute path for the specified path string.
    [SQLiteFunctionAttribute(Name = "TO_ABSOULTE_PATH", Arguments = 1, FuncType = FunctionType.Scalar)]
    class TO_ABSOULTE_PATH : SQLiteFunction
    {
        public override object Invoke(object[] args)
        {
            try
            {
                if (args == null || args.Length == 0)
                    return null;

                var fileName = Helpers.GetStringArgument(args, 0);
                if (string.IsNullOrWhiteSpace(fileName))
                    return null;

                return System.IO.Path.GetFullPath(fileName);
            }
            catch { /*NOP*/ }
            return null;
        }
    }

    // Returns the extension of the specified path string.
    [SQLiteFunctionAttribute(Name = "EXTRACT_EXTENSION", Arguments = 1, FuncType = FunctionType.Scalar)]
    class EXTRACT_EXTENSION : SQLiteFunction
    {
        public override object Invoke(object[] args)
        {
            try
            {
                if (args == null || args.Length == 0)
                    return null;

                var fileName = Helpers.GetStringArgument(args, 0);
                if (string.IsNullOrWhiteSpace(fileName))
                    return null;

                var extension = System.IO.Path.GetExtension(fileName);

                // GetExtension returns the dot as part of the result, as in ".log"; this drops it
                // so "a.log" yields "log", while a name with no extension yields the empty string.
                if (extension.Length > 0 && extension[0] == '.')
                    return extension.Substring(1);

                return extension;
            }
            catch { /*NOP*/ }
            return null; 
        }
    }

    // Combines two strings into a path.
    [SQLiteFunctionAttribute(Name = "PATH_COMBINE", Arguments = 2, FuncType = FunctionType.Scalar)]
    class PATH_COMBINE : SQLiteFunction
    {
        public override object Invoke(object[] args)
        {
            try
            {
                // Both parts are required; a blank folder or file name gives null instead of
                // returning the other part alone.
                if (args == null || args.Length == 0)
                    return null;

                var folder = Helpers.GetStringArgument(args, 0);
                if (string.IsNullOrWhiteSpace(folder))
                    return null;

                var file = Helpers.GetStringArgument(args, 1);
                if (string.IsNullOrWhiteSpace(file))
                    return null;

                return System.IO.Path.Combine(folder, file);
            }
            catch { /*NOP*/ }
            return null;
        }
    }

    // Changes the extension of a path string.
    [SQLiteFunctionAttribute(Name = "PATH_CHANGE_EXTENSION", Arguments = 2, FuncType = FunctionType.Scalar)]
    class PATH_CHANGE_EXTENSION : SQLiteFunction
    {
        public override object Invoke(object[] args)
        {
            try
            {
                if (args == null || args.Length == 0)
                    return null;

                var path = Helpers.GetStringArgument(args, 0);
                if (string.IsNullOrWhiteSpace(path))
                    return null;

                var ext = Helpers.GetStringArgument(args, 1);
                if (string.IsNullOrWhiteSpace(ext))
                    return null;

                // ChangeExtension accepts the extension with or without a leading dot, so "log"
                // and ".log" both turn "a.txt" into "a.log".
                return System.IO.Path.ChangeExtension(path, ext);
            }
            catch { /*NOP*/ }
            return null;
        }
    }

    // Returns a value that indicates whether the specified path string contains an absolute or relative path.
    [SQLiteFunctionAttribute(Name = "PATH_IS_ROOTED", Arguments = 1, FuncType = FunctionType.Scalar)]
    class PATH_IS_ROOTED : SQLiteFunction
    {
        public override object Invoke(object[] args)
        {
            try
            {
                if (args == null || args.Length == 0)
                    return null;

                var path = Helpers.GetStringArgument(args, 0);
                // Unlike the other path functions, blank input and failures give false rather than
                // null, so the result is always boolean when arguments are present.
                if (string.IsNullOrWhiteSpace(path))
                    return false;

                return System.IO.Path.IsPathRooted(path);
            }
            catch { /*NOP*/ }
            return false;
        }
    }
    #endregion

    #region DateTime functions

    /// <summary>
    /// Parses any date supported by System.DateTime
    /// </summary>
    [SQLiteFunctionAttribute(Name = "Dt_Parse",
        Arguments = 2,
        FuncType = FunctionType.Scalar)]
    class Dt_Parse : SQLiteFunction
    {
        /// <summary>
        /// The optional second argument names a culture; when it is blank or absent, parsing uses
        /// the current culture, and an unknown culture name throws inside the try, so the result is
        /// null.
        /// </summary>
        public override object Invoke(object[] args)
        {
            try
            {
                if (args == null || args.Length == 0)
                    return null;

                var input = Helpers.GetStringArgument(args, 0);
                // SQL NULL arrives as DBNull, which Convert.ToString turns into an empty string,
                // so it reaches TryParse and fails there, giving null.
                if (input == null)
                    return null;

                var cultureStr = Helpers.GetStringArgument(args, 1);
                var culture = System.Globalization.CultureInfo.CurrentCulture;
                if (!string.IsNullOrWhiteSpace(cultureStr))
                    culture = System.Globalization.CultureInfo.GetCultureInfo(cultureStr);

                DateTime ret;
                if (DateTime.TryParse(input, culture, System.Globalization.DateTimeStyles.AllowWhiteSpaces, out ret))
                    return ret;
            }
            catch { /*NOP*/ }
            return null;
        }
    }

    /// <summary>
    /// Registers the one-argument form; Helpers.GetStringArgument returns null for the missing
    /// culture index, so the base falls back to the current culture.
    /// </summary>
    [SQLiteFunctionAttribute(Name = "Dt_Parse",
        Arguments = 1,
        FuncType = FunctionType.Scalar)]
    class Dt_Parse2 : Dt_Parse
    {
        public override object Invoke(object[] args)
        {
            return base.Invoke(args);
        }
    }

    /// <summary>
    /// Parses a string using the given format, or any supported date when no format is given
    /// </summary>
    [SQLiteFunctionAttribute(Name = "Dt_ParseExact",
        Arguments = 3,
        FuncType = FunctionType.Scalar)]
    class Dt_ParseExact : SQLiteFunction
    {
        /// <summary>
        /// With a blank or missing format this behaves like Dt_Parse; otherwise the input must
        /// match the format exactly, with whitespace allowed, as "dd/MM/yyyy" accepts "25/12/2020"
        /// and rejects "2020-12-25".
        /// </summary>
        public override object Invoke(object[] args)
        {
            try
            {
                if (args == null || args.Length == 0)
                    return null;

                var input = Helpers.GetStringArgument(args, 0);
                if (input == null)
                    return null;

                var format = Helpers.GetStringArgument(args, 1);
                var cultureStr = Helpers.GetStringArgument(args, 2);
                var culture = System.Globalization.CultureInfo.CurrentCulture;
                if (!string.IsNullOrWhiteSpace(cultureStr))
                    culture = System.Globalization.CultureInfo.GetCultureInfo(cultureStr);

                DateTime ret;
                if (string.IsNullOrWhiteSpace(format))
                {
                    if (DateTime.TryParse(input, culture, System.Globalization.DateTimeStyles.AllowWhiteSpaces, out ret))
                        return ret;
                }
                else if (DateTime.TryParseExact(input, format, culture, System.Globalization.DateTimeStyles.AllowWhiteSpaces, out ret))
                    return ret;
            }
            catch { /*NOP*/ }
            return null;
        }
    }
    /// <summary>
    /// Two-argument form: input and format, using the current culture.
    /// </summary>
    [SQLiteFunctionAttribute(Name = "Dt_ParseExact",
        Arguments = 2,
        FuncType = FunctionType.Scalar)]
    class Dt_ParseExact2 : Dt_ParseExact
    {
        public override object Invoke(object[] args)
        {
            return base.Invoke(args);
        }
    }

    [SQLiteFunctionAttribute(Name = "Dt_ToString",
        Arguments = 3,
        FuncType = FunctionType.Scalar)]
    class Dt_ToString : SQLiteFunction
    {
        /// <summary>
        /// The first argument goes through Convert.ToDateTime, so a date stored as text is parsed
        /// first; a missing or empty format returns the library's readable form and skips the
        /// culture argument entirely.
        /// </summary>
        public override object Invoke(object[] args)
        {
            try
            {
                if (args == null || args.Length == 0)
                    return null;

                var date = Helpers.GetDateTimeArgument(args, 0);
                if (date == null)
                    return null;

                var format = Helpers.GetStringArgument(args, 1);
                if (string.IsNullOrEmpty(format))
                    return AlreLor.Utilities.GenericObjectSerializer.DateTimeToReadableString(date.Value); 
                
                var cultureStr = Helpers.GetStringArgument(args, 2);
                var culture = System.Globalization.CultureInfo.CurrentCulture;
                if (!string.IsNullOrWhiteSpace(cultureStr))
                    culture = System.Globalization.CultureInfo.GetCultureInfo(cultureStr);

                // An invalid format string throws FormatException, which the catch turns into
                // null.
                return date.Value.ToString(format, culture);
            }
            catch { /*NOP*/ }
            return null;
        }
    }
    /// <summary>
    /// Registers the two-argument form (date and format) and the one-argument form below (date
    /// only), each delegating to the three-argument code.
    /// </summary>
    [SQLiteFunctionAttribute(Name = "Dt_ToString",
        Arguments = 2,
        FuncType = FunctionType.Scalar)]
    class Dt_ToString2 : Dt_ToString
    {
        public override object Invoke(object[] args)
        {
            return base.Invoke(args);
        }
    }
    [SQLiteFunctionAttribute(Name = "Dt_ToString",
        Arguments = 1,
        FuncType = FunctionType.Scalar)]
    class Dt_ToString3 : Dt_ToString
    {
        public override object Invoke(object[] args)
        {
            return base.Invoke(args);
        }
    }
    #endregion

    #region string
    [SQLiteFunctionAttribute(Name = "Is_Null_Or_Whitespace", Arguments = 1, FuncType = FunctionType.Scalar)]
    public class Is_Null_Or_Whitespace : SQLiteFunction
    {
        public override object Invoke(object[] args)
        {
            if (args == null || args.Length == 0)
                return true;

            // DBNull and null both become an empty string here, so SQL NULL, "" and "   " all give
            // true.
            return string.IsNullOrWhiteSpace(Convert.ToString(args[0]));
        }
    }
    #endregion

    #region String Split
    //EXTRACT_TOKEN(s [, i, del])
    [SQLiteFunctionAttribute(Name = "EXTRACT_TOKEN", Arguments = 3, FuncType = FunctionType.Scalar)]
    public class EXTRACT_TOKEN : SQLiteFunction
    {
        /// <summary>
        /// Splits the string on a delimiter (a comma when none is given) and returns the n-th
        /// token, counting from 0, or from the end when n is negative (-1 is the last); empty
        /// tokens and out-of-range indexes give null, and an empty delimiter returns the whole
        /// string.
        /// </summary>
        public override object Invoke(object[] args)
        {
            if (args == null || args.Length == 0)
                return null;

            var value = Helpers.GetStringArgument(args, 0);
            if (string.IsNullOrEmpty(value))
                return null;
            if (args[1] == null || args[1] is DBNull)
                return null;

            var n = Convert.ToInt32(args[1]);
            var delim = args.Length < 3 ? "," : Convert.ToString(args[2]);
            if (string.IsNullOrEmpty(delim))
                return value;


            int tokenCount = 0;
            int delimLen = delim.Length;
            // delimPoints holds the start index of each token, beginning with 0 for the first;
            // each match adds the index just past the delimiter.
            var delimPoints = new List<int> { 0 };

            for (int i = 0; i < value.Length; i++)
            {
                // A cheap first-character test runs before the full ordinal compare, and the
                // length check stops a multi-character delimiter from being matched past the end
                // of the string.
                if (value[i] == delim[0] &&
                    delimLen <= value.Length - i)
                {
                    if (delimLen == 1 || string.CompareOrdinal(value, i, delim, 0, delimLen) == 0)
                    {
                        //extract token
                        if (n >= 0 && n == tokenCount)
                        {
                            // A non-negative index is answered as soon as its closing delimiter is
                            // found: for "a,b,c" and n=1 the second comma at 3 gives Substring(2,
                            // 1) = "b".
                            var token = value.Substring(delimPoints[tokenCount], i - delimPoints[tokenCount]);
                            return string.IsNullOrEmpty(token) ? null : token;
                        }

                        tokenCount++;
                        delimPoints.Add(i + delimLen);

                        // Skips the rest of the delimiter so overlapping matches are not counted;
                        // with "::" on "a:::b" the tokens are "a" and ":b".
                        i += delimLen - 1;
                    }
                }
            }

            // Didn't find the pattern, return entire string
            if (tokenCount == 0)
            {
                // With no delimiter present, the whole string is the only token, so only index 0
                // or -1 returns it.
                if (n != 0 && n != -1)
                    return null;
                return value;
            }

            //handle negative i
            int tokenI = n < 0 ? tokenCount + n + 1 : n;
            // Negative indexes count from the end: for "a,b,c" tokenCount is 2, so n=-1 becomes 2
            // and n=-3 becomes 0, while n=-4 becomes -1 and gives null.
            if (tokenI < 0 || tokenI > tokenCount)
                return null;

            int start = tokenI > 0 ? delimPoints[tokenI] : 0;
            // The last token runs to the end of the string; any other token ends where the next
            // token's start minus the delimiter length lies, so for "a,b,c" and index 0 the end is
            // 2-1=1, giving "a".
            int end = (tokenI == tokenCount) ? value.Length : delimPoints[tokenI + 1] - delimLen;

            if (start == end)
                return null;
            return value.Substring(start, end - start);
        }
    }
    /// <summary>
    /// Two-argument form: string and index, with the delimiter defaulting to a comma because
    /// args.Length is below 3.
    /// </summary>
    [SQLiteFunctionAttribute(Name = "EXTRACT_TOKEN", Arguments = 2, FuncType = FunctionType.Scalar)]
    public class EXTRACT_TOKEN2 : EXTRACT_TOKEN 
    {
        public override object Invoke(object[] args)
        {
            return base.Invoke(args);
        }
    }

    [SQLiteFunctionAttribute(Name = "EXTRACT_PREFIX", Arguments = 3, FuncType = FunctionType.Scalar)]
    public class EXTRACT_PREFIX : SQLiteFunction
    {
        /// <summary>
        /// Returns everything before the delimiter that ends token n, so for "a,b,c" n=0 gives "a",
        /// n=1 gives "a,b", and n=-2 also gives "a,b"; an index at or past the last token returns
        /// the whole string.
        /// </summary>
        public override object Invoke(object[] args)
        {
            if (args == null || args.Length == 0)
                return null;

            var value = Convert.ToString(args[0]);
            if (string.IsNullOrEmpty(value))
                return null;
            if (args[1] == null || args[1] is DBNull)
                return null;

            var n = Convert.ToInt32(args[1]);
            var delim = args.Length < 3 ? "," : Convert.ToString(args[2]);
            if (string.IsNullOrEmpty(delim))
                return value;

            int tokenCount = 0;
            int delimLen = delim.Length;
            var delimPoints = new List<int> { 0 };

            for (int i = 0; i < value.Length; i++)
            {
                if (value[i] == delim[0] &&
                    delimLen <= value.Length - i)
                {
                    if (delimLen == 1 || string.CompareOrdinal(value, i, delim, 0, delimLen) == 0)
                    {
                        //extract token
                        if (n >= 0 && n == tokenCount)
                        {
                            // Stops at the delimiter that closes token n; when that delimiter is
                            // at index 0 the prefix is empty and the result is null.
                            var token = value.Substring(0, i);
                            return string.IsNullOrEmpty(token) ? null : token;
                        }

                        tokenCount++;
                        delimPoints.Add(i + delimLen);

                        i += delimLen - 1;
                    }
                }
            }

            // Didn't find the pattern, return entire string
            if (tokenCount == 0)
                return value;

            //handle negative i
            int tokenI = n < 0 ? tokenCount + n + 1 : n;
            // A negative index that reaches before the first token gives null, while the last
            // token or any later index yields the full string.
            if (tokenI < 0)
                return null;
            else if (tokenI >= tokenCount)
                return value;

            // The prefix ends just before the delimiter that follows token tokenI: for "a,b,c" and
            // n=-2, tokenI is 1 and the end is 4-1=3, giving "a,b".
            int end = delimPoints[tokenI + 1] - delimLen;
            if (end == 0)
                return null;

            var ret =  value.Substring(0, end);
            return string.IsNullOrEmpty(ret) ? null : ret;
        }
    }
    /// <summary>
    /// Registers the two-argument form of EXTRACT_PREFIX, with the delimiter defaulting to a comma.
    /// </summary>
    [SQLiteFunctionAttribute(Name = "EXTRACT_PREFIX", Arguments = 2, FuncType = FunctionType.Scalar)]
    public class EXTRACT_PREFIX2 : EXTRACT_PREFIX
    {
    }


    #endregion

}
