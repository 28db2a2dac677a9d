' Sets up the main window, then handles its ribbon and backstage commands. The constructor runs in
' a fixed order: UI culture, controls, connection, upgrade and customization, a template check,
' and then restoring user display settings, language buttons, the detail workbook view, filters
' and quick-search defaults. Any failure during construction ends the process. Once the form is
' shown, a one-shot delay timer fills the update-policy combo and starts update checks. Closing
' offers to save pending edits and then disconnects. The menu handlers share the ListTables
' dictionary and the edit-mode field to open list windows, switch connections, export, refresh and
' open help.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Grid
Imports NLog
Imports ProMoPlus
Imports ProMoPlus.Apps
Imports LorsaTro.Common
Imports LorsaTro.Data

Partial Public Class MainForm
    Inherits Form
    Implements IPMControlValue
    Implements Apps.ISavingProjectClient

    ''' <summary>
    ''' Shared by every instance; the TimeReport blocks pass it in to log how long each startup
    ''' stage takes.
    ''' </summary>
    Private Shared logger As Logger = LogManager.GetCurrentClassLogger()
    Private ArrayQUO As New List(Of MainModule.FieldDescriptor)
    ''' <summary>
    ''' Keyed by ListTableEnum names turned into strings. The indexer throws KeyNotFoundException
    ''' for an absent key. Some handlers set an entry to Nothing after its window returns, so the
    ''' next lookup of that key yields Nothing.
    ''' </summary>
    Private ListTables As New Dictionary(Of String, ListTable)

    ''' <summary>
    ''' Starts in View. MainForm_FormClosing prompts to save only when this is Insert or Update.
    ''' </summary>
    Private _editMode As FormMode = FormMode.View

    Friend CurrentFilter As String = ""

    Private _currentProjectNumber As String = ""

    ''' <summary>
    ''' Used when the configured quick-find condition is missing or cannot be parsed into the enum.
    ''' </summary>
    Private _quickFindDefaultCondition As QuickSearchOperator = QuickSearchOperator.StartsWith


    Private _sourcePID As Integer = -1
    Private _sourceQdvPath As String = ""

    Private _loadedProjectVersions As New List(Of String)

    Private _loadedChildEstimates As New List(Of String)

    Private UpdateWasRequestedInThisSession As Boolean = False
    Private ComboBoxUpdateSelectedItem As Integer = 3
    Private DontFireComboBoxUpdateEvent As Boolean = False

    ''' <summary>
    ''' Every step sits inside one Try. Any exception that escapes is handled as fatal and followed
    ''' by End, so a half-built form is never shown.
    ''' </summary>
    Public Sub New()

        Elegant.Ui.RibbonLicenser.LicenseKey = "YOUR-ELEGANT-UI-LICENSE-KEY"

        Try


            Dim LanguageString As String = ""

            ' A failure reading or applying the language is reported as non-fatal. LanguageString
            ' then stays empty if the read itself threw.
            Try
                LanguageString = UserSettings.Language
                ' Set before InitializeComponent so localized resources load in the chosen
                ' culture.
                Thread.CurrentThread.CurrentUICulture = New CultureInfo(LanguageString)
            Catch ex As Exception
                HandleGeneralError(ex, False, "")
            End Try

            Me.InitializeComponent()

            ' Only en-US and fr-FR map to interface-language buttons. Any other value leaves both
            ' unpressed.
            If LanguageString = "en-US" Then
                ButtonILEnglish.Pressed = True
            ElseIf LanguageString = "fr-FR" Then
                ButtonILFrench.Pressed = True
            End If


            Elegant.Ui.RibbonLicenser.LicenseKey = "YOUR-ELEGANT-UI-LICENSE-KEY"


            _formState = FormState.Loading

            Call Placelogo()

            Call AddCommandHandlers()
            Call InitializeControls()

            ToolBar1.CurrentTabPage = Me.HomeTab
            Me.ToolBar1.CurrentTabPage.Select()
            Me.BackstageView1.CurrentPage = Me.BackstageViewPageInformationsPage

            Dim strBits As String = ""
            ' IntPtr.Size is 8 in a 64-bit process and 4 in a 32-bit one, so this labels the
            ' running bitness.
            If IntPtr.Size = 8 Then strBits = " (64 bits)" Else strBits = " (32 bits)"
            VersionLabel.Text = VersionLabel.Text & PMApplication.VersionCompleteAndBetaMention & strBits

            '-----------------------------------------------------------------------
            ' Chargement des objets de paramétrage
            '-----------------------------------------------------------------------

            If (MainModule.MasterConMgr Is Nothing) Then
                ' Creates the application connection only when no master connection manager exists
                ' yet.
                MainModule.PMapp.CreatePMAppConnection()
            End If

            Using (New TimeReport("Upgrade", logger))
                Try
                    ' The connection must be open before UpgradeAppAndCustomization runs. Only
                    ' DatabaseNotAccessibleException is handled here; any other exception reaches
                    ' the outer Catch and ends the process.
                    MainModule.PMapp.ConMgr.OpenConnection()
                    Me.UpgradeAppAndCustomization(False)
                Catch exceptionErreur As DatabaseNotAccessibleException
                    HandleGeneralError(exceptionErreur, True, "")
                End Try
            End Using

            Using (New TimeReport("New-Main()", logger))

                Dim CurrentTemplate As String = MainModule.PMapp.TemplateFileName
                ' OrElse short-circuits, so MainModule.Main runs only when the template file
                ' exists. The message appears only for a missing template; if Main returns False,
                ' the application exits without a message.
                If ((Not File.Exists(CurrentTemplate)) OrElse Not MainModule.Main()) Then
                    If (Not File.Exists(CurrentTemplate)) Then
                        MessageBox.Show("PM Template not found, exit the application.", "Template missing", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                    ' Application.Exit alone would let the constructor continue, so the End that
                    ' follows terminates the process at once.
                    Application.Exit()
                    End
                End If

            End Using

            Using (New TimeReport("New.Init", logger))


                Me.Text = String.Format(My.Resources.MainFormText, Apps.PMApplication.VersionCompleteAndBetaMention, MainModule.PMapp.GetCompanyPMVersion(), MainModule.PMapp.PMappName)

                ' Pads the list to six splitter distances. An empty list gets six values of 100,
                ' and a list of three gets three more. Any other count is left as it is.
                If UserSettings.SplitterDistanceList.Count = 0 Then
                    UserSettings.SplitterDistanceList.AddRange(New Integer() {100, 100, 100, 100, 100, 100})
                End If

                If UserSettings.SplitterDistanceList.Count = 3 Then
                    UserSettings.SplitterDistanceList.AddRange(New Integer() {100, 100, 100})
                End If


                MNUDisplayTooltips.Pressed = UserSettings.DisplayTooltips
                MNUDisplayOneListOnly.Pressed = UserSettings.DisplayOneListOnly
                mnuCloseListOnSelectData.Pressed = UserSettings.CloseListOnSelectData
                MNUDisplayHasDocument.Pressed = UserSettings.DisplayHasDocument
                MNUDisplayNumberOfDocuments.Pressed = UserSettings.DisplayNumberOfDocuments

                BTNVersionsAllRowsAndColumns.Visible = My.Settings.EnableDisplayAllRowsAndColumns


                ' La langue à afficher
                Dim PMLanguage As String = MainModule.PMapp.UserSettings.PMappLanguage

                ' Clears all eight language toggles and presses the one whose Tag equals
                ' PMappLanguage. If no Tag matches, none stays pressed.
                For Each LanguageButton As Elegant.Ui.ToggleButton In New Elegant.Ui.ToggleButton() {ButtonTLEnglish, ButtonTLFrench, ButtonTLSpanish, ButtonTLDutch, _
                                                        ButtonTLItalien, ButtonTLGerman, ButtonTLPortugese, ButtonTLChinese}
                    LanguageButton.Pressed = False
                    If CStr(LanguageButton.Tag) = PMLanguage Then
                        LanguageButton.Pressed = True
                    End If
                Next

                MainModule.Outl = Me

                '-----------------------------------------------------------------------
                ' On initialise la vue sur la configuration
                '-----------------------------------------------------------------------
                MainModule.PMDesc.InitializePMWorkbookView(ww)
                MainModule.InitializeGridFormat(dgMain, "Grid")

                InitTableButtons()

                LoadFilters()

                ' Reads a color name from a workbook defined name, with DarkGray as the fallback.
                ' Spaces are removed so a name such as "Dark Gray" becomes "DarkGray", which
                ' Color.FromName accepts.
                SplitContTop.Panel2.BackColor = Color.FromName(CStr(ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(MainModule.cfgWBook, "BackgroundColorDetailPanel", "DarkGray")).Replace(" ", ""))
                ' Keeps the workbook view's extra color the same as the panel it is hosted in.
                ww.ExtraColor = SplitContTop.Panel2.BackColor
                SplitContTop.Panel2.Controls.Add(ww)

                btnSetDefFilter.ScreenTip.Text = My.Resources.BUTTON_SET_DEFAULT_FILTER_TOOLTIP
                cmbFilters.ScreenTip.Text = My.Resources.FILTER_LIST

                ' Attached after LoadFilters has run, so selection changes made while filters load
                ' never reach the handler.
                AddHandler cmbFilters.SelectedIndexChanged, AddressOf cmbFilter_SelectedIndexChanged

                ' 3 × 60 × 1000 = 180000 ms, which is three minutes.
                _timerEditing.Interval = 3 * 60 * 1000


                Dim ConditionOperatorEnum As QuickSearchOperator
                ' Case-insensitive parse of the configured condition name, so "startswith" yields
                ' StartsWith. On failure the StartsWith default stays.
                If QuickSearchOperator.TryParse(MainModule.PMDesc.QuickFindDefaultCondition, True, ConditionOperatorEnum) Then
                    _quickFindDefaultCondition = ConditionOperatorEnum
                End If
                LoadSearchColumnNames()

            End Using


        Catch ex As Exception
            HandleGeneralError(ex, True, "")
            End ' exit!
        End Try
    End Sub

    ''' <summary>
    ''' Runs once, because the first tick disables its own timer. The items are added in a fixed
    ''' order, so each item index means the same update choice every time.
    ''' </summary>
    Private Sub TimerDelayLoad_Tick(sender As Object, e As EventArgs) Handles TimerDelayLoad.Tick
        Using (New TimeReport("TimerDelay", logger))
            TimerDelayLoad.Enabled = False
            ToolBar1.BackstageViewVisible = True
            ComboBoxUpdate.Items.Clear()

            ComboBoxUpdate.Items.Add(My.Resources.DownloadPromptOfficial)
            ComboBoxUpdate.Items.Add(My.Resources.DownloadPromptOfficialBeta)
            ComboBoxUpdate.Items.Add(My.Resources.AllowOnlyManualInstall)
            ComboBoxUpdate.Items.Add(My.Resources.DisableUpdates)

            ReadUpdateStatusFromRegistry()

            ' A blank or whitespace-only address hides the label instead of showing "UpdateFrom"
            ' with nothing after it.
            Dim updateAddress As String = Trim(ReadUpdateAddressFromRegistry())
            If updateAddress <> "" Then
                LabelUpdateAddress.Text = My.Resources.UpdateFrom & " " & updateAddress
                LabelUpdateAddress.Visible = True
            Else
                LabelUpdateAddress.Visible = False
            End If

            ' Periodic update checks are skipped while a debugger is attached.
            If (Not Debugger.IsAttached) Then TimerCheckUpdates.Enabled = True

        End Using

    End Sub

    Public Sub SelectHomePage()
        Me.HomeTab.Visible = True
        Me.ToolBar1.CurrentTabPage = Me.HomeTab
        Me.BackstageView1.Visible = False
    End Sub

    ''' <summary>
    ''' Defers the rest of loading by 200 ms, so the form can appear before the timer-driven setup
    ''' runs.
    ''' </summary>
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        TimerDelayLoad.Interval = 200
        TimerDelayLoad.Enabled = True
    End Sub

    ''' <summary>
    ''' Disconnects before marking the form as Closing and closing the application object. Errors
    ''' here are reported as non-fatal, so closing still completes.
    ''' </summary>
    Private Sub MainForm_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        Try
            Call DisConnect()
            _formState = FormState.Closing
            MainModule.PMapp.Close()
        Catch ex As Exception
            HandleGeneralError(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Yes saves and cancels the close if SaveProject returns False. No discards the current
    ''' project's edits and lets the form close. Cancel keeps the form open. The Finally restores
    ''' the cursor on every branch.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        If (_editMode = FormMode.Insert) OrElse (_editMode = FormMode.Update) Then
            Dim Rep As DialogResult = MessageBox.Show(My.Resources.MsgBoxApplyChangesQ, "ProMo+", MessageBoxButtons.YesNoCancel)

            Try
                Me.Cursor = Cursors.WaitCursor
                Select Case Rep
                    Case System.Windows.Forms.DialogResult.Yes
                        e.Cancel = Not SaveProject()
                    Case System.Windows.Forms.DialogResult.No
                        CancelEditing(CurrentProjectID)
                    Case System.Windows.Forms.DialogResult.Cancel
                        e.Cancel = True
                End Select
            Finally
                Me.Cursor = Cursors.Default
            End Try
        End If
    End Sub

    Private Sub MainForm_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        Call Placelogo()

        ResizeControls()
    End Sub

    ''' <summary>
    ''' Fits the workbook view into the lower panel. For example, a view 800 wide in a 600-wide
    ''' panel is shrunk to 600 with a horizontal scrollbar and placed at x = 300 - 300 = 0. The same
    ''' view in a 1000-wide panel stays 800 wide, with no scrollbar, and is centered at x = 500 -
    ''' 400 = 100. Height works the same way, but the view is always placed at the top.
    ''' </summary>
    Private Sub AdjustControlLocations()
        Try

            Dim viewWidth As Single = PMDesc.ViewWidth(PMDesc.ViewMode)
            Dim viewHeight As Single = PMDesc.ViewHeight(PMDesc.ViewMode)

            ' The space below the splitter: total height minus the splitter position and its
            ' thickness.
            Dim panelDetailAvailableHeight As Single = SplitContTop.Height - SplitContTop.SplitterDistance - SplitContTop.SplitterWidth
            Dim panelDetailAvailableWidth As Single = SplitContTop.Panel2.Width

            If panelDetailAvailableWidth < viewWidth Then
                viewWidth = panelDetailAvailableWidth
                ww.ActiveWorkbookWindowInfo.DisplayHorizontalScrollBar = True
            Else
                ww.ActiveWorkbookWindowInfo.DisplayHorizontalScrollBar = False
            End If
            If panelDetailAvailableHeight < viewHeight Then
                viewHeight = panelDetailAvailableHeight
                ww.ActiveWorkbookWindowInfo.DisplayVerticalScrollBar = True
            Else
                ww.ActiveWorkbookWindowInfo.DisplayVerticalScrollBar = False
            End If


            With ww
                ' When the new size is larger than the current one, scrolling returns to the first
                ' column or row before the resize.
                If viewWidth > .Size.Width Then .ActiveWorksheetWindowInfo.Panes(0).ScrollColumn = 0
                If viewHeight > .Size.Height Then .ActiveWorksheetWindowInfo.Panes(0).ScrollRow = 0
                .Size = New Size(CInt(viewWidth), CInt(viewHeight))
                .Location = New Point(CInt(panelDetailAvailableWidth / 2 - viewWidth / 2), 0)
            End With

        Catch ex As Exception
            HandleGeneralError(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the UI to a disconnected state. Data ribbons are disabled, and in the backstage only
    ''' Settings, Connect and Exit stay enabled. Every open list-table form is closed, but the
    ''' dictionary entries are kept.
    ''' </summary>
    Friend Sub CloseTheConnection()
        DisConnect()

        GridControl1.DataSource = Nothing
        SplitContTop.Panel2.Visible = False

        HomeTab.Enabled = False
        Toolbar2.Enabled = False
        MNUDisplay.Enabled = False
        MNUAdmin.Enabled = False

        BackstageViewButtonSettings.Enabled = True
        BackstageViewButtonConnect.Enabled = True
        BackstageViewButtonExit.Enabled = True
        BackstageViewButtonDisconnect.Enabled = False

        MNUXport2XL.Enabled = False
        MNUDocs.Enabled = False
        MNURefresh.Enabled = False

        CustomerIdentifier.Text = ""
        CustomerIdentifier.Visible = False

        MyLicence.Enabled = False

        HideSBControl(Panel8, True)
        HideSBControl(SeparatorLicense, True)
        Label13.Visible = False
        Label14.Visible = False

        For Each Table As ListTable In ListTables.Values
            If Table IsNot Nothing Then
                Table.CloseForm()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Does nothing without the ExportData permission on the main table. Otherwise it exports the
    ''' focused grid view, or only its header when exportHeaderOnly is True.
    ''' </summary>
    Friend Sub ExportProjectData(ByVal exportHeaderOnly As Boolean)
        If Not MainModule.PermissionGranted(PMDesc.MainTableName, Apps.PMListPermission.ExportData, True) Then Return

        XLRoutines.CSVExport("PMReportAllColumns", GridControl1.FocusedView, Nothing, True, exportHeaderOnly)
    End Sub

    ''' <summary>
    ''' A PMCUSTOMIZATION package is unzipped into the application directory and then deleted. Any
    ''' other install type is launched with "/UPDATE". The function returns False only when
    ''' unzipping reports failure; every other path, including handled exceptions, returns True.
    ''' </summary>
    Private Function ApplyUpgrades(ByVal installType As String, ByVal fileName As String) As Boolean

        Dim ispmcustomization As Boolean = (installType = "PMCUSTOMIZATION")

        Try
            If ispmcustomization Then
                If (Not Apps.ZipUtility.UnZip(fileName, MainModule.PMapp.GetPMappDirectory(), Nothing, Nothing)) Then
                    MessageBox.Show(String.Format(My.Resources.MsgBox_UnZipFileToFailed, fileName, PMapp.GetPMappDirectory()), "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End If

                ProMoPlus.Common.CommonUtility.SafeDeleteFile(fileName)

            Else
                Try
                    Process.Start(fileName, "/UPDATE")
                Catch ex As System.ComponentModel.Win32Exception
                    ' The second argument is True for every Win32 error code except the one
                    ' compared here.
                    HandleGeneralError(ex, ex.ErrorCode <> -2147467259, "")
                Catch Exp As Exception
                    HandleGeneralError(Exp, False, "")
                End Try
            End If

        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The dialog applies the upgrade automatically when no source URI is given (null or empty).
    ''' Returns True only when the dialog closes with Yes, and the Using block disposes the dialog
    ''' either way.
    ''' </summary>
    Private Function LoadUpgrade(upgradeID As Integer, upgradeName As String, sourceURI As String, fileName As String, currentVersion As String, newVersion As String) As Boolean
        Using downloadUpgrade As New DownloadUpgradeDialog() With {
            .UpgradeID = upgradeID,
            .UpgradeName = upgradeName,
            .FileName = fileName,
            .SourceURI = sourceURI,
            .CurrentVersion = currentVersion,
            .NewVersion = newVersion,
            .AutoApply = String.IsNullOrEmpty(sourceURI)
        }
        Return downloadUpgrade.ShowDialog() = DialogResult.Yes
        End Using

    End Function

    ''' <summary>
    ''' Only an OK result changes anything. Choosing personal settings keeps the domain settings
    ''' entered in the dialog. Choosing the defaults reloads connection, licensing and domain
    ''' settings from the configuration workbook after saving. The connection is then rebuilt and
    ''' the upgrade runs with True, unlike the False used at startup.
    ''' </summary>
    Private Sub BackstageViewButtonSettings_Activate(sender As Object, e As EventArgs) Handles BackstageViewButtonSettings.Click
        Try

            Dim ConnectForm As SyviTia.Apps.Connect = New SyviTia.Apps.Connect(MainModule.PMapp.PMappName, MainModule.PMapp.AppSettings.ConnectionConfig, MainModule.PMapp.AppSettings.LicensingConfig, False, Not MainModule.PMapp.AppSettings.ConnectionConfig_IsDefault, MainModule.PMapp.AppSettings.DomainSettings)
            If (ConnectForm.ShowDialog() = Global.System.Windows.Forms.DialogResult.OK) Then
                Me.Cursor = Cursors.WaitCursor

                With MainModule.PMapp.AppSettings
                    .ConnectionConfig_IsDefault = Not ConnectForm.UseMySettings
                    If (Not .ConnectionConfig_IsDefault) Then .DomainSettings = ConnectForm.DomainSettings

                    MainModule.PMapp.SaveAppSettings()

                    If (.ConnectionConfig_IsDefault) Then

                        ProMoPlus.Common.CommonUtility.LoadConfig(.ConnectionConfig, cfgWBook)
                        ProMoPlus.Common.CommonUtility.LoadConfig(.LicensingConfig, cfgWBook)

                        ProMoPlus.Common.DomainSettingsExcelTemplate.LoadDomainSettings(.DomainSettings, cfgWBook)

                    End If

                    MainModule.PMapp.InitActiveDirectory(.DomainSettings)

                    MainModule.PMapp.CreatePMAppConnection()
                    Me.UpgradeAppAndCustomization(True)

                End With
            End If

        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        Finally
            Me.Cursor = Cursors.Default
        End Try

    End Sub


    ''' <summary>
    ''' Logs out, using a setting that controls whether the OIDC session also ends. The PMDesc event
    ''' handlers are detached before the UI is reset, so later value or scan changes no longer reach
    ''' this form.
    ''' </summary>
    Private Sub BackstageViewButtonDisconnect_Activate(sender As Object, e As EventArgs) Handles BackstageViewButtonDisconnect.Click
        Try
            PMapp.Logout(My.Settings.LogoutOidcOnDisconnect)
            RemoveHandler MainModule.PMDesc.PMControlValueChanged, AddressOf Me.PMControlValueChanged
            RemoveHandler MainModule.PMDesc.PMScanRowsAndColumnsChanged, AddressOf Me.PMScanRowsAndColumnsChanged

            CloseTheConnection()
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' Reloads with True under a wait cursor; any error is reported as fatal.
    ''' </summary>
    Private Sub RefreshData(sender As Object, e As Elegant.Ui.CommandExecutedEventArgs)
        Try
            Me.Cursor = Cursors.WaitCursor
            Me.ReLoadData(True)

        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub MNUXport2XL_Activate(sender As Object, e As EventArgs) Handles MNUXport2XL.Click
        Try
            ' Negative row handles mean no data row is focused, so the Reports list opens only
            ' when a data row is focused. For administrators the Reports entry is reset
            ' afterwards.
            If dgMain.FocusedRowHandle > -1 Then
                DisplayListWindow(ListTables(ListTableEnum.Reports.ToString()), ListTableEnum.Reports, My.Resources.ReportsWindowText, True, ListTableEnum.Reports.ToString(), False, Nothing)
                If CurrentUser.IsAdmin Then
                    ListTables(ListTableEnum.Reports.ToString()) = Nothing
                End If
            End If
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub BackstageViewButtonExit_Activate(sender As Object, e As EventArgs) Handles BackstageViewButtonExit.Click
        Application.Exit()
    End Sub

    Private Sub MNUConfiguration_Activate(sender As Object, e As EventArgs) Handles MNUConfiguration.Click
        Try
            ' Any non-empty access level gets the insufficient-rights message. Only an empty one
            ' opens the Admin dialog.
            If CurrentUser.AccessLevelID <> "" Then
                Me.Cursor = Cursors.Default
                MsgBox(My.Resources.INFO162, MsgBoxStyle.Exclamation, My.Resources.DroitsInsuffisants)
            Else
                Dim ExcelConfiguration As New Admin
                ExcelConfiguration.ShowDialog()
            End If
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub MNUUsers_Activate(sender As Object, e As EventArgs) Handles MNUUsers.Click
        ' After the Users window returns, its entry is reset, so the next lookup yields Nothing.
        DisplayListWindow(ListTables(ListTableEnum.Users.ToString()), ListTableEnum.Users, My.Resources.ListeDesUtilisateurs, True, ListTableEnum.Users.ToString(), False, Nothing)
        ListTables(ListTableEnum.Users.ToString()) = Nothing
    End Sub

    Private Sub MNUPasswords_Activate(sender As Object, e As EventArgs) Handles MNUPasswords.Click
        Try
            Dim PasswordWindow As New PasswordForm
            PasswordWindow.ShowDialog()
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub MNUCodeRequest_Activate(sender As Object, e As EventArgs) Handles ButtonRequestCode.Click
        Try
            ' The code request dialog receives the decrypted remote database value from the
            ' licensing settings.
            Dim CodeRequest As New CodeRequest(Crypto.DecryptData(UserSettings.LicensingConfig.Remote_Database))
            CodeRequest.ShowDialog()
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub MNUAbout_Activate(sender As Object, e As EventArgs)
        Try
            Dim AboutWindow As New About(True, True)
            AboutWindow.ShowDialog()
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' Any language other than en-US, compared without case, opens the French help file.
    ''' Process.Close only releases the handle; the help viewer stays open.
    ''' </summary>
    Private Sub ButtonHelpPageHelp_Activate(sender As Object, e As EventArgs) Handles ButtonHelpPageHelp.Click
        Try
            Dim myProcess As New Process()
            If UserSettings.Language.ToUpper() <> "EN-US" Then
                myProcess.StartInfo.FileName = CommonUtility.ApplicationStartupPath & "\ProMoPlus_FR.chm"
            Else
                myProcess.StartInfo.FileName = CommonUtility.ApplicationStartupPath & "\ProMoPlus.chm"
            End If
            myProcess.StartInfo.Arguments = ""
            myProcess.StartInfo.WorkingDirectory = CommonUtility.ApplicationStartupPath
            myProcess.StartInfo.WindowStyle = ProcessWindowStyle.Maximized
            myProcess.Start()
            myProcess.Close()
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub ButtonHelpPageMyHelp_Activate(sender As Object, e As EventArgs) Handles ButtonHelpPageMyHelp.Click
        Try
            Dim myHelp As String
            ' Looks for the company documentation in the application directory and warns with the
            ' full path when the file is absent.
            myHelp = Path.Combine(MainModule.PMapp.GetPMappDirectory(), getCompanyDoc)
            If Not File.Exists(myHelp) Then
                MessageBox.Show(String.Format(My.Resources.PMUserDocumentationNotExists, myHelp), "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Else
                System.Diagnostics.Process.Start(myHelp)
            End If
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub MNUGroups_Activate(sender As Object, e As EventArgs) Handles MNUGroups.Click
        ' Unlike the Users and Reports handlers, this does not reset its dictionary entry after
        ' the window returns.
        DisplayListWindow(ListTables(ListTableEnum.Groups.ToString()), ListTableEnum.Groups, My.Resources.ListeDesUtilisateurs, False, ListTableEnum.Users.ToString(), True, Nothing)
    End Sub

    Private Sub MNUReports_Activate(sender As Object, e As EventArgs) Handles MNUReports.Click
        ' Opens the shared reports list, then resets the Reports entry so the next lookup yields
        ' Nothing.
        DisplayListWindow(ListTables(ListTableEnum.Reports.ToString()), ListTableEnum.Reports, My.Resources.GestionDesEtatsEtRapportsCommuns, True, ListTableEnum.Reports.ToString(), True, Nothing)
        ListTables(ListTableEnum.Reports.ToString()) = Nothing
    End Sub


    ''' <summary>
    ''' Opens the what's-new help file maximized. Errors are shown as a plain message box instead of
    ''' going through HandleGeneralError.
    ''' </summary>
    Private Sub whatsnew_Activate(sender As Object, e As EventArgs)
        Try
            Dim myProcess As New Process()
            myProcess.StartInfo.FileName = CommonUtility.ApplicationStartupPath & "\WhatsNewProMoPlus.chm"
            myProcess.StartInfo.Arguments = ""
            myProcess.StartInfo.WorkingDirectory = CommonUtility.ApplicationStartupPath
            myProcess.StartInfo.WindowStyle = ProcessWindowStyle.Maximized
            myProcess.Start()
            myProcess.Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

End Class
