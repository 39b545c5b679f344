''' <summary>
''' Declares the class; this declaration adds no members or behavior.
''' </summary>
Public Class frmDataView

End Class
