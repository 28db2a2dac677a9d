' Builds a tree of DbaseNode objects for one estimate, maps the estimate's Minutes rows onto it,
' and can renumber those rows to follow the tree. FillTree reads node keys and descriptions stored
' as a spreadsheet blob in the estimate and renames duplicated article names. It then groups
' Minutes rows into runs (single-line articles or multi-line sets) and hangs each run under the
' deepest node whose key prefixes the row's bound column value. SortDbaseAccordingToTree and the
' line-number lookups read the ArticleInfo records FillTree leaves in NamedArticles and
' NotNamedArticles, so FillTree must run first. Nodes are walked depth first by MyEnumerator,
' starting at MainNode or at a node chosen with SetInitialNodeForIteration. Database work uses the
' estimate's transaction, opening and closing one only when none is already pending.
Imports System.Data.SQLite
Imports SpreadsheetGear

Namespace QDAPI
Public Class DbaseTree
    Implements IEnumerable(Of DbaseNode)

    ''' <summary>
    ''' Supplies the SQLite connection, the current ProgressStatement, transactions and the stored
    ''' structure blob.
    ''' </summary>
    Private estimate As Estimate
    ''' <summary>
    ''' All nodes by key, including MainNode under the DbaseMain resource string; GetNode and
    ''' SetInitialNodeForIteration look keys up here.
    ''' </summary>
    Private Nodes As New Dictionary(Of String, DbaseNode)
    ''' <summary>
    ''' Keys of the chain of nodes from the top level down to the last node added;
    ''' HandleStackAndReturnParentNode pops it to find each new entry's parent.
    ''' </summary>
    Private AddStack As New Stack(Of String)
    Private MainNode As DbaseNode
    ''' <summary>
    ''' Runs of Minutes rows that carry an InternalArticleName, keyed by that name. Only the first
    ''' run with a given name is kept, and the line ranges are updated in place when
    ''' SortDbaseAccordingToTree moves rows.
    ''' </summary>
    Private NamedArticles As New SortedList(Of String, ArticleInfo)

    ''' <summary>
    ''' Runs with an empty InternalArticleName, in line order; FillTree fills this only when the
    ''' tree is defined.
    ''' </summary>
    Private NotNamedArticles As New List(Of ArticleInfo)

    ''' <summary>
    ''' True when the stored structure yielded at least one node key; set by FillTree and False on a
    ''' new instance.
    ''' </summary>
    Private _TreeDefined As Boolean = False

    Public ReadOnly Property TreeDefined As Boolean
        Get
            Return _TreeDefined
        End Get
    End Property

    ''' <summary>
    ''' Depth-first, pre-order walk in which a node is yielded before its children. The cursor into
    ''' each node's children is that node's own CurrentChildIdx, so every walk resets and advances a
    ''' field on the shared nodes, and only one walk over a given subtree should be in progress at a
    ''' time.
    ''' </summary>
    Private Class MyEnumerator
        Implements IDisposable
        Implements IEnumerator(Of DbaseNode)

        Private InitialNode As DbaseNode
        Private CurrentNode As DbaseNode
        Private Tree As DbaseTree

        Public Sub New(ByVal Tree As DbaseTree)
            Me.Tree = Tree
            ' Captures the pending start node. MoveNext clears the tree's copy on the first step,
            ' so only this enumeration starts there, while this copy survives Reset.
            InitialNode = Tree.InitialNode
            CurrentNode = Nothing
        End Sub

        Private ReadOnly Property Current As DbaseNode Implements System.Collections.Generic.IEnumerator(Of DbaseNode).Current
            Get
                Return CurrentNode
            End Get
        End Property

        Private ReadOnly Property Current1 As Object Implements System.Collections.IEnumerator.Current
            Get
                Return CurrentNode
            End Get
        End Property

        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            CurrentNode = Nothing
        End Sub

        ''' <summary>
        ''' Example: MainNode with children A (which has child A1) and B yields MainNode, A, A1, B.
        ''' After B it climbs to MainNode, whose index has run past its last child, and MainNode's
        ''' Nothing parent ends the walk. Started at A, the walk yields A and A1 and stops when it
        ''' climbs back into A instead of going on to B.
        ''' </summary>
        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            If CurrentNode Is Nothing Then
                If InitialNode Is Nothing Then
                    If Tree.MainNode Is Nothing Then
                        Return False
                    Else
                        CurrentNode = Tree.MainNode
                        CurrentNode.CurrentChildIdx = -1
                        Return True
                    End If
                Else
                    CurrentNode = InitialNode
                    CurrentNode.CurrentChildIdx = -1
                    Tree.InitialNode = Nothing
                    Return True
                End If
            ElseIf CurrentNode.ChildNodes Is Nothing Then
                If CurrentNode Is InitialNode Then
                    Return False
                Else
                    CurrentNode = CurrentNode.ParentNode
                    If CurrentNode Is Nothing Then
                        Return False
                    Else
                        Return MoveNext()
                    End If
                End If
            Else
                ' CurrentChildIdx was set to -1 when this node was entered, so the first increment
                ' selects child 0.
                CurrentNode.CurrentChildIdx += 1
                If CurrentNode.CurrentChildIdx <= CurrentNode.ChildNodes.Count - 1 Then
                    CurrentNode = CurrentNode.ChildNodes(CurrentNode.CurrentChildIdx)
                    CurrentNode.CurrentChildIdx = -1
                    Return True
                Else
                    If CurrentNode Is InitialNode Then
                        Return False
                    Else
                        CurrentNode = CurrentNode.ParentNode
                        If CurrentNode Is Nothing Then
                            Return False
                        Else
                            Return MoveNext()
                        End If
                    End If
                End If
            End If
        End Function

#Region "Determinate dalla implementazione di IDisposable."

        ' Per rilevare chiamate ridondanti
        Private disposedValue As Boolean

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
            End If

            Me.disposedValue = True
        End Sub

        ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello di elementi monouso.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(ByVal disposing As Boolean).
            Dispose(True)
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' One run of consecutive Minutes rows that FillTree treats as a single article or set.
    ''' </summary>
    Private Class ArticleInfo
        Public ArticleName As String
        Public BoundValue As String
        Public FirstLineNr As Integer
        Public LastLineNr As Integer
        ''' <summary>
        ''' A run spanning more than one line is a set; a single-line run is a plain article.
        ''' </summary>
        Public ReadOnly Property IsSet As Boolean
            Get
                Return LastLineNr > FirstLineNr
            End Get
        End Property
        ''' <summary>
        ''' SetDepth of the run's first row, used by SortDbaseAccordingToTree to normalise depths.
        ''' </summary>
        Public SetDepth As Integer
        ''' <summary>
        ''' Node the run was attached to by AddArticle or AddSet.
        ''' </summary>
        Public DbaseNode As DbaseNode
    End Class

    ''' <summary>
    ''' Maps the chosen index field to the Minutes column whose value places each article in the
    ''' tree. That column name is concatenated into FillTree's SQL, so it only ever takes one of
    ''' these fixed names, with Family for any other value.
    ''' </summary>
    Public Sub New(ByVal estimate As Estimate, ByVal TreeStructureBound As QDVDatabase.IndexFields)
        Me.estimate = estimate
        ' The root exists from construction, so enumeration and main-branch lookups work before
        ' FillTree runs.
        MainNode = New DbaseNode(My.Resources.DbaseMain, "")
        MainNode.ChildNodes = New List(Of DbaseNode)
        Nodes.Add(My.Resources.DbaseMain, MainNode)

        Select Case TreeStructureBound
            Case QDVDatabase.IndexFields.Family
                Me.TreeStructureBound = "Family"
            Case QDVDatabase.IndexFields.Manufacturer
                Me.TreeStructureBound = "Manufacturer"
            Case QDVDatabase.IndexFields.Reference
                Me.TreeStructureBound = "Reference"
            Case QDVDatabase.IndexFields.UserDefinedField
                Me.TreeStructureBound = "UserDefinedField"
            Case QDVDatabase.IndexFields.ArticleName
                Me.TreeStructureBound = "InternalArticleName"
            Case Else
                Me.TreeStructureBound = "Family"
        End Select

    End Sub

    Dim TreeStructureBound As String

    Private InitialNode As DbaseNode

    'Imposta un nodo affinchè esso sia il valore su cui partire per le successive iterazioni
    Public Sub SetInitialNodeForIteration(ByVal NodeKey As String)
        ' An unknown key leaves the previous start node in place. The start node affects only the
        ' next enumeration.
        If Nodes.ContainsKey(NodeKey) Then
            InitialNode = Nodes(NodeKey)
        End If
    End Sub

    ''' <summary>
    '''Restituisce un sortedlist contenente il database dell'albero che sta dentro alla commessa corrente
    ''' </summary>
    Private Function GetDatabaseOfEstimateStructure(Optional ByVal OnlyMainLevels As Boolean = False) As SortedList(Of String, String)

        ' Column 0 is read as node key and column 1 as description, starting at row 1, so row 0 is
        ' skipped. Keys come back sorted, a repeated key keeps its first description, and Nothing
        ' is returned when the estimate holds no blob.
        Dim DatabaseOfEstimateStructure As New SortedList(Of String, String)
        Dim BlobOfStructure() As Byte = estimate.GetBlobFromEnviron("#DatabaseOfEstimateTree#", 0, False)
        Dim WBS As IWorkbookSet = Factory.GetWorkbookSet
        If IsNothing(BlobOfStructure) Then
            Return Nothing
        Else
            Dim Wks As IWorksheet = WBS.Workbooks.OpenFromMemory(BlobOfStructure).ActiveWorksheet
            For Row As Integer = 1 To Wks.UsedRange.RowCount - 1
                ' With OnlyMainLevels, a row whose key starts with the greatest key collected so
                ' far is nested under it and is skipped.
                If OnlyMainLevels AndAlso DatabaseOfEstimateStructure.Count > 0 AndAlso Wks.Cells(Row, 0).Text.StartsWith(DatabaseOfEstimateStructure.Keys(DatabaseOfEstimateStructure.Count - 1)) Then
                Else
                    If DatabaseOfEstimateStructure.ContainsKey(Wks.Cells(Row, 0).Text) Then
                    Else
                        DatabaseOfEstimateStructure.Add(Wks.Cells(Row, 0).Text, Wks.Cells(Row, 1).Text)
                    End If
                End If

            Next

            ' A second pass drops any key that starts with the last key kept. Example: keys 01,
            ' 0101 and 02 give 01 and 02.
            If OnlyMainLevels Then
                Dim LowerLevelFound As String = ""
                Dim ResSortedList As New SortedList(Of String, String)
                For Each StringLine As String In DatabaseOfEstimateStructure.Keys
                    If LowerLevelFound = "" OrElse Not StringLine.StartsWith(LowerLevelFound) Then
                        LowerLevelFound = StringLine
                        ResSortedList.Add(StringLine, DatabaseOfEstimateStructure(StringLine))
                    Else

                    End If

                Next
                Return ResSortedList
            End If

        End If
        Return DatabaseOfEstimateStructure
    End Function

    ''' <summary>
    ''' Rebuilds all tree state from scratch, so it can be called again after the Minutes rows
    ''' change.
    ''' </summary>
    Public Sub FillTree()

        Nodes.Clear()
        AddStack.Clear()
        NamedArticles.Clear()
        NotNamedArticles.Clear()
        _TreeDefined = False

        MainNode = New DbaseNode(My.Resources.DbaseMain, "")
        MainNode.ChildNodes = New List(Of DbaseNode)
        Nodes.Add(My.Resources.DbaseMain, MainNode)


        Dim ArticlesPerBV As New SortedList(Of String, SortedList(Of String, ArticleInfo))


        ' Creo l'albero solo se sono ancora in tempo, altrimenti degenera.
        Dim DatabaseOfEstimateStructure As SortedList(Of String, String) = GetDatabaseOfEstimateStructure(False)
        ' An absent or empty structure leaves the tree undefined. In that case names are not
        ' renamed, not-named runs are dropped, and every named run becomes a set directly under
        ' MainNode.
        If DatabaseOfEstimateStructure Is Nothing OrElse DatabaseOfEstimateStructure.Count = 0 Then
            _TreeDefined = False
        Else
            _TreeDefined = True
        End If

        ' Only the outermost caller owns the transaction. It is begun, committed and rolled back
        ' here only when none was pending.
        Dim StartTransaction As Boolean = Not estimate.IsTransactionPending

        If StartTransaction Then estimate.BeginTransaction("DbaseTree1", False)

        Dim cmd As New SQLiteCommand("", estimate.EstimateConnection)
        Dim da As New SQLiteDataAdapter(cmd)
        Dim dt As New DataTable

        Try

            If Me.TreeDefined Then

                ' Finds InternalArticleName values shared by more than one row of the current
                ' progress statement. These are renamed before the tree is built, because
                ' NamedArticles and the node lists key by name.
                cmd.CommandText = "Select InternalArticleName from Minutes Where ProgressStatementItBelongs = " & estimate.ProgressStatement & " AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND InternalArticleName <> '' Group BY InternalArticleName Having Count(*) > 1"
                da.Fill(dt)

                Dim AllArticles As String = ""
                For Each dr As DataRow In dt.Rows
                    Dim doubleArticle As String = dr("InternalArticleName")
                    ' Rows holding the duplicated name, oldest AlterDate first; the first row
                    ' keeps the name.
                    cmd.CommandText = "Select RowID from Minutes Where ProgressStatementItBelongs = " & estimate.ProgressStatement & " AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' And InternalArticleName = @ArticleName Order By AlterDate"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@ArticleName", doubleArticle)
                    Dim dt1 As New DataTable
                    da.Fill(dt1)

                    ' Collects names already of the form name# followed by anything, so new
                    ' suffixes skip them.
                    cmd.CommandText = "Select InternalArticleName from Minutes Where ProgressStatementItBelongs = " & estimate.ProgressStatement & " AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' And InternalArticleName Like @ArticlePattern"
                    cmd.Parameters.AddWithValue("@ArticlePattern", doubleArticle & "#%")
                    Dim dt2 As New DataTable
                    da.Fill(dt2)

                    Dim gia_presenti As New List(Of String)

                    For Each dr2 As DataRow In dt2.Rows
                        gia_presenti.Add(dr2("InternalArticleName"))
                    Next

                    ' Example: if A occurs three times and A#2 already exists, the second and
                    ' third rows by AlterDate become A#3 and A#4.
                    Dim progressivo As Integer = 2

                    For i = 1 To dt1.Rows.Count - 1
                        While gia_presenti.Contains(doubleArticle & "#" & progressivo)
                            progressivo += 1
                        End While
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@NewArticleName", doubleArticle & "#" & progressivo)
                        cmd.CommandText = "Update Minutes Set InternalArticleName = @NewArticleName Where RowID = " & dt1.Rows(i)("RowID")
                        cmd.ExecuteNonQuery()
                        progressivo += 1
                    Next

                    If AllArticles = "" Then
                        AllArticles = doubleArticle
                    Else
                        AllArticles &= ", " & doubleArticle
                    End If

                Next

                ' Tells the user which names were renamed, as one comma-separated list.
                If AllArticles <> "" Then
                    AllArticles = String.Format(My.Resources.DoubleArticles, vbCrLf, AllArticles)
                    Common.MyMsgBoxForAPI(AllArticles, MsgBoxStyle.Exclamation, My.Resources.DoubleArticlesTitle, 0)
                End If

            End If

            cmd.Parameters.Clear()
            ' Reads every numbered row in line order together with the bound column; the run
            ' grouping below depends on that order.
            cmd.CommandText = "Select InternalArticleName, LineNumber, SetDepth, " & TreeStructureBound & " from Minutes where ProgressStatementItBelongs = " & estimate.ProgressStatement & " And TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND LineNumber > 0 Order By LineNumber"
            dt.Clear()
            da.Fill(dt)

            ' PreviousSetDepth is the SetDepth of the previous row. PreviousBoundValue holds the
            ' SetDepth of the open run's first row.
            Dim PreviousSetDepth As Integer = 0
            Dim PreviousBoundValue As Integer = 0

            Dim CurrentBoundValue As String = ""
            Dim CurrentArticleName As String = ""
            Dim CurrentFirstLineNr As Integer = 0
            Dim LastLineNr As Integer = 0
            For Each dr As DataRow In dt.Rows
                Dim SetDepth As Integer = dr("SetDepth")
                Dim InternalArticleName As String = dr("InternalArticleName")
                Dim BoundValue As String = dr(Me.TreeStructureBound)

                LastLineNr = dr("LineNumber")

                If SetDepth >= 2 AndAlso SetDepth > PreviousBoundValue AndAlso SetDepth <= PreviousSetDepth + 1 Then
                    'Set continuo.
                Else
                    If CurrentArticleName <> "" Then
                        Dim ArtInfo As New ArticleInfo
                        ArtInfo.ArticleName = CurrentArticleName
                        ArtInfo.BoundValue = CurrentBoundValue
                        ArtInfo.FirstLineNr = CurrentFirstLineNr
                        ' The closed run ends on the line before the current row, which takes line
                        ' numbers as consecutive.
                        ArtInfo.LastLineNr = LastLineNr - 1
                        ArtInfo.SetDepth = PreviousBoundValue
                        If CurrentArticleName = "<#NotNamed#>" Then
                            If Me.TreeDefined Then
                                Me.NotNamedArticles.Add(ArtInfo)
                            End If
                        Else
                            ' A name seen again later keeps only its first run.
                            If Not Me.NamedArticles.ContainsKey(CurrentArticleName) Then
                                Me.NamedArticles.Add(CurrentArticleName, ArtInfo)
                                If Not ArticlesPerBV.ContainsKey(CurrentBoundValue) Then
                                    ArticlesPerBV.Add(CurrentBoundValue, New SortedList(Of String, ArticleInfo))
                                End If
                                ArticlesPerBV(CurrentBoundValue).Add(CurrentArticleName, ArtInfo)
                            End If
                        End If

                        CurrentArticleName = ""
                    End If
                End If

                ' Opens a run at this row; rows with no InternalArticleName all share the NotNamed
                ' marker.
                If CurrentArticleName = "" Then
                    If InternalArticleName <> "" Then
                        CurrentArticleName = InternalArticleName
                    Else
                        CurrentArticleName = "<#NotNamed#>"
                    End If
                    CurrentFirstLineNr = LastLineNr
                    PreviousBoundValue = SetDepth

                    ' Without a tree, CurrentBoundValue stays empty, so all runs are grouped under
                    ' one empty key.
                    If Me.TreeDefined Then CurrentBoundValue = BoundValue

                End If

                PreviousSetDepth = SetDepth

            Next

            ' Closes the last run, which ends on the last row read rather than the line before it.
            If CurrentArticleName <> "" Then
                Dim ArtInfo As New ArticleInfo
                ArtInfo.ArticleName = CurrentArticleName
                ArtInfo.BoundValue = CurrentBoundValue
                ArtInfo.FirstLineNr = CurrentFirstLineNr
                ArtInfo.LastLineNr = LastLineNr
                ArtInfo.SetDepth = PreviousBoundValue
                If CurrentArticleName = "<#NotNamed#>" Then
                    If Me.TreeDefined Then
                        Me.NotNamedArticles.Add(ArtInfo)
                    End If
                Else
                    If Not Me.NamedArticles.ContainsKey(CurrentArticleName) Then
                        Me.NamedArticles.Add(CurrentArticleName, ArtInfo)

                        If Not ArticlesPerBV.ContainsKey(CurrentBoundValue) Then
                            ArticlesPerBV.Add(CurrentBoundValue, New SortedList(Of String, ArticleInfo))
                        End If
                        ArticlesPerBV(CurrentBoundValue).Add(CurrentArticleName, ArtInfo)

                    End If
                End If
            End If


            ' Both ArticlesPerBV and the structure keys are sorted. The scan therefore resumes at
            ' startIdx for each article, and lastIdx makes each structure node get added once, in
            ' key order, with parents before children.
            Dim startIdx As Integer = 0
            Dim lastIdx As Integer = -1

            For Each BValue As String In ArticlesPerBV.Keys

                For Each ArtInfo As ArticleInfo In ArticlesPerBV(BValue).Values
                    If Me.TreeDefined Then
                        For idx As Integer = startIdx To DatabaseOfEstimateStructure.Count - 1

                            ' Each structure key that prefixes the bound value is an ancestor
                            ' level and is added as a node. Example: keys 01, 0101 and 0102 with
                            ' bound value 0101 add 01, then 0101, and stop at 0102, which sorts
                            ' after the value.
                            If BValue.StartsWith(DatabaseOfEstimateStructure.Keys(idx)) Then
                                If (idx > lastIdx) Then
                                    Me.AddNode(DatabaseOfEstimateStructure.Keys(idx), DatabaseOfEstimateStructure.Values(idx))
                                    lastIdx = idx
                                End If
                                startIdx = idx
                            ElseIf BValue < DatabaseOfEstimateStructure.Keys(idx) Then
                                Exit For
                            End If
                        Next
                    End If

                    ' Sets go into the node's Sets list and single-line articles into its Articles
                    ' list; without a tree everything is treated as a set. The parent is the
                    ' deepest node on AddStack whose key prefixes the bound value, or MainNode.
                    If ArtInfo.IsSet OrElse Not Me.TreeDefined Then
                        Me.AddSet(ArtInfo.BoundValue, ArtInfo.ArticleName)
                    Else
                        Me.AddArticle(ArtInfo.BoundValue, ArtInfo.ArticleName)
                    End If

                Next
            Next

            If StartTransaction Then
                estimate.CommitTransaction(False, False)
            End If

        Catch ex As Exception
            ' Any failure rolls back the renames when this method owns the transaction. It is then
            ' rethrown to the caller.
            If StartTransaction Then
                estimate.RollbackTransaction(False)
            End If
            Throw
        Finally
            cmd.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Rewrites LineNumber so rows follow tree order: all not-named runs first, then each node's
    ''' articles and then its sets, in enumeration order. It also sets plain articles to depth 0 and
    ''' shifts each set to start at depth 1. Returns whether any row changed, and returns False at
    ''' once when no tree is defined.
    ''' </summary>
    Public Function SortDbaseAccordingToTree() As Boolean


        If Not Me.TreeDefined Then
            Return False
        End If
        'Scivolo verso valle tutti gli articoli non nominati

        Dim StartTransaction As Boolean = Not estimate.IsTransactionPending
        If StartTransaction Then estimate.BeginTransaction("DbaseTree1", False)

        Dim cmd As New SQLiteCommand("", estimate.EstimateConnection)
        Dim cmd2 As New SQLiteCommand("", estimate.EstimateConnection)
        Dim cmd3 As New SQLiteCommand("", estimate.EstimateConnection)
        Dim da As New SQLiteDataAdapter(cmd)
        Dim dt As New DataTable

        Dim datachanged As Boolean = False

        Try

            Dim NewLineNr As Integer = 1


            ' Moves a range of rows by @Delta. It is always run with 100000 plus the offset, so
            ' moved rows sit above 100000 while other rows still hold their old numbers; the final
            ' update takes 100000 off again.
            cmd.CommandText = "Update Minutes Set Linenumber = Linenumber + @Delta Where ProgressStatementItBelongs = " & estimate.ProgressStatement & " AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND LineNumber >= @OldLineNumberStart AND LineNumber <= @OldLineNumberEnd"
            Common.AddParameter2Cmd(cmd, "@OldLineNumberStart", DbType.Int32, 4, 0)
            Common.AddParameter2Cmd(cmd, "@OldLineNumberEnd", DbType.Int32, 4, 0)
            Common.AddParameter2Cmd(cmd, "@Delta", DbType.Int32, 4, 0)

            ' Gives a plain article's single row depth 0.
            cmd2.CommandText = "Update Minutes Set SetDepth = 0 Where ProgressStatementItBelongs = " & estimate.ProgressStatement & " AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND LineNumber = @OldLineNumber"
            Common.AddParameter2Cmd(cmd2, "@OldLineNumber", DbType.Int32, 4, 0)

            ' Shifts a set's depths by its first row's depth minus one, so the first row gets
            ' depth 1.
            cmd3.CommandText = "Update Minutes Set SetDepth = SetDepth - @Delta Where ProgressStatementItBelongs = " & estimate.ProgressStatement & " AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND LineNumber >= @OldLineNumberStart AND LineNumber <= @OldLineNumberEnd"
            Common.AddParameter2Cmd(cmd3, "@OldLineNumberStart", DbType.Int32, 4, 0)
            Common.AddParameter2Cmd(cmd3, "@OldLineNumberEnd", DbType.Int32, 4, 0)
            Common.AddParameter2Cmd(cmd3, "@Delta", DbType.Int32, 4, 0)

            ' Rows are moved in batches. FirstLineToBeOffset to LastLineToBeOffset are consecutive
            ' old line numbers that all need the same CurrentOffset, and a batch is written only
            ' when the offset changes or at the end.
            Dim FirstLineToBeOffset As Integer = 0
            Dim LastLineToBeOffset As Integer = 0
            Dim CurrentOffset As Integer = 0

            For Each ArtInfo As ArticleInfo In Me.NotNamedArticles

                ' Depth updates address the run by its old line numbers. They run before the run's
                ' own rows are flushed, while those rows still hold those numbers.
                If Not ArtInfo.IsSet Then
                    If ArtInfo.SetDepth <> 0 Then
                        cmd2.Parameters("@OldLineNumber").Value = ArtInfo.FirstLineNr
                        cmd2.ExecuteNonQuery()
                        datachanged = True
                    End If
                ElseIf ArtInfo.SetDepth <> 1 Then
                    cmd3.Parameters("@OldLineNumberStart").Value = ArtInfo.FirstLineNr
                    cmd3.Parameters("@OldLineNumberEnd").Value = ArtInfo.LastLineNr
                    cmd3.Parameters("@Delta").Value = ArtInfo.SetDepth - 1
                    cmd3.ExecuteNonQuery()
                    datachanged = True
                End If

                For i As Integer = ArtInfo.FirstLineNr To ArtInfo.LastLineNr
                    If NewLineNr <> i + CurrentOffset Then
                        ' A batch with offset 0 already sits at its new numbers and is not
                        ' written.
                        If FirstLineToBeOffset > 0 AndAlso CurrentOffset <> 0 Then
                            cmd.Parameters("@OldLineNumberStart").Value = FirstLineToBeOffset
                            cmd.Parameters("@OldLineNumberEnd").Value = LastLineToBeOffset
                            cmd.Parameters("@Delta").Value = 100000 + CurrentOffset
                            cmd.ExecuteNonQuery()
                            datachanged = True
                        End If
                        FirstLineToBeOffset = i
                        CurrentOffset = NewLineNr - i
                    End If
                    LastLineToBeOffset = i
                    NewLineNr += 1
                Next

                ' Keeps the in-memory range in step with the rows' new numbers for later lookups.
                If CurrentOffset <> 0 Then
                    ArtInfo.FirstLineNr += CurrentOffset
                    ArtInfo.LastLineNr += CurrentOffset
                End If

            Next

            ' Walks from MainNode, or from a node set by SetInitialNodeForIteration if one is
            ' pending.
            For Each n As DbaseNode In Me

                If Not n.Articles Is Nothing Then

                    For Each ArticleName As String In n.Articles
                        If Me.NamedArticles(ArticleName).SetDepth <> 0 Then
                            cmd2.Parameters("@OldLineNumber").Value = Me.NamedArticles(ArticleName).FirstLineNr
                            cmd2.ExecuteNonQuery()
                            datachanged = True
                        End If

                        For i As Integer = Me.NamedArticles(ArticleName).FirstLineNr To Me.NamedArticles(ArticleName).LastLineNr
                            If NewLineNr <> i + CurrentOffset Then
                                If FirstLineToBeOffset > 0 AndAlso CurrentOffset <> 0 Then
                                    cmd.Parameters("@OldLineNumberStart").Value = FirstLineToBeOffset
                                    cmd.Parameters("@OldLineNumberEnd").Value = LastLineToBeOffset
                                    cmd.Parameters("@Delta").Value = 100000 + CurrentOffset
                                    cmd.ExecuteNonQuery()
                                    datachanged = True
                                End If
                                FirstLineToBeOffset = i
                                CurrentOffset = NewLineNr - i
                            End If
                            LastLineToBeOffset = i
                            NewLineNr += 1
                        Next
                        If CurrentOffset <> 0 Then
                            Me.NamedArticles(ArticleName).FirstLineNr += CurrentOffset
                            Me.NamedArticles(ArticleName).LastLineNr += CurrentOffset
                        End If
                    Next
                End If

                ' A node's sets follow its articles, matching the first and last entries
                ' GetLineNrsFromArticleName picks for a branch.
                If Not n.Sets Is Nothing Then

                    For Each ArticleName As String In n.Sets
                        If Me.NamedArticles(ArticleName).SetDepth <> 1 Then
                            cmd3.Parameters("@OldLineNumberStart").Value = Me.NamedArticles(ArticleName).FirstLineNr
                            cmd3.Parameters("@OldLineNumberEnd").Value = Me.NamedArticles(ArticleName).LastLineNr
                            cmd3.Parameters("@Delta").Value = Me.NamedArticles(ArticleName).SetDepth - 1
                            cmd3.ExecuteNonQuery()
                            datachanged = True
                        End If

                        For i As Integer = Me.NamedArticles(ArticleName).FirstLineNr To Me.NamedArticles(ArticleName).LastLineNr
                            If NewLineNr <> i + CurrentOffset Then
                                If FirstLineToBeOffset > 0 AndAlso CurrentOffset <> 0 Then
                                    cmd.Parameters("@OldLineNumberStart").Value = FirstLineToBeOffset
                                    cmd.Parameters("@OldLineNumberEnd").Value = LastLineToBeOffset
                                    cmd.Parameters("@Delta").Value = 100000 + CurrentOffset
                                    cmd.ExecuteNonQuery()
                                    datachanged = True
                                End If
                                FirstLineToBeOffset = i
                                CurrentOffset = NewLineNr - i
                            End If
                            LastLineToBeOffset = i
                            NewLineNr += 1
                        Next
                        If CurrentOffset <> 0 Then
                            Me.NamedArticles(ArticleName).FirstLineNr += CurrentOffset
                            Me.NamedArticles(ArticleName).LastLineNr += CurrentOffset
                        End If
                    Next
                End If

            Next

            ' Flushes the final batch.
            If FirstLineToBeOffset > 0 AndAlso CurrentOffset <> 0 Then
                cmd.Parameters("@OldLineNumberStart").Value = FirstLineToBeOffset
                cmd.Parameters("@OldLineNumberEnd").Value = LastLineToBeOffset
                cmd.Parameters("@Delta").Value = 100000 + CurrentOffset
                cmd.ExecuteNonQuery()
                datachanged = True
            End If

            ' Brings every parked row back down. Unmoved rows are left alone as long as their
            ' numbers do not exceed 100000.
            cmd.CommandText = "Update Minutes Set LineNumber = LineNumber - 100000 Where ProgressStatementItBelongs = " & estimate.ProgressStatement & " AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND LineNumber > 100000"
            cmd.ExecuteNonQuery()

            If StartTransaction Then
                estimate.CommitTransaction(False, False)
            End If

        Catch ex As Exception
            ' Any failure undoes the renumbering when this method owns the transaction, and the
            ' exception is rethrown.
            If StartTransaction Then
                estimate.RollbackTransaction(False)
            End If
            Throw
        Finally
            cmd.Dispose()
            cmd2.Dispose()
            cmd3.Dispose()
        End Try

        Return datachanged

    End Function


    ''' <summary>
    ''' Restituisce una stringa che rappresenta l'elemento dell'albero in cui si trova la linea riferita alla commessa di quel numero di linea
    ''' </summary>
    Public Function GetArticleNameFromLineNr(ByVal LineNumber As Integer) As String

        ' Returns a selection key. This is #NotNamed# for a line in a not-named run, or the name
        ' itself for a set (or any named run without a tree). It is #Articles# or #Branch# plus a
        ' node key for a plain article, and the main branch when nothing matches.
        ' GetLineNrsFromArticleName accepts the same forms.
        For Each ArtInfo As ArticleInfo In Me.NotNamedArticles
            If ArtInfo.FirstLineNr <= LineNumber AndAlso ArtInfo.LastLineNr >= LineNumber Then
                Return "#NotNamed#"
            End If
        Next

        Dim FinalArticleName As String = ""
        For Each ArticleName As String In Me.NamedArticles.Keys

            With Me.NamedArticles(ArticleName)
                If Not .FirstLineNr > LineNumber AndAlso Not .LastLineNr < LineNumber Then
                    ' A plain article maps to its node: #Articles# when that node also holds sets,
                    ' otherwise #Branch#.
                    If Not .IsSet AndAlso Me.TreeDefined Then
                        FinalArticleName = ArticleName
                        Exit For
                    Else
                        Return ArticleName
                    End If
                End If
            End With
        Next
        If FinalArticleName <> "" Then
            ' Searches the whole tree unless a start node is pending.
            For Each n As DbaseNode In Me
                If Not n.Articles Is Nothing Then
                    If n.Articles.Contains(FinalArticleName) Then
                        If Not n.Sets Is Nothing AndAlso n.Sets.Count > 0 Then
                            Return "#Articles#" & n.Key
                        Else
                            Return "#Branch#" & n.Key
                        End If
                    End If
                End If
            Next
        End If
        Return "#Branch#" & My.Resources.DbaseMain
    End Function

    ''' <summary>
    '''Restituisce la prima e l'ultima linea del dbase per una determinata commessa
    ''' </summary>
    Public Sub GetLineNrsFromArticleName(ByRef ArticleName As String, ByRef FirstLineNr As Integer, ByRef LastLineNr As Integer)
        ' Resolves a key in the forms returned by GetArticleNameFromLineNr to a line range. On
        ' failure, and for the main branch, both lines become -1 and ArticleName is reset to the
        ' main branch key.
        If ArticleName <> "#Branch#" & My.Resources.DbaseMain Then
            If ArticleName.StartsWith("#Branch#") Then
                ' Substring(8) strips #Branch#. An unknown key yields Nothing, which makes the
                ' walk below cover the whole tree.
                Dim StartNode As DbaseNode = Me.GetNode(ArticleName.Substring(8))

                Me.InitialNode = StartNode

                Dim FirstArticleName As String = ""
                Dim LastArticleName As String = ""

                ' The range runs from the first article of the first node holding any entry (its
                ' first set if it has no articles). It ends at the last set of the last such node
                ' (its last article if it has no sets).
                For Each Node As DbaseNode In Me

                    If Not Node.Articles Is Nothing AndAlso Node.Articles.Count > 0 AndAlso FirstArticleName = "" Then
                        FirstArticleName = Node.Articles(0)
                    End If
                    If Not Node.Sets Is Nothing AndAlso Node.Sets.Count > 0 AndAlso FirstArticleName = "" Then
                        FirstArticleName = Node.Sets(0)
                    End If

                    If Not Node.Articles Is Nothing AndAlso Node.Articles.Count > 0 Then
                        LastArticleName = Node.Articles(Node.Articles.Count - 1)
                    End If
                    If Not Node.Sets Is Nothing AndAlso Node.Sets.Count > 0 Then
                        LastArticleName = Node.Sets(Node.Sets.Count - 1)
                    End If
                Next
                Dim lnr_f As Integer
                Dim lnr_l As Integer

                ' Each end is resolved by calling this method on a single name. A -1 from either
                ' call leaves the branch unresolved, so it falls through to the -1 result.
                GetLineNrsFromArticleName(FirstArticleName, lnr_f, lnr_l)
                If lnr_f > 0 Then
                    FirstLineNr = lnr_f
                    GetLineNrsFromArticleName(LastArticleName, lnr_f, lnr_l)
                    If lnr_l > 0 Then
                        LastLineNr = lnr_l
                        Exit Sub
                    End If
                End If
            ElseIf ArticleName.StartsWith("#Articles#") Then
                ' Substring(10) strips #Articles#; the range covers only the node's articles, from
                ' the first to the last.
                Dim n As DbaseNode = Me.GetNode(ArticleName.Substring(10))
                If Not n Is Nothing AndAlso n.Articles.Count > 0 Then
                    Dim FirstArticleName As String = n.Articles(0)
                    Dim LastArticleName As String = n.Articles(n.Articles.Count - 1)
                    Dim lnr_f As Integer
                    Dim lnr_l As Integer
                    GetLineNrsFromArticleName(FirstArticleName, lnr_f, lnr_l)
                    If lnr_f > 0 Then
                        FirstLineNr = lnr_f
                        GetLineNrsFromArticleName(LastArticleName, lnr_f, lnr_l)
                        If lnr_l > 0 Then
                            LastLineNr = lnr_l
                            Exit Sub
                        End If
                    End If
                End If
            ElseIf ArticleName.StartsWith("#NotNamed#") AndAlso Me.HasNotNamedArticles Then

                ' Reached only when not-named runs exist.
                Me.GetNotNamedLineNrs(FirstLineNr, LastLineNr)
                Exit Sub
            ElseIf Me.NamedArticles.ContainsKey(ArticleName) Then
                FirstLineNr = Me.NamedArticles(ArticleName).FirstLineNr
                LastLineNr = Me.NamedArticles(ArticleName).LastLineNr
                Exit Sub
            End If

        End If
        FirstLineNr = -1
        LastLineNr = -1
        ArticleName = "#Branch#" & My.Resources.DbaseMain
    End Sub

    Public Function ContainsArticle(ByVal ArticleName) As Boolean
        Return NamedArticles.ContainsKey(ArticleName)
    End Function

    Public ReadOnly Property HasNotNamedArticles As Boolean
        Get
            Return NotNamedArticles.Count > 0
        End Get
    End Property

    ''' <summary>
    '''Restituisce la prima e l'ultima linea del dbase per la prima serie di articoli non nominati
    ''' </summary>
    Private Sub GetNotNamedLineNrs(ByRef FirstLineNr As Integer, ByRef LastLineNr As Integer)
        ' The span runs from the first not-named run's first line to the last one's last line, so
        ' it includes any named rows lying between them.
        If NotNamedArticles.Count > 0 Then
            FirstLineNr = NotNamedArticles(0).FirstLineNr
            LastLineNr = NotNamedArticles(NotNamedArticles.Count - 1).LastLineNr
        Else
            FirstLineNr = -1
            LastLineNr = -1
        End If

    End Sub

    ''' <summary>
    ''' Restituisce un dbasenode a seconda del nodekey passato
    ''' </summary>
    Public Function GetNode(ByVal NodeKey) As DbaseNode
        If Nodes.ContainsKey(NodeKey) Then
            GetNode = Nodes(NodeKey)
        Else
            GetNode = Nothing
        End If
    End Function

    ''' <summary>
    ''' Pops stack keys that are not prefixes of Key, so the top is the deepest open node containing
    ''' it. Example: a stack of 01 and 0101 with key 0102 pops 0101 and returns node 01. Only nodes
    ''' are pushed, so articles and sets never become parents.
    ''' </summary>
    Private Function HandleStackAndReturnParentNode(Key As String, IsNode As Boolean) As DbaseNode
        While AddStack.Count > 0 AndAlso Not Key.StartsWith(AddStack.Peek)
            AddStack.Pop()
        End While
        Dim ParentNode As DbaseNode
        If AddStack.Count = 0 Then
            ParentNode = MainNode
        Else
            ParentNode = Nodes(AddStack.Peek)
        End If

        If IsNode Then AddStack.Push(Key)
        Return ParentNode
    End Function

    Private Sub AddNode(Key As String, Description As String)
        ' A key already present is ignored, so repeated calls do not duplicate nodes.
        If Not Nodes.ContainsKey(Key) Then
            Dim node As New DbaseNode(Key, Description)
            Nodes.Add(Key, node)

            Dim ParentNode As DbaseNode = HandleStackAndReturnParentNode(Key, True)

            If Not ParentNode Is Nothing Then
                If ParentNode.ChildNodes Is Nothing Then
                    ParentNode.ChildNodes = New List(Of DbaseNode)
                End If
                ParentNode.ChildNodes.Add(node)
                node.ParentNode = ParentNode
            End If
        End If

    End Sub

    ''' <summary>
    ''' Adds the name to the Articles list of the node chosen from the stack, ignoring repeats, and
    ''' links the ArticleInfo back to that node.
    ''' </summary>
    Private Sub AddArticle(NodeKey As String, ArticleName As String)
        Dim ParentNode As DbaseNode = HandleStackAndReturnParentNode(NodeKey, False)

        If ParentNode.Articles Is Nothing Then
            ParentNode.Articles = New List(Of String)
        End If
        If Not ParentNode.Articles.Contains(ArticleName) Then
            ParentNode.Articles.Add(ArticleName)
        End If
        If Me.NamedArticles.ContainsKey(ArticleName) Then
            Me.NamedArticles(ArticleName).DbaseNode = ParentNode
        End If
    End Sub

    ''' <summary>
    ''' Same as AddArticle, but for the node's Sets list.
    ''' </summary>
    Private Sub AddSet(NodeKey As String, SetName As String)
        Dim ParentNode As DbaseNode = HandleStackAndReturnParentNode(NodeKey, False)

        If ParentNode.Sets Is Nothing Then
            ParentNode.Sets = New List(Of String)
        End If
        If Not ParentNode.Sets.Contains(SetName) Then
            ParentNode.Sets.Add(SetName)
        End If
        If Me.NamedArticles.ContainsKey(SetName) Then
            Me.NamedArticles(SetName).DbaseNode = ParentNode
        End If
    End Sub

    ''' <summary>
    ''' Unknown names count as not a set.
    ''' </summary>
    Public Function IsSet(ByVal ArticleName As String) As Boolean
        If Not Me.NamedArticles.ContainsKey(ArticleName) Then
            Return False
        Else
            Return Me.NamedArticles(ArticleName).IsSet
        End If
    End Function

    ''' <summary>
    ''' Each call makes a new walker that takes over any pending start node.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator(Of DbaseNode) Implements IEnumerable(Of DbaseNode).GetEnumerator
        Return New MyEnumerator(Me)
    End Function

    Private Function IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return New MyEnumerator(Me)
    End Function

End Class
End Namespace
