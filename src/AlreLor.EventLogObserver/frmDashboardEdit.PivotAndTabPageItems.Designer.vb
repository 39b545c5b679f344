Imports System.CodeDom.Compiler
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.DashboardWin.Bars

Partial Class frmDashboardEdit
    Inherits RibbonForm

    Friend WithEvents DeleteFederationQueryBarItem1 As DeleteFederationQueryBarItem
    Friend WithEvents DashboardSkinsBarItem2 As DashboardSkinsBarItem
    Friend WithEvents DashboardSkinDropDownButtonItem1 As DashboardSkinDropDownButtonItem
    Friend WithEvents DashboardSkinPaletteRibbonGalleryBarItem1 As DashboardSkinPaletteRibbonGalleryBarItem
    Friend WithEvents ShowItemCaptionBarItem1 As ShowItemCaptionBarItem
    Friend WithEvents EditItemNamesBarItem1 As EditItemNamesBarItem
    Friend WithEvents PivotShowTotalsBarItem1 As PivotShowTotalsBarItem
    Friend WithEvents PivotShowColumnTotalsBarItem1 As PivotShowColumnTotalsBarItem
    Friend WithEvents PivotShowRowTotalsBarItem1 As PivotShowRowTotalsBarItem
    Friend WithEvents PivotShowGrandTotalsBarItem1 As PivotShowGrandTotalsBarItem
    Friend WithEvents PivotShowColumnGrandTotalsBarItem1 As PivotShowColumnGrandTotalsBarItem
    Friend WithEvents PivotShowRowGrandTotalsBarItem1 As PivotShowRowGrandTotalsBarItem
    Friend WithEvents PivotLayoutTypeBarItem1 As PivotLayoutTypeBarItem
    Friend WithEvents PivotLayoutTypeCompactBarItem1 As PivotLayoutTypeCompactBarItem
    Friend WithEvents PivotLayoutTypeTabularBarItem1 As PivotLayoutTypeTabularBarItem
    Friend WithEvents PivotRowTotalsPositionBarItem1 As PivotRowTotalsPositionBarItem
    Friend WithEvents PivotRowTotalsPositionTopBarItem1 As PivotRowTotalsPositionTopBarItem
    Friend WithEvents PivotRowTotalsPositionBottomBarItem1 As PivotRowTotalsPositionBottomBarItem
    Friend WithEvents PivotColumnTotalsPositionBarItem1 As PivotColumnTotalsPositionBarItem
    Friend WithEvents PivotColumnTotalsPositionNearBarItem1 As PivotColumnTotalsPositionNearBarItem
    Friend WithEvents PivotColumnTotalsPositionFarBarItem1 As PivotColumnTotalsPositionFarBarItem
    Friend WithEvents PivotValuesPositionBarItem1 As PivotValuesPositionBarItem
    Friend WithEvents PivotValuesPositionColumnsBarItem1 As PivotValuesPositionColumnsBarItem
    Friend WithEvents PivotValuesPositionRowsBarItem1 As PivotValuesPositionRowsBarItem
    Friend WithEvents PivotResetLayoutOptionsBarItem1 As PivotResetLayoutOptionsBarItem
    Friend WithEvents GalleryChartLegendPositionItem1 As GalleryChartLegendPositionItem
    Friend WithEvents GalleryChartSeriesTypeItem1 As GalleryChartSeriesTypeItem
    Friend WithEvents GalleryScatterChartLegendPositionItem1 As GalleryScatterChartLegendPositionItem
    Friend WithEvents PieLabelPositionBarItem1 As PieLabelPositionBarItem
    Friend WithEvents PieLabelPositionOutsideBarItem1 As PieLabelPositionOutsideBarItem
    Friend WithEvents PieLabelPositionInsideBarItem1 As PieLabelPositionInsideBarItem
    Friend WithEvents GalleryRangeFilterSeriesTypeItem1 As GalleryRangeFilterSeriesTypeItem
    Friend WithEvents GalleryMapLegendPositionItem1 As GalleryMapLegendPositionItem
    Friend WithEvents GalleryWeightedLegendPositionItem1 As GalleryWeightedLegendPositionItem
    Friend WithEvents FilterElementEnableSearchBarItem1 As FilterElementEnableSearchBarItem
    Friend WithEvents DateFilterTypeBarItem1 As DateFilterTypeBarItem
    Friend WithEvents DateFilterExactTypeBarItem1 As DateFilterExactTypeBarItem
    Friend WithEvents DateFilterFromTypeBarItem1 As DateFilterFromTypeBarItem
    Friend WithEvents DateFilterToTypeBarItem1 As DateFilterToTypeBarItem
    Friend WithEvents DateFilterRangeTypeBarItem1 As DateFilterRangeTypeBarItem
    Friend WithEvents DateFilterArrangementModeBarItem1 As DateFilterArrangementModeBarItem
    Friend WithEvents DateFilterAutoHeightArrangementModeBarItem1 As DateFilterAutoHeightArrangementModeBarItem
    Friend WithEvents DateFilterHorizontalArrangementModeBarItem1 As DateFilterHorizontalArrangementModeBarItem
    Friend WithEvents DateFilterVerticalArrangementModeBarItem1 As DateFilterVerticalArrangementModeBarItem
    Friend WithEvents DateFilterDatePickerLocationBarItem1 As DateFilterDatePickerLocationBarItem
    Friend WithEvents DateFilterFarDatePickerLocationBarItem1 As DateFilterFarDatePickerLocationBarItem
    Friend WithEvents DateFilterNearDatePickerLocationBarItem1 As DateFilterNearDatePickerLocationBarItem
    Friend WithEvents DateFilterHiddenDatePickerLocationBarItem1 As DateFilterHiddenDatePickerLocationBarItem
    Friend WithEvents DateFilterEditDateTimePeriodsBarItem1 As DateFilterEditDateTimePeriodsBarItem
    Friend WithEvents ShowGroupCaptionBarItem1 As ShowGroupCaptionBarItem
    Friend WithEvents EditGroupNamesBarItem1 As EditGroupNamesBarItem
    Friend WithEvents TabPageMasterFilterBarItem1 As TabPageMasterFilterBarItem
    Friend WithEvents TabPageIgnoreMasterFilterBarItem1 As TabPageIgnoreMasterFilterBarItem
    Friend WithEvents ShowTabPageCaptionBarItem1 As ShowTabPageCaptionBarItem
    Friend WithEvents EditTabPageNamesBarItem1 As EditTabPageNamesBarItem
    Friend WithEvents DisplayItemAsTabPageBarItem1 As DisplayItemAsTabPageBarItem
    Friend WithEvents ReorderTabsBarItem1 As ReorderTabsBarItem
End Class
