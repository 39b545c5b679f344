// Stand-in for Actipro SyntaxEditor 4.x event arguments, delegates and enumerations, written from the query editor's calls.
using System;
using System.Drawing;
using System.Windows.Forms;

namespace ActiproSoftware.SyntaxEditor
{
    public enum DocumentModificationType { Insert, Delete, Replace, Typing }
    public enum LineTerminator { CrLf, Cr, Lf }
    public enum HtmlExportType { Complete, Fragment }
    [Flags] public enum WordWrapType { None = 0, Word = 1, Character = 2, ApplyToOuterLines = 4 }
    public enum SyntaxEditorSplitType { None, Horizontal, Vertical, Both }
    public enum SyntaxEditorHitTestTarget { None, TextArea, LineNumberMargin, SelectionMargin, ScrollBar }
    public enum LocationToPositionAlgorithm { BestFit, Block }
    public enum PasteDragDropSource { Paste, DragDrop, ShellFilesDrop }
    public enum MacroRecordingState { None, Recording, Paused }
    public enum OutliningMode { None, Automatic, Manual }
    public enum OutliningNodeAction { None, Start, End }

    public delegate void DocumentModificationEventHandler(object sender, DocumentModificationEventArgs e);
    public delegate void UndoRedoStateChangedEventHandler(object sender, UndoRedoStateChangedEventArgs e);
    public delegate void SelectionEventHandler(object sender, SelectionEventArgs e);
    public delegate void KeyTypedEventHandler(object sender, KeyTypedEventArgs e);
    public delegate void TriggerEventHandler(object sender, TriggerEventArgs e);
    public delegate void EditorViewMouseEventHandler(object sender, EditorViewMouseEventArgs e);
    public delegate void PasteDragDropEventHandler(object sender, PasteDragDropEventArgs e);
    public delegate void ContextMenuRequestEventHandler(object sender, ContextMenuRequestEventArgs e);
    public delegate void EditorViewButtonLinkEventHandler(object sender, EditorViewButtonLinkEventArgs e);

    public class DocumentModificationEventArgs : EventArgs
    {
        internal DocumentModificationEventArgs(Document document, DocumentModificationType type, int offset, string deletedText, string insertedText, bool programmatic, bool undoRedo)
        {
            Document = document; ModificationType = type; Offset = offset; DeletedText = deletedText; InsertedText = insertedText;
            IsProgrammaticTextReplacement = programmatic; IsUndoRedo = undoRedo;
        }
        public Document Document { get; }
        public DocumentModificationType ModificationType { get; }
        public int Offset { get; }
        public string DeletedText { get; }
        public string InsertedText { get; }
        public bool IsProgrammaticTextReplacement { get; }
        public bool IsUndoRedo { get; }
        /// <summary>The whole text was set (Text property, LoadFile).</summary>
        internal bool IsTextReset { get; set; }
    }

    public class UndoRedoStateChangedEventArgs : EventArgs
    {
        public UndoRedoStateChangedEventArgs(bool enabledStatesChanged) { EnabledStatesChanged = enabledStatesChanged; }
        public bool EnabledStatesChanged { get; }
    }

    /// <summary>A line and character, both counted from 0 (or from 1 in the Display* members).</summary>
    public class DocumentPosition
    {
        public DocumentPosition(int line, int character) { Line = line; Character = character; }
        public int Line { get; }
        public int Character { get; }
        public override string ToString() => Line + "," + Character;
    }

    public class DocumentPositionRange
    {
        public DocumentPositionRange(DocumentPosition start, DocumentPosition end) { StartDocumentPosition = start; EndDocumentPosition = end; }
        public DocumentPosition StartDocumentPosition { get; }
        public DocumentPosition EndDocumentPosition { get; }
        /// <summary>Number of lines the range touches.</summary>
        public int Lines => Math.Abs(EndDocumentPosition.Line - StartDocumentPosition.Line) + 1;
    }

    public class SelectionEventArgs : EventArgs
    {
        internal SelectionEventArgs(Selection selection, DocumentPosition caret, int displayColumn)
        {
            Selection = selection; CaretDocumentPosition = caret;
            DisplayCaretDocumentPosition = new DocumentPosition(caret.Line + 1, caret.Character + 1);
            DisplayCaretCharacterColumn = displayColumn;
        }
        public Selection Selection { get; }
        public DocumentPosition CaretDocumentPosition { get; }
        /// <summary>Caret line and character counted from 1.</summary>
        public DocumentPosition DisplayCaretDocumentPosition { get; }
        /// <summary>Caret column counted from 1, tabs expanded.</summary>
        public int DisplayCaretCharacterColumn { get; }
    }

    public class KeyTypedEventArgs : EventArgs
    {
        public KeyTypedEventArgs(char keyChar, bool overwrite) { KeyChar = keyChar; Overwrite = overwrite; }
        public char KeyChar { get; }
        public bool Overwrite { get; }
    }

    public class TriggerEventArgs : EventArgs
    {
        public TriggerEventArgs(Trigger trigger) { Trigger = trigger; }
        public Trigger Trigger { get; }
    }

    public class HitTestResult
    {
        internal HitTestResult(SyntaxEditorHitTestTarget target, int offset, TokenBase token, EditorView view)
        { Target = target; Offset = offset; Token = token; View = view; }
        public SyntaxEditorHitTestTarget Target { get; }
        public int Offset { get; }
        public TokenBase Token { get; }
        public EditorView View { get; }
    }

    public class EditorViewMouseEventArgs : MouseEventArgs
    {
        internal EditorViewMouseEventArgs(EditorView view, MouseButtons button, int clicks, int x, int y, int delta, HitTestResult hit)
            : base(button, clicks, x, y, delta) { View = view; HitTestResult = hit; }
        public EditorView View { get; }
        public HitTestResult HitTestResult { get; }
        public bool Cancel { get; set; }
        /// <summary>Markup text (as the languages build it) shown as the hover tip.</summary>
        public string ToolTipText { get; set; }
    }

    public class PasteDragDropEventArgs : EventArgs
    {
        internal PasteDragDropEventArgs(PasteDragDropSource source, IDataObject data, string text, DragEventArgs drag)
        { Source = source; DataObject = data; Text = text; DragEventArgs = drag; }
        public PasteDragDropSource Source { get; }
        public IDataObject DataObject { get; }
        /// <summary>The text to insert; set it empty to insert nothing.</summary>
        public string Text { get; set; }
        public DragEventArgs DragEventArgs { get; }
    }

    public class ContextMenuRequestEventArgs : EventArgs
    {
        internal ContextMenuRequestEventArgs(Point location, EditorView view) { MenuLocation = location; View = view; }
        public Point MenuLocation { get; }
        public EditorView View { get; }
        public bool Cancel { get; set; }
    }

    public class EditorViewButtonLink
    {
        internal EditorViewButtonLink(EditorViewButtonCommand command) { Command = command; }
        public EditorViewButtonCommand Command { get; }
    }

    public class EditorViewButtonLinkEventArgs : EventArgs
    {
        internal EditorViewButtonLinkEventArgs(EditorViewButtonLink link) { Link = link; }
        public EditorViewButtonLink Link { get; }
    }
}
