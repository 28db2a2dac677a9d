' Lists the application profiles found by PMApplication in a form, and lets the user start, add,
' edit, rename or delete them and manage their template, SQL file, logs and database. Shared
' settings (last profile and the auto-start flag) are read from PMAppsSettings.xml in the
' constructor, may be overridden by deployment enforcement files beside the executable, and are
' written back when the form closes. The constructor fills the list before anything reads the
' selection, and PMapps_Load then uses AutoStartPMappName to start a profile and close at once. In
' select-only mode, starting a profile only sets DialogResult to OK and leaves the launch to the
' caller.
Imports ProMoPlus.Common
Imports System.IO
Imports System.Xml.Linq
Imports Microsoft.Win32
Imports LorsaTro.Common
Imports Microsoft.VisualBasic.ApplicationServices
Imports LorsaTro.Data

Public Class PMapps
    ''' <summary>
    ''' Gates AutoStartPMappName: when False, the form never starts a profile on load.
    ''' </summary>
    Private _allowAutoStart As Boolean
    ''' <summary>
    ''' Besides setting the Delete button's visibility, this flag decides whether setEditButtons
    ''' changes button enabled states at all.
    ''' </summary>
    Private _allowDelete As Boolean
    ''' <summary>
    ''' When True, StartPMapp only sets DialogResult to OK instead of launching the profile.
    ''' </summary>
    Private _selectOnly As Boolean
    ''' <summary>
    ''' Shared settings for the form: loaded in the constructor, changed by the deployment override
    ''' and by editPMapp, read by LoadPMapps and AutoStartPMappName, and saved in PMapps_FormClosed.
    ''' </summary>
    Private myPMSettings As PMAppsSettings

    Public Sub New(ByVal allowAutoStart As Boolean, ByVal allowEdit As Boolean, ByVal allowDelete As Boolean)
        ' The culture is set before InitializeComponent, so the localized resources the designer
        ' code loads follow the configured language; a culture name that fails to load is passed
        ' to the error handler and the form keeps the current culture.
        Dim overallPMAdminLanguage As String = ""
        Try
            overallPMAdminLanguage = My.Settings.PMAdminLanguage
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(overallPMAdminLanguage)
            System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(overallPMAdminLanguage)
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, False, "")
        End Try

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        Try
            Me.Text = String.Format("ProMo+ Administration {0}", PMApplication.VersionComplete)
            _allowAutoStart = allowAutoStart
            _allowDelete = allowDelete
            'READ OVERALL APPLICATION SETTINGS
            myPMSettings = PMAppsSettingsLoader.Deserialize(PMApplication.GetRootApplicationDataDir() & "\PMAppsSettings.xml")

            ' The deployment override applies only when clickoncetargets.dat exists and its first
            ' line names this startup folder.
            If File.Exists(Application.StartupPath & "\clickoncetargets.dat") Then
                Dim isValidStartingFolder As Boolean = True
                Dim deploymentLocFile As StreamReader = Nothing
                Dim deploymentLoc As String = ""
                Dim deploymentLocReadError As Boolean = False
                Try
                    deploymentLocFile = New StreamReader(Application.StartupPath & "\clickoncetargets.dat")
                    deploymentLoc = deploymentLocFile.ReadLine()

                Catch ex As Exception
                    ' A read failure is only recorded here; it marks the folder as not valid below
                    ' instead of ending construction.
                    deploymentLocReadError = True
                Finally
                    If Not IsNothing(deploymentLocFile) Then
                        deploymentLocFile.Close()
                    End If
                End Try

                ' ReadLine returns Nothing for an empty file, so an empty file, a read error, or a
                ' path that differs from the startup path (compared case-insensitively) all skip
                ' the override.
                If deploymentLocReadError OrElse deploymentLoc Is Nothing OrElse deploymentLoc.ToLower <> Application.StartupPath.ToLower Then
                    isValidStartingFolder = False
                End If

                If isValidStartingFolder Then
                    'Ok, let's check the main setting option of eventual ClickOnce Enforcing
                    Dim canReadOverallInstallationFromReg As Boolean = False
                    Dim canReadInstallationFromReg As Boolean = False
                    Dim clickOnceEnforcingData As LorsaTro.Common.mdlClickOnceStuff.ServerSettings = LorsaTro.Common.mdlClickOnceStuff.DeserializeClickOnceEnforcing
                    ' Each checked item is matched against two marker strings: one allows the last
                    ' profile name to be taken from the enforcement file, the other allows the
                    ' auto-start flag. ElseIf means an item that contains both markers only sets
                    ' the first permission.
                    If Not IsNothing(clickOnceEnforcingData) AndAlso clickOnceEnforcingData.EnableClickOnce Then
                        Const LastPMappName As String = "~LastPMappName{#}[CHECKED]"
                        Const AutoStartPMappNextTime As String = "~AutoStartPMappNextTime{#}[CHECKED]"
                        For Each myCheckedItem As String In clickOnceEnforcingData.CheckedXMLItems
                            If myCheckedItem.ToLower.Contains(LastPMappName.ToLower) Then
                                canReadOverallInstallationFromReg = True
                            ElseIf myCheckedItem.ToLower.Contains(AutoStartPMappNextTime.ToLower) Then
                                canReadInstallationFromReg = True
                            End If

                        Next

                        ' Both marker files must exist; the values then come from
                        ' enforcePMAppsSettings.dat and replace only the permitted fields of
                        ' myPMSettings, so everything else keeps the per-user value.
                        If File.Exists(Application.StartupPath & "\enforcexmlsettings.dat") AndAlso File.Exists(Application.StartupPath & "\enforcePMAppsSettings.dat") Then
                            Dim overallPMAppsSettingsClickOnceevFile As PMAppsSettings = PMAppsSettingsLoader.Deserialize(Application.StartupPath & "\enforcePMAppsSettings.dat")
                            If canReadOverallInstallationFromReg Then
                                myPMSettings.LastPMappName = overallPMAppsSettingsClickOnceevFile.LastPMappName
                            End If
                            If canReadInstallationFromReg Then
                                myPMSettings.AutoStartPMappNextTime = overallPMAppsSettingsClickOnceevFile.AutoStartPMappNextTime
                            End If
                        End If
                    End If
                End If
            End If

            ' Filling the list here matters: AutoStartPMappName and the selection restore both
            ' read lstPMapps and myPMSettings.LastPMappName.
            LoadPMapps()
            chkAutoStart.Checked = myPMSettings.AutoStartPMappNextTime

            btnAdd.Visible = allowEdit
            btnEdit.Visible = allowEdit
            btnRename.Visible = allowEdit
            btnDelete.Visible = allowDelete
            btnSelectPMTemplate.Visible = allowEdit
            btnCreateSQLFile.Visible = allowEdit
            btnOpenPMProfile.Visible = allowEdit
            btnValidate.Visible = allowEdit
            ' Without edit rights, the form shrinks to the Close button's right edge plus 35
            ' pixels and the list moves to the Start button's column.
            If Not allowEdit Then
                'If no button is visible, set position of listbox
                Dim lstPMAppsOldAnchorStyle As System.Windows.Forms.AnchorStyles = lstPMapps.Anchor
                ' The anchor is cleared while the form is resized and restored afterwards, so the
                ' resize does not stretch or shift the list before it is moved.
                lstPMapps.Anchor = System.Windows.Forms.AnchorStyles.None
                Me.MinimumSize = New System.Drawing.Size(Me.btnClose.Right + 35, Me.Height)
                Me.Size = New System.Drawing.Size(Me.btnClose.Right + 35, Me.Height)
                lstPMapps.Left = btnStart.Left
                lstPMapps.Anchor = lstPMAppsOldAnchorStyle
            End If
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' With selectOnly, the dialog starts no program: Start (or the auto-start) closes it with OK
    ''' and the caller opens SelectedPMappName (AutoStartPMappName before showing it) itself.
    ''' </summary>
    Public Sub New(ByVal allowAutoStart As Boolean, ByVal allowEdit As Boolean, ByVal allowDelete As Boolean, ByVal selectOnly As Boolean)
        Me.New(allowAutoStart, allowEdit, allowDelete)
        _selectOnly = selectOnly
    End Sub

    ''' <summary>
    ''' The profile to start without showing the dialog, or "": see PMapps_Load.
    ''' </summary>
    Public ReadOnly Property AutoStartPMappName As String
        Get
            ' The last profile wins when auto-start is on and that name is still in the list;
            ' otherwise a single profile is used, because LoadPMapps has already selected index 0.
            ' For example, with auto-start off and the list holding only "A", this returns "A";
            ' with two profiles and auto-start off, it returns "".
            If _allowAutoStart Then
                If myPMSettings.AutoStartPMappNextTime AndAlso lstPMapps.Items.Contains(myPMSettings.LastPMappName) Then
                    Return myPMSettings.LastPMappName
                ElseIf lstPMapps.Items.Count = 1 Then
                    Return SelectedPMappName
                End If
            End If
            Return ""
        End Get
    End Property

    'Default constructor is used in case of a new PMapp creation
    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        Dim cfg As New PMConfig
        Dim cfg2 As New PMConfig
        Dim PMappName As String = ""
        Try
            editPMapp(PMappName, cfg, cfg2, True, False)
            If Not String.IsNullOrEmpty(PMappName) Then
                MessageBox.Show(String.Format(My.Resources.MsgBox_PMApplicationCreated, PMappName, vbCrLf), My.Resources.MsgBox_PMApplicationCreated_Title, MessageBoxButtons.OK, MessageBoxIcon.Information)

                ' After creation the user is offered, in order, choosing a template and generating
                ' the SQL file; each step asks its own Yes/No question and can be declined.
                Me.Cursor = Cursors.WaitCursor
                selectPMTemplate(PMappName)
                createSQLFile(PMappName)
            End If
        Catch ex As PMValidationException
            MessageBox.Show(ex.Message)
        Catch ex As PMInvalidTemplateException
            MessageBox.Show(String.Format(My.Resources.MsgBoxInvalidPMTemplateExcelFile, ex.InvalidTemplateName), "ProMo+")
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, True, "")
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        Dim PMApp As PMApplication
        Try
            PMApp = New PMApplication(SelectedPMappName)
            With PMApp
                ' The existing configs are edited in place. "Use my settings" starts checked when
                ' the profile's connection config is not the default.
                editPMapp(.PMappName, PMApp.UserSettings.ConnectionConfig, PMApp.UserSettings.LicensingConfig, False, Not PMApp.UserSettings.ConnectionConfig_IsDefault)
            End With
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' appName is ByRef so the name entered in the dialog reaches the caller. Nothing changes when
    ''' the dialog is not confirmed with OK.
    ''' </summary>
    Private Sub editPMapp(ByRef appName As String, connectionConfig As PMConfig, licensingConfig As PMConfig, isNew As Boolean, useMySettings As Boolean)
        Dim myConnect As New SyviTia.Apps.Connect(appName, connectionConfig, licensingConfig, isNew, useMySettings)
        If myConnect.ShowDialog = Windows.Forms.DialogResult.OK Then
            appName = myConnect.PMappName
            PMApplication.CreatePMApp(appName)
            Dim PMApp As New PMApplication(appName)
            Dim myuserSettings As PMUserSettings = PMApp.UserSettings

            'IsDefault is the opposite of UseMySettings
            myuserSettings.ConnectionConfig_IsDefault = Not myConnect.UseMySettings
            ' The config objects passed in were edited by the dialog and are now stored on the
            ' profile's user settings before saving.
            myuserSettings.ConnectionConfig = connectionConfig
            myuserSettings.LicensingConfig = licensingConfig

            Dim newUserTemplateFileName As String = PMApp.UserTemplateFileName
            If myuserSettings.ConnectionConfig_IsDefault Then
                ' A profile that uses the default connection can only rely on a template file
                ' already present, so the user is warned when neither the template .dat file nor
                ' the user template exists. Saving still continues.
                If Not File.Exists(PMApp.TemplateDatFileName) AndAlso Not File.Exists(newUserTemplateFileName) Then
                    MessageBox.Show("The Template is not available for your PM application. In order to download published PM Customization, set the option 'Use my settings' in Connection settings window (button Edit) and write connection settings for your PM server or ask your PM Administrator to provide you the Template with saved credentials to connect to your PM server.", "PM Template not exists", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End If
            End If
            myuserSettings = Nothing
            PMApp.SaveUserSettings()

            ' Recording the name first makes LoadPMapps reselect the profile that was just created
            ' or edited.
            myPMSettings.LastPMappName = appName
            LoadPMapps()
        End If
    End Sub

    Private Sub btnStart_Click(sender As Object, e As EventArgs) Handles btnStart.Click
        Try
            If Not String.IsNullOrEmpty(SelectedPMappName) Then
                ' The profile is resolved through PMApplication and started by the name it
                ' reports. Closing afterwards runs PMapps_FormClosed, which stores this selection
                ' for the next launch.
                Dim PMApp As New PMApplication(SelectedPMappName)
                StartPMapp(PMApp.PMappName)
                Me.Close()
            End If
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' In select-only mode nothing is launched; setting DialogResult to OK tells the caller which
    ''' result to act on through SelectedPMappName.
    ''' </summary>
    Public Sub StartPMapp(ByVal appName As String)
        Try
            If _selectOnly Then
                Me.DialogResult = DialogResult.OK
                Return
            End If
            Me.Cursor = Cursors.WaitCursor
            PMApplication.StartPMapp(appName, "")
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, True, "")
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub


    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub


    Private Sub LoadPMapps()
        Try
            With lstPMapps
                ' BeginUpdate and EndUpdate hold off repainting while the list is rebuilt.
                ' EndUpdate sits in Finally so drawing resumes even if reading the profile list
                ' throws; that exception is not caught here and goes to the caller.
                .BeginUpdate()
                .Items.Clear()
                For Each s In PMApplication.GetPMApplicationList
                    .Items.Add(s)
                Next
            End With
        Finally
            lstPMapps.EndUpdate()
        End Try

        ' The last used profile is reselected if it still exists, otherwise the first entry; an
        ' empty list leaves no selection, and setEditButtons then disables the selection-dependent
        ' buttons.
        If lstPMapps.Items.Contains(myPMSettings.LastPMappName) Then
            lstPMapps.SelectedItem = myPMSettings.LastPMappName
        ElseIf lstPMapps.Items.Count > 0 Then
            lstPMapps.SelectedIndex = 0
        End If

        setEditButtons()
    End Sub

    Private Sub lstPMapps_DoubleClick(sender As Object, e As EventArgs) Handles lstPMapps.DoubleClick
        ' Double-clicking runs the same path as the Start button, including closing the form.
        btnStart_Click(Nothing, Nothing)
    End Sub

    Private Sub PMapps_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        'WRITE OVERALL APPLICATION SETTINGS

        Try
            ' Whatever is selected at close becomes LastPMappName, with "" when nothing is
            ' selected, and the checkbox becomes the auto-start flag. This is the only place the
            ' shared settings file is written.
            myPMSettings.LastPMappName = SelectedPMappName()
            myPMSettings.AutoStartPMappNextTime = chkAutoStart.Checked
            PMAppsSettingsLoader.Serialize(myPMSettings, PMApplication.GetRootApplicationDataDir() & "\PMAppsSettings.xml")
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub PMapps_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            'Autostart PMApp
            Dim autoStartName As String = AutoStartPMappName
            If Not String.IsNullOrEmpty(autoStartName) Then
                StartPMapp(autoStartName)
                Me.Close()
            End If
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        Try
            If MessageBox.Show(String.Format(My.Resources.MsgBoxDeletePMapp, SelectedPMappName), My.Resources.MsgBoxDeletePMappCaption, MessageBoxButtons.OKCancel, MessageBoxIcon.Information) = Windows.Forms.DialogResult.OK Then
                ' After a confirmed deletion the list is rebuilt, and the selection falls back to
                ' LastPMappName or the first entry.
                PMApplication.DeletePMapp(SelectedPMappName)
                LoadPMapps()
            End If
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the selected item's text, or "" when nothing is selected; many handlers treat "" as
    ''' "no profile".
    ''' </summary>
    Public Function SelectedPMappName() As String
        If Not (lstPMapps.SelectedItem Is Nothing) Then
            Return lstPMapps.SelectedItem.ToString()
        Else
            Return ""
        End If
    End Function

    Private Sub lstPMapps_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstPMapps.SelectedIndexChanged
        setEditButtons()
    End Sub

    Private Sub btnRename_Click(sender As Object, e As EventArgs) Handles btnRename.Click
        Dim newPMappName As String = ""
        Try
            Dim currentPMappName As String = SelectedPMappName()
            ' InputBox returns "" when cancelled, and the result is trimmed, so a cancelled or
            ' blank entry renames nothing; the same name is also skipped.
            newPMappName = InputBox(String.Format(My.Resources.MsgBoxNewPMappName, SelectedPMappName), My.Resources.MsgBoxNewPMappNameCaption, currentPMappName).Trim()
            If (Not String.IsNullOrEmpty(newPMappName)) AndAlso (currentPMappName <> newPMappName) Then
                PMApplication.RenamePMapp(currentPMappName, newPMappName)
                LoadPMapps()
            End If
        Catch ex As PMApplicationAlreadyExistsException
            MessageBox.Show(String.Format(My.Resources.MsgBoxPMappNameAlreadyExists, newPMappName), "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub setEditButtons()
        ' When deletion is not allowed, the buttons keep their designer enabled state whatever the
        ' selection is.
        If Not _allowDelete Then Return

        ' SelectedIndex is -1 when nothing is selected, which disables every button that needs a
        ' profile.
        Dim PMappSelected As Boolean = (lstPMapps.SelectedIndex > -1)
        btnEdit.Enabled = PMappSelected
        btnRename.Enabled = PMappSelected
        btnDelete.Enabled = PMappSelected
        btnStart.Enabled = PMappSelected
        btnSelectPMTemplate.Enabled = PMappSelected
        btnCreateSQLFile.Enabled = PMappSelected
        btnOpenPMProfile.Enabled = PMappSelected
    End Sub

    Private Sub btnSelectPMTemplate_Click(sender As Object, e As EventArgs) Handles btnSelectPMTemplate.Click
        Try
            selectPMTemplate(SelectedPMappName())
        Catch ex As PMInvalidTemplateException
            MessageBox.Show(String.Format(My.Resources.MsgBoxInvalidPMTemplateExcelFile, ex.InvalidTemplateName), "ProMo+")
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub btnCreateSQLFile_Click(sender As Object, e As EventArgs) Handles btnCreateSQLFile.Click
        Try
            Me.Cursor = Cursors.WaitCursor
            Dim PMappName As String = SelectedPMappName()
            If Not PMappName Is Nothing Then
                createSQLFile(PMappName)
            End If
        Catch ex As PMValidationException
            MessageBox.Show(ex.Message)
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, True, "")
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub btnOpenPMProfile_Click(sender As Object, e As EventArgs) Handles btnOpenPMProfile.Click
        Try
            openProfileFolder(SelectedPMappName())
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub selectPMTemplate(PMappName As String)
        ' An empty name falls back to the current selection; btnAdd passes the new name, and the
        ' button handler passes the selection.
        If String.IsNullOrEmpty(PMappName) Then
            PMappName = SelectedPMappName()
        End If

        If MessageBox.Show(String.Format(My.Resources.MsgBox_AddTemplate, PMappName), My.Resources.SelectTEMPLATE, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then

            Dim myDialog As New OpenFileDialog
            With myDialog
                .Title = My.Resources.SelectTEMPLATE
                .Filter = My.Resources.DialogFilter_TemplateExcelFiles
                .CheckFileExists = True
                If .ShowDialog = DialogResult.OK Then
                    ' The file is checked before the profile is touched. A file that is not a
                    ' valid template raises PMInvalidTemplateException, which the callers report
                    ' with the template's name.
                    PMApplication.CheckIsPMTemplate(.FileName)
                    Dim myPMApp As New PMApplication(PMappName)
                    myPMApp.ChangeTemplate(.FileName)
                    MessageBox.Show(String.Format(My.Resources.MsgBox_PMTemplateSaved, myPMApp.UserTemplateFileName), My.Resources.MsgBox_PMTemplateSaved_Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End With
        End If
    End Sub

    Private Sub createSQLFile(PMappName As String)
        ' Same fallback to the current selection as selectPMTemplate.
        If String.IsNullOrEmpty(PMappName) Then
            PMappName = SelectedPMappName()
        End If

        If Not String.IsNullOrEmpty(PMappName) Then
            If MessageBox.Show(String.Format(My.Resources.MsgBox_CreateSQLFile, PMappName), My.Resources.MsgBox_CreateSQLFile_Title, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                Dim myPMApp As New PMApplication(PMappName)
                Dim sqlFileCreated As Boolean = False
                Try
                    ' The SQL file is built only for profiles with their own connection settings.
                    ' The descriptor is loaded first, and the file is written only if template
                    ' validation passes.
                    If Not myPMApp.UserSettings.ConnectionConfig_IsDefault Then
                        myPMApp.InitializePMDescriptor(False)

                        If CheckNotPassedValidations(myPMApp) Then

                            myPMApp.CreateSQLFile()
                            sqlFileCreated = True
                        End If
                    Else
                        MessageBox.Show("The SQL file for creation of your PM database can be created only with 'Use my settings' option in Connection settings. Go to 'Edit' function to set it.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                Finally
                    ' The profile is closed in Finally, so it is released even when validation or
                    ' file creation throws. The success message and opening the folder follow the
                    ' close.
                    myPMApp.Close()
                End Try
                If sqlFileCreated Then
                    MessageBox.Show(String.Format(My.Resources.MsgBox_SQLFileCreated, PMApplication.GetPMappDirectory(PMappName)), My.Resources.MsgBox_SQLFileCreated_Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    openProfileFolder(PMappName)
                End If
            End If
        End If
    End Sub

    Private Sub openProfileFolder(PMappName As String)
        If String.IsNullOrEmpty(PMappName) Then
            PMappName = SelectedPMappName()
        End If

        ' Process.Start with a directory path opens that folder in the shell.
        System.Diagnostics.Process.Start(PMApplication.GetPMappDirectory(PMappName))
    End Sub

    Private Sub btnValidate_Click(sender As Object, e As EventArgs) Handles btnValidate.Click
        Try
            Me.Cursor = Cursors.WaitCursor
            Dim PMappName As String = SelectedPMappName()
            If Not String.IsNullOrEmpty(PMappName) Then
                ' Any failure during validation is shown as a plain message box rather than
                ' through the general error handler.
                ValidateTemplate(PMappName)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "ProMo+")
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub MNUFileClose_Click(sender As Object, e As EventArgs) Handles MNUFileClose.Click
        Me.Close()
    End Sub

    Private Sub MNURepairTemplate_Click(sender As Object, e As EventArgs) Handles MNURepairTemplate.Click
        Dim PMApp As PMApplication = Nothing
        Try
            Me.Cursor = Cursors.WaitCursor

            Dim PMappName As String = SelectedPMappName()
            If Not String.IsNullOrEmpty(PMappName) Then
                PMApp = New PMApplication(PMappName)
                ' A repair is attempted only when the user template file exists; on success the
                ' profile folder is opened so the user can see the result.
                If File.Exists(PMApp.UserTemplateFileName) Then
                    PMApp.RepairTemplate(Nothing)
                    MessageBox.Show(My.Resources.TemplateRepairSuccessful)
                    System.Diagnostics.Process.Start(PMApplication.GetPMappDirectory(PMappName))
                Else
                    MessageBox.Show("The Excel Template cannot be repaired, because it does not exist.", "Excel Template not exists", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End If

            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message, "ProMo+")
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub MNUOpenLogFiles_Click(sender As Object, e As EventArgs) Handles MNUOpenLogFiles.Click
        Try
            ' The shared internal log in the temp folder and the selected profile's own log are
            ' opened in separate Try blocks, so a failure with one does not prevent the other.
            If (IO.File.Exists(Path.GetTempPath() & "PM_internal_log.txt")) Then
                System.Diagnostics.Process.Start(Path.GetTempPath() & "PM_internal_log.txt")
            End If

        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, True, "")
        End Try

        Try
            Dim PMappName As String = SelectedPMappName()
            If Not String.IsNullOrEmpty(PMappName) Then

                Dim log_PMApp As String
                log_PMApp = PMApplication.GetPMappDirectory(PMappName) & "\PM_log.txt"
                If (File.Exists(log_PMApp)) Then
                    System.Diagnostics.Process.Start(log_PMApp)
                End If
            End If
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub MNUDeleteLogFiles_Click(sender As Object, e As EventArgs) Handles MNUDeleteLogFiles.Click
        Try
            Dim PMappName As String = SelectedPMappName()
            ' Each log is deleted only after its own Yes. The internal temp-folder log is offered
            ' even when no profile is selected.
            If Not String.IsNullOrEmpty(PMappName) Then
                Dim log_PMApp As String
                log_PMApp = PMApplication.GetPMappDirectory(PMappName) & "\PM_log.txt"
                If (File.Exists(log_PMApp)) Then
                    If (MessageBox.Show(String.Format(My.Resources.MsgBoxDeletePMappLogFile, PMappName, log_PMApp), "", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes) Then
                        CommonUtility.SafeDeleteFile(log_PMApp)
                    End If
                End If
            End If

            Dim internal_log As String
            internal_log = Path.GetTempPath() & "PM_internal_log.txt"
            If (File.Exists(internal_log)) Then
                If (MessageBox.Show(String.Format(My.Resources.MsgboxDeleteInternalPMLogFile, internal_log), "", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes) Then
                    CommonUtility.SafeDeleteFile(internal_log)
                End If
            End If

        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub MNUImportUsersFromAD_Click(sender As Object, e As EventArgs) Handles MNUImportUsersFromAD.Click
        Try
            Dim PMappName As String = SelectedPMappName()
            If Not String.IsNullOrEmpty(PMappName) Then

                Dim myDialog As New OpenFileDialog
                With myDialog
                    .Title = "Select Excel file with list of AD logins"
                    .Filter = "Excel files (*.xlsx;*.xls)|*.xlsx;*.xls"
                    .CheckFileExists = True
                    If .ShowDialog = DialogResult.OK Then
                        Me.Cursor = Cursors.WaitCursor
                        Dim myPMApp As New PMApplication(PMappName)
                        ' The chosen spreadsheet is opened after the import. A failure to open it
                        ' gets its own message and does not turn the finished import into an
                        ' error.
                        myPMApp.ImportUsersFromAD(.FileName)
                        MessageBox.Show("Users were imported.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Try
                            System.Diagnostics.Process.Start(.FileName)
                        Catch ex As Exception
                            MessageBox.Show(ex.Message)
                        End Try
                    End If
                End With
            End If

        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, True, "")
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Public Sub SaveConfigToTemplate(PMcfg As PMConfig, templateFileName As String)
        Try
            Dim ProfileTemplateVersion As Nullable(Of Decimal)
            ' The version argument is declared and passed without being assigned. Success is
            ' reported only after the shared save call returns, and any failure goes to the
            ' general error handler instead.
            PMApplication.SaveConfigToTemplate(PMcfg, templateFileName, ProfileTemplateVersion)
            MessageBox.Show("Your connection settings have been successfully saved to your PM Excel Template.", "Connection settings saved", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Function ValidateTemplate(PMappName As String) As Boolean
        ' The template is upgraded before the descriptor is built, so validation runs on the
        ' upgraded template. The profile is closed before the result is returned.
        Dim myPMApp As New PMApplication(PMappName)
        myPMApp.UpgradeTemplate()
        myPMApp.InitializePMDescriptor(False)

        Dim passed As Boolean = CheckNotPassedValidations(myPMApp)

        myPMApp.Close()
        Return passed
    End Function

    Private Function CheckNotPassedValidations(ByVal PMApp As PMApplication) As Boolean
        Dim notPassedValidations As List(Of String) = PMApp.PMDescriptor.ValidateTemplate
        ' Passing means the descriptor's validation list is null or empty. Otherwise a non-modal
        ' dialog lists the failures and False stops callers such as createSQLFile.
        If Not notPassedValidations Is Nothing AndAlso notPassedValidations.Count > 0 Then
            Dim frmValidations As New dlgPMValidations(PMApp.NotPassedValidationsList)
            frmValidations.Show()
            Return False
        Else
            MessageBox.Show(My.Resources.TemplateValidationSuccesful, "ProMo+")
            Return True
        End If
    End Function

    Private Sub MNUUpgradePMDB_Click(sender As Object, e As EventArgs) Handles MNUUpgradePMDB.Click
        Dim sql As String
        Dim PMApp As PMApplication
        Dim myConnMngr As ConnectionManager
        Try
            ' The confirmation defaults to No (Button2), so pressing Enter does not start a
            ' database change.
            If (MessageBox.Show("This upgrade supports only upgrade from ProMo+ database version 3.50 to 3.51. " & _
                                "It will be successful only in case you have valid connection settings configured for your PM application and this login has sufficient permissions to perform this database change." & vbCrLf & _
                                "Do you want to continue?", "ProMo+ database upgrade", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = System.Windows.Forms.DialogResult.Yes) Then
                Me.Cursor = Cursors.WaitCursor
                Dim xn As XNamespace = XNamespace.Get("")
                Dim sqld As XElement = New XElement(xn + "a")
                ' The script can be run again safely: it creates the table only when it is
                ' missing, and it updates the version row when present or inserts it when absent.
                sqld.Add(New XCData( _
                        "IF NOT EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[users_branch_access]') AND type in (N'U'))" & vbLf & _
                        "BEGIN" & vbLf & _
                        vbTab & "PRINT 'Create table users_branch_access'" & vbLf & _
                        vbTab & "CREATE TABLE users_branch_access (" & vbLf & _
                        vbTab & vbTab & "uid int NOT NULL CONSTRAINT FK_users_branch_access_uid FOREIGN KEY REFERENCES users(id)," & vbLf & _
                        vbTab & vbTab & "bid nvarchar(50) NOT NULL," & vbLf & _
                        vbTab & vbTab & "bu_id int null constraint FK_users_branch_access_bu_id foreign key references eucc_bu(id)," & vbLf & _
                        vbTab & vbTab & "PRIMARY KEY (uid,bid)" & vbLf & _
                        vbTab & ")" & vbLf & _
                        "END ELSE" & vbLf & _
                        vbTab & "PRINT 'Table users_branch_access already exists'" & vbLf & vbLf & _
                        "declare @minPMverName varchar(20), @minPMver decimal(3,2)" & vbLf & _
                        "SELECT @minPMverName = 'PROMOPLUS_VERSION', @minPMver = 3.51" & vbLf & vbLf & _
                        "IF EXISTS(SELECT * FROM settings WHERE variablename = @minPMverName) BEGIN" & vbLf & _
                        vbTab & "UPDATE settings SET variablevalue = @minPMver WHERE variablename = @minPMverName" & vbLf & _
                        vbTab & "PRINT 'UPDATE PROMOPLUS_VERSION = ' + convert(varchar(10),@minPMver)" & vbLf & _
                        "END ELSE BEGIN" & vbLf & _
                        vbTab & "INSERT settings (variablename, variablevalue, variabletext) VALUES (@minPMverName, @minPMver, '');" & vbLf & _
                        vbTab & "PRINT 'INSERT PROMOPLUS_VERSION ' + convert(varchar(10),@minPMver)" & vbLf & _
                        "END"))
                ' Wrapping the script in a CDATA element and reading Value returns the same text,
                ' so the script reaches ExecuteNonQuery unchanged.
                sql = sqld.Value

                Dim PMappName As String = SelectedPMappName()
                If Not String.IsNullOrEmpty(PMappName) Then
                    PMApp = New PMApplication(PMappName)
                    myConnMngr = PMApp.CreatePMAppConnection()
                    ' Using disposes the connection manager even when the script fails. The
                    ' failure then goes to the outer Catch, which shows its message and skips the
                    ' success message.
                    Using myConnMngr
                        myConnMngr.OpenConnection()
                        myConnMngr.ExecuteNonQuery(sql)
                    End Using
                    PMApp.Close()
                    MessageBox.Show("The ProMo+ database has been successfully upgraded to version 3.51.", "ProMo+ database updgrade", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

End Class
