' Resolves named icons from image caches as bitmaps or SVG. Every lookup first runs the name
' through GetSafeImageName, which cleans it and applies at most one CommonReplacements entry. The
' lookup then tries the AlreLor cache when UseAlreLorImages is set, and otherwise or on a miss the
' DevExpress cache. Each cache is tried over a fixed series of image types. Bitmap lookups are
' serialized per size by their own mutex, with a 100 ms wait. MapName lets callers add or redirect
' names at run time, which affects every later lookup.
Imports DevExpress.Images
Imports DevExpress.Utils.Design
Imports AlreLor.Services.UI
Imports AlreLor.Utils.Svg
Imports AlreLor.Extensions
Imports AlreLor.Imageing


Namespace Services
    ''' <summary>
    ''' Resolves icons by name. It cleans the name, applies one replacement mapping, then tries
    ''' AlreLor images (if enabled) before DevExpress images.
    ''' </summary>
    Public Class DxGlobalImageCollectionService
        Implements IGlobalImagesCollectionService

        ''' <summary>
        ''' Tried first in both lookup chains; if it is left at Office2013, the later Office2013
        ''' attempt repeats the same lookup.
        ''' </summary>
        Public Property DefaultImageType As DevExpress.Utils.Design.ImageType = ImageType.Office2013

        Public Property DefaultImageSize As DevExpress.Utils.Design.ImageSize = DevExpress.Utils.Design.ImageSize.Size32x32


        ''' <summary>
        ''' When True, AlreLor images are looked up before DevExpress ones.
        ''' </summary>
        Public Property UseAlreLorImages As Boolean = False


        ''' <summary>
        ''' Keys are matched case-insensitively, set by the constructor. Only one replacement is
        ''' applied, never a chain: "printpreviewcustom" becomes "printpreview", and that result is
        ''' not mapped on to "print".
        ''' </summary>
        Public Property CommonReplacements As Dictionary(Of String, String) = Nothing

        ''' <summary>
        ''' Each size has its own mutex, so 16x16 and 32x32 lookups do not block each other. Acquire
        ''' and release happen in the same method, which keeps the thread-affine Mutex released by
        ''' the thread that owns it.
        ''' </summary>
        Private m_Mutex16x16 As New Threading.Mutex()
        Private m_Mutex32x32 As New Threading.Mutex()
        Private m_MutexSvg As New Threading.Mutex()

        Public Sub New()
            ' The comparer makes "ok" and "OK" hit the same entry. Add throws on a duplicate key,
            ' so each key below must appear only once under that comparison.
            CommonReplacements = New Dictionary(Of String, String)(StringComparer.InvariantCultureIgnoreCase)
            'For example code would have icon libryary do not have so we try to use what is closest to what we have or it might just work
            CommonReplacements.Add("PrintPreview", "print")
            CommonReplacements.Add("printpreviewcustom", "printpreview")
            CommonReplacements.Add("SendMail", "Send")
            CommonReplacements.Add("folder", "open")
            CommonReplacements.Add("Share", "Publish")
            CommonReplacements.Add("ShareResults", "Publish")
            CommonReplacements.Add("Options", "PageSetup")
            CommonReplacements.Add("FindAndReplace", "Find")
            CommonReplacements.Add("Run", "Next")
            CommonReplacements.Add("IncreaseLineIndent", "IndentIncrease")
            CommonReplacements.Add("DecreaseLineIndent", "IndentDecrease")
            CommonReplacements.Add("Rename", "RenameDataSource")
            CommonReplacements.Add("success", "IconSetSymbolsCircled3")
            CommonReplacements.Add("grid", "table")
            CommonReplacements.Add("dashboard", "PreviewChart")
            CommonReplacements.Add("image", "picture")
            CommonReplacements.Add("OK", "Apply")
            CommonReplacements.Add("Help", "Question")
            CommonReplacements.Add("DashboardHelp", "Question")
            CommonReplacements.Add("Reload", "reset")
            CommonReplacements.Add("Exit", "close")


            CommonReplacements.Add("SaveAsHtml", "ExportToHtml")
            CommonReplacements.Add("SaveAsPlainText", "ExportToTXT")
            CommonReplacements.Add("SaveAsDoc", "ExportToDOC")
            CommonReplacements.Add("SaveAsXLSX", "ExportToXLSX")
            CommonReplacements.Add("SaveAsXLS", "ExportToXLS")
            CommonReplacements.Add("SaveAsPDF", "ExportToPDF")
            CommonReplacements.Add("SaveAsMHT", "ExportToMHT")
            CommonReplacements.Add("SaveAsCSV", "ExportToCSV")
            CommonReplacements.Add("SaveAsEPUB", "ExportToEPUB")
            CommonReplacements.Add("SaveAsIMG", "ExportToIMG")
            CommonReplacements.Add("SaveAsODT", "ExportToODT")
            CommonReplacements.Add("SaveAsXML", "ExportToXML")
            CommonReplacements.Add("SaveAsXPS", "ExportToXPS")

            CommonReplacements.Add("Bookmark", "Actions_Bookmark")
            ' Values with a backslash are category-style ids. GetSafeImageName keeps backslashes
            ' in names, so these reach the caches unchanged.
            CommonReplacements.Add("ClearBookmarks", "Reports\None")
            CommonReplacements.Add("PreviousBookmark", "Navigation\Previous")
            CommonReplacements.Add("NextBookmark", "Navigation\Next")

        End Sub

        Protected Overridable Function GetSafeImageName(name As String) As String
            ' Backslashes are swapped for a placeholder before cleaning and restored after it, so
            ' a name such as "Navigation\Next" keeps its separator. A Nothing name would fail
            ' here, which is why the public lookups reject empty names first.
            Dim results As String = name.Replace("\", "__DASH__DASH__").RemoveSpecialCharactersAndSpaces()
            results = results.Replace("__DASH__DASH__", "\")
            ' The replacement is looked up after cleaning, so a key only matches when it equals
            ' the cleaned form of the caller's name.
            If CommonReplacements.ContainsKey(results) Then
                results = CommonReplacements(results)
            End If
            Return results

        End Function

        ''' <summary>
        ''' Throws ArgumentNullException naming "image1" or "image2" when that name resolves to no
        ''' image. This includes a lookup that returned Nothing because the mutex wait timed out.
        ''' </summary>
        Public Function CombineImagesForToolbarButtons16x16(name1 As String, name2 As String) As Image Implements IGlobalImagesCollectionService.CombineImagesForToolbarButtons16x16
            Dim image1 As Image = GetImage16x16(name1)
            If image1 Is Nothing Then
                Throw New ArgumentNullException("image1")
            End If
            Dim image2 As Image = GetImage16x16(name2)
            If image2 Is Nothing Then
                Throw New ArgumentNullException("image2")
            End If
            Return ImageHelpers.CombineImagesForToolbarButtons(image1, image2)
        End Function

        Public Function CombineImagesForToolbarButtons32x32(name1 As String, name2 As String) As Image Implements IGlobalImagesCollectionService.CombineImagesForToolbarButtons32x32
            Dim image1 As Image = GetImage32x32(name1)
            If image1 Is Nothing Then
                Throw New ArgumentNullException("image1")
            End If
            ' Only the base image is 32x32; the second image is still the 16x16 version, as in the
            ' 16x16 overload.
            Dim image2 As Image = GetImage16x16(name2)
            If image2 Is Nothing Then
                Throw New ArgumentNullException("image2")
            End If
            Return ImageHelpers.CombineImagesForToolbarButtons(image1, image2)
        End Function

        Private Function GetAlreLorImage(name As String, size As ImageSize) As Image
            Dim image As Image = Nothing

            ' Types are tried in a fixed order: DefaultImageType, NoColorAsColor,
            ' Office2013BlackAndWhite, Office2013, Colored; the first one found wins.
            image = AlreLor.Images.ImageResourceCache.Default.GetImageById(name, size, DefaultImageType)
            If image Is Nothing Then
                image = AlreLor.Images.ImageResourceCache.Default.GetImageById(name, size, ImageType.NoColorAsColor)
            End If
            If image Is Nothing Then
                image = AlreLor.Images.ImageResourceCache.Default.GetImageById(name, size, ImageType.Office2013BlackAndWhite)
            End If
            If image Is Nothing Then
                image = AlreLor.Images.ImageResourceCache.Default.GetImageById(name, size, ImageType.Office2013)
            End If
            If image Is Nothing Then
                image = AlreLor.Images.ImageResourceCache.Default.GetImageById(name, size, ImageType.Colored)
            End If
            Return image
        End Function

        Private Function GetDevExpressImage(name As String, size As ImageSize) As Image
            Dim image As Image = Nothing
            ' Uses the same type order as GetAlreLorImage, so both sources prefer the same styles
            ' when a name exists in several.
            image = ImageResourceCache.Default.GetImageById(name, size, DefaultImageType)
            If image Is Nothing Then
                image = ImageResourceCache.Default.GetImageById(name, size, ImageType.NoColorAsColor)
            End If
            If image Is Nothing Then
                image = ImageResourceCache.Default.GetImageById(name, size, ImageType.Office2013BlackAndWhite)
            End If
            If image Is Nothing Then
                image = ImageResourceCache.Default.GetImageById(name, size, ImageType.Office2013)
            End If
            If image Is Nothing Then
                image = ImageResourceCache.Default.GetImageById(name, size, ImageType.Colored)
            End If
            Return image
        End Function

        Public Overridable Function GetImage16x16(name As String) As Image Implements IGlobalImagesCollectionService.GetImage16x16
            ' Returns Nothing at once for a Nothing or empty name, before GetSafeImageName, which
            ' could not handle Nothing.
            If String.IsNullOrEmpty(name) Then
                Return Nothing
            End If
            name = GetSafeImageName(name)
            Dim img As Image = Nothing
            Dim acquired As Boolean = False
            Try
                ' Waits at most 100 ms. On a timeout both lookups are skipped and Nothing is
                ' returned, so under contention a valid name can still yield no image.
                acquired = m_Mutex16x16.WaitOne(100)
                If acquired Then
                    If UseAlreLorImages Then
                        img = GetAlreLorImage(name, ImageSize.Size16x16)
                    End If

                    If img Is Nothing Then
                        img = GetDevExpressImage(name, ImageSize.Size16x16)
                    End If
                End If
            Finally
                ' The mutex is released only if it was acquired, because releasing a Mutex the
                ' thread does not own throws.
                If acquired Then
                    m_Mutex16x16.ReleaseMutex()
                End If
            End Try

            Return img
        End Function

        Public Overridable Function GetImage32x32(name As String) As Image Implements IGlobalImagesCollectionService.GetImage32x32
            If String.IsNullOrEmpty(name) Then
                Return Nothing
            End If
            name = GetSafeImageName(name)
            Dim img As Image = Nothing
            Dim acquired As Boolean = False

            Try

                ' Same steps as GetImage16x16, under the 32x32 mutex.
                acquired = m_Mutex32x32.WaitOne(100)
                If acquired Then
                    If UseAlreLorImages Then
                        img = GetAlreLorImage(name, ImageSize.Size32x32)
                    End If

                    If img Is Nothing Then
                        img = GetDevExpressImage(name, ImageSize.Size32x32)
                    End If
                End If
            Finally
                If acquired Then
                    m_Mutex32x32.ReleaseMutex()
                End If
            End Try
            Return img
        End Function

        ''' <summary>
        ''' Width and height default to 32. They are passed with the current skin palette to both
        ''' caches, so the SVG is rendered at that size and in those colours.
        ''' </summary>
        Public Function GetSvgImage(name As String, Optional width As Integer = 32, Optional height As Integer = 32) As Image Implements IGlobalImagesCollectionService.GetSvgImage
            If String.IsNullOrEmpty(name) Then
                Return Nothing
            End If
            name = GetSafeImageName(name)

            Dim img As Image = Nothing
            Dim acquired As Boolean = False

            Try

                ' The lock covers only the AlreLor SVG lookup. The DevExpress fallback runs
                ' outside it, and also runs when the wait timed out.
                acquired = m_MutexSvg.WaitOne(100)
                If acquired Then
                    If UseAlreLorImages Then
                        img = AlreLor.Images.ImageResourceCache.Default.GetSvgImageById(name, GetPalette(), width, height)
                    End If
                End If
            Finally
                If acquired Then
                    m_MutexSvg.ReleaseMutex()
                End If
            End Try
            ' This fallback also runs when the wait timed out. Unlike the bitmap lookups, an SVG
            ' request still gets a DevExpress image under contention.
            If img Is Nothing Then
                img = ImageResourceCache.Default.GetSvgImageById(name, GetPalette(), width, height)
            End If
            Return img
        End Function

        Public Sub MapName(newName As String, name As String) Implements IGlobalImagesCollectionService.MapName
            ' Indexer assignment adds the key or overwrites it, so mapping a name twice keeps the
            ' last target. The key is stored as given, so it should already be in cleaned form to
            ' match.
            CommonReplacements(newName) = name
        End Sub
        Public Sub MapName(newNames As String(), name As String) Implements IGlobalImagesCollectionService.MapName
            ' Each name in the array is redirected to the same target, with the same overwrite
            ' rule as the single-name overload.
            For Each newName As String In newNames
                CommonReplacements(newName) = name
            Next
        End Sub
        Private Function GetPalette() As ISvgPaletteProvider
            ' The palette is read on every call, so SVG lookups follow the skin that is active at
            ' that moment.
            Return SkinHelpers.Instance.Pallette
        End Function

    End Class
End Namespace
