Imports LorsaTro.Common
Imports Stimulsoft.Base
Imports Dispatcher
Imports Stimulsoft.Report
Imports System.Data.SQLite
Imports LorsaTro.Data

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

    ' Les noms des champs calculés dons le cas de la comptabilité

    ' La relation entre les champs de base et les champs ajoutés

    ' Toutes les requêtes rangées pour le calcul
    ' Toutes les requêtes rangées pour le calcul de la somme

    ''' <summary>
    ''' Instructions à exécuter avant le chargement de la requête de calcul
    ''' </summary>
    Public Sub MakeGroupFormulasConsistent()

        ' A nonzero Count converts to True, so nothing is done when VarColsMinutes is Nothing or
        ' empty.
        If VarColsMinutes IsNot Nothing AndAlso VarColsMinutes.Count Then

            Initialize(False)

            Dim ColsToAdapt As New Dictionary(Of String, String)
            Dim FormulaReinit As New List(Of String)

            ' Récupère les colonnes de type autoadpt
            For Each ColDef As ColumnDefiner In VarColsMinutes.Values
                If ColDef.FromWhichTable = FromWhichTableEnum.DataMinutesExtended AndAlso
                    ColDef.FormulaOnGroups.Contains("{AutoAdapt}") Then
                    FormulaReinit.Add(ColDef.ColumnId)
                End If
            Next

            ' Récupérer les colonnes utilisant les unitaires
            For Each colId As String In TotalUnitRelations.Keys
                Dim colTotUnit As String = TotalUnitRelations(colId)
                ' Both ids must exist in VarColsMinutes, or the indexer throws.
                Dim ColUnitDef As ColumnDefiner = VarColsMinutes(colTotUnit)
                Dim ColTotDef As ColumnDefiner = VarColsMinutes(colId)
                If ColUnitDef.FromWhichTable = FromWhichTableEnum.DataMinutesExtended AndAlso
                    ColTotDef.FromWhichTable = FromWhichTableEnum.DataMinutesExtended AndAlso
                    ColTotDef.SumType = ColumnDefiner.ESumType.Sum Then
                    If ColUnitDef.SumGroupsKind = ColumnDefiner.SumOfGroups.Sum OrElse ColUnitDef.FormulaOnGroups.Contains("{AutoAdapt}") Then
                        ' When several totals point to the same unit column, the first total found
                        ' is the one used in the formula.
                        If Not ColsToAdapt.ContainsKey(colTotUnit) Then
                            ColsToAdapt.Add(colTotUnit, colId)
                            ' A column that still pairs with a summed total keeps its AutoAdapt
                            ' formula. Only the autoadapt columns left in FormulaReinit are reset
                            ' to a plain sum.
                            If FormulaReinit.Contains(colTotUnit) Then
                                FormulaReinit.Remove(colTotUnit)
                            End If
                        End If
                    End If
                End If
            Next

            ' Rendre les colonnes utilisant les unitaires automatique
            For Each colId As String In ColsToAdapt.Keys
                Dim colToDef As ColumnDefiner = VarColsMinutes(colId)
                Dim unitColId As String = ColsToAdapt(colId)
                ' For groups, the unit column becomes total divided by quantity. For example, a
                ' total of 1200 with a quantity of 4 gives 300, and a quantity of 0 gives 0
                ' instead of a division by zero. Here unitColId holds the total column id taken
                ' from ColsToAdapt.
                Dim Formula As String = "={AutoAdapt}" & "IF([Quantity] = 0, 0, [" & unitColId & "]/[Quantity])"
                ' The definition is only rewritten when the formula differs, so an unchanged
                ' column does not trigger SetColumnDefinition.
                If colToDef.FormulaOnGroups <> Formula Then
                    colToDef._SumGroupsKind = ColumnDefiner.SumOfGroups.Formula
                    colToDef.FormulaOnGroups = Formula
                    SetColumnDefinition(View.General, colToDef, False, True, "", True)
                End If
            Next

            ' Restaurer le calcul automatique qui a été remplacé si la colonne a évolué
            For Each ColID As String In FormulaReinit
                Dim CoLDef As ColumnDefiner = VarColsMinutes(ColID)
                CoLDef._SumGroupsKind = ColumnDefiner.SumOfGroups.Sum
                CoLDef.FormulaOnGroups = ""
                SetColumnDefinition(View.General, CoLDef, False, True, "", True)
            Next

            ' Initialize runs again because the definitions may have been rewritten above.
            Initialize(False)
        End If


    End Sub

    ''' <summary>
    ''' Calcule les champs lorsque la valeur ne peut être calculée qu'à partir de sa valeur dans la base de données
    ''' </summary>
    ''' <remarks>Cas des champs date (dont les prévisionnels et le suivi)</remarks>
    Public Sub CalcInit(Optional AllowSettingOfFlags As Boolean = True, Optional OnlyDependencyTree As Boolean = False)

        Dim AreSourcesChanged As Boolean = False

        ' Disposer éventuellement les requêtes déjà lancées
        If RowQueriesForCosts IsNot Nothing Then
            RowQueriesForCosts.Dispose()
            ' This is only True when queries already existed, that is, on a rebuild and not on the
            ' first call.
            AreSourcesChanged = True
        End If

        If RowQueriesForSellingPrices IsNot Nothing Then RowQueriesForSellingPrices.Dispose()
        If RowQueriesForReports IsNot Nothing Then RowQueriesForReports.Dispose()
        If RowQueriesForCollapsedGroups IsNot Nothing Then RowQueriesForCollapsedGroups.Dispose()
        If RowQueriesForCollapsedSets IsNot Nothing Then RowQueriesForCollapsedSets.Dispose()
        If RowQueriesForAll IsNot Nothing Then RowQueriesForAll.Dispose()
        If RowQueriesForAllReports IsNot Nothing Then RowQueriesForAllReports.Dispose()
        If RowQueriesForRow0 IsNot Nothing Then RowQueriesForRow0.Dispose()

        ' préparer les objets de requête pour tous les modes
        RowQueriesForCosts = New RowQueries
        RowQueriesForSellingPrices = New RowQueries
        RowQueriesForAll = New RowQueries
        RowQueriesForAllReports = New RowQueries
        RowQueriesForReports = New RowQueries
        RowQueriesForCollapsedGroups = New RowQueries
        RowQueriesForCollapsedSets = New RowQueries
        RowQueriesForRow0 = New RowQueries

        ' Ajouter les champs dans les requêtes en fonction du contenu des colonnes
        AddFormulaFields()

        ' With OnlyDependencyTree, the query objects only get their fields. They are not prepared,
        ' and the hosting list and overhead check are left as they were.
        If Not OnlyDependencyTree Then
            CalcInit(RowQueriesForCosts, CalcMode.Costs)
            CalcInit(RowQueriesForAll, CalcMode.All)
            CalcInit(RowQueriesForSellingPrices, CalcMode.SellingPrices)
            CalcInit(RowQueriesForReports, CalcMode.Reports)
            CalcInit(RowQueriesForAllReports, CalcMode.AllReports)
            CalcInit(RowQueriesForCollapsedGroups, CalcMode.CollapsedGroups)
            CalcInit(RowQueriesForCollapsedSets, CalcMode.CollapsedSets)
            CalcInit(RowQueriesForRow0, CalcMode.Row0)

            ' The list is cleared first so that ids from a previous build do not remain.
            HostingFieldsNeededForCalcReferencedRow.Clear()
            If DatabaseOfEstimate Then
                For Each ColDef As ColumnDefiner In VarColsMinutes.Values
                    ' Only hosting or WBS columns that the All-mode query must calculate are kept.
                    If ColDef.IsWBSOrHostingOriented AndAlso RowQueriesForAll.FieldsNeedCalcul.ContainsKey(ColDef.ColumnId) Then
                        HostingFieldsNeededForCalcReferencedRow.Add(ColDef.ColumnId)
                    End If
                Next
            End If

            ' Flags are only set when the caller allows it and the sources were rebuilt.
            OverheadVerifyReferencedAreas(AllowSettingOfFlags And AreSourcesChanged)
        End If
    End Sub

    ''' <summary>
    ''' Calcule les champs lorsque la valeur ne peut être calculée qu'à partir de sa valeur dans la base de données
    ''' </summary>
    ''' <remarks>Cas des champs date (dont les prévisionnels et le suivi)</remarks>
    Private Sub CalcInitSum()

        ' Disposer éventuellement les requêtes déjà lancées
        If SumQueriesForAll IsNot Nothing Then SumQueriesForAll.Dispose()
        If SumQueriesForCosts IsNot Nothing Then SumQueriesForCosts.Dispose()
        If SumQueriesForSellingPrices IsNot Nothing Then SumQueriesForSellingPrices.Dispose()
        If SumQueriesForReports IsNot Nothing Then SumQueriesForReports.Dispose()

        ' préparer les objets de requête pour tous les modes
        SumQueriesForAll = New SumQueries
        SumQueriesForCosts = New SumQueries
        SumQueriesForSellingPrices = New SumQueries
        SumQueriesForReports = New SumQueries

        ' Ajouter les champs dans les requêtes en fonction du contenu des colonnes
        AddSumFields()

        ' AddSumFields must run before this, on the newly created objects.
        CalcInitSum(SumQueriesForAll)
        CalcInitSum(SumQueriesForCosts)
        CalcInitSum(SumQueriesForSellingPrices)
        CalcInitSum(SumQueriesForReports)

    End Sub

End Class

End Namespace
