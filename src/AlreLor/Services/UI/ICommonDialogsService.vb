Namespace Services.UI
''' <summary>
''' ShowMultiLineTextEditor opens read-only unless [ReadOnly] is passed as False; the brackets let
''' the keyword serve as a parameter name.
''' </summary>
Public Interface ICommonDialogsService
    Function ShowOpenFile(
        Optional ByVal Filter As String = Nothing,
        Optional ByVal FilerIndex As Int32 = 0,
        Optional ByVal InitialDirectory As String = Nothing
                         ) As String


    Function ShowOpenFiles(
        Optional ByVal Filter As String = Nothing,
        Optional ByVal FilerIndex As Int32 = 0,
        Optional ByVal InitialDirectory As String = Nothing
                          ) As String()


    ''' <summary>
    ''' Unlike the open dialogs, InitialDirectory comes before FilerIndex here, so positional
    ''' arguments do not carry over between them.
    ''' </summary>
    Function ShowSaveFile(
              ByVal FileName As String,
              Optional ByVal Filter As String = Nothing,
              Optional ByVal InitialDirectory As String = Nothing,
              Optional ByVal FilerIndex As Int32 = 0
                         ) As String


    Function ShowChooseFolder(
        Optional ByVal SelectedPath As String = Nothing,
        Optional ByVal Description As String = Nothing,
        Optional ByVal ShowNewFolderButton As Boolean = True
                            ) As String


    ''' <summary>
    ''' Opens a form that allows the user to get multiline text.
    ''' </summary>
    ''' <param name="text">A text for showing</param>
    ''' <returns>The text editted by user</returns>
    Function ShowMultiLineTextEditor(ByVal text As String, Optional ByVal [ReadOnly] As Boolean = True) As String

    ''' <summary>
    ''' Opens a code editor with specified file and lineNo selected
    ''' </summary>
    ''' <param name="fname">The file name to open</param>
    ''' <param name="lineNo">The line to select</param>
    Sub OpenFileEditor(ByVal fname As String, lineNo As Int32)

End Interface
End Namespace
