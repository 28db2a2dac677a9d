Imports System.Data.Common

''' <summary>
''' The jobs of the PM library, one test each, through PMApplication and its descriptor as the PM
''' program joins them.
''' </summary>
Public Class PMApplicationTests
    Implements IClassFixture(Of PMFixture)

    ''' <summary>
    ''' The class fixture is shared by all tests here, so database rows and the logged-on user carry
    ''' over between them. Distinct project numbers keep the tests from colliding.
    ''' </summary>
    Private ReadOnly _fx As PMFixture
    Private ReadOnly _app As PMApplication
    Private ReadOnly _desc As PMDescriptor

    Public Sub New(fx As PMFixture)
        _fx = fx
        _app = fx.PMapp
        _desc = fx.PMapp.PMDescriptor
    End Sub

    ''' <summary>
    ''' Resets the descriptor's controls to the project defaults, fills the number and the title,
    ''' and saves the project as new (id -1, current time). The descriptor's CurrentProject then
    ''' gives the new id.
    ''' </summary>
    Private Function NewProject(number As String, title As String) As Integer
        _desc.SetDefaultValues(PMDescriptor.ViewModeE.projects)
        _desc.GetBuiltInIDControl.AddValue(number, number)
        _desc.GetPMControldByName("TEXTBOX_TITLE").AddValue(title, title)
        _desc.SaveProject(True, -1, Date.Now, -1)
        Return _desc.CurrentProject.id
    End Function

    ''' <summary>
    ''' A password user who may create and update projects, but not remove them.
    ''' </summary>
    Private Sub LogOnPlanner()
        ' The planner is created only on the first call, and later calls just log on. Scalar gives
        ' Nothing when the query returns no row.
        If _fx.Scalar("SELECT id FROM users WHERE login = 'planner'") Is Nothing Then
            Dim planner As New PMUser With {.UserName = "Planner", .Login = "planner", .Password = "secret", .UserType = PMUserType.Application,
                                            .UserLevelID = "", .SID = "", .LastChgUser = "admin", .Email = "planner@example.org"}
            planner.SetUserPermission(PMUserPermission.Projects, True)
            ' Create and Update are combined as flags and Remove is left out, which the permission
            ' test checks against.
            planner.SetListPermission(PMApplication.MainTableName, PMListPermission.Create Or PMListPermission.Update, True)
            planner.Save()
        End If
        ' LogOn replaces CurrentUser on the shared application. Every test that calls this logs
        ' the admin back on in a Finally block.
        _app.LogOn("planner", "secret", PMUserType.Application)
    End Sub

    <Fact>
    Public Sub LogOn_checks_the_database_version_and_the_password()
        Assert.True(_app.CurrentUser.IsAuthenticated)
        Assert.True(_app.CurrentUser.IsAdmin)
        ' Writes a version that does not match, and Init re-reads it, so that LogOn throws. The
        ' Finally block writes 3.55 back and runs Init again, so later tests see a matching
        ' version.
        _fx.Scalar("UPDATE settings SET variablevalue = 3.5 WHERE variablename = 'PROMOPLUS_VERSION'")
        Try
            _app.Init()
            Assert.Throws(Of PMApplicationInvalidVersionException)(Sub() _app.LogOn("admin", Crypto.EncryptData(""), PMUserType.Application))
        Finally
            _fx.Scalar("UPDATE settings SET variablevalue = 3.55 WHERE variablename = 'PROMOPLUS_VERSION'")
            _app.Init()
        End Try
        ' A wrong password does not throw. It leaves the current user unauthenticated.
        _app.LogOn("admin", "wrong", PMUserType.Application)
        Assert.False(_app.CurrentUser.IsAuthenticated)
        _app.LogOn("admin", Crypto.EncryptData(""), PMUserType.Application)
        Assert.True(_app.CurrentUser.IsAuthenticated)
    End Sub

    <Fact>
    Public Sub Descriptor_reads_the_template()
        ' Compared as an ordered array, so the order of PMcontrols' values matters as well as the
        ' names.
        Assert.Equal(New String() {"BUILT_IN_ID", "BUILT_IN_USERGROUP", "TEXTBOX_TITLE", "COMBOLIST_STATUS", "TEXTBOX_CUSTOMER", "CALENDAR_START", "TEXTBOX_BUDGET", "TEXTBOX_LEADBU", "TREEVIEW_BU", "TEXTBOX_FTITLE"},
                     _desc.PMcontrols.Values.Select(Function(c) c.ControlName).ToArray)
        Assert.Equal(PMColumnType.type_tablelink, _desc.PMcolumns("projects.customer").ColumnType)
        Assert.Equal("Closed", _desc.PMseries("COMBOLIST_STATUS")("CLOSED"))
        Assert.True(_desc.PMtables("users").IsInternalTable)
        Assert.Equal("Version", _desc.PMInternalColumns("projects.projectver_letter").ShownFieldName)
        Assert.Equal("Owner", _desc.PMInternalColumns("xlreports.whoown").ShownFieldName)
        ' ValidateTemplate gives Nothing when no check fails, and a list of messages otherwise.
        Assert.Null(_desc.ValidateTemplate())
    End Sub

    ''' <summary>
    ''' A Series sheet with a view section (its rows have no series name) after a series, and a
    ''' series after it: the section's rows are skipped and the next series is read.
    ''' </summary>
    <Fact>
    Public Sub Series_sheet_skips_the_rows_of_a_view_section()
        ' The shipped template is changed only in memory. Close in Finally releases it without
        ' saving.
        Dim wbk As SpreadsheetGear.IWorkbook = SpreadsheetGear.Factory.GetWorkbook(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TEMPLATE.xlsx"))
        Try
            Dim sheet As SpreadsheetGear.IWorksheet = wbk.Worksheets("Series")
            ' Cells are indexed (row, column) from zero. Row 4 names a section in column 0, row 5
            ' has a value but no series name in column 0, and row 6 starts a new series.
            sheet.Cells(4, 0).Value = "FILTERS VIEW"
            sheet.Cells(5, 1).Value = "OPEN"
            sheet.Cells(6, 0).Value = "COMBOLIST_PHASE"
            sheet.Cells(6, 1).Value = "DESIGN"
            Dim series As New Dictionary(Of String, Dictionary(Of String, String))
            PMControlSeriesLoader.LoadPMControlSeries(_app, sheet, series)
            Assert.Equal({"COMBOLIST_STATUS", "COMBOLIST_PHASE"}, series.Keys.ToArray)
            ' The status series keeps only its own two values, so the section's "OPEN" row was not
            ' appended to it.
            Assert.Equal({"OPEN", "CLOSED"}, series("COMBOLIST_STATUS").Keys.ToArray)
        Finally
            wbk.Close()
        End Try
    End Sub

    <Fact>
    Public Sub Project_is_saved_loaded_and_deleted()
        Dim id As Integer = NewProject("P-0001", "First project")
        Assert.Equal("First project", _fx.Scalar("SELECT title FROM projects WHERE id = " & id))

        ' Loads the project into the controls and into CurrentProject.
        _desc.DisplayProject(id)
        Assert.Equal("First project", _desc.GetPMControldByName("TEXTBOX_TITLE").Value)
        Assert.Equal("P-0001", _desc.CurrentProject.number)
        _desc.GetPMControldByName("TEXTBOX_TITLE").AddValue("Renamed", "Renamed")
        ' Passes the last change date just loaded, which matches the stored row, so the update is
        ' accepted.
        _desc.SaveProject(False, id, _desc.CurrentProject.lastchgdate, -1)
        Assert.Equal("Renamed", _fx.Scalar("SELECT title FROM projects WHERE id = " & id))
        ' a save from a stale copy is refused
        Assert.Throws(Of ProjectChangedException)(Sub() _desc.SaveProject(False, id, New Date(2000, 1, 1), -1))

        ' DeleteProject is given CurrentProject, the project just saved.
        _desc.DeleteProject(_desc.CurrentProject)
        Assert.Null(_fx.Scalar("SELECT id FROM projects WHERE id = " & id))
    End Sub
    <Fact>
    Public Sub List_item_is_saved_and_deleted_unless_a_project_uses_it()
        ' WHERE 1=2 returns no rows but keeps the request's columns, which are named by alias.
        ' This gives an empty table ready for a new row.
        Dim nameAlias As String = _desc.PMcolumns("customers.customer_name").ColumnAlias
        Dim dt As DataTable = _app.ConMgr.GetDataTable2(_desc.PMtables("customers").DisplayRequest & " WHERE 1=2")
        Dim row As DataRow = dt.NewRow
        row("whoown") = ""
        row("Lnumber") = "C-01"
        row(nameAlias) = "Acme"
        dt.Rows.Add(row)
        ' Saves the row as new. The code then reads the new id and lastchgdate from the same
        ' DataTable row.
        _desc.SaveListItem("customers", True, -1, dt, Date.Now)
        Dim customerId As Integer = CInt(dt.Rows(0)("id"))
        Assert.Equal("Acme", _fx.Scalar("SELECT customer_name FROM customers WHERE id = " & customerId))

        Dim projectId As Integer = NewProject("P-0002", "Uses Acme")
        _fx.Scalar(String.Format("UPDATE projects SET customer = {0} WHERE id = {1}", customerId, projectId))
        Dim lastChange As Date = CDate(dt.Rows(0)("lastchgdate"))
        ' The delete is refused while a project's customer column points at the item.
        Assert.Throws(Of PMListItemInUseException)(Sub() _desc.DeleteListItem(customerId, ListTableEnum.Groups, "customers", lastChange))

        _fx.Scalar("UPDATE projects SET customer = NULL WHERE id = " & projectId)
        ' The same lastChange is still accepted after the refused delete, so the refusal did not
        ' change the row's last change date.
        _desc.DeleteListItem(customerId, ListTableEnum.Groups, "customers", lastChange)
        Assert.Null(_fx.Scalar("SELECT id FROM customers WHERE id = " & customerId))
    End Sub
    <Fact>
    Public Sub User_is_saved_with_its_permissions()
        Try
            ' Finally logs the admin back on, so the shared application is not left with the
            ' restricted user.
            LogOnPlanner()
            Dim planner As PMUser = _app.CurrentUser
            Assert.True(planner.IsAuthenticated)
            Assert.False(planner.IsAdmin)
            Assert.Equal("planner@example.org", planner.Email)
            Assert.True(planner.HasListPermission(PMApplication.MainTableName, PMListPermission.Update))
            Assert.False(planner.HasListPermission(PMApplication.MainTableName, PMListPermission.Remove))
            Assert.True(_app.CanAddProject(""))
            ' Follows from the missing Remove flag given at creation.
            Assert.False(_app.CanDeleteProject(""))
        Finally
            _app.LogOn("admin", Crypto.EncryptData(""), PMUserType.Application)
        End Try
    End Sub

    <Fact>
    Public Sub Project_lock_is_refused_to_a_second_user()
        Dim id As Integer = NewProject("P-0003", "Locked")
        Try
            ' The admin takes the lock first. The planner's attempt then fails, and CheckProject
            ' reports the holder through its ByRef arguments.
            Assert.True(_app.BeginProjectUpdate(id))
            LogOnPlanner()
            Assert.False(_app.BeginProjectUpdate(id))
            Dim exists, isActive, isLocked As Boolean, editor As String = "", since As Date
            _app.CheckProject(id, exists, isActive, isLocked, editor, since)
            Assert.True(isLocked)
            Assert.Equal("admin", editor)
            ' The lock is ended under the admin logon that took it, and only then can the planner
            ' take it.
            _app.LogOn("admin", Crypto.EncryptData(""), PMUserType.Application)
            _app.EndProjectUpdate(id)
            LogOnPlanner()
            Assert.True(_app.BeginProjectUpdate(id))
        Finally
            _app.LogOn("admin", Crypto.EncryptData(""), PMUserType.Application)
        End Try
    End Sub

    <Fact>
    Public Sub UCC_calculation_workbook_lock_is_refused_to_a_second_user()
        Dim id As Integer = NewProject("P-0004", "Excel editor")
        Dim exists, isLocked As Boolean, editor As String = ""
        Try
            Assert.True(_app.UCC.LockCalculationWorkbook(id, exists, isLocked, editor))
            LogOnPlanner()
            ' While the admin holds the workbook lock, the planner is refused, and the ByRef
            ' arguments name the admin as holder.
            Assert.False(_app.UCC.LockCalculationWorkbook(id, exists, isLocked, editor))
            Assert.True(isLocked)
            Assert.Equal("admin", editor)
            ' Here the unlock is called under the planner's logon, and the planner's next lock
            ' attempt succeeds.
            _app.UCC.UnLockCalculationWorkbook(id)
            Assert.True(_app.UCC.LockCalculationWorkbook(id, exists, isLocked, editor))
        Finally
            _app.LogOn("admin", Crypto.EncryptData(""), PMUserType.Application)
        End Try
    End Sub

    <Fact>
    Public Sub Template_validation_reports_a_control_on_a_missing_column()
        ' A separate profile, so that breaking its template leaves the shared profile alone. A
        ' profile left behind by an earlier run is removed first.
        Const faultyApp As String = "UnitTest005Faulty"
        If PMApplication.PMappExists(faultyApp) Then PMApplication.DeletePMapp(faultyApp)
        PMApplication.CreatePMApp(faultyApp)
        Dim templateFile As String = PMApplication.GetPMappDirectory(faultyApp) & "\TEMPLATE.xlsx"
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TEMPLATE.xlsx"), templateFile)
        Dim wbk As SpreadsheetGear.IWorkbook = SpreadsheetGear.Factory.GetWorkbook(templateFile)
        ' Points one control at a column name that the database lacks, then saves the copy.
        wbk.Worksheets("Controls").Range("F6").Value = "no_such_column"
        wbk.Save()
        wbk.Close()
        Dim faulty As New PMApplication(faultyApp, False)
        Try
            faulty.UserSettings.ConnectionConfig_IsDefault = False
            faulty.InitializePMDescriptor(False)
            Dim failures As List(Of String) = faulty.PMDescriptor.ValidateTemplate()
            Assert.Contains(failures, Function(f) f.Contains("no_such_column"))
            ' CheckValidations turns the same failures into an exception.
            Assert.Throws(Of PMValidationException)(Sub() faulty.CheckValidations())
        Finally
            ' Points the globals back at the shared profile's descriptor and connection, which
            ' setting up the faulty profile replaced.
            PMGlobal.PMDesc = _desc
            PMGlobal.MasterConMgr = _app.ConMgr
            faulty.Close()
            PMApplication.DeletePMapp(faultyApp)
        End Try
    End Sub
    <Fact>
    Public Sub New_project_version_becomes_the_active_one()
        Dim id As Integer = NewProject("P-0005", "Versioned")
        Dim projectGuid As Guid = _desc.CurrentProject.projectid
        ' The new version is written inside a transaction and counted only after Commit. The Using
        ' block disposes the transaction.
        Using tran As DbTransaction = _app.ConMgr.BeginTransaction()
            _app.InsertNewProjectVersion(projectGuid, -1, tran)
            tran.Commit()
        End Using
        ' All versions share the projectid GUID. After the insert there are two rows, the active
        ' one is version 1, and it carries the copied title.
        Dim where As String = " FROM projects WHERE projectid = '" & projectGuid.ToString & "'"
        Assert.Equal(2L, Convert.ToInt64(_fx.Scalar("SELECT COUNT(*)" & where)))
        Assert.Equal(1, Convert.ToInt32(_fx.Scalar("SELECT projectver" & where & " AND isactive = 1")))
        Assert.Equal("Versioned", _fx.Scalar("SELECT title" & where & " AND isactive = 1"))
    End Sub
    <Fact>
    Public Sub Project_grid_rows_carry_the_version_letter_and_the_parent_estimate()
        ' projectver 1 on the child comes back from LoadProjects as the letter "B", and the
        ' parent's GUID comes back in ewf_parent_projectid.
        NewProject("P-0010", "Parent")
        Dim parent As Guid = _desc.CurrentProject.projectid
        Dim childId As Integer = NewProject("P-0011", "Child estimate")
        _fx.Scalar(String.Format("UPDATE projects SET ewf_parent_projectid = '{0}', projectver = 1 WHERE id = {1}", parent, childId))
        Dim dt As DataTable = _desc.LoadProjects(_app.ConMgr, "p.id = " & childId, True)
        Assert.Equal("B", CStr(dt.Rows(0)("projectver_letter")))
        Assert.Equal(parent, CType(dt.Rows(0)("ewf_parent_projectid"), Guid))
    End Sub

    <Fact>
    Public Sub Project_numbers_follow_the_numbering_rules()
        ' Updates every rule row, since there is no WHERE clause: a fixed-text prefix, a counter
        ' relative to that prefix, and 4 digits, which gives PR_J-0001.
        _fx.Scalar("UPDATE rules SET prefix = 'FixedText', fixedtext = 'PR_J;;;', number = 'Number_RelativeToPrefix', longnumber = 4")
        Dim numbering As PMNumber = _app.PMNumber
        Dim first As String = numbering.BuildPMNumber(True, "", "", True)
        ' "_" in the prefix is a LIKE wildcard that the query escapes.
        Assert.Equal("PR_J-0001", first)
        ' Once a project holds that number, the next build counts on to 0002.
        NewProject(first, "Numbered")
        Assert.Equal("PR_J-0002", numbering.BuildPMNumber(True, "", "", True))
        ' a number already made from the same parts is kept
        Assert.Equal("PR_J-0001", numbering.BuildPMNumber(True, first, "", True))
    End Sub

    <Fact>
    Public Sub Published_template_is_read_back_from_its_password_zip()
        Dim datFile As String = _app.TemplateDatFileName
        Try
            ' Publishing writes the password zip whose path is TemplateDatFileName. It is deleted
            ' in Finally.
            _app.PublishTemplates()
            Assert.True(File.Exists(datFile))
            ' Unzipping with a wrong password reports failure.
            Assert.False(ZipUtility.UnZip(datFile, Path.GetTempPath(), "pm_wrong_password.xlsx", "wrong password"))
            ' A fresh application on the same profile gives the published template's file name,
            ' which opens as a workbook and is then deleted.
            Dim published As String = New PMApplication(PMFixture.AppName).TemplateFileName
            Dim wbk As SpreadsheetGear.IWorkbook = SpreadsheetGear.Factory.GetWorkbook(published)
            Assert.NotNull(wbk.Worksheets("Controls"))
            wbk.Close()
            File.Delete(published)
        Finally
            File.Delete(datFile)
        End Try
    End Sub
    <Fact>
    Public Sub Published_customization_is_stored_and_read_back()
        Dim profileDir As String = _app.GetPMappDirectory()
        ' A file under Images, so that the package can be checked to carry the profile's images.
        Directory.CreateDirectory(profileDir & "\Images")
        File.WriteAllText(profileDir & "\Images\logo.txt", "logo")
        _app.PublishCustomization(1.5D, "", "")
        Dim package As String = Path.GetTempFileName()
        Dim unpacked As String = Path.Combine(Path.GetTempPath(), "pm_customization_test")
        Try
            ' LoadUpgrades writes the stored package for upgrade 1003 to the temp file, and the
            ' version column holds the published 1.5 as text.
            Assert.True(_app.LoadUpgrades(1003, package))
            Assert.Equal("1.5", _fx.Scalar("SELECT version FROM upgrade WHERE id = 1003"))
            Assert.True(ZipUtility.UnZip(package, unpacked, Nothing, Nothing))
            Assert.True(File.Exists(Path.Combine(unpacked, "TEMPLATE.dat")))
            Assert.Equal("logo", File.ReadAllText(Path.Combine(unpacked, "Images", "logo.txt")))
            ' After publishing, the template zip exists only inside the package and not in the
            ' profile.
            Assert.False(File.Exists(_app.TemplateDatFileName))
        Finally
            File.Delete(package)
            If Directory.Exists(unpacked) Then Directory.Delete(unpacked, True)
        End Try
    End Sub
    <Fact>
    Public Sub Directory_link_is_added_once_to_a_project()
        Dim id As Integer = NewProject("P-0006", "Documents")
        ' FileName comes from the last segment of the path, "P-0006".
        _app.AddProjectDocument(New EmbeddedDocument With {.ProjectID = id, .FilePath = "/srv/projects/P-0006", .Whoown = "", .DocumentType = DocumentType.DirectoryLink})
        Dim docId As Integer = CInt(_fx.Scalar("SELECT id FROM embededdocuments WHERE estimatenumber = " & id))
        Dim doc As EmbeddedDocument = _app.GetEmbeddedDocument(docId)
        Assert.Equal("P-0006", doc.FileName)
        Assert.Equal(DocumentType.DirectoryLink, doc.DocumentType)
        ' A second link with the same path on the same project is refused.
        Assert.Throws(Of PMProjectDirectoryLinkAlreadyExistsException)(Sub() _app.AddDirectory(id, "/srv/projects/P-0006", ""))
    End Sub

    <Fact>
    Public Sub Branch_access_of_a_user_is_saved_and_shown_checked()
        ' Resets the users' branch tree to two branches, so that the checks below do not depend on
        ' earlier rows.
        _fx.Scalar("DELETE FROM list_tree WHERE source = 'users'; INSERT INTO list_tree (id, source, label) VALUES ('0001', 'users', 'North'), ('0002', 'users', 'South')")
        Dim uid As Integer = CInt(_fx.Scalar("INSERT INTO users (username, login, whoown) VALUES ('North user', 'northuser', '0001') RETURNING id"))
        Using tree As New TreeView
            ' The user's owner value '0001' is shown checked, and '0002' starts unchecked.
            _app.LoadUserBranchAccessTree(uid, "0001", "", tree)
            Assert.True(tree.Nodes.Find("0001", True)(0).Checked)
            Assert.False(tree.Nodes.Find("0002", True)(0).Checked)
            ' Both dictionaries are keyed by branch id: one holds the checked state and the other
            ' the permission flags as an Integer.
            _app.SaveUserBranchAccessList(uid, New Dictionary(Of String, Boolean) From {{"0002", True}}, New Dictionary(Of String, Integer) From {{"0002", CInt(PMListPermission.Update)}})
            Dim branches As Dictionary(Of String, PMBranch) = _app.LoadUserBranchAccessTree(uid, "0001", "", tree)
            Assert.True(tree.Nodes.Find("0002", True)(0).Checked)
            ' Reading the saved flags back gives them as a Short in Settings.
            Assert.Equal(CShort(PMListPermission.Update), branches("0002").Settings)
        End Using
    End Sub
    <Fact>
    Public Sub List_is_imported_from_a_workbook_by_number()
        ' A workbook with one header row, whose first column holds the key that ImportList matches
        ' on.
        Dim fileName As String = Path.Combine(Path.GetTempPath(), "pm_import_customers.xlsx")
        Dim wbk As SpreadsheetGear.IWorkbook = SpreadsheetGear.Factory.GetWorkbook()
        Dim data As SpreadsheetGear.IWorksheet = wbk.Worksheets(0)
        data.Name = "data"
        data.Cells("A1").Value = "Number"
        data.Cells("B1").Value = "Name"
        data.Cells("A2").Value = "IMP-1"
        data.Cells("B2").Value = "Imported"
        wbk.SaveAs(fileName, SpreadsheetGear.FileFormat.OpenXMLWorkbook)
        Try
            _desc.ImportList("customers", fileName, "Number", "Branch")
            Assert.Equal("Imported", _fx.Scalar("SELECT customer_name FROM customers WHERE number = 'IMP-1'"))
            data.Cells("B2").Value = "Renamed"
            data.Cells("A3").Value = "IMP-2"
            data.Cells("B3").Value = New String("x"c, 120)
            wbk.Save()
            ' The second import updates IMP-1 in place and reports a message for IMP-2's name.
            ' IMP-2 is still stored, cut to 100 characters.
            Assert.Equal(New String() {"IMP-2: Name"}, _desc.ImportList("customers", fileName, "Number", "Branch").ToArray)
            Assert.Equal(1L, Convert.ToInt64(_fx.Scalar("SELECT COUNT(*) FROM customers WHERE number = 'IMP-1'")))
            Assert.Equal("Renamed", _fx.Scalar("SELECT customer_name FROM customers WHERE number = 'IMP-1'"))
            Assert.Equal(New String("x"c, 100), _fx.Scalar("SELECT customer_name FROM customers WHERE number = 'IMP-2'"))
        Finally
            wbk.Close()
            File.Delete(fileName)
        End Try
    End Sub
    <Fact>
    Public Sub UCC_workbooks_are_stored_zipped_with_the_editor_password_and_loaded_back()
        Dim id As Integer = NewProject("P-0007", "Stored workbooks")
        ' The editor password is reset to "" in Finally so later tests are unaffected.
        _app.SetEEP("editor secret")
        Dim projectDir As String = Path.Combine(Path.GetTempPath(), "pm_ucc_test")
        Directory.CreateDirectory(projectDir)
        Dim workbook As String = Path.Combine(projectDir, UCC.ConsolidationWorbookName)
        File.WriteAllText(workbook, "consolidation")
        Try
            ' Saves the consolidation workbook from the folder into eucc_projects as a zip
            ' protected by the editor password.
            _app.UCC.Save(id, projectDir, New Dictionary(Of String, Integer) From {{"", 2}})
            Dim stored As Byte() = CType(_fx.Scalar("SELECT calculationworkbook FROM eucc_projects WHERE pid = " & id), Byte())
            Dim storedFile As String = Path.Combine(projectDir, "stored.zip")
            File.WriteAllBytes(storedFile, stored)
            Assert.False(ZipUtility.UnZip(storedFile, projectDir, "x.xlsx", "wrong"))
            Assert.True(_app.UCC.CalculationWorkbookExists(id))
            File.Delete(workbook)
            ' Once the local file is deleted, LoadAllWorkbooks writes it back from the stored zip
            ' with its content.
            _app.UCC.LoadAllWorkbooks(id, projectDir, True)
            Assert.Equal("consolidation", File.ReadAllText(workbook))
        Finally
            Directory.Delete(projectDir, True)
            _app.SetEEP("")
        End Try
    End Sub
    <Fact>
    Public Sub Repaired_template_keeps_its_settings_and_gets_the_PM_names()
        ' Writes the repaired copy to UserTemplateFileName, which is then opened to check a
        ' setting cell, workbook names and a Projects cell.
        _app.RepairTemplate()
        Dim wbk As SpreadsheetGear.IWorkbook = SpreadsheetGear.Factory.GetWorkbook(_app.UserTemplateFileName)
        Try
            Assert.Equal("Change tracking for PMPService enabled", wbk.Worksheets("General Settings").Range("A53").Text)
            Assert.NotNull(wbk.Names("PMLogin"))
            Assert.NotNull(wbk.Names("TEXTBOX_TITLE_VALUE"))
            Assert.Equal("TEXTBOX_TITLE;", wbk.Worksheets("Projects").Range("C4").Text)
        Finally
            wbk.Close()
        End Try
    End Sub
End Class
