''' <summary>
''' The web controller's ribbon. Web-controller mode holds for the whole process, so this class
''' keeps a collection of its own, apart from the API of the other tests.
''' </summary>
Public Class WebRibbonTests

    <Fact>
    Public Sub TheRibbonReachesTheClient_AndAChangeOfViewSendsWhatChanged()
        Dim sent As New List(Of String)
        Dim connection As New Dispatcher.ClientConnection
        connection.Callbacks.dispatchToCaller = Sub(a) If a.type = "UPDATE_ENABLE_DISABLE" Then sent.Add(Newtonsoft.Json.JsonConvert.SerializeObject(a.payload.data))
        connection.AttachToCurrentThread()
        Dim dir As String = Path.Combine(Path.GetTempPath(), "qdapi-web-" & Process.GetCurrentProcess.Id) & "\"
        Dim cell = SpreadsheetGear.Factory.GetWorkbook().Worksheets(0).Cells("B2")
        Dim api As New Common
        api.InitializeAPI(dir, "", "", "", "", "", "", Common.Usage.WebController, True, False, "QDVWebTests")
        Try
            For Each view In {Common.QDVView.BoQExpanded, Common.QDVView.PlannerG, Common.QDVView.NoEstimateOpen}
                api.Mainform.EnableDisableControls(cell, cell, view, Common.Context.Cell, New Common.CurrentSettings, New List(Of String) From {"ButtonCalendar"})
            Next
        Finally
            api.ReleaseAPI()
            Try : Directory.Delete(dir, True) : Catch : End Try
        End Try

        Assert.Equal(3, sent.Count)
        ' The WBS view: the controls of the main tabs, shown and enabled.
        Assert.Contains("""ButtonComputeAll"":{""e"":true,""v"":true,""c"":""ComputeAll""}", sent(0))
        Assert.DoesNotContain("ButtonZoomToFit", sent(0))
        ' The planner: only the controls of its tab, one of them disabled by the host.
        Assert.Contains("""ButtonZoomToFit"":{""e"":true,""v"":true", sent(1))
        Assert.Contains("""ButtonCalendar"":{""e"":false,""v"":true", sent(1))
        Assert.DoesNotContain("ButtonComputeAll", sent(1))
        ' No estimate open: the other contextual tabs, such as the toggle of the set databases that has no command.
        Assert.Contains("""ToggleButtonMapEfficiency"":{""e"":true,""v"":true,""c"":null,""p"":false", sent(2))
    End Sub
End Class
