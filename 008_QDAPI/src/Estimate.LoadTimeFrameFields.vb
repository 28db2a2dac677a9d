' Fills the time-frame area of an estimate worksheet with totals from the SQLite estimate
' database, and keeps ratio formulas in its columns. LoadTimeFrameFields first zeroes, or re-seeds
' with formulas, the value cells of three equally sized row blocks (core, hat and options). It
' then builds one SQL aggregation per block and measure and hands each to LoadTimeFrameFieldsPart,
' which writes the grouped totals into the row whose column 0 holds the matching kind. All methods
' share one layout: blocks of nbrows rows that start at zero-based row 11 and are separated by 3
' rows. FillCoefficientFormulas builds a column formula and passes it to CorrectFormula, which
' copies it down each of those blocks.
Imports SpreadsheetGear
Imports SpreadsheetGear.Advanced.Cells
Imports System.Data.SQLite
Imports QDAPI.Common
Imports Qdv.CommonAPI

Namespace QDAPI
Partial Class Estimate
    Implements IDisposable

#Region "Fields"
#End Region

#Region "Database"
#End Region

    ''' <summary>
    ''' Does nothing unless ForPLDetail is true or the cost-and-time-details flag is set. The text
    ''' of IV2 picks one of two layouts: "TIMEFRAMEW" has separate time and cost column blocks, and
    ''' any other value has a single value block that starts at column 8.
    ''' </summary>
    Public Sub LoadTimeFrameFields(worksheet As IWorksheet, ForPLDetail As Boolean)
        If ForPLDetail OrElse CalculationFlags.GetFlag(clCalculationFlags.FL.CostAndTimeDetailsForTimeframes) Then
            Dim MissingKinds As New List(Of String)
            Dim PartQuery As String = ""
            Dim progressindex As Integer = 0L
            Dim nbrows As Integer = GetNbOfRows(worksheet)
            Dim LastCol As Integer = GetLastNonRemovableColumn(worksheet)

            Dim Values As IValues = worksheet

            ' Quantity is pasted into every SUM. The hat and options variants later rewrite its
            ' column names by plain text replacement, so its wording must stay in step with those
            ' Replace calls.
            Dim Quantity = "Quantity * BoQInternalQuantity"
            If DatabaseOfEstimate Then
                ' Only this expression mentions QuantityInBase, so the QuantityInBaseFromHat and
                ' QuantityInBaseOfOptions replacements below change the queries only when
                ' DatabaseOfEstimate is true.
                Quantity = "CASE WHEN TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' THEN QuantityInBase ELSE Quantity * BoQInternalQuantity END"
            End If

            Dim SetOfFields As String = worksheet.Cells("IV4").Text
            Dim SOFI = GetSetOfFieldInfo(SetOfFields)
            ' Single quotes are doubled because the name is spliced into SQL string literals
            ' below.
            Dim SetOfFieldsInQuery As String = Replace(SetOfFields, "'", "''")
            If worksheet.Cells("IV2").Text = "TIMEFRAMEW" Then
                worksheet.Unprotect("")
                ' Columns from 12 onward hold three blocks of nbtimeframes columns each. With
                ' LastCol = 41 this gives 10 per block, so the second block is columns 22-31 and
                ' the third is 32-41; the first block isn't touched here.
                Dim nbtimeframes As Integer = (LastCol - 11) / 3

                Dim firstrow As Integer = 11
                For progressindex = firstrow To firstrow + nbrows - 1
                    If Not RowIsAHeaderRow(worksheet, progressindex) Then
                        ' The second column block is reset to 0 on every non-header row, so rows
                        ' with no query result show zero.
                        worksheet.Cells(progressindex, 12 + nbtimeframes, progressindex, 12 + nbtimeframes * 2 - 1).Value = 0
                        If SOFI.DataType = EDataType.CostAndTime Then
                            worksheet.Cells(progressindex, 12 + nbtimeframes * 2, progressindex, 12 + nbtimeframes * 3 - 1).Value = 0
                        Else
                            ' For other data types the third block holds formulas. Every row after
                            ' each block's first row receives a copy of row 11's formulas, with
                            ' relative references shifting to the target row, while each block's
                            ' own first row keeps what it has.
                            If progressindex > firstrow Then
                                'we fill the buildup cost and price with a copy of the first row
                                worksheet.Cells(11, 12 + nbtimeframes * 2, 11, 12 + nbtimeframes * 3 - 1).Copy(
                                    worksheet.Cells(progressindex, 12 + nbtimeframes * 2, progressindex, 12 + nbtimeframes * 3 - 1),
                                    PasteType.Formulas, PasteOperation.None, False, False)
                            End If
                        End If
                    End If
                Next
                ' Skips the nbrows rows of the previous block plus 3 separator rows. With nbrows =
                ' 20 the blocks start at rows 11, 34 and 57, the same offsets
                ' LoadTimeFrameFieldsPart and CorrectFormula compute.
                firstrow += nbrows + 3
                For progressindex = firstrow To firstrow + nbrows - 1
                    If Not RowIsAHeaderRow(worksheet, progressindex) Then
                        worksheet.Cells(progressindex, 12 + nbtimeframes, progressindex, 12 + nbtimeframes * 2 - 1).Value = 0
                        If SOFI.DataType = EDataType.CostAndTime Then
                            worksheet.Cells(progressindex, 12 + nbtimeframes * 2, progressindex, 12 + nbtimeframes * 3 - 1).Value = 0
                        Else
                            If progressindex > firstrow Then
                                'we fill the buildup cost and price with a copy of the first row
                                worksheet.Cells(11, 12 + nbtimeframes * 2, 11, 12 + nbtimeframes * 3 - 1).Copy(
                                    worksheet.Cells(progressindex, 12 + nbtimeframes * 2, progressindex, 12 + nbtimeframes * 3 - 1),
                                    PasteType.Formulas, PasteOperation.None, False, False)
                            End If
                        End If
                    End If
                Next
                firstrow += nbrows + 3
                For progressindex = firstrow To firstrow + nbrows - 1
                    If Not RowIsAHeaderRow(worksheet, progressindex) Then
                        worksheet.Cells(progressindex, 12 + nbtimeframes, progressindex, 12 + nbtimeframes * 2 - 1).Value = 0
                        If SOFI.DataType = EDataType.CostAndTime Then
                            worksheet.Cells(progressindex, 12 + nbtimeframes * 2, progressindex, 12 + nbtimeframes * 3 - 1).Value = 0
                        Else
                            If progressindex > firstrow Then
                                'we fill the buildup cost and price with a copy of the first row
                                worksheet.Cells(11, 12 + nbtimeframes * 2, 11, 12 + nbtimeframes * 3 - 1).Copy(
                                    worksheet.Cells(progressindex, 12 + nbtimeframes * 2, progressindex, 12 + nbtimeframes * 3 - 1),
                                    PasteType.Formulas, PasteOperation.None, False, False)
                            End If
                        End If
                    End If
                Next
                worksheet.Protect("")

                'core estimate
                Dim query As String = "SELECT d.PlannerKindID as KindID, det.Position as Position,"
                ' For each kind and period position, time is the quantity times the period input
                ' times TimeperBasicUnit when CostOnly is 0, times the time-frame rate when
                ' CostOnly is 2, and zero otherwise.
                query += " SUM(" & Quantity & "* det.Value * CASE WHEN CostOnly = 0 THEN w.TimeperBasicUnit ELSE CASE WHEN CostOnly = 2 THEN t.timerate ELSE 0 END END) as Total "
                ' The inner joins drop any line whose kind has no Workforce row, or no
                ' TimeFrameRates row at that position, for this set of fields.
                query += " From Boq b Inner Join Minutes m On b.BoQLinkedToParent = m.TaskIndex Inner Join DataMinutesPL d ON m.RowID = d.IDInMinutes AND d.SetOfFields = '" & SetOfFieldsInQuery & "' Inner Join DataMinutesPLDetail det ON m.RowID = det.IDInMinutes AND det.ColumnID = '" & SetOfFieldsInQuery & "_InputPerUnitPeriods' Inner Join Workforce w On d.PlannerKindID = w.TimeKindID AND w.SetOfFields = '" & SetOfFieldsInQuery & "' Inner Join TimeFrameRates t ON d.PlannerKindID = t.TimeKindID AND t.SetOfFields = '" & SetOfFieldsInQuery & "' and det.Position = t.Position "
                ' Excludes the task index written as all Z's. The hat query below swaps this exact
                ' text for an IN list, so the two strings must match character for character.
                query += " Where b.ProgressStatementItBelongs = " & ProgressStatement & " AND m.ProgressStatementItBelongs = " & ProgressStatement & " AND m.Linenumber > 0 AND m.ReferenceToInternalArticle = '' AND m.Taskindex <> 'ZZZZZZZZZZZZZZZZZZZZZZZZ'"
                ' The ordering by kind then position is required, because LoadTimeFrameFieldsPart
                ' consumes consecutive rows of the same kind in one pass.
                query += " Group by d.PlannerKindID, det.Position Order By d.PlannerKindID, det.Position"
                ' Time totals go to the second column block, one column per position
                ' (NrColsInBlock = 1).
                LoadTimeFrameFieldsPart(query, 0, nbrows, Values, worksheet, MissingKinds, 12 + nbtimeframes, 1, LastCol)

                Dim CostQuery As String = "SELECT d.PlannerKindID as KindID, det.Position as Position,"
                ' Cost uses FixedRateOrFactor when NoEscalation is 1 and the time-frame rate
                ' otherwise. That is multiplied by TimeperBasicUnit when CostOnly is 0, by
                ' CurrencyRateWF when it is 1, and by CurrencyRateWF times CostPerUnitPL for any
                ' other value.
                CostQuery += " SUM(" & Quantity & "* det.Value * CASE WHEN NoEscalation = 1 THEN FixedRateOrFactor ELSE t.TimeRate END * CASE WHEN CostOnly = 0 THEN w.TimeperBasicUnit ELSE CASE WHEN CostOnly = 1 THEN w.CurrencyRateWF ELSE w.CurrencyRateWF * d.CostPerUnitPL END END) as Total "
                CostQuery += " From Boq b Inner Join Minutes m On b.BoQLinkedToParent = m.TaskIndex Inner Join DataMinutesPL d ON m.RowID = d.IDInMinutes AND d.SetOfFields = '" & SetOfFieldsInQuery & "' Inner Join DataMinutesPLDetail det ON m.RowID = det.IDInMinutes AND det.ColumnID = '" & SetOfFieldsInQuery & "_InputPerUnitPeriods' Inner Join Workforce w On d.PlannerKindID = w.TimeKindID AND w.SetOfFields = '" & SetOfFieldsInQuery & "' Inner Join TimeFrameRates t ON d.PlannerKindID = t.TimeKindID AND t.SetOfFields = '" & SetOfFieldsInQuery & "' and det.Position = t.Position "
                CostQuery += " Where b.ProgressStatementItBelongs = " & ProgressStatement & " AND m.ProgressStatementItBelongs = " & ProgressStatement & " AND m.Linenumber > 0 AND m.ReferenceToInternalArticle = '' AND m.Taskindex <> 'ZZZZZZZZZZZZZZZZZZZZZZZZ'"

                If SOFI.DataType = EDataType.Time Then
                    ' For time-only sets, lines with CostOnly 0 contribute nothing to cost.
                    CostQuery += " AND CostOnly IN (1,2)"
                End If

                CostQuery += " Group by d.PlannerKindID, det.Position Order By d.PlannerKindID, det.Position"
                ' Cost totals go to the third column block.
                LoadTimeFrameFieldsPart(CostQuery, 0, nbrows, Values, worksheet, MissingKinds, 12 + nbtimeframes * 2, 1, LastCol)
                'hat estimate
                If Hat Then
                    ' The hat variant keeps the rest of the query and selects only the two marker
                    ' task indexes instead of excluding the Z one; its results land in block 1.
                    PartQuery = query.Replace("AND m.Taskindex <> 'ZZZZZZZZZZZZZZZZZZZZZZZZ'", "AND m.Taskindex IN('ZZZZZZZZZZZZZZZZZZZZZZZZ','YYYYYYYYYYYYYYYYYYYYYYYY')")
                    PartQuery = PartQuery.Replace("QuantityInBase", "QuantityInBaseFromHat")
                    LoadTimeFrameFieldsPart(PartQuery, 1, nbrows, Values, worksheet, MissingKinds, 12 + nbtimeframes, 1, LastCol)

                    PartQuery = CostQuery.Replace("AND m.Taskindex <> 'ZZZZZZZZZZZZZZZZZZZZZZZZ'", "AND m.Taskindex IN('ZZZZZZZZZZZZZZZZZZZZZZZZ','YYYYYYYYYYYYYYYYYYYYYYYY')")
                    PartQuery = PartQuery.Replace("QuantityInBase", "QuantityInBaseFromHat")
                    LoadTimeFrameFieldsPart(PartQuery, 1, nbrows, Values, worksheet, MissingKinds, 12 + nbtimeframes * 2, 1, LastCol)
                End If
                'options
                PartQuery = query.Replace("BoQInternalQuantity", "(BOQInternalQuantityWithOptions-BoQInternalQuantity)").Replace("QuantityInBase", "QuantityInBaseOfOptions")
                ' The options variant multiplies by the difference between the quantity with
                ' options and without, so block 2 receives only the increment the options add. For
                ' example, 12 with options and 10 without gives a factor of 2.
                LoadTimeFrameFieldsPart(PartQuery, 2, nbrows, Values, worksheet, MissingKinds, 12 + nbtimeframes, 1, LastCol)

                PartQuery = CostQuery.Replace("BoQInternalQuantity", "(BOQInternalQuantityWithOptions-BoQInternalQuantity)").Replace("QuantityInBase", "QuantityInBaseOfOptions")
                LoadTimeFrameFieldsPart(PartQuery, 2, nbrows, Values, worksheet, MissingKinds, 12 + nbtimeframes * 2, 1, LastCol)
            Else
                ' In the single-block layout, every non-header row of all three blocks is zeroed
                ' from column 8 through LastCol before the totals are written.
                worksheet.Unprotect("")
                Dim firstrow As Integer = 11
                For progressindex = firstrow To firstrow + nbrows - 1
                    If Not RowIsAHeaderRow(worksheet, progressindex) Then
                        worksheet.Cells(progressindex, 8, progressindex, LastCol).Value = 0
                    End If
                Next
                firstrow += nbrows + 3
                For progressindex = firstrow To firstrow + nbrows - 1
                    If Not RowIsAHeaderRow(worksheet, progressindex) Then
                        worksheet.Cells(progressindex, 8, progressindex, LastCol).Value = 0
                    End If
                Next
                firstrow += nbrows + 3
                For progressindex = firstrow To firstrow + nbrows - 1
                    If Not RowIsAHeaderRow(worksheet, progressindex) Then
                        worksheet.Cells(progressindex, 8, progressindex, LastCol).Value = 0
                    End If
                Next
                worksheet.Protect("")

                'core
                Dim query As String = "SELECT d.PlannerKindID as KindID, det.Position as Position,"
                ' Converts by the currency's rate. The left join leaves c.CurrencyRate NULL when
                ' the line's currency isn't in Currency, and those lines count at rate 1.0.
                query += " SUM(" & Quantity & "* det.Value * CASE WHEN c.CurrencyRate is NULL THEN 1.0 ELSE c.CurrencyRate END) as Total "
                query += " From Boq b Inner Join Minutes m On b.BoQLinkedToParent = m.TaskIndex Inner Join DataMinutesPL d ON m.RowID = d.IDInMinutes AND d.SetOfFields = '" & SetOfFieldsInQuery & "' Inner Join DataMinutesPLDetail det ON m.RowID = det.IDInMinutes AND det.ColumnID = '" & SetOfFieldsInQuery & "_InputPerUnitPeriods' Left Join Currency c On d.CurrencyPL = c.CurrencyID"
                query += " Where b.ProgressStatementItBelongs = " & ProgressStatement & " AND m.ProgressStatementItBelongs = " & ProgressStatement & " AND m.Linenumber > 0 AND m.ReferenceToInternalArticle = '' AND m.Taskindex <> 'ZZZZZZZZZZZZZZZZZZZZZZZZ'"
                query += " Group by d.PlannerKindID, det.Position Order By d.PlannerKindID, det.Position"
                ' Position p goes to column 8 + p.
                LoadTimeFrameFieldsPart(query, 0, nbrows, Values, worksheet, MissingKinds, 8, 1, LastCol)
                If Hat Then
                    PartQuery = query.Replace("AND m.Taskindex <> 'ZZZZZZZZZZZZZZZZZZZZZZZZ'", "AND m.Taskindex IN('ZZZZZZZZZZZZZZZZZZZZZZZZ','YYYYYYYYYYYYYYYYYYYYYYYY')")
                    PartQuery = PartQuery.Replace("QuantityInBase", "QuantityInBaseFromHat")
                    LoadTimeFrameFieldsPart(PartQuery, 1, nbrows, Values, worksheet, MissingKinds, 8, 1, LastCol)
                End If
                'options
                PartQuery = query.Replace("BoQInternalQuantity", "(BOQInternalQuantityWithOptions-BoQInternalQuantity)").Replace("QuantityInBase", "QuantityInBaseOfOptions")
                LoadTimeFrameFieldsPart(PartQuery, 2, nbrows, Values, worksheet, MissingKinds, 8, 1, LastCol)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the query into a DataTable and writes each Total into the row of block Part whose
    ''' column-0 text matches KindID, at column StartCol + Position * NrColsInBlock. Rows must
    ''' arrive grouped by KindID, since all consecutive rows of one kind go to the row found for the
    ''' first of them. Kinds with no matching row are added once to MissingKinds; the caller sees
    ''' them because the list object is shared.
    ''' </summary>
    Private Sub LoadTimeFrameFieldsPart(query As String, Part As Integer, ByRef nbrows As Integer, ByRef Values As IValues, worksheet As IWorksheet, ByVal MissingKinds As List(Of String), StartCol As Integer, NrColsInBlock As Integer, LastCol As Integer)
        Dim tblLeesPlanning = New DataTable()
        Using ReadPlanning As SQLiteCommand = New SQLiteCommand(query, EstimateConnection)
            Using adapter = New SQLiteDataAdapter(ReadPlanning)
                adapter.Fill(tblLeesPlanning)
            End Using
        End Using

        Dim ExtraRowsPerPart = 3
        ' Uses the caller's block layout: block 1 starts nbrows + 3 rows after block 0.
        Dim firstrow As Integer = 11 + (nbrows + ExtraRowsPerPart) * Part
        Dim Kolom As Integer
        For Regelprogress = 0 To tblLeesPlanning.Rows.Count - 1
            Dim PlanningRow As DataRow = tblLeesPlanning.Rows(Regelprogress)
            Dim gevonden As Boolean = False
            Dim PlannerKindToFill As String = CStr(PlanningRow("KindID"))
            Dim Progressindex As Integer
            For Progressindex = firstrow To firstrow + nbrows - 1
                ' The sheet text is trimmed and upper-cased, but the query's KindID is only
                ' upper-cased, so surrounding spaces in the database value prevent a match.
                Dim mogelijkekind As String = GetTextFromCell2(worksheet, Progressindex, 0, "").ToUpper.Trim
                ' Empty kind cells are skipped, except on the block's first row.
                If mogelijkekind = "" And Progressindex > firstrow Then
                    Continue For
                End If
                ' An empty KindID matches the block's first row whatever that row contains, since
                ' both skips are bypassed there.
                If PlannerKindToFill.ToUpper <> "" And PlannerKindToFill.ToUpper <> mogelijkekind Then
                    Continue For
                End If
                gevonden = True
                ' Writes every consecutive result row with this KindID to the same sheet row.
                ' Example: rows (A,0,5), (A,1,7), (B,0,2) with StartCol 22 put 5 in column 22 and
                ' 7 in column 23 of A's row, then leave Regelprogress at 2.
                While PlanningRow("KindID") = PlannerKindToFill
                    Dim IndexInBlock As Integer = CInt(PlanningRow("Position"))
                    Kolom = StartCol + IndexInBlock * NrColsInBlock
                    ' Positions that would land beyond LastCol are dropped without notice.
                    If Kolom <= LastCol Then
                        SetNumberInSheet(Values, Progressindex, Kolom, CDbl(PlanningRow("Total")))
                    End If
                    Regelprogress += 1
                    If Regelprogress >= tblLeesPlanning.Rows.Count Then
                        Exit While
                    End If
                    PlanningRow = tblLeesPlanning.Rows(Regelprogress)
                End While
                ' Steps back one because the outer For increments Regelprogress again, so the next
                ' pass starts at the first row of the next kind.
                Regelprogress -= 1
                Exit For
            Next
            ' When no row matches, only this one result row was consumed, so the remaining rows of
            ' the same kind are tried one at a time; Contains keeps the kind listed once.
            If Not gevonden Then
                If Not MissingKinds.Contains(PlannerKindToFill) Then
                    MissingKinds.Add(PlannerKindToFill)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes into CoefficientCol, row by row, a ratio of DestCol to SourceCol in all three blocks
    ''' including the total row, then switches the column's number format to or from percentages to
    ''' match. Example with source 200 and destination 150: percentage mode shows 1 - 150/200 =
    ''' 0.25, and ratio mode shows 0.75.
    ''' </summary>
    Private Sub FillCoefficientFormulas(worksheet As IWorksheet, nbrows As Integer, firstrow As Integer, CoefficientCol As Integer, SourceCol As Integer, DestCol As Integer, AsPercentage As Boolean)
        Dim Formula As String
        If SourceCol = 0 Or DestCol = 0 Then
            ' A zero column index means a side is absent, so every cell shows #N/A. This formula
            ' has no {0} placeholder, so the row formatting in CorrectFormula leaves it unchanged.
            Formula = "=NA()"
        Else
            If AsPercentage Then
                ' "12" becomes the {0} row placeholder that CorrectFormula fills, and commas
                ' become ListSeparator so the formula parses under the current list separator. The
                ' result is 0 when the source is 0 or when both cells are equal.
                Formula = "=IF(SRC12<>0,IF(DST12<>SRC12,1-DST12/SRC12,0),0)".Replace("12", "{0}").Replace(",", ListSeparator)
            Else
                Formula = "=IF(SRC12<>0,IF(DST12<>SRC12,DST12/SRC12,0),0)".Replace("12", "{0}").Replace(",", ListSeparator)
            End If
        End If
        ' SRC and DST are replaced after "12", so the column letters are joined to the {0}
        ' placeholder and the formula points to the block's first row in those columns.
        Formula = Formula.Replace("SRC", Common.GetColumnAsLetters(SourceCol))
        Formula = Formula.Replace("DST", Common.GetColumnAsLetters(DestCol))
        CorrectFormula(worksheet, nbrows, firstrow, Formula, CoefficientCol, True)

        If AsPercentage Then
            ' The format of the first row is applied to the whole column, with "%" added at the
            ' end of every section split by ";". This is skipped if the format
            ' already ends in "%".
            If Not worksheet.Cells(firstrow, CoefficientCol).NumberFormat.EndsWith("%") Then
                ' Example: "0.00;-0.00" becomes "0.00%;-0.00%".
                worksheet.Cells(0, CoefficientCol).EntireColumn.NumberFormat = worksheet.Cells(firstrow, CoefficientCol).NumberFormat.Replace(";", "%;") & "%"
            End If
        Else
            If worksheet.Cells(firstrow, CoefficientCol).NumberFormat.EndsWith("%") Then
                ' Reverses the percentage form: "0.00%;-0.00%" becomes "0.00;-0.00".
                worksheet.Cells(0, CoefficientCol).EntireColumn.NumberFormat = worksheet.Cells(firstrow, CoefficientCol).NumberFormat.Replace("%;", ";").TrimEnd("%")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Puts the formula in the first row of each block, with {0} and {1} filled with the 1-based
    ''' numbers of the block's first and last rows (hence the +1 on the zero-based indexes). It then
    ''' copies the formula down, so relative references follow each row.
    ''' </summary>
    Private Sub CorrectFormula(Worksheet As IWorksheet, nbrows As Integer, firstrow As Integer, ByVal formula As String, Column As Integer, AlsoTotalrows As Boolean, Optional ByVal OnlyCoreEstimate As Boolean = False)
        Dim BLRij As Integer = firstrow
        ' The range is inclusive, so it covers nbrows + 1 rows, or nbrows + 2 with AlsoTotalrows.
        ' With firstrow 11, nbrows 20 and total rows, it ends at row 32.
        Dim EIRij As Integer = firstrow + nbrows
        If AlsoTotalrows Then EIRij += 1
        Worksheet.Cells(BLRij, Column).Formula = String.Format(formula, BLRij + 1, EIRij + 1)
        ' Pasting formulas and number formats also carries the first cell's format down the block.
        Worksheet.Cells(BLRij, Column).Copy(Worksheet.Cells(BLRij, Column, EIRij, Column), PasteType.FormulasAndNumberFormats, PasteOperation.None, False, False)

        ' With OnlyCoreEstimate only block 0 is written. Otherwise blocks 1 and 2 follow at
        ' offsets of nbrows + 3, for example rows 34-55 and 57-78 in the example above.
        If Not OnlyCoreEstimate Then
            BLRij += nbrows + 3
            EIRij += nbrows + 3
            Worksheet.Cells(BLRij, Column).Formula = String.Format(formula, BLRij + 1, EIRij + 1)
            Worksheet.Cells(BLRij, Column).Copy(Worksheet.Cells(BLRij, Column, EIRij, Column), PasteType.FormulasAndNumberFormats, PasteOperation.None, False, False)

            BLRij += nbrows + 3
            EIRij += nbrows + 3
            Worksheet.Cells(BLRij, Column).Formula = String.Format(formula, BLRij + 1, EIRij + 1)
            Worksheet.Cells(BLRij, Column).Copy(Worksheet.Cells(BLRij, Column, EIRij, Column), PasteType.FormulasAndNumberFormats, PasteOperation.None, False, False)
        End If
    End Sub

End Class
End Namespace
