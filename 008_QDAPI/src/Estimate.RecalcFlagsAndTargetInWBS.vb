' Tracks whether costs and selling prices of an estimate need recalculation, and adjusts one
' compensation BoQ item so that the WBS total equals a target value. The pending state lives in
' three places: in-memory booleans, flag columns in the Minutes and Boq tables, and a
' SYS_MustCalc_SellPrice global variable mirrored as a defined name in the overhead and WBS
' workbooks. flagTaskToBeCalclulatedOnRowZero sets the table flags and then raises the other two
' through SetMightNeedRecalc. CompensateTargetValueInWBS acts only when no recalculation is
' pending, then writes the new price to the BoQ table and to the first WBS worksheet.
Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

    ''' <summary>
    ''' Returns True without querying when any in-memory flag is set; otherwise counts Minutes rows
    ''' of the current progress statement with wrong cost data or an embedded workbook needing
    ''' calculation.
    ''' </summary>
    Public Function GetMightNeedRecalcCosts() As Boolean
        If MightNeedRecalcAllDetailRows Or MustReFreshGantt Or MustCheckKindsAndCurrencies Then
            GetMightNeedRecalcCosts = True
        Else
            ' Filters on TheCurrentProgressStatement, whereas the flagging method below filters on
            ' ProgressStatement.
            Dim CountCommand As New SQLite.SQLiteCommand("Select count(*) as cnt from Minutes where (DataIsWrong = 1 OR (EmbeddedExcelNeedsCalc = 1)) and ProgressStatementItBelongs = " & TheCurrentProgressStatement, EstimateConnection)
            Dim HasRowsToRecalc As Boolean = CountCommand.ExecuteScalar > 0
            CountCommand.Dispose()
            If HasRowsToRecalc Then
                GetMightNeedRecalcCosts = True
            Else
                GetMightNeedRecalcCosts = False
            End If
        End If
    End Function

    ''' <summary>
    ''' Mirrors the cost check but reads SellingDataIsWrong and the selling flag, so a row already
    ''' recalculated for costs can still report pending selling prices.
    ''' </summary>
    Public Function GetMightNeedRecalcSellingPrices() As Boolean
        If MightNeedRecalcAllDetailRowsSelling Or MustReFreshGantt Or MustCheckKindsAndCurrencies Then
            GetMightNeedRecalcSellingPrices = True
        Else
            Dim CountCommand As New SQLite.SQLiteCommand("Select count(*) as cnt from Minutes where (SellingDataIsWrong = 1 OR (EmbeddedExcelNeedsCalc = 1)) and ProgressStatementItBelongs = " & TheCurrentProgressStatement, EstimateConnection)
            Dim HasRowsToRecalc As Boolean = CountCommand.ExecuteScalar > 0
            CountCommand.Dispose()
            If HasRowsToRecalc Then
                GetMightNeedRecalcSellingPrices = True
            Else
                GetMightNeedRecalcSellingPrices = False
            End If
        End If
    End Function

    ''' <summary>
    ''' Raises both in-memory flags and writes 1 to the global variable and workbook names; here the
    ''' helper is only ever called with True, so this path never lowers the flag.
    ''' </summary>
    Public Sub SetMightNeedRecalc()
        MightNeedRecalcAllDetailRows = True
        MightNeedRecalcAllDetailRowsSelling = True
        SetMightNeedRecalcVariableInOverhead(True)
    End Sub

    ''' <summary>
    ''' Maps True to 1 and False to 0, stores it as a global variable, then updates each workbook
    ''' that is returned as non-Nothing, so the value is readable from workbook formulas.
    ''' </summary>
    Private Sub SetMightNeedRecalcVariableInOverhead(MightRecalc As Boolean)
        Dim RecalcNumber As Integer = 1
        If MightRecalc = False Then RecalcNumber = 0
        WriteGlobalVariable("SYS_MustCalc_SellPrice", EGlobalVarType.etNumber, RecalcNumber, EGlobalVarAccess.eaReadWriteEvenOnDevis, False, True, False, False)
        Dim OverheadWorkBook As SpreadsheetGear.IWorkbook = GetOverheadWorkbook()
        If Not IsNothing(OverheadWorkBook) Then
            ' The case-insensitive check comes first so an existing name has its RefersTo replaced
            ' (for example "=1") instead of a second name being added.
            If WorkbookContainsName(OverheadWorkBook, "SYS_MustCalc_SellPrice") Then
                OverheadWorkBook.Names("SYS_MustCalc_SellPrice").RefersTo = "=" & RecalcNumber.ToString
            Else
                OverheadWorkBook.Names.Add("SYS_MustCalc_SellPrice", "=" & RecalcNumber.ToString)
            End If
        End If
        Dim WbsInLocalEstimate As SpreadsheetGear.IWorkbook = GetWBSWorkbook()
        If Not IsNothing(WbsInLocalEstimate) Then
            If WorkbookContainsName(WbsInLocalEstimate, "SYS_MustCalc_SellPrice") Then
                WbsInLocalEstimate.Names("SYS_MustCalc_SellPrice").RefersTo = "=" & RecalcNumber.ToString
            Else
                WbsInLocalEstimate.Names.Add("SYS_MustCalc_SellPrice", "=" & RecalcNumber.ToString)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Marks line zero of the task in Minutes and the BoQ item with the same hex index as wrong for
    ''' both costs and selling; single quotes are doubled for the SQL literal, and rows already
    ''' fully flagged are skipped by the OR condition.
    ''' </summary>
    Public Sub flagTaskToBeCalclulatedOnRowZero(theTaskIndex As String)
        Dim TheCommand As SQLite.SQLiteCommand = GetNewCommand()
        SQLiteExecNonQuery("UPDATE Minutes SET DataIsWrong = 1, SellingDataIsWrong = 1 WHERE ProgressStatementItBelongs = " & ProgressStatement.ToString & " AND TaskIndex = '" & Replace(theTaskIndex, "'", "''") & "' AND LineNumber = 0 AND (DataIsWrong = 0 OR SellingDataIsWrong = 0)", TheCommand)
        SQLiteExecNonQuery("UPDATE Boq SET BoqDataIsWrong = 1, BoqSellingDataIsWrong = 1 WHERE ProgressStatementItBelongs = " & ProgressStatement.ToString & " AND BoqHexIndex = '" & Replace(theTaskIndex, "'", "''") & "' AND (BoqDataIsWrong = 0 OR BoqSellingDataIsWrong = 0)", TheCommand)
        TheCommand.Dispose()

        SetMightNeedRecalc()
    End Sub

    ''' <summary>
    ''' Linear scan comparing lowercased names, so "sys_mustcalc_sellprice" matches
    ''' "SYS_MustCalc_SellPrice".
    ''' </summary>
    Private Function WorkbookContainsName(ByRef TheWorkbook As SpreadsheetGear.IWorkbook, TheName As String) As Boolean
        For Each WorkbookName As SpreadsheetGear.IName In TheWorkbook.Names
            If WorkbookName.Name.ToLower = TheName.ToLower Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Proceeds only when neither selling nor cost recalculation is pending, after Initialize and
    ''' OverheadVerifySummary have run, with TargetHandling on, a non-empty CompensationTask and a
    ''' numeric value in I3 of the first WBS sheet, which is read as the current total.
    ''' </summary>
    Public Sub CompensateTargetValueInWBS()
        If Not GetMustRecalcSellingPrices() Then
            If Not GetMustRecalcCosts() Then
                Initialize(False)
                OverheadVerifySummary(Nothing)
                Dim ActualPriceInWBS As Double
                If TargetHandling Then
                    Dim currentValue As Double
                    If CompensationTask <> "" Then
                        If Not WBSWorkbook.Worksheets(0).Cells("I3").Value Is Nothing Then
                            If IsNumeric(WBSWorkbook.Worksheets(0).Cells("I3").Value) Then
                                currentValue = CType(WBSWorkbook.Worksheets(0).Cells("I3").Value, Double)
                                'Get The Current Value in "WBS".
                                'The compensate task value will be "changed",
                                'such that the total for the WBS Workbook will be exactly equal to the target value
                                Dim TheCommand As New SQLite.SQLiteCommand("Select BoQForcedSellingTotalPrice, BoQIsAnOption, BoQByTotal, BOQForcedMode From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQHexIndex = '" & CompensationTask.Replace("'", "''") & "'", EstimateConnection)
                                Dim TheAdapter As New SQLite.SQLiteDataAdapter(TheCommand)
                                Dim TheDataTable As New DataTable
                                TheAdapter.Fill(TheDataTable)
                                ' With zero or several matching rows ActualPriceInWBS stays 0, so
                                ' the new price becomes just the difference to the target.
                                If TheDataTable.Rows.Count = 1 Then
                                    With TheDataTable.Rows(0)
                                        ' Optional items and items in forced mode are left
                                        ' unchanged; the method returns after releasing the
                                        ' adapter and command.
                                        If .Item("BoQIsAnOption") <> 0 OrElse .Item("BOQForcedMode") <> 0 Then
                                            TheAdapter.Dispose()
                                            TheCommand.Dispose()
                                            Exit Sub
                                        End If
                                        ActualPriceInWBS = CDbl(.Item("BoQForcedSellingTotalPrice"))
                                    End With
                                End If
                                ' Example: target 10000, I3 holding 9500 and a current forced
                                ' total of 1200 give 1200 + 500 = 1700, then rounded to the BoQ
                                ' decimals.
                                Dim AmountToBeAdded As Double = TargetValue - currentValue
                                Dim NewValue As Double = ActualPriceInWBS + AmountToBeAdded
                                NewValue = RoundNumber(NewValue, Roundings.RoundingDecimalsInBoQ)
                                'Update the Boq Table. We need Also to change the "Forced" in case it was modified in the past
                                TheCommand.CommandText = "Update BoQ Set BoQForcedSellingTotalPrice = @NewForced, BoQForcedSellingPricePerUnit = @NewForced Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQHexIndex = '" & CompensationTask.Replace("'", "''") & "'"
                                ' The rounded value is bound as a parameter and written to both
                                ' the forced total and the forced per-unit price.
                                AddParameter2Cmd(TheCommand, "@NewForced", DbType.Double, 8, NewValue)
                                TheCommand.ExecuteNonQuery()
                                'Recalculate the Coeff
                                SQLiteExecNonQuery("UPDATE BoQ SET BOQCoeff = BOQForcedSellingPricePerUnit / BOQPricePerUnit WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND BOQPricePerUnit <> 0 AND BoQHexIndex = '" & CompensationTask.Replace("'", "''") & "'", TheCommand)
                                TheAdapter.Dispose()
                                TheCommand.Dispose()
                                'Update the WBS Workbook
                                Dim TheWorkSheet = WBSWorkbook.Worksheets(0)
                                ' Rows are scanned from index 2 up to one below the used row
                                ' count; column 220 holds the task index and every matching row is
                                ' updated.
                                Dim NumberOfRows As Integer = TheWorkSheet.UsedRange.RowCount - 1
                                Dim actualCost As Double
                                For iCounter = 2 To NumberOfRows
                                    If TheWorkSheet.Cells(iCounter, 220).Text = CompensationTask Then
                                        ' The sheet is unprotected with an empty password for the
                                        ' write and protected again afterwards.
                                        TheWorkSheet.Unprotect("")
                                        TheWorkSheet.Cells(iCounter, 7).Value = NewValue
                                        actualCost = CType(TheWorkSheet.Cells(iCounter, 4).Value, Double)
                                        ' Column 6 gets the margin percentage: with price 1700 and
                                        ' cost 1275 it is (425 / 1700) * 100 = 25; a zero price
                                        ' yields an infinite or NaN Double rather than an
                                        ' exception.
                                        TheWorkSheet.Cells(iCounter, 6).Value = ((NewValue - actualCost) / NewValue) * 100.0
                                        TheWorkSheet.Protect("")
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a SQL rounding expression for Field; negative digit settings divide, round to 0
    ''' decimals and multiply back, so -2 turns 1234 into ROUND(1234/100,0)*100 = 1200.
    ''' </summary>
    Private Function GetRoundSql(Field As String, ForUnit As Boolean, Optional index As Integer = 0) As String
        Dim ReturnedSql As String = ""
        Dim devidBy As String = ""
        Dim RoundTo As String = ""
        If ForUnit And Roundings.ProportionalRounding Then
            ' For unit prices with proportional rounding, each level covers values below 10^index
            ' (1, 10, 100 …) with its own digit setting, and larger values fall to the next nested
            ' CASE.
            Dim CriteriaValue As Integer = CInt(10 ^ index)
            If Roundings.ProportionalRoundings(index) < 0 Then
                devidBy = (10 ^ -Roundings.ProportionalRoundings(index)).ToString
                RoundTo = "0"
            Else
                devidBy = "1"
                RoundTo = Roundings.ProportionalRoundings(index).ToString
            End If
            ' Recursion stops at index 9, whose setting applies without a threshold to all values
            ' of 100000000 or more.
            If index < 9 Then
                ReturnedSql = "CASE WHEN ABS(" & Field & ") < " & CriteriaValue & " THEN ROUND((" & Field & ")/" & devidBy & "," & RoundTo & ") * " & devidBy & " ELSE " & GetRoundSql(Field, ForUnit, index + 1) & " END "
            Else
                ReturnedSql = "ROUND((" & Field & ")/" & devidBy & "," & RoundTo & ") * " & devidBy
            End If
        Else
            ' Totals and non-proportional unit prices use the single RoundingDecimalsInBoQ setting
            ' with the same divide-round-multiply scheme.
            If Roundings.RoundingDecimalsInBoQ < 0 Then
                devidBy = (10 ^ -Roundings.RoundingDecimalsInBoQ).ToString
                RoundTo = "0"
            Else
                devidBy = "1"
                RoundTo = Roundings.RoundingDecimalsInBoQ.ToString
            End If
            ReturnedSql = "ROUND((" & Field & ")/" & devidBy & "," & RoundTo & ") * " & devidBy
        End If
        Return ReturnedSql
    End Function
End Class
End Namespace
