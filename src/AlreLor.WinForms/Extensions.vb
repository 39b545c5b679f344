' Adds lookups to a DevExpress RibbonControl that walk its Items in order and return the first
' BarItem whose Name or Caption equals the given text.
Imports DevExpress.XtraBars

Module Extensions

    <Runtime.CompilerServices.Extension()>
    Public Function FindItemByName(ribbon As DevExpress.XtraBars.Ribbon.RibbonControl, name As String) As BarItem
        For Each item As BarItem In ribbon.Items
            If item.Name = name Then Return item
        Next

        Return Nothing
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function FindItemByCaption(ribbon As DevExpress.XtraBars.Ribbon.RibbonControl, caption As String) As BarItem
        For Each item As BarItem In ribbon.Items
            If item.Caption = caption Then Return item
        Next

        ' Duplicate captions resolve to the first match in Items order; Nothing means no item
        ' matched or Items was empty.
        Return Nothing
    End Function


End Module
