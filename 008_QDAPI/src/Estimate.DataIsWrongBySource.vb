' Marks estimate rows as needing recalculation when something they depend on changes: user
' references, material, workforce or planner kinds, Gantt keys, list-box values, WBS tasks or
' currencies. It also holds small SpreadsheetGear cell read/write helpers and a routine that
' changes the set depth of a range of rows. Most marking routines commit and restart an internal
' transaction unless transactions are manual. They then build SQL where clauses over Minutes for
' the current progress statement and pass them to SetDataIsWrongFlags or SetEmbeddedNeedsCalc. The
' shared MustRecalc flags decide which of the two is used, and planner rows get a separate pass
' through SetPlannerDataIsWrongFlags.
Imports Microsoft.VisualBasic.FileIO
Imports System.Data.SQLite
Imports System.Collections.Generic
Imports SpreadsheetGear
Imports SpreadsheetGear.Drawing
#If Not NO_STIMULSOFT Then
Imports Stimulsoft.Report
#End If
Imports Qdv.Common.Calculations
Imports Newtonsoft.Json
Imports LorsaTro.Data
Imports LorsaTro.Data.RemoteClient
Imports Qdv.UserApi.AuthenticationTokens
Imports Qdv.CommonApi
Imports QDAPI.FindOperators
Imports System.Text.RegularExpressions.Regex
Imports SpreadsheetGear.Advanced.Cells

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

#Region "data"
#End Region
#Region "Global Properties"
#Region "Private Properties of the class"


#End Region

#End Region
#Region "Public properties"

    ''' <summary>
    ''' Flags the rows that use any of the given reference values in column ColumnID, always
    ''' reporting SumOfReferencesAll and SumOfReferencesCore as the changed fields; above 100
    ''' references it switches to global recalculation flags instead of listing values in SQL.
    ''' </summary>
    Private Sub SetDataIsWrongOnUserReferences(ColumnID As String, References As List(Of String), SetWrong As Boolean, SetSellingWrong As Boolean)
        Dim str As String
        If Not TransactionsAreManual Then CommitAndStartInternalTransaction("")
        Dim whereclause As String = ""
        Dim whereclause2 As String = ""
        Dim ChangedFields As New List(Of String)
        ChangedFields.Add("SumOfReferencesAll")
        ChangedFields.Add("SumOfReferencesCore")
        ' With 101 or more references no IN list is built: the global detail-row flags are raised
        ' and, unless embedded workbooks are already due for a full recalc, every row of the
        ' current progress statement is marked for embedded recalculation.
        If References.Count > 100 Then
            If SetSellingWrong Then MustRecalcDetailRowsSelling = True
            If SetWrong Then MustRecalcDetailRows = True
            If Not MustRecalcEmbeddedWorkbooks Then
                whereclause2 = "ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0")
                SetEmbeddedNeedsCalc(whereclause2, ChangedFields)
                Return
            End If
        Else
            ' Builds a comma-separated list of quoted values with single quotes doubled, e.g. A
            ' and O'B give 'A','O''B', and the trailing comma is then trimmed off.
            For Each str In References
                whereclause = whereclause & "'" & str.Replace("'", "''") & "',"
            Next
            whereclause = whereclause.TrimEnd(","c)
            ' ColumnID is inserted as a raw column name into the SumOfView subselect, so it must
            ' be a real column of that view.
            whereclause2 = "ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND RowID IN (Select RowID from SumOfView Where ProgressStatementItBelongs= " & ProgressStatement & " AND " & ColumnID & " IN (" & whereclause & "))"
            ' SetWrong is handled first; a row-level flag is only written when the matching full
            ' recalculation is not already pending, otherwise control falls through to the
            ' embedded-workbook marking below.
            If SetWrong And Not MustRecalcDetailRows Then
                SetDataIsWrongFlags(whereclause2, SetWrong, 1, True, False, ChangedFields)
                Return
            ElseIf SetSellingWrong And Not MustRecalcDetailRowsSelling Then
                SetDataIsWrongFlags(whereclause2, SetWrong, 1, True, False, ChangedFields)
                Return
            End If
            If Not MustRecalcEmbeddedWorkbooks Then SetEmbeddedNeedsCalc(whereclause2, ChangedFields)
        End If
    End Sub
    ''' <summary>
    ''' Flags the rows whose material detail lines (DataMinutesMT) in the given set of fields match
    ''' ColumnIDValue, either by material kind or by another column compared case-insensitively.
    ''' </summary>
    Private Sub SetDataIsWrongOnMaterial(SetOfField As String, ByColumnID As String, ColumnIDValue As String, SetWrong As Boolean, SetSellingWrong As Boolean, ChangedFields As List(Of String))
        If Not TransactionsAreManual Then CommitAndStartInternalTransaction("")
        Dim whereclause As String = ""
        ' For MaterialKindID the value is uppercased and converted with String2SQL and compared
        ' directly in DataMinutesMT; any other column goes through a join with Minutes and UPPER
        ' on both sides.
        If ByColumnID = "MaterialKindID" Then
            'need only the subselect
            ColumnIDValue = UCase(String2SQL(ColumnIDValue, True))
            whereclause = String.Format("ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND RowID IN (SELECT DISTINCT IDInMinutes FROM DataMinutesMT WHERE MaterialKindID = '{0}' AND SetOfFields = '{1}')", ColumnIDValue, Replace(SetOfField, "'", "''"))
        Else
            ' ByColumnID is placed unquoted into the SQL, so it must name a column reachable from
            ' the Minutes/DataMinutesMT join.
            whereclause = String.Format("RowID IN (SELECT DISTINCT m.RowID FROM Minutes m Inner Join DataMinutesMT d ON m.RowID = d.IDInMinutes WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND UPPER(" & ByColumnID & ") = UPPER('{0}') AND SetOfFields = '{1}')", Replace(ColumnIDValue, "'", "''"), Replace(SetOfField, "'", "''"))
        End If
        ' Same dispatch as the other sources: write the flags unless the full detail or selling
        ' recalc is already pending, and otherwise only mark embedded workbooks when those are not
        ' already due for recalculation.
        If SetWrong And Not MustRecalcDetailRows Then
            SetDataIsWrongFlags(whereclause, SetWrong, 1, True, False, ChangedFields)
            Return
        ElseIf SetSellingWrong And Not MustRecalcDetailRowsSelling Then
            SetDataIsWrongFlags(whereclause, SetWrong, 1, True, False, ChangedFields)
            Return
        End If
        If Not MustRecalcEmbeddedWorkbooks Then SetEmbeddedNeedsCalc(whereclause, ChangedFields)
    End Sub
    ''' <summary>
    ''' Workforce counterpart of SetDataIsWrongOnMaterial, matching rows through DataMinutesWF and
    ''' using TimeKindID as the direct-compare key.
    ''' </summary>
    Private Sub SetDataIsWrongOnWorkforce(SetOfField As String, ByColumnID As String, ColumnIDValue As String, SetWrong As Boolean, SetSellingWrong As Boolean, ChangedFields As List(Of String))
        If Not TransactionsAreManual Then CommitAndStartInternalTransaction("")
        Dim whereclause As String = ""
        ' TimeKindID is matched directly in DataMinutesWF after uppercasing; any other column
        ' needs the join with Minutes and a case-insensitive comparison.
        If ByColumnID = "TimeKindID" Then
            'need only the subselect
            ColumnIDValue = UCase(String2SQL(ColumnIDValue, True))
            whereclause = String.Format("ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND RowID IN (SELECT DISTINCT IDInMinutes FROM DataMinutesWF WHERE TimeKindID = '{0}' AND SetOfFields = '{1}')", ColumnIDValue, Replace(SetOfField, "'", "''"))
        Else
            whereclause = String.Format("RowID IN (SELECT DISTINCT m.RowID FROM Minutes m Inner Join DataMinutesWF d ON m.RowID = d.IDInMinutes WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND UPPER(" & ByColumnID & ") = UPPER('{0}') AND SetOfFields = '{1}')", Replace(ColumnIDValue, "'", "''"), Replace(SetOfField, "'", "''"))
        End If
        If SetWrong And Not MustRecalcDetailRows Then
            SetDataIsWrongFlags(whereclause, SetWrong, 1, True, False, ChangedFields)
            Return
        ElseIf SetSellingWrong And Not MustRecalcDetailRowsSelling Then
            SetDataIsWrongFlags(whereclause, SetWrong, 1, True, False, ChangedFields)
            Return
        End If
        If Not MustRecalcEmbeddedWorkbooks Then SetEmbeddedNeedsCalc(whereclause, ChangedFields)
    End Sub
    ''' <summary>
    ''' Flags rows with planner detail lines (DataMinutesPL) of the given planner kind within the
    ''' given set of fields; the kind is uppercased once here and compared against
    ''' UPPER(PlannerKindID).
    ''' </summary>
    Private Sub SetDataIsWrongOnPlanner(SetOfField As String, PlannerKindID As String, SetWrong As Boolean, SetSellingWrong As Boolean, ChangedFields As List(Of String))
        PlannerKindID = UCase(String2SQL(PlannerKindID, True))
        If Not TransactionsAreManual Then CommitAndStartInternalTransaction("")
        Dim whereclause As String = String.Format("ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND RowID IN (SELECT DISTINCT IDInMinutes FROM DataMinutesPL WHERE UPPER(PlannerKindID) = '{0}' AND SetOfFields = '{1}')", UCase(PlannerKindID), Replace(SetOfField, "'", "''"))
        If SetWrong And Not MustRecalcDetailRows Then
            SetDataIsWrongFlags(whereclause, SetWrong, 1, True, False, ChangedFields)
            Return
        ElseIf SetSellingWrong And Not MustRecalcDetailRowsSelling Then
            SetDataIsWrongFlags(whereclause, SetWrong, 1, True, False, ChangedFields)
            Return
        End If
        If Not MustRecalcEmbeddedWorkbooks Then SetEmbeddedNeedsCalc(whereclause, ChangedFields)
    End Sub

    ''' <summary>
    ''' Flags the rows linked to a Gantt key; does nothing until the calculation is initialized or
    ''' when the Gantt mode is none of the listed ones.
    ''' </summary>
    Private Sub SetDataIsWrongOnGantt(KeyInGantt As String, SetWrong As Boolean, SetSellingWrong As Boolean)
        If Not IsInitializedCalc Then Return
        If Not TransactionsAreManual Then CommitAndStartInternalTransaction("")
        Dim whereclause As String
        Dim whereclausesList As New List(Of String)
        ' The Gantt mode picks how rows are found: by per-row links in DataMinutesGantt, by WBS
        ' tasks whose BoQ entry carries the key (matched through TaskIndex), or both, giving two
        ' where clauses.
        Select Case GanttFeature
            Case EGantt.Minutes, EGantt.MinutesNoHost
                whereclause = String.Format("ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND RowID IN (SELECT DISTINCT IDInMinutes FROM DataMinutesGantt WHERE KeyInGantt = '{0}')", Replace(KeyInGantt, "'", "''"))
                whereclausesList.Add(whereclause)
            Case EGantt.WBS
                whereclause = String.Format("ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex IN (SELECT DISTINCT BOQHexIndex FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQKeyInGantt = '{0}')", Replace(KeyInGantt, "'", "''"))
                whereclausesList.Add(whereclause)
            Case EGantt.WBSAndMinutes
                whereclausesList.Add(String.Format("ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND RowID IN (SELECT DISTINCT IDInMinutes FROM DataMinutesGantt WHERE KeyInGantt = '{0}')", Replace(KeyInGantt, "'", "''")))
                whereclausesList.Add(String.Format("ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex IN (SELECT DISTINCT BOQHexIndex FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQKeyInGantt = '{0}')", Replace(KeyInGantt, "'", "''")))
            Case Else
                Return
        End Select
        For Each whereclause In whereclausesList
            ' When either wrong flag is requested the rows are flagged with an empty changed-field
            ' list; otherwise only the four Gantt fields are reported to the embedded workbooks.
            If SetWrong Or SetSellingWrong Then
                SetDataIsWrongFlags(whereclause, SetWrong, 1, True, False, New List(Of String))
            Else
                'there must always be a dependency from gantt dates to the planner!
                Dim ChangedFields As New List(Of String)
                ChangedFields.Add("TaskInGantt")
                ChangedFields.Add("Gantt_StartDate")
                ChangedFields.Add("Gantt_EndDate")
                ChangedFields.Add("Gantt_Duration")
                SetEmbeddedNeedsCalc(whereclause, ChangedFields)
            End If
            ' Planner rows are flagged for every clause whichever branch ran, including the
            ' flagging of planner lines whose time frame follows the planner.
            SetPlannerDataIsWrongFlags(whereclause, True)
        Next

    End Sub

    ''' <summary>
    ''' Sets PlannerDataIsWrong on planner detail lines of the rows matched by WhereClause; the rule
    ''' used depends on whether cost and time details for time frames are enabled.
    ''' </summary>
    Private Sub SetPlannerDataIsWrongFlags(WhereClause As String, AlsoForFollowingPlanner As Boolean)
        Dim execstr As String
        ' With time-frame details on, only lines that have a curve and belong to a set whose time
        ' frame follows the planner are flagged, and only when AlsoForFollowingPlanner is true and
        ' such sets exist; otherwise this mode writes nothing.
        If CalculationFlags.GetFlag(clCalculationFlags.FL.CostAndTimeDetailsForTimeframes) Then
            If AlsoForFollowingPlanner AndAlso SetsWithTimeFrameCurvesFollowingPlanner.Count > 0 Then
                execstr = "Update DataMinutesPL Set PlannerDataIsWrong = 1 Where IdInMinutes IN (Select RowID from Minutes Where " & WhereClause & ") AND IDInMinutes IN (Select m.RowID From Minutes m Inner Join DataMinutesPL d ON m.RowID = d.IdInMinutes Inner Join SetOfFieldInfo s On d.SetOfFields = s.SetOfFields Where m.ProgressStatementItBelongs = " & ProgressStatement & " AND Curve <> '' AND s.TimeFrameFollowsPlanner = 1)"
                With New SQLiteCommand(execstr, EstimateConnection)
                    .ExecuteNonQuery()
                    .Dispose()
                End With
            End If
        Else
            ' Without time-frame details every planner line of the matched rows is flagged, unless
            ' a full planner-detail recalc is already pending, which makes per-line flags
            ' redundant.
            If Not MustRecalcPLDetails Then
                execstr = "Update DataMinutesPL Set PlannerDataIsWrong = 1 Where IdInMinutes IN (Select RowID from Minutes Where " & WhereClause & ")"
                With New SQLiteCommand(execstr, EstimateConnection)
                    .ExecuteNonQuery()
                    .Dispose()
                End With
            End If
        End If
    End Sub
    ''' <summary>
    ''' Flags rows whose list-box value in column ColumnID equals KindID (compared uppercase); a
    ''' column missing from VarColsMinutes yields no clauses, so nothing is marked.
    ''' </summary>
    Private Sub SetDataIsWrongOnListBox(ColumnID As String, KindID As String, SetWrong As Boolean, SetSellingWrong As Boolean, ChangedFields As List(Of String))
        KindID = UCase(String2SQL(KindID, True))
        If Not TransactionsAreManual Then CommitAndStartInternalTransaction("")
        Dim whereclauses As New List(Of String)
        If VarColsMinutes.ContainsKey(ColumnID) Then
            Select Case VarColsMinutes(ColumnID).FromWhichTable
                ' Values held per row are found in DataMinutesExtended; when bit 16 of
                ' AllowEntryDef is set the column can also be filled at BoQ level, so a second
                ' clause matches rows through their task's DataBoQFreeCols entry.
                Case FromWhichTableEnum.DataMinutesExtended, FromWhichTableEnum.ListBox
                    whereclauses.Add(String.Format("ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " And RowID In (Select DISTINCT IDInMinutes FROM DataMinutesExtended WHERE UPPER(TextValue) = '{0}' AND ColumnID = '{1}')", UCase(KindID), ColumnID))
                    If (VarColsMinutes(ColumnID).AllowEntryDef And 16) <> 0 Then
                        whereclauses.Add(String.Format("ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex IN (SELECT DISTINCT BoQHexIndex From BoQ b Inner Join DataBoQFreeCols d ON b.RowID = d.IDInBoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND UPPER(TextValue) = '{0}' AND ColumnID = '{1}')", UCase(KindID), ColumnID))
                    End If
                Case FromWhichTableEnum.DataBoQFreeCols
                    whereclauses.Add(String.Format("ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex IN (SELECT DISTINCT BoQHexIndex From BoQ b Inner Join DataBoQFreeCols d ON b.RowID = d.IDInBoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND UPPER(TextValue) = '{0}' AND ColumnID = '{1}')", UCase(KindID), ColumnID))
            End Select
        End If
        ' Unlike the other sources this loop does not return after flagging, so each clause is
        ' handled on its own.
        For Each Whereclause As String In whereclauses
            If SetWrong And Not MustRecalcDetailRows Then
                SetDataIsWrongFlags(Whereclause, SetWrong, 1, True, False, ChangedFields)
            ElseIf SetSellingWrong And Not MustRecalcDetailRowsSelling Then
                SetDataIsWrongFlags(Whereclause, SetWrong, 1, True, False, ChangedFields)
            Else
                If Not MustRecalcEmbeddedWorkbooks Then SetEmbeddedNeedsCalc(Whereclause, ChangedFields)
            End If
        Next

    End Sub
    ''' <summary>
    ''' Flags every row of one WBS task, matched exactly on TaskIndex, using the same
    ''' flag-or-embedded dispatch as the other sources.
    ''' </summary>
    Private Sub SetDataIsWrongOnWBS(TaskIndex As String, SetWrong As Boolean, SetSellingWrong As Boolean, ChangedFields As List(Of String))
        If Not TransactionsAreManual Then CommitAndStartInternalTransaction("")
        Dim whereclause As String = String.Format("ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex = '{0}'", Replace(TaskIndex, "'", "''"))
        If SetWrong And Not MustRecalcDetailRows Then
            SetDataIsWrongFlags(whereclause, SetWrong, 1, True, False, ChangedFields)
            Return
        ElseIf SetSellingWrong And Not MustRecalcDetailRowsSelling Then
            SetDataIsWrongFlags(whereclause, SetWrong, 1, True, False, ChangedFields)
            Return
        End If
        If Not MustRecalcEmbeddedWorkbooks Then SetEmbeddedNeedsCalc(whereclause, ChangedFields)
    End Sub
    ''' <summary>
    ''' Marks everything that depends on a currency after its rate changes: material and planner
    ''' lines in that currency, forced prices in that currency at row, material and workforce level,
    ''' and then embedded workbooks for currency-rate columns.
    ''' </summary>
    Private Sub SetDataIsWrongOnCurrency(currencyID As String)
        currencyID = Replace(CaseTrim(currencyID), "'", "''")
        If Not TransactionsAreManual Then CommitAndStartInternalTransaction("")
        Dim whereclause As String
        Dim ChangedFields As New List(Of String)
        ' Only rows with LineNumber above zero are matched in the detail-line passes.
        whereclause = String.Format("ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND RowID IN (SELECT IDInMinutes FROM DataMinutesMT WHERE UPPER(CurrencyMT) = '{0}') AND Linenumber > 0", UCase(currencyID))
        'this is primary
        'there should also be a dependency from curves to the planner!
        SetDataIsWrongFlags(whereclause, True, 1, False, False, ChangedFields)

        whereclause = String.Format("ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND RowID IN (SELECT IDInMinutes FROM DataMinutesPL WHERE UPPER(CurrencyPL) = '{0}') AND Linenumber > 0", UCase(currencyID))

        SetDataIsWrongFlags(whereclause, True, 1, False, False, ChangedFields)
        ' Planner lines priced in the currency are flagged directly, without limiting them to sets
        ' whose time frame follows the planner.
        SetPlannerDataIsWrongFlags(whereclause, False)

        'set "outdated" in material, workforce and minutes, get Data from planner for reentry in appropriate detail rows
        whereclause = String.Format("ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND UPPER(CurrencyOfForcedPrice) = '{0}'", UCase(currencyID))
        ' The forced-price passes call SetDataIsWrongFlags with False as the second argument,
        ' unlike the first two passes, which use True.
        SetDataIsWrongFlags(whereclause, False, 1, False, False, ChangedFields)

        whereclause = String.Format("ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND RowID IN (SELECT IDInMinutes FROM DataMinutesMT WHERE UPPER(CurrencyOfForcedPriceMT) = '{0}') AND Linenumber > 0", UCase(currencyID))

        SetDataIsWrongFlags(whereclause, False, 1, False, False, ChangedFields)

        whereclause = String.Format("ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND RowID IN (SELECT IDInMinutes FROM DataMinutesWF WHERE UPPER(CurrencyOfForcedPriceWF) = '{0}') AND Linenumber > 0", UCase(currencyID))
        'this triggers a RowSumCosts recalc because of workforce extent
        SetDataIsWrongFlags(whereclause, False, 1, True, False, ChangedFields)

        'setting this as column based as some columns may overlay a currency rate column in the estimate columns
        'for the outputs this is less relevant
        For Each colDef As ColumnDefiner In VarColsMinutes.Values
            Select Case colDef.HardColumnName
                Case "CurrencyRateMT", "CurrencyRateWF", "CurrencyRatePL", "CurrencyRateOfForcedPrice", "CurrencyRateOfForcedPriceMT", "CurrencyRateOfForcedPriceWF"
                    ChangedFields.Add(colDef.ColumnId)
            End Select
        Next

        'set dependency on gantt entries, they have to be updated from the planner (GeneralPurposeData has to be reentered)
        whereclause = String.Format("ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0"))
        SetEmbeddedNeedsCalc(whereclause, ChangedFields)

    End Sub
    ''' <summary>
    ''' Returns the cell's text from a SpreadsheetGear IValues grid, or defaultvalue when the cell
    ''' or its text is Nothing; an empty string is returned as is.
    ''' </summary>
    Private Function GetTextFromCell(values As IValues, row As Integer, col As Integer, defaultvalue As String) As String
        If values(row, col) Is Nothing Then
            Return defaultvalue
        Else
            If values(row, col).Text Is Nothing Then
                Return defaultvalue
            Else
                Return values(row, col).Text
            End If
        End If
    End Function
    ''' <summary>
    ''' Same as GetTextFromCell but reads through the worksheet's Cells range instead of the raw
    ''' values grid.
    ''' </summary>
    Private Function GetTextFromCell2(worksheet As IWorksheet, row As Integer, col As Integer, defaultvalue As String) As String
        If worksheet.Cells(row, col) Is Nothing Then
            Return defaultvalue
        ElseIf worksheet.Cells(row, col).Text Is Nothing Then
            Return defaultvalue
        Else
            Return worksheet.Cells(row, col).Text
        End If
    End Function
    ''' <summary>
    ''' Returns the cell's numeric value, or defaultvalue when the cell is Nothing or the number is
    ''' NaN.
    ''' </summary>
    Private Function GetNumberFromCell(values As IValues, row As Integer, col As Integer, defaultvalue As Double) As Double
        Dim mynumb As Double
        If values(row, col) Is Nothing Then
            Return defaultvalue
        Else
            If IsNumeric(values(row, col).Number) Then
                mynumb = values(row, col).Number
                If Double.IsNaN(mynumb) Then
                    Return defaultvalue
                Else
                    Return mynumb
                End If
            Else
                Return defaultvalue
            End If
        End If
    End Function

    ''' <summary>
    ''' The parameters are ordered column then row, but Cells is indexed row then column, so callers
    ''' must pass the column first.
    ''' </summary>
    Private Sub SetTextInCell(range As IRange, column As Integer, row As Integer, text As String)
        range.Cells(row, column).Value = text
    End Sub
    Private Sub SetNumberInCell(range As IRange, column As Integer, row As Integer, number As Double)
        range.Cells(row, column).Value = number
    End Sub

    ''' <summary>
    ''' Raises or lowers by one the set depth of rows StartingRow to EndingRow of a task, then
    ''' re-checks quantities of the sets involved and records the change.
    ''' </summary>
    Public Sub ChangeSetDepth(TaskIndex As String, StartingRow As Integer, EndingRow As Integer, Increase As Boolean)
        ' Both row numbers must lie in 1 to 9999 and StartingRow may not exceed EndingRow; each
        ' violation throws its own error code.
        If StartingRow < 1 Or StartingRow > 9999 Then Throw New QDAPIException(30045, "")
        If EndingRow < 1 Or EndingRow > 9999 Then Throw New QDAPIException(30107, "")
        If StartingRow > EndingRow Then Throw New QDAPIException(30108, "")
        If Not TransactionsAreManual Then CommitAndStartInternalTransaction("Grouprows")
        Dim Whereclause As String = String.Format("ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex = '{0}' AND LineNumber >= {1} AND LineNumber <= {2}", Replace(TaskIndex, "'", "''"), Format(StartingRow, "0"), Format(EndingRow, "0"))
        Dim myCmd As SQLiteCommand = GetNewCommand()
        Try
        ' Before increasing, the deepest row in the range must still be below MaxDepth; an empty
        ' range returns NULL and skips the check.
        If Increase Then
            'test if the depth is too high
            myCmd.CommandText = "Select MAX(SetDepth) from Minutes Where " & Whereclause
            Dim obj As Object = myCmd.ExecuteScalar()
            If obj IsNot Nothing AndAlso Not IsDBNull(obj) Then
                If CInt(obj) >= MaxDepth Then Throw New QDAPIException(30178)
            End If
        End If
        ' Flags are set both before and after the depth update, with different last two arguments,
        ' so the flagging runs once on the old and once on the new depth values.
        SetDataIsWrongFlags(Whereclause, True, 1, False, True, Nothing)
        If Increase Then
            ' The depth is clamped to 0 to 9 in SQL; e.g. a row at 9 stays at 9 on increase and a
            ' row at 0 stays at 0 on decrease.
            SQLiteExecNonQuery("UPDATE Minutes SET SetDepth = MIN(SetDepth + 1, 9) WHERE " & Whereclause, myCmd)
        Else
            SQLiteExecNonQuery("UPDATE Minutes SET SetDepth = MAX(SetDepth - 1, 0) WHERE " & Whereclause, myCmd)
        End If
        SetDataIsWrongFlags(Whereclause, True, 1, True, False, Nothing)
        Dim CurrentRow As Integer = EndingRow
        Dim SuperHeaderRow, InnerSuperHeader As Integer
        ' Walks upward from EndingRow: when a row belongs to a set with a main header, its
        ' quantities are checked and the walk jumps to the row above that header, so each set is
        ' checked once. E.g. header at row 7 for row 10 checks row 10, then continues at row 6.
        Do While CurrentRow >= StartingRow
            Dim MainHeaderRow As Integer = GetMainHeaderRowOfSet(TaskIndex, CurrentRow, SuperHeaderRow, InnerSuperHeader, -1)
            If MainHeaderRow > 0 Then
                CheckAndAdaptQuantities(TaskIndex, CurrentRow, CurrentRow, False)
                CurrentRow = MainHeaderRow - 1
            Else
                CurrentRow -= 1
            End If
        Loop
        ' Marks the estimate as changed and notifies listeners about the row data of this task.
        mustrecord = True
        RaiseDbaseChangedEvent(WhatIsChanged.RowData, TaskIndex, 0)
        Finally
            ' The command is disposed even when a depth check or an update throws.
            myCmd.Dispose()
        End Try
    End Sub

#End Region
End Class
End Namespace
