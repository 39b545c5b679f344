// Stand-in for Actipro SyntaxEditor 4.x language model (SyntaxLanguage, styles, lexical states, dynamic languages), written from the query editor's calls.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using System.IO;
using ActiproSoftware.SyntaxEditor.Addons.Dynamic;

namespace ActiproSoftware.SyntaxEditor
{
    public class HighlightingStyle
    {
        public HighlightingStyle() { }
        public HighlightingStyle(string key, string name, Color foreColor, Color backColor)
        {
            Key = key; Name = name; ForeColor = foreColor; BackColor = backColor;
        }
        public string Key { get; set; }
        public string Name { get; set; }
        public Color ForeColor { get; set; }
        public Color BackColor { get; set; }
        public bool Bold { get; set; }
        public bool Italic { get; set; }
        public bool Underline { get; set; }
        public object Tag { get; set; }
    }

    public class HighlightingStyleCollection : Collection<HighlightingStyle>
    {
        public bool Contains(string key) => IndexOf(key) >= 0;
        public int IndexOf(string key)
        {
            for (int i = 0; i < Count; i++) if (string.Equals(this[i].Key, key, StringComparison.Ordinal)) return i;
            return -1;
        }
        public HighlightingStyle this[string key] { get { int i = IndexOf(key); return i < 0 ? null : this[i]; } }
    }

    /// <summary>A lexical state: default token, child states entered through their scopes, and (for dynamic states) pattern groups.</summary>
    public interface ILexicalState
    {
        int Id { get; }
        string Key { get; }
        string DefaultTokenKey { get; set; }
        HighlightingStyle DefaultHighlightingStyle { get; set; }
        ILexicalState LexicalStateTransitionLexicalState { get; set; }
        LexicalScopeCollection LexicalScopes { get; }
        LexicalStateCollection ChildLexicalStates { get; }
        SyntaxLanguage Language { get; }
    }

    public class LexicalStateCollection : Collection<ILexicalState>
    {
        private readonly SyntaxLanguage _owner;
        public LexicalStateCollection() { }
        internal LexicalStateCollection(SyntaxLanguage owner) { _owner = owner; }
        public ILexicalState this[string key]
        {
            get { foreach (var s in this) if (string.Equals(s.Key, key, StringComparison.Ordinal)) return s; return null; }
        }
        public bool Contains(string key) => this[key] != null;
        protected override void InsertItem(int index, ILexicalState item)
        {
            if (_owner != null && item is DynamicLexicalState d && d.Language == null) d.Language = _owner;
            base.InsertItem(index, item);
        }
    }

    public class LexicalScopeCollection : Collection<DynamicLexicalScope> { }

    public class SyntaxLanguageProperty
    {
        public SyntaxLanguageProperty(string key, string value) { Key = key; Value = value; }
        public string Key { get; }
        public string Value { get; set; }
    }

    public class SyntaxLanguagePropertyCollection : Collection<SyntaxLanguageProperty>
    {
        /// <summary>Nothing when no property has that key.</summary>
        public SyntaxLanguageProperty this[string key]
        {
            get { foreach (var p in this) if (string.Equals(p.Key, key, StringComparison.OrdinalIgnoreCase)) return p; return null; }
        }
    }

    /// <summary>Raised after its character is typed (see the XML loader).</summary>
    public class Trigger
    {
        public Trigger(string key, char character) { Key = key; Character = character; }
        public string Key { get; }
        public char Character { get; }
    }

    public class TriggerCollection : Collection<Trigger> { }

    /// <summary>
    /// Base of every language. The overridables are called by the editor: key typed, trigger, mouse hover,
    /// member-list item selected, parameter index changed, outlining after each parse, Ctrl+Space.
    /// </summary>
    public class SyntaxLanguage
    {
        private bool _isUpdating;
        private ILexicalState _defaultState;

        public SyntaxLanguage() : this("Language", false) { }
        public SyntaxLanguage(string key, bool secure)
        {
            Key = key; Secure = secure;
            HighlightingStyles = new HighlightingStyleCollection();
            LexicalStates = new LexicalStateCollection(this);
            Properties = new SyntaxLanguagePropertyCollection();
            Triggers = new TriggerCollection();
        }

        public string Key { get; set; }
        public bool Secure { get; set; }
        public HighlightingStyleCollection HighlightingStyles { get; }
        public LexicalStateCollection LexicalStates { get; }
        public SyntaxLanguagePropertyCollection Properties { get; }
        public TriggerCollection Triggers { get; }
        public virtual string LineCommentDelimiter { get; set; }

        /// <summary>The state lexing starts in: the one set by the loader, else "DefaultState", else the first.</summary>
        public ILexicalState DefaultLexicalState
        {
            get => _defaultState ?? LexicalStates["DefaultState"] ?? (LexicalStates.Count > 0 ? LexicalStates[0] : null);
            set => _defaultState = value;
        }

        /// <summary>Set True while changing states or patterns; setting False makes documents using the language parse again.</summary>
        public bool IsUpdating
        {
            get => _isUpdating;
            set { _isUpdating = value; if (!value) Changed?.Invoke(this, EventArgs.Empty); }
        }

        internal event EventHandler Changed;
        internal void RaiseChanged() { if (!_isUpdating) Changed?.Invoke(this, EventArgs.Empty); }

        // ----- overridables -----
        public virtual bool IntelliPromptCodeSnippetsSupported => false;
        public virtual bool IntelliPromptQuickInfoSupported => false;
        public virtual bool IntelliPromptMemberListSupported => false;
        public virtual bool IntelliPromptParameterInfoSupported => false;

        public virtual void GetTokenOutliningAction(TokenStream tokenStream, ref string outliningKey, ref OutliningNodeAction tokenAction) { }
        public virtual void ResetLineCommentDelimiter() { LineCommentDelimiter = null; }
        public virtual bool ShouldSerializeLineCommentDelimiter() => LineCommentDelimiter != null;
        public virtual void SetOutliningNodeCollapsedText(OutliningNode node) { node.CollapsedText = "..."; }
        public virtual bool IntelliPromptCompleteWord(SyntaxEditor syntaxEditor) => ShowIntelliPromptMemberList(syntaxEditor);
        public virtual bool ShowIntelliPromptMemberList(SyntaxEditor syntaxEditor) => false;
        public virtual bool ShowIntelliPromptParameterInfo(SyntaxEditor syntaxEditor) => false;
        public virtual bool ShowIntelliPromptQuickInfo(SyntaxEditor syntaxEditor) => false;

        protected virtual void OnDocumentAutomaticOutliningComplete(Document document, DocumentModificationEventArgs e) { }
        protected virtual void OnSyntaxEditorTriggerActivated(SyntaxEditor syntaxEditor, TriggerEventArgs e) { }
        protected virtual void OnSyntaxEditorIntelliPromptMemberListItemDescriptionRequested(SyntaxEditor syntaxEditor, EventArgs e) { }
        protected virtual void OnSyntaxEditorIntelliPromptParameterInfoParameterIndexChanged(SyntaxEditor syntaxEditor, EventArgs e) { }
        protected virtual void OnSyntaxEditorKeyTyped(SyntaxEditor syntaxEditor, KeyTypedEventArgs e) { }
        protected virtual void OnSyntaxEditorViewMouseHover(SyntaxEditor syntaxEditor, EditorViewMouseEventArgs e) { }

        // The editor reaches the protected overridables through these.
        internal void RaiseAutomaticOutliningComplete(Document d, DocumentModificationEventArgs e) => OnDocumentAutomaticOutliningComplete(d, e);
        internal void RaiseTriggerActivated(SyntaxEditor s, TriggerEventArgs e) => OnSyntaxEditorTriggerActivated(s, e);
        internal void RaiseMemberListItemDescriptionRequested(SyntaxEditor s) => OnSyntaxEditorIntelliPromptMemberListItemDescriptionRequested(s, EventArgs.Empty);
        internal void RaiseParameterIndexChanged(SyntaxEditor s) => OnSyntaxEditorIntelliPromptParameterInfoParameterIndexChanged(s, EventArgs.Empty);
        internal void RaiseKeyTyped(SyntaxEditor s, KeyTypedEventArgs e) => OnSyntaxEditorKeyTyped(s, e);
        internal void RaiseViewMouseHover(SyntaxEditor s, EditorViewMouseEventArgs e) => OnSyntaxEditorViewMouseHover(s, e);

        /// <summary>Tokens of the text, lexed from the default lexical state.</summary>
        internal virtual List<TokenBase> Tokenize(string text, IList<TokenBase> old = null, int offset = 0, int removed = 0, int inserted = 0)
            => DynamicLexer.Lex(this, text, old, offset, removed, inserted);

        private static SyntaxLanguage _plainText;
        /// <summary>The language of a document with no language: whitespace, line ends and other text.</summary>
        internal static SyntaxLanguage PlainText
        {
            get
            {
                if (_plainText != null) return _plainText;
                var lang = new DynamicSyntaxLanguage("PlainText", false);
                var state = new DynamicLexicalState(0, "DefaultState") { DefaultTokenKey = "DefaultToken" };
                state.LexicalPatternGroups.Add(new LexicalPatternGroup(LexicalPatternType.Regex, "LineTerminatorToken", null, @"\n"));
                state.LexicalPatternGroups.Add(new LexicalPatternGroup(LexicalPatternType.Regex, "WhitespaceToken", null, @"[ \t]+"));
                lang.LexicalStates.Add(state);
                return _plainText = lang;
            }
        }
    }

    public class InvalidLanguageDefinitionException : Exception
    {
        public InvalidLanguageDefinitionException(string message) : base(message) { }
        public InvalidLanguageDefinitionException(string message, Exception inner) : base(message, inner) { }
    }

    /// <summary>There is no background parse here: parsing is done at each change, so waiting returns at once.</summary>
    public static class SemanticParserService
    {
        /// <summary>
        /// The body is empty, so the key is ignored; Actipro's version blocks until the parse
        /// request with that key has finished.
        /// </summary>
        public static void WaitForParse(string parseHashKey) { }
    }

    public static class SemanticParserServiceRequest
    {
        public static string GetParseHashKey(object document, object owner)
            => (document?.GetHashCode() ?? 0) + "_" + (owner?.GetHashCode() ?? 0);
    }
}

namespace ActiproSoftware.SyntaxEditor.Addons.Dynamic
{
    public enum LexicalPatternType { Explicit, Regex }

    public class LexicalPattern
    {
        public LexicalPattern() { }
        public LexicalPattern(string pattern) { Pattern = pattern; }
        public string Pattern { get; set; }
    }

    /// <summary>
    /// A token key and style with the patterns that produce it. Explicit patterns match literally
    /// (whole words for word patterns); regex patterns are .NET regular expressions.
    /// </summary>
    public class LexicalPatternGroup : Collection<LexicalPattern>
    {
        private System.Text.RegularExpressions.Regex _regex;

        public LexicalPatternGroup() { }
        public LexicalPatternGroup(LexicalPatternType type, string tokenKey, HighlightingStyle style, string patternValue)
        {
            Type = type; TokenKey = tokenKey; Style = style;
            if (!string.IsNullOrEmpty(patternValue)) Add(new LexicalPattern(patternValue));
        }

        public string Key { get; set; }
        public LexicalPatternType Type { get; set; }
        public string TokenKey { get; set; }
        public HighlightingStyle Style { get; set; }
        public bool CaseSensitive { get => _caseSensitive; set { _caseSensitive = value; _regex = null; } }
        private bool _caseSensitive = true;
        public string LookAhead { get => _lookAhead; set { _lookAhead = value; _regex = null; } }
        private string _lookAhead;
        public string LookBehind { get => _lookBehind; set { _lookBehind = value; _regex = null; } }
        private string _lookBehind;

        protected override void InsertItem(int index, LexicalPattern item) { base.InsertItem(index, item); _regex = null; }
        protected override void SetItem(int index, LexicalPattern item) { base.SetItem(index, item); _regex = null; }
        protected override void RemoveItem(int index) { base.RemoveItem(index); _regex = null; }
        protected override void ClearItems() { base.ClearItems(); _regex = null; }

        private static bool IsWordChar(char c) => char.IsLetterOrDigit(c) || c == '_';

        /// <summary>Length of the match at pos, or -1.</summary>
        internal int Match(string text, int pos)
        {
            if (Count == 0) return -1;
            if (_regex == null) _regex = Build();
            var m = _regex.Match(text, pos);
            return m.Success && m.Index == pos ? m.Length : -1;
        }

        private System.Text.RegularExpressions.Regex Build()
        {
            var alts = new List<string>();
            if (Type == LexicalPatternType.Explicit)
            {
                var pats = new List<string>();
                foreach (var p in this) if (!string.IsNullOrEmpty(p.Pattern) && !pats.Contains(p.Pattern)) pats.Add(p.Pattern);
                pats.Sort((a, b) => b.Length.CompareTo(a.Length));
                foreach (var p in pats)
                {
                    string alt = System.Text.RegularExpressions.Regex.Escape(p);
                    if (LookBehind == null && IsWordChar(p[0])) alt = @"(?<![\w])" + alt;
                    if (LookAhead == null && IsWordChar(p[p.Length - 1])) alt += @"(?![\w])";
                    alts.Add(alt);
                }
            }
            else
            {
                foreach (var p in this) if (!string.IsNullOrEmpty(p.Pattern)) alts.Add("(?:" + p.Pattern + ")");
            }
            if (alts.Count == 0) alts.Add("(?!)");
            string pattern = @"\G" + (LookBehind != null ? "(?<=" + LookBehind + ")" : "") + "(?:" + string.Join("|", alts) + ")" + (LookAhead != null ? "(?=" + LookAhead + ")" : "");
            var options = System.Text.RegularExpressions.RegexOptions.Multiline | System.Text.RegularExpressions.RegexOptions.CultureInvariant;
            if (!CaseSensitive) options |= System.Text.RegularExpressions.RegexOptions.IgnoreCase;
            try { return new System.Text.RegularExpressions.Regex(pattern, options); }
            catch (ArgumentException ex) { throw new InvalidLanguageDefinitionException("Invalid pattern in group '" + (Key ?? TokenKey) + "': " + ex.Message, ex); }
        }
    }

    public class LexicalPatternGroupCollection : Collection<LexicalPatternGroup>
    {
        /// <summary>The group with this Key, else the first with this TokenKey; Nothing if none.</summary>
        public LexicalPatternGroup this[string key]
        {
            get
            {
                foreach (var g in this) if (string.Equals(g.Key, key, StringComparison.Ordinal)) return g;
                foreach (var g in this) if (string.Equals(g.TokenKey, key, StringComparison.Ordinal)) return g;
                return null;
            }
        }
    }

    /// <summary>Start and end pattern groups that enter and leave a lexical state.</summary>
    public class DynamicLexicalScope
    {
        public LexicalPatternGroup StartLexicalPatternGroup { get; set; }
        public LexicalPatternGroup EndLexicalPatternGroup { get; set; }
    }

    public class DynamicLexicalState : ILexicalState
    {
        public DynamicLexicalState() : this(0, "State") { }
        public DynamicLexicalState(int id, string key)
        {
            Id = id; Key = key;
            LexicalScopes = new LexicalScopeCollection();
            ChildLexicalStates = new LexicalStateCollection();
            LexicalPatternGroups = new LexicalPatternGroupCollection();
        }
        public int Id { get; set; }
        public string Key { get; set; }
        public string DefaultTokenKey { get; set; }
        public HighlightingStyle DefaultHighlightingStyle { get; set; }
        /// <summary>When set, text inside this state is lexed with that state's patterns and child states (a nested language).</summary>
        public ILexicalState LexicalStateTransitionLexicalState { get; set; }
        public LexicalScopeCollection LexicalScopes { get; }
        public LexicalStateCollection ChildLexicalStates { get; }
        public LexicalPatternGroupCollection LexicalPatternGroups { get; }
        public SyntaxLanguage Language { get; internal set; }
        public override string ToString() => Key;
    }

    /// <summary>A language whose lexer is described by an XML definition (see LanguageXmlLoader for the subset read).</summary>
    public class DynamicSyntaxLanguage : SyntaxLanguage
    {
        public DynamicSyntaxLanguage() { }
        public DynamicSyntaxLanguage(string key, bool secure) : base(key, secure) { }

        public static DynamicSyntaxLanguage LoadFromXml(string path)
        {
            using (var s = File.OpenRead(path)) return LanguageXmlLoader.Load(s);
        }

        public static DynamicSyntaxLanguage LoadFromXml(Stream stream)
        {
            if (stream == null) throw new InvalidLanguageDefinitionException("The language definition stream is Nothing.");
            return LanguageXmlLoader.Load(stream);
        }
    }

    /// <summary>Dynamic language whose documents get outlining nodes from GetTokenOutliningAction.</summary>
    public class DynamicOutliningSyntaxLanguage : DynamicSyntaxLanguage
    {
        public DynamicOutliningSyntaxLanguage() { ResetLineCommentDelimiter(); }
        public DynamicOutliningSyntaxLanguage(string key, bool secure) : base(key, secure) { ResetLineCommentDelimiter(); }
    }
}
