Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.Dashboard
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.Commands
Partial Class frmDashboardEdit
	Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents TextBoxEditorBarController1 As DevExpress.DashboardWin.Bars.TextBoxEditorBarController
    Friend WithEvents DashboardBackstageViewControl1 As DevExpress.DashboardWin.Bars.DashboardBackstageViewControl
    Friend WithEvents BackstageViewClientControl1 As DevExpress.XtraBars.Ribbon.BackstageViewClientControl
    Friend WithEvents RecentDashboardsControl1 As DevExpress.DashboardWin.Bars.RecentDashboardsControl
    Friend WithEvents DashboardBackstageRecentTab1 As DevExpress.DashboardWin.Bars.DashboardBackstageRecentTab
    Friend WithEvents DashboardBackstageNewButton1 As DevExpress.DashboardWin.Bars.DashboardBackstageNewButton
    Friend WithEvents DashboardBackstageOpenButton1 As DevExpress.DashboardWin.Bars.DashboardBackstageOpenButton
    Friend WithEvents DashboardBackstageSaveButton1 As DevExpress.DashboardWin.Bars.DashboardBackstageSaveButton
    Friend WithEvents DashboardBackstageSaveAsButton1 As DevExpress.DashboardWin.Bars.DashboardBackstageSaveAsButton
    Friend WithEvents RtlToggleBulletedListItem1 As DevExpress.XtraRichEdit.UI.RtlToggleBulletedListItem
    Friend WithEvents RtlToggleNumberingListItem1 As DevExpress.XtraRichEdit.UI.RtlToggleNumberingListItem
    Friend WithEvents RtlToggleMultiLevelListItem1 As DevExpress.XtraRichEdit.UI.RtlToggleMultiLevelListItem
    Friend WithEvents RtlDecreaseIndentItem1 As DevExpress.XtraRichEdit.UI.RtlDecreaseIndentItem
    Friend WithEvents RtlIncreaseIndentItem1 As DevExpress.XtraRichEdit.UI.RtlIncreaseIndentItem
    Friend WithEvents ToggleParagraphLeftToRightItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphLeftToRightItem
    Friend WithEvents ToggleParagraphRightToLeftItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphRightToLeftItem
    Friend WithEvents ToggleParagraphAlignmentArabicJustifyGroupItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentArabicJustifyGroupItem
    Friend WithEvents ToggleParagraphAlignmentArabicJustifyItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentArabicJustifyItem
    Friend WithEvents ToggleParagraphAlignmentJustifyLowItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentJustifyLowItem
    Friend WithEvents ToggleParagraphAlignmentJustifyMediumItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentJustifyMediumItem
    Friend WithEvents ToggleParagraphAlignmentJustifyHighItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentJustifyHighItem
    Friend WithEvents ToggleParagraphAlignmentDistributeItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentDistributeItem
    Friend WithEvents ToggleParagraphAlignmentThaiDistributeItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentThaiDistributeItem
    Friend WithEvents SetFloatingObjectInlineTextWrapTypeItem1 As DevExpress.XtraRichEdit.UI.SetFloatingObjectInlineTextWrapTypeItem
    Friend WithEvents InsertFilterElementSubItem1 As DevExpress.DashboardWin.Bars.InsertFilterElementSubItem
    Friend WithEvents InsertComboBoxBarItem1 As DevExpress.DashboardWin.Bars.InsertComboBoxBarItem
    Friend WithEvents InsertListBoxBarItem1 As DevExpress.DashboardWin.Bars.InsertListBoxBarItem
    Friend WithEvents InsertTreeViewBarItem1 As DevExpress.DashboardWin.Bars.InsertTreeViewBarItem
    Friend WithEvents InsertDateFilterBarItem1 As DevExpress.DashboardWin.Bars.InsertDateFilterBarItem
    Friend WithEvents InsertTabContainerBarItem1 As DevExpress.DashboardWin.Bars.InsertTabContainerBarItem
    Friend WithEvents ConvertDashboardItemTypeBarItem1 As DevExpress.DashboardWin.Bars.ConvertDashboardItemTypeBarItem
    Friend WithEvents ConvertToPivotBarItem1 As DevExpress.DashboardWin.Bars.ConvertToPivotBarItem
    Friend WithEvents ConvertToGridBarItem1 As DevExpress.DashboardWin.Bars.ConvertToGridBarItem
    Friend WithEvents ConvertToChartBarItem1 As DevExpress.DashboardWin.Bars.ConvertToChartBarItem
    Friend WithEvents ConvertToScatterChartBarItem1 As DevExpress.DashboardWin.Bars.ConvertToScatterChartBarItem
    Friend WithEvents ConvertToPieBarItem1 As DevExpress.DashboardWin.Bars.ConvertToPieBarItem
    Friend WithEvents ConvertToGaugeBarItem1 As DevExpress.DashboardWin.Bars.ConvertToGaugeBarItem
    Friend WithEvents ConvertToCardBarItem1 As DevExpress.DashboardWin.Bars.ConvertToCardBarItem
    Friend WithEvents ConvertToTreemapBarItem1 As DevExpress.DashboardWin.Bars.ConvertToTreemapBarItem
    Friend WithEvents ConvertToChoroplethMapBarItem1 As DevExpress.DashboardWin.Bars.ConvertToChoroplethMapBarItem
    Friend WithEvents ConvertGeoPointMapBaseBarItem1 As DevExpress.DashboardWin.Bars.ConvertGeoPointMapBaseBarItem
    Friend WithEvents ConvertToGeoPointMapBarItem1 As DevExpress.DashboardWin.Bars.ConvertToGeoPointMapBarItem
    Friend WithEvents ConvertToBubbleMapBarItem1 As DevExpress.DashboardWin.Bars.ConvertToBubbleMapBarItem
    Friend WithEvents ConvertToPieMapBarItem1 As DevExpress.DashboardWin.Bars.ConvertToPieMapBarItem
    Friend WithEvents ConvertToRangeFilterBarItem1 As DevExpress.DashboardWin.Bars.ConvertToRangeFilterBarItem
    Friend WithEvents ConvertToFilterElementsBaseBarItem1 As DevExpress.DashboardWin.Bars.ConvertToFilterElementsBaseBarItem
    Friend WithEvents ConvertToComboBoxBarItem1 As DevExpress.DashboardWin.Bars.ConvertToComboBoxBarItem
    Friend WithEvents ConvertToListBoxBarItem1 As DevExpress.DashboardWin.Bars.ConvertToListBoxBarItem
    Friend WithEvents ConvertToTreeViewBarItem1 As DevExpress.DashboardWin.Bars.ConvertToTreeViewBarItem
    Friend WithEvents ConvertToDateFilterBarItem1 As DevExpress.DashboardWin.Bars.ConvertToDateFilterBarItem
    Friend WithEvents ConvertToBoundImageBarItem1 As DevExpress.DashboardWin.Bars.ConvertToBoundImageBarItem
    Friend WithEvents ConvertToTextBoxBarItem1 As DevExpress.DashboardWin.Bars.ConvertToTextBoxBarItem
    Friend WithEvents DeleteTabContainerBarItem1 As DevExpress.DashboardWin.Bars.DeleteTabContainerBarItem
	Friend WithEvents DeleteTabPageBarItem1 As DevExpress.DashboardWin.Bars.DeleteTabPageBarItem
	Friend WithEvents DashboardParametersBarItem1 As DevExpress.DashboardWin.Bars.DashboardParametersBarItem
	Friend WithEvents AddCalculatedFieldBarItem1 As DevExpress.DashboardWin.Bars.AddCalculatedFieldBarItem
    Friend WithEvents AddFederationQueryBarItem1 As DevExpress.DashboardWin.Bars.AddFederationQueryBarItem
    Friend WithEvents EditFederationQueryBarItem1 As DevExpress.DashboardWin.Bars.EditFederationQueryBarItem
    Friend WithEvents RenameFederationQueryBarItem1 As DevExpress.DashboardWin.Bars.RenameFederationQueryBarItem
End Class
