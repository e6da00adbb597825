''' <summary>The report previews' exports, with the browser engine stand-in.</summary>
Public Class ReportPreviewTests
    ''' <summary>
    ''' The exported HTML, Excel and Word files must hold this text exactly, and the PDF must
    ''' contain its cell texts.
    ''' </summary>
    Private Const Report As String = "<html><body><table><tr><td>SI-001</td><td>North</td></tr><tr><td>SI-002</td><td>South</td></tr></table></body></html>"
    ''' <summary>
    ''' Each test instance gets its own empty folder, so the file checks see only that test's
    ''' exports.
    ''' </summary>
    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "report" & Guid.NewGuid().ToString("N"))).FullName

    Sub New()
        ' Mono reads this variable to choose the WebKit engine for WebBrowser.
        Environment.SetEnvironmentVariable("MONO_BROWSER_ENGINE", "webkit")
    End Sub

    ''' <summary>The preview form with the report loaded, as a caller leaves it before showing it.</summary>
    Private Function Preview(ByVal formName As String, ByRef buttons As ToolStrip) As Form
        ' Both forms expose the same WebBrowser1 and ToolStrip, so the tests drive them alike
        ' through the returned buttons.
        If formName = "ShowHTMLRpt" Then
            Dim html As New ShowHTMLRpt
            html.WebBrowser1.DocumentText = Report : buttons = html.ToolStrip
            Return html
        End If
        Dim pdf As New ShowPDF
        pdf.WebBrowser1.DocumentText = Report : buttons = pdf.ToolStrip
        Return pdf
    End Function

    <Theory, InlineData("ShowHTMLRpt"), InlineData("ShowPDF")>
    Sub Saves_the_report_as_HTML_Excel_Word_and_PDF(ByVal formName As String)
        Dim buttons As ToolStrip = Nothing
        Dim f As Form = Preview(formName, buttons)
        Dim messages As New List(Of String)
        Dim replaced As String = Path.Combine(folder, "report.html")
        ' An existing report.html makes the first save ask before replacing it.
        File.WriteAllText(replaced, "an older report")
        ' Each export is three steps: click the button, name the file in the save dialog, then
        ' record and dismiss the success message.
        Dim export = Function(button As String, fileName As String) New Action() {
            Sub() buttons.Items(button).PerformClick(),
            Sub() SaveAs(Path.Combine(folder, fileName)),
            Sub()
                messages.Add(MessageText())
                ClickOn("OK")
            End Sub}
        buttons.Items("cmdPDF").Visible = True
        ' The first HTML export gets an extra OK between naming the file and reading its success
        ' message, to accept replacing the older file.
        WhileShown(Sub() f.ShowDialog(),
                   export("cmdHTML", "report.html").Take(2).Concat({Sub() ClickOn("OK")}).Concat(export("cmdHTML", "").Skip(2)).
                   Concat(export("cmdXLS", "report.xls")).Concat(export("cmdDoc", "report.doc")).Concat(export("cmdPDF", "report.pdf")).ToArray())
        For Each fileName In {"report.html", "report.xls", "report.doc"}
            Assert.Equal(Report, File.ReadAllText(Path.Combine(folder, fileName)))
        Next
        ' Each message is the full path followed by " created successfully!", in export order.
        Assert.Equal({"report.html", "report.xls", "report.doc", "report.pdf"}.Select(Function(n) Path.Combine(folder, n) & " created successfully!"), messages)
        ' The raw content stream of page 1, read as ASCII, must contain the cell texts.
        Dim page As String = Text.Encoding.ASCII.GetString(New iTextSharp.text.pdf.PdfReader(Path.Combine(folder, "report.pdf")).GetPageContent(1))
        Assert.Contains("SI-001", page)
        Assert.Contains("South", page)
    End Sub

    <Theory, InlineData("ShowHTMLRpt"), InlineData("ShowPDF")>
    Sub Cancelling_the_save_writes_nothing_and_Exit_closes(ByVal formName As String)
        Dim buttons As ToolStrip = Nothing
        Dim f As Form = Preview(formName, buttons)
        Dim openAfterCancel As Integer
        ' Cancel closes the save dialog and the count is taken before Exit, so 1 means only the
        ' preview is open.
        WhileShown(Sub() f.ShowDialog(),
                   Sub() buttons.Items("cmdHTML").PerformClick(),
                   Sub() ClickOn("Cancel"),
                   Sub() openAfterCancel = Application.OpenForms.Count,
                   Sub() buttons.Items("cmdExt").PerformClick())
        Assert.Equal(1, openAfterCancel)
        ' After a cancelled save the folder must hold no file at all.
        Assert.Empty(Directory.GetFiles(folder))
        Assert.False(f.Visible)
    End Sub
End Class
