' Custom spreadsheet function GetDataFromWBS that reads one column of a WBS entry, identified by a
' guid, through Estimate.GetDataFromWBS1. In extraction mode it records the guid and column in
' Estimate.LastFormulaInfo and returns 0. In normal mode it requires exactly two arguments and a
' usable customer BoQ, then returns text or a number. All of this runs under a lock on the shared
' Estimate.
Imports SpreadsheetGear.CustomFunctions

Namespace QDAPI
Public Class GetDataFromWBS : Inherits SpreadsheetGear.CustomFunctions.Function

    Private Estimate As Estimate
    Public Overrides Sub Evaluate(ByVal arguments As SpreadsheetGear.CustomFunctions.IArguments, ByVal result As SpreadsheetGear.CustomFunctions.IValue)
        SyncLock Estimate
            If Estimate.EvaluateFormulaOnly Then 'Mode extracting formulas from estimates
                Dim Formula As New Estimate.FormulaInfo
                Formula.FromWhere = Estimate.FormulaFrom.WBS
                If arguments.Count >= 1 Then
                    Formula.Guid = arguments.GetText(0)
                End If
                If arguments.Count >= 2 Then
                    ' Here the column is read as text and converted with CInt, so a non-numeric
                    ' text argument throws during extraction.
                    Formula.ColumnRef = CInt(arguments.GetText(1))
                End If

                Estimate.LastFormulaInfo.Add(Formula)
                result.Number = 0
                Exit Sub
            End If


            ' Exactly two arguments are required: the WBS guid and the column reference.
            If arguments.Count <> 2 Then
                result.Error = SpreadsheetGear.ValueError.NotAvailable
                Exit Sub
            End If
            If Estimate.MustReFreshCustomerBoQ AndAlso Not Estimate.DoTheBoQCalculation Then
                result.Error = SpreadsheetGear.ValueError.Value
                Exit Sub
            End If
            Dim WbsGuid As String = arguments.GetText(0)
            ' CInt uses banker's rounding on fractional columns: 2.5 becomes 2 and 3.5 becomes 4.
            Dim ColumnRef As Integer = CInt(arguments.GetNumber(1))

            Dim Value As Object = Estimate.GetDataFromWBS1(WbsGuid, ColumnRef)
            ' Nothing means no matching WBS entry or column, and the cell shows #VALUE!.
            If Value Is Nothing Then
                result.Error = SpreadsheetGear.ValueError.Value
            Else
                If TypeOf (Value) Is String Then
                    result.Text = Value
                Else
                    result.Number = Value
                End If
            End If
        End SyncLock

    End Sub

    Public Sub New(ByVal estimate As Estimate)
        MyBase.New("GetDataFromWBS", SpreadsheetGear.CustomFunctions.Volatility.Volatile, SpreadsheetGear.CustomFunctions.ValueType.Variant)
        Me.Estimate = estimate
    End Sub
End Class
End Namespace
