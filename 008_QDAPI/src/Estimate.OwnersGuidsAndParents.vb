' Restores earlier task-owner, Gantt-key and free-column values from a DataTable back into the BoQ
' tables inside a transaction, flags minute rows through CheckMinutesNeedsCalc, and raises a
' single change event when done. It gives BoQ and Minutes rows unique hex GUIDs within the current
' progress statement, using a temporary unique index only to detect duplicates and then
' regenerating them. New BoQ GUIDs and owners are copied into the Expanded sheet of the WBS
' workbook, using row mappings stored in the WorkSheet sheet. Other members read parent-task
' links, force quantities to 1 according to editing options, list users that have formatting rows,
' and release the fields repository on dispose.
Imports System.Data.SQLite
Imports SpreadsheetGear
Imports LorsaTro.Data.DataInterface
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Drawing
Imports Qdv35.PasswordExample
Imports System.Text.Encoding
Imports LorsaTro.Data

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

    ''' <summary>
    ''' Expects dt to carry RowID, BoQTheTaskOwner, BOQIsAMinute and BoQHexIndex columns, and writes
    ''' each row's owner back by RowID. A RowID that no longer exists updates nothing and raises no
    ''' error.
    ''' </summary>
    Public Sub RestoreOldOwners(dt As DataTable)
        Dim cmd2 As New SQLiteCommand("Update BoQ Set BoQTheTaskOwner = @BoQTheTaskOwner Where RowID = @RowID", EstimateConnection)
        AddParameter2Cmd(cmd2, "@RowID", DbType.Int64, 8, 0)
        AddParameter2Cmd(cmd2, "@BoQTheTaskOwner", DbType.String, 8, 0)
        BeginTransaction("Estimate6", False)
        Try
            ' One list naming the changed column is reused for every minute row passed to
            ' CheckMinutesNeedsCalc.
            Dim tluc As New List(Of String)
            tluc.Add("WBS_Owner")
            For Each r As DataRow In dt.Rows
                cmd2.Parameters("@RowID").Value = r("RowID")
                cmd2.Parameters("@BoQTheTaskOwner").Value = r("BoQTheTaskOwner")
                cmd2.ExecuteNonQuery()
                If CBool(r("BOQIsAMinute")) Then CheckMinutesNeedsCalc(CStr(r("BoQHexIndex")), tluc, False)
            Next
        Finally
            ' CommitTransaction sits in Finally, so it is called even when an update throws
            ' partway through the batch; the exception then still propagates.
            CommitTransaction(False, False)
        End Try
        ' The event is raised once for the whole batch rather than once per row.
        RaiseDbaseChangedEvent(WhatIsChanged.UndefinedData, "", 0)
    End Sub

    ''' <summary>
    ''' "KeyInGantt" is stored directly on the BoQ row together with its Gantt mode. Any other
    ''' ColumnID is a free column, kept as one DataBoQFreeCols row per (IDInBoQ, ColumnID) pair.
    ''' </summary>
    Public Sub RestoreOldFreeFields(dt As DataTable, ColumnID As String)

        Dim cmd2 As SQLiteCommand
        ' A column that feeds a slave list can change kinds or currencies, so that check is
        ' flagged before any value is written.
        If SlaveLists.ContainsKey(ColumnID) Then MustCheckKindsAndCurrencies = True
        If ColumnID = "KeyInGantt" Then
            cmd2 = New SQLiteCommand("Update BOQ Set BoQKeyInGantt = @BoQKeyInGantt, BoQGanttMode = @BoQGanttMode Where RowID = @RowID", EstimateConnection)
            AddParameter2Cmd(cmd2, "@RowID", DbType.Int64, 8, 0)
            AddParameter2Cmd(cmd2, "@BoQKeyInGantt", DbType.String, 8, 0)
            AddParameter2Cmd(cmd2, "@BoQGanttMode", DbType.Int32, 4, 0)
            BeginTransaction("Estimate7", False)
            Try
                Dim tluc As New List(Of String)
                tluc.Add(ColumnID)
                For Each r As DataRow In dt.Rows
                    cmd2.Parameters("@RowID").Value = r("RowID")
                    cmd2.Parameters("@BoQKeyInGantt").Value = r("BoQKeyInGantt")
                    cmd2.Parameters("@BoQGanttMode").Value = r("BoQGanttMode")
                    cmd2.ExecuteNonQuery()
                    If CBool(r("BOQIsAMinute")) Then CheckMinutesNeedsCalc(CStr(r("BoQHexIndex")), tluc, False)
                Next
            Finally
                CommitTransaction(False, False)
            End Try
        Else
            cmd2 = New SQLiteCommand("Update DataBoQFreeCols Set NumericValues = @NumericValues, TextValue = @TextValue Where IDInBoQ = @RowID AND ColumnID = @ColumnID", EstimateConnection)
            AddParameter2Cmd(cmd2, "@RowID", DbType.Int64, 8, 0)
            AddParameter2Cmd(cmd2, "@ColumnID", DbType.String, 8, 0)
            AddParameter2Cmd(cmd2, "@TextValue", DbType.String, 8, 0)
            AddParameter2Cmd(cmd2, "@NumericValues", DbType.Double, 8, 0)
            BeginTransaction("Estimate8", False)
            Try
                Dim tluc As New List(Of String)
                tluc.Add(ColumnID)
                For Each r As DataRow In dt.Rows
                    cmd2.Parameters("@RowID").Value = r("RowID")
                    cmd2.Parameters("@ColumnID").Value = ColumnID
                    ' A null TextValue means the cell had no stored value, so its free-column row
                    ' is deleted rather than updated. The clone keeps the command's parameters, so
                    ' the delete uses the @RowID and @ColumnID values just set.
                    If IsDBNull(r("TextValue")) Then
                        Dim CmdDel = CType(cmd2.Clone, SQLiteCommand)
                        CmdDel.CommandText = "Delete From DataBoQFreeCols Where IDInBoQ = @RowID AND ColumnID = @ColumnID"
                        CmdDel.ExecuteNonQuery()
                        CmdDel.Dispose()
                    Else
                        ' TextValue is never null in this branch, so only the NumericValues
                        ' fallback to 0 can actually apply.
                        cmd2.Parameters("@TextValue").Value = If(IsDBNull(r("TextValue")), "", r("TextValue"))
                        cmd2.Parameters("@NumericValues").Value = If(IsDBNull(r("NumericValues")), 0, r("NumericValues"))
                        ' This is an update-then-insert sequence. Zero affected rows means the
                        ' task has no row for this column yet, so one is inserted with the same
                        ' parameter values.
                        If cmd2.ExecuteNonQuery = 0 Then
                            Dim cmd As SQLiteCommand = CType(cmd2.Clone, SQLiteCommand)
                            cmd.CommandText = "Insert Into DataBoQFreeCols (IdInBOQ, ColumnID, TextValue, NumericValues) Values(@RowID, @ColumnID, @TextValue, @NumericValues)"
                            cmd.ExecuteNonQuery()
                            cmd.Dispose()
                        End If
                    End If
                    If CBool(r("BOQIsAMinute")) Then CheckMinutesNeedsCalc(CStr(r("BoQHexIndex")), tluc, False)
                Next
            Finally
                CommitTransaction(False, False)
            End Try
        End If
        RaiseDbaseChangedEvent(WhatIsChanged.UndefinedData, "", 0)
    End Sub

    ''' <summary>
    ''' Empty BOQGuid values get 32 hex characters built from 16 random bytes. The unique index on
    ''' (ProgressStatementItBelongs, BOQGuid) is created only to test for duplicates, and the
    ''' Finally block always drops it again.
    ''' </summary>
    Public Sub EnsureBoQGuids()
        Dim NewHexGuidsWereGenerated As Boolean = False
        Dim cmd As New SQLiteCommand("Update BOQ Set BOQGuid = HEX(RANDOMBLOB(16)) Where BOQGuid = ''", EstimateConnection)
        If cmd.ExecuteNonQuery > 0 Then NewHexGuidsWereGenerated = True
        Try
            cmd.CommandText = "Create Unique Index BOQGuidIdx ON BoQ (ProgressStatementItBelongs, BOQGuid)"
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            ' A failed index creation is taken to mean duplicate GUIDs exist. Only the current
            ' progress statement is scanned. For example, GUIDs A, B, A: the first pass meets A a
            ' second time and regenerates every A row. The second pass then sees three distinct
            ' values and the loop stops.
            Dim CheckAgain As Boolean = True
            While CheckAgain
                CheckAgain = False
                Dim listing As New List(Of String)
                cmd.CommandText = "Select BoQGuid from BOQ where ProgressStatementItBelongs = " & ProgressStatement
                Dim da As New SQLiteDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                For Each r As DataRow In dt.Rows
                    If listing.Contains(r(0).ToString) Then
                        Dim theId As String = r(0).ToString
                        cmd.CommandText = "Update BOQ Set BOQGuid = HEX(RANDOMBLOB(16)) Where BOQGuid = @theId AND ProgressStatementItBelongs = " & ProgressStatement
                        cmd.Parameters.AddWithValue("@theId", theId)
                        cmd.ExecuteNonQuery()
                        cmd.Parameters.Clear()
                        NewHexGuidsWereGenerated = True
                        mustrecord = True
                        ' Each pass changes one duplicated value and then rereads the table,
                        ' because the rows already loaded no longer match the database. The update
                        ' above is limited to the current progress statement, so every row there
                        ' carrying that value gets a new one.
                        CheckAgain = True
                        Exit For
                    Else
                        listing.Add(r(0).ToString)
                    End If
                Next
            End While
        Finally
            cmd.CommandText = "DROP INDEX IF EXISTS BOQGuidIdx"
            cmd.ExecuteNonQuery()
            ' An empty task index refreshes owner and GUID cells for every on-screen task in the
            ' workbook.
            If NewHexGuidsWereGenerated Then AdaptOwnerAndGuidInExpanded("")
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same fill-then-probe duplicate scheme as EnsureBoQGuids, applied to Minutes.
    ''' Nothing is pushed to the workbook afterwards, and newly filled empty GUIDs are not tracked.
    ''' </summary>
    Public Sub EnsureMinuteGuids()

        Dim cmd As New SQLiteCommand("Update Minutes Set Guid = HEX(RANDOMBLOB(16)) Where Guid = ''", EstimateConnection)
        cmd.ExecuteNonQuery()
        Try
            cmd.CommandText = "Create Unique Index MinuteGuidIdx ON Minutes (ProgressStatementItBelongs, Guid)"
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Dim CheckAgain As Boolean = True
            While CheckAgain
                CheckAgain = False
                Dim listing As New List(Of String)
                cmd.CommandText = "Select Guid from Minutes where ProgressStatementItBelongs = " & ProgressStatement
                Dim da As New SQLiteDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                For Each r As DataRow In dt.Rows
                    If listing.Contains(r(0).ToString) Then
                        Dim theId As String = r(0).ToString
                        cmd.CommandText = "Update Minutes Set Guid = HEX(RANDOMBLOB(16)) Where Guid = @theId AND ProgressStatementItBelongs = " & ProgressStatement
                        cmd.Parameters.AddWithValue("@theId", theId)
                        cmd.ExecuteNonQuery()
                        cmd.Parameters.Clear()
                        mustrecord = True
                        CheckAgain = True
                        Exit For
                    Else
                        listing.Add(r(0).ToString)
                    End If
                Next
            End While
        Finally
            cmd.CommandText = "DROP INDEX IF EXISTS MinuteGuidIdx"
            cmd.ExecuteNonQuery()
        End Try

    End Sub

    ''' <summary>
    ''' Only columns whose header text in row 7 is "_MergeId" or "_Owner" are written. Row 9 of each
    ''' such column holds letter flags: B selects branch rows, M selects minute rows, and T selects
    ''' the second mapped row. An empty flag writes to both branch and minute rows.
    ''' </summary>
    Public Sub AdaptOwnerAndGuidInExpanded(taskindex As String)
        Dim wsws = GetWBSWorkbook.Worksheets(WORKSHEETNAMES.WorkSheet)
        Dim wse = GetWBSWorkbook.Worksheets(WORKSHEETNAMES.Expanded)
        Dim wsev As SpreadsheetGear.Advanced.Cells.IValues = wse
        Dim GuidColPos As Integer = -1, OwnerColpos As Integer = -1
        ' The scan starts at column 26 and stops at the first column whose row 0 is blank, so
        ' target columns must lie inside that contiguous block.
        For i% = 26 To 255
            If wse.Cells(0, i).Text = "" Then Exit For
            If wse.Cells(7, i).Text = "_MergeId" Then GuidColPos = i
            If wse.Cells(7, i).Text = "_Owner" Then OwnerColpos = i
        Next
        If GuidColPos <> -1 Or OwnerColpos <> -1 Then
            WBSWorkbook.WorkbookSet.BeginUpdate()
            ' Calculation is switched to manual only for a full refresh. A single-task update
            ' leaves the calculation mode unchanged.
            If taskindex = "" Then WBSWorkbook.WorkbookSet.Calculation = SpreadsheetGear.Calculation.Manual
            Try
                ' BOQPosOnScreen >= 0 keeps only rows that appear on screen; screen position p
                ' corresponds to WorkSheet row p + 1.
                Dim crit As String = "WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQPosOnScreen >= 0"
                If Not taskindex = "" Then crit &= " AND BOQHexIndex = @taskindex"
                Dim GuidCol = "BoQGuid"
                Dim cmd1 As New SQLiteCommand("Select BOQPosOnScreen, " & GuidCol & ", BoQTheTaskOwner from BOQ " & crit & " Order By BOQPosOnScreen", EstimateConnection)
                If Not taskindex = "" Then cmd1.Parameters.AddWithValue("@taskindex", taskindex)
                Dim da1 As New SQLiteDataAdapter(cmd1)
                Dim dt As New DataTable
                da1.Fill(dt)
                For Each r As DataRow In dt.Rows
                    ' Example: BOQPosOnScreen 4 maps to WorkSheet row 5. If column 226 of that row
                    ' holds 12, zero-based Expanded row 11 receives the values.
                    Dim wsil As Integer = r("BOQPosOnScreen") + 1
                    If wsws.Cells(wsil, 226).ValueType <> ValueType.Empty Then
                        With wsev
                            ' A WorkSheet row with an empty column 221 is treated as a branch.
                            Dim CellIsBranch As Boolean = wsws.Cells(wsil, 221).ValueType = ValueType.Empty
                            Dim wsel As Integer = wsws.Cells(wsil, 226).Value - 1
                            If OwnerColpos <> -1 Then
                                ' AndAlso binds tighter than OrElse, so this reads as (branch and
                                ' B) or (minute and M) or (empty flag). Cells that are not
                                ' selected are blanked so that stale values do not remain.
                                If CellIsBranch AndAlso wse.Cells(9, OwnerColpos).Text.ToUpper.Contains("B") OrElse
                                    (Not CellIsBranch AndAlso wse.Cells(9, OwnerColpos).Text.ToUpper.Contains("M")) OrElse
                                    wse.Cells(9, OwnerColpos).Text = "" Then
                                    .SetText(wsel, OwnerColpos, DirectCast(r("BOQTheTaskOwner"), String))
                                Else
                                    .SetText(wsel, OwnerColpos, "")
                                End If
                            End If
                            If GuidColPos <> -1 Then
                                If CellIsBranch AndAlso wse.Cells(9, GuidColPos).Text.ToUpper.Contains("B") OrElse
                                    (Not CellIsBranch AndAlso wse.Cells(9, GuidColPos).Text.ToUpper.Contains("M")) OrElse
                                    wse.Cells(9, GuidColPos).Text = "" Then
                                    .SetText(wsel, GuidColPos, DirectCast(r("BOQGuid"), String))
                                Else
                                    .SetText(wsel, GuidColPos, "")
                                End If
                            End If

                            ' Column 228 maps the task to a second Expanded row. After subtracting
                            ' 1, the > 0 test skips it when the cell is empty or holds 1. Here
                            ' only the T flag writes a value; an empty flag blanks the cell,
                            ' unlike the first row.
                            wsel = wsws.Cells(wsil, 228).Value - 1
                            If Not OwnerColpos = -1 And wsel > 0 Then
                                If wse.Cells(9, OwnerColpos).Text.ToUpper.Contains("T") Then
                                    .SetText(wsel, OwnerColpos, DirectCast(r("BOQTheTaskOwner"), String))
                                Else
                                    .SetText(wsel, OwnerColpos, "")
                                End If
                            End If
                            If Not GuidColPos = -1 And wsel > 0 Then
                                If wse.Cells(9, GuidColPos).Text.ToUpper.Contains("T") Then
                                    .SetText(wsel, GuidColPos, DirectCast(r("BOQGuid"), String))
                                Else
                                    .SetText(wsel, GuidColPos, "")
                                End If
                            End If
                        End With
                    End If
                Next
            Finally
                ' Automatic calculation is restored and the batch update is ended even if a cell
                ' write throws.
                If taskindex = "" Then WBSWorkbook.WorkbookSet.Calculation = SpreadsheetGear.Calculation.Automatic
                WBSWorkbook.WorkbookSet.EndUpdate()

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Counts rows in the current progress statement whose BoQLinkedToParent equals taskindex,
    ''' treating a null index as empty. It returns True only for a count above one; otherwise count
    ''' is reset to 0 and the result is False.
    ''' </summary>
    Public Function CheckIfParent(taskindex As String, Optional ByRef count As Integer = 0) As Boolean
        Dim cmd As New SQLiteCommand("Select Count(*) from BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQLinkedToParent = @taskindex", EstimateConnection)
        cmd.Parameters.AddWithValue("@taskindex", If(taskindex, ""))
        Dim qc As Object = cmd.ExecuteScalar
        If qc IsNot Nothing AndAlso Not IsDBNull(qc) And qc > 1 Then
            count = qc
            Return True
        End If
        count = 0
        Return False
    End Function

    ''' <summary>
    ''' Maps each task that takes part in a parent link to its parent, and maps the parent to
    ''' itself; rows linked to themselves are excluded by the query. For example, rows (P, C1) and
    ''' (P, C2) give {P: P, C1: P, C2: P}. On a duplicate key the first mapping wins.
    ''' </summary>
    Public Function GetParenttaskList() As Dictionary(Of String, String)

        Dim cmd As New SQLiteCommand(
                "Select BoQLinkedToParent, BoQHexIndex From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQLinkedToParent <> BoQHexIndex", EstimateConnection)
        Dim da As New SQLiteDataAdapter(cmd)
        Dim dt As New DataTable
        da.Fill(dt)
        Dim ret As New Dictionary(Of String, String)
        For Each r As DataRow In dt.Rows
            Dim ChildTarget = r(0).ToString
            Dim ChildSrc = r(1).ToString
            If Not ret.ContainsKey(ChildTarget) Then ret.Add(ChildTarget, ChildTarget)
            If Not ret.ContainsKey(ChildSrc) Then ret.Add(ChildSrc, ChildTarget)
        Next
        Return ret

    End Function

    ''' <summary>
    ''' Reads rows where TaskIndex is either the row itself or the row's parent. For a child C
    ''' linked to P, C's row gives P. For a parent P, a child row gives P, and P's own self-linked
    ''' row returns P only when other rows exist. A lone unlinked task returns "".
    ''' </summary>
    Public Function GetParentTask(TaskIndex) As String

        Dim cmd As New SQLiteCommand("Select BoQLinkedToParent, BoQHexIndex From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND (BoQLinkedToParent = @TaskIndex OR BoQHexIndex = @TaskIndex)", EstimateConnection)
        cmd.Parameters.AddWithValue("@TaskIndex", CStr("" & TaskIndex))
        Dim da As New SQLiteDataAdapter(cmd)
        Dim dt As New DataTable
        da.Fill(dt)
        If dt.Rows.Count > 0 Then
            Dim pt = CStr(dt.Rows(0)(0))
            Dim ptr = CStr(dt.Rows(0)(1))
            If pt <> ptr Then Return pt
            If dt.Rows.Count > 1 Then Return pt
        End If
        Return ""

    End Function

    Public Sub InitForProxy()
        ' Caches the column definition map for the Minutes view in VarColsProxy.
        VarColsProxy = GetColumnDefinitionMap(View.Minutes, True, "")
    End Sub

#Region "Force Quantity to 1"

    ''' <summary>
    ''' Returns True only when at least one quantity changed, and in that case recalculates internal
    ''' quantities once. The BoQQuantity &lt;&gt; 1 filter keeps the counts at zero when every
    ''' quantity is already 1, so no recalculation runs.
    ''' </summary>
    Public Function ForceQuantitiesTo1IfNeeded() As Boolean

        Dim TotaffectedBranches As Integer = 0
        Dim TotaffectedMinutes As Integer = 0
        Dim SqliteCmd As New SQLiteCommand("", EstimateConnection)

        If EditingOptions.GetFlag(clEditingOptions.FL.ForceQtyTo1ForBranches) Then
            TotaffectedBranches = _
                SQLiteExecNonQuery("UPDATE BoQ SET BoQQuantity = 1 Where ProgressStatementItBelongs = " & ProgressStatement &
                         " AND BoQIsAMinute = 0 AND BoQQuantity <> 1", SqliteCmd)
        End If
        If EditingOptions.GetFlag(clEditingOptions.FL.ForceQtyTo1ForTasks) Then
            TotaffectedMinutes = _
                SQLiteExecNonQuery("UPDATE BoQ SET BoQQuantity = 1 Where ProgressStatementItBelongs = " & ProgressStatement &
                         " AND BoQIsAMinute = 1 AND BoQQuantity <> 1", SqliteCmd)
        End If
        SqliteCmd.Dispose()

        If TotaffectedBranches > 0 Or TotaffectedMinutes > 0 Then
            RecalcInternalQuantities(False, "", False)
            Return True
        End If
        Return False

    End Function

#End Region

    Public Function GetParentListInfo(ChildList As String) As ParentListInfo

        ' Returns Nothing for any list that is not registered in SlaveLists.
        If SlaveLists.ContainsKey(ChildList) Then Return SlaveLists(ChildList) Else Return Nothing

    End Function

    ''' <summary>
    ''' "Admin" is always the first entry. Further distinct users are read from MincolsFormatting
    ''' only when LocalFileVersion is 267 or higher, and blank user names are skipped.
    ''' </summary>
    Friend Function GetAllUsersWithFieldsInfo() As List(Of String)
        Dim ret As New List(Of String) From _
            {
                "Admin"
            }
        If LocalFileVersion >= 267 Then
            Dim userscmd As New SQLiteCommand("Select distinct User From MincolsFormatting", EstimateConnection)
            Dim da0 As New SQLiteDataAdapter(userscmd)
            Dim usr As New DataTable
            da0.Fill(usr)
            userscmd.Dispose()
            da0.Dispose()
            For Each ui As DataRow In usr.Rows
                If ui(0) <> "" Then ret.Add(CStr(ui(0)))
            Next
        End If
        Return ret
    End Function

    Friend Function FieldIsResultOfHostingRowCalculation(field As String) As Boolean

        ' A field missing from DependencyTree is reported as not resulting from a hosting-row
        ' calculation.
        If DependencyTree.ContainsKey(field) Then Return DependencyTree(field).ResultOfHostOrWBSOrientedCalc Else Return False

    End Function


#Region "IDisposable Support"

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only the managed _WbsFieldsRepository is released, and only when called with disposing
        ' True. The flag is set in every case, so later calls do nothing.
        If Not Me.disposedValue Then
            If disposing Then
                If _WbsFieldsRepository IsNot Nothing Then
                    _WbsFieldsRepository.Dispose()
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
End Namespace
