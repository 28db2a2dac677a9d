' Expands a referenced set of estimate lines into a calculation worksheet, scales each line's
' quantity by its parents' quantities, and then lets the spreadsheet aggregate those lines into
' one result for the hosting row. The top-level call (level 1) publishes hosting-row values as
' workbook names and loads the line range from the database once per view. For each loaded line it
' either recurses into another referenced set or writes the line's field values into the next
' worksheet row, advancing the shared ByRef row counter. Static variables hold the chain of
' references being expanded and the quantity reached at each depth, and all recursive calls under
' one top-level call share them. Once every row is written, level 1 puts Sum, Val, Min or Max
' formulas into the result row, recalculates, passes the results to AdaptWithResultsOfCalc, and
' copies some kind and currency IDs from the set's first line onto the hosting row.
Imports LorsaTro.Common
Imports Qdv.CommonApi
Imports SpreadsheetGear
Imports System.Data.SQLite
Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable
#Region "Private fields"

#Region "Helper flags to take care of throughput and qtty factor and long locals"
#End Region
#End Region
#Region "Private methods"
    ''' <summary>
    ''' Recursive worker: level 1 is the entry call and deeper levels are nested referenced sets.
    ''' Row is the zero-based worksheet row where the next line is written; it is shared by
    ''' reference, so siblings and nested sets append one after another. StartingDepth is the depth
    ''' at which this set's head line sits. The last argument is the local throughput handed down by
    ''' the parent line, and it is used to divide the first line's quantity.
    ''' </summary>
    Private Function CalcReferencedRow(queries As RowQueries, Quantity As Double, _
                              Reference As String, StartingDepth As Integer, ByRef row As Integer, _
                              MinLineNr As Integer, MaxLineNr As Integer, _
                              level As Integer, Reinit As Boolean, _
                              HostingRow() As DataRow, StoreResult As Boolean, _
                              AllowCyclicSets As Boolean, _
                              HostingDetailTable As Dictionary(Of String, Dictionary(Of Integer, Double)), _
                              HostingViewFields As Dictionary(Of String, Integer), _
                              OnlyFirstLevel As Boolean, _
                              passedHostingRowLocalThroughtput As Double) As Boolean
        ''' <summary>
        ''' Hardcoded to avoid potential spreadsheet parameter conflicts
        ''' </summary>
        ''' <remarks></remarks>
        Static CommaString As Char = ","
        ' Holds the references on the current recursion path from the top-level set down to this
        ' call, and is used to detect cycles.
        Static VarDepths As List(Of String)
        Static VarDepth As Integer
        ' Each top-level call starts a fresh path, because the list is Static and would otherwise
        ' keep entries left over from an earlier expansion.
        If level = 1 Then
            VarDepths = New List(Of String)()
            VarDepth = 0
        End If
        ' A reference already on the path would expand into itself. The error reports the whole
        ' chain; for example A, then B, then A again gives "A -> B -> A". When cycles are allowed,
        ' the repeated set is skipped and nothing is written for it.
        If VarDepths.Contains(Reference) Then
            If Not AllowCyclicSets Then
                Dim ThePath As String = ""
                For Each Ref In VarDepths
                    ThePath &= Ref & " -> "
                Next
                ThePath &= Reference
                Throw New QDAPIException(30179) With {.TaskIndex = ThePath}
            End If
        Else
            VarDepths.Add(Reference)
            ' Selling-price expansion uses the all-fields query set, so the worksheet layout is
            ' the same as for a full calculation.
            If queries Is RowQueriesForSellingPrices Then
                queries = RowQueriesForAll
            End If
            ' A top-level range that spans several lines and starts at depth 0 is shifted to depth
            ' 1. Its head line then gets a slot of its own, and its children sit deeper.
            If level = 1 And MinLineNr <> MaxLineNr And StartingDepth = 0 Then
                StartingDepth = 1
            End If
            ' Quantity multiplier reached at each depth. Each depth reads the slot of its parent
            ' depth (DepthIndex - 1). The array starts with 21 slots and grows whenever a deeper
            ' index is needed.
            Static QuantityCalculated(20) As Double
            Dim DepthIndex As Integer = StartingDepth
            Dim mustHandleFlag As Boolean = False
            With queries ' RowQueriesForAll
                If level = 1 Then
                    ' The requested quantity goes into the named cell "Quantity", so formulas can
                    ' refer to it. Line quantities below are relative to a multiplier of 1.
                    .CalculationWorkbook2.Names("Quantity").RefersToRange.Value = Quantity
#Region "Create all Worbook level Hosting Refs"
                    If queries IsNot RowQueriesForCosts AndAlso queries IsNot RowQueriesForReports Then
                        .CalculationWorkbook2.Names("IsGroupHeader").RefersToRange.Value = HostingRow(HostingViewFields("IsGroupHeader"))("IsGroupHeader")
                    End If
                    For Each CalcMapEntry In .AllFields.Values
                        If (Not CalcMapEntry.formula) AndAlso CalcMapEntry.IsWBSOrHostingOriented Then
                            Select Case CalcMapEntry.fieldformat
                                Case FieldFormat.date
                                    ' If the Julian-day conversion fails, for example because the
                                    ' column holds DBNull, the exception is swallowed and this
                                    ' default serial is published.
                                    Dim myCalcDate As Double = 2.0
                                    Try
                                        myCalcDate = Common.DateTimeFromJulianDay(CDbl(HostingRow(HostingViewFields(CalcMapEntry.ColumnID))(CalcMapEntry.ColumnID)), 0).ToOADate
                                    Catch ex As Exception
                                    End Try
                                    ' Double.ToString follows the current culture, so a decimal
                                    ' comma is turned into a point so that the name's formula
                                    ' parses. For example, 1234,5 becomes =1234.5.
                                    .CalculationWorkbook2.Names.Add(CalcMapEntry.ColumnID, "=" & myCalcDate.ToString.Replace(",", "."))
                                Case FieldFormat.money, FieldFormat.number
                                    .CalculationWorkbook2.Names.Add(CalcMapEntry.ColumnID, "=" & HostingRow(HostingViewFields(CalcMapEntry.ColumnID))(CalcMapEntry.ColumnID).ToString.Replace(",", "."))
                                Case FieldFormat.text
                                    ' Text is published as a quoted string literal with embedded
                                    ' quotes doubled. For example, He said "hi" becomes ="He said
                                    ' ""hi""".
                                    .CalculationWorkbook2.Names.Add(CalcMapEntry.ColumnID, "=""" & HostingRow(HostingViewFields(CalcMapEntry.ColumnID))(CalcMapEntry.ColumnID).ToString.Replace("""", """""") & """")
                            End Select
                        End If
                    Next
#End Region
                    ' Grows the array with 20 spare slots so the starting depth fits, then sets
                    ' the top multiplier to 1.
                    If UBound(QuantityCalculated) < DepthIndex Then
                        ReDim Preserve QuantityCalculated(DepthIndex + 20)
                    End If
                    QuantityCalculated(DepthIndex) = 1.0
                Else
                    If mustHandleThroughPut OrElse mustHandleQuantityFactor OrElse mustHandleLocalThroughput Then
                        mustHandleFlag = True
                    End If
                End If
                ' Lines are loaded and written only when Reinit is set. Without it, a level-1 call
                ' only recalculates and stores, reusing what is already in the sheet.
                If Reinit Then

                    ' One table per view. A view with an empty query gets no rows and is skipped
                    ' when the rows are read.
                    Dim Rows(.Views.Count - 1) As DataTable
                    For ViewIndex As Integer = 0 To .Views.Count - 1
                        Rows(ViewIndex) = New DataTable
                        If .TheQuery(ViewIndex) <> "" Then
                            ' Selects the lines of the current progress statement for the fixed
                            ' TaskIndex value shown, within the inclusive line-number range of
                            ' this set.
                            .daCalcRowsMinutes(ViewIndex).SelectCommand.CommandText = .TheQuery(ViewIndex) & _
                            " WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & _
                            " AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY'" & " AND LineNumber >= " & CStr(MinLineNr) & _
                                " AND LineNumber <= " & CStr(MaxLineNr)
                            .daCalcRowsMinutes(ViewIndex).Fill(Rows(ViewIndex))
                        End If
                    Next
                    ' mysetdepth is the head line's SetDepth and thisrowid is the RowID of the
                    ' current line in view 0. Both carry over between iterations of the loop
                    ' below.
                    Dim mysetdepth As Integer
                    Dim thisrowid As Integer
                    ' The row count of view 0 drives the loop. The other views are read at the
                    ' same position, so their queries must return the same lines in the same
                    ' order.
                    For CntRow As Integer = 0 To Rows(0).Rows.Count - 1
                        Dim InfoRows(.Views.Count) As DataRow

                        For ViewIndex As Integer = 0 To .Views.Count - 1
                            If .TheQuery(ViewIndex) = "" Then Continue For
                            InfoRows(ViewIndex) = Rows(ViewIndex).Rows(CntRow)
                            If ViewIndex = 0 Then
                                thisrowid = InfoRows(0).Item("RowID")
                            Else
                                ' A RowID mismatch between views only shows a development message.
                                ' Processing continues with the rows as they are.
                                If thisrowid <> InfoRows(ViewIndex).Item("RowID") Then
                                    Common.MyMsgBoxForAPI("Info for development only: RowID does not match!", MsgBoxStyle.Exclamation, "", 0)
                                End If
                            End If
                        Next
                        Dim DetailTable As Dictionary(Of String, Dictionary(Of Integer, Double))
                        DetailTable = Nothing
                        If _TimeFrameUsed Then
                            DetailTable = GetDetailTable(thisrowid, False)
                        End If
                        ' The first loaded line is the head of the set. Its SetDepth becomes the
                        ' baseline for the relative depth of the lines that follow.
                        If CntRow = 0 Then
                            ' Store this for comparison with following rows
                            mysetdepth = InfoRows(0).Item("SetDepth")
                            If mustHandleFlag Then
                                Dim MyGaldaniaThroughput As Double = 1.0
                                If mustHandleThroughPut Then
                                    MyGaldaniaThroughput = InfoRows(0).Item("THROUGHPUT_PACE")
                                    If MyGaldaniaThroughput = 0 Then MyGaldaniaThroughput = 1
                                End If
                                ' Divides by the passed local throughput, or by the head line's
                                ' pace when the passed value is exactly 1. A zero pace counts as
                                ' 1. For example, with Quantity 10, passed value 1 and pace 4, the
                                ' result is 2.5. Without the flag, the slot keeps the value the
                                ' caller already put there.
                                QuantityCalculated(DepthIndex) = Quantity / If(passedHostingRowLocalThroughtput = 1, MyGaldaniaThroughput, passedHostingRowLocalThroughtput)
                            End If
                        Else
                            ' Depth is relative to the head line. For example, with StartingDepth
                            ' 2, head SetDepth 0 and this line's SetDepth 1, the result is 3.
                            DepthIndex = StartingDepth + InfoRows(0).Item("SetDepth") - mysetdepth
                            If UBound(QuantityCalculated) < DepthIndex Then
                                ReDim Preserve QuantityCalculated(DepthIndex + 20)
                            End If

                            ' Lines at the head's depth keep the slot's current value. Only deeper
                            ' lines multiply their parent depth's quantity.
                            If DepthIndex > StartingDepth Then
                                ' Plain case: the parent quantity times QuantityPerUnit. For
                                ' example, a parent of 2 and a QuantityPerUnit of 3 give 6.
                                If Not mustHandleThroughPut AndAlso Not mustHandleQuantityFactor AndAlso Not mustHandleLocalThroughput Then
                                    ' No need for calculating multipliers!
                                    ' Don't forget that this version doesn't strictly comply with Galdania Extension rules
                                    QuantityCalculated(DepthIndex) = QuantityCalculated(DepthIndex - 1) * InfoRows(0).Item("QuantityPerUnit")
                                Else
                                    ' Now calculate the multipliers
                                    Dim MyQuantityFactor As Double = 1.0
                                    ' A zero quantity factor is treated as 1, so that it doesn't
                                    ' wipe out the quantity.
                                    If mustHandleQuantityFactor Then
                                        MyQuantityFactor = InfoRows(0).Item("QUANTITY_FACTOR")
                                        If MyQuantityFactor = 0 Then MyQuantityFactor = 1.0
                                    End If
                                    Dim MyRow As String = InfoRows(0).Item("ReferenceToInternalArticle")
                                    If MyRow <> "" And DbaseRows.ContainsKey(MyRow) AndAlso Not OnlyFirstLevel Then
                                        QuantityCalculated(DepthIndex) = QuantityCalculated(DepthIndex - 1) * (InfoRows(0).Item("QuantityPerUnit") * MyQuantityFactor)
                                    Else
                                        Dim MyGaldaniaThroughput As Double = 1.0
                                        If mustHandleThroughPut Then
                                            MyGaldaniaThroughput = InfoRows(0).Item("THROUGHPUT_PACE")
                                            If MyGaldaniaThroughput = 0 Then MyGaldaniaThroughput = 1
                                        End If
                                        Dim MyLocalGaldaniaThroughput As Double = 1.0
                                        If mustHandleLocalThroughput Then
                                            MyLocalGaldaniaThroughput = InfoRows(0).Item("LOCAL_THROUGHPUT")
                                            If MyLocalGaldaniaThroughput = 0 Then MyLocalGaldaniaThroughput = 1
                                        End If
                                        ' Leaf line: parent quantity × (QuantityPerUnit ÷ divisor)
                                        ' × factor. The divisor is the local throughput, or the
                                        ' pace when the local throughput is 1. For example, parent
                                        ' 2, QuantityPerUnit 6, local 1, pace 3 and factor 2 give
                                        ' 2 × 2 × 2 = 8.
                                        QuantityCalculated(DepthIndex) = QuantityCalculated(DepthIndex - 1) * ((InfoRows(0).Item("QuantityPerUnit") / If(MyLocalGaldaniaThroughput = 1, MyGaldaniaThroughput, MyLocalGaldaniaThroughput)) * MyQuantityFactor)
                                    End If
                                End If

                            End If
                        End If
                        ' The throughput request applies only to the head line of this set.
                        mustHandleFlag = False
                        Dim MyRef2 As String = InfoRows(0).Item("ReferenceToInternalArticle")
                        ' A line that references a known internal article is not written itself.
                        ' Instead, its referenced set is expanded one level deeper, starting at
                        ' this line's depth and using this line's computed quantity.
                        ' OnlyFirstLevel turns this expansion off.
                        If MyRef2 <> "" And DbaseRows.ContainsKey(MyRef2) AndAlso Not OnlyFirstLevel Then
                            ' Go recursive!
                            If DbaseRows.ContainsKey(MyRef2) Then
                                Dim MyLocalGaldaniaThroughput As Double = 1.0
                                If mustHandleLocalThroughput Then
                                    MyLocalGaldaniaThroughput = InfoRows(0).Item("LOCAL_THROUGHPUT")
                                    If MyLocalGaldaniaThroughput = 0 Then MyLocalGaldaniaThroughput = 1
                                End If
                                ' Nested calls don't store results. The per-line detail table is
                                ' passed as the child's hosting detail table, and the ByRef row
                                ' keeps advancing inside the child.
                                CalcReferencedRow(queries, QuantityCalculated(DepthIndex), InfoRows(0).Item("ReferenceToInternalArticle"), _
                                                              DepthIndex, row, DbaseRows(MyRef2).MinLineNr, _
                                                              DbaseRows(MyRef2).MaxLineNr, level + 1, Reinit, _
                                                              HostingRow, False, AllowCyclicSets, DetailTable, HostingViewFields, OnlyFirstLevel, MyLocalGaldaniaThroughput)
                            End If
                        Else
                            ' When the next row lies past the used range, formulas from the
                            ' template row (index 2, the first data row) are copied down MaxViews
                            ' rows. This gives new rows the same formula columns.
                            Dim myMaxUsedRowSoFar As Integer = .CalculationWorksheet2.UsedRange.RowCount - 1
                            If row > myMaxUsedRowSoFar Then
                                Dim myMaxUsedColumnSoFar As Integer = .CalculationWorksheet2.UsedRange.ColumnCount - 1
                                .CalculationWorksheet2.Cells(2, 0, 2, myMaxUsedColumnSoFar).Copy(.CalculationWorksheet2.Cells(myMaxUsedRowSoFar + 1, 0, myMaxUsedRowSoFar + MaxViews, myMaxUsedColumnSoFar), PasteType.Formulas, PasteOperation.None, False, False)
                            End If
                            ' Each non-formula field is written into its Position column on the
                            ' current row. Formula fields are left to the copied formulas.
                            For Each toCopy In .AllFields.Values
                                If Not toCopy.formula Then
                                    ' The quantity column gets the computed, depth-scaled quantity
                                    ' rather than the stored line value.
                                    If toCopy.ColumnID = QuantityRep Then
                                        .CalculationValues2.SetNumber(row, toCopy.Position, QuantityCalculated(DepthIndex))
                                    ElseIf toCopy.ColumnID = "SetDepth" Then
                                        .CalculationValues2.SetNumber(row, toCopy.Position, DepthIndex)
                                    ElseIf toCopy.ColumnID = "IsGroupHeader" Then
                                        ' For a group-header host, the first data row (sheet row
                                        ' 3) shows 1 and later rows show 2. Otherwise the row
                                        ' copies the hosting flag.
                                        .CalculationValues2.SetFormula(row, toCopy.Position, "=IF(IsGroupHeader = 1,IF(ROW() = 3,1,2),IsGroupHeader)")
                                    ElseIf toCopy.IsWBSOrHostingOriented Then
                                        .CalculationValues2.SetFormula(row, toCopy.Position, "=" & toCopy.ColumnID)
                                    Else
                                        Select Case toCopy.fieldformat
                                            Case FieldFormat.text, FieldFormat.memo
                                                .CalculationValues2.SetText(row, toCopy.Position, InfoRows(.ViewFields(toCopy.ColumnID))(toCopy.ColumnID))
                                            Case FieldFormat.date
                                                ' Dates are stored as Julian days and are converted
                                                ' to OLE serials, which spreadsheet date arithmetic
                                                ' expects.
                                                Dim mydatex As DateTime = Common.DateTimeFromJulianDay(CDbl(InfoRows(.ViewFields(toCopy.ColumnID))(toCopy.ColumnID)), 0)
                                                .CalculationValues2.SetNumber(row, toCopy.Position, mydatex.ToOADate)
                                            Case Else
                                                ' Fields with a PDPosition take their value from the
                                                ' detail table, keyed by column and position. A
                                                ' missing entry is written as 0.
                                                If toCopy.PDPosition > -1 Then
                                                    If DetailTable.ContainsKey(toCopy.ColumnID) AndAlso _
                                                        DetailTable(toCopy.ColumnID).ContainsKey(toCopy.PDPosition) Then
                                                        .CalculationValues2.SetNumber(row, toCopy.Position, DetailTable(toCopy.ColumnID)(toCopy.PDPosition))
                                                    Else
                                                        .CalculationValues2.SetNumber(row, toCopy.Position, 0)
                                                    End If
                                                Else
                                                    .CalculationValues2.SetNumber(row, toCopy.Position, CDbl(InfoRows(.ViewFields(toCopy.ColumnID))(toCopy.ColumnID)))
                                                End If
                                        End Select
                                    End If
                                End If
                            Next
                            ' The shared counter moves on, so the next line, whether a sibling or
                            ' one from a nested set, goes to the following row.
                            row += 1

                        End If
                    Next
                    mustHandleFlag = False
                    ' The reference is removed once its lines are done, so a sibling can use the
                    ' same set again. Only ancestors count as a cycle.
                    VarDepths.Remove(Reference)
                    If level = 1 Then
                        'We have to wrap up here
                        If StoreResult Then
                            ' The worksheet column of each calculated field is taken as its index
                            ' among the FieldsNeedCalcul keys. Aggregates go into zero-based row
                            ' 1, above the data rows that start at sheet row 3.
                            For Each FieldWithCalc In .FieldsNeedCalcul.Keys
                                Dim myFieldID = GetFieldMnemonic(FieldWithCalc)
                                Dim CurrMinuteDef = VarColsMinutes(myFieldID)
                                Dim ColumnIndex = .FieldsNeedCalcul.IndexOfKey(FieldWithCalc)
                                Select Case CurrMinuteDef.SumType
                                    Case ColumnDefiner.ESumType.Sum
                                        ' The typical Sum situation
                                        Dim ResultFormula As String = "= SUM(" & Common.GetColumnAsLetters(ColumnIndex) & "3:" & Common.GetColumnAsLetters(ColumnIndex) & CStr(row) & ")"
                                        .CalculationValues2.SetFormula(1, ColumnIndex, ResultFormula)
                                    Case ColumnDefiner.ESumType.Val
#Region "Set data entry field value if all child-entries have the same value"
                                        Dim MyLetter As String = Common.GetColumnAsLetters(ColumnIndex)
                                        Dim ResultFormula As String = ""
                                        ' A value of 3 means exactly one data line was written, so
                                        ' the result simply points at it.
                                        If row = 3 Then
                                            ResultFormula = "=" & MyLetter & "3"
                                            .CalculationValues2.SetFormula(1, ColumnIndex, ResultFormula)
                                        Else
                                            Dim MyReference As String = Common.GetColumnAsLetters(ColumnIndex) & "3:" & Common.GetColumnAsLetters(ColumnIndex) & CStr(row)
#Region "Take first element"
                                            Dim MySecondReference As String = Common.GetColumnAsLetters(ColumnIndex) & "1:" & Common.GetColumnAsLetters(ColumnIndex) & CStr(row)
                                            ' Array formula: the largest count of any non-empty
                                            ' value plus the count of blanks equals the row count
                                            ' only when all non-empty cells agree. In that case,
                                            ' the first non-empty cell is picked by its sheet row,
                                            ' which works because the second range starts at row
                                            ' 1. Otherwise the result is "~". For example, 5, 5
                                            ' and blank give 5, while 5 and 6 give "~".
                                            ResultFormula = "=IF(MAX(IF(" & MyReference & "<>""""" & CommaString & "COUNTIF(" & MyReference & CommaString & MyReference & ")" & CommaString & "0)) " & _
                                                            "+COUNTIF(" & MyReference & CommaString & """"") =  ROWS(" & MyReference & ")" & CommaString & "INDEX(" & MySecondReference & CommaString & "MIN(IF(" & MyReference & "<>""""" & CommaString & "ROW(" & MyReference & ")" & CommaString & "100000))" & CommaString & "0)" & CommaString & """~"")"
                                            ' The formula is set as an array formula because IF
                                            ' over whole ranges needs array evaluation.
                                            .CalculationWorksheet2.Cells(1, ColumnIndex).FormulaArray = ResultFormula
#End Region
                                        End If
#End Region
                                    Case ColumnDefiner.ESumType.Min
#Region "Set Min"
                                        Dim ResultFormula As String = ""
                                        ' For dates, serials of 10000 or less are ignored, so
                                        ' blank or zero dates don't win the minimum.
                                        If CurrMinuteDef.FieldFormat = FieldFormat.date Then
                                            Dim MyReference As String = Common.GetColumnAsLetters(ColumnIndex) & "3:" & Common.GetColumnAsLetters(ColumnIndex) & CStr(row)
                                            ResultFormula = "=MIN(IF(" & MyReference & ">10000" & CommaString & MyReference & CommaString & """"")" & ")"
                                            .CalculationWorksheet2.Cells(1, ColumnIndex).FormulaArray = ResultFormula
                                        Else ' Nothing special for other fieldtypes
                                            ResultFormula = "= MIN(" & Common.GetColumnAsLetters(ColumnIndex) & "3:" & Common.GetColumnAsLetters(ColumnIndex) & CStr(row) & ")"
                                            .CalculationValues2.SetFormula(1, ColumnIndex, ResultFormula)
                                        End If
#End Region
                                    Case ColumnDefiner.ESumType.Max
#Region "Max"
                                        Dim ResultFormula As String = "= MAX(" & Common.GetColumnAsLetters(ColumnIndex) & "3:" & Common.GetColumnAsLetters(ColumnIndex) & CStr(row) & ")"
                                        .CalculationValues2.SetFormula(1, ColumnIndex, ResultFormula)
#End Region
                                End Select
                                ' A field with its own formula that is Quantity, or that results
                                ' from a host- or WBS-oriented calculation, takes the first data
                                ' row's value. This overrides the aggregate set just above.
                                If (CurrMinuteDef.Formula <> "") Then
                                    If CurrMinuteDef.ColumnId = "Quantity" OrElse _
                                        (DependencyTree.ContainsKey(CurrMinuteDef.ColumnId) AndAlso _
                                         DependencyTree(CurrMinuteDef.ColumnId).ResultOfHostOrWBSOrientedCalc) Then
                                        Dim ResultFormula2 As String = "= " & Common.GetColumnAsLetters(ColumnIndex) & "3"
                                        .CalculationValues2.SetFormula(1, ColumnIndex, ResultFormula2)
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
                mustHandleFlag = False
                If level = 1 Then
                    ' Recalculates the whole workbook set once, after all rows and result formulas
                    ' are in place.
                    .CalculationWorkbookSet2.Calculate()
                    If StoreResult Then
                        Dim RowTaken As Integer = 0
                        ' Reads the calculated results back onto the hosting row. Its return value
                        ' becomes this function's result.
                        Dim Stored = AdaptWithResultsOfCalc(queries, HostingRow(0).Item("RowID"), HostingRow, True, False, HostingDetailTable, False, RowTaken)
                        ' For these kind and currency columns, the value on the set's first line
                        ' (LineNumber = MinLineNr) within the column's SetOfFields is copied onto
                        ' the hosting row's record. The update runs only when a non-null value is
                        ' found.
                        For Each MyCountCol In VarColsMinutes.Values
                            'Check TimeKindID ...
                            If MyCountCol.HardColumnName = "TimeKindID" Then
                                Dim sqlString As String = "SELECT TimeKindID From DataMinutesWF d INNER JOIN Minutes m ON d.IDInMinutes = m.RowID WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & _
                            " AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY'" & " AND SetOfFields = @SetOfFields" & " AND LineNumber = " & CStr(MinLineNr)
                                Using myCommand As New SQLiteCommand(sqlString, EstimateConnection)
                                myCommand.Parameters.AddWithValue("@SetOfFields", MyCountCol.SetOfFields)
                                Dim DataReturned As Object = myCommand.ExecuteScalar()
                                If DataReturned IsNot Nothing AndAlso Not IsDBNull(DataReturned) Then
                                    myCommand.CommandText = "Update DataMinutesWF Set TimeKindID = @Value Where SetOfFields = @SetOfFields AND IDInMinutes = @RowID"
                                    myCommand.Parameters.AddWithValue("@Value", DataReturned.ToString)
                                    myCommand.Parameters.AddWithValue("@RowID", HostingRow(0).Item("RowID"))
                                    myCommand.ExecuteNonQuery()
                                End If
                                End Using
                            End If
                            If MyCountCol.HardColumnName = "PlannerKindID" Then
                                Dim sqlString As String = "SELECT PlannerKindID From DataMinutesPL d INNER JOIN Minutes m ON d.IDInMinutes = m.RowID WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & _
                            " AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY'" & " AND SetOfFields = @SetOfFields" & " AND LineNumber = " & CStr(MinLineNr)
                                Using myCommand As New SQLiteCommand(sqlString, EstimateConnection)
                                myCommand.Parameters.AddWithValue("@SetOfFields", MyCountCol.SetOfFields)
                                Dim DataReturned As Object = myCommand.ExecuteScalar()
                                If DataReturned IsNot Nothing AndAlso Not IsDBNull(DataReturned) Then
                                    myCommand.CommandText = "Update DataMinutesPL Set PlannerKindID = @Value Where SetOfFields = @SetOfFields AND IDInMinutes = @RowID"
                                    myCommand.Parameters.AddWithValue("@Value", DataReturned.ToString)
                                    myCommand.Parameters.AddWithValue("@RowID", HostingRow(0).Item("RowID"))
                                    myCommand.ExecuteNonQuery()
                                End If
                                End Using
                            End If
                            If MyCountCol.HardColumnName = "CurrencyMT" Then
                                Dim sqlString As String = "SELECT CurrencyMT From DataMinutesMT d INNER JOIN Minutes m ON d.IDInMinutes = m.RowID WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & _
                            " AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY'" & " AND SetOfFields = @SetOfFields" & " AND LineNumber = " & CStr(MinLineNr)
                                Using myCommand As New SQLiteCommand(sqlString, EstimateConnection)
                                myCommand.Parameters.AddWithValue("@SetOfFields", MyCountCol.SetOfFields)
                                Dim DataReturned As Object = myCommand.ExecuteScalar()
                                If DataReturned IsNot Nothing AndAlso Not IsDBNull(DataReturned) Then
                                    myCommand.CommandText = "Update DataMinutesMT Set CurrencyMT = @Value Where SetOfFields = @SetOfFields AND IDInMinutes = @RowID"
                                    myCommand.Parameters.AddWithValue("@Value", DataReturned.ToString)
                                    myCommand.Parameters.AddWithValue("@RowID", HostingRow(0).Item("RowID"))
                                    myCommand.ExecuteNonQuery()
                                End If
                                End Using
                            End If
                            ' The planning currency is copied only when a time frame is in use.
                            If TimeFrameUsed AndAlso MyCountCol.HardColumnName = "CurrencyPL" Then
                                Dim sqlString As String = "SELECT CurrencyPL From DataMinutesPL d INNER JOIN Minutes m ON d.IDInMinutes = m.RowID WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & _
                            " AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY'" & " AND SetOfFields = @SetOfFields" & " AND LineNumber = " & CStr(MinLineNr)
                                Using myCommand As New SQLiteCommand(sqlString, EstimateConnection)
                                myCommand.Parameters.AddWithValue("@SetOfFields", MyCountCol.SetOfFields)
                                Dim DataReturned As Object = myCommand.ExecuteScalar()
                                If DataReturned IsNot Nothing AndAlso Not IsDBNull(DataReturned) Then
                                    myCommand.CommandText = "Update DataMinutesPL Set CurrencyPL = @Value Where SetOfFields = @SetOfFields AND IDInMinutes = @RowID"
                                    myCommand.Parameters.AddWithValue("@Value", DataReturned.ToString)
                                    myCommand.Parameters.AddWithValue("@RowID", HostingRow(0).Item("RowID"))
                                    myCommand.ExecuteNonQuery()
                                End If
                                End Using
                            End If
                        Next
                        ' Only a level-1 call with StoreResult returns a value here. Every other
                        ' path ends without Return, which for a Boolean function yields False.
                        Return Stored
                    End If
                End If
            End With
        End If
    End Function

#End Region
#Region "Public Sub and Function"
#End Region
End Class
End Namespace
