' Tests for the service layer: the trial clock kept in application state, the ServiceProviders
' registry, the exception handler's message boxes, the on-disk persistent state, and license
' registration that fails. MemoryState keeps application state in a dictionary the test reads and
' edits directly, so a test can plant a first-run date and see how AppContextExBase reads it. Most
' tests start with SetUpServices, and any SetProvider call made after it replaces that
' registration for the rest of the test.
Imports AlreLor.Services
Imports AlreLor.Services.RunningApplication
Imports AlreLor.Utilities

Public Interface ISampleService
    ReadOnly Property Name As String
End Interface

Public Class SampleService
    Implements ISampleService
    Public Property Name As String = "default" Implements ISampleService.Name
End Class

''' <summary>
''' Application state kept in memory.
''' </summary>
Public Class MemoryState
    Implements IApplicationState
    ''' <summary>
    ''' Public so a test can seed or inspect keys directly; every GetValue overload below falls back
    ''' to a default when the key is missing.
    ''' </summary>
    Public ReadOnly Values As New Dictionary(Of String, Object)
    Public Sub SaveApplicationState() Implements IApplicationState.SaveApplicationState
    End Sub
    Public Sub SetValue(key As String, value As Object) Implements IApplicationState.SetValue
        Values(key) = value
    End Sub
    Public Sub RemoveValue(key As String) Implements IApplicationState.RemoveValue
        Values.Remove(key)
    End Sub
    ''' <summary>
    ''' A missing key gives a new T, which is why GetValue(Of List(Of String)) on an absent key can
    ''' yield an empty list instead of Nothing.
    ''' </summary>
    Public Function GetValue(Of T As New)(key As String) As T Implements IApplicationState.GetValue
        Return If(Values.ContainsKey(key), CType(Values(key), T), New T)
    End Function
    Public Function GetValue(Of T)(key As String, defaultValue As T) As T Implements IApplicationState.GetValue
        Return If(Values.ContainsKey(key), CType(Values(key), T), defaultValue)
    End Function
    ''' <summary>
    ''' The untyped overloads return the stored object unconverted; GetValue(key) passes Nothing as
    ''' the default, so a missing key yields Nothing.
    ''' </summary>
    Public Function GetValue(key As String, defaultValue As Object) As Object Implements IApplicationState.GetValue
        Return If(Values.ContainsKey(key), Values(key), defaultValue)
    End Function
    Public Function GetValue(key As String) As Object Implements IApplicationState.GetValue
        Return GetValue(key, Nothing)
    End Function
End Class

Public Class ServiceTests

    <Fact>
    Public Sub TrialRunsFromTheFirstRunOfTheMajorVersion()
        SetUpServices()
        ' A full license is registered first so that IsTrialTypeExpired can be checked against
        ' that license type below.
        ServiceProviders.Instance.SetProvider(Of ILicenseHelpersService)(New LicenseHelpersService(ILicenseHelpersService.LicenseTypeEnum.Full))
        Dim state As New MemoryState()
        ServiceProviders.Instance.SetProvider(Of IApplicationState)(state)

        ' No DateFirstRun_1 key exists yet, so building the context counts as a first run and
        ' stores the key. The suffix 1 matches the first version number SetUpServices gives the
        ' app context.
        Dim fresh As New AppContextExBase() With {.TrialPeriod = 20}
        Assert.True(fresh.DateFirstRun.IsFirstRun)
        Assert.False(fresh.IsTrialExpired)
        Assert.True(state.Values.ContainsKey("DateFirstRun_1"))

        ' The planted value uses the round-trip "o" format in the invariant culture. Placing it 21
        ' days back against a period of 20 makes the next context see an earlier first run and
        ' report both the trial and the Full trial type as expired.
        state.Values("DateFirstRun_1") = DateTime.Now.AddDays(-21).ToString("o", Globalization.CultureInfo.InvariantCulture)
        Dim later As New AppContextExBase() With {.TrialPeriod = 20}
        Assert.False(later.DateFirstRun.IsFirstRun)
        Assert.True(later.IsTrialExpired)
        Assert.True(later.IsTrialTypeExpired(ILicenseHelpersService.LicenseTypeEnum.Full))
    End Sub

    <Fact>
    Public Sub ServiceRegistryKeepsProvidersByType()
        Dim reg As New ServiceProviders()
        ' On an empty registry, GetProviderOrNull returns Nothing, while GetProvider throws
        ' IndexOutOfRangeException.
        Assert.Null(reg.GetProviderOrNull(Of ISampleService)())
        Assert.Throws(Of IndexOutOfRangeException)(Function() reg.GetProvider(Of ISampleService)())

        ' GetOrCreateDefault creates a SampleService only when none is registered, and later calls
        ' return that same instance.
        Dim created = reg.GetOrCreateDefault(Of ISampleService, SampleService)()
        Assert.Equal("default", created.Name)
        Assert.Same(created, reg.GetOrCreateDefault(Of ISampleService, SampleService)())

        ' AddProvider with False appends a second provider, and the list keeps insertion order.
        ' Called without that argument once a provider exists, it throws ArgumentException.
        reg.AddProvider(Of ISampleService)(New SampleService With {.Name = "second"}, False)
        Assert.Equal({"default", "second"}, reg.GetProvidersList(Of ISampleService)().Select(Function(s) s.Name).ToArray())
        Assert.Throws(Of ArgumentException)(Sub() reg.AddProvider(Of ISampleService)(New SampleService()))

        ' SetProvider replaces every provider of the type with the single one given.
        reg.SetProvider(Of ISampleService)(New SampleService With {.Name = "only"})
        Assert.Equal("only", reg.GetProvider(Of ISampleService)().Name)
        Assert.Single(reg.GetProvidersList(Of ISampleService)())
    End Sub

    <Fact>
    Public Sub ExceptionHandlerShowsMessageWithGlobalStack()
        ' The returned recording message boxes store each shown message as "Icon|Message", which
        ' the StartsWith checks below rely on.
        Dim mb = SetUpServices()
        ' The exception created next is never thrown. The test expects its text to appear in the
        ' handler's message anyway, and expects the global stack to be empty once that message has
        ' been shown.
        GlobalExceptionStack.Register()
        Dim underneath As New GlobalExcStackReportingException("plugin failed underneath")

        CommonServiceProviders.ExceptionHandler.HandleAppException("Running the query", New Exception("outer failure"))
        Assert.Single(mb.Shown)
        Assert.StartsWith("Error|Running the query", mb.Shown(0))
        Assert.Contains("outer failure", mb.Shown(0))
        Assert.Contains("plugin failed underneath", mb.Shown(0))
        Assert.Empty(GlobalExcStackReportingException.GlobalExceptionStackService.Exceptions)

        CommonServiceProviders.ExceptionHandler.HandleWarningException(New Exception("careful"))
        Assert.StartsWith("Warning|", mb.Shown(1))

        ' A handled exception is logged only.
        CommonServiceProviders.ExceptionHandler.HandleAppException(New HandledException(New Exception("quiet")))
        ' A debug exception is shown only in debug mode.
        CommonServiceProviders.ExceptionHandler.HandleDebugException(New Exception("debug only"))
        ' Only the application error and the warning produced a message box, so the handled and
        ' debug exceptions add none with this setup.
        Assert.Equal(2, mb.Shown.Count)
    End Sub

    <Fact>
    Public Sub PersistentStateRoundTripCreatesItsFolder()
        ' On Linux, LocalApplicationData follows XDG_DATA_HOME, so the state folder lands in a
        ' fresh temp folder whose absence can be asserted first. The Finally block restores the
        ' old value for later tests.
        Dim home = NewTempFolder()
        Dim old = Environment.GetEnvironmentVariable("XDG_DATA_HOME")
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", home)
        Try
            SetUpServices()
            Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "AlreLor")
            Assert.False(Directory.Exists(folder))

            Dim state As New SimpleApplicationPersistentState("StateTest")
            state.SetValue("n", 42)
            state.SetValue("list", New List(Of String) From {"x"})
            ' The first SetValue creates both the folder and exactly one file matching
            ' StateTest.*.persistentstate.
            Assert.Single(Directory.GetFiles(folder, "StateTest.*.persistentstate"))

            ' A new instance with the same name reads the saved values back, and a missing key
            ' returns the default passed in.
            Dim again As New SimpleApplicationPersistentState("StateTest")
            Assert.Equal(42, again.GetValue(Of Integer)("n", 0))
            Assert.Equal({"x"}, DirectCast(again.GetValue("list"), List(Of String)))
            Assert.Equal("none", again.GetValue("missing", "none"))

            ' A file that cannot be read for a while is not replaced by reading a missing key.
            Dim reader As New SimpleApplicationPersistentState("StateTest")
            ' FileShare.None keeps the reader from opening the file. The test expects an empty
            ' list for the absent key, and expects the later SetValue not to wipe "n", which a
            ' fresh instance still reads as 42.
            Using IO.File.Open(Directory.GetFiles(folder).Single(), FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                Assert.Empty(reader.GetValue(Of List(Of String))("absent"))
            End Using
            reader.SetValue("m", 1)
            Assert.Equal(42, New SimpleApplicationPersistentState("StateTest").GetValue(Of Integer)("n", 0))
        Finally
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", old)
        End Try
    End Sub

    <Fact>
    Public Sub UnreachableRegistrationServiceLeavesTheCopyUnregistered()
        SetUpServices()
        Dim lic As New LicenseHelpersService(ILicenseHelpersService.LicenseTypeEnum.Full)
        ' The call must return False, leave the product unregistered and report the license type
        ' as Trial, although the service was built with Full.
        Assert.False(lic.RegisterApplication("12345", "644-966-222", "user", ""))
        Assert.False(lic.IsRegisteredProduct)
        Assert.Equal(ILicenseHelpersService.LicenseTypeEnum.Trial, lic.LicenseType)
    End Sub
End Class
