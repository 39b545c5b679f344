' Collapses every row of a DevExpress vertical property grid, then expands a fixed set of
' top-level option rows for one kind of selected object. Each public method passes its own field
' names to ExpandRows, which works on the grid given to the constructor. Rows are looked up by
' field name among the grid's current rows, so a layout affects only the rows that exist when it
' is called.
Imports DevExpress.XtraVerticalGrid

Namespace Global.AlreLor.WinFormsCS

    ''' <summary>
    ''' Row layouts of the property grid per kind of selected object: all rows are collapsed and
    ''' the option groups users change most for that kind are expanded.
    ''' </summary>
    Public Class PropertyGridHelpers

        Private ReadOnly m_Grid As PropertyGridControl

        Public Sub New(grid As PropertyGridControl)
            m_Grid = grid
        End Sub

        ''' <summary>
        ''' Collapsing first stops rows opened by an earlier layout from staying open. A field name
        ''' with no matching row is skipped silently, so a misspelled name here raises no error.
        ''' </summary>
        Private Sub ExpandRows(ParamArray fieldNames As String())
            m_Grid.CollapseAllRows()
            For Each fieldName In fieldNames
                Dim row = m_Grid.GetRowByFieldName(fieldName)
                If row IsNot Nothing Then row.Expanded = True
            Next
        End Sub

        Public Sub SetGridViewPropertiesObject()
            ExpandRows("OptionsView", "OptionsBehavior", "OptionsSelection", "OptionsFind")
        End Sub

        Public Sub SetGridCoulumnPropertiesObject()
            ExpandRows("DisplayFormat", "OptionsColumn", "OptionsFilter", "AppearanceCell")
        End Sub

        Public Sub SetChartControlPropertiesObject()
            ExpandRows("Legend", "Titles", "SeriesTemplate")
        End Sub

        Public Sub SetPivotGridPropertiesObject()
            ExpandRows("OptionsView", "OptionsData", "OptionsBehavior")
        End Sub

        Public Sub SetPivotGridFieldPropertiesObject()
            ExpandRows("Options", "CellFormat", "ValueFormat")
        End Sub

        Public Sub SetTreeMapFlatDataAdapterPropertiesObject()
            ExpandRows("GroupFields", "ValueDataMember", "LabelDataMember")
        End Sub
    End Class

End Namespace
