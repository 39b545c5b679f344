' Declares the members of an input source: opening it from a string, describing its fields by
' index, reading records and their values, and closing it with an abort flag.
Option Infer Off
Option Strict On

Public Interface ILogParserInputContext
    Function GetInputTypeCode() As String

    Sub OpenInput(ByVal from As String)

    Function GetFieldCount() As Integer

    Function GetFieldName(ByVal index As Integer) As String

    Function GetFieldType(ByVal index As Integer) As Integer

    Function ReadRecord() As Boolean

    Function GetValue(ByVal index As Integer) As Object

    Sub CloseInput(ByVal abort As Boolean)
End Interface
