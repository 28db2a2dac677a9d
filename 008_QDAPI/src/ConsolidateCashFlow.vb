Imports SpreadsheetGear
Imports SpreadsheetGear.CustomFunctions
Namespace QDAPI
Public Class ConsolidateCashFlow
    Inherits SpreadsheetGear.CustomFunctions.Function

    ''' <summary>
    ''' Sole instance of the function; the constructor is private, so callers register this shared
    ''' object.
    ''' </summary>
    Public Shared ConsolidateCashFlowSingleton As ConsolidateCashFlow = New ConsolidateCashFlow()

    Public Overrides Sub Evaluate(ByVal arguments As SpreadsheetGear.CustomFunctions.IArguments, ByVal result As SpreadsheetGear.CustomFunctions.IValue)
        If arguments.Count <> 2 Then
            result.Error = ValueError.Ref
            Exit Sub
        End If

        Dim xszrows As Integer = 0
        Dim xszcols As Integer = 0
        ' The first argument holds one day offset per row and must be a single column; only its
        ' column count is checked here.
        arguments.GetArrayDimensions(0, xszrows, xszcols)
        If xszcols > 1 Then
            result.Error = ValueError.Ref
            Exit Sub
        End If


        Dim erow As Integer = 0
        Dim rows As Integer = 0
        Dim ecol As Integer = 0
        Dim cols As Integer = 0

        arguments.GetArrayDimensions(1, rows, cols)
        ' The result is one row with as many columns as the second argument's matrix, and each
        ' column is a period bucket that collects shifted amounts.
        Dim Erg(0, cols - 1) As Double
        For i As Integer = 0 To cols - 1
            Erg(0, i) = 0
        Next

        'xszrows kann immer 1 oder bleiben
        erow = rows

        For j As Integer = 0 To erow - 1
            Dim originaldays As Double = 0
            ' An empty offset counts as zero days; text or an error ends the whole evaluation with
            ' #VALUE!.
            If arguments.GetArrayValue(0, j, 0).IsNumber Then
                originaldays = arguments.GetArrayValue(0, j, 0).Number
            ElseIf arguments.GetArrayValue(0, j, 0).IsEmpty Then
                originaldays = 0
            Else
                result.Error = ValueError.Value
                Exit Sub
            End If

            'Jede CF mit 2 Zellen berücksichtigen Start in Afabeg und start+30 - cashin/30 in n+1
            Dim indi As Integer = Math.Floor(originaldays / 30)
            ' The day offset becomes a whole 30-day shift (indi) plus a fractional remainder. For
            ' example, 45 days gives indi 1, Faktneu 0.5 and Faktalt 0.5, and -15 days gives indi
            ' -1 with Faktneu 0.5.
            Dim Faktneu As Double = (originaldays / 30) - Math.Floor(originaldays / 30)
            Dim Faktalt As Double = 1 - Faktneu


            For k As Integer = 0 To cols - 1
                'Korrekturen der indizes
                Dim indfrom As Integer = k + indi
                Dim indto As Integer = k + indi + 1

                ' Shifted indices are clamped to 0..cols-1, so amounts pushed past either edge
                ' pile up in the first or last column instead of being dropped.
                If k + indi > cols - 1 Then
                    indfrom = cols - 1
                ElseIf k + indi < 0 Then
                    indfrom = 0
                End If

                If k + indi + 1 > cols - 1 Then
                    indto = cols - 1
                ElseIf k + indi + 1 < 0 Then
                    indto = 0
                End If
                'End Korrekturen

                'eintrag in CF
                If arguments.GetArrayValue(1, j, k).IsNumber Then
                    ' Each value is split between two neighbouring columns: with 45 days and cols
                    ' 6, 100 in column 2 adds 50 to column 3 and 50 to column 4. Both targets
                    ' always exist and the weights sum to 1, so each row's total is kept.
                    Erg(0, indfrom) += arguments.GetArrayValue(1, j, k).Number * Faktalt
                ElseIf Not arguments.GetArrayValue(1, j, k).IsEmpty Then
                    result.Error = ValueError.Value
                    Exit Sub
                End If

                If arguments.GetArrayValue(1, j, k).IsNumber Then
                    Erg(0, indto) += arguments.GetArrayValue(1, j, k).Number * Faktneu
                ElseIf Not arguments.GetArrayValue(1, j, k).IsEmpty Then
                    result.Error = ValueError.Value
                    Exit Sub
                End If
            Next
        Next
        result.SetArray(Erg)
    End Sub

    Private Sub New()
        ' Registered under the formula name CONSOLIDATECASHFLOW; standard volatility means it is
        ' recalculated only when its inputs change.
        MyBase.New("CONSOLIDATECASHFLOW", Volatility.Standard, SpreadsheetGear.CustomFunctions.ValueType.All)
    End Sub
End Class
End Namespace
