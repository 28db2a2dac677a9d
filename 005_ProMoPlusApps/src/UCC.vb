' Stores each project's consolidation workbook in eucc_projects and one input workbook per BU in
' eucc_projects_bu, each as password-zipped bytes plus a SHA1 checksum of the unzipped file.
' Loading compares that checksum with the local file in the project directory and unpacks only the
' rows that differ. Editing is coordinated through the being_edited_by and editing_date_time
' columns: a lock counts as held for six minutes after its timestamp, so holders must call the
' Refresh methods and release with the UnLock methods. LoadCurrentProject fills the project
' properties and the BU organisation array from the current project and its BU tree view.
' BeginProjectSaving prepares ProjectReturnFields, which the optional customization library fills
' and Save then writes, inside one transaction, together with the workbooks.
Imports ProMoPlus_API
Imports System.IO
Imports System.Data.Common
Imports LorsaTro.Common
Imports LorsaTro.Data
Imports LorsaTro.Data.DataUtility
Imports Excel = SpreadsheetGear
Imports ProMoPlus.Common

''' <summary>
''' This class implements all functionality loading and saving package
''' </summary>
''' <remarks></remarks>
Public Class UCC
    Implements ProMoPlus_API.IUCCManagement


    ''' <summary>
    ''' Supplies the current user, the change user name, the application and installation
    ''' directories and the customization library path.
    ''' </summary>
    Private _PMapp As PMApplication
    ''' <summary>
    ''' Password given to ZipUtility when zipping in Save, and passed through Crypto.DecryptData
    ''' before unzipping when loading; EEP replaces it.
    ''' </summary>
    Private _UCCpsw As String

    ''' <summary>
    ''' File name of the calculation workbook inside the project directory; LoadCalculationWorkbook
    ''' builds the same name from a literal.
    ''' </summary>
    Public Const ConsolidationWorbookName As String = "Consolidation.xlsx"
    ''' <summary>
    ''' Input workbooks are named prefix + bu_code + ".xlsx", so BU code "12" gives "BU12.xlsx".
    ''' </summary>
    Public Const InputWorkbookNamePrefix As String = "BU"


    ''' <summary>
    ''' Shared by all instances; GetCurrencies fills it on first use and this class never refreshes
    ''' it.
    ''' </summary>
    Private Shared _currencies As Dictionary(Of String, ProMoPlus_API.PMCurrency)

    'project properties till end of declarations
    Private _isProjectActive As Boolean
    Private _projectVerLetter As String
    Private _lastChgDate As Date
    ''' <summary>
    ''' Stays Nothing until LoadCurrentProject finds a BU tree view that has codes.
    ''' </summary>
    Private _organisationOfBUs() As ProMoPlus_API.BUOrganisation = Nothing
    Private _leadBUCode As String = ""
    Private _salesComBUCode As String = ""

    ''' <summary>
    ''' Cached by GetCustomizeLibrary; it stays Nothing while the library file is missing or the
    ''' type cannot be created, so a later call tries again.
    ''' </summary>
    Private CusExcel As IExcelEditor

    Public Sub New(ByVal PMapp As PMApplication, ByVal UCCpsw As String)
        _PMapp = PMapp

        _UCCpsw = UCCpsw
    End Sub
    ''' <summary>
    ''' Reads the project's lock row. The server computes IsLocked as 1 while the minutes since
    ''' editing_date_time are 6 or fewer: edited at 10:00 and checked at 10:05 gives 5, so locked;
    ''' at 10:07 it gives 7, so free. When no row exists, projectExists is False and the other
    ''' outputs are reset. isLocked does not say who holds the lock; callers compare beingEditedBy.
    ''' </summary>
    Public Sub CheckEUCCProject(ByVal projectID As Integer, ByRef projectExists As Boolean, ByRef isLocked As Boolean, ByRef beingEditedBy As String, ByRef editingDate As Date) Implements ProMoPlus_API.IUCCManagement.CheckEUCCProject
        Using MasterConMgr
            MasterConMgr.OpenConnection()
            'Check for a eUCC package lock
            Using dr = MasterConMgr.GetDataReader(String.Format("SELECT being_edited_by, editing_date_time, case when {1}(minute,editing_date_time,{2}) > 6 then 0 else 1 end as IsLocked FROM eUCC_projects WHERE pid = {0}", projectID, MasterConMgr.GetDateDiffFncName(), MasterConMgr.GetDateFncName()))
                projectExists = dr.Read()
                If projectExists Then
                    isLocked = CBool(dr("IsLocked"))
                    beingEditedBy = CStr(dr("being_edited_by"))
                    editingDate = CDate(dr("editing_date_time"))
                Else
                    isLocked = False
                    beingEditedBy = ""
                    editingDate = Nothing
                End If

            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Same lock check for one BU input workbook. The reader is given MasterConMgr.Transaction so
    ''' it can run inside a transaction already open, as when LockInputWorkbook calls it.
    ''' </summary>
    Public Sub CheckEUCCProjectBU(ByVal projectID As Integer, ByVal BUid As Integer, ByRef projectExists As Boolean, ByRef isLocked As Boolean, ByRef beingEditedBy As String, ByRef editingDate As Date) Implements ProMoPlus_API.IUCCManagement.CheckEUCCProjectBU
        Using MasterConMgr
            MasterConMgr.OpenConnection()

            'Check for a eUCC package lock
            Using dr As DbDataReader = MasterConMgr.GetDataReader(String.Format("SELECT being_edited_by, editing_date_time, case when {1}(minute,editing_date_time,{2}) > 6 then 0 else 1 end as IsLocked FROM eUCC_projects_BU WHERE pid = {0} and bu_id = {3}", projectID, MasterConMgr.GetDateDiffFncName(), MasterConMgr.GetDateFncName(), BUid), MasterConMgr.Transaction)
                projectExists = dr.Read()
                If projectExists Then
                    isLocked = CBool(dr("IsLocked"))
                    beingEditedBy = CStr(dr("being_edited_by"))
                    editingDate = CDate(dr("editing_date_time"))
                Else
                    isLocked = False
                    beingEditedBy = ""
                    editingDate = Nothing
                End If
            End Using

        End Using
    End Sub

    Public Function GetChangeUserName() As String Implements ProMoPlus_API.IUCCManagement.GetChangeUserName
        Return _PMapp.GetChangeUserName()
    End Function

    ''' <summary>
    ''' Opens the connection once and passes it to both loaders; the calculation workbook is loaded
    ''' only on request, the input workbooks always.
    ''' </summary>
    Public Sub LoadAllWorkbooks(ByVal pid As Integer, ByVal projectDir As String, ByVal loadCalcWbk As Boolean) Implements ProMoPlus_API.IUCCManagement.LoadAllWorkbooks
        Using MasterConMgr
            MasterConMgr.OpenConnection()
            If loadCalcWbk Then
                LoadCalculationWorkbook(MasterConMgr, pid, projectDir)
            End If
            LoadInputWorkbooks(MasterConMgr, pid, projectDir)
        End Using
    End Sub

    ''' <summary>
    ''' Reloads the current project if it has changed, then copies its properties into this object.
    ''' Returns False only when that reload throws; otherwise True, even when no BU tree view is
    ''' found.
    ''' </summary>
    Public Function LoadCurrentProject() As Boolean Implements ProMoPlus_API.IUCCManagement.LoadCurrentProject
        Using MasterConMgr
            MasterConMgr.OpenConnection()

            Try
                ' Redisplaying first makes CurrentProject and its workbook reflect the stored
                ' project before the values below are read from them.
                If PMDesc.CurrentProject.IsProjectChanged Then
                    PMDesc.DisplayProject(PMDesc.CurrentProject.id)
                End If

            Catch ex As Exception
                Return False
            End Try

            Dim curProject As PMProject = PMDesc.CurrentProject

            With Me
                .Properties = PMDesc.GetUCCProperties()
                .IsProjectActive = curProject.isactive
                ' The numeric project version is turned into spreadsheet-style letters by
                ' GetSpreadsheetLetters.
                .ProjectVerLetter = ProMoPlus.Common.CommonUtility.GetSpreadsheetLetters(PMDesc.CurrentProject.projectver)
                .ProjectLastChange = curProject.lastchgdate


                .LeadBUCode = curProject.LeadBUCode

                ' Both values are reset so a project without a sales commission BU or a BU tree
                ' view does not keep the values of the previously loaded one.
                .SalesComBUCode = ""
                .OrganisationOfBUs = Nothing

                ' The sales commission BU id comes from the workbook defined name
                ' EUCC_PROJECT_SALESCOMBU; the default "0" means there is none.
                Dim salesComBUid As Integer = CInt(ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(PMDesc.Workbook, "EUCC_PROJECT_SALESCOMBU", "0"))

                If salesComBUid > 0 Then
                    Dim SalesComBU As New ProMoPlus_API.BUOrganisation
                    ' Parent id -1 matches no eUCC_BU row, so the parent code is empty and
                    ' FillBUOrganization marks this BU as contracting and participating.
                    FillBUOrganization(MasterConMgr, SalesComBU, salesComBUid, -1)
                    ' BUID is only assigned when the eUCC_BU row is found, so this check skips the
                    ' code for an unknown id.
                    If SalesComBU.BUID > 0 Then


                        .SalesComBUCode = SalesComBU.TerrangaCode

                    End If
                End If

                ' The tree view control is found by the name stored in the defined name
                ' EUCC_TREEVIEW_BU; an empty name is used when it is absent.
                Dim BUTView As PMControl = PMDesc.GetPMControldByName(CStr(ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(PMDesc.Workbook, "EUCC_TREEVIEW_BU", "")))
                If BUTView IsNot Nothing Then
                    If BUTView.Codes.Count > 0 Then
                        ' The array has one slot per tree code; internal tree items are skipped
                        ' without filling a slot, so the slots from i onward keep their default
                        ' value.
                        Dim ArraySize As Integer = BUTView.Codes.Count - 1

                        Dim BUOrgs(ArraySize) As ProMoPlus_API.BUOrganisation
                        Dim i As Integer = 0

                        For Each buItem In BUTView.CodesAndValues

                            Dim extendedBUTVCode As String = CStr(buItem.Key)
                            Dim BUid As Integer
                            Dim parentBUid As Integer
                            ' Each key encodes the BU id and its parent id, which TreeViewUtility
                            ' decodes.
                            TreeViewUtility.GetTreeIDandParentID(extendedBUTVCode, BUid, parentBUid)
                            If TreeViewUtility.IsInternalTreeItem(BUid) Then
                            Else

                                ' The parent id is passed on because -2 marks a non-participating
                                ' BU (see IsParticipatingBU).
                                FillBUOrganization(MasterConMgr, BUOrgs(i), BUid, parentBUid)
                                i += 1
                            End If
                        Next
                        .OrganisationOfBUs = BUOrgs
                    End If


                End If

            End With
        End Using
        Return True

    End Function

    ''' <summary>
    ''' Takes the calculation workbook lock with one conditional UPDATE, which only matches when the
    ''' stored lock is more than six minutes old, so two users cannot both get it. Exactly one
    ''' updated row means success. Otherwise the row is re-read to report why: projectExists False
    ''' for no row, or the holder in beingEditedBy. A user who already holds a fresh lock is refused
    ''' too; RefreshCalculationWorkbookLock is the way to extend it.
    ''' </summary>
    Public Function LockCalculationWorkbook(ByVal pid As Integer, ByRef projectExists As Boolean, ByRef isLocked As Boolean, ByRef beingEditedBy As String) As Boolean Implements ProMoPlus_API.IUCCManagement.LockCalculationWorkbook
        Using MasterConMgr
            MasterConMgr.OpenConnection()
            'Lock the specified project
            Using cmd As DbCommand = MasterConMgr.CreateCommand(String.Format("UPDATE eUCC_projects SET being_edited_by = @being_edited_by, editing_date_time = {0} WHERE pid = @pid and {1}(minute,editing_date_time,{0}) > 6", MasterConMgr.GetDateFncName(), MasterConMgr.GetDateDiffFncName()))
                MasterConMgr.AddParameter(cmd, "@being_edited_by", DbType.String, 50, GetChangeUserName())
                MasterConMgr.AddParameter(cmd, "@pid", DbType.Int32, , pid)

                Dim ret As Integer = cmd.ExecuteNonQuery()
                If ret = 1 Then
                    Return True

                Else
                    Dim editdate As Date
                    ' The editing date is read only to satisfy the signature and is discarded.
                    CheckEUCCProject(pid, projectExists, isLocked, beingEditedBy, editdate)
                    Return False

                End If
            End Using
        End Using
    End Function
    ''' <summary>
    ''' BU version of LockCalculationWorkbook. The command joins MasterConMgr.Transaction so that,
    ''' called from LockAllInputWorkbooks, it runs in that method's transaction.
    ''' </summary>
    Public Function LockInputWorkbook(ByVal pid As Integer, ByVal BUid As Integer, ByRef projectExists As Boolean, ByRef isLocked As Boolean, ByRef beingEditedBy As String) As Boolean Implements ProMoPlus_API.IUCCManagement.LockInputWorkbook
        Using MasterConMgr
            MasterConMgr.OpenConnection()
            'Lock the specified BU input workbook
            Using cmd As DbCommand = MasterConMgr.CreateCommand(String.Format("UPDATE eUCC_projects_BU SET being_edited_by = @being_edited_by, editing_date_time = {0} WHERE pid = @pid and bu_id  = @bu_id and {1}(minute,editing_date_time,{0}) > 6", MasterConMgr.GetDateFncName(), MasterConMgr.GetDateDiffFncName()), MasterConMgr.Transaction)

                MasterConMgr.AddParameter(cmd, "@being_edited_by", DbType.String, 50, GetChangeUserName())
                MasterConMgr.AddParameter(cmd, "@pid", DbType.Int32, , pid)
                MasterConMgr.AddParameter(cmd, "@bu_id", DbType.Int32, , BUid)

                Dim ret As Integer = cmd.ExecuteNonQuery()
                If ret = 1 Then

                    Return True
                Else
                    Dim editdate As Date
                    CheckEUCCProjectBU(pid, BUid, projectExists, isLocked, beingEditedBy, editdate)
                    Return False
                End If
            End Using

        End Using
    End Function

    ''' <summary>
    ''' Moves the lock timestamp to the server's current time and writes the current user's name,
    ''' only where being_edited_by is not empty, meaning a lock is recorded. It does not check who
    ''' held it. It must run at intervals shorter than six minutes, or LockCalculationWorkbook lets
    ''' another user take over.
    ''' </summary>
    Public Sub RefreshCalculationWorkbookLock(ByVal projectID As Integer) Implements ProMoPlus_API.IUCCManagement.RefreshCalculationWorkbookLock

        Using MasterConMgr
            MasterConMgr.OpenConnection()
            'Refresh the eUCC package lock
            Using cmd As DbCommand = MasterConMgr.CreateCommand(String.Format("UPDATE eucc_projects SET being_edited_by = @being_edited_by, editing_date_time = {0} WHERE pid = @pid and being_edited_by <> ''", MasterConMgr.GetDateFncName()))
                MasterConMgr.AddParameter(cmd, "@being_edited_by", DbType.String, 50, GetChangeUserName())
                MasterConMgr.AddParameter(cmd, "@pid", DbType.Int32, , projectID)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' BU version of RefreshCalculationWorkbookLock, with the same six-minute rule.
    ''' </summary>
    Public Sub RefreshInputWorkbookLock(ByVal projectID As Integer, ByVal BUid As Integer) Implements ProMoPlus_API.IUCCManagement.RefreshInputWorkbookLock

        Using MasterConMgr

            MasterConMgr.OpenConnection()
            'Refresh the eUCC package lock
            Using cmd As DbCommand = MasterConMgr.CreateCommand(String.Format("update eucc_projects_bu set being_edited_by = @being_edited_by, editing_date_time = {0} WHERE pid = @pid and bu_id = @bu_id and being_edited_by <> ''", MasterConMgr.GetDateFncName()))
                MasterConMgr.AddParameter(cmd, "@being_edited_by", DbType.String, 50, GetChangeUserName())
                MasterConMgr.AddParameter(cmd, "@pid", DbType.Int32, , projectID)
                MasterConMgr.AddParameter(cmd, "@bu_id", DbType.Int32, , BUid)

                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Saves every workbook named in wbkStatusList in one transaction. An empty key stands for the
    ''' calculation workbook, any other key is a BU code, and each value is the status byte to
    ''' store. An exception before Commit leaves the transaction uncommitted, so a failed save
    ''' writes none of the workbooks.
    ''' </summary>
    Public Sub Save(ByVal pid As Integer, ByVal projectDir As String, ByVal wbkStatusList As System.Collections.Generic.Dictionary(Of String, Integer)) Implements ProMoPlus_API.IUCCManagement.Save

        Using MasterConMgr
            MasterConMgr.OpenConnection()

            Using trans = MasterConMgr.BeginTransaction()
                For Each bu As String In wbkStatusList.Keys
                    ' Key "" gives projectDir\Consolidation.xlsx; key "12" gives
                    ' projectDir\BU12.xlsx.
                    Dim wbkPath As String = projectDir & "\" & If(String.IsNullOrEmpty(bu), ConsolidationWorbookName, InputWorkbookNamePrefix & bu & ".xlsx")

                    ' isNew is passed as True, so CanSaveCalculationWorkbook accepts any
                    ' authenticated user here.
                    If bu = "" AndAlso CanSaveCalculationWorkbook(pid, True) Then
                        Using cmd As DbCommand = MasterConMgr.CreateCommand("update eucc_projects set calculationworkbook = @calculationworkbook, filechecksum = @filechecksum, status = @status where pid = @pid", trans)
                            MasterConMgr.AddParameter(cmd, "@pid", DbType.Int32, pid)
                            MasterConMgr.AddParameter(cmd, "@calculationworkbook", DbType.Binary, ZipUtility.GetFileZipBytes(wbkPath, _UCCpsw))
                            ' The checksum is taken from the unzipped local file, which is what
                            ' LoadCalculationWorkbook later compares against.
                            MasterConMgr.AddParameter(cmd, "@filechecksum", DbType.String, 100, GetChecksum(wbkPath))
                            MasterConMgr.AddParameter(cmd, "@status", DbType.Byte, wbkStatusList(bu))
                            Dim ret As Integer = cmd.ExecuteNonQuery()
                            ' Zero updated rows means no eucc_projects row exists for pid;
                            ' throwing abandons the whole transaction.
                            If ret <> 1 Then
                                Throw New ApplicationException("The project does not exist.")
                            End If
                        End Using
                        ''Save project return values here
                        If Me.ProjectReturnFields IsNot Nothing _
                        AndAlso Me.ProjectReturnFields.Count > 0 Then
                            ' The SET clause is built from non-null entries only: {margin: 1.5,
                            ' cost: Nothing} gives "margin = @margin, ", trimmed to "update
                            ' projects set margin = @margin where id = @pid". Keys are used
                            ' directly as column and parameter names, so each must be a column of
                            ' projects.
                            Dim updsql As String = ""
                            For Each item In Me.ProjectReturnFields

                                If item.Value IsNot Nothing Then
                                    updsql &= String.Format("{0} = @{0}, ", item.Key)
                                End If
                            Next
                            If updsql.Length > 0 Then
                                updsql = String.Format("update projects set {0} where id = @pid", updsql.Substring(0, updsql.Length - 2))
                                Using cmd As DbCommand = MasterConMgr.CreateCommand(updsql, trans)
                                    MasterConMgr.AddParameter(cmd, "@pid", DbType.Int32, pid)


                                    For Each item In Me.ProjectReturnFields

                                        If item.Value IsNot Nothing Then
                                            ' Every return value is sent as a Double.
                                            MasterConMgr.AddParameter(cmd, "@" & item.Key, DbType.Double, item.Value)
                                        End If
                                    Next

                                    cmd.ExecuteNonQuery()
                                End Using
                            End If
                        End If
                    ElseIf CanSaveInputWorkbook(bu, True) Then
                        'Update BU input workbook
                        Dim bu_id As Integer = CInt(MasterConMgr.ExecuteScalar("select id from eucc_bu a join list_relations b on a.id = b.lid and b.pid = " & pid.ToString() & " where bu_code = " & SQLString(bu), trans))
                        If bu_id > 0 Then
                            Using cmd As DbCommand = MasterConMgr.CreateCommand("update eucc_projects_bu set inputworkbook = @inputworkbook, filechecksum = @filechecksum, status = @status where bu_id = @bu_id and pid = @pid", trans)

                                MasterConMgr.AddParameter(cmd, "@bu_id", DbType.Int32, bu_id)
                                MasterConMgr.AddParameter(cmd, "@pid", DbType.Int32, pid)
                                MasterConMgr.AddParameter(cmd, "@inputworkbook", DbType.Binary, ZipUtility.GetFileZipBytes(wbkPath, _UCCpsw))
                                MasterConMgr.AddParameter(cmd, "@filechecksum", DbType.String, 100, GetChecksum(wbkPath))
                                MasterConMgr.AddParameter(cmd, "@status", DbType.Byte, wbkStatusList(bu))

                                Dim ret As Integer = cmd.ExecuteNonQuery()
                                If ret <> 1 Then
                                    Throw New ApplicationException(String.Format("The BU {0} input workbook does not exist.", bu))
                                End If
                            End Using
                        End If
                    End If
                Next
                ' Commit runs only after every key has been processed.
                trans.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Clears the lock by resetting both columns to their column defaults, whoever holds it; the
    ''' argument is the project id.
    ''' </summary>
    Public Sub UnLockCalculationWorkbook(ByVal rowID As Integer) Implements ProMoPlus_API.IUCCManagement.UnLockCalculationWorkbook
        Using MasterConMgr
            MasterConMgr.OpenConnection()
            'Release the eUCC package lock
            Using cmd As DbCommand = MasterConMgr.CreateCommand("UPDATE eUCC_projects SET being_edited_by = default, editing_date_time = default WHERE pid = @pid")
                MasterConMgr.AddParameter(cmd, "@pid", DbType.Int32, , rowID)

                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Clears one BU lock, whoever holds it.
    ''' </summary>
    Public Sub UnLockInputWorkbook(ByVal pid As Integer, ByVal BUid As Integer) Implements ProMoPlus_API.IUCCManagement.UnLockInputWorkbook
        Using MasterConMgr
            MasterConMgr.OpenConnection()
            'Release the eUCC package lock
            Using cmd As DbCommand = MasterConMgr.CreateCommand("UPDATE eUCC_projects_BU SET being_edited_by = default, editing_date_time = default WHERE pid = @pid and bu_id = @bu_id")
                MasterConMgr.AddParameter(cmd, "@pid", DbType.Int32, , pid)
                MasterConMgr.AddParameter(cmd, "@bu_id", DbType.Int32, , BUid)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Filled from PMDesc.GetUCCProperties by LoadCurrentProject.
    ''' </summary>
    Public Property Properties As System.Collections.Generic.Dictionary(Of String, Object) Implements ProMoPlus_API.IUCCManagement.Properties

    ''' <summary>
    ''' Created empty by BeginProjectSaving and filled by the customization library; Save writes its
    ''' non-null entries to the projects table.
    ''' </summary>
    Public Property ProjectReturnFields As System.Collections.Generic.Dictionary(Of String, Object) Implements ProMoPlus_API.IUCCManagement.ProjectReturnFields

    Public Property OrganisationOfBUs As ProMoPlus_API.BUOrganisation() Implements ProMoPlus_API.IUCCManagement.OrganisationOfBUs
        Get
            Return _organisationOfBUs
        End Get
        Set(value As ProMoPlus_API.BUOrganisation())
            _organisationOfBUs = value
        End Set
    End Property

    Public Property LeadBUCode As String Implements ProMoPlus_API.IUCCManagement.LeadBUCode
        Get
            Return _leadBUCode
        End Get
        Set(value As String)
            _leadBUCode = value
        End Set
    End Property
    Public Property SalesComBUCode As String Implements ProMoPlus_API.IUCCManagement.SalesComBUCode
        Get
            Return _salesComBUCode
        End Get
        Set(value As String)
            _salesComBUCode = value
        End Set
    End Property

    ''' <summary>
    ''' Loads the customization assembly on first use and creates its editor type. Returns Nothing
    ''' when the library file does not exist. When a debugger is attached, the assembly path can
    ''' depend on the Windows user name instead of CustomizeLibraryFileName.
    ''' </summary>
    Public Function GetCustomizeLibrary() As ProMoPlus_API.IExcelEditor Implements ProMoPlus_API.IUCCManagement.GetCustomizeLibrary
        If CusExcel Is Nothing _
        AndAlso IO.File.Exists(_PMapp.CustomizeLibraryFileName) Then
            Dim Ass As Reflection.Assembly = Nothing
            If Debugger.IsAttached Then
                If Environment.UserName = "devuser1" Then
                    Ass = Reflection.Assembly.LoadFile("C:\Pro\7.00 sources files\Shared\QDV\Customize_Excel_Editor\bin\Release\Customize_Excel_Editor.dll")
                ElseIf Environment.UserName = "devuser2" Then
                    Ass = Reflection.Assembly.LoadFile("C:\QDV7\Customize_Excel_Editor\bin\Release\Customize_Excel_Editor.dll")
                Else
                    Ass = Reflection.Assembly.LoadFile(_PMapp.CustomizeLibraryFileName)
                End If

            Else
                Ass = Reflection.Assembly.LoadFile(_PMapp.CustomizeLibraryFileName)
            End If

            ' CreateInstance yields Nothing when the type is not found; CusExcel then stays
            ' Nothing and the next call loads again.
            CusExcel = DirectCast(Ass.CreateInstance("Customize_Excel_Editor.Customize_Excel_Editor"), ProMoPlus_API.IExcelEditor)

            'Copy reference assemblies if not present
            'Do not wait for the proApi to do it in the bin folder.
            'Bin folders where Excel editor are running from do not have write access
            Dim promoInstallDir As String = PMApplication.GetInstallationDirectory + "\"
            Dim binFolder As String = _PMapp.GetPMappDirectory + "\bin" + "\"
            ' Only the five named references are copied, each from the installation directory into
            ' the application's bin folder, and only when newer there.
            For Each refAss As Reflection.AssemblyName In Ass.GetReferencedAssemblies
                Select Case refAss.Name
                    Case "ProMoPlus_API", _
                    "SpreadsheetGear2012.Core", _
                    "SpreadsheetGear2012.Drawing", _
                    "SpreadsheetGear2012.Windows.Forms", _
                    "MySql.Data"
                        CopyNewerFile("" & promoInstallDir & refAss.Name + ".dll", _
                                      binFolder + refAss.Name + ".dll")
                End Select
            Next
        End If

        Return CusExcel
    End Function
    ''' <summary>
    ''' Does nothing when the source is missing. Copies, overwriting, when the destination is
    ''' missing or the source was written later (UTC), so an up-to-date destination is left
    ''' untouched.
    ''' </summary>
    Private Sub CopyNewerFile(ByVal sourceFileName As String, ByVal destFileName As String)
        If Not IO.File.Exists(sourceFileName) Then
            Exit Sub
        End If
        If Not IO.File.Exists(destFileName) OrElse IO.File.GetLastWriteTimeUtc(sourceFileName) > IO.File.GetLastWriteTimeUtc(destFileName) Then
            IO.File.Copy(sourceFileName, destFileName, True)
        End If
    End Sub

    Public Property IsProjectActive As Boolean Implements ProMoPlus_API.IUCCManagement.IsProjectActive
        Get
            Return _isProjectActive
        End Get
        Set(value As Boolean)
            _isProjectActive = value
        End Set
    End Property

    Public Property ProjectVerLetter As String Implements ProMoPlus_API.IUCCManagement.ProjectVerLetter
        Get
            Return _projectVerLetter
        End Get
        Set(value As String)
            _projectVerLetter = value
        End Set
    End Property

    Public Property ProjectLastChange As Date Implements ProMoPlus_API.IUCCManagement.ProjectLastChange
        Get
            Return _lastChgDate
        End Get
        Set(value As Date)
            _lastChgDate = value
        End Set
    End Property

    ''' <summary>
    ''' False when the current project is no longer active or absent (the scalar is Nothing), or
    ''' when its stored lastchgdate is later than the one LoadCurrentProject captured. Loaded at
    ''' 10:00 with a stored value of 10:15 gives False; equal values give True.
    ''' </summary>
    Public ReadOnly Property IsCurrentProjectValid As Boolean Implements ProMoPlus_API.IUCCManagement.IsCurrentProjectValid
        Get

            Dim lastChgDate As Object = MasterConMgr.ExecuteScalar("select lastchgdate from projects where isactive = 1 and id = " & PMDesc.CurrentProject.id.ToString())

            If lastChgDate Is Nothing _
                OrElse CDate(lastChgDate) > _lastChgDate Then
                Return False
            Else
                Return True
            End If
        End Get

    End Property

    ''' <summary>
    ''' Each user gets their own folder, named after the login, under the application directory.
    ''' </summary>
    Public Function ProjectDirectory() As String Implements ProMoPlus_API.IUCCManagement.ProjectDirectory
        Return _PMapp.GetPMappDirectory + "\" + _PMapp.CurrentUser.Login
    End Function
    ''' <summary>
    ''' Uses the same server date function as the lock timestamps, so the result is comparable with
    ''' editing_date_time.
    ''' </summary>
    Public Function GetServerDate() As Date Implements ProMoPlus_API.IUCCManagement.GetServerDate

        Return CDate(MasterConMgr.ExecuteScalar(String.Format("select {0}", MasterConMgr.GetDateFncName())))


    End Function
    ''' <summary>
    ''' pid -1 means there is no project, so nothing is loaded. The local checksum stays "" when the
    ''' file does not exist. The query returns a row only when the stored checksum differs and the
    ''' stored workbook is not the empty 0x placeholder written by InsertUCCProject.
    ''' </summary>
    Public Sub LoadCalculationWorkbook(ByVal conMgr As LorsaTro.Data.ConnectionManager, ByVal pid As Integer, ByVal projectDir As String)

        If pid = -1 Then
            Exit Sub
        End If

        Dim zipBytes As Byte() = Nothing
        Dim wbkPath As String = projectDir & "\" & "Consolidation.xlsx"
        Dim chkSum As String = ""
        If IO.File.Exists(wbkPath) Then
            chkSum = GetChecksum(wbkPath)
        End If


        Using cmd As DbCommand = conMgr.CreateCommand("select CalculationWorkbook from eUCC_Projects where pid = @pid and filechecksum <> @filechecksum and CalculationWorkbook <> 0x")
            conMgr.AddParameter(cmd, "@pid", DbType.Int32, pid)
            conMgr.AddParameter(cmd, "@filechecksum", DbType.String, 100, chkSum)
            Using dr As DbDataReader = cmd.ExecuteReader()
                If dr.Read() Then
                    zipBytes = CType(dr("CalculationWorkbook"), Byte())
                    Dim tmpFileName As String = LorsaTro.Common.CommonUtility.GetQdvTempFileName("zip", "QDVTempFiles")
                    Try
                        IO.File.WriteAllBytes(tmpFileName, zipBytes)
                        ' If the bytes cannot be unzipped with the decrypted password, they are
                        ' taken to be a plain xlsx and copied over the consolidation file.
                        If Not ZipUtility.UnZip(tmpFileName, projectDir, "", Crypto.DecryptData(_UCCpsw)) Then
                            Dim tmpXlsxFileName As String = LorsaTro.Common.CommonUtility.GetQdvTempFileName("xlsx", "QDVTempFiles")
                            Try
                                IO.File.WriteAllBytes(tmpXlsxFileName, zipBytes)
                                IO.File.Copy(tmpXlsxFileName, wbkPath, True)
                            Finally
                                ProMoPlus.Common.CommonUtility.SafeDeleteFile(tmpXlsxFileName)
                            End Try
                        End If
                    Finally
                        ' Both temporary files are deleted in Finally blocks, whether the
                        ' extraction succeeds or throws.
                        ProMoPlus.Common.CommonUtility.SafeDeleteFile(tmpFileName)
                    End Try
                End If
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Splits a tree code such as "15;3" into BUid 15 and parentBUid 3. A first part of "0", or a
    ''' count of parts other than two, leaves both outputs unchanged. The return value is False on
    ''' every path.
    ''' </summary>
    Private Shared Function GetTreeIDandParentID(ByVal code As String, ByRef BUid As Integer, ByRef parentBUid As Integer) As Boolean
        Dim _code = code.Split(CChar(";"))
        If _code(0) = "0" Then
            Return False
        End If

        If _code.Length = 2 Then

            BUid = CInt(_code(0))
            parentBUid = CInt(_code(1))


        End If
        Return False
    End Function
    ''' <summary>
    ''' Fills BUorg from the eUCC_BU row with id BUid; the subquery adds the parent's bu_code.
    ''' ParentBUID receives that parent code, not an id. A BU with no parent code is contracting.
    ''' When parentBUid is -2 the BU is non-participating, so it is made non-contracting and
    ''' entitled to sales commission. Example: parent -1 gives code "", so contracting True,
    ''' participating True and commission False. No row leaves BUorg unchanged.
    ''' </summary>
    Public Shared Sub FillBUOrganization(ByVal UCCconMgr As ConnectionManager, ByRef BUorg As ProMoPlus_API.BUOrganisation, ByVal BUid As Integer, ByVal parentBUid As Integer)

        Using BUdr As DbDataReader = UCCconMgr.GetDataReader("SELECT *,(SELECT bu_code FROM eUCC_BU WHERE id = " & parentBUid & ") as parentcode FROM eUCC_BU WHERE id = " & BUid)
            If BUdr.Read() Then
                BUorg.BUID = CInt(BUdr("id"))
                BUorg.TerrangaCode = CStr(BUdr("bu_code"))
                BUorg.BUName = CStr(BUdr("bu_name"))
                BUorg.IsTFCU = CBool(BUdr("tfcu"))
                Dim parentcode As String = If(IsDBNull(BUdr("parentcode")), "", CStr(BUdr("parentcode")))

                BUorg.ParentBUID = parentcode
                If parentcode.Trim = "" Then
                    BUorg.IsContracting = True
                Else
                    BUorg.IsContracting = False
                End If

                BUorg.Currency = CStr(BUdr("cur_code"))
                BUorg.DefaultAFactor = CDbl(BUdr("a_factor"))
                BUorg.DefaultSFactor = CDbl(BUdr("s_factor"))

                BUorg.IsParticipating = IsParticipatingBU(parentBUid)
                If BUorg.IsParticipating = False Then
                    BUorg.IsContracting = False
                    BUorg.IsentitledToSalesCommission = True
                Else
                    BUorg.IsentitledToSalesCommission = False

                End If
            End If
        End Using

    End Sub

    ''' <summary>
    ''' Creates the project's row with an empty 0x workbook and status 0, only if none exists, so
    ''' repeated calls are harmless. It runs in the caller's transaction on conMgr.
    ''' </summary>
    Public Sub InsertUCCProject(ByVal conMgr As ConnectionManager, ByVal pid As Integer)
        Using cmd As DbCommand = conMgr.CreateCommand("insert into eucc_projects (pid,calculationworkbook,status) select @pid, 0x, 0 where not exists(select * from eucc_projects where pid = @pid)", conMgr.Transaction)
            conMgr.AddParameter(cmd, "@pid", DbType.Int32, pid)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' Creates the BU row with an empty 0x workbook, only if none exists for this BU and project,
    ''' in the caller's transaction.
    ''' </summary>
    Public Sub InsertUCCProjectBU(ByVal conMgr As ConnectionManager, ByVal pid As Integer, ByVal bu_id As Integer)
        Using cmd As DbCommand = conMgr.CreateCommand("insert into eucc_projects_bu (bu_id, pid, inputworkbook) select @bu_id, @pid, 0x where not exists(select * from eucc_projects_bu where bu_id = @bu_id and pid = @pid)", conMgr.Transaction)
            conMgr.AddParameter(cmd, "@pid", DbType.Int32, pid)
            conMgr.AddParameter(cmd, "@bu_id", DbType.Int32, bu_id)
            cmd.ExecuteNonQuery()
        End Using
    End Sub


    Public Sub LoadInputWorkbooks(ByVal conMgr As LorsaTro.Data.ConnectionManager, ByVal pid As Integer, ByVal projectDir As String)

        If pid = -1 Then
            Exit Sub
        End If

        Dim zipBytes As Byte() = Nothing

        Dim buList As New List(Of Integer)

        Using cmd As DbCommand = conMgr.CreateCommand("select bu_id, filechecksum, b.bu_code from eucc_projects_bu a join eucc_bu b on a.bu_id = b.id where pid = @pid and InputWorkbook <> 0x")
            conMgr.AddParameter(cmd, "pid", DbType.Int32, pid)
            Using dr As DbDataReader = cmd.ExecuteReader()
                While dr.Read()
                    Dim wbkPath As String = projectDir & "\" & "BU" & dr("bu_code").ToString & ".xlsx"
                    Dim chkSum As String = ""
                    If IO.File.Exists(wbkPath) Then
                        chkSum = GetChecksum(wbkPath)
                    End If
                    ' A NULL stored checksum reads as "", so it counts as unchanged only when the
                    ' local file is absent.
                    If Not chkSum = CStr(dr("filechecksum").ToString) Then
                        buList.Add(CInt(dr("bu_id")))
                    End If
                End While
            End Using
        End Using


        ' When every local input workbook already matches, the second query is skipped.
        If buList.Count > 0 Then

            Using cmd As DbCommand = conMgr.CreateCommand("select bu_id, InputWorkbook, b.bu_code from eucc_projects_bu a join eucc_bu b on a.bu_id = b.id where pid = @pid and bu_id = @bu_id")
                conMgr.AddParameter(cmd, "@pid", DbType.Int32, pid)
                conMgr.AddParameter(cmd, "@bu_id", DbType.Int32, 0)
                For Each bu_id In buList

                    cmd.Parameters("@bu_id").Value = bu_id

                    Using dr As DbDataReader = cmd.ExecuteReader()
                        If dr.Read() Then
                            zipBytes = CType(dr("InputWorkbook"), Byte())
                            Dim tmpFileName As String = LorsaTro.Common.CommonUtility.GetQdvTempFileName("zip", "QDVTempFiles")
                            Try
                                IO.File.WriteAllBytes(tmpFileName, zipBytes)
                                If Not ZipUtility.UnZip(tmpFileName, projectDir, "", Crypto.DecryptData(_UCCpsw)) Then
                                    Dim tmpXlsxFileName As String = LorsaTro.Common.CommonUtility.GetQdvTempFileName("xlsx", "QDVTempFiles")
                                    Try
                                        IO.File.WriteAllBytes(tmpXlsxFileName, zipBytes)
                                        IO.File.Copy(tmpXlsxFileName, projectDir & "\" & "BU" & dr("bu_code").ToString & ".xlsx", True)
                                    Finally
                                        ProMoPlus.Common.CommonUtility.SafeDeleteFile(tmpXlsxFileName)
                                    End Try
                                End If
                            Finally
                                ProMoPlus.Common.CommonUtility.SafeDeleteFile(tmpFileName)
                            End Try
                        End If
                    End Using
                Next
            End Using
        End If


    End Sub

    ''' <summary>
    ''' Parent id -2 marks a non-participating BU; any other value, -1 included, counts as
    ''' participating.
    ''' </summary>
    Public Shared Function IsParticipatingBU(ByVal parentID As Integer) As Boolean

        Return parentID <> -2

    End Function

    ''' <summary>
    ''' Returns the SHA1 hash of the file as uppercase hex without separators, 40 characters; bytes
    ''' 0A FF give "0AFF". Save stores this value and both loaders compare against it.
    ''' </summary>
    Public Shared Function GetChecksum(ByVal FileName As String) As String
        Using stream As IO.FileStream = IO.File.OpenRead(FileName)
            Dim checkSum As Byte()
            Dim sha1 As New System.Security.Cryptography.SHA1Managed()
            checkSum = sha1.ComputeHash(stream)
            Return BitConverter.ToString(checkSum).Replace("-", [String].Empty)
        End Using
    End Function
    ''' <summary>
    ''' Loads eucc_currencies once into the shared cache, keyed by the currency number as text;
    ''' later calls return the cache without querying. A repeated number would make Dictionary.Add
    ''' throw.
    ''' </summary>
    Public Function GetCurrencies() As System.Collections.Generic.Dictionary(Of String, ProMoPlus_API.PMCurrency) Implements ProMoPlus_API.IUCCManagement.GetCurrencies


        If _currencies Is Nothing Then
            Dim curs As New System.Collections.Generic.Dictionary(Of String, ProMoPlus_API.PMCurrency)

            Using MasterConMgr

                MasterConMgr.OpenConnection()
                Using dr As DbDataReader = MasterConMgr.GetDataReader("select * from eucc_currencies order by number")

                    While dr.Read()
                        curs.Add(CStr(dr("number")), New PMCurrency(CStr(dr("number")), CStr(dr("description")), CDbl(dr("rate_vs_euro")), CDbl(dr("positive_cash_flow")), CDbl(dr("negative_cash_flow"))))
                    End While
                End Using
            End Using
            _currencies = curs

        End If
        Return _currencies
    End Function

    Public Function CalculationWorkbookExists(ByVal pid As Integer) As Boolean Implements ProMoPlus_API.IUCCManagement.CalculationWorkbookExists

        ' True when the project has a row whose workbook is not the empty placeholder.
        Return MasterConMgr.ExecuteScalar("select id from eucc_projects where calculationworkbook <> 0x and pid = " & pid) IsNot Nothing

    End Function
    ''' <summary>
    ''' Unauthenticated users are refused. Users with access to all branches, project admins, or any
    ''' authenticated user when isNew is True may save; everyone else is refused.
    ''' </summary>
    Public Function CanSaveCalculationWorkbook(ByVal pid As Integer, ByVal isNew As Boolean) As Boolean Implements ProMoPlus_API.IUCCManagement.CanSaveCalculationWorkbook

        Dim cUser As PMUser = _PMapp.CurrentUser

        If cUser.IsAuthenticated Then
            If cUser.HasAllBranchAccess Then
            ElseIf PMDesc.CurrentProject.CurrentUserIsProjectAdmin Then
            ElseIf isNew Then
            Else
                Return False
            End If
        Else
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Unauthenticated users are refused. All-branch users, and users whose update list contains
    ''' BUcode, may save. A project admin may save only when projectAdminCanSaveThisBU is True.
    ''' Example: a project admin whose list lacks the code, with the flag False, gets False.
    ''' </summary>
    Public Function CanSaveInputWorkbook(ByVal BUcode As String, ByVal projectAdminCanSaveThisBU As Boolean) As Boolean Implements ProMoPlus_API.IUCCManagement.CanSaveInputWorkbook

        Dim cUser As PMUser = _PMapp.CurrentUser

        If cUser.IsAuthenticated Then
            If cUser.HasAllBranchAccess Then
            ElseIf cUser.CanUpdateWorkbookBUCodeList.Contains(BUcode) Then
            ElseIf PMDesc.CurrentProject.CurrentUserIsProjectAdmin Then
                If projectAdminCanSaveThisBU Then
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Else
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Locks every BU row of the project in turn inside one transaction. The first failure sets
    ''' lockedBUcode and returns False before Commit, with projectExists, isLocked and beingEditedBy
    ''' reported for that BU. On success lockedBUcode is left unchanged. A project with no BU rows
    ''' returns True.
    ''' </summary>
    Public Function LockAllInputWorkbooks(ByVal pid As Integer, ByRef projectExists As Boolean, ByRef isLocked As Boolean, ByRef lockedBUcode As String, ByRef beingEditedBy As String) As Boolean Implements ProMoPlus_API.IUCCManagement.LockAllInputWorkbooks
        Using MasterConMgr
            MasterConMgr.OpenConnection()

            Dim projBU As DataTable = MasterConMgr.GetDataTable2("select a.bu_id, b.bu_code from eucc_projects_bu a join eucc_bu b on a.bu_id = b.id where a.pid = " & pid.ToString)
            Using trans = MasterConMgr.BeginTransaction
                For Each row As DataRow In projBU.Rows
                    If LockInputWorkbook(pid, CInt(row("bu_id")), projectExists, isLocked, beingEditedBy) = False Then
                        lockedBUcode = CStr(row("bu_code"))
                        Return False
                    End If
                Next
                trans.Commit()
                Return True
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Clears the lock of every BU row of the project at once, whoever holds each lock.
    ''' </summary>
    Public Sub UnLockAllInputWorkbooks(ByVal pid As Integer) Implements ProMoPlus_API.IUCCManagement.UnLockAllInputWorkbooks
        Using MasterConMgr
            MasterConMgr.OpenConnection()
            'Release all eUCC BU locks of the project
            Using cmd As DbCommand = MasterConMgr.CreateCommand("update eucc_projects_bu set being_edited_by = default, editing_date_time = default WHERE pid = @pid")
                MasterConMgr.AddParameter(cmd, "@pid", DbType.Int32, , pid)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Replaces the zip password that Save and both loaders use.
    ''' </summary>
    Public WriteOnly Property EEP As String Implements ProMoPlus_API.IUCCManagement.EEP
        Set(value As String)
            _UCCpsw = value
        End Set

    End Property

    ''' <summary>
    ''' Must run before Save for return fields to be written. A new dictionary is created first, so
    ''' values from an earlier save are dropped. The library then receives the custom properties and
    ''' the project number, and is handed the dictionary to fill. Without a library the dictionary
    ''' stays empty and Save writes no return fields.
    ''' </summary>
    Public Sub BeginProjectSaving(ByVal number As String, ByVal customProperties As System.Collections.Generic.Dictionary(Of String, Object)) Implements ProMoPlus_API.IUCCManagement.BeginProjectSaving

        Me.ProjectReturnFields = New System.Collections.Generic.Dictionary(Of String, Object)

        Dim piApi As IExcelEditor = GetCustomizeLibrary()
        If piApi IsNot Nothing Then
            piApi.Properties = customProperties
            piApi.BeginProjectSaving(number)
            piApi.SetProjectReturnFields(Me.ProjectReturnFields)
        End If


    End Sub



End Class
