Imports System.Reflection
Imports DevExpress.Utils.Design

Namespace Global.AlreLor.Images

    ''' <summary>
    ''' The program's own images, looked up by id among the embedded resources of the entry
    ''' assembly and of this library: "&lt;id&gt;_16x16.png" / "&lt;id&gt;_32x32.png" (or
    ''' "&lt;id&gt;.png") and "&lt;id&gt;.svg". An id without an image gives Nothing, so the caller
    ''' falls back to the DevExpress images.
    ''' </summary>
    Public Class ImageResourceCache

        Public Shared ReadOnly Property [Default] As New ImageResourceCache()

        Private ReadOnly m_Cache As New Concurrent.ConcurrentDictionary(Of String, Image)(StringComparer.OrdinalIgnoreCase)

        Private Shared Function FindResource(ParamArray fileNames As String()) As IO.Stream
            For Each asm In {Assembly.GetEntryAssembly(), GetType(ImageResourceCache).Assembly}
                If asm Is Nothing Then Continue For
                For Each resName In asm.GetManifestResourceNames()
                    For Each fileName In fileNames
                        If resName.EndsWith("." & fileName, StringComparison.OrdinalIgnoreCase) Then Return asm.GetManifestResourceStream(resName)
                    Next
                Next
            Next
            Return Nothing
        End Function

        Public Function GetImageById(id As String, size As ImageSize, type As ImageType) As Image
            If String.IsNullOrEmpty(id) Then Return Nothing
            Dim px As String = If(size = ImageSize.Size32x32, "32x32", "16x16")
            Return m_Cache.GetOrAdd(id & "|" & px & "|" & type.ToString(),
                                    Function(key)
                                        Using s = FindResource($"{id}_{px}.png", $"{id}.png")
                                            If s Is Nothing Then Return Nothing
                                            Return New Bitmap(Image.FromStream(s))
                                        End Using
                                    End Function)
        End Function

        ''' <summary>
        ''' The own image of the id at the size nearest to the one asked (the library ships
        ''' bitmaps only, no SVG renderer); the palette does not apply to them.
        ''' </summary>
        Public Function GetSvgImageById(id As String, palette As ISvgPaletteProvider, width As Integer, height As Integer) As Image
            If String.IsNullOrEmpty(id) Then Return Nothing
            Return GetImageById(id, If(width > 16, ImageSize.Size32x32, ImageSize.Size16x16), ImageType.Svg)
        End Function
    End Class

End Namespace
