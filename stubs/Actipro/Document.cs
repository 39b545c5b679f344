// Stand-in for Actipro SyntaxEditor 4.x Document (text, lines, tokens, undo/redo, outlining, indicators, file load/save and exports), written from the query editor's calls.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;

namespace ActiproSoftware.SyntaxEditor
{
    /// <summary>
    /// The text of an editor. Line ends are kept as "\n" (files are read with any line end). Every change re-lexes
    /// the text with the language, so Tokens are always current; outlining nodes are rebuilt when Mode is Automatic.
    /// </summary>
    public class Document : Component
    {
        private string _text = "";
        private SyntaxLanguage _language;
        private bool _modified, _readOnly, _lexicalParsingEnabled = true;
        private List<int> _lineStarts = new List<int> { 0 };
        private TokenCollection _tokens;
        private bool _settingText;

        public Document()
        {
            UndoRedo = new UndoRedoManager(this);
            Outlining = new OutliningManager(this);
            SpanIndicatorLayers = new SpanIndicatorLayerCollection();
            LineIndicators = new LineIndicatorCollection(this);
            Lines = new DocumentLineCollection(this);
            FindReplace = new DocumentFindReplace(this);
            Language = SyntaxLanguage.PlainText;
        }

        internal event EventHandler<DocumentModificationEventArgs> TextChangingInternal;
        internal event EventHandler<DocumentModificationEventArgs> TextChangedInternal;
        internal event EventHandler ModifiedChangedInternal;
        internal event EventHandler ReadOnlyChangedInternal;
        internal event EventHandler ParsedInternal;
        internal event EventHandler<UndoRedoStateChangedEventArgs> UndoRedoStateChangedInternal;

        /// <summary>Setting the text clears undo and the Modified flag.</summary>
        public string Text
        {
            get => _text;
            set
            {
                _settingText = true;
                try { Modify(0, _text.Length, value, DocumentModificationType.Replace, true, false); }
                finally { _settingText = false; }
                UndoRedo.Clear();
                Modified = false;
            }
        }

        public int Length => _text.Length;
        public string Filename { get; set; }
        public string HeaderText { get; set; }
        /// <summary>
        /// This is only stored here and nothing reads it, while in SyntaxEditor it turns on the
        /// marking of changed lines in the editor margin.
        /// </summary>
        public bool LineModificationMarkingEnabled { get; set; }
        /// <summary>
        /// This is only stored and no semantic parse ever runs here, while in SyntaxEditor it
        /// decides whether the language's semantic parser runs.
        /// </summary>
        public bool SemanticParsingEnabled { get; set; } = true;

        public bool LexicalParsingEnabled
        {
            get => _lexicalParsingEnabled;
            set { _lexicalParsingEnabled = value; Reparse(null); }
        }

        public bool Modified
        {
            get => _modified;
            set { if (_modified == value) return; _modified = value; ModifiedChangedInternal?.Invoke(this, EventArgs.Empty); }
        }

        public bool ReadOnly
        {
            get => _readOnly;
            set { if (_readOnly == value) return; _readOnly = value; ReadOnlyChangedInternal?.Invoke(this, EventArgs.Empty); }
        }

        public SyntaxLanguage Language
        {
            get => _language;
            set
            {
                if (_language != null) _language.Changed -= Language_Changed;
                _language = value ?? SyntaxLanguage.PlainText;
                _language.Changed += Language_Changed;
                Reparse(null);
            }
        }

        private void Language_Changed(object sender, EventArgs e) => Reparse(null);

        public void ResetLanguage() => Language = SyntaxLanguage.PlainText;

        public void LoadLanguageFromXml(string path) => Language = Addons.Dynamic.DynamicSyntaxLanguage.LoadFromXml(path);

        public OutliningManager Outlining { get; }
        public UndoRedoManager UndoRedo { get; }
        public SpanIndicatorLayerCollection SpanIndicatorLayers { get; }
        public LineIndicatorCollection LineIndicators { get; }
        public DocumentLineCollection Lines { get; }
        public DocumentFindReplace FindReplace { get; }
        public TokenCollection Tokens => _tokens;

        public TextStream GetTextStream(int offset) => new TextStream(this, offset);

        public string GetTokenText(IToken token)
            => token == null ? "" : GetSubstring(token.StartOffset, token.Length);

        public string GetSubstring(int offset, int length)
        {
            offset = Math.Max(0, Math.Min(offset, _text.Length));
            length = Math.Max(0, Math.Min(length, _text.Length - offset));
            return _text.Substring(offset, length);
        }

        public string GetSubstring(TextRange range) => GetSubstring(range.FirstOffset, range.Length);

        public void ReplaceText(DocumentModificationType type, int offset, int length, string text)
            => Modify(offset, length, text, type, true, false);

        public void InsertText(DocumentModificationType type, int offset, string text)
            => Modify(offset, 0, text, type, true, false);

        public void DeleteText(DocumentModificationType type, int offset, int length)
            => Modify(offset, length, "", type, true, false);

        public TextStatistics GetTextStatistics() => new TextStatistics(_text);

        public void LoadFile(string path) { LoadFile(path, null); }

        public void LoadFile(string path, Encoding encoding)
        {
            string text;
            using (var fs = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            using (var rdr = encoding == null ? new StreamReader(fs, true) : new StreamReader(fs, encoding))
                text = rdr.ReadToEnd();
            Text = text;
            Filename = path;
        }

        public void SaveFile(string path, LineTerminator lineTerminator)
        {
            File.WriteAllText(path, WithLineTerminator(_text, lineTerminator));
            Filename = path;
        }

        internal static string WithLineTerminator(string text, LineTerminator lt)
            => lt == LineTerminator.CrLf ? text.Replace("\n", "\r\n") : lt == LineTerminator.Cr ? text.Replace('\n', '\r') : text;

        /// <summary>The text as HTML with each token coloured by its highlighting style.</summary>
        public void SaveFileAsHtml(string path, HtmlExportType exportType, LineTerminator lineTerminator, string title)
        {
            var sb = new StringBuilder();
            if (exportType == HtmlExportType.Complete)
            {
                sb.Append("<!DOCTYPE html>\n<html><head><meta charset=\"utf-8\"><title>")
                  .Append(System.Net.WebUtility.HtmlEncode(HeaderText ?? title ?? Filename ?? "")).Append("</title></head><body>\n");
                if (!string.IsNullOrEmpty(title)) sb.Append("<!-- ").Append(System.Net.WebUtility.HtmlEncode(title)).Append(" -->\n");
            }
            sb.Append("<pre style=\"font-family: Consolas, monospace;\">");
            foreach (var t in _tokens)
            {
                if (t.Length == 0) continue;
                string text = System.Net.WebUtility.HtmlEncode(GetTokenText(t));
                var st = t.HighlightingStyle;
                if (st == null || (st.ForeColor.IsEmpty && st.BackColor.IsEmpty && !st.Bold && !st.Italic)) { sb.Append(text); continue; }
                sb.Append("<span style=\"");
                if (!st.ForeColor.IsEmpty) sb.Append("color:").Append(ColorTranslator.ToHtml(Color.FromArgb(st.ForeColor.ToArgb()))).Append(';');
                if (!st.BackColor.IsEmpty) sb.Append("background-color:").Append(ColorTranslator.ToHtml(Color.FromArgb(st.BackColor.ToArgb()))).Append(';');
                if (st.Bold) sb.Append("font-weight:bold;");
                if (st.Italic) sb.Append("font-style:italic;");
                sb.Append("\">").Append(text).Append("</span>");
            }
            sb.Append("</pre>\n");
            if (exportType == HtmlExportType.Complete) sb.Append("</body></html>\n");
            File.WriteAllText(path, WithLineTerminator(sb.ToString(), lineTerminator));
        }

        public void SaveFileAsRtf(string path, Font font)
        {
            File.WriteAllText(path, ToRtf(font ?? Control.DefaultFont, SystemColors.WindowText, false));
        }

        /// <summary>RTF of the text with token colours; the editor shows its text through this.</summary>
        internal string ToRtf(Font font, Color defaultFore, bool underlineIndicators)
        {
            var colors = new List<Color> { defaultFore };
            int ColorIndex(Color c)
            {
                if (c.IsEmpty) return 1;
                int argb = c.ToArgb();
                for (int i = 0; i < colors.Count; i++) if (colors[i].ToArgb() == argb) return i + 1;
                colors.Add(c); return colors.Count;
            }
            bool[] marked = null;
            var markAll = underlineIndicators ? SpanIndicatorLayers["FindReplaceMarkAll"] : null;
            if (markAll != null && markAll.Count > 0)
            {
                marked = new bool[_text.Length];
                foreach (var layer in new[] { markAll })
                    foreach (var ind in layer.Indicators)
                        for (int i = Math.Max(0, ind.TextRange.FirstOffset); i < Math.Min(_text.Length, ind.TextRange.LastOffset); i++) marked[i] = true;
            }
            var body = new StringBuilder(_text.Length * 2);
            int cur = -1; bool bold = false, italic = false, ul = false;
            foreach (var t in _tokens)
            {
                if (t.Length == 0) continue;
                var st = t.HighlightingStyle;
                int ci = ColorIndex(st == null ? Color.Empty : st.ForeColor);
                if (ci != cur) { body.Append("\\cf").Append(ci).Append(' '); cur = ci; }
                bool b = st != null && st.Bold, it = st != null && st.Italic;
                if (b != bold) { body.Append(b ? "\\b " : "\\b0 "); bold = b; }
                if (it != italic) { body.Append(it ? "\\i " : "\\i0 "); italic = it; }
                for (int i = t.StartOffset; i < t.EndOffset; i++)
                {
                    bool u = (marked != null && marked[i]) || (st != null && st.Underline);
                    if (u != ul) { body.Append(u ? "\\ul " : "\\ulnone "); ul = u; }
                    char c = _text[i];
                    if (c == '\\' || c == '{' || c == '}') body.Append('\\').Append(c);
                    else if (c == '\n') body.Append("\\par\n");
                    else if (c == '\t') body.Append("\\tab ");
                    else if (c > 127) body.Append("\\u").Append((int)(short)c).Append('?');
                    else body.Append(c);
                }
            }
            var sb = new StringBuilder(body.Length + 300);
            sb.Append("{\\rtf1\\ansi\\deff0{\\fonttbl{\\f0\\fmodern ").Append(font.Name).Append(";}}{\\colortbl ;");
            foreach (var c in colors) sb.Append("\\red").Append(c.R).Append("\\green").Append(c.G).Append("\\blue").Append(c.B).Append(';');
            sb.Append("}\\f0\\fs").Append((int)Math.Round(font.SizeInPoints * 2)).Append(' ');
            sb.Append(body).Append('}');
            return sb.ToString();
        }

        internal static string Normalize(string s)
            => string.IsNullOrEmpty(s) ? "" : s.IndexOf('\r') < 0 ? s : s.Replace("\r\n", "\n").Replace('\r', '\n');

        /// <summary>The one place the text changes.</summary>
        internal void Modify(int offset, int length, string text, DocumentModificationType type, bool programmatic, bool typing, bool undoRedo = false)
        {
            text = Normalize(text);
            offset = Math.Max(0, Math.Min(offset, _text.Length));
            length = Math.Max(0, Math.Min(length, _text.Length - offset));
            string removed = _text.Substring(offset, length);
            var e = new DocumentModificationEventArgs(this, type, offset, removed, text, programmatic, undoRedo) { IsTextReset = _settingText };
            TextChangingInternal?.Invoke(this, e);
            _text = _text.Substring(0, offset) + text + _text.Substring(offset + length);
            if (!undoRedo) UndoRedo.Record(offset, removed, text, typing);
            int oldLines = _lineStarts.Count;
            RebuildLines();
            LineIndicators.OnModified(Lines.IndexOf(offset), _lineStarts.Count - oldLines, removed.Contains('\n') || text.Contains('\n'));
            SpanIndicatorLayers.OnModified(offset, length, text.Length);
            Reparse(e);
            Modified = true;
            TextChangedInternal?.Invoke(this, e);
        }

        private void RebuildLines()
        {
            var starts = new List<int> { 0 };
            for (int i = _text.IndexOf('\n'); i >= 0; i = _text.IndexOf('\n', i + 1)) starts.Add(i + 1);
            _lineStarts = starts;
        }

        internal IList<int> LineStarts => _lineStarts;

        private SyntaxLanguage _tokensLanguage;

        /// <summary>Lexes the text again: from near the change when the language is the one of the current tokens, else all of it.</summary>
        internal void Reparse(DocumentModificationEventArgs e)
        {
            var lang = _lexicalParsingEnabled ? _language : SyntaxLanguage.PlainText;
            List<TokenBase> list;
            try
            {
                if (e != null && _tokens != null && ReferenceEquals(lang, _tokensLanguage))
                    list = lang.Tokenize(_text, _tokens, e.Offset, e.DeletedText.Length, e.InsertedText.Length);
                else list = lang.Tokenize(_text);
            }
            catch (Exception) { lang = SyntaxLanguage.PlainText; list = lang.Tokenize(_text); }
            _tokensLanguage = lang;
            _tokens = new TokenCollection(this, list);
            Outlining.Rebuild(_language, list, e ?? new DocumentModificationEventArgs(this, DocumentModificationType.Replace, 0, "", "", true, false));
            ParsedInternal?.Invoke(this, EventArgs.Empty);
        }

        internal void RaiseUndoRedoStateChanged(bool changed)
            => UndoRedoStateChangedInternal?.Invoke(this, new UndoRedoStateChangedEventArgs(changed));
    }

    public class DocumentLine
    {
        private readonly Document _doc;
        internal DocumentLine(Document doc, int index) { _doc = doc; Index = index; }
        public int Index { get; }
        public int StartOffset => _doc.LineStarts[Index];
        /// <summary>Offset of the line end, before its "\n".</summary>
        public int EndOffset => Index + 1 < _doc.LineStarts.Count ? _doc.LineStarts[Index + 1] - 1 : _doc.Length;
        public int Length => EndOffset - StartOffset;
        public string Text => _doc.GetSubstring(StartOffset, Length);
        public TextRange TextRange => new TextRange(StartOffset, EndOffset);
        public DocumentLineIndicators LineIndicators => new DocumentLineIndicators(_doc, Index);
    }

    public class DocumentLineCollection : IEnumerable<DocumentLine>
    {
        private readonly Document _doc;
        internal DocumentLineCollection(Document doc) { _doc = doc; }
        public int Count => _doc.LineStarts.Count;
        public DocumentLine this[int index] => new DocumentLine(_doc, Math.Max(0, Math.Min(index, Count - 1)));

        /// <summary>Index of the line holding the offset.</summary>
        public int IndexOf(int offset)
        {
            var s = _doc.LineStarts;
            int lo = 0, hi = s.Count - 1;
            while (lo < hi) { int mid = (lo + hi + 1) / 2; if (s[mid] <= offset) lo = mid; else hi = mid - 1; }
            return lo;
        }

        public IEnumerator<DocumentLine> GetEnumerator() { for (int i = 0; i < Count; i++) yield return this[i]; }
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>Undo and redo of text changes; consecutive typed characters undo together.</summary>
    public class UndoRedoManager
    {
        private sealed class Entry { public int Offset; public string Removed; public string Inserted; public bool Typing; }
        private readonly Document _doc;
        private readonly List<Entry> _undo = new List<Entry>(), _redo = new List<Entry>();
        internal UndoRedoManager(Document doc) { _doc = doc; }

        public bool CanUndo => _undo.Count > 0;
        public bool CanRedo => _redo.Count > 0;

        public void Undo()
        {
            if (!CanUndo) return;
            bool u = CanUndo, r = CanRedo;
            var e = _undo[_undo.Count - 1]; _undo.RemoveAt(_undo.Count - 1);
            _redo.Add(e);
            _doc.Modify(e.Offset, e.Inserted.Length, e.Removed, DocumentModificationType.Replace, true, false, true);
            _doc.RaiseUndoRedoStateChanged(u != CanUndo || r != CanRedo);
        }

        public void Redo()
        {
            if (!CanRedo) return;
            bool u = CanUndo, r = CanRedo;
            var e = _redo[_redo.Count - 1]; _redo.RemoveAt(_redo.Count - 1);
            _undo.Add(e);
            _doc.Modify(e.Offset, e.Removed.Length, e.Inserted, DocumentModificationType.Replace, true, false, true);
            _doc.RaiseUndoRedoStateChanged(u != CanUndo || r != CanRedo);
        }

        public void Clear()
        {
            bool changed = CanUndo || CanRedo;
            _undo.Clear(); _redo.Clear();
            if (changed) _doc.RaiseUndoRedoStateChanged(true);
        }

        internal void Record(int offset, string removed, string inserted, bool typing)
        {
            if (removed.Length == 0 && inserted.Length == 0) return;
            bool u = CanUndo, r = CanRedo;
            _redo.Clear();
            var last = _undo.Count > 0 ? _undo[_undo.Count - 1] : null;
            if (typing && last != null && last.Typing && removed.Length == 0 && last.Offset + last.Inserted.Length == offset
                && !(inserted == "\n") && !char.IsWhiteSpace(last.Inserted[last.Inserted.Length - 1]) == !char.IsWhiteSpace(inserted[0]))
                last.Inserted += inserted;
            else
            {
                _undo.Add(new Entry { Offset = offset, Removed = removed, Inserted = inserted, Typing = typing });
                if (_undo.Count > 1000) _undo.RemoveAt(0);
            }
            _doc.RaiseUndoRedoStateChanged(u != CanUndo || r != CanRedo);
        }
    }

    /// <summary>Outlining nodes found by the language's GetTokenOutliningAction. Nothing is drawn: Expanded is only kept.</summary>
    public class OutliningManager
    {
        private readonly Document _doc;
        internal OutliningManager(Document doc) { _doc = doc; RootNode = new OutliningNode(doc, null, 0); }
        public OutliningMode Mode { get; set; } = OutliningMode.Automatic;
        public OutliningNode RootNode { get; private set; }

        internal void Rebuild(SyntaxLanguage lang, List<TokenBase> tokens, DocumentModificationEventArgs e)
        {
            var root = new OutliningNode(_doc, null, 0) { EndOffset = _doc.Length };
            if (Mode == OutliningMode.Automatic && tokens.Count < 200000)
            {
                try
                {
                    var open = new List<OutliningNode>();
                    var stream = new TokenStream(tokens, 0);
                    for (int i = 0; i < tokens.Count; i++)
                    {
                        stream.Position = i;
                        string key = null; var action = OutliningNodeAction.None;
                        lang.GetTokenOutliningAction(stream, ref key, ref action);
                        if (action == OutliningNodeAction.Start)
                        {
                            var parent = open.Count > 0 ? open[open.Count - 1] : root;
                            var node = new OutliningNode(_doc, parent, tokens[i].StartOffset) { Key = key, EndOffset = _doc.Length };
                            parent.Add(node); open.Add(node);
                        }
                        else if (action == OutliningNodeAction.End)
                        {
                            int at = open.FindLastIndex(n => n.Key == key);
                            if (at >= 0) { open[at].EndOffset = tokens[i].EndOffset; open.RemoveRange(at, open.Count - at); }
                        }
                    }
                    foreach (var n in root.Descendants()) lang.SetOutliningNodeCollapsedText(n);
                    lang.RaiseAutomaticOutliningComplete(_doc, e);
                }
                catch (Exception) { }
            }
            RootNode = root;
        }
    }

    public class OutliningNode : Collection<OutliningNode>
    {
        internal OutliningNode(Document doc, OutliningNode parent, int startOffset) { Document = doc; ParentNode = parent; StartOffset = startOffset; }
        public Document Document { get; }
        public OutliningNode ParentNode { get; }
        public string Key { get; internal set; }
        public int StartOffset { get; }
        public int EndOffset { get; internal set; }
        public bool Expanded { get; set; } = true;
        public string CollapsedText { get; set; }

        /// <summary>The innermost node holding the offset, or Nothing.</summary>
        public OutliningNode FindNodeRecursive(int offset)
        {
            foreach (var n in this)
                if (offset >= n.StartOffset && offset < n.EndOffset) return n.FindNodeRecursive(offset) ?? n;
            return null;
        }

        public void CollapseDescendants() { foreach (var n in Descendants()) n.Expanded = false; }
        public void ExpandDescendants() { foreach (var n in Descendants()) n.Expanded = true; }

        internal IEnumerable<OutliningNode> Descendants()
        {
            foreach (var n in this) { yield return n; foreach (var d in n.Descendants()) yield return d; }
        }
    }

    // ----- indicators -----

    public abstract class SpanIndicator
    {
        protected SpanIndicator(string name) { Name = name; }
        public string Name { get; }
        public TextRange TextRange { get; internal set; }
        public SpanIndicatorLayer Layer { get; internal set; }
    }

    public class HighlightingStyleSpanIndicator : SpanIndicator
    {
        public HighlightingStyleSpanIndicator(string name, HighlightingStyle style) : base(name) { HighlightingStyle = style; }
        public HighlightingStyle HighlightingStyle { get; }
    }

    public class GrammarErrorSpanIndicator : SpanIndicator
    {
        public GrammarErrorSpanIndicator() : base("GrammarError") { }
    }

    /// <summary>Marks of text spans (Mark All, same-word highlighting). The editor underlines those of the Mark All layer ("FindReplaceMarkAll"); the others are only kept.</summary>
    public class SpanIndicatorLayer
    {
        private readonly List<SpanIndicator> _indicators = new List<SpanIndicator>();
        public SpanIndicatorLayer(string key, int displayPriority) { Key = key; DisplayPriority = displayPriority; }
        public string Key { get; }
        public int DisplayPriority { get; }
        public int Count => _indicators.Count;
        public SpanIndicator this[int index] => _indicators[index];
        internal List<SpanIndicator> Indicators => _indicators;

        public void Add(SpanIndicator indicator, int offset, int length) => Add(indicator, new TextRange(offset, offset + length));
        public void Add(SpanIndicator indicator, TextRange range) { indicator.TextRange = range; indicator.Layer = this; _indicators.Add(indicator); }
        public void Clear() => _indicators.Clear();
        /// <summary>Removes the indicators named so.</summary>
        public void Clear(string name) => _indicators.RemoveAll(i => i.Name == name);
        public void Remove(SpanIndicator indicator) => _indicators.Remove(indicator);
    }

    public class SpanIndicatorLayerCollection : Collection<SpanIndicatorLayer>
    {
        public bool Contains(string key) => IndexOf(key) >= 0;
        public int IndexOf(string key)
        {
            for (int i = 0; i < Count; i++) if (this[i].Key == key) return i;
            return -1;
        }
        public SpanIndicatorLayer this[string key] { get { int i = IndexOf(key); return i < 0 ? null : this[i]; } }

        internal void OnModified(int offset, int removedLength, int insertedLength)
        {
            int delta = insertedLength - removedLength;
            foreach (var layer in this)
            {
                layer.Indicators.RemoveAll(i => i.TextRange.LastOffset > offset && i.TextRange.FirstOffset < offset + Math.Max(1, removedLength));
                foreach (var i in layer.Indicators)
                    if (i.TextRange.FirstOffset >= offset) i.TextRange = new TextRange(i.TextRange.FirstOffset + delta, i.TextRange.LastOffset + delta);
            }
        }
    }

    public class LineIndicator
    {
        public LineIndicator(string name) { Name = name; }
        public string Name { get; }
        public bool CanNavigateTo { get; set; } = true;
    }

    public class BookmarkLineIndicator : LineIndicator
    {
        public const string DefaultName = "Bookmark";
        public BookmarkLineIndicator() : base(DefaultName) { }
    }

    /// <summary>Line indicators (bookmarks) of the document with their line indexes; not drawn.</summary>
    public class LineIndicatorCollection
    {
        private readonly Document _doc;
        internal readonly List<KeyValuePair<LineIndicator, int>> Entries = new List<KeyValuePair<LineIndicator, int>>();
        internal LineIndicatorCollection(Document doc) { _doc = doc; }
        public int Count => Entries.Count;
        public void Add(LineIndicator indicator, int lineIndex) => Entries.Add(new KeyValuePair<LineIndicator, int>(indicator, lineIndex));
        public void Clear() => Entries.Clear();
        public void Clear(string name) => Entries.RemoveAll(e => e.Key.Name == name);

        internal void OnModified(int line, int lineDelta, bool linesChanged)
        {
            if (!linesChanged || lineDelta == 0) return;
            for (int i = 0; i < Entries.Count; i++)
                if (Entries[i].Value > line) Entries[i] = new KeyValuePair<LineIndicator, int>(Entries[i].Key, Math.Max(line, Entries[i].Value + lineDelta));
        }
    }

    /// <summary>The indicators of one line.</summary>
    public class DocumentLineIndicators
    {
        private readonly Document _doc;
        private readonly int _line;
        internal DocumentLineIndicators(Document doc, int line) { _doc = doc; _line = line; }
        private List<LineIndicator> Items => _doc.LineIndicators.Entries.Where(e => e.Value == _line).Select(e => e.Key).ToList();
        public int Count => Items.Count;
        public LineIndicator this[int index] => Items[index];
        public bool Contains(string name) => IndexOf(name) >= 0;
        public int IndexOf(string name) => Items.FindIndex(i => i.Name == name);
        public void Clear(string name) => _doc.LineIndicators.Entries.RemoveAll(e => e.Value == _line && e.Key.Name == name);
        public void Add(LineIndicator indicator) => _doc.LineIndicators.Add(indicator, _line);
    }

    /// <summary>Counts of a text, shown in a message box.</summary>
    public class TextStatistics
    {
        internal TextStatistics(string text)
        {
            text = text ?? "";
            Characters = text.Length;
            Lines = text.Length == 0 ? 0 : text.Count(c => c == '\n') + 1;
            Whitespace = text.Count(char.IsWhiteSpace);
            Words = text.Split((char[])null, StringSplitOptions.RemoveEmptyEntries).Length;
            Letters = text.Count(char.IsLetter);
            Digits = text.Count(char.IsDigit);
        }
        public int Characters { get; }
        public int Lines { get; }
        public int Whitespace { get; }
        public int Words { get; }
        public int Letters { get; }
        public int Digits { get; }

        public override string ToString()
            => $"Lines: {Lines}\nCharacters: {Characters}\nNon-whitespace characters: {Characters - Whitespace}\nWords: {Words}\nLetters: {Letters}\nDigits: {Digits}\nWhitespace characters: {Whitespace}";

        public void Show(IWin32Window owner, string title) => MessageBox.Show(owner, ToString(), title, MessageBoxButtons.OK, MessageBoxIcon.Information);
    }
}
