Imports System
Imports System.Configuration
Imports System.IO
Imports System.Windows.Forms
Imports ProMoPlus.Apps

' The administration start of the PM profiles: Add, Edit, Delete, Select template, Create SQL file.
' MCP and MWP are ProMoPlus.exe's own settings (its .config, else its defaults), so that each
' program reads what the other encrypts; Start runs ProMoPlus.exe beside it on the selected profile.
Module PMAdmin
    <STAThread>
    Sub Main()
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ProMoPlus.exe")
        Dim defaults As SettingsBase = Reflection.Assembly.LoadFrom(exe).GetType("PM.My.MySettings").GetProperty("Default").GetValue(Nothing)
        Dim config As ClientSettingsSection = ConfigurationManager.OpenExeConfiguration(exe).GetSection("applicationSettings/PM.My.MySettings")
        Dim setting = Function(name As String) If(config?.Settings.Get(name)?.Value.ValueXml.InnerText, defaults(name))
        PMApplication.InitProMoPlus(setting("MCP"), setting("MWP"))
        Application.Run(New PMapps(False, True, True))
    End Sub
End Module
