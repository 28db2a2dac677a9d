Imports System.Data.Common
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization
Imports ProMoPlus.Apps
Imports ProMoPlus.Common

Namespace Global.ProMoPlusMonitor
    ''' <summary>
    ''' The ProMo+ monitoring service: Init opens the PM database of the settings file, each Execute
    ''' scans the project history (projects_history, written by the change tracking trigger) and the
    ''' Excel Editor workbook statuses, runs the PM actions that the changes call for and mails the
    ''' users concerned.
    ''' </summary>
    Public Class PMService
        Implements IDisposable

        ''' <summary>
        ''' PMAction.Type is compared with these two values, and that picks which scan in Execute
        ''' can run the action.
        ''' </summary>
        Public Const ProjectChange As String = "PROJECT"
        Public Const ExcelEditorChange As String = "EXCEL_EDITOR"

        ''' <summary>
        ''' Raised for every mail attempt, also when SendEmails is False or no recipient was found;
        ''' success then stays False.
        ''' </summary>
        Public Event PMEmailSent(type As String, sendTo As List(Of String), sendCC As List(Of String), subject As String, body As String, success As Boolean, isAdminEmail As Boolean)
        Public Event PMUsersImport(importedUsersCount As Integer, NTusersNotFound As String)
        ''' <summary>
        ''' These events are Shared, so a handler receives them from address resolution in every
        ''' instance.
        ''' </summary>
        Public Shared Event NTUserNotFound(login As String)
        Public Shared Event NTUserEmailAddressNotFound(login As String)
        Public Shared Event MissingEmailAddress(formula As String)

        ''' <summary>
        ''' Init reads this file with mustExist True, so a missing file fails there; the domain
        ''' settings helpers accept a missing file.
        ''' </summary>
        Public Shared Property SettingsFileName As String = LorsaTro.Common.CommonUtility.ApplicationStartupPath() & "\PMPServiceSettings.xml"

        Private _settings As New PMServiceSettings
        Private _PMapp As PMApplication
        ''' <summary>
        ''' Highest history_id already handled; Execute reads only rows above it, so each history
        ''' row is handled once per instance.
        ''' </summary>
        Private _lastHistoryID As Integer
        ''' <summary>
        ''' Last seen status per WorkbookKey; it is filled in Init, so the statuses that already
        ''' exist at start trigger no action.
        ''' </summary>
        Private _workbookStatus As New Dictionary(Of String, Integer)
        ''' <summary>
        ''' Write time of the users workbook at the last import attempt; starting at Date's default,
        ''' the first Execute imports any existing file.
        ''' </summary>
        Private _usersImportDate As Date

        ''' <summary>
        ''' With False no mail goes out, but PMEmailSent is still raised with success False.
        ''' </summary>
        Public Property SendEmails As Boolean = True
        Public ReadOnly Property ProjectHistoryInstalled As Boolean
        Public ReadOnly Property ExcelEditorHistoryInstalled As Boolean
        ''' <summary>
        ''' Newest lastchgdate read from the history, or the scan time of the last workbook status
        ''' change; stays 1/1/1900 until a change is seen.
        ''' </summary>
        Public ReadOnly Property LastChangeDate As Date = #1/1/1900#
        Public ReadOnly Property PMWorkingDirectory As String

        Public ReadOnly Property PMActions As List(Of PMAction)
            Get
                Return _settings.PMActions
            End Get
        End Property

        Public ReadOnly Property PMMessages As List(Of PMMessage)
            Get
                Return _settings.PMMessages
            End Get
        End Property

        Public ReadOnly Property EmailConfig As PMEmailConfig
            Get
                Return _settings.EmailConfig
            End Get
        End Property

        Public ReadOnly Property PMAdminEmail As String
            Get
                Return _settings.PMAdminEmail
            End Get
        End Property

        ''' <summary>
        ''' The PM database's connection, decrypted for display.
        ''' </summary>
        Public ReadOnly Property ConnectionConfig As PMConfig
            Get
                ' Needs Init to have set _PMapp. The stored fields are encrypted, so decrypted
                ' copies go into a new object and the stored one is left as it is; the password is
                ' not copied.
                Dim cfg As PMConfig = _PMapp.UserSettings.ConnectionConfig
                Return New PMConfig With {.DatabaseType = cfg.DatabaseType, .Remote_Address = LorsaTro.Common.Crypto.DecryptData(cfg.Remote_Address),
                    .Remote_Database = LorsaTro.Common.Crypto.DecryptData(cfg.Remote_Database), .Remote_Login = LorsaTro.Common.Crypto.DecryptData(cfg.Remote_Login),
                    .WindowsAuthentication = cfg.WindowsAuthentication}
            End Get
        End Property

        ''' <summary>
        ''' Must run once before Execute. It loads the settings, builds the PMapp, sets the log
        ''' file, connects, then records the current history position and workbook statuses as the
        ''' starting point.
        ''' </summary>
        Public Sub Init()
            _settings = LoadSettings(SettingsFileName, True)
            Dim cfg As PMConfig = _settings.ConnectionConfig
            ' A missing PMapp is created only when the settings carry a connection; the
            ' PMApplication for that name is constructed in both cases.
            If cfg IsNot Nothing AndAlso Not PMApplication.PMappExists(_settings.PMappName) Then
                PMApplication.CreatePMApp(_settings.PMappName)
            End If
            _PMapp = New PMApplication(_settings.PMappName)
            If cfg IsNot Nothing Then
                ' Remote_Replicate False marks the plain-text fields of the settings file; they
                ' are encrypted once and the flag is set, so the PMapp receives them in the
                ' encrypted form it keeps.
                If Not cfg.Remote_Replicate Then
                    cfg.Remote_Address = LorsaTro.Common.Crypto.EncryptData(cfg.Remote_Address)
                    cfg.Remote_Database = LorsaTro.Common.Crypto.EncryptData(cfg.Remote_Database)
                    cfg.Remote_Login = LorsaTro.Common.Crypto.EncryptData(cfg.Remote_Login)
                    cfg.Remote_Password = LorsaTro.Common.Crypto.EncryptData(cfg.Remote_Password)
                    cfg.Remote_Replicate = True
                End If
                _PMapp.UserSettings.ConnectionConfig = cfg
            End If
            ' Directory.CreateDirectory does nothing when the directory exists already.
            _PMWorkingDirectory = If(String.IsNullOrEmpty(_settings.PMWorkingDirectory), _PMapp.GetPMappDirectory(), _settings.PMWorkingDirectory)
            Directory.CreateDirectory(_PMWorkingDirectory)
            ' From here on, the shared log, which EmailService also writes to, goes to PM_log.txt
            ' in the working directory.
            ProMoPlus.Common.CommonUtility.C_LOG_FILE = _PMWorkingDirectory & "\PM_log.txt"

            ' The directory settings are applied before the connection is created and
            ' PMApplication.Init runs.
            _PMapp.InitActiveDirectory(_settings.DomainSettings)
            _PMapp.CreatePMAppConnection()
            _PMapp.Init()

            Dim con As LorsaTro.Data.ConnectionManager = _PMapp.ConMgr
            con.OpenConnection()
            ' History is used only when the table exists and the settings table holds
            ' CHANGE_TRACKING_ENABLED = 1; otherwise Execute skips the history scan.
            _ProjectHistoryInstalled = con.TableExists(HistoryTableName) AndAlso
                GetTable("select variablevalue from settings where variablename = @p0 and variablevalue = 1", "CHANGE_TRACKING_ENABLED").Rows.Count > 0
            _ExcelEditorHistoryInstalled = _PMapp.UCCEnabled AndAlso con.TableExists("eucc_projects")
            ' Only the changes made from now on are reported.
            If _ProjectHistoryInstalled Then
                ' The aggregates always return one row; on an empty table both values are DBNull,
                ' so _lastHistoryID stays 0 and LastChangeDate keeps 1/1/1900.
                Dim last As DataRow = GetTable("select max(history_id), max(lastchgdate) from " & HistoryTableName).Rows(0)
                _lastHistoryID = If(IsDBNull(last(0)), 0, CInt(last(0)))
                If Not IsDBNull(last(1)) Then _LastChangeDate = CDate(last(1))
            End If
            If _ExcelEditorHistoryInstalled Then
                ' Example keys: project 12's own workbook is "12|" and its workbook for BU code B1
                ' is "12|B1".
                _workbookStatus = ReadWorkbookStatus().ToDictionary(Function(r) WorkbookKey(r), Function(r) CInt(r("status")))
            End If
            WriteToLog(String.Format("PMService.Init: {0}, project history {1}, Excel Editor {2}", SettingsFileName, _ProjectHistoryInstalled, _ExcelEditorHistoryInstalled))
        End Sub

        ''' <summary>
        ''' One scan: the project history rows written since the last scan, then the workbook
        ''' statuses that changed.
        ''' </summary>
        Public Sub Execute()
            ' The users import runs at the start of every scan, whatever the history flags are.
            ImportUsers()
            If _ProjectHistoryInstalled Then
                For Each row As DataRow In GetTable("select * from " & HistoryTableName & " where history_id > @p0 order by history_id", _lastHistoryID).Rows
                    ' The position moves forward before the row's actions run, so a row whose
                    ' actions throw is not read again on the next scan.
                    _lastHistoryID = CInt(row("history_id"))
                    If CDate(row("lastchgdate")) > _LastChangeDate Then _LastChangeDate = CDate(row("lastchgdate"))
                    ' Deleted projects still move the position and the date forward, but run no
                    ' action.
                    If CBool(row("isdeleted")) Then Continue For
                    ' The history row holds the tracked columns; the project row gives the others (whoown...).
                    Dim fields As Dictionary(Of String, Object) = GetProjectFields(CInt(row("id")))
                    For Each col As DataColumn In row.Table.Columns
                        ' History values replace the project values of the same name; the
                        ' dictionary ignores case, so a history column "Status" overwrites project
                        ' "status".
                        fields(col.ColumnName) = row(col)
                    Next
                    For Each action In PMActions.Where(Function(a) a.Type = ProjectChange)
                        ' Each tracked column has a flag column <name>_ischanged, for example
                        ' "status_ischanged" for ColumnName "status"; an action on a column
                        ' without a flag column never fires.
                        Dim changed As String = action.ColumnName & "_ischanged"
                        ' An empty Value fires on any change; otherwise the history value as text
                        ' must equal Value, ignoring case.
                        If row.Table.Columns.Contains(changed) AndAlso CBool(row(changed)) AndAlso
                            (String.IsNullOrEmpty(action.Value) OrElse String.Equals(Convert.ToString(row(action.ColumnName)), action.Value, StringComparison.OrdinalIgnoreCase)) Then
                            RunAction(action, fields)
                        End If
                    Next
                Next
            End If
            If _ExcelEditorHistoryInstalled Then
                ' Every status is read again and compared with the stored ones; a key not stored
                ' yet counts as changed, so a new workbook fires its actions.
                For Each row In ReadWorkbookStatus()
                    Dim key As String = WorkbookKey(row)
                    Dim status As Integer = CInt(row("status"))
                    Dim oldStatus As Integer
                    If _workbookStatus.TryGetValue(key, oldStatus) AndAlso oldStatus = status Then Continue For
                    _workbookStatus(key) = status
                    ' The status rows carry no change date, so the time of the scan is used.
                    _LastChangeDate = Date.Now
                    ' For a project-level workbook bu_code is the '' of the query, so [bu_code]
                    ' fills in as empty text.
                    Dim fields As Dictionary(Of String, Object) = GetProjectFields(CInt(row("pid")))
                    fields("bu_code") = row("bu_code")
                    fields("workbook_status") = status
                    For Each action In PMActions.Where(Function(a) a.Type = ExcelEditorChange)
                        ' An empty ColumnName matches any BU and the project workbook too; Value
                        ' is compared with the status as text, so "3" matches status 3 but "03"
                        ' does not.
                        If (String.IsNullOrEmpty(action.ColumnName) OrElse String.Equals(action.ColumnName, CStr(row("bu_code")), StringComparison.OrdinalIgnoreCase)) AndAlso
                            (String.IsNullOrEmpty(action.Value) OrElse action.Value = status.ToString) Then
                            RunAction(action, fields)
                        End If
                    Next
                Next
            End If
        End Sub

        ''' <summary>
        ''' Each time the users workbook of the settings is saved anew, its logins (sheet Users) are
        ''' added as PM users from the directory (PMApplication.ImportUsersFromAD writes the result
        ''' of each row beside it).
        ''' </summary>
        Private Sub ImportUsers()
            Dim fileName As String = _settings.PMUsersImportFileName
            ' An unchanged workbook is imported once: the import is skipped when its write time
            ' equals the one stored at the last attempt.
            If String.IsNullOrEmpty(fileName) OrElse Not File.Exists(fileName) OrElse File.GetLastWriteTime(fileName) = _usersImportDate Then Return
            Try
                _PMapp.ImportUsersFromAD(fileName)
            Catch ex As Exception
                ' Logged once: the workbook is tried again when it is saved anew; the scan goes on.
                WriteToLog("Users import " & fileName & ": " & ex.Message)
                Return
            Finally
                ' The time is read after ImportUsersFromAD has written its results into the
                ' workbook, so that write alone does not trigger another import.
                _usersImportDate = File.GetLastWriteTime(fileName)
            End Try
            Dim imported As Integer
            Dim notFound As New List(Of String)
            ' The result column (index 2, column C) written by the import is read back to count
            ' the outcome.
            Dim wbk As SpreadsheetGear.IWorkbook = SpreadsheetGear.Factory.GetWorkbook(fileName, Globalization.CultureInfo.CurrentCulture)
            Try
                Dim users As SpreadsheetGear.IWorksheet = wbk.Worksheets("Users")
                Dim row As Integer = 1
                ' Row 0 is the header; reading stops at the first empty login in column A.
                While users.Cells(row, 0).Value IsNot Nothing
                    ' Only these two result texts are counted; rows with any other result add to
                    ' neither count.
                    Select Case CStr(users.Cells(row, 2).Value)
                        Case "IMPORTED" : imported += 1
                        Case "NOT FOUND IN AD" : notFound.Add(CStr(users.Cells(row, 0).Value))
                    End Select
                    row += 1
                End While
            Finally
                ProMoPlus.Common.CommonUtility.SafeCloseWorkbook(wbk)
            End Try
            ' Logins not found are joined with ", "; the text is empty when every login was found.
            RaiseEvent PMUsersImport(imported, String.Join(", ", notFound))
        End Sub

        ''' <summary>
        ''' The addresses of a list of addresses and logins; at least one item, Nothing where none
        ''' could be found.
        ''' </summary>
        Public Function GetEmailAddressList(addresses As String) As List(Of String)
            ' With no project fields, [column] items are not resolved as columns here.
            Dim list As List(Of String) = GetAddresses(addresses, Nothing)
            ' The Nothing placeholder lets callers index item 0; SendMail reads it to fall back to
            ' EmailConfig.UserName as the sender.
            If list.Count = 0 Then list.Add(Nothing)
            Return list
        End Function

        Public Shared Function GetDomainSettings(fileName As String) As LorsaTro.Common.DomainSettings
            Return LoadSettings(fileName, False).DomainSettings
        End Function

        Public Shared Sub SaveDomainSettings(settings As LorsaTro.Common.DomainSettings, fileName As String)
            ' The whole file is read and written back with only DomainSettings replaced; when no
            ' file exists, a file with default settings plus these domain settings is created.
            Dim serviceSettings As PMServiceSettings = LoadSettings(fileName, False)
            serviceSettings.DomainSettings = settings
            Using writer As New StreamWriter(fileName)
                Dim xs As New XmlSerializer(GetType(PMServiceSettings))
                xs.Serialize(writer, serviceSettings)
            End Using
        End Sub

        ''' <summary>
        ''' Closes the connection only when Init got far enough to create the PMapp.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _PMapp IsNot Nothing AndAlso _PMapp.ConMgr IsNot Nothing Then
                _PMapp.ConMgr.CloseConnection(True)
            End If
        End Sub

        ''' <summary>
        ''' With mustExist False a missing file gives default settings; with True, the StreamReader
        ''' throws for a missing file.
        ''' </summary>
        Private Shared Function LoadSettings(fileName As String, mustExist As Boolean) As PMServiceSettings
            If Not mustExist AndAlso Not File.Exists(fileName) Then
                Return New PMServiceSettings
            End If
            Using reader As New StreamReader(fileName)
                Dim xs As New XmlSerializer(GetType(PMServiceSettings))
                Return CType(xs.Deserialize(reader), PMServiceSettings)
            End Using
        End Function

        Private ReadOnly Property HistoryTableName As String
            Get
                Return PMApplication.MainTableName & "_history"
            End Get
        End Property

        Private Function GetTable(sql As String, ParamArray values() As Object) As DataTable
            Dim con As LorsaTro.Data.ConnectionManager = _PMapp.ConMgr
            con.OpenConnection()
            Using cmd As DbCommand = con.CreateCommand(sql)
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.Add(con.CreateParameter("@p" & i, values(i)))
                Next
                Dim table As New DataTable
                Using reader As DbDataReader = cmd.ExecuteReader()
                    table.Load(reader)
                End Using
                Return table
            End Using
        End Function

        Private Function ReadWorkbookStatus() As IEnumerable(Of DataRow)
            ' Gives one row per project-level workbook (bu_code '') and one row per BU workbook,
            ' with the code taken from eucc_bu.
            Return GetTable("select pid, '' as bu_code, status from eucc_projects union all " &
                            "select b.pid, u.bu_code, b.status from eucc_projects_bu b join eucc_bu u on u.id = b.bu_id").Rows.Cast(Of DataRow)
        End Function

        Private Shared Function WorkbookKey(row As DataRow) As String
            Return row("pid").ToString & "|" & row("bu_code").ToString
        End Function

        ''' <summary>
        ''' The columns of the project, by name; none when it is gone.
        ''' </summary>
        Private Function GetProjectFields(id As Integer) As Dictionary(Of String, Object)
            ' Names are compared ignoring case, so [column] placeholders and history columns match
            ' whatever their case; the dictionary is empty when no project has this id.
            Dim fields As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Dim project As DataTable = GetTable("select * from " & PMApplication.MainTableName & " where id = @p0", id)
            For Each row As DataRow In project.Rows
                For Each col As DataColumn In project.Columns
                    fields(col.ColumnName) = row(col)
                Next
            Next
            Return fields
        End Function

        Private Sub RunAction(action As PMAction, fields As Dictionary(Of String, Object))
            ' The first message with the action's MessageID is used; a missing one is logged and
            ' the action is skipped.
            Dim message As PMMessage = PMMessages.FirstOrDefault(Function(m) m.ID = action.MessageID)
            If message Is Nothing Then
                WriteToLog("PM action " & action.Type & " " & action.ColumnName & ": message '" & action.MessageID & "' not found.")
                Return
            End If
            Dim subject As String = FillFields(message.Subject, fields)
            Dim body As String = FillFields(message.Body, fields)
            ' Recipients are resolved against the fields, so a [column] item takes its value from
            ' the project or history row.
            Dim sendTo As List(Of String) = GetAddresses(action.SendTo, fields)
            ' CC is resolved only for the mail to the users concerned; the fallback mail to the
            ' administrator has no CC.
            If sendTo.Count > 0 Then
                SendMail(action.Type, sendTo, GetAddresses(action.SendCC, fields), subject, body, False)
            Else
                ' Nobody concerned could be reached: the administrator gets the mail.
                SendMail(action.Type, GetAddresses(PMAdminEmail, Nothing), Nothing, subject, body, True)
            End If
        End Sub

        Private Sub SendMail(type As String, sendTo As List(Of String), sendCC As List(Of String), subject As String, body As String, isAdminEmail As Boolean)
            Dim success As Boolean
            ' No mail without recipients; for example, an empty PMAdminEmail on the fallback path
            ' only raises the event.
            If SendEmails AndAlso sendTo.Count > 0 Then
                ' The sender is the first address resolved from PMAdminEmail, or the SMTP user
                ' name when none resolves.
                success = EmailService.SendEmail(EmailConfig, sendTo, sendCC, subject, body, If(GetEmailAddressList(PMAdminEmail)(0), EmailConfig.UserName))
            End If
            RaiseEvent PMEmailSent(type, sendTo, sendCC, subject, body, success, isAdminEmail)
        End Sub

        Private Shared Function FillFields(text As String, fields As Dictionary(Of String, Object)) As String
            ' Each [word] is replaced by its field value, and unknown names stay as written, so
            ' "[nosuch]" stays in the text; a DBNull value becomes empty text.
            Return Regex.Replace(If(text, ""), "\[(\w+)\]", Function(m) If(fields.ContainsKey(m.Groups(1).Value), Convert.ToString(fields(m.Groups(1).Value)), m.Value))
        End Function

        ''' <summary>
        ''' Addresses as they are; logins through the PM users, then the directory; [column] through
        ''' the value of the project's column.
        ''' </summary>
        Private Function GetAddresses(formula As String, fields As Dictionary(Of String, Object)) As List(Of String)
            Dim list As New List(Of String)
            If String.IsNullOrEmpty(formula) Then Return list
            For Each item In formula.Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) s.Trim).Where(Function(s) s <> "")
                If fields IsNot Nothing AndAlso item.StartsWith("[") AndAlso item.EndsWith("]") Then
                    Dim value As Object = Nothing
                    ' The brackets are trimmed off; for an unknown column the value stays Nothing
                    ' and MissingEmailAddress is raised.
                    fields.TryGetValue(item.Trim("["c, "]"c), value)
                    Dim text As String = If(value Is Nothing, "", Convert.ToString(value))
                    If text.Trim = "" Then
                        RaiseEvent MissingEmailAddress(item)
                    Else
                        ' The column value is parsed again as a list with fields Nothing, so it
                        ' can hold addresses or logins but its own [..] items are not looked up as
                        ' columns.
                        list.AddRange(GetAddresses(text, Nothing))
                    End If
                ElseIf item.Contains("@") Then
                    list.Add(item)
                Else
                    Dim address As String = GetUserEmailAddress(item)
                    If address IsNot Nothing Then list.Add(address)
                End If
            Next
            Return list
        End Function

        Private Function GetUserEmailAddress(login As String) As String
            ' The PM users table is tried first, and the first non-empty email found there is
            ' used.
            Dim users As DataTable = GetTable("select email from users where login = @p0", login)
            Dim email As String = users.Rows.Cast(Of DataRow).Select(Function(r) Convert.ToString(r("email"))).FirstOrDefault(Function(e) Not String.IsNullOrEmpty(e))
            If email IsNot Nothing Then Return email
            Dim user As DirectoryServices.AccountManagement.UserPrincipal = Nothing
            Try
                ' A failing directory lookup is logged and then handled like a user who was not
                ' found.
                user = _PMapp.AD.FindNTUser(login)
            Catch ex As Exception
                WriteToLog("FindNTUser " & login & ": " & ex.Message)
            End Try
            ' NTUserNotFound is raised only when the login is in neither the PM users nor the
            ' directory; a known login without an address raises NTUserEmailAddressNotFound.
            If user Is Nothing AndAlso users.Rows.Count = 0 Then
                RaiseEvent NTUserNotFound(login)
            ElseIf user Is Nothing OrElse String.IsNullOrEmpty(user.EmailAddress) Then
                RaiseEvent NTUserEmailAddressNotFound(login)
            Else
                Return user.EmailAddress
            End If
            ' GetAddresses leaves Nothing out of the list, so an unresolved login just makes the
            ' list shorter.
            Return Nothing
        End Function
    End Class
End Namespace
