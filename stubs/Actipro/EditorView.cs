// Stand-in for Actipro SyntaxEditor 4.x EditorView and Selection (selection, caret moves and the editing commands), written from the query editor's calls.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using ActiproSoftware.SyntaxEditor.Commands;

namespace ActiproSoftware.SyntaxEditor
{
    /// <summary>The selection; StartOffset is where it begins, EndOffset (the caret) where it ends.</summary>
    public class Selection
    {
        private readonly SyntaxEditor _editor;
        internal Selection(SyntaxEditor editor) { _editor = editor; }
        public int StartOffset => Math.Min(_editor.SelectionStart, _editor.Document.Length);
        public int EndOffset => Math.Min(_editor.SelectionStart + _editor.SelectionLength, _editor.Document.Length);
        public int FirstOffset => StartOffset;
        public int LastOffset => EndOffset;
        public int Length => EndOffset - StartOffset;
        public bool IsZeroLength => Length == 0;
        public TextRange TextRange => new TextRange(StartOffset, EndOffset);

        public DocumentPositionRange DocumentPositionRange
        {
            get
            {
                var lines = _editor.Document.Lines;
                int a = lines.IndexOf(StartOffset), b = lines.IndexOf(EndOffset);
                return new DocumentPositionRange(new DocumentPosition(a, StartOffset - lines[a].StartOffset), new DocumentPosition(b, EndOffset - lines[b].StartOffset));
            }
        }

        public void SelectRange(int offset, int length)
        {
            int len = _editor.Document.Length;
            offset = Math.Max(0, Math.Min(offset, len));
            _editor.Select(offset, Math.Max(0, Math.Min(length, len - offset)));
            if (_editor.IsHandleCreated) _editor.ScrollToCaret();
            _editor.CheckSelectionChanged();
        }

        public void SelectRange(TextRange range) => SelectRange(range.FirstOffset, range.Length);
        public void SelectAll() => SelectRange(0, _editor.Document.Length);
        public void MoveToDocumentStart() => SelectRange(0, 0);
        public void MoveToDocumentEnd() => SelectRange(_editor.Document.Length, 0);
        public void MovePageUp() => MoveLines(-PageLines);
        public void MovePageDown() => MoveLines(PageLines);

        private int PageLines => Math.Max(1, _editor.ClientSize.Height / Math.Max(1, _editor.Font.Height) - 1);

        private void MoveLines(int delta)
        {
            var lines = _editor.Document.Lines;
            int caret = _editor.Caret.Offset, line = lines.IndexOf(caret), col = caret - lines[line].StartOffset;
            var target = lines[Math.Max(0, Math.Min(lines.Count - 1, line + delta))];
            SelectRange(target.StartOffset + Math.Min(col, target.Length), 0);
        }
    }

    /// <summary>The (single) view of the editor: selection and the editing commands, each one undoable change.</summary>
    public class EditorView
    {
        /// <summary>
        /// Tab width is fixed at four columns in this stub for indenting, outdenting and tab/space
        /// conversion, while SyntaxEditor takes it from the document's tab size setting.
        /// </summary>
        private const int TabSize = 4;
        private readonly SyntaxEditor _editor;

        internal EditorView(SyntaxEditor editor)
        {
            _editor = editor;
            Selection = new Selection(editor);
            FindReplace = new EditorViewFindReplace(this);
        }

        public SyntaxEditor SyntaxEditor => _editor;
        public Selection Selection { get; }
        public EditorViewFindReplace FindReplace { get; }
        private Document Doc => _editor.Document;

        public string SelectedText => Doc.GetSubstring(Selection.StartOffset, Selection.Length);

        public DocumentLine CurrentDocumentLine => Doc.Lines[Doc.Lines.IndexOf(_editor.Caret.Offset)];

        public void GoToLine(int lineIndex)
        {
            var line = Doc.Lines[Math.Max(0, Math.Min(lineIndex, Doc.Lines.Count - 1))];
            Selection.SelectRange(line.StartOffset, 0);
        }

        public TokenBase GetCurrentToken()
        {
            int i = Doc.Tokens.IndexOf(_editor.Caret.Offset);
            return i >= 0 ? Doc.Tokens[i] : null;
        }

        public SyntaxLanguage GetCurrentLanguageForContext() => GetCurrentToken()?.Language ?? Doc.Language;

        /// <summary>
        /// The algorithm argument is ignored in this stub and the point always maps through the
        /// text box's character lookup, while in SyntaxEditor that argument chooses how a point
        /// between or beyond characters is resolved to an offset.
        /// </summary>
        public int LocationToOffset(Point location, LocationToPositionAlgorithm algorithm)
            => _editor.TextLength == 0 ? 0 : Math.Min(_editor.GetCharIndexFromPosition(location), Doc.Length);

        internal string GetWordAtCaret()
        {
            string t = Doc.Text; int c = Math.Min(_editor.Caret.Offset, t.Length), s = c, e = c;
            while (s > 0 && IsWord(t[s - 1])) s--;
            while (e < t.Length && IsWord(t[e])) e++;
            return t.Substring(s, e - s);
        }

        private static bool IsWord(char c) => char.IsLetterOrDigit(c) || c == '_';

        public void ReplaceSelectedText(DocumentModificationType type, string text)
        {
            if (Doc.ReadOnly) return;
            text = Document.Normalize(text);
            int start = Selection.StartOffset;
            Doc.ReplaceText(type, start, Selection.Length, text);
            Selection.SelectRange(start + text.Length, 0);
        }

        public void InsertFile(string path) => ReplaceSelectedText(DocumentModificationType.Insert, File.ReadAllText(path));

        // ----- clipboard -----
        public void CopyToClipboard() { if (Selection.Length > 0) Clipboard.SetText(SelectedText); }
        public void CopyAndAppendToClipboard()
        {
            if (Selection.Length == 0) return;
            string old = Clipboard.ContainsText() ? Clipboard.GetText() : "";
            Clipboard.SetText(old + SelectedText);
        }
        public void CutToClipboard() { if (Selection.Length == 0 || Doc.ReadOnly) return; CopyToClipboard(); ReplaceSelectedText(DocumentModificationType.Delete, ""); }
        public void CutAndAppendToClipboard() { if (Selection.Length == 0 || Doc.ReadOnly) return; CopyAndAppendToClipboard(); ReplaceSelectedText(DocumentModificationType.Delete, ""); }

        /// <summary>Inserts the clipboard text; PasteDragDrop handlers may change it first.</summary>
        public void PasteFromClipboard()
        {
            if (Doc.ReadOnly) return;
            var data = Clipboard.GetDataObject();
            if (data == null) return;
            string text = data.GetData(DataFormats.UnicodeText) as string ?? data.GetData(DataFormats.Text) as string ?? "";
            text = _editor.RaisePaste(data, text);
            if (!string.IsNullOrEmpty(text)) ReplaceSelectedText(DocumentModificationType.Insert, text);
        }

        // ----- deletes -----
        public void Delete()
        {
            if (Doc.ReadOnly) return;
            if (Selection.Length > 0) ReplaceSelectedText(DocumentModificationType.Delete, "");
            else if (Selection.StartOffset < Doc.Length) { int at = Selection.StartOffset; Doc.DeleteText(DocumentModificationType.Delete, at, 1); Selection.SelectRange(at, 0); }
        }

        public void DeleteLine()
        {
            if (Doc.ReadOnly) return;
            LineSpan(out int first, out int last);
            int start = Doc.Lines[first].StartOffset;
            int end = last + 1 < Doc.Lines.Count ? Doc.Lines[last + 1].StartOffset : Doc.Length;
            if (last + 1 >= Doc.Lines.Count && start > 0) start--;
            Doc.DeleteText(DocumentModificationType.Delete, start, end - start);
            Selection.SelectRange(Math.Min(start, Doc.Length), 0);
        }

        public void DeleteBlankLines() => EditLines(lines => lines.Where(l => l.Trim().Length > 0).ToList(), true);

        public void DeleteHorizontalWhitespace()
        {
            if (Doc.ReadOnly) return;
            if (Selection.Length > 0) { ReplaceSelectedText(DocumentModificationType.Replace, SelectedText.Replace(" ", "").Replace("\t", "")); return; }
            string t = Doc.Text; int c = _editor.Caret.Offset, s = c, e = c;
            while (s > 0 && (t[s - 1] == ' ' || t[s - 1] == '\t')) s--;
            while (e < t.Length && (t[e] == ' ' || t[e] == '\t')) e++;
            if (e > s) { Doc.DeleteText(DocumentModificationType.Delete, s, e - s); Selection.SelectRange(s, 0); }
        }

        public void DuplicateLine()
        {
            if (Doc.ReadOnly) return;
            if (Selection.Length > 0) { int end = Selection.EndOffset; string sel = SelectedText; Doc.InsertText(DocumentModificationType.Insert, end, sel); Selection.SelectRange(end, sel.Length); return; }
            var line = CurrentDocumentLine;
            int caret = _editor.Caret.Offset;
            Doc.InsertText(DocumentModificationType.Insert, line.EndOffset, "\n" + line.Text);
            Selection.SelectRange(caret + line.Length + 1, 0);
        }

        public void TrimTrailingWhitespace() => EditLines(lines => lines.Select(l => l.TrimEnd(' ', '\t')).ToList(), true);

        // ----- indentation and comments -----
        public void Indent()
        {
            if (Doc.ReadOnly) return;
            if (!SelectedText.Contains("\n")) { ReplaceSelectedText(DocumentModificationType.Insert, "\t"); return; }
            EditLines(lines => lines.Select(l => l.Length == 0 ? l : "\t" + l).ToList(), false);
        }

        public void Outdent()
        {
            if (Doc.ReadOnly) return;
            EditLines(lines => lines.Select(l =>
            {
                if (l.StartsWith("\t")) return l.Substring(1);
                int n = 0; while (n < TabSize && n < l.Length && l[n] == ' ') n++;
                return l.Substring(n);
            }).ToList(), false);
        }

        public void CommentLines()
        {
            string d = Doc.Language.LineCommentDelimiter;
            if (string.IsNullOrEmpty(d)) return;
            EditLines(lines => lines.Select(l => l.Trim().Length == 0 ? l : d + l).ToList(), false);
        }

        public void UncommentLines()
        {
            string d = Doc.Language.LineCommentDelimiter;
            if (string.IsNullOrEmpty(d)) return;
            EditLines(lines => lines.Select(l =>
            {
                int i = 0; while (i < l.Length && (l[i] == ' ' || l[i] == '\t')) i++;
                return string.CompareOrdinal(l, i, d, 0, d.Length) == 0 ? l.Remove(i, d.Length) : l;
            }).ToList(), false);
        }

        public void ConvertTabsToSpaces() => EditLines(lines => lines.Select(Untabify).ToList(), true);
        public void ConvertSpacesToTabs() => EditLines(lines => lines.Select(l => l.Replace(new string(' ', TabSize), "\t")).ToList(), true);
        public void UntabifySelectedLines() => EditLines(lines => lines.Select(l => LeadingEdit(l, false)).ToList(), false);
        public void TabifySelectedLines() => EditLines(lines => lines.Select(l => LeadingEdit(l, true)).ToList(), false);

        private static string Untabify(string l)
        {
            var sb = new StringBuilder();
            foreach (char c in l) if (c == '\t') sb.Append(' ', TabSize - sb.Length % TabSize); else sb.Append(c);
            return sb.ToString();
        }

        private static string LeadingEdit(string l, bool tabs)
        {
            int n = 0; while (n < l.Length && (l[n] == ' ' || l[n] == '\t')) n++;
            string lead = Untabify(l.Substring(0, n));
            if (tabs) lead = new string('\t', lead.Length / TabSize) + new string(' ', lead.Length % TabSize);
            return lead + l.Substring(n);
        }

        // ----- case -----
        public void ChangeCharacterCasing(CharacterCasing casing)
        {
            Func<string, string> f;
            switch (casing)
            {
                case CharacterCasing.Upper: f = s => s.ToUpper(); break;
                case CharacterCasing.Lower: f = s => s.ToLower(); break;
                default: f = s => CultureInfo.CurrentCulture.TextInfo.ToTitleCase(s.ToLower()); break;
            }
            EditSelectionOrWord(f);
        }

        public void ToggleCharacterCasing()
            => EditSelectionOrWord(s => new string(s.Select(c => char.IsUpper(c) ? char.ToLower(c) : char.ToUpper(c)).ToArray()));

        private void EditSelectionOrWord(Func<string, string> f)
        {
            if (Doc.ReadOnly) return;
            int start = Selection.StartOffset, len = Selection.Length;
            if (len == 0)
            {
                string t = Doc.Text; int c = _editor.Caret.Offset, s = c, e = c;
                while (s > 0 && IsWord(t[s - 1])) s--;
                while (e < t.Length && IsWord(t[e])) e++;
                start = s; len = e - s;
                if (len == 0) return;
            }
            int caret = _editor.Caret.Offset, selLen = Selection.Length;
            Doc.ReplaceText(DocumentModificationType.Replace, start, len, f(Doc.GetSubstring(start, len)));
            Selection.SelectRange(selLen > 0 ? start : caret, selLen);
        }

        // ----- transpose -----
        public void TransposeCharacters()
        {
            if (Doc.ReadOnly) return;
            string t = Doc.Text; int c = _editor.Caret.Offset;
            if (c >= t.Length || (c < t.Length && t[c] == '\n')) c--;
            if (c < 1 || t[c] == '\n' || t[c - 1] == '\n') return;
            Doc.ReplaceText(DocumentModificationType.Replace, c - 1, 2, new string(new[] { t[c], t[c - 1] }));
            Selection.SelectRange(c + 1, 0);
        }

        public void TransposeLines()
        {
            if (Doc.ReadOnly) return;
            int line = Doc.Lines.IndexOf(_editor.Caret.Offset);
            if (line + 1 >= Doc.Lines.Count) return;
            var a = Doc.Lines[line]; var b = Doc.Lines[line + 1];
            string at = a.Text, bt = b.Text;
            Doc.ReplaceText(DocumentModificationType.Replace, a.StartOffset, b.EndOffset - a.StartOffset, bt + "\n" + at);
            Selection.SelectRange(a.StartOffset + bt.Length + 1, 0);
        }

        public void TransposeWords()
        {
            if (Doc.ReadOnly) return;
            string t = Doc.Text; int c = _editor.Caret.Offset;
            int s1 = c; while (s1 > 0 && IsWord(t[s1 - 1])) s1--;
            int e1 = s1; while (e1 < t.Length && IsWord(t[e1])) e1++;
            if (e1 == s1) return;
            int s2 = e1; while (s2 < t.Length && !IsWord(t[s2]) && t[s2] != '\n') s2++;
            int e2 = s2; while (e2 < t.Length && IsWord(t[e2])) e2++;
            if (e2 == s2) return;
            string w1 = t.Substring(s1, e1 - s1), mid = t.Substring(e1, s2 - e1), w2 = t.Substring(s2, e2 - s2);
            Doc.ReplaceText(DocumentModificationType.Replace, s1, e2 - s1, w2 + mid + w1);
            Selection.SelectRange(e2, 0);
        }

        // ----- line indicators -----
        public void GotoNextLineIndicator(string name) => GotoLineIndicator(name, true);
        public void GotoPreviousLineIndicator(string name) => GotoLineIndicator(name, false);

        private void GotoLineIndicator(string name, bool next)
        {
            var lines = Doc.LineIndicators.Entries.Where(e => e.Key.Name == name && e.Key.CanNavigateTo).Select(e => e.Value).Distinct().OrderBy(i => i).ToList();
            if (lines.Count == 0) return;
            int cur = Doc.Lines.IndexOf(_editor.Caret.Offset);
            var after = lines.Where(l => l > cur).ToList(); var before = lines.Where(l => l < cur).ToList();
            int target = next ? (after.Count > 0 ? after[0] : lines[0]) : (before.Count > 0 ? before[before.Count - 1] : lines[lines.Count - 1]);
            GoToLine(target);
        }

        // ----- misc -----
        public void RaiseEditCommand(EditCommand command) => command?.Execute(this);

        public TextStatistics GetTextStatisticsForSelectedText() => new TextStatistics(SelectedText);

        private void LineSpan(out int first, out int last)
        {
            first = Doc.Lines.IndexOf(Selection.StartOffset);
            last = Doc.Lines.IndexOf(Selection.EndOffset);
            if (last > first && Selection.EndOffset == Doc.Lines[last].StartOffset) last--;
        }

        /// <summary>Replaces the selected lines (all lines when wholeWhenEmpty and nothing is selected) by f(lines).</summary>
        private void EditLines(Func<List<string>, List<string>> f, bool wholeWhenEmpty)
        {
            if (Doc.ReadOnly) return;
            int first, last;
            bool hadSelection = Selection.Length > 0;
            if (!hadSelection && wholeWhenEmpty) { first = 0; last = Doc.Lines.Count - 1; }
            else LineSpan(out first, out last);
            int start = Doc.Lines[first].StartOffset, end = Doc.Lines[last].EndOffset;
            var lines = Doc.GetSubstring(start, end - start).Split('\n').ToList();
            string text = string.Join("\n", f(lines));
            if (text == Doc.GetSubstring(start, end - start)) return;
            int caret = _editor.Caret.Offset;
            Doc.ReplaceText(DocumentModificationType.Replace, start, end - start, text);
            if (hadSelection) Selection.SelectRange(start, text.Length);
            else Selection.SelectRange(Math.Min(caret, start + text.Length), 0);
        }
    }
}
