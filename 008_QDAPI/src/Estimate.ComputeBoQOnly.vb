' Recomputes the bill-of-quantities (BoQ) rows of the current progress statement in the estimate's
' SQLite database, and runs consistency checks around that calculation. ComputeBoQOnly derives
' cost and selling prices with a series of UPDATE statements, which all share one filter and one
' command object. When WBS allocation is enabled, it also spreads extra costs read from the WBS
' workbook's "expanded_boq" sheet over the rows through a temporary table. It can also rescale
' non-forced rows to absorb differences introduced by forced prices. CheckBaseAndFormulas warns
' when the calculated fields conflict with a database of estimate or with parent-son task links.
' EnsureNegotiationAndEfficiencyCoefficients resets out-of-range coefficients and flags detail
' rows for recalculation.
Imports SpreadsheetGear
Imports SpreadsheetGear.Utility
Imports SpreadsheetGear.Shapes
Imports SpreadsheetGear.Drawing
Imports SpreadsheetGear.Data
Imports SpreadsheetGear.Advanced.Cells
Imports System.Security.Cryptography
Imports LorsaTro.Data.DAO
Imports LorsaTro.Data.Common
Imports System.Transactions
Imports System.Data.OleDb
Imports Qdv.CommonApi
Imports LorsaTro.Common.Common
Imports LorsaTro.Common.PrintReportCommon
Imports LorsaTro.Common
Imports System.Data.SQLite
Imports System.Windows.Forms

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable



#Region "variables"
#End Region
#Region "propriétés"

    ''' <summary>
    ''' Order matters: cost prices come first, then selling prices, then forced selling prices, then
    ''' optional WBS allocation and forced-price compensation, and last the totals and coefficients
    ''' built from those columns. An empty taskindex means the whole progress statement, and only
    ''' such runs do allocation, compensation, totals and clearing of the error flags.
    ''' </summary>
    Public Sub ComputeBoQOnly(CalcSellingPricesToo As Boolean, CalcCallOfContractsToo As Boolean, taskindex As String, CompensateForcedAmounts As Boolean)
        ' Every later statement appends " AND ..." to this text, so it has to begin with the WHERE
        ' on the progress statement.
        Dim TheFilter2 As String = " WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0")
        Dim joined As String = ""

        ' 1) First determine which tasks should be updated
        If taskindex <> "" Then
            ' When CheckIfParent returns True, every row linked to that index through
            ' BoQLinkedToParent is updated. Otherwise only the single row whose BoQHexIndex equals
            ' it is updated.
            If CheckIfParent(taskindex, 0) Then
                TheFilter2 &= " AND BoQLinkedToParent = '" & taskindex.Replace("'", "''") & "'"
            Else
                TheFilter2 &= " AND BoQHexIndex = '" & taskindex.Replace("'", "''") & "'"
            End If
        End If


        ' 2) Second, update BOQ Totals
        Dim myCmd2 As SQLiteCommand = GetNewCommand()

        ' 2-A) Update totals for minutes (cost)
        If CalcSellingPricesToo = False Then

            '2-B) keep selling amounts as they are
            SQLiteExecNonQuery("UPDATE BoQ " & joined & " SET BOQPricePerUnit = BOQCostDataFromMinute, BOQTotalPrice = BOQCostDataFromMinute * BOQQuantity" & TheFilter2 & " AND BOQByTotal = 0", myCmd2)

            ' For by-total rows, the minute cost is already the line total, and the unit price is
            ' found by dividing by the quantity. Rows with zero quantity are left out here so that
            ' no division by zero happens, and the next statement handles them.
            SQLiteExecNonQuery("UPDATE BoQ " & joined & " SET BOQTotalPrice = BOQCostDataFromMinute, BOQPricePerUnit = BOQCostDataFromMinute / BOQQuantity" & TheFilter2 & " AND BOQByTotal = 1 AND BOQQuantity <> 0", myCmd2)

            ' Zero-quantity by-total rows get the literal 1.0E+70 as unit price instead of a
            ' quotient.
            SQLiteExecNonQuery("UPDATE BoQ " & joined & " SET BOQTotalPrice = BOQCostDataFromMinute, BOQPricePerUnit = " & (1.0E+70).ToString & TheFilter2 & " AND BOQByTotal = 1 AND BOQQuantity = 0", myCmd2)

            ' Cost-only runs clear BOQDataIsWrong but leave BOQSellingDataIsWrong untouched,
            ' because selling columns are not recomputed here.
            SQLiteExecNonQuery("UPDATE BoQ " & joined & " SET BOQDataIsWrong = 0" & TheFilter2 & " AND BOQDataIsWrong = 1", myCmd2)
        Else
            '2-B) Also compute selling amounts
            Dim SomeFieldsAreForcedForWBS As Boolean = False
            ' Only checked for whole-estimate runs, so a single-task run never enters the
            ' forced-difference block further down.
            If taskindex = "" AndAlso GetCount("FROM BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQForcedMode > 0 AND BOQIsAMinute = 1") > 0 Then SomeFieldsAreForcedForWBS = True
            ' Same three cases as the cost-only branch, with the selling unit price also filled
            ' from the minute data and passed through GetRoundSql.
            SQLiteExecNonQuery("UPDATE BoQ SET BOQPricePerUnit = BOQCostDataFromMinute, BOQTotalPrice = BOQCostDataFromMinute * BOQQuantity, BOQSellingPricePerUnit = " & GetRoundSql("BOQSellingDataFromMinute", True, 0) & TheFilter2 & " AND BOQByTotal = 0", myCmd2)

            SQLiteExecNonQuery("UPDATE BoQ SET BOQTotalPrice = BOQCostDataFromMinute, BOQPricePerUnit = BOQCostDataFromMinute / BOQQuantity, BOQSellingPricePerUnit = " & GetRoundSql("(BOQSellingDataFromMinute / BOQQuantity)", True, 0) & TheFilter2 & " AND BOQByTotal = 1 AND BOQQuantity <> 0", myCmd2)

            SQLiteExecNonQuery("UPDATE BoQ SET BOQTotalPrice = BOQCostDataFromMinute, BOQPricePerUnit = " & (1.0E+70).ToString & ", BOQSellingPricePerUnit = " & (1.0E+70).ToString & TheFilter2 & " AND BOQByTotal = 1 AND BOQQuantity = 0", myCmd2)

            ' The compensation value is subtracted from the selling data of one designated task
            ' only, and only on a whole-estimate run. It is passed as a parameter rather than as
            ' literal text.
            If TargetHandling = True And CompensationTask <> "" And taskindex = "" Then
                AddParameter2Cmd(myCmd2, "@Compensation", DbType.Double, 8, CompensationValue)
                SQLiteExecNonQuery("UPDATE BoQ SET BOQSellingPricePerUnit = " & GetRoundSql("(BOQSellingDataFromMinute - @Compensation)", False, 0) & " WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND BoQHexindex = '" & CompensationTask.Replace("'", "''") & "'", myCmd2)
            End If

            ' BOQForcedSellingPricePerUnit depends on BOQForcedMode. Mode 0 copies the computed
            ' selling price, mode 1 multiplies the cost price by BOQForcedCoeff, and mode 2 uses
            ' BOQForcedPrice, divided by the quantity for by-total rows. Mode 2 by-total rows with
            ' zero quantity are not touched.
            SQLiteExecNonQuery("UPDATE BoQ SET BOQForcedSellingPricePerUnit = BOQSellingPricePerUnit " & TheFilter2 & " AND BOQForcedMode = 0", myCmd2)

            SQLiteExecNonQuery("UPDATE BoQ SET BOQForcedSellingPricePerUnit = " & GetRoundSql("(BOQPricePerUnit * BOQForcedCoeff)", True, 0) & TheFilter2 & " AND BOQForcedMode = 1", myCmd2)

            SQLiteExecNonQuery("UPDATE BoQ SET BOQForcedSellingPricePerUnit = " & GetRoundSql("BOQForcedPrice", True, 0) & TheFilter2 & " AND BOQForcedMode = 2 AND BOQByTotal = 0", myCmd2)

            SQLiteExecNonQuery("UPDATE BoQ SET BOQForcedSellingPricePerUnit = " & GetRoundSql("(BOQForcedPrice / BOQQuantity)", True, 0) & TheFilter2 & " AND BOQForcedMode = 2 AND BOQByTotal = 1 AND BOQQuantity <> 0", myCmd2)

            ' WBS allocation reads the whole workbook, so it is limited to whole-estimate runs.
            If taskindex = "" Then
                ' update BOQ tables if necessary ;
                If CalcSellingPricesToo = True AndAlso mustAllocateWBSColumnToWBSSellingPrices Then
                    Dim NewColNum As Integer = -1
                    Dim NewColNumForPercent As Integer = -1
                    Dim WBSExtraCosts As String = "EXTRA_COSTS_TO_ALLOCATE_TO_WBS"
                    Dim PercentToAllocateName = "PERCENT_TO_ALLOCATE_TO_WBS"
                    GetWBSWorkbook()
                    Dim OurWS As SpreadsheetGear.IWorksheet = WBSWorkbook.Worksheets("condensed_boq")
                    Dim OurWSExpanded As SpreadsheetGear.IWorksheet = WBSWorkbook.Worksheets("expanded_boq")
                    ' Second, get the column number in expanded boq to use
                    Dim XColI As Integer

                    ' Scans header row 7 of columns 26 to 255 in the expanded sheet for the two
                    ' marker names. Rows 10 and 11 of the matching column give the label used in
                    ' messages.
                    For XColI = 26 To 255
                        If OurWSExpanded.Cells(7, XColI).Value = "PERCENT_TO_ALLOCATE_TO_WBS" Then
                            NewColNumForPercent = XColI
                            Dim RefA As String = OurWSExpanded.Cells(10, XColI).EntireMergeArea.Cells(0, 0).Text.Trim
                            Dim RefB As String = OurWSExpanded.Cells(11, XColI).EntireMergeArea.Cells(0, 0).Text.Trim
                            ' Example: RefA "Costs" and RefB "Extra" give "Costs / Extra". If both
                            ' are equal or RefB is empty, RefA is used. If neither has text, the
                            ' marker name stays.
                            If RefA <> "" AndAlso RefB <> "" AndAlso RefA <> RefB Then
                                PercentToAllocateName = RefA & " / " & RefB
                            ElseIf RefA = "" AndAlso RefB <> "" Then
                                PercentToAllocateName = RefB
                            ElseIf RefA <> "" Then
                                PercentToAllocateName = RefA
                            End If
                        End If
                        If OurWSExpanded.Cells(7, XColI).Value = "EXTRA_COSTS_TO_ALLOCATE_TO_WBS" Then
                            NewColNum = XColI
                            Dim RefA As String = OurWSExpanded.Cells(10, XColI).EntireMergeArea.Cells(0, 0).Text.Trim
                            Dim RefB As String = OurWSExpanded.Cells(11, XColI).EntireMergeArea.Cells(0, 0).Text.Trim
                            If RefA <> "" AndAlso RefB <> "" AndAlso RefA <> RefB Then
                                WBSExtraCosts = RefA & " / " & RefB
                            ElseIf RefA = "" AndAlso RefB <> "" Then
                                WBSExtraCosts = RefB
                            ElseIf RefA <> "" Then
                                WBSExtraCosts = RefA
                            End If
                        End If

                        ' The scan stops as soon as both columns are found, so it keeps the first
                        ' match of each.
                        If NewColNum <> -1 AndAlso NewColNumForPercent <> -1 Then Exit For
                    Next

                    ' The percent column is checked first, so if both columns are missing, only
                    ' the percent column is reported. In either case nothing is allocated and the
                    ' method carries on.
                    If NewColNumForPercent = -1 Then
                        MsgBox(String.Format(My.Resources.CannotFindColInExpandedWBS1, "PERCENT_TO_ALLOCATE_TO_WBS", vbCrLf), MsgBoxStyle.Critical, "", 0)
                    Else
                        If NewColNum = -1 Then
                            MsgBox(String.Format(My.Resources.CannotFindColInExpandedWBS1, "EXTRA_COSTS_TO_ALLOCATE_TO_WBS", vbCrLf), MsgBoxStyle.Critical, "", 0)
                        Else
                            ' The extra-cost column in the expanded sheet is filled before its
                            ' cells are read below.
                            _InterfaceFrmEstimate.FillInWBSColumnInExpanded("EXTRA_COSTS_TO_ALLOCATE_TO_WBS")

                            myCmd2.CommandText = "Drop table if exists temporaryWBS"
                            myCmd2.ExecuteNonQuery()
                            ' The table is recreated on each run, so rows from an earlier run
                            ' never take part. PercentAssigned defaults to 1.
                            myCmd2.CommandText = "CREATE TEMP TABLE temporaryWBS (RowID INTEGER PRIMARY KEY, TaskIndex Nchar(24) DEFAULT '000000000000000000000000' NOT NULL, AdditionalCostPerUnit float DEFAULT 0 NOT NULL, PercentAssigned float DEFAULT 1 NOT NULL)"
                            myCmd2.ExecuteNonQuery()
                            Dim MustKeepGoingWithItemizedRow As Boolean = True
                            ' Walks the condensed sheet from row 2 up to one less than the used
                            ' row count.
                            For iRow% = 2 To OurWS.UsedRange.RowCount - 1
                                ' Only rows whose column 221 equals 1 and whose column 220 holds
                                ' exactly 24 characters are allocated. Column 220 is the task
                                ' index that matches BoQHexIndex.
                                If OurWS.Cells(iRow, 221).Value = 1 AndAlso OurWS.Cells(iRow, 220).Text.Length = 24 Then
                                    ' Column 226 minus one gives the row to read in the expanded
                                    ' sheet.
                                    Dim boqline As Integer = OurWS.Cells(iRow, 226).Value - 1
                                    Dim sTaskIndex As String = OurWS.Cells(iRow, 220).Text
                                    If OurWSExpanded.Cells(boqline, NewColNum).ValueType = SpreadsheetGear.ValueType.Number Then
                                        Dim AdditionalCostPerUnit As Double = OurWSExpanded.Cells(boqline, NewColNum).Value
                                        Dim PercentAssigned As Double = OurWSExpanded.Cells(boqline, NewColNumForPercent).Value
                                        ' Only values from -1 to 0 inclusive are accepted, so
                                        ' after the +1 below the stored share lies between 0 and
                                        ' 1. Any other value aborts the whole allocation.
                                        If PercentAssigned < -1 OrElse PercentAssigned > 0 Then
                                            MsgBox(String.Format(My.Resources.WrongValueAllocate, PercentToAllocateName, vbCrLf), MsgBoxStyle.Critical, "", 0)
                                            MustKeepGoingWithItemizedRow = False
                                            Exit For
                                        Else
                                            myCmd2.CommandText = "INSERT INTO temporaryWBS (TaskIndex, AdditionalCostPerUnit, PercentAssigned) VALUES (@TaskIndex, @AdditionalCostPerUnit, @PercentAssigned)"

                                            AddParameter2Cmd(myCmd2, "@TaskIndex", DbType.String, 4, sTaskIndex)
                                            AddParameter2Cmd(myCmd2, "@AdditionalCostPerUnit", DbType.Double, 8, AdditionalCostPerUnit)
                                            AddParameter2Cmd(myCmd2, "@PercentAssigned", DbType.Double, 8, PercentAssigned + 1) ' add 1 because in qdv -1 means 0 %
                                            myCmd2.ExecuteNonQuery()
                                        End If
                                    Else
                                        ' A non-numeric extra cost in any allocated row also stops
                                        ' the loop and takes the failure path below.
                                        MsgBox(String.Format(My.Resources.NeedsNumericValuesForAllRows, WBSExtraCosts, vbCrLf), MsgBoxStyle.Critical, "", 0)
                                        MustKeepGoingWithItemizedRow = False
                                        Exit For
                                    End If
                                End If
                            Next

                            If MustKeepGoingWithItemizedRow Then

                                ' Total extra cost over the non-forced, visible minute rows: the
                                ' extra cost per unit times the internal quantity, times the
                                ' quantity for by-total rows. Rows with no entry in temporaryWBS
                                ' produce NULL products that Sum skips, and IFNULL turns an empty
                                ' result into 0.
                                myCmd2.CommandText = "Select IFNULL(Sum(Tmp.AdditionalCostPerUnit * BoQ.BoQInternalQuantity * CASE WHEN BoQ.BoQByTotal = 0 THEN 1 ELSE BoQ.BoQQuantity END), 0) FROM BoQ LEFT JOIN temporaryWBS as Tmp ON BoQ.BoQHexIndex = Tmp.TaskIndex " & TheFilter2 & " AND BoQ.BoQForcedMode = 0 AND BoQ.BoQIsAMinute = 1 AND BoQ.BOQPosOnScreen >= 0"
                                Dim AmountToAllocate As Double = myCmd2.ExecuteScalar
                                If AmountToAllocate <> 0 Then
                                    ' The same sum, with each row weighted by its share, gives the
                                    ' amount the shares would place without correction.
                                    myCmd2.CommandText = "Select Sum((Tmp.AdditionalCostPerUnit * BoQ.BoQInternalQuantity * CASE WHEN BoQ.BoQByTotal = 0 THEN 1 ELSE BoQ.BoQQuantity END) * Tmp.PercentAssigned) FROM BoQ LEFT JOIN temporaryWBS as Tmp ON BoQ.BoQHexIndex = Tmp.TaskIndex " & TheFilter2 & " AND BoQ.BoQForcedMode = 0 AND BoQ.BoQIsAMinute = 1 AND BoQ.BOQPosOnScreen >= 0"
                                    Dim AmountAlreadyAllocated As Double = myCmd2.ExecuteScalar
                                    If AmountAlreadyAllocated = 0 Then
                                        MsgBox(String.Format("Please check values in column '{0}' because their result is null so QDV cannot allocate amounts being in column {1}!", PercentToAllocateName, WBSExtraCosts), MsgBoxStyle.Exclamation, "", 0)
                                    Else
                                        ' Example: two rows, each with internal quantity 1 and
                                        ' extra cost 100, and shares 1 and 0. The total is 200,
                                        ' the weighted sum is 100, and the factor is 2. The first
                                        ' row then gets -100 + 100×1×2 = +100, and the second row
                                        ' gets -100, so the totals still balance.
                                        Dim CorrectionFactor As Double = AmountToAllocate / AmountAlreadyAllocated

                                        ' Each listed row first has its own extra cost removed,
                                        ' then its share of the rescaled extra cost added back,
                                        ' looked up per row with correlated subqueries on
                                        ' temporaryWBS.
                                        myCmd2.CommandText = "UPDATE BoQ SET BOQForcedSellingPricePerUnit = " & GetRoundSql("(BOQForcedSellingPricePerUnit - (SELECT AdditionalCostPerUnit FROM temporaryWBS tmp WHERE tmp.TaskIndex = BoQHexIndex) + ((SELECT AdditionalCostPerUnit FROM temporaryWBS tmp WHERE tmp.TaskIndex = BoQHexIndex) * (SELECT PercentAssigned FROM temporaryWBS tmp WHERE tmp.TaskIndex = BoQHexIndex) * @CorrectionFactor)) ", True, 0) & TheFilter2 & " and BoQForcedMode = 0 And BoQIsAMinute = 1 AND BoQ.BOQPosOnScreen >= 0 AND BoQHexIndex IN (SELECT TaskIndex FROM temporaryWBS)"

                                        AddParameter2Cmd(myCmd2, "@CorrectionFactor", DbType.Double, 8, CorrectionFactor)
                                        myCmd2.ExecuteNonQuery()
                                    End If
                                End If
                            Else
                                ' On a rejected row, every filtered row is marked with wrong
                                ' selling data and a full recalculation is requested. The method
                                ' then returns early, so no totals or coefficients are updated.
                                SQLiteExecNonQuery("UPDATE BoQ Set BOQSellingDataIsWrong = 1 " & TheFilter2 & " And BOQSellingDataIsWrong = 0", myCmd2)
                                MustRecalcAllBoQRows = True
                                myCmd2.Dispose()
                                Exit Sub
                            End If
                        End If
                    End If
                End If
            End If

            If SomeFieldsAreForcedForWBS Then
                Dim Hisame2 As Double = 0
                ' The difference forced prices make against the computed selling prices, over the
                ' forced visible minute rows. Example: a forced price of 110 against a computed
                ' 100, with quantity 5, gives 50.
                myCmd2.CommandText = "Select Sum((BOQForcedSellingPricePerUnit-BOQSellingPricePerUnit ) * BoQInternalQuantity * Case When BoQByTotal = 0 Then 1 Else BoQQuantity End) As ForcedPrice FROM BoQ " & TheFilter2 & " And BoQForcedMode <> 0 And BoQIsAMinute = 1 And BOQPosOnScreen >= 0"
                Hisame2 = myCmd2.ExecuteScalar
                DiffInducedByForcedWBS = Hisame2
                ' The CompensateInWBS flag decides which of the two global variables receives the
                ' difference; the other is written as 0.
                If CalculationFlags.GetFlag(clCalculationFlags.FL.CompensateInWBS) Then
                    WriteGlobalVariable("SYS_DiffInducedByForcedWBS", 1, 0, 1, False, True, False, False)
                    WriteGlobalVariable("SYS_CompensatedInWBS", 1, DiffInducedByForcedWBS, 1, False, True, False, False)
                Else
                    WriteGlobalVariable("SYS_DiffInducedByForcedWBS", 1, DiffInducedByForcedWBS, 1, False, True, False, False)
                    WriteGlobalVariable("SYS_CompensatedInWBS", 1, 0, 1, False, True, False, False)
                End If

                If CompensateForcedAmounts Then
                    myCmd2.CommandText = "Select Sum(BOQForcedSellingPricePerUnit * BoQInternalQuantity * Case When BoQByTotal = 0 Then 1 Else BoQQuantity End) As NonForcedPrice FROM BoQ " & TheFilter2 & " And BoQForcedMode = 0 And BoQIsAMinute = 1 And BOQPosOnScreen >= 0"
                    Dim NonForcedPrice As Object = myCmd2.ExecuteScalar
                    ' A null or zero non-forced total leaves nothing to scale, so the user is
                    ' warned and no prices change.
                    If NonForcedPrice Is Nothing OrElse IsDBNull(NonForcedPrice) OrElse CDbl(NonForcedPrice) = 0 Then
                        MyMsgBoxForAPI(My.Resources.CannotCompensateForcedPrNoRow, MsgBoxStyle.Exclamation, My.Resources.CannotCompensate, 0)
                    Else
                        Dim Cntot As Double = myCmd2.ExecuteScalar
                        ' Example: a non-forced total of 1000 and a forced difference of 50 give a
                        ' factor of 0.95. The non-forced rows lose 50 in all, and the overall
                        ' total stays the same.
                        Dim Factor As Double = (Cntot - Hisame2) / Cntot
                        If Cntot <> 0 Then
                            myCmd2.CommandText = "UPDATE BoQ Set BOQForcedSellingPricePerUnit = " & GetRoundSql("(BOQForcedSellingPricePerUnit * @Factor)", True, 0) & TheFilter2 & " And BoQForcedMode = 0"
                            AddParameter2Cmd(myCmd2, "@Factor", DbType.Double, 8, Factor)
                            myCmd2.ExecuteNonQuery()
                        End If
                    End If
                End If
            Else
                ' Without forced WBS rows, or on a single-task run, both global variables are
                ' reset to 0.
                DiffInducedByForcedWBS = 0
                WriteGlobalVariable("SYS_DiffInducedByForcedWBS", 1, 0, 1, False, True, False, False)
                WriteGlobalVariable("SYS_CompensatedInWBS", 1, 0, 1, False, True, False, False)
            End If

            ' Update SellingTotal price column and coefficient column
            If taskindex = "" Then
                ' 2) first compute sellingPricePerUnitAfterApplyingAllCoefficients
                If CalcCallOfContractsToo = True Then

                    ' Whole-estimate call-of-contract mode adjusts the factors before the five
                    ' BOQCoCValue columns are multiplied in.
                    If IdiqMode = IdiqModeKind.WholeEstimate Then
                        AdaptFactorsForWholeEstimate()
                    End If

                    SQLiteExecNonQuery("UPDATE BoQ Set BOQSPPerUnitAfterCoeffs = " & GetRoundSql("(BOQForcedSellingPricePerUnit * BOQCoCValue00 * BOQCoCValue01 * BOQCoCValue02 * BOQCoCValue03 * BOQCoCValue04)", True, 0) & TheFilter2, myCmd2)

                    ' The line totals are computed from the unit prices set above, so this has to
                    ' run after them.
                    SQLiteExecNonQuery("UPDATE BoQ Set BOQSellingTotalPrice = " & GetRoundSql("(BOQSellingPricePerUnit * BOQQuantity)", False, 0) & ", BOQForcedSellingTotalPrice = " & GetRoundSql("(BOQForcedSellingPricePerUnit * BOQQuantity)", False, 0) & ", BOQSPTotalAfterCoeffs = " & GetRoundSql("(BOQSPPerUnitAfterCoeffs * BOQQuantity)", False, 0) & TheFilter2, myCmd2)
                Else

                    SQLiteExecNonQuery("UPDATE BoQ Set BOQSellingTotalPrice =" & GetRoundSql("(BOQSellingPricePerUnit * BOQQuantity)", False, 0) & ", BOQForcedSellingTotalPrice = " & GetRoundSql("(BOQForcedSellingPricePerUnit * BOQQuantity)", False, 0) & TheFilter2, myCmd2)
                End If

                ' BOQCoeff is the ratio of forced selling price to cost price. Rows with zero cost
                ' get 0 in the next statement instead of a division.
                SQLiteExecNonQuery("UPDATE BoQ Set BOQCoeff = BOQForcedSellingPricePerUnit / BOQPricePerUnit " & TheFilter2 & " And BOQPricePerUnit <> 0", myCmd2)

                SQLiteExecNonQuery("UPDATE BoQ Set BOQCoeff = 0 " & TheFilter2 & " And BOQPricePerUnit = 0", myCmd2)

                ' Clears both error flags only on rows still marked with wrong selling data. The
                ' flag is reset only here, after a complete whole-estimate run.
                SQLiteExecNonQuery("UPDATE BoQ Set BOQDataIsWrong = 0, BOQSellingDataIsWrong = 0 " & TheFilter2 & " And BOQSellingDataIsWrong = 1", myCmd2)
                MustRecalcAllBoQRows = False
            End If
        End If
        myCmd2.Dispose()

    End Sub

    ''' <summary>
    ''' Warns the user, without changing any data, when fields needed by reports depend on
    ''' WBS-oriented or hosting-oriented calculations that do not fit a database of estimate or
    ''' linked tasks.
    ''' </summary>
    Public Sub CheckBaseAndFormulas()
        Dim IsHostingOriented As Boolean = False

        ' Any row whose own index differs from its parent link means the estimate uses parent-son
        ' links.
        If GetCount("from boq where progressstatementitbelongs = " & ProgressStatement & " and BoQHexIndex <> BoQLinkedToParent") > 0 Then
            IsHostingOriented = True
        End If

        Dim warningmsg As String
        Dim alternatewarning As String

        If DatabaseOfEstimate = True Or IsHostingOriented = True Then
            ' Only fields that need calculation for reports and also exist in the minutes columns
            ' are checked.
            For Each strFieldName In RowQueriesForAllReports.FieldsNeedCalcul.Keys
                If VarColsMinutes.ContainsKey(strFieldName) Then
                    Dim ColDef As ColumnDefiner = VarColsMinutes(strFieldName)

                    If DatabaseOfEstimate = True AndAlso ColDef.IsWBSOrHostingOriented Then
                        For Each strFieldName2 In DependencyTree(strFieldName).Successors
                            ' For each field, the first successor that is not itself host- or
                            ' WBS-oriented, apart from Quantity, triggers one warning, and then
                            ' the inner loop ends.
                            If DependencyTree(strFieldName2).ResultOfHostOrWBSOrientedCalc = False AndAlso strFieldName2 <> "Quantity" Then
                                If ColDef.IsWBSOriented(False) OrElse DependencyTree(strFieldName).ResultOfWBSOrientedCalc = True Then
                                    ' With this flag set, the WBS branch leaves the loop without
                                    ' any message.
                                    If CalculationFlags.GetFlag(ClCalculationFlags.FL.DontBringMessageWhenFormulaIsNotCompatibleWithLinksOfDb) Then Exit For
                                    warningmsg = String.Format(My.Resources.WBSFieldUsedInFormulas2, strFieldName, strFieldName2) & vbCrLf & My.Resources.NotCompatibleWithDatabaseOfEstimate
                                    MyMsgBoxForAPI(warningmsg, MsgBoxStyle.Exclamation, My.Resources.WarningX)
                                Else
                                    warningmsg = String.Format(My.Resources.HostingFieldUsedInFormulas, strFieldName, strFieldName2) & vbCrLf & My.Resources.NotCompatibleWithDatabaseOfEstimate
                                    MyMsgBoxForAPI(warningmsg, MsgBoxStyle.Exclamation, My.Resources.WarningX)
                                End If
                                Exit For
                            End If
                        Next
                    End If

                    ' check  if set is wbs oriented or hosting oriented and if there are parent-son links (mandatory for hosting oriented planners). If so, warn that that is not compatible
                    If IsHostingOriented AndAlso ColDef.IsWBSOriented(True) Then
                        Dim CallingField As String = ""
                        ' The first successor, if any, is named in the message as the calling
                        ' field; otherwise the name stays empty.
                        If DependencyTree(strFieldName).Successors.Count > 0 Then CallingField = DependencyTree(strFieldName).Successors(0)
                        If CalculationFlags.GetFlag(ClCalculationFlags.FL.DontBringMessageWhenFormulaIsNotCompatibleWithLinksOfDb) = False Then
                            warningmsg = String.Format(My.Resources.WBSFieldUsedInFormulas2, strFieldName, CallingField) & vbCrLf & My.Resources.NotCompatibleWithLinkedTasks
                            MyMsgBoxForAPI(warningmsg, MsgBoxStyle.Exclamation, My.Resources.WarningX)
                        End If
                    End If
                End If
            Next

            ' Only the first time-frame set is named, however many sets follow the planner.
            If SetsWithTimeFrameCurvesFollowingPlanner.Count > 0 Then
                Select Case GanttFeature
                    Case EGantt.Minutes
                        If DatabaseOfEstimate = True Then
                            warningmsg = String.Format(My.Resources.TimeframeFollowsHostingOrientedPlanner & vbCrLf & My.Resources.NotCompatibleWithDatabaseOfEstimate, SetsWithTimeFrameCurvesFollowingPlanner(0))
                            MyMsgBoxForAPI(warningmsg, MsgBoxStyle.Exclamation, My.Resources.WarningX)
                        End If
                    ' WBS-based Gantt modes can raise two separate messages, one for a database of
                    ' estimate and one for linked tasks.
                    Case EGantt.WBS, EGantt.WBSAndMinutes
                        If DatabaseOfEstimate = True Then
                            warningmsg = String.Format(My.Resources.TimeframeFollowsWBSOrientedPlanner & vbCrLf & My.Resources.NotCompatibleWithDatabaseOfEstimate, SetsWithTimeFrameCurvesFollowingPlanner(0))
                            MyMsgBoxForAPI(warningmsg, MsgBoxStyle.Exclamation, My.Resources.WarningX)
                        End If
                        If IsHostingOriented = True Then
                            alternatewarning = String.Format(My.Resources.TimeframeFollowsWBSOrientedPlanner & vbCrLf & My.Resources.NotCompatibleWithLinkedTasks, SetsWithTimeFrameCurvesFollowingPlanner(0))
                            MyMsgBoxForAPI(alternatewarning, MsgBoxStyle.Exclamation, My.Resources.WarningX)
                        End If
                    Case Else
                End Select

            End If
        End If
    End Sub

#End Region
#Region "Methods"

    ''' <summary>
    ''' Resets negotiation and efficiency coefficients that lie outside 0.05 to 5 back to 1. This is
    ''' done only for field sets where the coefficient column has no formula.
    ''' </summary>
    Private Sub EnsureNegotiationAndEfficiencyCoefficients()

        Dim MinutesSetOfFields As String = ""
        Dim WFsetOfFields As String = ""
        For Each ColDef As ColumnDefiner In VarColsMinutes.Values
            ' ensure first that both coefficients are equal to one
            If ColDef.HardColumnName = "CoefficientMT" AndAlso ColDef.ColumnXLFormula = "" Then
                ' Builds a quoted, comma-separated list for the SQL IN clause. Quotes are doubled,
                ' and a missing SetOfFields becomes an empty string. Example: sets A and B give
                ' "'A','B',".
                MinutesSetOfFields &= "'" & If(ColDef.SetOfFields, "").Replace("'", "''") & "',"
            End If
            If ColDef.HardColumnName = "CoefficientWF" AndAlso ColDef.ColumnXLFormula = "" Then
                WFsetOfFields &= "'" & If(ColDef.SetOfFields, "").Replace("'", "''") & "',"
            End If
        Next

        Dim myCmd2 As New SQLiteCommand("", EstimateConnection)
        Dim CheckRowsChanged As Integer = 0
        If MinutesSetOfFields <> "" Then
            ' Removes the trailing comma, so "'A','B'," becomes "'A','B'".
            MinutesSetOfFields = MinutesSetOfFields.TrimEnd(",")
            ' ExecuteNonQuery returns the number of rows it reset, and these counts are added up
            ' for the check at the end.
            myCmd2.CommandText = "Update DataMinutesMT set CoefficientMT = 1 Where SetOfFields IN (" & MinutesSetOfFields & ") AND (CoefficientMT < 0.05 Or coefficientMT > 5)"
            CheckRowsChanged += myCmd2.ExecuteNonQuery
        End If

        If WFsetOfFields <> "" Then
            WFsetOfFields = WFsetOfFields.TrimEnd(",")
            myCmd2.CommandText = "Update DataMinutesWF set CoefficientWF = 1 Where SetOfFields IN (" & WFsetOfFields & ") AND (CoefficientWF < 0.05 Or CoefficientWF > 5)"
            CheckRowsChanged += myCmd2.ExecuteNonQuery
        End If

        myCmd2.Dispose()

        ' Detail rows are flagged for recalculation only if at least one coefficient was actually
        ' reset.
        If CheckRowsChanged > 0 Then MustRecalcDetailRows = True

    End Sub

#End Region
End Class
End Namespace
