''' <summary>
''' Format string for plugin error messages, with the error text at {0}.
''' </summary>
Public Class Settings

  Public Const ExceptionMessage As String = "Log Parser Plugin Error: {0}"
End Class
