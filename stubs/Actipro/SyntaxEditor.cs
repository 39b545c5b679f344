// Stand-in for Actipro SyntaxEditor 4.x SyntaxEditor control: a RichTextBox that shows a Document coloured by its tokens, written from the query editor's calls.
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Printing;
using System.Windows.Forms;

namespace ActiproSoftware.SyntaxEditor
{
    /// <summary>
    /// Text editor over a RichTextBox. Typing goes into the Document (the text model, with its own undo); the
    /// document's tokens give the colours, written back as RTF a moment after the last change. Keys: Ctrl+Z/Ctrl+Y undo/redo,
    /// Ctrl+Space completion (the language's IntelliPromptCompleteWord), Ctrl+Shift+Space parameter info, Ctrl+I quick info,
    /// Alt+Shift+F10 clicks a smart tag, Insert toggles overwrite; in the member list Up/Down/Enter/Tab/Escape.
    /// </summary>
    [ToolboxItem(true)]
    public class SyntaxEditor : RichTextBox
    {
        /// <summary>Texts longer than this are shown without colours.</summary>
        internal const int MaxHighlightLength = 65536;

        private static ImageList _reflectionImageList;
        private Document _document;
        private bool _syncing, _colored;
        private readonly Timer _colorTimer;
        private readonly ToolTip _toolTip;
        private object _tipOwner;
        private int _lastSelStart = -1, _lastSelLength = -1, _lastHoverOffset = -2;
        private bool _overwriteMode;
        private WordWrapType _wordWrap;

        public SyntaxEditor()
        {
            AcceptsTab = true;
            ShortcutsEnabled = false;
            DetectUrls = false;
            HideSelection = false;
            base.WordWrap = false;
            ScrollBars = RichTextBoxScrollBars.Both;
            SelectedView = new EditorView(this);
            // Views always holds just this one view, and setting HasHorizontalSplit or
            // HasVerticalSplit adds none, unlike Actipro's editor, which can split into more
            // views.
            Views = new ReadOnlyCollection<EditorView>(new[] { SelectedView });
            Caret = new Caret(this);
            IntelliPrompt = new IntelliPrompt(this);
            MacroRecording = new MacroRecording(this);
            RendererResolved = new VisualStudio2005SyntaxEditorRenderer(this);
            _colorTimer = new Timer { Interval = 250 };
            _colorTimer.Tick += (s, e) => { _colorTimer.Stop(); Recolor(); };
            _toolTip = new ToolTip { ShowAlways = true, UseAnimation = false, UseFading = false };
            Document = new Document();
        }

        // ----- events -----
        public event DocumentModificationEventHandler DocumentPreTextChanging;
        public event DocumentModificationEventHandler DocumentTextChanged;
        public event EventHandler DocumentModifiedChanged;
        public event UndoRedoStateChangedEventHandler DocumentUndoRedoStateChanged;
        public new event SelectionEventHandler SelectionChanged;
        public event KeyTypedEventHandler KeyTyped;
        public event TriggerEventHandler TriggerActivated;
        public event EditorViewMouseEventHandler ViewMouseHover;
        public event EditorViewMouseEventHandler ViewMouseDown;
        public event PasteDragDropEventHandler PasteDragDrop;
        public event ContextMenuRequestEventHandler ContextMenuRequested;
        public event CancelEventHandler IntelliPromptMemberListClosed;
        public event EventHandler IntelliPromptSmartTagClicked;
        public event EventHandler MacroRecordingStateChanged;
        public event EventHandler OverwriteModeChanged;
        public event EditorViewButtonLinkEventHandler ViewButtonLinkClicked;

        // ----- model -----
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Document Document
        {
            get => _document;
            set
            {
                if (_document != null)
                {
                    _document.TextChangingInternal -= Doc_TextChanging;
                    _document.TextChangedInternal -= Doc_TextChanged;
                    _document.ModifiedChangedInternal -= Doc_ModifiedChanged;
                    _document.ReadOnlyChangedInternal -= Doc_ReadOnlyChanged;
                    _document.ParsedInternal -= Doc_Parsed;
                    _document.UndoRedoStateChangedInternal -= Doc_UndoRedo;
                }
                _document = value ?? new Document();
                _document.TextChangingInternal += Doc_TextChanging;
                _document.TextChangedInternal += Doc_TextChanged;
                _document.ModifiedChangedInternal += Doc_ModifiedChanged;
                _document.ReadOnlyChangedInternal += Doc_ReadOnlyChanged;
                _document.ParsedInternal += Doc_Parsed;
                _document.UndoRedoStateChangedInternal += Doc_UndoRedo;
                base.ReadOnly = _document.ReadOnly;
                PushText(0);
            }
        }

        public override string Text
        {
            get => base.Text;
            set { if (_document == null) base.Text = value; else _document.Text = value; }
        }

        [Browsable(false)] public EditorView SelectedView { get; }
        [Browsable(false)] public ReadOnlyCollection<EditorView> Views { get; }
        [Browsable(false)] public Caret Caret { get; }
        [Browsable(false)] public IntelliPrompt IntelliPrompt { get; }
        [Browsable(false)] public MacroRecording MacroRecording { get; }
        [Browsable(false)] public VisualStudio2005SyntaxEditorRenderer RendererResolved { get; }
        public VisualStudio2005SyntaxEditorRenderer Renderer => RendererResolved;

        /// <summary>Small glyphs for completion items, indexed by IconResource.</summary>
        public static ImageList ReflectionImageList => _reflectionImageList ?? (_reflectionImageList = Products.SyntaxEditor.IconImages.Create());

        // ----- view settings (kept; margins, guides and splits are not drawn) -----
        public bool BracketHighlightingVisible { get; set; }
        public bool BracketHighlightingInclusive { get; set; }
        public bool DefaultContextMenuEnabled { get; set; } = true;
        public Font LineNumberMarginFont { get; set; }
        public bool LineNumberMarginVisible { get; set; }
        public int LineNumberMarginWidth { get; set; }
        public bool VerticalScrollBarHintEnabled { get; set; }
        public bool CurrentLineHighlightingVisible { get; set; }
        public bool WhitespaceTabsVisible { get; set; }
        public bool WhitespaceSpacesVisible { get; set; }
        public bool WhitespaceLineEndsVisible { get; set; }
        public bool WordWrapGlyphVisible { get; set; }
        public SyntaxEditorSplitType SplitType { get; set; }
        public bool HasHorizontalSplit { get; set; }
        public bool HasVerticalSplit { get; set; }
        public ColumnGuideCollection ColumnGuides { get; } = new ColumnGuideCollection();
        public EditorViewButtonCollection ScrollBarTopButtons { get; } = new EditorViewButtonCollection();
        public EditorViewButtonCollection ScrollBarBottomButtons { get; } = new EditorViewButtonCollection();

        public bool UseDisabledRenderingForReadOnlyMode
        {
            get => _useDisabled;
            set { _useDisabled = value; ApplyRendererColors(); }
        }
        private bool _useDisabled;

        public new WordWrapType WordWrap
        {
            get => _wordWrap;
            // Every WordWrapType other than None turns on the box's own word wrapping, so the
            // kinds of wrapping are not told apart here as they are in Actipro's editor.
            set { _wordWrap = value; base.WordWrap = value != WordWrapType.None; }
        }

        public bool OverwriteMode
        {
            get => _overwriteMode;
            set { if (_overwriteMode == value) return; _overwriteMode = value; OverwriteModeChanged?.Invoke(this, EventArgs.Empty); }
        }

        /// <summary>Shows a print preview of the text.</summary>
        public void PrintPreview()
        {
            // Prints plain black text with tabs as four spaces and no colours or margins, with the
            // header only at the top of the first page; Actipro's editor prints the highlighted
            // text.
            var lines = Document.Text.Split('\n');
            int next = 0;
            using (var pd = new PrintDocument { DocumentName = Document.Filename ?? "Document" })
            {
                pd.BeginPrint += (s, e) => next = 0;
                pd.PrintPage += (s, e) =>
                {
                    float y = e.MarginBounds.Top, h = Font.GetHeight(e.Graphics);
                    if (next == 0 && !string.IsNullOrEmpty(Document.HeaderText)) { e.Graphics.DrawString(Document.HeaderText, Font, Brushes.Gray, e.MarginBounds.Left, y); y += 2 * h; }
                    while (next < lines.Length && y + h <= e.MarginBounds.Bottom)
                    {
                        e.Graphics.DrawString(lines[next++].Replace("\t", "    "), Font, Brushes.Black, e.MarginBounds.Left, y);
                        y += h;
                    }
                    e.HasMorePages = next < lines.Length;
                };
                using (var dlg = new PrintPreviewDialog { Document = pd }) dlg.ShowDialog(FindForm());
            }
        }

        // ----- document → view -----
        private void Doc_TextChanging(object sender, DocumentModificationEventArgs e) => DocumentPreTextChanging?.Invoke(this, e);

        private void Doc_TextChanged(object sender, DocumentModificationEventArgs e)
        {
            if (TextLength != _document.Length || base.Text != _document.Text)
            {
                int caret = SelectionStart, len = SelectionLength;
                int end = e.Offset + e.InsertedText.Length, delta = e.InsertedText.Length - e.DeletedText.Length;
                if (e.IsTextReset) { caret = 0; len = 0; }
                else if (e.IsUndoRedo) { caret = end; len = 0; }
                else if (caret >= e.Offset + e.DeletedText.Length) caret += delta;
                else if (caret > e.Offset) { caret = end; len = 0; }
                if (!ReplaceInPlace(e, caret, len)) PushText(caret, len);
            }
            IntelliPrompt.MemberList.OnDocumentModified(e);
            IntelliPrompt.SmartTag.OnDocumentModified();
            if (!_syncing) ScheduleRecolor();
            DocumentTextChanged?.Invoke(this, e);
            CheckSelectionChanged();
        }

        private void Doc_ModifiedChanged(object sender, EventArgs e) => DocumentModifiedChanged?.Invoke(this, e);
        private void Doc_UndoRedo(object sender, UndoRedoStateChangedEventArgs e) => DocumentUndoRedoStateChanged?.Invoke(this, e);
        private void Doc_ReadOnlyChanged(object sender, EventArgs e) { base.ReadOnly = _document.ReadOnly; ApplyRendererColors(); }
        private void Doc_Parsed(object sender, EventArgs e) { if (!_syncing) ScheduleRecolor(); }

        /// <summary>Writes the document text into the box (coloured when small enough) and puts the caret back.</summary>
        private void PushText(int caret, int length = 0)
        {
            _syncing = true;
            try
            {
                if (IsHandleCreated && _document.Length <= MaxHighlightLength) { SafeReplace(true); _colored = true; }
                else { SafeReplace(false); _colored = false; }
                _runs = _colored ? BuildRuns() : null; _runsLength = _document.Length; _marksVersion = _colored ? MarksVersion() : -1;
                _editedStart = _editedEndFromEnd = int.MaxValue;
                int c = Math.Max(0, Math.Min(caret, TextLength));
                Select(c, Math.Max(0, Math.Min(length, TextLength - c)));
            }
            finally { _syncing = false; }
        }

        /// <summary>Applies a small change to the box text where it happened (the colours follow a moment later).</summary>
        private bool ReplaceInPlace(DocumentModificationEventArgs e, int caret, int length)
        {
            if (!IsHandleCreated || !_colored || e.DeletedText.Length + e.InsertedText.Length > 5000) return false;
            if (TextLength != _document.Length - e.InsertedText.Length + e.DeletedText.Length) return false;
            _syncing = true;
            try
            {
                Select(e.Offset, e.DeletedText.Length);
                if (SelectedText != e.DeletedText) return false;
                SelectedText = e.InsertedText;
                if (base.Text != _document.Text) return false;
                DropTagsPastLineEnd(e.Offset);
                MarkEdited(e.Offset, e.InsertedText.Length);
                int c = Math.Max(0, Math.Min(caret, TextLength));
                Select(c, Math.Max(0, Math.Min(length, TextLength - c)));
                ScheduleRecolor();
                return true;
            }
            finally { _syncing = false; }
        }

        /// <summary>
        /// Mono's text box does not always move a line's format tags when the end of the line is deleted (seen with an
        /// empty tag at the line end); its paint then reads past the line's text. Cuts the tags that start past the end.
        /// </summary>
        private void DropTagsPastLineEnd(int offset)
        {
            const System.Reflection.BindingFlags any = System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.NonPublic;
            var doc = typeof(TextBoxBase).GetField("document", any)?.GetValue(this);
            var line = doc?.GetType().GetMethod("GetLine", any)?.Invoke(doc, new object[] { GetLineFromCharIndex(offset) + 1 });
            object tag = line?.GetType().GetField("tags", any)?.GetValue(line), after;
            if (tag == null) return;
            int end = ((System.Text.StringBuilder)line.GetType().GetField("text", any).GetValue(line)).Length + 1;
            var next = tag.GetType().GetProperty("Next", any);
            for (; (after = next.GetValue(tag)) != null; tag = after)
                if ((int)after.GetType().GetProperty("Start", any).GetValue(after) > end) { next.SetValue(tag, null); return; }
        }

        private string BuildRtf() => _document.ToRtf(Font, ForeColor, true);

        /// <summary>Replaces the whole box text. The selection is emptied first: Mono's text box fails to paint when a
        /// selection from the old text is left over.</summary>
        private void SafeReplace(bool rtf)
        {
            if (SelectionLength > 0 || SelectionStart > 0) Select(0, 0);
            if (rtf) base.Rtf = BuildRtf(); else base.Text = _document.Text;
        }

        internal void ScheduleRecolor()
        {
            if (!IsHandleCreated) return;
            _colorTimer.Stop();
            _colorTimer.Start();
        }

        private struct Run
        {
            public int Start, End, Argb; public FontStyle Style;
            public bool Same(Run o, int shift) => Start + shift == o.Start && End + shift == o.End && Argb == o.Argb && Style == o.Style;
        }

        private System.Collections.Generic.List<Run> _runs;
        private int _runsLength = -1, _marksVersion = -1, _editedStart = int.MaxValue, _editedEndFromEnd = int.MaxValue;

        /// <summary>Notes the lines of a change made in the box: their colours there no longer follow the old runs.</summary>
        private void MarkEdited(int offset, int insertedLength)
        {
            string text = _document.Text;
            int end = text.IndexOf('\n', Math.Min(offset + insertedLength, text.Length));
            _editedStart = Math.Min(_editedStart, offset == 0 ? 0 : text.LastIndexOf('\n', offset - 1) + 1);
            _editedEndFromEnd = Math.Min(_editedEndFromEnd, end < 0 ? 0 : text.Length - end);
        }

        private readonly System.Collections.Generic.Dictionary<FontStyle, Font> _styleFonts = new System.Collections.Generic.Dictionary<FontStyle, Font>();

        /// <summary>Coloured stretches of the text, adjacent tokens of one look merged.</summary>
        private System.Collections.Generic.List<Run> BuildRuns()
        {
            var runs = new System.Collections.Generic.List<Run>();
            int fore = ForeColor.ToArgb();
            foreach (var t in _document.Tokens)
            {
                if (t.Length == 0) continue;
                var st = t.HighlightingStyle;
                int argb = st == null || st.ForeColor.IsEmpty ? fore : st.ForeColor.ToArgb();
                var fs = (st != null && st.Bold ? FontStyle.Bold : 0) | (st != null && st.Italic ? FontStyle.Italic : 0) | (st != null && st.Underline ? FontStyle.Underline : 0);
                if (runs.Count > 0 && runs[runs.Count - 1].Argb == argb && runs[runs.Count - 1].Style == fs && runs[runs.Count - 1].End == t.StartOffset)
                { var r = runs[runs.Count - 1]; r.End = t.EndOffset; runs[runs.Count - 1] = r; }
                else runs.Add(new Run { Start = t.StartOffset, End = t.EndOffset, Argb = argb, Style = fs });
            }
            return runs;
        }

        /// <summary>
        /// Colours the box from the tokens: only the stretches that changed since the last time when they are few,
        /// else the whole text as RTF (which is slow for long texts).
        /// </summary>
        private void Recolor()
        {
            if (!IsHandleCreated || base.Text != _document.Text) return;
            if (_document.Length > MaxHighlightLength && !_colored) return;
            var runs = BuildRuns();
            int marks = MarksVersion();
            int start = SelectionStart, len = SelectionLength;
            _syncing = true;
            try
            {
                if (_colored && _runs != null && marks == _marksVersion && _document.Length <= MaxHighlightLength && TryRecolorChanged(runs))
                {
                    Select(start, len);
                }
                else
                {
                    int first = GetCharIndexFromPosition(new Point(1, 1));
                    if (_document.Length <= MaxHighlightLength) { SafeReplace(true); _colored = true; }
                    else { SafeReplace(false); _colored = false; }
                    if (first > 0 && first < TextLength) { Select(first, 0); ScrollToCaret(); }
                    Select(Math.Min(start, TextLength), Math.Max(0, Math.Min(len, TextLength - Math.Min(start, TextLength))));
                }
                _runs = runs; _runsLength = _document.Length; _marksVersion = marks; _editedStart = _editedEndFromEnd = int.MaxValue;
            }
            finally { _syncing = false; }
        }

        private bool TryRecolorChanged(System.Collections.Generic.List<Run> runs)
        {
            var old = _runs;
            int shift = _document.Length - _runsLength;
            int p = 0, editedEnd = _document.Length - _editedEndFromEnd;
            while (p < old.Count && p < runs.Count && old[p].Same(runs[p], 0) && runs[p].End <= _editedStart) p++;
            int q = 0;
            while (q < old.Count - p && q < runs.Count - p && old[old.Count - 1 - q].Same(runs[runs.Count - 1 - q], shift) && runs[runs.Count - 1 - q].Start >= editedEnd) q++;
            int count = runs.Count - p - q;
            if (count > 40) return false;
            for (int i = p; i < p + count; i++)
            {
                var r = runs[i];
                Select(r.Start, r.End - r.Start);
                SelectionColor = Color.FromArgb(r.Argb);
                if (SelectionFont == null || SelectionFont.Style != r.Style)
                {
                    if (!_styleFonts.TryGetValue(r.Style, out var font) || font.Name != Font.Name || font.Size != Font.Size) _styleFonts[r.Style] = font = new Font(Font, r.Style);
                    SelectionFont = font;
                }
            }
            return true;
        }

        private int MarksVersion()
        {
            var layer = _document.SpanIndicatorLayers["FindReplaceMarkAll"];
            return layer == null ? 0 : layer.Count * 31 + (layer.Count > 0 ? layer[0].TextRange.FirstOffset : 0) + 1;
        }

        internal void ApplyRendererColors()
        {
            var fill = base.ReadOnly && _useDisabled ? RendererResolved.TextAreaDisabledBackgroundFill : RendererResolved.TextAreaBackgroundFill;
            if (fill is Drawing.SolidColorBackgroundFill s && !s.Color.IsEmpty) BackColor = s.Color;
            ScheduleRecolor();
        }

        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);
            PushText(SelectionStart, SelectionLength);
            ApplyRendererColors();
        }

        protected override void OnFontChanged(EventArgs e) { base.OnFontChanged(e); _runs = null; ScheduleRecolor(); }
        protected override void OnForeColorChanged(EventArgs e) { base.OnForeColorChanged(e); ScheduleRecolor(); }

        protected override void WndProc(ref Message m)
        {
            base.WndProc(ref m);
            if (m.Msg == 0x000F) DrawMarks();
        }

        /// <summary>Underlines the Mark All matches over the painted text (Mono's text box does not paint RTF underlines).</summary>
        private void DrawMarks()
        {
            var layer = _document?.SpanIndicatorLayers["FindReplaceMarkAll"];
            if (layer == null || layer.Count == 0 || !IsHandleCreated || TextLength != _document.Length) return;
            string text = _document.Text;
            using (var g = CreateGraphics())
            using (var pen = new Pen(ForeColor))
                foreach (var ind in layer.Indicators)
                    for (int s = Math.Max(0, ind.TextRange.FirstOffset), end = Math.Min(text.Length, ind.TextRange.LastOffset); s < end;)
                    {
                        int nl = text.IndexOf('\n', s, end - s), e = nl < 0 ? end : nl;
                        if (e > s)
                        {
                            Point a = GetPositionFromCharIndex(s), b = GetPositionFromCharIndex(e - 1);
                            int x2 = e < text.Length && text[e] != '\n' ? GetPositionFromCharIndex(e).X : b.X + TextRenderer.MeasureText(g, text[e - 1].ToString(), Font, Size.Empty, TextFormatFlags.NoPadding).Width, y = a.Y + Font.Height;
                            if (y >= 0 && y < ClientSize.Height) g.DrawLine(pen, a.X, y, x2, y);
                        }
                        s = e + 1;
                    }
        }

        // ----- view → document -----
        protected override void OnTextChanged(EventArgs e)
        {
            if (_syncing || _document == null) { base.OnTextChanged(e); return; }
            string now = base.Text;
            if (now.IndexOf('\r') >= 0)
            {
                int c = SelectionStart;
                string norm = Document.Normalize(now);
                _syncing = true;
                try { Select(0, 0); base.Text = norm; Select(Math.Min(c, norm.Length), 0); } finally { _syncing = false; }
                now = norm;
            }
            string old = _document.Text;
            if (now != old)
            {
                int p = 0, max = Math.Min(old.Length, now.Length);
                while (p < max && old[p] == now[p]) p++;
                int s = 0;
                while (s < max - p && old[old.Length - 1 - s] == now[now.Length - 1 - s]) s++;
                string inserted = now.Substring(p, now.Length - p - s);
                int removed = old.Length - p - s;
                var type = removed == 0 ? DocumentModificationType.Insert : inserted.Length == 0 ? DocumentModificationType.Delete : DocumentModificationType.Replace;
                _syncing = true;
                try { _document.Modify(p, removed, inserted, type, false, inserted.Length == 1 && removed == 0); }
                finally { _syncing = false; }
                if (removed > 0) DropTagsPastLineEnd(p);
                MarkEdited(p, inserted.Length);
                ScheduleRecolor();
                CheckSelectionChanged();
            }
            base.OnTextChanged(e);
        }

        protected override void OnSelectionChanged(EventArgs e)
        {
            base.OnSelectionChanged(e);
            CheckSelectionChanged();
        }

        internal void CheckSelectionChanged()
        {
            if (_syncing || _document == null || TextLength != _document.Length) return;
            if (SelectionStart == _lastSelStart && SelectionLength == _lastSelLength) return;
            _lastSelStart = SelectionStart; _lastSelLength = SelectionLength;
            IntelliPrompt.MemberList.OnCaretMoved();
            var pos = Caret.DocumentPosition;
            var line = _document.Lines[pos.Line].Text;
            int col = 0;
            // The reported column counts a tab as reaching the next multiple of four, a width
            // fixed here rather than taken from the document's tab size as in Actipro's editor:
            // for the line "ab\tc" with the caret at character 3, col goes 1, 2, then (2/4+1)*4 =
            // 4, and column 5 is reported.
            for (int i = 0; i < pos.Character && i < line.Length; i++) col = line[i] == '\t' ? (col / 4 + 1) * 4 : col + 1;
            SelectionChanged?.Invoke(this, new SelectionEventArgs(SelectedView.Selection, pos, col + 1));
        }

        // ----- keyboard -----
        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            var ml = IntelliPrompt.MemberList;
            if (ml.Visible)
            {
                switch (keyData)
                {
                    case Keys.Up: ml.MoveSelection(-1); return true;
                    case Keys.Down: ml.MoveSelection(1); return true;
                    case Keys.PageUp: ml.MoveSelection(-8); return true;
                    case Keys.PageDown: ml.MoveSelection(8); return true;
                    case Keys.Enter: case Keys.Tab: ml.Complete(); return true;
                    case Keys.Escape: ml.Abort(); return true;
                }
            }
            switch (keyData)
            {
                case Keys.Escape:
                    if (IntelliPrompt.ParameterInfo.Visible || IntelliPrompt.QuickInfo.Visible) { IntelliPrompt.ParameterInfo.Hide(); IntelliPrompt.QuickInfo.Hide(); return true; }
                    break;
                case Keys.Control | Keys.Z: _document.UndoRedo.Undo(); return true;
                case Keys.Control | Keys.Y: case Keys.Control | Keys.Shift | Keys.Z: _document.UndoRedo.Redo(); return true;
                case Keys.Control | Keys.V: case Keys.Shift | Keys.Insert: SelectedView.PasteFromClipboard(); return true;
                case Keys.Control | Keys.C: case Keys.Control | Keys.Insert: SelectedView.CopyToClipboard(); return true;
                case Keys.Control | Keys.X: case Keys.Shift | Keys.Delete: SelectedView.CutToClipboard(); return true;
                case Keys.Control | Keys.A: SelectedView.Selection.SelectAll(); return true;
                case Keys.Insert: OverwriteMode = !OverwriteMode; return true;
                case Keys.Control | Keys.I:
                    if (_document.Language.IntelliPromptQuickInfoSupported) SafeCall(() => _document.Language.ShowIntelliPromptQuickInfo(this));
                    return true;
                case Keys.Alt | Keys.Shift | Keys.F10: IntelliPrompt.SmartTag.Click(Caret.Offset); return true;
                case Keys.Shift | Keys.F10: case Keys.Apps: RequestContextMenu(GetPositionFromCharIndex(Math.Min(Caret.Offset, TextLength))); return true;
                case Keys.Control | Keys.Shift | Keys.Space:
                    if (_document.Language.IntelliPromptParameterInfoSupported) SafeCall(() => _document.Language.ShowIntelliPromptParameterInfo(this));
                    return true;
                case Keys.Tab:
                case Keys.Shift | Keys.Tab:
                    if (!_document.ReadOnly && (keyData != Keys.Tab || SelectedText.Contains("\n")))
                    {
                        if (keyData == Keys.Tab) SelectedView.Indent(); else SelectedView.Outdent();
                        return true;
                    }
                    break;
            }
            return base.ProcessCmdKey(ref msg, keyData);
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            if (e.Handled || e.SuppressKeyPress) return;
            if (e.KeyData == (Keys.Control | Keys.Space))
            {
                e.SuppressKeyPress = true;
                if (!_document.ReadOnly) SafeCall(() => SelectedView.GetCurrentLanguageForContext().IntelliPromptCompleteWord(this));
            }
        }

        protected override void OnKeyUp(KeyEventArgs e) { base.OnKeyUp(e); CheckSelectionChanged(); }

        protected override void OnKeyPress(KeyPressEventArgs e)
        {
            base.OnKeyPress(e);
            if (e.Handled || _document.ReadOnly) return;
            char c = e.KeyChar == '\r' ? '\n' : e.KeyChar;
            if (char.IsControl(c) && c != '\n' && c != '\t') return;
            var ml = IntelliPrompt.MemberList;
            if (ml.Visible && !ml.IsWordChar(c)) ml.Abort();
            if (_overwriteMode && SelectionLength == 0 && c != '\n' && SelectionStart < TextLength && base.Text[SelectionStart] != '\n')
                SelectionLength = 1;
            if (IsHandleCreated) BeginInvoke(new Action(() => AfterKeyTyped(c)));
        }

        /// <summary>Runs after a typed character is in the text: macro, KeyTyped, triggers, member list and parameter info.</summary>
        internal void AfterKeyTyped(char c)
        {
            MacroRecording.OnKeyTyped(c);
            var lang = SelectedView.GetCurrentLanguageForContext();
            var args = new KeyTypedEventArgs(c, _overwriteMode);
            KeyTyped?.Invoke(this, args);
            SafeCall(() => lang.RaiseKeyTyped(this, args));
            foreach (var t in lang.Triggers)
                if (t.Character == c)
                {
                    var te = new TriggerEventArgs(t);
                    TriggerActivated?.Invoke(this, te);
                    SafeCall(() => lang.RaiseTriggerActivated(this, te));
                }
            if (IntelliPrompt.MemberList.Visible) IntelliPrompt.MemberList.SelectByPreText();
            IntelliPrompt.ParameterInfo.OnKeyTyped(c);
        }

        private static void SafeCall(Action a)
        {
            try { a(); } catch (Exception ex) { System.Diagnostics.Trace.WriteLine("SyntaxEditor: " + ex.Message); }
        }

        // ----- mouse -----
        internal HitTestResult HitTest(Point p)
        {
            // The target is always TextArea, since no margins exist here; Actipro's editor also
            // reports hits on its margins.
            if (TextLength == 0) return new HitTestResult(SyntaxEditorHitTestTarget.TextArea, 0, null, SelectedView);
            int offset = GetCharIndexFromPosition(p);
            var cp = GetPositionFromCharIndex(offset);
            bool onText = p.Y >= cp.Y && p.Y < cp.Y + Font.Height + 2 && offset < TextLength && base.Text[offset] != '\n';
            TokenBase token = null;
            if (onText) { int i = _document.Tokens.IndexOf(offset); if (i >= 0) token = _document.Tokens[i]; }
            return new HitTestResult(SyntaxEditorHitTestTarget.TextArea, offset, token, SelectedView);
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            var args = new EditorViewMouseEventArgs(SelectedView, e.Button, e.Clicks, e.X, e.Y, e.Delta, HitTest(e.Location));
            ViewMouseDown?.Invoke(this, args);
            if (!args.Cancel) base.OnMouseDown(e);
            if (!Focused) Focus(); // Mono leaves the focus on a closed window's control (e.g. the find form's) and a click does not take it back
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            CheckSelectionChanged();
            if (e.Button == MouseButtons.Right)
            {
                int offset = TextLength == 0 ? 0 : GetCharIndexFromPosition(e.Location);
                if (offset < SelectionStart || offset > SelectionStart + SelectionLength) Select(offset, 0);
                RequestContextMenu(e.Location);
            }
        }

        private void RequestContextMenu(Point location)
        {
            var args = new ContextMenuRequestEventArgs(location, SelectedView);
            ContextMenuRequested?.Invoke(this, args);
            if (!args.Cancel && DefaultContextMenuEnabled)
            {
                // This default menu offers only Cut, Copy, Paste and Select All, while Actipro's
                // default menu also has Undo and Redo.
                var menu = new ContextMenuStrip();
                menu.Items.Add("Cut", null, (s, e) => SelectedView.CutToClipboard());
                menu.Items.Add("Copy", null, (s, e) => SelectedView.CopyToClipboard());
                menu.Items.Add("Paste", null, (s, e) => SelectedView.PasteFromClipboard());
                menu.Items.Add("Select All", null, (s, e) => SelectedView.Selection.SelectAll());
                menu.Show(this, location);
            }
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            if (_lastHoverOffset == -2 || TextLength == 0) return;
            int offset = GetCharIndexFromPosition(e.Location);
            if (offset != _lastHoverOffset)
            {
                if (_tipOwner == this) HideTip(this);
                _lastHoverOffset = -2;
                ResetMouseEventArgs();
            }
        }

        protected override void OnMouseHover(EventArgs e)
        {
            base.OnMouseHover(e);
            var p = PointToClient(Cursor.Position);
            var hit = HitTest(p);
            _lastHoverOffset = hit.Offset;
            var args = new EditorViewMouseEventArgs(SelectedView, MouseButtons.None, 0, p.X, p.Y, 0, hit);
            ViewMouseHover?.Invoke(this, args);
            var lang = hit.Token?.Language ?? _document.Language;
            SafeCall(() => lang.RaiseViewMouseHover(this, args));
            if (!string.IsNullOrWhiteSpace(args.ToolTipText)) ShowTip(this, IntelliPrompt.MarkupToText(args.ToolTipText), new Point(p.X + 8, p.Y + Font.Height + 4), this);
        }

        protected override void OnLeave(EventArgs e)
        {
            base.OnLeave(e);
            if (IntelliPrompt.MemberList.Visible) IntelliPrompt.MemberList.Abort();
            IntelliPrompt.ParameterInfo.Hide();
            IntelliPrompt.QuickInfo.Hide();
        }

        // ----- drag and drop -----
        protected override void OnDragEnter(DragEventArgs e)
        {
            base.OnDragEnter(e);
            if (!_document.ReadOnly && (e.Data.GetDataPresent(DataFormats.FileDrop) || e.Data.GetDataPresent(DataFormats.Text) || e.Data.GetDataPresent(DataFormats.UnicodeText)))
                e.Effect = DragDropEffects.Copy;
        }

        protected override void OnDragOver(DragEventArgs e)
        {
            base.OnDragOver(e);
            if (e.Effect == DragDropEffects.None && !_document.ReadOnly) e.Effect = DragDropEffects.Copy;
        }

        protected override void OnDragDrop(DragEventArgs e)
        {
            base.OnDragDrop(e);
            if (_document.ReadOnly) return;
            bool files = e.Data.GetDataPresent(DataFormats.FileDrop);
            string text = e.Data.GetData(DataFormats.UnicodeText) as string ?? e.Data.GetData(DataFormats.Text) as string ?? "";
            var args = new PasteDragDropEventArgs(files ? PasteDragDropSource.ShellFilesDrop : PasteDragDropSource.DragDrop, e.Data, text, e);
            // Dropped text is only inserted at the drop point and the source is never removed, so
            // text dragged within the editor is copied, whereas Actipro's editor moves it.
            int offset = SelectedView.LocationToOffset(PointToClient(new Point(e.X, e.Y)), LocationToPositionAlgorithm.BestFit);
            PasteDragDrop?.Invoke(this, args);
            if (!string.IsNullOrEmpty(args.Text))
            {
                Caret.Offset = offset;
                SelectedView.ReplaceSelectedText(DocumentModificationType.Insert, args.Text);
            }
        }

        internal string RaisePaste(IDataObject data, string text)
        {
            var args = new PasteDragDropEventArgs(PasteDragDropSource.Paste, data, text, null);
            PasteDragDrop?.Invoke(this, args);
            return args.Text;
        }

        // ----- tips and IntelliPrompt plumbing -----
        internal Point PointToScreenSafe(Point p) => IsHandleCreated ? PointToScreen(p) : p;

        internal void ShowTip(object owner, string text, Point location, Control relativeTo)
        {
            if (!IsHandleCreated || string.IsNullOrWhiteSpace(text) || relativeTo == null) return;
            _tipOwner = owner;
            try { _toolTip.Show(text, relativeTo, location); } catch (Exception) { }
        }

        internal void HideTip(object owner)
        {
            if (_tipOwner != owner || !IsHandleCreated) return;
            _tipOwner = null;
            try { _toolTip.Hide(this); var f = FindForm(); if (f != null) _toolTip.Hide(f); } catch (Exception) { }
        }

        internal void RaiseMemberListClosed(CancelEventArgs e) => IntelliPromptMemberListClosed?.Invoke(this, e);
        internal void RaiseSmartTagClicked() => IntelliPromptSmartTagClicked?.Invoke(this, EventArgs.Empty);
        internal void RaiseMacroStateChanged() => MacroRecordingStateChanged?.Invoke(this, EventArgs.Empty);
        internal void RaiseViewButtonLinkClicked(EditorViewButtonCommand command) => ViewButtonLinkClicked?.Invoke(this, new EditorViewButtonLinkEventArgs(new EditorViewButtonLink(command)));

        protected override void Dispose(bool disposing)
        {
            if (disposing) { _colorTimer.Dispose(); _toolTip.Dispose(); }
            base.Dispose(disposing);
        }
    }

    /// <summary>The caret: the end of the selection.</summary>
    public class Caret
    {
        private readonly SyntaxEditor _editor;
        internal Caret(SyntaxEditor editor) { _editor = editor; }

        public int Offset
        {
            // The caret is always taken as the right end of the selection, because the box does
            // not report which end is active; a selection made leftwards still puts the caret at
            // its right end, while in Actipro's editor the caret stays where the selection was
            // extended.
            get => Math.Min(_editor.SelectionStart + _editor.SelectionLength, _editor.Document.Length);
            set { _editor.Select(Math.Max(0, Math.Min(value, _editor.TextLength)), 0); _editor.CheckSelectionChanged(); }
        }

        /// <summary>Line and character of the caret, from 0.</summary>
        public DocumentPosition DocumentPosition
        {
            get
            {
                int offset = Offset, line = _editor.Document.Lines.IndexOf(offset);
                return new DocumentPosition(line, offset - _editor.Document.Lines[line].StartOffset);
            }
        }
    }
}
