' Shared helpers for the desktop UI and for icons. HandleHyperLink routes "prefix:argument" link
' strings to dialogs, shell actions or the built-in editor, and OpenInTextEditor splits an
' optional line number off a path. SQL Server connection strings without a password are completed
' from one process-wide cache. Missing entries in that cache are filled by prompting with a
' connection dialog, and an entry can be dropped again. IconUtil greys icons and bitmaps and reads
' a file type's small shell icon, freeing each native handle once a managed copy exists.
Imports System.IO
Imports System.Security
Imports System.Runtime.InteropServices
Imports DevExpress.Utils
Imports AlreLor.Extensions
Imports AlreLor.ServiceProviders
Imports AlreLor.CommonServiceProviders

Public Class HelpersUI
    ''' <summary>
    ''' Shared by all callers and keyed by the connection string as given. A missing key runs this
    ''' factory, which opens the SQL Server dialog prefilled with the key and keeps the result as a
    ''' SecureString. When the dialog gives Nothing, the user sees an error and the factory throws
    ''' instead.
    ''' </summary>
    Private Shared m_SavedSqlServerConnectionStrings As Utilities.LockingConcurrentDictionary(Of String, SecureString) =
        New Utilities.LockingConcurrentDictionary(Of String, SecureString)(Function(constr As String)
                                                                               Dim constr1 = CommonUiDialogs.ShowConnectionStringDialogMsSql(constr)
                                                                               If constr1 Is Nothing Then
                                                                                   CommonServiceProviders.MessageBox.ShowError("You must set database connection properties. Please set the database connection string in the properties.", "")
                                                                                   Throw New NullReferenceException("Connection string property is missing. Please set the database connection string in the properties.")
                                                                               Else
                                                                                   Return constr1.ToSecureString()
                                                                               End If
                                                                           End Function)

    Private Sub New()
        ' no public construtor
    End Sub

    ''' <summary>
    ''' One can only open file, images links, folders etc via html links. Will use this function to open a file in build in editor
    ''' </summary>
    ''' <param name="NavigateUri"></param>
    Public Shared Sub HandleHyperLink(NavigateUri As String)
        Dim uriWithoutPrefix = NavigateUri.Substring(NavigateUri.IndexOf(":") + 1)
        If NavigateUri.ToLower.StartsWith("sendattachment:") Then
            CommonUiDialogs.ShowEmailClient(uriWithoutPrefix, False)
        ElseIf NavigateUri.ToLower.StartsWith("wincontextmenu:") Then
            WinShellContextMenu.ShowContextMenu(uriWithoutPrefix)
        ElseIf NavigateUri.ToLower.StartsWith("pathmenu:") Then
            Dim root As New DevExpress.Utils.Menu.DXPopupMenu
            ContextMenuHelpers.ImportMenuItemsForFilePath(root, uriWithoutPrefix)
            ' The menu is shown only when the import added items. It is owned by the active form,
            ' or else the main form, and opens at the mouse position.
            If root.Items.Count > 0 Then
                Dim skinMenuMan As New DevExpress.Utils.Menu.SkinMenuManager(DevExpress.LookAndFeel.UserLookAndFeel.Default)
                skinMenuMan.ShowPopupMenu(root, If(Form.ActiveForm, GlobalProperties.AppForms.MainForm), Control.MousePosition)
            End If
        ElseIf NavigateUri.ToLower.StartsWith("share:") Then
            CommonUiDialogs.ShowFileSharingWizard(uriWithoutPrefix, False)
        ElseIf NavigateUri.ToLower.StartsWith("showinfolder:") Then
            WinHelpers.ExternalWinPrograms.ShowInWinExplorer(uriWithoutPrefix)
        ElseIf NavigateUri.ToLower.StartsWith("start:") Then
            AlreLor.Utilities.ShellHelpers.Open(uriWithoutPrefix)
        ElseIf NavigateUri.ToLower.StartsWith("builtinedit:") Then
            OpenInTextEditor(uriWithoutPrefix)
        ElseIf NavigateUri.ToLower.StartsWith("opendocument:") Then
            OpenTextDocument(uriWithoutPrefix)
        Else
            ' Links with no known prefix go to the shell unchanged, prefix included.
            AlreLor.Utilities.ShellHelpers.Open(NavigateUri)
        End If
    End Sub

    Public Shared Sub OpenInTextEditor(uriWithoutPrefix As String)
        Dim p = uriWithoutPrefix
        Dim ln = 0
        If p.Substring(p.LastIndexOf("\") + 1).Contains(":") And p.LastIndexOf(":") > 3 Then
            ln = Integer.Parse(p.Substring(p.LastIndexOf(":") + 1).ToLower.Replace("line", "").Trim)
            p = p.Substring(0, p.LastIndexOf(":"))
        End If
        Instance.GetProvider(Of AlreLor.Services.UI.ICommonDialogsService).OpenFileEditor(p, ln)
    End Sub

    Public Shared Sub OpenTextDocument(rtfEmbededResource As String)
        ' The stream and the viewer stay open until the modal viewer closes, and then both are
        ' disposed.
        Using s = Helpers.GetEntryOrCallingAssemblyResourceStream(rtfEmbededResource, True)
            Using frm As New frmDocumentViewer
                frm.LoadDocument(s)
                frm.ShowDialog()
            End Using
        End Using
    End Sub

    Public Shared Sub CheckForUpdates()
        Try
            ' Under a debugger the updater path is only shown, not started. Any failure goes to
            ' the debug exception handler, not to the caller.
            If Debugger.IsAttached Then
                MsgBox(Path.Combine(Application.StartupPath, "updater.exe"))
            Else
                Process.Start(Path.Combine(Application.StartupPath, "updater.exe"))
            End If
        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleDebugException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Binds the combo to a table whose "text" column holds each member's description and whose
    ''' "value" column holds its number. With bIsNulable, an empty DBNull row comes first and is
    ''' selected; otherwise the first value of Enum.GetValues is selected.
    ''' </summary>
    Public Shared Sub FillDropDownListWithEnums(ByRef dropDownList As ComboBox, typeEnum As Type, Optional bIsNulable As Boolean = False)
        Dim dx As New DataTable()
        dx.Columns.Add("text")
        dx.Columns.Add("value")
        If bIsNulable Then
            Dim nullRow = dx.NewRow()
            nullRow.Item("text") = ""
            nullRow.Item("value") = DBNull.Value
            dx.Rows.Add(nullRow)
        End If

        For Each enumValue As Long In [Enum].GetValues(typeEnum)
            Dim description As String = Utilities.EnumDescriptionAttribute.GetEnumDescription([Enum].Parse(typeEnum, [Enum].GetName(typeEnum, enumValue)))
            Dim dr = dx.NewRow
            dr.Item("text") = description
            dr.Item("value") = enumValue
            dx.Rows.Add(dr)
        Next

        With dropDownList
            .DisplayMember = "text"
            .ValueMember = "value"
            .DataSource = dx
            If bIsNulable Then
                .SelectedValue = DBNull.Value
            Else
                .SelectedValue = CInt([Enum].GetValues(typeEnum)(0))
            End If
        End With
    End Sub

    Public Shared Sub FillDropDownListWithEnums(ByRef dropDownList As ComboBox, typeEnum As Type, bIsNulable As Boolean, excludeValues As Integer())
        Dim dx As New DataTable()
        dx.Columns.Add("text")
        dx.Columns.Add("value")
        If bIsNulable Then
            Dim nullRow = dx.NewRow()
            nullRow.Item("text") = ""
            nullRow.Item("value") = DBNull.Value
            dx.Rows.Add(nullRow)
        End If

        For Each enumValue As Integer In [Enum].GetValues(typeEnum)
            ' Members whose value is in excludeValues get no row.
            If Array.IndexOf(excludeValues, enumValue) < 0 Then
                Dim description As String = Utilities.EnumDescriptionAttribute.GetEnumDescription([Enum].Parse(typeEnum, [Enum].GetName(typeEnum, enumValue)))
                Dim dr = dx.NewRow
                dr.Item("text") = description
                dr.Item("value") = enumValue
                dx.Rows.Add(dr)
            End If
        Next

        With dropDownList
            .DisplayMember = "text"
            .ValueMember = "value"
            .DataSource = dx
            If bIsNulable Then
                .SelectedValue = DBNull.Value
            Else
                .SelectedValue = CInt([Enum].GetValues(typeEnum)(0))
            End If
        End With
    End Sub

    ''' <summary>
    ''' Works depth first, setting an empty error text on the control and on every descendant, which
    ''' removes each error mark. A Nothing control ends that branch.
    ''' </summary>
    Public Shared Sub ClearAllErrors(ctrl As Control, provider As ErrorProvider)
        If ctrl IsNot Nothing Then
            provider.SetError(ctrl, "")
            If ctrl.Controls IsNot Nothing Then
                For Each c As Control In ctrl.Controls
                    ClearAllErrors(c, provider)
                Next
            End If
        End If
    End Sub

    Public Shared Sub CloseForm(form As Form)
        If form IsNot Nothing Then
            ' Repeated calls, or calls on a hidden or disposed form, do nothing.
            If (Not form.Disposing) AndAlso (Not form.IsDisposed) AndAlso form.Visible Then
                form.Close()
            End If
        End If
    End Sub

    Public Shared Function ShowDialog(frm As System.Windows.Forms.Form) As System.Windows.Forms.DialogResult
        Return frm.ShowDialog()
    End Function

    Public Shared Function ShowDialog(frm As System.Windows.Forms.Form, owner As System.Windows.Forms.IWin32Window) As System.Windows.Forms.DialogResult
        Return frm.ShowDialog(owner)
    End Function

    ''' <summary>
    ''' Note: this function dose not depend on your logging application and will not 
    ''' throw exception in case you did not implemented "IReportFileSaved"
    ''' </summary>
    ''' <param name="fname">The file path of the file just saved</param>
    Public Shared Sub ReportFileSaved(fname As String)
        Try
            ServiceProviders.Instance.GetProvider(Of AlreLor.Services.Logging.IReportFileSaved)()?.ReportFileSaved(fname)
        Catch ex As Exception
            ' Errors are rethrown only while a debugger is attached; otherwise they are dropped.
            If Debugger.IsAttached Then
                Throw
            End If
        End Try
    End Sub

    ''' <summary>
    ''' For example, "Server=db;User ID=app" has no integrated security and no password, so the
    ''' cache is asked for that string. On first use the dialog opens prefilled with it, and only
    ''' the Password of the entered string is copied into the builder. A string that has a password
    ''' or uses integrated security is just rebuilt by the builder.
    ''' </summary>
    Public Shared Function GetSqlConnectionString(constr As String) As String
        Dim strConnection As String = constr
        Try
            ' Trim throws on Nothing. That error, a malformed string or a cancelled dialog is
            ' rethrown only under a debugger; otherwise strConnection is returned as it stood.
            strConnection = strConnection.Trim()
            If String.IsNullOrWhiteSpace(strConnection) Then
                ' A blank string is replaced by the cached or newly entered one. The lookup runs
                ' on the main form's thread because a missing entry opens a dialog; it runs on
                ' this thread when the main form is Nothing or has no handle.
                ExtensionsUI.CallOnUIThread(GlobalProperties.AppForms.MainForm,
                                            Sub()
                                                strConnection = m_SavedSqlServerConnectionStrings.GetOrAdd(strConnection).ToPlainString()
                                            End Sub)
            End If
            Dim csb = New SqlClient.SqlConnectionStringBuilder(strConnection)
            If Not csb.IntegratedSecurity AndAlso String.IsNullOrWhiteSpace(csb.Password) Then
                Dim pwd = m_SavedSqlServerConnectionStrings.GetOrAdd(strConnection)
                csb.Password = New SqlClient.SqlConnectionStringBuilder(pwd.ToPlainString()).Password
            End If
            Return csb.ToString()
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
        End Try
        Return strConnection
    End Function

    Public Shared Sub RemoveFromSqlConnectionStringPasswordCache(constr As String)
        Try
            Dim sec As Lazy(Of SecureString) = Nothing
            ' Removes the entry for this exact string. TryRemove ignores a missing key, and other
            ' failures are rethrown only under a debugger.
            m_SavedSqlServerConnectionStrings.InternalDictionary.TryRemove(constr, sec)
        Catch ex As Exception
            If Debugger.IsAttached Then
                Throw
            End If
        End Try
    End Sub

End Class

Public NotInheritable Class IconUtil

    Private Sub New()
    End Sub

    Private Shared Function ColorToGrey(ByVal color__1 As Color) As Color
        ' The grey value is the weighted sum 0.3 R + 0.59 G + 0.11 B, truncated by Fix, and alpha
        ' is kept. For example, (200, 100, 50) gives 60 + 59 + 5.5 = 124.5, so the grey value is
        ' 124.
        Dim gscolor As Integer = CInt(Fix((color__1.R * 0.3) + (color__1.G * 0.59) + (color__1.B * 0.11)))

        Return Color.FromArgb(color__1.A, gscolor, gscolor, gscolor)
    End Function

    Public Shared Function ConvertToGreyScale(ByVal Icon As System.Drawing.Icon) As System.Drawing.Icon
        Using src As Bitmap = Icon.ToBitmap(), grey As Bitmap = ConvertToGreyScale(src)
            ' GetHicon creates a native handle that the caller must free, and Icon.FromHandle does
            ' not own it. The clone therefore stays usable after DestroyIcon frees the handle.
            Dim hIcon As IntPtr = grey.GetHicon()
            Try
                Return CType(System.Drawing.Icon.FromHandle(hIcon).Clone(), System.Drawing.Icon)
            Finally
                DestroyIcon(hIcon)
            End Try
        End Using
    End Function


    Public Shared Function ConvertToGreyScale(ByVal b As Bitmap) As Bitmap
        ' Works on a clone, so the input bitmap is unchanged and the caller owns the result.
        Dim bmp As Bitmap = CType(b.Clone(), Bitmap)
        For x As Integer = 0 To bmp.Width - 1
            For y As Integer = 0 To bmp.Height - 1
                Dim c As Color = bmp.GetPixel(x, y)
                c = ColorToGrey(c)
                bmp.SetPixel(x, y, c)
            Next
        Next
        bmp.MakeTransparent()
        Return bmp
    End Function

    Public Shared Function GetAssosiatedSmall(ByVal fileName As String) As System.Drawing.Icon
        Dim fi As New SHFILEINFO()
        Try
            ' With SHGFI_USEFILEATTRIBUTES and attributes 0, the icon is chosen by the name, such
            ' as its extension, so the file need not exist. A zero hIcon is the failure test.
            SHGetFileInfo(fileName, 0, fi, CUInt(Marshal.SizeOf(fi)), SHGFI_ICON Or SHGFI_SMALLICON Or SHGFI_USEFILEATTRIBUTES)
            If fi.hIcon = IntPtr.Zero Then
                Return Nothing
            End If
            Dim icon As System.Drawing.Icon = CType(System.Drawing.Icon.FromHandle(fi.hIcon).Clone(), System.Drawing.Icon)
            Return icon
        Finally
            DestroyIcon(fi.hIcon)
        End Try
    End Function

    Private Const SHGFI_LARGEICON As UInteger = &H0
    Private Const SHGFI_SMALLICON As UInteger = &H1
    Private Const SHGFI_USEFILEATTRIBUTES As UInteger = &H10
    Private Const SHGFI_ICON As UInteger = &H100
    <System.Runtime.InteropServices.DllImport("shell32.dll")>
    Private Shared Function SHGetFileInfo(ByVal pszPath As String, ByVal dwFileAttributes As UInteger, ByRef psfi As SHFILEINFO, ByVal cbSizeFileInfo As UInteger, ByVal uFlags As UInteger) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("user32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Auto)>
    Private Shared Function DestroyIcon(ByVal hIcon As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' SHGetFileInfo fills this ByRef, so the field order and the fixed lengths of 260 and 80
    ''' characters set the native layout.
    ''' </summary>
    Private Structure SHFILEINFO
        Public hIcon As IntPtr
        Public iIcon As IntPtr
        Public dwAttributes As UInteger
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
        Public szDisplayName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)>
        Public szTypeName As String
    End Structure

End Class
