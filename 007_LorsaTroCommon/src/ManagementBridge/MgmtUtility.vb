Imports System.Data
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports LorsaTro.Data

Namespace Global.LorsaTro.ManagementBridge

    ''' <summary>
    ''' The bridge between a management application and its estimates (.qdv files). It works on
    ''' files and paths: an estimate is made by copying the template (or the estimate whose content
    ''' is imported) into the estimate folder, and a link is the estimate path stored with the
    ''' project (projects.lastqdvpath) in the database of the management application.
    ''' projectSource tells which kind of management application holds the project (1: a ProMo+
    ''' application, whose name is appName), and projectGuid is the project (projects.projectid,
    ''' shared by all its versions).
    ''' </summary>
    Public Class MgmtUtility

        ''' <summary>
        ''' Asks the user for an estimate file; "" when cancelled.
        ''' </summary>
        Public Shared Function SelectEstimate() As String
            Using dlg As New OpenFileDialog()
                dlg.Filter = "Estimates (*.qdv)|*.qdv|All files (*.*)|*.*"
                dlg.CheckFileExists = True
                If dlg.ShowDialog() = DialogResult.OK Then Return dlg.FileName
            End Using
            Return ""
        End Function

        ''' <summary>
        ''' Creates the estimate of the project in estimateDir (made when autoCreateFolder is set)
        ''' from importFrom when given, else from the template, then links it. Without a file name
        ''' the estimate is named after the application and the project guid. An existing
        ''' estimate is never overwritten.
        ''' </summary>
        Public Shared Sub CreateEstimate(projectSource As Integer, appName As String, projectGuid As Guid, templatePath As String, estimateDir As String, estimateFile As String, importFrom As String, autoCreateFolder As Boolean)
            Dim source As String = If(String.IsNullOrEmpty(importFrom), templatePath, importFrom)
            If String.IsNullOrEmpty(source) OrElse Not File.Exists(source) Then
                Throw New FileNotFoundException(String.Format("The estimate template '{0}' does not exist.", source), source)
            End If
            If String.IsNullOrEmpty(estimateDir) OrElse Not (Directory.Exists(estimateDir) OrElse autoCreateFolder) Then
                Throw New DirectoryNotFoundException(String.Format("The estimate folder '{0}' does not exist.", estimateDir))
            End If
            Directory.CreateDirectory(estimateDir)
            If String.IsNullOrEmpty(estimateFile) Then estimateFile = String.Format("{0}_{1}.qdv", appName, projectGuid)
            Dim estimatePath As String = Path.Combine(estimateDir, estimateFile)
            If File.Exists(estimatePath) Then
                Throw New IOException(String.Format("The estimate '{0}' already exists.", estimatePath))
            End If
            File.Copy(source, estimatePath)
            LinkToEstimate(projectSource, appName, projectGuid, estimatePath, "", templatePath, estimateDir, estimateFile, "")
        End Sub

        ''' <summary>
        ''' Links the project to the estimate file in place of oldEstimate, which is left as it is.
        ''' With importFrom, the estimate first takes that estimate's content.
        ''' </summary>
        Public Shared Sub LinkToEstimate(projectSource As Integer, appName As String, projectGuid As Guid, estimatePath As String, oldEstimate As String, templatePath As String, estimateDir As String, estimateFile As String, importFrom As String)
            If Not String.IsNullOrEmpty(importFrom) AndAlso File.Exists(importFrom) AndAlso Not LorsaTro.Common.CommonUtility.IsSamePath(importFrom, estimatePath) Then
                File.Copy(importFrom, estimatePath, True)
            End If
            If String.IsNullOrEmpty(estimatePath) OrElse Not File.Exists(estimatePath) Then
                Throw New FileNotFoundException(String.Format("The estimate '{0}' does not exist.", estimatePath), estimatePath)
            End If
            Using conMgr As ConnectionManager = GetApplicationConnection(appName)
                conMgr.OpenConnection()
                ' Only the active version of the project is shown and read back by its id.
                Using cmd = conMgr.CreateCommand("UPDATE projects SET lastqdvpath = @path WHERE projectid = @projectid AND isactive = 1")
                    conMgr.AddParameter(cmd, "@path", DbType.String, estimatePath)
                    conMgr.AddParameter(cmd, "@projectid", DbType.Guid, projectGuid)
                    If cmd.ExecuteNonQuery() = 0 Then
                        Throw New InvalidOperationException(String.Format("The project {0} is not in the application '{1}'.", projectGuid, appName))
                    End If
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Opens the estimate with the program that the system associates with it.
        ''' </summary>
        Public Shared Sub OpenEstimate(path As String)
            Process.Start(path)
        End Sub

        ''' <summary>
        ''' The database of a ProMo+ application, as its profile stores it
        ''' (%APPDATA%\ProMoPlus\PMapp&lt;name&gt;\PMUserSettings.xml, ConnectionConfig): the
        ''' address, database and login are encrypted once Remote_Replicate is set, the password
        ''' always.
        ''' </summary>
        Private Shared Function GetApplicationConnection(appName As String) As ConnectionManager
            Dim settingsFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ProMoPlus", "PMapp" & appName, "PMUserSettings.xml")
            If Not File.Exists(settingsFile) Then
                Throw New FileNotFoundException(String.Format("The application '{0}' has no connection settings.", appName), settingsFile)
            End If
            Dim cfg As XElement = XDocument.Load(settingsFile).Root.Element("ConnectionConfig")
            Dim encrypted As Boolean = CBool(If(CStr(cfg.Element("Remote_Replicate")), "false"))
            Dim value = Function(name As String) As String
                            Dim text As String = If(CStr(cfg.Element(name)), "")
                            Return If(encrypted, LorsaTro.Common.Crypto.DecryptData(text), text)
                        End Function
            Dim windowsAuth As Boolean = CBool(If(CStr(cfg.Element("WindowsAuthentication")), "false"))
            Return New ConnectionManager(CType(CInt(If(CStr(cfg.Element("DatabaseType")), "0")), EProvider), value("Remote_Address"), value("Remote_Database"),
                                         If(windowsAuth, "", value("Remote_Login")), LorsaTro.Common.Crypto.DecryptData(If(CStr(cfg.Element("Remote_Password")), "")), windowsAuth)
        End Function

    End Class

End Namespace
