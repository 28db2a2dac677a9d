' Merges the sheets of a data-source workbook into an Excel report and applies the report's own
' show/hide tags, returning an empty string on success or a message on failure. Report sheets
' named in braces, such as "{Costs}", are table sheets that get filled, column by matching header,
' from the data-source sheet of the same name; data-source sheets with no such table sheet can be
' copied in as new braced sheets. After formulas are recalculated, the report's other sheets are
' scanned for sheet, row and column tags. The report file is saved over itself only if something
' changed, and any early return leaves it untouched.
Imports GemBox.Spreadsheet

Namespace QDAPI
Partial Public Class clQDVAnalytics
    Private Shared Function MergeDataSourceAndExcelReport(
                                                            ByVal DataSourceFile As String,
                                                            ByVal ReportFile As String,
                                                            ByVal DonotAddSheets As Boolean,
                                                            ByVal HideDataSourceSheets As Boolean
                                                        ) As String

        ' GemBox needs a license to be set before any workbook is loaded.
        GemBox.Spreadsheet.SpreadsheetInfo.SetLicense("YOUR-GEMBOX-SPREADSHEET-LICENSE-KEY")

        Dim SpreadsheetFile As GemBox.Spreadsheet.ExcelFile = Nothing

        ' Set by every cell, visibility, row or column change, and it decides whether the report
        ' is written back at the end.
        Dim ReportModified As Boolean = False

        Try
            SpreadsheetFile = GemBox.Spreadsheet.ExcelFile.Load(ReportFile)

            Dim ReportTableSheetsList As New System.Collections.Generic.List(Of String)
            Dim ReportTableSheetsDictionary As New System.Collections.Generic.Dictionary(Of String, String)

            Dim ReportRegularSheetsList As New System.Collections.Generic.List(Of String)

            ' Sorting is case-insensitive through lower-casing: "{Costs}" is stored as "{costs}"
            ' in the list and mapped to "Costs" for messages, while unbraced names go to the
            ' regular list used by the tag pass.
            For Each worksheet As GemBox.Spreadsheet.ExcelWorksheet In SpreadsheetFile.Worksheets
                If worksheet.Name.StartsWith("{") And worksheet.Name.EndsWith("}") Then
                    ReportTableSheetsList.Add(worksheet.Name.ToLower)
                    ReportTableSheetsDictionary.Add(worksheet.Name.ToLower, worksheet.Name.Replace("{", "").Replace("}", ""))
                Else
                    ReportRegularSheetsList.Add(worksheet.Name.ToLower)
                End If
            Next

            Dim Collapse As Boolean = False
            Dim SellingPrices As Boolean = False
            Dim Macro As Boolean = False

            ' Ensures three defined names exist in the report; an existing collapse or
            ' selling-price flag whose value is not a quoted YES or NO is reset to "YES".
            For Each DefinedName As GemBox.Spreadsheet.DefinedName In SpreadsheetFile.DefinedNames
                If DefinedName.Name.ToLower = "_NeedsCollapsedGroups".ToLower Then
                    Collapse = True
                    If Not (DefinedName.Value.ToLower = """YES""".ToLower Or DefinedName.Value.ToLower = """NO""".ToLower) Then DefinedName.Value = """YES"""
                ElseIf DefinedName.Name.ToLower = "_NeedsAccurateSellingPrices".ToLower Then
                    SellingPrices = True
                    If Not (DefinedName.Value.ToLower = """YES""".ToLower Or DefinedName.Value.ToLower = """NO""".ToLower) Then DefinedName.Value = """YES"""
                ElseIf DefinedName.Name.ToLower = "_InitialMacroInvokedByQDV".ToLower Then
                    Macro = True
                    If DefinedName.Value.ToLower = """""".ToLower Then DefinedName.Value = """"""
                End If
            Next
            ' Missing flags are added with defaults: collapse groups "NO", accurate selling prices
            ' "YES", macro an empty quoted string.
            If Not Collapse Then
                SpreadsheetFile.DefinedNames.AddDefinedName("_NeedsCollapsedGroups", """NO""", -1)
            End If
            If Not SellingPrices Then
                SpreadsheetFile.DefinedNames.AddDefinedName("_NeedsAccurateSellingPrices", """YES""", -1)
            End If
            If Not Macro Then
                SpreadsheetFile.DefinedNames.AddDefinedName("_InitialMacroInvokedByQDV", """""", -1)
            End If

            Dim DataSourceFileSheets As Object = GemBox.Spreadsheet.ExcelFile.Load(DataSourceFile)

            ' Data-source names are wrapped in braces and lower-cased so they compare directly
            ' with the report's table-sheet keys.
            Dim DataSourceSheetsList As New List(Of String)

            For Each worksheet As GemBox.Spreadsheet.ExcelWorksheet In DataSourceFileSheets.Worksheets
                DataSourceSheetsList.Add("{" & worksheet.Name.ToLower & "}")
            Next

            ' Every table sheet must have a source sheet; the first one that doesn't aborts with
            ' its unbraced, original-case name before anything is written.
            For Each tableSheet In ReportTableSheetsList
                If Not DataSourceSheetsList.Contains(tableSheet) Then
                    Return String.Format(My.Resources.MissingSheet, ReportTableSheetsDictionary(tableSheet))
                End If
            Next

            ' Each source sheet either fills its matching table sheet or, when it has none, may be
            ' copied into the report.
            For Each worksheet As GemBox.Spreadsheet.ExcelWorksheet In DataSourceFileSheets.Worksheets
                If ReportTableSheetsList.Contains("{" & worksheet.Name.ToLower & "}") Then

                    Dim ColumnIndexesHeader1 As New System.Collections.Generic.Dictionary(Of String, Integer)
                    Dim HeaderCellNames As New System.Collections.Generic.Dictionary(Of String, String)
                    Dim worksheetTable As ExcelWorksheet = SpreadsheetFile.Worksheets.Item("{" & worksheet.Name.ToLower & "}")

                    ' An empty table or source sheet gives no used range, and then the sheet is
                    ' skipped, including its visibility setting.
                    Dim worksheetTableRange = worksheetTable.GetUsedCellRange(False)

                    If Not IsNothing(worksheetTableRange) Then

                        Dim worksheetSourceRange = worksheet.GetUsedCellRange(False)

                        If Not IsNothing(worksheetSourceRange) Then

                            ' Row 0 of the table sheet holds the headers; lower-cased header text
                            ' maps to its column, and when a header repeats only the first column
                            ' is kept.
                            For i = 0 To worksheetTableRange.LastColumnIndex
                                Dim cell As ExcelCell = worksheetTable.Cells(0, i)
                                If Not IsNothing(cell.Value) Then
                                    If Not ColumnIndexesHeader1.ContainsKey(cell.StringValue.ToLower) Then ColumnIndexesHeader1.Add(cell.StringValue.ToLower, i)
                                    If Not HeaderCellNames.ContainsKey(cell.StringValue.ToLower) Then HeaderCellNames.Add(cell.StringValue.ToLower, cell.StringValue)
                                End If
                            Next

                            ' Source headers are indexed the same way, so columns match by text
                            ' regardless of case or position.
                            Dim SourceColumnIndexesHeader1 As New System.Collections.Generic.Dictionary(Of String, Integer)

                            For i = 0 To worksheetSourceRange.LastColumnIndex
                                Dim cell As ExcelCell = worksheet.Cells(0, i)
                                If Not IsNothing(cell.Value) Then
                                    If Not SourceColumnIndexesHeader1.ContainsKey(cell.StringValue.ToLower) Then SourceColumnIndexesHeader1.Add(cell.StringValue.ToLower, i)
                                End If
                            Next

                            ' Only the table sheet's headers drive the copy: extra source columns
                            ' are ignored, but a table header missing from the source aborts with
                            ' a MissingColumn message.
                            For Each SourceColumn In ColumnIndexesHeader1
                                If SourceColumnIndexesHeader1.ContainsKey(SourceColumn.Key) Then
                                    Dim CurrentColumnIndex As Integer = SourceColumnIndexesHeader1.Item(SourceColumn.Key)
                                    ' The copy starts at row 0, so the header cell is overwritten
                                    ' with the source header, which matches it apart from case.
                                    For K = 0 To worksheetSourceRange.LastRowIndex
                                        worksheetTable.Cells(K, SourceColumn.Value).Value = worksheet.Cells(K, CurrentColumnIndex).Value
                                        ReportModified = True
                                    Next

                                    ' Stale rows below the source data are cleared; e.g. source
                                    ' last row 10 and table last row 15 clear rows 11 to 15 in
                                    ' each matched column.
                                    If worksheetTableRange.LastRowIndex > worksheetSourceRange.LastRowIndex Then
                                        For K = worksheetSourceRange.LastRowIndex + 1 To worksheetTableRange.LastRowIndex
                                            worksheetTable.Cells(K, SourceColumn.Value).Clear(ClearOptions.Content)
                                            ReportModified = True
                                        Next
                                    End If

                                Else
                                    Return String.Format(My.Resources.MissingColumn, HeaderCellNames.Item(SourceColumn.Key), worksheetTable.Name.Replace("{", "").Replace("}", ""))
                                End If

                            Next

                            If HideDataSourceSheets Then
                                worksheetTable.Visibility = SheetVisibility.Hidden
                            Else
                                worksheetTable.Visibility = SheetVisibility.Visible
                            End If

                        End If
                    End If
                Else

                    ' A copy keeps the source's original-case name inside braces and follows the
                    ' same hide setting as the filled table sheets.
                    If Not DonotAddSheets Then
                        Dim newSheet As GemBox.Spreadsheet.ExcelWorksheet = SpreadsheetFile.Worksheets.AddCopy("{" & worksheet.Name & "}", worksheet)
                        If HideDataSourceSheets Then
                            newSheet.Visibility = SheetVisibility.Hidden
                        Else
                            newSheet.Visibility = SheetVisibility.Visible
                        End If
                        ReportModified = True
                    End If

                End If

            Next

            ' Recalculates formulas against the merged data so that tag cells driven by formulas
            ' hold their current results before the tag pass reads them.
            SpreadsheetFile.Calculate()

            'validate "scan row/column" tags
            For Each worksheet As GemBox.Spreadsheet.ExcelWorksheet In SpreadsheetFile.Worksheets
                ' Only sheets that were unbraced in the original report are scanned; table sheets
                ' and copied sheets are skipped.
                If ReportRegularSheetsList.Contains(worksheet.Name.ToLower) Then
                    Dim worksheetRange = worksheet.GetUsedCellRange(False)
                    If Not IsNothing(worksheetRange) Then
                        ' The first column in row 0 whose text is {SCANROWS} (any case) becomes
                        ' the column read for row tags; -1 means none.
                        Dim VisibleRangeRowMark As Integer = -1
                        For K = 0 To worksheetRange.LastColumnIndex
                            Dim cell As ExcelCell = worksheet.Cells(0, K)
                            If Not IsNothing(cell.Value) Then
                                If cell.ValueType = CellValueType.String Then
                                    If cell.Value.ToString.ToUpper = "{SCANROWS}".ToUpper Then
                                        VisibleRangeRowMark = K
                                        Exit For
                                    End If
                                End If
                            End If
                        Next

                        ' Likewise, the first row in column 0 reading {SCANCOLUMNS} becomes the
                        ' row read for column tags.
                        Dim VisibleRangeColumnMark As Integer = -1
                        For R = 0 To worksheetRange.LastRowIndex
                            Dim cell As ExcelCell = worksheet.Cells(R, 0)
                            If Not IsNothing(cell.Value) Then
                                If cell.ValueType = CellValueType.String Then
                                    If cell.Value.ToString.ToUpper = "{SCANCOLUMNS}".ToUpper Then
                                        VisibleRangeColumnMark = R
                                        Exit For
                                    End If
                                End If
                            End If
                        Next

                        Dim hideSheet As Boolean = False
                        ' Cell A1 may hold {HIDESHEET} or {SHOWSHEET}; an empty cell is not of
                        ' string type, so it leaves visibility unchanged.
                        Dim cellSheet As ExcelCell = worksheet.Cells(0, 0)
                        If cellSheet.ValueType = CellValueType.String Then
                            If cellSheet.Value.ToString.ToUpper = "{HIDESHEET}".ToUpper Then
                                ' A sheet that is already hidden or very hidden is left as it is,
                                ' so the flag only changes when visibility really changes.
                                If worksheet.Visibility <> SheetVisibility.Hidden AndAlso worksheet.Visibility <> SheetVisibility.VeryHidden Then
                                    worksheet.Visibility = SheetVisibility.Hidden
                                    ReportModified = True
                                End If
                                hideSheet = True
                            ElseIf cellSheet.Value.ToString.ToUpper = "{SHOWSHEET}".ToUpper Then
                                If worksheet.Visibility <> SheetVisibility.Visible Then
                                    worksheet.Visibility = SheetVisibility.Visible
                                    ReportModified = True
                                End If
                                hideSheet = False
                            End If
                        End If

                        ' Row and column tags are ignored on a sheet being hidden.
                        If Not hideSheet Then

                            If VisibleRangeRowMark > -1 Then
                                ' Starts at row 1 because row 0 holds the {SCANROWS} marker
                                ' itself; {HIDEROW} or {SHOWROW} in the marked column sets that
                                ' row's state.
                                For i = 1 To worksheetRange.LastRowIndex
                                    Dim cell As ExcelCell = worksheet.Cells(i, VisibleRangeRowMark)
                                    If Not IsNothing(cell.Value) Then
                                        If cell.ValueType = CellValueType.String Then
                                            If cell.Value.ToString.ToUpper = "{HIDEROW}".ToUpper Then
                                                Dim row As ExcelRow = worksheet.Rows(i)
                                                If Not row.Hidden Then
                                                    row.Hidden = True
                                                    ReportModified = True
                                                End If
                                            ElseIf cell.Value.ToString.ToUpper = "{SHOWROW}".ToUpper Then
                                                Dim row As ExcelRow = worksheet.Rows(i)
                                                If row.Hidden Then
                                                    row.Hidden = False
                                                    ReportModified = True
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If

                            If VisibleRangeColumnMark > -1 Then
                                ' Starts at column 1, past the {SCANCOLUMNS} marker, and applies
                                ' {HIDECOLUMN} or {SHOWCOLUMN} found in the marked row.
                                For i = 1 To worksheetRange.LastColumnIndex
                                    Dim cell As ExcelCell = worksheet.Cells(VisibleRangeColumnMark, i)
                                    If Not IsNothing(cell.Value) Then
                                        If cell.ValueType = CellValueType.String Then
                                            If cell.Value.ToString.ToUpper = "{HIDECOLUMN}".ToUpper Then
                                                Dim column As ExcelColumn = worksheet.Columns(i)
                                                If Not column.Hidden Then
                                                    column.Hidden = True
                                                    ReportModified = True
                                                End If
                                            ElseIf cell.Value.ToString.ToUpper = "{SHOWCOLUMN}".ToUpper Then
                                                Dim column As ExcelColumn = worksheet.Columns(i)
                                                If column.Hidden Then
                                                    column.Hidden = False
                                                    ReportModified = True
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If

                        End If

                    End If

                End If
            Next

        Catch ex As Exception
            ' Any failure while loading, merging or tagging returns the exception message without
            ' saving.
            Return ex.Message
        End Try

        Try
            ' Saving writes over the report file itself; a save error is returned as its message.
            If ReportModified Then SpreadsheetFile.Save(ReportFile)
        Catch ex As Exception
            Return ex.Message
        End Try

        ' An empty string is the success result that callers can tell apart from the error
        ' messages above.
        Return ""

    End Function

End Class
End Namespace
