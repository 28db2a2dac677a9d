' Pastes rows held in a buffer database (SourceBuffer or UndoRedoBuffer) into the Minutes lines of
' one task. Existing lines from the insertion point down are shifted to make room, then the pasted
' range is flagged, synchronized, cleaned and recalculated. Buffer rows are first staged under
' ProgressStatementItBelongs 255 and committed. They are then renumbered in place through a 100000
' offset, so old and new line numbers never collide. ImportReferencesToDatabaseOfTheEstimate can
' append missing base rows from a companion buffer, IdentifyTasks recomputes BOQIsAMinute from the
' BoQ levels, and InsertIntoTempMinutesTables snapshots Minutes rows and their child tables into
' temp tables.
Imports System.Data.SQLite

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable



    ''' <summary>
    ''' Inserts the rows of buffer bufferid at startingrow of taskindex and returns
    ''' changeTheseGantt, which stays empty in this method. Validation failures throw QDAPIException
    ''' with codes 30080, 30087, 30084 or 30088. Failures during the move throw 30086 wrapping the
    ''' cause. Set quantities are adapted after the database work.
    ''' </summary>
    Function PasteFromBufferToDetail(ByVal taskindex As String, ByVal startingrow As Integer, ByVal bufferid As Integer, ByVal UseUndoRedoBuffer As Boolean, ByVal Full As Boolean, ByVal UniqueHandling As UniqueFieldHandling, Optional ByRef NrOfRowsPasted As Integer = 0, Optional ByVal ReCalc As Boolean = True, Optional ByVal DoCleanup As Boolean = True, Optional ByVal pasteAlsoMissingArticlesToDatabaseOfEstimate As Boolean = False, Optional ByRef startingRowInBase As Integer = 0, Optional ByRef nbRowsPastedInBase As Integer = 0) As String

        ' Restarts the shared stopWatch field; its reading is not used further in this method.
        stopWatch = Stopwatch.StartNew()
        ' Doubles single quotes so the task index can sit inside SQL string literals; a Nothing
        ' task index becomes an empty string.
        Dim sqlTaskIndex As String = If(taskindex, "").Replace("'", "''")

        ' Line numbers live in 0..9999, so an insertion point outside that range is rejected
        ' before any query runs.
        If startingrow < 0 Or startingrow > 9999 Then
            PasteFromBufferToDetail = ""
            Throw New QDAPIException(30080, "")
        End If

        ' When throughput or quantity-factor handling is active, the bounds of the set around
        ' startingrow are captured before the paste. They are later widened by nrows to re-adapt
        ' the whole set.
        Dim TopRowInSet As Integer = -1
        Dim BottomRowInSet As Integer = -1
        If mustHandleThroughPut Or mustHandleQuantityFactor Then
            GetTopAndBottomRowsOfSet(taskindex, startingrow, TopRowInSet, BottomRowInSet, -1)
        End If

        ' Name of the attached database that holds the buffer rows; it prefixes the Minutes table
        ' in the count and copy queries.
        Dim TheBuffer As String = "SourceBuffer"
        If UseUndoRedoBuffer Then TheBuffer = "UndoRedoBuffer"
        Dim nrows As Integer = 0

        If taskindex <> "AAAAAAAAAAAAAAAAAAAAAAAA" Then
            ' it is checked that row startingrow exist
            Dim NbRowsInDetail As Integer = GetCount("FROM Minutes WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex = '" & sqlTaskIndex & "' AND LineNumber = " & Format(startingrow, "0"))
            If NbRowsInDetail = 0 Then
                NbRowsInDetail = GetCount("FROM Minutes WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex = '" & sqlTaskIndex & "' AND LineNumber = " & Format(startingrow - 1, "0"))
            End If

            If NbRowsInDetail = 0 Then
                PasteFromBufferToDetail = ""
                Throw New QDAPIException(30087, "")
            End If
        End If

        ' calculate number of rows in the cut buffer
        nrows = GetCount("FROM " & TheBuffer & ".Minutes WHERE ProgressStatementItBelongs = 255 AND TaskIndex = 'BUFFERID-" & Format(bufferid, "00000") & "'")
        ' Buffer rows sit under progress statement 255 and task index 'BUFFERID-' plus the id
        ' padded to five digits, e.g. bufferid 7 gives 'BUFFERID-00007'. An empty buffer throws
        ' 30084.
        If nrows <= 0 Then
            PasteFromBufferToDetail = ""
            Throw New QDAPIException(30084, "")
        End If


        ' NrOfRowsPasted is set before the overflow check, so the caller sees the buffer size even
        ' when 30088 is thrown.
        NrOfRowsPasted = nrows

        ' The last pasted line, startingrow + nrows - 1, must not pass 9999. For example,
        ' startingrow 9995 with 6 rows reaches 10000 and is rejected.
        If startingrow + (nrows - 1) > 9999 Then
            PasteFromBufferToDetail = ""
            Throw New QDAPIException(30088, "")
        End If

        If startingrow > 1 Then
            Dim mywhereClause As String = String.Format("ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex = '{0}' AND LineNumber = {1}", sqlTaskIndex, Format(startingrow - 1, "0"))
            SetDataIsWrongFlags(mywhereClause, True, 1, False, True, Nothing)
        End If


        ' A single command serves both Try blocks. It is disposed in the first Catch, or in the
        ' Finally of the second block.
        Dim cmd As SQLiteCommand = GetNewCommand()
        ' Leftovers of an earlier failed paste are purged first: lines at or above 100000,
        ' X-prefixed and BUFFERID- task indexes, and every staging row under progress statement
        ' 255 in the main database.
        Try

        'make sure that there is no previously failed previous insertion
        DeleteFromMinutesTables("", "WHERE LineNumber >=  100000 OR TaskIndex LIKE 'X%' OR TaskIndex LIKE 'BUFFERID-%'", cmd)
        ' make sure that the target rows are cleared
        DeleteFromMinutesTables("", "WHERE ProgressStatementItBelongs = 255", cmd)

        ' Gantt child rows are copied unless the target is the all-Y task index and GanttFeature
        ' is not MinutesNoHost.
        Dim AlsoGantt As Boolean = True
        If taskindex = "YYYYYYYYYYYYYYYYYYYYYYYY" AndAlso GanttFeature <> EGantt.MinutesNoHost Then
            AlsoGantt = False
        End If
        ' Only buffer rows numbered 100000 and up are copied. They arrive in the main Minutes
        ' still tagged with progress statement 255 and the BUFFERID task index.
        InsertIntoMinutesTables(TheBuffer, "", "WHERE ProgressStatementItBelongs = 255 AND TaskIndex = 'BUFFERID-" & Format(bufferid, "00000") & "' AND LineNumber >= 100000", cmd, AlsoGantt, Full)

        ' Unless the caller manages transactions, the cleanup and staging are committed and a
        ' fresh internal transaction is opened. A rollback in the next block therefore returns to
        ' this staged state.
        If Not TransactionsAreManual Then CommitAndStartInternalTransaction("PasteFromBufferToDetail")
        Catch
            ' A failure while staging disposes the command and rethrows the original exception
            ' unwrapped.
            cmd.Dispose()
            Throw
        End Try
        Try

            ' Staged rows join the current progress statement but keep their BUFFERID task index
            ' and high line numbers, so they cannot clash with the target task yet.
            SQLiteExecNonQuery("UPDATE Minutes SET ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " WHERE ProgressStatementItBelongs = 255", cmd)

            Dim changeTheseGantt As String = ""
            SQLiteExecNonQuery("UPDATE Minutes SET LineNumber = LineNumber + 100000 + " & Format(nrows, "0") & " WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex = '" & sqlTaskIndex & "' AND LineNumber >= " & Format(startingrow, "0"), cmd)
            SQLiteExecNonQuery("UPDATE Minutes SET LineNumber = (LineNumber - 100001) + " & Format(startingrow, "0") & " WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex = 'BUFFERID-" & Format(bufferid, "00000") & "'", cmd)
            ' The pasted rows now take the target task index; their line numbers are already
            ' final.
            SQLiteExecNonQuery("UPDATE Minutes SET TaskIndex = '" & sqlTaskIndex & "' WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex = 'BUFFERID-" & Format(bufferid, "00000") & "'", cmd)
            ' At this point only the shifted original lines are still at or above 100000 within
            ' the task.
            SQLiteExecNonQuery("UPDATE Minutes SET LineNumber = LineNumber - 100000 WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex = '" & sqlTaskIndex & "' AND LineNumber >= 100000", cmd)
            ' For the all-Y task index, every pasted line is stored with IsGroupHeader 0.
            If taskindex = "YYYYYYYYYYYYYYYYYYYYYYYY" Then
                ' it has to be transposed the IsGroupHeader
                SQLiteExecNonQuery("UPDATE Minutes SET IsGroupHeader = 0 WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex = '" & sqlTaskIndex & "' AND LineNumber >= " & Format(startingrow, "0") & " AND LineNumber < " & Format(startingrow + nrows, "0"), cmd)
            End If

            ' For a partial paste, the pasted rows lose their InternalArticleName. For the all-Y
            ' task this happens only where the name now occurs more than once in the task, a count
            ' that includes the pasted rows themselves. Elsewhere every pasted row is cleared.
            If Not Full Then
                If taskindex = "YYYYYYYYYYYYYYYYYYYYYYYY" Then

                    SQLiteExecNonQuery("UPDATE Minutes SET InternalArticleName = '' WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex = '" & sqlTaskIndex & "' AND LineNumber >= " & Format(startingrow, "0") & " AND LineNumber < " & Format(startingrow + nrows, "0") & " AND InternalArticleName IN (Select InternalArticleName From Minutes WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex = '" & sqlTaskIndex & "' Group By InternalArticleName Having Count(*) > 1)", cmd)

                Else
                    SQLiteExecNonQuery("UPDATE Minutes SET InternalArticleName = '' WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex = '" & sqlTaskIndex & "' AND LineNumber >= " & Format(startingrow, "0") & " AND LineNumber < " & Format(startingrow + nrows, "0"), cmd)

                End If
            End If

            ' Gantt consistency is adjusted over the pasted range
            ' startingrow..startingrow+nrows-1, except for the all-A task index.
            If taskindex <> "AAAAAAAAAAAAAAAAAAAAAAAA" Then
                AdaptGanttConsistencyWithDelete(True, taskindex, startingrow, (startingrow + nrows - 1))
            End If

            ' UniqueHandling chooses the synchronization direction for the pasted range; No leaves
            ' unique fields untouched.
            Select Case UniqueHandling
                Case UniqueFieldHandling.NewRowIsSlave
                    SynchronizeUniqueFields(taskindex, startingrow, (startingrow + nrows - 1), ESynchroMode.Slave)
                Case UniqueFieldHandling.NewRowIsMaster
                    SynchronizeUniqueFields(taskindex, startingrow, (startingrow + nrows - 1), ESynchroMode.Master)
                Case UniqueFieldHandling.No
            End Select

            ' The return value is set here, so the later steps do not change it.
            PasteFromBufferToDetail = changeTheseGantt
            ' Becomes True only when base rows were imported. That forces a CleanUp after the
            ' block even when DoCleanup is False.
            Dim cleaningMustBePerformed As Boolean = False
            If taskindex <> "AAAAAAAAAAAAAAAAAAAAAAAA" Then


                Dim theWhereClause1 As String = "ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex = '" & sqlTaskIndex & "' AND LineNumber >= " & Format(startingrow, "0") & " AND LineNumber < " & Format(startingrow + nrows, "0")
                ' The whole pasted range is passed to SetDataIsWrongFlags with options that differ
                ' from those used for the row above.
                SetDataIsWrongFlags(theWhereClause1, True, 1, True, False, Nothing)
                If DatabaseOfEstimate Then

                    ' Base import runs only for estimates with their own database, from
                    ' SourceBuffer, and for bufferid 0..99.
                    If pasteAlsoMissingArticlesToDatabaseOfEstimate AndAlso
                   Not UseUndoRedoBuffer AndAlso
                   bufferid >= 0 AndAlso bufferid <= 99 Then

                        ' The companion buffer id mirrors the paste id from the top, e.g. bufferid
                        ' 3 gives 99996, read as 'BUFFERID-99996'.
                        Dim bufferIdForTheBase As Integer = 99999 - bufferid

                        ' The import goes ahead only when the companion buffer has rows and the
                        ' pasted lines reference at least one article.
                        Dim rowcountInBase As Integer = GetRowCountInBuffer(TheBuffer, "BUFFERID-" & Format(bufferIdForTheBase, "00000"))
                        If rowcountInBase > 0 Then
                            Dim infosFromReferencedRows As List(Of String)
                            infosFromReferencedRows = GetReferenceToArticlesInLines(taskindex, startingrow, startingrow + nrows - 1)
                            If infosFromReferencedRows.Count > 0 Then
                                ImportReferencesToDatabaseOfTheEstimate(cmd, infosFromReferencedRows, TheBuffer, bufferIdForTheBase, False, startingRowInBase, nbRowsPastedInBase, Full, False)
                                cleaningMustBePerformed = True
                            End If
                        End If

                    End If
                End If

                ' With DoCleanup False and no base import, no CleanUp runs in this call.
                If DoCleanup Then CleanUp(False)

                ' Marks the estimate for recording and for reloading overhead costs. The Gantt
                ' view is refreshed only when a Gantt host is in use.
                mustrecord = True
                MustReloadOverheadCosts = True
                If GanttFeature <> EGantt.MinutesNoHost Then MustReFreshGantt = True

                RaiseDbaseChangedEvent(WhatIsChanged.RowData, taskindex, 0)

                ' Recalculation needs both the ReCalc argument and the
                ' CalculateAfterInsertDeleteRowsInMinutes calculation flag.
                If ReCalc AndAlso CalculationFlags.GetFlag(clCalculationFlags.FL.CalculateAfterInsertDeleteRowsInMinutes) Then
                    ComputeTask(taskindex, False, False)
                End If
            End If

            If cleaningMustBePerformed Then CleanUp(False)


        Catch ex As Exception
            ' Internal transactions are rolled back to the committed staging point and
            ' RollBackInfo is cleared. Caller-managed transactions are left untouched.
            If Not TransactionsAreManual Then
                RollbackInternalTransaction()
                RollBackInfo = ""
            End If


            ' make sure that the target rows are cleared
            DeleteFromMinutesTables("", "WHERE LineNumber >=  100000 OR TaskIndex LIKE 'X%' OR TaskIndex LIKE 'BUFFERID-%' OR ProgressStatementItBelongs = 255", cmd)

            PasteFromBufferToDetail = ""
            ' Any failure of the move is wrapped as 30086 with the original exception kept as
            ' inner exception.
            Throw New QDAPIException(30086, ex)
        Finally
            cmd.Dispose()
        End Try

        ' A set found earlier (TopRowInSet > 0) is adapted from its top down to its old bottom
        ' plus nrows; e.g. set 3..8 with 2 pasted rows gives 3..10. Otherwise only the pasted
        ' range is checked.
        If mustHandleThroughPut Or mustHandleQuantityFactor Then
            If TopRowInSet > 0 And BottomRowInSet >= TopRowInSet Then
                AdaptQuantitiesInSets2(taskindex, TopRowInSet, BottomRowInSet + nrows)
            End If

        Else
            CheckAndAdaptQuantities(taskindex, startingrow, startingrow + nrows - 1, False)
        End If

    End Function

    ''' <summary>
    ''' Asks the user whether to copy the base rows that define missing internal articles from the
    ''' companion buffer. Accepted rows are appended after the last populated base row, with blank
    ''' separators after set blocks, and retagged to the all-Y task index. startingRowInBase and
    ''' nbRowsPastedInBase report where the rows went and how many lines were written.
    ''' </summary>
    Private Sub ImportReferencesToDatabaseOfTheEstimate(ByVal Cmd As SQLiteCommand,
                             ByVal referencesToBase As List(Of String),
                             ByVal theBuffer As String,
                             ByVal bufferIDForTheBase As Integer,
                             ByVal AlsoGantt As Boolean,
                             ByRef startingRowInBase As Integer,
                             ByRef nbRowsPastedInBase As Integer,
                             ByVal full As Boolean,
                             ByVal forTheWBS As Boolean)
        Dim internalArticles As New List(Of String)
        ' GetMissingInternalArticles returns the missing names and also receives internalArticles.
        ' That list is later used to split the candidate rows into two groups.
        Dim MissingInternalArticles As List(Of String) = GetMissingInternalArticles(referencesToBase, internalArticles)
        Dim sourceBufferID As String = ""
        ' The source task index is 'BUFFERID-' plus five digits, or 'X' plus five digits when
        ' called for the WBS.
        If Not forTheWBS Then
            sourceBufferID = "BUFFERID-" & Format(bufferIDForTheBase, "00000")
        Else
            sourceBufferID = "X" & Format(bufferIDForTheBase, "00000")

        End If

        'presenter les erreurs
        If MissingInternalArticles.Count > 0 Then
            ' The message lists at most 15 names followed by '...'. The '...' line is added as
            ' soon as the fifteenth name is written, even when exactly 15 are missing.
            Dim TheMissing As String = ""
            Dim CntMax As Integer = 0
            For Each ITems As String In MissingInternalArticles
                TheMissing &= "      " & ITems & vbCrLf
                CntMax += 1
                If CntMax > 14 Then
                    TheMissing &= "      ..." & vbCrLf
                    Exit For
                End If
            Next

            Dim ret As MsgBoxResult
            ' Nothing is imported unless the user answers Yes.
            ret = Common.MsgBox(String.Format(My.Resources.MissingReferencesInDbOfEstimate, vbCrLf, TheMissing), MsgBoxStyle.YesNo + MsgBoxStyle.Question, My.Resources.ImportMissingReferencesFromBuffer, Nothing)

            If ret = MsgBoxResult.Yes Then
                Dim rowsToImportInBase As Dictionary(Of Integer, infoFromBaseInternalName) = GetAllRowsFromBaseInvolvedInInternalNames(MissingInternalArticles, theBuffer, sourceBufferID)

                If Not IsNothing(rowsToImportInBase) AndAlso
               rowsToImportInBase.Count > 0 Then

                    ' Rows are walked in ascending line order. Gaps between line numbers delimit
                    ' blocks.
                    Dim orderedDictionnary As Object = (From pair In rowsToImportInBase Order By pair.Key Select pair)

                    ' Kept rows are split by whether their internal name is in internalArticles.
                    ' reallyAllSetRows keeps every kept row in line order for the renumbering
                    ' pass.
                    Dim keepThisRowInBaseOnlyForAReference As New Dictionary(Of Integer, infoFromBaseInternalName)
                    Dim refInternalNamesinAlsoFromRef As New Dictionary(Of Integer, infoFromBaseInternalName)
                    Dim reallyAllSetRows As New List(Of Integer)
                    Dim BestSetDepth As Integer = 0
                    Dim lastRowInSet As Integer = 0
                    Dim lastinternalRowNumberTreated As Integer = 0
                    Dim rowsWhichAreTopOfSet As New List(Of Integer)

                    For Each It As KeyValuePair(Of Integer, infoFromBaseInternalName) In orderedDictionnary
                        Dim row As Integer = It.Key
                        ' A gap starts a new block and resets BestSetDepth. If the previous row
                        ' had a non-zero set depth, that last row of the previous block is
                        ' recorded so a blank line follows it later.
                        If row > lastinternalRowNumberTreated + 1 Then
                            BestSetDepth = 0
                            If lastRowInSet > 0 Then rowsWhichAreTopOfSet.Add(lastinternalRowNumberTreated)
                            lastRowInSet = 0
                        End If
                        Dim internalName As String = It.Value.internalName
                        Dim SetDepth As Integer = It.Value.setDepth
                        ' lastRowInSet holds the previous row's set depth. Such a row is skipped
                        ' when BestSetDepth > 0 and its depth exceeds BestSetDepth by at most one
                        ' step from the previous row. Example: best 2, previous 2, this 3 is
                        ' skipped; this 4 is kept and BestSetDepth resets to 0.
                        If Not internalArticles.Contains(internalName) Then
                            ' il s'agit d'une ligne présente dans la base seulement pour fournir une prestation qui ne tire pas sur une REF 
                            Dim mustSkipTheRow As Boolean = False
                            If BestSetDepth > 0 Then
                                If SetDepth > BestSetDepth Then
                                    If SetDepth > lastRowInSet + 1 Then
                                        BestSetDepth = 0
                                    Else
                                        mustSkipTheRow = True
                                    End If
                                End If
                            Else
                                BestSetDepth = 0
                            End If
                            If Not mustSkipTheRow Then
                                keepThisRowInBaseOnlyForAReference.Add(It.Key, It.Value)
                                reallyAllSetRows.Add(It.Key)
                            End If
                            lastRowInSet = SetDepth
                        Else
                            'il s'agit d'une ligne qui tire sur un REF ou elle est elle meme une prestation :
                            Dim mustSkipInternalArticleName As Boolean = False
                            ' Same skip rule for rows in internalArticles, but a jump of more than
                            ' one level makes this row's depth the new BestSetDepth. With no
                            ' current best, a depth of 1..8 becomes the best.
                            If BestSetDepth > 0 Then
                                If SetDepth > BestSetDepth Then
                                    If SetDepth > lastRowInSet + 1 Then
                                        BestSetDepth = SetDepth
                                    Else
                                        mustSkipInternalArticleName = True
                                    End If
                                End If
                            Else
                                If SetDepth > 0 AndAlso SetDepth < 9 Then
                                    BestSetDepth = SetDepth
                                Else
                                    BestSetDepth = 0
                                End If
                            End If
                            If Not mustSkipInternalArticleName Then
                                refInternalNamesinAlsoFromRef.Add(It.Key, It.Value)
                                reallyAllSetRows.Add(It.Key)
                            End If
                            lastRowInSet = SetDepth
                        End If
                        lastinternalRowNumberTreated = row
                    Next

                    ' Rows are appended only when the base has a last populated row between -1
                    ' exclusive and 9999 exclusive; the first appended line is that row + 1.
                    Dim lastPopulatedRowInBase As Integer = GetLastPopulatedRowInBase()
                    If lastPopulatedRowInBase > -1 And lastPopulatedRowInBase < 9999 Then
                        startingRowInBase = lastPopulatedRowInBase + 1
                        nbRowsPastedInBase = 0
                        ' Staging leftovers are purged again before the selected base rows are
                        ' copied under progress statement 255.
                        DeleteFromMinutesTables("", "WHERE LineNumber >=  100000 OR TaskIndex LIKE 'X%' OR TaskIndex LIKE 'BUFFERID-%' OR ProgressStatementItBelongs = 255", Cmd)

                        If keepThisRowInBaseOnlyForAReference.Count > 0 Then
                            Dim theWhereClause As String = buildQueryForCopyPasteWithTheBase(keepThisRowInBaseOnlyForAReference)
                            InsertIntoMinutesTables(theBuffer, "", "WHERE ProgressStatementItBelongs = 255 AND TaskIndex = '" & sourceBufferID & "' AND " & theWhereClause, Cmd, AlsoGantt, full)
                        End If


                        If refInternalNamesinAlsoFromRef.Count > 0 Then
                            Dim theWhereClause As String = buildQueryForCopyPasteWithTheBase(refInternalNamesinAlsoFromRef)
                            InsertIntoMinutesTables(theBuffer, "", "WHERE ProgressStatementItBelongs = 255 AND TaskIndex = '" & sourceBufferID & "' AND " & theWhereClause, Cmd, AlsoGantt, full)
                            ' Rows in internalArticles keep their name only as
                            ' ReferenceToInternalArticle; their InternalArticleName is then
                            ' cleared.
                            SQLiteExecNonQuery("UPDATE Minutes SET ReferenceToInternalArticle = InternalArticleName WHERE ProgressStatementItBelongs = 255 AND TaskIndex = '" & sourceBufferID & "' AND " & theWhereClause, Cmd)
                            SQLiteExecNonQuery("UPDATE Minutes SET InternalArticleName = '' WHERE ProgressStatementItBelongs = 255 AND TaskIndex = '" & sourceBufferID & "' AND " & theWhereClause, Cmd)
                        End If

                        For Each eachRow As Integer In reallyAllSetRows
                            SQLiteExecNonQuery("UPDATE Minutes SET ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") &
                               ", LineNumber = " & (lastPopulatedRowInBase + 1).ToString &
                               " WHERE ProgressStatementItBelongs = 255 AND TaskIndex = '" & sourceBufferID & "' AND LineNumber = " & eachRow.ToString, Cmd)
                            lastPopulatedRowInBase += 1
                            nbRowsPastedInBase += 1
                            If lastPopulatedRowInBase >= 9999 Then
                                Exit For
                            End If
                            If rowsWhichAreTopOfSet.Contains(eachRow) Then
                                ' After a recorded block end, an empty line with quantity 0 and
                                ' DataIsWrong 1 is inserted. It counts toward nbRowsPastedInBase
                                ' and the 9999 limit.
                                SQLiteExecNonQuery(String.Format("INSERT INTO Minutes (Guid, TaskIndex, LineNumber, DataIsWrong, SellingDataIsWrong, ProgressStatementItBelongs, ReferenceToInternalArticle, InternalArticleName, Quantity) VALUES (HEX(RANDOMBLOB(16)),'{0}', {1}, 1, 0, {2}, '{3}', '{4}', {5})",
                                  sourceBufferID,
                                  (lastPopulatedRowInBase + 1).ToString,
                                  Format(TheCurrentProgressStatement, "0"),
                                  "",
                                  "",
                                  0), Cmd)
                                lastPopulatedRowInBase += 1
                                nbRowsPastedInBase += 1
                                If lastPopulatedRowInBase >= 9999 Then
                                    Exit For
                                End If
                            End If
                        Next

                        ' Every row still tagged with the source task index, separators included,
                        ' moves to the all-Y task index.
                        SQLiteExecNonQuery("UPDATE Minutes SET TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY'" &
                       " WHERE TaskIndex = '" & sourceBufferID & "'", Cmd)
                        ' The tree is flagged for adaptation only when one is loaded.
                        If Not DbaseTree Is Nothing Then
                            MustAdaptDbaseTree = True
                        End If

                    End If
                End If
            End If
        End If

    End Sub


    ''' <summary>
    ''' Recomputes BOQIsAMinute for the current progress statement's BoQ rows in screen order. The
    ''' last row gets 1. Walking upward, a row followed by a deeper level gets 0 and any other row
    ''' gets 1; e.g. levels 1,2,2 give flags 0,1,1. Changes are written back only when at least one
    ''' flag changed.
    ''' </summary>
    Private Sub IdentifyTasks()
        Dim TempBoQAdapter = New SQLiteDataAdapter("SELECT RowID, BOQHexIndex, BOQIsAMinute FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " ORDER BY BOQPosOnScreen, BOQHexIndex", EstimateConnection)
        ' The command builder supplies the update command used by Update; the SELECT includes
        ' RowID for that.
        Dim TempBoQCommandBuilder As SQLiteCommandBuilder = New SQLiteCommandBuilder(TempBoQAdapter)
        Dim TempBoQDataSet As New DataSet
        TempBoQAdapter.Fill(TempBoQDataSet, "BoQ")
        Dim MaxRow As Integer = TempBoQDataSet.Tables("BoQ").Rows.Count - 1
        Dim CurrentLevel As Integer = 0
        Dim MustUpdate As Boolean = False
        If Not CBool(TempBoQDataSet.Tables("Boq").Rows(MaxRow).Item("BOQIsAMinute")) Then
            TempBoQDataSet.Tables("Boq").Rows(MaxRow).Item("BOQIsAMinute") = 1
            MustUpdate = True
        End If
        CurrentLevel = CommonFunctions.GetLevel(CStr(TempBoQDataSet.Tables("Boq").Rows(MaxRow).Item("BOQHexIndex")))
        Dim i As Integer = 0
        For i = (MaxRow - 1) To 0 Step -1
            Dim datalevel As Integer = CommonFunctions.GetLevel(CStr(TempBoQDataSet.Tables("Boq").Rows(i).Item("BOQHexIndex")))
            If (datalevel < CurrentLevel) Then
                If CBool(TempBoQDataSet.Tables("Boq").Rows(i).Item("BOQIsAMinute")) Then
                    TempBoQDataSet.Tables("Boq").Rows(i).Item("BOQIsAMinute") = 0
                    MustUpdate = True
                End If
            Else
                If Not CBool(TempBoQDataSet.Tables("Boq").Rows(i).Item("BOQIsAMinute")) Then
                    TempBoQDataSet.Tables("Boq").Rows(i).Item("BOQIsAMinute") = 1
                    MustUpdate = True
                End If
            End If
            ' Each row is compared with the level of the row below it, which the previous
            ' iteration stored here.
            CurrentLevel = datalevel
        Next

        If MustUpdate = True Then
            TempBoQAdapter.Update(TempBoQDataSet, "BoQ")
        End If
        TempBoQDataSet.Dispose()
        TempBoQAdapter.Dispose()
    End Sub


    ''' <summary>
    ''' Recreates temp snapshots of the Minutes rows matching Whereclause and of their child rows.
    ''' FromTable names an attached database, and the trailing dot is added here. The same
    ''' Whereclause text is applied both to Minutes alone and to each join with Minutes m, so it
    ''' must be valid in both forms.
    ''' </summary>
    Public Sub InsertIntoTempMinutesTables(ByVal FromTable As String, ByVal Whereclause As String, ByVal cmd As SQLiteCommand, ByVal AlsoGantt As Boolean)
        If FromTable <> "" Then FromTable &= "."

        ' The temp tables are dropped first because CREATE TEMP TABLE fails when a table of that
        ' name already exists.
        SQLiteExecNonQuery("DROP TABLE IF EXISTS TempMinutes", cmd)
        SQLiteExecNonQuery("DROP TABLE IF EXISTS TempMinutesMT ", cmd)
        SQLiteExecNonQuery("DROP TABLE IF EXISTS TempMinutesWF", cmd)
        SQLiteExecNonQuery("DROP TABLE IF EXISTS TempMinutesXT", cmd)
        SQLiteExecNonQuery("DROP TABLE IF EXISTS TempMinutesPL", cmd)
        SQLiteExecNonQuery("DROP TABLE IF EXISTS TempMinutesPD", cmd)
        SQLiteExecNonQuery("DROP TABLE IF EXISTS TempVarsUsage", cmd)
        If AlsoGantt Then SQLiteExecNonQuery("DROP TABLE IF EXISTS TempMinutesGT", cmd)


        SQLiteExecNonQuery("CREATE TEMP TABLE TempMinutes as select * FROM " & FromTable & "Minutes " & Whereclause, cmd)

        'MT
        SQLiteExecNonQuery("CREATE TEMP TABLE TempMinutesMT as select ProgressStatementItBelongs, TaskIndex, LineNumber, a.* FROM " & FromTable & "DataMinutesMT a INNER JOIN " & FromTable & "Minutes m ON a.IDInMinutes = m.RowID " & Whereclause, cmd)
        'WF
        SQLiteExecNonQuery("CREATE TEMP TABLE TempMinutesWF as select ProgressStatementItBelongs, TaskIndex, LineNumber, a.* FROM " & FromTable & "DataMinutesWF a INNER JOIN " & FromTable & "Minutes m ON a.IDInMinutes = m.RowID " & Whereclause, cmd)
        'XT
        SQLiteExecNonQuery("CREATE TEMP TABLE TempMinutesXT as select ProgressStatementItBelongs, TaskIndex, LineNumber, a.* FROM " & FromTable & "DataMinutesExtended a INNER JOIN " & FromTable & "Minutes m ON a.IDInMinutes = m.RowID " & Whereclause, cmd)
        'PL
        SQLiteExecNonQuery("CREATE TEMP TABLE TempMinutesPL as select ProgressStatementItBelongs, TaskIndex, LineNumber, a.* FROM " & FromTable & "DataMinutesPL a INNER JOIN " & FromTable & "Minutes m ON a.IDInMinutes = m.RowID " & Whereclause, cmd)
        'PD
        SQLiteExecNonQuery("CREATE TEMP TABLE TempMinutesPD as select ProgressStatementItBelongs, TaskIndex, LineNumber, a.* FROM " & FromTable & "DataMinutesPLDetail a INNER JOIN " & FromTable & "Minutes m ON a.IDInMinutes = m.RowID " & Whereclause, cmd)
        'VU
        SQLiteExecNonQuery("CREATE TEMP TABLE TempVarsUsage as select ProgressStatementItBelongs, TaskIndex, LineNumber, a.* FROM " & FromTable & "VarsUsage a INNER JOIN " & FromTable & "Minutes m ON a.IDInMinutes = m.RowID " & Whereclause, cmd)
        'GT
        If AlsoGantt Then SQLiteExecNonQuery("CREATE TEMP TABLE TempMinutesGT as select ProgressStatementItBelongs, TaskIndex, LineNumber, a.* FROM " & FromTable & "DataMinutesGantt a INNER JOIN " & FromTable & "Minutes m ON a.IDInMinutes = m.RowID " & Whereclause, cmd)

    End Sub

End Class
End Namespace
