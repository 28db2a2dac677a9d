' Recalculates estimate rows by reading them from the SQLite estimate database, loading each row's
' inputs into a calculation workbook, calculating it, and then either writing the results back or
' collecting aggregated values for collapsed groups and sets. The calculation mode picks a
' prepared set of row queries, one per view, and the task, row or screen position narrows which
' rows each query returns. Rows of the different views are lined up by ProgressLineNumber, so one
' workbook calculation can see values from several progress statements at once. Whole passes
' repeat while the write-back reports that another calculation is needed. At the end, the
' changed-data flags of the rows in scope are cleared, and any sets whose quantities changed are
' adjusted.
Imports System.Text.RegularExpressions
Imports SpreadsheetGear
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.FileIO
Imports System.Threading.Thread
Imports System.Data.SQLite
Imports Qdv.CommonApi


Namespace QDAPI
Partial Public Class Estimate
	Implements IDisposable
#Region "Private methods"
	''' <summary>
	''' TaskIndex and RowIndex narrow the scope: an empty TaskIndex means every task under '001',
	''' and RowIndex 0 means the whole task. MinLineNr and MaxLineNr bound the set in CollapsedSets
	''' mode. A non-zero BoQProgressPosOnScreen takes precedence over every other filter.
	''' ShowDeletedProgressStatements lets rows of other progress statements take part, and
	''' ForPLDetail forces time-frame recalculation and suppresses the overhead reload flags.
	''' </summary>
	Private Sub CalcRowsWithSpreadsheet(TaskIndex As String, RowIndex As Integer, CalcMode As CalcMode, _
										ForceComputation As Boolean, Optional MinLineNr As Integer = 0, Optional MaxLineNr As Integer = 0, _
										Optional ShowDeletedProgressStatements As Boolean = False, Optional ForReports As Boolean = False, _
										Optional BoQProgressPosOnScreen As Double = 0, Optional ForPLDetail As Boolean = False)
		' Set when any referenced-row calculation or result write-back reports a change; it drives
		' the overhead reload flags after the passes.
		Dim CalculationPerformed As Boolean = False
		' Initialization must run before the command is built on EstimateConnection, because every
		' later query uses that connection.
		Initialize(False)

		' One command is reused for the lookups, the distinct-line query and the final flag reset,
		' so its parameters build up over the method. @TaskIndex, added first, is still bound when
		' the final UPDATE refers to it.
		Dim cmd As New SQLite.SQLiteCommand("", EstimateConnection)
		Try
		Dim BoQGuid As String = ""
		' BoQGuid identifies the task within the current progress statement; the view queries
		' filter on it instead of on TaskIndex.
		If TaskIndex <> "" Then
			cmd.Parameters.AddWithValue("@TaskIndex", TaskIndex)
			cmd.CommandText = "Select BoQGuid From BoQ Where ProgressStatementItBelongs = " & ProgressStatement _
							& " AND BoQHexIndex = @TaskIndex"
			BoQGuid = cmd.ExecuteScalar
		End If

		Dim GuidForProgressLineNumber As String = ""
		Dim ProgressLineNumber As Double = -1
		' A single row is found by its ProgressLineNumber when it has one. A value of -1 marks a
		' row without one, and that row is then found by its Guid instead, so one of the two keys
		' is always available for the filter below.
		If TaskIndex <> "" AndAlso RowIndex > 0 Then
			cmd.CommandText = "Select ProgressLineNumber From Minutes Where ProgressStatementItBelongs = " & ProgressStatement _
							& " AND TaskIndex = @TaskIndex AND LineNumber = " & RowIndex
			ProgressLineNumber = cmd.ExecuteScalar
			' When the lookup finds no row, ExecuteScalar returns Nothing, which converts to 0 for
			' a Double, so this branch is not taken.
			If ProgressLineNumber = -1 Then
				cmd.CommandText = "Select Guid From Minutes Where ProgressStatementItBelongs = " & ProgressStatement _
								& " AND TaskIndex = @TaskIndex AND LineNumber = " & RowIndex
				GuidForProgressLineNumber = cmd.ExecuteScalar
			End If
		End If

		' Group sums are recalculated before the rows, so rows that read group totals see current
		' values. This happens only in cost-related modes and only when a specific row was named
		' or costs are calculated.
		If (CalcMode = CalcMode.Costs) Or
		   (CalcMode = CalcMode.All And RowIndex <> 0) Then
			'Recalc the costs of the group
			CalculateSumOfGroup(TaskIndex, RowIndex)
		End If
		' Prepares the internal-article references held in DbaseRows, which the
		' database-of-estimate branch looks up by ReferenceToInternalArticle.
		PrepareDbaseRefs()

		'Initialize stopwatch for use with CalculateRows
		If stopWatch Is Nothing Then
			' Started once and kept in the field, so repeated calls share one running timer.
			stopWatch = Stopwatch.StartNew()
		End If

		'Check if ProgressStatement or BoQ has been changed
		Dim SelectToBeUsed As String = ""
		Dim WhereToBeUsedForCount As String = ""
		' {0} is filled per view with that view's statement number. WhereToBeUsedForCount is the
		' narrower filter used by the flag reset at the end, based on TaskIndex, LineNumber or screen position.
		If CalcMode = CalcMode.Row0 Then
			' Row 0 is handled on its own by the Row0 mode; every other mode works on real lines,
			' which have LineNumber > 0.
			SelectToBeUsed = "ProgressStatementItBelongs = {0} AND LineNumber = 0"
		Else
			SelectToBeUsed = "ProgressStatementItBelongs = {0} AND LineNumber > 0"
		End If
		WhereToBeUsedForCount = SelectToBeUsed
		' The branches below are checked in order, and the first one that matches decides the
		' narrowing: screen position, whole estimate, single row by Guid, single row by
		' ProgressLineNumber, then whole task. With TaskIndex given but no BoQGuid found, no
		' narrowing is added.
		If BoQProgressPosOnScreen <> 0 Then
			SelectToBeUsed &= " AND BoQProgressPosOnScreen = @BoQProgressPosOnScreen"
			' The Minutes table has no BoQProgressPosOnScreen, so the reset filter reaches it
			' through a join with BoQ on task index and statement.
			WhereToBeUsedForCount &= " AND RowID IN (Select m.RowID from Minutes m Inner Join BoQ b ON m.TaskIndex = b.BoQHexindex AND m.ProgressStatementItBelongs = b.ProgressStatementItbelongs Where BoQProgressPosOnScreen = @BoQProgressPosOnScreen)"
			cmd.Parameters.AddWithValue("@BoQProgressPosOnScreen", BoQProgressPosOnScreen)
		ElseIf TaskIndex = "" Then
			' With no task given, the whole estimate is covered through the tasks whose index
			' starts with '001'. The count filter is made identical because the same column exists
			' in Minutes.
			SelectToBeUsed &= " AND TaskIndex like '001%'"
			WhereToBeUsedForCount = SelectToBeUsed
		ElseIf GuidForProgressLineNumber <> "" Then
			' The view queries filter on BoQGuid and Guid, while the UPDATE on Minutes uses the
			' equivalent TaskIndex and LineNumber columns for the same row.
			SelectToBeUsed &= " AND BoQGuid = @BoQGuid AND Guid = @Guid"
			WhereToBeUsedForCount &= " AND TaskIndex = @TaskIndex AND LineNumber = " & RowIndex
		ElseIf ProgressLineNumber <> -1 Then
			SelectToBeUsed &= " AND BoQGuid = @BoQGuid AND ProgressLineNumber = @ProgressLineNumber"
			WhereToBeUsedForCount &= " AND TaskIndex = @TaskIndex AND LineNumber = " & RowIndex
		ElseIf BoQGuid <> "" Then
			SelectToBeUsed &= " AND BoQGuid = @BoQGuid"
			WhereToBeUsedForCount &= " AND TaskIndex = @TaskIndex"
		End If

		' WhereClause applies to views of statement 0. WhereClauseForAddingRows applies to views
		' whose Progress is above 0, which is empty except in the collapsed modes.
		Dim WhereClause As String = ""
		Dim WhereClauseForAddingRows As String = ""
		Dim TheRowQueries As RowQueries
		' Without ForceComputation, only rows flagged as wrong are read. For example, Costs mode
		' appends " AND DataIsWrong = 1", so clean rows are neither recalculated nor touched by
		' the final reset. Row0, Reports and AllReports leave the clause empty.
		Select Case CalcMode
			Case CalcMode.All
				WhereClause = If(ForceComputation, "", " AND (DataIsWrong = 1 OR SellingDataIsWrong = 1)")
			Case CalcMode.Costs
				WhereClause = If(ForceComputation, "", " AND DataIsWrong = 1")
			Case CalcMode.SellingPrices
				WhereClause = If(ForceComputation, "", " AND SellingDataIsWrong = 1")
			Case CalcMode.CollapsedGroups
				WhereClause = " AND IsGroupHeader > 0"
				' Progress views get the header filter only when deleted progress statements are
				' shown; otherwise they are read unfiltered.
				WhereClauseForAddingRows = If(ShowDeletedProgressStatements, WhereClause, "")
			Case CalcMode.CollapsedSets
				' The set bounds are concatenated into the SQL; for example, MinLineNr 12 and
				' MaxLineNr 15 give " AND LineNumber >= 12 AND LineNumber <= 15".
				WhereClause = " AND LineNumber >= " & MinLineNr & " AND LineNumber <= " & MaxLineNr
				WhereClauseForAddingRows = ""
		End Select
		TheRowQueries = Nothing
		' Each mode has its own prepared queries, views, field maps and calculation workbook.
		' Report variants exist for the collapsed-groups and report modes.
		Select Case CalcMode
			Case CalcMode.Costs
				TheRowQueries = RowQueriesForCosts
			Case CalcMode.SellingPrices
				TheRowQueries = RowQueriesForSellingPrices
			Case CalcMode.CollapsedGroups
				If ForReports Then
					TheRowQueries = RowQueriesForCollapsedGroupsReport
				Else
					TheRowQueries = RowQueriesForCollapsedGroups
				End If
			Case CalcMode.CollapsedSets
				TheRowQueries = RowQueriesForCollapsedSets
			Case CalcMode.All
				TheRowQueries = RowQueriesForAll
			Case CalcMode.Row0
				TheRowQueries = RowQueriesForRow0
			Case CalcMode.Reports
				TheRowQueries = RowQueriesForReports
			Case CalcMode.AllReports
				TheRowQueries = RowQueriesForAllReports
		End Select
		' A query set without views has not been prepared, and then nothing is calculated and no
		' flags are reset.
		If Not TheRowQueries.Views Is Nothing Then
			' Maps the line number reported for a changed quantity formula to a RowID. It is
			' filled during the passes and used after them to adjust the affected sets.
			Dim LineNrsOfRowsWithChangedQuantities As New Dictionary(Of Integer, Integer)
			With TheRowQueries
				Dim SpreadsheetIsInSync As Boolean = False
				' SpreadsheetIsInSync becomes True only in a progress statement whose views refer
				' to at least two different statement numbers. In that case rows are sorted by
				' screen position, task and line, so the views can be lined up row by row.
				If IsProgressStatement AndAlso .Views.Count > 1 Then
					Dim FirstProgressNr As Integer = .Views(0).Progress
					For pNr As Integer = 1 To .Views.Count - 1
						If .Views(pNr).Progress <> FirstProgressNr Then
							SpreadsheetIsInSync = True
							Exit For
						End If
					Next
				End If
				' The loop repeats a full pass while AdaptWithResultsOfCalc reports that the
				' results need another calculation. It stops after MaxViews passes, and the
				' formula warning below is then shown.
				Dim ReCalcNeeded As Boolean = True
				Dim Index As Integer = 0
				While ReCalcNeeded And Index < MaxViews
					Index += 1
					ReCalcNeeded = False
					' Time-frame fields are recomputed at the start of each pass, and only in the
					' cost modes. MustRecalcPLDetails forces this on the first pass and is cleared
					' afterwards when the time-frame flag is set.
					If (CalcMode = CalcMode.Costs) Or
					   (CalcMode = CalcMode.All And RowIndex <> 0) Then
						If CalculationFlags.GetFlag(clCalculationFlags.FL.CostAndTimeDetailsForTimeframes) OrElse
						   ForPLDetail Then
							If TimeFrameCurvesUsed Then
								CalculateTimeFrameFields(TaskIndex, RowIndex, ForceComputation Or MustRecalcPLDetails)
								If SetsWithTimeFrameCurvesFollowingPlanner.Count > 0 Then
									CalculateTimeFrameFieldsFollowingPlanner(TaskIndex, RowIndex, ForceComputation Or MustRecalcPLDetails)
								End If
							End If
						End If
						If CalculationFlags.GetFlag(clCalculationFlags.FL.CostAndTimeDetailsForTimeframes) Then MustRecalcPLDetails = False
					End If

					' Holds one filled DataTable per view for this pass; slot viewNr pairs with
					' .Views(viewNr) and .daCalcRowsMinutes(viewNr).
					Dim daTempArray(.Views.Count) As DataTable
					RaiseEvent Progress(ProgressEvents.CalculateRowsReadFromDbase, "")
					' Exit Sub still runs the Finally block, so the command is disposed.
					If .Views.Count = 0 Then Exit Sub
					For viewNr As Integer = 0 To .Views.Count - 1
						Dim WhereClauseToBeUsed As String = WhereClause
						' Views of a progress statement above 0 use the looser clause, so their
						' rows are read even when unflagged, and they can be matched with flagged
						' rows of the main view.
						If .Views(viewNr).Progress > 0 Then WhereClauseToBeUsed = WhereClauseForAddingRows
						' A view without an adapter or query keeps a Nothing table. Later code
						' indexes daTempArray for every view, so every view needs both.
						If .daCalcRowsMinutes(viewNr) IsNot Nothing And .TheQuery(viewNr) <> "" Then
							'Build the appropriate query 
							Select Case CalcMode
								Case CalcMode.CollapsedGroups
									' CollapsedGroups reads rows in descending LineNumber within
									' each screen position, so the group state machine sees a
									' group's rows from the highest line down to its header.
									.daCalcRowsMinutes(viewNr).SelectCommand.CommandText = .TheQuery(viewNr) _
														& " WHERE " & String.Format(SelectToBeUsed, .Views(viewNr).Progress) _
														& WhereClauseToBeUsed _
														& " ORDER BY BoQProgressPosOnScreen, LineNumber DESC"
								Case CalcMode.CollapsedSets
									' CollapsedSets reads ascending LineNumber, so the first row
									' of a set is at MinLineNr and the last at MaxLineNr, which is
									' what the set state machine expects.
									.daCalcRowsMinutes(viewNr).SelectCommand.CommandText = .TheQuery(viewNr) _
														& " WHERE " & String.Format(SelectToBeUsed, .Views(viewNr).Progress) _
														& WhereClauseToBeUsed _
														& " ORDER BY LineNumber"
								Case Else
									If DatabaseOfEstimate Then
										' Sorting by ReferenceToInternalArticle puts rows with the
										' same reference next to each other; the NewReference test
										' below depends on that.
										.daCalcRowsMinutes(viewNr).SelectCommand.CommandText = .TheQuery(viewNr) _
															& " WHERE " & String.Format(SelectToBeUsed, .Views(viewNr).Progress) _
															& WhereClauseToBeUsed _
															& " ORDER BY ReferenceToInternalArticle, RowID"
									ElseIf SpreadsheetIsInSync Then
										.daCalcRowsMinutes(viewNr).SelectCommand.CommandText = .TheQuery(viewNr) _
														& " WHERE " & String.Format(SelectToBeUsed, .Views(viewNr).Progress) _
														& WhereClauseToBeUsed _
														& " ORDER BY BoQProgressPosOnScreen, TaskIndex, Linenumber"
									Else
										.daCalcRowsMinutes(viewNr).SelectCommand.CommandText = .TheQuery(viewNr) _
														& " WHERE " & String.Format(SelectToBeUsed, .Views(viewNr).Progress) _
														& WhereClauseToBeUsed _
														& " ORDER BY RowID"
									End If
							End Select
							'Add the parameters
							If BoQProgressPosOnScreen <> 0 Then
								.daCalcRowsMinutes(viewNr).SelectCommand.Parameters.AddWithValue("@BoQProgressPosOnScreen",
																				 BoQProgressPosOnScreen)
							End If
							' Parameters are bound only when their filter can appear in
							' SelectToBeUsed. @BoQGuid and @Guid are bound whenever TaskIndex is
							' given, even if the chosen filter does not use them.
							If ProgressLineNumber <> -1 Then
								.daCalcRowsMinutes(viewNr).SelectCommand.Parameters.AddWithValue("@ProgressLineNumber",
																				 ProgressLineNumber)
							End If
							If TaskIndex <> "" Then
								.daCalcRowsMinutes(viewNr).SelectCommand.Parameters.AddWithValue("@BoQGuid", BoQGuid)
								.daCalcRowsMinutes(viewNr).SelectCommand.Parameters.AddWithValue("@Guid", GuidForProgressLineNumber)
							End If
							daTempArray(viewNr) = New DataTable
							.daCalcRowsMinutes(viewNr).Fill(daTempArray(viewNr))
						End If
					Next
					RaiseEvent Progress(ProgressEvents.CalculateRows, "")
					' These dictionaries hold per-statement state for the collapsed modes, keyed
					' by progress statement number. They are rebuilt each pass and hold only the
					' current statement unless deleted statements are shown.
					Dim GroupStatus As New Dictionary(Of Integer, String)
					Dim GuidOfFirstRow As New Dictionary(Of Integer, String)
					Dim LineNrOfFirstRow As New Dictionary(Of Integer, Integer)
					Dim NumberOfOpenHeaders As New Dictionary(Of Integer, Integer)
					Dim NumberOfSingleRowsOrHeadersForDbase As New Dictionary(Of Integer, Integer)
					Dim TaskIndexOfFirstRow As New Dictionary(Of Integer, String)
					Dim ProgressStatements As New List(Of Integer)
					For Each v In .Views
						If ShowDeletedProgressStatements OrElse v.Progress = ProgressStatement Then
							If Not ProgressStatements.Contains(v.Progress) Then
								ProgressStatements.Add(v.Progress)
								GroupStatus.Add(v.Progress, "Init")
								GuidOfFirstRow.Add(v.Progress, "")
								NumberOfOpenHeaders.Add(v.Progress, 0)
								NumberOfSingleRowsOrHeadersForDbase.Add(v.Progress, 0)
								TaskIndexOfFirstRow.Add(v.Progress, "")
								LineNrOfFirstRow.Add(v.Progress, 0)
							End If
						End If
					Next

					' CurrentReference keeps the previous row's internal-article reference, so
					' CalcReferencedRow is told when a new reference begins.
					Dim CurrentReference As String = ""
					' One shared empty row, built on first need from the view field names, stands
					' in for every view that has no row matching the current driving row.
					Dim FirstRowCurrentReference As DataRow = Nothing
					' Per-view scan cursors. Because each view's table is sorted the same way as
					' the driving list, matching resumes where the last match ended instead of
					' rescanning from the top.
					Dim MinCurrentReferenceIndex() As Integer = New Integer(.Views.Count - 1) {}
					Dim dtRowsToUse = New DataTable
					' With several statements shown, the driving list is the distinct
					' ProgressLineNumbers across all of them, descending in CollapsedGroups, otherwise ascending. Each view is
					' then matched against it. Otherwise, view 0's own rows drive the loop.
					If ShowDeletedProgressStatements AndAlso IsProgressStatement AndAlso ProgressStatements.Count > 1 Then 'Get the LineNumbers of the rows, using the BoQ. This makes it easy to get the relevant set
						' For example, views with Progress 2, 2 and 3 give the SQL list "2,3"; the
						' IN clause then covers every shown statement once.
						Dim listOfStatementNumbers As New List(Of String)
						Dim ListOfIntegerStatementNumbers As String = ""
						For Each v In .Views
							If Not listOfStatementNumbers.Contains(v.Progress) Then
								listOfStatementNumbers.Add(v.Progress)
								ListOfIntegerStatementNumbers &= v.Progress.ToString & ","
							End If
						Next
						ListOfIntegerStatementNumbers = ListOfIntegerStatementNumbers.TrimEnd(CChar(","))
						Dim WhereClauseToBeAppliedOnQueryForOneSet As String = ""
						' In CollapsedGroups only rows with a non-zero IsGroupHeader drive the
						' loop, which matches the header filter used for the views.
						If CalcMode = CalcMode.CollapsedGroups Then WhereClauseToBeAppliedOnQueryForOneSet = " AND IsGroupHeader <> 0"
						If BoQProgressPosOnScreen <> 0 Then
							cmd.CommandText = "Select Distinct ProgressLineNumber " _
											& "from Minutes m Inner Join BoQ b ON m.TaskIndex = b.BoQHexindex AND m.ProgressStatementItBelongs = b.ProgressStatementItbelongs " _
											& "Where m.ProgressStatementItBelongs IN (" & ListOfIntegerStatementNumbers & ") " _
											& "AND BoQProgressPosOnScreen = @BoQProgressPosOnScreen AND LineNumber > 0 " _
											& WhereClauseToBeAppliedOnQueryForOneSet & If(CalcMode = CalcMode.CollapsedGroups, " Order by ProgressLineNumber DESC", " Order by ProgressLineNumber")
							cmd.Parameters.AddWithValue("@BoQProgressPosOnScreen",
																				 BoQProgressPosOnScreen)
						Else
							cmd.CommandText = "Select Distinct ProgressLineNumber " _
											& "from Minutes m Inner Join BoQ b ON m.TaskIndex = b.BoQHexindex AND m.ProgressStatementItBelongs = b.ProgressStatementItbelongs " _
											& "Where m.ProgressStatementItBelongs IN (" & ListOfIntegerStatementNumbers & ") AND BoQGuid = @BoQGuid AND LineNumber > 0 " _
											& WhereClauseToBeAppliedOnQueryForOneSet & If(CalcMode = CalcMode.CollapsedGroups, " Order by ProgressLineNumber DESC", " Order by ProgressLineNumber")
							cmd.Parameters.AddWithValue("@BoQGuid", BoQGuid)
						End If

						' The distinct query returns only ProgressLineNumber, so dtRowsToUse has
						' no BoqProgressPosOnScreen column in this case. The row loop below
						' substitutes 1 for it.
						Dim dAdp As New SQLiteDataAdapter(cmd)
						dAdp.Fill(dtRowsToUse)
					Else
						' In this case the driving table is view 0's own table, so RwIndex also
						' indexes view 0 directly.
						dtRowsToUse = daTempArray(0)
					End If

					' Holds, per view, the row currently matched with the driving row. ViewFields
					' maps a column to the view index, and the field lookups below read through
					' this array.
					Dim ArrayWithReferences() As DataRow = New DataRow(.Views.Count - 1) {}
					Dim RowCount As Integer = 0
					For RwIndex = 0 To dtRowsToUse.Rows.Count - 1
						Dim RowID As Long = -1
						Dim RowIDOfView As Long
						Dim RowProgressLineNumber As Double = dtRowsToUse.Rows(RwIndex)("ProgressLineNumber")
						Dim RowBoQProgressPosOnScreen As Double = 1
						' A position of 1 is treated as matching any screen position in the scan
						' below; it is used when the driving list came from the distinct query.
						If ShowDeletedProgressStatements = False OrElse Not IsProgressStatement Then RowBoQProgressPosOnScreen = dtRowsToUse.Rows(RwIndex)("BoqProgressPosOnScreen")
						Dim PreviousProgressStatement As Integer = -1
						Dim DataFound As Boolean = False
						Dim FirstDataFound As Boolean = False
						' Views of the same statement must be next to each other in .Views. Only
						' the first view of each statement is matched by search; the following
						' ones reuse the same RwIndex and are checked against its RowID.
						For viewNr As Integer = 0 To .Views.Count - 1
							If .Views(viewNr).Progress <> PreviousProgressStatement Then
								PreviousProgressStatement = .Views(viewNr).Progress
								' The IsGroupHeader holder is cleared for each statement, so a
								' statement with no matching row counts as 0 and is skipped by the
								' group state machine.
								If ShowDeletedProgressStatements OrElse PreviousProgressStatement = ProgressStatement Then NumberOfSingleRowsOrHeadersForDbase(PreviousProgressStatement) = 0
								' When the row has no ProgressLineNumber (-1) or no screen
								' position (0), matching by number is impossible, and rows are
								' paired by position in the tables instead.
								If (RowBoQProgressPosOnScreen = 0) OrElse (RowProgressLineNumber = -1) Then
									If viewNr = 0 Then
										ArrayWithReferences(viewNr) = daTempArray(viewNr).Rows(RwIndex)
										RowIDOfView = ArrayWithReferences(viewNr)("RowID")
										RowID = RowIDOfView
										FirstDataFound = True
										MinCurrentReferenceIndex(viewNr) = RwIndex + 1
										If CalcMode = CalcMode.CollapsedGroups Then
											If ShowDeletedProgressStatements OrElse PreviousProgressStatement = ProgressStatement Then
												NumberOfSingleRowsOrHeadersForDbase(PreviousProgressStatement) = ArrayWithReferences(viewNr)("IsGroupHeader")
												LineNrOfFirstRow(PreviousProgressStatement) = ArrayWithReferences(viewNr)("LineNumber")
												TaskIndexOfFirstRow(PreviousProgressStatement) = ArrayWithReferences(viewNr)("TaskIndex")
											End If
										End If
										DataFound = True
									' Other views of the current statement are assumed to hold the
									' same rows in the same order; a RowID mismatch only raises a
									' development message.
									ElseIf .Views(viewNr).Progress = ProgressStatement Then
										ArrayWithReferences(viewNr) = daTempArray(viewNr).Rows(RwIndex)
										If RowIDOfView <> ArrayWithReferences(viewNr)("RowID") Then
											MyMsgBoxForAPI("Info for development only: RowID does not match!", vbExclamation, "", CType(0, MsgBoxResult))
										End If
										DataFound = True
									Else
										' Views of other statements cannot be paired by position,
										' so they get the empty row and contribute zero or empty
										' values.
										If FirstRowCurrentReference Is Nothing Then FirstRowCurrentReference = GetEmptyDataRow(.ViewFields.Keys.ToList)
										ArrayWithReferences(viewNr) = FirstRowCurrentReference
									End If
								Else
									For RowNr As Integer = MinCurrentReferenceIndex(viewNr) To daTempArray(viewNr).Rows.Count - 1
										' A row qualifies when its screen position matches or the
										' driving position is 1, and its ProgressLineNumber equals
										' the driving one; the cursor then moves past it.
										If (RowBoQProgressPosOnScreen = 1) OrElse (daTempArray(viewNr).Rows(RowNr)("BoqProgressPosOnScreen") = RowBoQProgressPosOnScreen) Then 'First field for the BoQ selected
											If daTempArray(viewNr).Rows(RowNr)("ProgressLineNumber") = RowProgressLineNumber Then 'Progress Row number is equal
												ArrayWithReferences(viewNr) = daTempArray(viewNr).Rows(RowNr)
												RowIDOfView = ArrayWithReferences(viewNr)("RowID")
												If viewNr = 0 Then
													RowID = RowIDOfView
													FirstDataFound = True
												End If
												' Moving the cursor past the match keeps each view
												' row from being used twice and keeps the scan
												' linear overall.
												MinCurrentReferenceIndex(viewNr) = RowNr + 1
												If CalcMode = CalcMode.CollapsedGroups Then
													If ShowDeletedProgressStatements OrElse PreviousProgressStatement = ProgressStatement Then
														NumberOfSingleRowsOrHeadersForDbase(PreviousProgressStatement) = ArrayWithReferences(viewNr)("IsGroupHeader") '0 = Row without group header
														LineNrOfFirstRow(PreviousProgressStatement) = ArrayWithReferences(viewNr)("LineNumber")
														TaskIndexOfFirstRow(PreviousProgressStatement) = ArrayWithReferences(viewNr)("TaskIndex")
													End If
												End If
												DataFound = True
												Exit For
											ElseIf ((CalcMode <> CalcMode.CollapsedGroups) AndAlso (daTempArray(viewNr).Rows(RowNr)("ProgressLineNumber") > RowProgressLineNumber)) _
												OrElse
												((CalcMode = CalcMode.CollapsedGroups) AndAlso (daTempArray(viewNr).Rows(RowNr)("ProgressLineNumber") < RowProgressLineNumber)) Then 'Not Exit For and progressLineNumber greater: Data not found since sorted DESC: Set to 0
												If FirstRowCurrentReference Is Nothing Then FirstRowCurrentReference = GetEmptyDataRow(.ViewFields.Keys.ToList)
												ArrayWithReferences(viewNr) = FirstRowCurrentReference
												Exit For
											Else
												' A lower line number cannot match this or any later
												' driving row, so the cursor skips it for good.
												MinCurrentReferenceIndex(viewNr) = RowNr + 1
											End If
										ElseIf daTempArray(viewNr).Rows(RowNr)("BoqProgressPosOnScreen") > RowBoQProgressPosOnScreen Then 'Not Exit For and BoQProgressPosOnSreen greater: Data not found since sorted DESC: Set to 0
											If FirstRowCurrentReference Is Nothing Then FirstRowCurrentReference = GetEmptyDataRow(.ViewFields.Keys.ToList)
											ArrayWithReferences(viewNr) = FirstRowCurrentReference
											Exit For
										Else
											MinCurrentReferenceIndex(viewNr) = RowNr + 1
										End If
									Next
									' When the scan runs off the end of the view's table without
									' deciding, the empty row is used.
									If ArrayWithReferences(viewNr) Is Nothing Then
										If FirstRowCurrentReference Is Nothing Then FirstRowCurrentReference = GetEmptyDataRow(.ViewFields.Keys.ToList)
										ArrayWithReferences(viewNr) = FirstRowCurrentReference
									End If
								End If
							Else
								' A later view of the same statement takes the row at the same
								' index as the first view of that statement.
								ArrayWithReferences(viewNr) = daTempArray(viewNr).Rows(RwIndex)
								If RowIDOfView <> ArrayWithReferences(viewNr)("RowID") Then
									MyMsgBoxForAPI("Info for development only: RowID does not match!", vbExclamation, "", CType(0, MsgBoxResult))
								End If
							End If
						Next

						' Rows where no view supplied data are skipped completely, so they are
						' neither calculated nor counted.
						If DataFound Then
							' Locals declared without an initializer inside a VB loop keep their
							' value between iterations. DataIsWrong therefore carries over the
							' rows of one group until a group start resets it.
							' RowIDForSingleSetInCollapsedGroups likewise keeps the first row's
							' RowID until the set ends.
							Dim DataIsWrong As Boolean
							Dim RowIDForSingleSetInCollapsedGroups As Integer
							' Collapsed-group results are keyed by ProgressLineNumber when
							' filtered by screen position, and by RowID otherwise, matching how
							' callers can identify the row.
							Dim IdInTheQuery As Object = If(BoQProgressPosOnScreen <> 0, RowProgressLineNumber, RowID)
							Dim DetailsForRow As Dictionary(Of String, Dictionary(Of Integer, Double)) = Nothing
							' Period details for the row, keyed by column and then by period
							' position. Columns with a PDPosition above -1 read from it.
							If _TimeFrameUsed Then DetailsForRow = GetDetailTable(RowID, ForPLDetail)
							' Rows pointing to an internal article are calculated by
							' CalcReferencedRow over the referenced line range, instead of through
							' the workbook path below.
							If DatabaseOfEstimate AndAlso (CalcMode = CalcMode.All OrElse CalcMode = CalcMode.Costs OrElse
														   CalcMode = CalcMode.SellingPrices OrElse CalcMode = CalcMode.Reports) Then
								Dim Reference As String = ArrayWithReferences(0)("ReferenceToInternalArticle")
								If Reference <> "" Then
									Dim IndexCounter As Integer = 2
									If DbaseRows.ContainsKey(Reference) Then
										Dim NewReference As Boolean = True
										' Because rows are sorted by reference, an unchanged
										' reference means a continuation of the same referenced
										' block, and CalcReferencedRow receives False.
										If Reference <> CurrentReference Then
											CurrentReference = Reference
											NewReference = True
										Else
											NewReference = False
										End If
										Dim ValueOfQuantityRep As Double = 1
										' The quantity is read from whichever view holds the
										' QuantityRep column; without that column it stays 1.
										If .ViewFields.ContainsKey(QuantityRep) Then
											ValueOfQuantityRep = ArrayWithReferences(.ViewFields(QuantityRep))(QuantityRep)
										End If

										Dim ReferenceFormulaFound As Boolean
										' A quantity formula is evaluated and its results are
										' written to the row before the referenced calculation, so
										' CalcReferencedRow receives the evaluated quantity.
										' Selling-price mode skips this step.
										If mustHandleFormulaOnQuantity AndAlso
										   Not (CalcMode = CalcMode.SellingPrices) Then
											ReferenceFormulaFound = False
											Dim theRowID As Long = ArrayWithReferences(.ViewFields("RowID"))("RowID")
											Dim formula As String = GetFormulaForQuantity(theRowID)
											Dim FldPos As Integer
											If QuantityRep = "Quantity" Then
												FldPos = .FieldsMinutes("Quantity").Position
											Else
												FldPos = .FieldsMinutesXT(QuantityRep).Position
											End If
											If formula <> "" Then
												Dim theFormulaQuantity As Double = 0
												Dim theReferenceFormulaQuantityPerUnit As Double = 0
												Dim ThroughputRatio As Integer = 0
												Dim ReferenceEvaluatedQuantity As Double = 0
												EvaluateTheQuantityFormula(theRowID, formula, ReferenceFormulaFound, theFormulaQuantity, theReferenceFormulaQuantityPerUnit, ThroughputRatio, ReferenceEvaluatedQuantity)
												' 1Eigen formule voor hoeveelheid
												Dim theQuantity As Double = 1e+70
												Dim theQuantityPerUnit As Double = 1e+70

												' Without a reference formula, the evaluated
												' quantity is written as the quantity. The quantity
												' per unit gets the per-unit result only when
												' throughput, quantity factor or local throughput is
												' in use, and otherwise the same quantity.
												If Not ReferenceFormulaFound Then
													'Grootheid and maat
													theQuantity = theFormulaQuantity
													Dim SavedBypassChangeEvent As Boolean = False
													WriteQuantityAccordingToFormulaForQuantity(theQuantity, RowID, SavedBypassChangeEvent)
													If mustHandleThroughPut OrElse mustHandleQuantityFactor OrElse mustHandleLocalThroughput Then
														theQuantityPerUnit = theReferenceFormulaQuantityPerUnit
														WriteQuantityPerUnitAccordingToFormulaForQuantity(theQuantityPerUnit, RowID, SavedBypassChangeEvent)
													Else
														WriteQuantityPerUnitAccordingToFormulaForQuantity(theQuantity, RowID, SavedBypassChangeEvent)
													End If
												Else
													' 2Grootheid aanpassingen
													theQuantity = theFormulaQuantity
													theQuantityPerUnit = theReferenceFormulaQuantityPerUnit
													Dim SavedBypassChangeEvent As Boolean = False
													WriteQuantityPerUnitAccordingToFormulaForQuantity(theQuantityPerUnit, RowID, SavedBypassChangeEvent)
													WriteQuantityAccordingToFormulaForQuantity(theQuantity, RowID, SavedBypassChangeEvent)
													If mustHandleEvaluatedQuantity Then WriteEvaluatedQuantityAccordingToFormulaForQuantity(ReferenceEvaluatedQuantity, RowID, SavedBypassChangeEvent)
												End If
												ValueOfQuantityRep = theQuantity
											ElseIf ValueOfQuantityRep = 1e+70 Then
												ValueOfQuantityRep = 0
											End If
										End If
										Dim LocalThroughput As Double = 1
										If mustHandleLocalThroughput Then
											LocalThroughput = ArrayWithReferences(0)("LOCAL_THROUGHPUT")
											' A stored local throughput of 0 is treated as 1, so
											' it passes a neutral factor and does not zero the
											' referenced calculation.
											If LocalThroughput = 0 Then LocalThroughput = 1
										End If
										If CalcReferencedRow(TheRowQueries, ValueOfQuantityRep, Reference, _
															 ArrayWithReferences(0)("SetDepth"), IndexCounter, _
															 DbaseRows(Reference).MinLineNr, _
															 DbaseRows(Reference).MaxLineNr, _
															 1, NewReference, _
															 ArrayWithReferences, True, False, _
															DetailsForRow, .ViewFields, False, LocalThroughput) Then
											CalculationPerformed = True
										End If
									End If
									' Any row with a non-empty reference skips the workbook path,
									' even when the reference is not found in DbaseRows.
									Continue For 'For RwIndex = 0 To dtRowsToUse.Rows.Count - 1
								End If
							End If
							If CalcMode = CalcMode.CollapsedGroups Then
								For Each ProgStm In ProgressStatements
									If NumberOfSingleRowsOrHeadersForDbase(ProgStm) = 0 Then Continue For 'Header itself or row without a group
									Select Case GroupStatus(ProgStm)
										Case "Init", "Header", "SingleRow"
											' A lone row becomes SingleRow and is calculated and
											' stored on its own. Its task and line are remembered
											' as for a group start.
											If NumberOfSingleRowsOrHeadersForDbase(ProgStm) = 1 Then 'Row without group header
												GroupStatus(ProgStm) = "SingleRow"
												GuidOfFirstRow(ProgStm) = TaskIndexOfFirstRow(ProgStm)
												NumberOfOpenHeaders(ProgStm) = LineNrOfFirstRow(ProgStm)
											ElseIf NumberOfSingleRowsOrHeadersForDbase(ProgStm) = 2 Then
												GroupStatus(ProgStm) = "FirstAdd"
												DataIsWrong = False
												GuidOfFirstRow(ProgStm) = TaskIndexOfFirstRow(ProgStm)
												NumberOfOpenHeaders(ProgStm) = LineNrOfFirstRow(ProgStm)
											Else
												GroupStatus(ProgStm) = "Init"
												DataIsWrong = False
											End If
										Case "Adding"
											' In descending order the expected line number drops
											' by one for each row. A different task or a gap means
											' the group cannot be completed, and the state returns
											' to Init.
											NumberOfOpenHeaders(ProgStm) -= 1
											If GuidOfFirstRow(ProgStm) <> TaskIndexOfFirstRow(ProgStm) Or
											   NumberOfOpenHeaders(ProgStm) <> LineNrOfFirstRow(ProgStm) Then
												GroupStatus(ProgStm) = "Init"
												DataIsWrong = False
											ElseIf NumberOfSingleRowsOrHeadersForDbase(ProgStm) = 1 Then
												GroupStatus(ProgStm) = "Header"
											End If
									End Select
								Next
							ElseIf CalcMode = CalcMode.CollapsedSets Then 'CalcMode.CollapsedSets
								'Here, I only need to handle the estimate itself.
								Dim LineNrInSet As Integer = ArrayWithReferences(0)("LineNumber")
								' Only the main estimate is handled here: the row at MinLineNr
								' starts the set and the row at MaxLineNr ends it. A set of one
								' line (Min = Max) becomes SingleRow at once.
								Select Case GroupStatus(ProgressStatement)
									Case "Init", "Header"
										If LineNrInSet = MinLineNr Then
											RowIDForSingleSetInCollapsedGroups = ArrayWithReferences(0)("RowID")
											DataIsWrong = False
											If LineNrInSet = MaxLineNr Then
												GroupStatus(ProgressStatement) = "SingleRow"
											Else
												GroupStatus(ProgressStatement) = "FirstAdd"
											End If
										End If
									Case "Adding"
										If LineNrInSet = MaxLineNr Then
											GroupStatus(ProgressStatement) = "Header"
										End If
								End Select
							End If
							' Once a row of view 0 in the group is flagged as wrong, DataIsWrong
							' stays True until the next group start, and the stored results for
							' that group become Nothing.
							If (CalcMode = CalcMode.CollapsedGroups) Or (CalcMode = CalcMode.CollapsedSets) Then
								If FirstDataFound Then
									If ArrayWithReferences(0)("DataIsWrong") = 1 Then
										DataIsWrong = True
									End If
									If ArrayWithReferences(0)("SellingDataIsWrong") = 1 Then

									End If
								End If
							End If
							' These hold the quantity-formula results found in the field loop
							' below; they are written back after the workbook calculation in the
							' non-collapsed modes.
							Dim QuantityFormulaFound As Boolean = False
							Dim LineNrOfFormulaForQuantity As Integer = 0
							Dim RowIDOfFormulaForQuantity As Integer = 0
							Dim ExtraQuantity As Boolean = False

							Dim QuantityPerUnit As Double = 0
							Dim theFormulaQuantityPerUnit As Double = 0
							Dim EvaluatedQuantity As Double = 0


							' Every mapped field is processed for every row: collapsed modes
							' aggregate, formula fields are left to the workbook, and the
							' remaining fields are loaded into row 1 of the calculation values.
							For Each CalcMap In .AllFields.Values
								Dim ProgressStatementNumber As Integer
								' With deleted statements shown, a non-period field follows the
								' state of the statement its view belongs to; otherwise the
								' current statement's state is used.
								If ShowDeletedProgressStatements AndAlso
								   CalcMap.PDPosition <= -1 Then
									ProgressStatementNumber = .Views(.ViewFields(CalcMap.ColumnID)).Progress
								Else
									ProgressStatementNumber = ProgressStatement
								End If

								' Aggregation runs for every row of a group, whichever state it is
								' in, so IntermediateSum and IntermediateStr build up across the
								' group and are reset only at FirstAdd or SingleRow.
								If (CalcMode = CalcMode.CollapsedGroups Or
									CalcMode = CalcMode.CollapsedSets) Then
									If CalcMap.SumGroupsKind <> SumGroupKind.None OrElse
									   CalcMap.ColumnID = "Quantity" Then
										' Period fields are aggregated from DetailsForRow. A row
										' without a detail for that period leaves the aggregate
										' unchanged, apart from the reset at a group start.
										If CalcMap.PDPosition > -1 Then
											If (GroupStatus(ProgressStatementNumber) = "FirstAdd") Or
												(GroupStatus(ProgressStatementNumber) = "SingleRow") Then
												CalcMap.IntermediateSum = 0
											End If
											If DetailsForRow.ContainsKey(CalcMap.ColumnID) AndAlso DetailsForRow(CalcMap.ColumnID).ContainsKey(CalcMap.PDPosition) Then
												If (GroupStatus(ProgressStatementNumber) = "FirstAdd") Or
													(GroupStatus(ProgressStatementNumber) = "SingleRow") Then
													CalcMap.IntermediateSum = DetailsForRow(CalcMap.ColumnID)(CalcMap.PDPosition)
												Else

													Select Case CalcMap.SumGroupsKind
														Case SumGroupKind.Sum
															CalcMap.IntermediateSum += DetailsForRow(CalcMap.ColumnID)(CalcMap.PDPosition)
														Case SumGroupKind.Minimum
															CalcMap.IntermediateSum = Math.Min(CalcMap.IntermediateSum, DetailsForRow(CalcMap.ColumnID)(CalcMap.PDPosition))
														Case SumGroupKind.Maximum
															CalcMap.IntermediateSum = Math.Max(CalcMap.IntermediateSum, DetailsForRow(CalcMap.ColumnID)(CalcMap.PDPosition))
													End Select
												End If
											End If
										Else
											' Non-period fields are aggregated from the matched
											' view row. Only Quantity reaches the None case, and
											' its values are simply added.
											If (GroupStatus(ProgressStatementNumber) = "FirstAdd") Or
												(GroupStatus(ProgressStatementNumber) = "SingleRow") Then
												If CalcMap.fieldformat = FieldFormat.aaTextUni Then
													CalcMap.IntermediateStr = ArrayWithReferences(.ViewFields(CalcMap.ColumnID))(CalcMap.ColumnID)
												Else
													CalcMap.IntermediateSum = ArrayWithReferences(.ViewFields(CalcMap.ColumnID))(CalcMap.ColumnID)
												End If
											Else
												Select Case CalcMap.SumGroupsKind
													Case SumGroupKind.None
														CalcMap.IntermediateSum += ArrayWithReferences(.ViewFields(CalcMap.ColumnID))(CalcMap.ColumnID)
													Case SumGroupKind.Sum
														If CalcMap.fieldformat = FieldFormat.aaTextUni Then
															' Text sums keep one common value: "A", "A", ""
															' gives "A", while "A" then "B" gives "~", and "~"
															' sticks for the rest of the group. Empty values
															' never change the result.
															If CalcMap.IntermediateStr <> "~" AndAlso
															   CalcMap.IntermediateStr <> ArrayWithReferences(.ViewFields(CalcMap.ColumnID))(CalcMap.ColumnID) AndAlso
															   ArrayWithReferences(.ViewFields(CalcMap.ColumnID))(CalcMap.ColumnID) <> "" Then
																If CalcMap.IntermediateStr = "" Then
																	CalcMap.IntermediateStr = ArrayWithReferences(.ViewFields(CalcMap.ColumnID))(CalcMap.ColumnID)
																Else
																	CalcMap.IntermediateStr = "~"
																End If
															End If
														Else
															CalcMap.IntermediateSum += ArrayWithReferences(.ViewFields(CalcMap.ColumnID))(CalcMap.ColumnID)
														End If
													Case SumGroupKind.Minimum
														If CalcMap.fieldformat = FieldFormat.aaDate Then
															' For dates, only values above 2425030 are compared.
															' An aggregate not yet above that threshold is
															' replaced by the row's value, whatever it is.
															If CalcMap.IntermediateSum > 2425030 Then
																If ArrayWithReferences(.ViewFields(CalcMap.ColumnID))(CalcMap.ColumnID) > 2425030 Then
																	CalcMap.IntermediateSum = Math.Min(CalcMap.IntermediateSum, CDbl(ArrayWithReferences(.ViewFields(CalcMap.ColumnID))(CalcMap.ColumnID)))
																End If
															Else
																CalcMap.IntermediateSum = ArrayWithReferences(.ViewFields(CalcMap.ColumnID))(CalcMap.ColumnID)
															End If
														Else
															CalcMap.IntermediateSum = Math.Min(CalcMap.IntermediateSum, CDbl(ArrayWithReferences(.ViewFields(CalcMap.ColumnID))(CalcMap.ColumnID)))
														End If
													Case SumGroupKind.Maximum
														CalcMap.IntermediateSum = Math.Max(CalcMap.IntermediateSum, CDbl(ArrayWithReferences(.ViewFields(CalcMap.ColumnID))(CalcMap.ColumnID)))
												End Select
											End If
										End If 'CalcMap.PDPosition > -1 
										' Aggregated fields get their total in the workbook only
										' on the row that closes the group, and then need no
										' further loading. Every other row writes zero or empty so
										' that partial totals are not calculated.
										If CalcMap.SumGroupsKind <> SumGroupKind.None Then
											If (GroupStatus(ProgressStatementNumber) = "Header") Or
											   (GroupStatus(ProgressStatementNumber) = "SingleRow") Then
												If CalcMap.fieldformat = FieldFormat.aaTextUni Then
													.CalculationValues1.SetText(1, CalcMap.Position, CalcMap.IntermediateStr)
												Else
													.CalculationValues1.SetNumber(1, CalcMap.Position, CalcMap.IntermediateSum)
												End If
												Continue For
											Else
												If CalcMap.fieldformat = FieldFormat.aaTextUni Then
													.CalculationValues1.SetText(1, CalcMap.Position, "")
												Else
													.CalculationValues1.SetNumber(1, CalcMap.Position, 0)
												End If
											End If
										End If
									End If
								End If
								' Formula fields are outputs of the workbook and are never loaded
								' from the row.
								If CalcMap.formula Then Continue For
								' In CollapsedSets only the first row of a set (FirstAdd or
								' SingleRow) loads its own inputs. Later rows add to the
								' aggregates only, so the workbook keeps the first row's values.
								If CalcMode = CalcMode.CollapsedSets And
								   ((GroupStatus(ProgressStatementNumber) = "Header") Or
								   (GroupStatus(ProgressStatementNumber) = "Adding")) Then
									Continue For
								End If
								' In CollapsedGroups only the row that closes a group (Header or
								' SingleRow) loads its own inputs; earlier rows only add to the
								' aggregates.
								If CalcMode = CalcMode.CollapsedGroups And
								   ((GroupStatus(ProgressStatementNumber) = "Init") Or
								   (GroupStatus(ProgressStatementNumber) = "FirstAdd") Or
								   (GroupStatus(ProgressStatementNumber) = "Adding")) Then
									Continue For
								End If
								' Quantity columns come from the view that holds them, and the
								' quantity formula may replace them.
								If (CalcMap.ColumnID = QuantityRep) OrElse
								   (CalcMap.ColumnID.StartsWith("Quantity$")) Then
									Dim theQuantity As Double = ArrayWithReferences(.ViewFields(CalcMap.ColumnID))(CalcMap.ColumnID)
									If (CalcMap.ColumnID = "Quantity") OrElse
									   (CalcMap.ColumnID.StartsWith("Quantity$")) Then
										' A zero quantity on a collapsed group row is calculated
										' as 1, so values derived from the quantity are not
										' zeroed.
										If CalcMode = CalcMode.CollapsedGroups And theQuantity = 0 Then
											theQuantity = 1
										End If
									End If
									' The formula result replaces the stored quantity in the
									' workbook, and its parts are kept for the write-back after
									' calculation. ThroughputRatio is recorded as the line number
									' of the set to adjust afterwards.
									If mustHandleFormulaOnQuantity AndAlso
									   Not (CalcMap.ColumnID.StartsWith("Quantity$")) Then
										Dim theRowID As Long = ArrayWithReferences(.ViewFields("RowID"))("RowID")
										Dim formula As String = GetFormulaForQuantity(theRowID)

										If formula <> "" Then
											Dim ExtraQuantityFound As Boolean = False
											Dim theFormulaQuantity2 As Double = 1e+70
											Dim theFormulaQuantityPerUnit2 As Double = 1e+70
											Dim ThroughputRatio As Integer = 0
											EvaluateTheQuantityFormula(theRowID, formula, ExtraQuantityFound, theFormulaQuantity2, theFormulaQuantityPerUnit2, ThroughputRatio, EvaluatedQuantity)
											ExtraQuantity = ExtraQuantityFound
											QuantityFormulaFound = True
											theQuantity = theFormulaQuantity2
											QuantityPerUnit = theFormulaQuantity2
											theFormulaQuantityPerUnit = theFormulaQuantityPerUnit2
											.CalculationValues1.SetNumber(1, CalcMap.Position, theQuantity)
											LineNrOfFormulaForQuantity = ThroughputRatio
										ElseIf theQuantity = 1e+70 Then
											QuantityFormulaFound = True 'To make sure that setting to 1e+70 for QuantityRep <> Quantity, works properly
											.CalculationValues1.SetNumber(1, CalcMap.Position, 0)
										End If
									End If

									' The stored quantity is loaded unchanged only when no formula
									' was applied and it was not the 1e+70 marker.
									If Not QuantityFormulaFound Then
										.CalculationValues1.SetNumber(1, CalcMap.Position, theQuantity)
									End If

								Else
									Select Case CalcMap.fieldformat
										Case FieldFormat.aaText,
												FieldFormat.aaTextUni
											.CalculationValues1.SetText(1, CalcMap.Position, ArrayWithReferences(.ViewFields(CalcMap.ColumnID))(CalcMap.ColumnID))
										Case FieldFormat.aaDate
											' Dates are stored as Julian day numbers and converted
											' to OLE Automation dates, the numeric form the
											' workbook uses.
											Dim d As Date = DateTimeFromJulianDay(ArrayWithReferences(.ViewFields(CalcMap.ColumnID))(CalcMap.ColumnID), 0)
											.CalculationValues1.SetNumber(1, CalcMap.Position, d.ToOADate)
										Case Else
											' A period field without a detail for its position is
											' loaded as 0.
											If CalcMap.PDPosition > -1 Then
												If DetailsForRow.ContainsKey(CalcMap.ColumnID) AndAlso DetailsForRow(CalcMap.ColumnID).ContainsKey(CalcMap.PDPosition) Then
													.CalculationValues1.SetNumber(1, CalcMap.Position, DetailsForRow(CalcMap.ColumnID)(CalcMap.PDPosition))
												Else
													.CalculationValues1.SetNumber(1, CalcMap.Position, 0)
												End If
											Else
												.CalculationValues1.SetNumber(1, CalcMap.Position, ArrayWithReferences(.ViewFields(CalcMap.ColumnID))(CalcMap.ColumnID))
											End If
									End Select

								End If
							Next

							' In the collapsed modes nothing is written back to the database.
							' Results of closed groups are gathered in CollapsedInfo and kept in
							' CollapsedGroupInfo or CollapsedSetInfo.
							If (CalcMode = CalcMode.CollapsedGroups) Or (CalcMode = CalcMode.CollapsedSets) Then
								'Save the values of the options in a dictionary

								Dim CollapsedInfo As New Dictionary(Of String, Object)
								For Each ProgStm In ProgressStatements
									' The workbook is calculated only when a statement closes a
									' group or has a lone row, and only then are its outputs read.
									' After that the state goes back to Init, and FirstAdd moves
									' on to Adding.
									If (GroupStatus(ProgStm) = "Header") Or (GroupStatus(ProgStm) = "SingleRow") Then
										.CalculationWorkbookSet1.Calculate()
										For Each CalcMap In .AllFields.Values
											Dim ProgressStatementNumber As Integer = ProgressStatement
											' A non-period field is kept only for the statement of
											' its view when deleted statements are shown. Period
											' fields always count for the current statement.
											If CalcMap.PDPosition = -1 Then
												ProgressStatementNumber = .Views(.ViewFields(CalcMap.ColumnID)).Progress
											End If
											If ((ShowDeletedProgressStatements = False) OrElse (ProgressStatementNumber = ProgStm)) Then
												If CalcMap.formula Then
													' Results of a group that includes a wrong row are
													' stored as Nothing, so callers can tell them from
													' calculated values.
													If DataIsWrong Then
														If Not CollapsedInfo.ContainsKey(CalcMap.ColumnID) Then CollapsedInfo.Add(CalcMap.ColumnID, Nothing)
													Else
														If CalcMap.fieldformat = FieldFormat.aaTextUni Then
															CollapsedInfo.Add(CalcMap.ColumnID, .CalculationValues1.Item(1, CalcMap.Position).Text)
														Else
															If CalcMap.PDPosition > -1 Then
																Dim DetailDict As Dictionary(Of Integer, Object)
																If Not CollapsedInfo.ContainsKey(CalcMap.ColumnID) Then
																	DetailDict = New Dictionary(Of Integer, Object)
																	CollapsedInfo.Add(CalcMap.ColumnID, DetailDict)
																Else
																	DetailDict = CType(CollapsedInfo(CalcMap.ColumnID), Dictionary(Of Integer, Object))
																End If

																DetailDict.Add(CalcMap.PDPosition, .CalculationValues1.Item(1, CalcMap.Position).Number)
															Else
																' Formula outputs are taken from the calculated
																' workbook, while aggregated inputs are taken from
																' the running aggregates. Both are converted to the
																' field's storage format.
																CollapsedInfo.Add(CalcMap.ColumnID, AdaptValueToFieldFormat(.CalculationValues1.Item(1, CalcMap.Position).Number, CalcMap.fieldformat))
															End If
														End If
													End If
												ElseIf CalcMap.SumGroupsKind <> SumGroupKind.None Then
													If DataIsWrong Then
														If Not CollapsedInfo.ContainsKey(CalcMap.ColumnID) Then CollapsedInfo.Add(CalcMap.ColumnID, Nothing)
													Else
														If CalcMap.PDPosition > -1 Then
															Dim DetailDict As Dictionary(Of Integer, Object)
															If Not CollapsedInfo.ContainsKey(CalcMap.ColumnID) Then
																DetailDict = New Dictionary(Of Integer, Object)
																CollapsedInfo.Add(CalcMap.ColumnID, DetailDict)
															Else
																DetailDict = CType(CollapsedInfo(CalcMap.ColumnID), Dictionary(Of Integer, Object))
															End If
															DetailDict.Add(CalcMap.PDPosition, CalcMap.IntermediateSum)
														ElseIf CalcMap.fieldformat = FieldFormat.aaTextUni Then
															CollapsedInfo.Add(CalcMap.ColumnID, AdaptValueToFieldFormat(CalcMap.IntermediateStr, CalcMap.fieldformat))
														Else
															CollapsedInfo.Add(CalcMap.ColumnID, AdaptValueToFieldFormat(CalcMap.IntermediateSum, CalcMap.fieldformat))
														End If
													End If
												End If
												' In CollapsedGroups the stored Quantity is always
												' the summed quantity of the group's rows, which
												' overrides a value written above.
												If CalcMap.ColumnID = "Quantity" AndAlso (CalcMode = CalcMode.CollapsedGroups) Then
													If CollapsedInfo.ContainsKey(CalcMap.ColumnID) Then
														CollapsedInfo(CalcMap.ColumnID) = AdaptValueToFieldFormat(CalcMap.IntermediateSum, CalcMap.fieldformat)
													Else
														CollapsedInfo.Add(CalcMap.ColumnID, AdaptValueToFieldFormat(CalcMap.IntermediateSum, CalcMap.fieldformat))
													End If
												End If
											End If
										Next
										GroupStatus(ProgStm) = "Init"
									ElseIf GroupStatus(ProgStm) = "FirstAdd" Then
										GroupStatus(ProgStm) = "Adding"
									End If
								Next
								' A later calculation of the same group or set replaces its entry,
								' so the dictionaries hold only the latest values.
								If CollapsedInfo.Count > 0 Then
									If CalcMode = CalcMode.CollapsedGroups Then
										If CollapsedGroupInfo Is Nothing Then CollapsedGroupInfo = New Dictionary(Of Object, Dictionary(Of String, Object))
										If CollapsedGroupInfo.ContainsKey(IdInTheQuery) Then
											CollapsedGroupInfo(IdInTheQuery) = CollapsedInfo
										Else
											CollapsedGroupInfo.Add(IdInTheQuery, CollapsedInfo)
										End If

									Else
										If CollapsedSetInfo Is Nothing Then CollapsedSetInfo = New Dictionary(Of Long, Dictionary(Of String, Object))
										If CollapsedSetInfo.ContainsKey(RowIDForSingleSetInCollapsedGroups) Then
											CollapsedSetInfo(RowIDForSingleSetInCollapsedGroups) = CollapsedInfo
										Else
											CollapsedSetInfo.Add(RowIDForSingleSetInCollapsedGroups, CollapsedInfo)
										End If
									End If
								End If
							Else
								' Loads are complete, so the workbook is calculated once for this
								' row. AdaptWithResultsOfCalc then writes results back, may ask
								' for another pass through ReCalcNeeded, and updates RowCount.
								.CalculationWorkbookSet1.Calculate()
								If AdaptWithResultsOfCalc(TheRowQueries, RowID, ArrayWithReferences, False, ReCalcNeeded, DetailsForRow, ForPLDetail, RowCount) Then
									CalculationPerformed = True
								End If
								' The quantity formula results are written after the calculation.
								' A write that reports a change marks the calculation as performed
								' and records the set to adjust later.
								If mustHandleFormulaOnQuantity And QuantityFormulaFound Then
									Dim SavedBypassChangeEvent As Boolean = False
									Dim theQuantity As Double = 1e+70
									Dim theQuantityPerUnit As Double = 1e+70
									' Without an extra quantity, the evaluated quantity is written
									' first. The quantity per unit gets the formula's per-unit
									' value only under throughput, quantity factor or local
									' throughput, and otherwise the quantity itself.
									If Not ExtraQuantity Then
										theQuantity = QuantityPerUnit
										WriteQuantityAccordingToFormulaForQuantity(theQuantity, RowID, SavedBypassChangeEvent)
										If SavedBypassChangeEvent Then
											CalculationPerformed = True
											' Each set line number is recorded once, however many
											' rows change in it.
											If LineNrOfFormulaForQuantity > 0 AndAlso Not LineNrsOfRowsWithChangedQuantities.ContainsKey(LineNrOfFormulaForQuantity) Then
												LineNrsOfRowsWithChangedQuantities.Add(LineNrOfFormulaForQuantity, RowIDOfFormulaForQuantity)
											End If
										End If
										theQuantityPerUnit = theFormulaQuantityPerUnit
										If mustHandleThroughPut OrElse mustHandleQuantityFactor OrElse mustHandleLocalThroughput Then
											WriteQuantityPerUnitAccordingToFormulaForQuantity(theQuantityPerUnit, RowID, SavedBypassChangeEvent)
										Else
											WriteQuantityPerUnitAccordingToFormulaForQuantity(theQuantity, RowID, SavedBypassChangeEvent)
										End If
										If mustHandleEvaluatedQuantity Then WriteEvaluatedQuantityAccordingToFormulaForQuantity(EvaluatedQuantity, RowID, SavedBypassChangeEvent)
									Else
										' 3Grootheid aanpassingen
										theQuantity = QuantityPerUnit
										theQuantityPerUnit = theFormulaQuantityPerUnit
										Dim SavedByPassChangeEventQP As Boolean = False
										WriteQuantityPerUnitAccordingToFormulaForQuantity(theQuantityPerUnit, RowID, SavedByPassChangeEventQP)
										If SavedByPassChangeEventQP Then
											CalculationPerformed = True
											If LineNrOfFormulaForQuantity > 0 AndAlso Not LineNrsOfRowsWithChangedQuantities.ContainsKey(LineNrOfFormulaForQuantity) Then
												LineNrsOfRowsWithChangedQuantities.Add(LineNrOfFormulaForQuantity, RowIDOfFormulaForQuantity)
											End If
										End If
										SavedByPassChangeEventQP = False
										WriteQuantityAccordingToFormulaForQuantity(theQuantity, RowID, SavedByPassChangeEventQP)
										If SavedByPassChangeEventQP Then CalculationPerformed = True
										If mustHandleEvaluatedQuantity Then WriteEvaluatedQuantityAccordingToFormulaForQuantity(EvaluatedQuantity, RowID, SavedByPassChangeEventQP)
									End If
								End If
							End If
						End If 'DataFound Then
					Next
					' After a pass that reported more than 1000 rows, AnalyzeEstimate is run.
					If RowCount > 1000 Then AnalyzeEstimate()
				End While
				' Still needing a recalculation after MaxViews passes means the results did not
				' settle, and the user is told to check the formulas.
				If ReCalcNeeded Then
					MyMsgBoxForAPI(My.Resources.PleaeCheckFormulas, vbCritical, My.Resources.ErrorSimple, CType(0, MsgBoxResult))
				End If
			End With

			' Overheads are marked for reload only after a real change, and never for time-frame
			' detail runs. Costs and All both mark the cost overheads.
			If CalculationPerformed Then
				If Not ForPLDetail Then
					Select Case CalcMode
						Case CalcMode.Costs
							MustReloadOverheadCosts = True
						Case CalcMode.SellingPrices
							MustReloadOverheadSelling = True
						Case CalcMode.All
							MustReloadOverheadCosts = True
					End Select
				End If
			End If
			' Only Costs, SellingPrices and All clear flags. The collapsed and report modes leave
			' the stored flags untouched.
			If (CalcMode <> CalcMode.CollapsedGroups) AndAlso (CalcMode <> CalcMode.CollapsedSets) Then
				Dim WhereClauseForDataBase As String = ""
				'First of all, set data that should be computed for both selling prices and costs
				Select Case CalcMode
					Case CalcMode.All
						' Uses the count filter with the current statement, plus the same flag
						' clause as the read. For example, Costs for one task gives "Update
						' Minutes Set DataIsWrong = 0 WHERE ProgressStatementItBelongs = 5 AND
						' LineNumber > 0 AND TaskIndex = @TaskIndex AND DataIsWrong = 1".
						WhereClauseForDataBase = "Update Minutes Set DataIsWrong = 0, SellingDataIsWrong = 0 WHERE " & String.Format(WhereToBeUsedForCount, ProgressStatement) & WhereClause
					Case CalcMode.Costs
						WhereClauseForDataBase = "Update Minutes Set DataIsWrong = 0 WHERE " & String.Format(WhereToBeUsedForCount, ProgressStatement) & WhereClause
					Case CalcMode.SellingPrices
						WhereClauseForDataBase = "Update Minutes Set SellingDataIsWrong = 0 WHERE " & String.Format(WhereToBeUsedForCount, ProgressStatement) & WhereClause
				End Select
				If WhereClauseForDataBase <> "" Then
					cmd.CommandText = WhereClauseForDataBase
					cmd.ExecuteNonQuery()
				End If
			End If
			' Sets whose quantity formula changed during the passes are adjusted at the end. Each
			' recorded line number is turned into the top and bottom lines of its set within the
			' task.
			If mustHandleFormulaOnQuantity AndAlso LineNrsOfRowsWithChangedQuantities.Count > 0 Then
				For Each kvPair In LineNrsOfRowsWithChangedQuantities
					Dim LineNrOfFormula As Integer = kvPair.Key
					Dim RowIDOfFormula As Integer = kvPair.Value
					Dim MinSetLine As Integer = 0, MaxSetLine As Integer = 0
					GetTopAndBottomRowsOfSet(TaskIndex, LineNrOfFormula, MinSetLine, MaxSetLine, RowIDOfFormula)
					AdaptQuantitiesInSets2(TaskIndex, MinSetLine, MaxSetLine)
				Next
			End If
			' The Finally block disposes the command again on every exit path, including the early
			' Exit Sub.
			cmd.Dispose()
		End If
		Finally
			cmd.Dispose()
		End Try
	End Sub

#End Region

End Class
End Namespace
