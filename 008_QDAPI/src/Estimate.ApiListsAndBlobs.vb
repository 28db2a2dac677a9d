' Gives the Estimate class its API-level lookups and writes against the estimate database, through
' EstimateConnection and the Minutes, Workforce, Material, Currency, UserNames and Environ tables,
' and through the overhead and WBS workbooks. Queries are scoped by the progress statement, taken
' from Me.ProgressStatement or TheCurrentProgressStatement, and the user lookups filter by the
' UserPath prefix. Several lookups call Initialize(False) before reading, and GetOverheadWorkbook
' calls it only when no overhead workbook is loaded yet. Methods that change data set mustrecord
' and most also raise a database-changed event, so callers see the change. Environ blobs can be
' stored per user profile under a derived ID, with the plain ID as the fallback.
Imports System.Data.SQLite
Imports System.Text
Imports SpreadsheetGear
Imports LorsaTro.Common
Imports System.IO
Imports LorsaTro.CommonFunctions
Imports LorsaTro.OfficeFunctions
Imports GemBox.Spreadsheet

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

#Region "properties of APIs"

#End Region
    ''' <summary>
    ''' Splits the task's rows into recorded rows and withheld rows, and returns only the recorded
    ''' ones, keyed by line number. Example: depth 0 (recorded), depth 1 without an article
    ''' reference (recorded), depth 2 (withheld, pending, orphanSetDepth=1), depth 2 (withheld),
    ''' then depth 0 (recorded, pending cleared).
    ''' </summary>
    Private Function getHeadOfSetRowsAndOrphanRows(theTaskIndex As String) As Dictionary(Of Integer, infoOnOrphanRow)
        ' Local switch. While it is False, ListOfPotentialOrphansPending stays empty and no
        ' message box is shown.
        Dim debugging_orphanrows As Boolean = False

        ' Only line numbers 1 to 9999 of this task are read. The ascending LineNumber order
        ' matters because every decision below compares a row with the one read just before it.
        ' Single quotes in the task index are doubled before being inlined into the SQL.
        Dim myRecs As SQLiteDataReader = GetReader(String.Format("SELECT RowID, LineNumber, ReferenceToInternalArticle, SetDepth FROM Minutes WHERE ProgressStatementItBelongs = {0} AND TaskIndex = '{1}' AND LineNumber > 0 AND LineNumber < 10000 ORDER BY LineNumber", Format(TheCurrentProgressStatement, "0"), theTaskIndex.Replace("'", "''")))

        Dim prevSetDepth As Integer = 0
        Dim PotentialOrphanStillPendingRows As New Dictionary(Of Integer, infoOnOrphanRow)
        Dim ListOfPotentialOrphansPending As New List(Of Integer)

        ' True while rows are being withheld. orphanSetDepth holds the depth of the row without an
        ' article reference that started the run.
        Dim potentialOrphanPending As Boolean = False
        Dim orphanSetDepth As Integer = 0
        Dim prevInternalArticleRef As String = ""


        Try
        If myRecs.HasRows Then
            While myRecs.Read
                Dim theRowID As Int64 = myRecs.GetInt64(myRecs.GetOrdinal("RowID"))
                Dim aLineNumber As Integer = myRecs.GetInt32(myRecs.GetOrdinal("LineNumber"))
                Dim aSetDepth As Integer = myRecs.GetInt32(myRecs.GetOrdinal("SetDepth"))
                Dim internalArticle As String = myRecs.GetString(myRecs.GetOrdinal("ReferenceToInternalArticle"))

                If aSetDepth > 0 Then
                    If Not potentialOrphanPending Then
                        ' A step exactly one level deeper, under a row at depth 1 or more with an
                        ' empty article reference, starts a withheld run. The current row is then
                        ' not recorded.
                        If aSetDepth = prevSetDepth + 1 AndAlso prevSetDepth > 0 AndAlso prevInternalArticleRef = "" Then
                            orphanSetDepth = prevSetDepth
                            potentialOrphanPending = True
                        End If
                        If Not potentialOrphanPending Then
                            Dim anInfoOnOrphanRow As infoOnOrphanRow
                            anInfoOnOrphanRow.rowID = theRowID
                            anInfoOnOrphanRow.lineNumber = aLineNumber
                            anInfoOnOrphanRow.setDepth = aSetDepth
                            ' Because rows are keyed by line number, a duplicate line number keeps
                            ' only the first row read. The same guard recurs in every branch
                            ' below.
                            If Not PotentialOrphanStillPendingRows.ContainsKey(aLineNumber) Then
                                PotentialOrphanStillPendingRows.Add(aLineNumber, anInfoOnOrphanRow)
                                If debugging_orphanrows Then
                                    ListOfPotentialOrphansPending.Add(aLineNumber)
                                End If
                            End If
                        End If
                    Else
                        ' The inner check is always False on this path, so a same-depth row during
                        ' a pending run is never recorded.
                        If aSetDepth = prevSetDepth Then
                            If Not potentialOrphanPending Then
                                Dim anInfoOnOrphanRow As infoOnOrphanRow
                                anInfoOnOrphanRow.rowID = theRowID
                                anInfoOnOrphanRow.lineNumber = aLineNumber
                                anInfoOnOrphanRow.setDepth = aSetDepth
                                If Not PotentialOrphanStillPendingRows.ContainsKey(aLineNumber) Then
                                    PotentialOrphanStillPendingRows.Add(aLineNumber, anInfoOnOrphanRow)
                                    If debugging_orphanrows Then
                                        ListOfPotentialOrphansPending.Add(aLineNumber)
                                    End If
                                End If
                            End If
                        Else ' not same setdepth
                            ' Jumping more than one level deeper, or rising above orphanSetDepth,
                            ' ends the run, and this row is recorded.
                            If aSetDepth > prevSetDepth + 1 OrElse aSetDepth < orphanSetDepth Then
                                potentialOrphanPending = False
                                Dim anInfoOnOrphanRow As infoOnOrphanRow
                                anInfoOnOrphanRow.rowID = theRowID
                                anInfoOnOrphanRow.lineNumber = aLineNumber
                                anInfoOnOrphanRow.setDepth = aSetDepth
                                If Not PotentialOrphanStillPendingRows.ContainsKey(aLineNumber) Then
                                    PotentialOrphanStillPendingRows.Add(aLineNumber, anInfoOnOrphanRow)
                                    If debugging_orphanrows Then
                                        ListOfPotentialOrphansPending.Add(aLineNumber)
                                    End If
                                End If
                            Else ' aSetDepth = prevSetDepth + 1 OrElse aSetDepth = orphanSetDepth
                                ' The run ends only on a one-level step under a row that has an
                                ' article reference. For any other depth between orphanSetDepth
                                ' and prevSetDepth+1, the row stays withheld. Example:
                                ' orphanSetDepth=1, prev depth 3, current depth 2 is withheld.
                                If prevInternalArticleRef <> "" AndAlso aSetDepth = prevSetDepth + 1 AndAlso prevSetDepth > 0 Then
                                    potentialOrphanPending = False
                                End If
                                If Not potentialOrphanPending Then
                                    Dim anInfoOnOrphanRow As infoOnOrphanRow
                                    anInfoOnOrphanRow.rowID = theRowID
                                    anInfoOnOrphanRow.lineNumber = aLineNumber
                                    anInfoOnOrphanRow.setDepth = aSetDepth
                                    If Not PotentialOrphanStillPendingRows.ContainsKey(aLineNumber) Then
                                        PotentialOrphanStillPendingRows.Add(aLineNumber, anInfoOnOrphanRow)
                                        If debugging_orphanrows Then
                                            ListOfPotentialOrphansPending.Add(aLineNumber)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                Else ' aSetDepth = 0
                    ' Top-level rows are recorded unconditionally and end any pending run.
                    Dim anInfoOnOrphanRow As infoOnOrphanRow
                    anInfoOnOrphanRow.rowID = theRowID
                    anInfoOnOrphanRow.lineNumber = aLineNumber
                    anInfoOnOrphanRow.setDepth = aSetDepth
                    If Not PotentialOrphanStillPendingRows.ContainsKey(aLineNumber) Then
                        PotentialOrphanStillPendingRows.Add(aLineNumber, anInfoOnOrphanRow)
                        If debugging_orphanrows Then
                            ListOfPotentialOrphansPending.Add(aLineNumber)
                        End If
                    End If
                    potentialOrphanPending = False
                End If

                ' Previous-row state is updated for withheld rows too, so the next comparison is
                ' always against the row just read.
                prevSetDepth = aSetDepth
                prevInternalArticleRef = internalArticle
            End While
        End If


        ' Lists the recorded line numbers, separated by semicolons, in one message box.
        If debugging_orphanrows Then
            Dim strWithLines As String = ""
            For Each row As infoOnOrphanRow In PotentialOrphanStillPendingRows.Values
                strWithLines &= row.lineNumber.ToString & ";"
            Next
            Common.MsgBox("Lines involved: " & strWithLines, MsgBoxStyle.Exclamation, "", CType(0, MsgBoxResult))
        End If
        Finally
            ' The reader is closed even if reading a column throws, for example on a NULL
            ' ReferenceToInternalArticle.
            myRecs.Close()
        End Try

        ' An empty dictionary results when the task has no rows in range.
        Return PotentialOrphanStillPendingRows

    End Function
    ''' <summary>
    ''' Returns the trimmed article reference of one line. It returns "" when no row matches, when
    ''' the value is NULL, or when the value is empty.
    ''' </summary>
    Public Function GetReferenceToInternalArticle(ByVal taskIndex As String, ByVal lineNumber As Integer) As String
        Dim myCMD As New SQLiteCommand("SELECT ReferenceToInternalArticle FROM Minutes WHERE ProgressStatementItBelongs = " & Me.ProgressStatement.ToString & " AND TaskIndex = @TaskIndex AND LineNumber = " & lineNumber.ToString, EstimateConnection)
        myCMD.Parameters.AddWithValue("@TaskIndex", taskIndex)
        Dim result As Object = myCMD.ExecuteScalar
        ' ExecuteScalar gives Nothing when no row matches and DBNull for a NULL column. Both fall
        ' through to "".
        If Not result Is Nothing AndAlso Not IsDBNull(result) AndAlso result.ToString <> "" Then
            myCMD.Dispose()
            Return result.ToString.Trim
        Else
            myCMD.Dispose()
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Returns the highest line number below 10000, not a row count. The two are equal only when
    ''' line numbers run 1..n without gaps, which MakeLineNumbersConsistent restores.
    ''' </summary>
    Public Function GetNumberOfRowsForTask(ByVal taskindex As String) As Integer
        Dim myCMD As New SQLiteCommand("SELECT MAX(LineNumber) FROM Minutes WHERE ProgressStatementItBelongs = " & Me.ProgressStatement.ToString & " AND TaskIndex = @TaskIndex AND LineNumber < 10000", EstimateConnection)
        myCMD.Parameters.AddWithValue("@TaskIndex", taskindex)
        Dim result As Object = myCMD.ExecuteScalar
        ' MAX over no rows yields NULL, so a task with no lines returns 0.
        If Not result Is Nothing AndAlso Not IsDBNull(result) Then
            myCMD.Dispose()
            Return CInt(result)
        Else
            myCMD.Dispose()
            Return 0
        End If
    End Function


    Public Sub MakeLineNumbersConsistent()
        ' The HAVING clause picks out gapped or duplicated tasks: a count that differs from the
        ' highest line number means the sequence is not 1..n.
        Dim myCMD As New SQLiteCommand("Select Max(LineNumber) as MaxLineNr, Count(*) as MyCount, TaskIndex from Minutes WHERE ProgressStatementItBelongs = " & Me.ProgressStatement.ToString & " AND LineNumber > 0 Group By TaskIndex Having MyCount <> MaxLineNr", EstimateConnection)
        Try
            ' Both parameters are attached once and reused by the UPDATE set further down. The
            ' SELECT statements do not refer to them.
            Common.AddParameter2Cmd(myCMD, "@RowID", DbType.Int64, 8, 0)
            Common.AddParameter2Cmd(myCMD, "@LineNumber", DbType.Int32, 4, 0)
            ' The adapter wraps myCMD itself, so whatever CommandText holds at each Fill is what
            ' runs.
            Dim myAdapter As New SQLiteDataAdapter(myCMD)
            Dim myDataTable As New DataTable
            myAdapter.Fill(myDataTable)
            For Each dataRow As DataRow In myDataTable.Rows
                Dim taskindex As String = CType(dataRow.Item("TaskIndex"), String)
                ' The command text must be switched back to this SELECT before the Fill below,
                ' because the previous task left it set to the UPDATE.
                myCMD.CommandText = "Select RowId from Minutes WHERE ProgressStatementItBelongs = " & Me.ProgressStatement.ToString & " AND TaskIndex = '" & taskindex.Replace("'", "''") & "' AND LineNumber > 0 ORDER BY LineNumber"
                Dim myDataTable2 As New DataTable
                ' All RowIDs are loaded before any update runs, so renumbering cannot disturb the
                ' order being walked.
                myAdapter.Fill(myDataTable2)
                ' Numbering restarts at 1 for each task.
                Dim LineNr As Integer = 1
                myCMD.CommandText = "UpDate Minutes Set LineNumber = @LineNumber Where RowID = @RowID"
                For Each row As DataRow In myDataTable2.Rows
                    myCMD.Parameters("@RowID").Value = row.Item(0)
                    myCMD.Parameters("@LineNumber").Value = LineNr
                    myCMD.ExecuteNonQuery()
                    LineNr += 1
                Next
            Next
        Finally
            myCMD.Dispose()
        End Try

    End Sub


    ''' <summary>
    ''' Function to obtain the types of resource that can be monitored from the current estimate file.
    ''' </summary>
    '''<returns>A list of strings where each string has the form "Time kind name [Time kind id]"</returns>

    Public Function GetWorkforceKinds(SetOfFields As String, kinds As EKinds) As List(Of String)


        ' Reads Workforce rows for one SetOfFields, ordered by TimeKindID, and shapes each one
        ' according to kinds. Rows with an empty TimeKindID are skipped.
        GetWorkforceKinds = New List(Of String)

        Dim DSUnitKinds As New DataTable
        Initialize(False)
        Dim MyAdapter As New SQLiteDataAdapter("SELECT TimeKindID,FullNameWF FROM Workforce WHERE SetOfFields = @SetOfFields ORDER BY TimeKindID", EstimateConnection)
        MyAdapter.SelectCommand.Parameters.AddWithValue("@SetOfFields", SetOfFields)
        MyAdapter.Fill(DSUnitKinds)
        For Each theRow As DataRow In DSUnitKinds.Rows
            With theRow
                If .Item("TimeKindID") <> "" Then
                    Select Case kinds
                        Case EKinds.KindsOnly
                            GetWorkforceKinds.Add(CType(.Item("TimeKindID"), String))
                        Case EKinds.NamesOnly
                            ' Only the NamesOnly mode removes duplicates, because several kinds
                            ' may share one full name.
                            If GetWorkforceKinds.Contains(CType(.Item("FullNameWF"), String)) Then Continue For
                            GetWorkforceKinds.Add(CType(.Item("FullNameWF"), String))
                        Case EKinds.KindsAndNames
                            ' Example: TimeKindID "W1" with name "Mason" becomes "W1  [Mason]",
                            ' with two spaces before the bracket.
                            GetWorkforceKinds.Add(.Item("TimeKindID") & "  [" & .Item("FullNameWF") & "]")
                        Case EKinds.NamesAndKinds
                            GetWorkforceKinds.Add(.Item("FullNameWF") & "  [" & .Item("TimeKindID") & "]")
                    End Select
                End If
            End With
        Next

    End Function

    ''' <summary>
    ''' Function to obtain the list of values currently present in a list box column of the estimate's overhead worksheet.
    ''' </summary>
    ''' <param name="ColumnID">The name of the relevant list box column of the overhead worksheet.</param>
    ''' <returns>A list of strings where each string has the form "Value name   [Value kind]". Value kind represents the value found in the list of values.</returns>
    Public Function GetListBoxKinds(ByVal ColumnID As String, kinds As EKinds) As List(Of String)
        ' Searches the overhead workbook for the list-box sheet of one column and returns its
        ' entries shaped by kinds. If no sheet matches, the list stays empty.
        GetListBoxKinds = New List(Of String)
        Initialize(False)
        For Each sh As IWorksheet In OverheadWorkbook.Worksheets
            ' A sheet qualifies by marker text in cells IV2 and IV4. The non-short-circuit And
            ' evaluates both cells.
            If sh.Cells("IV2").Text = "LIST BOX" And sh.Cells("IV4").Text = ColumnID Then
                Dim nbrofrows As Integer = GetNbOfRows(sh)
                ' Zero-based rows from 12 onward, nbrofrows-1 rows in all. If nbrofrows is 1 or
                ' less, nothing is read.
                For i As Integer = 12 To 12 + nbrofrows - 2
                    If Not RowIsAHeaderRow(sh, i) Then

                        Select Case kinds
                            Case EKinds.KindsOnly
                                ' Continue For here moves to the next worksheet row, since it is
                                ' the innermost For loop.
                                If GetListBoxKinds.Contains(sh.Cells(i, 0).Text) Then Continue For
                                GetListBoxKinds.Add(sh.Cells(i, 0).Text)
                            Case EKinds.NamesOnly
                                ' " ".PadRight(100) yields a run of 100 spaces between the name
                                ' and the bracketed kind.
                                Dim pad As String = " ".PadRight(100)
                                Dim s As String = sh.Cells(i, 1).Text.Trim & pad & "[" & sh.Cells(i, 0).Text & "]"
                                ' A row with an empty kind produces "[]" and is turned into "".
                                ' Thanks to the Contains check, at most one empty entry is added.
                                If s.Contains("[]") Then s = ""
                                If GetListBoxKinds.Contains(s) Then Continue For
                                GetListBoxKinds.Add(s)
                            Case EKinds.KindsAndNames
                                Dim s As String = sh.Cells(i, 0).Text & "  [" & sh.Cells(i, 1).Text.Trim & "]"
                                ' A row with an empty kind starts with "  [" and becomes "", just
                                ' as in the other modes.
                                If s.StartsWith("  [") Then s = ""
                                If GetListBoxKinds.Contains(s) Then Continue For
                                GetListBoxKinds.Add(s)
                            Case EKinds.NamesAndKinds
                                Dim s As String = sh.Cells(i, 1).Text.Trim & "  [" & sh.Cells(i, 0).Text & "]"
                                If s.Contains("[]") Then s = ""
                                If Not GetListBoxKinds.Contains(s) Then GetListBoxKinds.Add(s)
                        End Select

                    End If
                Next
                ' Only the first matching sheet is used.
                Exit For
            End If
        Next

    End Function


    Public Function GetUserNames() As List(Of String)
        ' Returns UserPath first, when it is set, followed by the user names exactly one level
        ' below it, in name order.
        GetUserNames = New List(Of String)
        ' The LIKE prefix pattern selects names under UserPath, and the second condition drops
        ' UserPath itself.
        Dim SQLcmd As New SQLiteCommand("Select UserName from UserNames Where UserName like '" & UserPath.Replace("'", "''") & "%' AND Username <> '" & UserPath.Replace("'", "''") & "' ORDER BY UserName", EstimateConnection)
        Dim myAdapter As New SQLiteDataAdapter(SQLcmd)
        Dim myDataTable As New DataTable
        myAdapter.Fill(myDataTable)
        If UserPath <> "" Then
            GetUserNames.Add(UserPath)
        End If
        For Each row As DataRow In myDataTable.Rows
            Dim MyPath As String = row(0).ToString
            ' Only direct children are kept. Example: with UserPath "A\", "A\B\" is kept, because
            ' the remainder "B" has no backslash, but "A\B\C\" is dropped.
            If Not MyPath.Substring(UserPath.Length()).TrimEnd("\"c).Contains("\") Then
                GetUserNames.Add(MyPath)
            End If
        Next
    End Function

    Public Function GetUserInfo(ByVal WhichInfo As UserInfoSelection) As List(Of UserInfo)
        ' Loads every UserNames row into UserInfo objects, then filters them by their position
        ' relative to UserPath.
        GetUserInfo = New List(Of UserInfo)
        Dim SQLcmd As New SQLiteCommand("", EstimateConnection)

        SQLcmd.CommandText = "Select * from UserNames ORDER BY UserName"
        Dim myAdapter As New SQLiteDataAdapter(SQLcmd)
        Dim myDataTable As New DataTable
        myAdapter.Fill(myDataTable)
        For Each row As DataRow In myDataTable.Rows
            Dim aUserInfo As New UserInfo
            aUserInfo.UserName = row.Item("UserName").ToString
            aUserInfo.UserPath = row.Item("UserPath").ToString
            ' The stored Julian-day numbers go through Common.DateTimeFromJulianDay with a second
            ' argument of 0, and are then shown in local time.
            aUserInfo.LastMerged = Common.DateTimeFromJulianDay(CType(row.Item("LastMerged"), Double), 0).ToLocalTime
            aUserInfo.LastShared = Common.DateTimeFromJulianDay(CType(row.Item("LastShared"), Double), 0).ToLocalTime
            ' A year of 1900 is treated as "never", and Nothing resets the date to DateTime's
            ' default value.
            If aUserInfo.LastMerged.Year = 1900 Then
                aUserInfo.LastMerged = Nothing
            End If
            If aUserInfo.LastShared.Year = 1900 Then
                aUserInfo.LastShared = Nothing
            End If
            aUserInfo.IsProtected = CInt(row.Item("Protected")) = 1


            Select Case WhichInfo
                Case UserInfoSelection.CurrentAndParentLevels
                    ' Ancestors of UserPath and UserPath itself are kept. Otherwise only direct
                    ' children pass. Example: with UserPath "A\B\", the names "A\", "A\B\" and
                    ' "A\B\C\" are kept, while "A\B\C\D\" and "X\" are dropped.
                    If Not UserPath.StartsWith(aUserInfo.UserName) Then ' s = path or is a parent of path, take all , s >= Userpath  <=>>  Not Userpath >= s <=> Not Userpath.startswith(s)
                        If Not aUserInfo.UserName.StartsWith(UserPath) Then ' only keep same level
                            Continue For
                        Else
                            If aUserInfo.UserName.Substring(UserPath.Length()).TrimEnd("\"c).Contains("\") Then
                                Continue For
                            End If
                        End If
                    End If
                ' Keeps UserPath and every descendant at any depth.
                Case UserInfoSelection.CurrentAndAllChildLevels
                    If Not aUserInfo.UserName.StartsWith(UserPath) Then
                        Continue For
                    End If
                ' Keeps UserPath and its direct children only. UserPath passes because its
                ' remainder is empty.
                Case UserInfoSelection.CurrentLevelOnly
                    If Not aUserInfo.UserName.StartsWith(UserPath) OrElse aUserInfo.UserName.Substring(UserPath.Length()).TrimEnd("\"c).Contains("\") Then
                        Continue For
                    End If
                ' Any other selection value keeps all users.
                Case Else

            End Select
            GetUserInfo.Add(aUserInfo)
        Next
    End Function

    ''' <summary>
    ''' Function to obtain the types of unit that can be refered to from the current estimate file.
    ''' </summary>
    ''' <returns>A list of strings where each string has the form "Unit kind name [Unit kind id]"</returns>
    Public Function GetMaterialKinds(SetOfFields As String, kinds As EKinds) As List(Of String)
        ' Works like GetWorkforceKinds, but over Material rows for one SetOfFields, skipping empty
        ' MaterialKindID values.
        GetMaterialKinds = New List(Of String)
        Dim DSUnitKinds As New DataTable
        Initialize(False)
        Dim MyAdapter As New SQLiteDataAdapter("SELECT MaterialKindID, FullNameMT FROM Material WHERE SetOfFields = @SetOfFields ORDER BY MaterialKindID", EstimateConnection)
        MyAdapter.SelectCommand.Parameters.AddWithValue("@SetOfFields", SetOfFields)
        MyAdapter.Fill(DSUnitKinds)
        For Each theRow As DataRow In DSUnitKinds.Rows
            With theRow
                If .Item("MaterialKindID") <> "" Then
                    Select Case kinds
                        Case EKinds.KindsOnly
                            GetMaterialKinds.Add(CType(.Item("MaterialKindID"), String))
                        Case EKinds.NamesOnly
                            ' Only the NamesOnly mode removes duplicate full names.
                            If GetMaterialKinds.Contains(CType(.Item("FullNameMT"), String)) Then Continue For
                            GetMaterialKinds.Add(CType(.Item("FullNameMT"), String))
                        Case EKinds.KindsAndNames
                            GetMaterialKinds.Add(.Item("MaterialKindID") & "  [" & .Item("FullNameMT") & "]")
                        Case EKinds.NamesAndKinds
                            GetMaterialKinds.Add(.Item("FullNameMT") & "  [" & .Item("MaterialKindID") & "]")
                    End Select
                End If
            End With
        Next

    End Function

    Public Function GetCurrencies() As List(Of String)
        ' Returns every non-empty CurrencyID, in ID order.
        GetCurrencies = New List(Of String)
        Dim DSCurrencies As New DataTable
        Initialize(False)
        Dim MyAdapter As New SQLiteDataAdapter("SELECT CurrencyID FROM Currency ORDER BY CurrencyID", EstimateConnection)
        MyAdapter.Fill(DSCurrencies)
        For Each theRow As DataRow In DSCurrencies.Rows
            With theRow
                If .Item("CurrencyID") <> "" Then
                    GetCurrencies.Add(CType(.Item("CurrencyID"), String))
                End If
            End With
        Next
    End Function
    Public Function GetArticleNames() As List(Of String)
        ' Returns the distinct non-empty InternalArticleName values held under the fixed TaskIndex
        ' literal of the current progress statement. The order is whatever SQLite returns, since
        ' the query has no ORDER BY.
        GetArticleNames = New List(Of String)
        Dim DSArticleNames As New DataTable
        Dim MyAdapter As New SQLiteDataAdapter("SELECT DISTINCT InternalArticleName from Minutes WHERE ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND InternalArticleName <> ''", EstimateConnection)
        MyAdapter.Fill(DSArticleNames)
        For Each theRow As DataRow In DSArticleNames.Rows
            With theRow
                If .Item("InternalArticleName") <> "" Then
                    GetArticleNames.Add(CType(.Item("InternalArticleName"), String))
                End If
            End With
        Next

    End Function

    Public Function GetDefaultCurrency() As String
        ' Returns the cached MasterCurrency field without querying the database.
        Return MasterCurrency
    End Function
    Public Function SetDefaultCurrency(ByVal currencyID As String) As Boolean
        ' The ID is passed through String2SQL and upper-cased before being compared and stored, so
        ' a lowercase ID matches an upper-case one.
        currencyID = UCase(CommonFunctions.String2SQL(currencyID, True))
        ' Returns False, with no side effects, when the currency is already the default.
        If currencyID = MasterCurrency Then
            Return False
        Else

            Dim mycmd As New SQLiteCommand("SELECT CurrencyID FROM Currency WHERE CurrencyID = '" & currencyID & "'", EstimateConnection)
            Dim reader As Object = mycmd.ExecuteScalar
            ' Raises QDAPIException 30059 with the ID when the Currency table has no such row.
            If reader Is Nothing Then
                Throw New QDAPIException(30059, currencyID)
            Else
                ' The cost-and-time detail rows are flagged for recalculation only when the
                ' CostAndTimeDetailsForTimeframes flag is off.
                MustRecalcDetailRows = True ' may not be necessary
                If Not CalculationFlags.GetFlag(clCalculationFlags.FL.CostAndTimeDetailsForTimeframes) Then
                    MustRecalcPLDetails = True
                End If

                MustRecalcDetailRowsSelling = True ' may not be necessary

                ' SetInformation is enabled to write the private #DefaultCurrency# variable only
                ' for this call. The flag must be set before the call and reset after it.
                AllowWritingPrivateVariables = True
                SetInformation("#DefaultCurrency#", 0.0, currencyID, False, True)
                AllowWritingPrivateVariables = False
                ' The cached field is updated only after the database value is written. The
                ' BoQ-wrong flags, the schema-change event and mustrecord then tell the rest of
                ' the estimate.
                MasterCurrency = currencyID
                SetBoQIsWrongFlags(True, "")
                RaiseDbaseChangedEvent(Estimate.WhatIsChanged.MinutesFieldsSchema, "", 0)
                mustrecord = True
                Return True
            End If
        End If
    End Function
#Region "get Overhead or WBS workbook"
    Public Function GetOverheadWorkbook() As IWorkbook
        ' Loads the overhead workbook lazily, through Initialize(False), the first time it is
        ' asked for.
        If OverheadWorkbook Is Nothing Then
            Initialize(False)
        End If
        Return OverheadWorkbook
    End Function
    Public Function GetWBSWorkbook() As IWorkbook
        ' Returns the WBS field as it stands, with no initialization, so the result may be
        ' Nothing.
        GetWBSWorkbook = WBSWorkbook

    End Function
#End Region
#Region "set Overhead or WBS workbook"
    Public Sub SetOverheadWorkbook(ByVal workbook As IWorkbook)
        OverheadWorkbook = workbook
        ' Raises the OverheadWorkbook change notification after storing the new workbook.
        RaiseDbaseChangedEvent(WhatIsChanged.OverheadWorkbook, "", 0)
    End Sub

    Public Sub SetWBSWorkbook(ByVal workbook As IWorkbook)
        ' The field is replaced before the registrations, so WBSWorkbook refers to the new
        ' workbook even if they fail.
        WBSWorkbook = workbook
        Try
            ' These objects are added to the workbook set before the full rebuild, so formulas
            ' that use them are recalculated against them. If any step throws, the later steps are
            ' skipped and the error is swallowed.
            WBSWorkbook.WorkbookSet.Add(New MultiLang(MyAPI))
            WBSWorkbook.WorkbookSet.Add(New Num2Words(MyAPI))
            WBSWorkbook.WorkbookSet.Add(New GetVariableFromProgress(Me))
            WBSWorkbook.WorkbookSet.Add(New GetVariableFromVersion(Me))
            WBSWorkbook.WorkbookSet.Add(New GetVersionID(Me))
            WBSWorkbook.WorkbookSet.CalculateFullRebuild()

        Catch ex As Exception

        End Try
        ' Runs whether or not the registration block succeeded.
        CreateWBSMnemonics(WBSWorkbook)
    End Sub

#End Region
    Friend Sub GetOverheadDatasheet(ByVal savinglocation As String, ByVal replace As Boolean, Optional ProgressStatement As Integer = -1)
        ' -1 means the current progress statement.
        If ProgressStatement = -1 Then ProgressStatement = Me.ProgressStatement
        GetAFileFromEnvironTable("#OVERHEAD#", savinglocation, replace, ProgressStatement)
    End Sub
    Private Sub SaveOverheadDatasheet(ByVal sourcelocation As String)
        ' Stores the file under the "#OVERHEAD#" ID and marks the estimate as needing to be
        ' recorded.
        SaveAFileToEnvironTable("#OVERHEAD#", sourcelocation, "", -1)
        mustrecord = True
    End Sub
#Region "Blobs in Environ table"
    ''' <summary>
    ''' Reads a blob from Environ for one progress statement, where -1 means the current one. It
    ''' returns Nothing when no row or a NULL value is found.
    ''' </summary>
    Public Function GetBlobFromEnviron(ByVal BlobName As String, Optional ProgressStatement As Integer = -1, Optional ForSpecificProfile As Boolean = False) As Byte()
        If ProgressStatement = -1 Then ProgressStatement = Me.ProgressStatement

        Dim myCmd As New SQLiteCommand("", EstimateConnection)
        ' For a non-Admin profile, the ID is suffixed as "_#ProfileID#" and looked up first.
        ' Example: "Layout" for profile "Sales" becomes "Layout_#Sales#". If that ID is missing,
        ' the plain ID is tried.
        If ForSpecificProfile AndAlso Not Me.UserProfile Is Nothing AndAlso Me.UserProfile.ProfileID <> "Admin" Then
            Dim SpecificBlobName As String = BlobName.Replace("'", "''") & "_#" & Me.UserProfile.ProfileID.Replace("'", "''") & "#"
            myCmd.CommandText = "SELECT BinaryData FROM Environ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND ID = '" & SpecificBlobName & "'"
            Dim GetSpecificBlob As Object = myCmd.ExecuteScalar

            If Not GetSpecificBlob Is Nothing AndAlso Not IsDBNull(GetSpecificBlob) Then
                Return DirectCast(GetSpecificBlob, Byte())
            End If
        End If

        ' This is the fallback, and also the only lookup when no profile-specific blob applies.
        myCmd.CommandText = "SELECT BinaryData FROM Environ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND ID = '" & BlobName.Replace("'", "''") & "'"
        Dim result2 As Object = myCmd.ExecuteScalar
        If Not result2 Is Nothing AndAlso Not IsDBNull(result2) Then
            Return DirectCast(result2, Byte())
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Saves a blob under the same ID scheme as GetBlobFromEnviron, so a later read with the same
    ''' arguments finds it.
    ''' </summary>
    Public Sub SaveBlobToEnviron(ByVal BlobName As String, ByVal Blob As Byte(), Optional ProgressStatement As Integer = -1, Optional ForSpecificProfile As Boolean = False)
        If ProgressStatement = -1 Then ProgressStatement = Me.ProgressStatement
        ' The quotes in the base name and in the profile suffix are doubled separately, giving the
        ' same ID string that the reader builds.
        BlobName = BlobName.Replace("'", "''")

        If ForSpecificProfile AndAlso Not Me.UserProfile Is Nothing AndAlso Me.UserProfile.ProfileID <> "Admin" Then
            BlobName &= "_#" & Me.UserProfile.ProfileID.Replace("'", "''") & "#"
        End If

        ' This is an upsert: the UPDATE runs first, and an INSERT follows only when no row was
        ' changed. The @Blob parameter is shared by both statements.
        Dim myCmd As New SQLiteCommand("Update Environ Set BinaryData = @Blob WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND ID = '" & BlobName & "'", EstimateConnection)
        Common.AddParameter2Cmd(myCmd, "@Blob", DbType.Object, 8, Blob)
        Dim aff As Integer = myCmd.ExecuteNonQuery
        If aff = 0 Then
            myCmd.CommandText = "Insert Into Environ (ProgressStatementItBelongs, ID, BinaryData) Values(" & ProgressStatement & ",'" & BlobName & "', @Blob)"
            myCmd.ExecuteNonQuery()
        End If
        ' Every save marks the estimate for recording and raises an UndefinedData change event,
        ' whether it updated or inserted.
        mustrecord = True
        RaiseDbaseChangedEvent(WhatIsChanged.UndefinedData, "", 0)
    End Sub

#End Region
End Class
End Namespace
