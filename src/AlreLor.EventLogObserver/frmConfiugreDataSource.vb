' A dialog where the user picks the data source paths, input format, format options, columns,
' ordering, limit and offset for a log query, and it keeps those choices in the shared
' QueryOptions builder. Changing the format, editing its properties or previewing each runs a
' small query through an in-memory SQLite connection, then passes the returned DataSet to
' SetDatasourceFilter. That call refills the column list, the order-by list and the filter editor,
' and rebuilds the class schema. On OK the SQL is built, the text boxes are copied back into
' QueryOptions, and the caller reads Sql and OpenSqlEditor.
Imports System.ComponentModel
Imports System.Data.SQLite
Imports DevExpress.DataAccess.ConnectionParameters
Imports DevExpress.LookAndFeel
Imports DevExpress.Utils
Imports DevExpress.Utils.Menu
Imports DevExpress.Xpo
Imports AlreLor.LogParser.InputFormats
Imports AlreLor.PortableLogParser.Common
Imports AlreLor.Services.UI
Imports AlreLor.Utilities
Imports AlreLor.WinForms
Imports LplInputFormats
Imports DevExpress.Xpo.Metadata
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports AlreLor.PortableLogParser.Common.Storage


Public Class frmConfiugreDataSource
    ''' <summary>
    ''' Mirrors the checkbox directly, but the Load handler sets the checkbox to False, so a value
    ''' assigned before the form is shown does not survive.
    ''' </summary>
    Public Property OpenSqlEditor As Boolean
        Get
            Return chkOpenSqlEditorOnExit.Checked
        End Get
        Set
            chkOpenSqlEditorOnExit.Checked = value
        End Set
    End Property

    ''' <summary>
    ''' Built by SetDatasourceFilter with one persistent member per data column and a persistent
    ''' name of "logs", so its shape follows whatever table was loaded last.
    ''' </summary>
    Private Property _classInfo As XPClassInfo
    Private _session As Session = Nothing
    Private _columnNames As String() = Nothing
    Public QueryOptions As QueryBuilder


    ''' <summary>
    ''' Rebuilds every column-dependent control from the first table of the DataSet; ds may be
    ''' Nothing, in which case only a debugging session gets a table.
    ''' </summary>
    Public Sub SetDatasourceFilter(ds As DataSet)
        Dim dt As DataTable = ds?.Tables(0)
        ' Sample columns of several CLR types, used only while a debugger is attached so the
        ' dialog can be tried without a real source.
        If dt Is Nothing AndAlso Debugger.IsAttached Then 'Test data
            dt = New DataTable("logs")
            dt.Columns.Add("name", GetType(String))
            dt.Columns.Add("IntColumn", GetType(Integer))
            dt.Columns.Add("Column Name With Space", GetType(Integer))
            dt.Columns.Add("BooleanColumn", GetType(Boolean))
            dt.Columns.Add("StringColumn", GetType(String))
            dt.Columns.Add("DoubleColumn", GetType(Double))
            dt.Columns.Add("FloatColumn", GetType(Single))
            dt.Columns.Add("DecimalColumn", GetType(Decimal))
            dt.Columns.Add("DateTimeColumn", GetType(Date))
        End If

        Dim ds_name As String = "logs"

        ' These names feed both the column list and the order-by list, so they are read once here
        ' and reused.
        _columnNames = dt.Columns.Cast(Of DataColumn)().Select(Function(x) x.ColumnName).ToArray()

        lstColumns.Items.Clear()
        lstColumns.Items.AddRange(_columnNames)
        lstColumns.CheckAll()
        lblInputType.Text = QueryOptions?.InputType.ToUpper
        ddlOrderBy.Properties.Items.Clear()
        ' "(none)" sits at index 0, so order-by entries are shifted by one against _columnNames;
        ' for example, column 0 is at index 1.
        ddlOrderBy.Properties.Items.Add("(none)")
        ddlOrderBy.Properties.Items.AddRange(_columnNames)
        ddlOrderBy.SelectedIndex = 0

        'Create table schema
        _session = New Session() With {
                    .ConnectionString = "XpoProvider=SQLite;Data Source=:memory:;Version=3;New=True;"
                }
        ' A fresh in-memory session and class are created on each call, so a class left over from
        ' an earlier table is not reused.
        _classInfo = New XPDataObjectClassInfo(_session.Dictionary, "tempSqlGenClass", New PersistentAttribute(ds_name))

        For Each col As DataColumn In dt.Columns
            _classInfo.CreateMember(col.ColumnName, col.DataType, New PersistentAttribute(col.ColumnName))
        Next

        ' Pointing the filter editor at the same table keeps its selectable fields in step with
        ' the column list.
        FilterEditorControl1.SourceControl = dt
    End Sub

    Private Sub frmConfiugreDataSource_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        chkOpenSqlEditorOnExit.Checked = False
        ' QueryOptions is dereferenced without a null check here, so the caller must assign it
        ' before the form loads.
        txtStreamURI.Text = QueryOptions.DataSourcePath
        txtStreamProperties.Text = QueryOptions.DataSourceOptions

        ' Applies the same enabled rule as the checkbox handler, since setting Checked in the
        ' designer may not raise the event before load.
        lstColumns.Enabled = Not chkAllAvailibleColumns.Checked

        If Not DesignMode Then
            btnOk.ImageOptions.Image = GlobalProperties.GlobalImages.GetImage16x16("Reload")
            btnCancel.ImageOptions.Image = SkinHelpers.Instance.GetCommonImage16x16(SkinHelpers.CommonImages.Cancel)
        End If
    End Sub

    ''' <summary>
    ''' Stays Nothing unless OK succeeds, so a cancelled dialog leaves Sql empty.
    ''' </summary>
    Private _Sql As String = Nothing

    Public ReadOnly Property Sql As String
        Get
            Return _Sql
        End Get
    End Property

    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        Try
            ' GetSql runs before any QueryOptions field is written, so if it throws, the options
            ' are left as they were and the dialog stays open.
            _Sql = GetSql()

            QueryOptions.DataSourcePath = txtStreamURI.Text
            QueryOptions.DataSourceOptions = txtStreamProperties.Text
            ' CInt of an empty EditValue (Nothing) gives 0, so an empty limit or offset is stored
            ' as 0.
            QueryOptions.Limit = CInt(txtLimit.EditValue)
            QueryOptions.Offset = CInt(txtOffset.EditValue)

            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            CommonServiceProviders.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    Private Sub chkAllAvailibleColumns_CheckedChanged(sender As Object, e As EventArgs) Handles chkAllAvailibleColumns.CheckedChanged
        Try
            lstColumns.Enabled = Not chkAllAvailibleColumns.Checked
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The menu is built from these names, and the click handler parses the names back, so renaming
    ''' a member changes both the caption and the command.
    ''' </summary>
    Private Enum StreamPathMenuItems
        AddFiles
        AddFolder
        AddURI
    End Enum

    Private Sub ProcessOpenMenuCommand(cmd As StreamPathMenuItems)
        Dim dia As ICommonDialogsService = ServiceProviders.Instance.GetProvider(Of ICommonDialogsService)()

        Dim fileVal As String = ""

        Select Case cmd
            Case StreamPathMenuItems.AddFiles
                ' The filter index 0 preselects the event log filter; an empty or cancelled
                ' selection yields no array and leaves the sub.
                Dim presetFile As String() = dia.ShowOpenFiles("Event log file (*.evtx)|*.evtx|Text file (*.txt)|*.txt|Log file (*.log)|*.log|CSV file (*.csv)|*.csv|TSV file (*.tsv)|*.tsv|ZIP file (*.zip)|*.zip|GZ file (*.gz)|*.gz|All files (*.*)|*.*", 0, Nothing)
                If presetFile?.Length > 0 Then
                    ' Paths containing a space are quoted, then joined with ", "; for example
                    ' C:\a.log and C:\my logs\b.log become C:\a.log, "C:\my logs\b.log".
                    fileVal = String.Join(", ", presetFile.Select(Function(x) If(x?.IndexOf(" ") >= 0, String.Format("""{0}""", x), x)))
                Else
                    Exit Sub
                End If
            Case StreamPathMenuItems.AddFolder
                Dim newval As String = dia.ShowChooseFolder(Nothing, Nothing, True)
                If String.IsNullOrWhiteSpace(newval) Then Exit Sub
                ' A chosen folder becomes a wildcard pattern, e.g. D:\logs becomes D:\logs\*.*, so
                ' every file in it is read.
                newval = IO.Path.Combine(newval, "*.*")

                fileVal = If(newval.IndexOf(" ") >= 0, String.Format("""{0}""", newval), newval)
            Case StreamPathMenuItems.AddURI
                Dim newval As String = InputBox.Show("Please enter data source URI. Supported URI types: local file paths with wildcards/glob and web URIs such as http(s)://{username}:{password}@example.com/res.log, ftp(s)://{username}:{password}@example.com/res.log, s3://{accessKey}:{accessPrivateKey}@s3.us-east-1.amazonaws.com/res.txt (user names and passwords are optional). Compressed archives like ZIP, GZ, 7z and others are supported and automatically decompressed while reading.", "Data source URI")
                If String.IsNullOrWhiteSpace(newval) Then Exit Sub

                fileVal = If(newval.IndexOf(" ") >= 0, String.Format("""{0}""", newval), newval)
        End Select

        ' New entries are appended after a comma rather than replacing, so several sources can be
        ' added one after another.
        If String.IsNullOrWhiteSpace(txtStreamURI.Text) Then
            txtStreamURI.Text = fileVal
        Else

            txtStreamURI.Text &= String.Format(", {0}", fileVal)
        End If
        txtStreamURI.SelectionStart = txtStreamURI.Text.Length
    End Sub

    Private Sub txtStreamURI_ButtonClick(sender As Object, e As ButtonPressedEventArgs) Handles txtStreamURI.ButtonClick
        Try
            ' The button Tag tells the editor buttons apart; only "Open" is handled here.
            Dim tagName = e.Button.Tag.ToString

            If tagName = "Open" Then
                Dim MnuMgr = New SkinMenuManager(UserLookAndFeel.Default)
                Dim pm As DXPopupMenu = New DXPopupMenu
                ContextMenuHelpers.ImportMenuItemsFromEnum(pm, GetType(StreamPathMenuItems), True)

                AddHandler pm.ItemClick, Sub(sender1 As Object, e1 As DXMenuItemEventArgs)
                                             ' Takes the text after the last dot of the item tag
                                             ' and parses it as a member name; with no dot,
                                             ' LastIndexOf gives -1, so the whole tag is parsed.
                                             ProcessOpenMenuCommand(CType(CInt([Enum].Parse(GetType(StreamPathMenuItems), e1.Item.Tag.ToString.Substring(e1.Item.Tag.ToString.LastIndexOf(".") + 1))), StreamPathMenuItems))
                                         End Sub


                Dim p As Point = New Point(CType(txtStreamURI, Control).Location)
                ' Places the menu one control-height left of the right edge and directly below the
                ' editor, near its button.
                p.X += CType(txtStreamURI, Control).Width - 1 * CType(txtStreamURI, Control).Height
                p.Y += CType(txtStreamURI, Control).Height

                MnuMgr.ShowPopupMenu(pm, Me, p)
                Return
            End If
        Catch ex As Exception
            CommonServiceProviders.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub

    Private Sub SetDataSource()

    End Sub


    Private Sub ProcessInputFormatChange(sender As Object, e As DXMenuItemEventArgs)
        Try
            ' Acts only when the chosen format differs, ignoring case, from the current one and
            ' the user confirms; picking the current format does nothing.
            If Not e.Item.Tag.ToString.Equals(QueryOptions.InputType, StringComparison.OrdinalIgnoreCase) AndAlso GlobalAppProperties.MessageBoxes.ShowConfirm("Do you really want to change the input type?", "") Then
                QueryOptions.InputType = e.Item.Tag.ToString
                lblInputType.Text = QueryOptions?.InputType.ToUpper

                'Update columns for missing configuration
                QueryOptions.DataSourceOptions = ""
                txtStreamProperties.EditValue = ""

                Dim ds As New DataSet
                Try
                    'Get data to set column names
                    Using cnx = New SQLiteConnection("Data Source=:memory:;Version=3;New=True;")
                        ' A one-row probe built from the current text boxes is enough to learn the
                        ' column names for the new format.
                        Dim qry As String = New QueryBuilder() With {
                            .DataSourcePath = txtStreamURI.EditValue,
                            .InputType = QueryOptions.InputType,
                            .DataSourceOptions = txtStreamProperties.EditValue,
                            .Limit = 1
                        }.GetQuery()

                        Dim da = New SQLiteDataAdapter(qry, cnx)
                        da.Fill(ds)

                        SetDatasourceFilter(ds)

                    End Using
                Catch ex As Exception
                    ' When the probe fails there are no known columns, so the dialog falls back to
                    ' selecting all columns and disables the list.
                    lstColumns.Items.Clear()
                    lstColumns.Enabled = False
                    chkAllAvailibleColumns.Checked = True
                    GlobalAppProperties.MessageBoxes.ShowError(ex.Message, "")
                End Try
            End If

        Catch ex As Exception
            GlobalProperties.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub


    Private Sub txtStream_ButtonClick(sender As Object, e As ButtonPressedEventArgs) Handles txtStreamProperties.ButtonClick
        Try
            Dim tagName = e.Button.Tag.ToString

            If tagName = "InputType" Then
                Dim MnuMgr = New SkinMenuManager(UserLookAndFeel.Default)
                Dim pm As New DXPopupMenu
                AddHandler pm.ItemClick, AddressOf ProcessInputFormatChange

                ' Names are wrapped in commas so that only whole names match; "EVT" finds ",EVT,"
                ' and is not matched inside ",EVTXP,". The match ignores case.
                Const knownParsers As String = ",CSV,TSV,log4jXML,RegEx,JsonLog,Delimiter,W3C,TextLine,TextWord,EVT,EVTXECMD,EVTXP,"

                'Get a list of supported input formats

                For Each itm As Tuple(Of String, String) In ParsingReaderFactory.GetAllInputFormats()
                    ' Formats the factory reports but that are not in the list above are left out
                    ' of the menu.
                    If knownParsers.IndexOf($",{itm.Item1},", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        Dim newItm As New DXMenuCheckItem() With {
                            .Checked = itm.Item1.Equals(QueryOptions.InputType, StringComparison.OrdinalIgnoreCase)
                        }
                        ' The caption shows the description next to the -i: switch, and the Tag
                        ' carries the bare format name read by ProcessInputFormatChange.
                        newItm.Caption = $"{itm.Item2} -i:{itm.Item1}"
                        newItm.Tag = itm.Item1
                        pm.Items.Add(newItm)
                    End If
                Next

                Dim p As Point = New Point(CType(txtStreamProperties, Control).Location)
                ' Offset by three control-heights, as this editor has more buttons on its right
                ' side than the path editor.
                p.X += CType(txtStreamProperties, Control).Width - 3 * CType(txtStreamProperties, Control).Height
                p.Y += CType(txtStreamProperties, Control).Height

                MnuMgr.ShowPopupMenu(pm, Me, p)
                Return
            ElseIf tagName = "Properties" Then
                'Configure the input properties object
                QueryOptions.DataSourceOptions = txtStreamProperties.EditValue

                ' Parses the current options as a command line with the format switch in front, so
                ' the property grid starts from the values already typed.
                Dim target As ILogParserInputContext = ParsingReaderFactory.CreateReader($"-i:{QueryOptions.InputType} " & txtStreamProperties.EditValue)
                Dim ctx As ObjectInputContextBase = ParsingReaderFactory.GetInputFormatPropertiesObject(target.GetInputTypeCode, True)

' After a failed probe, control returns here and the same target object is shown again, so the
' user can correct the values just entered.
Q:
                Dim newProps As New frmProperties With {
                    .ShowCancelButton = True,
                    .SelectedObject = target
                }

                Dim propsResult As DialogResult = newProps.ShowDialog(Me)
                ' The form is disposed right after ShowDialog, so only the returned result is
                ' used.
                newProps.Dispose()
                If propsResult = DialogResult.OK Then
                    'Set new options
                    Dim newOptions As New QueryBuilder With {
                        .DataSourcePath = txtStreamURI.EditValue
                    }

                    ' Turns the edited object back into command-line options, which become the new
                    ' text of the options box.
                    txtStreamProperties.EditValue = SerializationHelpers.GetCommandLineParametersFromObject(target, ctx, False, "")

                    newOptions.InputType = QueryOptions.InputType
                    newOptions.DataSourceOptions = txtStreamProperties.EditValue
                    newOptions.Limit = 1

                    'Get data to set column names
                    Dim ds As New DataSet
                    Try
                        Using cnx = New SQLiteConnection("Data Source=:memory:;Version=3;New=True;")
                            Dim qry As String = newOptions.GetQuery()

                            Dim da = New SQLiteDataAdapter(qry, cnx)
                            da.Fill(ds)

                            ' QueryOptions takes the new format and options only after the probe
                            ' fill succeeds.
                            QueryOptions.InputType = target.GetInputTypeCode
                            QueryOptions.DataSourceOptions = newOptions.DataSourceOptions

                            SetDatasourceFilter(ds)
                            lblInputType.Text = QueryOptions?.InputType.ToUpper
                        End Using
                    Catch ex As Exception
                        GlobalAppProperties.MessageBoxes.ShowError(ex.Message, "")
                        GoTo Q
                    End Try
                End If
            ElseIf tagName = "Preview" Then
                ' The preview reads at most 50 rows using the current editor values.
                Dim newOptions As New QueryBuilder With {
                    .DataSourcePath = txtStreamURI.EditValue,
                    .InputType = QueryOptions.InputType,
                    .DataSourceOptions = txtStreamProperties.EditValue,
                    .Limit = 50
                }
                Dim ds As New DataSet
                Try
                    Using cnx = New SQLiteConnection("Data Source=:memory:;Version=3;New=True;")
                        Dim qry As String = newOptions.GetQuery()

                        Dim da = New SQLiteDataAdapter(qry, cnx)
                        da.Fill(ds)
                    End Using
                Catch ex As Exception
                    GlobalAppProperties.MessageBoxes.ShowError(ex.Message, "")
                End Try

                ' The preview opens even after a failed query, showing the error first and then an
                ' empty view.
                Using newDlg = New frmDataView
                With newDlg
                    .Text = "Data Preview"
                    .StartPosition = FormStartPosition.CenterScreen

                    ' A successful preview also refreshes the column list and filter editor from
                    ' the returned columns.
                    If ds.Tables.Count > 0 Then SetDatasourceFilter(ds)

                    QueryOptions.DataSourceOptions = newOptions.DataSourceOptions

                    ' ds stays the filter editor's source, so closing the preview must not clear it. With
                    ' no table the preview opens empty, without a grid view.
                    newDlg.UcDatasetGridView1.DisposeDataSource = False
                    If ds.Tables.Count > 0 Then newDlg.UcDatasetGridView1.DataSource = ds
                    newDlg.UcDatasetGridView1.Ribbon.Visible = False
                    ' The view is checked for Nothing because no grid view exists when no table
                    ' was bound.
                    If newDlg.UcDatasetGridView1.ActiveGridView IsNot Nothing Then
                        newDlg.UcDatasetGridView1.ActiveGridView.OptionsView.ShowIndicator = False
                        newDlg.UcDatasetGridView1.ActiveGridView.OptionsView.ShowAutoFilterRow = False
                        newDlg.UcDatasetGridView1.ActiveGridView.OptionsView.ShowGroupPanel = False
                        newDlg.UcDatasetGridView1.ActiveGridView.OptionsView.ShowIndicator = False
                        newDlg.UcDatasetGridView1.ActiveGridView.HideFindPanel()
                    End If

                    .ShowDialog()
                End With
                End Using

            End If
        Catch ex As Exception
            CommonServiceProviders.ExceptionHandler.HandleAppException(ex)
        End Try
    End Sub


    Private Sub txtLimit_SelectedIndexChanged(sender As Object, e As EventArgs) Handles txtLimit.SelectedIndexChanged
        Try
            ' An empty selection clears the limit, which the OK handler then turns into 0;
            ' otherwise the selected text is parsed as a whole number.
            If txtLimit.SelectedText = "" Then
                txtLimit.EditValue = Nothing
            Else
                txtLimit.EditValue = Int32.Parse(txtLimit.SelectedText)
            End If
        Catch ex As Exception

        End Try

    End Sub
End Class
