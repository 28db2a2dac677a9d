' Reads the time-frame sheets of a workbook to find which kinds take part in cash flow or in time
' lists, then loads their per-period totals from the estimate database into a cash-flow worksheet.
' GetNbRowsInTimeFrameSheets scans each monthly or weekly time-frame sheet, marked in cell IV2,
' and fills a TimeFramesKinds array with each flagged kind's sheet, source rows, cost columns,
' period layout and payment shift. FillCashFlowForTimeFrames takes that array, groups the selected
' kinds of each sheet into one SQL filter and hands each group to LoadTimeFrameFieldsForCashNeeds.
' That method builds the grouped query for the sheet's set of fields and passes it to
' QueryAndPushValuesToCashFlowWorksheet. GetNrOfSubPeriods turns a sheet's period settings into
' the period count used by both steps, and the array must be filled before the fill step runs,
' since that step picks kinds and sheets from the flags and sheet names stored in it.
Imports LorsaTro
Imports QdvCommon
Imports System.Drawing
Imports System.Security.Permissions
Imports System.Transactions
Imports System.Data.SQLite
Imports SpreadsheetGear
Imports SpreadsheetGear.Advanced.Cells
Imports DocumentFormat.OpenXml
Imports LorsaTro.Common
Imports Dispatcher
Imports System.Windows.Forms
Imports DevExpress.Utils

Namespace QDAPI
Partial Public Class Estimate
    Implements System.IDisposable

#Region "Constantes"
#Region "Constantes de ligne haut de page"
#End Region
#End Region

    ''' <summary>
    ''' Returns how many kinds are flagged for cash flow across all time-frame sheets and, through
    ''' TimeLinesAtBottom, how many weekly-sheet kinds are flagged for time lists. KindsInTimeFrames
    ''' receives one entry per flagged kind, appended sheet by sheet, so entries of one sheet stay
    ''' consecutive, which the grouping in FillCashFlowForTimeFrames depends on. The counters and
    ''' NbKinds restart at zero on each call while the array is passed by reference.
    ''' </summary>
    Public Function GetNbRowsInTimeFrameSheets(Workbook As SpreadsheetGear.IWorkbook, ByRef TimeLinesAtBottom As Integer, ByRef KindsInTimeFrames() As Estimate.TimeFramesKinds) As Integer
        ' StartCol, EndCol and the two shifts live outside the sheet loop; each time-frame sheet
        ' recomputes them before its kinds copy them.
        Dim StartCol As String = ""
        Dim EndCol As String = ""
        Dim KindsNb As Integer = 0
        Dim TimeLinesToBottom As Integer = 0
        Dim NbKinds As Integer = 0
        Dim OverheadRowIndex As Integer = 0
        Dim CoreTasksTotalRowIndex As Integer = 0
        Dim OptionalAreaIndex As Integer = 0
        Dim OverheadRowShift As Integer = 0
        Dim OptionalAreaShift As Integer = 0

        ' Sheets with TEMPLATE in IV3 are skipped, and only sheets whose IV2 merged cell holds
        ' TIMEFRAMEM or TIMEFRAMEW are read.
        For Each sh As IWorksheet In Workbook.Worksheets

            If sh.Range("IV3").Text <> "TEMPLATE" Then
                Dim colIndex As Integer = 0
                Dim endColIndex As Integer = 0

                If sh.Range("IV2").MergeArea.Text = "TIMEFRAMEM" Or sh.Range("IV2").MergeArea.Text = "TIMEFRAMEW" Then

                    'Récupère les colonnes de coûts.
                    For ic As Integer = 0 To sh.UsedRange.ColumnCount - 1

                        ' Row index 7 holds the column headers; a header starting with "cost_" in
                        ' any letter case marks a cost column.
                        If Microsoft.VisualBasic.Left(sh.Cells(7, ic).Text.ToLower(), 5) = "cost_".ToLower() Then

                            ' The cost columns are taken as one contiguous block: the first match
                            ' sets the start and the first non-matching column after it closes the
                            ' block, e.g. matches at 12 to 20 give start 12 and end 20 when column
                            ' 21 does not match. If the block runs to the last used column,
                            ' endColIndex stays 0.
                            If colIndex = 0 Then
                                colIndex = ic
                            End If
                        Else
                            If (colIndex > 0) Then
                                endColIndex = ic - 1
                                Exit For
                            End If

                        End If
                    Next

                    StartCol = Common.GetColumnAsLetters(colIndex)
                    EndCol = Common.GetColumnAsLetters(endColIndex)

                    ' Reset for each sheet so a marker missing on this sheet yields 0 rather than
                    ' the previous sheet's row.
                    CoreTasksTotalRowIndex = 0
                    OverheadRowIndex = 0
                    OptionalAreaIndex = 0
                    ' Column index 255 is column IV, which carries the markers of the total rows.
                    For Row As Integer = 0 To sh.UsedRange.RowCount - 1
                        If sh.Cells(Row, 255).Text = "TOTAL CORE ESTIMATE" Then
                            CoreTasksTotalRowIndex = Row
                        ElseIf sh.Cells(Row, 255).Text = "TOTAL OVERHEAD TASK" Then
                            OverheadRowIndex = Row
                        ElseIf sh.Cells(Row, 255).Text = "TOTAL OPTIONAL AREA" Then
                            OptionalAreaIndex = Row
                        End If
                    Next

                    ' The shifts are the distances from the core total to the overhead and
                    ' optional totals; e.g. core total at row 40 and overhead total at row 62 give
                    ' a shift of 22, so a kind in row 15 maps to row 37 in the overhead block. An
                    ' absent marker leaves its index at 0 and makes the shift negative.
                    OverheadRowShift = OverheadRowIndex - CoreTasksTotalRowIndex
                    OptionalAreaShift = OptionalAreaIndex - CoreTasksTotalRowIndex
                End If


                If sh.Range("IV2").MergeArea.Text = "TIMEFRAMEM" Then

                    'Table des types de kind.
                    Dim SetOfFieldInfo As SetOfFieldInfo = GetSetOfFieldInfo(sh.Cells("IV4").Text)

                    ' Number of period columns of this sheet, copied into each of its kinds.
                    Dim nrOfSubPeriods As Integer = GetNrOfSubPeriods(SetOfFieldInfo)

                    ' Kind rows start at index 11 and stop at the core total marker; rows with an
                    ' empty column 0, which holds the kind ID, are ignored.
                    For Row As Integer = 11 To sh.UsedRange.RowCount - 1

                        If sh.Cells(Row, 255).Text = "TOTAL CORE ESTIMATE" Then
                            Exit For
                        ElseIf Not sh.Cells(Row, 0).Text.Trim() = "" Then
                            ' On monthly sheets only an "x" in column 3 adds the kind, so every
                            ' entry from such a sheet also gets HasCashFlow below and none gets
                            ' MustListTimeResources.
                            If sh.Cells(Row, 3).Text.ToLower() = "x".ToLower() Then

                                ' When no array was passed, the first entry creates a one-element
                                ' array; later entries grow it by one with ReDim Preserve and move
                                ' NbKinds to the new last index.
                                If IsNothing(KindsInTimeFrames) Then

                                    ReDim KindsInTimeFrames(0)

                                Else

                                    ReDim Preserve KindsInTimeFrames(NbKinds + 1)
                                    NbKinds += 1

                                End If

                                KindsInTimeFrames(NbKinds).TimeFrameID = sh.Name.Trim()
                                KindsInTimeFrames(NbKinds).KindID = sh.Cells(Row, 0).Text.Trim()
                                KindsInTimeFrames(NbKinds).HasCashFlow = False
                                KindsInTimeFrames(NbKinds).MustListTimeResources = False
                                KindsInTimeFrames(NbKinds).RowPositionInSourceSheet = Row
                                KindsInTimeFrames(NbKinds).RowPositionInSourceSheetForOverhead = Row + OverheadRowShift
                                KindsInTimeFrames(NbKinds).RowPositionInSourceSheetForOptionalArea = Row + OptionalAreaShift
                                KindsInTimeFrames(NbKinds).StartDate = SetOfFieldInfo.StartDate
                                ' The finest period in use: the sub-period when one is set,
                                ' otherwise the main period.
                                KindsInTimeFrames(NbKinds).SortOfPeriod = If(SetOfFieldInfo.SubPeriod = EPeriod.None, SetOfFieldInfo.MainPeriod, SetOfFieldInfo.SubPeriod)
                                KindsInTimeFrames(NbKinds).NrOfPeriods = nrOfSubPeriods
                                KindsInTimeFrames(NbKinds).StartColumnForCosts = StartCol
                                KindsInTimeFrames(NbKinds).EndColumnForCosts = EndCol

                                ' Column 9 holds the payment terms, e.g. "30 EOM" gives a 30-day
                                ' shift with ShiftEndOfMonth set, "45" gives 45 days without it,
                                ' and "EOM" alone or any non-numeric text gives 0 days.
                                Dim TimeBasis As String = sh.Cells(Row, 9).Text.ToUpper().Trim()

                                Dim Days As String = TimeBasis

                                KindsInTimeFrames(NbKinds).ShiftEndOfMonth = False

                                If InStr(TimeBasis, "EOM") > 0 Then

                                    KindsInTimeFrames(NbKinds).ShiftEndOfMonth = True

                                    ' Keeps only the text before "EOM", so the day count must come
                                    ' before the marker.
                                    Days = Microsoft.VisualBasic.Left(Days, InStr(TimeBasis, "EOM") - 1).Trim()

                                End If

                                Dim nDays As Integer = 0

                                ' Non-numeric text leaves the shift at 0 instead of failing in
                                ' CInt.
                                If IsNumeric(Days) Then

                                    nDays = CInt(Days)

                                End If

                                KindsInTimeFrames(NbKinds).ShiftPaymentInDays = nDays

                            End If

                            ' Repeats the inclusion test, so the entry just written gets
                            ' HasCashFlow and is counted in KindsNb.
                            If sh.Cells(Row, 3).Text.ToLower() = "x".ToLower() Then

                                KindsInTimeFrames(NbKinds).HasCashFlow = True
                                KindsNb += 1

                            End If

                        End If

                    Next
                ElseIf sh.Range("IV2").MergeArea.Text = "TIMEFRAMEW" Then

                    'Table des types de kind.
                    Dim SetOfFieldInfo As SetOfFieldInfo = GetSetOfFieldInfo(sh.Cells("IV4").Text)

                    Dim nrOfSubPeriods As Integer = GetNrOfSubPeriods(SetOfFieldInfo)

                    For Row As Integer = 11 To sh.UsedRange.RowCount - 1

                        If sh.Cells(Row, 255).Text = "TOTAL CORE ESTIMATE" Then
                            Exit For
                        ElseIf Not sh.Cells(Row, 0).Text.Trim() = "" Then
                            ' On weekly sheets a kind is added when column 8 marks cash flow or
                            ' column MaxViews marks time listing, so an entry can carry either
                            ' flag or both.
                            If (sh.Cells(Row, 8).Text.ToLower() = "x".ToLower() Or sh.Cells(Row, MaxViews).Text.ToLower() = "x".ToLower()) Then

                                If IsNothing(KindsInTimeFrames) Then

                                    ReDim KindsInTimeFrames(0)

                                Else

                                    ReDim Preserve KindsInTimeFrames(NbKinds + 1)
                                    NbKinds += 1

                                End If

                                KindsInTimeFrames(NbKinds).TimeFrameID = sh.Name.Trim()
                                KindsInTimeFrames(NbKinds).KindID = sh.Cells(Row, 0).Text.Trim()
                                KindsInTimeFrames(NbKinds).HasCashFlow = False
                                KindsInTimeFrames(NbKinds).MustListTimeResources = False
                                KindsInTimeFrames(NbKinds).RowPositionInSourceSheet = Row
                                KindsInTimeFrames(NbKinds).RowPositionInSourceSheetForOverhead = Row + OverheadRowShift
                                KindsInTimeFrames(NbKinds).RowPositionInSourceSheetForOptionalArea = Row + OptionalAreaShift
                                KindsInTimeFrames(NbKinds).StartDate = SetOfFieldInfo.StartDate
                                KindsInTimeFrames(NbKinds).SortOfPeriod = If(SetOfFieldInfo.SubPeriod = EPeriod.None, SetOfFieldInfo.MainPeriod, SetOfFieldInfo.SubPeriod)
                                KindsInTimeFrames(NbKinds).NrOfPeriods = nrOfSubPeriods
                                KindsInTimeFrames(NbKinds).StartColumnForCosts = StartCol
                                KindsInTimeFrames(NbKinds).EndColumnForCosts = EndCol

                                Dim TimeBasis As String = sh.Cells(Row, 9).Text.ToUpper().Trim()

                                Dim Days As String = TimeBasis

                                KindsInTimeFrames(NbKinds).ShiftEndOfMonth = False

                                If InStr(TimeBasis, "EOM") > 0 Then

                                    KindsInTimeFrames(NbKinds).ShiftEndOfMonth = True

                                    Days = Microsoft.VisualBasic.Left(Days, InStr(TimeBasis, "EOM") - 1).Trim()

                                End If

                                Dim nDays As Integer = 0

                                If IsNumeric(Days) Then

                                    nDays = CInt(Days)

                                End If

                                KindsInTimeFrames(NbKinds).ShiftPaymentInDays = nDays

                            End If

                            ' Only column 8 counts toward the returned cash-flow total.
                            If sh.Cells(Row, 8).Text.ToLower() = "x".ToLower() Then

                                KindsInTimeFrames(NbKinds).HasCashFlow = True
                                KindsNb += 1

                            End If

                            ' Column MaxViews marks kinds whose time resources are listed; their
                            ' count is returned through TimeLinesAtBottom.
                            If sh.Cells(Row, MaxViews).Text.ToLower() = "x".ToLower Then

                                KindsInTimeFrames(NbKinds).MustListTimeResources = True
                                TimeLinesToBottom += 1

                            End If
                        End If

                    Next
                End If
            End If

        Next

        ' Both counts span every time-frame sheet of the workbook.
        TimeLinesAtBottom = TimeLinesToBottom
        Return KindsNb

    End Function

    ''' <summary>
    ''' With ForTimeLists False the kinds having HasCashFlow are loaded, with True those having
    ''' MustListTimeResources. Selected kinds are grouped by TimeFrameID, so
    ''' LoadTimeFrameFieldsForCashNeeds runs once per run of consecutive entries from the same
    ''' sheet. A Nothing array does nothing.
    ''' </summary>
    Public Sub FillCashFlowForTimeFrames(ByRef CashWorkSheet As IWorksheet, TimeFrameKinds() As TimeFramesKinds, StartRowInTimeFrame As Integer,
                                         StartColInCashFlow As Integer, LastColInCashFlow As Integer, StartDateOfCashFlow As Date,
                                         TakeAlsoOptions As Boolean, AddRowsToOutcome As Integer, ForTimeLists As Boolean)
        If Not IsNothing(TimeFrameKinds) Then

            ' NbItemsInTimeFrame counts selected kinds over the whole array, not per sheet, and
            ' the same total is passed to every load call.
            Dim NbItemsInTimeFrame As Integer = 0

            For i As Integer = 0 To TimeFrameKinds.Length - 1

                If (TimeFrameKinds(i).HasCashFlow And Not ForTimeLists) Or (TimeFrameKinds(i).MustListTimeResources And ForTimeLists) Then
                    NbItemsInTimeFrame += 1
                End If

            Next

            ' Starts from the first entry's sheet so that sheet's first selected kind does not
            ' trigger a load with an empty filter.
            Dim CurrentSheetName As String = TimeFrameKinds(0).TimeFrameID
            Dim QueryKinds As String = ""

            For i As Integer = 0 To TimeFrameKinds.Length - 1
                If (TimeFrameKinds(i).HasCashFlow And Not ForTimeLists) Or (TimeFrameKinds(i).MustListTimeResources And ForTimeLists) Then
                    ' A change of sheet closes the filter built so far and loads it against the
                    ' previous sheet; e.g. selected entries S1:A, S1:B, S2:C give one call for S1
                    ' with "(d.PlannerKindID = 'A' OR d.PlannerKindID = 'B')" and, after the loop,
                    ' one for S2 with "(d.PlannerKindID = 'C')".
                    If TimeFrameKinds(i).TimeFrameID <> CurrentSheetName Then

                        ' When the previous sheet had no selected kinds the filter is empty and no
                        ' load is made for it.
                        If QueryKinds <> "" Then
                            QueryKinds = QueryKinds & ")"
                            LoadTimeFrameFieldsForCashNeeds(TimeFrameKinds, CashWorkSheet.Workbook.Worksheets(CurrentSheetName), CashWorkSheet,
                            QueryKinds, StartRowInTimeFrame, NbItemsInTimeFrame, StartColInCashFlow, LastColInCashFlow, CurrentSheetName, StartDateOfCashFlow,
                            TakeAlsoOptions, AddRowsToOutcome, ForTimeLists)

                        End If
                        CurrentSheetName = TimeFrameKinds(i).TimeFrameID
                        QueryKinds = ""
                    End If
                    If QueryKinds = "" Then
                        ' Single quotes in kind IDs are doubled so each ID stays one SQL string
                        ' literal.
                        QueryKinds = QueryKinds & "(d.PlannerKindID = '" & Replace(TimeFrameKinds(i).KindID, "'", "''") & "'"
                    Else
                        QueryKinds = QueryKinds & " OR d.PlannerKindID = '" & Replace(TimeFrameKinds(i).KindID, "'", "''") & "'"
                    End If
                End If

            Next

            ' Loads the last group, which no sheet change follows.
            If QueryKinds <> "" Then
                QueryKinds = QueryKinds & ")"
                LoadTimeFrameFieldsForCashNeeds(TimeFrameKinds, CashWorkSheet.Workbook.Worksheets(CurrentSheetName), CashWorkSheet,
                QueryKinds, StartRowInTimeFrame, NbItemsInTimeFrame, StartColInCashFlow, LastColInCashFlow, CurrentSheetName, StartDateOfCashFlow, TakeAlsoOptions, AddRowsToOutcome, ForTimeLists)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Converts a sheet's periods into the count of finest periods, e.g. 3 years split into months
    ''' gives 36 and 2 months split into weeks gives 8. A month counts as 30 days or 4 weeks and a
    ''' decade as 10 years. Pairs not listed fall through and return the Integer default of 0.
    ''' </summary>
    Private Function GetNrOfSubPeriods(info As Estimate.SetOfFieldInfo) As Integer

        Select Case info.MainPeriod
            Case EPeriod.Decade
                Select Case info.SubPeriod
                    Case EPeriod.Year
                        Return info.Periods * 10
                    Case EPeriod.None
                        Return info.Periods
                End Select
            Case EPeriod.Year
                Select Case info.SubPeriod
                    Case EPeriod.Quarter
                        Return info.Periods * 4
                    Case EPeriod.Month
                        Return info.Periods * 12
                    Case EPeriod.None
                        Return info.Periods
                End Select
            Case EPeriod.Quarter
                Select Case info.SubPeriod
                    Case EPeriod.Month
                        Return info.Periods * 3
                    Case EPeriod.None
                        Return info.Periods
                End Select
            Case EPeriod.Month
                Select Case info.SubPeriod
                    Case EPeriod.Day
                        Return info.Periods * 30
                    Case EPeriod.Week
                        Return info.Periods * 4
                    Case EPeriod.None
                        Return info.Periods
                End Select
            Case EPeriod.Week
                Select Case info.SubPeriod
                    Case EPeriod.Day
                        Return info.Periods * 7
                    Case EPeriod.None
                        Return info.Periods
                End Select
            Case EPeriod.Day
                ' With days as the main period the sub-period is ignored.
                Return info.Periods
        End Select

    End Function

    ''' <summary>
    ''' Builds the per-kind, per-period total query for one time-frame sheet and the kind filter
    ''' from FillCashFlowForTimeFrames, runs it through QueryAndPushValuesToCashFlowWorksheet, and
    ''' with TakeAlsoOptions runs a second query for the extra quantity of options. Weekly sheets
    ''' cost through the Workforce and TimeFrameRates tables; monthly sheets only convert currency
    ''' and load nothing when ForTimeLists is set.
    ''' </summary>
    Private Sub LoadTimeFrameFieldsForCashNeeds(TimeFrameKinds() As TimeFramesKinds, worksheet As IWorksheet, ByRef CashWorkSheet As IWorksheet, QueryKinds As String, StartRowInTimeFrame As Integer,
    NbItemsInTimeFrame As Integer, StartColInCashFlow As Integer, LastColInCashFlow As Integer, CurrentSheetNameTF As String, StartDateOfCashFlow As Date,
    TakeAlsoOptions As Boolean, AddRowsToOutcome As Integer, ForTimeLists As Boolean)
        'Remplit le tableau avec tous les types de kind présents dans les vues en fonction des sheets.
        Dim QueryOptions As String = ""
        Dim CashValuesInterface As SpreadsheetGear.Advanced.Cells.IValues = CashWorkSheet
        Dim sql As String
        ' Quantity factor of each line; in an estimate database the rows with the marked TaskIndex
        ' use their base quantities instead.
        Dim costcolumnFormula As String = "Quantity * BoQInternalQuantity"
        If DatabaseOfEstimate = True Then
            costcolumnFormula = "CASE WHEN TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' THEN (QuantityInBase + QuantityInBaseFromHat) ELSE Quantity * BoQInternalQuantity END"
        End If

        ' IV4 holds the set-of-fields key that ties the sheet to its rows in the planner tables;
        ' it is quote-escaped before going into SQL.
        Dim setOfFieldInWorksheet As String = worksheet.Cells("IV4").Text
        Dim SetOfFieldInfo As SetOfFieldInfo = GetSetOfFieldInfo(setOfFieldInWorksheet)
        Dim setOfFieldForSql As String = Replace(setOfFieldInWorksheet, "'", "''")

        Dim NbOfSubPeriods As Integer = GetNrOfSubPeriods(SetOfFieldInfo)

        If worksheet.Cells("IV2").Text = "TIMEFRAMEW" Then
            sql = "SELECT d.PlannerKindID as KindID, det.Position as Position,"
            If Not ForTimeLists Then
                ' Cost mode: line quantity times the period value, times FixedRateOrFactor when
                ' NoEscalation = 1 or the period's TimeRate otherwise, times TimeperBasicUnit when
                ' CostOnly = 0, CurrencyRateWF when CostOnly = 1, or CurrencyRateWF times
                ' CostPerUnitPL for any other value.
                sql = sql & " SUM(" & costcolumnFormula & "* det.Value * CASE WHEN NoEscalation = 1 THEN FixedRateOrFactor ELSE t.TimeRate END * CASE WHEN CostOnly = 0 THEN w.TimeperBasicUnit ELSE CASE WHEN CostOnly = 1 THEN w.CurrencyRateWF ELSE w.CurrencyRateWF * d.CostPerUnitPL END END) as Total "
            Else
                ' Time-list mode: CostOnly = 0 keeps time through TimeperBasicUnit; CostOnly = 1
                ' applies the escalation rate and CurrencyRateWF; any other CostOnly value uses a
                ' factor of 1.
                sql = sql & " SUM(" & costcolumnFormula & "* det.Value * CASE WHEN CostOnly = 0 THEN w.TimeperBasicUnit ELSE CASE WHEN NoEscalation = 1 THEN CASE WHEN CostOnly = 1 THEN FixedRateOrFactor ELSE 1 END ELSE CASE WHEN CostOnly = 1 THEN t.TimeRate ELSE 1 END END * CASE WHEN CostOnly = 1 THEN w.CurrencyRateWF ELSE 1 END END) as Total "
            End If
            ' Every join is limited to the sheet's set of fields, only the InputPerUnitPeriods
            ' detail column is read, and TimeFrameRates is matched on det.Position so each period
            ' takes its own rate.
            sql = sql & " From Boq b Inner Join Minutes m On b.BoQLinkedToParent = m.TaskIndex Inner Join DataMinutesPL d ON m.RowID = d.IDInMinutes AND d.SetOfFields = '" & setOfFieldForSql & "' Inner Join DataMinutesPLDetail det ON m.RowID = det.IDInMinutes AND det.ColumnID = '" & setOfFieldForSql & "_InputPerUnitPeriods" & "' Inner Join Workforce w On d.PlannerKindID = w.TimeKindID AND w.SetOfFields = '" & setOfFieldForSql & "' Inner Join TimeFrameRates t ON d.PlannerKindID = t.TimeKindID AND t.SetOfFields = '" & setOfFieldForSql & "' and det.Position = t.Position "
            ' Only rows of the current progress statement with a positive line number and no
            ' internal article reference count, limited to the kinds in the filter.
            sql = sql & " Where b.ProgressStatementItBelongs = " & ProgressStatement & " AND m.ProgressStatementItBelongs = " & ProgressStatement & " AND m.Linenumber > 0 AND m.ReferenceToInternalArticle = '' AND " & QueryKinds
            ' One result row per kind and period position, ordered by kind then position.
            sql = sql & " Group by d.PlannerKindID, det.Position Order By d.PlannerKindID, det.Position"

            QueryAndPushValuesToCashFlowWorksheet(TimeFrameKinds, CashValuesInterface, CashWorkSheet, sql, 0, StartRowInTimeFrame,
                                                  NbItemsInTimeFrame, StartColInCashFlow, LastColInCashFlow, CurrentSheetNameTF,
                                                  StartDateOfCashFlow, SetOfFieldInfo, AddRowsToOutcome, ForTimeLists)

            If TakeAlsoOptions Then
                ' Rewrites the quantity terms so the same query returns only the quantity added by
                ' options: BoQInternalQuantity becomes BOQInternalQuantityWithOptions minus
                ' itself, and the base quantities become QuantityInBaseOfOptions. String.Replace
                ' makes a single pass, so the name inside the replacement text is not replaced
                ' again.
                QueryOptions = sql.Replace("BoQInternalQuantity", "(BOQInternalQuantityWithOptions-BoQInternalQuantity)").Replace("QuantityInBase + QuantityInBaseFromHat", "QuantityInBaseOfOptions")


                QueryAndPushValuesToCashFlowWorksheet(TimeFrameKinds, CashValuesInterface, CashWorkSheet, QueryOptions, 0, StartRowInTimeFrame,
                                                  NbItemsInTimeFrame, StartColInCashFlow, LastColInCashFlow, CurrentSheetNameTF,
                                                  StartDateOfCashFlow, SetOfFieldInfo, AddRowsToOutcome, ForTimeLists)

            End If

        Else

            ' Monthly sheets produce no time-list values.
            If Not ForTimeLists Then
                sql = "SELECT d.PlannerKindID as KindID, det.Position as Position,"

                ' The currency rate defaults to 1.0 when d.CurrencyPL has no match in Currency,
                ' which the left join leaves as NULL.
                sql = sql & " SUM(" & costcolumnFormula & "* det.Value * CASE WHEN c.CurrencyRate is NULL THEN 1.0 ELSE c.CurrencyRate END) as Total "

                sql = sql & " From Boq b Inner Join Minutes m On b.BoQLinkedToParent = m.TaskIndex Inner Join DataMinutesPL d ON m.RowID = d.IDInMinutes AND d.SetOfFields = '" & setOfFieldForSql & "' Inner Join DataMinutesPLDetail det ON m.RowID = det.IDInMinutes AND det.ColumnID = '" & setOfFieldForSql & "_InputPerUnitPeriods" & "' Left Join Currency c On d.CurrencyPL = c.CurrencyID"
                sql = sql & " Where b.ProgressStatementItBelongs = " & ProgressStatement & " AND m.ProgressStatementItBelongs = " & ProgressStatement & " AND m.Linenumber > 0 AND m.ReferenceToInternalArticle = '' AND " & QueryKinds
                sql = sql & " Group by d.PlannerKindID, det.Position Order By d.PlannerKindID, det.Position"

                QueryAndPushValuesToCashFlowWorksheet(TimeFrameKinds, CashValuesInterface, CashWorkSheet, sql, 0, StartRowInTimeFrame,
                                                  NbItemsInTimeFrame, StartColInCashFlow, LastColInCashFlow, CurrentSheetNameTF,
                                                  StartDateOfCashFlow, SetOfFieldInfo, AddRowsToOutcome, ForTimeLists)

                ' Same options rewrite as for weekly sheets, pushed through the same routine a
                ' second time.
                If TakeAlsoOptions Then
                    QueryOptions = sql.Replace("BoQInternalQuantity", "(BOQInternalQuantityWithOptions-BoQInternalQuantity)").Replace("QuantityInBase + QuantityInBaseFromHat", "QuantityInBaseOfOptions")
                    QueryAndPushValuesToCashFlowWorksheet(TimeFrameKinds, CashValuesInterface, CashWorkSheet, QueryOptions, 0, StartRowInTimeFrame,
                                                          NbItemsInTimeFrame, StartColInCashFlow, LastColInCashFlow, CurrentSheetNameTF,
                                                          StartDateOfCashFlow, SetOfFieldInfo, AddRowsToOutcome, ForTimeLists)

                End If
            End If
        End If
    End Sub

End Class
End Namespace
