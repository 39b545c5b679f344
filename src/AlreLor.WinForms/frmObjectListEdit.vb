' Exposes the ListOfObjects dictionary of UcObjectListEditor1, a sorted dictionary keyed by
' string, as a property of this class.
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon

Public Class frmObjectListEdit

    ''' <summary>
    ''' Both accessors delegate directly, so this class keeps no separate copy of the dictionary.
    ''' </summary>
    Public Property ListOfObjets As SortedDictionary(Of String, Object)
        Get
            Return UcObjectListEditor1.ListOfObjects
        End Get
        Set(value As SortedDictionary(Of String, Object))
            UcObjectListEditor1.ListOfObjects = value
        End Set
    End Property
End Class
