Imports SpreadsheetGear
Imports SpreadsheetGear.Drawing
Imports ColumnInitAttrib=QDAPI.QDParser.ColumnInitAttrib
Imports clsServerConnection=Qdv.ServerConnection
Imports ColumnDefinerServices
Imports CommonApi
Imports Newtonsoft.Json
Imports DocumentFormat.OpenXml.Office2010.Excel
Imports System.Data.SQLite

Namespace QDAPI

Partial Public Class Estimate
    Implements IDisposable

    ''' <summary>
    ''' Recomputes one task, or the whole bill when TaskIndex is empty. Passes repeat until
    ''' overhead, embedded workbooks and sums settle, with a limit of three passes. Rows are then
    ''' marked up to date and the change is reported.
    ''' </summary>
    Sub ComputeTask(ByVal TaskIndex As String,ByVal CalcSellingPricesToo As Boolean,ForcedComputation As Boolean)
        '********************************************************************************************************************
        ' Compute filtered quantities and costs, ore quantities and selling prices
        '
        ' The parameter "TaskIndex" tells what row is to be computed.
        ' If equal to "" it comprehends all rows.
        '
        ' If the parameter "CalcSellingPricesToo" is True, also selling prices are also computed
        '
        ' If the parameter ForcedComputation is TRUE, anyway the computation is executed,
        ' without checking the "DataIsWrong" flag in the queries
        '
        '********************************************************************************************************************
        ReportedEmbeddedFields.Clear()
        Dim CommandWrk As SQLiteCommand = Nothing

        ' Restarted on every call, so it measures only the latest computation.
        stopWatch = Stopwatch.StartNew

        Dim TransactionStartedHere As Boolean = False
        ' The internal transaction is opened only when transactions are automatic and no rollback
        ' info is pending. Only in that case is it committed at the end.
        If Not TransactionsAreManual AndAlso RollBackInfo = "" Then CommitAndStartInternalTransaction("ComputeBoq") : TransactionStartedHere = True

        ' Detail rounding must lie between -1 and 7 decimals inclusive.
        If Roundings.RoundingDecimalsInDetail < -1 Or Roundings.RoundingDecimalsInDetail > 7 Then _
            Throw New QDAPIException(QDAPIException.Err.RoundingError)

        Dim RecalcSellingPricesForAllRows As Boolean = False
        Dim RecalcCostsForAllRows As Boolean = False
        Dim RecalcAllEmbeddedWorkbooks As Boolean = False

        ' A forced computation behaves like a pending full recalculation of costs, selling prices
        ' and embedded workbooks.
        If ForcedComputation Or MustRecalcAllDetailRows Then RecalcCostsForAllRows = True
        If ForcedComputation Or MustRecalcAllDetailRowsSelling Then RecalcSellingPricesForAllRows = True
        If ForcedComputation Or MustRecalcEmbeddedWorkbooks Then RecalcAllEmbeddedWorkbooks = True

        Initialize(False)

        '=========================================================================================================
        'Condition to identify the rows to be computed

        Dim SelectCondition As String = ""
        ' Single quotes are doubled for the SQL literal; for example a task index O'B becomes
        ' 'O''B'.
        If TaskIndex<>"" Then SelectCondition = " AND TaskIndex = '"& TaskIndex.Replace("'", "''") &"'"

        '=========================================================================================================
        If CalculationMode = 3 Then CalcSellingPricesToo = True
        ' Calculation mode 3 has just forced selling prices on. With no full recalculation
        ' pending, only rows flagged wrong are selected: either flag when selling prices are
        ' included, DataIsWrong alone for costs. When every row must be recomputed no flag filter
        ' is added, so the whole task, or the whole bill, is selected.
        If CalcSellingPricesToo And Not RecalcCostsForAllRows And Not RecalcSellingPricesForAllRows Then
            SelectCondition &= " AND (DataIsWrong = 1 OR SellingDataIsWrong = 1)"
        ElseIf Not CalcSellingPricesToo And Not RecalcCostsForAllRows Then
            SelectCondition &= " AND DataIsWrong = 1"
        End If

        'Initialize the holders of embedded and minute workbook changes
        Dim ChangedOverheadVariables As Boolean = False
        Dim ChangedEmbeddedWorkbooks As Boolean = False
        Dim ChangedSums As Boolean = False
        Dim Act As EmbeddedChanges = Nothing

        ' Default kinds are adapted only for whole-bill computations.
        If TaskIndex = "" Then AdaptDefaultKinds("")

        If CalcSellingPricesToo Then
            Select Case CalculationMode
                Case 1, 2, 4
                    OverheadVerifyAndStore(OverheadWorkbook, Nothing, False, False)
                    'It can be that the previous call have opened subcontractor offer containing QDV commands that explicitly recalc the
                    'bill of quantities. Clearly, if the subcontractor offers have been revised we've to renew also the calculation
                    'of minutes and costs (in this moment "RecalcAllDetailRow = True if such commands were executed)
                    If MustRecalcAllDetailRows Then RecalcCostsForAllRows = True : SelectCondition = ""
                    If MustRecalcAllDetailRowsSelling Then RecalcSellingPricesForAllRows = True : SelectCondition = ""

                    AdaptNegativeDurations(True)

                    SetGanttFromMinutes(ForcedComputation)

                    If TaskIndex <> "" Then
                        'Calculate the extra quantity in specified task
                        CalculateEmbeddedWorkbooks(TaskIndex, -1, RecalcAllEmbeddedWorkbooks, False, Nothing)
                    End If

                    ' Up to three passes. Each pass recomputes the rows, then refreshes the
                    ' overhead, the embedded and minute workbooks and the sums of references. It
                    ' stops as soon as none of these reports a change. If values still move after
                    ' the third pass, a cyclic calculation warning is shown and the method goes on
                    ' with the last values instead of throwing.
                    For ColumnRecalculationThrough As Integer = 0 To 2
                        ChangedOverheadVariables = False
                        ChangedEmbeddedWorkbooks = False
                        ChangedSums = False
                        ' The rows of these fixed task indexes are computed before the task rows,
                        ' and in this order, whenever DatabaseOfEstimate or Hat is set.
                        If DatabaseOfEstimate Then _
                            CalcRowsWithSpreadsheet("YYYYYYYYYYYYYYYYYYYYYYYY", -1, CalcMode.Costs, RecalcCostsForAllRows, 0, 0, False, False, 0, False)
                        If Hat Then _
                            CalcRowsWithSpreadsheet("ZZZZZZZZZZZZZZZZZZZZZZZZ", -1, CalcMode.Costs, RecalcCostsForAllRows, 0, 0, False, False, 0, False)
                        CalcRowsWithSpreadsheet(TaskIndex, -1, CalcMode.Costs, RecalcCostsForAllRows, 0, 0, False, False, 0, False)
                        ' If the Gantt data changed from the minutes, the rows are computed once
                        ' more without forcing all rows.
                        If SetGanttFromMinutes(False) Then
                            If Hat Then _
                                CalcRowsWithSpreadsheet("ZZZZZZZZZZZZZZZZZZZZZZZZ", -1, CalcMode.Costs, False, 0, 0, False, False, 0, False)
                            CalcRowsWithSpreadsheet(TaskIndex, -1, CalcMode.Costs, False, 0, 0, False, False, 0, False)
                        End If

                        ' A single task gets one row pass only. Overhead, embedded workbooks and
                        ' sums are not iterated for it; the embedded workbooks of that task were
                        ' computed once before the loop.
                        If TaskIndex <> "" Then Exit For

                        ' Cleared before the overhead and workbook steps so that
                        ' MustRecalcEmbeddedWorkbooks, read again after the exit test, reflects
                        ' only requests raised during this pass.
                        MustRecalcDetailRows = False : MustRecalcEmbeddedWorkbooks = False

                        OverheadLoad(False, ForcedComputation, Nothing)

                        FillWorkBookWithGlobalVariables(OverheadWorkbook)
                        RaiseEvent Progress(ProgressEvents.OverheadReadCoeff, "")
                        ' The exit test relies on ChangedOverheadVariables, which nothing else in
                        ' this loop sets after the reset at the start of the pass.
                        OverheadVerifyAndStore(OverheadWorkbook,Nothing, ChangedOverheadVariables, False)
                        WriteGlobalVars(ChangedOverheadVariables)
                        RaiseEvent Progress(ProgressEvents.CalculateEmbeddedWorkbooks, "")
                        ' Act receives the embedded change that feeds the cyclic warning.
                        If CalculateEmbeddedWorkbooks(TaskIndex, -1, RecalcAllEmbeddedWorkbooks, True, Act) Then ChangedEmbeddedWorkbooks = True
                        If CalculateMinuteWorkbooks(TaskIndex, RecalcAllEmbeddedWorkbooks, True, Act) Then ChangedEmbeddedWorkbooks = True
                        If CalculateSumOfReferences(True) Then ChangedSums = True

                        If Not ChangedOverheadVariables AndAlso Not ChangedEmbeddedWorkbooks AndAlso Not ChangedSums Then Exit For
                        'If embedded workbooks and overhead have changed, the embedded workbooks can change the quantities of
                        'BoQ rows defined by them, and we've to recompute: the costs (in all rows) and the quantities (in the 
                        'single rows defined in the embedded workbooks)
                        RecalcCostsForAllRows = MustRecalcAllDetailRows : RecalcAllEmbeddedWorkbooks = MustRecalcEmbeddedWorkbooks
                        If MustRecalcAllDetailRows Then SelectCondition = ""
                        'If we exit without explicit exit in the for cycle
                        If ColumnRecalculationThrough = 2 Then
                            ' This is reached only when the third pass still reported a change.
                            ' Overhead variables and sums take priority over embedded workbooks in
                            ' the message, because the embedded message needs Act.
                            If ChangedOverheadVariables Or ChangedSums Then
                                'It's possible that the minutes of some rows has descriminatory variables whose dimensions references a column having
                                'as dimension
                                MyMsgBoxForAPI( My.Resources.Resources.CyclicCostCalculation,MsgBoxStyle.Critical,My.Resources.Resources.ErrorSimple, Nothing)
                            ElseIf ChangedEmbeddedWorkbooks Then
                                ' The detailed message is shown only when the changed column is
                                ' one of the minute variable columns. Any other embedded change
                                ' ends the loop with no warning.
                                If VarColsMinutes.ContainsKey(Act.ColumnID) Then
                                    Dim sMsg As String = String.Format(My.Resources.Resources.CyclicCostCalculationEmbedded,vbCrLf, VarColsMinutes(Act.ColumnID).ShownNameCurNoSlash(""), Act.WBS_item, Act.LineNumber, Act.NewValue.ToString, Act.OldValue.ToString)
                                    MyMsgBoxForAPI(sMsg, MsgBoxStyle.Critical,My.Resources.Resources.ErrorSimple, Nothing)
                                End If
                            End If
                        End If
                    Next

                    ' The minute compensation factor goes back to 1 when compensation is off, or
                    ' when the whole bill is computed; in the second case it is recomputed after
                    ' the selling prices. CalcInit must follow every change of the factor, and
                    ' selling rows are then flagged for recalculation. For a single task with
                    ' compensation on, the factor is left as it is.
                    If Not CalculationFlags.GetFlag(clCalculationFlags.FL.CompensateInMinutes) OrElse TaskIndex = "" Then If CompensationFactorMinutes <> 1 Then CompensationFactorMinutes = 1.0 : CalcInit(False, False) : MustRecalcDetailRowsSelling = True
                    If MustRecalcAllDetailRowsSelling Then RecalcSellingPricesForAllRows = True : SelectCondition = ""
                    If DatabaseOfEstimate Then _
                        CalcRowsWithSpreadsheet("YYYYYYYYYYYYYYYYYYYYYYYY", -1, CalcMode.SellingPrices, RecalcSellingPricesForAllRows, 0, 0, False, False, 0, False)
                    If Hat Then _
                        CalcRowsWithSpreadsheet("ZZZZZZZZZZZZZZZZZZZZZZZZ", -1, CalcMode.SellingPrices, RecalcSellingPricesForAllRows, 0, 0, False, False, 0, False)
                    CalcRowsWithSpreadsheet(TaskIndex, -1, CalcMode.SellingPrices, RecalcSellingPricesForAllRows, 0, 0, False, False, 0, False)
                    ' The pending selling flag is cleared only after a whole-bill computation, so
                    ' a single task leaves it set for the next full run.
                    If TaskIndex = "" Then MustRecalcDetailRowsSelling = False
                    ' Group selling prices are built from the row selling prices, so this call
                    ' must come after them.
                    CalcGroupSellingPrices(TaskIndex)

                    If TaskIndex = "" Then
                        ' Applied once only. If the factor computed from the new selling prices
                        ' differs, selling prices are recomputed one more time and are not
                        ' iterated again.
                        Dim NewCompensationFactor As Double = CalculateCompensationFactorForMinutes()
                        If CalculationFlags.GetFlag(clCalculationFlags.FL.CompensateInMinutes) AndAlso CompensationFactorMinutes <> NewCompensationFactor Then
                            CompensationFactorMinutes = NewCompensationFactor
                            CalcInit(False, False)
                            MustRecalcDetailRowsSelling = True
                            If MustRecalcAllDetailRowsSelling Then RecalcSellingPricesForAllRows = True : SelectCondition = ""
                            If DatabaseOfEstimate Then _
                                CalcRowsWithSpreadsheet("YYYYYYYYYYYYYYYYYYYYYYYY", -1, CalcMode.SellingPrices, RecalcSellingPricesForAllRows, 0, 0, False, False, 0, False)
                            If Hat Then _
                                CalcRowsWithSpreadsheet("ZZZZZZZZZZZZZZZZZZZZZZZZ", -1, CalcMode.SellingPrices, RecalcSellingPricesForAllRows, 0, 0, False, False, 0, False)
                            CalcRowsWithSpreadsheet(TaskIndex, -1, CalcMode.SellingPrices, RecalcSellingPricesForAllRows, 0, 0, False, False, 0, False)
                            If TaskIndex = "" Then MustRecalcDetailRowsSelling = False
                            CalcGroupSellingPrices(TaskIndex)
                        End If
                    End If

                Case 3
                    OverheadLoad(False, ForcedComputation, Nothing)
                    RaiseEvent Progress(ProgressEvents.OverheadReadCoeff, "")
                    OverheadVerifyAndStore(OverheadWorkbook, Nothing, False, False)
                    'It can be that the previous call have opened subcontractor offer containing QDV commands that explicitly recalc the
                    'bill of quantities. Clearly, if the subcontractor offers have been revised we've to renew also the calculation
                    'of minutes and costs (in this moment "RecalcAllDetailRow = True if such commands were executed)
                    If MustRecalcAllDetailRows Then RecalcCostsForAllRows = True : SelectCondition = ""
                    If MustRecalcAllDetailRowsSelling Then RecalcSellingPricesForAllRows = True : SelectCondition = ""

                    'If MustRecalcAllDetailRows, the case has been already considered
                    If Not CalculationFlags.GetFlag(clCalculationFlags.FL.CompensateInMinutes) OrElse TaskIndex = "" Then If CompensationFactorMinutes <> 1 Then CompensationFactorMinutes = 1.0 : CalcInit(False, False) : MustRecalcDetailRowsSelling = True
                    'It can be that the previous call have opened subcontractor offer containing QDV commands that explicitly recalc the
                    'bill of quantities. Clearly, if the subcontractor offers have been revised we've to renew also the calculation
                    'of minutes and costs (in this moment "RecalcAllDetailRow = True if such commands were executed)
                    If MustRecalcAllDetailRowsSelling Then RecalcSellingPricesForAllRows = True : SelectCondition = ""
                    AdaptNegativeDurations(True)
                    SetGanttFromMinutes(ForcedComputation)
                    If TaskIndex <> "" Then
                        'Calculate the extra quantity in specified task
                        CalculateEmbeddedWorkbooks(TaskIndex, -1, RecalcAllEmbeddedWorkbooks, False, Nothing)
                    End If

                    'It's clear that calculating costs it can be that either the overhead or some extra quantity must be calculated;
                    'this must be recalculated taking into account that it's possible that calling "CalculateEmbeddedWorkbook" the 
                    'stock unloading is recalculated

                    'It can be that to calculate the costs, some extra quantity must be calculated. This must be recalculated
                    'taking into account that it's possible that calling "CalculateEmbeddedWorkbook" the stock unloading is 
                    'recalculated

                    For ColumnRecalculationThrough As Integer = 0 To 2
                        ChangedOverheadVariables = False
                        ChangedEmbeddedWorkbooks = False
                        ChangedSums = False
                        ' Mode 3 computes costs and selling prices together. The full
                        ' recalculation flag is the OR of both.
                        If DatabaseOfEstimate Then _
                            CalcRowsWithSpreadsheet("YYYYYYYYYYYYYYYYYYYYYYYY", -1, CalcMode.All, RecalcCostsForAllRows Or RecalcSellingPricesForAllRows, 0, 0, False, False, 0, False)
                        If Hat Then _
                            CalcRowsWithSpreadsheet("ZZZZZZZZZZZZZZZZZZZZZZZZ", -1, CalcMode.All, RecalcCostsForAllRows Or RecalcSellingPricesForAllRows, 0, 0, False, False, 0, False)
                        CalcRowsWithSpreadsheet(TaskIndex, -1, CalcMode.All, RecalcCostsForAllRows Or RecalcSellingPricesForAllRows, 0, 0, False, False, 0, False)
                        If SetGanttFromMinutes(False) Then
                            If Hat Then
                                CalcRowsWithSpreadsheet("ZZZZZZZZZZZZZZZZZZZZZZZZ", -1, CalcMode.All, False, 0, 0, False, False, 0, False)
                            End If
                            CalcRowsWithSpreadsheet(TaskIndex, -1, CalcMode.All, False, 0, 0, False, False, 0, False)
                        End If

                        If TaskIndex<>"" Then Exit For

                        ' In mode 3 both detail flags are cleared, because each pass recomputes
                        ' costs and selling prices.
                        MustRecalcDetailRows = False : MustRecalcDetailRowsSelling = False
                        MustRecalcEmbeddedWorkbooks = False

                        OverheadLoad(False, ForcedComputation, Nothing)
                        FillWorkBookWithGlobalVariables(OverheadWorkbook)
                        RaiseEvent Progress(ProgressEvents.OverheadReadCoeff, "")
                        OverheadVerifyAndStore(OverheadWorkbook,Nothing,ChangedOverheadVariables, False)
                        WriteGlobalVars(ChangedOverheadVariables)
                        If CalculateEmbeddedWorkbooks(TaskIndex, -1, RecalcAllEmbeddedWorkbooks, True, Act) Then ChangedEmbeddedWorkbooks = True
                        If CalculateMinuteWorkbooks(TaskIndex, RecalcAllEmbeddedWorkbooks, True, Act) Then ChangedEmbeddedWorkbooks = True
                        If CalculateSumOfReferences(True) Then ChangedSums = True

                        If Not ChangedOverheadVariables AndAlso Not ChangedEmbeddedWorkbooks AndAlso Not ChangedSums Then Exit For
                        'If embedded workbooks and overhead have changed, the embedded workbooks can change the quantities of
                        'BoQ rows defined by them, and we've to recompute: the costs (in all rows) and the quantities (in the 
                        'single rows defined in the embedded workbooks)

                        RecalcCostsForAllRows = MustRecalcAllDetailRows : RecalcAllEmbeddedWorkbooks = MustRecalcEmbeddedWorkbooks
                        If MustRecalcAllDetailRows Then SelectCondition = ""
                        'If we exit without explicit exit in the for cycle
                        If ColumnRecalculationThrough = 2 Then
                            If ChangedOverheadVariables Or ChangedSums Then
                                'It's possible that the minutes of some rows has descriminatory variables whose dimensions references a column having
                                'as dimension
                                MyMsgBoxForAPI( My.Resources.Resources.CyclicCostCalculation,MsgBoxStyle.Critical,My.Resources.Resources.ErrorSimple, Nothing)
                            ElseIf ChangedEmbeddedWorkbooks Then
                                If VarColsMinutes.ContainsKey(Act.ColumnID) Then
                                    Dim sMsg As String = String.Format(My.Resources.Resources.CyclicCostCalculationEmbedded,vbCrLf, VarColsMinutes(Act.ColumnID).ShownNameCurNoSlash(""), Act.WBS_item, Act.LineNumber, Act.NewValue.ToString, Act.OldValue.ToString)
                                    MyMsgBoxForAPI(sMsg, MsgBoxStyle.Critical,My.Resources.Resources.ErrorSimple, Nothing)
                                End If
                            End If
                        End If
                    Next

                    ' Group selling prices come after the loop, once the rows have settled.
                    CalcGroupSellingPrices(TaskIndex)

                    If TaskIndex = "" Then
                        Dim NewCompensationFactor As Double = CalculateCompensationFactorForMinutes()
                        If CalculationFlags.GetFlag(clCalculationFlags.FL.CompensateInMinutes) AndAlso CompensationFactorMinutes <> NewCompensationFactor Then
                            CompensationFactorMinutes = NewCompensationFactor
                            CalcInit(False, False)
                            MustRecalcDetailRowsSelling = True
                            If MustRecalcAllDetailRowsSelling Then RecalcSellingPricesForAllRows = True : SelectCondition = ""
                            If DatabaseOfEstimate Then _
                                CalcRowsWithSpreadsheet("YYYYYYYYYYYYYYYYYYYYYYYY", -1, CalcMode.All, RecalcCostsForAllRows Or RecalcSellingPricesForAllRows, 0, 0, False, False, 0, False)
                            If Hat Then _
                                CalcRowsWithSpreadsheet("ZZZZZZZZZZZZZZZZZZZZZZZZ", -1, CalcMode.All, RecalcCostsForAllRows Or RecalcSellingPricesForAllRows, 0, 0, False, False, 0, False)
                            CalcRowsWithSpreadsheet(TaskIndex, -1, CalcMode.All, RecalcCostsForAllRows Or RecalcSellingPricesForAllRows, 0, 0, False, False, 0, False)
                            ' The condition is always true here, since this block runs only for
                            ' the whole bill.
                            If TaskIndex = "" Then MustRecalcDetailRows = False : MustRecalcDetailRowsSelling = False
                            CalcGroupSellingPrices(TaskIndex)
                        End If
                    End If
                ' Any other calculation mode skips the row phase. Sums, row 0, the BoQ update and
                ' the flag reset still run.
                Case Else
            End Select
        Else
            Select Case CalculationMode
                Case 1, 2, 4
                    OverheadVerifyAndStore(OverheadWorkbook, Nothing, False, False)
                    'It can be that the previous call have opened subcontractor offer containing QDV commands that explicitly recalc the
                    'bill of quantities. Clearly, if the subcontractor offers have been revised we've to renew also the calculation
                    'of minutes and costs (in this moment "RecalcAllDetailRow = True if such commands were executed)
                    If MustRecalcAllDetailRows Then RecalcCostsForAllRows = True : SelectCondition = ""
                    If MustRecalcAllDetailRowsSelling Then RecalcSellingPricesForAllRows = True : SelectCondition = ""
                    SetGanttFromMinutes(ForcedComputation)
                    If TaskIndex <> "" Then
                        'Calculate the extra quantity in specified task
                        CalculateEmbeddedWorkbooks(TaskIndex, -1, RecalcAllEmbeddedWorkbooks, False, Nothing)
                    End If

                    For ColumnRecalculationThrough As Integer = 0 To 2
                        ChangedOverheadVariables = False
                        ChangedEmbeddedWorkbooks = False
                        ChangedSums = False
                        If DatabaseOfEstimate Then _
                            CalcRowsWithSpreadsheet("YYYYYYYYYYYYYYYYYYYYYYYY", -1, CalcMode.Costs, RecalcCostsForAllRows, 0, 0, False, False, 0, False)
                        If Hat Then _
                            CalcRowsWithSpreadsheet("ZZZZZZZZZZZZZZZZZZZZZZZZ", -1, CalcMode.Costs, RecalcCostsForAllRows, 0, 0, False, False, 0, False)
                        CalcRowsWithSpreadsheet(TaskIndex, -1, CalcMode.Costs, RecalcCostsForAllRows, 0, 0, False, False, 0, False)
                        If SetGanttFromMinutes(False) Then
                            If Hat Then _
                                CalcRowsWithSpreadsheet("ZZZZZZZZZZZZZZZZZZZZZZZZ", -1, CalcMode.Costs, False, 0, 0, False, False, 0, False)
                            CalcRowsWithSpreadsheet(TaskIndex, -1, CalcMode.Costs, False, 0, 0, False, False, 0, False)
                        End If

                        If TaskIndex <> "" Then Exit For
                        MustRecalcDetailRows = False : MustRecalcEmbeddedWorkbooks = False

                        ' On the costs-only path the overhead is reloaded only when it is due and
                        ' something reads cost factors or global variables. Otherwise
                        ' ChangedOverheadVariables stays False.
                        If MustReloadOverheadCosts Then
                            If HasCostFactors OrElse RowQueriesForCosts.IsUsingGlobalVars OrElse EmbeddedWorkbooksWithGlobalVariables Then
                                OverheadLoad(False, ForcedComputation, Nothing)
                                FillWorkBookWithGlobalVariables(OverheadWorkbook)
                                RaiseEvent Progress(ProgressEvents.OverheadReadCoeff, "")
                                OverheadVerifyAndStore(OverheadWorkbook,Nothing,ChangedOverheadVariables, False)
                                WriteGlobalVars(ChangedOverheadVariables)
                            End If
                        End If

                        If CalculateEmbeddedWorkbooks(TaskIndex, -1, RecalcAllEmbeddedWorkbooks, True, Act) Then ChangedEmbeddedWorkbooks = True
                        If CalculateMinuteWorkbooks(TaskIndex, RecalcAllEmbeddedWorkbooks, True, Act) Then ChangedEmbeddedWorkbooks = True
                        If CalculateSumOfReferences(True) Then ChangedSums = True

                        If Not ChangedOverheadVariables AndAlso Not ChangedEmbeddedWorkbooks AndAlso Not ChangedSums Then Exit For
                        'If embedded workbooks and overhead have changed, the embedded workbooks can change the quantities of
                        'BoQ rows defined by them, and we've to recompute: the costs (in all rows) and the quantities (in the 
                        'single rows defined in the embedded workbooks)

                        RecalcCostsForAllRows = MustRecalcAllDetailRows : RecalcAllEmbeddedWorkbooks = MustRecalcEmbeddedWorkbooks
                        If MustRecalcAllDetailRows Then SelectCondition = ""
                        'If we exit without explicit exit in the for cycle
                        If ColumnRecalculationThrough = 2 Then
                            If ChangedOverheadVariables Or ChangedSums Then
                                'It's possible that the minutes of some rows has descriminatory variables whose dimensions references a column having
                                'as dimension
                                MyMsgBoxForAPI( My.Resources.Resources.CyclicCostCalculation,MsgBoxStyle.Critical,My.Resources.Resources.ErrorSimple, Nothing)
                            ElseIf ChangedEmbeddedWorkbooks Then
                                If VarColsMinutes.ContainsKey(Act.ColumnID) Then
                                    Dim sMsg As String = String.Format(My.Resources.Resources.CyclicCostCalculationEmbedded,vbCrLf, VarColsMinutes(Act.ColumnID).ShownNameCurNoSlash(""), Act.WBS_item, Act.LineNumber, Act.NewValue.ToString, Act.OldValue.ToString)
                                    MyMsgBoxForAPI(sMsg, MsgBoxStyle.Critical,My.Resources.Resources.ErrorSimple, Nothing)
                                End If
                            End If
                        End If
                    Next
                ' Same as above: other calculation modes compute no rows.
                Case Else
            End Select
        End If

        ' The sums include selling price fields only when selling prices were computed.
        Dim SumQueries As SumQueries = SumQueriesForCosts
        If CalcSellingPricesToo Then SumQueries = SumQueriesForAll

        CalculateSums(SumQueries, SelectCondition)

        ' Row 0 is computed only when its queries define fields, and only after the sums it
        ' depends on.
        If RowQueriesForRow0.AllFields.Count>0 Then
            'Calculate the row 0 (the sum of the whole bill)
            CalcRowsWithSpreadsheet(TaskIndex, 0, CalcMode.Row0, RecalcCostsForAllRows Or RecalcSellingPricesForAllRows, 0, 0, False, False, 0, False)
        End If

        ' An empty SelectCondition means a full recalculation took place. The BoQ is then updated
        ' without a flag filter, limited to the task when one is given.
        Dim SelectConditionForBoQ As String=""
        If TaskIndex<>"" Then SelectConditionForBoQ = " AND TaskIndex = '"& TaskIndex.Replace("'", "''") &"'"
        'Condition to identify the rows to be computed
        If (Not MustRecalcAllBoQRows) AndAlso SelectCondition<>"" Then
            If CalcSellingPricesToo Then
                SelectConditionForBoQ &= " AND (DataIsWrong = 1 OR SellingDataIsWrong = 1)"
            Else
                SelectConditionForBoQ &= " AND DataIsWrong = 1"
            End If
        End If
        Call UpdateBoQWithMinuteInfo(CalcSellingPricesToo, SelectConditionForBoQ)

        ' Rows are marked up to date only when the last pass left the overhead variables
        ' unchanged. Otherwise they stay flagged, so the next call with flags selects them again.
        ' The reset touches only row 0 of the current progress statement and only the rows
        ' SelectCondition picked; an empty condition clears all of them.
        If Not ChangedOverheadVariables Then
            If CalcSellingPricesToo
                CommandWrk = New SQLiteCommand("Update Minutes set DataIsWrong = 0, SellingDataIsWrong = 0 WHERE ProgressStatementItBelongs = " & TheCurrentProgressStatement &" AND LineNumber = 0" & SelectCondition, EstimateConnection)
            Else
                CommandWrk = New SQLiteCommand("Update Minutes set DataIsWrong = 0 WHERE ProgressStatementItBelongs = " & TheCurrentProgressStatement &" AND LineNumber = 0" & SelectCondition, EstimateConnection)
            End If
            Try
                CommandWrk.ExecuteNonQuery()
            Finally
                CommandWrk.Dispose
            End Try
        End If

        ' The committed work includes the flag reset above.
        If TransactionStartedHere Then CommitAndStartInternalTransaction("")
        ' A task index starting with "001" also triggers ComputeBoQOnly and a change event for
        ' that task. Any other index, including the empty one for the whole bill, reports
        ' undefined data.
        If TaskIndex.StartsWith("001") Then
            ComputeBoQOnly(False, False, TaskIndex, False)
            RaiseDbaseChangedEvent(WhatIsChanged.TaskData, TaskIndex,0)
        Else
            RaiseDbaseChangedEvent(WhatIsChanged.UndefinedData, "",0)
        End If
    End Sub

End Class

End Namespace
