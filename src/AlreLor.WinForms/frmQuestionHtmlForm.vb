' Turns a small HTML-like string into the text of a LinkLabel with clickable ranges, then asks Yes
' or No. SetHtml rewrites line breaks, cuts the text around each link match, strips and decodes
' the rest, and records each link's start and length in the resulting plain text. LinkClicked
' hands the stored target to HelpersUI.HandleHyperLink. ShowQuestionDialog builds, fills, shows
' and disposes the form in one call.
Imports System.Text.RegularExpressions
Imports DevExpress.XtraEditors

''' <summary>
''' A Yes/No question whose text may hold links written as &lt;href=target&gt;text&lt;/href&gt;
''' (or &lt;a href='target'&gt;text&lt;/a&gt;); a click on a link opens its target through
''' HelpersUI.HandleHyperLink (for example opendocument:Latest.EULA.rtf).
''' </summary>
Public Class frmQuestionHtmlForm
    Inherits XtraForm

    ''' <summary>
    ''' The optional "a" and either closing tag accept both link forms. The target stops at a quote
    ''' or "&gt;", and the lazy text stops at the first closing tag, so links cannot nest.
    ''' </summary>
    Private Shared ReadOnly m_LinkRegex As New Regex("<a?\s*href\s*=\s*['""]?(?<target>[^'"">]+)['""]?\s*>(?<text>.*?)</(a|href)>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

    Friend WithEvents lblQuestion As LinkLabel
    Friend WithEvents btnYes As SimpleButton
    Friend WithEvents btnNo As SimpleButton

    Public Sub New()
        lblQuestion = New LinkLabel() With {.Location = New Point(12, 12), .Size = New Size(456, 180), .Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top Or AnchorStyles.Bottom}
        btnYes = New SimpleButton() With {.Text = "Yes", .DialogResult = DialogResult.Yes, .Location = New Point(312, 204), .Width = 75, .Anchor = AnchorStyles.Right Or AnchorStyles.Bottom}
        btnNo = New SimpleButton() With {.Text = "No", .DialogResult = DialogResult.No, .Location = New Point(393, 204), .Width = 75, .Anchor = AnchorStyles.Right Or AnchorStyles.Bottom}
        Me.ClientSize = New Size(480, 240)
        Me.Controls.AddRange({lblQuestion, btnYes, btnNo})
        Me.AcceptButton = btnYes
        Me.CancelButton = btnNo
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
    End Sub

    ''' <summary>
    ''' Sets the question text: links become clickable parts of the label, other tags are
    ''' dropped and &lt;br&gt; breaks the line.
    ''' </summary>
    Public Sub SetHtml(html As String)
        Dim text As New System.Text.StringBuilder()
        Dim links As New List(Of Tuple(Of Integer, Integer, String))
        Dim last As Integer = 0
        ' Line breaks are replaced before matching, so each becomes two characters of the label
        ' text and later link offsets count them.
        html = Regex.Replace(If(html, ""), "<br\s*/?>", vbCrLf, RegexOptions.IgnoreCase)
        For Each m As Match In m_LinkRegex.Matches(html)
            ' Offsets are measured in the stripped text, not the HTML. For "Read <href=x>the
            ' EULA</href>." the text before the link is "Read " (5 chars), so the link gets start
            ' 5, length 8 and target "x", and the label reads "Read the EULA.".
            text.Append(StripTags(html.Substring(last, m.Index - last)))
            Dim linkText As String = StripTags(m.Groups("text").Value)
            links.Add(Tuple.Create(text.Length, linkText.Length, m.Groups("target").Value))
            text.Append(linkText)
            last = m.Index + m.Length
        Next
        text.Append(StripTags(html.Substring(last)))
        ' Ranges from an earlier call are dropped before the new text is set.
        lblQuestion.Links.Clear()
        lblQuestion.Text = text.ToString()
        For Each l In links
            lblQuestion.Links.Add(l.Item1, l.Item2, l.Item3)
        Next
    End Sub

    Private Shared Function StripTags(s As String) As String
        ' Tags are removed before entities are decoded, so an encoded "&lt;b&gt;" survives as
        ' visible text.
        Return System.Net.WebUtility.HtmlDecode(Regex.Replace(s, "<[^>]*>", ""))
    End Function

    Private Sub lblQuestion_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lblQuestion.LinkClicked
        Try
            ' LinkData holds the target captured by the regex. Any failure opening it goes to the
            ' application's exception handler instead of escaping the click event.
            HelpersUI.HandleHyperLink(CStr(e.Link.LinkData))
        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub

    Public Shared Function ShowQuestionDialog(owner As IWin32Window, html As String, caption As String) As DialogResult
        ' The Using block disposes the form once ShowDialog returns. Escape answers No because
        ' CancelButton is btnNo.
        Using frm As New frmQuestionHtmlForm()
            frm.Text = caption
            frm.SetHtml(html)
            Return frm.ShowDialog(owner)
        End Using
    End Function
End Class
