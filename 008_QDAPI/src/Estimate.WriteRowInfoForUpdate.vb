' Applies a batch of field updates to every estimate row that matches a filter, and also provides
' a helper that reads one field's value for a row. WriteRowInfoForUpdate turns IdentifyFields and
' Excludefields into a SQL FROM/WHERE fragment, choosing between the Minutes table, a join with
' BoQ, or a temporary UpdateView. It writes Gantt-related fields row by row, then runs the
' generated update commands inside an internal transaction. After that it raises recalculation
' flags and propagates unique fields to other rows that share the same Reference. GetValueFromBase
' picks a value either from the calculated grid of a RowQueries object or from the stored value,
' and converts it to the field's format.
Imports System.Transactions
Imports SpreadsheetGear
Imports Newtonsoft.Json
Imports Qdv.CommonApi
Imports System.Data.SQLite
Imports Qdv.UserApi.EventArgs
Imports QDAPI.EventArguments
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography

Namespace QDAPI
Partial Public Class Estimate : Implements IDisposable

    ''' <summary>
    ''' Returns the row count reported by the last "update minutes" command. Callers must pass only
    ''' keys known to VarColsMinutes. Otherwise code 30208 (filter), 30207 (exclusion) or 30209
    ''' (update field) is thrown before anything is written.
    ''' </summary>
    Public Function WriteRowInfoForUpdate(IdentifyFields As Dictionary(Of String, Object), UpdateFields As Dictionary(Of String, Object), SetAllMustCalcFlags As Boolean, Optional Excludefields As Dictionary(Of String, Object) = Nothing) As Integer
        ' Collects every column the filter refers to; values are always 0 and only the keys matter
        ' when CreateMinutesView builds UpdateView.
        Dim OrderOfColumns As New Dictionary(Of String, Integer) From {
            {"LineNumber", 0} ' Needed index for further processing
        }
        ' UpdateFields itself stays untouched, and later code depends on that: the unique-field
        ' synchronisation below reads the caller's original keys after this copy has been adapted,
        ' stripped of its Gantt keys and cleared.
        Dim NewUpdateFields As New Dictionary(Of String, Object)(UpdateFields) ' We have to work with a cloned version because UpdateFields will entered modified and the code later will break  
        ' Two parallel clauses are built: one uses hard column names for the Minutes table, the
        ' other uses logical field names for UpdateView. Each fragment starts with " AND " so it
        ' can be appended after a fixed base condition.
        Dim WhereClauseOnMinutes As String = ""
        Dim WhereClauseOnView As String = "" 'It is in fact only used from somewhere further 

        ' Case where when StartOutsideMode is set
        Dim UpdateInAllLines As Boolean = False
        ' A single update field whose definer is IsHostingOrientedAll may be written to all lines,
        ' including lines linked to internal articles.
        If UpdateFields.Count = 1 AndAlso VarColsMinutes.ContainsKey(UpdateFields.Keys(0)) Then
            Dim cd As ColumnDefiner = VarColsMinutes(UpdateFields.Keys(0))
            If cd.IsHostingOrientedAll Then
                UpdateInAllLines = True
            End If

        End If
        ' End of special case
        If Not (IdentifyFields.ContainsKey("TaskIndex") OrElse IdentifyFields.ContainsKey("WBS_HexIndex")) OrElse Not UpdateInAllLines Then
            WhereClauseOnMinutes = WhereClauseOnMinutes & " AND ReferenceToInternalArticle = ''"
            WhereClauseOnView = WhereClauseOnView & " AND ReferenceToInternalArticle = ''"
            OrderOfColumns.Add("ReferenceToInternalArticle", 0) ' We add them because we anytime need them 
        End If


        Dim NeedsMinutesJoinedConsistentWithBoQ As Boolean = False
        Dim NeedsView As Boolean = False
        ' Every identify field must be a known column of a supported format; any other field
        ' aborts with 30208 before any write.
        For Each strfield As String In IdentifyFields.Keys
            ' Task indexes are matched by prefix, so a filter on a parent index also selects all
            ' rows of its sub-tasks. Only the part returned by GetSignificantPart is used.
            If strfield = "TaskIndex" OrElse strfield = "WBS_HexIndex" Then
                Dim TaskIndex As String = CommonFunctions.SqlEscapeString(GetSignificantPart(IdentifyFields(strfield)))
                WhereClauseOnMinutes = WhereClauseOnMinutes & " AND " & VarColsMinutes(strfield).HardColumnName & " Like '" & TaskIndex & "%'"
                WhereClauseOnView = WhereClauseOnView & " AND " & strfield & " Like '" & TaskIndex & "%'"
            Else
                If VarColsMinutes.ContainsKey(strfield) Then
                    ' The table that owns a field decides the FROM clause: WBS fields need the BoQ
                    ' join, fields from other non-Minutes tables need the view, and PL-detail
                    ' fields cannot be filtered at all.
                    If VarColsMinutes(strfield).FromWhichTable <> FromWhichTableEnum.Minutes Then
                        Select Case VarColsMinutes(strfield).FromWhichTable
                            Case FromWhichTableEnum.WBS
                                NeedsMinutesJoinedConsistentWithBoQ = True
                            Case FromWhichTableEnum.DataMinutesPLDetail
                                Throw New QDAPIException(30208) 'Entire filter is not correct
                            Case Else
                                NeedsView = True
                        End Select
                    End If
                    Select Case VarColsMinutes(strfield).FieldFormat
                        Case qdFFnumeric
                            ' CInt rounds the value, so a filter value of 3.7 matches rows holding
                            ' 4, and 2.5 matches 2 because of banker's rounding.
                            If IsNumeric(IdentifyFields(strfield)) Then
                                WhereClauseOnMinutes = WhereClauseOnMinutes & " AND " & VarColsMinutes(strfield).HardColumnName & "=" & CInt(IdentifyFields(strfield))
                                WhereClauseOnView = WhereClauseOnView & " AND " & strfield & "=" & CInt(IdentifyFields(strfield))
                            Else
                                Throw New QDAPIException(30208)  ' Filter is of type 'Number' but value in UpdateFields Is Not numeric
                            End If
                        Case qdFFrealnumber
                            If IsNumeric(IdentifyFields(strfield)) Then
                                WhereClauseOnMinutes = WhereClauseOnMinutes & " AND " & VarColsMinutes(strfield).HardColumnName & "=" & FormatWithDot(CDbl(IdentifyFields(strfield)))
                                WhereClauseOnView = WhereClauseOnView & " AND " & strfield & "=" & FormatWithDot(CDbl(IdentifyFields(strfield)))
                            Else
                                Throw New QDAPIException(30208)  ' Filter is of type real number but value in UpdateFields is not numeric
                            End If
                        ' Text values are escaped before being quoted, because the whole clause is
                        ' concatenated rather than bound as parameters.
                        Case qdFFtext
                            WhereClauseOnMinutes = WhereClauseOnMinutes & " AND " & VarColsMinutes(strfield).HardColumnName & "='" & CommonFunctions.SqlEscapeString(IdentifyFields(strfield)) & "'"
                            WhereClauseOnView = WhereClauseOnView & " AND " & strfield & "='" & CommonFunctions.SqlEscapeString(IdentifyFields(strfield)) & "'"
                        Case Else
                            Throw New QDAPIException(30208)
                    End Select
                Else
                    Throw New QDAPIException(30208)
                End If
            End If
            If Not OrderOfColumns.ContainsKey(strfield) Then
                OrderOfColumns.Add(strfield, 0)
            End If
        Next
        ' Exclusions mirror the identify rules but negate each condition. Only fields from the
        ' Unknown or WBS tables are accepted; any other field raises 30207.
        If Excludefields IsNot Nothing Then
            For Each strfield As String In Excludefields.Keys
                If strfield = "TaskIndex" OrElse strfield = "WBS_HexIndex" Then
                    Dim TaskIndex As String = CommonFunctions.SqlEscapeString(GetSignificantPart(Excludefields(strfield)))
                    WhereClauseOnMinutes = WhereClauseOnMinutes & " AND NOT " & VarColsMinutes(strfield).HardColumnName & " Like '" & TaskIndex & "%'"
                    WhereClauseOnView = WhereClauseOnView & " AND NOT " & strfield & " Like '" & TaskIndex & "%'"
                Else
                    If VarColsMinutes.ContainsKey(strfield) AndAlso (VarColsMinutes(strfield).FromWhichTable = FromWhichTableEnum.Unknown OrElse VarColsMinutes(strfield).FromWhichTable = FromWhichTableEnum.WBS) Then
                        Select Case VarColsMinutes(strfield).FieldFormat
                            Case qdFFnumeric
                                If IsNumeric(Excludefields(strfield)) Then
                                    WhereClauseOnMinutes = WhereClauseOnMinutes & " AND NOT " & VarColsMinutes(strfield).HardColumnName & "=" & CInt(Excludefields(strfield))
                                    WhereClauseOnView = WhereClauseOnView & " AND NOT " & strfield & "=" & CInt(Excludefields(strfield))
                                Else
                                    Throw New QDAPIException(30207)  ' Filter is of type 'Number' but value in Excludefields Is Not numeric
                                End If
                            Case qdFFrealnumber
                                If IsNumeric(Excludefields(strfield)) Then
                                    WhereClauseOnMinutes = WhereClauseOnMinutes & " AND NOT " & VarColsMinutes(strfield).HardColumnName & "=" & FormatWithDot(CDbl(Excludefields(strfield)))
                                    WhereClauseOnView = WhereClauseOnView & " AND NOT " & strfield & "=" & FormatWithDot(CDbl(Excludefields(strfield)))
                                Else
                                    Throw New QDAPIException(30207)  ' Filter is of type real number but value in Excludefields is not numeric
                                End If
                            Case qdFFtext
                                WhereClauseOnMinutes = WhereClauseOnMinutes & " AND NOT " & VarColsMinutes(strfield).HardColumnName & "='" & CommonFunctions.SqlEscapeString(Excludefields(strfield)) & "'"
                                WhereClauseOnView = WhereClauseOnView & " AND NOT " & strfield & "='" & CommonFunctions.SqlEscapeString(Excludefields(strfield)) & "'"
                            Case Else
                                Throw New QDAPIException(30207)
                        End Select
                    Else
                        Throw New QDAPIException(30207)
                    End If
                End If
                ' This lookup relies on strfield being a key of VarColsMinutes, which holds for
                ' every path that reached this point without throwing.
                If VarColsMinutes(strfield).FromWhichTable = FromWhichTableEnum.WBS Then
                    NeedsMinutesJoinedConsistentWithBoQ = True
                End If
                If Not OrderOfColumns.ContainsKey(strfield) Then
                    OrderOfColumns.Add(strfield, 0)
                End If
            Next
        End If
        Dim SqlClauseFromRowFilter As String
        ' In every branch the rows are aliased as m and filtered to the current progress statement
        ' and LineNumber > 0. This lets the same fragment follow "Select m.RowID" or "Select
        ' Distinct ..." throughout the rest of the method.
        If NeedsView Then
            ' The view must be created exactly once, otherwise the filter is rejected with 30208.
            If CreateMinutesView(ViewType.Normal, OrderOfColumns, "UpdateView", KindAndNames.KindAndNames, 60, False, Nothing, Nothing, ViewUsage.Normal, False, "", "", False, False, "", False).Count <> 1 Then
                Throw New QDAPIException(30208)
            End If
            SqlClauseFromRowFilter = "From UpdateView m Where m.ProgressStatementItBelongs = " & ProgressStatement & " AND LineNumber > 0" & WhereClauseOnView
        Else
            If NeedsMinutesJoinedConsistentWithBoQ Then
                ' The join keeps only Minutes rows whose TaskIndex has a BoQ entry in the same
                ' progress statement, which allows WBS fields to be tested in the WHERE clause.
                SqlClauseFromRowFilter = "From Minutes m Inner Join BoQ b ON b.BoQLinkedToParent = m.TaskIndex Where m.ProgressStatementItBelongs = " & ProgressStatement & " AND b.ProgressStatementItBelongs = " & ProgressStatement & " AND LineNumber > 0" & WhereClauseOnMinutes
            Else
                SqlClauseFromRowFilter = "From Minutes m Where m.ProgressStatementItBelongs = " & ProgressStatement & " AND LineNumber > 0" & WhereClauseOnMinutes
            End If
        End If
        ' The following serves for not deleting miniature images 
        If IdentifyFields.ContainsKey("TaskIndex") AndAlso IdentifyFields("TaskIndex") = "YYYYYYYYYYYYYYYYYYYYYYYY" Then
            ' When TaskIndex equals this literal marker, updating any hosting-oriented field is
            ' refused with 30210.
            For Each fieldname As String In UpdateFields.Keys
                Dim cd As ColumnDefiner
                If VarColsMinutes.ContainsKey(fieldname) Then
                    cd = VarColsMinutes(fieldname)
                    If cd.IsHostingOrientedAll Then
                        Throw New QDAPIException(30210) ' No update in lines
                    End If
                End If
            Next
        End If
        ' Both adaptations change the copy in place. A false result from the Gantt image
        ' adaptation aborts the update with 30213.
        AdaptVirtualFields(NewUpdateFields, "")
        If Not AdaptGanttImageField(NewUpdateFields) Then ' Gantt image Field in update fields
            Throw New QDAPIException(30213)
        End If
        ' Runs before the transaction is opened, so the Gantt writes done here are not covered by
        ' the rollback further down.
        Dim SelectCommand As New SQLiteCommand("", EstimateConnection)
        Try
        ' This loop checks that every field is known (30209) and editable (30210). TaskInGantt and
        ' KeyInGantt are written here for each matched row, and the Continue For statements keep
        ' them out of the checks for ordinary fields.
        For Each fieldname As String In NewUpdateFields.Keys
            If VarColsMinutes.ContainsKey(fieldname) Then
                If fieldname = "TaskInGantt" AndAlso VarColsMinutes(fieldname).AllowEntry = 1 Then ' Special case
                    SelectCommand.CommandText = "Select distinct m.RowID " & SqlClauseFromRowFilter
                    Dim RowfromMinDT As New DataTable
                    Using SelectDataAdapter As SQLite.SQLiteDataAdapter = New SQLiteDataAdapter(SelectCommand)
                        SelectDataAdapter.Fill(RowfromMinDT)
                    End Using
                    ' The Gantt task list is cached in GanttTaskIds and loaded only the first time
                    ' it is needed.
                    If GanttTaskIds Is Nothing Then
                        GanttTaskIds = GetAllGanttTaskIDs(True) ' Analogous for all operations on task in gantt
                    End If
                    ' A non-empty string that already names an existing Gantt task is refused, so
                    ' that two rows never point at the same task.
                    If TypeOf NewUpdateFields(fieldname) Is String AndAlso NewUpdateFields(fieldname) <> "" AndAlso GanttTaskIds.ContainsKey(NewUpdateFields(fieldname)) Then
                        Throw New QDAPIException(30211) ' No update of duplicate tasks   
                    End If
                    For Each dr As DataRow In RowfromMinDT.Rows
                        Dim MinutesRowID As Long = CLng(dr.Item(0))
                        If TypeOf NewUpdateFields("TaskInGantt") Is String AndAlso NewUpdateFields("TaskInGantt") <> "" Then
                            ' A row whose key could not be adapted gets the text "#Error" stored
                            ' in TaskInGantt instead of the requested value.
                            If Not AdaptCorrespondingKeyInGantt(MinutesRowID, NewUpdateFields("TaskInGantt"), "") Then
                                Dim errorstring As String = "#Error"
                                SelectCommand.CommandText = "Update Minutes Set TaskInGantt = '" & SqlEscapeString(errorstring) & "' Where RowID = " & MinutesRowID
                            Else
                                SelectCommand.CommandText = "Update Minutes Set TaskInGantt = '" & SqlEscapeString(NewUpdateFields("TaskInGantt")) & "' Where RowID = " & MinutesRowID
                            End If
                            SelectCommand.ExecuteNonQuery()
                        Else
                            ' A value that is not a string is cast to GanttImage. An empty string
                            ' becomes Nothing, which clears the row's Gantt task.
                            Dim associatedGt As Object = NewUpdateFields("TaskInGantt")
                            If TypeOf associatedGt Is String Then
                                associatedGt = Nothing
                            End If
                            WriteTaskInGantt(MinutesRowID, CType(associatedGt, GanttImage)) ' Note: In this case the task is not added to the group underneath
                        End If
                    Next
                    Continue For
                ElseIf fieldname = "KeyInGantt" AndAlso VarColsMinutes("TaskInGantt").AllowEntry = 1 Then
                    SelectCommand.CommandText = "Select distinct m.RowID " & SqlClauseFromRowFilter
                    Dim RowfromMinDT As New DataTable
                    Using SelectDataAdapter As SQLite.SQLiteDataAdapter = New SQLiteDataAdapter(SelectCommand)
                        SelectDataAdapter.Fill(RowfromMinDT)
                    End Using
                    Dim KeysInBase As Dictionary(Of String, GanttInfo) = GetAllGanttTaskInfo(False, False, False) ' Analogous for all operations on task in gantt
                    ' An empty key clears the link, and a non-empty key must already exist in the
                    ' base. Otherwise 30211 is thrown.
                    If NewUpdateFields(fieldname) = "" OrElse KeysInBase.ContainsKey(NewUpdateFields(fieldname)) Then
                        ' Following necessary for removing the keys
                        Dim GanttImg As GanttImage = Nothing
                        If NewUpdateFields(fieldname) <> "" Then
                            ' Add task to GIS
                            GanttImg = New GanttImage
                            ' Builds a one-task image at 100 percent, whose TaskID is taken from
                            ' the existing task's TextInGantt.
                            Dim gip As New GanttImage.GanttImg With {
                                .Key = NewUpdateFields(fieldname),
                                .Percent = 100,
                                .TaskID = KeysInBase(NewUpdateFields(fieldname)).TextInGantt
                            }
                            GanttImg.Tasks.Add(gip)

                        End If

                        For Each dr As DataRow In RowfromMinDT.Rows
                            Dim MinutesRowId As Long = CLng(dr.Item(0))
                            WriteTaskInGantt(MinutesRowId, GanttImg)
                        Next
                        Continue For
                    Else
                        Throw New QDAPIException(30211) ' No update of duplicate tasks   
                    End If
                ElseIf VarColsMinutes(fieldname).AllowEntry = 1 Then ' End special case

                Else
                    Throw New QDAPIException(30210) ' No update in lines
                End If
            Else
                Throw New QDAPIException(30209)
            End If
        Next
        Catch
            SelectCommand.Dispose()
            Throw
        End Try
        ' The Gantt fields have already been written row by row, so they must not reach
        ' GetUpdateCommands.
        If NewUpdateFields.ContainsKey("TaskInGantt") Then
            NewUpdateFields.Remove("TaskInGantt")
        End If
        If NewUpdateFields.ContainsKey("KeyInGantt") Then
            NewUpdateFields.Remove("KeyInGantt")
        End If
        ' Every command used from here on is kept in this list so that it is disposed on both the
        ' success path and the failure path.
        Dim UsedCommands As New List(Of SQLiteCommand) From {SelectCommand}
        Dim NrOfUpdatedInMinutes As Integer = 0

        Try
            If Not TransactionsAreManual Then
                ' Internal transactions are handled only when the caller does not manage them. The
                ' catch block below rolls back this same case.
                CommitAndStartInternalTransaction("")
                CommitAndStartInternalTransaction("WriteRowInfo")
            End If
            Dim NeedsReset As Boolean = False
            Dim NeedsToFlagEmbeddedSheets As Boolean = False
            ' AlterDate is added to the fields so that each update also stamps the time of change.
            NewUpdateFields("AlterDate") = Now()
            ' Returns commands mapped to "FieldName|flag" strings, and sets NeedsReset and
            ' NeedsToFlagEmbeddedSheets through its by-reference arguments.
            Dim AllUpdateCommands = GetUpdateCommands(NewUpdateFields, NeedsReset, NeedsToFlagEmbeddedSheets)
            UsedCommands.AddRange(AllUpdateCommands.Keys)


            Dim SqliteInsertCommand As String = ""
            ' The loop reuses the SelectCommand variable. After the loop it points at the last
            ' update command, which the recalculation steps below reuse; the original command
            ' stays in UsedCommands and is disposed there.
            For Each SelectCommand In AllUpdateCommands.Keys
                ' The generated commands select rows from "Taskreferences". Here that source is
                ' swapped for the filter fragment, and the RowID is qualified with the alias m.
                SelectCommand.CommandText = SelectCommand.CommandText.Replace("FROM Taskreferences", SqlClauseFromRowFilter).Replace("SELECT RowID", "SELECT m.RowID")
                Dim NrOfUpdated = SelectCommand.ExecuteNonQuery
                Dim results() As String = AllUpdateCommands(SelectCommand).Split("|")
                Dim FieldName As String = results(0)
                ' The insert flag is True unless a second part exists and differs from "TRUE". For
                ' example, "Cost" gives True, "Cost|TRUE" gives True and "Cost|FALSE" gives False.
                Dim InsertKindLineMt As Boolean = CType(If(results.Count >= 2 AndAlso results(1) <> "TRUE", 0, 1), Boolean) ' We default to true.
                If SelectCommand.CommandText.ToLower.StartsWith("update minutes") Then
                    NrOfUpdatedInMinutes = NrOfUpdated
                Else
                    ' If a detail table updated fewer rows than Minutes, some matched rows have no
                    ' detail record yet. The comparison uses the count from the most recent
                    ' Minutes update seen earlier in this loop.
                    If NrOfUpdated < NrOfUpdatedInMinutes Then
                        If InsertKindLineMt Then
                            Dim cddef As ColumnDefiner
                            If SelectCommand.CommandText.ToLower.StartsWith("update dataminutesmt") Then
                                cddef = VarColsMinutes(FieldName & "_KindID")
                                ' Missing detail records are created with the default kind from
                                ' the field's "_KindID" definer and, for material data, the master
                                ' currency. INSERT OR IGNORE leaves existing records as they are.
                                SqliteInsertCommand = "Insert OR Ignore INTO DataMinutesMT (IDInMinutes,SetOfFields,MaterialKindID,CurrencyMT) SELECT m.RowID ,'" & FieldName & "', '" & cddef.DefaultValueTextField & "', '" & MasterCurrency & "' " & SqlClauseFromRowFilter
                            ElseIf SelectCommand.CommandText.ToLower.StartsWith("update dataminuteswf") Then
                                cddef = VarColsMinutes(FieldName & "_KindID")
                                SqliteInsertCommand = "Insert OR Ignore INTO DataMinutesWF (IDInMinutes,SetOfFields,TimeKindID) SELECT m.RowID ,'" & FieldName & "', '" & cddef.DefaultValueTextField & "' " & SqlClauseFromRowFilter
                            ElseIf SelectCommand.CommandText.ToLower.StartsWith("update dataminutespl") Then
                                cddef = VarColsMinutes(FieldName & "_KindID")
                                SqliteInsertCommand = "Insert OR Ignore INTO DataMinutesPL (IDInMinutes,SetOfFields,PlannerKindID) SELECT m.RowID ,'" & FieldName & "', '" & cddef.DefaultValueTextField & "' " & SqlClauseFromRowFilter
                            ElseIf SelectCommand.CommandText.ToLower.StartsWith("update dataminutesextended") Then
                                SqliteInsertCommand = "Insert OR Ignore INTO DataMinutesExtended (IDInMinutes,ColumnID) SELECT m.RowID ,'" & FieldName & "' " & SqlClauseFromRowFilter
                            Else
                                Continue For
                            End If
                            If SqliteInsertCommand <> "" Then
                                Using cmInsert As SQLiteCommand = New SQLiteCommand(SqliteInsertCommand, EstimateConnection)
                                    cmInsert.ExecuteNonQuery()
                                End Using
                                ' The update is run again so that the newly inserted detail
                                ' records also receive the values.
                                NrOfUpdated = SelectCommand.ExecuteNonQuery
                            End If
                        End If
                    End If
                End If
            Next
            ' With SetAllMustCalcFlags the whole estimate is marked for recalculation; otherwise
            ' only the affected tasks are flagged below.
            If SetAllMustCalcFlags Then
                MustRecalcDetailRows = True
                MustRecalcDetailRowsSelling = True
                MustRecalcEmbeddedWorkbooks = True
            Else
                ' Targeted flagging runs only while at least one global flag is still false. Once
                ' all three are set, a full recalculation is already pending.
                If Not MustRecalcDetailRows OrElse Not MustRecalcDetailRowsSelling OrElse Not MustRecalcEmbeddedWorkbooks Then
                    If NeedsReset Then
                        ' Marks the group header rows (LineNumber = 0) of every affected task,
                        ' which makes the task totals be recomputed.
                        SQLiteExecNonQuery("UPDATE Minutes Indexed By MINIndexOnLineAndTask SET SellingDataIsWrong = 1, DataIsWrong = 1 WHERE ProgressStatementItBelongs = " _
                            & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex IN (SELECT DISTINCT TaskIndex " & SqlClauseFromRowFilter & ") AND LineNumber = 0", SelectCommand)
                    ElseIf NeedsToFlagEmbeddedSheets Then
                        SQLiteExecNonQuery("UPDATE Minutes Indexed By MINIndexOnLineAndTask SET SellingDataIsWrong = 1 WHERE ProgressStatementItBelongs = " _
                                & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex IN (SELECT DISTINCT TaskIndex " & SqlClauseFromRowFilter & ") AND LineNumber = 0", SelectCommand)
                    End If
                    ' Flags embedded workbooks for recalculation, first on the matched rows and
                    ' then on their task header rows, in both cases only where a workbook exists.
                    SelectCommand.CommandText = "Update Minutes Set EmbeddedExcelNeedsCalc = 1 Where RowID IN (Select m.RowID " & SqlClauseFromRowFilter & ") AND NOT EmbeddedExcel IS NULL"
                    SelectCommand.ExecuteNonQuery()
                    SelectCommand.CommandText = "Update Minutes Indexed By MINIndexOnLineAndTask Set EmbeddedExcelNeedsCalc = 1 Where ProgressStatementItBelongs = " _
                            & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex IN (SELECT DISTINCT TaskIndex " & SqlClauseFromRowFilter & ") AND LineNumber = 0 AND NOT EmbeddedExcel IS NULL"
                    SelectCommand.ExecuteNonQuery()
                End If
            End If
            ' --- Synchronisation unique fields

            If (IdentifyFields.ContainsKey("Reference") AndAlso IdentifyFields("Reference") <> "" AndAlso IdentifyFields.Count > 1) OrElse Not IdentifyFields.ContainsKey("Reference") Then ' Else case 
                ' Synchronize uniques
                NewUpdateFields.Clear()
                Dim RowOfThoseWhereNotUpdated As New List(Of TaskReference)

                ' Reads the caller's original dictionary, because the working copy has been
                ' adapted and cleared. Only fields marked IsUniqueField are propagated.
                For Each strField As String In UpdateFields.Keys
                    If VarColsMinutes.ContainsKey(strField) AndAlso VarColsMinutes(strField).IsUniqueField Then
                        NewUpdateFields.Add(strField, UpdateFields(strField))
                    End If
                Next
                If NewUpdateFields.Count > 0 Then
                    ' Add for synchronization
                    Using SyncCommand As New SQLiteCommand("", EstimateConnection)
                    ' Finds rows outside the updated set that share a non-empty Reference with it.
                    ' Unless the editing option applies to all rows, both sides must have
                    ' SYNCHRONIZEWHENUNIQUE = 1.
                    If EditingOptions.GetFlag(clEditingOptions.FL.SynchronizeUniqueFieldsForAllRows) Then
                        SyncCommand.CommandText = "Select RowID, TaskIndex, LineNumber From Minutes Where ProgressStatementItBelongs = " & ProgressStatement & " AND Reference <> '' AND Reference IN (Select Distinct Reference " & SqlClauseFromRowFilter & ") AND RowID NOT IN (Select m.RowID " & SqlClauseFromRowFilter & ")"
                    Else
                        SyncCommand.CommandText = "Select RowID, TaskIndex, LineNumber From Minutes Where ProgressStatementItBelongs = " & ProgressStatement & " AND Reference <> '' AND Reference IN (Select Distinct Reference " & SqlClauseFromRowFilter & " AND SYNCHRONIZEWHENUNIQUE = 1) AND SYNCHRONIZEWHENUNIQUE = 1 AND RowID NOT IN (Select m.RowID " & SqlClauseFromRowFilter & ")"
                    End If
                    Dim RowfromMinDT As New DataTable
                    Using SelectDataAdapter As SQLite.SQLiteDataAdapter = New SQLiteDataAdapter(SyncCommand)
                        SelectDataAdapter.Fill(RowfromMinDT)
                    End Using
                    For Each drw As DataRow In RowfromMinDT.Rows
                        ' Each match is recorded by its RowID, TaskIndex and LineNumber, so that
                        ' the target rows can be registered as a task-reference group.
                        Dim tr As TaskReference = Nothing
                        tr.RowIDInBase = drw.Item(0)
                        tr.Taskindex = drw.Item(1)
                        tr.Linenumber = drw.Item(2)
                        RowOfThoseWhereNotUpdated.Add(tr)
                    Next
                    End Using

                End If
                If RowOfThoseWhereNotUpdated.Count > 0 Then
                    Dim RowsWhereNotUpdated As TaskReference() = RowOfThoseWhereNotUpdated.ToArray
                    ' The group ID from CreateTaskRefTable identifies these rows when the unique
                    ' values are written through WriteRowInfoMultipleInternal.
                    Dim UpdateRefGroupID As Integer = CreateTaskRefTable(RowsWhereNotUpdated)
                    WriteRowInfoMultipleInternal(NewUpdateFields, False, UpdateRefGroupID)
                End If
            End If
            mustrecord = True
        Catch ex As Exception
            If Not TransactionsAreManual Then
                RollbackInternalTransaction()
                RollBackInfo = ""
            End If
            SelectCommand.Dispose()
            For Each UsedCommand As SQLiteCommand In UsedCommands
                UsedCommand.Dispose()
            Next
            Throw New QDAPIException(30052, ex)
        End Try
        SelectCommand.Dispose()
        For Each UsedCommand As SQLiteCommand In UsedCommands
            UsedCommand.Dispose()
        Next
        ' Raised only after a successful update, after all commands have been disposed.
        RaiseDbaseChangedEvent(WhatIsChanged.UndefinedData, "", 0)
        ' This is zero when no update command targets Minutes.
        Return NrOfUpdatedInMinutes
    End Function


    ''' <summary>
    ''' The value comes from the RowQueries grid when the field has a formula or is one of the
    ''' computed quantity fields; otherwise it comes from ValueFromBase or the PL-detail store. In
    ''' the grid, the column is the field's index in FieldsNeedCalcul.
    ''' </summary>
    Private Function GetValueFromBase(field As String, rowInSheet As Integer, Quantity As Double, TaskIndex As String, IsGroupHeader As Integer, ValueFromBase As Object, RowIDFromBase As ULong, ForReports As Boolean) As Object
        Dim ResultOfEval As Object
        ' A field with a ProgressField takes that field's format when it is known, so conversions
        ' follow the format of the progress field.
        Dim iff As FieldFormat = VarColsMinutes(field).FieldFormat
        If VarColsMinutes(field).ProgressField <> "" AndAlso VarColsMinutes.ContainsKey(VarColsMinutes(field).ProgressField) Then
            iff = VarColsMinutes(VarColsMinutes(field).ProgressField).FieldFormat
        End If
        ' Report evaluation and normal evaluation keep separate calculation grids, and ForReports
        ' chooses between them.
        Dim rq As RowQueries = If(ForReports, RowQueriesForAllReports, RowQueriesForAll)
        If VarColsMinutes(field).Formula <> "" Then
            If iff = qdFFtext Then ' We have to use calculation values2 because there, we have also text
                ' Text results are read from the grid's Text property because a formula can return
                ' text; numeric paths use Number instead.
                Dim Valuetext As String = rq.CalculationValues2(rowInSheet, rq.FieldsNeedCalcul.IndexOfKey(field)).Text
                ResultOfEval = AdaptValueToFieldFormat(Valuetext, iff)
            ElseIf iff = qdFFDate Then ' In case of a formula for a date field 
                Dim ValueDouble As Double = rq.CalculationValues2(rowInSheet, rq.FieldsNeedCalcul.IndexOfKey(field)).Number
                Try
                    ' The grid holds dates as OLE Automation numbers. A value outside the range
                    ' FromOADate accepts falls back to 1 January 1900.
                    ResultOfEval = System.DateTime.FromOADate(ValueDouble)
                Catch ex As Exception
                    ResultOfEval = New DateTime(1900, 1, 1)
                End Try
            Else ' This is not a simple value but a value based on a formula
                If VarColsMinutes(field).FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail Then
                    Dim Valuesfromresults As New Dictionary(Of Integer, Object)
                    ' PL-detail formulas are calculated once per position, in grid columns keyed
                    ' "field|0", "field|1", and so on. The result is a dictionary from position to
                    ' value.
                    For i As Integer = 0 To VarColsMinutes(field).NrOfPositions - 1
                        Dim ValueDouble As Double = rq.CalculationValues2(rowInSheet, rq.FieldsNeedCalcul.IndexOfKey(field & "|" & i.ToString)).Number
                        ' NaN is replaced by 1.0E+70, and the same substitution is made on every
                        ' numeric grid path in this method.
                        If Double.IsNaN(ValueDouble) Then
                            ValueDouble = 1.0E+70
                        End If
                        Valuesfromresults.Add(i, ValueDouble)
                    Next
                    ResultOfEval = Valuesfromresults
                Else
                    Dim ValueDouble As Double = rq.CalculationValues2(rowInSheet, rq.FieldsNeedCalcul.IndexOfKey(field)).Number
                    If Double.IsNaN(ValueDouble) Then
                        ValueDouble = 1.0E+70
                    End If
                    ResultOfEval = AdaptValueToFieldFormat(ValueDouble, iff)
                End If
            End If
        Else
            ' The quantity field scales the grid value by Quantity. For example, a grid value of
            ' 2.5 with Quantity 4 gives 10. If the field is not in the grid, Quantity itself is
            ' returned.
            If field = QuantityRep Then
                'Correction for which a question is asked
                If rq.FieldsNeedCalcul.ContainsKey(field) Then
                    Dim ValueDouble As Double = rq.CalculationValues2(rowInSheet, rq.FieldsNeedCalcul.IndexOfKey(field)).Number
                    If Double.IsNaN(ValueDouble) Then
                        ValueDouble = 1.0E+70
                    End If
                    ResultOfEval = ValueDouble * Quantity
                Else
                    ResultOfEval = Quantity
                End If
            ElseIf QuantityReps.Contains(field) Then
                ' These fields are read from the grid without checking ContainsKey, so they must
                ' be present in FieldsNeedCalcul.
                Dim ValueDouble As Double = rq.CalculationValues2(rowInSheet, rq.FieldsNeedCalcul.IndexOfKey(field)).Number
                If Double.IsNaN(ValueDouble) Then
                    ValueDouble = 1.0E+70
                End If
                ResultOfEval = AdaptValueToFieldFormat(ValueDouble, iff)
            ElseIf field = "SetDepth" Then
                Dim ValueDouble As Double = rq.CalculationValues2(rowInSheet, rq.FieldsNeedCalcul.IndexOfKey(field)).Number
                If Double.IsNaN(ValueDouble) Then
                    ValueDouble = 1.0E+70
                End If
                ResultOfEval = AdaptValueToFieldFormat(ValueDouble, iff)
            ElseIf field = "TaskIndex" Then
                ResultOfEval = TaskIndex
            ElseIf field = "LineNumber" Then
                ' LineNumber is always reported as the fixed value 100000, not a stored line
                ' number.
                ResultOfEval = 100000
            ElseIf field = "IsGroupHeader" Then
                ResultOfEval = IsGroupHeader
            ElseIf field = "ReferenceToInternalArticle" Then
                ResultOfEval = ""
            Else
                ' This is a field of the minutes
                If VarColsMinutes(field).FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail Then
                    ' PL-detail fields are loaded by the row's RowID rather than taken from
                    ' ValueFromBase.
                    ResultOfEval = GetPLDetailValues(RowIDFromBase, field, True)
                Else
                    ResultOfEval = AdaptValueToFieldFormat(ValueFromBase, iff)

                End If

            End If
        End If
        Return ResultOfEval
    End Function

End Class
End Namespace
