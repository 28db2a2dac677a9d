' Custom spreadsheet function that checks one task id against the estimate's Gantt task ids. It
' returns the id itself, an error text, or empty text. The id map is built lazily on the first
' call and cached on the shared Estimate. Every evaluation holds a lock on that Estimate, so
' concurrent recalculations never build or read the map at the same time.
Imports SpreadsheetGear.CustomFunctions

Namespace QDAPI
Public Class FnTaskInGantt : Inherits SpreadsheetGear.CustomFunctions.Function
    Private Estimate As Estimate

    Public Overrides Sub Evaluate(ByVal arguments As SpreadsheetGear.CustomFunctions.IArguments, ByVal result As SpreadsheetGear.CustomFunctions.IValue)
        SyncLock Estimate
            If arguments.Count <> 1 Then
                result.Error = SpreadsheetGear.ValueError.NotAvailable
                Exit Sub
            End If

            Dim TaskId As String = arguments.GetText(0)
            ' The map is built only while the field is Nothing, so later calls reuse the cached
            ' map instead of rescanning the Gantt.
            If Estimate.GanttTaskIds Is Nothing Then
                Estimate.GanttTaskIds = Estimate.GetAllGanttTaskIDs(True)
            End If

            If Estimate.GanttTaskIds.ContainsKey(TaskId) Then
                ' An empty value stored against an id marks a task id that occurs more than once,
                ' so it is reported as not unique rather than echoed back.
                If Estimate.GanttTaskIds.Item(TaskId) <> "" Then
                    result.Text = TaskId
                Else
                    result.Text = "#Error (" + String.Format(My.Resources.TaskNotUnique, TaskId) + ")"
                End If
            Else
                ' A blank argument is not treated as an undefined task; the cell just shows empty
                ' text.
                If TaskId = "" Then
                    result.Text = ""
                Else
                    result.Text = "#Error (" + String.Format(My.Resources.TaskNotDefined, TaskId) + ")"
                End If
            End If
        End SyncLock
    End Sub

    Public Sub New(ByVal estimate As Estimate)
        MyBase.New("FnTaskInGantt", SpreadsheetGear.CustomFunctions.Volatility.Volatile, SpreadsheetGear.CustomFunctions.ValueType.Variant)
        Me.Estimate = estimate
    End Sub

End Class
End Namespace
