Imports Qdv.CommonApi
Imports Qdv.UserApi
Imports LorsaTro.Common
Imports Newtonsoft.Json
Imports System.Text
Imports SpreadsheetGear
Imports KS.Gantt
Imports System.Data.SQLite

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

#Region "Synchronisation"
    ''' <summary>
    ''' Rows matched by WhereClause that have a Reference are paired with the other rows of the same
    ''' progress statement sharing that Reference, and their unique fields are copied one way or the
    ''' other. Unless the SynchronizeUniqueFieldsForAllRows flag is set, only rows with
    ''' SYNCHRONIZEWHENUNIQUE = 1 take part, on both sides.
    ''' </summary>
    Public Sub SynchronizeUniqueFields(WhereClause As String, field As String, SyncMode As ESynchroMode, Optional PromptForSyncMode As PromptSynchroMode = Nothing)
        Dim SQLCommand As New SQLiteCommand("", EstimateConnection)
        If EditingOptions.GetFlag(clEditingOptions.FL.SynchronizeUniqueFieldsForAllRows) Then
            SQLCommand.CommandText = "Select RowId, TaskIndex, LineNumber, Reference From Minutes Where ProgressStatementItBelongs = " & ProgressStatement & " AND " & WhereClause & " AND Reference <> ''"
        Else
            SQLCommand.CommandText = "Select RowId, TaskIndex, LineNumber, Reference From Minutes Where ProgressStatementItBelongs = " & ProgressStatement & " AND " & WhereClause & " AND Reference <> '' AND SYNCHRONIZEWHENUNIQUE = 1"
        End If
        Dim da As New SQLiteDataAdapter(SQLCommand)
        Dim dt As New DataTable()
        Try
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                'on ajoute les champs à fusionner
                Dim dicoVars As New Dictionary(Of String, Object)
                ' A non-empty field limits synchronisation to that column, provided it is a unique
                ' column in VarColsMinutes. An empty field takes every unique column. With no
                ' columns selected, nothing is done.
                If field <> "" Then
                    If VarColsMinutes.ContainsKey(field) Then
                        If VarColsMinutes(field).IsUniqueField Then
                            dicoVars.Add(field, Nothing)
                        End If
                    End If
                Else
                    For Each col As ColumnDefiner In VarColsMinutes.Values
                        If col.IsUniqueField Then
                            dicoVars.Add(col.ColumnId, Nothing)
                        End If
                    Next
                End If
                If dicoVars.Count > 0 Then
                    'dans cette liste on enregistre les références déjà complétés
                    Dim RefWorked As New List(Of String)
                    For Each row As DataRow In dt.Rows
                        Dim rowid As Long = row(0)
                        Dim taskindex As String = row(1)
                        Dim lineNumber As Integer = row(2)
                        Dim ref As String = row(3)
                        Dim SyncModeLocal = SyncMode
                        ' The dictionary keys name the columns to read or write; the values start
                        ' as Nothing.
                        Dim MasterDico As New Dictionary(Of String, Object)(dicoVars)
                        'Si master uniquement, on synchronise le 1er élément de la liste venu
                        If SyncModeLocal = ESynchroMode.Master Then
                            If RefWorked.Contains(ref) Then
                                Continue For
                            Else
                                RefWorked.Add(ref)
                            End If
                        End If
                        If EditingOptions.GetFlag(clEditingOptions.FL.SynchronizeUniqueFieldsForAllRows) Then
                            ' The partner rows exclude every row inside WhereClause. Rows with no
                            ' EmbeddedExcel come first, then the most recently altered, so in
                            ' Slave mode those rows supply values first.
                            SQLCommand.CommandText = "Select RowID, TaskIndex, LineNumber from Minutes Where ProgressStatementItBelongs = " & ProgressStatement & " AND Reference = '" & ref.Replace("'", "''") & "' AND RowID Not IN (Select RowID From Minutes Where ProgressStatementItBelongs = " & ProgressStatement & " AND " & WhereClause & ") ORDER BY (CASE WHEN EmbeddedExcel IS NULL THEN 0 ELSE 1 END), AlterDate DESC"
                        Else
                            SQLCommand.CommandText = "Select RowID, TaskIndex, LineNumber from Minutes Where ProgressStatementItBelongs = " & ProgressStatement & " AND Reference = '" & ref.Replace("'", "''") & "' AND SYNCHRONIZEWHENUNIQUE = 1 AND RowID Not IN (Select RowID From Minutes Where ProgressStatementItBelongs = " & ProgressStatement & " AND " & WhereClause & ") ORDER BY (CASE WHEN EmbeddedExcel IS NULL THEN 0 ELSE 1 END), AlterDate DESC"
                        End If
                        Dim dtSynchro As New DataTable()
                        ' da's SelectCommand is the same SQLCommand object, so this Fill runs the
                        ' query text that was just set.
                        da.Fill(dtSynchro)
                        If dtSynchro.Rows.Count> 0 Then
                            ' A Prompt mode is resolved once, the first time partners exist. The
                            ' answer replaces SyncMode, so later rows reuse it without asking
                            ' again.
                            If SyncMode = ESynchroMode.Prompt Then
                                SyncMode = PromptForSyncMode()
                                SyncModeLocal = SyncMode
                            End If
                            If SyncModeLocal = ESynchroMode.Slave Or SyncModeLocal = ESynchroMode.SlaveThenMaster Then
                                'SyncMode = Slave ou SlaveThenMaster  : on lit les valeurs de l'élément
                                Dim SlaveDico As Dictionary(Of String, Object) = Nothing
                                Dim fromSynchroReturnedDico As New Dictionary(Of String, Object)
                                ' Slave rows are read in query order. For each column, the first
                                ' row that provides it wins. The loop stops once the values found,
                                ' plus those returned for the master step, cover every requested
                                ' column.
                                For Each SlaveRow As DataRow In dtSynchro.Rows
                                    Dim SlaveDicoLocal As New Dictionary(Of String, Object)(dicoVars)
                                    If SyncModeLocal = ESynchroMode.Slave Then
                                        GetFieldsFromSynchroRow(SlaveRow(1), SlaveRow(2), SlaveDicoLocal)
                                    Else
                                        GetFieldsFromSynchroRow(SlaveRow(1), SlaveRow(2), SlaveDicoLocal, True, fromSynchroReturnedDico)
                                    End If
                                    'On complète le Dico des esclaves
                                    If SlaveDico Is Nothing Then
                                        SlaveDico = SlaveDicoLocal
                                    Else
                                        For Each key As String In dicoVars.Keys
                                            If SlaveDicoLocal.ContainsKey(key) Then
                                                If Not SlaveDico.ContainsKey(key) Then
                                                    SlaveDico.Add(key, SlaveDicoLocal(key))
                                                End If
                                            End If
                                        Next
                                    End If
                                    'Si on a tous les esclaves qu'il faut, on arrete cette boucle
                                    If SlaveDico.Count + fromSynchroReturnedDico.Count = dicoVars.Count Then Exit For
                                Next
                                'on écrit les valeur de l'esclave dans la ligne maître
                                If SlaveDico.Count > 0 Then
                                    'on crée le dico des colonnes à synchroniser sans les colonnes de retour. (Les colonnes de retour ne sont pas synchronisées)
                                    Dim ExceptRetCol As Dictionary(Of Integer, List(Of String)) = GetReturnColumnIds(taskindex, lineNumber, lineNumber, True)
                                    ' Return columns of the target line are removed, so they are
                                    ' never overwritten by synchronisation.
                                    If ExceptRetCol.ContainsKey(lineNumber) Then
                                        For Each col As String In ExceptRetCol(lineNumber)
                                            If SlaveDico.ContainsKey(col) Then SlaveDico.Remove(col)
                                        Next
                                    End If

                                    'si on a encore de quoi écrire...
                                    If SlaveDico.Count > 0 Then
                                        'Ecriture des données stood alone de l'escalve
                                        WriteRowInfoInternal(SlaveDico, rowid, taskindex, lineNumber, False, True)
                                    End If
                                End If
                                ''on bascule dans le cas master, en effectuant la copie avec les valeurs récupérées de l'esclave
                                If fromSynchroReturnedDico.Count > 0 Then
                                    SyncModeLocal = ESynchroMode.Master
                                    MasterDico = fromSynchroReturnedDico
                                End If
                            End If
                            If SyncModeLocal = ESynchroMode.Master Then
                                'on lit les valeur du maitre
                                Dim FlDico As New Dictionary(Of String, Object)(MasterDico)
                                ' The current row's values are read, then written into each
                                ' partner row, minus that partner's own return columns.
                                GetFieldsFromSynchroRow(taskindex, lineNumber, FlDico)
                                If FlDico.Count> 0 Then
                                    'et on les copie dans les esclaves
                                    For Each SlaveRow As DataRow In dtSynchro.Rows
                                        Dim FlDicoToCopy As New Dictionary(Of String, Object)(FlDico)
                                        'on crée le dico des colonnes à synchroniser sans les colonnes de retour. (Les colonnes de retour ne sont pas synchronisées)
                                        Dim ExceptRetCol As Dictionary(Of Integer, List(Of String)) = GetReturnColumnIds(SlaveRow(1), SlaveRow(2), SlaveRow(2), True)
                                        If ExceptRetCol.ContainsKey(SlaveRow(2)) Then
                                            For Each col As String In ExceptRetCol(SlaveRow(2))
                                                If FlDicoToCopy.ContainsKey(col) Then FlDicoToCopy.Remove(col)
                                            Next
                                        End If
                                        'si on a encore de quoi écrire...
                                        If FlDicoToCopy.Count > 0 Then
                                            'Ecriture des données stood alone
                                            WriteRowInfoInternal(FlDicoToCopy, SlaveRow(0), SlaveRow(1), SlaveRow(2), False, True)
                                        End If
                                    Next
                                End If

                            End If
                        End If
                        dtSynchro.Dispose()
                    Next
                End If
            End If
        Finally
            If dt IsNot Nothing Then dt.Dispose()
            If da IsNot Nothing Then da.Dispose()
            If SQLCommand IsNot Nothing Then SQLCommand.Dispose()
        End Try
    End Sub
#End Region

#Region "Methods"

    ''' <summary>
    ''' The result maps a line number to the names of its return columns, gathered from two sources.
    ''' With OnlyField set, a name is the bare column id; otherwise it is TaskIndex, line number and
    ''' id joined, for example "T1", 3 and "COST" give "T13COST". An empty taskindex searches every
    ''' task.
    ''' </summary>
    Public Function GetReturnColumnIds(taskindex As String, MinLineNumber As Integer, MaxLineNumber As Integer, Optional OnlyField As Boolean = False) As Dictionary(Of Integer, List(Of String))
        Dim dico As New Dictionary(Of Integer, List(Of String))
        Dim Query As String = "Select g.ColumnID, g.WbookID, TaskIndex from VarsUsage g INNER JOIN Minutes m on g.IDInMinutes = m.RowID WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND Type = 2 AND LineNumber = 0"
        If taskindex <> "" Then Query = Query & " AND Taskindex = @taskindex"
        Dim da As New SQLiteDataAdapter(Query, Me.EstimateConnection)
        If taskindex <> "" Then da.SelectCommand.Parameters.AddWithValue("@taskindex", taskindex)
        Dim dt As New DataTable()
        da.Fill(dt)
        da.Dispose()
        For Each row As DataRow In dt.rows
            Dim ColumnId As String = row(0)
            Dim WbId As String = row(1)
            Dim lineCommand As New SQLiteCommand("Select LineNumber From Minutes WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND Taskindex = @taskindex AND WorkbookID = @wbid", EstimateConnection)
            lineCommand.Parameters.AddWithValue("@taskindex", row(2).ToString())
            lineCommand.Parameters.AddWithValue("@wbid", WbId)
            Dim rowIndex = lineCommand.ExecuteScalar()
            lineCommand.Dispose()
            If Not rowIndex Is Nothing Then
                If Not IsDBNull(rowIndex) Then
                    Dim lineNumber As Integer = rowIndex
                    If Not dico.ContainsKey(lineNumber) Then dico.Add(lineNumber, New List(Of String))
                    If OnlyField Then
                        dico(lineNumber).Add(ColumnId)
                    Else
                        dico(lineNumber).Add(row("TaskIndex").ToString() + lineNumber.ToString() + ColumnId)
                    End If

                End If
            End If
        Next

        ' The second source is variables named RET_ on lines above 0. SUBSTR(VarName,5) drops the
        ' four-character prefix, so "RET_COST" yields "COST".
        Query = "Select SUBSTR(VarName,5) as VarName, TaskIndex, LineNumber from VarsUsage g INNER JOIN Minutes m on g.IDInMinutes = m.RowID WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND VarName like 'RET_%' AND Linenumber > 0"
        If taskindex <> "" Then Query = Query & " AND Taskindex = @taskindex"
        ' A MinLineNumber of -1 means no line filter. Equal bounds give an exact match, for
        ' example (4, 4) gives LineNumber = 4, and different bounds give an inclusive range.
        If MinLineNumber <> -1 And MaxLineNumber <> MinLineNumber Then
            Query = Query & " AND LineNumber >= " & MinLineNumber & " AND LineNumber <= " & MaxLineNumber
        Else
            If MinLineNumber <> -1 Then
                Query = Query & " AND LineNumber = " & MinLineNumber
            End If
        End If
        Dim da2 As New SQLiteDataAdapter(Query, Me.EstimateConnection)
        If taskindex <> "" Then da2.SelectCommand.Parameters.AddWithValue("@taskindex", taskindex)
        dt.Dispose()
        dt = New DataTable()
        da2.Fill(dt)
        da2.Dispose()
        For Each row As DataRow In dt.rows
            Dim lineNumber As Integer = row("LineNumber")

            If Not dico.ContainsKey(lineNumber) Then dico.Add(lineNumber, New List(Of String))
            If OnlyField Then
                dico(lineNumber).Add(row("VarName").ToString())
            Else
                dico(lineNumber).Add(row("TaskIndex").ToString() + lineNumber.ToString() + row("VarName").ToString())
            End If
        Next

        dt.Dispose()
        Return dico
    End Function

    Public ReadOnly Property GanttInWBS As Boolean
        Get
            ' True for EGantt.WBS and EGantt.WBSAndMinutes.
            Select Case GanttFeature
                Case EGantt.WBS, EGantt.WBSAndMinutes
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property
    Public ReadOnly Property GanttInMinutes As Boolean
        Get
            ' True for Minutes, MinutesAndResult and WBSAndMinutes.
            Select Case GanttFeature
                Case EGantt.Minutes, EGantt.MinutesAndResult, EGantt.WBSAndMinutes
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property
    Public ReadOnly Property GanttIsHostingOriented As Boolean
        Get
            ' Unlike GanttInMinutes, MinutesAndResult is excluded here.
            Select Case GanttFeature
                Case EGantt.Minutes, EGantt.WBSAndMinutes
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    ''' <summary>
    ''' This reads the #GANTT# blob stored in Environ for the current progress statement. It returns
    ''' Nothing when the row is missing or its data is NULL. The ID match here is exact, unlike the
    ''' case-insensitive lookups used for other Environ records.
    ''' </summary>
    Private Function GetGantt() As Byte()
        Dim qry As New SQLiteCommand("SELECT BinaryData FROM Environ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND ID = '#GANTT#'", EstimateConnection)
        Dim data = qry.ExecuteScalar()
        qry.Dispose()
        If data Is Nothing OrElse IsDBNull(data) Then
            Return Nothing
        End If
        Return CType(data, Byte())
    End Function

    ''' <summary>
    ''' LoadPlanner must run first so that Gantt1 is set. If no chart is available, nothing is
    ''' arranged, flagged or saved.
    ''' </summary>
    Public Sub EvaluateGantt()
        LoadPlanner()
        If Gantt1 Is Nothing Then Exit Sub

        Gantt1.AutoArrangeRows()
        MustReFreshGantt = True
        SaveGantt(True)
    End Sub

    Private Function SerializeXML() As String
        ' This serialises the current Gantt1 chart to XML text through XMLProjectAdapter.
        Return (New XMLProjectAdapter(Gantt1).GetXML())
    End Function

    Private Function StringAsUtf8Bytes(strData As String) As Byte()
        ' This encodes the text as UTF-8 bytes, without a byte-order mark.
        Return Encoding.UTF8.GetBytes(strData)
    End Function

#End Region

End Class
#Region "EnumParams"

Partial Public Class Estimate
End Class

#End Region

End Namespace
