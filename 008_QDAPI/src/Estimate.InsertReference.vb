' Fills estimate rows of the Minutes table with data looked up in article databases, then writes
' those values back to each row. Both InsertReference overloads run the same pipeline. They load
' candidate rows into a DataTable, resolve each row's reference, and choose its database from
' either the given DbaseInfo or a "PREFIX.REF" prefix. They then reuse a database already listed
' in API.ArticleDatabases or open one marked MustClose, fetch the article info, add bookkeeping
' fields, rename keys through ReplaceFields and call WriteRowInfo. After the loop each overload
' synchronizes unique fields and calls CloseRequestedDatabases. Only then is the collected error
' code turned into an exception or a False result.
Imports System.IO
Imports Qdv
Imports System.Data.OleDb
Imports System.Windows.Forms
Imports QDAPI.Common
Imports System.Transactions
Imports LorsaTro.Data
Imports SpreadsheetGear
Imports SpreadsheetGear.Advanced.Cells
Imports System.Data.SQLite
Imports System.Data.Common
Imports Dispatcher
Imports System.Text.RegularExpressions
Imports System.Drawing
Imports System.Drawing.Printing

Namespace QDAPI
Partial Public Class Estimate

#Region "Variables"


#End Region

    ''' <summary>
    ''' Selects rows by task and line numbers and handles only rows whose LineNumber is in Linenrs.
    ''' Task "All" adds no task filter, "" limits rows to task indices starting with '001', and any
    ''' other value limits them to its significant part plus the min..max line range. Returns False
    ''' when the last recorded error is 30168 and throws QDAPIException for any other recorded code.
    ''' Reference is overwritten for each examined row, so the caller gets the last one.
    ''' </summary>
    Public Function InsertReference(ByVal Task As String, ByVal Linenrs As List(Of Integer), ByVal Fields As Dictionary(Of String, Object), ByVal DbaseInfo As QDVDatabaseInfo, Optional ByRef DbaseInfoLocal As QDVDatabaseInfo = Nothing, Optional ByRef Reference As String = "") As Boolean
        ' The prefix list is built only when no database is given, because the prefix branch in
        ' the loop runs only in that case.
        Dim prefixList As Dictionary(Of String, QDVDatabaseInfo) = Nothing
        ' Prefixes whose database failed to open are kept here, so later rows with the same prefix
        ' are skipped instead of retried.
        Dim lOpenDb As New List(Of String)
        If DbaseInfo Is Nothing Then
            prefixList = GetPrefixList()
        End If

        ' The mask adds up to 2+4+8+16 = 30 and is passed to GetArticleInfo as the columns not to
        ' search.
        Dim ColsNotToSearch As Integer = 0
        ColsNotToSearch += 2
        ColsNotToSearch += 4
        ColsNotToSearch += 8
        ColsNotToSearch += 16

        Dim err_Code As Integer = 0
        Dim err_Msg As String = ""
        ' The minimum starts at 100000, above the 9999 ceiling, so any valid line lowers it; for
        ' {5, 12, 7} the loop gives min 5 and max 12. An empty Linenrs leaves 100000 and fails the
        ' range check below.
        Dim minlinenr As Integer = 100000
        Dim maxlinenr As Integer = 0
        For Each lnr As Integer In Linenrs
            If lnr < minlinenr Then
                minlinenr = lnr
            End If
            If lnr > maxlinenr Then
                maxlinenr = lnr
            End If
        Next

        ' Both bounds must lie in 1..9999, otherwise error 30146 is thrown before any database
        ' work.
        If minlinenr < 1 Or minlinenr > 9999 Then
            Throw New QDAPIException(30146, "")
        End If


        If maxlinenr < 1 Or maxlinenr > 9999 Then
            Throw New QDAPIException(30146, "")
        End If

        ' ProgressStatement is concatenated into the SQL text; only the task pattern below is sent
        ' as a parameter.
        Dim strCmnd As String = " Where m.ProgressStatementItBelongs = " & ProgressStatement & " AND b.ProgressStatementItBelongs = " & ProgressStatement & " AND Linenumber > 0 AND ReferenceToInternalArticle = ''"
        Dim taskIndexPattern As String = Nothing

        ' With "All" no task or line filter enters the SQL, so only the Linenrs check inside the
        ' loop limits the rows.
        If Task <> "All" Then
            If Task = "" Then
                strCmnd &= " AND TaskIndex like '001%'"
                ' Else Task <> 0 New procedure for many Tasks. TASK is the index here by 3 character blocks. Must be truncated.
            Else
                ' The pattern is the significant part followed by "%", so it matches that task
                ' index and every index that starts with it.
                Dim CurrTaskIndex As String = CommonFunctions.GetSignificantPart(Task)
                strCmnd &= " AND TaskIndex like @TaskIndexPattern"
                taskIndexPattern = CurrTaskIndex & "%"
                If minlinenr > 0 And maxlinenr >= minlinenr Then
                    strCmnd &= " AND Linenumber >= " & minlinenr & " AND Linenumber <= " & maxlinenr
                End If
            End If
        End If

        Dim MyDataBase As ArticleDatabase = Nothing
        Dim dbaseAlreadyOpened As Boolean = False
        Dim NameOfOpenedDb As String = ""

        ' Fields is changed for the caller too. Seeding AlterDate guarantees the later read
        ' qdvValues.Item("AlterDate") finds the key, since each row's dictionary is copied from
        ' Fields.
        If Not Fields.ContainsKey("AlterDate") Then
            Fields.Add("AlterDate", Nothing)
        End If

        ' The placeholder is added only when the Minutes table has an IMPORTED_REFERENCE variable
        ' column, so every per-row copy carries that key.
        If VarColsMinutes.ContainsKey("IMPORTED_REFERENCE") AndAlso Not Fields.ContainsKey("IMPORTED_REFERENCE") Then
            Fields.Add("IMPORTED_REFERENCE", Nothing)
        End If

        ' Refreshed before the loop because GetArticleInfo receives EstimateGVContext for
        ' databases whose technical information sets QueryForeignProgram.
        UpdateEstimateGVContext()

        Dim ListOfInserted As New List(Of String)

        ' Same estimate-side conditions as the centralized-storage branch in the loop, which reads
        ' DbaseRows.
        If DatabaseOfEstimate AndAlso EditingOptions.GetFlag(clEditingOptions.FL.CentralizedStorage) Then
            PrepareDbaseRefs()
        End If

        ' Rows come in screen order (BoqPosOnScreen, task, line), so the row flagged as last
        ' reference is the last one in this order.
        Dim instr As New SQLiteCommand("Select m.*, b.BoQLabel From Minutes m Inner Join BoQ b On m.TaskIndex = b.BoQHexIndex " & strCmnd & " Order by BoqPosOnScreen, TaskIndex, Linenumber", EstimateConnection)
        If taskIndexPattern IsNot Nothing Then
            instr.Parameters.AddWithValue("@TaskIndexPattern", taskIndexPattern)
        End If
        Dim estimateAdapter As New SQLiteDataAdapter(instr)
        Dim estimatedt As New DataTable()

        ' The whole result is loaded before any write, so WriteRowInfo changes during the loop do
        ' not alter the rows being iterated, and instr can be reused for the MAX query.
        estimateAdapter.Fill(estimatedt)

        For Each row As DataRow In estimatedt.Rows
            ' A fresh copy of Fields for each row keeps values that GetArticleInfo writes for one
            ' row out of the next row.
            Dim qdvValues As Dictionary(Of String, Object) = New Dictionary(Of String, Object)(Fields)
            Dim TaskIndex As String = row("TaskIndex")

            Dim currLineNumber As Integer = CInt(row("LineNumber"))
            ' Rows whose line is not in Linenrs are skipped entirely, also when Task is "All".
            If Linenrs.Contains(currLineNumber) Then
                Dim dbaPath As String = row("DatabaseSource")
                ' The row's own database number and file name are used only when DbaseInfo is
                ' Nothing and no prefix replaces them; otherwise both are overwritten below.
                Dim dbaNo As Integer = row("DatabasePath")
                Reference = row("Reference")
                Dim Description As String = row("Description")
                Dim Family As String = row("Family")
                Dim Manufacturer As String = row("Manufacturer")
                Dim userDefined As String = row("UserDefinedField")
                Dim Supplier As String = row("Supplier")
                Dim RowId As Long = CLng(row("RowID"))
                ' A SetDepth of 0 marks a first-level row. This flag is read only in the
                ' centralized-storage branch.
                Dim IsFirstLevel As Boolean = row("SetDepth") = 0

                Try
                    ' An empty reference falls back to the description. When both are empty the
                    ' row is skipped without any error.
                    If Reference = "" Then
                        If Description <> "" Then
                            Reference = Description
                        Else
                            Continue For
                        End If
                    End If

                    Dim Prefix As String = ""
                    Dim dollarPosition As Integer
                    ' Without a database the reference must have the form PREFIX.REF. For
                    ' "abc.x12" the upper-cased text gives prefix "ABC" and reference "X12". A dot
                    ' at position 0 or no dot skips the row.
                    If DbaseInfo Is Nothing Then ' article defined outside of the dbase
                        Reference = Reference.ToUpper
                        dollarPosition = Reference.IndexOf(".")
                        'Assumption: the price is contained in another article-dbase (the dbase prefix is in the article reference, then a "." an then the article reference. A master reference or an package
                        ' can be stored in a separate dbase. This kind of reference works as this: PREFIX.REFERENCEX
                        If dollarPosition > 0 Then
                            Prefix = Reference.Substring(0, dollarPosition)
                            Reference = Reference.Substring(dollarPosition + 1)
                        Else
                            Continue For
                        End If

                        ' An unknown prefix is an error (30199) only when the query returned one
                        ' row. With more rows the row is skipped silently. Exit For stops the
                        ' loop, and the code is thrown after cleanup.
                        If Not prefixList.ContainsKey(Prefix) Then
                            If estimatedt.Rows.Count = 1 Then
                                err_Code = 30199
                                Exit For
                            End If
                            Continue For
                        End If


                        If lOpenDb.Contains(Prefix) Then
                            Continue For
                        End If

                        ' Overwritten for every row with a known prefix, so the caller sees the
                        ' entry of the last such row.
                        DbaseInfoLocal = prefixList(Prefix)
                        dbaNo = prefixList(Prefix).PathNo
                        dbaPath = prefixList(Prefix).Name

                        ' Only files ending in ".qdb", checked case-insensitively, are opened;
                        ' other entries are skipped.
                        If Not dbaPath.ToLower.EndsWith(".qdb") Then
                            Continue For
                        End If
                    Else ' article dbase defined. Article form this dbase
                        dbaNo = DbaseInfo.PathNo
                        dbaPath = DbaseInfo.Name
                    End If

                    dbaseAlreadyOpened = False
                    ' The full path is the folder for the path number plus the file name. For
                    ' local paths GetLatestDatabaseInDirectory may return another file, and
                    ' dbaPath takes that file's name so the row records the file actually used.
                    NameOfOpenedDb = API.GetDatabasePath(dbaNo, False, False) & dbaPath
                    If Not QdvDatabasePath.IsRemotePath(NameOfOpenedDb) Then
                        NameOfOpenedDb = GetLatestDatabaseInDirectory(NameOfOpenedDb)
                        dbaPath = Path.GetFileName(NameOfOpenedDb)
                    End If

                    ' The loop variable is the outer MyDataBase, so Exit For on a match leaves it
                    ' pointing at the already-open database that is reused below.
                    For Each MyDataBase In API.ArticleDatabases
                        If CommonFunctions.CaseTrim(MyDataBase.FullPathToDb) = CommonFunctions.CaseTrim(NameOfOpenedDb) Then
                            dbaseAlreadyOpened = True
                            Exit For
                        End If
                    Next

                    Dim articleDbOpened As Boolean = False

                    If Not dbaseAlreadyOpened Then 'Gestion des TRY CATCH
                        Try
                            ' Databases opened here are flagged MustClose; CloseRequestedDatabases
                            ' runs once after the loop.
                            MyDataBase = API.OpenArticleDatabase(NameOfOpenedDb, False, False)
                            MyDataBase.MustClose = True
                            articleDbOpened = True
                        Catch ex As Exception
                            ' --- --- --- If there are at least two linesWhen the prefix is well defined, the file was probably not available. We shoud not worrie about this error if the dbase is not in the estimate's Dir
                            If DbaseInfo Is Nothing AndAlso estimatedt.Rows.Count > 1 Then
                                lOpenDb.Add(Prefix)
                            Else
                                If Not File.Exists(NameOfOpenedDb) Then
                                    err_Msg &= My.Resources.ErrorOnRow & Format(currLineNumber, "0") & " - " & ex.Message & vbCrLf
                                    err_Code = 30176
                                    Exit For
                                Else
                                    err_Msg &= My.Resources.ErrorOnRow & Format(currLineNumber, "0") & " - " & ex.Message & vbCrLf
                                    err_Code = 30175
                                    Exit For
                                End If
                            End If
                            Continue For
                        End Try
                    Else
                        articleDbOpened = True
                    End If

                    ' The corrected reference is used only in the centralized-storage branch
                    ' below.
                    Dim NewReference As String = MyDataBase.GetCorrectReference(Reference)
                    If DbaseInfo IsNot Nothing Then
                        ' The branch needs an explicit DbaseInfo, a usable database, centralized
                        ' storage on both the database and the estimate, and a non-empty corrected
                        ' reference.
                        If articleDbOpened AndAlso MyDataBase.CentralizedStorage AndAlso Me.DatabaseOfEstimate AndAlso EditingOptions.GetFlag(clEditingOptions.FL.CentralizedStorage) AndAlso NewReference <> "" Then
                            ' Only first-level rows of the all-Y task itself are excluded from
                            ' linking; every other row is linked to an internal article.
                            If TaskIndex <> "YYYYYYYYYYYYYYYYYYYYYYYY" OrElse Not IsFirstLevel Then
                                Reference = NewReference

                                ' A linked row receives only ReferenceToInternalArticle, not the
                                ' full article data.
                                Dim qdvValuesMin As New Dictionary(Of String, Object)
                                qdvValuesMin.Add("ReferenceToInternalArticle", Reference)

                                If Not ListOfInserted.Contains(Reference) Then
                                    Dim lineToInsert As Integer
                                    ' A new internal article line is inserted when DbaseRows has
                                    ' no entry for the reference or its entry spans several lines.
                                    ' A single-line entry is reused, and only the link is written.
                                    If Not DbaseRows.ContainsKey(Reference) OrElse DbaseRows.Item(Reference).MinLineNr <> DbaseRows.Item(Reference).MaxLineNr Then
                                        instr.Parameters.Clear()
                                        ' The new line is MAX+1, or 1 when the all-Y task has no
                                        ' lines and MAX returns NULL. Parameters are cleared
                                        ' because the command still holds the task pattern
                                        ' parameter.
                                        instr.CommandText = "Select MAX(LineNumber) From Minutes Where ProgressStatementItBelongs = " & ProgressStatement & " AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY'"
                                        Dim line = instr.ExecuteScalar()
                                        lineToInsert = 1
                                        If line IsNot Nothing AndAlso Not IsDBNull(line) Then
                                            lineToInsert = CInt(line) + 1
                                        End If
                                        InsertRowsIntoDetail("YYYYYYYYYYYYYYYYYYYYYYYY", lineToInsert - 1, 1, Estimate.InsertRowMode.Standalone, RowType.Normal)

                                        ' The article image takes its name and path from
                                        ' DbaseInfo, with quantity 1 and RowID -1.
                                        Dim MyImg As New ArticleDatabase.ArticlesImage.ArticlesImg
                                        MyImg.DatabaseName = DbaseInfo.Name
                                        MyImg.Path = DbaseInfo.PathNo
                                        MyImg.Reference = Reference
                                        MyImg.Quantity = 1
                                        MyImg.RowID = -1
                                        Dim artInfoStatus As ArticleDatabase.ArticleInfoStatus
                                        InsertArticleInternal(MyImg, "YYYYYYYYYYYYYYYYYYYYYYYY", lineToInsert, Fields, Supplier, False, 0, True, False, artInfoStatus)
                                        ' Only an OK status resets DbaseTree, writes the link and
                                        ' ends the row. Any other status falls through to the
                                        ' normal article fill below.
                                        If artInfoStatus = ArticleDatabase.ArticleInfoStatus.OK Then
                                            DbaseTree = Nothing

                                            WriteRowInfo(qdvValuesMin, TaskIndex, currLineNumber, False, True, True, False, False, False, False, False)
                                            Continue For
                                        End If
                                    Else
                                        WriteRowInfo(qdvValuesMin, TaskIndex, currLineNumber, False, True, True, False, False, False, False, False)
                                        Continue For
                                    End If
                                Else
                                    WriteRowInfo(qdvValuesMin, TaskIndex, currLineNumber, False, True, True, False, False, False, False, False)
                                    Continue For
                                End If
                            End If
                        End If
                    End If

                    ' The flag is cleared before the lookup and set again only when GetArticleInfo
                    ' and ManageContextualDataError both succeed, so a failure skips the writes.
                    If articleDbOpened Then ' A database is openened, the article object is retrieved
                        articleDbOpened = False 'To avois using this objet again
                        Try
                            Dim artInfoStatus As ArticleDatabase.ArticleInfoStatus = ArticleDatabase.ArticleInfoStatus.OK
                            MyDataBase.GetArticleInfo(Reference, Description, Family, Manufacturer, userDefined, qdvValues, True, Supplier, False, ColsNotToSearch, -1, If(MyDataBase.GetTechnicalInformation.QueryForeignProgram, EstimateGVContext, Nothing), artInfoStatus)
                            Dim isLastReference As Boolean = False
                            ' The last row is detected by reference identity with the final
                            ' DataTable row. A False from ManageContextualDataError stops the
                            ' whole loop.
                            If row Is estimatedt.Rows(estimatedt.Rows.Count - 1) Then
                                isLastReference = True
                            End If
                            If Not ManageContextualDataError(artInfoStatus, isLastReference) Then
                                Exit For
                            End If
                            articleDbOpened = True
                        Catch ex As Exception
                            err_Msg &= My.Resources.ErrorOnRow & Format(currLineNumber, "0") & " - " & ex.Message & vbCrLf
                            err_Code = 30168
                            Continue For
                        End Try

                        If articleDbOpened Then
                            If Not qdvValues.ContainsKey("LockedStatus") Then
                                qdvValues.Add("LockedStatus", Nothing)
                            End If

                            ' LockedStatus is stored as 1 or 0 from the database's lock state.
                            If MyDataBase.DataBaseIsLocked Then
                                qdvValues.Item("LockedStatus") = 1
                            Else
                                qdvValues.Item("LockedStatus") = 0
                            End If
                            ' ArticleDate copies AlterDate, which is always present because Fields
                            ' was seeded with that key.
                            If Not qdvValues.ContainsKey("ArticleDate") Then
                                qdvValues.Add("ArticleDate", qdvValues.Item("AlterDate"))
                            Else
                                qdvValues.Item("ArticleDate") = qdvValues.Item("AlterDate")
                            End If
                            ' In prefix mode these are the prefix-list values, not the row's
                            ' original ones, and the source may be the latest file found in the
                            ' folder.
                            If Not qdvValues.ContainsKey("DatabasePath") Then
                                qdvValues.Add("DatabasePath", dbaNo)
                            Else
                                qdvValues.Item("DatabasePath") = dbaNo
                            End If

                            If Not qdvValues.ContainsKey("DatabaseSource") Then
                                qdvValues.Add("DatabaseSource", dbaPath)
                            Else
                                qdvValues.Item("DatabaseSource") = dbaPath
                            End If
                            ' InternalArticleName is added only for rows inside the all-Y task
                            ' under centralized storage with an explicit DbaseInfo.
                            If DbaseInfo IsNot Nothing AndAlso MyDataBase.CentralizedStorage AndAlso Me.DatabaseOfEstimate AndAlso EditingOptions.GetFlag(clEditingOptions.FL.CentralizedStorage) AndAlso Reference <> "" AndAlso TaskIndex = "YYYYYYYYYYYYYYYYYYYYYYYY" Then
                                qdvValues.Add("InternalArticleName", Reference)
                            End If

                            ' Keys are renamed through Replacements before the write.
                            ReplaceFields(qdvValues, False)
                            ' This differs from the link-only writes above only in the eighth
                            ' argument, which is True here.
                            WriteRowInfo(qdvValues, TaskIndex, currLineNumber, False, True, True, False, True, False, False, False)

                            mustrecord = True 'setting can result of many replacememnt and merge operations.
                        End If

                    End If
                Catch ex As Exception
                    ' Any other exception records 30147 and replaces err_Msg with its own message,
                    ' dropping the row messages collected so far; the loop continues.
                    mustrecord = True
                    err_Code = 30147
                    err_Msg = ex.Message
                End Try
            End If
        Next
        ' Runs for every non-empty Task, "All" included, over the validated min..max range.
        If Task <> "" Then
            SynchronizeUniqueFields(Task, minlinenr, maxlinenr, ESynchroMode.Slave)
        End If

        ' Reached after normal completion and after every Exit For, so databases opened here are
        ' handled in all those paths.
        CloseRequestedDatabases()

        ' Only the last recorded code counts. 30168 alone gives False, and any other non-zero code
        ' is thrown with the accumulated message.
        If err_Code > 0 Then
            If err_Code <> 30168 Then
                Throw New QDAPIException(err_Code, err_Msg)
            Else
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Selects rows through the RowIDs in TaskRefs, with no line-number filter. SingleRow, not the
    ''' row count, decides whether an unknown prefix is an error. There is no centralized-storage
    ''' linking; instead, WBS- or hosting-oriented columns are dropped for rows in the all-Y task.
    ''' </summary>
    Public Function InsertReference(ByVal TaskRefs As List(Of TaskReference), ByVal Fields As Dictionary(Of String, Object), ByVal DbaseInfo As QDVDatabaseInfo, ByVal SingleRow As Boolean, Optional ByRef DbaseInfoLocal As QDVDatabaseInfo = Nothing, Optional ByRef Reference As String = "") As Boolean
        Dim prefixList As Dictionary(Of String, QDVDatabaseInfo) = Nothing
        Dim lOpenDb As New List(Of String)
        If DbaseInfo Is Nothing Then
            prefixList = GetPrefixList()
        End If

        Dim ColsNotToSearch As Integer = 0
        ColsNotToSearch += 2
        ColsNotToSearch += 4
        ColsNotToSearch += 8
        ColsNotToSearch += 16

        Dim err_Code As Integer = 0
        Dim err_Msg As String = ""

        ' Must run before the query, because the join and the final synchronization both read the
        ' TaskReferences table.
        CreateTaskRefTable(TaskRefs.ToArray())
        Dim strCmnd As String = " Where m.ProgressStatementItBelongs = " & ProgressStatement & " AND b.ProgressStatementItBelongs = " & ProgressStatement & " AND m.Linenumber > 0 AND ReferenceToInternalArticle = ''"

        Dim MyDataBase As ArticleDatabase = Nothing
        Dim dbaseAlreadyOpened As Boolean = False
        Dim NameOfOpenedDb As String = ""

        If Not Fields.ContainsKey("AlterDate") Then
            Fields.Add("AlterDate", Nothing)
        End If

        If VarColsMinutes.ContainsKey("IMPORTED_REFERENCE") AndAlso Not Fields.ContainsKey("IMPORTED_REFERENCE") Then
            Fields.Add("IMPORTED_REFERENCE", Nothing)
        End If

        UpdateEstimateGVContext()

        ' The inner join on TaskReferences limits the rows to those RowIDs, still filtered by
        ' progress statement, positive line and empty internal reference.
        Dim instr As New SQLiteCommand("Select m.*, b.BoQLabel From Minutes m Inner Join TaskReferences t On m.RowID = t.RowID Inner Join BoQ b On m.TaskIndex = b.BoQHexIndex " & strCmnd & " Order by BoqPosOnScreen, m.TaskIndex, m.Linenumber", EstimateConnection)
        Dim estimateAdapter As New SQLiteDataAdapter(instr)
        Dim estimatedt As New DataTable()

        estimateAdapter.Fill(estimatedt)

        For Each row As DataRow In estimatedt.Rows
            ' A fresh copy for each row keeps one row's looked-up values out of the next.
            Dim qdvValues As Dictionary(Of String, Object) = New Dictionary(Of String, Object)(Fields)

            Dim TaskIndex As String = row("TaskIndex")

            Dim currLineNumber As Integer = CInt(row("LineNumber"))
            Dim dbaPath As String = row("DatabaseSource")
            Dim dbaNo As Integer = row("DatabasePath")
            Reference = row("Reference")
            Dim Description As String = row("Description")
            Dim Family As String = row("Family")
            Dim Manufacturer As String = row("Manufacturer")
            Dim userDefined As String = row("UserDefinedField")
            Dim Supplier As String = row("Supplier")

            Try
                If Reference = "" Then
                    If Description <> "" Then
                        Reference = Description
                    Else
                        Continue For
                    End If
                End If

                Dim Prefix As String = ""
                Dim dollarPosition As Integer
                If DbaseInfo Is Nothing Then ' article defined outside of the dbase
                    Reference = Reference.ToUpper
                    dollarPosition = Reference.IndexOf(".")
                    'Assumption: the price is contained in another article-dbase (the dbase prefix is in the article reference, then a "." an then the article reference. A master reference or an package
                    ' can be stored in a separate dbase. This kind of reference works as this: PREFIX.REFERENCEX
                    If dollarPosition > 0 Then
                        Prefix = Reference.Substring(0, dollarPosition)
                        Reference = Reference.Substring(dollarPosition + 1)
                    Else
                        Continue For
                    End If

                    If Not prefixList.ContainsKey(Prefix) Then
                        ' An unknown prefix stops the loop with 30199 only when the caller says a
                        ' single row is targeted.
                        If SingleRow Then
                            err_Code = 30199
                            Exit For
                        End If
                        Continue For
                    End If

                    If lOpenDb.Contains(Prefix) Then
                        Continue For
                    End If

                    DbaseInfoLocal = prefixList(Prefix)

                    dbaNo = prefixList(Prefix).PathNo
                    dbaPath = prefixList(Prefix).Name

                    If Not dbaPath.ToLower.EndsWith(".qdb") Then
                        Continue For
                    End If
                Else ' article dbase defined. Article form this dbase
                    dbaNo = DbaseInfo.PathNo
                    dbaPath = DbaseInfo.Name
                End If

                dbaseAlreadyOpened = False
                NameOfOpenedDb = API.GetDatabasePath(dbaNo, False, False) & dbaPath
                If Not QdvDatabasePath.IsRemotePath(NameOfOpenedDb) Then
                    NameOfOpenedDb = GetLatestDatabaseInDirectory(NameOfOpenedDb)
                    dbaPath = Path.GetFileName(NameOfOpenedDb)
                End If

                For Each MyDataBase In API.ArticleDatabases
                    If CommonFunctions.CaseTrim(MyDataBase.FullPathToDb) = CommonFunctions.CaseTrim(NameOfOpenedDb) Then
                        dbaseAlreadyOpened = True
                        Exit For
                    End If
                Next

                Dim articleDbOpened As Boolean = False

                If Not dbaseAlreadyOpened Then 'Gestion des TRY CATCH
                    Try
                        MyDataBase = API.OpenArticleDatabase(NameOfOpenedDb, False, False)
                        MyDataBase.MustClose = True
                        articleDbOpened = True
                    Catch ex As Exception
                        ' --- --- --- If there are at least two rows. When the prefix is well defined, the file was probably not available. We shoud not worrie about this error if the dbase is not in the estimate's Dir
                        If DbaseInfo Is Nothing AndAlso estimatedt.Rows.Count > 1 Then
                            lOpenDb.Add(Prefix)
                        Else
                            If Not File.Exists(NameOfOpenedDb) Then
                                err_Msg &= My.Resources.ErrorOnRow & Format(currLineNumber, "0") & " - " & ex.Message & vbCrLf
                                err_Code = 30176
                                Exit For
                            Else
                                err_Msg &= My.Resources.ErrorOnRow & Format(currLineNumber, "0") & " - " & ex.Message & vbCrLf
                                err_Code = 30175
                                Exit For
                            End If
                        End If
                        Continue For
                    End Try
                Else
                    articleDbOpened = True
                End If

                If articleDbOpened Then ' A database is openened, the article object is retrieved
                    ' Cleared before the lookup and restored only on success, so a failed lookup
                    ' or contextual error skips the writes for this row.
                    articleDbOpened = False 'To avois using this objet again
                    Try
                        Dim artInfoStatus As ArticleDatabase.ArticleInfoStatus = ArticleDatabase.ArticleInfoStatus.OK
                        MyDataBase.GetArticleInfo(Reference, Description, Family, Manufacturer, userDefined, qdvValues, True, Supplier, False, ColsNotToSearch, -1, If(MyDataBase.GetTechnicalInformation.QueryForeignProgram, EstimateGVContext, Nothing), artInfoStatus)
                        Dim isLastReference As Boolean = False
                        If row Is estimatedt.Rows(estimatedt.Rows.Count - 1) Then
                            isLastReference = True
                        End If
                        If Not ManageContextualDataError(artInfoStatus, isLastReference) Then
                            Exit For
                        End If
                        articleDbOpened = True
                    Catch ex As Exception
                        err_Msg &= My.Resources.ErrorOnRow & Format(currLineNumber, "0") & " - " & ex.Message & vbCrLf
                        ' 30168 lets the method return False instead of throwing, unless a later
                        ' failure overwrites the code.
                        err_Code = 30168
                        Continue For
                    End Try

                    If articleDbOpened Then
                        If Not qdvValues.ContainsKey("LockedStatus") Then
                            qdvValues.Add("LockedStatus", Nothing)
                        End If

                        If MyDataBase.DataBaseIsLocked Then
                            qdvValues.Item("LockedStatus") = 1
                        Else
                            qdvValues.Item("LockedStatus") = 0
                        End If
                        If Not qdvValues.ContainsKey("ArticleDate") Then
                            qdvValues.Add("ArticleDate", qdvValues.Item("AlterDate"))
                        Else
                            qdvValues.Item("ArticleDate") = qdvValues.Item("AlterDate")
                        End If
                        If Not qdvValues.ContainsKey("DatabasePath") Then
                            qdvValues.Add("DatabasePath", dbaNo)
                        Else
                            qdvValues.Item("DatabasePath") = dbaNo
                        End If

                        If Not qdvValues.ContainsKey("DatabaseSource") Then
                            qdvValues.Add("DatabaseSource", dbaPath)
                        Else
                            qdvValues.Item("DatabaseSource") = dbaPath
                        End If

                        ReplaceFields(qdvValues, False)

                        ' For rows in the all-Y task, keys whose Minutes column is WBS- or
                        ' hosting-oriented are removed. The loop runs over a copy because removing
                        ' from a Dictionary while enumerating it throws InvalidOperationException.
                        If TaskIndex = "YYYYYYYYYYYYYYYYYYYYYYYY" Then
                            Dim qdvValuesTemp As Dictionary(Of String, Object) = New Dictionary(Of String, Object)(qdvValues)
                            For Each key As String In qdvValuesTemp.Keys
                                If VarColsMinutes.ContainsKey(key) AndAlso VarColsMinutes(key).IsWBSOrHostingOriented Then
                                    qdvValues.Remove(key)
                                End If
                            Next
                        End If
                        WriteRowInfo(qdvValues, TaskIndex, currLineNumber, False, True, True, False, True, False, False, False)
                        mustrecord = True 'setting can result of many replacememnt and merge operations.
                    End If
                End If
            Catch ex As Exception
                mustrecord = True
                err_Code = 30147
                err_Msg = ex.Message
            End Try
        Next
        ' Synchronizes exactly the rows listed in TaskReferences, matching the selection used
        ' above.
        SynchronizeUniqueFields("RowID IN (Select RowID From TaskReferences)", "", ESynchroMode.Slave, Nothing)
        CloseRequestedDatabases()

        If err_Code > 0 Then
            If err_Code <> 30168 Then
                Throw New QDAPIException(err_Code, err_Msg)
            Else
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Drops every key whose value is Nothing, iterating over a copy so the original can be changed
    ''' during the loop.
    ''' </summary>
    Private Sub RemoveEmptyFields(ByVal Fields As Dictionary(Of String, Object))
        Dim Fields2 As New Dictionary(Of String, Object)(Fields)
        Dim key As String = ""
        For Each key In Fields2.Keys
            If Fields2(key) Is Nothing Then
                Fields.Remove(key)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Initialize(False) runs first, then each Replacements entry maps a key to another name.
    ''' Forward: with {"A"-&gt;"B"}, {A:1} becomes {B:1}, and {A:1, B:2} becomes {B:2}, because an
    ''' existing target keeps its value. Reverse: {B:2} becomes {A:2, B:2}, and the mapped name
    ''' stays.
    ''' </summary>
    Public Sub ReplaceFields(ByVal Fields As Dictionary(Of String, Object), ByVal reverse As Boolean)
        Initialize(False)
        For Each key As String In Replacements.Keys
            If reverse Then
                If Fields.ContainsKey(Replacements(key)) Then
                    If Fields.ContainsKey(key) Then
                        ' Remove comes before Add because Dictionary.Add throws on an existing
                        ' key.
                        Fields.Remove(key)
                    End If
                    Fields.Add(key, Fields(Replacements(key)))
                End If
            Else
                If Fields.ContainsKey(key) Then
                    If Not Fields.ContainsKey(Replacements(key)) Then
                        Fields.Add(Replacements(key), Fields(key))
                    End If
                    Fields.Remove(key)
                End If
            End If
        Next
    End Sub

End Class
End Namespace
