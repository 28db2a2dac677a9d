Namespace QDAPI
''' <summary>
''' Processes and blocks are identified by name strings, yet StopProcess takes no name.
''' </summary>
Public Interface INotifyProgress
    ''' <summary>
    ''' Defaults are maxValue 100, autoProgress on, stopRunningProcess off and timeBeforeShowing
    ''' 5000.
    ''' </summary>
    Sub StartProcess(name As String, Optional ByVal maxValue As Integer = 100, Optional ByVal autoProgress As Boolean = True, Optional ByVal stopRunningProcess As Boolean = False, Optional ByVal timeBeforeShowing As Integer = 5000)
    Sub StopProcess()
    Sub StopAllProcesses()
    Sub BeginBlock(blockName As String)
    Sub EndBlock(blockName As String)
    ReadOnly Property OperationName As String
    Sub UpdateProgress(name As String, value As Integer)
    ''' <summary>
    ''' Settable here as well as through StartProcess's maxValue argument.
    ''' </summary>
    Property ProgressMaxValue As Integer
    ''' <summary>
    ''' Log takes only text, so the file name and whether the file is cleared come from this call.
    ''' </summary>
    Sub SetLogging(loggingOn As Boolean, fileName As String, clearLogFile As Boolean)
    Sub Log(text As String)
End Interface
End Namespace
