' Shows whatever HTML the WebBrowser control holds and lets the user preview it, print it, or save
' it to disk. Each save button opens a SaveFileDialog with a fixed filter and default name. The
' HTML, Excel and Word buttons write DocumentText unchanged as text. The PDF button renders that
' text through iTextSharp's HTMLWorker onto A4 pages. Every save shows the wait cursor, checks
' that the file exists to confirm success, and shows any exception in a message box.
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.html.simpleparser


Public Class ShowPDF
    Dim misErrors As VariantType
    Dim mQuery As String
    Dim sErrMessage As String

    ''' <summary>
    ''' Makes Enter act like Tab on text boxes and combo boxes, so the user can step through input
    ''' fields. The key is read from msg.WParam rather than keyData.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Select Case CType(msg.WParam.ToInt32, Keys)
            Case Keys.Enter
                ' This compares the exact runtime type name, so controls derived from TextBox or
                ' ComboBox, such as RichTextBox, fall to Case Else and keep their normal Enter
                ' behaviour.
                Select Case Me.ActiveControl.GetType.Name.Trim.ToUpper
                    Case "TextBox".ToUpper
                        SendKeys.Send("{tab}")
                        Return True
                    Case "ComboBox".ToUpper
                        SendKeys.Send("{tab}")
                        Return True
                    Case Else
                        Return MyBase.ProcessCmdKey(msg, keyData)
                End Select
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function

    Private Sub ShowPDF_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated

    End Sub

    Private Sub ShowPDF_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        ' Puts the cursor back to normal if the form is disposed while a save still has the wait
        ' cursor showing.
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub cmdPrvw_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPrvw.Click
        ' Both print commands act on the page currently loaded in the browser, not on a saved
        ' file.
        WebBrowser1.ShowPrintPreviewDialog()
    End Sub

    Private Sub cmdPrnt_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPrnt.Click
        WebBrowser1.ShowPrintDialog()
    End Sub

    Private Sub cmdExt_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExt.Click
        Me.Close()
    End Sub

    Private Sub WebBrowser1_DocumentCompleted(ByVal sender As System.Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles WebBrowser1.DocumentCompleted

    End Sub

    Private Sub PanelAcct_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles PanelAcct.Paint

    End Sub

    Private Sub ToolStrip_ItemClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles ToolStrip.ItemClicked

    End Sub

    Private Sub cmdHTML_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHTML.Click
        Dim SaveFileDialog As SaveFileDialog
        SaveFileDialog = New SaveFileDialog()
        SaveFileDialog.Filter = "HTML Documents (*.html)|*.html"
        SaveFileDialog.FileName = "htmlfile1.html"


        If SaveFileDialog.ShowDialog() = DialogResult.OK Then

            Try
                Me.Cursor = Cursors.WaitCursor
                ' The third argument False overwrites an existing file instead of appending to it.
                My.Computer.FileSystem.WriteAllText(SaveFileDialog.FileName, WebBrowser1.DocumentText, False)

                Me.Cursor = Cursors.Default

                ' Success is judged only by whether the file exists afterwards, so an older file
                ' with the same name also passes this check.
                If System.IO.File.Exists(SaveFileDialog.FileName) = True Then
                    MsgBox(SaveFileDialog.FileName & " created successfully!")
                Else

                    MsgBox("File Creation Error!")

                End If


            Catch ex As Exception
                MsgBox(ex.ToString)
            End Try
        End If
        ' The Catch branch does not reset the cursor, so this line also covers the failure path
        ' and the cancelled-dialog path.
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub cmdXLS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdXLS.Click
        Dim SaveFileDialog As SaveFileDialog
        SaveFileDialog = New SaveFileDialog()
        SaveFileDialog.Filter = "Excel Documents (*.xls)|*.xls"
        SaveFileDialog.FileName = "Excel1.xls"

        If SaveFileDialog.ShowDialog() = DialogResult.OK Then


            Try
                Me.Cursor = Cursors.WaitCursor
                ' The HTML text is written as-is under an .xls name, so the saved file contains
                ' HTML markup.
                My.Computer.FileSystem.WriteAllText(SaveFileDialog.FileName, WebBrowser1.DocumentText, False)

                Me.Cursor = Cursors.Default

                If System.IO.File.Exists(SaveFileDialog.FileName) = True Then
                    MsgBox(SaveFileDialog.FileName & " created successfully!")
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
        Dim SaveFileDialog As SaveFileDialog
        SaveFileDialog = New SaveFileDialog()
        SaveFileDialog.Filter = "PDF Documents (*.pdf)|*.pdf"
        SaveFileDialog.FileName = "PDFDocument.PDF"


        If SaveFileDialog.ShowDialog() = DialogResult.OK Then

            Dim fs As System.IO.FileStream = Nothing
            Try
                Me.Cursor = Cursors.WaitCursor

                ' HTMLWorker reads the markup from this reader, so the PDF reflects DocumentText
                ' as it stands at the moment of the click.
                Dim sr As New System.IO.StringReader(WebBrowser1.DocumentText)

                fs = New System.IO.FileStream(SaveFileDialog.FileName, IO.FileMode.Create)

                ' Margins are in points, in the order left, right, top, bottom: 10, 10, 100 and 0.
                ' This leaves a wide band at the top of each A4 page and none at the bottom.
                Dim doc As New Document(PageSize.A4, 10, 10, 100, 0)
                Dim worker As New HTMLWorker(doc)
                ' The writer must be attached before doc.Open. Otherwise the parsed content has no
                ' output stream and nothing reaches the file.
                PdfWriter.GetInstance(doc, fs)
                doc.Open()
                worker.Parse(sr)
                ' Closing the document finishes the PDF structure and writes it to fs. This is why
                ' the catch block closes fs only when an earlier step fails.
                doc.Close()
                Me.Cursor = Cursors.Default

                If System.IO.File.Exists(SaveFileDialog.FileName) = True Then
                    MsgBox(SaveFileDialog.FileName & " created successfully!")
                Else
                    MsgBox("File Creation Error!")
                End If
            Catch ex As Exception
                ' A failure before doc.Close leaves the file open, so it is closed here.
                If fs IsNot Nothing Then fs.Close()
                Me.Cursor = Cursors.Default
                MsgBox(ex.ToString)
            End Try
        End If
        ' This repeats the reset so the cursor is normal even when the dialog was cancelled.
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub cmdDoc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDoc.Click
        Dim SaveFileDialog As SaveFileDialog
        SaveFileDialog = New SaveFileDialog()
        SaveFileDialog.Filter = "Word Documents (*.doc)|*.doc"
        SaveFileDialog.FileName = "worddoc1.doc"

        If SaveFileDialog.ShowDialog() = DialogResult.OK Then

            Try
                Me.Cursor = Cursors.WaitCursor
                ' As with the Excel button, HTML text is saved under a .doc name without any
                ' conversion.
                My.Computer.FileSystem.WriteAllText(SaveFileDialog.FileName, WebBrowser1.DocumentText, False)

                Me.Cursor = Cursors.Default

                If System.IO.File.Exists(SaveFileDialog.FileName) = True Then
                    MsgBox(SaveFileDialog.FileName & " created successfully!")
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
