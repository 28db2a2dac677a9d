Imports System.Data.SQLite

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One API for the whole run, started as a host starts it, on a cache folder of its own.
''' </summary>
Public Class ApiFixture
    Implements IDisposable

    ''' <summary>
    ''' The one Common instance that every test class in the "api" collection shares through the
    ''' fixture.
    ''' </summary>
    Public ReadOnly Api As New Common
    ''' <summary>
    ''' The folder is named after the process id. It ends with a backslash because callers append
    ''' file names directly.
    ''' </summary>
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "qdapi-tests-" & Process.GetCurrentProcess.Id) & "\"
    ''' <summary>
    ''' Every helper here writes to and reads from this task code.
    ''' </summary>
    Public Const Task As String = "001001000000000000000000"

    Public Sub New()
        ' The API is initialised on Dir with Usage.DLL, which the fixture's comment calls the way
        ' a host starts it. ReleaseAPI in Dispose ends it.
        Api.InitializeAPI(Dir, "QDVTests", "", "", "", "", "", Common.Usage.DLL, True)
    End Sub

    ''' <summary>A new estimate file, opened, with the default columns.</summary>
    Public Function NewEstimate(name As String) As Estimate
        Dim file As String = Dir & name & ".qdv"
        Api.CreateEstimate(file, True)
        Dim est As Estimate = Api.OpenEstimate(file, 0)
        ' Setting the General columns to default provides the Description, Quantity and
        ' MATERIAL_CostPerUnit fields that AddRows writes.
        est.SetColumnDefinitionToDefault(Estimate.View.General)
        Return est
    End Function

    ''' <summary>Writes detail rows (quantity, material cost per unit) into the first task after its seed row.</summary>
    Public Sub AddRows(est As Estimate, ParamArray rows()() As Double)
        est.InsertRowsIntoDetail(Task, 1, rows.Length)
        For i As Integer = 0 To rows.Length - 1
            ' Each inner array must hold at least two values: index 0 is the quantity and index 1
            ' the unit material cost. Row i goes to line i + 1.
            est.WriteRowInfo(New Dictionary(Of String, Object) From {{"Description", "Row " & (i + 1)}, {"Quantity", rows(i)(0)}, {"MATERIAL_CostPerUnit", rows(i)(1)}}, Task, i + 1, True)
        Next
    End Sub

    Public Function Total(est As Estimate) As Double
        Dim ti As New Estimate.TaskInfo
        est.GetTaskInfo(Task, ti)
        Return ti.TotalPrice
    End Function

    Public Function Scalar(est As Estimate, sql As String) As Object
        ' The query runs on the estimate's own SQLite connection, so tests can check stored rows
        ' directly.
        Using cmd As New SQLiteCommand(sql, est.EstimateConnection)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Api.ReleaseAPI()
        ' A failed delete is ignored, so a leftover file cannot fail the run.
        Try : Directory.Delete(Dir, True) : Catch : End Try
    End Sub
End Class

''' <summary>
''' Through ICollectionFixture, xUnit creates one ApiFixture for all classes marked "api" and
''' disposes it after the last of them.
''' </summary>
<CollectionDefinition("api")>
Public Class ApiCollection
    Implements ICollectionFixture(Of ApiFixture)
End Class

''' <summary>The host's progress bar, which the API hands its steps to: a silent one.</summary>
Public Class HostProgress
    Implements INotifyProgress
    Public Sub StartProcess(name As String, Optional maxValue As Integer = 100, Optional autoProgress As Boolean = True, Optional stopRunningProcess As Boolean = False, Optional timeBeforeShowing As Integer = 5000) Implements INotifyProgress.StartProcess
    End Sub
    Public Sub StopProcess() Implements INotifyProgress.StopProcess
    End Sub
    Public Sub StopAllProcesses() Implements INotifyProgress.StopAllProcesses
    End Sub
    Public Sub BeginBlock(blockName As String) Implements INotifyProgress.BeginBlock
    End Sub
    Public Sub EndBlock(blockName As String) Implements INotifyProgress.EndBlock
    End Sub
    Public ReadOnly Property OperationName As String Implements INotifyProgress.OperationName
        Get
            Return ""
        End Get
    End Property
    Public Sub UpdateProgress(name As String, value As Integer) Implements INotifyProgress.UpdateProgress
    End Sub
    ''' <summary>
    ''' The only member that keeps state: an auto-property storing whatever maximum the API sets.
    ''' </summary>
    Public Property ProgressMaxValue As Integer Implements INotifyProgress.ProgressMaxValue
    Public Sub SetLogging(loggingOn As Boolean, fileName As String, clearLogFile As Boolean) Implements INotifyProgress.SetLogging
    End Sub
    Public Sub Log(text As String) Implements INotifyProgress.Log
    End Sub
End Class
