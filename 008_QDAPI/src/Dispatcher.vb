' The web controller's side of the API (namespace Dispatcher): the connection of the browser client
' that the current thread serves, its message queues, and the log. The web host registers a
' connection for its worker thread; without one, the desktop paths of the API are taken.
Imports System.Collections.Concurrent
Imports System.Threading

Namespace Dispatcher

    Public Class ClientAction
        Public type As String
        Public payload As Object
    End Class

    Public Class WorkTask
        ''' <summary>
        ''' The browser's answer to a request (a MsgBoxResult number for a dialog).
        ''' </summary>
        Public Invoker As Object
    End Class

    Public Class WorkQueue
        ''' <summary>
        ''' The queue handed in by the API: the host puts the client's answer into it, as a WorkTask.
        ''' </summary>
        Public ReadOnly Queue As ConcurrentQueue(Of WorkTask)

        Public Sub New(queue As ConcurrentQueue(Of WorkTask))
            Me.Queue = queue
        End Sub

        ''' <summary>
        ''' Waits until the client's answer is queued, and takes it.
        ''' </summary>
        Public Function GetResultFromWorkQueue() As WorkTask
            Dim result As WorkTask = Nothing
            Do Until Queue.TryDequeue(result)
                Thread.Sleep(50)
            Loop
            Return result
        End Function
    End Class

    Public Class ClientCallbacks
        ''' <summary>
        ''' Sends an action to the browser client.
        ''' </summary>
        Public dispatchToCaller As Action(Of ClientAction)
    End Class

    Public Class ClientConnection
        <ThreadStatic> Private Shared _current As ClientConnection

        Public ReadOnly Callbacks As New ClientCallbacks
        Public ReadOnly WorkQueuesConnection As IDictionary(Of String, WorkQueue) = New ConcurrentDictionary(Of String, WorkQueue)

        ''' <summary>
        ''' Makes this connection the one that the calling thread serves.
        ''' </summary>
        Public Sub AttachToCurrentThread()
            _current = Me
        End Sub

        Public Shared Function GetClientConnectionFromCurrentThread() As ClientConnection
            Return _current
        End Function

        Public Shared Sub Log(text As String)
            Logger.LogEventToAzure(text, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Sends an information line to the client of the calling thread, if it has one.
        ''' </summary>
        Public Shared Sub SendInfoToClient(text As String)
            Dim connection As ClientConnection = _current
            If connection IsNot Nothing AndAlso connection.Callbacks.dispatchToCaller IsNot Nothing Then
                connection.Callbacks.dispatchToCaller.Invoke(New ClientAction With {.type = "INFO", .payload = text})
            End If
        End Sub
    End Class

    Public Class Logger
        Private Shared ReadOnly _log As NLog.Logger = NLog.LogManager.GetLogger("Dispatcher")

        Public Shared _logExceptionToAzure As Action(Of Exception) = AddressOf LogExceptionToAzure

        Public Shared Sub LogEventToAzure(message As String, properties As Object, metrics As Object)
            _log.Info(message)
        End Sub

        Public Shared Sub LogExceptionToAzure(ex As Exception)
            _log.Error(ex)
        End Sub
    End Class

End Namespace
