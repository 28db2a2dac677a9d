Imports System.Data.SQLite
Imports LorsaTro.Common
Imports LorsaTro.DataManagement
Imports System.Math
Imports System.Text
Imports GemBox.Document
Imports GemBox.Spreadsheet


Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable


#Region "Methods"
    ''' <summary>
    ''' This method recalculates quantities, per-unit values, evaluated quantities, quantity
    ''' formulas and header flags for the lines of one task within a line range. Changes are queued
    ''' while reading and written afterwards. It returns True only if at least one write was
    ''' counted.
    ''' </summary>
    Public Function AdaptQuantitiesInSets2(taskIndex As String, startingRow As Integer, endingRow As Integer) As Boolean
        'This fucntion will adapt the quantities in all the sets
        'Each time that a modification is done, the modification event is called.


        'Essure to work only between the lines 1 and 9999
        If startingRow < 1 Then startingRow = 1
        ' If startingRow ends up greater than endingRow, the query returns no rows and the method
        ' returns False without writing.
        If endingRow > 9999 Then endingRow = 9999

        Dim somethingDone As Boolean = False

        Dim newCmd As SQLiteCommand = GetNewCommand()

        Dim readerMinutes As SQLiteDataReader = Nothing

        Try
            Dim sqlRequest As String = ""

            ' Quotes are doubled because these values are embedded inside SQL string literals.
            ' ProgressStatement is concatenated without quotes.
            Dim sqlTaskIndex As String = If(taskIndex, "").Replace("'", "''")
            Dim sqlQuantityRep As String = If(QuantityRep, "").Replace("'", "''")

            Dim fieldInternalArticles As String = ""

            'Modified to fit the import verification system, which sets it up anyway
            If DatabaseOfEstimate Then fieldInternalArticles = "Minutes.ReferenceToInternalArticle AS ReferenceToInternalArticle, "

            ' Every optional column has its own LEFT JOIN, so lines without that extended value
            ' still come back with NULL. The reading loop then replaces NULL with a default.
            Dim OutPutThroughPut As String = ""
            Dim JoinThroughPut As String = ""

            If mustHandleThroughPut Then
                OutPutThroughPut = ", DataMinutesExtended.NumericValues AS Throughput"
                JoinThroughPut = " LEFT JOIN DataMinutesExtended ON Minutes.RowID = DataMinutesExtended.IDInMinutes And" & " DataMinutesExtended.ColumnID = 'THROUGHPUT_PACE'"
            End If

            Dim OutPutQuantityFactor As String = ""
            Dim JoinQuantityFactor As String = ""

            If mustHandleQuantityFactor Then
                OutPutQuantityFactor = ", dQuantityFactor.NumericValues AS QuantityFactor"
                JoinQuantityFactor = " LEFT JOIN DataMinutesExtended as dQuantityFactor ON Minutes.RowID = dQuantityFactor.IDInMinutes And" & " dQuantityFactor.ColumnID = 'QUANTITY_FACTOR'"
            End If

            Dim OutPutLocalThroughPut As String = ""
            Dim JoinLocalThroughPut As String = ""

            If mustHandleLocalThroughput Then
                OutPutLocalThroughPut = ", dLocalThroughput.NumericValues AS LocalThroughput"
                JoinLocalThroughPut = " LEFT JOIN DataMinutesExtended as dLocalThroughput ON Minutes.RowID = dLocalThroughput.IDInMinutes And" & " dLocalThroughput.ColumnID = 'LOCAL_THROUGHPUT'"
            End If

            Dim OutPutEvaluateQuantity As String = ""
            Dim JoinEvaluateQuantity As String = ""

            If mustHandleEvaluatedQuantity Then
                OutPutEvaluateQuantity = ", dVariablesForSets.TextValue AS VariablesForSets, dEvaluatedQuantity.NumericValues AS EvaluatedQuantity"

                JoinEvaluateQuantity = " LEFT JOIN DataMinutesExtended as dVariablesForSets ON Minutes.RowID = dVariablesForSets.IDInMinutes And" &
                    " dVariablesForSets.ColumnID = 'VARIABLES_FOR_SETS'" &
                    " LEFT JOIN DataMinutesExtended as dEvaluatedQuantity ON Minutes.RowID = dEvaluatedQuantity.IDInMinutes And" &
                    " dEvaluatedQuantity.ColumnID = 'EVALUATED_QUANTITY'"
            End If

            Dim OutPutQuantity As String = ""
            Dim JoinQuantity As String = ""

            ' When QuantityRep is not "Quantity", the quantity is read from the
            ' DataMinutesExtended column whose ID is QuantityRep instead of from Minutes.
            If QuantityRep <> "Quantity" Then
                OutPutQuantity = ", dQuantityRep.NumericValues AS Quantity"
                JoinQuantity = " LEFT JOIN DataMinutesExtended as dQuantityRep ON Minutes.RowID = dQuantityRep.IDInMinutes And dQuantityRep.ColumnID = '" & sqlQuantityRep & "'"
            Else
                OutPutQuantity = ", Minutes.quantity As Quantity"
            End If

            Dim OutPutFormulaOnQuantity As String = ""
            Dim JoinFormulaOnQuantity As String = ""

            If mustHandleFormulaOnQuantity Then
                OutPutFormulaOnQuantity = ", dFormulaForQuantity.TextValue AS FormulaForQuantity"

                JoinFormulaOnQuantity = " LEFT JOIN DataMinutesExtended as dFormulaForQuantity ON Minutes.RowID = dFormulaForQuantity.IDInMinutes And" &
                    " dFormulaForQuantity.ColumnID = 'FORMULA_FOR_QUANTITY'"
            End If

            Dim OutPutIsHeaderOfSet As String = ""
            Dim JoinIsHeaderOfSet As String = ""

            If mustHandleIsHeaderOfSet Then
                OutPutIsHeaderOfSet = ", dIsHeaderOfSet.NumericValues AS IsHeaderOfSet"
                JoinIsHeaderOfSet = " LEFT JOIN DataMinutesExtended as dIsHeaderOfSet ON Minutes.RowID = dIsHeaderOfSet.IDInMinutes And" & " dIsHeaderOfSet.ColumnID = 'IS_HEADER_OF_SET'"
            End If

            If mustHandleThroughPut OrElse mustHandleQuantityFactor OrElse mustHandleLocalThroughput OrElse mustHandleFormulaOnQuantity OrElse mustHandleIsHeaderOfSet OrElse mustHandleEvaluatedQuantity Then
                sqlRequest = "SELECT Minutes.RowID as RowID, Minutes.LineNumber AS LineNumber, " & fieldInternalArticles & " Minutes.SetDepth As SetDepth, Minutes.quantityPerUnit As QuantityPerUnit" _
                    & OutPutThroughPut & OutPutQuantityFactor & OutPutLocalThroughPut & OutPutQuantity & OutPutEvaluateQuantity & OutPutFormulaOnQuantity & OutPutIsHeaderOfSet _
                    & " FROM Minutes " & JoinThroughPut & JoinQuantityFactor & JoinLocalThroughPut & JoinQuantity & JoinEvaluateQuantity & JoinFormulaOnQuantity & JoinIsHeaderOfSet _
                    & " WHERE Minutes.ProgressStatementItBelongs = " & ProgressStatement & " AND Minutes.taskIndex = '" & sqlTaskIndex _
                    & "' AND Minutes.linenumber >= " & startingRow.ToString _
                    & " AND Minutes.linenumber <= " & endingRow.ToString _
                    & " ORDER BY Minutes.ProgressStatementItBelongs, Minutes.linenumber;"
            ElseIf QuantityRep = "Quantity" Then
                'When nothing but the quantity is handled, everything is already present in the minutes - no need to join for nothing!
                sqlRequest = "SELECT Minutes.RowID as RowID, Minutes.LineNumber AS LineNumber, " & fieldInternalArticles & " Minutes.SetDepth As SetDepth, Minutes.quantityPerUnit As QuantityPerUnit, Minutes.quantity As Quantity" _
                    & " FROM Minutes " _
                    & " WHERE Minutes.ProgressStatementItBelongs = " & ProgressStatement & " AND Minutes.taskIndex = '" & sqlTaskIndex _
                    & "' AND Minutes.linenumber >= " & startingRow.ToString _
                    & " AND Minutes.linenumber <= " & endingRow.ToString _
                    & " ORDER BY Minutes.ProgressStatementItBelongs, Minutes.linenumber;"
            Else
                sqlRequest = "SELECT Minutes.RowID as RowID, Minutes.LineNumber AS LineNumber, " & fieldInternalArticles & " Minutes.SetDepth As SetDepth, Minutes.quantityPerUnit As QuantityPerUnit, dQuantityRep.NumericValues AS Quantity" _
                   & " FROM Minutes " & " LEFT JOIN DataMinutesExtended as dQuantityRep ON Minutes.RowID = dQuantityRep.IDInMinutes And dQuantityRep.ColumnID in ('" & sqlQuantityRep & "')" _
                   & " WHERE Minutes.ProgressStatementItBelongs = " & ProgressStatement & " AND Minutes.taskIndex = '" & sqlTaskIndex _
                   & "' AND Minutes.linenumber >= " & startingRow.ToString _
                   & " AND Minutes.linenumber <= " & endingRow.ToString _
                   & " ORDER BY Minutes.ProgressStatementItBelongs, Minutes.linenumber;"
            End If

            ' The rows come back ordered by line number and are added to infoOfSets in that order.
            ' The loops below walk infoOfSets and rely on that ascending order to detect set
            ' starts and nesting from the depth of the previous line.
            readerMinutes = GetReader(sqlRequest)

            ' When no row is returned, nothing is written, no event is raised, and False is
            ' returned.
            If readerMinutes.HasRows Then

                Dim atLeastOneChange As Boolean = False
                ' This holds the highest line number written, despite the name. Starting at 0 lets
                ' any written line replace it.
                Dim firstModifiedLine As Integer = 0


                '----- INITIAL STEP: Read all the necessary information from the query to storage


                '   NB: The Dictionary is to avoid duplicate keys


                'It must contain everything for a given minutes
                Dim infoOfSets As New Dictionary(Of Integer, forComputingSets) 'Line, forComputingSets

                'This list is to gather internal articles
                Dim listOfInternalArticles As New List(Of String)

                ' This maps an internal article name to the throughput read from that article's
                ' own line.
                Dim listOfSingleInternalArticles As New Dictionary(Of String, Double)

                Dim atLeastOneArticle As Boolean = False

                While readerMinutes.Read

                    'Create a new object every row (why it is created here)
                    Dim objectForComputing As New forComputingSets

                    ' The line number is the dictionary key, so a duplicate line number makes Add
                    ' throw below. That ends in the Catch block before any update is written.
                    Dim lineNumber As Integer = readerMinutes.GetInt32(readerMinutes.GetOrdinal("LineNumber"))
                    objectForComputing.rowIDInMinutes = readerMinutes.GetInt64(readerMinutes.GetOrdinal("RowID"))
                    objectForComputing.setDepth = readerMinutes.GetInt32(readerMinutes.GetOrdinal("SetDepth"))
                    ' RowID, LineNumber, SetDepth and QuantityPerUnit are read without a NULL
                    ' check, so a NULL in any of them throws. That abandons the whole run.
                    objectForComputing.quantityPerUnit = readerMinutes.GetDouble(readerMinutes.GetOrdinal("QuantityPerUnit"))

                    If mustHandleEvaluatedQuantity Then

                        If Not IsDBNull(readerMinutes("variablesForSets")) Then
                            objectForComputing.variablesForSets = readerMinutes.GetString(readerMinutes.GetOrdinal("variablesForSets"))
                        Else
                            objectForComputing.variablesForSets = ""
                        End If

                        If Not IsDBNull(readerMinutes("EvaluatedQuantity")) Then
                            objectForComputing.quantityEvaluation = readerMinutes.GetDouble(readerMinutes.GetOrdinal("EvaluatedQuantity"))
                        Else
                            objectForComputing.quantityEvaluation = 0
                        End If

                    End If

                    If mustHandleFormulaOnQuantity Then

                        If Not IsDBNull(readerMinutes("FormulaForQuantity")) Then
                            objectForComputing.formulaForQuantity = readerMinutes.GetString(readerMinutes.GetOrdinal("FormulaForQuantity"))
                        Else
                            objectForComputing.formulaForQuantity = ""
                        End If

                    End If

                    If mustHandleIsHeaderOfSet Then

                        If Not IsDBNull(readerMinutes("IsHeaderOfSet")) Then
                            objectForComputing.IsHeaderOfSet = readerMinutes.GetDouble(readerMinutes.GetOrdinal("IsHeaderOfSet"))
                        Else
                            objectForComputing.IsHeaderOfSet = 0
                        End If

                    End If

                    objectForComputing.quantity = 0 'By default, it shall be 0 in case that there is none
                    If Not IsDBNull(readerMinutes("Quantity")) Then
                        objectForComputing.quantity = readerMinutes.GetDouble(readerMinutes.GetOrdinal("Quantity"))
                    End If

                    ' Each optional column is read only under the same flag that added it to the
                    ' SELECT. Reading the column without its flag would fail because the column
                    ' would not exist in the result.
                    objectForComputing.throughput = 1   'By default, it shall be 1 (among other reasons not to divide by 0)
                    If mustHandleThroughPut Then
                        If Not IsDBNull(readerMinutes("Throughput")) Then
                            objectForComputing.throughput = readerMinutes.GetDouble(readerMinutes.GetOrdinal("Throughput"))
                        End If
                    End If

                    objectForComputing.quantityfactor = 1  'By default, it shall be 1 (among other reasons not to divide by 0)
                    If mustHandleQuantityFactor Then
                        If Not IsDBNull(readerMinutes("QuantityFactor")) Then
                            objectForComputing.quantityfactor = readerMinutes.GetDouble(readerMinutes.GetOrdinal("QuantityFactor"))
                        End If
                    End If

                    objectForComputing.localThroughput = 1   'By default, it shall be 1 (among other reasons not to divide by 0)
                    If mustHandleLocalThroughput Then
                        If Not IsDBNull(readerMinutes("LocalThroughput")) Then
                            objectForComputing.localThroughput = readerMinutes.GetDouble(readerMinutes.GetOrdinal("LocalThroughput"))
                        End If
                    End If

                    If DatabaseOfEstimate Then

                        If Not IsDBNull(readerMinutes("ReferenceToInternalArticle")) Then
                            objectForComputing.referenceToInternalArticle = readerMinutes.GetString(readerMinutes.GetOrdinal("ReferenceToInternalArticle"))

                            'Only add once each article
                            If objectForComputing.referenceToInternalArticle <> "" AndAlso Not listOfInternalArticles.Contains(objectForComputing.referenceToInternalArticle) Then
                                listOfInternalArticles.Add(objectForComputing.referenceToInternalArticle)
                            End If
                        End If

                    End If

                    'Add the object to our dictionary of sets
                    infoOfSets.Add(lineNumber, objectForComputing)

                End While

                ' The reader is closed before the variable is reused for the article query and
                ' before any update runs through newCmd.
                readerMinutes.Close()

                If mustHandleThroughPut OrElse mustHandleQuantityFactor OrElse mustHandleLocalThroughput Then
                    'Prepare the SQL command for throughput articles
                    'Build an initial sql request at a global level
                    '     Related to the Throughput of the internal serie of articles

                    'This is suitable for both tables but additional WHERE is added for the PRICING Table
                    If DatabaseOfEstimate AndAlso listOfInternalArticles.Count > 0 Then

                        'Create a sqlRequest from the listOfInternal articles various Articles
                        Dim stringOfInternalArticles As New StringBuilder
                        Dim isTooMuchStuff = False

                        ' The list has the form "|A1|B2|", with a leading pipe and a pipe after
                        ' each name.
                        stringOfInternalArticles.Append("|")

                        For Each internalArticle As String In listOfInternalArticles
                            stringOfInternalArticles.Append(internalArticle & "|")

                            ' Once the pipe-delimited list passes 2000 characters, building stops
                            ' and the query variant without a name filter is used. No article is
                            ' dropped; all article lines of that task are read instead.
                            If stringOfInternalArticles.Length > 2000 Then
                                isTooMuchStuff = True
                                Exit For
                            End If
                        Next

                        Dim sqlRequestThroughPutSingleArticles As String = ""

                        If Not isTooMuchStuff Then

                            Dim StringListOfArticles As String = stringOfInternalArticles.ToString.Replace("'", "''")

                            'In that case, there will be no other individual requests
                            If mustHandleThroughPut Then
                                ' This reads throughput by article name from lines of the fixed
                                ' task index, limited to the names collected above.
                                sqlRequestThroughPutSingleArticles = "SELECT InternalArticleName, DataMinutesExtended.NumericValues AS Throughput" &
                                                                " FROM Minutes " &
                                                                " LEFT JOIN DataMinutesExtended ON Minutes.RowID = DataMinutesExtended.IDInMinutes And" &
                                                                " DataMinutesExtended.ColumnID = 'THROUGHPUT_PACE'" &
                                                                " WHERE Minutes.ProgressStatementItBelongs = " & ProgressStatement & " AND Minutes.taskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND Minutes.InternalArticleName <> '' AND INSTR('" & StringListOfArticles & "', Minutes.InternalArticleName) > 0" &
                                                                " ORDER BY Minutes.ProgressStatementItBelongs, Minutes.linenumber;"
                            End If

                            If mustHandleQuantityFactor Then
                                Dim sqlRequestQuantityFactorArticles = "SELECT InternalArticleName, DataMinutesExtended.NumericValues AS QuantityFactor" &
                                                                " FROM Minutes " &
                                                                " LEFT JOIN DataMinutesExtended ON Minutes.RowID = DataMinutesExtended.IDInMinutes And" &
                                                                " DataMinutesExtended.ColumnID = 'QUANTITY_FACTOR'" &
                                                                " WHERE Minutes.ProgressStatementItBelongs = " & ProgressStatement & " AND Minutes.taskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND Minutes.InternalArticleName <> '' AND INSTR('" & StringListOfArticles & "', Minutes.InternalArticleName) > 0" &
                                                                " ORDER BY Minutes.ProgressStatementItBelongs, Minutes.linenumber;"
                            End If

                            If mustHandleLocalThroughput Then
                                Dim sqlRequestLocalThroughputArticles = "SELECT InternalArticleName, DataMinutesExtended.NumericValues AS LocalThroughput" &
                                                                " FROM Minutes " &
                                                                " LEFT JOIN DataMinutesExtended ON Minutes.RowID = DataMinutesExtended.IDInMinutes And" &
                                                                " DataMinutesExtended.ColumnID = 'LOCAL_THROUGHPUT'" &
                                                                " WHERE Minutes.ProgressStatementItBelongs = " & ProgressStatement & " AND Minutes.taskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND Minutes.InternalArticleName <> '' AND INSTR('" & StringListOfArticles & "', Minutes.InternalArticleName) > 0" &
                                                                " ORDER BY Minutes.ProgressStatementItBelongs, Minutes.linenumber;"
                            End If
                        Else
                            'In that case, there will be no other individual requests
                            If mustHandleThroughPut Then
                                sqlRequestThroughPutSingleArticles = "SELECT InternalArticleName, DataMinutesExtended.NumericValues AS Throughput" &
                                                                " FROM Minutes " &
                                                                " LEFT JOIN DataMinutesExtended ON Minutes.RowID = DataMinutesExtended.IDInMinutes And" &
                                                                " DataMinutesExtended.ColumnID = 'THROUGHPUT_PACE'" &
                                                                " WHERE Minutes.ProgressStatementItBelongs = " & ProgressStatement & " AND Minutes.taskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND Minutes.InternalArticleName <> ''" &
                                                                " ORDER BY Minutes.ProgressStatementItBelongs, Minutes.linenumber;"
                            End If

                            If mustHandleQuantityFactor Then
                                Dim sqlRequestQuantityFactorArticles = "SELECT InternalArticleName, DataMinutesExtended.NumericValues AS QuantityFactor" &
                                                                " FROM Minutes " &
                                                                " LEFT JOIN DataMinutesExtended ON Minutes.RowID = DataMinutesExtended.IDInMinutes And" &
                                                                " DataMinutesExtended.ColumnID = 'QUANTITY_FACTOR'" &
                                                                " WHERE Minutes.ProgressStatementItBelongs = " & ProgressStatement & " AND Minutes.taskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND Minutes.InternalArticleName <> ''" &
                                                                " ORDER BY Minutes.ProgressStatementItBelongs, Minutes.linenumber;"
                            End If

                            If mustHandleLocalThroughput Then
                                Dim sqlRequestLocalThroughputArticles = "SELECT InternalArticleName, DataMinutesExtended.NumericValues AS LocalThroughput" &
                                                                " FROM Minutes " &
                                                                " LEFT JOIN DataMinutesExtended ON Minutes.RowID = DataMinutesExtended.IDInMinutes And" &
                                                                " DataMinutesExtended.ColumnID = 'LOCAL_THROUGHPUT'" &
                                                                " WHERE Minutes.ProgressStatementItBelongs = " & ProgressStatement & " AND Minutes.taskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND Minutes.InternalArticleName <> ''" &
                                                                " ORDER BY Minutes.ProgressStatementItBelongs, Minutes.linenumber;"
                            End If
                        End If

                        If mustHandleThroughPut Then
                            'Execute and fill the dictionary containing the various throughput
                            readerMinutes = GetReader(sqlRequestThroughPutSingleArticles)

                            If readerMinutes.HasRows Then

                                While readerMinutes.Read

                                    ' A NULL throughput on the article line defaults to 1.
                                    Dim throughputOfArticleHere As Double = 1
                                    If Not IsDBNull(readerMinutes("Throughput")) Then
                                        throughputOfArticleHere = readerMinutes.GetDouble(readerMinutes.GetOrdinal("Throughput"))
                                    End If

                                    Dim articleHere As String = ""
                                    If Not IsDBNull(readerMinutes("InternalArticleName")) Then
                                        articleHere = readerMinutes.GetString(readerMinutes.GetOrdinal("InternalArticleName"))
                                    End If

                                    ' Only the first row for each article name is kept, following
                                    ' the query's line order. A NULL or empty name is skipped.
                                    If articleHere <> "" AndAlso Not listOfSingleInternalArticles.ContainsKey(articleHere) Then
                                        listOfSingleInternalArticles.Item(articleHere) = throughputOfArticleHere
                                        ' This is set only when a throughput was actually stored,
                                        ' and it gates the per-line override in the main loop.
                                        atLeastOneArticle = True
                                    End If

                                End While

                            End If

                            ' The reader is closed here so that the check in Finally finds nothing
                            ' left open.
                            If Not readerMinutes.IsClosed Then readerMinutes.Close()

                        End If

                    End If
                End If



                '----- OTHER STEP: Associate the minutes with sets





                Dim listChildSets As New Dictionary(Of Integer, Integer) 'Line number right above each child set, depth of its parent set

                Dim previousSetDepth As Integer = 0

                If mustHandleEvaluatedQuantity OrElse mustHandleIsHeaderOfSet Then
                    For Each row As KeyValuePair(Of Integer, forComputingSets) In infoOfSets
                        ' Requiring previousSetDepth > 0 means that entering depth 1 from a line
                        ' outside any set is never recorded. Only nested child sets are recorded.
                        If previousSetDepth > 0 AndAlso row.Value.setDepth = previousSetDepth + 1 Then
                            listChildSets.Add(row.Key - 1, previousSetDepth) 'Line detected - depth - New set here
                        End If
                        previousSetDepth = row.Value.setDepth
                    Next
                End If


                '----- MAIN CALCULATION STEP: Perform the calculation for each set


                Dim atLeastOnePerformed As Boolean = False

                'We need to record the actual status of a set at every cycle
                Dim quantitiesInSets(MaxViews - 1) As Double

                'We need to handle the quantity evaluation on sets
                Dim quantityEvaluationInSets(MaxViews - 1) As Double

                'We need to record for each set level whether it refers to an internal article
                Dim IsHeaderOfSetNotInSet(MaxViews - 1) As Double

                ' Only indices 0 to 9 are reset, and setDepth is used directly as an array index.
                ' MaxViews therefore has to be at least 10, and depths have to stay below
                ' MaxViews. An evaluation factor of 1 is the neutral multiplier, and a quantity of
                ' 0 means no running set.
                For indexSet As Integer = 0 To 9
                    quantitiesInSets(indexSet) = 0
                    quantityEvaluationInSets(indexSet) = 1
                    IsHeaderOfSetNotInSet(indexSet) = 0
                Next

                Dim previousMinuteIsChildSet As Integer = 0

                'This is the minimum value - to be eventually exceeded...
                Dim lastLineOfAChildSet As Integer = 0

                Dim previousSetChildHasBeenModified As Boolean = False

                'For each minutes linked to a set, the same quantity shall be applied (it would be the case typically through a drag drop)
                '    and equivalently through the set linking function.

                Dim listOfUpdatedQuantities As New List(Of updateQuantityQuery)
                Dim listOfUpdatedQuantityPerUnit As New List(Of updateQuantityQuery)
                Dim listOfUpdatedEvaluatedQuantities As New List(Of updateQuantityQuery)
                Dim listOfUpdatedIsHeaderOfSet As New List(Of updateQuantityQuery)
                Dim listOfUpdatedTextQuantitities As New List(Of updateFormulaQuery)


                For Each oneMinute As KeyValuePair(Of Integer, forComputingSets) In infoOfSets
                    'Retrieve the values corresponding to a given line
                    Dim rowIDInMinutes As Long = oneMinute.Value.rowIDInMinutes
                    Dim lineNumber As Integer = oneMinute.Key
                    Dim setDepth As Integer = oneMinute.Value.setDepth
                    Dim quantityPerUnit As Double = oneMinute.Value.quantityPerUnit
                    Dim quantity As Double = oneMinute.Value.quantity

                    Dim throughput As Double = oneMinute.Value.throughput
                    ' Only an exact 0 is replaced here, whereas quantity factor and local
                    ' throughput below also replace negative values.
                    If throughput = 0 Then throughput = 1 'Minimum recording value

                    Dim quantityfactor As Double = oneMinute.Value.quantityfactor
                    If quantityfactor <= 0 Then quantityfactor = 1 'Minimum recording value

                    Dim localThroughput As Double = oneMinute.Value.localThroughput
                    If localThroughput <= 0 Then localThroughput = 1 'Minimum recording value

                    Dim variablesForSets = oneMinute.Value.variablesForSets
                    Dim quantityEvaluation As Double = oneMinute.Value.quantityEvaluation

                    Dim formulaForQuantity As String = oneMinute.Value.formulaForQuantity

                    Dim IsHeaderOfSet As Double = oneMinute.Value.IsHeaderOfSet
                    Dim referenceToInternalArticle As String = oneMinute.Value.referenceToInternalArticle

                    'Initialization
                    previousSetChildHasBeenModified = False

                    'Single Article handling - the time consuming element prepared right before
                    If atLeastOneArticle AndAlso oneMinute.Value.referenceToInternalArticle <> "" Then
                        ' This replaces the line's own throughput with the one read from the
                        ' article line. A stored zero falls back to 1, as for the line's own value.
                        If atLeastOneArticle AndAlso listOfSingleInternalArticles.ContainsKey(oneMinute.Value.referenceToInternalArticle) Then
                            throughput = listOfSingleInternalArticles.Item(oneMinute.Value.referenceToInternalArticle)
                            If throughput = 0 Then throughput = 1 'Minimum recording value
                        End If
                    End If

                    Dim quantityResultingInSets As Double = 0, quantityResultingNotInSets As Double = 0
                    Dim quantityEvaluationResultingInSets As Double = 1

                    Dim quantityFormatted As String = ""
                    Dim isHeaderOfSetResulting As Double = 0
                    Dim evaluatedQuantity As Double


                    'If the child is in the same set as a previous one, ensure to reactivate it if necessary
                    '   This has a problem: there is no guarantee about the order in which the SQL reply is feeded...
                    '   This attempt was then cancelled.

                    'When the parent set refers to an internal article, the set computation restarts
                    If DatabaseOfEstimate AndAlso setDepth > 0 AndAlso IsHeaderOfSetNotInSet(setDepth - 1) = -1 Then
                        atLeastOnePerformed = False
                        If mustHandleQuantityFactor OrElse mustHandleLocalThroughput Then
                            If taskIndex = "YYYYYYYYYYYYYYYYYYYYYYYY" Then
                                quantityfactor = 1
                                localThroughput = 1
                            End If
                        End If
                    End If


                    '-------- Single element --------

                    If setDepth > 0 Then

                        'Everytime that a set is found, the variable goes back to 0...
                        '    Use of listchildSets ensures that the variable will be updated after, if necessary.

                        'Check if a variables is linked to the set
                        If mustHandleEvaluatedQuantity AndAlso listChildSets.ContainsKey(lineNumber) Then

                            ' A line directly above a child set carries the set variables for that
                            ' child set.
                            Dim variableQuantityEvaluation As Double = 1

                            ' A result of 0 is treated as no variable and becomes the neutral
                            ' factor 1. The value is stored at this depth so that children of this
                            ' line can multiply by it.
                            variableQuantityEvaluation = GetEvaluatedQuantityFromSetVariables(variablesForSets)

                            'This check (done already just before) should be redundant
                            If variableQuantityEvaluation = 0 Then variableQuantityEvaluation = 1
                            quantityEvaluationInSets(setDepth) = variableQuantityEvaluation

                            'This element must be recorded separately in case that the quantity has to be actualized.
                            '    Typically, this variable should be taken into account in the preceding element - if it is here,
                            '    then it is in the main calculation part that it was decided to handle this.
                            If mustHandleThroughPut OrElse mustHandleQuantityFactor OrElse mustHandleLocalThroughput Then
                                quantityEvaluationResultingInSets = quantityResultingInSets
                            Else
                                quantityEvaluationResultingInSets = quantityResultingNotInSets
                            End If
                        End If

                        'Initialization in the case that a new set starts. The orders must be followed!!
                        '   Changed only if a new set is detected after the last one. Otherwise, continue.
                        '   The ordering should remove this requirement...                        
                        If Not atLeastOnePerformed OrElse setDepth <= lastLineOfAChildSet OrElse setDepth > previousMinuteIsChildSet + 1 Then

                            'In case of children of a set, after having first performed the initialization, keep the same values
                            '   The first detection shall do something

                            'Such an initialization if necessary only when there is no constraint on QuantityEvaluation, which is treated just below...
                            If Not atLeastOnePerformed OrElse setDepth <= lastLineOfAChildSet Then

                                'Trigger forcing the tag of a child deactivated - because we need to change a quantity to perform the adaptation.
                                previousSetChildHasBeenModified = True

                                'No quantity by default
                                'We update this event to handle global sets. 
                                If DatabaseOfEstimate Then
                                    ' Appy sum way for specific case - For throughput and qtyfactor
                                    If mustHandleQuantityFactor OrElse mustHandleLocalThroughput Then
                                        If taskIndex = "YYYYYYYYYYYYYYYYYYYYYYYY" Then
                                            quantityfactor = 1
                                            localThroughput = 1
                                        End If
                                    End If
                                End If

                            End If

                            'The first value of quantityEvaluationResultingInSets has no importance.
                            '   The value that will influence the computation is the one placed in quantityEvaluationInSets(setDepth).
                            '   The confusion occurred because quantityEvaluationResultingInSets is the variable that will be recorded into
                            '            Minutes.QuantityEvaluation!
                            quantityEvaluationResultingInSets = quantityEvaluation

                            If mustHandleThroughPut OrElse mustHandleQuantityFactor OrElse mustHandleLocalThroughput Then
                                If quantityPerUnit = 0 And quantity <> 0 Then
                                    ' If any input equals 1.0E+70, both results are set to 1.0E+70
                                    ' rather than computed. That value then propagates to children
                                    ' through quantitiesInSets.
                                    If quantity = 1.0E+70 OrElse throughput = 1.0E+70 OrElse quantityfactor = 1.0E+70 OrElse localThroughput = 1.0E+70 Then
                                        quantityResultingInSets = 1.0E+70
                                        quantityResultingNotInSets = 1.0E+70
                                    Else
                                        ' The quantity was entered without a per-unit value, so
                                        ' the per-unit value is derived from it. For example,
                                        ' quantity 10, throughput 2, local throughput 1 and factor
                                        ' 4 give 10 * 2 / 4 = 5. Local throughput replaces
                                        ' throughput whenever it is not 1.
                                        quantityResultingInSets = quantity * If(localThroughput = 1, throughput, localThroughput) / quantityfactor 'Could be considered as the same than a quantityPerUnit
                                        quantityResultingNotInSets = quantity
                                    End If
                                Else
                                    'Standard case
                                    If quantityPerUnit = 1.0E+70 OrElse throughput = 1.0E+70 OrElse quantityfactor = 1.0E+70 OrElse localThroughput = 1.0E+70 Then
                                        quantityResultingInSets = 1.0E+70
                                        quantityResultingNotInSets = 1.0E+70
                                    Else
                                        ' This is the reverse direction, deriving the quantity
                                        ' from the per-unit value. For example, per unit 5,
                                        ' throughput 2 and factor 4 give 5 / 2 * 4 = 10. The
                                        ' head's quantity seeds quantitiesInSets for its children.
                                        quantityResultingNotInSets = quantityPerUnit / If(localThroughput = 1, throughput, localThroughput) * quantityfactor
                                        quantityResultingInSets = quantityPerUnit
                                    End If
                                End If
                            Else
                                ' Without throughput or factor handling, the head keeps its stored
                                ' values. The head's quantity becomes the running value for its
                                ' children.
                                quantityResultingNotInSets = quantity
                                quantityResultingInSets = quantityPerUnit
                            End If

                            'Re-Transform the quantity, this will not change anything in the sets, except if the parent set contains a quantityEvaluation
                            If mustHandleEvaluatedQuantity Then

                                If Not listChildSets.ContainsKey(lineNumber) Then
                                    'The main calculation above has considered that for each usual line, a quantityFactor applies.                                        
                                    'However, this can only be the case if the line does not start a set!
                                    If setDepth > 1 Then
                                        'The following was used in the case of the quantity evaluation and after a minute line forming a subset
                                        'This is not needed as only in the main case will the homoheneousness be considered
                                        If atLeastOnePerformed Then
                                            'Temporary resolution of bug 2432
                                            quantityEvaluationResultingInSets = quantityResultingInSets * quantityEvaluationInSets(setDepth - 1)
                                        End If
                                    End If

                                ElseIf previousSetChildHasBeenModified AndAlso setDepth > 0 AndAlso Not mustHandleEvaluatedQuantity Then
                                    'The following case is to readjust the value from the previous which was not shifted because of the global operation
                                    If mustHandleThroughPut OrElse mustHandleQuantityFactor OrElse mustHandleLocalThroughput Then
                                        quantityEvaluationResultingInSets = quantityResultingInSets * quantityEvaluationInSets(setDepth - 1)
                                    Else
                                        quantityEvaluationResultingInSets = quantityResultingNotInSets * If(localThroughput = 1, throughput, localThroughput) / quantityfactor
                                    End If
                                End If
                            End If

                            'Record the quantity for child sets
                            quantitiesInSets(setDepth) = quantityResultingNotInSets

                            If DatabaseOfEstimate Then
                                'As we forced the initialization, reset this value by setting the flag if necessary - Equivalent part to the minute recording when no setDepth.
                                'Integration of the handling of title/body lines
                                'With the data present in the base of data, the Set contains already the information that it contains a reference to Internal Articles or references
                                IsHeaderOfSetNotInSet(setDepth) = If(referenceToInternalArticle <> "", -1, 0)
                            End If

                            ' This records the depth of the last initialised head, not a line
                            ' number. Later lines compare their depth against it.
                            lastLineOfAChildSet = setDepth
                            atLeastOnePerformed = True
                        Else
                            'In that case, we continue the sets from previous point
                            If setDepth - 1 < 0 Then
                                ' Lines that reach here always have setDepth > 0, so the
                                ' continuation always multiplies by the parent depth at setDepth -
                                ' 1.
                                quantitiesInSets(0) = 1
                                If DatabaseOfEstimate Then IsHeaderOfSetNotInSet(0) = If(referenceToInternalArticle <> "", -1, 0)
                            Else
                                If quantitiesInSets(setDepth - 1) = 1.0E+70 OrElse quantityPerUnit = 1.0E+70 OrElse throughput = 1.0E+70 OrElse quantityfactor = 1.0E+70 OrElse localThroughput = 1.0E+70 Then
                                    quantitiesInSets(setDepth) = 1.0E+70
                                Else
                                    ' Child quantity is its per-unit value divided by the
                                    ' effective throughput, times the factor, times the parent's
                                    ' running quantity. For example, parent 5, per unit 3,
                                    ' throughput 2 and factor 1 give 7.5. The result is stored at
                                    ' this depth so that deeper children multiply from it.
                                    quantitiesInSets(setDepth) = quantityPerUnit / If(localThroughput = 1, throughput, localThroughput) * quantityfactor * quantitiesInSets(setDepth - 1)
                                End If
                                If DatabaseOfEstimate Then IsHeaderOfSetNotInSet(setDepth) = If(referenceToInternalArticle <> "", -1, 0)
                            End If

                            quantityResultingNotInSets = quantitiesInSets(setDepth)
                            quantityResultingInSets = quantityPerUnit

                            ' Evaluated quantities are propagated only from depth 2 downwards, and
                            ' only when a set is already running.
                            If mustHandleEvaluatedQuantity AndAlso setDepth > 1 And atLeastOnePerformed Then

                                'The first value has been initialized to 0...
                                If setDepth - 1 < 0 Then
                                    quantityEvaluationResultingInSets = 1
                                Else
                                    quantityEvaluationResultingInSets = quantityResultingInSets * quantityEvaluationInSets(setDepth - 1)
                                End If
                            End If

                        End If

                        'Note that the put to 0 of other set is anyway modified when the update is actually done
                        'In this case, set all the values to 0 for those variables unlike others.
                        If mustHandleIsHeaderOfSet Then
                            ' Only lines directly above a child set get 1, and every other line
                            ' gets the default 0. Any stored header flag on other lines is
                            ' therefore reset by the comparison further down.
                            If listChildSets.ContainsKey(lineNumber) Then
                                isHeaderOfSetResulting = 1
                            End If
                        End If

                        If mustHandleEvaluatedQuantity Then
                            'Round and ensure that values below were not modified (in the case of the times)
                            If Not (Abs(quantityEvaluationResultingInSets) >= 10 ^ 40) Then
                                evaluatedQuantity = Math.Round(quantityEvaluationResultingInSets, 9)
                                quantityFormatted = evaluatedQuantity.ToString
                            Else
                                quantityFormatted = "#ERROR#"
                            End If
                        Else
                            ' For a new head without evaluated quantity, a per-unit value of 0
                            ' means the text is derived from the quantity side.
                            If previousSetChildHasBeenModified AndAlso quantityResultingInSets = 0 Then
                                If Not mustHandleThroughPut AndAlso Not mustHandleQuantityFactor AndAlso Not mustHandleLocalThroughput Then
                                    'Round and ensure that values below were not modified (in the case of the times)
                                    If Not (Abs(quantityResultingNotInSets) >= 10 ^ 40) Then
                                        evaluatedQuantity = Math.Round(quantityResultingNotInSets, 9)
                                        quantityFormatted = evaluatedQuantity.ToString
                                    Else
                                        quantityFormatted = "#ERROR#"
                                    End If
                                Else
                                    If throughput <> 0 Then
                                        If Not (Abs(quantityResultingNotInSets / If(localThroughput = 1, throughput, localThroughput) * quantityfactor) >= 10 ^ 40) Then ' Ajout Throughput
                                            'Evaluation of the quantity result in the set, when there is no evaluation to be performed
                                            evaluatedQuantity = Math.Round(quantityResultingNotInSets / If(localThroughput = 1, throughput, localThroughput) * quantityfactor, 9)
                                            quantityFormatted = evaluatedQuantity.ToString
                                        Else
                                            quantityFormatted = "#ERROR#"
                                        End If
                                    Else
                                        quantityFormatted = "#ERROR#"
                                    End If
                                End If
                            Else
                                'Round and ensure that values below were not modified (in the case of the times)
                                If Not (Abs(quantityResultingInSets) >= 10 ^ 40) Then
                                    evaluatedQuantity = Math.Round(quantityResultingInSets, 9)
                                    quantityFormatted = evaluatedQuantity.ToString
                                Else
                                    quantityFormatted = "#ERROR#"
                                End If

                            End If
                        End If

                    Else

                        'No other modification in the line found - the next line of sets should break the line

                        atLeastOnePerformed = False

                        '-------- Not a set --------


                        If DatabaseOfEstimate AndAlso (mustHandleQuantityFactor OrElse mustHandleLocalThroughput) AndAlso taskIndex = "YYYYYYYYYYYYYYYYYYYYYYYY" Then

                            ' Appy sum way for specific case - For throughput and qtyfactor
                            quantityfactor = 1

                            localThroughput = 1


                        End If

                        ' Lines outside sets keep their stored evaluation unless evaluated
                        ' quantity is handled below.
                        quantityEvaluationResultingInSets = quantityEvaluation

                        'Avoid retrieving a quantity from a former line
                        isHeaderOfSetResulting = 0

                        If mustHandleThroughPut OrElse mustHandleQuantityFactor OrElse mustHandleLocalThroughput Then
                            If quantityPerUnit = 0 And quantity <> 0 Then
                                If quantity = 1.0E+70 Or throughput = 1.0E+70 Then
                                    quantityResultingInSets = 1.0E+70
                                    quantityResultingNotInSets = 1.0E+70
                                Else
                                    quantityResultingInSets = quantity * If(localThroughput = 1, throughput, localThroughput) / quantityfactor 'Could be considered as the same than a QuantityPerUnit
                                    quantityResultingNotInSets = quantity

                                End If
                            Else
                                If quantityPerUnit = 1.0E+70 Or throughput = 1.0E+70 Then
                                    quantityResultingInSets = 1.0E+70
                                    quantityResultingNotInSets = 1.0E+70
                                Else
                                    quantityResultingNotInSets = quantityPerUnit / If(localThroughput = 1, throughput, localThroughput) * quantityfactor
                                    quantityResultingInSets = quantityPerUnit
                                End If
                            End If

                            Dim quantityEvalWBS As Double = 1
                            If mustHandleEvaluatedQuantity Then
                                'Take the variables present on the set linked to the current line (which is not in a set)
                                quantityEvalWBS = getQuantityEvalWBS(taskIndex, 0)
                                quantityEvaluationResultingInSets = quantityResultingInSets * quantityEvalWBS
                            End If

                            'Round and ensure that values below were not modified (in the case of the times)
                            If Not (Abs(quantityResultingNotInSets * If(localThroughput = 1, throughput, localThroughput) / quantityfactor * quantityEvalWBS) >= 10 ^ 40) Then 'Ajout Throughput
                                evaluatedQuantity = Math.Round(quantityResultingNotInSets * If(localThroughput = 1, throughput, localThroughput) / quantityfactor * quantityEvalWBS, 9)
                                quantityFormatted = evaluatedQuantity.ToString
                            Else
                                quantityFormatted = "#ERROR#"
                            End If

                        Else
                            quantityResultingNotInSets = quantity
                            quantityResultingInSets = quantityPerUnit

                            Dim quantityEvalWBS As Double = 1

                            If mustHandleEvaluatedQuantity Then
                                'Take the variables present on the set linked to the current line (which is not in a set)
                                quantityEvalWBS = getQuantityEvalWBS(taskIndex, 0)
                                quantityEvaluationResultingInSets = quantityResultingNotInSets * quantityEvalWBS
                            End If

                            'Round and ensure that values below were not modified (in the case of the times)
                            If Not (Abs(quantityResultingNotInSets * quantityEvalWBS) >= 10 ^ 40) Then
                                evaluatedQuantity = Math.Round(quantityResultingNotInSets * quantityEvalWBS, 9)
                                quantityFormatted = evaluatedQuantity.ToString
                            Else
                                quantityFormatted = "#ERROR#"
                            End If

                        End If

                        'Everytime that a minute line not belonging to a set if found in between minutes belonging to the set, the values shall be 0
                        For indexSet As Integer = 0 To 9
                            quantitiesInSets(indexSet) = 0
                            quantityEvaluationInSets(indexSet) = 1
                            If DatabaseOfEstimate Then IsHeaderOfSetNotInSet(indexSet) = 0
                        Next

                    End If

                    'Record all the line numbers
                    previousMinuteIsChildSet = setDepth

                    'Change is to be performed on that line only if the two quanties are different
                    '   Beware, this must be performed here! Do not confuse with the above action
                    If Round(quantityResultingNotInSets, 9) <> Round(quantity, 9) Then
                        'Record the line to be changed and store that in an array (as the update of the value
                        '   could not be done directly from the SQL reading phase).
                        'A continuous line should disappear in order not to consider
                        Dim rowToChange As New updateQuantityQuery
                        ' This point is reached only when the values differ after rounding to 9
                        ' decimals, so floating-point noise does not produce a write or a change
                        ' event.
                        rowToChange.rowIDInMinutes = rowIDInMinutes
                        rowToChange.quantityToAdapt = quantityResultingNotInSets
                        rowToChange.minuteLineNumber = lineNumber
                        listOfUpdatedQuantities.Add(rowToChange)
                    End If

                    'QUANTITY PER UNIT INDEPENDENTLY
                    If Round(quantityResultingInSets, 9) <> Round(quantityPerUnit, 9) Then
                        ' The per-unit value is compared and queued independently of the quantity,
                        ' so either one or both may be written for the same line.
                        Dim rowToChange As New updateQuantityQuery
                        rowToChange.rowIDInMinutes = rowIDInMinutes
                        rowToChange.quantityToAdapt = quantityResultingInSets
                        rowToChange.minuteLineNumber = lineNumber
                        listOfUpdatedQuantityPerUnit.Add(rowToChange)
                    End If

                    'Change is to be performed on that line only if the two quanties are different
                    If mustHandleEvaluatedQuantity AndAlso Round(quantityEvaluationResultingInSets, 9) <> Round(quantityEvaluation, 9) Then
                        'Record the line to be changed and store that in an array (as the update of the value
                        '   could not be done directly from the SQL reading phase).
                        'A continuous line should disappear in order not to consider
                        Dim rowToChange As New updateQuantityQuery
                        rowToChange.rowIDInMinutes = rowIDInMinutes
                        rowToChange.quantityToAdapt = quantityEvaluationResultingInSets
                        rowToChange.minuteLineNumber = lineNumber
                        listOfUpdatedEvaluatedQuantities.Add(rowToChange)
                    End If

                    If mustHandleFormulaOnQuantity Then

                        Dim problemNumberValue As Boolean = False

                        ' A computed zero is stored as an empty formula rather than as "0".
                        If quantityFormatted = "0" Then
                            quantityFormatted = ""
                        ElseIf quantityFormatted = "#ERROR#" Then
                            problemNumberValue = True
                        End If

                        'Small correction to align with Excel
                        quantityFormatted = quantityFormatted.Replace(Common.DecimalSeparator, ".")

                        If Not problemNumberValue Then
                            ' A formula is written only when the stored formula is empty and the
                            ' computed text is not. An existing formula is never overwritten here,
                            ' and an "#ERROR#" value never reaches this point.
                            If quantityFormatted <> formulaForQuantity AndAlso formulaForQuantity.Replace(".", Common.DecimalSeparator) = "" AndAlso quantityFormatted <> "0" Then
                                Dim rowToChange As New updateFormulaQuery
                                rowToChange.rowIDInMinutes = rowIDInMinutes
                                rowToChange.textToAdapt = quantityFormatted
                                rowToChange.minuteLineNumber = lineNumber
                                listOfUpdatedTextQuantitities.Add(rowToChange)
                            End If
                        End If

                    End If

                    ' The header flag is stored as a number, so 1 and 0 are compared as doubles.
                    If mustHandleIsHeaderOfSet AndAlso IsHeaderOfSet <> isHeaderOfSetResulting Then
                        'Record the line to be changed and store that in an array (as the update of the value
                        '   could not be done directly from the SQL reading phase).
                        'A continuous line should disappear in order not to consider
                        Dim rowToChange As New updateQuantityQuery
                        rowToChange.rowIDInMinutes = rowIDInMinutes
                        rowToChange.quantityToAdapt = isHeaderOfSetResulting
                        rowToChange.minuteLineNumber = lineNumber
                        listOfUpdatedIsHeaderOfSet.Add(rowToChange)
                    End If

                    'This ensures that the use of precision is done otherwise, the quantity is increased à chaque fois
                    'This could also have a simpler formula, but the result is the same, as this modification is NOT recorded in the DB.
                    evaluatedQuantity = Round(quantityEvaluationResultingInSets, 9)
                    quantityFormatted = evaluatedQuantity.ToString.Replace(Common.DecimalSeparator, ".")
                Next

                'Real execute of the queries on the line changes
                For Each rowToChange As updateQuantityQuery In listOfUpdatedQuantities

                    ' When the quantity is held in an extended column named by QuantityRep, the
                    ' value is written there. Otherwise it goes to Minutes.Quantity together with
                    ' the recalculation flags.
                    If "Quantity" <> QuantityRep Then 'What does not seems logic, should be matched with "Quantity" = Quantity Rep
                        AdjustFieldInDataMinuteExtended(newCmd, QuantityRep, rowToChange.quantityToAdapt, rowToChange.rowIDInMinutes, True, False)
                        atLeastOneChange = True
                        If rowToChange.minuteLineNumber > firstModifiedLine Then firstModifiedLine = rowToChange.minuteLineNumber
                        somethingDone = True
                    Else
                        'Modify the value, without triggering any reaction to the linenumberChange and
                        '   Reset all the InternalArticleDefinitions to '', unless the first line
                        newCmd.CommandText = String.Format("UPDATE Minutes SET Quantity = @Quantity, DataIsWrong = 1, SellingDataIsWrong = 1, EmbeddedExcelNeedsCalc = CASE WHEN EmbeddedExcel IS NULL THEN 0 ELSE 1 END WHERE RowID = {0}", rowToChange.rowIDInMinutes.ToString)
                        ' Only the quantity is passed as a parameter. The row ID is a Long
                        ' formatted into the SQL text.
                        Common.AddParameter2Cmd(newCmd, "@Quantity", DbType.Double, 4, rowToChange.quantityToAdapt)
                        newCmd.ExecuteNonQuery()
                        atLeastOneChange = True
                        If rowToChange.minuteLineNumber > firstModifiedLine Then firstModifiedLine = rowToChange.minuteLineNumber
                        somethingDone = True
                    End If
                Next

                'Real execute of the queries on the line changes
                For Each rowToChange As updateQuantityQuery In listOfUpdatedQuantityPerUnit
                    'Modify the value, without triggering any reaction to the linenumberChange and
                    '   Reset all the InternalArticleDefinitions to '', unless the first line

                    If mustHandleFormulaOnQuantity AndAlso rowToChange.quantityToAdapt = 1.0E+70 Then
                        ' For a 1.0E+70 per-unit target under formula handling, the number is not
                        ' stored. Only the recalculation flags are set.
                        newCmd.CommandText = String.Format("UPDATE Minutes SET DataIsWrong = 1, SellingDataIsWrong = 1, EmbeddedExcelNeedsCalc = CASE WHEN EmbeddedExcel is Null THEN 0 ELSE 1 END WHERE RowID = {0}", rowToChange.rowIDInMinutes.ToString)
                        newCmd.ExecuteNonQuery()
                        atLeastOneChange = True
                        If rowToChange.minuteLineNumber > firstModifiedLine Then firstModifiedLine = rowToChange.minuteLineNumber
                        somethingDone = True


                    Else
                        newCmd.CommandText = String.Format("UPDATE Minutes SET QuantityPerUnit = @QuantityPerUnit, DataIsWrong = 1, SellingDataIsWrong = 1, EmbeddedExcelNeedsCalc = CASE WHEN EmbeddedExcel is Null THEN 0 ELSE 1 END WHERE RowID = {0}", rowToChange.rowIDInMinutes.ToString)
                        Common.AddParameter2Cmd(newCmd, "@QuantityPerUnit", DbType.Double, 4, rowToChange.quantityToAdapt)
                        newCmd.ExecuteNonQuery()
                        atLeastOneChange = True
                        If rowToChange.minuteLineNumber > firstModifiedLine Then firstModifiedLine = rowToChange.minuteLineNumber
                        somethingDone = True
                    End If

                Next

                If mustHandleFormulaOnQuantity Then
                    For Each rowToChange As updateFormulaQuery In listOfUpdatedTextQuantitities
                        'Modify the value, without triggering any reaction to the linenumberChange and
                        '   Reset all the InternalArticleDefinitions to '', unless the first line
                        AdjustStringFieldInDataMinuteExtended(newCmd, "FORMULA_FOR_QUANTITY", rowToChange.textToAdapt, rowToChange.rowIDInMinutes, True, False)
                        atLeastOneChange = True
                        If rowToChange.minuteLineNumber > firstModifiedLine Then firstModifiedLine = rowToChange.minuteLineNumber
                        somethingDone = True
                    Next
                End If

                If mustHandleEvaluatedQuantity Then
                    For Each rowToChange As updateQuantityQuery In listOfUpdatedEvaluatedQuantities
                        'Modify the value, without triggering any reaction to the linenumberChange and
                        '   Reset all the InternalArticleDefinitions to '', unless the first line
                        If AdjustFieldInDataMinuteExtended(newCmd, "EVALUATED_QUANTITY", rowToChange.quantityToAdapt, rowToChange.rowIDInMinutes, True, False) Then
                            atLeastOneChange = True
                            If rowToChange.minuteLineNumber > firstModifiedLine Then firstModifiedLine = rowToChange.minuteLineNumber
                            somethingDone = True
                        End If

                    Next
                End If

                If mustHandleIsHeaderOfSet Then
                    For Each rowToChange As updateQuantityQuery In listOfUpdatedIsHeaderOfSet
                        'Modify the value, without triggering any reaction to the linenumberChange and
                        '   Reset all the InternalArticleDefinitions to '', unless the first line
                        If AdjustFieldInDataMinuteExtended(newCmd, "IS_HEADER_OF_SET", rowToChange.quantityToAdapt, rowToChange.rowIDInMinutes, True, False) Then
                            atLeastOneChange = True
                            If rowToChange.minuteLineNumber > firstModifiedLine Then firstModifiedLine = rowToChange.minuteLineNumber
                            somethingDone = True
                        End If

                    Next
                End If

                'If there was at least one change at the end, then an event can be raised to
                If atLeastOneChange Then
                    ' The event is raised once, after all writes, with the task index and the
                    ' highest line number that changed.
                    RaiseEvent QuantityChangedInSet(taskIndex, firstModifiedLine)
                End If

            End If

        Catch ex As Exception
            ' Exceptions are shown to the user and swallowed. Writes already executed by this
            ' method before the failure are not undone here, and the method returns whatever
            ' somethingDone held at that point.
            Common.MsgBox(ex.Message, MsgBoxStyle.Exclamation, "", CType(0, MsgBoxResult))
        Finally
            ' The reader may still be open if an exception occurred while reading.
            If readerMinutes IsNot Nothing AndAlso Not readerMinutes.IsClosed Then readerMinutes.Close()
            ' The command is disposed on every path, including after a failure.
            newCmd.Dispose()
        End Try

        Return somethingDone
    End Function

#End Region

End Class
End Namespace
