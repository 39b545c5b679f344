Namespace SyntaxEditor.Languages

    ''' <summary>
    ''' The query language of the editor, named by AlreLor.LogParserSQL.xml. Its keywords and
    ''' functions come from the LogParserSQL (or GoogleBigQuery) completion table chosen by Language.
    ''' </summary>
    Public Class LogParserSqlDynamicSyntaxLanguage
        Inherits SqlLikeDynamicSyntaxLanguageBase

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(key As String, secure As Boolean)
            MyBase.New(key, secure)
        End Sub

    End Class

End Namespace
