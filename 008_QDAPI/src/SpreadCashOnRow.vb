Imports SpreadsheetGear
Imports SpreadsheetGear.CustomFunctions
Namespace QDAPI
''' <summary>
''' SpreadCashOnRow-Function
''' </summary>
''' <remarks></remarks>
Public Class SpreadCashOnRow
    Inherits [Function]
    ''' <summary>
    ''' Must be set before evaluation; a Nothing Estimate yields #VALUE!.
    ''' </summary>
    Public Estimate As Estimate

    ''' <summary>
    ''' Evaluate UDF-Function of SpreadsheetGear
    ''' </summary>
    ''' <param name="arguments"></param>
    ''' <param name="result"></param>
    ''' <remarks></remarks>
    Public Overrides Sub Evaluate(ByVal arguments As IArguments, ByVal result As IValue)
        If IsNothing(Estimate) Then
            result.Error = ValueError.Value
            Exit Sub
        End If
        If arguments.Count <> 5 Then
            result.Error = ValueError.Ref
            Exit Sub
        End If

        ' The arguments are the amount, the start month (which may be fractional), the duration in
        ' months, the curve type and the last month of the row.
        Dim Cash As Double = arguments.GetNumber(0)
        Dim mstart As Double = arguments.GetNumber(1)
        Dim mperiod As Double = arguments.GetNumber(2)
        Dim Curvetype As String = arguments.GetText(3).ToUpper.Trim
        Dim maxm As Integer = arguments.GetNumber(4)

        ' The start is clamped to 1..maxm and the duration is cut so the span ends by maxm; e.g.
        ' start 10, period 6 and maxm 12 give period 3. A negative period becomes a tiny positive
        ' one.
        If mstart > maxm Then mstart = maxm
        If mstart < 1 Then mstart = 1
        If mstart + mperiod - 1 > maxm Then mperiod = maxm - mstart + 1
        If mperiod < 0 Then mperiod = 0.0000001


        Dim IsOk As Boolean = False

        If maxm < 1 Then
            result.Error = ValueError.Ref
            Exit Sub
        End If

        If mstart + mperiod - 1 > maxm Or mstart < 0 Or mperiod < 0 Then
            result.Error = ValueError.Ref
            Exit Sub
        End If

        ' Erg spans columns 0 to maxm, and month m lands in column m-1.
        Dim Erg(0, maxm) As Double

        For iii As Integer = 0 To maxm - 1
            Erg(0, iii) = 0
        Next


        If Not Cash = 0 Then
            Dim epsilon As Double = 0.0000001
            ' Counts the month slots touched: start 2.5 with period 2 gives ceiling(2.5 - 1e-7) =
            ' 3 slots, months 2 to 4. Epsilon keeps an end exactly on a whole month from adding an
            ' empty slot.
            Dim calcMperiod As Double = Math.Ceiling(mperiod + mstart - Math.Floor(mstart) - epsilon)
            Dim calcMstartOrla As Double = 0
            ' The share of the first month covered is 0.5 for start 2.5 and 1 for a whole start;
            ' the end share below likewise gives 0.5 for an end at 4.5 and 1 for a whole end.
            If mstart - Math.Floor(mstart) = 0 Then
                calcMstartOrla = 1
            Else
                calcMstartOrla = Math.Abs(Math.Ceiling(mstart) - mstart)
            End If
            Dim calcMendOri As Double = 0
            If mstart + mperiod - Math.Floor(mstart + mperiod) < epsilon Then
                'End fällt auf ganzen Monat - es gibt keine Orlagrenz
                calcMendOri = 1
            Else
                calcMendOri = Math.Abs(mstart + mperiod - Math.Floor(mstart + mperiod))
            End If

            Dim qq() As Double = Estimate.EsClReadCurves.FillPeriods(Estimate, Cash, Curvetype, calcMperiod, calcMstartOrla, calcMendOri, IsOk, Qdv.CommonApi.PeakCurveUnit.Month)

            If IsOk = False Or Curvetype.Trim = "" Then
                For iii As Integer = 0 To qq.Length - 1
                    ' Curve values are written from column floor(mstart)-1, so start 2.5 fills
                    ' columns 1 to 3.
                    Erg(0, iii + Math.Floor(mstart) - 1) = qq(iii)
                Next

            End If
        End If

        ' The array is returned when FillPeriods left IsOk False or no curve type was given, and a
        ' zero Cash skips the spread and returns all zeros. Otherwise the result is #NAME?.
        If IsOk = False Or Curvetype.Trim = "" Then
            result.SetArray(Erg)
        Else
            result.Error = ValueError.Name
        End If
    End Sub

    ''' <summary>
    ''' Constructor of function
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal Estimate As Estimate)
        MyBase.New("SPREADCASHONROW", Volatility.Standard, SpreadsheetGear.CustomFunctions.ValueType.All)
        Me.Estimate = Estimate
    End Sub

End Class
End Namespace
