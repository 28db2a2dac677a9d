' Holds the estimate's display options as booleans, each saved in the estimate's information store
' under the key "#<name>#". The constructor reads every stored value and, for any that cannot be
' read, writes a default back through SetFlag in forced mode. SetFlag records and saves a change.
' For the two percent-coefficient options it also relabels overhead sheets, swaps which
' coefficient column each view shows and rewrites field keys on lookup sheets. For
' CompatibleWithVersion7_11 it reloads planner sheets and marks the estimate's cached data for
' refresh.
Namespace QDAPI
Public Class clDisplayOptions
    ''' <summary>
    ''' Values run from 0 upward in declaration order; LastField is a sentinel that sizes the flag
    ''' array and ends no loop here.
    ''' </summary>
    Public Enum FL
        EfficiencyAsPercent
        NegotiationAsPercent
        ImportSetsCollapsed
        TakeCollapsedFromDatabase
        InsertSetsFromBaseCollapsed
        DisplayPlannerAsWBS
        CompatibleWithVersion7_11
        AllowUsersToSeeAllFieldsInReports
        LastField
    End Enum
    ''' <summary>
    ''' Sized by LastField, so it has one slot per option plus an unused slot at the LastField
    ''' index.
    ''' </summary>
    Private flags(FL.LastField) As Boolean
    ''' <summary>
    ''' Nothing in this class fills or reads this map; it is open for callers to use.
    ''' </summary>
    Public SetOthersWhenSet As New Dictionary(Of FL, List(Of FL))
    ''' <summary>
    ''' The constructor registers ImportSetsCollapsed and TakeCollapsedFromDatabase as keys that
    ''' share one list instance, so a change to that list is seen under both keys.
    ''' </summary>
    Public Only1Allowed As New Dictionary(Of FL, List(Of FL))
    Private estimate As Estimate
    Public Function GetFlag(ByVal flagId As FL) As Boolean
        Return flags(flagId)
    End Function
    ''' <summary>
    ''' Without forced, an unchanged value is ignored. With forced, the value is saved even if
    ''' unchanged, and the sheet and column work is skipped while the estimate's calculation is not
    ''' initialized.
    ''' </summary>
    Public Sub SetFlag(ByVal flagId As FL, ByVal value As Boolean, Optional ByVal forced As Boolean = False)
        If flags(flagId) <> value Or forced Then
            flags(flagId) = value
            ' The option's enum name wrapped in "#" is the storage key, matching the key the
            ' constructor reads back.
            Dim flagShortName As String = "#" & flagId.ToString & "#"
            estimate.AllowWritingPrivateVariables = True
            ' CType converts True to -1 and False to 0; the constructor's "<> 0" test turns either
            ' back into the right boolean.
            estimate.SetInformation(flagShortName, CType(value, Integer), "", False, Not forced)
            estimate.AllowWritingPrivateVariables = False

            ' Minutes and Nomenclatures views are always adjusted; Gantt and WBS are added only
            ' when the estimate has those features.
            Dim concernedViews As New List(Of Estimate.View)
            concernedViews.Add(Estimate.View.Minutes)
            concernedViews.Add(Estimate.View.Nomenclatures)
            If estimate.GanttFeature <> Estimate.EGantt.None Then
                concernedViews.Add(Estimate.View.Gantt)
            End If
            If estimate.WBSFeature Then
                concernedViews.Add(Estimate.View.WBS)
            End If
            If forced AndAlso Not estimate.IsInitializedCalc Then
                'no yet concerned
            Else
                ' Only the two percent options and CompatibleWithVersion7_11 have side effects;
                ' every other option is only stored and saved.
                Select Case flagId
                    Case FL.NegotiationAsPercent, FL.EfficiencyAsPercent
                        Dim wb As SpreadsheetGear.IWorkbook = estimate.GetOverheadWorkbook
                        With wb
                            For Each w As SpreadsheetGear.IWorksheet In .Worksheets
                                ' The sheet type is read from cell IV2. Each flag touches only its
                                ' own sheet: negotiation acts on MATERIAL and efficiency on
                                ' WORKFORCE.
                                If (w.Cells("IV2").Text = "MATERIAL" And flagId = FL.NegotiationAsPercent) _
                                OrElse (w.Cells("IV2").Text = "WORKFORCE" And flagId = FL.EfficiencyAsPercent) Then
                                    ' Protection is lifted to write the header and restored
                                    ' afterwards only if it was on before.
                                    Dim wp As Boolean = w.ProtectContents
                                    w.Unprotect("")
                                    If flagId = FL.NegotiationAsPercent Then
                                        If value Then
                                            w.Cells("F6").Value = My.Resources.Field_MATERIAL_CoefficientPct
                                        Else
                                            w.Cells("F6").Value = My.Resources.Field_MATERIAL_Coefficient
                                        End If
                                    Else
                                        If value Then
                                            w.Cells("J6").Value = My.Resources.Field_WORKFORCE_CoefficientPct
                                        Else
                                            w.Cells("J6").Value = My.Resources.Field_WORKFORCE_Coefficient
                                        End If
                                    End If
                                    If wp Then w.Protect("")
                                    ' Formulas on the sheet are corrected after the header
                                    ' changes, using the sheet's current row count.
                                    Dim lgt As Integer = estimate.GetNbOfRows(w)
                                    estimate.CorrectFormulasInOverhead(w, lgt, 11, False)
                                    ' The set name comes from IV4, so both the "<set>_Coefficient"
                                    ' and "<set>_CoefficientPct" definitions are looked up for
                                    ' each view.
                                    For Each vw In concernedViews
                                        Dim cd1 As ColumnDefiner = estimate.GetColumnDefinition(w.Cells("IV4").Text & "_Coefficient", vw, False)
                                        Dim cd2 As ColumnDefiner = estimate.GetColumnDefinition(w.Cells("IV4").Text & "_CoefficientPct", vw, False)
                                        ' A position of 0 marks a hidden column. Example: plain at
                                        ' 5 and percent at 0 with value True gives percent 5 and
                                        ' plain 0; any other combination is left alone.
                                        If value Then
                                            If cd1.PositionOfField <> 0 AndAlso cd2.PositionOfField = 0 Then
                                                cd2.PositionOfField = cd1.PositionOfField
                                                cd1.PositionOfField = 0
                                                ' In both branches the vacated definition is saved
                                                ' before the one that takes over its position.
                                                estimate.SetColumnDefinition(vw, cd1, False, True, "", True)
                                                estimate.SetColumnDefinition(vw, cd2, False, True, "", True)
                                            End If
                                        Else
                                            If cd1.PositionOfField = 0 AndAlso cd2.PositionOfField <> 0 Then
                                                cd1.PositionOfField = cd2.PositionOfField
                                                cd2.PositionOfField = 0
                                                estimate.SetColumnDefinition(vw, cd2, False, True, "", True)
                                                estimate.SetColumnDefinition(vw, cd1, False, True, "", True)
                                            End If
                                        End If
                                    Next
                                End If
                                ' On these lookup sheets, row index 7 holds each column's field
                                ' key and row index 5 its displayed caption.
                                If w.Cells("IV2").Text = "MANUFACTURERS" OrElse w.Cells("IV2").Text = "SUPPLIERS" OrElse w.Cells("IV2").Text = "FAMILIES" OrElse w.Cells("IV2").Text = "USER DEFINED FIELDS" Then
                                    Dim fd = Estimate.GetLastColumn(w)
                                    Dim p = w.ProtectContents
                                    Dim modif As Boolean = False
                                    w.Unprotect("")
                                    Try
                                        ' Scans from column 0 through the last used column,
                                        ' comparing each key with the estimate's minutes field
                                        ' map.
                                        For c As Integer = 0 To fd
                                            Dim cname As String = w.Cells(7, c).Text
                                            If estimate.VarColsMinutes.ContainsKey(cname) Then
                                                With estimate.VarColsMinutes(cname)
                                                    ' The hard column name decides the switch. Example:
                                                    ' a CoefficientMT key with NegotiationAsPercent set
                                                    ' True becomes SetOfFields & "_CoefficientPct" and
                                                    ' takes that field's caption. The Pct names switch
                                                    ' back only when the value is False.
                                                    Select Case .HardColumnName
                                                        Case "CoefficientMT"
                                                            If flagId = FL.NegotiationAsPercent AndAlso value Then
                                                                w.Cells(7, c).Value = .SetOfFields & "_CoefficientPct"
                                                                w.Cells(5, c).Value = estimate.VarColsMinutes(.SetOfFields & "_CoefficientPct").ShownFieldNameL("")
                                                                modif = True
                                                            End If
                                                        Case "CoefficientMTPct"
                                                            If flagId = FL.NegotiationAsPercent AndAlso Not value Then
                                                                w.Cells(7, c).Value = .SetOfFields & "_Coefficient"
                                                                w.Cells(5, c).Value = estimate.VarColsMinutes(.SetOfFields & "_Coefficient").ShownFieldNameL("")
                                                                modif = True
                                                            End If
                                                        Case "CoefficientWF"
                                                            If flagId = FL.EfficiencyAsPercent AndAlso value Then
                                                                w.Cells(7, c).Value = .SetOfFields & "_CoefficientPct"
                                                                w.Cells(5, c).Value = estimate.VarColsMinutes(.SetOfFields & "_CoefficientPct").ShownFieldNameL("")
                                                                modif = True
                                                            End If
                                                        Case "CoefficientWFPct"
                                                            If flagId = FL.EfficiencyAsPercent AndAlso Not value Then
                                                                w.Cells(7, c).Value = .SetOfFields & "_Coefficient"
                                                                w.Cells(5, c).Value = estimate.VarColsMinutes(.SetOfFields & "_Coefficient").ShownFieldNameL("")
                                                                modif = True
                                                            End If
                                                    End Select
                                                End With
                                            End If
                                        Next
                                    Finally
                                        ' Runs even when a lookup in the loop throws, so the
                                        ' sheet's earlier protection state is always restored.
                                        If p Then w.Protect("")
                                    End Try
                                    ' Formulas are corrected only when at least one key was
                                    ' rewritten.
                                    If modif Then
                                        Dim l As Integer = estimate.GetNbOfRows(w)
                                        estimate.CorrectFormulasInOverhead(w, l, 11, False)
                                    End If
                                End If
                            Next
                        End With
                    ' Planner sheets are reloaded only while the calculation is initialized; the
                    ' refresh marks and the event below are raised either way.
                    Case FL.CompatibleWithVersion7_11
                        Dim wb As SpreadsheetGear.IWorkbook = estimate.GetOverheadWorkbook
                        With wb
                            For Each w As SpreadsheetGear.IWorksheet In .Worksheets
                                Dim nt As String = w.Cells("IV2").Text
                                If nt = "PLANNER" AndAlso Estimate.IsInitializedCalc Then
                                    Dim Pls As New Dictionary(Of String, List(Of String))
                                    ' Loaded twice with the same dictionary, first with False and
                                    ' then with True, so the second pass sees what the first one
                                    ' collected.
                                    estimate.LoadOverheadSheet(w, False, Pls)
                                    estimate.LoadOverheadSheet(w, True, Pls)
                                End If
                            Next
                        End With
                        ' Marks every dependent cache for rebuild and then reports a minutes field
                        ' schema change to listeners.
                        estimate.MustReFreshGantt = True
                        estimate.MustReFreshPlannerSheet = True
                        estimate.MustReFreshCashDataSheets = True
                        estimate.MustRecalcDetailRows = True
                        estimate.MustRecalcDetailRowsSelling = True
                        estimate.MustReloadOverheadCosts = True
                        estimate.MustReloadOverheadSelling = True
                        estimate.RaiseDbaseChangedEvent(Estimate.WhatIsChanged.MinutesFieldsSchema, "", 0)
                End Select
            End If
        End If
        End Sub
        ''' <summary>
        ''' The estimate is needed before any flag is read, because a failed read writes a default
        ''' through SetFlag, which uses it.
        ''' </summary>
        Public Sub New(ByVal estimate As Estimate)
            Me.estimate = estimate
            flags(FL.EfficiencyAsPercent) = False
            flags(FL.NegotiationAsPercent) = False
            flags(FL.ImportSetsCollapsed) = False
            flags(FL.TakeCollapsedFromDatabase) = False
            flags(FL.InsertSetsFromBaseCollapsed) = False
            flags(FL.DisplayPlannerAsWBS) = False
            flags(FL.CompatibleWithVersion7_11) = False
            flags(FL.AllowUsersToSeeAllFieldsInReports) = False
            ' Set only when reading EfficiencyAsPercent fails, and it controls the default chosen
            ' for AllowUsersToSeeAllFieldsInReports.
            Dim done As Boolean = False
            ' Covers every option except the LastField sentinel, in declaration order, so
            ' EfficiencyAsPercent is handled first.
            For f As FL = FL.EfficiencyAsPercent To FL.AllowUsersToSeeAllFieldsInReports
                Dim shortName As String = "#" & f.ToString & "#"
                Try
                    ' Any nonzero stored number means True.
                    flags(f) = estimate.GetInformationValue(shortName, False) <> 0
                Catch ex As Exception
                    ' A missing AllowUsersToSeeAllFieldsInReports defaults to True, unless reading
                    ' EfficiencyAsPercent also failed; then it is written as False. Other missing
                    ' options are saved as False.
                    If f = FL.AllowUsersToSeeAllFieldsInReports AndAlso Not done Then
                        Me.SetFlag(f, True, True)
                    Else
                        Me.SetFlag(f, flags(f), True)
                    End If
                    If f = FL.EfficiencyAsPercent Then done = True
                End Try
            Next
            ' The same list object is registered under both keys, so each option names the other
            ' as its exclusive partner.
            Dim l As New List(Of FL)
            l.Add(FL.ImportSetsCollapsed)
            l.Add(FL.TakeCollapsedFromDatabase)
            Me.Only1Allowed.Add(FL.ImportSetsCollapsed, l)
            Me.Only1Allowed.Add(FL.TakeCollapsedFromDatabase, l)
        End Sub
    End Class
End Namespace
