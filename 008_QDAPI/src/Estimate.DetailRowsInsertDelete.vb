' Edits the detail rows stored in the Minutes table for one task of the current progress
' statement. It sets format flags inside each row's FreeField text, inserts and deletes ranges of
' rows, clears all rows, and passes single fields through virtual-field and Gantt-key adaptation.
' Insert and delete renumber LineNumber in two steps through a +100000 offset, so moved rows never
' pass through line numbers still held by other rows. When transactions are not manual, they first
' commit and open an internal transaction, and on failure roll it back before wrapping the error
' in a QDAPIException. Successful changes set mustrecord and raise change events for listeners.
Imports System.Data.SQLite
Imports QDAPI.STCCommonFunctions
Imports LorsaTro.Data

Namespace QDAPI
Partial Public Class Estimate

    ''' <summary>
    ''' Writes format flags into fixed character positions of FreeField: 4 is strikeout, 5 italic, 6
    ''' bold, 7 underline and 8 the colour mark. For each flag, 1 writes "X", 0 writes a space and
    ''' any other value leaves the character as it is.
    ''' </summary>
    Public Sub SetAttributesOnRow(TaskIndex As String, FromRow As Integer, ToRow As Integer, Bold As Integer, Italic As Integer, Underlined As Integer, _
                                  Strikeout As Integer, ColorMark As ColorMarking)

        ' The range may be given in either order, so (7, 3) becomes rows 3 to 7 before validation.
        If ToRow < FromRow Then
            Swap(FromRow, ToRow)
        End If

        If FromRow < 1 Or FromRow > 9999 Then
            Throw New QDAPIException(30146, "")
        End If

        If ToRow < 1 Or ToRow > 9999 Then
            Throw New QDAPIException(30146, "")
        End If


        ' RowId is selected so the command builder below can generate the UPDATE used by
        ' LineCommand.Update. TaskIndex is bound as a parameter, while the line numbers are
        ' formatted as plain integers.
        Dim LineCommand As New SQLiteDataAdapter(String.Format("SELECT RowId, FreeField FROM Minutes WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex = @TaskIndex AND LineNumber >= {0} AND LineNumber <= {1}", Format(FromRow, "0"), Format(ToRow, "0")), EstimateConnection)
        LineCommand.SelectCommand.Parameters.AddWithValue("@TaskIndex", TaskIndex)
        Dim LineCommandbuilder As New SQLiteCommandBuilder(LineCommand)
        Dim LineDs As New DataSet
        LineCommand.Fill(LineDs, "Minutes")
        If LineDs.Tables("Minutes").Rows.Count > 0 Then

            Dim MinutesRow As Integer = 0
            Dim SelectedText As String = ""

            For MinutesRow = 0 To LineDs.Tables("Minutes").Rows.Count - 1
                SelectedText = Space(50)
                SelectedText = LineDs.Tables("Minutes").Rows(MinutesRow)("FreeField")
                ' Pads with spaces or truncates to exactly 50 characters so that indexes 4 to 8
                ' always exist. For example, "AB" becomes "AB" followed by 48 spaces.
                SelectedText = Left(SelectedText & Space(50), 50)
                Dim chararray() As Char = SelectedText
                If Strikeout = 1 Then
                    chararray(4) = "X"
                ElseIf Strikeout = 0 Then
                    chararray(4) = " "
                End If
                If Italic = 1 Then
                    chararray(5) = "X"
                ElseIf Italic = 0 Then
                    chararray(5) = " "
                End If
                If Bold = 1 Then
                    chararray(6) = "X"
                ElseIf Bold = 0 Then
                    chararray(6) = " "
                End If
                If Underlined = 1 Then
                    chararray(7) = "X"
                ElseIf Underlined = 0 Then
                    chararray(7) = " "
                End If

                ' DontChange keeps whatever colour character the row already holds.
                If ColorMark <> ColorMarking.DontChange Then
                    chararray(8) = GetColorChar(ColorMark)
                End If

                SelectedText = New String(chararray)

                LineDs.Tables("Minutes").Rows(MinutesRow)("FreeField") = SelectedText

            Next

            ' Writes all changed rows back in one Update call. The dataset and adapter are
            ' disposed whether or not it succeeds.
            Try
                LineCommand.Update(LineDs, "Minutes")
            Catch ex As Exception
                Throw New QDAPIException(30166, ex)
            Finally
                LineDs.Dispose()
                LineCommand.Dispose()
            End Try

        Else
            LineDs.Dispose()
            LineCommand.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Inserts numberofrows empty rows directly after rowtoinsertafter; 0 inserts at the top. In
    ''' KeepWithNextRow and KeepWithRow mode, the new rows take their lock, set depth and
    ''' group-header values from the row that currently follows the insertion point. In Standalone
    ''' mode they all stay 0.
    ''' </summary>
    Public Sub InsertRowsIntoDetail(taskindex As String, rowtoinsertafter As Integer, numberofrows As Integer, _
                                    Optional ByVal InsertRowMode As InsertRowMode = InsertRowMode.KeepWithNextRow, _
                                    Optional ByVal Rowtype As Common.RowType = Common.RowType.Normal)

        Dim FitsToRow As Integer = rowtoinsertafter + numberofrows - 1
        Dim TaskSetDepth As Integer = 0
        Dim RowLocked As Integer = 0
        Dim IsGroupHeader As Integer = 0
        If Len(taskindex) <> 24 Then
            Throw New QDAPIException(30017, "")
        End If
        If numberofrows < 1 Or numberofrows > 10000 Then
            Throw New QDAPIException(30101, "")
        End If
        If rowtoinsertafter < 0 Or rowtoinsertafter > 9998 Then
            Throw New QDAPIException(30046, "")
        End If
        ' The last new row must stay at or below 9998. For example, after=9990 with n=9 gives 9999
        ' and is rejected.
        If rowtoinsertafter + numberofrows >= 9999 Then
            Throw New QDAPIException(30047, "")
        End If
        ' Doubles single quotes because the task index is spliced into SQL literals below.
        Dim SqlTaskIndex As String = Replace(taskindex, "'", "''")
        If Not TransactionsAreManual Then
            CommitAndStartInternalTransaction("InsertRowsIntoDetail")
        End If
        Dim RowToReadFrom As Object = 0

        Select Case InsertRowMode

            Case QDAPI.Estimate.InsertRowMode.KeepWithNextRow
                RowToReadFrom = rowtoinsertafter + 1

            Case QDAPI.Estimate.InsertRowMode.KeepWithRow
                RowToReadFrom = rowtoinsertafter + 1

            Case QDAPI.Estimate.InsertRowMode.Standalone

        End Select

        ' RowToReadFrom stays 0 only in Standalone mode, which skips reading a neighbour.
        If RowToReadFrom > 0 Then
            Dim Dr = GetReader(String.Format("SELECT IsGroupHeader, SetDepth, LockedStatus FROM Minutes WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") &
                " AND Taskindex = '{0}' AND LineNumber = {1}", SqlTaskIndex, RowToReadFrom))
            If Dr.HasRows Then
                Dr.Read()
                Dim MainHeaderRow As Integer = GetMainHeaderRowOfSet(taskindex, RowToReadFrom, 0, 0, -1)
                ' Set depth is copied only when the set's main header lies above the neighbour
                ' row, and a depth of 1 is turned into 0.
                If MainHeaderRow > 0 And MainHeaderRow < RowToReadFrom Then
                    TaskSetDepth = Dr.GetByte(Dr.GetOrdinal("SetDepth"))
                    If TaskSetDepth = 1 Then
                        TaskSetDepth = 0
                    End If
                End If
                RowLocked = CInt(Dr.GetBoolean(Dr.GetOrdinal("LockedStatus")))
                IsGroupHeader = Dr.GetByte(Dr.GetOrdinal("IsGroupHeader"))
                ' A group-header value of 1 is not inherited; other values are copied as they are.
                If IsGroupHeader = 1 Then
                    IsGroupHeader = 0
                End If

            End If
            Dr.Close()
        End If


        Dim command = GetNewCommand()

        Try
            'Shift existing rows down to make room
            SQLiteExecNonQuery("UPDATE Minutes SET LineNumber = LineNumber + 100000 WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") &
            " AND TaskIndex = '" & SqlTaskIndex & "' AND LineNumber >= " & Format(rowtoinsertafter + 1, "0"), command)
            SQLiteExecNonQuery("UPDATE Minutes SET LineNumber = LineNumber + " & Format(numberofrows - 100000, "0") & " WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") &
            " AND TaskIndex = '" & SqlTaskIndex & "' AND LineNumber >= 100000", command)

            If Me.PerformanceList IsNot Nothing Then
                Me.PerformanceList.Add(Format(stopWatch.ElapsedMilliseconds, "00000") & "      After updating Line Numbers")
            End If


            'Now can insert the new rows where needed.
            Dim Rownr As Integer = 0
            ' New rows start with quantity 1 or 0, depending on the common setting.
            Dim DefaultQuantity As Integer = If(MyAPI.CommonSettings.DefaultQtyIs1, 1, 0)
            For Rownr = rowtoinsertafter + 1 To rowtoinsertafter + numberofrows
                ' Each row gets a 32-character hex Guid from 16 random bytes and is flagged
                ' DataIsWrong and SellingDataIsWrong.
                SQLiteExecNonQuery(String.Format("INSERT INTO Minutes (Guid, TaskIndex, LineNumber, DataIsWrong, SellingDataIsWrong, LockedStatus, SetDepth, IsGroupHeader, ProgressStatementItBelongs, RowType, Quantity) VALUES (HEX(RANDOMBLOB(16)),'{0}', {1}, 1, 1, {2}, {3}, {4}, {5}, {6}, {7})",
                        SqlTaskIndex, Rownr, RowLocked, TaskSetDepth, IsGroupHeader, TheCurrentProgressStatement, CInt(Rowtype), DefaultQuantity), command)
            Next

            If Me.PerformanceList IsNot Nothing Then
                Me.PerformanceList.Add(Format(stopWatch.ElapsedMilliseconds, "00000") & "      After real insert in database")
            End If

            mustrecord = True

            RaiseDbaseChangedEvent(WhatIsChanged.RowData, taskindex, 0)


            If Me.PerformanceList IsNot Nothing Then
                Me.PerformanceList.Add(Format(stopWatch.ElapsedMilliseconds, "00000") & "      After notification event")
            End If


            command.Dispose()

        Catch ex As Exception
            ' Rollback happens only for the internal transaction; with manual transactions, the
            ' caller owns recovery.
            If Not TransactionsAreManual Then
                RollbackInternalTransaction()
                RollBackInfo = ""
            End If
            command.Dispose()
            Throw New QDAPIException(30049, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes every detail row of the current progress statement, or, with HexIndex given, only
    ''' rows whose TaskIndex starts with that index's significant part. When RecreateRow0And1 is
    ''' set, default rows are then recreated for every BOQ entry marked as a minute, not only for
    ''' those matching HexIndex.
    ''' </summary>
    Public Sub DeleteAllRowsFromDetail(Optional HexIndex As String = "", Optional ByVal RecreateRow0And1 As Boolean = True)

        Dim TheCommand = GetNewCommand()
        Dim WhereClause As String = "ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0")

        Dim significantpart As String

        If HexIndex <> "" Then

            significantpart = Replace(GetSignificantPart(HexIndex), "'", "''")
            ' A LIKE prefix match, so all task indexes sharing the significant part are removed.
            WhereClause = WhereClause & " AND TaskIndex Like '" & significantpart & "%'"

        End If

        DeleteFromMinutesTables("", "WHERE " & WhereClause, TheCommand)

        'Now recreate rownumbers 0 and 1
        If RecreateRow0And1 Then
            'Catch all Linked Numbers and Recreate 
            TheCommand.CommandText = "Select BOQLinkedToParent From BOQ Where ProgressStatementItBelongs = " & Me.ProgressStatement & " AND BOQIsAMinute = 1"
            ' Reuses the same command object, now holding the BOQ select, to fill the table.
            Dim MyDa As New SQLiteDataAdapter(TheCommand)
            Dim MyTable As New DataTable
            MyDa.Fill(MyTable)
            For Each MyRow As DataRow In MyTable.Rows
                CheckAndCreateDefaultRows(CStr(MyRow(0)))
            Next

            mustrecord = True

            MustReloadOverheadCosts = True

            If GanttFeature <> EGantt.NotInUse Then MustReFreshGantt = True
        End If


        TheCommand.Dispose()

    End Sub

    ''' <summary>
    ''' Deletes numberofrows rows starting at startingrow and closes the gap. For example, start 3
    ''' with n=2 gives EndRow 4; row 5 moves to 100005 and then to 100005 - 100002 = 3.
    ''' </summary>
    Public Sub DeleteRowsFromDetail(taskindex As String, startingrow As Integer, numberofrows As Integer, Optional ByVal ReCalc As Boolean = True)

        Dim EndRow As Integer = startingrow + numberofrows - 1
        If Len(taskindex) <> 24 Then
            Throw New QDAPIException(30017, "")
        End If
        If numberofrows < 1 Or numberofrows > 10000 Then
            Throw New QDAPIException(30101, "")
        End If
        If startingrow < 1 Or startingrow > 9999 Then
            Throw New QDAPIException(30045, "")
        End If
        Dim SqlTaskIndex As String = Replace(taskindex, "'", "''")


        If Not TransactionsAreManual Then
            CommitAndStartInternalTransaction("DeleteRowsFromDetail")
        End If

        Dim command = GetNewCommand()

        Try

            Dim KeyString As String = "ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex = '" & SqlTaskIndex & "' AND LineNumber >= " & Format(startingrow, "0") & " AND LineNumber <= " &
                Format(EndRow, CStr(0))

            ' The rows are flagged as wrong while they still exist, before they are removed.
            SetDataIsWrongFlags(KeyString, True, 1, True, False, New List(Of String))

            Me.DeleteFromMinutesTables("", "WHERE " & KeyString, command)

            CheckAndSetMinutesWorkbookNeedsCalc(taskindex, Nothing)

            SQLiteExecNonQuery("UPDATE Minutes SET LineNumber = LineNumber + 100000 WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") &
                " AND TaskIndex = '" & SqlTaskIndex & "' AND LineNumber > " & Format(EndRow, "0"), command)
            ' Subtracts the offset plus the deleted count in one statement, so every row after the
            ' range moves up by exactly numberofrows.
            SQLiteExecNonQuery("UPDATE Minutes SET LineNumber = LineNumber - " & Format(numberofrows + 100000, "0") & " WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") &
            " AND TaskIndex = '" & SqlTaskIndex & "' AND LineNumber >= 100000", command)


            ' When deletion starts at the first row, default rows are rebuilt for the task.
            If startingrow = 1 Then
                CheckAndCreateDefaultRows(taskindex)
            End If


            ' Quantities are checked only at startingrow, the row that now follows the removed
            ' range.
            CheckAndAdaptQuantities(taskindex, startingrow, startingrow, False)


            RaiseEvent RowsDeletedInMinutes(taskindex, startingrow, numberofrows)
            SetBoQIsWrongFlags(True, taskindex)

            mustrecord = True

            MustReloadOverheadCosts = True

            If GanttFeature <> EGantt.NotInUse Then MustReFreshGantt = True

            RaiseDbaseChangedEvent(WhatIsChanged.RowData, taskindex, 0)

            ' Recalculation needs both the ReCalc argument and the calculation flag.
            If ReCalc Then
                If CalculationFlags.GetFlag(clCalculationFlags.FL.CalculateAfterInsertDeleteRowsInMinutes) Then
                    ComputeTask(taskindex, False, False)
                End If
            End If

            command.Dispose()

        Catch ex As Exception
            If Not TransactionsAreManual Then
                RollbackInternalTransaction()
                RollBackInfo = ""
            End If
            command.Dispose()
            Throw New QDAPIException(30050, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Wraps one column/value pair in a dictionary and runs it through AdaptVirtualFields. The
    ''' adapted value is returned only if exactly one entry remains; otherwise the result is an
    ''' empty string.
    ''' </summary>
    Public Function GetMnemonic(ByVal InputField As String, ByVal ColumnID As String) As String

        Dim attemptedMnemonic As New Dictionary(Of String, Object)
        attemptedMnemonic.Add(ColumnID, InputField)

        AdaptVirtualFields(attemptedMnemonic, "")

        If attemptedMnemonic.Count = 1 Then
            Return CStr(attemptedMnemonic.Values(0))
        Else
            Return ""
        End If


    End Function

    ''' <summary>
    ''' Fills the missing Key of each Gantt image task from the TaskID-to-key map, loading that map
    ''' only on first need. It returns False at the first task whose TaskID has no entry or an empty
    ''' key, and keys already set on earlier tasks stay in place. It returns True when there is no
    ''' TaskInGantt field or the field is not a GanttImage.
    ''' </summary>
    Private Function AdaptGanttImageField(fields As Dictionary(Of String, Object)) As Boolean

        If fields.ContainsKey("TaskInGantt") Then
            Dim GanttField = fields("TaskInGantt")
            If TypeOf GanttField Is GanttImage Then
                For Each ImgTask As GanttImage.GanttImg In GanttField.tasks
                    If ImgTask.Key = "" Then
                        If GanttTaskIds Is Nothing Then GanttTaskIds = GetAllGanttTaskIDs(True)
                        If GanttTaskIds Is Nothing OrElse Not GanttTaskIds.ContainsKey(ImgTask.TaskID) OrElse GanttTaskIds(ImgTask.TaskID) = "" Then
                            Return False
                        Else
                            ImgTask.Key = GanttTaskIds(ImgTask.TaskID)
                        End If
                    End If
                Next
            End If
        End If

        Return True

    End Function

End Class
End Namespace
