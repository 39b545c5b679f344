''' <summary>
''' Holds application state as a single string property for the file sharing wizard, which starts
''' out empty.
''' </summary>
Public Class ApplicationState

    Public Property FileSharingWizardPersistantState As String = ""

End Class
