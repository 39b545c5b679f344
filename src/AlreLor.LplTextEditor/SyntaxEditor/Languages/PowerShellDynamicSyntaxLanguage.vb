' Supplies a dynamic outlining language for PowerShell text in which the member list is the only
' IntelliPrompt feature switched on, and it is used here to offer file path completion. A trigger
' from the language definition reaches OnSyntaxEditorTriggerActivated. That method looks at the
' tokens around the caret and, when it finds an environment variable or plain string token just
' before it, hands that token's text to FilePathISenseCompleter. No outlining nodes come from
' tokens, and the line comment delimiter defaults to the hash sign.
Imports ActiproSoftware.SyntaxEditor
Imports ActiproSoftware.SyntaxEditor.Addons.Dynamic

Namespace SyntaxEditor.Languages

    Public Class PowerShellDynamicSyntaxLanguage
        Inherits DynamicOutliningSyntaxLanguage


        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(key As String, secure As Boolean)
            MyBase.New(key, secure)
        End Sub

        Public Overrides ReadOnly Property IntelliPromptCodeSnippetsSupported As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property IntelliPromptQuickInfoSupported As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property IntelliPromptMemberListSupported As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property IntelliPromptParameterInfoSupported As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Left empty, so token scanning never opens or closes an outlining node and the ByRef
        ''' outputs keep whatever values the caller passed in.
        ''' </summary>
        Public Overrides Sub GetTokenOutliningAction(tokenStream As TokenStream, ByRef outliningKey As String, ByRef tokenAction As OutliningNodeAction)
        End Sub

        Public Overrides Sub ResetLineCommentDelimiter()
            MyBase.LineCommentDelimiter = "#"
        End Sub

        ''' <summary>
        ''' Pairs with ResetLineCommentDelimiter: the delimiter is serialized only when it differs
        ''' from the "#" that a reset restores.
        ''' </summary>
        Public Overrides Function ShouldSerializeLineCommentDelimiter() As Boolean
            Return MyBase.LineCommentDelimiter <> "#"
        End Function

        Protected Overrides Sub OnDocumentAutomaticOutliningComplete(document As Document, e As DocumentModificationEventArgs)
        End Sub

        Protected Overrides Sub OnSyntaxEditorTriggerActivated(syntaxEditor As ActiproSoftware.SyntaxEditor.SyntaxEditor, e As TriggerEventArgs)
            ' Show member list if not already showing
            If Not syntaxEditor.IntelliPrompt.MemberList.Visible Then
                ' Clear member list
                syntaxEditor.IntelliPrompt.MemberList.Clear()
                ' Items are matched against the text typed before the caret rather than the whole
                ' word.
                syntaxEditor.IntelliPrompt.MemberList.MatchBasedOnItemPreText = True

                ' Check trigger
                Dim r As TextStream = syntaxEditor.Document.GetTextStream(syntaxEditor.Caret.Offset)
                If r.Token IsNot Nothing Then
                    Dim t As String = e.Trigger.Key


                    If t = "FilePathTrigger" OrElse t = "FilePathTriggerBack" Then

                        ' IntelliPromptMemberListSupported returns True in this class, so this
                        ' gate can only close in a subclass that overrides it.
                        If Me.IntelliPromptMemberListSupported Then

                            ' The caret token only marks where the path ends, so the stream steps
                            ' back one token. Completion is offered only when that earlier token
                            ' is an environment variable or default string token.
                            Select Case r.Token.Key
                                Case "DocumentEndToken", "LineTerminatorToken", "WhitespaceToken",
                                     "DoubleQuoteStringEndToken", "StringDefaultToken", "SingleQuoteStringEndToken"
                                    If r.ReadTokenReverse() IsNot Nothing Then

                                        If r.Token.Key = "EnvVarToken" OrElse r.Token.Key = "StringDefaultToken" Then
                                            Dim c As FilePathISenseCompleter = New FilePathISenseCompleter(syntaxEditor, r.TokenText, "'"c)
                                            c.Show()
                                        End If

                                    End If
                            End Select

                        End If
                    End If
                End If
            End If
        End Sub
    End Class

End Namespace
