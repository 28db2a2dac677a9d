' Part of the shared API object: it holds per-instance state such as settings objects, working
' directories, the database path list and the collections of open estimates and article and set
' databases, plus process-wide shared flags and separators. It builds a lookup of control rules
' from a spreadsheet embedded in the assembly. It creates set databases, either as a file or on a
' database server, and opens them through a reuse check on the GroupDatabases collection that
' counts repeated opens. It adds parameters to database commands. It also reads and deletes the
' buffer-memory rows that an estimate keeps in its SourceBuffer or UndoRedoBuffer tables.
' OpenGroupDatabase refuses to run until QDApiWasInitialized has been set.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Linq
Imports System.Data.SQLite
Imports System.Runtime.Serialization.Formatters.Binary
Imports LorsaTro.Common
Imports LorsaTro.Data
Imports LorsaTro.Data.Database
Imports LorsaTro.Data.DatabaseType
Imports System.Security.Cryptography

Imports EidClass
Imports SpreadsheetGear
Imports Microsoft.VisualBasic.PowerPacks

Imports System.Transactions
Imports LorsaTro.Common.LicenseVersion
Imports System.Threading.Thread
Imports QDAPI.Common

Namespace QDAPI
<Serializable()>
Partial Public Class Common


    Public QDVModuleSettingsWeb As QDVSettingsModule
    Public CommonSettingsWeb As QDVSettingsCommon

    Friend QDUserRoamingPath As String
    Friend QDUserLocalPath As String

    Friend TheCacheDiskDir As String
    Friend TheLastSavedDir As String
    Friend TheCommonDir As String
    Friend TheDatabaseDir As String
    Friend TheLocalDir As String

    Friend TempDirectory As String

    Public Const DefaultDateTimeFormat As String = "dd/MM/yyyy hh:mm:ss"

    Public Const ErrorNumber As Double = 1.0E+70
    Public Const ErrorNumberCheck As Double = 1.0E+40

    Public Const QDVTempFilesMain As String = "QDVTempFilesMain"
    Public Const QDVTempFilesConverter As String = "QDVTempFilesConverter"
    Public Const QDVTempFilesManagement As String = "QDVTempFilesManagement"

    Public Debugging As Boolean
    Public DebugNr As Integer
    Public StopWatch As Stopwatch
    Public StoredDebugInfo As List(Of String)

    Public Mainform As clGuiWrapper

    Public _InterfaceMDIForm As ImacrosMDIMenus
    Public CommonSettings As QDVSettingsCommon
    Public QDVModuleSettings As QDVSettingsModule
    Public MainSettings As QDVSettingsMain

    Friend PreventFromConnectingToContextAgain As Boolean


    Public Shared Event FixedDurationUsed As FixedDurationUsedEventHandler

    ''' <summary>
    ''' Built during field initialisation with a reference to this instance, so each Common owns its
    ''' own BlobManager.
    ''' </summary>
    Public MyBlobManager As New BlobManager(Me)

    Private Shared _qdv_settings_file As String
    Private Shared _qdv_module_settings_file As String

    ''' <summary>
    ''' Fixed size of the database path list: LastUsedDatabasePathNo scans indexes 0 to 99 of
    ''' _dataPaths, so any array assigned to DatabasePaths needs at least this many entries.
    ''' </summary>
    Public Const NumberOfDatabasePaths As Integer = 100
    Public Const NumberFavoriteDatabases As Integer = 10
    Public Const NumberSetDepths As Integer = 9
    Public Shared CustomArticlesImageObject As Object
    Public Shared CustomFunctionsImageObject As Object
    Public Shared CustomConnectionImageObject As Object

    Private Shared _usage As Usage

    Private _dataPaths() As String

    ''' <summary>
    ''' Holds -1 until LastUsedDatabasePathNo has found the last filled path; that property then
    ''' caches the zero-based index here.
    ''' </summary>
    Private _lastUsedDataPathIdx As Integer


    Private Shared MyAPIs As New List(Of Common)

    Public Estimates As Collection
    Public ArticleDatabases As Collection
    Public GroupDatabases As Collection

    Public MainWaitingBar As INotifyProgress

    Public Shared MustBeSilent As Boolean = False
    Public Shared DontDowngradeOfUpgrade As Boolean = False
    Public Shared DontSaveEstimates As Boolean = False

    Public Shared LicenseIdentifier As String = ""

    Public Shared CustomArticlesVersion As Integer = 0
    Public Shared CustomFunctionsVersion As Integer = 0
    Public Shared CustomConnectionVersion As Integer = 0

    Public Shared WorkbookSetForCurves As IWorkbookSet = Nothing
    Public Shared WorkbookForCustomCurves As IWorkbook = Nothing
    Public Shared WorkbookForSystemCurves As IWorkbook = Nothing

    Private IndexOfBuffers As Integer
    Private QDApiWasInitialized As Boolean

    ''' <summary>
    ''' Maps one edition code from the control sheet to an edition value; any other text, including
    ''' an empty cell, gives Undefined.
    ''' </summary>
    Private Function GetEdition(TextInput As String) As QDV7Versions
        Select Case TextInput
            Case "S" : Return QDV7Versions.Small
            Case "E" : Return QDV7Versions.Expert
            Case "U" : Return QDV7Versions.UnlimitedtotheMax
            Case Else : Return QDV7Versions.Undefined
        End Select
    End Function

    ''' <summary>
    ''' Post-increment helper: returns the value before adding one, so a call such as .Cells(i,
    ''' Inc(tmpint)) reads the current column and moves tmpint on to the next.
    ''' </summary>
    Private Function Inc(ByRef val As Integer) As Integer
        val = val + 1
        Return val - 1
    End Function

    ''' <summary>
    ''' Reads the first worksheet of the embedded resource named "QDAPI." plus EmbeddedFromFile and
    ''' returns one ControlInfo per data row, keyed by the text in column 9. Row 0 is skipped as a
    ''' header. Any failure while opening or reading is shown in a message box, and the rows
    ''' gathered so far are still returned. The workbook is closed in the Finally block either way.
    ''' </summary>
    Function LoadControlInfo(EmbeddedFromFile As String) As Dictionary(Of String, ControlInfo)
        Dim ws As IWorksheet
        Dim wbs As IWorkbookSet = Factory.GetWorkbookSet()
        Dim wb As IWorkbook = Nothing

        Dim list As New Dictionary(Of String, ControlInfo)
        Try

            Dim MemoryStream As System.IO.Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("QDAPI." & EmbeddedFromFile)
            wb = wbs.Workbooks.OpenFromStream(MemoryStream)

            ws = wb.Worksheets(0)
            With ws

                Dim CtrlInfo As ControlInfo

                ' Cells are zero-based (row, column), so rows 1 to RowCount-1 are the data rows
                ' under the header.
                For i As Integer = 1 To .UsedRange.RowCount - 1
                    CtrlInfo.Name = .Cells(i, 9).Text
                    ' An explicit marker in column 15 wins. Otherwise the row is terminating when
                    ' it is the last row, or when the next row's value in column 10 (the
                    ' NumberFavoriteDatabases constant is used as the column index) is not larger.
                    ' With values 1, 2, 2, the first row with 2 gets "x" and the row with 1 gets
                    ' "".
                    If .Cells(i, 15).Text <> "" Then
                        CtrlInfo.Terminating = .Cells(i, 15).Text
                    ElseIf i = ws.UsedRange.RowCount - 1 OrElse CInt(ws.Cells(i + 1, NumberFavoriteDatabases).Value) <= CInt(ws.Cells(i, NumberFavoriteDatabases).Value) Then
                        CtrlInfo.Terminating = "x"
                    Else
                        CtrlInfo.Terminating = ""
                    End If

                    ' Consecutive fields start at column 16: the 33 fields from BoQCondensed to
                    ' BottomWorkbook read columns 16 to 48, which leaves tmpint at 49.
                    Dim tmpint As Integer = 16
                    CtrlInfo.BoQCondensed = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.BoQExpanded = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.Database = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.OVH_Minutes = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.Minutes = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.Nomenclatures = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.Overhead = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.NoEstimate = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.PlannerG = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.PlannerRC = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.PlannerR = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.PlannerS = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.PlannerM = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.Boq1 = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.Boq2 = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.GroupLeft = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.GroupRight = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.GroupShapes = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.NativeWorkbook = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.EmbeddedWorkbook = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.ArticleManager = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.ReportWBS = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.ReportWBSDetail = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.ReportMinutes = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.ReportNomen = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.ReportOverhead = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.ReportPivot = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.ReportCallOffContract = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.FirstHeader = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.NextHeader = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.Bottom = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.OptionsHeader = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.BottomWorkbook = .Cells(i, Inc(tmpint)).Text

                    ' Skips columns 49 and 50, so the eight Profile fields read columns 51 to 58
                    ' and tmpint ends at 59.
                    tmpint += 2
                    CtrlInfo.ProfileWBS = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.ProfileMinutes = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.ProfileNomen = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.ProfileOverhead = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.ProfilePlanner = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.ProfileBoQ = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.ProfileReport = .Cells(i, Inc(tmpint)).Text
                    CtrlInfo.ProfileEmbed = .Cells(i, Inc(tmpint)).Text


                    ' These fields use fixed column numbers and do not move tmpint.
                    CtrlInfo.Hidden = .Cells(i, 11).Text
                    CtrlInfo.HideByDerogation = "" ' obeject will be overwritten depending on derogation state
                    CtrlInfo.Converter = .Cells(i, 24).Text
                    CtrlInfo.Management = .Cells(i, 16).Text ' Changed from aa to 16

                    ' Reads column 59 through Inc, which leaves tmpint at 60.
                    CtrlInfo.AllowedInEdition = GetEdition(.Cells(i, Inc(tmpint)).Text)

                    ' Skips columns 60 to 63, so the eight Edition fields read columns 64 to 71.
                    tmpint += 4

                    CtrlInfo.EditionWBS = GetEdition(.Cells(i, Inc(tmpint)).Text)
                    CtrlInfo.EditionMinutes = GetEdition(.Cells(i, Inc(tmpint)).Text)
                    CtrlInfo.EditionNomen = GetEdition(.Cells(i, Inc(tmpint)).Text)
                    CtrlInfo.EditionOverheadUser = GetEdition(.Cells(i, Inc(tmpint)).Text)
                    CtrlInfo.EditionOverheadNative = GetEdition(.Cells(i, Inc(tmpint)).Text)
                    CtrlInfo.EditionPlanner = GetEdition(.Cells(i, Inc(tmpint)).Text)
                    CtrlInfo.EditionBoQ = GetEdition(.Cells(i, Inc(tmpint)).Text)
                    CtrlInfo.EditionReport = GetEdition(.Cells(i, Inc(tmpint)).Text)


                    ' When a name repeats, the first row is kept and the later one is only
                    ' reported; loading goes on with the next row.
                    If list.ContainsKey(CtrlInfo.Name) Then
                        MsgBox("Info for development: The file '" & EmbeddedFromFile & "' contains a double control : '" & CtrlInfo.Name & "'.  Please correct!", MsgBoxStyle.Critical, "Error")
                    Else
                        list.Add(CtrlInfo.Name, CtrlInfo)
                    End If

                Next
            End With
        Catch ex As Exception
            MsgBox("Info for development. The file '" & EmbeddedFromFile & "' is not valid. Please examine!" & vbCrLf & vbCrLf &
                   ex.Message, MsgBoxStyle.Exclamation)
        Finally
            If wb IsNot Nothing Then wb.Close()
        End Try

        Return list
    End Function

    ''' <summary>
    ''' Taken from the application culture; the conversion to Char keeps the first character of the
    ''' culture string.
    ''' </summary>
    Public Shared ReadOnly Property DecimalSeparator As Char
        Get
            Return My.Application.Culture.NumberFormat.NumberDecimalSeparator
        End Get
    End Property

    Public Shared ReadOnly Property ThousandSeparator As Char
        Get
            Return My.Application.Culture.NumberFormat.NumberGroupSeparator
        End Get
    End Property

    ''' <summary>
    ''' Falls back to ";" when the culture's list separator equals the decimal separator. For
    ''' example, a culture set to "," for both gets ";", so lists of decimal numbers can still be
    ''' split.
    ''' </summary>
    Public Shared ReadOnly Property ListSeparator As Char
        Get
            If My.Application.Culture.TextInfo.ListSeparator <> DecimalSeparator Then
                Return My.Application.Culture.TextInfo.ListSeparator
            End If
            Return ";"c  'In case the user changes the control panel to the same value as the decimal separator. The separator will be as well ";"
        End Get
    End Property

    ''' <summary>
    ''' Does nothing unless the API runs as WebController; only then is the text forwarded over the
    ''' dispatcher's client connection.
    ''' </summary>
    Public Shared Sub SendInfoToWebClient(info As String)
        If UsageOfAPI = Common.Usage.WebController Then
            Dispatcher.ClientConnection.SendInfoToClient(info)
        End If
    End Sub

    Public Shared ReadOnly Property UsageOfAPI As Usage
        Get
            Return _usage
        End Get
    End Property

    ''' <summary>
    ''' One-element arrays. The properties below hand out these same array references, so a caller
    ''' that changes an element changes the shared default.
    ''' </summary>
    Private Shared _DefaultColumnsSettings(0) As ColumnDefiner
    Private Shared _DefaultColumnsArticlesSettings(0) As ColumnDefiner
    Private Shared _DefaultColumnsSetsSettings(0) As ColumnDefiner

    Public Shared ReadOnly Property DefaultColumnsSettings As ColumnDefiner()
        Get
            Return _DefaultColumnsSettings
        End Get
    End Property

    Public Shared ReadOnly Property DefaultColumnsArticlesSettings As ColumnDefiner()
        Get
            Return _DefaultColumnsArticlesSettings
        End Get
    End Property

    Public Shared ReadOnly Property DefaultColumnsSetsSettings As ColumnDefiner()
        Get
            Return _DefaultColumnsSetsSettings
        End Get
    End Property

    Public Sub OpenDiscountFile(PathToFile As String)
        MyMsgBoxForAPI(My.Resources.NOAVAILAIBLEYET, MsgBoxStyle.Exclamation)
    End Sub

    Public Property DatabasePaths() As String()
        Get
            Return _dataPaths
        End Get
        Set(ByVal value As String())
            _dataPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Gives the one-based number of the last non-empty database path. On the first call it scans
    ''' from index 99 down to 0 and caches the index it finds. With paths at 0 to 4 filled, the
    ''' cached index is 4 and the result is 5. When every entry is empty, the index stays -1, the
    ''' result is 0, and the scan runs again on the next call. A Nothing entry compares equal to ""
    ''' in VB, so it counts as empty.
    ''' </summary>
    Public ReadOnly Property LastUsedDatabasePathNo() As Integer
        Get
            ' The cache is only filled here. Setting DatabasePaths does not reset it.
            If _lastUsedDataPathIdx = -1 Then
                For i = NumberOfDatabasePaths - 1 To 0 Step -1
                    If _dataPaths(i) <> "" Then
                        _lastUsedDataPathIdx = i
                        Exit For
                    End If
                Next
            End If
            Return _lastUsedDataPathIdx + 1
        End Get
    End Property


    ''' <summary>
    ''' Built once from the user's temp folder when the class is first used.
    ''' </summary>
    Public Shared ErrorFileName As String = System.IO.Path.GetTempPath() & "QDVErrors.txt"

    Public Shared LocalDatabaseServerProviderName As String = ""
    Public Shared RemoteDatabaseServerProviderName As String = "ProviderRemoteDatabaseServer"
    Public Shared RemoteDatabaseServiceProviderName As String = "ProviderRemoteDatabaseService"
    Public Shared OracleServer As String = "OracleServer"

    Public Shared ArticleDatabaseExtension As String = ".qdb"
    Public Shared SetDatabaseExtension As String = ".grp"

    Private Shared SilentMessagesStack() As String = Nothing
    Private Shared _ProjectManagementDisabled As Boolean = False

    Public Shared Property ProjectManagementDisabled As Boolean
        Get
            Return _ProjectManagementDisabled
        End Get
        Set(value As Boolean)
            _ProjectManagementDisabled = value
        End Set
    End Property

    Public Shared ReadOnly CurrencyFields As String() = New String() {"CostPerUnit", "TotalCost",
                                            "PublicCost", "CostAfterRebate", "CalculatedSellingPricePerUnit", "LineSellingPricePerUnit", "LineSellingTotalPrice", "GroupSellingPricePerUnit", "GroupSellingTotalPrice", "RealCostPerUnitMT", "TotalMaterial",
                                            "TotalCostForTime", "CalculatedSellingPricePerUnitMT", "RealSellingPricePerUnitMT", "TotalSellingPriceMT", "TimeRate", "CostForTimePerUnit",
                                            "CalculatedSellingPricePerUnitWF", "RealSellingPricePerUnitWF", "TotalSellingPriceWF", "TotalCostPL",
                                            "TotalCostPerUnitEstCur"}
#Disable Warning BC42105 ' Function does not return a value on all code paths
    ''' <summary>
    ''' Linear search of CurrencyFields. When no entry matches, the loop ends without a Return and
    ''' the function yields the Boolean default, False.
    ''' </summary>
    Public Shared Function CurrencyFieldsContains(field As String) As Boolean
        For Each value In CurrencyFields
            If value = field Then Return True
        Next
    End Function
#Enable Warning BC42105 ' Function does not return a value on all code paths


    Public Shared ReadOnly UnitOfTheListFields As String() = New String() {"RealTimePerUnit", "TotalTime", "GrossTime", "TotalTimePL"}

#Disable Warning BC42105 ' Function does not return a value on all code paths
    ''' <summary>
    ''' Same lookup pattern over UnitOfTheListFields; a field that is not found gives False.
    ''' </summary>
    Public Shared Function UnitOfTheListFieldsContains(field As String) As Boolean
        For Each value In UnitOfTheListFields
            If value = field Then Return True
        Next
    End Function
#Enable Warning BC42105 ' Function does not return a value on all code paths

    Public ReadOnly Property ApiIsInitialized As Boolean
        Get
            Return QDApiWasInitialized
        End Get
    End Property

    ''' <summary>
    ''' Creates an empty set database. For a file database, it first proves the target folder is
    ''' writable, checks the extension, then deletes or refuses an existing file and creates seven
    ''' tables. For a server database, it creates the named database with the given collation and
    ''' runs the embedded MSSQL script. Both branches then write a #FILEVERSION# row with value 19
    ''' into SettingsTable.
    ''' </summary>
    Public Shared Sub CreateGroupDataBase(DatabaseFullPath As String, OverWrite As Boolean, collationName As String)
        Using connManager As ConnectionManager = GetConnectionManager(DatabaseFullPath, "")
            ' The name is kept in dbName and cleared on the manager. Only the server branch puts
            ' it back, after CreateDatabase, so that branch's OpenConnection runs without a
            ' database name.
            Dim dbName As String = connManager.DatabaseName
            connManager.DatabaseName = ""
            If DatabaseFullPath = "" Then
                Throw New QDAPIException(30002, "")
            End If
            If connManager.IsFileDatabase Then
                Try
                    ' Writes and deletes a small trywrite.tmp in the target folder. An unwritable
                    ' folder then fails here as 30003, before any existing file is touched. A
                    ' stale tmp file left from an earlier run is removed first.
                    If System.IO.File.Exists(CommonFunctions.GetPath(DatabaseFullPath) & "trywrite.tmp") Then
                        My.Computer.FileSystem.DeleteFile(CommonFunctions.GetPath(DatabaseFullPath) & "trywrite.tmp")
                    End If
                    Dim writer As New System.IO.StreamWriter(CommonFunctions.GetPath(DatabaseFullPath) & "trywrite.tmp", False)
                    writer.WriteLine("test")
                    writer.Close()
                    My.Computer.FileSystem.DeleteFile(CommonFunctions.GetPath(DatabaseFullPath) & "trywrite.tmp")
                Catch exWrite As Exception
                    Throw New QDAPIException(30003, exWrite)
                End Try
                If CommonFunctions.CaseTrim(System.IO.Path.GetExtension(DatabaseFullPath)) <> "." & CommonFunctions.CaseTrim(CommonFunctions.GroupsExtension) Then
                    Throw New QDAPIException(30180, "")
                End If
                ' A 30004 or 30007 thrown inside this Try is caught by the Catch below and passed
                ' on as the inner exception of a 30002, so callers see 30002 for all of these
                ' cases.
                Try
                    If Not OverWrite Then
                        If System.IO.File.Exists(DatabaseFullPath) Then
                            Throw New QDAPIException(30004, "")
                        End If
                    ElseIf System.IO.File.Exists(DatabaseFullPath) Then
                        Try
                            My.Computer.FileSystem.DeleteFile(DatabaseFullPath)
                        Catch exDelete As Exception
                            Throw New QDAPIException(30007, exDelete)
                        End Try
                    End If
                Catch exCheck As Exception
                    Throw New QDAPIException(30002, exCheck)
                End Try
                ' Tables are created in this order on the opened connection, before the version
                ' row is inserted at the end.
                connManager.OpenConnection()
                CreateGroupTable("Groups", connManager)
                CreateGroupTable("xTendedFieldData", connManager)
                CreateGroupTable("FieldNames", connManager)
                CreateGroupTable("TreeTable", connManager)
                CreateGroupTable("SettingsTable", connManager)
                CreateGroupTable("GlobalVars", connManager)
                CreateGroupTable("Environ", connManager)
            Else
                connManager.OpenConnection()
                ' The server branch refuses an existing database whatever OverWrite says.
                If connManager.DatabaseExists(dbName) Then
                    Throw New QDAPIException(30004, "")
                End If
                connManager.CreateDatabase(dbName, collationName)
                connManager.DatabaseName = dbName
                connManager.ExecuteSQLFile(GetEmbeddedFile("CreateMSSQLSetDatabase.sql"))
                CreateAllGroupIndexes(connManager)
            End If
            ' The SQL text is built with String.Format; the version number goes in unquoted and
            ' VariableText gets an empty string.
            connManager.ExecuteNonQuery(String.Format("INSERT INTO SettingsTable (VariableName, VariableValue, VariableText) VALUES ('{0}', {1}, '')", "#FILEVERSION#", (19).ToString()))
        End Using
    End Sub

    ''' <summary>
    ''' Resolves the path into database info through GetDatabaseInfo, then uses the overload below.
    ''' </summary>
    Public Function OpenGroupDatabase(databasefullpath As String, Optional PermanentlyOpen As Boolean = False) As GroupDatabase
        Return OpenGroupDatabase(GetDatabaseInfo(databasefullpath), PermanentlyOpen)
    End Function

    ''' <summary>
    ''' Returns an already open set database when one exists, otherwise opens a new one and
    ''' registers it. The API must be initialized (30001) and the name non-empty (30002). File
    ''' databases must also exist (30176) and carry the set extension (30180).
    ''' </summary>
    Public Function OpenGroupDatabase(databaseInfo As QDVDatabaseInfo, Optional permanentlyOpen As Boolean = False) As GroupDatabase
        Dim fullName As String = databaseInfo.FullName
        If Not QDApiWasInitialized Then
            Throw New QDAPIException(30001, "")
        End If
        If fullName = "" Then
            Throw New QDAPIException(30002, "")
        End If
        If databaseInfo.ConnectionManager.IsFileDatabase Then
            If Not System.IO.File.Exists(fullName) Then
                Throw New QDAPIException(30176, "")
            End If
            If CommonFunctions.CaseTrim(System.IO.Path.GetExtension(fullName)) <> "." & CommonFunctions.CaseTrim(CommonFunctions.GroupsExtension) Then
                Throw New QDAPIException(30180, "")
            End If
        End If
        Dim newDatabase As GroupDatabase
        ' Paths are compared after CaseTrim on both sides. On a match, OpenCounter goes up and the
        ' existing object is returned; the permanentlyOpen argument is not applied to it in that
        ' case.
        For Each openDatabase As GroupDatabase In GroupDatabases
            If CommonFunctions.CaseTrim(openDatabase.FullPathToDb) = CommonFunctions.CaseTrim(fullName) Then
                openDatabase.OpenCounter += 1
                Return openDatabase
            End If
        Next
        ' The session-unique key is formatted to five digits (42 becomes "00042"). Open runs
        ' before Add, so a database whose Open throws never enters GroupDatabases.
        newDatabase = New GroupDatabase(Me, databaseInfo.FullName, databaseInfo, Format(CommonFunctions.GetUniqueKeyForSession(), "00000"))
        newDatabase.Open()
        newDatabase.PermanentlyOpen = permanentlyOpen
        GroupDatabases.Add(newDatabase, newDatabase.TheKeyInCollection)
        Return newDatabase
    End Function

    Public Shared Sub AddParameter2Cmd(cmd As DbCommand, ParameterName As String, ParameterType As DbType, ParameterSize As Integer, Value As Object)
        Dim param As DbParameter = cmd.CreateParameter()
        If Not ParameterName.StartsWith("@") Then
            ParameterName = "@" & ParameterName
        End If
        param.ParameterName = ParameterName
        param.DbType = ParameterType
        param.Value = Value
        cmd.Parameters.Add(param)
    End Sub

    ''' <summary>
    ''' Declares each parameter with a Nothing value, for callers that fill values in before
    ''' executing. The cast means cmd has to be a DbCommand.
    ''' </summary>
    Public Shared Sub AddParameters2Cmd(cmd As IDbCommand, ParamArray params() As SqlParam)
        For Each p As SqlParam In params
            AddParameter2Cmd(CType(cmd, DbCommand), p.Name, p.Type, p.Size, Nothing)
        Next
    End Sub

    ''' <summary>
    ''' Pairs params(i) with values(i) by position, so values needs at least as many entries as
    ''' params.
    ''' </summary>
    Public Shared Sub AddParameters2Cmd(cmd As IDbCommand, params() As SqlParam, values() As Object)
        For i As Integer = 0 To params.Count - 1
            Dim p As SqlParam = params(i)
            AddParameter2Cmd(CType(cmd, DbCommand), p.Name, p.Type, p.Size, values(i))
        Next
    End Sub

    ''' <summary>
    ''' Lists the stored buffer memories of an estimate from SourceBuffer, or from UndoRedoBuffer
    ''' when asked. It returns Nothing when none exist. The count query uses the same filter as the
    ''' reader, and the loop reads exactly that many rows, so both queries have to stay in step.
    ''' </summary>
    Public Function GetBufferImage(GetBoqInsteadOfMinutes As Boolean, UseUndoRedoBuffer As Boolean, ByRef EstimateReference As Estimate) As BufferImage
        Dim bufferName As String = "SourceBuffer"
        If UseUndoRedoBuffer Then
            bufferName = "UndoRedoBuffer"
        End If
        Dim result As BufferImage = Nothing
        Dim count As Integer = 0
        Dim reader As SQLiteDataReader = Nothing
        Try
        If Not GetBoqInsteadOfMinutes Then
            ' Minutes memories are header rows with ProgressStatementItBelongs 255, LineNumber
            ' 100001 and a TaskIndex of the form BUFFERID-nnnnn.
            reader = EstimateReference.GetReader("SELECT * FROM " & bufferName & ".Minutes WHERE ProgressStatementItBelongs = 255 AND TaskIndex LIKE 'BUFFERID-%' AND LineNumber = 100001 ORDER BY ProgressStatementItBelongs, TaskIndex, ReferenceToInternalArticle")
            count = EstimateReference.GetCount("FROM " & bufferName & ".Minutes WHERE ProgressStatementItBelongs = 255 AND TaskIndex LIKE 'BUFFERID-%' AND LineNumber = 100001")
        Else
            ' BoQ memories are top-level rows: BOQHexIndex starts with X and ends with 21 zeros.
            ' The all-zero X index is excluded.
            reader = EstimateReference.GetReader("SELECT * FROM  " & bufferName & ".BoQ WHERE BOQHexIndex LIKE 'X%' AND BOQHexIndex LIKE '%000000000000000000000' AND BOQHexIndex <> 'X00000000000000000000000' ORDER BY BOQHexIndex, BOQPosOnScreen")
            count = EstimateReference.GetCount("FROM " & bufferName & ".BoQ WHERE BOQHexIndex LIKE 'X%' AND BOQHexIndex LIKE '%000000000000000000000' AND BOQHexIndex <> 'X00000000000000000000000'")
        End If
        If count > 0 Then
            Dim image As New BufferImage()
            image.SetSize(count - 1)
            For i As Integer = 0 To count - 1
                reader.Read()
                If Not GetBoqInsteadOfMinutes Then
                    ' "BUFFERID-" is nine characters long, so characters 10 to 14 hold the id.
                    ' "BUFFERID-00042" gives 42, which is the same five-digit form
                    ' DeleteBufferMemory matches.
                    image.Buffers(i).BufferID = CInt(Mid(reader.GetString(reader.GetOrdinal("TaskIndex")), 10, 5))
                    image.Buffers(i).BufferDescription = reader.GetString(reader.GetOrdinal("Description"))
                    image.Buffers(i).BufferReference = reader.GetString(reader.GetOrdinal("Reference"))
                Else
                    ' Characters 2 and 3 after the X hold the id. "X07…" gives 7, which matches
                    ' the two-digit pattern DeleteBufferMemory uses.
                    image.Buffers(i).BufferID = CInt(Mid(reader.GetString(reader.GetOrdinal("BOQHexIndex")), 2, 2))
                    ' When the memo column is DBNull, a two-byte zero array is passed to
                    ' GetBoqTaskImage instead.
                    Dim memo(1) As Byte
                    Dim memoValue As Object = reader.GetValue(reader.GetOrdinal("BOQDataMemo"))
                    If Not IsDBNull(memoValue) Then
                        memo = CType(memoValue, Byte())
                    End If
                    Dim taskImage As Qdv.CommonApi.BlobManagement.BoQTaskImage = BlobManager.GetBoqTaskImage(memo)
                    ' The description is only filled when the blob holds a task buffer; otherwise
                    ' it keeps its default.
                    If taskImage.BoQTaskBuffer IsNot Nothing Then
                        image.Buffers(i).BufferDescription = taskImage.BoQTaskBuffer(0).Description
                    End If
                    image.Buffers(i).BufferReference = reader.GetString(reader.GetOrdinal("BOQLabel"))
                End If
            Next
            result = image
        End If
        Finally
            ' The reader is closed even when parsing a row throws.
            If reader IsNot Nothing Then reader.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Deletes one buffer memory and then clears leftover non-memory rows from the chosen buffer
    ''' tables. BoQ ids must be 1 to 99 (30091) and minutes ids 1 to 9999 (30090), matching the two-
    ''' and five-digit id formats.
    ''' </summary>
    Public Sub DeleteBufferMemory(bufferid As Integer, BoQMemory As Boolean, UseUndoRedoBuffer As Boolean, ByRef TheEstimate As Estimate)
        If BoQMemory Then
            If bufferid < 1 Or bufferid > 99 Then
                Throw New QDAPIException(30091, "")
            End If
        ElseIf bufferid < 1 Or bufferid > 9999 Then
            Throw New QDAPIException(30090, "")
        End If
        Dim bufferName As String = "SourceBuffer"
        If UseUndoRedoBuffer Then
            bufferName = "UndoRedoBuffer"
        End If
        Dim cmd As SQLiteCommand = TheEstimate.GetNewCommand()
        If BoQMemory Then
            ' For BoQ id 7 this removes BoQ rows under 'X07%' and their minutes rows with status
            ' 255. LENGTH(TaskIndex) > 6 restricts that to TaskIndex values longer than six
            ' characters.
            Estimate.DeleteFromBoQTables(bufferName, "WHERE BOQHexIndex LIKE 'X" & Format(bufferid, "00") & "%'", cmd)
            Estimate.DeleteFromMinutesTables(bufferName, "WHERE ProgressStatementItBelongs = 255 AND TaskIndex LIKE 'X" & Format(bufferid, "00") & "%' AND LENGTH(TaskIndex) > 6", cmd)
        Else
            ' Minutes memory 42 matches exactly TaskIndex 'BUFFERID-00042'.
            Estimate.DeleteFromMinutesTables(bufferName, "WHERE ProgressStatementItBelongs = 255 AND TaskIndex = 'BUFFERID-" & Format(bufferid, "00000") & "'", cmd)
        End If
        ' Runs after either branch: it removes BoQ rows outside any X memory, and status-255
        ' minutes rows that belong to neither a BoQ memory nor a minutes memory.
        Estimate.DeleteFromBoQTables(bufferName, "WHERE BOQHexIndex NOT LIKE 'X%'", cmd)
        Estimate.DeleteFromMinutesTables(bufferName, "WHERE ProgressStatementItBelongs = 255 AND TaskIndex NOT LIKE 'X%' AND TaskIndex NOT LIKE 'BUFFERID-%'", cmd)
        cmd.Dispose()
    End Sub


End Class
End Namespace
