' Declares how to report one key field, by name and by index.
Option Infer Off
Option Strict On
Public Interface IPrimaryKey
    Function GetPrimaryKeyFiledName() As String

    Function GetPrimaryKeyFieldIndex() As Integer
End Interface
