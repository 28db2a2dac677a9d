' Wraps System.DirectoryServices.AccountManagement to check credentials, look up users and groups,
' and change accounts and memberships in one domain. Every operation opens a PrincipalContext
' built from the fixed domain, container and service-account fields. GetUser and GetGroup do the
' identity lookups, and most other methods build on them. Methods that use the found user without
' checking for Nothing throw when no account matches. The membership, delete and password methods
' instead report failure as False, Nothing or a message.
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.DirectoryServices.AccountManagement
Public Class ADMethodsAccountManagement

    '*****************************************************************************************'
    'USAGING AS FOLLOW:
    '----------------------------------
    'http://www.codeproject.com/KB/aspnet/ActiveDirectoryMethods.aspx
    '*****************************************************************************************'

    'change this three line to match the server/domain you will manage
    Private sDomain As String = "corp.example"
    ''' <summary>
    ''' Default container for lookups and contexts. Overloads that take an OU replace it only for
    ''' the call they serve.
    ''' </summary>
    Private sDefaultOU As String = "DC=corp,DC=example"
    Private sServiceUser As String = "directoryreader"
    Private sServicePassword As String = ""


    Public Sub New()

    End Sub


    ''' <summary>
    ''' Opens a context bound with the service account and asks the domain to check the given pair.
    ''' Using disposes that context before the result is returned.
    ''' </summary>
    Public Function ValidateCredentials(ByVal sUserName As String, ByVal sPassword As String) As Boolean
        Using ctx As PrincipalContext = GetPrincipalContext()
            Return ctx.ValidateCredentials(sUserName, sPassword)
        End Using
    End Function

    Public Function IsUserExpired(ByVal sUserName As String) As Boolean
        'retrieve the user and check if the expiration date have been set
        If GetUser(sUserName).AccountExpirationDate.HasValue Then
            Return False
        Else
            Return True
        End If
    End Function

    'check for existence of user
    Public Function IsUserExisiting(ByVal sUserName As String) As Boolean
        'retrieve the user and check if it exists
        If GetUser(sUserName) Is Nothing Then
            ' FindByIdentity gives Nothing when no principal matches the identity.
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Throws NullReferenceException when the user is unknown, because GetUser then returns
    ''' Nothing.
    ''' </summary>
    Public Function IsAccountLocked(ByVal sUserName As String) As Boolean
        Return GetUser(sUserName).IsAccountLockedOut()
    End Function

    ''' <summary>
    ''' FindByIdentity accepts any identity form the library recognises under the default container.
    ''' It returns Nothing for no match and throws when several principals match.
    ''' </summary>
    Public Function GetUser(ByVal sUserName As String) As UserPrincipal
        Return UserPrincipal.FindByIdentity(GetPrincipalContext(), sUserName)
    End Function

    Public Function GetGroup(ByVal sGroupName As String) As GroupPrincipal
        Return GroupPrincipal.FindByIdentity(GetPrincipalContext(), sGroupName)
    End Function

    ''' <summary>
    ''' Failure comes back through sMessage rather than an exception, and an unknown user lands
    ''' there too. No Save is needed because SetPassword writes straight to the store.
    ''' </summary>
    Public Sub SetUserPassword(ByVal sUserName As String, ByVal sNewPassword As String, ByRef sMessage As String)
        Try
            Dim usr As UserPrincipal = GetUser(sUserName)
            usr.SetPassword(sNewPassword)
            sMessage = ""
        Catch ex As Exception
            sMessage = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Changing Enabled only alters the in-memory principal. The directory changes when Save runs.
    ''' </summary>
    Public Sub EnableUserAccount(ByVal sUserName As String)
        Dim usr As UserPrincipal = GetUser(sUserName)
        usr.Enabled = True
        usr.Save()
    End Sub

    Public Sub DisableUserAccount(ByVal sUserName As String)
        Dim usr As UserPrincipal = GetUser(sUserName)
        usr.Enabled = False
        usr.Save()
    End Sub

    'force new password on next logon
    Public Sub ExpireUserPassword(ByVal sUserName As String)
        Dim usr As UserPrincipal = GetUser(sUserName)
        usr.ExpirePasswordNow()
        usr.Save()
    End Sub

    ''' <summary>
    ''' An unknown user throws here, because the Nothing from GetUser is dereferenced.
    ''' </summary>
    Public Sub UnlockUserAccount(ByVal sUserName As String)
        Dim usr As UserPrincipal = GetUser(sUserName)
        usr.UnlockAccount()
        usr.Save()
    End Sub

    ''' <summary>
    ''' The existence check searches the default container, but a new user is created in sOU,
    ''' enabled (the True argument). The same string becomes both the SAM name and the UPN, so
    ''' "jdoe" gives UPN "jdoe". An existing user is returned unchanged, without the new password or
    ''' names.
    ''' </summary>
    Public Function CreateNewUser(ByVal sOU As String, ByVal sUserName As String, ByVal sPassword As String, ByVal sGivenName As String, ByVal sSurname As String) As UserPrincipal
        If Not IsUserExisiting(sUserName) Then
            Dim ctx As PrincipalContext = GetPrincipalContext(sOU)
            Dim usr As UserPrincipal = New UserPrincipal(ctx, sUserName, sPassword, True)
            usr.UserPrincipalName = sUserName
            usr.GivenName = sGivenName
            usr.Surname = sSurname
            usr.Save()
            Return usr
        Else
            Return GetUser(sUserName)
        End If
    End Function

    ''' <summary>
    ''' Any exception, including the one an unknown user raises, turns into False.
    ''' </summary>
    Public Function DeleteUser(ByVal sUserName As String) As Boolean
        Try
            GetUser(sUserName).Delete()
            Return True
        Catch
            Return False
        End Try
    End Function


    ''' <summary>
    ''' There is no existence check here. Exceptions from Save reach the caller.
    ''' </summary>
    Public Function CreateNewGroup(ByVal sOU As String, ByVal sGroupName As String, ByVal sDescription As String, ByVal oGroupScope As GroupScope, ByVal bSecurityGroup As Boolean) As GroupPrincipal
        Dim ctx As PrincipalContext = GetPrincipalContext(sOU)
        Dim NewGroup As GroupPrincipal = New GroupPrincipal(ctx, sGroupName)
        NewGroup.Description = sDescription
        NewGroup.GroupScope = oGroupScope
        NewGroup.IsSecurityGroup = bSecurityGroup
        NewGroup.Save()
        Return NewGroup
    End Function

    ''' <summary>
    ''' Returns True when the user or group is missing and when the user is already a member,
    ''' because both cases are no-ops. Only an exception yields False.
    ''' </summary>
    Public Function AddUserToGroup(ByVal sUserName As String, ByVal sGroupName As String) As Boolean
        Try
            Dim oUserPrincipal As UserPrincipal = GetUser(sUserName)
            Dim oGroupPrincipal As GroupPrincipal = GetGroup(sGroupName)

            If oUserPrincipal IsNot Nothing AndAlso oGroupPrincipal IsNot Nothing Then
                ' IsUserGroupMember looks both principals up again with fresh contexts.
                If Not IsUserGroupMember(sUserName, sGroupName) Then
                    oGroupPrincipal.Members.Add(oUserPrincipal)
                    oGroupPrincipal.Save()
                End If
            End If
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Mirrors AddUserToGroup: missing principals or non-membership give True without changes.
    ''' </summary>
    Public Function RemoveUserFromGroup(ByVal sUserName As String, ByVal sGroupName As String) As Boolean
        Try
            Dim oUserPrincipal As UserPrincipal = GetUser(sUserName)
            Dim oGroupPrincipal As GroupPrincipal = GetGroup(sGroupName)

            If oUserPrincipal IsNot Nothing AndAlso oGroupPrincipal IsNot Nothing Then
                If IsUserGroupMember(sUserName, sGroupName) Then
                    oGroupPrincipal.Members.Remove(oUserPrincipal)
                    oGroupPrincipal.Save()
                End If
            End If
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Members lists direct members only, so membership through a nested group counts as False.
    ''' </summary>
    Public Function IsUserGroupMember(ByVal sUserName As String, ByVal sGroupName As String) As Boolean
        Dim oUserPrincipal As UserPrincipal = GetUser(sUserName)
        Dim oGroupPrincipal As GroupPrincipal = GetGroup(sGroupName)

        If oUserPrincipal IsNot Nothing AndAlso oGroupPrincipal IsNot Nothing Then
            Return oGroupPrincipal.Members.Contains(oUserPrincipal)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' GetGroups returns only groups the user belongs to directly. The user's display names are
    ''' collected in result order.
    ''' </summary>
    Public Function GetUserGroups(ByVal sUserName As String) As ArrayList
        Dim myItems As New ArrayList()
        Dim oPrincipal As Principal

        Dim moPrincSearchRest As PrincipalSearchResult(Of Principal) = GetUser(sUserName).GetGroups

        For Each oResult In moPrincSearchRest
            oPrincipal = CType(oResult, Principal)
            myItems.Add(oPrincipal.Name)
        Next

        Return myItems
    End Function

    ''' <summary>
    ''' GetAuthorizationGroups returns security groups, nested ones included, and leaves out
    ''' distribution groups.
    ''' </summary>
    Public Function GetUserAuthorizationGroups(ByVal sUserName As String) As ArrayList
        Dim myItems As New ArrayList()
        Dim oPrincipal As Principal

        Dim moPrincSearchRest As PrincipalSearchResult(Of Principal) = GetUser(sUserName).GetAuthorizationGroups
        For Each oResult In moPrincSearchRest
            oPrincipal = CType(oResult, Principal)
            myItems.Add(oPrincipal.Name)
        Next

        Return myItems
    End Function


    ''' <summary>
    ''' Each call opens a new simple-bind context with the service account, which the caller should
    ''' dispose.
    ''' </summary>
    Public Function GetPrincipalContext() As PrincipalContext
        Return New PrincipalContext(ContextType.Domain, sDomain, sDefaultOU, ContextOptions.SimpleBind, sServiceUser, sServicePassword)
    End Function

    ''' <summary>
    ''' Creation methods use this overload so that new objects are saved in the container sOU.
    ''' </summary>
    Public Function GetPrincipalContext(ByVal sOU As String) As PrincipalContext
        Return New PrincipalContext(ContextType.Domain, sDomain, sOU, ContextOptions.SimpleBind, sServiceUser, sServicePassword)
    End Function

    ''' <summary>
    ''' Looks the user up strictly by SAM account name. It returns groups' displayName attribute
    ''' values and omits groups without one. On any error it prints the exception and returns
    ''' Nothing, which callers must tell apart from an empty list.
    ''' </summary>
    Public Function GetGroupsFromUser(ByVal username As String) As List(Of String)
        Try
            Dim MembershipList As New List(Of String)
            Dim AD As New ADMethodsAccountManagement
            Dim ctx As PrincipalContext = AD.GetPrincipalContext
            Dim usr As UserPrincipal = UserPrincipal.FindByIdentity(ctx, IdentityType.SamAccountName, username)
            Dim groups = usr.GetGroups(ctx)
            For Each group As Object In groups.Cast(Of GroupPrincipal)()
                ' Properties gives a PropertyValueCollection whose Value is Nothing when the
                ' attribute is unset.
                Dim displayName = TryCast(group.GetUnderlyingObject(), DirectoryServices.DirectoryEntry).Properties("displayName")
                If displayName IsNot Nothing AndAlso displayName.Value IsNot Nothing Then
                    MembershipList.Add(displayName.Value.ToString())
                End If
            Next
            Return MembershipList
        Catch ex As Exception
            Console.WriteLine(ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' GetMembers lists direct members. Each is cast to UserPrincipal, so a group or computer
    ''' member, or a user without a display name, throws and the whole call returns Nothing.
    ''' </summary>
    Public Function GetUsersFromGroup(ByVal groupName As String) As List(Of String)
        Try
            Dim MembershipList As New List(Of String)
            Dim AD As New ADMethodsAccountManagement
            Dim users = AD.GetGroup(groupName).GetMembers
            For Each user As UserPrincipal In users
                MembershipList.Add(user.DisplayName.ToString)
            Next
            Return MembershipList
        Catch ex As Exception
            Console.WriteLine(ex.ToString())
            Return Nothing
        End Try
    End Function
End Class
