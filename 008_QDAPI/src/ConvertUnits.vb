Imports SpreadsheetGear
Imports SpreadsheetGear.CustomFunctions
Namespace QDAPI
''' <summary>
''' ConvertUnits-Function
''' </summary>
''' <remarks></remarks>
Public Class ConvertUnits
    Inherits [Function]
    ''' <summary>
    ''' Used only as the lock object, so evaluations that lock the same Estimate run one at a time;
    ''' it must not be Nothing, since SyncLock needs an object.
    ''' </summary>
    Private Estimate As Estimate

    ''' <summary>
    ''' Evaluate UDF-Function of SpreadsheetGear
    ''' </summary>
    ''' <param name="arguments"></param>
    ''' <param name="result"></param>
    ''' <remarks></remarks>
    Public Overrides Sub Evaluate(ByVal arguments As IArguments, ByVal result As IValue)
        SyncLock Estimate
            'Check if count of arguments is 3 (ConvertUnits(Value;SourceUnit;TargetUnit)
            If arguments.Count <> 3 Then
                result.Error = ValueError.Ref
                Exit Sub
            End If
            'Get Parameters
            Dim Value As Double = arguments.GetNumber(0)
            Dim TargetUnit As String = arguments.GetText(2).ToLower.Trim
            Dim SourceUnit As String = arguments.GetText(1).ToLower.Trim
            ' Blank units or equal units return the input value without a dictionary lookup, so a
            ' unit never needs a table entry for itself.
            If TargetUnit = "" OrElse SourceUnit = "" OrElse TargetUnit = SourceUnit Then
                result.Number = Value
                Exit Sub
            End If
            Dim Factor As Double = MdlUnitConvertor.GetConversionFactor(SourceUnit, TargetUnit)
            ' GetConversionFactor signals an unknown or incomplete pair with this sentinel;
            ' otherwise the value is scaled, e.g. 2 with factor 1000 gives 2000.
            If Factor = -9999999.9999 Then
                result.Error = ValueError.NA
                Exit Sub
            Else
                result.Number = Factor * Value
                Exit Sub
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Constructor of function
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal estimate As Estimate)
        ' Volatile, so it is recalculated on every workbook calculation.
        MyBase.New("ConvertUnits", Volatility.Volatile, SpreadsheetGear.CustomFunctions.ValueType.All)
        Me.Estimate = estimate
    End Sub
End Class
End Namespace
