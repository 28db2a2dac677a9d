Imports SpreadsheetGear
Imports SpreadsheetGear.CustomFunctions
Namespace QDAPI
''' <summary>
''' GetVersionID-Function
''' </summary>
''' <remarks></remarks>
Public Class GetVersionID
    Inherits [Function]
    Private Estimate As Estimate

    ''' <summary>
    ''' Evaluate UDF-Function of SpreadsheetGear
    ''' </summary>
    ''' <param name="arguments"></param>
    ''' <param name="result"></param>
    ''' <remarks></remarks>
    Public Overrides Sub Evaluate(ByVal arguments As IArguments, ByVal result As IValue)
        SyncLock Estimate
            'Check if count of arguments is 1 (GetVersionID(Index))
            If arguments.Count <> 1 Then
                result.Error = ValueError.Ref
                Exit Sub
            End If
            'Get Parameters
            Try
                Dim VersionIdx As Integer = CInt(arguments.GetText(0))
                Dim VersionID As String = Me.Estimate.GetVersionID1(VersionIdx)
                result.Text = VersionID
                Exit Sub
            Catch ex As Exception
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
        MyBase.New("GetVersionID", Volatility.Volatile, SpreadsheetGear.CustomFunctions.ValueType.All)
        Me.Estimate = estimate
    End Sub
End Class
End Namespace
