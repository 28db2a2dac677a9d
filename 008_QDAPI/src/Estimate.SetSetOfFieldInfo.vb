' Keeps the settings of a set of timeframe fields in step across the SQLite estimate tables, the
' in-memory SetOfFieldInfos cache, each user's column definitions and the per-period planner
' detail rows, and spreads a value over that set's periods. SetSetOfFieldInfo first compares the
' stored info with the new one, then writes the row, adjusts column rights and position counts,
' trims detail rows and flags planner data for recalculation. CalculateTimeFrameFields reads the
' stored info back through GetSetOfFieldInfo and the position count from VarColsMinutes, then
' hands curve lookup to EsClReadCurves.FillPeriods.
Imports LorsaTro.Data
Imports LorsaTro.Common
Imports KS.Gantt
Imports Qdv.CommonApi
Imports System.ComponentModel
Imports System.CodeDom.Compiler

Namespace QDAPI
Partial Public Class Estimate
	Implements IDisposable

	''' <summary>
	''' Applies Info to the set of fields SetOfField; AdaptPositions controls whether
	''' AdaptPositionOfFields runs after the column definitions are saved.
	''' </summary>
	Public Sub SetSetOfFieldInfo(SetOfField As String, Info As SetOfFieldInfo, Optional AdaptPositions As Boolean = True)
		Dim i As Integer
		Dim j As Integer
		Dim CmdUpdateSetOfFieldInfo As SQLite.SQLiteCommand
		' Read before anything is written, so every later comparison (curves, data type, start
		' date, default curve, part of cost) is against the previous state.
		Dim OldInfo As SetOfFieldInfo = GetSetOfFieldInfo(SetOfField)
		Dim UserWithFieldInfos As List(Of String)
		Dim PLKind As String = ""
		' A change into or out of Cost is not updated in place: the set is removed and added again
		' with planner kind PLANNERM for Cost or PLANNERW otherwise, and none of the steps below
		' run.
		If OldInfo.DataType <> Info.DataType Then
			If OldInfo.DataType = EDataType.Cost OrElse Info.DataType = EDataType.Cost Then
				Dim SOFList As New List(Of String)
				SOFList.Add(SetOfField)
				SetOfFieldsRemove(SOFList)
				SetOfFieldAdd(SetOfField, Info.NameOfTimeFrameFields, Info.NameOfTimeFrameFields, If(Info.DataType = EDataType.Cost, "PLANNERM", "PLANNERW"), Info)
				Exit Sub
			End If
		End If

		' i is the new number of period positions, one per text value of the row; j later receives
		' the old count from a detail column and stays 0 if no such column matches.
		i = SetPlannerCols.GetTextValuesForRow(Info, EShowInHeader.UseDefault).GetUpperBound(0) + 1
		j = 0

		CmdUpdateSetOfFieldInfo = New SQLite.SQLiteCommand("Update SetOfFieldInfo Set SetOfFieldName = @SetOfFieldName, StartDate = @StartDate, DataType = @DataType, Curves = @Curves, Show = @Show, MainPeriod = @MainPeriod, SubPeriod = @SubPeriod, Periods = @Periods, StartDateFollowsPlanner = @StartDateFollowsPlanner, TimeFrameFollowsPlanner = @TimeFrameFollowsPlanner, DefaultCurve = @DefaultCurve Where SetOfFields = @SetOfFields", EstimateConnection)
		AddParameter2Cmd(CmdUpdateSetOfFieldInfo, "@SetOfFields", DbType.String, 4, SetOfField)
		AddParameter2Cmd(CmdUpdateSetOfFieldInfo, "@SetOfFieldName", DbType.String, 4, Info.NameOfTimeFrameFields)
		AddParameter2Cmd(CmdUpdateSetOfFieldInfo, "@StartDate", DbType.Double, 4, JulianDayFromDateTime(Info.StartDate, 0))
		AddParameter2Cmd(CmdUpdateSetOfFieldInfo, "@DataType", DbType.Int32, 4, Info.DataType)
		AddParameter2Cmd(CmdUpdateSetOfFieldInfo, "@Curves", DbType.Int32, 4, If(Info.Curves, 1, 0))
		AddParameter2Cmd(CmdUpdateSetOfFieldInfo, "@Show", DbType.Int32, 4, Info.UseWhat)
		AddParameter2Cmd(CmdUpdateSetOfFieldInfo, "@MainPeriod", DbType.Int32, 4, Info.MainPeriod)
		AddParameter2Cmd(CmdUpdateSetOfFieldInfo, "@SubPeriod", DbType.Int32, 4, Info.SubPeriod)
		AddParameter2Cmd(CmdUpdateSetOfFieldInfo, "@Periods", DbType.Int32, 4, Info.Periods)
		AddParameter2Cmd(CmdUpdateSetOfFieldInfo, "@StartDateFollowsPlanner", DbType.Int32, 4, If(Info.StartDateFollowsPlanner, 1, 0))
		AddParameter2Cmd(CmdUpdateSetOfFieldInfo, "@TimeFrameFollowsPlanner", DbType.Int32, 4, If(Info.TimeFrameFollowsPlanner, 1, 0))
		AddParameter2Cmd(CmdUpdateSetOfFieldInfo, "@DefaultCurve", DbType.String, 4, Info.DefaultCurve)
		' Zero affected rows means no row exists yet, so a row holding only the key and name is
		' inserted and the same update runs again to fill the remaining columns.
		If CmdUpdateSetOfFieldInfo.ExecuteNonQuery = 0 Then
			Dim CmdInsertSetOfFieldInfo As New SQLite.SQLiteCommand("Insert Into SetOfFieldInfo (SetOfFields, SetOfFieldName) Values(@SetOfFields, @SetOfFieldName)", EstimateConnection)
			AddParameter2Cmd(CmdInsertSetOfFieldInfo, "@SetOfFields", DbType.String, 4, SetOfField)
			AddParameter2Cmd(CmdInsertSetOfFieldInfo, "@SetOfFieldName", DbType.String, 4, Info.NameOfTimeFrameFields)
			CmdInsertSetOfFieldInfo.ExecuteNonQuery()
			CmdUpdateSetOfFieldInfo.ExecuteNonQuery()
		End If
		If SetOfFieldInfos.ContainsKey(SetOfField) Then
			SetOfFieldInfos(SetOfField) = Info.Clone
		Else
			SetOfFieldInfos.Add(SetOfField, Info.Clone)
		End If

		' Column definitions are stored per user, so each user's Minutes map is adjusted and saved
		' separately.
		UserWithFieldInfos = GetAllUsersWithFieldsInfo()
		For Each UserWithFieldInfo As String In UserWithFieldInfos
			For Each CD As ColumnDefiner In GetColumnDefinitionMap(Estimate.View.Minutes, False, UserWithFieldInfo).Values
				If CD.SetOfFields = SetOfField Then
					Select Case CD.HardColumnName
						Case "Instruction", "Curve", "StartPeriod", "Duration"
							' When Curves stays True the existing rights of these columns are left
							' as they are; they are rewritten only when Curves flips or is False.
							If OldInfo.Curves <> Info.Curves OrElse Info.Curves = False Then
								CD.Allowed = If(Info.Curves, 1, 0)
								CD.AllowedInBottom = CD.Allowed
								CD.AllowedDef = If(Info.Curves, 3, 0)
								CD._AllowEntry = If(Info.Curves, 1, 0)
								CD.AllowEntryDef = If(Info.Curves, 3, 0)
								CD._ReservedForSystem = Not Info.Curves
								CD.DontTakeWhileSortingNoms = If(Info.Curves, 0, 1)
							End If
							If Info.Curves = False Then
								CD.ColumnXLFormula = ""
								CD.ReplacementColumnId = ""
							End If
							If CD.HardColumnName = "Curve" Then CD.DefaultValueTextField = Info.DefaultCurve
							If Info.TimeFrameFollowsPlanner AndAlso (CD.HardColumnName = "StartPeriod" OrElse CD.HardColumnName = "Duration") Then
								CD.ColumnXLFormula = ""
								CD.ReplacementColumnId = ""
							End If
						' PLKind keeps the name of the last PlannerKindID column found and stays
						' empty if none matches; it is passed to AdaptTimeFrameSheet at the end.
						Case "PlannerKindID"
							PLKind = CD.SetOfFieldNameL("")
						Case "TotalCostPerUnitEstCur"
							CD.IsPartOfCostPerUnit = If(Info.IsPartOfCost, 1, 0)
						' This column is visible and editable only for CostAndTime and becomes
						' system-reserved otherwise, losing its formula and replacement column.
						Case "CostPerUnitPL"
							CD.Allowed = If(Info.DataType = EDataType.CostAndTime, 1, 0)
							CD.AllowedInBottom = CD.Allowed
							CD.AllowedDef = If(Info.DataType = EDataType.CostAndTime, 1, 0)
							CD._AllowEntry = If(Info.DataType = EDataType.CostAndTime, 1, 0)
							CD.AllowEntryDef = If(Info.DataType = EDataType.CostAndTime, 1, 0)
							CD._ReservedForSystem = Info.DataType <> EDataType.CostAndTime
							If Info.DataType <> EDataType.CostAndTime Then
								CD.ColumnXLFormula = ""
								CD.ReplacementColumnId = ""
							End If
						' Unlike CostPerUnitPL, these columns get no entry rights here; only
						' visibility and reservation follow CostAndTime.
						Case "CostOnly", "FixedRateOrFactor"
							CD.Allowed = If(Info.DataType = EDataType.CostAndTime, 1, 0)
							CD.AllowedInBottom = CD.Allowed
							CD.AllowedDef = If(Info.DataType = EDataType.CostAndTime, 1, 0)
							CD._ReservedForSystem = Info.DataType <> EDataType.CostAndTime
						Case "TotalQuantity", "TotalQuantityPerUnit", "NoEscalation"
							CD.Allowed = If(Info.DataType = EDataType.CostAndTime, 1, 0)
							CD.AllowedInBottom = CD.Allowed
							CD.AllowedDef = If(Info.DataType = EDataType.CostAndTime, 3, 0)
							CD._ReservedForSystem = Info.DataType <> EDataType.CostAndTime
					End Select
					' Detail columns carry the position count: the old count is kept in j for the
					' change test below and the new count i is set.
					If CD.FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail Then
						j = CD.NrOfPositions
						CD.NrOfPositions = i

						' Labels change only when switching into CostAndTime or from CostAndTime
						' to Time; other transitions keep the current label.
						If CD.ColumnId.EndsWith("_InputPerUnitPeriods") Then
							If OldInfo.DataType <> EDataType.CostAndTime And Info.DataType = EDataType.CostAndTime Then
								CD.ShownFieldName = My.Resources.Field_PLANNERW_InputPerUnitPeriodsMixed
							ElseIf OldInfo.DataType = EDataType.CostAndTime And Info.DataType = EDataType.Time Then
								CD.ShownFieldName = My.Resources.Field_PLANNERW_InputPerUnitPeriods
							End If
						ElseIf CD.ColumnId.EndsWith("_RateOrFactorPeriods") Then
							If OldInfo.DataType <> EDataType.CostAndTime And Info.DataType = EDataType.CostAndTime Then
								CD.ShownFieldName = My.Resources.Field_PLANNERW_RateOrFactorPeriodsMixed
							ElseIf OldInfo.DataType = EDataType.CostAndTime And Info.DataType = EDataType.Time Then
								CD.ShownFieldName = My.Resources.Field_PLANNERW_RateOrFactorPeriods
							End If
						End If

						If CalculationFlags.GetFlag(clCalculationFlags.FL.CostAndTimeDetailsForTimeframes) _
							OrElse CD.ColumnId.EndsWith("_InputPerUnitPeriods") Then 'otherwise, the column will be hidden - and the allowed must not contain the display value. QDV-368
							' And-ing with EAllowed.View keeps only the View bit of the default
							' rights, clearing every other bit.
							CD.AllowEntryDef = CD.AllowEntryDef And EAllowed.View
							CD.AllowedDef = CD.AllowedDef And EAllowed.View
						Else
							CD.AllowEntryDef = EAllowed.Null
							CD.AllowedDef = EAllowed.Null
						End If

					End If

					' The same definition is saved to both the General and the Minutes view so the
					' two stay consistent.
					SetColumnDefinition(Estimate.View.General, CD, False, False, UserWithFieldInfo, True)
					SetColumnDefinition(Estimate.View.Minutes, CD, False, False, UserWithFieldInfo, True)
				End If
			Next
		Next
		If AdaptPositions Then
			AdaptPositionOfFields()
		End If

		' The update command is reused so its @SetOfFields parameter stays bound; detail rows at
		' Position i or higher no longer have a column and are deleted.
		CmdUpdateSetOfFieldInfo.CommandText = "Delete from DataMinutesPLDetail Where SetOfFields = @SetOfFields AND Position >= " & i
		CmdUpdateSetOfFieldInfo.ExecuteNonQuery()
		' With detail per timeframe enabled, only rows that have a curve are flagged, and turning
		' curves off clears the flag instead of setting it.
		If CalculationFlags.GetFlag(clCalculationFlags.FL.CostAndTimeDetailsForTimeframes) Then
			' j differs from i whenever the position count changed, and also when no detail column
			' was visited since j then stays 0.
			If (Info.Curves And Not OldInfo.Curves) Or (i <> j) Or (Info.StartDate <> OldInfo.StartDate) Then
				' Only rows of the current progress statement are flagged;
				' SetDataIsWrongOnTimeFrame and MustReFreshCashDataSheets make the timeframe data
				' and cash sheets rebuild.
				CmdUpdateSetOfFieldInfo.CommandText = "Update DataMinutesPL Set PlannerDataIsWrong = 1 Where SetOfFields = @SetOfFields AND Curve <> '' AND IDInMinutes IN (Select RowID From Minutes Where ProgressStatementItBelongs = " & ProgressStatement & ")"
				CmdUpdateSetOfFieldInfo.ExecuteNonQuery()
				SetDataIsWrongOnTimeFrame(SetOfField, True, True)
				MustReFreshCashDataSheets = True
			ElseIf Not Info.Curves And OldInfo.Curves Then
				CmdUpdateSetOfFieldInfo.CommandText = "Update DataMinutesPL Set PlannerDataIsWrong = 0 Where SetOfFields = @SetOfFields AND IDInMinutes IN (Select RowID From Minutes Where ProgressStatementItBelongs = " & ProgressStatement & ")"
				CmdUpdateSetOfFieldInfo.ExecuteNonQuery()
			End If
		Else
			' Without that flag any change of Curves, position count or start date flags all rows
			' of the set, whatever their curve.
			If (Info.Curves <> OldInfo.Curves) Or (i <> j) Or (Info.StartDate <> OldInfo.StartDate) Then
				CmdUpdateSetOfFieldInfo.CommandText = "Update DataMinutesPL Set PlannerDataIsWrong = 1 Where SetOfFields = @SetOfFields AND IDInMinutes IN (Select RowID From Minutes Where ProgressStatementItBelongs = " & ProgressStatement & ")"
				CmdUpdateSetOfFieldInfo.ExecuteNonQuery()
				SetDataIsWrongOnTimeFrame(SetOfField, True, True)
				MustReFreshCashDataSheets = True
			End If
		End If

		' Runs only when the default curve text actually changed.
		If OldInfo.DefaultCurve <> Info.DefaultCurve Then AdaptDefaultKinds(SetOfField)

		' Called on every update that reaches here, with PLKind possibly empty.
		AdaptTimeFrameSheet(SetOfField, PLKind, Info)

		If OldInfo.IsPartOfCost <> Info.IsPartOfCost Then
			BuildFormulasAcrossSheets() 'change of regime: PartOfCost concerns the description of a row
		End If
	End Sub

	''' <summary>
	''' Returns a map from zero-based position to the share of ValueToSpread for that period; keys
	''' run from 0 to the detail column's position count minus one.
	''' </summary>
	Private Function CalculateTimeFrameFields(SetOfField As String, CurveMnemonic As String, ValueToSpread As Double, StartPeriod As Double, Duration As Double) As Dictionary(Of Integer, Double)

		Dim Curve() As Double
		Dim TimeFrameFields As New Dictionary(Of Integer, Double)
		Dim MaxPosition As Integer = 0
		Dim TimeFramePeriod As SetOfFieldInfo = Nothing
		Dim StartDate As Date = Today
		Dim Period As EPeriod = EPeriod.None

		' Without an _InputPerUnitPeriods column there are no positions, so an empty map is
		' returned.
		If VarColsMinutes.ContainsKey(SetOfField & "_InputPerUnitPeriods") Then
			MaxPosition = VarColsMinutes(SetOfField & "_InputPerUnitPeriods").NrOfPositions
		Else
			Return TimeFrameFields
		End If


		TimeFramePeriod = GetSetOfFieldInfo(SetOfField)
		StartDate = TimeFramePeriod.StartDate

		' The sub-period, when set, is the unit each position stands for; otherwise the main
		' period is.
		If TimeFramePeriod.SubPeriod = EPeriod.None Then
			Period = TimeFramePeriod.MainPeriod
		Else
			Period = TimeFramePeriod.SubPeriod
		End If
		Dim UpperLimitOfDetailPeriods As Integer = MaxPosition
		Dim CorrectForSubPeriod As Double = 0

		' CorrectForSubPeriod is the fraction of the first period already elapsed at the start
		' date; e.g. Month with a start on the 16th of a 31-day month gives 15/31 ≈ 0.484.
		Select Case Period
			Case EPeriod.Decade, EPeriod.Year
				If Date.IsLeapYear(StartDate.Year) Then
					If StartDate.DayOfYear < 366 Then CorrectForSubPeriod = (StartDate.DayOfYear - 1) / 366
				Else
					If StartDate.DayOfYear < 365 Then CorrectForSubPeriod = (StartDate.DayOfYear - 1) / 365
				End If
				' For Decade the fraction of the year is divided by 10, so a start mid-year adds
				' about 0.05 of a period.
				If Period = EPeriod.Decade Then CorrectForSubPeriod /= 10
			Case EPeriod.Quarter
				Dim StartDateQuarter As Date = New Date(StartDate.Year, (((StartDate.Month - 1) \ 3) * 3) + 1, 1)
				Dim DaysInQuarter As Integer = (StartDateQuarter.AddMonths(3) - StartDateQuarter).Days
				CorrectForSubPeriod = (StartDate - StartDateQuarter).Days / DaysInQuarter
			Case EPeriod.Month
				Dim DaysInMonth As Integer = Date.DaysInMonth(StartDate.Year, StartDate.Month)
				CorrectForSubPeriod = (StartDate.Day - 1) / DaysInMonth
			Case EPeriod.Week
				' Monday gives 0; Sunday (DayOfWeek 0) gives a negative value, which the range
				' test below ignores.
				CorrectForSubPeriod = (StartDate.DayOfWeek - 1) / 7
			Case EPeriod.Day
			Case EPeriod.None
		End Select
		' Only a fraction strictly between 0 and 1 shifts the start; e.g. StartPeriod 2 with 0.484
		' becomes 2.484.
		If CorrectForSubPeriod < 1 And CorrectForSubPeriod > 0 Then
			StartPeriod += CorrectForSubPeriod
		End If
		' Clamps the start to 1..MaxPosition and cuts Duration so the last period stays inside; a
		' negative Duration becomes a tiny positive one.
		If StartPeriod > UpperLimitOfDetailPeriods Then StartPeriod = UpperLimitOfDetailPeriods
		If StartPeriod < 1 Then StartPeriod = 1
		If (StartPeriod + Duration - 1) > UpperLimitOfDetailPeriods Then Duration = UpperLimitOfDetailPeriods - StartPeriod + 1
		If Duration < 0 Then Duration = 0.0000001

		Dim MinutesDontMatchTimeFrame As Boolean = False

		'vorerst fill all with 0 - uninitalized
		For I As Integer = 0 To MaxPosition - 1
			TimeFrameFields.Add(I, 0)
		Next

		' A zero value leaves every position at 0.
		If ValueToSpread <> 0 Then

			Dim Epsilon As Double = 0.0000001
			' Number of periods touched, counting partial first and last ones; e.g. StartPeriod
			' 2.5 and Duration 3 end at 5.5 and touch 4 periods; Epsilon stops an exact end from
			' counting one extra.
			Dim DurationAfterStart As Double = Math.Ceiling(Duration + StartPeriod - Math.Floor(StartPeriod) - Epsilon)
			Dim CorrectPartForFirstElement As Double = 0
			Dim CorrectPartForLastElement As Double = 0

			' Share of the first period covered: 1 for a whole-number start, else the distance to
			' the next integer (2.5 gives 0.5).
			If StartPeriod - Math.Floor(StartPeriod) = 0 Then
				CorrectPartForFirstElement = 1
			Else
				CorrectPartForFirstElement = Math.Abs(Math.Ceiling(StartPeriod) - StartPeriod)
			End If
			' Share of the last period covered: 1 when the end falls on an integer within Epsilon,
			' else its fractional part (5.5 gives 0.5).
			If StartPeriod + Duration - Math.Floor(StartPeriod + Duration) < Epsilon Then
				CorrectPartForLastElement = 1
			Else
				CorrectPartForLastElement = Math.Abs(StartPeriod + Duration - Math.Floor(StartPeriod + Duration))
			End If
			If DurationAfterStart > 1 Then
				' Checks that full middle periods plus the two partial shares equal Duration; for
				' 2.5/3: 4 - 2 + 0.5 + 0.5 - 3 = 0. A mismatch only shows a message and spreading
				' continues.
				If Math.Abs(DurationAfterStart - 2 + CorrectPartForFirstElement + CorrectPartForLastElement - Duration) > (2 * Epsilon) Then
					MsgBox(My.Resources.ErrorInSpreading, MsgBoxStyle.Critical, My.Resources.ErrorSimple, CType(0, MsgBoxResult))
				End If
			End If

			' Period None keeps the Monthly default.
			Dim CurveUnit As PeakCurveUnit = PeakCurveUnit.Monthly
			Select Case Period
				Case EPeriod.Day
					CurveUnit = PeakCurveUnit.Daily
				Case EPeriod.Week
					CurveUnit = PeakCurveUnit.Weekly
				Case EPeriod.Month
					CurveUnit = PeakCurveUnit.Monthly
				Case EPeriod.Quarter
					CurveUnit = PeakCurveUnit.Quarterly
				Case EPeriod.Year
					CurveUnit = PeakCurveUnit.Yearly
				Case EPeriod.Decade
					CurveUnit = PeakCurveUnit.Decades
			End Select

			'CalculateCurve does NOT calculate a curve with arbitrary value to spread!
			'It just looks up the value in a Curve and 'multiplies with relative duration and relative start delay'.
			'If we have server-based custom curves which we know as little as the actual value...
			'So we have to use the curve itself - and spread the value ValueToSpread upon it
			'using the original function. That means, if the estimator defines DayPL-Curves* in years, quarters, months, and weeks,
			'he may get strange results. BUT: We assume the most time-related curves are being defined as MonthPL, or so.
			'*If there is a curve defined as XDayPl, and at the same time a curve X-WEEK, the X-Day-PL curve wins.
			'Arguably, the user's intention here is not totally clear.
			Curve = EsClReadCurves.FillPeriods(Me, ValueToSpread, CurveMnemonic, CInt(DurationAfterStart), CorrectPartForFirstElement, CorrectPartForLastElement, MinutesDontMatchTimeFrame, CurveUnit)
			' Curve values are written only if FillPeriods reported a match or no curve was named;
			' otherwise the map stays all zeros.
			If MinutesDontMatchTimeFrame = False Or CurveMnemonic.Trim = "" Then
				For I As Integer = 0 To Curve.Length - 1
					' Periods are 1-based and keys 0-based, so StartPeriod 2.5 writes the curve
					' into keys 1 onward.
					TimeFrameFields(CInt(I + Math.Floor(StartPeriod) - 1)) = Curve(I)
				Next
			End If

		End If
		' Every key from 0 to MaxPosition - 1 is present, whether or not a value was spread.
		Return TimeFrameFields
	End Function

End Class
End Namespace
