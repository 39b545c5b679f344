' Serves text from a queue of files as lines or as whole-file records, opening each file only when
' the previous one is used up. The constructors expand the input pattern into the file queue.
' GetNextLine and GetNextFileContent then pull from the open reader, and a Nothing _currStream
' marks that the next call must dequeue and open another file. CurrentFilename, CurrentLineNum and
' CurrentLine expose the position reached by the last read, and Close releases the open reader.
Imports System.IO
Imports System.Text.RegularExpressions
Imports AlreLor.InputOutput

Namespace Helpers
Public Class MultiFileReader
#Region "private fields"
  Private _files As Queue(Of String)
  Private _currStream As TextReader
  Private _currLine As String = Nothing
  Private _currLineNum As Integer = 0
  Private _currFileName As String = Nothing
  Private _LinesToSkip As Integer = 0
  Private _Codepage As Integer = 0
  Private _EntireFileIsOneRecord As Boolean = False
  Private _EndOfLine As String = ""
#End Region

  Public Property TextReaderOptions As InputOutput.AdvancedTextReaderOptions = Nothing
#Region "Constructors"
  ''' <summary>
  ''' Matches a ';' or ',' separator and its surrounding whitespace. The negative lookahead rejects
  ''' separators that sit inside a double-quoted item, where quotes inside the item are written as
  ''' "" or \".
  ''' </summary>
  Private Shared filesRegex As New Regex("\s*[;,]\s*(?!(?<=(?:^|[;,])\s*""(?:[^""]|""""|\\"")*[;,]\s*)(?:[^""]|""""|\\"")*""\s*(?:[;,]|$))")

  Public ReadOnly Property Files() As Queue(Of String)
    Get
      Return _files
    End Get
  End Property


  Public Sub New(from As String, Recurse As Integer, optins As AdvancedTextReaderOptions, EntireFileIsOneRecord As Boolean)
    TextReaderOptions = optins
    _EntireFileIsOneRecord = EntireFileIsOneRecord
    _files = MultiFileTextReaderFactory.UnglobFilesRecurse(from, Recurse, True)
  End Sub



  Public Sub New(from As String, LinesToSkip As Integer, Codepage As Integer, Recurse As Integer, EntireFileIsOneRecord As Boolean)
    ' The property starts as Nothing, so this constructor always builds its own options from the
    ' skip count and codepage. A negative LinesToSkip makes CUInt throw.
    If TextReaderOptions Is Nothing Then
      TextReaderOptions = New InputOutput.AdvancedTextReaderOptions
      TextReaderOptions.SkipFirstLines = CUInt(LinesToSkip)
      TextReaderOptions.CodePage = Codepage
    End If
    _EntireFileIsOneRecord = EntireFileIsOneRecord
    _files = MultiFileTextReaderFactory.UnglobFilesRecurse(from, Recurse, True)
  End Sub


#End Region
  Private Function ReadStreamLine() As String
    If _currStream Is Nothing Then
      Return Nothing
    Else
      Return _currStream.ReadLine
    End If
  End Function

  Public Function GetNextLine() As String
    If _currStream Is Nothing Then
      If Not OpenNextFile() Then
        Return Nothing
      End If
    End If
    ' In whole-file mode an empty file returns "" rather than Nothing, so Nothing signals only
    ' that every file has been read.
    If _EntireFileIsOneRecord Then
      _currLine = _currStream.ReadToEnd()
      _currStream.Close()
      _currStream = Nothing
      Return _currLine
    End If
    _currLine = ReadStreamLine()
    If _currLine IsNot Nothing Then
      ' Counts lines within the current file only, because OpenNextFile resets the count to 0.
      _currLineNum += 1
      Return _currLine
    Else
      ' no more input in file, close our stream
      _currStream.Close()
      _currStream = Nothing
      ' Empty files are passed over by recursing once per file until a line is found or the queue
      ' is empty.
      Return GetNextLine() ' try next file 
    End If
  End Function


  Public Function GetNextFileContent(codepage As Integer) As String
    If _currStream Is Nothing Then
      If Not OpenNextFile() Then
        Return Nothing
      End If
    End If

    _currLine = _currStream.ReadToEnd()
    _currStream.Close()
    _currStream = Nothing
    _currLineNum = 1
    Return _currLine

  End Function

  Private Function OpenNextFile() As Boolean
    If _files.Count > 0 Then
      _currLineNum = 0
      ' Files are consumed in queue order, and each one is dequeued exactly once.
      _currFileName = _files.Dequeue
      Dim stream As Stream = StreamFactory.GetStream(_currFileName)
      _currStream = New AdvancedTextReader(stream, TextReaderOptions)
      If _LinesToSkip > 0 Then
        Dim linesSkipped As Integer = 1
        While linesSkipped < _LinesToSkip And ReadStreamLine() IsNot Nothing
          linesSkipped += 1
        End While
        _currLineNum += linesSkipped
      End If
      Return True
    Else
      Return False
    End If
  End Function

  Private Shared processArgumentsRegex As New Regex("^stdout://(?<exepath>.*?)<(?<args>.*)>$", RegexOptions.IgnoreCase Or RegexOptions.Compiled Or RegexOptions.Singleline Or RegexOptions.IgnorePatternWhitespace)
  Private Shared trimChars As Char() = {" "c, ControlChars.Tab,
                         ControlChars.Cr, ControlChars.Lf, """"c, "'"c}

  ''' <summary>
  ''' Walks directories depth-first with an explicit stack and collects the files in each directory
  ''' that match searchPattern.
  ''' </summary>
  Private Shared Function Unglob(initial As String, searchPattern As String, recurse As Integer) As String()
    Dim results As New List(Of String)()

    ' Processing stack instead of recursion
    Dim stack As New Stack(Of String)()
    stack.Push(initial)

    Do While stack.Count > 0
      Dim current As String = stack.Pop()
      Try
        results.AddRange(Directory.GetFiles(current, searchPattern))
        ' Depth is the number of '\' left after removing the start path. For start "C:\logs", the
        ' folder "C:\logs\a\b" leaves "\a\b", which splits into 3 parts, so its depth is 2. With
        ' recurse 0 the start folder has depth 0, so no subfolders are pushed; a negative recurse
        ' walks without limit.
        If recurse < 0 OrElse current.Replace(initial, "").Split("\"c).Length - 1 < recurse Then
          For Each subdir As String In Directory.GetDirectories(current)
            stack.Push(subdir)
          Next
        End If
      Catch ex As Exception
        ' Any error, such as an unreadable folder, ends the whole scan.
        Throw
      End Try
    Loop
    Return results.ToArray()
  End Function

  Public Sub Close()
    If _currStream IsNot Nothing Then
      _currStream.Close()
      _currStream = Nothing
      ' The position is reset only when a reader is open, and CurrentLine still returns the last
      ' value read.
      _currFileName = Nothing
      _currLineNum = 0
    End If
  End Sub

  Public ReadOnly Property CurrentFilename() As String
    Get
      Return _currFileName
    End Get
  End Property

  Public ReadOnly Property CurrentLineNum() As Integer
    Get
      Return _currLineNum
    End Get
  End Property

  Public ReadOnly Property CurrentLine() As String
    Get
      Return _currLine
    End Get
  End Property

  Public Property EndOfLine As String
    Get
      Return _EndOfLine
    End Get
    Set(value As String)
      _EndOfLine = value
    End Set
  End Property
End Class
End Namespace
