' Declares the named parts of a ribbon form that hosts a DevExpress dashboard designer. Dashboard
' pages, groups and contextual categories sit alongside a full set of rich-edit formatting, table
' and floating-picture commands, plus a few generic ribbon elements. Command behavior lives in the
' DevExpress item classes themselves. These fields only give the form typed, event-capable
' references to them. Being Friend and WithEvents, each field can be reached from elsewhere in the
' assembly and can be handled with a Handles clause. Assigning a new instance to a field moves any
' such handlers to the new object.
Imports DevExpress.DashboardWin.Native
Imports DevExpress.Dashboard
Imports EventLogObserverCommon
Imports AlreLor.ApplicationBuildingBlocksVB
Imports AlreLor.WinForms


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmDashboardEdit
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm


    ''' <summary>
    ''' Typed as the IContainer interface, so any container implementation can be assigned. As a
    ''' private field without WithEvents, its events cannot be bound by Handles clauses.
    ''' </summary>
    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' Typed as Object, so a stored value carries no compile-time type. Code that uses its members
    ''' must cast it first or rely on late binding. Being Private, other forms cannot read or set it
    ''' directly.
    ''' </summary>
    Private m_DataSet As Object
    ''' <summary>
    ''' Button groups lay several small items side by side inside a ribbon group. Membership comes
    ''' from each group's item links, not from the order in which these fields are declared.
    ''' </summary>
    Friend WithEvents BarButtonGroup3 As DevExpress.XtraBars.BarButtonGroup
    ''' <summary>
    ''' Character formatting commands act on the current selection of the rich edit control they are
    ''' attached to. The text-case drop-down declared here is the parent of the four case items that
    ''' follow.
    ''' </summary>
    Friend WithEvents ChangeFontColorItem1 As DevExpress.XtraRichEdit.UI.ChangeFontColorItem
    Friend WithEvents ChangeFontHighlightColorItem1 As DevExpress.XtraRichEdit.UI.ChangeFontHighlightColorItem
    Friend WithEvents ChangeTextCaseItem1 As DevExpress.XtraRichEdit.UI.ChangeTextCaseItem
    ''' <summary>
    ''' Each case item rewrites the letters of the selection. The upper, lower and capitalize items
    ''' give a fixed result, while toggle inverts the case of every letter, so applying it twice
    ''' restores the text.
    ''' </summary>
    Friend WithEvents MakeTextUpperCaseItem1 As DevExpress.XtraRichEdit.UI.MakeTextUpperCaseItem
    Friend WithEvents MakeTextLowerCaseItem1 As DevExpress.XtraRichEdit.UI.MakeTextLowerCaseItem
    Friend WithEvents CapitalizeEachWordCaseItem1 As DevExpress.XtraRichEdit.UI.CapitalizeEachWordCaseItem
    Friend WithEvents ToggleTextCaseItem1 As DevExpress.XtraRichEdit.UI.ToggleTextCaseItem
    ''' <summary>
    ''' Removes character formatting from the selection and leaves the text itself unchanged.
    ''' </summary>
    Friend WithEvents ClearFormattingItem1 As DevExpress.XtraRichEdit.UI.ClearFormattingItem
    Friend WithEvents BarButtonGroup4 As DevExpress.XtraBars.BarButtonGroup
    ''' <summary>
    ''' List toggles switch paragraphs into bulleted, numbered or multilevel lists. Applying the
    ''' same toggle to paragraphs already in that kind of list takes them out of it.
    ''' </summary>
    Friend WithEvents ToggleBulletedListItem1 As DevExpress.XtraRichEdit.UI.ToggleBulletedListItem
    Friend WithEvents ToggleNumberingListItem1 As DevExpress.XtraRichEdit.UI.ToggleNumberingListItem
    Friend WithEvents ToggleMultiLevelListItem1 As DevExpress.XtraRichEdit.UI.ToggleMultiLevelListItem
    Friend WithEvents BarButtonGroup5 As DevExpress.XtraBars.BarButtonGroup
    ''' <summary>
    ''' Indent commands shift the selected paragraphs by a step. The whitespace toggle only changes
    ''' whether formatting marks are displayed and never alters document content.
    ''' </summary>
    Friend WithEvents DecreaseIndentItem1 As DevExpress.XtraRichEdit.UI.DecreaseIndentItem
    Friend WithEvents IncreaseIndentItem1 As DevExpress.XtraRichEdit.UI.IncreaseIndentItem
    Friend WithEvents ToggleShowWhitespaceItem1 As DevExpress.XtraRichEdit.UI.ToggleShowWhitespaceItem
    Friend WithEvents BarButtonGroup6 As DevExpress.XtraBars.BarButtonGroup
    ''' <summary>
    ''' A paragraph has exactly one alignment, so these four toggles are mutually exclusive;
    ''' checking one clears the others for the selected paragraphs.
    ''' </summary>
    Friend WithEvents ToggleParagraphAlignmentLeftItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentLeftItem
    Friend WithEvents ToggleParagraphAlignmentCenterItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentCenterItem
    Friend WithEvents ToggleParagraphAlignmentRightItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentRightItem
    Friend WithEvents ToggleParagraphAlignmentJustifyItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentJustifyItem
    Friend WithEvents BarButtonGroup7 As DevExpress.XtraBars.BarButtonGroup
    ''' <summary>
    ''' Line-spacing drop-down whose sub-items follow. Single, one-and-a-half and double presets set
    ''' spacing directly, the form item opens a dialog for exact values, and the before/after items
    ''' add or remove paragraph spacing.
    ''' </summary>
    Friend WithEvents ChangeParagraphLineSpacingItem1 As DevExpress.XtraRichEdit.UI.ChangeParagraphLineSpacingItem
    Friend WithEvents SetSingleParagraphSpacingItem1 As DevExpress.XtraRichEdit.UI.SetSingleParagraphSpacingItem
    Friend WithEvents SetSesquialteralParagraphSpacingItem1 As DevExpress.XtraRichEdit.UI.SetSesquialteralParagraphSpacingItem
    Friend WithEvents SetDoubleParagraphSpacingItem1 As DevExpress.XtraRichEdit.UI.SetDoubleParagraphSpacingItem
    Friend WithEvents ShowLineSpacingFormItem1 As DevExpress.XtraRichEdit.UI.ShowLineSpacingFormItem
    Friend WithEvents AddSpacingBeforeParagraphItem1 As DevExpress.XtraRichEdit.UI.AddSpacingBeforeParagraphItem
    Friend WithEvents RemoveSpacingBeforeParagraphItem1 As DevExpress.XtraRichEdit.UI.RemoveSpacingBeforeParagraphItem
    Friend WithEvents AddSpacingAfterParagraphItem1 As DevExpress.XtraRichEdit.UI.AddSpacingAfterParagraphItem
    Friend WithEvents RemoveSpacingAfterParagraphItem1 As DevExpress.XtraRichEdit.UI.RemoveSpacingAfterParagraphItem
    ''' <summary>
    ''' Sets the background of whole paragraphs, unlike the highlight color above, which applies
    ''' only to the selected characters.
    ''' </summary>
    Friend WithEvents ChangeParagraphBackColorItem1 As DevExpress.XtraRichEdit.UI.ChangeParagraphBackColorItem
    ''' <summary>
    ''' Style gallery applies named document styles to the selection. The find and replace items
    ''' that follow open their dialogs against the same document.
    ''' </summary>
    Friend WithEvents GalleryChangeStyleItem1 As DevExpress.XtraRichEdit.UI.GalleryChangeStyleItem
    Friend WithEvents FindItem1 As DevExpress.XtraRichEdit.UI.FindItem
    Friend WithEvents ReplaceItem1 As DevExpress.XtraRichEdit.UI.ReplaceItem
    ''' <summary>
    ''' Insert commands place new content at the caret. An inline picture flows with the text like a
    ''' character, while a floating picture is positioned independently and is what the wrap and
    ''' alignment items further down act on.
    ''' </summary>
    Friend WithEvents InsertTableItem1 As DevExpress.XtraRichEdit.UI.InsertTableItem
    Friend WithEvents InsertPictureItem1 As DevExpress.XtraRichEdit.UI.InsertPictureItem
    Friend WithEvents InsertFloatingPictureItem1 As DevExpress.XtraRichEdit.UI.InsertFloatingPictureItem
    Friend WithEvents InsertBookmarkItem1 As DevExpress.XtraRichEdit.UI.InsertBookmarkItem
    Friend WithEvents InsertHyperlinkItem1 As DevExpress.XtraRichEdit.UI.InsertHyperlinkItem
    Friend WithEvents InsertSymbolItem1 As DevExpress.XtraRichEdit.UI.InsertSymbolItem
    ''' <summary>
    ''' Page color changes the document background as a whole rather than any paragraph or cell.
    ''' </summary>
    Friend WithEvents ChangePageColorItem1 As DevExpress.XtraRichEdit.UI.ChangePageColorItem
    ''' <summary>
    ''' Table style option toggles decide which conditional parts of the current table style apply,
    ''' such as a distinct first row or banded columns. They change flags on the table, not its cell
    ''' contents.
    ''' </summary>
    Friend WithEvents ToggleFirstRowItem1 As DevExpress.XtraRichEdit.UI.ToggleFirstRowItem
    Friend WithEvents ToggleLastRowItem1 As DevExpress.XtraRichEdit.UI.ToggleLastRowItem
    Friend WithEvents ToggleBandedRowsItem1 As DevExpress.XtraRichEdit.UI.ToggleBandedRowsItem
    Friend WithEvents ToggleFirstColumnItem1 As DevExpress.XtraRichEdit.UI.ToggleFirstColumnItem
    Friend WithEvents ToggleLastColumnItem1 As DevExpress.XtraRichEdit.UI.ToggleLastColumnItem
    Friend WithEvents ToggleBandedColumnsItem1 As DevExpress.XtraRichEdit.UI.ToggleBandedColumnsItem
    ''' <summary>
    ''' Table style gallery applies a whole style; the style option toggles above then select which
    ''' of its parts show.
    ''' </summary>
    Friend WithEvents GalleryChangeTableStyleItem1 As DevExpress.XtraRichEdit.UI.GalleryChangeTableStyleItem
    ''' <summary>
    ''' Edit item for choosing the line style used when borders are drawn. The repository item
    ''' declared next to it is the editor kind a bar edit item needs to display its value.
    ''' </summary>
    Friend WithEvents ChangeTableBorderLineStyleItem1 As DevExpress.XtraRichEdit.UI.ChangeTableBorderLineStyleItem
    Friend WithEvents RepositoryItemBorderLineStyle1 As DevExpress.XtraRichEdit.Forms.Design.RepositoryItemBorderLineStyle
    ''' <summary>
    ''' Line weight works the same way as line style, with its own repository item. Together with
    ''' the border color item, it sets what the border toggles below draw.
    ''' </summary>
    Friend WithEvents ChangeTableBorderLineWeightItem1 As DevExpress.XtraRichEdit.UI.ChangeTableBorderLineWeightItem
    Friend WithEvents RepositoryItemBorderLineWeight1 As DevExpress.XtraRichEdit.Forms.Design.RepositoryItemBorderLineWeight
    Friend WithEvents ChangeTableBorderColorItem1 As DevExpress.XtraRichEdit.UI.ChangeTableBorderColorItem
    ''' <summary>
    ''' Borders drop-down whose toggle items follow. Each toggle adds or removes one edge set on the
    ''' selected cells, and the reset item clears every border of the selection at once.
    ''' </summary>
    Friend WithEvents ChangeTableBordersItem1 As DevExpress.XtraRichEdit.UI.ChangeTableBordersItem
    Friend WithEvents ToggleTableCellsBottomBorderItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsBottomBorderItem
    Friend WithEvents ToggleTableCellsTopBorderItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsTopBorderItem
    Friend WithEvents ToggleTableCellsLeftBorderItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsLeftBorderItem
    Friend WithEvents ToggleTableCellsRightBorderItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsRightBorderItem
    Friend WithEvents ResetTableCellsAllBordersItem1 As DevExpress.XtraRichEdit.UI.ResetTableCellsAllBordersItem
    Friend WithEvents ToggleTableCellsAllBordersItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsAllBordersItem
    Friend WithEvents ToggleTableCellsOutsideBorderItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsOutsideBorderItem
    Friend WithEvents ToggleTableCellsInsideBorderItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsInsideBorderItem
    Friend WithEvents ToggleTableCellsInsideHorizontalBorderItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsInsideHorizontalBorderItem
    Friend WithEvents ToggleTableCellsInsideVerticalBorderItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsInsideVerticalBorderItem
    ''' <summary>
    ''' Grid lines are only a display aid for tables without borders and do not change the
    ''' document's borders.
    ''' </summary>
    Friend WithEvents ToggleShowTableGridLinesItem1 As DevExpress.XtraRichEdit.UI.ToggleShowTableGridLinesItem
    Friend WithEvents ChangeTableCellsShadingItem1 As DevExpress.XtraRichEdit.UI.ChangeTableCellsShadingItem
    ''' <summary>
    ''' Selection drop-down whose cell, column, row and table items widen the current selection to
    ''' that element before other table commands run.
    ''' </summary>
    Friend WithEvents SelectTableElementsItem1 As DevExpress.XtraRichEdit.UI.SelectTableElementsItem
    Friend WithEvents SelectTableCellItem1 As DevExpress.XtraRichEdit.UI.SelectTableCellItem
    Friend WithEvents SelectTableColumnItem1 As DevExpress.XtraRichEdit.UI.SelectTableColumnItem
    Friend WithEvents SelectTableRowItem1 As DevExpress.XtraRichEdit.UI.SelectTableRowItem
    Friend WithEvents SelectTableItem1 As DevExpress.XtraRichEdit.UI.SelectTableItem
    ''' <summary>
    ''' Opens the table properties dialog for the table under the caret.
    ''' </summary>
    Friend WithEvents ShowTablePropertiesFormItem1 As DevExpress.XtraRichEdit.UI.ShowTablePropertiesFormItem
    ''' <summary>
    ''' Delete drop-down; the sub-items remove cells (through a dialog), columns, rows or the whole
    ''' table containing the selection.
    ''' </summary>
    Friend WithEvents DeleteTableElementsItem1 As DevExpress.XtraRichEdit.UI.DeleteTableElementsItem
    Friend WithEvents ShowDeleteTableCellsFormItem1 As DevExpress.XtraRichEdit.UI.ShowDeleteTableCellsFormItem
    Friend WithEvents DeleteTableColumnsItem1 As DevExpress.XtraRichEdit.UI.DeleteTableColumnsItem
    Friend WithEvents DeleteTableRowsItem1 As DevExpress.XtraRichEdit.UI.DeleteTableRowsItem
    Friend WithEvents DeleteTableItem1 As DevExpress.XtraRichEdit.UI.DeleteTableItem
    ''' <summary>
    ''' Row and column inserts are placed relative to the selected cells, above or below and left or
    ''' right respectively.
    ''' </summary>
    Friend WithEvents InsertTableRowAboveItem1 As DevExpress.XtraRichEdit.UI.InsertTableRowAboveItem
    Friend WithEvents InsertTableRowBelowItem1 As DevExpress.XtraRichEdit.UI.InsertTableRowBelowItem
    Friend WithEvents InsertTableColumnToLeftItem1 As DevExpress.XtraRichEdit.UI.InsertTableColumnToLeftItem
    Friend WithEvents InsertTableColumnToRightItem1 As DevExpress.XtraRichEdit.UI.InsertTableColumnToRightItem
    ''' <summary>
    ''' Merge joins the selected cells into one. The split-cells form asks for row and column
    ''' counts, and split table breaks the table in two at the current row.
    ''' </summary>
    Friend WithEvents MergeTableCellsItem1 As DevExpress.XtraRichEdit.UI.MergeTableCellsItem
    Friend WithEvents ShowSplitTableCellsForm1 As DevExpress.XtraRichEdit.UI.ShowSplitTableCellsForm
    Friend WithEvents SplitTableItem1 As DevExpress.XtraRichEdit.UI.SplitTableItem
    ''' <summary>
    ''' AutoFit drop-down. The contents, window and fixed-width modes are alternatives, so choosing
    ''' one replaces the table's previous sizing mode.
    ''' </summary>
    Friend WithEvents ToggleTableAutoFitItem1 As DevExpress.XtraRichEdit.UI.ToggleTableAutoFitItem
    Friend WithEvents ToggleTableAutoFitContentsItem1 As DevExpress.XtraRichEdit.UI.ToggleTableAutoFitContentsItem
    Friend WithEvents ToggleTableAutoFitWindowItem1 As DevExpress.XtraRichEdit.UI.ToggleTableAutoFitWindowItem
    Friend WithEvents ToggleTableFixedColumnWidthItem1 As DevExpress.XtraRichEdit.UI.ToggleTableFixedColumnWidthItem
    ''' <summary>
    ''' Nine cell alignment toggles form a three-by-three grid of vertical (top, middle, bottom) and
    ''' horizontal (left, center, right) positions. Only one applies per cell at a time.
    ''' </summary>
    Friend WithEvents ToggleTableCellsTopLeftAlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsTopLeftAlignmentItem
    Friend WithEvents ToggleTableCellsMiddleLeftAlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsMiddleLeftAlignmentItem
    Friend WithEvents ToggleTableCellsBottomLeftAlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsBottomLeftAlignmentItem
    Friend WithEvents ToggleTableCellsTopCenterAlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsTopCenterAlignmentItem
    Friend WithEvents ToggleTableCellsMiddleCenterAlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsMiddleCenterAlignmentItem
    Friend WithEvents ToggleTableCellsBottomCenterAlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsBottomCenterAlignmentItem
    Friend WithEvents ToggleTableCellsTopRightAlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsTopRightAlignmentItem
    Friend WithEvents ToggleTableCellsMiddleRightAlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsMiddleRightAlignmentItem
    Friend WithEvents ToggleTableCellsBottomRightAlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsBottomRightAlignmentItem
    Friend WithEvents ShowTableOptionsFormItem1 As DevExpress.XtraRichEdit.UI.ShowTableOptionsFormItem
    ''' <summary>
    ''' Fill and outline commands for floating objects. The outline weight edit item uses the
    ''' repository item declared after it as its editor.
    ''' </summary>
    Friend WithEvents ChangeFloatingObjectFillColorItem1 As DevExpress.XtraRichEdit.UI.ChangeFloatingObjectFillColorItem
    Friend WithEvents ChangeFloatingObjectOutlineColorItem1 As DevExpress.XtraRichEdit.UI.ChangeFloatingObjectOutlineColorItem
    Friend WithEvents ChangeFloatingObjectOutlineWeightItem1 As DevExpress.XtraRichEdit.UI.ChangeFloatingObjectOutlineWeightItem
    Friend WithEvents RepositoryItemFloatingObjectOutlineWeight1 As DevExpress.XtraRichEdit.Forms.Design.RepositoryItemFloatingObjectOutlineWeight
    ''' <summary>
    ''' Wrap-type drop-down. Each sub-item sets how document text flows around the selected floating
    ''' object, from wrapping around its box to sitting behind or in front of the text.
    ''' </summary>
    Friend WithEvents ChangeFloatingObjectTextWrapTypeItem1 As DevExpress.XtraRichEdit.UI.ChangeFloatingObjectTextWrapTypeItem
    Friend WithEvents SetFloatingObjectSquareTextWrapTypeItem1 As DevExpress.XtraRichEdit.UI.SetFloatingObjectSquareTextWrapTypeItem
    Friend WithEvents SetFloatingObjectTightTextWrapTypeItem1 As DevExpress.XtraRichEdit.UI.SetFloatingObjectTightTextWrapTypeItem
    Friend WithEvents SetFloatingObjectThroughTextWrapTypeItem1 As DevExpress.XtraRichEdit.UI.SetFloatingObjectThroughTextWrapTypeItem
    Friend WithEvents SetFloatingObjectTopAndBottomTextWrapTypeItem1 As DevExpress.XtraRichEdit.UI.SetFloatingObjectTopAndBottomTextWrapTypeItem
    Friend WithEvents SetFloatingObjectBehindTextWrapTypeItem1 As DevExpress.XtraRichEdit.UI.SetFloatingObjectBehindTextWrapTypeItem
    Friend WithEvents SetFloatingObjectInFrontOfTextWrapTypeItem1 As DevExpress.XtraRichEdit.UI.SetFloatingObjectInFrontOfTextWrapTypeItem
    ''' <summary>
    ''' Alignment drop-down for floating objects. Each sub-item pins the object to one position
    ''' relative to its anchor area.
    ''' </summary>
    Friend WithEvents ChangeFloatingObjectAlignmentItem1 As DevExpress.XtraRichEdit.UI.ChangeFloatingObjectAlignmentItem
    Friend WithEvents SetFloatingObjectTopLeftAlignmentItem1 As DevExpress.XtraRichEdit.UI.SetFloatingObjectTopLeftAlignmentItem
    Friend WithEvents SetFloatingObjectTopCenterAlignmentItem1 As DevExpress.XtraRichEdit.UI.SetFloatingObjectTopCenterAlignmentItem
    Friend WithEvents SetFloatingObjectTopRightAlignmentItem1 As DevExpress.XtraRichEdit.UI.SetFloatingObjectTopRightAlignmentItem
    Friend WithEvents SetFloatingObjectMiddleLeftAlignmentItem1 As DevExpress.XtraRichEdit.UI.SetFloatingObjectMiddleLeftAlignmentItem
    Friend WithEvents SetFloatingObjectMiddleCenterAlignmentItem1 As DevExpress.XtraRichEdit.UI.SetFloatingObjectMiddleCenterAlignmentItem
    ''' <summary>
    ''' Dashboard item groups for treemap labels and coloring options appear on the design pages of
    ''' the dashboard items that support them.
    ''' </summary>
    Friend WithEvents TreemapGroupLabelsRibbonPageGroup1 As DevExpress.DashboardWin.Bars.TreemapGroupLabelsRibbonPageGroup
    Friend WithEvents ColoringOptionsRibbonPageGroup6 As DevExpress.DashboardWin.Bars.ColoringOptionsRibbonPageGroup
    ''' <summary>
    ''' Contextual categories group pages that the dashboard designer shows only while an item of
    ''' the matching kind is selected. This one holds the design page and image groups that follow.
    ''' </summary>
    Friend WithEvents ImageToolsRibbonPageCategory1 As DevExpress.DashboardWin.Bars.ImageToolsRibbonPageCategory
    ''' <summary>
    ''' Page fields carry numeric suffixes because the same page type is created once per category.
    ''' A page belongs to a single category, so one instance cannot be shared between categories.
    ''' </summary>
    Friend WithEvents DashboardItemDesignRibbonPage17 As DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage
    Friend WithEvents CommonItemDesignRibbonPageGroup17 As DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup
    Friend WithEvents ImageOpenRibbonPageGroup1 As DevExpress.DashboardWin.Bars.ImageOpenRibbonPageGroup
    Friend WithEvents ImageSizeModeRibbonPageGroup2 As DevExpress.DashboardWin.Bars.ImageSizeModeRibbonPageGroup
    Friend WithEvents ImageAlignmentRibbonPageGroup2 As DevExpress.DashboardWin.Bars.ImageAlignmentRibbonPageGroup
    ''' <summary>
    ''' Category for dashboard group items, with its own data page, master-filter group and design
    ''' page.
    ''' </summary>
    Friend WithEvents GroupToolsRibbonPageCategory1 As DevExpress.DashboardWin.Bars.GroupToolsRibbonPageCategory
    Friend WithEvents DataRibbonPage17 As DevExpress.DashboardWin.Bars.DataRibbonPage
    Friend WithEvents MasterFilterRibbonPageGroup12 As DevExpress.DashboardWin.Bars.MasterFilterRibbonPageGroup
    Friend WithEvents DashboardItemDesignRibbonPage18 As DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage
    Friend WithEvents CommonItemDesignRibbonPageGroup18 As DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup
    ''' <summary>
    ''' Category used while editing a text box dashboard item. The rich-edit pages and groups that
    ''' follow arrange the formatting items above into File, Home, Insert, Page Layout, Table
    ''' Design, Table Layout and picture-format tabs.
    ''' </summary>
    Friend WithEvents TextBoxEditorRibbonPageCategory1 As DevExpress.DashboardWin.Bars.TextBoxEditorRibbonPageCategory
    Friend WithEvents FileRibbonPage1 As DevExpress.XtraRichEdit.UI.FileRibbonPage
    Friend WithEvents CommonRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.CommonRibbonPageGroup
    ''' <summary>
    ''' Rich-edit home page, a different type from the dashboard HomeRibbonPage1 below despite the
    ''' similar name. Changes meant for one do not apply to the other.
    ''' </summary>
    Friend WithEvents HomeRibbonPage2 As DevExpress.XtraRichEdit.UI.HomeRibbonPage
    Friend WithEvents ClipboardRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.ClipboardRibbonPageGroup
    Friend WithEvents FontRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.FontRibbonPageGroup
    Friend WithEvents ParagraphRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.ParagraphRibbonPageGroup
    Friend WithEvents StylesRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.StylesRibbonPageGroup
    Friend WithEvents EditingRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.EditingRibbonPageGroup
    Friend WithEvents InsertRibbonPage1 As DevExpress.XtraRichEdit.UI.InsertRibbonPage
    Friend WithEvents TablesRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.TablesRibbonPageGroup
    Friend WithEvents IllustrationsRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.IllustrationsRibbonPageGroup
    Friend WithEvents LinksRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.LinksRibbonPageGroup
    Friend WithEvents SymbolsRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.SymbolsRibbonPageGroup
    Friend WithEvents PageLayoutRibbonPage1 As DevExpress.XtraRichEdit.UI.PageLayoutRibbonPage
    Friend WithEvents PageBackgroundRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.PageBackgroundRibbonPageGroup
    Friend WithEvents TableDesignRibbonPage1 As DevExpress.XtraRichEdit.UI.TableDesignRibbonPage
    Friend WithEvents TableStyleOptionsRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.TableStyleOptionsRibbonPageGroup
    Friend WithEvents TableStylesRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.TableStylesRibbonPageGroup
    Friend WithEvents TableDrawBordersRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.TableDrawBordersRibbonPageGroup
    Friend WithEvents TableLayoutRibbonPage1 As DevExpress.XtraRichEdit.UI.TableLayoutRibbonPage
    Friend WithEvents TableTableRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.TableTableRibbonPageGroup
    Friend WithEvents TableRowsAndColumnsRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.TableRowsAndColumnsRibbonPageGroup
    Friend WithEvents TableMergeRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.TableMergeRibbonPageGroup
    Friend WithEvents TableCellSizeRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.TableCellSizeRibbonPageGroup
    Friend WithEvents TableAlignmentRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.TableAlignmentRibbonPageGroup
    ''' <summary>
    ''' Picture format page holding the floating-object style and arrange groups, so the fill,
    ''' outline, wrap and alignment items above have a place on the ribbon.
    ''' </summary>
    Friend WithEvents FloatingPictureToolsFormatPage1 As DevExpress.XtraRichEdit.UI.FloatingPictureToolsFormatPage
    Friend WithEvents FloatingPictureToolsShapeStylesPageGroup1 As DevExpress.XtraRichEdit.UI.FloatingPictureToolsShapeStylesPageGroup
    Friend WithEvents FloatingPictureToolsArrangePageGroup1 As DevExpress.XtraRichEdit.UI.FloatingPictureToolsArrangePageGroup
    ''' <summary>
    ''' Main dashboard tab. Its groups cover opening and saving, undo/redo history (also mirrored in
    ''' the quick access toolbar), inserting items, item and group operations, and dashboard-wide
    ''' design settings.
    ''' </summary>
    Friend WithEvents HomeRibbonPage1 As DevExpress.DashboardWin.Bars.HomeRibbonPage
    Friend WithEvents FileRibbonPageGroup1 As DevExpress.DashboardWin.Bars.FileRibbonPageGroup
    Friend WithEvents QuickAccessHistoryRibbonPageGroup1 As DevExpress.DashboardWin.Bars.QuickAccessHistoryRibbonPageGroup
    Friend WithEvents HistoryRibbonPageGroup1 As DevExpress.DashboardWin.Bars.HistoryRibbonPageGroup
    Friend WithEvents InsertRibbonPageGroup1 As DevExpress.DashboardWin.Bars.InsertRibbonPageGroup
    Friend WithEvents ItemOperationRibbonPageGroup1 As DevExpress.DashboardWin.Bars.ItemOperationRibbonPageGroup
    Friend WithEvents GroupOperationRibbonPageGroup1 As DevExpress.DashboardWin.Bars.GroupOperationRibbonPageGroup
    Friend WithEvents DashboardDesignRibbonPageGroup1 As DevExpress.DashboardWin.Bars.DashboardDesignRibbonPageGroup
    ''' <summary>
    ''' Data source tab. Its groups manage data sources, edit SQL queries, work with extract sources
    ''' and set data-source-level filtering.
    ''' </summary>
    Friend WithEvents DataSourceRibbonPage1 As DevExpress.DashboardWin.Bars.DataSourceRibbonPage
    Friend WithEvents DataSourceRibbonPageGroup1 As DevExpress.DashboardWin.Bars.DataSourceRibbonPageGroup
    Friend WithEvents SqlDataSourceQueryRibbonPageGroup1 As DevExpress.DashboardWin.Bars.SqlDataSourceQueryRibbonPageGroup
    Friend WithEvents ExtractSourceRibbonPageGroup1 As DevExpress.DashboardWin.Bars.ExtractSourceRibbonPageGroup
    Friend WithEvents DataSourceFilteringRibbonPageGroup1 As DevExpress.DashboardWin.Bars.DataSourceFilteringRibbonPageGroup
    ''' <summary>
    ''' View tab holding the skin selector; the skin palette gallery declared further down refines
    ''' the chosen skin's colors.
    ''' </summary>
    Friend WithEvents ViewRibbonPage1 As DevExpress.DashboardWin.Bars.ViewRibbonPage
    Friend WithEvents SkinsRibbonPageGroup1 As DevExpress.DashboardWin.Bars.SkinsRibbonPageGroup
    ''' <summary>
    ''' Context menu the dashboard designer shows for its items.
    ''' </summary>
    Friend WithEvents DashboardPopupMenu1 As DevExpress.DashboardWin.DashboardPopupMenu
    ''' <summary>
    ''' Binds the dashboard bar items to the dashboard control it is assigned to, so their commands
    ''' act on that control. Without that binding, the dashboard items would have no target.
    ''' </summary>
    Friend WithEvents DashboardBarController1 As DevExpress.DashboardWin.Bars.DashboardBarController
    ''' <summary>
    ''' Layout groups for pivot items and options for tree view items, shown on those items' design
    ''' pages.
    ''' </summary>
    Friend WithEvents PivotLayoutRibbonPageGroup1 As DevExpress.DashboardWin.Bars.PivotLayoutRibbonPageGroup
    Friend WithEvents TreeViewOptionsRibbonPageGroup1 As DevExpress.DashboardWin.Bars.TreeViewOptionsRibbonPageGroup
    ''' <summary>
    ''' Category for date filter items. Its data page carries interactivity settings, and its design
    ''' page carries layout and date-filter interactivity groups.
    ''' </summary>
    Friend WithEvents DateFilterToolsRibbonPageCategory1 As DevExpress.DashboardWin.Bars.DateFilterToolsRibbonPageCategory
    Friend WithEvents DataRibbonPage18 As DevExpress.DashboardWin.Bars.DataRibbonPage
    Friend WithEvents InteractivitySettingsRibbonPageGroup17 As DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup
    Friend WithEvents DashboardItemDesignRibbonPage19 As DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage
    Friend WithEvents DateFilterLayoutRibbonPageGroup1 As DevExpress.DashboardWin.Bars.DateFilterLayoutRibbonPageGroup
    Friend WithEvents DateFilterInteractivityRibbonPageGroup1 As DevExpress.DashboardWin.Bars.DateFilterInteractivityRibbonPageGroup
    ''' <summary>
    ''' Category for tab pages, with a data page, master-filter group, common design group and
    ''' tab-page layout group.
    ''' </summary>
    Friend WithEvents TabPageToolsRibbonPageCategory1 As DevExpress.DashboardWin.Bars.TabPageToolsRibbonPageCategory
    Friend WithEvents DataRibbonPage19 As DevExpress.DashboardWin.Bars.DataRibbonPage
    Friend WithEvents MasterFilterRibbonPageGroup13 As DevExpress.DashboardWin.Bars.MasterFilterRibbonPageGroup
    Friend WithEvents DashboardItemDesignRibbonPage20 As DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage
    Friend WithEvents CommonItemDesignRibbonPageGroup19 As DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup
    Friend WithEvents TabPageLayoutRibbonPageGroup1 As DevExpress.DashboardWin.Bars.TabPageLayoutRibbonPageGroup
    ''' <summary>
    ''' Category for tab containers. Its design page holds groups for reordering tabs and for
    ''' container-level operations.
    ''' </summary>
    Friend WithEvents TabContainerToolsRibbonPageCategory1 As DevExpress.DashboardWin.Bars.TabContainerToolsRibbonPageCategory
    Friend WithEvents DashboardItemDesignRibbonPage21 As DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage
    Friend WithEvents TabContainerReorderTabsRibbonPageGroup1 As DevExpress.DashboardWin.Bars.TabContainerReorderTabsRibbonPageGroup
    Friend WithEvents TabContainerOperationRibbonPageGroup1 As DevExpress.DashboardWin.Bars.TabContainerOperationRibbonPageGroup
    ''' <summary>
    ''' Operations on a single tab page, kept separate from the container-level operations above.
    ''' </summary>
    Friend WithEvents TabPageOperationRibbonPageGroup1 As DevExpress.DashboardWin.Bars.TabPageOperationRibbonPageGroup
    ''' <summary>
    ''' Query editing for federation data sources, paralleling the SQL query group on the data
    ''' source tab.
    ''' </summary>
    Friend WithEvents FederationDataSourceQueryRibbonPageGroup1 As DevExpress.DashboardWin.Bars.FederationDataSourceQueryRibbonPageGroup
    Friend WithEvents SkinPaletteGalleryRibbonPageGroup1 As DevExpress.DashboardWin.Bars.SkinPaletteGalleryRibbonPageGroup
    ''' <summary>
    ''' Plain ribbon types with no built-in command. Any action they perform must come from event
    ''' handlers, which their WithEvents declarations allow through Handles clauses, for example on
    ''' the button's item click.
    ''' </summary>
    Friend WithEvents RibbonPage1 As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents RibbonPageGroup1 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents BarButtonItem1 As DevExpress.XtraBars.BarButtonItem
    ''' <summary>
    ''' Generic popup menu. Unlike the dashboard popup menu above, it has no built-in items, so it
    ''' shows whatever item links are added to it.
    ''' </summary>
    Friend WithEvents PopupMenu1 As DevExpress.XtraBars.PopupMenu
    Friend WithEvents RibbonPageGroup2 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
End Class
