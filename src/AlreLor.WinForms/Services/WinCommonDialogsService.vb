' Puts the file open, file save and folder pick dialogs behind ICommonDialogsService, returning
' the chosen path, or Nothing when the user does not confirm. A shared switch selects between
' standard WinForms dialogs and DevExpress skinnable ones; setting it also registers the matching
' dialog services with MVVMContext. Each dialog method stops the current WorkingIndicator
' animation before showing. It builds its filter from the Filter* constants and adds the all-files
' entry when the caller's filter lacks one. Two further methods show a multiline text form, one of
' them loading a file and writing edits back after a confirmation.
Imports System.IO
Imports DevExpress.Dialogs.Core.View
Imports DevExpress.Utils.MVVM
Imports DevExpress.XtraEditors
Imports AlreLor.Services.UI

Namespace Services

    ''' <summary>
    ''' Implementation of standard Win Forms dialogs using common .Net dialogs
    ''' </summary>
    Public Class WinCommonDialogsService
        Implements ICommonDialogsService

        ''' <summary>
        ''' Each constant is one description|pattern pair in the dialog filter format, so several
        ''' can be joined with a bar into a single filter string.
        ''' </summary>
        Public Const FilterAll As String = "All files (*.*)|*.*"
        Public Const FilterTXT As String = "Text File (*.txt)|*.txt"
        Public Const FilterPDF As String = "Portable Document Format (*.pdf)|*.pdf"
        Public Const FilterHTML As String = "HTML file (*.html)|*.html"
        Public Const FilterXML As String = "XML Document (*.xml)|*.xml"
        Public Const FilterPNG As String = "PNG Image (*.png)|*.png"
        Public Const FilterJPG As String = "JPEG Image (*.jpg)|*.jpg"
        Public Const FilterBMP As String = "BMP Image (*.bmp)|*.bmp"
        Public Const FilterTIFF As String = "TIFF Image (*.tif)|*.tif"
        Public Const FilterExcel As String = "Excel files (*.xlsx)|*.xlsx"
        Public Const FilterExcel2003 As String = "Excel 2003 files (*.xls)|*.xls"
        Public Const FilterDOCX As String = "Word file (*.docx)|*.docx"
        Public Const FilterDOC As String = "Word file (*.doc)|*.doc"
        Public Const FilterMHT As String = "Web Archive, single file (*.mht)|*.mht"
        Public Const FilterRTF As String = "Rich Text Format (*.rtf)|*.rtf"
        Public Const FilterTSV As String = "Tab Separated File (*.tsv)|*.tsv"
        Public Const FilterCSV As String = "Comma Separated File (*.csv)|*.csv"
        Public Const FilterZIP As String = "ZIP Archive (*.zip)|*.zip"
        Public Const FilterRAR As String = "RAR Archive (*.rar)|*.rar"
        Public Const Filter7Z As String = "7zip Archive (*.7z)|*.7z"
        Public Const FilterEXE As String = "Executable file (*.exe)|*.exe"
        Public Const FilterPFX As String = "Certificate with private key (*.pfx)|*.pfx"
        Public Const FilterCER As String = "Certificate with public key (*.cer)|*.cer"

        ''' <summary>
        ''' Joins every constant above into one filter string, starting with the all-files pair.
        ''' </summary>
        Public Shared Function GetAllKnownDialogFilter() As String
            Return CreateDialogFilter(FilterAll,
                                        FilterTXT,
FilterPDF,
FilterHTML,
FilterXML,
FilterPNG,
FilterJPG,
FilterBMP,
FilterTIFF,
FilterExcel,
FilterExcel2003,
FilterDOCX,
FilterDOC,
FilterMHT,
FilterRTF,
FilterTSV,
FilterCSV,
FilterZIP,
FilterRAR,
Filter7Z,
FilterEXE,
FilterPFX,
FilterCER)
        End Function
        ''' <summary>
        ''' For example, FilterTXT and FilterPDF give "Text File (*.txt)|*.txt|Portable Document
        ''' Format (*.pdf)|*.pdf"; calling with no arguments gives an empty string.
        ''' </summary>
        Public Shared Function CreateDialogFilter(ParamArray filters() As String) As String
            Return String.Join("|", filters)
        End Function

        ''' <summary>
        ''' The setter stores the flag and also re-registers the folder, open and save dialog
        ''' services with MVVMContext, so the DevExpress MVVM layer follows the same choice. The
        ''' getter only reads the field.
        ''' </summary>
        Public Shared Property UseSkinnableCommonDialogs As Boolean
            Get
                Return m_UseSkinnableCommonDialogs
            End Get
            Set(ByVal value As Boolean)
                m_UseSkinnableCommonDialogs = value
                If (value) Then
                    MVVMContext.RegisterCompactSkinnableFolderBrowserDialogService()
                    MVVMContext.RegisterSkinnableOpenFileDialogService()
                    MVVMContext.RegisterSkinnableSaveFileDialogService()
                Else
                    MVVMContext.RegisterFolderBrowserDialogService()
                    MVVMContext.RegisterOpenFileDialogService()
                    MVVMContext.RegisterSaveFileDialogService()
                End If
            End Set
        End Property


        ''' <summary>
        ''' Starts False, and no MVVMContext registration happens until the property setter runs.
        ''' </summary>
        Private Shared m_UseSkinnableCommonDialogs As Boolean = False


        Public Overridable Function ShowOpenFile(Optional Filter As String = Nothing, Optional FilerIndex As Integer = 0, Optional InitialDirectory As String = Nothing) As String Implements ICommonDialogsService.ShowOpenFile
            ' Stopping the busy animation first means it is not left running behind the modal
            ' dialog while it waits for the user.
            WorkingIndicator.Current.StopAnimation()
            If Not UseSkinnableCommonDialogs Then
                Using dlg = New OpenFileDialog() With {.Multiselect = False}
                dlg.Filter = If(Filter, FilterAll)
                ' This is a plain substring test. With FilterPDF the result is "Portable Document
                ' Format (*.pdf)|*.pdf|All files (*.*)|*.*". The default FilterAll already
                ' contains "|*.*", so nothing is added to it.
                If Not dlg.Filter.Contains("|*.*") Then dlg.Filter += "|" + FilterAll
                dlg.FilterIndex = FilerIndex
                dlg.InitialDirectory = InitialDirectory
                ' RestoreDirectory puts the process current directory back after the dialog
                ' closes, so browsing does not move it.
                dlg.RestoreDirectory = True


                ' Form.ActiveForm may be Nothing, in which case the dialog has no owner. Any
                ' result other than OK returns Nothing.
                If (dlg.ShowDialog(Form.ActiveForm) <> DialogResult.OK) Then Return Nothing
                Return dlg.FileName
                End Using
            Else
                ' The DevExpress branch repeats the same setup and adds the details view.
                Using dlg = New XtraOpenFileDialog() With {.Multiselect = False}
                dlg.Filter = If(Filter, FilterAll)
                If Not dlg.Filter.Contains("|*.*") Then dlg.Filter += "|" + FilterAll
                dlg.FilterIndex = FilerIndex
                dlg.InitialDirectory = InitialDirectory
                dlg.RestoreDirectory = True
                dlg.DefaultViewMode = ViewMode.Details

                If (dlg.ShowDialog(Form.ActiveForm) <> DialogResult.OK) Then Return Nothing
                Return dlg.FileName
                End Using
            End If
        End Function

        Public Overridable Function ShowOpenFiles(Optional Filter As String = Nothing, Optional FilerIndex As Integer = 0, Optional InitialDirectory As String = Nothing) As String() Implements ICommonDialogsService.ShowOpenFiles
            WorkingIndicator.Current.StopAnimation()
            If Not UseSkinnableCommonDialogs Then
                Using dlg = New OpenFileDialog() With {.Multiselect = True}
                dlg.Filter = If(Filter, FilterAll)
                If Not dlg.Filter.Contains("|*.*") Then dlg.Filter += "|" + FilterAll
                dlg.FilterIndex = FilerIndex
                dlg.InitialDirectory = InitialDirectory
                dlg.RestoreDirectory = True


                If (dlg.ShowDialog(Form.ActiveForm) <> DialogResult.OK) Then Return Nothing
                ' FileNames is returned on OK. Cancel returns Nothing rather than an empty array,
                ' so callers must test for Nothing.
                Return dlg.FileNames
                End Using
            Else
                Using dlg = New XtraOpenFileDialog() With {.Multiselect = True}
                dlg.Filter = If(Filter, FilterAll)
                If Not dlg.Filter.Contains("|*.*") Then dlg.Filter += "|" + FilterAll
                dlg.FilterIndex = FilerIndex
                dlg.InitialDirectory = InitialDirectory
                dlg.RestoreDirectory = True
                dlg.DefaultViewMode = ViewMode.Details

                If (dlg.ShowDialog(Form.ActiveForm) <> DialogResult.OK) Then Return Nothing
                Return dlg.FileNames
                End Using
            End If
        End Function

        ''' <summary>
        ''' Unlike the open methods, InitialDirectory comes before FilerIndex here, so positional
        ''' calls must follow this order.
        ''' </summary>
        Public Overridable Function ShowSaveFile(FileName As String, Optional Filter As String = Nothing, Optional InitialDirectory As String = Nothing, Optional FilerIndex As Integer = 0) As String Implements ICommonDialogsService.ShowSaveFile
            WorkingIndicator.Current.StopAnimation()
            ' A rooted FileName with no InitialDirectory is split: "C:\Reports\out.pdf" becomes
            ' InitialDirectory "C:\Reports" and FileName "out.pdf". A relative name, or any name
            ' when InitialDirectory is given, is passed through unchanged.
            If InitialDirectory Is Nothing AndAlso System.IO.Path.IsPathRooted(FileName) Then
                InitialDirectory = System.IO.Path.GetDirectoryName(FileName)
                FileName = System.IO.Path.GetFileName(FileName)
            End If
            If Not UseSkinnableCommonDialogs Then
                Using dlg As New SaveFileDialog
                dlg.Filter = If(Filter, FilterAll)
                If Not dlg.Filter.Contains("|*.*") Then dlg.Filter += "|" + FilterAll
                dlg.FilterIndex = FilerIndex
                dlg.InitialDirectory = InitialDirectory
                dlg.FileName = FileName
                dlg.RestoreDirectory = True
                ' CheckFileExists is off, so a new file name that does not exist yet can be
                ' accepted.
                dlg.CheckFileExists = False


                ' This branch uses the main form from GlobalProperties as owner, or no owner when
                ' AppForms is Nothing. The DevExpress branch uses the active form instead.
                If dlg.ShowDialog(GlobalProperties.AppForms?.MainForm) <> DialogResult.OK Then Return Nothing
                Return dlg.FileName
                End Using
            Else
                Using dlg As New XtraSaveFileDialog
                dlg.Filter = If(Filter, FilterAll)
                If Not dlg.Filter.Contains("|*.*") Then dlg.Filter += "|" + FilterAll
                dlg.FilterIndex = FilerIndex
                dlg.InitialDirectory = InitialDirectory
                dlg.FileName = FileName
                dlg.CheckFileExists = False
                dlg.RestoreDirectory = True
                dlg.DefaultViewMode = ViewMode.Details

                If dlg.ShowDialog(Form.ActiveForm) <> DialogResult.OK Then Return Nothing
                Return dlg.FileName
                End Using
            End If
        End Function


        Public Overridable Function ShowChooseFolder(Optional SelectedPath As String = Nothing, Optional Description As String = Nothing, Optional ShowNewFolderButton As Boolean = True) As String Implements ICommonDialogsService.ShowChooseFolder
            WorkingIndicator.Current.StopAnimation()
            If Not UseSkinnableCommonDialogs Then
                Using dlg As New FolderBrowserDialog
                dlg.ShowNewFolderButton = True


                ' Nothing or empty arguments leave the dialog's own default path and description.
                ' The ShowNewFolderButton value that takes effect is the one from the argument.
                If Not String.IsNullOrEmpty(SelectedPath) Then dlg.SelectedPath = SelectedPath
                If Not String.IsNullOrEmpty(Description) Then dlg.Description = Description
                dlg.ShowNewFolderButton = ShowNewFolderButton


                If dlg.ShowDialog(Form.ActiveForm) <> DialogResult.OK Then Return Nothing
                Return dlg.SelectedPath
                End Using
            Else
                Using dlg As New XtraFolderBrowserDialog
                dlg.ShowNewFolderButton = True
                ' The compact style matches the compact skinnable folder service registered by the
                ' UseSkinnableCommonDialogs setter.
                dlg.DialogStyle = DevExpress.Utils.CommonDialogs.FolderBrowserDialogStyle.Compact

                If Not String.IsNullOrEmpty(SelectedPath) Then dlg.SelectedPath = SelectedPath
                If Not String.IsNullOrEmpty(Description) Then dlg.Description = Description
                dlg.ShowNewFolderButton = ShowNewFolderButton


                If dlg.ShowDialog(Form.ActiveForm) <> DialogResult.OK Then Return Nothing
                Return dlg.SelectedPath
                End Using
            End If
        End Function

        ''' <summary>
        ''' The text goes in and comes back through the form's Text property. Unless the form closes
        ''' with OK the result is Nothing, even when ReadOnly leaves the text unchanged.
        ''' </summary>
        Public Overridable Function ShowMultiLineTextEditor(text As String, Optional ByVal [ReadOnly] As Boolean = True) As String Implements ICommonDialogsService.ShowMultiLineTextEditor
            Using frm As New frmMultilineTextBox
            frm.Text = text
            frm.ReadOnly = [ReadOnly]
            Dim dr = HelpersUI.ShowDialog(frm)
            If dr <> Windows.Forms.DialogResult.OK Then Return Nothing
            Return frm.Text
            End Using
        End Function
        ''' <summary>
        ''' Reads the whole file into an editable, maximized form. It writes it back with
        ''' File.WriteAllText only after both an OK close and a yes from the confirmation box;
        ''' declining either leaves the file untouched. A missing or unreadable file makes
        ''' ReadAllText throw before anything is shown.
        ''' </summary>
        Public Overridable Sub OpenFileEditor(fname As String, lineNo As Integer) Implements ICommonDialogsService.OpenFileEditor
            Using frm As New frmMultilineTextBox
            frm.Text = File.ReadAllText(fname)
            frm.ReadOnly = False
            frm.WindowState = FormWindowState.Maximized
            Dim dr = frm.ShowDialog()
            If dr <> DialogResult.OK Then
                Return
            End If
            If Not GlobalProperties.MessageBoxes.ShowConfirm($"Do you wan't to save this content to file {Path.GetFileName(fname)}", "") Then
                Return
            End If
            File.WriteAllText(fname, frm.Text)
            End Using
        End Sub


    End Class

End Namespace
