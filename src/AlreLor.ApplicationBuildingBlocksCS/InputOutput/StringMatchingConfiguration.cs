/*
 * Decides whether a line satisfies one configured condition: begins with, ends with, contains, is
 * enclosed by, or matches a regex, plus the negated form of each. The RecordTextReader code in
 * this document uses it for record headers, footers and filters. Text conditions use
 * StringComparisonType. Regex conditions build and cache a regex on first use, from
 * RegExConfiguration when it has a pattern and otherwise from MatchingString. Changing
 * MatchingString, RegExConfiguration or MatchingType clears that cache, and the next IsMatch
 * rebuilds it.
 */
#region Using Directives
using AlreLor.TextUtils;
using System;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Drawing.Design;
using System.Text.RegularExpressions;

#pragma warning disable CS3005
#endregion

namespace AlreLor.InputOutput
{
    [TypeConverter("AlreLor.WinForms.PropertyGrid.PropertyHelper_CommandLineParamsTypeExpander, AlreLor.WinForms")]
    public class StringMatchingConfiguration
    {
        public enum MatchingCondition
        {
            /// <summary>
            /// IsMatch returns false for None, so a None header or footer never matches any line.
            /// </summary>
            [Description("No Condition, Include it always.")] None,
            [Description("Contains the MatchingString string.")] MatchIfContains,
            [Description("Begins with MatchingString string.")] MatchIfBeginsWith,
            [Description("Ends with MatchingString string.")] MatchIfEndsWith,
            [Description("Include the record if it begins and ends with MatchingString string.")] MatchIfEnclosed,
            [Description("If matches the regular expression passed as MatchingString.")] MatchRegularExpression,
            [Description("Exclude if it contains the MatchingString string.")] MatchIfDoesNotContain,
            [Description("Exclude if it begins with MatchingString string.")] MatchIfDoesNotBeginsWith,
            [Description("Exclude if it ends with MatchingString string.")] MatchIfDoesNotEndsWith,
            [Description("Exclude if it begins and ends with MatchingString string.")] MatchIfNotEnclosedWith,
            [Description("Exclude if it matches the regular expression passed as MatchingString.")] DoesNotMatchRegex
        }

        #region Members
        private string m_MatchingString;
        /// <summary>
        /// The cached regex used by the two regex conditions. It is null until the first IsMatch
        /// call that needs it, and again after any setter clears it.
        /// </summary>
        private Regex _FilterConditionRegEx;
        private MatchingCondition m_matchingType;

        [DefaultValue("")]
        [Description("Matching string for the selected matching type. If regular expression is used to match, then this should be the regex pattern, but only if advanced regex configuration is not provided. Otherwise it will be ignored.")]
        public string MatchingString
        {
            get { return m_MatchingString; }
            set
            {
                m_MatchingString = value;
                // Clearing the cache makes the next regex match compile the new text. Text
                // conditions read MatchingString directly and need no cache.
                _FilterConditionRegEx = null;
            }
        }

        /// <summary>
        /// Starts with an empty pattern, so regex conditions fall back to MatchingString until a
        /// configuration with a pattern is assigned.
        /// </summary>
        private GrokRegExConfiguration m_RegExConfiguration = new GrokRegExConfiguration { RegExPattern = "" };
        [Editor("AlreLor.WinForms.RegExBuilder.PropertyGridEditor_RegularExpressionConfigurationBuilder, AlreLor.RegExBuilder", typeof(UITypeEditor))]
        [Description("If this regular expression configuration is set, this regular expression configuration is used for matching match the line. Otherwise if MatchRegex if set as filter type, an regular expression will be created from FilterString property")]
        public GrokRegExConfiguration RegExConfiguration
        {
            get { return m_RegExConfiguration; }
            set
            {
                m_RegExConfiguration = value;
                _FilterConditionRegEx = null;
                // Assigning a configuration that has a pattern switches the condition to
                // MatchRegularExpression, unless it is already DoesNotMatchRegex. Order of
                // assignment matters: setting MatchingType afterwards overrides this switch.
                if (!string.IsNullOrEmpty(m_RegExConfiguration?.RegExPattern) && m_matchingType != MatchingCondition.DoesNotMatchRegex)
                {
                    m_matchingType = MatchingCondition.MatchRegularExpression;
                }
            }
        }


        [Description("Specifies the culture and case rules to be used when comparing strings with String.Compare() method")]
        [DefaultValue(StringComparison.OrdinalIgnoreCase)]
        public StringComparison StringComparisonType { get; set; } = StringComparison.OrdinalIgnoreCase;

        [DefaultValue(MatchingCondition.None)]
        [Description("The condition used to match the input string: no Condition (match it always ,match the record if it contains the selector string, match the record if it begins with selector string match the record if it ends with selector string, match if it begins and ends with selector string (enclosed),match the record if it matches the regular expression passed as selector, etc.")]
        public MatchingCondition MatchingType
        {
            get { return m_matchingType; }
            set
            {
                // Clearing the cache here means that switching between a text condition and a
                // regex condition never reuses a stale regex.
                _FilterConditionRegEx = null; // so it will be recreated
                m_matchingType = value;
            }
        }

        #endregion

        #region Methods

        public bool IsMatch(string line)
        {
            // Returning false here means None never matches anything.
            if (MatchingType == MatchingCondition.None) return false;
            if (
                MatchingType == MatchingCondition.MatchRegularExpression ||
                MatchingType == MatchingCondition.DoesNotMatchRegex)
            {
                if (_FilterConditionRegEx == null)
                {
                    // The pattern is read from the field. A blank configured pattern means
                    // MatchingString is compiled instead.
                    if (string.IsNullOrWhiteSpace(m_RegExConfiguration.RegExPattern))
                    {
                        // These options make matching case-insensitive and culture-invariant. They
                        // also let . cross newlines, let ^ and $ match at each line, ignore
                        // unescaped whitespace and # comments in the pattern, and make unnamed
                        // groups non-capturing. A MatchingString containing a literal space must
                        // therefore escape it.
                        _FilterConditionRegEx = new Regex(MatchingString,
                            RegexOptions.IgnoreCase |
                            RegexOptions.Multiline |
                            RegexOptions.ExplicitCapture |
                            RegexOptions.Compiled |
                            RegexOptions.Singleline |
                            RegexOptions.IgnorePatternWhitespace |
                            RegexOptions.CultureInvariant);
                    }
                    else
                    {
                        _FilterConditionRegEx = RegExConfiguration.MakeRegex(true);
                    }
                }
            }
            // Each negated condition returns the opposite of its positive form. So, for example, a
            // line that does not begin with the selector matches MatchIfDoesNotBeginsWith.
            switch (MatchingType)
            {
                case MatchingCondition.MatchIfBeginsWith:
                    return BeginsWith(line, MatchingString);
                case MatchingCondition.MatchIfDoesNotBeginsWith:
                    return !BeginsWith(line, MatchingString);
                case MatchingCondition.MatchIfContains:
                    return Contains(line, MatchingString);
                case MatchingCondition.MatchIfDoesNotContain:
                    return !Contains(line, MatchingString);
                case MatchingCondition.MatchIfEnclosed:
                    return Enclosed(line, MatchingString);
                case MatchingCondition.MatchIfNotEnclosedWith:
                    return !Enclosed(line, MatchingString);
                case MatchingCondition.MatchIfEndsWith:
                    return EndsWith(line, MatchingString);
                case MatchingCondition.MatchIfDoesNotEndsWith:
                    return !EndsWith(line, MatchingString);
                case MatchingCondition.MatchRegularExpression:
                    return _FilterConditionRegEx.IsMatch(line);
                case MatchingCondition.DoesNotMatchRegex:
                    return !_FilterConditionRegEx.IsMatch(line);
                default:
                    return false;
            }
        }

        public bool BeginsWith(string line, string selector)
        {
            return line.StartsWith(selector, StringComparisonType);
        }

        public bool EndsWith(string line, string selector)
        {
            return line.EndsWith(selector, StringComparisonType);
        }

        public bool Contains(string line, string selector)
        {
            return line.IndexOf(selector, StringComparisonType) >= 0;
        }

        public bool Enclosed(string line, string selector)
        {
            // Both ends are tested against the same selector and may overlap. For example, with
            // selector ## the line ## counts as enclosed.
            return line.StartsWith(selector, StringComparisonType) && line.EndsWith(selector, StringComparisonType);
        }

        public override string ToString()
        {
            // Returns a fixed label whatever the configuration is.
            return "Matching Configuration";
        }

        #endregion
    }
}
