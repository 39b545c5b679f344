// Stand-in for Actipro SyntaxEditor 4.x IntelliPrompt (member list, parameter info, quick info, smart tags, code snippets, CharClass), written from the query editor's calls.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using System.Xml.Linq;

namespace ActiproSoftware.SyntaxEditor
{
    /// <summary>A set of characters, or (IsNegated) every character but those.</summary>
    public class CharClass
    {
        private readonly HashSet<char> _chars = new HashSet<char>();
        public bool IsNegated { get; set; }
        public void Add(char c) => _chars.Add(c);
        public void Remove(char c) => _chars.Remove(c);
        public bool Contains(char c) => IsNegated ? !_chars.Contains(c) : _chars.Contains(c);
    }

    public class IntelliPrompt
    {
        internal IntelliPrompt(SyntaxEditor editor)
        {
            MemberList = new IntelliPromptMemberList(editor);
            ParameterInfo = new IntelliPromptParameterInfo(editor);
            QuickInfo = new IntelliPromptQuickInfo(editor);
            SmartTag = new IntelliPromptSmartTag(editor);
            CodeSnippets = new IntelliPromptCodeSnippets(editor);
        }
        public IntelliPromptMemberList MemberList { get; }
        public IntelliPromptParameterInfo ParameterInfo { get; }
        public IntelliPromptQuickInfo QuickInfo { get; }
        public IntelliPromptSmartTag SmartTag { get; }
        public IntelliPromptCodeSnippets CodeSnippets { get; }
        /// <summary>
        /// This value is stored but nothing in this stub reads it, while SyntaxEditor uses it to
        /// draw shadows under its IntelliPrompt popups.
        /// </summary>
        public bool DropShadowEnabled { get; set; }

        /// <summary>Escapes text for the tooltip markup (&amp; &lt; &gt; &quot;).</summary>
        public static string EscapeMarkupText(string text)
            => text == null ? null : text.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("\"", "&quot;");

        /// <summary>Tooltip markup as plain text: line breaks kept, tags dropped, entities decoded.</summary>
        internal static string MarkupToText(string markup)
        {
            // Tips in this stub show only this plain text, while SyntaxEditor draws IntelliPrompt
            // markup with its formatting, such as bold text.
            if (string.IsNullOrEmpty(markup)) return markup;
            string s = Regex.Replace(markup, @"<br\s*/?>", "\n", RegexOptions.IgnoreCase);
            s = Regex.Replace(s, "<[^>]*>", "");
            return System.Net.WebUtility.HtmlDecode(s.Replace("&nbsp;", " ")).Trim();
        }
    }

    public class IntelliPromptMemberListItem
    {
        public IntelliPromptMemberListItem(string text, int imageIndex) { Text = text; ImageIndex = imageIndex; }
        public IntelliPromptMemberListItem(string text, int imageIndex, string description) : this(text, imageIndex) { Description = description; }
        public string Text { get; set; }
        public int ImageIndex { get; set; }
        public string Description { get; set; }
        public object Tag { get; set; }
        public override string ToString() => Text;
    }

    /// <summary>
    /// The completion list: a list box shown under the caret on the editor's form. Typing selects the first item
    /// that starts with the text typed since the list opened; Enter, Tab or double-click put the item in the text.
    /// </summary>
    public class IntelliPromptMemberList : Collection<IntelliPromptMemberListItem>
    {
        private readonly SyntaxEditor _editor;
        private PopupListBox _box;
        private int _rangeStart, _rangeEnd;
        private bool _visible;

        internal IntelliPromptMemberList(SyntaxEditor editor) { _editor = editor; }

        public object Tag { get; set; }
        public CharClass AllowedCharacters { get; set; } = new CharClass();
        public bool MatchBasedOnItemPreText { get; set; }
        /// <summary>
        /// This list is kept but never read in this stub, so the list box shows only item text,
        /// while SyntaxEditor draws each item's image from this list by its ImageIndex.
        /// </summary>
        public ImageList ImageList { get; set; }
        public bool Sorted { get; set; }
        public bool CaseSensitiveMatch { get; set; }
        public bool HideOnParentFormDeactivate { get; set; }
        public bool Visible => _visible;
        public IntelliPromptMemberListItem SelectedItem { get; private set; }

        /// <summary>True when no item starts with the text typed so far (the highlighted item is only a guess).</summary>
        public bool IsSelectionVirtual => SelectedItem == null || !Matches(SelectedItem, PreText);

        internal int RangeStart => _rangeStart;
        private string PreText => _editor.Document.GetSubstring(_rangeStart, Math.Max(0, _editor.Caret.Offset - _rangeStart));

        private bool Matches(IntelliPromptMemberListItem item, string pre)
            => item.Text != null && item.Text.StartsWith(pre ?? "", CaseSensitiveMatch ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase);

        internal bool IsWordChar(char c) => !char.IsWhiteSpace(c) && (char.IsLetterOrDigit(c) || c == '_' || AllowedCharacters.Contains(c));

        private void SortItems()
        {
            if (!Sorted) return;
            var items = this.OrderBy(i => i.Text, StringComparer.OrdinalIgnoreCase).ToList();
            Items.Clear();
            foreach (var i in items) Items.Add(i);
        }

        /// <summary>Shows the list for the word before the caret.</summary>
        public void Show()
        {
            int caret = _editor.Caret.Offset, start = caret;
            string text = _editor.Document.Text;
            while (start > 0 && IsWordChar(text[start - 1])) start--;
            Show(start, caret - start);
        }

        /// <summary>Shows the list; the chosen item replaces the text from offset to the caret (at least length characters).</summary>
        public void Show(int offset, int length)
        {
            if (Count == 0) return;
            SortItems();
            _rangeStart = offset; _rangeEnd = offset + length;
            _visible = true;
            ShowBox();
            SelectByPreText();
        }

        /// <summary>Puts the only item that starts with the text of the range in its place and returns True; else shows the list.</summary>
        public bool CompleteWord(int offset, int length)
        {
            string pre = _editor.Document.GetSubstring(offset, length);
            var hits = this.Where(i => Matches(i, pre)).ToList();
            if (hits.Count == 1)
            {
                _editor.Document.ReplaceText(DocumentModificationType.Replace, offset, length, hits[0].Text);
                _editor.Caret.Offset = offset + hits[0].Text.Length;
                return true;
            }
            Show(offset, length);
            return false;
        }

        /// <summary>Closes the list without inserting anything.</summary>
        public void Abort()
        {
            if (!_visible) return;
            Close();
        }

        private void Close()
        {
            _visible = false;
            if (_box != null) { _box.Visible = false; _box.Parent?.Controls.Remove(_box); }
            _editor.HideTip(this);
            var e = new System.ComponentModel.CancelEventArgs();
            _editor.RaiseMemberListClosed(e);
        }

        /// <summary>Inserts the selected item over the range and closes the list.</summary>
        internal void Complete()
        {
            var item = SelectedItem;
            if (item == null) { Abort(); return; }
            int end = Math.Max(_editor.Caret.Offset, _rangeEnd);
            int start = _rangeStart;
            _visible = false;
            _editor.Document.ReplaceText(DocumentModificationType.Replace, start, Math.Max(0, end - start), item.Text);
            _editor.Caret.Offset = start + item.Text.Length;
            _visible = true;
            Close();
        }

        internal void MoveSelection(int delta)
        {
            if (Count == 0) return;
            int i = SelectedItem == null ? -1 : IndexOf(SelectedItem);
            Select(Math.Max(0, Math.Min(Count - 1, i + delta)));
        }

        private void Select(int index)
        {
            SelectedItem = index >= 0 && index < Count ? this[index] : null;
            if (_box != null && _box.Visible && _box.Items.Count == Count) _box.SelectedIndex = index;
            if (SelectedItem != null)
            {
                _editor.Document.Language.RaiseMemberListItemDescriptionRequested(_editor);
                if (_box != null && _box.Visible && !string.IsNullOrEmpty(SelectedItem.Description))
                    _editor.ShowTip(this, IntelliPrompt.MarkupToText(SelectedItem.Description), new Point(_box.Right + 4, _box.Top), _box.Parent);
            }
        }

        internal void SelectByPreText()
        {
            string pre = PreText;
            int idx = -1;
            for (int i = 0; i < Count; i++) if (Matches(this[i], pre)) { idx = i; break; }
            if (idx < 0 && SelectedItem == null && pre.Length == 0 && Count > 0) idx = 0;
            if (idx >= 0) Select(idx); else { SelectedItem = null; if (_box != null && _box.Visible) _box.ClearSelected(); }
        }

        /// <summary>Keeps the range in step with typing; closes the list when the caret leaves it.</summary>
        internal void OnDocumentModified(DocumentModificationEventArgs e)
        {
            if (!_visible) return;
            if (e.Offset >= _rangeStart && e.Offset <= Math.Max(_rangeEnd, _editor.Caret.Offset))
                _rangeEnd = Math.Max(_rangeStart, _rangeEnd + e.InsertedText.Length - e.DeletedText.Length);
            else if (e.Offset < _rangeStart) Abort();
        }

        internal void OnCaretMoved()
        {
            if (!_visible) return;
            int caret = _editor.Caret.Offset;
            if (caret < _rangeStart || caret > Math.Max(_rangeEnd, _rangeStart) + 1) Abort();
            else SelectByPreText();
        }

        private void ShowBox()
        {
            var host = _editor.FindForm();
            if (host == null || !_editor.IsHandleCreated) return;
            if (_box == null)
            {
                _box = new PopupListBox { IntegralHeight = false, TabStop = false, Width = 260, Height = 170 };
                _box.Font = _editor.Font;
                _box.MouseDoubleClick += (s, e) => { if (_box.SelectedIndex >= 0) { Select(_box.SelectedIndex); Complete(); _editor.Focus(); } };
                _box.SelectedIndexChanged += (s, e) => { if (_box.SelectedIndex >= 0 && _box.SelectedIndex < Count && this[_box.SelectedIndex] != SelectedItem) Select(_box.SelectedIndex); };
            }
            _box.BeginUpdate();
            _box.Items.Clear();
            foreach (var i in this) _box.Items.Add(i);
            _box.EndUpdate();
            var p = _editor.GetPositionFromCharIndex(_rangeStart);
            var at = host.PointToClient(_editor.PointToScreen(new Point(p.X, p.Y + _editor.Font.Height + 2)));
            if (at.Y + _box.Height > host.ClientSize.Height) at.Y = Math.Max(0, at.Y - _box.Height - _editor.Font.Height - 4);
            if (at.X + _box.Width > host.ClientSize.Width) at.X = Math.Max(0, host.ClientSize.Width - _box.Width);
            _box.Location = at;
            if (_box.Parent != host) host.Controls.Add(_box);
            _box.Visible = true;
            _box.BringToFront();
        }
    }

    /// <summary>A list box that never takes the focus from the editor.</summary>
    internal class PopupListBox : ListBox
    {
        public PopupListBox() { SetStyle(ControlStyles.Selectable, false); }
    }

    /// <summary>Function signature tip shown while typing the arguments of a call.</summary>
    public class IntelliPromptParameterInfo
    {
        private readonly SyntaxEditor _editor;
        private int _offset;
        internal IntelliPromptParameterInfo(SyntaxEditor editor) { _editor = editor; }

        public Collection<string> Info { get; } = new Collection<string>();
        public int SelectedIndex { get; set; }
        public TextRange ValidTextRange { get; set; } = TextRange.Deleted;
        public char CloseDelimiterCharacter { get; set; } = ')';
        public int ParameterIndex { get; private set; }
        public object Context { get; set; }
        public bool Visible { get; private set; }
        /// <summary>
        /// In this stub the bounds are always 300 by 40 pixels at the tip's corner, as set by
        /// Refresh, not the measured size of the shown popup as in SyntaxEditor.
        /// </summary>
        public Rectangle Bounds { get; private set; }

        /// <summary>Counts the top-level commas between the start of the valid range and the caret.</summary>
        public void UpdateParameterIndex()
        {
            if (ValidTextRange.IsDeleted) { ParameterIndex = 0; return; }
            string text = _editor.Document.Text;
            int depth = 0, index = 0; char quote = '\0';
            for (int i = ValidTextRange.FirstOffset; i < Math.Min(_editor.Caret.Offset, text.Length); i++)
            {
                char c = text[i];
                if (quote != '\0') { if (c == quote) quote = '\0'; continue; }
                if (c == '\'' || c == '"') quote = c;
                else if (c == '(' || c == '[' || c == '{') depth++;
                else if (c == ')' || c == ']' || c == '}') depth--;
                else if (c == ',' && depth == 0) index++;
            }
            ParameterIndex = index;
        }

        public void Show(int offset)
        {
            _offset = offset;
            Visible = true;
            Refresh();
        }

        internal void Refresh()
        {
            if (!Visible) return;
            string text = SelectedIndex >= 0 && SelectedIndex < Info.Count ? IntelliPrompt.MarkupToText(Info[SelectedIndex]) : null;
            if (Info.Count > 1) text = $"({SelectedIndex + 1} of {Info.Count}) " + text;
            var p = _editor.GetPositionFromCharIndex(Math.Min(_offset, _editor.TextLength));
            var at = new Point(p.X, p.Y + _editor.Font.Height + 2);
            Bounds = new Rectangle(_editor.PointToScreenSafe(at), new Size(300, 40));
            _editor.ShowTip(this, text, at, _editor);
        }

        /// <summary>
        /// The location is ignored in this stub and the tip is only redrawn under the offset given
        /// to Show, while SyntaxEditor measures the popup and places it at the location.
        /// </summary>
        public void MeasureAndResize(Point location) => Refresh();

        public void Hide()
        {
            if (!Visible) return;
            Visible = false;
            _editor.HideTip(this);
        }

        /// <summary>After a typed character: hides the tip when the caret leaves the range or the close character is typed, else follows the argument index.</summary>
        internal void OnKeyTyped(char c)
        {
            if (!Visible) return;
            int caret = _editor.Caret.Offset;
            if (c == CloseDelimiterCharacter || ValidTextRange.IsDeleted || caret < ValidTextRange.FirstOffset || caret > ValidTextRange.LastOffset + 1) { Hide(); return; }
            int old = ParameterIndex;
            UpdateParameterIndex();
            if (old != ParameterIndex) { _editor.Document.Language.RaiseParameterIndexChanged(_editor); Refresh(); }
        }
    }

    public class IntelliPromptQuickInfo
    {
        private readonly SyntaxEditor _editor;
        internal IntelliPromptQuickInfo(SyntaxEditor editor) { _editor = editor; }
        public bool Visible { get; private set; }

        /// <summary>Shows the markup text as a tip at the offset.</summary>
        public void Show(int offset, string markupText)
        {
            Visible = true;
            var p = _editor.GetPositionFromCharIndex(Math.Min(offset, _editor.TextLength));
            _editor.ShowTip(this, IntelliPrompt.MarkupToText(markupText), new Point(p.X, p.Y + _editor.Font.Height + 2), _editor);
        }

        public void Hide() { Visible = false; _editor.HideTip(this); }
    }

    public class SmartTag
    {
        public SmartTag(string key, Image image, string text) { Key = key; Image = image; Text = text; }
        public string Key { get; }
        public Image Image { get; }
        public string Text { get; }
        public object Tag { get; set; }
        public TextRange TextRange { get; internal set; }
    }

    /// <summary>Smart tags over text ranges. They are not drawn: Alt+Shift+F10 over a tagged range clicks the tag.</summary>
    public class IntelliPromptSmartTag
    {
        private readonly SyntaxEditor _editor;
        private readonly List<SmartTag> _tags = new List<SmartTag>();
        internal IntelliPromptSmartTag(SyntaxEditor editor) { _editor = editor; }

        public bool ClearOnDocumentModification { get; set; } = true;
        public bool MultipleSmartTagsEnabled { get; set; }
        public SmartTag ActiveSmartTag { get; private set; }
        public Rectangle DesktopBounds { get; private set; }
        public bool Visible => ActiveSmartTag != null;

        public void Add(SmartTag tag, TextRange range)
        {
            if (!MultipleSmartTagsEnabled) _tags.Clear();
            tag.TextRange = range;
            _tags.Add(tag);
        }

        public void Clear() { _tags.Clear(); ActiveSmartTag = null; }
        public void Hide() { ActiveSmartTag = null; }

        /// <summary>Makes the tag over the offset active and raises the editor's IntelliPromptSmartTagClicked.</summary>
        internal bool Click(int offset)
        {
            var tag = _tags.LastOrDefault(t => t.TextRange != null && t.TextRange.Contains(offset)) ?? (MultipleSmartTagsEnabled ? null : _tags.LastOrDefault());
            if (tag == null) return false;
            ActiveSmartTag = tag;
            var p = _editor.GetPositionFromCharIndex(Math.Min(tag.TextRange.FirstOffset, _editor.TextLength));
            // Tags are not drawn here, so the bounds are a fixed 16 by 16 square under the start
            // of the tag's range, while SyntaxEditor gives the bounds of the smart tag it shows.
            DesktopBounds = new Rectangle(_editor.PointToScreenSafe(new Point(p.X, p.Y + _editor.Font.Height)), new Size(16, 16));
            _editor.RaiseSmartTagClicked();
            return true;
        }

        internal void OnDocumentModified() { if (ClearOnDocumentModification) Clear(); }
    }

    /// <summary>A code snippet of a .snippet file (CodeSnippets/CodeSnippet with Header/Title, Shortcut and Snippet/Declarations/Literal, Code).</summary>
    public class CodeSnippet
    {
        public string Title { get; set; }
        public string Shortcut { get; set; }
        public string CodeText { get; set; }
        public Dictionary<string, string> Declarations { get; } = new Dictionary<string, string>();

        public static CodeSnippet[] LoadFromXml(string path)
        {
            var doc = XDocument.Load(path);
            var list = new List<CodeSnippet>();
            foreach (var s in doc.Descendants().Where(e => e.Name.LocalName == "CodeSnippet"))
            {
                var header = s.Elements().FirstOrDefault(e => e.Name.LocalName == "Header");
                var body = s.Elements().FirstOrDefault(e => e.Name.LocalName == "Snippet");
                var snippet = new CodeSnippet
                {
                    Title = header?.Elements().FirstOrDefault(e => e.Name.LocalName == "Title")?.Value,
                    Shortcut = header?.Elements().FirstOrDefault(e => e.Name.LocalName == "Shortcut")?.Value,
                    CodeText = body?.Elements().FirstOrDefault(e => e.Name.LocalName == "Code")?.Value ?? "",
                };
                foreach (var lit in body?.Descendants().Where(e => e.Name.LocalName == "Literal" || e.Name.LocalName == "Object") ?? Enumerable.Empty<XElement>())
                {
                    string id = lit.Elements().FirstOrDefault(e => e.Name.LocalName == "ID")?.Value;
                    if (id != null) snippet.Declarations[id] = lit.Elements().FirstOrDefault(e => e.Name.LocalName == "Default")?.Value ?? id;
                }
                list.Add(snippet);
            }
            return list.ToArray();
        }

        /// <summary>The code with each $id$ replaced by its default ($selected$ by the selection, $end$ by nothing).</summary>
        internal string Expand(string selectedText)
            => Regex.Replace(CodeText ?? "", @"\$(\w*)\$", m =>
                m.Groups[1].Value.Length == 0 ? "$" :
                m.Groups[1].Value == "end" ? "" :
                m.Groups[1].Value == "selected" ? selectedText ?? "" :
                Declarations.TryGetValue(m.Groups[1].Value, out var v) ? v : m.Value);
    }

    public class IntelliPromptCodeSnippets
    {
        private readonly SyntaxEditor _editor;
        internal IntelliPromptCodeSnippets(SyntaxEditor editor) { _editor = editor; }

        /// <summary>Inserts the snippet's code at the caret (over the selection).</summary>
        public void Activate(CodeSnippet snippet)
        {
            if (snippet == null) return;
            _editor.SelectedView.ReplaceSelectedText(DocumentModificationType.Insert, snippet.Expand(_editor.SelectedView.SelectedText));
        }
    }
}
