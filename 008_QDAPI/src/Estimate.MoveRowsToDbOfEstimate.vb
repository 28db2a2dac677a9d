Imports System.Data.SQLite

Namespace QDAPI
    Partial Public Class Estimate
        Implements IDisposable

        ''' <summary>
        ''' Moves a WBS task record-set, or just one row of it, to the estimate
        ''' </summary>
        ''' <param name="theTaskIndexOfRows"></param>
        ''' <param name="newInternalArticleName"></param>
        ''' <param name="firstAvailableLineInDB"></param>
        ''' <param name="moveEntireMinute"></param>
        ''' <param name="firstRowInSource"></param>
        ''' <param name="nrRowsInSource"></param>
        ''' <param name="lastRowToFlagWrong"></param>
        ''' <returns></returns>
        Public Function MoveRowsFromMinuteToDatabaseOfEstimate(ByVal theTaskIndexOfRows As String, ByVal newInternalArticleName As String _
                                                           , ByVal firstAvailableLineInDB As Integer, ByVal moveEntireMinute As Boolean _
                                                           , ByVal firstRowInSource As Integer, ByVal nrRowsInSource As Integer _
                                                           , ByVal lastRowToFlagWrong As Integer) As Boolean

            ' Without an estimate database nothing is changed and False is returned.
            If Not DatabaseOfEstimate Then Return False

            Dim sqlCmd As Object = New System.Data.SQLite.SQLiteCommand(EstimateConnection)
            ' Single quotes are doubled because these values are spliced into SQL string literals.
            ' Nothing is treated as "".
            Dim theTaskIndexForSql As String = If(theTaskIndexOfRows, "").Replace("'", "''")
            Dim theArticleNameForSql As String = If(newInternalArticleName, "").Replace("'", "''")
            Dim theConstructedFormulaForSet As String = ""
            Dim theQEvalForSet As Double = 1.0#
            Dim theSetHasFormulaForQuantityWithQEval As Boolean = False
            Dim unitAndDescriptionForSet = New unitAndDescriptionFromWBS()
            Dim theOrphanRows As Dictionary(Of Integer, Estimate.infoOnOrphanRow) = Nothing
            Dim startingRow As Integer = 0
            Dim lastRow As Integer = 0
            Dim fieldsContents As New Dictionary(Of String, Object)
            Dim theQty As Double = 1
            Dim theDepth As Integer = 0

            If moveEntireMinute Then
                'If the entire minute must be moved we take the data from the headerRow and adjacent to the current task in the WBSTree
                unitAndDescriptionForSet = GetUnitAndDescriptonForWBSTask(theTaskIndexOfRows, 254)

                theOrphanRows = getHeadOfSetRowsAndOrphanRows(theTaskIndexOfRows)

                'We read from line 1 (subtasks rows) to line 9999
                startingRow = 1
                lastRow = 9999

            Else
                'If not we get the data from the minute rows to transfer
                'We only copy fields related to the estimate
                startingRow = firstRowInSource
                lastRow = firstRowInSource + nrRowsInSource - 1


                ' Only estimate-related columns are captured from the first selected row.
                ' Quantity, SetDepth and QuantityPerUnit are added if absent so they always travel
                ' with it.
                For Each column As ColumnDefiner In VarColsMinutes.Values
                    If column.IsHostingOriented AndAlso column.ColumnId <> "KeyInGantt" Then
                        'Those columns are part of the estimate
                        fieldsContents.Add(column.ColumnId, Nothing)
                    End If
                Next

                If Not fieldsContents.ContainsKey(QuantityRep) Then
                    fieldsContents.Add(QuantityRep, Nothing)
                End If

                If Not fieldsContents.ContainsKey("SetDepth") Then
                    fieldsContents.Add("SetDepth", Nothing)
                End If

                'Sometimes quantities change (stocks, concrete amounts, piping)
                If Not fieldsContents.ContainsKey("QuantityPerUnit") Then
                    fieldsContents.Add("QuantityPerUnit", Nothing)
                End If

                GetRowInfo(theTaskIndexOfRows, firstRowInSource, GetRowInfoMode.Fields, _
                                        fieldsContents, False, 0, True, True, KindAndNames.KindAndNames, True)

                'We get if set depth is below zero (indicating set below top level)
                Dim theVarsOfSet As String = ""
                Dim childFieldsContents As New Dictionary(Of String, Object)
                If mustHandleVariablesForSets Then
                    childFieldsContents.Add("VARIABLES_FOR_SETS", Nothing)
                End If
                childFieldsContents.Add("SetDepth", Nothing)

                GetRowInfo(theTaskIndexOfRows, firstRowInSource, GetRowInfoMode.Fields, _
                                        childFieldsContents, False, 0, True, True, KindAndNames.KindAndNames, True)
                ' The depth offset is taken from the first selected row only.
                theDepth = childFieldsContents("SetDepth")

                ' The first selected row's depth d becomes the offset 1-d, which is added to every
                ' selected row later. For example, d=3 gives -2, so that row becomes depth 1 and a
                ' depth-4 child becomes 2. Depth 0 or below leaves the offset at 0.
                If theDepth > 0 Then theDepth = 1 - theDepth

                If mustHandleVariablesForSets Then
                    theVarsOfSet = childFieldsContents("VARIABLES_FOR_SETS")

                    If theVarsOfSet <> "" Then  'Only if set has variables to evaluate
                        ' theQty stays 1 unless the first row carries set variables to evaluate.
                        theQty = GetEvaluatedQuantityFromSetVariables(theVarsOfSet)

                    End If
                End If

            End If

            Dim theWBSVariableDict As Dictionary(Of String, WBSVarInfo) = Nothing

            ' Continue to write or rewrite values of the Wbs variables
            ' It will be written only data for the variables which have
            ' changed, to avoid writing unnecessary data.
            If mustHandleFormulaOnQuantity AndAlso mustHandleVariablesForSets Then
                theWBSVariableDict = GetWBSVariablesForBranchOrTask(theTaskIndexOfRows, False, -1, False)

                For Each keyVarInfo In theWBSVariableDict
                    ' QEval is not propagated as an ordinary set variable. Its value feeds the
                    ' header's QEval entry instead. Exit For is required because the entry has
                    ' just been removed from the dictionary being enumerated.
                    If keyVarInfo.Value.VarName.ToUpper() = "WBV_QEVAL" Then
                        theQEvalForSet = keyVarInfo.Value.Value
                        theSetHasFormulaForQuantityWithQEval = True
                        ' Removing this entry keeps it out of the collection and propagation loops
                        ' below.
                        theWBSVariableDict.Remove(keyVarInfo.Key)
                        Exit For
                    End If
                Next

                If theWBSVariableDict.Count > 0 Then

                    Dim theWBSVarsOfSetOrder As New List(Of String)
                    Dim theRowsVariableUsageDict(MaxViews - 1) As List(Of String)
                    Dim theRowsNewVariablesToWrite As New Dictionary(Of Long, String)

                    Dim j As Integer = 0
                    For j = 0 To 9
                        theRowsVariableUsageDict(j) = New List(Of String)
                    Next

                    ' Rows are read bottom-up (LineNumber DESC), so the variables used by deeper
                    ' rows are collected before the set header above them is reached. The
                    ' exclusive bounds startingRow-1 and lastRow+1 make the range inclusive.
                    Dim sCmdGetMinutes As String = "SELECT Minutes.RowID as RowID, Minutes.LineNumber AS LineNumber, " &
                    "Minutes.SetDepth AS SetDepth, Minutes.ReferenceToInternalArticle AS ReferenceToArticle, " &
                    "dFormulaForQuantity.TextValue AS FormulaForQuantity, dVariablesForSet.TextValue AS VariablesForSet " &
                    "FROM Minutes " &
                    " LEFT JOIN DataMinutesExtended AS dFormulaForQuantity ON Minutes.RowID = dFormulaForQuantity.IDInMinutes AND dFormulaForQuantity.ColumnID = 'FORMULA_FOR_QUANTITY'" &
                    " LEFT JOIN DataMinutesExtended AS dVariablesForSet ON Minutes.RowID = dVariablesForSet.IDInMinutes AND dVariablesForSet.ColumnID = 'VARIABLES_FOR_SETS' " &
                    "WHERE ProgressStatementItBelongs = {0} AND Minutes.TaskIndex = '{1}' AND Minutes.LineNumber > {2} AND Minutes.LineNumber <  {3} " &
                    "ORDER BY Minutes.LineNumber DESC"

                    Dim resultsOfGetMinutes As SQLiteDataReader = GetReader(String.Format(sCmdGetMinutes, Format(TheCurrentProgressStatement, "0") _
                                                                                               , theTaskIndexForSql, (startingRow - 1).ToString() _
                                                                                               , (lastRow + 1).ToString()))

                    If resultsOfGetMinutes.HasRows Then
                        While resultsOfGetMinutes.Read
                            Dim theRowID As Long = resultsOfGetMinutes.GetInt64(resultsOfGetMinutes.GetOrdinal("RowID"))
                            Dim theRowLineNumber As Integer = resultsOfGetMinutes.GetInt32(resultsOfGetMinutes.GetOrdinal("LineNumber"))
                            Dim theRowSetDepth As Integer = resultsOfGetMinutes.GetInt32(resultsOfGetMinutes.GetOrdinal("SetDepth"))
                            resultsOfGetMinutes.GetString(resultsOfGetMinutes.GetOrdinal("ReferenceToArticle"))
                            Dim theFormulaOfQuantity As String = ""
                            If Not IsDBNull(resultsOfGetMinutes("FormulaForQuantity")) Then
                                theFormulaOfQuantity = resultsOfGetMinutes.GetString(resultsOfGetMinutes.GetOrdinal("FormulaForQuantity"))
                            End If

                            Dim theSetVariables As String = ""
                            If Not IsDBNull(resultsOfGetMinutes("VariablesForSet")) Then
                                theSetVariables = resultsOfGetMinutes.GetString(resultsOfGetMinutes.GetOrdinal("VariablesForSet"))
                            End If

                            Dim theNewVariablesForTheSet As String = theSetVariables.Trim

                            Dim theFormulaUpper As String = theFormulaOfQuantity.ToUpper()

                            'We collect the set of variables present in the formula
                            Dim theRowVarInfoItems As New List(Of String)
                            For Each keyId As String In theWBSVariableDict.Keys
                                ' The key's first four characters are dropped. The remainder, in
                                ' square brackets, is how a formula refers to the variable,
                                ' compared case-insensitively.
                                If keyId.Length > 4 Then
                                    Dim theVarName As String = keyId.Substring(4).ToUpper().Trim
                                    If theFormulaUpper.Contains("[" & theVarName & "]") Then
                                        theRowVarInfoItems.Add(keyId)
                                    End If
                                End If
                            Next

                            ' A row at depth d receives the variables gathered from the depth d+1
                            ' rows below it. Only those not already named in its own
                            ' VARIABLES_FOR_SETS are appended, so the stored text stays minimal.
                            If theRowSetDepth > 0 Then
                                If theRowsVariableUsageDict(theRowSetDepth).Count > 0 Then

                                    ' There are sets below, Grub the variables used in the set (theSetVariables)
                                    ' and add to it the variables defined above that are not already present
                                    ' in the theSetVariables (To write the minimal info)

                                    For Each varId As String In theRowsVariableUsageDict(theRowSetDepth)
                                        If varId.Length > 4 Then
                                            Dim varName As String = varId.Substring(4).Trim()
                                            If Not theNewVariablesForTheSet.ToUpper().Contains("[" & varName.ToUpper() & "]") Then
                                                If theWBSVariableDict.ContainsKey(varId) Then
                                                    Dim theVarInfo As WBSVarInfo = theWBSVariableDict(varId)

                                                    'New data for that variable in the current set
                                                    theNewVariablesForTheSet += ";" & varName & "="

                                                    Select Case theVarInfo.VarType
                                                        Case EGlobalVarType.TypeNumeric
                                                            ' The value is written with "." as the decimal
                                                            ' separator whatever the locale, so 2,5 in a comma
                                                            ' locale is stored as 2.5. Dates are stored as OLE
                                                            ' Automation day numbers.
                                                            theNewVariablesForTheSet += CDbl(theVarInfo.Value).ToString.Replace(Common.DecimalSeparator, ".")
                                                        Case EGlobalVarType.TypeString
                                                            theNewVariablesForTheSet += """" & theVarInfo.Value & """"
                                                        Case EGlobalVarType.TypeDate
                                                            theNewVariablesForTheSet += CDate(theVarInfo.Value).ToOADate().ToString.Replace(Common.DecimalSeparator, ".")
                                                    End Select
                                                End If
                                            End If
                                        End If
                                    Next

                                    ' This drops the leading separator left when the row had no
                                    ' variables of its own, so ";A=2;B=3" becomes "A=2;B=3".
                                    If theNewVariablesForTheSet.StartsWith(";") Then theNewVariablesForTheSet = (theNewVariablesForTheSet & " ").Substring(1).Trim()

                                    If theNewVariablesForTheSet <> "" Then
                                        theRowsNewVariablesToWrite.Add(theRowID, theNewVariablesForTheSet)

                                    End If

                                    ' The usage for this depth is cleared once consumed, so it
                                    ' cannot also be attached to a later sibling header at the
                                    ' same depth higher up.
                                    theRowsVariableUsageDict(theRowSetDepth).Clear()
                                End If
                            End If

                            ' theOrphanRows is filled only when moving the whole minute, and
                            ' AndAlso stops the lookup from running when it is Nothing.
                            If moveEntireMinute AndAlso theOrphanRows.ContainsKey(theRowLineNumber) Then ' Do only for header/orphan rows

                                'For header row
                                For Each varId As String In theRowVarInfoItems
                                    If Not theWBSVarsOfSetOrder.Contains(varId) Then
                                        theWBSVarsOfSetOrder.Add(varId)
                                    End If
                                Next

                            ElseIf theRowSetDepth > 1 Then
                                'Entry condition. We wish to know that the current row
                                'is a zero-depth-row above or below a deep zero row.
                                'ONLY in this case the variables will propagate to upper levels
                                'Upper rows format to fit later in the setHeader row:
                                For Each varId As String In theRowVarInfoItems
                                    ' A row deeper than 1 passes its formula variables up one
                                    ' level, where the enclosing header will pick them up. Rows at
                                    ' depth 1 pass nothing upward.
                                    If Not theRowsVariableUsageDict(theRowSetDepth - 1).Contains(varId) Then
                                        theRowsVariableUsageDict(theRowSetDepth - 1).Add(varId)
                                    End If
                                Next
                            End If

                        End While

                    End If

                    resultsOfGetMinutes.Close()

                    For Each theRowPair As KeyValuePair(Of Long, String) In theRowsNewVariablesToWrite
                        AdjustStringFieldInDataMinuteExtended(sqlCmd, "VARIABLES_FOR_SETS", theRowPair.Value, theRowPair.Key, False, False)
                    Next

                    ' Variables are appended in the order they were first met in header rows,
                    ' which is bottom-up because of the DESC read.
                    For Each theVarId As String In theWBSVarsOfSetOrder
                        If theWBSVariableDict.ContainsKey(theVarId) Then
                            Dim theVarInfo As WBSVarInfo = theWBSVariableDict(theVarId)
                            Dim varName As String = theVarInfo.VarName.Trim().Substring(4)

                            theConstructedFormulaForSet += ";" & varName & "="

                            Select Case theVarInfo.VarType
                                Case EGlobalVarType.TypeNumeric
                                    theConstructedFormulaForSet += CDbl(theVarInfo.Value).ToString.Replace(Common.DecimalSeparator, ".")
                                Case EGlobalVarType.TypeString
                                    theConstructedFormulaForSet += """" & theVarInfo.Value & """"
                                Case EGlobalVarType.TypeDate
                                    theConstructedFormulaForSet += CDate(theVarInfo.Value).ToOADate().ToString.Replace(Common.DecimalSeparator, ".")
                            End Select
                        End If
                    Next

                    If theConstructedFormulaForSet.StartsWith(";") Then theConstructedFormulaForSet = (theConstructedFormulaForSet & " ").Substring(1).Trim()
                End If

                If moveEntireMinute AndAlso theQEvalForSet <> 1 Then

                    ' QEval is prepended only when it differs from 1. For example, 2.5 and "A=3"
                    ' give "QEval=2.5;A=3", and an empty list gives "QEval=2.5;".
                    theConstructedFormulaForSet = "QEval=" & (theQEvalForSet.ToString.Replace(Common.DecimalSeparator, ".")) & ";" & theConstructedFormulaForSet

                End If

            End If

            Try
                ' Some value has been written in the WBS that cannot be reflected
                ' in the current minute (For example a 0 quantity)
                If Not moveEntireMinute AndAlso lastRowToFlagWrong >= firstRowInSource Then

                    ' Rows from firstRowInSource through lastRowToFlagWrong are marked for
                    ' recalculation. An embedded sheet is flagged only where one exists.
                    sqlCmd.CommandText = String.Format("UPDATE Minutes SET DataIsWrong = 1, SellingDataIsWrong = 1, EmbeddedExcelNeedsCalc = CASE WHEN EmbeddedExcel is Null THEN 0 ELSE 1 END" _
                                       & " WHERE ProgressStatementItBelongs = {0} AND TaskIndex = '{1}' AND LineNumber > {2} AND LineNumber < {3}" _
                                       , Format(TheCurrentProgressStatement, "0"), theTaskIndexForSql, (firstRowInSource - 1).ToString(), (lastRowToFlagWrong + 1).ToString())
                    sqlCmd.ExecuteNonQuery()
                End If

                Dim sCmdGetMinutes As String = "SELECT RowID, LineNumber, SetDepth, Quantity, QuantityPerUnit FROM Minutes " _
                                    & "WHERE ProgressStatementItBelongs = {0} AND TaskIndex = '{1}' AND LineNumber > {2} AND LineNumber < {3} ORDER BY LineNumber"

                Dim resultOfSetDepthQuery As SQLiteDataReader = GetReader(String.Format(sCmdGetMinutes, Format(TheCurrentProgressStatement, "0") _
                                                                                           , theTaskIndexForSql, (startingRow - 1).ToString() _
                                                                                           , (lastRow + 1).ToString()))

                Dim theRowSetDepth As New Dictionary(Of Long, Integer)
                Dim theRowQuantityPerUnit As New Dictionary(Of Long, Double)

                'Following change aganst subtraction of rows apply when the first row is an empty row, so not executed if a header row is on the
                'first row
                Dim setDepthSubtraction As Integer = 0   'This one is relative (to the depth of first row) when moving entire minute

                If resultOfSetDepthQuery.HasRows Then
                    Dim theRowID As Long
                    Dim theRowLineNumber As Integer
                    Dim theSetDepth As Integer
                    Dim theQuantity As Double
                    Dim theQuantityPerUnit As Double

                    'The default depth of first row calculated once we get the true quantity value of it
                    'When moving a complete minute, we process this row differently and we compute setDepthSubtraction
                    'we have not to process it as any other row, and are not considered when getLatestZero
                    'Only at the end, when write to DB table Minutes we write the header and adjust row lineNumeber (substract rows)
                    While resultOfSetDepthQuery.Read
                        theRowID = resultOfSetDepthQuery.GetInt64(resultOfSetDepthQuery.GetOrdinal("RowID"))
                        theRowLineNumber = resultOfSetDepthQuery.GetInt32(resultOfSetDepthQuery.GetOrdinal("LineNumber"))
                        theSetDepth = resultOfSetDepthQuery.GetInt32(resultOfSetDepthQuery.GetOrdinal("SetDepth"))
                        theQuantity = resultOfSetDepthQuery.GetDouble(resultOfSetDepthQuery.GetOrdinal("Quantity"))
                        theQuantityPerUnit = resultOfSetDepthQuery.GetDouble(resultOfSetDepthQuery.GetOrdinal("QuantityPerUnit"))

                        ' As above, AndAlso keeps theOrphanRows from being touched when only a
                        ' selection is moved.
                        If moveEntireMinute AndAlso theOrphanRows.ContainsKey(theRowLineNumber) Then 'do only for header/orphan rows
                            'Next code/comments oly applies to row zero when depth normalization happens
                            'When the first row is a set zero or set header with depth >=1.
                            'If there are rows below, insert depth of those rows as 1 (this part is automatic)
                            'If the first row to chage depth is the first row of the minute
                            'the depth subtraction will be automatically applied when rewriting lineNumbers
                            setDepthSubtraction = 2 - theSetDepth

                            If setDepthSubtraction <> 0 Then
                                theRowSetDepth.Add(theRowID, 2)

                            End If

                            'If Quantity Representative is something else add automatically to diffs
                            If QuantityRep <> "Quantity" Then
                                ' When the quantity lives in another column, it is read from
                                ' DataMinutesExtended, and a missing value counts as 0.
                                Dim newReader As SQLiteDataReader = GetReader("SELECT NumericValues FROM DataMinutesExtended WHERE IDInMinutes = " & theRowID.ToString & " AND ColumnID = '" & If(QuantityRep, "").Replace("'", "''") & "'")
                                Dim theRepQty As Double = 0.0#
                                If newReader.HasRows Then
                                    newReader.Read()
                                    theRepQty = newReader.GetDouble(newReader.GetOrdinal("NumericValues"))
                                End If
                                newReader.Close()
                                theQuantity = theRepQty
                            End If

                            'Add to dictionary if QuantityPerUnit different than quantity
                            If theQuantityPerUnit <> theQuantity Then
                                theRowQuantityPerUnit.Add(theRowID, theQuantity)
                            End If

                        Else
                            If Not moveEntireMinute Then

                                ' A single moved row becomes a depth-0 row regardless of its
                                ' former depth.
                                If nrRowsInSource = 1 Then
                                    'Row will be a zero-depth row
                                    theRowSetDepth.Add(theRowID, 0)
                                Else
                                    'Row must increase one extra set depth level and never has to be
                                    'below depth zero.

                                    theRowSetDepth.Add(theRowID, theSetDepth + theDepth)
                                End If

                            ElseIf setDepthSubtraction <> 0 Then
                                theRowSetDepth.Add(theRowID, theSetDepth + setDepthSubtraction)
                            End If

                        End If

                    End While

                    resultOfSetDepthQuery.Close()

                    For Each kvp As KeyValuePair(Of Long, Integer) In theRowSetDepth
                        sqlCmd.CommandText = String.Format("UPDATE Minutes SET SetDepth = {0} WHERE RowID = {1}" _
                                                           , kvp.Value.ToString, kvp.Key.ToString)

                        sqlCmd.ExecuteNonQuery()
                    Next

                    For Each kvp As KeyValuePair(Of Long, Double) In theRowQuantityPerUnit
                        sqlCmd.CommandText = String.Format("UPDATE Minutes SET QuantityPerUnit = {0} WHERE RowID = {1}" _
                                                           , kvp.Value.ToString.Replace(Common.DecimalSeparator, "."), kvp.Key.ToString)

                        sqlCmd.ExecuteNonQuery()
                    Next

                End If

                resultOfSetDepthQuery.Close()

                'We move the rows to be moved out of the range source of the minute
                'To do this, we make the line number be > 10000

                sqlCmd.CommandText = String.Format("UPDATE Minutes SET LineNumber = LineNumber + 10000 WHERE ProgressStatementItBelongs = {0} AND TaskIndex = '{1}' AND LineNumber > {2} AND LineNumber < {3}" _
                                                   , Format(TheCurrentProgressStatement, "0"), theTaskIndexForSql, (startingRow - 1).ToString(), (lastRow + 1).ToString())

                sqlCmd.ExecuteNonQuery()

                ' Initial cleaning
                If moveEntireMinute Then
                    'Creates only in the WBS (number of subtasks defined)
                    'Or sets in WBS (minimumNumberOfSets)
                    CheckAndCreateDefaultRows(theTaskIndexOfRows)

                    'Only the first one must create an internal article
                    sqlCmd.CommandText = String.Format("UPDATE Minutes SET ReferenceToInternalArticle = '{0}', DataIsWrong = 1, SellingDataIsWrong = 1, EmbeddedExcelNeedsCalc = CASE WHEN EmbeddedExcel is Null THEN 0 ELSE 1 END" _
                                                       & " WHERE ProgressStatementItBelongs = {1} AND TaskIndex = '{2}' AND LineNumber = 1" _
                                                       , theArticleNameForSql, Format(TheCurrentProgressStatement, "0"), theTaskIndexForSql)

                    sqlCmd.ExecuteNonQuery()

                Else
                    If nrRowsInSource > 1 Then
                        'We put free space for insertion, only if there are rows left

                        sqlCmd.CommandText = String.Format("UPDATE Minutes SET LineNumber = LineNumber - {0} WHERE ProgressStatementItBelongs = {1} AND TaskIndex = '{2}' AND LineNumber > {3} AND LineNumber < 10000" _
                                                           & " ORDER BY LineNumber ASC" _
                                                           , (nrRowsInSource - 1).ToString(), Format(TheCurrentProgressStatement, "0"), theTaskIndexForSql _
                                                           , lastRow.ToString())

                    End If

                    'Original rows eliminated. Write new row (the row is ALWAYS a single row, because
                    'rows from a being moved, are nested making a train and come together always in the same task
                    sqlCmd.CommandText = String.Format("INSERT INTO Minutes (Guid, TaskIndex, LineNumber, DataIsWrong, SellingDataIsWrong, ProgressStatementItBelongs, ReferenceToInternalArticle, Quantity)" _
                        & " VALUES (HEX(RANDOMBLOB(16)),'{0}', {1}, 1, 0, {2}, '{3}', {4})" _
                            , theTaskIndexForSql, startingRow.ToString, Format(TheCurrentProgressStatement, "0"), theArticleNameForSql, 1)
                    sqlCmd.ExecuteNonQuery()

                End If

                'We put stuff out of the way too...
                sqlCmd.CommandText = String.Format("UPDATE Minutes SET TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' WHERE ProgressStatementItBelongs = {0} AND TaskIndex = '{1}' AND LineNumber > 10000", Format(TheCurrentProgressStatement, "0"), theTaskIndexForSql)
                sqlCmd.ExecuteNonQuery()

                'Here the movement of subtask data has finished
                Dim theRowsToSubtractFromLineNumber As Integer = 0

                Dim makeRoomInMinute As Integer
                If moveEntireMinute Then
                    sqlCmd.CommandText = "INSERT INTO Minutes (Guid, TaskIndex, LineNumber, DataIsWrong, SellingDataIsWrong, ProgressStatementItBelongs, Quantity, InternalArticleName, SetDepth)" _
                            & " VALUES (HEX(RANDOMBLOB(16)),'YYYYYYYYYYYYYYYYYYYYYYYY', " & firstAvailableLineInDB.ToString & ", 1, 0, " & TheCurrentProgressStatement & ", 1" _
                            & ", '" & theArticleNameForSql & "', 1)"
                    sqlCmd.ExecuteNonQuery()

                    makeRoomInMinute = 10000 - firstAvailableLineInDB
                Else
                    ' It is mandatory to substract this difference
                    ' because the movement of rows taken into account
                    ' copied rows of table Minutes but not data of
                    ' table DataMinutesExtended which will alter the
                    ' order of table Minutes (And both MUST be in sinc)

                    makeRoomInMinute = 10000 + firstRowInSource - firstAvailableLineInDB

                End If

                ' Only parked rows of the shared index are shifted. Its existing rows below 10000,
                ' including a header just inserted at firstAvailableLineInDB, keep their lines.
                sqlCmd.CommandText = String.Format("UPDATE Minutes SET LineNumber = LineNumber - {0} WHERE ProgressStatementItBelongs = {1} AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND LineNumber > 10000" _
                                                   , makeRoomInMinute.ToString, Format(TheCurrentProgressStatement, "0"))
                sqlCmd.ExecuteNonQuery()

                If moveEntireMinute Then

                    'Now we write the new data, we write the header data
                    Dim importantFieldsContents = New Dictionary(Of String, Object)
                    importantFieldsContents.Add("Description", unitAndDescriptionForSet.description)
                    importantFieldsContents.Add("Unit", unitAndDescriptionForSet.unit)
                    ' The article header always gets quantity 1 and depth 1.
                    importantFieldsContents.Add(QuantityRep, 1)
                    importantFieldsContents.Add("SetDepth", 1)

                    If mustHandleFormulaOnQuantity AndAlso mustHandleVariablesForSets AndAlso theConstructedFormulaForSet <> "" Then
                        importantFieldsContents.Add("VARIABLES_FOR_SETS", theConstructedFormulaForSet)
                    End If

                    WriteRowInfo(importantFieldsContents, "YYYYYYYYYYYYYYYYYYYYYYYY", firstAvailableLineInDB, False, True, True, False, False, False, False, False)

                    'Write rows in the same manner to the task.
                    'Only left the quantity.
                    ' When moving an entire minute the surpressed field is not
                    ' written by default by WriteRowInfo routine.

                    importantFieldsContents.Clear()
                    importantFieldsContents.Add(QuantityRep, 1)

                    If mustHandleFormulaOnQuantity And theSetHasFormulaForQuantityWithQEval Then
                        ' The task's quantity then follows the QEval variable carried in the
                        ' article's set variables.
                        importantFieldsContents.Add("FORMULA_FOR_QUANTITY", "[QEval]")

                    End If

                    WriteRowInfo(importantFieldsContents, theTaskIndexOfRows, 1, False, True, True, False, False, False, False, False)

                Else
                    Dim importantFieldsContents = New Dictionary(Of String, Object)
                    importantFieldsContents.Add("InternalArticleName", newInternalArticleName)
                    importantFieldsContents.Add(QuantityRep, theQty)

                    If mustHandleFormulaOnQuantity AndAlso mustHandleVariablesForSets AndAlso theConstructedFormulaForSet <> "" Then
                        importantFieldsContents.Add("VARIABLES_FOR_SETS", theConstructedFormulaForSet)
                    End If

                    WriteRowInfo(importantFieldsContents, "YYYYYYYYYYYYYYYYYYYYYYYY", firstAvailableLineInDB, False, True, True, False, False, False, False, False)

                    ' Empty formulas and zero evaluated quantities are left out, so they are not
                    ' written back onto the new row.
                    If mustHandleFormulaOnQuantity _
                            AndAlso fieldsContents("FORMULA_FOR_QUANTITY").ToString.Trim = "" Then
                        fieldsContents.Remove("FORMULA_FOR_QUANTITY")
                    End If

                    If mustHandleEvaluatedQuantity AndAlso fieldsContents("EVALUATED_QUANTITY") = 0 Then
                        fieldsContents.Remove("EVALUATED_QUANTITY")
                    End If

                    'We write down the complete information as registered in fieldsContents
                    WriteRowInfo(fieldsContents, theTaskIndexOfRows, firstRowInSource, False, True, True, False, False, False, False, False)

                    ' This must run before the task's rows are parked above 10000 below, otherwise
                    ' those rows would be deleted too.
                    sqlCmd.CommandText = String.Format("DELETE FROM Minutes WHERE ProgressStatementItBelongs = {0} AND TaskIndex = '{1}' AND LineNumber > 9999" _
                                , Format(TheCurrentProgressStatement, "0"), theTaskIndexForSql)
                    sqlCmd.ExecuteNonQuery()

                    sqlCmd.CommandText = String.Format("UPDATE Minutes SET LineNumber = LineNumber + 10000 WHERE ProgressStatementItBelongs = {0} AND TaskIndex = '{1}' AND LineNumber > {2}" _
                                                           , Format(TheCurrentProgressStatement, "0"), theTaskIndexForSql, firstRowInSource.ToString)
                    sqlCmd.ExecuteNonQuery()

                    'Move the rows to be moved out of the range of the minute
                    'To do this, we make the line number be > 10000

                    theRowsToSubtractFromLineNumber = lastRow - firstRowInSource

                    sqlCmd.CommandText = String.Format("UPDATE Minutes SET LineNumber = LineNumber - (10000 + {0}) WHERE ProgressStatementItBelongs = {1} AND TaskIndex = '{2}' AND LineNumber > {3}" _
                                                           , theRowsToSubtractFromLineNumber.ToString _
                                                           , Format(TheCurrentProgressStatement, "0"), theTaskIndexForSql, firstRowInSource.ToString)
                    sqlCmd.ExecuteNonQuery()

                End If

                If DbaseTree IsNot Nothing Then
                    MustAdaptDbaseTree = True
                End If

                ' Recalculation runs only after every line number and depth change has been
                ' written.
                ComputeTask(theTaskIndexOfRows, False, False)

                Return True

            Catch ex As Exception
                ' On failure the user is told and False is returned. The Finally block still
                ' clears parked rows.
                Common.MsgBox(My.Resources.CannotMoveToBase & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "", 0)

                Return False
            Finally

                'Removes much information already merged from the temporal estudy to main DB estudy
                sqlCmd.CommandText = String.Format("DELETE FROM Minutes WHERE ProgressStatementItBelongs = {0} AND TaskIndex = '{1}' AND LineNumber > 9999" _
                                            , Format(TheCurrentProgressStatement, "0"), theTaskIndexForSql)
                sqlCmd.ExecuteNonQuery()

                sqlCmd.CommandText = String.Format("DELETE FROM Minutes WHERE ProgressStatementItBelongs = {0} AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND LineNumber > 9999" _
                            , Format(TheCurrentProgressStatement, "0"))
                sqlCmd.ExecuteNonQuery()

                sqlCmd.Dispose()

            End Try

        End Function

    End Class

End Namespace
