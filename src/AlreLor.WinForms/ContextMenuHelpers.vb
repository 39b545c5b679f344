' Builds DevExpress popup menus by adding items to a caller-supplied DXSubMenuItem, from several
' sources: enum members described by menu attributes, ribbon groups, pages and controls, file or
' folder paths, and arbitrary text. Ribbon imports copy the ribbon item's caption, image and tag,
' and forward each click to the ribbon item. Enum imports tag each item with the enum's full type
' name plus the member name, so click handling elsewhere can tell commands apart. Text-based
' imports attach their own click handlers, which pass prefixed strings to
' HelpersUI.HandleHyperLink or open dialogs, and send any exception to the application's exception
' handler. ImportMenuItemsForSomeTextString combines the path, URL, web search and export helpers
' into one menu.
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports GlobalProperties
Imports AlreLor.Extensions
Imports AlreLor.Utilities


''' <summary>
''' Helper methods for CommandMenus
''' </summary>
Public Class ContextMenuHelpers

    ''' <summary>
    ''' The private constructor stops instantiation; every member is Shared and is called through
    ''' the class name.
    ''' </summary>
    Private Sub New()
    End Sub

#Region "Common DevExpress"

#Region "DevExpress Menu command items"


    ''' <summary>
    ''' Searches a menu item recursively in a DevExpress menu 
    ''' </summary>
    Public Shared Function FindMenuItemRecursive(dxSubMenu As DXSubMenuItem, caption As String) As DXMenuItem
        ' The search is depth first in item order: each item's caption is tested before its
        ' children, so the first match is returned, even if that match is a submenu.
        For Each mItem As DXMenuItem In dxSubMenu.Items
            If mItem.Caption = caption Then Return mItem

            ' Only submenus are searched further; plain items and check items have no children.
            If TypeOf mItem Is DXSubMenuItem Then
                Dim foundItem As DXMenuItem = FindMenuItemRecursive(mItem, caption)
                If Not foundItem Is Nothing Then Return foundItem
            End If
        Next

        ' Nothing means that no item at any depth has exactly this caption, and the comparison is
        ' case sensitive.
        Return Nothing
    End Function


    ''' <summary>
    ''' Creates Menu commands from an enum. For project specific behavior of actual commands see event handling
    ''' </summary>
    Public Shared Sub ImportMenuItemsFromEnum(dxMenu As DXSubMenuItem, enumType As System.Type, Optional bCreateSubMenus As Boolean = False)
        ' Page submenus are always added to the root, while dxMenu moves to the newest submenu, so
        ' the items that follow land inside it until the next member with a page attribute opens
        ' another submenu.
        Dim rootMenu As DXSubMenuItem = dxMenu
        For Each fldValue As Object In [Enum].GetValues(enumType)
            Dim fldInfo As System.Reflection.FieldInfo = enumType.GetField([Enum].GetName(enumType, fldValue))
            ' The page, group and item attributes are each optional on an enum member; a member
            ' with no attributes still gets a plain item.
            Dim pageAttr As MenuPageAttribute = CType(Attribute.GetCustomAttribute(fldInfo, GetType(MenuPageAttribute), True), MenuPageAttribute)
            Dim groupAttr As MenuGroupAttribute = CType(Attribute.GetCustomAttribute(fldInfo, GetType(MenuGroupAttribute), True), MenuGroupAttribute)
            Dim commandAttr As MenuItemAttribute = CType(Attribute.GetCustomAttribute(fldInfo, GetType(MenuItemAttribute), True), MenuItemAttribute)
            If commandAttr Is Nothing Then
                ' Without a MenuItemAttribute, one is built from the member's description and
                ' field name, so the steps below never meet Nothing.
                commandAttr = New MenuItemAttribute(EnumDescriptionAttribute.GetEnumDescription(CType(fldValue, [Enum])), fldInfo.Name)
            End If

            ' Empty attribute values are filled with defaults: the caption from the enum
            ' description, the tooltip from the caption, and the image key from the field name.
            If String.IsNullOrEmpty(commandAttr.Caption) Then
                commandAttr.Caption = EnumDescriptionAttribute.GetEnumDescription(CType(fldValue, [Enum]))
            End If
            If String.IsNullOrEmpty(commandAttr.ToolTip) Then
                commandAttr.ToolTip = "Context menu command: " & commandAttr.Caption
            End If
            If String.IsNullOrEmpty(commandAttr.ImageKey) Then
                commandAttr.ImageKey = CStr(fldInfo.Name)
            End If

            ' The page attribute opens a submenu only when the caller asks for submenus; otherwise
            ' it just starts a separator group in the flat menu.
            If bCreateSubMenus AndAlso pageAttr IsNot Nothing Then
                If String.IsNullOrEmpty(pageAttr.Caption) Then
                    pageAttr.Caption = EnumDescriptionAttribute.GetEnumDescription(CType(fldValue, [Enum]))
                End If
                If String.IsNullOrEmpty(pageAttr.ImageKey) Then
                    pageAttr.ImageKey = CStr(fldInfo.Name)
                End If
                Dim newDxSubMenuItem As DXSubMenuItem = New DXSubMenuItem(pageAttr.Caption)
                rootMenu.Items.Add(newDxSubMenuItem)
                ' The submenu starts a visual group when the member asks for it or carries a group
                ' attribute.
                newDxSubMenuItem.BeginGroup = (commandAttr.BeginGroup OrElse (Not groupAttr Is Nothing))
                dxMenu = newDxSubMenuItem
            End If

            Dim newMnuItem As DXMenuItem
            ' IsCheckItem selects a DXMenuCheckItem, whose initial state comes from the
            ' attribute's Checked value; otherwise a plain item is made.
            If commandAttr.IsCheckItem Then
                newMnuItem = New DXMenuCheckItem With {
                    .[Checked] = commandAttr.[Checked]
                }
            Else
                newMnuItem = New DXMenuItem()
            End If
            ' A page or group attribute on the member also starts a group, so the first item in a
            ' new submenu or group is set off from the previous one.
            newMnuItem.BeginGroup = (commandAttr.BeginGroup OrElse (Not groupAttr Is Nothing) OrElse (Not pageAttr Is Nothing))
            newMnuItem.Caption = commandAttr.Caption
            newMnuItem.Enabled = commandAttr.Enabled
            ' The tag is the command's identity for click handling. For example, member Copy of
            ' enum MyApp.Commands gives "MyApp.Commands.Copy".
            newMnuItem.Tag = (enumType.FullName & "." & fldInfo.Name)
            If Not String.IsNullOrEmpty(commandAttr.ImageKey) Then
                ' Images are looked up by key in both sizes; the key defaults to the field name
                ' when the attribute gives none.
                newMnuItem.ImageOptions.Image = GlobalImages.GetImage16x16(commandAttr.ImageKey)
                newMnuItem.ImageOptions.LargeImage = GlobalImages.GetImage32x32(commandAttr.ImageKey)
            Else
                newMnuItem.ImageOptions.Image = GlobalImages.GetImage16x16(newMnuItem.Caption)
                newMnuItem.ImageOptions.LargeImage = GlobalImages.GetImage32x32(newMnuItem.Caption)
            End If

            ' The item goes to dxMenu, which is either the caller's menu or the latest page
            ' submenu.
            dxMenu.Items.Add(newMnuItem)
        Next fldValue
    End Sub


    ''' <summary>
    ''' Creates menu items from the Ribbon Page Group items
    ''' </summary>
    Public Shared Sub ImportMenuItmesFromRibonPageGroup(dxMenu As DXSubMenuItem, grp As RibbonPageGroup)
        ' A separator is needed before the first imported item only when the target menu already
        ' has items.
        Dim bNeedBeginGroup As Boolean = (dxMenu.Items.Count > 0)

        For Each ic As BarItemLink In grp.ItemLinks
            ' Ribbon items with an empty caption or that are disabled are skipped and produce no
            ' menu item.
            If ic.Item.Caption <> "" AndAlso ic.Item.Enabled Then
                If TypeOf ic.Item Is BarCheckItem Then
                    ' The click lambda calls PerformClick on the ribbon item, so the ribbon's own
                    ' handlers run and the two controls share one command path.
                    Dim nItm As New DXMenuCheckItem(ic.Item.Caption, CType(ic.Item, BarCheckItem).Checked, ic.Item.Glyph,
                                                      Sub() ic.Item.PerformClick())
                    ' The group flag is set when a separator is pending or when the ribbon link
                    ' itself begins a group.
                    nItm.BeginGroup = (bNeedBeginGroup Or ic.BeginGroup)
                    nItm.Tag = ic.Item.Tag
                    nItm.ImageOptions.Image = ic.Item.Glyph
                    ' When the ribbon item has no glyph, both image sizes are looked up by
                    ' caption; the large image is set only in this case.
                    If nItm.ImageOptions.Image Is Nothing Then
                        nItm.ImageOptions.Image = GlobalImages.GetImage16x16(nItm.Caption)
                        nItm.ImageOptions.LargeImage = GlobalImages.GetImage32x32(nItm.Caption)
                    End If
                    dxMenu.Items.Add(nItm)
                    ' Once one item is added, the pending separator is used up and later items
                    ' follow the ribbon's own grouping.
                    bNeedBeginGroup = False
                ElseIf TypeOf ic.Item Is BarButtonItem Then
                    Dim nItm As New DXMenuItem(ic.Item.Caption, Sub() ic.Item.PerformClick())
                    nItm.BeginGroup = (bNeedBeginGroup Or ic.BeginGroup)
                    nItm.Tag = ic.Item.Tag
                    nItm.ImageOptions.Image = ic.Item.Glyph
                    If nItm.ImageOptions.Image Is Nothing Then
                        nItm.ImageOptions.Image = GlobalImages.GetImage16x16(nItm.Caption)
                        nItm.ImageOptions.LargeImage = GlobalImages.GetImage32x32(nItm.Caption)
                    End If
                    dxMenu.Items.Add(nItm)
                    bNeedBeginGroup = False
                End If
            End If
        Next ic
    End Sub

    ''' <summary>
    ''' Creates menu items from the RibbonPage
    ''' </summary>
    Public Shared Sub ImportMenuItemsFromRibbonPage(dxMenu As DXSubMenuItem, page As RibbonPage)
        For Each grp As RibbonPageGroup In page.Groups
            ' prevMenuCount holds the index of the last existing item, so prevMenuCount + 1 is
            ' where the group's first new item will be. For example, with 3 items it is 2; if the
            ' group adds 2 items, the count of 5 is greater than 3 and item 3 begins a group. In
            ' an empty menu it is -1, so item 0 is marked.
            Dim prevMenuCount As Integer = dxMenu.Items.Count - 1
            ImportMenuItmesFromRibonPageGroup(dxMenu, grp)
            ' A group that adds nothing leaves the count unchanged and no item is marked.
            If dxMenu.Items.Count > prevMenuCount + 1 Then dxMenu.Items(prevMenuCount + 1).BeginGroup = True
        Next grp
    End Sub

    ''' <summary>
    ''' Creates menu items from the RibbonControl
    ''' </summary>
    Public Shared Sub ImportMenuItemsFromRibbonControl(dxMenu As DXSubMenuItem, ribon As RibbonControl)
        For Each page As RibbonPage In ribon.Pages
            If Not page.Visible Then Exit Sub
            ' Same indexing as in ImportMenuItemsFromRibbonPage, applied per page, so each page's
            ' first imported item starts a group.
            Dim prevMenuCount As Integer = dxMenu.Items.Count - 1
            ImportMenuItemsFromRibbonPage(dxMenu, page)
            If dxMenu.Items.Count > prevMenuCount + 1 Then dxMenu.Items(prevMenuCount + 1).BeginGroup = True
        Next page
    End Sub


    ''' <summary>
    ''' Imports menu items from an enum and marks them as checkable
    ''' </summary>
    ''' <param name="dxMenu">DevExpress Sub Menu to import into</param>
    ''' <param name="enumType">Enum type to get the items from</param>
    ''' <param name="fldValue">If non-negative, this value is used to define items check state</param>
    ''' <param name="bIsFlag">
    ''' Flags combination enum (when more than one command is enabled)? Otherwise, there is a special command for "Not pressed" state
    ''' </param>
    Public Shared Sub ImportMenuCheckItemsFromEnum(dxMenu As DXSubMenuItem, enumType As System.Type, Optional fldValue As Long = -1, Optional bIsFlag As Boolean = False)
        ' As in ImportMenuItemsFromEnum, page submenus are added to the root and dxMenu then
        ' points at the newest one.
        Dim rootMenu As DXSubMenuItem = dxMenu

        For Each enumValue As Object In [Enum].GetValues(enumType)
            Dim fldInfo As System.Reflection.FieldInfo = enumType.GetField([Enum].GetName(enumType, enumValue))
            Dim pageAttr As MenuPageAttribute = CType(Attribute.GetCustomAttribute(fldInfo, GetType(MenuPageAttribute), True), MenuPageAttribute)
            Dim groupAttr As MenuGroupAttribute = CType(Attribute.GetCustomAttribute(fldInfo, GetType(MenuGroupAttribute), True), MenuGroupAttribute)
            Dim commandAttr As MenuItemAttribute = CType(Attribute.GetCustomAttribute(fldInfo, GetType(MenuItemAttribute), True), MenuItemAttribute)
            If commandAttr Is Nothing Then
                commandAttr = New MenuItemAttribute(EnumDescriptionAttribute.GetEnumDescription(CType(enumValue, [Enum])), fldInfo.Name)
            End If

            ' The default of -1 leaves each item's check state as its attribute gives it; zero or
            ' more overrides it for every member.
            If fldValue >= 0 Then
                If bIsFlag Then
                    ' In flag mode a member is checked when any of its bits are set in fldValue.
                    ' For example, fldValue 5 checks member 4 (5 And 4 = 4) and leaves member 2
                    ' unchecked (5 And 2 = 0); a member with value 0 is never checked here.
                    commandAttr.Checked = ((fldValue And CLng(enumValue)) <> CLng(0))
                Else
                    ' Otherwise only the member whose value equals fldValue is checked. For
                    ' example, fldValue 2 checks just the member with value 2, giving radio-like
                    ' behaviour.
                    commandAttr.Checked = (fldValue = CLng(Convert.ToInt64(enumValue)))
                End If
            End If

            ' Defaults are filled as in ImportMenuItemsFromEnum so the caption is never left empty
            ' when a description exists.
            If String.IsNullOrEmpty(commandAttr.Caption) Then
                commandAttr.Caption = EnumDescriptionAttribute.GetEnumDescription(CType(enumValue, [Enum]))
            End If

            If String.IsNullOrEmpty(commandAttr.ToolTip) Then
                commandAttr.ToolTip = "Context menu command: " & commandAttr.Caption
            End If

            If String.IsNullOrEmpty(commandAttr.ImageKey) Then
                commandAttr.ImageKey = CStr(fldInfo.Name)
            End If

            Dim bIsSubMenuNeeded As Boolean = True
            If bIsSubMenuNeeded AndAlso pageAttr IsNot Nothing Then
                If String.IsNullOrEmpty(pageAttr.Caption) Then
                    pageAttr.Caption = EnumDescriptionAttribute.GetEnumDescription(CType(enumValue, [Enum]))
                End If
                If String.IsNullOrEmpty(pageAttr.ImageKey) Then
                    pageAttr.ImageKey = CStr(fldInfo.Name)
                End If
                ' Each page attribute opens a new submenu under the root, and it begins a group
                ' when the item or group attribute asks for one.
                Dim newDxSubMenuItem As DXSubMenuItem = New DXSubMenuItem(pageAttr.Caption)
                rootMenu.Items.Add(newDxSubMenuItem)
                newDxSubMenuItem.BeginGroup = ((commandAttr.BeginGroup) OrElse (Not groupAttr Is Nothing))
                dxMenu = newDxSubMenuItem
            End If

            ' Every member becomes a check item here, whatever its IsCheckItem setting, and no
            ' image is assigned.
            Dim newMnuItem As New DXMenuCheckItem With {
            .[Checked] = commandAttr.[Checked]
        }
            ' Grouping follows the same rule as the plain import: the item's own flag, or a group
            ' or page attribute on the member.
            newMnuItem.BeginGroup = ((commandAttr.BeginGroup) OrElse (Not groupAttr Is Nothing OrElse (Not pageAttr Is Nothing)))
            newMnuItem.Caption = commandAttr.Caption
            newMnuItem.Enabled = commandAttr.Enabled
            ' Same tag format as ImportMenuItemsFromEnum, so shared click handling can resolve the
            ' command.
            newMnuItem.Tag = (enumType.FullName & "." & fldInfo.Name)
            dxMenu.Items.Add(newMnuItem)
        Next enumValue
    End Sub


    ''' <summary>
    ''' Helper to create a context menu for files and folders
    ''' </summary>
    Public Shared Sub ImportMenuItemsForFilePath(dxMenu As DXSubMenuItem, filePath As String)
        ' strFilePath0 is the working copy that the steps below adjust and that most menu actions
        ' receive.
        Dim strFilePath0 As String = filePath
        Dim strFilePath As String = strFilePath0.Trim(CChar(vbCr), CChar(vbLf), CChar(vbTab), " "c, "'"c)
        Try
            ' Relative paths produce no items, and so does any text that makes IsPathRooted throw.
            If Not System.IO.Path.IsPathRooted(strFilePath0) Then Exit Sub
        Catch ex As Exception
            Exit Sub
        End Try

        ' A wildcard pattern is reduced to its directory. For example, "C:\Data\*.txt" becomes
        ' "C:\Data".
        If (strFilePath0.Contains("*") OrElse strFilePath0.Contains("?")) Then strFilePath0 = System.IO.Path.GetDirectoryName(strFilePath0)
        ' This removes a ":suffix" after the last path segment, such as a line number. For
        ' example, in "C:\Logs\app.log:12" the last colon is at index 15 (more than 3) and the
        ' last segment contains it, so the path becomes "C:\Logs\app.log". The drive colon at
        ' index 1 does not trigger this.
        If strFilePath0.Substring(strFilePath0.LastIndexOf("\") + 1).Contains(":") And strFilePath0.LastIndexOf(":") > 3 Then
            strFilePath0 = strFilePath0.Substring(0, strFilePath0.LastIndexOf(":"))
        End If

        ' Only text that passes the path validator can produce menu entries; invalid text returns
        ' with the menu unchanged.
        If Not strFilePath0 Is Nothing AndAlso TextUtils.StringValidators.IsValidPath(strFilePath0, True) Then
            Dim bIsFilePath As Boolean = False
            Dim bIsDirectoryPath As Boolean = False
            If System.IO.File.Exists(strFilePath0) Then bIsFilePath = True
            ' An existing folder path is kept as it is. Otherwise GetDirectoryName gives the
            ' parent, and Directory.Exists returns False for Nothing.
            Dim dirPathFromFilePath0 As String = If(System.IO.Directory.Exists(strFilePath0), strFilePath0, System.IO.Path.GetDirectoryName(strFilePath0))
            ' A missing file in an existing folder gets the folder entries for its parent; an
            ' existing folder path gets the folder entries for itself.
            If System.IO.Directory.Exists(dirPathFromFilePath0) Then bIsDirectoryPath = True

            ' When no file exists but a folder was found, the actions target that folder instead
            ' of the missing file.
            If Not bIsFilePath Then
                If bIsDirectoryPath Then
                    strFilePath0 = dirPathFromFilePath0
                End If
            End If

            ' If neither a file nor a folder exists, nothing is added.
            If bIsFilePath Or bIsDirectoryPath Then
                ' The caption depends on the target: "Open file location" for a file, "Open
                ' folder" for a folder. It starts a new group after whatever the menu already
                ' holds.
                Dim newMItem As New DXMenuItem(String.Format("{0} in Windows Explorer", If(bIsFilePath, "Open file location", "Open folder")),
                                         Sub()
                                             Try
                                                 ' Each action is a prefixed string passed to
                                                 ' HandleHyperLink, which selects the operation by
                                                 ' its prefix; errors are reported through the
                                                 ' exception handler, not thrown out of the click.
                                                 HelpersUI.HandleHyperLink("showinfolder:" & strFilePath0)
                                             Catch ex As Exception
                                                 ExceptionHandler.HandleAppException(ex)
                                             End Try
                                         End Sub) With {
                    .BeginGroup = True,
                    .Tag = Nothing
                }
                newMItem.ImageOptions.Image = GlobalImages.GetImage16x16("OperatingSystem")
                newMItem.ImageOptions.LargeImage = GlobalImages.GetImage32x32("OperatingSystem")
                dxMenu.Items.Add(newMItem)

                ' Open, edit, share and mail entries are offered only for existing files, never
                ' for folders.
                If bIsFilePath Then
                    newMItem = New DXMenuItem("Open with default application",
                                                    Sub()
                                                        Try
                                                            HelpersUI.HandleHyperLink("start:" & strFilePath0)
                                                        Catch ex As Exception
                                                            ExceptionHandler.HandleAppException(ex)
                                                        End Try
                                                    End Sub) With {
                        .BeginGroup = False,
                        .Tag = Nothing
                    }
                    newMItem.ImageOptions.Image = GlobalImages.GetImage16x16("open")
                    newMItem.ImageOptions.LargeImage = GlobalImages.GetImage32x32("open")
                    dxMenu.Items.Add(newMItem)

                    newMItem = New DXMenuItem("Open with built in text editor",
                                                    Sub()
                                                        Try
                                                            HelpersUI.HandleHyperLink("builtinedit:" & strFilePath)
                                                        Catch ex As Exception
                                                            ExceptionHandler.HandleAppException(ex)
                                                        End Try
                                                    End Sub) With {
                        .BeginGroup = False,
                        .Tag = Nothing
                    }
                    newMItem.ImageOptions.Image = GlobalImages.GetImage16x16("edit")
                    newMItem.ImageOptions.LargeImage = GlobalImages.GetImage32x32("edit")
                    dxMenu.Items.Add(newMItem)

                    ' Share starts its own group, splitting the open and edit entries from the
                    ' sending entries.
                    newMItem = New DXMenuItem("Share file",
                                                    Sub()
                                                        Try
                                                            HelpersUI.HandleHyperLink("share:" & strFilePath0)
                                                        Catch ex As Exception
                                                            ExceptionHandler.HandleAppException(ex)
                                                        End Try
                                                    End Sub) With {
                        .BeginGroup = True,
                        .Tag = Nothing
                    }
                    newMItem.ImageOptions.Image = GlobalImages.GetImage16x16("share")
                    newMItem.ImageOptions.LargeImage = GlobalImages.GetImage32x32("share")
                    dxMenu.Items.Add(newMItem)

                    newMItem = New DXMenuItem("Send as e-mail attachment",
                                                    Sub()
                                                        Try
                                                            HelpersUI.HandleHyperLink("sendattachment:" & strFilePath0)
                                                        Catch ex As Exception
                                                            ExceptionHandler.HandleAppException(ex)
                                                        End Try
                                                    End Sub) With {
                        .BeginGroup = False,
                        .Tag = Nothing
                    }
                    newMItem.ImageOptions.Image = GlobalImages.GetImage16x16("mail")
                    newMItem.ImageOptions.LargeImage = GlobalImages.GetImage32x32("mail")
                    dxMenu.Items.Add(newMItem)
                End If

                ' The system context menu entry is added for both files and folders, and its
                ' caption says which one it covers.
                newMItem = New DXMenuItem($"System context menu{If(bIsFilePath, "", " for the folder")}",
                                                    Sub()
                                                        Try
                                                            HelpersUI.HandleHyperLink("wincontextmenu:" & strFilePath0)
                                                        Catch ex As Exception
                                                            ExceptionHandler.HandleAppException(ex)
                                                        End Try
                                                    End Sub) With {
                        .BeginGroup = True,
                        .Tag = Nothing
                    }
                newMItem.ImageOptions.Image = GlobalImages.GetImage16x16("properties")
                newMItem.ImageOptions.LargeImage = GlobalImages.GetImage32x32("properties")
                dxMenu.Items.Add(newMItem)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Creating searched menu context menu for the given text
    ''' </summary>
    Public Shared Sub ImportMenuItemsForWebSearch(dxMenu As DXSubMenuItem, textToSearch As String)
        ' Empty or whitespace text adds no search entries.
        If Not String.IsNullOrWhiteSpace(textToSearch) Then
            ' Line breaks and tabs become spaces so the caption stays on one line and the query is
            ' a single phrase.
            textToSearch = textToSearch.ReplaceAll(New Char() {CChar(vbCr), CChar(vbLf), CChar(vbTab)}, " ")
            Dim newMItem As DXMenuItem
            ' The caption shows at most 25 characters of the text, while the query uses up to 255.
            Dim strItemText As String = StringHelpers.TruncateForDisplay(textToSearch, 25, True).Replace(vbCrLf, " ")
            Dim strItemText2 As String = StringHelpers.TruncateForDisplay(textToSearch, 255, False).Replace(vbCrLf, " ")
            ' One handler serves all three items: it reads the URL from the clicked item's Tag, so
            ' each item only has to store its own URL.
            Dim handlerForStrings As EventHandler = Sub(s, e)
                                                        Try
                                                            HelpersUI.HandleHyperLink(s.Tag.ToString())
                                                        Catch ex As Exception
                                                            CommonServiceProviders.ExceptionHandler.HandleAppException(ex)
                                                        End Try
                                                    End Sub

            newMItem = New DXMenuItem() With {
                   .BeginGroup = True,
                   .Caption = $"Search '{strItemText}' on Google",
                   .Tag = "https://www.google.com/search?q=" & Uri.EscapeDataString(strItemText2)
               }
            ' The handler is attached before the item is added; only the first search item begins
            ' a group.
            AddHandler DirectCast(newMItem, DXMenuItem).Click, handlerForStrings : dxMenu.Items.Add(newMItem)

            newMItem = New DXMenuItem() With {
            .Caption = $"Search '{strItemText}' on Bing",
            .Tag = "https://www.bing.com/search?q=" & Uri.EscapeDataString(strItemText2)
        }
            AddHandler DirectCast(newMItem, DXMenuItem).Click, handlerForStrings : dxMenu.Items.Add(newMItem)

            newMItem = New DXMenuItem() With {
            .Caption = $"Search '{strItemText}' on Stack Exchange",
            .Tag = "https://stackexchange.com/search?q=" & Uri.EscapeDataString(strItemText2)
        }
            AddHandler DirectCast(newMItem, DXMenuItem).Click, handlerForStrings : dxMenu.Items.Add(newMItem)
        End If
    End Sub


    ''' <summary>
    ''' Helper menu items for grid developer to inspect cell value
    ''' </summary>
    Public Shared Sub ImportMenuItemsForGridVisualizes(dxMenu As DXSubMenuItem, cellText As String)
        Dim bCanRunDiagnosticTools As Boolean = True

        ' Whitespace-only or empty cell text produces no export items.
        If Not String.IsNullOrWhiteSpace(cellText) Then
            Dim newMItem As DXMenuItem = New DXMenuItem() With {
                .BeginGroup = True,
                .Caption = "Show in 'Notepad'"
            }
            ' The lambda captures cellText, so the click uses the value from when the menu was
            ' built.
            AddHandler newMItem.Click, Sub(s, e)
                                           Try
                                               WinForms.WinHelpers.ExternalWinPrograms.ShowInNotepad(cellText)
                                           Catch ex As Exception
                                               CommonServiceProviders.ExceptionHandler.HandleAppException(ex)
                                           End Try
                                       End Sub
            dxMenu.Items.Add(newMItem)


            If bCanRunDiagnosticTools Or Debugger.IsAttached Then
                ' The save entries write the captured cellText to a file the user picks, then
                ' report the saved path.
                newMItem = New DXMenuItem() With {
                    .Caption = "Save as ASCII text file..."
                }
                AddHandler newMItem.Click, Sub(s, e)
                                               Try
                                                   Dim strFilePath As String = ServiceProviders.Instance.GetProvider(Of AlreLor.Services.UI.ICommonDialogsService).ShowSaveFile("", WinForms.Services.WinCommonDialogsService.GetAllKnownDialogFilter(), Nothing, 0)
                                                   ' Nothing from the dialog means the user cancelled,
                                                   ' so no file is written.
                                                   If strFilePath Is Nothing Then Return
                                                   ' Encoding.ASCII replaces every character outside
                                                   ' ASCII with '?' in the file.
                                                   System.IO.File.WriteAllText(strFilePath, cellText, System.Text.Encoding.ASCII)
                                                   HelpersUI.ReportFileSaved(strFilePath)
                                               Catch ex As Exception
                                                   CommonServiceProviders.ExceptionHandler.HandleAppException(ex)
                                               End Try
                                           End Sub
                dxMenu.Items.Add(newMItem)


                newMItem = New DXMenuItem() With {
                    .Caption = "Save as UTF8-BOM text file..."
                }
                AddHandler newMItem.Click, Sub(s, e)
                                               Try
                                                   Dim strFilePath As String = ServiceProviders.Instance.GetProvider(Of AlreLor.Services.UI.ICommonDialogsService).ShowSaveFile("", WinForms.Services.WinCommonDialogsService.GetAllKnownDialogFilter(), Nothing, 0)
                                                   If strFilePath Is Nothing Then Return
                                                   ' File.WriteAllText with Encoding.UTF8 writes a byte
                                                   ' order mark first, as the caption says.
                                                   System.IO.File.WriteAllText(strFilePath, cellText, System.Text.Encoding.UTF8)
                                                   HelpersUI.ReportFileSaved(strFilePath)
                                               Catch ex As Exception
                                                   CommonServiceProviders.ExceptionHandler.HandleAppException(ex)
                                               End Try
                                           End Sub
                dxMenu.Items.Add(newMItem)


                newMItem = New DXMenuItem() With {
                    .Caption = "Convert from Base64 string and save to binary file..."
                }
                AddHandler newMItem.Click, Sub(s, e)
                                               Try
                                                   ' The pattern finds a data URI such as
                                                   ' data:image/png;base64,<payload>" and captures the
                                                   ' MIME type, the encoding name and the payload up to
                                                   ' the next quote. Singleline lets the payload span
                                                   ' line breaks, and ExplicitCapture keeps only the
                                                   ' named groups.
                                                   Dim regex As New System.Text.RegularExpressions.Regex("data:(?<mime>[\w\/\-\.]+);\s*(?<encoding>\w+),\s*(?<data>.*?)[\'\""]",
                                                                                                          System.Text.RegularExpressions.RegexOptions.IgnoreCase Or
                                                                                                          System.Text.RegularExpressions.RegexOptions.ExplicitCapture Or
                                                                                                          System.Text.RegularExpressions.RegexOptions.CultureInvariant Or
                                                                                                          System.Text.RegularExpressions.RegexOptions.Singleline)

                                                   Dim res As System.Text.RegularExpressions.Match = regex.Match(cellText)

                                                   ' When the pattern does not match, every group value
                                                   ' is an empty string, so the steps below fall back
                                                   ' to defaults.
                                                   Dim strMimetype As String = res.Groups("mime").Value
                                                   Dim strEncoding As String = res.Groups("encoding").Value
                                                   Dim strData As String = res.Groups("data").Value

                                                   ' The suggested extension comes from the MIME type
                                                   ' and is "dat" when there is no type or it is not
                                                   ' recognised, so the default name is at least
                                                   ' "file.dat".
                                                   Dim strExt As String = "dat"
                                                   If Not String.IsNullOrEmpty(strMimetype) Then
                                                       strExt = MimeTypes.GetExtension(strMimetype)
                                                       If String.IsNullOrWhiteSpace(strExt) Then strExt = "dat"
                                                   End If
                                                   Dim strDefFilePath As String = "file." & strExt

                                                   Dim arr As Byte() = StringHelpers.Base64StringToByteArray(cellText)

                                                   ' The dialog opens with the derived default file
                                                   ' name; cancelling returns before any bytes are
                                                   ' written.
                                                   Dim strFilePath As String = ServiceProviders.Instance.GetProvider(Of AlreLor.Services.UI.ICommonDialogsService).ShowSaveFile(strDefFilePath, WinForms.Services.WinCommonDialogsService.GetAllKnownDialogFilter(), Nothing, 0)
                                                   If strFilePath Is Nothing Then Return
                                                   System.IO.File.WriteAllBytes(strFilePath, arr)
                                                   HelpersUI.ReportFileSaved(strFilePath)
                                               Catch ex As Exception
                                                   CommonServiceProviders.ExceptionHandler.HandleAppException(ex)
                                               End Try
                                           End Sub
                dxMenu.Items.Add(newMItem)


                newMItem = New DXMenuItem() With {
                    .Caption = "Convert from HEX string and save to binary file..."
                }
                AddHandler newMItem.Click, Sub(s, e)
                                               Try
                                                   ' The hex conversion runs before the dialog opens,
                                                   ' and any exception from it goes to the handler in
                                                   ' the Catch below.
                                                   Dim arr As Byte() = StringHelpers.FromHexString(cellText)

                                                   Dim strFilePath As String = ServiceProviders.Instance.GetProvider(Of AlreLor.Services.UI.ICommonDialogsService).ShowSaveFile("", WinForms.Services.WinCommonDialogsService.GetAllKnownDialogFilter(), Nothing, 0)
                                                   If strFilePath Is Nothing Then Return
                                                   System.IO.File.WriteAllBytes(strFilePath, arr)
                                                   HelpersUI.ReportFileSaved(strFilePath)
                                               Catch ex As Exception
                                                   CommonServiceProviders.ExceptionHandler.HandleAppException(ex)
                                               End Try
                                           End Sub
                ' Each export entry handles its own exceptions, so a failure on one click leaves
                ' the menu usable.
                dxMenu.Items.Add(newMItem)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Imports menu specific menu items for the given text string
    ''' </summary>
    Public Shared Sub ImportMenuItemsForSomeTextString(dxMenu As DXSubMenuItem, textString As String)
        ' Whitespace-only or empty text adds nothing at all.
        If Not String.IsNullOrWhiteSpace(textString) Then
            Try
                ' Path entries are tried first; any exception is shown only under a debugger, so
                ' the URL, search and export sections are still added.
                ImportMenuItemsForFilePath(dxMenu, textString)
            Catch ex As Exception
                If Debugger.IsAttached Then ExceptionHandler.HandleDebugException(ex)
            End Try

            ' Only a well-formed absolute URI gets the "open in browser" entry; plain words and
            ' relative paths do not.
            If Uri.IsWellFormedUriString(textString, UriKind.Absolute) Then
                Dim newMItem As New DXMenuItem()
                newMItem.ImageOptions.Image = GlobalImages.GetImage16x16("ViewOnWeb")
                newMItem.Caption = "Open this URL in default browser or application"
                AddHandler newMItem.Click, Sub(send, evt)
                                               Try
                                                   AlreLor.Utilities.ShellHelpers.Open(textString)
                                               Catch ex As Exception
                                                   CommonServiceProviders.ExceptionHandler.HandleAppException(ex)
                                               End Try
                                           End Sub
                dxMenu.Items.Add(newMItem)
            End If

            Try
                ' Each section goes into its own submenu, which is attached only if it received at
                ' least one item, so no empty submenus appear.
                Dim newSSubmenu As DXSubMenuItem = New DXSubMenuItem("Web search")

                newSSubmenu.BeginGroup = True
                ImportMenuItemsForWebSearch(newSSubmenu, textString)
                If newSSubmenu.Items.Count > 0 Then dxMenu.Items.Add(newSSubmenu)
            Catch ex As Exception
                If Debugger.IsAttached Then ExceptionHandler.HandleDebugException(ex)
            End Try

            Try
                Dim newSSubmenu As DXSubMenuItem = New DXSubMenuItem("Export text value")

                ' The export entries go under "Export text value"; a failure while building them
                ' is reported only under a debugger.
                ImportMenuItemsForGridVisualizes(newSSubmenu, textString)
                If newSSubmenu.Items.Count > 0 Then dxMenu.Items.Add(newSSubmenu)
            Catch ex As Exception
                If Debugger.IsAttached Then ExceptionHandler.HandleDebugException(ex)
            End Try
        End If
    End Sub


#End Region 'DevExpress Menu commands

#End Region '"Common DevExpress"

#Region "WinForms"

#End Region

End Class
