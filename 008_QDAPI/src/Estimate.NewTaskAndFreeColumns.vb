Imports System.Text
Imports System.Data.SQLite
Imports SpreadsheetGear


Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

#Region "API additions to clEstimate"
    Public Function CreateNewTask(TaskIndex As String, CalledFromAPI As Boolean) As String
        Dim result = ""
        ' The index must be exactly 24 characters. The root index is refused because a sibling of
        ' the root level cannot be made from it.
        If Len(TaskIndex) <> 24 Then Throw New QDAPIException(30017, "") 'Length of Index is wrong
        If TaskIndex = "001000000000000000000000" Then
            Throw New QDAPIException(30020, "") 'You can not create task with this index With Function base On index of task at root level of tree. No sense
        End If

        '1. We try to add it to the end.
        '11. We get number of rows in WBS Level. If it is larger than 32767, we cant. such a big wbs level can not be displayed.
        Dim pos As Int32 = 0
        ' This counts every task of the progress statement, not just the level of TaskIndex.
        Dim cntNow = GetCount("FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement)
        If cntNow > 32767 Then Throw New QDAPIException(30027, "") '"Exceeded maximum level size limit, 32767 tasks"

        '2. We need to know label and unit if was TaskIndex.
        Dim rdr As SQLite.SQLiteDataReader
        rdr = GetReader("SELECT BOQPosOnScreen, BOQUnit, BOQLabel, BOQIsAnOption FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex = '" & Replace(TaskIndex, "'", "''") & "'")
        If Not rdr.HasRows Then
            rdr.Close()
            Throw New QDAPIException(30019, "")  '"Task with stated index not found in BOQ"
        End If
        rdr.Read()
        Dim Position As Int32 = 0
        Position = rdr.GetInt32(rdr.GetOrdinal("BOQPosOnScreen"))
        Dim StartingLabel As String = rdr.GetString(rdr.GetOrdinal("BOQLabel"))
        Dim StartingUnit As String = rdr.GetString(rdr.GetOrdinal("BOQUnit"))
        Dim Option_or_Local_Var As Int32 = rdr.GetByte(rdr.GetOrdinal("BOQIsAnOption"))
        rdr.Close()

        '2b. we need to get the position where we will start our insertion of new task. (After last item of the level of the TaskIndex)
        Dim cmd1 = GetNewCommand()
        ' The prefix LIKE matches TaskIndex and its whole subtree, so the new task goes right
        ' after the last row of that subtree. TaskIndex was found above, so MAX is never NULL
        ' here.
        cmd1.CommandText = "SELECT MAX(BOQPosOnScreen) AS MaxPos FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex LIKE '" & Replace(CommonFunctions.GetSignificantPart(TaskIndex), "'", "''") & "%'"
        pos = CInt(cmd1.ExecuteScalar()) + 1
        cmd1.Dispose()

        '3. Find the new index in the same level of TaskIndex.
        Dim test = CommonFunctions.GetSignificantPart(TaskIndex)
        ' Dropping the last three characters of the significant part gives the parent's prefix,
        ' and the new index is made under it as a sibling of TaskIndex. For example, "001002"
        ' becomes "001".
        Dim test2 As String = Left(test, Len(test) - 3)
        ' A parent prefix starting with "000" is replaced by "001" before asking for a new index
        ' under it.
        If Left(test2, 3) = "000" Then Mid(test2, 1, 3) = "001"
        Dim rb As String = GetNewBoQHexIndex(test2)

        'HERE WE ACTUALLY CREATE A NEW TASK and we add it to the dataset
        If Not TransactionsAreManual Then CommitAndStartInternalTransaction("CreateNewTask")
        Try
            Dim cmd = GetNewCommand()
            ' Every position at or after pos moves out by 100000 first and comes back in the next
            ' statement one higher, so a single +1 pass never lands a row on a position another
            ' row still holds. For example, the row at 5 goes to 100005 and then to 6. This relies
            ' on no row already sitting at 100000 or above.
            SQLiteExecNonQuery("UPDATE BOQ SET BOQPosOnScreen = BOQPosOnScreen + 100000 WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND BOQPosOnScreen >= " & Format(pos, "0"), cmd)
            ' This must run after the previous statement. It brings back only rows at 100000 or
            ' above, netting +1 for each of them, so it frees pos for the insert.
            SQLiteExecNonQuery("UPDATE BOQ SET BOQPosOnScreen = BOQPosOnScreen + 1 - 100000 WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND BOQPosOnScreen >= 100000", cmd)

            Dim TaskISOption As Int32 = 0
            ' Only the value 2 is carried over to the new task. Any other value of BOQIsAnOption
            ' gives 0.
            If Option_or_Local_Var = 2 Then
                '"Local var derived from option"
                TaskISOption = 2
            Else
                TaskISOption = 0
            End If
            System.Threading.Thread.Sleep(1)
            ' BoQByTotal is 1 only when the editing option for total mode in the WBS is set.
            Dim Total As Int32 = If(EditingOptions.GetFlag(clEditingOptions.FL.UseTotalModeByDefaultInWBS), 1, 0)
            ' The new row links to its own index, starts with quantity 1 and the parent's unit,
            ' and takes a label derived from TaskIndex's label. BOQGuid is 16 random bytes written
            ' as 32 hex characters.
            SQLiteExecNonQuery("INSERT INTO BOQ (BOQGuid, BOQHexIndex, BOQLinkedToParent, BOQPosOnScreen, BOQUnit, BOQQuantity, BOQLabel, BOQIsAMinute, BOQIsAnOption, ProgressStatementItBelongs, BoQDataIsWrong, BoQSellingDataIsWrong, BoQByTotal) " &
                 "VALUES (HEX(RANDOMBLOB(16)),'" & rb & "','" & rb & "'," & Format(pos, "0") & ", '" & Replace(StartingUnit, "'", "''") & "', 1, '" & Replace(GetNewLabel(StartingLabel, False, TaskIndex, NumberingArray), "'", "''") & "', 1, " & Format(TaskISOption, "0") & ", " & TheCurrentProgressStatement & ",0,0," & Total & ")", cmd)
            CopyFromParentBranch(rb, "", False)
            CheckAndCreateDefaultRows(rb)
            mustrecord = True
            result = rb
            MustReloadOverheadCosts = True

            RaiseDbaseChangedEvent(WhatIsChanged.TaskData, TaskIndex, 0)
            RaiseDbaseChangedEvent(WhatIsChanged.WBS_Structure, "", 0)

            'Numbering part
            If AutoNumbering Then
                ' This pads the parent prefix back to a full 24-character index to find the
                ' parent's row. For example, "001" becomes "001" followed by 21 zeros.
                Dim trueparent As String = test.Substring(0, test.Length - 3).PadRight(24, "0"c)
                cmd.CommandText = "Select BOQLabel from BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex = '" & Replace(trueparent, "'", "''") & "'"
                Dim labelofParent As String = cmd.ExecuteScalar()
                ' Renumbering starts from the parent's label, so the new sibling and its
                ' neighbours get labels from the numbering rules.
                RenumberBoq(NumberingArray, labelofParent, trueparent)
            End If
            cmd.Dispose()

            'We set mustReindex to true only when CalledFromAPI
            If CalledFromAPI Then MustReindex = True
        Catch ex As Exception
            ' The rollback is done here only when this method opened the transaction. With manual
            ' transactions, undoing is left to the caller. Either way, the error is rethrown with
            ' code 30025.
            If Not TransactionsAreManual Then
                RollbackInternalTransaction()
                RollBackInfo = ""
            End If
            Throw New QDAPIException(30025, ex)
        End Try
        Return result
    End Function

    Public Sub WriteFreeColumnValue(TaskIndex As String, ColumnID As String, Entry As String)
        ' A missing index or one of the wrong length is reported as task not found, the same as an
        ' unknown task.
        If TaskIndex Is Nothing OrElse TaskIndex.Length <> 24 Then Throw New QDAPIException(30019, "") 'Task Not found

        Dim BoQTable As DataTable
        Dim CmdLoadBoQTable As SQLite.SQLiteCommand
        Dim LoadBoQDataAdapter As SQLite.SQLiteDataAdapter

        CmdLoadBoQTable = New SQLite.SQLiteCommand("Select RowID, BoQIsAMinute from BoQ Where BOQHexIndex = '" & Replace(TaskIndex, "'", "''") & "' AND ProgressStatementItBelongs = " & ProgressStatement, EstimateConnection)
        LoadBoQDataAdapter = New SQLite.SQLiteDataAdapter(CmdLoadBoQTable)
        BoQTable = New DataTable
        LoadBoQDataAdapter.Fill(BoQTable)

        ' Zero matching rows, and also more than one, are both treated as task not found.
        Try
        If BoQTable.Rows.Count = 1 Then
            Dim drow = BoQTable.Rows(0)
            Dim uid = CLng(BoQTable.Rows(0).Item(0)) 'We already know that it has 1 row
            Common.AddParameter2Cmd(CmdLoadBoQTable, "IDInBoQ", DbType.Int64, 8, uid)
            Common.AddParameter2Cmd(CmdLoadBoQTable, "ColumnID", DbType.String, 8, ColumnID)

            Dim scr = ""
            Dim scr2 = ""
            '1. we need to check the MinuteType and examine the Entry
            'if target column is free column 2-3-4-5.
            If IsNumeric(Entry) Then
                'here type on column must be not relevant but Numeric
                Common.AddParameter2Cmd(CmdLoadBoQTable, "@NumericValues", DbType.Double, 8, CDbl(Entry))
                Common.AddParameter2Cmd(CmdLoadBoQTable, "@TextValue", DbType.String, 8, Entry)
                scr = "Update DataBoQFreeCols Set TextValue = @TextValue, NumericValues = @NumericValues, UseWhat = 0 Where IDInBoQ = @IDInBoQ AND ColumnID = @ColumnID"
                scr2 = "Insert Into DataBoQFreeCols (IdInBoq, ColumnID, UseWhat, NumericValues, TextValue) Values(@IDinboq,@ColumnID, 0, @NumericValues, @TextValue)"
            Else
                'May be text or something else.
                Common.AddParameter2Cmd(CmdLoadBoQTable, "@TextValue", DbType.String, 8, Entry)
                scr = "Update DataBoQFreeCols Set TextValue = @TextValue, UseWhat = 1 Where IDInBoQ = @IDInBoQ AND ColumnID = @ColumnID"
                scr2 = "Insert Into DataBoQFreeCols (IdInBoq, ColumnID, UseWhat, TextValue) Values(@IDinboq,@ColumnID, 1, @TextValue)"
            End If
            'we should update if already exists, if not, insert row.
            If SQLiteExecNonQuery(scr, CmdLoadBoQTable) = 0 Then
                SQLiteExecNonQuery(scr2, CmdLoadBoQTable)
            End If

            mustrecord = True
            'Check that minutes are changed, and must be recalculated AND SIMILAR THINGS
            Dim lst As New List(Of String)
            lst.Add(ColumnID)
            ' Only the changed column is passed on, so dependent minute values can be flagged for
            ' recalculation.
            CheckMinutesNeedsCalc(TaskIndex, lst, False)
            RaiseDbaseChangedEvent(WhatIsChanged.TaskData, TaskIndex, 0)
        Else
            Throw New QDAPIException(30019, "") 'Task Not found
        End If
        Finally
            LoadBoQDataAdapter.Dispose()
            CmdLoadBoQTable.Dispose()
        End Try
    End Sub

    Public Function GetFreeColumnValues(Optional TaskIndex As String = "") As Dictionary(Of String, Object)
        'This function takes information of free columns along the progress statement it has been orederd or the typical budget. If TaskIndex is set, information is about the subtree that shares TaxkIndex prefix.
        'IMPORTANT: The Hex Value of TaskIndex as a parameter of the function is the task index as in the BoQHexIndex of table BoQ and not the value shown in column LABEL.
        'It is a dictionary with Key = BoQHexIndex+ColumnID and value text or number.
        Dim Conditioner = ""
        ' Only tasks of the current progress statement are read.
        Conditioner = "Where ProgressStatementItBelongs = " & ProgressStatement

        If TaskIndex <> "" Then
            Dim SignIndex = Common.SignificantPart(TaskIndex)
            ' The prefix match on the significant part takes in the task and its whole subtree.
            Conditioner &= " AND BoQHexIndex Like '" & Replace(SignIndex, "'", "''") & "%'"
        End If


        Dim cmdGet As New SQLiteCommand("", EstimateConnection)

        cmdGet.CommandText = "Select BoQHexIndex, ColumnID, TextValue, NumericValues, UseWhat From DataBoQFreeCols d Inner Join BoQ b ON d.IDInBOq = b.RowID Where IDInBoQ IN (Select RowID From BoQ " & Conditioner & ") Order By BoQHexIndex, ColumnID"
        Dim GetDataAdapter As New SQLiteDataAdapter(cmdGet)
        Dim GetTable = New DataTable
        GetDataAdapter.Fill(GetTable)

        Dim result As New Dictionary(Of String, Object)
        For Each rowIter As DataRow In GetTable.Rows
            Dim key = rowIter.Item(1).ToString()
            ' This marker column is never returned to callers.
            If key = "HAS_REFERENCE_IN_BOQ" Then Continue For 'We skip freecolID HAS_REFERENCE_IN_BOQ because is an artifact of DB.
            If VarColsMinutes.ContainsKey(key) Then
                ' Columns whose entry definition has bit 8 set are left out of the result.
                If (VarColsMinutes(key).AllowEntryDef And 8) <> 0 Then Continue For
            End If

            ' A UseWhat of 0 yields a Double. _Document and _Workbook are always returned as text
            ' whatever UseWhat holds.
            If rowIter.Item(4) = 0 AndAlso key <> "_Document" AndAlso key <> "_Workbook" Then
                ' The key is the 24-character index followed by the ColumnID. Add throws if the
                ' same task and column appear twice.
                result.Add(rowIter.Item(0).ToString() & key, CDbl(rowIter.Item(3)))
            Else
                result.Add(rowIter.Item(0).ToString() & key, rowIter.Item(2).ToString())
            End If
        Next
        GetTable.Dispose()
        GetDataAdapter.Dispose()
        cmdGet.Dispose()
        Return result
    End Function

    Public Function GetValuesForFreeColumn(freeColumnID As String, listOfIndexesWeDontWantToCopy As List(Of String)) As Dictionary(Of String, ImageOfDataBOQFreeCols)
        'This function returns a dictionary containing a hexindex as a Key and  ImageOfDataBOQFreeCols as Value.
        'If the free column strored in the DB has a record, then Dictionary has full value of type ImageOfDataBOQFreeCols with record information assigned to.
        'If the parameter value listOfIndexesWeDontWantToCopy contains records these recotds are skipped.
        Dim Conditioner = ""
        Conditioner = "Where ProgressStatementItBelongs = " & ProgressStatement.ToString() & " and ColumnID = '" & Replace(freeColumnID, "'", "''") & "'"

        Dim cmdGet As New SQLiteCommand("", EstimateConnection)

        cmdGet.CommandText = "Select b.RowID, b.BoQHexIndex, d.TextValue, d.NumericValues, d.UseWhat From DataBoQFreeCols d Inner Join BoQ b ON d.IDInBOq = b.RowID Where d.IDInBoQ IN (Select RowID From BoQ " & Conditioner & ") Order By b.BoQHexIndex"
        Dim GetDataAdapter As New SQLiteDataAdapter(cmdGet)
        Dim GetTable = New DataTable
        GetDataAdapter.Fill(GetTable)

        Dim result As New Dictionary(Of String, ImageOfDataBOQFreeCols)
        For Each rowiter As DataRow In GetTable.Rows
            Dim rowiterID As Long = rowiter.Item(0)
            Dim hexIndex = rowiter.Item(1).ToString()
            ' Rows whose index is not exactly 24 characters are skipped.
            If hexIndex.Length <> 24 Then Continue For
            ' A Nothing exclusion list means every task is included.
            If IsNothing(listOfIndexesWeDontWantToCopy) OrElse Not listOfIndexesWeDontWantToCopy.Contains(hexIndex) Then
                Dim textValue As String = rowiter.Item(2).ToString()
                Dim numericValue As Double = rowiter.Item(3)
                Dim useWhat As Int32 = rowiter.Item(4)
                Dim image As ImageOfDataBOQFreeCols = Nothing
                image.rowinWBS = rowiterID
                image.textValue = textValue
                image.numericValue = numericValue
                image.useWhat = useWhat

                ' One entry per task. Add throws if a task holds two rows for this column.
                result.Add(hexIndex, image)
            End If
        Next
        GetTable.Dispose()
        GetDataAdapter.Dispose()
        cmdGet.Dispose()

        Return result
    End Function

    Public Function GetValuesForWBSQuantityColumn(listOfIndexesWeDontWantToCopy As List(Of String)) As Dictionary(Of String, ImageOfDataBOQFreeCols)
        'This function returns a dictionary containing a hexindex as a Key and  ImageOfDataBOQFreeCols as Value.
        'If the free column strored in the DB has a record, then Dictionary has full value of type ImageOfDataBOQFreeCols with record information assigned to.
        'If the parameter value listOfIndexesWeDontWantToCopy contains records these recotds are skipped.
        Dim Conditioner = ""
        Conditioner = "Where ProgressStatementItBelongs = " & ProgressStatement.ToString()

        Dim cmdGet As New SQLiteCommand("", EstimateConnection)

        ' This covers every task of the progress statement, including those whose quantity is
        ' zero.
        cmdGet.CommandText = "Select RowID, BOQHexIndex, BOQQuantity From BoQ " & Conditioner & " Order By BOQHexIndex"
        Dim GetDataAdapter As New SQLiteDataAdapter(cmdGet)
        Dim GetTable = New DataTable
        GetDataAdapter.Fill(GetTable)

        Dim result As New Dictionary(Of String, ImageOfDataBOQFreeCols)
        For Each rowiter As DataRow In GetTable.Rows
            Dim rowiterID As Long = rowiter.Item(0)
            Dim hexIndex = rowiter.Item(1).ToString()
            If hexIndex.Length <> 24 Then Continue For
            If IsNothing(listOfIndexesWeDontWantToCopy) OrElse Not listOfIndexesWeDontWantToCopy.Contains(hexIndex) Then
                Dim numericValue As Double = rowiter.Item(2)
                Dim image As New ImageOfDataBOQFreeCols
                image.rowinWBS = rowiterID
                image.textValue = ""
                image.numericValue = numericValue
                ' The quantity is carried as a numeric value with UseWhat 0, so FillQuantityColumn
                ' can read it back.
                image.useWhat = 0

                result.Add(hexIndex, image)
            End If
        Next
        GetTable.Dispose()
        GetDataAdapter.Dispose()
        cmdGet.Dispose()

        Return result
    End Function


    ''' <summary>
    ''' Excluded indexes keep their records. This writes nothing to the undo transaction itself.
    ''' </summary>
    Public Sub ClearFreeColumnRecords(freeColumnID As String, excludedIndexes As List(Of String))
        'CLEARS ALL RECORDS OF A FREE COLUMN. The parameter excludeIndexes is a list of HexIndexes that we dont want to clear their records. We do not record to transaction it is preceeded by delete all in one row of db
        Dim Conditioner = ""
        Conditioner = "Where ProgressStatementItBelongs = " & ProgressStatement.ToString()

        Dim cmdLoad As SQLiteCommand
        cmdLoad = New SQLiteCommand("", EstimateConnection)

        Dim command = "Select RowID, BOQHexIndex From BoQ " & Conditioner
        Dim rdr As SQLite.SQLiteDataReader = GetReader(command)
        ' With no tasks in the statement it returns at once, without setting mustrecord.
        If Not rdr.HasRows Then
            rdr.Close()
            cmdLoad.Dispose()
            Exit Sub
        End If
        Dim recordList As New List(Of Long)
        While rdr.Read()
            Dim Rowid As Long = rdr.GetInt64(rdr.GetOrdinal("RowID"))
            Dim hex As String = rdr.GetString(rdr.GetOrdinal("BOQHexIndex"))

            If IsNothing(excludedIndexes) OrElse Not excludedIndexes.Contains(hex) Then
                recordList.Add(Rowid)
            End If
        End While
        rdr.Close()
        ' Each delete is built as inline text, so no parameters are needed.
        cmdLoad.Parameters.Clear()
        For Each idInBoQ As Long In recordList
            ' This runs one delete per task, limited to the given column.
            cmdLoad.CommandText = "Delete From DataBoQFreeCols Where IDInBoQ = " & idInBoQ.ToString() & " and ColumnID = '" & Replace(freeColumnID, "'", "''") & "'"
            cmdLoad.ExecuteNonQuery()
        Next
        cmdLoad.Dispose()
        mustrecord = True
    End Sub

    ''' <summary>
    ''' Excluded indexes keep their quantities. Unlike FillQuantityColumn, this does not flag data
    ''' as wrong or clear the scenario name.
    ''' </summary>
    Public Sub SetZeroToAllQuantities(excludedIndexes As List(Of String))
        'CLEARS ALL QUANTITIES TO ZERO. The parameter excludeIndexes is a list of HexIndexes whose values will not be cleared
        'We do not record to transaction it is preceeded by Set to all in one row of db

        Dim Conditioner = ""
        Conditioner = "Where ProgressStatementItBelongs = " & ProgressStatement.ToString()
        Dim cmdLoad As SQLiteCommand
        cmdLoad = New SQLiteCommand("", EstimateConnection)

        Dim command = "Select RowID, BOQHexIndex From BoQ " & Conditioner
        Dim rdr As SQLite.SQLiteDataReader = GetReader(command)
        If Not rdr.HasRows Then
            rdr.Close()
            cmdLoad.Dispose()
            Exit Sub
        End If
        Dim recordList As New List(Of Long)
        While rdr.Read()
            Dim Rowid As Long = rdr.GetInt64(rdr.GetOrdinal("RowID"))
            Dim hex As String = rdr.GetString(rdr.GetOrdinal("BOQHexIndex"))

            If IsNothing(excludedIndexes) OrElse Not excludedIndexes.Contains(hex) Then
                recordList.Add(Rowid)
            End If
        End While
        rdr.Close()
        cmdLoad.Parameters.Clear()
        For Each idInBoQ As Long In recordList
            ' Rows are addressed by RowID, collected from the current progress statement above.
            cmdLoad.CommandText = "Update BOQ Set BOQQuantity = 0 Where RowID = " & idInBoQ.ToString()
            cmdLoad.ExecuteNonQuery()
        Next
        cmdLoad.Dispose()
        mustrecord = True
    End Sub


    ''' <summary>
    ''' This only inserts. Existing records for the same task and column are not updated, so the
    ''' column is expected to be cleared first with ClearFreeColumnRecords.
    ''' </summary>
    Public Sub FillFullFreeColumn(freeColumnID As String, data As List(Of ImageOfDataBOQFreeCols))
        'DATA ARE ALL THE RECORDS OF A COLUMN EITHER FREE OR WBS QUANTITY. THEY MUST HAVE RECORDED INTO TRANSACTION AND TAKING CARE OF UNDO.
        Dim cmdStore As New SQLiteCommand("", EstimateConnection)
        For Each image As ImageOfDataBOQFreeCols In data
            cmdStore.CommandText = "INSERT INTO DataBOQFreeCols (ColumnID, IDInBoQ, TextValue, NumericValues, UseWhat) " &
                    "VALUES (@ColumnID, @IDInBoQ, @TextValue, @NumericValues, @UseWhat)"
            cmdStore.Parameters.Clear()
            Common.AddParameter2Cmd(cmdStore, "@ColumnID", DbType.String, 8, freeColumnID)
            ' rowinWBS must be the BoQ RowID, as returned by GetValuesForFreeColumn.
            Common.AddParameter2Cmd(cmdStore, "@IDInBoQ", DbType.Int64, 8, image.rowinWBS)
            Common.AddParameter2Cmd(cmdStore, "@TextValue", DbType.String, 8, image.textValue)
            Common.AddParameter2Cmd(cmdStore, "@NumericValues", DbType.Double, 4, image.numericValue)
            Common.AddParameter2Cmd(cmdStore, "@UseWhat", DbType.Int32, 4, image.useWhat)
            cmdStore.ExecuteNonQuery()
        Next
        cmdStore.Dispose()
        mustrecord = True
    End Sub

    Public Sub FillQuantityColumn(data As List(Of ImageOfDataBOQFreeCols))
        'DATA ARE ALL THE RECORDS OF QUANTITY COLUMN OF A ESTIMATE OR A SCENARIO. THEY MUST HAVE RECORDED INTO TRANSACTION AND THERE MUST BE UNDO.
        Dim cmdStore As New SQLiteCommand("", EstimateConnection)
        For Each image As ImageOfDataBOQFreeCols In data
            ' Each written row is flagged so its costs and selling data get recalculated.
            cmdStore.CommandText = "Update BOQ set BOQQuantity = @BOQQuantity, BoqDataIsWrong = 1, BoqSellingDataIsWrong = 1 Where RowID = @RowID"
            cmdStore.Parameters.Clear()
            Common.AddParameter2Cmd(cmdStore, "@BOQQuantity", DbType.Double, 4, image.numericValue)
            Common.AddParameter2Cmd(cmdStore, "@RowID", DbType.Int64, 8, image.rowinWBS)
            cmdStore.ExecuteNonQuery()
        Next
        cmdStore.Parameters.Clear()
        ' Afterwards every task of the progress statement is flagged, including tasks that are not
        ' in data.
        cmdStore.CommandText = "UPDATE BoQ SET BOQDataIsWrong = 1, BOQSellingDataIsWrong = 1 WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0")
        cmdStore.ExecuteNonQuery()
        cmdStore.Dispose()

        ' Once the quantities are overwritten, the column no longer matches a named scenario, so
        ' the active scenario name is cleared.
        WriteGlobalVariable("SYS_Active_Scenario_Name", EGlobalVarType.EString, "", EGlobalVarAccess.FullAccess, True, True, False, False)
        ' The scenario comment on the quantity column is emptied for the same reason.
        setScenarioCommentToQuantityColumn("")
        mustrecord = True
    End Sub

    Public Function GetHasWBSVariables(Optional TaskIndex As String = "") As List(Of String)
        'This function takes an estimate and returns list of HexIndexes of tasks that have location variables assigned to. 
        'If TaskIndex is set, information is about the subtree that shares TaskIndex prefix.
        'IMPORTANT: The Hex Value of TaskIndex as a parameter of the function is the task index as in the BoQHexIndex of table BoQ and not the value shown in column LABEL.

        Dim Conditioner = ""
        Conditioner = "Where ProgressStatementItBelongs = " & ProgressStatement

        If TaskIndex <> "" Then
            Dim SignIndex = Common.SignificantPart(TaskIndex)
            Conditioner &= " AND BoQHexIndex Like '" & Replace(SignIndex, "'", "''") & "%'"
        End If


        Dim cmdGet As New SQLiteCommand("", EstimateConnection)
        ' DISTINCT lists a task once even when it holds several local variables.
        cmdGet.CommandText = "Select DISTINCT b.BoQHexIndex, d.IDInWBS From LocalVars d Inner Join BoQ b ON d.IDInWBS = b.RowID Where IDInWBS IN (Select RowID From BoQ " & Conditioner & ") Order By BoQHexIndex"
        Dim GetDataAdapter As New SQLiteDataAdapter(cmdGet)
        Dim GetTable = New DataTable
        GetDataAdapter.Fill(GetTable)

        Dim result As New List(Of String)
        For Each rowIter As DataRow In GetTable.Rows
            Dim IDInWBS As Long = rowIter.Item(1)
            result.Add(rowIter.Item(0).ToString())
        Next
        GetTable.Dispose()
        GetDataAdapter.Dispose()
        cmdGet.Dispose()
        Return result
    End Function


    Public Function GetHasVariablesWorkbook(Optional TaskIndex As String = "") As List(Of String)
        'This function takes an estimate and returns list of HexIndexes of tasks that have workbook variables assigned to. 
        'If TaskIndex is set, information is about the subtree that shares TaskIndex prefix.
        'IMPORTANT: The Hex Value of TaskIndex as a parameter of the function is the task index as in the BoQHexIndex of table BoQ and not the value shown in column LABEL.

        Dim Conditioner = ""
        Conditioner = "Where ProgressStatementItBelongs = " & ProgressStatement

        If TaskIndex <> "" Then
            Dim SignIndex = Common.SignificantPart(TaskIndex)
            Conditioner &= " AND BoQHexIndex Like '" & Replace(SignIndex, "'", "''") & "%'"
        End If


        Dim cmdGet As New SQLiteCommand("", EstimateConnection)

        ' A task counts as having a workbook only if it has a record in the _VariablesWorkbook
        ' column.
        cmdGet.CommandText = "Select DISTINCT b.BoQHexIndex, d.IDInBoq FROM DataBoqFreeCols d Inner Join BoQ b ON d.IDInBoq = b.RowID Where d.ColumnID = '_VariablesWorkbook' AND IDInBoq IN (Select RowID From BoQ " & Conditioner & ") Order By BoQHexIndex"
        Dim GetDataAdapter As New SQLiteDataAdapter(cmdGet)
        Dim GetTable = New DataTable
        GetDataAdapter.Fill(GetTable)

        Dim result As New List(Of String)
        For Each rowIter As DataRow In GetTable.Rows
            Dim IDInWBS As Long = rowIter.Item(1)
            result.Add(rowIter.Item(0).ToString())
        Next
        GetTable.Dispose()
        GetDataAdapter.Dispose()
        cmdGet.Dispose()
        Return result
    End Function

#End Region

End Class

End Namespace
