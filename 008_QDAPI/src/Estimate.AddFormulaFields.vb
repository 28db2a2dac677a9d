' Builds a dependency graph of the estimate's variable columns and uses it to decide which fields
' each row query must compute and which it must only read. AddFormulaFields fills DependencyTree
' and TotalUnitRelations, then runs a fixed sequence of passes. These passes classify nodes as
' costs, selling, reports-only, nomenclature-related and WBS or host results. It finally hands
' field lists and special reference lists to the RowQueries objects. GetSpecialPredecessor and
' AddSpecialField supply the implicit input a column depends on, such as a currency, kind id or
' Gantt task. A lazily built WBS field repository and a routine that writes mnemonics for
' condensed virtual WBS columns complete the file.
Imports System.Data.SqlClient
Imports Qdv.CommonApi
Imports Qdv.UserApi

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

#Region "Alphabetical list of variables"

#End Region


    ''' <summary>
    ''' Rebuilds DependencyTree and TotalUnitRelations from scratch on each call, and ends by
    ''' replacing the FieldsNeedCalcul and SpecialRefs lists of the row queries. The passes must run
    ''' in this order, because each later pass reads the calc kinds and flags set by earlier ones.
    ''' In the lists, "Formula" marks a field computed in that query and "Value" marks one added
    ''' only because computed fields depend on it.
    ''' </summary>
    Private Sub AddFormulaFields()
        DependencyTree = New SortedList(Of String, DependencyInfo)
        TotalUnitRelations = New Dictionary(Of String, String)
        Dim FieldsCosts As New SortedList(Of String, String)
        Dim FieldsSelling As New SortedList(Of String, String)
        Dim FieldsReports As New SortedList(Of String, String)
        Dim FieldsAll As New SortedList(Of String, String)
        Dim FieldsAllReports As New SortedList(Of String, String)
        ' FieldsCollapsed comes ready-made from CreateListForCollapsed and is not touched by the
        ' graph passes; the same list instance is later given to both the collapsed-set and
        ' collapsed-group queries.
        Dim FieldsCollapsed As SortedList(Of String, String) = CreateListForCollapsed(Nothing)
        Dim FieldsRow0 As New SortedList(Of String, String)

        Dim WorkForReports As Boolean
        Dim SpecialRefsCosts As SortedList(Of String, String)
        Dim SpecialRefsSelling As SortedList(Of String, String)
        Dim SpecialRefsForCollapsed As SortedList(Of String, String)
        Dim SpecialRefsReports As SortedList(Of String, String)
        Dim SpecialRefsForCollapsedReports As SortedList(Of String, String)
        Dim SL As SortedList

        ' The first pass creates one empty node per field, so the second pass can link references
        ' in any order. Detail-table columns get one node per position, keyed "ColumnId|index"; a
        ' column "X" with NrOfPositions 3 yields "X|0", "X|1" and "X|2". Add throws on a duplicate
        ' key.
        For Each coldef As ColumnDefiner In VarColsMinutes.Values
            If coldef.FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail Then
                For i As Integer = 0 To coldef.NrOfPositions - 1
                    Dim depinfo As New DependencyInfo
                    DependencyTree.Add(coldef.ColumnId & "|" & i.ToString, depinfo)
                Next i
            Else
                Dim depinfo As New DependencyInfo
                DependencyTree.Add(coldef.ColumnId, depinfo)
            End If
        Next coldef
        ' The second pass wires edges: a formula's referenced fields become the node's
        ' Predecessors, and the node is appended to each referenced node's Successors. Every
        ' referenced id must already be a key of DependencyTree, or the indexer throws. A formula
        ' with no references is classed as Costs at once.
        For Each coldef As ColumnDefiner In VarColsMinutes.Values
            If coldef.FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail Then
                For i As Integer = 0 To coldef.NrOfPositions - 1
                    Dim depinfo As DependencyInfo
                    depinfo = DependencyTree(coldef.ColumnId & "|" & i.ToString)
                    If coldef.Formula <> "" Then
                        Dim RefFields As List(Of String)
                        RefFields = GetReferencedFields(coldef, coldef.Formula, True)
                        depinfo.Predecessors = RefFields
                        If RefFields.Count = 0 Then
                            depinfo.calc = DependencyInfo.calculation.Costs
                        End If
                        For j As Integer = 0 To RefFields.Count - 1
                            DependencyTree(RefFields(j)).Successors.Add(coldef.ColumnId & "|" & i.ToString)
                        Next j
                    End If
                Next i
            Else
                Dim depinfo As DependencyInfo = DependencyTree(coldef.ColumnId)
                ' Both selling coefficient columns start as OverheadResultSelling whether or not
                ' they have a formula, so the selling propagation further down treats them as
                ' roots.
                If coldef.HardColumnName = "SellingCoefficientMT" Or coldef.HardColumnName = "SellingCoefficientWF" Then
                    depinfo.calc = DependencyInfo.calculation.OverheadResultSelling
                End If
                If coldef.Formula <> "" Then
                    Dim RefFields As List(Of String)
                    RefFields = GetReferencedFields(coldef, coldef.Formula, True)
                    ' Records total-from-unit pairs. The formula needs exactly two references, a
                    ' "*" anywhere in its text, and "Quantity" as one of them; the column is then
                    ' mapped to the other reference. "Quantity*UnitCost" gives column ->
                    ' "UnitCost", while "Quantity+UnitCost" and three-reference formulas add
                    ' nothing.
                    If RefFields.Count = 2 Then
                        If coldef.Formula.Contains("*") Then
                            If RefFields(0) = "Quantity" Then
                                TotalUnitRelations.Add(coldef.ColumnId, RefFields(1))
                            ElseIf RefFields(1) = "Quantity" Then
                                TotalUnitRelations.Add(coldef.ColumnId, RefFields(0))
                            End If
                        End If
                    End If
                    depinfo.Predecessors = RefFields
                    If RefFields.Count = 0 Then
                        depinfo.calc = DependencyInfo.calculation.Costs
                    End If
                    For j As Integer = 0 To RefFields.Count - 1
                        DependencyTree(RefFields(j)).Successors.Add(coldef.ColumnId)
                    Next j
                End If
                ' The special predecessor is an implicit input not named in the formula. It is
                ' kept only when it is itself a variable column, and it is linked through
                ' SpecialSuccessors, apart from the ordinary edges.
                Dim SpecPred As String = GetSpecialPredecessor(coldef)
                If SpecPred <> "" Then
                    If VarColsMinutes.ContainsKey(SpecPred) Then
                        depinfo.SpecialPredecessor = SpecPred
                        DependencyTree(SpecPred).SpecialSuccessors.Add(coldef.ColumnId)
                    End If
                End If
            End If
        Next coldef
        ' WorkForReports stays True only if every field with AllowedDef 4 feeds nothing but
        ' report-only fields; the first failing field ends the scan. It gates the report-only
        ' propagation further down.
        WorkForReports = True
        For Each fieldid As String In VarColsMinutes.Keys
            If VarColsMinutes(fieldid).AllowedDef = 4 Then
                If Not AllSuccessorsAreForReportsOnly(fieldid) Then
                    WorkForReports = False
                    Exit For
                End If
            End If
        Next fieldid
        ' _CostFields holds everything CostPerUnit depends on. If any selling return field is
        ' among them, HasCostFactors is raised; this method never lowers it.
        _CostFields = GetPredecessorsOfField("CostPerUnit", False)
        If Not HasCostFactors Then
            For Each fieldid As String In SellingReturnFields
                If CostFields.Contains(fieldid) Then
                    HasCostFactors = True
                    Exit For
                End If
            Next fieldid
        End If
        ' if in the workbook for OVH calculations there is a column used as a coefficient in selling,
        ' set its "calc" property to "OverheadResultSelling"
        For Each ws As SpreadsheetGear.IWorksheet In OverheadWorkbook.Worksheets
            ' Only overhead sheets whose cell IV2 holds one of these five kinds are scanned. On
            ' them, columns from index 2 to the last that return a selling factor carry their
            ' field id in row index 7. Such a field becomes OverheadResultSelling unless
            ' CostPerUnit depends on it, so cost inputs keep their class.
            Dim formOfColumn As String = ws.Cells("IV2").Text
            If formOfColumn = "LIST BOX" OrElse formOfColumn = "MATERIAL" _
                OrElse formOfColumn = "WORKFORCE" OrElse formOfColumn = "TIMEFRAMEM" OrElse formOfColumn = "TIMEFRAMEW" Then
                Dim LC As Integer = GetLastColumn(ws)
                For ci As Integer = 2 To LC
                    If GetColumnKind(ws, ci) = SortOfColumn.FreeColumnWhichReturnsSellingFactor Then
                        Dim colID As String = ws.Cells(7, ci).Text
                        If DependencyTree.ContainsKey(colID) Then
                            If Not CostFields.Contains(colID) Then
                                DependencyTree(colID).calc = DependencyInfo.calculation.OverheadResultSelling
                            End If
                        End If
                    End If
                Next ci
            End If
        Next
        ' Each selling root, meaning an OverheadResultSelling field or ForcedSellingPricePerUnit,
        ' passes every direct successor to SetSuccessorsAsSelling. Each call starts with a new
        ' empty list.
        For Each colID As String In VarColsMinutes.Keys
            If DependencyTree.ContainsKey(colID) Then
                If DependencyTree(colID).calc = DependencyInfo.calculation.OverheadResultSelling OrElse colID = "ForcedSellingPricePerUnit" Then
                    For Each successorID As String In DependencyTree(colID).Successors
                        SetSuccessorsAsSelling(successorID, New List(Of String))
                    Next successorID
                End If
            End If
        Next colID
        ' Each field takes only the first matching branch: report-only propagation, then
        ' nomenclature propagation both ways, then the coefficient case, then formula sums. A
        ' SumGroupsKind 3 field with FormulaOnGroups but another hard column name enters the third
        ' branch and does nothing, so it never reaches the SumType test. The coefficient case
        ' reads references from FormulaOnGroups, the last case from Formula.
        For Each fieldid As String In VarColsMinutes.Keys
            Dim coldef As ColumnDefiner = VarColsMinutes(fieldid)
            If coldef.AllowedDef = 4 AndAlso WorkForReports AndAlso coldef.ListBox < 2 Then
                If coldef.Formula <> "" Then
                    SetSuccessorsAsForReportOnly(fieldid, New List(Of String))
                End If
            ElseIf coldef.ForNomsInsteadOfMins = 1 And coldef.Formula <> "" Then
                SetSuccessorsAsForNomen(fieldid, New List(Of String))
                SetPredecessorsAsForNomen(fieldid, New List(Of String))
            ElseIf coldef.SumGroupsKind = 3 AndAlso coldef.FormulaOnGroups <> "" Then
                Select Case coldef.HardColumnName
                    Case "CoefficientMT", "CoefficientMTPct", "CoefficientWF", "CoefficientWFPct"
                        DependencyTree(fieldid).ForNomenCoeff = True
                        Dim refFields As List(Of String) = GetReferencedFields(coldef, coldef.FormulaOnGroups, True)
                        For Each refFieldID As String In refFields
                            DependencyTree(refFieldID).ForNomenCoeff = True
                        Next refFieldID
                End Select
            ElseIf coldef.SumType = ColumnDefiner.ESumType.Formula Then
                ' go through all predecessors and set their ForNomenCoeff to true
                DependencyTree(fieldid).ForNomenCoeff = True
                Dim refFields As List(Of String) = GetReferencedFields(coldef, coldef.Formula, True)
                For Each refFieldID As String In refFields
                    DependencyTree(refFieldID).ForNomenCoeff = True
                Next refFieldID
            End If
        Next
        ' Any node that has predecessors but is still NoCalc after the propagation passes defaults
        ' to Costs. Running this afterwards keeps selling and report classes from being
        ' overwritten.
        For Each coldef As ColumnDefiner In VarColsMinutes.Values
            If coldef.FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail Then
                For i As Integer = 0 To coldef.NrOfPositions - 1
                    Dim fieldid As String = coldef.ColumnId & "|" & i.ToString
                    If DependencyTree(fieldid).Predecessors.Count > 0 And DependencyTree(fieldid).calc = DependencyInfo.calculation.NoCalc Then
                        DependencyTree(fieldid).calc = DependencyInfo.calculation.Costs
                    End If
                Next i
            Else
                Dim fieldid As String = coldef.ColumnId
                If DependencyTree(fieldid).Predecessors.Count > 0 And DependencyTree(fieldid).calc = DependencyInfo.calculation.NoCalc Then
                    DependencyTree(fieldid).calc = DependencyInfo.calculation.Costs
                End If
            End If
        Next coldef
        ' Source flags reach one level only: a node computed as Selling, Costs or ReportsOnly
        ' flags itself and its direct predecessors with the matching flag. A field can therefore
        ' be a source for several calculations, while inputs further up the chain stay unflagged
        ' here.
        For Each coldef As ColumnDefiner In VarColsMinutes.Values
            If coldef.FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail Then
                For i As Integer = 0 To coldef.NrOfPositions - 1
                    Dim fieldid As String = coldef.ColumnId & "|" & i.ToString
                    If DependencyTree(fieldid).calc = DependencyInfo.calculation.Selling Then
                        DependencyTree(fieldid).SellingSource = True
                        For Each PredID As String In DependencyTree(fieldid).Predecessors
                            DependencyTree(PredID).SellingSource = True
                        Next PredID
                    End If
                    If DependencyTree(fieldid).calc = DependencyInfo.calculation.Costs Then
                        DependencyTree(fieldid).CostSource = True
                        For Each PredID As String In DependencyTree(fieldid).Predecessors
                            DependencyTree(PredID).CostSource = True
                        Next PredID
                    End If
                    If DependencyTree(fieldid).calc = DependencyInfo.calculation.ReportsOnly Then
                        DependencyTree(fieldid).ReportsSource = True
                        For Each PredID As String In DependencyTree(fieldid).Predecessors
                            DependencyTree(PredID).ReportsSource = True
                        Next PredID
                    End If
                Next i
            Else
                Dim fieldid As String = coldef.ColumnId
                If DependencyTree(fieldid).calc = DependencyInfo.calculation.Selling Then
                    DependencyTree(fieldid).SellingSource = True
                    For Each PredID As String In DependencyTree(fieldid).Predecessors
                        DependencyTree(PredID).SellingSource = True
                    Next PredID
                End If
                If DependencyTree(fieldid).calc = DependencyInfo.calculation.Costs Then
                    DependencyTree(fieldid).CostSource = True
                    For Each PredID As String In DependencyTree(fieldid).Predecessors
                        DependencyTree(PredID).CostSource = True
                    Next PredID
                End If
                If DependencyTree(fieldid).calc = DependencyInfo.calculation.ReportsOnly Then
                    DependencyTree(fieldid).ReportsSource = True
                    For Each PredID As String In DependencyTree(fieldid).Predecessors
                        DependencyTree(PredID).ReportsSource = True
                    Next PredID
                End If
                ' A formula-less column summed as Sum or one of the ValueIf kinds is a cost source
                ' even with no formula successor.
                If coldef.Formula = "" Then
                    Select Case coldef.SumType
                        Case ColumnDefiner.ESumType.Sum, ColumnDefiner.ESumType.ValueIfEqual, _
                             ColumnDefiner.ESumType.ValueIfHigher, ColumnDefiner.ESumType.ValueIfLower
                            DependencyTree(fieldid).CostSource = True
                    End Select
                End If
            End If
        Next coldef
        ' For database estimates, sweeps repeat until one marks nothing new. A node qualifies only
        ' when all its predecessors are WBS- or host-oriented variable columns and the node is a
        ' DataMinutesExtended field that needs no sum; a node without predecessors never
        ' qualifies. It becomes a host-oriented result if at least one predecessor is
        ' host-oriented or already a host-oriented result, otherwise a WBS-oriented result.
        If DatabaseOfEstimate Then ' set the HostOrWBSresult property to additional columns
            Dim done As Boolean = True
            ' Despite its name, done means a node was newly marked during the last sweep.
            While done
                done = False
                For Each fieldid As String In DependencyTree.Keys
                    Dim depinfo As DependencyInfo = DependencyTree(fieldid)
                    Dim allPredsAreWBS As Boolean = False
                    Dim allPredsAreHostOriented As Boolean = False
                    For Each predid As String In depinfo.Predecessors
                        If VarColsMinutes.ContainsKey(predid) Then
                            If VarColsMinutes(predid).IsWBSOrHostingOriented Then
                                Select Case VarColsMinutes(fieldid).FromWhichTable
                                    Case FromWhichTableEnum.DataMinutesExtended
                                        ' a field in DataMinutesExtended whose HARD column is only used for "sums" must be finished valid for the WBS calc
                                        If VarColsMinutes(fieldid).NeedsSum Then
                                            allPredsAreWBS = False
                                            Exit For
                                        Else
                                            allPredsAreWBS = True
                                            If VarColsMinutes(predid).IsHostingOriented _
                                            OrElse DependencyTree(predid).ResultOfHostOrientedCalc Then
                                                allPredsAreHostOriented = True
                                            End If
                                        End If
                                    Case Else
                                        allPredsAreWBS = False
                                        Exit For
                                End Select
                            Else
                                allPredsAreWBS = False
                                Exit For
                            End If
                        Else
                            allPredsAreWBS = False
                            Exit For
                        End If
                    Next predid
                    If allPredsAreWBS Then
                        If Not depinfo.ResultOfHostOrWBSOrientedCalc Then
                            If allPredsAreHostOriented Then
                                depinfo.ResultOfHostOrientedCalc = True
                            Else
                                depinfo.ResultOfWBSOrientedCalc = True
                            End If
                            done = True
                        End If
                    End If
                Next fieldid
            End While
        End If
        ' Both of these fields may exist but must not be referenced. A critical message is shown
        ' for each one that has successors, and the build still goes on.
        If DependencyTree.ContainsKey("WBS_InternalQuantityTotal") Then
            If DependencyTree("WBS_InternalQuantityTotal").Successors.Count > 0 Then
                Common.MyMsgBoxForAPI(String.Format(My.Resources.FieldCannotBeUsedAnyLonger, "WBS_InternalQuantityTotal"), _
                    MsgBoxStyle.Critical, My.Resources.ErrorSimple, CType(0, MsgBoxResult))
            End If
        End If
        If DependencyTree.ContainsKey("WBS_InternalQuantityOptionsTotal") Then
            If DependencyTree("WBS_InternalQuantityOptionsTotal").Successors.Count > 0 Then
                Common.MyMsgBoxForAPI(String.Format(My.Resources.FieldCannotBeUsedAnyLonger, "WBS_InternalQuantityOptionsTotal"), _
                    MsgBoxStyle.Critical, My.Resources.ErrorSimple, CType(0, MsgBoxResult))
            End If
        End If
        ' QuantityReps is reset to an empty list here and is not filled by this method.
        QuantityReps = New List(Of String)
        SpecialRefsCosts = New SortedList(Of String, String)
        SpecialRefsSelling = New SortedList(Of String, String)
        SpecialRefsForCollapsed = New SortedList(Of String, String)
        SpecialRefsReports = New SortedList(Of String, String)
        SpecialRefsForCollapsedReports = New SortedList(Of String, String)

        ' Turns the graph into the query lists. A node's calc kind puts it as "Formula" into its
        ' own lists first, and these kinds exclude each other, so those plain Add calls cannot
        ' collide. Source flags then add it as "Value" only where it is missing, and its special
        ' predecessor goes to the matching special list. A Selling node that is also a CostSource
        ' sits in FieldsSelling as "Formula" and in FieldsCosts as "Value".
        For Each fieldid As String In DependencyTree.Keys
            Dim depinfo As DependencyInfo = DependencyTree(fieldid)
            If depinfo.calc = DependencyInfo.calculation.Selling Then
                FieldsSelling.Add(fieldid, "Formula")
                FieldsAll.Add(fieldid, "Formula")
                FieldsAllReports.Add(fieldid, "Formula")
            ElseIf depinfo.calc = DependencyInfo.calculation.Costs Then
                FieldsCosts.Add(fieldid, "Formula")
                FieldsAll.Add(fieldid, "Formula")
                FieldsAllReports.Add(fieldid, "Formula")
            ElseIf depinfo.calc = DependencyInfo.calculation.ReportsOnly Then
                FieldsReports.Add(fieldid, "Formula")
                FieldsAllReports.Add(fieldid, "Formula")
            End If
            ' handle the case that a field is source of BOTH Selling and Costs calculation.
            ' the complication of "recalculate all" for "for all reports only" is not
            ' handled for now. careful in the future.
            If depinfo.SellingSource Then
                If Not FieldsSelling.ContainsKey(fieldid) Then
                    FieldsSelling.Add(fieldid, "Value")
                End If
                AddSpecialField(SpecialRefsSelling, fieldid)
            End If
            If depinfo.CostSource Then
                If Not FieldsCosts.ContainsKey(fieldid) Then
                    FieldsCosts.Add(fieldid, "Value")
                End If
                AddSpecialField(SpecialRefsCosts, fieldid)
            End If
            If depinfo.SellingSource Or depinfo.CostSource Then
                If Not FieldsAll.ContainsKey(fieldid) Then FieldsAll.Add(fieldid, "Value")
                AddSpecialField(SpecialRefsForCollapsed, fieldid)
                If Not FieldsAllReports.ContainsKey(fieldid) Then FieldsAllReports.Add(fieldid, "Value")
                AddSpecialField(SpecialRefsForCollapsedReports, fieldid)
            End If
            If depinfo.ReportsSource Then
                If Not FieldsReports.ContainsKey(fieldid) Then
                    FieldsReports.Add(fieldid, "Value")
                End If
                AddSpecialField(SpecialRefsReports, fieldid)
                If Not FieldsAllReports.ContainsKey(fieldid) Then FieldsAllReports.Add(fieldid, "Value")
                AddSpecialField(SpecialRefsForCollapsedReports, fieldid)
            End If
            ' Numeric shared fields are added to the costs and both collapsed special lists,
            ' whatever their calc kind.
            If VarColsMinutes.ContainsKey(fieldid) Then
                If VarColsMinutes(fieldid).SharedField = 1 AndAlso VarColsMinutes(fieldid).FieldFormat = Qdv.CommonApi.FieldFormat.Number Then
                    If Not SpecialRefsForCollapsed.ContainsKey(fieldid) Then
                        SpecialRefsForCollapsed.Add(fieldid, "Value")
                    End If
                    If Not SpecialRefsForCollapsedReports.ContainsKey(fieldid) Then
                        SpecialRefsForCollapsedReports.Add(fieldid, "Value")
                    End If
                    If Not SpecialRefsCosts.ContainsKey(fieldid) Then
                        SpecialRefsCosts.Add(fieldid, "Value")
                    End If
                End If
            End If
        Next fieldid
        SL = New SortedList
        For Each fieldid As String In FieldsCosts.Keys
            If FieldsSelling.ContainsKey(fieldid) Then
                SL.Add(fieldid, FieldsCosts(fieldid))
            End If
        Next
        ' FieldsRow0 starts with every field summed by formula, then gains the fields those
        ' formulas reference. Each reference is added as "Formula" or "Value" according to the
        ' SumType found through GetFieldMnemonic. For example, A with SumType Formula referencing
        ' B and C yields A, B and C, with B and C marked by their own SumType.
        For Each fieldid As String In VarColsMinutes.Keys
            Dim coldef As ColumnDefiner = VarColsMinutes(fieldid)
            If coldef.SumType = ColumnDefiner.ESumType.Formula Then
                If Not FieldsRow0.ContainsKey(fieldid) Then
                    FieldsRow0.Add(fieldid, "Formula")
                End If
            End If
        Next
        Dim Repeat As Boolean
        Do
            Repeat = False
            ' The list is copied before enumeration, because a SortedList throws if it is changed
            ' while being enumerated. The loop repeats until a pass adds nothing.
            Dim NewLIst As New SortedList(Of String, String)(FieldsRow0)
            For Each fieldid As String In NewLIst.Keys
                Dim coldef As ColumnDefiner = VarColsMinutes(fieldid)
                If coldef.SumType = ColumnDefiner.ESumType.Formula Then
                    Dim RefFieldID As List(Of String) = GetReferencedFields(coldef, coldef.Formula, True)
                    For Each Ref As String In RefFieldID
                        If Not FieldsRow0.ContainsKey(Ref) Then
                            Dim coldefRef As ColumnDefiner = VarColsMinutes(GetFieldMnemonic(Ref))
                            FieldsRow0.Add(Ref, IIf(coldefRef.SumType = ColumnDefiner.ESumType.Formula, "Formula", "Value"))
                            Repeat = True
                        End If
                    Next
                End If
            Next
        Loop Until Not Repeat
        ' In database estimates, SetDepth is also added as "Value" to both "all" lists before they
        ' are handed over.
        Me.RowQueriesForCosts.FieldsNeedCalcul = FieldsCosts
        Me.RowQueriesForSellingPrices.FieldsNeedCalcul = FieldsSelling
        Me.RowQueriesForReports.FieldsNeedCalcul = FieldsReports
        If DatabaseOfEstimate Then
            If Not FieldsAll.ContainsKey("SetDepth") Then
                FieldsAll.Add("SetDepth", "Value")
            End If
            If Not FieldsAllReports.ContainsKey("SetDepth") Then
                FieldsAllReports.Add("SetDepth", "Value")
            End If
        End If
        Me.RowQueriesForAll.FieldsNeedCalcul = FieldsAll
        Me.RowQueriesForAllReports.FieldsNeedCalcul = FieldsAllReports
        Me.RowQueriesForCollapsedSets.FieldsNeedCalcul = FieldsCollapsed
        Me.RowQueriesForCollapsedGroups.FieldsNeedCalcul = FieldsCollapsed
        Me.RowQueriesForRow0.FieldsNeedCalcul = FieldsRow0

        ' Only five queries receive new special lists here; the collapsed-set, collapsed-group and
        ' row-0 queries keep whatever SpecialRefs they already held.
        Me.RowQueriesForCosts.SpecialRefs = SpecialRefsCosts
        Me.RowQueriesForSellingPrices.SpecialRefs = SpecialRefsSelling
        Me.RowQueriesForAll.SpecialRefs = SpecialRefsForCollapsed
        Me.RowQueriesForAllReports.SpecialRefs = SpecialRefsForCollapsedReports
        Me.RowQueriesForReports.SpecialRefs = SpecialRefsReports
    End Sub
    ''' <summary>
    ''' Returns the id of the implicit input a column depends on, or "" if there is none; the first
    ''' matching branch wins. List-box columns map to their hard column name. DataMinutesPL columns
    ''' map to "TaskInGantt" only when some set follows planner curves and the Gantt is not
    ''' Disabled; otherwise they get "". Rate, coefficient and time columns map to a sibling id with
    ''' the suffix swapped, so "P_TimeRate" gives "P_KindID".
    ''' </summary>
    Private Function GetSpecialPredecessor(ByVal coldef As ColumnDefiner) As String
        'gets the special field from which this field depends: Currency, TimeUnit, TimeFrame, etc
        Dim ColumnId As String = coldef.ColumnId
        Dim SpecialInput As String = ""
        If coldef.FromWhichTable = FromWhichTableEnum.ListBox Then
            SpecialInput = coldef.HardColumnName
        ElseIf coldef.FromWhichTable = FromWhichTableEnum.DataMinutesPL Then
            If SetsWithTimeFrameCurvesFollowingPlanner.Count > 0 AndAlso _
              GanttFeature <> EGantt.Disabled Then
                SpecialInput = "TaskInGantt"
            End If
        ElseIf coldef.HardColumnName.StartsWith("CurrencyRate") Then
            ' Replace changes every occurrence, so "X_CurrencyRate" maps to "X_Currency".
            SpecialInput = ColumnId.Replace("CurrencyRate", "Currency")
        ElseIf coldef.HardColumnName = "SellingCoefficientMT" Then
            ' The longer suffix is replaced first, so "M_SellingCoefficientFromOVH" becomes
            ' "M_KindID"; in the other order it would become "M_KindIDFromOVH".
            SpecialInput = ColumnId.Replace("_SellingCoefficientFromOVH", "_KindID")
            SpecialInput = SpecialInput.Replace("_SellingCoefficient", "_KindID")
        ElseIf coldef.HardColumnName = "TimeUnit" Then
            SpecialInput = ColumnId.Replace("_TimeUnit", "_KindID")
        ElseIf coldef.HardColumnName = "TimePerBasicUnit" Then
            SpecialInput = ColumnId.Replace("_TimePerBasicUnit", "_KindID")
        ElseIf coldef.HardColumnName = "TimeRate" Then
            SpecialInput = ColumnId.Replace("_TimeRate", "_KindID")
        ElseIf coldef.HardColumnName = "SellingCoefficientWF" Then
            SpecialInput = ColumnId.Replace("_SellingCoefficientFromOVH", "_KindID")
            SpecialInput = SpecialInput.Replace("_SellingCoefficient", "_KindID")
        ElseIf coldef.ColumnId = "Gantt_Duration" Or coldef.ColumnId = "Gantt_StartDate" Or coldef.ColumnId = "Gantt_EndDate" Then
            SpecialInput = "TaskInGantt"
        End If
        Return SpecialInput
    End Function
    ''' <summary>
    ''' Does nothing when WantedField is not a variable column, has no special predecessor, or that
    ''' id is already present. Repeated calls therefore add each id to a list at most once.
    ''' </summary>
    Private Sub AddSpecialField(ByVal fields As SortedList(Of String, String), ByVal WantedField As String)
        If VarColsMinutes.ContainsKey(WantedField) Then
            Dim ColDef As ColumnDefiner = VarColsMinutes(WantedField)
            Dim SpecialInput As String = GetSpecialPredecessor(ColDef)
            If SpecialInput <> "" And Not fields.ContainsKey(SpecialInput) Then
                fields.Add(SpecialInput, "Value")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Created and initialized on the first read; later reads return that same instance.
    ''' </summary>
    Public ReadOnly Property WbsFieldsRepository As WbsFieldsRepository ' for WbsForms
        Get
            If _WbsFieldsRepository Is Nothing Then
                _WbsFieldsRepository = New WbsFieldsRepository(Me)
                _WbsFieldsRepository.Initialize()
            End If
            Return _WbsFieldsRepository
        End Get
    End Property

    ''' <summary>
    ''' Works on the second worksheet, since SpreadsheetGear indexes worksheets, rows and columns
    ''' from zero. From column index 26, a column with a numeric value in row 1 and "Condensed" in
    ''' row 0 gets "WBS_" plus the text of wbsfield written into row 7. The scan stops at the first
    ''' column whose row 1 is not numeric, or after index 255; a missing workbook leaves nothing to
    ''' do.
    ''' </summary>
    Private Sub CreateWBSMnemonics(ByVal WBSWorkbook As SpreadsheetGear.IWorkbook)
        If WBSWorkbook Is Nothing Then
            Exit Sub
        End If
        Dim wsBase As SpreadsheetGear.IWorksheet = WBSWorkbook.Worksheets(1)
        ' Protection is lifted for the writes and restored in Finally, so the sheet ends protected
        ' even if a write throws.
        Try
            wsBase.Unprotect("")
            'virtual WBS fields start in column 26
            For c As Integer = 26 To 255
                If IsNumeric(wsBase.Cells(1, c).Value) Then
                    Dim wbsfield As CC = CType(wsBase.Cells(1, c).Value, Integer)
                    If wsBase.Cells(0, c).Value = "Condensed" Then
                        wsBase.Cells(7, c).Value = "WBS_" & wbsfield.ToString
                    End If
                Else
                    Exit For
                End If
            Next c
        Finally
            wsBase.Protect("")
        End Try
    End Sub

End Class
End Namespace
