' Exports the rows of the estimate to a spreadsheet for a fixed list of fields, then saves it to a
' temporary .xlsx file and opens that file. GetRowInfo returns a nested dictionary: task index
' string, then line number, then field name, then value. The routine first writes a header row and
' sets number formats from the VarColsMinutes field metadata. It then writes one worksheet row per
' line and auto-fits the columns before saving. The file is opened through its associated
' application.
Imports System.Transactions
Imports System.Windows.Forms
Imports DevExpress.Utils
Imports DocumentFormat.OpenXml
Imports Qdv.CommonApi
Imports LorsaTro.Common

Namespace QDAPI
    Partial Public Class Estimate
        Implements IDisposable

        Private Sub test()
            Dim lstFields As New List(Of String)
            lstFields.Add("WBS_HexIndex")
            lstFields.Add("Quantity")
            lstFields.Add("MATERIAL_TotalCost")
            lstFields.Add("WORKFORCE_TotalCost")
            lstFields.Add("WPU")
            lstFields.Add("AlterDate")
            lstFields.Add("MATERIAL_KindID")
            lstFields.Add("MATERIAL_FullName")
            lstFields.Add("MATERIAL_KindAndName")
            lstFields.Add("MATERIAL_NameAndKind")
            lstFields.Add("MATTER")


            ' The outer key of the result is written as TaskIndex and the inner integer key as
            ' LineNumber. Each innermost dictionary maps a field name to its value.
            Dim rowsInfo = GetRowInfo("", lstFields, False, Estimate.KindAndNames.AlwaysKindAndNamesForFreeLists)

            Dim lstIgnoreLines As New List(Of Integer)

            Dim aWok As SpreadsheetGear.IWorkbook = SpreadsheetGear.Factory.GetWorkbook(Application.CurrentCulture)
            Dim aSheet As SpreadsheetGear.IWorksheet = aWok.ActiveWorksheet

            aSheet.Cells(0, 0).Value = "TaskIndex"
            aSheet.Cells(0, 1).Value = "LineNumber"

            ' Field columns start at column 2, after TaskIndex and LineNumber, so field index 0
            ' lands in column 2. A column format is set only for fields that VarColsMinutes knows.
            For C = 0 To lstFields.Count - 1
                aSheet.Cells(0, C + 2).Value = lstFields(C)
                If VarColsMinutes.ContainsKey(lstFields(C)) Then aSheet.Cells(0, C + 2).EntireColumn _
                    .NumberFormat = clGlobalization.FormatNumberToGlobal(VarColsMinutes(lstFields(C)).FieldFormat, VarColsMinutes(lstFields(C)).NumberFormat)
            Next

            ' Row 0 holds the headers, so data starts at row 1.
            Dim currentLine = 1

            For Each kW As String In rowsInfo.Keys
                Dim aRowDic = rowsInfo(kW)
                For Each kN As Integer In aRowDic.Keys
                    Dim aLineDic = aRowDic(kN)

                    ' The leading apostrophe makes the spreadsheet keep the key as text.
                    aSheet.Cells(currentLine, 0).Value = "'" & kW
                    aSheet.Cells(currentLine, 1).Value = kN

                    For C = 0 To lstFields.Count - 1
                        ' A field that a line lacks leaves its cell empty.
                        If aLineDic.ContainsKey(lstFields(C)) Then
                            ' Fields from this table hold an integer-keyed dictionary, which is
                            ' flattened to key,value pairs joined by "|". For example, {1:"A",
                            ' 3:"B"} becomes "1,A|3,B".
                            If VarColsMinutes(lstFields(C)).FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail Then
                                Dim str = ""
                                Dim aDic As Dictionary(Of Integer, Object) = aLineDic(lstFields(C))
                                For Each k As Integer In aDic.Keys
                                    str &= k.ToString & "," & aDic(k).ToString & "|"
                                Next
                                ' This drops the trailing separator, and an empty dictionary gives
                                ' an empty string.
                                str = str.TrimEnd("|"c)
                                aSheet.Cells(currentLine, C + 2).Value = "'" & str
                            Else
                                Select Case VarColsMinutes(lstFields(C)).FieldFormat
                                    Case FieldFormat.Alphanumeric
                                        aSheet.Cells(currentLine, C + 2).Value = "'" & aLineDic(lstFields(C))
                                    Case FieldFormat.DateHour
                                        ' Dates are written as OLE Automation serial numbers so
                                        ' that the column's date format applies to them.
                                        aSheet.Cells(currentLine, C + 2).Value = CDate(aLineDic(lstFields(C))).ToOADate
                                    Case Else
                                        aSheet.Cells(currentLine, C + 2).Value = aLineDic(lstFields(C))
                                End Select
                            End If
                        End If
                    Next

                    currentLine += 1
                Next
            Next

            ' Auto-fitting runs after all values are written so that the widths match the content.
            aSheet.UsedRange.EntireColumn.AutoFit()
            Dim tempFile = MyAPI.GetQdvTempFileName("xlsx", "QDVtemp_", False)
            aWok.SaveAs(tempFile, SpreadsheetGear.FileFormat.OpenXMLWorkbook)
            Process.Start(tempFile)
        End Sub

    End Class
End Namespace
