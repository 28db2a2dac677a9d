Imports System.IO
Imports SpreadsheetGear.Drawing.Printing

Partial Public Class Excel_Editor

    ''' <summary>
    ''' Prints the active sheet on the printer that the user chooses.
    ''' </summary>
    Private Sub PrintWorkbook()
        If IsNothing(WorkbookView1.ActiveWorksheet) Then Return
        Using Document As New WorkbookPrintDocument(WorkbookView1.ActiveWorksheet, PrintWhat.Sheet)
            Using Dialog As New PrintDialog
                Dialog.Document = Document
                If Dialog.ShowDialog = System.Windows.Forms.DialogResult.OK Then Document.Print()
            End Using
        End Using
    End Sub

    Private Sub Print_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonPrint.Click, PrintToolStripMenuItem.Click
        PrintWorkbook()
    End Sub

    ''' <summary>
    ''' Writes the printed pages of the active sheet into a PDF file that the user chooses.
    ''' </summary>
    Private Sub ExportToPDF()
        If IsNothing(WorkbookView1.ActiveWorksheet) Then Return
        Dim F As New SaveFileDialog
        F.Filter = "PDF files (*.pdf)|*.pdf"
        F.FileName = Path.ChangeExtension(WorkbookView1.ActiveWorkbook.Name, "pdf")
        F.RestoreDirectory = True
        If F.ShowDialog <> System.Windows.Forms.DialogResult.OK Then Return
        Me.Cursor = Cursors.WaitCursor
        Try
            Dim Pages As New System.Drawing.Printing.PreviewPrintController
            Using Document As New WorkbookPrintDocument(WorkbookView1.ActiveWorksheet, PrintWhat.Sheet)
                Document.PrintController = Pages
                Document.Print()
            End Using
            Using Pdf As New PdfSharp.Pdf.PdfDocument
                For Each PageInfo As System.Drawing.Printing.PreviewPageInfo In Pages.GetPreviewPageInfo()
                    Dim Page As PdfSharp.Pdf.PdfPage = Pdf.AddPage()
                    Page.Width = PdfSharp.Drawing.XUnit.FromPoint(PageInfo.PhysicalSize.Width * 0.72)
                    Page.Height = PdfSharp.Drawing.XUnit.FromPoint(PageInfo.PhysicalSize.Height * 0.72)
                    Using Png As New MemoryStream
                        PageInfo.Image.Save(Png, System.Drawing.Imaging.ImageFormat.Png)
                        Png.Position = 0
                        Using Graphics As PdfSharp.Drawing.XGraphics = PdfSharp.Drawing.XGraphics.FromPdfPage(Page), Image As PdfSharp.Drawing.XImage = PdfSharp.Drawing.XImage.FromStream(Png)
                            Graphics.DrawImage(Image, 0, 0, Page.Width.Point, Page.Height.Point)
                        End Using
                    End Using
                Next
                Pdf.Save(F.FileName)
            End Using
        Catch ex As Exception
            MsgBox("Cannot export to PDF file!" & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, "")
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub ExportToPDF_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonPDF.Click, ExportToPDFFileToolStripMenuItem.Click
        ExportToPDF()
    End Sub

End Class
