' Mirrors the WinForms dialog enumerations and funnels every message helper into ShowMessage.
' ShowMessage logs the message by severity and then decides whether the subclass's Show is reached
' at all. Each helper supplies its own default caption for an empty Header and the answer to give
' when nothing is displayed. A subclass only has to implement Show, while overriding ShowMessage
' changes logging and suppression for every helper at once.
Imports System.Windows.Forms

Namespace Services.UI
''' <summary>
''' Each member equals its DialogResult value.
''' </summary>
Public Enum DialogResultEx
    ''' <summary>
    ''' Because the values match, a Show implementation can cast a DialogResult straight to
    ''' DialogResultEx without a mapping table.
    ''' </summary>
    None = DialogResult.None
    OK = DialogResult.OK
    Cancel = DialogResult.Cancel
    Abort = DialogResult.Abort
    Retry = DialogResult.Retry
    Ignore = DialogResult.Ignore
    Yes = DialogResult.Yes
    No = DialogResult.No
End Enum

''' <summary>
''' Each member equals its MessageBoxIcon value.
''' </summary>
Public Enum MessageBoxIconEx
    ''' <summary>
    ''' WinForms aliases such as Hand, Exclamation and Asterisk share values with members listed
    ''' here, so they cast to those members.
    ''' </summary>
    None = MessageBoxIcon.None
    [Error] = MessageBoxIcon.Error
    Question = MessageBoxIcon.Question
    Warning = MessageBoxIcon.Warning
    Information = MessageBoxIcon.Information
End Enum

''' <summary>
''' IMessageBoxes over one Show method. Messages are logged while LogMessages is set; nothing is
''' shown while SuppressMessageBoxes is set or BeforeMessageBoxShow returns False, and then the
''' confirmations answer as if the first button was pressed.
''' </summary>
Public MustInherit Class MessageBoxesBase
    Implements IMessageBoxes

    Public Property SuppressMessageBoxes As Boolean Implements IMessageBoxes.SuppressMessageBoxes
    Public Property LogMessages As Boolean = True Implements IMessageBoxes.LogMessages
    ''' <summary>
    ''' Called once per message, and only when SuppressMessageBoxes is off.
    ''' </summary>
    Public Property BeforeMessageBoxShow As Func(Of Boolean) Implements IMessageBoxes.BeforeMessageBoxShow

    Public MustOverride Function Show(Message As String, Caption As String, Buttons As MessageBoxButtonsEx, Icon As MessageBoxIconEx) As DialogResultEx

    Protected Overridable Function ShowMessage(Message As String, Caption As String, Buttons As MessageBoxButtonsEx, Icon As MessageBoxIconEx, suppressedResult As DialogResultEx) As DialogResultEx
        ' Logging comes first, so suppressed and declined messages are still logged; with no
        ' logger, logging is simply skipped.
        If LogMessages Then
            Dim text = $"{Caption}: {Message}"
            ' Error and Warning icons log at their own level; Question, Information and None all
            ' log as Info, e.g. "Confirm your action: Delete?".
            Select Case Icon
                Case MessageBoxIconEx.Error
                    CommonServiceProviders.Logger?.Error(text, Nothing)
                Case MessageBoxIconEx.Warning
                    CommonServiceProviders.Logger?.Warning(text, Nothing)
                Case Else
                    CommonServiceProviders.Logger?.Info(text, Nothing)
            End Select
        End If
        If SuppressMessageBoxes Then Return suppressedResult
        If BeforeMessageBoxShow IsNot Nothing AndAlso Not BeforeMessageBoxShow.Invoke() Then Return suppressedResult
        Return Show(Message, Caption, Buttons, Icon)
    End Function

    Public Overridable Sub ShowError(ErrorMessage As String, Optional Header As String = "") Implements IMessageBoxes.ShowError
        ' The dialog's answer is discarded, since a notice only has to be seen.
        ShowMessage(ErrorMessage, If(String.IsNullOrEmpty(Header), "Error", Header), MessageBoxButtonsEx.OK, MessageBoxIconEx.Error, DialogResultEx.OK)
    End Sub

    Public Overridable Sub ShowInfo(Message As String, Optional Header As String = "") Implements IMessageBoxes.ShowInfo
        ShowMessage(Message, If(String.IsNullOrEmpty(Header), "Information", Header), MessageBoxButtonsEx.OK, MessageBoxIconEx.Information, DialogResultEx.OK)
    End Sub

    Public Overridable Sub ShowWarning(Message As String, Optional Header As String = "") Implements IMessageBoxes.ShowWarning
        ShowMessage(Message, If(String.IsNullOrEmpty(Header), "Warning", Header), MessageBoxButtonsEx.OK, MessageBoxIconEx.Warning, DialogResultEx.OK)
    End Sub

    Public Overridable Function ShowConfirm(Message As String, Optional Header As String = "") As Boolean Implements IMessageBoxes.ShowConfirm
        ' Any answer but Yes gives False, while a suppressed or declined box counts as Yes and
        ' gives True.
        Return ShowMessage(Message, If(String.IsNullOrEmpty(Header), "Confirm your action", Header), MessageBoxButtonsEx.YesNo, MessageBoxIconEx.Question, DialogResultEx.Yes) = DialogResultEx.Yes
    End Function

    Public Overridable Function ShowConfirmYesNoCancel(Message As String, Optional Header As String = "") As DialogResultEx Implements IMessageBoxes.ShowConfirmYesNoCancel
        ' Cancel is passed on as DialogResultEx.Cancel, so callers must tell it apart from No;
        ' when nothing is shown the answer is Yes.
        Return ShowMessage(Message, If(String.IsNullOrEmpty(Header), "Confirm your action", Header), MessageBoxButtonsEx.YesNoCancel, MessageBoxIconEx.Question, DialogResultEx.Yes)
    End Function
End Class
End Namespace
