' Drives the dashboard designer form, the viewer form and the viewer control the way a user would,
' by clicking toolbar buttons and calling the designer's save command. Their private controls are
' reached by name through ProgramServices.Member. ModalAnswers is given the strings to enter in
' the dialogs that saving and opening raise; its Seen list holds the text of each dialog that
' appeared, and its Before hook is offered each form that opens. Each file test writes a
' GUID-named file into the shared program folder, so tests don't overwrite each other's files.
Imports DevExpress.DashboardCommon
Imports DevExpress.DashboardWin
Imports EventLogObserverCommon
Imports AlreLor.EventLogObserver

''' <summary>Dashboards: the designer (frmDashboardEdit), its packages and the viewer (frmDashboardView).</summary>
<Collection("Program")>
Public Class DashboardTests

    ''' <summary>
    ''' The xUnit collection shares one ProgramServices fixture, passed to the constructor, among
    ''' its tests and runs them one at a time.
    ''' </summary>
    Private ReadOnly m_Program As ProgramServices

    Public Sub New(program As ProgramServices)
        m_Program = program
    End Sub

    ''' <summary>Rows as a log grid holds them.</summary>
    Private Shared Function LogRows(ParamArray columns() As String) As DataTable
        ' The table name "logs" becomes the data source name that the first test checks.
        Dim t As New DataTable("logs")
        For Each c In columns
            t.Columns.Add(c, If(c = "EventId", GetType(Integer), GetType(String)))
        Next
        ' One row is added: EventId gets 100 plus its column position, and other columns get
        ' "<name> value"; for example, LogRows("EventId", "Source") gives the row (100, "Source
        ' value").
        t.Rows.Add(columns.Select(Function(c, i) If(c = "EventId", CObj(100 + i), CObj(c & " value"))).ToArray())
        Return t
    End Function

    Private Shared Function GridFields(item As DashboardItem) As String()
        ' Returns the DataMember of each dimension column in column order; an item that isn't a
        ' grid throws InvalidCastException.
        Return CType(item, GridDashboardItem).Columns.OfType(Of GridDimensionColumn)().Select(Function(c) c.Dimension.DataMember).ToArray()
    End Function

    ''' <summary>"New Dashboard" from a log grid, then "Insert grid with all fields".</summary>
    Private Shared Function NewDashboardWithGrid(data As Object) As frmDashboardEdit
        Dim designer As New frmDashboardEdit(New Dashboard())
        designer.SetDataSet(data)
        ' The click comes after SetDataSet because the inserted grid takes its fields from the
        ' data source present at that moment.
        ProgramServices.Member(Of DevExpress.XtraBars.BarButtonItem)(designer, "BarButtonItem1").PerformClick()
        Return designer
    End Function

    <Fact>
    Public Sub InsertGridWithAllFieldsShowsEveryFieldOfTheSelectedSource()
        Dim ds As New DataSet()
        ds.Tables.Add(LogRows("EventId", "Source", "Message"))
        Using designer As New frmDashboardEdit(New Dashboard())
            designer.SetDataSet(ds)
            ' Calculated fields of the selected member come last.
            designer.Dashboard.DataSources(0).CalculatedFields.Add(New CalculatedField("[EventId] * 2", "Double"))
            ProgramServices.Member(Of DevExpress.XtraBars.BarButtonItem)(designer, "BarButtonItem1").PerformClick()
            Dim grid = Assert.IsType(Of GridDashboardItem)(designer.Dashboard.Items.Single())
            Assert.Equal({"EventId", "Source", "Message", "Double"}, GridFields(grid))
            ' SetDataSet names the component DataSource1, while the source's Name comes from the
            ' table.
            Assert.Equal("DataSource1", grid.DataSource.ComponentName)
            Assert.Equal("logs", grid.DataSource.Name)
        End Using
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("s3cret")>
    Public Sub PackageSavedByTheDesignerOpensInTheViewer(password As String)
        Dim path = IO.Path.Combine(m_Program.Folder, Guid.NewGuid().ToString("N") & ".EventLogObserver")
        Using designer = NewDashboardWithGrid(LogRows("EventId", "Source"))
            ' The path gives the save its target, which is the file the viewer opens next.
            designer.OpendedFile = New EventLogObserverFile With {.Path = path}
            ' Save asks for the package options: the password is typed into that dialog.
            Using answers As New ModalAnswers(password)
                Assert.True(ProgramServices.Member(Of DashboardDesigner)(designer, "DashboardDesigner1").SaveDashboard(DashboardSaveCommand.Save))
                ' The first dialog to appear is the save options dialog that takes the password.
                Assert.StartsWith("Save Dashboard Options", answers.Seen(0))
            End Using
            ' After a package save the designer still reports changes; after the layout save in a
            ' later test, it does not.
            Assert.True(designer.DashboardModified)
        End Using

        Using viewer As New frmDashboardView()
            ' A wrong password asks again; the right one opens the package.
            Using answers As New ModalAnswers("wrong", password)
                viewer.OpenFile(path)
                ' Without a password no dialog appears; with one, the wrong answer and the right
                ' one make two prompts.
                Assert.Equal(If(password = "", 0, 2), answers.Seen.Count)
            End Using
            Dim vx = ProgramServices.Member(Of DashboardViewerEx)(viewer, "ucDashboardViewerEx")
            Assert.Equal({"EventId", "Source"}, GridFields(vx.Dashboard.Items.Single()))
            Assert.Equal(path, vx.OpenedFile.Path)
            Dim rows = LogRows("EventId", "Source")
            vx.SetDataSet(rows)
            ' Same rather than Equal: the viewer binds the very table it is given.
            Assert.Same(rows, CType(vx.Dashboard.Items.Single(), GridDashboardItem).DataSource.Data)
        End Using
    End Sub

    <Fact>
    Public Sub EditInDesignerReopensWhatTheDesignerSaved()
        Dim path = IO.Path.Combine(m_Program.Folder, Guid.NewGuid().ToString("N") & ".EventLogObserver")
        Using designer = NewDashboardWithGrid(LogRows("EventId"))
            designer.OpendedFile = New EventLogObserverFile With {.Path = path}
            Using answers As New ModalAnswers("pw")
                ProgramServices.Member(Of DashboardDesigner)(designer, "DashboardDesigner1").SaveDashboard(DashboardSaveCommand.Save)
            End Using
        End Using
        Using viewer As New frmDashboardView()
            Using answers As New ModalAnswers("pw", "pw", "pw")
                viewer.OpenFile(path)
                ' In the designer the user adds a second grid and saves to the same package.
                answers.Before = Function(f)
                                     If Not TypeOf f Is frmDashboardEdit Then Return False
                                     f.BeginInvoke(Sub()
                                                       ProgramServices.Member(Of DevExpress.XtraBars.BarButtonItem)(f, "BarButtonItem1").PerformClick()
                                                       ProgramServices.Member(Of DashboardDesigner)(f, "DashboardDesigner1").SaveDashboard(DashboardSaveCommand.Save)
                                                       f.Close()
                                                   End Sub)
                                     Return True
                                 End Function
                ' BarButtonItem2 opens the viewer's dashboard in the designer and returns once
                ' that designer is closed.
                ProgramServices.Member(Of DevExpress.XtraBars.BarButtonItem)(viewer, "BarButtonItem2").PerformClick()
            End Using
            Dim vx = ProgramServices.Member(Of DashboardViewerEx)(viewer, "ucDashboardViewerEx")
            ' Both the viewer's reloaded dashboard and the package read back with its password
            ' hold the two grids.
            Assert.Equal(2, vx.Dashboard.Items.Count)
            Assert.Equal(2, EventLogObserverFile.OpenFile(path, "pw").DashboardObjects(0).Items.Count)
        End Using
    End Sub

    <Fact>
    Public Sub DashboardSavedByEditInDesignerShowsTheLogRowsAgain()
        Dim path = IO.Path.Combine(m_Program.Folder, Guid.NewGuid().ToString("N") & ".EventLogObserver")
        Using designer = NewDashboardWithGrid(LogRows("EventId", "Source"))
            designer.OpendedFile = New EventLogObserverFile With {.Path = path}
            Using answers As New ModalAnswers("")
                ProgramServices.Member(Of DashboardDesigner)(designer, "DashboardDesigner1").SaveDashboard(DashboardSaveCommand.Save)
            End Using
        End Using
        ' As a log grid opens a dashboard file: the package, then the grid's rows.
        Using viewer As New frmDashboardView(), answers As New ModalAnswers("")
            viewer.OpenFile(path)
            Dim vx = ProgramServices.Member(Of DashboardViewerEx)(viewer, "ucDashboardViewerEx")
            Dim rows = LogRows("EventId", "Source")
            ' A second row, (7, "second"), makes two rows, so the counts below show that the
            ' viewer's own rows are bound again after editing.
            rows.Rows.Add(7, "second")
            vx.SetDataSet(rows)
            answers.Before = Function(f)
                                 If Not TypeOf f Is frmDashboardEdit Then Return False
                                 f.BeginInvoke(Sub()
                                                   ProgramServices.Member(Of DevExpress.XtraBars.BarButtonItem)(f, "BarButtonItem1").PerformClick()
                                                   ProgramServices.Member(Of DashboardDesigner)(f, "DashboardDesigner1").SaveDashboard(DashboardSaveCommand.Save)
                                                   f.Close()
                                               End Sub)
                                 Return True
                             End Function
            ProgramServices.Member(Of DevExpress.XtraBars.BarButtonItem)(viewer, "BarButtonItem2").PerformClick()
            Assert.Equal(2, vx.Dashboard.Items.Count)
            For Each item In vx.Dashboard.Items
                ' Both the saved grid and the one added in the designer show the two rows and the
                ' same fields.
                Assert.Equal(2, vx.GetUnderlyingData(item.ComponentName).RowCount)
                Assert.Equal({"EventId", "Source"}, GridFields(item))
            Next
        End Using
    End Sub

    <Theory>
    <InlineData("xlsx")>
    <InlineData("xls")>
    <InlineData("csv")>
    Public Sub DesignerOpensALogGridExportAsItsDataSource(ext As String)
        ' The file is the log grid's own "Save View As" export.
        Dim path = IO.Path.Combine(m_Program.Folder, Guid.NewGuid().ToString("N") & "." & ext)
        ' The file is written by the log grid control, so each extension yields that control's own
        ' export format.
        Using grid As New AlreLor.WinForms.DataGridControl()
            Dim rows = LogRows("EventId", "Source", "Message")
            rows.Rows.Add(7, "second", "message two")
            grid.DataSource = rows
            grid.Save(path, False)
        End Using
        Using designer As New frmDashboardEdit(New Dashboard())
            designer.OpenFile(path)
            ProgramServices.Member(Of DevExpress.XtraBars.BarButtonItem)(designer, "BarButtonItem1").PerformClick()
            Dim item = Assert.IsType(Of GridDashboardItem)(designer.Dashboard.Items.Single())
            Assert.Equal({"EventId", "Source", "Message"}, GridFields(item))
            ' All three formats, csv included, arrive as DashboardExcelDataSource; row 1 is the
            ' added second row.
            Dim data = Assert.IsType(Of DashboardExcelDataSource)(item.DataSource).Result
            Assert.Equal(2, data.Rows.Count)
            Assert.Equal("message two", data.Rows(1)("Message"))
        End Using
    End Sub

    <Fact>
    Public Sub EmptyPasswordEntryCancelsTheOpen()
        Dim path = IO.Path.Combine(m_Program.Folder, Guid.NewGuid().ToString("N") & ".EventLogObserver")
        Dim db As New Dashboard()
        db.Items.Add(New GridDashboardItem())
        ' The package is written directly with a password, bypassing the designer; Call is needed
        ' to invoke a method on a New expression.
        Call New EventLogObserverFile With {.DashboardObjects = {db}}.CreateFile(path, New EventLogObserverFile.DbFileOptions With {.Password = "pw"})
        Using viewer As New frmDashboardView(), answers As New ModalAnswers("")
            viewer.OpenFile(path)
            ' The single prompt, answered with an empty string, ends the open without asking
            ' again.
            Assert.Single(answers.Seen)
            ' No file is recorded as opened.
            Assert.Null(ProgramServices.Member(Of DashboardViewerEx)(viewer, "ucDashboardViewerEx").OpenedFile)
        End Using
    End Sub

    <Fact>
    Public Sub LayoutXmlSavedByTheDesignerOpensInTheDesigner()
        ' The .XML extension makes the designer save a bare layout rather than a package.
        Dim path = IO.Path.Combine(m_Program.Folder, Guid.NewGuid().ToString("N") & ".XML")
        Dim layout As String
        Using designer = NewDashboardWithGrid(LogRows("EventId", "Level"))
            designer.OpendedFile = New EventLogObserverFile With {.Path = path}
            ' A layout needs no options dialog.
            Using answers As New ModalAnswers()
                ProgramServices.Member(Of DashboardDesigner)(designer, "DashboardDesigner1").SaveDashboard(DashboardSaveCommand.Save)
                Assert.DoesNotContain(answers.Seen, Function(s) s.StartsWith("Save Dashboard Options"))
            End Using
            Assert.False(designer.DashboardModified)
            layout = designer.GetLayoutString()
        End Using
        Using designer As New frmDashboardEdit(New Dashboard())
            ' Opened after a package, the layout is not saved over that package.
            designer.OpendedFile = New EventLogObserverFile With {.Path = path & ".EventLogObserver"}
            designer.OpenFile(path)
            Assert.Equal({"EventId", "Level"}, GridFields(designer.Dashboard.Items.Single()))
            ' Cleared, so a later save cannot write the layout over that package.
            Assert.Null(designer.OpendedFile)
        End Using
        ' The layout string of one designer loads in another.
        Using designer As New frmDashboardEdit(New Dashboard()), answers As New ModalAnswers()
            ' The layout string needs no file: it loads straight into another designer.
            designer.SetLayoutString(layout)
            Assert.Equal({"EventId", "Level"}, GridFields(designer.Dashboard.Items.Single()))
        End Using
    End Sub

    <Fact>
    Public Sub SetDataSetDropsFieldsTheNewRowsLack()
        Dim db As New Dashboard()
        ' Built by hand so that the field Gone appears as a grid column, a hidden dimension and a
        ' pivot column, while the rows set below lack it.
        db.DataSources.Add(New DataSource(LogRows("EventId", "Source", "Gone")) With {.ComponentName = "DataSource1"})
        Dim grid As New GridDashboardItem With {.DataSource = db.DataSources(0)}
        For Each f In {"EventId", "Gone", "Source"}
            grid.Columns.Add(New GridDimensionColumn(New Dimension(f)))
        Next
        grid.HiddenDimensions.Add(New Dimension("Gone"))
        Dim pivot As New PivotDashboardItem With {.DataSource = db.DataSources(0)}
        pivot.Columns.Add(New Dimension("Gone"))
        pivot.Columns.Add(New Dimension("Source"))
        db.Items.Add(grid)
        db.Items.Add(pivot)
        Using vx As New DashboardViewerEx()
            vx.Dashboard = db
            ' SetDataSet prunes Gone from every item, keeps the other grid columns in order, and
            ' leaves the pivot with Source only.
            vx.SetDataSet(LogRows("EventId", "Source"))
            Assert.Equal({"EventId", "Source"}, GridFields(grid))
            Assert.Empty(grid.HiddenDimensions)
            Assert.Equal({"Source"}, pivot.Columns.Select(Function(d) d.DataMember))
        End Using
    End Sub

    <Fact>
    Public Sub UnregisteredCopyGetsTheExportGate()
        ' Precondition: the test program's copy is unregistered; otherwise the gate would not
        ' apply.
        Assert.False(CommonServiceProviders.AppContext.Extensions.License.IsRegisteredProduct)
        Dim jpg = IO.Path.Combine(m_Program.Folder, "board.jpg")
        Dim pdf = IO.Path.Combine(m_Program.Folder, "board.pdf")
        Using vx As New DashboardViewerEx(), answers As New ModalAnswers()
            vx.SetDataSet(LogRows("EventId", "Source"))
            ' Image export, document export and clipboard copy each raise one message, three in
            ' all, and neither export creates its file.
            vx.ExportImage(jpg, False)
            vx.ExportDocument(pdf, False)
            vx.CopyDashboardToClipboard()
            Assert.Equal(3, answers.Seen.Count)
            Assert.All(answers.Seen, Sub(s) Assert.Contains("not allowed in trial version", s, StringComparison.OrdinalIgnoreCase))
        End Using
        Assert.False(File.Exists(jpg))
        Assert.False(File.Exists(pdf))
    End Sub

End Class
