' Fills the editor's IntelliPrompt member list with completion items for the document's SQL-like
' language, read from that language's completion table. The base constructor must run first: it
' hooks editor events, takes over the list's Tag, records the caret start and installs this
' class's allowed characters. Only after that is the list filled. Unbind aborts the list, then
' lets the base class restore that saved state.
Option Strict On
Imports AlreLor.LplTextEditor.SyntaxEditor.Languages

Friend Class LogParserCommandsISenseCompleter
    Inherits ISenseCompleterBase

    Private m_Language As SqlLikeDynamicSyntaxLanguageBase
    Private m_Unbinding As Boolean
    Private Shared _memberListImages As ImageList = ActiproSoftware.SyntaxEditor.SyntaxEditor.ReflectionImageList

    Sub New(editor As ActiproSoftware.SyntaxEditor.SyntaxEditor, startCompleteText As String)
        MyBase.New(editor)
        ' Item icons index into this image list by the number GetIconType returns.
        _editor.IntelliPrompt.MemberList.ImageList = _memberListImages
        _editor.IntelliPrompt.MemberList.Sorted = False ' will be sorted on fill by tab key.
        ' The cast throws if the document's language is not a SqlLikeDynamicSyntaxLanguageBase,
        ' and PopulateMemberList depends on this field.
        m_Language = CType(CObj(editor.Document.Language), SqlLikeDynamicSyntaxLanguageBase)
        PopulateMemberList(editor.IntelliPrompt.MemberList, startCompleteText)
    End Sub

    Protected Overrides ReadOnly Property AllowedCharsClass As ActiproSoftware.SyntaxEditor.CharClass
        Get
            ' The class is negated, so every character except space, '(' and ',' extends the typed
            ' word, and typing one of those three ends completion.
            Dim list As New ActiproSoftware.SyntaxEditor.CharClass With {
            .IsNegated = True
        }
            list.Add(" "c)
            list.Add("("c)
            list.Add(","c)
            Return list
        End Get
    End Property

    Protected Overrides Sub PopulateMemberList(memberList As ActiproSoftware.SyntaxEditor.IntelliPromptMemberList, tokenText As String)
        Try
            Dim ci As ActiproSoftware.SyntaxEditor.IntelliPromptMemberListItem
            Dim lctable As DataTable = m_Language.CodeComletionTable
            For Each r As DataRow In lctable.Rows
                Dim kwtype As String = r.Item(0).ToString.Trim.ToLower ' first column is allways kwyword type
                Dim keyword As String = r.Item(1).ToString ' second keyword text. it is at position 1.
                ' A DBNull Exclude value counts as not excluded, and rows marked excluded get no
                ' list item.
                Dim exclude As Boolean = If(IsDBNull(r.Item("Exclude")), False, CType(r.Item("Exclude"), Boolean))
                If exclude = False Then ' this not to exclude commands, exclude relatedtable

                    ' Letter case follows the token type: a Keyword row with text " from " becomes
                    ' "FROM", operators and regular functions are lowercased, and any other type
                    ' is only trimmed.
                    Select Case SqlLikeDynamicSyntaxLanguageBase.GetTokenTypeEnum(kwtype)
                        Case SqlLikeDynamicSyntaxLanguageBase.TokenTypeEnum.Keyword, SqlLikeDynamicSyntaxLanguageBase.TokenTypeEnum.AgregateFunction
                            keyword = keyword.Trim.ToUpper

                        Case SqlLikeDynamicSyntaxLanguageBase.TokenTypeEnum.ExpressionOrOperator, SqlLikeDynamicSyntaxLanguageBase.TokenTypeEnum.RegularFunction
                            keyword = keyword.Trim.ToLower
                        Case Else 'custom field names
                            keyword = keyword.Trim
                    End Select

                    Dim iconType As Integer = CInt(SqlLikeDynamicSyntaxLanguageBase.GetIconType(kwtype))
                    Dim tooltip = SqlLikeDynamicSyntaxLanguageBase.GetKeywordTooltip(r, -1)

                    ci = New ActiproSoftware.SyntaxEditor.IntelliPromptMemberListItem(keyword, iconType)
                    ci.Description = tooltip
                    memberList.Add(ci)
                End If
            Next
            ' Sorting is switched on only after every item is added, and matching ignores case, so
            ' a lowercase prefix still matches uppercase keywords.
            memberList.Sorted = True
            memberList.CaseSensitiveMatch = False
            memberList.HideOnParentFormDeactivate = True
        Catch ex As Exception
            ' Failures are swallowed: the list keeps whatever items were added before the error,
            ' and the sort and match settings above are skipped.
            If System.Diagnostics.Debugger.IsAttached Then
                MsgBox("ERROR ONLY IF DEBUGER ATTACHED: " & ex.ToString())
            End If
        End Try
    End Sub

    Protected Overrides Sub Unbind()
        ' Guards against re-entry, for example from the list-closed handler the base class hooks,
        ' which itself calls Unbind.
        If m_Unbinding Then Return
        m_Unbinding = True
        Try
            _editor.IntelliPrompt.MemberList.Abort()
            MyBase.Unbind()
        Finally
            m_Unbinding = False
        End Try
    End Sub
End Class
