' Copies return-field, slave-list and tree-level values from a specially marked worksheet into
' per-list SQLite helper tables. It also looks up Minutes and BoQ rows by task index, line number
' or hex index, and pushes "data is wrong" recalculation flags through the estimate with SQL
' updates. SetDataIsWrongFlags recurses from changed rows to the rows that reference their
' articles, using the field cq to stop a clause from re-entering itself, while
' GetArticleReferences climbs parent set rows with cr as its own guard. A level-1 final call then
' rolls the flags up to each task's line-0 row and on to the BoQ flags.
Imports SpreadsheetGear
Imports QDAPI
Imports Qdv
Imports Qdv.CommonApi
Imports SpreadsheetGear.Advanced.Cells
Imports SpreadsheetGear.Drawing
Imports GemBox.Spreadsheet
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Transactions
Imports DevExpress
Imports Newtonsoft.Json
Imports Qdv.CommonFunctions
Imports Qdv.Common
Imports Qdv.CommonFunctions2
Imports System.Security.Cryptography
Imports DocumentFormat.OpenXml
Imports Dispatcher

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable


    ''' <summary>
    ''' Where clauses currently being processed by SetDataIsWrongFlags: reset at level 1, added on
    ''' entry and removed on exit, so only a clause already on the active recursion chain is
    ''' skipped.
    ''' </summary>
    Private cq As List(Of String)
    ''' <summary>
    ''' Article names on the active GetArticleReferences parent chain: reset at level 1 and removed
    ''' on the way back out, which stops a parent cycle from recursing forever.
    ''' </summary>
    Private cr As List(Of String)

#Region "Level I Helper Data Tables"

    Private Sub ReadReturnFields(ByVal worksheet As IWorksheet, ByVal progress As Integer)
        Dim ProgressString As String = ""
        ' Progress 0 targets the base tables; any other value adds a suffix, e.g. progress 3 gives
        ' "$P3" and, for a WBS sheet, the table "LIST_$WBS$P3".
        If progress <> 0 Then ProgressString = "$P" & progress.ToString
        Dim IsWBS As Boolean = False
        Dim IsList As Boolean = False
        Dim TypeOfList As String = worksheet.Cells("IV4").Text
        Dim TableName As String = ""
        Dim KindIDCol As Integer = 0
        Dim KindIDColFull As String = ""
        ' The marker cell IV2 selects the target table and key column. Only WBS uses the fixed
        ' column 245 for KindID; the other kinds keep KindIDCol at 0 and read the key from column
        ' 0. An unrecognised marker returns before any command is created.
        Select Case worksheet.Cells("IV2").Text
            Case "WBS"
                IsWBS = True
                TableName = "LIST_$WBS" & ProgressString
                KindIDCol = 245
            Case "LIST BOX"
                IsList = True
                TableName = "LIST_" & TypeOfList & ProgressString
                KindIDColFull = TypeOfList
            Case "MATERIAL", "WORKFORCE", "TIMEFRAMEM", "TIMEFRAMEW"
                TableName = "LIST_" & TypeOfList & "_KindID" & ProgressString
                KindIDColFull = TypeOfList & "_KindID"
            Case Else
                Return
        End Select
        Dim cells As Advanced.Cells.IValues = CType(worksheet, IValues)
        Dim LastCol As Integer = GetLastColumn(worksheet)
        ' Sorted by column index, so the INSERT column list and the per-row values both follow
        ' left-to-right sheet order.
        Dim extrafields As New SortedList(Of Integer, String)
        Dim WhichExtraFieldsAreText As New List(Of Integer)
        'Add the extra columns in the table
        For col As Integer = 2 To LastCol
            Dim ColKind As SortOfColumn = GetColumnKind(worksheet, col)
            If ColKind = SortOfColumn.ReturnField Or ColKind = SortOfColumn.TimeframeBL Or ColKind = SortOfColumn.SlaveList Then
                Dim NameCol As String = worksheet.Cells(7, col).Text
                If NameCol <> "" Then
                    If VarColsMinutes.ContainsKey(NameCol) Then 'If it was not changed in ViewCreator
                        extrafields.Add(col, NameCol)
                        If VarColsMinutes(NameCol).FieldFormat = FieldFormat.String Then
                            WhichExtraFieldsAreText.Add(col)
                        End If
                    End If
                End If
            End If
        Next
        ' One command serves every row: parameters are created once here and only their values are
        ' overwritten inside the row loop.
        Dim SqlcmdInsert As New SQLite.SQLiteCommand("", EstimateConnection)
        Dim field1 As String = If(IsList, "KindID, FullName", "KindID")
        Dim field1Parm As String = If(IsList, "@KindID, @FullName", "@KindID")
        Common.AddParameter2Cmd(SqlcmdInsert, "@KindID", DbType.String, 0, "")
        If IsList Then
            Common.AddParameter2Cmd(SqlcmdInsert, "@FullName", DbType.String, 0, "")
        End If
        Dim AtLeastOneExtraColumn As Boolean = False
        Dim AtLeastOneColumnWithText As Boolean = False
        For Each kvp1 In extrafields
            Dim colpos As Integer = kvp1.Key
            Dim colName As String = kvp1.Value
            field1 = field1 & ", " & colName
            field1Parm = field1Parm & ", @" & colName
            If WhichExtraFieldsAreText.Contains(colpos) Then
                Common.AddParameter2Cmd(SqlcmdInsert, "@" & colName, DbType.String, 4, "")
            Else
                Common.AddParameter2Cmd(SqlcmdInsert, "@" & colName, DbType.Double, 0, 0)
            End If
            AtLeastOneExtraColumn = True

        Next
        ' Eight-level tree lists get 16 extra text columns. For list "CAT", column 'CAT_3' binds
        ' to @CAT$_3 and 'CAT_DESC_3' to @CAT$Desc_3; the SQL column names are single-quoted.
        If IsList AndAlso VarColsMinutes.ContainsKey(TypeOfList) Then 'THis is if it was not removed from ViewCreator
            If VarColsMinutes(TypeOfList).TreeStructure = TreeStructure._8Levels Then
                For L As Integer = 1 To 8
                    field1 = field1 & ", " & "'" & TypeOfList & "_" & L & "'"
                    field1Parm = field1Parm & ", @" & TypeOfList & "$_" & L
                    Common.AddParameter2Cmd(SqlcmdInsert, "@" & TypeOfList & "$_" & L, DbType.String, 4, "")
                Next
                For L As Integer = 1 To 8
                    field1 = field1 & ", " & "'" & TypeOfList & "_DESC_" & L & "'"
                    field1Parm = field1Parm & ", @" & TypeOfList & "$Desc_" & L
                    Common.AddParameter2Cmd(SqlcmdInsert, "@" & TypeOfList & "$Desc_" & L, DbType.String, 4, "")
                Next
                AtLeastOneColumnWithText = True
            End If
        End If
        ' A list box is still written when it has no extra columns, because KindID and FullName
        ' alone are worth storing; the other kinds need at least one extra field.
        If AtLeastOneExtraColumn OrElse IsList Then
            SqlcmdInsert.CommandText = "INSERT INTO " & TableName & " (" & field1 & ") Values(" & field1Parm & ")"
            ' Data rows start at row 11 and run for GetNbOfRows rows.
            For line As Integer = 11 To 11 + GetNbOfRows(worksheet) - 1
                ' Header rows of non-WBS sheets are never inserted. They only set the parameter
                ' for their outline level, and that value stays bound, so each later detail row
                ' carries the codes and descriptions of its ancestors.
                If (Not IsWBS) AndAlso RowIsAHeaderRow(worksheet, line) Then
                    'These columns only contain text
                    If AtLeastOneColumnWithText Then
                        Dim OutlineLevels As Integer = worksheet.Cells(line, 0).EntireRow.OutlineLevel
                        SqlcmdInsert.Parameters("@" & TypeOfList & "$_" & OutlineLevels).Value = GetTextFromCell2(worksheet, line, KindIDCol, "").ToUpper.Trim
                        ' Row 11 always gets an empty description, here and for FullName below.
                        SqlcmdInsert.Parameters("@" & TypeOfList & "$Desc_" & OutlineLevels).Value = If(line = 11, "", GetTextFromCell2(worksheet, line, 1, "").Trim)
                    End If
                Else
                    ' Code added to set all sub org levels to an empty field and not leave them from a previous row. (CheckForDisplayInDrawing)
                    If AtLeastOneColumnWithText Then
                        Dim OutlineLevels As Integer = worksheet.Cells(line, 0).EntireRow.OutlineLevel
                        SqlcmdInsert.Parameters("@" & TypeOfList & "$_" & OutlineLevels).Value = GetTextFromCell2(worksheet, line, KindIDCol, "").ToUpper.Trim
                        SqlcmdInsert.Parameters("@" & TypeOfList & "$Desc_" & OutlineLevels).Value = If(line = 11, "", GetTextFromCell2(worksheet, line, 1, "").Trim)

                        ' Levels below the current row are blanked so a deeper branch seen earlier
                        ' does not leak in. For example, after a level-5 header a level-3 row
                        ' clears levels 4 to 8.
                        For L As Integer = OutlineLevels + 1 To 8
                            SqlcmdInsert.Parameters("@" & TypeOfList & "$_" & L).Value = ""
                            SqlcmdInsert.Parameters("@" & TypeOfList & "$Desc_" & L).Value = ""
                        Next
                    End If

                    Dim KindId As String = GetTextFromCell2(worksheet, line, KindIDCol, "").ToUpper.Trim
                    Dim NameId As String = If(line = 11, "", GetTextFromCell2(worksheet, line, 1, "").Trim)
                    SqlcmdInsert.Parameters("@KindID").Value = KindId
                    If IsList Then SqlcmdInsert.Parameters("@FullName").Value = NameId
                    ' An empty key is skipped except on row 11, which is inserted even with an
                    ' empty KindID; keys containing "#REF!" are always skipped.
                    If KindId = "" And line > 11 Then
                        Continue For
                    ElseIf KindId.Contains("#REF!") Then
                        Continue For
                    End If
                    For Each kvp1 In extrafields
                        Dim colpos As Integer = kvp1.Key
                        Dim colName As String = kvp1.Value
                        If WhichExtraFieldsAreText.Contains(colpos) Then
                            Dim x As String = GetTextFromCell(cells, line, colpos, "")
                            SqlcmdInsert.Parameters("@" & colName).Value = x
                            ' For a slave list whose parent column is this sheet's list, the first
                            ' text seen for each KindID becomes its allowed child value; later
                            ' rows with the same KindID do not overwrite it.
                            If SlaveLists.ContainsKey(colName) AndAlso SlaveLists(colName).ParentColumnID = KindIDColFull Then
                                If Not SlaveLists(colName).AllowedChildValues.ContainsKey(KindId) Then
                                    SlaveLists(colName).AllowedChildValues.Add(KindId, x)
                                End If
                            End If
                        Else
                            Dim x As Double = GetNumberFromCell(cells, line, colpos, CDbl(0))
                            SqlcmdInsert.Parameters("@" & colName).Value = x
                        End If
                    Next
                    ' A failed insert only raises OverheadHasErrors; the loop goes on with the
                    ' next row.
                    Try
                        SqlcmdInsert.ExecuteNonQuery()
                    Catch ex As Exception
                        OverheadHasErrors = True
                    End Try
                End If

            Next
        End If
        SqlcmdInsert.Dispose()
    End Sub

#End Region

    ''' <summary>
    ''' Looks up the current progress statement only. No row, a NULL or any non-string result gives
    ''' "".
    ''' </summary>
    Public Function GetArticleName(ByVal taskindex As String, ByVal LineNumber As Integer) As String
        Dim cmd As New SQLite.SQLiteCommand("Select InternalArticleName From Minutes Where ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex = @TaskIndex AND LineNumber = " & LineNumber, EstimateConnection)
        cmd.Parameters.AddWithValue("@TaskIndex", taskindex)
        Dim ArticleName As String
        Dim result As Object = cmd.ExecuteScalar()
        cmd.Dispose()
        If TypeOf result Is String Then
            ArticleName = result.ToString
        Else
            ArticleName = ""
        End If
        Return ArticleName
    End Function

    ''' <summary>
    ''' Returns -1 when no Minutes row in the current progress statement matches the task and line.
    ''' </summary>
    Public Function GetRowID(ByVal taskindex As String, ByVal LineNumber As Integer) As Long
        Dim cmd As New SQLite.SQLiteCommand("Select RowID From Minutes Where ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex = @TaskIndex AND LineNumber = " & LineNumber, EstimateConnection)
        cmd.Parameters.AddWithValue("@TaskIndex", taskindex)
        Dim RowID As Long
        Dim result As Object = cmd.ExecuteScalar()
        cmd.Dispose()
        If IsNumeric(result) Then
            RowID = CLng(result)
        Else
            RowID = -1
        End If
        Return RowID
    End Function

    ''' <summary>
    ''' Same lookup against BoQ by hex index; -1 when nothing matches.
    ''' </summary>
    Public Function GetRowIDWBS(ByVal taskindex As String) As Long
        Dim cmd As New SQLite.SQLiteCommand("Select RowID From BoQ Where ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND BoQHexIndex = @TaskIndex", EstimateConnection)
        cmd.Parameters.AddWithValue("@TaskIndex", taskindex)
        Dim RowID As Long
        Dim result As Object = cmd.ExecuteScalar()
        cmd.Dispose()
        If IsNumeric(result) Then
            RowID = CLng(result)
        Else
            RowID = -1
        End If
        Return RowID
    End Function

    ''' <summary>
    ''' LIKE on the significant part followed by %, so every BoQ row whose hex index starts with
    ''' that part is returned, the given index included when it exists.
    ''' </summary>
    Private Function GetRowIDsWBS(ByVal taskindex As String) As List(Of Long)
        Dim RowIDs As New List(Of Long)
        Dim cmd As New SQLite.SQLiteCommand("Select RowID From BoQ Where ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND BoQHexIndex like @Prefix", EstimateConnection)
        cmd.Parameters.AddWithValue("@Prefix", CommonFunctions.GetSignificantPart(taskindex) & "%")
        Dim adapter As New SQLite.SQLiteDataAdapter(cmd)
        Dim dt As New DataTable
        adapter.Fill(dt)
        For Each row As DataRow In dt.Rows
            RowIDs.Add(CLng(row(0)))
        Next
        Return RowIDs
    End Function

    ''' <summary>
    ''' A progress statement of -1 means the current one. Rows come back in BOQPosOnScreen order,
    ''' any non-zero ByTotal or IsAMinute value reads as True, and IsOption is kept as an integer.
    ''' </summary>
    Private Function GetHexIDsInWBS(ByVal taskindex As String, Optional ByVal TheProgressStatement As Integer = -1) As List(Of Estimate.WBSInfoForAnalytics)
        If TheProgressStatement = -1 Then
            TheProgressStatement = TheCurrentProgressStatement
        End If
        Dim HexIDs As New List(Of Estimate.WBSInfoForAnalytics)
        Dim cmd As New SQLite.SQLiteCommand("Select BoQHexIndex, BOQByTotal, BOQIsAMinute, BOQIsAnOption From BoQ Where ProgressStatementItBelongs = " & Format(TheProgressStatement, "0") & " AND BoQHexIndex like @Prefix ORDER BY BOQPosOnScreen", EstimateConnection)
        cmd.Parameters.AddWithValue("@Prefix", CommonFunctions.GetSignificantPart(taskindex) & "%")
        Dim adapter As New SQLite.SQLiteDataAdapter(cmd)
        Dim dt As New DataTable
        adapter.Fill(dt)
        For Each row As DataRow In dt.Rows
            Dim info As Estimate.WBSInfoForAnalytics = Nothing
            info.HexID = CStr(row(0))
            If row(1) = 0 Then
                info.ByTotal = False
            Else
                info.ByTotal = True
            End If
            If row(2) = 0 Then
                info.IsAMinute = False
            Else
                info.IsAMinute = True
            End If
            info.IsOption = CInt(row(3))
            HexIDs.Add(info)
        Next
        Return HexIDs
    End Function

    ''' <summary>
    ''' RowID identifies the row on its own, so no progress statement filter is applied. A miss
    ''' returns TaskIndex "" and LineNumber -1.
    ''' </summary>
    Public Sub GetTaskAndLineNr(ByVal RowID As Long, ByRef TaskIndex As String, ByRef LineNumber As Integer)
        Dim cmd As New SQLite.SQLiteCommand("Select TaskIndex, LineNumber From Minutes Where RowID = " & RowID, EstimateConnection)
        Dim reader As SQLite.SQLiteDataReader = cmd.ExecuteReader()
        If reader.HasRows Then
            reader.Read()
            TaskIndex = reader(0).ToString
            LineNumber = CInt(reader(1))
        Else
            TaskIndex = ""
            LineNumber = -1
        End If
        reader.Close()
        cmd.Dispose()
    End Sub

    ''' <summary>
    ''' MAX over no rows yields NULL, which is mapped to -1, so -1 means the task has no lines in
    ''' the current progress statement.
    ''' </summary>
    Public Function GetTaskMaxLineNumber(ByVal taskIndex As String) As Integer
        Dim MaxLineNumber As Integer
        Using cmd As IDbCommand = EstimateConnection.CreateCommand()
            cmd.CommandText = "select max(LineNumber) from Minutes where ProgressStatementItBelongs = @ProgressStatementItBelongs and TaskIndex = @TaskIndex"
            Common.AddParameter2Cmd(cmd, "@ProgressStatementItBelongs", DbType.Int32, 4, TheCurrentProgressStatement)
            Common.AddParameter2Cmd(cmd, "@TaskIndex", DbType.String, 8, taskIndex)
            Dim result As Object = cmd.ExecuteScalar()
            MaxLineNumber = If(IsDBNull(result), -1, CInt(result))
        End Using
        Return MaxLineNumber
    End Function

    ''' <summary>
    ''' Clears both collapsed caches as a whole, whatever task, line or level is passed.
    ''' </summary>
    Private Sub RemoveCalculatedDataForSetsAndGroups(ByVal taskindex As String, ByVal LineNumber As Integer, ByVal level As Integer)
        CollapsedSetInfo.Clear()
        CollapsedGroupInfo.Clear()
    End Sub

    ''' <summary>
    ''' Walks up the chain of parent set rows, one level per call, and stops with False once level
    ''' passes MaxViews. It returns True as soon as any row on the chain has an article name that a
    ''' row with the fixed TaskIndex literal references.
    ''' </summary>
    Private Function CheckIfRowIsReferencedByTheBASE(ByVal taskindex As String, ByVal RowInBase As Integer, ByVal level As Integer) As Boolean
        Dim ParentRow As Integer
        If level > MaxViews Then
            Return False
        End If
        Dim ArticleName As String = GetArticleName(taskindex, RowInBase)
        Dim cmd As SQLite.SQLiteCommand = GetNewCommand()
        If ArticleName <> "" Then
            cmd.CommandText = "Select Count(*) From Minutes Where ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND ReferenceToInternalArticle = @ArticleName AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY'"
            cmd.Parameters.AddWithValue("@ArticleName", ArticleName)
            Dim result As Object = cmd.ExecuteScalar()
            If IsNumeric(result) AndAlso CInt(result) > 0 Then
                cmd.Dispose()
                Return True
            End If
        End If
        cmd.Dispose()
        ' GetStatusOfSet supplies ParentRow through its ByRef argument; a value of 0 or less ends
        ' the climb.
        GetStatusOfSet(taskindex, RowInBase, ParentRow, 0, 0, -1)
        If ParentRow > 0 Then
            Return CheckIfRowIsReferencedByTheBASE(taskindex, ParentRow, level + 1)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Does nothing while a full embedded-workbook recalculation is already pending. Only rows that
    ''' have an embedded workbook and are not yet flagged are touched.
    ''' </summary>
    Private Sub SetEmbeddedNeedsCalc(ByVal WhereClause As String, ByVal Changedfields As List(Of String))
        If Not MustRecalcEmbeddedWorkbooks Then
            Dim cmd As New SQLite.SQLiteCommand("", EstimateConnection)
            If Changedfields IsNot Nothing Then
                If Changedfields.Count > 0 Then
                    Dim FieldList As String = ""
                    Dim AllFields As New List(Of String)
                    ' Each changed field is expanded with the results of GetSuccessorsOfField,
                    ' without duplicates, so rows using a dependent field are also flagged.
                    For Each Field As String In Changedfields
                        If Not AllFields.Contains(Field) Then
                            AllFields.Add(Field)
                        End If
                        Dim Successors As List(Of String) = GetSuccessorsOfField(Field, True)
                        For Each Successor As String In Successors
                            If Not AllFields.Contains(Successor) Then
                                AllFields.Add(Successor)
                            End If
                        Next
                    Next
                    For Each Field As String In AllFields
                        ' Names are quoted, with embedded quotes doubled, to build the SQL IN
                        ' list.
                        FieldList = FieldList & "'" & If(Field, "").Replace("'", "''") & "',"
                    Next
                    FieldList = FieldList.TrimEnd(","c)
                    ' The first update flags matching rows whose VarsUsage entries of Type 1 name
                    ' one of the fields. The second flags the line-0 rows of the tasks those rows
                    ' belong to, filtered by ProgressStatement.
                    SQLiteExecNonQuery("UPDATE Minutes Set EmbeddedExcelNeedsCalc = 1 Where NOT EmbeddedExcel IS NULL AND EmbeddedExcelNeedsCalc = 0 AND " & WhereClause & " AND RowID IN (Select DISTINCT m.RowID from Minutes m INNER JOIN VarsUsage v ON v.IDInMinutes = m.RowID Where Type = 1 AND ColumnID IN (" & FieldList & "))", cmd)
                    SQLiteExecNonQuery("UPDATE Minutes Set EmbeddedExcelNeedsCalc = 1 Where NOT EmbeddedExcel IS NULL AND EmbeddedExcelNeedsCalc = 0 AND ProgressStatementItBelongs = " & ProgressStatement & " AND TaskIndex IN (Select Distinct TaskIndex From Minutes Where " & WhereClause & ") AND Linenumber = 0 AND RowID IN (Select DISTINCT m.RowID from Minutes m INNER JOIN VarsUsage v ON v.IDInMinutes = m.RowID Where Type = 1 AND ColumnID IN (" & FieldList & "))", cmd)
                End If
            Else
                ' With no field list every matching row with a workbook is flagged, along with its
                ' tasks' line-0 rows. An empty, non-null list flags nothing.
                SQLiteExecNonQuery("UPDATE Minutes Set EmbeddedExcelNeedsCalc = 1 Where NOT EmbeddedExcel IS NULL AND EmbeddedExcelNeedsCalc = 0 AND " & WhereClause, cmd)
                SQLiteExecNonQuery("UPDATE Minutes Set EmbeddedExcelNeedsCalc = 1 Where NOT EmbeddedExcel IS NULL AND EmbeddedExcelNeedsCalc = 0 AND ProgressStatementItBelongs = " & ProgressStatement & " AND TaskIndex IN (Select Distinct TaskIndex From Minutes Where " & WhereClause & ") AND Linenumber = 0", cmd)
            End If
            cmd.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Callers start at level 1; deeper levels come only from the recursion below. Only flags still
    ''' at 0 are set, so repeated calls do not rewrite rows.
    ''' </summary>
    Public Sub SetDataIsWrongFlags(ByVal WhereClause As String, ByVal AlsoDataIsWrong As Boolean, ByVal level As Integer, ByVal FinalCall As Boolean, Optional ByVal OnlyReferencingRows As Boolean = False, Optional ByVal ChangedFields As List(Of String) = Nothing)
        If level = 1 Then
            cq = New List(Of String)
        End If
        If Not cq.Contains(WhereClause) Then
            cq.Add(WhereClause)
            Dim cmd As SQLite.SQLiteCommand = GetNewCommand()
            If WhereClause <> "" Then
                Dim sql As String
                If Not OnlyReferencingRows Then
                    If AlsoDataIsWrong Then
                        ' AlsoDataIsWrong sets both the cost and selling flags; otherwise only the
                        ' selling flag is set.
                        sql = "UPDATE Minutes SET DataIsWrong = 1, SellingDataIsWrong = 1 WHERE DataIsWrong = 0 AND " & WhereClause
                    Else
                        sql = "UPDATE Minutes SET SellingDataIsWrong = 1 WHERE SellingDataIsWrong = 0 AND " & WhereClause
                    End If
                    SQLiteExecNonQuery(sql, cmd)
                    ' Embedded workbook flags are raised only by the outermost call, when changed
                    ' fields are given or cost data is affected.
                    If level = 1 Then
                        If ChangedFields IsNot Nothing OrElse AlsoDataIsWrong Then
                            SetEmbeddedNeedsCalc(WhereClause, ChangedFields)
                        End If
                    End If
                End If
                ' For matching rows with the fixed TaskIndex literal, the article names of each
                ' row and its parent set rows are collected. Rows that reference any of them are
                ' then flagged by a recursive call, and cq stops a clause from re-entering itself.
                If DatabaseOfEstimate Then
                    Dim ArticleRefs As New List(Of String)
                    sql = "SELECT TaskIndex, LineNumber From Minutes Where TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND " & WhereClause
                    Dim adapter As New SQLite.SQLiteDataAdapter(sql, EstimateConnection)
                    Dim dt As New DataTable
                    adapter.Fill(dt)
                    For Each row As DataRow In dt.Rows
                        GetArticleReferences(row(0).ToString, CInt(row(1)), ArticleRefs, 1)
                    Next
                    If ArticleRefs.Count > 0 Then
                        Dim RefList As String = ""
                        For Each ArticleRef As String In ArticleRefs
                            RefList = RefList & "'" & If(ArticleRef, "").Replace("'", "''") & "',"
                        Next
                        RefList = RefList.TrimEnd(","c)
                        Dim NewWhereClause As String = "ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND ReferenceToInternalArticle IN (" & RefList & ")"
                        SetDataIsWrongFlags(NewWhereClause, AlsoDataIsWrong, level + 1, False, False, Nothing)
                    End If
                End If
            End If
            ' Runs even when WhereClause is empty. Any task with a flagged detail row gets the
            ' same flag on its line-0 row, and then the BoQ flags are updated. Recursive calls
            ' pass False, so this happens once.
            If level = 1 And FinalCall Then
                SQLiteExecNonQuery("UPDATE Minutes SET DataIsWrong = 1 WHERE DataIsWrong = 0 AND ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND LineNumber = 0 AND TaskIndex IN (SELECT DISTINCT TaskIndex from Minutes WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND DataIsWrong = 1)", cmd)
                SQLiteExecNonQuery("UPDATE Minutes SET SellingDataIsWrong = 1 WHERE SellingDataIsWrong = 0 AND ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND LineNumber = 0 AND TaskIndex IN (SELECT DISTINCT TaskIndex from Minutes WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND SellingDataIsWrong = 1)", cmd)
                SetBoQIsWrongFlags()
            End If
            cmd.Dispose()
            cq.Remove(WhereClause)
        End If
    End Sub

    ''' <summary>
    ''' Adds the article name of the row and of each parent set row to Articlerefs. A row with no
    ''' article name still passes the climb on to its parent. A name already on the active chain
    ''' (cr) stops the walk, and one already in Articlerefs stops it as well.
    ''' </summary>
    Private Sub GetArticleReferences(ByVal taskindex As String, ByVal RowInBase As Integer, ByVal Articlerefs As List(Of String), ByVal level As Integer)
        Dim ParentRow As Integer
        Dim ArticleName As String = GetArticleName(taskindex, RowInBase)
        If level = 1 Then
            cr = New List(Of String)
        End If
        If ArticleName <> "" Then
            If cr.Contains(ArticleName) Then
                Return
            End If
            cr.Add(ArticleName)
            If Articlerefs.Contains(ArticleName) Then
                Return
            End If
            Articlerefs.Add(ArticleName)
        End If
        GetStatusOfSet(taskindex, RowInBase, ParentRow, 0, 0, -1)
        If ParentRow > 0 Then
            GetArticleReferences(taskindex, ParentRow, Articlerefs, level + 1)
        End If
        ' Removing the name on the way out keeps cr limited to the active chain, so a later walk
        ' from another row can revisit it.
        cr.Remove(ArticleName)
    End Sub

    Private Sub SetDataIsWrongOnTimeFrame(ByVal SetOfField As String, ByVal SetWrong As Boolean, ByVal SetSellingWrong As Boolean)
        ' Unless transactions are under manual control, pending work is committed and a new
        ' internal transaction is started before flagging.
        If Not TransactionsAreManual Then
            CommitAndStartInternalTransaction("")
        End If
        ' Targets rows with a non-empty curve in DataMinutesPL for this set of fields, with quotes
        ' doubled. Both flags are always set, as a final level-1 call.
        Dim WhereClause As String = String.Format("ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND RowID IN (SELECT DISTINCT IDInMinutes FROM DataMinutesPL WHERE Curve <> '' AND SetOfFields = '{0}')", If(SetOfField, "").Replace("'", "''"))
        SetDataIsWrongFlags(WhereClause, True, 1, True, False, Nothing)
    End Sub

    Private Sub SetDataIsWrongOnReferences(ByVal References As List(Of String), ByVal SetWrong As Boolean, ByVal SetSellingWrong As Boolean)
        If Not TransactionsAreManual Then
            CommitAndStartInternalTransaction("")
        End If
        Dim RefList As String = ""
        Dim WhereClause As String = ""
        Dim ChangedFields As New List(Of String)
        ' Both sums-of-references fields are reported as changed, so rows whose workbooks use them
        ' get recalculated.
        ChangedFields.Add("SumOfReferencesAll")
        ChangedFields.Add("SumOfReferencesCore")
        ' Above 100 references no IN list is built. The pending whole-detail recalculation flags
        ' are raised instead, and embedded flags are set across the whole current progress
        ' statement, e.g. 150 references take this path.
        If References.Count > 100 Then
            If SetSellingWrong Then
                MustRecalcDetailRowsSelling = True
            End If
            If SetWrong Then
                MustRecalcDetailRows = True
            End If
            If Not MustRecalcEmbeddedWorkbooks Then
                WhereClause = "ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0")
                SetEmbeddedNeedsCalc(WhereClause, ChangedFields)
            End If
        Else
            For Each Reference As String In References
                RefList = RefList & "'" & Reference.Replace("'", "''") & "',"
            Next
            RefList = RefList.TrimEnd(","c)
            WhereClause = "ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND Reference IN (" & RefList & ")"
            ' Targeted flagging is used only while the matching whole-detail recalculation is not
            ' already pending. For SetWrong False and SetSellingWrong True the second branch
            ' passes False, so only SellingDataIsWrong is set. When both recalculations are
            ' already pending, only embedded workbook flags are raised.
            If SetWrong And Not MustRecalcDetailRows Then
                SetDataIsWrongFlags(WhereClause, SetWrong, 1, True, False, ChangedFields)
            ElseIf SetSellingWrong And Not MustRecalcDetailRowsSelling Then
                SetDataIsWrongFlags(WhereClause, SetWrong, 1, True, False, ChangedFields)
            ElseIf Not MustRecalcEmbeddedWorkbooks Then
                SetEmbeddedNeedsCalc(WhereClause, ChangedFields)
            End If
        End If
    End Sub

End Class

End Namespace
