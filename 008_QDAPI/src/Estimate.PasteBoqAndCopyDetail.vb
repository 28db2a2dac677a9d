Imports System.Data.SQLite
Imports LorsaTro.Data
Imports LorsaTro.Common

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

    ''' <summary>
    ''' Pastes from BufferId to a certain point in the Boq
    ''' </summary>
    ''' <param name="taskindex">the index of the tas under which to past the contents of the buffer or "001000000000000000000000" if paste as main activity</param>
    ''' <param name="pasteassubtask">if true paste as subtask, if false paste after task</param>
    ''' <param name="bufferid">BufferId 0 to 99</param>
    ''' <param name="UseUndoRedoBuffer">if true, the paste is performed from an undo redo buffer; else yhe paste is performed from a siurce buffer</param>
    ''' <returns>returns paste information if any; else ""</returns>
    Public Function PasteFromBufferToBoq(taskindex As String, pasteassubtask As Boolean, bufferid As Integer, UseUndoRedoBuffer As Boolean, ByRef IDofFirstNodePasted As String, Full As Boolean, MovedTaskOrBranch As String, KeepLinks As Boolean,
                                         Optional pasteAlsoMissingArticlesToDatabaseOfEstimate As Boolean = False,
                                         Optional ByRef startingRowInBase As Integer = 0,
                                         Optional ByRef nbRowsPastedInBase As Integer = 0) As String
        stopWatch = Stopwatch.StartNew

        Dim sout As String

        'Locate cache from which to paste
        Dim SourceBuffer As String = "SourceBuffer"
        ' The name is used as the database prefix of the tables read by the inserts.
        If UseUndoRedoBuffer Then SourceBuffer = "UndoRedoBuffer"

        Dim TheLine As Integer = 0 'if after the body end of wbs
        Dim TheOption As Integer = 0

        ' Buffer rows carry an X and two digits in front of their index, and SUBSTR(..., 4, ...)
        ' below drops exactly those three characters, so the id must fit in two digits.
        If bufferid < 0 Or bufferid > 99 Then sout = "" : Throw New QDAPIException(30091, "")
        ' The task index is concatenated into SQL literals, so a quote is rejected.
        If InStr(taskindex, "'") > 0 Then sout = "" : Throw New QDAPIException(30089, "")

        Dim PasteAsFirstMainActivity As Boolean = False
        Dim actualcount As Integer = 0

        ' Pasting as first main activity replaces every row under "001" of the current progress
        ' statement, in BoQ and Minutes, and actualcount stays 0 for the row check.
        If taskindex = "001000000000000000000000" And pasteassubtask = False Then
            Dim ComPaste As SQLiteCommand
            ComPaste = GetNewCommand()
            'Do delete here because we want even the evt subtasks to be deleted
            DeleteFromBoQTables("", "WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex LIKE '001%'", ComPaste)
            DeleteFromMinutesTables("", "WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND TaskIndex LIKE '001%'", ComPaste)
            TheLine = 1
            PasteAsFirstMainActivity = True
            ComPaste.Dispose()
        Else
            Dim DataReader As SQLiteDataReader = GetReader("SELECT BOQHexIndex, BOQPosOnScreen, BOQIsAnOption FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex = '" & taskindex & "'")

            If DataReader.HasRows = False Then
                DataReader.Close() : sout = ""
                Throw New QDAPIException(30089, "")
            End If
            DataReader.Read()
            TheLine = DataReader.GetInt32(DataReader.GetOrdinal("BOQPosOnScreen"))
            TheOption = DataReader.GetByte(DataReader.GetOrdinal("BOQIsAnOption"))
            DataReader.Close()

            actualcount = GetCount("FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement)

            ' The BoQ is capped at 32767 rows. The check is repeated with the pasted row count
            ' added once that count is known.
            If actualcount > 32767 Then
                sout = "" : Throw New QDAPIException(30027, "")
            End If
        End If


        'Verification card
        Dim FirstFreePosOnScreen As Integer = 0
        Dim SignificantInsert As String = ""
        Dim VacantSpace As Integer = 0

        If PasteAsFirstMainActivity Then
            FirstFreePosOnScreen = 1
            SignificantInsert = "001"
        Else

            If pasteassubtask Then
                ' Pasted rows go right below the target row and get a new child index under it.
                FirstFreePosOnScreen = TheLine + 1 'paste at first free place in branch
                SignificantInsert = CommonFunctions.GetSignificantPart(taskindex)
                SignificantInsert = GetNewBoQSignificantPart(SignificantInsert)
            Else
                'paste after the selected node
                Dim ComPaste As SQLiteCommand
                ComPaste = GetNewCommand()
                ' The maximum covers the target and all its descendants, so pasting after a node
                ' lands below its whole branch rather than right under its row.
                ComPaste.CommandText = "SELECT MAX(BOQPosOnScreen) AS MaxPos FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex LIKE '" & CommonFunctions.GetSignificantPart(taskindex) & "%'"
                Dim mx As Integer = ComPaste.ExecuteScalar
                ComPaste.Dispose()
                FirstFreePosOnScreen = mx + 1
                SignificantInsert = CommonFunctions.GetSignificantPart(taskindex)
                ' Dropping the last three characters gives the parent part, so the new index is a
                ' sibling of the target. Example: "001002" becomes "001" and a new child of "001"
                ' is allocated.
                Dim TempFirst As String = Left(SignificantInsert, Len(SignificantInsert) - 3)
                SignificantInsert = GetNewBoQSignificantPart(TempFirst)

            End If

        End If


        ' Indexes are 24 characters long. VacantSpace is what remains for the buffer index once
        ' its prefix is replaced; "001004" leaves 18.
        VacantSpace = 24 - Len(SignificantInsert)

        If VacantSpace < 0 Then
            sout = "" : Throw New QDAPIException(30021, "")
        End If

        Dim ComPaste1 As SQLiteCommand
        ComPaste1 = GetNewCommand()


        ' Rows still tagged X, positioned above 100000 or held in progress statement 255 are the
        ' staging states this method uses; they are removed so they are not mixed into this paste.
        DeleteFromBoQTables("", "WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex LIKE 'X%'", ComPaste1)
        DeleteFromBoQTables("", "WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQPosOnScreen > 100000", ComPaste1)
        DeleteFromMinutesTables("", "WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex LIKE 'X%' OR TaskIndex LIKE 'BUFFERID-%' OR ProgressStatementItBelongs = 255", ComPaste1)
        If TransactionsAreManual = False Then CommitAndStartInternalTransaction("PasteFromBufferToBoq")
        Try
            If pasteassubtask Then
                DeleteFromMinutesTables("", "WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex = '" & taskindex & "'", ComPaste1)
            End If


            ' Rows copied in with progress statement 255 are moved to the current statement right
            ' after, since the later steps filter on the current statement.
            InsertIntoBoQTables(SourceBuffer, "", "WHERE BOQHexIndex LIKE '" & "X" & Format(bufferid, "00") & "%'", ComPaste1, Full)
            SQLiteExecNonQuery("UPDATE BoQ SET ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " WHERE ProgressStatementItBelongs = 255", ComPaste1)
            InsertIntoMinutesTables(SourceBuffer, "", "WHERE ProgressStatementItBelongs = 255  AND TaskIndex LIKE '" & "X" & Format(bufferid, "00") & "%' AND LENGTH(TaskIndex) > 6", ComPaste1, True, Full)
            SQLiteExecNonQuery("UPDATE Minutes SET ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " WHERE ProgressStatementItBelongs = 255", ComPaste1)


            'Repair an erratic behavior in Aria before version 3.1.05.00
            ' Copies from the undo/redo buffers which were made by QDA 3.01etc, would have rows 001100000000000000000202 that remain with BoQIsAnOption = 2
            ' but the corresponding parent node (here 001100000000000000000201) had its BoQIsAnOption = 0 
            ' In these cases, we need to convert 001100000000000000000202 to a 1 
            ' THis has to be done before the operation UPDATE BoQ Set BOQIsAnOption BOQIsAnOption just below
            ' This should occur only in the undo redo buffers in the database ò of course, for versions earlier than aria ; but it does not harm with later versions
            Dim NewIsAnOption As Integer = -1

            ComPaste1.CommandText = "Update BoQ Set BoQIsAnOption = 1 WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND BOQHexIndex LIKE '" & "X" & Format(bufferid, "00") & "%' AND BOQPosOnScreen = 100000 AND BoQIsAnOption = 2"
            ComPaste1.ExecuteNonQuery()
            ' The target's option flag decides the pasted flag. Under a flag-1 target pasted as
            ' subtask, or next to or under a flag-2 target, the rows get 2. A flag-0 target, or a
            ' flag-1 target pasted after, keeps the buffered flags.
            Select Case TheOption
                Case 1
                    If pasteassubtask Then NewIsAnOption = 2
                Case 2
                    NewIsAnOption = 2
                Case 0

            End Select

            'This handles the case where we paste a node that was or is an option and which is became a subtask -> it should  no longer be an option
            If NewIsAnOption <> -1 Then
                ' Buffer rows are numbered from 100000 up, so subtracting 100000 -
                ' FirstFreePosOnScreen moves them to start at the paste point. Example:
                ' FirstFreePosOnScreen 41 gives a subtraction of 99959, so 100000 becomes 41 and
                ' 100003 becomes 44.
                SQLiteExecNonQuery("UPDATE BoQ Set BOQIsAnOption = " & Format(NewIsAnOption, "0") & ", BOQPosOnScreen = BOQPosOnScreen - " & Format(100000 - FirstFreePosOnScreen, "0") & " WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " And BOQHexIndex Like '" & "X" & Format(bufferid, "00") & "%'", ComPaste1)
            Else
                SQLiteExecNonQuery("UPDATE BoQ SET BOQPosOnScreen = BOQPosOnScreen - " & Format(100000 - FirstFreePosOnScreen, "0") & " WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND BOQHexIndex LIKE '" & "X" & Format(bufferid, "00") & "%'", ComPaste1)
            End If

        Catch ex As Exception
            If TransactionsAreManual = False Then
                RollbackInternalTransaction()
                RollBackInfo = ""
            End If
            sout = ""
            Throw New QDAPIException(30092, ex)
        End Try

        'NOw find out the number of rows in the first node pasted
        'This is not correct if Full = 0 (no minutes pasted), 
        'We just take as a number the total number of rows to paste/pasted
        If Not PasteAsFirstMainActivity Then
            ' Rows are ordered by position, so the first one read is the root of the pasted
            ' branch.
            Dim DataReader1 As SQLiteDataReader = GetReader("SELECT BOQHexIndex, BOQPosOnScreen FROM BoQ WHERE BOQHexIndex LIKE '" & "X" & Format(bufferid, "00") & "%' ORDER BY BOQPosOnScreen, BOQHexIndex")

            If DataReader1.HasRows = False Then
                DataReader1.Close()
                If TransactionsAreManual = False Then RollbackInternalTransaction() : RollBackInfo = ""
                sout = ""
                ComPaste1.Dispose()
                Throw New QDAPIException(30084, "")
            End If

            DataReader1.Read()
            IDofFirstNodePasted = DataReader1.GetString(DataReader1.GetOrdinal("BOQHexIndex"))
            ' Right(..., 21) drops the three-character buffer prefix of a 24-character index, and
            ' Left keeps VacantSpace characters so the result is again 24 long. Example: a
            ' six-character SignificantInsert keeps 18 characters after the prefix.
            IDofFirstNodePasted = SignificantInsert & Left(Right(IDofFirstNodePasted, 21), VacantSpace)

            Dim chind As String
            Do While DataReader1.Read
                chind = CommonFunctions.GetSignificantPart(DataReader1.GetString(DataReader1.GetOrdinal("BOQHexIndex")))
                ' A descendant fits only if its significant part, less the three-character prefix,
                ' plus SignificantInsert stays within 24 characters. Otherwise the whole paste is
                ' rolled back.
                If (Len(chind) - 3 + Len(SignificantInsert)) > 24 Then
                    DataReader1.Close()
                    If TransactionsAreManual = False Then RollbackInternalTransaction() : RollBackInfo = ""
                    sout = ""
                    ComPaste1.Dispose()
                    Throw New QDAPIException(30021, "")
                End If
            Loop
            DataReader1.Close()
        Else
            IDofFirstNodePasted = "001000000000000000000000"
        End If

        Dim PasteCount As Integer = GetCount("FROM BoQ WHERE BOQHexIndex LIKE '" & "X" & Format(bufferid, "00") & "%'")
        If actualcount + PasteCount > 32767 Then
            If TransactionsAreManual = False Then
                RollbackInternalTransaction()
                RollBackInfo = ""
            End If
            sout = ""
            ComPaste1.Dispose()
            Throw New QDAPIException(30027, "")
        End If

        Try

            'Paste the eventuals main activity first
            'Free space for insertion in Boq
            Dim LinkInfo As String = ""

            Dim Inserted As Integer

            'Create free space in BoQ
            Inserted = SQLiteExecNonQuery("UPDATE BoQ SET BOQPosOnScreen = BOQPosOnScreen + " & Format(PasteCount + 100000, "") & " WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQPosOnScreen >= " & Format(FirstFreePosOnScreen, "0") & " AND BOQHexIndex NOT LIKE 'X" & Format(bufferid, "00") & "%'", ComPaste1)


            '1/'Change the hexindices
            '2/'For links, link to parent must change
            'Change hexindices and linktoparents for those coming from buffers (not the other ones)

            '3/ All the branches of the tasks mived will become detached

            Inserted = SQLiteExecNonQuery("UPDATE BoQ SET BOQHexIndex = '" & SignificantInsert & "' || SUBSTR(BOQHexIndex, 4, " & Format(VacantSpace, "0") & "), " &
                                                                            "BOQLinkedToParent = '" & SignificantInsert & "' || SUBSTR(BOQHexIndex, 4, " & Format(VacantSpace, "0") & ") " &
                                                                            " WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQhexIndex LIKE 'X" & Format(bufferid, "00") & "%' AND BOQLinkedToParent = ''", ComPaste1)

            Inserted = SQLiteExecNonQuery("UPDATE BoQ SET BOQHexIndex = '" & SignificantInsert & "' || SUBSTR(BOQHexIndex, 4, " & Format(VacantSpace, "0") & "), " &
                                                                            "BOQLinkedToParent = '" & SignificantInsert & "' || SUBSTR(BOQLinkedToParent, 4, " & Format(VacantSpace, "0") & ") " &
                                                                            "WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQhexIndex LIKE 'X" & Format(bufferid, "00") & "%' AND BOQLinkedToParent LIKE 'X" & Format(bufferid, "00") & "%'", ComPaste1)
            'Linked to a task not in this branch
            'should occur only if  MovedTaskOrBranch=<OPERATION>LINKTASK</OPERATION> 
            'Or if it has been chosen not to follow the link
            Inserted = SQLiteExecNonQuery("UPDATE BoQ SET BOQHexIndex = '" & SignificantInsert & "' || SUBSTR(BOQHexIndex, 4, " & Format(VacantSpace, "0") & "), " &
                                                                                "BoQLinkedToParent = 'X' " &
                                                                                "WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQhexIndex LIKE 'X" & Format(bufferid, "00") & "%' AND BOQLinkedToParent <> ''", ComPaste1)

            ' Inserted now counts only the rows marked 'X' above, whose link pointed outside the
            ' pasted rows.
            If Inserted > 0 And Full = False Then
                'The paste is made from a buffer or from a new task 
                'If we try to follow the links, some links might become wrong
                If KeepLinks = False Then
                    ' Answering No detaches the outside-linked rows: each one is linked to itself
                    ' and its linked GUID is cleared.
                    If Common.MsgBox("There are " & Inserted & " linked child tasks. Do you want to try keeping the links if they are valid?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, My.Resources.Question, MsgBoxResult.Yes) = MsgBoxResult.No Then
                        Inserted = SQLiteExecNonQuery("UPDATE BoQ SET BOQLinkedToParent = BOQHexIndex, BoQLinkedGuid = '' " &
                                                                            "WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQhexIndex Like '" & SignificantInsert & "%' And BOQLinkedToParent Not Like '" & SignificantInsert & "%'", ComPaste1)

                    End If
                End If
            End If

            If Full = False Or KeepLinks = False Then
                'Only if we do not follow the resize links are the values of BoqPos cleaned  
                Inserted = SQLiteExecNonQuery("UPDATE BoQ SET BoqProgressPosOnscreen = 0 " &
                                                "WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQhexIndex Like '" & SignificantInsert & "%'", ComPaste1)
            End If

            ' The 'X' marker set above is resolved here from the linked GUID, and the GUIDs are
            ' then refilled from the links.
            FillLinkedToParentFromLinkedGuid("AND BOQhexIndex Like '" & SignificantInsert & "%' AND BoQLinkedToParent = 'X'", True)
            FillLinkedGuidFromLinkedToParent("AND BOQhexIndex Like '" & SignificantInsert & "%'")

            LinkInfo = ""

            'Paste the new lines
            SQLiteExecNonQuery("UPDATE Minutes SET SellingDataIsWrong = 1, DataIsWrong = 1, EmbeddedExcelNeedsCalc = CASE WHEN EmbeddedExcel is Null THEN 0 ELSE 1 END, " &
                               "TaskIndex = '" & SignificantInsert & "' || SUBSTR(TaskIndex, 4, " & Format(VacantSpace, "0") & ") " &
                               "WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex LIKE 'X" & Format(bufferid, "00") & "%'", ComPaste1)


            If Not Full Then
                'Check that the inserted tasks have at least 4 rows
                'In this case the CheckAndCreateDefaultRows of GetSupplyTabData is not called bat could leave empty minutes lines before the placejholder ones
                'Also free columns may remain empty sometimes
                ComPaste1.CommandText = "Select BOQLinkedToParent From BOQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQIsAMinute = 1 AND BOQLinkedToParent LIKE '" & SignificantInsert & "%'"
                Dim DatAdapt As SQLiteDataAdapter = New SQLiteDataAdapter(ComPaste1)
                Dim myds As DataTable = New DataTable
                DatAdapt.Fill(myds)
                For Each dr As DataRow In myds.Rows
                    CheckAndCreateDefaultRows(dr(0))
                Next
            End If

            'Undo the displacement needed to make room
            SQLiteExecNonQuery("UPDATE BoQ SET BOQPosOnScreen = BOQPosOnScreen - " & "100000" & " WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQPosOnScreen >= " & "100000", ComPaste1)

            If pasteassubtask Then
                'Change the Qty from 1 for bulks on minutes,  and to set the not minute flag
                If EditingOptions.GetFlag(clEditingOptions.FL.ForceQtyTo1ForBranches) = True Then
                    ' The target now has children, so it stops being a minute and loses its link.
                    SQLiteExecNonQuery("UPDATE BoQ SET BOQIsAMinute = 0, BOQLinkedToParent = BOQHexIndex, BoQLinkedGuid = '', BoQProgressPosOnScreen = 0, BoQQuantity = 1 WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND BOQHexIndex = '" & taskindex & "' AND BoQIsAMinute = 1", ComPaste1)
                Else
                    SQLiteExecNonQuery("UPDATE BoQ SET BOQIsAMinute = 0, BOQLinkedToParent = BOQHexIndex, BoQLinkedGuid = '', BoQProgressPosOnScreen = 0 WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND BOQHexIndex = '" & taskindex & "' AND BoQIsAMinute = 1", ComPaste1)
                End If
            End If

            AdaptGanttConsistencyWithDelete(True, SignificantInsert, 0, 0)

            If Not PasteAsFirstMainActivity Then
                CopyFromParentBranch(IDofFirstNodePasted, "", False) 'When paste in another loc. with no longer children
            End If
            IdentifyTasks()

            SetBoQIsWrongFlags(True, taskindex)

            MustReloadOverheadCosts = True

            'MustReloadOverheadCosts must have been set true even if we changed  one field in one line
            'So that changes in price or qty are reflected in overheadcosts
            If GanttFeature <> EGantt.None Then MustReFreshGantt = True

            If DatabaseOfEstimate Then
                If pasteAlsoMissingArticlesToDatabaseOfEstimate Then
                    If UseUndoRedoBuffer = False Then
                        If bufferid >= 0 And bufferid <= 99 Then
                            ' Companion buffer of articles, numbered 99999 - bufferid as in
                            ' CopyToBufferFromDetail; bufferid 3 gives 99996.
                            Dim cid As Integer = 99999 - bufferid
                            If GetRowCountInBuffer(SourceBuffer, "X" & Format(cid, "00000")) > 0 Then
                                Dim li As List(Of String) = GetReferenceToArticlesInLines(SignificantInsert, -1, -1)
                                If li.Count > 0 Then
                                    ImportReferencesToDatabaseOfTheEstimate(ComPaste1, li, SourceBuffer, cid, False, startingRowInBase, nbRowsPastedInBase, Full, True)
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            mustrecord = True
            sout = LinkInfo
            RaiseDbaseChangedEvent(WhatIsChanged.TaskData, taskindex, 0)
            RaiseDbaseChangedEvent(WhatIsChanged.WBS_Structure, "", 0)

            CleanUp(False)
        Catch ex As Exception
            If TransactionsAreManual = False Then
                RollbackInternalTransaction()
                RollBackInfo = ""
            End If
            sout = ""
            Throw New QDAPIException(30092, ex)
        Finally
            ComPaste1.Dispose()
        End Try

        Return sout


    End Function

    ''' <summary>
    ''' Copies selected minutes to a buffers
    ''' </summary>
    ''' <param name="RowID">RowID of the minute row copied</param>
    ''' <param name="bufferid">Bufferids 0 to 9999</param>
    ''' <param name="UseUndoRedoBuffer">If the rows are copies to the undo redo buffer</param>
    ''' <param name="alsoCopyDbOfEstimateIfNeeded">If the related articles of the database of the estimate are copied too</param>
    ''' <remarks>This is not buffered yet</remarks>
    Public Sub CopyToBufferFromDetail(RowID As Long, bufferid As Integer, UseUndoRedoBuffer As Boolean, alsoCopyDbOfEstimateIfNeeded As Boolean)
        ' Copies the single row with this RowID. If no row matches, nothing happens.
        Dim ComCopyRow As New SQLiteCommand("Select TaskIndex, Linenumber from Minutes Where RowID = " & RowID, EstimateConnection)
        Dim F As SQLiteDataAdapter = New SQLiteDataAdapter(ComCopyRow)
        Dim ds As New DataTable
        F.Fill(ds)
        F.Dispose()
        ComCopyRow.Dispose()
        If ds.Rows.Count = 1 Then
            CopyToBufferFromDetail(CStr(ds.Rows(0)(0)), CInt(ds.Rows(0)(1)), 1, bufferid, UseUndoRedoBuffer, alsoCopyDbOfEstimateIfNeeded)
        End If

    End Sub


    ''' <summary>
    ''' Copies selected minutes to a buffers
    ''' </summary>
    ''' <param name="taskindex">Taskindex (25 positions), the task concerned by the copy</param>
    ''' <param name="startingrow">Starting row</param>
    ''' <param name="numberofrows">Number of rows copied </param>
    ''' <param name="bufferid">Bufferids 0 to 9999</param>
    ''' <param name="UseUndoRedoBuffer">If the rows are copies to the undo redo buffer</param>
    ''' <param name="alsoCopyDbOfEstimateIfNeeded">If the related articles of the database of the estimate are copied too</param>
    ''' <remarks>This is not buffered yet</remarks>
    Public Sub CopyToBufferFromDetail(taskindex As String, startingrow As Integer, numberofrows As Integer, bufferid As Integer, UseUndoRedoBuffer As Boolean, alsoCopyDbOfEstimateIfNeeded As Boolean)
        stopWatch = Stopwatch.StartNew
        ' Last line copied; startingrow 5 and numberofrows 3 give 7. Line numbers stop at 9999.
        Dim linenumber As Integer = startingrow + numberofrows - 1

        If linenumber < startingrow Or startingrow < 1 Or linenumber > 9999 Then
            Throw New QDAPIException(30080, "")
        End If

        If numberofrows < 1 Then
            Throw New QDAPIException(30083, "")
        End If

        'Locate buffer
        If bufferid < 0 Or bufferid > 9999 Then
            Throw New QDAPIException(30090, "")
        End If

        If InStr(taskindex, "'") > 0 Then
            Throw New QDAPIException(30087, "")
        End If

        'Evt not to be copied bufferid for articles not located in budgets
        Dim possiblebufferid As Integer = 99999 - bufferid

        'Locate source buffer
        Dim TheSourceBuffer As String = "SourceBuffer"
        Dim SourceBuffer As String = NameInCache
        If UseUndoRedoBuffer Then TheSourceBuffer = "UndoRedoBuffer"

        Dim ComInsert As SQLiteCommand = GetNewCommand()

        Dim Count As Integer
        Count = GetCount("FROM Minutes WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex = '" & taskindex & "' AND LineNumber = " & Format(startingrow, "0"))
        If Count = 0 Then
            ComInsert.Dispose()
            Throw New QDAPIException(30087, "")
        End If

        Dim CounterForInsert As Integer = 100000 - startingrow + 1
        'Clean the buffers
        DeleteFromMinutesTables(TheSourceBuffer, "WHERE ProgressStatementItBelongs <> 255", ComInsert)
        DeleteFromMinutesTables(TheSourceBuffer, "WHERE ProgressStatementItBelongs = 255 AND TaskIndex = '" & "BUFFERID-" & Format(bufferid, "00000") & "'", ComInsert)
        DeleteFromMinutesTables(TheSourceBuffer, "WHERE ProgressStatementItBelongs = 255 AND TaskIndex = '" & "BUFFERID-" & Format(possiblebufferid, "00000") & "'", ComInsert)
        DeleteFromMinutesTables(TheSourceBuffer, "WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex NOT LIKE 'BUFFERID%' AND TaskIndex NOT LIKE 'X%'", ComInsert)

        'Link with detail, at least partially
        InsertIntoMinutesTables("", TheSourceBuffer,
                               "WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex = '" & taskindex & "' AND LineNumber >= " & Format(startingrow, "0") & " AND LineNumber <= " & Format(linenumber, "0"), ComInsert, True, True)

        'Fill the buffer with missing lines (including flying ones)

        'Copy all flying minutes, only if they are before or in the branch (to avoid that they are counted twice if they are located after the branch)
        'Modify and adapt the line numbers and taskindex of the buffer
        'Restore the Progressstatement identifier
        SQLiteExecNonQuery("UPDATE " & TheSourceBuffer & ".Minutes SET ProgressStatementItBelongs = 255 WHERE ProgressStatementItBelongs <> 255", ComInsert)
        SQLiteExecNonQuery("UPDATE " & TheSourceBuffer & ".Minutes SET TaskIndex = '" & "BUFFERID-" & Format(bufferid, "00000") & "', LineNumber = LineNumber + " & Format(CounterForInsert, "0") & " WHERE ProgressStatementItBelongs = 255 AND TaskIndex = '" & taskindex & "'", ComInsert)
        If DatabaseOfEstimate Then
            'if we are situated in one level below - DatabaseOfEstimate and if the articles come from BudgetDatabase we add a list of related articles
            'Add links with BOQ of articles imported from DatabaseOfEstimate
            If alsoCopyDbOfEstimateIfNeeded Then
                If UseUndoRedoBuffer = False Then
                    ' Articles are copied only for buffers 0 to 99 and never to the undo redo
                    ' buffer.
                    If bufferid >= 0 And bufferid <= 99 Then
                        Dim ListReferences As List(Of String) = GetReferenceToArticlesInLines(taskindex, startingrow, linenumber)
                        If ListReferences.Count > 0 Then
                            Dim dicInList As Dictionary(Of Integer, infoFromBaseInternalName) = GetAllRowsFromBaseInvolvedInInternalNames(ListReferences, "", "")
                            If IsNothing(dicInList) = False Then
                                If dicInList.Count > 0 Then
                                    Dim query As String = buildQueryForCopyPasteWithTheBase(dicInList)
                                    ' Rows under the fixed task index of 24 Y characters are
                                    ' picked by the line-number clause, then tagged 255, then
                                    ' given the companion buffer id. The last update selects on
                                    ' 255, so this order is needed.
                                    InsertIntoMinutesTables("", TheSourceBuffer, "WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex = '" & "YYYYYYYYYYYYYYYYYYYYYYYY" & "' AND " & query, ComInsert, True, True)
                                    SQLiteExecNonQuery("UPDATE " & TheSourceBuffer & ".Minutes SET ProgressStatementItBelongs = 255 WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex = '" & "YYYYYYYYYYYYYYYYYYYYYYYY" & "'", ComInsert)
                                    SQLiteExecNonQuery("UPDATE " & TheSourceBuffer & ".Minutes SET TaskIndex = '" & "BUFFERID-" & Format(possiblebufferid, "00000") & "' WHERE ProgressStatementItBelongs = 255 AND TaskIndex = '" & "YYYYYYYYYYYYYYYYYYYYYYYY" & "'", ComInsert)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        ComInsert.Dispose()

    End Sub


    ''' <summary>
    ''' Creates a WHERE clause to include missing articles to reinsert just below pasted minutes
    ''' </summary>
    ''' <param name="rowsFromBase">List of mgs of BaseInternalNames</param>
    ''' <returns>The where clause</returns>
    ''' <remarks>Copied from ShowMinutes</remarks>
    Private Function buildQueryForCopyPasteWithTheBase(rowsFromBase As Dictionary(Of Integer, infoFromBaseInternalName)) As String
        ' Line numbers are sorted so consecutive runs can be detected.
        Dim lr As New List(Of Integer)
        For Each r As Integer In rowsFromBase.Keys
            lr.Add(r)
        Next
        lr.Sort()
        Dim sout As String
        Dim chaine As String = ""
        Dim chaine2 As String = ""
        Dim firstelement As Integer = -1
        Dim nbelements As Integer = 0
        Dim previouselement As Integer = -1
        Dim lastelement As Integer = -1
        Dim tempList As New List(Of Integer)
        Dim tempString As String = ""

        ' firstelement holds the previous number seen, previouselement the start of the current
        ' run, and lastelement its end.
        For Each c As Integer In lr
            If firstelement = -1 Then
                firstelement = c
                nbelements = 1
                previouselement = c
                tempList.Add(c)
            Else
                If c = firstelement + 1 Then
                    nbelements += 1
                    lastelement = c
                    tempList.Add(c)
                Else
                    ' A run longer than MaxViews becomes one range clause; shorter runs go into
                    ' the IN list.
                    If nbelements > MaxViews And previouselement > -1 And lastelement > previouselement Then
                        if chaine = "" then
                            chaine += "(LineNumber >= " & previouselement.ToString & " AND LineNumber <= " & lastelement.ToString & ")"
                        Else
                            chaine += " OR (LineNumber >= " & previouselement.ToString & " AND LineNumber <= " & lastelement.ToString & ")"
                        End If
                        tempList.Clear()
                    Else
                        For Each d As Integer In tempList
                            chaine2 += d.ToString & ", "
                        Next
                        tempList.Clear()
                    End If
                    nbelements = 1
                    previouselement = c
                    tempList.Add(c)
                End If
            End If
            firstelement = c
        Next
        ' The last run uses 3 as its threshold instead of MaxViews. Example: 1 to 12 then 20, 21
        ' gives "((LineNumber >= 1 AND LineNumber <= 12) OR LineNumber IN (20, 21))".
        If nbelements > 3 And previouselement > -1 And lastelement > previouselement Then
            if chaine = "" then
                chaine += "(LineNumber >= " & previouselement.ToString & " AND LineNumber <= " & lastelement.ToString & ")"
            Else
                chaine += " OR (LineNumber >= " & previouselement.ToString & " AND LineNumber <= " & lastelement.ToString & ")"
            End If
        Else
            For Each d As Integer In tempList
                chaine2 += d.ToString & ", "
            Next
        End If
        chaine2 = chaine2.Trim
        If chaine2.EndsWith(",") then chaine2 = chaine2.Substring(0, chaine2.Length - 1)
        If chaine2.Trim <> "" then chaine2 = "LineNumber IN (" & chaine2 & ")"
        chaine = chaine.Trim
        If chaine <> "" And chaine2 <> "" Then
            sout = "(" & chaine & " OR " & chaine2 & ")"
        ElseIf chaine <> "" then
            sout = "(" & chaine & ")"
        Else
            ' With no keys this returns "()", so callers pass a non-empty dictionary.
            sout = "(" & chaine2 & ")"
        End If
        Return sout
    End Function

    ''' <summary>
    ''' Deletes the rows in a minute buffer
    ''' </summary>
    ''' <param name="bufferid"> 1 to 9999</param>
    ''' <param name="UseUndoRedoBuffer">Whether the Bufferid is in the undoredo edit buffer or not</param>
    Public Sub DeleteFromDetailBuffer(bufferid As Integer, UseUndoRedoBuffer As Boolean)

        'Locate source buffer
        Dim cachename As String = "SourceBuffer"
        If UseUndoRedoBuffer Then cachename = "UndoRedoBuffer"

        ' Accepts 1 to 9999. The companion rows under 99999 - bufferid are not removed here.
        If bufferid < 1 Or bufferid > 9999 Then Throw New QDAPIException(30090, "")
        Dim ComDelete As SQLiteCommand = GetNewCommand

        Try
            DeleteFromMinutesTables(cachename, "WHERE ProgressStatementItBelongs <> 255", ComDelete)
            DeleteFromMinutesTables(cachename, "WHERE ProgressStatementItBelongs = 255 AND TaskIndex = '" & "BUFFERID-" & Format(bufferid, "00000") & "'", ComDelete)
            DeleteFromMinutesTables(cachename, "WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex NOT LIKE 'BUFFERID%' AND TaskIndex NOT LIKE 'X%'", ComDelete)
        Catch ex As Exception
            Throw New QDAPIException(30079, ex)
        Finally
            ComDelete.Dispose()
        End Try


    End Sub

    ''' <summary>
    ''' Tests whether if the minutes in charge of paste contain references to base or not 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CopyBufferContainsReferencesToBase() As Boolean
        Dim cache As String = "SourceBuffer"
        Dim bufferid As Integer = 0
        ' Looks only at buffer 0 of the source buffer, counting rows with a non-empty article
        ' reference.
        Dim com As New SqliteCommand("Select count(*) FROM " & cache & ".Minutes WHERE ProgressStatementItBelongs = 255 AND TaskIndex = '" & "BUFFERID-" & Format(bufferid, "00000") & "' AND ReferenceToInternalArticle <> ''", EstimateConnection)
        Dim countArticlesInBase As Integer = CInt(com.ExecuteScalar)
        com.Dispose()
        Return (countArticlesInBase > 0)
    End Function

End Class
End Namespace
