' Custom spreadsheet function GetDataFromWBSExtended that sums or reads a field from WBS entries
' matched by a reference and value, through Estimate.GetDataFromWBSExtended1. Its structure
' matches GetDataFromMinute. Extraction mode appends a FormulaInfo to Estimate.LastFormulaInfo and
' returns 0. Normal mode accepts three to five arguments, checks the customer BoQ unless it is
' built for overhead, and converts the result to text, a date serial or a number. A lock on the
' shared Estimate serialises evaluations.
Imports SpreadsheetGear.CustomFunctions

Namespace QDAPI
Public Class GetDataFromWBSExtended
    Inherits SpreadsheetGear.CustomFunctions.Function

    Private Estimate As Estimate
    ''' <summary>
    ''' When this is True, only the customer BoQ refresh check is skipped. Unlike GetDataFromMinute,
    ''' there is no overhead initialisation check and no field recording.
    ''' </summary>
    Private ForOverhead As Boolean

    Public Overrides Sub Evaluate(ByVal arguments As SpreadsheetGear.CustomFunctions.IArguments, ByVal result As SpreadsheetGear.CustomFunctions.IValue)
        SyncLock Estimate
            ' Extraction records at most five arguments. Grouping and BoQ guid stay at their
            ' defaults because this function takes no such arguments.
            If Estimate.EvaluateFormulaOnly Then 'Mode extracting formulas from estimates
                Dim Formula As New Estimate.FormulaInfo
                Formula.FromWhere = Estimate.FormulaFrom.WBSExtended
                If arguments.Count >= 1 Then
                    Formula.Reference = arguments.GetText(0)
                End If
                If arguments.Count >= 2 Then
                    Formula.RefValue = arguments.GetText(1)
                End If
                If arguments.Count >= 3 Then
                    Formula.FieldToSum = arguments.GetText(2)
                End If
                Formula.UseTreeQuantities = True
                Formula.UseOptions = False
                Formula.SHowGrouped = True
                Formula.BoQGuid = ""

                If arguments.Count >= 4 Then
                    Formula.UseTreeQuantities = arguments.GetLogical(3)
                End If
                If arguments.Count >= 5 Then
                    Formula.UseOptions = arguments.GetLogical(4)
                End If

                Estimate.LastFormulaInfo.Add(Formula)
                result.Number = 0
                Exit Sub
            End If


            ' Valid calls take three to five arguments. For example, six arguments yield #N/A.
            If arguments.Count < 3 Or arguments.Count > 5 Then
                result.Error = SpreadsheetGear.ValueError.NotAvailable
                Exit Sub
            End If
            If Not ForOverhead Then
                ' DoTheBoQCalculation runs only when a refresh is flagged, and a failed refresh
                ' gives #VALUE!.
                If Estimate.MustReFreshCustomerBoQ AndAlso Not Estimate.DoTheBoQCalculation Then
                    result.Error = SpreadsheetGear.ValueError.Value
                    Exit Sub
                End If
            End If
            Dim Reference As String = arguments.GetText(0)
            Dim RefValue As String = arguments.GetText(1)
            Dim FieldToSum As String = arguments.GetText(2)
            Dim UseTreeQuantities As Boolean = True
            Dim CalculateFormulaOption As Boolean = False
            ' The optional fourth and fifth arguments override the tree-quantity and
            ' formula-option defaults.
            If arguments.Count >= 4 Then UseTreeQuantities = arguments.GetLogical(3)
            If arguments.Count >= 5 Then CalculateFormulaOption = arguments.GetLogical(4)

            Dim Value As Object = Estimate.GetDataFromWBSExtended1(Reference, RefValue, FieldToSum, UseTreeQuantities, CalculateFormulaOption)
            If Value Is Nothing Then
                result.Error = SpreadsheetGear.ValueError.Value
            Else
                If TypeOf (Value) Is String Then
                    result.Text = Value
                ElseIf TypeOf (Value) Is DateTime Then
                    ' Dates are returned as OLE Automation serials so the spreadsheet treats them
                    ' as date numbers.
                    result.Number = CDate(Value).ToOADate
                Else
                    ' Non-text values are converted to Double here. There is no Try block in this
                    ' method, so a failed conversion propagates to the caller.
                    result.Number = Value
                End If
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Volatile registration makes the function recalculate on every workbook recalculation.
    ''' </summary>
    Public Sub New(ByVal estimate As Estimate, ForOverhead As Boolean)
        MyBase.New("GetDataFromWBSExtended", SpreadsheetGear.CustomFunctions.Volatility.Volatile, SpreadsheetGear.CustomFunctions.ValueType.Variant)
        Me.Estimate = estimate
        Me.ForOverhead = ForOverhead
    End Sub

End Class
End Namespace
