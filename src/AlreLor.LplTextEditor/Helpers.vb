''' <summary>
''' Embedded resources of the assembly that calls in, found by name suffix.
''' </summary>
Public Class Helpers

    ''' <summary>
    ''' NoInlining keeps this frame, so the calling assembly is the one that called this method.
    ''' Throws MissingManifestResourceException when no resource name ends with "." and the name.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Public Shared Function GetCallingAssemblyResourceStream(EmbededResourcefileName As String) As IO.Stream
        Return Global.AlreLor.Helpers.GetAssemblyResourceStream(Reflection.Assembly.GetCallingAssembly(), EmbededResourcefileName)
    End Function

End Class
