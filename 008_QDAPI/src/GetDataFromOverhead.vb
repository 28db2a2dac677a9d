' Custom spreadsheet function GetDataFromOverhead that returns the value named by its single
' argument through Estimate.GetDataFromOverhead1. In formula extraction mode it only records that
' name in Estimate.LastFormulaInfo and returns 0. Otherwise it requires exactly one argument and a
' usable customer BoQ, then returns text or a number. Evaluation holds a lock on the shared
' Estimate.
Imports SpreadsheetGear.CustomFunctions

Namespace QDAPI
Public Class GetDataFromOverhead : Inherits SpreadsheetGear.CustomFunctions.Function

    Private Estimate As Estimate
    Public Overrides Sub Evaluate(ByVal arguments As SpreadsheetGear.CustomFunctions.IArguments, ByVal result As SpreadsheetGear.CustomFunctions.IValue)
        SyncLock Estimate
            ' Extraction does not check the argument count. If no argument is given,
            ' NameInOverhead is left unset.
            If Estimate.EvaluateFormulaOnly Then 'Mode extracting formulas from estimates
                Dim Formula As New Estimate.FormulaInfo
                Formula.FromWhere = Estimate.FormulaFrom.Overhead
                If arguments.Count >= 1 Then
                    Formula.NameInOverhead = arguments.GetText(0)
                End If

                Estimate.LastFormulaInfo.Add(Formula)
                result.Number = 0
                Exit Sub
            End If


            If arguments.Count <> 1 Then
                result.Error = SpreadsheetGear.ValueError.NotAvailable
                Exit Sub
            End If
            ' The BoQ is refreshed only when it is flagged. A failed refresh gives #VALUE!.
            If Estimate.MustReFreshCustomerBoQ AndAlso Not Estimate.DoTheBoQCalculation Then
                result.Error = SpreadsheetGear.ValueError.Value
                Exit Sub
            End If
            Dim NameInOverhead As String = arguments.GetText(0)

            Dim Value As Object = Estimate.GetDataFromOverhead1(NameInOverhead)
            If Value Is Nothing Then
                result.Error = SpreadsheetGear.ValueError.Value
            Else
                If TypeOf (Value) Is String Then
                    ' String results go to the cell as text; any other value is converted to a
                    ' number.
                    result.Text = Value
                Else
                    result.Number = Value
                End If
            End If
        End SyncLock

    End Sub

    Public Sub New(ByVal estimate As Estimate)
        MyBase.New("GetDataFromOverhead", SpreadsheetGear.CustomFunctions.Volatility.Volatile, SpreadsheetGear.CustomFunctions.ValueType.Variant)
        Me.Estimate = estimate
    End Sub
End Class
End Namespace
