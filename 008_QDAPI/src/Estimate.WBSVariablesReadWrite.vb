' Reads and writes per-item variables of an estimate's work breakdown (branches and tasks, keyed
' by 24-character hex indexes) stored in the LocalVars table, with WBV_QEval held separately as a
' BoQ free column. GetWBSVariablesForBranchOrTask walks from the root down to the requested item
' so deeper definitions replace inherited ones. WriteWBSVariableToBranchOrTask inserts or updates
' only when the stored value differs, clears the variable buffer around the write, and then marks
' dependent Minutes rows dirty through the Flag helpers. GetLastRowOfSet bounds a set of lines so
' a whole set is flagged at once. The last three methods read, delete and upsert binary documents
' in DataBoqFreeCols.
Imports System.Data.SQLite

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

    '---------------------------------------------------------------
    '---------------------------------------------------------------
    '---------------------------------------------------------------
    '----------------  Variables for an estimate like local vars of tasks
    '---------------------------------------------------------------
    '---------------------------------------------------------------
    '---------------------------------------------------------------


    ''' <summary>
    ''' Gets all local variables of a branch or task.
    ''' If ignoreParents is set, then the variables in parents are not counted
    ''' needInfoAboutWrittingWorkbook: set to true will generate more work to look up in the DB, so use it only you really need this information
    ''' </summary>
    ''' <param name="wBSHexID">Hexindex of the branch or task</param>
    ''' <returns></returns>
    Public Function GetWBSVariablesForBranchOrTask(wBSHexID As String, Optional ignoreParents As Boolean = False, Optional ProgressStatement As Integer = -1, Optional needInfoAboutWrittingWorkbook As Boolean = False) As Dictionary(Of String, WBSVarInfo)
        ' A value of -1 means "use the estimate's current progress statement"; any other value
        ' queries that statement's rows instead.
        If ProgressStatement = -1 Then ProgressStatement = Me.ProgressStatement
        Dim theCmd As SQLiteCommand
        Dim allBOQRows As New Dictionary(Of String, Long)
        Dim resultats As New Dictionary(Of String, WBSVarInfo)
        ' Any hex ID containing "YYYYY" gets an empty dictionary back before any database access.
        If wBSHexID.Contains("YYYYY") Then Return resultats
        Dim TheBOQLineIDID As Long = 0
        If Not ignoreParents Then
            '       Get all parent (not necessarily branch, it can be the parent task itself) rowIDs for wBSHexID, then the info local vars corresponding to those rowIDS
            '   Get all parents rowIDS
            Dim SignificantPart As String = CommonFunctions.GetSignificantPart(wBSHexID)
            ' Each hierarchy level takes three hex characters, so a significant part of "001002"
            ' gives two levels: parents "001" and "001002", each padded with "0" to 24 characters.
            Dim totalNumber As Integer = SignificantPart.Length / 3
            Dim SQLQuery As String = "(BOQHexIndex = "
            Dim i As Integer
            Dim parentHexIndex As String
            theCmd = New SQLiteCommand(Me.EstimateConnection)
            For i = 1 To totalNumber
                ' The prefix is cut from the full hex ID, so at the last level the padded value
                ' normally equals wBSHexID itself and the item's own row is fetched too.
                parentHexIndex = wBSHexID.Substring(0, i * 3).PadRight(24, "0")
                SQLQuery = SQLQuery & "@parent" & i.ToString & " OR BOQHexIndex = "
                ' Each level becomes its own named parameter (@parent1, @parent2, ...) in a chain
                ' of OR tests.
                theCmd.Parameters.AddWithValue("@parent" & i.ToString, parentHexIndex)
            Next 'i

            ' now remove the unwanted portion after the loop
            SQLQuery = SQLQuery.Substring(0, SQLQuery.Length - 18) & ")"

            ' Sorting by hex index puts shallower zero-padded ancestors first. Because later rows
            ' replace earlier same-named variables below, the deepest definition ends up in the
            ' result.
            theCmd.CommandText = "Select RowID, BOQHexIndex from BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND " & SQLQuery & " ORDER BY BOQHexIndex"
            Dim theReader As SQLite.SQLiteDataReader = theCmd.ExecuteReader
            If theReader.HasRows Then
                While theReader.Read
                    Dim obtainedIndex As Long = theReader.GetInt64(theReader.GetOrdinal("RowID"))
                    Dim obtainedHexIndex As String = theReader.GetString(theReader.GetOrdinal("BOQHexIndex"))
                    ' Keeps the item's own BoQ row ID for the WBV_QEval lookup near the end.
                    If obtainedHexIndex = wBSHexID Then TheBOQLineIDID = obtainedIndex
                    allBOQRows.Add(obtainedHexIndex, obtainedIndex)
                End While
            Else
                theReader.Close()
                theCmd.Dispose()
                ' If no row matches, the user sees a message and the caller gets Nothing rather
                ' than an empty dictionary, so callers must handle both.
                Common.MsgBox("INTERNAL: Wrong index passed to GetWBSVariablesForBranchOfTask (" & wBSHexID & ")", MsgBoxStyle.Critical, "Internal Debug message!", CType(0, MsgBoxResult))
                Return Nothing
            End If
            theReader.Close()
        Else
            ' With ignoreParents, only the item's own row is used. If it is missing, lineID stays
            ' 0 and is still added, so the LocalVars query below runs for IDInWBS 0.
            theCmd = New SQLiteCommand("Select RowID from BoQ Where ProgressStatementItBelongs = @ProgressStatement AND BOQHexIndex = @hexIndex", Me.EstimateConnection)
            theCmd.Parameters.AddWithValue("@ProgressStatement", ProgressStatement)
            theCmd.Parameters.AddWithValue("@hexIndex", wBSHexID)
            Dim tempObject As Object = theCmd.ExecuteScalar
            Dim lineID As Long = 0
            If tempObject IsNot Nothing Then
                If Not IsDBNull(tempObject) Then
                    lineID = tempObject
                    TheBOQLineIDID = lineID
                End If
            End If
            allBOQRows.Add(wBSHexID, lineID)
        End If
        If Not IsNothing(theCmd) Then theCmd.Dispose()

        '   Get Info Local variables for each row
        For Each baseRow As KeyValuePair(Of String, Long) In allBOQRows
            Dim SQLQuery As String = "SELECT * from LocalVars Where IDInWBS = "
            ' One query per collected BoQ row, ordered by variable name.
            theCmd = New SQLiteCommand(SQLQuery & baseRow.Value.ToString & " ORDER BY VarName", EstimateConnection)
            Dim da As New SQLite.SQLiteDataAdapter(theCmd)
            Dim dt As New DataTable
            da.Fill(dt)
            For Each tempRow As DataRow In dt.Rows
                Dim varName As String = tempRow("VarName")
                ' A WBV_QEval entry in LocalVars is skipped because that value is read from
                ' DataBoqFreeCols further down. This also keeps the later Add of that key from
                ' clashing.
                If varName.ToLower = "WBV_QEval".ToLower Then Continue For
                Dim infoALV As New WBSVarInfo
                infoALV.VarName = varName
                infoALV.VarType = tempRow("Type")
                ' Reverse lookup from row ID back to the hex key, so each variable records which
                ' level defined it.
                For Each ot As KeyValuePair(Of String, Long) In allBOQRows
                    If ot.Value = baseRow.Value Then
                        infoALV.HexIDItBelongs = ot.Key
                        Exit For
                    End If
                Next
                '       Now get forced values
                Dim oldname = ""
                ' Matching ignores case, so "WBV_Width" at a child replaces "wbv_width" inherited
                ' from a parent instead of sitting beside it.
                For Each vs As String In resultats.Keys
                    If vs.ToLower = infoALV.VarName.ToLower Then oldname = vs
                Next
                If oldname <> "" Then
                    resultats.Remove(oldname)
                End If
                '               GET FORCED VALUE
                Select Case infoALV.VarType
                    Case EGlobalVarType.TypeNumeric
                        infoALV.Value = tempRow("DoubleValue")
                    Case EGlobalVarType.TypeString
                        infoALV.Value = tempRow("StringValue")
                    Case EGlobalVarType.TypeDate
                        Dim tmpDouble As Double = tempRow("DoubleValue")
                        infoALV.Value = DateTime.SpecifyKind(DateTime.FromOADate(tmpDouble), DateTimeKind.Utc)
                End Select

                If needInfoAboutWrittingWorkbook Then
                    ' Only when requested, because this is an extra lookup for every variable.
                    Dim myInfo = allTaksWrittingToMyVariable(infoALV.HexIDItBelongs, infoALV.VarName)
                    If Not IsNothing(myInfo) Then
                        Dim bestInfo As New InfoForLocalVarsFromWorkbook
                        Dim bestLength As Integer = 0
                        ' Chooses the candidate whose workbook task has the longest significant
                        ' part that prefixes the owner's hex ID. For owner "001002000…", "001002"
                        ' (length 6) beats "001" (length 3). If none matches, the fields come from
                        ' the freshly created instance.
                        For Each obtInfo As InfoForLocalVarsFromWorkbook In myInfo
                            Dim significantPartOfTheBestHexIDForSearch As String = CommonFunctions.GetSignificantPart(obtInfo.hexIndexOfWorkbookTask)
                            If infoALV.HexIDItBelongs.StartsWith(significantPartOfTheBestHexIDForSearch) Then
                                If significantPartOfTheBestHexIDForSearch.Length > bestLength Then
                                    bestLength = significantPartOfTheBestHexIDForSearch.Length
                                    bestInfo = obtInfo
                                End If
                            End If

                        Next
                        If Not IsNothing(bestInfo) Then
                            infoALV.gUIDOFWorkbookWrittingIt = bestInfo.gUIDOfWrittingWorkbook
                            infoALV.addressWrittingIt = bestInfo.writtenFrom
                        End If

                    End If
                End If
                resultats.Add(infoALV.VarName, infoALV)


            Next 'tempRow

            dt.Dispose()
            da.Dispose()
            theCmd.Dispose()
        Next 'baseRow

        '##############  Must now handle the quantity evaluated management
        If Me.mustHandleEvaluatedQuantity Then
            If Not hexIDMatchesABranch(wBSHexID) Then
                ' Only tasks, not branches, carry an evaluated quantity; it is the
                ' QUANTITY_FOR_EVALUATION_WBS free column of the item's own BoQ row.
                theCmd = New SQLiteCommand("SELECT NumericValues from DataBoqFreeCols Where IDInBoq = " & TheBOQLineIDID.ToString & " And ColumnID = 'QUANTITY_FOR_EVALUATION_WBS'", EstimateConnection)
                Dim theReader2 As SQLite.SQLiteDataReader = theCmd.ExecuteReader
                If theReader2.HasRows Then
                    theReader2.Read()
                    Dim theValue As Double = theReader2.GetDouble(theReader2.GetOrdinal("NumericValues"))
                    If theValue <> 0 AndAlso theValue <> 1 Then ' 1 or 0 is handled elsewhere : these values have a limited role.
                        Dim infoALV As New WBSVarInfo
                        infoALV.VarName = "WBV_QEval"
                        infoALV.VarType = EGlobalVarType.TypeNumeric
                        infoALV.HexIDItBelongs = wBSHexID
                        infoALV.Value = theValue
                        resultats.Add(infoALV.VarName, infoALV)
                    End If
                End If
                theReader2.Close()
            End If
        End If
        If Not IsNothing(theCmd) Then theCmd.Dispose()
        '-----------
        Return resultats
    End Function

    ''' <summary>
    ''' Write Local variables for a branch or task. Can only be used in DB of Estimate.
    ''' </summary>
    ''' <param name="variableInfo">Variable Info</param>
    ''' <param name="wBSHexID">Where to write it. Must be a branch of task hex index.</param>
    ''' <returns>true if succcessful</returns>
    Public Function WriteWBSVariableToBranchOrTask(variableInfo As WBSVarInfo, wBSHexID As String, displayMessages As Boolean, ByRef ErrorMet As Boolean) As Boolean
        Dim HasChanged As Boolean = False
        ErrorMet = False

        ' The variable buffer is cleared before and after writing, so no cached value survives the
        ' change.
        resetBufferForWBSVariables()
        ' Writes are only allowed in progress statement 0, which the row lookup below also
        ' hard-codes. In other statements the method just returns False.
        If Me.ProgressStatement <> 0 Then Return False

        ' The prefix test ignores case, so "wbv_x" is accepted as well as "WBV_x".
        If Not variableInfo.VarName.ToLower.StartsWith("wbv_") Then
            Common.MsgBox("INTERNAL: WBS variable names must start by WBV_", MsgBoxStyle.Critical, "Internal Debug message!", CType(0, MsgBoxResult))
            Return False
        End If

        '   First: Check variable is naming correctly
        Dim error1 As Boolean = Not LorsaTro.Common.CommonUtility.IsValidName(variableInfo.VarName, displayMessages)
        ' ErrorMet is set only for an invalid name. A False return with ErrorMet False means
        ' either nothing changed or another check failed.
        If error1 Then
            ErrorMet = True
            Return False
        End If

        '   Check whether this variable name already exists: If yes, TAKE ITS VALUE
        '       Get the ID of the BoQ Line ID given the hex index
        Dim theCmd As New SQLiteCommand("Select RowID from BoQ Where ProgressStatementItBelongs = 0 AND BOQHexIndex = @hexIndex", Me.EstimateConnection)
        theCmd.Parameters.AddWithValue("@hexIndex", wBSHexID)
        Dim tempObject As Object = theCmd.ExecuteScalar
        Dim lineID As Long = 0
        If tempObject IsNot Nothing Then
            If Not IsDBNull(tempObject) Then lineID = tempObject

        End If

        ' A lineID of 0 means the hex index has no BoQ row in statement 0.
        If lineID = 0 Then
            theCmd.Dispose()
            Common.MsgBox("INTERNAL: Wrong index passed to WriteWBSVariableToBranchOrTask (" & wBSHexID & ")", MsgBoxStyle.Critical, "Internal Debug message!", CType(0, MsgBoxResult))
            Return False
        End If

        Dim mustDelete As Boolean = False
        ' WBV_QEval is not kept in LocalVars. It is the QUANTITY_FOR_EVALUATION_WBS column of the
        ' BoQ row, which is where the reader fetches it. If mustHandleEvaluatedQuantity is off,
        ' nothing is written and False is returned.
        If variableInfo.VarName.ToLower = "WBV_QEval".ToLower Then
            If mustHandleEvaluatedQuantity Then
                Dim rowID As Long = 0
                If Not hexIDMatchesABranch(wBSHexID) Then
                    'Look up if variable exists in bOQFREeCols

                    theCmd.CommandText = "SELECT RowID, NumericValues from DataBoqFreeCols Where IDInBoQ = " & lineID.ToString & " and ColumnID = 'QUANTITY_FOR_EVALUATION_WBS'"
                    Dim theReader2 As SQLite.SQLiteDataReader = theCmd.ExecuteReader
                    Dim mustUpdate As Boolean = False
                    If theReader2.HasRows Then
                        theReader2.Read()
                        rowID = theReader2.GetInt64(theReader2.GetOrdinal("RowID"))
                        ' CDbl is applied to the supplied value, so a value that does not convert
                        ' to a number raises an exception here.
                        If theReader2.GetDouble(theReader2.GetOrdinal("NumericValues")) <> CDbl(variableInfo.Value) Then mustUpdate = True
                    End If
                    theReader2.Close()

                    ' DO I NEED TO DELETE EXISTING VALUE ?
                    If (CDbl(variableInfo.Value) = 1 OrElse CDbl(variableInfo.Value) = 0) Then
                        If rowID = 0 Then mustDelete = True : GoTo ENDQEV  'Code will be run later
                    End If

                    If rowID = 0 OrElse mustUpdate Then
                        If rowID = 0 Then
                            theCmd.CommandText = "INSERT INTO DataBoqFreeCols (ColumnID, IDInBoq, UseWhat, NumericValues) VALUES (@ColumnID, @IDInBoq, @UseWhat, @NumericValues)"
                        Else
                            theCmd.CommandText = "UPDATE DataBoqFreeCols SET ColumnID = @ColumnID, IDInBoq = @IDInBoq, UseWhat = @UseWhat, NumericValues = @NumericValues WHERE RowID = " & rowID.ToString
                        End If
                        ' Parameters are cleared because the command still holds @hexIndex from
                        ' the earlier lookup.
                        theCmd.Parameters.Clear()
                        theCmd.Parameters.Add("@ColumnID", DbType.String)
                        theCmd.Parameters.Add("@IDInBoq", DbType.Int64)
                        theCmd.Parameters.Add("@UseWhat", DbType.Int16)
                        theCmd.Parameters.Add("@NumericValues", DbType.Double)

                        theCmd.Parameters("@ColumnID").Value = "QUANTITY_FOR_EVALUATION_WBS"
                        theCmd.Parameters("@IDInBoq").Value = lineID
                        theCmd.Parameters("@UseWhat").Value = 0 ' value (1) is formula (0)
                        theCmd.Parameters("@NumericValues").Value = CDbl(variableInfo.Value)
                        theCmd.ExecuteNonQuery()

                        Me.MustBeSaved = True
                        HasChanged = True
                    End If

                Else
                    ' For a branch the evaluated quantity is not stored.
                    mustDelete = True
                End If
ENDQEV:
                If mustDelete AndAlso rowID > 0 Then
                    theCmd.CommandText = "DELETE from DataBoqFreeCols WHERE RowID = " & rowID.ToString
                    theCmd.ExecuteNonQuery()
                End If
            End If
        Else ' Not quantity evaluated

            '===============================
            '===============================
            '===============================
            '===============================
            '===============================   This part is to write normal VARIABLES
            theCmd.CommandText = "SELECT rowID, VarName, StringValue, DoubleValue, Type from LocalVars Where IDInWBS = " & lineID.ToString
            Dim theReader As SQLite.SQLiteDataReader = theCmd.ExecuteReader
            Dim localVars As Long = 0
            Dim mustUpdateLocalVars As Boolean = False
            If theReader.HasRows Then
                While theReader.Read
                    Dim rowID As Long = theReader.GetInt64(theReader.GetOrdinal("RowID"))
                    If theReader.GetString(theReader.GetOrdinal("VarName")).ToLower = variableInfo.VarName.ToLower Then
                        ' This Local Variable already exists
                        localVars = rowID
                        Dim tmpStringValue As String = theReader.GetString(theReader.GetOrdinal("StringValue"))
                        Dim tmpDoubleValue As Double = theReader.GetDouble(theReader.GetOrdinal("DoubleValue"))
                        Dim tmpType As EGlobalVarType = theReader.GetInt32(theReader.GetOrdinal("Type"))
                        Dim myStringValue As String = ""
                        Dim myDoubleValue As Double = 0
                        ' Builds the exact string, double and type that would be written, so the
                        ' comparison below detects any difference, including a type change.
                        Select Case variableInfo.VarType
                            Case EGlobalVarType.TypeString
                                myStringValue = variableInfo.Value.ToString
                                myDoubleValue = 0
                            Case EGlobalVarType.TypeNumeric
                                myDoubleValue = variableInfo.Value
                                myStringValue = ""
                            Case EGlobalVarType.TypeDate
                                myDoubleValue = CDate(variableInfo.Value).ToOADate
                                myStringValue = ""
                        End Select

                        ' Stops at the first name match. Any differing column forces an UPDATE of
                        ' that row.
                        mustUpdateLocalVars = mustUpdateLocalVars Or (tmpStringValue <> myStringValue) Or (tmpDoubleValue <> myDoubleValue) Or (tmpType <> variableInfo.VarType)

                        Exit While
                    End If
                End While
            End If
            theReader.Close()

            ' No match inserts a new row. A match with no difference writes nothing and leaves
            ' HasChanged False.
            If localVars = 0 OrElse mustUpdateLocalVars Then
                If localVars = 0 Then
                    theCmd.CommandText = "INSERT INTO LocalVars (IDInWBS, VarName, Type, StringValue, DoubleValue) VALUES (@IDInWBS, @VarName, @Type, @StringValue, @DoubleValue)"
                Else
                    ' The row is updated in place by RowID. Since the name is rewritten too, its
                    ' case follows the latest call.
                    theCmd.CommandText = "UPDATE LocalVars SET IDInWBS = @IDInWBS, VarName = @VarName, Type = @Type, StringValue =  @StringValue, DoubleValue = @DoubleValue WHERE RowID = " & localVars.ToString
                End If
                theCmd.Parameters.Clear()
                theCmd.Parameters.Add("@IDInWBS", DbType.Int64)
                theCmd.Parameters.Add("@VarName", DbType.String)
                theCmd.Parameters.Add("@Type", DbType.Int16)
                theCmd.Parameters.Add("@StringValue", DbType.String)
                theCmd.Parameters.Add("@DoubleValue", DbType.Double)

                theCmd.Parameters("@IDInWBS").Value = lineID
                theCmd.Parameters("@VarName").Value = variableInfo.VarName
                theCmd.Parameters("@Type").Value = variableInfo.VarType

                Select Case variableInfo.VarType
                    Case EGlobalVarType.TypeString
                        theCmd.Parameters("@StringValue").Value = variableInfo.Value.ToString
                        theCmd.Parameters("@DoubleValue").Value = 0
                    Case EGlobalVarType.TypeNumeric
                        theCmd.Parameters("@DoubleValue").Value = CDbl(variableInfo.Value)
                        theCmd.Parameters("@StringValue").Value = ""
                    Case EGlobalVarType.TypeDate
                        theCmd.Parameters("@DoubleValue").Value = CDate(variableInfo.Value).ToOADate
                        theCmd.Parameters("@StringValue").Value = ""
                End Select

                theCmd.ExecuteNonQuery()

                Me.MustBeSaved = True
                HasChanged = True
            End If



        End If

        theCmd.Dispose()
        resetBufferForWBSVariables()
        If HasChanged Then
            ' This variable has changed

            ' NAME can change variables : we must be cautious
            If variableInfo.VarName.ToUpper.Trim = "QEVAL" OrElse variableInfo.VarName.ToUpper.Trim = "WBV_QEVAL" Then ' QEVAL an be used indirectly too
                FlagAllRowsAsDirty(wBSHexID)
            Else
                ' For other variables, only Minutes rows whose quantity formula mentions the
                ' variable (and their sets) are flagged.
                FlagRowsHavingFormulasInQuantityAsDirty(wBSHexID, variableInfo.VarName)
            End If
        End If
        Return HasChanged
    End Function

    ''' <summary>
    ''' Calls CreateEstimateTable for LocalVars and LocalVarsFromWorkbooks. Each call has its own
    ''' empty Catch, so a failure on the first does not stop the second and no error reaches the
    ''' caller.
    ''' </summary>
    Public Sub FixDowngradeBugFor719to718()
        resetBufferForWBSVariables()
        Dim TheCmd As New SQLiteCommand(EstimateConnection)
        Try
            Common.CreateEstimateTable("LocalVars", TheCmd, True)
        Catch

        End Try
        Try
            Common.CreateEstimateTable("LocalVarsFromWorkbooks", TheCmd, True)
        Catch
        End Try
        TheCmd.Dispose()
    End Sub

    Private Function GetLastRowOfSet(taskIndex As String, headingRowOfTheSet As Integer) As Integer
        '       Get total number of lines for this set
        Dim TheCmd As New SQLiteCommand(EstimateConnection)
        ' Reads lines from the heading onward in order, so the first row read must be the heading
        ' itself.
        TheCmd.CommandText = "SELECT LineNumber, SetDepth FROM Minutes WHERE ProgressStatementItBelongs = " & Me.ProgressStatement & " AND TaskIndex = @taskIndex AND LineNumber >= " & headingRowOfTheSet.ToString & " ORDER BY LineNumber"
        TheCmd.Parameters.AddWithValue("@taskIndex", taskIndex)
        Dim theReader As SQLiteDataReader = TheCmd.ExecuteReader
        If theReader.HasRows Then
            Dim HasFoundHeadingRow As Boolean = False
            Dim HasFoundRowOfTheSet As Boolean = False
            Dim BottomSetSoFar, hRLevel As Integer
            While theReader.Read
                Dim theLineNumber As Integer = theReader.GetInt32(theReader.GetOrdinal("LineNumber"))
                Dim aSetDepth As Long = theReader.GetInt32(theReader.GetOrdinal("SetDepth"))
                If HasFoundHeadingRow = True Then
                    'Look for the lowest line that is at least one level lower than the head level, one step lower than previous verified line,
                    ' and following a line that is BOTH at the same level as the set return line *AND* greater than the value of the top row
                    If HasFoundRowOfTheSet Then
                        ' After the first member, lines must stay consecutive and deeper than the
                        ' heading. The first line that breaks this ends the set at the previous
                        ' line.
                        If aSetDepth > hRLevel AndAlso theLineNumber = BottomSetSoFar + 1 Then
                            BottomSetSoFar = theLineNumber
                            Continue While
                        Else
                            '   Check Line number known, return 
                            theReader.Close()
                            TheCmd.Dispose()
                            Return BottomSetSoFar
                        End If
                    Else
                        ' The line right after the heading must be exactly one level deeper, or
                        ' the heading has no set and the result is -1.
                        If theLineNumber = headingRowOfTheSet + 1 AndAlso aSetDepth = hRLevel + 1 Then
                            HasFoundRowOfTheSet = True
                            BottomSetSoFar = theLineNumber
                            Continue While
                        Else
                            Exit While
                        End If
                    End If
                Else
                    'Continue the loop until the head Row Is reached
                    If theLineNumber = headingRowOfTheSet Then
                        HasFoundHeadingRow = True
                        hRLevel = aSetDepth
                        ' A heading at depth 0 or less cannot open a set.
                        If hRLevel < 1 Then
                            Exit While
                        End If
                    Else
                        Exit While
                    End If
                End If
            End While
            ' Reached when the data runs out while still inside the set, so the last member found
            ' is returned.
            If BottomSetSoFar > 0 Then
                theReader.Close()
                TheCmd.Dispose()
                Return BottomSetSoFar
            End If
        End If

        '##########   otherwise return a simple task
        theReader.Close()
        TheCmd.Dispose()
        Return -1
    End Function
    Private Sub FlagRowFromToAsDirty(taskIndex As String, topLineNumber As Integer, bottomLineNumber As Integer, ByRef cmd As SQLiteCommand)
        ' Sets both dirty flags on lines topLineNumber through bottomLineNumber, inclusive, of one
        ' task. The final condition skips rows that already have both flags set.
        cmd.CommandText = "UPDATE Minutes SET DataIsWrong = 1, SellingDataIsWrong = 1 WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND TaskIndex = @taskIndex AND LineNumber >= " & topLineNumber.ToString & " AND LineNumber <= " & bottomLineNumber.ToString & " AND (DataIsWrong <> 1 OR SellingDataIsWrong <> 1)"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@taskIndex", taskIndex)
        cmd.ExecuteNonQuery()
    End Sub
    Private Sub FlagIndividualRowAsDirty(rowID As Long, ByRef cmd As SQLiteCommand)
        ' Unlike the range version, this does not clear parameters. The statement uses none, so a
        ' leftover @taskIndex is simply unused.
        cmd.CommandText = "UPDATE Minutes SET DataIsWrong = 1, SellingDataIsWrong = 1 WHERE RowID = " & rowID.ToString & " AND (DataIsWrong <> 1 OR SellingDataIsWrong <> 1)"
        cmd.ExecuteNonQuery()
    End Sub

    Public Sub FlagAllRowsAsDirty(TheHexID As String)
        Dim TheCmd As New SQLiteCommand(Me.EstimateConnection)
        ' LIKE on the significant part plus "%" reaches the item and all its descendants, limited
        ' to line numbers 0 to 10000.
        TheCmd.CommandText = "UPDATE Minutes SET DataIsWrong = 1, SellingDataIsWrong = 1 WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND TaskIndex LIKE @hexPrefix AND LineNumber >= 0 AND LineNumber <= 10000 AND (DataIsWrong <> 1 OR SellingDataIsWrong <> 1)"
        TheCmd.Parameters.AddWithValue("@hexPrefix", CommonFunctions.GetSignificantPart(TheHexID) & "%")
        TheCmd.ExecuteNonQuery()
        TheCmd.Dispose()
    End Sub
    Public Sub FlagRowsHavingFormulasInQuantityAsDirty(theHexID As String, variableName As String)
        ' Does nothing unless formula-driven quantities are enabled for this estimate.
        If Not Me.mustHandleFormulaOnQuantity Then Return
        Dim TheCmd As New SQLiteCommand(Me.EstimateConnection)
        Dim strForLookingUpQuery As New SQLiteCommand(Me.EstimateConnection)

        ' Formulas refer to variables as a bracketed uppercase name without "WBV_". For example,
        ' "WBV_Width" is searched as "[WIDTH]". Replace removes every occurrence of "WBV_", not
        ' only the prefix.
        Dim strsearchedVarInFormula As String = "[" & variableName.ToUpper.Replace("WBV_".ToUpper, "") & "]"

        Dim strExtraForQuery As String = ""
        ' Depending on DatabaseOfEstimate and Hat, rows with the fixed TaskIndex values 'YYYY…'
        ' and/or 'ZZZZ…' are searched in addition to the prefix.
        If Me.DatabaseOfEstimate And Not Hat Then
            strExtraForQuery = " OR TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY'"
        ElseIf Not Me.DatabaseOfEstimate And Hat Then
            strExtraForQuery = " OR TaskIndex = 'ZZZZZZZZZZZZZZZZZZZZZZZZ'"
        ElseIf DatabaseOfEstimate And Hat Then
            strExtraForQuery = " OR TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' OR TaskIndex = 'ZZZZZZZZZZZZZZZZZZZZZZZZ'"
        End If


        strForLookingUpQuery.CommandText = "SELECT m.TaskIndex, m.LineNumber, m.RowID, m.SetDepth, d.textValue AS formulaDATA FROM Minutes m LEFT JOIN DataMinutesExtended d ON m.RowID = d.IDInMinutes AND d.ColumnID = 'FORMULA_FOR_QUANTITY' WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND (TaskIndex LIKE @hexPrefix" & strExtraForQuery & ") AND LineNumber > 0 AND UPPER(formulaDATA) LIKE @searchedVar"
        strForLookingUpQuery.Parameters.AddWithValue("@hexPrefix", CommonFunctions.GetSignificantPart(theHexID) & "%")
        strForLookingUpQuery.Parameters.AddWithValue("@searchedVar", "%" & strsearchedVarInFormula & "%")

        Dim theReader As SQLiteDataReader = strForLookingUpQuery.ExecuteReader
        If theReader.HasRows Then
            While theReader.Read
                Dim taskIndex As String = theReader.GetString(theReader.GetOrdinal("TaskIndex"))
                Dim theLineNumber As Integer = theReader.GetInt32(theReader.GetOrdinal("LineNumber"))
                Dim theRowID As Long = theReader.GetInt64(theReader.GetOrdinal("RowID"))
                Dim theSetDepth As Long = theReader.GetInt32(theReader.GetOrdinal("SetDepth"))
                '================
                If theSetDepth > 0 Then
                    Dim bottomROw = GetLastRowOfSet(taskIndex, theLineNumber)
                    If bottomROw = -1 Then
                        ' Two commands are used so flag updates can run while the lookup reader is
                        ' still open on the same connection.
                        FlagIndividualRowAsDirty(theRowID, TheCmd)
                    Else
                        FlagRowFromToAsDirty(taskIndex, theLineNumber, bottomROw, TheCmd)
                    End If
                Else
                    FlagIndividualRowAsDirty(theRowID, TheCmd)
                End If
            End While
            theReader.Close()
        End If
        If Not theReader.IsClosed Then theReader.Close()
        TheCmd.Dispose()
        strForLookingUpQuery.Dispose()
    End Sub
    '--------------------------------------------------------------------------------------------
    '--------------------------------------------------------------------------------------------
    ''' <param name="columnID">column identified</param>
    ''' <param name="idInWBS">ROwID in table BoQ</param>
    ''' <param name="blobIsCompressed"></param>
    ''' <returns>raw data obtained from DB, inflated if demanded to</returns>
    Public Function GetBlobFromDataBOQFreeFields(columnID As String, idInWBS As Long, blobIsCompressed As Boolean) As Byte()
        ' The column ID is escaped by String2SQL and uppercased before being put into the SQL
        ' text. Matching is case-insensitive through UPPER(ColumnID).
        columnID = UCase(CommonFunctions.String2SQL(columnID, True))

        Dim SearchString As String = "Select RowID, UseWhat, AnyDocument FROM DataBoqFreeCols WHERE IDInBoQ = " & idInWBS.ToString & " AND UPPER(ColumnID) = '" & columnID.ToUpper & "'"
        Dim my_da As New SQLiteDataAdapter(SearchString, Me.EstimateConnection)
        Dim my_cb As New SQLiteCommandBuilder(my_da)

        Dim my_dt As New DataTable
        my_da.Fill(my_dt)
        ' No record for this row and column gives Nothing.
        If my_dt.Rows.Count = 0 Then
            my_dt.Dispose()
            my_da.Dispose()
            Return Nothing
        End If

        ' Only UseWhat 2 marks a stored document; any other content gives Nothing. When several
        ' records match, the first one is used.
        Dim whatIsInTheCell As Integer = my_dt.Rows(0).Item("UseWhat")

        Dim UnCompressedByte() As Byte = Nothing
        Dim CompressedByteArray() As Byte = Nothing


        If whatIsInTheCell = 2 Then
            CompressedByteArray = my_dt.Rows(0).Item("AnyDocument")
            If blobIsCompressed Then
                ' Decompressed only when the caller says the blob was stored compressed. Otherwise
                ' the stored bytes are returned as they are.
                UnCompressedByte = MyAPI.InflateByteArray(CompressedByteArray)
            Else
                UnCompressedByte = CompressedByteArray
            End If
        Else
            my_dt.Dispose()
            my_da.Dispose()
            Return Nothing
        End If
        my_dt.Dispose()
        my_da.Dispose()
        Return UnCompressedByte
    End Function

    Public Sub RemoveARecordFromDataBOQFreeCols(columnID As String, idInWBS As Long)
        columnID = UCase(CommonFunctions.String2SQL(columnID, True))
        ' This is DATABASE external.
        ' This can be made lighter than checking existency of data by computation time, but It will not be time bound because it would slow down the application. Therefore we prefer to make it look for prior existency
        If Not Me.TransactionsAreManual Then Me.CommitAndStartInternalTransaction("")
        ' If no record matches, the method returns early and leaves mustrecord unchanged.
        Dim foundRecord As Object = GetCount("FROM DataBoQFreeCols WHERE IDInBoQ = " & idInWBS.ToString & " AND UPPER(ColumnID) = '" & columnID.ToUpper & "'")
        If foundRecord <= 0 Then
            Return
        End If

        Dim theCmd As SQLiteCommand = GetNewCommand()
        ' Deletes every record for this row whose column ID matches without regard to case.
        SQLiteExecNonQuery("DELETE FROM DataBoQFreeCols WHERE IDInBoQ = " & idInWBS.ToString & " AND UPPER(ColumnID) = '" & columnID.ToUpper & "'", theCmd)
        theCmd.Dispose()
        Me.mustrecord = True
    End Sub
    ''' <summary>
    ''' Upsert: if a record for this row and column exists (case-insensitive match), it is
    ''' overwritten; otherwise a new one is added. The command builder supplies the INSERT or UPDATE
    ''' that Update runs.
    ''' </summary>
    Public Sub SaveBlobToDataBoqFreeFields(columnID As String, idInWBS As Long, mustCompressBlobIsCompressed As Boolean, ByRef theByteArray() As Byte)
        columnID = CommonFunctions.String2SQL(columnID, True)
        'theByteArray IS Not COMPRESSED
        If Not Me.TransactionsAreManual Then Me.CommitAndStartInternalTransaction("")

        Dim mydbDataAdapter As New SQLiteDataAdapter("SELECT RowID, ColumnID, UseWhat, IDInBoQ, NumericValues, TextValue, AnyDocument FROM DataBoQFreeCols WHERE IDInBoQ = " & idInWBS.ToString & " AND UPPER(ColumnID) = '" & columnID.ToUpper & "'", Me.EstimateConnection)
        Dim mydbCommandBuilder As New SQLiteCommandBuilder(mydbDataAdapter)

        Dim my_ds As New DataSet

        mydbDataAdapter.Fill(my_ds, "DataBoQFreeCols")
        If my_ds.Tables.Item("DataBoQFreeCols").Rows.Count = 0 Then
            ' An empty row is added when nothing matches, so the same assignments below serve for
            ' both insert and update.
            my_ds.Tables.Item("DataBoQFreeCols").Rows.Add()
        End If
        '###########################
        Dim theByteArrayProcessed() As Byte
        If mustCompressBlobIsCompressed Then
            ' Compression is applied here when requested; the caller passes uncompressed bytes
            ' either way.
            theByteArrayProcessed = MyAPI.CompressByteArray(theByteArray, "MyName")
        Else
            theByteArrayProcessed = theByteArray
        End If
        my_ds.Tables.Item("DataBoQFreeCols").Rows.Item(0).Item("IDInBoQ") = idInWBS
        my_ds.Tables.Item("DataBoQFreeCols").Rows.Item(0).Item("AnyDocument") = theByteArrayProcessed
        my_ds.Tables.Item("DataBoQFreeCols").Rows.Item(0).Item("ColumnID") = columnID
        ' UseWhat 2 is the marker GetBlobFromDataBOQFreeFields requires before it returns
        ' AnyDocument, so the numeric and text columns are reset to 0 and "".
        my_ds.Tables.Item("DataBoQFreeCols").Rows.Item(0).Item("UseWhat") = 2
        my_ds.Tables.Item("DataBoQFreeCols").Rows.Item(0).Item("NumericValues") = 0
        my_ds.Tables.Item("DataBoQFreeCols").Rows.Item(0).Item("TextValue") = ""

        mydbDataAdapter.Update(my_ds, "DataBoQFreeCols")
        ' Marks the estimate as having changes to record once the update has run.
        Me.mustrecord = True
        my_ds.Dispose()
        mydbDataAdapter.Dispose()


    End Sub

End Class
End Namespace
