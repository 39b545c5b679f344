' Shared helpers for the WinForms tests: temporary folders, a sample event table, and service
' setup with a message box that only records what it would show. The tests replace global
' providers, so parallel runs are turned off and each test sets up services again before using
' them.
Imports AlreLor.Services.RunningApplication
Imports AlreLor.Services.UI

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Message boxes that record what would be shown.
''' </summary>
Public Class RecordingMessageBoxes
    Inherits MessageBoxesBase

    Public ReadOnly Shown As New List(Of String)

    Public Overrides Function Show(Message As String, Caption As String, Buttons As MessageBoxButtonsEx, Icon As MessageBoxIconEx) As DialogResultEx
        ' Entries read "Icon|Message", so tests can check for prefixes such as "Error|" or
        ' "Information|". The caption and buttons are not recorded.
        Shown.Add($"{Icon}|{Message}")
        ' Returning OK every time means any confirmation prompt goes ahead without user input.
        Return DialogResultEx.OK
    End Function
End Class

Public Module TestSupport
    Public Function NewTempFolder() As String
        ' The "N" format gives 32 hex digits with no hyphens, so each call returns a new, empty
        ' folder.
        Dim d = Path.Combine(Path.GetTempPath(), "alrelor-winforms-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>
    ''' The program's services (ServiceHelpers), with the user documents in a temp folder and
    ''' message boxes that only record.
    ''' </summary>
    Public Function SetUpServices() As RecordingMessageBoxes
        Dim ctx As New GenericAppContextBase("AlreLor WinForms Tests", 1, 2, 3)
        ctx.UserDocsFolder = NewTempFolder()
        WinForms.ServiceHelpers.RegisterCommonWinFormsServices(ctx)
        Dim mb As New RecordingMessageBoxes() With {.LogMessages = False}
        ' Each call replaces the global message box, so only the latest recorder sees messages.
        CommonServiceProviders.MessageBox = mb
        Return mb
    End Function

    Public Function SampleTable() As DataTable
        Dim dt As New DataTable("Events")
        dt.Columns.Add("Id", GetType(Integer))
        dt.Columns.Add("Level", GetType(String))
        dt.Columns.Add("Time", GetType(Date))
        dt.Columns.Add("Size", GetType(Double))
        dt.Rows.Add(1, "Error", New Date(2024, 1, 2, 3, 4, 5), 1.5)
        dt.Rows.Add(2, "Warning", New Date(2024, 1, 3), 2.25)
        dt.Rows.Add(3, "Error", New Date(2024, 1, 4, 10, 0, 0), 3.0)
        Return dt
    End Function
End Module
