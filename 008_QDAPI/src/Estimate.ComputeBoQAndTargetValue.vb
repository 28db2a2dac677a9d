' Runs the full estimate computation and, when asked, adjusts one marked minute line so that the
' top BoQ total meets TargetValue. ComputeBoQ opens an internal transaction if needed and checks
' the rounding ranges. It then calls CompensateTargetValue twice: first to undo an earlier
' compensation, and again after tasks, kinds and BoQ rows are computed. That compensation pass
' keeps its result in the CompensationTask, CompensationLineNumber, CompensationRowID and
' _CompensationValue fields. The remaining routines clear the target marker, rebuild group set
' quantities, delete and renumber lines without selling price, and fill empty kind IDs with column
' defaults.
Imports LorsaTro.Data.QDBConstants
Imports LorsaTro.Data.QDTConstants
Imports LorsaTro.Common
Imports LorsaTro.Common.GeneralConstants
Imports LorsaTro.Common.ApplicationConstants
Imports LorsaTro.Common.Properties
Imports SpreadsheetGear
Imports SpreadsheetGear.Advanced.Cells
Imports System.Data.SQLite
Imports System.Math
Imports System.Text
Imports System.IO.Compression
Imports System.Linq
Imports System.Collections.Generic

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

#Region "Structures for Overheads, Roundings, e.a...."


#End Region


#Region "Public Functions"

    ''' <summary>
    ''' Returns the dictionary built by CheckKindIDsAndCurrencies. The compensation passes run only
    ''' when CalcSellingPricesToo is set: a reset pass before the task computation and a set pass at
    ''' the end. A null Errordata is replaced, so callers may pass Nothing.
    ''' </summary>
    Public Function ComputeBoQ(CalcSellingPricesToo As Boolean, ForceComputation As Boolean, CalcCallOfContractsToo As Boolean, CompensateForcedAmounts As Boolean, Errordata As OverheadErrorData, Optional ReturnDatatable As DataTable = Nothing) As Dictionary(Of String, List(Of String))
        If Errordata Is Nothing Then Errordata = New OverheadErrorData
        If CalcSellingPricesToo Then MessagesBrought.Clear()
        GanttTaskIds = Nothing
        Dim Overhead As Dictionary(Of String, List(Of String)) = Nothing
        Dim RollBackSet As Boolean = False
        ' An internal transaction is opened only when transactions are automatic and no rollback
        ' info is pending. RollBackSet makes sure the commit at the end closes only the
        ' transaction opened here.
        If TransactionsAreManual = False Then
            If RollBackInfo = "" Then
                CommitAndStartInternalTransaction("ComputeBoq")
                RollBackSet = True
            End If
        End If
        ' Allowed ranges are -1..8 decimals in detail and -6..4 in the BoQ. Both are checked
        ' before Initialize or any computation touches data.
        If Roundings.RoundingDecimalsInDetail < -1 Or Roundings.RoundingDecimalsInDetail > 8 Then Throw New QDAPIException(30098)
        If Roundings.RoundingDecimalsInBoQ < -6 Or Roundings.RoundingDecimalsInBoQ > 4 Then Throw New QDAPIException(30099)
        Initialize(False)

        stopWatch = System.Diagnostics.Stopwatch.StartNew()

        ' Reset pass: with False, any forced price that an earlier compensation wrote on the
        ' marked line is cleared. Tasks are therefore computed from uncompensated prices, and the
        ' later set pass does not stack on an old compensation.
        If CalcSellingPricesToo Then CompensateTargetValue(False, Errordata)

        If ForceComputation Then RecalcInternalQuantities(True, "", True)

        EnsureNegotiationAndEfficiencyCoefficients()

        'Voor alle rijen die taak bevatten, de Lineprice berekenen
        'Onderaan Aantal = 1 maken. Anders, of RecalcInternalQuantities ook aanroepen, of vanalles verminken
        RaiseEvent Progress(ProgressEvents.ComputeRows, "")

        ' An empty task index is passed here, whereas CompensateTargetValue passes one task index
        ' to recompute only the compensated task.
        ComputeTask("", CalcSellingPricesToo, ForceComputation)

        Overhead = CheckKindIDsAndCurrencies(ForceComputation, "", CheckKinds.KindsCurrenciesAndReferences, Nothing, ReturnDatatable)

        RaiseEvent Progress(ProgressEvents.ComputeBoQ, "")
        ' Compensation in the WBS is requested only when both the argument and the CompensateInWBS
        ' calculation flag are set.
        ComputeBoQOnly(CalcSellingPricesToo, CalcCallOfContractsToo, "", CompensateForcedAmounts And CalculationFlags.GetFlag(clCalculationFlags.FL.CompensateInWBS))

        ' BoQ branch rows are recalculated first because the set pass reads the forced total of
        ' the top BoQ row (BoQPosOnScreen = 1) to compute the gap to TargetValue.
        If CalcSellingPricesToo = True Then
            RecalcBoQBranchRows(CalcSellingPricesToo, False)
            RaiseEvent Progress(ProgressEvents.ComputeCompensateTargetRow, "")
            CompensateTargetValue(True, Errordata)
        End If

        If RollBackSet Then CommitAndStartInternalTransaction("")
        RaiseDbaseChangedEvent(WhatIsChanged.UndefinedData, "", 0)
        Return Overhead
    End Function

#End Region

#Region "Procedures to Compensate the TargetValue"

    ''' <summary>
    ''' Maps BOQHexIndex to RowID for visible minute rows of the current progress statement whose
    ''' index starts with '001' and is exactly 24 characters. The first RowID read for a duplicate
    ''' index is kept, and the dictionary is empty when nothing matches.
    ''' </summary>
    Public Function GetAllMinuteIndexes() As Dictionary(Of String, Long)
        Dim reader = GetReader("Select RowID, BOQHexIndex FROM BoQ WHERE ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND BOQIsAMinute = 1 AND BOQPosOnScreen > 0 AND BOQHexIndex LIKE '001%'")
        Dim AllIndexes As New Dictionary(Of String, Long)
        If reader.HasRows Then
            Do While reader.Read
                Dim Index As String = reader.GetString(reader.GetOrdinal("BOQHexIndex"))
                If Index.Length = 24 Then
                    If AllIndexes.ContainsKey(Index) = False Then
                        Dim RowID As Long = reader.GetInt64(reader.GetOrdinal("RowID"))
                        AllIndexes.Add(Index, RowID)
                    End If
                End If
            Loop
        End If
        reader.Close()

        Return AllIndexes
    End Function

    ''' <summary>
    ''' SetOrReset True computes and writes a compensation, and False only removes one. A marked
    ''' line is a minute row whose FreeField has 'X' at position 12, the marker ResetTargetRow
    ''' clears. Every refusal leaves an error number in errordata and returns without writing a
    ''' compensation.
    ''' </summary>
    Private Sub CompensateTargetValue(SetOrReset As Boolean, errordata As OverheadErrorData)


        ' Overhead sheets flagged by "CUSTOM COLUMNS" in IV2 are reloaded only on the set pass.
        ' BeginUpdate/EndUpdate sit in Try/Finally so the workbook set is released even when
        ' loading throws.
        If SetOrReset = True And TargetHandling = True Then
            For Each sheet As IWorksheet In OverheadWorkbook.Worksheets

                If sheet.Cells("IV2").Text = "CUSTOM COLUMNS" Then
                    Try
                        DirectCast(sheet, ISheet).WorkbookSet.BeginUpdate()
                        LoadOverheadSheet(sheet, True, Nothing)
                    Finally
                        DirectCast(sheet, ISheet).WorkbookSet.EndUpdate()
                    End Try
                End If
            Next
        End If

        OverheadVerifySummary(Nothing)

        ' The shared fields are cleared up front, so an early exit (for example, no marked line)
        ' leaves no compensation target behind.
        CompensationTask = ""
        CompensationLineNumber = 0
        CompensationRowID = -1
        _CompensationValue = 0.0
        'Doe een verificatieronde...
        'Als SetOrReset True: Vul TargetValue, Dim Da, Ds #Dim als zo'n da er nog niet is
        Dim cmd As New SQLiteCommand("Select TaskIndex, LineNumber, CalculatedSellingPricePerUnit, Quantity, BOQInternalQuantity, m.RowID, Count(*) As Cnt from Boq b Inner Join Minutes m On m.TaskIndex = b.BoQLinkedToParent WHERE b.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " And m.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " And substr(Freefield, 12, 1) = 'X' GROUP BY m.RowID", EstimateConnection)
        ' The query groups per minute RowID. Cnt is the number of BoQ rows linked to that minute's
        ' task, and is used below to reject tasks shared by several BoQ rows.
        Dim da As New SQLiteDataAdapter(cmd)
        Dim dt As New DataTable
        da.Fill(dt)
        Dim OriginalCompensationValue As Double = 0.0
        Dim TheCalculatedSellingPrice As Double = 0.0
        Dim TheQuantity As Double = 0.0
        Dim TheBoQInternalQuantity As Double = 0.0
        Dim CountTargetRows As Integer = 0
        ' With 0 marked lines nothing is done. With exactly one, its data is kept, and without
        ' target handling the marker and forced price are cleared. With several lines and no
        ' target handling, nothing below runs because the whole block needs TargetHandling.
        Select Case dt.Rows.Count 'Correspondeert met aantal rijen!
            Case 0
                Exit Sub
            Case 1
                CompensationTask = dt.Rows(0)("Taskindex")
                CompensationLineNumber = dt.Rows(0)("LineNumber")
                CompensationRowID = dt.Rows(0)("RowID")
                TheCalculatedSellingPrice = dt.Rows(0)("CalculatedSellingPricePerUnit")
                TheQuantity = dt.Rows(0)("Quantity")
                TheBoQInternalQuantity = dt.Rows(0)("BOQInternalQuantity")

                CountTargetRows = dt.Rows(0)("Cnt")
                If TargetHandling = False Then
                    ResetTargetRow(False)
                End If
            Case Else
                If TargetHandling = True Then
                    errordata.ErrNumber = OverheadErrorNumber.CompensateMultipleRows
                    Exit Sub
                End If
        End Select

        If TargetHandling = True Then
            ' The BoQ must be rounded at least as finely as the detail. For example, 2 BoQ
            ' decimals against 4 detail decimals is refused and the forced price is removed.
            If Roundings.RoundingDecimalsInBoQ < Roundings.RoundingDecimalsInDetail Then
                ResetForcedPriceFromTargetRow(CompensationTask, CompensationLineNumber)
                CompensationTask = ""
                errordata.ErrNumber = OverheadErrorNumber.CompensateRoundings
                Exit Sub
            End If

            ' A task linked to more than one BoQ row would shift several BoQ totals at once, so
            ' compensation is refused.
            If CountTargetRows > 1 Then
                ResetForcedPriceFromTargetRow(CompensationTask, CompensationLineNumber)
                CompensationTask = ""
                errordata.ErrNumber = OverheadErrorNumber.CompensateOnLinkedTask
                Exit Sub
            End If

            ' Both quantities must be exactly 1, so that the compensation added to the per-unit
            ' price passes one-to-one into the line and BoQ totals.
            If TheQuantity <> 1.0 Then
                ResetForcedPriceFromTargetRow(CompensationTask, CompensationLineNumber)
                CompensationTask = ""
                errordata.ErrNumber = OverheadErrorNumber.CompensateQuantityNot1
                errordata.Quantity = TheQuantity
                Exit Sub
            End If

            If TheBoQInternalQuantity <> 1.0 Then
                ResetForcedPriceFromTargetRow(CompensationTask, CompensationLineNumber)
                CompensationTask = ""
                errordata.ErrNumber = OverheadErrorNumber.CompensateBoQQuantityNot1
                errordata.Quantity = TheBoQInternalQuantity
                Exit Sub
            End If

            If SetOrReset = True Then
                'See if there is a compensation (through forcing price) on BOQ TotalSellingPrice
                cmd.CommandText = "Select BoQForcedSellingTotalPrice From BoQ Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND BoQPosOnScreen = 1"
                ' Current forced total of the top BoQ row. The compensation is the difference
                ' between TargetValue and this figure.
                Dim _sampleBoQForcedSellingTotalPrice As Double = CType(cmd.ExecuteScalar, Double)


                'Get the Value for Compensation.
                Dim _BoQForcedSellingTotalPrice As Double

                ' The adapter was built on cmd, so changing cmd.CommandText makes the next da.Fill
                ' run this query instead of the first one. If no BoQ row matches,
                ' _BoQForcedSellingTotalPrice stays 0.
                cmd.CommandText = "Select BoQForcedSellingTotalPrice, BoQIsAnOption, BoQByTotal, BOQForcedMode From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQHexIndex = '" & CompensationTask.Replace("'", "''") & "'"
                dt = New DataTable
                da.Fill(dt)
                If dt.Rows.Count = 1 Then
                    Dim rowBoq As DataRow = dt.Rows(0)
                    If rowBoq("BoQIsAnOption") <> 0 Then
                        CompensationTask = ""
                        errordata.ErrNumber = OverheadErrorNumber.CompensateOnOption
                        Exit Sub
                    End If

                    If rowBoq("BOQForcedMode") <> 0 Then
                        CompensationTask = ""
                        errordata.ErrNumber = OverheadErrorNumber.CompensateOnForced
                        Exit Sub
                    End If

                    _BoQForcedSellingTotalPrice = rowBoq("BoQForcedSellingTotalPrice")
                End If

                If IsNumeric(_sampleBoQForcedSellingTotalPrice) Then
                    ' Example: TargetValue 10000 against a top total of 9800 gives 200. With a
                    ' calculated price of 1000 per unit, the new price is 1200. The stored
                    ' _CompensationValue is rounded to BoQ decimals, but the unrounded amount is
                    ' used for the new price.
                    Dim _compensation As Double = TargetValue - _sampleBoQForcedSellingTotalPrice
                    _CompensationValue = RoundNumber(_compensation, Roundings.RoundingDecimalsInBoQ)


                    Dim _newsellingprice As Double = TheCalculatedSellingPrice + _compensation

                    ' The new price must stay between half and one and a half times the calculated
                    ' price. With a price of 1000 the range is 500..1500. With a calculated price
                    ' of 0, any nonzero compensation is rejected.
                    If _newsellingprice > TheCalculatedSellingPrice * 1.5 Or _newsellingprice < (TheCalculatedSellingPrice / 2.0) Then
                        errordata.ErrNumber = OverheadErrorNumber.CompensateOutsideRange
                        errordata.CalculatedSellingPrice = TheCalculatedSellingPrice
                        errordata.Compensation = Math.Abs(_compensation)
                        _CompensationValue = 0.0
                        Exit Sub
                    End If


                    If CompensationValue <> 0.0 Then 'Deze test is om ooit vastgezette compensaties weg te laten (het zou dan toch exact hetzelfde bedrag zijn).
                        ' The forced per-unit price and its take flag are written on the marked
                        ' minute line. Only that task is then recomputed with selling prices.
                        Dim aValues As New Dictionary(Of String, Object)
                        aValues.Add("ForcedSellingPricePerUnit", _newsellingprice)
                        aValues.Add("TakeForcedSellingPrice", 1)
                        WriteRowInfo(aValues, CompensationTask, CompensationLineNumber, False, True, False, False, False, False, False, False)
                        ComputeTask(CompensationTask, True, False)


                        ' The BoQ row's forced total and per-unit price get the same value, which
                        ' holds because its quantity is 1. For example, a previous forced total of
                        ' 1000 plus 200 gives 1200, rounded to BoQ decimals.
                        cmd.CommandText = "Update BoQ Set BoQForcedSellingTotalPrice = @NewForced, BoQForcedSellingPricePerUnit = @NewForced Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQHexIndex = '" & CompensationTask.Replace("'", "''") & "'"
                        AddParameter2Cmd(cmd, "@NewForced", DbType.Double, 8, RoundNumber(_BoQForcedSellingTotalPrice + _compensation, Roundings.RoundingDecimalsInBoQ))
                        cmd.ExecuteNonQuery()

                        ' The coefficient is rederived as forced price over price, and the
                        ' BOQPricePerUnit <> 0 condition avoids division by zero.
                        SQLiteExecNonQuery("UPDATE BoQ SET BOQCoeff = BOQForcedSellingPricePerUnit / BOQPricePerUnit WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND BOQPricePerUnit <> 0 AND BoQHexIndex = '" & CompensationTask.Replace("'", "''") & "'", cmd)
                        ' Leaving here after a successful write keeps the reset branch below from
                        ' undoing it.
                        Exit Sub
                    End If
                End If
            Else
                ' Reset pass: clears the forced price written by an earlier compensation on the
                ' marked line.
                ResetForcedPriceFromTargetRow(CompensationTask, CompensationLineNumber)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Works on the CompensationTask field and the given line number. It writes nothing if the task
    ''' is empty or the line is 0, but _CompensationValue is zeroed in every case.
    ''' </summary>
    Private Sub ResetForcedPriceFromTargetRow(CompendationTask As String, CompensationLineNumber As Integer)
        If CompensationTask <> "" AndAlso CompensationLineNumber <> 0 Then
            Dim aValues As New Dictionary(Of String, Object)
            aValues.Add("ForcedSellingPricePerUnit", 0)
            aValues.Add("TakeForcedSellingPrice", 0)
            aValues.Add("CurrencyOfForcedPrice", "")
            WriteRowInfo(aValues, CompensationTask, CompensationLineNumber, False, True, False, False, False, False, False, False)


        End If
        _CompensationValue = 0.0
    End Sub

#End Region

#Region "Some exotic Subs..."

    'Reset voor TargetRow...
    Public Sub ResetTargetRow(KeepForcedPrice As Boolean)
        ' The FreeField rewrite keeps characters 1-11 and 13 onward, and puts a space at position
        ' 12 to drop the 'X' marker.
        Dim cmd As New SQLiteCommand("", EstimateConnection)
        ' KeepForcedPrice True clears only the marker. Note that the change event is raised here,
        ' before the update runs.
        If KeepForcedPrice = True Then
            cmd.CommandText = "Update Minutes Set FreeField = substr(freefield,1,11) || ' ' || substr(freefield,13) Where ProgressStatementItBelongs = " & ProgressStatement & " AND substr(Freefield,12,1) = 'X'"
            RaiseDbaseChangedEvent(WhatIsChanged.UndefinedData, "", 0)
        Else
            ' This variant also clears the forced price and flags the line for recalculation.
            ' EmbeddedExcelNeedsCalc becomes 1 only for lines that actually have embedded Excel.
            cmd.CommandText = "Update Minutes Set FreeField = substr(freefield,1,11) || ' ' || substr(freefield,13), ForcedSellingPricePerUnit = 0, TakeForcedSellingPrice = 0, SellingDataIsWrong = 1, DataIsWrong = 1, EmbeddedExcelNeedsCalc = CASE WHEN EmbeddedExcel is Null THEN 0 ELSE 1 END Where ProgressStatementItBelongs = " & ProgressStatement & " AND substr(Freefield,12,1) = 'X'"
        End If

        cmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Rebuilds set structure from group headers. Lines with IsGroupHeader 1 act as headers, and
    ''' lines with 2 that follow in the same task get QuantityPerUnit relative to the header
    ''' quantity. SetDepth then takes the IsGroupHeader value.
    ''' </summary>
    Public Sub ClearSetsAndMakeGroupsSets(DoNotAlterExistingSets As Boolean)
        Dim cmd As New SQLiteCommand("", EstimateConnection)
        ' Unless existing sets are kept, every line's SetDepth is reset to 0, so the next update
        ' zeroes QuantityPerUnit for all of them.
        If DoNotAlterExistingSets = False Then
            cmd.CommandText = "Update Minutes Set SetDepth = 0, SellingDataIsWrong = 1, DataIsWrong = 1 Where ProgressStatementItBelongs = " & ProgressStatement & " AND SetDepth <> 0 AND LineNumber > 0"
            cmd.ExecuteNonQuery()
        End If

        cmd.CommandText = "Update Minutes Set QuantityPerUnit = 0, SellingDataIsWrong = 1, DataIsWrong = 1 Where ProgressStatementItBelongs = " & ProgressStatement & " AND SetDepth = 0 AND LineNumber > 0"
        cmd.ExecuteNonQuery()

        Dim CommandList As New List(Of String)

        ' Ordering by TaskIndex and LineNumber puts each header before the members that follow it.
        ' Lines at 10000 and above are left out.
        cmd.CommandText = "SELECT TaskIndex, LineNumber, IsGroupHeader, Quantity FROM Minutes WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND LineNumber > 0 AND LineNumber < 10000 AND IsGroupHeader > 0 ORDER BY TaskIndex, LineNumber"
        Dim da As New SQLiteDataAdapter(cmd)
        Dim dt As New DataTable
        da.Fill(dt)
        Dim GroupQuant As Double = 0.0
        Dim TaskIndex As String
        Dim LineNumber As Integer
        Dim IsGroup As Integer
        Dim Quantity As Double
        For Each row As DataRow In dt.Rows
            TaskIndex = row(0)
            LineNumber = row(1)
            IsGroup = row(2)
            Quantity = row(3)
            If IsGroup = 1 Then
                GroupQuant = Quantity
                ' A header quantity of 0 is stored as 1 and used as 1, so members never divide by
                ' zero.
                If GroupQuant = 0.0 Then
                    CommandList.Add("UPDATE Minutes SET Quantity = 1, SellingDataIsWrong = 1, DataIsWrong = 1 WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND TaskIndex = '" & TaskIndex.Replace("'", "''") & "' AND LineNumber = " & LineNumber.ToString)
                    GroupQuant = 1.0
                End If
            ElseIf IsGroup = 2 Then
                Dim QperU As String = "0"
                If GroupQuant <> 0 Then
                    ' Example: header quantity 4 and member quantity 10 give 2.5. The locale
                    ' decimal separator is replaced by '.' so the value can be inlined in SQL.
                    QperU = Format(Quantity / GroupQuant, "0.00000000000000")
                    QperU = QperU.Replace(DecimalSeparator, ".")
                End If
                CommandList.Add("UPDATE Minutes SET QuantityPerUnit = " & QperU & ", SellingDataIsWrong = 1, DataIsWrong = 1 WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND TaskIndex = '" & TaskIndex.Replace("'", "''") & "' AND LineNumber = " & LineNumber.ToString)
            End If
        Next

        ' All updates are gathered first and run only after the read is finished and the table
        ' disposed.
        dt.Dispose()
        da.Dispose()

        For Each _command As String In CommandList
            SQLiteExecNonQuery(_command, cmd)
        Next
        ' SetDepth is set from IsGroupHeader only after the quantities are written, and then every
        ' line is flagged for recalculation.
        cmd.CommandText = "Update Minutes Set SetDepth = IsGroupHeader, SellingDataIsWrong = 1, DataIsWrong = 1 Where ProgressStatementItBelongs = " & ProgressStatement & " AND IsGroupHeader <> 0 AND LineNumber > 0"
        cmd.ExecuteNonQuery()

        SetDataIsWrongFlags("", True, 1, True, False, Nothing)
        mustrecord = True
    End Sub

    ''' <summary>
    ''' Deletes lines (LineNumber &gt; 0) with zero selling price and no active forced price. It
    ''' then closes the gaps in line numbers per task and recreates default rows for every task
    ''' linked from a minute BoQ row.
    ''' </summary>
    Public Sub RemoveAllRowsHavingNoSellingPrice()
        Dim cmd As New SQLiteCommand("", EstimateConnection)
        cmd.CommandText = "Delete from Minutes Where ProgressStatementItBelongs = " & ProgressStatement & " AND (LineSellingPricePerUnit = 0 AND (ForcedSellingPricePerUnit = 0 OR TakeForcedSellingPrice = 0)) AND LineNumber > 0"
        cmd.ExecuteNonQuery()

        Dim CommandList As New List(Of String)
        cmd.CommandText = "SELECT TaskIndex, LineNumber FROM Minutes WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND LineNumber > 0 AND LineNumber < 10000 ORDER BY TaskIndex, LineNumber"
        Dim da As New SQLiteDataAdapter(cmd)
        Dim dt As New DataTable
        da.Fill(dt)

        Dim Cnt As Integer = 1
        Dim aTaskIndex As String = "~"
        For Each row As DataRow In dt.Rows
            Dim TaskIndex As String = row(0)
            Dim LineNumber As Integer = row(1)
            If aTaskIndex <> TaskIndex Then Cnt = 1
            aTaskIndex = TaskIndex
            If Cnt <> LineNumber Then
                CommandList.Add("UPDATE Minutes SET LineNumber = " & Cnt.ToString & ", SellingDataIsWrong = 1, DataIsWrong = 1 WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND TaskIndex = '" & aTaskIndex.Replace("'", "''") & "' AND LineNumber = " & LineNumber.ToString)
            End If
            Cnt += 1
        Next

        dt.Dispose()
        da.Dispose()

        For Each _command As String In CommandList
            SQLiteExecNonQuery(_command, cmd)
        Next


        ' CheckAndCreateDefaultRows runs on every task linked from a minute BoQ row, after the
        ' deletions and renumbering above.
        cmd.CommandText = "Select BOQLinkedToParent From BOQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQIsAMinute = 1"

        da = New SQLiteDataAdapter(cmd)
        Dim dtAllTaskIndexes As New DataTable
        da.Fill(dtAllTaskIndexes)
        For Each row As DataRow In dtAllTaskIndexes.Rows
            CheckAndCreateDefaultRows(row(0))
        Next

        SetDataIsWrongFlags("", True, 1, True, False, Nothing)
        mustrecord = True
    End Sub

    ''' <summary>
    ''' For each minutes column that has a set of fields, a default text and no formula, empty
    ''' material, time, planner kind IDs or curves are filled with that default. Only lines with
    ''' nonzero cost, time or instruction are affected. An empty SetOfField covers all sets.
    ''' </summary>
    Private Sub AdaptDefaultKinds(Optional SetOfField As String = "")
        Dim wherestat As String
        For Each Col As ColumnDefiner In VarColsMinutes.Values
            If Col.SetOfFields <> "" And Col.HardColumnName = "MaterialKindID" And Col.DefaultValueTextField <> "" And Col.ColumnXLFormula = "" Then
                If SetOfField = "" Or SetOfField = Col.SetOfFields Then
                    wherestat = "RowID IN (Select m.RowID from Minutes m Inner Join DataMinutesMT d On m.RowID = d.IDInMinutes Where SetOfFields = '" & Col.SetOfFields.Replace("'", "''") & "' AND MaterialKindID = '' AND CostperUnitMT <> 0 AND ProgressStatementItBelongs = " & TheCurrentProgressStatement & ")"
                    ' The flags are set before the update, because once the kind ID is filled this
                    ' where clause no longer matches those lines.
                    SetDataIsWrongFlags(wherestat, True, 1, False, False, Nothing)
                    Dim cmd As New SQLiteCommand("Update DataMinutesMT Set MaterialKindID = '" & Col.DefaultValueTextField.Replace("'", "''") & "' Where RowID IN (Select d.RowID from Minutes m Inner Join DataMinutesMT d On m.RowID = d.IDInMinutes Where SetOfFields = '" & Col.SetOfFields.Replace("'", "''") & "' AND MaterialKindID = '' AND CostperUnitMT <> 0 AND ProgressStatementItBelongs = " & TheCurrentProgressStatement & ")", EstimateConnection)
                    cmd.ExecuteNonQuery()
                End If
            End If
            If Col.SetOfFields <> "" And Col.HardColumnName = "TimeKindID" And Col.DefaultValueTextField <> "" And Col.ColumnXLFormula = "" Then
                If SetOfField = "" Or SetOfField = Col.SetOfFields Then
                    wherestat = "RowID IN (Select m.RowID from Minutes m Inner Join DataMinutesWF d On m.RowID = d.IDInMinutes Where SetOfFields = '" & Col.SetOfFields.Replace("'", "''") & "' AND TimeKindID = '' AND TimePerUnit <> 0 AND ProgressStatementItBelongs = " & TheCurrentProgressStatement & ")"
                    SetDataIsWrongFlags(wherestat, True, 1, False, False, Nothing)
                    Dim cmd As New SQLiteCommand("Update DataMinutesWF Set TimeKindID = '" & Col.DefaultValueTextField.Replace("'", "''") & "' Where RowID IN (Select d.RowID from Minutes m Inner Join DataMinutesWF d On m.RowID = d.IDInMinutes Where SetOfFields = '" & Col.SetOfFields.Replace("'", "''") & "' AND TimeKindID = '' AND TimePerUnit <> 0 AND ProgressStatementItBelongs = " & TheCurrentProgressStatement & ")", EstimateConnection)
                    cmd.ExecuteNonQuery()
                End If
            End If

            ' Planner kinds are filled only where the total time or cost is nonzero and the line
            ' number is not 0.
            If Col.SetOfFields <> "" And Col.HardColumnName = "PlannerKindID" And Col.DefaultValueTextField <> "" And Col.ColumnXLFormula = "" Then
                If SetOfField = "" Or SetOfField = Col.SetOfFields Then
                    wherestat = "RowID IN (Select m.RowID from Minutes m Inner Join DataMinutesPL d On m.RowID = d.IDInMinutes Where SetOfFields = '" & Col.SetOfFields.Replace("'", "''") & "' AND PlannerKindID = '' AND (TotalTimePL <> 0 OR TotalCostPL <> 0) AND ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND LineNumber <> 0)"
                    SetDataIsWrongFlags(wherestat, True, 1, False, False, Nothing)
                    Dim cmd As New SQLiteCommand("Update DataMinutesPL Set PlannerKindID = '" & Col.DefaultValueTextField.Replace("'", "''") & "' Where RowID IN (Select d.RowID from Minutes m Inner Join DataMinutesPL d On m.RowID = d.IDInMinutes Where SetOfFields = '" & Col.SetOfFields.Replace("'", "''") & "' AND PlannerKindID = '' AND (TotalTimePL <> 0 OR TotalCostPL <> 0) AND ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND LineNumber <> 0)", EstimateConnection)
                    cmd.ExecuteNonQuery()
                End If
            End If

            ' Curves are filled only for columns not reserved for the system, and the update also
            ' marks the planner data as wrong.
            If Col.SetOfFields <> "" And Col.HardColumnName = "Curve" And Col.ReservedForSystem = False And Col.DefaultValueTextField <> "" And Col.ColumnXLFormula = "" Then
                If SetOfField = "" Or SetOfField = Col.SetOfFields Then
                    wherestat = "RowID IN (Select m.RowID from Minutes m Inner Join DataMinutesPL d On m.RowID = d.IDInMinutes Where SetOfFields = '" & Col.SetOfFields.Replace("'", "''") & "' AND Curve = '' AND Instruction <> 0 AND ProgressStatementItBelongs = " & TheCurrentProgressStatement & ")"
                    SetDataIsWrongFlags(wherestat, True, 1, False, False, Nothing)
                    Dim cmd As New SQLiteCommand("Update DataMinutesPL Set Curve = '" & Col.DefaultValueTextField.Replace("'", "''") & "', PlannerDataIsWrong = 1 Where RowID IN (Select d.RowID from Minutes m Inner Join DataMinutesPL d On m.RowID = d.IDInMinutes Where SetOfFields = '" & Col.SetOfFields.Replace("'", "''") & "' AND Curve = '' AND Instruction <> 0 AND ProgressStatementItBelongs = " & TheCurrentProgressStatement & ")", EstimateConnection)
                    cmd.ExecuteNonQuery()
                End If
            End If
        Next

        ' Final pass over all lines after every column has been processed.
        SetDataIsWrongFlags("", True, 1, True, False, Nothing)
        'After AdaptDefaultKinds, we need to reload
    End Sub

#End Region

End Class
End Namespace
