' Reads and writes estimate data held in SQLite Minutes tables and in the SpreadsheetGear overhead
' workbook. The database helpers read base rows, which carry the fixed all-Y task index, for the
' current progress statement or for a named buffer. They find which internal articles referenced
' by task lines are missing from the base, and expand an internal article name into the rows of
' its set, following borrowed articles recursively with shared state that detects cycles. Two
' adjusters store numeric or text overrides in DataMinutesExtended, deleting the record when the
' value equals the column default, and flag the Minutes row for recomputation. The workbook
' helpers read and write currency rates on the native CURRENCIES sheet, unprotecting and
' reprotecting it around writes, and lock the workbook.
Imports DocumentFormat.OpenXml
Imports SpreadsheetGear
Imports LorsaTro.Common
Imports QDAPI.Qdv
Imports System.Data.SQLite
Imports LorsaTro.Data
Imports DocumentFormat.OpenXml.Office.CustomUI
Imports ChilkatDotNet4.OpenXML

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

#Region "Buffers and transfer of items"

    'to get the evaluated quantity of an item out of the SetVariables column
    Function GetEvaluatedQuantityFromSetVariables(ByVal setVariables As String) As Double
        ' Empty or whitespace-only input gives 0 without any parsing.
        If setVariables.Trim = "" Then Return 0
        ' The text is split into pairs on semicolons, then each pair on an equals sign; a pair
        ' that does not split into exactly two parts is skipped. For example "A=2;QEval=3.5"
        ' yields 3.5.
        Dim setVariablesInPairs As String() = SQLiteConvert.Split(setVariables, ";"c)
        For i As Integer = 0 To setVariablesInPairs.Length - 1
            Dim theNamedSetVariable As String() = SQLiteConvert.Split(setVariablesInPairs(i), "="c)
            If theNamedSetVariable.Length = 2 Then
                ' The name match ignores case and surrounding spaces, and the first QEVAL pair
                ' wins even if a later pair repeats it.
                If theNamedSetVariable(0).Trim.ToUpper = "QEVAL" Then
                    ' The point is replaced by Common.DecimalSeparator because CDbl parses with
                    ' the current culture, so "3.5" still converts where the comma is the decimal
                    ' mark.
                    Dim valueEval As Object = theNamedSetVariable(1).Trim.Replace(".", Common.DecimalSeparator)
                    ' If the conversion throws, the exception is swallowed and this 1 is returned,
                    ' so a malformed QEVAL value counts as one unit rather than zero.
                    Dim theEvaluatedValue As Double = 1
                    Try
                        theEvaluatedValue = CDbl(valueEval)
                    Catch ex As Exception
                    End Try
                    Return theEvaluatedValue
                End If
            End If
        Next
        ' No QEVAL pair at all gives 0.
        Return 0
    End Function

    ''' <summary>
    ''' Returns the highest LineNumber among base rows of the current progress statement, or -1 when
    ''' the maximum is null, not positive, or the query throws.
    ''' </summary>
    Function GetLastPopulatedRowInBase() As Integer
        Dim cmd As SQLiteCommand = GetNewCommand()
        Try
            ' The progress statement is formatted with "0" so it is inserted as a whole number
            ' without decimals.
            cmd.CommandText = "Select max(linenumber) from Minutes Where ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY'"
            Dim resultcount As Object = cmd.ExecuteScalar
            If resultcount IsNot Nothing AndAlso Not IsDBNull(resultcount) And resultcount > 0 Then
                Return CInt(resultcount)
            Else
                Return -1
            End If
        Catch ex As Exception
            Return -1
        Finally
            ' The command is disposed on every path, including the returns inside the Try and
            ' Catch.
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Collects the distinct non-blank ReferenceToInternalArticle values found on lines of one
    ''' task, or of every task whose index starts with the given text, within a line range of the
    ''' current progress statement.
    ''' </summary>
    Function GetReferenceToArticlesInLines(ByVal taskIndex As String, ByVal startingLineNumber As Integer, ByVal endingLineNumber As Integer) As List(Of String)

        If startingLineNumber <= 0 Then startingLineNumber = 1
        If endingLineNumber <= 0 Then endingLineNumber = 9999

        Dim whereClause As String = ""
        ' A 24-character index is matched exactly; any other length is used as a LIKE prefix, so
        ' an empty index matches every task. Single quotes are doubled for the SQL literal.
        If taskIndex.Length = 24 Then
            whereClause = "TaskIndex = '" & taskIndex.Replace("'", "''") & "'"
        Else
            whereClause = "TaskIndex LIKE '" & taskIndex.Replace("'", "''") & "%'"
        End If
        Dim refArticles As New List(Of String)
        Dim rdr As SQLiteDataReader = GetReader("SELECT DISTINCT ReferenceToInternalArticle FROM Minutes WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND  " & whereClause & " AND LineNumber >= " & startingLineNumber.ToString & " AND LineNumber <= " & endingLineNumber.ToString)
        If rdr.HasRows Then
            While rdr.Read
                Dim refArticle As String = rdr.Item("ReferenceToInternalArticle")
                ' Blank references are dropped, so the list holds only the articles actually
                ' borrowed by those lines.
                If refArticle.Trim <> "" Then
                    refArticles.Add(refArticle)
                End If
            End While
        End If
        rdr.Close()

        Return refArticles

    End Function

    ''' <summary>
    ''' Counts rows of one task in the Minutes table of the named buffer, filtered on progress
    ''' statement 255. The name becomes a schema qualifier, so "Buf" queries "Buf.Minutes". Returns
    ''' 0 for a zero or null count or any error.
    ''' </summary>
    Function GetRowCountInBuffer(bufferName As String, taskIndex As String) As Integer
        Dim bufferNameWithPeriod As String = ""
        bufferNameWithPeriod = bufferName.Trim & "."
        Dim theCmd As SQLiteCommand = GetNewCommand()
        Try
            theCmd.CommandText = "Select Count(*) from " & bufferNameWithPeriod & "Minutes Where ProgressStatementItBelongs = 255 AND TaskIndex = '" & taskIndex.Replace("'", "''") & "'"
            Dim resultcount As Object = theCmd.ExecuteScalar
            If resultcount IsNot Nothing AndAlso Not IsDBNull(resultcount) And resultcount > 0 Then
                Return CInt(resultcount)
            Else
                Return 0
            End If
        Catch ex As Exception
            Return 0
        Finally
            theCmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Appends every distinct internal article name defined on base rows to the caller's list, then
    ''' returns the references that none of those names match. The ByRef list is added to, not
    ''' cleared, and must not be Nothing.
    ''' </summary>
    Function GetMissingInternalArticles(ByVal listOfReferencesToBase As List(Of String), ByRef allInternalArticlesAlreadyInBase As List(Of String)) As List(Of String)
        Dim rdr As SQLiteDataReader = GetReader("SELECT DISTINCT InternalArticleName FROM Minutes WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND  TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND InternalArticleName <> ''")
        Dim missingInternalArticles As New List(Of String)
        If rdr.HasRows Then
            While rdr.Read
                Dim internalArticle As String = rdr.Item("InternalArticleName")
                If internalArticle.Trim <> "" Then
                    allInternalArticlesAlreadyInBase.Add(internalArticle)
                End If
            End While
        End If
        rdr.Close()

        ' Matching is exact and case-sensitive, and a reference repeated in the input appears
        ' repeatedly in the result.
        For Each referencedArticle As String In listOfReferencesToBase
            If Not allInternalArticlesAlreadyInBase.Contains(referencedArticle) Then
                missingInternalArticles.Add(referencedArticle)
            End If
        Next

        Return missingInternalArticles
    End Function

    ''' <summary>
    ''' Resolves each internal name and merges the resulting rows into one dictionary keyed by line
    ''' number; a line already present keeps its first entry. A name that is unknown or circular
    ''' contributes nothing because the resolver returns Nothing. Without a buffer name, base rows
    ''' of the current progress statement are searched.
    ''' </summary>
    Function GetAllRowsFromBaseInvolvedInInternalNames(ByVal internalNames As List(Of String), Optional ByVal theBufferName As String = "", Optional ByVal theBufferID As String = "") As Dictionary(Of Integer, infoFromBaseInternalName)
        Dim allRowsFromBaseInvolved As New Dictionary(Of Integer, infoFromBaseInternalName)
        For Each referenceInternalArticle As String In internalNames
            ' The circular flag is shared by the whole recursive resolution, so it is cleared
            ' before each top-level name; otherwise one cycle would make every later name resolve
            ' to Nothing as well.
            _internalNameIsCircular = False
            Dim rowsFromBaseInvolved As Dictionary(Of Integer, infoFromBaseInternalName) = GetInfoFromInternalName(referenceInternalArticle, theBufferName, theBufferID)
            If Not IsNothing(rowsFromBaseInvolved) Then
                For Each infoRow As infoFromBaseInternalName In rowsFromBaseInvolved.Values
                    If Not allRowsFromBaseInvolved.ContainsKey(infoRow.lineNumber) Then allRowsFromBaseInvolved.Add(infoRow.lineNumber, infoRow)
                Next
            End If
        Next
        Return allRowsFromBaseInvolved
    End Function

    ''' <summary>
    ''' Names whose sets are being walked on the current recursion path; meeting one of them again
    ''' as a borrowed article means a cycle.
    ''' </summary>
    Private _internalNamesBeingResolved As New HashSet(Of String)
    ''' <summary>
    ''' Set by any recursion level that detects a cycle and read by every level above it; it is
    ''' reset only in GetAllRowsFromBaseInvolvedInInternalNames.
    ''' </summary>
    Private _internalNameIsCircular As Boolean

    ''' <summary>
    ''' Finds the row that defines the internal name, then, when that row heads a set, walks the
    ''' rows of the set and recursively expands members that borrow another article. The result is
    ''' keyed by line number; Nothing means the name was not found or a cycle was detected.
    ''' </summary>
    Private Function GetInfoFromInternalName(ByVal referenceInternalArticle As String, ByVal theBufferName As String, ByVal theBufferID As String) As Dictionary(Of Integer, infoFromBaseInternalName)

        'Returns a list of objects containing info on rows that include the default internal code name given as an argument
        'Checks the set of rows pointed to by the referenced internal code, and returns a member in the list if there are rows within a set
        ' under a same internal code name.

        Dim bufferNameWithPeriod As String = ""
        ' With a buffer name, the buffer's table is queried on progress statement 255 with the
        ' supplied task index; otherwise theBufferID is overwritten with the base task index and
        ' the current progress statement is used.
        Dim bufferTaskIndex As String = ""
        If theBufferName.Trim <> "" Then
            bufferNameWithPeriod = theBufferName.Trim & "."
            bufferTaskIndex = "ProgressStatementItBelongs = 255 AND "
        Else
            theBufferID = "YYYYYYYYYYYYYYYYYYYYYYYY"
            bufferTaskIndex = "ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND "
        End If

        Dim theCmd As SQLiteCommand = GetNewCommand()
        Dim internalNameList As New Dictionary(Of Integer, infoFromBaseInternalName)

        Dim rdr As SQLiteDataReader = GetReader("SELECT RowID, LineNumber, SetDepth, ReferenceToInternalArticle FROM " & bufferNameWithPeriod & "Minutes WHERE " & bufferTaskIndex & " TaskIndex = '" & theBufferID.Replace("'", "''") & "' AND InternalArticleName = '" & referenceInternalArticle.Replace("'", "''") & "' ORDER BY LineNumber ASC")
        If rdr.HasRows Then
            ' Only the first matching row, the one with the lowest line number, is used; later
            ' rows with the same internal name are ignored.
            rdr.Read()
            Dim rowID As Long = rdr.Item("RowID")
            Dim lineNumber As Integer = rdr.Item("LineNumber")
            Dim setDepth As Integer = rdr.Item("SetDepth")
            Dim internalName As String = referenceInternalArticle
            Dim referencedInternalName As String = rdr.Item("ReferenceToInternalArticle")
            ' The reader is closed before the set is scanned and before any recursive call opens
            ' readers of its own.
            rdr.Close()

            Dim theBaseInfoRow As New infoFromBaseInternalName With {
                        .rowID = rowID,
                        .lineNumber = lineNumber,
                        .setDepth = setDepth,
                        .internalName = internalName,
                        .referenceToInternaName = referencedInternalName
                        }
            ' The header row itself is always part of a successful result.
            internalNameList.Add(lineNumber, theBaseInfoRow)


            Dim isCircular As Boolean = False

            'Security
            If setDepth > 0 And setDepth < 9 Then
                ' Only headers with a depth from 1 to 8 are scanned for members; other depths
                ' return the header alone.
                Dim previousSetDepth As Integer = setDepth
                Dim setDepthIsClosing As Boolean = False
                Dim rdr1 As SQLiteDataReader = GetReader("SELECT RowID, LineNumber, SetDepth, InternalArticleName, ReferenceToInternalArticle FROM " & bufferNameWithPeriod & "Minutes WHERE " &
                                                     bufferTaskIndex & " TaskIndex = '" & theBufferID.Replace("'", "''") & "' AND LineNumber > " & lineNumber.ToString & " ORDER BY LineNumber ASC")
                If rdr1.HasRows Then
                    While rdr1.Read
                        Dim currentSetDepth As Integer = rdr1.Item("SetDepth")
                        ' The first row after the header must be exactly one level deeper,
                        ' otherwise the header has no members and the scan stops at once. Example:
                        ' a depth-2 header followed by a depth-3 row continues; followed by
                        ' another depth-2 row it stops.
                        If Not setDepthIsClosing AndAlso currentSetDepth <> previousSetDepth + 1 Then Exit While 'only the lines that create setting should be checked
                        setDepthIsClosing = True
                        ' From the first member on, the scan stops at a row back at the header's
                        ' depth or shallower, or one that jumps more than one level past the
                        ' previous row. Example: header depth 1, then rows at depths 2, 3, 3, 2, 1
                        ' take the four deeper rows and stop at the last.
                        If currentSetDepth <= setDepth OrElse currentSetDepth > previousSetDepth + 1 Then Exit While 'we reached the end of the set!
                        Dim borrowedArticle As String = rdr1.Item("ReferenceToInternalArticle")
                        Dim borrowedRowID As Long = rdr1.Item("RowID")
                        Dim currentLineNumber As Integer = rdr1.Item("LineNumber")
                        Dim currentInternalName As String = rdr1.Item("InternalArticleName")
                        ' A member with a non-blank reference borrows another article: the member
                        ' row is stored, then the borrowed article's own rows are merged in.
                        If borrowedArticle.Trim <> "" Then
                            Dim InfoRowBorrowedSet As New infoFromBaseInternalName With {
                                .rowID = borrowedRowID,
                                .lineNumber = currentLineNumber,
                                .setDepth = currentSetDepth,
                                .internalName = currentInternalName,
                                .referenceToInternaName = borrowedArticle}
                            ' A line number already in the result keeps its existing entry.
                            If Not internalNameList.ContainsKey(currentLineNumber) Then
                                internalNameList.Add(currentLineNumber, InfoRowBorrowedSet)
                            End If

                            ' A member that borrows another article is resolved recursively
                            ' against the same buffer. Its rows are merged unless their line is
                            ' already present.
                            ' A cycle found at any depth makes every article on the way resolve
                            ' to Nothing.
                            Dim rowsFromBorrowedSet As Dictionary(Of Integer, infoFromBaseInternalName) = Nothing
                            ' A self-reference, or a name already on the recursion path, raises
                            ' the shared circular flag instead of recursing.
                            If borrowedArticle = referenceInternalArticle OrElse _internalNamesBeingResolved.Contains(borrowedArticle) Then
                                _internalNameIsCircular = True
                            Else
                                ' The current name sits on the path only during the nested call;
                                ' Finally removes it even if that call throws, so later
                                ' resolutions do not see stale names.
                                _internalNamesBeingResolved.Add(referenceInternalArticle)
                                Try
                                    rowsFromBorrowedSet = GetInfoFromInternalName(borrowedArticle, theBufferName, theBufferID)
                                Finally
                                    _internalNamesBeingResolved.Remove(referenceInternalArticle)
                                End Try
                            End If
                            ' The flag is checked even after a nested call returned, because a
                            ' deeper level may have set it; every level on the chain then returns
                            ' Nothing.
                            If _internalNameIsCircular Then
                                isCircular = True
                                Exit While
                            End If
                            If Not IsNothing(rowsFromBorrowedSet) Then
                                For Each infoRow As infoFromBaseInternalName In rowsFromBorrowedSet.Values
                                    If Not internalNameList.ContainsKey(infoRow.lineNumber) Then
                                        ' A merged row that defines the very name being resolved
                                        ' also counts as a cycle and stops the scan.
                                        If infoRow.internalName = referenceInternalArticle Then
                                            isCircular = True
                                            Exit While
                                        Else
                                            internalNameList.Add(infoRow.lineNumber, infoRow)
                                        End If
                                    End If
                                Next
                            End If
                        Else
                            Dim InfoRowBorrowedSet As New infoFromBaseInternalName With {
                                .rowID = borrowedRowID,
                                .lineNumber = currentLineNumber,
                                .setDepth = currentSetDepth,
                                .internalName = currentInternalName,
                                .referenceToInternaName = ""}
                            If Not internalNameList.ContainsKey(currentLineNumber) Then
                                internalNameList.Add(currentLineNumber, InfoRowBorrowedSet)
                            End If
                        End If
                        ' Tracks the last accepted row so each following row can go at most one
                        ' level deeper than it.
                        previousSetDepth = currentSetDepth
                    End While

                End If
                rdr1.Close()
            End If
            theCmd.Dispose()
            ' A cycle found at this level discards every row collected so far.
            If isCircular = True Then Return Nothing
            Return internalNameList
        Else
            ' No row defines the name, so Nothing is returned.
            rdr.Close()
            theCmd.Dispose()
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Gets the first and last rows of the set that contains currentRow in the given task. The
    ''' header lookup runs first and QuantityCode is then passed to the last-row lookup, so the
    ''' order of the two calls matters.
    ''' </summary>
    Private Sub GetTopAndBottomRowsOfSet(taskIndex As String,
                                         currentRow As Integer,
                                         ByRef topRow As Integer,
                                         ByRef bottomrow As Integer,
                                         Optional currentRowSetDepth As Integer = -1)
        Dim QuantityCode As Integer = 0
        Dim ArticleCode As Integer = 0
        topRow = GetMainHeaderRowOfSet(taskIndex, currentRow, ArticleCode, QuantityCode, currentRowSetDepth)
        bottomrow = GetRealLastRowOfSet(taskIndex, currentRow, QuantityCode, currentRowSetDepth)
    End Sub

    Private Function AdjustFieldInDataMinuteExtended(ByRef Cmd As SQLiteCommand,
                                                     ByVal FieldIdentifier As String,
                                                     ByVal NewValue As Double,
                                                     ByVal RowID As Long,
                                                     Optional ByVal MarkRowIDForRecalc As Boolean = True,
                                                     Optional ByRef RowMarkedForComputing As Boolean = False) As Boolean
        '!!!!!!Needs a valid and existing cmd not bases on the sqlite tranaction
        RowMarkedForComputing = False
        ' The column definition supplies the default that decides between storing and deleting.
        Dim variableColDef As ColumnDefiner = VarColsMinutes(FieldIdentifier)
        Dim ValueToReturnIfNull As Double = variableColDef.DefaultValue

        If NewValue = ValueToReturnIfNull Then 'there is an index that prevents record if value same as default value
            Cmd.CommandText = "Select Count(*) From DataMinutesExtended WHERE IDInMinutes = " & RowID.ToString & " AND ColumnID = '" & FieldIdentifier & "'"
            Dim resultcount As Object = Cmd.ExecuteScalar
            ' Only when an existing record is removed is the row flagged and True returned; with
            ' no record nothing changes and False is returned.
            If resultcount IsNot Nothing AndAlso Not IsDBNull(resultcount) AndAlso CInt(resultcount) > 0 Then
                Cmd.CommandText = String.Format("DELETE FROM DataMinutesExtended WHERE IDInMinutes = " & RowID.ToString & " AND ColumnID = '" & FieldIdentifier & "'")
                Cmd.ExecuteNonQuery()
                If MarkRowIDForRecalc Then
                    ' Both data flags are set, and embedded Excel recalculation is requested only
                    ' for rows that actually hold an embedded workbook.
                    Cmd.CommandText = String.Format("UPDATE Minutes SET DataIsWrong = 1, SellingDataIsWrong = 1, EmbeddedExcelNeedsCalc = CASE WHEN EmbeddedExcel is Null THEN 0 ELSE 1 END WHERE RowID = " & RowID.ToString)
                    Cmd.ExecuteNonQuery()
                    RowMarkedForComputing = True
                End If
                Return True
            End If
            Return False
        End If
        ' The parameter stays on the command and serves the compare, update and insert statements
        ' that follow.
        Common.AddParameter2Cmd(Cmd, "@Value", DbType.Double, 4, NewValue)


        'confirm the value is different
        Cmd.CommandText = "Select Count(*) From DataMinutesExtended WHERE IDInMinutes = " & RowID.ToString & " AND ColumnID = '" & FieldIdentifier & "' AND NumericValues = @Value"
        Dim resultcount2 As Object = Cmd.ExecuteScalar
        ' An exactly equal stored value returns False without flagging the row; for example,
        ' writing 2.5 over a stored 2.5 changes nothing.
        If resultcount2 IsNot Nothing AndAlso Not IsDBNull(resultcount2) AndAlso CInt(resultcount2) = 1 Then
            'value is already the same
            Return False
        End If

        ' An update that touches no row means no override exists yet, so one is inserted on the
        ' same command.
        Dim nbrOfRowsAffected As Integer = SQLiteExecNonQuery("UPDATE DataMinutesExtended SET NumericValues = @Value WHERE IDInMinutes = " & RowID.ToString & " AND ColumnID = '" & FieldIdentifier & "'", Cmd)
        If nbrOfRowsAffected = 0 Then
            nbrOfRowsAffected = SQLiteExecNonQuery("Insert Into DataMinutesExtended(IDInMinutes, ColumnID, NumericValues) values (" & RowID.ToString & ",'" & FieldIdentifier & "', @Value)", Cmd)
        End If
        ' The row is flagged after any write attempt, before the affected count decides the return
        ' value.
        If MarkRowIDForRecalc Then
            Cmd.CommandText = String.Format("UPDATE Minutes SET DataIsWrong = 1, SellingDataIsWrong = 1, EmbeddedExcelNeedsCalc = CASE WHEN EmbeddedExcel is Null THEN 0 ELSE 1 END WHERE RowID = " & RowID.ToString)
            Cmd.ExecuteNonQuery()
            RowMarkedForComputing = True
        End If

        If nbrOfRowsAffected > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Text counterpart of AdjustFieldInDataMinuteExtended: same default deletion, unchanged-value
    ''' check and recalculation flagging, but the value goes into TextValue.
    ''' </summary>
    Private Function AdjustStringFieldInDataMinuteExtended(ByRef Cmd As SQLiteCommand,
                                                     FieldIdentifier As String,
                                                     NewValue As String,
                                                     RowID As Long,
                                                     Optional ByVal MarkRowIDForRecalc As Boolean = True,
                                                     Optional ByRef RowMarkedForComputing As Boolean = False) As Boolean
        '!!!!!!Needs a valid and existing cmd not bases on the sqlite tranaction
        RowMarkedForComputing = False
        Dim variableColDef As ColumnDefiner = VarColsMinutes(FieldIdentifier)
        Dim ValueToReturnIfNull As String = variableColDef.DefaultValue

        If NewValue = ValueToReturnIfNull Then 'there is an index that prevents record if value same as default value
            Cmd.CommandText = "Select Count(*) From DataMinutesExtended WHERE IDInMinutes = " & RowID.ToString & " AND ColumnID = '" & FieldIdentifier & "'"
            Dim resultcount As Object = Cmd.ExecuteScalar
            If resultcount IsNot Nothing AndAlso Not IsDBNull(resultcount) AndAlso CInt(resultcount) > 0 Then
                Cmd.CommandText = String.Format("DELETE FROM DataMinutesExtended WHERE IDInMinutes = " & RowID.ToString & " AND ColumnID = '" & FieldIdentifier & "'")
                Cmd.ExecuteNonQuery()
                If MarkRowIDForRecalc Then
                    Cmd.CommandText = String.Format("UPDATE Minutes SET DataIsWrong = 1, SellingDataIsWrong = 1, EmbeddedExcelNeedsCalc = CASE WHEN EmbeddedExcel is Null THEN 0 ELSE 1 END WHERE RowID = " & RowID.ToString)
                    Cmd.ExecuteNonQuery()
                    RowMarkedForComputing = True
                End If
                Return True
            End If
            Return False
        End If
        Common.AddParameter2Cmd(Cmd, "@Value", DbType.String, 8, NewValue)

        'confirm the value is different
        Cmd.CommandText = "Select Count(*) From DataMinutesExtended WHERE IDInMinutes = " & RowID.ToString & " AND ColumnID = '" & FieldIdentifier & "' AND TextValue = @Value"
        Dim resultcount2 As Object = Cmd.ExecuteScalar
        ' An identical stored text returns False and leaves the row flags untouched.
        If resultcount2 IsNot Nothing AndAlso Not IsDBNull(resultcount2) AndAlso CInt(resultcount2) = 1 Then
            'value is already the same
            Return False
        End If

        Dim nbrOfRowsAffected As Integer = SQLiteExecNonQuery("UPDATE DataMinutesExtended SET TextValue = @Value WHERE IDInMinutes = " & RowID.ToString & " AND ColumnID = '" & FieldIdentifier & "'", Cmd)
        If nbrOfRowsAffected = 0 Then
            nbrOfRowsAffected = SQLiteExecNonQuery("Insert Into DataMinutesExtended(IDInMinutes, ColumnID, TextValue) values (" & RowID.ToString & ",'" & FieldIdentifier & "', @Value)", Cmd)
        End If
        If MarkRowIDForRecalc Then
            Cmd.CommandText = String.Format("UPDATE Minutes SET DataIsWrong = 1, SellingDataIsWrong = 1, EmbeddedExcelNeedsCalc = CASE WHEN EmbeddedExcel is Null THEN 0 ELSE 1 END WHERE RowID = " & RowID.ToString)
            Cmd.ExecuteNonQuery()
            RowMarkedForComputing = True
        End If

        If nbrOfRowsAffected > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

#End Region


    ''' <summary>
    ''' True once GetUserAPILockOnWorkbook has locked the overhead workbook;
    ''' UnprotectNativeOverheadSheet uses it to choose which password to unprotect with.
    ''' </summary>
    Public ReadOnly Property IsOverheadWorkbookProtectedThruUserAPI As Boolean
        Get
            Return _OverheadWorkbookIsProtectedThruUserAPI
        End Get
    End Property

    ''' <summary>
    ''' Like the overhead property, each of these only reports its private flag and has no side
    ''' effects.
    ''' </summary>
    Public ReadOnly Property IsOriginalBOQWorkbookProtectedThruUserAPI As Boolean
        Get
            Return _OriginalBOQWorkbookIsProtectedThruUserAPI
        End Get
    End Property
    Public ReadOnly Property IsImageOfBOQWorkbookProtectedThruUserAPI As Boolean
        Get
            Return _ImageOfBOQWorkbookIsProtectedThruUserAPI
        End Get
    End Property
    Public ReadOnly Property IsWBSWorkbookProtectedThruUserAPI As Boolean
        Get
            Return _WBSWorkbookIsProtectedThruUserAPI
        End Get
    End Property


#Region "Overhead workbook manager"
#Region "Currency manager"
    ''' <summary>
    ''' Reads the rate table from the first sheet whose IV3 merge area reads NATIVE and IV2 reads
    ''' CURRENCIES; keys are trimmed upper-case codes from the first column and values are
    ''' fractions. With no such sheet the dictionary is empty.
    ''' </summary>
    Public Function GetCurrencyRates() As Dictionary(Of String, Double)
        Dim CurrencyRates As New Dictionary(Of String, Double)
        For Each ws As SpreadsheetGear.IWorksheet In OverheadWorkbook.Worksheets
            If ws.Range("IV3").MergeArea.Text = "NATIVE" Then
                Dim sheetName As String = ws.Range("IV2").MergeArea.Text
                If sheetName = "CURRENCIES" Then
                    ' Zero-based rows from 11 up to the row before the one whose column 255 cell
                    ' reads TOTAL CORE ESTIMATE are read; without that marker only row 11 is read.
                    Dim LastRowCurrency As Integer = 11
                    For i As Integer = 11 To 65535
                        If ws.Cells(i, 255).Text = "TOTAL CORE ESTIMATE" Then
                            LastRowCurrency = i - 1
                            Exit For
                        End If
                    Next
                    Dim IndexCur As String
                    For theRowIndex As Integer = 11 To LastRowCurrency
                        IndexCur = ws.Cells(theRowIndex, 0).Text.Trim.ToUpper
                        If IndexCur <> "" Then
                            ' An empty cell converts to 0. The stored percent value is divided
                            ' by 100 to give the rate.
                            Dim CurrentCurrencyRate As Double = Convert.ToDouble(ws.Cells(theRowIndex, 247).Value) / 100
                            ' A code that appears twice on the sheet makes Add throw, since keys
                            ' must be unique.
                            CurrencyRates.Add(IndexCur, CurrentCurrencyRate)
                        End If
                    Next
                    ' Only the first matching sheet is used.
                    Exit For
                End If
            End If
        Next
        Return CurrencyRates
    End Function

    ''' <summary>
    ''' Normalizes incoming codes to trimmed upper case, keeping the first of any that collide, then
    ''' writes each matching row's rate as a percentage in zero-based column 247. Example: a key
    ''' "usd " with 0.92 writes 92 on the USD row. The return value counts only non-native rows
    ''' written.
    ''' </summary>
    Public Function WriteCurrencyRates(ByVal CurrencyRates As Dictionary(Of String, Double)) As Integer
        Dim newcurrencyRates As New Dictionary(Of String, Double)
        Dim currencyCount As Integer = 0
        For Each CurrencyRate As KeyValuePair(Of String, Double) In CurrencyRates
            If Not newcurrencyRates.ContainsKey(CurrencyRate.Key.Trim.ToUpper) Then newcurrencyRates.Add(CurrencyRate.Key.Trim.ToUpper, CurrencyRate.Value)
        Next
        For Each ws As SpreadsheetGear.IWorksheet In OverheadWorkbook.Worksheets
            If ws.Range("IV3").MergeArea.Text = "NATIVE" Then
                Dim sheetName As String = ws.Range("IV2").MergeArea.Text
                If sheetName = "CURRENCIES" Then
                    Dim LastRowCurrency As Integer = 11
                    ' The native currency code comes from the same cell that
                    ' GetCurrencyOfTheEstimate returns.
                    Dim nativeCurrency As String = ws.Cells(2, 5).Text.Trim.ToUpper
                    ' The unprotect helper returns the password it used, and Finally reprotects
                    ' the sheet with it even if a write throws.
                    Dim ProtectionString As String = Me.UnprotectNativeOverheadSheet(ws)
                    Try
                        For i As Integer = 11 To 65535
                            If ws.Cells(i, 255).Text = "TOTAL CORE ESTIMATE" Then
                                LastRowCurrency = i - 1
                                Exit For
                            End If
                        Next
                        Dim IndexCur As String
                        For theRowIndex As Integer = 11 To LastRowCurrency
                            IndexCur = ws.Cells(theRowIndex, 0).Text.Trim.ToUpper
                            If newcurrencyRates.ContainsKey(IndexCur) Then
                                If IndexCur <> nativeCurrency Then
                                    ws.Cells(theRowIndex, 247).Value = newcurrencyRates(IndexCur) * 100 'for standard percent format
                                    currencyCount += 1
                                Else
                                    ' The native currency row is forced to 100 whatever rate was
                                    ' supplied for it, and it is not counted.
                                    ws.Cells(theRowIndex, 247).Value = 100
                                End If
                            End If
                        Next
                    Finally
                        ws.Protect(ProtectionString)
                    End Try
                    Exit For
                End If
            End If
        Next
        Return currencyCount
    End Function

    ''' <summary>
    ''' Unprotects the sheet with the lock password when the workbook was locked through this API,
    ''' otherwise with an empty one, and returns that password so the caller can reprotect. If
    ''' unprotecting throws, an empty string is returned.
    ''' </summary>
    Private Function UnprotectNativeOverheadSheet(ByVal ws As SpreadsheetGear.IWorksheet) As String

        Dim ProtectionString As String = ""
        Try
            If _OverheadWorkbookIsProtectedThruUserAPI Then
                ProtectionString = "IaesQDV7123456"
                ws.Unprotect(ProtectionString)
            Else
                ProtectionString = ""
                ws.Unprotect(ProtectionString)
            End If
        Catch ex As Exception
            ProtectionString = ""
        End Try
        Return ProtectionString
    End Function

    ''' <summary>
    ''' Returns the trimmed upper-case code from zero-based cell (2,5) of the native CURRENCIES
    ''' sheet, or an empty string when no such sheet exists.
    ''' </summary>
    Function GetCurrencyOfTheEstimate() As String
        For Each ws As SpreadsheetGear.IWorksheet In OverheadWorkbook.Worksheets
            If ws.Range("IV3").MergeArea.Text = "NATIVE" Then
                Dim sheetName As String = ws.Range("IV2").MergeArea.Text
                If sheetName = "CURRENCIES" Then
                    Return ws.Cells(2, 5).Text.Trim.ToUpper
                End If
            End If
        Next
        Return ""
    End Function

#End Region

#End Region

    ''' <summary>
    ''' Locks the overhead workbook once: native sheets are protected with the lock password, other
    ''' sheets are unprotected, then the structure is protected. Returns True when already locked or
    ''' when every step succeeds; after an exception the flag stays False while sheets protected
    ''' before the failure remain protected.
    ''' </summary>
    Public Function GetUserAPILockOnWorkbook(ByVal WhichWorkbook As SelectWorkbook) As Boolean 'could fail - protect the workbook so that another user cannot get access
        Dim successProtection As Boolean
        If Not _OverheadWorkbookIsProtectedThruUserAPI Then
            Try
                For Each ws As SpreadsheetGear.IWorksheet In OverheadWorkbook.Worksheets
                    If ws.Range("IV3").MergeArea.Text = "NATIVE" Then
                        ws.Protect("IaesQDV7123456")
                    Else
                        ws.Unprotect("") 'for the moment without passwords
                    End If
                Next
                Me.OverheadWorkbook.Protect("IaesQDV7123456", True, False) 'protect structure
                ' Setting the flag makes later calls return True at once and tells
                ' UnprotectNativeOverheadSheet to use the lock password.
                _OverheadWorkbookIsProtectedThruUserAPI = True
                successProtection = True
            Catch ex As Exception
                successProtection = False
            End Try
        Else
            successProtection = True
        End If
        Return successProtection
    End Function


End Class

End Namespace
