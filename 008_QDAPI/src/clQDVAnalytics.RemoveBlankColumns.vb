' Deletes each worksheet column whose first-row cell text is blank, scanning from the rightmost
' used column down to column 0.
Imports QDAPI.Analytics
Imports LorsaTro.Data.Analytics
Imports LorsaTro.Data.Utils

Imports LorsaTro.Data.Common
Imports LorsaTro.Data


Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Office2010.Excel
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports GemBox.Spreadsheet
Imports SpreadsheetGear
Imports GemBox.Document.Tables
Imports PointF = System.Drawing.PointF
Imports ShapeType = DocumentFormat.OpenXml.Presentation.ShapeType
Imports Stimulsoft.Report.Components

Namespace QDAPI
    Partial Public Class clQDVAnalytics

        Private Sub RemoveBlankColumns(ByRef Worksheet As IWorksheet)

            Dim columnIndex As Integer
            ' Iterates right to left so that deleting a column, which shifts later columns left,
            ' never skips an unchecked one; a used range starting at column 2 with 4 columns
            ' starts at index 5.
            For columnIndex = Worksheet.UsedRange.Column + Worksheet.UsedRange.ColumnCount - 1 To 0 Step -1
                ' Only row 0 is tested, and whitespace-only text counts as blank.
                If Worksheet.Cells(0, columnIndex).Text.Trim = "" Then
                    Worksheet.Cells(0, columnIndex).EntireColumn.Delete(SpreadsheetGear.DeleteShiftDirection.Left)

                End If

            Next

        End Sub

    End Class

End Namespace
