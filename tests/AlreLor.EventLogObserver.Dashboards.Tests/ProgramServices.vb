Imports System.Reflection
Imports AlreLor.Services.RunningApplication
Imports AlreLor.EventLogObserver

''' <summary>
''' The services Main registers (Main.SetServices) over a fresh settings folder, and the forms
''' service bound to a main window, as Main does before the message loop. A fresh copy is
''' unregistered.
''' </summary>
Public Class ProgramServices
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "elob-dash-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Folder)
        GetType(MyAppContext).Assembly.GetType("AlreLor.EventLogObserver.Main").
            GetMethod("SetServices", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing)
        ServiceProviders.Instance.SetProvider(Of AlreLor.WinForms.Services.IApplicationFormsService)(New MyAppFormsService(New frmMain()))
    End Sub

    ''' <summary>A control or component field of a form (the designer declares them Friend).</summary>
    Public Shared Function Member(Of T)(owner As Object, name As String) As T
        Dim flags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
        Dim p = owner.GetType().GetProperty(name, flags)
        Return CType(If(p IsNot Nothing, p.GetValue(owner), owner.GetType().GetField(name, flags).GetValue(owner)), T)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Folder, True)
        Catch
        End Try
    End Sub
End Class

<CollectionDefinition("Program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of ProgramServices)
End Class
