' Saves and loads dashboard packages as zip archives through SharpZipLib. CreateFile collects the
' Excel data-source files when the IncludeDataFiles flag is set. It then writes metadata.xml, one
' dashboards/N.xml entry per dashboard and one data/ entry per file, and WriteEntry buffers each
' entry in memory. OpenFile reads metadata.xml first, then walks every entry, loading dashboards
' and extracting data files into a fresh temporary folder; ReadEntry turns a missing or rejected
' password into WrongPasswordException. MetaDataToXml and MetaDataFromXml carry the application
' name, version, creation time and option flags; DataFiles on open is rebuilt from the data/
' entries rather than from the metadata list.
Imports System.IO
Imports System.Xml.Linq
Imports DevExpress.DashboardCommon
Imports ICSharpCode.SharpZipLib.Zip

Namespace Global.EventLogObserverCommon

    ''' <summary>
    ''' The .EventLogObserver package: a zip holding the dashboard layouts (dashboards/N.xml), the
    ''' packed data files (data/name) and the package options (metadata.xml). With a password every
    ''' entry is AES-256 encrypted; opening it with a wrong or missing password raises
    ''' DevExpress.Compression.WrongPasswordException.
    ''' </summary>
    Public Class EventLogObserverFile

        Private Const MetaDataEntry As String = "metadata.xml"
        ''' <summary>
        ''' Folder prefixes for entry names. OpenFile matches them ignoring case, while metadata.xml
        ''' is looked up by its exact name.
        ''' </summary>
        Private Const DashboardsFolder As String = "dashboards/"
        Private Const DataFolder As String = "data/"

        ''' <summary>
        ''' Options chosen when the package is saved. The password is never written into the
        ''' package; after an open it holds the password the package was opened with.
        ''' </summary>
        Public Class DbFileOptions

            <Flags()>
            Public Enum DbFileOptionsFlags As Long
                ''' <summary>
                ''' Flags holds a combination of these values as a Long, and CreateFile tests this
                ''' bit with And.
                ''' </summary>
                <AlreLor.Utilities.EnumDescriptionAttribute("Include data files (Excel, CSV, ...) in the package")> IncludeDataFiles = 1
            End Enum

            Public Property Flags As Long = 0
            Public Property Password As String = ""

        End Class

        Public Class FileMetaData
            Public Property Options As New DbFileOptions
            Public Property ApplicationName As String = ""
            Public Property ApplicationVersion As String = ""
            ''' <summary>
            ''' Defaults to the moment the object is built. MetaDataFromXml keeps that default when
            ''' the stored Created value doesn't parse.
            ''' </summary>
            Public Property Created As Date = Date.Now
        End Class

        ''' <summary>The package file this object was opened from or saved to.</summary>
        Public Property Path As String = Nothing
        ''' <summary>
        ''' Index i is written as dashboards/(i+1).xml, so three dashboards give 1.xml, 2.xml and
        ''' 3.xml.
        ''' </summary>
        Public Property DashboardObjects As Dashboard() = New Dashboard() {}
        ''' <summary>Paths of the packed data files, extracted to a temporary folder on open.</summary>
        Public Property DataFiles As String() = New String() {}
        ''' <summary>
        ''' Nothing until CreateFile or OpenFile fills it.
        ''' </summary>
        Public Property MetaData As FileMetaData = Nothing

        ''' <summary>
        ''' Writes the dashboards into a new package at path. With the IncludeDataFiles flag the
        ''' files the Excel data sources read are packed too.
        ''' </summary>
        Public Sub CreateFile(path As String, opts As DbFileOptions)
            ' A Nothing options object means no flags and no password, so nothing is encrypted and
            ' no data files are packed.
            If opts Is Nothing Then opts = New DbFileOptions
            ' AppContext may be Nothing, which leaves both names Nothing; MetaDataToXml then
            ' writes them as empty strings.
            Dim md As New FileMetaData With {
                .Options = opts,
                .ApplicationName = AlreLor.CommonServiceProviders.AppContext?.ApplicationName,
                .ApplicationVersion = AlreLor.CommonServiceProviders.AppContext?.ApplicationVersion}

            Dim dataFiles As New List(Of String)
            If (opts.Flags And DbFileOptions.DbFileOptionsFlags.IncludeDataFiles) <> 0 Then
                For Each db In DashboardObjects
                    For Each ds In db.DataSources
                        Dim xls = TryCast(ds, DashboardExcelDataSource)
                        ' Only Excel sources whose file exists at save time are packed. Contains
                        ' compares whole path strings, so a path used by several dashboards is
                        ' packed once.
                        If xls IsNot Nothing AndAlso Not String.IsNullOrEmpty(xls.FileName) AndAlso File.Exists(xls.FileName) AndAlso Not dataFiles.Contains(xls.FileName) Then
                            dataFiles.Add(xls.FileName)
                        End If
                    Next
                Next
            End If

            ' File.Create replaces any existing file at path, and disposing the ZipOutputStream
            ' finishes the archive.
            Using fs = File.Create(path), zip As New ZipOutputStream(fs)
                ' The password is set before the first entry, so it applies to every entry written
                ' after it.
                If Not String.IsNullOrEmpty(opts.Password) Then zip.Password = opts.Password
                ' metadata.xml goes first; OpenFile reads it before anything else and rejects
                ' archives without it.
                WriteEntry(zip, MetaDataEntry, opts, Sub(s) MetaDataToXml(md, dataFiles).Save(s))
                For i As Integer = 0 To DashboardObjects.Length - 1
                    Dim db = DashboardObjects(i)
                    WriteEntry(zip, DashboardsFolder & (i + 1).ToString() & ".xml", opts, Sub(s) db.SaveToXml(s))
                Next
                For Each f In dataFiles
                    ' A per-iteration copy for the lambda. The entry name keeps only the file
                    ' name, so a file at C:\Logs\jan.xlsx becomes data/jan.xlsx.
                    Dim src = f
                    WriteEntry(zip, DataFolder & IO.Path.GetFileName(src), opts, Sub(s)
                                                                                        Using rd = File.OpenRead(src)
                                                                                            rd.CopyTo(s)
                                                                                        End Using
                                                                                    End Sub)
                Next
            End Using

            ' Path, MetaData and DataFiles change only after the archive closes without error, so
            ' a failed write leaves them as they were.
            Me.Path = path
            Me.MetaData = md
            Me.DataFiles = dataFiles.ToArray()
        End Sub

        ''' <summary>
        ''' The callback writes into a MemoryStream that is then copied into the open entry, so each
        ''' entry's whole content is held in memory once. CloseEntry ends it before the next
        ''' PutNextEntry.
        ''' </summary>
        Private Shared Sub WriteEntry(zip As ZipOutputStream, name As String, opts As DbFileOptions, write As Action(Of Stream))
            Dim entry As New ZipEntry(name) With {.DateTime = Date.Now}
            ' A non-empty password gives each entry AES with a 256-bit key; without one the entry
            ' is stored unencrypted.
            If Not String.IsNullOrEmpty(opts.Password) Then entry.AESKeySize = 256
            zip.PutNextEntry(entry)
            Using ms As New MemoryStream()
                write(ms)
                ms.Position = 0
                ms.CopyTo(zip)
            End Using
            zip.CloseEntry()
        End Sub

        ''' <summary>
        ''' Reads a package. An encrypted package opened with no password or a wrong one raises
        ''' WrongPasswordException, so callers can ask for the password and try again.
        ''' </summary>
        Public Shared Function OpenFile(path As String, password As String) As EventLogObserverFile
            ' Path is set up front; DashboardObjects and DataFiles are filled only after the whole
            ' archive has been read.
            Dim result As New EventLogObserverFile With {.Path = path}
            Dim dashboards As New List(Of Dashboard)
            Dim dataFiles As New List(Of String)

            Using zf As New ZipFile(path)
                ' An empty password is not set, so encrypted entries then fail in ReadEntry.
                If Not String.IsNullOrEmpty(password) Then zf.Password = password

                Dim mdEntry = zf.GetEntry(MetaDataEntry)
                ' An archive without metadata.xml is rejected before any dashboard is read.
                If mdEntry Is Nothing Then Throw New InvalidDataException($"'{path}' is not an Event Log Observer package.")
                result.MetaData = MetaDataFromXml(XDocument.Load(ReadEntry(zf, mdEntry, password)))
                ' Stored so a later save can start from the same password; Nothing becomes an
                ' empty string.
                result.MetaData.Options.Password = If(password, "")

                Dim extractFolder As String = Nothing
                ' Entries are handled in the order the archive lists them. metadata.xml and names
                ' outside both folders are skipped.
                For Each entry As ZipEntry In zf
                    If Not entry.IsFile Then Continue For
                    If entry.Name.StartsWith(DashboardsFolder, StringComparison.OrdinalIgnoreCase) Then
                        Dim db As New Dashboard()
                        db.LoadFromXml(ReadEntry(zf, entry, password))
                        dashboards.Add(db)
                    ElseIf entry.Name.StartsWith(DataFolder, StringComparison.OrdinalIgnoreCase) Then
                        If extractFolder Is Nothing Then
                            ' The folder is made only when the first data entry appears. Each open
                            ' gets a new one, named by a GUID as 32 hex digits, so extracts from
                            ' separate opens never share a folder.
                            extractFolder = IO.Path.Combine(IO.Path.GetTempPath(), "EventLogObserver", Guid.NewGuid().ToString("N"))
                            Directory.CreateDirectory(extractFolder)
                        End If
                        ' Only the entry's file name is kept; File.Create overwrites an earlier
                        ' extract with the same name.
                        Dim target = IO.Path.Combine(extractFolder, IO.Path.GetFileName(entry.Name))
                        Using src = ReadEntry(zf, entry, password), dst = File.Create(target)
                            src.CopyTo(dst)
                        End Using
                        dataFiles.Add(target)
                    End If
                Next
            End Using

            result.DashboardObjects = dashboards.ToArray()
            result.DataFiles = dataFiles.ToArray()
            Return result
        End Function

        Private Shared Function ReadEntry(zf As ZipFile, entry As ZipEntry, password As String) As Stream
            ' An encrypted entry with no password fails here before any read is tried.
            If entry.IsCrypted AndAlso String.IsNullOrEmpty(password) Then
                Throw New DevExpress.Compression.WrongPasswordException("The file is password protected.")
            End If
            Dim ms As New MemoryStream()
            Try
                Using s = zf.GetInputStream(entry)
                    s.CopyTo(ms)
                End Using
            Catch ex As ZipException When entry.IsCrypted
                Throw New DevExpress.Compression.WrongPasswordException("Wrong password.", ex)
            End Try
            ' Rewound so the caller reads from the start; the caller receives the stream.
            ms.Position = 0
            Return ms
        End Function

        Private Shared Function MetaDataToXml(md As FileMetaData, dataFiles As List(Of String)) As XDocument
            ' Created uses the round-trip "o" format so MetaDataFromXml can parse it back with
            ' RoundtripKind. DataFiles records file names only.
            Return New XDocument(New XElement("EventLogObserverPackage",
                                              New XAttribute("ApplicationName", If(md.ApplicationName, "")),
                                              New XAttribute("ApplicationVersion", If(md.ApplicationVersion, "")),
                                              New XAttribute("Created", md.Created.ToString("o")),
                                              New XElement("Options", New XAttribute("Flags", md.Options.Flags)),
                                              New XElement("DataFiles", dataFiles.Select(Function(f) New XElement("DataFile", IO.Path.GetFileName(f))))))
        End Function

        Private Shared Function MetaDataFromXml(doc As XDocument) As FileMetaData
            Dim root = doc.Root
            ' CStr on a missing attribute gives Nothing.
            Dim md As New FileMetaData With {
                .ApplicationName = CStr(root.Attribute("ApplicationName")),
                .ApplicationVersion = CStr(root.Attribute("ApplicationVersion"))}
            Dim created As Date
            ' A missing or unparsable Created keeps the Date.Now set when md was built.
            If Date.TryParse(CStr(root.Attribute("Created")), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind, created) Then md.Created = created
            Dim flags As Long
            ' A missing Options element or Flags attribute leaves Flags at 0.
            If Long.TryParse(CStr(root.Element("Options")?.Attribute("Flags")), flags) Then md.Options.Flags = flags
            Return md
        End Function

    End Class

End Namespace
