' Evaluates the quantity formula of an estimate row on a shared SpreadsheetGear worksheet, then
' stores the results in the SQLite estimate and links rows to Gantt tasks.
' EvaluateTheQuantityFormula translates the formula text and combines it with optional throughput,
' quantity-factor and set multipliers. It writes the formula into cells (1,0) and (1,1000),
' recalculates, and reads back quantity, quantity per unit and the evaluation-column value, which
' getQuantityEvalWBS may then divide. The Write functions store a value and report through their
' result and valueHasBeenAdapted whether a field changed. AdaptCorrespondingKeyInGantt keeps at
' most one DataMinutesGantt link per row, using the lazily loaded GanttTaskIds cache. Because
' every evaluation reuses the same cells, results must be read before the next evaluation
' overwrites them.
Imports System.Data.SQLite
Imports LorsaTro.Data
Imports SpreadsheetGear
Imports SpreadsheetGear.Formulas
Imports KS.Gantt
Imports Stimulsoft.Report.Components
Imports System.Transactions
Imports LorsaTro.Common


Namespace QDAPI
Partial Class Estimate
    Implements IDisposable


#Region "New Members For Quantity Formulas"

#End Region


    ''' <summary>
    ''' Returns the WBS divisor for a row's quantities. It gives 1 when any of the three feature
    ''' flags is off or for the two fixed indexes. It gives 0 when the row has no task or the index
    ''' is not 24 characters long. Otherwise it gives the WBS buffer's valueForQEval, or 1 if there
    ''' is no buffer. EvaluateTheQuantityFormula treats 1 as no change, 0 as replacing both
    ''' quantities with 10^70, and any other value as a divisor.
    ''' </summary>
    Private Function getQuantityEvalWBS(taskIndex As String, currentRowID As Long) As Double
        getQuantityEvalWBS = 1
        If mustHandleFormulaOnQuantity AndAlso mustHandleVariablesForSets AndAlso mustHandleEvaluatedQuantity Then
            ' An empty index is resolved from the row: GetTaskAndLineNr fills taskIndex and x by
            ' reference, and a zero x or a still-empty index gives 0.
            If taskIndex = "" Then
                Dim x As Integer = 0
                GetTaskAndLineNr(currentRowID, taskIndex, x)
                If x = 0 Or taskIndex = "" Then Return 0
            End If
            ' These two fixed indexes skip the buffer lookup and always give 1.
            Select Case taskIndex
                Case "YYYYYYYYYYYYYYYYYYYYYYYY", "ZZZZZZZZZZZZZZZZZZZZZZZZ"
                    Return 1
            End Select
            ' Only 24-character indexes are looked up; any other length gives 0.
            If taskIndex.Length = 24 Then
                Dim vars As fastComputationVariablesBuffer = GetWBSVariablesForFormulasCalculation(taskIndex)
                If Not IsNothing(vars) Then Return vars.valueForQEval Else Return 1

            Else
                Return 0
            End If

        Else
            Return 1
        End If
    End Function

    ''' <summary>
    ''' Two paths depend on the set information for the row. A row outside a set, or one where u
    ''' equals x2, is evaluated directly. Any other set row is multiplied by n7 and sets
    ''' mustAdaptQuantityPerUnitInsteadOfQuantity so the caller adapts quantity per unit. Column 0
    ''' of row 1 receives the full formula, and column 1000 receives the bare translated formula.
    ''' The out values are read from those two cells.
    ''' </summary>
    Private Sub EvaluateTheQuantityFormula(currentRowID As Long, ByVal theFormula As String, ByRef mustAdaptQuantityPerUnitInsteadOfQuantity As Boolean, ByRef quantityToWrite As Double, ByRef quantityPerUnitToWrite As Double, ByRef theRowNumber As Integer, ByRef quantityForEvaluationColumn As Double)
        Dim xx As Double = 0
        Dim u As Integer = 0
        Dim x As Integer = 0
        Dim x2 As Integer = 0
        Dim n7 As Double = 0
        Dim WBS As String = ""
        Dim setInFormula As New List(Of String)
        Dim tempFrm As String = theFormula
        Dim evaluatedQuantityFactor As Double = 0
        quantityForEvaluationColumn = 1
        mustAdaptQuantityPerUnitInsteadOfQuantity = False

        Dim MustAdaptWorksheet As Boolean = False

        ' GetCurrentSetInfo fills u, x, x2, n7, WBS and setInFormula by reference; the branch
        ' below depends on isInSet and on whether u equals x2.
        Dim isInSet As Boolean = GetCurrentSetInfo(currentRowID, u, x, x2, n7, True, WBS, setInFormula, Nothing)
        If Not isInSet OrElse u = x2 Then
            ' A formula text of "#ERROR#" or an n7 of 10^70 puts 10^70 into cell (1,0) without any
            ' evaluation.
            If theFormula = "#ERROR#" Or n7 = 10 ^ 70 Then
                xx = 10 ^ 70
                theWorksheetValuesForQuantityFormulas.SetNumber(row:=1, column:=0, number:=10 ^ 70)
            ElseIf Not theFormula.Trim() = "" AndAlso Not theFormula.Trim().StartsWith("=") Then
                Dim varsBuff As fastComputationVariablesBuffer = GetWBSVariablesForFormulasCalculation(WBS)
                ' Replaces set, WBS and global variable references in the formula, using the WBS
                ' variable buffer, so the text can be set as a worksheet formula.
                Dim translatedRowReference As String = AdaptWithSetAndWBSandGlobalVariables(theFormula, setInFormula, varsBuff)

                Dim throughputFactor As Double = 1
                Dim quantityFactor As Double = 1
                Dim localThroughput As Double = 1
                If mustHandleThroughPut Then throughputFactor = GetThroughPutForRowID(currentRowID)
                If mustHandleQuantityFactor OrElse mustHandleLocalThroughput Then GetQuantityFactorAndLocalThroughputForRowID(currentRowID, quantityFactor, localThroughput)

                Try
                    Dim throughputFactorTmp As Double = throughputFactor
                    ' A local throughput other than 1 replaces the global throughput as the
                    ' divisor. For example, a throughput of 2 with a local value of 4 divides by
                    ' 4, and with a local value of 1 divides by 2.
                    If mustHandleLocalThroughput AndAlso Not localThroughput = 1 Then throughputFactorTmp = localThroughput

                    ' Each numeric factor has DecimalSeparator replaced by "." so the formula text
                    ' always uses a dot. For example, with text "A+B", a divisor of 2, a quantity
                    ' factor of 1.5 and both kinds of flag set, the third branch writes
                    ' "=((A+B)/2)*1.5".
                    If Not mustHandleThroughPut AndAlso Not mustHandleLocalThroughput AndAlso Not mustHandleQuantityFactor Then
                        theWorksheetValuesForQuantityFormulas.SetFormula(1, 0, "=" & translatedRowReference)
                    ElseIf (mustHandleThroughPut OrElse mustHandleLocalThroughput) AndAlso Not mustHandleQuantityFactor Then
                        theWorksheetValuesForQuantityFormulas.SetFormula(1, 0, "=(" & translatedRowReference & ")/" & throughputFactorTmp.ToString.Replace(DecimalSeparator, "."))
                    ElseIf (mustHandleThroughPut OrElse mustHandleLocalThroughput) AndAlso mustHandleQuantityFactor Then
                        theWorksheetValuesForQuantityFormulas.SetFormula(1, 0, "=((" & translatedRowReference & ")/" & throughputFactorTmp.ToString.Replace(DecimalSeparator, ".") & ")*" & quantityFactor.ToString.Replace(DecimalSeparator, "."))
                    Else
                        theWorksheetValuesForQuantityFormulas.SetFormula(1, 0, "=(" & translatedRowReference & ")*" & quantityFactor.ToString.Replace(DecimalSeparator, "."))
                    End If
                Catch ex As Exception
                    theWorksheetValuesForQuantityFormulas.SetNumber(row:=1, column:=0, number:=10 ^ 70)
                End Try

                ' Recalculating the workbook set makes the new formula's value readable from the
                ' cell.
                theWorkbookForQuantityFormulas.WorkbookSet.Calculate()

                If Not Double.IsNaN(theWorksheetValuesForQuantityFormulas.Item(1, 0).Number) Then
                    xx = theWorksheetValuesForQuantityFormulas.Item(1, 0).Number
                Else
                    xx = 10 ^ 70
                End If
                ' When any factor applies, column 1000 also gets the bare translated formula,
                ' without throughput or factor. It is read later as quantity per unit, and
                ' MustAdaptWorksheet records that column 1000 was refreshed for this call.
                If mustHandleThroughPut OrElse mustHandleQuantityFactor OrElse mustHandleLocalThroughput Then
                    Try
                        theWorksheetValuesForQuantityFormulas.SetFormula(Row:=1, Column:=1000, formula:="=" & translatedRowReference)
                    Catch ex As Exception
                        theWorksheetValuesForQuantityFormulas.SetNumber(row:=1, column:=1000, number:=10 ^ 70)
                    End Try
                    MustAdaptWorksheet = True
                End If
            End If
            ' Outside a set, theRowNumber is left as the caller passed it.
            If isInSet Then theRowNumber = u

        Else
            ' Reads the evaluated quantity of each set used by the formula, with 0 counted as 1.
            ' Each iteration overwrites the value, so the last set decides. For example, [0, 4]
            ' gives 4 and [4, 0] gives 1.
            If mustHandleEvaluatedQuantity Then
                Dim evaluatedQuantityFactorTmp As Double = 1
                'add here evaluated quantity for output ones
                For Each setName As String In setInFormula
                    Dim theEvQuan As Double = GetEvaluatedQuantityFromSetVariables(setName)
                    If theEvQuan = 0 Then
                        evaluatedQuantityFactorTmp = 1
                    Else
                        evaluatedQuantityFactorTmp = theEvQuan
                    End If
                Next
                evaluatedQuantityFactor = evaluatedQuantityFactorTmp
            End If

            theRowNumber = u
            'se la QTA restituisce errore o refers to an invalid cell per la L vuol dire che il LIS corrente è EXCLUDED e quindi restituisce zero sulla Qta
            If theFormula = "#ERROR#" Or n7 = 10 ^ 70 Then
                xx = 10 ^ 70
                theWorksheetValuesForQuantityFormulas.SetNumber(Row:=1, Column:=0, number:=10 ^ 70)
                ' Column 1000 gets 0 so the per-unit value read later is 0, while column 0 keeps
                ' 10^70.
                theWorksheetValuesForQuantityFormulas.SetNumber(1, 1000, 0)

            ElseIf Not theFormula.Trim() = "" AndAlso Not theFormula.Trim().StartsWith("=") Then
                Dim varsBuff As fastComputationVariablesBuffer = GetWBSVariablesForFormulasCalculation(WBS)
                Dim translatedRowReference As String = AdaptWithSetAndWBSandGlobalVariables(theFormula, setInFormula, varsBuff)
                Try
                    ' On the set path, column 1000 is always written first, so it holds the value
                    ' before n7 and the factors are applied.
                    theWorksheetValuesForQuantityFormulas.SetFormula(Row:=1, Column:=1000, formula:="=" & translatedRowReference)
                Catch ex As Exception
                    theWorksheetValuesForQuantityFormulas.SetNumber(row:=1, column:=1000, number:=10 ^ 70)
                End Try

                Try
                    Dim throughputFactor As Double = 1
                    Dim quantityFactor As Double = 1
                    Dim localThroughput As Double = 1
                    If mustHandleThroughPut Then throughputFactor = GetThroughPutForRowID(currentRowID)
                    If mustHandleQuantityFactor OrElse mustHandleLocalThroughput Then GetQuantityFactorAndLocalThroughputForRowID(currentRowID, quantityFactor, localThroughput)
                    Dim throughputFactorTmp As Double = throughputFactor
                    If mustHandleLocalThroughput AndAlso Not localThroughput = 1 Then throughputFactorTmp = localThroughput

                    ' These are the same four combinations as the direct path, with n7 as an extra
                    ' multiplier. For example, text "A" with n7 of 3 and no flags gives "=(A)*3".
                    ' Adding a divisor of 2 and a quantity factor of 1.5 gives "=((A)/2)*1.5*3".
                    If Not mustHandleThroughPut AndAlso Not mustHandleQuantityFactor AndAlso Not mustHandleLocalThroughput Then
                        theWorksheetValuesForQuantityFormulas.SetFormula(Row:=1, Column:=0, formula:="=(" & translatedRowReference & ")*" & n7.ToString.Replace(DecimalSeparator, "."))
                    ElseIf (mustHandleThroughPut OrElse mustHandleLocalThroughput) AndAlso Not mustHandleQuantityFactor Then
                        theWorksheetValuesForQuantityFormulas.SetFormula(Row:=1, Column:=0, formula:="=((" & translatedRowReference & ")/" & throughputFactorTmp.ToString.Replace(DecimalSeparator, ".") & ")*" & n7.ToString.Replace(DecimalSeparator, "."))
                    ElseIf (mustHandleThroughPut OrElse mustHandleLocalThroughput) AndAlso mustHandleQuantityFactor Then
                        theWorksheetValuesForQuantityFormulas.SetFormula(Row:=1, Column:=0, formula:="=((" & translatedRowReference & ")/" & throughputFactorTmp.ToString.Replace(DecimalSeparator, ".") & ")*" & quantityFactor.ToString.Replace(DecimalSeparator, ".") & "*" & n7.ToString.Replace(DecimalSeparator, "."))
                    Else
                        theWorksheetValuesForQuantityFormulas.SetFormula(Row:=1, Column:=0, formula:="=(" & translatedRowReference & ")*" & quantityFactor.ToString.Replace(DecimalSeparator, ".") & "*" & n7.ToString.Replace(DecimalSeparator, "."))
                    End If
                Catch ex As Exception
                    theWorksheetValuesForQuantityFormulas.SetNumber(row:=1, column:=0, number:=10 ^ 70)
                End Try
                theWorkbookForQuantityFormulas.WorkbookSet.Calculate()
            End If
            ' The set path always sets this flag, including for blank formulas and formulas marked
            ' "#ERROR#".
            mustAdaptQuantityPerUnitInsteadOfQuantity = True
        End If

        If xx = 10 ^ 70 Then xx = 0

        ' All three outputs start at 10^70, so any branch below that does not assign one of them
        ' leaves 10^70 in it.
        quantityToWrite = 10 ^ 70
        quantityPerUnitToWrite = 10 ^ 70
        quantityForEvaluationColumn = 10 ^ 70

        ' Direct path: quantity comes from column 0. Quantity per unit comes from column 1000 only
        ' when it was refreshed in this call, and otherwise stays 10^70. The evaluation column
        ' takes the quantity when no factor flag is set, and the per-unit value otherwise.
        If Not mustAdaptQuantityPerUnitInsteadOfQuantity Then
            If MustAdaptWorksheet Then quantityPerUnitToWrite = theWorksheetValuesForQuantityFormulas.Item(1, 1000).Number
            quantityToWrite = theWorksheetValuesForQuantityFormulas.Item(1, 0).Number

            If Not mustHandleThroughPut AndAlso Not mustHandleQuantityFactor AndAlso Not mustHandleLocalThroughput Then
                quantityForEvaluationColumn = quantityToWrite
            Else
                quantityForEvaluationColumn = quantityPerUnitToWrite
            End If

            ' For example, a quantity of 12 and a per-unit value of 6 with evalWbs 3 become 4 and
            ' 2. An evalWbs of 0 makes both 10^70, and an evalWbs of 1 leaves them unchanged.
            Dim evalWbs As Double = getQuantityEvalWBS("", currentRowID)
            If evalWbs = 1 Then
            ElseIf evalWbs = 0 Then
                quantityPerUnitToWrite = 10 ^ 70
                quantityToWrite = 10 ^ 70
            Else
                quantityPerUnitToWrite = quantityPerUnitToWrite / evalWbs
                quantityToWrite = quantityToWrite / evalWbs
            End If
        Else
            If mustHandleEvaluatedQuantity Then
                ' Values are read only when cell (1,0) holds no error; otherwise all three stay
                ' 10^70. For example, column 0 at 30, column 1000 at 10 and a factor of 5 give a
                ' quantity of 6, a per-unit value of 2 and an evaluation column of 10.
                If Not evaluatedQuantityFactor = 0 AndAlso theWorksheetValuesForQuantityFormulas.Item(1, 0).Error = ValueError.Null Then
                    Try
                        quantityToWrite = theWorksheetValuesForQuantityFormulas.Item(1, 0).Number / evaluatedQuantityFactor
                        quantityForEvaluationColumn = theWorksheetValuesForQuantityFormulas.Item(1, 1000).Number
                        If Double.IsNaN(quantityForEvaluationColumn) Then
                            quantityPerUnitToWrite = 10 ^ 70
                            quantityForEvaluationColumn = 10 ^ 70
                        Else
                            quantityPerUnitToWrite = quantityForEvaluationColumn / evaluatedQuantityFactor
                        End If

                    Catch ex As Exception
                        quantityForEvaluationColumn = 10 ^ 70
                        quantityPerUnitToWrite = 10 ^ 70
                        quantityToWrite = 10 ^ 70
                    End Try
                End If
            Else
                ' Without evaluated-quantity handling, both cells are read as they are and the
                ' evaluation column is fixed at 0. If reading throws, the per-unit value becomes
                ' 10^70 and the quantity becomes 0.
                Try
                    quantityToWrite = theWorksheetValuesForQuantityFormulas.Item(1, 0).Number
                    quantityPerUnitToWrite = theWorksheetValuesForQuantityFormulas.Item(1, 1000).Number
                Catch ex As Exception
                    quantityPerUnitToWrite = 10 ^ 70
                    quantityToWrite = 0
                End Try
                quantityForEvaluationColumn = 0
            End If
        End If

        ' Any NaN left over is turned into 10^70, so callers never receive NaN.
        If Double.IsNaN(quantityToWrite) Then quantityToWrite = 10 ^ 70
        If Double.IsNaN(quantityPerUnitToWrite) Then quantityPerUnitToWrite = 10 ^ 70
        If Double.IsNaN(quantityForEvaluationColumn) Then quantityForEvaluationColumn = 10 ^ 70
    End Sub

    'Verifica esistenza modifiche su valore Qta ed eventuale riscrittura sul campo con formula su Qta
    Private Function WriteQuantityAccordingToFormulaForQuantity(ByVal quantityToWrite As Double, ByVal rowID0 As Long, ByRef valueHasBeenAdapted As Boolean) As Object

        ' NaN becomes 10^70 before it is compared and stored. The Boolean result is returned as
        ' Object and matches valueHasBeenAdapted.
        If Double.IsNaN(quantityToWrite) Then quantityToWrite = 10 ^ 70
        valueHasBeenAdapted = False
        Dim dbCmdClone As New SQLiteCommand(EstimateConnection)

        'Verifico da DB se esiste modifica
        If QuantityRep = "Quantity" Then
            ' For the plain Quantity column the stored value is read first. A missing row counts
            ' as 10^70, and an equal stored value returns False without an update.
            dbCmdClone.CommandText = "SELECT Quantity FROM Minutes WHERE RowID = " & rowID0.ToString
            Dim DbValue As Object = dbCmdClone.ExecuteScalar()
            Dim DbQuantity As Double = 10 ^ 70
            If Not IsNothing(DbValue) Then DbQuantity = CDbl(DbValue)
            If DbQuantity = quantityToWrite Then
                dbCmdClone.Dispose()
                Return False
            End If

            ' The new value goes in as a typed Double parameter, while the row id is part of the
            ' SQL text.
            dbCmdClone.CommandText = "UPDATE Minutes SET Quantity = @Quantity WHERE RowID = " & rowID0.ToString
            dbCmdClone.Parameters.Add("@Quantity", DbType.Double)
            dbCmdClone.Parameters.Item("@Quantity").Value = quantityToWrite
            dbCmdClone.ExecuteNonQuery()
            dbCmdClone.Dispose()
            valueHasBeenAdapted = True
            Return True
        Else
            ' Any other quantity column is named by QuantityRep and handled by
            ' AdjustFieldInDataMinuteExtended, whose result becomes this function's result.
            If AdjustFieldInDataMinuteExtended(dbCmdClone, QuantityRep, quantityToWrite, rowID0, False, False) = True Then
                valueHasBeenAdapted = True
                dbCmdClone.Dispose()
                Return True
            Else
                dbCmdClone.Dispose()
                Return False
            End If
        End If
    End Function

    'Verifica esistenza modifiche su valore Qta per Unit. ed eventuale riscrittura sul campo con formula su Qta
    Private Function WriteQuantityPerUnitAccordingToFormulaForQuantity(ByVal quantityPerUnitToWrite As Double, ByVal rowID0 As Long, ByRef valueHasBeenAdapted As Boolean) As Object
        valueHasBeenAdapted = False
        ' Unlike the quantity writer, NaN here becomes 0 rather than 10^70.
        If Double.IsNaN(quantityPerUnitToWrite) Then quantityPerUnitToWrite = 0
        Dim dbCmdClone As New SQLiteCommand(EstimateConnection)

        'Verifico da DB se esiste modifica
        dbCmdClone.CommandText = "SELECT QuantityPerUnit FROM Minutes WHERE RowID = " & rowID0.ToString
        Dim DbValue As Object = dbCmdClone.ExecuteScalar()
        Dim DbQuantityPerUnit As Double = 10 ^ 70
        ' A missing row counts as 10^70, so any value other than 10^70 leads to the UPDATE.
        If Not IsNothing(DbValue) Then DbQuantityPerUnit = CDbl(DbValue)
        If DbQuantityPerUnit <> quantityPerUnitToWrite Then
            dbCmdClone.CommandText = "UPDATE Minutes SET QuantityPerUnit = @QuantityPerUnit WHERE RowID = " & rowID0.ToString
            dbCmdClone.Parameters.Add("@QuantityPerUnit", DbType.Double)
            dbCmdClone.Parameters.Item("@QuantityPerUnit").Value = quantityPerUnitToWrite
            valueHasBeenAdapted = True
            dbCmdClone.ExecuteNonQuery()
            dbCmdClone.Dispose()
            Return True
        Else
            dbCmdClone.Dispose()
            Return False
        End If
    End Function

    'Verifica esistenza modifiche su valore valore EVALUATED_QUANTITY ed eventuale riscrittura sul campo con formula su Qta
    Private Function WriteEvaluatedQuantityAccordingToFormulaForQuantity(ByVal evaluatedQuantityToWrite As Double, ByVal rowID0 As Long, ByRef valueHasBeenAdapted As Boolean) As Object

        Dim dbCmdClone As New SQLiteCommand(EstimateConnection)


        ' The write is left entirely to AdjustFieldInDataMinuteExtended for the EVALUATED_QUANTITY
        ' field. valueHasBeenAdapted is set only on True and otherwise keeps the caller's value.
        If AdjustFieldInDataMinuteExtended(dbCmdClone, "EVALUATED_QUANTITY", evaluatedQuantityToWrite, rowID0, False, False) = True Then
            valueHasBeenAdapted = True
            dbCmdClone.Dispose()
            Return True
        Else
            dbCmdClone.Dispose()
            Return False

        End If
    End Function

    ''' <summary>
    ''' Maps a color marking to one letter (Purple gives "V"); any other value returns a single
    ''' space.
    ''' </summary>
    Private Function GetColorChar(ByVal ColorId As ColorMarking) As String
        GetColorChar = " "
        Select Case ColorId
            Case ColorMarking.Yellow : Return "Y"
            Case ColorMarking.Green : Return "G"
            Case ColorMarking.Blue : Return "B"
            Case ColorMarking.Pink : Return "P"
            Case ColorMarking.Orange : Return "O"
            Case ColorMarking.Purple : Return "V"
            Case ColorMarking.Red : Return "R"
        End Select
    End Function

    ''' <summary>
    ''' Links a minutes row to the Gantt task named by TextInGantt. GanttTaskIds is loaded on first
    ''' use and maps text to task key. An unknown text, an empty key or a missing cache returns
    ''' False after deleting the row's links. TextInGantt may be cleared by reference when the
    ''' virtual-field check rejects the task.
    ''' </summary>
    Private Function AdaptCorrespondingKeyInGantt(ByVal RowID As Long, ByRef TextInGantt As String, Optional ByVal TaskIndex As String = "") As Boolean
        AdaptCorrespondingKeyInGantt = True
        If GanttTaskIds Is Nothing Then GanttTaskIds = GetAllGanttTaskIDs(True)
        If GanttTaskIds Is Nothing Then
            AdaptCorrespondingKeyInGantt = False
        ElseIf Not GanttTaskIds.ContainsKey(TextInGantt) Then
            AdaptCorrespondingKeyInGantt = False
        ElseIf GanttTaskIds(TextInGantt) = "" Then
            AdaptCorrespondingKeyInGantt = False
        End If

        ' Only in WBSAndMinutes mode, a one-task image at 100 percent is passed to
        ' AdaptVirtualFields. If that entry comes back Nothing, TextInGantt is cleared, so the
        ' links are deleted and nothing is inserted, yet the function still returns True.
        If AdaptCorrespondingKeyInGantt AndAlso GanttFeature = EGantt.WBSAndMinutes Then
            Dim ganttImg As GanttImage = New GanttImage
            Dim ts As GanttImage.GanttImg = New GanttImage.GanttImg
            ts.Key = GanttTaskIds(TextInGantt)
            ts.Percent = 100
            ganttImg.Tasks.Add(ts)
            Dim virtualFields As New Dictionary(Of String, Object)

            virtualFields.Add("TaskInGantt", ganttImg)
            AdaptVirtualFields(virtualFields, TaskIndex)
            If virtualFields("TaskInGantt") Is Nothing Then TextInGantt = ""
        End If


        ' Counts existing links for the row. More than one link, an invalid key or an empty text
        ' deletes all of them, so at most one link remains. result is then reset to 0 so the
        ' insert path is taken.
        Dim dbCmdClone As New SQLiteCommand("Select count(*) From DataMinutesGantt Where IdInMinutes = " & RowID, EstimateConnection)
        Dim dbValue As Object = dbCmdClone.ExecuteScalar()
        Dim result As Integer
        If dbValue Is Nothing OrElse IsDBNull(dbValue) Then result = 0 Else result = CInt(dbValue)

        If result > 1 OrElse Not AdaptCorrespondingKeyInGantt OrElse TextInGantt = "" Then
            dbCmdClone.CommandText = "Delete From DataMinutesGantt Where IdInMinutes = " & RowID
            dbCmdClone.ExecuteNonQuery()
            result = 0
        End If

        If Not AdaptCorrespondingKeyInGantt Then

            Return False
        End If

        ' With no link left, a new one is inserted; with exactly one, it is updated and its
        ' Percent is set to 100. Either way, the planner sheet is marked for refresh and this
        ' row's planner data is flagged.
        If TextInGantt <> "" Then

            Dim key As String = GanttTaskIds(TextInGantt)
            dbCmdClone.Parameters.AddWithValue("@Key", key)
            dbCmdClone.Parameters.AddWithValue("@TextInGantt", TextInGantt)


            If result = 0 Then
                dbCmdClone.CommandText = "Insert Into DataMinutesGantt (IdInMinutes, KeyInGantt, TextInGantt) Values(" & RowID & ", @Key, @TextInGantt)"
                dbCmdClone.ExecuteNonQuery()
            Else
                dbCmdClone.CommandText = "Update DataMinutesGantt Set KeyInGantt = @Key, TextInGantt = @TextInGantt, Percent = 100 Where IdInMinutes = " & RowID
                result = dbCmdClone.ExecuteNonQuery()
            End If
            MustReFreshPlannerSheet = True

            SetPlannerDataIsWrongFlags("Rowid = " & RowID, True)


        End If
        Return True

    End Function
End Class
End Namespace
