' Shows message boxes through XtraMessageBox. It translates the MessageBoxButtonsEx and
' MessageBoxIconEx values to WinForms ones and reaches two non-public XtraMessageBox helpers by
' reflection for the icon and the button set. Show subscribes MsgBoxShowing, which copies the
' message into the form's Tag and hooks XtraMessageBoxFormShown. That handler restyles buttons and
' labels and adds two context menu items carrying the same text, which OnMenuClick copies to the
' clipboard or sends to the logger.
Option Explicit On
Imports AlreLor.Services.UI
Imports DevExpress.Utils.DirectXPaint.Svg
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Helpers
Imports DevExpress.XtraEditors
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.XtraMessageBox
Imports AlreLor.CommonServiceProviders

Namespace Services

    Public Class XtraMessageBoxService
        Inherits MessageBoxesBase

        ''' <summary>
        ''' The name is parsed into MessageBoxIcon, so a name that is not a member makes Enum.Parse
        ''' throw. The conversion itself is done by the static MessageBoxIconToIcon, found by name
        ''' at run time.
        ''' </summary>
        Public Shared Function GetIcon(iconInfo As String) As System.Drawing.Icon
            Dim ico As Object = [Enum].Parse(GetType(Windows.Forms.MessageBoxIcon), iconInfo)
            ico = GetType(XtraMessageBox).GetMethod("MessageBoxIconToIcon", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static).Invoke(Nothing, New Object() {ico})
            Return CType(ico, Drawing.Icon)
        End Function
        ''' <summary>
        ''' Turns a WinForms button set into the DialogResult array that XtraMessageBoxArgs takes,
        ''' again through a static method found by name.
        ''' </summary>
        Public Shared Function GetMessageBoxButtonsToDialogResults(ByVal buttons As System.Windows.Forms.MessageBoxButtons) As DialogResult()
            Return CType(GetType(XtraMessageBox).GetMethod("MessageBoxButtonsToDialogResults", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static).Invoke(Nothing, New Object() {buttons}), DialogResult())
        End Function

        Public Overrides Function Show(Message As String, Caption As String, Buttons As MessageBoxButtonsEx, Icon As MessageBoxIconEx) As DialogResultEx

            XtraMessageBox.SmartTextWrap = True
            ' The Ex enums are assigned by numeric value, so their members must keep the same
            ' values as MessageBoxButtons and MessageBoxIcon.
            Dim _buttons As Windows.Forms.MessageBoxButtons = Buttons
            Dim _icon As Windows.Forms.MessageBoxIcon = Icon
            Dim args = New XtraMessageBoxArgs()
            AddHandler args.Showing, AddressOf MsgBoxShowing
            args.Caption = Caption
            ' HTML is off, so the message shows literally and args.Text remains the plain text
            ' later copied or logged.
            args.AllowHtmlText = DefaultBoolean.False
            args.Text = Message
            args.Icon = GetIcon(_icon.ToString())
            Dim owner = CType(System.Windows.Forms.Form.ActiveForm, Windows.Forms.Form)
            ' A splash screen is never used as owner; the box is then shown without one.
            If TypeOf owner Is DevExpress.XtraSplashScreen.SplashScreen Then
                owner = Nothing
            End If
            args.Buttons = GetMessageBoxButtonsToDialogResults(_buttons)
            args.Owner = owner
            ' Off the owner's thread the call is marshalled with Invoke, and its Object result is
            ' converted back to DialogResultEx.
            If owner IsNot Nothing AndAlso owner.InvokeRequired Then
                Return owner.Invoke(Function() XtraMessageBox.Show(args))
            Else
                Return XtraMessageBox.Show(args)
            End If

        End Function
        Private Sub MsgBoxShowing(sender As Object, e As XtraMessageShowingArgs)
            Dim args = DirectCast(sender, XtraMessageBoxArgs)
            e.Form.ShowInTaskbar = True
            AddHandler e.Form.Shown, AddressOf XtraMessageBoxFormShown
            e.Form.Tag = args.Text
        End Sub
        Public Property UseLargeButtons As Boolean = False
        ''' <summary>
        ''' With an owner titled "Orders", a box captioned "Error" becomes "Error - Orders" and
        ''' takes the owner's icon. Without an owner it gets the BusinessObject resource icon.
        ''' </summary>
        Private Sub XtraMessageBoxFormShown(sender As Object, e As EventArgs)
            If WorkingIndicator.Current IsNot Nothing Then WorkingIndicator.Current.StopAnimation()
            Dim form = CType(sender, XtraBaseForm)
            If form.Owner IsNot Nothing Then
                form.Text += $" - {form.Owner.Text}"
                form.Icon = form.Owner.Icon
            Else
                form.Icon = My.Resources.Resources.BusinessObject
            End If
            'resize buttons
            For Each c As Control In form.Controls
                If TypeOf (c) Is SimpleButton Then
                    Dim b As SimpleButton = CType(c, SimpleButton)
                    b.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
                    ' Yes shares the OK image, and other results keep their existing image.
                    If b.DialogResult = DialogResult.OK OrElse b.DialogResult = DialogResult.Yes Then
                        b.ImageOptions.Image = SkinHelpers.Instance.GetCommonImage16x16(SkinHelpers.CommonImages.Ok)
                    ElseIf b.DialogResult = DialogResult.No Then
                        b.ImageOptions.Image = SkinHelpers.Instance.GetCommonImage16x16(SkinHelpers.CommonImages.No)
                    ElseIf b.DialogResult = DialogResult.Cancel Then
                        b.ImageOptions.Image = SkinHelpers.Instance.GetCommonImage16x16(SkinHelpers.CommonImages.Cancel)
                    End If
                    ' Large buttons become 37 pixels tall and move up 10 pixels; otherwise each
                    ' button grows 5 pixels. The left-bottom anchor keeps buttons at the bottom on
                    ' resize, while labels anchored on all sides stretch.
                    If Not UseLargeButtons Then
                        b.Height += 5
                    Else
                        b.Height = 37
                        b.Location = New Drawing.Point(b.Location.X, b.Location.Y - 10)
                    End If
                ElseIf TypeOf (c) Is Label Then
                    c.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right
                End If
            Next
            If form.ContextMenu Is Nothing Then
                form.ContextMenu = New ContextMenu
            End If
            ' Both items carry the message text in Tag, so the click handler needs nothing from
            ' the form.
            Dim menu_item_copy = CType(form.ContextMenu.MenuItems.Add("Copy message to clipboard"), MenuItem)
            menu_item_copy.Tag = form.Tag
            AddHandler menu_item_copy.Click, AddressOf OnMenuClick
            Dim menu_item_append_log = CType(form.ContextMenu.MenuItems.Add("Append to log info"), MenuItem)
            menu_item_append_log.Tag = form.Tag
            AddHandler menu_item_append_log.Click, AddressOf OnMenuClick


        End Sub
        ''' <summary>
        ''' Items are told apart by caption, so these strings must match those added in
        ''' XtraMessageBoxFormShown. Failures are swallowed unless a debugger is attached, and a
        ''' Nothing Logger makes the log item do nothing.
        ''' </summary>
        Private Sub OnMenuClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
            Try
                Dim menuItemSender As MenuItem = CType(sender, MenuItem)
                If (menuItemSender.Text = "Copy message to clipboard") Then
                    Dim str As String = menuItemSender.Tag?.ToString()
                    WinHelpers.ClipboardThreadSafe.SetText(str)

                ElseIf menuItemSender.Text = "Append to log info" Then
                    Dim str As String = menuItemSender.Tag?.ToString()
                    Logger?.Info(str, Nothing)
                End If
            Catch ex As Exception
                If Diagnostics.Debugger.IsAttached Then Throw

            End Try

        End Sub
    End Class

End Namespace
