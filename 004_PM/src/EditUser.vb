' Dialog that edits one PMUser: identity, account type, authorization level, admin flag and
' per-table list permissions. The constructor loads the controls from the user, then Init builds
' one list row per table with an "x" column per permission. Selecting a row copies its marks into
' six checkboxes, and ticking a box writes that permission into ThisUser at once and updates the
' mark. The arrays _listPermissions and _listPermCheckBoxes and each row's sub-item columns share
' one order, and the inprogress flag keeps these two handlers from feeding each other. OK
' validates the input, checks name and login uniqueness in the users table, then copies the
' remaining fields into ThisUser.
Imports LorsaTro.Common
Imports LorsaTro.Data
Imports ProMoPlus.Common
Imports ProMoPlus.Apps
Imports System.Data.Common
Imports CubicOrange.Windows.Forms.ActiveDirectory

Public Class EditUser
    ''' <summary>
    ''' Insert unlocks the user type choice and the directory picker and stores type and SID on OK.
    ''' Update loads the user's fields and excludes the user's own id from the uniqueness checks.
    ''' </summary>
    Dim _formMode As FormMode
    Public ThisUser As PMUser
    ''' <summary>
    ''' Stays at its default until Init finishes, so lwPermissions_SelectedIndexChanged ignores
    ''' selection changes raised while the rows are being built.
    ''' </summary>
    Private _formState As FormState
    ''' <summary>
    ''' Order matters: index i here pairs with checkbox i in _listPermCheckBoxes and with sub-item
    ''' column i + 1 of each lwPermissions row.
    ''' </summary>
    Private _listPermissions() As PMListPermission = {PMListPermission.OrganizeStructure, PMListPermission.Create, PMListPermission.Update, PMListPermission.Remove, PMListPermission.AssignCategory, PMListPermission.Export}
    Private _listPermCheckBoxes() As CheckBox
    ''' <summary>
    ''' SID text of the object chosen in the directory picker; it is written to the user only in
    ''' Insert mode.
    ''' </summary>
    Private _sid As String = ""

    Public Sub New(ByVal usr As PMUser, ByVal formMode As FormMode)
        ' Cet appel est requis par le concepteur.
        InitializeComponent()
        ' Built in the same order as _listPermissions, so the two arrays pair up by index.
        _listPermCheckBoxes = New CheckBox() {chkOrganizeStructure, chkCreate, chkUpdate, chkRemove, chkAssignCategory, chkExport}
        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        ThisUser = usr
        _formMode = formMode
        ' Runs before the text boxes are filled. Checking a radio button raises its handler, which
        ' clears txtLogin (and txtName for the NT types), so doing this later would wipe the
        ' loaded values.
        InitUserTypeRadioButtons(usr, formMode)
        chkIsAdmin.Enabled = CurrentUser.IsAdmin
        ' Branch access can be edited only for a user that already exists; in Insert mode the
        ' group stays disabled.
        gbBranchAccess.Enabled = formMode <> FormMode.Insert

        If formMode = FormMode.Update Then
            txtName.Text = usr.UserName
            txtLogin.Text = usr.Login
            If Not String.IsNullOrEmpty(usr.Password) Then
                ' The stored password is encrypted. An empty one is left blank rather than passed
                ' to DecryptData.
                txtPassword.Text = Crypto.DecryptData(usr.Password)
            End If

            txtPasswordConfirm.Text = txtPassword.Text
            txtEmail.Text = usr.Email
            txtTel.Text = usr.Telephone
            txtComment.Text = usr.Comment
            ' If this turns the box on, chkIsAdmin_CheckedChanged runs now: it disables the
            ' settings tab and permission controls and calls PromoteToAdmin. Its SetFullAccess
            ' finds lwPermissions still empty, because Init has not run yet.
            chkIsAdmin.Checked = ThisUser.IsAdmin
            UserBranchAccessForm.FillBranchAccessListBox(lstBranchAccess, usr.ID, usr.UserLevelID)
        ElseIf CurrentUser.IsAdmin Then
            ' A copy of an administrator starts checked too, so that OK keeps the flag.
            chkIsAdmin.Checked = ThisUser.IsAdmin
        End If

        Init()
        InitAuthoriseItems()
        ' ListBoxItem is a structure, so the ComboBox finds the entry by field equality on No.
        ' InitAuthoriseItems always adds the user's own level, so any level from 0 to 7 is found.
        cmbAutorise.SelectedItem = New ListBoxItem(ThisUser.AuthLevel)
        ' When inserting a user already flagged as admin, every list permission the current user
        ' holds is granted. This must follow Init, which creates the rows that SetFullAccess
        ' walks.
        If _formMode = FormMode.Insert AndAlso ThisUser.IsAdmin Then
            SetFullAccess(True)
        End If

        ' A user editing their own record sees it read-only. OK is hidden, so nothing can be saved
        ' for oneself here.
        If usr.ID = CurrentUser.ID Then
            btnOk.Visible = False
            tabInfo.Enabled = False
            tabSettings.Enabled = False
            gbListPermissions.Enabled = False
            btnFullAccess.Enabled = False
            btnNoAccess.Enabled = False
            chkIsAdmin.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Windows authentication is also the fallback when neither of the other buttons is checked.
    ''' </summary>
    Private ReadOnly Property SelectedUserType As PMUserType
        Get
            If rbApplicationUser.Checked Then
                Return PMUserType.Application
            ElseIf rbNTGroup.Checked Then
                Return PMUserType.NTGroup
            Else
                Return PMUserType.WindowsAuth
            End If
        End Get
    End Property

    Private Sub Init()
        Try
            lwPermissions.BeginUpdate()
            Dim _imList As New ImageList
            lwPermissions.SmallImageList = _imList
            ' The main, users and embedded-document tables are always listed with fixed icons;
            ' other internal or virtual tables are skipped. An image is added only for a row that
            ' is added, so Images.Count - 1 is that row's icon index.
            For Each _ta In PMDesc.PMtables.Values
                If _ta.TableName = PMDesc.MainTableName Then
                    _imList.Images.Add(Outl.LargeList.Images(0))
                ElseIf _ta.TableName = "users" Then
                    _imList.Images.Add(Outl.LargeList.Images(11))
                ElseIf _ta.TableName = "embededdocuments" Then
                    _imList.Images.Add(Outl.LargeList.Images(13))
                Else
                    If _ta.IsInternalTable OrElse _ta.IsVirtualTable Then
                        Continue For
                    End If
                    _imList.Images.Add(getUserImage(_ta.Image, "PM.defaultItem.png"))
                End If
                Dim lwi As ListViewItem = lwPermissions.Items.Add(_ta.ShownFieldName)
                ' The table name kept in Tag is what the handlers pass to the permission calls.
                lwi.Tag = _ta.TableName
                lwi.ImageIndex = _imList.Images.Count - 1
                ' One sub-item per entry of _listPermissions, in that order: "x" when granted,
                ' empty otherwise.
                For Each _perm In _listPermissions
                    lwi.SubItems.Add(PermissionMark(ThisUser.HasListPermission(_ta.TableName, _perm)))
                Next
                lwi = Nothing
            Next

            ' Each user-level box shows the edited user's right, but it can be changed only if the
            ' current user holds the same right.
            chkCanManageOtherUsers.Checked = ThisUser.HasUserPermission(PMUserPermission.CanManageOtherUsers)
            chkCanManageOtherUsers.Enabled = CurrentUser.HasUserPermission(PMUserPermission.CanManageOtherUsers)

            ' Restricted mode is the inverse of CanSeeNotAssignedFiles. When this changes the box,
            ' chkRestricedMode_CheckedChanged runs and clears chkCanManageOtherUsers, overriding
            ' the value set three lines above.
            chkRestrictedMode.Checked = Not ThisUser.HasUserPermission(PMUserPermission.CanSeeNotAssignedFiles)
            chkRestrictedMode.Enabled = CurrentUser.HasUserPermission(PMUserPermission.CanSeeNotAssignedFiles)

            chkFilterWin.Checked = ThisUser.HasUserPermission(PMUserPermission.CanManageFilters)
            chkFilterWin.Enabled = CurrentUser.HasUserPermission(PMUserPermission.CanManageFilters)

            chkBalanceWin.Checked = ThisUser.HasUserPermission(PMUserPermission.CanManageBalances)
            chkBalanceWin.Enabled = CurrentUser.HasUserPermission(PMUserPermission.CanManageBalances)

            ' Set before the first row is selected, so that the selection handler fills the
            ' checkboxes for that row.
            _formState = FormState.Ready
            lwPermissions.Items(0).Selected = True
            lwPermissions.EndUpdate()
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub InitUserTypeRadioButtons(ByVal usr As PMUser, ByVal mode As FormMode)
        ' Each assignment that checks a button raises that button's CheckedChanged handler.
        rbNTGroup.Checked = usr.UserType = PMUserType.NTGroup
        rbApplicationUser.Checked = usr.UserType = PMUserType.Application
        rbWinAuth.Checked = usr.UserType = PMUserType.WindowsAuth

        ' The account type can be chosen only when creating a user.
        rbApplicationUser.Enabled = mode = FormMode.Insert
        rbNTGroup.Enabled = rbApplicationUser.Enabled
        rbWinAuth.Enabled = rbApplicationUser.Enabled

        rbApplicationUser.Tag = PMUserType.Application
        rbNTGroup.Tag = PMUserType.NTGroup
    End Sub

    ''' <summary>
    ''' Permissions live in the list view as text. The selection handler compares against
    ''' PermissionMark(True), so the marks written and read must stay in step.
    ''' </summary>
    Private Function PermissionMark(ByVal value As Boolean) As String
        If value Then
            Return "x"
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Cancel does not undo list permission changes that were already written into ThisUser.
    ''' </summary>
    Private Sub btnCancel_Click(sender As System.Object, e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub btnOk_Click(sender As System.Object, e As System.EventArgs) Handles btnOk.Click
        Try
            If UIUtility.CheckInputIsEmpty(txtName, My.Resources.INFO119, My.Resources.INFO120) Then Exit Sub
            If UIUtility.CheckInputIsEmpty(txtLogin, My.Resources.INFO121, My.Resources.INFO122) Then Exit Sub

            ' Passwords are compared only for application users, ignoring leading and trailing
            ' spaces; the other types do not use the password boxes.
            If rbApplicationUser.Checked AndAlso Trim(txtPassword.Text) <> Trim(txtPasswordConfirm.Text) Then
                MsgBox(My.Resources.INFO123, MsgBoxStyle.Exclamation, "")
                txtPassword.Focus()
                ConnectionClose()
                Exit Sub
            End If

            'VERIFIE UNICITE DE USERNAME
            Using con As ConnectionManager = MasterConMgr
                con.OpenConnection()
                Using cmd As DbCommand = con.CreateCommand(String.Format("SELECT id FROM users WHERE username = {0}", SQLString(Trim(txtName.Text))) &
                                                           If(_formMode = FormMode.Update, String.Format(" AND id <> {0}", ThisUser.ID), ""))
                    Using da As DbDataAdapter = con.CreateDataAdapter
                        Dim dt As New DataTable
                        da.SelectCommand = cmd
                        da.Fill(dt)
                        If dt.Rows.Count > 0 Then
                            MsgBox(String.Format(My.Resources.INFO125, Trim(txtName.Text)), MsgBoxStyle.Exclamation, My.Resources.INFO126)
                            txtName.Focus()
                            Exit Sub
                        End If

                        'VERIFIE UNICITE DE LOGIN
                        cmd.CommandText = String.Format("SELECT id FROM users WHERE login = {0} and user_type = {1}", SQLString(Trim(txtLogin.Text)), CInt(SelectedUserType)) &
                            If(_formMode = FormMode.Update, String.Format(" AND id <> {0}", ThisUser.ID), "")
                        ' The login must be unique only among users of the same type. The same
                        ' table is refilled; it is empty at this point, because any row from the
                        ' name query would already have exited.
                        da.SelectCommand = cmd
                        da.Fill(dt)
                        If dt.Rows.Count > 0 Then
                            MsgBox(String.Format(My.Resources.INFO127, Trim(txtLogin.Text)), MsgBoxStyle.Exclamation, My.Resources.INFO128)
                            txtLogin.Focus()
                            Exit Sub
                        End If

                    End Using
                End Using
            End Using


            ' Reached only when every check passes. List permissions were written into ThisUser as
            ' the boxes changed, so only the remaining fields are copied here.
            With ThisUser
                .UserName = txtName.Text
                .Login = txtLogin.Text
                ' The password box is encrypted and stored for every user type, even when the box
                ' is disabled.
                .Password = Crypto.EncryptData(txtPassword.Text)
                .Email = txtEmail.Text
                .Telephone = txtTel.Text
                .Comment = txtComment.Text
                .Administrator = ""

                .SetUserPermission(PMUserPermission.CanManageOtherUsers, chkCanManageOtherUsers.Checked)

                ' The selected entry's No is the stored level; for example, the BranchePrecedente
                ' entry stands for 2.
                .AuthLevel = CType(cmbAutorise.SelectedItem, ListBoxItem).No
                ' Type and SID are fixed once a user exists.
                If _formMode = FormMode.Insert Then
                    .UserType = SelectedUserType
                    .SID = _sid
                End If

                ' Only an administrator can change the admin flag; otherwise the user's current
                ' status is kept.
                If CurrentUser.IsAdmin Then .PromoteToAdmin(chkIsAdmin.Checked)
                .SetUserPermission(PMUserPermission.CanSeeNotAssignedFiles, Not chkRestrictedMode.Checked)
                .SetUserPermission(PMUserPermission.CanManageFilters, chkFilterWin.Checked)
                .SetUserPermission(PMUserPermission.CanManageBalances, chkBalanceWin.Checked)
            End With

            DialogResult = Windows.Forms.DialogResult.OK
            Close()

        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' Re-entrancy flag shared by the list selection handler and the checkbox handler. When the
    ''' selection handler sets Checked on the boxes, their CheckedChanged events see the flag set
    ''' and do not write back to ThisUser.
    ''' </summary>
    Dim inprogress As Boolean

    Private Sub lwPermissions_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lwPermissions.SelectedIndexChanged
        Try
            If _formState <> FormState.Ready OrElse lwPermissions.SelectedItems.Count = 0 Then
                Exit Sub
            End If
            If inprogress Then Exit Sub
            inprogress = True
            With lwPermissions.SelectedItems(0)
                gbListPermissions.Text = .SubItems(0).Text
                For i As Integer = 0 To _listPermCheckBoxes.Length - 1
                    ' A box is ticked when the row's mark in column i + 1 is "x". It is usable
                    ' only where the current user holds that permission on the table.
                    _listPermCheckBoxes(i).Checked = .SubItems(i + 1).Text = PermissionMark(True)
                    _listPermCheckBoxes(i).Enabled = CurrentUser.HasListPermission(CStr(.Tag), _listPermissions(i))
                Next
            End With
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        Finally
            inprogress = False
        End Try
    End Sub

    Private Sub chkListPermission_CheckedChanged(sender As Object, e As EventArgs) Handles chkOrganizeStructure.CheckedChanged, chkUpdate.CheckedChanged, chkRemove.CheckedChanged, chkExport.CheckedChanged, chkCreate.CheckedChanged, chkAssignCategory.CheckedChanged
        If lwPermissions.SelectedItems.Count = 0 Then Exit Sub
        If inprogress Then Exit Sub
        Try
            inprogress = True
            ' The box's Tag is taken as its sub-item column (1 to 6), and _listPermissions(i - 1)
            ' as its permission; for Create, Tag 2 gives index 1.
            Dim i As Integer = CInt(CType(sender, CheckBox).Tag)
            Dim v As Boolean = CType(sender, CheckBox).Checked
            lwPermissions.SelectedItems(0).SubItems(i).Text = PermissionMark(v)
            ThisUser.SetListPermission(CStr(lwPermissions.SelectedItems(0).Tag), _listPermissions(i - 1), v)
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        Finally
            inprogress = False
        End Try
    End Sub

    ''' <summary>
    ''' Offers the levels from 0 to 7 that the current user can read, plus the edited user's own
    ''' level, so an existing value stays selectable even when the current user lacks it.
    ''' </summary>
    Private Sub InitAuthoriseItems()
        With cmbAutorise
            .Items.Clear()
            For i As Integer = 0 To 7
                If CurrentUser.HasReadAccessToLevel(i) OrElse ThisUser.AuthLevel = i Then .Items.Add(New ListBoxItem(i))
            Next
            ' A default only; the constructor then selects the user's level.
            .SelectedIndex = 0
        End With
    End Sub

    Private Structure ListBoxItem
        Public No As Integer
        Public Sub New(ByVal number As Integer)
            Me.No = number
        End Sub

        Public Overrides Function ToString() As String
            ' Levels 0, 1 and 2 each have their own resource text. From 3 on, BranchesPrecedentes
            ' is formatted with No - 1, so No = 4 passes 3. Negative values also reach Case Else.
            Select Case No
                Case 0
                    Return My.Resources.PasAutorise
                Case 1
                    Return My.Resources.TouteLaBase
                Case 2
                    Return My.Resources.BranchePrecedente
                Case Else
                    Return String.Format(My.Resources.BranchesPrecedentes, No - 1)
            End Select
        End Function
    End Structure

    ''' <summary>
    ''' Acts on the selected row only, through the checkbox handler that each change raises. True
    ''' ticks only enabled boxes, that is, permissions the current user holds on that table; False
    ''' clears all six.
    ''' </summary>
    Private Sub SetPermissions(ByVal value As Boolean)
        For Each cb In _listPermCheckBoxes
            cb.Checked = If(value, cb.Enabled, False)
        Next
    End Sub

    Private Sub btnFullAccess_Click(sender As System.Object, e As System.EventArgs) Handles btnFullAccess.Click
        SetFullAccess(True)
    End Sub

    Private Sub btnNoAccess_Click(sender As System.Object, e As System.EventArgs) Handles btnNoAccess.Click
        SetFullAccess(False)
    End Sub

    ''' <summary>
    ''' Applies to every table row. True grants each permission only where the current user holds it
    ''' on that table, and False removes all of them. The marks are then rebuilt from what ThisUser
    ''' reports, not from value, and calling the selection handler with no arguments refreshes the
    ''' checkboxes for the selected row.
    ''' </summary>
    Private Sub SetFullAccess(ByVal value As Boolean)
        Try
            lwPermissions.BeginUpdate()
            For Each wItem As ListViewItem In lwPermissions.Items
                For Each perm In _listPermissions
                    If Not value OrElse CurrentUser.HasListPermission(CStr(wItem.Tag), perm) Then ThisUser.SetListPermission(CStr(wItem.Tag), perm, value)
                Next
                For i As Integer = 1 To wItem.SubItems.Count - 1
                    wItem.SubItems(i).Text = PermissionMark(ThisUser.HasListPermission(CStr(wItem.Tag), _listPermissions(i - 1)))
                Next
            Next
            lwPermissions.EndUpdate()
            lwPermissions_SelectedIndexChanged(Nothing, Nothing)
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub btnAllPermissions_Click(sender As Object, e As EventArgs) Handles btnAllPermissions.Click
        SetPermissions(True)
    End Sub

    Private Sub btnNonePermissions_Click(sender As Object, e As EventArgs) Handles btnNonePermissions.Click
        SetPermissions(False)
    End Sub

    Private Sub chkRestricedMode_CheckedChanged(sender As Object, e As EventArgs) Handles chkRestrictedMode.CheckedChanged
        Dim v As Boolean = chkRestrictedMode.Checked
        ' Restricted mode locks both list permission panels, so per-table rights cannot be edited
        ' while it is on.
        gbListPermissions.Enabled = Not v
        gbListPermissionsPanel.Enabled = Not v
        ' Every change in restricted mode clears CanManageOtherUsers. Leaving restricted mode
        ' enables the box only for a current user who holds that right, as Init does.
        chkCanManageOtherUsers.Checked = False
        chkCanManageOtherUsers.Enabled = Not v AndAlso CurrentUser.HasUserPermission(PMUserPermission.CanManageOtherUsers)
    End Sub

    Private Sub rbApplicationUser_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles rbApplicationUser.CheckedChanged
        ' Acts only for the button that becomes checked. Application users type their own login
        ' and password, so the directory picker is off.
        If rbApplicationUser.Checked Then
            txtName.Enabled = True
            txtLogin.Text = ""
            txtLogin.Enabled = True
            txtPassword.Enabled = True
            txtPasswordConfirm.Enabled = True
            btnSelectADObject.Enabled = False
        End If
    End Sub

    Private Sub btnSelectADObject_Click(sender As System.Object, e As System.EventArgs) Handles btnSelectADObject.Click
        Try
            ' Windows-auth mode allows users and NT-group mode allows groups; computers and
            ' contacts are allowed in both.
            Dim allowedTypes As CubicOrange.Windows.Forms.ActiveDirectory.ObjectTypes = If(rbWinAuth.Checked, ObjectTypes.Users Or ObjectTypes.Computers Or ObjectTypes.Contacts, ObjectTypes.Groups Or ObjectTypes.Computers Or ObjectTypes.Contacts)
            Dim defaultTypes As CubicOrange.Windows.Forms.ActiveDirectory.ObjectTypes = ObjectTypes.Users Or ObjectTypes.Groups Or ObjectTypes.Computers Or ObjectTypes.Contacts

            Dim allowedLocations As CubicOrange.Windows.Forms.ActiveDirectory.Locations = Locations.All
            Dim defaultLocations As CubicOrange.Windows.Forms.ActiveDirectory.Locations = Locations.JoinedDomain

            Dim dlg As New DirectoryObjectPickerDialog
            ' objectSid is the only attribute requested, so FetchedAttributes(0) below holds its
            ' value.
            dlg.AttributesToFetch.Add("objectSid")
            dlg.AllowedObjectTypes = allowedTypes
            dlg.DefaultObjectTypes = defaultTypes
            dlg.AllowedLocations = allowedLocations
            dlg.DefaultLocations = defaultLocations
            dlg.MultiSelect = False
            dlg.Providers = ADsPathsProviders.Default

            If dlg.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                If dlg.SelectedObjects IsNot Nothing AndAlso dlg.SelectedObjects.Length > 0 Then
                    ' Name and login both take the directory object's name.
                    txtName.Text = dlg.SelectedObjects(0).Name
                    txtLogin.Text = dlg.SelectedObjects(0).Name

                    Dim sidObj = dlg.SelectedObjects(0).FetchedAttributes(0)
                    ' A byte array or a string is itself enumerable, so a single value is wrapped
                    ' in a one-element array. A multi-valued result is looped over as it is.
                    If Not TypeOf (sidObj) Is IEnumerable OrElse TypeOf (sidObj) Is Byte() OrElse TypeOf (sidObj) Is String Then
                        sidObj = {sidObj}
                    End If

                    For Each sid In CType(sidObj, IEnumerable)
                        If sid IsNot Nothing AndAlso TypeOf (sid) Is Byte() Then
                            Dim sidBytes() As Byte = CType(sid, Byte())
                            ' Each byte-array value overwrites _sid, so when there are several
                            ' values the last one is kept.
                            _sid = BytesToString(sidBytes)
                            ' True only in Windows-auth mode. The e-mail is looked up for user
                            ' accounts, and a failed lookup is reported without undoing the name,
                            ' login and SID already taken.
                            If (allowedTypes And ObjectTypes.Users) = ObjectTypes.Users Then
                                Try
                                    Using user As System.DirectoryServices.AccountManagement.UserPrincipal = PMapp.AD.GetNTUserFromSID(_sid)
                                        txtEmail.Text = user.EmailAddress
                                    End Using
                                Catch ex As Exception
                                    HandleGeneralError(ex, False, "")
                                End Try
                            End If
                        End If
                    Next
                End If
            End If
            dlg = Nothing
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' The bytes are tried as a SID first, so a 16-byte SID (two sub-authorities, such as a built-in
    ''' group) gives its S-1-... text. Other 16-byte arrays become GUID text. If both fail, the result
    ''' is hex, e.g. {1, 2} gives "0x01 02".
    ''' </summary>
    Private Function BytesToString(ByVal bytes() As Byte) As String
        Try
            Return (New System.Security.Principal.SecurityIdentifier(bytes, 0)).ToString()
        Catch ex As Exception

        End Try

        Try
            Return (New Guid(bytes)).ToString("D")
        Catch ex As Exception

        End Try

        Return "0x" + BitConverter.ToString(bytes).Replace("-"c, " "c)
    End Function

    ''' <summary>
    ''' The login is filled only by the picker, and the picker is usable only when inserting.
    ''' </summary>
    Private Sub rbNTGroup_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles rbNTGroup.CheckedChanged
        If rbNTGroup.Checked Then
            txtLogin.Text = ""
            txtName.Text = ""
            txtName.Enabled = True
            txtLogin.Enabled = False
            txtPassword.Enabled = False
            txtPasswordConfirm.Enabled = False
            btnSelectADObject.Enabled = _formMode = FormMode.Insert
            btnSelectADObject.Text = My.Resources.SelectNTGroup
        End If
    End Sub

    Private Sub rbWinAuth_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles rbWinAuth.CheckedChanged
        If rbWinAuth.Checked Then
            txtLogin.Text = ""
            txtLogin.Enabled = False
            txtName.Text = ""
            txtName.Enabled = True
            txtPassword.Enabled = False
            txtPasswordConfirm.Enabled = False
            btnSelectADObject.Enabled = _formMode = FormMode.Insert
            btnSelectADObject.Text = My.Resources.SelectNTUser
        End If
    End Sub

    ''' <summary>
    ''' Ticking promotes the user at once and disables the per-table controls; unticking demotes and
    ''' re-enables them. Both directions end with SetFullAccess(True), so the list permissions the
    ''' current user holds are granted either way.
    ''' </summary>
    Private Sub chkIsAdmin_CheckedChanged(sender As Object, e As EventArgs) Handles chkIsAdmin.CheckedChanged
        Dim v As Boolean = chkIsAdmin.Checked
        tabSettings.Enabled = Not v
        gbListPermissions.Enabled = Not v
        btnFullAccess.Enabled = Not v
        btnNoAccess.Enabled = Not v
        ThisUser.PromoteToAdmin(v)
        SetFullAccess(True)
    End Sub


End Class
