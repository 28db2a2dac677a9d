' Wraps System.DirectoryServices.AccountManagement lookups of users, groups and group membership
' for the current Windows user and for named accounts. All of these run against one
' PrincipalContext built from DomainSettings. The constructor tries to open that context at once
' and records whether it worked; checkContextAccess then turns a failed domain context into a
' DomainNotAccessibleException before each directory query. Most lookups go through
' ExecuteWithFallback, which tries other query strategies in order and returns the first that does
' not throw. Results are cached per instance. The current user's group list is also written to a
' per-user file, so GetCurrentUserNTGroups(Boolean) can fall back to it when the directory cannot
' be reached.
Imports System.DirectoryServices.AccountManagement
Imports System.Security.Principal
Imports NLog
Imports System.Text
Imports System.Reflection
Imports System.Management
Imports System.IO

Public Class ActiveDirectory

    Private Shared logger As Logger = LogManager.GetCurrentClassLogger()

    ''' <summary>
    ''' Returns the WindowsIdentity of the current user this code is running under.
    ''' This could be different from My.User if impersonation is being used
    ''' </summary>
    Public Shared CurrentWindowsIdentity As WindowsIdentity = WindowsIdentity.GetCurrent()

    ''' <summary>
    ''' Cached result of CurrentUserNTName; Nothing until the property is first read.
    ''' </summary>
    Private _currentUserNTName As String
    ''' <summary>
    ''' Sorted SamAccountNames of every group in the context, filled once by GetNTGroups.
    ''' </summary>
    Private _allNTGroups As List(Of String)
    ''' <summary>
    ''' The current user's groups, filled once by GetCurrentUserNTGroups; a non-Nothing value also
    ''' sends GetCurrentUserNTGroups(Boolean) down the live path.
    ''' </summary>
    Private _currentUserNTGroups As List(Of String)
    ''' <summary>
    ''' GetNTGroupUsers cache, keyed by the comma-joined group names in the order the caller gave
    ''' them.
    ''' </summary>
    Private ReadOnly _groupNTUsers As New Dictionary(Of String, List(Of UserPrincipal))
    ''' <summary>
    ''' GetUserNTGroups cache, keyed by SamAccountName; a user who is not found maps to an empty
    ''' list.
    ''' </summary>
    Private ReadOnly _userGroups As New Dictionary(Of String, List(Of String))
    ''' <summary>
    ''' IsUserMemberOfNTGroupsByGroupName cache: SamAccountName, then comma-joined group names, to
    ''' the stored answer.
    ''' </summary>
    Private ReadOnly _userGroupMembership As New Dictionary(Of String, Dictionary(Of String, Boolean))
    Private _currentUserNTGroupsDir As String
    ''' <summary>
    ''' Set only by the constructor, True when its first attempt to create the context succeeded.
    ''' </summary>
    Private _isCtxAccessible As Boolean
    ''' <summary>
    ''' Context shared by all instance lookups; created lazily by GetPrincipalContext() and released
    ''' by Dispose.
    ''' </summary>
    Private _ctx As PrincipalContext
    Private _isDomainEnabled As Boolean
    Private _domainSettings As DomainSettings

    ''' <summary>
    ''' Appends a trailing backslash to a non-empty cache directory and substitutes a new
    ''' DomainSettings when none is given. It then tries to open the context immediately. A failure
    ''' is only logged, leaving _isCtxAccessible False so that later domain queries throw through
    ''' checkContextAccess.
    ''' </summary>
    Public Sub New(currentUserNTGroupsDir As String, domainEnabled As Boolean, domainSettings As DomainSettings)
        _currentUserNTGroupsDir = currentUserNTGroupsDir
        If Not String.IsNullOrEmpty(_currentUserNTGroupsDir) AndAlso Not _currentUserNTGroupsDir.EndsWith("\") Then
            _currentUserNTGroupsDir += "\"
        End If
        _isDomainEnabled = domainEnabled
        _domainSettings = If(domainSettings, New DomainSettings())
        Try
            _ctx = GetPrincipalContext()
            _isCtxAccessible = True
        Catch ex As Exception
            logger.Error(ex)
        End Try
        logger.Info(
            "currentUserNTGroupsDir = {0}, domainEnabled = {1}, domainSettings.DefaultSettings = {2}, domainSettings.Version = {3}, domainSettings.DomainName = {4}",
            currentUserNTGroupsDir, domainEnabled, _domainSettings.DefaultSettings, _domainSettings.Version, Crypto.DecryptData(_domainSettings.DomainName))
    End Sub

    ''' <summary>
    ''' The current domain, with the default settings.
    ''' </summary>
    Public Sub New(currentUserNTGroupsDir As String)
        ' Passes Nothing for the settings, which the main constructor replaces with a new
        ' DomainSettings, and enables domain lookups.
        Me.New(currentUserNTGroupsDir, True, Nothing)
    End Sub

    Public ReadOnly Property ContextType As ContextType
        Get
            Return _domainSettings.ContextType
        End Get
    End Property

    Public ReadOnly Property CurrentUserNTName() As String
        Get
            If _currentUserNTName Is Nothing Then
                ' The directory name is used only when a domain context opened; for machine or
                ' application contexts, or an unreachable domain, the Windows logon name is used.
                Dim isDomain = IsDomainAccessible AndAlso _ctx.ContextType = ContextType.Domain
                ' If UserPrincipal.Current throws, the second block returns Environment.UserName;
                ' once a value is obtained it is cached for the life of the instance.
                _currentUserNTName = ExecuteWithFallback(Of String)( _
                    {If(isDomain, "UserPrincipal.Current.SamAccountName", "Environment.UserName"), "Environment.UserName"}, _
                    Function() If(isDomain, UserPrincipal.Current.SamAccountName, Environment.UserName), Function() Environment.UserName)
                logger.Info("{0}", _currentUserNTName)
            End If
            Return _currentUserNTName
        End Get
    End Property

    Private ReadOnly Property CurrentUserNTGroupsFileName As String
        Get
            Return Path.Combine(_currentUserNTGroupsDir, $"{Environment.UserName}_{_domainSettings.ContextType.ToString}_NTGroups.dat")
        End Get
    End Property

    Public ReadOnly Property IsDomainAccessible As Boolean
        Get
            ' Both conditions are required: a context that opened while domain use is disabled
            ' still reports False.
            Return _isCtxAccessible AndAlso _isDomainEnabled
        End Get
    End Property

    ''' <summary>
    ''' Returns the list of groups that the Windows user belongs to.
    ''' Should be used NT nested groups.
    ''' </summary>
    ''' <returns>List of group SamAccountNames.</returns>
    Public Function GetNTGroups() As List(Of String)
        ' Enumerates every group the context can see by searching with an empty GroupPrincipal as
        ' the query filter. The sorted names are cached, and the same list instance is returned on
        ' every call, so a caller that modifies it changes the cache.
        If _allNTGroups Is Nothing Then
            checkContextAccess()
            Using group = New GroupPrincipal(GetPrincipalContext())
                Using groupSearcher = New PrincipalSearcher(group)

                    _allNTGroups = New List(Of String)
                    For Each p In groupSearcher.FindAll()
                        logger.Info("Add group SamAccountName = {0}, Name = {1}", p.SamAccountName, p.Name)
                        _allNTGroups.Add(p.SamAccountName)
                    Next
                    _allNTGroups.Sort()
                End Using
            End Using
        End If
        logger.Info("All groups count = {0}", _allNTGroups.Count)
        Return _allNTGroups
    End Function

    ''' <summary>
    ''' Returns the list of groups that the Windows user belongs to.
    ''' Should be used NT nested groups.
    ''' </summary>
    ''' <returns>List of group SamAccountNames.</returns>
    Public Function GetCurrentUserNTGroups() As List(Of String)
        ' Filled once per instance and the same list instance is returned each time; filling it
        ' also overwrites the offline file through SaveGroupList.
        If _currentUserNTGroups Is Nothing Then
            checkContextAccess()
            ' GetUserNTGroups returns a copy, so this list is independent of the _userGroups
            ' entry.
            _currentUserNTGroups = GetUserNTGroups(CurrentUserNTName)
            SaveGroupList(_currentUserNTGroups)
        End If
        logger.Info("Current user group count = {0}", _currentUserNTGroups.Count)
        Return _currentUserNTGroups
    End Function

    ''' <summary>
    ''' Returns the list of groups that the Windows user belongs to.
    ''' Should be used NT non nested groups.
    ''' </summary>
    ''' <returns>List of group SamAccountNames.</returns>
    Public Function GetCurrentUserNTGroups2(Optional filter As List(Of String) = Nothing) As Dictionary(Of String, String)
        ' Keys are group SID strings from the current process token and values are the translated
        ' account names; filter, when given, holds the SID strings to keep.
        Dim groups As New Dictionary(Of String, String)
        ' Uses the identity captured when the class's shared fields were initialized, not a fresh
        ' WindowsIdentity.GetCurrent call.
        For Each group As IdentityReference In CurrentWindowsIdentity.Groups
            Dim sid As String = group.Value
            Try
                Dim samAccountName = CType(group.Translate(GetType(NTAccount)), NTAccount)
                If filter Is Nothing OrElse filter.Contains(sid) Then
                    groups.Add(sid, samAccountName.Value)
                    logger.Info("Add Group {1} Sid = {0}", sid, samAccountName.Value)
                End If
            Catch ex As Exception
                logger.Error(ex)
                ' A SID that cannot be translated is kept, with the SID itself as its name.
                groups.Add(sid, sid)
            End Try
        Next
        logger.Info("Current user group count = {0}", groups.Count)
        Return groups
    End Function

    ''' <summary>
    ''' Returns the list of groups that the Windows user belongs to.
    ''' Should be used NT non nested groups.
    ''' </summary>
    ''' <returns>List of group SamAccountNames.</returns>
    Public Function GetCurrentUserNTGroups3(Optional filter As List(Of String) = Nothing) As Dictionary(Of String, String)

        ' Try CurrentWindowsIdentity.Groups
        Dim groups As New Dictionary(Of String, String)
        ' First source: the token groups, as in GetCurrentUserNTGroups2, except that a SID whose
        ' translation fails is skipped by the outer handler rather than kept.
        For Each group As IdentityReference In CurrentWindowsIdentity.Groups
            Dim sid As String = group.Value
            Try
                Dim samAccountName = CType(group.Translate(GetType(NTAccount)), NTAccount)
                Try
                    If filter Is Nothing OrElse filter.Contains(sid) Then
                        groups.Add(sid, samAccountName.Value)
                        logger.Info("Add Group {1} Sid = {0}", sid, samAccountName.Value)
                    End If
                Catch ex As Exception
                    logger.Error(ex)
                    groups.Add(sid, sid)
                End Try
            Catch ex As Exception
                logger.Error(ex)
            End Try

        Next
        logger.Info("GetCurrentUserNTGroups3, GroupCount: " + CStr(groups.Count))

        ' Try UserPrincipal.GroupMembership
        Dim groups2 As New Dictionary(Of String, String)
        Try
            ' Second source: the current user's directory groups through GetUserNTGroupPrincipals;
            ' a failure there leaves groups2 with whatever was added before it.
            For Each group As GroupPrincipal In GetUserNTGroupPrincipals(CurrentUserNTName)
                Try
                    If filter Is Nothing OrElse filter.Contains(group.Sid.ToString) Then
                        groups2.Add(group.Sid.ToString, group.SamAccountName)
                        logger.Info("Add Group {1} Sid = {0}", group.Sid.ToString, group.SamAccountName)
                    End If
                Catch ex As Exception
                    logger.Error(ex)
                    groups2.Add(group.Sid.ToString, group.Sid.ToString)
                End Try
            Next
        Catch ex As Exception
            logger.Error(ex)
        End Try
        logger.Info("GetCurrentUserNTGroups3, GroupCount: " + CStr(groups2.Count))

        ' The larger result wins and a tie goes to the directory result; for example, 12 token
        ' groups against 9 directory groups returns the token dictionary.
        If groups.Count > groups2.Count Then
            Return groups
        Else
            Return groups2
        End If

    End Function

    ''' <summary>
    ''' Returns the list of groups that the Windows user belongs to.
    ''' Should be used NT nested groups.
    ''' </summary>
    ''' <returns>List of group SamAccountNames.</returns>
    Public Function GetUserNTGroups(samAccountName As String) As List(Of String)
        ' The first call for a SamAccountName queries the directory; later calls reuse the cache
        ' without checking context access.
        If Not _userGroups.ContainsKey(samAccountName) Then
            logger.Info("Create new user group list for {0}", samAccountName)
            checkContextAccess()
            Dim userGroups As New List(Of String)
            Using up = GetNTUser(samAccountName)
                ' A user that is not found still gets an empty list cached, so it is not searched
                ' for again.
                If up IsNot Nothing Then

                    ' Tries GetGroups on the user's own context first, then against this
                    ' instance's context.
                    Dim groups = ExecuteWithFallback(Of PrincipalSearchResult(Of Principal))( _
                        {"UP.GetGroups", "UP.GetGroups(ctx)"}, _
                    Function() up.GetGroups(), _
                    Function() up.GetGroups(GetPrincipalContext()))

                    ' Each result is cast to GroupPrincipal; names are stored by SamAccountName
                    ' and sorted afterwards.
                    For Each p As GroupPrincipal In groups
                        logger.Info("Add Group SamAccountName = {1}, Name = {2}", samAccountName, p.SamAccountName, p.Name)
                        userGroups.Add(p.SamAccountName)
                    Next
                    userGroups.Sort()
                End If
            End Using
            _userGroups.Add(samAccountName, userGroups)
        End If
        logger.Info("User's {0} group count = {1}", samAccountName, _userGroups(samAccountName).Count)
        ' Returns a copy, so callers can change the list without altering the cache.
        Return New List(Of String)(_userGroups(samAccountName))
    End Function

    ''' <summary>
    ''' Returns the list of groups that the Windows user belongs to.
    ''' Should be used NT non nested groups.
    ''' </summary>
    ''' <returns>List of group SamAccountNames.</returns>
    Public Function GetUserNTGroupPrincipals(samAccountName As String) As List(Of GroupPrincipal)
        ' Uncached, unlike GetUserNTGroups: every call queries the directory and returns new
        ' GroupPrincipal objects, which are not disposed here.
        logger.Info("Create new user group list for {0}", samAccountName)
        checkContextAccess()
        Dim userGroups As New List(Of GroupPrincipal)
        ' The user principal is disposed at the end of the block, after its groups have been
        ' collected.
        Using up = GetNTUser(samAccountName)
            If up IsNot Nothing Then

                Dim groups = ExecuteWithFallback(Of PrincipalSearchResult(Of Principal))( _
                    {"UP.GetGroups", "UP.GetGroups(ctx)"}, _
                Function() up.GetGroups(), _
                Function() up.GetGroups(GetPrincipalContext()))
                For Each p As GroupPrincipal In groups
                    logger.Info("Add Group SamAccountName = {1}, Name = {2}", samAccountName, p.SamAccountName, p.Name)
                    userGroups.Add(p)
                Next
            End If
        End Using
        Return userGroups
    End Function


    Public Function GetCurrentUserNTGroupsFromFile() As List(Of String)
        Const separator = "@"
        Dim groupListFile = CurrentUserNTGroupsFileName
        Dim encryptedGroupList As String = Nothing
        If System.IO.File.Exists(groupListFile) Then
            encryptedGroupList = Crypto.DecryptData(My.Computer.FileSystem.ReadAllText(groupListFile))
        End If
        ' A missing file or empty content gives an empty list.
        If Not String.IsNullOrEmpty(encryptedGroupList) Then
            Dim groups As New List(Of String)(encryptedGroupList.Split(CChar(separator)))
            ' first group is the user name
            If groups(0) = GetEnvironmentDomainUserName() Then
                ' Drops the owner entry so that only group names remain; a list saved with no
                ' groups comes back empty.
                groups.RemoveAt(0)
                logger.Info("Group count = {0}", groups.Count)
                For Each g In groups
                    logger.Info("Group;{0}", g)
                Next
                Return groups
            End If
        End If
        logger.Info("Empty")
        Return New List(Of String)
    End Function

    ''' <summary>
    ''' Uses the live directory when a list is already cached or the context opened in the
    ''' constructor. Any failure there, including DomainNotAccessibleException, is logged. The saved
    ''' file is then tried if useOfflineListIfNeeded is True; otherwise an empty list is returned.
    ''' </summary>
    Public Function GetCurrentUserNTGroups(useOfflineListIfNeeded As Boolean) As List(Of String)

        logger.Info("useOfflineListIfNeeded = {0}", useOfflineListIfNeeded)

        Try
            If _currentUserNTGroups IsNot Nothing OrElse _isCtxAccessible Then
                Return GetCurrentUserNTGroups()
            End If
        Catch ex As Exception
            logger.Error(ex, "GetCurrentUserNTGroups")
        End Try

        Try
            If useOfflineListIfNeeded Then
                Return GetCurrentUserNTGroupsFromFile()
            End If
        Catch ex As Exception
            logger.Error(ex, "GetCurrentUserNTGroupsFromFile")
        End Try

        logger.Info("Empty")
        Return New List(Of String)

    End Function

    ''' <summary>
    ''' Keeps the names of the groups that the directory holds, in their order.
    ''' </summary>
    Public Function GetExistingNTGroups(groupNames() As String) As String()
        ' Blank or whitespace-only names are skipped and names are trimmed; input order and
        ' duplicates are kept. Each group found is disposed right after the check.
        Dim existing As New List(Of String)
        For Each name In groupNames
            If Not String.IsNullOrEmpty(name) AndAlso Not String.IsNullOrEmpty(name.Trim) Then
                Using group = GetNTGroup(name.Trim)
                    If group IsNot Nothing Then existing.Add(name.Trim)
                End Using
            End If
        Next
        Return existing.ToArray
    End Function

    ''' <summary>
    ''' Collects the user members of the named groups, passing recursive to GetMembers. The list is
    ''' cached under the comma-joined names, so A,B and B,A are separate entries, and the cached
    ''' list instance itself is returned.
    ''' </summary>
    Public Function GetNTGroupUsers(groupNames() As String, ByVal Optional recursive As Boolean = False) As List(Of UserPrincipal)
        checkContextAccess()

        Dim grpName As String = String.Join(",", groupNames)
        logger.Info("{0}", grpName)
        If Not _groupNTUsers.ContainsKey(grpName) Then
            logger.Info("Create new list for {0}", grpName)
            Dim users As New List(Of UserPrincipal)
            ' Shared by both strategies: skips a group that was not found, ignores members that
            ' are not users, and adds each user only if the list does not already contain it.
            Dim addGroupSub As Action(Of GroupPrincipal) = Sub(gp)
                                                               If gp IsNot Nothing Then
                                                                   logger.Info("Get users of group SamAccountName = {0}, Name = {1}", gp.SamAccountName, gp.Name)
                                                                   For Each p As Principal In gp.GetMembers(recursive)
                                                                       If TypeOf p Is UserPrincipal AndAlso Not users.Contains(CType(p, UserPrincipal)) Then
                                                                           logger.Info("User SamAccountName = {0}, Name = {1}", p.SamAccountName, p.Name)
                                                                           users.Add(CType(p, UserPrincipal))
                                                                       End If
                                                                   Next
                                                               End If
                                                           End Sub

            ' Both blocks append to the same users list captured by the closure, so users added
            ' before a failure of the first block stay in the list when the second block runs.
            users = ExecuteWithFallback(Of List(Of UserPrincipal))( _
                    {"getNTGroupUsers-BySearcher", "getNTGroupUsers-BySearcherOrIdentity"}, _
                    Function()
                        ' One GroupPrincipal is reused as the query filter, with its
                        ' SamAccountName changed for each name before FindOne.
                        Using gp = New GroupPrincipal(GetPrincipalContext())
                            For Each g3 In groupNames
                                If Not String.IsNullOrEmpty(g3) Then
                                    gp.SamAccountName = g3
                                    logger.Info("Get users of group {0}", g3)
                                    ' The found group is disposed when the block ends, after its
                                    ' members have been read.
                                    Using ps3 = New PrincipalSearcher(gp), gr3 = CType(ps3.FindOne, GroupPrincipal)
                                        If gr3 Is Nothing Then
                                            logger.Warn("Group {0} NOT found", g3)
                                        End If
                                        addGroupSub(gr3)
                                    End Using
                                End If
                            Next
                        End Using
                        Return users
                    End Function,
                 Function()
                     ' Fallback: looks up each group through GetNTGroup, which has its own
                     ' searcher-then-FindByIdentity fallback.
                     For Each g4 In groupNames
                         If Not String.IsNullOrEmpty(g4) Then
                             logger.Info("Get users of group {0}", g4)
                             Using gr4 = GetNTGroup(g4)
                                 If gr4 Is Nothing Then
                                     logger.Warn("Group {0} NOT found", g4)
                                 End If
                                 addGroupSub(gr4)
                             End Using
                         End If
                     Next
                     Return users
                 End Function)

            _groupNTUsers.Add(grpName, users)
        End If
        logger.Info("{0} groups have {1} users", grpName, _groupNTUsers(grpName).Count)
        Return _groupNTUsers(grpName)
    End Function

    ''' <summary>
    ''' Finds a user by SamAccountName, first with a PrincipalSearcher query and then with
    ''' FindByIdentity. Empty input returns Nothing without checking the context, and Nothing is
    ''' also returned when neither strategy finds the user.
    ''' </summary>
    Public Function GetNTUser(samAccountName As String) As UserPrincipal
        If String.IsNullOrEmpty(samAccountName) Then
            Return Nothing
        End If
        checkContextAccess()
        Dim user = ExecuteWithFallback(Of UserPrincipal)( _
            {"getNTUser-BySearcher " & samAccountName, "getNTUser-ByIdentity " & samAccountName}, _
            Function()
                Using up = New UserPrincipal(GetPrincipalContext())
                    Using pr = New PrincipalSearcher(up)
                        up.SamAccountName = samAccountName
                        Dim usr = CType(pr.FindOne, UserPrincipal)
                        Return usr
                    End Using
                End Using
            End Function,
                 Function() UserPrincipal.FindByIdentity(GetPrincipalContext(), IdentityType.SamAccountName, samAccountName))
        If user Is Nothing Then
            logger.Warn("User {0} NOT found", samAccountName)
        End If
        Return user
    End Function

    ''' <summary>
    ''' No fallback here: a single FindByIdentity by SID, returning Nothing when nothing matches.
    ''' </summary>
    Public Function GetNTUserFromSID(SID As String) As UserPrincipal
        If String.IsNullOrEmpty(SID) Then
            Return Nothing
        End If
        checkContextAccess()
        logger.Info("{0}", SID)
        Dim user As UserPrincipal = UserPrincipal.FindByIdentity(GetPrincipalContext(), IdentityType.Sid, SID)

        Return user
    End Function

    ''' <summary>
    ''' Same two strategies as GetNTUser, applied to groups.
    ''' </summary>
    Public Function GetNTGroup(samAccountName As String) As GroupPrincipal
        If String.IsNullOrEmpty(samAccountName) Then
            Return Nothing
        End If
        checkContextAccess()
        Dim group = ExecuteWithFallback(Of GroupPrincipal)( _
            {"getNTGroup-BySearcher " & samAccountName, "getNTGroup-ByIdentity " & samAccountName}, _
            Function()
                Using gp = New GroupPrincipal(GetPrincipalContext())
                    Using gr = New PrincipalSearcher(gp)
                        gp.SamAccountName = samAccountName
                        Dim grp = CType(gr.FindOne, GroupPrincipal)
                        Return grp
                    End Using
                End Using
            End Function,
                 Function() GroupPrincipal.FindByIdentity(GetPrincipalContext(), IdentityType.SamAccountName, samAccountName))
        If group Is Nothing Then
            logger.Warn("Group {0} NOT found", samAccountName)
        End If
        Return group
    End Function

    Public Function GetNTGroupFromSID(SID As String) As GroupPrincipal
        If String.IsNullOrEmpty(SID) Then
            Return Nothing
        End If
        checkContextAccess()
        Dim group = GroupPrincipal.FindByIdentity(GetPrincipalContext(), IdentityType.Sid, SID)
        Return group
    End Function

    ''' <summary>
    ''' Returns True when the user belongs to at least one of the named groups, checking them in
    ''' order and stopping at the first match. Example: for A, B where the user is only in B, A
    ''' gives False, B gives True, and True is stored under key A,B. The answer is cached per user
    ''' and key, including False for a user who is not found.
    ''' </summary>
    Public Function IsUserMemberOfNTGroupsByGroupName(samAccountName As String, NTGroupNames() As String) As Boolean
        Dim key = String.Join(",", NTGroupNames)
        Dim isMember As Boolean = False
        If Not _userGroupMembership.ContainsKey(samAccountName) OrElse
                Not _userGroupMembership(samAccountName).ContainsKey(key) Then
            If Not _userGroupMembership.ContainsKey(samAccountName) Then
                _userGroupMembership.Add(samAccountName, New Dictionary(Of String, Boolean))
            End If
            Using up = GetNTUser(samAccountName)
                If up IsNot Nothing Then
                    logger.Info("User SamAccountName = {0}, Name = {1} found", up.SamAccountName, up.Name)
                    For Each g In NTGroupNames
                        If Not String.IsNullOrEmpty(g) Then
                            isMember = IsUserMemberOfGroup(g, up)
                            logger.Info("User {0} is member of {1} = {2}", samAccountName, g, isMember)
                            If isMember Then
                                Exit For
                            End If
                        End If
                    Next

                Else
                    logger.Warn("User {0} NOT found", samAccountName)
                End If
            End Using
            _userGroupMembership(samAccountName).Add(key, isMember)
        Else
            isMember = _userGroupMembership(samAccountName)(key)
        End If
        logger.Info("User {0} is member of {1} = {2}", samAccountName, key, isMember)
        Return isMember
    End Function

    ''' <summary>
    ''' Resolves the group by name and returns False for empty input or a group that is not found.
    ''' Otherwise it tries four membership checks through ExecuteWithFallback and returns the first
    ''' that does not throw.
    ''' </summary>
    Public Function IsUserMemberOfGroup(groupName As String, up As UserPrincipal) As Boolean
        If String.IsNullOrEmpty(groupName) OrElse up Is Nothing Then
            Return False
        End If
        Using gr = GetNTGroup(groupName)
        If gr IsNot Nothing Then
            logger.Info("Group SamAccountName = {0}, Name = {1} found", gr.SamAccountName, gr.Name)

            ' Order: IsMemberOf on the group object, a scan of the group's direct members by
            ' SamAccountName, a SID comparison against the user's own groups, then IsMemberOf by
            ' SamAccountName in this instance's context.
            Return ExecuteWithFallback(Of Boolean)( _
                {"IsMemberOf", "GetMembers", "GetGroups", "IsMemberOf(ctx)"}, _
                Function() up.IsMemberOf(gr), _
                Function()
                    For Each gp In gr.GetMembers()
                        ' Only user members are compared, and GetMembers without arguments does
                        ' not descend into nested groups.
                        If TypeOf gp Is UserPrincipal AndAlso gp.SamAccountName = up.SamAccountName Then
                            Return True
                        End If
                    Next
                    Return False
                End Function,
                Function()
                    For Each gp In ExecuteWithFallback(Of PrincipalSearchResult(Of Principal))( _
                            {"UP.GetGroups", "UP.GetGroups(ctx)"}, _
                            Function() up.GetGroups(), _
                            Function() up.GetGroups(GetPrincipalContext()))
                        ' Matched on SID rather than on name.
                        If gp.Sid = gr.Sid Then
                            Return True
                        End If
                    Next
                    Return False
                End Function,
                Function() up.IsMemberOf(GetPrincipalContext(), IdentityType.SamAccountName, groupName))
        Else
            Return False
        End If
        End Using
    End Function

    ''' <summary>
    ''' Builds a context from the given or default settings and disposes it at once. Returns True
    ''' when construction succeeds, or False with the error logged; no instance's cache or context
    ''' is touched.
    ''' </summary>
    Public Shared Function CheckIsDomainAccessible(Optional domainSettings As DomainSettings = Nothing) As Boolean
        Try
            Using GetPrincipalContext(If(domainSettings, New DomainSettings))
                Return True
            End Using
        Catch ex As Exception
            logger.Error(ex)
            Return False
        End Try
    End Function


    Private Sub SaveGroupList(NTgroups As List(Of String))
        logger.Info("{0}", String.Join(",", NTgroups))
        If Not Directory.Exists(_currentUserNTGroupsDir) Then
            logger.Warn("SaveGroupList, Directory {0} NOT exists", _currentUserNTGroupsDir)
            Exit Sub
        End If
        Dim builder As New System.Text.StringBuilder(1000)
        builder.Append(GetEnvironmentDomainUserName()).Append("@")
        For Each g In NTgroups
            builder.Append(g & "@")
            logger.Info("Add {0}", g)
        Next
        builder.Remove(builder.Length - 1, 1)
        My.Computer.FileSystem.WriteAllText(CurrentUserNTGroupsFileName, Crypto.EncryptData(builder.ToString), False)
    End Sub

    ''' <summary>
    ''' Throws only for a Domain context type that failed to open in the constructor while domain
    ''' use is enabled. Machine or application contexts, or disabled domain use, pass through, and
    ''' GetPrincipalContext then tries to create the context on demand.
    ''' </summary>
    Private Sub checkContextAccess()
        If _domainSettings.ContextType = ContextType.Domain AndAlso Not _isCtxAccessible AndAlso _isDomainEnabled Then
            Throw New DomainNotAccessibleException
        End If
    End Sub

    ''' <summary>
    ''' Matches the owner entry written by SaveGroupList and checked by
    ''' GetCurrentUserNTGroupsFromFile.
    ''' </summary>
    Private Function GetEnvironmentDomainUserName() As String
        Return Environment.UserDomainName & "\" & Environment.UserName
    End Function


    ''' <summary>
    ''' Translates a SID without any PrincipalContext; returns Nothing for a malformed or
    ''' untranslatable SID.
    ''' </summary>
    Public Shared Function GetAccountNameFromSID(sid As String) As String
        logger.Info("{0}", sid)
        Dim accoutName As String = Nothing
        Try
            accoutName = New SecurityIdentifier(sid).Translate(GetType(NTAccount)).ToString
            logger.Info("{0}", accoutName)
        Catch ex As Exception
            accoutName = Nothing
            logger.Error(ex)
        End Try
        Return accoutName
    End Function

    ''' <summary>
    ''' A user_type of 2 looks up a group and any other value looks up a user; the principal is
    ''' disposed after its SID string is read.
    ''' </summary>
    Public Function GetSIDFromLogin(login As String, user_type As Integer) As String

        logger.Info("Login {0}", login)
        Dim p As Principal
        If user_type = 2 Then
            p = GetNTGroup(login)
        Else
            p = GetNTUser(login)
        End If

        If p IsNot Nothing Then
            logger.Info("Login SamAccountName = {0}, Name = {1}, Sid = {2}", p.SamAccountName, p.Name, p.Sid.ToString)
            Using p
                Return p.Sid.ToString
            End Using
        End If

        logger.Info("Login {0} NOT found", login)
        Return Nothing

    End Function

    ''' <summary>
    ''' FindByIdentity without an IdentityType lets the library match the name against any identity
    ''' form it accepts.
    ''' </summary>
    Public Function FindNTUser(name As String) As UserPrincipal
        If String.IsNullOrEmpty(name) Then
            Return Nothing
        End If
        checkContextAccess()

        logger.Info("{0}", name)
        Dim user As UserPrincipal = UserPrincipal.FindByIdentity(GetPrincipalContext(), name)

        Return user
    End Function

    ''' <summary>
    ''' Tries the SID from the captured token first, then UserPrincipal.Current, then a directory
    ''' lookup of CurrentUserNTName; if all three fail, the last exception propagates.
    ''' </summary>
    Public Function GetCurrentUserSID() As String

        Return ExecuteWithFallback(Of String)( _
            {"WindowsIdentity.GetCurrent.User.Value", "UserPrincipal.Current.Sid.Value", "GetNTUser.Sid.Value"}, _
            Function() CurrentWindowsIdentity.User.Value, _
            Function() UserPrincipal.Current.Sid.Value, _
            Function()
                Using userPrincipal = GetNTUser(CurrentUserNTName)
                    Return userPrincipal.Sid.Value
                End Using
            End Function)

    End Function

    ''' <summary>
    ''' Releases the shared context; calling it again is harmless, and a later lookup through
    ''' GetPrincipalContext() opens a new context.
    ''' </summary>
    Public Sub Dispose()
        If _ctx IsNot Nothing Then
            _ctx.Dispose()
        End If
        _ctx = Nothing
    End Sub

    ''' <summary>
    ''' Lazily creates the context from this instance's settings and keeps it for reuse by every
    ''' lookup.
    ''' </summary>
    Private Function GetPrincipalContext() As PrincipalContext
        If _ctx Is Nothing Then
            _ctx = GetPrincipalContext(_domainSettings)
        End If
        Return _ctx
    End Function

    ''' <summary>
    ''' Each setting is passed through Crypto.DecryptData, and a blank value becomes Nothing before
    ''' the constructor overload is chosen.
    ''' </summary>
    Public Shared Function GetPrincipalContext(domainSettings As DomainSettings) As PrincipalContext
        logger.Info("domainSettings.DefaultSettings = {0}, domainSettings.Version = {1}, domainSettings.DomainName = {2}", domainSettings.DefaultSettings, domainSettings.Version, Crypto.DecryptData(domainSettings.DomainName))

        With domainSettings
            Dim Domain As String = Crypto.DecryptData(.DomainName)
            Dim Container As String = Crypto.DecryptData(.ContainerName)

            Dim stroptions As String = Crypto.DecryptData(.ContextOptions)

            ' An empty options value means no options; otherwise the string is converted to
            ' ContextOptions flags.
            Dim options As ContextOptions = If(String.IsNullOrEmpty(stroptions), 0, stroptions)
            Dim UserName As String = Crypto.DecryptData(.UserName)
            Dim Password As String = Crypto.DecryptData(.Password)

            If Domain.Trim() = "" Then
                Domain = Nothing
            End If

            If Container.Trim = "" Then
                Container = Nothing
            End If

            If UserName.Trim() = "" Then
                UserName = Nothing
            End If

            If Password.Trim() = "" Then
                Password = Nothing
            End If

            ' DefaultSettings or a missing domain name uses only the context type, ignoring
            ' container, options and credentials.
            If domainSettings.DefaultSettings OrElse Domain Is Nothing Then
                Return New PrincipalContext(domainSettings.ContextType)
            Else

                ' Chooses the constructor by which values are set. Example: a domain, options 0
                ' and a user name give the credential overload. Options above 0 together with a
                ' user name fall through to the last branch, which passes both options and
                ' credentials.
                If Domain IsNot Nothing AndAlso options = 0 AndAlso UserName Is Nothing Then
                    Return New PrincipalContext(domainSettings.ContextType, Domain, Container)
                ElseIf options > 0 AndAlso UserName Is Nothing Then
                    Return New PrincipalContext(domainSettings.ContextType, Domain, Container, options)
                ElseIf options = 0 AndAlso UserName IsNot Nothing Then
                    Return New PrincipalContext(domainSettings.ContextType, Domain, Container, UserName, Password)
                Else
                    Return New PrincipalContext(domainSettings.ContextType, Domain, Container, options, UserName, Password)
                End If

            End If
        End With
    End Function

    ''' <summary>
    ''' Runs the blocks in order, each inside a TimeReport named by its entry in blockNames, and
    ''' returns the first result that does not throw. Each failure is logged and the last one is
    ''' rethrown. The count comes from blockNames, so every name needs a matching block.
    ''' </summary>
    Public Shared Function ExecuteWithFallback(Of T)(blockNames() As String, ParamArray blocks() As Func(Of T)) As T
        Dim count As Integer = blockNames.Length
        For i As Integer = 0 To count - 1

            Try
                Using New TimeReport(blockNames(i), logger)
                    Return blocks(i).Invoke()
                End Using


            Catch ex As Exception
                logger.Error(ex, blockNames(i))
                If i = count - 1 Then
                    Throw
                End If
            End Try
        Next
        ' Reached only when blockNames is empty, returning the default value of T.
        Return Nothing
    End Function

End Class
