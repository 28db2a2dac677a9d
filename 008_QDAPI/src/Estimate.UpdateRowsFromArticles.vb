' Refreshes estimate rows from the article databases they came from, and builds a cached map from
' prefixes to database descriptions read from a workbook. UpdateRows loads the matching Minutes
' rows joined to BoQ and works out each row's database file. For each row it reuses an
' ArticleDatabase already in API.ArticleDatabases, or opens one marked MustClose, and fetches the
' article values into a per-row copy of Fields. It writes those values back with WriteRowInfo, and
' CloseRequestedDatabases runs in the Finally block. Per-row failures either go to the optional
' ContinueUpdate callback or are collected and raised as one QDAPIException only after the
' transaction and cleanup have finished. GetPrefixList is independent and rereads
' DatabasesPrefix.xlsx only when its write time is newer than the last load.
Imports System.IO
Imports SpreadsheetGear
Imports System.Data.SQLite
Imports System.Windows.Forms

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

#Region "Private Declarations"

#End Region

#Region "Public  Declarations"


#End Region

#Region "Previously Qdv common"

    ''' <summary>
    ''' The caller's Fields dictionary is modified here, because keys are added to it and removed
    ''' from it. Task "All" selects every task, "" selects tasks matching "001%", and a non-null
    ''' TaskRefs replaces both the task filter and the row range with a join on TaskReferences. In
    ''' the IdentifyOn bit flags, a set bit leaves that column out of the cache key. ExcludeDb and
    ''' AllowedDb entries carry a path number in their first two characters and a file name from the
    ''' sixth character onward.
    ''' </summary>
    Public Sub UpdateRows(Task As String, FromRow As Integer, ToRow As Integer, Fields As Dictionary(Of String, Object), Optional IdentifyOn As Integer = 0, Optional ExcludeDb() As String = Nothing, Optional ContinueUpdate As ContinueUpdate = Nothing, Optional ExtraPath As Integer = 0, Optional ExtraName As String = "", Optional TaskRefs As List(Of TaskReference) = Nothing, Optional AllowedDb As List(Of String) = Nothing)
        Dim errNumber As Integer = 0
        Dim ErrorMessage As String = ""
        ' These flags are set by ContinueAlways-type answers so that later rows with the same kind
        ' of failure skip the callback: ContinueOnErrors for files that exist but fail to open,
        ' AlwaysContinueOnErrors for missing files, ContinueWithNoReference and
        ' AlwaysContinueOnNoErrors for articles that are not found.
        Dim ContinueOnErrors As Boolean = False
        Dim AlwaysContinueOnErrors As Boolean = False
        Dim AlwaysContinueOnNoErrors As Boolean = False
        Dim ContinueWithNoReference As Boolean = False
        ' A FromRow of 0 means no row range. Otherwise the bounds are swapped into order and each
        ' must lie in 1..9999: FromRow 5 with ToRow 0 swaps to 0..5, so FromRow fails and 30146 is
        ' thrown.
        If FromRow <> 0 Then
            If ToRow < FromRow Then
                CommonFunctions.Swap(FromRow, ToRow)
            End If
            If FromRow < 1 Or FromRow > 9999 Then
                Throw New QDAPIException(30146, "")
            End If
            If ToRow < 1 Or ToRow > 9999 Then
                Throw New QDAPIException(30146, "")
            End If
        End If
        Dim AllTasks As Boolean = False
        If Task = "All" Then
            AllTasks = True
        End If
        ' The base filter keeps rows of the current progress statement, in both tables, that have
        ' a positive line number and no internal-article reference.
        Dim sqlCriterion As String = " Where m.ProgressStatementItBelongs = " & ProgressStatement & " AND b.ProgressStatementItBelongs = " & ProgressStatement & " AND m.Linenumber > 0 AND m.ReferenceToInternalArticle = ''"
        Dim TaskPattern As String = Nothing
        If TaskRefs IsNot Nothing Then
            CreateTaskRefTable(TaskRefs.ToArray)
        Else
            If Task <> "All" Then
                If Task = "" Then
                    sqlCriterion &= " AND m.TaskIndex like '001%'"
                Else
                    ' The task filter is a prefix match, so subtasks under the task are included.
                    ' The row range applies only when a specific task is given, not for "All" or
                    ' "".
                    Dim SignificantPart As String = CommonFunctions.GetSignificantPart(Task)
                    sqlCriterion &= " AND m.TaskIndex like @TaskPattern"
                    TaskPattern = SignificantPart & "%"
                    If FromRow > 0 And ToRow >= FromRow Then
                        sqlCriterion &= " AND m.Linenumber >= " & FromRow & " AND m.Linenumber <= " & ToRow
                    End If
                End If
            End If
        End If
        'Find corresponding article in database with same reference.
        Dim MyArticleDB As ArticleDatabase = Nothing
        Dim DBIsOpened As Boolean = False
        Dim FileNameWithPath As String = ""

        If Not Fields.ContainsKey("AlterDate") Then
            Fields.Add("AlterDate", Nothing)
        End If
        If VarColsMinutes.ContainsKey("IMPORTED_REFERENCE") Then
            If Not Fields.ContainsKey("IMPORTED_REFERENCE") Then
                Fields.Add("IMPORTED_REFERENCE", Nothing)
            End If
        End If
        If Not Fields.ContainsKey("EXCLUDE_UPDATE_ROWS") Then
            Fields.Add("EXCLUDE_UPDATE_ROWS", 0)
        End If
        If Fields.ContainsKey("DatabaseSource") Then
            Fields.Remove("DatabaseSource")
        End If
        If Fields.ContainsKey("DatabasePath") Then
            Fields.Remove("DatabasePath")
        End If
        ' The refreshed EstimateGVContext is handed to GetArticleInfo only for databases whose
        ' technical information has QueryForeignProgram set.
        UpdateEstimateGVContext()
        Dim cmd As New SQLiteCommand("", EstimateConnection)
        If TaskRefs Is Nothing Then
            ' Sorting by screen position, task and line number makes rows process in the order
            ' they appear, and that order decides which row counts as last for the callback.
            cmd.CommandText = "Select m.*, b.BoQLabel From Minutes m Inner Join BoQ b On m.TaskIndex = b.BoQHexIndex " & sqlCriterion & " Order by BoqPosOnScreen, m.TaskIndex, m.Linenumber"
        Else
            cmd.CommandText = "Select m.*, b.BoQLabel From Minutes m Inner Join BoQ b On m.TaskIndex = b.BoQHexIndex Inner Join TaskReferences t On m.RowID = t.RowID " & sqlCriterion & " Order by BoqPosOnScreen, m.TaskIndex, m.Linenumber"
        End If
        If TaskPattern IsNot Nothing Then
            cmd.Parameters.AddWithValue("@TaskPattern", TaskPattern)
        End If


        ' All rows are loaded into a DataTable before any WriteRowInfo call, so the writes in the
        ' loop run against a closed command rather than an open reader.
        Dim da As New SQLiteDataAdapter(cmd)
        Dim rowsDb As New DataTable
        da.Fill(rowsDb)
        da.Dispose()
        cmd.Dispose()
        '-----
        Dim alteredDB As New Dictionary(Of String, String)
        Dim articlesGotFromDB As New Dictionary(Of String, articleGotFromDB)
        '----
        Dim pb As frmProgress = Nothing
        Dim IsInDBTransaction As Boolean = False

        ' A transaction is started only for all tasks and only when none is active. If
        ' BeginTransaction fails, the error is swallowed and the update runs without one, with no
        ' commit or rollback later.
        If AllTasks Then
            If CurrentTransaction Is Nothing OrElse CurrentTransaction.Connection Is Nothing Then
                Try
                    BeginTransaction("UpdateRows1", False)
                    IsInDBTransaction = True
                Catch
                End Try
            End If
        End If
        Try
            If Common.UsageOfAPI = CommonFunctions.LorsaTroApplication.LorsaTro Then
                If AllTasks Then
                    ' The progress form appears only in LorsaTro usage, for all tasks, above 100
                    ' rows.
                    If rowsDb.Rows.Count > 100 Then
                        pb = New frmProgress
                        pb.LabelMain.Text = My.Resources.UpdatingRows
                        pb.LabelSecond.Text = "1/" & rowsDb.Rows.Count.ToString
                        pb.ProgressBar.Maximum = rowsDb.Rows.Count
                        pb.TopMost = True
                        pb.Show()
                        Application.DoEvents()
                    End If
                End If
            End If
            Dim diviserPb As Integer = 0
            For index As Integer = 0 To rowsDb.Rows.Count - 1
                If Not IsNothing(pb) Then
                    diviserPb += 1
                    If diviserPb > 25 Then
                        pb.ProgressBar.Value = index
                        pb.LabelSecond.Text = index.ToString & "/" & rowsDb.Rows.Count.ToString
                        pb.Refresh()
                        Application.DoEvents()
                        diviserPb = 0
                    End If
                    If pb.cancelled Then
                        ErrorMessage = My.Resources.CanceledByUser
                        errNumber = 30304
                        Exit For
                    End If
                End If
                ' A fresh copy of Fields per row keeps values fetched for one row from leaking
                ' into the next.
                Dim FieldsN As New Dictionary(Of String, Object)(Fields)
                Dim row As DataRow = rowsDb.Rows(index)
                Dim currentRowIsLastRow As Boolean = If(index = rowsDb.Rows.Count - 1, True, False)
                Dim TaskIndex As String = row("TaskIndex")
                Dim LineNumber As Integer = row("LineNumber")
                Dim DatabaseSource As String = row("DatabaseSource")
                Dim DatabasePath As Integer = row("DatabasePath")
                Dim Reference As String = row("Reference")
                Dim Description As String = row("Description")
                Dim Family As String = row("Family")
                Dim Manufacturer As String = row("Manufacturer")
                Dim UserDefinedField As String = row("UserDefinedField")
                Dim Supplier As String = row("Supplier")
                Try
                    ' Rows without a source fall back to ExtraName and ExtraPath when ExtraName is
                    ' given.
                    If DatabaseSource = "" And ExtraName <> "" Then
                        DatabaseSource = ExtraName
                        DatabasePath = ExtraPath
                    End If
                    ' Path numbers outside 0..100, blank sources and ".GRP" sources are skipped
                    ' without any error.
                    If DatabasePath < 0 Or DatabasePath > 100 OrElse Trim(DatabaseSource) = "" Then Continue For
                    If CommonFunctions.CaseTrim(DatabaseSource).EndsWith(".GRP") Then Continue For
                    ' The file may be replaced by GetLatestDatabaseInDirectory. DatabaseSource is
                    ' then reset to that file's name, so the exclusion tests and the value written
                    ' back use the resolved name.
                    FileNameWithPath = API.GetDatabasePath(DatabasePath, False, False) & DatabaseSource
                    FileNameWithPath = Common.GetLatestDatabaseInDirectory(FileNameWithPath)
                    DatabaseSource = Path.GetFileName(FileNameWithPath)
                    Dim ExcludeDatabase As Boolean = False
                    If Not IsNothing(ExcludeDb) Then
                        For j = 0 To UBound(ExcludeDb)
                            If ExcludeDb(j) <> "" Then
                                If CommonFunctions.CaseTrim(Mid(ExcludeDb(j), 6, 255)) = CommonFunctions.CaseTrim(DatabaseSource) AndAlso CInt(Left(ExcludeDb(j), 2)) = DatabasePath Then
                                    ExcludeDatabase = True
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                    If Not ExcludeDatabase Then
                        ' AllowedDb acts as a whitelist checked after ExcludeDb. When it is
                        ' supplied but empty, every row is excluded.
                        If AllowedDb IsNot Nothing Then
                            ExcludeDatabase = True
                            For Each db As String In AllowedDb
                                If CommonFunctions.CaseTrim(Mid(db, 6, 255)) = CommonFunctions.CaseTrim(DatabaseSource) AndAlso CInt(Left(db, 2)) = DatabasePath Then
                                    ExcludeDatabase = False
                                    Exit For

                                End If
                            Next
                        End If
                    End If
                    If ExcludeDatabase Or DatabasePath < 0 Or DatabasePath > 100 OrElse Trim(DatabaseSource) = "" Then Continue For
                    DBIsOpened = False
                    For Each MyArticleDB In API.ArticleDatabases
                        If CommonFunctions.CaseTrim(MyArticleDB.FullPathToDb) = CommonFunctions.CaseTrim(FileNameWithPath) Then
                            DBIsOpened = True
                            Exit For
                        End If
                    Next
                    Dim DBHasBeenOpened As Boolean = False
                    If Not DBIsOpened Then
                        Try
                            MyArticleDB = API.OpenArticleDatabase(FileNameWithPath, False, False)
                            MyArticleDB.MustClose = True
                            DBHasBeenOpened = True
                        Catch ex As Exception

                            ' A missing file reports 30176 and an existing file that fails to open
                            ' reports 30175. With a callback, ContinueOnce skips the row,
                            ' ContinueAlways skips it and stops asking, and any other answer ends
                            ' the loop. Without a callback, the error is recorded and the row is
                            ' left unwritten.
                            If Not File.Exists(FileNameWithPath) Then
                                If AlwaysContinueOnErrors Then Continue For

                                If Not ContinueUpdate Is Nothing Then
                                    Select Case ContinueUpdate(row, 30176, FileNameWithPath, LineNumber, currentRowIsLastRow, IdentifyOn)
                                        Case ContinueResult.ContinueOnce
                                            Continue For
                                        Case ContinueResult.ContinueAlways
                                            AlwaysContinueOnErrors = True
                                            Continue For
                                        Case Else
                                            Exit For
                                    End Select
                                Else
                                    ' Messages are appended only while the text is under 2000
                                    ' characters; after that a single "..." marker is added once.
                                    If ErrorMessage.Length < 2000 Then
                                        ErrorMessage &= My.Resources.ErrorOnRow & Format(LineNumber, "0") & " - " & ex.Message & vbNewLine
                                    Else
                                        If Not ErrorMessage.EndsWith("...") Then
                                            ErrorMessage &= vbNewLine & "..."
                                        End If
                                    End If
                                    errNumber = 30176
                                End If
                            Else
                                If ContinueOnErrors Then Continue For

                                If Not ContinueUpdate Is Nothing Then
                                    Select Case ContinueUpdate(row, 30175, FileNameWithPath, LineNumber, currentRowIsLastRow, IdentifyOn)
                                        Case ContinueResult.ContinueOnce
                                            Continue For
                                        Case ContinueResult.ContinueAlways
                                            ContinueOnErrors = True
                                            Continue For
                                        Case Else
                                            Exit For
                                    End Select
                                Else
                                    If ErrorMessage.Length < 2000 Then
                                        ErrorMessage &= My.Resources.ErrorOnRow & Format(LineNumber, "0") & " - " & ex.Message & vbNewLine
                                    Else
                                        If Not ErrorMessage.EndsWith("...") Then
                                            ErrorMessage &= vbNewLine & "..."
                                        End If
                                    End If
                                    errNumber = 30175
                                End If
                            End If
                        End Try
                    End If
                    If DBHasBeenOpened OrElse DBIsOpened Then
                        DBHasBeenOpened = False
                        ' A column is added to the key when IdentifyOn is 0 or its bit is clear.
                        ' With only the Reference bit set, the key is the path plus description,
                        ' family, manufacturer and user field.
                        Dim IdUniqueArticle As String = FileNameWithPath
                        If IdentifyOn = 0 Or ((IdentifyOn And ColumnIdentifyOn.Reference) = 0) Then
                            IdUniqueArticle &= "|" & Reference
                        End If
                        If IdentifyOn = 0 Or ((IdentifyOn And ColumnIdentifyOn.Description) = 0) Then
                            IdUniqueArticle &= "|" & Description
                        End If
                        If IdentifyOn = 0 Or ((IdentifyOn And ColumnIdentifyOn.Family) = 0) Then
                            IdUniqueArticle &= "|" & Family
                        End If
                        If IdentifyOn = 0 Or ((IdentifyOn And ColumnIdentifyOn.Manufacturer) = 0) Then
                            IdUniqueArticle &= "|" & Manufacturer
                        End If
                        If IdentifyOn = 0 Or ((IdentifyOn And ColumnIdentifyOn.UserDefinedField) = 0) Then
                            IdUniqueArticle &= "|" & UserDefinedField
                        End If
                        Dim articleInfoStatus As ArticleDatabase.ArticleInfoStatus
                        Try

                            ' The status starts at OK and is handed to GetArticleInfo.
                            ' ManageContextualDataError then judges it, and a False result ends
                            ' the loop.
                            articleInfoStatus = ArticleDatabase.ArticleInfoStatus.OK
                            ReplaceFields(FieldsN, True)
                            ' A cached failure is rethrown, so a repeated missing article goes
                            ' through the same handling below without querying the database again.
                            ' A cached success reuses the cached dictionary instance itself.
                            If articlesGotFromDB.ContainsKey(IdUniqueArticle) Then
                                Dim articleGot As articleGotFromDB = articlesGotFromDB(IdUniqueArticle)
                                If articleGot.errorMessage = "" Then
                                    FieldsN = articleGot.fields
                                Else
                                    Throw New Exception(articleGot.errorMessage)
                                End If
                            Else
                                MyArticleDB.GetArticleInfo(Reference, Description, Family, Manufacturer, UserDefinedField, FieldsN, True, Supplier, False, IdentifyOn, -1L, If(MyArticleDB.GetTechnicalInformation().QueryForeignProgram, EstimateGVContext, Nothing), articleInfoStatus)
                                Dim articleGot As New articleGotFromDB With {.fields = FieldsN, .errorMessage = ""}
                                articlesGotFromDB.Add(IdUniqueArticle, articleGot)
                            End If
                            Dim isLast As Boolean = False
                            If index = rowsDb.Rows.Count - 1 Then
                                isLast = True
                            End If
                            If Not ManageContextualDataError(articleInfoStatus, isLast) Then Exit For
                            ' The row is written only when the fetched fields lack
                            ' EXCLUDE_UPDATE_ROWS or hold a value other than 1. Because Fields
                            ' always carries 0 by default, only a value returned by the article
                            ' can exclude the row.
                            DBHasBeenOpened = CBool(Not FieldsN.ContainsKey("EXCLUDE_UPDATE_ROWS") OrElse FieldsN.ContainsKey("EXCLUDE_UPDATE_ROWS") AndAlso FieldsN("EXCLUDE_UPDATE_ROWS") <> 1)
                        Catch ex2 As Exception
                            ' Only the first failure for a key is cached; later hits rethrow that
                            ' same message.
                            If Not articlesGotFromDB.ContainsKey(IdUniqueArticle) Then
                                Dim articleGot1 As New articleGotFromDB With {.fields = Nothing, .errorMessage = ex2.Message}
                                articlesGotFromDB.Add(IdUniqueArticle, articleGot1)
                            End If
                            ' When the article is not found, requested variable columns mapped to
                            ' CostPerUnitMT or TimePerUnit are written as 999999999.0 on the row.
                            ' This happens before the continue or abort decision below.
                            If Set999InMissingArticles Then
                                If ex2.Message = My.Resources.NoArticleWithSpecifiedID Then
                                    Dim SetVarColsTo999 As New Dictionary(Of String, Object)
                                    Dim HasData As Boolean = False
                                    For Each FNV As String In Fields.Keys
                                        If VarColsMinutes.ContainsKey(FNV) AndAlso FieldsN.ContainsKey(FNV) Then
                                            Dim HardColumn = VarColsMinutes(FNV).HardColumnName
                                            If HardColumn = "CostPerUnitMT" OrElse HardColumn = "TimePerUnit" Then
                                                SetVarColsTo999.Add(FNV, 999999999.0)
                                                HasData = True
                                            End If
                                        End If
                                    Next
                                    If HasData Then
                                        WriteRowInfo(SetVarColsTo999, TaskIndex, LineNumber, False, True, True, False, False, False, False, False)
                                    End If
                                End If
                            End If
                            If ContinueWithNoReference Then
                                Continue For
                            Else
                                If AlwaysContinueOnNoErrors Then
                                    ' The row is detached from its database by clearing
                                    ' DatabasePath and DatabaseSource.
                                    Dim FieldsToSet As New Dictionary(Of String, Object) From {
                                        {"DatabasePath", 0},
                                        {"DatabaseSource", ""}
                                    }
                                    WriteRowInfo(FieldsToSet, TaskIndex, LineNumber, False, True, True, False, False, False, False, False)
                                    Continue For
                                Else
                                    If Not ContinueUpdate Is Nothing Then
                                        Dim ContinueAnswer As ContinueResult = ContinueUpdate(row, 30168, FileNameWithPath, LineNumber, currentRowIsLastRow, IdentifyOn)
                                        ' Answers not listed fall through with DBHasBeenOpened
                                        ' False, so the row is not written and the loop goes on.
                                        Select Case ContinueAnswer
                                            Case ContinueResult.No
                                                Exit For
                                            Case ContinueResult.ContinueOnce
                                                Continue For
                                            Case ContinueResult.ContinueAlways
                                                ContinueWithNoReference = True
                                                Continue For
                                            Case ContinueResult.RemoveReference, ContinueResult.RemoveReferenceAlways
                                                Dim FieldsToSet As New Dictionary(Of String, Object) From {
                                                    {"DatabasePath", 0},
                                                    {"DatabaseSource", ""}
                                                }
                                                WriteRowInfo(FieldsToSet, TaskIndex, LineNumber, False, True, True, False, False, False, False, False)
                                                ' RemoveReference clears only this row.
                                                ' RemoveReferenceAlways also makes later not-found
                                                ' rows be cleared without asking.
                                                If ContinueAnswer = ContinueResult.RemoveReferenceAlways Then
                                                    AlwaysContinueOnNoErrors = True
                                                End If
                                                Continue For
                                        End Select
                                    Else
                                        ' Without a callback, 30168 is recorded and processing
                                        ' continues with the next row.
                                        If ErrorMessage.Length < 2000 Then
                                            ErrorMessage &= My.Resources.ErrorOnRow & Format(LineNumber, "0") & " - " & ex2.Message & vbNewLine
                                        Else
                                            If Not ErrorMessage.EndsWith("...") Then
                                                ErrorMessage &= vbNewLine & "..."
                                            End If
                                        End If
                                        errNumber = 30168
                                    End If
                                End If
                            End If
                        End Try
                        ' Before writing, LockedStatus reflects the database lock (1 or 0),
                        ' ArticleDate copies AlterDate, and the resolved path and source replace
                        ' anything in the fields.
                        If DBHasBeenOpened Then
                            If Not FieldsN.ContainsKey("LockedStatus") Then
                                FieldsN.Add("LockedStatus", Nothing)
                            End If
                            If MyArticleDB.DataBaseIsLocked Then
                                FieldsN("LockedStatus") = 1
                            Else
                                FieldsN("LockedStatus") = 0
                            End If
                            If Not FieldsN.ContainsKey("ArticleDate") Then
                                FieldsN.Add("ArticleDate", FieldsN("AlterDate"))
                            Else
                                FieldsN("ArticleDate") = FieldsN("AlterDate")
                            End If
                            If Not FieldsN.ContainsKey("DatabasePath") Then
                                FieldsN.Add("DatabasePath", DatabasePath)
                            Else
                                FieldsN("DatabasePath") = DatabasePath
                            End If
                            If Not FieldsN.ContainsKey("DatabaseSource") Then
                                FieldsN.Add("DatabaseSource", DatabaseSource)
                            Else
                                FieldsN("DatabaseSource") = DatabaseSource
                            End If
                            ReplaceFields(FieldsN, False)
                            ' The tenth WriteRowInfo argument is True on a reference's first write
                            ' or when its file changes. Reference "A" written from files X, X,
                            ' then Y gives True, False, True.
                            If Not alteredDB.ContainsKey(Reference) Then
                                alteredDB.Add(Reference, FileNameWithPath)
                                WriteRowInfo(FieldsN, TaskIndex, LineNumber, False, True, True, False, False, False, True, False)
                            Else
                                If alteredDB(Reference) <> FileNameWithPath Then
                                    alteredDB(Reference) = FileNameWithPath
                                    WriteRowInfo(FieldsN, TaskIndex, LineNumber, False, True, True, False, False, False, True, False)
                                Else
                                    WriteRowInfo(FieldsN, TaskIndex, LineNumber, False, True, True, False, False, False, False, False)
                                End If
                            End If
                            mustrecord = True
                        Else
                            'The ref could not be found in the database, let it unchanged
                        End If
                    Else
                        'The DB could not be found or opened
                    End If


                Catch ex3 As Exception
                    ' An unexpected error in a row replaces ErrorMessage instead of appending to
                    ' it, sets 30147, and the loop moves on to the next row.
                    mustrecord = True
                    errNumber = 30147
                    ErrorMessage = ex3.Message
                End Try
            Next

            ' The commit runs even when the loop ended early through cancel, a "No" answer or
            ' ManageContextualDataError. A commit failure is recorded as 30147.
            If IsInDBTransaction Then
                If Not IsNothing(pb) Then
                    pb.ProgressBar.Value = pb.ProgressBar.Maximum
                    pb.LabelSecond.Text = My.Resources.CommittingChanges
                    pb.Refresh()
                    Application.DoEvents()
                End If
                Try
                    CommitTransaction(False, False)
                Catch ex As Exception
                    mustrecord = True
                    errNumber = 30147
                    ErrorMessage = ex.Message
                End Try

            End If

        Catch ex As Exception
            ' Rollback happens only when this method started the transaction; an outer caller's
            ' transaction is left alone.
            If IsInDBTransaction Then
                RollbackTransaction(False)
            End If
            mustrecord = True
            errNumber = 30147
            ErrorMessage = ex.Message
        Finally
            If Not IsNothing(pb) Then
                pb.Dispose()
            End If
            ' CloseRequestedDatabases runs on every path, including errors.
            CloseRequestedDatabases()
        End Try
        ' The exception is raised after cleanup, and the last recorded number wins: a 30176 row
        ' followed by a 30168 row throws 30168 with both messages.
        If errNumber > 0 Then
            Throw New QDAPIException(errNumber, ErrorMessage)
        End If
    End Sub


    ''' <summary>
    ''' Static locals in an instance method persist per Estimate instance. The 1900 stamp forces a
    ''' load on the first call that finds the file, and the same dictionary instance is returned to
    ''' every caller until the next reload.
    ''' </summary>
    Public Function GetPrefixList() As Dictionary(Of String, QDVDatabaseInfo)
        Static datePrefix As New Date(1900, 1, 1)
        Static prefixDbList As New Dictionary(Of String, QDVDatabaseInfo)
        Dim path As String = MyAPI.GetUserPath
        ' A user path ending in "\common\" is redirected to the sibling "\Databases\" folder where
        ' the workbook lives.
        If path.EndsWith("\common\") Then path = path.Replace("\common\", "\Databases\")
        Dim FileName As String = path & "DatabasesPrefix.xlsx"
        ' When the file is missing, the last loaded dictionary is returned, which is empty before
        ' any load.
        If IO.File.Exists(FileName) Then
            Dim fi As New FileInfo(FileName)
            If fi.LastWriteTime > datePrefix Then
                prefixDbList = New Dictionary(Of String, QDVDatabaseInfo)
                Dim sop As IWorkbook = Factory.GetWorkbook(FileName)
                Dim sopws As IWorksheet = sop.ActiveWorksheet
                ' Reading starts at row 1, skipping the header row 0, and stops at the last used
                ' row or at "#END#" in column A. The prefix comes from column A, or column B when
                ' A is empty, uppercased. The first occurrence of a prefix wins.
                For row As Integer = 1 To sopws.UsedRange.Row + sopws.UsedRange.RowCount - 1
                    If sopws.Cells(row, 0).Text = "#END#" Then Exit For
                    Dim prefix As String = sopws.Cells(row, 0).Text.ToUpper()
                    If prefix = "" Then prefix = sopws.Cells(row, 1).Text.ToUpper()
                    If prefix <> "" And Not prefixDbList.ContainsKey(prefix) Then
                        ' Column C must hold a path number 1..100 and column G a source name. Rows
                        ' for which GetDatabaseInfo returns Nothing are skipped.
                        If IsNumeric(sopws.Cells(row, 2).Text) Then
                            Dim dbPath As Int32 = CInt(sopws.Cells(row, 2).Text)
                            If dbPath >= 1 And dbPath <= 100 Then
                                Dim dbSource As String = sopws.Cells(row, 6).Text
                                If dbSource <> "" Then
                                    Dim qdbInfo As QDVDatabaseInfo = MyAPI.GetDatabaseInfo(dbPath, dbSource)
                                    If qdbInfo IsNot Nothing Then
                                        prefixDbList.Add(prefix, qdbInfo)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next

                ' The stamp is updated only after the whole sheet has been read, so a later write
                ' to the file triggers a full reload.
                datePrefix = fi.LastWriteTime
                sop.Close()

            End If
        End If
        Return prefixDbList
    End Function

#End Region

End Class
End Namespace
