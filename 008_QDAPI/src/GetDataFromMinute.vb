' Custom spreadsheet function GetDataFromMinute that reads a value from the estimate's minute data
' through Estimate.GetDataFromMinute1 and converts it for the cell. It has two modes. While
' Estimate.EvaluateFormulaOnly is set, it only records its arguments as a FormulaInfo in
' Estimate.LastFormulaInfo and returns 0. Otherwise it validates the arguments, checks that the
' customer BoQ and any overhead state are ready, performs the lookup and maps the result to text,
' a date serial or a number. All work runs under a lock on the shared Estimate, and any exception
' becomes #VALUE!.
Imports SpreadsheetGear.CustomFunctions

Namespace QDAPI
Public Class GetDataFromMinute
    Inherits SpreadsheetGear.CustomFunctions.Function
    Private Estimate As Estimate
    ''' <summary>
    ''' Selects the overhead variant. It skips the customer BoQ refresh check, requires the overhead
    ''' data to be initialised, and records the field names it uses.
    ''' </summary>
    Private ForOverhead As Boolean
    Public Overrides Sub Evaluate(ByVal arguments As SpreadsheetGear.CustomFunctions.IArguments, ByVal result As SpreadsheetGear.CustomFunctions.IValue)
        SyncLock Estimate
            Try

                ' Extraction mode does no argument count check. Arguments that are absent keep the
                ' defaults set below, and at most the first seven arguments are captured.
                If Estimate.EvaluateFormulaOnly Then 'Mode extracting formulas from estimates
                    Dim Formula As New Estimate.FormulaInfo
                    Formula.FromWhere = Estimate.FormulaFrom.Minute
                    If arguments.Count >= 1 Then
                        Formula.Reference = arguments.GetText(0)
                    End If
                    If arguments.Count >= 2 Then
                        Formula.RefValue = arguments.GetText(1)
                    End If
                    If arguments.Count >= 3 Then
                        Formula.FieldToSum = arguments.GetText(2)
                    End If
                    ' These defaults are the same ones used for a normal evaluation, so a
                    ' catalogued formula describes the same query the cell would run.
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
                    If arguments.Count >= 6 Then
                        Formula.SHowGrouped = arguments.GetLogical(5)
                    End If
                    If arguments.Count >= 7 Then
                        Formula.BoQGuid = arguments.GetText(6)
                    End If

                    Estimate.LastFormulaInfo.Add(Formula)
                    ' Zero gives the cell a harmless numeric value while formulas are only being
                    ' catalogued.
                    result.Number = 0
                    Exit Sub
                End If

                ' Three to eight arguments are accepted: reference, reference value and field to
                ' sum, then up to five optional ones. For example, a call with two arguments
                ' yields #N/A.
                If Not (arguments.Count >= 3 And arguments.Count <= 8) Then
                    result.Error = SpreadsheetGear.ValueError.NotAvailable
                    Exit Sub
                End If
                If Not ForOverhead Then
                    ' Because of AndAlso, DoTheBoQCalculation is evaluated only when a refresh is
                    ' flagged. If it returns False, the cell gets #VALUE! instead of data from a
                    ' stale BoQ.
                    If Estimate.MustReFreshCustomerBoQ AndAlso Not Estimate.DoTheBoQCalculation Then
                        result.Error = SpreadsheetGear.ValueError.Value
                        Exit Sub
                    End If
                End If
                Dim Reference As String = arguments.GetText(0)
                Dim RefValue As String = arguments.GetText(1)
                Dim FieldToSum As String = arguments.GetText(2)
                ' Defaults for optional arguments four to eight. Each default is overridden only
                ' when the caller passes that many arguments.
                Dim UseTreeQuantities As Boolean = True
                Dim CalculateFormulaOption As Boolean = False
                Dim ShowGrouped As Boolean = True
                Dim BoQGuid As String = ""
                Dim UseBoQByYears As Boolean = True
                If arguments.Count >= 4 Then
                    UseTreeQuantities = arguments.GetLogical(3)
                End If
                If arguments.Count >= 5 Then
                    CalculateFormulaOption = arguments.GetLogical(4)
                End If
                If arguments.Count >= 6 Then
                    ShowGrouped = arguments.GetLogical(5)
                End If
                If arguments.Count >= 7 Then
                    BoQGuid = arguments.GetText(6)
                End If
                If arguments.Count >= 8 Then
                    UseBoQByYears = arguments.GetLogical(7)
                End If

                If ForOverhead Then
                    ' Overhead lookups cannot run before the overhead data exists, so an
                    ' uninitialised state reports #VALUE!.
                    If Not Estimate.IsInitializedOvh Then
                        result.Error = SpreadsheetGear.ValueError.Value
                        Exit Sub
                    Else
                        ' Adds the reference and summed field names to the shared list, each only
                        ' once, so repeated cells do not add duplicates.
                        If Not Estimate.FieldsUsedInGetDataFormulas.Contains(Reference) Then Estimate.FieldsUsedInGetDataFormulas.Add(Reference)
                        If Not Estimate.FieldsUsedInGetDataFormulas.Contains(FieldToSum) Then Estimate.FieldsUsedInGetDataFormulas.Add(FieldToSum)
                    End If
                End If


                Dim Value As Object = Estimate.GetDataFromMinute1(Reference, RefValue, FieldToSum, UseTreeQuantities, CalculateFormulaOption, ShowGrouped, BoQGuid, UseBoQByYears)
                ' A lookup that finds nothing returns Nothing, which is shown as #VALUE! rather
                ' than as zero.
                If Value Is Nothing Then
                    result.Error = SpreadsheetGear.ValueError.Value
                Else
                    If TypeOf (Value) Is String Then
                        result.Text = Value
                    ElseIf TypeOf (Value) Is DateTime Then
                        ' Dates become an OLE Automation serial: whole days from the OLE epoch
                        ' plus a fraction for the time of day. This lets the spreadsheet format
                        ' them as dates.
                        result.Number = CDate(Value).ToOADate
                    Else
                        ' Other values are converted to Double at run time. A value that cannot be
                        ' converted throws, and the Catch below turns that into #VALUE!.
                        result.Number = Value
                    End If
                End If


            Catch ex As Exception
                ' Any failure in validation or lookup is caught here, so the error stays in this
                ' cell instead of breaking the workbook calculation.
                result.Error = SpreadsheetGear.ValueError.Value
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Registered as volatile, so the function re-evaluates on every recalculation and picks up
    ''' changes in the estimate. The Variant result lets it return text or numbers.
    ''' </summary>
    Public Sub New(ByVal estimate As Estimate, ForOverhead As Boolean)
        MyBase.New("GetDataFromMinute", SpreadsheetGear.CustomFunctions.Volatility.Volatile, SpreadsheetGear.CustomFunctions.ValueType.Variant)
        Me.Estimate = estimate
        Me.ForOverhead = ForOverhead
    End Sub
End Class
End Namespace
