Imports System.Drawing


Namespace Services.UI
''' <summary>
''' Names are keys into one shared collection; MapName adds aliases, and the array overload points
''' several aliases at the same target. GetSvgImage gives 32 by 32 when width and height are
''' omitted.
''' </summary>
Public Interface IGlobalImagesCollectionService

    ''' <summary>
    ''' Gets an image. This can be any kind of image (i.e. ico, png, svg, whatever with width = height)
    ''' </summary>
    ''' <param name="name">A name of an image in global resources</param>
    ''' <returns>resource image with width = height = 16</returns>
    Function GetImage16x16(ByVal name As String) As Image

    ''' <summary>
    ''' Gets an image. This can be any kind of image. But it should have width = height = 32
    ''' </summary>
    ''' <param name="name">A name of an image in global resources</param>
    ''' <returns>resource image with width = height = 32</returns>
    Function GetImage32x32(ByVal name As String) As Image

    ''' <summary>
    ''' Gets a .svg image as the system image.
    ''' </summary>
    ''' <param name="name">A name of an image in global range</param>
    ''' <param name="width">Image width in pixels</param>
    ''' <param name="height">Image height in pixels</param>
    ''' <returns>SVG resource image with width = height = 32</returns>
    Function GetSvgImage(ByVal name As String, Optional width As Int32 = 32, Optional height As Int32 = 32) As Image

    ''' <summary>
    ''' Maps a name for one image name to another
    ''' </summary>
    ''' <param name="newName">A new name (key) for image name</param>
    ''' <param name="name">A name of target image in the range</param>
    Sub MapName(ByVal newName As String, ByVal name As String)

    ''' <summary>
    ''' Maps new names for one image name to another
    ''' </summary>
    ''' <param name="newNames">New names (keys) for image name</param>
    ''' <param name="name">A name of target image in the range</param>
    Sub MapName(ByVal newNames As String(), ByVal name As String)

    Function CombineImagesForToolbarButtons16x16(ByVal name1 As String, ByVal name2 As String) As Image
    Function CombineImagesForToolbarButtons32x32(ByVal name1 As String, ByVal name2 As String) As Image
End Interface
End Namespace
