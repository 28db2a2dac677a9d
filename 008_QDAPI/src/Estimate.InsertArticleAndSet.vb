' Inserts articles and sets taken from article and set databases into rows of the estimate's
' Minutes table, and also lists the estimate's column definitions, closes databases that were
' opened on demand, and checks the recalculation flags. InsertArticleInternal and InsertSet follow
' the same path: find the database in the API's open list or open it and mark it MustClose, fill a
' copy of the field dictionary from the database, apply forced fields and source information, then
' write the row through WriteRowInfo. Databases opened this way stay open until
' CloseRequestedDatabases or CloseRequestedSetDatabases is called. Both methods set mustrecord and
' rely on VarColsMinutes, EstimateConnection and the current progress statement.
Imports System.IO
Imports QDAPI.CommonFunctions
Imports System.Data.SQLite
Imports DocumentFormat.OpenXml.Math
Imports System.Runtime.CompilerServices.MethodImplAttribute
Imports QDAPI
Imports System.Drawing
Imports SpreadsheetGear
Imports LorsaTro.Common
Imports System.Security
Imports System.Windows.Forms
Imports System.Net.Mail
Imports Qdv.CommonApi
Imports DocumentFormat.OpenXml.Office.CustomUI
Imports LorsaTro.Controls

Namespace QDAPI
Partial Public Class Estimate
    Implements System.IDisposable

    'variables utilisées dans GetVariableOrFormulaContent, GeCurrentWBSVariableContext
    'appelé lors de insertsets
    'colonnes 'volatiles'
    'Indicateurs de recalcul des lignes

    Private Function InsertArticleInternal( _
         ByVal CurrentArticle As ArticleDatabase.ArticlesImage.ArticlesImg,
         ByVal Task As String,
         ByVal Row As Integer,
         ByVal Fields As Dictionary(Of String, Object),
         Supplier As String,
    KeepDepth As Boolean,
    depth As Integer,
    ByVal StoreName As Boolean,
    ByVal StoreReference As Boolean,
    ByRef ReturnedStatus As ArticleDatabase.ArticleInfoStatus
) As Dictionary(Of String, Object)

        ' Reset first so the caller sees OK unless GetArticleInfo reports another status.
        ReturnedStatus = ArticleDatabase.ArticleInfoStatus.OK

        Dim Out As Dictionary(Of String, Object)
        ' Works on a copy so the caller's Fields is not changed; the price loop further down
        ' enumerates Fields while assigning into NewFields, which is only possible because they
        ' are separate dictionaries.
        Dim NewFields As New Dictionary(Of String, Object)(Fields)
        ' IMPORTED_REFERENCE is added only when the estimate defines that column, so the
        ' forced-reference step below never creates a column that does not exist.
        If VarColsMinutes.ContainsKey("IMPORTED_REFERENCE") AndAlso Not NewFields.ContainsKey("IMPORTED_REFERENCE") Then NewFields.Add("IMPORTED_REFERENCE", Nothing)
        ' These control keys are guaranteed present, holding Nothing unless the caller supplied
        ' them, so HandleForcedFields and the forced-value checks below can read them.
        If Not NewFields.ContainsKey("SET_IMAGE") Then NewFields.Add("SET_IMAGE", Nothing)

        If Not NewFields.ContainsKey("FORCED_DATABASE_PATH") Then NewFields.Add("FORCED_DATABASE_PATH", Nothing)
        If Not NewFields.ContainsKey("FORCED_DATABASE_SOURCE") Then NewFields.Add("FORCED_DATABASE_SOURCE", Nothing)
        If Not NewFields.ContainsKey("FORCED_REFERENCE") Then NewFields.Add("FORCED_REFERENCE", Nothing)
        If Not NewFields.ContainsKey("FORCED_ROWTYPE") Then NewFields.Add("FORCED_ROWTYPE", Nothing)

        Dim ThePathToOpen As String = ""
        Dim MyDb As ArticleDatabase = Nothing
        Dim ErrorNumber As Integer = 0
        Dim InternalError As Exception = Nothing

        ' Valid path indexes are 0 to 100. An out-of-range value records error 30072, which skips
        ' all database access; the row is still written and the error is thrown only at the end.
        If (CurrentArticle.Path < 0) Or (CurrentArticle.Path > 100) Then ErrorNumber = 30072

        ' Path 0 means the article has no source database, so no lookup is made.
        If (CurrentArticle.Path > 0) And (ErrorNumber = 0) Then
            Dim found As Boolean = False
            ' The full file name is the folder returned for the path index followed by the
            ' database name.
            ThePathToOpen = API.GetDatabasePath(CurrentArticle.Path, False, False) & CurrentArticle.DatabaseName

            ' Reuses an article database that is already open, comparing both paths through
            ' CaseTrim so that differences in case or surrounding spaces do not cause a second
            ' open.
            For Each MyDb In API.ArticleDatabases
                If CaseTrim(MyDb.FullPathToDb) = CaseTrim(ThePathToOpen) Then
                    found = True
                    Exit For
                End If
            Next

            If Not found Then
                RaiseEvent Progress(ProgressEvents.ArticleOpenDbase, ThePathToOpen)
                Try
                    MyDb = API.OpenArticleDatabase(ThePathToOpen, False, False)
                    ' MustClose marks the database as opened here, so CloseRequestedDatabases will
                    ' close it later.
                    MyDb.MustClose = True
                Catch exth As Exception
                    MyDb = Nothing
                    ErrorNumber = 30194
                    InternalError = exth
                End Try
            End If

        End If

        With CurrentArticle
            ' Identity fields come from the image before the lookup, so they reach the row even
            ' when the database read fails.
            NewFields("Reference") = .Reference
            NewFields("Description") = .Description
            NewFields("Family") = .Family
            NewFields("Manufacturer") = .Manufacturer
            NewFields("UserDefinedField") = .UserDefinedField


            ' The lookup runs only when a database was resolved without error, so MyDb is not
            ' Nothing here.
            If (.Path > 0) And (ErrorNumber = 0) Then
                RaiseEvent Progress(ProgressEvents.ArticleGetInfo, .Reference & " / " & .Description)

                Try
                    'on verifera plus tard si la ligne existe pré-créée
                    If .RowID = -1 Then
                        MyDb.GetArticleInfo(.Reference, .Description, .Family, .Manufacturer, .UserDefinedField, NewFields, True, Supplier, False, 0, -1,
                                            If(MyDb.GetTechnicalInformation.QueryForeignProgram, EstimateGVContext, Nothing), ReturnedStatus)
                    Else
                        MyDb.GetArticleInfo(.RowID, NewFields, True, Supplier, False,
                                            If(MyDb.GetTechnicalInformation.QueryForeignProgram, EstimateGVContext, Nothing), ReturnedStatus)
                    End If
                Catch ex As QDAPIException
                    ErrorNumber = ex.ErrorNumber
                    InternalError = ex
                Catch exth As Exception
                    ErrorNumber = 30145
                    InternalError = exth
                End Try

            End If

            ' Dictionary.Add requires that the caller's Fields did not already contain
            ' ReferenceToInternalArticle or InternalArticleName.
            If .Reference <> "" Then
                'je rajoute le Bool StoreReference dans l'appel pour 
                'que le GetArticle ne le mette à jour que si on le lui demande
                'dans le cas où on ne trouvait pas d'article, ca nous génerait souvent de savoir s'il vient d'une action d'import ou plus tard
                '(ce ne sont pas des cas similaires)On force donc la prise en compte de ces variables saisies en construction
                If StoreReference Then NewFields.Add("ReferenceToInternalArticle", .Reference)
                'aussi avec InternalArticleName
                If StoreName Then NewFields.Add("InternalArticleName", .Reference)
            End If

            'on va mettre un montant egal à 999 999 999 pour tous les prix si on a rien trouvé
            If (ErrorNumber > 0) AndAlso Insert999999999WhenMissing Then
                ' Only columns the caller asked for, meaning keys of Fields, are touched, and only
                ' when their hard column is CostPerUnitMT or TimePerUnit. For example, a requested
                ' column mapped to TimePerUnit becomes 999999999.0, while one mapped to any other
                ' hard column keeps the value it already has.
                For Each s As String In Fields.Keys
                    If VarColsMinutes.ContainsKey(s) AndAlso NewFields.ContainsKey(s) Then
                        Dim HardColumnName As String = VarColsMinutes(s).HardColumnName
                        If HardColumnName = "CostPerUnitMT" OrElse HardColumnName = "TimePerUnit" Then
                            NewFields(s) = 999999999.0
                        End If
                    End If
                Next s
            End If

            RaiseEvent Progress(ProgressEvents.ArticleWriteInEstimate, .Reference & " / " & .Description)

            ' With KeepDepth the image's own SetDepth is shifted by depth - 2. For example,
            ' SetDepth 2 inserted at depth 3 gives 3, and at depth 2 it stays 2. Nested rows take
            ' the quantity as QuantityPerUnit.
            If KeepDepth Then
                NewFields("QuantityPerUnit") = .Quantity
                'Selon le cas (UpdateArticlesFromBase, CONTROLARTICLESANDSETS) SetDepth est renseigné ou pas
                NewFields.Add("SetDepth", .SetDepth + (depth - 2))
            ElseIf depth > 1 Then
                NewFields("QuantityPerUnit") = .Quantity
                NewFields.Add("SetDepth", depth)
            Else
                'depth=1 et not KeepDepth
                If (Task = "YYYYYYYYYYYYYYYYYYYYYYYY") AndAlso StoreName Then
                    NewFields("Quantity") = 1
                Else
                    NewFields("Quantity") = .Quantity
                End If
                ' depth is tested again because this branch also receives depth values below 1,
                ' which get no SetDepth entry.
                If depth = 1 Then NewFields.Add("SetDepth", 1)

            End If

        End With

        ' Forced values from the image are applied after the database lookup, so they override
        ' what the database returned.
        HandleForcedFields(CurrentArticle.Fields, NewFields)

        ' ArticleDate copies AlterDate only after a successful lookup; this step expects AlterDate
        ' to be present, either from the caller or from GetArticleInfo.
        If ErrorNumber = 0 Then
            If Not NewFields.ContainsKey("ArticleDate") Then NewFields.Add("ArticleDate", Nothing)
            NewFields("ArticleDate") = NewFields("AlterDate")
        End If
        If Not NewFields.ContainsKey("DatabasePath") Then NewFields.Add("DatabasePath", Nothing)
        If Not NewFields.ContainsKey("DatabaseSource") Then NewFields.Add("DatabaseSource", Nothing)


        ' Source path and name are recorded even after a failure so the row still shows where it
        ' came from. LockedStatus is read only on success, because MyDb can be Nothing otherwise.
        If CurrentArticle.Path > 0 Then
            NewFields("DatabasePath") = CurrentArticle.Path
            NewFields("DatabaseSource") = CurrentArticle.DatabaseName
            If ErrorNumber = 0 Then
                If Not NewFields.ContainsKey("LockedStatus") Then NewFields.Add("LockedStatus", Nothing)
                If MyDb.DataBaseIsLocked Then
                    NewFields("LockedStatus") = 1
                Else
                    NewFields("LockedStatus") = 0
                End If
            End If
        End If

        ' A non-empty forced source replaces both DatabaseSource and DatabasePath, overriding the
        ' values set just above.
        If NewFields.ContainsKey("FORCED_DATABASE_SOURCE") AndAlso NewFields("FORCED_DATABASE_SOURCE") <> "" Then
            If NewFields.ContainsKey("DatabaseSource") Then NewFields("DatabaseSource") = NewFields("FORCED_DATABASE_SOURCE")
            If NewFields.ContainsKey("DatabasePath") Then NewFields("DatabasePath") = NewFields("FORCED_DATABASE_PATH")
        End If
        ' A non-empty forced reference replaces both the visible reference and the imported
        ' reference.
        If NewFields.ContainsKey("FORCED_REFERENCE") AndAlso NewFields("FORCED_REFERENCE") <> "" Then
            If NewFields.ContainsKey("Reference") Then NewFields("Reference") = NewFields("FORCED_REFERENCE")
            If NewFields.ContainsKey("IMPORTED_REFERENCE") Then NewFields("IMPORTED_REFERENCE") = NewFields("FORCED_REFERENCE")
        End If
        ' A set image carried in the control key is copied into the SetImage column; only in that
        ' case can a nonzero forced row type be applied.
        If NewFields.ContainsKey("SET_IMAGE") AndAlso NewFields("SET_IMAGE") IsNot Nothing Then
            If Not NewFields.ContainsKey("SetImage") Then NewFields.Add("SetImage", Nothing)
            NewFields("SetImage") = NewFields("SET_IMAGE")

            If NewFields.ContainsKey("FORCED_ROWTYPE") AndAlso NewFields("FORCED_ROWTYPE") <> 0 Then
                ' The row type is updated directly in Minutes for this progress statement, task
                ' and line. The task is bound as a parameter, while the progress statement and row
                ' are concatenated as numbers.
                Dim UpdateRow1 As New SQLiteCommand("Update Minutes Set RowType = @RowType Where ProgressStatementItBelongs = " & ProgressStatement & " AND Taskindex = @Task AND LineNumber = " & Row, EstimateConnection)
                UpdateRow1.Parameters.AddWithValue("@RowType", NewFields("FORCED_ROWTYPE"))
                UpdateRow1.Parameters.AddWithValue("@Task", Task)
                UpdateRow1.ExecuteNonQuery()
                UpdateRow1.Dispose()
            End If
        End If

        ReplaceFields(NewFields, False)

        'une ligne n'a pas pu être lue
        If (CurrentArticle.Path = 0) Or (ErrorNumber > 0) Then
            RemoveEmptyFields(NewFields)
        End If

        Out = NewFields
        ' The row is written before any deferred error is thrown, so a failed lookup still leaves
        ' a row holding the identity fields and any 999999999 markers.
        WriteRowInfo(NewFields, Task, Row, False, True, False, False, False, False, False, True)
        ' Embedded documents that came back from the database are written once with the row, then
        ' cleared by a second write when the image says not to import them.
        If ((Not CurrentArticle.ImportEmbeddedExcel) And NewFields.ContainsKey("EmbeddedExcel") AndAlso Not (NewFields("EmbeddedExcel") Is Nothing)) Or
                ((Not CurrentArticle.ImportEmbeddedWord) And NewFields.ContainsKey("EmbeddedWord") AndAlso Not (NewFields("EmbeddedWord") Is Nothing)) Then
            Dim Remove As New Dictionary(Of String, Object)
            If Not CurrentArticle.ImportEmbeddedExcel Then Remove.Add("EmbeddedExcel", Nothing)
            If Not CurrentArticle.ImportEmbeddedWord Then Remove.Add("EmbeddedWord", Nothing)
            WriteRowInfo(Remove, Task, Row, False, False, False, False, False, False, False, True)
        End If

        ' Formatting is applied only when at least one attribute is set; a Color of 0 counts as no
        ' colour.
        If CurrentArticle.Bold = 1 Or CurrentArticle.Italic = 1 Or CurrentArticle.Underline = 1 Or CurrentArticle.Strikeout = 1 Or CurrentArticle.Color <> 0 Then
            SetAttributesOnRow(Task, Row, Row, CurrentArticle.Bold, CurrentArticle.Italic, CurrentArticle.Underline, CurrentArticle.Strikeout, CurrentArticle.Color)
        End If

        mustrecord = True

        ' Deferred errors are raised here with the original exception as inner error when there is
        ' one, after the row and its formatting are already written.
        If ErrorNumber > 0 Then
            If InternalError IsNot Nothing Then
                Throw New QDAPIException(ErrorNumber, InternalError)
            Else
                Throw New QDAPIException(ErrorNumber, "")
            End If
        End If

        CurrentArticle = Nothing
        Return Out

    End Function

    ''' <summary>
    ''' Inserts a set header row from a set database. Row is ByRef and advances by one for each row
    ''' inserted, including an optional blank separator. The field dictionary is returned only when
    ''' ShowHeaderRow is set; otherwise the result is Nothing. A Nothing SetImage also returns
    ''' Nothing and does nothing else.
    ''' </summary>
    Friend Function InsertSet(ByVal SetImage As ArticleDatabase.ArticlesImage.ArticlesImg _
                           , ByVal Task As String _
                           , ByRef Row As Integer _
                           , ByVal Fields As Dictionary(Of String, Object) _
                           , ByVal mainlevel As Boolean _
                           , ByRef QtyIsForced As Boolean _
                           , ByRef KeepDepth As Boolean _
                           , ByVal depth As Integer _
                           , ByRef wbookset As IWorkbookSet _
                           , ByVal TransferIn As Dictionary(Of String, Object) _
                           , ByVal TransferOut As Dictionary(Of String, Object) _
                           , ByVal ShowHeaderRow As Boolean _
                           , ByVal StoreName As Boolean _
                           , ByVal StoreReference As Boolean _
                           , ByVal InsertBlankRow As Boolean _
                           , ByRef BlankRowInserted As Boolean _
                           , ByVal ForUpdateSets As Boolean) As Dictionary(Of String, Object)


        ' Static locals keep their values between calls on the same Estimate. currentLevels holds
        ' the depth of the last main-level call, so nested calls can work out their relative
        ' depth, and HighestSetLevels holds the main set database's HideLevels.
        Static currentLevels As Integer = 1
        Static HighestSetLevels As Integer = 0
        Dim out As Dictionary(Of String, Object) = Nothing

        If mainlevel Then currentLevels = depth
        If Not IsNothing(SetImage) Then
            ' When transactions are not already manual, the pending work is committed, an internal
            ' transaction is started and the flag is set, so nested InsertSet calls skip this
            ' step. The previous flag is restored on every exit.
            Dim OldTransactionsManual As Boolean = TransactionsAreManual
            If Not TransactionsAreManual Then
                CommitAndStartInternalTransaction("InsertSet")
                TransactionsAreManual = True
            End If

            Dim ThePathToOpen As String = ""
            Dim foundSetDatabase As Boolean = False
            Dim setdb As GroupDatabase = Nothing

            ' These keys are added to the caller's Fields dictionary itself, not only to the copy
            ' made below.
            If Not Fields.ContainsKey("Quantity") Then Fields.Add("Quantity", Nothing)
            If Not Fields.ContainsKey("AlterDate") Then Fields.Add("AlterDate", Nothing)


            Dim NewFields As New Dictionary(Of String, Object)(Fields)

            ' Unlike articles, a set must name a database, so path 0 is rejected with 30200. The
            ' flag is restored here because this throw happens outside the Try.
            If (SetImage.Path < 1) Or (SetImage.Path > 100) Then
                TransactionsAreManual = OldTransactionsManual
                Throw (New QDAPIException(30200))
            End If

            Try

                foundSetDatabase = False
                ThePathToOpen = API.GetDatabasePath(SetImage.Path, False, False) & SetImage.DatabaseName
                ' Reuses an open set database in the same way as articles, marking a newly opened
                ' one MustClose for CloseRequestedSetDatabases.
                For Each setdb In API.GroupDatabases
                    If CaseTrim(setdb.FullPathToDb) = CaseTrim(ThePathToOpen) Then
                        foundSetDatabase = True
                        Exit For
                    End If
                Next

                If Not foundSetDatabase Then
                    setdb = API.OpenGroupDatabase(ThePathToOpen, False)
                    setdb.MustClose = True
                End If

                If setdb Is Nothing Then
                    Throw (New QDAPIException(30200))
                End If

                With SetImage
                    ' GetGroupInfo fills NewFields and returns the row type used for the header
                    ' row. When Task equals the fixed literal at depth 1 it receives quantity 1;
                    ' otherwise it receives the image quantity.
                    Dim theRow As Common.RowType = setdb.GetGroupInfo(.Reference, .Description, .Family, .Manufacturer, .UserDefinedField, .InputFields, TransferIn, TransferOut, NewFields, False, 0, mainlevel, KeepDepth, wbookset, Me, False, If(Task = "YYYYYYYYYYYYYYYYYYYYYYYY" And depth = 1, 1, .Quantity), ForUpdateSets)

                    If mainlevel Then HighestSetLevels = setdb.HideLevels
                    ' A set is collapsed either always, by display option, or when the database
                    ' defines HideLevels and the relative depth reaches HideLevels - 1. For
                    ' example, with main depth 1 and HideLevels 3, depth 2 gives 2 >= 2 and
                    ' collapses, while depth 1 gives 1 and stays open.
                    If (DisplayOptions.GetFlag(clDisplayOptions.FL.ImportSetsCollapsed)) OrElse (DisplayOptions.GetFlag(clDisplayOptions.FL.TakeCollapsedFromDatabase) AndAlso (HighestSetLevels > 0) AndAlso (depth - (currentLevels - 1)) >= (HighestSetLevels - 1)) Then
                        NewFields.Add("SetVisibility", 1)
                    End If

                    'la ligne parente visible de  clCOngest est une ligne normale
                    If (Task = "YYYYYYYYYYYYYYYYYYYYYYYY") And depth = 1 Then
                        NewFields("Quantity") = 1
                        NewFields("SetDepth") = depth
                    Else
                        ' At main level a Quantity present in NewFields replaces the image
                        ' quantity and is removed, so it is put back below under the key that fits
                        ' the depth.
                        If mainlevel And NewFields.ContainsKey("Quantity") Then
                            .Quantity = NewFields("Quantity")
                            NewFields.Remove("Quantity")
                        End If

                        ' A top-level set gets Quantity; a nested set gets QuantityPerUnit, which
                        ' is relative to its parent.
                        If depth = 1 Then
                            NewFields("Quantity") = .Quantity
                        Else
                            NewFields("QuantityPerUnit") = .Quantity
                        End If

                        NewFields("SetDepth") = depth
                        QtyIsForced = False
                    End If

                    HandleForcedFields(.Fields, NewFields)

                    If Not NewFields.ContainsKey("ArticleDate") Then NewFields.Add("ArticleDate", Nothing)
                    NewFields("ArticleDate") = NewFields("AlterDate")

                    If Not NewFields.ContainsKey("DatabasePath") Then NewFields.Add("DatabasePath", Nothing)
                    If Not NewFields.ContainsKey("DatabaseSource") Then NewFields.Add("DatabaseSource", Nothing)

                    NewFields("DatabasePath") = .Path
                    NewFields("DatabaseSource") = .DatabaseName

                    If Not NewFields.ContainsKey("LockedStatus") Then NewFields.Add("LockedStatus", Nothing)
                    If setdb.DataBaseIsLocked Then
                        NewFields("LockedStatus") = 1
                    Else
                        NewFields("LockedStatus") = 0
                    End If

                    ' The image is updated with the database values, so the header reference and
                    ' the stored names written below match the database.
                    If NewFields.ContainsKey("Description") Then .Description = NewFields("Description")
                    If NewFields.ContainsKey("Manufacturer") Then .Manufacturer = NewFields("Manufacturer")
                    If NewFields.ContainsKey("Family") Then .Family = NewFields("Family")
                    If NewFields.ContainsKey("UserDefinedField") Then .UserDefinedField = NewFields("UserDefinedField")
                    If NewFields.ContainsKey("Reference") Then .Reference = NewFields("Reference")

                    ReplaceFields(NewFields, False)

                    BlankRowInserted = False
                    ' The separator is considered only for a main-level set at depth 1 when
                    ' requested. If the target row already belongs to a set (SetDepth > 0), a
                    ' normal standalone row is inserted first and Row moves past it, so the new
                    ' set does not join the existing one.
                    If mainlevel And (depth = 1) And InsertBlankRow Then
                        Dim RowMustBeInserted As Boolean = False
                        If Row > 0 Then
                            Dim ExistingRow As New SQLiteCommand("Select SetDepth From Minutes Where ProgressStatementItBelongs = " & ProgressStatement & " AND TaskIndex = @Task AND LineNumber = " & Row, EstimateConnection)
                            ExistingRow.Parameters.AddWithValue("@Task", Task)
                            Dim SetDepthOnRow As Object = ExistingRow.ExecuteScalar()
                            If (SetDepthOnRow IsNot Nothing) AndAlso (Not IsDBNull(SetDepthOnRow)) AndAlso (CInt(SetDepthOnRow) > 0) Then RowMustBeInserted = True
                            ExistingRow.Dispose()

                            If RowMustBeInserted Then
                                InsertRowsIntoDetail(Task, Row, 1, InsertRowMode.Standalone, Common.RowType.Normal)
                                Row += 1
                                BlankRowInserted = True
                            End If
                        End If
                    End If

                    ' The header row is inserted with KeepWithNextRow using the row type from
                    ' GetGroupInfo; Row is then advanced and the header fields are written at the
                    ' new position.
                    If ShowHeaderRow Then
                        'on garde le nom des sets
                        InsertRowsIntoDetail(Task, Row, 1, InsertRowMode.KeepWithNextRow, theRow)
                        Row += 1

                        ' An embedded Word document is written to a temporary file and merged with
                        ' the first workbook of wbookset. A non-empty result file replaces the
                        ' bytes; otherwise the original document is kept.
                        If NewFields.ContainsKey("EmbeddedWord") Then
                            Dim bytes() As Byte = NewFields("EmbeddedWord")
                            If bytes IsNot Nothing Then
                                Dim TempQDVdocx As String = MyAPI.GetQdvTempFileName("docx", "QDVtemp_", False)
                                MyAPI.MyBlobManager.ByteArrayToFile(bytes, TempQDVdocx)

                                If wbookset IsNot Nothing AndAlso wbookset.Workbooks.Count > 0 Then
                                    GemBoxForSets.MyAPI = MyAPI

                                    Dim oForEachDocument As Object = GemBoxForSets.MergeSetDocument(TempQDVdocx, wbookset.Workbooks.Item(0))
                                    If oForEachDocument <> "" Then
                                        'updates the newfields content
                                        bytes = MyAPI.MyBlobManager.FileToByteArray(oForEachDocument)
                                        NewFields("EmbeddedWord") = bytes
                                    End If

                                End If
                            End If
                        End If

                        ' Requires that NewFields has no IMPORTED_REFERENCE yet, because Add is
                        ' used.
                        If NewFields.ContainsKey("Reference") AndAlso VarColsMinutes.ContainsKey("IMPORTED_REFERENCE") Then NewFields.Add("IMPORTED_REFERENCE", NewFields("Reference"))

                        If .Reference <> "" Then
                            If StoreReference Then NewFields.Add("ReferenceToInternalArticle", .Reference)
                            If StoreName Then NewFields.Add("InternalArticleName", .Reference)
                        End If

                        ' out is assigned only here, which is why the method returns Nothing when
                        ' no header row is shown.
                        out = NewFields
                        WriteRowInfo(NewFields, Task, Row, False, True, False, False, False, False, False, True)
                        If ((Not .ImportEmbeddedExcel) And NewFields.ContainsKey("EmbeddedExcel") AndAlso Not (NewFields("EmbeddedExcel") Is Nothing)) Or
                            ((Not .ImportEmbeddedWord) And NewFields.ContainsKey("EmbeddedWord") AndAlso Not (NewFields("EmbeddedWord") Is Nothing)) Then
                            Dim Remove As New Dictionary(Of String, Object)
                            If Not .ImportEmbeddedExcel Then Remove.Add("EmbeddedExcel", Nothing)
                            If Not .ImportEmbeddedWord Then Remove.Add("EmbeddedWord", Nothing)
                            WriteRowInfo(Remove, Task, Row, False, False, False, False, False, False, False, False)
                        End If

                        If .Bold = 1 Or .Italic = 1 Or .Underline = 1 Or .Strikeout = 1 Or .Color <> 0 Then
                            SetAttributesOnRow(Task, Row, Row, .Bold, .Italic, .Underline, .Strikeout, .Color)
                        End If

                        ' Set titles are made bold unless the option disables it. The other
                        ' attributes are passed as -1 and the colour as ColorMarking.DontChange.
                        If Not DoNotBoldFaceTitlesOfSets Then SetAttributesOnRow(Task, Row, Row, 1, -1, -1, -1, ColorMarking.DontChange)

                        mustrecord = True

                    End If

                End With

            Finally
                ' Runs on success and on every exception after the Try starts, so the caller's
                ' transaction mode is never left changed.
                TransactionsAreManual = OldTransactionsManual
                mustrecord = True
            End Try

        End If
        Return out
    End Function

    ''' <summary>
    ''' Builds the empty field set for set rows: article columns that do not belong to a named set
    ''' of fields, plus the SetImage key.
    ''' </summary>
    Friend Function GetAllSetsFields() As Dictionary(Of String, Object)
        Dim NewFields As New Dictionary(Of String, Object)
        For Each VCM As ColumnDefiner In VarColsMinutes.Values
            If (VCM.ForArticles) And (VCM.SetOfFields = "") Then
                NewFields.Add(VCM.ColumnId, Nothing)
            End If
        Next
        If Not NewFields.ContainsKey("SetImage") Then NewFields.Add("SetImage", Nothing)
        Return NewFields
    End Function

    ''' <summary>
    ''' Each value is Nothing, so callers can use the keys as a request list for every article
    ''' column.
    ''' </summary>
    Public Function GetAllArticleFields() As Dictionary(Of String, Object)
        Dim NewFields As New Dictionary(Of String, Object)
        For Each VCM As ColumnDefiner In VarColsMinutes.Values
            If (VCM.ForArticles) Then
                NewFields.Add(VCM.ColumnId, Nothing)
            End If
        Next
        Return NewFields
    End Function

    ''' <summary>
    ''' SortedList orders the column identifiers by key, whatever order VarColsMinutes uses.
    ''' </summary>
    Public Function GetAllMinutesFields() As SortedList
        Dim Out As New SortedList
        For Each k As String In VarColsMinutes.Keys
            Out.Add(k, Nothing)
        Next
        Return Out
    End Function

    ''' <summary>
    ''' Keeps the enumeration order of VarColsMinutes.
    ''' </summary>
    Public Function GetAllMinutesFieldsMnemonics() As List(Of String)
        Dim Out As New List(Of String)
        For Each k As String In VarColsMinutes.Keys
            Out.Add(k)
        Next
        Return Out
    End Function

    ''' <summary>
    ''' Returns the definition objects themselves, not copies, in VarColsMinutes order.
    ''' </summary>
    Public Function GetAllMinutesFieldsDefinition() As List(Of ColumnDefiner)
        Dim Out As New List(Of ColumnDefiner)
        For Each V As ColumnDefiner In VarColsMinutes.Values
            Out.Add(V)
        Next
        Return Out
    End Function

    ''' <summary>
    ''' Closes only the article databases flagged MustClose, meaning those opened on demand by
    ''' insertion; databases that were already open stay open.
    ''' </summary>
    Friend Sub CloseRequestedDatabases()
        Dim MyDb As ArticleDatabase
        For Each MyDb In API.ArticleDatabases
            If MyDb.MustClose Then
                MyDb.Close()
                MyDb = Nothing
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same rule for set databases, closed through CloseGroupDatabase(True).
    ''' </summary>
    Friend Sub CloseRequestedSetDatabases()
        Dim MyDb As GroupDatabase
        For Each MyDb In API.GroupDatabases
            If MyDb.MustClose Then
                MyDb.CloseGroupDatabase(True)
                MyDb = Nothing
            End If
        Next
    End Sub

    ''' <summary>
    ''' Costs need recalculation when a global flag is set or when any row of the current progress
    ''' statement has DataIsWrong = 1.
    ''' </summary>
    Public Function GetMustRecalcCosts() As Boolean
        Dim MustRecalc As Boolean
        If MustRecalcAllDetailRows Or MustReFreshGantt Then
            MustRecalc = True
        ElseIf CountIsPositive(New SQLiteCommand("Select count(*) as cnt from Minutes where DataIsWrong = 1 and ProgressStatementItBelongs = " & TheCurrentProgressStatement, EstimateConnection)) Then
            MustRecalc = True
        Else
            MustRecalc = False
        End If
        Return MustRecalc
    End Function

    ''' <summary>
    ''' Same test for selling prices, using its own flag and the SellingDataIsWrong column.
    ''' </summary>
    Public Function GetMustRecalcSellingPrices() As Boolean
        Dim MustRecalc As Boolean
        If MustRecalcAllDetailRowsSelling Then
            MustRecalc = True
        ElseIf CountIsPositive(New SQLiteCommand("Select count(*) as cnt from Minutes where SellingDataIsWrong = 1 and ProgressStatementItBelongs = " & TheCurrentProgressStatement, EstimateConnection)) Then
            MustRecalc = True
        Else
            MustRecalc = False
        End If
        Return MustRecalc
    End Function


    ''' <summary>
    ''' Disposes the command it receives and is true when the scalar count is greater than zero.
    ''' </summary>
    Private Shared Function CountIsPositive(ByVal Cmd As SQLiteCommand) As Boolean
        Using Cmd
            Return Cmd.ExecuteScalar > 0
        End Using
    End Function

    ''' <summary>
    ''' Empties the cached WBS variables and the last queried key, so the next query rebuilds them.
    ''' </summary>
    Public Sub resetBufferForWBSVariables()

        currentWBSVariablesList.Clear()
        lastwBVVariablesQueriedForMinutesBottom = ""
    End Sub


End Class

End Namespace
