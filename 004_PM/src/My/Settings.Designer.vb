Option Strict On
Option Explicit On

Namespace My

    ''' <summary>
    ''' The program's settings (My.Settings). MCP and MWP are the master and workbook passwords that
    ''' PMApplication.InitProMoPlus takes: replace the placeholders at installation. The four
    ''' addresses are those that the help page's Contact us, Bug, Meeting and Share screen buttons
    ''' open; an empty one opens nothing.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("CHANGE-ME-MCP")>
        Public ReadOnly Property MCP() As String
            Get
                Return CType(Me("MCP"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("CHANGE-ME-MWP")>
        Public ReadOnly Property MWP() As String
            Get
                Return CType(Me("MWP"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public ReadOnly Property DOMAIN_ENABLED() As Boolean
            Get
                Return CType(Me("DOMAIN_ENABLED"), Boolean)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("True")>
        Public ReadOnly Property EnableDisplayAllRowsAndColumns() As Boolean
            Get
                Return CType(Me("EnableDisplayAllRowsAndColumns"), Boolean)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("HOR")>
        Public ReadOnly Property HOR_REPORT_SHEET_NAME() As String
            Get
                Return CType(Me("HOR_REPORT_SHEET_NAME"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public ReadOnly Property LogoutOidcOnDisconnect() As Boolean
            Get
                Return CType(Me("LogoutOidcOnDisconnect"), Boolean)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public ReadOnly Property ContactUsAddress() As String
            Get
                Return CType(Me("ContactUsAddress"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public ReadOnly Property BugReportAddress() As String
            Get
                Return CType(Me("BugReportAddress"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public ReadOnly Property MeetingAddress() As String
            Get
                Return CType(Me("MeetingAddress"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public ReadOnly Property ShareScreenAddress() As String
            Get
                Return CType(Me("ShareScreenAddress"), String)
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property SearchNTGroupsPattern() As String
            Get
                Return CType(Me("SearchNTGroupsPattern"), String)
            End Get
            Set(value As String)
                Me("SearchNTGroupsPattern") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.PM.My.MySettings
            Get
                Return Global.PM.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
