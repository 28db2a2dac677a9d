' Holds the working state of an estimate: field definitions, workbooks, SQLite adapters,
' recalculation flags, caches and events. The two methods shown work against article databases.
' ImposeEstimateSchemeToArticles rewrites an article database's FieldNames table to match a chosen
' set of column definitions. RecordArticleCheck reads one Minutes row of the current progress
' statement and reports whether a matching article already exists in the article database. Both
' methods first look for the database in API.ArticleDatabases by comparing CaseTrim'ed full paths.
' If it is not there, they open it and set MustClose, and they run CloseRequestedDatabases in a
' Finally block.
Imports System.Data.Common
Imports System.Data.SQLite
Imports SpreadsheetGear
Imports QDAPI.CommonFunctions
Imports LorsaTro.Common

Namespace QDAPI
    <Serializable>
    Partial Public Class Estimate
        Implements IDisposable

        Dim OldTransactionsStatus As Boolean
        Dim DbaseRows As Dictionary(Of String, DbaseInfo)
        Friend DoTheBoQCalculation As Boolean
        Friend EvaluateFormulaOnly As Boolean
        ''' <summary>
        ''' Created with the instance; a SortedList enumerates its entries in key order under the
        ''' default string comparer, not in insertion order.
        ''' </summary>
        Dim DependencyTree As New SortedList(Of String, DependencyInfo)
        Dim HostingFieldsNeededForCalcReferencedRow As New List(Of String)
        Dim TotalUnitRelations As New Dictionary(Of String, String)

        Dim theWorkbookForQuantityFormulas As SpreadsheetGear.IWorkbook
        Dim theWorksheetForQuantityFormulas As SpreadsheetGear.IWorksheet
        Dim theWorksheetValuesForQuantityFormulas As SpreadsheetGear.Advanced.Cells.IValues

        Dim currentWBSVariablesList As New Dictionary(Of String, fastComputationVariablesBuffer)
        Public lastwBVVariablesQueriedForMinutesBottom As String
        Public lastQEvalGotForMinutesBottom As Double

        Dim SetOfFieldInfos As New Dictionary(Of String, SetOfFieldInfo)

        Dim _WbsFieldsRepository As WbsFieldsRepository

        Friend GanttTaskIds As Dictionary(Of String, String)
        Public CollapsedGanttGroups As List(Of String)
        Public Gantt1 As KS.Gantt.Gantt

        Dim OverheadsLoaded As New List(Of Integer)


        Public GlobalVarsAlreadyReported As New List(Of String)
        Dim ReportedEmbeddedFields As New List(Of String)

        Public namesInBottomViewOfMinutesMightBeWrong As Boolean


        Private WorkforceUnitInHour As Double()


        Dim _OverheadWorkbookIsProtectedThruUserAPI As Boolean
        Dim _OriginalBOQWorkbookIsProtectedThruUserAPI As Boolean
        Dim _ImageOfBOQWorkbookIsProtectedThruUserAPI As Boolean
        Dim _WBSWorkbookIsProtectedThruUserAPI As Boolean
        Dim _VersionFrozen As Boolean
        Dim _IsProgressStatement As Boolean

        Dim Progresslevels0 As Dictionary(Of Int32, Int32)
        Dim Versionlevels0 As Dictionary(Of String, Int32)
        Dim ProgressExtensions0 As Dictionary(Of Integer, String)
        Dim ExtensionsProgress0 As Dictionary(Of String, Integer)
        Dim LookupTables As List(Of String)

        Dim ColumnRefs As Dictionary(Of Integer, Integer)


        Dim RowsWithInternalQuantity As Dictionary(Of Integer, Double)
        Dim RowsWithInternalQuantityOptions As Dictionary(Of Integer, Double)


        Dim UsedOverheadWBSNames As List(Of String)

        Dim UsedMinuteGuidReferencesFromBoQ As List(Of String)
        Dim UsedWBSGuidReferencesFromBoQ As List(Of String)

        Dim ProgresslevelsForFormulas As Dictionary(Of Integer, Integer)
        Dim VersionsForFormulas As Dictionary(Of String, Integer)
        Dim GlobalVarsForFormulas As Dictionary(Of Integer, Dictionary(Of String, GlobalVarInfo))

        ''' <summary>
        ''' A Public Const is copied into the assemblies that use it at compile time, so changing it
        ''' means rebuilding those callers too.
        ''' </summary>
        Public Const MaxNrOfRowsInOverhead As Integer = 2500

        Dim TheCurrentProgressStatement As Integer
        Dim avoidCheckForMismatch As Boolean

        Dim daMinColsDefinition As SQLite.SQLiteDataAdapter
        Dim cmdBuilderMinColsDefinition As SQLite.SQLiteCommandBuilder
        Dim daMinColsFormatting As SQLite.SQLiteDataAdapter
        Dim cmdBuilderMinColsFormatting As SQLite.SQLiteCommandBuilder

        ''' <summary>
        ''' A single declaration creates nine RowQueries fields, and each one starts as Nothing
        ''' until it is assigned.
        ''' </summary>
        Dim RowQueriesForCosts, RowQueriesForSellingPrices, RowQueriesForReports, RowQueriesForAll, RowQueriesForAllReports, RowQueriesForCollapsedGroups, RowQueriesForCollapsedGroupsReport, RowQueriesForCollapsedSets, RowQueriesForRow0 As RowQueries
        ''' <summary>
        ''' Four SumQueries fields, all starting as Nothing.
        ''' </summary>
        Dim SumQueriesForCosts, SumQueriesForSellingPrices, SumQueriesForReports, SumQueriesForAll As SumQueries

        Dim CollapsedGroupInfo As New Dictionary(Of Object, Dictionary(Of String, Object))
        Dim CollapsedSetInfo As New Dictionary(Of Long, Dictionary(Of String, Object))

        Dim GroupInfoForTasksRead As New List(Of String)
        Dim AllowedColumnIdsForCollapsedGroupInfo As New Dictionary(Of String, Boolean)


        Dim OverheadWorkbook As SpreadsheetGear.IWorkbook
        Public WBSWorkbook As IWorkbook
        Dim CustomerBoQSet As IWorkbookSet

        Friend IsInitializedCalc As Boolean
        Friend IsInitializedOvh As Boolean
        Friend IsInitializedGantt As Boolean

        ''' <summary>
        ''' Eleven String fields declared together, all starting as Nothing.
        ''' </summary>
        Private ALLMinutesFields, ALLDataMinutesMTFields, ALLDataMinutesWFFields, ALLDataMinutesXTFields, ALLDataMinutesPLFields, ALLDataMinutesPDFields, ALLVarsUsageFields, ALLDataMinutesGTFields, ALLBoQFields, ALLDataBoQFreeColsFields, AllDataLocalVarsColFields As String
        Private CurrentTransaction As SQLiteTransaction
        Private CurrentTransactionCalledFrom As String

        Friend VarColsMinutes As Dictionary(Of String, ColumnDefiner)
        Dim VarColsProxy As Dictionary(Of String, ColumnDefiner)

        Dim QuantityRep As String

        Dim FilesBeingReferencedByINTERNALKeyword As New Dictionary(Of String, String)


        Dim SellingReturnFields As New List(Of String)
        Dim QuantityReps As List(Of String)


        Dim ForcedSellingRep As New Dictionary(Of String, String)
        Dim ForcedTakeForcedRep As New Dictionary(Of String, String)
        Dim ForcedCurrencyRep As New Dictionary(Of String, String)


        Dim Replacements As Dictionary(Of String, String)

        Dim _GlobalVars As DataTable
        Dim GlobalVariables As Dictionary(Of String, GlobalVarInfo)

        Dim GlobalVariablesWithDots As Dictionary(Of String, String)

        Dim GlobalsCommandbuilder As SQLiteCommandBuilder
        Dim GlobalsDataAdapter As SQLiteDataAdapter

        Dim Transparency1 As Boolean
        Dim WorkFlowControlled1 As Boolean
        Dim ChildIsRegistered1 As Boolean

        Friend MasterCurrency As String

        Dim Locker, Locker1 As Integer
        Dim FileLocked, FileLocked1 As Boolean

        Private Roundings As RoundingsStruc

        Friend AllowWritingPrivateVariables As Boolean

        Dim MustRecalcAllDetailRows As Boolean
        Dim MustRecalcPLDetails1 As Boolean
        Dim MustRecalcAllDetailRowsSelling As Boolean
        Dim MustRecalcEmbeddedWorkbooks As Boolean
        Dim MightNeedRecalcAllDetailRows As Boolean
        Dim MightNeedRecalcAllDetailRowsSelling As Boolean
        Dim RollBackInfo As String
        Friend OverheadMustBeSaved As Boolean
        Dim GanttMustBeSaved As Boolean
        Dim StoredOverheadWorkbook As Byte()
        Dim TargetValue As Double

        Dim GanttFeature1 As EGantt
        Dim WBSFeature1, WBSInOverhead1, AllVersionsMustBePushed1 As Boolean

        Dim DbaseRefsAreInvalid As Boolean
        Dim DoNotCreateMinutesView As Boolean

        Dim EstimateGVContext As Dictionary(Of String, Object)
        Dim MessagesBrought As New List(Of String)

        Dim GemBoxForSets As clGemBoxForSets
        Dim Currencies As Dictionary(Of String, Double)
        Dim SetsWithTimeFrameCurves As New List(Of String)
        Dim SetsWithTimeFrameCurvesFollowingPlanner As New List(Of String)
        Dim SetsWithTimeFrames As New List(Of String)

        Friend LocalFileVersion As Decimal
        Friend TriggerForRecalc As Integer
        Friend LocalFileEdition As LicenseVersion.QDV7Versions


        Friend LastFormulaInfo As List(Of FormulaInfo)
        Friend FieldsUsedInGetDataFormulas As New List(Of String)


        Dim TimeframeRates As Dictionary(Of String, Dictionary(Of String, Dictionary(Of Integer, Double)))
        Dim FixedTimeFrameRates As Dictionary(Of String, Dictionary(Of String, Double))

        Dim MinuteFieldsNotExposedToForeignAPIs As Object

        Dim CompensationTask As String
        Dim CompensationLineNumber As Int32
        Dim CompensationRowID As Long


        ''' <summary>
        ''' Copied from Common.NumberSetDepths when the instance is created; because Integer is a
        ''' value type, later changes to that source do not reach this field.
        ''' </summary>
        Dim _MaxDepth As Integer = Common.NumberSetDepths

        Friend TheKeyInCollection As String
        Public DbaseTree As DbaseTree
        Friend API As Common
        Friend NameInCache As String
        Friend TheUndoRedoBufferFile As String
        Friend MenuButtonAllowed As Boolean

        Dim ValidFieldsForSlaveLists As New Dictionary(Of String, List(Of String)) 'per tablename

        Public stopWatch As New Stopwatch

        Public MustCheckKindsAndCurrencies As Boolean

        Public HasCostFactors As Boolean

        Public DisconnectedFromPM As Boolean


        Public SlaveLists As New Dictionary(Of String, ParentListInfo) 'Key= Tablename.fieldname + childdefaulttable, e.g. Minutes.TaskIndex+


        Public RealName As String

        Public NumberingArray As New NumberingRules

        Public PerformanceList As List(Of String)

        Public MyAPI As Common

        Public DiffInducedByForcedMinutes As Double
        Public DiffInducedByForcedWBS As Double

        Public CalculationFlags As clCalculationFlags
        Public DisplayOptions As clDisplayOptions
        Public EditingOptions As clEditingOptions
        Public SecurityOptions As clSecurityOptions

        Public DoNotStoreBlobs As Boolean

        Public CalculationMode As Integer
        Public TargetHandling As Boolean


        Public mustHandleThroughPut As Boolean
        Public mustHandleQuantityFactor As Boolean
        Public mustHandleLocalThroughput As Boolean

        Public mustHandleWorkbookWrittingToWBSVariables As Boolean

        Public mustAllocateWBSColumnToWBSSellingPrices As Boolean

        Public mustHandleUnitsOfThroughPut As Boolean
        Public mustHandleFormulaOnQuantity As Boolean
        Public mustHandleVariablesForSets As Boolean
        Public mustHandleEvaluatedQuantity As Boolean
        Public mustHandleCommentForQuantityFormula As Boolean

        Public mustHandleIsHeaderOfSet As Boolean

        Public SaveAndClose As Boolean  'this denotes that when upgrading it should save the Estimate when finished.


        Public EstimateConnection As SQLiteConnection

        Public EsClReadCurves As clReadCurves


        Public _InterfaceFrmEstimate As IMacrosFrmEstimate
        Public _BlockAllEventsFromMacro As Boolean

        Public BusyInsertingSheetInOverhead As Boolean


        Dim _ColorSortedList As SortedList(Of String, Int32)

        Dim _GroupbySortedList As SortedList(Of String, String)

        Dim _SortBySortedList As SortedList(Of String, String)
        Dim _SortBySortedListReport As SortedList(Of String, String)

        Dim _Filter1SortedList As SortedList(Of String, Int32)
        Dim _ModeList As SortedList(Of String, Int32)


        Dim _HideTotalsList As SortedList(Of String, Int32)

        Dim _EditEnabled As Boolean

        Dim MustReloadOverheadCosts1 As Boolean
        Dim MustReloadOverheadSelling1 As Boolean
        Dim MustReFreshCashDataSheets1 As Boolean
        Dim MustReFreshPlannerSheet1 As Boolean
        Dim MustRefreshTimeFrameDetails1 As Boolean
        Dim MustReFreshCustomerBoQ1 As Boolean
        Dim MustReFreshGantt1 As Boolean
        Dim mustrecord1 As Boolean
        Dim MustAdaptDbaseTree1 As Boolean
        Dim MustRepaintReport1 As Boolean
        Dim MustRecalcReport1 As Boolean
        Dim UserPath1 As String = ""


        Dim DoNotBoldFaceTitlesOfSets1 As Boolean
        Dim Insert999999999WhenMissing1 As Boolean
        Dim Set999InMissingArticles1 As Boolean


        Dim _Hat As Boolean
        Dim _DatabaseOfEstimate As Boolean

        Dim _IdiqMode As IdiqModeKind

        Dim _ReferenceField As String

        Dim _PrintPreviewOnDemand As Boolean

        Dim AutoNumbering1 As Boolean
        ''' <summary>
        ''' In VB the number in parentheses is the upper bound, so this array holds seven strings,
        ''' indices 0 to 6.
        ''' </summary>
        Dim NumberingNewRule1(6) As String

        Dim _MustReindex As Boolean
        Dim _MustInitAfterSharing As Boolean

        Dim _CompensationFactorMinutes As Double
        Dim _CompensationValue As Double

        Dim _TimeFrameUsed As Boolean
        Dim _TimeFrameCurvesUsed As Boolean
        Dim _SomeTimeFrameFollowingPlannerUsed As Boolean

        Dim _UserProfile As UserProfile

        Dim MustRecalcAllBoQRows As Boolean

        Dim _CostFields As New List(Of String)
        Dim _PassWord As String
        Dim _DefaultProfileID As String

        Dim _NoNeedForLoadingEventsMacro As Boolean

        Dim _ButtonStatusForMacro As ButtonMacros()
        Dim _TransactionsAreManual As Boolean
        Dim _TransactionsAreManagedOutside As Boolean

        Dim _OverheadHasErrors As Boolean

        ''' <summary>
        ''' Eight column names, created anew for each instance.
        ''' </summary>
        Dim CaseTrimNeeded As String() = {"CurrencyMT", "CurrencyOfForcedPrice", "CurrencyOfForcedPriceMT", "CurrencyOfForcedPriceWF", "MaterialKindID", "TimeKindID", "PlannerKindID", "CurrencyPL"}

        Public Event EstimateChanged As EventHandler(Of EstimateChangedEventArgs)
        Public Event QuantityChangedInSet As QuantityChangedInSetEventHandler
        Public Event RowsDeletedInMinutes As RowsDeletedInMinutesEventHandler
        Public Event OverheadSaved As OverheadSavedEventHandler

        Public Event Progress As ProgressEventHandler
        ''' <summary>
        ''' Shared, so handlers attach to the type and not to one instance; Shadows hides any
        ''' same-named member inherited from a base type.
        ''' </summary>
        Public Shared Shadows Event UpgradeEstimate As UpgradeEstimateEventHandler

        Private disposedValue As Boolean

        ''' <summary>
        ''' Shared and Friend, so one flag covers every Estimate instance in this assembly, starting
        ''' False.
        ''' </summary>
        Friend Shared ImportContentBusy As Boolean = False

        ''' <summary>
        ''' Resets the FieldNames table of the article database at path number Path and file
        ''' DatabaseName to the columns in SelectedColdefs. A Path outside 1..100 or an empty
        ''' DatabaseName returns without any change. Any failure is rethrown as QDAPIException
        ''' 30150. Exit Sub inside the Try still runs the Finally, so CloseRequestedDatabases is
        ''' called on every exit.
        ''' </summary>
        Public Sub ImposeEstimateSchemeToArticles(Path As Integer, DatabaseName As String, SelectedColdefs As List(Of ColumnDefiner))
            Dim DbPath As String = ""
            Dim Db As ArticleDatabase = Nothing
            Dim Found As Boolean = False
            Dim Cmd As DbCommand
            Try
                If Path < 1 Or Path > 100 Or DatabaseName = "" Then
                    Exit Sub
                End If
                Found = False
                ' The full path is the folder returned for the path number concatenated directly
                ' with the file name; no separator is added here.
                DbPath = API.GetDatabasePath(Path, False, False) & DatabaseName
                ' The loop variable is Db itself, so after a loop with no match Db still refers to
                ' the last database enumerated. That is why Found, and not Db Is Nothing, decides
                ' whether to open the file.
                For Each Db In API.ArticleDatabases
                    If CaseTrim(Db.FullPathToDb) = CaseTrim(DbPath) Then
                        Found = True
                        Exit For
                    End If
                Next
                If Not Found Then
                    ' A database opened here gets MustClose so the cleanup in Finally can release
                    ' it; databases found already open in the list are left as they are.
                    Db = API.OpenArticleDatabase(DbPath, False, False)
                    If Db Is Nothing Then
                        Exit Sub
                    End If
                    Db.MustClose = True
                End If
                ' Every field row except LastUserInformation is deleted; the next statement puts
                ' all remaining rows at position 0 before the selected definitions are written
                ' back.
                Cmd = Db.ConMgr.CreateCommand("Delete From FieldNames where ColumnID <> 'LastUserInformation'")
                Cmd.ExecuteNonQuery()
                Cmd.CommandText = "Update Fieldnames Set PositionOfField = 0"
                Cmd.ExecuteNonQuery()
                ' Each selected definition is written through SetColumnDefinition, with both flags
                ' True.
                For Each ColDef As ColumnDefiner In SelectedColdefs
                    Db.SetColumnDefinition(ColDef, True, True)
                Next
                ' Any row still at position 0 after the loop gets -1. This includes
                ' LastUserInformation unless SetColumnDefinition changed its position.
                Cmd.CommandText = "Update Fieldnames Set PositionOfField = -1 Where PositionOfField = 0"
                Cmd.ExecuteNonQuery()
                ' Positions are then adapted and the database cleaned up, with the FieldNames rows
                ' already in their final set.
                Db.AdaptPositionOfFields()
                Db.CleanUp()
            Catch ex As Exception
                Throw New QDAPIException(30150, ex)
            Finally
                CloseRequestedDatabases()
            End Try
        End Sub

        ''' <summary>
        ''' Checks whether the article used on line LineNr of task Task, in the current progress
        ''' statement, can be recorded into an article database. LineNr outside 1..9999 throws
        ''' QDAPIException 30146 before any query or database open. The result reports whether the
        ''' Minutes row has Excel or Word blobs, where the database path comes from, whether the
        ''' row's identity fields are usable, and whether a matching article with blobs already
        ''' exists.
        ''' </summary>
        Public Function RecordArticleCheck(Task As String, LineNr As Integer, Path As Integer, DatabaseName As String) As RecordArticleReturn
            Dim Result As New RecordArticleReturn
            If LineNr < 1 Or LineNr > 9999 Then
                Throw New QDAPIException(30146, "")
            End If
            Dim DbPath As String = ""
            Dim Db As ArticleDatabase = Nothing
            Dim Found As Boolean = False
            ' One command on EstimateConnection serves all three Minutes queries. Only @Task is a
            ' parameter, added once and still bound when CommandText changes; ProgressStatement
            ' and LineNr are concatenated into the text. The CASE expressions return 'x' for a
            ' non-NULL blob and '' otherwise.
            Dim Cmd As New SQLiteCommand("Select CASE WHEN EmbeddedExcel is NULL THEN '' ELSE 'x' END as Excel, CASE WHEN EmbeddedWord is NULL THEN '' ELSE 'x' END as Word from Minutes Where ProgressStatementItBelongs = " & ProgressStatement & " AND Taskindex = @Task AND LineNumber = " & LineNr, EstimateConnection)
            Try
            Cmd.Parameters.AddWithValue("@Task", Task)
            Dim Dt As New DataTable
            Dim Da As New SQLiteDataAdapter(Cmd)
            Da.Fill(Dt)
            Da.Dispose()
            ' The blob flags are set only when exactly one row matches; no row or duplicate rows
            ' leave them unset.
            If Dt.Rows.Count = 1 Then
                Result.ExcelBlob = (Dt.Rows(0)("Excel").ToString = "x")
                Result.WordBlob = (Dt.Rows(0)("Word").ToString = "x")
            End If
            ' An explicit Path and DatabaseName take precedence. The stored DatabasePath and
            ' DatabaseSource of the row are read only when either argument is out of range. For
            ' example, Path 0 with a row holding DatabasePath 3 makes the lookup use folder number
            ' 3.
            Dim DbPathNr As Integer = Path
            Dim DbName As String = DatabaseName
            Result.AlreadyExists = False
            If Path < 1 Or Path > 100 Or DatabaseName = "" Then
                Cmd.CommandText = "Select DatabasePath, DatabaseSource from Minutes Where ProgressStatementItBelongs = " & ProgressStatement & " AND Taskindex = @Task AND LineNumber = " & LineNr
                Dt = New DataTable
                Dim DaSource As New SQLiteDataAdapter(Cmd)
                DaSource.Fill(Dt)
                DaSource.Dispose()
                If Dt.Rows.Count = 1 Then
                    ' A NULL in either column makes CInt or CStr throw; the exception reaches the
                    ' caller after the outer Finally disposes Cmd.
                    DbPathNr = CInt(Dt.Rows(0)("DatabasePath"))
                    DbName = CStr(Dt.Rows(0)("DatabaseSource"))
                End If
            End If
            ' With no usable path, the result carries only the blob flags and AlreadyExists False.
            ' CloseRequestedDatabases is not reached, because no database has been opened yet.
            If DbPathNr < 1 Or DbPathNr > 100 Or DbName = "" Then
                Return Result
            End If
            Found = False
            DbPath = API.GetDatabasePath(DbPathNr, False, False) & DbName
            ' Same lookup as in ImposeEstimateSchemeToArticles: an open database with the same
            ' CaseTrim'ed path is reused.
            For Each Db In API.ArticleDatabases
                If CaseTrim(Db.FullPathToDb) = CaseTrim(DbPath) Then
                    Found = True
                    Exit For
                End If
            Next
            ' This inner Try starts after path resolution, so CloseRequestedDatabases runs on
            ' every exit once a database may have been opened.
            Try
            If Not Found Then
                ' A failure to open is not rethrown. It is reported through DbaseNotExisting and
                ' DbaseFullPath, and Db is set to Nothing so the article-side checks below are
                ' skipped while the Minutes fields are still read. If OpenArticleDatabase returns
                ' Nothing instead of throwing, setting MustClose raises an exception that this
                ' Catch handles the same way.
                Try
                    Db = API.OpenArticleDatabase(DbPath, False, False)
                    Db.MustClose = True
                Catch ex As Exception
                    Result.DbaseNotExisting = True
                    Result.DbaseFullPath = DbPath
                    Db = Nothing
                End Try
            End If
            ' The third query reads the five fields that identify an article on the Minutes row.
            Cmd.CommandText = "Select Reference, Description, Family, Manufacturer, UserDefinedField from Minutes Where ProgressStatementItBelongs = " & ProgressStatement & " AND Taskindex = @Task AND LineNumber = " & LineNr
            Dt = New DataTable
            Dim DaArticle As New SQLiteDataAdapter(Cmd)
            DaArticle.Fill(Dt)
            DaArticle.Dispose()
            ' As before, exactly one row is required. A NULL in any of the five columns makes CStr
            ' throw.
            If Dt.Rows.Count = 1 Then
                Dim Row As DataRow = Dt.Rows(0)
                Result.Description = CStr(Row("Description"))
                Result.Reference = CStr(Row("Reference"))
                Result.Family = CStr(Row("Family"))
                Result.Manufacturer = CStr(Row("Manufacturer"))
                Result.UserField = CStr(Row("UserDefinedField"))
                If Db IsNot Nothing Then
                    With Result
                        ' When the database recognizes articles by reference, only Reference
                        ' counts, so an empty Reference is wrong. Otherwise the row is wrong only
                        ' when all five fields are empty. For example, Reference "" with
                        ' Description "Pump" is wrong under the flag and acceptable without it.
                        .ReferenceRecognitionFlag = Db.ReferenceRecognitionFlag
                        If .ReferenceRecognitionFlag Then
                            If .Reference = "" Then
                                .WrongReferences = True
                            End If
                        ElseIf .Reference = "" And .Description = "" And .Manufacturer = "" And .Family = "" And .UserField = "" Then
                            .WrongReferences = True
                        End If
                        ' Recording is allowed exactly when the database is not managed,
                        ' independent of WrongReferences.
                        .RecordArticleAllowed = Not Db.IsManaged
                    End With
                    ' Using disposes the article command on exit. Both branches build the same
                    ' SQL, with the WHERE clause taken from SQLArticleIdentification, and differ
                    ' only in which values from the Minutes row are bound.
                    Using ArticleCmd As DbCommand = Db.CreateCommand("")
                        If Not Db.ReferenceRecognitionFlag Then
                            ' SQLEmptyString and SQLString("x") let the connection manager write
                            ' the literals for its own database, so the result is compared with
                            ' "x" the same way as in the Minutes query. Five parameters are bound:
                            ' Reference with size 100, Description with 1000, and the other three
                            ' with 50.
                            ArticleCmd.CommandText = String.Format("SELECT CASE WHEN EmbeddedExcel IS NULL THEN {0} ELSE {1} END AS EmbeddedExcel, CASE WHEN EmbeddedWord IS NULL THEN {0} ELSE {1} END AS EmbeddedWord FROM Articles WHERE {2}", Db.ConMgr.SQLEmptyString, Db.ConMgr.SQLString("x"), Db.SQLArticleIdentification)
                            Db.ConMgr.AddParameter(ArticleCmd, "Reference", DbType.String, 100, Row("Reference"))
                            Db.ConMgr.AddParameter(ArticleCmd, "Description", DbType.String, 1000, Row("Description"))
                            Db.ConMgr.AddParameter(ArticleCmd, "Family", DbType.String, 50, Row("Family"))
                            Db.ConMgr.AddParameter(ArticleCmd, "Manufacturer", DbType.String, 50, Row("Manufacturer"))
                            Db.ConMgr.AddParameter(ArticleCmd, "UserDefinedField", DbType.String, 50, Row("UserDefinedField"))
                        Else
                            ' Under reference recognition only the Reference parameter is bound.
                            ArticleCmd.CommandText = String.Format("SELECT CASE WHEN EmbeddedExcel IS NULL THEN {0} ELSE {1} END AS EmbeddedExcel, CASE WHEN EmbeddedWord IS NULL THEN {0} ELSE {1} END AS EmbeddedWord FROM Articles WHERE {2}", Db.ConMgr.SQLEmptyString, Db.ConMgr.SQLString("x"), Db.SQLArticleIdentification)
                            Db.ConMgr.AddParameter(ArticleCmd, "Reference", DbType.String, 100, Row("Reference"))
                        End If
                        Dt = New DataTable
                        ' Dt is replaced, so from here on it holds article rows and no longer the
                        ' Minutes row.
                        Db.ConMgr.CreateDataAdapter(ArticleCmd).Fill(Dt)
                    End Using
                    ' Any matching article sets AlreadyExists, but the Excel and Word flags come
                    ' from the first returned row only.
                    If Dt.Rows.Count > 0 Then
                        Result.AlreadyExists = True
                        If Dt.Rows(0)("EmbeddedExcel") = "x" Then
                            Result.ExcelInArticle = True
                        End If
                        If Dt.Rows(0)("EmbeddedWord") = "x" Then
                            Result.WordInArticle = True
                        End If
                    End If
                End If
            End If
            Finally
                ' Releases databases opened by this call with MustClose set; this runs before the
                ' outer Finally disposes Cmd.
                CloseRequestedDatabases()
            End Try
            Finally
                ' Cmd is disposed on every path, including the early Return and exceptions thrown
                ' by the Minutes queries.
                Cmd.Dispose()
            End Try
            Return Result
        End Function

    End Class
End Namespace
