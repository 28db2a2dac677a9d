' Holds the application-wide state and helpers that the main form and its dialogs share: the
' application object and its descriptor, the configuration workbook, accessors for the user
' settings and the master database connection. Main must run before the other helpers. It takes
' the descriptor and workbook from the application object and writes the current user's account
' and language into that workbook; grid formatting and the logo and documentation lookups all read
' defined names from it. Column layouts go round a loop: AddFieldDescriptorToArray merges stored
' column settings into field descriptors, InitializeProjectGrid applies them to a grid view, and
' StoreGridColumnsSettings writes the user's changes back under the same table-qualified key. The
' remaining regions cover license counting, estimate files through the management bridge, SQL
' parameter helpers and a plain-text debug log.
Imports DevExpress.Utils
Imports System.IO
Imports System.ComponentModel
Imports SpreadsheetGear.Advanced.Cells
Imports SpreadsheetGear
Imports ProMoPlus.Apps
Imports System.Reflection
Imports System.Data.Common
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.BandedGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports System.Collections.Generic
Imports DevExpress.Data
Imports DevExpress.XtraGrid.Columns
Imports WindowSetting = LorsaTro.Common.WindowSetting
Imports TimeReport = LorsaTro.Common.TimeReport
Imports LorsaTro.Common
Imports LorsaTro.Data

Module MainModule

    ''' <summary>
    ''' Logger named after this module; InitializeProjectGrid passes it to the TimeReport that wraps
    ''' its work.
    ''' </summary>
    Private logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger

    ''' <summary>
    ''' The ProMo form in the Outlook window
    ''' </summary>
    ''' <remarks></remarks>
    Friend Outl As MainForm

    Public Const C_FORMS_TREENODE As String = "System.Windows.Forms.TreeNode"
    Public Const C_FORMS_DATAGRID As String = "ColumnDragDataGrid.ColumnDragDataGrid"
    Public Const C_ExcelApplication As String = "Excel.Application"

    ''' <summary>
    ''' PM Application Descriptor
    ''' </summary>
    ''' <remarks></remarks>
    Friend PMDesc As PMDescriptor
    ''' <summary>
    ''' The PM application
    ''' </summary>
    Friend PMapp As PMApplication
    ''' <summary>
    ''' General PM Settings bag. 
    ''' </summary>
    Public settings As New PMSettings

    Friend GLB_ThePMCustomer As String = ""
    Friend GLB_TheLimitMonth As Integer = 0
    Friend GLB_TheLimitYear As Integer = 0
    ''' <summary>
    ''' Configuration Workbook
    ''' </summary>
    ''' <remarks></remarks>
    Public cfgWBook As IWorkbook
    Friend GBL_PMCODE_ErrorCount As Integer = 0

    ''' <summary>
    ''' Describes one grid column as built by AddFieldDescriptorToArray and read by
    ''' InitializeProjectGrid; being a value type, a copy taken out of a list must be written back
    ''' for a change to stick.
    ''' </summary>
    Structure FieldDescriptor
        Public Name As String
        ''' <summary>
        ''' Display order
        ''' </summary>
        Public Position As Integer
        ''' <summary>
        ''' A negative Position marks the column as hidden: AddFieldDescriptorToArray stores -1 for
        ''' that, and InitializeProjectGrid turns it into VisibleIndex -1.
        ''' </summary>
        Public ReadOnly Property Hidden As Boolean
            Get
                Return Position < 0
            End Get
        End Property
        Public ShownName As String
        Public Width As Integer
        Public Alignment As HorizontalAlignment
        Public Format As String
        Public BackColor As Color
        Public IsReadOnly As Boolean
        Public DefaultValue As Object
        Public FieldSize As Integer
        Public IsHyperlink As Boolean
        ''' <summary>
        ''' Shows the caption with the field name in brackets, e.g. "Budget(fieldid12)".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Me.ShownName & "(" & Me.Name & ")"
        End Function
    End Structure

    Enum FormState
        Loading ' the form is loading still
        Ready ' the form is finished loading and initializing
        Closing ' the form is closing
    End Enum


#Region "Outlook Init"

    ''' <summary>
    ''' Get the path of a pathfilename
    ''' </summary>
    ''' <param name="StringPathFile"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPath(ByVal StringPathFile As String) As String
        ' The result always ends with a backslash so callers can append a file name directly;
        ' "C:\a\b.txt" gives "C:\a\".
        Return System.IO.Path.GetDirectoryName(StringPathFile) & "\"
    End Function

    ''' <summary>
    ''' Get the filename of a pathfilename
    ''' </summary>
    ''' <param name="StringPathFile"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetFile(ByVal StringPathFile As String) As String
        Return System.IO.Path.GetFileName(StringPathFile)
    End Function

    ''' <summary>
    ''' Initialization of the user profile
    ''' </summary>
    ''' <remarks></remarks>
    Public Function Main() As Boolean
        Try
            WriteToLog("************************************************")
            WriteToLog("->Main")

            ' Validation runs first; a PMValidationException from it skips all remaining setup and
            ' lands in the first Catch, which closes the splash screen and shows the message with
            ' the ValidationReviewInAdministration text appended.
            PMapp.CheckValidations()

            ' Initialization of the Descriptor
            PMDesc = PMapp.PMDescriptor

            ' The users table takes its display name from the localized resources rather than from
            ' the descriptor.
            PMDesc.PMtables("users").ShownFieldName = My.Resources.ListeDesUtilisateurs

            ' cfgWBook must be assigned before the defined names below are written and before any
            ' grid formatting or logo lookup, since all of them read from it.
            cfgWBook = PMDesc.Workbook

            ' A per-user ClickOnce install runs from under the local application data Apps folder;
            ' both sides are lowered before the prefix test, so differences in casing do not hide
            ' that case.
            Dim clickOncePath As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Apps"
            If LorsaTro.Common.CommonUtility.ApplicationStartupPath().ToLower.StartsWith(clickOncePath.ToLower) Then
                ' we are the clickonce deployment, we need to check the integrity of the files
                ' read the file "checkintegrity.dat", and check the checksum of every file
                ' start at the root folder, and create a list of the subfolder
                If Not File.Exists(LorsaTro.Common.CommonUtility.ApplicationStartupPath() & "\" & "checkintegrity.dat") Then
                    ' Without the checksum list no check is possible, so the application shuts
                    ' down at once; End stops the process, whereas Application.Exit on its own
                    ' only asks the message loops to close.
                    MsgBox("ProMo+ deployed by ClickOnce is altered. Please reinstall the application using the ClickOnce installer!" & vbNewLine & vbNewLine & "Some files are missing!", MsgBoxStyle.Critical, "ProMo+ installation was altered!")
                    Application.Exit()
                    End
                End If

                ' start by checking the integrity of the files on a background worker
                Dim runIntegrityCheckInBackground As Boolean = True
                ' With a debugger attached the check is skipped and the flag is set as if it had
                ' passed, so a debugging session is never shut down by it.
                If Diagnostics.Debugger.IsAttached Then
                    runIntegrityCheckInBackground = False
                End If
                ' The flag is kept in mdlClickOnceStuff, so once a check has passed, a later call
                ' to Main does not start another worker.
                If Not mdlClickOnceStuff.IntegrityOfFilesCheckedAndSuccess Then
                    ' need to check the integrity of the files before quitting
                    If runIntegrityCheckInBackground Then
                        bgworker = New BackgroundWorker
                        bgworker.WorkerReportsProgress = False
                        bgworker.WorkerSupportsCancellation = False
                        ' Main does not wait: it returns True while the check is still running,
                        ' and bgworker_RunWorkerCompleted later either sets the flag or closes the
                        ' application.
                        bgworker.RunWorkerAsync()
                    Else
                        mdlClickOnceStuff.IntegrityOfFilesCheckedAndSuccess = True
                    End If
                End If

            End If


            ' add name of current user
            ProMoPlus.Common.CommonUtility.SetWorkbookDefinedName(cfgWBook, "PMNTAccount", PMapp.AD.CurrentUserNTName)
            ' Publishes the current Windows account and the user's language as defined names in
            ' the configuration workbook, so they can be referred to by name inside it.
            ProMoPlus.Common.CommonUtility.AddWorkbookName(cfgWBook, "PMAppLanguage", PMapp.UserSettings.PMappLanguage)

            WriteToLog("<-Main")
            ' Neither Catch branch has a Return, so after an exception Main yields False, the
            ' Boolean default.
            Return True
        Catch ex As ProMoPlus.Apps.PMValidationException
            hideSplashScreen()
            MessageBox.Show(ex.Message & vbNewLine & My.Resources.ValidationReviewInAdministration, "")
        Catch ex As Exception
            hideSplashScreen()
            Utility.HandleGeneralError(ex, True, "")
        End Try
    End Function

    ''' <summary>
    ''' WithEvents lets the DoWork and RunWorkerCompleted handlers below attach to whichever worker
    ''' Main assigns here; it is set back to Nothing once a successful check completes.
    ''' </summary>
    Private WithEvents bgworker As BackgroundWorker = Nothing

    ''' <summary>
    ''' The result is an empty string when CheckIntegrityOfFiles reports success; otherwise it is
    ''' the file name that the check returns through its ByRef argument.
    ''' </summary>
    Private Sub bgworker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bgworker.DoWork
        Dim filename As String = ""
        If mdlClickOnceStuff.CheckIntegrityOfFiles(filename) Then
            e.Result = ""
            Exit Sub
        Else
            e.Result = filename
        End If

    End Sub

    Private Sub bgworker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgworker.RunWorkerCompleted
        ' If DoWork threw, reading e.Result raises that stored exception here; otherwise it is
        ' always the string set by DoWork.
        Dim result As String = e.Result

        ' A non-empty result means a file failed the check: the user is told which one, the
        ' updater is started if present, and the application ends in every branch.
        If result = "" Then
            mdlClickOnceStuff.IntegrityOfFilesCheckedAndSuccess = True
        Else
            ' the integrity is compromised, need to uninstall the application and reinstall it
            MsgBox(My.Resources.ProMoPlusWillBeUpdated & vbNewLine & vbNewLine & My.Resources.AtLeastOneFileWrong & " " & result, MsgBoxStyle.Exclamation, My.Resources.IntegrityAltered)

            ' need to start the Check Upgrades program if exist
            If File.Exists(LorsaTro.Common.CommonUtility.ApplicationStartupPath() & "\" & "CheckUpdatesPM.exe") Then
                ' need to start the Check Updates program with parameters
                Dim args As String = "/9"
                ' For a language setting of "fr" the arguments become "/9 /FR /UI".
                args = args & " /" + UserSettings.Language.ToUpper & " /UI"
                ' need to kill all the instances of CheckUpdatesPM.exe first ( for example the ones started in background when the user chose "Do not ask again")
                Try
                    ' At most ten instances are killed: the counter reaches 11 on the eleventh
                    ' process and the loop exits before killing it. Any exception, such as a
                    ' process that has already exited, is swallowed by the empty Catch.
                    Dim pros = Process.GetProcessesByName("CheckUpdatesPM")
                    Dim i As Integer = 0
                    For Each p As Process In pros
                        i += 1
                        If i > 10 Then
                            ' we have enough
                            Exit For
                        End If
                        p.Kill()
                    Next
                Catch
                End Try
                ' give time for the other processes to die
                Application.DoEvents()

                ' A path joined with "\" would give a Mono-run updater the parent folder as its own.
                Process.Start(Path.Combine(LorsaTro.Common.CommonUtility.ApplicationStartupPath(), "CheckUpdatesPM.exe"), args)
            Else
                ' no way to update the program, we could not find the check updates program
                MsgBox(My.Resources.CannotFind & " " & LorsaTro.Common.CommonUtility.ApplicationStartupPath() & "\" & "CheckUpdatesPM.exe" & vbNewLine & vbNewLine & My.Resources.PleaseReinstall, MsgBoxStyle.Critical, My.Resources.CannotFind)
            End If

            ' in EVERY case, the application needs to close!
            Application.Exit()
            End
        End If
        ' Only reached on success, because the failure branch ends the process with End first.
        bgworker = Nothing
    End Sub

    ''' <summary>
    ''' Return an image that might be the user one
    ''' </summary>
    ''' <param name="imageName">Filename of the image</param>
    ''' <param name="defaultImageName">Resource name of the default image</param>
    ''' <returns></returns>
    Public Function getUserImage(imageName As String, defaultImageName As String) As Image
        ' An empty or Nothing name gives an empty path, which File.Exists reports as missing, so
        ' the embedded default is used; that resource is read from the assembly defining Outl's
        ' type, so Outl must be set before this is called.
        Dim f = If(String.IsNullOrEmpty(imageName), "", System.IO.Path.Combine(PMapp.GetPMappDirectory(), imageName))
        If File.Exists(f) Then
            ' A Bitmap opened from a file keeps that file locked until the image is disposed.
            Return New Bitmap(f)
        Else
            Return New Bitmap(Outl.GetType().Assembly.GetManifestResourceStream(defaultImageName))
        End If
    End Function

    Public Function getCompanyLogo() As String
        ' Returns the logo file name from the CompanyLogo defined name of the configuration
        ' workbook, or an empty string when the name is absent.
        Return ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(cfgWBook, "CompanyLogo", "")
    End Function

    Public Function getCompanyDoc() As String
        Return ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(cfgWBook, "CompanyPMDocumentation", "")
    End Function

    ''' <summary>
    ''' Initialisation of the application
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitializePMappDefault()
        WriteToLog("->InitializeUserProfile")

        Try
            ' Works only when the per-application Default folder already exists; nothing is
            ' created otherwise.
            Dim defaultFolder As String = PMApplication.GetPMappDirectory("Default") & "\"
            If IO.Directory.Exists(defaultFolder) Then
                Dim appInstDir = PMApplication.GetInstallationDirectory() & "\"
                ' create the Images folder
                If Not IO.Directory.Exists(defaultFolder & "Images") Then
                    ' The whole Images folder is copied from the installation directory only when
                    ' it is missing, so images already in the Default folder are never
                    ' overwritten.
                    ProMoPlus.Common.CommonUtility.CopyFiles(appInstDir & "Images\", defaultFolder & "Images\")
                End If
                ' defaultFolder\logo.jpg
                Dim companyLogoFile As String = getCompanyLogo()
                Dim companyDocFile As String = getCompanyDoc()

                ' Logo and documentation are each copied only when the Default folder lacks the
                ' file and the installation folder has it; existing copies are left as they are.
                If Not File.Exists(defaultFolder & companyLogoFile) AndAlso File.Exists(appInstDir & companyLogoFile) Then
                    File.Copy(appInstDir & companyLogoFile, defaultFolder & companyLogoFile)
                End If

                If Not File.Exists(defaultFolder & companyDocFile) AndAlso File.Exists(appInstDir & companyDocFile) Then
                    File.Copy(appInstDir & companyDocFile, defaultFolder & companyDocFile)
                End If

            End If

        Catch e As Exception
            ' Any failure is reported and End then terminates the process instead of returning to
            ' the caller.
            Utility.HandleGeneralError(e, True, "")
            End
        End Try

        WriteToLog("<-InitializeUserProfile")
    End Sub

#End Region

#Region "Settings"

    ''' <summary>
    ''' Get the command line arguments in a dictionary (/name=value for example)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function getCommandLineArgs() As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        Dim value, key As String
        Dim i As Integer
        ' Only arguments starting with "/" or "\" are kept; everything else on the command line is
        ' ignored.
        For Each arg In My.Application.CommandLineArgs
            ' test if it is like /A
            If arg Like "/*" OrElse arg Like "\*" Then
                ' search for a =
                i = arg.IndexOf("=")
                ' Example: "/lang=FR" has "=" at index 5, so the key is Substring(1, 4) = "lang"
                ' and the value is Substring(6, 2) = "FR".
                If i > -1 Then
                    key = arg.Substring(1, i - 1)
                    value = arg.Substring(i + 1, arg.Length - i - 1)
                    ' Dictionary.Add throws on a repeated key, so giving the same switch twice
                    ' makes this function throw; keys are case-sensitive, so "/A" and "/a" are
                    ' distinct.
                    result.Add(key, value)
                Else
                    ' A switch without "=" is stored with an empty value, e.g. "/debug" gives key
                    ' "debug".
                    result.Add(arg.Substring(1, arg.Length - 1), "")
                End If
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Permet de sauvegarder les colonnes et leur ordre pour le fichier de configuration local
    ''' </summary>
    Public Sub StoreGridColumnsSettings(tableName As String, dg As DataGrid)
        ' Without a table style there are no column styles to read, so nothing is stored.
        If dg.TableStyles.Count = 0 Then
            Exit Sub
        End If

        Dim i As Integer
        ' Position is the column's order inside the first table style, counted from 0 by i.
        For Each acol As DataGridColumnStyle In dg.TableStyles(0).GridColumnStyles
            Dim c As String = acol.MappingName
            ' A mapping name such as "fieldid12" is matched to the PMColumn whose ID is 12; its
            ' ColumnId then has the main table prefix swapped for tableName, e.g.
            ' "projects.budget" becomes "archive.budget" for tableName "archive".
            ' AddFieldDescriptorToArray looks up this same key, so saved settings are found again
            ' on the next load.
            Dim matching As PMColumn = PMDesc.PMcolumns.Values.Where(Function(col) "fieldid" & col.ID = c).FirstOrDefault()
            If Not String.IsNullOrEmpty(matching.ColumnId) Then
                c = matching.ColumnId.Replace(PMDesc.MainTableName & ".", tableName & ".")
            Else
                ' keep the old method
                c = tableName & "." & c
            End If

            ' An existing setting is updated in place, otherwise a new one is appended, so these
            ' methods never add a second entry for the same key.
            Dim cs = UserSettings.ColumnSettings.Find(Function(s) s.ColumnName = c)
            If cs IsNot Nothing Then
                cs.Position = i
                cs.Width = acol.Width
            Else
                UserSettings.ColumnSettings.Add(New ColumnSetting(c, i, acol.Width))
            End If
            i += 1
        Next
    End Sub
    ''' <summary>
    ''' Permet de sauvegarder les colonnes et leur ordre pour le fichier de configuration local
    ''' </summary>
    Public Sub StoreGridColumnsSettings(tableName As String, dg As GridView)
        For Each acol As GridColumn In dg.Columns
            Dim c As String = acol.FieldName
            ' Same key scheme as the DataGrid overload, so both grid kinds share one set of stored
            ' column settings per table name.
            Dim matching As PMColumn = PMDesc.PMcolumns.Values.Where(Function(col) "fieldid" & col.ID = c).FirstOrDefault()
            If Not String.IsNullOrEmpty(matching.ColumnId) Then
                c = matching.ColumnId.Replace(PMDesc.MainTableName & ".", tableName & ".")
            Else
                ' keep the old method
                c = tableName & "." & c
            End If

            Dim cs = UserSettings.ColumnSettings.Find(Function(s) s.ColumnName = c)
            If cs IsNot Nothing Then
                ' VisibleIndex is -1 for a hidden column, so hiding a column is saved as Position
                ' -1, which AddFieldDescriptorToArray later treats as hidden unless ignoreHidden
                ' is set.
                cs.Position = acol.VisibleIndex
                cs.Width = acol.Width
            Else
                UserSettings.ColumnSettings.Add(New ColumnSetting(c, acol.VisibleIndex, acol.Width))
            End If
        Next
    End Sub

    Public Sub DeleteGridColumnsSettings(tableName As String)
        ' Like treats the table name as a pattern, so *, ?, # and [ in it act as wildcards; the
        ' matches are copied to a list first because removing items from the list being enumerated
        ' would throw.
        Dim cl = UserSettings.ColumnSettings.Where(Function(s) s.ColumnName Like tableName & ".*").ToList()
        For Each cs In cl
            UserSettings.ColumnSettings.Remove(cs)
        Next
    End Sub

    Public Sub StoreWindowSettings(windowName As String, win As Form, sortedColumnName As String, sortOrder As DevExpress.Data.ColumnSortOrder, searchInAllColumns As Boolean)
        ' A minimized window's state is not saved, so the next open restores the last normal or
        ' maximized layout.
        If win.WindowState = FormWindowState.Minimized Then
            Exit Sub
        End If
        ' searchInAllColumns is only used when a new setting is created; an existing setting keeps
        ' its stored value for it.
        Dim ws = UserSettings.WindowSettings.Find(Function(s) s.TableName = windowName)
        If ws IsNot Nothing Then
            With ws
                .WindowState = win.WindowState
                ' Size and location are saved only in the Normal state; when maximized, the
                ' earlier normal bounds are kept for restoring.
                If win.WindowState = FormWindowState.Normal Then
                    .WindowSize = win.Size
                    .WindowLocation = win.Location
                End If
                ' A Nothing column name keeps the previously stored sort column, while the sort
                ' order is always overwritten.
                .SortedColumnName = If(sortedColumnName, .SortedColumnName)
                .SortOrder = sortOrder
            End With
        Else
            ' if not found, add it with the SortedColumnName and SortOrder
            UserSettings.WindowSettings.Add(New WindowSetting(windowName, win.Size, win.Location, win.WindowState, sortedColumnName, sortOrder, searchInAllColumns))
        End If
    End Sub

    Public Function LoadWindowSettings(windowName As String) As WindowSetting
        Dim winSet As WindowSetting
        ' Returns Nothing both when no window matches and when the lookup throws, so callers treat
        ' Nothing as having no stored layout.
        Try
            winSet = UserSettings.WindowSettings.Find(Function(s) s.TableName = windowName)
        Catch
            winSet = Nothing
        End Try
        Return winSet
    End Function

#End Region

#Region "Security"

    ''' <summary>
    ''' Connexion à la database
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ConnectionClose()
        ' The slave connection is optional and closed only when one was created.
        MasterConMgr.CloseConnection(False)
        If PMGlobal.SlaveConMgr IsNot Nothing Then
            PMGlobal.SlaveConMgr.CloseConnection(False)
        End If

    End Sub

    ''' <summary>
    ''' Connexion à la database
    ''' </summary>
    ''' <remarks></remarks>
    Public Function ConnectionOpen() As Boolean
        Try
            ' On failure the user sees the configured remote address with the exception message
            ' and, one level down, the inner exception message; the caller gets False instead of
            ' an exception.
            MasterConMgr.OpenConnection()
            Return True
        Catch ex As Exception
            Dim ms = ex.Message
            If ex.InnerException IsNot Nothing Then
                ms &= vbNewLine + ex.InnerException.Message
            End If
            MessageBox.Show(String.Format(My.Resources.ImpossibleDAcccderPrincipal, PMapp.AppSettings.ConnectionConfig.Remote_Address, Environment.NewLine) & vbNewLine & vbNewLine & ms, My.Resources.ErreurDeConnexion, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Provides the master DbConnection 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function Master() As System.Data.Common.DbConnection
        Return MasterConMgr.Connection
    End Function

    ''' <summary>
    ''' Provides a LicensingConMgr
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function LicensingConMgr() As ConnectionManager
        ' A new ConnectionManager is built on every call and the caller owns it;
        ' CheckNumberOfLicenses disposes it with Using. The database type comes from the
        ' application's connection settings, while address, database, login and password come from
        ' the user's licensing configuration and are decrypted first.
        Dim config = UserSettings.LicensingConfig
        Return New ConnectionManager(PMapp.AppSettings.ConnectionConfig.DatabaseType, Crypto.DecryptData(config.Remote_Address), Crypto.DecryptData(config.Remote_Database), Crypto.DecryptData(config.Remote_Login), Crypto.DecryptData(config.Remote_Password), config.WindowsAuthentication)
    End Function

    ''' <summary>
    ''' Test if the current user has the specified permissions on this list
    ''' </summary>
    ''' <param name="source">Name of the list to test</param>
    ''' <param name="listPerm">The list of permissions to test</param>
    ''' <returns><c>True</c> if the current user has the permission on the specified list</returns>
    ''' <remarks></remarks>
    Public Function PermissionGranted(source As String, listPerm As PMListPermission, Optional informUser As Boolean = True) As Boolean
        ' informUser only controls the message box; the Boolean result is the same either way.
        Dim res As Boolean = PMapp.ListPermissionGranted(source, listPerm)
        If Not res Then
            If informUser Then
                MessageBox.Show(String.Format(My.Resources.MsgBoxThisOperationIsNotAllow, source, listPerm.ToString), "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End If
        Return res
    End Function

    Public Function ProjectPermissionGranted(source As String, listPerm As PMListPermission, projectLevelID As String) As Boolean
        Return PMapp.ProjectPermissionGranted(source, listPerm, projectLevelID)
    End Function

    Public Function UserPermissionGranted(source As String, listPerm As PMListPermission, levelID As String) As Boolean
        Return PMapp.UserPermissionGranted(source, listPerm, levelID)
    End Function

#End Region

#Region "Logging"

    ''' <summary>
    ''' The log lives in the user's temp folder; WriteLog appends to it and DeleteInternalLog
    ''' removes it.
    ''' </summary>
    Public C_LOG_FILE As String = System.IO.Path.GetTempPath & "PM_internal_log.txt"
    ''' <summary>
    ''' Write a string in a log file to help debugging
    ''' </summary>
    ''' <param name="mes">Text to write</param>
    ''' <param name="debugPrint">true to print with Debug.Print</param>
    ''' <remarks></remarks>
    Public Sub WriteLog(mes As String, Optional debugPrint As Boolean = False)
        Try
            ' Each entry is the current date and time, ": " and the message, appended with a line
            ' break; a Nothing message is written as empty text, and any write failure is handed
            ' to HandleGeneralError.
            My.Computer.FileSystem.WriteAllText(C_LOG_FILE, CStr(Now) & ": " & If(mes, String.Empty) + Environment.NewLine, True)
        Catch ex As Exception
            Utility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Public Sub DeleteInternalLog()
        Utility.SafeDeleteFile(C_LOG_FILE)
    End Sub

#End Region

    Public Sub AddFieldDescriptorToArray(fieldDescs As List(Of FieldDescriptor), PMcol As PMColumn, isReadOnly As Boolean, listTableName As String)
        ' DisplayOrder 0 marks the column hidden, and the display order also serves as the
        ' position used when no stored setting exists.
        AddFieldDescriptorToArray(fieldDescs, PMcol.SerieValueColumnAlias, PMcol.DisplayOrder = 0, PMcol.ShownFieldName, PMcol.ColumnWidth, ProMoPlus.Common.CommonUtility.CHAlignToHorizontalAlignment(PMcol.HAlign), PMcol.Format, isReadOnly, PMcol.DisplayOrder, listTableName, PMcol.DefaultValue, PMcol.FieldSize)
    End Sub

    ''' <summary>
    ''' Builds one FieldDescriptor, taking position and width from the user's stored column setting
    ''' when one exists under the key StoreGridColumnsSettings writes, otherwise from pos and width.
    ''' </summary>
    Public Sub AddFieldDescriptorToArray(fieldDescs As List(Of FieldDescriptor), name As String, hidden As Boolean, shownName As String, width As Integer, horizontalAlignment As HorizontalAlignment,
                                         format As String, isReadOnly As Boolean, pos As Integer, listTableName As String, defValue As Object, fldSize As Integer, Optional ignoreHidden As Boolean = False)
        Dim fld = New FieldDescriptor
        fld.Name = name
        fld.ShownName = shownName
        fld.Alignment = horizontalAlignment
        fld.Format = format
        fld.IsReadOnly = isReadOnly
        fld.DefaultValue = defValue
        fld.FieldSize = fldSize
        Dim columnCommand As String = fld.Name

        Dim colSet As ColumnSetting = Nothing

        ' first check if the column is a real column using the PMColumns (its field name is like fieldid7210)
        Dim matching As PMColumn = PMDesc.PMcolumns.Values.Where(Function(col) "fieldid" & col.ID = columnCommand).FirstOrDefault()
        ' For a column found in PMcolumns the hyperlink flag is copied from it; other fields keep
        ' IsHyperlink False.
        If Not String.IsNullOrEmpty(matching.ColumnId) Then
            columnCommand = matching.ColumnId.Replace(PMDesc.MainTableName & ".", listTableName & ".")
            fld.IsHyperlink = matching.IsHyperlink
        Else
            ' keep the old comportment
            columnCommand = listTableName & "." & columnCommand
        End If

        colSet = UserSettings.ColumnSettings.Find(Function(s) s.ColumnName = columnCommand)

        If colSet IsNot Nothing Then
            ' hidden always wins with -1. Otherwise the stored position is used, except that a
            ' stored -1 is replaced by pos when ignoreHidden is True: stored -1 with pos 4 gives 4
            ' with ignoreHidden and -1 without it; stored 2 gives 2 in both cases.
            fld.Position = If(hidden, -1, If(colSet.Position <> -1 OrElse Not ignoreHidden, colSet.Position, pos))
            fld.Width = colSet.Width
        Else
            ' No stored setting: the caller's pos and width apply unchanged.
            fld.Position = If(hidden, -1, pos)
            fld.Width = width

        End If

        fieldDescs.Add(fld)
    End Sub

    Public Sub AddFieldDescriptorToArray(fieldDescs As List(Of FieldDescriptor), col As PMColumn, idx As Integer, hidden As Boolean, width As Integer, horizontalAlignment As HorizontalAlignment,
                                         format As String, isReadOnly As Boolean, listTableName As String)
        ' Forwards to the main overload with the column's DisplayOrder as position; ignoreHidden
        ' keeps its False default.
        AddFieldDescriptorToArray(fieldDescs, col.SerieValueColumnAlias, hidden, col.ShownFieldName, width, horizontalAlignment, format, isReadOnly, col.DisplayOrder, listTableName, col.DefaultValue, col.FieldSize)

    End Sub

    Public Function SelectRowByNumber(dg As ColumnDragDataGrid.ColumnDragDataGrid, number As String) As Boolean
        ' Looks for the first row whose "Lnumber" cell, converted with CStr, equals number
        ' exactly, and returns False when no row matches.
        Dim i = dg.IndexByName("Lnumber")
        For iRow As Integer = 0 To dg.RowsCount - 1
            If CStr(dg(iRow, i)) = number Then
                dg.CurrentRowIndex = iRow
                dg.Select(iRow)
                Return True
            End If
        Next
        Return False
    End Function


    ''' <summary>
    ''' The GridView overload only moves focus to the matching row; it does not change the
    ''' selection.
    ''' </summary>
    Public Function SelectRowByNumber(dg As DevExpress.XtraGrid.Views.Grid.GridView, number As String) As Boolean
        Dim i = dg.IndexByName("Lnumber")
        For iRow As Integer = 0 To dg.RowCount - 1
            If CStr(dg.Item(iRow, i)) = number Then
                dg.FocusedRowHandle = iRow
                Return True
            End If
        Next
        Return False
    End Function

    Friend Sub PasteFilterWorksheet(wbk As IWorkbook)
        ' Each Paste...Worksheet method adds its sheet only when the current user holds the
        ' matching permission; otherwise the workbook is left unchanged.
        If CurrentUser.HasUserPermission(PMUserPermission.SeeFilters) Then
            XLRoutines.PasteViewToWorksheet(wbk, PMDescriptor.ViewModeE.FILTERdefinition, "Filtre")
        End If
    End Sub

    Friend Sub PasteBalanceWorksheet(wbk As IWorkbook)
        If CurrentUser.HasUserPermission(PMUserPermission.SeeBalance) Then
            ' When balance is not the current view, PasteProjectBalanceData is first run on the
            ' main grid's data source; in balance view that step is skipped.
            If PMDesc.ViewMode <> PMDescriptor.ViewModeE.BALANCE Then
                PMDesc.PasteProjectBalanceData(Outl.dgMain.DataSource, Nothing)
            End If
            ' The balance totals sum the template's Balance_Data sheet: its values go into the
            ' report first, so that the copied formulas find the sheet they sum.
            Dim data As IRange = cfgWBook.Worksheets("Balance_Data").UsedRange
            ' The target sheet is created when missing, and the values go to the same address they
            ' occupy in the template, so cell references line up.
            If wbk.Worksheets("Balance_Data") Is Nothing Then wbk.Worksheets.Add().Name = "Balance_Data"
            data.Copy(wbk.Worksheets("Balance_Data").Range(data.Address), PasteType.Values, PasteOperation.None, False, False)
            XLRoutines.PasteViewToWorksheet(wbk, PMDescriptor.ViewModeE.BALANCE, "Balance")
        End If
    End Sub

    Friend Sub PasteProjectsWorksheet(wbk As IWorkbook)
        If CurrentUser.HasUserPermission(PMUserPermission.SeeProjects) Then
            XLRoutines.PasteViewToWorksheet(wbk, PMDescriptor.ViewModeE.PROJECTS, "Project")
        End If
    End Sub

    Friend Function GetPMSetting(cmd As DbCommand, name As String, defValue As Object, Optional getValue As Boolean = True) As Object
        Dim os = defValue
        ' The name is matched with LIKE, so % or _ in it act as wildcards, and only the first row
        ' returned is read.
        cmd.CommandText = String.Format("SELECT * FROM settings WHERE variablename LIKE {0}", SQLString(name))
        Using result = cmd.ExecuteReader
            If result.Read Then
                ' getValue picks the variablevalue column, otherwise variabletext; without a
                ' matching row defValue is returned unchanged.
                os = result.GetValue(result.GetOrdinal(If(getValue, "variablevalue", "variabletext")))
            End If
        End Using
        Return os
    End Function

    Public Function CheckNumberOfLicenses(ByVal checkForAddition As Boolean, ByRef custName As String) As Boolean

        Try
            ' default values
            Dim maxusers As Integer = 1
            ' PMCODE has a special format, it is a string composed of:
            ' CustomerName|NbLicenses|SimultaneousUsers
            ' then it is encrypted using the decryptString function in Crypto2
            Dim current = 0
            ' The trial customer name and a limit of one user remain in effect when the licensing
            ' database holds no usable code.
            custName = "*** PM TRIAL - NON REGISTERED VERSION ***"
            Dim data As String
            Using acnn As ConnectionManager = LicensingConMgr()
                acnn.OpenConnection()
                ' The licensing connection is opened and disposed just for this one read.
                data = acnn.GetScalarValue(String.Format("SELECT variabletext FROM settings WHERE variablename = {0}", SQLString("PMCODE")), Nothing)
            End Using
            If Not String.IsNullOrEmpty(data) Then
                Dim splitData() As String = Split(Crypto2.decryptString(data), "|")
                ' A decrypted code with fewer than three parts is ignored and the defaults stay; a
                ' non-numeric count or non-Boolean flag throws and ends in the Catch, which
                ' returns False.
                If splitData.Length >= 3 Then
                    custName = splitData(0)
                    maxusers = CInt(splitData(1))
                    settings.LicenseUsersSim = CBool(splitData(2))
                End If
            End If
            ' With simultaneous licensing, only users whose last_batch is at most 2 minutes old
            ' are counted, using the provider's date-difference and current-date functions;
            ' otherwise every row in users counts.
            current = MasterConMgr.GetScalarValue(If(settings.LicenseUsersSim, String.Format("SELECT COUNT(*) FROM users WHERE {0}(minute,last_batch,{1}) <= 2", MasterConMgr.GetDateDiffFncName, MasterConMgr.GetDateFncName), "SELECT COUNT(*) FROM users"), Nothing)
            ' cas particulier de l'admin lors de l'ajout de réutilisateur et qu'il n'y a pas de de licence disponible.(il doit pouvoir se connecter)
            Dim result As Boolean = (If(CurrentUser.IsAdmin AndAlso Not checkForAddition, True, current < maxusers))
            If Not result Then
                MessageBox.Show(If(settings.LicenseUsersSim, String.Format(My.Resources.MsgBoxNoFreeSimLicenseAvailable, maxusers), String.Format(My.Resources.MsgBoxNoFreeLicenseAvailable, maxusers)), "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            Return result
        Catch ex As Exception
            Utility.HandleGeneralError(ex, False, "")
            MsgBox(My.Resources.INFO155 + vbNewLine + vbNewLine & ex.Message, MsgBoxStyle.Critical, My.Resources.LicenceInvalide)
            Return False
        End Try
    End Function
#Region "Estimate"

    Public Sub CreateEstimate(projectID As Guid, importContentFrom As String)
        ' a project can be linked directly to a new estimate only if the template exists OR if the content is in importContentFrom
        If File.Exists(PMDesc.BridgeFullPathToTemplate) OrElse Not String.IsNullOrEmpty(importContentFrom) Then
            ' only verifies the name
            If Directory.Exists(PMDesc.BridgePathToEstimate) AndAlso Not String.IsNullOrEmpty(PMDesc.BridgeFileNameOfEstimate) Then
                Dim estFullPath = Path.Combine(PMDesc.BridgePathToEstimate, PMDesc.BridgeFileNameOfEstimate)
                ' An existing estimate is replaced only after the user confirms; its attributes
                ' are reset to Normal first so that File.Copy can overwrite a read-only file.
                If File.Exists(estFullPath) Then
                    If MessageBox.Show(String.Format(My.Resources.MsgBox_BridgeEstimateExists_Overwrite, estFullPath), "ProMo+", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                        Exit Sub
                    Else
                        IO.File.SetAttributes(estFullPath, IO.FileAttributes.Normal)
                    End If
                End If
                ' When the template file is missing, nothing is copied here and importContentFrom
                ' is passed on to LinkToEstimate.
                If File.Exists(PMDesc.BridgeFullPathToTemplate) Then IO.File.Copy(PMDesc.BridgeFullPathToTemplate, estFullPath, True)

                ' the file is linked directly to the project guid
                LorsaTro.ManagementBridge.MgmtUtility.LinkToEstimate(1, PMapp.PMappName, projectID, estFullPath, "", PMDesc.BridgeFullPathToTemplate, PMDesc.BridgePathToEstimate, PMDesc.BridgeFileNameOfEstimate, importContentFrom)
                ' Returning here skips the management-server call below, which runs only when
                ' there is neither template nor import source, or when the target folder is
                ' missing or the file name is empty.
                Exit Sub
            End If
        End If

        ' base name is the name of the PM app
        ' should sujbect the estimate to the app and the project guid
        ' we need to ask the management server for an estimate path and filename for the application and the projects guid
        LorsaTro.ManagementBridge.MgmtUtility.CreateEstimate(1, PMapp.PMappName, projectID, PMDesc.BridgeFullPathToTemplate, PMDesc.BridgePathToEstimate, PMDesc.BridgeFileNameOfEstimate, importContentFrom, PMDesc.BridgeAutoCreateFolder)
    End Sub

    Public Sub LinkToEstimate(id As Long, projectGuid As Guid, estimateFullPath As String, oldEstimate As String)
        ' should sujbect the estimate to the app and the project guid
        LorsaTro.ManagementBridge.MgmtUtility.LinkToEstimate(1, PMapp.PMappName, projectGuid, estimateFullPath, oldEstimate, PMDesc.BridgeFullPathToTemplate, PMDesc.BridgePathToEstimate, PMDesc.BridgeFileNameOfEstimate, "")
    End Sub
    Public Sub OpenEstimate(estFullPath As String)
        ' A missing or empty path shows a message with that path instead of opening anything.
        If Not String.IsNullOrEmpty(estFullPath) AndAlso File.Exists(estFullPath) Then
            LorsaTro.ManagementBridge.MgmtUtility.OpenEstimate(estFullPath)
            Exit Sub
        End If
        MessageBox.Show(String.Format(My.Resources.MsgBoxProjectEstimateNotAvailable, estFullPath))
    End Sub

    Public Function GetProjectEstimate(projectID As Long) As String
        ' Negative IDs skip the query and return an empty string.
        If projectID > -1 Then
            Return MasterConMgr.GetScalarValue(String.Format(GetProjectEstimateQuery(MasterConMgr.Provider), projectID), Nothing)
        End If
        Return ""
    End Function

    Private Function GetProjectEstimateQuery(provider As EProvider) As String
        ' SQL Server uses TOP 1, other providers LIMIT 1; {0} is filled with the numeric project
        ' ID, and only active projects are searched.
        Return If(provider = EProvider.MSSQLServer, "SELECT TOP 1 lastqdvpath FROM projects WHERE id = {0} and isactive=1", "SELECT lastqdvpath FROM projects WHERE id = {0} and isactive=1 LIMIT 1")
    End Function

#End Region

    Public Sub CommandAddParameter(cmd As System.Data.Common.DbCommand, key As String, value As Object)
        ' Every "?" in the command text is replaced by the provider's parameter prefix, so with
        ' prefix "@" the text "WHERE id = ?id" becomes "WHERE id = @id" and the key "?id" becomes
        ' "@id"; the whole text is rewritten on each call, so any literal "?" in the SQL changes
        ' too.
        cmd.CommandText = cmd.CommandText.Replace("?", MasterConMgr.ParameterPrefix)
        Dim k = MasterConMgr.ParameterPrefix & key.Replace("?", "")
        ' An enum goes as its number, as the SQL Server client sends it.
        If TypeOf value Is [Enum] Then value = Convert.ToInt32(value)
        ' Calling again with the same key updates the existing parameter's value instead of adding
        ' a duplicate.
        If Not cmd.Parameters.Contains(k) Then
            Dim param As DbParameter = cmd.CreateParameter
            param.ParameterName = k
            param.Value = value
            cmd.Parameters.Add(param)
        Else
            cmd.Parameters(k).Value = value
        End If
    End Sub

    Public Function SQLString(str As String) As String
        Return LorsaTro.Data.DataUtility.SQLString(str)
    End Function
    Public Function SQLString(num As Integer) As String
        Return LorsaTro.Data.DataUtility.SQLString(num)
    End Function

    ''' <summary>
    ''' CurrentUser and UserSettings read through PMapp on each access, so PMapp must be assigned
    ''' before either is used.
    ''' </summary>
    Public ReadOnly Property CurrentUser As PMUser
        Get
            Return PMapp.CurrentUser
        End Get
    End Property

    Public ReadOnly Property UserSettings As PMUserSettings
        Get
            Return PMapp.UserSettings
        End Get
    End Property

    Public Sub InitializeGridFormat(grid As DataGrid, gridName As String)

        ' Each visual setting is read from a defined name formed from gridName plus a suffix, e.g.
        ' "MainFontSize" for gridName "Main", and falls back to the given default when the name is
        ' missing.
        grid.Font = New System.Drawing.Font(CStr(ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(cfgWBook, gridName & "FontName", "Microsoft Sans Serif")), CSng(ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(cfgWBook, gridName & "FontSize", CDbl(8.25))))
        grid.BackgroundColor = System.Drawing.Color.FromName(CStr(ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(cfgWBook, gridName & "BackgroundColor", "AppWorkspace")))

        With grid
            ' A new table style is added on every call, and the settings below always go to the
            ' style at index 0.
            .TableStyles.Add(New DataGridTableStyle)
            .ReadOnly = True

            'Add table style such as list to connect correclty the data
            With .TableStyles(0)
                .BackColor = System.Drawing.Color.FromName(CStr(ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(cfgWBook, gridName & "BackColor", "Window")))
                .ForeColor = System.Drawing.Color.FromName(CStr(ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(cfgWBook, gridName & "ForeColor", "WindowText")))
                .GridLineColor = System.Drawing.Color.FromName(CStr(ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(cfgWBook, gridName & "LineColor", "Control")))
                .HeaderBackColor = System.Drawing.Color.FromName(CStr(ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(cfgWBook, gridName & "HeaderBackColor", "Control")))
                .HeaderForeColor = System.Drawing.Color.FromName(CStr(ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(cfgWBook, gridName & "HeaderForeColor", "ControlText")))
                .SelectionBackColor = System.Drawing.Color.FromName(CStr(ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(cfgWBook, gridName & "SelectionBackColor", "ActiveCaption")))
                .SelectionForeColor = System.Drawing.Color.FromName(CStr(ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(cfgWBook, gridName & "SelectionForeColor", "ActiveCaptionText")))
                .AlternatingBackColor = System.Drawing.Color.FromName(CStr(ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(cfgWBook, gridName & "AlternatingBackColor", "Khaki")))
                .ColumnHeadersVisible = True
                .ReadOnly = True
                .PreferredColumnWidth = 200
                .HeaderFont = New System.Drawing.Font(CStr(ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(cfgWBook, gridName & "HeaderFontName", "Microsoft Sans Serif")), CSng(ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(cfgWBook, gridName & "HeaderFontSize", CDbl(9.75))), System.Drawing.FontStyle.Bold)
                .RowHeadersVisible = True
                .AllowSorting = True
            End With
        End With
    End Sub

    ''' <summary>
    ''' Distinguish between styles to paste and the other style columns
    ''' Set the colors values to the dg.Appearence Properties
    ''' </summary>
    ''' <param name="grid"></param>
    ''' <param name="gridName"></param>
    ''' <remarks></remarks>
    Public Sub InitializeGridFormat(grid As GridView, gridName As String)
        ' BeginUpdate and EndUpdate bracket the changes so the view repaints once at the end.
        grid.BeginUpdate
        With grid.Appearance
            With .Row
                .Font = New System.Drawing.Font(CStr(
                          ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(cfgWBook, gridName & "FontName",
                                                 "Microsoft Sans Serif")),
                              CSng(ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(cfgWBook, gridName & "FontSize", CDbl(8.25))))
                .Options.UseFont = True
            End With
            With .Empty
                .BackColor =
                    Drawing.Color.FromName(CStr(
                           ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(cfgWBook, gridName & "BackgroundColor",
                                                  "AppWorkspace")))
                .Options.UseBackColor = True
            End With
            ' Odd and even row colors are applied only when PMhighlighting is empty.
            If PMDesc.PMhighlighting.Count = 0 Then
                With .OddRow
                    .BackColor =
                        Drawing.Color.FromName(CStr(
                                ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(cfgWBook, gridName & "BackColor",
                                                       "Window")))
                    .Options.UseBackColor = True
                    .ForeColor =
                        Drawing.Color.FromName(CStr(
                                ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(cfgWBook, gridName & "ForeColor",
                                                       "WindowText")))

                    .Options.UseForeColor = True
                End With

                With .EvenRow
                    .BackColor =
                        Drawing.Color.FromName(CStr(
                                ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(cfgWBook, gridName & "AlternatingBackColor",
                                                       "Khaki")))
                    .Options.UseBackColor = True
                End With
            End If

            With .HorzLine
                .BackColor =
                    Drawing.Color.FromName(CStr(
                            ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(cfgWBook, gridName & "LineColor",
                                                   "Control")))
                .Options.UseBackColor = True
            End With
            With .HeaderPanel
                .BackColor =
                    Drawing.Color.FromName(CStr(
                            ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(cfgWBook, gridName & "HeaderBackColor",
                                                   "Control")))
                .Options.UseBackColor = True
                .ForeColor =
                    Drawing.Color.FromName(CStr(
                            ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(cfgWBook, gridName & "HeaderForeColor",
                                                   "ControlText")))

                .Options.UseForeColor = True
            End With
            With .FocusedRow
                .BackColor =
                    Drawing.Color.FromName(CStr(
                            ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(cfgWBook, gridName & "SelectionBackColor",
                                                   "ActiveCaption")))
                .Options.UseBackColor = True
                .ForeColor =
                    Drawing.Color.FromName(CStr(
                            ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(cfgWBook, gridName & "SelectionForeColor",
                                                   "ActiveCaptionText")))

                .Options.UseForeColor = True
            End With
            With .HeaderPanel
                .Font = New System.Drawing.Font(CStr(
                          ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(cfgWBook, gridName & "HeaderFontName",
                                                 "Microsoft Sans Serif")),
                              CSng(ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(cfgWBook, gridName & "HeaderFontSize", 9.75)), System.Drawing.FontStyle.Bold)
                .Options.UseFont = True
            End With
        End With
        With grid
            ' Cell selection, manual column widths and read-only cells are fixed regardless of the
            ' workbook; header captions may contain HTML markup and wrap onto several lines.
            .OptionsSelection.MultiSelectMode = GridMultiSelectMode.CellSelect
            .OptionsView.ColumnAutoWidth = False
            .OptionsBehavior.ReadOnly = True
            .OptionsView.AllowHtmlDrawHeaders = True
            .Appearance.HeaderPanel.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap
        End With
        grid.EndUpdate

    End Sub


    Friend Sub InitializeProjectGrid(dgMain As GridView, ArrayQUO As List(Of PM.MainModule.FieldDescriptor), useCustomCellFormat As Boolean)
        Using New LorsaTro.Common.TimeReport("InitializeProjectGrid", logger)
            Try
                ' All columns are hidden first, so any grid column without a matching descriptor
                ' stays hidden.
                dgMain.BeginUpdate()
                Dim itm As GridColumn
                For Each it As GridColumn In dgMain.Columns
                    it.Visible = False
                Next

                Dim iCol As Integer = 0
                ' Descriptors are sorted by Position, but visible columns get consecutive indexes
                ' from iCol: positions -1, 3 and 7 give VisibleIndex -1, 0 and 1, so gaps in
                ' stored positions close up.
                For Each fld As FieldDescriptor In ArrayQUO.OrderBy(Function(f) f.Position)
                    If Not String.IsNullOrEmpty(fld.Name) Then

                        Try
                            ' A descriptor whose name has no grid column, or whose setup throws,
                            ' is skipped without any message.
                            Dim col = dgMain.Columns.Item(fld.Name)
                            If col IsNot Nothing Then
                                itm = col
                                itm.Caption = fld.ShownName
                                itm.Width = fld.Width
                                itm.VisibleIndex = If(fld.Hidden, -1, iCol)
                                ' set specific column settings
                                If fld.IsHyperlink Then
                                    itm.AppearanceCell.ForeColor = Color.Blue
                                End If
                                itm.AppearanceCell.TextOptions.HAlignment = CHorAlignToGridColumnAligh(fld.Alignment)
                                itm.AppearanceHeader.TextOptions.HAlignment = itm.AppearanceCell.TextOptions.HAlignment
                                If Not String.IsNullOrEmpty(fld.Format) Then
                                    ' A Format string is applied as a date format for DateTime
                                    ' columns and as a numeric format for all others.
                                    If (col.ColumnType = GetType(DateTime)) Then
                                        itm.DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime
                                        itm.DisplayFormat.FormatString = fld.Format
                                    Else
                                        itm.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric
                                        itm.DisplayFormat.FormatString = fld.Format
                                    End If
                                End If


                                If Not fld.Hidden Then
                                    iCol = iCol + 1
                                End If
                            End If

                        Catch ex As Exception
                        End Try

                    End If
                Next
            Finally
                dgMain.EndUpdate()
            End Try
        End Using ' TimeReport
    End Sub

    Private Function CHorAlignToGridColumnAligh(Alignment As HorizontalAlignment) As HorzAlignment
        ' Maps WinForms alignments to DevExpress ones: Left to Near, Right to Far, Center to
        ' Center.
        Select Case Alignment
            Case HorizontalAlignment.Center
                Return HorzAlignment.Center
            Case HorizontalAlignment.Left
                Return HorzAlignment.Near
            Case HorizontalAlignment.Right
                Return HorzAlignment.Far
        End Select
    End Function

    Private Sub hideSplashScreen()
        Try
            ' The splash screen is My.Forms.About, shown by the start; a failure here is ignored.
            My.Forms.About.CloseMe()
        Catch
            ' if we cannot close the splashscreen, do not matter
        End Try
    End Sub

    ''' <summary>
    ''' Provides the master ConnectionManager
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property MasterConMgr As ConnectionManager
        Get
            ' Delegates to PMGlobal, which holds the master connection manager used by
            ' ConnectionOpen, ConnectionClose and the query helpers in this module.
            Return PMGlobal.MasterConMgr
        End Get
    End Property

End Module
