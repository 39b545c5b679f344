' Lists the members of a flags enum as check boxes and converts between them and a Long. FlagsEnum
' rebuilds the list and reapplies the last assigned Value. The Value setter stores the number and
' sets the checks, while its getter ors together the checked items, so the boxes, not the stored
' number, are the result. Localize is read only while the list is built, so set it before
' FlagsEnum.
Imports DevExpress.XtraEditors

''' <summary>
''' Edits a flags enum value as a list of check boxes, one per non-zero member. Value is the
''' members checked, or-ed together. With Localize the captions are the members' descriptions,
''' otherwise their names.
''' </summary>
Public Class ucFlags
    Inherits XtraUserControl

    Friend WithEvents lstFlags As CheckedListBox
    Private m_FlagsEnum As Type = Nothing
    Private m_Value As Long = 0

    Public Sub New()
        lstFlags = New CheckedListBox() With {.Dock = DockStyle.Fill, .CheckOnClick = True, .IntegralHeight = False}
        Me.Controls.Add(lstFlags)
        Me.Size = New Size(296, 147)
    End Sub

    Public Property Localize As Boolean = True

    Private Class FlagItem
        Public Value As Long
        Public Caption As String
        Public Overrides Function ToString() As String
            Return Caption
        End Function
    End Class

    Public Property FlagsEnum As Type
        Get
            Return m_FlagsEnum
        End Get
        Set(value As Type)
            m_FlagsEnum = value
            lstFlags.Items.Clear()
            If value Is Nothing Then Return
            For Each v As Object In [Enum].GetValues(value)
                Dim lv As Long = Convert.ToInt64(v)
                ' A zero member would always look checked, since (x And 0) = 0 for every x, so it
                ' is left out.
                If lv = 0 Then Continue For
                Dim caption As String = If(Localize, Utilities.EnumDescriptionAttribute.GetEnumDescription(CType(v, [Enum])), [Enum].GetName(value, v))
                lstFlags.Items.Add(New FlagItem With {.Value = lv, .Caption = caption})
            Next
            ShowValue()
        End Set
    End Property

    Public Property Value As Long
        Get
            Dim result As Long = 0
            For Each item As FlagItem In lstFlags.CheckedItems
                result = result Or item.Value
            Next
            Return result
        End Get
        Set(value As Long)
            m_Value = value
            ShowValue()
        End Set
    End Property

    Private Sub ShowValue()
        For i = 0 To lstFlags.Items.Count - 1
            Dim flag As Long = CType(lstFlags.Items(i), FlagItem).Value
            ' A member counts as set only when all its bits are set. With Read = 1, Write = 2 and
            ' ReadWrite = 3, a Value of 1 checks only Read, and a Value of 3 checks all three.
            lstFlags.SetItemChecked(i, (m_Value And flag) = flag)
        Next
    End Sub
End Class
