''' <summary>
''' Subclass of the Actipro SyntaxEditor control that adds no members.
''' </summary>
Public Class SyntaxEditorExtended
    Inherits ActiproSoftware.SyntaxEditor.SyntaxEditor

End Class
