// Stand-in for Actipro SyntaxEditor 4.x find and replace (FindReplaceOptions, FindReplaceResultSet, document and view find/replace, mark all, incremental search), written from the query editor's calls.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;
using System.Text.RegularExpressions;

namespace ActiproSoftware.SyntaxEditor
{
    public enum FindReplaceSearchType { Normal, RegularExpression, Wildcard }
    public enum FindReplaceStatusChangeType { FindBeginning, ReplaceBeginning, PastDocumentEnd, PastSearchStartOffset, DialogClosing }

    public delegate void FindReplaceStatusChangeEventHandler(object sender, FindReplaceStatusChangeEventArgs e);

    public class FindReplaceStatusChangeEventArgs : EventArgs
    {
        public FindReplaceStatusChangeEventArgs(FindReplaceStatusChangeType changeType, FindReplaceOptions options) { ChangeType = changeType; Options = options; }
        public FindReplaceStatusChangeType ChangeType { get; }
        public FindReplaceOptions Options { get; }
    }

    public class FindReplaceOptions
    {
        public string FindText { get; set; } = "";
        public string ReplaceText { get; set; } = "";
        public bool MatchCase { get; set; }
        public bool MatchWholeWord { get; set; }
        public bool SearchHiddenText { get; set; }
        public bool SearchInSelection { get; set; }
        public bool SearchUp { get; set; }
        public FindReplaceSearchType SearchType { get; set; }

        internal string Signature => string.Join("\u0001", FindText, MatchCase, MatchWholeWord, SearchUp, SearchType, SearchInSelection);

        private Regex _regex;
        private string _regexSignature;

        /// <summary>The options as a .NET regular expression.</summary>
        internal Regex ToRegex()
        {
            if (_regex != null && _regexSignature == Signature) return _regex;
            _regexSignature = Signature;
            return _regex = BuildRegex();
        }

        private Regex BuildRegex()
        {
            string find = FindText ?? "";
            string pattern;
            switch (SearchType)
            {
                case FindReplaceSearchType.RegularExpression: pattern = find; break;
                case FindReplaceSearchType.Wildcard: pattern = WildcardToRegex(find); break;
                default: pattern = Regex.Escape(find); break;
            }
            if (MatchWholeWord) pattern = @"(?<![\w])(?:" + pattern + @")(?![\w])";
            var options = RegexOptions.Multiline | RegexOptions.CultureInvariant;
            if (!MatchCase) options |= RegexOptions.IgnoreCase;
            return new Regex(pattern, options);
        }

        private static string WildcardToRegex(string w)
        {
            var sb = new StringBuilder();
            for (int i = 0; i < w.Length; i++)
            {
                char c = w[i];
                if (c == '*') sb.Append(".*?");
                else if (c == '?') sb.Append('.');
                else if (c == '#') sb.Append("[0-9]");
                else if (c == '[')
                {
                    int end = w.IndexOf(']', i + 1);
                    if (end < 0) { sb.Append(@"\["); continue; }
                    string set = w.Substring(i + 1, end - i - 1);
                    if (set.StartsWith("!")) set = "^" + set.Substring(1);
                    sb.Append('[').Append(set.Replace(@"\", @"\\")).Append(']');
                    i = end;
                }
                else sb.Append(Regex.Escape(c.ToString()));
            }
            return sb.ToString();
        }
    }

    public class FindReplaceResult
    {
        internal FindReplaceResult(int start, int length) { StartOffset = start; Length = length; }
        public int StartOffset { get; }
        public int Length { get; }
        public int EndOffset => StartOffset + Length;
        public TextRange TextRange => new TextRange(StartOffset, EndOffset);
    }

    public class FindReplaceResultSet : IEnumerable<FindReplaceResult>
    {
        private readonly List<FindReplaceResult> _items = new List<FindReplaceResult>();
        internal void Add(FindReplaceResult r) => _items.Add(r);
        public int Count => _items.Count;
        public FindReplaceResult this[int index] => _items[index];
        /// <summary>The search wrapped around the end (or start, searching up) of the text.</summary>
        public bool PastDocumentEnd { get; internal set; }
        /// <summary>The search came back to where this round of searching began.</summary>
        public bool PastSearchStartOffset { get; internal set; }
        public bool ReplaceOccurred { get; internal set; }
        public IEnumerator<FindReplaceResult> GetEnumerator() => _items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>Searches of the whole document.</summary>
    public class DocumentFindReplace
    {
        private readonly Document _doc;
        internal DocumentFindReplace(Document doc) { _doc = doc; }

        private static Match First(Regex regex, string text, int start, int end)
        {
            if (start > text.Length) return null;
            for (var m = regex.Match(text, start); m.Success && m.Index < end; m = m.NextMatch())
                if (m.Length > 0 && m.Index + m.Length <= end) return m;
            return null;
        }

        internal static List<Match> Matches(Regex regex, string text, int start, int end)
        {
            var list = new List<Match>();
            for (var m = regex.Match(text, start); m.Success && m.Index < end; m = m.NextMatch())
                if (m.Length > 0 && m.Index + m.Length <= end) list.Add(m);
            return list;
        }

        internal FindReplaceResultSet Find(FindReplaceOptions options, int offset, int rangeStart, int rangeEnd)
        {
            var result = new FindReplaceResultSet();
            if (string.IsNullOrEmpty(options.FindText)) return result;
            var regex = options.ToRegex();
            Match hit = null;
            if (!options.SearchUp)
            {
                hit = First(regex, _doc.Text, Math.Max(offset, rangeStart), rangeEnd);
                if (hit == null) { hit = First(regex, _doc.Text, rangeStart, rangeEnd); result.PastDocumentEnd = hit != null; }
                if (hit == null) return result;
            }
            else
            {
                var all = Matches(regex, _doc.Text, rangeStart, rangeEnd);
                if (all.Count == 0) return result;
                hit = all.FindLast(m => m.Index + m.Length <= offset);
                if (hit == null) { hit = all[all.Count - 1]; result.PastDocumentEnd = true; }
            }
            result.Add(new FindReplaceResult(hit.Index, hit.Length));
            return result;
        }

        /// <summary>The next match from the offset (the previous one when searching up), wrapping around the text.</summary>
        public FindReplaceResultSet Find(FindReplaceOptions options, int startOffset) => Find(options, startOffset, 0, _doc.Length);

        public FindReplaceResultSet FindAll(FindReplaceOptions options)
        {
            var result = new FindReplaceResultSet();
            if (string.IsNullOrEmpty(options.FindText)) return result;
            foreach (var m in Matches(options.ToRegex(), _doc.Text, 0, _doc.Length)) result.Add(new FindReplaceResult(m.Index, m.Length));
            return result;
        }
    }

    /// <summary>Searches from the view's selection; found text is selected.</summary>
    public class EditorViewFindReplace
    {
        private readonly EditorView _view;
        private string _signature;
        private int _searchStart = -1;
        private bool _wrapped;
        private TextRange _lastFound, _scope;

        internal EditorViewFindReplace(EditorView view) { _view = view; IncrementalSearch = new IncrementalSearch(view); }
        public IncrementalSearch IncrementalSearch { get; }

        private Document Doc => _view.SyntaxEditor.Document;
        private Selection Sel => _view.Selection;

        private void Range(FindReplaceOptions o, out int start, out int end)
        {
            if (o.SearchInSelection)
            {
                bool userSelection = Sel.Length > 0 && (_lastFound == null || Sel.FirstOffset != _lastFound.FirstOffset || Sel.Length != _lastFound.Length);
                if (userSelection || _scope == null) _scope = Sel.Length > 0 ? new TextRange(Sel.FirstOffset, Sel.LastOffset) : null;
                if (_scope != null) { start = _scope.FirstOffset; end = Math.Min(_scope.LastOffset, Doc.Length); return; }
            }
            else _scope = null;
            start = 0; end = Doc.Length;
        }

        public FindReplaceResultSet Find(FindReplaceOptions options)
        {
            bool moved = _lastFound == null || Sel.FirstOffset != _lastFound.FirstOffset || Sel.Length != _lastFound.Length;
            if (options.Signature != _signature || moved)
            {
                _signature = options.Signature; _wrapped = false;
                _searchStart = options.SearchUp ? Sel.FirstOffset : Sel.LastOffset;
            }
            Range(options, out int start, out int end);
            int from = options.SearchUp ? Sel.FirstOffset : Sel.LastOffset;
            if (_scope != null && (from < start || from > end)) from = options.SearchUp ? end : start;
            var result = Doc.FindReplace.Find(options, from, start, end);
            if (result.Count > 0)
            {
                var r = result[0];
                bool wrappedBefore = _wrapped;
                if (result.PastDocumentEnd) _wrapped = true;
                if ((wrappedBefore && result.PastDocumentEnd) || (_wrapped && (options.SearchUp ? r.EndOffset <= _searchStart : r.StartOffset >= _searchStart)))
                {
                    result.PastSearchStartOffset = true;
                    _wrapped = false; _signature = null;
                }
                _view.Selection.SelectRange(r.StartOffset, r.Length);
                _lastFound = new TextRange(r.StartOffset, r.EndOffset);
            }
            return result;
        }

        private string ReplacementFor(FindReplaceOptions options, Match m)
            => options.SearchType == FindReplaceSearchType.RegularExpression ? m.Result(options.ReplaceText ?? "") : (options.ReplaceText ?? "");

        /// <summary>Replaces the selection when it is a match, then finds the next match.</summary>
        public FindReplaceResultSet Replace(FindReplaceOptions options)
        {
            bool replaced = false;
            if (Sel.Length > 0 && !string.IsNullOrEmpty(options.FindText))
            {
                var m = options.ToRegex().Match(Doc.Text, Sel.FirstOffset);
                if (m.Success && m.Index == Sel.FirstOffset && m.Length == Sel.Length)
                {
                    string rep = ReplacementFor(options, m);
                    int at = m.Index;
                    Doc.ReplaceText(DocumentModificationType.Replace, at, m.Length, rep);
                    if (_scope != null) _scope = new TextRange(_scope.FirstOffset, _scope.LastOffset + rep.Length - m.Length);
                    _view.Selection.SelectRange(options.SearchUp ? at : at + rep.Length, 0);
                    _lastFound = new TextRange(Sel.FirstOffset, Sel.LastOffset);
                    replaced = true;
                }
            }
            var result = Find(options);
            result.ReplaceOccurred = replaced;
            return result;
        }

        /// <summary>Replaces every match (in the selection when SearchInSelection) as one undoable change.</summary>
        public FindReplaceResultSet ReplaceAll(FindReplaceOptions options)
        {
            var result = new FindReplaceResultSet();
            if (string.IsNullOrEmpty(options.FindText)) return result;
            Range(options, out int start, out int end);
            string text = Doc.Text;
            var matches = DocumentFindReplace.Matches(options.ToRegex(), text, start, end);
            if (matches.Count == 0) return result;
            var sb = new StringBuilder();
            int pos = start, delta = 0;
            foreach (var m in matches)
            {
                sb.Append(text, pos, m.Index - pos);
                string rep = ReplacementFor(options, m);
                result.Add(new FindReplaceResult(m.Index + delta, rep.Length));
                sb.Append(rep);
                delta += rep.Length - m.Length;
                pos = m.Index + m.Length;
            }
            sb.Append(text, pos, end - pos);
            Doc.ReplaceText(DocumentModificationType.Replace, start, end - start, sb.ToString());
            result.ReplaceOccurred = true;
            _signature = null; _scope = null;
            return result;
        }

        public FindReplaceResultSet MarkAll(FindReplaceOptions options) => MarkAll(options, null);

        /// <summary>Marks every match with an indicator (of the given type when it has an empty constructor) in the "FindReplaceMarkAll" layer.</summary>
        public FindReplaceResultSet MarkAll(FindReplaceOptions options, Type indicatorType)
        {
            var result = new FindReplaceResultSet();
            if (string.IsNullOrEmpty(options.FindText)) return result;
            Range(options, out int start, out int end);
            const string key = "FindReplaceMarkAll";
            var layer = Doc.SpanIndicatorLayers[key];
            if (layer == null) { layer = new SpanIndicatorLayer(key, 100); Doc.SpanIndicatorLayers.Add(layer); }
            layer.Clear();
            foreach (var m in DocumentFindReplace.Matches(options.ToRegex(), Doc.Text, start, end))
            {
                SpanIndicator ind = null;
                if (indicatorType != null && typeof(SpanIndicator).IsAssignableFrom(indicatorType) && indicatorType.GetConstructor(Type.EmptyTypes) != null)
                    ind = (SpanIndicator)Activator.CreateInstance(indicatorType);
                layer.Add(ind ?? new HighlightingStyleSpanIndicator("MarkAll", null), m.Index, m.Length);
                result.Add(new FindReplaceResult(m.Index, m.Length));
            }
            _view.SyntaxEditor.ScheduleRecolor();
            return result;
        }
    }

    /// <summary>Finds the next (or previous) occurrence of the selected text, or of the word at the caret.</summary>
    public class IncrementalSearch
    {
        private readonly EditorView _view;
        private string _last;
        internal IncrementalSearch(EditorView view) { _view = view; }
        /// <summary>
        /// Active is fixed at false in this stub, while the SyntaxEditor incremental search is a
        /// typing mode whose Active reports whether such a search is running.
        /// </summary>
        public bool Active => false;

        public FindReplaceResultSet PerformSearch(bool reverse)
        {
            string find = _view.SelectedText;
            if (string.IsNullOrEmpty(find) || find.Contains("\n")) find = _view.GetWordAtCaret();
            if (string.IsNullOrEmpty(find)) find = _last;
            var result = new FindReplaceResultSet();
            if (string.IsNullOrEmpty(find)) return result;
            _last = find;
            var options = new FindReplaceOptions { FindText = find, SearchUp = reverse };
            var sel = _view.Selection;
            result = _view.SyntaxEditor.Document.FindReplace.Find(options, reverse ? sel.FirstOffset : sel.LastOffset);
            if (result.Count > 0) sel.SelectRange(result[0].StartOffset, result[0].Length);
            return result;
        }
    }
}
