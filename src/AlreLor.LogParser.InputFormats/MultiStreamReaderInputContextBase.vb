' Base for inputs that read records from several streams. It can append two extra fields, the
' record's index within its stream and the stream's name, after the fields the inner extractor
' provides. Derived classes supply GetEnumerator and update CurrentStreamName and
' StreamRecordIndex while enumerating, so the extra values always describe the record currently
' being read.
Imports AlreLor.InputOutput


Public MustInherit Class MultiStreamReaderInputContextBase
  Inherits EnumerableInputContext

  Protected CurrentStreamName As String = Nothing
  Protected StreamRecordIndex As Long = 0
  Public MustOverride Function GetEnumerator() As System.Collections.IEnumerator
  <System.ComponentModel.Category("3. Stream reader configuration")>
  <System.ComponentModel.Description("Maximum number of subdirectory recursion level for file streams. 0 disables subdirectory recursion; -1 enables unlimited recursion.")>
  <System.ComponentModel.DefaultValue(0)>
  Public Property Recurse As Integer = 0

  Protected Overrides Sub OpenInputImplementation(from As String)
    StreamRecordIndex = 0

    CurrentStreamName = Nothing
    ' Recomputed on each open, so changing ExtendedFileds takes effect the next time input is
    ' opened.
    m_AdditionalFields = 0
    If ExtendedFileds Then
      m_AdditionalFields += 2
    End If
    Items = GetEnumerator()
  End Sub

  Private m_AdditionalFields As Integer = 0
  Protected Overrides Function GetFieldCountImplementation() As Integer
    Return m_AdditionalFields + MyBase.GetFieldCountImplementation()
  End Function


  ''' <summary>
  ''' Extra fields come after the inner ones. With 20 inner fields, index 20 is "StreamRecordIndex"
  ''' and index 21 is "StreamName".
  ''' </summary>
  Protected Overrides Function GetFieldNameImplementation(index As Integer) As String
    Dim innerFieldCount As Integer = MyBase.GetFieldCountImplementation()
    If index < innerFieldCount Then
      Return MyBase.GetFieldNameImplementation(index)
    End If
    Dim idx As Integer = index - innerFieldCount
    Select Case index - innerFieldCount
      Case 0
        Return "StreamRecordIndex"
      Case 1
        Return "StreamName"
      Case Else
        Throw New IndexOutOfRangeException($"Index {index} is out of range of collection with {innerFieldCount} elements.")
    End Select
  End Function

  Protected Overrides Function GetFieldTypeImplementation(index As Integer) As Integer
    Dim innerFieldCount As Integer = MyBase.GetFieldCountImplementation()
    If index < innerFieldCount Then
      Return MyBase.GetFieldTypeImplementation(index)
    End If

    If m_AdditionalFields = 1 Then
      Return 3
    End If
    ' Returns type codes for the two extra fields, using the same numbering as the base class's
    ' field types.
    Select Case index - innerFieldCount
      Case 0
        Return 1
      Case 1
        Return 3
      Case Else
        Throw New IndexOutOfRangeException($"Index {index} is out of range of collection with {innerFieldCount} elements.")
    End Select
  End Function

  Protected Overrides Function GetValueImplementation(index As Integer) As Object
    Try
      Dim innerFieldCount As Integer = MyBase.GetFieldCountImplementation()
      If index < innerFieldCount Then
        Return MyBase.GetValueImplementation(index)
      End If
      Select Case index - innerFieldCount
        Case 0
          Return StreamRecordIndex
        Case 1
          Return CurrentStreamName
        Case Else
          Throw New IndexOutOfRangeException($"GetValue index {index} is out of range")
      End Select
    Catch x As Exception
      ' Every failure, including one from the base class, reaches the caller wrapped in the
      ' plugin's exception type.
      Throw New LogparserCustomPluginException(x)
    End Try
  End Function

End Class
