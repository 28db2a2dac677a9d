' Keeps the estimate's on/off calculation options in an array indexed by FL, and stores each one
' in the estimate's information store under the key "#" & name & "#". The constructor first sets a
' default for every flag. It then loads each stored value, and writes the default back whenever
' loading throws. SetFlag updates the array and the store together. For
' CostAndTimeDetailsForTimeframes it also shows or hides the planner-detail columns and marks
' Minutes rows for recalculation. It returns True when those columns changed.
Imports System.Data.SQLite

Namespace QDAPI
Public Class clCalculationFlags

    ''' <summary>
    ''' Sized by the LastField sentinel, so the array has one spare slot past the last real flag.
    ''' </summary>
    Private flags(FL.LastField) As Boolean
    Private estimate As QDAPI.Estimate

    Public Enum FL
        CompensateInWBS
        CompensateImmediatelyInWBS
        CompensateInMinutes
        CalculateAfterEditingInMinutes
        CalculateAfterInsertDeleteRowsInMinutes
        CalculateAllAfterEveryChange
        AlwaysCalculateBoQ
        AlwaysLoadWBSSheet
        CheckForSumOfGroups
        AutomaticallyRefreshOverhead
        NoAutomaticRefreshOfNomenclatures
        UseUserDefinedFieldInsteadOfReference
        AllowDeletionOfMissingKinds
        PropagateToGroupOnCostCalculation
        PropagateToGroupOnSellingCalculation
        AlwaysCalculateEmbeddedWorkbooks
        CostAndTimeDetailsForTimeframes
        NoCalculationWhenEditingInNomenclatures
        DontBringMessageWhenFormulaIsNotCompatibleWithLinksOfDb
        LastField
    End Enum

    Public Function GetFlag(ByVal flagId As FL) As Boolean
        Return flags(flagId)
    End Function
    ''' <summary>
    ''' Writes only when the value changes or forced is True. A forced call updates the store but
    ''' skips the column and recalculation side effects, which is how the constructor seeds
    ''' defaults.
    ''' </summary>
    Public Function SetFlag(ByVal flagId As FL, ByVal value As Boolean, Optional ByVal forced As Boolean = False) As Boolean
        Dim RecalcViewOfCostAndTimeDetailsForTimeframes As Boolean = False
        If flags(flagId) <> value Or forced = True Then
            flags(flagId) = value
            Dim flagName As String = "#" & flagId.ToString & "#"
            ' Private writing is allowed only around this one SetInformation call and is turned
            ' off again right after.
            estimate.AllowWritingPrivateVariables = True
            estimate.SetInformation(flagName, CLng(value), "", False, Not forced)
            estimate.AllowWritingPrivateVariables = False
            If Not forced Then
                If flagId = FL.CostAndTimeDetailsForTimeframes Then
                    Dim colMAp As Dictionary(Of String, ColumnDefiner) = estimate.GetColumnDefinitionMap(Estimate.View.Minutes, False, "")
                    For Each CD As ColumnDefiner In colMAp.Values
                        ' Every planner-detail column follows the flag except the one named
                        ' SetOfFields & "_InputPerUnitPeriods". For example, with SetOfFields "X",
                        ' the column "X_InputPerUnitPeriods" keeps its allowed state.
                        If CD.FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail _
                        AndAlso CD.ColumnId <> CD.SetOfFields & "_InputPerUnitPeriods" Then
                            CD.AllowedDef = If(value, 1, 0)
                            CD.Allowed = If(value, 1, 0)
                            ' The same definition is written to both the General and Minutes views
                            ' so the two stay consistent.
                            estimate.SetColumnDefinition(Estimate.View.General, CD, False, True, "", True)
                            estimate.SetColumnDefinition(Estimate.View.Minutes, CD, False, True, "", True)
                            RecalcViewOfCostAndTimeDetailsForTimeframes = True
                        End If
                    Next
                    If value Then
                        Using Cmd As New SQLiteCommand("", estimate.EstimateConnection)
                        Cmd.Parameters.AddWithValue("@ProgressStatement", estimate.ProgressStatement)
                        ' When a full planner-detail recalculation is pending, every Minutes row
                        ' of the current progress statement (LineNumber > 0) with planner data is
                        ' marked wrong, along with all its planner rows, and the pending flag is
                        ' cleared. Otherwise only Minutes rows whose planner rows are already
                        ' marked wrong are flagged.
                        If estimate.MustRecalcPLDetails Then
                            Cmd.CommandText = "Update Minutes Set DataIsWrong = 1 Where ProgressStatementItBelongs = @ProgressStatement AND LineNumber > 0 AND RowID IN (Select Distinct IdInMinutes From DataMinutesPL)"
                            Cmd.ExecuteNonQuery()
                            Cmd.CommandText = "Update DataMinutesPL Set PlannerDataIsWrong = 1 Where IdInMinutes In (Select RowID From Minutes Where ProgressStatementItBelongs = @ProgressStatement AND LineNumber > 0)"
                            Cmd.ExecuteNonQuery()
                            estimate.MustRecalcPLDetails = False
                        Else
                            Cmd.CommandText = "Update Minutes Set DataIsWrong = 1 Where ProgressStatementItBelongs = @ProgressStatement AND LineNumber > 0 AND RowID IN (Select Distinct IdInMinutes From DataMinutesPL Where PlannerDataIsWrong = 1)"
                            Cmd.ExecuteNonQuery()
                        End If
                        End Using
                    End If
                End If
            End If

        End If
        ' Field positions are adapted once after the loop instead of once per changed column.
        If RecalcViewOfCostAndTimeDetailsForTimeframes Then
            estimate.AdaptPositionOfFields()
        End If
        Return RecalcViewOfCostAndTimeDetailsForTimeframes
    End Function

    Public Sub New(ByVal estimate As QDAPI.Estimate)
        Me.estimate = estimate
        flags(FL.CompensateInWBS) = True
        flags(FL.CompensateImmediatelyInWBS) = True
        flags(FL.CompensateInMinutes) = False
        flags(FL.CalculateAfterEditingInMinutes) = True
        flags(FL.CalculateAfterInsertDeleteRowsInMinutes) = True
        flags(FL.CalculateAllAfterEveryChange) = False
        flags(FL.AlwaysCalculateBoQ) = False
        flags(FL.AlwaysLoadWBSSheet) = False
        flags(FL.CheckForSumOfGroups) = False
        flags(FL.AutomaticallyRefreshOverhead) = False
        flags(FL.NoAutomaticRefreshOfNomenclatures) = False
        flags(FL.UseUserDefinedFieldInsteadOfReference) = False
        flags(FL.AllowDeletionOfMissingKinds) = False
        flags(FL.PropagateToGroupOnCostCalculation) = False
        flags(FL.PropagateToGroupOnSellingCalculation) = False
        flags(FL.AlwaysCalculateEmbeddedWorkbooks) = False
        flags(FL.CostAndTimeDetailsForTimeframes) = True
        flags(FL.NoCalculationWhenEditingInNomenclatures) = False
        flags(FL.DontBringMessageWhenFormulaIsNotCompatibleWithLinksOfDb) = False

        ' Covers every real flag and stops before the LastField sentinel. A value that can't be
        ' read or converted triggers a forced write of the default set above.
        For i As clCalculationFlags.FL = FL.CompensateInWBS To FL.LastField - 1
            Dim flagName As String = "#" & i.ToString & "#"
            Try
                flags(i) = CBool(estimate.GetInformationValue(flagName, False))
            Catch ex As Exception
                SetFlag(i, flags(i), True)
            End Try
        Next

        ' Both propagate flags map to this one shared list holding the two of them.
        Dim x1 As New List(Of FL)
        x1.Add(FL.PropagateToGroupOnCostCalculation)
        x1.Add(FL.PropagateToGroupOnSellingCalculation)
        Only1Allowed.Add(FL.PropagateToGroupOnCostCalculation, x1)
        Only1Allowed.Add(FL.PropagateToGroupOnSellingCalculation, x1)
    End Sub

    ''' <summary>
    ''' Field initializers run before the constructor body, so both dictionaries already exist when
    ''' the constructor adds to Only1Allowed. The constructor here leaves SetOthersWhenSet empty.
    ''' </summary>
    Public SetOthersWhenSet As New Dictionary(Of FL, List(Of FL))
    Public Only1Allowed As New Dictionary(Of FL, List(Of FL))
End Class
End Namespace
