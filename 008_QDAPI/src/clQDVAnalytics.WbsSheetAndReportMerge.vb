' Builds and fills the sheets that an analytics export uses from an estimate's WBS workbook.
' PopulateWBS copies the WBS sheet into a new workbook, optionally trims it to one branch, and
' lays the expanded-sheet columns and the option/take columns beside it. GetParentRows and
' PopulateRowWithWBSData then turn one WBS row and its ancestor rows into export values, reading
' from SelectedWorksheet. AppendDataSourceToExcelReport is a shared helper that merges a
' data-source file into an optional copy of a report. It returns an empty string when the merge
' fails.
Imports SpreadsheetGear

Namespace QDAPI
Partial Public Class clQDVAnalytics



    ''' <summary>
    ''' Scans the given row from column 0 up to column 250 for the "[LAST_COLUMN]" marker and
    ''' returns the column just before it. If the marker is absent, the result stays 0. A marker in
    ''' column 0 gives -1.
    ''' </summary>
    Private Function GetLastColumn(Worksheet As IWorksheet, RowToGetInfoFrom As Integer) As Integer
        GetLastColumn = 0
        Dim Column As Integer = 0
        Do
            If Worksheet.Cells(RowToGetInfoFrom, Column).Text = "[LAST_COLUMN]" Then
                GetLastColumn = Column - 1
                Exit Do
            End If
            Column += 1
        Loop Until Column > 250
    End Function

    ''' <summary>
    ''' Returns the Monday of the week that lies weekNumber-1 weeks after 1 January of the year.
    ''' </summary>
    Private Function GetWeekStartDate(weekNumber As Integer, year As Integer) As Date

        Dim firstDayOfYear As New Date(year, 1, 1)
        Dim result As Date = DateAdd(DateInterval.WeekOfYear, weekNumber - 1, firstDayOfYear)
        ' DayOfWeek counts Sunday as 0, so subtracting it and adding 1 moves back to Monday. For
        ' example, a Wednesday (3) moves back 2 days. A Sunday (0) moves forward 1 day, to the
        ' following Monday.
        Return DateAdd(DateInterval.Day, -result.DayOfWeek + 1, result)

    End Function

    ''' <summary>
    ''' Maps a level offset to a worksheet row, for the current row and for each ancestor found in
    ''' RowPositionsInWBS. The offset is the level minus TotalLevels. CurrentRow is read only, even
    ''' though it is passed ByRef.
    ''' </summary>
    Private Function GetParentRows(ByRef CurrentRow As Integer, RowPositionsInWBS As Dictionary(Of String, Integer)) As Dictionary(Of Integer, Integer)
        ' The code on row 2 is the first WBS line, so its level minus 1 is the base that offsets
        ' are measured from. If row 2 is at level 2, a level-4 row gets offset 3, and its
        ' ancestors get offsets 2, 1 and 0.
        Dim TotalLevels As Integer = CommonFunctions.GetLevel(SelectedWorksheet.Cells(2, 0).Text) - 1
        Dim ParentRows As New Dictionary(Of Integer, Integer)

        Dim DealCode As String = SelectedWorksheet.Cells(CurrentRow, 0).Text
        Dim System As String = CommonFunctions.GetSignificantPart(DealCode)
        Dim CurrentLevel As Integer = CommonFunctions.GetLevel(DealCode)

        ' Each level i is added only once and differs from CurrentLevel, so no key is added twice.
        ' Offsets can be zero or negative when i is not above TotalLevels.
        ParentRows.Add((CurrentLevel - TotalLevels), CurrentRow)

        For i = CurrentLevel - 1 To 1 Step -1
            ' Codes are 24 characters made of 3-character segments. Keeping i segments and padding
            ' with zeros gives the ancestor's code. For example, level 2 of "001002003…" becomes
            ' "001002000000000000000000".
            Dim DealCodeBranch As String = DealCode.Substring(0, i * 3)
            DealCodeBranch = DealCodeBranch & "000000000000000000000000"
            DealCodeBranch = DealCodeBranch.Substring(0, 24)
            ' Ancestors with no row in the dictionary are skipped, so the result can have gaps
            ' between offsets.
            If RowPositionsInWBS.ContainsKey(DealCodeBranch) Then
                ParentRows.Add((i - TotalLevels), RowPositionsInWBS(DealCodeBranch))
            End If
        Next

        Return ParentRows

    End Function

    ''' <summary>
    ''' Writes one export row into Values at RowInTarget. Only columns whose key starts with "{Wbs}"
    ''' are handled, and ColumnPositionInWBS must contain each such key. For split columns, it also
    ''' writes each ancestor value at Position plus the level offset from GetParentRows.
    ''' </summary>
    Private Sub PopulateRowWithWBSData(RowInTarget As Integer, RowPositionInSourceWBS As Integer, ByRef Values As SpreadsheetGear.Advanced.Cells.IValues,
                                       ColumnNames As Dictionary(Of String, clQDVAnalytics.ColInfoForExport),
                                       ColumnPositionInWBS As Dictionary(Of String, Integer),
                                       ParentRows As Dictionary(Of Integer, Integer),
                                       DataSourceWasBuiltWithAccurateSellingPrices As Boolean)
        Dim TheValue As Object
        For Each itm As KeyValuePair(Of String, clQDVAnalytics.ColInfoForExport) In ColumnNames
            If itm.Key.StartsWith("{Wbs}") Then
                Dim ColumnInWBS As Integer = ColumnPositionInWBS(itm.Key)
                TheValue = SelectedWorksheet.Cells(RowPositionInSourceWBS, ColumnInWBS).Value
                ' A selling-price-dependent column is marked obsolete when the data source lacked
                ' accurate selling prices. A marker value is then written instead of the real one.
                Dim NeedsAccurateSellingPrice As Boolean = itm.Value.IsSellingPriceDependent
                Dim DataIsObsolete As Boolean = False
                If NeedsAccurateSellingPrice Then
                    If Not DataSourceWasBuiltWithAccurateSellingPrices Then DataIsObsolete = True
                End If
                ' A null source value writes nothing, so the target cell keeps whatever it already
                ' held, and no obsolete marker is written either.
                If Not IsNothing(TheValue) Then
                    Select Case itm.Value.Type
                        ' Booleans are true only for a numeric, nonzero value. Text and zero both
                        ' give False.
                        Case FieldFormat.ABoolean
                            If DataIsObsolete Then
                                Values.SetLogical(RowInTarget, itm.Value.Position, False)
                            Else
                                If IsNothing(TheValue) Then
                                    Values.SetLogical(RowInTarget, itm.Value.Position, False)
                                ElseIf IsNumeric(TheValue) = True Then
                                    If CDbl(TheValue) = 0 Then
                                        Values.SetLogical(RowInTarget, itm.Value.Position, False)
                                    Else
                                        Values.SetLogical(RowInTarget, itm.Value.Position, True)
                                    End If
                                Else
                                    Values.SetLogical(RowInTarget, itm.Value.Position, False)
                                End If
                            End If
                        ' Dates are stored as numbers. An obsolete value writes 1, and a
                        ' non-numeric value leaves the cell unwritten.
                        Case FieldFormat.ADate
                            If DataIsObsolete Then
                                Values.SetNumber(RowInTarget, itm.Value.Position, 1)
                            Else
                                If IsNothing(TheValue) Then
                                    Values.SetNumber(RowInTarget, itm.Value.Position, 0)
                                ElseIf IsNumeric(TheValue) = True Then
                                    Values.SetNumber(RowInTarget, itm.Value.Position, CDbl(TheValue))
                                End If
                            End If
                        ' An obsolete numeric value writes -9999999999.9999, and a non-numeric
                        ' value leaves the cell unwritten.
                        Case FieldFormat.ANumeric
                            If DataIsObsolete Then
                                Values.SetNumber(RowInTarget, itm.Value.Position, -9999999999.9999)
                            Else
                                If IsNothing(TheValue) Then
                                    Values.SetNumber(RowInTarget, itm.Value.Position, 0)
                                ElseIf IsNumeric(TheValue) = True Then
                                    Values.SetNumber(RowInTarget, itm.Value.Position, CDbl(TheValue))
                                End If
                            End If
                        ' An obsolete text value writes "N/A". Otherwise the value is converted
                        ' with CStr.
                        Case FieldFormat.AText
                            If DataIsObsolete Then
                                Values.SetText(RowInTarget, itm.Value.Position, "N/A")
                            Else
                                If Not IsNothing(TheValue) Then
                                    Values.SetText(RowInTarget, itm.Value.Position, CStr(TheValue))
                                End If
                            End If
                    End Select
                End If

                ' Split columns reserve one target column per level. Each parent value is read
                ' from the same WBS column and placed at Position + level offset, using the same
                ' type rules as above.
                If itm.Value.MustSplitInto8Levels Then
                    For Each prnt As KeyValuePair(Of Integer, Integer) In ParentRows
                        Dim ValueParent As Object = SelectedWorksheet.Cells(prnt.Value, ColumnInWBS).Value

                        If Not IsNothing(ValueParent) Then
                            Select Case itm.Value.Type
                                Case FieldFormat.ABoolean
                                    If DataIsObsolete Then
                                        Values.SetLogical(RowInTarget, itm.Value.Position + prnt.Key, False)
                                    Else
                                        If IsNothing(ValueParent) Then
                                            Values.SetLogical(RowInTarget, itm.Value.Position + prnt.Key, False)
                                        ElseIf IsNumeric(ValueParent) = True Then
                                            If CDbl(ValueParent) = 0 Then
                                                Values.SetLogical(RowInTarget, itm.Value.Position + prnt.Key, False)
                                            Else
                                                Values.SetLogical(RowInTarget, itm.Value.Position + prnt.Key, True)
                                            End If
                                        Else
                                            Values.SetLogical(RowInTarget, itm.Value.Position + prnt.Key, False)
                                        End If
                                    End If
                                Case FieldFormat.ADate
                                    If DataIsObsolete Then
                                        Values.SetNumber(RowInTarget, itm.Value.Position + prnt.Key, 1)
                                    Else
                                        If IsNothing(ValueParent) Then
                                            Values.SetNumber(RowInTarget, itm.Value.Position + prnt.Key, 0)
                                        ElseIf IsNumeric(ValueParent) = True Then
                                            Values.SetNumber(RowInTarget, itm.Value.Position + prnt.Key, CDbl(ValueParent))
                                        End If
                                    End If
                                Case FieldFormat.ANumeric
                                    If DataIsObsolete Then
                                        Values.SetNumber(RowInTarget, itm.Value.Position + prnt.Key, -9999999999.9999)
                                    Else
                                        If IsNothing(ValueParent) Then
                                            Values.SetNumber(RowInTarget, itm.Value.Position + prnt.Key, 0)
                                        ElseIf IsNumeric(ValueParent) Then
                                            Values.SetNumber(RowInTarget, itm.Value.Position + prnt.Key, CDbl(ValueParent))
                                        End If
                                    End If
                                Case FieldFormat.AText
                                    If DataIsObsolete Then
                                        Values.SetText(RowInTarget, itm.Value.Position + prnt.Key, "N/A")
                                    Else
                                        If Not IsNothing(ValueParent) Then
                                            Values.SetText(RowInTarget, itm.Value.Position + prnt.Key, CStr(ValueParent))
                                        End If
                                    End If

                            End Select
                        End If

                    Next
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Copies the WBS sheet of the given estimate version into a new TargetWorkbook and returns its
    ''' first sheet as WbsWorksheet. When HeadBranch names a branch, only that branch is kept and
    ''' the product of its ancestors' quantities is returned. It fills the expanded columns, the
    ''' option and take columns, and the OneRow and MainBranchIsAnOption flags.
    ''' </summary>
    Public Sub PopulateWBS(HeadBranch As String, ByRef WbsWorksheet As IWorksheet,
                           ByRef OneRow As Boolean, ByRef TargetWorkbook As IWorkbook, ByRef LastColumnInExpanded As Integer, Version As Integer,
                           ByRef InternalQuantityOfTheBranch As Double, ByRef MainBranchIsAnOption As Boolean)
        ' The output flags start at their defaults here. OneRow is only ever set to True below, so
        ' the caller's starting value matters.
        MainBranchIsAnOption = False
        InternalQuantityOfTheBranch = 1
        ' The WBS workbook is saved to memory and reopened in a new workbook set. All edits below
        ' therefore act on this copy rather than on the estimate's workbook.
        Dim WBSWorkbook As Byte() = _Estimate.GetWBSWorkbook(Version).SaveToMemory(CType(2, FileFormat))
        Dim myWorkbookSet = Factory.GetWorkbookSet
        Dim myWorkbook As IWorkbook = myWorkbookSet.Workbooks.OpenFromMemory(WBSWorkbook)
        WBSWorkbook = Nothing

        Dim SourceWorksheet As IWorksheet = myWorkbook.Worksheets(0)
        Dim ExpandedSource As IWorksheet = myWorkbook.Worksheets(1)

        ' The target workbook is created in the same workbook set as the source copy, so ranges
        ' can be copied between them.
        TargetWorkbook = myWorkbookSet.Workbooks.Add

        WbsWorksheet = TargetWorkbook.Worksheets(0)
        TargetWorkbook.WorkbookSet.BackgroundCalculation = False
        TargetWorkbook.Worksheets.Add()

        WbsWorksheet.WindowInfo.DisplayZeros = False
        TargetWorkbook.WindowInfo.DisplayWorkbookTabs = False

        ' An empty HeadBranch or the top code "001000000000000000000000" means the whole WBS is
        ' used, with a quantity of 1.
        If HeadBranch <> "" And HeadBranch <> "001000000000000000000000" Then
            For row As Integer = 2 To SourceWorksheet.UsedRange.RowCount - 1
                ' Column 220 of the source holds the deal code. The loop finds the branch row and
                ' then walks upward toward row 2.
                If SourceWorksheet.Cells(row, 220).Text = HeadBranch Then
                    Dim _StartDealCode As String = HeadBranch
                    _StartDealCode = Left(_StartDealCode, 24)
                    Dim _SourceRow As Integer = row
                    ' Each time the walk meets the code it is looking for, it multiplies in that
                    ' row's quantity from column 3 and then looks for the parent code. The
                    ' branch's own row is excluded by j < _SourceRow. For example, parent quantity
                    ' 3 and grandparent quantity 2 give 6. This relies on parents lying above
                    ' their children.
                    For j = _SourceRow To 2 Step -1
                        If SourceWorksheet.Cells(j, 220).Text = _StartDealCode Then
                            If IsNumeric(SourceWorksheet.Cells(j, 3).Value) Then
                                If j < _SourceRow Then InternalQuantityOfTheBranch = InternalQuantityOfTheBranch * CDbl(SourceWorksheet.Cells(j, 3).Value)
                            End If
                            ' Dropping the last significant segment and padding with zeros to 24
                            ' characters gives the parent's code.
                            _StartDealCode = CommonFunctions.GetSignificantPart(_StartDealCode)
                            _StartDealCode = Left(_StartDealCode, Len(_StartDealCode) - 3) & "000000000000000000000000"
                            _StartDealCode = Left(_StartDealCode, 24)
                        End If
                    Next
                    Exit For
                End If
            Next
        Else
            InternalQuantityOfTheBranch = 1
        End If

        ' The whole source sheet is copied first. Deleting columns 0 to 219 afterwards shifts
        ' source column 220 to column 0, so all later column numbers are 220 lower than in the
        ' source.
        SourceWorksheet.Range.Copy(WbsWorksheet.Range)

        WbsWorksheet.Outline.SummaryRow = CType(0, SummaryRow)

        WbsWorksheet.Range(0, 0, 0, 219).EntireColumn.Delete()

        ' Trims the copy to the branch. Rows after the branch's last descendant are deleted, then
        ' rows above the branch, so the branch head ends up on row 2.
        If HeadBranch <> "" And HeadBranch <> "001000000000000000000000" Then

            For row As Integer = 2 To WbsWorksheet.UsedRange.RowCount - 1
                If WbsWorksheet.Cells(row, 0).Text = HeadBranch Then
                    Dim _StartDealCode As String = CommonFunctions.GetSignificantPart(HeadBranch)

                    ' If the head is the last used row, the branch has no other rows.
                    If row = WbsWorksheet.UsedRange.RowCount - 1 Then OneRow = True

                    For j = row + 1 To WbsWorksheet.UsedRange.RowCount - 1
                        ' A row belongs to the branch while its code starts with the branch's
                        ' significant part. Padding with 24 spaces keeps Substring in range for
                        ' short or empty cells.
                        If (WbsWorksheet.Cells(j, 0).Text & Space(24)).Substring(0, _StartDealCode.Length) <> _StartDealCode Then
                            ' Only rows after j are deleted, so row j, the first row outside the
                            ' branch, stays as the last used row.
                            If j + 1 <= WbsWorksheet.UsedRange.RowCount - 1 Then
                                WbsWorksheet.Range(j + 1, 0, WbsWorksheet.UsedRange.RowCount - 1, 0).EntireRow.Delete()
                            End If
                            ' When the very next row is already outside the branch, the head has
                            ' no descendants.
                            If j = row + 1 Then
                                OneRow = True
                            End If
                            Exit For
                        End If
                    Next j

                    ' If the head is already on row 2, there are no rows above it to delete.
                    If row - 1 < 2 Then Exit For
                    WbsWorksheet.Range(2, 0, row - 1, 0).EntireRow.Delete()
                    Exit For
                End If
            Next row
        End If

        LastColumnInExpanded = ExpandedSource.UsedRange.ColumnCount - 1

        ' Column widths from the expanded sheet are applied from column 26 onward, the columns
        ' that receive expanded data.
        For Column As Integer = 26 To LastColumnInExpanded
            WbsWorksheet.Range(0, Column, 0, Column).EntireColumn.ColumnWidth = ExpandedSource.Range(0, Column, 0, Column).EntireColumn.ColumnWidth
        Next

        ' The two header rows (10 and 11) of the expanded sheet are first pasted two columns to
        ' the left, which fills columns 24 and 25. Columns 26 onward are then cleared and pasted
        ' again in place, with both paste types, so they line up with the expanded sheet.
        ExpandedSource.Cells(10, 26, 11, LastColumnInExpanded).Copy(WbsWorksheet.Range(0, 24, 1, LastColumnInExpanded - 2), CType(4, PasteType), PasteOperation.None, False, False)
        WbsWorksheet.Range(0, 26, 1, LastColumnInExpanded).Clear()
        ExpandedSource.Cells(10, 26, 11, LastColumnInExpanded).Copy(WbsWorksheet.Range(0, 26, 1, LastColumnInExpanded), CType(8, PasteType), PasteOperation.None, False, False)
        ExpandedSource.Cells(10, 26, 11, LastColumnInExpanded).Copy(WbsWorksheet.Range(0, 26, 1, LastColumnInExpanded), CType(4, PasteType), PasteOperation.None, False, False)

        ' Columns 24 and 25 become separate vertically merged header cells that hold the option
        ' and take captions.
        WbsWorksheet.Cells(0, 24, 1, 25).UnMerge()
        WbsWorksheet.Cells(0, 24, 1, 24).Merge()
        WbsWorksheet.Cells(0, 25, 1, 25).Merge()

        WbsWorksheet.Cells(0, 24).Value = My.Resources.OptionalQuestion
        WbsWorksheet.Cells(0, 25).Value = My.Resources.TakeQuestion

        ' Column 6 holds a 1-based row number in the expanded sheet. The first row that gives -1
        ' ends the loop.
        For row As Integer = 2 To SourceWorksheet.UsedRange.RowCount - 1
            Dim RowInExpanded As Integer = CInt(WbsWorksheet.Cells(row, 6).Value - 1)
            If RowInExpanded = -1 Then
                Exit For
            Else
                ' The matching expanded row is pasted into columns 26 onward, with both paste
                ' types.
                ExpandedSource.Cells(RowInExpanded, 26, RowInExpanded, LastColumnInExpanded).Copy(WbsWorksheet.Range(row, 26, row, LastColumnInExpanded), CType(8, PasteType), PasteOperation.None, False, False)
                ExpandedSource.Cells(RowInExpanded, 26, RowInExpanded, LastColumnInExpanded).Copy(WbsWorksheet.Range(row, 26, row, LastColumnInExpanded), CType(4, PasteType), PasteOperation.None, False, False)

                If row > 2 Then
                    ' Column 8 holds a 1-based model row. Cells that are empty in this row but
                    ' filled in the model take the model's format and value.
                    Dim TheModelRow As Integer = CInt(WbsWorksheet.Cells(row, 8).Value - 1)

                    If TheModelRow > 0 Then
                        For COL As Integer = 26 To LastColumnInExpanded
                            If ExpandedSource.Cells(TheModelRow, COL).Text <> "" Then
                                If ExpandedSource.Cells(RowInExpanded, COL).Text = "" Then
                                    ExpandedSource.Cells(TheModelRow, COL).Copy(WbsWorksheet.Range(row, COL), CType(4, PasteType), PasteOperation.None, False, False)
                                    WbsWorksheet.Cells(row, COL).Value = ExpandedSource.Cells(TheModelRow, COL).Value
                                End If
                            End If
                        Next
                    End If
                Else
                    ' For the head row, the model row's formatting covers all of columns 26 onward
                    ' before empty values are filled from the model.
                    Dim TheModelRow As Integer = CInt(WbsWorksheet.Cells(row, 8).Value - 1)
                    If TheModelRow > 0 Then
                        ExpandedSource.Cells(TheModelRow, 26, TheModelRow, LastColumnInExpanded).Copy(WbsWorksheet.Range(2, 26, 2, LastColumnInExpanded), CType(4, PasteType), PasteOperation.None, False, False)

                        For COL As Integer = 26 To LastColumnInExpanded
                            If ExpandedSource.Cells(TheModelRow, COL).Text <> "" Then
                                If ExpandedSource.Cells(RowInExpanded, COL).Text = "" Then
                                    WbsWorksheet.Cells(row, COL).Value = ExpandedSource.Cells(TheModelRow, COL).Value
                                End If
                            End If
                        Next
                    End If
                    ' The head row is shaded only when the branch has more than one row.
                    If Not OneRow Then WbsWorksheet.Range(2, 26, 2, LastColumnInExpanded).Interior.Color = Colors.Linen
                End If
            End If
        Next row
        ' The format of column 26 is copied into columns 24 and 25 for every row, before those
        ' columns get their own text and fonts below.
        WbsWorksheet.Cells(2, 26, WbsWorksheet.UsedRange.RowCount - 1, 26).Copy(WbsWorksheet.Range(2, 24, WbsWorksheet.UsedRange.RowCount - 1, 25), CType(4, PasteType), PasteOperation.None, False, False)
        WbsWorksheet.Cells(2, 26, WbsWorksheet.UsedRange.RowCount - 1, 26).Font.Bold = True

        ' A positive value in column 4 of the head row marks the main branch as an option.
        If WbsWorksheet.Cells(2, 4).Value > 0 Then MainBranchIsAnOption = True

        ' Every row from 2 up to, but not including, the last used row gets the default "No" and
        ' "Take" entries with fixed font styles.
        For row As Integer = 2 To WbsWorksheet.UsedRange.RowCount - 2
            WbsWorksheet.Cells(row, 25).Value = My.Resources.WordTake
            WbsWorksheet.Cells(row, 24).Value = My.Resources.WordNo
            WbsWorksheet.Cells(row, 24).Font.Color = Colors.Black
            WbsWorksheet.Cells(row, 24).Font.Bold = False
            WbsWorksheet.Cells(row, 25).Font.Color = Colors.DarkGreen
            WbsWorksheet.Cells(row, 25).Font.Bold = False
            WbsWorksheet.Cells(row, 25).Font.Italic = False
            WbsWorksheet.Cells(row, 25).Font.Underline = UnderlineStyle.None
        Next
    End Sub

    ''' <summary>
    ''' Returns the path of the report to open, which may be a temporary copy. If the copy or the
    ''' merge fails, it shows a message and returns an empty string. Temp paths are added to
    ''' TempFilesToKill for the caller to delete.
    ''' </summary>
    Public Shared Function AppendDataSourceToExcelReport(TheResultingReportDataFile As String, TheReportFile As String,
                                                         DonotAddSheets As Boolean, HideDataSourceSheets As Boolean, UseACopy As Boolean,
                                                         ByRef TempFilesToKill As List(Of String)) As String

        Dim ReportFileToMerge As String = ""
        If UseACopy Then
            Dim Extension As String = IO.Path.GetExtension(TheReportFile)
            ' GetTempFileName creates a file at the returned path, so that path is recorded as
            ' well. The report is then copied to a separate path, made by appending the original
            ' extension.
            Dim TempName As String = IO.Path.GetTempFileName
            TempFilesToKill.Add(TempName)
            ReportFileToMerge = TempName & Extension

            Try
                IO.File.Copy(TheReportFile, ReportFileToMerge)
                ' The copy's path is recorded only after the copy succeeds.
                TempFilesToKill.Add(ReportFileToMerge)
            Catch ex As Exception

                MsgBox(String.Format(My.Resources.CannotCopyReportToTemp, TheReportFile, ReportFileToMerge) & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, My.Resources.CannotCopyReportFile)
                Return ""
            End Try

        Else
            ReportFileToMerge = TheReportFile
        End If

        ' With no data-source file, the report, or its copy, is returned unmerged.
        If TheResultingReportDataFile = "" Then
            Return ReportFileToMerge
        End If

        Dim ResultOfMerge As String = MergeDataSourceAndExcelReport(TheResultingReportDataFile, ReportFileToMerge, DonotAddSheets, HideDataSourceSheets)

        ' A non-empty result from the merge is an error text. When it does not mention
        ' Gantt_Transfer (case-insensitive), an extra explanation is added to the message.
        If ResultOfMerge <> "" Then
            If ResultOfMerge.ToLower.Contains("Gantt_Transfer".ToLower) Then
                MsgBox(My.Resources.CannotMergeDataSourceWithReport & vbCrLf & vbCrLf & ResultOfMerge, MsgBoxStyle.Exclamation, My.Resources.CannotAdaptReportFile)
            Else
                MsgBox(My.Resources.CannotMergeDataSourceWithReport & vbCrLf & vbCrLf & ResultOfMerge & vbCrLf & vbCrLf & My.Resources.CannotMergeDSWithReportMissingGantt, MsgBoxStyle.Exclamation, My.Resources.CannotAdaptReportFile)
            End If
            Return ""
        End If

        Return ReportFileToMerge
    End Function

End Class
End Namespace
