' Lists the files matched by the From pattern, descending into subdirectories as far as Recurse
' allows, and opens each with TagLib, either from disk or through a stream from StreamFactory. It
' turns each file's file-system facts and media properties into one MediaMetaDataRecord.
' OpenInputImplementation sets the error tolerance and hands the lazy GetEntries iterator to
' Items, and the value extractor is bound to the MediaMetaDataRecord type. A file that fails to
' load still yields a record flagged PossiblyCorrupt that carries the exception message, so one
' bad file does not end the enumeration.
Imports System.IO
Imports System.ComponentModel
Imports System.Text
Imports AlreLor.Utilities
Imports AlreLor.InputOutput


Public Class MediaFilesMetaDataInputFormat
    Inherits EnumerableInputContext

    ' This class extracts  metadata  from media files (photo, video, music). 
    ' Libraryes: TagLib.Sharp https://github.com/mono/taglib-sharp


    Private _IgnoreErrors As Boolean = True
    ''' <summary>
    ''' OpenInputImplementation turns this flag into ErrorsToIgonre, giving -1 when true and 0 when
    ''' false.
    ''' </summary>
    <ComponentModel.DefaultValue(True)>
    <Category("4. Error handling")>
    Public Property IgnoreErrors As Boolean
        Get
            Return _IgnoreErrors
        End Get
        Set(ByVal value As Boolean)
            _IgnoreErrors = value
        End Set
    End Property


    Public Overrides Function GetInputTypeCode() As String
        Return "MediaFiles"
    End Function


    Private _Recurse As Integer = -1
    ''' <summary>
    ''' Passed unchanged to UnglobFilesRecurse when GetEntries starts enumerating.
    ''' </summary>
    <ComponentModel.DefaultValue(-1)>
    <Description("Max subdirectory recursion level for file streams. 0 disables subdirectory recursion; -1 enables unlimited recursion.")>
    Public Property Recurse As Integer
        Get
            Return _Recurse
        End Get
        Set(ByVal value As Integer)
            _Recurse = value
        End Set
    End Property

    Private _IncludeMediaProperties As Boolean = True
    ''' <summary>
    ''' Takes effect only for files whose extension is in the supported list, because GetEntries
    ''' passes supported AndAlso this flag to the record.
    ''' </summary>
    <ComponentModel.DefaultValue(True)>
    <Description("If false, do not extract media properties from the media files (image, video, audio,...")>
    Public Property IncludeMediaProperties As Boolean
        Get
            Return _IncludeMediaProperties
        End Get
        Set(ByVal value As Boolean)
            _IncludeMediaProperties = value
        End Set
    End Property


    Private _IncludeAllFiles As Boolean = False

    ''' <summary>
    ''' When true, files with unsupported extensions are still opened, and a TagLib
    ''' UnsupportedFormatException for them is swallowed, so their records hold only file-system
    ''' fields.
    ''' </summary>
    <ComponentModel.DefaultValue(False)>
    <Description("If true, include all files into the result set, not only supported media files.")>
    Public Property IncludeAllFiles As Boolean
        Get
            Return _IncludeAllFiles
        End Get
        Set(ByVal value As Boolean)
            _IncludeAllFiles = value
        End Set
    End Property

    Private _IncludeTags As Boolean = False
    <ComponentModel.DefaultValue(False)>
    <Description("Include tags for media file. Decrease performance.")>
    Private Property IncludeTags As Boolean
        Get
            Return _IncludeTags
        End Get
        Set(ByVal value As Boolean)
            _IncludeTags = value
        End Set
    End Property


    Protected Overrides Sub InitValueExtractor()
        ' Bound to the record type, so the public properties of MediaMetaDataRecord define what is
        ' extracted from each item.
        Me.ValueExtractor = New InputOutput.ValueExtractors.ObjectPropertiesValueExtractor(GetType(MediaMetaDataRecord))
    End Sub


    Protected Overrides Sub OpenInputImplementation(from As String)
        ' mark to include exteded fields
        Me.ExtendedFileds = True


        ' Read at open time, so changing IgnoreErrors after opening does not alter ErrorsToIgonre
        ' for the current run.
        If Me.IgnoreErrors Then
            Me.ErrorsToIgonre = -1
        Else
            Me.ErrorsToIgonre = 0
        End If

        ' GetEntries is an iterator, so no file is globbed or opened here; From and Recurse are
        ' read when the enumerator is first advanced.
        Me.Items = GetEntries().GetEnumerator

    End Sub

    Protected Overrides Sub CloseInputImplementation(abort As Boolean)
        MyBase.CloseInputImplementation(abort)

    End Sub


    ''' <summary>
    ''' One output row per file, with every field filled by the constructor; nullable numeric fields
    ''' stay Nothing when TagLib reports zero or a negative value.
    ''' </summary>
    Public Class MediaMetaDataRecord

        ' internal 
        Private m_IncludeMediaProperties As Boolean = False
        Private m_IncludeTags As Boolean = False

        ''' <summary>
        ''' Used by the error path in GetEntries, which then sets only the name, length and
        ''' corruption fields.
        ''' </summary>
        Sub New()

        End Sub

        ''' <summary>
        ''' Core constructor for media file metadata with raw data for date, taglib metadata objects 
        ''' </summary>
        Sub New(name As String,
                fullName As String,
                fi As FileInfo,
                f As TagLib.File,
                p As TagLib.Properties,
                t As TagLib.Tag,
                IncludeMediaProperties As Boolean,
                IncludeTags As Boolean)
            m_IncludeTags = IncludeTags
            m_IncludeMediaProperties = IncludeMediaProperties


            Me.Name = name
            Me.FullName = fullName

            ' Takes the text after the last dot in lower case, so "Clip.MP4" gives "mp4"; with no
            ' dot LastIndexOf returns -1 and the whole name is used, so "README" gives "readme".
            Me.Extension = fullName.Substring(fullName.LastIndexOf(".") + 1).ToLower()


            ' fi is Nothing for entries read through StreamFactory, which leaves Directory,
            ' LengthInBytes and the three timestamps at their defaults.
            If fi IsNot Nothing Then

                Me.Directory = fi.DirectoryName
                Me.LengthInBytes = fi.Length

                Me.CreationTime = fi.CreationTime
                Me.LastAccessTime = fi.LastAccessTime
                Me.LastWriteTime = fi.LastWriteTime

                Me.IsReadOnly = fi.IsReadOnly
                ' The "G" format writes the combined flag names separated by commas, for example
                ' "ReadOnly, Archive".
                Me.Attributes = fi.Attributes.ToString("G")
            End If

            If f IsNot Nothing Then
                Me.MimeType = f.MimeType
                Me.Writeable = f.Writeable
                Me.PossiblyCorrupt = f.PossiblyCorrupt

                Me.TagTypes = f.TagTypes.ToString("G")

                Me.TagTypesOnDisk = f.TagTypesOnDisk.ToString("G")

                ' This builder is reused for the codec list after a Clear; each entry gets a
                ' trailing "; ", so two reasons give "a; b; ".
                Dim sb As New StringBuilder

                ' CorruptionReasons stays Nothing when TagLib returns no list, and becomes an
                ' empty string when every reason is blank.
                If f.CorruptionReasons IsNot Nothing Then
                    For Each r In f.CorruptionReasons
                        If Not String.IsNullOrWhiteSpace(r) Then
                            sb.Append(r)
                            sb.Append("; ")
                        End If
                    Next

                    Me.CorruptionReasons = sb.ToString
                End If


                If p IsNot Nothing Then


                    ' The readable dump of the whole Properties object is written only when the
                    ' flag is set, since it is built by walking the object.
                    If Me.m_IncludeMediaProperties Then
                        Dim mp = GenericObjectSerializer.DumpObjectToReadableStringWithNewLines(p)
                        Me.MediaProperties = mp
                    End If


                    If p.Codecs IsNot Nothing Then
                        sb.Clear()
                        For Each c In p.Codecs
                            If c IsNot Nothing Then
                                sb.Append(c.Description)
                                sb.Append("; ")
                            End If
                        Next

                        Me.Codecs = sb.ToString
                    End If

                    ' A zero duration, as for still images, leaves every Duration field Nothing.
                    If p.Duration.Ticks > 0 Then
                        Me.DurationTimeSpan = p.Duration
                        ' Ticks count from year 1, so 90 seconds gives 0001-01-01 00:01:30; adding
                        ' 1899 years moves it to 1900-01-01 00:01:30.
                        Dim d As DateTime = New DateTime(p.Duration.Ticks, DateTimeKind.Local)
                        d = d.AddYears(1899)
                        Me.Duration = d

                        Me.DurationInDays = p.Duration.TotalDays
                        Me.DurationInHours = p.Duration.TotalHours
                        Me.DurationInMinutes = p.Duration.TotalMinutes
                        Me.DurationInSeconds = p.Duration.TotalSeconds
                        ' CLng rounds to the nearest whole number, so 1500.4 ms becomes 1500 and
                        ' 1500.6 ms becomes 1501.
                        Me.DurationInMilliseconds = CLng(p.Duration.TotalMilliseconds)

                    End If


                    Me.MediaTypes = p.MediaTypes.ToString("G")

                    Me.Description = p.Description


                    ' individual properties

                    Me.AudioBitrate = If(p.AudioBitrate <= 0, New Integer?, p.AudioBitrate)
                    ' In this block, any count of zero or below becomes an empty Integer? rather
                    ' than 0, so a missing value and a real value can be told apart.
                    Me.AudioSampleRate = If(p.AudioSampleRate <= 0, New Integer?, p.AudioSampleRate)
                    Me.BitsPerSample = If(p.BitsPerSample <= 0, New Integer?, p.BitsPerSample)
                    Me.AudioChannels = If(p.AudioChannels <= 0, New Integer?, p.AudioChannels)

                    Me.VideoWidth = If(p.VideoWidth <= 0, New Integer?, p.VideoWidth)
                    Me.VideoHeight = If(p.VideoHeight <= 0, New Integer?, p.VideoHeight)

                    Me.PhotoWidth = If(p.PhotoWidth <= 0, New Integer?, p.PhotoWidth)
                    Me.PhotoHeight = If(p.PhotoHeight <= 0, New Integer?, p.PhotoHeight)
                    Me.PhotoQuality = If(p.PhotoQuality <= 0, New Integer?, p.PhotoQuality)

                    ' Photo dimensions take priority over video dimensions; with PhotoHeight
                    ' Nothing and VideoHeight 1080, Height becomes 1080.
                    If Me.PhotoHeight IsNot Nothing Then
                        Me.Height = Me.PhotoHeight
                    ElseIf Me.VideoHeight IsNot Nothing Then
                        Me.Height = Me.VideoHeight
                    End If


                    If Me.PhotoWidth IsNot Nothing Then
                        Me.Width = Me.PhotoWidth
                    ElseIf Me.VideoWidth IsNot Nothing Then
                        Me.Width = Me.VideoWidth
                    End If


                    ' Built only when both sides are known, width first, for example "1920x1080".
                    If Me.Height IsNot Nothing AndAlso Me.Width IsNot Nothing Then
                        Me.Resolution = String.Format("{0}x{1}", Me.Width.Value, Me.Height.Value)
                    End If


                End If

            End If
        End Sub

        Public Property Name As String
        Public Property FullName As String
        Public Property Directory As String
        Public Property Extension As String

        Public Property LengthInBytes As Long

        Public Property IsReadOnly As Boolean
        Public Property Attributes As String

        Public Property CreationTime As Date
        Public Property LastAccessTime As Date
        Public Property LastWriteTime As Date

        Public Property MimeType As String
        Public Property Writeable As Boolean
        Public Property PossiblyCorrupt As Boolean
        Public Property CorruptionReasons As String
        Public Property TagTypesOnDisk As String
        Public Property TagTypes As String


        ' photo and video dimensions
        Public Property Width As Integer? = Nothing
        Public Property Height As Integer? = Nothing
        Public Property Resolution As String = Nothing
        Public Property PhotoWidth As Integer? = Nothing
        Public Property PhotoHeight As Integer? = Nothing
        Public Property PhotoQuality As Integer? = Nothing


        ' only for video 
        Public Property VideoWidth As Integer? = Nothing
        Public Property VideoHeight As Integer? = Nothing

        ' media properites
        Public Property MediaTypes As String
        Public Property Codecs As String
        Public Property Description As String


        ' audio and video
        Public Property AudioBitrate As Integer? = Nothing
        Public Property AudioSampleRate As Integer? = Nothing
        Public Property BitsPerSample As Integer? = Nothing
        Public Property AudioChannels As Integer? = Nothing


        Public Property DurationTimeSpan As TimeSpan? = Nothing
        Public Property Duration As DateTime? = Nothing
        Public Property DurationInDays As Double? = Nothing
        Public Property DurationInHours As Double? = Nothing
        Public Property DurationInMinutes As Double? = Nothing
        Public Property DurationInSeconds As Double? = Nothing
        Public Property DurationInMilliseconds As Long? = Nothing   ' good for numeric comparation 

        Public Property MediaProperties As String



    End Class


    ''' <summary>
    ''' Lets TagLib read a stream that has no file on disk, handing out the same stream for both
    ''' reading and writing. CloseStream closes whichever stream TagLib passes back.
    ''' </summary>
    Public Class SimpleStreamAbstraction
        Implements TagLib.File.IFileAbstraction


        Private _stram As Stream
        Private _name As String

        Public Sub New(name As String, stream As Stream)
            Me._name = name
            Me._stram = stream
        End Sub


        Public ReadOnly Property Name As String Implements TagLib.File.IFileAbstraction.Name
            Get
                Return _name
            End Get
        End Property
        Public ReadOnly Property ReadStream As Stream Implements TagLib.File.IFileAbstraction.ReadStream
            Get
                Return _stram
            End Get
        End Property

        Public ReadOnly Property WriteStream As Stream Implements TagLib.File.IFileAbstraction.WriteStream
            Get
                Return _stram
            End Get
        End Property


        Public Sub CloseStream(stream As Stream) Implements TagLib.File.IFileAbstraction.CloseStream
            If stream IsNot Nothing Then
                stream.Close()
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Compared with a lower-cased, trimmed extension using a case-sensitive equals, so entries
    ''' must be kept in lower case.
    ''' </summary>
    Private _supprotedExtensions() As String = {
"mkv", "ogv", "avi", "wmv", "asf", "mp4", "m4p", "m4v", "mpeg", "mpg", "mpe", "mpv", "mpg", "m2v",
"aa", "aax", "aac", "aiff", "ape", "dsf", "flac", "m4a", "m4b", "m4p", "mp3", "mpc", "mpp", "ogg", "oga", "wav", "wma", "wv", "webm",
"bmp", "gif", "jpeg", "pbm", "pgm", "ppm", "pnm", "pcx", "png", "tiff", "dng", "svg"}


    Private Function IsSupportedMediaFormat(fname As String) As Boolean
        If String.IsNullOrWhiteSpace(fname) Then Return False

        ' Like the record's Extension, a name with no dot is compared as a whole; Trim runs after
        ' the cut, so "photo.JPG " matches "jpg".
        Dim ext As String = fname.Substring(fname.LastIndexOf(".") + 1).ToLower.Trim

        If Not String.IsNullOrWhiteSpace(ext) Then

            For Each se In Me._supprotedExtensions
                If se = ext Then Return True
            Next


        End If


        Return False
    End Function

    ''' <summary>
    ''' For each matched path this filters by extension, opens the file through TagLib, builds a
    ''' record and disposes the TagLib file before yielding the record, so each record holds only
    ''' copied values.
    ''' </summary>
    Protected Iterator Function GetEntries() As IEnumerable(Of MediaMetaDataRecord)
        For Each fileOrURL In InputOutput.MultiFileTextReaderFactory.UnglobFilesRecurse(Me.From, Me.Recurse, True)

            Dim mediaFileMetaData As MediaMetaDataRecord = Nothing

            ' try to process file 
            Try

                Dim supported As Boolean = IsSupportedMediaFormat(fileOrURL)

                ' Continue For inside the Try skips both the record creation and the Yield for
                ' this file.
                If Not Me.IncludeAllFiles AndAlso Not supported Then
                    Continue For   ' skip this file
                End If



                ' collect information
                Dim n As String = fileOrURL
                Dim fn As String = Nothing
                Dim d As String = Nothing
                Dim length As Long = 0
                Dim readOnlyFile As Boolean = False
                Dim f As TagLib.File = Nothing
                Dim fi As FileInfo = Nothing


                ' try to open  firle
                ' by calling TagLib.File.Create() method.

                ' create the TagLib.File.
                If File.Exists(fileOrURL) Then


                    ' fn and n are then replaced from FileInfo, so n ends up as the full path and
                    ' fn as the bare file name.
                    fn = Path.GetFileName(fileOrURL)
                    fi = New FileInfo(fileOrURL)

                    d = fi.DirectoryName
                    n = fi.FullName
                    fn = fi.Name
                    length = fi.Length
                    readOnlyFile = fi.IsReadOnly

                    Try
                        ' The filter swallows the exception only for unsupported extensions; for a
                        ' supported one it reaches the outer Catch and becomes an error record.
                        f = TagLib.File.Create(fileOrURL)
                    Catch ufe As TagLib.UnsupportedFormatException When Not supported
                        ' not a media format: keep the file-system fields only
                        f = Nothing
                    End Try

                Else
                    ' use Stream factory to create stream for it 
                    fn = fileOrURL
                    ' Paths that are not existing local files go through StreamFactory, and fi
                    ' stays Nothing for them.
                    Dim mediaStream As Stream = StreamFactory.GetStream(fileOrURL)
                    Try
                        Dim streamSize As Long = mediaStream.Length

                        Dim mediaStreamAbstration = New SimpleStreamAbstraction(fileOrURL, mediaStream)

                        f = TagLib.File.Create(mediaStreamAbstration)
                    Catch ufe As TagLib.UnsupportedFormatException When Not supported
                        ' The stream is disposed here only on failure; on success it is left to
                        ' the TagLib file, which is disposed after the record is built.
                        mediaStream.Dispose()
                        f = Nothing
                    Catch
                        mediaStream.Dispose()
                        ' Rethrowing sends the failure to the outer Catch, which yields a
                        ' PossiblyCorrupt record.
                        Throw
                    End Try
                End If

                ' create the record
                mediaFileMetaData = New MediaMetaDataRecord(fn, n, fi, f, If(f IsNot Nothing, f.Properties, Nothing), If(f IsNot Nothing, f.Tag, Nothing), supported AndAlso Me.IncludeMediaProperties, IncludeTags)

                ' dispose 
                If f IsNot Nothing Then f.Dispose()


            Catch ex As Exception
                ' Only Name, PossiblyCorrupt, CorruptionReasons and, if it can be read,
                ' LengthInBytes are filled; FullName, Extension and the media fields stay at their
                ' defaults.
                mediaFileMetaData = New MediaMetaDataRecord()
                mediaFileMetaData.CorruptionReasons = ex.Message
                mediaFileMetaData.PossiblyCorrupt = True
                mediaFileMetaData.Name = fileOrURL

                ' A URL or missing file makes FileInfo or its Length throw; the error is dropped
                ' and LengthInBytes stays 0.
                Try
                    Dim f As FileInfo = New FileInfo(mediaFileMetaData.Name)
                    mediaFileMetaData.LengthInBytes = f.Length
                Catch
                End Try

            End Try

            If mediaFileMetaData IsNot Nothing Then
                Yield mediaFileMetaData
            End If

        Next

    End Function


End Class
