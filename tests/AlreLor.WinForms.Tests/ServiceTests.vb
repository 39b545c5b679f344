' Tests the services that SetUpServices registers, the file store for saved SQL connections, the
' XML-to-key/value calculated-field function and the output window with its logger. Each test that
' needs services calls SetUpServices first, so it gets a new context and a new temporary user
' folder.
Imports AlreLor.Services
Imports AlreLor.Services.UI
Imports AlreLor.WinForms
Imports AlreLor.WinForms.Services
Imports AlreLor.WinForms.XtraDataSources
Imports AlreLor.WinForms.CalculatedFieldEditor.CustomFunctions

''' <summary>
''' The registered services, the saved data connections, the calculated-field operator and the
''' output window with its logger.
''' </summary>
Public Class ServiceTests

    <Fact>
    Public Sub RegisterCommonWinFormsServices_RegistersTheWinFormsServices()
        ' SetUpServices names the context "AlreLor WinForms Tests", so this assertion shows the
        ' registered context is the one the global properties expose.
        SetUpServices()
        Assert.Equal("AlreLor WinForms Tests", GlobalProperties.AppContext.ApplicationName)
        Assert.IsType(Of DxGlobalImageCollectionService)(ServiceProviders.Instance.GetProvider(Of IGlobalImagesCollectionService)())
        Assert.IsType(Of WinCommonDialogsService)(ServiceProviders.Instance.GetProvider(Of ICommonDialogsService)())
        Assert.IsType(Of XtraAlertNotificationsService)(ServiceProviders.Instance.GetProvider(Of IAlertNotfications)())
        Assert.NotNull(GlobalProperties.GlobalImages.GetImage16x16("save"))
    End Sub

    <Fact>
    Public Sub XmlToKeyValuePairs_ListsElementsAndDefaultsToNothing()
        Dim op As New XmlToKeyValuePairsOperator()
        ' The second and third arguments are the pair separator and the entry separator, so each
        ' child element comes out as name=value, for example "Level=Error", and entries are joined
        ' with ";".
        Dim result = CStr(op.Evaluate("<e><Level>Error</Level><Id>7</Id></e>", "=", ";"))
        Assert.Contains("Level=Error", result)
        Assert.Contains("Id=7", result)
        ' Whitespace-only input and a call with no arguments both give Nothing instead of an empty
        ' string.
        Assert.Null(op.Evaluate("  "))
        Assert.Null(op.Evaluate())
        ' The function is found by name through the criteria engine only after
        ' RegisterAllOperators has run.
        WinForms.CalculatedFieldEditor.CustomFunctions.Helpers.RegisterAllOperators()
        Assert.NotNull(DevExpress.Data.Filtering.CriteriaOperator.GetCustomFunction(XmlToKeyValuePairsOperator.FunctionName))
    End Sub

    <Fact>
    Public Sub FileDataSourcesStorage_SavesAndLoadsConnections()
        SetUpServices()
        Dim storage = XtraDataSourcesHelpers.DefaultConnectionStorageService
        Dim connection As New DevExpress.DataAccess.Sql.SqlDataConnection("Logs", New DevExpress.DataAccess.ConnectionParameters.CustomStringConnectionParameters("XpoProvider=MSSqlServer;Data Source=(local);Initial Catalog=Logs;Integrated Security=True"))
        storage.SaveConnection("Logs/Main", connection, False)
        ' The name is saved with its slash replaced by a space, so "Logs/Main" is listed as "Logs
        ' Main".
        Assert.True(storage.Contains("Logs Main"))
        ' Single needs this to be the only stored connection, so the store must start empty in
        ' each test run.
        Dim loaded = storage.GetConnections().Single()
        Assert.Equal("Logs Main", loaded.Name)
        Assert.False(storage.Contains("Other"))
        ' The file is stored encrypted, not as plain text.
        Dim file = Directory.GetFiles(FileDataSourcesStorageSercive.GlobalDbConnectionStorageLocation).Single()
        Assert.DoesNotContain("Initial Catalog", IO.File.ReadAllText(file))
        ' A name is found as it was saved, and names that differ after a dot are two connections.
        Assert.True(storage.Contains("Logs/Main"))
        storage.SaveConnection("Prod.A", connection, False)
        storage.SaveConnection("Prod.B", connection, False)
        ' Dots are kept in names, so "Prod.A" and "Prod.B" are two separate entries listed after
        ' "Logs Main".
        Assert.Equal({"Logs Main", "Prod.A", "Prod.B"}, storage.GetConnections().Select(Function(c) c.Name).ToArray())
        ' Saved without credentials, the password is not stored.
        storage.SaveConnection("Secured", New DevExpress.DataAccess.Sql.SqlDataConnection("S", New DevExpress.DataAccess.ConnectionParameters.CustomStringConnectionParameters("XpoProvider=MSSqlServer;Data Source=db;User ID=me;Password=secret")), False)
        ' The False argument leaves the credentials out, so the password does not appear in the
        ' loaded connection string.
        Assert.DoesNotContain("secret", storage.GetConnections().Single(Function(c) c.Name = "Secured").ConnectionString)
    End Sub

    <Fact>
    Public Sub OutputWindow_AppendsLinesMasksPasswordsAndLogs()
        SetUpServices()
        Using output As New ucOutputWindow()
            output.AppendLine("connect: Server=db;Password=secret1;User=me")
            output.AppendErrorLine("failed")
            Dim text = output.RichEditCtl.Text
            ' The password value is replaced by eight asterisks before the text reaches the
            ' editor.
            Assert.Contains("Password=********", text)
            Assert.DoesNotContain("secret1", text)
            Assert.Contains("failed", text)
            Dim logger = output.CreateLoggerService()
            logger.Write(ILogger.MessageType.Warning, "disk almost full")
            ' Logger entries start with the upper-case message type and a yyyy-MM-dd HH:mm:ss
            ' timestamp, followed by the message.
            Assert.Matches("WARNING: \d{4}-\d\d-\d\d \d\d:\d\d:\d\d.*disk almost full", output.RichEditCtl.Text)
            output.ClearText()
            Assert.Equal("", output.RichEditCtl.Text)
        End Using
    End Sub

End Class
