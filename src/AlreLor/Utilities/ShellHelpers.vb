Namespace Utilities
    ''' <summary>
    ''' Hands a file, folder or link to the desktop. Mono's shell open finds xdg-open but never runs
    ''' it, so on Unix xdg-open is started with the target.
    ''' </summary>
    Public Class ShellHelpers
        Public Shared Sub Open(target As String)
            If Environment.OSVersion.Platform = PlatformID.Unix Then
                Process.Start("xdg-open", """" & target & """")
            Else
                Process.Start(target)
            End If
        End Sub
    End Class
End Namespace
