' Shared helpers for the WinForms test projects. They swap the message boxes for a recorder that
' always answers affirmatively and the file dialogs for ones that return a preset path. They also
' keep one main form alive across tests and mount a grid or dataset view on it. SetUpServices must
' run before any UI is built; ShowGrid and ShowDatasetView call it themselves. NextFile, Boxes and
' MainForm are shared statics, which is why test parallelization is turned off. WithModal uses a
' UI timer to drive modal windows opened by the code under test, and FindControl walks the control
' tree to reach their inner controls.
Imports System.Reflection
Imports AlreLor.Services.RunningApplication
Imports AlreLor.Services.UI
Imports AlreLor.WinForms
Imports AlreLor.WinForms.Services

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Message boxes that record what would be shown and answer OK/Yes.</summary>
Public Class RecordingBoxes
    Inherits MessageBoxesBase

    ''' <summary>
    ''' Only the message text of each call is kept, in call order; caption, buttons and icon are
    ''' dropped.
    ''' </summary>
    Public ReadOnly Shown As New List(Of String)

    Public Overrides Function Show(Message As String, Caption As String, Buttons As MessageBoxButtonsEx, Icon As MessageBoxIconEx) As DialogResultEx
        Shown.Add(Message)
        ' YesNo and YesNoCancel answer Yes, and every other button set (OKCancel too) answers OK,
        ' so the code under test always takes its confirming path.
        Return If(Buttons = MessageBoxButtonsEx.YesNo OrElse Buttons = MessageBoxButtonsEx.YesNoCancel, DialogResultEx.Yes, DialogResultEx.OK)
    End Function
End Class

''' <summary>The file dialogs answer with the path the test sets, as a user typing it would.</summary>
Public Class PresetFileDialogs
    Inherits WinCommonDialogsService

    ''' <summary>
    ''' Shared, so one value serves every dialog instance and every later test until a test changes
    ''' it; the dialogs ignore the file name, filter and directory they are given.
    ''' </summary>
    Public Shared NextFile As String

    Public Overrides Function ShowSaveFile(FileName As String, Optional Filter As String = Nothing, Optional InitialDirectory As String = Nothing, Optional FilerIndex As Integer = 0) As String
        Return NextFile
    End Function

    Public Overrides Function ShowOpenFile(Optional Filter As String = Nothing, Optional FilerIndex As Integer = 0, Optional InitialDirectory As String = Nothing) As String
        Return NextFile
    End Function
End Class

Public Module Support
    Public Boxes As RecordingBoxes
    ''' <summary>
    ''' Created once on the first SetUpServices and then reused; tests swap its contents instead of
    ''' making new forms.
    ''' </summary>
    Public MainForm As Form

    Public Function NewTempFolder() As String
        ' The GUID in "N" format is 32 hex digits with no hyphens, so each call gets a distinct
        ' folder; nothing here deletes it.
        Dim d = Path.Combine(Path.GetTempPath(), "alrelor-gridtools-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>The program's services with a main form, the floating windows and preset file dialogs.</summary>
    Public Sub SetUpServices()
        ' The user documents folder is a fresh temp folder, so documents saved by one test are not
        ' seen by the next.
        Dim ctx As New GenericAppContextBase("AlreLor GridTools Tests", 1, 2, 3)
        ctx.UserDocsFolder = NewTempFolder()
        ServiceHelpers.RegisterCommonWinFormsServices(ctx)
        ' A new recorder on every setup, so Shown starts empty for each test.
        Boxes = New RecordingBoxes() With {.LogMessages = False}
        CommonServiceProviders.MessageBox = Boxes
        ServiceProviders.Instance.SetProvider(Of ICommonDialogsService)(New PresetFileDialogs())
        If MainForm Is Nothing Then
            MainForm = New Form() With {.Text = "Main", .Width = 900, .Height = 500}
            MainForm.Show()
        End If
        ' Registered after the form exists, so the forms service always points at the live main
        ' form.
        ServiceProviders.Instance.SetProvider(Of IApplicationFormsService)(New SimpleAppFormsService(MainForm))
    End Sub

    ''' <summary>
    ''' Builds six rows with Id 1 to 6. Level follows Id Mod 3: 1 gives Warning, 2 Information and 0
    ''' Error, so Ids 1 and 4 are Warning, 2 and 5 Information, 3 and 6 Error. Time falls on
    ''' consecutive days at 10:00, Size is Id × 1.5 (1.5 up to 9.0), and Message is e.g. "Events
    ''' message 3".
    ''' </summary>
    Public Function Events(Optional name As String = "Events") As DataTable
        Dim dt As New DataTable(name)
        dt.Columns.Add("Id", GetType(Integer))
        dt.Columns.Add("Level", GetType(String))
        dt.Columns.Add("Time", GetType(Date))
        dt.Columns.Add("Size", GetType(Double))
        dt.Columns.Add("Message", GetType(String))
        For i = 1 To 6
            dt.Rows.Add(i, If(i Mod 3 = 0, "Error", If(i Mod 3 = 1, "Warning", "Information")), New Date(2024, 1, i, 10, 0, 0), i * 1.5, name & " message " & i)
        Next
        Return dt
    End Function

    ''' <summary>A DataGridControl on the main form showing a table, as frmEventLogView shows a log.</summary>
    Public Function ShowGrid(Optional dt As DataTable = Nothing) As DataGridControl
        SetUpServices()
        ' Clears the reused main form so the new grid is its only control.
        MainForm.Controls.Clear()
        Dim grid As New DataGridControl() With {.Dock = DockStyle.Fill}
        MainForm.Controls.Add(grid)
        grid.DataSource = If(dt, Events())
        grid.Caption = "Events"
        ' Pumps pending messages so the grid has laid out and bound before the test inspects it.
        Application.DoEvents()
        Return grid
    End Function

    ''' <summary>
    ''' A DataTable can belong to only one DataSet, and names must be unique within it, so two
    ''' default Events() tables need different names.
    ''' </summary>
    Public Function DataSetOf(ParamArray tables As DataTable()) As DataSet
        Dim ds As New DataSet()
        ds.Tables.AddRange(tables)
        Return ds
    End Function

    ''' <summary>A ucDatasetGridView on the main form with one tab per table, as frmEventLogView shows query results.</summary>
    Public Function ShowDatasetView(ParamArray tables As DataTable()) As ucDatasetGridView
        SetUpServices()
        MainForm.Controls.Clear()
        Dim udg As New ucDatasetGridView() With {.Dock = DockStyle.Fill}
        MainForm.Controls.Add(udg)
        udg.DataSource = DataSetOf(tables)
        ' Lets the view create its tabs before the caller looks for them.
        Application.DoEvents()
        Return udg
    End Function

    ''' <summary>Runs an action that opens modal windows one after another; each handler gets the next window once it shows.</summary>
    Public Sub WithModal(action As Action, ParamArray handlers As Action(Of Form)())
        ' A WinForms Timer ticks on the UI thread, and ShowDialog runs its own message loop. Ticks
        ' therefore keep firing while action is blocked inside a modal window.
        Dim t As New Timer() With {.Interval = 200}
        Dim failure As Exception = Nothing
        Dim handled As Form = Nothing
        Dim index As Integer = 0
        AddHandler t.Tick, Sub()
                               ' The last visible modal form in OpenForms is the most recently
                               ' opened dialog.
                               Dim f = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(x) x.Visible AndAlso x.Modal)
                               ' Skipping the form already handled makes each handler run once, on
                               ' a new window; ticks with no modal window do nothing.
                               If f Is Nothing OrElse f Is handled Then Return
                               handled = f
                               index += 1
                               ' Stops the timer once the last handler is claimed, so later
                               ' windows are left alone.
                               If index = handlers.Length Then t.Stop()
                               Try
                                   handlers(index - 1)(f)
                               Catch ex As Exception
                                   failure = ex
                                   ' Closing the dialog makes the blocked ShowDialog inside action
                                   ' return, so the test fails instead of hanging.
                                   f.Close()
                               End Try
                           End Sub
        t.Start()
        Try
            action()
        Finally
            ' Stopping here keeps the timer from acting on windows of later tests even when action
            ' throws.
            t.Stop()
        End Try
        ' A handler failure is raised only after action has returned; an exception from action
        ' itself propagates first and this line is not reached.
        If failure IsNot Nothing Then Throw failure
    End Sub

    ''' <summary>
    ''' Depth-first, parent before children; returns the first control of type T whose Text equals
    ''' text exactly (any text when text is Nothing), or Nothing if none matches.
    ''' </summary>
    Public Function FindControl(Of T As Control)(parent As Control, Optional text As String = Nothing) As T
        For Each c As Control In parent.Controls
            If TypeOf c Is T AndAlso (text Is Nothing OrElse c.Text = text) Then Return CType(c, T)
            Dim r = FindControl(Of T)(c, text)
            If r IsNot Nothing Then Return r
        Next
        Return Nothing
    End Function

    Public Function OpenForm(Of T As Form)() As T
        ' Nothing when no form of that type is open; with several open, the latest in OpenForms.
        Return Application.OpenForms.OfType(Of T)().LastOrDefault()
    End Function

    ''' <summary>Clicks the ribbon item with this caption, as the mouse would.</summary>
    Public Sub ClickRibbonItem(parent As Control, caption As String)
        Dim ribbon = FindControl(Of DevExpress.XtraBars.Ribbon.RibbonControl)(parent)
        ' First throws when no ribbon item has exactly this caption.
        ribbon.Items.Cast(Of DevExpress.XtraBars.BarItem)().First(Function(i) i.Caption = caption).PerformClick()
        Application.DoEvents()
    End Sub

    ''' <summary>Double-clicks a cell of the grid with the mouse over it.</summary>
    Public Sub DoubleClickCell(grid As DataGridControl, rowIndex As Integer, caption As String)
        ' The DataGridView is looked up inside grid.GridControl and its column by header text.
        ' First throws when no header matches.
        Dim display = FindControl(Of DataGridView)(grid.GridControl)
        Dim col = display.Columns.Cast(Of DataGridViewColumn)().First(Function(c) c.HeaderText = caption)
        Dim r = display.GetCellDisplayRectangle(col.Index, rowIndex, False)
        ' Centre of the cell in client coordinates, by integer division; e.g. X=100, Width=81
        ' gives 140.
        Dim pt As New Point(r.X + r.Width \ 2, r.Y + r.Height \ 2)
        ' The cursor is moved onto the cell so code that reads Cursor.Position sees the mouse
        ' there.
        Cursor.Position = display.PointToScreen(pt)
        Application.DoEvents()
        ' OnMouseDoubleClick is protected, so it is invoked by reflection with two clicks at the
        ' cell centre.
        display.GetType().GetMethod("OnMouseDoubleClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(display, {New MouseEventArgs(MouseButtons.Left, 2, pt.X, pt.Y, 0)})
    End Sub
End Module
