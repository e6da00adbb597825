' Shows an HTML report in a WebBrowser control and lets the user preview it, print it or save it
' to disk. The Enter key moves focus to the next control when focus is in a text box or combo box.
' Every export reads the browser's current DocumentText. The HTML, Excel and Word saves write that
' text unchanged and differ only in filter and default name. The PDF save renders the same HTML
' through iTextSharp's HTMLWorker into an A4 page, with a wait cursor shown while each save runs.
Imports System.IO
Imports iTextSharp.text.html.simpleparser
Imports iTextSharp.text.pdf
Imports iTextSharp.text

Public Class ShowHTMLRpt
    Private misErrors As VariantType ' Form-level variables
    Private mQuery As String
    Private sErrMessage As String

    ''' <summary>
    ''' The key is read from msg.WParam, which holds only the virtual key code without modifier
    ''' bits, so Shift+Enter or Ctrl+Enter are handled the same way as plain Enter.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean

        Dim keyCode As Keys = CType(msg.WParam.ToInt32(), Keys)
        Select Case keyCode
            Case Keys.Enter
                ' Only controls whose runtime type name is exactly TextBox or ComboBox match.
                ' Derived types such as RichTextBox or MaskedTextBox have other names and fall to
                ' the default handling.
                Select Case Me.ActiveControl.GetType().Name.Trim().ToUpper()
                    Case "TextBox".ToUpper        '"TEXTBOX"
                        ' A queued Tab keystroke moves focus by tab order. Returning True marks
                        ' Enter as handled, so the control never receives it.
                        SendKeys.Send("{tab}")
                        Return True
                    Case "ComboBox".ToUpper    '"COMBOBOX"
                        SendKeys.Send("{tab}")
                        Return True
                    Case Else
                        Return MyBase.ProcessCmdKey(msg, keyData)
                End Select
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function

    Private Sub ShowHTMLRpt_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
    End Sub

    Private Sub ShowHTMLRpt_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        ' restore default cursor 
        Cursor = System.Windows.Forms.Cursors.Default
    End Sub

    Private Sub cmdPrvw_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdPrvw.Click

        ' Preview and print both go to the browser's own dialogs and act on the document it has
        ' loaded.
        WebBrowser1.ShowPrintPreviewDialog()

    End Sub


    Private Sub cmdPrnt_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdPrnt.Click

        WebBrowser1.ShowPrintDialog()

    End Sub

    Private Sub cmdExt_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdExt.Click

        Close()

    End Sub


    Private Sub WebBrowser1_DocumentCompleted(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles WebBrowser1.DocumentCompleted

    End Sub

    Private Sub PanelAcct_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles PanelAcct.Paint

    End Sub

    Private Sub ToolStrip_ItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles ToolStrip.ItemClicked

    End Sub

    Private Sub cmdHTML_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHTML.Click

        Dim dialog As SaveFileDialog = New SaveFileDialog
        dialog.Filter = "HTML Documents (*.html)|*.html"
        dialog.FileName = "htmlfile1.html"

        If dialog.ShowDialog() = DialogResult.OK Then
            Try
                Me.Cursor = Cursors.WaitCursor
                ' With append set to False, any existing file at the chosen path is replaced by
                ' the browser's HTML text.
                My.Computer.FileSystem.WriteAllText(dialog.FileName, WebBrowser1.DocumentText, False)
                Me.Cursor = Cursors.Default
                ' The existence check after writing is what decides between the success and error
                ' messages.
                If File.Exists(dialog.FileName) Then
                    MsgBox(dialog.FileName & " created successfully!")
                Else
                    MsgBox("File Creation Error!")
                End If
            Catch ex As Exception
                MsgBox(ex.ToString)
            End Try
        End If
        ' This second reset covers the exception path, whose Catch leaves the wait cursor set. It
        ' is harmless after a cancelled dialog.
        Me.Cursor = Cursors.Default
      
    End Sub

    Private Sub cmdXLS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdXLS.Click

        Dim dialog As SaveFileDialog = New SaveFileDialog
        dialog.Filter = "Excel Documents (*.xls)|*.xls"
        dialog.FileName = "Excel1.xls"

        If dialog.ShowDialog() = DialogResult.OK Then
            Try
                Me.Cursor = Cursors.WaitCursor
                ' The .xls file receives the HTML text as-is. This code does no conversion to a
                ' spreadsheet format.
                My.Computer.FileSystem.WriteAllText(dialog.FileName, WebBrowser1.DocumentText, False)
                Me.Cursor = Cursors.Default
                If File.Exists(dialog.FileName) Then
                    MsgBox(dialog.FileName & " created successfully!")
                Else
                    MsgBox("File Creation Error!")
                End If
            Catch ex As Exception
                MsgBox(ex.ToString)
            End Try
        End If
        Me.Cursor = Cursors.Default

    End Sub

    Private Sub cmdPDF_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPDF.Click

        Dim dialog As SaveFileDialog = New SaveFileDialog
        dialog.Filter = "PDF Documents (*.pdf)|*.pdf"
        dialog.FileName = "PDFDocument.PDF"

        If dialog.ShowDialog() = DialogResult.OK Then
            Dim fs As FileStream = Nothing
            Try
                Me.Cursor = Cursors.WaitCursor
                ' The reader wraps the browser's HTML so HTMLWorker can parse it as a stream.
                Dim stringReader As StringReader = New StringReader(WebBrowser1.DocumentText)
                fs = New FileStream(dialog.FileName, FileMode.Create)
                ' iTextSharp takes margins in points in the order left, right, top, bottom, which
                ' gives 10, 10, 100 and 0 here.
                Dim pdfDoc As Document = New Document(PageSize.A4, 10, 10, 100, 0)
                Dim htmlparser As HTMLWorker = New HTMLWorker(pdfDoc)

                ' The order of these steps matters. The writer must be attached to the stream
                ' before Open, and HTMLWorker adds its elements to the document, so Parse must
                ' come after Open. Close writes out the PDF and, by the writer's default, also
                ' closes fs.
                PdfWriter.GetInstance(pdfDoc, fs)
                pdfDoc.Open()
                htmlparser.Parse(stringReader)
                pdfDoc.Close()

                Me.Cursor = Cursors.Default
                If File.Exists(dialog.FileName) Then
                    MsgBox(dialog.FileName & " created successfully!")
                Else
                    MsgBox("File Creation Error!")
                End If
            Catch ex As Exception
                ' A failure before pdfDoc.Close leaves the file open, so it is closed here.
                If fs IsNot Nothing Then fs.Close()
                ' This reset lets the error box appear with a normal cursor.
                Me.Cursor = Cursors.Default
                MsgBox(ex.ToString)
            End Try
        End If
        Me.Cursor = Cursors.Default

    End Sub

    Private Sub cmdDoc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDoc.Click

        Dim dialog As SaveFileDialog = New SaveFileDialog
        dialog.Filter = "Word Documents (*.doc)|*.doc"
        dialog.FileName = "worddoc1.doc"

        If dialog.ShowDialog() = DialogResult.OK Then
            Try
                Me.Cursor = Cursors.WaitCursor
                ' The .doc file also receives the unchanged HTML text, exactly as the HTML and
                ' Excel saves do.
                My.Computer.FileSystem.WriteAllText(dialog.FileName, WebBrowser1.DocumentText, False)
                Me.Cursor = Cursors.Default
                If File.Exists(dialog.FileName) Then
                    MsgBox(dialog.FileName & " created successfully!")
                Else
                    MsgBox("File Creation Error!")
                End If
            Catch ex As Exception
                MsgBox(ex.ToString)
            End Try
        End If
        Me.Cursor = Cursors.Default


    End Sub
End Class
