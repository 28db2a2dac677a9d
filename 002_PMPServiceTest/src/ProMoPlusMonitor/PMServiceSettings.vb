Imports ProMoPlus.Common

Namespace Global.ProMoPlusMonitor
    ''' <summary>
    ''' The service's settings file (PMService.SettingsFileName, XML). ConnectionConfig, when given,
    ''' replaces the PMapp's own; with Remote_Replicate False its fields are plain text. An empty
    ''' PMWorkingDirectory is the PMapp directory. PMUsersImportFileName: a workbook whose sheet Users
    ''' lists the logins (column A) and BU codes (column B) to add as PM users.
    ''' </summary>
    <Serializable()>
    Public Class PMServiceSettings
        Public PMappName As String = "Default"
        Public ConnectionConfig As PMConfig
        Public PMWorkingDirectory As String = ""
        Public PMAdminEmail As String = ""
        Public PMUsersImportFileName As String = ""
        Public EmailConfig As New PMEmailConfig
        Public DomainSettings As New LorsaTro.Common.DomainSettings
        Public PMActions As New List(Of PMAction)
        Public PMMessages As New List(Of PMMessage)
    End Class

    ''' <summary>
    ''' What follows a change: Type PROJECT fires when the projects column ColumnName changes (to
    ''' Value, if given); Type EXCEL_EDITOR when an Excel Editor workbook gets a new status (Value, if
    ''' given) in the BU of code ColumnName (empty: any, the calculation workbook included). The
    ''' message MessageID goes to SendTo and SendCC: addresses, logins or [column] of the project,
    ''' separated by ; or ,.
    ''' </summary>
    <Serializable()>
    Public Class PMAction
        Public Type As String = PMService.ProjectChange
        Public ColumnName As String = ""
        Public Value As String = ""
        Public MessageID As String = ""
        Public SendTo As String = ""
        Public SendCC As String = ""
    End Class

    ''' <summary>
    ''' A mail text; [column] stands for the value of the project's column, and for Excel Editor
    ''' changes [bu_code] and [workbook_status] too.
    ''' </summary>
    <Serializable()>
    Public Class PMMessage
        Public ID As String = ""
        Public Subject As String = ""
        Public Body As String = ""
    End Class
End Namespace
