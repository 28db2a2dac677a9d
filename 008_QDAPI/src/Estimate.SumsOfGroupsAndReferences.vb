' Keeps derived values in the estimate's SQLite database in step with their inputs. It
' recalculates embedded workbooks on rows that are flagged or whose variables changed, resets
' group header quantities from the lines under them, and recomputes per-reference quantity totals
' that are stored back on Minutes rows. Each routine builds SQL text limited to the current
' ProgressStatement, reads with ExecuteScalar or a SQLiteDataAdapter, and writes only values that
' differ. Follow-up work is signalled through WriteRowInfo, EstimateChanged events, the
' SetDataIsWrongOn... calls or the MustRecalc flags. The query region turns comma-separated
' conditional field specs into field lists and one SELECT per Minutes view.
Imports GemBox.Spreadsheet
Imports System.Data.SQLite
Imports Qdv
Imports Qdv.CommonApi
Imports Qdv.CommonApi.CalculationMngt
Imports System.Xml.Serialization
Imports System.Transactions
Imports System.Text.RegularExpressions
Imports DevExpress.XtraEditors


Namespace QDAPI

    Partial Public Class Estimate
        Implements IDisposable

#Region "å¨ç"

        ''' <summary>
        ''' Returns True if either pass through the query-based overload reports True. An empty
        ''' TaskIndex covers the whole estimate, and LineNumber -1 covers every line of the given
        ''' task. ChangesDone is passed by reference to both passes, so it gathers their changes
        ''' together.
        ''' </summary>
        Private Function CalculateEmbeddedWorkbooks(TaskIndex As String, LineNumber As Integer, Forced As Boolean, WithResetOfCalcFlag As Boolean, Optional ByRef ChangesDone As EmbeddedChanges = Nothing) As Boolean

            Dim TempBoolean As Boolean = False

            ' For a whole-estimate run with AlwaysCalculateEmbeddedWorkbooks set, every Minutes
            ' row using the variable OVH_Overhead is flagged first, so the flagged-rows query
            ' below also picks it up.
            If TaskIndex = "" AndAlso CalculationFlags.GetFlag(clCalculationFlags.FL.AlwaysCalculateEmbeddedWorkbooks) Then
                Dim cmd As New SQLiteCommand("Update Minutes Set EmbeddedExcelNeedsCalc = 1 Where RowID In (Select m.RowID from Minutes m Inner Join VarsUsage v On m.RowID = v.IDInMinutes Where v.VarName = 'OVH_Overhead')", EstimateConnection)

                cmd.ExecuteNonQuery()
                cmd.Dispose()

            End If

            Dim Query As String = "SELECT TaskIndex, LineNumber from Minutes Where ProgressStatementItBelongs = " & ProgressStatement

            ' A forced run takes every row that holds an embedded workbook; otherwise only rows
            ' flagged EmbeddedExcelNeedsCalc are taken. Either way, rows with LineNumber 0 or
            ' below are left out.
            If Not Forced Then
                Query = Query & " AND EmbeddedExcelNeedsCalc = 1 AND LineNumber > 0"
            Else
                Query = Query & " AND NOT EmbeddedExcel IS NULL AND LineNumber > 0"
            End If
            If TaskIndex <> "" Then
                ' Single quotes are doubled so the task index stays inside the SQL literal; for
                ' example, A'B becomes 'A''B'.
                Query = Query & " AND TaskIndex = '" & TaskIndex.Replace("'", "''") & "'"
                If LineNumber <> -1 Then
                    Query = Query & " AND LineNumber = " & LineNumber
                End If
            End If

            If CalculateEmbeddedWorkbooks(Query, WithResetOfCalcFlag, ChangesDone) Then
                TempBoolean = True
            End If

            ' A forced run has already covered every workbook row, so the variable-based second
            ' pass would add nothing and is skipped.
            If Forced Then Return TempBoolean

            ' Selects rows that use a GLV_, PMP_, MGT_ or SYS_ variable whose value recorded in
            ' VarsUsage no longer matches GlobalVars. The values are compared as doubles when Type
            ' is 1 and as strings when Type is 0, and a global row with a null Type also counts.
            Dim Query1 As String = "Select Distinct TaskIndex, LineNumber From VarsUsage u LEFT JOIN GlobalVars g ON g.VarName = u.VarName INNER JOIN Minutes m ON m.RowID = u.IDINMinutes " & _
                "WHERE m.ProgressStatementItBelongs = " & ProgressStatement & " AND Linenumber > 0 AND g.ProgressStatementItBelongs = " & ProgressStatement & " AND (u.varname like 'GLV_%' OR u.varname like 'PMP_%' OR u.varname like 'MGT_%' OR u.varname like 'SYS_%') " & _
                " AND (g.Type = 1 AND g.DoubleValue <> u.DoubleValue OR g.type = 0 AND g.StringValue <> u.StringValue OR g.type is null)"
            ' Selects rows that use any variable whose name starts with RET_.
            Dim Query2 As String = "Select Distinct TaskIndex, LineNumber From VarsUsage u INNER JOIN Minutes m ON m.RowID = u.IDINMinutes " & _
                "WHERE m.ProgressStatementItBelongs = " & ProgressStatement & " AND Linenumber > 0 AND u.VarName LIKE 'RET_%'"

            ' Without a task filter, both queries are limited to task indexes starting with 001.
            If TaskIndex = "" Then
                Query1 = Query1 & " AND TaskIndex Like '001%'"
                Query2 = Query2 & " AND TaskIndex Like '001%'"
            Else
                Query1 = Query1 & " AND TaskIndex = '" & TaskIndex.Replace("'", "''") & "'"
                Query2 = Query2 & " AND TaskIndex = '" & TaskIndex.Replace("'", "''") & "'"
                If LineNumber <> -1 Then
                    Query1 = Query1 & " AND LineNumber = " & LineNumber
                    Query2 = Query2 & " AND LineNumber = " & LineNumber
                End If
            End If

            ' INTERSECT keeps a row only if it appears in both queries. A row using a changed GLV_
            ' value and a RET_ variable is recalculated; a row using only the changed GLV_ value
            ' is not.
            Query = Query1 & " INTERSECT " & Query2

            If CalculateEmbeddedWorkbooks(Query, WithResetOfCalcFlag, ChangesDone) Then
                TempBoolean = True
            End If

            Return TempBoolean

        End Function

        Private Sub CalculateSumOfGroup(TaskIndex As String, LineNumber As Integer)

            ' The whole routine is skipped unless the CheckForSumOfGroups calculation flag is set.
            If Not CalculationFlags.GetFlag(clCalculationFlags.FL.CheckForSumOfGroups) Then Exit Sub

            Dim Query As String = "SELECT TaskIndex, LineNumber, Quantity from Minutes Where ProgressStatementItBelongs = " & ProgressStatement & " AND SumGroupQuantities = 1 AND IsGroupHeader = 1 AND SetDepth = 0"
            If TaskIndex <> "" Then
                Query = Query & " AND TaskIndex = '" & TaskIndex.Replace("'", "''") & "'"
                If LineNumber <> -1 Then
                    Query = Query & " AND LineNumber = " & LineNumber
                End If
            End If
            Dim Cmd As New SQLiteCommand(Query, EstimateConnection)
            Dim DAProgressNeedCalcul As New SQLiteDataAdapter(Cmd)
            Dim DTProgressNeedCalcul As New DataTable
            DAProgressNeedCalcul.Fill(DTProgressNeedCalcul)

            For Each Row As DataRow In DTProgressNeedCalcul.Rows
                ' The parameters are reused as loop variables. This is harmless because the filter
                ' they fed has already been applied to the query.
                TaskIndex = Row(0)
                LineNumber = Row(1)
                Dim TotalQuantity As Double = Row(2)

                Cmd.CommandText = "Select Min(LineNumber) from Minutes Where ProgressStatementItBelongs = " & ProgressStatement & " AND TaskIndex = '" & TaskIndex.Replace("'", "''") & "' AND LineNumber > " & LineNumber & " AND IsGroupHeader <> 2"
                Dim NextLineNumber = Cmd.ExecuteScalar
                ' With no later qualifying line, the group runs to the end of the task, so the
                ' upper LineNumber bound is dropped.
                If NextLineNumber Is Nothing OrElse IsDBNull(NextLineNumber) Then
                    Cmd.CommandText = "Select Sum(Quantity) from Minutes Where ProgressStatementItBelongs = " & ProgressStatement & " AND TaskIndex = '" & TaskIndex.Replace("'", "''") & "' AND LineNumber > " & LineNumber
                Else
                    Cmd.CommandText = "Select Sum(Quantity) from Minutes Where ProgressStatementItBelongs = " & ProgressStatement & " AND TaskIndex = '" & TaskIndex.Replace("'", "''") & "' AND LineNumber > " & LineNumber & " AND LineNumber < " & CInt(NextLineNumber)
                End If

                Dim GroupQuantity = Cmd.ExecuteScalar
                Dim GroupQuantityD As Double = 0.0
                ' SUM over no rows yields NULL, which is treated as 0, so a group with no lines
                ' under it drives the header quantity to 0.
                If Not GroupQuantity Is Nothing AndAlso Not IsDBNull(GroupQuantity) Then
                    GroupQuantityD = CDbl(GroupQuantity)
                End If

                ' Exact double comparison: only a real difference causes a write and an event, so
                ' unchanged groups cost nothing further.
                If GroupQuantityD <> TotalQuantity Then
                    Dim ContentsToWrite As New Dictionary(Of String, Object)
                    ContentsToWrite.Add("Quantity", GroupQuantityD)

                    WriteRowInfo(ContentsToWrite, TaskIndex, LineNumber, False, True, True, False, False, False, False, False)
                    ' Tells listeners that this row's quantity changed because of a group sum.
                    Dim EvtArgs As New EstimateChangedEventArgs(WhatIsChanged.SumGroupQty, TaskIndex, LineNumber)
                    RaiseEvent EstimateChanged(Me, EvtArgs)
                End If
            Next

            DAProgressNeedCalcul.Dispose()
            Cmd.Dispose()

        End Sub

#Region "Fonction obsolete"

        ''' <summary>
        ''' Returns True when any stored reference sum changed or when all sums were reset. When
        ''' called inside a calculation, it returns False at once unless some row query in
        ''' RowQueriesForAll reads SumOfReferencesAll or SumOfReferencesCore. ReferenceField selects
        ''' the mode: empty does nothing, &lt;CleanUp&gt; resets, and Reference groups by the
        ''' Reference column. Any other name is delegated to CalculateSumOfRef when that column is a
        ''' Created field, and otherwise resets.
        ''' </summary>
        Public Function CalculateSumOfReferences(InsideCalculation As Boolean) As Boolean

            If InsideCalculation Then
                If Not RowQueriesForAll.FieldsNeedCalcul.ContainsKey("SumOfReferencesAll") AndAlso Not RowQueriesForAll.FieldsNeedCalcul.ContainsKey("SumOfReferencesCore") Then
                    Return False
                End If
            End If

            Dim OneValueHasBeenChanged As Boolean = False
            Dim SomethingOccured As Boolean = False
            Dim cmd As New SQLiteCommand("", EstimateConnection)
            Select Case ReferenceField

                Case "" ' on ne fait rien
                Case "<CleanUp>" ' on etait dans un import, on efface tout
                    SomethingOccured = True
                Case "Reference"

                    stopWatch = Stopwatch.StartNew

                    ' AdaptQuantitiesInBase runs before the sums are read, so the totals see its
                    ' quantities.
                    AdaptQuantitiesInBase()

                    ' The per-task quantity is 0 for an empty Reference and BoQInternalQuantity
                    ' otherwise. For an estimate database, the task index made of Y letters uses
                    ' QuantityInBase divided by Quantity instead, and the All variant adds
                    ' QuantityInBaseFromHat. Quantity 0 yields 0 rather than a division.
                    Dim ReferenceTaskQty As String = "CASE When Reference = '' THEN 0 ELSE BoQInternalQuantity END"
                    Dim ReferenceCoreTaskQty As String = ReferenceTaskQty
                    If DatabaseOfEstimate Then
                        ReferenceTaskQty = "CASE When Reference = '' THEN 0 ELSE CASE WHEN TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' THEN CASE WHEN Quantity = 0 THEN 0 ELSE (QuantityInBase + QuantityInBaseFromHat)/Quantity END ELSE BoQInternalQuantity END END"
                        ReferenceCoreTaskQty = "CASE When Reference = '' THEN 0 ELSE CASE WHEN TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' THEN CASE WHEN Quantity = 0 THEN 0 ELSE QuantityInBase/Quantity END ELSE BoQInternalQuantity END END"
                    End If
                    Dim UsedInCost As Boolean = False
                    Dim UsedInCoreCost As Boolean = False
                    Dim UsedInSellPrices As Boolean = False
                    Dim UsedInCoreSelling As Boolean = False

                    ' These flags record whether cost or selling-price row queries read each sum,
                    ' so a change marks only the affected side as wrong.
                    If RowQueriesForCosts.FieldsNeedCalcul.ContainsKey("SumOfReferencesAll") Then UsedInCost = True
                    If RowQueriesForSellingPrices.FieldsNeedCalcul.ContainsKey("SumOfReferencesAll") Then UsedInSellPrices = True
                    If RowQueriesForCosts.FieldsNeedCalcul.ContainsKey("SumOfReferencesCore") Then UsedInCoreCost = True
                    If RowQueriesForSellingPrices.FieldsNeedCalcul.ContainsKey("SumOfReferencesCore") Then UsedInCoreSelling = True

                    ' Sums over BoQ rows joined to their parent Minutes task, grouped and ordered
                    ' by Reference. Each row adds its per-task quantity times Quantity; for
                    ' example, 2*4 + 3*5 gives 23. The Core sum leaves out the task index made of
                    ' Z letters.
                    cmd.CommandText = "Select SUM(" & ReferenceTaskQty & "*Quantity) as SumRefAll, SUM(Case When TaskIndex = 'ZZZZZZZZZZZZZZZZZZZZZZZZ' THEN 0.0 ELSE " & ReferenceCoreTaskQty & "*Quantity END) as SumRefCore, Reference as Ref From BoQ b Inner Join Minutes m On b.BOQLinkedToParent = m.TaskIndex Where b.ProgressStatementItBelongs = " & ProgressStatement & " AND m.ProgressStatementItBelongs = " & ProgressStatement & " AND ReferenceToInternalArticle = '' Group By Reference Order By Reference "
                    Dim da As New SQLiteDataAdapter(cmd)
                    Dim dt As New DataTable
                    da.Fill(dt)

                    ' The adapter was built on cmd, so changing CommandText makes the next Fill
                    ' read Minutes rows. The command builder then derives the update from this
                    ' select, so da.Update writes the sums back by RowID.
                    cmd.CommandText = "Select RowID, Reference as Ref, SumOfReferencesCore, SumOfReferencesAll From Minutes Where ProgressStatementItBelongs = " & ProgressStatement & " AND ReferenceToInternalArticle = '' Order by Reference "
                    Dim cb As New SQLiteCommandBuilder(da)
                    Dim dt1 As New DataTable
                    da.Fill(dt1)
                    Dim CoreHasBeenChanged As Boolean = False
                    Dim SellingHasBeenChanged As Boolean = False

                    Dim Counter1 As Integer = 0

                    Dim ListOfRefsChanged As New List(Of String)

                    ' A merge over two lists both sorted by reference, with Counter1 only ever
                    ' moving forward, so each Minutes row is visited at most once. Smaller
                    ' references are skipped unchanged, equal ones are compared and updated, and a
                    ' larger one stops the loop until the next aggregate. Minutes rows whose
                    ' reference has no aggregate keep their old sums.
                    For Each Row As DataRow In dt.Rows
                        Dim SumRefAll As Double = Row(0)
                        Dim SumRefCore As Double = Row(1)
                        Dim Ref As String = Row(2)

                        While Counter1 < dt1.Rows.Count

                            Dim ReferenceFromMinutes As String = dt1.Rows(Counter1)("Ref")

                            If ReferenceFromMinutes < Ref Then
                                Counter1 += 1
                                Continue While
                            ElseIf ReferenceFromMinutes > Ref Then
                                Exit While
                            End If

                            ' The cell is an Object and is compared late-bound with the Double. A
                            ' change sets the cost or selling flag only when the matching row
                            ' queries read this Core sum.
                            If dt1.Rows(Counter1)("SumOfReferencesCore") <> SumRefCore Then
                                dt1.Rows(Counter1)("SumOfReferencesCore") = SumRefCore
                                If UsedInCoreCost Then CoreHasBeenChanged = True
                                If UsedInCoreSelling Then SellingHasBeenChanged = True
                                OneValueHasBeenChanged = True
                                ' Each changed reference is listed once, however many Minutes rows
                                ' carry it.
                                If Not ListOfRefsChanged.Contains(Ref) Then ListOfRefsChanged.Add(Ref)
                            End If

                            If dt1.Rows(Counter1)("SumOfReferencesAll") <> SumRefAll Then
                                dt1.Rows(Counter1)("SumOfReferencesAll") = SumRefAll
                                If UsedInCost Then CoreHasBeenChanged = True
                                If UsedInSellPrices Then SellingHasBeenChanged = True
                                OneValueHasBeenChanged = True
                                If Not ListOfRefsChanged.Contains(Ref) Then ListOfRefsChanged.Add(Ref)
                            End If

                            Counter1 += 1

                        End While

                    Next

                    ' The database is written only when at least one cell changed.
                    If OneValueHasBeenChanged Then
                        da.Update(dt1)
                    End If
                    cb.Dispose()
                    da.Dispose()

                    If ListOfRefsChanged.Count > 0 Then
                        SetDataIsWrongOnReferences(ListOfRefsChanged, CoreHasBeenChanged, SellingHasBeenChanged)
                    End If

                Case Else

                    ' A custom reference column must exist in VarColsMinutes with the Created
                    ' format. Otherwise it is handled like a cleanup and all sums are reset.
                    If VarColsMinutes.ContainsKey(ReferenceField) AndAlso VarColsMinutes(ReferenceField).FieldFormat = FieldFormat.Created Then

                        OneValueHasBeenChanged = CalculateSumOfRef(ReferenceField)

                    Else
                        SomethingOccured = True
                    End If

            End Select

            ' Reset path: ReferenceField is cleared so later calls do nothing, both sums are
            ' zeroed for this progress statement, and recalculation of detail rows, selling prices
            ' and embedded workbooks is requested.
            If SomethingOccured Then
                ReferenceField = ""
                cmd.CommandText = "Update Minutes Set SumOfReferencesCore = 0, SumOfReferencesAll= 0 Where ProgressStatementItBelongs = " & ProgressStatement
                cmd.ExecuteNonQuery()
                MustRecalcAllDetailRows = True
                MustRecalcAllDetailRowsSelling = True
                MustRecalcEmbeddedWorkbooks = True
                OneValueHasBeenChanged = True
            End If

            cmd.Dispose()

            Return OneValueHasBeenChanged

        End Function

        ''' <summary>
        ''' Works like the Reference case, but groups by the column named SourceId, read through a
        ''' view called SumOfView that CreateMinutesView builds first. Changed references go to
        ''' SetDataIsWrongOnUserReferences. Returns True only when some stored sum changed.
        ''' </summary>
        Private Function CalculateSumOfRef(SourceId As String) As Boolean

            stopWatch = Stopwatch.StartNew

            AdaptQuantitiesInBase()

            ' SourceId is placed into the SQL unquoted as a column of the view, so it must be a
            ' valid column name there.
            Dim ReferenceTaskQty As String = "CASE When m." & SourceId & " = '' THEN 0 ELSE BoQInternalQuantity END"
            Dim ReferenceCoreTaskQty As String = ReferenceTaskQty
            If DatabaseOfEstimate Then
                ReferenceTaskQty = "CASE When m." & SourceId & " = '' THEN 0 ELSE CASE WHEN m.TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' THEN CASE WHEN Quantity = 0 THEN 0 ELSE (QuantityInBase + QuantityInBaseFromHat)/Quantity END ELSE BoQInternalQuantity END END"
                ReferenceCoreTaskQty = "CASE When m." & SourceId & " = '' THEN 0 ELSE CASE WHEN m.TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' THEN CASE WHEN Quantity = 0 THEN 0 ELSE QuantityInBase/Quantity END ELSE BoQInternalQuantity END END"
            End If

            Dim UsedInCost As Boolean = False
            Dim UsedInCoreCost As Boolean = False
            Dim UsedInSellPrices As Boolean = False
            Dim UsedInCoreSelling As Boolean = False

            ' The columns the view must expose. QuantityInBaseFromHat is requested through the
            ' separate base list. Dictionary.Add throws on a duplicate key, so SourceId must
            ' differ from the other field names added here.
            Dim NeededFields As New Dictionary(Of String, Integer)
            Dim NeededFieldsBase As List(Of String) = Nothing

            NeededFields.Add(SourceId, 0)
            NeededFields.Add("TaskIndex", 0)
            NeededFields.Add("Quantity", 0)

            If DatabaseOfEstimate Then
                NeededFields.Add("QuantityInBase", 0)
                NeededFieldsBase = New List(Of String)
                NeededFieldsBase.Add("QuantityInBaseFromHat")
            End If
            NeededFields.Add("ReferenceToInternalArticle", 0)

            ' Builds or replaces the SumOfView view; both queries below read from it.
            CreateMinutesView(ViewType.Normal, NeededFields, "SumOfView", KindAndNames.MnemonicOnly, 60, False, NeededFieldsBase, Nothing, ViewUsage.Normal, False, "", "", False, False, "", False)

            If RowQueriesForCosts.FieldsNeedCalcul.ContainsKey("SumOfReferencesAll") Then UsedInCost = True
            If RowQueriesForSellingPrices.FieldsNeedCalcul.ContainsKey("SumOfReferencesAll") Then UsedInSellPrices = True
            If RowQueriesForCosts.FieldsNeedCalcul.ContainsKey("SumOfReferencesCore") Then UsedInCoreCost = True
            If RowQueriesForSellingPrices.FieldsNeedCalcul.ContainsKey("SumOfReferencesCore") Then UsedInCoreSelling = True

            ' The same aggregation as the Reference case, with the reference taken from SourceId
            ' in the view.
            Dim Cmd As New SQLiteCommand("Select SUM(" & ReferenceTaskQty & "*Quantity) as SumRefAll, SUM(Case When TaskIndex = 'ZZZZZZZZZZZZZZZZZZZZZZZZ' THEN 0.0 ELSE " & ReferenceCoreTaskQty & "*Quantity END) as SumRefCore, " & SourceId & " as Ref From BoQ b Inner Join SumOfView m On b.BOQLinkedToParent = m.TaskIndex Where b.ProgressStatementItBelongs = " & ProgressStatement & " AND m.ProgressStatementItBelongs = " & ProgressStatement & " AND ReferenceToInternalArticle = '' Group By " & SourceId & " Order By " & SourceId, EstimateConnection)
            Dim DAMinutes As New SQLiteDataAdapter(Cmd)
            Dim DTMinutes As New DataTable
            DAMinutes.Fill(DTMinutes)

            ' Joins Minutes to the view by RowID, so the rows filled here carry Minutes' own sum
            ' columns, which the command builder can update, next to the reference value from the
            ' view.
            Cmd.CommandText = "Select distinct m.RowID, s." & SourceId & " as Ref, m.SumOfReferencesCore, m.SumOfReferencesAll From Minutes m Inner Join SumOfView s On m.RowID = s.RowID Where m.ProgressStatementItBelongs = " & ProgressStatement & " AND s.ProgressStatementItBelongs = " & ProgressStatement & " AND m.ReferenceToInternalArticle = '' Order by s." & SourceId
            Dim CB As New SQLiteCommandBuilder(DAMinutes)
            Dim DTMinutesCumulated As New DataTable
            DAMinutes.Fill(DTMinutesCumulated)

            Dim CoreHasBeenChanged As Boolean = False
            Dim SellingHasBeenChanged As Boolean = False
            Dim ValuesHaveChanged As Boolean = False

            Dim Counter As Integer = 0 ' va servir a ne parcourir qu'une fois DtMinutesCumulated

            Dim ListOfEltIDChanged As New List(Of String)

            ' The same forward-only merge as the Reference case, with both lists ordered by the
            ' SourceId value.
            For Each Rowq As DataRow In DTMinutes.Rows

                Dim SumRefAll As Double = Rowq(0)
                Dim SumRefCore As Double = Rowq(1)
                Dim Ref As String = Rowq(2)

                While Counter < DTMinutesCumulated.Rows.Count

                    Dim ReferenceFromMinutes As String = DTMinutesCumulated.Rows(Counter)("Ref")

                    If ReferenceFromMinutes < Ref Then
                        Counter += 1
                        Continue While
                    ElseIf ReferenceFromMinutes > Ref Then
                        Exit While
                    End If

                    If DTMinutesCumulated.Rows(Counter)("SumOfReferencesCore") <> SumRefCore Then
                        DTMinutesCumulated.Rows(Counter)("SumOfReferencesCore") = SumRefCore
                        If UsedInCoreCost Then CoreHasBeenChanged = True
                        If UsedInCoreSelling Then SellingHasBeenChanged = True
                        ValuesHaveChanged = True
                        If Not ListOfEltIDChanged.Contains(Ref) Then ListOfEltIDChanged.Add(Ref)
                    End If

                    If DTMinutesCumulated.Rows(Counter)("SumOfReferencesAll") <> SumRefAll Then
                        DTMinutesCumulated.Rows(Counter)("SumOfReferencesAll") = SumRefAll
                        If UsedInCost Then CoreHasBeenChanged = True
                        If UsedInSellPrices Then SellingHasBeenChanged = True
                        ValuesHaveChanged = True
                        If Not ListOfEltIDChanged.Contains(Ref) Then ListOfEltIDChanged.Add(Ref)
                    End If

                    Counter += 1 ' Ici on est sur que Ref = ReferenceFromMinutes

                End While

            Next

            If ValuesHaveChanged Then
                DAMinutes.Update(DTMinutesCumulated)
            End If
            CB.Dispose()
            DAMinutes.Dispose()
            Cmd.Dispose()

            ' SetDataIsWrongOnUserReferences receives the column name along with the changed
            ' reference values and the cost and selling flags.
            If ListOfEltIDChanged.Count > 0 Then
                SetDataIsWrongOnUserReferences(SourceId, ListOfEltIDChanged, CoreHasBeenChanged, SellingHasBeenChanged)
            End If

            Return ValuesHaveChanged

        End Function

#End Region

        ''' <summary>
        ''' Computes one reference's total on demand without storing it, using the same
        ''' BoQ-to-Minutes join as the stored sums. CoreOnly leaves out the task index made of Z
        ''' letters and, for an estimate database, uses QuantityInBase alone for the Y-letter task.
        ''' No matching rows gives NULL, which is returned as 0.
        ''' </summary>
        Public Function GetTotalQuantityForReference(Reference As String, CoreOnly As Boolean) As Double

            AdaptQuantitiesInBase()

            Dim ReferenceTaskQty As String = "BoQInternalQuantity"
            If DatabaseOfEstimate Then
                If CoreOnly Then
                    ReferenceTaskQty = "CASE WHEN TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' THEN QuantityInBase/Quantity ELSE BoQInternalQuantity END"
                Else
                    ReferenceTaskQty = "CASE WHEN TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' THEN (QuantityInBase + QuantityInBaseFromHat)/Quantity ELSE BoQInternalQuantity END"
                End If
            End If

            Dim CoreOnlyString As String = ""
            If CoreOnly Then
                CoreOnlyString = " AND TaskIndex <> 'ZZZZZZZZZZZZZZZZZZZZZZZZ'"
            End If
            Dim Cmd As New SQLiteCommand("Select SUM(" & ReferenceTaskQty & "*Quantity) as SumRef From BoQ b Inner Join Minutes m On b.BOQLinkedToParent = m.TaskIndex Where b.ProgressStatementItBelongs = " & ProgressStatement & " AND m.ProgressStatementItBelongs = " & ProgressStatement & " AND ReferenceToInternalArticle = '' AND Reference = '" & Reference.Replace("'", "''") & "'" & CoreOnlyString, EstimateConnection)
            Dim Total As Object = Cmd.ExecuteScalar
            Cmd.Dispose()

            If Total Is Nothing OrElse IsDBNull(Total) Then
                Return 0.0
            Else
                Return CDbl(Total)
            End If

        End Function

#End Region

#Region "Select Queries"

        ''' <summary>
        ''' Expands every spec of exactly four comma-separated parts: a name, a value field, a
        ''' condition field and a value list. Their columns are added to NeededFields and to
        ''' ForceInOneView with value 0, each only when its mnemonic is in VarColsMinutes and it is
        ''' not already present. The spec strings themselves stay in the list, and specs with
        ''' another part count are ignored.
        ''' </summary>
        Private Sub GetNeededFields(ByRef NeededFields As List(Of String), ByRef ForceInOneView As Dictionary(Of String, Integer), Collapsed As Boolean)

            ' The loop runs over a copy because it adds to NeededFields, and adding to a List
            ' while enumerating it throws InvalidOperationException.
            Dim TempList As New List(Of String)(NeededFields)
            For Each f In TempList
                If f.Contains(",") Then
                    Dim TempString() = f.Split(",")
                    Dim VariableValueIfTrue As String = ""
                    Dim VariableValueIfTrueRaw As String = ""
                    Dim ConditionString As String = ""
                    If TempString.Length = 4 Then
                        Dim VariableName = TempString(0)
                        VariableValueIfTrue = TempString(1)
                        Dim VariableValueMnemo = GetFieldMnemonic(VariableValueIfTrue)
                        Dim VariableValueExtension = GetExtension(VariableValueIfTrue)
                        ' In collapsed mode, line selling prices are replaced by group ones,
                        ' keeping the extension; for example, LineSellingTotalPrice plus its
                        ' extension becomes GroupSellingTotalPrice plus the same extension.
                        If Collapsed Then
                            If VariableValueMnemo = "LineSellingPricePerUnit" Then
                                VariableValueIfTrue = "GroupSellingPricePerUnit" & VariableValueExtension
                            End If
                            If VariableValueMnemo = "LineSellingTotalPrice" Then
                                VariableValueIfTrue = "GroupSellingTotalPrice" & VariableValueExtension
                            End If
                        End If

                        ConditionString = TempString(2)
                        ' Despite its name, this holds the condition column with every # removed,
                        ' and that column is what gets added below.
                        VariableValueIfTrueRaw = ConditionString.Replace("#", "")
                        Dim Condition = GetFieldMnemonic(ConditionString).TrimEnd("#"c)

                        If VarColsMinutes.ContainsKey(VariableValueMnemo) Then
                            If Not NeededFields.Contains(VariableValueIfTrue) Then
                                NeededFields.Add(VariableValueIfTrue)
                            End If
                            If Not ForceInOneView.ContainsKey(VariableValueIfTrue) Then
                                ForceInOneView.Add(VariableValueIfTrue, 0)
                            End If
                        End If
                        If VarColsMinutes.ContainsKey(Condition) Then
                            If Not NeededFields.Contains(VariableValueIfTrueRaw) Then
                                NeededFields.Add(VariableValueIfTrueRaw)
                            End If
                            If Not ForceInOneView.ContainsKey(VariableValueIfTrueRaw) Then
                                ForceInOneView.Add(VariableValueIfTrueRaw, 0)
                            End If
                        End If
                        ' A # in the condition also pulls in the matching rate column, named by
                        ' replacing Currency with CurrencyRate, when that column is known.
                        If ConditionString.Contains("#") Then
                            Dim VariableValueIfTrueRawCurrencyRate As String = VariableValueIfTrueRaw.Replace("Currency", "CurrencyRate")
                            Dim VariableValueIfTrueRawCurrencyRateMnemo = GetFieldMnemonic(VariableValueIfTrueRawCurrencyRate)
                            If VarColsMinutes.ContainsKey(VariableValueIfTrueRawCurrencyRateMnemo) Then
                                If Not NeededFields.Contains(VariableValueIfTrueRawCurrencyRate) Then
                                    NeededFields.Add(VariableValueIfTrueRawCurrencyRate)
                                End If
                                If Not ForceInOneView.ContainsKey(VariableValueIfTrueRawCurrencyRate) Then
                                    ForceInOneView.Add(VariableValueIfTrueRawCurrencyRate, 0)
                                End If
                            End If
                        End If
                    End If
                End If
            Next

        End Sub

        ''' <summary>
        ''' Returns one SELECT per view, at the same index as Views. Each starts with RowId and
        ''' ProgressLineNumber, then the NeededInAllViews columns, then ReferenceToInternalArticle
        ''' for view 0 of an estimate database. It then adds every needed field that ViewFields
        ''' assigns to that view. The text ends in WHERE {0}, a composite-format placeholder for the
        ''' row filter.
        ''' </summary>
        Private Function GetNeededQueries(Views As List(Of ViewInfo), ByRef NeededFields As List(Of String), ViewFields As Dictionary(Of String, Integer), Collapsed As Boolean, NeededInAllViews As List(Of String)) As String()

            ' Upper bound Views.Count - 1; an empty Views gives a zero-length array and no
            ' queries.
            Dim ConditionalFieldsValue(Views.Count - 1) As String
            For CounterI = 0 To Views.Count - 1

                ConditionalFieldsValue(CounterI) = "RowId, ProgressLineNumber"

                If NeededInAllViews IsNot Nothing Then
                    For Each f In NeededInAllViews
                        ConditionalFieldsValue(CounterI) &= ", " & f
                    Next
                End If

                If DatabaseOfEstimate And CounterI = 0 Then
                    ConditionalFieldsValue(CounterI) &= ", ReferenceToInternalArticle"
                End If
                For Each f In NeededFields
                    If f.Contains(",") Then
                        Dim TempString() = f.Split(",")
                        Dim VariableName As String = ""
                        Dim VariableValueIfTrue As String = ""
                        Dim VariableValueMnemo As String = ""
                        Dim VariableValueExtension As String = ""
                        Dim VariableValueIfTrueRaw As String = ""
                        Dim ConditionString As String = ""
                        Dim Condition As String = ""
                        If TempString.Length = 4 Then
                            VariableName = TempString(0)
                            VariableValueIfTrue = TempString(1)
                            VariableValueMnemo = GetFieldMnemonic(VariableValueIfTrue)
                            VariableValueExtension = GetExtension(VariableValueIfTrue)
                            If Collapsed Then
                                If VariableValueMnemo = "LineSellingPricePerUnit" Then
                                    VariableValueIfTrue = "GroupSellingPricePerUnit" & VariableValueExtension
                                End If
                                If VariableValueMnemo = "LineSellingTotalPrice" Then
                                    VariableValueIfTrue = "GroupSellingTotalPrice" & VariableValueExtension
                                End If
                            End If
                            ' ViewFields must hold every spec value field, after the collapsed
                            ' renaming, and every plain field; a missing key throws
                            ' KeyNotFoundException.
                            If ViewFields(VariableValueIfTrue) = CounterI Then
                                ConditionString = TempString(2)
                                VariableValueIfTrueRaw = ConditionString.Replace("#", "")
                                Condition = GetFieldMnemonic(ConditionString).TrimEnd("#"c)
                                ' The fourth part splits on | into quoted SQL literals with quotes
                                ' doubled; for example, A|B'C becomes 'A','B''C'.
                                Dim ListOfValues = "'" & TempString(3).Replace("'", "''").Replace("|", "','") & "'"
                                If VarColsMinutes.ContainsKey(VariableValueMnemo) AndAlso VarColsMinutes.ContainsKey(Condition) Then
                                    ' Example: the spec X,LineSellingTotalPrice,Currency#,EUR|USD
                                    ' yields CASE WHEN Currency IN ('EUR','USD') THEN
                                    ' LineSellingTotalPrice/CurrencyRate ELSE 0.0 END AS X.
                                    ' Without #, no division is applied.
                                    If ConditionString.Contains("#") Then
                                        Dim VariableValueIfTrueRawCurrencyRate As String = VariableValueIfTrueRaw.Replace("Currency", "CurrencyRate")
                                        ConditionalFieldsValue(CounterI) = ConditionalFieldsValue(CounterI) & ", CASE WHEN " & VariableValueIfTrueRaw & " IN (" & ListOfValues & ") THEN " + VariableValueIfTrue + "/" & VariableValueIfTrueRawCurrencyRate & " ELSE 0.0 END AS " & VariableName
                                    Else
                                        ConditionalFieldsValue(CounterI) = ConditionalFieldsValue(CounterI) & ", CASE WHEN " & VariableValueIfTrueRaw & " IN (" & ListOfValues & ") THEN " + VariableValueIfTrue + " ELSE 0.0 END AS " & VariableName
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' A plain field is selected only if its mnemonic is known, its source
                        ' table is not DataMinutesPLDetail, and ViewFields assigns it to this
                        ' view.
                        If VarColsMinutes.ContainsKey(GetFieldMnemonic(f)) AndAlso VarColsMinutes(GetFieldMnemonic(f)).FromWhichTable <> FromWhichTableEnum.DataMinutesPLDetail AndAlso ViewFields(f) = CounterI Then
                            ConditionalFieldsValue(CounterI) = ConditionalFieldsValue(CounterI) & ", " & f
                        End If
                    End If
                Next
                ConditionalFieldsValue(CounterI) = "SELECT " & ConditionalFieldsValue(CounterI) & " FROM " & Views(CounterI).ViewName & " WHERE {0}"
            Next

            Return ConditionalFieldsValue

        End Function

#End Region

    End Class

End Namespace
