// Stand-in for Actipro SyntaxEditor 4.x renderer and small parts (VisualStudio2005SyntaxEditorRenderer, background fills, column guides, view buttons, macro commands), written from the query editor's calls.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using ActiproSoftware.Drawing;

namespace ActiproSoftware.Drawing
{
    public abstract class BackgroundFill { }

    public class SolidColorBackgroundFill : BackgroundFill
    {
        public SolidColorBackgroundFill(Color color) { Color = color; }
        public Color Color { get; set; }
    }
}

namespace ActiproSoftware.SyntaxEditor
{
    /// <summary>Colours of the editor parts. Only the text-area fills are used (as the back colour); the rest are kept.</summary>
    public class VisualStudio2005SyntaxEditorRenderer
    {
        private readonly SyntaxEditor _owner;
        private BackgroundFill _textArea, _textAreaDisabled;
        internal VisualStudio2005SyntaxEditorRenderer(SyntaxEditor owner) { _owner = owner; }

        public BackgroundFill TextAreaBackgroundFill { get => _textArea; set { _textArea = value; _owner?.ApplyRendererColors(); } }
        public BackgroundFill TextAreaDisabledBackgroundFill { get => _textAreaDisabled; set { _textAreaDisabled = value; _owner?.ApplyRendererColors(); } }
        public BackgroundFill SelectionMarginBackgroundFill { get; set; }
        public BackgroundFill SelectionMarginDisabledBackgroundFill { get; set; }
        public BackgroundFill LineNumberMarginBackgroundFill { get; set; }
        public BackgroundFill LineNumberMarginDisabledBackgroundFill { get; set; }
        public BackgroundFill UserMarginBackgroundFill { get; set; }
        public BackgroundFill UserMarginDisabledBackgroundFill { get; set; }
        public BackgroundFill IndicatorMarginBackgroundFill { get; set; }
        public BackgroundFill ScrollBarBlockBackgroundFill { get; set; }
        public BackgroundFill SplitterBackgroundFill { get; set; }
        public BackgroundFill WordWrapMarginBackgroundFill { get; set; }
        public Color IndicatorMarginBorderColor { get; set; }
        public Color CurrentLineHighlightBackColor { get; set; }
        public Color CurrentLineHighlightBorderColor { get; set; }
        public Color LineNumberMarginBorderColor { get; set; }
        public Color LineNumberMarginForeColor { get; set; }
        public Color OutliningIndicatorBackColor { get; set; }
        public Color OutliningIndicatorForeColor { get; set; }
        public Color SelectionFocusedBackColor { get; set; } = SystemColors.Highlight;
        public Color SelectionFocusedForeColor { get; set; } = SystemColors.HighlightText;
        public Color SelectionFocusedBorderColor { get; set; }
        public Color SelectionUnfocusedBackColor { get; set; } = SystemColors.Control;
        public Color SelectionUnfocusedForeColor { get; set; } = SystemColors.ControlText;
        public Color SelectionUnfocusedBorderColor { get; set; }
        public Color SelectionMarginBorderColor { get; set; }
        public Color UserMarginBorderColor { get; set; }
        public Color UserMarginForeColor { get; set; }
        public Color WordWrapMarginBorderColor { get; set; }
        public Color WhitespaceSpaceForeColor { get; set; }
        public Color WhitespaceTabForeColor { get; set; }
        public Color WordWrapGlyphColor { get; set; }
    }

    public class ColumnGuide
    {
        public int Value { get; set; }
        public Color Color { get; set; } = Color.Silver;
    }

    public class ColumnGuideCollection : Collection<ColumnGuide> { }

    /// <summary>A scroll-bar button command; the buttons are not drawn.</summary>
    [ToolboxItem(false)]
    public class EditorViewButtonCommand : Component
    {
        public Image Image { get; set; }
        public string Name { get; set; }
        public string ToolTipText { get; set; }
    }

    public class EditorViewButtonCollection : Collection<EditorViewButtonCommand> { }

    /// <summary>Macro recording of typed text: Toggle starts/stops, Pause pauses/resumes, Cancel drops, Run types it again.</summary>
    public class MacroRecording
    {
        private readonly SyntaxEditor _editor;
        private System.Text.StringBuilder _recorded;
        internal MacroRecording(SyntaxEditor editor) { _editor = editor; }
        public MacroRecordingState State { get; private set; }
        public Commands.MacroCommand LastMacroCommand { get; private set; }

        internal void SetState(MacroRecordingState state)
        {
            if (state == MacroRecordingState.Recording && State == MacroRecordingState.None) _recorded = new System.Text.StringBuilder();
            State = state;
            _editor.RaiseMacroStateChanged();
        }

        internal void Stop(bool keep)
        {
            if (keep && _recorded != null && _recorded.Length > 0) LastMacroCommand = new Commands.MacroCommand(_recorded.ToString());
            _recorded = null;
            SetState(MacroRecordingState.None);
        }

        /// <summary>
        /// Only characters that reach the editor as typed are recorded, so deletions, pastes and
        /// caret moves leave no trace and a run replays just the typed text, whereas Actipro's
        /// recorder keeps the edit commands themselves.
        /// </summary>
        internal void OnKeyTyped(char c) { if (State == MacroRecordingState.Recording) _recorded?.Append(c); }
    }
}

namespace ActiproSoftware.SyntaxEditor.Commands
{
    public abstract class EditCommand
    {
        internal abstract void Execute(EditorView view);
    }

    public class MacroCommand : EditCommand
    {
        internal MacroCommand(string text) { Text = text; }
        public string Text { get; }
        /// <summary>
        /// The recording is replayed as one typing edit over the current selection.
        /// </summary>
        internal override void Execute(EditorView view) => view.ReplaceSelectedText(DocumentModificationType.Typing, Text);
    }

    public class ToggleMacroRecordingCommand : EditCommand
    {
        internal override void Execute(EditorView view)
        {
            var m = view.SyntaxEditor.MacroRecording;
            if (m.State == MacroRecordingState.None) m.SetState(MacroRecordingState.Recording); else m.Stop(true);
        }
    }

    public class PauseResumeMacroRecordingCommand : EditCommand
    {
        internal override void Execute(EditorView view)
        {
            var m = view.SyntaxEditor.MacroRecording;
            if (m.State == MacroRecordingState.Recording) m.SetState(MacroRecordingState.Paused);
            else if (m.State == MacroRecordingState.Paused) m.SetState(MacroRecordingState.Recording);
        }
    }

    public class CancelMacroRecordingCommand : EditCommand
    {
        internal override void Execute(EditorView view) { if (view.SyntaxEditor.MacroRecording.State != MacroRecordingState.None) view.SyntaxEditor.MacroRecording.Stop(false); }
    }

    public class RunMacroCommand : EditCommand
    {
        internal override void Execute(EditorView view) => view.SyntaxEditor.MacroRecording.LastMacroCommand?.Execute(view);
    }
}

namespace ActiproSoftware.Products.SyntaxEditor
{
    /// <summary>Glyph indexes of SyntaxEditor.ReflectionImageList; None has no glyph.</summary>
    public enum IconResource { None = -1, KeywordText = 0, Operator, Agregate, Method, Constant, Template, VaribleSmall, DatabaseStores, Datatype }

    internal static class IconImages
    {
        internal static System.Windows.Forms.ImageList Create()
        {
            // Each glyph is a filled square with a white letter rather than Actipro's bundled
            // icons; if drawing fails part-way, the exception is swallowed and the list holds only
            // the glyphs made so far, so later IconResource indexes have no image.
            var list = new System.Windows.Forms.ImageList { ImageSize = new Size(16, 16), ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit };
            var colors = new[] { Color.RoyalBlue, Color.DarkOrange, Color.MediumPurple, Color.Purple, Color.Teal, Color.Gray, Color.SeaGreen, Color.SaddleBrown, Color.SteelBlue };
            string letters = "KOAMCTVSD";
            try
            {
                for (int i = 0; i < colors.Length; i++)
                {
                    var bmp = new Bitmap(16, 16);
                    using (var g = Graphics.FromImage(bmp))
                    using (var b = new SolidBrush(colors[i]))
                    using (var f = new Font(FontFamily.GenericSansSerif, 7f, FontStyle.Bold))
                    {
                        g.FillRectangle(b, 1, 1, 14, 14);
                        g.DrawString(letters[i].ToString(), f, Brushes.White, 2, 1);
                    }
                    list.Images.Add(bmp);
                }
            }
            catch (Exception) { }
            return list;
        }
    }

    /// <summary>Captions and messages of the find/replace dialog, by key; an unknown key comes back as itself.</summary>
    public static class SR
    {
        private static readonly Dictionary<string, string> Strings = new Dictionary<string, string>
        {
            ["FindReplaceForm_Text"] = "Find and Replace",
            ["General_CloseButton_Text"] = "Close",
            ["FindReplaceForm_FindButton_Text"] = "&Find Next",
            ["FindReplaceForm_FindWhatLabel_Text"] = "Fi&nd what:",
            ["FindReplaceForm_MarkAllButton_Text"] = "&Mark All",
            ["FindReplaceForm_MarkWithCheckBox_Text"] = "Mar&k with bookmarks",
            ["FindReplaceForm_MatchCaseCheckBox_Text"] = "Match &case",
            ["FindReplaceForm_MatchWholeWordCheckBox_Text"] = "Match &whole word",
            ["FindReplaceForm_ReplaceButton_Text"] = "&Replace",
            ["FindReplaceForm_ReplaceAllButton_Text"] = "Replace &All",
            ["FindReplaceForm_ReplaceWithLabel_Text"] = "Re&place with:",
            ["FindReplaceForm_SearchHiddenTextCheckBox_Text"] = "Search &hidden text",
            ["FindReplaceForm_SearchInSelectionCheckBox_Text"] = "Search in &selection",
            ["FindReplaceForm_SearchTypeCheckBox_Text"] = "&Use:",
            ["FindReplaceForm_SearchTypeDropDownList_Item_RegularExpressions"] = "Regular expressions",
            ["FindReplaceForm_SearchTypeDropDownList_Item_Wildcards"] = "Wildcards",
            ["FindReplaceForm_SearchUpCheckBox_Text"] = "Search &up",
            ["FindReplaceForm_Error_Message"] = "An error occurred while searching:",
            ["FindReplaceForm_PastSearchStartOffset_Message"] = "Find reached the starting point of the search.",
            ["FindReplaceForm_NotFound_Message"] = "The specified text was not found.",
            ["FindReplaceForm_OccurrencesReplaced_Message"] = "occurrence(s) replaced.",
            ["FindReplaceForm_RegularExpression_SingleCharacter"] = "Any single character",
            ["FindReplaceForm_RegularExpression_ZeroOrMore"] = "Zero or more",
            ["FindReplaceForm_RegularExpression_OneOrMore"] = "One or more",
            ["FindReplaceForm_RegularExpression_BeginningOfLine"] = "Beginning of line",
            ["FindReplaceForm_RegularExpression_EndOfLine"] = "End of line",
            ["FindReplaceForm_RegularExpression_WordBoundary"] = "Word boundary",
            ["FindReplaceForm_RegularExpression_Whitespace"] = "Whitespace",
            ["FindReplaceForm_RegularExpression_LineBreak"] = "Line break",
            ["FindReplaceForm_RegularExpression_OneCharacterInSet"] = "Any one character in the set",
            ["FindReplaceForm_RegularExpression_OneCharacterNotInSet"] = "Any one character not in the set",
            ["FindReplaceForm_RegularExpression_Or"] = "Or",
            ["FindReplaceForm_RegularExpression_CharacterEscape"] = "Escape special character",
            ["FindReplaceForm_RegularExpression_Group"] = "Group",
            ["FindReplaceForm_Wildcard_ZeroOrMore"] = "Zero or more of any character",
            ["FindReplaceForm_Wildcard_AnySingleCharacter"] = "Any single character",
            ["FindReplaceForm_Wildcard_AnySingleDigit"] = "Any single digit",
            ["FindReplaceForm_Wildcard_OneCharacterInSet"] = "Any one character in the set",
            ["FindReplaceForm_Wildcard_OneCharacterNotInSet"] = "Any one character not in the set",
        };

        public static string GetString(string key) => key != null && Strings.TryGetValue(key, out var s) ? s : key;
    }
}

namespace ActiproSoftware.WinUICore
{
    /// <summary>
    /// Adds nothing to ContextMenu, so its items are drawn by the system rather than owner-drawn.
    /// </summary>
    public class OwnerDrawContextMenu : System.Windows.Forms.ContextMenu { }

    public class OwnerDrawMenuItem : System.Windows.Forms.MenuItem
    {
        public OwnerDrawMenuItem(string text) : base(text) { }
        public OwnerDrawMenuItem(string text, int imageIndex, EventHandler onClick, System.Windows.Forms.Shortcut shortcut, object tag)
            : base(text, onClick, shortcut) { ImageIndex = imageIndex; Tag = tag; }
        /// <summary>
        /// ImageIndex is only stored: the item is a plain MenuItem and shows no image, unlike
        /// Actipro's owner-drawn item.
        /// </summary>
        public int ImageIndex { get; set; }
    }
}

namespace ActiproSoftware.ComponentModel
{
    /// <summary>Present so that the namespace the editor imports exists.</summary>
    internal static class NamespaceMarker { }
}
