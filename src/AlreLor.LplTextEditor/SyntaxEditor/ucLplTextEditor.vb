' Wraps a syntax-highlighting editor in a user control that builds its own menu bar, toolbar,
' context menus and status text from the AppAction and ViewAsMenu enums. Each enum member name
' supplies a group and a caption, and every action item routes its click through ExecuteAppAction.
' Language changes come from OpenFile, TryDetectViewAsLanguage or the View As menu and pass
' through SetViewAs to LoadLanguageDefinition, which takes definitions from a shared cache filled
' by GetLanguage and then reapplies skin colors. OnStyleSkinChanged recolors the renderer and the
' active language on every look-and-feel change, and it also builds the style that
' editor_SelectionChanged uses to mark repeats of the selected word. LplMode and EnableEditMode
' must be set before the control loads, because the Load handler builds the menu only once.
Imports System.ComponentModel
Imports System.IO
Imports System.Text.RegularExpressions
Imports ActiproSoftware.ComponentModel
Imports ActiproSoftware.Drawing
Imports ActiproSoftware.SyntaxEditor
Imports ActiproSoftware.SyntaxEditor.Addons.Dynamic
Imports ActiproSoftware.SyntaxEditor.Commands
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports AlreLor.LplTextEditor.SyntaxEditor.Languages
Imports AlreLor.WinForms.frmFileSharingWizard

Namespace SyntaxEditor
''' <summary>
''' Derives from the DevExpress XtraUserControl so it follows the application skin; all editing is
''' delegated to the editor field, while menu items, toolbar links and shortcuts are owned by
''' BarManager1.
''' </summary>
Public Class ucLplTextEditor
    Inherits XtraUserControl
    ''' <summary>
    ''' Forwarded unchanged from the editor's own event, so the sender the host receives is the
    ''' editor, not this control.
    ''' </summary>
    Public Event DocumentModifiedChanged(sender As Object, e As EventArgs)
    ''' <summary>
    ''' Raised with this control as sender when the File Run action executes from the menu, the
    ''' toolbar or F5; the control runs nothing itself, so a host must handle it for the item to
    ''' have any effect.
    ''' </summary>
    Public Event RunCommand(sender As Object)
    ''' <summary>
    ''' Raised only from the FileInputProperties action, which is listed in the menu only when
    ''' LplMode is True.
    ''' </summary>
    Public Event InputProperties(sender As Object)

    ''' <summary>
    ''' Read by CreateMenu during Load: False hides FileRun, FileInputProperties, InsertListMembers
    ''' and the comment/uncomment pair and adds the View As menu. True also makes each
    ''' LoadLanguageDefinition call merge a &lt;% %&gt; script state into the loaded language.
    ''' Changing it after Load does not rebuild the menu.
    ''' </summary>
    Public Property LplMode As Boolean = False
    ''' <summary>
    ''' Only read while the menu is built at Load; False leaves out the Toggle Read Only Mode item,
    ''' while the ReadOnlyMode property still works from code.
    ''' </summary>
    Public Property EnableEditMode As Boolean = True

#Region "Properties"
    ''' <summary>
    ''' Reads from the selected view, so with a split editor it returns the selection of whichever
    ''' pane is active.
    ''' </summary>
    Public ReadOnly Property SelectedText As String
        Get
            Return editor.SelectedView.SelectedText
        End Get
    End Property

    ''' <summary>
    ''' Overrides Control.Text so the host reads and writes the document content rather than a
    ''' caption; OpenFile, ToolsAddToNotes and OpenSendMailDialogBox go through it.
    ''' </summary>
    Public Overrides Property Text As String

        Get
            Return editor.Text
        End Get
        Set(Value As String)
            editor.Text = Value
        End Set
    End Property

    ''' <summary>
    ''' Same flag that FileToggleReadOnlyMode flips and that ProcessCtrlSpaceAutoComplete checks
    ''' before offering completions; because Load sets UseDisabledRenderingForReadOnlyMode, a
    ''' read-only document is drawn with the disabled background fills from OnStyleSkinChanged.
    ''' </summary>
    Public Property ReadOnlyMode As Boolean
        Get
            Return editor.Document.ReadOnly
        End Get
        Set(value As Boolean)
            editor.Document.ReadOnly = value
        End Set
    End Property


    ''' <summary>
    ''' Drives both menus. Members are walked in declaration order, and FormatEnumName splits each
    ''' name so that its first word becomes the submenu and the rest becomes the caption. A new
    ''' submenu starts whenever that first word changes, so the members of one group must stay next
    ''' to each other. CreateMenu also relies on FormatCommentSelection and FormatUncommentSelection
    ''' being adjacent for its range check. The member name becomes the item Name that handlers use
    ''' to look items up.
    ''' </summary>
    Private Enum AppAction
        ''' <summary>
        ''' A lone integer in the attribute sets only the ImageIndex fallback, which CreateMenu uses
        ''' when the global image store has no glyph for the caption.
        ''' </summary>
        <MenuItem(31)> FileRun
        <MenuItem(32, False)> FileInputProperties
        ''' <summary>
        ''' The four-argument form sets ImageIndex, GroupSeparator, Enabled and NoToolbar in that
        ''' order, so FileNew and FileOpen are enabled, start a group and stay off the toolbar.
        ''' </summary>
        <MenuItem(0, True, True, True)> FileNew
        <MenuItem(1, True, True, True)> FileOpen
        ''' <summary>
        ''' A lone Boolean sets only GroupSeparator, which starts a separator before the item in its
        ''' submenu and can start a group on the toolbar.
        ''' </summary>
        <MenuItem(True)> FileToggleReadOnlyMode
        ''' <summary>
        ''' NoToolbar keeps the item out of the toolbar while it still appears in the File submenu.
        ''' </summary>
        <MenuItem(True, NoToolbar:=True)> FileSaveAsPlainText
        <MenuItem(False, NoToolbar:=True)> FileSaveAsHtml
        <MenuItem(False, NoToolbar:=True)> FileSaveAsRtf
        <MenuItem(9)> EditUndo
        <MenuItem(10)> EditRedo
        <MenuItem(5, True)> EditCut
        ''' <summary>
        ''' Members without an attribute keep the defaults: no separator, enabled, and shown on the
        ''' toolbar only if an image is found for their caption.
        ''' </summary>
        EditCutAndAppend
        <MenuItem(6)> EditCopy
        EditCopyAndAppend
        <MenuItem(7)> EditPaste
        <MenuItem(8)> EditDelete
        EditDeleteLine
        <MenuItem(True)> EditSelectAll
        <MenuItem(14, True)> FormatIncreaseLineIndent
        <MenuItem(13)> FormatDecreaseLineIndent
        <MenuItem(15, True)> FormatCommentSelection
        <MenuItem(16)> FormatUncommentSelection
        <MenuItem(True)> FormatMakeLowercase
        FormatMakeUppercase
        FormatToggleCase
        FormatCapitalize
        <MenuItem(True)> FormatConvertTabsToSpaces
        FormatConvertSpacesToTabs
        FormatDeleteHorizontalWhitespace
        FormatTrimTrailingWhitespace
        FormatDuplicateLine
        FormatDeleteBlankLines
        <MenuItem(True)> FormatTabifySelectedLines
        FormatUntabifySelectedLines
        <MenuItem(True)> FormatTransposeLines
        FormatTransposeWords
        FormatTransposeCharacters
        <MenuItem(True)> FormatFormatXML
        FormatFormatJSON
        <MenuItem(11, True)> SearchFindAndReplace
        SearchIncrementalSearch
        SearchReverseIncrementalSearch
        SearchGoToLine
        <MenuItem(17, False, True, False)> SearchToggleBookmark
        SearchEnableBookmark
        <MenuItem(True)> SearchPreviousBookmark
        SearchNextBookmark
        <MenuItem(True)> SearchClearBookmarks
        InsertInsertFileContent
        InsertInsertFileContentFromURI
        InsertInsertFilePath
        InsertInsertFolderPath
        <MenuItem(27, True)> InsertListMembers
        ViewToggleHiddenCharacters
        ViewToggleWordWrap
        ViewToggleLineNumbers
        ViewToggleColumnGuides
        ViewToggleCurrentLineHighlighting
        <MenuItem(True)> ViewNoSplits
        ViewSplitFourWay
        ViewSplitHorizontally
        ViewSplitVertically
        <MenuItem(True)> ViewToggleOutlining
        ''' <summary>
        ''' Record, Pause, Run and Cancel are found by member name in
        ''' editor_MacroRecordingStateChanged, which rewrites their captions and enabled states as
        ''' recording starts, pauses and stops.
        ''' </summary>
        <MenuItem(23, False, True, True)> ToolsMacrosRecord
        <MenuItem(25, False, False, True)> ToolsMacrosPause
        ''' <summary>
        ''' Run, Pause and Cancel start disabled through the third attribute argument until the
        ''' macro-state handler enables them.
        ''' </summary>
        <MenuItem(22, False, False, False)> ToolsMacrosRun
        <MenuItem(26, False, False, True)> ToolsMacrosCancel
        <MenuItem(True)> ToolsTextStatistics
        <MenuItem(True, NoToolbar:=True)> ToolsShare
        <MenuItem(False, NoToolbar:=True)> ToolsSendEmail
        <MenuItem(False, NoToolbar:=True)> ToolsPrintPreview
        <MenuItem(False, NoToolbar:=True)> ToolsAddToNotes
    End Enum

    ''' <summary>
    ''' None must stay the first member, with value 0, because LoadLanguageDefinition turns lexical
    ''' and semantic parsing off only when the integer value is 0. Members without a special case in
    ''' GetLanguage load an embedded resource named after the member, so the names also act as
    ''' resource keys.
    ''' </summary>
    Public Enum Language
        None
        CSharpAddon
        SimpleAddon
        VBAddon
        XMLAddon
        CustomAddon
        Assembly
        BatchFile
        C
        Cpp
        CSharp
        CSS
        HTML
        INIFile
        Java
        JScript
        JSON
        Lua
        MSIL
        Pascal
        Perl
        PHP
        PowerShell
        Python
        Rtf
        Ruby
        SQL
        VBDotNet
        VBScript
        XAML
        XML
        YAML
        ''' <summary>
        ''' Accepted by LoadLanguageDefinition's language list but throws NotImplementedException
        ''' there; that method traces the exception, resets the language and rethrows.
        ''' </summary>
        CustomDynamic
        LogParserSQL
        ''' <summary>
        ''' Loaded from a PowerShellSyntax.xml file on a path built from Application.StartupPath
        ''' rather than through GetLanguage, so it is never cached.
        ''' </summary>
        PowerShell2NotReady
        GoogleBigQuery
        LplVbDotNet
        TextFileHighlighter
        LogFileHighlighter
        SQLite
        TransactSQL
    End Enum

    ''' <summary>
    ''' Each member becomes a check item in the View As submenu, with its value as the item Id that
    ''' SetViewAs compares to tick the chosen entry. The caption comes from FormatEnumName, so
    ''' SimpleHighlightedText shows as Simple Highlighted Text. PlainText has no case in SetViewAs
    ''' and falls through to Language.None.
    ''' </summary>
    Public Enum ViewAsMenu
        [PlainText]
        [SimpleHighlightedText]
        [Assembly]
        [BatchFile]
        [C]
        [CSS]
        [CSharp]
        [Cpp]
        [GoogleBigQuery]
        [HTML]
        [INIFile]
        [Java]
        [JScript]
        [JSON]
        [LogFile]
        [LogParserLizardSQL]
        [Lua]
        [MSIL]
        [PHP]
        [Pascal]
        [Perl]
        [PowerShell]
        [Python]
        [Rtf]
        [Ruby]
        [SQL]
        [SQLite]
        [SqlServerTransactSQL]
        [VBDotNet]
        [VBScript]
        [XAML]
        [XML]
        [YAML]
        ''' <summary>
        ''' Shares the YAML definition in SetViewAs.
        ''' </summary>
        [EVTXECMD]
    End Enum

    Public Shared Property EnableCodeCompletion As Boolean = True
    Public Shared Property ChangeTextSizeInPercents As Integer = 0 'for example sets +10 to increase size by 10 persents

    Public Shared Property EnableCodeCompletionGlobal As Boolean = True

    ''' <summary>
    ''' Compares exact runtime types, so a language derived from LogParserSqlDynamicSyntaxLanguage
    ''' returns Nothing here, as does any other language.
    ''' </summary>
    Public ReadOnly Property CodeComletionTable As DataTable
        Get
            If Me.editor.Document.Language.GetType Is GetType(LogParserSqlDynamicSyntaxLanguage) Then Return DirectCast(Me.editor.Document.Language, LogParserSqlDynamicSyntaxLanguage).CodeComletionTable
            Return Nothing
        End Get
    End Property

#End Region
#Region "Form"


    ''' <summary>
    ''' Base point size for the Consolas font set at Load when the shared ChangeTextSizeInPercents
    ''' is nonzero: +20 gives 10 + 10*20/100 = 12 points and -10 gives 9 points. With 0 the existing
    ''' font is kept.
    ''' </summary>
    Private Const c_DefaultFontSize As Single = 10.0F
    ''' <summary>
    ''' Set on the first Load and never cleared, so the menu bar, the shortcut filter and the skin
    ''' subscription are created once per instance.
    ''' </summary>
    Private m_Loaded As Boolean = False

#Region "Load"
    Private Sub XtraUserControl1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Mono destroys a closed dialog's handle, so Load comes again each time the dialog is shown.
        If m_Loaded Then Return
        m_Loaded = True

        ' Subscribes to the application-wide default look-and-feel so every skin change recolors
        ' this editor through OnStyleSkinChanged; the subscription is skipped at design time.
        If Not DesignMode Then
            AddHandler DevExpress.LookAndFeel.UserLookAndFeel.Default.StyleChanged, AddressOf OnStyleSkinChanged
        End If

        ' Makes a read-only document draw with the Disabled background fills that
        ' OnStyleSkinChanged assigns.
        Me.editor.UseDisabledRenderingForReadOnlyMode = True

        If Not ChangeTextSizeInPercents = 0 Then Me.editor.Font = New Font("Consolas", c_DefaultFontSize + ((c_DefaultFontSize * ChangeTextSizeInPercents) / 100))
        ' Registers image aliases before CreateMenu asks the global image store for glyphs by
        ' caption.
        SetGlobalImages()

        ' Makes BarManager1 finish its own setup before CreateMenu adds items and links to it.
        BarManager1.ForceInitialize()
        CreateMenu(menuBar)

        ' Cancels a shortcut when this control's form sits in a LayoutControl whose active control
        ' is something else. Ctrl+F and the other bound keys therefore act only in the editor that
        ' holds focus in that layout. Without a LayoutControl parent nothing is cancelled.
        AddHandler BarManager1.ShortcutItemClick, Sub(s, e1)
                                                      Dim layContainer As DevExpress.XtraLayout.LayoutControl = TryCast(DirectCast(s, BarManager).Form?.Parent, DevExpress.XtraLayout.LayoutControl)
                                                      If (layContainer IsNot Nothing) AndAlso (layContainer.ActiveControl IsNot DirectCast(s, BarManager).Form) Then
                                                          e1.Cancel = True
                                                      End If
                                                  End Sub

        ' Applies the current skin once at load, because the StyleChanged event only reports later
        ' changes.
        OnStyleSkinChanged(Me, Nothing)

    End Sub

#End Region

#Region "Form Events"
    Private Sub editor_DocumentModifiedChanged(sender As Object, e As EventArgs) Handles editor.DocumentModifiedChanged
        RaiseEvent DocumentModifiedChanged(sender, e)
    End Sub

    Private Sub editor_DocumentUndoRedoStateChanged(sender As Object, e As UndoRedoStateChangedEventArgs) _
    Handles editor.DocumentUndoRedoStateChanged

        ' Acts only when the event reports a change in enabled states. The two items are found by
        ' the enum member names that CreateMenu stored as item Name and are skipped if they are
        ' not present.
        If e.EnabledStatesChanged Then

            Dim AppActionundoItem As BarButtonItem = Me.BarManager1.Items(AppAction.EditUndo.ToString)
            Dim AppActionredoItem As BarButtonItem = Me.BarManager1.Items(AppAction.EditRedo.ToString)

            If AppActionundoItem IsNot Nothing Then AppActionundoItem.Enabled = editor.Document.UndoRedo.CanUndo
            If AppActionredoItem IsNot Nothing Then AppActionredoItem.Enabled = editor.Document.UndoRedo.CanRedo

        End If

    End Sub

    Private Sub editor_IntelliPromptSmartTagClicked(sender As Object, e As EventArgs) _
    Handles editor.IntelliPromptSmartTagClicked
        ' Handles only smart tags whose key starts with MouseHover_. Their Tag must be a pair of
        ' token text and quick-info HTML, and the part of the key after the prefix selects extra
        ' menu items. Any failure, including a Tag of another type, goes to the warning handler.
        Try
            Dim smartTagKey As String = editor.IntelliPrompt?.SmartTag?.ActiveSmartTag?.Key
            If String.IsNullOrEmpty(smartTagKey) Then Exit Sub

            If smartTagKey.StartsWith("MouseHover_") Then
                Dim token = DirectCast(editor.IntelliPrompt?.SmartTag?.ActiveSmartTag?.Tag, Tuple(Of String, String))
                Dim menu As New DevExpress.Utils.Menu.DXPopupMenu
                Dim item As DevExpress.Utils.Menu.DXMenuItem
                item = New DevExpress.Utils.Menu.DXMenuItem

                ' Each click handler captures token, so the clipboard receives the values of the
                ' smart tag that was clicked, even if a different tag is shown later.
                item.ImageOptions.Image = WinForms.GlobalProperties.GlobalImages.GetImage16x16("copy")
                item.Caption = "Copy token text to clipboard"
                AddHandler item.Click, Sub(send, evt)
                                           Try
                                               Clipboard.SetText(token.Item1)

                                           Catch ex As Exception
                                               CommonServiceProviders.ExceptionHandler.HandleAppException(ex)

                                           End Try
                                       End Sub
                menu.Items.Add(item)

                item = New DevExpress.Utils.Menu.DXMenuItem
                item.ImageOptions.Image = WinForms.GlobalProperties.GlobalImages.GetImage16x16("copy")
                item.Caption = "Copy Quick Info to clipboard"
                AddHandler item.Click, Sub(send, evt)
                                           Try
                                               ' The quick-info part is passed through HtmlToText,
                                               ' so the clipboard gets plain text rather than
                                               ' markup.
                                               Clipboard.SetText(Utilities.StringHelpers.HtmlToText(token.Item2))

                                           Catch ex As Exception
                                               CommonServiceProviders.ExceptionHandler.HandleAppException(ex)

                                           End Try
                                       End Sub
                menu.Items.Add(item)

                Select Case smartTagKey.Replace("MouseHover_", "")
                    Case "UrlToken"
                        item = New DevExpress.Utils.Menu.DXMenuItem
                        item.ImageOptions.Image = AlreLor.WinForms.GlobalProperties.GlobalImages.GetImage16x16("ViewOnWeb")
                        item.Caption = "Open this URL in default browser or application"
                        AddHandler item.Click, Sub(send, evt)
                                                   Try
                                                       AlreLor.Utilities.ShellHelpers.Open(token.Item1)

                                                   Catch ex As Exception
                                                       CommonServiceProviders.ExceptionHandler.HandleAppException(ex)

                                                   End Try
                                               End Sub
                        menu.Items.Add(item)

                    ' Path tokens are trimmed of line breaks, tabs, spaces and single quotes
                    ' before the shared helper adds file actions. This removes the quotes that the
                    ' paste handler and the Insert path commands wrap around paths.
                    Case "SourceFilePathToken", "FilePathToken", "FilePathWithWildcards", "FolderPathToken"

                        Dim pathString As String = token.Item1.Trim(vbCr, vbLf, vbTab, " "c, "'"c)
                        WinForms.ContextMenuHelpers.ImportMenuItemsForFilePath(menu, pathString)
                    ' For an IP address token, the item opens an external lookup page with the
                    ' address appended.
                    Case "IpAddress"
                        item = New DevExpress.Utils.Menu.DXMenuItem
                        item.ImageOptions.Image = AlreLor.WinForms.GlobalProperties.GlobalImages.GetImage16x16("ViewOnWeb")
                        item.Caption = "IP geolocation (from external site http://db-ip.com)"
                        AddHandler item.Click, Sub(send, evt)
                                                   Try
                                                       AlreLor.Utilities.ShellHelpers.Open("https://db-ip.com/" & token.Item1)

                                                   Catch ex As Exception
                                                       CommonServiceProviders.ExceptionHandler.HandleAppException(ex)

                                                   End Try
                                               End Sub
                        menu.Items.Add(item)

                End Select

                Dim skm As New DevExpress.Utils.Menu.SkinMenuManager(DevExpress.LookAndFeel.UserLookAndFeel.Default)

                ' Converts the smart tag's screen position to editor client coordinates so the
                ' menu opens where the tag was, then hides the tag.
                skm.ShowPopupMenu(menu, editor, editor.PointToClient(editor.IntelliPrompt?.SmartTag?.DesktopBounds.Location))


                editor.IntelliPrompt.SmartTag.Hide()
            End If

        Catch ex As Exception
            CommonServiceProviders.ExceptionHandler.HandleWarningException(ex)

        End Try
    End Sub

    Private Sub editor_MacroRecordingStateChanged(sender As Object, e As EventArgs) _
    Handles editor.MacroRecordingStateChanged

        ' Items are looked up by enum member name. Each branch sets the macro items and the status
        ' label, and the text written here is why the selection and overwrite handlers leave the
        ' label alone while a recording is active or paused.
        Dim MacrosRunmenuItem As BarButtonItem = Me.BarManager1.Items(AppAction.ToolsMacrosRun.ToString)
        Dim MacroRecordmenuItem As BarButtonItem = Me.BarManager1.Items(AppAction.ToolsMacrosRecord.ToString)
        Dim MacroPausemenuItem As BarButtonItem = Me.BarManager1.Items(AppAction.ToolsMacrosPause.ToString)
        Dim MacroCancemenuItem As BarButtonItem = Me.BarManager1.Items(AppAction.ToolsMacrosCancel.ToString)


        Select Case editor.MacroRecording.State

            Case MacroRecordingState.Recording

                Me.lblStatusText.Caption = "Macro recording Is active"
                MacrosRunmenuItem.Enabled = False

                MacroRecordmenuItem.ImageIndex = 24
                MacroRecordmenuItem.Caption = "Stop Recording"

                MacroPausemenuItem.Enabled = True
                MacroPausemenuItem.Down = False
                MacroPausemenuItem.Caption = "Pause Recording"

                MacroCancemenuItem.Enabled = True


            ' Pausing only turns the Pause item into a pressed Resume button; Run stays disabled
            ' and Cancel enabled from the Recording branch.
            Case MacroRecordingState.Paused
                Me.lblStatusText.Caption = "Macro recording Is paused"
                MacroPausemenuItem.Down = True
                MacroPausemenuItem.Caption = "Resume Recording"

            Case Else
                Me.lblStatusText.Caption = ""

                ' After recording stops or is cancelled, Run is enabled only if the editor kept a
                ' last recorded macro.
                MacrosRunmenuItem.Enabled = (Not (editor.MacroRecording.LastMacroCommand Is Nothing))

                MacroRecordmenuItem.ImageIndex = 23
                MacroRecordmenuItem.Caption = "Record Macro"

                MacroPausemenuItem.Enabled = False
                MacroPausemenuItem.Down = False
                MacroPausemenuItem.Caption = "Pause Recording"
                MacroCancemenuItem.Enabled = False
        End Select


    End Sub

    ''' <summary>
    ''' Leaves ordinary text pastes alone; when the data holds dropped files, only the first name is
    ''' used. A .snippet file dragged from the shell activates its first snippet at the drop point.
    ''' Any other file, or a snippet file with no snippets, is inserted as its path in single
    ''' quotes, for example 'C:\logs\a.log', the same quoting that the path commands use.
    ''' </summary>
    Private Sub editor_PasteDragDrop(sender As Object, e As PasteDragDropEventArgs) _
    Handles editor.PasteDragDrop
        Dim text As String = e.Text

        If e.DataObject.GetDataPresent(DataFormats.FileDrop) Then
            Dim data As Object = e.DataObject.GetData(DataFormats.FileDrop)
            If TypeOf (data) Is String() Then
                Dim files As String() = DirectCast(data, String())
                If (files.Length > 0) Then
                    Dim firstFileName As String = files(0)
                    If (e.Source = PasteDragDropSource.ShellFilesDrop) AndAlso (Path.GetExtension(firstFileName).ToLower() = ".snippet") Then

                        ' ----- Dragging a code snippet file onto the editor window.
                        Dim snippets() As CodeSnippet = CodeSnippet.LoadFromXml(firstFileName)
                        If snippets.Length > 0 Then
                            ' Clear the drop text and activate the snippet.
                            e.Text = String.Empty
                            ' Moves the caret to the drop point first, because the snippet is
                            ' activated at the caret and the drop text has been cleared.
                            editor.Caret.Offset = editor.SelectedView.LocationToOffset(editor.PointToClient(New Point(e.DragEventArgs.X, e.DragEventArgs.Y)), LocationToPositionAlgorithm.BestFit)
                            editor.IntelliPrompt.CodeSnippets.Activate(snippets(0))
                            Return
                        End If

                    End If

                    e.Text = "'" & firstFileName & "'"
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Opens URL and path tokens with the shell on Ctrl+left click, and sets e.Cancel so the
    ''' editor's own mouse handling does not also run. Other clicks pass through untouched.
    ''' </summary>
    Private Sub editor_ViewMouseDown(sender As Object, e As EditorViewMouseEventArgs) _
    Handles editor.ViewMouseDown


        Select Case e.HitTestResult.Target

            Case SyntaxEditorHitTestTarget.TextArea
                If Not (e.HitTestResult.Token Is Nothing) Then 'Check Ctrl+Left
                    If e.Button = MouseButtons.Left Then
                        Select Case e.HitTestResult.Token.Key
                            Case "CommentURLToken", "MultiLineCommentURLToken", "XMLCommentURLToken", "UrlToken", "SourceFilePathToken", "FilePathToken", "FilePathWithWildcards", "FolderPathToken"
                                If e.Button = MouseButtons.Left AndAlso Control.ModifierKeys = Keys.Control Then
                                    e.Cancel = True
                                    Dim path As String = editor.Document.GetTokenText(e.HitTestResult.Token)
                                    ' Strips surrounding quotes and whitespace, and when a
                                    ' wildcard is present opens the folder part instead, so
                                    ' C:\logs\*.log opens C:\logs.
                                    path = path.Trim(vbCr, vbLf, vbTab, " "c, "'"c)
                                    If path.Contains("*") OrElse path.Contains("?") Then
                                        path = IO.Path.GetDirectoryName(path)
                                    End If
                                    ' For source-file tokens, text from the last colon on is
                                    ' dropped, so C:\src\Form1.vb:120 opens C:\src\Form1.vb.
                                    If e.HitTestResult.Token.Key = "SourceFilePathToken" Then
                                        Dim colonIndex As Integer = path.LastIndexOf(":")
                                        If colonIndex >= 0 Then path = path.Substring(0, colonIndex)
                                    End If
                                    AlreLor.Utilities.ShellHelpers.Open(path)
                                    e.Cancel = True

                                End If

                        End Select
                    Else
                        Select Case e.Button
                            Case Else

                        End Select

                    End If
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Ctrl+Space runs the custom completion only for SQL-like dynamic languages and the language
    ''' keyed PowerShell, and only while no member list is open. SuppressKeyPress keeps the space
    ''' from being typed. Other languages keep the editor's default handling.
    ''' </summary>
    Private Sub editor_KeyDown(sender As Object, e As KeyEventArgs) Handles editor.KeyDown
        If e.Control AndAlso e.KeyCode = Keys.Space Then
            If (TypeOf editor.Document.Language Is SqlLikeDynamicSyntaxLanguageBase) OrElse (editor.Document.Language.Key = "PowerShell") Then
                If editor.IntelliPrompt.MemberList.Visible = False Then
                    ProcessCtrlSpaceAutoComplete()
                    e.SuppressKeyPress = True
                End If
            End If


        End If

    End Sub

    Private Sub editor_ContextMenuRequested(sender As Object, e As ContextMenuRequestEventArgs) _
    Handles editor.ContextMenuRequested


        ' Show a custom context menu for the current token.
        ShowContextMenu(editor.SelectedView.GetCurrentToken(), e.MenuLocation)

    End Sub

    ''' <summary>
    ''' Status text is only touched when no macro is recording, because
    ''' editor_MacroRecordingStateChanged owns the label then.
    ''' </summary>
    Private Sub editor_OverwriteModeChanged(sender As Object, e As EventArgs) Handles editor.OverwriteModeChanged
        If editor.MacroRecording.State = MacroRecordingState.None Then
            If editor.OverwriteMode Then
                Me.lblStatusText.Caption = "Overwrite Mode"
            Else
                Me.lblStatusText.Caption = "Insert Mode"

            End If
        End If
    End Sub

    ''' <summary>
    ''' Does two things on every caret or selection move: it writes the position to the status label
    ''' and it marks every occurrence of the selected text. Any exception is swallowed, so a failed
    ''' search never interrupts typing.
    ''' </summary>
    Private Sub editor_SelectionChanged(sender As Object, e As SelectionEventArgs) Handles editor.SelectionChanged
        Try

            If editor.MacroRecording.State = MacroRecordingState.None Then
                ' With overwrite on and 5 characters selected, the label reads like OVR Sel 5 (n)
                ' Ln 12 Col 8 Ch 7, where n is the line count of the selection's range; each
                ' prefix disappears when its condition is off.
                Dim statusText As String = "{0}{1}Ln {2} Col {3} Ch {4}"

                statusText = String.Format(statusText,
                                           New Object() {
                                                        If(editor.OverwriteMode, "OVR ", ""),
                                                        If(e.Selection.IsZeroLength = False, String.Format("Sel {0} ({1}) ", e.Selection.Length, e.Selection.DocumentPositionRange.Lines), ""),
                                                        e.DisplayCaretDocumentPosition.Line,
                                                        e.DisplayCaretCharacterColumn,
                                                        e.DisplayCaretDocumentPosition.Character})

                Me.lblStatusText.Caption = statusText
            End If

            ' The highlight style is built by OnStyleSkinChanged, and until it exists no matches
            ' are marked.
            If m_SelectedTextSameWordsHighlightingStyle Is Nothing Then Exit Sub
            With editor

                ' Clears and removes the layer left by the previous selection first, so marks
                ' never accumulate; a fresh layer is added only when there is text to search for.
                If .Document.SpanIndicatorLayers.Contains("__SelectedText__") Then
                    Dim index As Integer = .Document.SpanIndicatorLayers.IndexOf("__SelectedText__")
                    .Document.SpanIndicatorLayers(index).Clear("__SelectedText__")
                    .Document.SpanIndicatorLayers.Remove(.Document.SpanIndicatorLayers(index))
                End If

                ' Searches only non-blank selections shorter than 100 characters, matching case
                ' and whole words, which keeps the work per selection change small.
                If (Not String.IsNullOrWhiteSpace((.SelectedView.SelectedText))) AndAlso (.SelectedView.SelectedText.Length < 100) Then
                    Dim highlightTextOptions = New FindReplaceOptions
                    highlightTextOptions.FindText = .SelectedView.SelectedText
                    highlightTextOptions.MatchCase = True
                    highlightTextOptions.MatchWholeWord = True
                    If highlightTextOptions.FindText IsNot String.Empty Then
                        ' Add temp layer to highlight search results
                        Dim layer As New SpanIndicatorLayer("__SelectedText__", 0)
                        .Document.SpanIndicatorLayers.Add(layer)

                        ' Perform search and highlight results

                        Dim results As FindReplaceResultSet

                        ' Searches forward from offset and restarts just after each hit, marking
                        ' one match per pass. The loop ends when nothing is found or the result
                        ' reports that it went past the document end, which stops it from wrapping
                        ' back to the start. The selected text itself is among the marked matches.
                        Dim offset = 0
                        ' Check for matches after the match
                        results = .Document.FindReplace.Find(highlightTextOptions, offset)
                        While (results.Count > 0) AndAlso (Not results.PastDocumentEnd)

                            layer.Add(New HighlightingStyleSpanIndicator("__SelectedText__", m_SelectedTextSameWordsHighlightingStyle), results(0).StartOffset, results(0).Length)
                            offset = results(0).EndOffset
                            results = .Document.FindReplace.Find(highlightTextOptions, offset)
                        End While
                    End If

                End If

            End With

        Catch ex As Exception
            Return

        End Try
    End Sub

    ''' <summary>
    ''' Maps the editor's view button links to caret moves by command name; other names are ignored,
    ''' and failures only reach the debug handler.
    ''' </summary>
    Private Sub editor_ViewButtonLinkClicked(sender As Object, e As EditorViewButtonLinkEventArgs) _
    Handles editor.ViewButtonLinkClicked
        Try

            Select Case e.Link.Command.Name

                Case "PageDown"
                    editor.SelectedView.Selection.MovePageDown()
                Case "PageUp"
                    editor.SelectedView.Selection.MovePageUp()
                Case "Top"
                    editor.SelectedView.Selection.MoveToDocumentStart()
                Case "Bottom"
                    editor.SelectedView.Selection.MoveToDocumentEnd()
            End Select
        Catch ex As Exception
            CommonServiceProviders.ExceptionHandler.HandleDebugException(ex)
        End Try
    End Sub


#End Region

#End Region

    ''' <summary>
    ''' Maps a menu choice to a Language and loads it. Several entries use a different member:
    ''' VBDotNet maps to LplVbDotNet, SimpleHighlightedText to TextFileHighlighter and LogFile to
    ''' LogFileHighlighter. Exceptions from loading propagate to the caller.
    ''' </summary>
    Public Sub SetViewAs(vas As ViewAsMenu)
        Select Case vas
            Case ViewAsMenu.BatchFile
                Me.LoadLanguageDefinition(Language.BatchFile)
            Case ViewAsMenu.C
                Me.LoadLanguageDefinition(Language.C)
            Case ViewAsMenu.CSS
                Me.LoadLanguageDefinition(Language.CSS)
            Case ViewAsMenu.CSharp
                Me.LoadLanguageDefinition(Language.CSharp)
            Case ViewAsMenu.Cpp
                Me.LoadLanguageDefinition(Language.Cpp)
            Case ViewAsMenu.GoogleBigQuery
                Me.LoadLanguageDefinition(Language.GoogleBigQuery)
            Case ViewAsMenu.HTML
                Me.LoadLanguageDefinition(Language.HTML)
            Case ViewAsMenu.INIFile
                Me.LoadLanguageDefinition(Language.INIFile)
            Case ViewAsMenu.JScript
                Me.LoadLanguageDefinition(Language.JScript)
            Case ViewAsMenu.JSON
                Me.LoadLanguageDefinition(Language.JSON)
            Case ViewAsMenu.Java
                Me.LoadLanguageDefinition(Language.Java)
            Case ViewAsMenu.LogParserLizardSQL
                Me.LoadLanguageDefinition(Language.LogParserSQL)
            Case ViewAsMenu.Lua
                Me.LoadLanguageDefinition(Language.Lua)
            Case ViewAsMenu.MSIL
                Me.LoadLanguageDefinition(Language.MSIL)
            Case ViewAsMenu.PHP
                Me.LoadLanguageDefinition(Language.PHP)
            Case ViewAsMenu.Pascal
                Me.LoadLanguageDefinition(Language.Pascal)
            Case ViewAsMenu.Perl
                Me.LoadLanguageDefinition(Language.Perl)
            Case ViewAsMenu.PowerShell
                Me.LoadLanguageDefinition(Language.PowerShell)
            Case ViewAsMenu.Python
                Me.LoadLanguageDefinition(Language.Python)
            Case ViewAsMenu.Rtf
                Me.LoadLanguageDefinition(Language.Rtf)
            Case ViewAsMenu.Ruby
                Me.LoadLanguageDefinition(Language.Ruby)
            Case ViewAsMenu.SQL
                Me.LoadLanguageDefinition(Language.SQL)
            Case ViewAsMenu.SQLite
                Me.LoadLanguageDefinition(Language.SQLite)
            Case ViewAsMenu.SimpleHighlightedText
                Me.LoadLanguageDefinition(Language.TextFileHighlighter)
            Case ViewAsMenu.LogFile
                Me.LoadLanguageDefinition(Language.LogFileHighlighter)
            Case ViewAsMenu.SqlServerTransactSQL
                Me.LoadLanguageDefinition(Language.TransactSQL)
            Case ViewAsMenu.VBDotNet
                Me.LoadLanguageDefinition(Language.LplVbDotNet)
            Case ViewAsMenu.VBScript
                Me.LoadLanguageDefinition(Language.VBScript)
            Case ViewAsMenu.XAML
                Me.LoadLanguageDefinition(Language.XAML)
            Case ViewAsMenu.XML
                Me.LoadLanguageDefinition(Language.XML)
            Case ViewAsMenu.YAML, ViewAsMenu.EVTXECMD
                Me.LoadLanguageDefinition(Language.YAML)
            Case ViewAsMenu.Assembly
                Me.LoadLanguageDefinition(Language.Assembly)
            Case Else
                Me.LoadLanguageDefinition(Language.None)
        End Select

        ' Ticks the one check item whose Id equals the chosen value and clears the rest;
        ' ViewAsSubMenu is Nothing in LplMode, where no View As menu is built.
        If ViewAsSubMenu IsNot Nothing Then
            For Each am As BarCheckItemLink In ViewAsSubMenu.ItemLinks
                If am.ItemId = vas Then
                    DirectCast(am.Item, BarCheckItem).Checked = True
                Else
                    DirectCast(am.Item, BarCheckItem).Checked = False
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Records whether the last load was Language.None, so that LoadLanguageDefinition switches
    ''' outlining back to Automatic only when leaving plain text.
    ''' </summary>
    Private lastLanguageWasPlainText As Boolean = False

    ''' <summary>
    ''' Maps caption-derived keys to existing image names so that CreateMenu's lookups by caption
    ''' find glyphs; this is done only outside the designer.
    ''' </summary>
    Private Sub SetGlobalImages()
        If Not DesignMode Then
            With WinForms.GlobalProperties.GlobalImages
                .MapName("SaveAsHtml", "ExportToHtml")
                .MapName("SaveAsPlainText", "ExportToTXT")
                .MapName("SaveAsRTF", "ExportToRTF")
                .MapName("InputProperties", "Properties")
                .MapName("CommentSelection", "InsertComment")
                .MapName("UncommentSelection", "DeleteComment")
                .MapName("ToggleBookmark", "Reports\Separator")
                .MapName("ClearBookmarks", "Reports\None")
                .MapName("PreviousBookmark", "Navigation\Previous")
                .MapName("NextBookmark", "Navigation\Next")
                .MapName("ListMembers", "ListBullets")
                .MapName("MacrosRun", "Video")
                .MapName("ToggleWordWrap", "AlignLeft")
                .MapName("ToggleHiddenCharacters", "ShowHidden")
                .MapName("ToggleReadOnlyMode", "Edit")
                .MapName("SendEmail", "mail")
                .MapName("AddToNotes", "notes")

            End With
        End If

    End Sub

    ''' <summary>
    ''' Chooses between file path completion and word completion from the token at the caret.
    ''' Read-only or disabled editors get nothing, and any exception inside is swallowed, so a
    ''' failed completion leaves the editor as it was.
    ''' </summary>
    Private Sub ProcessCtrlSpaceAutoComplete()
        If editor.Document.ReadOnly = True OrElse editor.Enabled = False Then Exit Sub

        ' The stream starts at the caret; an open member list is aborted and the list cleared so
        ' the new completion starts empty.
        Dim stream As TextStream = editor.Document.GetTextStream(editor.Caret.Offset)
        If editor.IntelliPrompt.MemberList.Visible Then
            editor.IntelliPrompt.MemberList.Abort()
        End If
        editor.IntelliPrompt.MemberList.Clear()

        Try
            ' When the token at the caret is whitespace, a bracket, a string end or similar and
            ' starts exactly at the caret, the stream steps back one token. As a result, pressing
            ' Ctrl+Space right after typing SEL before a space completes SEL, not the space.
            If Not (stream.PeekTokenReverse() Is Nothing) Then
                Select Case stream.Token.Key
                    Case "LineTerminatorToken", "WhitespaceToken", "CmdDividers", "DocumentEndToken", "DefaultToken", "OpenParenthesisToken", "OpenCurlyBraceToken", "CloseCurlyBraceToken", "CloseParenthesisToken", "SingleQuoteStringEndToken", "DoubleQuoteStringEndToken", "CloseSquareBraceToken"
                        If stream.Token.StartOffset = editor.Caret.Offset Then
                            stream.GoToPreviousToken()
                        End If
                End Select
            End If

            ' A string token consisting of just a line feed is stepped back over; if nothing lies
            ' before it, completion is abandoned.
            If (stream.Token.Key = "StringDefaultToken") AndAlso (String.Equals(stream.TokenText, vbLf)) AndAlso
                (Not stream.GoToPreviousToken) Then Exit Sub

            ' File path completion runs for LogParserSQL file path tokens when the loaded language
            ' has path support enabled, or for a string token whose text matches the path pattern.
            If ((stream.Token.Language.Key = "LogParserSQL") AndAlso (DirectCast(editor.Document.Language, LogParserSqlDynamicSyntaxLanguage).InteliPromptFilePathSupport) AndAlso (stream.Token.Key = "FilePathToken")) _
            OrElse ((stream.Token.Key = "StringDefaultToken") AndAlso (Regex.IsMatch(stream.TokenText, "^'{0,1}(([a-zA-Z]:|\\)\\)?(((\.)|(\.\.)|([^\\/:\*\?""\|<>\. ](([^\\/:\*\?""\|<>\. ])|([^\\/:\*\?""\|<>]*[^\\/:\*\?""\|<>\. ]))?))\\)*[^\\/:\*\?""\|<>\. ](([^\\/:\*\?""\|<>\. ])|([^\\/:\*\?""\|<>]*[^\\/:\*\?""\|<>\. ]))?$"))) Then

                ' Everything up to and including the last backslash or slash is the folder to
                ' list, and only the remainder is replaced. For 'C:\logs\ap the last backslash is
                ' at index 8, so the folder is 'C:\logs\ and the two characters ap are replaced,
                ' starting 9 characters into the token. Without a separator the position is 0 and
                ' the whole token is replaced.
                Dim directoryNameEndPosition As Integer = stream.TokenText.LastIndexOf("\"c)
                If stream.TokenText.LastIndexOf("/"c) > directoryNameEndPosition Then directoryNameEndPosition = stream.TokenText.LastIndexOf("/"c)
                directoryNameEndPosition += 1
                Dim myICompleter As IISenseCompleter = New FilePathISenseCompleter(editor, stream.TokenText.Substring(0, directoryNameEndPosition), "'"c)
                myICompleter.CompleteWord(stream.Token.StartOffset + directoryNameEndPosition, stream.Token.Length - directoryNameEndPosition)
            ElseIf ((stream.Token.Language.Key = "PowerShell") AndAlso (stream.Token.Key = "FilePathToken")) OrElse ((stream.Token.Key = "DefaultToken") AndAlso (Regex.IsMatch(stream.TokenText, "^'{0,1}(([a-zA-Z]:|\\)\\)?(((\.)|(\.\.)|([^\\/:\*\?""\|<>\. ](([^\\/:\*\?""\|<>\. ])|([^\\/:\*\?""\|<>]*[^\\/:\*\?""\|<>\. ]))?))\\)*[^\\/:\*\?""\|<>\. ](([^\\/:\*\?""\|<>\. ])|([^\\/:\*\?""\|<>]*[^\\/:\*\?""\|<>\. ]))?$"))) Then
                Dim directoryNameEndPosition As Integer = stream.TokenText.LastIndexOf("\"c)
                If stream.TokenText.LastIndexOf("/"c) > directoryNameEndPosition Then directoryNameEndPosition = stream.TokenText.LastIndexOf("/"c)
                directoryNameEndPosition += 1
                Dim myICompleter As IISenseCompleter = New FilePathISenseCompleter(editor, stream.TokenText.Substring(0, directoryNameEndPosition), "'"c)
                myICompleter.CompleteWord(stream.Token.StartOffset + directoryNameEndPosition, stream.Token.Length - directoryNameEndPosition)
            Else

                ' Word completion only runs in the DefaultState lexical state; tokens in any other
                ' state get nothing.
                If Not stream.Token.LexicalState.Key = "DefaultState" Then Exit Sub

                ' Other languages use their own IntelliPrompt completion. SQL-like languages use
                ' the command completer, which replaces the token when it contains a letter or
                ' digit and otherwise inserts at the token's end without replacing anything, for
                ' example after an opening parenthesis.
                If Not TypeOf stream.Token.Language Is SqlLikeDynamicSyntaxLanguageBase Then
                    stream.Token.Language.IntelliPromptCompleteWord(editor)
                Else
                    Dim commandCompleter As LogParserCommandsISenseCompleter = New LogParserCommandsISenseCompleter(editor, stream.TokenText)
                    If Regex.IsMatch(stream.TokenText, "[a-zA-Z0-9]+") Then

                        commandCompleter.CompleteWord(stream.Token.StartOffset, stream.Token.Length)
                    Else
                        commandCompleter.CompleteWord(stream.Token.StartOffset + stream.Token.Length, 0)

                    End If

                End If


            End If
        Catch
        End Try

    End Sub

#Region "Themes"
    ''' <summary>
    ''' Called at Load, after each successful language load and on every global skin change, and
    ''' returns early while the editor or its document does not exist yet. Colors come from the
    ''' active skin, except that dark themes use fixed selection colors and window-colored line
    ''' numbers. Errors are shown only when a debugger is attached.
    ''' </summary>
    Protected Sub OnStyleSkinChanged(senderf As Object, e3 As EventArgs)
        If editor Is Nothing OrElse editor.Document Is Nothing Then Exit Sub
        Try
            With CType(editor.RendererResolved, VisualStudio2005SyntaxEditorRenderer)
                Dim activeSkin As DevExpress.Skins.Skin
                activeSkin = DevExpress.Skins.CommonSkins.GetSkin(DevExpress.LookAndFeel.UserLookAndFeel.Default.ActiveLookAndFeel)
                Dim ActiveSkinName As String = DevExpress.LookAndFeel.UserLookAndFeel.Default.ActiveSkinName.ToLower
                Dim WindowBackColor As Color = activeSkin.Colors.GetColor(DevExpress.Skins.CommonColors.Window)
                Dim isDarkTheme As Boolean = WinForms.SkinHelpers.Instance.IsDarkTheme

                Dim WindowTextColor As Color = activeSkin.Colors.GetColor(DevExpress.Skins.CommonColors.WindowText)
                Dim ControlTextColor As Color = activeSkin.Colors.GetColor(DevExpress.Skins.CommonColors.ControlText)
                Dim DisabledTextColor As Color = activeSkin.Colors.GetColor(DevExpress.Skins.CommonColors.DisabledText)
                Dim InactiveTextColor As Color = activeSkin.Colors.GetColor(DevExpress.Skins.CommonColors.DisabledText)
                Dim SelectionFocusedColor As Color = If(isDarkTheme, Color.FromArgb(50, 110, 160), activeSkin.Colors.GetColor(DevExpress.Skins.CommonColors.Highlight))
                Dim SelectionForeColor As Color = If(isDarkTheme, Color.WhiteSmoke, activeSkin.Colors.GetColor(DevExpress.Skins.CommonColors.HighlightText))
                Dim ControlBackColor As Color = activeSkin.Colors.GetColor(DevExpress.Skins.CommonColors.Control)
                Dim InactiveBackColor As Color = activeSkin.Colors.GetColor(DevExpress.Skins.CommonColors.DisabledControl)

                ' Set the background fill style for each editor area.

                Dim BackFill As New SolidColorBackgroundFill(WindowBackColor)
                Dim ColorBackFill As New SolidColorBackgroundFill(ControlBackColor)
                Dim InactiveBackColorFill As New SolidColorBackgroundFill(InactiveBackColor)


                ' The line-number and user margins take the disabled-control color when enabled
                ' and the window color when disabled, the reverse of the text area, so they stand
                ' apart from the text in both states.
                .TextAreaBackgroundFill = BackFill
                .TextAreaDisabledBackgroundFill = InactiveBackColorFill
                .SelectionMarginBackgroundFill = BackFill
                .SelectionMarginDisabledBackgroundFill = InactiveBackColorFill
                .LineNumberMarginBackgroundFill = InactiveBackColorFill
                .LineNumberMarginDisabledBackgroundFill = BackFill
                .UserMarginBackgroundFill = InactiveBackColorFill
                .UserMarginDisabledBackgroundFill = BackFill
                .IndicatorMarginBackgroundFill = ColorBackFill
                .ScrollBarBlockBackgroundFill = ColorBackFill
                .SplitterBackgroundFill = ColorBackFill
                .WordWrapMarginBackgroundFill = ColorBackFill


                .IndicatorMarginBorderColor = WindowTextColor

                ' FromArgb with an alpha of 80 or 20 makes the current-line band a translucent
                ' tint over the text background rather than an opaque fill.
                .CurrentLineHighlightBackColor = If(isDarkTheme, Color.FromArgb(80, Color.Pink), Color.FromArgb(20, Color.Red))
                .CurrentLineHighlightBorderColor = If(isDarkTheme, Color.FromArgb(110, Color.Pink), Color.FromArgb(50, Color.Maroon))

                .LineNumberMarginBorderColor = DisabledTextColor
                .LineNumberMarginForeColor = If(isDarkTheme, WindowTextColor, InactiveTextColor)
                .OutliningIndicatorBackColor = WindowBackColor
                .OutliningIndicatorForeColor = WindowTextColor

                ' Set the selection colors.
                .SelectionFocusedBackColor = SelectionFocusedColor
                .SelectionFocusedForeColor = SelectionForeColor
                .SelectionFocusedBorderColor = DisabledTextColor
                .SelectionUnfocusedBackColor = SelectionFocusedColor
                .SelectionUnfocusedForeColor = InactiveTextColor
                .SelectionUnfocusedBorderColor = DisabledTextColor

                .SelectionMarginBorderColor = DisabledTextColor
                .UserMarginBorderColor = DisabledTextColor
                .UserMarginForeColor = ControlTextColor
                .WordWrapMarginBorderColor = ControlBackColor
                .WhitespaceSpaceForeColor = InactiveTextColor
                .WhitespaceTabForeColor = InactiveTextColor
                .WordWrapGlyphColor = InactiveTextColor

                ' Refreshes the language's token colors right after the renderer colors, so both
                ' follow the new skin together.
                SetLanguageSkinStlye(editor.Document.Language)

                ' Built from the renderer's selection colors after they were assigned above,
                ' lightened with ControlPaint.Light; editor_SelectionChanged reads this field, so
                ' the repeat-word marks follow the skin too.
                m_SelectedTextSameWordsHighlightingStyle = New HighlightingStyle("SelectedTextSameWordsHighlightingStyle", "SelectedTextSameWordsHighlightingStyle", ControlPaint.Light(editor.RendererResolved.SelectionFocusedForeColor), ControlPaint.Light(editor.RendererResolved.SelectionUnfocusedBackColor))

            End With
        Catch ex As Exception
            If System.Diagnostics.Debugger.IsAttached = True Then MsgBox("ERROR SHOWN ONLY IF DEBUGGER ATTACHED" & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Changes the HighlightingStyles of the given language object in place. Outside a debugger,
    ''' GetLanguage hands every editor the same object for a Language value, so the change reaches
    ''' every editor showing that language.
    ''' </summary>
    Private Sub SetLanguageSkinStlye(language As SyntaxLanguage)
        Dim isDarkTheme As Boolean = WinForms.SkinHelpers.Instance.IsDarkTheme
        For Each item As HighlightingStyle In language.HighlightingStyles
            ' The first pass saves each style's original ForeColor in Tag, and later passes start
            ' from that saved color, so repeated skin changes never adjust an already adjusted
            ' color.
            If item.Tag Is Nothing Then item.Tag = item.ForeColor
            item.ForeColor = WinForms.SkinHelpers.Instance.AdjustSkinColor(WinForms.SkinHelpers.Instance.GetCleanRgbSkinColor(CType(item.Tag, Color)), 75)
        Next

        ' setColor skips styles the language does not define, so one list of names serves every
        ' definition.
        Dim setColor = Sub(StyleName As String, forecolor As Color)
                           If language.HighlightingStyles.Contains(StyleName) Then
                               language.HighlightingStyles(StyleName).ForeColor = forecolor
                           End If
                       End Sub


        ' Named styles then override the adjusted colors with fixed values, one set for dark
        ' themes and one for light.
        setColor("DefaultStyle", WinForms.SkinHelpers.Instance.WindowTextColor)

        Dim styleColor As Color = If(isDarkTheme, Color.FromArgb(90, 170, 75), Color.Gray)
        setColor("CommentDefaultStyle", styleColor)
        setColor("CommentDelimiterStyle", styleColor)
        setColor("CommentStyle", styleColor)
        setColor("CommentURLStyle", styleColor)

        setColor("XMLCommentURLStyle", styleColor)
        setColor("XMLCommentDefaultStyle", styleColor)
        setColor("XMLCommentDefaultStyle", styleColor)

        styleColor = If(isDarkTheme, Color.FromArgb(178, 204, 229), Color.FromArgb(212, 57, 0))
        setColor("OperatorStyle", styleColor)
        setColor("SquareStringDelimiterStyle", styleColor)

        styleColor = If(isDarkTheme, Color.FromArgb(110, 170, 235), Color.Blue)
        setColor("DataTypeStyle", styleColor)
        setColor("ReservedWordStyle", styleColor)
        setColor("SquareStringDelimiterStyle", styleColor)
        setColor("NativeTypeStyle", styleColor)
        setColor("ReservedWordOperatorStyle", styleColor)

        setColor("PreProcessorDirectiveKeywordStyle", styleColor)

        styleColor = If(isDarkTheme, Color.LightPink, Color.FromArgb(52, 85, 219))
        setColor("FunctionStyle", styleColor)
        setColor("OperatorWordStyle", styleColor)

        styleColor = If(isDarkTheme, Color.FromArgb(200, 130, 240), Color.FromArgb(200, 30, 250))
        setColor("AgregateFunctionStyle", styleColor)

        styleColor = If(isDarkTheme, Color.FromArgb(255, 246, 161), Color.FromArgb(255, 54, 66))
        setColor("NumberStyle", styleColor)
        setColor("StringDelimiterStyle", styleColor)
        setColor("StringDefaultStyle", styleColor)

        styleColor = If(isDarkTheme, Color.FromArgb(136, 204, 136), Color.FromArgb(29, 120, 29))
        setColor("PreProcessorDirectiveDefaultStyle", styleColor)
        setColor("SquareStringDefaultStyle", styleColor)

        setColor("FilePathStyle", styleColor)
        setColor("ConstStyle", styleColor)
        setColor("VariableStyle", styleColor)
        setColor("SystemVariableStyle", styleColor)


        ' ASP directive delimiters, which LoadLanguageWithMergedSemanticParsing creates as black
        ' on yellow, get both fore and back colors swapped for dark themes.
        If language.HighlightingStyles.Contains("ASPDirectiveDelimiterStyle") Then
            Dim AspStyle As HighlightingStyle = language.HighlightingStyles("ASPDirectiveDelimiterStyle")
            If isDarkTheme Then
                AspStyle.ForeColor = WinForms.SkinHelpers.Instance.WindowTextColor
                AspStyle.BackColor = (WinForms.SkinHelpers.Instance.GraySkinColor)
            Else
                AspStyle.ForeColor = Color.Black
                AspStyle.BackColor = Color.Yellow
            End If
        End If

    End Sub
#End Region

    ''' <summary>
    ''' Builds the right-click menu, starting with every Edit-group AppAction with its caption,
    ''' image and attribute settings, each running ExecuteAppAction. If a token or the selection has
    ''' text, a More submenu is filled from the selection or else from the token text, and URL or
    ''' path tokens get copy items. The menu is shown only when it has items.
    ''' </summary>
    Private Sub ShowContextMenu(ByVal token As TokenBase, ByVal position As Point)


        Dim menu As New DevExpress.Utils.Menu.DXPopupMenu
        For Each optx As AppAction In [Enum].GetValues(GetType(AppAction))
            Dim field = GetType(AppAction).GetField([Enum].GetName(GetType(AppAction), optx))
            Dim menuText As String = FormatEnumName(field.Name)
            ' Splits group and caption at the first space of FormatEnumName's output, as
            ' CreateMenu does, so only Edit members are kept; for EditCutAndAppend the caption is
            ' Cut And Append.
            Dim group As String = menuText.Substring(0, menuText.IndexOf(" "))
            menuText = menuText.Substring(menuText.IndexOf(" ") + 1)

            Select Case group
                Case "Edit"
                    Dim menuItem As New DevExpress.Utils.Menu.DXMenuItem
                    menuItem.Tag = optx
                    menuItem.Caption = menuText

                    menuItem.ImageOptions.Image = WinForms.GlobalProperties.GlobalImages.GetImage16x16(menuItem.Caption)
                    AddHandler menuItem.Click, Sub(SenderItem, eventargs) ExecuteAppAction(CType(SenderItem.Tag, AppAction))
                    ' Only the separator and enabled settings are taken from the attribute here;
                    ' images come from the caption lookup.
                    Dim attributes As MenuItemAttribute() = DirectCast(field.GetCustomAttributes(GetType(MenuItemAttribute), True), MenuItemAttribute())
                    If attributes.Length > 0 Then
                        With attributes(0)
                            menuItem.BeginGroup = .GroupSeparator
                            menuItem.Enabled = .Enabled
                        End With
                    End If
                    menu.Items.Add(menuItem)


            End Select
        Next

        Dim selectedText As String = Me.SelectedText

        If (Not (token Is Nothing)) OrElse (Not String.IsNullOrWhiteSpace(selectedText)) Then
            Dim tokenText As String
            tokenText = editor.Document.GetTokenText(token)
            ' When both the token text and the selection are blank, only the Edit items are shown
            ' and the method ends.
            If String.IsNullOrWhiteSpace(tokenText) AndAlso String.IsNullOrWhiteSpace(selectedText) Then
                If menu.Items.Count > 0 Then
                    Dim skm As New DevExpress.Utils.Menu.SkinMenuManager(DevExpress.LookAndFeel.UserLookAndFeel.Default)
                    skm.ShowPopupMenu(menu, editor, position)
                End If
                Exit Sub
            End If
            Dim subMenuItems As New DevExpress.Utils.Menu.DXPopupMenu(Me)
            subMenuItems.BeginGroup = True
            subMenuItems.Caption = "More"

            ' A non-blank selection takes priority over the token under the caret for the More
            ' submenu.
            If Not String.IsNullOrWhiteSpace(selectedText) Then
                WinForms.ContextMenuHelpers.ImportMenuItemsForSomeTextString(subMenuItems, selectedText)

            Else
                WinForms.ContextMenuHelpers.ImportMenuItemsForSomeTextString(subMenuItems, tokenText)

            End If

            If subMenuItems.Items.Count > 0 Then menu.Items.Add(subMenuItems)
            If Not String.IsNullOrWhiteSpace(tokenText) Then
                Select Case token.Key
                    Case "CommentURLToken", "MultiLineCommentURLToken", "XMLCommentURLToken", "UrlToken", "SourceFilePathToken", "FilePathToken", "FilePathWithWildcards", "FolderPathToken"
                        Dim item = New DevExpress.Utils.Menu.DXMenuItem
                        item.BeginGroup = True
                        item.ImageOptions.Image = WinForms.GlobalProperties.GlobalImages.GetImage16x16("copy")
                        item.Caption = "Copy token text to clipboard"
                        AddHandler item.Click, Sub(send, evt)
                                                   Try
                                                       Clipboard.SetText(tokenText)

                                                   Catch ex As Exception
                                                       CommonServiceProviders.ExceptionHandler.HandleAppException(ex)

                                                   End Try
                                               End Sub
                        subMenuItems.Items.Add(item)
                        item = New DevExpress.Utils.Menu.DXMenuItem
                        item.ImageOptions.Image = WinForms.GlobalProperties.GlobalImages.GetImage16x16("copy")
                        item.Caption = "Copy Quick Info to clipboard"
                        AddHandler item.Click, Sub(send, evt)
                                                   Try
                                                       Dim tcopy = tokenText
                                                       ' For the TextFileHighlighter language, the quick
                                                       ' info for this token is fetched and turned from
                                                       ' HTML into plain text; other languages copy the
                                                       ' token text itself.
                                                       If TypeOf (editor.Document.Language) Is TextFileHighlighter Then
                                                           tcopy = DirectCast(editor.Document.Language, TextFileHighlighter).GetQuickInfo(editor, token)
                                                           tcopy = AlreLor.Utilities.StringHelpers.HtmlToText(tcopy)
                                                       End If

                                                       Clipboard.SetText(tcopy)

                                                   Catch ex As Exception
                                                       CommonServiceProviders.ExceptionHandler.HandleAppException(ex)

                                                   End Try
                                               End Sub
                        subMenuItems.Items.Add(item)
                End Select
            End If

        End If
        If menu.Items.Count > 0 Then
            Dim skm As New DevExpress.Utils.Menu.SkinMenuManager(DevExpress.LookAndFeel.UserLookAndFeel.Default)
            skm.ShowPopupMenu(menu, editor, position)
        End If

    End Sub

#Region "Create Menu"
    ''' <summary>
    ''' Builds the submenus and toolbar buttons for each AppAction between BeginUpdate and
    ''' EndUpdate, with EndUpdate in Finally so the bar is unlocked even if building fails. Each
    ''' item keeps the enum value as Id and Tag and the member name as Name, which is how clicks and
    ''' the undo and macro handlers find their action.
    ''' </summary>
    Private Sub CreateMenu(ByVal menuBar As BarLinksHolder)
        Dim submenu As BarSubItem = Nothing
        Try
            menuBar.BeginUpdate()
            Dim optionset As Type = GetType(AppAction)
            Dim GroupName As String = ""
            Dim NewGroup As Boolean = False
            For Each ambientAction As Object In [Enum].GetValues(optionset)
                ' Outside LplMode the run, input-properties, list-members and comment/uncomment
                ' actions are skipped; the comment pair is matched by an enum range, so it depends
                ' on those two members staying adjacent.
                If LplMode = False Then
                    If CType(ambientAction, AppAction) = AppAction.FileRun OrElse
                    CType(ambientAction, AppAction) = AppAction.FileInputProperties OrElse
                    CType(ambientAction, AppAction) = AppAction.InsertListMembers OrElse
                    CType(ambientAction, AppAction) >= AppAction.FormatCommentSelection AndAlso CType(ambientAction, AppAction) <= AppAction.FormatUncommentSelection Then
                        Continue For
                    End If
                End If
                ' With EnableEditMode False only the read-only toggle is left out; every other
                ' action passes.
                If EnableEditMode = True OrElse CInt(ambientAction) <> AppAction.FileToggleReadOnlyMode Then
                    NewGroup = False

                    Dim field = optionset.GetField([Enum].GetName(optionset, ambientAction))
                    ' FileSaveAsPlainText becomes File Save As Plain Text, where File is the group
                    ' and Save As Plain Text the caption. A new submenu is created whenever the
                    ' group differs from the previous item's.
                    Dim menuText As String = FormatEnumName(field.Name)
                    Dim group As String = menuText.Substring(0, menuText.IndexOf(" "))
                    menuText = menuText.Substring(menuText.IndexOf(" ") + 1)
                    If GroupName = "" OrElse GroupName <> group Then
                        submenu = New BarSubItem(BarManager1, group)
                        menuBar.AddItem(submenu)
                        GroupName = group
                        NewGroup = True
                    End If

                    Dim menuItem As New BarButtonItem(BarManager1, menuText)

                    menuItem.Id = ambientAction
                    menuItem.Tag = ambientAction
                    menuItem.Name = ambientAction.ToString

                    If ambientAction < Me.imageList.Images.Count Then
                    End If

                    ' Clicks convert the Tag back to AppAction, so every menu and toolbar click
                    ' goes through ExecuteAppAction.
                    AddHandler menuItem.ItemClick, Sub(sender, e) ExecuteAppAction(CType(CInt(e.Item.Tag), AppAction))

                    ' Ends True when the item's attribute asks for a separator, and then drives
                    ' BeginGroup in both the submenu and the toolbar.
                    Dim called As Boolean = False

                    If Not Me.DesignMode Then
                        ' Glyphs are looked up by caption; the attribute's ImageIndex only applies
                        ' when no glyph was found.
                        menuItem.Glyph = WinForms.GlobalProperties.GlobalImages.GetImage16x16(menuItem.Caption)
                    End If
                    Dim attributes() = field.GetCustomAttributes(False)

                    Dim NoToolbar As Boolean = False
                    If attributes.Length > 0 Then
                        For Each attribute As Object In attributes
                            If TypeOf (attribute) Is MenuItemAttribute Then
                                Dim Mia As MenuItemAttribute = DirectCast(attribute, MenuItemAttribute)
                                If Mia.GroupSeparator Then
                                    called = True

                                End If
                                If menuItem.Glyph Is Nothing AndAlso Mia.ImageIndex >= 0 Then
                                    menuItem.ImageIndex = Mia.ImageIndex
                                End If
                                NoToolbar = Mia.NoToolbar
                                menuItem.Enabled = Mia.Enabled

                            End If
                        Next
                    End If

                    ' The same BarButtonItem is linked into its submenu and possibly into the
                    ' toolbar, so enabling or disabling the item affects both places.
                    DirectCast(submenu, BarLinkContainerItem).AddItem(menuItem).BeginGroup = called

                    ' A toolbar link is made only for an item with an image and no NoToolbar flag;
                    ' a toolbar group starts at an item that opened a new submenu or carries a
                    ' separator.
                    If Not NoToolbar Then
                        If menuItem.Glyph IsNot Nothing OrElse menuItem.ImageIndex >= 0 Then
                            toolBar.AddItem(menuItem).BeginGroup = NewGroup Or called

                        End If
                    End If

                    ' Shortcuts are displayed in the menu and bound through BarManager1; the
                    ' ShortcutItemClick filter added in Load decides whether they fire.
                    menuItem.ShowItemShortcut = DevExpress.Utils.DefaultBoolean.True
                    Select Case CType(ambientAction, AppAction)
                        Case AppAction.FileRun : menuItem.ItemShortcut = New BarShortcut(Shortcut.F5)
                        Case AppAction.SearchFindAndReplace : menuItem.ItemShortcut = New BarShortcut(Shortcut.CtrlF)
                        Case AppAction.SearchGoToLine : menuItem.ItemShortcut = New BarShortcut(Shortcut.CtrlG)
                        Case AppAction.SearchIncrementalSearch : menuItem.ItemShortcut = New BarShortcut(Shortcut.F3)
                        Case AppAction.SearchReverseIncrementalSearch : menuItem.ItemShortcut = New BarShortcut(Shortcut.ShiftF3)
                        Case AppAction.SearchToggleBookmark : menuItem.ItemShortcut = New BarShortcut(Shortcut.CtrlF2)
                        Case AppAction.SearchPreviousBookmark : menuItem.ItemShortcut = New BarShortcut(Shortcut.ShiftF2)
                        Case AppAction.SearchNextBookmark : menuItem.ItemShortcut = New BarShortcut(Shortcut.F2)
                        Case AppAction.EditCopy : menuItem.ItemShortcut = New BarShortcut(Shortcut.CtrlC)
                        Case AppAction.EditPaste : menuItem.ItemShortcut = New BarShortcut(Shortcut.CtrlV)
                        Case AppAction.EditCut : menuItem.ItemShortcut = New BarShortcut(Shortcut.CtrlX)
                        Case AppAction.EditUndo : menuItem.ItemShortcut = New BarShortcut(Shortcut.CtrlZ)
                        Case AppAction.EditRedo : menuItem.ItemShortcut = New BarShortcut(Shortcut.CtrlY)
                        Case AppAction.FormatMakeUppercase : menuItem.ItemShortcut = New BarShortcut(Shortcut.CtrlU)
                        Case AppAction.FormatMakeLowercase : menuItem.ItemShortcut = New BarShortcut(Shortcut.CtrlShiftU)
                        Case AppAction.FormatCommentSelection : menuItem.ItemShortcut = New BarShortcut(Shortcut.CtrlK)
                        Case AppAction.FormatUncommentSelection : menuItem.ItemShortcut = New BarShortcut(Shortcut.CtrlShiftK)
                        Case AppAction.EditSelectAll : menuItem.ItemShortcut = New BarShortcut(Shortcut.CtrlA)
                        Case AppAction.EditDelete : menuItem.ItemShortcut = New BarShortcut(Shortcut.Del)
                        Case AppAction.InsertListMembers : menuItem.ItemShortcut = New BarShortcut(Shortcut.CtrlM)
                        Case AppAction.InsertInsertFilePath : menuItem.ItemShortcut = New BarShortcut(Shortcut.CtrlE)
                        Case AppAction.InsertInsertFolderPath : menuItem.ItemShortcut = New BarShortcut(Shortcut.CtrlD)

                    End Select

                End If
            Next


            ' The View As menu is added after the action menus, and only outside LplMode.
            If LplMode = False Then CreateViewAsMenu(menuBar)
        Finally
            menuBar.EndUpdate()

        End Try


    End Sub
    ''' <summary>
    ''' Stays Nothing in LplMode; SetViewAs checks for that before updating check marks.
    ''' </summary>
    Private ViewAsSubMenu As BarSubItem = Nothing

    ''' <summary>
    ''' Adds one check item per ViewAsMenu member, and clicking one calls SetViewAs, which also
    ''' updates the check marks; load errors go to the app exception handler. A separator before
    ''' Assembly sets PlainText and SimpleHighlightedText apart from the languages.
    ''' </summary>
    Private Sub CreateViewAsMenu(ByVal menuBar As BarLinksHolder)
        Dim optionset As Type = GetType(ViewAsMenu)
        ViewAsSubMenu = New BarSubItem(BarManager1, "View As")
        menuBar.AddItem(ViewAsSubMenu)
        For Each ambientAction As Object In [Enum].GetValues(optionset)
            Dim field = optionset.GetField([Enum].GetName(optionset, ambientAction))

            Dim menuText As String = FormatEnumName(field.Name)

            Dim menuItem As New BarCheckItem(BarManager1, False)
            menuItem.Id = ambientAction
            menuItem.Tag = ambientAction
            menuItem.Caption = menuText
            menuItem.Name = ambientAction.ToString
            AddHandler menuItem.ItemClick, Sub(sender, e)
                                               Try
                                                   SetViewAs(CType(CInt(e.Item.Tag), ViewAsMenu))

                                               Catch ex As Exception
                                                   CommonServiceProviders.ExceptionHandler.HandleAppException(ex)

                                               End Try
                                           End Sub
            DirectCast(ViewAsSubMenu, BarLinkContainerItem).AddItem(menuItem).BeginGroup = ambientAction = ViewAsMenu.Assembly

        Next
    End Sub

#End Region
#Region "Execute Action"

    ''' <summary>
    ''' Passed to the find form every time it is created, so search settings persist while the
    ''' control lives.
    ''' </summary>
    Private findReplaceOptions As New FindReplaceOptions
    ''' <summary>
    ''' Created on first use by SearchFindAndReplace and reused afterwards.
    ''' </summary>
    Private findReplaceForm As FindReplaceForm
    Private m_SelectedTextSameWordsHighlightingStyle As HighlightingStyle = Nothing
    ''' <summary>
    ''' Set by OpenFile when the file had more lines than MaxLines, so the shown text is partial.
    ''' </summary>
    Public Property FileTruncated As Boolean = False


    ''' <summary>
    ''' The first Select only raises events to the host for the run and input-properties actions;
    ''' the second performs the editor commands. Both share one Try, so any failure, including
    ''' dialogs and file access, goes to the app exception handler instead of escaping the click.
    ''' </summary>
    Private Sub ExecuteAppAction(ByVal action As AppAction)

        Try


            Select Case action

                Case AppAction.FileRun
                    RaiseEvent RunCommand(Me)

                Case AppAction.FileInputProperties
                    RaiseEvent InputProperties(Me)
            End Select

            Select Case action

                Case AppAction.FormatCapitalize
                    editor.SelectedView.ChangeCharacterCasing(Windows.Forms.CharacterCasing.Normal)
                Case AppAction.SearchClearBookmarks
                    editor.Document.LineIndicators.Clear(BookmarkLineIndicator.DefaultName)
                Case AppAction.FormatCommentSelection
                    editor.SelectedView.CommentLines()
                Case AppAction.FormatConvertSpacesToTabs
                    editor.SelectedView.ConvertSpacesToTabs()
                Case AppAction.FormatConvertTabsToSpaces
                    editor.SelectedView.ConvertTabsToSpaces()
                Case AppAction.EditCopy
                    editor.SelectedView.CopyToClipboard()
                Case AppAction.EditCopyAndAppend
                    editor.SelectedView.CopyAndAppendToClipboard()
                Case AppAction.EditCut
                    editor.SelectedView.CutToClipboard()
                Case AppAction.EditCutAndAppend
                    editor.SelectedView.CutAndAppendToClipboard()
                Case AppAction.EditDelete
                    editor.SelectedView.Delete()
                Case AppAction.EditSelectAll
                    editor.SelectedView.Selection.SelectAll()
                Case AppAction.FormatDeleteBlankLines
                    editor.SelectedView.DeleteBlankLines()
                Case AppAction.FormatDeleteHorizontalWhitespace
                    editor.SelectedView.DeleteHorizontalWhitespace()
                Case AppAction.EditDeleteLine
                    editor.SelectedView.DeleteLine()
                Case AppAction.FormatDuplicateLine
                    editor.SelectedView.DuplicateLine()
                Case AppAction.SearchEnableBookmark
                    ' Flips whether the bookmark on the current line can be navigated to, then
                    ' repaints the editor; a line without a bookmark is left alone.
                    Dim index As Integer = editor.SelectedView.CurrentDocumentLine.LineIndicators.IndexOf(BookmarkLineIndicator.DefaultName)
                    If index <> (-1) Then
                        DirectCast(editor.SelectedView.CurrentDocumentLine.LineIndicators(index), BookmarkLineIndicator).CanNavigateTo =
                        Not DirectCast(editor.SelectedView.CurrentDocumentLine.LineIndicators(index), BookmarkLineIndicator).CanNavigateTo
                        editor.Invalidate()
                    End If
                Case AppAction.FormatIncreaseLineIndent
                    editor.SelectedView.Indent()
                Case AppAction.InsertInsertFileContent
                    Dim path As String = ServiceProviders.Instance.GetProvider(Of AlreLor.Services.UI.ICommonDialogsService)().ShowOpenFile("Text Documents (*.txt)|*.txt|Log File (*.log)|*.log|SQL Documents (*.sql)|*.sql|C# Documents (*.cs)|*.cs|VB Documents (*.vb)|*.vb|All Documents (*.*)|*.*", 0, Nothing)

                    If path IsNot Nothing Then
                        editor.SelectedView.InsertFile(path)

                    End If
                Case AppAction.InsertInsertFileContentFromURI
                    ' Clipboard text prefills the box only when it starts with one of the five
                    ' accepted schemes, compared without regard to case; otherwise the box starts
                    ' empty.
                    Dim url As String = WinForms.WinHelpers.ClipboardThreadSafe.GetText
                    If String.IsNullOrWhiteSpace(url) Then
                        url = ""
                    Else
                        If (Not (url.StartsWith("http://", StringComparison.InvariantCultureIgnoreCase))) AndAlso
                            (Not (url.StartsWith("https://", StringComparison.InvariantCultureIgnoreCase))) AndAlso
                            (Not (url.StartsWith("ftp://", StringComparison.InvariantCultureIgnoreCase))) AndAlso
                            (Not (url.StartsWith("ftps://", StringComparison.InvariantCultureIgnoreCase))) AndAlso
                            (Not (url.StartsWith("file://", StringComparison.InvariantCultureIgnoreCase))) Then
                            url = ""
                        End If

                    End If
                    url = WinForms.InputBox.Show("Please enter a valid URL. Protocol is required (http://, https://, ftp://, ftps://, file://)", "Enter valid URI", url)
                    ' When the box returns a value, the content is read through StreamFactory and
                    ' inserted at the selection.
                    If url IsNot Nothing Then
                        Dim fileContent As String = InputOutput.StreamFactory.ReadAllText(url)
                        editor.SelectedView.ReplaceSelectedText(DocumentModificationType.Insert, fileContent)


                    End If

                Case AppAction.InsertInsertFilePath
                    Dim paths As String() = ServiceProviders.Instance.GetProvider(Of AlreLor.Services.UI.ICommonDialogsService)().ShowOpenFiles("All files (*.*)|*.*", 0, Nothing)
                    If paths IsNot Nothing Then
                        Dim isFirst = True
                        ' Several chosen files become one comma-separated list of quoted paths,
                        ' for example 'C:\a.txt', 'C:\b.txt'.
                        For i = 0 To paths.Length - 1
                            editor.SelectedView.ReplaceSelectedText(DocumentModificationType.Insert, If(isFirst, "'", ", '") & paths(i) & "'")
                            isFirst = False

                        Next


                    End If
                Case AppAction.InsertInsertFolderPath
                    Dim path As String = ServiceProviders.Instance.GetProvider(Of AlreLor.Services.UI.ICommonDialogsService)().ShowChooseFolder(Nothing, Nothing, True)
                    If path IsNot Nothing Then
                        ' The folder is quoted the same way, and the path token handlers trim
                        ' these quotes off again.
                        editor.SelectedView.ReplaceSelectedText(DocumentModificationType.Insert, "'" & path & "'")


                    End If
                Case AppAction.InsertListMembers
                    ' Uses the language for the caret's context, so inside a merged script block
                    ' the inner language supplies the list; nothing happens if that language has
                    ' no member list.
                    If editor.SelectedView.GetCurrentLanguageForContext.IntelliPromptMemberListSupported Then editor.SelectedView.GetCurrentLanguageForContext.ShowIntelliPromptMemberList(editor)

                Case AppAction.FormatMakeLowercase
                    editor.SelectedView.ChangeCharacterCasing(Windows.Forms.CharacterCasing.Lower)
                Case AppAction.FormatMakeUppercase
                    editor.SelectedView.ChangeCharacterCasing(Windows.Forms.CharacterCasing.Upper)
                Case AppAction.SearchNextBookmark
                    editor.SelectedView.GotoNextLineIndicator(BookmarkLineIndicator.DefaultName)
                Case AppAction.FormatDecreaseLineIndent
                    editor.SelectedView.Outdent()
                Case AppAction.EditPaste
                    editor.SelectedView.PasteFromClipboard()
                Case AppAction.SearchPreviousBookmark
                    editor.SelectedView.GotoPreviousLineIndicator(BookmarkLineIndicator.DefaultName)
                Case AppAction.EditRedo
                    editor.Document.UndoRedo.Redo()
                Case AppAction.FormatTabifySelectedLines
                    editor.SelectedView.TabifySelectedLines()
                Case AppAction.SearchToggleBookmark
                    ' Removes the bookmark from the current line if it has one, otherwise adds a
                    ' new one on the caret's line.
                    If editor.SelectedView.CurrentDocumentLine.LineIndicators.Contains(BookmarkLineIndicator.DefaultName) Then editor.SelectedView.CurrentDocumentLine.LineIndicators.Clear(BookmarkLineIndicator.DefaultName) Else editor.Document.LineIndicators.Add(New BookmarkLineIndicator, editor.Caret.DocumentPosition.Line)
                Case AppAction.FormatToggleCase
                    editor.SelectedView.ToggleCharacterCasing()
                Case AppAction.FormatTransposeCharacters
                    editor.SelectedView.TransposeCharacters()
                Case AppAction.FormatFormatXML
                    FormatXML()
                Case AppAction.FormatFormatJSON
                    FormatJSON()

                Case AppAction.FormatTransposeLines
                    editor.SelectedView.TransposeLines()
                Case AppAction.FormatTransposeWords
                    editor.SelectedView.TransposeWords()
                Case AppAction.FormatTrimTrailingWhitespace
                    editor.SelectedView.TrimTrailingWhitespace()
                Case AppAction.FormatUncommentSelection
                    editor.SelectedView.UncommentLines()
                Case AppAction.EditUndo
                    editor.Document.UndoRedo.Undo()
                Case AppAction.FormatUntabifySelectedLines
                    editor.SelectedView.UntabifySelectedLines()
                Case AppAction.FileNew
                    ' An empty document is left as is without a prompt; otherwise the text is
                    ' cleared only after the user confirms.
                    If editor.Text = "" Then Exit Sub
                    If CommonServiceProviders.MessageBox.ShowConfirm("Do you really want to delete current content and create an empty document?", "") = True Then
                        editor.Text = ""
                    End If

                Case AppAction.FileOpen
                    Dim path As String = ServiceProviders.Instance.GetProvider(Of AlreLor.Services.UI.ICommonDialogsService)().ShowOpenFile("Text Documents (*.txt)|*.txt|Log File (*.log)|*.log|SQL Documents (*.sql)|*.sql|C# Documents (*.cs)|*.cs|VB Documents (*.vb)|*.vb|All Documents (*.*)|*.*", 0, Nothing)

                    If path IsNot Nothing Then
                        ' Loads the file into the document without changing the language, unlike
                        ' OpenFile.
                        editor.Document.LoadFile(path)

                    End If
                Case AppAction.FileToggleReadOnlyMode
                    editor.Document.ReadOnly = Not editor.Document.ReadOnly

                Case AppAction.FileSaveAsPlainText
                    SaveAsPlainText()
                Case AppAction.FileSaveAsHtml
                    ' The HTML and RTF exports suggest the document's file name without extension
                    ' and open the written file with the shell.
                    Dim path As String = ServiceProviders.Instance.GetProvider(Of AlreLor.Services.UI.ICommonDialogsService)().ShowSaveFile(System.IO.Path.GetFileNameWithoutExtension(editor.Document.Filename), "HTML Documents (*.html)|*.html|HTM Documents (*.htm)|*.htm|All Documents (*.*)|*.*", Nothing, 0)
                    If path IsNot Nothing Then

                        editor.Document.HeaderText = "Created with Sample Software - www.texteditor.example"
                        editor.Document.SaveFileAsHtml(path, HtmlExportType.Complete, LineTerminator.CrLf, "www.texteditor.example")
                        AlreLor.Utilities.ShellHelpers.Open(path)

                    End If
                Case AppAction.FileSaveAsRtf
                    Dim path As String = ServiceProviders.Instance.GetProvider(Of AlreLor.Services.UI.ICommonDialogsService)().ShowSaveFile(System.IO.Path.GetFileNameWithoutExtension(editor.Document.Filename), "RTF Documents (*.rtf)|*.rtf|All Documents (*.*)|*.*", Nothing, 0)
                    If path IsNot Nothing Then
                        editor.Document.SaveFileAsRtf(path, editor.Font)
                        AlreLor.Utilities.ShellHelpers.Open(path)
                    End If
                Case AppAction.ViewToggleOutlining
                    Dim expand As Boolean = True
                    ' Picks one direction for the whole document from the node at the caret or
                    ' just before it; without either, the first top-level node decides, and with
                    ' no nodes at all everything is collapsed. An expanded node means collapse
                    ' all, and a collapsed one means expand all.
                    If editor.Document.Outlining.RootNode.Count > 0 Then
                        expand = editor.Document.Outlining.RootNode(0).Expanded
                    End If

                    Dim node As OutliningNode = editor.Document.Outlining.RootNode.FindNodeRecursive(editor.Caret.Offset)
                    If (Not (node Is Nothing)) Then
                        expand = node.Expanded
                    Else

                        If editor.Caret.Offset > 0 Then
                            node = editor.Document.Outlining.RootNode.FindNodeRecursive(editor.Caret.Offset - 1)
                            If (Not (node Is Nothing)) Then
                                expand = node.Expanded

                            End If
                        End If
                    End If

                    If expand Then
                        editor.Document.Outlining.RootNode.CollapseDescendants()
                    Else
                        editor.Document.Outlining.RootNode.ExpandDescendants()
                    End If
                Case AppAction.SearchFindAndReplace

                    ' The form is created once per control and reused. Owner is set on every use,
                    ' because the parent form can change. It is kept on top: under X11 the window
                    ' manager raises a modal owner over its owned windows when the find form's
                    ' message boxes close, and activating the find form again raises the owner too.
                    If findReplaceForm Is Nothing Then findReplaceForm = New FindReplaceForm(editor, findReplaceOptions) With {.TopMost = True}
                    findReplaceForm.Owner = Me.ParentForm


                    If findReplaceForm.Visible Then
                        findReplaceForm.Activate()
                    Else

                        findReplaceForm.Show()
                    End If
                    ' A non-empty selection is copied into the find box so it becomes the search
                    ' text.
                    If editor.SelectedView.Selection.Length > 0 Then findReplaceForm.findTextBox.Text = editor.SelectedView.SelectedText

                Case AppAction.SearchIncrementalSearch
                    editor.SelectedView.FindReplace.IncrementalSearch.PerformSearch(False)
                Case AppAction.SearchReverseIncrementalSearch
                    editor.SelectedView.FindReplace.IncrementalSearch.PerformSearch(True)
                Case AppAction.SearchGoToLine
                    ' The go-to-line dialog is shown modally and disposed when it closes.
                    Using goToLine As New GoToLineForm(editor)
                        WinForms.HelpersUI.ShowDialog(goToLine, Me)
                    End Using

                Case AppAction.ToolsMacrosCancel
                    ' Macro actions are sent as edit commands to the view, and the resulting state
                    ' changes are shown by editor_MacroRecordingStateChanged.
                    editor.SelectedView.RaiseEditCommand(New CancelMacroRecordingCommand)
                Case AppAction.ToolsMacrosPause
                    editor.SelectedView.RaiseEditCommand(New PauseResumeMacroRecordingCommand)
                Case AppAction.ToolsMacrosRecord
                    editor.SelectedView.RaiseEditCommand(New ToggleMacroRecordingCommand)
                Case AppAction.ToolsMacrosRun
                    editor.SelectedView.RaiseEditCommand(New RunMacroCommand)


                Case AppAction.ToolsTextStatistics
                    ' Statistics cover the selection when there is one, and the whole document
                    ' otherwise.
                    If editor.SelectedView.Selection.Length > 0 Then
                        editor.SelectedView.GetTextStatisticsForSelectedText.Show(Me, "Selected Text Statistics")
                    Else
                        editor.Document.GetTextStatistics.Show(Me, "Document Statistics")
                    End If
                Case AppAction.ViewToggleWordWrap
                    ' Turning wrap on uses word wrapping that also applies to outer lines; turning
                    ' it off returns to None.
                    editor.WordWrap = If((editor.WordWrap = WordWrapType.None), WordWrapType.Word Or WordWrapType.ApplyToOuterLines, WordWrapType.None)
                Case AppAction.ViewToggleColumnGuides
                    ' Adds guides at columns 80 and 100, the second in light sky blue, or removes
                    ' all guides if any exist.
                    If editor.ColumnGuides.Count = 0 Then
                        editor.ColumnGuides.Add(New ColumnGuide With {.Value = 80})
                        editor.ColumnGuides.Add(New ColumnGuide With {.Value = 100, .Color = Color.LightSkyBlue})
                    Else
                        editor.ColumnGuides.Clear()
                    End If
                Case AppAction.ViewToggleLineNumbers
                    editor.LineNumberMarginVisible = Not editor.LineNumberMarginVisible
                Case AppAction.ViewToggleCurrentLineHighlighting
                    editor.CurrentLineHighlightingVisible = Not editor.CurrentLineHighlightingVisible
                Case AppAction.ViewToggleHiddenCharacters
                    editor.WhitespaceTabsVisible = Not editor.WhitespaceTabsVisible
                    editor.WhitespaceSpacesVisible = Not editor.WhitespaceSpacesVisible
                    editor.WhitespaceLineEndsVisible = Not editor.WhitespaceLineEndsVisible
                    editor.WordWrapGlyphVisible = Not editor.WordWrapGlyphVisible
                Case AppAction.ViewNoSplits, AppAction.ViewSplitFourWay, AppAction.ViewSplitHorizontally, AppAction.ViewSplitVertically


                    ' SplitType Both permits either split; the two flags below then pick which
                    ' panes are shown.
                    editor.SplitType = SyntaxEditorSplitType.Both

                    Select Case action
                        Case AppAction.ViewNoSplits
                            editor.HasHorizontalSplit = False
                            editor.HasVerticalSplit = False
                        Case AppAction.ViewSplitFourWay
                            editor.HasHorizontalSplit = True
                            editor.HasVerticalSplit = True
                        Case AppAction.ViewSplitHorizontally
                            editor.HasHorizontalSplit = True
                            editor.HasVerticalSplit = False
                        Case AppAction.ViewSplitVertically
                            editor.HasHorizontalSplit = False
                            editor.HasVerticalSplit = True
                    End Select
                Case AppAction.ToolsShare
                    OpenShareDialogBox()
                Case AppAction.ToolsSendEmail
                    OpenSendMailDialogBox()
                Case AppAction.ToolsPrintPreview
                    editor.PrintPreview()
                Case AppAction.ToolsAddToNotes
                    Dim text As String = Me.SelectedText
                    If String.IsNullOrWhiteSpace(text) Then
                        text = Me.Text
                    End If
                    ' Sends the selection, or the whole text when nothing is selected; if no forms
                    ' service is registered, the call is skipped.
                    ServiceProviders.Instance.GetProviderOrNull(Of WinForms.Services.IApplicationFormsService)()?.AddToNotes(text)
            End Select
        Catch ex As Exception
            CommonServiceProviders.ExceptionHandler.HandleAppException(ex)

        End Try

    End Sub

#End Region
#Region "Load Language"

    ''' <summary>
    ''' Inserts a space before an uppercase letter or digit that follows a lowercase letter.
    ''' FormatFormatXML becomes Format Format XML, because the M and L follow uppercase letters, and
    ''' EditCopyAndAppend becomes Edit Copy And Append.
    ''' </summary>
    Private Function FormatEnumName(ByVal name As String) As String
        Dim result As New Text.StringBuilder
        For i As Integer = 0 To name.Length - 1
            If i > 0 AndAlso (Char.IsUpper(name(i)) Or Char.IsNumber(name(i))) AndAlso Char.IsLower(name(i - 1)) Then
                result.Append(" ")
                result.Append(name(i))
            Else
                result.Append(name(i))
            End If
        Next

        Return result.ToString

    End Function

    ''' <summary>
    ''' Shared by all instances and created on first access; it holds one SyntaxLanguage per
    ''' Language value, so every editor using a value gets the same object.
    ''' </summary>
    Private Shared m_PreLoadedLanguages As New Lazy(Of Dictionary(Of Language, SyntaxLanguage))


    ''' <summary>
    ''' Returns the cached definition unless a debugger is attached; in that case it always reloads
    ''' but still stores the result. Most values load an embedded XML definition, and LogParserSQL
    ''' and GoogleBigQuery read the same resource but are cached as separate objects.
    ''' </summary>
    Private Function GetLanguage(ByVal Language As Language) As SyntaxLanguage
        Dim retLanguage As SyntaxLanguage = Nothing
        If Not System.Diagnostics.Debugger.IsAttached AndAlso m_PreLoadedLanguages.Value.TryGetValue(Language, retLanguage) Then Return retLanguage
        If Language = AlreLor.LplTextEditor.SyntaxEditor.ucLplTextEditor.Language.LplVbDotNet Then
            retLanguage = DynamicSyntaxLanguage.LoadFromXml(GetResourceStream("AlreLor.VBDotNet.xml"))
        ElseIf Language = AlreLor.LplTextEditor.SyntaxEditor.ucLplTextEditor.Language.GoogleBigQuery Or Language = AlreLor.LplTextEditor.SyntaxEditor.ucLplTextEditor.Language.LogParserSQL Then
            retLanguage = DynamicSyntaxLanguage.LoadFromXml(GetResourceStream("AlreLor.LogParserSQL.xml"))
        ElseIf Language = AlreLor.LplTextEditor.SyntaxEditor.ucLplTextEditor.Language.TextFileHighlighter Then
            ' With a debugger attached, these definitions come from files on disk instead of
            ' embedded resources.
            If System.Diagnostics.Debugger.IsAttached Then
                retLanguage = DynamicSyntaxLanguage.LoadFromXml("C:\Visual Studio Projects\LLAppBB\UI\LplTextEditor\ProgramData\LanguageDefinitions\AlreLor.TextFileHighlighter.xml")
            Else
                retLanguage = DynamicSyntaxLanguage.LoadFromXml(GetResourceStream("AlreLor.TextFileHighlighter.xml"))
            End If

        ElseIf Language = AlreLor.LplTextEditor.SyntaxEditor.ucLplTextEditor.Language.LogFileHighlighter Then
            If System.Diagnostics.Debugger.IsAttached Then
                retLanguage = DynamicSyntaxLanguage.LoadFromXml("C:\Visual Studio Projects\LLAppBB\UI\LplTextEditor\ProgramData\LanguageDefinitions\AlreLor.LogFileHighlighter.xml")
            Else
                retLanguage = DynamicSyntaxLanguage.LoadFromXml(GetResourceStream("AlreLor.LogFileHighlighter.xml"))
            End If
        ElseIf Language = AlreLor.LplTextEditor.SyntaxEditor.ucLplTextEditor.Language.YAML Then
            If System.Diagnostics.Debugger.IsAttached Then
                retLanguage = DynamicSyntaxLanguage.LoadFromXml("C:\Visual Studio Projects\LLAppBB\UI\LplTextEditor\ProgramData\LanguageDefinitions\AlreLor.YAML.xml")
            Else
                retLanguage = DynamicSyntaxLanguage.LoadFromXml(GetResourceStream("AlreLor.YAML.xml"))
            End If
        ElseIf Language = AlreLor.LplTextEditor.SyntaxEditor.ucLplTextEditor.Language.SQL Then
            retLanguage = DynamicSyntaxLanguage.LoadFromXml(GetResourceStream("AlreLor.SQL.xml"))
        ElseIf Language = AlreLor.LplTextEditor.SyntaxEditor.ucLplTextEditor.Language.CSharp Then
            retLanguage = DynamicSyntaxLanguage.LoadFromXml(GetResourceStream("AlreLor.CSharp.xml"))
        ElseIf Language = AlreLor.LplTextEditor.SyntaxEditor.ucLplTextEditor.Language.PowerShell Then
            retLanguage = DynamicSyntaxLanguage.LoadFromXml(GetResourceStream("AlreLor.PowerShell.xml"))
        ElseIf Language = AlreLor.LplTextEditor.SyntaxEditor.ucLplTextEditor.Language.TransactSQL Then
            retLanguage = DynamicSyntaxLanguage.LoadFromXml(GetResourceStream("AlreLor.TransactSQL.xml"))
        ElseIf Language = AlreLor.LplTextEditor.SyntaxEditor.ucLplTextEditor.Language.SQLite Then
            retLanguage = DynamicSyntaxLanguage.LoadFromXml(GetResourceStream("AlreLor.SQLite.xml"))
        Else
            ' Every other value loads an embedded resource named after the enum member, e.g.
            ' Language.Python loads "AlreLor.Python.xml". Renaming a member therefore changes the
            ' resource it needs.
            retLanguage = DynamicSyntaxLanguage.LoadFromXml(GetResourceStream("AlreLor." & Language.ToString & ".xml"))
        End If
        ' Stores the result even after a fresh load, replacing any cached object for that value.
        m_PreLoadedLanguages.Value(Language) = retLanguage
        Return retLanguage

    End Function
#Region "New Language"

    ''' <summary>
    ''' Installs the requested language on the document, connects LogParserSQL-type languages to
    ''' this editor, adjusts outlining and parsing, optionally merges the script state and then
    ''' reapplies skin colors. On any exception the document language is reset and the exception
    ''' rethrown, so the final skin refresh runs only on success.
    ''' </summary>
    Public Sub LoadLanguageDefinition(language As Language)
        Try
            Select Case language
                Case Language.Assembly, Language.BatchFile, Language.C, Language.Cpp, Language.CSharp, Language.CSS, Language.HTML, Language.INIFile, Language.Java, Language.JScript, Language.JSON, Language.Lua, Language.MSIL, Language.Pascal, Language.Perl, Language.PHP, Language.PowerShell, Language.Python, Language.Rtf, Language.Ruby, Language.SQL, Language.VBDotNet, Language.VBScript, Language.XAML, Language.XML, Language.YAML, Language.CustomDynamic, Language.LogParserSQL, Language.GoogleBigQuery, Language.LplVbDotNet, Language.TextFileHighlighter, Language.LogFileHighlighter, Language.SQLite, Language.TransactSQL
                    If language = Language.CustomDynamic Then
                        Throw New NotImplementedException
                    Else
                        editor.Document.Language = GetLanguage(language)
                        ' Only an exact LogParserSqlDynamicSyntaxLanguage gets this setup. It is
                        ' told its editor and which Language value it stands for, and file path
                        ' completion is on for LogParserSQL and off for any other value.
                        If editor.Document.Language.GetType Is GetType(LogParserSqlDynamicSyntaxLanguage) Then
                            Dim logParserSqlDoc As LogParserSqlDynamicSyntaxLanguage = DirectCast(editor.Document.Language, LogParserSqlDynamicSyntaxLanguage)
                            logParserSqlDoc.SyntaxEditor = editor
                            logParserSqlDoc.Language = language

                            If language = Language.LogParserSQL Then
                                logParserSqlDoc.InteliPromptFilePathSupport = True
                            Else
                                logParserSqlDoc.InteliPromptFilePathSupport = False

                            End If

                            ' Each named pattern group is handed to FillSyntaxStates with its
                            ' token type. A missing group or other failure is reported only with a
                            ' debugger attached, and the language stays loaded.
                            If logParserSqlDoc.DefaultLexicalState IsNot Nothing Then
                                Try
                                    Dim dataDefaultLexicalState As DynamicLexicalState = DirectCast(logParserSqlDoc.DefaultLexicalState, DynamicLexicalState)
                                    logParserSqlDoc.FillSyntaxStates(dataDefaultLexicalState.LexicalPatternGroups("ReservedWordPaternGroup"), SqlLikeDynamicSyntaxLanguageBase.TokenTypeEnum.Keyword, True)
                                    logParserSqlDoc.FillSyntaxStates(dataDefaultLexicalState.LexicalPatternGroups("FunctionPaternGroup"), SqlLikeDynamicSyntaxLanguageBase.TokenTypeEnum.RegularFunction, True)

                                    logParserSqlDoc.FillSyntaxStates(dataDefaultLexicalState.LexicalPatternGroups("AgregateFunctionPaternGroup"), SqlLikeDynamicSyntaxLanguageBase.TokenTypeEnum.AgregateFunction, True)
                                    logParserSqlDoc.FillSyntaxStates(dataDefaultLexicalState.LexicalPatternGroups("OperatorTokenPaternGroup"), SqlLikeDynamicSyntaxLanguageBase.TokenTypeEnum.ExpressionOrOperator, True)
                                    logParserSqlDoc.FillSyntaxStates(dataDefaultLexicalState.LexicalPatternGroups("DataTypePaternGroup"), SqlLikeDynamicSyntaxLanguageBase.TokenTypeEnum.DataType, True)

                                Catch ex As Exception
                                    If System.Diagnostics.Debugger.IsAttached = True Then MsgBox("ERROR SHOWN ONLY IF DEBUGGER ATTACHED" & ex.ToString)
                                End Try

                            End If

                        End If

                    End If


                Case Language.PowerShell2NotReady
                    Dim filePath As String
                    If System.Diagnostics.Debugger.IsAttached Then
                        filePath = Application.StartupPath & "\ProgramData\LanguageDefinitions\"
                    Else
                        filePath = Application.StartupPath
                    End If
                    filePath = filePath & "PowerShellSyntax"
                    Trace.WriteLine("Load from XML: " & filePath & ".xml")
                    Dim dt As DateTime = DateTime.Now
                    editor.Document.LoadLanguageFromXml(filePath & ".xml")
                    Trace.WriteLine("Load complete: " & DateTime.Now.Subtract(dt).ToString)
                    If Not editor.Document.Language.Properties("Copyright") Is Nothing Then
                        Trace.WriteLine(editor.Document.Language.Properties("Copyright").Value)
                    End If

                    editor.Document.LexicalParsingEnabled = True

                    editor.IntelliPrompt.MemberList.AllowedCharacters.Add("-"c)
                    editor.BracketHighlightingInclusive = True



                ' None and the addon values reset the document to its default language.
                Case Else
                    editor.Document.ResetLanguage()
            End Select

            ' Plain text turns outlining off, and moving from plain text to a language sets it
            ' back to Automatic; otherwise the current mode is kept.
            If language = Language.None Then
                editor.Document.Outlining.Mode = OutliningMode.None
            Else
                If Me.lastLanguageWasPlainText Then editor.Document.Outlining.Mode = OutliningMode.Automatic

            End If

            ' Parsing is on for every value except None, whose value is 0.
            editor.Document.SemanticParsingEnabled = CInt(language) <> 0
            editor.Document.LexicalParsingEnabled = CInt(language) <> 0

            Me.lastLanguageWasPlainText = language = Language.None
            ' Merges the script state into whatever language is now on the document, including a
            ' reset one.
            LoadLanguageWithMergedSemanticParsing()
        Catch ex As Exception
            Trace.WriteLine("AN EXCEPTION OCCURRED WHILE LOADING A LANGUAGE DEFINITION:")
            Trace.WriteLine(ex.Message)
            If Not TypeOf (ex) Is InvalidLanguageDefinitionException Then
                Trace.WriteLine(ex.StackTrace)
            End If
            editor.Document.ResetLanguage()
            Throw
        End Try
        OnStyleSkinChanged(Me, Nothing)


    End Sub

#End Region

    ''' <summary>
    ''' In LplMode, adds a lexical state to the current language that runs from &lt;% to %&gt; and
    ''' hands the text between to the DefaultState of a VB.NET definition. That definition is loaded
    ''' fresh here rather than through the cache and gets the skin colors first. IsUpdating is set
    ''' for the duration of the changes and cleared at the end.
    ''' </summary>
    Private Sub LoadLanguageWithMergedSemanticParsing()
        If LplMode = True Then
            Dim currentLanguage As SyntaxLanguage = editor.Document.Language
            currentLanguage.IsUpdating = True

            Dim addonLanguage As SyntaxLanguage = DynamicSyntaxLanguage.LoadFromXml(GetResourceStream("AlreLor.VBDotNet.xml"))

            ' Set the styles for the main language's nested addon language.

            SetLanguageSkinStlye(addonLanguage)


            ' Specify the style for the ASP directive.
            Dim aspStyle As HighlightingStyle = New HighlightingStyle("ASPDirectiveDelimiterStyle", Nothing, Color.Black, Color.Yellow)


            ' Create an ASP directive lexical state.
            Dim aspState As ILexicalState = New DynamicLexicalState(99, "ASPDirectiveState")


            currentLanguage.HighlightingStyles.Add(aspStyle)
            aspState.DefaultTokenKey = "ASPDirectiveDefaultToken"
            aspState.DefaultHighlightingStyle = aspStyle

            aspState.LexicalStateTransitionLexicalState = addonLanguage.LexicalStates("DefaultState")


            ' Placed first both in the language's states and among DefaultState's children, so the
            ' <% state is tried ahead of the others.
            currentLanguage.LexicalStates.Insert(0, aspState)
            currentLanguage.LexicalStates.Item("DefaultState").ChildLexicalStates.Insert(0, aspState)

            ' Set the start and end tokens for ASP script blocks on the lexical state.
            Dim aspScope = New DynamicLexicalScope()
            aspState.LexicalScopes.Add(aspScope)
            ' Both scope patterns look up the delimiter style by name from the language, so the
            ' style must be added before these lines.
            aspScope.StartLexicalPatternGroup = New LexicalPatternGroup(LexicalPatternType.Explicit, "ASPDirectiveStartToken", currentLanguage.HighlightingStyles.Item("ASPDirectiveDelimiterStyle"), "<%")
            aspScope.EndLexicalPatternGroup = New LexicalPatternGroup(LexicalPatternType.Explicit, "ASPDirectiveEndToken", currentLanguage.HighlightingStyles.Item("ASPDirectiveDelimiterStyle"), "%>")

            currentLanguage.IsUpdating = False


        End If
    End Sub
    ''' <summary>
    ''' Names look like AlreLor.SQL.xml, as built by GetLanguage. NoInlining keeps this method as
    ''' its own frame, which matters because the helper it calls resolves resources against the
    ''' calling assembly.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Public Shared Function GetResourceStream(ByVal EmbededResourcefileName As String) As IO.Stream
        Return AlreLor.LplTextEditor.Helpers.GetCallingAssemblyResourceStream(EmbededResourcefileName)
    End Function

#End Region

#Region "Public Method"
    ''' <summary>
    ''' Does nothing unless the editor has focus; otherwise inserts at the caret, replacing any
    ''' selection.
    ''' </summary>
    Public Sub InsertOrReplaceSelectedText(text As String)
        If editor.Focused Then editor.SelectedView.ReplaceSelectedText(DocumentModificationType.Insert, text)
    End Sub

    ''' <summary>
    ''' Selects everything and replaces it through the view, so the new text goes through the view's
    ''' edit path rather than assigning Text.
    ''' </summary>
    Public Sub SetTextWithUndo(text As String)
        editor.SelectedView.Selection.SelectAll()
        editor.SelectedView.ReplaceSelectedText(DocumentModificationType.Delete, text)
    End Sub

    ''' <summary>
    ''' Inserts at a document offset, and like InsertOrReplaceSelectedText only while the editor has
    ''' focus.
    ''' </summary>
    Public Sub Insert(text As String, position As Integer)
        If editor.Focused Then
            editor.Document.InsertText(DocumentModificationType.Replace, position, text)
        End If
    End Sub

    ''' <summary>
    ''' Writes with CRLF line ends and clears Modified after a successful save; nothing happens if
    ''' the dialog is cancelled.
    ''' </summary>
    Public Sub SaveAsPlainText()
        Dim path As String = ServiceProviders.Instance.GetProvider(Of AlreLor.Services.UI.ICommonDialogsService)().ShowSaveFile(editor.Document.Filename, "Text Documents (*.txt)|*.txt|Log File (*.log)|*.log|SQL Documents (*.sql)|*.sql|C# Documents (*.cs)|*.cs|VB Documents (*.vb)|*.vb|All Documents (*.*)|*.*", Nothing, 0)
        If path IsNot Nothing Then
            editor.Document.SaveFile(path, LineTerminator.CrLf)
            editor.Document.Modified = False

        End If

    End Sub


    ''' <summary>
    ''' Prepares three temp-folder exports of the document, plain text, HTML and RTF, each as a
    ''' delegate that the sharing wizard calls with its path. An unnamed document gets a
    ''' time-stamped name, and invalid file name characters become spaces.
    ''' </summary>
    Public Sub OpenShareDialogBox()
        Dim fileName As String = editor.Document.Filename
        If String.IsNullOrWhiteSpace(fileName) Then fileName = "Editor Text " + DateTime.Now.ToString(" yyyy-MM-dd HH:mm")
        fileName = Utilities.StringHelpers.ReplaceInvalidFileNameChars(fileName, " ")

        WinForms.CommonUiDialogs.ShowFileSharingWizard(New List(Of FileExportDelegate) From {
                    New FileExportDelegate With {.FilePath = IO.Path.Combine(IO.Path.GetTempPath, fileName & ".txt"), .ExportDelegate = Sub(f) editor.Document.SaveFile(f, LineTerminator.CrLf)},
                    New FileExportDelegate With {.FilePath = IO.Path.Combine(IO.Path.GetTempPath, fileName & ".html"), .ExportDelegate = Sub(f) editor.Document.SaveFileAsHtml(f, HtmlExportType.Complete, LineTerminator.CrLf, "www.texteditor.example")},
                    New FileExportDelegate With {.FilePath = IO.Path.Combine(IO.Path.GetTempPath, fileName & ".rtf"), .ExportDelegate = Sub(f) editor.Document.SaveFileAsRtf(f, editor.Font)}},
                    True)

    End Sub

    ''' <summary>
    ''' Mails the selection, or the whole text when nothing is selected, with a separator and a
    ''' footer naming the application; no recipients are preset.
    ''' </summary>
    Public Sub OpenSendMailDialogBox()
        Dim emailText As String = Me.SelectedText
        If String.IsNullOrWhiteSpace(emailText) Then
            emailText = Me.Text

        End If
        WinForms.CommonUiDialogs.ShowEmailClient(New String() {}, "Sending sample code", emailText & vbCrLf + "---------------" + vbCrLf &
        String.Format("Sent from {0} from www.texteditor.example. Check it", CommonServiceProviders.AppContext?.ApplicationName), False)

    End Sub

    ''' <summary>
    ''' Matches the caption without regard to case and returns the first item found, or Nothing.
    ''' Action captions are FormatEnumName output without the group word, such as Select All.
    ''' </summary>
    Public Function GetMenuItem(caption As String) As BarItem
        For Each t As BarItem In BarManager1.Items
            If t.Caption.Equals(caption, StringComparison.OrdinalIgnoreCase) Then
                Return t
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Replaces the editor text with a pretty print of the existing JSON text
    ''' and switches the view to JSON
    ''' </summary>
    Public Sub FormatJSON()
        ' If pretty-printing throws, the error is shown and the text stays as it was, because the
        ' document is only replaced after formatting succeeds.
        Try
            Dim json As String = Utilities.JsonHelpers.PrettyPrintJSON(editor.Document.Text)
            editor.Document.ReplaceText(DocumentModificationType.Replace, 0, editor.Document.Length, json)
            SetViewAs(ViewAsMenu.JSON)


        Catch ex As Exception
            CommonServiceProviders.MessageBox.ShowError("Error formating JSON string: " & ex.Message, "")

        End Try
    End Sub
    ''' <summary>
    ''' TRY TO FORMAT XML
    ''' </summary>
    Public Sub FormatXML()
        ' Same pattern as FormatJSON: the text is replaced and the view switched only when
        ' pretty-printing succeeds.
        Try

            Dim xmlItem As String = Utilities.XmlHelpers.PrettyPrintXML(editor.Document.Text)
            editor.Document.ReplaceText(DocumentModificationType.Replace, 0, editor.Document.Length, xmlItem)

            SetViewAs(ViewAsMenu.XML)

        Catch ex As Exception
            CommonServiceProviders.MessageBox.ShowError("Error formating XML: " & ex.Message, "")

        End Try
    End Sub

    ''' <summary>
    ''' Reads the file line by line into memory; the share mode lets other processes keep writing
    ''' it, and the encoding is detected from a byte order mark. AppendLine normalizes line ends to
    ''' the platform new line. The filename is set before the text, then the caret moves to GoToLine
    ''' and a view is picked from the extension.
    ''' </summary>
    Public Sub OpenFile(ByVal fname As String, ByVal GoToLine As Integer, ByVal MaxLines As Integer)
        FileTruncated = False
        Dim res As New System.Text.StringBuilder
        Dim counter As Integer = 0

        Using rdr As StreamReader = New StreamReader(New FileStream(fname, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), True)
            Dim line As String = rdr.ReadLine

            While Not line Is Nothing
                res.AppendLine(line)
                counter += 1
                ' A file with exactly MaxLines lines is read whole and not marked truncated;
                ' reading stops once the count passes MaxLines, and FileTruncated tells the caller
                ' the text is partial.
                If counter > MaxLines Then
                    Me.FileTruncated = True
                    Exit While
                End If
                line = rdr.ReadLine
            End While
            rdr.Close()

        End Using


        editor.Document.Filename = fname
        Me.Text = res.ToString
        ' GoToLine is one-based: values of 1 or less leave the caret alone, a value past the last
        ' line is ignored, and the view receives the zero-based index.
        If GoToLine > 1 Then
            If GoToLine <= editor.Document.Lines.Count Then Me.editor.Views(0).GoToLine(GoToLine - 1)
        End If
        ' The extension is lower-cased and stripped of dots and spaces, so Report.SQL selects the
        ' SqlServerTransactSQL view; unknown or missing extensions use simple highlighted text.
        Dim fileExtension As String = IO.Path.GetExtension(fname).ToLower.Trim("."c, " ")
        Select Case fileExtension

            Case "cs" : SetViewAs(ViewAsMenu.CSharp)

            Case "vb" : SetViewAs(ViewAsMenu.VBDotNet)
            Case "xml" : SetViewAs(ViewAsMenu.XML)
            Case "json" : SetViewAs(ViewAsMenu.JSON)

            Case "html", "htm" : SetViewAs(ViewAsMenu.HTML)

            Case "c" : SetViewAs(ViewAsMenu.C)
            Case "cpp", "hpp", "h" : SetViewAs(ViewAsMenu.Cpp)
            Case "asm" : SetViewAs(ViewAsMenu.Assembly)
            Case "bat" : SetViewAs(ViewAsMenu.BatchFile)
            Case "ini" : SetViewAs(ViewAsMenu.INIFile)
            Case "java" : SetViewAs(ViewAsMenu.Java)
            Case "js" : SetViewAs(ViewAsMenu.JScript)
            Case "css" : SetViewAs(ViewAsMenu.CSS)
            Case "pas" : SetViewAs(ViewAsMenu.Pascal)
            Case "php" : SetViewAs(ViewAsMenu.PHP)
            Case "ps1" : SetViewAs(ViewAsMenu.PowerShell)
            Case "sql" : SetViewAs(ViewAsMenu.SqlServerTransactSQL)
            Case "log" : SetViewAs(ViewAsMenu.LogFile)
            Case "py", "py3" : SetViewAs(ViewAsMenu.Python)
            Case "rb" : SetViewAs(ViewAsMenu.Ruby)
            Case "lua" : SetViewAs(ViewAsMenu.Lua)
            Case "pl" : SetViewAs(ViewAsMenu.Perl)
            Case "rtf" : SetViewAs(ViewAsMenu.Rtf)
            Case "xaml" : SetViewAs(ViewAsMenu.XAML)
            Case Else : SetViewAs(ViewAsMenu.SimpleHighlightedText)

        End Select


    End Sub

    ''' <summary>
    ''' Tries XML first, then JSON, and reformats the text when one of them matches, which also
    ''' switches the view; otherwise simple highlighting is used. Blank text is left untouched, and
    ''' any failure falls back to simple highlighting with a second failure ignored.
    ''' </summary>
    Public Sub TryDetectViewAsLanguage()
        Try
            Dim text As String = Me.Text.Trim
            If String.IsNullOrWhiteSpace(text) Then
                Exit Sub
            End If
            If TextUtils.StringValidators.IsValidXML(text) = True Then
                FormatXML()
            ElseIf TextUtils.StringValidators.IsValidJSON(text) = True Then

                FormatJSON()
            Else
                SetViewAs(ViewAsMenu.SimpleHighlightedText)
            End If

        Catch ex As Exception
            Try
                Me.SetViewAs(ViewAsMenu.SimpleHighlightedText)
            Catch
            End Try

        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Read through reflection by CreateMenu and ShowContextMenu. ImageIndex -1 means no fallback
    ''' image, and each constructor sets only the values it takes and leaves the rest at these
    ''' defaults. NoToolbar can also be given as a named argument, as several AppAction members do.
    ''' </summary>
    Private Class MenuItemAttribute
        Inherits System.Attribute
        Public Property ImageIndex As Integer = -1
        Public Property GroupSeparator As Boolean = False
        Public Property Enabled As Boolean = True
        Public Property NoToolbar As Boolean = False

        Public Sub New(ByVal ImageIndex As Integer, ByVal Separatror As Boolean, ByVal Enabled As Boolean, ByVal NoTolbar As Boolean)
            Me.ImageIndex = ImageIndex
            Me.GroupSeparator = Separatror
            Me.Enabled = Enabled
            Me.NoToolbar = NoTolbar
        End Sub

        Public Sub New(ByVal ImageIndex As Integer, ByVal Separatror As Boolean)
            Me.ImageIndex = ImageIndex
            Me.GroupSeparator = Separatror
        End Sub

        Public Sub New(ByVal ImageIndex As Integer)
            Me.ImageIndex = ImageIndex
        End Sub

        Public Sub New(ByVal Separatror As Boolean)
            Me.GroupSeparator = Separatror
        End Sub


    End Class
End Class
End Namespace
