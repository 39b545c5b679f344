' Three data states used by the pivot grid OLAP browser.
Namespace PivotGridOlapBrowser
    Public Enum DataState
        ''' <summary>
        ''' First member, so it is zero and the value an unset DataState holds.
        ''' </summary>
        [Default]
        SingleColumn
        SingleRow
    End Enum
End Namespace
