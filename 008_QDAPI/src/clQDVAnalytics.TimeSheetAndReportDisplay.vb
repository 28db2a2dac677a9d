' Builds a long-format time sheet in a spreadsheet workbook by spreading each WBS row's value for
' a chosen field over calendar periods, and opens a Stimulsoft report against an Excel data file.
' The time-sheet method reads four fixed sheets. The Gantt sheet fixes task order, and the planner
' data gives each Gantt task a start date, a duration and an optional curve. The transfer sheet
' splits each WBS task into shares of planner tasks, and WBSData supplies the values and filtering
' columns. Values are spread per period by the estimate's curve engine, which needs its curves
' loaded first, and are then written as one row per task, split and non-zero period. The report
' methods share one rule: the first Excel database found in a report is the one whose file path is
' replaced.
Imports LorsaTro.Common
Imports LorsaTro.Data
Imports Qdv.CommonApi
Imports SpreadsheetGear
Imports Stimulsoft.Report
Imports Stimulsoft.Report.Dictionary
Namespace QDAPI
Partial Public Class clQDVAnalytics

    ''' <summary>
    ''' Returns an empty string on success or a resource error message; errors are reported by
    ''' return value, though malformed cells or duplicate dictionary keys can still throw. Output
    ''' rows hold the ID, the period start date, the split value, the period key and then each
    ''' filtering field's text in FilteringFields order. Granularity selects monthly, quarterly or
    ''' yearly periods, and the optional check field keeps only WBS rows whose cell equals
    ''' ValueFieldInWBSDataMustHave.
    ''' </summary>
    Public Function CreateNewTimeSheetAccordingToPlanner(ByRef Workbook As SpreadsheetGear.IWorkbook, ByVal NameOfNewSheet As String,
                                                         ByVal FilteringFields As List(Of String), ByVal FieldToBreakdown As String,
                                                         Optional ByVal FieldNameForCurve As String = "", Optional ByVal ReadCurveFromPlannerDataSheet As Boolean = True,
                                                         Optional ByVal FieldInWBSDataToCheckToTakeRowIntoAccount As String = "", Optional ByVal ValueFieldInWBSDataMustHave As Object = Nothing,
                                                         Optional ByVal Granularity As Qdv.UserApi.Granularity = Qdv.UserApi.Granularity.Month) As String
        Dim i As Integer
        Dim k As Integer

        Dim x As Integer
        Dim TaskSheet As IWorksheet = Nothing
        Dim PlannerData As IWorksheet = Nothing
        Dim TransferData As IWorksheet = Nothing
        Dim GanttSheet As IWorksheet = Nothing
        Dim TimeSheet As IWorksheet = Nothing

        ' Sheet names are matched case-insensitively; if two sheets match the same name, the later
        ' one in the workbook wins.
        For Each MyWS As IWorksheet In Workbook.Worksheets
            If MyWS.Name.ToLower = "WBSData".ToLower Then
                TaskSheet = MyWS
            ElseIf MyWS.Name.ToLower = "NR_Planner Data".ToLower Then
                PlannerData = MyWS
            ElseIf MyWS.Name.ToLower = "Gantt_Transfer".ToLower Then
                TransferData = MyWS
            ElseIf MyWS.Name.ToLower = "Gantt".ToLower Then
                GanttSheet = MyWS
            ElseIf MyWS.Name.ToLower = NameOfNewSheet.Trim.ToLower Then
                TimeSheet = MyWS
            End If
        Next
        ' The target sheet is optional because it is recreated anyway; only the four source sheets
        ' are required.
        If IsNothing(TaskSheet) OrElse IsNothing(PlannerData) OrElse IsNothing(TransferData) OrElse IsNothing(GanttSheet) Then
            Return My.Resources.RequiresWBSDataAndPlannerData
        End If
        '----------------------------------------------------------------------
        Dim LisOfColsTaskSheet As New Dictionary(Of String, Integer)
        ' Header row 0 is mapped, trimmed and lowercased, to its column index, so all lookups
        ' below ignore case; for a repeated header the leftmost column is kept.
        For i = 0 To TaskSheet.UsedRange.ColumnCount - 1
            If Not LisOfColsTaskSheet.ContainsKey(TaskSheet.Cells(0, i).Text.Trim.ToLower) Then
                LisOfColsTaskSheet.Add(TaskSheet.Cells(0, i).Text.Trim.ToLower, i)
            End If
        Next
        ' Every filtering field must be a WBSData header; the first missing one is named in the
        ' error.
        For Each MyFilteringField As String In FilteringFields
            If Not LisOfColsTaskSheet.ContainsKey(MyFilteringField.Trim.ToLower) Then Return String.Format(My.Resources.MissingFilteringField, MyFilteringField)
        Next
        If Not LisOfColsTaskSheet.ContainsKey("TaskInGantt".Trim.ToLower) Then Return My.Resources.TaskInGanttMissing
        ' Breakdown values come from the column named after the field plus _BRANCH_, e.g. a field
        ' Cost needs a header cost_branch_ in any case.
        If Not LisOfColsTaskSheet.ContainsKey((FieldToBreakdown.Trim & "_BRANCH_").ToLower) Then Return String.Format(My.Resources.MissingField, FieldToBreakdown & "_BRANCH_")
        Dim ColumnForFieldInWBSDataToCheckToTakeRowIntoAccount As Integer = -1
        ' When a check field is named, a value to compare with is mandatory; the column index
        ' otherwise stays -1, which turns the row filter off later.
        If FieldInWBSDataToCheckToTakeRowIntoAccount <> "" Then
            If Not LisOfColsTaskSheet.ContainsKey(FieldInWBSDataToCheckToTakeRowIntoAccount.Trim.ToLower) Then Return String.Format(My.Resources.MissingField, FieldInWBSDataToCheckToTakeRowIntoAccount)
            If IsNothing(ValueFieldInWBSDataMustHave) Then Return My.Resources.MustProvideAValue
            ColumnForFieldInWBSDataToCheckToTakeRowIntoAccount = LisOfColsTaskSheet(FieldInWBSDataToCheckToTakeRowIntoAccount.Trim.ToLower)
        End If
        '----------------------------------------------------------------------
        Dim ListOfColsPlannerData As New Dictionary(Of String, Integer)
        For i = 0 To PlannerData.UsedRange.ColumnCount - 1
            If Not ListOfColsPlannerData.ContainsKey(PlannerData.Cells(0, i).Text.Trim.ToLower) Then
                ListOfColsPlannerData.Add(PlannerData.Cells(0, i).Text.Trim.ToLower, i)
            End If
        Next
        ' One index serves two sheets: with ReadCurveFromPlannerDataSheet it is a planner-data
        ' column (header Curve_ plus the field name), otherwise a WBSData column, and every later
        ' read must use the matching sheet. It stays -1 when no curve field is given, leaving the
        ' curve name empty.
        Dim ColOfCurveFieldPlannerSheet As Integer = -1
        If FieldNameForCurve <> "" Then
            If ReadCurveFromPlannerDataSheet Then
                If Not ListOfColsPlannerData.ContainsKey(("Curve_" & FieldNameForCurve.Trim).ToLower) Then Return String.Format(My.Resources.MissingFieldForCurve, "Curve_" & FieldNameForCurve)
                ColOfCurveFieldPlannerSheet = ListOfColsPlannerData(("Curve_" & FieldNameForCurve.Trim).ToLower)
            Else
                If Not LisOfColsTaskSheet.ContainsKey(FieldNameForCurve.Trim.ToLower) Then Return String.Format(My.Resources.MissingFieldForCurveInWBSData, FieldNameForCurve)
                ColOfCurveFieldPlannerSheet = LisOfColsTaskSheet(FieldNameForCurve.Trim.ToLower)
            End If
        End If
        '----------------------------------------------------------------------
        If Not IsNothing(TimeSheet) Then
            ' Any sheet already bearing the new name is deleted before the Gantt and planner rows
            ' are checked, so a later error return leaves the workbook with a new, partly filled
            ' sheet.
            TimeSheet.Delete()
        End If
        TimeSheet = Workbook.Worksheets.Add
        TimeSheet.Name = NameOfNewSheet.Trim
        ' The sheet-level name SHEETTYPE holds the text TIME_PLANNER_BASED as a formula constant,
        ' tagging the sheet's kind inside the workbook.
        TimeSheet.Names.Add("SHEETTYPE", "=""" & "TIME_PLANNER_BASED" & """")
        'Setting headers
        TimeSheet.Cells(0, 0).Value = "ID"
        TimeSheet.Cells(0, 1).Value = "Date"
        TimeSheet.Cells(0, 2).Value = FieldToBreakdown & "_BRANCH_"
        TimeSheet.Cells(0, 3).Value = "Date_as_Text"
        ' Filtering fields follow the four fixed columns, starting at column 4, in list order;
        ' data rows below use the same order.
        x = 4
        For Each MyFilteringField As String In FilteringFields
            TimeSheet.Cells(0, x).Value = MyFilteringField
            x += 1
        Next
        'Setting style
        TimeSheet.Range(0, 1, 0, 1).EntireColumn.NumberFormat = "m/d/yyyy hh:mm:ss"
        TimeSheet.Range(0, 0, 0, 0).EntireRow.RowHeight = 160
        ' Orientation 90 turns header text vertical, which is why the header row is made tall.
        TimeSheet.Range(0, 0, 0, TimeSheet.UsedRange.ColumnCount - 1).Cells.Orientation = 90
        TimeSheet.Range(0, 0, 0, 0).EntireColumn.ColumnWidth = 40
        TimeSheet.Range(0, 1, 0, 1).EntireColumn.ColumnWidth = 18
        TimeSheet.Range(0, 2, 0, 2).EntireColumn.ColumnWidth = 12
        TimeSheet.Range(0, 3, 0, 3).EntireColumn.ColumnWidth = 12
        x = 3
        For Each MyFilteringField As String In FilteringFields
            x += 1
            TimeSheet.Range(0, x, 0, x).EntireColumn.ColumnWidth = 12
        Next
        'Identify range in GanttSheet to work with
        Dim LstOfExistingTasksInGantt As New Dictionary(Of Integer, Integer)
        ' Gantt rows are keyed by the integer in column 5; a repeated value makes Add throw and a
        ' non-numeric cell fails the conversion.
        For k = 1 To GanttSheet.UsedRange.RowCount - 1
            LstOfExistingTasksInGantt.Add(CType(GanttSheet.Cells(k, 5).Value, Integer), k)
        Next
        ' Sorting those values puts Gantt tasks in that order, numbered 0, 1, 2 and so on; e.g.
        ' column 5 values 30, 10, 20 on rows 1, 2, 3 give position 0 = row 2, 1 = row 3, 2 = row
        ' 1.
        Dim ListOfRows As List(Of Integer) = LstOfExistingTasksInGantt.Keys.ToList
        ListOfRows.Sort()
        Dim ListOfTasksInGantt As New Dictionary(Of Integer, TaskInGanttSheet)
        Dim w As Integer = 0
        For Each MyIndex As Integer In ListOfRows
            Dim rw As Integer = LstOfExistingTasksInGantt(MyIndex)
            Dim MyTask As New TaskInGanttSheet
            MyTask.RowInGanttSheet = rw
            ' Columns 0 and 1 of the Gantt row give the task's unique ID and description, both
            ' trimmed.
            MyTask.UniqueIDinGanttSheet = GanttSheet.Cells(rw, 0).Text.Trim
            MyTask.DescriptionInGanttSheet = GanttSheet.Cells(rw, 1).Text.Trim
            ListOfTasksInGantt.Add(w, MyTask)
            w += 1
        Next
        'Retriving info in the planner data
        Dim Dic_TasksAndSplitsFromPlannerData As New Dictionary(Of String, PlannerDataTaskSplit)
        ' Only CORE_AREA rows whose description (column 3) is not already taken are used; the
        ' first row of a repeated description wins.
        For k = 1 To PlannerData.UsedRange.RowCount - 1
            If PlannerData.Cells(k, 2).Text = "CORE_AREA" AndAlso (Not Dic_TasksAndSplitsFromPlannerData.ContainsKey(PlannerData.Cells(k, 3).Text.Trim)) Then
                Dim DurasationInDays As Double = CType(PlannerData.Cells(k, 5).Value, Double)

                'Checking if planned description matches the description in Gantt for same task in same order
                Dim MyTaskInGantt As New TaskInGanttSheet
                ' Planner row k is paired with the Gantt task at position k - 1, by sheet row
                ' rather than by count of CORE_AREA rows, so both sheets must list tasks in the
                ' same order below a header in row 0.
                If ListOfTasksInGantt.ContainsKey(k - 1) Then
                    MyTaskInGantt = ListOfTasksInGantt(k - 1)
                Else
                    Return String.Format(My.Resources.RowDoesntMatchInGantt, k.ToString)
                End If
                Dim MyPlannerDataTaskSplit As New PlannerDataTaskSplit
                MyPlannerDataTaskSplit.Description = PlannerData.Cells(k, 3).Text.Trim
                ' A case-insensitive description mismatch aborts the whole run, naming both
                ' descriptions.
                If MyPlannerDataTaskSplit.Description.Trim.ToLower <> MyTaskInGantt.DescriptionInGanttSheet.Trim.ToLower Then Return String.Format(My.Resources.DescriptionDoesntMatchInGantt, MyPlannerDataTaskSplit.Description, MyTaskInGantt.DescriptionInGanttSheet)
                MyPlannerDataTaskSplit.RowInPlannerDataSheet = k

                'Retreive number of months and fraction in first month, uising Start Date and duration from Planner data
                Dim StartDate As Date = Date.FromOADate(CType(PlannerData.Cells(k, 4).Value, Double))
                Dim NbrOfDaysofStartingMonth As Integer = Date.DaysInMonth(StartDate.Year, StartDate.Month)
                ' The first-month fraction counts the start day itself: starting on 21 March gives
                ' 31 - 21 + 1 = 11 days, so 11/31 ≈ 0.355. As the day lies between 1 and the month
                ' length, the value falls between 1/31 and 1.
                Dim NbrOfDaysLeftInStartingMonth As Double = NbrOfDaysofStartingMonth - StartDate.Day + 1
                Dim FractionOfThisMonth As Double = 1
                If NbrOfDaysofStartingMonth > 0 Then
                    FractionOfThisMonth = NbrOfDaysLeftInStartingMonth / NbrOfDaysofStartingMonth
                    If FractionOfThisMonth < 0 Or FractionOfThisMonth > 1 Then FractionOfThisMonth = 1
                End If
                ' The end is exclusive: an end exactly at midnight does not count its own day.
                ' Start 21 March 2024 at midnight plus 45 days ends on 5 May at midnight, so 4
                ' days count and the last-month fraction is 4/31.
                Dim EndDate As Date = StartDate.AddDays(DurasationInDays)
                Dim CountedDays As Double = EndDate.Day
                If EndDate.Hour = 0 And EndDate.Minute = 0 And EndDate.Second = 0 Then
                    CountedDays = EndDate.Day - 1
                Else
                    CountedDays = EndDate.Day
                End If
                Dim NbrOfDaysOfEndMonth As Integer = Date.DaysInMonth(EndDate.Year, EndDate.Month)
                Dim FractionLastMonth As Double = 1
                If NbrOfDaysOfEndMonth > 0 Then
                    FractionLastMonth = CountedDays / NbrOfDaysOfEndMonth
                    If FractionLastMonth < 0 Or FractionLastMonth > 1 Then FractionLastMonth = 1
                End If
                Dim MyDuration As Integer = 0
                ' Months spanned, both ends included: 12 times the year difference plus the month
                ' difference plus one, so March to May 2024 gives 3. Both branches agree when the
                ' years are equal.
                If StartDate.Year = EndDate.Year Then
                    MyDuration = EndDate.Month - StartDate.Month + 1
                Else
                    MyDuration = EndDate.Month - StartDate.Month + 1 + (EndDate.Year - StartDate.Year) * 12
                End If
                ' An end at midnight on the 1st leaves 0 counted days, so that month is dropped: 1
                ' January plus 31 days ends 1 February, giving 2 - 1 = 1 month. At least one month
                ' is kept, and a single month takes the whole value with both fractions set to 1.
                If FractionOfThisMonth = 0 Then MyDuration = MyDuration - 1
                If FractionLastMonth = 0 Then MyDuration = MyDuration - 1
                If MyDuration <= 1 Then MyDuration = 1
                If MyDuration = 1 Then
                    FractionLastMonth = 1
                    FractionOfThisMonth = 1
                End If
                ' Zero fractions are reset to 1 only after they have trimmed the month count, so
                ' FillPeriods never gets a zero edge fraction.
                If FractionOfThisMonth = 0 Then FractionOfThisMonth = 1
                If FractionLastMonth = 0 Then FractionLastMonth = 1

                MyPlannerDataTaskSplit.FractionInFirstMonth = FractionOfThisMonth
                MyPlannerDataTaskSplit.FractionInLastMonth = FractionLastMonth
                MyPlannerDataTaskSplit.NumberOfMonths = MyDuration
                MyPlannerDataTaskSplit.StartingDate = StartDate
                ' The curve name is stored here only when it comes from the planner data; WBSData
                ' curves are read per WBS row in the main loop.
                If ReadCurveFromPlannerDataSheet Then
                    If ColOfCurveFieldPlannerSheet > -1 Then
                        MyPlannerDataTaskSplit.Curve = PlannerData.Cells(k, ColOfCurveFieldPlannerSheet).Text
                    Else
                        MyPlannerDataTaskSplit.Curve = ""
                    End If
                Else
                    MyPlannerDataTaskSplit.Curve = ""
                End If

                ' Splits are keyed by the Gantt task's unique ID, the same ID the transfer sheet
                ' refers to in column 1; a repeated ID makes Add throw.
                Dic_TasksAndSplitsFromPlannerData.Add(MyTaskInGantt.UniqueIDinGanttSheet, MyPlannerDataTaskSplit)
            End If
        Next
        ' With no usable planner task the sheet keeps only its headers and the call still counts
        ' as success.
        If Dic_TasksAndSplitsFromPlannerData.Count < 1 Then Return ""
        'Retriving from transfer data
        Dim DicOfTasksTranferSheet As New Dictionary(Of String, Integer)
        Dim PreviousTaskId As String = ""
        ' The transfer sheet must keep all rows of one WBS task together: only the first row of
        ' each run of equal IDs in column 0 is recorded, and an ID that reappears after another
        ' run makes Add throw.
        For k = 1 To TransferData.UsedRange.RowCount - 1
            Dim MyTaskId As String = TransferData.Cells(k, 0).Text
            If MyTaskId <> PreviousTaskId Then
                DicOfTasksTranferSheet.Add(MyTaskId, k)
            End If
            PreviousTaskId = MyTaskId
        Next
        'Retriving column index in task sheet for Task In Gantt and chosen breakdown field
        Dim ColIndexTaskInGantt As Integer = LisOfColsTaskSheet("TaskInGantt".Trim.ToLower)
        Dim ColIndexOfFieldSelectedForBreakdown As Integer = LisOfColsTaskSheet((FieldToBreakdown.Trim & "_BRANCH_").ToLower)
        Dim ColIndexFilteringFieldsForTaskSheet As New List(Of Integer)
        For Each MyFilteringField As String In FilteringFields
            ColIndexFilteringFieldsForTaskSheet.Add(LisOfColsTaskSheet(MyFilteringField.Trim.ToLower))
        Next
        'Calculating task values and entering in spreadsheet
        _Estimate.EsClReadCurves.EnsureRepartitionCurvesAreLoaded(_Estimate)
        Dim DicOfDatesCoveredByTasksForDate As New Dictionary(Of String, Date) 'KEY:Y<year>_M<Month,2digits> or KEY:Y<year>_Q<Quarter> or KEY:Y<year>
        ' Periods where some split produced a zero value; those that never receive a non-zero row
        ' get a placeholder row at the end.
        Dim DicOfDateCoveredByPlannerdataWithZeroFraction As New Dictionary(Of String, Date)
        ' Next row to write; row 0 holds the headers.
        Dim LineInTimeSheet As Integer = 1
        For k = 1 To TaskSheet.UsedRange.RowCount - 1
            ' The breakdown cell must convert to Double; rows whose total is zero add nothing.
            Dim TotalValueForField As Double = CType(TaskSheet.Cells(k, ColIndexOfFieldSelectedForBreakdown).Value, Double)
            If TotalValueForField <> 0 Then
                ' The check compares the cell's Object value with the required value using VB's =
                ' operator; rows that differ are skipped.
                If ColumnForFieldInWBSDataToCheckToTakeRowIntoAccount >= 0 AndAlso TaskSheet.Cells(k, ColumnForFieldInWBSDataToCheckToTakeRowIntoAccount).Value <> ValueFieldInWBSDataMustHave Then Continue For
                Dim CurrentTaskUniqueId As String = TaskSheet.Cells(k, 0).Text
                ' WBS rows with no ID or no transfer rows produce no output.
                If CurrentTaskUniqueId <> "" AndAlso DicOfTasksTranferSheet.ContainsKey(CurrentTaskUniqueId) Then
                    Dim StartIndex As Integer = DicOfTasksTranferSheet(CurrentTaskUniqueId)
                    ' Walks the contiguous run of transfer rows for this task: column 1 names the
                    ' planner split (a Gantt unique ID) and column 2 the share of the task's value
                    ' it gets. A split ID missing from the planner dictionary throws.
                    For l = StartIndex To TransferData.UsedRange.RowCount - 1
                        Dim IdOfPlannerTaskDuringTaskSplit As String = TransferData.Cells(l, 0).Text
                        If IdOfPlannerTaskDuringTaskSplit <> CurrentTaskUniqueId Then Exit For
                        Dim FractionOfFieldDuringSplit As Double = CType(TransferData.Cells(l, 2).Value, Double)
                        Dim idOfSplitInPlannerDataAndGantt As String = TransferData.Cells(l, 1).Text
                        Dim MyPlannerDataTaskSplit As PlannerDataTaskSplit = Dic_TasksAndSplitsFromPlannerData(idOfSplitInPlannerDataAndGantt)
                        Dim InitialYearOfSplit As Integer = MyPlannerDataTaskSplit.StartingDate.Year
                        Dim InitialMonthOfSplit As Integer = MyPlannerDataTaskSplit.StartingDate.Month
                        Dim InitialQuarterOfSplit As Integer = 0
                        Select Case InitialMonthOfSplit
                            Case 1, 2, 3 : InitialQuarterOfSplit = 1
                            Case 4, 5, 6 : InitialQuarterOfSplit = 2
                            Case 7, 8, 9 : InitialQuarterOfSplit = 3
                            Case Else : InitialQuarterOfSplit = 4
                        End Select
                        Dim MyCurve As String = ""
                        ' With curves taken from WBSData, the shared column index is read on the
                        ' WBS row, so each WBS task uses its own curve across all its splits.
                        If Not ReadCurveFromPlannerDataSheet Then
                            If ColOfCurveFieldPlannerSheet > -1 Then
                                MyCurve = TaskSheet.Cells(k, ColOfCurveFieldPlannerSheet).Text.Trim
                            End If
                        Else
                            MyCurve = MyPlannerDataTaskSplit.Curve
                        End If
                        Dim MyGranularity As PeakCurveUnit = PeakCurveUnit.Months
                        Select Case Granularity
                            Case Qdv.UserApi.Granularity.Quarter : MyGranularity = PeakCurveUnit.Quarters
                            Case Qdv.UserApi.Granularity.Year : MyGranularity = PeakCurveUnit.Years
                        End Select
                        Dim OnlyTakeSubTotalsInAccount As Boolean = False
                        ' FillPeriods spreads the whole task total, not the split's share; the
                        ' share is applied per period further down. Month count and edge fractions
                        ' come from the split's planner dates.
                        Dim ArrayofValues() As Double = _Estimate.EsClReadCurves.FillPeriods(_Estimate, TotalValueForField, MyCurve, _
                                                                                            MyPlannerDataTaskSplit.NumberOfMonths, MyPlannerDataTaskSplit.FractionInFirstMonth, MyPlannerDataTaskSplit.FractionInLastMonth, _
                                                                                            OnlyTakeSubTotalsInAccount, MyGranularity)
                        ' For quarters and years the returned values are labelled with consecutive
                        ' months from the split's start month, each key being year-month-quarter
                        ' such as 2024-03-1; runs of labels with the same quarter or year are then
                        ' summed into one value each.
                        If Granularity = Qdv.UserApi.Granularity.Quarter Or Granularity = Qdv.UserApi.Granularity.Year Then
                            Dim IntermediaryDic As New Dictionary(Of String, Double)
                            Dim YearOfPeriod As Integer = InitialYearOfSplit
                            Dim MonthOfPeriod As Integer = InitialMonthOfSplit
                            Dim QuarterOfPeriodl As Integer = InitialQuarterOfSplit
                            For wx = 0 To UBound(ArrayofValues)
                                IntermediaryDic.Add(Format(YearOfPeriod, "0000") & "-" & Format(MonthOfPeriod, "00") & "-" & Format(QuarterOfPeriodl, "0"), ArrayofValues(wx))
                                MonthOfPeriod = MonthOfPeriod + 1
                                If MonthOfPeriod > 12 Then
                                    MonthOfPeriod = 1
                                    YearOfPeriod = YearOfPeriod + 1
                                End If
                                Select Case MonthOfPeriod
                                    Case 1, 2, 3 : QuarterOfPeriodl = 1
                                    Case 4, 5, 6 : QuarterOfPeriodl = 2
                                    Case 7, 8, 9 : QuarterOfPeriodl = 3
                                    Case Else : QuarterOfPeriodl = 4
                                End Select
                            Next
                            If Granularity = Qdv.UserApi.Granularity.Quarter Then
                                Dim IntermediaryDic2 As New List(Of Double)
                                Dim MyPreviousQuarterlyKey As String = ""
                                Dim MyActualQuarterly As String = ""
                                Dim CumulativeValueForQuarter As Double = 0
                                For Each KeyNValue As KeyValuePair(Of String, Double) In IntermediaryDic
                                    ' Characters 0 to 3 are the year and character 8 the quarter
                                    ' digit, so 2024-03-1 becomes 2024-1. Starting in February
                                    ' with values a, b, c, d labelled February to May, the result
                                    ' is a + b for Q1 and c + d for Q2.
                                    MyActualQuarterly = KeyNValue.Key.Substring(0, 4) & "-" & KeyNValue.Key.Substring(8, 1)
                                    If MyPreviousQuarterlyKey = "" Then MyPreviousQuarterlyKey = MyActualQuarterly
                                    If MyActualQuarterly = MyPreviousQuarterlyKey Then
                                        CumulativeValueForQuarter = CumulativeValueForQuarter + KeyNValue.Value
                                    Else
                                        IntermediaryDic2.Add(CumulativeValueForQuarter)
                                        CumulativeValueForQuarter = KeyNValue.Value
                                    End If
                                    MyPreviousQuarterlyKey = MyActualQuarterly
                                Next
                                ' The last running group is only flushed after the loop.
                                IntermediaryDic2.Add(CumulativeValueForQuarter)
                                ArrayofValues = IntermediaryDic2.ToArray
                            Else
                                Dim IntermediaryDic2 As New List(Of Double)
                                Dim MyPreviousYearlyKey As String = ""
                                Dim MyActualYear As String = ""
                                Dim CumulativeValueForYear As Double = 0
                                For Each KeyNValue As KeyValuePair(Of String, Double) In IntermediaryDic
                                    MyActualYear = KeyNValue.Key.Substring(0, 4)
                                    If MyPreviousYearlyKey = "" Then MyPreviousYearlyKey = MyActualYear
                                    If MyActualYear = MyPreviousYearlyKey Then
                                        CumulativeValueForYear = CumulativeValueForYear + KeyNValue.Value
                                    Else
                                        IntermediaryDic2.Add(CumulativeValueForYear)
                                        CumulativeValueForYear = KeyNValue.Value
                                    End If
                                    MyPreviousYearlyKey = MyActualYear
                                Next
                                IntermediaryDic2.Add(CumulativeValueForYear)
                                ArrayofValues = IntermediaryDic2.ToArray
                            End If
                        End If
                        Dim SumofArrayOfvalues As Double = 0
                        For vb = 0 To UBound(ArrayofValues)
                            SumofArrayOfvalues = SumofArrayOfvalues + ArrayofValues(vb)
                        Next
                        ' Any rounding gap between the period values and the total goes into the
                        ' last period, so the periods sum exactly to the total before the split
                        ' share is applied.
                        If SumofArrayOfvalues <> TotalValueForField Then
                            ArrayofValues(UBound(ArrayofValues)) = ArrayofValues(UBound(ArrayofValues)) + (TotalValueForField - SumofArrayOfvalues)
                        End If
                        Dim OffsetForMonthDuringSplit As Integer = 0
                        ' The period counter starts at the split's first month, quarter or year
                        ' and moves one step per element after the first, wrapping December to
                        ' January and Q4 to Q1 with the year incremented.
                        For rt = 0 To UBound(ArrayofValues)
                            OffsetForMonthDuringSplit = OffsetForMonthDuringSplit + 1
                            If rt > 0 Then
                                If Granularity = Qdv.UserApi.Granularity.Quarter Then
                                    If InitialQuarterOfSplit < 4 Then
                                        InitialQuarterOfSplit = InitialQuarterOfSplit + 1
                                    Else
                                        InitialYearOfSplit = InitialYearOfSplit + 1
                                        InitialQuarterOfSplit = 1
                                    End If
                                ElseIf Granularity = Qdv.UserApi.Granularity.Year Then
                                    InitialYearOfSplit = InitialYearOfSplit + 1
                                Else
                                    If InitialMonthOfSplit < 12 Then
                                        InitialMonthOfSplit = InitialMonthOfSplit + 1
                                    Else
                                        InitialYearOfSplit = InitialYearOfSplit + 1
                                        InitialMonthOfSplit = 1
                                    End If
                                End If
                            End If
                            ' The split share scales each period value, e.g. 1,000 in a period
                            ' with share 0.25 writes 250.
                            Dim MonthlyValueOfSpecificTaskField As Double = ArrayofValues(rt) * FractionOfFieldDuringSplit
                            ' Zero-valued periods write no row but are remembered with their key
                            ' and first-day date.
                            If MonthlyValueOfSpecificTaskField = 0 Then
                                'Storing this as convered for Zero Difference potentially
                                If Granularity = Qdv.UserApi.Granularity.Quarter Then
                                    Dim MyDateKeyForDic As String = "Y" & Format(InitialYearOfSplit, "0000") & "_Q" & Format(InitialQuarterOfSplit, "0")
                                    ' A quarter's date is its first month, (q - 1) * 3 + 1, so Q3
                                    ' starts in July.
                                    Dim MyDateForPlannerEntriesForDic As New Date(InitialYearOfSplit, (InitialQuarterOfSplit - 1) * 3 + 1, 1)
                                    If Not DicOfDateCoveredByPlannerdataWithZeroFraction.ContainsKey(MyDateKeyForDic) Then DicOfDateCoveredByPlannerdataWithZeroFraction.Add(MyDateKeyForDic, MyDateForPlannerEntriesForDic)
                                ElseIf Granularity = Qdv.UserApi.Granularity.Year Then
                                    Dim MyDateKeyForDic As String = "Y" & Format(InitialYearOfSplit, "0000")
                                    Dim MyDateForPlannerEntriesForDic As Date = New Date(InitialYearOfSplit, 1, 1)
                                    If Not DicOfDateCoveredByPlannerdataWithZeroFraction.ContainsKey(MyDateKeyForDic) Then DicOfDateCoveredByPlannerdataWithZeroFraction.Add(MyDateKeyForDic, MyDateForPlannerEntriesForDic)
                                Else
                                    Dim MyDateKeyForDic As String = "Y" & Format(InitialYearOfSplit, "0000") & "_M" & Format(InitialMonthOfSplit, "00")
                                    Dim MyDateForPlannerEntriesForDic As Date = New Date(InitialYearOfSplit, InitialMonthOfSplit, 1)
                                    If Not DicOfDateCoveredByPlannerdataWithZeroFraction.ContainsKey(MyDateKeyForDic) Then DicOfDateCoveredByPlannerdataWithZeroFraction.Add(MyDateKeyForDic, MyDateForPlannerEntriesForDic)
                                End If
                                Continue For
                            End If
                            ' Each non-zero period writes one row: task ID, first day of the
                            ' period as an OLE date, the key as text and the value; keys look like
                            ' Y2024_M05, Y2024_Q3 or Y2024. Periods given a row are recorded so
                            ' the placeholder pass skips them.
                            If Granularity = Qdv.UserApi.Granularity.Quarter Then
                                Dim MyDateKeyForDic As String = "Y" & Format(InitialYearOfSplit, "0000") & "_Q" & Format(InitialQuarterOfSplit, "0")
                                Dim MyDateForPlannerEntriesForDic As New Date(InitialYearOfSplit, (InitialQuarterOfSplit - 1) * 3 + 1, 1)
                                TimeSheet.Cells(LineInTimeSheet, 0).Value = CurrentTaskUniqueId
                                TimeSheet.Cells(LineInTimeSheet, 3).Value = MyDateKeyForDic
                                TimeSheet.Cells(LineInTimeSheet, 1).Value = MyDateForPlannerEntriesForDic.ToOADate
                                If Not DicOfDatesCoveredByTasksForDate.ContainsKey(MyDateKeyForDic) Then DicOfDatesCoveredByTasksForDate.Add(MyDateKeyForDic, MyDateForPlannerEntriesForDic)
                            ElseIf Granularity = Qdv.UserApi.Granularity.Year Then
                                Dim MyDateKeyForDic As String = "Y" & Format(InitialYearOfSplit, "0000")
                                Dim MyDateForPlannerEntriesForDic As Date = New Date(InitialYearOfSplit, 1, 1)
                                TimeSheet.Cells(LineInTimeSheet, 0).Value = CurrentTaskUniqueId
                                TimeSheet.Cells(LineInTimeSheet, 3).Value = MyDateKeyForDic
                                TimeSheet.Cells(LineInTimeSheet, 1).Value = MyDateForPlannerEntriesForDic.ToOADate
                                If Not DicOfDatesCoveredByTasksForDate.ContainsKey(MyDateKeyForDic) Then DicOfDatesCoveredByTasksForDate.Add(MyDateKeyForDic, MyDateForPlannerEntriesForDic)
                            Else
                                Dim MyDateKeyForDic As String = "Y" & Format(InitialYearOfSplit, "0000") & "_M" & Format(InitialMonthOfSplit, "00")
                                Dim MyDateForPlannerEntriesForDic As Date = New Date(InitialYearOfSplit, InitialMonthOfSplit, 1)
                                TimeSheet.Cells(LineInTimeSheet, 0).Value = CurrentTaskUniqueId
                                TimeSheet.Cells(LineInTimeSheet, 3).Value = MyDateKeyForDic
                                TimeSheet.Cells(LineInTimeSheet, 1).Value = MyDateForPlannerEntriesForDic.ToOADate
                                If Not DicOfDatesCoveredByTasksForDate.ContainsKey(MyDateKeyForDic) Then DicOfDatesCoveredByTasksForDate.Add(MyDateKeyForDic, MyDateForPlannerEntriesForDic)
                            End If
                            TimeSheet.Cells(LineInTimeSheet, 2).Value = MonthlyValueOfSpecificTaskField
                            Dim Y As Integer = 4
                            For Each IndexOfColInTaskSheet As Integer In ColIndexFilteringFieldsForTaskSheet
                                ' Filtering fields are copied as trimmed text from the WBS row
                                ' into the columns after the fixed four.
                                TimeSheet.Cells(LineInTimeSheet, Y).Value = TaskSheet.Cells(k, IndexOfColInTaskSheet).Text.Trim
                                Y += 1
                            Next
                            LineInTimeSheet += 1
                            ' Stops with an error once the next row index would pass 1048575, the
                            ' last row of an Excel-sized sheet; rows already written stay.
                            If LineInTimeSheet > 1048575 Then Return String.Format(My.Resources.TooManyRowsForExcel, NameOfNewSheet) 'Too many rows for an excel sheet
                        Next
                    Next
                End If
            End If
        Next
        'Adding dates with ZeroValue where DirDifference might exists
        For Each MyDicEntry As KeyValuePair(Of String, Date) In DicOfDateCoveredByPlannerdataWithZeroFraction
            ' Placeholder rows give periods that only had zero values a place on the date axis:
            ' value 0, the ID copied from the first data row, and [DATE-WITH-NO-VALUE] in every
            ' filtering column.
            If Not DicOfDatesCoveredByTasksForDate.ContainsKey(MyDicEntry.Key) Then
                TimeSheet.Cells(LineInTimeSheet, 0).Value = TimeSheet.Cells(1, 0).Text
                TimeSheet.Cells(LineInTimeSheet, 3).Value = MyDicEntry.Key
                TimeSheet.Cells(LineInTimeSheet, 1).Value = MyDicEntry.Value.ToOADate
                TimeSheet.Cells(LineInTimeSheet, 2).Value = 0
                Dim Y As Integer = 4
                For Each IndexOfColInTaskSheet As Integer In ColIndexFilteringFieldsForTaskSheet
                    TimeSheet.Cells(LineInTimeSheet, Y).Value = "[DATE-WITH-NO-VALUE]"
                    Y += 1
                Next
                LineInTimeSheet += 1
                If LineInTimeSheet > 1048575 Then Return String.Format(My.Resources.TooManyRowsForExcel, NameOfNewSheet) 'Too many rows for an excel sheet
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Loads a Stimulsoft report definition, points its first Excel database at the given file and
    ''' shows the report. Returns an empty string on success, or an error message with the exception
    ''' text when loading, lookup or display throws.
    ''' </summary>
    Public Function DiplayStimulsoftReportFromDataSource(ByVal FullPathToReport As String, ByVal FullPathToDataSource As String) As String
        Dim MyStiReport As StiReport = Nothing
        Try
            MyStiReport = New StiReport
            MyStiReport.ScriptLanguage = StiReportLanguageType.VB
            MyStiReport.Load(FullPathToReport)
            Dim QDVDatabaseName As String = GetQDVDatabaseNameFromReport(MyStiReport)
            ' A report with no Excel database cannot be redirected, so it is rejected before
            ' anything is shown.
            If QDVDatabaseName = "" Then Return String.Format("Cannot find a valid Excel source in report: {0}", FullPathToReport)
            Dim MyQDVExcelDB As StiExcelDatabase = TryCast(MyStiReport.Dictionary.Databases(QDVDatabaseName), StiExcelDatabase)
            ' Only the data file path changes; the report's other database settings stay as saved.
            MyQDVExcelDB.PathData = FullPathToDataSource
            MyStiReport.Show()
            Return ""
        Catch ex As Exception
            Return String.Format("Error attempting to display report: {0} with data source: {1}", FullPathToReport, FullPathToDataSource) & vbCrLf & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Returns the name of the first Excel database in the report's dictionary, or an empty string
    ''' when there is none; other database kinds are passed over. The caller uses that name as the
    ''' key to fetch the database again.
    ''' </summary>
    Public Shared Function GetQDVDatabaseNameFromReport(ByVal Report As StiReport) As String
        For Each MYExcelDatabase As StiDatabase In Report.Dictionary.Databases
            Dim MyExcelDB As StiExcelDatabase = TryCast(MYExcelDatabase, StiExcelDatabase)
            If Not IsNothing(MyExcelDB) Then
                Return MyExcelDB.Name
            End If
        Next
        Return ""
    End Function

End Class
End Namespace
