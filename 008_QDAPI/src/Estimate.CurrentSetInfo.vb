Option Explicit On

Imports System.Data.SQLite
Imports System.IO
Imports QDAPI.Common
Imports System.Text.RegularExpressions
Imports Dispatcher
Imports DevExpress.XtraSplashScreen
Imports LorsaTro.Common

Namespace QDAPI
Partial Public Class Estimate

    Private Const MaxViews As Integer = 10 'Maximimum nesting level to support

    'All the following must be set just before running the Qdv reports. Hence they must be set globally 

    ''' <summary>
    ''' Called after variables are written on a row. If the row heads a set, every
    ''' ProgressStatementItBelongs 0 row from the heading to the set's last line is marked dirty,
    ''' the variables are stored on the heading and the quantity formulas of that range are
    ''' re-evaluated. Otherwise only the row itself is marked dirty and the variables are not stored
    ''' here.
    ''' </summary>
    Private Sub MarkWholeSetAsDirtyAndEvaluateItsFormulas(RowID As Long, variablesOnEditedRow As String)

        'Used when writting variables. Check whether the current row RowID is embedded into a set.
        'If so, mark all the ProgressStatementItBelong 0 rows which belong to the set as dirty, and update their formula if
        ' they have any.
        Dim SQLquery As String = "SELECT TaskIndex, LineNumber, SetDepth FROM Minutes WHERE RowID = " & RowID.ToString
        Dim theReader As SQLiteDataReader = GetReader(SQLquery)

        If theReader.HasRows = True Then
            theReader.Read()

            'Check whether the current row is embedded into a set
            Dim taskIndex As String = theReader.GetString(theReader.GetOrdinal("TaskIndex"))
            Dim lineNumber As Integer = theReader.GetInt32(theReader.GetOrdinal("LineNumber"))
            Dim theSetDepth As Integer = theReader.GetInt32(theReader.GetOrdinal("SetDepth"))

            theReader.Close()

            ' A SetDepth below 1 means the row cannot head a set, so no following lines are
            ' scanned.
            If theSetDepth < 1 Then 'Not embedded into a set

                'Mark the whole set as dirty
                Dim SQLUpdate As String = "UPDATE Minutes SET DataIsWrong = 1, SellingDataIsWrong = 1 WHERE ProgressStatementItBelongs = 0 AND TaskIndex = " & _
                    "'" & taskIndex.Replace("'", "''") & "'" & " AND LineNumber = " & lineNumber.ToString
                Dim theCommand As New SQLiteCommand(SQLUpdate, EstimateConnection)
                theCommand.ExecuteNonQuery()
                theCommand.Dispose()

            Else 'row is embedded into a set

                'Search for the last line of the set by scanning the following line numbers and checking for a change in their
                'SetDepth
                Dim SQLscan As String = "SELECT SetDepth, LineNumber FROM Minutes WHERE ProgressStatementItBelongs = 0 AND TaskIndex = " & _
                        "'" & taskIndex.Replace("'", "''") & "'" & " AND LineNumber >= " & (lineNumber + 1).ToString & " ORDER BY LineNumber"

                ' Rows come back in ascending LineNumber order. The scan relies on this to walk
                ' the set downward from the line just after the heading.
                theReader = GetReader(SQLscan)
                Dim autorisationToRead As Boolean = False
                Dim tem_SetPreviousDepth As Integer = 0
                Dim first_LineOfSet As Integer = 0

                If theReader.HasRows Then
                    While theReader.Read
                        Dim theCurrentSetDepth As Integer = theReader.GetInt32(theReader.GetOrdinal("SetDepth"))
                        Dim currentLineNumber As Integer = theReader.GetInt32(theReader.GetOrdinal("LineNumber"))

                        ' The line right after a heading must be exactly one level deeper. Any
                        ' other depth means the row heads no set, and only the row itself is
                        ' marked.
                        If autorisationToRead = False Then 'Search for the first line with one SetDepth level higher than the entry's

                            If theCurrentSetDepth = theSetDepth + 1 Then
                                autorisationToRead = True
                                tem_SetPreviousDepth = theCurrentSetDepth
                                first_LineOfSet = currentLineNumber

                            Else 'The very next firt row is not imbedded in a set. The user has probably erased the head of the set without
                                ' suppressing its sub-rows rows

                                theReader.Close()

                                'Mark the whole set as dirty
                                Dim SQLUpdate As String = "UPDATE Minutes SET DataIsWrong = 1, SellingDataIsWrong = 1 WHERE ProgressStatementItBelongs = 0 AND TaskIndex = " & _
                                    "'" & taskIndex.Replace("'", "''") & "'" & " AND LineNumber = " & lineNumber.ToString
                                Dim theCommand As New SQLiteCommand(SQLUpdate, EstimateConnection)
                                theCommand.ExecuteNonQuery()
                                theCommand.Dispose()

                                Exit Sub
                            End If
                        Else

                            If theCurrentSetDepth > tem_SetPreviousDepth + 1 OrElse theCurrentSetDepth <= theSetDepth Then

                                'We change the set we are scanning. Always at most one level under the previous one
                                Exit While

                            Else 'We are scanning the right set at the right level
                                ' Despite its name, first_LineOfSet ends as the last line that
                                ' still belongs to the set.
                                tem_SetPreviousDepth = theCurrentSetDepth
                                first_LineOfSet = currentLineNumber
                            End If


                        End If

                    End While

                    theReader.Close()

                    ' We mark the set as dirty if we found a set
                    If first_LineOfSet > lineNumber Then

                        ' The range is inclusive and includes the heading itself.
                        Dim SQLsetMarking As String = "UPDATE Minutes SET DataIsWrong = 1, SellingDataIsWrong = 1 WHERE ProgressStatementItBelongs = 0 AND TaskIndex = " & _
                            "'" & taskIndex.Replace("'", "''") & "'" & " AND LineNumber >= " & lineNumber.ToString & " AND LineNumber <= " & first_LineOfSet.ToString
                        Dim theCommand As New SQLiteCommand(SQLsetMarking, EstimateConnection)
                        theCommand.ExecuteNonQuery()
                        theCommand.Dispose()

                        'We can now copy the new variables
                        If variablesOnEditedRow <> "" Then

                            Dim theCommandVar As New SQLiteCommand(EstimateConnection)
                            AdjustStringFieldInDataMinuteExtended(theCommandVar, "VARIABLES_FOR_SETS", variablesOnEditedRow, RowID, False, False)
                            theCommandVar.Dispose()

                        End If

                        'We can now update the formula for each line inside the set
                        EvaluateFormulasForQuantityFromRowToRow(taskIndex, lineNumber, first_LineOfSet)

                    End If

                    theReader.Close()

                Else
                    theReader.Close()

                    'Mark the row as dirty
                    Dim SQLUpdate As String = "UPDATE Minutes SET DataIsWrong = 1, SellingDataIsWrong = 1 WHERE ProgressStatementItBelongs = 0 AND TaskIndex = " & _
                        "'" & taskIndex.Replace("'", "''") & "'" & " AND LineNumber = " & lineNumber.ToString
                    Dim theCommand As New SQLiteCommand(SQLUpdate, EstimateConnection)
                    theCommand.ExecuteNonQuery()
                    theCommand.Dispose()

                End If

            End If

        Else
            theReader.Close()

        End If

    End Sub

    ''' <summary>
    ''' Re-evaluates the quantity formula of every line from startingRow to EndingRow, both
    ''' inclusive, in the given TaskIndex. Lines with a blank formula are left untouched.
    ''' </summary>
    Private Sub EvaluateFormulasForQuantityFromRowToRow(taskIndex As String, startingRow As Integer, EndingRow As Integer)

        Dim theCommand As New SQLiteCommand(EstimateConnection)
        Dim SQLstring As String

        For Ln As Integer = startingRow To EndingRow

            Dim RowID As Long = GetRowID(taskIndex, Ln)
            Dim formula As String = GetFormulaForQuantity(RowID)

            If formula.Trim <> "" Then

                Dim okPerUnit As Boolean = False
                ' 1.0E+70 is the same marker that GetCurrentSetInfo treats as an unusable
                ' QuantityPerUnit. It is written unchanged if the evaluation does not overwrite
                ' it, and tooltips show any value of 1e40 or more as "#Error".
                Dim pointedQuantity As Double = 1.0E+70
                Dim QPU As Double = 1.0E+70
                Dim theSetDepth As Integer = 0
                Dim historique As Double = 0.0

                'Evaluate the formula
                EvaluateTheQuantityFormula(RowID, formula, okPerUnit, pointedQuantity, QPU, theSetDepth, historique)

                ' QuantityRep "Quantity" means the Minutes column. Any other value is the ColumnID
                ' of a DataMinutesExtended value. Double.ToString follows the current culture, so
                ' the separator is forced to "." for the SQL literal.
                If QuantityRep = "Quantity" Then
                    SQLstring = "UPDATE Minutes SET Quantity = " & pointedQuantity.ToString.Replace(DecimalSeparator, ".") & " WHERE RowID = " & RowID.ToString
                    theCommand.CommandText = SQLstring
                    theCommand.ExecuteNonQuery()
                Else
                    AdjustFieldInDataMinuteExtended(theCommand, QuantityRep, pointedQuantity, RowID, False, False)
                End If


                ' EVALUATED_QUANTITY is only refreshed when the formula gives a per-unit result.
                If okPerUnit Then

                    SQLstring = "UPDATE Minutes SET QuantityPerUnit = " & QPU.ToString.Replace(DecimalSeparator, ".") & " WHERE RowID = " & RowID.ToString
                    theCommand.CommandText = SQLstring
                    theCommand.ExecuteNonQuery()

                    'If it exists, update the EVALUATED_QUANTITY value
                    If mustHandleEvaluatedQuantity Then
                        AdjustFieldInDataMinuteExtended(theCommand, "EVALUATED_QUANTITY", historique, RowID, False, False)
                    End If

                ElseIf mustHandleThroughPut OrElse mustHandleQuantityFactor OrElse mustHandleLocalThroughput Then

                    ' Without a per-unit result, QuantityPerUnit is still rewritten whenever a
                    ' throughput or quantity factor is in use, because GetCurrentSetInfo
                    ' multiplies parent QuantityPerUnit values in those modes.
                    SQLstring = "UPDATE Minutes SET QuantityPerUnit = " & QPU.ToString.Replace(DecimalSeparator, ".") & " WHERE RowID = " & RowID.ToString
                    theCommand.CommandText = SQLstring
                    theCommand.ExecuteNonQuery()

                End If

            End If

        Next

        theCommand.Dispose()

    End Sub

    ''' <summary>
    ''' On a True return, listOfVariables holds one entry per captured parent heading, outermost
    ''' first. headingRowNumber ends as the line of the outermost captured parent, or as the row's
    ''' own line when none was captured.
    ''' </summary>
    Public Function GetCurrentSetInfo(RowID As Long, ByRef theLineNumber As Integer, ByRef theSetDepth As Integer,
      ByRef headingRowNumber As Integer, ByRef theFactor As Double, forDatabaseOfEstimate As Boolean, ByRef taskIndexOfRowID As String,
      listOfVariables As List(Of String), Optional ByRef infoForTooltip As SpecialinfoOnSetForTooltip = Nothing) As Boolean

        'This sub is used by GetThroughPutForThePreceedingSet called itself by the formula of the PaceLike codes.This allows to return only things that would
        'create loops when calling other functions of the DLL. This presently works for RefArticle and ThroughPorPaceLike, where loops are broken in two places.
        ' the function returns true if the factor is gotten and False when the row is not inside a set.
        ' theFactor is updated only if the function returns True.
        'TheLineNumber and TheSetDepth are updated whatever the returned value of the function. 
        '3 Rows are considered in the search:
        '1. The row referenced by RowID (not a synthesis row)
        '2. The first row after the set of RowID in same TaskIndex
        '3. The row just above the set of the RowID in same TaskIndex
        'The algorithm works by taking advantage of the SetDepth and the Anchored fields within the table. It supposes that every set comprises at
        'least two rows, the first one being the Anchor.

        listOfVariables.Clear() 'This value is filled up by the reader

        Dim Description As String = ""
        Dim refToInternalArticle As String = ""

        ' The tooltip lists are rebuilt on every call, so values from an earlier call never carry
        ' over.
        If Not IsNothing(infoForTooltip) Then

            infoForTooltip.descriptionsOfParents = New List(Of String)
            infoForTooltip.unitsOfParents = New List(Of String)
            infoForTooltip.quantitiesOfParents = New List(Of String)
            infoForTooltip.rowNumbersMatchingHeadings = New List(Of Integer)

            infoForTooltip.currentRowDescription = ""
            infoForTooltip.currentRowUnit = ""
            infoForTooltip.currentRowQuantity = ""
            infoForTooltip.currentRowThroughPut = "1"
            infoForTooltip.currentRowUnitOfThroughput = ""
            infoForTooltip.currentRowReferenceToArticle = ""

            ' The Description and Unit columns are added to the later queries only when tooltip
            ' details are wanted.
            Description = ", Description, Unit"
            If DatabaseOfEstimate Then refToInternalArticle = "ReferenceToInternalArticle, "
        End If

        'First, get the set depth and line number and taskIndex in Minutes table given the RowID
        Dim SQLseek As String = "SELECT TaskIndex, LineNumber, SetDepth FROM Minutes Where RowID = " & RowID.ToString
        Dim theReader As SQLiteDataReader = GetReader(SQLseek)
        Dim theTaskIndex As String = ""

        If theReader.HasRows = True Then
            theReader.Read()
            theTaskIndex = theReader.GetString(theReader.GetOrdinal("TaskIndex"))
            theLineNumber = theReader.GetInt32(theReader.GetOrdinal("LineNumber"))
            theSetDepth = theReader.GetInt32(theReader.GetOrdinal("SetDepth"))
            taskIndexOfRowID = theTaskIndex
            theReader.Close()

            'If the SetDepth is 0, this row is not inside a set
            If theSetDepth < 1 Then

                'If infoForTooltip exists, we must capture it for the current row
                If Not IsNothing(infoForTooltip) Then

                    ' For a row outside any set, the tooltip shows the row's own data and its
                    ' throughput only.
                    Dim theReader00 As SQLiteDataReader = GetReader("SELECT " & refToInternalArticle & "Description, Unit, Quantity FROM Minutes WHERE ProgressStatementItBelongs = 0 AND RowID = " & RowID.ToString)

                    Dim tem_RefToInternalArticle As String = ""

                    If theReader00.HasRows = True Then
                        theReader00.Read()

                        Dim tem_Description As String = ""
                        Dim tem_Unit As String = ""
                        Dim tem_Quantity As Double = 0.0

                        tem_Description = theReader00.GetString(theReader00.GetOrdinal("Description")).Trim
                        tem_Unit = theReader00.GetString(theReader00.GetOrdinal("Unit")).Trim
                        tem_Quantity = theReader00.GetDouble(theReader00.GetOrdinal("Quantity"))
                        If DatabaseOfEstimate Then tem_RefToInternalArticle = theReader00.GetString(theReader00.GetOrdinal("ReferenceToInternalArticle")).Trim

                        infoForTooltip.currentRowDescription = If(tem_Description.Length > 50,
                            tem_Description.Substring(0, 50) & "...", tem_Description)

                        infoForTooltip.currentRowUnit = If(tem_Unit.Length > 50,
                            tem_Unit.Substring(0, 50) & "...", tem_Unit)

                        infoForTooltip.currentRowReferenceToArticle = tem_RefToInternalArticle

                        ' Quantities of magnitude 1e40 or more, which include the 1.0E+70 marker,
                        ' or NaN are shown as "#Error".
                        Dim quantityToDisplay As String = "#Error"
                        If Not (Math.Abs(tem_Quantity) >= 1.0E+40 OrElse Double.IsNaN(tem_Quantity)) Then quantityToDisplay = tem_Quantity.ToString.Trim

                        infoForTooltip.currentRowQuantity = quantityToDisplay

                    End If

                    theReader00.Close()

                    'If tooltip info is required and if the current row contains an internal article, then we must capture the throughput for getting the
                    ' complete text and units

                    Dim theUnitsOfThroughPut As String = ""
                    Dim theTheoricalExtendedRefPriceID As Double = 1.0
                    Dim otherID_ForThroughput As Long = RowID
                    Dim dontReadAtSpecificRow As Boolean = False

                    ' A row that refers to an internal article takes its description, unit and
                    ' throughput from the article row. That row is found by InternalArticleName
                    ' among the rows whose TaskIndex equals the literal used in the query.
                    If tem_RefToInternalArticle <> "" Then

                        infoForTooltip.currentRowDescription = ""
                        infoForTooltip.currentRowUnit = ""

                        theReader00 = GetReader("SELECT RowID, Unit, Description FROM Minutes WHERE ProgressStatementItBelongs = 0 And TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND InternalArticleName = '" & tem_RefToInternalArticle.Replace("'", "''") & "'")

                        If theReader00.HasRows Then

                            theReader00.Read()

                            otherID_ForThroughput = theReader00.GetInt64(theReader00.GetOrdinal("RowID"))

                            infoForTooltip.currentRowDescription = theReader00.GetString(theReader00.GetOrdinal("Description")).Trim
                            infoForTooltip.currentRowDescription = If(infoForTooltip.currentRowDescription.Length > 50,
                                infoForTooltip.currentRowDescription.Substring(0, 50) & "...", infoForTooltip.currentRowDescription)

                            infoForTooltip.currentRowUnit = theReader00.GetString(theReader00.GetOrdinal("Unit")).Trim
                            infoForTooltip.currentRowUnit = If(infoForTooltip.currentRowUnit.Length > 50,
                                infoForTooltip.currentRowUnit.Substring(0, 50) & "...", infoForTooltip.currentRowUnit)

                            If otherID_ForThroughput <> RowID Then dontReadAtSpecificRow = True

                        End If

                        theReader00.Close()

                    End If

                    'Obtain the relevant throughput given the SpecificCondition by changing the row to be read from the current row to the
                    ' supplementary row.

                    If mustHandleThroughPut AndAlso (dontReadAtSpecificRow Or tem_RefToInternalArticle = "") Then

                        ' Reached only when the row has no article reference or its article row
                        ' was found. An unresolved reference leaves the tooltip throughput at the
                        ' "1" set above.
                        If mustHandleThroughPut Then

                            'Now we get the throughput of therelevant row (current or below the current)
                            theReader00 = GetReader("SELECT NumericValues FROM DataMinutesExtended WHERE ColumnID = 'THROUGHPUT_PACE' AND IdInMinutes = " & otherID_ForThroughput.ToString)

                            If theReader00.HasRows Then
                                theReader00.Read()
                                theTheoricalExtendedRefPriceID = theReader00.GetDouble(theReader00.GetOrdinal("NumericValues"))
                            End If

                            theReader00.Close()

                        End If

                        infoForTooltip.currentRowThroughPut = theTheoricalExtendedRefPriceID.ToString

                        'If we have the relevant throughput we also get the relevant unit of througput

                        If mustHandleUnitsOfThroughPut Then

                            theReader00 = GetReader("SELECT TextValue FROM DataMinutesExtended WHERE ColumnID = 'UNITSOFTHROUGHPUT' AND IdInMinutes = " & otherID_ForThroughput.ToString)
                            If theReader00.HasRows Then
                                theReader00.Read()
                                theUnitsOfThroughPut = theReader00.GetString(theReader00.GetOrdinal("TextValue"))
                            End If

                            theReader00.Close()

                            infoForTooltip.currentRowUnitOfThroughput = If(theUnitsOfThroughPut.Length > 50,
                                theUnitsOfThroughPut.Substring(0, 50) & "...", theUnitsOfThroughPut)

                        End If

                    End If

                End If

                Return False

            End If

        Else

            theReader.Close()
            Return False

        End If

        'Then, get the next line on same TaskIndex
        Dim nextLineNumber As Integer = theLineNumber + 1
        Dim SQLdata As String

        'We get the next line number
        If DatabaseOfEstimate Then refToInternalArticle = "ReferenceToInternalArticle, "

        SQLdata = "Select RowID, LineNumber, Quantity, " & refToInternalArticle & "QuantityPerUnit, SetDepth " & Description & " FROM Minutes WHERE ProgressStatementItBelongs = 0 And TaskIndex = " & "'" & theTaskIndex.Replace("'", "''") & "'" &
                  " AND LineNumber > 0 AND LineNumber <= " & nextLineNumber.ToString & " AND SetDepth > 0 ORDER BY LineNumber DESC"

        'We read the row and those above and we search for the first SetDepth which differs from the current line
        theReader = GetReader(SQLdata)

        Dim appropriateLineWasFoundInCurrentSet As Boolean = False
        Dim currentLineOfSet As Integer = -1
        Dim currentSetPreviousDepth As Integer = -1
        ' These arrays are indexed by SetDepth, so parent depths must stay below MaxViews.
        Dim theQuantitiesRowIDTable(MaxViews - 1), theTempQuantitesTable(MaxViews - 1) As Double, theRowIDTable(MaxViews - 1) As ULong

        Dim ind As Integer
        ' The upper bound 9 must stay equal to MaxViews - 1. -78879.699569 marks a depth for which
        ' no parent has been captured.
        For ind = 0 To 9
            theQuantitiesRowIDTable(ind) = -78879.699569
        Next

        Dim doesNotIncludeCurrentRow As Boolean = False

        If theReader.HasRows Then

            Dim tem_SetPreviousDepth As Integer = theSetDepth

            While theReader.Read

                Dim tem_RowID As ULong = CULng(theReader.GetInt64(theReader.GetOrdinal("RowID")))
                Dim tem_LineNumber As Integer = theReader.GetInt32(theReader.GetOrdinal("LineNumber"))
                Dim tem_SetDepth As Integer = theReader.GetInt32(theReader.GetOrdinal("SetDepth"))
                Dim tem_QuantityPerUnit As Double = theReader.GetDouble(theReader.GetOrdinal("QuantityPerUnit"))
                Dim tem_Quantity As Double = theReader.GetDouble(theReader.GetOrdinal("Quantity"))
                Dim tem_refToInternalArticle As String = ""
                If DatabaseOfEstimate Then tem_refToInternalArticle = theReader.GetString(theReader.GetOrdinal("ReferenceToInternalArticle"))

                ' A next line exactly one level deeper means the current row heads a set, so its
                ' own line is listed first among the headings.
                If tem_LineNumber = theLineNumber + 1 Then 'it can be at tehe end of the file

                    If Not appropriateLineWasFoundInCurrentSet AndAlso tem_SetDepth = theSetDepth + 1 Then

                        If Not IsNothing(infoForTooltip) Then infoForTooltip.rowNumbersMatchingHeadings.Add(theLineNumber)
                        appropriateLineWasFoundInCurrentSet = True
                        currentLineOfSet = CInt(tem_LineNumber)

                    End If

                ElseIf tem_LineNumber = theLineNumber Then ' theLineNumber is always != -1 otherwise the function have exited during the first read on the table

                    ' The current row starts the upward chain. Each parent captured later
                    ' overwrites headingRowNumber.
                    currentLineOfSet = CInt(tem_LineNumber)
                    currentSetPreviousDepth = theSetDepth
                    headingRowNumber = tem_LineNumber

                    'We get the description of the parent row

                    If Not IsNothing(infoForTooltip) Then

                        Dim tem_Description As String = ""
                        Dim tem_Unit As String = ""
                        Dim tem_refToArticle As String = ""

                        tem_Description = theReader.GetString(theReader.GetOrdinal("Description")).Trim
                        tem_Unit = theReader.GetString(theReader.GetOrdinal("Unit")).Trim

                        infoForTooltip.currentRowDescription = If(tem_Description.Length > 50,
                            tem_Description.Substring(0, 50) & "...", tem_Description)
                        infoForTooltip.currentRowDescription = If(infoForTooltip.currentRowDescription.Length > 50,
                            infoForTooltip.currentRowDescription.Substring(0, 50) & "...", infoForTooltip.currentRowDescription)

                        infoForTooltip.currentRowUnit = If(tem_Unit.Length > 50,
                            tem_Unit.Substring(0, 50) & "...", tem_Unit)
                        infoForTooltip.currentRowUnit = If(infoForTooltip.currentRowUnit.Length > 50,
                            infoForTooltip.currentRowUnit.Substring(0, 50) & "...", infoForTooltip.currentRowUnit)

                        tem_refToArticle = tem_refToInternalArticle.Trim
                        infoForTooltip.currentRowReferenceToArticle = tem_refToArticle

                        Dim quantityToDisplay As String = "#Error"
                        If Not (Math.Abs(tem_Quantity) >= 1.0E+40 OrElse Double.IsNaN(tem_Quantity)) Then quantityToDisplay = tem_Quantity.ToString.Trim

                        infoForTooltip.currentRowQuantity = quantityToDisplay

                        'If the current row contains an internal article, then we must capture the throughput for getting
                        ' also the proper throughput price and the units of throughput

                        'We set default values for the throughput
                        Dim theTheoricalExtendedRefPriceID As Double = 1.0
                        Dim otherID_ForThroughput As Long = RowID

                        Dim dontReadAtSpecificRow As Boolean = False

                        If tem_refToArticle <> "" Then

                            infoForTooltip.currentRowDescription = ""
                            infoForTooltip.currentRowUnit = ""

                            Dim theReader00 As SQLiteDataReader = GetReader("SELECT RowID, Unit, Description FROM Minutes WHERE ProgressStatementItBelongs = 0 And TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND InternalArticleName = '" & tem_refToArticle.Replace("'", "''") & "'")

                            If theReader00.HasRows Then

                                theReader00.Read()

                                otherID_ForThroughput = theReader00.GetInt64(theReader00.GetOrdinal("RowID"))

                                infoForTooltip.currentRowDescription = theReader00.GetString(theReader00.GetOrdinal("Description")).Trim
                                infoForTooltip.currentRowDescription = If(infoForTooltip.currentRowDescription.Length > 50,
                                    infoForTooltip.currentRowDescription.Substring(0, 50) & "...", infoForTooltip.currentRowDescription)

                                infoForTooltip.currentRowUnit = theReader00.GetString(theReader00.GetOrdinal("Unit")).Trim
                                infoForTooltip.currentRowUnit = If(infoForTooltip.currentRowUnit.Length > 50,
                                    infoForTooltip.currentRowUnit.Substring(0, 50) & "...", infoForTooltip.currentRowUnit)

                            End If

                            theReader00.Close()

                            If otherID_ForThroughput <> RowID Then dontReadAtSpecificRow = True

                        End If

                        'Obtain the relevant throughput given the SpecificCondition by changing the row to be read from the current row to the
                        ' supplementary row.

                        If mustHandleThroughPut AndAlso (dontReadAtSpecificRow Or tem_refToArticle = "") Then

                            If mustHandleThroughPut Then

                                'Now we get the throughput of therelevant row (current or below the current)
                                Dim theReader3 As SQLiteDataReader = GetReader("SELECT NumericValues FROM DataMinutesExtended WHERE ColumnID = 'THROUGHPUT_PACE' AND IdInMinutes = " & otherID_ForThroughput.ToString)

                                If theReader3.HasRows Then
                                    theReader3.Read()
                                    theTheoricalExtendedRefPriceID = theReader3.GetDouble(theReader3.GetOrdinal("NumericValues"))
                                End If

                                theReader3.Close()

                            End If

                            infoForTooltip.currentRowThroughPut = theTheoricalExtendedRefPriceID.ToString

                            'If we have the relevant throughput we also get the relevant unit of througput

                            If mustHandleUnitsOfThroughPut Then

                                Dim theUnitsOfThroughPut As String = ""
                                Dim theReader3 As SQLiteDataReader = GetReader("SELECT TextValue FROM DataMinutesExtended WHERE ColumnID = 'UNITSOFTHROUGHPUT' AND IdInMinutes = " & otherID_ForThroughput.ToString)

                                If theReader3.HasRows Then
                                    theReader3.Read()
                                    theUnitsOfThroughPut = theReader3.GetString(theReader3.GetOrdinal("TextValue"))
                                End If

                                theReader3.Close()

                                infoForTooltip.currentRowUnitOfThroughput = theUnitsOfThroughPut

                            End If

                        End If

                    End If

                ElseIf tem_LineNumber = currentLineOfSet - 1 AndAlso tem_SetDepth > 0 Then 'The line number is always > 0

                    ' A drop of more than one level from the previously read line means the rows
                    ' are no longer the chain of parents, so the scan stops.
                    If tem_SetDepth < tem_SetPreviousDepth - 1 Then
                        Exit While
                    End If

                    If tem_SetDepth < theSetDepth Then

                        ' The parent of the last captured level is the first line above it that is
                        ' exactly one level shallower.
                        If tem_SetDepth = currentSetPreviousDepth - 1 Then

                            ' tem_ReferenceToInternalArticle is sure to be null if it is not located in a table of internal articles
                            If tem_refToInternalArticle <> "" Then Exit While

                            ' Only the first line found at a depth is kept. The nearest heading
                            ' wins over any heading further up at the same depth.
                            If theQuantitiesRowIDTable(tem_SetDepth) = -78879.699569 Then

                                theQuantitiesRowIDTable(tem_SetDepth) = tem_QuantityPerUnit
                                theTempQuantitesTable(tem_SetDepth) = tem_Quantity
                                theRowIDTable(tem_SetDepth) = tem_RowID
                                headingRowNumber = tem_LineNumber
                                currentSetPreviousDepth = tem_SetDepth

                            End If

                        ElseIf tem_SetDepth < currentSetPreviousDepth - 1 OrElse tem_SetDepth < tem_SetPreviousDepth - 1 Then
                            Exit While
                        End If

                    End If

                    currentLineOfSet = CInt(tem_LineNumber)

                Else 'The very next row is not imbedded in a set. The user has probably erased the head of the set without suppressing its sub-rows rows
                    ' Any other line ends the scan. The function returns False only when no child
                    ' line was seen and the line read is the one just above the current row.
                    If Not appropriateLineWasFoundInCurrentSet AndAlso tem_LineNumber = theLineNumber - 1 Then
                        doesNotIncludeCurrentRow = True 'The current row is an answer in itself
                        Exit While
                    End If

                    Exit While

                End If

                ' Tracks the depth of the line just read, including the line after the current
                ' row, for the drop check above.
                tem_SetPreviousDepth = tem_SetDepth

            End While

            theReader.Close()

            If Not doesNotIncludeCurrentRow Then 'This means that the current row is at the same level as its set heading

                ' The factor is built from the outermost captured depth inward. The outermost
                ' parent contributes its Quantity, and each inner parent multiplies by its
                ' QuantityPerUnit. Example: a depth 1 parent with Quantity 4 and a depth 2 parent
                ' with QuantityPerUnit 3 give 12. With a throughput of 2 and a quantity factor of
                ' 1 on the depth 2 parent, the result is 4 × 3 / 2 × 1 = 6.
                Dim resultingFactor As Double = -78879.699569
                Dim theIndex As Integer = 0

                While theIndex <= 9

                    If theQuantitiesRowIDTable(theIndex) <> -78879.699569 Then 'This condition means that the algorithm was able to gather data for items located up to
                        ' this index (or set depth value).

                        If resultingFactor = -78879.699569 Then
                            If QuantityRep = "Quantity" Then
                                resultingFactor = theTempQuantitesTable(theIndex)
                            Else

                                ' A missing extended quantity gives 0, and every later
                                ' multiplication keeps it at 0.
                                Dim theReader5 As SQLiteDataReader = GetReader("SELECT NumericValues FROM DataMinutesExtended WHERE ColumnID = '" & QuantityRep.Replace("'", "''") & "' AND IdInMinutes = " & theRowIDTable(theIndex).ToString)

                                If theReader5.HasRows Then
                                    theReader5.Read()
                                    resultingFactor = theReader5.GetDouble(theReader5.GetOrdinal("NumericValues"))
                                Else
                                    resultingFactor = 0
                                End If

                                theReader5.Close()

                            End If

                        ElseIf resultingFactor <> 1.0E+70 Then
                            ' Once a QuantityPerUnit of 1.0E+70 is met, the factor stays 1.0E+70
                            ' for all deeper levels.
                            If theQuantitiesRowIDTable(theIndex) <> 1.0E+70 Then

                                If mustHandleThroughPut OrElse mustHandleQuantityFactor Then

                                    Dim temFactor As Double = 1.0

                                    ' GetResultingThrougput never returns 0, so this division is
                                    ' always defined.
                                    Dim localThroughPut As Double = GetResultingThrougput(CLng(theRowIDTable(theIndex)), temFactor)
                                    resultingFactor *= theQuantitiesRowIDTable(theIndex) / localThroughPut * temFactor

                                Else
                                    resultingFactor *= theQuantitiesRowIDTable(theIndex)
                                End If


                            Else
                                resultingFactor = 1.0E+70
                            End If
                        End If

                        ' One entry is added per captured parent, so the list lines up with the
                        ' order of the factor.
                        If mustHandleVariablesForSets Then 'If we have variables

                            Dim theReader4 As SQLiteDataReader = GetReader("SELECT TextValue FROM DataMinutesExtended WHERE ColumnID = 'VARIABLES_FOR_SETS' AND IdInMinutes = " & theRowIDTable(theIndex).ToString)

                            If theReader4.HasRows Then

                                theReader4.Read()
                                Dim varStringToReturn As String = theReader4.GetString(theReader4.GetOrdinal("TextValue")).Trim

                                If mustHandleEvaluatedQuantity Then
                                    'Now we check that there is a value for the Evaluated quantity. If not, we put one

                                    If Not varStringToReturn.ToUpper.Replace(" ", "").Contains("QEVAL=") Then
                                        ' With evaluated quantity handling on, every entry defines
                                        ' QEval, defaulting to 1.
                                        listOfVariables.Add("QEval=1;" & varStringToReturn)
                                    Else
                                        listOfVariables.Add(varStringToReturn)
                                    End If
                                Else
                                    listOfVariables.Add(varStringToReturn)
                                End If

                            Else

                                If mustHandleEvaluatedQuantity Then
                                    listOfVariables.Add("QEval=1")
                                Else
                                    listOfVariables.Add("")
                                End If

                            End If

                            theReader4.Close()

                        End If

                        'We capture info for the next parent of current row
                        If Not IsNothing(infoForTooltip) Then

                            Dim theReader6 As SQLiteDataReader = GetReader("SELECT LineNumber, Quantity, Description, Unit FROM Minutes WHERE RowID = " & theRowIDTable(theIndex).ToString)

                            If theReader6.HasRows Then

                                theReader6.Read()
                                Dim theParentDescription As String = theReader6.GetString(theReader6.GetOrdinal("Description")).Trim
                                Dim theParentUnit As String = theReader6.GetString(theReader6.GetOrdinal("Unit")).Trim
                                Dim theParentQuantity As Double = theReader6.GetDouble(theReader6.GetOrdinal("Quantity"))
                                Dim theParentLineNumber As Integer = theReader6.GetInt32(theReader6.GetOrdinal("LineNumber"))

                                Dim quantityToDisplay As String = "#Error"
                                If Not (Math.Abs(theParentQuantity) >= 1.0E+40 OrElse Double.IsNaN(theParentQuantity)) Then quantityToDisplay = theParentQuantity.ToString.Trim

                                ' Texts longer than 50 characters are cut to 50 and followed by
                                ' "...".
                                infoForTooltip.descriptionsOfParents.Add(If(theParentDescription.Length > 50,
                                theParentDescription.Substring(0, 50) & "...", theParentDescription))

                                infoForTooltip.unitsOfParents.Add(If(theParentUnit.Length > 50,
                                theParentUnit.Substring(0, 50) & "...", theParentUnit))

                                infoForTooltip.quantitiesOfParents.Add(quantityToDisplay)

                                infoForTooltip.rowNumbersMatchingHeadings.Add(theParentLineNumber)

                            Else

                                infoForTooltip.descriptionsOfParents.Add("")
                                infoForTooltip.unitsOfParents.Add("")
                                infoForTooltip.quantitiesOfParents.Add("")
                                infoForTooltip.rowNumbersMatchingHeadings.Add(0)

                            End If

                            theReader6.Close()

                        End If

                    End If

                    theIndex += 1

                End While

                ' If no parent slot was filled, theFactor receives the -78879.699569 marker while
                ' the function still returns True.
                theFactor = resultingFactor
                Return True

            Else
                Return False
            End If

        Else

            theReader.Close()
            Return False

        End If

    End Function

    ''' <summary>
    ''' Returns the throughput to divide a row's QuantityPerUnit by, and passes the row's
    ''' QUANTITY_FACTOR back through quantityFactor. Each value defaults to 1 when its flag is off
    ''' or no value is stored.
    ''' </summary>
    Private Function GetResultingThrougput(theRowID As Long, ByRef quantityFactor As Double) As Double

        'Seen as static but REQUIRES RecursionVariations=QdvDatabase to be defined
        'This function is not conform to our construction here. It takes the relevant throughp from
        ' THROUGHPUT_PACE, LOCAL_THROUGHPUT or QUANTITY_FACTOR table on current row 

        Dim throughPut As Double = 1.0
        Dim localThroughPut As Double = 1.0
        Dim quantityFactorrr As Double = 1.0

        'Now we want to get the throughput
        If mustHandleThroughPut Then
            Dim theReader As SQLiteDataReader = GetReader("SELECT NumericValues FROM DataMinutesExtended WHERE ColumnID = 'THROUGHPUT_PACE' AND IdInMinutes = " & theRowID.ToString)

            If theReader.HasRows Then
                theReader.Read()
                throughPut = theReader.GetDouble(theReader.GetOrdinal("NumericValues"))
            Else
                throughPut = 1.0
            End If

            theReader.Close()

        End If

        'Now we want to get the local Throughput
        If mustHandleLocalThroughput Then
            Dim theReader As SQLiteDataReader = GetReader("SELECT NumericValues FROM DataMinutesExtended WHERE ColumnID = 'LOCAL_THROUGHPUT' AND IdInMinutes = " & theRowID.ToString)

            If theReader.HasRows Then
                theReader.Read()
                localThroughPut = theReader.GetDouble(theReader.GetOrdinal("NumericValues"))
            Else
                localThroughPut = 1.0
            End If

            theReader.Close()

        End If

        'Finally we want to get the quantity factor for the row.
        If mustHandleQuantityFactor Then
            Dim theReader As SQLiteDataReader = GetReader("SELECT NumericValues FROM DataMinutesExtended WHERE ColumnID = 'QUANTITY_FACTOR' AND IdInMinutes = " & theRowID.ToString)

            If theReader.HasRows Then
                theReader.Read()
                quantityFactorrr = theReader.GetDouble(theReader.GetOrdinal("NumericValues"))
            Else
                quantityFactorrr = 1.0
            End If

            theReader.Close()

        End If

        Dim resultingThroughput As Double = 1

        'The throughput is the local throughput if it exists. Otherwise it is the throughOuput given by the binding article
        If Not localThroughPut = 1.0 AndAlso Not localThroughPut = 0 Then
            resultingThroughput = localThroughPut
        Else
            resultingThroughput = throughPut
        End If

        'We don't know exactly what we feed the calling program if the throughput is 0
        'It may be the throughput for dividing the quantity of a cell to calculate a subcell

        If resultingThroughput = 0.0 Then resultingThroughput = 1.0
        quantityFactor = quantityFactorrr
        Return resultingThroughput

    End Function

    '*******************************************************************************************************************************************
    '*************************************FACTOR FUNCTIONS FOR THE CRITICAL PATH********************************************************************

    Private Function GetFormulaForQuantity(RowID As Long) As String

        'FORMULA_FOR_QUANTITY is not optional
        'This function is system independent. It producce a string representing the formula updated at the evaluation of the formula

        Dim SQLstring As String = "Select TextValue From DataMinutesExtended Where IdInMinutes = " & RowID.ToString & " And ColumnID = 'FORMULA_FOR_QUANTITY'"
        Dim theCommand As New SQLiteCommand(SQLstring, EstimateConnection)
        Dim formula As Object = theCommand.ExecuteScalar
        theCommand.Dispose()

        If Not IsNothing(formula) Then
            Return formula.ToString.Trim
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Returns 1 whenever throughput handling is off, no THROUGHPUT_PACE value is stored, or the
    ''' stored value is 0. When the row refers to an internal article that can be found, that
    ''' article's throughput is used instead of the row's own.
    ''' </summary>
    Private Function GetThroughPutForRowID(RowID As Long) As Double

        'Seen as static but REQUIRES RecursionVariations=QdvDatabase to be defined
        'This function is not conform to our construction here. It takes the relevant throughp from
        ' THROUGHPUT_PACE table on current row or on the row of its internal article

        If Not mustHandleThroughPut Then Return 1

        Dim theCommand As New SQLiteCommand(EstimateConnection)
        Dim theRowID As Long = RowID
        Dim theSQLstring As String
        Dim factor As Object

        If DatabaseOfEstimate Then

            Dim refToInternalArticle As String = ""

            theSQLstring = "SELECT ReferenceToInternalArticle FROM Minutes WHERE RowID = " & theRowID.ToString
            theCommand.CommandText = theSQLstring
            Dim theRef As Object = theCommand.ExecuteScalar

            If Not IsNothing(theRef) Then refToInternalArticle = CStr(theRef)

            'We have found the appropriate Rrefrence to article of the current row. Now we search for the RowID of the row
            ' which recpresents the internal article
            If refToInternalArticle <> "" Then

                ' If the article row is missing, theIdOfRefRow stays 0 and the row's own
                ' throughput is read.
                theCommand.CommandText = "SELECT RowID FROM Minutes WHERE ProgressStatementItBelongs = 0 And TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND InternalArticleName = '" & refToInternalArticle.Replace("'", "''") & "'"

                theRef = Nothing
                theRef = theCommand.ExecuteScalar

                Dim theIdOfRefRow As Long = 0

                If Not IsNothing(theRef) Then theIdOfRefRow = CLng(theRef)

                'We proceed to obtain the throughput of the article
                If theIdOfRefRow <> 0 Then theRowID = theIdOfRefRow

            End If

        End If

        theSQLstring = "SELECT NumericValues FROM DataMinutesExtended WHERE ColumnID = 'THROUGHPUT_PACE' AND IdInMinutes = " & theRowID.ToString
        theCommand.CommandText = theSQLstring
        factor = theCommand.ExecuteScalar

        theCommand.Dispose()

        If Not IsNothing(factor) Then
            Dim tem_factor As Double = CDbl(factor)
            If tem_factor = 0 Then tem_factor = 1.0
            Return tem_factor
        Else
            Return 1.0
        End If

    End Function

End Class

End Namespace
