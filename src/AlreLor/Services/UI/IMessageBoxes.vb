Imports System.Windows.Forms

Namespace Services.UI
''' <summary>
''' Passing an empty Header selects the localized default title. ShowConfirmYesNoCancel returns the
''' library's DialogResultEx rather than Windows Forms DialogResult, so callers compare against its
''' members. BeforeMessageBoxShow is a Func(Of Boolean); what its result controls is up to the
''' implementation.
''' </summary>
Public Interface IMessageBoxes
    ''' <summary>
    ''' Indicates if we should suppress the message box. Used in unit testing.
    ''' </summary>
    Property SuppressMessageBoxes As Boolean


    ''' <summary>
    ''' Indicates if we should log the message
    ''' </summary>
    Property LogMessages As Boolean


    ''' <summary>
    ''' Returns a function to be called before executing of message box
    ''' </summary>
    Property BeforeMessageBoxShow As Func(Of Boolean)

    ''' <summary>
    ''' Shows an Error MessageBox
    ''' </summary>
    ''' <param name="ErrorMessage">An error message</param>
    ''' <param name="Header">An optional header. Localized "Error" is applied by default</param>
    Sub ShowError(ByVal ErrorMessage As String, Optional ByVal Header As String = "")
    ''' <summary>
    ''' Shows an Information MessageBox
    ''' </summary>
    ''' <param name="Message">An Infomation message</param>
    ''' <param name="Header">An optional header. Localized "Information" is applied by default</param>
    Sub ShowInfo(ByVal Message As String, Optional ByVal Header As String = "")

    ''' <summary>
    ''' Shows a Warning MessageBox
    ''' </summary>
    ''' <param name="Message">A Warning message</param>
    ''' <param name="Header">An optional header. Localized "Warning" is applied by default</param>
    Sub ShowWarning(ByVal Message As String, Optional ByVal Header As String = "")

    ''' <summary>
    ''' Shows Yes/No confirm. If "Yes" is pressed, returns True, otherwise returns False.
    ''' </summary>
    ''' <param name="Message">A Confirm message</param>
    ''' <param name="Header">An optional header. Localized "Confirm your action" is applied by default</param>
    Function ShowConfirm(ByVal Message As String, Optional ByVal Header As String = "") As Boolean

    ''' <summary>
    ''' Shows Yes, No, Cancel Confirm. If "Yes" is pressed, returns Yes. If "No" is pressed returns No.
    ''' If "Cancel" is pressed, returns Cancel.
    ''' </summary>
    ''' <param name="Message">A Confirm message</param>
    ''' <param name="Header">An optional header. Localized "Confirm your action" is applied by default</param>
    Function ShowConfirmYesNoCancel(ByVal Message As String, Optional ByVal Header As String = "") As DialogResultEx

End Interface
End Namespace
