' Checks that the library's forms and user controls can be built, shown and closed, and that the
' activation wizard fills its text placeholders. Each control is made through a deferred factory,
' so a failure in one is recorded under its name while the rest still run. The single assertion
' then lists every failure at once.
Imports AlreLor.WinForms

''' <summary>
''' The forms and controls of the library open with their designer resources (images, icons,
''' texts) and documents.
''' </summary>
Public Class FormsTests

    ''' <summary>
    ''' A control that is not a form is docked inside a new host form. Using disposes the form, and
    ''' with it the hosted control, whether or not c was a form.
    ''' </summary>
    Private Shared Sub OpenAndClose(c As Control)
        Dim frm = TryCast(c, Form)
        If frm Is Nothing Then
            frm = New Form()
            c.Dock = DockStyle.Fill
            frm.Controls.Add(c)
        End If
        Using frm
            frm.Show()
            Application.DoEvents()
            frm.Close()
        End Using
    End Sub

    <Fact>
    Public Sub DesignerForms_OpenWithTheirResources()
        SetUpServices()
        ' Factories delay construction, so an exception thrown by a constructor is caught inside
        ' the loop and charged to its entry.
        Dim factories As New Dictionary(Of String, Func(Of Control)) From {
            {"frmAbout", Function() New frmAbout()},
            {"frmActivationWizard", Function() New frmActivationWizard()},
            {"frmDocumentViewer", Function() New frmDocumentViewer()},
            {"frmPivotGrid", Function() New frmPivotGrid()},
            {"frmObjectListEdit", Function() New frmObjectListEdit()},
            {"ucPropertyGrid", Function() New ucPropertyGrid()},
            {"ucPreviewView", Function() New ucPreviewView()},
            {"ucDatasetGridView", Function() New ucDatasetGridView()},
            {"ucFilterHistory", Function() New ucFilterHistory()},
            {"ConditionsItem", Function() New ConditionsItem()}}
        Dim failed As New List(Of String)
        For Each f In factories
            Try
                OpenAndClose(f.Value.Invoke())
            Catch ex As Exception
                failed.Add(f.Key & ": " & ex.Message)
            End Try
        Next
        ' The failures are "name: message" strings, so a failing run shows which controls broke
        ' and why.
        Assert.Empty(failed)
    End Sub

    <Fact>
    Public Sub ActivationWizard_TextsComeFromResourcesWithPlaceholdersFilled()
        SetUpServices()
        Using frm As New frmActivationWizard()
            frm.Show()
            Application.DoEvents()
            ' Joins the Text of every nested control, so a placeholder left anywhere in the form
            ' is caught.
            Dim texts = String.Join(" ", AllControls(frm).Select(Function(c) c.Text))
            Assert.Contains("AlreLor WinForms Tests will be used in a company", texts)
            Assert.DoesNotContain("APPNAME", texts)
            Assert.DoesNotContain("TRIALDAYS", texts)
            frm.Close()
        End Using
    End Sub

    Private Shared Function AllControls(c As Control) As IEnumerable(Of Control)
        ' Each child is followed by its own descendants, recursively; the sequence is lazy and is
        ' read when Join runs.
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(AllControls(x)))
    End Function

End Class
