// Stand-in for Actipro SyntaxEditor 4.x dynamic-language XML loading (DynamicSyntaxLanguage.LoadFromXml), written for the query editor's language files.
//
// XML SUBSET READ (element and attribute names are matched without XML namespace; anything else is ignored):
//
// <SyntaxLanguage Key="LogParserSQL" Secure="True"
//       SyntaxLanguageTypeName="Namespace.TypeName, AssemblyName">   optional; the language class to create, a SyntaxLanguage
//                                                                      subclass with a (key As String, secure As Boolean) or an
//                                                                      empty constructor; default DynamicOutliningSyntaxLanguage
//   <Properties> <Property Key="Copyright" Value="..."/> </Properties>   Key "LineCommentDelimiter" also sets the line
//                                                                        comment delimiter (e.g. "--") used by Comment Lines
//   <Triggers> <CharacterTrigger Key="MemberListTrigger" Character="."/> </Triggers>
//                                  after that character is typed, the language's OnSyntaxEditorTriggerActivated runs
//   <Macros> <Macro Key="Name" Value="regex"/> </Macros>   "{Name}" in any PatternValue/LookAhead/LookBehind becomes (?:regex).
//                                  Built in: {Alpha} {Digit} {HexDigit} {AlphaNumeric} {Word} {NonWord} {Whitespace} (space/tab)
//                                  {LineTerminator} (\n) {NonLineTerminator} {LineTerminatorWhitespace} {All}; a trailing
//                                  "Macro" in the name is also accepted ({WhitespaceMacro} = {Whitespace}).
//   <Styles>
//     <Style Key="ReservedWordStyle" Name="Reserved Word" ForeColor="Blue" BackColor="Default" Bold="True" Italic="False" Underline="False"/>
//                                  colours: a known colour name, #RRGGBB or #AARRGGBB; "Default" or missing = none
//   </Styles>
//   <States>                       the first State is the default lexical state (name it "DefaultState")
//     <State Key="DefaultState" TokenKey="DefaultToken" Style="DefaultStyle">   TokenKey/Style: the token for text no pattern matches
//       <Scopes>                   how a child state is entered and left (used when this State is listed as a ChildState)
//         <Scope>
//           <ExplicitPatternGroup Type="StartScope" TokenKey="StringStartToken" Style="StringDelimiterStyle" PatternValue="'"/>
//           <RegexPatternGroup    Type="EndScope"   TokenKey="StringEndToken"   Style="StringDelimiterStyle" PatternValue="'|\n"/>
//         </Scope>
//       </Scopes>
//       <PatternGroups>
//         <ExplicitPatternGroup Key="ReservedWordPaternGroup" TokenKey="ReservedWordToken" Style="ReservedWordStyle"
//                               CaseSensitivity="Insensitive" LookAhead="regex" LookBehind="regex" PatternValue="one pattern">
//           <ExplicitPatterns> select from where </ExplicitPatterns>      whitespace-separated literal patterns
//         </ExplicitPatternGroup>
//         <RegexPatternGroup TokenKey="NumberToken" Style="NumberStyle" PatternValue="{Digit}+(\.{Digit}+)?"/>
//       </PatternGroups>
//       <ChildStates> <ChildState Key="StringState"/> </ChildStates>
//     </State>
//   </States>
// </SyntaxLanguage>
//
// Pattern groups: Key names the group (LexicalPatternGroups("Key") finds it by Key, then by TokenKey); TokenKey is the key
// of the tokens it makes; CaseSensitivity "Sensitive" (default), "Insensitive" or "AutoCorrect" (= insensitive).
// An explicit pattern that begins/ends with a letter, digit or "_" only matches as a whole word unless LookBehind/LookAhead
// is given. Regex patterns are .NET regular expressions (Multiline: ^ and $ are line starts/ends; lines end with \n).
// Lexing: at each position the innermost state tries the EndScope of the scope that entered it, the StartScope of its
// ChildStates and its PatternGroups; the longest match wins (ties: end scope, child states, groups in order).
// The token list always ends with a zero-length "DocumentEndToken".
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Xml.Linq;

namespace ActiproSoftware.SyntaxEditor.Addons.Dynamic
{
    internal static class LanguageXmlLoader
    {
        private static readonly Dictionary<string, string> BuiltInMacros = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            ["Alpha"] = @"[\p{L}]",
            ["Digit"] = @"[0-9]",
            ["HexDigit"] = @"[0-9a-fA-F]",
            ["AlphaNumeric"] = @"[\p{L}0-9]",
            ["Word"] = @"[\w]",
            ["NonWord"] = @"[^\w]",
            ["Whitespace"] = @"[ \t]",
            ["LineTerminator"] = @"\n",
            ["NonLineTerminator"] = @"[^\n]",
            ["LineTerminatorWhitespace"] = @"[ \t\n]",
            ["All"] = @"[\s\S]",
        };

        private static IEnumerable<XElement> Els(XElement parent, string name)
            => parent == null ? Enumerable.Empty<XElement>() : parent.Elements().Where(e => e.Name.LocalName == name);
        private static XElement El(XElement parent, string name) => Els(parent, name).FirstOrDefault();
        private static string Attr(XElement e, string name) => e?.Attributes().FirstOrDefault(a => a.Name.LocalName == name)?.Value;

        internal static DynamicSyntaxLanguage Load(Stream stream)
        {
            XDocument xdoc;
            try { xdoc = XDocument.Load(stream); }
            catch (Exception ex) { throw new InvalidLanguageDefinitionException("The language definition is not valid XML: " + ex.Message, ex); }
            var root = xdoc.Root;
            if (root == null || root.Name.LocalName != "SyntaxLanguage")
                throw new InvalidLanguageDefinitionException("The root element must be SyntaxLanguage.");

            string key = Attr(root, "Key") ?? "Language";
            bool secure = string.Equals(Attr(root, "Secure"), "True", StringComparison.OrdinalIgnoreCase);
            var lang = CreateLanguage(Attr(root, "SyntaxLanguageTypeName"), key, secure);
            lang.Key = key;
            lang.Secure = secure;
            lang.IsUpdating = true;

            foreach (var p in Els(El(root, "Properties"), "Property"))
            {
                lang.Properties.Add(new SyntaxLanguageProperty(Attr(p, "Key"), Attr(p, "Value")));
                if (string.Equals(Attr(p, "Key"), "LineCommentDelimiter", StringComparison.OrdinalIgnoreCase)) lang.LineCommentDelimiter = Attr(p, "Value");
            }

            foreach (var t in Els(El(root, "Triggers"), "CharacterTrigger"))
            {
                string c = Attr(t, "Character");
                if (!string.IsNullOrEmpty(c)) lang.Triggers.Add(new Trigger(Attr(t, "Key"), c[0]));
            }

            var macros = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (var m in Els(El(root, "Macros"), "Macro")) macros[Attr(m, "Key") ?? ""] = Attr(m, "Value") ?? "";

            foreach (var s in Els(El(root, "Styles"), "Style"))
            {
                var style = new HighlightingStyle(Attr(s, "Key"), Attr(s, "Name"), ParseColor(Attr(s, "ForeColor")), ParseColor(Attr(s, "BackColor")))
                {
                    Bold = IsTrue(Attr(s, "Bold")),
                    Italic = IsTrue(Attr(s, "Italic")),
                    Underline = IsTrue(Attr(s, "Underline")),
                };
                lang.HighlightingStyles.Add(style);
            }

            var stateEls = Els(El(root, "States"), "State").ToList();
            if (stateEls.Count == 0) throw new InvalidLanguageDefinitionException("The language '" + key + "' defines no State.");
            var states = new Dictionary<string, DynamicLexicalState>(StringComparer.Ordinal);
            int id = 0;
            foreach (var se in stateEls)
            {
                string sk = Attr(se, "Key") ?? ("State" + id);
                var state = new DynamicLexicalState(id++, sk) { DefaultTokenKey = Attr(se, "TokenKey") ?? "DefaultToken", DefaultHighlightingStyle = StyleOf(lang, Attr(se, "Style")) };
                states[sk] = state;
                lang.LexicalStates.Add(state);
            }
            lang.DefaultLexicalState = lang.LexicalStates[0];

            for (int si = 0; si < stateEls.Count; si++)
            {
                var se = stateEls[si];
                var state = (DynamicLexicalState)lang.LexicalStates[si];
                foreach (var sc in Els(El(se, "Scopes"), "Scope"))
                {
                    var scope = new DynamicLexicalScope();
                    foreach (var g in sc.Elements())
                    {
                        var group = ReadGroup(lang, g, macros);
                        if (group == null) continue;
                        if (string.Equals(Attr(g, "Type"), "EndScope", StringComparison.OrdinalIgnoreCase)) scope.EndLexicalPatternGroup = group;
                        else scope.StartLexicalPatternGroup = group;
                    }
                    state.LexicalScopes.Add(scope);
                }
                foreach (var g in (El(se, "PatternGroups")?.Elements() ?? Enumerable.Empty<XElement>()))
                {
                    var group = ReadGroup(lang, g, macros);
                    if (group != null) state.LexicalPatternGroups.Add(group);
                }
                foreach (var c in Els(El(se, "ChildStates"), "ChildState"))
                {
                    string ck = Attr(c, "Key");
                    if (ck == null || !states.TryGetValue(ck, out var child))
                        throw new InvalidLanguageDefinitionException("State '" + state.Key + "' names the unknown child state '" + ck + "'.");
                    state.ChildLexicalStates.Add(child);
                }
            }
            lang.IsUpdating = false;
            return lang;
        }

        private static DynamicSyntaxLanguage CreateLanguage(string typeName, string key, bool secure)
        {
            if (string.IsNullOrWhiteSpace(typeName)) return new DynamicOutliningSyntaxLanguage(key, secure);
            Type type = null;
            try { type = Type.GetType(typeName, false); } catch { }
            if (type == null)
            {
                string fullName = typeName.Split(',')[0].Trim();
                foreach (var asm in AppDomain.CurrentDomain.GetAssemblies())
                {
                    try { type = asm.GetType(fullName, false); } catch { }
                    if (type != null) break;
                }
            }
            if (type == null || !typeof(DynamicSyntaxLanguage).IsAssignableFrom(type))
                throw new InvalidLanguageDefinitionException("The language type '" + typeName + "' was not found or is not a dynamic syntax language.");
            try
            {
                var ctor = type.GetConstructor(new[] { typeof(string), typeof(bool) });
                if (ctor != null) return (DynamicSyntaxLanguage)ctor.Invoke(new object[] { key, secure });
                return (DynamicSyntaxLanguage)Activator.CreateInstance(type);
            }
            catch (TargetInvocationException ex)
            {
                throw new InvalidLanguageDefinitionException("The language type '" + typeName + "' could not be created: " + ex.InnerException?.Message, ex.InnerException);
            }
        }

        private static LexicalPatternGroup ReadGroup(SyntaxLanguage lang, XElement g, Dictionary<string, string> macros)
        {
            LexicalPatternType type;
            if (g.Name.LocalName == "ExplicitPatternGroup") type = LexicalPatternType.Explicit;
            else if (g.Name.LocalName == "RegexPatternGroup") type = LexicalPatternType.Regex;
            else return null;
            string value = Attr(g, "PatternValue");
            if (type == LexicalPatternType.Regex) value = Expand(value, macros);
            var group = new LexicalPatternGroup(type, Attr(g, "TokenKey"), StyleOf(lang, Attr(g, "Style")), value)
            {
                Key = Attr(g, "Key"),
                LookAhead = Expand(Attr(g, "LookAhead"), macros),
                LookBehind = Expand(Attr(g, "LookBehind"), macros),
            };
            string cs = Attr(g, "CaseSensitivity");
            group.CaseSensitive = cs == null || string.Equals(cs, "Sensitive", StringComparison.OrdinalIgnoreCase);
            var list = El(g, "ExplicitPatterns");
            if (list != null)
                foreach (var p in list.Value.Split(new[] { ' ', '\t', '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries))
                    group.Add(new LexicalPattern(p));
            foreach (var rp in Els(El(g, "RegexPatterns"), "RegexPattern"))
                group.Add(new LexicalPattern(Expand(Attr(rp, "Value"), macros)));
            return group;
        }

        private static readonly Regex MacroRef = new Regex(@"(?<!\\[pP])\{([A-Za-z_][A-Za-z0-9_]*)\}");

        internal static string Expand(string pattern, Dictionary<string, string> macros)
        {
            if (string.IsNullOrEmpty(pattern)) return pattern;
            for (int pass = 0; pass < 8 && MacroRef.IsMatch(pattern); pass++)
            {
                string next = MacroRef.Replace(pattern, m =>
                {
                    string name = m.Groups[1].Value;
                    if (macros.TryGetValue(name, out var v)) return "(?:" + v + ")";
                    if (BuiltInMacros.TryGetValue(name, out v)) return v;
                    if (name.EndsWith("Macro", StringComparison.OrdinalIgnoreCase) && BuiltInMacros.TryGetValue(name.Substring(0, name.Length - 5), out v)) return v;
                    return m.Value;
                });
                if (next == pattern) break;
                pattern = next;
            }
            return pattern;
        }

        private static HighlightingStyle StyleOf(SyntaxLanguage lang, string key)
            => string.IsNullOrEmpty(key) ? null : lang.HighlightingStyles[key];

        private static bool IsTrue(string v) => string.Equals(v, "True", StringComparison.OrdinalIgnoreCase);

        internal static Color ParseColor(string v)
        {
            if (string.IsNullOrWhiteSpace(v) || string.Equals(v, "Default", StringComparison.OrdinalIgnoreCase)) return Color.Empty;
            v = v.Trim();
            if (v.StartsWith("#"))
            {
                string hex = v.Substring(1);
                if (hex.Length == 6) hex = "FF" + hex;
                if (hex.Length == 8 && int.TryParse(hex, System.Globalization.NumberStyles.HexNumber, null, out int argb)) return Color.FromArgb(argb);
                throw new InvalidLanguageDefinitionException("Invalid colour '" + v + "'.");
            }
            var c = Color.FromName(v);
            if (!c.IsKnownColor) throw new InvalidLanguageDefinitionException("Unknown colour '" + v + "'.");
            return c;
        }
    }
}
