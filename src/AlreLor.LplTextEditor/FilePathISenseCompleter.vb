Imports System.IO

''' <summary>
''' Fills the member list with the folders and files of the directory typed before the caret, so
''' a path can be completed one name at a time. The typed text may start with the quote character
''' and may use \ or / as separator; a relative path is taken from the current directory.
''' </summary>
Friend Class FilePathISenseCompleter
    Inherits ISenseCompleterBase

    Private ReadOnly _quote As Char
    Private m_Unbinding As Boolean

    Sub New(editor As ActiproSoftware.SyntaxEditor.SyntaxEditor, directoryText As String, quote As Char)
        MyBase.New(editor)
        _quote = quote
        _editor.IntelliPrompt.MemberList.Clear()
        PopulateMemberList(_editor.IntelliPrompt.MemberList, directoryText)
    End Sub

    ''' <summary>
    ''' Characters of a file name besides letters, digits and "_".
    ''' </summary>
    Protected Overrides ReadOnly Property AllowedChars As Char()
        Get
            Return {"."c, "-"c, "$"c, "~"c}
        End Get
    End Property

    Protected Overrides Sub PopulateMemberList(memberList As ActiproSoftware.SyntaxEditor.IntelliPromptMemberList, tokenText As String)
        Dim path As String = If(tokenText, "").Trim().TrimStart(_quote).Trim()
        ' Only the directory part counts: the text after the last separator is the name being typed.
        Dim lastSeparator As Integer = Math.Max(path.LastIndexOf("\"c), path.LastIndexOf("/"c))
        If lastSeparator < 0 Then Return
        Dim directory As String = path.Substring(0, lastSeparator + 1)
        Try
            If Not IO.Directory.Exists(directory) Then Return
            For Each d In IO.Directory.GetDirectories(directory)
                memberList.Add(New ActiproSoftware.SyntaxEditor.IntelliPromptMemberListItem(IO.Path.GetFileName(d), ActiproSoftware.Products.SyntaxEditor.IconResource.DatabaseStores, "Folder " & d))
            Next
            For Each f In IO.Directory.GetFiles(directory)
                memberList.Add(New ActiproSoftware.SyntaxEditor.IntelliPromptMemberListItem(IO.Path.GetFileName(f), ActiproSoftware.Products.SyntaxEditor.IconResource.None, "File " & f))
            Next
        Catch ex As UnauthorizedAccessException
        Catch ex As IOException
        End Try
        memberList.Sorted = True
        memberList.CaseSensitiveMatch = False
    End Sub

    Protected Overrides Sub Unbind()
        ' Closes the member list before the base restores the editor state.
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
