' Reports a saved file with a confirmation box naming the file, its folder and its extension. If
' the user confirms, the file is opened with its default application through ShellHelpers.
Imports System.IO
Imports AlreLor.CommonServiceProviders
Imports AlreLor.Services.Logging

Namespace Services
    ''' <summary>
    ''' Standard implementation of reporting of successfully saved files. Uses MessageBox for output.
    ''' </summary>
    ''' <seealso cref="IReportFileSaved"/>
    Public Class ReportFileSavedMsgBoxService
        Implements IReportFileSaved

        Public Sub ReportFileSaved(fname As String) Implements IReportFileSaved.ReportFileSaved
            Try
                If MessageBox.ShowConfirm($"File '{Path.GetFileName(fname)}' is saved on this location:{vbCrLf}'{Path.GetDirectoryName(fname)}'.{vbCrLf}" +
                                              $"Would you like to open it using default application associated with that document type ('{Path.GetExtension(fname)}')?", "") Then

                    AlreLor.Utilities.ShellHelpers.Open(fname)
                End If
            Catch ex As Exception
                ' Errors from the dialog or from opening the file are swallowed. They reach
                ' HandleDebugException only when a debugger is attached.
                If Debugger.IsAttached Then
                    ExceptionHandler.HandleDebugException(ex)
                End If
            End Try
        End Sub

    End Class
End Namespace
