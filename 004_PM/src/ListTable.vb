' A list form that fills a DataTable from one of three sources: members of the Active Directory
' groups in NTAccountGroupNames, saved reports in xlreports, or the current project's embedded
' documents. CalledFromForm decides which branch runs, which SQL is built and which dialog text is
' used. UniqueMode and _isAdmin narrow the owner and type filters. For non-admins, personal report
' files on disk are appended to the report rows. Chunked report bytes are rebuilt into a temporary
' file, and after a report or document is added the list is reloaded through LoadData using the
' selected tree node's Tag.
Imports System.Data.Common
Imports System.DirectoryServices.AccountManagement
Imports System.IO
Imports PM.MainModule
Imports ProMoPlus.Apps

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend Class ListTable
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Group names passed to PMapp.AD.GetNTGroupUsers; their members become the rows of the account
    ''' table.
    ''' </summary>
    Public NTAccountGroupNames As String()
    ''' <summary>
    ''' Cached account table, built on the first fill and only cleared on later fills, so every
    ''' caller receives this same instance and any reference kept from an earlier fill sees its rows
    ''' replaced.
    ''' </summary>
    Private _NTAccountDT As DataTable
    Private components As System.ComponentModel.IContainer
    Friend WithEvents SearchTextBoxToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents btnOpenBlankReportDesigner As Elegant.Ui.Button
    Friend WithEvents btnEditReportInDesigner As Elegant.Ui.Button
    Friend WithEvents btnSearchInAllColumns As Elegant.Ui.Button
    Friend WithEvents btnSearch As Elegant.Ui.Button
    Private bindMgr As System.Windows.Forms.BindingManagerBase
    Private DataV As DataView

    Private CurrentyDraggingTree As Boolean

    Private SQLQuery As String
    ''' <summary>
    ''' When True, owner filters match the passed owner exactly; otherwise they match it as a
    ''' prefix.
    ''' </summary>
    Private UniqueMode As Boolean

    Private LastDisplayedNode As TreeNode
    ''' <summary>
    ''' When True, the report query leaves out document_type 1 rows and personal files on disk are
    ''' not added.
    ''' </summary>
    Private _isAdmin As Boolean
    ''' <summary>
    ''' Selects the Reports or Documents branch in the fill, file-dialog and add logic.
    ''' </summary>
    Private CalledFromForm As ListTableEnum
    Private _editedID As Integer
    Private _searchInAllColumns As Boolean

    ''' <summary>
    ''' Builds the account table from the group members, keeping only users whose chosen column
    ''' contains filterToUse case-insensitively; dt receives the cached table.
    ''' </summary>
    Private Sub FillNTAccountDataTable(filterColumn As String, filterToUse As String, ByRef dt As DataTable)
        If _NTAccountDT Is Nothing Then
            _NTAccountDT = New DataTable()
            With _NTAccountDT.Columns
                .Add("id", GetType(Integer))
                .Add("login", GetType(String))
                .Add("name", GetType(String))
                .Add("email", GetType(String))
                .Add("displayname", GetType(String))
                .Add("description", GetType(String))
                .Add("employeeid", GetType(String))
                .Add("enabled", GetType(Boolean))
                .Add("givenname", GetType(String))
                .Add("lastlogon", GetType(DateTime))
                .Add("middlename", GetType(String))
                .Add("surname", GetType(String))
                .Add("voicetelephonenumber", GetType(String))
                .Add("Lnumber", GetType(String))
                .Add("FieldsDisplayed", GetType(String))
            End With
        Else
            _NTAccountDT.Rows.Clear()
        End If
        dt = _NTAccountDT
        Dim users As List(Of UserPrincipal) = PMapp.AD.GetNTGroupUsers(NTAccountGroupNames, False)
        Dim index As Integer = 1
        ' A null or empty filter keeps every user; the column name is only sanitized when a filter
        ' is applied.
        Dim noFilter As Boolean = String.IsNullOrEmpty(filterToUse)
        If Not noFilter Then
            ' Wraps the lower-cased text for Like, e.g. "smi" becomes "*smi*", which matches the
            ' login "jsmith".
            filterToUse = "*" & filterToUse.ToLower() & "*"
            filterColumn = PMDescriptor.SanitizeColumnName(filterColumn)
        End If
        For Each user As UserPrincipal In users
            Dim login As String = user.SamAccountName
            ' Starts as True when unfiltered; a null property value never matches a filter.
            Dim matches As Boolean = noFilter
            If Not noFilter Then
                Select Case filterColumn
                    Case "login"
                        matches = login.ToLower() Like filterToUse
                    Case "name"
                        matches = user.Name IsNot Nothing AndAlso user.Name.ToLower() Like filterToUse
                    Case "email"
                        matches = user.EmailAddress IsNot Nothing AndAlso user.EmailAddress.ToLower() Like filterToUse
                    Case "displayname"
                        matches = user.DisplayName IsNot Nothing AndAlso user.DisplayName.ToLower() Like filterToUse
                    Case "description"
                        matches = user.Description IsNot Nothing AndAlso user.Description.ToLower() Like filterToUse
                    Case "employeeid"
                        matches = user.EmployeeId IsNot Nothing AndAlso user.EmployeeId.ToLower() Like filterToUse
                    Case "enabled"
                        ' The nullable Boolean turns into "True" or "False", so a filter such as
                        ' "tru" keeps enabled accounts.
                        matches = user.Enabled.HasValue AndAlso user.Enabled.ToString().ToLower() Like filterToUse
                    Case "givenname"
                        matches = user.GivenName IsNot Nothing AndAlso user.GivenName.ToLower() Like filterToUse
                    Case "lastlogon"
                        matches = user.LastLogon.HasValue AndAlso user.LastLogon.ToString().ToLower() Like filterToUse
                    Case "middlename"
                        matches = user.MiddleName IsNot Nothing AndAlso user.MiddleName.ToLower() Like filterToUse
                    Case "surname"
                        matches = user.Surname IsNot Nothing AndAlso user.Surname.ToLower() Like filterToUse
                    Case "voicetelephonenumber"
                        matches = user.VoiceTelephoneNumber IsNot Nothing AndAlso user.VoiceTelephoneNumber.ToLower() Like filterToUse
                    ' An unrecognised column name keeps every user instead of dropping them all.
                    Case Else
                        matches = True
                End Select
            End If
            If matches Then
                ' Ids count from 1 over kept users only, so they stay consecutive. The login fills
                ' both the login and Lnumber columns, and FieldsDisplayed is left empty.
                dt.Rows.Add(index, login, user.Name, user.EmailAddress, user.DisplayName, user.Description, user.EmployeeId, user.Enabled, user.GivenName, user.LastLogon, user.MiddleName, user.Surname, user.VoiceTelephoneNumber, login, "")
                index += 1
            End If
        Next
    End Sub

    Private Sub FillReportsDataTable(PassedFilter As String, FillTree As Boolean, filterToUse As String, ByRef dt As DataTable)
        ' In Documents mode a focused project row is required; with no focused row (-1) the method
        ' returns without assigning dt.
        If CalledFromForm = ListTableEnum.Documents Then
            TheDocIdentifier = 0
            If CType(Outl.dgMain, DevExpress.XtraGrid.Views.Base.ColumnView).FocusedRowHandle = -1 Then
                Exit Sub
            End If
            TheDocIdentifier = Outl.CurrentProjectID
        End If
        Dim query As String
        ' Unless UniqueMode is set, "%" is appended for a prefix match, e.g. owner "0001" becomes
        ' LIKE '0001%'.
        Dim ownerFilter As String = String.Format(" AND t.whoown LIKE {0}", SQLString(PassedFilter & If(UniqueMode, "", "%")))
        Dim typeFilter As String = If(_isAdmin, " AND t.document_type <> 1", "")
        If CalledFromForm = ListTableEnum.Reports Then
            ' Report ids 1 and 2 take localized names, and types 1 to 3 are mapped to labels.
            ' IsNullFncName provides the connection's null-replacement function for the tree
            ' label. Only rows with reportchunk 0 or 1 are read, so the later chunks of a report
            ' stored across several rows do not appear as extra entries.
            query = String.Format("SELECT t.id, t.number as Lnumber, CASE t.id WHEN 1 THEN {6} WHEN 2 THEN {7} ELSE t.reportname END as ItemName, {8}(tr.label, {2}) as ltlabel, t.whoown, t.reportname as FieldsDisplayed, t.document_type, CASE t.document_type WHEN 1 THEN {3} WHEN 2 THEN {4} WHEN 3 THEN {5} ELSE 'N/A' END AS TYPENAME, creationdate, lastchguser FROM xlreports t LEFT JOIN list_tree tr ON tr.source = 'xlreports' AND tr.id = t.whoown WHERE t.reportchunk in (0,1) {0} {1} ORDER BY t.document_type, t.reportname", ownerFilter, typeFilter, SQLString(My.Resources.Tous), SQLString(My.Resources.Natif), SQLString(My.Resources.Partage), SQLString(My.Resources.Personnel), SQLString(My.Resources.ReportAllColumnsAsDisplayed), SQLString(My.Resources.ReportBuiltInSample), MasterConMgr.IsNullFncName())
        Else
            ' Documents are limited to the current project through estimatenumber, and types 4 to
            ' 6 are mapped to labels.
            query = String.Format("SELECT t.id, t.number as Lnumber, t.filename as ItemName, {5}(tr.label, {2}) as ltlabel, t.whoown, t.filepath, t.username, t.date, t.filename as FieldsDisplayed, t.document_type, CASE t.document_type WHEN 4 THEN {3} WHEN 5 THEN {4} WHEN 6 THEN {6} ELSE 'N/A' END AS TYPENAME FROM embededdocuments t LEFT JOIN list_tree tr ON tr.source = 'embededdocuments' AND tr.id = t.whoown WHERE t.reportchunk in (0,1) AND t.estimatenumber = {0} {1} ORDER BY t.document_type, t.filename", SQLString(TheDocIdentifier), ownerFilter, SQLString(My.Resources.Tous), SQLString(My.Resources.Document), SQLString(My.Resources.Lien), MasterConMgr.IsNullFncName(), SQLString(My.Resources.DocumentTypeLinkToDirectory))
        End If
        dt = MasterConMgr.GetDataTableFromAdapter(query)
        If CalledFromForm = ListTableEnum.Reports AndAlso Not _isAdmin Then
            ' Disk files belong to owner "0001", so they are added only when that owner passes the
            ' filter: an empty filter in prefix mode gives "*" and matches, while "0002" does not.
            If "0001" Like PassedFilter & If(UniqueMode, "", "*") Then
                ' Creates the folder so that GetFiles does not fail on a missing directory.
                If Not Directory.Exists(PMapp.GetPMappReportsDirectory()) Then
                    Directory.CreateDirectory(PMapp.GetPMappReportsDirectory())
                End If
                ' Looks only at the top level for Excel (*.xls*) and .mrt files.
                Dim files As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(PMapp.GetPMappReportsDirectory(), FileIO.SearchOption.SearchTopLevelOnly, "*.xls*", "*.mrt")
                For Each reportFile As String In files
                    Dim reportFileName As String = Path.GetFileName(reportFile)
                    If reportFileName.ToLower() Like "*" & filterToUse.ToLower() & "*" Then
                        ' Id -1 marks a row that has no database record. The values fill the first
                        ' eight columns by position, with document_type 3 and the personal label.
                        dt.Rows.Add("-1", "", reportFileName, My.Resources.Personnel, "0001", reportFileName, 3, My.Resources.Personnel)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Joins every stored chunk of the named report into one temporary file and returns its path,
    ''' or "" when no row exists.
    ''' </summary>
    Private Function GetFileFromDataBaseReports(rptFileName As String) As String
        Using conMgr As LorsaTro.Data.ConnectionManager = MasterConMgr
            conMgr.OpenConnection()
            ' Ordering by reportchunk lets plain concatenation rebuild the bytes in their original
            ' order.
            Using cmd As DbCommand = conMgr.CreateCommand(String.Format("SELECT * FROM xlreports WHERE reportname = {0} ORDER BY reportchunk ASC", SQLString(rptFileName)))
                Using adapter As DbDataAdapter = conMgr.CreateDataAdapter()
                    Dim table As New DataTable()
                    adapter.SelectCommand = cmd
                    adapter.Fill(table)
                    If table.Rows.Count = 0 Then
                        MsgBox(My.Resources.INFO285, MsgBoxStyle.Exclamation, My.Resources.INFO286)
                        Return ""
                    End If
                    Dim totalSize As Integer = 0
                    Dim buffer As Byte()
                    Dim position, i As Integer
                    Dim tempFile As String
                    For rowIndex As Integer = 0 To table.Rows.Count - 1
                        Dim chunk As Byte() = CType(table.Rows(rowIndex)("datareport"), Byte())
                        ' UBound + 1 is the chunk length; chunks of 4 and 3 bytes give a totalSize
                        ' of 7.
                        totalSize = totalSize + UBound(chunk, 1) + 1
                    Next
                    ' VB array bounds are inclusive, so this allocates totalSize + 1 bytes; only
                    ' the first totalSize bytes are written to the file.
                    buffer = New Byte(totalSize) {}
                    position = 0
                    For rowIndex As Integer = 0 To table.Rows.Count - 1
                        Dim chunk As Byte() = CType(table.Rows(rowIndex)("datareport"), Byte())
                        For i = 0 To UBound(chunk, 1)
                            buffer(position) = chunk(i)
                            position += 1
                        Next
                    Next
                    ' The database connection is closed before the file is written.
                    conMgr.CloseConnection(False)
                    ' The temp name is built from the report's base name plus "_" and keeps its
                    ' extension, so the file opens with the matching application.
                    tempFile = LorsaTro.Common.CommonUtility.GetQdvTempFileName(Path.GetExtension(rptFileName), "QDVTempFiles", Path.GetFileNameWithoutExtension(rptFileName) & "_", False)
                    Using stream As New FileStream(tempFile, FileMode.OpenOrCreate, FileAccess.Write)
                        stream.Write(buffer, 0, totalSize)
                        stream.Close()
                    End Using
                    Return tempFile
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Lets a user with Add permission pick one existing file, stores it as a report or document,
    ''' and reloads the list.
    ''' </summary>
    Private Sub AddReportOrDoc()
        Dim selectedFile As String
        Dim added As Boolean
        If PermissionGranted(_listTableName, PMListPermission.Add, True) Then
            With OpenFileDialog1
                If CalledFromForm = ListTableEnum.Documents Then
                    .Title = My.Resources.INFO268
                    .Filter = My.Resources.INFO270
                Else
                    .Title = My.Resources.INFO269
                    .Filter = My.Resources.INFO271
                End If
                .FileName = ""
                .ShowHelp = False
                .Multiselect = False
                .CheckFileExists = True
                ' Reports and documents each remember their own last-used folder in user settings.
                .InitialDirectory = If(CalledFromForm = ListTableEnum.Documents, PMapp.UserSettings.AddDocumentInitialDirectory, PMapp.UserSettings.AddReportInitialDirectory)
                If .ShowDialog() = DialogResult.OK Then
                    selectedFile = OpenFileDialog1.FileName
                    If Not String.IsNullOrEmpty(selectedFile) Then
                        ' For reports, a file picked from the ProMoPlus folder under
                        ' ApplicationData is rejected. The folder paths are trimmed and
                        ' upper-cased before comparison.
                        If CalledFromForm <> ListTableEnum.Documents AndAlso UCase(Trim(GetPath(selectedFile))) = UCase(Trim(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\ProMoPlus\")) Then
                            MsgBox(String.Format(My.Resources.INFO272, GetPath(selectedFile)), MsgBoxStyle.Exclamation)
                            Return
                        End If
                        If CalledFromForm = ListTableEnum.Reports Then
                            PMapp.UserSettings.AddReportInitialDirectory = Path.GetDirectoryName(selectedFile)
                            ' Reports count as added whatever AddReport does, while documents
                            ' depend on AddDocument's Boolean result.
                            AddReport(selectedFile)
                            added = True
                        ElseIf CalledFromForm = ListTableEnum.Documents Then
                            PMapp.UserSettings.AddDocumentInitialDirectory = Path.GetDirectoryName(selectedFile)
                            added = AddDocument(selectedFile)
                        End If
                        If added Then
                            ' Needs a selected tree node, whose Tag is passed as the reload
                            ' filter.
                            LoadData(CStr(TreeView1.SelectedNode.Tag), False, String.Empty, False)
                        End If
                    End If
                End If
            End With
        End If
    End Sub

End Class
