' Each member takes the value of the matching WinForms MessageBoxButtons member, so casting
' between the two enums keeps its meaning.
Imports System.Windows.Forms
Imports System.Diagnostics.CodeAnalysis

Namespace Services.UI
Public Enum MessageBoxButtonsEx
    OK = MessageBoxButtons.OK
    OKCancel = MessageBoxButtons.OKCancel
    AbortRetryIgnore = MessageBoxButtons.AbortRetryIgnore
    YesNoCancel = MessageBoxButtons.YesNoCancel
    YesNo = MessageBoxButtons.YesNo
    RetryCancel = MessageBoxButtons.RetryCancel
End Enum
End Namespace
