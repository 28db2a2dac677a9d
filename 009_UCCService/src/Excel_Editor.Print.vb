Imports System.Drawing.Printing
Imports System.IO
Imports SpreadsheetGear.Drawing.Printing

Partial Public Class Excel_Editor

    ''' <summary>
    ''' Prints the active sheet on the printer that the user chooses.
    ''' </summary>
    Private Sub PrintWorkbook()
        ' Nothing can be printed without an active sheet, so the method returns quietly.
        If IsNothing(WorkbookView1.ActiveWorksheet) Then Return
        Try
            Using Document As New WorkbookPrintDocument(WorkbookView1.ActiveWorksheet, PrintWhat.Sheet)
                Using Dialog As New PrintDialog
                    ' The dialog writes the chosen printer settings into this document, so Print
                    ' uses them.
                    Dialog.Document = Document
                    If Dialog.ShowDialog = System.Windows.Forms.DialogResult.OK Then Document.Print()
                End Using
            End Using
        Catch ex As Exception
            MsgBox("Cannot print!" & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, "")
        End Try
    End Sub

    Private Sub Print_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonPrint.Click, PrintToolStripMenuItem.Click
        PrintWorkbook()
    End Sub

    ''' <summary>
    ''' Writes the printed pages of the active sheet (A4) into a PDF file that the user chooses.
    ''' </summary>
    Private Sub ExportToPDF()
        If IsNothing(WorkbookView1.ActiveWorksheet) Then Return
        Dim F As New SaveFileDialog
        F.Filter = "PDF files (*.pdf)|*.pdf"
        ' The default file name is the workbook name with its extension replaced, e.g.
        ' "Budget.xlsx" becomes "Budget.pdf".
        F.FileName = Path.ChangeExtension(WorkbookView1.ActiveWorkbook.Name, "pdf")
        F.RestoreDirectory = True
        If F.ShowDialog <> System.Windows.Forms.DialogResult.OK Then Return
        Me.Cursor = Cursors.WaitCursor
        Try
            Using Document As New PageImages(WorkbookView1.ActiveWorksheet), Pdf As New PdfSharp.Pdf.PdfDocument
                For Each PageImage As Bitmap In Document.PrintPages()
                    Dim Page As PdfSharp.Pdf.PdfPage = Pdf.AddPage()
                    Page.Size = PdfSharp.PageSize.A4
                    Using Png As New MemoryStream
                        PageImage.Save(Png, System.Drawing.Imaging.ImageFormat.Png)
                        ' The bitmap is no longer needed once it is encoded as PNG, so it is freed
                        ' here rather than held until the loop ends.
                        PageImage.Dispose()
                        ' Rewinds the stream after writing; without this XImage would start
                        ' reading at its end.
                        Png.Position = 0
                        Using Graphics As PdfSharp.Drawing.XGraphics = PdfSharp.Drawing.XGraphics.FromPdfPage(Page), Image As PdfSharp.Drawing.XImage = PdfSharp.Drawing.XImage.FromStream(Png)
                            ' The image is stretched over the whole page in points. It already has
                            ' A4 proportions and its own one inch margin, so it is not distorted.
                            Graphics.DrawImage(Image, 0, 0, Page.Width.Point, Page.Height.Point)
                        End Using
                    End Using
                Next
                ' A failure on any page skips this save, so no PDF file is written.
                Pdf.Save(F.FileName)
            End Using
        Catch ex As Exception
            MsgBox("Cannot export to PDF file!" & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, "")
        Finally
            ' Restores the cursor after both success and failure.
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub ExportToPDF_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonPDF.Click, ExportToPDFFileToolStripMenuItem.Click
        ExportToPDF()
    End Sub

    ''' <summary>
    ''' Prints a sheet into images of A4 pages, with no printer: the pages are drawn in hundredths of an
    ''' inch with one inch margins, here at Dpi dots an inch.
    ''' </summary>
    Private Class PageImages
        Inherits WorkbookPrintDocument

        ''' <summary>
        ''' 200 dots an inch gives 2 pixels for each hundredth of an inch.
        ''' </summary>
        Private Const Dpi As Integer = 200

        Public Sub New(ByVal Sheet As SpreadsheetGear.ISheet)
            MyBase.New(Sheet, PrintWhat.Sheet)
        End Sub

        Public Function PrintPages() As List(Of Bitmap)
            Dim Pages As New List(Of Bitmap)
            ' 827 by 1169 hundredths of an inch is an A4 sheet of 8.27 by 11.69 inches.
            Dim PageBounds As New Rectangle(0, 0, 827, 1169)
            Dim Args As PrintPageEventArgs
            ' Begin, page and end events are raised in the order a real print job uses, so the
            ' base class can set up and finish its paging.
            OnBeginPrint(New PrintEventArgs)
            Do
                ' At 200 Dpi this gives 827 * 200 \ 100 = 1654 by 2338 pixels.
                Dim Page As New Bitmap(PageBounds.Width * Dpi \ 100, PageBounds.Height * Dpi \ 100)
                Page.SetResolution(Dpi, Dpi)
                Pages.Add(Page)
                Using PageGraphics As Graphics = Graphics.FromImage(Page)
                    PageGraphics.Clear(Color.White)
                    ' Scaling by 2 lets the base class draw in hundredths of an inch while filling
                    ' the bitmap's pixels.
                    PageGraphics.ScaleTransform(Dpi / 100.0F, Dpi / 100.0F)
                    ' Inflating by -100 gives margin bounds of (100, 100, 627, 969), which is one
                    ' inch on each side. No page settings are passed.
                    Args = New PrintPageEventArgs(PageGraphics, Rectangle.Inflate(PageBounds, -100, -100), PageBounds, Nothing)
                    OnPrintPage(Args)
                End Using
            Loop While Args.HasMorePages
            OnEndPrint(New PrintEventArgs)
            Return Pages
        End Function
    End Class

End Class
