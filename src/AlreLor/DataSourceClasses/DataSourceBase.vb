Imports System.Text

Namespace DataSourceClasses
    ''' <summary>
    ''' A source that runs one command and returns its result (a DataSet for the QueryRunner);
    ''' messages of the last command go to Output.
    ''' </summary>
    Public MustInherit Class DataSourceBase

        Public Sub New()
        End Sub

        Public ReadOnly Property Output As New StringBuilder

        Public MustOverride Function GetData(Command As String) As Object
    End Class
End Namespace
