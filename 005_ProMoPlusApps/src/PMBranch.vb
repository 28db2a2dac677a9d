' Pairs a user-tree branch with a business unit and keeps per-user list permissions for that unit
' within one project. LoadListPermissions reads the all-users flag and, when it is off, each
' user's permission flags. HasListPermission answers checks and SetListPermission edits flags in
' memory. SaveListPermissions writes them back inside a transaction the caller supplies. After
' every load and save, ApplyChanges snapshots the state, so RevertChanges can return to it, and
' _isChanged marks edits since then. GetBranchUsers lists users who belong to the branch or are
' granted access to it.
Imports System.Data
Imports System.Data.Common

Public Class PMBranch
    Public TreeID As String
    Public TreeLabel As String
    Public UserBranchExists As Boolean
    Public BUID As Integer
    Public BUCode As String
    Public BUName As String
    Public BUExists As Boolean


    Public AllUsersAccess As Boolean = True
    ''' <summary>
    ''' Snapshot of _listPermissions taken by ApplyChanges; RevertChanges restores from it.
    ''' </summary>
    Dim _originalListPermissions As New Dictionary(Of Integer, PMWorkbookPermission)
    Dim _listPermissions As New Dictionary(Of Integer, PMWorkbookPermission)
    Dim _originalAllUsersAccess As Boolean = True
    Dim _listPermissionsLoaded As Boolean
    Dim _isChanged As Boolean
    Dim _settings As Short

    Public Sub New(ByVal treeid As String, ByVal treelabel As String, ByVal buid As Integer, ByVal buname As String, ByVal bucode As String, ByVal settings As Short)
        With Me
            .TreeID = treeid
            .TreeLabel = treelabel
            .BUID = buid
            .BUName = buname
            .BUCode = bucode
            ' A branch exists when the tree id is non-empty, and a BU exists when buid is 0 or
            ' more, so -1 means no business unit.
            .UserBranchExists = Not String.IsNullOrEmpty(treeid)
            .BUExists = (buid > -1)
        End With
        Me._settings = settings
    End Sub

    Public ReadOnly Property IsPermissionChanged() As Boolean
        Get
            Return _isChanged
        End Get
    End Property
    Public ReadOnly Property IsPermissionLoaded() As Boolean
        Get
            Return _listPermissionsLoaded
        End Get
    End Property

    ''' <summary>
    ''' Settings of a branch
    ''' This is for future usage purpose: to porvide the ability to save user preferences
    ''' </summary>
    Public Property Settings() As Short
        Get
            Return _settings
        End Get
        Set(ByVal value As Short)
            Me._settings = value
        End Set
    End Property

    ''' <summary>
    ''' With uid -1 every user's permission row is loaded; with a real uid only that user's row is
    ''' loaded.
    ''' </summary>
    Public Sub LoadListPermissions(ByVal pid As Integer, ByVal uid As Integer)
        _listPermissions.Clear()
        Using cmd As IDbCommand = MasterConMgr.CreateCommand(String.Format("select all_bu_users_access from eucc_projects_bu where bu_id = {0} and pid = {1}", BUID, pid))
            ' When the query finds no project/BU row, ExecuteScalar gives Nothing and the default
            ' True applies, so everyone has access.
            AllUsersAccess = CBool(If(cmd.ExecuteScalar(), True))
            If Not AllUsersAccess Then
                cmd.CommandText = String.Format("SELECT uid, settings FROM eucc_projects_bu_access WHERE  bu_id = {0} and pid = {1}{2}", BUID, pid, If(uid > -1, " and uid = " & uid.ToString(), ""))
                Using reader As IDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        ' Keys are user ids and values are flag sets; a second row for the same
                        ' uid would make Add throw.
                        _listPermissions.Add(reader.GetInt32(0), DirectCast(reader.GetInt32(1), PMWorkbookPermission))
                    End While
                End Using
            End If
        End Using
        ' Snapshotting after the load makes the database state the point RevertChanges returns to.
        ApplyChanges()
        _listPermissionsLoaded = True
        _isChanged = False
    End Sub

    Public Sub LoadListPermissions(ByVal pid As Integer)
        LoadListPermissions(pid, -1)
    End Sub

    ''' <summary>
    ''' With all-users access on, every source passes. Otherwise the source needs an entry holding
    ''' every requested bit: stored 3 with listPerm 1 gives 3 And 1 = 1, which passes; listPerm 4
    ''' gives 0 &lt;&gt; 4, which fails.
    ''' </summary>
    Public Function HasListPermission(ByVal source As Integer, ByVal listPerm As PMWorkbookPermission) As Boolean
        If Not AllUsersAccess Then
            If _
                Not _listPermissions.ContainsKey(source) _
                OrElse (_listPermissions(source) And listPerm) <> listPerm _
                Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Granting ORs the bits into an existing entry or adds a new entry. Revoking clears bits but
    ''' keeps the entry, even at 0, so the cleared value is saved later. Revoking for an unknown
    ''' source changes nothing.
    ''' </summary>
    Public Sub SetListPermission(ByVal source As Integer, ByVal listPerm As PMWorkbookPermission, ByVal hasPermission As Boolean)
        _isChanged = True
        If hasPermission Then
            If Not _listPermissions.ContainsKey(source) Then
                _listPermissions.Add(source, listPerm)
            Else
                _listPermissions(source) = _listPermissions(source) Or listPerm
            End If
        Else
            If _listPermissions.ContainsKey(source) Then
                _listPermissions(source) = _listPermissions(source) And Not listPerm
            End If
        End If
    End Sub

    ''' <summary>
    ''' With all-users access on, the per-user rows are deleted and the flag is set to 1. Otherwise
    ''' the flag is set to 0 and each in-memory entry is upserted, all within tran.
    ''' </summary>
    Public Sub SaveListPermissions(ByVal conMgr As LorsaTro.Data.ConnectionManager, ByVal pid As Integer, ByVal tran As DbTransaction)
        If AllUsersAccess Then
            Using cmd As DbCommand = MasterConMgr.CreateCommand(String.Format("DELETE FROM eucc_projects_bu_access WHERE bu_id = {0} and pid = {1}", BUID, pid), tran)
                cmd.ExecuteNonQuery()
                cmd.CommandText = String.Format("update eucc_projects_bu set all_bu_users_access = 1 where bu_id = {0} and pid = {1}", BUID, pid)
                cmd.ExecuteNonQuery()
            End Using
        Else
            Using cmd As DbCommand = MasterConMgr.CreateCommand(String.Format("update eucc_projects_bu set all_bu_users_access = 0 where bu_id = {0} and pid = {1}", BUID, pid), tran)
                Dim updres As Integer = cmd.ExecuteNonQuery()
                ' Per-user rows are written only when the project/BU row exists, that is, when the
                ' flag update touched at least one row.
                If updres > 0 Then
                    cmd.CommandText = "update eucc_projects_bu_access set settings = @settings where pid = @pid and bu_id = @bu_id and uid = @uid"
                    conMgr.AddParameter(cmd, "@bu_id", DbType.Int32, BUID)
                    conMgr.AddParameter(cmd, "@pid", DbType.Int32, pid)
                    ' The -1 values are placeholders that each loop pass overwrites.
                    conMgr.AddParameter(cmd, "@uid", DbType.Int32, -1)
                    conMgr.AddParameter(cmd, "@settings", DbType.Int32, -1)
                    For Each listPerm As KeyValuePair(Of Integer, PMWorkbookPermission) In _listPermissions
                        cmd.Parameters("@uid").Value = listPerm.Key
                        cmd.Parameters("@settings").Value = CInt(listPerm.Value)
                        ' No row was updated, so the row is inserted, and the text is then set
                        ' back to the update for the next entry.
                        If cmd.ExecuteNonQuery() = 0 Then
                            cmd.CommandText = "INSERT INTO eucc_projects_bu_access (bu_id, pid, uid, settings) values (@bu_id, @pid, @uid, @settings)"
                            cmd.ExecuteNonQuery()
                            cmd.CommandText = "update eucc_projects_bu_access set settings = @settings where pid = @pid and bu_id = @bu_id and uid = @uid"
                        End If
                    Next
                End If
            End Using
        End If
        ' The saved state becomes the new revert point.
        ApplyChanges()
        _isChanged = False
    End Sub

    ''' <summary>
    ''' Tree ids are built from 4-character segments, so the loop collects the id and each ancestor
    ''' by dropping 4 characters at a time. For example, "00010002" gives '', "00010002" and "0001",
    ''' each passed through SQLString. With accessibleBy True, the query returns non-administrator
    ''' users owned by any of those nodes, or granted access to this branch or to a blank branch id,
    ''' ordered by username. With accessibleBy False, it returns only users whose owner is exactly
    ''' this node, ordered by login. Without a user branch the list is empty.
    ''' </summary>
    Public Function GetBranchUsers(ByVal accessibleBy As Boolean) As List(Of PMUser)
        Dim bulist As New List(Of PMUser)
        If UserBranchExists Then
            Dim strFields As String = TreeID
            ' Starting with '' keeps the IN list non-empty even for ids shorter than 4 characters.
            Dim strTreeID As String = "''"
            While strFields.Length >= 4
                strTreeID = strTreeID & ", " & SQLString(strFields)
                strFields = strFields.Substring(0, strFields.Length - 4)
            End While
            Using conMgr As LorsaTro.Data.ConnectionManager = MasterConMgr
                conMgr.OpenConnection()
                Dim strSQL As String = If(accessibleBy, String.Format("select p.id from users p where (p.whoown in ({0}) or p.id in (select uid from users_branch_access uba where uba.bid = {1} or uba.bid = '')) and p.administrator<>'TRUE' order by p.username", strTreeID, SQLString(TreeID)), String.Format("select p.id from users p join list_tree tr on tr.id = p.whoown and tr.source = 'users' where tr.id = {0} order by login", LorsaTro.Data.DataUtility.SQLString(TreeID)))
                Using dt As DataTable = conMgr.GetDataTable2(strSQL)
                    For Each dr As DataRow In dt.Rows
                        bulist.Add(New PMUser(CInt(dr("id"))))
                    Next
                End Using
            End Using
        End If
        Return bulist

    End Function

    Public Sub ApplyChanges()
        ' Copies the dictionary, so later edits to _listPermissions do not change the snapshot.
        _originalListPermissions = New Dictionary(Of Integer, PMWorkbookPermission)(_listPermissions)
        _originalAllUsersAccess = AllUsersAccess
    End Sub
    Public Sub RevertChanges()
        ' Takes the snapshot object itself; ApplyChanges then makes a fresh copy as the new
        ' snapshot, so the two never share one dictionary.
        _listPermissions = _originalListPermissions
        AllUsersAccess = _originalAllUsersAccess
        ApplyChanges()
    End Sub
    ''' <summary>
    ''' Use to display a branch in a ListBox
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.TreeLabel & " (" & Me.BUCode & ")"
    End Function


    Public Shared Function GetBUBranch(ByVal conMgr As LorsaTro.Data.ConnectionManager, ByVal buid As Integer) As PMBranch
        ' The left join still returns a BU that has no tree node labelled 'BU' plus its code; that
        ' row has a null tree id.
        Using reader As IDataReader = conMgr.GetDataReader(String.Format("select lt.id, lt.label, b.id as bu_id, b.bu_name, b.bu_code from eucc_bu b left join list_tree lt on lt.source = 'users' and lt.label = 'BU' + b.bu_code where b.id = {0}", buid))
            If reader.Read() Then
                Return GetBUBranch(reader)
            Else
                Return Nothing
            End If
        End Using
    End Function
    ''' <summary>
    ''' Expects columns in the order id, label, bu_id, bu_name, bu_code. A null id gives a branch
    ''' whose UserBranchExists is False. Settings always starts at 0.
    ''' </summary>
    Public Shared Function GetBUBranch(ByVal dr As IDataReader) As PMBranch
        If IsDBNull(dr("id")) Then
            Return New PMBranch(Nothing, Nothing, dr.GetInt32(2), dr.GetString(3), dr.GetString(4), 0)
        Else
            Return New PMBranch(dr.GetString(0), dr.GetString(1), dr.GetInt32(2), dr.GetString(3), dr.GetString(4), 0)
        End If
    End Function

End Class
