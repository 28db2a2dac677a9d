' Spreads each minute row's time-frame instruction over the period positions of its set of fields.
' CalculateTimeFrameFields selects rows by progress statement, task and GanttFeature, turns each
' start period and duration into partial first and last periods, gets per-period values from
' EsClReadCurves.FillPeriods, and upserts or deletes rows of DataMinutesPLDetail.
' GetDetailFollowingCurve spreads from a row's start and end Julian dates instead and adds the
' result into a caller's dictionary, so several rows can sum into one series. Both read the grid
' from GetSetOfFieldInfo, preferring the sub-period, and the position count from VarColsMinutes
' under "<set>_InputPerUnitPeriods".
Imports System.Data.SQLite
Imports Qdv.CommonApi

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

#Region "Public Variables"

#Region "Long Variables"

#End Region 'Long variables

#Region "Database Connection Variables"


#End Region 'Db connection variable

#Region "Collections"

#End Region  'Collections

#End Region 'Public Variables

#Region "Private Variables"

#Region "Member Variables"


#End Region 'Member Variables

#End Region 'Private Variables

#Region "Functions and Subs"

    ''' <summary>
    ''' Recomputes the detail rows for the current progress statement and returns True when at least
    ''' one row was selected, whether or not any value changed. An empty TaskIndex selects every
    ''' task whose index starts with "001". A given TaskIndex with a LineNumber of 0 or less selects
    ''' every line of that task. Without ForceComputation only rows flagged PlannerDataIsWrong = 1
    ''' are taken. All statements run on EstimateConnection, and the method opens no transaction of
    ''' its own.
    ''' </summary>
    Private Function CalculateTimeFrameFields(TaskIndex As String, LineNumber As Int32, ForceComputation As Boolean) As Boolean
        Dim VariableWhere As String = ""
        ' Only lines with a positive LineNumber and a non-empty curve in the current progress
        ' statement take part.
        VariableWhere = "Where m.ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND LineNumber > 0 AND Curve <> ''"
        If TaskIndex = "" Then
            VariableWhere &= " AND TaskIndex like '001%'"
        Else
            ' Single quotes are doubled because the task index is concatenated into the SQL text
            ' instead of being bound as a parameter.
            VariableWhere &= " AND TaskIndex = '" & Replace(TaskIndex, "'", "''") & "'"
            If LineNumber > 0 Then
                VariableWhere &= " AND LineNumber = " & Format(LineNumber, "0")
            End If
        End If
        VariableWhere &= If(ForceComputation, "", " AND PlannerDataIsWrong = 1")
        ' There are two copies of the same filter: sqlWhere for sets whose time frame does not
        ' follow the planner, and sqlWhere1 for sets that do. Both are reused unchanged by the
        ' PlannerDataIsWrong updates at the end, so the rows that are reset meet the same
        ' conditions as the rows selected here.
        Dim sqlWhere As String = VariableWhere
        Dim sqlWhere1 As String = VariableWhere
        Dim theCommand = New SQLiteCommand("", EstimateConnection)
        sqlWhere &= " And s.TimeFrameFollowsPlanner = 0"
        ' First branch: every matching line whose set of fields is not tied to the planner,
        ' whatever its Gantt state.
        theCommand.CommandText = "Select m.RowID, m.TaskIndex, m.Linenumber, d.SetOfFields, d.Instruction, d.Curve, d.Startperiod, d.Duration From Minutes m" _
            & " Inner Join DataMinutesPL d" _
            & " On m.RowID = d.IDInMinutes" _
            & " Inner Join SetOfFieldInfo s" _
            & " On d.SetOfFields = s.SetOfFields " & sqlWhere
        ' For sets that follow the planner, a line is recomputed here only when it has no Gantt
        ' link. For the minute modes that means no DataMinutesGantt row. For WBS it means an empty
        ' BoQKeyInGantt. WBSAndMinutes needs both. Any other GanttFeature value adds no second
        ' branch, so those lines are left out.
        Select Case GanttFeature
            Case EGantt.Minutes, EGantt.MinutesNoHost
                ' The left join plus "KeyInGantt Is NULL" keeps only minutes that have no
                ' DataMinutesGantt row.
                sqlWhere1 &= " And s.TimeFrameFollowsPlanner = 1 And g.KeyInGantt Is NULL"
                theCommand.CommandText &= " UNION ALL Select m.RowID, m.TaskIndex, m.Linenumber, d.SetOfFields, d.Instruction, d.Curve, d.Startperiod, d.Duration From Minutes m" _
                    & " Inner Join DataMinutesPL d" _
                    & " On m.RowID = d.IDInMinutes" _
                    & " Inner Join SetOfFieldInfo s" _
                    & " On d.SetOfFields = s.SetOfFields" _
                    & " Left Join DataMinutesGantt g On m.rowid = g.IdInMinutes " & sqlWhere1
            Case EGantt.WBS
                sqlWhere1 &= " And s.TimeFrameFollowsPlanner = 1 And b.BoQKeyInGantt= ''"
                ' A BoQ item is matched to its minute through the same progress statement and a
                ' BoQHexindex equal to TaskIndex.
                theCommand.CommandText &= " UNION ALL Select m.RowID, m.TaskIndex, m.Linenumber, d.SetOfFields, d.Instruction, d.Curve, d.Startperiod, d.Duration From BoQ b" _
                    & " Inner Join Minutes m ON b.ProgressStatementItBelongs = m.ProgressStatementItBelongs AND b.BoQHexindex = m.Taskindex" _
                    & " Inner Join DataMinutesPL d" _
                    & " On m.RowID = d.IDInMinutes" _
                    & " Inner Join SetOfFieldInfo s" _
                    & " On d.SetOfFields = s.SetOfFields " & sqlWhere1
            Case EGantt.WBSAndMinutes
                sqlWhere1 &= " And s.TimeFrameFollowsPlanner = 1 And b.BoQKeyInGantt= '' AND g.KeyInGantt Is NULL"
                theCommand.CommandText &= " UNION ALL Select m.RowID, m.TaskIndex, m.Linenumber, d.SetOfFields, d.Instruction, d.Curve, d.Startperiod, d.Duration From BoQ b" _
                    & " Inner Join Minutes m ON b.ProgressStatementItBelongs = m.ProgressStatementItBelongs AND b.BoQHexindex = m.Taskindex" _
                    & " Inner Join DataMinutesPL d" _
                    & " On m.RowID = d.IDInMinutes" _
                    & " Inner Join SetOfFieldInfo s" _
                    & " On d.SetOfFields = s.SetOfFields Left Join DataMinutesGantt g On m.rowid = g.IdInMinutes " & sqlWhere1
        End Select
        ' Sorting by set of fields groups the rows, so the per-set lookups in the loop run once
        ' per group instead of once per row.
        theCommand.CommandText &= " Order By d.SetOfFields"
        ' The whole result is loaded into memory first, which lets theCommand be reused for
        ' deletes inside the loop.
        Dim theAdapter1 As New SQLiteDataAdapter(theCommand)
        Dim theDataTable = New DataTable
        theAdapter1.Fill(theDataTable)
        Dim FullUpdateComm As SQLiteCommand = Nothing
        Dim FullInsertCommand As SQLiteCommand = Nothing
        Dim FullDeleteCommand As SQLiteCommand = Nothing
        ' The three parameterised commands are prepared once and rebound for each row and
        ' position. They are only needed when something was selected.
        If theDataTable.Rows.Count > 0 Then
            FullUpdateComm = New SQLiteCommand("Update DataMinutesPLDetail Set Value = @Value Where IdInMinutes = @IdInMinutes AND ColumnID = @ColumnID AND Position = @Position",
                        EstimateConnection)
            FullUpdateComm.Parameters.Add("@Value", DbType.Double)
            FullUpdateComm.Parameters.Add("@IdInMinutes", DbType.Int64)
            FullUpdateComm.Parameters.Add("@ColumnID", DbType.String)
            FullUpdateComm.Parameters.Add("@Position", DbType.Int32)

            FullInsertCommand = New SQLiteCommand("Insert Into DataMinutesPLDetail (IdInMinutes, SetOfFields, ColumnID, Position, Value) Values (@IdInMinutes, @SetOfFields, @ColumnID, @Position, @Value)", EstimateConnection)
            FullInsertCommand.Parameters.Add("@Value", DbType.Double)
            FullInsertCommand.Parameters.Add("@IdInMinutes", DbType.Int64)
            FullInsertCommand.Parameters.Add("@SetOfFields", DbType.String)
            FullInsertCommand.Parameters.Add("@ColumnID", DbType.String)
            FullInsertCommand.Parameters.Add("@Position", DbType.Int32)

            FullDeleteCommand = New SQLiteCommand("Delete From DataMinutesPLDetail Where IdInMinutes = @IdInMinutes AND ColumnID = @ColumnID AND Position = @Position",
                                                  EstimateConnection)
            FullDeleteCommand.Parameters.Add("@IdInMinutes", DbType.Int64)
            FullDeleteCommand.Parameters.Add("@ColumnID", DbType.String)
            FullDeleteCommand.Parameters.Add("@Position", DbType.Int32)
        End If

        ' These hold the current set of fields and its grid. varSetOfFields starts empty, so the
        ' first row always triggers the lookup.
        Dim varSetOfFields As String = ""
        Dim nrOfPositions As Int32 = 0
        Dim fieldInfo As SetOfFieldInfo = Nothing
        Dim startDate As Date = Today
        Dim MainPeriod As EPeriod = EPeriod.None
        For Each drow As DataRow In theDataTable.Rows
            Dim rowID As Int64 = drow(0)
            If drow(3) <> varSetOfFields Then
                ' Rows whose set has no "_InputPerUnitPeriods" column are skipped. varSetOfFields
                ' is not updated in that case, so each later row of the same set is checked and
                ' skipped again.
                If Not VarColsMinutes.ContainsKey(drow(3) & "_InputPerUnitPeriods") Then Continue For
                nrOfPositions = VarColsMinutes(drow(3) & "_InputPerUnitPeriods").NrOfPositions
                varSetOfFields = drow(3)
                fieldInfo = GetSetOfFieldInfo(varSetOfFields)
                startDate = fieldInfo.StartDate
                ' When a sub-period is set, it defines the grid unit instead of the main period.
                If fieldInfo.SubPeriod = EPeriod.None Then
                    MainPeriod = fieldInfo.MainPeriod
                Else
                    MainPeriod = fieldInfo.SubPeriod
                End If
            End If

            Dim TheInstruction As Double = drow(4)
            Dim TheCurve As String = drow(5)
            Dim TheNrOfPeriods As Int32 = nrOfPositions
            Dim TheStartPeriod As Double = drow(6)
            Dim TheDuration As Double = drow(7)
            ' adjustment is the share of the first grid period already past on the set's start
            ' date. It is added to the start period so that the spread begins part way into that
            ' period.
            Dim adjustment As Double = 0

            Select Case MainPeriod
                ' Decade takes the year fraction divided by ten. For 1 March in a non-leap year:
                ' (60 - 1) / 365 ≈ 0.1616, which becomes 0.01616.
                Case EPeriod.Decade
                    If Date.IsLeapYear(startDate.Year) Then
                        If startDate.DayOfYear < 366 Then adjustment = (startDate.DayOfYear - 1) / 366
                    Else
                        If startDate.DayOfYear < 365 Then adjustment = (startDate.DayOfYear - 1) / 365
                    End If
                    adjustment = adjustment / 10
                ' The last day of the year gives no adjustment, because the guard needs DayOfYear
                ' to be below the year length.
                Case EPeriod.Year
                    If Date.IsLeapYear(startDate.Year) Then
                        If startDate.DayOfYear < 366 Then adjustment = (startDate.DayOfYear - 1) / 366
                    Else
                        If startDate.DayOfYear < 365 Then adjustment = (startDate.DayOfYear - 1) / 365
                    End If
                ' Example: 16 May falls in the quarter that starts on 1 April and is 91 days long.
                ' 45 days have passed, so adjustment ≈ 0.4945.
                Case EPeriod.Quarter
                    Dim StartOfQuarter = New Date(startDate.Year, (startDate.Month - 1) \ 3 * 3 + 1, 1)
                    Dim DaysInQuarter As Int32 = (StartOfQuarter.AddMonths(3) - StartOfQuarter).Days
                    adjustment = (startDate - StartOfQuarter).Days / DaysInQuarter
                ' Example: the 11th of a 30-day month gives (11 - 1) / 30 ≈ 0.333.
                Case EPeriod.Month
                    Dim DaysInMonth = Date.DaysInMonth(startDate.Year, startDate.Month)
                    adjustment = (startDate.Day - 1) / DaysInMonth
                ' DayOfWeek counts Sunday as 0. Monday gives 0, Wednesday gives 2/7, and Sunday
                ' gives -1/7, which the range check below ignores.
                Case EPeriod.Week
                    adjustment = (startDate.DayOfWeek - 1) / 7
                Case EPeriod.Day, EPeriod.None
            End Select
            ' Only a fraction strictly between 0 and 1 is applied, so Day and None grids keep the
            ' whole start period.
            If adjustment < 1 And adjustment > 0 Then TheStartPeriod += adjustment
            ' The start is clamped into the grid 1..TheNrOfPeriods, and the duration is trimmed so
            ' the spread ends on the last position at the latest. A negative duration becomes a
            ' tiny positive one.
            If TheStartPeriod > TheNrOfPeriods Then TheStartPeriod = TheNrOfPeriods
            If TheStartPeriod < 1 Then TheStartPeriod = 1
            If TheStartPeriod + TheDuration - 1 > TheNrOfPeriods Then TheDuration = TheNrOfPeriods - TheStartPeriod + 1
            If TheDuration < 0 Then TheDuration = 0.0000001
            Dim VarToSet As Boolean = False
            ' Every position starts at zero, so any position outside the spread is deleted below.
            Dim dict1 As New Dictionary(Of Int32, Object)
            For ii As Int32 = 0 To nrOfPositions - 1
                dict1.Add(ii, 0.0R)
            Next
            ' A zero instruction removes all of this minute's detail rows for the set's column in
            ' one statement, instead of one per position.
            If TheInstruction = 0 Then
                theCommand.CommandText = "Delete From DataMinutesPLDetail Where ColumnID = '" & Replace(varSetOfFields, "'", "''") & "_InputPerUnitPeriods' AND IDInMinutes = " & rowID
                theCommand.ExecuteNonQuery()
            Else


                Dim NrOfIntervalsToBeSpread As Double = 0.0000001
                ' Counts the periods the spread touches. The epsilon absorbs rounding noise, so a
                ' sum just above a whole number does not add a period. Example: start 2.5 and
                ' duration 3 give Ceiling(3.4999999) = 4 periods, positions 2 to 5.
                Dim numberOfPeriods As Double = Math.Ceiling(TheDuration + TheStartPeriod - Math.Floor(TheStartPeriod) - NrOfIntervalsToBeSpread)
                Dim factorFirstPeriod As Double = 0.0

                ' factorFirstPeriod is the covered share of the first period. It is 1 for a
                ' whole-number start, otherwise the part up to the next whole number, so 0.5 for a
                ' start of 2.5.
                If TheStartPeriod - Math.Floor(TheStartPeriod) = 0.0 Then
                    factorFirstPeriod = 1
                Else
                    factorFirstPeriod = Math.Abs(Math.Ceiling(TheStartPeriod) - TheStartPeriod)
                End If

                Dim factorLastPeriod As Double = 0.0
                ' factorLastPeriod is the covered share of the last period. It is taken as 1 when
                ' the end falls on a boundary or within epsilon above one. Start 2.5 with duration
                ' 3 ends at 5.5, giving 0.5.
                If TheStartPeriod + TheDuration - Math.Floor(TheStartPeriod + TheDuration) < NrOfIntervalsToBeSpread Then
                    factorLastPeriod = 1
                Else
                    factorLastPeriod = Math.Abs(TheStartPeriod + TheDuration - Math.Floor(TheStartPeriod + TheDuration))
                End If

                ' Consistency check: the inner full periods plus the two partial shares must equal
                ' the duration, for example 4 - 2 + 0.5 + 0.5 = 3. A mismatch only shows a
                ' message, and the spreading still goes ahead.
                If numberOfPeriods > 1 AndAlso Math.Abs(numberOfPeriods - 2 + factorFirstPeriod + factorLastPeriod - TheDuration) > 2.0 * NrOfIntervalsToBeSpread Then
                    Common.MsgBox(My.Resources.Resources.ErrorInSpreading, MsgBoxStyle.Critical, My.Resources.Resources.ErrorSimple, 0)
                End If

                ' Maps the grid period to the curve unit. EPeriod.None has no case and keeps
                ' Month.
                Dim theUnit As PeakCurveUnit = PeakCurveUnit.Month
                Select Case MainPeriod
                    Case EPeriod.Day
                        theUnit = PeakCurveUnit.Day
                    Case EPeriod.Week
                        theUnit = PeakCurveUnit.Week
                    Case EPeriod.Month
                        theUnit = PeakCurveUnit.Month
                    Case EPeriod.Quarter
                        theUnit = PeakCurveUnit.Quarter
                    Case EPeriod.Year
                        theUnit = PeakCurveUnit.Year
                    Case EPeriod.Decade
                        theUnit = PeakCurveUnit.Decade
                End Select

                ' FillPeriods receives the instruction, the curve, the count of touched periods
                ' and the two partial shares. VarToSet is passed in as False and decides below
                ' whether the values are written.
                Dim itemVPex As Double() = EsClReadCurves.FillPeriods(Me, TheInstruction, TheCurve, CInt(numberOfPeriods), factorFirstPeriod, factorLastPeriod, VarToSet, theUnit)

                ' Values go into the grid from 0-based index Floor(start) - 1 onward, so a start
                ' of 2.5 fills index 1 first.
                If Not VarToSet Or TheCurve.Trim = "" Then
                    For ii As Int32 = 0 To itemVPex.Length - 1
                        dict1.Item(CInt(ii + Math.Floor(TheStartPeriod) - 1)) = itemVPex(ii)
                    Next
                End If
                ' The row-level parameters are bound once per minute. Only @Position and @Value
                ' change inside the position loop.
                FullUpdateComm.Parameters("@IdInMinutes").Value = rowID
                FullUpdateComm.Parameters("@ColumnID").Value = varSetOfFields & "_InputPerUnitPeriods"

                FullInsertCommand.Parameters("@IdInMinutes").Value = rowID
                FullInsertCommand.Parameters("@SetOfFields").Value = varSetOfFields
                FullInsertCommand.Parameters("@ColumnID").Value = varSetOfFields & "_InputPerUnitPeriods"

                FullDeleteCommand.Parameters("@IdInMinutes").Value = rowID
                FullDeleteCommand.Parameters("@ColumnID").Value = varSetOfFields & "_InputPerUnitPeriods"

                ' For each position, a zero value deletes any stored row. A non-zero value updates
                ' the stored row, and is inserted when the update touched no row. As a result,
                ' missing rows are created and this loop never stores a zero.
                For ii As Int32 = 0 To nrOfPositions - 1
                    If dict1.Item(ii) = 0 Then
                        FullDeleteCommand.Parameters("@Position").Value = ii
                        FullDeleteCommand.ExecuteNonQuery()
                    Else
                        FullUpdateComm.Parameters("@Position").Value = ii
                        FullUpdateComm.Parameters("@Value").Value = dict1.Item(ii)
                        If FullUpdateComm.ExecuteNonQuery = 0 Then
                            FullInsertCommand.Parameters("@Position").Value = ii
                            FullInsertCommand.Parameters("@Value").Value = dict1.Item(ii)
                            FullInsertCommand.ExecuteNonQuery()
                        End If
                    End If
                Next
            End If
        Next
        If theDataTable.Rows.Count > 0 Then
            ' PlannerDataIsWrong is reset only when the CostAndTimeDetailsForTimeframes flag is
            ' on. Otherwise the same rows are selected again on the next unforced call.
            If CalculationFlags.GetFlag(clCalculationFlags.FL.CostAndTimeDetailsForTimeframes) Then
                ' This uses the same filter as the first select branch, so it also resets rows
                ' skipped above for lacking an "_InputPerUnitPeriods" column.
                theCommand.CommandText = "Update DataMinutesPL Set PlannerDataIsWrong = 0" _
                & " Where IdInMinutes IN" _
                & " (Select m.RowID From Minutes m" _
                & " Inner Join DataMinutesPL d" _
                & " ON m.RowID = d.IDInMinutes" _
                & " Inner Join SetOfFieldInfo s" _
                & " On d.SetOfFields = s.SetOfFields " & sqlWhere & ")"
                theCommand.ExecuteNonQuery()
                Dim theCalculationModalities As EGantt = GanttFeature

                ' The second update mirrors the Gantt-dependent branch of the select. Any other
                ' GanttFeature value leaves those rows flagged.
                Select Case theCalculationModalities
                    Case EGantt.Minutes, EGantt.MinutesNoHost
                        theCommand.CommandText = "Update DataMinutesPL Set PlannerDataIsWrong = 0" _
                        & " Where IdInMinutes IN" _
                        & " (Select m.RowID From Minutes m" _
                        & " Inner Join DataMinutesPL d ON m.RowID = d.IDInMinutes" _
                        & " Inner Join SetOfFieldInfo s On d.SetOfFields = s.SetOfFields" _
                        & " Left Join DataMinutesGantt g On m.rowid = g.IdInMinutes " & sqlWhere1 & ")"
                        theCommand.ExecuteNonQuery()
                    Case EGantt.WBS
                        theCommand.CommandText = "Update DataMinutesPL Set PlannerDataIsWrong = 0" _
                        & " Where IdInMinutes IN" _
                        & " (Select m.RowID From BoQ b" _
                        & " Inner Join Minutes m ON b.ProgressStatementItBelongs = m.ProgressStatementItBelongs AND b.BoQHexindex = m.TaskIndex" _
                        & " Inner Join DataMinutesPL d ON m.RowID = d.IDInMinutes" _
                        & " Inner Join SetOfFieldInfo s On d.SetOfFields = s.SetOfFields " & sqlWhere1 & ")"
                        theCommand.ExecuteNonQuery()
                    Case EGantt.WBSAndMinutes
                        theCommand.CommandText = "Update DataMinutesPL Set PlannerDataIsWrong = 0" _
                        & " Where IdInMinutes IN" _
                        & " (Select m.RowID From BoQ b" _
                        & " Inner Join Minutes m ON b.ProgressStatementItBelongs = m.ProgressStatementItBelongs AND b.BoQHexindex = m.TaskIndex" _
                        & " Inner Join DataMinutesPL d ON m.RowID = d.IDInMinutes" _
                        & " Inner Join SetOfFieldInfo s On d.SetOfFields = s.SetOfFields" _
                        & " Left Join DataMinutesGantt g On m.rowid = g.IdInMinutes " & sqlWhere1 & ")"
                        theCommand.ExecuteNonQuery()
                End Select
            End If
        End If
        ' The three commands exist only when rows were selected, hence the Nothing checks.
        If Not FullUpdateComm Is Nothing Then FullUpdateComm.Dispose()
        If Not FullInsertCommand Is Nothing Then FullInsertCommand.Dispose()
        If Not FullDeleteCommand Is Nothing Then FullDeleteCommand.Dispose()
        theCommand.Dispose()
        Return theDataTable.Rows.Count > 0
    End Function

    ''' <summary>
    ''' Spreads one row's instruction, scaled by its Percent, over the grid between its start and
    ''' end Julian dates, and adds the values into Itemdic keyed by 0-based position. The row must
    ''' carry SetOfFields, Instruction, Percent, Curve, StartDate, enddate and RowID. With FirstPart
    ''' True, the dictionary is first reset to zero for every position. Otherwise values are added
    ''' to what earlier calls left, so every key reached must already exist. A set without an
    ''' "_InputPerUnitPeriods" column leaves Itemdic untouched, even when FirstPart is True.
    ''' </summary>
    Private Sub GetDetailFollowingCurve(drow As DataRow, Itemdic As Dictionary(Of Int32, Double), FirstPart As Boolean)
        Dim rowid As Int64 = drow("RowID")
        Dim varSetOfFields As String = drow("SetOfFields")
        Dim nrOfPositions As Int32
        Dim fieldInfo As SetOfFieldInfo
        Dim startDate As Date
        Dim MainPeriod As EPeriod
        Dim theInstruction As Double
        Dim theCurve As String
        Dim TheNrOfPeriods As Int32
        Dim startDateOfCurve, endDateOfCurve As Date
        Dim startOffset, endOffset, numberofPeriods As Int32
        Dim adjustmentStartPeriod, adjustmentEndPeriod As Double
        If VarColsMinutes.ContainsKey(drow("SetOfFields") & "_InputPerUnitPeriods") Then
            nrOfPositions = VarColsMinutes(drow("SetOfFields") & "_InputPerUnitPeriods").NrOfPositions
            fieldInfo = GetSetOfFieldInfo(varSetOfFields)
            startDate = fieldInfo.StartDate
            If fieldInfo.SubPeriod = EPeriod.None Then
                MainPeriod = fieldInfo.MainPeriod
            Else
                MainPeriod = fieldInfo.SubPeriod
            End If
            ' Percent is a percentage, so an instruction of 200 at 25 gives 50.
            theInstruction = (drow("Instruction") * drow("Percent")) / 100
            theCurve = drow("Curve")
            TheNrOfPeriods = nrOfPositions
            startDateOfCurve = Common.DateTimeFromJulianDay(drow("StartDate"), 0).Date
            ' Subtracting 0.001 day moves an end lying exactly on a day boundary back into the
            ' previous date, so the end date is treated as exclusive.
            endDateOfCurve = Common.DateTimeFromJulianDay(drow("enddate") - 0.001, 0).Date

            ' Each case does the same steps. It sets valueDate to the start of the grid and
            ' maxDate to the grid's last day. It clamps both curve dates into that span and turns
            ' them into 0-based period offsets. It then computes the covered share of the first
            ' and the last period.
            Select Case MainPeriod
                Case EPeriod.Decade
                    Dim valueDate As New Date(startDate.Year, 1, 1)
                    ' Here each decade position spans MaxViews years, both for the grid length and
                    ' for the offsets.
                    Dim maxDate As Date = valueDate.AddYears(TheNrOfPeriods * MaxViews).AddDays(-1)
                    If startDateOfCurve < valueDate Then startDateOfCurve = valueDate
                    If startDateOfCurve > maxDate Then startDateOfCurve = maxDate
                    If endDateOfCurve < valueDate Then endDateOfCurve = valueDate
                    If endDateOfCurve > maxDate Then endDateOfCurve = maxDate
                    startOffset = (startDateOfCurve.Year - valueDate.Year) \ MaxViews
                    endOffset = (endDateOfCurve.Year - valueDate.Year) \ MaxViews
                    numberofPeriods = endOffset - startOffset + 1
                    Dim daysInPeriod As Int32 = (valueDate.AddYears(startOffset * MaxViews + MaxViews) - valueDate.AddYears(startOffset * MaxViews)).Days
                    Dim daysBeforeStartDateOfCurve As Int32 = (startDateOfCurve - valueDate.AddYears(startOffset * MaxViews)).Days
                    ' The start share is the part of the period from the start date onward. The
                    ' end share counts days through the end date inclusive, hence the +1.
                    adjustmentStartPeriod = 1 - daysBeforeStartDateOfCurve / daysInPeriod
                    daysInPeriod = (valueDate.AddYears(endOffset * MaxViews + MaxViews) - valueDate.AddYears(endOffset * MaxViews)).Days
                    daysBeforeStartDateOfCurve = ((endDateOfCurve - valueDate.AddYears(endOffset * MaxViews)).Days) + 1
                    adjustmentEndPeriod = daysBeforeStartDateOfCurve / daysInPeriod
                Case EPeriod.Year
                    Dim valueDate As New Date(startDate.Year, 1, 1)
                    Dim maxDate As Date = valueDate.AddYears(TheNrOfPeriods).AddDays(-1)
                    If startDateOfCurve < valueDate Then startDateOfCurve = valueDate
                    If startDateOfCurve > maxDate Then startDateOfCurve = maxDate
                    If endDateOfCurve < valueDate Then endDateOfCurve = valueDate
                    If endDateOfCurve > maxDate Then endDateOfCurve = maxDate
                    ' Example: with the grid starting in 2023, 1 April 2023 (day 91 of 365) gives
                    ' offset 0 and a start share of 1 - 90/365 ≈ 0.753. 30 June 2024 (day 182 of
                    ' 366) gives offset 1 and an end share of 182/366 ≈ 0.497.
                    startOffset = startDateOfCurve.Year - valueDate.Year
                    endOffset = endDateOfCurve.Year - valueDate.Year
                    numberofPeriods = endOffset - startOffset + 1
                    Dim daysInPeriod = If(Date.IsLeapYear(startDateOfCurve.Year), 366, 365)
                    Dim daysBeforeStartDateOfCurve As Int32 = startDateOfCurve.DayOfYear - 1
                    adjustmentStartPeriod = 1 - daysBeforeStartDateOfCurve / daysInPeriod
                    daysInPeriod = If(Date.IsLeapYear(endDateOfCurve.Year), 366, 365)
                    adjustmentEndPeriod = endDateOfCurve.DayOfYear / daysInPeriod
                Case EPeriod.Quarter
                    Dim valueDate As New Date(startDate.Year, (startDate.Month - 1) \ 3 * 3 + 1, 1)
                    Dim maxDate As Date = valueDate.AddMonths(TheNrOfPeriods * 3).AddDays(-1)
                    If startDateOfCurve < valueDate Then startDateOfCurve = valueDate
                    If startDateOfCurve > maxDate Then startDateOfCurve = maxDate
                    If endDateOfCurve < valueDate Then endDateOfCurve = valueDate
                    If endDateOfCurve > maxDate Then endDateOfCurve = maxDate
                    ' Offsets count quarters as year * 4 + quarter index, so quarters across a
                    ' year end subtract cleanly.
                    startOffset = startDateOfCurve.Year * 4 + (startDateOfCurve.Month - 1) \ 3 - (valueDate.Year * 4 + (valueDate.Month - 1) \ 3)
                    endOffset = endDateOfCurve.Year * 4 + (endDateOfCurve.Month - 1) \ 3 - (valueDate.Year * 4 + (valueDate.Month - 1) \ 3)
                    numberofPeriods = endOffset - startOffset + 1
                    Dim daysInPeriod As Int32 = (valueDate.AddMonths(startOffset * 3 + 3) - valueDate.AddMonths(startOffset * 3)).Days
                    Dim daysBeforeStartDateOfCurve As Int32 = (startDateOfCurve - valueDate.AddMonths(startOffset * 3)).Days
                    adjustmentStartPeriod = 1 - daysBeforeStartDateOfCurve / daysInPeriod
                    daysInPeriod = (valueDate.AddMonths(endOffset * 3 + 3) - valueDate.AddMonths(endOffset * 3)).Days
                    daysBeforeStartDateOfCurve = ((endDateOfCurve - valueDate.AddMonths(endOffset * 3)).Days) + 1
                    adjustmentEndPeriod = daysBeforeStartDateOfCurve / daysInPeriod
                Case EPeriod.Month
                    Dim valueDate As New Date(startDate.Year, startDate.Month, 1)
                    Dim maxDate As Date = valueDate.AddMonths(TheNrOfPeriods).AddDays(-1)
                    If startDateOfCurve < valueDate Then startDateOfCurve = valueDate
                    If startDateOfCurve > maxDate Then startDateOfCurve = maxDate
                    If endDateOfCurve < valueDate Then endDateOfCurve = valueDate
                    If endDateOfCurve > maxDate Then endDateOfCurve = maxDate
                    ' Example: with a grid from January, a curve from 10 January to 20 March gives
                    ' offsets 0 and 2, so three periods. With a 31-day January the start share is
                    ' 1 - 9/31 ≈ 0.71, and the end share is 20/31 ≈ 0.645.
                    startOffset = (startDateOfCurve.Year - valueDate.Year) * 12 + (startDateOfCurve.Month - valueDate.Month)
                    endOffset = (endDateOfCurve.Year - valueDate.Year) * 12 + (endDateOfCurve.Month - valueDate.Month)
                    numberofPeriods = endOffset - startOffset + 1
                    Dim daysInPeriod As Int32 = Date.DaysInMonth(startDateOfCurve.Year, startDateOfCurve.Month)
                    Dim daysBeforeStartDateOfCurve As Int32 = startDateOfCurve.Day - 1
                    adjustmentStartPeriod = 1 - daysBeforeStartDateOfCurve / daysInPeriod
                    daysInPeriod = Date.DaysInMonth(endDateOfCurve.Year, endDateOfCurve.Month)
                    daysBeforeStartDateOfCurve = endDateOfCurve.Day
                    adjustmentEndPeriod = daysBeforeStartDateOfCurve / daysInPeriod
                Case EPeriod.Week
                    ' Weeks are seven-day blocks counted from the set's start date, not calendar
                    ' weeks.
                    Dim valueDate As Date = startDate.Date
                    Dim maxDate As Date = valueDate.AddDays(TheNrOfPeriods * 7 - 1)
                    If startDateOfCurve < valueDate Then startDateOfCurve = valueDate
                    If startDateOfCurve > maxDate Then startDateOfCurve = maxDate
                    If endDateOfCurve < valueDate Then endDateOfCurve = valueDate
                    If endDateOfCurve > maxDate Then endDateOfCurve = maxDate
                    startOffset = (startDateOfCurve - valueDate).Days \ 7
                    endOffset = (endDateOfCurve - valueDate).Days \ 7
                    numberofPeriods = endOffset - startOffset + 1
                    Dim DaysBeforeVersionDate As Int32 = (startDateOfCurve - valueDate.AddDays(startOffset * 7)).Days
                    adjustmentStartPeriod = 1 - DaysBeforeVersionDate / 7
                    DaysBeforeVersionDate = (endDateOfCurve - valueDate.AddDays(endOffset * 7)).Days + 1
                    adjustmentEndPeriod = DaysBeforeVersionDate / 7
                ' Day grids have no partial periods, so both shares are 1.
                Case EPeriod.Day, EPeriod.None
                    Dim valueDate As Date = startDate.Date
                    Dim maxDate As Date = valueDate.AddDays(TheNrOfPeriods - 1)
                    If startDateOfCurve < valueDate Then startDateOfCurve = valueDate
                    If startDateOfCurve > maxDate Then startDateOfCurve = maxDate
                    If endDateOfCurve < valueDate Then endDateOfCurve = valueDate
                    If endDateOfCurve > maxDate Then endDateOfCurve = maxDate
                    startOffset = (startDateOfCurve - valueDate).Days
                    endOffset = (endDateOfCurve - valueDate).Days
                    numberofPeriods = endOffset - startOffset + 1
                    adjustmentStartPeriod = 1
                    adjustmentEndPeriod = 1
            End Select

            ' Only the first part clears and sizes the dictionary. Later calls accumulate onto it.
            If FirstPart Then
                Itemdic.Clear()
                For ii As Int32 = 0 To TheNrOfPeriods - 1
                    Itemdic.Add(ii, 0.0)
                Next
            End If

            ' A zero instruction on the first part still leaves an all-zero series, because the
            ' reset has already run.
            If theInstruction = 0 Then Exit Sub

            Dim VarToSet As Boolean = False
            ' Uses the same period-to-unit mapping as CalculateTimeFrameFields, with None falling
            ' back to Month.
            Dim theUnit As PeakCurveUnit = PeakCurveUnit.Month
            Select Case MainPeriod
                Case EPeriod.Day
                    theUnit = PeakCurveUnit.Day
                Case EPeriod.Week
                    theUnit = PeakCurveUnit.Week
                Case EPeriod.Month
                    theUnit = PeakCurveUnit.Month
                Case EPeriod.Quarter
                    theUnit = PeakCurveUnit.Quarter
                Case EPeriod.Year
                    theUnit = PeakCurveUnit.Year
                Case EPeriod.Decade
                    theUnit = PeakCurveUnit.Decade
            End Select
            ' Unlike CalculateTimeFrameFields, the period count and partial shares here come from
            ' dates, and the result is placed from startOffset onward.
            Dim itemVPex As Double() = EsClReadCurves.FillPeriods(Me, theInstruction, theCurve, numberofPeriods, adjustmentStartPeriod, adjustmentEndPeriod, VarToSet, theUnit)

            If Not VarToSet Or theCurve.Trim = "" Then
                For ii As Int32 = 0 To itemVPex.Length - 1
                    ' Values are added, not assigned, so overlapping rows sum. The += reads the
                    ' key first, so a missing position throws, which is why the first call needs
                    ' FirstPart.
                    Itemdic(ii + startOffset) += itemVPex(ii)
                Next
            End If
        End If
    End Sub

#End Region 'Functions and Subs

End Class
End Namespace
