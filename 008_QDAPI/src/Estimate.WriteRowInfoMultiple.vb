' Writes one set of field values to many estimate rows at once, using the TaskReferences table as
' the list of target rows. The public method flags a kind and currency recheck if needed, copies
' the fields and loads TaskReferences. It then calls the internal writer, which runs the generated
' update commands in an internal transaction, adds missing detail rows, marks selling and embedded
' spreadsheet data for recalculation and may recalculate at once. Unique fields are then copied to
' other rows that share the same Reference, either by reloading TaskReferences and writing a
' second time or through SynchronizeUniqueFields.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Data.SQLite
Imports ch = ChilkatDotNet4
Imports GBS = GemBox.Spreadsheet
Imports LorsaTro.Common
Imports distr = Dispatcher
Imports Qdv.CommonAPI

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

    Public Function WriteRowInfoMultiple(fields As Dictionary(Of String, Object), taskrefs As TaskReference(), immediateupdate As Boolean, Optional ByRef MustRepaint As Boolean = False, Optional AdaptUniqueFields As Boolean = True) As String


        ' This runs on the caller's dictionary before anything reads it, so the slave-list check
        ' and the unique-field loop both see what it changes.
        AdaptVirtualFields(fields, "")

        ' The flag is only ever set here, never cleared. The loop stops at the first written
        ' column that is a slave column or the parent of one.
        If SlaveLists.Count > 0 AndAlso Not MustCheckKindsAndCurrencies Then
            For Each SlaveC In SlaveLists.Keys
                If fields.ContainsKey(SlaveC) OrElse fields.ContainsKey(SlaveLists(SlaveC).ParentColumnID) Then
                    MustCheckKindsAndCurrencies = True
                    Exit For
                End If
            Next SlaveC
        End If

        stopWatch = System.Diagnostics.Stopwatch.StartNew
        ' The internal writer adds an AlterDate key to the dictionary it receives. Passing a copy
        ' keeps the caller's fields unchanged for the unique-field loop below.
        Dim fieldsbis As New Dictionary(Of String, Object)(fields)
        ' TaskReferences must be filled before the internal writer runs. The count it returns is
        ' the row count that detail-table updates are checked against.
        Dim NrOfEntries As Integer = CreateTaskRefTable(taskrefs)
        Dim res As String = WriteRowInfoMultipleInternal(fieldsbis, immediateupdate, NrOfEntries)


        ' Only fields whose column definition is marked IsUniqueField are written again to sibling
        ' rows.
        If AdaptUniqueFields Then
            fieldsbis.Clear()
            Dim UpdatedTaskRefs As New List(Of TaskReference)
            For Each k In fields.Keys
                If VarColsMinutes.ContainsKey(k) Then
                    If VarColsMinutes(k).IsUniqueField Then
                        fieldsbis.Add(k, fields(k))
                    End If
                End If
            Next

            If fieldsbis.Count > 0 Then
                Using cmd As New SQLiteCommand("", EstimateConnection)
                If EditingOptions.GetFlag(clEditingOptions.FL.SynchronizeUniqueFieldsForAllRows) Then
                    ' This selects rows in the current progress statement whose non-empty
                    ' Reference matches that of a row just written, leaving out the written rows.
                    ' For example, if row A with Reference X was written and row B also has X, row
                    ' B is selected. The other branch also requires SYNCHRONIZEWHENUNIQUE = 1 on
                    ' both the source rows and the target rows.
                    cmd.CommandText = "Select RowID, TaskIndex, LineNumber From Minutes Where ProgressStatementItBelongs = " & ProgressStatement & " AND Reference <> '' AND Reference IN (Select Distinct Reference From Minutes m INNER JOIN TaskReferences t ON m.RowID = t.RowID) AND RowID NOT IN (Select RowID From TaskReferences)"
                Else
                    cmd.CommandText = "Select RowID, TaskIndex, LineNumber From Minutes Where ProgressStatementItBelongs = " & ProgressStatement & " AND Reference <> '' AND Reference IN (Select Distinct Reference From Minutes m INNER JOIN TaskReferences t ON m.RowID = t.RowID Where SYNCHRONIZEWHENUNIQUE = 1) AND SYNCHRONIZEWHENUNIQUE = 1 AND RowID NOT IN (Select RowID From TaskReferences)"
                End If
                Using da As New SQLiteDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                For Each r As DataRow In dt.Rows
                    Dim tr As New TaskReference
                    tr.RowIDInBase = CLng(r(0))
                    tr.Taskindex = CStr(r(1))
                    tr.Linenumber = CInt(r(2))
                    UpdatedTaskRefs.Add(tr)
                Next
                End Using
                End Using

            End If

            ' TaskReferences is replaced by the sibling rows and the fields are written again
            ' without immediate recalculation. The second result is discarded, so the method
            ' returns the first pass's result. MustRepaint is set only on this path.
            If UpdatedTaskRefs.Count > 0 Then
                Dim tr() As TaskReference = UpdatedTaskRefs.ToArray
                NrOfEntries = CreateTaskRefTable(tr)
                WriteRowInfoMultipleInternal(fieldsbis, False, NrOfEntries)
                RaiseDbaseChangedEvent(WhatIsChanged.UndefinedData, "", 0)
                MustRepaint = True
            End If
        Else
            ' Synchronization is handed off in Slave mode for the rows still listed in
            ' TaskReferences.
            SynchronizeUniqueFields("RowID IN (Select RowID From TaskReferences)", "", ESynchroMode.Slave, Nothing)
        End If


        Return res


    End Function


    ''' <summary>
    ''' Applies fields to every row listed in TaskReferences. NrOfEntries is the expected row count.
    ''' Any failure rolls back the internal transaction, unless transactions are manual, and is
    ''' rethrown as QDAPIException 30052.
    ''' </summary>
    Private Function WriteRowInfoMultipleInternal(fields As Dictionary(Of String, Object), immediateupdate As Boolean, NrOfEntries As Integer) As String
        Dim res As String = ""
        Dim fieldsClass As Dictionary(Of String, Object) = fields
        Dim RetMess As String = ""
        Dim MES As String = ""
        Dim AdonnisesOK As String = ""
        Dim GPSAdonnisesOK As String = ""

        Dim cmd As New SQLiteCommand("", EstimateConnection)
        Dim CommandsToExecute As Dictionary(Of SQLiteCommand, String) = Nothing
        Try


            ' With transactions managed internally, a transaction is open before the updates, so
            ' the catch block can undo them with RollbackInternalTransaction.
            If Not TransactionsAreManual Then
                CommitAndStartInternalTransaction("")
                CommitAndStartInternalTransaction("WriteRowInfo")
            End If

            Dim MustChangeSellingData As Boolean = False
            Dim MustChangeSellingDataDetailed As Boolean = False
            ' Stamping AlterDate into the dictionary makes the generated updates include it.
            fieldsClass("AlterDate") = Now

            ' Each command is mapped to a "table|flag" tag. The two selling-data flags come back
            ' by reference.
            CommandsToExecute = GetUpdateCommands(fieldsClass, MustChangeSellingData, MustChangeSellingDataDetailed)
            Dim AdditionalCmdText As String = ""
            For Each ucmd As SQLiteCommand In CommandsToExecute.Keys
                Dim rowsaffected As Integer = ucmd.ExecuteNonQuery()

                Dim tab() As String = CommandsToExecute(ucmd).Split("|")
                Dim dbtable As String = tab(0)
                Dim MustChangeTimeKindID As Integer
                ' A tag with no second part, or with "TRUE", gives 1. Any other second part gives
                ' 0. For example, "DataMinutesWF|FALSE" gives 0 and "DataMinutesWF" gives 1.
                If tab.Count >= 2 AndAlso Not tab(1) = "TRUE" Then
                    MustChangeTimeKindID = 0
                Else
                    MustChangeTimeKindID = 1
                End If

                Dim IsTaskfDataTable As Boolean = MustChangeTimeKindID
                ' For later commands, the Minutes update replaces the expected count with the
                ' number of rows it actually hit.
                If ucmd.CommandText.ToLower.StartsWith("update minutes") Then
                    NrOfEntries = rowsaffected

                ElseIf rowsaffected < NrOfEntries AndAlso IsTaskfDataTable Then
                    ' Fewer rows updated than expected means some target rows have no row yet in
                    ' this detail table. The Insert OR Ignore creates them with the default kind
                    ' (and the master currency for MT), and the update then runs again. For
                    ' example, if 5 rows were expected and 3 were hit, all 5 are inserted, the 3
                    ' existing ones are ignored, and the rerun hits 5.
                    Dim ColDef As ColumnDefiner = Nothing
                    If ucmd.CommandText.ToLower.StartsWith("update dataminutesmt") Then
                        ColDef = VarColsMinutes(dbtable & "_KindID")
                        AdditionalCmdText = "Insert OR Ignore INTO DataMinutesMT (IDInMinutes,SetOfFields,MaterialKindID,CurrencyMT) SELECT RowID , @SetOfFields, @DefaultKindID, @MasterCurrency FROM Taskreferences"
                    ElseIf ucmd.CommandText.ToLower.StartsWith("update dataminuteswf") Then
                        ColDef = VarColsMinutes(dbtable & "_KindID")
                        AdditionalCmdText = "Insert OR Ignore INTO DataMinutesWF (IDInMinutes,SetOfFields,TimeKindID) SELECT RowID , @SetOfFields, @DefaultKindID FROM Taskreferences"
                    ElseIf ucmd.CommandText.ToLower.StartsWith("update dataminutespl") Then
                        ColDef = VarColsMinutes(dbtable & "_KindID")
                        AdditionalCmdText = "Insert OR Ignore INTO DataMinutesPL (IDInMinutes,SetOfFields,PlannerKindID) SELECT RowID , @SetOfFields, @DefaultKindID FROM Taskreferences"
                    ElseIf ucmd.CommandText.ToLower.StartsWith("update dataminutesextended") Then
                        AdditionalCmdText = "Insert OR Ignore INTO DataMinutesExtended (IDInMinutes,ColumnID) SELECT RowID , @SetOfFields FROM Taskreferences"
                    Else
                        ' Commands on other tables get no missing-row handling.
                        Continue For
                    End If

                    If Not AdditionalCmdText = "" Then
                        Using cmd2 As New SQLiteCommand(AdditionalCmdText, EstimateConnection)
                        cmd2.Parameters.AddWithValue("@SetOfFields", dbtable)
                        If ColDef.ColumnId IsNot Nothing Then cmd2.Parameters.AddWithValue("@DefaultKindID", ColDef.DefaultValueTextField)
                        If AdditionalCmdText.Contains("@MasterCurrency") Then cmd2.Parameters.AddWithValue("@MasterCurrency", MasterCurrency)
                        cmd2.ExecuteNonQuery()
                        End Using
                        rowsaffected = ucmd.ExecuteNonQuery()
                    End If
                End If
            Next

            ' MustChangeSellingData takes precedence and also sets DataIsWrong. The detailed flag
            ' sets only SellingDataIsWrong. Both apply to the LineNumber 0 row of each task that
            ' has a row in TaskReferences.
            If MustChangeSellingData Or MustChangeSellingDataDetailed Then
                If MustChangeSellingData Then
                    SQLiteExecNonQuery("UPDATE Minutes SET SellingDataIsWrong = 1, DataIsWrong = 1 WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex IN (SELECT DISTINCT TaskIndex FROM Taskreferences) AND LineNumber = 0", cmd)

                ElseIf MustChangeSellingDataDetailed Then
                    SQLiteExecNonQuery("UPDATE Minutes SET SellingDataIsWrong = 1 WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex IN (SELECT DISTINCT TaskIndex FROM Taskreferences) AND LineNumber = 0", cmd)
                End If

            End If

            ' Embedded spreadsheets are flagged for recalculation on the written rows and on their
            ' tasks' LineNumber 0 rows, but only where EmbeddedExcel is not null.
            cmd.CommandText = "Update Minutes Set EmbeddedExcelNeedsCalc = 1 Where RowID IN (Select RowID From TaskReferences) AND NOT EmbeddedExcel IS NULL"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "Update Minutes Set EmbeddedExcelNeedsCalc = 1 WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex IN (SELECT DISTINCT TaskIndex FROM Taskreferences) AND LineNumber = 0 AND NOT EmbeddedExcel IS NULL"
            cmd.ExecuteNonQuery()

            SetBoQIsWrongFlags()

            Try
                If immediateupdate Then
                    ' Calculation modes 0 to 2 recalculate costs only, mode 3 recalculates
                    ' everything, and any other mode skips recalculation.
                    Select Case Me.CalculationMode
                        Case 0 To 2
                            Me.CalcRowsWithSpreadsheet("", 0, CalcMode.Costs, False, 0, 0, False, False, 0, False)
                        Case 3
                            Me.CalcRowsWithSpreadsheet("", 0, CalcMode.All, False, 0, 0, False, False, 0, False)
                        Case Else
                    End Select
                End If

            Catch exc As QDAPIException
                Throw exc

            End Try

            ' Non-empty messages are joined with line breaks, and empty parts add no separator.
            MES = RetMess
            If Not AdonnisesOK = "" Then
                If Not MES = "" Then
                    MES &= vbCrLf & AdonnisesOK
                Else
                    MES = AdonnisesOK
                End If
            End If
            If Not GPSAdonnisesOK = "" Then
                If Not MES = "" Then
                    MES &= vbCrLf & GPSAdonnisesOK
                Else
                    MES = GPSAdonnisesOK
                End If
            End If
            res = MES

            ' mustrecord is set only after every step above has succeeded.
            mustrecord = True

        Catch exc As Exception
            ' RollBackInfo is cleared together with the rollback.
            If Not TransactionsAreManual Then
                RollbackInternalTransaction()
                RollBackInfo = ""
            End If
            res = ""
            cmd.Dispose()
            Throw New QDAPIException(30052, exc)
        Finally
            ' The generated commands are disposed on both the success path and the failure path.
            If CommandsToExecute IsNot Nothing Then
                For Each ucmd As SQLiteCommand In CommandsToExecute.Keys
                    ucmd.Dispose()
                Next
            End If
        End Try
        cmd.Dispose()

        ' The change event is raised only after success, because the catch block always throws.
        RaiseDbaseChangedEvent(WhatIsChanged.UndefinedData, "", 0)

        Return res

    End Function



End Class
End Namespace
