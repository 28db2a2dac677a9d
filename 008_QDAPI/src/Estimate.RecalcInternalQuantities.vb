' Keeps the BoQ hierarchy in step with its rows. RecalcInternalQuantities can first copy
' formula-driven return quantities from the WBS workbook into BoQ. It then walks the BoQ rows
' top-down and multiplies each row's quantity by its parent's internal quantity, saves any change
' through a data adapter, and hands over to RecalcInternalQuantitiesTotals. RecalcBoQBranchRows
' walks the same rows bottom-up and rolls child totals into their parent rows. CalcInitCreateCmd
' builds parameterised UPDATE commands for formula-driven columns, and the small helpers split
' composed field keys of the form "mnemonic$extension|position". The methods share
' ProgressStatement, EstimateConnection and the MustReloadOverheadCosts and mustrecord flags.
Imports SpreadsheetGear
Imports Qdv.CommonApi
Imports System.Data.SQLite
Imports DocumentFormat.OpenXml

Namespace QDAPI
Partial Public Class Estimate

#Region "WBS"
    Public Sub RecalcInternalQuantities(forced As Boolean, taskindex As String, HandleReturnQuantity As Boolean)

        ' This step runs only on request. It pushes numeric formula results from the return column
        ' of the BoQ sheet into BoQ.BoQQuantity and mirrors them onto the WBS sheet.
        If HandleReturnQuantity Then
            Dim IWshBoQ As SpreadsheetGear.IWorksheet
            IWshBoQ = GetWBSWorkbook.Worksheets(1)
            Dim ReturnColumn As Integer = 0
            ' Header row 6 is scanned from column 26 onward for the first cell whose text contains
            ' "Q" when this is a progress statement, or "Z" otherwise. If no cell matches,
            ' ReturnColumn stays 0 and the whole return step is skipped.
            For cou As Integer = 26 To 255
                If (IsProgressStatement AndAlso IWshBoQ.Cells(6, cou).Text.Contains("Q")) OrElse (Not IsProgressStatement AndAlso IWshBoQ.Cells(6, cou).Text.Contains("Z")) Then
                    ReturnColumn = cou
                    Exit For
                End If
            Next
            If ReturnColumn > 0 Then
                Dim IWshWBS As SpreadsheetGear.IWorksheet = GetWBSWorkbook.Worksheets(0)
                ' The "BoQQuantity <> @BoQQuantity" condition makes ExecuteNonQuery return 0 for
                ' unchanged rows. Only real changes therefore reach the WBS sheet and set
                ' DoneSomethingReturn. The same two parameters are refilled for every sheet row.
                Dim Qcmd As New SQLiteCommand("Update BoQ Set BoQQuantity = @BoQQuantity Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQHexIndex = @BoQHexIndex AND BoQQuantity <> @BoQQuantity", EstimateConnection)
                AddParameter2Cmd(Qcmd, "@BoQQuantity", DbType.Double, 4, 0)
                AddParameter2Cmd(Qcmd, "@BoQHexIndex", DbType.String, 4, "")
                Dim DoneSomethingReturn = False

                'Doing these things in order to speed up writing of the thing
                IWshBoQ.WorkbookSet.BeginUpdate()
                ' Recalculation is switched to manual and screen updates are suspended while cells
                ' are written. The Finally block restores both even if a row fails.
                Dim oldCalcMode = IWshBoQ.WorkbookSet.Calculation
                IWshBoQ.WorkbookSet.Calculation = SpreadsheetGear.Calculation.Manual
                Dim mustcommit As Boolean = False
                ' An already active transaction is reused. Only a transaction opened here is
                ' committed in the Finally block, so the caller still owns its own transaction.
                If CurrentTransaction Is Nothing OrElse CurrentTransaction.Connection Is Nothing Then
                    BeginTransaction("Estimate1", False)
                    mustcommit = True
                End If

                Try


                    ' Sheet rows are read from index 12 down to the end of the used range. A row
                    ' counts only when its return cell holds a formula whose value is numeric;
                    ' text and error results are skipped.
                    For i As Integer = 12 To IWshBoQ.UsedRange.RowCount - 1
                        If IWshBoQ.Cells(i, ReturnColumn).HasFormula Then
                            If IsNumeric(IWshBoQ.Cells(i, ReturnColumn).Value) Then
                                Qcmd.Parameters("@BoQQuantity").Value = IWshBoQ.Cells(i, ReturnColumn).Value
                                Qcmd.Parameters("@BoQHexIndex").Value = IWshBoQ.Cells(i, 0).Text
                                Dim ret = Qcmd.ExecuteNonQuery
                                If ret > 0 Then
                                    DoneSomethingReturn = True
                                    ' Column 5 of the BoQ sheet holds a 1-based row number on the
                                    ' WBS sheet, so subtracting 1 gives the zero-based row whose
                                    ' column 3 receives the new quantity.
                                    Dim wbsline As Integer = IWshBoQ.Cells(i, 5).Value - 1
                                    IWshWBS.Cells(wbsline, 3).Value = IWshBoQ.Cells(i, ReturnColumn).Value
                                End If
                            End If
                        End If
                    Next

                Finally
                    'Re-enabling the fact that we can recalculate
                    IWshBoQ.WorkbookSet.Calculation = oldCalcMode
                    IWshBoQ.WorkbookSet.EndUpdate()
                    If mustcommit Then CommitTransaction(False, True)
                    Qcmd.Dispose()

                End Try

                ' After any quantity change, minutes depending on WBS_Quantity are flagged for
                ' recalculation, the BoQ is marked wrong, and the class-level mustrecord flag is
                ' raised.
                If DoneSomethingReturn Then
                    Dim fields2recalc As New List(Of String) From {"WBS_Quantity"}
                    CheckMinutesNeedsCalc("", fields2recalc, False)
                    SetBoQIsWrongFlags(True, "")
                    mustrecord = True

                End If
            End If
        End If



        ' The per-level arrays are indexed by level minus one. VB bounds of 0 to 8 give nine
        ' slots.
        Const maxlevels = 8
        Dim CurrentQuantity(maxlevels) As Double
        Dim CurrentQuantityOptions(maxlevels) As Double
        Dim CumulativeCosts(maxlevels) As Double
        Dim CumulativeCostOptions(maxlevels) As Double
        Dim CumulativeSP(maxlevels) As Double
        Dim CumulativeSPOptions(maxlevels) As Double

        Dim counter As Integer = 0

        ' Rows come in screen order, so each parent row is read before its children. Rows with a
        ' negative screen position are left out of the walk.
        Dim acmds As New SQLiteDataAdapter("SELECT ROWID, BOQHexIndex, BOQQuantity, BOQInternalQuantityWithOptions, BOQInternalQuantity, BOQIsAMinute, BOQIsAnOption, BOQByTotal FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQPosOnScreen >= 0 ORDER BY BOQPosOnScreen, BOQHexIndex ASC", EstimateConnection)
        Dim PredLevel = 0
        Dim PredQuantity As Double = 0
        Dim CurQuantity As Double = 0
        Dim CurQuantityOptions As Double = 0
        Dim doneSomething As Boolean = False
        Dim HasOptions As Boolean = False
        ' The command builder lets acmds.Update generate the UPDATE statements for the edited
        ' DataSet rows, with the selected ROWID identifying each row.
        Dim cmdBilder As New SQLite.SQLiteCommandBuilder(acmds)
        Dim table As New DataSet
        acmds.Fill(table, "BoQ")
        Dim NumBoQRows As Integer = table.Tables("BoQ").Rows.Count - 1

        ' The first row in screen order is taken as level 1 without calling GetLevel. Its internal
        ' quantities are simply its own quantity.
        If NumBoQRows > -1 Then

            'Set Level 1
            PredQuantity = table.Tables("BoQ").Rows(0).Item("BOQInternalQuantity")
            Dim PredQuantityOptions As Double = table.Tables("BoQ").Rows(0).Item("BOQInternalQuantityWithOptions")
            Dim PredTotals As Boolean = table.Tables("BoQ").Rows(0).Item("BOQByTotal")
            CurQuantity = table.Tables("BoQ").Rows(0).Item("BOQQuantity")
            CurQuantityOptions = table.Tables("BoQ").Rows(0).Item("BOQQuantity")
            ' A row priced by total counts as quantity 1, so its children are not scaled by the
            ' row's quantity.
            If PredTotals Then CurQuantity = 1
            If PredTotals Then CurQuantityOptions = 1
            doneSomething = False
            If PredQuantity <> CurQuantity Then
                table.Tables("BoQ").Rows(0).Item("BOQInternalQuantity") = CurQuantity
                MustReloadOverheadCosts = True
                doneSomething = True
            End If
            If PredQuantityOptions <> CurQuantityOptions Then
                table.Tables("BoQ").Rows(0).Item("BOQInternalQuantityWithOptions") = CurQuantityOptions
                MustReloadOverheadCosts = True
                doneSomething = True
            End If
            PredLevel = 1

            CurrentQuantity(PredLevel - 1) = CurQuantity
            CumulativeSPOptions(PredLevel - 1) = CurQuantityOptions

            ' Each later row multiplies its own quantity by the value its parent level left in the
            ' arrays. For example, a level-1 row of quantity 3, a level-2 child of quantity 4 and
            ' a level-3 grandchild of quantity 2 get internal quantities 3, 12 and 24.
            For counter = 1 To NumBoQRows
                Dim TaskFields2Recalc As New List(Of String)
                PredQuantity = table.Tables("BoQ").Rows(counter).Item("BOQInternalQuantity")
                Dim PredQuantityOpt As Double = table.Tables("BoQ").Rows(counter).Item("BOQInternalQuantityWithOptions")
                PredLevel = CommonFunctions.GetLevel(table.Tables("BoQ").Rows(counter).Item("BOQHexIndex"))
                CurQuantity = table.Tables("BoQ").Rows(counter).Item("BOQQuantity")
                CurQuantityOptions = table.Tables("BoQ").Rows(counter).Item("BOQQuantity")
                Dim tot As Boolean = table.Tables("BoQ").Rows(counter).Item("BOQByTotal")
                If tot Then CurQuantity = 1
                If tot Then CurQuantityOptions = 1
                ' An option row gets an internal quantity of 0, which also zeroes every
                ' descendant. Its option-inclusive quantity is still chained through the
                ' CumulativeSPOptions slots.
                If table.Tables("BoQ").Rows(counter).Item("BOQIsAnOption") = 1 Then
                    HasOptions = True
                    CurQuantity = 0
                Else
                    CurQuantity = CurQuantity * CurrentQuantity(PredLevel - 1 - 1)
                End If
                CurQuantityOptions = CurQuantityOptions * CumulativeSPOptions(PredLevel - 1 - 1)
                If PredQuantity <> CurQuantity Then
                    table.Tables("BoQ").Rows(counter).Item("BOQInternalQuantity") = CurQuantity
                    MustReloadOverheadCosts = True
                    doneSomething = True
                    TaskFields2Recalc.Add("WBS_InternalQuantity")
                End If
                If PredQuantityOpt <> CurQuantityOptions Then
                    table.Tables("BoQ").Rows(counter).Item("BOQInternalQuantityWithOptions") = CurQuantityOptions
                    MustReloadOverheadCosts = True
                    doneSomething = True
                    TaskFields2Recalc.Add("WBS_InternalQuantityOptions")
                End If


                ' The values stored here are what deeper rows read next. A later sibling at the
                ' same level overwrites them before its own children are visited.
                CurrentQuantity(PredLevel - 1) = CurQuantity
                CumulativeSPOptions(PredLevel - 1) = CurQuantityOptions

                ' Only the fields that actually changed for this row are passed on for minute
                ' recalculation.
                If TaskFields2Recalc.Count > 0 Then CheckMinutesNeedsCalc(table.Tables("BoQ").Rows(counter).Item("BOQHexIndex"), TaskFields2Recalc, False)
            Next
        End If
        ' The read-only global records whether any row after the first is an option: 1 if so, 0
        ' otherwise.
        WriteGlobalVariable("SYS_EstimateHasOptions", EGlobalVarType.Int, If(HasOptions, 1, 0), EGlobalVarAccess.ReadOnly, False, True, False, False)


        ' The DataSet is written back only when a value changed or the caller forces it. Totals
        ' are then recalculated from the parent of taskindex, or for everything when taskindex is
        ' empty.
        If doneSomething Or forced Then
            acmds.Update(table, "BoQ")
            If taskindex <> "" Then

                Dim xcmd As SQLiteCommand
                xcmd = New SQLiteCommand("Select BOQLinkedToParent from BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQHexindex = @BoQHexIndex", EstimateConnection)
                xcmd.Parameters.AddWithValue("@BoQHexIndex", taskindex)
                Dim parent = xcmd.ExecuteScalar
                RecalcInternalQuantitiesTotals(parent)
            Else
                RecalcInternalQuantitiesTotals("")
            End If
        End If

        table.Dispose()
        acmds.Dispose()

    End Sub



    ''' <summary>
    ''' Rolls costs, and optionally selling prices and call-of-contract values, upward from leaf
    ''' rows into their branch rows. It also sets BOQIsAMinute to 1 on leaves and 0 on branches.
    ''' </summary>
    Private Sub RecalcBoQBranchRows(CalcSellingPricesToo As Boolean, CalcCallOfContractsToo As Boolean)

        Const maxlevels = 8
        Dim CumulativeCosts(maxlevels) As Double
        Dim CumulativeSP(maxlevels) As Double
        Dim CumulativeSPOptions(maxlevels) As Double
        Dim CumulativeSPAfterCoC(maxlevels) As Double

        Dim acmds As SQLiteDataAdapter
        Dim counter As Integer = 0
        If CalcSellingPricesToo Then
            ' The column list depends on the flags and must contain every column the loop below
            ' reads or writes for that combination.
            If Not CalcCallOfContractsToo Then acmds = New SQLiteDataAdapter("SELECT ROWID, BOQHexIndex, BOQQuantity, BOQPricePerUnit, BOQTotalPrice, BOQIsAMinute, BOQSellingPricePerUnit, BOQSellingTotalPrice, BOQForcedMode, BOQForcedPrice, BOQForcedCoeff, BOQForcedSellingPricePerUnit, BOQForcedSellingTotalPrice, BOQIsAnOption FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQPosOnScreen >= 0 ORDER BY BOQPosOnScreen, BOQHexIndex ASC", EstimateConnection)
            If CalcCallOfContractsToo Then acmds = New SQLiteDataAdapter("SELECT ROWID, BOQHexIndex, BOQQuantity, BOQPricePerUnit, BOQTotalPrice, BOQIsAMinute, BOQSellingPricePerUnit, BOQSellingTotalPrice, BOQForcedMode, BOQForcedPrice, BOQForcedCoeff, BOQForcedSellingPricePerUnit, BOQForcedSellingTotalPrice, BOQCoCValue00, BOQCoCValue01, BOQCoCValue02, BOQCoCValue03, BOQCoCValue04, BOQSPPerUnitAfterCoeffs, BOQSPTotalAfterCoeffs, BOQIsAnOption FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQPosOnScreen >= 0 ORDER BY BOQPosOnScreen, BOQHexIndex ASC", EstimateConnection)
        Else
            acmds = New SQLiteDataAdapter("SELECT ROWID, BOQHexIndex, BOQQuantity, BOQPricePerUnit, BOQTotalPrice, BOQIsAMinute, BOQIsAnOption FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQPosOnScreen >= 0 ORDER BY BOQPosOnScreen, BOQHexIndex ASC", EstimateConnection)
        End If
        Dim PredLevel = 0
        ' This local flag only decides whether the adapter writes back at the end. It is separate
        ' from the class-level mustrecord.
        Dim mustrecord As Boolean = False
        Dim cmdBilder As New SQLite.SQLiteCommandBuilder(acmds)
        Dim table As New DataSet
        acmds.Fill(table, "BoQ")
        Dim NumBoQRows As Integer = table.Tables("BoQ").Rows.Count - 1
        If NumBoQRows > -1 Then
            Dim CurrentCostCalcBaseTotal As Double = 0
            Dim CurrentCostCalcBaseTotalOp As Double = 0
            Dim CurrentSPBaseTotal As Double = 0
            Dim CurrentSPBaseTotalOp As Double = 0
            Dim CurrentSPBaseSP As Double = 0
            Dim CurrentSPBaseTotalAfterCoC As Double = 0
            Dim PredLevelBase = 0

            ' Rows are walked from the bottom up, so all children of a branch are summed before
            ' the branch itself is reached.
            For counter = NumBoQRows To 0 Step -1
                PredLevel = CommonFunctions.GetLevel(table.Tables("BoQ").Rows(counter).Item("BOQHexIndex"))
                ' The last row is compared with its own level, so it is always handled as a leaf.
                If counter = NumBoQRows Then PredLevelBase = PredLevel

                ' A row is a branch when its level is lower than that of the row just below it.
                ' Going up through A (level 1), A.1 (level 2, total 10) and A.2 (level 2, total
                ' 5): A.2 and A.1 add 5 and 10 into CumulativeCosts(1). A, with quantity 2, then
                ' gets a price per unit of 15 and a total of 30.
                If PredLevel < PredLevelBase Then
                    If table.Tables("BoQ").Rows(counter).Item("BOQIsAMinute") Then
                        table.Tables("BoQ").Rows(counter).Item("BOQIsAMinute") = 0
                        mustrecord = True
                    End If

                    'Calculation Base
                    CurrentCostCalcBaseTotal = table.Tables("BoQ").Rows(counter).Item("BOQPricePerUnit")
                    ' A branch's unit price is the sum of its children's totals held in the slot
                    ' for its own level.
                    If CurrentCostCalcBaseTotal <> CumulativeCosts(PredLevel) Then table.Tables("BoQ").Rows(counter).Item("BOQPricePerUnit") = CumulativeCosts(PredLevel) : mustrecord = True
                    If table.Tables("BoQ").Rows(counter).Item("BOQIsAnOption") <> 1 Then
                        CurrentSPBaseTotal = CumulativeCosts(PredLevel) * table.Tables("BoQ").Rows(counter).Item("BOQQuantity")
                    Else
                        CurrentSPBaseTotal = 0
                    End If
                    If CurrentSPBaseTotal <> table.Tables("BoQ").Rows(counter).Item("BOQTotalPrice") Then table.Tables("BoQ").Rows(counter).Item("BOQTotalPrice") = CurrentSPBaseTotal : mustrecord = True
                    ' The branch total is added to its parent's slot, and its own slot is cleared
                    ' so that the next branch at this level starts from zero.
                    CumulativeCosts(PredLevel - 1) += CurrentSPBaseTotal
                    CumulativeCosts(PredLevel) = 0

                    If CalcSellingPricesToo Then
                        ' Selling values are rounded to the BoQ decimal setting before they are
                        ' compared and stored, so parents add up the children's rounded totals.
                        CurrentCostCalcBaseTotal = RoundNumber(CumulativeSP(PredLevel), Roundings.RoundingDecimalsInBoQ) 'back to minute
                        CurrentCostCalcBaseTotalOp = RoundNumber(CumulativeSPOptions(PredLevel), Roundings.RoundingDecimalsInBoQ) 'back to minute
                        If CurrentCostCalcBaseTotal <> table.Tables("BoQ").Rows(counter).Item("BOQSellingPricePerUnit") Then table.Tables("BoQ").Rows(counter).Item("BOQSellingPricePerUnit") = CurrentCostCalcBaseTotal : mustrecord = True
                        ' The option-inclusive sum goes into BOQForcedSellingPricePerUnit and
                        ' BOQForcedSellingTotalPrice rather than the plain selling columns.
                        If CurrentCostCalcBaseTotalOp <> table.Tables("BoQ").Rows(counter).Item("BOQForcedSellingPricePerUnit") Then table.Tables("BoQ").Rows(counter).Item("BOQForcedSellingPricePerUnit") = CurrentCostCalcBaseTotalOp : mustrecord = True
                        If table.Tables("BoQ").Rows(counter).Item("BOQIsAnOption") <> 1 Then
                            CurrentSPBaseTotal = RoundNumber(CumulativeSP(PredLevel) * table.Tables("BoQ").Rows(counter).Item("BOQQuantity"), Roundings.RoundingDecimalsInBoQ)  'back to minute
                            CurrentSPBaseTotalOp = RoundNumber(CumulativeSPOptions(PredLevel) * table.Tables("BoQ").Rows(counter).Item("BOQQuantity"), Roundings.RoundingDecimalsInBoQ)  'back to minute
                        Else
                            CurrentSPBaseTotal = 0
                            CurrentSPBaseTotalOp = 0
                        End If
                        If CurrentSPBaseTotal <> table.Tables("BoQ").Rows(counter).Item("BOQSellingTotalPrice") Then table.Tables("BoQ").Rows(counter).Item("BOQSellingTotalPrice") = CurrentSPBaseTotal : mustrecord = True
                        If CurrentSPBaseTotalOp <> table.Tables("BoQ").Rows(counter).Item("BOQForcedSellingTotalPrice") Then table.Tables("BoQ").Rows(counter).Item("BOQForcedSellingTotalPrice") = CurrentSPBaseTotalOp : mustrecord = True
                        ' Call-of-contract values follow the same pattern: rounded unit value,
                        ' total by quantity (0 for options), pushed to the parent and then
                        ' cleared.
                        If CalcCallOfContractsToo Then
                            CurrentSPBaseSP = RoundNumber(CumulativeSPAfterCoC(PredLevel), Roundings.RoundingDecimalsInBoQ) 'back to minute
                            If CurrentSPBaseSP <> table.Tables("BoQ").Rows(counter).Item("BOQSPPerUnitAfterCoeffs") Then table.Tables("BoQ").Rows(counter).Item("BOQSPPerUnitAfterCoeffs") = CurrentSPBaseSP : mustrecord = True
                            If table.Tables("BoQ").Rows(counter).Item("BOQIsAnOption") <> 1 Then
                                CurrentSPBaseTotalAfterCoC = RoundNumber(CumulativeSPAfterCoC(PredLevel) * table.Tables("BoQ").Rows(counter).Item("BOQQuantity"), Roundings.RoundingDecimalsInBoQ)  'back to minute
                            Else
                                CurrentSPBaseTotalAfterCoC = 0
                            End If
                            If CurrentSPBaseTotalAfterCoC <> table.Tables("BoQ").Rows(counter).Item("BOQSPTotalAfterCoeffs") Then table.Tables("BoQ").Rows(counter).Item("BOQSPTotalAfterCoeffs") = CurrentSPBaseTotalAfterCoC : mustrecord = True
                            CumulativeSPAfterCoC(PredLevel - 1) += CurrentSPBaseTotalAfterCoC
                            CumulativeSPAfterCoC(PredLevel) = 0
                        End If
                        CumulativeSP(PredLevel - 1) += CurrentSPBaseTotal
                        CumulativeSP(PredLevel) = 0
                        CumulativeSPOptions(PredLevel - 1) += CurrentSPBaseTotalOp
                        CumulativeSPOptions(PredLevel) = 0
                    End If
                Else
                    ' A leaf row is marked as a minute, and its stored totals feed the accumulator
                    ' of the level above.
                    If Not CBool(table.Tables("BoQ").Rows(counter).Item("BOQIsAMinute")) Then
                        table.Tables("BoQ").Rows(counter).Item("BOQIsAMinute") = 1
                        mustrecord = True
                    End If

                    ' Option leaves add nothing to any accumulator, so they never raise their
                    ' parents' totals.
                    If table.Tables("BoQ").Rows(counter).Item("BOQIsAnOption") <> 1 Then
                        CurrentCostCalcBaseTotal = table.Tables("BoQ").Rows(counter).Item("BOQTotalPrice")
                        CumulativeCosts(PredLevel - 1) += CurrentCostCalcBaseTotal
                        If CalcSellingPricesToo Then
                            CurrentCostCalcBaseTotal = table.Tables("BoQ").Rows(counter).Item("BOQSellingTotalPrice")
                            CumulativeSP(PredLevel - 1) += CurrentCostCalcBaseTotal
                            CurrentCostCalcBaseTotal = table.Tables("BoQ").Rows(counter).Item("BOQForcedSellingTotalPrice")
                            CumulativeSPOptions(PredLevel - 1) += CurrentCostCalcBaseTotal
                            If CalcCallOfContractsToo Then
                                CurrentSPBaseSP = table.Tables("BoQ").Rows(counter).Item("BOQSPTotalAfterCoeffs")
                                CumulativeSPAfterCoC(PredLevel - 1) += CurrentSPBaseSP
                            End If

                        End If

                    End If
                End If
                ' The current level becomes the comparison point for the row above it.
                PredLevelBase = PredLevel
            Next
        End If

        If mustrecord Then
            acmds.Update(table, "BoQ")
        End If
        table.Dispose()
        acmds.Dispose()


    End Sub


    ''' <summary>
    ''' Builds one UPDATE command for the given table, with one SET clause and one typed parameter
    ''' per column that needs a computed value. The caller fills the parameters and executes the
    ''' command. HardColumns is a comma-separated list whose leading comma is dropped.
    ''' </summary>
    Private Function CalcInitCreateCmd(HardColumns As String, table As String, FieldsNeedCalcul As SortedList(Of String, String), Optional setoffield As String = "") As SQLiteCommand
        HardColumns = HardColumns.TrimStart(",")
        Dim cols() As String = HardColumns.Split(",")
        Dim cmd As New SQLiteCommand("", EstimateConnection)
        Dim commandtext As String = ""
        For Each fld As String In cols
            fld = fld.Trim
            ' For DataMinutesExtended every column gets a SET clause, but only NumericValues and
            ' TextValue get parameters. For DataMinutesPLDetail every column is bound as a double.
            If table = "DataMinutesExtended" Then
                commandtext &= ", " & fld & " = @" & fld
                If fld = "NumericValues" Then
                    AddParameter2Cmd(cmd, "@" & fld, DbType.Double, 8, 0)
                ElseIf fld = "TextValue" Then
                    AddParameter2Cmd(cmd, "@" & fld, DbType.String, 0, "")
                End If
            ElseIf table = "DataMinutesPLDetail" Then
                commandtext &= ", " & fld & " = @" & fld
                AddParameter2Cmd(cmd, "@" & fld, DbType.Double, 8, 0)
            Else
                ' When the LineColor column is formula-driven, FreeField gets @ColorChar at its
                ' ninth character. An empty FreeField is first built as 8 spaces, the character
                ' and 41 spaces.
                If fld = "FreeField" Then
                    If FieldsNeedCalcul.Item("LineColor") = "Formula" Then
                        Dim MnemonicColors = Space(8)
                        Dim MnemonicColorsRev = Space(41)
                        commandtext &= ", FreeField = CASE WHEN length(Freefield) = 0 THEN '" & MnemonicColors & "' || @ColorChar || '" & MnemonicColorsRev & "' ELSE substr(Freefield,0,9) || @ColorChar || substr(Freefield,10) END"
                        AddParameter2Cmd(cmd, "@ColorChar", DbType.String, 0, "")
                    End If
                Else
                    ' Each hard column is mapped to its column id through the column definitions
                    ' for this set of fields. Only columns marked "Formula" in FieldsNeedCalcul
                    ' get a SET clause, and the field format picks the parameter type.
                    Dim ColId As String = FindReferenceField(table, fld, setoffield)
                    Dim ColInfo As ColumnDefiner = VarColsMinutes(ColId)
                    If FieldsNeedCalcul(ColId) = "Formula" Then
                        commandtext &= ", " & fld & " = @" & fld
                        Select Case ColInfo.FieldFormat
                            Case Qdv.CommonApi.FieldFormat.Number
                                AddParameter2Cmd(cmd, "@" & fld, DbType.Double, 8, 0)
                            Case Qdv.CommonApi.FieldFormat.Integer
                                AddParameter2Cmd(cmd, "@" & fld, DbType.Int64, 8, 0)
                            Case Qdv.CommonApi.FieldFormat.Text
                                AddParameter2Cmd(cmd, "@" & fld, DbType.String, 0, "")
                            Case Qdv.CommonApi.FieldFormat.Currency
                                'It's a number, but if it has a symbol in front, this is a way to delete it
                                AddParameter2Cmd(cmd, "@" & fld, DbType.Double, 8, "")
                            Case Else
                        End Select
                    End If
                End If
            End If
        Next

        ' The WHERE clause and its key parameters depend on the table. The caller must set @RowID,
        ' @IDInMinutes, @SetOfFields, @ColumnID or @Position to match before each execution.
        Select Case table
            Case "Minutes"
                AddParameter2Cmd(cmd, "@RowID", DbType.Int64, 8, 0)
                cmd.CommandText = "UPDATE " & table & " SET " & commandtext.TrimStart(",") & " WHERE RowID = @RowID"
            Case "DataMinutesMT", "DataMinutesWF", "DataMinutesPL"
                AddParameter2Cmd(cmd, "@IDInMinutes", DbType.Int64, 8, 0)
                AddParameter2Cmd(cmd, "@SetOfFields", DbType.String, 0, "")
                cmd.CommandText = "UPDATE " & table & " SET " & commandtext.TrimStart(",") & " WHERE IDInMinutes = @IDInMinutes AND SetOfFields = @SetOfFields"
            Case "DataMinutesExtended"
                AddParameter2Cmd(cmd, "@IDInMinutes", DbType.Int64, 8, 0)
                AddParameter2Cmd(cmd, "@ColumnID", DbType.String, 0, "")
                cmd.CommandText = "UPDATE " & table & " SET " & commandtext.TrimStart(",") & " WHERE IDInMinutes = @IDInMinutes AND ColumnID = @ColumnID"
            Case "DataMinutesPLDetail"
                AddParameter2Cmd(cmd, "@IDInMinutes", DbType.Int64, 8, 0)
                AddParameter2Cmd(cmd, "@SetOfFields", DbType.String, 0, "")
                AddParameter2Cmd(cmd, "@ColumnID", DbType.String, 0, "")
                AddParameter2Cmd(cmd, "@Position", DbType.Int32, 4, 0)
                cmd.CommandText = "UPDATE " & table & " SET " & commandtext.TrimStart(",") & " WHERE IDInMinutes = @IDInMinutes AND ColumnID = @ColumnID AND Position = @Position"
        End Select
        Return cmd
    End Function

    ''' <summary>
    ''' Returns the id of the first column definition whose hard column name and set of fields both
    ''' match, or "" when none matches.
    ''' </summary>
    Private Function FindReferenceField(table As String, hardcolumn As String, setoffield As String) As String
        For Each coldesc In VarColsMinutes.Values
            If hardcolumn = coldesc.HardColumnName And setoffield = coldesc.SetOfFields Then Return coldesc.ColumnId
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Takes the part of the key before "|" and cuts it at "$". For example, "ABC$2|3" gives "ABC",
    ''' and a key without "$" gives its whole first part.
    ''' </summary>
    Public Function GetFieldMnemonic(fieldComposedID As String) As String
        Dim varelements() As String = fieldComposedID.Split("|")
        If Not varelements(0).Contains("$") Then
            Return varelements(0)
        Else
            Return varelements(0).Substring(0, varelements(0).IndexOf("$"))
        End If
    End Function

    ''' <summary>
    ''' Returns the first part of the key from "$" onward, "$" included. For example, "ABC$2|3"
    ''' gives "$2", and a key without "$" gives "".
    ''' </summary>
    Public Function GetExtension(KeyFromNeededFields As String) As String
        Dim varelements() As String = KeyFromNeededFields.Split("|")
        If Not varelements(0).Contains("$") Then
            Return ""
        Else
            Return varelements(0).Substring(varelements(0).IndexOf("$"))
        End If
    End Function

    ''' <summary>
    ''' With exactly one "|", the text after it is converted to an Integer, so "ABC|3" gives 3. Any
    ''' other number of parts gives -1, and non-numeric text after "|" makes the conversion throw.
    ''' </summary>
    Public Function GetPosition(KeyFromNeededFields As String) As Integer
        Dim varelements() As String = KeyFromNeededFields.Split("|")
        If varelements.Length = 2 Then
            Return varelements(1)
        Else
            Return -1
        End If
    End Function

#End Region


End Class
End Namespace
