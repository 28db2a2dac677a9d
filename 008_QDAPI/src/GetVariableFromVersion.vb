Imports SpreadsheetGear
Imports SpreadsheetGear.CustomFunctions
Namespace QDAPI
''' <summary>
''' GetVariableFromVersion-Function
''' </summary>
''' <remarks></remarks>
Public Class GetVariableFromVersion
    Inherits [Function]
    ''' <summary>
    ''' Holds the variable source and serves as the lock shared with other functions built on the
    ''' same Estimate.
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
            'Check if count of arguments is 2 (GetVariableFromVersion(Name;VersionID))
            If arguments.Count <> 2 Then
                result.Error = ValueError.Ref
                Exit Sub
            End If
            'Get Parameters
            Try
                Dim VarName As String = arguments.GetText(0)
                ' The version ID is passed upper-cased and trimmed, so " ab1" and "AB1" reach the
                ' lookup as the same key; the variable name is passed unchanged.
                Dim VersionID As String = arguments.GetText(1).ToUpper.Trim
                Dim ret As Object = Me.Estimate.GetVariableFromVersion1(VarName, VersionID)
                If ret Is Nothing Then
                    result.Error = ValueError.NA
                Else
                    ' The result mapping matches the program lookup: text stays text, a date
                    ' becomes its OLE Automation serial number, and any other value is converted
                    ' with CDbl.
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
                ' Any failure, including CDbl on a non-numeric result, yields #N/A.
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
        ' Volatile, so it is re-evaluated on every calculation.
        MyBase.New("GetVariableFromVersion", Volatility.Volatile, SpreadsheetGear.CustomFunctions.ValueType.All)
        Me.Estimate = estimate
    End Sub
End Class
End Namespace
