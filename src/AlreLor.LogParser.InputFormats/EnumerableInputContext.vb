' Turns the items of a sequence into records for the base object reader. Items accepts either an
' IEnumerable, which it turns into an enumerator, or an IEnumerator. Each ReadRecordImplementation
' call advances that enumerator and hands the current object to ValueExtractor. When
' ExtendedFileds is on, one extra "RecordIndex" column follows the base fields. The name, type and
' value lookups send indices below the base count to the base class and map the first index past
' it to that column. Reset reopens the source by calling OpenInputImplementation again with From.
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports AlreLor.LogParser.InputFormats.Helpers
Imports AlreLor.Services
Imports YAXLib
Imports YAXLib.Enums

Public MustInherit Class EnumerableInputContext
    Inherits ObjectInputContextBase
    Implements IResetReader

    <Category("2. Record fields")>
    <Description("Include extended fields like file path, line number, record number, etc.")>
    <DefaultValue(True)>
    Public Property ExtendedFileds As Boolean = True

    <Browsable(False)>
    Protected Property Items As Object
        Get
            Return m_Items
        End Get
        Set(ByVal value As Object)
            ' An IEnumerable is turned into a new enumerator here, so reading starts at its first
            ' item. Any other type raises an exception.
            If TypeOf value Is IEnumerable Then
                m_Items = CType(value, IEnumerable).GetEnumerator
            ElseIf TypeOf value Is IEnumerator Then
                m_Items = CType(value, IEnumerator)
            Else
                Throw New Exception("Wrong Items type. Must be IEnumerable or IEnumerator")
            End If
        End Set
    End Property

    Public Function GetItems() As IEnumerator
        Return m_Items
    End Function

    Private m_Items As IEnumerator = Nothing

    Protected Overrides Function ReadRecordImplementation() As Boolean
        ' With no Items assigned, reading ends at once and the extractor is given Nothing.
        If m_Items Is Nothing Then
            CurrentObject = Nothing
            ValueExtractor?.SetObject(CurrentObject)
            Return False
        End If

        If m_Items.MoveNext Then
            CurrentObject = m_Items.Current
            ValueExtractor?.SetObject(CurrentObject)
            Return True
        End If
        ' Once the enumerator is exhausted, CurrentObject still holds the last item read.
        Return False
    End Function

    Private Const additionalFields As Integer = 1

    Private m_FieldsCount As Object = -1

    Protected Overrides Function GetFieldCountImplementation() As Integer
        If Not ExtendedFileds Then
            Return MyBase.GetFieldCountImplementation
        Else
            Return MyBase.GetFieldCountImplementation + additionalFields
        End If
    End Function

    Protected Overrides Function GetFieldNameImplementation(index As Integer) As String
        ' The extra column sits right after the base fields. Example: with 5 base fields, index 5
        ' gives localIndex 0 ("RecordIndex"), and index 6 throws.
        Dim baseCount = MyBase.GetFieldCountImplementation
        If index < baseCount Then
            Return MyBase.GetFieldNameImplementation(index)
        Else
            Dim localIndex = index - baseCount
            If localIndex = 0 Then Return "RecordIndex"
            Throw New IndexOutOfRangeException($"Index {index} is out of range of collection with {baseCount} elements.")

        End If

    End Function

    Protected Overrides Function GetFieldTypeImplementation(index As Integer) As Integer
        Dim baseCount = MyBase.GetFieldCountImplementation
        If index < baseCount Then
            Return MyBase.GetFieldTypeImplementation(index)
        Else
            Dim localIndex = index - baseCount
            If localIndex = 0 Then Return 1
            Throw New IndexOutOfRangeException($"Index {index} is out of range of collection with {baseCount} elements.")

        End If
    End Function

    Protected Overrides Function GetValueImplementation(index As Integer) As Object
        Dim baseCount = MyBase.GetFieldCountImplementation
        ' Indices inside the base range come from the base class, which reads them from the object
        ' set by ValueExtractor.
        If index < baseCount Then
            Dim r = MyBase.GetValueImplementation(index)
            Return r
        Else
            Dim localIndex = index - baseCount
            If localIndex = 0 Then
                Return RecordIndex
            End If
            Throw New IndexOutOfRangeException($"Index {index} is out of range of collection with {baseCount} elements.")
        End If
    End Function

    Protected Sub New()

    End Sub

    ''' <summary>
    ''' Reopening goes through OpenInputImplementation with the same From value that the input was
    ''' first opened with.
    ''' </summary>
    Public Overridable Sub Reset() Implements IResetReader.Reset
        OpenInputImplementation(Me.From)
    End Sub

End Class
