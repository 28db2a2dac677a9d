' Inserts a batch of articles into the estimate's minutes detail, one row per article, inside one
' internal transaction. InsertArticles first calls InsertArticlesBegin, which saves the caller's
' transaction mode, opens an internal transaction if needed and pre-inserts the empty rows. It
' then refreshes EstimateGVContext and calls InsertArticle for each article; InsertArticle finds
' or opens the source article database and picks between the centralized-storage path and a plain
' InsertArticleInternal call. InsertArticlesEnd restores TransactionsAreManual from
' OldTransactionsStatus, the state shared by these methods. HandleForcedFields turns override
' markers into typed values in a copied field dictionary.
Imports System.Data.SQLite
Imports LorsaTro.Data
Imports Qdv.CommonApi
Imports ChilkatDotNet4

Namespace QDAPI
Partial Public Class Estimate


    Implements IDisposable




#Region "Article Database insertions"
    ''' <summary>
    ''' Used to write an image in estimate database, returning inserted row
    ''' </summary>
    ''' <param name="ArticlesImageObject">Object to be inserted in estimate</param>
    ''' <param name="Task">Task (path) where insert information. All the image will be inserted in the same task.</param>
    ''' <param name="Row">Row where information must be inserted in estimate. Next rows will be inserted as needed.</param>
    ''' <param name="Fields">Minutes dbase fields to be imported. Must include required fields of minutes dbase.
    ''' All fields not in the fields dictionary won't be added to minutes detail dbase.
    ''' If a field is required and hasn't got a default value, it must be inserted. Supplier and CostUnitOfMeasurement are the fields
    ''' that can be imported as empty strings (see Supplier parameter).
    ''' </param>
    ''' <param name="Supplier">In an estimation different suppliers could be supported: more than one supplier could be referenced in the same estimate.
    ''' However, every article has an unique supplier: this supplier could be specified as a parameter.</param>
    ''' <remarks></remarks>
    Public Sub InsertArticles(ArticlesImageObject As QDAPI.ArticleDatabase.ArticlesImage, ByVal Task As String, ByVal Row As Integer, ByVal Fields As Dictionary(Of String, Object), ByVal Supplier As String, ByVal KeepDepth As Boolean, depth As Integer, Optional ByRef FieldsFirstRow As Dictionary(Of String, Object) = Nothing)

        ' Begin must run first: it records OldTransactionsStatus, which the rollbacks below depend
        ' on, and it creates the empty rows that each article later fills.
        InsertArticlesBegin(ArticlesImageObject, Task, Row, Fields)

        'update EstimateGVContext
        UpdateEstimateGVContext()

        ' Article i goes to row Row + i + 1, because Begin inserted the rows after Row; with Row
        ' 10 and three articles the rows are 11, 12 and 13.
        For i As Integer = 0 To ArticlesImageObject.Articles.Count - 1

            ' Each article gets its own copy, because InsertArticle can remove keys from the
            ' dictionary it receives (centralized-storage path), and the next article must start
            ' from the caller's full set.
            Dim clonedFields As New Dictionary(Of String, Object)(Fields)
            Dim ArticleToBeInserted As QDAPI.ArticleDatabase.ArticlesImage.ArticlesImg = ArticlesImageObject.Articles(i)

            ' Path must be 0 to 100; 0 means no article database lookup. On a bad value the
            ' batch is rolled back when this call opened the transaction, the mode is restored
            ' and opened databases are closed before throwing.
            If ArticleToBeInserted.Path < 0 Or ArticleToBeInserted.Path > 100 Then
                ' The rollback runs only if this call switched transactions to manual; a
                ' transaction the caller already opened is left for the caller to handle.
                If Not OldTransactionsStatus Then
                    Me.RollbackInternalTransaction()
                    RollBackInfo = ""
                End If
                InsertArticlesEnd(True)
                Throw New QDAPIException(30145, "")
            End If


            Try
                Dim Tmp As Dictionary(Of String, Object)
                Dim returnStatus As ArticleDatabase.ArticleInfoStatus = ArticleDatabase.ArticleInfoStatus.OK

                ' returnStatus is passed ByRef and receives the contextual-data outcome that
                ' ManageContextualDataError evaluates below.
                Tmp = InsertArticle(ArticleToBeInserted, Task, Row + i + 1, clonedFields, Supplier, KeepDepth, depth, Nothing, False, returnStatus)
                ' FieldsFirstRow receives what InsertArticle returned for the first article, which
                ' can be Nothing on the centralized path when no base row was written.
                If i = 0 Then FieldsFirstRow = Tmp

                'MEV Contestualizzazione campi contestuali
                Dim EndProgr As Boolean = False
                If i = ArticlesImageObject.Articles.Count - 1 Then EndProgr = True
                ' If this returns False, the loop stops and the remaining articles are not
                ' inserted; InsertArticlesEnd still runs after the loop.
                If ManageContextualDataError(returnStatus, EndProgr) Then
                Else
                    Exit For
                End If

            Catch ex As Exception
                ' Any failure inside InsertArticle is wrapped as error 30145, after the same
                ' conditional rollback and restoration of the mode.
                If Not OldTransactionsStatus Then
                    Me.RollbackInternalTransaction()
                    RollBackInfo = ""
                End If
                InsertArticlesEnd(True)
                Throw New QDAPIException(30145, ex)
            End Try


        Next

        ' Restores the caller's transaction mode and closes the requested databases, including
        ' those InsertArticle opened with MustClose set.
        InsertArticlesEnd(True)


    End Sub

    Friend Sub InsertArticlesBegin(ArticlesImageObject As QDAPI.ArticleDatabase.ArticlesImage, Task As String, Row As Integer, Fields As Dictionary(Of String, Object))
        Me.stopWatch = Stopwatch.StartNew

        ' The mode is saved before it is changed, so that InsertArticlesEnd and every rollback can
        ' put back exactly what the caller had.
        OldTransactionsStatus = Me.TransactionsAreManual

        If IsNothing(ArticlesImageObject) Then
            Throw New QDAPIException(30200, "")
        End If

        ' Pending work is committed and a new internal transaction is started, so the whole batch
        ' can be rolled back as one unit on failure.
        If Me.TransactionsAreManual = False Then
            Me.CommitAndStartInternalTransaction("InsertArticles")
            Me.TransactionsAreManual = True
        End If


        ' Fields is the caller's own dictionary and is changed here; adding Quantity and AlterDate
        ' as Nothing ensures every per-article copy contains these keys.
        If Fields.ContainsKey("Quantity") = False Then
            Fields.Add("Quantity", Nothing)
        End If

        If Fields.ContainsKey("AlterDate") = False Then
            Fields.Add("AlterDate", Nothing)
        End If


        Try
            RaiseEvent Progress(ProgressEvents.ArticleInsertRows, ArticlesImageObject.Articles.Count)
            ' All rows are inserted in one call, ArticlesImageObject.Articles.Count of them after
            ' Row in Task; an empty article list inserts zero rows.
            Me.InsertRowsIntoDetail(Task, Row, ArticlesImageObject.Articles.Count, InsertRowMode.KeepWithNextRow, Common.RowType.Normal)

        Catch ex As Exception
            ' InsertArticlesEnd is not called on this path, so the transaction mode is restored
            ' here directly, and the opened databases are not closed.
            If Not OldTransactionsStatus Then
                Me.RollbackInternalTransaction()
                RollBackInfo = ""
            End If
            Me.TransactionsAreManual = OldTransactionsStatus

            Throw New QDAPIException(30200, ex)
        End Try
    End Sub

    Friend Sub InsertArticlesEnd(AlsoCloseDbases As Boolean)

        Me.TransactionsAreManual = OldTransactionsStatus

        If AlsoCloseDbases Then
            Me.CloseRequestedDatabases()
        End If
    End Sub

    Friend Sub UpdateEstimateGVContext()
        ' Global variables from index 0 are copied into a new dictionary of name to value on each
        ' call; EstimateGVContext stays empty when none are returned.
        Dim GVs As Dictionary(Of String, GlobalVarInfo) = Me.GetGlobalVariables(0)

        EstimateGVContext = New Dictionary(Of String, Object)
        If Not IsNothing(GVs) Then
            For Each GV As KeyValuePair(Of String, GlobalVarInfo) In GVs
                EstimateGVContext.Add(GV.Key, GV.Value.Value)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the field values InsertArticleInternal produced, or Nothing when OnlyCheck is set or
    ''' the centralized path skips the base insert. When ArticlesToInsert is given, missing internal
    ''' articles are only collected there and not written.
    ''' </summary>
    Friend Function InsertArticle(CurrentArticle As ArticleDatabase.ArticlesImage.ArticlesImg, Task As String, Row As Integer, Fields As Dictionary(Of String, Object), ByVal Supplier As String, ByVal KeepDepth As Boolean, depth As Integer, Optional ArticlesToInsert As Dictionary(Of String, ArticleDatabase.ArticlesImage.ArticlesImg) = Nothing, Optional OnlyCheck As Boolean = False, Optional ByRef ReturnedStatus As ArticleDatabase.ArticleInfoStatus = ArticleDatabase.ArticleInfoStatus.OK) As Dictionary(Of String, Object)

        Dim retValues As Dictionary(Of String, Object) = Nothing

        Dim CurrentArticleDb As String = ""

        Dim CurrentADb As ArticleDatabase
        Dim AD As Object
        CurrentADb = Nothing
        ' Path 0 skips the article database lookup, so CurrentADb stays Nothing and the article is
        ' treated like one from an unknown database.
        If CurrentArticle.Path > 0 Then
            Dim Found As Boolean = False
            CurrentArticleDb = API.GetDatabasePath(CurrentArticle.Path, False, False) + CurrentArticle.DatabaseName
            For Each AD In API.ArticleDatabases
                CurrentADb = AD
                ' Compares the full paths with CaseTrim on both sides, so a database that is
                ' already open is reused instead of being opened a second time.
                If CommonFunctions.CaseTrim(CurrentADb.FullPathToDb) = CommonFunctions.CaseTrim(CurrentArticleDb) Then
                    Found = True
                    Exit For
                End If
            Next
            If Not Found Then
                Try
                    ' A newly opened database is marked MustClose so that CloseRequestedDatabases
                    ' can close it later; if opening fails, CurrentADb stays Nothing and the
                    ' insert goes on without it.
                    CurrentADb = API.OpenArticleDatabase(CurrentArticleDb, False, False)
                    CurrentADb.MustClose = True
                Catch ex As Exception
                    CurrentADb = Nothing
                End Try
            End If
        End If

        Dim doBaseInsert As Boolean = True

        If Me.DatabaseOfEstimate Then

            If CurrentADb Is Nothing OrElse CurrentADb.CentralizedStorage Then

                If Me.EditingOptions.GetFlag(clEditingOptions.FL.CentralizedStorage) Then

                    'set common InternalArticle if articleName is not ""

                    If CurrentArticle.Reference <> "" Then
                        ' Looks up an internal article with this reference in the special task
                        ' 'YYYYYYYYYYYYYYYYYYYYYYYY' for the current progress statement; the
                        ' ProgressStatement value is concatenated into the SQL.
                        Using GenericReader As New SQLiteCommand("Select LineNumber From Minutes Where ProgressStatementItBelongs = " & Me.ProgressStatement & " AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND InternalArticleName = @InternalArticleName", Me.EstimateConnection)
                        GenericReader.Parameters.AddWithValue("@InternalArticleName", CurrentArticle.Reference)
                        Dim RetSelectLines As Object = GenericReader.ExecuteScalar
                        If RetSelectLines Is Nothing OrElse IsDBNull(RetSelectLines) Then
                            ' When no such internal article exists and the target task is itself
                            ' the internal-article task, with depth below 2 or in collecting mode,
                            ' the article is handled directly in that task.
                            If Task = "YYYYYYYYYYYYYYYYYYYYYYYY" AndAlso ((depth < 2) OrElse Not ArticlesToInsert Is Nothing) Then
                                If Not ArticlesToInsert Is Nothing Then
                                    ' In collecting mode each reference is kept only once; later
                                    ' duplicates are ignored.
                                    If ArticlesToInsert.ContainsKey(CurrentArticle.Reference) Then
                                    Else
                                        ArticlesToInsert.Add(CurrentArticle.Reference, CurrentArticle)
                                    End If
                                Else
                                    If Not OnlyCheck Then

                                        Me.InsertArticleInternal(CurrentArticle, Task, Row, Fields, Supplier, KeepDepth, depth, True, False, ReturnedStatus)
                                        ' The article itself became the internal-article row, so
                                        ' no second base row is written, and retValues stays
                                        ' Nothing.
                                        doBaseInsert = False
                                        DbaseTree = Nothing
                                    End If

                                End If
                            Else
                                ' Su righe al livello dello YYYYY.... la riga deve essere prima inserita
                                GenericReader.Parameters.Clear()
                                ' Otherwise a new row is appended to the end of the
                                ' internal-article task: MAX(LineNumber)+1, or 1 when the task is
                                ' empty; with a maximum of 7, row 8 is inserted after row 7.
                                GenericReader.CommandText = "Select MAX(LineNumber) From Minutes Where ProgressStatementItBelongs = " & Me.ProgressStatement & " AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY'"
                                RetSelectLines = GenericReader.ExecuteScalar
                                Dim NewLine As Integer = 1
                                If Not RetSelectLines Is Nothing AndAlso Not IsDBNull(RetSelectLines) Then
                                    NewLine = CType(RetSelectLines, Integer) + 1
                                End If
                                Me.InsertRowsIntoDetail("YYYYYYYYYYYYYYYYYYYYYYYY", NewLine - 1, 1, Estimate.InsertRowMode.Standalone, Common.RowType.Normal)
                                Me.InsertArticleInternal(CurrentArticle, "YYYYYYYYYYYYYYYYYYYYYYYY", NewLine, Fields, Supplier, KeepDepth, 0, True, False, ReturnedStatus)
                                Me.DbaseTree = Nothing
                            End If
                        End If
                        End Using
                        ' The row in the caller's task then keeps only some columns: user-entry
                        ' columns, DatabasePath and DatabaseSource are removed from Fields unless
                        ' they are quantity-related, in the exception list or hosting-oriented.
                        If doBaseInsert And Not OnlyCheck Then
                            'Al momento si perdono eventuali colonne extra, definite dall'utente, che non sono presenti nell'articolario.
                            For Each ColDef As ColumnDefiner In VarColsMinutes.Values
                                If ColDef.AllowEntry = 1 OrElse ColDef.ColumnId = "DatabasePath" OrElse ColDef.ColumnId = "DatabaseSource" Then
                                    If Not QuantityReps.Contains(ColDef.ColumnId) Then
                                        Select Case ColDef.ColumnId
                                            Case QuantityRep, "QuantityPerUnit", "SetDepth", "IsGroupHeader", "ReferenceToInternalArticle", "QuantityInMinutes"
                                            Case Else
                                                If Not ColDef.IsHostingOriented Then
                                                    If Fields.ContainsKey(ColDef.ColumnId) Then
                                                        Fields.Remove(ColDef.ColumnId)
                                                    End If
                                                End If
                                        End Select
                                    End If
                                End If
                            Next

                            If Fields.ContainsKey("EmbeddedExcel") Then Fields.Remove("EmbeddedExcel")

                            If Fields.ContainsKey("EmbeddedWord") Then Fields.Remove("EmbeddedWord")
                            retValues = Me.InsertArticleInternal(CurrentArticle, Task, Row, Fields, Supplier, KeepDepth, depth, False, True, ReturnedStatus)
                        End If

                        ' The centralized path returns here and never reaches the plain insert
                        ' below.
                        Return retValues
                    End If

                End If

            End If

        End If

        ' All other cases write the row directly; OnlyCheck skips the write and returns Nothing.
        If Not OnlyCheck Then
            retValues = Me.InsertArticleInternal(CurrentArticle, Task, Row, Fields, Supplier, KeepDepth, depth, False, False, ReturnedStatus)
        End If


        Return retValues
    End Function


    ''' <summary>
    ''' For each key in fields, "ignore" or "[ignore]" removes the key from fieldsclone; Nothing, ""
    ''' and "[no_derogation]" leave it unchanged. Keys that are not minutes columns are skipped, and
    ''' other values are converted by the column's FieldFormat, with "[blank]" or "[zero]" giving
    ''' the empty value of that type.
    ''' </summary>
    Private Sub HandleForcedFields(fields As Dictionary(Of String, Object), fieldsclone As Dictionary(Of String, Object))
        If Not IsNothing(fields) Then
            For Each k As String In fields.Keys

                ' The removal happens only if the copy already holds the key; otherwise the value
                ' falls through to the checks below.
                If fieldsclone.ContainsKey(k) AndAlso TypeOf fields(k) Is String AndAlso (fields(k).tolower = "ignore" OrElse fields(k).tolower = "[ignore]") Then
                    fieldsclone.Remove(k)
                    Continue For
                End If

                If fields(k) Is Nothing OrElse (TypeOf fields(k) Is String AndAlso (fields(k) = "" OrElse fields(k).tolower = "[no_derogation]")) Then
                    Continue For
                End If
                If Me.VarColsMinutes.ContainsKey(k) Then
                    Dim coldefinderFND As ColumnDefiner = Me.VarColsMinutes(k)
                    Select Case coldefinderFND.FieldFormat
                        Case FieldFormat.STRING
                            If Not fieldsclone.ContainsKey(k) Then fieldsclone.Add(k, Nothing)
                            If TypeOf fields(k) Is String AndAlso (fields(k).tolower = "[blank]" OrElse fields(k).tolower = "[zero]") Then
                                fieldsclone(k) = ""
                            Else
                                ' Kind ID columns and list-box columns (ListBox of 2 or more) are
                                ' stored in upper case; other string columns are stored as given.
                                Select Case coldefinderFND.HardColumnName
                                    Case "MaterialKindID", "TimeKindID", "PlannerKindID"
                                        fieldsclone(k) = fields(k).ToString().ToUpper()
                                    Case Else
                                        If coldefinderFND.ListBox >= 2 Then
                                            fieldsclone(k) = fields(k).ToString().ToUpper()
                                        Else
                                            fieldsclone(k) = fields(k).ToString()
                                        End If
                                End Select

                            End If
                        Case FieldFormat.FLOAT
                            If TypeOf fields(k) Is String AndAlso (fields(k).tolower = "[blank]" OrElse fields(k).tolower = "[zero]") Then
                                If Not fieldsclone.ContainsKey(k) Then fieldsclone.Add(k, Nothing)
                                fieldsclone(k) = 0
                            ElseIf IsNumeric(fields(k)) Then
                                If Not fieldsclone.ContainsKey(k) Then fieldsclone.Add(k, Nothing)
                                fieldsclone(k) = CDbl(fields(k))
                            End If

                        Case FieldFormat.INTEGER
                            If TypeOf fields(k) Is String AndAlso (fields(k).tolower = "[blank]" OrElse fields(k).tolower = "[zero]") Then
                                If Not fieldsclone.ContainsKey(k) Then fieldsclone.Add(k, Nothing)
                                fieldsclone(k) = CInt(0)
                            ElseIf IsNumeric(fields(k)) Then
                                If Not fieldsclone.ContainsKey(k) Then fieldsclone.Add(k, Nothing)
                                ' CInt rounds half to even, so "2.5" becomes 2 and "3.5" becomes
                                ' 4.
                                fieldsclone(k) = CInt(fields(k))
                            End If
                        Case FieldFormat.DATETIME

                            If TypeOf fields(k) Is String AndAlso (fields(k).tolower = "[blank]" OrElse fields(k).tolower = "[zero]") Then
                                If Not fieldsclone.ContainsKey(k) Then fieldsclone.Add(k, Nothing)
                                ' OLE Automation date 1 is used as the blank date.
                                fieldsclone(k) = Date.FromOADate(1)
                            Else
                                If IsNumeric(fields(k)) Then
                                    Try
                                        ' A numeric value is read as an OLE Automation date;
                                        ' out-of-range values throw, and the error is swallowed,
                                        ' leaving the copy unchanged.
                                        Dim value As Date = Date.FromOADate(fields(k))
                                        If Not fieldsclone.ContainsKey(k) Then fieldsclone.Add(k, Nothing)
                                        fieldsclone(k) = value
                                    Catch ex As Exception

                                    End Try
                                Else
                                    ' string
                                    Try
                                        ' Text is parsed using the current culture; text that
                                        ' cannot be parsed is ignored and the copy keeps its
                                        ' previous value.
                                        Dim value As Date = Date.Parse(fields(k).ToString())
                                        If Not fieldsclone.ContainsKey(k) Then fieldsclone.Add(k, Nothing)
                                        fieldsclone(k) = value
                                    Catch ex As Exception
                                    End Try

                                End If


                            End If

                    End Select
                End If
            Next
        End If
    End Sub
#End Region


End Class
End Namespace
