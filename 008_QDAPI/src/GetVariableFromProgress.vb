Imports SpreadsheetGear
Imports SpreadsheetGear.CustomFunctions
Namespace QDAPI
''' <summary>
''' GetVariableFromProgress-Function
''' </summary>
''' <remarks></remarks>
Public Class GetVariableFromProgress
    Inherits [Function]
    ''' <summary>
    ''' Source of the variable values and also the lock object, so it must be set through the
    ''' constructor.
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
            'Check if count of arguments is 2 (GetVariableFromProgress(Name;PrgCode))
            If arguments.Count <> 2 Then
                result.Error = ValueError.Ref
                Exit Sub
            End If
            'Get Parameters
            Try
                Dim VarName As String = arguments.GetText(0)
                Dim PrgCode As String = arguments.GetText(1).ToLower.Trim
                Dim PrgIdx As Integer
                ' The code "estimate", in any case, maps to program index 1. Any other code goes
                ' through VB's implicit string-to-Integer conversion, e.g. "3" gives 3, and
                ' non-numeric text throws and ends in #N/A.
                If PrgCode.ToLower.Trim = "estimate" Then
                    'Export "Estimate" variable, return default project
                    PrgIdx = 1
                Else
                    PrgIdx = PrgCode
                End If

                ' Nothing means no such variable. Strings become text, dates become their OLE
                ' Automation serial number, and anything else goes through CDbl, whose failure is
                ' caught below.
                Dim ret As Object = Me.Estimate.GetVariableFromProgress1(VarName, PrgIdx)
                If ret Is Nothing Then
                    result.Error = ValueError.NA
                Else
                    If TypeOf (ret) Is String Then
                        result.Text = CStr(ret)
                    ElseIf TypeOf (ret) Is Date Then
                        result.Number = CDate(ret).ToOADate
                    Else
                        result.Number = CDbl(ret)
                    End If
                End If
                Exit Sub
            Catch ex As Exception
                ' Every exception, whether from reading arguments, converting the index, the
                ' lookup or casting, is reported as #N/A instead of reaching the calculation
                ' engine.
                result.Error = ValueError.NA
                Exit Sub
            End Try

        End SyncLock
    End Sub

    ''' <summary>
    ''' Constructor of function
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal estimate As Estimate)
        MyBase.New("GetVariableFromProgress", Volatility.Volatile, SpreadsheetGear.CustomFunctions.ValueType.All)
        Me.Estimate = estimate
    End Sub
End Class
End Namespace
