' Maintains the tree of BoQ tasks for the current progress statement. Each task's 24-character hex
' index encodes its path as 3-digit hex levels, and BOQPosOnScreen gives its display row.
' DeleteTask and CreateNewSubTask edit that tree inside an internal transaction unless
' transactions are manual. They shift the display positions of the rows after the change, turn a
' parent into a leaf or a branch as its child count changes, then raise change events and
' optionally renumber labels. GetNewBoQSignificantPart picks the lowest free child slot under a
' parent using HexToDec and DecToHex, while DeleteNotOwnedTasks prunes leaves by owner, then empty
' branches, and compacts positions.
Imports System.Data.SQLite
Imports SpreadsheetGear
Imports LorsaTro.Data
Imports LorsaTro.Common
Imports ChilkatDotNet4
Imports GemBox.Document
Imports System.Linq
Imports GemBox.Spreadsheet
Imports System.Math
Imports System.IO.Compression
Imports Newtonsoft
Imports System.Windows.Forms

Namespace QDAPI
    Partial Public Class Estimate
        Implements IDisposable


        ''' <summary>
        ''' Removes a task and its whole subtree. When AllowMoveUp is set and the parent has no
        ''' other descendant, the parent takes over as a leaf through MoveUpToBranch. Otherwise the
        ''' subtree rows and their minutes are deleted, and the parent becomes a leaf again only if
        ''' nothing remains under it. Failures roll back the internal transaction when one was
        ''' started and are rethrown as ErrorCodes.DeletingTask.
        ''' </summary>
        Public Sub DeleteTask(TaskIndex As String, AllowMoveUp As Boolean, CalledFromAPI As Boolean, Optional AutoRenumbering As Boolean = True)
            If Len(TaskIndex) <> 24 Then
                Throw New QDAPIException(ErrorCodes.TaskHexIndexInvalid)
            End If
            If TaskIndex.Contains("'") Then
                Throw New QDAPIException(ErrorCodes.TaskHexIndexInvalid)
            End If
            If TaskIndex = "001000000000000000000000" Then
                Throw New QDAPIException(ErrorCodes.FirstTaskCannotBeDeleted)
            End If

            Dim postoscreen As Int32 = 0

            ' The task's display row is kept so that later rows can be shifted up by the size of
            ' the deleted block.
            Dim myR As SQLiteDataReader = GetReader(String.Format("SELECT BOQPosOnScreen FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex = '{0}'", TaskIndex))
            If Not myR.HasRows Then
                myR.Close()
                Throw New QDAPIException(ErrorCodes.TaskIndexNonExistent)
            Else
                myR.Read()
                postoscreen = myR.GetInt32(myR.GetOrdinal("BOQPosOnScreen"))
                myR.Close()
            End If
            Dim TheCommand As SQLiteCommand = GetNewCommand()
            Dim DoWeMoveUp As Boolean = False
            Dim TaskToLinkUp As String = ""
            Dim TaskToLinkGuid As String = ""

            ' The last 3 hex digits of the significant part are the task's own slot, so dropping
            ' them gives the parent's prefix; a significant part of 001002 gives the parent prefix
            ' 001.
            Dim MajorPart As String = GetSignificantPart(TaskIndex)
            MajorPart = Left(MajorPart, Len(MajorPart) - 3)


            ' The prefix match covers the parent row and every descendant, so a count of 2 means
            ' this task is the parent's only descendant and the parent would be left empty.
            If AllowMoveUp = True AndAlso GetCount(String.Format("FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex LIKE '{0}%'", MajorPart)) = 2 Then
                DoWeMoveUp = True

                ' The link target and link guid are read now because the task row is deleted
                ' before they are copied onto the parent.
                TheCommand.CommandText = "Select BOQLinkedToParent from BoQ Where ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND BOQHexIndex = '" & TaskIndex & "'"
                TaskToLinkUp = CStr(TheCommand.ExecuteScalar())

                TheCommand.CommandText = "Select BOQLinkedGuid from BoQ Where ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND BOQHexIndex = '" & TaskIndex & "'"
                TaskToLinkGuid = CStr(TheCommand.ExecuteScalar())

            End If


            Dim PingPart As String = GetSignificantPart(TaskIndex)

            ' qtypieces counts the task row plus all its descendants; it is the number of display
            ' positions freed by the deletion.
            Dim qtypieces As Int32 = GetCount(String.Format("FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex LIKE '{0}%'", PingPart))

            If qtypieces = 0 Then
                Throw New QDAPIException(ErrorCodes.TaskStructureInvalid)
            End If

            ' With automatic transactions, pending work is committed and a fresh internal
            ' transaction is opened, so the catch block rolls back only this deletion.
            If Not TransactionsAreManual Then
                CommitAndStartInternalTransaction("DeleteTask")
            End If

            Try
                If DoWeMoveUp Then
                    Dim TryGetSignificant As String = GetSignificantPart(TaskIndex)
                    ' Padding the parent prefix with zeros and cutting it to 24 characters
                    ' rebuilds the parent's full hex index, e.g. 001 followed by 21 zeros.
                    TryGetSignificant = Left(TryGetSignificant, Len(TryGetSignificant) - 3) & "0000000000000000000000000"
                    TryGetSignificant = Left(TryGetSignificant, 24)
                    MoveUpToBranch(TaskIndex, TryGetSignificant)

                    DeleteFromBoQTables("", String.Format("WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex LIKE '{0}%'", PingPart), TheCommand)

                    ' Positions are shifted in two steps: rows at or after the deleted position
                    ' are first raised by 100000, then every row above 100000 is lowered by
                    ' qtypieces + 100000. With postoscreen 10 and qtypieces 3, a row at 13 goes to
                    ' 100013 and then to 10. This relies on normal positions staying below 100000.
                    SQLiteExecNonQuery("UPDATE BOQ SET BOQPosOnScreen = BOQPosOnScreen + 100000 WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND BOQPosOnScreen > " & Format(postoscreen - 1, "0"), TheCommand)
                    SQLiteExecNonQuery("UPDATE BOQ SET BOQPosOnScreen = BOQPosOnScreen - " & Format(qtypieces + 100000, "0") & " WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND BOQPosOnScreen > 100000", TheCommand)

                    Dim NewTaskIndex As String = TryGetSignificant

                    ' When the deleted task was linked to itself, its link is not copied and the
                    ' parent keeps its own link values. Otherwise the parent inherits the task's
                    ' link target and guid as it becomes a leaf again.
                    If TaskToLinkUp <> TaskIndex Then
                        SQLiteExecNonQuery("UPDATE BoQ SET BOQIsAMinute = 1, BoQProgressPosOnScreen = 0, BOQLinkedToParent = '" & TaskToLinkUp & "', BOQLinkedGuid = '" & TaskToLinkGuid & "' WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND BOQHexIndex = '" & NewTaskIndex & "'", TheCommand)
                    Else
                        SQLiteExecNonQuery("UPDATE BoQ SET BOQIsAMinute = 1, BoQProgressPosOnScreen = 0 WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND BOQHexIndex = '" & NewTaskIndex & "'", TheCommand)
                    End If
                    CheckAndCreateDefaultRows(NewTaskIndex)
                Else
                    DeleteFromBoQTables("", String.Format("WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex LIKE '{0}%'", PingPart), TheCommand)

                    SQLiteExecNonQuery("UPDATE BOQ SET BOQPosOnScreen = BOQPosOnScreen + 100000 WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND BOQPosOnScreen > " & Format(postoscreen - 1, "0"), TheCommand)
                    SQLiteExecNonQuery("UPDATE BOQ SET BOQPosOnScreen = BOQPosOnScreen - " & Format(qtypieces + 100000, "0") & " WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND BOQPosOnScreen > 100000", TheCommand)

                    ' Minute rows are removed by prefix too, so the minutes of every task in the
                    ' deleted subtree go.
                    DeleteFromMinutesTables("", "WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex LIKE '" & PingPart & "%'", TheCommand)

                    ' A count of 1 means only the parent row matches its prefix, so the parent has
                    ' no children left. It is turned back into a leaf with BOQIsAMinute = 1 after
                    ' its default rows are created.
                    If GetCount("FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex LIKE '" & MajorPart & "%'") = 1 Then
                        MajorPart = MajorPart & "0000000000000000000000000"
                        MajorPart = Left(MajorPart, 24)
                        CheckAndCreateDefaultRows(MajorPart)
                        SQLiteExecNonQuery("UPDATE BoQ SET BOQIsAMinute = 1, BoQProgressPosOnScreen = 0 WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND BOQHexIndex = '" & MajorPart & "'", TheCommand)
                    End If
                End If
                ' Runs for both paths: it flags the data for recalculation, requests an overhead
                ' reload and, when the Gantt feature is on, a Gantt refresh, then announces both a
                ' task change and a structure change.
                SetBoQIsWrongFlags(True, TaskIndex)
                MustReloadOverheadCosts = True
                If GanttFeature <> EGantt.GanttDsable Then
                    MustReFreshGantt = True
                End If

                RaiseDbaseChangedEvent(WhatIsChanged.TaskData, TaskIndex, 0)
                RaiseDbaseChangedEvent(WhatIsChanged.WBS_Structure, "", 0)

                If AutoNumbering Then
                    If AutoRenumbering Then
                        ' Renumbering starts from the parent's index, built from the task's
                        ' significant part minus its last slot and padded to 24 characters, and
                        ' from the parent's current label.
                        Dim NumString As String = PingPart.Substring(0, PingPart.Length - 3).PadRight(24, "0"c)
                        TheCommand.CommandText = "Select BOQLabel from BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex = '" & NumString & "'"
                        Dim ParlabelFromDb As String = CStr(TheCommand.ExecuteScalar())
                        RenumberBoq(NumberingArray, ParlabelFromDb, NumString)
                    End If
                End If

                TheCommand.Dispose()

                If CalledFromAPI Then
                    MustReindex = True
                End If

            Catch ex As Exception
                ' The command is disposed here too, because the Dispose on the success path may
                ' not have been reached.
                TheCommand.Dispose()
                If Not TransactionsAreManual Then
                    RollbackInternalTransaction()
                    RollBackInfo = ""
                End If
                Throw New QDAPIException(ErrorCodes.DeletingTask, ex)
            End Try

            ' Set only after the try block completes, so a failed deletion leaves it untouched.
            mustrecord = True
        End Sub

        ''' <summary>
        ''' Deletes every leaf task whose owner does not start with owner, then repeatedly deletes
        ''' branches left without children, and finally renumbers display positions from 1. No
        ''' internal transaction is opened here.
        ''' </summary>
        Public Sub DeleteNotOwnedTasks(owner As String, preserveDbOfEstimate As Boolean)
            ' The adapter shares this command, so each later change of CommandText changes what
            ' ad.Fill reads. Quotes in owner are doubled before it goes into the LIKE pattern.
            Dim TheCommand As New SQLiteCommand("Select BoQHexIndex From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQISAMinute = 1 AND BoQTheTaskOwner not like '" & owner.Replace("'", "''") & "%'", EstimateConnection)
            Dim ad As New SQLiteDataAdapter(TheCommand)
            Dim dt As New DataTable
            ad.Fill(dt)
            Dim i As Int32
            For Each r As DataRow In dt.Rows
                Dim hexIdx As String = r(0).ToString
                ' A row is skipped only when preserveDbOfEstimate is true and it is the
                ' YYYYYYYYYYYYYYYYYYYYYYYY row; in every other case the row and its minutes are
                ' deleted.
                If Not preserveDbOfEstimate OrElse hexIdx <> "YYYYYYYYYYYYYYYYYYYYYYYY" Then
                    DeleteFromBoQTables("", "WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BoQHexIndex = '" & hexIdx & "'", TheCommand)
                    DeleteFromMinutesTables("", "WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND TaskIndex = '" & hexIdx & "'", TheCommand)
                End If
            Next
            TheCommand.CommandText = "Select BoQHexIndex from BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQISAMinute = 0"
            dt = New DataTable
            ad.Fill(dt)
            Dim RedoLoop As Boolean
            ' The branch list is read once. Each pass counts the rows matching a branch's prefix,
            ' and a count of 1 means the branch has no children. Deleting such a branch can leave
            ' its own parent alone, so passes repeat until one deletes nothing; branches already
            ' deleted count 0 and are not touched again.
            Do
                RedoLoop = False
                For Each r As DataRow In dt.Rows
                    Dim hexIdx As String = r(0).ToString
                    Dim signif As String = SignificantPart(hexIdx)
                    TheCommand.CommandText = "Select count(*) from BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BoQHexIndex Like '" & signif & "%'"
                    Dim b As Int32 = CInt(TheCommand.ExecuteScalar)
                    If b = 1 Then
                        DeleteFromBoQTables("", "WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BoQHexIndex = '" & hexIdx & "'", TheCommand)
                        RedoLoop = True
                    End If
                Next
            Loop While RedoLoop

            ' The two sentinel rows are left out, so they keep their positions while all other
            ' rows get consecutive positions 1, 2, 3 in their present order.
            TheCommand.CommandText = "Select BoQHexIndex from BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " And BoQHexIndex <> 'YYYYYYYYYYYYYYYYYYYYYYYY' And BoQHexIndex <> 'ZZZZZZZZZZZZZZZZZZZZZZZZ' ORDER BY BoQPosOnScreen"
            dt = New DataTable
            ad.Fill(dt)
            i = 1
            For Each r As DataRow In dt.Rows
                Dim hexIdx As String = r(0).ToString
                TheCommand.CommandText = "Update BoQ SET BoQPosOnScreen = " & i & " WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BoQHexIndex = '" & hexIdx & "'"
                TheCommand.ExecuteNonQuery()
                i += 1
            Next
        End Sub

        ''' <summary>
        ''' Turns up to 3 hex digits into a number by parsing them as a VB hex literal, e.g. 00A
        ''' gives 10; longer input returns -1.
        ''' </summary>
        Private Function HexToDec(hex As String) As Int32
            If hex.Length > 3 Then Return -1
            hex = "&H" & hex
            Return CInt(hex)
        End Function

        ''' <summary>
        ''' Gives at least 3 uppercase hex digits, e.g. 10 gives 00A; values above FFF give more
        ''' digits, which GetNewBoQSignificantPart prevents.
        ''' </summary>
        Private Function DecToHex(decimalnr As Int32) As String
            Return Hex(decimalnr).PadLeft(3, "0"c)
        End Function

        ''' <summary>
        ''' Finds the significant part for a new child of MajorPart: the lowest unused 3-digit slot
        ''' under the parent, or 001 when no row matches the prefix. Needing a slot above FFF raises
        ''' TooManySubTasks.
        ''' </summary>
        Private Function GetNewBoQSignificantPart(MajorPart As String) As String
            ' Ordering by the fixed-width index puts the slots in ascending order, so a gap is
            ' found in one pass; the parent row itself comes first and yields slot 000.
            Dim HexReader As SQLiteDataReader = GetReader("SELECT BOQHexIndex FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex LIKE '" & MajorPart & "%' ORDER BY BOQHexIndex, BOQPosOnScreen")
            Dim ToReturn As String = ""
            If Not HexReader.HasRows Then
                HexReader.Close()
                ToReturn = MajorPart & "001"
            Else
                Dim PreviousIndex As String = ""
                Dim PrevDec As Int32 = 0
                Dim DecFromHex As Int32 = 0
                Dim Chosen As Int32 = 0
                Dim MaxFound As Int32 = 0
                While HexReader.Read
                    ' Every row is cut to the child level, so a child and all its descendants give
                    ' the same slot number and never count as a gap.
                    PreviousIndex = Left(HexReader.GetString(HexReader.GetOrdinal("BOQHexIndex")), Len(MajorPart) + 3)
                    DecFromHex = HexToDec(Right(PreviousIndex, 3))
                    ' The first slot more than one above the previous one marks a gap: with slots
                    ' 000, 001, 002, 004, reading 004 chooses 003.
                    If DecFromHex > PrevDec + 1 Then
                        Chosen = PrevDec + 1
                        Exit While
                    End If
                    PrevDec = DecFromHex
                    If DecFromHex > MaxFound Then MaxFound = DecFromHex
                End While
                HexReader.Close()
                ' Chosen stays 0 only when there was no gap, since a gap always gives at least 1;
                ' the slot after the highest is then used, e.g. 003 after 000, 001, 002.
                If Chosen = 0 Then Chosen = MaxFound + 1
                ' Above FFF the slot no longer fits in 3 hex digits.
                If Chosen > &HFFF Then
                    Throw New QDAPIException(ErrorCodes.TooManySubTasks)
                End If
                ToReturn = MajorPart & DecToHex(Chosen)
            End If
            Return ToReturn
        End Function

        Private Function GetNewBoQHexIndex(MajorPart As String) As String
            Dim ToReturn As String = GetNewBoQSignificantPart(MajorPart)
            ToReturn = ToReturn.PadRight(24, "0"c)
            Return ToReturn
        End Function

        ''' <returns>String = hex index of the created task</returns>
        Public Function CreateNewSubTask(TaskIndex As String, CalledFromAPI As Boolean) As String

            ' Adds a new leaf child under TaskIndex, shown straight after it and given the lowest
            ' free child slot. The new row takes the parent's unit, option state and link. It gets
            ' its data through CopyFromParentBranch and, when the parent was a leaf,
            ' MoveDownFromBranch; the parent then becomes a branch. Failures roll back the
            ' internal transaction and are rethrown as ErrorCodes.CreatingNewTask.
            stopWatch = Stopwatch.StartNew
            Dim ReturnValue As String = ""
            If Len(TaskIndex) <> 24 Then
                Throw New QDAPIException(ErrorCodes.TaskHexIndexInvalid)
            End If
            If TaskIndex.Contains("'") Then
                Throw New QDAPIException(ErrorCodes.TaskHexIndexInvalid)
            End If

            Dim DispOrder As Int32 = 0

            ' The task count is checked before any change, so the call is refused once the
            ' statement holds more than 32767 rows.
            If GetCount("FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement) > 32767 Then
                Throw New QDAPIException(ErrorCodes.TooManyTasks)

            End If

            Dim MyReader As SQLiteDataReader = GetReader("SELECT BOQPosOnScreen, BOQUnit, BOQLabel, BOQIsAnOption, RowID, BOQLinkedToParent, BOQIsAMinute FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex = '" & TaskIndex & "'")
            If Not MyReader.HasRows Then
                MyReader.Close()
                Throw New QDAPIException(ErrorCodes.TaskIndexNonExistent)
            End If
            MyReader.Read()
            Dim BoQpostoscreen As Int32 = MyReader.GetInt32(MyReader.GetOrdinal("BOQPosOnScreen"))
            Dim parlabel As String = MyReader.GetString(MyReader.GetOrdinal("BOQLabel"))
            Dim ParUnit As String = MyReader.GetString(MyReader.GetOrdinal("BOQUnit"))
            Dim IsAnOption As Int32 = MyReader.GetByte(MyReader.GetOrdinal("BOQIsAnOption"))
            Dim rowID As Int64 = MyReader.GetInt64(MyReader.GetOrdinal("RowID"))
            Dim l As String = MyReader.GetString(MyReader.GetOrdinal("BOQLinkedToParent"))
            Dim taskT As Boolean = MyReader.GetBoolean(MyReader.GetOrdinal("BOQIsAMinute"))

            DispOrder = BoQpostoscreen + 1
            MyReader.Close()

            Dim MajorPart As String = GetSignificantPart(TaskIndex)

            ' A significant part of 24 characters leaves no room for another 3-digit level.
            If Len(MajorPart) >= 24 Then
                Throw New QDAPIException(ErrorCodes.TaskStructureInvalid)
            End If

            Dim SignificantPart As String = MajorPart

            ' The new index is chosen before the transaction begins; choosing it only reads
            ' existing rows.
            Dim NewChildTaskIndex As String = GetNewBoQHexIndex(SignificantPart)


            If Not TransactionsAreManual Then
                CommitAndStartInternalTransaction("CreateNewSubTask")
            End If

            Dim TheCommand As SQLiteCommand = Nothing
            Try

                TheCommand = GetNewCommand()

                ' This two-step shift makes room for one row. Rows after the parent are raised by
                ' 100000, then every row at or above 100000 is moved back by 100000 minus 1. With
                ' the parent at 5, a row at 6 becomes 100006 and then 7, leaving 6 for the new
                ' child.
                SQLiteExecNonQuery("UPDATE BoQ SET BOQPosOnScreen = BOQPosOnScreen + 100000 WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND BOQPosOnScreen > " & Format(BoQpostoscreen, "0"), TheCommand)
                SQLiteExecNonQuery("UPDATE BoQ SET BOQPosOnScreen = BOQPosOnScreen + 1 - 100000 WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND BOQPosOnScreen >= 100000", TheCommand)

                Dim newIsAnOption As Int32 = 0
                ' A child of an option row gets option state 2, whatever nonzero value the parent
                ' had.
                If IsAnOption <> 0 Then newIsAnOption = 2 Else newIsAnOption = 0

                Threading.Thread.Sleep(1)
                ' A parent linked to itself would make the child link to the parent, so the child
                ' is linked to its own new index instead; any other link is inherited.
                If l = TaskIndex Then
                    l = NewChildTaskIndex
                End If
                Dim istotal As Int32 = If(EditingOptions.GetFlag(clEditingOptions.FL.UseTotalModeByDefaultInWBS), 1, 0)
                If NumberingArray Is Nothing Then

                    ' SQLite generates the guid as 32 hex characters from 16 random bytes. The
                    ' unit has its quotes doubled, and the new row starts as a leaf with quantity
                    ' 1.
                    SQLiteExecNonQuery("INSERT INTO BOQ (BOQGuid, BOQHexIndex, BOQLinkedToParent, BOQPosOnScreen, BOQUnit, BOQQuantity, BOQLabel, BOQIsAMinute, BOQIsAnOption, ProgressStatementItBelongs, BoQDataIsWrong, BoQSellingDataIsWrong, BoQByTotal) " & "VALUES (HEX(RANDOMBLOB(16)),'" & NewChildTaskIndex & "','" & l & "'," & Format(DispOrder, "0") & ", '" & ParUnit.Replace("'", "''") & "', 1, '" & GetNewLabel(parlabel, True, "", Nothing) & "', 1, " & Format(newIsAnOption, "0") & ", " & TheCurrentProgressStatement & ",0,0," & istotal & ")", TheCommand)

                Else

                    SQLiteExecNonQuery("INSERT INTO BoQ (BOQGuid, BOQHexIndex, BOQLinkedToParent, BOQPosOnScreen, BOQUnit, BOQQuantity, BOQLabel, BOQIsAMinute, BOQIsAnOption, ProgressStatementItBelongs, BoQDataIsWrong, BoQSellingDataIsWrong, BoQByTotal) " & "VALUES (HEX(RANDOMBLOB(16)),'" & NewChildTaskIndex & "','" & l & "'," & Format(DispOrder, "0") & ", '" & ParUnit.Replace("'", "''") & "', 1, '" & GetNewLabel(parlabel, True, NewChildTaskIndex, NumberingArray) & "', 1, " & Format(newIsAnOption, "0") & ", " & TheCurrentProgressStatement & ",0,0," & istotal & ")", TheCommand)

                End If


                ' Runs after the insert, so the child row already exists when CopyFromParentBranch
                ' and MoveDownFromBranch receive its index.
                CopyFromParentBranch(NewChildTaskIndex, "", False)

                ' taskT holds the parent's leaf flag, read before any change, since the parent row
                ' is made a branch further down.
                If taskT Then
                    MoveDownFromBranch(TaskIndex, NewChildTaskIndex)
                End If

                ' In a progress statement, the child's minute rows are flagged with DataIsWrong
                ' and SellingDataIsWrong.
                If IsProgressStatement Then
                    SQLiteExecNonQuery("UPDATE Minutes Set DataIsWrong = 1, SellingDataIsWrong = 1 Where ProgressStatementItBelongs = " & ProgressStatement & " AND Taskindex = '" & NewChildTaskIndex & "'", TheCommand)
                End If
                CheckAndCreateDefaultRows(NewChildTaskIndex)
                ' The parent becomes a branch: not a leaf, not by total, and linked to itself with
                ' no link guid; with ForceQtyTo1ForBranches its quantity is also set to 1. This
                ' runs only after the child has been set up from the parent.
                If EditingOptions.GetFlag(clEditingOptions.FL.ForceQtyTo1ForBranches) Then
                    SQLiteExecNonQuery("UPDATE BOQ SET BOQIsAMinute = 0, BOQByTotal = 0, BOQLinkedToParent = BOQHexIndex, BoQLinkedGuid = '', BoQProgressPosOnScreen = 0, BoQQuantity = 1 WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND BOQHexIndex = '" & TaskIndex & "'", TheCommand)
                Else
                    SQLiteExecNonQuery("UPDATE BOQ SET BOQIsAMinute = 0, BOQByTotal = 0, BOQLinkedToParent = BOQHexIndex, BoQLinkedGuid = '', BoQProgressPosOnScreen = 0 WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND BOQHexIndex = '" & TaskIndex & "'", TheCommand)
                End If
                mustrecord = True

                ReturnValue = NewChildTaskIndex
                MustReloadOverheadCosts = True
                RaiseDbaseChangedEvent(WhatIsChanged.TaskData, TaskIndex, 0)
                RaiseDbaseChangedEvent(WhatIsChanged.WBS_Structure, "", 0)

                If AutoNumbering Then
                    ' SignificantPart is the parent's own prefix, so padding it gives the parent's
                    ' index, whose label seeds the renumbering.
                    Dim NumString As String = SignificantPart.PadRight(24, "0"c)
                    TheCommand.CommandText = "Select BOQLabel from BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex = '" & NumString & "'"
                    Dim labelfromDb As String = CStr(TheCommand.ExecuteScalar())
                    RenumberBoq(NumberingArray, labelfromDb, NumString)
                End If

                TheCommand.Dispose()

                If CalledFromAPI Then
                    MustReindex = True
                End If

            Catch ex As Exception
                ' TheCommand is Nothing if GetNewCommand itself failed, hence the check.
                If TheCommand IsNot Nothing Then TheCommand.Dispose()
                If Not TransactionsAreManual Then
                    RollbackInternalTransaction()
                    RollBackInfo = ""
                End If
                Throw New QDAPIException(ErrorCodes.CreatingNewTask, ex)
            End Try

            Return ReturnValue
        End Function

        ''' <summary>
        ''' Copies the template sheet marked CASHDATA in cell IV2 from overhead.xls in the startup
        ''' folder to just after CopyAfter, then makes it visible, protects it and sets its print
        ''' layout. The template must contain such a sheet; otherwise S stays Nothing and S.Protect
        ''' throws.
        ''' </summary>
        Public Function InsertCashDataSheet(CopyAfter As IWorksheet) As IWorksheet
            Dim SourceBook As IWorkbook = GetOverheadWorkbook()
            ' The template is opened as a separate workbook in the current UI culture and takes
            ' the overhead workbook's FullName before its sheet is copied.
            Dim myWorkbook As IWorkbook = Factory.GetWorkbook(CommonUtility.ApplicationStartupPath() + "\overhead.xls", Application.CurrentCulture)
            myWorkbook.FullName = SourceBook.FullName
            Dim S As IWorksheet = Nothing
            For Each TheSheet As IWorksheet In myWorkbook.Worksheets
                Dim cle As String = TheSheet.Cells("IV2").Text
                If cle = "CASHDATA" Then
                    S = DirectCast(TheSheet.CopyAfter(CopyAfter), IWorksheet)
                    S.Visible = SpreadsheetGear.SheetVisibility.Visible
                    Exit For
                End If
            Next
            ' The template is closed once the copy exists in the target workbook.
            myWorkbook.Close()
            S.Protect("")
            With S.PageSetup
                .LeftHeader = ""
                ' The header and footer codes &D and &T print the date and time, and &P and &N the
                ' page number and page count. FitToPagesTall 0 with FitToPagesWide 1 fits the
                ' width to one page and lets the height run over as many pages as needed.
                .CenterHeader = My.Resources.QDVVersion7
                .RightHeader = "&D &T"
                .LeftFooter = ""
                .CenterFooter = String.Format(My.Resources.PageXOfN, "&P", "&N")
                .RightFooter = ""

                .FitToPages = True
                .FitToPagesTall = 0
                .FitToPagesWide = 1
            End With
            Return S
        End Function

    End Class
End Namespace
