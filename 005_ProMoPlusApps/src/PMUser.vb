Imports SpreadsheetGear
Imports System.Data.Common
Imports System.Text

Imports LorsaTro.Data
Imports ProMoPlus.Common
Imports LorsaTro.Common

Public Class PMUser
	''' <summary>
	''' Create a copy of the given Base User instance without the overload of querying the database 
	''' </summary>
	''' <param name="baseUser"></param>
	''' <remarks></remarks>
	Public Sub New(ByVal baseUser As PMUser)
		' Only permissions, user type and the administrator flag are copied; ID keeps its -999
		' default and Login, UserName and levels stay empty, so calling Save on the copy takes the
		' INSERT path.
		With Me
			._userPermissions = baseUser.UserPermissions
			' The dictionary is copied into a new instance, so SetListPermission or
			' SetListPermissions on the copy leaves the base user's entries unchanged.
			._listPermissions = New Dictionary(Of String, PMListPermission)(baseUser._listPermissions)
			.UserType = baseUser.UserType
			.Administrator = baseUser.Administrator
		End With
	End Sub

	''' <summary>
	''' Leaves ID at -999, so the object counts as unsaved until Save assigns the database identity.
	''' </summary>
	Public Sub New()

	End Sub

	''' <summary>
	''' Loads with a Nothing password; for an Application user, IsAuthenticated then compares the
	''' stored password with Nothing, which VB string equality treats as an empty string.
	''' </summary>
	Public Sub New(ByVal id As Integer)
		LoadUserByID(id, Nothing)
	End Sub

   ''' <summary>
   ''' Any negative ID marks an unsaved user: Save inserts when ID &lt; 0 and replaces it with the
   ''' new identity.
   ''' </summary>
   Public ID As Integer = -999
   Public UserName As String
   Public Login As String
   Public Password As String
   ''' <summary>
   ''' Hierarchical tree id built from 4-character segments: ParentLevelID removes the last segment
   ''' and IsSameOrBelowLevel tests the prefix.
   ''' </summary>
   Public UserLevelID As String
   Public UserLevel As String
   ''' <summary>
   ''' Only the exact text "TRUE" makes IsAdmin true; PromoteToAdmin writes "" rather than "FALSE",
   ''' and both count as non-admin.
   ''' </summary>
   Public Administrator As String = "FALSE"
   ''' <summary>
   ''' 0 limits access to the user's own level, 1 gives access to everything, and n &gt;= 2 climbs n
   ''' - 1 levels up the tree (see LoadUser); admins are forced to 1.
   ''' </summary>
   Public AuthLevel As Integer
   Public AccessLevelID As String
   Public AccessLevel As String
   Public LastChgUser As String
   Public LastChgDate As DateTime
   Public UserType As PMUserType
   Public SID As String
   Public Email As String = ""
   Public Telephone As String = ""
   Public Comment As String = ""

   Public ReadOnly Property ParentLevelID() As String
       Get
           ' Expects an id whose length is 0 or a multiple of 4; "00010002" gives "0001", and a
           ' single-segment id gives "".
           If UserLevelID.Length = 0 Then Return ""
           Return UserLevelID.Substring(0, UserLevelID.Length - 4)
       End Get
   End Property

	Private _userPermissions As PMUserPermission

	Private _listPermissions As New Dictionary(Of String, PMListPermission)
	''' <summary>
	''' Written only by LoadUser, which clears it first; a user built with the copy or empty
	''' constructor reports False.
	''' </summary>
	Private _isAuthenticated As Boolean

	Public ReadOnly Property IsAuthenticated() As Boolean
		Get
			Return _isAuthenticated
		End Get
	End Property


	Public Function IsSameOrBelowLevel(ByVal levelID As String) As Boolean
		' The trailing "*" makes this a prefix test: with UserLevelID "0001", "00010002" and
		' "0001" match but "0002" does not; an empty UserLevelID matches every level.
		Return levelID Like UserLevelID & "*"
	End Function

	Public ReadOnly Property IsAdmin() As Boolean
		Get
			Return (Me.Administrator = "TRUE")
		End Get
	End Property

	Private _branchAccessList As List(Of PMBranch)
	''' <summary>
	''' Set in LoadUser when the user has no level, is an admin, or has a users_branch_access row
	''' with an empty bid.
	''' </summary>
	Private _hasAllBranchAccess As Boolean

	Public ReadOnly Property HasAllBranchAccess() As Boolean
		Get
			Return _hasAllBranchAccess
		End Get
	End Property

	Public Function IsMemberOfBU(ByVal buid As Integer) As Boolean
		' Reading BranchAccessList loads and caches the branch list on first use.
		Return BranchAccessList.Exists(Function(br As PMBranch) br.BUID = buid)
	End Function

	Public ReadOnly Property BUCode() As String
		Get
			If Me.UserLevelID <> "" Then
				' Level labels have the form "BU" + bu_code (see the join in GetBranchAccessList),
				' so a label "BUFR01" yields "FR01"; the check is on the id while the text comes
				' from the label.
				Return Me.UserLevel.Substring(2)
			End If
			Return ""
		End Get
	End Property

	''' <summary>
	''' Filled by LoadUser by looking up the eucc_bu row whose bu_code equals BUCode.
	''' </summary>
	Private _BUid As Integer
	Public ReadOnly Property BUid() As Integer
		Get
			Return _BUid
		End Get
	End Property

   Public Sub LoadUserByLogin(ByVal login As String, ByVal psw As String, ByVal userType As PMUserType)
       ' Rows are matched on both login and user type, and psw is checked only for Application
       ' users; when no row matches, LoadUser throws UserNotExistsException.
       If login Is Nothing Then Throw New ArgumentNullException("login")

       Using conMgr As ConnectionManager = MasterConMgr
           conMgr.OpenConnection()

           Using cmd As DbCommand = conMgr.CreateCommand("SELECT id,whoown,username,password,administrator,settings,authLevel,login,user_type,lastchgdate,sid FROM users WHERE login = @login AND user_type = @user_type")
               CommandAddParameter(cmd, "login", login)
               CommandAddParameter(cmd, "user_type", userType)
               LoadUser(cmd, psw)
           End Using
       End Using
   End Sub

   Private Sub LoadUserByID(ByVal id As Integer, ByVal psw As String)
       Using conMgr As ConnectionManager = MasterConMgr
         conMgr.OpenConnection()

         Using cmd As DbCommand = conMgr.CreateCommand("SELECT id,whoown,username,password,administrator,settings,authLevel,login,user_type,lastchgdate,sid FROM users WHERE id = @id")
             CommandAddParameter(cmd, "id", id)
             LoadUser(cmd, psw)
         End Using
       End Using
   End Sub

   ''' <summary>
   ''' An empty password is passed, so only the NTGroup and WindowsAuthentication checks in
   ''' LoadUser, which compare SIDs, can authenticate a user loaded this way.
   ''' </summary>
   Public Sub LoadUserBySID(ByVal SID As String, ByVal userType As PMUserType)
       If SID Is Nothing Then Throw New ArgumentNullException("SID")

       Using conMgr As ConnectionManager = MasterConMgr
           conMgr.OpenConnection()

           Using cmd As DbCommand = conMgr.CreateCommand("SELECT id,whoown,username,password,administrator,settings,authLevel,login,user_type,lastchgdate,sid FROM users WHERE sid = @sid AND user_type = @user_type")
               CommandAddParameter(cmd, "sid", SID)
               CommandAddParameter(cmd, "user_type", userType)
               LoadUser(cmd, "")
           End Using
       End Using
   End Sub

   ''' <summary>
   ''' Shared by the three loaders, whose SELECT lists have the same column order: 0 id, 1 whoown, 2
   ''' username, 3 password, 4 administrator, 5 settings, 6 authLevel, 7 login, 8 user_type, 9
   ''' lastchgdate, 10 sid.
   ''' </summary>
   Private Sub LoadUser(ByVal cmd As DbCommand, ByVal psw As String)
       ' Reset before anything can throw, so a missing row or a failed lookup leaves the user
       ' unauthenticated.
       _isAuthenticated = False

       Using conMgr As ConnectionManager = MasterConMgr
           conMgr.OpenConnection()

           Using reader As DbDataReader = cmd.ExecuteReader()
               If reader.Read() Then
                   With Me
                       .ID = reader.GetInt32(0)
                       .Login = reader.GetString(7)
                       .UserLevelID = reader.GetString(1)
                       .UserName = reader.GetString(2)
                       .Administrator = reader.GetString(4)
                       ' Admins get the fixed permission value 15 instead of the stored settings
                       ' column; IsAdmin already works because Administrator was assigned on the
                       ' line above.
                       ._userPermissions = CType(If(Me.IsAdmin, 15, reader.GetInt32(5)), PMUserPermission)
                       .AuthLevel = reader.GetInt32(6)
                       .UserType = CType(reader.GetByte(8), PMUserType)
                       ' The password is kept in memory only for Application users; all other
                       ' types hold "".
                       .Password = If(.UserType = PMUserType.Application, reader.GetString(3), "")
                       .SID = CStr(reader("sid"))
                       .LastChgDate = reader.GetDateTime(9)
                   End With
                   ' Closed early because the lookups below send further commands through conMgr
                   ' while this Using block is still open.
                   reader.Close()

                   ' Forcing AuthLevel to 1 makes the Select below clear AccessLevelID, and makes
                   ' HasReadAccessToLevel true for an admin.
                   If Me.IsAdmin Then
                       Me.AuthLevel = 1
                   End If
                   ' Application users match on the plain stored password, NTGroup users on
                   ' membership of the group with this SID, and WindowsAuthentication users when
                   ' the SID equals that of the current Windows identity; any other type is
                   ' rejected.
                   Select Case Me.UserType
                       Case PMUserType.Application
                           _isAuthenticated = (Me.Password = psw)
                       Case PMUserType.NTGroup
                           _isAuthenticated = PMApplication.IsCurrentUserInGroup(Me.SID)
                       Case PMUserType.WindowsAuthentication
                           _isAuthenticated = (Me.SID = ActiveDirectory.CurrentWindowsIdentity.User.Value)
                       Case Else
                           _isAuthenticated = False
                   End Select

                   Me.UserLevel = ""
                   If Me.UserLevelID.Length > 0 Then
                       ' DataUtility.SQLString quotes the id before it is placed in the SQL text.
                       Me.UserLevel = CStr(conMgr.GetScalarValue(String.Format("SELECT label FROM list_tree WHERE source = 'users' AND id = {0}", DataUtility.SQLString(UserLevelID))))
                   End If

                   Me._hasAllBranchAccess = (Me.UserLevelID = "" OrElse Me.IsAdmin OrElse (conMgr.GetScalarValue("select uid from users_branch_access where bid = '' and uid = " & ID.ToString) IsNot Nothing))

                   Me._BUid = CInt(conMgr.ExecuteScalar("select id from eucc_bu where bu_code = " & SQLString(Me.BUCode)))

                   ' Example with UserLevelID "000100020003" (12 characters): AuthLevel 2 keeps 12
                   ' - 4 = 8 characters ("00010002"), 3 keeps "0001", and 5 gives 12 - 16, clamped
                   ' to 0, so AccessLevelID is "".
                   Select Case AuthLevel
                       Case 0
                           Me.AccessLevelID = UserLevelID
                           Me.AccessLevel = UserLevel
                       Case 1
                           Me.AccessLevelID = ""
                           Me.AccessLevel = ""
                       Case Else
                           Me.AccessLevelID = Me.UserLevelID.Substring(0, Math.Max(Me.UserLevelID.Length - (Me.AuthLevel - 1) * 4, 0))
                           Me.AccessLevel = If(Me.AccessLevelID.Length > 0, CStr(PMGlobal.MasterConMgr.GetScalarValue(String.Format("SELECT label FROM list_tree WHERE source = 'users' AND id = {0}", DataUtility.SQLString(Me.AccessLevelID)))), "")
                   End Select

                   ' Empty labels (no level, or AuthLevel 1) are replaced with the
                   ' My.Resources.Tous text, so callers never receive an empty label.
                   If String.IsNullOrEmpty(Me.UserLevel) Then Me.UserLevel = My.Resources.Tous
                   If String.IsNullOrEmpty(Me.AccessLevel) Then Me.AccessLevel = My.Resources.Tous

                   ' Both loaders query by Me.ID, so they must run after ID is read from the row.
                   LoadListPermissions()
                   LoadContactDetails()
               Else
                   ' Raised when no row matches; none of the fields above are changed in that
                   ' case.
                   Throw New UserNotExistsException
               End If
           End Using
       End Using
   End Sub

   ''' <summary>
   ''' The user's email, telephone and comment (users columns of the same names).
   ''' </summary>
   Private Sub LoadContactDetails()
       Using cmd As DbCommand = MasterConMgr.CreateCommand("SELECT email, telephone, comment FROM users WHERE id = @id")
           MasterConMgr.AddParameter(cmd, "@id", DbType.Int32, Me.ID)
           Using reader As DbDataReader = cmd.ExecuteReader()
               ' When no row is found, Email, Telephone and Comment keep their earlier values;
               ' DBNull columns become "" through ToString.
               If reader.Read() Then
                   Me.Email = reader("email").ToString
                   Me.Telephone = reader("telephone").ToString
                   Me.Comment = reader("comment").ToString
               End If
           End Using
       End Using
   End Sub

   ''' <summary>
   ''' Runs inside Save's transaction after the users row is written, so a new user already has its
   ''' identity; Nothing fields are stored as "".
   ''' </summary>
   Private Sub SaveContactDetails(ByVal tran As DbTransaction)
       Using cmd As DbCommand = MasterConMgr.CreateCommand("UPDATE users SET email = @email, telephone = @telephone, comment = @comment WHERE id = @id", tran)
           MasterConMgr.AddParameter(cmd, "@email", DbType.String, 255, If(Me.Email, ""))
           MasterConMgr.AddParameter(cmd, "@telephone", DbType.String, 50, If(Me.Telephone, ""))
           MasterConMgr.AddParameter(cmd, "@comment", DbType.String, 1000, If(Me.Comment, ""))
           MasterConMgr.AddParameter(cmd, "@id", DbType.Int32, Me.ID)
           cmd.ExecuteNonQuery()
       End Using
   End Sub

	Private Sub LoadListPermissions()
		Using cmd As DbCommand = MasterConMgr.CreateCommand(String.Format("SELECT source, settings FROM list_permissions WHERE uid = {0}", Me.ID))
			' Cleared first so that reloading replaces the entries instead of merging them; a
			' repeated source in the table makes Dictionary.Add throw.
			_listPermissions.Clear()

			Using reader As DbDataReader = cmd.ExecuteReader()
				While reader.Read()
					_listPermissions.Add(reader.GetString(0), CType(reader.GetInt32(1), PMListPermission))
				End While
			End Using
		End Using
	End Sub

	Public Function HasUserPermission(ByVal userPerm As PMUserPermission) As Boolean
		' Every requested bit must be set: with permissions 5 (binary 0101), asking for 4 succeeds
		' and asking for 6 fails because 5 And 6 = 4; admins pass every check.
		If Me.IsAdmin OrElse _
		   (_userPermissions And userPerm) = userPerm Then
			Return True
		End If
		Return False
	End Function

	Public Function HasListPermission(ByVal source As String, ByVal listPerm As PMListPermission) As Boolean
		' A non-admin needs an entry for the source, every requested bit in it, and the Projects
		' user permission as well; admins pass for any source, including ones with no entry.
		If Not Me.IsAdmin Then
       If Not _listPermissions.ContainsKey(source) OrElse _
          (_listPermissions(source) And listPerm) <> listPerm OrElse _
          Not HasUserPermission(PMUserPermission.Projects)  Then
         Return False
       End If
		End If
     Return True
	End Function

	Public Sub SetUserPermission(ByVal userPerm As PMUserPermission, ByVal hasPermission As Boolean)
		If hasPermission Then
			' Or sets the given bits and And Not clears them: with 5, granting 2 gives 7 and
			' revoking 4 gives 1; other bits stay unchanged.
			_userPermissions = _userPermissions Or userPerm
		Else
			_userPermissions = _userPermissions And Not (userPerm)
		End If
	End Sub

	Public Sub SetListPermission(ByVal source As String, ByVal listPerm As PMListPermission, ByVal hasPermission As Boolean)
		If hasPermission Then
			' Granting on a source with no entry stores listPerm alone; revoking on a source with
			' no entry does nothing.
			If Not _listPermissions.ContainsKey(source) Then
				_listPermissions.Add(source, listPerm)
			Else
				_listPermissions(source) = _listPermissions(source) Or listPerm
			End If
		Else
			If _listPermissions.ContainsKey(source) Then
				_listPermissions(source) = _listPermissions(source) And Not (listPerm)
			End If
		End If
	End Sub

	''' <summary>
	''' Replaces the whole mask for the source rather than merging it with existing bits.
	''' </summary>
	Public Sub SetListPermissions(ByVal source As String, ByVal listPerms As PMListPermission)
		If Not _listPermissions.ContainsKey(source) Then
			_listPermissions.Add(source, listPerms)
		Else
			_listPermissions(source) = listPerms
		End If
	End Sub

	Public ReadOnly Property UserPermissions() As PMUserPermission
		Get
			Return _userPermissions
		End Get
	End Property

	''' <summary>
	''' Rewrites the user's rows by deleting them all and inserting one per dictionary entry;
	''' running in Save's transaction means either the full set or none of it is committed.
	''' </summary>
	Private Sub SaveListPermissions(ByVal tran As DbTransaction)
		Using cmd As DbCommand = MasterConMgr.CreateCommand(String.Format("DELETE FROM list_permissions WHERE uid = {0}", Me.ID), tran)
			cmd.ExecuteNonQuery()

			cmd.CommandText = "INSERT INTO list_permissions (source, uid, settings) VALUES (?source, ?uid, ?settings)"
			CommandAddParameter(cmd, "uid", Me.ID)

			For Each kvp As KeyValuePair(Of String, PMListPermission) In _listPermissions
				CommandAddParameter(cmd, "source", kvp.Key)
				CommandAddParameter(cmd, "settings", kvp.Value)
				cmd.ExecuteNonQuery()
			Next
		End Using
	End Sub

   ''' <summary>
   ''' Writes the users row, reads back lastchgdate, then saves list permissions and contact
   ''' details, all under one transaction; an exception before Commit leaves the transaction
   ''' disposed without being committed, which rolls it back.
   ''' </summary>
   Public Sub Save()
       Using conMgr As ConnectionManager = MasterConMgr
           conMgr.OpenConnection()
           Using tran As DbTransaction = conMgr.BeginTransaction()
               Using cmd As DbCommand = conMgr.CreateCommand("", tran)
                   ' New users are inserted and the batch returns @@IDENTITY, which ExecuteScalar
                   ' reads below as the new ID.
                   If Me.ID < 0 Then
                       cmd.CommandText = conMgr.GetCommandText("INSERT INTO users (username, password, administrator, location, settings, login, whoown, authLevel, lastchguser, user_type, sid) " & _
                                         "VALUES (?name, ?password, ?administrator, ?location, ?settings,?login,?whoown,?authLevel,?lastchguser,?user_type,?sid);" & _
                                         "SELECT @@IDENTITY as ID")
                       ' whoown and sid are written only on insert; the UPDATE leaves a user's
                       ' level and SID unchanged.
                       CommandAddParameter(cmd, "whoown", Me.UserLevelID)
                       CommandAddParameter(cmd, "sid", SID)
                   Else
                       ' Optimistic concurrency: the row is updated only if lastchgdate still
                       ' equals the value loaded, and the database date function stamps a new one,
                       ' so a second save from a stale copy matches no rows.
                       cmd.CommandText = String.Format("UPDATE users SET username = ?name, login = ?login, password = ?password, settings = ?settings, administrator = ?administrator, location=?location, authLevel=?authLevel, lastchguser=?lastchguser, lastchgdate={0}, user_type=?user_type WHERE id = @id AND lastchgdate = @oldLastChgdate", conMgr.GetDateFncName)
                       CommandAddParameter(cmd, "id", Me.ID)
                       CommandAddParameter(cmd, "oldLastChgdate", LastChgDate)
                   End If
                   CommandAddParameter(cmd, "name", Me.UserName)
                   ' Non-Application users are always stored with an empty password.
                   CommandAddParameter(cmd, "password", If(Me.UserType = PMUserType.Application, Me.Password, ""))
                   CommandAddParameter(cmd, "administrator", Me.Administrator)
                   CommandAddParameter(cmd, "location", "")
                   CommandAddParameter(cmd, "settings", Me.UserPermissions)
                   CommandAddParameter(cmd, "login", Me.Login)
                   CommandAddParameter(cmd, "authLevel", Me.AuthLevel)
                   CommandAddParameter(cmd, "user_type", Me.UserType)
                   CommandAddParameter(cmd, IntCols.lastchguser, LastChgUser)

                   If Me.ID < 0 Then
                       Me.ID = CInt(cmd.ExecuteScalar())
                   Else
                       Dim cnt As Integer = cmd.ExecuteNonQuery()
                       ' Zero rows means the user was changed or deleted since it was loaded.
                       If cnt <> 1 Then Throw New UserChangedException
                   End If

                   ' Reads back the server-assigned lastchgdate so the next Save's concurrency
                   ' check matches this row.
                   cmd.Parameters.Clear()
                   cmd.CommandText = "SELECT lastchgdate FROM users WHERE id = @id"
                   CommandAddParameter(cmd, "id", Me.ID)
                   Me.LastChgDate = CDate(cmd.ExecuteScalar())

                   Me.SaveListPermissions(tran)
                   Me.SaveContactDetails(tran)

                   tran.Commit()
               End Using
           End Using
       End Using
   End Sub

	''' <summary>
	''' Deletes the user's BU access and list permission rows before the users row, in one batch and
	''' one transaction.
	''' </summary>
	Public Shared Sub Delete(ByVal userID As Integer)
		Using conMgr As ConnectionManager = MasterConMgr
			conMgr.OpenConnection()

			Using tran As DbTransaction = conMgr.BeginTransaction
				Using cmd As DbCommand = conMgr.CreateCommand(String.Format("DELETE FROM eucc_projects_bu_access WHERE uid = {0}; " & _
                   "DELETE FROM list_permissions WHERE uid = {0}; " & _
                   "DELETE FROM users WHERE id = {0}", userID), tran)
					cmd.ExecuteNonQuery()
           tran.Commit()
				End Using
			End Using
		End Using
	End Sub

	''' <summary>
	''' Example: AuthLevel 3 can read level 2 or 3 but not 4; AuthLevel 0 reads only level 0, and
	''' level 1 is readable only by admins and AuthLevel 1.
	''' </summary>
	Public Function HasReadAccessToLevel(ByVal level As Integer) As Boolean
		If Me.IsAdmin OrElse AuthLevel = 1 OrElse level = 0 Then ' L'administrateur et le superUser ont accès à tout
			Return True
		End If
		If AuthLevel = 0 OrElse level = 1 Then
			Return False
		End If

		Return (AuthLevel >= level)
	End Function

	Public ReadOnly Property BranchAccessList() As List(Of PMBranch)
		Get
			' Loaded on first access and kept for the object's lifetime; users with all branch
			' access get an empty list without querying.
			If _branchAccessList Is Nothing Then
				If HasAllBranchAccess Then
					_branchAccessList = New List(Of PMBranch)
				Else
					_branchAccessList = GetBranchAccessList(Me.ID, Me.UserLevelID)
				End If
			End If
			Return _branchAccessList
		End Get
	End Property

	''' <summary>
	''' Recomputed on each read: BU codes of the accessible branches that have a BU and grant
	''' UpdateWorkbook to this user.
	''' </summary>
	Public ReadOnly Property CanUpdateWorkbookBUCodeList() As List(Of String)
		Get
			Dim result As New List(Of String)

			For Each br As PMBranch In BranchAccessList
				If br.BUExists AndAlso br.HasListPermission(Me.ID, PMWorkbookPermission.UpdateWorkbook) Then
					result.Add(br.BUCode)
				End If
			Next
			Return result
		End Get
	End Property

	Public Sub PromoteToAdmin(ByVal isAdmin As Boolean)
		' The check uses the application's current user, not this instance; the change is only
		' stored when Save is called.
		If PMGlobal.PMDesc.PMApplication.CurrentUser.IsAdmin Then
			Me.Administrator = If(isAdmin, "TRUE", "")
		Else
			Throw New ApplicationException("Only Admin can promote other users as Admins.")
		End If

	End Sub

   ''' <summary>
   ''' Returns the branches granted through users_branch_access plus every users tree node under
   ''' userLevelID; nodes under the user's own level take their settings from the user's 'projects'
   ''' list permission, others from the branch access row, and 0 when both are missing.
   ''' </summary>
   Public Shared Function GetBranchAccessList(ByVal uid As Integer, ByVal userLevelID As String) As List(Of PMBranch)
       Dim result As New List(Of PMBranch)

       Dim sql As String = <a><![CDATA[
select a.id, a.label, b.id as bu_id, b.bu_name, b.bu_code, isnull(case when a.id like {1} then (select settings from list_permissions where uid = {0} and source='projects') else uba.settings end,0) as settings 
from list_tree a left join eucc_bu b on a.label = 'BU' + b.bu_code 
left join users_branch_access uba on uba.bid = a.id and uba.uid = {0} 
where a.source = 'users' and 
a.id in (select uba.bid from users_branch_access uba 
            where uba.uid = {0} 
         union 
         select lt.id from list_tree lt 
            where lt.source = 'users' and lt.id like {1})
]]></a>.Value

       Using conMgr As ConnectionManager = MasterConMgr
           conMgr.OpenConnection()

           ' {0} is the user id and {1} the quoted pattern userLevelID + "%", so an empty level
           ' gives "%" and matches every users node.
           Using dr As DbDataReader = conMgr.GetDataReader(String.Format(sql, uid, SQLString(userLevelID + "%")))
               While dr.Read
                   If IsDBNull(dr("bu_id")) Then
                       ' A node with no matching eucc_bu row gets BUID -1 and Nothing for the BU
                       ' name and code.
                       result.Add(New PMBranch(dr.GetString(0), dr.GetString(1), -1, Nothing, Nothing, CShort(dr("settings"))))
                   Else
                       result.Add(New PMBranch(dr.GetString(0), dr.GetString(1), dr.GetInt32(2), dr.GetString(3), dr.GetString(4), CShort(dr("settings"))))
                   End If
               End While
           End Using
       End Using
       Return result
   End Function

	Private _BUAccessStringList As String
	Public ReadOnly Property BUAccessStringList() As String
		Get
			If _BUAccessStringList Is Nothing Then
				Dim result As String = ""

				' Joins the BUIDs of branches that have a BU: ids 3 and 7 build ",3,7", and
				' Substring(1) drops the leading comma to give "3,7".
				For Each br As PMBranch In BranchAccessList
                       If br.BUExists Then
                           result &= "," & CStr(br.BUID)
                       End If
				Next

				If result <> "" Then
					Return result.Substring(1)
				Else
					Return ""
				End If
			Else
				Return _BUAccessStringList
			End If
		End Get
	End Property
End Class

Public Class PMUserSettingsLoader
	''' <summary>
	''' Serializes to a temporary file first and copies it over the target only after the write
	''' completes, so a failure midway leaves the existing file untouched; errors go to
	''' HandleGeneralError instead of propagating.
	''' </summary>
	Public Shared Sub Serialize(ByVal us As PMUserSettings, ByVal fileName As String)
		Try
			Dim xs As New System.Xml.Serialization.XmlSerializer(GetType(PMUserSettings))

			'Use a temp file
			Dim tmpFileName As String = System.IO.Path.GetTempFileName
			Using fs As New System.IO.FileStream(tmpFileName, System.IO.FileMode.Create)
         Using sw As New IO.StreamWriter(fs)
           xs.Serialize(sw, us)
         End Using
			End Using

			'Then copy
			IO.File.Copy(tmpFileName, fileName, True)
       CommonUtility.SafeDeleteFile(tmpFileName)
		Catch ex As Exception
			CommonUtility.HandleGeneralError(ex, True, "An error occurred in PM user settings saving.")
		End Try
	End Sub

   ''' <summary>
   ''' A missing file or a null result yields a new PMUserSettings with its field defaults;
   ''' deserialization errors are not caught here.
   ''' </summary>
   Public Shared Function Deserialize(ByVal settingsFile As String) As PMUserSettings
       CommonUtility.WriteToLog("->Load PM user settings")
       Dim profile As PMUserSettings = Nothing

       'deserialize 
       If IO.File.Exists(settingsFile) Then
           CommonUtility.WriteToLog(settingsFile)
           Dim xs As New System.Xml.Serialization.XmlSerializer(GetType(PMUserSettings))
           Using fs As New System.IO.FileStream(settingsFile, IO.FileMode.Open)
             Using sr As New IO.StreamReader(fs)
               profile = CType(xs.Deserialize(sr), PMUserSettings)
               sr.Close()
             End Using
           End Using
       End If

       CommonUtility.WriteToLog("<-Load PM user settings")
       If profile Is Nothing Then
           Return New PMUserSettings
       Else
           Return profile
       End If
   End Function
 End Class

''' <summary>
''' Stored as XML through PMUserSettingsLoader; the public fields become elements, and the
''' initializers supply the defaults used when there is no file yet.
''' </summary>
<Serializable()> _
Public Class PMUserSettings
	Public WhatsNewRead As Boolean
	Public ConnectionConfig_IsDefault As Boolean = True
	Public ConnectionConfig As New PMConfig
	Public LicensingConfig As New PMConfig
	Public DomainSettings As New DomainSettings
	Public ConnectLogin As String
	Public ConnectPassword As String
	''' <summary>
	''' Also controls ShouldSerializeConnectPassword, so turning it off drops the password from the
	''' next saved file.
	''' </summary>
	Public ConnectRemember As Boolean = True
	Public UserType As PMUserType = PMUserType.Application
	Public SplitterDistanceList As New List(Of Integer)
	Public ColumnSettings As New List(Of ColumnSetting)
	Public WindowSettings As New List(Of WindowSetting)
	Public Language As String = "en-US"
   Public PMappLanguage As String = "en"
	Public DisplayTooltips As Boolean = True
   Public DisplayOneListOnly As Boolean = True
   Public CloseListOnSelectData As Boolean
   Public DisplayHasDocument As Boolean
   Public DisplayNumberOfDocuments As Boolean
	Public FullScreenDetail As Boolean
	Public AddDocumentInitialDirectory As String
	Public AddDirectoryInitialDirectory As String
	Public SaveDocumentInitialDirectory As String
	Public AddReportInitialDirectory As String
	Public DefaultFilter As String

	''' <summary>
	''' XmlSerializer writes ConnectPassword only when this is True: a password that the user chose
	''' not to remember is kept for the session and never saved in the file.
	''' </summary>
	Public Function ShouldSerializeConnectPassword() As Boolean
		Return ConnectRemember
	End Function
 End Class

<Serializable()> _
Public Class ColumnSetting
	Public ColumnName As String
	Public Position As Integer
	Public Width As Integer

	''' <summary>
	''' XmlSerializer needs a public parameterless constructor to rebuild the ColumnSettings
	''' entries.
	''' </summary>
	Public Sub New()
	End Sub

	Public Sub New(ByVal name As String, ByVal pos As Integer, ByVal width As Integer)
		Me.ColumnName = name
		Me.Position = pos
		Me.Width = width
	End Sub

	Public Overrides Function ToString() As String
		' For example "Name (Pos: 2)".
		Return String.Format("{0} (Pos: {1})", Me.ColumnName, Me.Position)
	End Function
End Class

 Public Class PMValidationsLoader
   Public Enum DefCol
     Name
     Result
     Type
     Message
   End Enum

   ''' <summary>
   ''' SpreadsheetGear Cells indexes are zero-based, so reading starts at index 2 (the third sheet
   ''' row) and the DefCol members give columns 0 to 3; the language-specific message sits at column
   ''' 3 + language number and falls back to the Message column when empty.
   ''' </summary>
   Public Shared Sub LoadValidations(ByVal validationsSheet As IWorksheet, ByVal validations As Dictionary(Of String, PMValidation))
     Dim type As String
     Dim message As String

     Dim i As Integer = 2
     ' Stops at the first row whose Name cell is empty; a repeated name makes Dictionary.Add
     ' throw.
     While Not validationsSheet.Cells(i, DefCol.Name).Value Is Nothing
       Dim name As String = CStr(validationsSheet.Cells(i, DefCol.Name).Value)

       type = CStr(validationsSheet.Cells(i, DefCol.Type).Value)

       message = CStr(validationsSheet.Cells(i, 3 + PMDesc.GetLanguageNo()).Value)
       If String.IsNullOrEmpty(message) Then
         message = CStr(validationsSheet.Cells(i, DefCol.Message).Value)
       End If

       ' A1-style row references are one-based, so for index i = 2 the text "3:3" selects the same
       ' whole row that the loop just read.
       validations.Add(name, New PMValidation(name, type, message, validationsSheet.Cells((i + 1) & ":" & (i + 1))))
       i += 1
     End While
   End Sub
 End Class

 Public Class PMValidation
   Public Name As String
   Public Type As PMValidationType
   Public Message As String

   Private _defRow As IRange

   Public Sub New(ByVal name As String, ByVal type As String, ByVal message As String, ByVal defRow As IRange)
     With Me
       .Name = name
       ' The sheet's type text is looked up as an enum member named "type_" plus that text, with 0
       ' passed as the third argument.
       .Type = CType(CommonUtility.String2Enum(GetType(PMValidationType), "type_" & type, 0), PMValidationType)
       .Message = message
       ._defRow = defRow
     End With
   End Sub

   Public ReadOnly Property Result() As Boolean
     Get
       ' Read from the sheet on every call, at offset (0, 1) of the stored row, which is the
       ' Result column, so recalculated cells are reflected; the False argument is passed as
       ' String2Boolean's default.
       Return CommonUtility.String2Boolean(CStr(Me._defRow(0, 1).Value), False)
     End Get
   End Property
 End Class

 Public Class TreeViewUtility
   Public Shared Sub GetTreeIDandParentID(ByVal treeKey As String, ByRef treeID As Integer, ByRef parentID As Integer)
     ' Keys have the form "id;parent", so "12;5" gives treeID 12 and parentID 5; a key with any
     ' other number of parts gives -1 for both, and a non-numeric part makes CInt throw.
     Dim ids As String() = treeKey.Split(";"c)
     If ids.Length = 2 Then
       treeID = CInt(ids(0))
       parentID = CInt(ids(1))
     Else
       treeID = -1
       parentID = -1
     End If
   End Sub

   Public Shared Function IsInternalTreeItem(ByVal itemID As Integer) As Boolean
     ' Ids below 1, including the -1 that GetTreeIDandParentID returns for unparsable keys, count
     ' as internal items.
     Return itemID < 1
   End Function
 End Class
