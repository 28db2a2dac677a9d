' Recomputes the per-period values of estimate rows whose time frames follow the planner, and
' copies the values of fields flagged as unique across rows that share a Reference.
' CalculateTimeFrameFieldsFollowingPlanner builds a filter, chooses a query shape from the Gantt
' mode, and reads the matching rows into memory. GetDetailFollowingCurve fills one dictionary per
' row, and the result is written into DataMinutesPLDetail by delete, update or insert before
' PlannerDataIsWrong is cleared. SynchronizeUniqueFields walks rows grouped by Reference and
' gathers values through GetFieldsFromSynchroRow. It then hands each group's aggregate to
' WriteRowInfoForUpdate, keyed by that Reference.
Option Explicit On
Imports System.Data.SQLite
Imports System.Transactions
Imports DocumentFormat.OpenXml
Imports GemBox
Imports KS
Imports Qdv
Imports Qdv.Common
Imports Qdv.Common.FishEye
Imports Qdv.CommonApi
Imports QDAPI
Imports QDAPI.Common
Imports LorsaTro.Data

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

    ''' <summary>
    ''' Returns True when the query matched at least one row, whether or not any detail value
    ''' changed. The LineNumber filter is applied only when TaskIndex is not empty, so an empty
    ''' TaskIndex ignores LineNumber entirely.
    ''' </summary>
    Private Function CalculateTimeFrameFieldsFollowingPlanner(ByVal TaskIndex As String, ByVal LineNumber As Integer, ByVal ForceComputation As Boolean) As Boolean

        'Compute the time frames following the planner in the row LineNumber (if zero all rows) 

        Dim ConditionQry As String = ""
        Dim ConditionQry2 As String
        Dim i As Integer
        Dim rr As DataRow
        Dim dt As DataTable
        Dim PreviousRowID As Long
        Dim CurRowID As Long
        Dim CurSetOfFields As String
        Dim TimeFramesForTimeUnit As Dictionary(Of Integer, Double)

        ' Every query is limited to the current progress statement, to rows with a positive line
        ' number and to rows with a non-empty Curve; Format with "0" renders the numbers as plain
        ' integer text.
        ConditionQry = "Where m.ProgressStatementItBelongs = " & Format(Me.TheCurrentProgressStatement, "0") & " AND LineNumber > 0" & " AND Curve <> ''"
        'If the taskindex contains something go for a restricted computation
        If TaskIndex = "" Then
            ' With no task index, only task indexes beginning with 001 are taken.
            ConditionQry = ConditionQry & " AND TaskIndex like '001%'"
        Else
            ' The task index is bound as a parameter; it is added to the command only when not
            ' empty, which matches the only case where this placeholder appears.
            ConditionQry = ConditionQry & " AND TaskIndex = @TaskIndex"
            If LineNumber > 0 Then
                ConditionQry = ConditionQry & " AND LineNumber = " & Format(LineNumber, "0")
            End If
        End If

        'If the PlannerDataIsWrong is at 0 go for a restricted computation
        If ForceComputation Then
            ' Leaves the filter unchanged, so rows are selected whatever their PlannerDataIsWrong
            ' value.
            ConditionQry = ConditionQry
        Else
            ConditionQry = ConditionQry & " AND PlannerDataIsWrong = 1"
        End If

        ' Only sets of fields whose time frames follow the planner are computed; every query below
        ' therefore joins SetOfFieldInfo under the alias s.
        ConditionQry = ConditionQry & " AND s.TimeFrameFollowsPlanner = 1"

        ' With the LEFT JOIN used below, g.KeyInGantt is null only for rows with no
        ' DataMinutesGantt link. The BoQ part of the combined query then covers only those rows,
        ' and the second part covers the linked ones.
        ConditionQry2 = ConditionQry & " AND g.KeyInGantt is Null" 'We add this to avoid unwanted update of data comming from gantt. To add condition we convert the NOT EXISTS clause into the LEFT JOIN version.

        Using adt As New SQLiteCommand("", EstimateConnection)
        If TaskIndex <> "" Then adt.Parameters.AddWithValue("@TaskIndex", TaskIndex)

        ' Each mode yields the same ten columns in the same order, which the loop below reads by
        ' name.
        Select Case Me.GanttFeature
            Case Estimate.EGantt.Minutes, Estimate.EGantt.MinutesNoHost

                ' Minutes mode links each row to Gantt tasks through DataMinutesGantt and takes
                ' that link's percent. A row with several links yields several result rows with
                ' the same RowID and set of fields, which the ordering keeps adjacent.
                adt.CommandText = "Select m.RowID, m.TaskIndex, m.Linenumber, d.SetOfFields, d.Instruction, d.Curve, t.StartDate, t.EndDate, t.Duration, g.percent as Percent" _
                    & " From Minutes m" _
                    & " Inner Join DataMinutesPL d On m.RowID = d.IDInMinutes" _
                    & " Inner Join SetOfFieldInfo s On d.SetOfFields = s.SetOfFields" _
                    & " Inner Join DataMinutesGantt g On m.rowid = g.IdInMinutes" _
                    & " Inner Join Gantt t On g.KeyInGantt = t.KeyInGantt AND m.ProgressStatementItBelongs = t.ProgressStatementItBelongs" _
                    & " " & ConditionQry _
                    & " Order By d.SetOfFields, m.rowid"

            Case Estimate.EGantt.WBS

                'We remove the condition on g.keyInGantt (we want data comming from Gantt which is not the case when using INNER JOIN and set 100% to every line of BOQ) 
                adt.CommandText = "Select m.RowID, m.TaskIndex, m.Linenumber, d.SetOfFields, d.Instruction, d.Curve, t.StartDate, t.EndDate, t.Duration, 100 as Percent" _
                    & " From BoQ b Inner Join Minutes m ON b.BoQHexIndex = m.TaskIndex AND b.ProgressStatementItBelongs = m.ProgressStatementItBelongs" _
                    & " Inner Join DataMinutesPL d On m.RowID = d.IDInMinutes" _
                    & " Inner Join SetOfFieldInfo s On d.SetOfFields = s.SetOfFields" _
                    & " Inner Join Gantt t On b.BoQKeyInGantt = t.KeyInGantt AND m.ProgressStatementItBelongs = t.ProgressStatementItBelongs" _
                    & " " & ConditionQry _
                    & " Order By d.SetOfFields, m.rowid"

            Case Estimate.EGantt.WBSAndMinutes

                ' Explicit aliases give both halves of the UNION ALL the same column names. This
                ' half handles rows without their own Gantt link through their BoQ line at 100
                ' percent.
                adt.CommandText = "Select m.RowID as RowID, m.TaskIndex as TaskIndex, m.Linenumber as Linenumber, d.SetOfFields as SetOfFields, d.Instruction as Instruction, d.Curve as Curve, t.StartDate as StartDate, t.EndDate as EndDate, t.Duration as Duration, 100 as Percent" _
                    & " From BoQ b Inner Join Minutes m ON b.BoQHexIndex = m.TaskIndex AND b.ProgressStatementItBelongs = m.ProgressStatementItBelongs" _
                    & " Inner Join DataMinutesPL d On m.RowID = d.IDInMinutes" _
                    & " Inner Join SetOfFieldInfo s On d.SetOfFields = s.SetOfFields" _
                    & " Inner Join Gantt t On b.BoQKeyInGantt = t.KeyInGantt AND m.ProgressStatementItBelongs = t.ProgressStatementItBelongs" _
                    & " Left Join DataMinutesGantt g On m.rowid = g.IdInMinutes " _
                    & " " & ConditionQry2

                'We remove the condition on g.keyInGantt (we want data comming from Gantt which is not the case when using INNER JOIN and set 100% to every line of BOQ) 
                adt.CommandText = adt.CommandText & " UNION ALL "
                ' The second half takes rows that have their own Gantt link, with that link's
                ' percent, just as in Minutes mode.
                adt.CommandText = adt.CommandText _
                    & "Select m.RowID as RowID, m.TaskIndex as TaskIndex, m.Linenumber as Linenumber, d.SetOfFields as SetOfFields, d.Instruction as Instruction, d.Curve as Curve, t.StartDate as StartDate, t.EndDate as EndDate, t.Duration as Duration, g.percent as Percent" _
                    & " From Minutes m" _
                    & " Inner Join DataMinutesPL d On m.RowID = d.IDInMinutes" _
                    & " Inner Join SetOfFieldInfo s On d.SetOfFields = s.SetOfFields" _
                    & " Inner Join DataMinutesGantt g On m.rowid = g.IdInMinutes" _
                    & " Inner Join Gantt t On g.KeyInGantt = t.KeyInGantt AND m.ProgressStatementItBelongs = t.ProgressStatementItBelongs" _
                    & " " & ConditionQry _
                    & " Order By d.SetOfFields, m.rowid"

        End Select

        Using adp As New SQLiteDataAdapter(adt)

        dt = New DataTable
        ' The whole result is loaded into memory first, so the detail writes below run after the
        ' read has finished.
        adp.Fill(dt)

        Dim CmdUpdateDetailsPL As SQLiteCommand = Nothing
        Dim CmdInsertDetailsPL As SQLiteCommand = Nothing
        Dim CmdDeleteDetailsPL As SQLiteCommand = Nothing
        Try

        ' The commands are created only when there are rows; with an empty result the loop never
        ' runs, so the Nothing commands are never touched.
        If dt.Rows.Count > 0 Then
            ' The three commands are keyed by row, column id and position, and are reused for
            ' every position of every row by changing their parameter values.
            CmdUpdateDetailsPL = New SQLiteCommand("Update DataMinutesPLDetail" _
                                     & " Set Value = @Value" _
                                     & " Where IdInMinutes = @IdInMinutes AND ColumnID = @ColumnID AND Position = @Position", Me.EstimateConnection)
            CmdUpdateDetailsPL.Parameters.Add("@Value", DbType.Double)
            CmdUpdateDetailsPL.Parameters.Add("@IdInMinutes", DbType.Int64)
            CmdUpdateDetailsPL.Parameters.Add("@ColumnID", DbType.String)
            CmdUpdateDetailsPL.Parameters.Add("@Position", DbType.Int32)

            CmdInsertDetailsPL = New SQLiteCommand("Insert Into DataMinutesPLDetail (IdInMinutes, SetOfFields, ColumnID, Position, Value)" _
                                      & " Values (@IdInMinutes, @SetOfFields, @ColumnID, @Position, @Value)", Me.EstimateConnection)
            CmdInsertDetailsPL.Parameters.Add("@Value", DbType.Double)
            CmdInsertDetailsPL.Parameters.Add("@IdInMinutes", DbType.Int64)
            CmdInsertDetailsPL.Parameters.Add("@SetOfFields", DbType.String)
            CmdInsertDetailsPL.Parameters.Add("@ColumnID", DbType.String)
            CmdInsertDetailsPL.Parameters.Add("@Position", DbType.Int32)

            CmdDeleteDetailsPL = New SQLiteCommand("Delete From DataMinutesPLDetail" _
                                     & " Where IdInMinutes = @IdInMinutes AND ColumnID = @ColumnID AND Position = @Position", Me.EstimateConnection)
            CmdDeleteDetailsPL.Parameters.Add("@IdInMinutes", DbType.Int64)
            CmdDeleteDetailsPL.Parameters.Add("@ColumnID", DbType.String)
            CmdDeleteDetailsPL.Parameters.Add("@Position", DbType.Int32)

        End If

        ' Starting at -1 makes the first result row count as a new RowID.
        PreviousRowID = -1
        TimeFramesForTimeUnit = New Dictionary(Of Integer, Double)

        For i = 0 To dt.Rows.Count - 1

            rr = dt.Rows(i)

            CurRowID = CType(rr!RowID, Long)
            CurSetOfFields = CStr(rr!SetOfFields)
            ' The last argument is True on the first result row of a RowID and False on the
            ' following adjacent rows of that RowID, which share the same dictionary.
            Me.GetDetailFollowingCurve(rr, TimeFramesForTimeUnit, Not (CurRowID = PreviousRowID))

            ' The values are written once, after the last adjacent result row of a RowID. For
            ' example, with RowIDs 5, 5, 8 the writes happen at index 1 (for 5) and index 2 (for
            ' 8).
            If i = dt.Rows.Count - 1 OrElse dt.Rows(i + 1)!RowID <> CurRowID Then
                CmdUpdateDetailsPL.Parameters("@IdInMinutes").Value = CurRowID
                ' All positions of a set of fields are stored under one column id formed from the
                ' set-of-fields name plus the suffix _InputPerUnitPeriods.
                CmdUpdateDetailsPL.Parameters("@ColumnID").Value = CurSetOfFields & "_InputPerUnitPeriods"

                CmdInsertDetailsPL.Parameters("@IdInMinutes").Value = CurRowID
                CmdInsertDetailsPL.Parameters("@SetOfFields").Value = CurSetOfFields
                CmdInsertDetailsPL.Parameters("@ColumnID").Value = CurSetOfFields & "_InputPerUnitPeriods"

                CmdDeleteDetailsPL.Parameters("@IdInMinutes").Value = CurRowID
                CmdDeleteDetailsPL.Parameters("@ColumnID").Value = CurSetOfFields & "_InputPerUnitPeriods"

                ' Positions are read by key from 0 to Count-1, so the dictionary must hold every
                ' key in that range; a gap raises KeyNotFoundException.
                For j = 0 To TimeFramesForTimeUnit.Count - 1
                    ' A zero value deletes the stored position rather than storing 0, so the
                    ' detail table keeps only non-zero positions.
                    If TimeFramesForTimeUnit(j) = 0 Then
                        CmdDeleteDetailsPL.Parameters("@Position").Value = j

                        CmdDeleteDetailsPL.ExecuteNonQuery()

                    Else

                        CmdUpdateDetailsPL.Parameters("@Position").Value = j
                        CmdUpdateDetailsPL.Parameters("@Value").Value = TimeFramesForTimeUnit(j)


                        ' Update first, insert on miss: when no detail row exists yet for this
                        ' position, the update affects 0 rows and the value is inserted. For
                        ' example, a first computation of position 3 updates nothing, then
                        ' inserts.
                        If CmdUpdateDetailsPL.ExecuteNonQuery = 0 Then

                            CmdInsertDetailsPL.Parameters("@Position").Value = j
                            CmdInsertDetailsPL.Parameters("@Value").Value = TimeFramesForTimeUnit(j)

                            CmdInsertDetailsPL.ExecuteNonQuery()

                        End If
                    End If
                Next

            End If

            ' Drives the new-RowID flag passed on the next iteration.
            PreviousRowID = CurRowID
        Next i

        ' The flags are cleared only when rows were processed and the
        ' CostAndTimeDetailsForTimeframes calculation flag is set. The command reuses adt, with
        ' its @TaskIndex parameter, and the same filter, but without the Gantt joins, so it can
        ' also match rows the main query skipped for lack of a Gantt link.
        If dt.Rows.Count > 0 AndAlso Me.CalculationFlags.GetFlag(clCalculationFlags.FL.CostAndTimeDetailsForTimeframes) Then
            adt.CommandText = "Update DataMinutesPL Set PlannerDataIsWrong = 0 Where IdInMinutes IN (Select m.RowID From Minutes m Inner Join DataMinutesPL d ON m.RowID = d.IDInMinutes Inner Join SetOfFieldInfo s On d.SetOfFields = s.SetOfFields " & ConditionQry & ")"
            adt.ExecuteNonQuery()
        End If

        Return dt.Rows.Count > 0
        Finally
            ' Disposal runs even on an exception; the commands are Nothing when no row was found.
            If CmdUpdateDetailsPL IsNot Nothing Then CmdUpdateDetailsPL.Dispose()
            If CmdInsertDetailsPL IsNot Nothing Then CmdInsertDetailsPL.Dispose()
            If CmdDeleteDetailsPL IsNot Nothing Then CmdDeleteDetailsPL.Dispose()
        End Try
        End Using
        End Using

    End Function

    ''' <summary>
    ''' Fills the values of the requested keys of fields for one row; fields is both the request and
    ''' the result. Keys handled as unique by GetReturnColumnIds are dropped. With
    ''' OnlyExistingFields, keys whose value is Nothing, equals the column default, or is a
    ''' year-1900 date are removed and listed in NotExistingFields when that dictionary is supplied.
    ''' </summary>
    Private Sub GetFieldsFromSynchroRow(ByVal taskindex As String, ByVal linenumber As Integer, ByVal fields As Dictionary(Of String, Object), Optional ByVal OnlyExistingFields As Boolean = False, Optional ByRef NotExistingFields As Dictionary(Of String, Object) = Nothing)

        Dim CopyFields As Dictionary(Of String, Object)
        Dim LineNumbers As Dictionary(Of Integer, List(Of String))


        ' Asks for a single line by passing the same number as first and last line; the result is
        ' keyed by line number.
        LineNumbers = Me.GetReturnColumnIds(taskindex, linenumber, linenumber, True)

        'remove the fields returned by GetReturnColumnIds as unique, because the function manages the specificity about unique synchronization for such fields
        If LineNumbers.ContainsKey(linenumber) Then
            For Each s In LineNumbers(linenumber)
                If fields.ContainsKey(s) Then fields.Remove(s)
            Next
        End If

        ' Every requested key was handled as unique, so there is nothing left to read and the
        ' caller gets an empty dictionary.
        If fields.Count = 0 Then
            'All the fields has been gotten as the unique fields with the GetReturnColumnIds. Exit sub
            Exit Sub
        End If

        ' Keeps the requested keys so the loops below enumerate this copy while fields is
        ' modified; changing a dictionary during enumeration of its own keys throws.
        CopyFields = New Dictionary(Of String, Object)(fields)

        Me.GetRowInfo(taskindex, linenumber, GetRowInfoMode.Fields, fields, False, 0, True, False, KindAndNames.MnemonicOnly, True)

        If fields.Count > 0 Then
            For Each key In CopyFields.Keys
                Select Case key
                    Case "TaskInGantt"
                        ' For these keys GetRowInfo gives only a marker. A non-empty marker is
                        ' replaced by the full Gantt or blob data, and an empty one becomes
                        ' Nothing, which the filter below then removes.
                        If fields(key) <> "" Then
                            fields(key) = Me.GetRowInfoGantt(taskindex, linenumber)
                        Else
                            fields(key) = Nothing
                        End If

                    Case "EmbeddedExcel", "EmbeddedWord"
                        If fields(key) <> "" Then
                            fields(key) = Me.GetRowInfoBlob(taskindex, linenumber, key, Common.RowType.Normal)
                        Else
                            fields(key) = Nothing
                        End If
                End Select
            Next
        End If

        ' A field counts as present only if it holds a real value; keys that are not columns in
        ' VarColsMinutes are kept as read.
        If OnlyExistingFields Then
            For Each key In CopyFields.Keys
                If VarColsMinutes.ContainsKey(key) Then
                    If fields(key) Is Nothing Then
                        fields.Remove(key)
                        If NotExistingFields IsNot Nothing AndAlso Not NotExistingFields.ContainsKey(key) Then NotExistingFields.Add(key, Nothing)
                    Else
                        Select Case VarColsMinutes(key).FieldFormat
                            Case FieldFormat.NumericField, FieldFormat.CheckField
                                If fields(key) = VarColsMinutes(key).DefaultValueNumericField Then
                                    fields.Remove(key)
                                    If NotExistingFields IsNot Nothing AndAlso Not NotExistingFields.ContainsKey(key) Then NotExistingFields.Add(key, Nothing)
                                End If
                            Case FieldFormat.TextField
                                If fields(key) = VarColsMinutes(key).DefaultValueTextField Then
                                    fields.Remove(key)
                                    If NotExistingFields IsNot Nothing AndAlso Not NotExistingFields.ContainsKey(key) Then NotExistingFields.Add(key, Nothing)
                                End If
                            Case FieldFormat.DateField
                                If TypeOf fields(key) Is Date Then
                                    ' A year-1900 date stands for an empty date and is removed
                                    ' like a default value.
                                    If CDate(fields(key)).Year = 1900 Then
                                        fields.Remove(key)
                                        If NotExistingFields IsNot Nothing AndAlso Not NotExistingFields.ContainsKey(key) Then NotExistingFields.Add(key, Nothing)
                                    End If
                                End If
                        End Select
                    End If
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Collects the unique columns, optionally limited to FieldsToSynchronize, and returns at once
    ''' when there are none.
    ''' </summary>
    Public Sub SynchronizeUniqueFields(Optional ByVal FieldsToSynchronize As List(Of String) = Nothing)
        Dim FieldsToSync As Dictionary(Of String, Object)
        Dim CurRef As String
        Dim CurUid As String
        Dim CurLinenumber As Integer
        Dim AtLeast1Line As Boolean
        Dim AggregatedFieldsFromLine As Dictionary(Of String, Object)
        Dim AggregatedFieldsFromLine2 As Dictionary(Of String, Object)

        FieldsToSync = New Dictionary(Of String, Object)

        For Each mCol As ColumnDefiner In VarColsMinutes.Values

            If mCol.IsUniqueField Then
                'Filtrer ici sur la venue d'un paramètre ou si la colonne n'est pas synchronized avec toutes les rows le process ne la traite pas
                If FieldsToSynchronize Is Nothing OrElse FieldsToSynchronize.Contains(mCol.ColumnId) Then
                    FieldsToSync.Add(mCol.ColumnId, Nothing)
                End If
            End If
        Next

        If FieldsToSync.Count = 0 Then
            Exit Sub
        End If

        ' Takes rows with a Reference and no internal article reference, restricted to rows
        ' flagged SYNCHRONIZEWHENUNIQUE unless the all-rows editing option is set. Within each
        ' Reference, rows without EmbeddedExcel come first, each kind newest AlterDate first.
        Using CmdSynchro As New SQLiteCommand("", EstimateConnection), AdpSynchro As New SQLiteDataAdapter(CmdSynchro), DtForSynchro As New DataTable

            If Me.EditingOptions.GetFlag(clEditingOptions.FL.SynchronizeUniqueFieldsForAllRows) Then
                CmdSynchro.CommandText = "Select RowID, TaskIndex, LineNumber, Reference from Minutes Where ProgressStatementItBelongs = " & CStr(Me.ProgressStatement) & " AND Reference <> ''" & " AND ReferenceToInternalArticle = ''" & " ORDER BY Reference, (CASE WHEN EmbeddedExcel IS NULL THEN 0 ELSE 1 END), AlterDate DESC"
            Else
                CmdSynchro.CommandText = "Select RowID, TaskIndex, LineNumber, Reference from Minutes Where ProgressStatementItBelongs = " & CStr(Me.ProgressStatement) & " AND Reference <> ''" & " AND SYNCHRONIZEWHENUNIQUE = 1" & " AND ReferenceToInternalArticle = ''" & " ORDER BY Reference, (CASE WHEN EmbeddedExcel IS NULL THEN 0 ELSE 1 END), AlterDate DESC"
            End If

            AdpSynchro.Fill(DtForSynchro)

            CurRef = ""
            Dim CurRowID As Long
            CurUid = ""
            AtLeast1Line = False
            AggregatedFieldsFromLine = Nothing
            AggregatedFieldsFromLine2 = Nothing
            For Each dr As DataRow In DtForSynchro.Rows
                ' A change of Reference (column 3) closes the previous group: its aggregate, if
                ' any, is written, and the new group's first row is remembered without being read
                ' yet.
                If dr(3) <> CurRef Then
                    If AggregatedFieldsFromLine IsNot Nothing AndAlso AggregatedFieldsFromLine.Count > 0 AndAlso CurRef <> "" Then
                        Dim col As New Dictionary(Of String, Object)
                        col.Add("Reference", CurRef)
                        Me.WriteRowInfoForUpdate(col, AggregatedFieldsFromLine, True, Nothing)
                    End If

                    ' The pending first row is read only when a second row of the same Reference
                    ' arrives. A Reference with a single row therefore leaves the aggregate
                    ' Nothing, and nothing is written for it.
                    AtLeast1Line = True
                    AggregatedFieldsFromLine = Nothing
                    CurRowID = CType(dr(0), Long)
                    CurUid = CStr(dr(1))
                    CurLinenumber = CInt(dr(2))
                    CurRef = CStr(dr(3))
                ElseIf AtLeast1Line Then
                    'Init aggregated fields from first row in the group
                    AggregatedFieldsFromLine = New Dictionary(Of String, Object)(FieldsToSync)
                    ' The aggregate starts from the group's first row in the query order, keeping
                    ' only fields that hold real values.
                    GetFieldsFromSynchroRow(CurUid, CurLinenumber, AggregatedFieldsFromLine, True)
                    AtLeast1Line = False
                Else
                    'if some fields are not filled during the aggregation operation, check if there are available values in the next rows
                    If AggregatedFieldsFromLine.Count < FieldsToSync.Count Then
                        AggregatedFieldsFromLine2 = New Dictionary(Of String, Object)(FieldsToSync)
                        GetFieldsFromSynchroRow(CStr(dr(1)), CInt(dr(2)), AggregatedFieldsFromLine2, True)
                        For Each key In FieldsToSync.Keys
                            If AggregatedFieldsFromLine2.ContainsKey(key) AndAlso Not AggregatedFieldsFromLine.ContainsKey(key) Then
                                AggregatedFieldsFromLine.Add(key, AggregatedFieldsFromLine2(key))
                            End If
                        Next
                    End If
                End If
            Next

            ' The last group has no following Reference change to trigger its write, so it is
            ' written here.
            If AggregatedFieldsFromLine IsNot Nothing AndAlso AggregatedFieldsFromLine.Count > 0 AndAlso CurRef <> "" Then
                Dim col As New Dictionary(Of String, Object)
                col.Add("Reference", CurRef)
                Me.WriteRowInfoForUpdate(col, AggregatedFieldsFromLine, True, Nothing)
            End If

        End Using

    End Sub

    Public Sub SynchronizeUniqueFields(ByVal TaskIndex As String, ByVal FirstLineNr As Integer, ByVal LastLineNr As Integer, ByVal SyncMode As ESynchroMode)
        Dim Condition As String = "Taskindex = '" & If(TaskIndex, "").Replace("'", "''") & "' AND LineNumber >= " & CStr(FirstLineNr) & " AND LineNumber <= " & CStr(LastLineNr)
        Me.SynchronizeUniqueFields(Condition, "", SyncMode, Nothing)
    End Sub

End Class
End Namespace
