' Sets up and exposes the API's working environment. InitializeAPI resolves per-user roaming and
' local folders, loads shared and per-module XML settings, picks the cache, common and database
' directories, validates the five file extensions, loads the curve workbooks and creates the
' buffer estimate if it is missing, then marks the API initialized. _dataPaths holds the same
' array as CommonSettings.DataPaths, so WriteDatabasePath edits what SaveQDVSettings later writes
' to disk. WriteDatabasePath throws unless InitializeAPI has run, and ReleaseAPI closes the
' connections of the estimates tracked in Estimates. The getters return directory and file names
' computed during initialization, so they hold meaningful values only after it.
Imports System.IO
Imports System.Reflection
Imports SpreadsheetGear
Imports QdvDatabase
Imports LorsaTro.Common
Imports Dispatcher

Namespace QDAPI
''' <summary>
''' All structures, functions and utilities nedded in many forms
''' </summary>
Partial Public Class Common

    ''' <summary>
    ''' Maps a 1-based path number onto slot pathnum - 1 of _dataPaths. Out-of-range numbers, such
    ''' as 0, return an empty string when Allow0ForVirtualArticles is True and throw otherwise. An
    ''' unset slot also yields an empty string.
    ''' </summary>
    Public Function GetDatabasePath(ByVal pathnum As Integer, Optional ByVal Allow0ForVirtualArticles As Boolean = False, Optional ByVal doNoAdaptPath As Boolean = False) As String

        If pathnum < 1 OrElse pathnum > NumberOfDatabasePaths Then
            GetDatabasePath = ""
            If Allow0ForVirtualArticles = False Then Throw New QDAPIException(30072, "")
            Exit Function
        End If

        If IsNothing(_dataPaths(pathnum - 1)) Then Return ""

        Dim physicalpath As String = ""
        ' Only paths containing both '<' and '>' go through
        ' CommonUtility.AdaptPathWithUserNameAndOtherStuff. Setting doNoAdaptPath returns the
        ' stored text unchanged.
        If doNoAdaptPath = False AndAlso _dataPaths(pathnum - 1).Contains("<") AndAlso _dataPaths(pathnum - 1).Contains(">") Then
            physicalpath = CommonUtility.AdaptPathWithUserNameAndOtherStuff(_dataPaths(pathnum - 1))
        Else
            physicalpath = _dataPaths(pathnum - 1)
        End If

        Return physicalpath

    End Function

    ''' <summary>
    ''' Stores a database path for a 1-based slot and republishes it to every open estimate.
    ''' </summary>
    Public Sub WriteDatabasePath(ByVal pathnum As Integer, ByVal physicalpath As String)

        If QDApiWasInitialized = False Then
            Throw New QDAPIException(30001, "")
        End If

        If pathnum < 1 Or pathnum > NumberOfDatabasePaths Then
            Throw New QDAPIException(30072, "")
        End If

        If Trim(physicalpath) <> "" Then
            ' Non-empty paths get a trailing backslash, so the stored form ends with a separator.
            If Right$(Trim$(physicalpath), 1) <> "\" Then physicalpath = physicalpath & "\"
            ' _lastUsedDataPathIdx tracks the highest 0-based slot holding a path. For example,
            ' writing path 3 while it is 1 raises it to 2.
            If _lastUsedDataPathIdx < pathnum - 1 Then _lastUsedDataPathIdx = pathnum - 1
        Else
            ' Clearing the slot that is currently the highest resets the marker to -1, rather than
            ' searching lower slots for the next filled one.
            If _lastUsedDataPathIdx = pathnum - 1 Then _lastUsedDataPathIdx = -1
        End If

        _dataPaths(pathnum - 1) = Trim$(physicalpath)

        ' Each open estimate gets a protected global variable named with the two-digit slot
        ' number, e.g. pathnum 3 gives SYS_PathToDatabases_03. It holds the friendly name built
        ' from the adapted path.
        For Each e As Estimate In Estimates
            Dim ENParam As New QdvDatabasePath(pathnum, GetDatabasePath(pathnum, False, False))
            e.WriteGlobalVariable(String.Format("SYS_PathToDatabases_{0}", Format(pathnum, "00")), Estimate.EGlobalVarType.VarString,
                                                    ENParam.FriendlyName, Estimate.EGlobalVarAccess.EAcReadAndWriteProtected, False, True, False, False)
        Next

    End Sub

    ''' <summary>
    ''' Copies the tracked estimates into a new list, so callers can add or remove items without
    ''' touching the Estimates collection.
    ''' </summary>
    Public Function GetAllOpenedEstimates() As List(Of Estimate)
        GetAllOpenedEstimates = New List(Of Estimate)

        For Each e As Estimate In Estimates
            GetAllOpenedEstimates.Add(e)
        Next

    End Function

    ''' <summary>
    ''' The shared file is written only by the Main usage, unless
    ''' saveCommonSettingsOnlyFromMainModule is False. The module file is written by every usage
    ''' that gets past the early exit.
    ''' </summary>
    Public Sub SaveQDVSettings(Optional ByVal saveCommonSettingsOnlyFromMainModule As Boolean = True)
        Try
            ' The in-memory data paths are updated first, so the DLL and browser usages, which
            ' exit right after, still keep CommonSettings in step without writing any file.
            CommonSettings.DataPaths = _dataPaths

            Select Case _usage
                Case Usage.DLL, Usage.QDVBrowser
                    Exit Sub
            End Select

            If _usage = Usage.Main OrElse saveCommonSettingsOnlyFromMainModule = False Then
                QDVSettingsUtility.SaveSettings(_qdv_settings_file, CommonSettings.GetType, CommonSettings)
            End If

            QDVSettingsUtility.SaveSettings(_qdv_module_settings_file, QDVModuleSettings.GetType, QDVModuleSettings)
        Catch ex As Exception
            ' Any failure while saving is rethrown wrapped in a QDAPIException.
            Throw New QDAPIException(30094, ex)
        End Try
    End Sub


    '******************************************************************************
    '******************************************************************************
    Public Sub InitializeAPI(ByVal CacheDiskDirectory As String,
                             ByVal ApplicationID As String, ByVal ZippedExtension As String,
                                ByVal ExpandedExtension As String, ByVal ArticleExtension As String,
                                ByVal VirtualExtension As String, ByVal GroupsExtension As String,
                                ByVal Usage As Usage, Optional ByVal SilentMode As Boolean = False, Optional ByVal DontDowngradeOfUpgrade As Boolean = False,
                           Optional ByVal UserIDOfUser As String = "")

        ' The web controller usage replaces the application ID with the user's ID, so each web
        ' user gets separate roaming and local folders and settings files.
        If Usage = Usage.WebController Then
            ApplicationID = UserIDOfUser
        End If

        MustBeSilent = SilentMode
        Common.DontDowngradeOfUpgrade = DontDowngradeOfUpgrade
        ' The same flag that prevents downgrading also disables saving estimates.
        DontSaveEstimates = DontDowngradeOfUpgrade

        StopWatch = New Stopwatch
        ' The GUI wrapper is built without forms; only the web controller links it back to this
        ' API instance.
        Mainform = New clGuiWrapper(Nothing, Nothing)
        If Usage = Usage.WebController Then Mainform.MyAPI_for_web = Me

        SendInfoToWebClient("Setting up directories")

        _usage = Usage
        ' tmpUsage folds the DLL, browser, pivot and web controller usages onto Main, so they
        ' share the Main module settings file and type, while _usage keeps the real value.
        Dim tmpUsage As Usage = _usage
        Select Case _usage
            Case Usage.DLL, Usage.QDVBrowser, Usage.Pivot, Usage.WebController
                tmpUsage = Usage.Main
        End Select

        ErrorFileName = GetErrorFileName(Usage)

        ' Each usage gets its own buffer index base, 1000 apart. Usages not listed leave
        ' IndexOfBuffers as it was.
        Select Case Usage
            Case Usage.Main
                IndexOfBuffers = 0
            Case Usage.Converter
                IndexOfBuffers = 1000
            Case Usage.Management
                IndexOfBuffers = 2000
            Case Usage.QDVBrowser, Usage.DLL
                IndexOfBuffers = 3000
            Case Usage.Pivot
                IndexOfBuffers = 4000
            Case Usage.WebController
                IndexOfBuffers = 5000
        End Select

        CommonFunctions.TheUserName = CommonFunctions.String2SQL(GetTheUserName(), True)

        ' An empty application ID falls back to a fixed default folder name.
        If Trim(ApplicationID) = "" Then
            ApplicationID = "QDV"
        End If

        Dim useDefaultCacheDiskDirectory As Boolean = False

        ' A Nothing or blank cache directory means the default location is chosen later from the
        ' registry. It also triggers the roaming-to-local migration below.
        CacheDiskDirectory = (If(CacheDiskDirectory, "")).Trim
        If String.IsNullOrEmpty(CacheDiskDirectory) Then
            useDefaultCacheDiskDirectory = True
        End If

        'Initialize directories
        QDUserRoamingPath = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & ApplicationID & "\"
        ' Both folders end in the application ID plus a backslash, e.g. ApplicationData\<id>\,
        ' which the later file-name concatenations rely on.
        QDUserLocalPath = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\" & ApplicationID & "\"
        If Not Directory.Exists(QDUserRoamingPath) Then
            Try
                Directory.CreateDirectory(QDUserRoamingPath)
            Catch ex As Exception
                Throw New QDAPIException(30009, QDUserRoamingPath, ex)
            End Try
        End If

        ' Failures while creating the local folder or migrating are reported with the same error
        ' code as the roaming folder, but carry the local path.
        Try
            If Not Directory.Exists(QDUserLocalPath) Then
                Directory.CreateDirectory(QDUserLocalPath)
            End If

            If useDefaultCacheDiskDirectory Then
                migrateQDVRoamingToLocal(SilentMode)
            End If
        Catch ex As Exception
            Throw New QDAPIException(30009, QDUserLocalPath, ex)
        End Try

        SendInfoToWebClient("Loading Settings")

        ' Shared settings are loaded only once; later calls reuse the object already in memory.
        If CommonSettings Is Nothing Then

            _qdv_settings_file = QDUserRoamingPath & "QDVSettings.xml"
            CommonSettings = loadSettings(_qdv_settings_file, GetType(QDVSettingsCommon))

            ' The path array is padded to NumberOfDatabasePaths and its Nothing entries become
            ' empty strings, so code indexing pathnum - 1 finds a string in every slot.
            If CommonSettings.DataPaths.Length < NumberOfDatabasePaths Then
                ReDim Preserve CommonSettings.DataPaths(NumberOfDatabasePaths - 1)
            End If

            For i = 0 To NumberOfDatabasePaths - 1
                If CommonSettings.DataPaths(i) Is Nothing Then
                    CommonSettings.DataPaths(i) = ""
                End If
            Next

        End If

        Dim loadModuleSettings As Boolean = False
        ' Module settings reload on every web controller call, because each web user can have a
        ' different roaming folder.
        If QDVModuleSettings Is Nothing _
                OrElse Usage = Usage.WebController Then

            ' The file name appends the folded usage name, so the Main, DLL, browser, pivot and
            ' web controller usages all read the same Main file.
            _qdv_module_settings_file = String.Format("{0}QDVSettings{1}.xml", QDUserRoamingPath, tmpUsage.ToString)

            Select Case tmpUsage
                Case Common.Usage.Main
                    QDVModuleSettings = loadSettings(_qdv_module_settings_file, GetType(QDVSettingsMain))

                    Dim oldMasterEstimates() As String
                    ' Migrates master estimates from the legacy newline-separated strings into
                    ' CommonSettings.ListOfMasterEstimates. The module string is used when the
                    ' shared string is empty; otherwise the shared string is used if the list is
                    ' still empty. For example, "a" & vbLf & "b" becomes a two-item list. The
                    ' migrated strings are blanked so the migration does not repeat.
                    If String.IsNullOrEmpty(CType(QDVModuleSettings, QDVSettingsMain).MasterEstimates) = False AndAlso
                            String.IsNullOrEmpty(CommonSettings.MasterEstimates) = True Then
                        oldMasterEstimates = CType(QDVModuleSettings, QDVSettingsMain).MasterEstimates.Split(vbLf)
                        CommonSettings.ListOfMasterEstimates = oldMasterEstimates.ToList
                        CType(QDVModuleSettings, QDVSettingsMain).MasterEstimates = ""
                        CommonSettings.MasterEstimates = ""
                    Else
                        If CommonSettings.ListOfMasterEstimates.Count = 0 AndAlso
                                String.IsNullOrEmpty(CommonSettings.MasterEstimates) = False Then
                            oldMasterEstimates = CommonSettings.MasterEstimates.Split(vbLf)
                            CommonSettings.ListOfMasterEstimates = oldMasterEstimates.ToList
                            CommonSettings.MasterEstimates = ""
                        End If
                    End If

                Case Common.Usage.Converter
                    QDVModuleSettings = loadSettings(_qdv_module_settings_file, GetType(QDVSettingsConverter))
                Case Common.Usage.Management
                    QDVModuleSettings = loadSettings(_qdv_module_settings_file, GetType(QDVSettingsManagement))
            End Select

        End If

        ' MainSettings is set only when the loaded module settings are of the Main type; Converter
        ' and Management leave it unchanged.
        If Not QDVModuleSettings Is Nothing Then
            If TypeOf QDVModuleSettings Is QDVSettingsMain Then
                MainSettings = QDVModuleSettings
            End If
        End If

        ' With no Temp variable, the concatenation yields just a backslash. That case is detected
        ' and replaced by a Temp folder under the local profile path.
        TempDirectory = Environment.GetEnvironmentVariable("Temp") & "\"
        If TempDirectory = "\" Then
            TempDirectory = GetUserLocalProfilePath() & "Temp\"
            If Not Directory.Exists(TempDirectory) Then
                Try : Directory.CreateDirectory(TempDirectory) : Catch ex As Exception : Throw New QDAPIException(30157, ex) : End Try
            End If
        End If

        ' The cache file limit defaults to 250 and is read from the registry only for the default
        ' cache location.
        CommonFunctions.MaxNumberOfFilesInCache = 250

        If useDefaultCacheDiskDirectory Then
            Dim CacheDir As String = "DEFAULT"
            Dim MaxNumberOfFilesInCache As Integer : MaxNumberOfFilesInCache = 250

            Dim Value As Object = Nothing
            Value = LorsaTro.Common.CommonUtility.AccessRegistry.ReadAKeyLMQDV("SOFTWARE\QDV\MAIN", "CachePosition")
            If IsNothing(Value) = False Then CacheDir = CType(Value, String).ToUpper

            Value = Nothing
            Value = LorsaTro.Common.CommonUtility.AccessRegistry.ReadAKeyLMQDV("SOFTWARE\QDV\MAIN", "CacheMaxFiles")
            If IsNothing(Value) = False Then MaxNumberOfFilesInCache = CType(Value, Int32)
            ' Registry limits are normalized: values below 25 become 250, 9999 is kept, and
            ' anything else above 5000 becomes 250. For example, 6000 gives 250 here, whereas
            ' GetMaxNumberOfFileInCache caps at 5000.
            If MaxNumberOfFilesInCache < 25 Then MaxNumberOfFilesInCache = 250

            If MaxNumberOfFilesInCache = 9999 Then
                MaxNumberOfFilesInCache = 9999
            ElseIf MaxNumberOfFilesInCache > 5000 Then
                MaxNumberOfFilesInCache = 250
            End If

            CommonFunctions.MaxNumberOfFilesInCache = MaxNumberOfFilesInCache

            ' The registry CachePosition picks the cache root. DEFAULT uses the local profile
            ' path, a single letter such as D is read as a drive root, and a longer value is used
            ' as a folder. Both non-default forms append a fixed cache folder and the Windows user
            ' name.
            If CacheDir = "DEFAULT" Then
                CacheDiskDirectory = GetUserLocalProfilePath()
            Else
                If Len(CacheDir) = 1 Then
                    CacheDiskDirectory = CacheDir & ":\QDV7_CACHE\" & System.Environment.UserName
                Else
                    CacheDiskDirectory = CacheDir & "\QDV7_CACHE\" & System.Environment.UserName
                End If
            End If
        End If

        ' A value without any backslash is not treated as a path and falls back to the local
        ' profile path. Otherwise a trailing backslash is ensured, and the leading space keeps
        ' Right$ working on short strings.
        If InStr(CacheDiskDirectory, "\") = 0 Then
            CacheDiskDirectory = GetUserLocalProfilePath()
        Else
            If Right$(" " & CacheDiskDirectory, 1) <> "\" Then CacheDiskDirectory = CacheDiskDirectory & "\"
        End If

        TheCacheDiskDir = CacheDiskDirectory & "cache\"
        TheLastSavedDir = CacheDiskDirectory & "lastsaved\"
        ' The common directory sits under the roaming folder in the default case and under the
        ' custom cache root otherwise. The database directory is always under the roaming folder.
        TheCommonDir = If(useDefaultCacheDiskDirectory, QDUserRoamingPath, CacheDiskDirectory) + "common\"
        TheDatabaseDir = QDUserRoamingPath & "Databases\"
        TheLocalDir = QDUserLocalPath

        ' The chosen directories are logged before they are created, so a failed creation can be
        ' matched to its paths.
        Logger.LogEventToAzure("useDefaultCacheDiskDirectory: " & useDefaultCacheDiskDirectory.ToString, Nothing, Nothing)
        Logger.LogEventToAzure("QDUserRoamingPath: " & QDUserRoamingPath, Nothing, Nothing)
        Logger.LogEventToAzure("CacheDiskDirectory: " & CacheDiskDirectory, Nothing, Nothing)
        Logger.LogEventToAzure("TheCommonDir: " & TheCommonDir, Nothing, Nothing)

        Try
            If Not Directory.Exists(TheCacheDiskDir) Then Directory.CreateDirectory(TheCacheDiskDir)
            If Not Directory.Exists(TheLastSavedDir) Then Directory.CreateDirectory(TheLastSavedDir)
            If Not Directory.Exists(TheCommonDir) Then Directory.CreateDirectory(TheCommonDir)
            If Not Directory.Exists(TheLocalDir) Then Directory.CreateDirectory(TheLocalDir)

            ' Existing PathNo*_*.qdb.xml files are moved from the cache root only when the
            ' database folder is first created, so the move happens once. A name clash makes
            ' MoveTo throw, which aborts initialization.
            If Not Directory.Exists(TheDatabaseDir) Then
                Directory.CreateDirectory(TheDatabaseDir)

                Dim dirInfo As DirectoryInfo = New DirectoryInfo(CacheDiskDirectory)
                For Each fi As FileInfo In dirInfo.EnumerateFiles("PathNo*_*.qdb.xml")
                    fi.MoveTo(TheDatabaseDir + fi.Name)
                Next
            End If
        Catch ex As Exception
            Logger._logExceptionToAzure.Invoke(ex)
            Throw New QDAPIException(30076, ex)
        End Try


        ' Extensions are normalized by CaseTrim and defaulted when empty. Each must be three
        ' characters and differ from the others; the four blocks below cover all ten pairs.
        ZippedExtension = CommonFunctions.CaseTrim(ZippedExtension)
        ExpandedExtension = CommonFunctions.CaseTrim(ExpandedExtension)
        ArticleExtension = CommonFunctions.CaseTrim(ArticleExtension)
        VirtualExtension = CommonFunctions.CaseTrim(VirtualExtension)
        GroupsExtension = CommonFunctions.CaseTrim(GroupsExtension)

        If ZippedExtension = "" Then ZippedExtension = "QDV"
        If ExpandedExtension = "" Then ExpandedExtension = "QDX"
        If ArticleExtension = "" Then ArticleExtension = "QDB"
        If VirtualExtension = "" Then VirtualExtension = "VDB"
        If GroupsExtension = "" Then GroupsExtension = "GRP"

        If Len(ZippedExtension) <> 3 Or Len(ExpandedExtension) <> 3 Or
           Len(ArticleExtension) <> 3 Or Len(VirtualExtension) <> 3 Or Len(GroupsExtension) <> 3 Then
            Throw New QDAPIException(30074, "")
        End If

        If ZippedExtension = ExpandedExtension _
            Or ZippedExtension = ArticleExtension _
                Or ZippedExtension = VirtualExtension _
                    Or ZippedExtension = GroupsExtension Then
            Throw New QDAPIException(30073, "")
        End If

        If ExpandedExtension = ArticleExtension _
            Or ExpandedExtension = VirtualExtension _
                Or ExpandedExtension = GroupsExtension Then
            Throw New QDAPIException(30073, "")
        End If

        If ArticleExtension = VirtualExtension _
            Or ArticleExtension = GroupsExtension Then
            Throw New QDAPIException(30073, "")
        End If

        If VirtualExtension = GroupsExtension Then
            Throw New QDAPIException(30073, "")
        End If

        SendInfoToWebClient("Set up buffer file")

        Dim BufferFile As String : BufferFile = GetBufferFileName()
        Dim BufferFileSample As String

        ' Formats the full API version 289.05 as 0289.05 and strips the decimal separator, giving
        ' master estimate 028905 with the lower-case zipped extension under the common directory.
        BufferFileSample = Format(289.05, "0000.00")
        BufferFileSample = BufferFileSample.Replace(DecimalSeparator, "")

        BufferFileSample = TheCommonDir & "master estimate " & BufferFileSample & "." & LCase(ZippedExtension)

        ' A column settings array of length 1 is treated as not yet configured and is replaced by
        ' the defaults for that kind.
        If DefaultColumnsSettings.Length = 1 Then
            SetDefaultColumnsArray(ForWhat.Estimate)
        End If
        If DefaultColumnsArticlesSettings.Length = 1 Then
            SetDefaultColumnsArray(ForWhat.Articles)
        End If
        If DefaultColumnsSetsSettings.Length() = 1 Then
            SetDefaultColumnsArray(ForWhat.Sets)
        End If

        Logger.LogEventToAzure("before GetWorkbooksForRepartitionCurves", Nothing, Nothing)
        GetWorkbooksForRepartitionCurves()
        ' The initialized flag is raised before the buffer estimate is created and lowered again
        ' if that creation throws, so a failed start leaves the API marked uninitialized.
        QDApiWasInitialized = True
        Logger.LogEventToAzure("after GetWorkbooksForRepartitionCurves", Nothing, Nothing)

        If (Not File.Exists(BufferFile)) Then
            Try
                CreateEstimate(BufferFile, True)
            Catch ex As Exception
                Logger.LogExceptionToAzure(ex)
                QDApiWasInitialized = False
                Throw New QDAPIException(30006, ex)
            End Try
        End If

        ' _dataPaths takes the same array object as CommonSettings.DataPaths, so later
        ' WriteDatabasePath changes show up in the settings without copying. The estimate and
        ' database collections start empty.
        _dataPaths = CommonSettings.DataPaths
        Estimates = New Collection
        ArticleDatabases = New Collection
        GroupDatabases = New Collection

        SendInfoToWebClient("MdlUnitConvertor.Init()")
        MdlUnitConvertor.Init()

        SendInfoToWebClient("Loading CustomizableDLLs")
        LoadCustomizableDLLs()
    End Sub

    ''' <summary>
    ''' Shared wrapper that forwards its ByRef outputs to the common license helper and returns that
    ''' helper's result.
    ''' </summary>
    Public Shared Function GetQDVLicenseInfo(ByRef message As String, ByRef typeOfLicense As String, ByRef versionNumber As String,
                                 ByRef isBeta As Boolean, ByRef canUseProgramingFeatures As Boolean) As Boolean
        Return LorsaTro.Common.LicenseVersion.GetSimpleQDVLicenseInfo(message, typeOfLicense, versionNumber,
                                                                        isBeta, canUseProgramingFeatures)
    End Function

    ''' <summary>
    ''' Loads the system and custom curve workbooks from embedded resources into one workbook set,
    ''' on the first call only; later calls keep the workbooks already opened.
    ''' </summary>
    Private Sub GetWorkbooksForRepartitionCurves()
        If IsNothing(WorkbookSetForCurves) Then
            Dim assembly As Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            Dim stream As Stream = assembly.GetManifestResourceStream("QDAPI.MyCurveSettingsSystem.xlsx")

            WorkbookSetForCurves = Factory.GetWorkbookSet()
            WorkbookForSystemCurves = WorkbookSetForCurves.Workbooks.OpenFromStream(stream)

            stream = assembly.GetManifestResourceStream("QDAPI.MyCurveSettings.xlsx")
            WorkbookForCustomCurves = WorkbookSetForCurves.Workbooks.OpenFromStream(stream)
        End If
    End Sub

    Public Function GetDatatabasesDir() As String
        GetDatatabasesDir = TheDatabaseDir
    End Function

    Public Function GetBufferFileName() As String
        GetBufferFileName = TheCommonDir & "buffer.s3db"
    End Function

    Public Function GetUserPath() As String
        GetUserPath = TheCommonDir
    End Function

    Public Function GetUserProfilePath() As String
        GetUserProfilePath = QDUserRoamingPath
    End Function

    ''' <summary>
    ''' Returns the local folder once the roaming-to-local migration is done, otherwise the roaming
    ''' folder. The cache and temp defaults use it, so they follow the migration state.
    ''' </summary>
    Public Function GetUserLocalProfilePath() As String

        If (IsQDVRoamingToLocalMigrated()) Then
            Return QDUserLocalPath
        Else
            Return QDUserRoamingPath
        End If

    End Function

    ''' <summary>
    ''' Normalizes the shared limit in place before returning it: values below 25 become 250, 9999
    ''' is kept, and other values over 5000 are capped to 5000, e.g. 7000 gives 5000.
    ''' </summary>
    Public Shared Function GetMaxNumberOfFileInCache() As Integer
        If CommonFunctions.MaxNumberOfFilesInCache < 25 Then CommonFunctions.MaxNumberOfFilesInCache = 250
        If CommonFunctions.MaxNumberOfFilesInCache = 9999 Then
            CommonFunctions.MaxNumberOfFilesInCache = 9999
        ElseIf CommonFunctions.MaxNumberOfFilesInCache > 5000 Then
            CommonFunctions.MaxNumberOfFilesInCache = 5000
        End If
        GetMaxNumberOfFileInCache = CommonFunctions.MaxNumberOfFilesInCache
    End Function

    Public Function GetCacheDir() As String
        GetCacheDir = TheCacheDiskDir
    End Function

    Public Shared Function GetAPIVersion() As Integer
        ' Integer part of the full version: 289.05 floors to 289.
        GetAPIVersion = Math.Floor(289.05D)
    End Function

    Public Shared Function GetFullAPIVersion() As Decimal
        GetFullAPIVersion = 289.05D
    End Function

    '******************************************************************************
    'used to close all open estimates, try use this function when your module ends
    '******************************************************************************
    Public Sub ReleaseAPI()

        ' Does nothing unless the API is initialized. Otherwise it closes each tracked estimate's
        ' connection and clears the flag, leaving the collection itself in place.
        If QDApiWasInitialized = True Then

            For Each E As Estimate In Estimates
                E.CloseConnection()
            Next

            QDApiWasInitialized = False
        End If

    End Sub

End Class
End Namespace
