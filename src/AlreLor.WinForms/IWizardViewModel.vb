' Wizard view model contract: checks paired with back, next and close actions, plus the current
' DevExpress wizard page.
Imports DevExpress.XtraWizard
Public Interface IWizardViewModel

    Sub PageCompleted()

    Function CanPrev() As Boolean

    Sub Prev()

    Function CanNext() As Boolean

    Sub [Next]()

    ReadOnly Property CurrentPage As BaseWizardPage

    Function CanClose() As Boolean

    Sub Close(isClosing As Boolean)

End Interface
