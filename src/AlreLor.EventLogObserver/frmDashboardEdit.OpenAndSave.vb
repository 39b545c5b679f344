' The form hosts a DevExpress dashboard designer and replaces the designer's own open and save
' commands with handlers for EventLogObserver files, XML layouts and spreadsheet data. Opening
' goes through OpenFile, which chooses by extension: spreadsheets start the data source wizard,
' .LplDashboardProps and .xml files load layout XML, and any other file is read as an
' EventLogObserverFile that may be password protected. OpendedFile is state shared by these paths.
' It supplies the default dialog name, the window title prefix and the save options, and an empty
' path makes Save ask for a location. GetLayoutString and SetLayoutString carry the current
' dashboard as Base64-encoded UTF-8 XML.
Imports DevExpress.DashboardCommon
Imports EventLogObserverCommon
Imports System.IO
Imports System.Text
Imports DevExpress.XtraBars
Imports AlreLor.Extensions
Imports AlreLor.WinForms.XtraDataSources

Partial Public Class frmDashboardEdit
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Set to True only after a successful save to an EventLogObserver file and never reset here,
    ''' so it tells whether any such save happened while the form was open.
    ''' </summary>
    Private m_DashboardModified As Boolean = False


    ''' <summary>
    ''' The ribbon style is copied from the main form, so MyAppForms.MainForm must be a frmMain when
    ''' this form is built, or the cast throws.
    ''' </summary>
    Public Sub New(ByVal dashboard As Dashboard)
        Me.InitializeComponent()
        Me.DashboardDesigner1.Dashboard = dashboard
        Me.RibbonControl1.RibbonStyle = CType(MyAppForms.MainForm, frmMain).RibbonControl1.RibbonStyle
    End Sub

    ''' <summary>
    ''' Writes the dashboard XML to memory, reads those bytes as UTF-8 text and Base64-encodes the
    ''' UTF-8 bytes again, giving a plain-text string that SetLayoutString can load back.
    ''' </summary>
    Public Function GetLayoutString() As String
        Dim s As String = ""
        Using strm As New MemoryStream
            Me.Dashboard.SaveToXml(strm)

            Dim xml As String = Encoding.UTF8.GetString(strm.ToArray)
            s = Convert.ToBase64String(Encoding.UTF8.GetBytes(xml))
        End Using
        Return s
    End Function

    ''' <summary>
    ''' Null or empty input leaves the dashboard unchanged, and any decoding or loading error is
    ''' shown in a message box instead of being thrown to the caller.
    ''' </summary>
    Public Sub SetLayoutString(ByVal layoutData As String)
        Try

            If layoutData Is Nothing OrElse layoutData = "" Then Exit Sub


            ' Text that is not valid Base64 throws a FormatException here, which the handler below
            ' reports.
            Dim bits() As Byte = Convert.FromBase64String(layoutData)
            ' The decoded bytes are the UTF-8 layout XML that GetLayoutString encoded.
            bits = Encoding.UTF8.GetBytes(Encoding.UTF8.GetString(bits))


            Using ms As New MemoryStream(bits)
                Me.Dashboard.LoadFromXml(ms)
                ms.Seek(0, SeekOrigin.Begin)
            End Using

            Me.Refresh()
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub



    ''' <summary>
    ''' Always reads through to the designer, so it reflects a dashboard that OpenFile has replaced.
    ''' </summary>
    Public ReadOnly Property Dashboard As Dashboard
        Get
            Return Me.DashboardDesigner1.Dashboard
        End Get
    End Property

    Public ReadOnly Property DashboardModified As Boolean
        Get
            Return m_DashboardModified
        End Get
    End Property


    Private Sub frmDashboardEdit_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The title is built once at load. For example, an open file C:\x\Sales.EventLogObserver
        ' with dashboard title Q1 gives "Sales - Q1 - Design", and with no open file the result is
        ' "Q1 - Design".
        If Me.Dashboard.Title IsNot Nothing Then
            Dim prefex As String = If(String.IsNullOrWhiteSpace(Me.OpendedFile?.Path), "", Path.GetFileNameWithoutExtension(Me.OpendedFile.Path) + " - ")
            Me.Text = prefex + Me.Dashboard.Title.Text + " - Design"
        Else
            Me.Text = "Dashboard Designer"
        End If
        Me.DashboardDesigner1.LookAndFeel.SkinName = MyAppSettings.ApplicationStyle


        ' Limits the wizard to SQL, object and federation sources and hides connections from the
        ' application config file. It also asks the user before database credentials are saved.
        Me.DashboardDesigner1.DataSourceWizard.AvailableDataSourceTypes = DevExpress.DashboardWin.DashboardDesignerDataSourceType.Sql Or DevExpress.DashboardWin.DashboardDesignerDataSourceType.Object Or DevExpress.DashboardWin.DashboardDesignerDataSourceType.Federation
        Me.DashboardDesigner1.DataSourceWizard.ShowConnectionsFromAppConfig = False
        Me.DashboardDesigner1.DataSourceWizard.ShowDataSourceNamePage = True
        Me.DashboardDesigner1.DataSourceWizard.SqlWizardSettings.AvailableDataProviders = DevExpress.DataAccess.UI.Wizard.SqlDataProviders.All
        Me.DashboardDesigner1.DataSourceWizard.SqlWizardSettings.DatabaseCredentialsSavingBehavior = DevExpress.DataAccess.Wizard.SensitiveInfoSavingBehavior.Prompt
        Me.DashboardDesigner1.DataSourceWizard.SqlWizardSettings.EnableCustomSql = True

        Me.DashboardDesigner1.EnableWaitForm = True

        ' The designer's connection storage is swapped for the shared default service, so
        ' connections created in the wizard go to the same store that ConfigureDataConnection
        ' searches.
        Me.DashboardDesigner1.ServiceContainer.RemoveService(GetType(DevExpress.DataAccess.Wizard.Services.IConnectionStorageService))
        Me.DashboardDesigner1.ServiceContainer.AddService(GetType(DevExpress.DataAccess.Wizard.Services.IConnectionStorageService), XtraDataSourcesHelpers.DefaultConnectionStorageService)
        Me.DashboardDesigner1.DataSourceOptions.ObjectDataSourceLoadingBehavior = DevExpress.DataAccess.DocumentLoadingBehavior.LoadAsIs

        Me.ViewRibbonPage1.Visible = False
    End Sub


    ''' <summary>
    ''' Only custom connection-string parameters are replaced. The name is matched
    ''' case-insensitively against the shared storage, and the loop does not stop at the first
    ''' match, so if several stored connections match, the last one wins.
    ''' </summary>
    Private Sub DashboardViewerEx_ConfigureDataConnection(sender As Object, e As DevExpress.DashboardCommon.DashboardConfigureDataConnectionEventArgs) Handles DashboardDesigner1.ConfigureDataConnection
        If TypeOf e.ConnectionParameters Is DevExpress.DataAccess.ConnectionParameters.CustomStringConnectionParameters Then
            If XtraDataSourcesHelpers.DefaultConnectionStorageService.Contains(e.ConnectionName) Then
                Using connectionsEnumerator = XtraDataSourcesHelpers.DefaultConnectionStorageService.GetConnections.GetEnumerator
                    While connectionsEnumerator.MoveNext
                        Dim c = connectionsEnumerator.Current
                        If String.Equals(c.Name, e.ConnectionName, StringComparison.OrdinalIgnoreCase) Then
                            e.ConnectionParameters = c.CreateDataConnectionParameters()
                        End If
                    End While
                End Using
            End If
        End If
    End Sub

    Private Sub DashboardDesigner1_DashboardClosing(sender As Object, e As DevExpress.DashboardWin.DashboardClosingEventArgs) Handles DashboardDesigner1.DashboardClosing

    End Sub

    Public Property OpendedFile As EventLogObserverCommon.EventLogObserverFile = Nothing

    Private Sub DashboardDesigner1_DashboardOpening(sender As Object, e As DevExpress.DashboardWin.DashboardOpeningEventArgs) Handles DashboardDesigner1.DashboardOpening
        ' Handled = True suppresses the designer's own open dialog. The chosen path goes to
        ' OpenFile, which decides by extension how to load it.
        e.Handled = True

        'show dialog
        Using openDlg As New OpenFileDialog
        openDlg.Multiselect = False

        ' Starts from the current file's name without its extension, or empty when no file is
        ' open.
        openDlg.FileName = Path.GetFileNameWithoutExtension(If(Me.OpendedFile?.Path, ""))
        openDlg.DefaultExt = "EventLogObserver"
        openDlg.AddExtension = True
        openDlg.Filter = String.Format("{0} File (*.", "Event Log Observer") + "EventLogObserver)|*.EventLogObserver" +
                         "|All files (*.*)|*.*"

        If openDlg.ShowDialog = Windows.Forms.DialogResult.OK Then
            Me.OpenFile(openDlg.FileName)
        End If
        End Using
    End Sub


    Private Sub DashboardDesigner1_DashboardSaving(sender As Object, e As DevExpress.DashboardWin.DashboardSavingEventArgs) Handles DashboardDesigner1.DashboardSaving
        'get path to save to
        e.Handled = True

        Dim fPath As String = If(Me.OpendedFile?.Path, "")
        ' The user is asked for a path when nothing has been saved or opened yet, or when the
        ' command is Save As. Otherwise the existing path is reused, but the options dialog below
        ' still appears.
        If fPath = "" OrElse e.Command = DevExpress.DashboardWin.DashboardSaveCommand.SaveAs Then
            'ask user
            Using saveDlg As New SaveFileDialog
            saveDlg.FileName = Path.GetFileNameWithoutExtension(fPath)
            saveDlg.DefaultExt = "EventLogObserver"
            saveDlg.AddExtension = True
            saveDlg.Filter = String.Format("{0} File (*.", "Event Log Observer") + "EventLogObserver)|*.EventLogObserver" +
                             "|Dashboard XML Layout (*.xml)|*.xml" +
                             "|All files (*.*)|*.*"

            If saveDlg.ShowDialog = Windows.Forms.DialogResult.OK Then
                fPath = saveDlg.FileName
            Else
                Exit Sub
            End If
            End Using
        End If

        ' A .xml path gets the bare layout with no options dialog. OpendedFile and e.Saved stay
        ' unchanged, so a later Save asks for the path again.
        If fPath.EndsWith(".xml", StringComparison.InvariantCultureIgnoreCase) Then
            Me.Dashboard.SaveToXml(fPath)
        Else
            ' Any other extension opens the options dialog, seeded with the open file's options or
            ' with defaults. Cancelling it writes nothing.
            Using dbOptsDlg As New frmDashboardSaveOptions()
            dbOptsDlg.Owner = Me
            dbOptsDlg.DashboardOptions = If(Me.OpendedFile?.MetaData?.Options, New EventLogObserverFile.DbFileOptions())
            If dbOptsDlg.ShowDialog() = Windows.Forms.DialogResult.OK Then


                ' The new file wraps only the current dashboard. It becomes OpendedFile, so the
                ' next Save reuses this path and these options.
                Dim outputFile As New EventLogObserverFile
                outputFile.DashboardObjects = New DevExpress.DashboardCommon.Dashboard() {Me.Dashboard}

                outputFile.CreateFile(fPath, dbOptsDlg.DashboardOptions)

                Me.OpendedFile = outputFile

                m_DashboardModified = True

                ' Tells the designer the save succeeded.
                e.Saved = True


                Helpers.ReportFileSavedSucesffuliy(fPath)
            End If
            End Using



        End If
    End Sub


    Private Sub btnDashboardHelp_ItemClick(sender As Object, e As ItemClickEventArgs)
        Try
            ' Opens the help file through the shell. Failures such as a missing file go to the
            ' application's exception handler.
            System.Diagnostics.Process.Start(IO.Path.Combine(Application.StartupPath, "Help\DashboardHelp.chm"))
        Catch ex As Exception
            CommonServiceProviders.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub

    Public Sub OpenFile(ByVal path As String)
        ' Spreadsheet and delimited-text files do not replace the dashboard. Their path is passed
        ' to the wizard customization through a shared setting before the data source wizard is
        ' shown.
        If (StringExtensions.IsIn(IO.Path.GetExtension(path), {".xls", ".xlsx", ".csv", ".tsv"}, False)) Then

            DashboardWizardWizardCustomization.DataSourceWizardCustomization.OpenFilePath = path
            Me.DashboardDesigner1.ShowDataSourceWizard()

            Exit Sub
        End If

        If StringExtensions.IsIn(IO.Path.GetExtension(path), {".LplDashboardProps"}, True) Then
            Me.Dashboard.LoadFromXml(path)
            Me.OpendedFile = Nothing

            'replace object data sources with sql data sources
            Dim objectDataSources As New List(Of DashboardObjectDataSource)
            Dim sqlDataSources As New List(Of DashboardSqlDataSource)
            For Each ds As Object In Me.Dashboard.DataSources
                If TypeOf ds Is DashboardObjectDataSource Then
                    Dim objDataSource As DashboardObjectDataSource = CType(ds, DashboardObjectDataSource)
                    objectDataSources.Add(CType(ds, DashboardObjectDataSource))

                    Dim sqlDataSource As DashboardSqlDataSource = New DashboardSqlDataSource(objDataSource.Name) With {
                        .ComponentName = objDataSource.ComponentName,
                        .ConnectionName = "SetNewSqlConn",
                        .DataProcessingMode = DataProcessingMode.Server,
                        .Name = objDataSource.Name}
                    sqlDataSource.Queries.Add(New DevExpress.DataAccess.Sql.CustomSqlQuery() With {.Name = "LplQuery", .Sql = "SELECT getdate()"})

                    For Each calcField As CalculatedField In objDataSource.CalculatedFields
                        sqlDataSource.CalculatedFields.Add("LplQuery", calcField.Expression, calcField.Name, CalculatedFieldType.Object)
                    Next

                    sqlDataSources.Add(sqlDataSource)
                End If
            Next

            ' Removal and addition wait until the enumeration is done, because changing
            ' DataSources inside the For Each over it would break the loop.
            For Each objDataSource As IDashboardDataSource In objectDataSources
                Me.Dashboard.DataSources.Remove(objDataSource)
            Next

            For Each sqlDataSource As IDashboardDataSource In sqlDataSources
                Me.Dashboard.DataSources.Add(sqlDataSource)
            Next

            ' Every data item is bound to LplQuery of the first new SQL source. For example, a
            ' layout with two object sources gets two SQL sources, but all items point at the
            ' first one.
            If sqlDataSources.Count > 0 Then
                For Each item As DashboardItem In Me.Dashboard.Items
                    Dim dataItem As DataDashboardItem = TryCast(item, DataDashboardItem)
                    If dataItem IsNot Nothing Then
                        dataItem.DataSource = sqlDataSources(0)
                        dataItem.DataMember = "LplQuery"
                    End If
                Next
            End If

            Exit Sub
        End If

        If StringExtensions.IsIn(IO.Path.GetExtension(path), {".xml"}, False) Then
            Me.Dashboard.LoadFromXml(path)
            ' A saved layout is no dashboard file, so Save asks where to write it.
            Me.OpendedFile = Nothing
            Exit Sub
        End If


        ' Tries an empty password first. On WrongPasswordException the user is asked for a
        ' password and the open is retried, until it succeeds or the reply is empty, which leaves
        ' the dashboard unchanged. Other exceptions propagate to the caller.
        Dim pass As String = ""
        Dim output As EventLogObserverFile = Nothing
        Do
            Try
                output = EventLogObserverFile.OpenFile(path, pass)
                Me.OpendedFile = output
            Catch ex As DevExpress.Compression.WrongPasswordException
                pass = AlreLor.WinForms.InputBox.ShowPasswordBox("Please enter valid password to open this file", "Password protected dashboard")
                If pass = "" Then
                    Exit Sub
                End If

                Continue Do
            End Try


            Exit Do

        Loop

        ' Only the first dashboard stored in the file is shown in the designer.
        If output IsNot Nothing Then
            Me.DashboardDesigner1.Dashboard = output.DashboardObjects(0)
        End If
    End Sub


    Private Sub DashboardViewerEx_ConnectionError(sender As Object, e As DevExpress.DashboardCommon.DashboardConnectionErrorEventArgs) Handles DashboardDesigner1.ConnectionError
        ' Reports the failed connection through the application handler. It then marks the event
        ' handled and cancelled, so the designer shows no error of its own and stops trying that
        ' connection.
        CommonServiceProviders.ExceptionHandler.HandleAppException(String.Format("Dashboard Error: failed to connect to the external data source '{0}'. Please edit the data sources connection in the Dashboard Designer.", e.ConnectionName), e.Exception)
        e.Handled = True
        e.Cancel = True
    End Sub

End Class
