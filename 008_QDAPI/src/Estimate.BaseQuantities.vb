' Computes, for the current progress statement, how much of each line of the internal articles
' (the Minutes rows with the 'YYYYYYYYYYYYYYYYYYYYYYYY' TaskIndex) is consumed by the task lines
' that reference those articles, following nested article references recursively.
' AdaptQuantitiesInBase first sets zero header quantities to 1, then totals the referencing
' quantities through AdaptQuantitiesInBasePart into per-line arrays and writes them to the
' QuantityInBase columns. CreateBaseTable instead fills a temporary Base table with one scaled
' quantity per referencing task line and internal-article RowID, using CreateBaseTablePart. Both
' recursive helpers keep Static state between calls and read line ranges from DbaseRows, which
' PrepareDbaseRefs must load first. The remaining members push global variables into workbook
' names, reset the collapsed-group calculation queries and read a BoQ task's unit and description.
Imports System.Globalization
Imports System.Text
Imports QDAPI.Common
Imports QDAPI.BlobManager
Imports System.Data.SQLite

Imports DocumentFormat.OpenXml
Imports SpreadsheetGear
Imports QDAPI.LocaliseUserSettingsAPI

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

    ''' <summary>
    ''' Expands one internal article into Sums, indexed by LineNumber. The first row of the
    ''' article's line range gives the divisor, and every row in the range, the first included,
    ''' either recurses into the article it references or adds Quantity * lineQty / headerQty to its
    ''' own line. Example: Quantity 10, header quantity 2 and a plain line of quantity 3 add 15 to
    ''' that line's slot, while a referencing line of quantity 4 recurses with 20.
    ''' </summary>
    Private Sub AdaptQuantitiesInBasePart(ArticleName As String, Quantity As Double, Sums() As Double, level As Integer)
        'Appelée récursivement à partir de AdaptQuantitiesInBase()
        Static ArticlesCalculated As List(Of String)
        ' Cached across calls and rebuilt only when EstimateConnection has changed, so the
        ' parameters are added just once per connection.
        Static CmdReference As SQLiteCommand

        ' A level-1 call starts a new expansion chain; deeper calls share this list.
        If level = 1 Then ArticlesCalculated = New List(Of String)

        ' An article already on the current chain is skipped and contributes nothing, which stops
        ' a cycle of references (A uses B, B uses A) from recursing forever.
        If Not ArticlesCalculated.Contains(ArticleName) Then

            ArticlesCalculated.Add(ArticleName)

            If CmdReference Is Nothing OrElse CmdReference.Connection IsNot EstimateConnection Then
                CmdReference = _
                New SQLiteCommand("Select Quantity, ReferenceToInternalArticle, LineNumber" & _
                                " FROM Minutes Where ProgressStatementItBelongs = @ProgressStatementItBelongs AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY'" & _
                                " AND LineNumber >= @MinLineNr AND LineNumber <= @MaxLineNr" & _
                                " Order by LineNumber", EstimateConnection)
                AddParameter2Cmd(CmdReference, "@MinLineNr", DbType.Int32, 4, 0)
                AddParameter2Cmd(CmdReference, "@MaxLineNr", DbType.Int32, 4, 0)
                AddParameter2Cmd(CmdReference, "@ProgressStatementItBelongs", DbType.Int32, 4, 0)
            End If

            Dim IntQuantityHere As Double

            ' Articles unknown to DbaseRows contribute nothing to Sums.
            If DbaseRows.ContainsKey(ArticleName) Then
                CmdReference.Parameters("@MinLineNr").Value = DbaseRows.Item(ArticleName).MinLineNr
                CmdReference.Parameters("@MaxLineNr").Value = DbaseRows.Item(ArticleName).MaxLineNr
                CmdReference.Parameters("@ProgressStatementItBelongs").Value = TheCurrentProgressStatement

                Dim DtMinutesInternal As New DataTable
                Dim dataAdapterInternal = New SQLiteDataAdapter(CmdReference)
                dataAdapterInternal.Fill(DtMinutesInternal)
                For i = 0 To DtMinutesInternal.Rows.Count - 1
                    With DtMinutesInternal.Rows(i)
                        ' Rows come back ordered by LineNumber, so row 0 is the article's first
                        ' line, and its quantity is the base that every other line is scaled
                        ' against.
                        If i = 0 Then IntQuantityHere = CDbl(.Item("Quantity"))
                        If .Item("ReferenceToInternalArticle") <> "" Then
                            ' The scaled quantity passes down the chain: nested factors multiply,
                            ' so an article used twice per unit inside one used 5 times receives
                            ' 10 times the caller's quantity.
                            AdaptQuantitiesInBasePart(.Item("ReferenceToInternalArticle"), Quantity * .Item("Quantity") / IntQuantityHere, Sums, level + 1)
                        ElseIf IntQuantityHere <> 0 Then
                            '** Attention... On doit tenir compte des fiches uniquement constituées d'une sous-fiche : Mettre à jour QuantityInbase dans TOUTES les minutes de la sous-fiche (pas seulement les lignes non calculées)
                            Sums(.Item("LineNumber")) += Quantity * .Item("Quantity") / IntQuantityHere
                        End If
                    End With
                Next
            End If
            ' Removing the name after the expansion lets another branch reach the same article
            ' again. Shared sub-articles are therefore counted once per path, and only true cycles
            ' are cut off.
            ArticlesCalculated.Remove(ArticleName)
        End If
    End Sub

    ''' <summary>
    ''' Recomputes QuantityInBase, QuantityInBaseOfOptions and QuantityInBaseFromHat for every
    ''' internal-article line. Step 1 sets zero header quantities to 1. Step 2 expands the
    ''' referencing totals into three arrays, one each for base, options and hat. Step 3 writes
    ''' every line from 1 up to the highest LineNumber.
    ''' </summary>
    Private Sub AdaptQuantitiesInBase()
        '1°) On commence par calculer la quantité V300,V400 et V800 pour la totalité de la fiche principale (y compris lignes restées à 0)
        '2°) Ensuite on calcule la Quantity in Base pour les lignes n'ayant ps une quantité à 0
        If DatabaseOfEstimate Then

            ' A transaction is opened only when none is active, and the Finally commits it only
            ' when it was opened here; a caller's transaction is left for the caller to commit.
            Dim CurrentTransactionWasLaunchedHere As Boolean = False
            If CurrentTransaction Is Nothing OrElse CurrentTransaction.Connection Is Nothing Then BeginTransaction("Estimate11", False) : CurrentTransactionWasLaunchedHere = True
            Try
                '**Make sure the current Dbase is loaded
                PrepareDbaseRefs()

                '1°) Calcul des quantités de 1ères lignes idem dans fiches internes
                Dim CmdMinutes = _
                New SQLiteCommand("", EstimateConnection)

                ' The plain Quantity column can be filtered directly in Minutes. With any of the
                ' throughput or factor options, the QuantityRep value is read through the
                ' QtyInBase view, built from the fields collected below.
                If QuantityRep = "Quantity" AndAlso Not mustHandleThroughPut AndAlso Not mustHandleQuantityFactor AndAlso Not mustHandleLocalThroughput Then
                    CmdMinutes.CommandText = "Select LineNumber From Minutes where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND InternalArticleName <> '' AND " & QuantityRep & " = 0 ORDER BY LineNumber DESC"
                Else
                    Dim Fields = New Dictionary(Of String, Integer)
                    Fields.Add(QuantityRep, 0)
                    Fields.Add("InternalArticleName", 0)
                    If mustHandleThroughPut Then Fields.Add("THROUGHPUT_PACE", 0)
                    If mustHandleQuantityFactor Then
                        Fields.Add("QUANTITY_FACTOR", 0)
                    End If
                    If mustHandleLocalThroughput Then
                        Fields.Add("LOCAL_THROUGHPUT", 0)
                    End If
                    CreateMinutesView(ViewType.Normal, Fields, "QtyInBase", KindAndNames.MnemonicOnly, 60, False, Nothing, Nothing, ViewUsage.Normal, False, "", "", False, False, "", False)
                    CmdMinutes.CommandText = "Select LineNumber From QtyInBase where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND InternalArticleName <> '' AND " & QuantityRep & " = 0 ORDER BY LineNumber DESC"
                End If

                ' Each pass re-reads the internal-article header lines whose quantity is still 0,
                ' writes 1 to each of them, and stops early once none remain; MaxViews caps the
                ' number of passes.
                Dim LinesNotZero As DataTable

                'Now, we can update the lines with 0 quantity
                For level = 1 To MaxViews

                    LinesNotZero = New DataTable
                    Dim dataAdapter = New SQLiteDataAdapter(CmdMinutes)
                    dataAdapter.Fill(LinesNotZero)

                    If LinesNotZero.Rows.Count <= 0 Then Exit For

                    ' A header quantity of 1 keeps the later division by the header quantity
                    ' possible for these articles.
                    Dim EffectiveQuantity = 1.0  'As Double

                    Dim ValuesToUseInWriteRowInfo_QuantityWork = New Dictionary(Of String, Object) 'Format=FieldName,Value
                    ValuesToUseInWriteRowInfo_QuantityWork.Add(QuantityRep, EffectiveQuantity)

                    With LinesNotZero
                        For Each row As DataRow In LinesNotZero.Rows
                            WriteRowInfo(ValuesToUseInWriteRowInfo_QuantityWork, "YYYYYYYYYYYYYYYYYYYYYYYY", CInt(row("LineNumber")), False, True, True, False, False, False, False, False)
                        Next
                    End With
                Next

                ' MAX(LineNumber) sizes the three arrays so that any LineNumber can index them
                ' directly. With no rows, MAX returns NULL, IsNumeric fails and nothing is
                ' updated.
                CmdMinutes.CommandText = "Select MAX(LineNumber) as MaxLineNr From Minutes where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY'"
                Dim tmp = CmdMinutes.ExecuteScalar
                If IsNumeric(tmp) Then
                    Dim LastLineNumber = CInt(tmp)
                    Dim TmpTaskQuantityTab(LastLineNumber) As Double
                    Dim TmpTaskQuantityOptTab(LastLineNumber) As Double
                    Dim TmpTaskQuantityTabHat(LastLineNumber) As Double
                    ' Totals, per referenced article, the Quantity times BoQInternalQuantity of
                    ' task lines whose TaskIndex starts with '001'. HAVING drops zero totals, and
                    ' each remaining total starts its own level-1 expansion into
                    ' TmpTaskQuantityTab.
                    CmdMinutes.CommandText = "Select ReferenceToInternalArticle, SUM(Quantity * BoQInternalQuantity) As Qty From Minutes m Inner Join BoQ b on m.taskindex = b.BoQLinkedToParent" & _
                        " Where m.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND b.ProgressStatementItBelongs = " & TheCurrentProgressStatement & _
                        " AND ReferenceToInternalArticle <> '' AND TaskIndex like '001%' Group by ReferenceToInternalArticle HAVING Qty <> 0 "
                    Dim dtrCalc As SQLiteDataReader = CmdMinutes.ExecuteReader
                    If dtrCalc.HasRows Then
                        While dtrCalc.Read
                            AdaptQuantitiesInBasePart(CStr(dtrCalc.Item("ReferenceToInternalArticle")), CDbl(dtrCalc.Item("Qty")), TmpTaskQuantityTab, 1)
                        End While
                    End If
                    dtrCalc.Close()
                    ' Same expansion for the options part only: BoQInternalQuantityWithOptions
                    ' minus BoQInternalQuantity. It goes into its own array so options stay
                    ' separate from the base quantity.
                    CmdMinutes.CommandText = "Select ReferenceToInternalArticle, SUM(Quantity * (BoQInternalQuantityWithOptions - BoQInternalQuantity)) As Qty From Minutes m Inner Join BoQ b on m.taskindex = b.BoQLinkedToParent" & _
                        " Where m.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND b.ProgressStatementItBelongs = " & TheCurrentProgressStatement & _
                        " AND ReferenceToInternalArticle <> '' AND TaskIndex like '001%' Group by ReferenceToInternalArticle HAVING Qty <> 0 "
                    dtrCalc = CmdMinutes.ExecuteReader
                    If dtrCalc.HasRows Then
                        While dtrCalc.Read
                            AdaptQuantitiesInBasePart(CStr(dtrCalc.Item("ReferenceToInternalArticle")), CDbl(dtrCalc.Item("Qty")), TmpTaskQuantityOptTab, 1)
                        End While
                    End If
                    dtrCalc.Close()
                    ' Hat lines (TaskIndex 'ZZZZZZZZZZZZZZZZZZZZZZZZ') are summed by plain
                    ' Quantity without the BoQ join, and their expansion goes into the third
                    ' array.
                    If Hat Then
                        CmdMinutes.CommandText = "Select ReferenceToInternalArticle, SUM(Quantity) As Qty From Minutes m" & _
                            " Where m.ProgressStatementItBelongs = " & TheCurrentProgressStatement & _
                            " AND ReferenceToInternalArticle <> '' AND TaskIndex = 'ZZZZZZZZZZZZZZZZZZZZZZZZ' Group by ReferenceToInternalArticle HAVING Qty <> 0 "
                        dtrCalc = CmdMinutes.ExecuteReader
                        If dtrCalc.HasRows Then
                            While dtrCalc.Read
                                AdaptQuantitiesInBasePart(CStr(dtrCalc.Item("ReferenceToInternalArticle")), CDbl(dtrCalc.Item("Qty")), TmpTaskQuantityTabHat, 1)
                            End While
                        End If
                        dtrCalc.Close()
                    End If

                    ' Every line from 1 to LastLineNumber is updated, so lines no referencing task
                    ' reaches are reset to 0 rather than keeping old values. Slot 0 of each array
                    ' is never written.
                    CmdMinutes.CommandText = "Update Minutes SET QuantityInBase = @QuantityInBase, QuantityInBaseOfOptions = @QuantityInBaseOfOptions, QuantityInBaseFromHat = @QuantityInBaseFromHat WHERE ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND LineNumber = @LineNumber"
                    ' CmdMinutes had no parameters until now, so adding them once before the loop
                    ' is enough; only their values change per line.
                    AddParameter2Cmd(CmdMinutes, "@QuantityInBase", DbType.Double, 8, 0)
                    AddParameter2Cmd(CmdMinutes, "@QuantityInBaseOfOptions", DbType.Double, 8, 0)
                    AddParameter2Cmd(CmdMinutes, "@QuantityInBaseFromHat", DbType.Double, 8, 0)
                    AddParameter2Cmd(CmdMinutes, "@LineNumber", DbType.Int32, 4, 0)
                    For LineNr = 1 To LastLineNumber
                        CmdMinutes.Parameters("@LineNumber").Value = LineNr
                        CmdMinutes.Parameters("@QuantityInBase").Value = TmpTaskQuantityTab(LineNr)
                        CmdMinutes.Parameters("@QuantityInBaseOfOptions").Value = TmpTaskQuantityOptTab(LineNr)
                        CmdMinutes.Parameters("@QuantityInBaseFromHat").Value = TmpTaskQuantityTabHat(LineNr)
                        CmdMinutes.ExecuteNonQuery()
                    Next
                End If
            Finally
                If CurrentTransactionWasLaunchedHere Then CommitTransaction(False, True)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same traversal as AdaptQuantitiesInBasePart, but it keys the results by the Minutes RowID in
    ''' a dictionary instead of by LineNumber. A header quantity of 0 is replaced by 1, so the
    ''' division always has a non-zero base. Example: Quantity 1, header quantity 4 and a line of
    ''' quantity 2 add 0.5 under that line's RowID.
    ''' </summary>
    Private Sub CreateBaseTablePart(ArticleName As String, Quantity As Double, QtySums As Dictionary(Of Long, Double), level As Integer)
        'Appelée récursivement à partir de CreateBaseTable()
        Static ArticlesCalculatedV2 As List(Of String)
        Static CmdReferenceV2 As SQLiteCommand

        ' A level-1 call resets the chain of articles being expanded; the list is Static and
        ' shared by the nested calls.
        If level = 1 Then ArticlesCalculatedV2 = New List(Of String)

        ' Articles already on the current chain are skipped, which breaks reference cycles; the
        ' name is removed at the end so that other paths can expand the article again.
        If Not ArticlesCalculatedV2.Contains(ArticleName) Then

            ArticlesCalculatedV2.Add(ArticleName)

            ' Cached like CmdReference, but it selects RowID instead of LineNumber; it is rebuilt
            ' only when the connection changes.
            If CmdReferenceV2 Is Nothing OrElse CmdReferenceV2.Connection IsNot EstimateConnection Then
                CmdReferenceV2 = _
                New SQLiteCommand("Select Quantity, ReferenceToInternalArticle, RowID" & _
                                  " FROM Minutes Where ProgressStatementItBelongs = @ProgressStatementItBelongs AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY'" & _
                                  " AND LineNumber >= @MinLineNr AND LineNumber <= @MaxLineNr" & _
                                  " Order by LineNumber", EstimateConnection)
                AddParameter2Cmd(CmdReferenceV2, "@MinLineNr", DbType.Int32, 4, 0)
                AddParameter2Cmd(CmdReferenceV2, "@MaxLineNr", DbType.Int32, 4, 0)
                AddParameter2Cmd(CmdReferenceV2, "@ProgressStatementItBelongs", DbType.Int32, 4, 0)
            End If

            If DbaseRows.ContainsKey(ArticleName) Then
                CmdReferenceV2.Parameters("@MinLineNr").Value = DbaseRows.Item(ArticleName).MinLineNr
                CmdReferenceV2.Parameters("@MaxLineNr").Value = DbaseRows.Item(ArticleName).MaxLineNr
                CmdReferenceV2.Parameters("@ProgressStatementItBelongs").Value = TheCurrentProgressStatement

                Dim DtMinutesInternal As New DataTable
                Dim dataAdapterInternal = New SQLiteDataAdapter(CmdReferenceV2)
                dataAdapterInternal.Fill(DtMinutesInternal)
                Dim IntQuantityHere As Double = 0.0
                For i = 0 To DtMinutesInternal.Rows.Count - 1
                    With DtMinutesInternal.Rows(i)
                        If i = 0 Then
                            IntQuantityHere = CDbl(.Item("Quantity"))
                            If IntQuantityHere = 0 Then IntQuantityHere = 1
                        End If
                        If .Item("ReferenceToInternalArticle") <> "" Then
                            CreateBaseTablePart(.Item("ReferenceToInternalArticle"), Quantity * .Item("Quantity") / IntQuantityHere, QtySums, level + 1)
                        Else
                            Dim RowId = CLng(.Item("RowID"))
                            ' A RowID reached through several paths, such as a sub-article used by
                            ' two lines, gets the sum of all its contributions instead of a
                            ' duplicate key.
                            If QtySums.ContainsKey(RowId) Then
                                QtySums.Item(RowId) += Quantity * .Item("Quantity") / IntQuantityHere
                            Else
                                QtySums.Add(RowId, Quantity * .Item("Quantity") / IntQuantityHere)
                            End If
                        End If
                    End With
                Next
            End If
            ArticlesCalculatedV2.Remove(ArticleName)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the temporary Base table. For each task line that references an internal article,
    ''' it holds one row per internal-article Minutes row, carrying that row's quantity scaled by
    ''' the task line's quantity. Hat lines are added too when Hat is set, and two indexes are
    ''' created at the end.
    ''' </summary>
    Public Sub CreateBaseTable()
        'Créer une table temp qui contient pour chaque ligne de la fiche un enregistrement par quantité de base à recréer (ajustée au coeff par rapport à l'article interne)
        If DatabaseOfEstimate Then

            Dim CurrentTransactionWasLaunchedHere As Boolean = False
            Try
                ' As in AdaptQuantitiesInBase, only a transaction opened here is committed in the
                ' Finally.
                If CurrentTransaction Is Nothing OrElse CurrentTransaction.Connection Is Nothing Then BeginTransaction("Estimate2", False) : CurrentTransactionWasLaunchedHere = True

                '**Make sure the current Dbase is loaded
                PrepareDbaseRefs()

                ' This instance is replaced by the parameterised insert command built below.
                Dim insertcommand As New SQLiteCommand
                Dim CmdMinutes = _
                    New SQLiteCommand("DROP TABLE IF EXISTS Base", EstimateConnection)
                CmdMinutes.ExecuteNonQuery()
                ' A TEMP table belongs to this connection. Dropping it first lets the method be
                ' called again on the same connection without a "table exists" error.
                CmdMinutes.CommandText =
                    "CREATE TEMP TABLE Base " &
                    "(IDInMinutes INTEGER DEFAULT 0 NOT NULL , " &
                    "TaskIndex Nchar(24) DEFAULT '000000000000000000000000' NOT NULL, LineNumber integer DEFAULT 0 NOT NULL, " &
                    "BoQHexIndex Nchar(24) DEFAULT '000000000000000000000000' NOT NULL, " &
                    "Quantity float DEFAULT 0 NOT NULL)"
                CmdMinutes.ExecuteNonQuery()

                insertcommand =
                    New SQLiteCommand("Insert Into Base " &
                                      "Values(@IDInMinutes,@Taskindex,@LineNumber,@BoQHexIndex,@Quantity)", EstimateConnection)
                AddParameter2Cmd(insertcommand, "@IDInMinutes", DbType.Int64, 8, 0)
                AddParameter2Cmd(insertcommand, "@Taskindex", DbType.String, 0, 0)
                AddParameter2Cmd(insertcommand, "@LineNumber", DbType.Int32, 4, 0)
                AddParameter2Cmd(insertcommand, "@BoQHexIndex", DbType.String, 0, 0)
                AddParameter2Cmd(insertcommand, "@Quantity", DbType.Double, 8, 0)

                'Créer une table temp qui contient pour chaque ligne de la fiche un enregistrement par quantité de base à recréer (ajustée au coeff par rapport à l'article interne)
                CmdMinutes.CommandText = _
                    "Select base.RowID, base.InternalArticleName, m.TaskIndex, m.LineNumber, m.Quantity, b.BoQHexIndex From Minutes m Inner Join Minutes base ON m.ReferenceToInternalArticle = base.InternalArticleName" & _
                    " Inner Join BoQ b ON m.TaskIndex = b.BoQLinkedToParent" & _
                    " WHERE m.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND base.ProgressStatementItBelongs = " & TheCurrentProgressStatement & _
                    " AND b.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND m.ReferenceToInternalArticle <> ''" & _
                    " AND m.TaskIndex like '001%'" & _
                    " AND base.TaskIndex =  'YYYYYYYYYYYYYYYYYYYYYYYY' And base.InternalArticleName <> ''" & _
                    " ORDER BY base.InternalArticleName"
                ' The query joins each '001%' task line that references an article to that
                ' article's header row and to its BoQ entry. ORDER BY InternalArticleName puts all
                ' the lines using one article next to each other, which the expansion cache below
                ' depends on.
                Dim dataAdapter = _
                    New SQLiteDataAdapter(CmdMinutes)
                Dim rowsBase As New DataTable
                dataAdapter.Fill(rowsBase)
                Dim DicoInternalArticleBases = New Dictionary(Of Long, Double)
                Dim PrecedentInternalArticle As String = ""
                For Each rowbase As DataRow In rowsBase.Rows
                    With rowbase
                        insertcommand.Parameters("@Taskindex").Value = .Item("TaskIndex")
                        insertcommand.Parameters("@LineNumber").Value = .Item("LineNumber")
                        insertcommand.Parameters("@BoQHexIndex").Value = .Item("BoQHexIndex")
                        ' The expansion is done at quantity 1 and only when the article changes.
                        ' The dictionary then holds per-unit quantities, reused for every
                        ' following task line of the same article.
                        If .Item("InternalArticleName") <> PrecedentInternalArticle Then
                            PrecedentInternalArticle = .Item("InternalArticleName")
                            DicoInternalArticleBases.Clear()
                            CreateBaseTablePart(.Item("InternalArticleName"), 1, DicoInternalArticleBases, 1)
                        End If
                        Dim qty_ = CDbl(.Item("Quantity"))
                        For Each IDInMinutes In DicoInternalArticleBases.Keys
                            insertcommand.Parameters("@IDInMinutes").Value = IDInMinutes
                            ' Per-unit quantity times the task line's quantity: a dictionary entry
                            ' of 0.5 and a task line quantity of 4 insert 2.0 for that RowID.
                            insertcommand.Parameters("@Quantity").Value = DicoInternalArticleBases.Item(IDInMinutes) * qty_
                            insertcommand.ExecuteNonQuery()
                        Next
                    End With
                Next

                ' Hat lines use the same per-unit expansion, but without a BoQ join, so there is
                ' no BoQHexIndex to read.
                If Hat Then
                    CmdMinutes.CommandText = _
                        "Select base.RowID, base.InternalArticleName, m.TaskIndex, m.LineNumber, m.Quantity From Minutes m Inner Join Minutes base ON m.ReferenceToInternalArticle = base.InternalArticleName" & _
                        " WHERE m.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND base.ProgressStatementItBelongs = " & TheCurrentProgressStatement & _
                        " AND m.ReferenceToInternalArticle <> ''" & _
                        " AND m.TaskIndex = 'ZZZZZZZZZZZZZZZZZZZZZZZZ'" & _
                        " AND base.TaskIndex =  'YYYYYYYYYYYYYYYYYYYYYYYY' And base.InternalArticleName <> ''" &
                        " ORDER BY base.InternalArticleName"
                    ' The adapter's select command is CmdMinutes, so this Fill runs the hat query
                    ' just set. Clear drops the previous rows first.
                    rowsBase.Clear()
                    dataAdapter.Fill(rowsBase)
                    ' Resetting the previous name forces a fresh expansion for the first hat row,
                    ' even if its article matches the last one processed above.
                    PrecedentInternalArticle = ""
                    For Each rowbase As DataRow In rowsBase.Rows
                        With rowbase
                            insertcommand.Parameters("@Taskindex").Value = .Item("TaskIndex")
                            insertcommand.Parameters("@LineNumber").Value = .Item("LineNumber")
                            insertcommand.Parameters("@BoQHexIndex").Value = .Item("TaskIndex") 'Pas vraiment bien mais à priori, le contenu de cette variable ne sert à rien en dehors de la duplication par groupes et de la spreadécriture par groupes (jamais de la Hat pour ces 2 finalités
                            If .Item("InternalArticleName") <> PrecedentInternalArticle Then
                                PrecedentInternalArticle = .Item("InternalArticleName")
                                DicoInternalArticleBases.Clear()
                                CreateBaseTablePart(.Item("InternalArticleName"), 1, DicoInternalArticleBases, 1)
                            End If
                            Dim qty_ = CDbl(.Item("Quantity"))
                            For Each IDInMinutes In DicoInternalArticleBases.Keys
                                insertcommand.Parameters("@IDInMinutes").Value = IDInMinutes
                                insertcommand.Parameters("@Quantity").Value = DicoInternalArticleBases.Item(IDInMinutes) * qty_
                                insertcommand.ExecuteNonQuery()
                            Next
                        End With
                    Next

                End If
                ' The indexes are created after all inserts, on the columns used to look the table
                ' up by task line and by Minutes row.
                CmdMinutes.CommandText = "CREATE INDEX BaseIdx1 ON Base (TaskIndex, LineNumber)"
                CmdMinutes.ExecuteNonQuery()

                CmdMinutes.CommandText = "CREATE INDEX BaseIdx2 ON Base (IDInMinutes)"
                CmdMinutes.ExecuteNonQuery()

            Finally
                If CurrentTransactionWasLaunchedHere Then CommitTransaction(False, True)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Sets every workbook defined name starting with GLV_, PMP_, MGT_ or SYS_ (compared in upper
    ''' case) to a constant formula taken from the GlobalVars row with that key. Names with no
    ''' matching row become =NA(). Other names, and rows of any other type, are left unchanged, and
    ''' nothing happens when GlobalVars is Nothing.
    ''' </summary>
    Public Sub FillWorkBookWithGlobalVariables(Workbook As IWorkbook)

        If GlobalVars Is Nothing Then Exit Sub

        Dim WBNames = Workbook.Names

        For Each NameExtracted As IName In WBNames
            ' Declared as Object, so the StartsWith calls below are resolved late; the upper-cased
            ' name is also the key passed to Rows.Find.
            Dim NameHere As Object = NameExtracted.Name.ToUpper
            If NameHere.StartsWith("GLV_") OrElse NameHere.StartsWith("PMP_") OrElse NameHere.StartsWith("MGT_") OrElse NameHere.StartsWith("SYS_") Then
                Dim RcGTL = GlobalVars.Rows.Find(NameHere)
                If RcGTL IsNot Nothing Then
                    Select Case CType(RcGTL.Item("Type"), EGlobalVarType)
                        Case EGlobalVarType.TypeString
                            ' The text is wrapped in quotes with inner quotes doubled, so the
                            ' value He said "hi" becomes ="He said ""hi""".
                            NameExtracted.RefersTo = "=" & Chr(34) & RcGTL.Item("StringValue").replace("""", """""") & Chr(34)
                        Case EGlobalVarType.TypeNumeric
                            ' The number is formatted with the workbook set's culture, so the
                            ' decimal separator matches that culture: 1.5 is written as 1,5 under
                            ' a comma culture.
                            Dim Fmt As CultureInfo = Workbook.WorkbookSet.Culture
                            Dim Rep = CDbl(RcGTL.Item("Doublevalue"))
                            Dim RepString = Rep.ToString(Fmt)
                            NameExtracted.RefersTo = "=" & RepString
                        Case EGlobalVarType.TypeDate
                            Dim Fmt As CultureInfo = Workbook.WorkbookSet.Culture
                            Dim Rep = CDbl(RcGTL.Item("Doublevalue"))
                            ' Dates are stored as a number. A value of 0 is written as an empty
                            ' string instead of the number 0.
                            If Rep <> 0 Then
                                Dim RepString = Rep.ToString(Fmt)
                                NameExtracted.RefersTo = "=" & RepString
                            Else
                                NameExtracted.RefersTo = "=" & Chr(34) & Chr(34)
                            End If
                    End Select
                Else
                    NameExtracted.RefersTo = "=NA()"
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Replaces the RowQueries used for the collapsed-groups report. The previous instance is
    ''' disposed first, and the list of fields to calculate must be set before CalcInit runs in
    ''' CollapsedGroups mode; the referenced areas are then checked for that mode.
    ''' </summary>
    Public Sub InitializeCalcForCollapsedGroups(Fields As Dictionary(Of String, Dictionary(Of Integer, Object)))

        If RowQueriesForCollapsedGroupsReport IsNot Nothing Then
            RowQueriesForCollapsedGroupsReport.Dispose()
        End If

        RowQueriesForCollapsedGroupsReport = New RowQueries
        RowQueriesForCollapsedGroupsReport.FieldsNeedCalcul = CreateListForCollapsed(Fields)
        CalcInit(RowQueriesForCollapsedGroupsReport, CalcMode.CollapsedGroups)

        OverheadVerifyReferencedAreas(RowQueriesForCollapsedGroupsReport, CalcMode.CollapsedGroups, False)
    End Sub

    ''' <summary>
    ''' Reads BOQUnit and the first description in the BOQDataMemo blob for the BoQ row whose
    ''' BOQHexIndex equals theTaskIndex in the current progress statement. A Nothing index is
    ''' searched as an empty string, and single quotes are doubled for the SQL literal. Both values
    ''' come back empty when no row matches.
    ''' </summary>
    Public Function GetUnitAndDescriptonForWBSTask(theTaskIndex As String, Optional maxLenght As Integer = 0) As unitAndDescriptionFromWBS
        Dim unitHere = ""
        Dim theDescription = ""

        Dim RdrBoQ As SQLiteDataReader = GetReader("Select BOQUnit, BOQDataMemo FROM BoQ WHERE ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND BOQHexIndex = '" & If(theTaskIndex, "").Replace("'", "''") & "'")
        If RdrBoQ.HasRows Then
            RdrBoQ.Read()
            unitHere = RdrBoQ.GetString(RdrBoQ.GetOrdinal("BOQUnit"))
            ' The one-byte default stays in place when the blob cannot be read, because the Catch
            ' swallows the error. Only a buffer longer than one byte is parsed at the end, so a
            ' missing or empty blob leaves the description empty.
            Dim bufferBlob() As Byte = New Byte(0) {}
            Try
                Dim longueur As Long = -1
                ' Calling GetBytes with a Nothing buffer returns the field's length without
                ' copying any data; a second call then fills the buffer sized from that length.
                longueur = RdrBoQ.GetBytes(RdrBoQ.GetOrdinal("BOQDataMemo"), 0, Nothing, 0, 0)
                If longueur > -1 Then
                    ReDim bufferBlob(CInt(longueur))
                    RdrBoQ.GetBytes(RdrBoQ.GetOrdinal("BOQDataMemo"), 0, bufferBlob, 0, CInt(longueur))
                End If
            Catch
            End Try
            If bufferBlob IsNot Nothing AndAlso bufferBlob.Length > 1 Then theDescription = GetExactStringFromMultiLanguage(BlobManager.GetBoqTaskImage(bufferBlob).BoQTaskBuffer(0).Description, "")
        End If
        RdrBoQ.Close()

        ' With a positive maxLenght, each value longer than the limit is cut and gets "..."
        ' appended. With a limit of 5, "Concrete" becomes "Concr...", so the result can be up to
        ' three characters longer than maxLenght.
        If maxLenght > 0 Then
            If theDescription.Length > maxLenght Then theDescription = theDescription.Substring(0, maxLenght) & "..."
            If unitHere.Length > maxLenght Then unitHere = unitHere.Substring(0, maxLenght) & "..."
        End If

        ' The result is returned through the function name's implicit variable, whose two fields
        ' are set here.
        GetUnitAndDescriptonForWBSTask.unit = unitHere
        GetUnitAndDescriptonForWBSTask.description = theDescription

    End Function
End Class
End Namespace
