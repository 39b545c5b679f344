' Builds DevExpress ribbons from either an enum whose fields carry page, group and item
' attributes, or a flat string array with a small prefix syntax, and routes their clicks to caller
' callbacks. It also holds a printing link for one text block and a single call that registers the
' shared WinForms services. Each CreateRibbon overload creates a ribbon, applies the common style,
' adds it to the parent, fills it through the matching CreateRibbonButtons overload, and then sets
' minimize and header behavior from the page count. Clicks go through DefaultRibbonCommandHandler,
' which reduces the clicked item to a name string and calls either the executor or the check-state
' callback. Enum-built items get ids offset by a fixed constant, so GetRibonItemById and
' IsRibbonItemChecked can find them by enum value.
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Docking
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraEditors
Imports DevExpress.XtraLayout
Imports DevExpress.XtraPrinting
Imports AlreLor.Extensions
Imports AlreLor.Images
Imports System.Reflection
Imports AlreLor.Utilities
Imports System.ComponentModel
Imports AlreLor.WinForms.WorkingGui

''' <summary>
''' Every member is Shared, and the private constructor keeps the class from being instantiated.
''' </summary>
Public Class RibbonMenuHelpers
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Click handler shared by both CreateRibbon overloads. The name passed on is the item's Tag
    ''' when set, else its Caption. Enum-built items carry the enum field name in Tag, while
    ''' string-built items have no Tag and pass their caption with any +/- prefix already removed.
    ''' Check items go to checkstatechanged with the new Checked value and plain buttons go to
    ''' executor. Either callback may be Nothing and is then skipped. Errors from the callbacks are
    ''' reported to the app exception handler instead of propagating.
    ''' </summary>
    Public Shared Sub DefaultRibbonCommandHandler(sender As Object, e As ItemClickEventArgs, executor As Action(Of String, ItemClickEventArgs), checkstatechanged As Action(Of String, Boolean, ItemClickEventArgs))
        Try
            'Clear exceptionstack
            AlreLor.Services.GlobalExcStackReportingException.GlobalExceptionStackService?.Exceptions.Clear()

            ' Any other BarItem type leaves here, so only the two item kinds this class creates
            ' reach the callbacks.
            If TypeOf e.Item IsNot BarCheckItem AndAlso TypeOf e.Item IsNot BarButtonItem Then
                Exit Sub
            End If
            Dim ItemName As String = If(String.IsNullOrEmpty(e.Item.Tag?.ToString), e.Item.Caption, e.Item.Tag.ToString)

            If TypeOf e.Item Is BarCheckItem Then
                checkstatechanged?.Invoke(ItemName, CType(e.Item, BarCheckItem).Checked, e)
            ElseIf TypeOf e.Item Is BarButtonItem Then
                executor?.Invoke(ItemName, e)
            End If

        Catch ex As System.Reflection.TargetInvocationException
            ' A TargetInvocationException only wraps the underlying error, so its InnerException
            ' is the one reported.
            GlobalProperties.ExceptionHandler.HandleAppException(ex.InnerException)
        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Look and behavior shared by every ribbon made here; CreateRibbon then overrides
    ''' AllowMinimizeRibbon and Minimized according to how many pages were built.
    ''' </summary>
    Public Shared Sub SetUniversalRibbon(RibbonControl1 As RibbonControl)
        RibbonControl1.RibbonStyle = RibbonControlStyle.Office2019
        RibbonControl1.MdiMergeStyle = RibbonMdiMergeStyle.Always
        RibbonControl1.PopupShowMode = PopupShowMode.Inplace
        RibbonControl1.ShowPageHeadersMode = ShowPageHeadersMode.ShowOnMultiplePages
        RibbonControl1.ShowApplicationButton = DevExpress.Utils.DefaultBoolean.False
        RibbonControl1.AllowMinimizeRibbon = True
        RibbonControl1.Minimized = False
    End Sub

    ''' <summary>
    ''' Enum overload: one item per enum field. The ribbon is docked to the top and added to
    ''' parentCtrl before its buttons exist. The click handler is attached only when executor is
    ''' given, so passing only checkstatechanged produces check items that report nothing.
    ''' </summary>
    Public Shared Function CreateRibbon(parentCtrl As Windows.Forms.Control, enumType As Type, Optional executor As Action(Of String, ItemClickEventArgs) = Nothing, Optional checkstatechanged As Action(Of String, Boolean, ItemClickEventArgs) = Nothing) As RibbonControl
        Dim RibbonControl1 = New RibbonControl()
        RibbonControl1.BeginInit()
        RibbonControl1.Name = "RibbonControl1"
        RibbonControl1.Dock = DockStyle.Top

        SetUniversalRibbon(RibbonControl1)

        parentCtrl.Controls.Add(RibbonControl1)

        'Add buttons
        CreateRibbonButtons(RibbonControl1, enumType)

        'Setup ribbon
        If RibbonControl1.Pages.Count > 1 Then
            ' With several pages the ribbon starts minimized to its tab headers and can be
            ' toggled. With one page the header goes into the form caption, and the ribbon stays
            ' open and cannot be minimized.
            RibbonControl1.ShowPageHeadersInFormCaption = DevExpress.Utils.DefaultBoolean.False
            RibbonControl1.AllowMinimizeRibbon = True
            RibbonControl1.Minimized = True
        Else
            RibbonControl1.ShowPageHeadersInFormCaption = DevExpress.Utils.DefaultBoolean.True
            RibbonControl1.AllowMinimizeRibbon = False
            RibbonControl1.Minimized = False
        End If

        'Set first page active
        RibbonControl1.SelectedPage = RibbonControl1.Pages(0)
        ' Pages(0) exists as soon as the enum has one value, because the first field always opens
        ' a page.
        RibbonControl1.EndInit()

        ' Cancel the shortcut if the ribbon's container is not the active control.
        AddHandler RibbonControl1.Manager.ShortcutItemClick,
            Sub(s, e)
                ' Cancels the shortcut unless the control hosting this ribbon is the active
                ' control of the next container up. Three container kinds are tried in turn: a
                ' LayoutControl, a dock panel's ControlContainer (checked through its Panel), then
                ' any ContainerControl. If the ribbon has no grandparent, or it is none of these,
                ' the shortcut runs.
                Dim container = TryCast(CType(s, RibbonBarManager).Ribbon?.Parent?.Parent, LayoutControl)
                If container IsNot Nothing AndAlso container.ActiveControl IsNot CType(s, RibbonBarManager).Ribbon.Parent Then
                    e.Cancel = True
                    Exit Sub
                End If
                Dim DockPanelControlcontainer = TryCast(CType(s, RibbonBarManager).Ribbon?.Parent?.Parent, ControlContainer)
                If DockPanelControlcontainer IsNot Nothing AndAlso DockPanelControlcontainer.Panel.ActiveControl IsNot CType(s, RibbonBarManager).Ribbon.Parent Then
                    e.Cancel = True
                    Exit Sub
                End If
                Dim Xtracontainer = TryCast(CType(s, RibbonBarManager).Ribbon?.Parent?.Parent, ContainerControl)

                If Xtracontainer IsNot Nothing AndAlso Xtracontainer.ActiveControl IsNot CType(s, RibbonBarManager).Ribbon.Parent Then e.Cancel = True
            End Sub

        ' Here the handler runs directly inside the click event, unlike the string overload, which
        ' runs it through WorkingIndicator.
        If executor IsNot Nothing Then AddHandler RibbonControl1.ItemClick, Sub(sender, e) DefaultRibbonCommandHandler(sender, e, Sub(cmd, item) executor(cmd, item), checkstatechanged)

        Return RibbonControl1
    End Function
    ''' <summary>
    ''' Walks the enum values in Enum.GetValues order, which follows the underlying values rather
    ''' than declaration order. A MenuPage attribute opens a new page, a MenuGroup attribute opens a
    ''' new group on the current page, and every field then adds one item to the current group.
    ''' Example: fields A [MenuPage], B, C [MenuGroup] give one page with group Actions holding A
    ''' and B, then a second group holding C. With insertPosition of 0 or more, each new page goes
    ''' to that same index, so several pages from one call end up in reverse order.
    ''' </summary>
    Public Shared Sub CreateRibbonButtons(RibbonControl1 As RibbonControl, enumType As Type, Optional insertPosition As Integer = -1)
        'Create pages

        '---(temp)---
        Dim visibleRibbonPage As RibbonPage = Nothing     ' Visible Page (Text...
        ' Current page and group. Opening a page resets the group, so the first item on a new page
        ' creates one.
        Dim visibleRibbonGroup As RibbonPageGroup = Nothing       ' Visible Group (Edit...

        For Each itemValue In [Enum].GetValues(enumType)

            ' Attributes sit on the enum field, so the field is looked up by the value's name.
            Dim fieldInfo = enumType.GetField([Enum].GetName(enumType, itemValue))

            Dim RibbonpageAttrib = CType(Attribute.GetCustomAttribute(fieldInfo, GetType(MenuPageAttribute), True), MenuPageAttribute)
            Dim groupAttrib As MenuGroupAttribute = CType(Attribute.GetCustomAttribute(fieldInfo, GetType(MenuGroupAttribute), True), MenuGroupAttribute)
            Dim ribbonItemAttrib = CType(Attribute.GetCustomAttribute(fieldInfo, GetType(MenuItemAttribute), True), MenuItemAttribute)

            If RibbonpageAttrib IsNot Nothing OrElse visibleRibbonPage Is Nothing Then 'Attrib given or first page or new visible page

                '--- Page name and attrib values ------------------
                Dim pageName As String
                Dim pageImage As String
                ' Only the first field can lack a page attribute here; it gets the page Menu.
                ' Otherwise empty Caption and ImageKey values are filled on the attribute object
                ' itself, from the enum description and the field name.
                If RibbonpageAttrib Is Nothing Then
                    pageName = "Menu"
                    pageImage = Nothing
                Else
                    'Set Menuitem caption to description if Not allready set
                    If String.IsNullOrEmpty(RibbonpageAttrib.Caption) Then
                        RibbonpageAttrib.Caption = EnumDescriptionAttribute.GetEnumDescription(itemValue)
                    End If

                    'Set ImageKey To value  if Not allready set
                    If String.IsNullOrEmpty(RibbonpageAttrib.ImageKey) Then RibbonpageAttrib.ImageKey = fieldInfo.Name
                    pageName = RibbonpageAttrib.Caption
                    pageImage = RibbonpageAttrib.ImageKey
                End If


                Dim NewRibbonPage = New RibbonPage()
                ' Name and Text both take the caption, so two pages with the same caption also
                ' share a Name.
                NewRibbonPage.Name = pageName
                NewRibbonPage.Text = pageName
                NewRibbonPage.Visible = True
                If insertPosition < 0 Then
                    'Add to Last position
                    RibbonControl1.Pages.Add(NewRibbonPage)
                Else
                    'Insert at specified location if 0 or greater
                    RibbonControl1.Pages.Insert(insertPosition, NewRibbonPage)
                End If

                ' Clearing the group makes the next step open a group on the new page, even when
                ' the field has no group attribute.
                visibleRibbonPage = NewRibbonPage
                visibleRibbonGroup = Nothing
            End If


            If groupAttrib IsNot Nothing OrElse visibleRibbonGroup Is Nothing Then 'Attrib given or first group on Page or New Visible Page

                '--- Group name and attrib values ------------------
                Dim groupName As String
                Dim groupImage As String
                ' The default group name here is Actions; the string overload uses Commands
                ' instead.
                If groupAttrib Is Nothing Then
                    groupName = "Actions"
                    groupImage = Nothing
                Else
                    'Set Menuitem caption to description if Not allready set
                    If String.IsNullOrEmpty(groupAttrib.Caption) Then groupAttrib.Caption = EnumDescriptionAttribute.GetEnumDescription(itemValue)

                    'Set ImageKey To value  if Not allready set
                    If String.IsNullOrEmpty(groupAttrib.ImageKey) Then groupAttrib.ImageKey = fieldInfo.Name
                    groupName = groupAttrib.Caption
                    groupImage = groupAttrib.ImageKey
                End If

                Dim NewRibbonGroup = New RibbonPageGroup()
                NewRibbonGroup.Text = groupName
                ' visibleRibbonPage is set at this point, because the page step above always runs
                ' for the first field.
                visibleRibbonPage.Groups.Add(NewRibbonGroup)

                visibleRibbonGroup = NewRibbonGroup
            End If

            '-------- Create item ---------------------------------------------------------

            'Use defaults if no attrib for menuitem
            If ribbonItemAttrib Is Nothing Then ribbonItemAttrib = New MenuItemAttribute(EnumDescriptionAttribute.GetEnumDescription(itemValue), fieldInfo.Name)

            'Set Menuitem caption to description if Not allready set
            If String.IsNullOrEmpty(ribbonItemAttrib.Caption) Then
                ' Reached only when an attribute exists but has an empty Caption; a field with no
                ' MenuItem attribute already got its description through the constructor above.
                ribbonItemAttrib.Caption = EnumDescriptionAttribute.GetEnumDescription(itemValue)
            End If

            'Set Menuitem tooltip to description if Not allready set
            If String.IsNullOrEmpty(ribbonItemAttrib.ToolTip) Then ribbonItemAttrib.ToolTip = visibleRibbonGroup.Text & ": " & ribbonItemAttrib.Caption

            'Set ImageKey To value  if Not allready set
            If String.IsNullOrEmpty(ribbonItemAttrib.ImageKey) Then ribbonItemAttrib.ImageKey = fieldInfo.Name

            Dim btn As DevExpress.XtraBars.BarItem
            If ribbonItemAttrib.IsCheckItem Then
                btn = New BarCheckItem With {.Checked = ribbonItemAttrib.Checked}
            Else
                btn = New BarButtonItem
            End If

            Dim ItemName = ribbonItemAttrib.Caption
            Dim ImageName = ribbonItemAttrib.ImageKey

            ' The Id is the enum value plus the same offset GetRibonItemById adds, so callers look
            ' items up by enum value; value 3 gives Id 123456792.
            btn.Id = CInt(123456789 + itemValue)
            btn.Caption = ItemName
            ' With caption Save in group File and no tooltip, the default tooltip is "File: Save",
            ' so Description becomes "Save: File: Save".
            btn.Description = ItemName & ": " & ribbonItemAttrib.ToolTip
            btn.RibbonStyle = RibbonItemStyles.All
            ' The shortcut comes straight from the attribute; the ShortcutItemClick handler in
            ' CreateRibbon decides whether it fires.
            btn.ItemShortcut = New BarShortcut(ribbonItemAttrib.Shortcut)
            btn.ShowItemShortcut = DevExpress.Utils.DefaultBoolean.True 'Mayby option here
            btn.Enabled = ribbonItemAttrib.Enabled
            btn.Hint = ribbonItemAttrib.ToolTip
            ' Tag holds the field name, which DefaultRibbonCommandHandler passes to the executor
            ' in place of the caption, so a changed caption keeps the same command string.
            btn.Tag = fieldInfo.Name
            If Not String.IsNullOrEmpty(ribbonItemAttrib.ImageKey) Then
                btn.Glyph = GlobalProperties.GlobalImages.GetImage16x16(ImageName)
                btn.LargeGlyph = GlobalProperties.GlobalImages.GetImage32x32(ImageName)
            End If

            ' The item is registered with the ribbon's item collection first; the group shows a
            ' link to it, not the item itself.
            RibbonControl1.Items.Add(btn)

            Dim bli = visibleRibbonGroup.ItemLinks.Add(btn)
            ' BeginGroup draws a separator before this link inside its group.
            bli.BeginGroup = ribbonItemAttrib.BeginGroup
        Next
    End Sub

    ''' <summary>
    ''' With commands Nothing or empty, the ribbon gets no pages and no page is selected.
    ''' </summary>
    Public Shared Function CreateRibbon(parentCtrl As Windows.Forms.Control, Optional commands() As String = Nothing, Optional executor As Action(Of String, ItemClickEventArgs) = Nothing, Optional checkstatechanged As Action(Of String, Boolean, ItemClickEventArgs) = Nothing) As RibbonControl
        ' Same steps as the enum overload, but command names are captions, no shortcuts are set,
        ' and clicks run through WorkingIndicator.
        Dim RibbonControl1 = New RibbonControl()
        RibbonControl1.BeginInit()
        RibbonControl1.Name = "RibbonControl1"

        RibbonControl1.Dock = DockStyle.Top

        SetUniversalRibbon(RibbonControl1)

        parentCtrl.Controls.Add(RibbonControl1)

        If commands IsNot Nothing Then
            'Add buttons
            CreateRibbonButtons(RibbonControl1, commands)

            'Setup ribbon
            If RibbonControl1.Pages.Count > 1 Then
                RibbonControl1.ShowPageHeadersInFormCaption = DevExpress.Utils.DefaultBoolean.False
                RibbonControl1.AllowMinimizeRibbon = True
                RibbonControl1.Minimized = True
            Else
                RibbonControl1.ShowPageHeadersInFormCaption = DevExpress.Utils.DefaultBoolean.True
                RibbonControl1.AllowMinimizeRibbon = False
                RibbonControl1.Minimized = False
            End If

            'Set first page active
            If RibbonControl1.Pages.Count > 0 Then RibbonControl1.SelectedPage = RibbonControl1.Pages(0)
        End If


        RibbonControl1.EndInit()
        ' The click awaits WorkingIndicator.Current.Execute, which receives parentCtrl and a
        ' delegate calling DefaultRibbonCommandHandler. Errors from the callbacks are already
        ' caught inside that handler.
        If executor IsNot Nothing Then AddHandler RibbonControl1.ItemClick, Async Sub(sender, e) Await WorkingIndicator.Current.Execute(parentCtrl, True, Sub() DefaultRibbonCommandHandler(sender, e, Sub(cmd, item) executor(cmd, item), checkstatechanged), True)
        Return RibbonControl1
    End Function

    ''' <summary>
    ''' Parses a flat list. "||Name" opens a page, "|Name" opens a group on the current page, and ""
    ''' makes the next button start a separator; anything else is a button. A button "Caption|Image"
    ''' takes its image key after the first bar; without a bar, the key is the caption with special
    ''' characters and spaces removed. A leading + or - makes a check item (checked for +) and is
    ''' dropped from the caption.
    ''' </summary>
    Public Shared Sub CreateRibbonButtons(RibbonControl1 As RibbonControl, commands() As String, Optional insertPosition As Integer = -1)
        'Create pages

        '---(temp)---
        Dim RibbonPage As RibbonPage = Nothing     ' Visible Page (Text...
        Dim ribbEditPageH As RibbonPageGroup = Nothing       ' Visible Group (Edit...
        ' Set by an empty command and used by the next button. Opening a page or group clears it,
        ' so a separator never carries over into a new group.
        Dim btnSeperator As Boolean = False

        ' Example: {"||Edit", "|Clipboard", "Copy", "", "+Wrap|wrap"} gives page Edit and group
        ' Clipboard holding button Copy (image key Copy), then a checked item Wrap with image key
        ' wrap and BeginGroup set.
        For Each Command As String In commands
            ' The "||" test comes first, so a page command never falls into the group branch that
            ' tests a single "|". When a page is created only because none exists yet, the same
            ' command goes on to be handled as a group or button.
            If Command.StartsWith("||") OrElse RibbonPage Is Nothing Then
                Dim pageName = If(Command.StartsWith("||"), Command.Substring(2), "Menu")
                Dim btnCaption = pageName
                btnSeperator = False
                Dim NewRibbonTab1 = New RibbonPage()
                NewRibbonTab1.Name = pageName
                NewRibbonTab1.Text = pageName
                NewRibbonTab1.Visible = True
                If insertPosition < 0 Then
                    'Add to Last position
                    RibbonControl1.Pages.Add(NewRibbonTab1)
                Else
                    'Insert at specified location if 0 or greater
                    RibbonControl1.Pages.Insert(insertPosition, NewRibbonTab1)
                End If
                ' Clearing the group makes the first non-group command on this page create a
                ' Commands group.
                ribbEditPageH = Nothing

                RibbonPage = NewRibbonTab1

                If Command.StartsWith("||") Then Continue For
            End If

            If Command.StartsWith("|") OrElse ribbEditPageH Is Nothing Then
                Dim groupName = If(Command.StartsWith("|"), Command.Substring(1), "Commands")
                Dim btnCaption = groupName
                btnSeperator = False
                Dim page5 = New RibbonPageGroup()
                page5.Text = groupName
                page5.Name = groupName
                ' The group image is looked up by the group name itself.
                page5.ImageOptions.Image = GlobalProperties.GlobalImages.GetImage16x16(btnCaption)
                RibbonPage.Groups.Add(page5)

                ribbEditPageH = page5
                If Command.StartsWith("|") Then Continue For
            End If

            ' Only an exact empty string is a separator; a whitespace-only command becomes a
            ' button.
            If Command = "" Then
                btnSeperator = True
            Else
                Dim btnImageName As String
                Dim splitIndex As Integer = Command.IndexOf("|")
                Dim btnCaption As String
                ' A command starting with a bar was handled as a group above, so any bar found
                ' here comes after the caption. "A|B|C" gives caption A and image key "B|C".
                If splitIndex >= 0 Then
                    btnImageName = Command.Substring(splitIndex + 1)
                    btnCaption = Command.Substring(0, splitIndex)
                Else
                    btnImageName = StringExtensions.RemoveSpecialCharactersAndSpaces(Command)
                    btnCaption = Command
                End If

                Dim btn As BarItem
                ' The sign test runs after splitting, so "+Wrap|wrap" works; a caption of just "+"
                ' becomes an empty caption.
                If btnCaption.StartsWith("+") OrElse btnCaption.StartsWith("-") Then
                    btn = New BarCheckItem With {.Checked = btnCaption.StartsWith("+")}
                    btnCaption = btnCaption.Substring(1)
                Else
                    btn = New BarButtonItem
                End If

                ' No Tag is set, so DefaultRibbonCommandHandler passes this caption as the command
                ' name; two buttons with the same caption give the same command.
                btn.Name = btnCaption
                btn.Caption = btnCaption
                btn.Description = ribbEditPageH.Name & ": " & btnCaption
                btn.RibbonStyle = RibbonItemStyles.All
                If Not String.IsNullOrEmpty(btnImageName) Then
                    btn.Glyph = GlobalProperties.GlobalImages.GetImage16x16(btnImageName)
                    btn.LargeGlyph = GlobalProperties.GlobalImages.GetImage32x32(btnImageName)
                End If
                btn.Hint = ribbEditPageH.Text & ": " & btn.Caption
                RibbonControl1.Items.Add(btn)

                Dim bli = ribbEditPageH.ItemLinks.Add(btn)
                ' BeginGroup takes the pending separator flag, which is then cleared, so only the
                ' first button after an empty command starts a new block.
                bli.BeginGroup = btnSeperator

                btnSeperator = False

            End If
        Next

    End Sub

    ''' <summary>
    ''' Adds the same offset used in the enum overload, so it only matches items whose Id was set
    ''' there.
    ''' </summary>
    Public Shared Function GetRibonItemById(RibbonControl1 As RibbonControl, ItemId As Integer) As BarItem
        Return RibbonControl1.Items.FindById(123456789 + ItemId)
    End Function
    Public Shared Function IsRibbonItemChecked(RibbonControl1 As RibbonControl, ItemId As Integer) As Boolean
        Dim ribBarItem = TryCast(GetRibonItemById(RibbonControl1, ItemId), BarCheckItem)
        ' Under a debugger, a missing or non-check item throws; without a debugger, the same case
        ' returns False.
        If ribBarItem Is Nothing AndAlso Debugger.IsAttached Then Throw New Exception("Error in IsRibbonItemChecked. ItemWithID is missing or not of type BarCheckItem")

        If ribBarItem IsNot Nothing Then
            Return ribBarItem.Checked
        Else
            Return False
        End If
    End Function
End Class

''' <summary>
''' Printing link that renders its Text as one bold block in the detail area.
''' </summary>
Public Class PrintingTextLink
    Inherits Link


    Private m_Text As String
    Public Property Text() As String
        Get
            Return m_Text
        End Get
        Set(ByVal value As System.String)
            m_Text = value
        End Set
    End Property
    Public Sub New(ByVal ps As PrintingSystem)
        MyBase.New(ps)
        ' Starts empty, so CreateDetail draws an empty string when Text is never set.
        m_Text = ""
    End Sub

    ''' <summary>
    ''' Sets drawing defaults on the printing system's graph before the detail is created: white
    ''' background, black border color, 12 pt bold Arial and top line alignment. Nothing is changed
    ''' when there is no printing system.
    ''' </summary>
    Protected Overrides Sub BeforeCreate()
        MyBase.BeforeCreate()

        If PrintingSystem Is Nothing Then
            Return
        End If

        Dim graph = PrintingSystem.Graph

        graph.BackColor = Color.White
        graph.BorderColor = Color.Black
        graph.Font = New Font("Arial", 12, FontStyle.Bold)
        graph.StringFormat = graph.StringFormat.ChangeLineAlignment(StringAlignment.Near)
    End Sub

    ''' <summary>
    ''' Draws the whole text at the origin in a fixed 500 by 50 rectangle with no border; longer
    ''' text gets no more room.
    ''' </summary>
    Protected Overrides Sub CreateDetail(ByVal graph As BrickGraphics)
        Dim r As New RectangleF(0, 0, 500, 50)
        Dim CurrText = m_Text

        graph.DrawString(CurrText, Color.Black, r, BorderSide.None)
    End Sub
End Class

''' <summary>
''' The three convenience overloads only build a GenericAppContextBase from their arguments and pass
''' it to the IAppContext overload, where all registration happens.
''' </summary>
Public Class ServiceHelpers

    Public Shared Sub RegisterCommonWinFormsServices()
        RegisterCommonWinFormsServices(New AlreLor.Services.RunningApplication.GenericAppContextBase())
    End Sub
    Public Shared Sub RegisterCommonWinFormsServices(ApplicationName As String)
        RegisterCommonWinFormsServices(New AlreLor.Services.RunningApplication.GenericAppContextBase(ApplicationName))
    End Sub

    Public Shared Sub RegisterCommonWinFormsServices(ApplicationName As String, VersionMajor As Integer, VersionMinor As Integer, VersionPatch As Integer)
        RegisterCommonWinFormsServices(New AlreLor.Services.RunningApplication.GenericAppContextBase(ApplicationName, VersionMajor, VersionMinor, VersionPatch))
    End Sub
    ''' <summary>
    ''' AppContext must be assigned first, because the application-state provider below reads
    ''' CommonServiceProviders.AppContext.ApplicationName.
    ''' </summary>
    Public Shared Sub RegisterCommonWinFormsServices(appcontext As AlreLor.Services.RunningApplication.IAppContext)
        'Setup AppContext
        CommonServiceProviders.AppContext = appcontext

        'Initizlize and register configuration provider
        Dim ConfigManagerService = New AlreLor.Services.RunningApplication.ConfigurationManagerService(appcontext.ApplicationName)
        ' Under a debugger the configuration uses the dev environment; otherwise Environment keeps
        ' the service's own value.
        If System.Diagnostics.Debugger.IsAttached Then ConfigManagerService.Environment = "dev"
        CommonServiceProviders.Configuration = ConfigManagerService

        'Logging setup
        Dim log4netLogger As New AlreLor.Services.Logging.Log4NetLogger
        Dim multiLogger As New AlreLor.Services.Logging.MultiLogger()
        multiLogger.AddLogger(log4netLogger)
        ' log4net always receives messages, while trace and console loggers are added only under a
        ' debugger. The combined logger is wrapped in ThreadSafeLogger before it is registered.
        If System.Diagnostics.Debugger.IsAttached Then
            multiLogger.AddLogger(New AlreLor.Services.Logging.TraceLogger())
            multiLogger.AddLogger(New AlreLor.Services.Logging.ConsoleLogger())
        End If
        CommonServiceProviders.Logger = New AlreLor.Services.Logging.ThreadSafeLogger(multiLogger)

        ServiceProviders.Instance.SetProvider(Of AlreLor.Services.RunningApplication.IApplicationState)(New AlreLor.Services.RunningApplication.SimpleApplicationPersistentState(CommonServiceProviders.AppContext.ApplicationName))

        CommonServiceProviders.MessageBox = New AlreLor.WinForms.Services.XtraMessageBoxService()
        CommonServiceProviders.ExceptionHandler = New AlreLor.Services.RunningApplication.ExceptionHandlersWithMsgBoxes()

        ServiceProviders.Instance.SetProvider(Of AlreLor.Services.RunningApplication.IMarketingHelperService)(New AlreLor.Services.RunningApplication.MarketingHelpersServiceBase())
        ServiceProviders.Instance.SetProvider(Of AlreLor.Services.RunningApplication.ILicenseHelpersService)(New AlreLor.Services.RunningApplication.LicenseHelpersService(AlreLor.Services.RunningApplication.ILicenseHelpersService.LicenseTypeEnum.Full))

        ' The image service uses SVG as its default image type and has UseAlreLorImages set to
        ' True.
        ServiceProviders.Instance.SetProvider(Of AlreLor.Services.UI.IGlobalImagesCollectionService)(New AlreLor.WinForms.Services.DxGlobalImageCollectionService() With {.DefaultImageType = DevExpress.Utils.Design.ImageType.Svg, .UseAlreLorImages = True})
        ServiceProviders.Instance.SetProvider(Of AlreLor.Services.UI.ICommonDialogsService)(New AlreLor.WinForms.Services.WinCommonDialogsService())

        'Setup alertnotifications
        ServiceProviders.Instance.SetProvider(Of AlreLor.Services.UI.IAlertNotfications)(New AlreLor.WinForms.Services.XtraAlertNotificationsService(Nothing))

        'Setup openfile saved
        ServiceProviders.Instance.SetProvider(Of AlreLor.Services.Logging.IReportFileSaved)(New AlreLor.WinForms.Services.ReportFileSavedMsgBoxService())
        ServiceProviders.Instance.SetProvider(Of AlreLor.Services.UI.IUserAndPasswordProvider)(New AlreLor.WinForms.Services.UserAndPasswordProvider())

        ' Registers the DevExpress MVVM default services for message boxes, folder browsing, open
        ' and save file dialogs and dialogs, then makes data-aware the default export type.
        DevExpress.Utils.MVVM.MVVMContext.RegisterXtraMessageBoxService()
        DevExpress.Utils.MVVM.MVVMContext.RegisterFolderBrowserDialogService()
        DevExpress.Utils.MVVM.MVVMContext.RegisterOpenFileDialogService()
        DevExpress.Utils.MVVM.MVVMContext.RegisterSaveFileDialogService()
        DevExpress.Utils.MVVM.MVVMContext.RegisterXtraDialogService()
        DevExpress.Export.ExportSettings.DefaultExportType = DevExpress.Export.ExportType.DataAware

    End Sub

End Class
