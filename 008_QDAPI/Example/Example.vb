Imports System
Imports System.Collections.Generic
Imports System.IO
Imports QDAPI

' Starts the estimating API, makes an estimate with two rows, calculates, saves, closes,
' reopens it and prints its total cost.
Module Example
    Sub Main()
        Dim dir As String = Path.Combine(Path.GetTempPath(), "qdapi-example") & "\"
        Dim file As String = dir & "Example.qdv"
        Dim task As String = "001001000000000000000000"   ' the first task of a new estimate

        Dim api As New Common
        api.InitializeAPI(dir, "QDVExample", "", "", "", "", "", Common.Usage.DLL, True)

        api.CreateEstimate(file, True)
        Dim est As Estimate = api.OpenEstimate(file, 0)
        est.SetColumnDefinitionToDefault(Estimate.View.General)
        est.InsertRowsIntoDetail(task, 1, 2)
        est.WriteRowInfo(New Dictionary(Of String, Object) From {{"Description", "Concrete"}, {"Quantity", 12}, {"MATERIAL_CostPerUnit", 80}}, task, 1, True)
        est.WriteRowInfo(New Dictionary(Of String, Object) From {{"Description", "Steel"}, {"Quantity", 3}, {"MATERIAL_CostPerUnit", 150}}, task, 2, True)
        est.ComputeBoQ(True, False, False, False, Nothing)
        est.SaveEstimate(file, True)
        est.CloseEstimate()

        est = api.OpenEstimate(file, 0)
        Dim info As New Estimate.TaskInfo
        est.GetTaskInfo(task, info)
        Console.WriteLine("Total cost: " & info.TotalPrice)
        est.CloseEstimate()

        api.ReleaseAPI()
    End Sub
End Module
