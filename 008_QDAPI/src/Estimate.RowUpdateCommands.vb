' Translates a set of changed column values into SQLite write commands. The commands target either
' one row, identified by its RowID, or every row listed in the temporary Taskreferences table.
' Each column is looked up in VarColsMinutes and turned into a SET fragment by GetUpdateString,
' then routed by its source table. Minutes fragments merge into one UPDATE, DataMinutesMT,
' DataMinutesWF and DataMinutesPL fragments into one UPDATE per SetOfFields, and
' DataMinutesExtended and DataMinutesPLDetail columns get a statement each. Both builders also
' raise the ByRef flags that mark cost and selling data as needing recalculation, and write those
' flags into the Minutes update. The batch builder selects its rows through a subquery on
' Taskreferences, so CreateTaskRefTable must fill that table on the same connection before those
' commands run.
Imports System.Transactions
Imports Qdv.CommonApi
Imports System.Math
Imports DocumentFormat.OpenXml.Drawing.Diagrams
Imports DocumentFormat.OpenXml.Office2013.PowerPoint.Roaming
Imports System.Data.SQLite


Namespace QDAPI
Partial Public Class Estimate

    ''' <summary>
    ''' Builds the write commands for the single row TheRowID and pairs each with a
    ''' WriteCommandInfo: Nothing for the Minutes update, the SetOfFields for MT, WF and PL updates,
    ''' and the ColumnId for detail and extended statements. SetWrong and SetSellingWrong are only
    ''' ever set to True here, never cleared, so a caller can accumulate them across calls.
    ''' currentdepth and MayCalcGroupQuantities are only handed on to GetUpdateString.
    ''' </summary>
    Private Function GetUpdateCommands(Fields As Dictionary(Of String, Object),
                                       FieldsInitial As Dictionary(Of String, Object),
                                       TaskIndex As String, Row As Integer, TheRowID As Integer,
                                       ByRef SetWrong As Boolean, ByRef SetSellingWrong As Boolean,
                                       ByRef currentdepth As Integer, ByRef MayCalcGroupQuantities As Boolean, ForUpdate As Boolean) As Dictionary(Of SQLiteCommand, WriteCommandInfo)
        Dim Updates = New Dictionary(Of SQLiteCommand, WriteCommandInfo)
        ' Minutes fragments from every column are accumulated here as ", fragment" pieces and
        ' become a single UPDATE after the loop.
        Dim UpdCmdMinutes = New SQLiteCommand("", EstimateConnection)
        ' One command per SetOfFields for each data table; the SortedList makes each table's
        ' commands get added to Updates in ascending SetOfFields order.
        Dim UpdCmdMT = New SortedList(Of String, SQLiteCommand)
        Dim UpdCmdWf = New SortedList(Of String, SQLiteCommand)
        Dim UpdCmdPl = New SortedList(Of String, SQLiteCommand)
        Dim ColDef As ColumnDefiner
        Dim NewUpdate As String
        Dim colname As String
        ' The keys are copied to an array first, so the loop enumerates a snapshot and any change
        ' to Fields during the loop cannot break the enumeration.
        Dim Fieldnames = New String(Fields.Count - 1) {}
        Fields.Keys.CopyTo(Fieldnames, 0)
        For Each colname In Fieldnames
            ' TaskInGantt produces no SQL here; it only raises the recalculation flags when the
            ' cost or selling row queries depend on it.
            If colname = "TaskInGantt" Then
                If RowQueriesForCosts.FieldsNeedCalcul.ContainsKey(colname) OrElse RowQueriesForCosts.SpecialRefs.ContainsKey(colname) OrElse colname = "ReferenceToInternalArticle" Then
                    SetWrong = True
                End If
                If RowQueriesForSellingPrices.FieldsNeedCalcul.ContainsKey(colname) OrElse RowQueriesForSellingPrices.SpecialRefs.ContainsKey(colname) OrElse colname = "ReferenceToInternalArticle" Then
                    SetSellingWrong = True
                End If
            Else
                ColDef = VarColsMinutes.Item(colname)
                ' RowID is the key of the row itself and is never written.
                If ColDef.ColumnId <> "RowID" Then
                    ' TheKey is the detail position passed to GetUpdateString; -1 means no
                    ' position, which is what every pass uses unless a detail-planner column
                    ' carries positions.
                    Dim TheKey As Integer = -1
                    Dim keyPos As Integer = -1
                    Dim positionsInInitial As Dictionary(Of Integer, Object) = Nothing
                    Dim foundNext As Boolean
                    If ColDef.FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail Then
                        ' A detail-planner value is treated as a map of position to value only
                        ' when it really is a Dictionary(Of Integer, Object). OrElse
                        ' short-circuits, so the numeric comparison never sees a dictionary, and
                        ' any other value leaves positionsInInitial as Nothing.
                        If TypeOf Fields.Item(colname) Is Dictionary(Of Integer, Object) OrElse Not Fields.Item(colname) = 0 Then
                            positionsInInitial = TryCast(Fields.Item(colname), Dictionary(Of Integer, Object))
                        End If
                    End If
                    ' Runs once for ordinary columns; for a detail-planner column with positions
                    ' it repeats once per position. Example: keys 1 and 3 give a pass with TheKey
                    ' 1, then one with 3, and the third pass finds no key above 3 and exits.
                    Do
                        If ColDef.FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail AndAlso positionsInInitial IsNot Nothing Then
                            foundNext = False
                            ' Takes the first key, in the dictionary's enumeration order, that is
                            ' larger than the position handled last. After Exit For, keyPos equals
                            ' TheKey, which the Delete and Update statements below use as
                            ' Position.
                            For Each keyPos In positionsInInitial.Keys
                                If keyPos > TheKey Then
                                    TheKey = keyPos
                                    foundNext = True
                                    Exit For
                                End If
                            Next
                            If Not foundNext Then Exit Do
                        End If
                        ' One column can yield several fragments keyed by column name, and each is
                        ' routed by its own column definition rather than by the definition of
                        ' colname.
                        Dim NewUpdates = GetUpdateString(colname, Fields, FieldsInitial, TaskIndex, Row, SetWrong, SetSellingWrong, currentdepth, MayCalcGroupQuantities, TheKey, ForUpdate)
                        For Each keystring As String In NewUpdates.Keys
                            NewUpdate = NewUpdates.Item(keystring).updQuery
                            Dim param = NewUpdates.Item(keystring).param
                            ' ColDef is reassigned to the returned column, so the Loop While
                            ' condition below tests the definition of the last fragment handled.
                            ColDef = VarColsMinutes.Item(keystring)
                            Select Case ColDef.FromWhichTable
                                Case FromWhichTableEnum.Minutes
                                    UpdCmdMinutes.commandText &= ", " & NewUpdate
                                    If param IsNot Nothing Then UpdCmdMinutes.Parameters.Add(param)
                                Case FromWhichTableEnum.DataMinutesMT
                                    If Not UpdCmdMT.ContainsKey(ColDef.SetOfFields) Then
                                        UpdCmdMT.Add(ColDef.SetOfFields, New SQLiteCommand("", EstimateConnection))
                                    End If
                                    UpdCmdMT.Item(ColDef.SetOfFields).commandText &= ", " & NewUpdate
                                    If param IsNot Nothing Then UpdCmdMT.Item(ColDef.SetOfFields).Parameters.Add(param)
                                Case FromWhichTableEnum.DataMinutesWF
                                    If Not UpdCmdWf.ContainsKey(ColDef.SetOfFields) Then
                                        UpdCmdWf.Add(ColDef.SetOfFields, New SQLiteCommand("", EstimateConnection))
                                    End If
                                    UpdCmdWf.Item(ColDef.SetOfFields).commandText &= ", " & NewUpdate
                                    If param IsNot Nothing Then UpdCmdWf.Item(ColDef.SetOfFields).Parameters.Add(param)
                                Case FromWhichTableEnum.DataMinutesPL
                                    If Not UpdCmdPl.ContainsKey(ColDef.SetOfFields) Then
                                        UpdCmdPl.Add(ColDef.SetOfFields, New SQLiteCommand("", EstimateConnection))
                                    End If
                                    UpdCmdPl.Item(ColDef.SetOfFields).commandText &= ", " & NewUpdate
                                    If param IsNot Nothing Then UpdCmdPl.Item(ColDef.SetOfFields).Parameters.Add(param)
                                    ' Any planner change marks the row's cost data wrong.
                                    SetWrong = True
                                Case FromWhichTableEnum.DataMinutesPLDetail
                                    ' Detail-planner rows are addressed by ColumnID and Position
                                    ' instead of SetOfFields, so each fragment gets its own
                                    ' statement.
                                    Dim updateDetail = New SQLiteCommand("", EstimateConnection)
                                    If NewUpdate = "Delete" Then  'This is not very performant, but Delete of a Detailrow is very rare
                                        If positionsInInitial IsNot Nothing Then
                                            ' With positions, only the detail row at the current
                                            ' position is removed.
                                            updateDetail.commandText = "Delete From DataMinutesPLDetail WHERE IDInMinutes = " & TheRowID & " AND ColumnID = '" & ColDef.ColumnId & "' AND Position = " & keyPos
                                        Else
                                            updateDetail.commandText = "Delete From DataMinutesPLDetail WHERE IDInMinutes = " & TheRowID & " AND ColumnID = '" & ColDef.ColumnId & "'"
                                        End If
                                    ElseIf keyPos = -1 Then
                                        'In this case "Update" draws always a delete for every DetailPlanner column
                                        'Otherwise the numbering of the positions might not fit, if a previous recalculation has deleted some
                                        updateDetail.commandText = "Delete From DataMinutesPLDetail WHERE IDInMinutes = " & TheRowID & " AND ColumnID = '" & ColDef.ColumnId & "'"
                                    Else
                                        ' keyPos is a real position here, so only that detail row
                                        ' receives the fragment.
                                        updateDetail.commandText = "Update DataMinutesPLDetail SET " & NewUpdate & " WHERE IDInMinutes = " & TheRowID & " AND ColumnID = '" & ColDef.ColumnId & "' AND Position = " & keyPos
                                        If param IsNot Nothing Then updateDetail.Parameters.Add(param)
                                    End If
                                    ' The ColumnId identifies the column for the caller; these
                                    ' statements enter Updates during the loop, before the Minutes
                                    ' and data-table commands built below.
                                    Updates.Add(updateDetail, New WriteCommandInfo(TheRowID, ColDef.ColumnId, ""))
                                    SetWrong = True
                                Case FromWhichTableEnum.DataMinutesExtended
                                    Dim updateExt = New SQLiteCommand("", EstimateConnection)
                                    If NewUpdate = "Delete" Then
                                        ' A "Delete" fragment removes this column's extended row
                                        ' instead of updating it.
                                        updateExt.commandText = "Delete From DataMinutesExtended WHERE IDInMinutes = " & TheRowID & " AND ColumnID = '" & ColDef.ColumnId & "'"
                                    Else
                                        updateExt.commandText = "Update DataMinutesExtended SET " & NewUpdate & " WHERE IDInMinutes = " & TheRowID & " AND ColumnID = '" & ColDef.ColumnId & "'"
                                        If param IsNot Nothing Then updateExt.Parameters.Add(param)
                                    End If
                                    Updates.Add(updateExt, New WriteCommandInfo(TheRowID, ColDef.ColumnId, ""))
                            End Select
                        Next keystring
                    Loop While ColDef.FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail AndAlso positionsInInitial IsNot Nothing
                End If
            End If
        Next colname


        ' EmbeddedExcelNeedsCalc is raised only on rows that hold an embedded workbook. SetWrong
        ' already sets SellingDataIsWrong, so the ElseIf adds it alone only when just selling
        ' prices are affected.
        If SetWrong And Row > 0 Then        'in the first row setting this in minutes makes no sense
            UpdCmdMinutes.commandText &= ", DataIsWrong = 1, SellingDataIsWrong = 1, EmbeddedExcelNeedsCalc = CASE WHEN EmbeddedExcel is Null THEN 0 ELSE 1 END"
        ElseIf SetSellingWrong And Row > 0 Then
            UpdCmdMinutes.commandText &= ", SellingDataIsWrong = 1"
        End If
        If UpdCmdMinutes.commandText <> "" Then
            ' Every fragment was appended with a leading ", ", so trimming the first comma turns
            ' ", a = 1, b = 2" into " a = 1, b = 2", ready to follow SET.
            UpdCmdMinutes.commandText = UpdCmdMinutes.commandText.TrimStart(CChar(","))
            UpdCmdMinutes.commandText = "Update Minutes SET " & UpdCmdMinutes.commandText &
                " WHERE RowID = " & TheRowID
            Updates.Add(UpdCmdMinutes, Nothing)
        End If
        ' Each MT, WF and PL update is restricted to this row and its SetOfFields, and is tagged
        ' with that SetOfFields so the caller can tell which set was written.
        For Each cmd As KeyValuePair(Of String, SQLiteCommand) In UpdCmdMT
            cmd.Value.commandText = "Update DataMinutesMT SET " & cmd.Value.commandText.TrimStart(CChar(",")) _
                & " Where IDinMinutes = " & TheRowID & " AND SetOfFields = '" & cmd.Key & "'"
            Updates.Add(cmd.Value, New WriteCommandInfo(TheRowID, "", cmd.Key))
        Next
        For Each cmd As KeyValuePair(Of String, SQLiteCommand) In UpdCmdWf
            cmd.Value.commandText = "Update DataMinutesWF SET " & cmd.Value.commandText.TrimStart(CChar(",")) _
                & " Where IDinMinutes = " & TheRowID & " AND SetOfFields = '" & cmd.Key & "'"
            Updates.Add(cmd.Value, New WriteCommandInfo(TheRowID, "", cmd.Key))
        Next
        For Each cmd As KeyValuePair(Of String, SQLiteCommand) In UpdCmdPl
            cmd.Value.commandText = "Update DataMinutesPL SET " & cmd.Value.commandText.TrimStart(CChar(",")) _
                & " Where IDinMinutes = " & TheRowID & " AND SetOfFields = '" & cmd.Key & "'"
            Updates.Add(cmd.Value, New WriteCommandInfo(TheRowID, "", cmd.Key))
        Next
        Return Updates
    End Function

    ''' <summary>
    ''' Recreates the temporary Taskreferences table that the batch GetUpdateCommands uses to select
    ''' its target rows, and fills it with one entry per distinct RowIDInBase. Returns the number
    ''' inserted: RowIDs 7, 7 and 9 insert 7 (with the first reference's Taskindex and Linenumber),
    ''' then 9, and return 2.
    ''' </summary>
    Public Function CreateTaskRefTable(taskrefs As TaskReference()) As Integer
        ' Dropping first lets the method run repeatedly on the same connection. A TEMP table
        ' exists only for its connection, so the batch commands must also run on
        ' EstimateConnection.
        Dim cmd = New SQLiteCommand("DROP TABLE IF EXISTS Taskreferences", EstimateConnection)
        cmd.ExecuteNonQuery()
        cmd.CommandText = "CREATE TEMP TABLE Taskreferences (RowID INTEGER PRIMARY KEY, TaskIndex Nchar(24) DEFAULT '000000000000000000000000' NOT NULL, LineNumber integer DEFAULT 0 NOT NULL)"
        cmd.ExecuteNonQuery()
        cmd.CommandText = "INSERT INTO Taskreferences (RowID,Taskindex,Linenumber) VALUES (@RowID,@Taskindex, @Linenumber)"
        ' RowID is the table's primary key, so a second insert of the same RowIDInBase would fail;
        ' this list skips duplicates and keeps the first.
        Dim InsertedRowIDs = New List(Of Long)
        ' The command and its three parameters are created once, and only their values change per
        ' row.
        Common.AddParameter2Cmd(cmd, "@RowID", DbType.Int64, 8, 0)
        Common.AddParameter2Cmd(cmd, "@Taskindex", DbType.String, 24, "")
        Common.AddParameter2Cmd(cmd, "@Linenumber", DbType.Int32, 4, 0)
        Dim InsertedCount As Integer = 0
        For Each taskref As TaskReference In taskrefs
            If Not InsertedRowIDs.Contains(taskref.RowIDInBase) Then
                InsertedRowIDs.Add(taskref.RowIDInBase)
                cmd.Parameters("@RowID").Value = taskref.RowIDInBase
                cmd.Parameters("@Taskindex").Value = taskref.Taskindex
                cmd.Parameters("@Linenumber").Value = taskref.Linenumber
                cmd.ExecuteNonQuery()
                InsertedCount += 1
            End If
        Next
        ' The index on TaskIndex and LineNumber is built after all inserts, so the inserts do not
        ' maintain it row by row.
        cmd.CommandText = "CREATE INDEX TaskreferencesIdx ON Taskreferences (TaskIndex, LineNumber)"
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        Return InsertedCount
    End Function

    ''' <summary>
    ''' Batch variant that applies the same Fields values to every row in Taskreferences. Each
    ''' command maps to a string: "" for Minutes, "SetOfFields|TRUE" or "SetOfFields|FALSE" for MT,
    ''' WF and PL, and the ColumnId for extended columns. TRUE means at least one written field of
    ''' that set differs from its default. Unlike the single-row variant, it has no Row check before
    ''' writing the flags and it ignores DataMinutesPLDetail columns.
    ''' </summary>
    Private Function GetUpdateCommands(Fields As Dictionary(Of String, Object),
                                       ByRef SetWrong As Boolean,
                                       ByRef SetSellingWrong As Boolean) As Dictionary(Of SQLiteCommand, String)
        ' Every WHERE below uses this subquery, so CreateTaskRefTable must have filled the temp
        ' table before these commands execute.
        Dim GroupStringSelRowIDs = "SELECT RowID FROM Taskreferences"
        Dim Updates As New Dictionary(Of SQLiteCommand, String)
        ' Extended commands are kept apart so they enter Updates after the Minutes and data-table
        ' commands.
        Dim UpdCmdExt = New Dictionary(Of SQLiteCommand, String)
        Dim UpdCmdMinutes = New SQLiteCommand("", EstimateConnection)
        Dim UpdCmdMT = New SortedList(Of String, SQLiteCommand)
        Dim UpdCmdWf = New SortedList(Of String, SQLiteCommand)
        Dim UpdCmdPl = New SortedList(Of String, SQLiteCommand)
        ' Records, per SetOfFields, whether any written field differs from its default; each entry
        ' starts False when its set is first seen.
        Dim UpdCmdMTpresent = New SortedList(Of String, Boolean)
        Dim UpdCmdWfpresent = New SortedList(Of String, Boolean)
        Dim UpdCmdPLnotempty = New SortedList(Of String, Boolean)
        ' Holds the SetOfFields whose planner data must be recomputed; PlannerDataIsWrong = 1 is
        ' appended only to those PL updates.
        Dim PLNeedsCalc = New List(Of String)
        Dim ColDef As ColumnDefiner
        Dim ThisUpdate As String
        Dim param As SQLiteParameter
        For Each colname As String In Fields.Keys
            ColDef = VarColsMinutes.Item(colname)
            ThisUpdate = ""
            ' This check uses HardColumnName, where the single-row variant compares ColumnId.
            If ColDef.HardColumnName = "RowID" Then
                Continue For
            End If
            param = Nothing
            ' param is reset to Nothing before the call and is added to a command only when
            ' GetUpdateString supplies one; an empty fragment means nothing is written for this
            ' column.
            ThisUpdate = GetUpdateString(colname, Fields, param)
            If ThisUpdate = "" Then Continue For
            Select Case ColDef.FromWhichTable
                Case FromWhichTableEnum.Minutes
                    UpdCmdMinutes.commandText &= ", " & ThisUpdate
                    If param IsNot Nothing Then UpdCmdMinutes.Parameters.Add(param)
                Case FromWhichTableEnum.DataMinutesMT
                    If Not UpdCmdMT.ContainsKey(ColDef.SetOfFields) Then
                        UpdCmdMT.Add(ColDef.SetOfFields, New SQLiteCommand("", EstimateConnection))
                        UpdCmdMTpresent.Add(ColDef.SetOfFields, False)
                    End If
                    UpdCmdMT.Item(ColDef.SetOfFields).commandText &= ", " & ThisUpdate
                    If param IsNot Nothing Then UpdCmdMT.Item(ColDef.SetOfFields).Parameters.Add(param)
                    'for Quantity there must be a record in any case, even if all values are zero
                    Select Case ColDef.FieldFormat
                        ' Example: with a numeric default of 0, writing 0 leaves the set FALSE,
                        ' while writing 2.5 makes it TRUE.
                        Case FieldFormat.Num1, FieldFormat.Num2
                            If Fields.Item(colname) <> ColDef.DefaultValueNumericField Then
                                UpdCmdMTpresent(ColDef.SetOfFields) = True
                            End If
                        Case FieldFormat.Alfa
                            ' MaterialKindID counts as present as soon as it is non-empty,
                            ' whatever its default text.
                            If ColDef.HardColumnName = "MaterialKindID" Then
                                If Fields.Item(colname) <> "" Then
                                    UpdCmdMTpresent.Item(ColDef.SetOfFields) = True
                                End If
                            Else
                                If Fields.Item(colname) <> ColDef.DefaultValueTextField Then
                                    UpdCmdMTpresent.Item(ColDef.SetOfFields) = True
                                End If
                            End If
                        Case Else
                            'nop
                    End Select
                Case FromWhichTableEnum.DataMinutesWF
                    If Not UpdCmdWf.ContainsKey(ColDef.SetOfFields) Then
                        UpdCmdWf.Add(ColDef.SetOfFields, New SQLiteCommand("", EstimateConnection))
                        UpdCmdWfpresent.Add(ColDef.SetOfFields, False)
                    End If
                    UpdCmdWf.Item(ColDef.SetOfFields).commandText &= ", " & ThisUpdate
                    If param IsNot Nothing Then UpdCmdWf.Item(ColDef.SetOfFields).Parameters.Add(param)
                    'for Quantity there must be a record in any case, even if all values are zero
                    Select Case ColDef.FieldFormat
                        Case FieldFormat.Num1, FieldFormat.Num2
                            If Fields.Item(colname) <> ColDef.DefaultValueNumericField Then
                                UpdCmdWfpresent.Item(ColDef.SetOfFields) = True
                            End If
                        Case FieldFormat.Alfa
                            ' TimeKindID follows the same rule within the WF sets.
                            If ColDef.HardColumnName = "TimeKindID" Then
                                If Fields.Item(colname) <> "" Then
                                    UpdCmdWfpresent.Item(ColDef.SetOfFields) = True
                                End If
                            Else
                                If Fields.Item(colname) <> ColDef.DefaultValueTextField Then
                                    UpdCmdWfpresent.Item(ColDef.SetOfFields) = True
                                End If
                            End If
                        Case Else
                            'nop
                    End Select
                Case FromWhichTableEnum.DataMinutesPL
                    If Not UpdCmdPl.ContainsKey(ColDef.SetOfFields) Then
                        UpdCmdPl.Add(ColDef.SetOfFields, New SQLiteCommand("", EstimateConnection))
                        UpdCmdPLnotempty.Add(ColDef.SetOfFields, False)
                    End If
                    UpdCmdPl.Item(ColDef.SetOfFields).commandText &= ", " & ThisUpdate
                    If param IsNot Nothing Then UpdCmdPl.Item(ColDef.SetOfFields).Parameters.Add(param)
                    ' Any planner change marks cost data wrong, as in the single-row variant.
                    SetWrong = True
                    Select Case ColDef.HardColumnName
                        ' These columns always force a planner recalculation; any other planner
                        ' column does so only when the CostAndTimeDetailsForTimeframes flag is
                        ' off.
                        Case "Instruction", "Curve", "Duration", "StartPeriod", "NoEscalation"
                            If Not PLNeedsCalc.Contains(ColDef.SetOfFields) Then PLNeedsCalc.Add(ColDef.SetOfFields)
                        Case Else
                            If Not CalculationFlags.GetFlag(clCalculationFlags.FL.CostAndTimeDetailsForTimeframes) AndAlso Not PLNeedsCalc.Contains(ColDef.SetOfFields) Then
                                PLNeedsCalc.Add(ColDef.SetOfFields)
                            End If
                    End Select
                    'for Quantity there must be a record in any case, even if all values are zero
                    Select Case ColDef.FieldFormat
                        Case FieldFormat.Num1, FieldFormat.Num2
                            If Fields.Item(colname) <> ColDef.DefaultValueNumericField Then
                                UpdCmdPLnotempty.Item(ColDef.SetOfFields) = True
                            End If
                        Case FieldFormat.Alfa
                            If Fields.Item(colname) <> ColDef.DefaultValueTextField Then
                                UpdCmdPLnotempty.Item(ColDef.SetOfFields) = True
                            End If
                        Case Else
                            'nop
                    End Select
                Case FromWhichTableEnum.DataMinutesExtended
                    Dim updateExt = New SQLiteCommand("", EstimateConnection)
                    If ThisUpdate = "Delete" Then
                        updateExt.commandText = "Delete From DataMinutesExtended WHERE IDInMinutes IN (" & GroupStringSelRowIDs & ") AND ColumnID = '" & ColDef.ColumnId & "'"
                    Else
                        updateExt.commandText = "Update DataMinutesExtended SET " & ThisUpdate & " WHERE IDInMinutes IN (" & GroupStringSelRowIDs & ") AND ColumnID = '" & ColDef.ColumnId & "'"
                        updateExt.Parameters.Add(param)
                    End If
                    ' The ColumnId tags the extended command for the caller.
                    UpdCmdExt.Add(updateExt, ColDef.ColumnId)
                Case Else
            End Select

            ' Independently of the routing above, a column raises the flags when the cost or
            ' selling row queries depend on it, or when it is ReferenceToInternalArticle.
            If RowQueriesForCosts.FieldsNeedCalcul.ContainsKey(colname) OrElse RowQueriesForCosts.SpecialRefs.ContainsKey(colname) OrElse colname = "ReferenceToInternalArticle" Then
                SetWrong = True
            End If
            If RowQueriesForSellingPrices.FieldsNeedCalcul.ContainsKey(colname) OrElse RowQueriesForSellingPrices.SpecialRefs.ContainsKey(colname) OrElse colname = "ReferenceToInternalArticle" Then
                SetSellingWrong = True
            End If
            ' Aggregated columns (Sum, the max-value types and NonCollapsed) also mark cost data
            ' wrong.
            Select Case ColDef.SumType
                Case ColumnDefiner.ESumType.Sum, ColumnDefiner.ESumType.Num2maxValue, ColumnDefiner.ESumType.Num1maxValue, ColumnDefiner.ESumType.NonCollapsed
                    SetWrong = True
            End Select
            If colname = "Gantt_SetDuration" Or colname = "Gantt_SetStartDate" Then
                ' The Gantt refresh request is recorded on the instance rather than returned
                ' through a parameter.
                MustReFreshGantt = True
            End If

        Next
        ' With no Row check, the flags are written to every selected row whenever SetWrong or
        ' SetSellingWrong is true.
        If SetWrong Then
            UpdCmdMinutes.commandText = UpdCmdMinutes.commandText &
                ", DataIsWrong = 1, SellingDataIsWrong = 1, EmbeddedExcelNeedsCalc = CASE WHEN EmbeddedExcel is Null THEN 0 ELSE 1 END"
        ElseIf SetSellingWrong Then
            UpdCmdMinutes.commandText &= ", SellingDataIsWrong = 1"
        End If
        If UpdCmdMinutes.commandText <> "" Then
            UpdCmdMinutes.commandText = UpdCmdMinutes.commandText.TrimStart(CChar(","))
            UpdCmdMinutes.commandText = "Update Minutes SET " & UpdCmdMinutes.commandText &
                " WHERE RowID IN (" & GroupStringSelRowIDs & ")"
            Updates.Add(UpdCmdMinutes, "")
        End If
        ' The "SetOfFields|TRUE/FALSE" tag tells the caller, per set, whether any field differed
        ' from its default.
        For Each cmd As KeyValuePair(Of String, SQLiteCommand) In UpdCmdMT
            cmd.Value.commandText = "Update DataMinutesMT SET " & cmd.Value.commandText.TrimStart(CChar(",")) _
                & " Where IDinMinutes IN (" & GroupStringSelRowIDs & ") AND SetOfFields = '" & cmd.Key & "'"
            'No Tracking, because neither setoffields, nor IDinMinutes can be an HardDeFault
            If UpdCmdMTpresent(cmd.Key) Then
                Updates.Add(cmd.Value, cmd.Key & "|TRUE")
            Else
                Updates.Add(cmd.Value, cmd.Key & "|FALSE")
            End If
        Next
        For Each cmd As KeyValuePair(Of String, SQLiteCommand) In UpdCmdWf
            cmd.Value.commandText = "Update DataMinutesWF SET " & cmd.Value.commandText.TrimStart(CChar(",")) _
                & " Where IDinMinutes IN (" & GroupStringSelRowIDs & ") AND SetOfFields = '" & cmd.Key & "'"
            'No Tracking, because neither setoffields, nor IDinMinutes can be an HardDeFault
            If UpdCmdWfpresent(cmd.Key) Then
                Updates.Add(cmd.Value, cmd.Key & "|TRUE")
            Else
                Updates.Add(cmd.Value, cmd.Key & "|FALSE")
            End If
        Next
        For Each cmd As KeyValuePair(Of String, SQLiteCommand) In UpdCmdPl
            Dim setPlannerWrong = ""
            ' Example: a change to Duration in set X puts ", PlannerDataIsWrong = 1" after the
            ' trimmed fragments, so the statement reads "Update DataMinutesPL SET  Duration = ...,
            ' PlannerDataIsWrong = 1 Where ...".
            If PLNeedsCalc.Contains(cmd.Key) Then setPlannerWrong = ", PlannerDataIsWrong = 1"
            cmd.Value.commandText = "Update DataMinutesPL SET " & cmd.Value.commandText.TrimStart(CChar(",")) & setPlannerWrong _
                & " Where IDinMinutes IN (" & GroupStringSelRowIDs & ") AND SetOfFields = '" & cmd.Key & "'"
            'No Tracking, because neither setoffields, nor IDinMinutes can be an HardDeFault
            If UpdCmdPLnotempty(cmd.Key) Then
                Updates.Add(cmd.Value, cmd.Key & "|TRUE")
            Else
                Updates.Add(cmd.Value, cmd.Key & "|FALSE")
            End If
        Next
        ' Extended commands are added last, after Minutes, MT, WF and PL.
        For Each cmd As SQLiteCommand In UpdCmdExt.Keys
            Updates.Add(cmd, UpdCmdExt.Item(cmd))
        Next
        Return Updates
    End Function

End Class
End Namespace
