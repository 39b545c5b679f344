Imports DevExpress.Data.Filtering

Namespace CalculatedFieldEditor.CustomFunctions

    ''' <summary>
    ''' Registers the program's custom functions for calculated fields and filter expressions.
    ''' </summary>
    Public NotInheritable Class Helpers
        Private Sub New()
        End Sub

        Public Shared Sub RegisterAllOperators()
            CriteriaOperator.RegisterCustomFunction(New XmlToKeyValuePairsOperator())
        End Sub
    End Class

End Namespace
