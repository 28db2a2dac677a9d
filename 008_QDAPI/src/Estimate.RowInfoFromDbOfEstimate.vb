Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.OleDb
Imports System.Math
Imports LorsaTro.Data
Imports System.Data.SQLite
Imports System.Windows.Forms
Imports LorsaTro.Common
Imports UserApi = Qdv.UserApi
Imports SpreadsheetGear

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable
#Region "Data"
#End Region
#Region "Constructors"
#End Region
#Region "Methods"
    ''' <summary>
    ''' This function looks for information about a reference (row) in the Dbase itself.
    ''' In case this reference, in column "ReferenceToInternalArticle", already contains another
    ''' reference in the Dbase, then we shall get information from this other (second) referenc in the 
    ''' Dbase. We can, in such case, even find also a third reference in the Dbase, that is used in
    ''' the row of the spreadsheet.
    ''' </summary>
    ''' <param name="ReferenceName">The requested reference</param>
    ''' <param name="Fields">Fields to be added to the requested reference</param>
    ''' <param name="level">The first call to this function must have a level 1</param>
    ''' <param name="dabase">Database adapter to find fields in database</param>
    ''' <param name="QueryBase">Query for finding needed fields in the database</param>
    ''' <param name="NeededFields">Fields names</param>
    ''' <param name="rowidx">Row index</param>
    ''' <param name="rowInSheet">Row number in sheet</param>
    Private Sub GetRowInfoFromBase(ByVal ReferenceName As String,
                                           ByVal Fields As Dictionary(Of String, Dictionary(Of Integer, Object)),
                                           ByVal level As Integer,
                                           ByVal dabase As SQLiteDataAdapter,
                                           ByVal QueryBase() As String,
                                           ByVal NeededFields As List(Of String),
                                           ByRef rowidx As Integer,
                                           ByRef rowInSheet As Integer,
                                           ByVal Quantity As Double,
                                           ByVal TaskIndex As String,
                                           ByVal LineNumber As Integer,
                                           ByVal Collapsed As Boolean,
                                           ByVal MaxRowInSheet As Integer,
                                           ByVal ViewFields As Dictionary(Of String, Integer),
                                           ByVal ForReports As Boolean,
                                           ByVal OnlyFirstLevel As Boolean)
        ' The Static list outlives each call and is shared by every recursion level. It is reset
        ' only when level is 1, so it holds the chain of references being followed right now. A
        ' reference already on that chain is skipped entirely, which stops a loop such as A
        ' pointing to B pointing back to A.
        Static CircularReferenceAvoidance As List(Of String)
        If level = 1 Then
            CircularReferenceAvoidance = New List(Of String)
        End If
        If Not CircularReferenceAvoidance.Contains(ReferenceName) Then
            CircularReferenceAvoidance.Add(ReferenceName)
            'se ho chiara la riga nella dbase analizzo tutte le info correlate:
            Dim DataTables(QueryBase.GetUpperBound(0)) As DataTable 'qui ho piu risultati dalle varie fields non previste
            Dim rowsInBase As Integer
            For idxfld As Integer = 0 To QueryBase.Length - 1
                ' The two format arguments are the first and last line numbers of the reference's
                ' range. Each query fills its own table, and the tables are later read side by
                ' side by row position. So every query must return the same rows in the same
                ' order, and at least as many rows as the first query.
                dabase.SelectCommand.CommandText = String.Format(QueryBase(idxfld), DbaseRows(ReferenceName).MinLineNr, DbaseRows(ReferenceName).MaxLineNr)
                DataTables(idxfld) = New DataTable    'qui metto il risultato per una field non prevista
                rowsInBase = dabase.Fill(DataTables(idxfld))

            Next

            Dim FormulaForQtyVals As New Dictionary(Of Integer, Object)
            Dim EvaluatedQtyVals As New Dictionary(Of Integer, Object)
            Dim CommentAboutQtyVals As New Dictionary(Of Integer, Object)
            Dim QtyFactorVals As New Dictionary(Of Integer, Object)
            Dim LocalThroughputVals As New Dictionary(Of Integer, Object)
            'aggiungo tutti i campi di interesse della rowInBase alla lista dei fields da calcolare
            'in pratica DataTables(i).Rows(j) sarà un record reale da registrare per la singola estimation

            'ciclo per aggiungere eventuali righe copiate dalla Dbase
            For jdx As Integer = 0 To DataTables(0).Rows.Count() - 1

                Dim DbaseRecords(QueryBase.GetUpperBound(0)) As DataRow
                Dim dbaseRowID As Integer
                For fdx As Integer = 0 To QueryBase.GetUpperBound(0)
                    DbaseRecords(fdx) = DataTables(fdx).Rows(jdx)
                    If fdx = 0 Then
                        dbaseRowID = CInt(DbaseRecords(0)("RowID"))
                    Else
                        ' This compares RowID across the tables that were read side by side. A
                        ' mismatch only raises a message and processing continues.
                        If dbaseRowID <> DbaseRecords(fdx)("RowID") Then
                            Common.MyMsgBoxForAPI("Info for development only: RowID does not match!", vbExclamation, "", Nothing)
                        End If
                    End If
                Next
                ' rowInSheet grows only when a row is written. Once it passes MaxRowInSheet, no
                ' further rows of this reference are handled.
                If rowInSheet > MaxRowInSheet Then
                    Exit For
                End If

                Dim rowQueries As RowQueries
                If ForReports Then
                    rowQueries = RowQueriesForAllReports
                Else
                    rowQueries = RowQueriesForAll
                End If
                ' The level is read from the calculated IsGroupHeader value of the current sheet
                ' row. In collapsed mode only rows with a level below 2 are handled.
                Dim currentLevel As Integer = CInt(rowQueries.CalculationValues2(rowInSheet, rowQueries.FieldsNeedCalcul.IndexOfKey("IsGroupHeader")).Number)
                If Not Collapsed OrElse currentLevel < 2 Then
                    'se ExpandCollapse é in Collapse mode, posso copiare solo la prima riga del RI, altrimenti opero con tutte le righe
                    'per prima cosa vedo che ci sia una referenza interna:

                    If DbaseRecords(0)("ReferenceToInternalArticle") <> "" AndAlso DbaseRows.ContainsKey(CStr(DbaseRecords(0)("ReferenceToInternalArticle"))) AndAlso Not OnlyFirstLevel Then
                        'se ha un RI, allora bypasso questa riga  e copio solo quella sotto
                        'minimo uno dei campi 
                        Dim rowidxForReInfBase As Integer = rowidx
                        ' A row that points to another internal article found in DbaseRows is not
                        ' written itself. Instead, its own quantity-related values are kept under
                        ' the current rowidx, and the merges after the loop put them over whatever
                        ' the referenced article writes at that same index.
                        If mustHandleFormulaOnQuantity AndAlso Fields.ContainsKey("FORMULA_FOR_QUANTITY") Then
                            FormulaForQtyVals.Add(rowidx, GetValueFromBase("FORMULA_FOR_QUANTITY", rowInSheet, Quantity, TaskIndex, currentLevel, If(ViewFields.ContainsKey("FORMULA_FOR_QUANTITY"), DbaseRecords(ViewFields("FORMULA_FOR_QUANTITY"))("FORMULA_FOR_QUANTITY"), Nothing), dbaseRowID, ForReports))
                        End If
                        If mustHandleEvaluatedQuantity AndAlso Fields.ContainsKey("EVALUATED_QUANTITY") Then
                            EvaluatedQtyVals.Add(rowidx, GetValueFromBase("EVALUATED_QUANTITY", rowInSheet, Quantity, TaskIndex, currentLevel, If(ViewFields.ContainsKey("EVALUATED_QUANTITY"), DbaseRecords(ViewFields("EVALUATED_QUANTITY"))("EVALUATED_QUANTITY"), Nothing), dbaseRowID, ForReports))
                        End If
                        If mustHandleCommentForQuantityFormula AndAlso Fields.ContainsKey("COMMENT_ABOUT_QUANTITY") Then
                            CommentAboutQtyVals.Add(rowidx, GetValueFromBase("COMMENT_ABOUT_QUANTITY", rowInSheet, Quantity, TaskIndex, currentLevel, If(ViewFields.ContainsKey("COMMENT_ABOUT_QUANTITY"), DbaseRecords(ViewFields("COMMENT_ABOUT_QUANTITY"))("COMMENT_ABOUT_QUANTITY"), Nothing), dbaseRowID, ForReports))
                        End If
                        If mustHandleQuantityFactor AndAlso Fields.ContainsKey("QUANTITY_FACTOR") Then
                            QtyFactorVals.Add(rowidx, GetValueFromBase("QUANTITY_FACTOR", rowInSheet, Quantity, TaskIndex, currentLevel, If(ViewFields.ContainsKey("QUANTITY_FACTOR"), DbaseRecords(ViewFields("QUANTITY_FACTOR"))("QUANTITY_FACTOR"), Nothing), dbaseRowID, ForReports))
                        End If
                        If mustHandleLocalThroughput AndAlso Fields.ContainsKey("LOCAL_THROUGHPUT") Then
                            LocalThroughputVals.Add(rowidx, GetValueFromBase("LOCAL_THROUGHPUT", rowInSheet, Quantity, TaskIndex, currentLevel, If(ViewFields.ContainsKey("LOCAL_THROUGHPUT"), DbaseRecords(ViewFields("LOCAL_THROUGHPUT"))("LOCAL_THROUGHPUT"), Nothing), dbaseRowID, ForReports))
                        End If
                        ' rowidx and rowInSheet are passed ByRef, so rows coming from the
                        ' referenced article continue the same numbering, and Fields keeps growing
                        ' across levels.
                        GetRowInfoFromBase(CStr(DbaseRecords(0)("ReferenceToInternalArticle")), Fields, level + 1, dabase, QueryBase, NeededFields, rowidx, rowInSheet, Quantity, TaskIndex, LineNumber, Collapsed, MaxRowInSheet, ViewFields, ForReports, OnlyFirstLevel)

                        ' If the recursion wrote at least one row, the first of those rows takes
                        ' the referring row's QuantityPerUnit. It writes nothing when it was
                        ' circular, empty or past MaxRowInSheet.
                        If rowidxForReInfBase <> rowidx Then
                            If Fields.ContainsKey("QuantityPerUnit") Then
                                'dovrei copiare sicuramente la QuantityPerUnit della riga bis
                                Fields("QuantityPerUnit")(rowidxForReInfBase) = DbaseRecords(0)("QuantityPerUnit")
                            End If
                        End If
                    Else
                        'vado a sviluppare tutti i campi da riportare
                        For Each Fieldw As String In NeededFields
                            ' A field with commas has four parts: FW(1) is the value to take,
                            ' FW(2) is the field it depends on (optionally ending in "#"), and
                            ' FW(3) holds the allowed values separated by "|". Any other part
                            ' count adds nothing. With "K,Amount,Kind,A|B", Amount is stored when
                            ' Kind is A or B, and 0 otherwise.
                            If Fieldw.Contains(",") Then
                                Dim FW() As String = Fieldw.Split(","c)
                                Dim FieldToGet As String = ""
                                Dim DependingField As String = ""
                                Dim IfMeaningful As String = ""
                                Dim IfMeaningfulValue As String = ""
                                If FW.Length = 4 Then
                                    'ho altri parametri:
                                    FieldToGet = FW(1)
                                    IfMeaningful = FW(2)
                                    DependingField = IfMeaningful.TrimEnd("#"c)
                                    ' Wrapping in pipes makes matches whole. "A|B" becomes "|A|B|"
                                    ' and is searched for "|A|", so a value "AB" does not match
                                    ' "A".
                                    IfMeaningfulValue = "|" & FW(3) & "|"
                                    ' If either field is unknown, this row gets no entry for the
                                    ' field, so its dictionary skips this rowidx.
                                    If VarColsMinutes.ContainsKey(FieldToGet) AndAlso VarColsMinutes.ContainsKey(DependingField) Then

                                        ' DependingValue holds the value of FieldToGet and must
                                        ' convert to Double.
                                        Dim DependingValue As Double = CDbl(GetValueFromBase(FieldToGet, rowInSheet, Quantity, TaskIndex, currentLevel, If(ViewFields.ContainsKey(FieldToGet), DbaseRecords(ViewFields(FieldToGet))(FieldToGet), Nothing), dbaseRowID, ForReports))
                                        Dim DepndValue As String = CStr(GetValueFromBase(DependingField, rowInSheet, Quantity, TaskIndex, currentLevel, If(ViewFields.ContainsKey(DependingField), DbaseRecords(ViewFields(DependingField))(DependingField), Nothing), dbaseRowID, ForReports))
                                        Dim Divisor As Double = 1
                                        If IfMeaningful.EndsWith("#") Then
                                            'in questo caso dovro dividere il DependingValue per il corrispondente valore
                                            'del tasso di cambio
                                            Dim VarForRate As String = DependingField.Replace("Currency", "CurrencyRate")

                                            ' Here ViewFields must contain the rate field, because
                                            ' there is no ContainsKey guard. "Currency2#" reads
                                            ' "CurrencyRate2". An amount of 120 with a rate of 1.2
                                            ' gives 100. A rate of 0 yields Infinity or NaN rather
                                            ' than an error.
                                            Divisor = CDbl(GetValueFromBase(VarForRate, rowInSheet, Quantity, TaskIndex, currentLevel, DbaseRecords(ViewFields(VarForRate))(VarForRate), dbaseRowID, ForReports))
                                        End If

                                        If IfMeaningfulValue.Contains("|" & DepndValue & "|") Then
                                            Fields(Fieldw).Add(rowidx, DependingValue / Divisor)
                                        Else
                                            Fields(Fieldw).Add(rowidx, 0)
                                        End If

                                    End If
                                End If
                            Else
                                Dim FieldName As String = Fieldw
                                If Fields.ContainsKey(FieldName) Then
                                    ' At the first written row the field's dictionary is replaced,
                                    ' discarding earlier content. Composite fields are not reset
                                    ' this way.
                                    If rowidx = 0 Then
                                        Dim newDictionary As Dictionary(Of Integer, Object) = New Dictionary(Of Integer, Object)
                                        Fields(FieldName) = newDictionary
                                    End If


                                    Dim value As Object = GetValueFromBase(FieldName, rowInSheet, Quantity, TaskIndex, currentLevel, If(ViewFields.ContainsKey(FieldName), DbaseRecords(ViewFields(FieldName))(FieldName), Nothing), dbaseRowID, ForReports)
                                    ' Add throws on a repeated key. Each rowidx is written once
                                    ' per field because rowidx advances after every written row.
                                    Fields(FieldName).Add(rowidx, value)
                                End If
                            End If
                        Next
                        ' Both counters advance together and only for written rows, never for
                        ' referring rows.
                        rowidx = rowidx + 1
                        rowInSheet = rowInSheet + 1
                    End If
                End If
            Next
            ' Inner levels merge before the outer level does, so the outermost referring row wins.
            ' For example, if the referenced row wrote "G" at index 3 and the referring row kept
            ' "F" there, index 3 ends as "F". Kept values whose index is not already in Fields are
            ' dropped. A new dictionary is built because changing the one being enumerated would
            ' break the For Each.
            If mustHandleFormulaOnQuantity AndAlso Fields.ContainsKey("FORMULA_FOR_QUANTITY") AndAlso FormulaForQtyVals.Count > 0 Then
                Dim newFormulaForQtyDic As Dictionary(Of Integer, Object) = New Dictionary(Of Integer, Object)
                Dim FormulaForQtyDic As Dictionary(Of Integer, Object) = Fields("FORMULA_FOR_QUANTITY")
                If Not IsNothing(FormulaForQtyDic) Then
                    For Each item In FormulaForQtyDic
                        Dim newValue As Object = Nothing
                        If FormulaForQtyVals.ContainsKey(item.Key) Then
                            newValue = FormulaForQtyVals.Item(item.Key)
                        Else
                            newValue = item.Value
                        End If
                        newFormulaForQtyDic.Add(item.Key, newValue)
                    Next
                    Fields.Remove("FORMULA_FOR_QUANTITY")
                    Fields.Add("FORMULA_FOR_QUANTITY", newFormulaForQtyDic)
                End If
            End If

            If mustHandleEvaluatedQuantity AndAlso Fields.ContainsKey("EVALUATED_QUANTITY") AndAlso EvaluatedQtyVals.Count > 0 Then
                Dim newEvaluatedQtyDic As Dictionary(Of Integer, Object) = New Dictionary(Of Integer, Object)
                Dim EvaluatedQtyDic As Dictionary(Of Integer, Object) = Fields("EVALUATED_QUANTITY")
                If Not IsNothing(EvaluatedQtyDic) Then
                    For Each item In EvaluatedQtyDic
                        Dim newValue As Object = Nothing
                        If EvaluatedQtyVals.ContainsKey(item.Key) Then
                            newValue = EvaluatedQtyVals.Item(item.Key)
                        Else
                            newValue = item.Value
                        End If
                        newEvaluatedQtyDic.Add(item.Key, newValue)
                    Next
                    Fields.Remove("EVALUATED_QUANTITY")
                    Fields.Add("EVALUATED_QUANTITY", newEvaluatedQtyDic)
                End If
            End If
            If mustHandleCommentForQuantityFormula AndAlso Fields.ContainsKey("COMMENT_ABOUT_QUANTITY") AndAlso CommentAboutQtyVals.Count > 0 Then
                Dim newCommentAboutQtyDic As Dictionary(Of Integer, Object) = New Dictionary(Of Integer, Object)
                Dim CommentAboutQtyDic As Dictionary(Of Integer, Object) = Fields("COMMENT_ABOUT_QUANTITY")
                If Not IsNothing(CommentAboutQtyDic) Then
                    For Each item In CommentAboutQtyDic
                        Dim newValue As Object = Nothing
                        If CommentAboutQtyVals.ContainsKey(item.Key) Then
                            newValue = CommentAboutQtyVals.Item(item.Key)
                        Else
                            newValue = item.Value
                        End If
                        newCommentAboutQtyDic.Add(item.Key, newValue)
                    Next
                    Fields.Remove("COMMENT_ABOUT_QUANTITY")
                    Fields.Add("COMMENT_ABOUT_QUANTITY", newCommentAboutQtyDic)
                End If
            End If
            If mustHandleQuantityFactor AndAlso Fields.ContainsKey("QUANTITY_FACTOR") AndAlso QtyFactorVals.Count > 0 Then
                Dim newQtyFactorDic As Dictionary(Of Integer, Object) = New Dictionary(Of Integer, Object)
                Dim QtyFactorDic As Dictionary(Of Integer, Object) = Fields("QUANTITY_FACTOR")
                If Not IsNothing(QtyFactorDic) Then
                    For Each item In QtyFactorDic
                        Dim newValue As Object = Nothing
                        If QtyFactorVals.ContainsKey(item.Key) Then
                            newValue = QtyFactorVals.Item(item.Key)
                        Else
                            newValue = item.Value
                        End If
                        newQtyFactorDic.Add(item.Key, newValue)
                    Next
                    Fields.Remove("QUANTITY_FACTOR")
                    Fields.Add("QUANTITY_FACTOR", newQtyFactorDic)
                End If
            End If

            If mustHandleLocalThroughput AndAlso Fields.ContainsKey("LOCAL_THROUGHPUT") AndAlso LocalThroughputVals.Count > 0 Then
                Dim NewLocalThroughputDic As Dictionary(Of Integer, Object) = New Dictionary(Of Integer, Object)
                Dim LocalThroughputDic As Dictionary(Of Integer, Object) = Fields("LOCAL_THROUGHPUT")
                If Not IsNothing(LocalThroughputDic) Then
                    For Each item In LocalThroughputDic
                        Dim NewValue As Object = Nothing
                        If LocalThroughputVals.ContainsKey(item.Key) Then
                            NewValue = LocalThroughputVals.Item(item.Key)
                        Else
                            NewValue = item.Value
                        End If
                        NewLocalThroughputDic.Add(item.Key, NewValue)
                    Next
                    Fields.Remove("LOCAL_THROUGHPUT")
                    Fields.Add("LOCAL_THROUGHPUT", NewLocalThroughputDic)
                End If
            End If

            ' Removing the reference again means it blocks only its own descendants. Two sibling
            ' rows that both point to the same article are both expanded.
            CircularReferenceAvoidance.Remove(ReferenceName)
        End If
    End Sub

    ''' <summary>
    ''' This function looks for information about a reference (row) in the Dbase itself.
    ''' In case this reference, in column "ReferenceToInternalArticle", already contains another
    ''' reference in the Dbase, then we shall get information from this other (second) referenc in the 
    ''' Dbase. We can, in such case, even find also a third reference in the Dbase, that is used in
    ''' the row of the spreadsheet.
    ''' </summary>
    ''' <param name="ReferenceName">The requested reference</param>
    ''' <param name="level">The first call to this function must have a level 1</param>
    ''' <param name="dabase">Database adapter to find fields in database</param>
    ''' <param name="QueryBase">Query for finding needed fields in the database</param>
    ''' <param name="NeededFields">Fields names</param>
    Private Function GetRowInfoFromFirstRowInBase(ByVal ReferenceName As String,
                                           ByVal level As Integer,
                                           ByVal dabase As SQLiteDataAdapter,
                                           ByVal QueryBase() As String,
                                           ByVal NeededFields As List(Of String),
                                   ByVal ViewFields As Dictionary(Of String, Integer)) As Dictionary(Of String, Object)

        ' This is a separate Static chain from the one in GetRowInfoFromBase, with the same reset
        ' at level 1. A circular reference makes this call return Nothing, and that propagates up
        ' to the first caller.
        Static CircularReferenceAvoidance As List(Of String)
        If level = 1 Then
            CircularReferenceAvoidance = New List(Of String)
        End If
        'in this function I put the code of GetRowInfoFromBase to find most recent value. For this I do not need a loop, but only 
        'one record, the first found. 
        If CircularReferenceAvoidance.Contains(ReferenceName) Then
            Return Nothing
        Else
            CircularReferenceAvoidance.Add(ReferenceName)

            'se ho chiara la riga nella dbase analizzo tutte le info correlate:
            Dim DataTables(UBound(QueryBase)) As DataTable 'qui ho piu risultati dalle varie fields non previste
            Dim rowsInBase As Integer

            'e se deve accedere qui devo ancora caricare esattamente una riga ...
            For idxfld As Integer = 0 To UBound(QueryBase)
                ' Passing MinLineNr twice limits each query to the first line of the reference's
                ' range. ReferenceName must be a key of DbaseRows, otherwise the indexer throws.
                ' Nested references are followed without checking for that key first.
                dabase.SelectCommand.CommandText = String.Format(QueryBase(idxfld), DbaseRows(ReferenceName).MinLineNr, DbaseRows(ReferenceName).MinLineNr)
                DataTables(idxfld) = New DataTable    'qui metto il risultato per una field non prevista
                rowsInBase = dabase.Fill(DataTables(idxfld))

            Next

            ' Only the count from the last query is checked. Any count other than 1 returns
            ' Nothing.
            If rowsInBase = 1 Then

                'esiste esattamente una riga

                'non una riga qualsiasi (come continuerà a fare GetRowInfoFromBase) ma l'unica esistente, parto sempre da lì
                'per prima cosa vedo che ci sia una referenza interna:

                'nel nuovo paradigm, DataTables(0).Rows(0) è l'unica riga disponibile
                If DataTables(0).Rows(0)("ReferenceToInternalArticle") <> "" Then
                    'se ha un RI, allora salto qui e copio il RI che contiene
                    GetRowInfoFromFirstRowInBase = GetRowInfoFromFirstRowInBase(CStr(DataTables(0).Rows(0)("ReferenceToInternalArticle")), level + 1, dabase, QueryBase, NeededFields, ViewFields)
                Else

                    Dim result As Dictionary(Of String, Object) = New Dictionary(Of String, Object)

                    'vado a sviluppare i soli campi da riportare per l'ultimo valore, non di interi calcoli si tratta ma solo dell'ultimo valore disponibile, quindi non sommatorie.
                    'Attenti!!!: der current value added here must be of the correct type, 
                    'so here we nd not only the value, but also the Fieldtype (in VarColsMinutes) !!!
                    For Each Fieldw As String In NeededFields
                        ' Composite fields with commas are never included in this result.
                        If Not Fieldw.Contains(",") Then
                            'qui devo solo gestire gli IsF e gli altri campi semplici e diretti
                            Dim FieldFormat As Qdv.CommonApi.FieldFormat = VarColsMinutes(Fieldw).FieldFormat
                            ' A field tied to a progress field takes that field's format, so the
                            ' value is converted to the matching type.
                            If VarColsMinutes(Fieldw).ProgressField <> "" AndAlso VarColsMinutes.ContainsKey(VarColsMinutes(Fieldw).ProgressField) Then
                                'ad es se Fieldw = CostPerHourCurveName e il FieldFormat è IsF (che non è di Progress) allora si deve cercare il FieldFormat del progress field
                                FieldFormat = VarColsMinutes(VarColsMinutes(Fieldw).ProgressField).FieldFormat
                            End If

                            ' Only plain fields or IsF fields are taken here. Fields with any
                            ' other formula are left out of the result.
                            If VarColsMinutes(Fieldw).Formula = "" OrElse VarColsMinutes(Fieldw).FieldFormat = Qdv.CommonApi.FieldFormat.IsF Then
                                'qui devo selezionare solo i campi semplici oppure le prog fields (ad es CostPerHourCurve)
                                'ma non la derived (IsF) che richiede calcoli più complessi

                                'if VarColsMinutesTableName is DataMinutesPLDetail, then skip this field (must not be added because it 
                                'needs a different approach than the other fields, in order to add the IsProg of DB correctly
                                If VarColsMinutes(Fieldw).FromWhichTable <> FromWhichTableEnum.DataMinutesPLDetail Then

                                    ' ViewFields decides which query table holds the column. The
                                    ' value is converted to the field's format because callers use
                                    ' its type directly.
                                    result.Add(Fieldw, AdaptValueToFieldFormat(DataTables(ViewFields(Fieldw)).Rows(0)(Fieldw), FieldFormat))
                                End If
                            End If
                        End If
                    Next
                    GetRowInfoFromFirstRowInBase = result

                End If
            Else

                'riga non esistente, esco dall'execution
                GetRowInfoFromFirstRowInBase = Nothing

            End If
            CircularReferenceAvoidance.Remove(ReferenceName)
        End If

    End Function

    ''' <summary>
    ''' Returns per-period values of a planner row, keyed by Position. Positions at or above
    ''' NrOfPositions are dropped, so with 12 positions only 0 to 11 remain.
    ''' </summary>
    Private Function GetPLDetailValues(ByVal IDInMinutes As ULong, ByVal ColumnID As String, ByVal ReturnCurveForPLDetails As Boolean) As Dictionary(Of Integer, Object)
        Dim SetOfFields As String = VarColsMinutes(ColumnID).SetOfFields
        Dim SQCommand As SQLiteCommand = Nothing
        Dim NrOfPositions As Integer = VarColsMinutes(ColumnID).NrOfPositions
        ' Rate periods take the fixed rate or factor when NoEscalation is 1, and otherwise the
        ' timeframe rate of the same set and planner kind.
        If ColumnID.EndsWith("_RateOrFactorPeriods") Then
            SQCommand = New SQLiteCommand("Select Position, CASE WHEN NoEscalation = 1 THEN FixedRateOrFactor ELSE t.TimeRate END as Value From DataMinutesPL d " _
                                             & "Inner Join TimeframeRates t On d.SetOffields = t.SetOfFields AND d.PlannerKindID = t.TimeKindID " _
                                             & "Inner Join Workforce w ON d.SetOffields = w.SetOffields AND d.PLannerKIndID = w.TimeKindID " _
                                             & "Where IDInMinutes = " & CStr(IDInMinutes) & " AND d.SetOfFields = @SetOfFields", EstimateConnection)
            SQCommand.Parameters.AddWithValue("@SetOfFields", SetOfFields)

        ElseIf ColumnID.EndsWith("_InputPerUnitPeriods") AndAlso SetsWithTimeFrameCurves.Contains(SetOfFields) AndAlso Not CalculationFlags.GetFlag(clCalculationFlags.FL.CostAndTimeDetailsForTimeframes) Then
            'I have this case when there is a Timeframecurve in Dbase for the PLanner row
            Dim sqc As New SQLiteCommand("Select Curve From DataMinutesPL Where IDInMinutes = " & CStr(IDInMinutes) & " AND SetOfFields = @SetOfFields", EstimateConnection)
            sqc.Parameters.AddWithValue("@SetOfFields", SetOfFields)
            Dim CurveName As Object = sqc.ExecuteScalar
            sqc.Dispose()
            ' When a curve name is present, no detail query runs. The result is then empty, or
            ' holds only the "Curve" marker at position 0.
            If CurveName Is Nothing OrElse IsDBNull(CurveName) OrElse CurveName.ToString = "" Then
                'this is the case for a product that has a Timeframecurve, but no curve is actually defined
                'in Dbase for this PLanner. In such case the deaults from the product are used
                SQCommand = New SQLiteCommand("Select Position, Value From DataMinutesPLDetail Where IDInMinutes = " & CStr(IDInMinutes) & " AND ColumnID = @ColumnID", EstimateConnection)
                SQCommand.Parameters.AddWithValue("@ColumnID", ColumnID)
            End If
        Else
            SQCommand = New SQLiteCommand("Select Position, Value From DataMinutesPLDetail Where IDInMinutes = " & CStr(IDInMinutes) & " AND ColumnID = @ColumnID", EstimateConnection)
            SQCommand.Parameters.AddWithValue("@ColumnID", ColumnID)
        End If
        Dim result As New Dictionary(Of Integer, Object)
        If Not SQCommand Is Nothing Then
            Dim daPL As New SQLiteDataAdapter(SQCommand)
            Dim dtPL As New DataTable
            daPL.Fill(dtPL)
            For Each row As DataRow In dtPL.Rows
                ' Value must convert to Double. A repeated Position would make Add throw.
                If CInt(row("Position")) < NrOfPositions Then
                    result.Add(CInt(row("Position")), CDbl(row("Value")))
                End If
            Next
            SQCommand.Dispose()
        Else
            ' "Curve" tells the caller that the values come from a named curve, not from stored
            ' periods.
            If ReturnCurveForPLDetails Then
                result.Add(0, "Curve")
            End If
        End If
        Return result
    End Function
#End Region
End Class

End Namespace
