// Stand-in for Actipro SyntaxEditor 4.x tokens and text streams (IToken, TokenBase, TokenCollection, TextRange, TextStream, TokenStream) and the dynamic lexer, written from the query editor's calls.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using ActiproSoftware.SyntaxEditor.Addons.Dynamic;

namespace ActiproSoftware.SyntaxEditor
{
    public class TextRange
    {
        public static readonly TextRange Deleted = new TextRange(-1, -1);
        public TextRange(int offset) : this(offset, offset) { }
        public TextRange(int startOffset, int endOffset) { StartOffset = startOffset; EndOffset = endOffset; }
        public int StartOffset { get; }
        public int EndOffset { get; }
        public int Length => Math.Abs(EndOffset - StartOffset);
        public bool IsDeleted => StartOffset < 0;
        public int FirstOffset => Math.Min(StartOffset, EndOffset);
        public int LastOffset => Math.Max(StartOffset, EndOffset);
        public bool Contains(int offset) => offset >= FirstOffset && offset <= LastOffset;
        public override string ToString() => StartOffset + "-" + EndOffset;
    }

    public interface IToken
    {
        string Key { get; }
        int StartOffset { get; }
        int EndOffset { get; }
        int Length { get; }
        TextRange TextRange { get; }
        SyntaxLanguage Language { get; }
        ILexicalState LexicalState { get; }
        HighlightingStyle HighlightingStyle { get; }
        bool IsDocumentEnd { get; }
    }

    public class TokenBase : IToken
    {
        internal TokenBase(string key, int start, int end, SyntaxLanguage language, ILexicalState state, HighlightingStyle style)
        {
            Key = key; StartOffset = start; EndOffset = end; Language = language; LexicalState = state; HighlightingStyle = style;
        }
        public string Key { get; }
        public int StartOffset { get; internal set; }
        public int EndOffset { get; internal set; }
        public int Length => EndOffset - StartOffset;
        public TextRange TextRange => new TextRange(StartOffset, EndOffset);
        public SyntaxLanguage Language { get; }
        public ILexicalState LexicalState { get; }
        public HighlightingStyle HighlightingStyle { get; }
        public bool IsDocumentEnd => Key == "DocumentEndToken";
        /// <summary>The lexer's state stack where the token starts (lets a change be lexed again from a nearby token).</summary>
        internal object LexStack;
        public override string ToString() => Key + "[" + StartOffset + "-" + EndOffset + "]";
    }

    /// <summary>The document's tokens in order; the last one is the zero-length "DocumentEndToken".</summary>
    public class TokenCollection : ReadOnlyCollection<TokenBase>
    {
        internal TokenCollection(Document document, IList<TokenBase> tokens) : base(tokens) { Document = document; }
        public Document Document { get; }

        /// <summary>Index of the token holding the offset (the document end token for offsets at or past the end).</summary>
        public int IndexOf(int offset)
        {
            if (Count == 0) return -1;
            int lo = 0, hi = Count - 1;
            if (offset >= this[hi].StartOffset) return hi;
            if (offset <= 0) return 0;
            while (lo < hi)
            {
                int mid = (lo + hi + 1) / 2;
                if (this[mid].StartOffset <= offset) lo = mid; else hi = mid - 1;
            }
            return lo;
        }
    }

    /// <summary>A position in a document and the token there; moves by tokens or characters.</summary>
    public class TextStream
    {
        private int _offset;
        private int _index;

        internal TextStream(Document document, int offset) { Document = document; Offset = offset; }

        public Document Document { get; }
        private TokenCollection Tokens => Document.Tokens;

        public int Offset
        {
            get => _offset;
            set { _offset = Math.Max(0, Math.Min(value, Document.Length)); _index = Tokens.IndexOf(_offset); }
        }

        public IToken Token => _index >= 0 && _index < Tokens.Count ? Tokens[_index] : null;
        public string TokenText => Document.GetTokenText(Token);
        public bool IsAtTokenStart => Token != null && _offset == Token.StartOffset;
        public bool IsAtDocumentStart => _offset == 0;
        public bool IsAtDocumentEnd => _offset >= Document.Length;

        public void GoToCurrentTokenStart() { if (Token != null) _offset = Token.StartOffset; }

        public bool GoToPreviousToken()
        {
            if (_index <= 0) return false;
            _index--; _offset = Tokens[_index].StartOffset; return true;
        }

        public bool GoToNextToken()
        {
            if (_index < 0 || _index >= Tokens.Count - 1) return false;
            _index++; _offset = Tokens[_index].StartOffset; return true;
        }

        private int ReverseIndex() => Token != null && _offset > Token.StartOffset ? _index : _index - 1;

        /// <summary>The token just before the offset (the current one when inside it), without moving; Nothing at the start.</summary>
        public IToken PeekTokenReverse() { int i = ReverseIndex(); return i >= 0 ? Tokens[i] : null; }

        /// <summary>Moves to the start of the token just before the offset and returns it; Nothing at the start.</summary>
        public IToken ReadTokenReverse()
        {
            int i = ReverseIndex();
            if (i < 0) return null;
            _index = i; _offset = Tokens[i].StartOffset; return Tokens[i];
        }

        /// <summary>Returns the current token and moves to the next one.</summary>
        public IToken ReadToken() { var t = Token; GoToNextToken(); return t; }
        public IToken PeekToken() => Token;

        public char PeekCharacter() => _offset < Document.Length ? Document.Text[_offset] : '\0';
        public char ReadCharacter() { char c = PeekCharacter(); if (_offset < Document.Length) Offset = _offset + 1; return c; }
        public char ReadCharacterReverse() { if (_offset == 0) return '\0'; Offset = _offset - 1; return Document.Text[_offset]; }

        private static readonly string Open = "([{", Close = ")]}";

        /// <summary>From an opening bracket token, moves to its closing partner.</summary>
        public bool GoToNextMatchingToken(IToken token)
        {
            string text = Document.GetTokenText(token);
            if (text.Length != 1 || Open.IndexOf(text[0]) < 0) return false;
            string close = Close[Open.IndexOf(text[0])].ToString();
            int depth = 0;
            for (int i = Tokens.IndexOf(token.StartOffset); i < Tokens.Count; i++)
            {
                string t = Document.GetTokenText(Tokens[i]);
                if (t == text) depth++;
                else if (t == close && --depth == 0) { _index = i; _offset = Tokens[i].StartOffset; return true; }
            }
            return false;
        }

        /// <summary>From a closing bracket token, moves to its opening partner.</summary>
        public bool GoToPreviousMatchingToken(IToken token)
        {
            string text = Document.GetTokenText(token);
            if (text.Length != 1 || Close.IndexOf(text[0]) < 0) return false;
            string open = Open[Close.IndexOf(text[0])].ToString();
            int depth = 0;
            for (int i = Tokens.IndexOf(token.StartOffset); i >= 0; i--)
            {
                string t = Document.GetTokenText(Tokens[i]);
                if (t == text) depth++;
                else if (t == open && --depth == 0) { _index = i; _offset = Tokens[i].StartOffset; return true; }
            }
            return false;
        }
    }

    /// <summary>Token cursor handed to GetTokenOutliningAction.</summary>
    public class TokenStream
    {
        private readonly IList<TokenBase> _tokens;
        internal TokenStream(IList<TokenBase> tokens, int position) { _tokens = tokens; Position = position; }
        public int Position { get; set; }
        public IToken Peek() => Position >= 0 && Position < _tokens.Count ? _tokens[Position] : null;
        public IToken Read() { var t = Peek(); Position++; return t; }
        public bool IsDone => Position >= _tokens.Count;
    }

    /// <summary>
    /// Lexer of the dynamic languages. At each position it tries, in the innermost state, the end of the scope
    /// that entered it, the start scopes of its child states and its pattern groups, and takes the longest match
    /// (ties in that order, groups in their order). Unmatched text becomes the state's default token. After an edit
    /// only the stretch from just before the change until the tokens are back in step is lexed again.
    /// </summary>
    internal static class DynamicLexer
    {
        private sealed class Frame
        {
            public ILexicalState State;
            public DynamicLexicalScope Scope;
            public Frame Parent;
        }

        private static bool SameStack(Frame a, Frame b)
        {
            while (a != null && b != null)
            {
                if (!ReferenceEquals(a, b) && (a.State != b.State || a.Scope != b.Scope)) return false;
                if (ReferenceEquals(a, b)) return true;
                a = a.Parent; b = b.Parent;
            }
            return a == null && b == null;
        }

        /// <summary>Longer texts get the plain tokens (lines, whitespace, words) instead of the language's.</summary>
        internal const int MaxLexLength = 1000000;

        private static ILexicalState Source(ILexicalState s) => s.LexicalStateTransitionLexicalState ?? s;

        /// <summary>
        /// Tokens of the text. With the tokens of the text before a change (offset, removed and inserted lengths), lexing
        /// starts again a little before the change and stops once it is back in step with the old tokens after it.
        /// </summary>
        internal static List<TokenBase> Lex(SyntaxLanguage lang, string text, IList<TokenBase> old = null, int changeOffset = 0, int removed = 0, int inserted = 0)
        {
            var root = lang.DefaultLexicalState;
            if (root == null || text.Length > MaxLexLength || ReferenceEquals(lang, SyntaxLanguage.PlainText)) return PlainLex(lang, root, text);
            var tokens = new List<TokenBase>();
            var stack = new Frame { State = root };
            int pos = 0, defStart = -1, delta = inserted - removed, syncFrom = int.MaxValue, j = 0;
            ILexicalState defState = null;
            Frame defStack = null;

            if (old != null && old.Count > 0)
            {
                int k = 0;
                while (k < old.Count - 1 && old[k].EndOffset <= changeOffset - 16) k++;
                k = Math.Max(0, k - 1);
                if (old[k].LexStack is Frame f)
                {
                    for (int i = 0; i < k; i++) tokens.Add(old[i]);
                    pos = old[k].StartOffset; stack = f; j = k;
                    syncFrom = changeOffset + inserted + 8;
                }
            }

            void Add(TokenBase t, Frame st) { t.LexStack = st; tokens.Add(t); }

            void Flush(int end)
            {
                if (defStart >= 0 && end > defStart)
                    Add(new TokenBase(defState.DefaultTokenKey ?? "DefaultToken", defStart, end, defState.Language ?? lang, defState, defState.DefaultHighlightingStyle), defStack);
                defStart = -1;
            }

            while (pos < text.Length)
            {
                if (defStart < 0 && pos >= syncFrom)
                {
                    while (j < old.Count && old[j].StartOffset + delta < pos) j++;
                    if (j < old.Count && old[j].StartOffset + delta == pos && !old[j].IsDocumentEnd && SameStack((Frame)old[j].LexStack, stack))
                    {
                        for (; j < old.Count; j++)
                        {
                            var o = old[j];
                            tokens.Add(new TokenBase(o.Key, o.StartOffset + delta, o.EndOffset + delta, o.Language, o.LexicalState, o.HighlightingStyle) { LexStack = o.LexStack });
                        }
                        return tokens;
                    }
                }
                var frame = stack;
                var src = Source(frame.State);
                int bestLen = -1, kind = 0; // 1 end, 2 enter, 3 group
                LexicalPatternGroup bestGroup = null; ILexicalState bestState = null; DynamicLexicalScope bestScope = null;

                if (frame.Scope?.EndLexicalPatternGroup != null)
                {
                    int l = frame.Scope.EndLexicalPatternGroup.Match(text, pos);
                    if (l >= 0) { bestLen = l; kind = 1; bestGroup = frame.Scope.EndLexicalPatternGroup; }
                }
                foreach (var child in src.ChildLexicalStates)
                    foreach (var scope in child.LexicalScopes)
                    {
                        if (scope.StartLexicalPatternGroup == null) continue;
                        int l = scope.StartLexicalPatternGroup.Match(text, pos);
                        if (l > 0 && l > bestLen) { bestLen = l; kind = 2; bestGroup = scope.StartLexicalPatternGroup; bestState = child; bestScope = scope; }
                    }
                if (src is DynamicLexicalState ds)
                    foreach (var g in ds.LexicalPatternGroups)
                    {
                        int l = g.Match(text, pos);
                        if (l > 0 && l > bestLen) { bestLen = l; kind = 3; bestGroup = g; }
                    }

                if (kind == 1)
                {
                    Flush(pos);
                    var st = frame.State;
                    if (bestLen > 0)
                        Add(new TokenBase(bestGroup.TokenKey ?? st.DefaultTokenKey ?? "DefaultToken", pos, pos + bestLen, st.Language ?? lang, st, bestGroup.Style ?? st.DefaultHighlightingStyle), stack);
                    if (stack.Parent != null) stack = stack.Parent;
                    pos += bestLen;
                }
                else if (kind == 2)
                {
                    Flush(pos);
                    var before = stack;
                    stack = new Frame { State = bestState, Scope = bestScope, Parent = stack };
                    Add(new TokenBase(bestGroup.TokenKey ?? bestState.DefaultTokenKey ?? "DefaultToken", pos, pos + bestLen, bestState.Language ?? lang, bestState, bestGroup.Style ?? bestState.DefaultHighlightingStyle), before);
                    pos += bestLen;
                }
                else if (kind == 3)
                {
                    Flush(pos);
                    Add(new TokenBase(bestGroup.TokenKey ?? src.DefaultTokenKey ?? "DefaultToken", pos, pos + bestLen, src.Language ?? lang, src, bestGroup.Style ?? src.DefaultHighlightingStyle), stack);
                    pos += bestLen;
                }
                else
                {
                    if (defStart < 0 || defState != src) { Flush(pos); defStart = pos; defState = src; defStack = stack; }
                    pos++;
                }
            }
            Flush(pos);
            var last = Source(stack.State);
            Add(new TokenBase("DocumentEndToken", text.Length, text.Length, last.Language ?? lang, last, null), stack);
            return tokens;
        }

        /// <summary>Line ends, runs of spaces/tabs and runs of other characters, in one pass.</summary>
        private static List<TokenBase> PlainLex(SyntaxLanguage lang, ILexicalState state, string text)
        {
            var tokens = new List<TokenBase>();
            var style = state?.DefaultHighlightingStyle;
            int i = 0;
            while (i < text.Length)
            {
                int start = i; char c = text[i];
                string key;
                if (c == '\n') { i++; key = "LineTerminatorToken"; }
                else if (c == ' ' || c == '\t') { while (i < text.Length && (text[i] == ' ' || text[i] == '\t')) i++; key = "WhitespaceToken"; }
                else { while (i < text.Length && text[i] != '\n' && text[i] != ' ' && text[i] != '\t') i++; key = state?.DefaultTokenKey ?? "DefaultToken"; }
                tokens.Add(new TokenBase(key, start, i, lang, state, style));
            }
            tokens.Add(new TokenBase("DocumentEndToken", text.Length, text.Length, lang, state, null));
            return tokens;
        }
    }
}
