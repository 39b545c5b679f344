' Builds ribbons and popup menus from the Menu attributes of an enum or from a list of command
' strings, and checks that clicks reach the callback. MenuPage and MenuGroup start a new page or
' group that later members join. Captions come from EnumDescription when present and from the
' member name otherwise. The check state comes from MenuItem.
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraBars
Imports AlreLor.WinForms

''' <summary>
''' Members without MenuPage or MenuGroup stay in the last ones declared, so Wrap sits in Data/Open,
''' SaveCsv in Data/Export and Refresh in View.
''' </summary>
Public Enum SampleCommands
    <MenuPage("Data"), MenuGroup("Open"), MenuItem(ImageKey:="open", ToolTip:="Open a file")>
    OpenFile
    <MenuItem(IsCheckItem:=True, Checked:=True)>
    Wrap
    <MenuGroup("Export"), AlreLor.Utilities.EnumDescription("Save as CSV")>
    SaveCsv
    <MenuPage("View")>
    Refresh
End Enum

''' <summary>
''' Ribbons and context menus built from the Menu* attributes of an enum, and their clicks.
''' </summary>
Public Class MenuTests

    <Fact>
    Public Sub Ribbon_FromEnumHasPagesGroupsAndDispatchesClicks()
        SetUpServices()
        Using host As New Form()
            Dim clicked As New List(Of String)
            ' The callback receives the command as its enum member name, so a click on SaveCsv
            ' records "SaveCsv".
            Dim ribbon = RibbonMenuHelpers.CreateRibbon(host, GetType(SampleCommands), Sub(cmd, e) clicked.Add(cmd))
            Assert.Equal({"Data", "View"}, ribbon.Pages.Cast(Of DevExpress.XtraBars.Ribbon.RibbonPage)().Select(Function(p) p.Text).ToArray())
            Assert.Equal({"Open", "Export"}, ribbon.Pages(0).Groups.Cast(Of DevExpress.XtraBars.Ribbon.RibbonPageGroup)().Select(Function(g) g.Text).ToArray())
            Dim save = RibbonMenuHelpers.GetRibonItemById(ribbon, SampleCommands.SaveCsv)
            Assert.Equal("Save as CSV", save.Caption)
            Assert.True(RibbonMenuHelpers.IsRibbonItemChecked(ribbon, SampleCommands.Wrap))
            save.PerformClick()
            Assert.Equal({"SaveCsv"}, clicked.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub Ribbon_FromCommandListAndEmptyList()
        SetUpServices()
        Using host As New Form()
            ' Here "||" starts the page Edit. "+" makes Wrap a checked BarCheckItem whose caption
            ' is the text before the bar.
            Dim ribbon = RibbonMenuHelpers.CreateRibbon(host, {"||Edit", "|Clipboard", "+Wrap|wrap", "", "Copy"})
            Assert.Equal("Edit", ribbon.Pages(0).Text)
            Dim wrap = TryCast(ribbon.Items.Cast(Of BarItem)().First(Function(i) i.Caption = "Wrap"), BarCheckItem)
            Assert.True(wrap.Checked)
            Dim empty = RibbonMenuHelpers.CreateRibbon(host, New String() {})
            ' An empty list builds a ribbon with no pages.
            Assert.Equal(0, empty.Pages.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ContextMenu_FromEnumUsesCaptionsAndCheckStates()
        SetUpServices()
        Dim menu As New DXPopupMenu()
        ContextMenuHelpers.ImportMenuItemsFromEnum(menu, GetType(SampleCommands))
        ' The item is found by its EnumDescription caption; Wrap, which has none, is found by its
        ' member name.
        Dim save = ContextMenuHelpers.FindMenuItemRecursive(menu, "Save as CSV")
        Assert.NotNull(save)
        Dim wrap = TryCast(ContextMenuHelpers.FindMenuItemRecursive(menu, "Wrap"), DXMenuCheckItem)
        Assert.NotNull(wrap)
        Assert.True(wrap.Checked)
    End Sub

End Class
