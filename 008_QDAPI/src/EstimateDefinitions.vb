' Marks BoQ rows for recalculation and works out which columns feed formulas and sums in the
' Estimate class. GetReferencedFields reads a formula's bracketed column references and expands
' aggregate keywords into the columns they cover. CreateListForCollapsed calls it repeatedly to
' close the set of fields a query needs, tagging each as "Formula" or "Value". The parameterless
' AddSumFields fills the FieldsNeedSum lists of four sum-query objects from the row-query
' FieldsNeedCalcul maps, so those maps must be filled before it runs. The
' SetSuccessors/SetPredecessors methods walk DependencyTree recursively and share an
' AlreadyHandled list that stops repeat visits and cycles.
Imports System.Data.SQLite
Imports Qdv.CommonApi


Namespace QDAPI
Partial Class Estimate

#Region "Set Dirty Flags"

    ''' <summary>
    ''' Does nothing while the version is frozen or ProgressStatement is above zero, and also does
    ''' nothing when taskindex is non-empty. Only an empty taskindex raises MustRecalcAllBoQRows and
    ''' flags rows. AlsoCosts decides whether both wrong-flags or only the selling flag are set.
    ''' </summary>
    Private Sub SetBoQIsWrongFlags(ByVal AlsoCosts As Boolean, ByVal taskindex As String)
        If Not VersionFrozen Then
            If ProgressStatement > 0 Then
                'presently no table
            Else
                If taskindex = "" Then
                    MustRecalcAllBoQRows = True
                    ' The empty index is replaced by this fixed BOQHexIndex value, so the UPDATE
                    ' touches only rows stored under that index in the current progress statement.
                    taskindex = "001000000000000000000000"
                    ' The command comes from GetNewCommand and is disposed right after the single
                    ' update.
                    Dim cmdu = GetNewCommand()
                    If AlsoCosts Then
                        ' Format with "0" writes the progress statement as whole-number text for
                        ' the concatenated WHERE clause.
                        SQLiteExecNonQuery("UPDATE BoQ SET BOQDataIsWrong = 1, BOQSellingDataIsWrong = 1 WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND BOQHexIndex = '" & taskindex & "'", cmdu)
                    Else
                        SQLiteExecNonQuery("UPDATE BoQ SET BOQSellingDataIsWrong = 1 WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND BOQHexIndex = '" & taskindex & "'", cmdu)
                    End If
                    cmdu.Dispose()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' This parameterless overload has an empty body.
    ''' </summary>
    Private Sub SetBoQIsWrongFlags()
        'presently no table
    End Sub
#End Region

    ''' <summary>
    ''' Returns the distinct column ids a formula depends on. Keyword checks use substring matching
    ''' on the whole formula, quoted text included. Bracket parsing then skips quoted text. Every
    ''' Add is guarded by Contains, so the list holds no duplicates.
    ''' </summary>
    Public Function GetReferencedFields(ByVal coldef As ColumnDefiner, ByVal formula As String, ByVal OnlyValidRefs As Boolean) As List(Of String)
        Dim RefsList As New List(Of String)

        ' SumCosts pulls in every column flagged as part of the cost per unit.
        If formula.Contains("SumCosts") Then
            For Each SCS In VarColsMinutes.Values
                If SCS.IsPartOfCostPerUnit Then
                    If Not RefsList.Contains(SCS.ColumnId) Then
                        RefsList.Add(SCS.ColumnId)
                    End If
                End If
            Next
        End If

        If formula.Contains("ForcedSum") Then
            For Each SCS In VarColsMinutes.Values
                If SCS.ColumnId = "TakeForcedSellingPrice" OrElse (SCS.HardColumnName = "TakeForcedSellingPriceMT" OrElse SCS.HardColumnName = "TakeForcedSellingPriceWF") Then
                    If Not RefsList.Contains(SCS.ColumnId) Then
                        RefsList.Add(SCS.ColumnId)
                    End If
                End If
            Next
        End If

        If formula.Contains("SumSellingPrices") Then
            For Each SCS In VarColsMinutes.Values
                ' IsPartOfSellingPricePerUnit values 1 and 3 count for SumSellingPrices, and 2 and
                ' 3 count for SumCalculatedPrices. A column with value 3 is therefore listed under
                ' either keyword.
                If SCS.IsPartOfSellingPricePerUnit = 1 Or SCS.IsPartOfSellingPricePerUnit = 3 Then
                    If Not RefsList.Contains(SCS.ColumnId) Then
                        RefsList.Add(SCS.ColumnId)
                    End If
                End If
            Next
        End If

        If formula.Contains("SumCalculatedPrices") Then
            For Each SCS In VarColsMinutes.Values
                If SCS.IsPartOfSellingPricePerUnit = 2 Or SCS.IsPartOfSellingPricePerUnit = 3 Then
                    If Not RefsList.Contains(SCS.ColumnId) Then
                        RefsList.Add(SCS.ColumnId)
                    End If
                End If
            Next
        End If

        If formula.Contains("SumPDCosts") Then
            For Each SCS In VarColsMinutes.Values
                ' Only the period column named by coldef's SetOfFields plus "_InputPerUnitPeriods"
                ' is used, and each of its positions becomes "ColumnId|n". For example,
                ' NrOfPositions = 3 gives ColumnId|0, ColumnId|1 and ColumnId|2.
                If SCS.ColumnId = coldef.SetOfFields & "_InputPerUnitPeriods" Then
                    For index0 As Integer = 0 To SCS.NrOfPositions - 1
                        Dim ColPDRef As String = SCS.ColumnId & "|" & index0.ToString
                        If Not RefsList.Contains(ColPDRef) Then
                            RefsList.Add(ColPDRef)
                        End If
                    Next
                End If
            Next
        End If

        If formula.Contains("SumPDTimes") Then
            For Each SCS In VarColsMinutes.Values
                If SCS.ColumnId = coldef.SetOfFields & "_InputPerUnitPeriods" Then
                    For index0 As Integer = 0 To SCS.NrOfPositions - 1
                        Dim ColPDRef As String = SCS.ColumnId & "|" & index0.ToString
                        If Not RefsList.Contains(ColPDRef) Then
                            RefsList.Add(ColPDRef)
                        End If
                    Next
                End If
            Next
        End If

        If formula.Contains("SumPDTimeXTimeRate") Then
            For Each SCS In VarColsMinutes.Values
                ' SumPDTimeXTimeRate expands the "_RateOrFactorPeriods" column of the same set in
                ' the same per-position way.
                If SCS.ColumnId = coldef.SetOfFields & "_RateOrFactorPeriods" Then
                    For index0 As Integer = 0 To SCS.NrOfPositions - 1
                        Dim ColPDRef As String = SCS.ColumnId & "|" & index0.ToString
                        If Not RefsList.Contains(ColPDRef) Then
                            RefsList.Add(ColPDRef)
                        End If
                    Next
                End If
            Next
        End If

        ' Splitting on the double-quote character leaves text outside string literals at even
        ' indexes, hence Step 2. For [A] & "[B]" & [C], parts 0 and 2 are scanned, giving A and C
        ' while B is ignored.
        Dim formulaparts = formula.Split(Chr(34))
        For index0 As Integer = 0 To UBound(formulaparts) Step 2
            formula = formulaparts(index0)
            Do
                ' Each pass takes the first "[" and the first "]" of the remaining text. The scan
                ' of this part stops when either is missing or the "]" comes first.
                Dim iOpen = formula.IndexOf("[")
                Dim iClose = formula.IndexOf("]")

                If iOpen = -1 Or iClose = -1 Or iClose < iOpen Then Exit Do

                Dim nName = formula.Substring(iOpen + 1, iClose - iOpen - 1)

                ' A name already collected, from a keyword or an earlier bracket, is skipped
                ' without being added again.
                If RefsList.Contains(nName) Then
                    formula = formula.Substring(iClose + 1)
                    Continue Do
                End If

                ' With OnlyValidRefs, names that are not keys of VarColsMinutes are dropped.
                ' Without it, any bracketed text is kept.
                If OnlyValidRefs Then
                    If VarColsMinutes.ContainsKey(nName) Then
                        RefsList.Add(nName)
                    End If
                Else
                    RefsList.Add(nName)
                End If

                ' Cutting the text after the closing bracket lets the next pass find the following
                ' pair.
                formula = formula.Substring(iClose + 1)
            Loop
        Next
        Return RefsList
    End Function

    ''' <summary>
    ''' Adds keys with Nothing values to the caller's dictionary, leaving existing keys untouched.
    ''' In display mode a column can qualify through the definition of its progress field, yet the
    ''' key added is always the column's own id.
    ''' </summary>
    Public Sub AddSumFields(fields As Dictionary(Of String, Object), ForDisplay As Boolean)

        If ForDisplay Then
            For Each SCS In VarColsMinutes.Values
                Dim gColDef = SCS

                If SCS.ProgressField <> "" AndAlso VarColsMinutes.ContainsKey(SCS.ProgressField) Then
                    gColDef = VarColsMinutes.Item(SCS.ProgressField)
                End If

                ' AndAlso binds tighter than OrElse, so Allowed = 1 restricts only the
                ' _TotalCostPeriods/_TotalTimePeriods test. AllowedInHeadersAndWBS alone is
                ' enough, subject to PositionOfField > 0.
                If gColDef.AllowedInHeadersAndWBS OrElse (gColDef.ColumnId.EndsWith("_TotalCostPeriods") OrElse gColDef.ColumnId.EndsWith("_TotalTimePeriods")) AndAlso SCS.Allowed = 1 Then
                    If SCS.PositionOfField > 0 Then
                        If Not fields.ContainsKey(SCS.ColumnId) Then
                            fields.Add(SCS.ColumnId, Nothing)
                        End If
                    End If
                End If
            Next
        Else
            ' Outside display mode only Cost and Revenue formatted columns are considered. The
            ' same precedence applies, so NeedsSum alone qualifies.
            For Each SCS In VarColsMinutes.Values
                Select Case SCS.FieldFormat
                    Case FieldFormat.Cost, FieldFormat.Revenue
                        If SCS.NeedsSum OrElse (SCS.ColumnId.EndsWith("_TotalCostPeriods") OrElse SCS.ColumnId.EndsWith("_TotalTimePeriods")) AndAlso SCS.Allowed = 1 Then
                            If Not fields.ContainsKey(SCS.ColumnId) Then fields.Add(SCS.ColumnId, Nothing)
                        End If
                End Select
            Next
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds all four FieldsNeedSum lists from scratch. Sum, Avg, Average and Highest columns go
    ''' to Reports only if the report row query computes them as "Formula". Otherwise they go to
    ''' SellingPrices plus All if the selling-price row query does. Failing both, they go to Costs
    ''' plus All.
    ''' </summary>
    Private Sub AddSumFields()

        SumQueriesForAll.FieldsNeedSum = New SortedList
        SumQueriesForCosts.FieldsNeedSum = New SortedList
        SumQueriesForSellingPrices.FieldsNeedSum = New SortedList
        SumQueriesForReports.FieldsNeedSum = New SortedList

        For Each SCS In VarColsMinutes.Values
            ' Relevant fieldtypes: use for both a function depending on tab
            Select Case SCS.SumType
                Case ColumnDefiner.ESumType.Sum, ColumnDefiner.ESumType.Avg, ColumnDefiner.ESumType.Average, ColumnDefiner.ESumType.Highest
                    ' PLDetail columns are tested position by position ("ColumnId|n"), but the sum
                    ' is registered under the plain ColumnId. Different positions can therefore
                    ' place the same column in more than one list.
                    If SCS.FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail Then
                        For index0 As Integer = 0 To SCS.NrOfPositions - 1
                            Dim POSITIONCOLID = SCS.ColumnId & "|" & index0.ToString
                            If RowQueriesForReports.FieldsNeedCalcul.ContainsKey(POSITIONCOLID) AndAlso RowQueriesForReports.FieldsNeedCalcul(POSITIONCOLID) = "Formula" Then
                                If Not SumQueriesForReports.FieldsNeedSum.ContainsKey(SCS.ColumnId) Then
                                    SumQueriesForReports.FieldsNeedSum.Add(SCS.ColumnId, Nothing)
                                End If
                            ElseIf RowQueriesForSellingPrices.FieldsNeedCalcul.ContainsKey(POSITIONCOLID) AndAlso RowQueriesForSellingPrices.FieldsNeedCalcul(POSITIONCOLID) = "Formula" Then
                                If Not SumQueriesForSellingPrices.FieldsNeedSum.ContainsKey(SCS.ColumnId) Then
                                    SumQueriesForSellingPrices.FieldsNeedSum.Add(SCS.ColumnId, Nothing)
                                End If
                                If Not SumQueriesForAll.FieldsNeedSum.Contains(SCS.ColumnId) Then
                                    SumQueriesForAll.FieldsNeedSum.Add(SCS.ColumnId, Nothing)
                                End If
                            Else
                                If Not SumQueriesForCosts.FieldsNeedSum.ContainsKey(SCS.ColumnId) Then
                                    SumQueriesForCosts.FieldsNeedSum.Add(SCS.ColumnId, Nothing)
                                End If
                                If Not SumQueriesForAll.FieldsNeedSum.Contains(SCS.ColumnId) Then
                                    SumQueriesForAll.FieldsNeedSum.Add(SCS.ColumnId, Nothing)
                                End If
                            End If
                        Next
                    Else
                        ' Unlike the position branch, these Adds are unguarded, so each ColumnId
                        ' must reach this branch at most once per rebuild. SortedList.Add throws
                        ' on a duplicate key.
                        Dim COLID = SCS.ColumnId
                        If RowQueriesForReports.FieldsNeedCalcul.ContainsKey(COLID) AndAlso RowQueriesForReports.FieldsNeedCalcul(COLID) = "Formula" Then
                            SumQueriesForReports.FieldsNeedSum.Add(COLID, Nothing)
                        ElseIf RowQueriesForSellingPrices.FieldsNeedCalcul.ContainsKey(COLID) AndAlso RowQueriesForSellingPrices.FieldsNeedCalcul(COLID) = "Formula" Then
                            SumQueriesForSellingPrices.FieldsNeedSum.Add(COLID, Nothing)
                            SumQueriesForAll.FieldsNeedSum.Add(COLID, Nothing)
                        Else
                            SumQueriesForCosts.FieldsNeedSum.Add(COLID, Nothing)
                            SumQueriesForAll.FieldsNeedSum.Add(COLID, Nothing)
                        End If
                    End If
            End Select
            ' A shared column needing a sum is added to All and Costs together, but only when All
            ' lacks it. A column already placed in All through the selling path is not added to
            ' Costs. Both sides of "And" are always evaluated.
            If SCS.NeedsSum And SCS.SharedField = 1 Then
                Dim COLID = SCS.ColumnId
                If Not SumQueriesForAll.FieldsNeedSum.ContainsKey(COLID) Then
                    SumQueriesForAll.FieldsNeedSum.Add(COLID, Nothing)
                    SumQueriesForCosts.FieldsNeedSum.Add(COLID, Nothing)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Marks the field and every field reachable through Successors as Selling. AlreadyHandled is
    ''' filled before recursing, so cycles end and each field is visited once per list the caller
    ''' passes in.
    ''' </summary>
    Private Sub SetSuccessorsAsSelling(ByVal field As String, ByVal AlreadyHandled As List(Of String))
        If Not AlreadyHandled.Contains(field) Then
            AlreadyHandled.Add(field)
            DependencyTree(field).calc = DependencyInfo.calculation.Selling

            For Each DepField In DependencyTree(field).Successors
                SetSuccessorsAsSelling(DepField, AlreadyHandled)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Besides setting ForNomen down the successor chain, it switches DataMinutesExtended columns
    ''' from ForNomsInsteadOfMins 0 to 1. The change is stored through SetColumnDefinition.
    ''' </summary>
    Private Sub SetSuccessorsAsForNomen(ByVal field As String, ByVal AlreadyHandled As List(Of String))
        If Not AlreadyHandled.Contains(field) Then
            AlreadyHandled.Add(field)
            DependencyTree(field).ForNomen = True
            Dim cdef = VarColsMinutes(field)
            If cdef.ForNomsInsteadOfMins = 0 And cdef.FromWhichTable = FromWhichTableEnum.DataMinutesExtended Then
                cdef.ForNomsInsteadOfMins = 1
                SetColumnDefinition(View.General, cdef, False, True, "", True)
            End If

            For Each DepField In DependencyTree(field).Successors
                SetSuccessorsAsForNomen(DepField, AlreadyHandled)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same recursive walk as the Selling variant, setting ReportsOnly on the field and all
    ''' transitive successors.
    ''' </summary>
    Private Sub SetSuccessorsAsForReportOnly(ByVal field As String, ByVal AlreadyHandled As List(Of String))
        If Not AlreadyHandled.Contains(field) Then
            AlreadyHandled.Add(field)
            DependencyTree(field).calc = DependencyInfo.calculation.ReportsOnly

            For Each DepField In DependencyTree(field).Successors
                SetSuccessorsAsForReportOnly(DepField, AlreadyHandled)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Checks only direct successors, not the whole chain. The first successor whose AllowedDef is
    ''' not 4 triggers a warning naming both fields and returns False. A field with no successors
    ''' returns True.
    ''' </summary>
    Private Function AllSuccessorsAreForReportsOnly(ByVal field As String) As Boolean
        For Each DepField In DependencyTree(field).Successors
            If Not VarColsMinutes(DepField).AllowedDef = 4 Then
                Common.MyMsgBoxForAPI(String.Format(My.Resources.ReportsOnlyInconsistency, DepField, field, vbCrLf), MsgBoxStyle.Exclamation, My.Resources.General_Warning, CType(0, MsgBoxResult))
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' The field itself is always marked, but the walk continues into predecessors only when it is
    ''' for nomenclature and has a formula. Fields without a formula end their branch. Unlike the
    ''' successor version, column definitions are not changed.
    ''' </summary>
    Private Sub SetPredecessorsAsForNomen(ByVal field As String, ByVal AlreadyHandled As List(Of String))
        If Not AlreadyHandled.Contains(field) Then
            AlreadyHandled.Add(field)
            DependencyTree(field).ForNomen = True

            Dim cdef = VarColsMinutes(field)
            If (cdef.ForNomsInsteadOfMins = 1 And cdef.Formula <> "") Then

                For Each DepField In DependencyTree(field).Predecessors
                    SetPredecessorsAsForNomen(DepField, AlreadyHandled)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Direct lookup keyed by the total field, returning "" when no relation exists.
    ''' </summary>
    Public Function GetUnitFieldFromTotalField(ByVal Totalfield As String) As String
        If TotalUnitRelations.ContainsKey(Totalfield) Then

            Return TotalUnitRelations(Totalfield)

        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Reverse lookup by linear scan of all keys, returning the first key whose unit field matches
    ''' or "" when none does.
    ''' </summary>
    Public Function GetTotalFieldFromUnitField(ByVal UnitField As String) As String
        For Each key In TotalUnitRelations.Keys
            If TotalUnitRelations(key) = UnitField Then
                Return key
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Builds a map from query field name to "Formula" or "Value". Nothing as input means every
    ''' column. The first loop classifies the requested fields. The second loop adds everything
    ''' their formulas reference until nothing new appears.
    ''' </summary>
    Private Function CreateListForCollapsed(NeededFields As Dictionary(Of String, Dictionary(Of Integer, Object))) As SortedList(Of String, String)
        Dim QueryFields As New SortedList(Of String, String)
        If NeededFields Is Nothing Then
            NeededFields = New Dictionary(Of String, Dictionary(Of Integer, Object))
            For Each coldef In VarColsMinutes.Values
                NeededFields.Add(coldef.ColumnId, Nothing)
            Next
        End If
        For Each fldName In NeededFields.Keys
            Dim Mnemonic = GetFieldMnemonic(fldName)
            Dim FieldPGLevel = GetExtension(fldName)
            If VarColsMinutes.ContainsKey(Mnemonic) Then
                Dim coldef = VarColsMinutes(Mnemonic)

                Dim gColDef = coldef

                If coldef.ProgressField <> "" AndAlso VarColsMinutes.ContainsKey(coldef.ProgressField) Then
                    gColDef = VarColsMinutes.Item(coldef.ProgressField)
                    ' A progress column takes its definition from the progress field and an
                    ' extension built from ProgressLevel, with "-" made "_". For example, level -1
                    ' gives "$_1".
                    FieldPGLevel = "$" & coldef.ProgressLevel.ToString.Replace("-", "_")
                End If
                If gColDef.FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail Then
                    For index0 As Integer = 0 To gColDef.NrOfPositions - 1
                        ' Keys here are built from the progress definition's ColumnId plus
                        ' extension and position, whereas the non-PLDetail branch keeps fldName as
                        ' given.
                        Dim POSITIONCOLID = gColDef.ColumnId & FieldPGLevel & "|" & index0.ToString
                        Dim Mydef = gColDef.Formula
                        ' SumGroupsKind 3 swaps in FormulaOnGroups. A column with no formula is
                        ' included as "Value" only for SumGroupsKind 1, 6 or 7 and is left out
                        ' otherwise.
                        If gColDef.SumGroupsKind = 3 Then Mydef = gColDef.FormulaOnGroups
                        If Mydef <> "" Then
                            If Not QueryFields.ContainsKey(POSITIONCOLID) Then
                                QueryFields.Add(POSITIONCOLID, "Formula")
                            End If
                        ElseIf (gColDef.SumGroupsKind = 1 OrElse gColDef.SumGroupsKind = 6 OrElse gColDef.SumGroupsKind = 7) Then
                            If Not QueryFields.ContainsKey(POSITIONCOLID) Then
                                QueryFields.Add(POSITIONCOLID, "Value")
                            End If
                        End If
                    Next
                Else
                    Dim COLID = fldName
                    Dim Mydef = gColDef.Formula
                    If gColDef.SumGroupsKind = 3 Then Mydef = gColDef.FormulaOnGroups
                    If Mydef <> "" Then
                        If Not QueryFields.ContainsKey(COLID) Then
                            QueryFields.Add(COLID, "Formula")
                        End If
                    ElseIf (gColDef.SumGroupsKind = 1 OrElse gColDef.SumGroupsKind = 6 OrElse gColDef.SumGroupsKind = 7) Then
                        If Not QueryFields.ContainsKey(COLID) Then
                            QueryFields.Add(COLID, "Value")
                        End If
                    End If
                End If
            End If
        Next
        ' Fixed-point loop that repeats full passes until one pass adds no new key.
        Dim MustCheck As Boolean
        Do
            MustCheck = False
            ' Iterates over a copy because QueryFields is added to inside the loop.
            For Each fldName In New SortedList(Of String, String)(QueryFields).Keys
                Dim Mnemonic = GetFieldMnemonic(fldName)
                Dim FieldPGLevel = GetExtension(fldName)
                Dim coldef = VarColsMinutes(Mnemonic)
                Dim gColDef = coldef
                If coldef.ProgressField <> "" AndAlso VarColsMinutes.ContainsKey(coldef.ProgressField) Then
                    gColDef = VarColsMinutes.Item(coldef.ProgressField)
                    FieldPGLevel = "$" & coldef.ProgressLevel.ToString.Replace("-", "_")
                End If
                Dim Mydef = gColDef.Formula
                If gColDef.SumGroupsKind = 3 Then Mydef = gColDef.FormulaOnGroups
                If Mydef <> "" Then
                    Dim FRefs = GetReferencedFields(gColDef, Mydef, True)

                    For Each FRef In FRefs
                        ' References inherit the referencing field's extension, so a field under
                        ' "$_1" pulls its inputs in under "$_1" too.
                        If Not QueryFields.ContainsKey(FRef & FieldPGLevel) Then
                            Dim datass = VarColsMinutes(GetFieldMnemonic(FRef))
                            Dim Mydef2 = datass.Formula
                            If datass.SumGroupsKind = 3 Then Mydef2 = datass.FormulaOnGroups
                            ' Added references are classified by their own formula alone, with no
                            ' SumGroupsKind filter as in the first loop. IIf returns Object, and
                            ' it is converted to String on Add.
                            QueryFields.Add(FRef & FieldPGLevel, IIf(Mydef2 = "", "Value", "Formula"))
                            MustCheck = True
                        End If
                    Next
                End If
            Next
        Loop While MustCheck
        Return QueryFields
    End Function
End Class
End Namespace
