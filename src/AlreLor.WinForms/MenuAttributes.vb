''' <summary>
''' Marks an enum member as a menu or ribbon command. Empty values are filled in by the menu
''' builders (caption from the description, image key from the member name).
''' </summary>
<AttributeUsage(AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
Public Class MenuItemAttribute
    Inherits Attribute

    Public Sub New()
    End Sub

    Public Sub New(caption As String, imageKey As String)
        Me.Caption = caption
        Me.ImageKey = imageKey
    End Sub

    Public Property Caption As String
    Public Property ImageKey As String
    Public Property ToolTip As String
    Public Property BeginGroup As Boolean
    Public Property IsCheckItem As Boolean
    Public Property Checked As Boolean
    Public Property Enabled As Boolean = True
    Public Property Shortcut As Shortcut = Shortcut.None
End Class

''' <summary>
''' Starts a new ribbon page (or sub menu) at the enum member it marks.
''' </summary>
<AttributeUsage(AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
Public Class MenuPageAttribute
    Inherits Attribute

    Public Sub New()
    End Sub

    Public Sub New(caption As String)
        Me.Caption = caption
    End Sub

    Public Property Caption As String
    Public Property ImageKey As String
End Class

''' <summary>
''' Starts a new ribbon group at the enum member it marks.
''' </summary>
<AttributeUsage(AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
Public Class MenuGroupAttribute
    Inherits Attribute

    Public Sub New()
    End Sub

    Public Sub New(caption As String)
        Me.Caption = caption
    End Sub

    Public Property Caption As String
    Public Property ImageKey As String
End Class
