' Reads Windows event log files as records, wrapping each parsed event in EvtxECmdRecord so that
' the value extractor set up in InitValueExtractor can read its properties.
' OpenInputImplementation first builds a lazy enumeration over GetEntries, then resolves the maps
' directory and loads the maps only if the shared LoadMaps flag is set. Because GetEntries is an
' iterator, no stream is opened until the caller first advances Items, so the maps are loaded
' before any record is parsed. GetEntries walks every input stream in turn and updates
' CurrentStreamName and StreamRecordIndex before each yield, which the base class reports as extra
' fields.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.IO

Public Class EvtxECmdEventLogParser
  Inherits MultiStreamReaderInputContextBase
  ''' <summary>
  ''' A relative value is resolved against the user's documents folder in OpenInputImplementation,
  ''' and a rooted value is used as it is.
  ''' </summary>
  Private m_MapsDirectory As String = "EvtxECmd\Maps"
  ''' <summary>
  ''' Shared by every instance, so the maps are loaded at most once per process until some instance
  ''' changes MapsDirectory.
  ''' </summary>
  Private Shared _LoadMaps As Boolean = True

  Public Overrides Function GetInputTypeCode() As String
    Return "EVTXECMD"
  End Function

  ''' <summary>
  ''' Read-only view over one evtx.EventRecord; the parser's extractor is built from this type, so
  ''' these properties are what a record exposes.
  ''' </summary>
  Public Class EvtxECmdRecord
    Private evtxevnt As evtx.EventRecord


    Public Sub New(evxevnt As evtx.EventRecord)
      Me.evtxevnt = evxevnt
    End Sub


    Public ReadOnly Property RecordNumber As Long
      Get
        Return evtxevnt.RecordNumber
      End Get
    End Property
    Public ReadOnly Property EventRecordId As Long
      Get
        Dim l As Long
        ' A missing or non-numeric id yields 0 rather than an error.
        If Long.TryParse(evtxevnt.EventRecordId, l) Then
          Return l
        End If
        Return 0
      End Get
    End Property
    Public ReadOnly Property TimeCreated As DateTime
      Get
        ' Converted to UTC so every record's time uses the same zone whatever offset the source
        ' carried.
        Return evtxevnt.TimeCreated.UtcDateTime
      End Get
    End Property
    Public ReadOnly Property EventId As Integer
      Get
        Return evtxevnt.EventId
      End Get
    End Property
    Public ReadOnly Property Level As String
      Get
        Return evtxevnt.Level
      End Get
    End Property
    Public ReadOnly Property Provider As String
      Get
        Return evtxevnt.Provider
      End Get
    End Property
    Public ReadOnly Property Channel As String
      Get
        Return evtxevnt.Channel
      End Get
    End Property
    Public ReadOnly Property ProcessId As Integer
      Get
        Return evtxevnt.ProcessId
      End Get
    End Property
    Public ReadOnly Property ThreadId As Integer
      Get
        Return evtxevnt.ThreadId
      End Get
    End Property
    Public ReadOnly Property Computer As String
      Get
        Return evtxevnt.Computer
      End Get
    End Property
    Public ReadOnly Property UserId As String
      Get
        Return evtxevnt.UserId
      End Get
    End Property
    Public ReadOnly Property MapDescription As String
      Get
        Return evtxevnt.MapDescription
      End Get
    End Property
    Public ReadOnly Property UserName As String
      Get
        Return evtxevnt.UserName
      End Get
    End Property
    Public ReadOnly Property RemoteHost As String
      Get
        Return evtxevnt.RemoteHost
      End Get
    End Property
    Public ReadOnly Property PayloadData1 As String
      Get
        Return evtxevnt.PayloadData1
      End Get
    End Property
    Public ReadOnly Property PayloadData2 As String
      Get
        Return evtxevnt.PayloadData2
      End Get
    End Property
    Public ReadOnly Property PayloadData3 As String
      Get
        Return evtxevnt.PayloadData3
      End Get
    End Property
    Public ReadOnly Property PayloadData4 As String
      Get
        Return evtxevnt.PayloadData4
      End Get
    End Property
    Public ReadOnly Property PayloadData5 As String
      Get
        Return evtxevnt.PayloadData5
      End Get
    End Property
    Public ReadOnly Property PayloadData6 As String
      Get
        Return evtxevnt.PayloadData6
      End Get
    End Property
    Public ReadOnly Property ExecutableInfo As String
      Get
        Return evtxevnt.ExecutableInfo
      End Get
    End Property
    Public ReadOnly Property HiddenRecord As Boolean
      Get
        Return evtxevnt.HiddenRecord
      End Get
    End Property
    Public ReadOnly Property SourceFile As String
      Get
        Return evtxevnt.SourceFile
      End Get
    End Property
    Public ReadOnly Property Keywords As String
      Get
        Return evtxevnt.Keywords
      End Get
    End Property
    Public ReadOnly Property Payload As String
      Get
        Return evtxevnt.Payload
      End Get
    End Property

  End Class
  <Category("1. EvtxECmd configuration")>
  <DefaultValue("EvtxECmd\Maps")>
  <Description("EvtxECmd Maps directory. Located in Documents folder by default. Has to be updated manually (ex. by using GIT). The application does not update the maps automatically from the EvtxECmd repository (https://github.com/EricZimmerman/evtx)")>
  <Editor("AlreLor.WinForms.PropertyGrid.PropertyHelper_SelectFolder, AlreLor.WinForms", GetType(UITypeEditor))>
  Public Property MapsDirectory As String
    Get
      Return m_MapsDirectory
    End Get
    Set(value As String)
      ' Assigning the current value again does not force a reload of the maps.
      If m_MapsDirectory = value Then
        Return
      End If
      m_MapsDirectory = value
      ' Sets the shared flag, so the next input opened by any instance reloads maps from its own
      ' directory.
      LoadMaps = True
    End Set
  End Property

  Protected Overrides Sub InitValueExtractor()
    ValueExtractor = New InputOutput.ValueExtractors.ObjectPropertiesValueExtractor(GetType(EvtxECmdRecord))
  End Sub

  Public Shared Property LoadMaps As Boolean
    Get
      Return _LoadMaps
    End Get
    Set(value As Boolean)
      _LoadMaps = value
    End Set
  End Property
  Protected Overrides Sub OpenInputImplementation(from As String)

    ' Items is lazy, so this assignment reads nothing yet.
    RecordIndex = 0
    Items = GetEntries.GetEnumerator
    Dim mapdir As String
    If Path.IsPathRooted(MapsDirectory) Then
      mapdir = MapsDirectory
    Else
      ' For example, the default "EvtxECmd\Maps" becomes that folder under the documents
      ' directory.
      mapdir = Path.Combine(CommonServiceProviders.AppContext.UserDocsFolder, MapsDirectory)
    End If
    If LoadMaps Then
      evtx.EventLog.LoadMaps(Path.GetFullPath(mapdir))
      ' Cleared only after a successful load, so if LoadMaps throws, the next open tries again.
      LoadMaps = False
    End If
  End Sub

  Protected Overrides Sub CloseInputImplementation(abort As Boolean)
    MyBase.CloseInputImplementation(abort)
  End Sub

  Public Overrides Function GetEnumerator() As System.Collections.IEnumerator
    ' Each call starts a new pass over all streams from the beginning.
    Return GetEntries.GetEnumerator
  End Function
  Private Iterator Function GetEntries() As IEnumerable(Of EvtxECmdRecord)

    ' Counts down on each stream that fails. With a value of 3, the first two failing streams are
    ' skipped and the third rethrows; with 0 or 1, the first failure rethrows.
    Dim errcount As Integer = ErrorsToIgonre
    Dim streams = InputOutput.StreamFactory.GetStreams(From, Recurse)
    For Each stream As Tuple(Of String, Stream) In streams
      Try
        ' Disposes the stream once its records are read, or when parsing it fails.
        Using fs = stream.Item2
          CurrentStreamName = stream.Item1
          StreamRecordIndex = 0
          Dim l = New evtx.EventLog(stream.Item2)
          For Each record As evtx.EventRecord In l.GetEventRecords()
            ' Incremented before the yield, so the first record of each stream has index 1.
            StreamRecordIndex += 1
            Yield New EvtxECmdRecord((record))
          Next
        End Using
      Catch x As Exception
        errcount -= 1
        If errcount <= 0 Then
          Throw
        End If
      End Try
    Next
  End Function

End Class
