Imports DocumentFormat.OpenXml.Packaging

''' <summary>
''' The grid's "Send by email": the grid is saved as .xlsx, attached to an unsent .eml draft
''' (the mail client here) and the temp .xlsx is deleted.
''' </summary>
Public Class SendByEmailTests

    <Fact>
    Public Sub SendMail_DraftCarriesTheGridAsXlsx_AndTheTempFileIsDeleted()
        SetUpServices()
        Dim caption = "Mail " & Guid.NewGuid().ToString("N")
        Dim grid As New DataGridControl() With {.Caption = caption}
        grid.DataSource = SampleTable()
        grid.ExecuteToolbarCommand(DataGridControl.ToolbarCommands.SendMail.ToString())

        Dim eml = Directory.GetFiles(Path.GetTempPath(), "Message_*.eml").Single(Function(f) File.ReadAllText(f).Contains($"Subject: Sending: {caption}.xlsx"))
        Dim text = File.ReadAllText(eml)
        File.Delete(eml)
        Assert.False(File.Exists(Path.Combine(Path.GetTempPath(), caption & ".xlsx")))
        ' The attachment is the base64 block after its headers, up to the next boundary.
        Dim start = text.IndexOf(vbCrLf & vbCrLf, text.IndexOf($"filename=""{caption}.xlsx""")) + 4
        Dim bytes = Convert.FromBase64String(text.Substring(start, text.IndexOf("--", start) - start))
        Using doc = SpreadsheetDocument.Open(New MemoryStream(bytes), False)
            Dim cells = doc.WorkbookPart.WorksheetParts.Single().Worksheet.InnerText
            Assert.Contains("Warning", cells)
            Assert.Contains("Level", cells)
        End Using
    End Sub

End Class
