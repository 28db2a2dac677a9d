' A sign-in dialog where the user picks one of three account kinds (application user with login
' and password, network group, or the current Windows account) and, on confirmation, writes the
' choice to UserSettings. On load it restores remembered settings. The radio buttons'
' CheckedChanged handlers reset the text boxes and enable or disable them. Two picker buttons fill
' the login box and SelectedSID. SelectedSID is shared state across these handlers: it becomes
' ConnectLogin for every kind except application user, which saves the typed login text instead.
Imports CubicOrange.Windows.Forms.ActiveDirectory
Imports ProMoPlus.Apps
Imports ProMoPlus.Common
Imports LorsaTro.Common

Public Class Logme
    ''' <summary>
    ''' Backing store for SelectedSID; set to "" whenever the group radio is checked or the
    ''' directory picker returns an object, so a stale identifier is not carried over.
    ''' </summary>
    Dim _SelectedSID As String

    Private Sub Logme_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        ' récupérer l'état de la checkbox 'chkAutoLogin'
        rbApplicationUser.Tag = PMUserType.OraUser
        rbNTGroup.Tag = PMUserType.ADGroup

        ' Setting Checked below fires the matching CheckedChanged handler, which clears the boxes.
        ' For WinAuth that handler also fills them from the current identity, so restoring login
        ' and password must come after these three assignments or it would be wiped.
        If UserSettings.ConnectRemember Then
            rbNTGroup.Checked = UserSettings.UserType = PMUserType.ADGroup
            rbApplicationUser.Checked = UserSettings.UserType = PMUserType.OraUser
            rbWinAuth.Checked = UserSettings.UserType = PMUserType.WinAuth

            If UserSettings.UserType = PMUserType.OraUser Then
                txtLogin.Text = UserSettings.ConnectLogin
            Else
                ' For group and Windows types ConnectLogin holds a SID string; the box shows the
                ' name resolved from it, or the SID itself when resolution gives Nothing.
                SelectedSID = UserSettings.ConnectLogin
                txtLogin.Text = If(ActiveDirectory.GetAccountNameFromSID(SelectedSID), SelectedSID)
            End If
            ' The password is kept encrypted in the settings and only decrypted into the box.
            txtPassword.Text = Crypto.DecryptData(UserSettings.ConnectPassword)
            chkAutoLogin.Checked = UserSettings.ConnectRemember
        Else
            ' Checking this radio runs its handler, which empties and enables both boxes.
            rbApplicationUser.Checked = True
        End If
    End Sub

    Public Property SelectedSID As String
        Get
            Return _SelectedSID
        End Get
        Set(value As String)
            _SelectedSID = value
        End Set
    End Property

    ''' <summary>
    ''' Derived from the radios alone; WinAuth is the fallback whenever neither of the other two is
    ''' checked.
    ''' </summary>
    Private ReadOnly Property SelectedUserType As PMUserType
        Get
            If rbApplicationUser.Checked Then
                Return PMUserType.OraUser
            ElseIf rbNTGroup.Checked Then
                Return PMUserType.ADGroup
            Else
                Return PMUserType.WinAuth
            End If
        End Get
    End Property

    Private Sub btCancel_Click(sender As System.Object, e As System.EventArgs) Handles btCancel.Click
        ' Cancel closes without touching UserSettings.
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub btOpen_Click(sender As System.Object, e As System.EventArgs) Handles btOpen.Click
        Try
            ' Leaves the dialog open and saves nothing when the login check reports an empty box.
            If UIUtility.CheckInputIsEmpty(txtLogin, My.Resources.INFO132, My.Resources.PasDeNomDUtilisateur) Then
                Exit Sub
            End If

            With UserSettings
                ' Example: application user "jdoe" stores "jdoe"; a group or Windows choice stores
                ' the SID string held in SelectedSID.
                .ConnectLogin = If(SelectedUserType = PMUserType.OraUser, txtLogin.Text, SelectedSID)
                ' The settings are written on every confirmed sign-in, whatever the checkbox says,
                ' as Connect logs on with them; the file keeps the password only when ConnectRemember
                ' is set (PMUserSettings.ShouldSerializeConnectPassword).
                .ConnectPassword = Crypto.EncryptData(txtPassword.Text)
                .ConnectRemember = chkAutoLogin.Checked
                .UserType = SelectedUserType
            End With

            ' OK is returned only after the settings above are written, so the caller can read
            ' them once the dialog closes.
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        Catch ex As Exception
            Utility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub rbApplicationUser_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbApplicationUser.CheckedChanged
        Try
            If rbApplicationUser.Checked Then
                txtLogin.Text = ""
                txtPassword.Text = ""
                txtLogin.Enabled = True
                txtPassword.Enabled = True
            End If
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub btnSelectNTGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectNTGroup.Click
        Try
            Me.Cursor = Cursors.WaitCursor
            SelectNTGroup()
        Catch eDomainNotAccessibleException As DomainNotAccessibleException
            MessageBox.Show(My.Resources.MsgBox_DomainIsNotAccessible, My.Resources.MsgBox_DomainIsNotAccessible_Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, True, "")
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub SelectNTGroup()
        ' The dialog is built from the current user's groups, obtained with the program's group
        ' SID list, plus the name pattern and the last saved search pattern; Using disposes it
        ' afterwards.
        Using _frmSelect As SelectNTGroupDialog = New SelectNTGroupDialog(PMapp.AD.GetCurrentUserNTGroups3(PMapp.GetPMNTGroupSIDList()), PMDesc.NTGroupPattern, My.Settings.SearchNTGroupsPattern)

        If _frmSelect.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' Checking the radio first fires its handler, which clears the login box and
            ' SelectedSID, so the two assignments after it are not overwritten.
            rbNTGroup.Checked = True
            txtLogin.Text = _frmSelect.SelectedNTGroupName
            SelectedSID = _frmSelect.SelectedSID
            ' save user pattern into settings
            My.Settings.SearchNTGroupsPattern = _frmSelect.UserSearchPattern
            My.Settings.Save()
        End If
        End Using
    End Sub

    ''' <summary>
    ''' Permet de sélectionner un objet de l'Active Directory (utilisateur ou groupe réseau)
    ''' Pour rappel, si l'utilisateur n'est pas un administrateur du domaine, il ne peut voir que
    ''' les groupes réseau dont il fait partie ainsi que les utilisateurs appartenant à ces groupes,
    ''' contrairement aux systèmes d'authentification réseau (ie. pour l'utilisateur connecté, ce 
    ''' ne sont pas tous les utilisateurs qui sont visibles, mais seulement ceux des groupes auxquels 
    ''' il appartient directement ou indirectement).
    ''' </summary>
    Private Sub btnSelectADObject_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectADObject.Click
        Try
            Dim allowedObjectTypes As CubicOrange.Windows.Forms.ActiveDirectory.ObjectTypes = ObjectTypes.Users Or ObjectTypes.Groups Or ObjectTypes.Computers Or ObjectTypes.Contacts
            Dim defaultObjectTypes As CubicOrange.Windows.Forms.ActiveDirectory.ObjectTypes = ObjectTypes.Users Or ObjectTypes.Groups Or ObjectTypes.Computers Or ObjectTypes.Contacts
            Dim allowedLocations As Locations = Locations.LocalComputer Or Locations.JoinedDomain Or Locations.EnterpriseDomain Or Locations.GlobalCatalog Or Locations.ExternalDomain Or Locations.Workgroup Or Locations.UserEntered
            Dim defaultLocations As Locations = Locations.JoinedDomain

            Dim _frmAD As New DirectoryObjectPickerDialog()
            With _frmAD
                ' Requesting objectSid makes it the first fetched attribute, read below as
                ' FetchedAttributes(0).
                .AttributesToFetch.Add("objectSid")
                .AllowedObjectTypes = allowedObjectTypes
                .DefaultObjectTypes = defaultObjectTypes
                .AllowedLocations = allowedLocations
                .DefaultLocations = defaultLocations
                .MultiSelect = False
                .Providers = ADsPathsProviders.Default
            End With
            If _frmAD.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                Dim directoryObjects As DirectoryObject() = _frmAD.SelectedObjects
                If directoryObjects IsNot Nothing AndAlso directoryObjects.Length > 0 Then
                    txtLogin.Text = directoryObjects(0).Name
                    SelectedSID = ""
                    Dim attributes As Object = directoryObjects(0).FetchedAttributes(0)
                    ' Byte arrays and strings are enumerable but stand for one value, so they and
                    ' non-enumerable values are wrapped in a one-element array; the loop then
                    ' handles single and multi-valued attributes alike. If several byte arrays are
                    ' present, the last one wins.
                    If TypeOf attributes IsNot IEnumerable OrElse TypeOf attributes Is Byte() OrElse TypeOf attributes Is String Then
                        attributes = New Object() {attributes}
                    End If
                    For Each attributeValue As Object In attributes
                        ' When no value is a byte array, SelectedSID stays empty.
                        If attributeValue IsNot Nothing AndAlso TypeOf attributeValue Is Byte() Then
                            Dim result As Byte() = DirectCast(attributeValue, Byte())
                            SelectedSID = BytesToString(result)
                        End If
                    Next
                End If
            End If
            _frmAD = Nothing

        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' Turns raw attribute bytes into text by trying the SID binary form, then a 16-byte GUID, then
    ''' a hex dump, returning the first that succeeds.
    ''' </summary>
    Private Function BytesToString(bytes As Byte()) As String
        Try
            ' Tried first; a value that is not a valid SID throws and
            ' falls through.
            Return (New Security.Principal.SecurityIdentifier(bytes, 0)).ToString()
            ' S-1-5-21-397955417-626881126-188441444-501
        Catch
        End Try
        Try
            ' Any remaining 16-byte input is formatted as a GUID.
            Return (New Guid(bytes)).ToString("D")
            ' 378b9b17-0ec0-4eba-8b13-65ad7b498789
        Catch
        End Try
        ' 0xa3 0x6f 0x2a 0xef
        Return "0x" & BitConverter.ToString(bytes).Replace("-"c, " "c)
    End Function

    ''' <summary>
    ''' Permet d'utiliser le user Win en cours
    ''' </summary>
    Private Sub rbWinAuth_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbWinAuth.CheckedChanged
        Try
            If rbWinAuth.Checked Then
                ' The current Windows identity supplies both SID and name. The boxes are disabled
                ' because nothing is typed in this mode, and the password is cleared so none is
                ' saved for it.
                SelectedSID = ActiveDirectory.CurrentWindowsIdentity.User.Value.ToString
                txtLogin.Text = ActiveDirectory.CurrentWindowsIdentity.Name
                txtPassword.Text = ""
                txtLogin.Enabled = False
                txtPassword.Enabled = False
            End If
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' Désactive les objets relatifs à l'apartenance à un groupe réseau
    ''' </summary>
    Private Sub rbNTGroup_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbNTGroup.CheckedChanged
        ' The group SID is cleared so only a choice from a picker can set it again; the boxes are
        ' disabled because the login in this mode comes from a picker, not from typing.
        If rbNTGroup.Checked Then
            SelectedSID = ""
            txtLogin.Text = ""
            txtPassword.Text = ""
            txtLogin.Enabled = False
            txtPassword.Enabled = False
        End If
    End Sub


End Class
