Imports System.IO
Imports System.Threading

Namespace WinHelpers

    ''' <summary>
    ''' Clipboard access from any thread: the clipboard needs an STA thread, so calls from other
    ''' threads run on a short-lived STA thread.
    ''' </summary>
    Public NotInheritable Class ClipboardThreadSafe
        Private Sub New()
        End Sub

        Private Shared Sub RunSta(action As Action)
            If Thread.CurrentThread.GetApartmentState() = ApartmentState.STA Then
                action()
            Else
                Dim err As Exception = Nothing
                Dim t As New Thread(Sub()
                                        Try
                                            action()
                                        Catch ex As Exception
                                            err = ex
                                        End Try
                                    End Sub)
                t.SetApartmentState(ApartmentState.STA)
                t.Start()
                t.Join()
                If err IsNot Nothing Then Throw err
            End If
        End Sub

        ''' <summary>
        ''' An empty text clears the clipboard (the clipboard takes no empty string).
        ''' </summary>
        Public Shared Sub SetText(text As String)
            RunSta(Sub()
                       If String.IsNullOrEmpty(text) Then
                           Clipboard.Clear()
                       Else
                           Clipboard.SetText(text)
                       End If
                   End Sub)
        End Sub

        Public Shared Function GetText() As String
            Dim result As String = Nothing
            RunSta(Sub() result = If(Clipboard.ContainsText(), Clipboard.GetText(), ""))
            Return result
        End Function
    End Class

    ''' <summary>
    ''' Hands text and paths to the desktop's programs: the text editor and the file manager.
    ''' </summary>
    Public NotInheritable Class ExternalWinPrograms
        Private Sub New()
        End Sub

        Private Shared ReadOnly Property IsWindows As Boolean
            Get
                Return Environment.OSVersion.Platform = PlatformID.Win32NT
            End Get
        End Property

        ''' <summary>
        ''' Writes the text to a temp .txt file and opens it in Notepad (on Windows) or in the
        ''' program the desktop opens text files with; without one, in the built-in editor.
        ''' </summary>
        Public Shared Sub ShowInNotepad(text As String)
            Dim fname As String = Path.Combine(Path.GetTempPath(), "Text_" & Date.Now.ToString("yyyyMMdd_HHmmss_fff") & ".txt")
            File.WriteAllText(fname, text)
            Try
                If IsWindows Then
                    Process.Start("notepad.exe", """" & fname & """")
                Else
                    AlreLor.Utilities.ShellHelpers.Open(fname)
                End If
            Catch ex As Exception
                ServiceProviders.Instance.GetProvider(Of AlreLor.Services.UI.ICommonDialogsService)().OpenFileEditor(fname, 0)
            End Try
        End Sub

        ''' <summary>
        ''' Opens the folder of a file (the file selected, on Windows) or the folder itself.
        ''' </summary>
        Public Shared Sub ShowInWinExplorer(fileOrFolderPath As String)
            If IsWindows Then
                If File.Exists(fileOrFolderPath) Then
                    Process.Start("explorer.exe", "/select,""" & fileOrFolderPath & """")
                Else
                    Process.Start("explorer.exe", """" & fileOrFolderPath & """")
                End If
            Else
                AlreLor.Utilities.ShellHelpers.Open(If(File.Exists(fileOrFolderPath), Path.GetDirectoryName(Path.GetFullPath(fileOrFolderPath)), fileOrFolderPath))
            End If
        End Sub
    End Class

End Namespace
