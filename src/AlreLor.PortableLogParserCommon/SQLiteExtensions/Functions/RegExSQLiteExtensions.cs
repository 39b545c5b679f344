/*
 * Registers scalar SQL functions for masking text and for regex and grok matching, replacing,
 * group extraction, counting and splitting. Each regex function converts its arguments with
 * Convert.ToString and turns the pattern into a Regex through GrokRegExConfiguration.MakeRegex.
 * Each class keeps its own static, lazily created cache keyed by the pattern string. A pattern
 * that fails to build is cached as null, so later calls with it return NULL, or 0 for the count,
 * without retrying. Shorter-arity variants are subclasses registered under the same SQL name that
 * forward to the longer version.
 */
namespace AlreLor.PortableLogParser.Common.SQLiteExtensions.Functions
{
    using System;
    using System.Collections.Concurrent;
    using System.Data.SQLite;
    using AlreLor.TextUtils;
    using System.Text.RegularExpressions;

    [SQLiteFunction(Name = "MASK_SENSITIVE_INFORMATION", Arguments = 2, FuncType = FunctionType.Scalar)]
    class MASK_SENSITIVE_INFORMATION : SQLiteFunction
    {
        public override object Invoke(object[] args)
        {
            // Any exception from reading arguments or masking is swallowed, and the function
            // yields NULL.
            try
            {
                if (args == null || args.Length == 0)
                {
                    return null;
                }

                string text = Helpers.GetStringArgument(args, 0);
                // Null, empty or whitespace-only text is returned as is, without masking.
                if (string.IsNullOrWhiteSpace(text))
                {
                    return text;
                }
                string replacement = Helpers.GetStringArgument(args, 1);
                // A null or whitespace replacement falls back to the fixed notice text instead of
                // producing an empty substitution.
                if (string.IsNullOrWhiteSpace(replacement))
                {
                    return TextHelpers.MaskSensitiveInformation(text, "**** THE LINE IS REMOVED. MAY CONTAIN SENSITIVE INFORMATION ****");
                }

                return TextHelpers.MaskSensitiveInformation(text, replacement);
            }
            catch
            { }

            return null;
        }
    }

    /// <summary>
    /// This one-argument form hands its one-element array to the two-argument code, which reads
    /// index 1 through Helpers.GetStringArgument before choosing the replacement.
    /// </summary>
    [SQLiteFunction(Name = "MASK_SENSITIVE_INFORMATION", Arguments = 1, FuncType = FunctionType.Scalar)]
    class MASK_SENSITIVE_INFORMATION2 : MASK_SENSITIVE_INFORMATION
    {
        public override object Invoke(object[] args)
        {
            return base.Invoke(args);
        }
    }

    /// <summary>
    /// The same behaviour is exposed under two SQL names. The result is a boolean, or NULL when the
    /// pattern could not be built.
    /// </summary>
    [SQLiteFunction(Name = "Rx_Is_Match", Arguments = 2, FuncType = FunctionType.Scalar)]
    [SQLiteFunction(Name = "GROK", Arguments = 2, FuncType = FunctionType.Scalar)]
    class RxIsMatch : SQLiteFunction
    {
        public override object Invoke(object[] args)
        {
            if (args == null || args.Length == 0)
            {
                return null;
            }

            var text = Convert.ToString(args[0]);
            if (text == null)
            {
                return null;
            }

            var expression = Convert.ToString(args[1]);
            if (expression == null)
            {
                return null;
            }

            // GetOrAdd may run the factory more than once under concurrent calls but keeps a
            // single stored result. A build failure is stored as null for that pattern for the
            // life of the process.
            var regex = m_regexCache.Value.GetOrAdd(expression, delegate (string x)
            {
                try
                {
                    return new GrokRegExConfiguration().MakeRegex(x, true);
                }
                catch
                { }

                return null;
            });

            return regex?.IsMatch(text);
        }

        /// <summary>
        /// The cache is created on first use, grows with every distinct pattern and is never
        /// cleared. Each function class has its own copy, so the same pattern is built separately
        /// per function.
        /// </summary>
        private static Lazy<ConcurrentDictionary<string, Regex>> m_regexCache = new Lazy<ConcurrentDictionary<string, Regex>>();
    }

    [SQLiteFunction(Name = "Rx_Replace", Arguments = 3, FuncType = FunctionType.Scalar)]
    class RxReplace : SQLiteFunction
    {
        public override object Invoke(object[] args)
        {
            if (args == null || args.Length == 0)
            {
                return null;
            }

            var text = Convert.ToString(args[0]);
            if (text == null)
            {
                return null;
            }

            var expression = Convert.ToString(args[1]);
            if (expression == null)
            {
                return null;
            }

            var replacement = Convert.ToString(args[2]);

            var regex = m_regexCache.Value.GetOrAdd(expression, delegate (string x)
            {
                try
                {
                    return new GrokRegExConfiguration().MakeRegex(x, true);
                }
                catch
                { }

                return null;
            });

            // The replacement follows Regex.Replace substitution syntax, so "$1" or "${name}"
            // insert captured groups.
            return regex?.Replace(text, replacement) ?? null;
        }

        private static Lazy<ConcurrentDictionary<string, Regex>> m_regexCache = new Lazy<ConcurrentDictionary<string, Regex>>();
    }

    [SQLiteFunction(Name = "Rx_Get_Group_Value", Arguments = 3, FuncType = FunctionType.Scalar)]
    class RxGetGroupValue : SQLiteFunction
    {
        public override object Invoke(object[] args)
        {
            if (args == null || args.Length == 0)
            {
                return null;
            }

            var text = Convert.ToString(args[0]);
            if (text == null)
            {
                return null;
            }

            var expression = Convert.ToString(args[1]);
            if (expression == null)
            {
                return null;
            }

            var groupName = Convert.ToString(args[2]);

            var regex = m_regexCache.Value.GetOrAdd(expression, delegate (string x)
            {
                try
                {
                    return new GrokRegExConfiguration().MakeRegex(x, true);
                }
                catch
                { }
                return null;
            });

            // An unmatched text or an unknown group name gives an empty string rather than NULL.
            // NULL comes only from a pattern that failed to build.
            return regex?.Match(text)?.Groups[groupName]?.Value ?? null;
        }

        private static Lazy<ConcurrentDictionary<string, Regex>> m_regexCache = new Lazy<ConcurrentDictionary<string, Regex>>();
    }

    [SQLiteFunction(Name = "Rx_Grok_To_RegEx", Arguments = 1, FuncType = FunctionType.Scalar)]
    class RxGrokToRegEx : SQLiteFunction
    {
        public override object Invoke(object[] args)
        {
            if (args == null || args.Length == 0)
            {
                return null;
            }

            var expression = Convert.ToString(args[0]);
            if (expression == null)
            {
                return null;
            }

            var regExString = m_regexCache.Value.GetOrAdd(expression, delegate (string x)
            {
                try
                {
                    return new GrokRegExConfiguration().MakeRegex(x, true);
                }
                catch
                { }

                return null;
            });

            // The function returns the .NET pattern text that the grok expression expands to,
            // which shows what the other functions actually match against.
            return regExString?.ToString() ?? null;
        }

        private static Lazy<ConcurrentDictionary<string, Regex>> m_regexCache = new Lazy<ConcurrentDictionary<string, Regex>>();
    }

    [SQLiteFunction(Name = "Rx_Matches_Count", Arguments = 2, FuncType = FunctionType.Scalar)]
    class RxMatchesCount : SQLiteFunction
    {
        public override object Invoke(object[] args)
        {
            if (args == null || args.Length == 0)
            {
                return 0;
            }

            var text = Convert.ToString(args[0]);
            if (text == null)
            {
                return 0;
            }

            var expression = Convert.ToString(args[1]);
            if (expression == null)
            {
                return 0;
            }

            // Every failure path here returns 0 rather than NULL. For example, pattern "a" on
            // "banana" yields 3.
            return m_regexCache.Value.GetOrAdd(expression, delegate (string x)
            {
                try
                {
                    return new GrokRegExConfiguration().MakeRegex(x, true);
                }
                catch
                { }
                return null;
            })?.Matches(text)?.Count ?? 0;
        }

        private static Lazy<ConcurrentDictionary<string, Regex>> m_regexCache = new Lazy<ConcurrentDictionary<string, Regex>>();
    }

    [SQLiteFunction(Name = "Rx_Split", Arguments = 3, FuncType = FunctionType.Scalar)]
    class RxSplit : SQLiteFunction
    {
        public override object Invoke(object[] args)
        {
            if (args == null || args.Length == 0)
            {
                return null;
            }

            var text = Convert.ToString(args[0]);
            if (text == null)
            {
                return null;
            }

            var expression = Convert.ToString(args[1]);
            if (expression == null)
            {
                return null;
            }

            // The separator defaults to a comma when only two arguments arrive. For example, text
            // "a1b22c", pattern "\d+" and separator "|" give "a|b|c".
            var separator = args.Length < 3 ? "," : Convert.ToString(args[2]);

            var regex = m_regexCache.Value.GetOrAdd(expression, delegate (string x)
            {
                try
                {
                    return new GrokRegExConfiguration().MakeRegex(x, true);
                }
                catch
                { }

                return null;
            });

            var parts = regex?.Split(text);
            // Null here means the pattern did not build, so the result is NULL.
            if (parts == null || parts.Length == 0)
            {
                return null;
            }

            return string.Join(separator, parts);
        }

        private static Lazy<ConcurrentDictionary<string, Regex>> m_regexCache = new Lazy<ConcurrentDictionary<string, Regex>>();
    }

    /// <summary>
    /// This two-argument form passes a two-element array, so the base picks the comma separator.
    /// </summary>
    [SQLiteFunction(Name = "Rx_Split", Arguments = 2, FuncType = FunctionType.Scalar)]
    class RxSplit2Arg : RxSplit
    {
        public override object Invoke(object[] args)
        {
            return base.Invoke(args);
        }
    }
}
