' Exports the estimate's overhead named ranges as flat tables, each on a new worksheet of the
' given workbook. DealWithNamedRanged walks ListOfRanges in order and adds an "NR_" worksheet
' whenever the source sheet name changes. For each range, the branch chosen by its
' KindOfOverheadSheet writes the header row once per output sheet, then appends data rows tagged
' with the estimate file name and VersionID. The output sheet, next row, header flag, last source
' column and per-column date tables are shared by all ranges of one source sheet and reset or
' rebuilt when the sheet changes. Columns whose header is blank or "{MUST_DELETE}" are deleted
' before each sheet switch and once more at the end.
Imports SpreadsheetGear
Namespace QDAPI
Partial Public Class clQDVAnalytics

    ''' <summary> Deal with all named ranges of the estimate
    ''' </summary>
    Private Sub DealWithNamedRanged(ByRef TheWorkbook As IWorkbook, ListOfRanges As List(Of OverheadNamedRange), VersionID As String)

        ' Name of the source sheet whose ranges are being written. It starts empty, so the first
        ' handled range with a non-empty SheetName opens the first output sheet. Ranges of one
        ' source sheet must be adjacent in ListOfRanges, or a second output sheet is added for the
        ' same source sheet.
        Dim CurrentSheetName As String = ""
        ' Next free row on the output sheet. Row 0 always holds the headers, so this is reset to 1
        ' each time a new output sheet is added.
        Dim CurrentLine As Integer = 0
        Dim TheDatesSheet As IWorksheet = Nothing
        ' Becomes True once a branch has written the header row and SHEETTYPE name for the current
        ' output sheet. Later ranges of the same sheet then skip that setup and only append rows
        ' under the existing headers.
        Dim RegularSheetExist As Boolean = False
        ' Index of the last source column to export. It is set during the one-time header setup,
        ' and later ranges on the same output sheet reuse it.
        Dim LastDateColumn = 0
        ' Date of each date column, keyed by the column's offset from the first date column (18, 8
        ' or 12 depending on the branch). Filled by the CashData, TimeFrameM and TimeFrameW setups
        ' and read back while writing their rows.
        Dim TheSavedSpecialDates As New Dictionary(Of Integer, Date)
        ' Text form of each date column under the same offset keys, written to the "Date_as_Text"
        ' column.
        Dim TheSavedDatesAsString As New Dictionary(Of String, String)
        ' Value type of each date column under the same offset keys ("COST", "RATE", "TIME" or
        ' empty). Used by TimeFrameM and TimeFrameW to skip some columns.
        Dim WorkloadSpecialDatesAsString As New Dictionary(Of String, String)
        ' The file name of the estimate without its extension becomes the first column of every
        ' data row.
        Dim EstimateName As String = System.IO.Path.GetFileNameWithoutExtension(_Estimate.FullPathOnDisk)

        ' Row 10 of the Planner source sheet, captured during the Planner header setup. Its cell
        ' comments give default statuses for cells that carry none.
        Dim Statusrange As IRange = Nothing
        For Each namedRange In ListOfRanges
            ' Unknown ranges are skipped before the sheet-change check, so they never open an
            ' output sheet.
            If namedRange.KindOfSheet = KindOfOverheadSheet.Unknown Then Continue For

            ' A change of source sheet closes the current output sheet and opens a new one.
            If namedRange.SheetName <> CurrentSheetName Then

                ' Nothing only on the very first switch, when no output sheet exists yet to tidy.
                If (Not IsNothing(TheDatesSheet)) Then
                    ' Walks columns from right to left so that deleting a column does not shift
                    ' the columns still to be visited.
                    For i = TheDatesSheet.UsedRange.ColumnCount - 1 To 0 Step -1
                        ' Blank headers and headers marked "{MUST_DELETE}" are both removed,
                        ' together with any data written under them.
                        If TheDatesSheet.Cells(0, i).Text = "{MUST_DELETE}" OrElse TheDatesSheet.Cells(0, i).Text = "" Then
                            TheDatesSheet.Range(0, i, 0, i).EntireColumn.Delete()
                        End If

                    Next

                End If

                ' The sheet is added before the Select Case runs, so a kind that falls to Case
                ' Else still leaves an output sheet behind.
                TheDatesSheet = TheWorkbook.Worksheets.Add()
                ' Padding with 31 spaces and then cutting to 31 characters makes Substring succeed
                ' for short names and caps long ones. For example, "NR_" plus a 40-character name
                ' keeps only its first 31 characters; Trim then drops the padding from short
                ' names.
                TheDatesSheet.Name = ("NR_" & GetEnglishNativeNames(namedRange) & Space(31)).Substring(0, 31).Trim()
                CurrentSheetName = namedRange.SheetName
                ' Data starts at row 1 because row 0 is reserved for headers.
                CurrentLine = 1
                RegularSheetExist = False
            End If

            Select Case namedRange.KindOfSheet

                ' User ranges have their own headers in the range's first row. Each field becomes
                ' a column of the output sheet, and several User ranges on one sheet share columns
                ' when their field names match.
                Case KindOfOverheadSheet.User
                    ' True once one non-empty field column has written the three identity columns
                    ' for the range's rows, so later field columns only write their values.
                    Dim specialUserRangeFirstLineFilled As Boolean = False
                    ' Tall header row; together with the 90-degree orientation set below, this
                    ' keeps long vertical headers readable.
                    TheDatesSheet.Range(0, 0, 0, 0).EntireRow.RowHeight = 250

                    TheDatesSheet.Cells(0, 0).Value = "Source estimate name"
                    TheDatesSheet.Cells(0, 1).Value = "Source estimate version"
                    TheDatesSheet.Cells(0, 2).Value = "Range_Name"

                    ' Counts the data rows written for this range, i.e. RowCount minus the header
                    ' row when at least one field is non-empty, and 0 otherwise.
                    Dim specialUserRangeLineCounter As Integer = 0
                    For indexColumn = 0 To namedRange.RefersToRange.ColumnCount - 1

                        ' Field name from the range's header row, trimmed, with spaces turned into
                        ' underscores.
                        Dim UserFieldName As String = namedRange.RefersToRange.Cells(0, indexColumn).Text.Trim().Replace(" ", "_")

                        Dim UserFieldNameLower As String = UserFieldName.ToLower()

                        Dim foundAtColumn As Integer = -1

                        ' All field columns of one range write to the same block of rows, because
                        ' CurrentLine is only advanced after the field loop.
                        Dim LineForSpecialRange = CurrentLine

                        ' Fields with a blank header are skipped, and their values are not
                        ' exported.
                        If UserFieldName <> "" Then

                            ' Searches the existing headers from column 3 onwards, ignoring case,
                            ' so a field already created by an earlier User range is reused rather
                            ' than duplicated.
                            For tmpIndexColumn As Integer = 3 To TheDatesSheet.UsedRange.ColumnCount - 1
                                If TheDatesSheet.Cells(0, tmpIndexColumn).Text.ToLower() = UserFieldNameLower Then
                                    foundAtColumn = tmpIndexColumn
                                    Exit For
                                End If
                            Next tmpIndexColumn

                            ' A new field is appended just right of the used area.
                            If foundAtColumn = -1 Then foundAtColumn = TheDatesSheet.UsedRange.ColumnCount
                            ' Keeps new fields from overwriting the three identity columns 0 to 2.
                            If foundAtColumn < 3 Then foundAtColumn = 3

                            ' Rewrites the header with this range's own casing, so the last range
                            ' to use a field decides how its header is spelled.
                            TheDatesSheet.Cells(0, foundAtColumn).Value = namedRange.RefersToRange.Cells(0, indexColumn).Text.Trim().Replace(" ", "_")
                            ' Row 0 of the range is its header, so data starts at range row 1.
                            ' Data row k lands on output row CurrentLine + k: with CurrentLine 1
                            ' and a 4-row range, values go to rows 2, 3 and 4.
                            For specialLine As Integer = 1 To namedRange.RefersToRange.RowCount - 1
                                ' Only the first non-empty field writes estimate name, version and
                                ' range name, and counts the rows, so each row is counted once
                                ' however many fields there are.
                                If Not specialUserRangeFirstLineFilled Then

                                    TheDatesSheet.Cells(LineForSpecialRange + specialLine, 0).Value = EstimateName
                                    TheDatesSheet.Cells(LineForSpecialRange + specialLine, 1).Value = VersionID
                                    TheDatesSheet.Cells(LineForSpecialRange + specialLine, 2).Value = namedRange.Name
                                    specialUserRangeLineCounter += 1
                                End If
                                TheDatesSheet.Cells(LineForSpecialRange + specialLine, foundAtColumn).Value = namedRange.RefersToRange.Cells(specialLine, indexColumn).Value
                            Next
                            specialUserRangeFirstLineFilled = True
                        End If
                    Next

                    ' Continuing the example, 3 data rows move CurrentLine from 1 to 4, and the
                    ' next User range writes from row 5.
                    CurrentLine += specialUserRangeLineCounter
                    ' Turns every header written so far to vertical text, including fields added
                    ' by this range.
                    TheDatesSheet.Range(0, 0, 0, TheDatesSheet.UsedRange.ColumnCount - 1).Cells.Orientation = 90

                    If Not RegularSheetExist Then
                        ' Marks the output sheet as a regular table, once per sheet.
                        TheDatesSheet.Names.Add("SHEETTYPE", "=""OVERHEAD_REGULAR""")
                        RegularSheetExist = True
                    End If

                ' CashData unpivots monthly cash figures: each non-zero cell becomes one row
                ' holding its date, value and row description.
                Case KindOfOverheadSheet.CashData
                    If Not RegularSheetExist Then
                        ' Defaults to the last used column of the source sheet if row 2 has no
                        ' blank cell from column 18 onwards.
                        LastDateColumn = namedRange.RefersToRange.Worksheet.UsedRange.ColumnCount - 1
                        ' Date columns start at column 18. The first blank cell in row 2 ends
                        ' them: if columns 18 to 29 are filled and 30 is blank, LastDateColumn is
                        ' 29.
                        For i = 18 To namedRange.RefersToRange.Worksheet.UsedRange.ColumnCount - 1
                            If namedRange.RefersToRange.Worksheet.Cells(2, i).Text.Trim() = "" Then
                                LastDateColumn = i - 1
                                Exit For
                            End If
                        Next

                        TheDatesSheet.Cells(0, 0).Value = "Source estimate name"
                        TheDatesSheet.Cells(0, 1).Value = "Source estimate version"
                        TheDatesSheet.Cells(0, 2).Value = "Type_Of_Area"
                        TheDatesSheet.Cells(0, 3).Value = "Description"
                        TheDatesSheet.Cells(0, 4).Value = "Resource"
                        TheDatesSheet.Cells(0, 5).Value = "Date"
                        TheDatesSheet.Cells(0, 5).EntireColumn.NumberFormat = "m/d/yyyy"

                        TheDatesSheet.Cells(0, 6).Value = "Value"
                        TheDatesSheet.Cells(0, 7).Value = "Date_as_Text"

                        TheDatesSheet.Range(0, 0, 0, 0).EntireRow.RowHeight = 250

                        TheDatesSheet.Range(0, 0, 0, 7).Cells.Orientation = 90

                        ' Clears the date tables left by a previous output sheet so the keyed Add
                        ' calls below do not meet existing keys.
                        TheSavedSpecialDates.Clear()
                        TheSavedDatesAsString.Clear()
                        WorkloadSpecialDatesAsString.Clear()
                        For indexYear = 18 To LastDateColumn
                            ' Rows 4 and 5 of each date column hold year and month. CInt fails on
                            ' non-numeric cells, and New DateTime fails on a month outside 1 to
                            ' 12.
                            Dim theYear = CInt(namedRange.RefersToRange.Worksheet.Cells(4, indexYear).Value)
                            Dim theMonth = CInt(namedRange.RefersToRange.Worksheet.Cells(5, indexYear).Value)


                            Dim theDateStartOfMonth = New DateTime(theYear, theMonth, 1)

                            ' Keyed by offset from column 18, so column 18 is key 0 and column 29
                            ' is key 11.
                            TheSavedSpecialDates.Add(indexYear - 18, theDateStartOfMonth)

                            ' Builds the text key from year and month: year 2024 and month 3 give
                            ' "Y2024_M03".
                            TheSavedDatesAsString.Add(CInt(indexYear - 18), "Y" & Format(theDateStartOfMonth.Year, "0000") & "_M" & Format(theDateStartOfMonth.Month, "00"))

                        Next indexYear
                        RegularSheetExist = True

                        ' OVERHEAD_DATES marks sheets holding one row per date and value, as
                        ' opposed to the regular tables.
                        TheDatesSheet.Names.Add("SHEETTYPE", "=""OVERHEAD_DATES""")
                    End If

                    ' Only ranges whose name contains "_Global_Range_" produce rows. The match
                    ' ignores case, and the text after the marker becomes the Type_Of_Area.
                    Dim tmpRangeNameLower As String = namedRange.Name.ToLower()
                    ' InStr is 1-based and returns 0 when the marker is absent, so the test below
                    ' also rejects a marker at the very start of the name.
                    Dim foundAt As Integer = InStr(tmpRangeNameLower, "_Global_Range_".ToLower)
                    If foundAt > 1 Then

                        ' The marker is 14 characters long, so the suffix starts 14 positions
                        ' after it. For "Cash_Global_Range_Listed_Resources", foundAt is 5 and Mid
                        ' from 19 gives "Listed_Resources", in the name's original casing.
                        tmpRangeNameLower = Mid(namedRange.Name, foundAt + 14)
                        For i = 0 To namedRange.RefersToRange.RowCount - 1
                            ' Column 1 of the range is the row description.
                            Dim Description As String = namedRange.RefersToRange.Cells(i, 1).Text
                            Dim Resource As String = ""
                            ' Only the Listed_Resources area carries resource labels, spread over
                            ' range columns 2 to 5. Every other area leaves Resource empty.
                            If tmpRangeNameLower.ToLower() = "Listed_Resources".ToLower() Then
                                ' Reads the top-left cell of the merge area, so a row inside a
                                ' vertically merged description still gets its label.
                                Description = namedRange.RefersToRange.Cells(i, 1, i, 1).MergeArea.Cells(0, 0).Text
                                Dim tmpResource = ""
                                For j = 2 To 5
                                    ' Skips blank labels and a label equal to the last one taken,
                                    ' so one merged cell covering several columns is counted once.
                                    If namedRange.RefersToRange(i, j, i, j).MergeArea.Cells(0, 0).Text.Trim() <> "" AndAlso tmpResource <> namedRange.RefersToRange(i, j, i, j).MergeArea.Cells(0, 0).Text.Trim() Then
                                        tmpResource = namedRange.RefersToRange(i, j, i, j).MergeArea.Cells(0, 0).Text.Trim()
                                        ' Joins the distinct labels with underscores: "Labor",
                                        ' "Labor", "Site A" and a blank give "Labor Site A" here,
                                        ' and "Labor_Site_A" after the replacements below.
                                        If Resource = "" Then
                                            Resource = namedRange.RefersToRange(i, j, i, j).MergeArea.Cells(0, 0).Text.Trim()
                                        Else
                                            Resource &= "_" & namedRange.RefersToRange(i, j, i, j).MergeArea.Cells(0, 0).Text.Trim()
                                        End If
                                    End If
                                Next j
                                ' Spaces and slashes become underscores, and runs of underscores
                                ' are shortened, so the resource reads as one identifier.
                                Resource = Resource.Replace(" ", "_")
                                Resource = Resource.Replace("/", "_")
                                Resource = Resource.Replace("___", "_")
                                Resource = Resource.Replace("__", "_")
                            End If

                            ' The value is read at range column indexYear while its date came from
                            ' worksheet column indexYear. The two line up when the range starts in
                            ' the sheet's first column.
                            For indexYear As Integer = 18 To LastDateColumn
                                ' Blank cells compare equal to 0 under late binding, so empty and
                                ' zero cells both produce no row.
                                If namedRange.RefersToRange.Cells(i, indexYear).Value <> 0 Then


                                    TheDatesSheet.Cells(CurrentLine, 0).Value = EstimateName
                                    TheDatesSheet.Cells(CurrentLine, 1).Value = VersionID
                                    TheDatesSheet.Cells(CurrentLine, 2).Value = tmpRangeNameLower
                                    TheDatesSheet.Cells(CurrentLine, 3).Value = Description
                                    TheDatesSheet.Cells(CurrentLine, 4).Value = Resource
                                    ' Stored as an OLE Automation date number, which the m/d/yyyy
                                    ' format on column 5 displays as a date.
                                    TheDatesSheet.Cells(CurrentLine, 5).Value = TheSavedSpecialDates(indexYear - 18).ToOADate()
                                    TheDatesSheet.Cells(CurrentLine, 6).Value = namedRange.RefersToRange.Cells(i, indexYear).Value
                                    TheDatesSheet.Cells(CurrentLine, 7).Value = TheSavedDatesAsString(indexYear - 18)
                                    CurrentLine += 1

                                End If
                            Next
                        Next i
                    End If
                ' Currencies ranges are copied row by row. The header row names the source
                ' columns, shifted one place right to make room for the estimate currency column.
                Case KindOfOverheadSheet.Currencies
                    If Not RegularSheetExist Then
                        ' Last source column to export, as returned by GetLastColumn for this
                        ' sheet. With 0 or less, no headers are written, but the sheet still
                        ' counts as set up.
                        LastDateColumn = GetLastColumn(namedRange.RefersToRange.Worksheet, 5)
                        If LastDateColumn > 0 Then
                            Dim columnName As String = ""
                            ' Runs one step past LastDateColumn because header i describes source
                            ' column i - 1: header 0 (output column 3) is the estimate currency,
                            ' and source column j sits under header j + 1 at output column j + 4.
                            For i = 0 To LastDateColumn + 1
                                Select Case i
                                    Case 0
                                        columnName = "Estimate_Currency"
                                    Case 1
                                        columnName = "ID"
                                    Case 2
                                        columnName = "Currency_Name"
                                    Case 3
                                        columnName = "Rate_Currency_Vs_Estimate_Currency"
                                    Case 4
                                        columnName = "Rate_Estimate_Currency_Vs_Currency"
                                    Case 5
                                        columnName = "Total_Cost_In_Currency"
                                    Case 6
                                        columnName = "Total_Cost_In_Estimate_Currency"
                                    Case 7
                                        columnName = "Distribution_Of_Costs"
                                    Case 8
                                        columnName = "Total_Selling_Price_In_Currency"
                                    Case 9
                                        columnName = "Total_Selling_Price_In_Estimate_Currency"
                                    Case 10
                                        columnName = "Distribution_Of_Selling_Prices"
                                    Case Else
                                        ' Past the fixed names, the header is built from rows 7, 8
                                        ' and 9 of the source column, joined with underscores and
                                        ' skipping blank parts: "A", "", "C" give "A_C".
                                        columnName = namedRange.RefersToRange.Worksheet.Cells(7, i - 1).Text.Trim() & IIf(namedRange.RefersToRange.Worksheet.Cells(8, i - 1).Text.Trim() <> "", "_" & namedRange.RefersToRange.Worksheet.Cells(8, i - 1).Text.Trim(), "") & IIf(namedRange.RefersToRange.Worksheet.Cells(9, i - 1).Text.Trim() <> "", "_" & namedRange.RefersToRange.Worksheet.Cells(9, i - 1).Text.Trim(), "")
                                        ' A composed name of exactly "__" marks the column for
                                        ' deletion at the cleanup pass.
                                        If columnName = "__" Then columnName = "{MUST_DELETE}"
                                End Select
                                TheDatesSheet.Cells(0, i + 3).Value = columnName
                            Next

                            TheDatesSheet.Cells(0, 0).Value = "Source estimate name"
                            TheDatesSheet.Cells(0, 1).Value = "Source estimate version"
                            TheDatesSheet.Cells(0, 2).Value = "Type_Of_Area"
                            TheDatesSheet.Range(0, 0, 0, 0).EntireRow.RowHeight = 250
                            ' LastDateColumn + 4 is the output column of the last header written
                            ' by the loop above.
                            TheDatesSheet.Range(0, 0, 0, LastDateColumn + 4).Cells.Orientation = 90

                        End If
                        RegularSheetExist = True

                        TheDatesSheet.Names.Add("SHEETTYPE", "=""OVERHEAD_REGULAR""")
                    End If

                    ' The area type comes from the range name's suffix, ignoring case: "_Base",
                    ' "_Options" or "_Overhead". Any other name leaves it empty. The same rule is
                    ' repeated in each branch below.
                    Dim typeOfArea As String = ""
                    If namedRange.Name.ToLower().EndsWith("_Base".ToLower()) Then
                        typeOfArea = "CORE_AREA"
                    ElseIf namedRange.Name.ToLower().EndsWith("_Options".ToLower()) Then
                        typeOfArea = "OPTIONAL_AREA"
                    ElseIf namedRange.Name.ToLower().EndsWith("_Overhead".ToLower()) Then
                        typeOfArea = "OVERHEAD_MINUTE_AREA"
                    End If

                    For i = 0 To namedRange.RefersToRange.RowCount - 1

                        ' Source column j goes to output column 4 + j, under the header built from
                        ' the same source column.
                        For j = 0 To LastDateColumn
                            TheDatesSheet.Cells(CurrentLine, 4 + j).Value = namedRange.RefersToRange.Cells(i, j).Value
                        Next

                        ' The estimate currency is the same for every row. It is read from row 2,
                        ' column 5 of the source sheet and fills the Estimate_Currency column.
                        TheDatesSheet.Cells(CurrentLine, 3).Value = namedRange.RefersToRange.Worksheet.Cells(2, 5).Text.Trim

                        TheDatesSheet.Cells(CurrentLine, 2).Value = typeOfArea
                        TheDatesSheet.Cells(CurrentLine, 1).Value = VersionID
                        TheDatesSheet.Cells(CurrentLine, 0).Value = EstimateName
                        CurrentLine += 1

                    Next

                ' CustomColumns ranges are copied row by row, with source column j going straight
                ' under header j at output column j + 3.
                Case KindOfOverheadSheet.CustomColumns
                    If Not RegularSheetExist Then
                        LastDateColumn = GetLastColumn(namedRange.RefersToRange.Worksheet, 5)
                        If LastDateColumn > 0 Then
                            Dim columnName As String = ""
                            For i = 0 To LastDateColumn
                                ' Source columns past index 4 have no case here, so they reuse the
                                ' last assigned name.
                                Select Case i
                                    Case 0
                                        columnName = "Column_ID"
                                    Case 1
                                        columnName = "Column_Name"
                                    Case 2
                                        columnName = "Is_Part_Of_Cost"
                                    Case 3
                                        columnName = "Is_Part_Of_Selling_Price"
                                    Case 4
                                        columnName = "Value"
                                End Select
                                TheDatesSheet.Cells(0, i + 3).Value = columnName
                            Next

                            TheDatesSheet.Cells(0, 0).Value = "Source estimate name"
                            TheDatesSheet.Cells(0, 1).Value = "Source estimate version"
                            TheDatesSheet.Cells(0, 2).Value = "Type_Of_Area"
                            TheDatesSheet.Range(0, 0, 0, 0).EntireRow.RowHeight = 250
                            ' LastDateColumn + 3 is the output column of the last header written
                            ' above.
                            TheDatesSheet.Range(0, 0, 0, LastDateColumn + 3).Cells.Orientation = 90

                        End If
                        RegularSheetExist = True

                        TheDatesSheet.Names.Add("SHEETTYPE", "=""OVERHEAD_REGULAR""")
                    End If

                    Dim typeOfArea As String = ""
                    If namedRange.Name.ToLower().EndsWith("_Base".ToLower()) Then
                        typeOfArea = "CORE_AREA"
                    ElseIf namedRange.Name.ToLower().EndsWith("_Options".ToLower()) Then
                        typeOfArea = "OPTIONAL_AREA"
                    ElseIf namedRange.Name.ToLower().EndsWith("_Overhead".ToLower()) Then
                        typeOfArea = "OVERHEAD_MINUTE_AREA"
                    End If

                    For i = 0 To namedRange.RefersToRange.RowCount - 1

                        For j = 0 To LastDateColumn
                            TheDatesSheet.Cells(CurrentLine, 3 + j).Value = namedRange.RefersToRange.Cells(i, j).Value
                        Next

                        TheDatesSheet.Cells(CurrentLine, 2).Value = typeOfArea
                        TheDatesSheet.Cells(CurrentLine, 1).Value = VersionID
                        TheDatesSheet.Cells(CurrentLine, 0).Value = EstimateName
                        CurrentLine += 1

                    Next

                ' Families, Manufacturers, Suppliers and UserDefinedFields share one layout: a
                ' Name column followed by columns named from the sheet's header rows.
                Case KindOfOverheadSheet.Families, KindOfOverheadSheet.Manufacturers, KindOfOverheadSheet.Suppliers, KindOfOverheadSheet.UserDefinedFields
                    If Not RegularSheetExist Then

                        LastDateColumn = GetLastColumn(namedRange.RefersToRange.Worksheet, 5)
                        ' Pre-marks output header columns 0 to 10. Any of them the header code
                        ' below does not overwrite is removed at cleanup, so a short source sheet
                        ' leaves no empty placeholder columns.
                        TheDatesSheet.Range(0, 0, 0, 10).Value = "{MUST_DELETE}"
                        If LastDateColumn > 0 Then
                            Dim columnName As String = ""
                            For i = 0 To LastDateColumn
                                If i = 0 Then
                                    columnName = "Name"
                                Else
                                    ' Header built from rows 7, 8 and 9 of the same source column,
                                    ' joined with underscores and skipping blank parts.
                                    columnName = namedRange.RefersToRange.Worksheet.Cells(7, i).Text.Trim() & IIf(namedRange.RefersToRange.Worksheet.Cells(8, i).Text.Trim() <> "", "_" & namedRange.RefersToRange.Worksheet.Cells(8, i).Text.Trim(), "") & IIf(namedRange.RefersToRange.Worksheet.Cells(9, i).Text.Trim() <> "", "_" & namedRange.RefersToRange.Worksheet.Cells(9, i).Text.Trim(), "")
                                    If columnName = "__" Then columnName = "{MUST_DELETE}"
                                End If
                                TheDatesSheet.Cells(0, i + 3).Value = columnName
                            Next


                        End If

                        ' These fixed headers are written even when LastDateColumn is 0 or less,
                        ' unlike the Currencies and CustomColumns branches.
                        TheDatesSheet.Cells(0, 0).Value = "Source estimate name"
                        TheDatesSheet.Cells(0, 1).Value = "Source estimate version"
                        TheDatesSheet.Cells(0, 2).Value = "Type_Of_Area"
                        ' Overwrites the "Name" already written at output column 3 by the loop for
                        ' i = 0 with the same text.
                        TheDatesSheet.Cells(0, 3).Value = "Name"

                        TheDatesSheet.Range(0, 0, 0, 0).EntireRow.RowHeight = 250
                        TheDatesSheet.Range(0, 0, 0, LastDateColumn + 3).Cells.Orientation = 90

                        RegularSheetExist = True

                        TheDatesSheet.Names.Add("SHEETTYPE", "=""OVERHEAD_REGULAR""")
                    End If

                    Dim typeOfArea As String = ""
                    If namedRange.Name.ToLower().EndsWith("_Base".ToLower()) Then
                        typeOfArea = "CORE_AREA"
                    ElseIf namedRange.Name.ToLower().EndsWith("_Options".ToLower()) Then
                        typeOfArea = "OPTIONAL_AREA"
                    ElseIf namedRange.Name.ToLower().EndsWith("_Overhead".ToLower()) Then
                        typeOfArea = "OVERHEAD_MINUTE_AREA"
                    End If

                    For i = 0 To namedRange.RefersToRange.RowCount - 1

                        For j = 0 To LastDateColumn
                            TheDatesSheet.Cells(CurrentLine, 3 + j).Value = namedRange.RefersToRange.Cells(i, j).Value
                        Next

                        TheDatesSheet.Cells(CurrentLine, 2).Value = typeOfArea
                        TheDatesSheet.Cells(CurrentLine, 1).Value = VersionID
                        TheDatesSheet.Cells(CurrentLine, 0).Value = EstimateName
                        CurrentLine += 1

                    Next

                ' ListBox ranges are copied row by row, with ID and Name first and the remaining
                ' columns named from the sheet's header rows.
                Case KindOfOverheadSheet.ListBox
                    If Not RegularSheetExist Then


                        LastDateColumn = GetLastColumn(namedRange.RefersToRange.Worksheet, 5)
                        If LastDateColumn > 0 Then
                            Dim columnName As String = ""
                            For i = 0 To LastDateColumn
                                Select Case i
                                    Case 0
                                        columnName = "ID"
                                    Case 1
                                        columnName = "Name"
                                    Case Else
                                        columnName = namedRange.RefersToRange.Worksheet.Cells(7, i).Text.Trim() & IIf(namedRange.RefersToRange.Worksheet.Cells(8, i).Text.Trim() <> "", "_" & namedRange.RefersToRange.Worksheet.Cells(8, i).Text.Trim(), "") & IIf(namedRange.RefersToRange.Worksheet.Cells(9, i).Text.Trim() <> "", "_" & namedRange.RefersToRange.Worksheet.Cells(9, i).Text.Trim(), "")
                                        ' A "__" name is dropped at cleanup. An empty one first
                                        ' tries the three header rows above, rows 4 to 6, built
                                        ' the same way.
                                        If columnName = "__" Then
                                            columnName = "{MUST_DELETE}"
                                        ElseIf columnName = "" Then
                                            columnName = namedRange.RefersToRange.Worksheet.Cells(4, i).Text.Trim() & IIf(namedRange.RefersToRange.Worksheet.Cells(5, i).Text.Trim() <> "", "_" & namedRange.RefersToRange.Worksheet.Cells(5, i).Text.Trim(), "") & IIf(namedRange.RefersToRange.Worksheet.Cells(6, i).Text.Trim() <> "", "_" & namedRange.RefersToRange.Worksheet.Cells(6, i).Text.Trim(), "")
                                        End If
                                End Select

                                TheDatesSheet.Cells(0, i + 3).Value = columnName
                            Next

                            TheDatesSheet.Cells(0, 0).Value = "Source estimate name"
                            TheDatesSheet.Cells(0, 1).Value = "Source estimate version"
                            TheDatesSheet.Cells(0, 2).Value = "Type_Of_Area"
                            TheDatesSheet.Range(0, 0, 0, 0).EntireRow.RowHeight = 250
                            TheDatesSheet.Range(0, 0, 0, LastDateColumn + 3).Cells.Orientation = 90

                        End If
                        RegularSheetExist = True

                        TheDatesSheet.Names.Add("SHEETTYPE", "=""OVERHEAD_REGULAR""")
                    End If

                    Dim typeOfArea As String = ""
                    If namedRange.Name.ToLower().EndsWith("_Base".ToLower()) Then
                        typeOfArea = "CORE_AREA"
                    ElseIf namedRange.Name.ToLower().EndsWith("_Options".ToLower()) Then
                        typeOfArea = "OPTIONAL_AREA"
                    ElseIf namedRange.Name.ToLower().EndsWith("_Overhead".ToLower()) Then
                        typeOfArea = "OVERHEAD_MINUTE_AREA"
                    End If

                    For i = 0 To namedRange.RefersToRange.RowCount - 1

                        For j = 0 To LastDateColumn
                            TheDatesSheet.Cells(CurrentLine, 3 + j).Value = namedRange.RefersToRange.Cells(i, j).Value
                        Next

                        TheDatesSheet.Cells(CurrentLine, 2).Value = typeOfArea
                        TheDatesSheet.Cells(CurrentLine, 1).Value = VersionID
                        TheDatesSheet.Cells(CurrentLine, 0).Value = EstimateName
                        CurrentLine += 1

                    Next

                ' Material ranges are copied row by row. Twelve fixed names cover source columns 0
                ' to 11, and later columns are named from the header rows.
                Case KindOfOverheadSheet.Material
                    If Not RegularSheetExist Then


                        LastDateColumn = GetLastColumn(namedRange.RefersToRange.Worksheet, 5)
                        If LastDateColumn > 0 Then
                            Dim columnName As String = ""
                            For i = 0 To LastDateColumn
                                Select Case i
                                    Case 0
                                        columnName = "ID"
                                    Case 1
                                        columnName = "Name"
                                    Case 2
                                        columnName = "Public_Cost"
                                    Case 3
                                        columnName = "Average_Rebate"
                                    Case 4
                                        columnName = "Cost_After_Rebate"
                                    Case 5
                                        columnName = "Negotiation"
                                    Case 6
                                        columnName = "Net_Cost"
                                    Case 7
                                        columnName = "Distribution_Of_Cost"
                                    Case 8
                                        columnName = "Relative_Selling_Factor"
                                    Case 9
                                        columnName = "Selling_Factor"
                                    Case 10
                                        columnName = "Selling_Price"
                                    Case 11
                                        columnName = "Distribution_Of_Selling_Price"
                                    Case Else
                                        columnName = namedRange.RefersToRange.Worksheet.Cells(7, i).Text.Trim() & IIf(namedRange.RefersToRange.Worksheet.Cells(8, i).Text.Trim() <> "", "_" & namedRange.RefersToRange.Worksheet.Cells(8, i).Text.Trim(), "") & IIf(namedRange.RefersToRange.Worksheet.Cells(9, i).Text.Trim() <> "", "_" & namedRange.RefersToRange.Worksheet.Cells(9, i).Text.Trim(), "")
                                        ' Same fallback as for ListBox: "__" marks the column for
                                        ' deletion, and an empty name is rebuilt from rows 4 to 6.
                                        If columnName = "__" Then
                                            columnName = "{MUST_DELETE}"
                                        ElseIf columnName = "" Then
                                            columnName = namedRange.RefersToRange.Worksheet.Cells(4, i).Text.Trim() & IIf(namedRange.RefersToRange.Worksheet.Cells(5, i).Text.Trim() <> "", "_" & namedRange.RefersToRange.Worksheet.Cells(5, i).Text.Trim(), "") & IIf(namedRange.RefersToRange.Worksheet.Cells(6, i).Text.Trim() <> "", "_" & namedRange.RefersToRange.Worksheet.Cells(6, i).Text.Trim(), "")
                                        End If
                                End Select

                                TheDatesSheet.Cells(0, i + 3).Value = columnName
                            Next

                            TheDatesSheet.Cells(0, 0).Value = "Source estimate name"
                            TheDatesSheet.Cells(0, 1).Value = "Source estimate version"
                            TheDatesSheet.Cells(0, 2).Value = "Type_Of_Area"
                            TheDatesSheet.Range(0, 0, 0, 0).EntireRow.RowHeight = 250
                            TheDatesSheet.Range(0, 0, 0, LastDateColumn + 3).Cells.Orientation = 90

                        End If
                        RegularSheetExist = True

                        TheDatesSheet.Names.Add("SHEETTYPE", "=""OVERHEAD_REGULAR""")
                    End If

                    Dim typeOfArea As String = ""
                    If namedRange.Name.ToLower().EndsWith("_Base".ToLower()) Then
                        typeOfArea = "CORE_AREA"
                    ElseIf namedRange.Name.ToLower().EndsWith("_Options".ToLower()) Then
                        typeOfArea = "OPTIONAL_AREA"
                    ElseIf namedRange.Name.ToLower().EndsWith("_Overhead".ToLower()) Then
                        typeOfArea = "OVERHEAD_MINUTE_AREA"
                    End If

                    For i = 0 To namedRange.RefersToRange.RowCount - 1

                        For j = 0 To LastDateColumn
                            TheDatesSheet.Cells(CurrentLine, 3 + j).Value = namedRange.RefersToRange.Cells(i, j).Value
                        Next

                        TheDatesSheet.Cells(CurrentLine, 2).Value = typeOfArea
                        TheDatesSheet.Cells(CurrentLine, 1).Value = VersionID
                        TheDatesSheet.Cells(CurrentLine, 0).Value = EstimateName
                        CurrentLine += 1

                    Next

                ' Planner output interleaves two columns for each source column: the cell value,
                ' then a status taken from cell comments.
                Case KindOfOverheadSheet.Planner
                    If Not RegularSheetExist Then


                        LastDateColumn = GetLastColumn(namedRange.RefersToRange.Worksheet, 5)
                        ' Ends as the output column of the last status header, LastDateColumn * 2
                        ' + 4, and bounds the header orientation below.
                        Dim FirstCurveColumn As Integer = LastDateColumn
                        If LastDateColumn > 0 Then
                            Dim columnName As String = ""
                            Dim CurveName As String = ""
                            For i = 0 To LastDateColumn
                                Select Case i
                                    Case 0
                                        columnName = "Task_Name"
                                    Case 1
                                        columnName = "Start_Date"
                                    Case 2
                                        columnName = "Duration"
                                    Case Else
                                        columnName = namedRange.RefersToRange.Worksheet.Cells(7, i).Text.Trim() & IIf(namedRange.RefersToRange.Worksheet.Cells(8, i).Text.Trim() <> "", "_" & namedRange.RefersToRange.Worksheet.Cells(8, i).Text.Trim(), "") & IIf(namedRange.RefersToRange.Worksheet.Cells(9, i).Text.Trim() <> "", "_" & namedRange.RefersToRange.Worksheet.Cells(9, i).Text.Trim(), "")
                                        If columnName = "__" Then
                                            columnName = "{MUST_DELETE}"
                                        End If
                                        ' Built the same way as columnName, then prefixed with
                                        ' "Curve_" so each status column can be told apart from
                                        ' its value column.
                                        CurveName = namedRange.RefersToRange.Worksheet.Cells(7, i).Text.Trim() & IIf(namedRange.RefersToRange.Worksheet.Cells(8, i).Text.Trim() <> "", "_" & namedRange.RefersToRange.Worksheet.Cells(8, i).Text.Trim(), "") & IIf(namedRange.RefersToRange.Worksheet.Cells(9, i).Text.Trim() <> "", "_" & namedRange.RefersToRange.Worksheet.Cells(9, i).Text.Trim(), "")
                                        If CurveName = "__" Then
                                            CurveName = "{MUST_DELETE}"
                                        Else
                                            CurveName = "Curve_" & CurveName
                                        End If
                                End Select

                                ' Source column i takes output columns 2i + 3 and 2i + 4: i = 0
                                ' uses 3 and 4, i = 1 uses 5 and 6. For i up to 2, CurveName is
                                ' still empty, so those status columns get a blank header and are
                                ' dropped at cleanup together with their contents.
                                TheDatesSheet.Cells(0, i * 2 + 3).Value = columnName
                                TheDatesSheet.Cells(0, i * 2 + 4).Value = CurveName
                                FirstCurveColumn = i * 2 + 4
                            Next

                            TheDatesSheet.Cells(0, 0).Value = "Source estimate name"
                            TheDatesSheet.Cells(0, 1).Value = "Source estimate version"
                            TheDatesSheet.Cells(0, 2).Value = "Type_Of_Area"


                            ' Output column 5 is the value column of source column 1, Start_Date,
                            ' so it gets a date format.
                            TheDatesSheet.Cells(0, 5).EntireColumn.NumberFormat = "m/d/yyyy"
                            TheDatesSheet.Range(0, 0, 0, 0).EntireRow.RowHeight = 250
                            TheDatesSheet.Range(0, 0, 0, FirstCurveColumn + 3).Cells.Orientation = 90

                        End If
                        RegularSheetExist = True

                        TheDatesSheet.Names.Add("SHEETTYPE", "=""OVERHEAD_REGULAR""")

                        ' Captures row 10 of the source sheet across the exported columns. Its
                        ' comments supply the fallback statuses read in the row loop below.
                        Statusrange = namedRange.RefersToRange.Worksheet.Range(10, 0, 10, LastDateColumn)
                    End If

                    Dim typeOfArea As String = ""
                    If namedRange.Name.ToLower().EndsWith("_Base".ToLower()) Then
                        typeOfArea = "CORE_AREA"
                    ElseIf namedRange.Name.ToLower().EndsWith("_Options".ToLower()) Then
                        typeOfArea = "OPTIONAL_AREA"
                    ElseIf namedRange.Name.ToLower().EndsWith("_Overhead".ToLower()) Then
                        typeOfArea = "OVERHEAD_MINUTE_AREA"
                    End If

                    For i = 0 To namedRange.RefersToRange.RowCount - 1
                        ' Rows with an empty first cell, the task name, are skipped, so
                        ' CurrentLine advances only for written rows.
                        If namedRange.RefersToRange.Cells(i, 0).Text <> "" Then


                            For j = 0 To LastDateColumn
                                TheDatesSheet.Cells(CurrentLine, 3 + j * 2).Value = namedRange.RefersToRange.Cells(i, j).Value
                                Dim Statut As String = ""
                                ' A comment on the cell itself takes priority as its status.
                                If Not IsNothing(namedRange.RefersToRange.Cells(i, j).Comment) Then
                                    Statut = namedRange.RefersToRange.Cells(i, j).Comment.ToString
                                End If

                                ' Otherwise the comment on row 10 of the same worksheet column is
                                ' used, if that row was captured.
                                If Statut = "" AndAlso Not IsNothing(Statusrange) AndAlso Not IsNothing(Statusrange.Cells(0, j).Comment) Then
                                    Statut = Statusrange.Cells(0, j).Comment.ToString
                                End If

                                ' With no comment anywhere, the status defaults to "LINEAR".
                                ' Backslashes are removed before writing.
                                If Statut = "" Then Statut = "LINEAR"
                                TheDatesSheet.Cells(CurrentLine, 4 + j * 2).Value = Statut.Replace("\", "")

                            Next

                            TheDatesSheet.Cells(CurrentLine, 2).Value = typeOfArea
                            TheDatesSheet.Cells(CurrentLine, 1).Value = VersionID
                            TheDatesSheet.Cells(CurrentLine, 0).Value = EstimateName
                            CurrentLine += 1
                        End If

                    Next

                ' TimeFrameM unpivots monthly workload values into one row per non-zero cell,
                ' leaving out columns flagged as cost.
                Case KindOfOverheadSheet.TimeFrameM
                    ' Once any range has set up this output sheet, later TimeFrameM ranges on it
                    ' are skipped entirely, so only the first one is exported.
                    If RegularSheetExist Then Continue For

                    LastDateColumn = GetLastColumn(namedRange.RefersToRange.Worksheet, 5)

                    If LastDateColumn > 0 Then

                        TheDatesSheet.Cells(0, 0).Value = "Source estimate name"
                        TheDatesSheet.Cells(0, 1).Value = "Source estimate version"
                        TheDatesSheet.Cells(0, 2).Value = "Type_Of_Area"
                        TheDatesSheet.Cells(0, 3).Value = "ID"
                        TheDatesSheet.Cells(0, 4).Value = "Name"
                        TheDatesSheet.Cells(0, 5).Value = "Date"
                        TheDatesSheet.Cells(0, 5).EntireColumn.NumberFormat = "m/d/yyyy"

                        TheDatesSheet.Cells(0, 6).Value = "Value"
                        TheDatesSheet.Cells(0, 7).Value = "Date_as_Text"

                        TheDatesSheet.Range(0, 0, 0, 0).EntireRow.RowHeight = 250

                        TheDatesSheet.Range(0, 0, 0, 7).Cells.Orientation = 90

                        TheSavedSpecialDates.Clear()
                        TheSavedDatesAsString.Clear()
                        WorkloadSpecialDatesAsString.Clear()
                        ' Date columns start at column 8. Each header in row 7 names its date, and
                        ' offset 0 is column 8.
                        For columnIndex = 8 To LastDateColumn

                            ' Every header cell from column 8 to LastDateColumn must hold text,
                            ' because ToLower below is called on it.
                            Dim theDateAsString As String = namedRange.RefersToRange.Worksheet.Cells(7, columnIndex).Value

                            Dim theValueType As String = ""
                            ' A "Cost_" prefix, in any case, is cut off the five characters from
                            ' position 6 onwards are kept and the column is flagged COST so its
                            ' values are left out of the rows.
                            If theDateAsString.ToLower().StartsWith("Cost_".ToLower()) Then
                                theDateAsString = Mid(theDateAsString, "Cost_".Length + 1)
                                theValueType = "COST"
                            End If

                            ' Turns the remaining header text into a date through
                            ' GetRealDateFromDateString. That text is also kept as is for the
                            ' Date_as_Text column.
                            Dim theDate As Date = GetRealDateFromDateString(theDateAsString)

                            TheSavedSpecialDates.Add(columnIndex - 8, theDate)

                            TheSavedDatesAsString.Add(CInt(columnIndex - 8), theDateAsString)

                            WorkloadSpecialDatesAsString.Add(CInt(columnIndex - 8), theValueType)

                        Next columnIndex
                        RegularSheetExist = True

                        TheDatesSheet.Names.Add("SHEETTYPE", "=""OVERHEAD_DATES""")

                    End If

                    Dim typeOfArea As String = ""
                    If namedRange.Name.ToLower().EndsWith("_Base".ToLower()) Then
                        typeOfArea = "CORE_AREA"
                    ElseIf namedRange.Name.ToLower().EndsWith("_Options".ToLower()) Then
                        typeOfArea = "OPTIONAL_AREA"
                    ElseIf namedRange.Name.ToLower().EndsWith("_Overhead".ToLower()) Then
                        typeOfArea = "OVERHEAD_MINUTE_AREA"
                    End If

                    For i = 0 To namedRange.RefersToRange.RowCount - 1
                        Dim Reference As String = namedRange.RefersToRange.Cells(i, 0).Text
                        Dim Description As String = namedRange.RefersToRange.Cells(i, 1).Text

                        For indexYear As Integer = 8 To LastDateColumn
                            ' Cost columns produce no rows; every other column produces one row
                            ' per non-zero cell.
                            If WorkloadSpecialDatesAsString(indexYear - 8) <> "COST" Then
                                If namedRange.RefersToRange.Cells(i, indexYear).Value <> 0 Then


                                    TheDatesSheet.Cells(CurrentLine, 0).Value = EstimateName
                                    TheDatesSheet.Cells(CurrentLine, 1).Value = VersionID
                                    TheDatesSheet.Cells(CurrentLine, 2).Value = typeOfArea
                                    TheDatesSheet.Cells(CurrentLine, 3).Value = Reference
                                    TheDatesSheet.Cells(CurrentLine, 4).Value = Description
                                    TheDatesSheet.Cells(CurrentLine, 5).Value = TheSavedSpecialDates(indexYear - 8).ToOADate()
                                    TheDatesSheet.Cells(CurrentLine, 6).Value = namedRange.RefersToRange.Cells(i, indexYear).Value
                                    TheDatesSheet.Cells(CurrentLine, 7).Value = TheSavedDatesAsString(indexYear - 8)

                                    CurrentLine += 1
                                End If

                            End If
                        Next
                    Next


                ' TimeFrameW unpivots weekly values like TimeFrameM but also records the kind of
                ' resource and the type of each value column.
                Case KindOfOverheadSheet.TimeFrameW

                    ' As for TimeFrameM, only the first range to set up this output sheet is
                    ' exported.
                    If RegularSheetExist Then Continue For

                    LastDateColumn = GetLastColumn(namedRange.RefersToRange.Worksheet, 5)


                    If LastDateColumn > 0 Then

                        TheDatesSheet.Cells(0, 0).Value = "Source estimate name"
                        TheDatesSheet.Cells(0, 1).Value = "Source estimate version"
                        TheDatesSheet.Cells(0, 2).Value = "Type_Of_Area"
                        TheDatesSheet.Cells(0, 3).Value = "ID"
                        TheDatesSheet.Cells(0, 4).Value = "Name"

                        TheDatesSheet.Cells(0, 5).Value = "Type_Of_Resource"

                        TheDatesSheet.Cells(0, 6).Value = "Type_Of_Value"

                        TheDatesSheet.Cells(0, 7).Value = "Date"
                        TheDatesSheet.Cells(0, 7).EntireColumn.NumberFormat = "m/d/yyyy"

                        TheDatesSheet.Cells(0, 8).Value = "Value"

                        TheDatesSheet.Cells(0, 9).Value = "Date_as_Text"

                        TheDatesSheet.Range(0, 0, 0, 0).EntireRow.RowHeight = 250

                        TheDatesSheet.Range(0, 0, 0, 9).Cells.Orientation = 90

                        TheSavedSpecialDates.Clear()
                        TheSavedDatesAsString.Clear()
                        WorkloadSpecialDatesAsString.Clear()
                        ' Date columns start at column 12, and offset 0 is column 12.
                        For columnIndex = 12 To LastDateColumn

                            Dim theDateAsString As String = namedRange.RefersToRange.Worksheet.Cells(7, columnIndex).Value

                            Dim theValueType As String = ""
                            ' Prefixes are matched ignoring case: "Rate_", "Time_" and "Cost_" are
                            ' each cut off and set the type. A header with no prefix is kept whole
                            ' and counts as TIME.
                            If theDateAsString.ToLower().StartsWith("Rate_".ToLower()) Then
                                theDateAsString = Mid(theDateAsString, "Rate_".Length + 1)
                                theValueType = "RATE"
                            ElseIf theDateAsString.ToLower().StartsWith("Time_".ToLower()) Then
                                theDateAsString = Mid(theDateAsString, "Time_".Length + 1)
                                theValueType = "TIME"
                            ElseIf theDateAsString.ToLower().StartsWith("Cost_".ToLower()) Then
                                theDateAsString = Mid(theDateAsString, "Cost_".Length + 1)
                                theValueType = "COST"
                            Else
                                theValueType = "TIME"
                            End If

                            Dim theDate As Date = GetRealDateFromDateString(theDateAsString)

                            TheSavedSpecialDates.Add(columnIndex - 12, theDate)

                            TheSavedDatesAsString.Add(CInt(columnIndex - 12), theDateAsString)

                            WorkloadSpecialDatesAsString.Add(CInt(columnIndex - 12), theValueType)

                        Next columnIndex
                        RegularSheetExist = True

                        TheDatesSheet.Names.Add("SHEETTYPE", "=""OVERHEAD_DATES""")

                    End If

                    Dim typeOfArea As String = ""
                    If namedRange.Name.ToLower().EndsWith("_Base".ToLower()) Then
                        typeOfArea = "CORE_AREA"
                    ElseIf namedRange.Name.ToLower().EndsWith("_Options".ToLower()) Then
                        typeOfArea = "OPTIONAL_AREA"
                    ElseIf namedRange.Name.ToLower().EndsWith("_Overhead".ToLower()) Then
                        typeOfArea = "OVERHEAD_MINUTE_AREA"
                    End If

                    For i = 0 To namedRange.RefersToRange.RowCount - 1
                        Dim Reference As String = namedRange.RefersToRange.Cells(i, 0).Text
                        Dim Description As String = namedRange.RefersToRange.Cells(i, 1).Text
                        ' Range column 5 holds the resource kind as shown to the user. It is
                        ' compared, ignoring case, with the application's resource strings for
                        ' time, quantity and cost and turned into TIME, QUANTITY or COST.
                        Dim Resource As String = namedRange.RefersToRange.Cells(i, 5).Text.Trim()
                        ' A blank resource counts as TIME. Text matching none of the three strings
                        ' is written as it stands.
                        If Resource.ToLower() = My.Resources.Time.ToLower() Or Resource = "" Then
                            Resource = "TIME"
                        ElseIf Resource.ToLower() = My.Resources.Quantity.ToLower() Then
                            Resource = "QUANTITY"
                        ElseIf Resource.ToLower() = My.Resources.Cost.ToLower() Then
                            Resource = "COST"
                        End If

                        For indexYear As Integer = 12 To LastDateColumn
                            ' Rate columns produce no rows. Time and cost columns produce one row
                            ' per non-zero cell, with the column's type in Type_Of_Value.
                            If WorkloadSpecialDatesAsString(indexYear - 12) <> "RATE" Then
                                If namedRange.RefersToRange.Cells(i, indexYear).Value <> 0 Then


                                    TheDatesSheet.Cells(CurrentLine, 0).Value = EstimateName
                                    TheDatesSheet.Cells(CurrentLine, 1).Value = VersionID
                                    TheDatesSheet.Cells(CurrentLine, 2).Value = typeOfArea
                                    TheDatesSheet.Cells(CurrentLine, 3).Value = Reference
                                    TheDatesSheet.Cells(CurrentLine, 4).Value = Description
                                    TheDatesSheet.Cells(CurrentLine, 5).Value = Resource
                                    TheDatesSheet.Cells(CurrentLine, 6).Value = WorkloadSpecialDatesAsString(indexYear - 12)
                                    TheDatesSheet.Cells(CurrentLine, 7).Value = TheSavedSpecialDates(indexYear - 12).ToOADate()
                                    TheDatesSheet.Cells(CurrentLine, 8).Value = namedRange.RefersToRange.Cells(i, indexYear).Value
                                    TheDatesSheet.Cells(CurrentLine, 9).Value = TheSavedDatesAsString(indexYear - 12)

                                    CurrentLine += 1
                                End If

                            End If
                        Next
                    Next

                ' Workforce ranges are copied row by row. As with Currencies, headers are shifted
                ' one place right to make room for the list unit column.
                Case KindOfOverheadSheet.Workforce
                    If Not RegularSheetExist Then
                        LastDateColumn = GetLastColumn(namedRange.RefersToRange.Worksheet, 5)
                        If LastDateColumn > 0 Then
                            Dim columnName As String = ""
                            ' Runs one step past LastDateColumn because header i describes source
                            ' column i - 1. Header 0 (output column 3) is the list unit, and
                            ' source column j sits at output column j + 4.
                            For i = 0 To LastDateColumn + 1
                                Select Case i
                                    Case 0
                                        columnName = "Unit_Of_The_List"
                                    Case 1
                                        columnName = "ID"
                                    Case 2
                                        columnName = "Name"
                                    Case 3
                                        columnName = "Unit"
                                    Case 4
                                        columnName = "Number_Of_Unit_Of_List_Per_Unit"
                                    Case 5
                                        columnName = "Rate"
                                    Case 6
                                        columnName = "Currency"
                                    Case 7
                                        columnName = "Rate_In_Estimate_Currency"
                                    Case 8
                                        columnName = "Gross_Time_In_Unit"
                                    Case 9
                                        columnName = "Gross_Time_In_Unit_Of_List"
                                    Case 10
                                        columnName = "Efficiency_Factor"
                                    Case 11
                                        columnName = "Net_Time_In_Unit"
                                    Case 12
                                        columnName = "Net_Time_In_Unit_Of_List"
                                    Case 13
                                        columnName = "Distribution_Of_Times"
                                    Case 14
                                        columnName = "Net_Cost"
                                    Case 15
                                        columnName = "Distribution_Of_Costs"
                                    Case 16
                                        columnName = "Relative_Selling_Factor"
                                    Case 17
                                        columnName = "Selling_Factor"
                                    Case 18
                                        columnName = "Rate_Selling"
                                    Case 19
                                        columnName = "Selling_Price"
                                    Case 20
                                        columnName = "Distribution_Of_Selling_Price"
                                    Case Else
                                        ' Past the fixed names, the header comes from rows 7 to 9
                                        ' of source column i - 1, falling back to rows 4 to 6 when
                                        ' empty.
                                        columnName = namedRange.RefersToRange.Worksheet.Cells(7, i - 1).Text.Trim() & IIf(namedRange.RefersToRange.Worksheet.Cells(8, i - 1).Text.Trim() <> "", "_" & namedRange.RefersToRange.Worksheet.Cells(8, i - 1).Text.Trim(), "") & IIf(namedRange.RefersToRange.Worksheet.Cells(9, i - 1).Text.Trim() <> "", "_" & namedRange.RefersToRange.Worksheet.Cells(9, i - 1).Text.Trim(), "")
                                        If columnName = "__" Then
                                            columnName = "{MUST_DELETE}"
                                        ElseIf columnName = "" Then
                                            columnName = namedRange.RefersToRange.Worksheet.Cells(4, i - 1).Text.Trim() & IIf(namedRange.RefersToRange.Worksheet.Cells(5, i - 1).Text.Trim() <> "", "_" & namedRange.RefersToRange.Worksheet.Cells(5, i - 1).Text.Trim(), "") & IIf(namedRange.RefersToRange.Worksheet.Cells(6, i - 1).Text.Trim() <> "", "_" & namedRange.RefersToRange.Worksheet.Cells(6, i - 1).Text.Trim(), "")
                                        End If
                                End Select

                                TheDatesSheet.Cells(0, i + 3).Value = columnName
                            Next

                            TheDatesSheet.Cells(0, 0).Value = "Source estimate name"
                            TheDatesSheet.Cells(0, 1).Value = "Source estimate version"
                            TheDatesSheet.Cells(0, 2).Value = "Type_Of_Area"
                            TheDatesSheet.Range(0, 0, 0, 0).EntireRow.RowHeight = 250
                            TheDatesSheet.Range(0, 0, 0, LastDateColumn + 4).Cells.Orientation = 90

                        End If
                        RegularSheetExist = True

                        TheDatesSheet.Names.Add("SHEETTYPE", "=""OVERHEAD_REGULAR""")
                    End If

                    Dim typeOfArea As String = ""
                    If namedRange.Name.ToLower().EndsWith("_Base".ToLower()) Then
                        typeOfArea = "CORE_AREA"
                    ElseIf namedRange.Name.ToLower().EndsWith("_Options".ToLower()) Then
                        typeOfArea = "OPTIONAL_AREA"
                    ElseIf namedRange.Name.ToLower().EndsWith("_Overhead".ToLower()) Then
                        typeOfArea = "OVERHEAD_MINUTE_AREA"
                    End If

                    For i = 0 To namedRange.RefersToRange.RowCount - 1

                        For j = 0 To LastDateColumn
                            TheDatesSheet.Cells(CurrentLine, 4 + j).Value = namedRange.RefersToRange.Cells(i, j).Value
                        Next

                        ' The list unit is the same for every row. It is read from row 2, column 8
                        ' of the source sheet and fills the Unit_Of_The_List column.
                        TheDatesSheet.Cells(CurrentLine, 3).Value = namedRange.RefersToRange.Worksheet.Cells(2, 8).Text.Trim

                        TheDatesSheet.Cells(CurrentLine, 2).Value = typeOfArea
                        TheDatesSheet.Cells(CurrentLine, 1).Value = VersionID
                        TheDatesSheet.Cells(CurrentLine, 0).Value = EstimateName
                        CurrentLine += 1

                    Next

                ' Kinds not listed above write nothing, although their output sheet has already
                ' been added.
                Case Else
                    Continue For
            End Select

        Next

        ' Tidies the last output sheet, which no later sheet switch would reach. Walking right to
        ' left keeps deletions from shifting unvisited columns.
        If (Not IsNothing(TheDatesSheet)) Then
            For i = TheDatesSheet.UsedRange.ColumnCount - 1 To 0 Step -1
                If TheDatesSheet.Cells(0, i).Text = "{MUST_DELETE}" OrElse TheDatesSheet.Cells(0, i).Text = "" Then
                    TheDatesSheet.Range(0, i, 0, i).EntireColumn.Delete()
                End If

            Next

        End If

    End Sub
End Class
End Namespace
