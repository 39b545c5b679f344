Imports System.Windows.Forms
Imports DevExpress.Data.Browsing
Imports DevExpress.DashboardCommon
Imports DevExpress.DashboardWin
Imports DevExpress.DashboardWin.Bars
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraEditors.Controls
Imports AlreLor.ApplicationBuildingBlocksVB
Imports AlreLor.WinForms

Partial Class frmDashboardEdit
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Friend WithEvents EditExtractSourceQueryBarItem1 As DevExpress.DashboardWin.Bars.EditExtractSourceQueryBarItem
    Friend WithEvents EditDataSourceFilterBarItem1 As DevExpress.DashboardWin.Bars.EditDataSourceFilterBarItem
    Friend WithEvents ClearDataSourceFilterBarItem1 As DevExpress.DashboardWin.Bars.ClearDataSourceFilterBarItem
    Friend WithEvents DashboardSkinsBarItem1 As DevExpress.DashboardWin.Bars.DashboardSkinsBarItem
    Friend WithEvents EditFilterBarItem1 As DevExpress.DashboardWin.Bars.EditFilterBarItem
    Friend WithEvents ClearFilterBarItem1 As DevExpress.DashboardWin.Bars.ClearFilterBarItem
    Friend WithEvents IgnoreMasterFiltersBarItem1 As DevExpress.DashboardWin.Bars.IgnoreMasterFiltersBarItem
    Friend WithEvents PivotInitialStateBarItem1 As DevExpress.DashboardWin.Bars.PivotInitialStateBarItem
    Friend WithEvents PivotAutoExpandColumnBarItem1 As DevExpress.DashboardWin.Bars.PivotAutoExpandColumnBarItem
    Friend WithEvents PivotAutoExpandRowBarItem1 As DevExpress.DashboardWin.Bars.PivotAutoExpandRowBarItem
    Friend WithEvents MasterFilterBarItem1 As DevExpress.DashboardWin.Bars.MasterFilterBarItem
    Friend WithEvents MultipleValuesMasterFilterBarItem1 As DevExpress.DashboardWin.Bars.MultipleValuesMasterFilterBarItem
    Friend WithEvents DrillDownBarItem1 As DevExpress.DashboardWin.Bars.DrillDownBarItem
    Friend WithEvents CrossDataSourceFilteringBarItem1 As DevExpress.DashboardWin.Bars.CrossDataSourceFilteringBarItem
    Friend WithEvents GridHorizontalLinesBarItem1 As DevExpress.DashboardWin.Bars.GridHorizontalLinesBarItem
    Friend WithEvents GridVerticalLinesBarItem1 As DevExpress.DashboardWin.Bars.GridVerticalLinesBarItem
    Friend WithEvents GridBandedRowsBarItem1 As DevExpress.DashboardWin.Bars.GridBandedRowsBarItem
    Friend WithEvents GridMergeCellsBarItem1 As DevExpress.DashboardWin.Bars.GridMergeCellsBarItem
    Friend WithEvents GridColumnHeadersBarItem1 As DevExpress.DashboardWin.Bars.GridColumnHeadersBarItem
    Friend WithEvents GridWordWrapBarItem1 As DevExpress.DashboardWin.Bars.GridWordWrapBarItem
    Friend WithEvents GridAutoFitToContentsColumnWidthModeBarItem1 As DevExpress.DashboardWin.Bars.GridAutoFitToContentsColumnWidthModeBarItem
    Friend WithEvents GridAutoFitToGridColumnWidthModeBarItem1 As DevExpress.DashboardWin.Bars.GridAutoFitToGridColumnWidthModeBarItem
    Friend WithEvents ManualGridColumnWidthModeBarItem1 As DevExpress.DashboardWin.Bars.ManualGridColumnWidthModeBarItem
    Friend WithEvents ChartTargetDimensionsArgumentsBarItem1 As DevExpress.DashboardWin.Bars.ChartTargetDimensionsArgumentsBarItem
    Friend WithEvents ChartTargetDimensionsSeriesBarItem1 As DevExpress.DashboardWin.Bars.ChartTargetDimensionsSeriesBarItem
    Friend WithEvents ChartTargetDimensionsPointsBarItem1 As DevExpress.DashboardWin.Bars.ChartTargetDimensionsPointsBarItem
    Friend WithEvents ChartRotateBarItem1 As DevExpress.DashboardWin.Bars.ChartRotateBarItem
    Friend WithEvents ChartXAxisSettingsBarItem1 As DevExpress.DashboardWin.Bars.ChartXAxisSettingsBarItem
    Friend WithEvents ChartYAxisSettingsBarItem1 As DevExpress.DashboardWin.Bars.ChartYAxisSettingsBarItem
    Friend WithEvents ChartShowLegendBarItem1 As DevExpress.DashboardWin.Bars.ChartShowLegendBarItem
    Friend WithEvents UseGlobalColorsBarItem1 As DevExpress.DashboardWin.Bars.UseGlobalColorsBarItem
    Friend WithEvents UseLocalColorsBarItem1 As DevExpress.DashboardWin.Bars.UseLocalColorsBarItem
    Friend WithEvents EditActualColorsBarItem1 As DevExpress.DashboardWin.Bars.EditActualColorsBarItem
    Friend WithEvents ScatterChartRotateBarItem1 As DevExpress.DashboardWin.Bars.ScatterChartRotateBarItem
    Friend WithEvents ScatterChartXAxisSettingsBarItem1 As DevExpress.DashboardWin.Bars.ScatterChartXAxisSettingsBarItem
    Friend WithEvents ScatterChartYAxisSettingsBarItem1 As DevExpress.DashboardWin.Bars.ScatterChartYAxisSettingsBarItem
    Friend WithEvents ScatterChartPointLabelOptionsBarItem1 As DevExpress.DashboardWin.Bars.ScatterChartPointLabelOptionsBarItem
    Friend WithEvents ScatterChartShowLegendBarItem1 As DevExpress.DashboardWin.Bars.ScatterChartShowLegendBarItem
    Friend WithEvents PieTargetDimensionsArgumentsBarItem1 As DevExpress.DashboardWin.Bars.PieTargetDimensionsArgumentsBarItem
    Friend WithEvents PieTargetDimensionsSeriesBarItem1 As DevExpress.DashboardWin.Bars.PieTargetDimensionsSeriesBarItem
    Friend WithEvents PieTargetDimensionsPointsBarItem1 As DevExpress.DashboardWin.Bars.PieTargetDimensionsPointsBarItem
    Friend WithEvents ContentAutoArrangeBarItem1 As DevExpress.DashboardWin.Bars.ContentAutoArrangeBarItem
    Friend WithEvents ContentArrangeInColumnsBarItem1 As DevExpress.DashboardWin.Bars.ContentArrangeInColumnsBarItem
    Friend WithEvents ContentArrangeInRowsBarItem1 As DevExpress.DashboardWin.Bars.ContentArrangeInRowsBarItem
    Friend WithEvents ContentArrangementCountBarItem1 As DevExpress.DashboardWin.Bars.ContentArrangementCountBarItem
    Friend WithEvents RepositoryItemSpinEdit1 As DevExpress.XtraEditors.Repository.RepositoryItemSpinEdit
    Friend WithEvents PieLabelsDataLabelsBarItem1 As DevExpress.DashboardWin.Bars.PieLabelsDataLabelsBarItem
    Friend WithEvents PieLabelsDataLabelsNoneBarItem1 As DevExpress.DashboardWin.Bars.PieLabelsDataLabelsNoneBarItem
    Friend WithEvents PieLabelsDataLabelArgumentBarItem1 As DevExpress.DashboardWin.Bars.PieLabelsDataLabelArgumentBarItem
    Friend WithEvents PieLabelsDataLabelsValueBarItem1 As DevExpress.DashboardWin.Bars.PieLabelsDataLabelsValueBarItem
    Friend WithEvents PieLabelsDataLabelsArgumentAndValueBarItem1 As DevExpress.DashboardWin.Bars.PieLabelsDataLabelsArgumentAndValueBarItem
    Friend WithEvents PieLabelsDataLabelsPercentBarItem1 As DevExpress.DashboardWin.Bars.PieLabelsDataLabelsPercentBarItem
    Friend WithEvents PieLabelsDataLabelsValueAndPercentBarItem1 As DevExpress.DashboardWin.Bars.PieLabelsDataLabelsValueAndPercentBarItem
    Friend WithEvents PieLabelsDataLabelsArgumentAndPercentBarItem1 As DevExpress.DashboardWin.Bars.PieLabelsDataLabelsArgumentAndPercentBarItem
    Friend WithEvents PieLabelsDataLabelsArgumentValueAndPercentBarItem1 As DevExpress.DashboardWin.Bars.PieLabelsDataLabelsArgumentValueAndPercentBarItem
    Friend WithEvents PieTooltipsBarItem1 As DevExpress.DashboardWin.Bars.PieTooltipsBarItem
    Friend WithEvents PieLabelsTooltipsNoneBarItem1 As DevExpress.DashboardWin.Bars.PieLabelsTooltipsNoneBarItem
    Friend WithEvents PieLabelsTooltipsArgumentBarItem1 As DevExpress.DashboardWin.Bars.PieLabelsTooltipsArgumentBarItem
End Class
