' Contract whose single method receives a saved report's file name.
Namespace Services.Logging
Public Interface IReportFileSaved
    Sub ReportFileSaved(fname As String)
End Interface
End Namespace
