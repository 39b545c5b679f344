' Shared utility methods for the application. They look up embedded resources, report saved files
' to the registered IReportFileSaved service, and refresh the EvtxECmd map files. The refresh
' downloads the GitHub archive, extracts only the maps folder into the configured maps folder, and
' then removes the archive.
Imports AlreLor.Services

Public Class Helpers

    ''' <summary>
    ''' A private constructor prevents instances, since every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function GetResourceStream(EmbededResourcefileName As String) As System.IO.Stream
        ' The resource is looked up in the caller's assembly, with the root namespace added as a
        ' prefix, e.g. "Maps.txt" becomes "AlreLor.EventLogObserver.Maps.txt".
        Dim str As System.IO.Stream = Reflection.Assembly.GetCallingAssembly.GetManifestResourceStream("AlreLor.EventLogObserver." & EmbededResourcefileName)
        ' GetManifestResourceStream returns Nothing for an unknown name, so the missing name is
        ' raised as an exception instead.
        If (str Is Nothing) Then
            Throw New System.Resources.MissingManifestResourceException("Missing resource file for AlreLor.EventLogObserver: " & EmbededResourcefileName)
        End If
        ' The stream is rewound so the caller always reads from the first byte.
        str.Seek(0, System.IO.SeekOrigin.Begin)
        Return str
    End Function

    Public Shared Sub ReportFileSavedSucesffuliy(fname As String)
        If (fname.IndexOf("\Temp\") < 0) Then
            ServiceProviders.Instance.GetProvider(Of AlreLor.Services.Logging.IReportFileSaved).ReportFileSaved(fname)
        End If
    End Sub

    Public Shared Sub BackupImportantData(bCheckFileChanges As Boolean)

    End Sub

    ''' <summary>
    ''' Downloads the EvtxECmd repository archive, extracts its map files flat into the maps folder
    ''' and deletes the archive. A download or extraction error propagates to the caller.
    ''' </summary>
    Public Shared Sub UpdateEvtxECmdMapsFromGitRepository()
        CommonServiceProviders.Logger.Info("Updating EvtxECmd maps from GitHub: " & "https://github.com/EricZimmerman/evtx/archive/master.zip")
        Dim fullPath As String
        Dim rel_MapsFold As String = MyAppSettings.Options.EvtxECmdMapsFolder
        ' A relative maps folder is resolved against the user documents folder, so "Maps" becomes
        ' "<UserDocs>\Maps". GetFullPath then normalizes the result.
        If IO.Path.IsPathRooted(rel_MapsFold) Then
            fullPath = rel_MapsFold
        Else
            fullPath = IO.Path.Combine(CommonServiceProviders.AppContext.UserDocsFolder, rel_MapsFold)
        End If
        fullPath = IO.Path.GetFullPath(fullPath)
        If Not IO.Directory.Exists(fullPath) Then
            IO.Directory.CreateDirectory(fullPath)
        End If

        ' In GitHub's master.zip, every entry sits under "evtx-master/", so only entries inside
        ' its maps folder are extracted.
        Dim mapMastersInZip As String = "evtx-master/evtx/maps/"
        Dim mapZipArchive As String = IO.Path.Combine(fullPath, "EvtxECmdMasterMaps.zip")
        ' Any archive left over from an earlier run is deleted before downloading over it.
        If IO.File.Exists(mapZipArchive) Then
            IO.File.Delete(mapZipArchive)
        End If

        Using webClient As New System.Net.WebClient()
            ' These ServicePointManager settings are process-wide, so TLS 1.2 is enforced for
            ' every later request in the process, not just this download.
            System.Net.ServicePointManager.Expect100Continue = True
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
            webClient.DownloadFile("https://github.com/EricZimmerman/evtx/archive/master.zip", mapZipArchive)
        End Using

        Using archive = SharpCompress.Archives.Zip.ZipArchive.Open(mapZipArchive,
                                                               New SharpCompress.Readers.ReaderOptions() With {.LeaveStreamOpen = False})
            For Each entry In archive.Entries
                If Not entry.IsDirectory AndAlso
                   entry.Key.StartsWith(mapMastersInZip, StringComparison.OrdinalIgnoreCase) Then
                    Using stream = entry.OpenEntryStream
                        ' GetFileName drops the archive path, so all maps land directly in the
                        ' folder. File.Create overwrites an existing map with the same name.
                        Using writer = IO.File.Create(IO.Path.Combine(fullPath, IO.Path.GetFileName(entry.Key)))
                            stream.CopyTo(writer)
                        End Using
                    End Using
                End If
            Next
        End Using
        ' The downloaded archive is removed once extraction succeeds, leaving only the map files.
        If IO.File.Exists(mapZipArchive) Then
            IO.File.Delete(mapZipArchive)
        End If
        CommonServiceProviders.Logger.Info("EvtxECmd maps downloaded to this local folder: " & fullPath)
    End Sub
End Class
