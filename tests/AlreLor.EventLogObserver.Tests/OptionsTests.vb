' Checks that changes made in the options dialog, the skin galleries and the connection storage
' are written where a later start reads them. NextStart clears two static caches of MyAppSettings
' by reflection, and the constructor runs Main's private SetServices so settings live in the
' fixture's folder. Forms are built and shown on the test thread, and Application.DoEvents lets
' them create their controls before AllControls walks the control tree.
Imports System.Reflection
Imports AlreLor.EventLogObserver
Imports AlreLor.WinForms.XtraDataSources
Imports DevExpress.DataAccess.ConnectionParameters
Imports DevExpress.DataAccess.Sql

''' <summary>
''' Settings, skins and saved data connections as the program keeps them for its next start.
''' </summary>
<Collection("Program")>
Public Class OptionsTests

    Private ReadOnly m_Program As ProgramFixture

    Public Sub New(program As ProgramFixture)
        m_Program = program
        ' The program's own services (settings in the fixture's folder), as Main sets them up.
        GetType(MyAppContext).Assembly.GetType("AlreLor.EventLogObserver.Main").GetMethod("SetServices", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing)
    End Sub

    ''' <summary>A later start: MyAppSettings reads its options and preferences from the settings file again.</summary>
    Private Shared Sub NextStart()
        ' Both fields are static. Without this reset, values cached by an earlier test would
        ' answer instead of the settings file.
        GetType(MyAppSettings).GetField("m_Defaults", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
        GetType(MyAppSettings).GetField("_Preferences", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, -1L)
    End Sub


    <Fact>
    Public Sub SettingsDialogSavesWhatTheNextStartReadsBack()
        ' Reset first so the dialog starts from the file, not from what an earlier test left in
        ' memory.
        NextStart()
        Using frm As New frmOptions()
            frm.Show()
            Application.DoEvents()
            ' The dialog edits an ApplicationOptions object shown in its only PropertyGrid;
            ' setting its properties directly takes the place of editing in the grid.
            Dim opts = CType(AllControls(frm).OfType(Of PropertyGrid)().Single().SelectedObject, ApplicationOptions)
            opts.DefaultLimit = 750
            opts.EnableCodeCompletionInTextEditor = False
            opts.ChangeTextSizeInPercents = 20
            Dim flags = AllControls(frm).OfType(Of CheckedListBox)().Single()
            For i = 0 To flags.Items.Count - 1
                Dim caption = flags.Items(i).ToString()
                ' Exactly these two captions are checked and every other item is cleared, so the
                ' FastStart preference the fixture set is expected to read False afterwards.
                flags.SetItemChecked(i, caption = "Tablet toolbar (requires app restart)" OrElse caption = "Open Output Window on Start")
            Next
            ' The dialog's single CheckBox; checking it is read back later as
            ' WriteOutputWindowToLogFile.
            AllControls(frm).OfType(Of CheckBox)().Single().Checked = True
            AllControls(frm).OfType(Of Button)().Single(Function(b) b.Text = "OK").PerformClick()
            Assert.Equal(DialogResult.OK, frm.DialogResult)
        End Using

        ' A second reset, so the assertions read what OK wrote to the file and not what the dialog
        ' left in memory.
        NextStart()
        Assert.Equal(750, MyAppSettings.Options.DefaultLimit)
        Assert.False(MyAppSettings.Options.EnableCodeCompletionInTextEditor)
        Assert.Equal(20, MyAppSettings.Options.ChangeTextSizeInPercents)
        Assert.True(MyAppSettings.CheckPreferencesFlags(MyAppSettings.PreferencesEnum.OpenOutputWindowOnStart))
        Assert.False(MyAppSettings.CheckPreferencesFlags(MyAppSettings.PreferencesEnum.FastStart))
        Assert.True(MyAppSettings.WriteOutputWindowToLogFile)
        ' The main window of that start has the tablet ribbon.
        Using main As New frmMain()
            ' SetTabletMode is called directly; with the tablet preference checked above it must
            ' switch the ribbon to TabletOffice.
            main.SetTabletMode()
            Assert.Equal(DevExpress.XtraBars.Ribbon.RibbonControlStyle.TabletOffice, main.Ribbon.RibbonStyle)
        End Using
    End Sub

    <Fact>
    Public Sub CancelPutsTheOptionsBack()
        NextStart()
        Dim before = MyAppSettings.Options.DefaultDashboardLimit
        Using frm As New frmOptions()
            frm.Show()
            Application.DoEvents()
            ' The option object is changed in place, yet after Cancel MyAppSettings.Options must
            ' report the value from before the dialog.
            CType(AllControls(frm).OfType(Of PropertyGrid)().Single().SelectedObject, ApplicationOptions).DefaultDashboardLimit = before + 1
            AllControls(frm).OfType(Of Button)().Single(Function(b) b.Text = "Cancel").PerformClick()
        End Using
        Assert.Equal(before, MyAppSettings.Options.DefaultDashboardLimit)
    End Sub

    <Fact>
    Public Sub ChosenSkinAndPaletteAreAppliedOnTheNextStart()
        Using main As New frmMain()
            Dim galleries = main.Ribbon.Items.OfType(Of DevExpress.XtraBars.RibbonGalleryBarItem)().ToList()
            ' Only the Tag of each clicked gallery item is set, so the gallery handlers must take
            ' the skin and palette names from it.
            galleries.Single(Function(g) g.Name = "galMenuSkins").PerformGalleryItemClick(New DevExpress.XtraBars.Ribbon.GalleryItem With {.Tag = "The Bezier"})
            galleries.Single(Function(g) g.Name = "galPalleteSkins").PerformGalleryItemClick(New DevExpress.XtraBars.Ribbon.GalleryItem With {.Tag = "Darkness"})
        End Using
        ' Switching to another skin first means the assertions can only pass if
        ' SetApplicationStyle applies the stored choice.
        DevExpress.LookAndFeel.UserLookAndFeel.Default.SetSkinStyle("Basic", "")

        ' Holiday skins would replace the chosen one on some days of the year.
        MyAppSettings.SetPreferencesFlags(MyAppSettings.PreferencesEnum.NoHolidaySkins, True)
        ' Main's private SetApplicationStyle is invoked by reflection, as a start would run it.
        GetType(MyAppContext).Assembly.GetType("AlreLor.EventLogObserver.Main").GetMethod("SetApplicationStyle", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing)
        Assert.Equal("The Bezier", DevExpress.LookAndFeel.UserLookAndFeel.Default.SkinName)
        Assert.Equal("Darkness", DevExpress.LookAndFeel.UserLookAndFeel.Default.ActivePaletteName)
    End Sub

    <Fact>
    Public Sub SavedConnectionIsListedAndOpensAgain()
        Dim storage = XtraDataSourcesHelpers.DefaultConnectionStorageService
        ' The name holds a slash, which is not allowed in file names; the final True is read back
        ' below as StoreConnectionNameOnly.
        storage.SaveConnection("Local logs/2024", New SqlDataConnection("x", New CustomStringConnectionParameters("XpoProvider=SQLite;Data Source=logs.db")), True)

        ' Stored encrypted under the user documents, the name's invalid file-name characters as spaces.
        Dim file = Path.Combine(m_Program.Folder, "Documents", "DataSources", "Local logs 2024" & FileDataSourcesStorageSercive.c_fileextensionEncrypted)
        ' The file's raw text must not show the Data Source value in plain form.
        Assert.DoesNotContain("logs.db", IO.File.ReadAllText(file))
        ' The slash is stored as a space: "Local logs/2024" becomes "Local logs 2024", and lookups
        ' use that name.
        Assert.True(storage.Contains("Local logs 2024"))
        Dim listed = storage.GetConnections().Single(Function(c) c.Name = "Local logs 2024")
        Assert.Equal("XpoProvider=SQLite;Data Source=logs.db", listed.ConnectionString)
        Assert.True(listed.StoreConnectionNameOnly)
        ' Reading the file directly through GetConnectionFromFile gives the same connection string
        ' as the listing.
        Assert.Equal("XpoProvider=SQLite;Data Source=logs.db", FileDataSourcesStorageSercive.GetConnectionFromFile(file).ConnectionString)
    End Sub

    <Fact>
    Public Sub ConnectionFileThatIsNoDataSourceIsDropped()
        Dim folder = FileDataSourcesStorageSercive.GlobalDbConnectionStorageLocation
        Dim file = Path.Combine(folder, "Broken" & FileDataSourcesStorageSercive.c_fileextensionEncrypted)
        ' The content is encrypted, so reading gets past decryption and fails only on XML that is
        ' no data source.
        IO.File.WriteAllText(file, AlreLor.Cryptography.Symmetric.QuickEncrypt("<NotADataSource />"))
        Assert.Null(FileDataSourcesStorageSercive.GetConnectionFromFile(file))
        ' Reading such a file returns Nothing and deletes it, so the storage's listing no longer
        ' shows it.
        Assert.False(IO.File.Exists(file))
        Assert.DoesNotContain(XtraDataSourcesHelpers.DefaultConnectionStorageService.GetConnections(), Function(c) c.Name = "Broken")
    End Sub

End Class
