' Builds and maintains links between estimate data and gantt tasks in a SQLite-backed estimate,
' and removes WBS variables from a task. GetFullGanttUsage reads the Minutes table and, depending
' on GanttFeature, the BoQ-level gantt key, the per-minute DataMinutesGantt rows, or both. It
' groups the sorted rows into task index → minute line number → list of gantt assignments.
' WriteTaskInGantt is the write side for one minute row: it syncs DataMinutesGantt to a GanttImage
' and stores a summary in Minutes.TaskInGantt. RemoveWBSVariableFromBranchOrTask deletes one
' variable and marks dependent rows dirty, and CanEditWBSVariablesForTask checks task ownership
' against UserPath.
Imports System.Data.SQLite

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

#Region "Gantt Functions"

    ''' <summary>
    ''' Load full usage of gantt tasks
    ''' </summary>
    ''' <param name="IndexOfTaskOrSignificantPartForBranch">FullName of task in gantt or significant part of a branch to determine what is the branch</param>
    ''' <param name="IgnoreRowsHavingNoQuantityInMinutes">True to ignore the rows having no quantity.</param>
    ''' <returns>Null on error or no gantt, dictionary with KEY = hexidoftask / VALUE = list GanttTaskIndexInGantt (string), List of <0 for null index in boq, >0 valid lineNumber in minutes> </returns>
    Public Function GetFullGanttUsage(ByVal IndexOfTaskOrSignificantPartForBranch As String, ByVal IgnoreRowsHavingNoQuantityInMinutes As Boolean) As Dictionary(Of String, Dictionary(Of Integer, List(Of GanttAssignationInfo)))
        ' A 24-character argument is taken as a complete task index and matched exactly. Any other
        ' length is used as a prefix with LIKE, so a shorter value selects every task whose index
        ' starts with it, which is how a whole branch is selected.
        Dim sWhere As String = ""
        If IndexOfTaskOrSignificantPartForBranch.Length = 24 Then
            sWhere = sWhere & "m.TaskIndex = '" & CommonFunctions.SqlEscapeString(IndexOfTaskOrSignificantPartForBranch) & "'"
        Else
            sWhere = sWhere & "m.TaskIndex LIKE '" & CommonFunctions.SqlEscapeString(IndexOfTaskOrSignificantPartForBranch) & "%'"
        End If

        ' When the flag is set, minute rows with a zero Quantity are filtered out in SQL in every
        ' query below, so they never reach the grouping loops.
        Dim sWhere2 As String = ""
        If IgnoreRowsHavingNoQuantityInMinutes Then
            sWhere2 = " AND m.Quantity <> 0 "
        End If

        ' Result shape: key is the task index (Minutes.TaskIndex). The value maps each minute
        ' LineNumber to its list of gantt assignments. An empty dictionary means no matching rows,
        ' and Nothing means NoGantt or an early exit.
        Dim ReturnedDict As New Dictionary(Of String, Dictionary(Of Integer, List(Of GanttAssignationInfo)))

        ' Each mode below groups rows by task. The grouping relies on ORDER BY m.TaskIndex,
        ' m.LineNumber, so all rows of one task arrive together.
        Select Case GanttFeature
            Case Estimate.EGantt.WBS
                ' WBS mode: each minute line inherits the single gantt key of its BoQ task, and
                ' BoQ rows with an empty key are excluded.
                Dim Query As String = "Select m.LineNumber as ln, m.TaskIndex as ti, b.BOQKeyInGantt as kig From BoQ b INNER JOIN Minutes m ON b.BoQHexIndex = m.TaskIndex WHERE b.ProgressStatementItBelongs = " & ProgressStatement & " AND m.ProgressStatementItBelongs = " & ProgressStatement & " AND " & sWhere & " AND b.BOQKeyInGantt <> '' AND m.Linenumber > 0 " & sWhere2 & " ORDER BY m.TaskIndex, m.LineNumber"

                Dim DataAdapter As New SQLiteDataAdapter(Query, EstimateConnection)
                Dim dt As New DataTable
                DataAdapter.Fill(dt)

                Dim dictOfGanttKeyInGantt As Dictionary(Of Integer, List(Of GanttAssignationInfo)) = Nothing
                Dim currentTaskname As String = ""

                For Each r As DataRow In dt.Rows
                    Dim taskName As String = r.Item("ti").ToString
                    Dim rowIdInMinutes As Integer = CType(r.Item("ln"), Integer)
                    Dim guidInGantt As String = CType(r.Item("kig"), String)

                    If taskName <> currentTaskname Then
                        If Not IsNothing(dictOfGanttKeyInGantt) Then
                            ReturnedDict.Add(currentTaskname, dictOfGanttKeyInGantt)
                        End If
                        dictOfGanttKeyInGantt = New Dictionary(Of Integer, List(Of GanttAssignationInfo))
                        currentTaskname = taskName
                    End If

                    Dim gl As New List(Of GanttAssignationInfo)
                    Dim g As GanttAssignationInfo = Nothing
                    ' GanttAssignationInfo is assigned from Nothing and then has its fields set,
                    ' so it is a structure, and each Add stores its own copy.
                    g.GUIDofGanttTask = guidInGantt
                    g.PercentAssigned = 100.0
                    gl.Add(g)
                    dictOfGanttKeyInGantt.Add(rowIdInMinutes, gl)
                Next

                ' Flushes the last task. If the query returned no rows, dictOfGanttKeyInGantt
                ' stays Nothing and ReturnedDict stays empty.
                If Not IsNothing(dictOfGanttKeyInGantt) Then
                    ReturnedDict.Add(currentTaskname, dictOfGanttKeyInGantt)
                End If

            Case Estimate.EGantt.Minutes, Estimate.EGantt.MinutesNoHost

                ' Both minute-based modes return Nothing instead of an empty dictionary when
                ' DatabaseOfEstimate is set.
                If DatabaseOfEstimate Then Return Nothing

                ' Minutes mode: one minute line may have several DataMinutesGantt rows, each with
                ' its own gantt key and percent. All of them are collected into one list per line.
                Dim Query As String = "Select m.LineNumber as ln, m.TaskIndex as ti, d.KeyInGantt as kig, d.Percent as pct From DataMinutesGantt d INNER JOIN Minutes m ON d.IDINMinutes = m.RowID WHERE m.ProgressStatementItBelongs = " & ProgressStatement & " AND " & sWhere & " AND m.Linenumber > 0 " & sWhere2 & " ORDER BY m.TaskIndex, m.LineNumber"
                Dim DataAdapter As New SQLiteDataAdapter(Query, EstimateConnection)
                Dim dt As New DataTable
                DataAdapter.Fill(dt)

                Dim dictOfGanttKeyInGantt As Dictionary(Of Integer, List(Of GanttAssignationInfo)) = Nothing
                Dim currentTaskname As String = ""
                Dim currentVersion As String = ""
                Dim currentLine As Integer = 0
                Dim lastLine As Integer = 0
                Dim dictOfRowsInVRP As List(Of GanttAssignationInfo) = Nothing
                Dim g As GanttAssignationInfo = Nothing
                ' Two nested control breaks, on task and on task+line. Example rows (A,1,k1,60),
                ' (A,1,k2,40), (A,2,k3,100), (B,1,k4,100) give A → {1:[k1 60, k2 40], 2:[k3 100]}
                ' and B → {1:[k4 100]}. A line's list is stored only once a later row shows that
                ' the line has ended.
                For Each r As DataRow In dt.Rows
                    Dim taskName As String = r.Item("ti").ToString
                    currentLine = CType(r.Item("ln"), Integer)
                    Dim guidInGantt As String = CType(r.Item("kig"), String)
                    Dim percent As Double = CType(r.Item("pct"), Double)

                    Dim taskNameChanged As Boolean = False

                    ' On a task change, the pending list for the previous task's last line is
                    ' stored before that task's dictionary is handed to ReturnedDict. The lastLine
                    ' > 0 check skips the very first row, when nothing is pending.
                    If taskName <> currentTaskname Then
                        If Not IsNothing(dictOfRowsInVRP) AndAlso lastLine > 0 AndAlso Not IsNothing(dictOfGanttKeyInGantt) Then
                            dictOfGanttKeyInGantt.Add(lastLine, dictOfRowsInVRP)
                        End If
                        If Not IsNothing(dictOfGanttKeyInGantt) Then
                            ReturnedDict.Add(currentTaskname, dictOfGanttKeyInGantt)
                        End If
                        dictOfGanttKeyInGantt = New Dictionary(Of Integer, List(Of GanttAssignationInfo))
                        dictOfRowsInVRP = New List(Of GanttAssignationInfo)
                        currentTaskname = taskName
                        taskNameChanged = True
                    End If

                    ' currentVersion identifies the current task+line. When it changes within the
                    ' same task, the finished list is stored under lastLine. When the task just
                    ' changed, the list was already stored above, so it is only replaced.
                    If (taskName & currentLine.ToString) <> currentVersion Then
                        If Not taskNameChanged Then
                            dictOfGanttKeyInGantt.Add(lastLine, dictOfRowsInVRP)
                        End If
                        dictOfRowsInVRP = New List(Of GanttAssignationInfo)
                    End If

                    g = Nothing
                    g.GUIDofGanttTask = guidInGantt
                    g.PercentAssigned = percent
                    dictOfRowsInVRP.Add(g)

                    currentVersion = taskName & currentLine.ToString
                    lastLine = currentLine
                Next

                ' Flushes the list of the final line, then the final task. currentTaskname <> ""
                ' keeps an empty result from adding a task with an empty key.
                If Not IsNothing(dictOfRowsInVRP) AndAlso lastLine > 0 AndAlso Not IsNothing(dictOfGanttKeyInGantt) Then
                    dictOfGanttKeyInGantt.Add(lastLine, dictOfRowsInVRP)
                End If

                If Not IsNothing(dictOfGanttKeyInGantt) AndAlso currentTaskname <> "" Then
                    ReturnedDict.Add(currentTaskname, dictOfGanttKeyInGantt)
                End If

            Case Estimate.EGantt.WBSAndMinutes

                If DatabaseOfEstimate Then Return Nothing

                'Build the a dict linking taskname|linenumber in a list of string (key = ganttkey , percent)
                Dim DictOfKeyAndLine As New Dictionary(Of String, List(Of GanttAssignationInfo))

                ' WBSAndMinutes mode, first pass: gathers the per-minute assignments into
                ' DictOfKeyAndLine, keyed "taskIndex|lineNumber", for example "X|3" → [k1 60, k2
                ' 40].
                Dim Query As String = "Select m.LineNumber as ln, m.TaskIndex as ti, d.KeyInGantt as kig, d.Percent as pct From DataMinutesGantt d INNER JOIN Minutes m ON d.IDINMinutes = m.RowID WHERE m.ProgressStatementItBelongs = " & ProgressStatement & " AND " & sWhere & " AND m.Linenumber > 0 " & sWhere2 & " ORDER BY m.TaskIndex, m.LineNumber"
                Dim DataAdapter As New SQLiteDataAdapter(Query, EstimateConnection)
                Dim dt As New DataTable
                DataAdapter.Fill(dt)

                Dim currentTaskname As String = ""
                Dim currentLine As Integer = -1
                Dim assignationList As List(Of GanttAssignationInfo) = Nothing
                For Each r As DataRow In dt.Rows
                    Dim taskName As String = r.Item("ti").ToString
                    Dim idInMinutes As String = CType(r.Item("ln"), String)
                    Dim guidInGantt As String = CType(r.Item("kig"), String)
                    Dim percent As Double = CType(r.Item("pct"), Double)
                    'Add in dictionary
                    If Not IsNothing(assignationList) Then
                        ' Starts a new list whenever either the task or the line differs from the
                        ' previous row. The line number read as a string is compared with the
                        ' Integer currentLine through VB conversion.
                        If (currentTaskname <> taskName) Or (currentLine <> idInMinutes) Then
                            'Add in dictionary
                            DictOfKeyAndLine.Add(currentTaskname & "|" & currentLine.ToString, assignationList)
                            assignationList = New List(Of GanttAssignationInfo)
                        End If
                    Else
                        assignationList = New List(Of GanttAssignationInfo)
                    End If
                    'Values in the dictiolnary
                    Dim g As GanttAssignationInfo = Nothing
                    g.GUIDofGanttTask = guidInGantt
                    g.PercentAssigned = percent
                    assignationList.Add(g)
                    'Change current.
                    currentTaskname = taskName
                    ' currentLine starts at -1, so the comparison on the second row cannot match a
                    ' real line, since lines are filtered to be greater than 0.
                    currentLine = CType(idInMinutes, Integer)
                Next
                ' Stores the list for the last task|line pair. If the first query returned no
                ' rows, assignationList is Nothing and nothing is added.
                If Not IsNothing(assignationList) AndAlso assignationList.Count > 0 Then
                    'Add in dictionary
                    DictOfKeyAndLine.Add(currentTaskname & "|" & currentLine.ToString, assignationList)
                    assignationList = New List(Of GanttAssignationInfo)
                End If

                ' Second pass over BoQ-linked minute lines. Per-minute assignments take precedence
                ' over the BoQ task's own gantt key.
                Dim Query2 As String = "Select m.LineNumber as ln, m.TaskIndex as ti, b.BOQKeyInGantt as kig From BoQ b INNER JOIN Minutes m ON b.BoQHexIndex = m.TaskIndex WHERE b.ProgressStatementItBelongs = " & ProgressStatement & " AND m.ProgressStatementItBelongs = " & ProgressStatement & " AND " & sWhere & " And b.BOQKeyInGantt <> '' AND m.Linenumber > 0 " & sWhere2 & " ORDER BY m.TaskIndex, m.LineNumber"
                Dim DataAdapter2 As New SQLiteDataAdapter(Query2, EstimateConnection)
                Dim dt2 As New DataTable
                DataAdapter2.Fill(dt2)

                Dim dictOfGanttKeyInGantt As Dictionary(Of Integer, List(Of GanttAssignationInfo)) = Nothing
                Dim currentTaskname2 As String = ""
                Dim BThatOverlap As New List(Of String) 'par TaskName|LineNumber
                For Each r As DataRow In dt2.Rows
                    Dim taskName As String = r.Item("ti").ToString
                    Dim lineNumber As Integer = CType(r.Item("ln"), Integer)
                    Dim guidInGantt As String = CType(r.Item("kig"), String)
                    If taskName <> currentTaskname2 Then
                        If Not IsNothing(dictOfGanttKeyInGantt) Then
                            ReturnedDict.Add(currentTaskname2, dictOfGanttKeyInGantt)
                        End If
                        dictOfGanttKeyInGantt = New Dictionary(Of Integer, List(Of GanttAssignationInfo))
                        currentTaskname2 = taskName
                    End If
                    Dim assignationList2 As New List(Of GanttAssignationInfo)
                    ' If the line has its own DataMinutesGantt assignments, they replace the BoQ
                    ' key, and the pair is recorded in BThatOverlap so the third pass skips it.
                    If DictOfKeyAndLine.ContainsKey(currentTaskname2 & "|" & lineNumber.ToString) Then
                        Dim currentList As List(Of GanttAssignationInfo) = DictOfKeyAndLine.Item(currentTaskname2 & "|" & lineNumber.ToString)
                        For Each ganttAssignation As GanttAssignationInfo In currentList
                            Dim g As GanttAssignationInfo = Nothing
                            g.GUIDofGanttTask = ganttAssignation.GUIDofGanttTask
                            g.PercentAssigned = ganttAssignation.PercentAssigned
                            assignationList2.Add(g)
                        Next
                        BThatOverlap.Add(currentTaskname2 & "|" & lineNumber.ToString)
                    Else
                        ' No per-minute assignment exists, so the line falls back to the BoQ
                        ' task's gantt key at 100 percent.
                        Dim g As GanttAssignationInfo = Nothing
                        g.GUIDofGanttTask = guidInGantt
                        g.PercentAssigned = 100.0
                        assignationList2.Add(g)
                    End If
                    dictOfGanttKeyInGantt.Add(lineNumber, assignationList2)
                Next
                If Not IsNothing(dictOfGanttKeyInGantt) Then
                    ReturnedDict.Add(currentTaskname2, dictOfGanttKeyInGantt)
                End If

                'Now adding the keys that are not in BOQ
                Dim BThatAreNotOverlap As New List(Of String) 'par TaskName|LineNumber
                ' Third pass: task|line pairs that have per-minute assignments but no BoQ gantt
                ' key are still included in the result.
                For Each k As String In DictOfKeyAndLine.Keys
                    If Not BThatOverlap.Contains(k) Then
                        BThatAreNotOverlap.Add(k)
                    End If
                Next
                ' The sort keeps keys of the same task next to each other, which the control break
                ' on t3 needs. Line order inside a task is lexical, for example "X|10" before
                ' "X|9", which does not matter for dictionary keys.
                BThatAreNotOverlap.Sort()
                Dim currentTaskname3 As String = ""
                Dim dictOfGanttKeyInGantt3 As Dictionary(Of Integer, List(Of GanttAssignationInfo)) = Nothing
                For Each N As String In BThatAreNotOverlap

                    Dim l As List(Of GanttAssignationInfo) = DictOfKeyAndLine.Item(N)
                    ' Splits "taskIndex|lineNumber" back into the task index and the integer line
                    ' number used as the inner key.
                    Dim s3 As String() = System.Data.SQLite.SQLiteConvert.Split(N, "|"c)
                    Dim t3 As String = s3(0)
                    Dim index As Integer = CInt(s3(1))

                    If t3 <> currentTaskname3 Then
                        If Not IsNothing(dictOfGanttKeyInGantt3) Then
                            ReturnedDict.Add(currentTaskname3, dictOfGanttKeyInGantt3)
                        End If
                        dictOfGanttKeyInGantt3 = New Dictionary(Of Integer, List(Of GanttAssignationInfo))
                        currentTaskname3 = t3
                    End If
                    Dim assignationList2 As New List(Of GanttAssignationInfo)
                    ' g3 is reused across iterations. Because it is a structure, each Add stores a
                    ' separate copy.
                    Dim g3 As GanttAssignationInfo = Nothing
                    For Each gi As GanttAssignationInfo In l
                        g3.GUIDofGanttTask = gi.GUIDofGanttTask
                        g3.PercentAssigned = gi.PercentAssigned
                        assignationList2.Add(g3)
                    Next
                    dictOfGanttKeyInGantt3.Add(index, assignationList2)
                Next
                If Not IsNothing(dictOfGanttKeyInGantt3) Then
                    ReturnedDict.Add(currentTaskname3, dictOfGanttKeyInGantt3)
                End If

            ' NoGantt returns Nothing. Any GanttFeature value not listed falls through and returns
            ' the empty dictionary.
            Case Estimate.EGantt.NoGantt
                Return Nothing
        End Select

        Return ReturnedDict

    End Function

    ''' <summary>
    ''' Write a task or gantt information for the given rowID of minutes
    ''' </summary>
    ''' <param name="RowID">Rowid of the minute to update</param>
    ''' <param name="GanttImage">gantt image of the task</param>
    Private Sub WriteTaskInGantt(ByVal RowID As Long, ByVal GanttImage As GanttImage)
        ' One command object is reused for every statement. The two parameters are declared once,
        ' and only the per-task UPDATE uses them.
        Dim Command As New System.Data.SQLite.SQLiteCommand("", EstimateConnection)
        Common.AddParameter2Cmd(Command, "@TaskID", DbType.String, 8, "")
        Common.AddParameter2Cmd(Command, "@Percent", DbType.Double, 8, 0)
        Dim list As String = ""
        ' An empty or missing image clears the row's summary text and removes all of its
        ' DataMinutesGantt links.
        If GanttImage Is Nothing OrElse GanttImage.Tasks.Count = 0 Then
            Command.CommandText = "Update Minutes Set TaskInGantt = '' Where RowID = " & RowID
            Command.ExecuteNonQuery()
            Command.CommandText = "Delete From DataMinutesGantt Where IdInMinutes = " & RowID
            Command.ExecuteNonQuery()
        Else
            For Each g As GanttImage.GanttImg In GanttImage.Tasks
                ' Upsert per gantt key. INSERT OR IGNORE creates the link row if it does not
                ' exist, then the UPDATE sets text and percent whether the row is new or old.
                Command.CommandText = "Insert or Ignore Into DataMinutesGantt (IDInMinutes, KeyInGantt) Values(" & RowID & ",'" & CommonFunctions.SqlEscapeString(g.Key) & "')"
                Command.ExecuteNonQuery()
                Command.CommandText = "Update DataMinutesGantt SET TextInGantt = @TaskID, Percent = @Percent Where IDInMinutes = " & RowID & " AND KeyInGantt = '" & CommonFunctions.SqlEscapeString(g.Key) & "'"
                Command.Parameters("@TaskID").Value = g.TaskID
                Command.Parameters("@Percent").Value = g.Percent
                Command.ExecuteNonQuery()
                list = list & "'" & CommonFunctions.SqlEscapeString(g.Key) & "',"
            Next
            ' Removes links to gantt keys that are no longer in the image, leaving
            ' DataMinutesGantt with exactly the image's keys for this row.
            If list <> "" Then
                list = list.TrimEnd(","c)
                Command.CommandText = "Delete from DataMinutesGantt Where IDInMinutes = " & RowID & " AND KeyInGantt NOT IN (" & list & ")"
                Command.ExecuteNonQuery()
            End If
            Dim TaskInGantt As String
            ' The summary shows the single task's ID only when there is one task at 100 percent.
            ' Several tasks or a partial percent give "<Multi>", for example one task at 50
            ' percent.
            If GanttImage.Tasks.Count > 1 OrElse GanttImage.Tasks(0).Percent <> 100.0 Then
                TaskInGantt = "<Multi>"
            Else
                TaskInGantt = GanttImage.Tasks(0).TaskID
            End If
            Command.CommandText = "Update Minutes set TaskInGantt = '" & CommonFunctions.SqlEscapeString(TaskInGantt) & "' Where RowID = " & RowID
            Command.ExecuteNonQuery()
        End If
        ' Runs for both branches, so the row is flagged for the planner even when the links were
        ' only cleared.
        SetPlannerDataIsWrongFlags("RowID = " & RowID, True) ' Flag row as dirty
        Command.Dispose()
    End Sub

#End Region


#Region "WBS variables"

    Public Sub RemoveWBSVariableFromBranchOrTask(ByVal variableName As String, ByVal wBSHexID As String)
        ' Variables are only removed in progress statement 0. Any other statement returns without
        ' changes.
        If ProgressStatement <> 0 Then Exit Sub
        resetBufferForWBSVariables()
        ' The prefix check ignores case and accepts either "wbv_" or "loc_". Any other name shows
        ' a message and exits before touching the database.
        If Not variableName.ToLower.StartsWith("wbv_") And Not variableName.ToLower.StartsWith("loc_") Then
            Common.MsgBox("INTERNAL: WBS variable names must start by WBV_", vbCritical, "Internal Debug message!", 0)
            Exit Sub
        End If

        ' Resolves the task's BoQ RowID from its hex index in statement 0. A missing row or NULL
        ' leaves idOfTask at 0, which is treated as an invalid index.
        Dim Command As New SQLiteCommand("Select RowID from BoQ Where ProgressStatementItBelongs = 0 And BOQHexIndex = '" & CommonFunctions.SqlEscapeString(wBSHexID) & "'", EstimateConnection)
        Dim ds As Object = Command.ExecuteScalar
        Dim idOfTask As Long = 0
        If Not ds Is Nothing AndAlso Not IsDBNull(ds) Then idOfTask = CLng(ds)
        If idOfTask = 0 Then
            Command.Dispose()
            Common.MsgBox("INTERNAL: Wrong index passed to WriteWBSVariableToBranchOrTask (" & wBSHexID & ")", vbOKOnly + vbCritical, "Internal Debug message!", 0)
            Exit Sub
        End If
        Dim rowId As Long = 0
        ' WBV_QEval is stored as a free-column value (QUANTITY_FOR_EVALUATION_WBS) in
        ' DataBoqFreeCols, not in LocalVars, so it is deleted from there. Only the first matching
        ' row is read.
        If variableName.ToLower = "WBV_QEval".ToLower Then
            'SPECIAL WBV, only one instance allowed per BOQ
            Command.CommandText = "SELECT RowID from DataBoqFreeCols Where IDInBoq = " & idOfTask.ToString & " and ColumnID = " & "'QUANTITY_FOR_EVALUATION_WBS'"
            Dim reader As SQLiteDataReader = Command.ExecuteReader
            If reader.HasRows Then
                reader.Read()
                rowId = reader.GetInt64(reader.GetOrdinal("RowID"))
            End If
            reader.Close()
            If rowId <> 0 Then
                Command.CommandText = "DELETE from DataBoqFreeCols Where RowID = " & rowId.ToString
                Command.ExecuteNonQuery()
                MustBeSaved = True
            End If
        Else
            ' All local variables of the task are scanned, and names are compared in lower case.
            ' Only the first case-insensitive match is deleted, and nothing happens if none
            ' matches.
            Command.CommandText = "SELECT rowID, VarName from LocalVars Where IDInWBS = " & idOfTask.ToString
            Dim reader As SQLiteDataReader = Command.ExecuteReader
            If reader.HasRows Then
                Do While reader.Read
                    Dim val As Long = reader.GetInt64(reader.GetOrdinal("RowID"))
                    If reader.GetString(reader.GetOrdinal("VarName")).ToLower = variableName.ToLower Then
                        'var found
                        rowId = val
                        Exit Do
                    End If
                Loop
            End If
            reader.Close()
            If rowId <> 0 Then
                Command.CommandText = "DELETE from LocalVars Where RowID = " & rowId.ToString
                Command.ExecuteNonQuery()
                MustBeSaved = True
            End If
        End If

        ' The buffer is reset again after the delete so that later reads of WBS variables do not
        ' use values cached before the removal.
        resetBufferForWBSVariables()
        ' Removing QEval can change quantities for every row of the task, so all rows are flagged.
        ' For other variables, only rows whose quantity formulas refer to that variable are
        ' flagged.
        If variableName.ToUpper.Trim = "QEVAL" OrElse variableName.ToUpper.Trim = "WBV_QEVAL" Then
            FlagAllRowsAsDirty(wBSHexID)
        Else
            FlagRowsHavingFormulasInQuantityAsDirty(wBSHexID, variableName)
        End If
        Command.Dispose()
    End Sub

    ''' <summary>
    ''' Check if master user can edit wbs variables for that task under his user variable
    ''' </summary>
    Public Function CanEditWBSVariablesForTask(ByVal hexIDofWBSForLocalVars As String) As Boolean
        ' With no UserPath set, editing is always allowed.
        If UserPath = "" Then Return True
        Dim ti As New TaskInfo
        'In wbs
        Dim tm As New TaskMask
        ' The mask makes GetTaskInfo fill only the task owner field instead of the whole TaskInfo.
        tm.ReturnNone()
        tm.TheTaskOwner = True
        ti.TaskMaskObject = tm
        ti.UseTaskMask = True
        GetTaskInfo(hexIDofWBSForLocalVars, ti)
        ' Allowed when the owner path begins with UserPath. For example, UserPath "P" allows
        ' owners "P" and "P.X" but not "Q.P".
        If ti.TheTaskOwner.StartsWith(UserPath) Then Return True
        Return False
    End Function

#End Region

End Class
End Namespace
