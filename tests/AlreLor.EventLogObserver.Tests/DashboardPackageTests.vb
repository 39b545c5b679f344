' Builds a small dashboard in memory, writes it to a package file through
' EventLogObserverFile.CreateFile and reads it back with OpenFile, checking that the title, the
' grid item and its column survive the round trip. A password given when saving must be given
' again when opening. The two default dashboards next to the test assembly are opened the same
' way. Each saved dashboard gets a fresh file name in the shared fixture folder, so the tests do
' not overwrite one another's files.
Imports DevExpress.DashboardCommon
Imports EventLogObserverCommon

''' <summary>The .EventLogObserver dashboard package the viewer, designer and main window open.</summary>
<Collection("Program")>
Public Class DashboardPackageTests

    Private ReadOnly m_Program As ProgramFixture

    Public Sub New(program As ProgramFixture)
        m_Program = program
    End Sub

    ''' <summary>
    ''' Saves a dashboard with one grid over an empty table named logs and a single dimension column
    ''' EventId, and returns the new file's path. The first test saves with an empty password and
    ''' opens again with an empty one.
    ''' </summary>
    Private Function SaveGridDashboard(password As String) As String
        Dim db As New Dashboard()
        db.Title.Text = "Errors"
        db.DataSources.Add(New DataSource(New DataTable("logs")) With {.ComponentName = "DataSource1", .Name = "logs"})
        Dim grid As New GridDashboardItem With {.DataSource = db.DataSources(0)}
        grid.Columns.Add(New GridDimensionColumn(New Dimension("EventId")))
        db.Items.Add(grid)
        Dim file As New EventLogObserverFile With {.DashboardObjects = {db}}
        ' A Guid in N format is 32 hex digits with no dashes, so each call writes a file of its
        ' own in the shared folder.
        Dim path = IO.Path.Combine(m_Program.Folder, Guid.NewGuid().ToString("N") & ".EventLogObserver")
        file.CreateFile(path, New EventLogObserverFile.DbFileOptions With {.Password = password})
        Return path
    End Function

    <Fact>
    Public Sub SavedDashboardOpensAgain()
        Dim opened = EventLogObserverFile.OpenFile(SaveGridDashboard(""), "")
        Assert.Equal("Errors", opened.DashboardObjects(0).Title.Text)
        Dim grid = Assert.IsType(Of GridDashboardItem)(opened.DashboardObjects(0).Items.Single())
        Assert.Equal("EventId", grid.Columns.OfType(Of GridDimensionColumn)().Single().Dimension.DataMember)
    End Sub

    <Fact>
    Public Sub PasswordProtectedDashboardNeedsItsPassword()
        Dim path = SaveGridDashboard("s3cret")
        ' The open loops of the viewer and the main window ask again on this exception.
        Assert.Throws(Of DevExpress.Compression.WrongPasswordException)(Function() EventLogObserverFile.OpenFile(path, ""))
        Assert.Throws(Of DevExpress.Compression.WrongPasswordException)(Function() EventLogObserverFile.OpenFile(path, "wrong"))
        Dim opened = EventLogObserverFile.OpenFile(path, "s3cret")
        ' The password that opened the package is kept in the opened file's metadata options.
        Assert.Equal("s3cret", opened.MetaData.Options.Password)
        Assert.Single(opened.DashboardObjects)
    End Sub

    <Theory>
    <InlineData("DefaultDashboard", "EventTypeName")>
    <InlineData("EvtxECmdDefaultDahboard", "Level")>
    Public Sub DefaultDashboardIsAGridOfTheLogRows(name As String, levelColumn As String)
        ' The defaults are read from UserDocs under the test output folder; the second name's
        ' spelling must match the file name as it stands.
        Dim path = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UserDocs", name & ".EventLogObserver")
        Dim db = EventLogObserverFile.OpenFile(path, "").DashboardObjects(0)
        Dim grid = Assert.IsType(Of GridDashboardItem)(db.Items.Single())
        ' The views bind the rows as DataSource1 (DashboardViewerEx.SetDataSet).
        Assert.Equal("DataSource1", grid.DataSource.ComponentName)
        Assert.Contains(levelColumn, grid.Columns.OfType(Of GridDimensionColumn)().Select(Function(c) c.Dimension.DataMember))
    End Sub

End Class
