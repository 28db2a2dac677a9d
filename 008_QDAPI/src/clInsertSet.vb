' Inserts set databases into an estimate task and expands each set into its article rows and
' nested subsets, recursing for nested sets. CreateGroup walks the entries of a group image and
' opens each set's group database through the estimate API. It inserts the set row with
' estimate.InsertSet, then reads the set's contents and splits them into runs of plain articles
' and runs of ".grp" entries. Article runs are inserted in a batch between InsertArticlesBegin and
' InsertArticlesEnd; ".grp" runs go to a recursive CreateGroup call. Static dictionaries, the
' Groups list and the SetInfo array carry state through the recursion, and only the outermost call
' (MainLevel and ExternalCalled) resets that state. After its loop, the outermost call flushes the
' collected entries, adds an optional blank row, adapts quantities, recalculates and closes
' requested databases.
Imports LorsaTro.DBase
Imports LorsaTro.Common
Imports LorsaTro.Common.Common
Imports SpreadsheetGear
Imports System.IO
Imports System.Data.SQLite
Imports DevExpress.XtraEditors
Imports Qdv.CommonApi
Imports KS.Gantt

Namespace QDAPI
''' <summary>
''' Holds the estimate, the progress and error callbacks, and the insertion options for one insert
''' operation. The Static locals in CreateGroup belong to each instance and persist across its calls
''' and recursion levels.
''' </summary>
Public Class clInsertSet

    Private estimate As Estimate
    ''' <summary>
    ''' Optional progress callback that receives the depth whose SetInfo entry was just updated;
    ''' Showinfo skips the call when it is Nothing.
    ''' </summary>
    Private ShowInfo1 As ShowInfoDelegate
    ''' <summary>
    ''' Decides how failures end: on a per-article QDAPIException a True result makes CreateGroup
    ''' return -1, and False continues with the next article. It is also called with OnlyStop True
    ''' for other exceptions, just before -1 is returned.
    ''' </summary>
    Private ErrorHandling As ErrorHandlingDelegate

    ''' <summary>
    ''' Indicates that a temporary set database has been opened
    ''' You can check and extend the row id's of the set database and/or store permanently.
    ''' </summary>
    Public Event TemporarySetDatabaseOpened As EventHandler(Of TemporarySetDatabaseOpenedArgs)

    ''' <summary>
    ''' Stores the collaborators and flags for later CreateGroup calls. ForUpdateSets turns a set's
    ''' split explanation into a QDAPIException instead of a message box, and it is also passed on
    ''' to every InsertSet call.
    ''' </summary>
    Public Sub New(estimate As Estimate, ShowInfo As ShowInfoDelegate, Errorhandling As ErrorHandlingDelegate,
                   InsertGroupTitle As Boolean, InsertSubGroupTitle As Boolean,
                   BlankRowsBetweenSets As Boolean, MarkImportedGroup As Boolean, ForUpdateSets As Boolean)
        Me.estimate = estimate
        Me.ShowInfo1 = ShowInfo
        Me.ErrorHandling = Errorhandling
        Me.InsertGroupTitle = InsertGroupTitle
        Me.InsertSubGroupTitle = InsertSubGroupTitle
        Me.BlankRowsBetweenSets = BlankRowsBetweenSets
        Me.MarkImportedGroup = MarkImportedGroup
        Me.ForUpdateSets = ForUpdateSets
    End Sub

    ''' <summary>
    ''' Payload for TemporarySetDatabaseOpened, carrying the GroupDatabase that CreateGroup opened
    ''' with OpenCounter 1 and marked MustClose.
    ''' </summary>
    Public Class TemporarySetDatabaseOpenedArgs
        Inherits EventArgs

        Public ReadOnly Property SetDatabase As GroupDatabase

        Public Sub New(db As GroupDatabase)
            Me._SetDatabase = db
        End Sub
    End Class

    ''' <summary>
    ''' Progress callback signature; the argument is an index into SetInfo.
    ''' </summary>
    Public Delegate Sub ShowInfoDelegate(depth As Integer)
    ''' <summary>
    ''' Error callback signature; the Boolean result tells CreateGroup whether to abort when
    ''' OnlyStop is False.
    ''' </summary>
    Public Delegate Function ErrorHandlingDelegate(Exception As Exception, OnlyStop As Boolean) As Boolean

    ''' <summary>
    ''' Progress data for one nesting level. Path is the numeric path index that GetDatabasePath
    ''' resolves, and FullPath holds a placeholder until the path is resolved.
    ''' </summary>
    Public Structure SSetInfo
        Dim Path As Integer
        Dim Database As String
        Dim FullPath As String
        Dim Reference As String
        Dim Description As String
        Dim Manufacturer As String
        Dim Family As String
        Dim UserDefinedField As String
        Dim IsSet As Boolean
    End Structure

    ''' <summary>
    ''' Indexes 0 to 10. A set writes SetInfo(depth) and its articles write SetInfo(depth + 1), and
    ''' a depth above 8 raises an error, so article entries reach at most index 9.
    ''' </summary>
    Public SetInfo(10) As SSetInfo

    Private InsertGroupTitle As Boolean
    Private InsertSubGroupTitle As Boolean
    Private BlankRowsBetweenSets As Boolean
    Private MarkImportedGroup As Boolean
    Private ForUpdateSets As Boolean

    ''' <summary>
    ''' Neste Sets gefunden
    ''' </summary>
    Private Groups As New List(Of String)

    ''' <summary>
    ''' Fields returned by InsertSet for the first entry (l = 0) of a main-level call, or Nothing if
    ''' that path did not capture them.
    ''' </summary>
    Public FieldsOfFirstSet As Dictionary(Of String, Object)

    ''' <summary>
    ''' Indicates that the first inserted set is really inserted as set (can be set as article, if the EditingOptions has a certain setting)
    ''' since this depends also on the hideLevels property of the group database.
    ''' </summary>
    Public FirstSetInsertedAsSet As Boolean

    ''' <summary>
    ''' Insert Group, maybe containing subgroups
    ''' </summary>
    ''' <param name="Groupimage">the Group image to insert</param>
    ''' <param name="taskindex">the task index</param>
    ''' <param name="linenr">the Line Mumber in the task</param>
    ''' <param name="depth">the depth of the set inside the estimate</param>
    ''' <param name="centralized">the set was centralized</param>
    ''' <param name="MainLevel">Main level of insertion (no recursive call for inserting group image's of subgroups)</param>
    ''' <param name="PreviousKeepDepth">Parent-set was imported in current level in relative depth, so keep the relative depth even if KeepRelativeDepth is false</param>
    ''' <param name="TransferFieldsIn">Fields of sets and articles to transfer (the format of a transferfield: FIELDNAME_SETID where SETID is something generated when saving the template</param>
    ''' <param name="ExternalCalled">indicates, if it is a call outside this function or a internal recursive call for articles and subgroups, closing requested databases and recalculation of the task</param>
    ''' <returns>Last updated linenumber of article (insert mode), updated linenr of last updated row (delete mode) or -1 for error</returns>
    Public Function CreateGroup(Groupimage As ArticleDatabase.ArticlesImage, _
                                ByVal taskindex As String, ByVal linenr As Integer, ByVal depth As Integer, _
                                ByVal Centralized As Boolean, Optional MainLevel As Boolean = True,
                                Optional PreviousKeepdepth As Boolean = False,
                                Optional ByVal TransferFieldsIn As Dictionary(Of String, Object) = Nothing,
                                Optional ByVal ExternalCalled As Boolean = True, Optional ByVal OnlyCheck As Boolean = False) As Integer

        ' Filled only by nested calls in the centralized-storage branch when no Minutes row with
        ' that reference exists yet. It is keyed by reference, so duplicates are added once. The
        ' outermost call inserts its values afterwards as a centralized depth-1 group.
        Static bd As New Dictionary(Of String, ArticleDatabase.ArticlesImage.ArticlesImg) 'Dictionary with the references, key=the reference number, Item = the database and description 
        ' Passed into every expanded InsertArticle call. Whatever it holds afterwards is inserted
        ' as plain articles by the outermost external call.
        Static bf As New Dictionary(Of String, ArticleDatabase.ArticlesImage.ArticlesImg) 'Dictionary with the complete articles (group attributes), key=the reference number, Item = the database and description 
        ' Depth of the current main-level call; it is used with hideLevels to decide which
        ' articles are hidden as details.
        Static startlevel As Integer = 1
        ' HideLevels of the main-level set's group database; 0 disables the collapse rule.
        Static hideLevels As Integer = 0
        ' When True, articles are inserted without KeepDepth at depth 0, and subgroups recurse at
        ' depth 1 instead of depth + 1.
        Dim updambience As Boolean

        Try

            ' Offset used to re-base a nested entry's own SetDepth. For example, a nested call at
            ' depth 3 gives an offset of 1, so an entry with SetDepth 2 is placed at depth 3; the
            ' Math.Max below keeps the result at least 1.
            Dim depthOffset As Integer = depth - 2

            ' Only a main-level call resets the start level and the cycle-detection list, so
            ' nested calls see their ancestors in Groups.
            If MainLevel Then
                startlevel = depth
                Groups.Clear()
            End If

            ' First row after the insertion point; at the end it tells whether anything was
            ' inserted and bounds the quantity check.
            Dim startline As Integer = linenr + 1

            ' Nested calls pass ExternalCalled False, so bf and the final close-down belong to the
            ' outermost call only; bd is cleared on every main-level call instead.
            If ExternalCalled Then
                estimate.UpdateEstimateGVContext()
                bf.Clear()
            End If

            If MainLevel Then bd.Clear()

            ' Each entry of the image is one set to insert, in order, each below the rows inserted
            ' for the previous one.
            For l = 0 To Groupimage.Articles.Count - 1

                Dim StartOfGroupTitleMulti As Boolean = False
                Dim EndOfGroupTitleMulti As Boolean = False
                ' First row of this entry's block. It is used for the title-dissolve step and the
                ' group status, and it is shifted by one when a title row was inserted.
                Dim InsertGroup As Integer = linenr + 1
                Dim TitleInserted As Boolean = False

                Dim db As ArticleDatabase.ArticlesImage.ArticlesImg = Groupimage.Articles(l)
                ' For nested entries of a parent kept in relative depth, the entry's own SetDepth
                ' determines its depth instead of the caller's depth.
                If Not MainLevel And PreviousKeepdepth Then
                    depth = Math.Max(db.SetDepth + depthOffset, 1)
                End If

                ' Starts False for each entry and is passed into InsertSet. It then drives the
                ' collapsed-visibility rule and the depth given to articles and subgroups.
                Dim KeepDepth As Boolean = False

                ' Publishes the set at this depth with a placeholder path, so progress is shown
                ' before the path is resolved; it is published again once FullPath is known.
                SetInfo(depth).Path = db.Path
                SetInfo(depth).Database = db.DatabaseName
                SetInfo(depth).FullPath = My.Resources.CannotEvaluate
                SetInfo(depth).Description = db.Description
                SetInfo(depth).Reference = db.Reference
                SetInfo(depth).Manufacturer = db.Manufacturer
                SetInfo(depth).Family = db.Family
                SetInfo(depth).UserDefinedField = db.UserDefinedField
                SetInfo(depth).IsSet = True

                Showinfo(depth)

                ' Turns the numeric path index into a folder and joins it with the set's database
                ' name.
                Dim restname As String = estimate.MyAPI.GetDatabasePath(db.Path, False, False)
                Dim name As String = Common.CombineDatabasePath(restname, db.DatabaseName)

                SetInfo(depth).FullPath = name

                Showinfo(depth)

                ' Sets are limited to 8 nesting levels.
                If depth > 8 Then
                    Throw New QDAPIException(30205)
                End If
                ' Identity of the set on the current recursion path. If an ancestor already holds
                ' the same lowercased key, the set contains itself and error 30204 is raised. The
                ' key is removed after the entry is done, so the same set may still appear as a
                ' sibling.
                Dim GroupDescription As String = name & db.Reference & db.Description & db.Family & db.UserDefinedField

                If Groups.Contains(GroupDescription.ToLower) Then
                    Throw New QDAPIException(30204)
                End If

                Groups.Add(GroupDescription.ToLower)

                Dim Band2 As IWorkbookSet = Nothing

                Dim dbase As GroupDatabase = Nothing
                Dim fields As Dictionary(Of String, Object) = Nothing

                Try

                    ' Collects Parent_* values of this set. It is handed to the subgroup recursion
                    ' as TransferFieldsIn, where FilterTransferFields keeps these keys by their
                    ' prefix.
                    Dim ParentData As New Dictionary(Of String, Object)

                    Dim TransFields As Dictionary(Of String, Object)
                    ' Keeps only the transferred fields meant for this entry's SetId, plus all
                    ' Parent_* fields.
                    TransFields = FilterTransferFields(TransferFieldsIn, db.SetId)

                    ' The caller that opens the database first (OpenCounter 1) marks it MustClose,
                    ' which makes the Finally below leave it open, and it lets subscribers inspect
                    ' or extend it through the event.
                    dbase = estimate.MyAPI.OpenGroupDatabase(name, False)
                    If dbase.OpenCounter = 1 Then
                        dbase.MustClose = True
                        RaiseEvent TemporarySetDatabaseOpened(Me, New clInsertSet.TemporarySetDatabaseOpenedArgs(dbase))
                    End If
                    ' The collapse rule uses the main set's HideLevels for every level below it.
                    If MainLevel Then
                        hideLevels = dbase.HideLevels
                    End If

                    Dim InsertTitle As Boolean = False
                    ' Title rows are wanted for a main set when InsertGroupTitle is set, for
                    ' subsets when InsertSubGroupTitle is set, or when depth is kept. OnlyCheck
                    ' suppresses all of them.
                    If (MainLevel And InsertGroupTitle) Or KeepDepth Or (Not MainLevel And InsertSubGroupTitle) Or PreviousKeepdepth Then
                        If Not OnlyCheck Then InsertTitle = True
                    End If

                    Dim useGroup As Boolean = False
                    Dim forceInsertAsControl As Boolean = False

                    ' Centralized-storage branch: it needs an estimate database, a centralized
                    ' group database, the editing option, and a non-empty reference. Every path in
                    ' this branch sets useGroup, so the set's contents are not expanded here.
                    If estimate.DatabaseOfEstimate AndAlso dbase.CentralizedStorage AndAlso estimate.EditingOptions.GetFlag(clEditingOptions.FL.CentralizedStorage) AndAlso db.Reference <> "" Then
                        'Jemanden Gruppe mit Referenzabschnitt
                        If taskindex = "YYYYYYYYYYYYYYYYYYYYYYYY" Then
                            ' For this specific task index, looks for an existing Minutes row of
                            ' the current progress statement whose InternalArticleName equals the
                            ' set reference.
                            Dim x As Object
                            Dim ddc As New SQLiteCommand("Select LineNumber From Minutes Where ProgressStatementItBelongs = " & estimate.ProgressStatement &
                                                         " AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND InternalArticleName = @Reference", estimate.EstimateConnection)
                            ddc.Parameters.AddWithValue("@Reference", db.Reference)
                            x = ddc.ExecuteScalar
                            ddc.Dispose()

                            ' No such row yet. A main-level call inserts the set itself; a nested
                            ' call records it in bd for the centralized pass at the end, and also
                            ' inserts it here with a different flag pair.
                            If x Is Nothing OrElse IsDBNull(x) Then
                                If MainLevel Then
                                    fields = estimate.InsertSet(db, taskindex, linenr, estimate.GetAllSetsFields, MainLevel, updambience, KeepDepth, depth, Band2,
                                                                TransFields, ParentData, InsertTitle, True, False, BlankRowsBetweenSets, TitleInserted, ForUpdateSets)
                                    If l = 0 Then
                                        FieldsOfFirstSet = fields
                                    End If
                                Else
                                    If Not bd.ContainsKey(db.Reference) Then bd.Add(db.Reference, db)
                                    estimate.InsertSet(db, taskindex, linenr, estimate.GetAllSetsFields, MainLevel, updambience, KeepDepth, depth, Band2,
                                                       TransFields, ParentData, InsertTitle, False, True, BlankRowsBetweenSets, TitleInserted, ForUpdateSets)
                                    useGroup = True
                                End If
                                estimate.DbaseTree = Nothing
                            Else
                                ' A row with that reference already exists, so the set is inserted
                                ' here only when this is not the centralized pass itself.
                                If Not Centralized Then
                                    estimate.InsertSet(db, taskindex, linenr, estimate.GetAllSetsFields, MainLevel, updambience, KeepDepth, depth, Band2,
                                                       TransFields, ParentData, InsertTitle, False, True, BlankRowsBetweenSets, TitleInserted, ForUpdateSets)
                                End If
                                useGroup = True
                            End If
                        Else
                            ' For any other task index, the set row is inserted without expanding
                            ' its contents.
                            fields = estimate.InsertSet(db, taskindex, linenr, estimate.GetAllSetsFields, MainLevel, updambience, KeepDepth, depth, Band2,
                                                         TransFields, ParentData, InsertTitle, False, True, BlankRowsBetweenSets, TitleInserted, ForUpdateSets)
                            If MainLevel AndAlso l = 0 Then
                                FieldsOfFirstSet = fields
                            End If
                            useGroup = True
                        End If
                    Else
                        ' Check-only or centralized calls drop the title and force "insert as
                        ' control". Articles then bypass the Begin/End batch, and linenr is not
                        ' advanced for them.
                        If OnlyCheck Or Centralized Then InsertTitle = False : forceInsertAsControl = True
                        fields = estimate.InsertSet(db, taskindex, linenr, estimate.GetAllSetsFields, MainLevel, updambience, KeepDepth, depth, Band2,
                                                    TransFields, ParentData, InsertTitle, False, False, BlankRowsBetweenSets, TitleInserted, ForUpdateSets)
                        If MainLevel AndAlso l = 0 Then
                            FieldsOfFirstSet = fields
                        End If

                    End If

                    ' Only sets not handled by the centralized branch are expanded into their
                    ' contents here.
                    If Not useGroup Then

                        ' Keys are uppercased, so they match the Parent_ prefix test in
                        ' FilterTransferFields case-insensitively.
                        ParentData.Add("Parent_Description".ToUpper, db.Description)
                        ParentData.Add("Parent_Reference".ToUpper, db.Reference)
                        ParentData.Add("Parent_Family".ToUpper, db.Family)
                        ParentData.Add("Parent_UserField".ToUpper, db.UserDefinedField)
                        ParentData.Add("Parent_Manufacturer".ToUpper, db.Manufacturer)

                        'Parentfields in set einsetzen
                        Dim ParentFields As New Dictionary(Of String, Object)
                        ' Of the set's own fields, only those whose Minutes column behavior
                        ' contains "S" are copied down into its articles and subgroups.
                        If fields IsNot Nothing Then
                            For Each item In fields.Keys
                                If estimate.VarColsMinutes.ContainsKey(item) Then
                                    If estimate.VarColsMinutes(item).FieldBehavior.Contains("S") Then
                                        ParentFields.Add(item, fields(item))
                                    End If
                                End If
                            Next
                        End If

                        ' Options of the inserted set are read from worksheet index 1 of the
                        ' workbook: a split explanation at (10, 1), a start-of-title flag "Y" at
                        ' (12, 1) and an end-of-title flag "N" at (13, 1).
                        If Band2 IsNot Nothing Then
                            Dim ws = Band2.Workbooks(0).Worksheets(1)
                            Dim SplitExplanation = ws.Cells(10, 1).Text
                            If ws.Cells(12, 1).Text.ToUpper = "Y" Then
                                StartOfGroupTitleMulti = True
                            End If
                            If ws.Cells(13, 1).Text.ToUpper = "N" Then
                                EndOfGroupTitleMulti = True
                            End If
                            ' When the end flag is set, the first main-level set is later
                            ' dissolved into plain rows, so it does not count as inserted as a
                            ' set.
                            If MainLevel AndAlso l = 0 Then
                                FirstSetInsertedAsSet = Not EndOfGroupTitleMulti
                            End If
                            ' A non-empty split explanation stops the whole insertion with -1.
                            ' Under ForUpdateSets it throws error 30220 instead of showing a
                            ' message box.
                            If SplitExplanation <> "" Then
                                If ForUpdateSets Then Throw New QDAPIException(30220, SplitExplanation) Else MyMsgBoxForAPI(SplitExplanation, MsgBoxStyle.Exclamation, My.Resources.CannotImportSet, CType(0, MsgBoxResult))
                                CreateGroup = -1
                                Exit Function
                            End If
                        End If

                        Dim Erg As ArticleDatabase.ArticlesImage
                        ' Contents of the set: articles and nested ".grp" entries in their stored
                        ' order.
                        Erg = dbase.GetArticlesOrGroupsFromGroup(estimate, Band2, db.Path)

                        Dim i1 As Integer = 0
                        Dim usei As Integer
                        Dim inneri As Integer
                        Dim SubGroup As ArticleDatabase.ArticlesImage
                        ' Splits the contents into alternating runs. For example, [A, B, X.grp,
                        ' Y.grp, C] first gives myerg [A, B] and SubGroup [X, Y] with i1 = 4. A
                        ' second pass gives myerg [C], and i1 = 5 ends the loop.
                        Do

                            usei = i1
                            inneri = i1

                            Dim myerg As New ArticleDatabase.ArticlesImage
                            SubGroup = Nothing

                            For usei = usei To Erg.Articles.Count - 1
                                If Erg.Articles(usei).DatabaseName.ToLower.EndsWith(".grp") Then
                                    'Treffer, es folgt eine inhaltsgruppe
                                    SubGroup = New ArticleDatabase.ArticlesImage
                                    For inneri = usei To Erg.Articles.Count - 1
                                        If Not Erg.Articles(inneri).DatabaseName.ToLower.EndsWith(".grp") Then
                                            Exit For
                                        End If
                                        SubGroup.Articles.Add(Erg.Articles(inneri))
                                    Next
                                    Exit For
                                End If
                                ' Each article is marked as not yet having a row before insertion.
                                Erg.Articles(usei).RowID = -1
                                myerg.Articles.Add(Erg.Articles(usei))
                            Next
                            If myerg.Articles.Count > 0 Then


                                Try
                                    Dim ArtFields As Dictionary(Of String, Object)
                                    ArtFields = estimate.GetAllArticleFields()

                                    ' The batch is opened only for normal insertion; the Finally
                                    ' below closes it on the same condition, even after an
                                    ' exception.
                                    If Not forceInsertAsControl Then estimate.InsertArticlesBegin(myerg, taskindex, linenr, ArtFields)

                                    For z = 0 To myerg.Articles.Count - 1
                                        Dim UpdArtFields As Dictionary(Of String, Object)
                                        Dim art As ArticleDatabase.ArticlesImage.ArticlesImg = myerg.Articles(z)
                                        ' The following article is needed to tell whether the
                                        ' current one heads a deeper level.
                                        Dim nextitem As ArticleDatabase.ArticlesImage.ArticlesImg = Nothing
                                        If z < myerg.Articles.Count - 1 Then
                                            nextitem = myerg.Articles(z + 1)
                                        End If
                                        '20150811: Neu
                                        UpdArtFields = New Dictionary(Of String, Object)(ArtFields)
                                        ' Each article gets its own copy of ArtFields, so a
                                        ' SetVisibility entry added for one article does not leak
                                        ' into the next. The article is then published one level
                                        ' below its set.
                                        SetInfo(depth + 1).Path = art.Path
                                        SetInfo(depth + 1).Database = art.DatabaseName
                                        SetInfo(depth + 1).FullPath = My.Resources.CannotEvaluate
                                        SetInfo(depth + 1).Description = art.Description
                                        SetInfo(depth + 1).Reference = art.Reference
                                        SetInfo(depth + 1).Manufacturer = art.Manufacturer
                                        SetInfo(depth + 1).Family = art.Family
                                        SetInfo(depth + 1).UserDefinedField = art.UserDefinedField
                                        SetInfo(depth + 1).IsSet = False
                                        Showinfo(depth + 1)


                                        ' GetLatestDatabaseInDirectory may pick another file in
                                        ' that folder, so the article's DatabaseName is updated to
                                        ' the file actually chosen.
                                        Dim articlename As String = Common.CombineDatabasePath(estimate.MyAPI.GetDatabasePath(art.Path, True, False), art.DatabaseName)

                                        articlename = GetLatestDatabaseInDirectory(articlename)
                                        art.DatabaseName = Path.GetFileName(articlename)

                                        SetInfo(depth + 1).FullPath = articlename
                                        Showinfo(depth + 1)

                                        ' Collapse rule. For example, with hideLevels 3,
                                        ' startlevel 1, depth 2 and an article at SetDepth 1, the
                                        ' result is 1 + 2 - 0 = 3 ≥ 3. If the next article has
                                        ' SetDepth 2, this article is inserted with SetVisibility
                                        ' 1.
                                        If KeepDepth Then
                                            If estimate.DisplayOptions.GetFlag(clDisplayOptions.FL.ImportSetsCollapsed) OrElse
                                               estimate.DisplayOptions.GetFlag(clDisplayOptions.FL.TakeCollapsedFromDatabase) Then
                                                If hideLevels > 0 AndAlso art.SetDepth + depth - (startlevel - 1) >= hideLevels Then
                                                    If Not nextitem Is Nothing Then
                                                        If (art.SetDepth = nextitem.SetDepth - 1) Then
                                                            UpdArtFields.Add("SetVisibility", 1) 'Artikel kommt als Detail
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If

                                        '20150810: Wird ausgewertet, wenn in Artikeln Parentfeldnamen auftauchen
                                        If ParentFields.Count > 0 Then
                                            ' Parent fields overwrite the article's own values,
                                            ' except Doubles equal to 0 and empty Strings, which
                                            ' never replace an existing value.
                                            If art.Fields Is Nothing Then art.Fields = New Dictionary(Of String, Object)
                                            For Each key In ParentFields.Keys
                                                If TypeOf ParentFields(key) IsNot Double OrElse ParentFields(key) <> 0 Then
                                                    If TypeOf ParentFields(key) IsNot String OrElse ParentFields(key) <> "" Then
                                                        If Not art.Fields.ContainsKey(key) Then
                                                            art.Fields.Add(key, ParentFields(key))
                                                        Else
                                                            art.Fields(key) = ParentFields(key)
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        End If

                                        Try
                                            ' Row positions are linenr + z + 1, because linenr is
                                            ' advanced only after the whole batch.
                                            If updambience Then
                                                estimate.InsertArticle(art, taskindex, linenr + z + 1, UpdArtFields, "", False, 0, bf, forceInsertAsControl)
                                            Else
                                                estimate.InsertArticle(art, taskindex, linenr + z + 1, UpdArtFields, "", KeepDepth, depth + 1, bf, forceInsertAsControl)
                                            End If

                                        Catch ex As QDAPIException
                                            ' A QDAPIException on one article aborts only if the
                                            ' error callback returns True; otherwise the loop goes
                                            ' on with the next article.
                                            If ErrorHandling IsNot Nothing AndAlso ErrorHandling.Invoke(ex, False) Then Return -1

                                        End Try


                                    Next

                                Catch ex As Exception
                                    ' Any other exception stops the insertion with -1, after the
                                    ' callback is told with OnlyStop True.
                                    If ErrorHandling IsNot Nothing Then ErrorHandling.Invoke(ex, True)
                                    Return -1

                                Finally
                                    If Not forceInsertAsControl Then estimate.InsertArticlesEnd(False)


                                End Try

                                ' Moves linenr past the batch so the next run or subgroup starts
                                ' below it; control-mode inserts leave it unchanged.
                                If Not forceInsertAsControl Then linenr += myerg.Articles.Count

                            End If

                            If Not SubGroup Is Nothing Then

                                ' Subgroup entries receive the same parent fields before
                                ' recursion, under the same zero and empty-string rules.
                                If ParentFields.Count > 0 Then
                                    For Each subArt In SubGroup.Articles
                                        If subArt.Fields Is Nothing Then subArt.Fields = New Dictionary(Of String, Object)
                                        For Each key In ParentFields.Keys
                                            If TypeOf ParentFields(key) IsNot Double OrElse ParentFields(key) <> 0 Then
                                                If TypeOf ParentFields(key) IsNot String OrElse ParentFields(key) <> "" Then
                                                    If Not subArt.Fields.ContainsKey(key) Then
                                                        subArt.Fields.Add(key, ParentFields(key))
                                                    Else
                                                        subArt.Fields(key) = ParentFields(key)
                                                    End If
                                                End If
                                            End If
                                        Next
                                    Next
                                End If

                                ' Recursion for the ".grp" run, at depth 1 when updambience is set
                                ' and depth + 1 otherwise. It is nested (MainLevel False) and
                                ' internal (ExternalCalled False), passes ParentData down, and
                                ' propagates check or control mode. The result becomes the new
                                ' last row, and -1 is passed straight up.
                                linenr = CreateGroup(SubGroup, taskindex, linenr, If(updambience, 1, depth + 1), False, False, KeepDepth, ParentData, False, OnlyCheck Or forceInsertAsControl)
                                If linenr = -1 Then Return -1
                            End If
                            ' Resumes after whichever scan went further; inneri only passes usei
                            ' when a ".grp" run was found.
                            i1 = Math.Max(usei, inneri)

                        Loop While i1 < Erg.Articles.Count

                    End If

                Finally

                    ' Databases this call opened temporarily are closed here; MustClose ones stay
                    ' open.
                    If dbase IsNot Nothing AndAlso Not dbase.MustClose Then dbase.Close()
                End Try

                ' Leaving this set allows the same set again elsewhere outside its own subtree.
                Groups.Remove(GroupDescription.ToLower)


                ' The set's own rows start one line lower when InsertSet reported a title row.
                If TitleInserted Then InsertGroup += 1 'hier wurden evt. zeilen für die einleitungen eingefügt


                If MainLevel Then
                    ' Dissolves a top-level set whose end flag is set: quantities are adapted, the
                    ' set structure between InsertGroup and linenr is removed, and the ".grp" rows
                    ' in that range are deleted.
                    If EndOfGroupTitleMulti AndAlso startlevel < 2 AndAlso Not Centralized AndAlso linenr >= InsertGroup Then
                        estimate.CheckAndAdaptQuantities(taskindex, InsertGroup, linenr, True)
                        estimate.RemoveSetStructure(taskindex, InsertGroup, linenr, 0)
                        ' Rows are fetched in descending line order, so each deletion does not
                        ' shift rows still to be deleted; linenr shrinks by one for each deleted
                        ' row.
                        Dim dc As New SQLiteCommand("Select LineNumber From Minutes Where ProgressStatementItBelongs = " & estimate.ProgressStatement &
                                                    " AND TaskIndex = @TaskIndex AND LineNumber >= " & InsertGroup & " AND LineNumber <= " & linenr &
                                                    " AND Lower(DatabaseSource) Like '%.grp' Order By LineNumber Desc", estimate.EstimateConnection)
                        dc.Parameters.AddWithValue("@TaskIndex", taskindex)
                        Dim da As New SQLiteDataAdapter(dc)
                        Dim dt As New DataTable
                        da.Fill(dt)
                        da.Dispose()
                        dc.Dispose()
                        For Each dr As DataRow In dt.Rows
                            estimate.DeleteRowsFromDetail(taskindex, CInt(dr(0)), 1, True)
                            linenr -= 1
                        Next
                    End If
                End If

                ' A main-level set is marked when MarkImportedGroup or its start flag is set, and
                ' a nested set only when its start flag is set. Marking happens only if the group
                ' has status 0 and at least one row was inserted.
                If (MainLevel AndAlso (MarkImportedGroup OrElse StartOfGroupTitleMulti)) OrElse
                   (Not MainLevel AndAlso StartOfGroupTitleMulti) Then
                    If estimate.GetStatusOfGroup(taskindex, InsertGroup, 0) = 0 AndAlso linenr >= InsertGroup Then
                        estimate.SetStatusOfGroup(taskindex, InsertGroup, linenr, False)
                    End If
                End If

            Next


            If MainLevel Then
                ' Sets collected by nested centralized calls are inserted once more as a new
                ' main-level, centralized call at depth 1. That call clears bd itself, after its
                ' values were copied into ai here.
                If bd.Count > 0 Then
                    Dim ai As New ArticleDatabase.ArticlesImage
                    For Each item In bd.Values
                        ai.Articles.Add(item)
                    Next
                    linenr = CreateGroup(ai, taskindex, linenr, 1, True, True, False, Nothing, False, False)
                    If linenr = -1 Then Return -1
                End If

                ' Entries gathered in bf are inserted once, by the outermost call, as plain
                ' articles; Nothing is passed instead of bf, so nothing more is collected.
                If ExternalCalled AndAlso bf.Count > 0 Then
                    Try
                        Dim ArtFields As Dictionary(Of String, Object)
                        ArtFields = estimate.GetAllArticleFields()
                        Dim ai As New ArticleDatabase.ArticlesImage
                        For Each ins In bf.Values
                            ai.Articles.Add(ins)
                        Next


                        estimate.InsertArticlesBegin(ai, taskindex, linenr, ArtFields)

                        For z = 0 To ai.Articles.Count - 1
                            Dim UpdArtFields As Dictionary(Of String, Object)
                            '20150811: Neu
                            UpdArtFields = New Dictionary(Of String, Object)(ArtFields)
                            Dim art As ArticleDatabase.ArticlesImage.ArticlesImg = ai.Articles(z)
                            ' Progress for these articles uses depth + 1, with depth as left by
                            ' the last processed entry.
                            SetInfo(depth + 1).Path = art.Path
                            SetInfo(depth + 1).Database = art.DatabaseName
                            SetInfo(depth + 1).FullPath = My.Resources.CannotEvaluate
                            SetInfo(depth + 1).Description = art.Description
                            SetInfo(depth + 1).Reference = art.Reference
                            SetInfo(depth + 1).Manufacturer = art.Manufacturer
                            SetInfo(depth + 1).Family = art.Family
                            SetInfo(depth + 1).UserDefinedField = art.UserDefinedField
                            SetInfo(depth + 1).IsSet = False
                            Showinfo(depth + 1)


                            Dim articlename As String = Common.CombineDatabasePath(estimate.MyAPI.GetDatabasePath(art.Path, True, False), art.DatabaseName)
                            articlename = GetLatestDatabaseInDirectory(articlename)
                            art.DatabaseName = Path.GetFileName(articlename)

                            SetInfo(depth + 1).FullPath = articlename
                            Showinfo(depth + 1)


                            Try
                                estimate.InsertArticle(art, taskindex, linenr + z + 1, UpdArtFields, "", False, 0, Nothing, False)

                            Catch ex As QDAPIException
                                If ErrorHandling IsNot Nothing AndAlso ErrorHandling.Invoke(ex, False) Then Return -1

                            End Try


                        Next
                        ' Advances past the flushed articles in one step, since their rows were
                        ' placed at linenr + z + 1.
                        linenr += ai.Articles.Count
                    Catch ex As Exception
                        If ErrorHandling IsNot Nothing Then ErrorHandling.Invoke(ex, True)
                        Return -1

                    Finally
                        estimate.InsertArticlesEnd(False)
                    End Try
                End If

                ' Only when at least one row was inserted.
                If linenr >= startline Then
                    ' If the row right after the inserted block belongs to a set (SetDepth > 0), a
                    ' blank standalone row is inserted before it and linenr counts it.
                    If MainLevel And depth = 1 And BlankRowsBetweenSets Then
                        Dim dc As New SQLiteCommand("Select SetDepth From Minutes Where ProgressStatementItBelongs = " & estimate.ProgressStatement &
                                                    " AND TaskIndex = @TaskIndex AND LineNumber = " & linenr + 1, estimate.EstimateConnection)
                        dc.Parameters.AddWithValue("@TaskIndex", taskindex)
                        Dim x = dc.ExecuteScalar
                        If x IsNot Nothing AndAlso Not IsDBNull(x) AndAlso CInt(x) > 0 Then
                            estimate.InsertRowsIntoDetail(taskindex, linenr, 1, Estimate.InsertRowMode.Standalone, Common.RowType.Normal)
                            linenr += 1
                        End If
                        dc.Dispose()
                    End If
                    ' Quantities are adapted once over the whole inserted range, including
                    ' dissolved and flushed rows.
                    estimate.CheckAndAdaptQuantities(taskindex, startline, linenr, False)

                End If

                ' Recalculation runs once, from the outermost call, and only when the calculation
                ' flag asks for it.
                If ExternalCalled AndAlso estimate.CalculationFlags.GetFlag(clCalculationFlags.FL.CalculateAfterInsertDeleteRowsInMinutes) Then
                    estimate.ComputeTask(taskindex, False, False)
                End If

            End If


        Finally
            ' Requested databases are closed only by the outermost call, even when an exception
            ' leaves this method, so nested levels can share them.
            If ExternalCalled Then
                estimate.CloseRequestedDatabases()
                estimate.CloseRequestedSetDatabases()
            End If
        End Try

        ' Last row written, which is also the start point for any caller that continues inserting.
        Return linenr

    End Function

    ''' <summary>
    ''' Get Article parent fields from transfiered fields, example:
    ''' "Parent_reference" becomes "reference"
    ''' "Family_12345" (Setid =  0 become "Family"
    ''' </summary>
    ''' <param name="TransferIn"></param>
    ''' <param name="setid"></param>
    ''' <returns></returns>
    Private Function FilterTransferFields(ByVal TransferIn As Dictionary(Of String, Object), ByVal setid As String) As Dictionary(Of String, Object)
        ' Keys starting with "Parent_" (any case) are kept as they are. Keys ending in "_" plus
        ' the set id lose that suffix, and all other keys are dropped. For example, with setid
        ' "7", "Family_7" becomes "Family" and "Family_8" is dropped; a Nothing input gives an
        ' empty dictionary.
        Dim TransFields As New Dictionary(Of String, Object)
        If TransferIn IsNot Nothing Then
            For Each key In TransferIn.Keys
                If key.ToUpper.StartsWith("Parent_".ToUpper) Then
                    TransFields.Add(key, TransferIn(key))
                ElseIf key.EndsWith("_" & setid) Then
                    TransFields.Add(key.Replace("_" & setid, ""), TransferIn(key))
                End If
            Next
        End If
        Return TransFields
    End Function

    ''' <summary>
    ''' Central place for progress reporting, so callers need not check the optional delegate
    ''' themselves.
    ''' </summary>
    Private Sub Showinfo(depth As Integer)
        If Me.ShowInfo1 IsNot Nothing Then ShowInfo1.Invoke(depth)
    End Sub
End Class
End Namespace
