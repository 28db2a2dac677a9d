Namespace My.Resources

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Public Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Public ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("QDAPI.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Public Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property

        Public ReadOnly Property AfterRenameFileLength() As String
            Get
                Return ResourceManager.GetString("AfterRenameFileLength", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AfterRenameFileNotExist() As String
            Get
                Return ResourceManager.GetString("AfterRenameFileNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ALLATEND() As String
            Get
                Return ResourceManager.GetString("ALLATEND", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ALLATSTART() As String
            Get
                Return ResourceManager.GetString("ALLATSTART", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AMismatchOccured() As String
            Get
                Return ResourceManager.GetString("AMismatchOccured", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AnArticleAlreadyExists() As String
            Get
                Return ResourceManager.GetString("AnArticleAlreadyExists", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AnArticlWRefAlreadyEx() As String
            Get
                Return ResourceManager.GetString("AnArticlWRefAlreadyEx", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property APIShouldBeInit() As String
            Get
                Return ResourceManager.GetString("APIShouldBeInit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property April() As String
            Get
                Return ResourceManager.GetString("April", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AprilShort() As String
            Get
                Return ResourceManager.GetString("AprilShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArecordWithExistAlready() As String
            Get
                Return ResourceManager.GetString("ArecordWithExistAlready", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArgumentmustBe24char() As String
            Get
                Return ResourceManager.GetString("ArgumentmustBe24char", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArticleArlExInDB() As String
            Get
                Return ResourceManager.GetString("ArticleArlExInDB", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArticleDbCannotBeUpgraded() As String
            Get
                Return ResourceManager.GetString("ArticleDbCannotBeUpgraded", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArtWith5FieldsExists() As String
            Get
                Return ResourceManager.GetString("ArtWith5FieldsExists", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ArtWithNewRefExists() As String
            Get
                Return ResourceManager.GetString("ArtWithNewRefExists", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property August() As String
            Get
                Return ResourceManager.GetString("August", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property AugustShort() As String
            Get
                Return ResourceManager.GetString("AugustShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BadParameters19999() As String
            Get
                Return ResourceManager.GetString("BadParameters19999", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BATHTUB() As String
            Get
                Return ResourceManager.GetString("BATHTUB", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Blank() As String
            Get
                Return ResourceManager.GetString("Blank", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BookmarkIsWrong() As String
            Get
                Return ResourceManager.GetString("BookmarkIsWrong", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BoQIsCorrupted() As String
            Get
                Return ResourceManager.GetString("BoQIsCorrupted", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BufferID099() As String
            Get
                Return ResourceManager.GetString("BufferID099", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BufferID09999() As String
            Get
                Return ResourceManager.GetString("BufferID09999", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property BugHexIndices() As String
            Get
                Return ResourceManager.GetString("BugHexIndices", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CanceledByUser() As String
            Get
                Return ResourceManager.GetString("CanceledByUser", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotAccessBuffer() As String
            Get
                Return ResourceManager.GetString("CannotAccessBuffer", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotAccessDiscS3db() As String
            Get
                Return ResourceManager.GetString("CannotAccessDiscS3db", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotAdaptReportFile() As String
            Get
                Return ResourceManager.GetString("CannotAdaptReportFile", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotAdaptShowHide() As String
            Get
                Return ResourceManager.GetString("CannotAdaptShowHide", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotAddColumnsBecauseLimitReached() As String
            Get
                Return ResourceManager.GetString("CannotAddColumnsBecauseLimitReached", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotAddColumnsToThisSheet() As String
            Get
                Return ResourceManager.GetString("CannotAddColumnsToThisSheet", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotCompensate() As String
            Get
                Return ResourceManager.GetString("CannotCompensate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotCompensateBecauseOfUserFields() As String
            Get
                Return ResourceManager.GetString("CannotCompensateBecauseOfUserFields", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotCompensateForcedPricesMinutes() As String
            Get
                Return ResourceManager.GetString("CannotCompensateForcedPricesMinutes", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotCompensateForcedPrNoRow() As String
            Get
                Return ResourceManager.GetString("CannotCompensateForcedPrNoRow", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotCompressFile() As String
            Get
                Return ResourceManager.GetString("CannotCompressFile", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotCompressFileToTemp() As String
            Get
                Return ResourceManager.GetString("CannotCompressFileToTemp", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotCompressToLocation() As String
            Get
                Return ResourceManager.GetString("CannotCompressToLocation", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotConnectServer() As String
            Get
                Return ResourceManager.GetString("CannotConnectServer", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotConnectServerContext() As String
            Get
                Return ResourceManager.GetString("CannotConnectServerContext", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotConvertToDate() As String
            Get
                Return ResourceManager.GetString("CannotConvertToDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotCopy() As String
            Get
                Return ResourceManager.GetString("CannotCopy", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotCopyEstimate() As String
            Get
                Return ResourceManager.GetString("CannotCopyEstimate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotCopyFiles() As String
            Get
                Return ResourceManager.GetString("CannotCopyFiles", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotCopyFilesToTemp() As String
            Get
                Return ResourceManager.GetString("CannotCopyFilesToTemp", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotCopyMasterEst() As String
            Get
                Return ResourceManager.GetString("CannotCopyMasterEst", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotCopyReportFile() As String
            Get
                Return ResourceManager.GetString("CannotCopyReportFile", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotCopyReportToTemp() As String
            Get
                Return ResourceManager.GetString("CannotCopyReportToTemp", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotCopyTempToInitial() As String
            Get
                Return ResourceManager.GetString("CannotCopyTempToInitial", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotCopyToCache() As String
            Get
                Return ResourceManager.GetString("CannotCopyToCache", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotCopyToCache1() As String
            Get
                Return ResourceManager.GetString("CannotCopyToCache1", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotCopyToTemporaryFile() As String
            Get
                Return ResourceManager.GetString("CannotCopyToTemporaryFile", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotCreate() As String
            Get
                Return ResourceManager.GetString("CannotCreate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotCreateBufferS3() As String
            Get
                Return ResourceManager.GetString("CannotCreateBufferS3", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotCreateCacheAndMore() As String
            Get
                Return ResourceManager.GetString("CannotCreateCacheAndMore", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotCreateDb() As String
            Get
                Return ResourceManager.GetString("CannotCreateDb", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotCreateErrReport() As String
            Get
                Return ResourceManager.GetString("CannotCreateErrReport", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotCreateInCacheDir() As String
            Get
                Return ResourceManager.GetString("CannotCreateInCacheDir", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotCreateLastSavedDir() As String
            Get
                Return ResourceManager.GetString("CannotCreateLastSavedDir", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotCreateMinutesView() As String
            Get
                Return ResourceManager.GetString("CannotCreateMinutesView", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotCreateMorerThan32767() As String
            Get
                Return ResourceManager.GetString("CannotCreateMorerThan32767", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotCreateMoreThan999() As String
            Get
                Return ResourceManager.GetString("CannotCreateMoreThan999", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotCreateNewSubTask() As String
            Get
                Return ResourceManager.GetString("CannotCreateNewSubTask", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotCreateNewTask() As String
            Get
                Return ResourceManager.GetString("CannotCreateNewTask", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotCreateTempDir() As String
            Get
                Return ResourceManager.GetString("CannotCreateTempDir", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotDecryptDatabase() As String
            Get
                Return ResourceManager.GetString("CannotDecryptDatabase", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotDeleteArt() As String
            Get
                Return ResourceManager.GetString("CannotDeleteArt", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotDeleteDocument() As String
            Get
                Return ResourceManager.GetString("CannotDeleteDocument", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotDeleteEstimate() As String
            Get
                Return ResourceManager.GetString("CannotDeleteEstimate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotDeleteExistingDir() As String
            Get
                Return ResourceManager.GetString("CannotDeleteExistingDir", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotDeleteExistingFile() As String
            Get
                Return ResourceManager.GetString("CannotDeleteExistingFile", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotDeleteFirstTaskOfBOQ() As String
            Get
                Return ResourceManager.GetString("CannotDeleteFirstTaskOfBOQ", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotDeleteOfCreateUndo() As String
            Get
                Return ResourceManager.GetString("CannotDeleteOfCreateUndo", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotDeleteRows() As String
            Get
                Return ResourceManager.GetString("CannotDeleteRows", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotDeleteTargeInCache() As String
            Get
                Return ResourceManager.GetString("CannotDeleteTargeInCache", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotDeleteTask() As String
            Get
                Return ResourceManager.GetString("CannotDeleteTask", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotDeleteTempFile() As String
            Get
                Return ResourceManager.GetString("CannotDeleteTempFile", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotDelItem() As String
            Get
                Return ResourceManager.GetString("CannotDelItem", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotDelRec() As String
            Get
                Return ResourceManager.GetString("CannotDelRec", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotDelTempzip() As String
            Get
                Return ResourceManager.GetString("CannotDelTempzip", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotEnterTextInNumericField() As String
            Get
                Return ResourceManager.GetString("CannotEnterTextInNumericField", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotEvaluate() As String
            Get
                Return ResourceManager.GetString("CannotEvaluate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotExpandedSavedEstimate() As String
            Get
                Return ResourceManager.GetString("CannotExpandedSavedEstimate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotExpandFile() As String
            Get
                Return ResourceManager.GetString("CannotExpandFile", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotExpandToCache() As String
            Get
                Return ResourceManager.GetString("CannotExpandToCache", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotExport() As String
            Get
                Return ResourceManager.GetString("CannotExport", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotExportProtectedDb() As String
            Get
                Return ResourceManager.GetString("CannotExportProtectedDb", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotFindAnyDiscounts3db() As String
            Get
                Return ResourceManager.GetString("CannotFindAnyDiscounts3db", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotFindColInExpandedWBS1() As String
            Get
                Return ResourceManager.GetString("CannotFindColInExpandedWBS1", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotFindCurrency() As String
            Get
                Return ResourceManager.GetString("CannotFindCurrency", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotFindFile() As String
            Get
                Return ResourceManager.GetString("CannotFindFile", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotFindMaterialKind() As String
            Get
                Return ResourceManager.GetString("CannotFindMaterialKind", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotFindRebateS3db() As String
            Get
                Return ResourceManager.GetString("CannotFindRebateS3db", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotFindWorkforceKind() As String
            Get
                Return ResourceManager.GetString("CannotFindWorkforceKind", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotGetDataFromYahoo() As String
            Get
                Return ResourceManager.GetString("CannotGetDataFromYahoo", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotHaveUnitsOfThroughput() As String
            Get
                Return ResourceManager.GetString("CannotHaveUnitsOfThroughput", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotImport() As String
            Get
                Return ResourceManager.GetString("CannotImport", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotImportSet() As String
            Get
                Return ResourceManager.GetString("CannotImportSet", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotImportWorkbook() As String
            Get
                Return ResourceManager.GetString("CannotImportWorkbook", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotImportXML() As String
            Get
                Return ResourceManager.GetString("CannotImportXML", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotInsArticles() As String
            Get
                Return ResourceManager.GetString("CannotInsArticles", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotInserRows() As String
            Get
                Return ResourceManager.GetString("CannotInserRows", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotInsertArt() As String
            Get
                Return ResourceManager.GetString("CannotInsertArt", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotInserTaskBOQ() As String
            Get
                Return ResourceManager.GetString("CannotInserTaskBOQ", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotInsertBecauseCircularReference() As String
            Get
                Return ResourceManager.GetString("CannotInsertBecauseCircularReference", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotInsertBecauseSetDepthToDeep() As String
            Get
                Return ResourceManager.GetString("CannotInsertBecauseSetDepthToDeep", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotInsertExtendedField() As String
            Get
                Return ResourceManager.GetString("CannotInsertExtendedField", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotInsertFieldTree() As String
            Get
                Return ResourceManager.GetString("CannotInsertFieldTree", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotInsertRowsInfo() As String
            Get
                Return ResourceManager.GetString("CannotInsertRowsInfo", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotInsertSet() As String
            Get
                Return ResourceManager.GetString("CannotInsertSet", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotInsRecord() As String
            Get
                Return ResourceManager.GetString("CannotInsRecord", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotLoadOverheadPlannerSheet() As String
            Get
                Return ResourceManager.GetString("CannotLoadOverheadPlannerSheet", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotLoadOverheadSheet() As String
            Get
                Return ResourceManager.GetString("CannotLoadOverheadSheet", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotMerge() As String
            Get
                Return ResourceManager.GetString("CannotMerge", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotMergeDataSource() As String
            Get
                Return ResourceManager.GetString("CannotMergeDataSource", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotMergeDataSourceWithReport() As String
            Get
                Return ResourceManager.GetString("CannotMergeDataSourceWithReport", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotMergeDocument() As String
            Get
                Return ResourceManager.GetString("CannotMergeDocument", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotMergeDSWithReportMissingGantt() As String
            Get
                Return ResourceManager.GetString("CannotMergeDSWithReportMissingGantt", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotMoveDepthTooDeep() As String
            Get
                Return ResourceManager.GetString("CannotMoveDepthTooDeep", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotMoveRowsTooManyRows() As String
            Get
                Return ResourceManager.GetString("CannotMoveRowsTooManyRows", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotMoveToBase() As String
            Get
                Return ResourceManager.GetString("CannotMoveToBase", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotOpenBlankDesigner() As String
            Get
                Return ResourceManager.GetString("CannotOpenBlankDesigner", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotOpenConnectionToSavedEstimate() As String
            Get
                Return ResourceManager.GetString("CannotOpenConnectionToSavedEstimate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotOpenDbConnect() As String
            Get
                Return ResourceManager.GetString("CannotOpenDbConnect", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotOpenDesigner() As String
            Get
                Return ResourceManager.GetString("CannotOpenDesigner", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotOverwriteDateWithText() As String
            Get
                Return ResourceManager.GetString("CannotOverwriteDateWithText", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotOverwriteNumericWithText() As String
            Get
                Return ResourceManager.GetString("CannotOverwriteNumericWithText", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotReachTaskRow() As String
            Get
                Return ResourceManager.GetString("CannotReachTaskRow", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotReadDocument() As String
            Get
                Return ResourceManager.GetString("CannotReadDocument", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotReadFromBuffer() As String
            Get
                Return ResourceManager.GetString("CannotReadFromBuffer", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotReadFromSpecFile() As String
            Get
                Return ResourceManager.GetString("CannotReadFromSpecFile", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotReadHeadingsOfTimeFrame() As String
            Get
                Return ResourceManager.GetString("CannotReadHeadingsOfTimeFrame", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotReadRowIDFromDatabase() As String
            Get
                Return ResourceManager.GetString("CannotReadRowIDFromDatabase", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotReadXML() As String
            Get
                Return ResourceManager.GetString("CannotReadXML", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotRecordArt() As String
            Get
                Return ResourceManager.GetString("CannotRecordArt", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotReferToLargeAreas() As String
            Get
                Return ResourceManager.GetString("CannotReferToLargeAreas", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotRefresh() As String
            Get
                Return ResourceManager.GetString("CannotRefresh", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotRemoveCurrencyStillInUse() As String
            Get
                Return ResourceManager.GetString("CannotRemoveCurrencyStillInUse", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotRemoveMaterialKind() As String
            Get
                Return ResourceManager.GetString("CannotRemoveMaterialKind", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotRemoveTheMasterCurrency() As String
            Get
                Return ResourceManager.GetString("CannotRemoveTheMasterCurrency", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotRemoveThisCurrancy() As String
            Get
                Return ResourceManager.GetString("CannotRemoveThisCurrancy", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotRemoveThisWorkforce() As String
            Get
                Return ResourceManager.GetString("CannotRemoveThisWorkforce", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotRenameTempFile() As String
            Get
                Return ResourceManager.GetString("CannotRenameTempFile", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotUpdateRec() As String
            Get
                Return ResourceManager.GetString("CannotUpdateRec", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotUpdateRows() As String
            Get
                Return ResourceManager.GetString("CannotUpdateRows", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotWriteInfoToArt() As String
            Get
                Return ResourceManager.GetString("CannotWriteInfoToArt", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CAnnotWriteInfoToGrp() As String
            Get
                Return ResourceManager.GetString("CAnnotWriteInfoToGrp", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotWriteInfoToRow() As String
            Get
                Return ResourceManager.GetString("CannotWriteInfoToRow", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotWriteInfoToTask() As String
            Get
                Return ResourceManager.GetString("CannotWriteInfoToTask", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotWriteToBuffer() As String
            Get
                Return ResourceManager.GetString("CannotWriteToBuffer", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotWriteToPath() As String
            Get
                Return ResourceManager.GetString("CannotWriteToPath", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotWriteToRecord() As String
            Get
                Return ResourceManager.GetString("CannotWriteToRecord", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CannotWriteToSpecFile() As String
            Get
                Return ResourceManager.GetString("CannotWriteToSpecFile", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CantFindArea() As String
            Get
                Return ResourceManager.GetString("CantFindArea", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CantFindBMK() As String
            Get
                Return ResourceManager.GetString("CantFindBMK", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CantFindBMKDuplicated() As String
            Get
                Return ResourceManager.GetString("CantFindBMKDuplicated", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CantFindBookmark() As String
            Get
                Return ResourceManager.GetString("CantFindBookmark", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CantManageShowHide() As String
            Get
                Return ResourceManager.GetString("CantManageShowHide", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CantReferToWorkbookRange() As String
            Get
                Return ResourceManager.GetString("CantReferToWorkbookRange", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CashCurveInOverheadSheet() As String
            Get
                Return ResourceManager.GetString("CashCurveInOverheadSheet", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Closed() As String
            Get
                Return ResourceManager.GetString("Closed", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CoCFamily() As String
            Get
                Return ResourceManager.GetString("CoCFamily", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ColumEXTRACOSTSRequiresMore() As String
            Get
                Return ResourceManager.GetString("ColumEXTRACOSTSRequiresMore", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ColumnPERCENTRequiresMore() As String
            Get
                Return ResourceManager.GetString("ColumnPERCENTRequiresMore", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CommittingChanges() As String
            Get
                Return ResourceManager.GetString("CommittingChanges", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CompensateForcedNotSupported() As String
            Get
                Return ResourceManager.GetString("CompensateForcedNotSupported", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ContinueWithOtherArticles() As String
            Get
                Return ResourceManager.GetString("ContinueWithOtherArticles", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ContinueWithOthers() As String
            Get
                Return ResourceManager.GetString("ContinueWithOthers", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CopyPasteNotViaInterfaceDLL() As String
            Get
                Return ResourceManager.GetString("CopyPasteNotViaInterfaceDLL", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Cost() As String
            Get
                Return ResourceManager.GetString("Cost", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CurrenciesMustBe3Char() As String
            Get
                Return ResourceManager.GetString("CurrenciesMustBe3Char", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CurrenciesMustBe3Letters() As String
            Get
                Return ResourceManager.GetString("CurrenciesMustBe3Letters", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CurrenciesNotISO() As String
            Get
                Return ResourceManager.GetString("CurrenciesNotISO", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CurrenciesUpdated() As String
            Get
                Return ResourceManager.GetString("CurrenciesUpdated", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CurrenciesUpdatedSomeMissing() As String
            Get
                Return ResourceManager.GetString("CurrenciesUpdatedSomeMissing", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CurrencyDoesNotExist() As String
            Get
                Return ResourceManager.GetString("CurrencyDoesNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CurrencyHasNoRate() As String
            Get
                Return ResourceManager.GetString("CurrencyHasNoRate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CurrencyIDPrividedDoesNotExist() As String
            Get
                Return ResourceManager.GetString("CurrencyIDPrividedDoesNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CurrencyNotCompatible() As String
            Get
                Return ResourceManager.GetString("CurrencyNotCompatible", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CurrencyRatesUpdated() As String
            Get
                Return ResourceManager.GetString("CurrencyRatesUpdated", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CurrencyRatesUpdatedButSomeMissing() As String
            Get
                Return ResourceManager.GetString("CurrencyRatesUpdatedButSomeMissing", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CyclicCostCalculation() As String
            Get
                Return ResourceManager.GetString("CyclicCostCalculation", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CyclicCostCalculationEmbedded() As String
            Get
                Return ResourceManager.GetString("CyclicCostCalculationEmbedded", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property CyclicReferencesInSets() As String
            Get
                Return ResourceManager.GetString("CyclicReferencesInSets", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DammagedGlossaryFile() As String
            Get
                Return ResourceManager.GetString("DammagedGlossaryFile", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DammagedGlossaryTitle() As String
            Get
                Return ResourceManager.GetString("DammagedGlossaryTitle", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DatabaseCannotBeOpened() As String
            Get
                Return ResourceManager.GetString("DatabaseCannotBeOpened", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DatabaseDoesNotExist() As String
            Get
                Return ResourceManager.GetString("DatabaseDoesNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Day() As String
            Get
                Return ResourceManager.GetString("Day", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DbaseConnToEstimateInCacheNotPossible() As String
            Get
                Return ResourceManager.GetString("DbaseConnToEstimateInCacheNotPossible", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DbaseConnToEstimateNotPossible() As String
            Get
                Return ResourceManager.GetString("DbaseConnToEstimateNotPossible", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DbaseMain() As String
            Get
                Return ResourceManager.GetString("DbaseMain", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Decade() As String
            Get
                Return ResourceManager.GetString("Decade", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DecadeMustSplitInYears() As String
            Get
                Return ResourceManager.GetString("DecadeMustSplitInYears", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property December() As String
            Get
                Return ResourceManager.GetString("December", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DecemberShort() As String
            Get
                Return ResourceManager.GetString("DecemberShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DefaultCurrency1000() As String
            Get
                Return ResourceManager.GetString("DefaultCurrency1000", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DeleteFile() As String
            Get
                Return ResourceManager.GetString("DeleteFile", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DepthMust09() As String
            Get
                Return ResourceManager.GetString("DepthMust09", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DescriptionDoesntMatchInGantt() As String
            Get
                Return ResourceManager.GetString("DescriptionDoesntMatchInGantt", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DevelopementInfoSheet() As String
            Get
                Return ResourceManager.GetString("DevelopementInfoSheet", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DevQtyReplacement() As String
            Get
                Return ResourceManager.GetString("DevQtyReplacement", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DirInUsersProfile() As String
            Get
                Return ResourceManager.GetString("DirInUsersProfile", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DoesNotEx() As String
            Get
                Return ResourceManager.GetString("DoesNotEx", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DoubleArticles() As String
            Get
                Return ResourceManager.GetString("DoubleArticles", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DoubleArticlesTitle() As String
            Get
                Return ResourceManager.GetString("DoubleArticlesTitle", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DuplicatedUserNames() As String
            Get
                Return ResourceManager.GetString("DuplicatedUserNames", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DuplicateGuids() As String
            Get
                Return ResourceManager.GetString("DuplicateGuids", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DuplicateIDs() As String
            Get
                Return ResourceManager.GetString("DuplicateIDs", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property DuplicateIDsTitle() As String
            Get
                Return ResourceManager.GetString("DuplicateIDsTitle", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EmbeddedworkbookAndUniqueFields() As String
            Get
                Return ResourceManager.GetString("EmbeddedworkbookAndUniqueFields", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EndingRow19999() As String
            Get
                Return ResourceManager.GetString("EndingRow19999", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrorInSpreading() As String
            Get
                Return ResourceManager.GetString("ErrorInSpreading", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrorOnRow() As String
            Get
                Return ResourceManager.GetString("ErrorOnRow", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ErrorSimple() As String
            Get
                Return ResourceManager.GetString("ErrorSimple", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EstimateCannotBeDowngraded() As String
            Get
                Return ResourceManager.GetString("EstimateCannotBeDowngraded", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EstimateCannotBeExpanded() As String
            Get
                Return ResourceManager.GetString("EstimateCannotBeExpanded", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EstimateCannotBeUpgraded() As String
            Get
                Return ResourceManager.GetString("EstimateCannotBeUpgraded", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EstimateCreatedWithHigherEdition() As String
            Get
                Return ResourceManager.GetString("EstimateCreatedWithHigherEdition", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EstimateCreatedWithHigherEditionNeedsDowngrade() As String
            Get
                Return ResourceManager.GetString("EstimateCreatedWithHigherEditionNeedsDowngrade", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EstimateInCacheCannotBeExpanded() As String
            Get
                Return ResourceManager.GetString("EstimateInCacheCannotBeExpanded", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EstimateInCacheIsCorrupted() As String
            Get
                Return ResourceManager.GetString("EstimateInCacheIsCorrupted", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EstimateIsCorrupted() As String
            Get
                Return ResourceManager.GetString("EstimateIsCorrupted", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property EstimateIsCorrupted1() As String
            Get
                Return ResourceManager.GetString("EstimateIsCorrupted1", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ExcludeFieldDoesNotBelongToMinutesTable() As String
            Get
                Return ResourceManager.GetString("ExcludeFieldDoesNotBelongToMinutesTable", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Extension() As String
            Get
                Return ResourceManager.GetString("Extension", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Factors0100() As String
            Get
                Return ResourceManager.GetString("Factors0100", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property February() As String
            Get
                Return ResourceManager.GetString("February", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FebruaryShort() As String
            Get
                Return ResourceManager.GetString("FebruaryShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_AlterDate() As String
            Get
                Return ResourceManager.GetString("Field_AlterDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_ArticleDate() As String
            Get
                Return ResourceManager.GetString("Field_ArticleDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_CalculatedSellingPricePerUnit() As String
            Get
                Return ResourceManager.GetString("Field_CalculatedSellingPricePerUnit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_COMMENT_ABOUT_QUANTITY() As String
            Get
                Return ResourceManager.GetString("Field_COMMENT_ABOUT_QUANTITY", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_CoreDatabaseOrOverhead() As String
            Get
                Return ResourceManager.GetString("Field_CoreDatabaseOrOverhead", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_CoreDatabaseOrOverheadComment() As String
            Get
                Return ResourceManager.GetString("Field_CoreDatabaseOrOverheadComment", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_CostPerUnit() As String
            Get
                Return ResourceManager.GetString("Field_CostPerUnit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_CurrencyOfForcedPrice() As String
            Get
                Return ResourceManager.GetString("Field_CurrencyOfForcedPrice", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_CurrencyRateOfForcedPrice() As String
            Get
                Return ResourceManager.GetString("Field_CurrencyRateOfForcedPrice", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_DatabasePath() As String
            Get
                Return ResourceManager.GetString("Field_DatabasePath", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_DatabaseSource() As String
            Get
                Return ResourceManager.GetString("Field_DatabaseSource", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_DataIsWrong() As String
            Get
                Return ResourceManager.GetString("Field_DataIsWrong", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_Description() As String
            Get
                Return ResourceManager.GetString("Field_Description", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_EmbeddedExcel() As String
            Get
                Return ResourceManager.GetString("Field_EmbeddedExcel", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_EmbeddedWord() As String
            Get
                Return ResourceManager.GetString("Field_EmbeddedWord", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_EVALUATED_QUANTITY() As String
            Get
                Return ResourceManager.GetString("Field_EVALUATED_QUANTITY", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_ExcludeUpdateRows() As String
            Get
                Return ResourceManager.GetString("Field_ExcludeUpdateRows", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_EXTRA_COSTS_TO_ALLOCATE_TO_WBS() As String
            Get
                Return ResourceManager.GetString("Field_EXTRA_COSTS_TO_ALLOCATE_TO_WBS", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_Family() As String
            Get
                Return ResourceManager.GetString("Field_Family", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_ForcedDatabasePath() As String
            Get
                Return ResourceManager.GetString("Field_ForcedDatabasePath", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_ForcedDatabaseSource() As String
            Get
                Return ResourceManager.GetString("Field_ForcedDatabaseSource", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_ForcedSellingPricePerUnit() As String
            Get
                Return ResourceManager.GetString("Field_ForcedSellingPricePerUnit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_FORMULA_FOR_QUANTITY() As String
            Get
                Return ResourceManager.GetString("Field_FORMULA_FOR_QUANTITY", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_Gantt_Duration() As String
            Get
                Return ResourceManager.GetString("Field_Gantt_Duration", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_Gantt_EndDate() As String
            Get
                Return ResourceManager.GetString("Field_Gantt_EndDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_Gantt_SetDuration() As String
            Get
                Return ResourceManager.GetString("Field_Gantt_SetDuration", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_Gantt_SetStartDate() As String
            Get
                Return ResourceManager.GetString("Field_Gantt_SetStartDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_Gantt_StartDate() As String
            Get
                Return ResourceManager.GetString("Field_Gantt_StartDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_GroupSellingPricePerUnit() As String
            Get
                Return ResourceManager.GetString("Field_GroupSellingPricePerUnit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_GroupSellingTotalPrice() As String
            Get
                Return ResourceManager.GetString("Field_GroupSellingTotalPrice", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_Guid() As String
            Get
                Return ResourceManager.GetString("Field_Guid", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_HAS_LOCAL_VARIABLES() As String
            Get
                Return ResourceManager.GetString("Field_HAS_LOCAL_VARIABLES", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_HasReferenceInBoQ() As String
            Get
                Return ResourceManager.GetString("Field_HasReferenceInBoQ", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_ImportedReference() As String
            Get
                Return ResourceManager.GetString("Field_ImportedReference", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_InternalArticleName() As String
            Get
                Return ResourceManager.GetString("Field_InternalArticleName", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_IS_HEADER_OF_SET() As String
            Get
                Return ResourceManager.GetString("Field_IS_HEADER_OF_SET", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_IsGroupHeader() As String
            Get
                Return ResourceManager.GetString("Field_IsGroupHeader", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_KeepDepths() As String
            Get
                Return ResourceManager.GetString("Field_KeepDepths", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_LastUserInformation() As String
            Get
                Return ResourceManager.GetString("Field_LastUserInformation", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_LineColor() As String
            Get
                Return ResourceManager.GetString("Field_LineColor", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_LineNumber() As String
            Get
                Return ResourceManager.GetString("Field_LineNumber", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_LineSellingPricePerUnit() As String
            Get
                Return ResourceManager.GetString("Field_LineSellingPricePerUnit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_LineSellingTotalPrice() As String
            Get
                Return ResourceManager.GetString("Field_LineSellingTotalPrice", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_LineTargetValue() As String
            Get
                Return ResourceManager.GetString("Field_LineTargetValue", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_Local_Throughput() As String
            Get
                Return ResourceManager.GetString("Field_Local_Throughput", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_LockSetInEstimate() As String
            Get
                Return ResourceManager.GetString("Field_LockSetInEstimate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_Manufacturer() As String
            Get
                Return ResourceManager.GetString("Field_Manufacturer", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_MATERIAL_CalculatedSellingPricePerUnit() As String
            Get
                Return ResourceManager.GetString("Field_MATERIAL_CalculatedSellingPricePerUnit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_MATERIAL_Coefficient() As String
            Get
                Return ResourceManager.GetString("Field_MATERIAL_Coefficient", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_MATERIAL_CoefficientPct() As String
            Get
                Return ResourceManager.GetString("Field_MATERIAL_CoefficientPct", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_MATERIAL_CostAfterRebate() As String
            Get
                Return ResourceManager.GetString("Field_MATERIAL_CostAfterRebate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_MATERIAL_CostPerUnit() As String
            Get
                Return ResourceManager.GetString("Field_MATERIAL_CostPerUnit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_MATERIAL_Currency() As String
            Get
                Return ResourceManager.GetString("Field_MATERIAL_Currency", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_MATERIAL_CurrencyOfForcedPrice() As String
            Get
                Return ResourceManager.GetString("Field_MATERIAL_CurrencyOfForcedPrice", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_MATERIAL_CurrencyRate() As String
            Get
                Return ResourceManager.GetString("Field_MATERIAL_CurrencyRate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_MATERIAL_CurrencyRateOfForcedPrice() As String
            Get
                Return ResourceManager.GetString("Field_MATERIAL_CurrencyRateOfForcedPrice", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_MATERIAL_ForcedSellingPricePerUnit() As String
            Get
                Return ResourceManager.GetString("Field_MATERIAL_ForcedSellingPricePerUnit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_MATERIAL_FullName() As String
            Get
                Return ResourceManager.GetString("Field_MATERIAL_FullName", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_MATERIAL_KindAndName() As String
            Get
                Return ResourceManager.GetString("Field_MATERIAL_KindAndName", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_MATERIAL_KindID() As String
            Get
                Return ResourceManager.GetString("Field_MATERIAL_KindID", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_MATERIAL_NameAndKind() As String
            Get
                Return ResourceManager.GetString("Field_MATERIAL_NameAndKind", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_MATERIAL_PublicCost() As String
            Get
                Return ResourceManager.GetString("Field_MATERIAL_PublicCost", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_MATERIAL_RealCostPerUnit() As String
            Get
                Return ResourceManager.GetString("Field_MATERIAL_RealCostPerUnit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_MATERIAL_RealSellingPricePerUnit() As String
            Get
                Return ResourceManager.GetString("Field_MATERIAL_RealSellingPricePerUnit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_MATERIAL_Rebate() As String
            Get
                Return ResourceManager.GetString("Field_MATERIAL_Rebate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_MATERIAL_RebateCode() As String
            Get
                Return ResourceManager.GetString("Field_MATERIAL_RebateCode", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_MATERIAL_SellingCoefficient() As String
            Get
                Return ResourceManager.GetString("Field_MATERIAL_SellingCoefficient", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_MATERIAL_SellingCoefficientFromOVH() As String
            Get
                Return ResourceManager.GetString("Field_MATERIAL_SellingCoefficientFromOVH", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_MATERIAL_TakeForcedSellingPrice() As String
            Get
                Return ResourceManager.GetString("Field_MATERIAL_TakeForcedSellingPrice", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_MATERIAL_TotalCost() As String
            Get
                Return ResourceManager.GetString("Field_MATERIAL_TotalCost", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_MATERIAL_TotalSellingPrice() As String
            Get
                Return ResourceManager.GetString("Field_MATERIAL_TotalSellingPrice", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_PERCENT_TO_ALLOCATE_TO_WBS() As String
            Get
                Return ResourceManager.GetString("Field_PERCENT_TO_ALLOCATE_TO_WBS", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_PLANNER_Curve() As String
            Get
                Return ResourceManager.GetString("Field_PLANNER_Curve", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_PLANNER_DataIsWrong() As String
            Get
                Return ResourceManager.GetString("Field_PLANNER_DataIsWrong", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_PLANNER_Duration() As String
            Get
                Return ResourceManager.GetString("Field_PLANNER_Duration", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_PLANNER_Instruction() As String
            Get
                Return ResourceManager.GetString("Field_PLANNER_Instruction", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_PLANNER_KindID() As String
            Get
                Return ResourceManager.GetString("Field_PLANNER_KindID", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_PLANNER_StartPeriod() As String
            Get
                Return ResourceManager.GetString("Field_PLANNER_StartPeriod", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_PLANNERM_Currency() As String
            Get
                Return ResourceManager.GetString("Field_PLANNERM_Currency", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_PLANNERM_CurrencyRate() As String
            Get
                Return ResourceManager.GetString("Field_PLANNERM_CurrencyRate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_PLANNERM_InputPerUnitPeriods() As String
            Get
                Return ResourceManager.GetString("Field_PLANNERM_InputPerUnitPeriods", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_PLANNERM_TotalCost() As String
            Get
                Return ResourceManager.GetString("Field_PLANNERM_TotalCost", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_PLANNERM_TotalCostPeriods() As String
            Get
                Return ResourceManager.GetString("Field_PLANNERM_TotalCostPeriods", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_PLANNERM_TotalCostPerUnit() As String
            Get
                Return ResourceManager.GetString("Field_PLANNERM_TotalCostPerUnit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_PLANNERM_TotalCostPerUnitEstCur() As String
            Get
                Return ResourceManager.GetString("Field_PLANNERM_TotalCostPerUnitEstCur", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_PLANNERW_CostOnly() As String
            Get
                Return ResourceManager.GetString("Field_PLANNERW_CostOnly", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_PLANNERW_CostPerUnit() As String
            Get
                Return ResourceManager.GetString("Field_PLANNERW_CostPerUnit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_PLANNERW_Currency() As String
            Get
                Return ResourceManager.GetString("Field_PLANNERW_Currency", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_PLANNERW_CurrencyRate() As String
            Get
                Return ResourceManager.GetString("Field_PLANNERW_CurrencyRate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_PLANNERW_InputPerUnitPeriods() As String
            Get
                Return ResourceManager.GetString("Field_PLANNERW_InputPerUnitPeriods", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_PLANNERW_InputPerUnitPeriodsMixed() As String
            Get
                Return ResourceManager.GetString("Field_PLANNERW_InputPerUnitPeriodsMixed", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_PLANNERW_NoEscalation() As String
            Get
                Return ResourceManager.GetString("Field_PLANNERW_NoEscalation", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_PLANNERW_RateOrFactorPeriods() As String
            Get
                Return ResourceManager.GetString("Field_PLANNERW_RateOrFactorPeriods", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_PLANNERW_RateOrFactorPeriodsMixed() As String
            Get
                Return ResourceManager.GetString("Field_PLANNERW_RateOrFactorPeriodsMixed", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_PLANNERW_TimePerBasicUnit() As String
            Get
                Return ResourceManager.GetString("Field_PLANNERW_TimePerBasicUnit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_PLANNERW_TimeUnit() As String
            Get
                Return ResourceManager.GetString("Field_PLANNERW_TimeUnit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_PLANNERW_TotalCost() As String
            Get
                Return ResourceManager.GetString("Field_PLANNERW_TotalCost", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_PLANNERW_TotalCostPeriods() As String
            Get
                Return ResourceManager.GetString("Field_PLANNERW_TotalCostPeriods", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_PLANNERW_TotalCostPerUnit() As String
            Get
                Return ResourceManager.GetString("Field_PLANNERW_TotalCostPerUnit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_PLANNERW_TotalCostPerUnitEstCur() As String
            Get
                Return ResourceManager.GetString("Field_PLANNERW_TotalCostPerUnitEstCur", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_PLANNERW_TotalQuantity() As String
            Get
                Return ResourceManager.GetString("Field_PLANNERW_TotalQuantity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_PLANNERW_TotalQuantityPerUnit() As String
            Get
                Return ResourceManager.GetString("Field_PLANNERW_TotalQuantityPerUnit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_PLANNERW_TotalTime() As String
            Get
                Return ResourceManager.GetString("Field_PLANNERW_TotalTime", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_PLANNERW_TotalTimePeriods() As String
            Get
                Return ResourceManager.GetString("Field_PLANNERW_TotalTimePeriods", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_PLANNERW_TotalTimePerUnit() As String
            Get
                Return ResourceManager.GetString("Field_PLANNERW_TotalTimePerUnit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_Qty() As String
            Get
                Return ResourceManager.GetString("Field_Qty", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_Quantity() As String
            Get
                Return ResourceManager.GetString("Field_Quantity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_Quantity_Factor() As String
            Get
                Return ResourceManager.GetString("Field_Quantity_Factor", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_QUANTITY_FOR_EVALUATION_WBS() As String
            Get
                Return ResourceManager.GetString("Field_QUANTITY_FOR_EVALUATION_WBS", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_QuantityForSellingPrice() As String
            Get
                Return ResourceManager.GetString("Field_QuantityForSellingPrice", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_QuantityInBase() As String
            Get
                Return ResourceManager.GetString("Field_QuantityInBase", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_QuantityInBaseOfOptions() As String
            Get
                Return ResourceManager.GetString("Field_QuantityInBaseOfOptions", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_QuantityInMinutes() As String
            Get
                Return ResourceManager.GetString("Field_QuantityInMinutes", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_QuantityInOptions() As String
            Get
                Return ResourceManager.GetString("Field_QuantityInOptions", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_QuantityPerUnit() As String
            Get
                Return ResourceManager.GetString("Field_QuantityPerUnit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_Reference() As String
            Get
                Return ResourceManager.GetString("Field_Reference", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_ReferenceToInternalArticle() As String
            Get
                Return ResourceManager.GetString("Field_ReferenceToInternalArticle", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_SellingPricePerUnit() As String
            Get
                Return ResourceManager.GetString("Field_SellingPricePerUnit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_SetDepth() As String
            Get
                Return ResourceManager.GetString("Field_SetDepth", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_SetImage() As String
            Get
                Return ResourceManager.GetString("Field_SetImage", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_SetStatus() As String
            Get
                Return ResourceManager.GetString("Field_SetStatus", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_SetVisibility() As String
            Get
                Return ResourceManager.GetString("Field_SetVisibility", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_SumForced() As String
            Get
                Return ResourceManager.GetString("Field_SumForced", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_SumGroupQuantities() As String
            Get
                Return ResourceManager.GetString("Field_SumGroupQuantities", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_SumOfReferencesAll() As String
            Get
                Return ResourceManager.GetString("Field_SumOfReferencesAll", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_SumOfReferencesCore() As String
            Get
                Return ResourceManager.GetString("Field_SumOfReferencesCore", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_Supplier() As String
            Get
                Return ResourceManager.GetString("Field_Supplier", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_SYNCHRONIZEWHENUNIQUE() As String
            Get
                Return ResourceManager.GetString("Field_SYNCHRONIZEWHENUNIQUE", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_TakeForcedSellingPrice() As String
            Get
                Return ResourceManager.GetString("Field_TakeForcedSellingPrice", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_TaskInGantt() As String
            Get
                Return ResourceManager.GetString("Field_TaskInGantt", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_TaskInWBS() As String
            Get
                Return ResourceManager.GetString("Field_TaskInWBS", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_THROUGHPUT_PACE() As String
            Get
                Return ResourceManager.GetString("Field_THROUGHPUT_PACE", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_TotalCost() As String
            Get
                Return ResourceManager.GetString("Field_TotalCost", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_Unit() As String
            Get
                Return ResourceManager.GetString("Field_Unit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_UNITS_FOR_THROUGHPUT() As String
            Get
                Return ResourceManager.GetString("Field_UNITS_FOR_THROUGHPUT", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_UserDefinedField() As String
            Get
                Return ResourceManager.GetString("Field_UserDefinedField", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_VARIABLES_FOR_SETS() As String
            Get
                Return ResourceManager.GetString("Field_VARIABLES_FOR_SETS", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_VARIABLES_WORKBOOK() As String
            Get
                Return ResourceManager.GetString("Field_VARIABLES_WORKBOOK", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WBS_ByTotal() As String
            Get
                Return ResourceManager.GetString("Field_WBS_ByTotal", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WBS_Description() As String
            Get
                Return ResourceManager.GetString("Field_WBS_Description", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WBS_Guid() As String
            Get
                Return ResourceManager.GetString("Field_WBS_Guid", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WBS_HexIndex() As String
            Get
                Return ResourceManager.GetString("Field_WBS_HexIndex", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WBS_InternalQuantity() As String
            Get
                Return ResourceManager.GetString("Field_WBS_InternalQuantity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WBS_InternalQuantityOptions() As String
            Get
                Return ResourceManager.GetString("Field_WBS_InternalQuantityOptions", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WBS_InternalQuantityOptionsTotal() As String
            Get
                Return ResourceManager.GetString("Field_WBS_InternalQuantityOptionsTotal", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WBS_InternalQuantityTotal() As String
            Get
                Return ResourceManager.GetString("Field_WBS_InternalQuantityTotal", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WBS_IsAMinute() As String
            Get
                Return ResourceManager.GetString("Field_WBS_IsAMinute", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WBS_IsOption() As String
            Get
                Return ResourceManager.GetString("Field_WBS_IsOption", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WBS_Item() As String
            Get
                Return ResourceManager.GetString("Field_WBS_Item", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WBS_Level() As String
            Get
                Return ResourceManager.GetString("Field_WBS_Level", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WBS_MergingDate() As String
            Get
                Return ResourceManager.GetString("Field_WBS_MergingDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WBS_Owner() As String
            Get
                Return ResourceManager.GetString("Field_WBS_Owner", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WBS_Quantity() As String
            Get
                Return ResourceManager.GetString("Field_WBS_Quantity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WorkbookID() As String
            Get
                Return ResourceManager.GetString("Field_WorkbookID", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WORKFORCE_CalculatedSellingPricePerUnit() As String
            Get
                Return ResourceManager.GetString("Field_WORKFORCE_CalculatedSellingPricePerUnit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WORKFORCE_Coefficient() As String
            Get
                Return ResourceManager.GetString("Field_WORKFORCE_Coefficient", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WORKFORCE_CoefficientPct() As String
            Get
                Return ResourceManager.GetString("Field_WORKFORCE_CoefficientPct", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WORKFORCE_CostPerUnit() As String
            Get
                Return ResourceManager.GetString("Field_WORKFORCE_CostPerUnit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WORKFORCE_Currency() As String
            Get
                Return ResourceManager.GetString("Field_WORKFORCE_Currency", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WORKFORCE_CurrencyOfForcedPrice() As String
            Get
                Return ResourceManager.GetString("Field_WORKFORCE_CurrencyOfForcedPrice", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WORKFORCE_CurrencyRate() As String
            Get
                Return ResourceManager.GetString("Field_WORKFORCE_CurrencyRate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WORKFORCE_CurrencyRateOfForcedPrice() As String
            Get
                Return ResourceManager.GetString("Field_WORKFORCE_CurrencyRateOfForcedPrice", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WORKFORCE_ForcedSellingPricePerUnit() As String
            Get
                Return ResourceManager.GetString("Field_WORKFORCE_ForcedSellingPricePerUnit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WORKFORCE_FullName() As String
            Get
                Return ResourceManager.GetString("Field_WORKFORCE_FullName", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WORKFORCE_GrossTime() As String
            Get
                Return ResourceManager.GetString("Field_WORKFORCE_GrossTime", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WORKFORCE_KindAndName() As String
            Get
                Return ResourceManager.GetString("Field_WORKFORCE_KindAndName", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WORKFORCE_KindID() As String
            Get
                Return ResourceManager.GetString("Field_WORKFORCE_KindID", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WORKFORCE_NameAndKind() As String
            Get
                Return ResourceManager.GetString("Field_WORKFORCE_NameAndKind", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WORKFORCE_RealSellingPricePerUnit() As String
            Get
                Return ResourceManager.GetString("Field_WORKFORCE_RealSellingPricePerUnit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WORKFORCE_RealTimePerUnit() As String
            Get
                Return ResourceManager.GetString("Field_WORKFORCE_RealTimePerUnit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WORKFORCE_SellingCoefficient() As String
            Get
                Return ResourceManager.GetString("Field_WORKFORCE_SellingCoefficient", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WORKFORCE_SellingCoefficientFromOVH() As String
            Get
                Return ResourceManager.GetString("Field_WORKFORCE_SellingCoefficientFromOVH", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WORKFORCE_TakeForcedSellingPrice() As String
            Get
                Return ResourceManager.GetString("Field_WORKFORCE_TakeForcedSellingPrice", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WORKFORCE_TimePerBasicUnit() As String
            Get
                Return ResourceManager.GetString("Field_WORKFORCE_TimePerBasicUnit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WORKFORCE_TimePerUnit() As String
            Get
                Return ResourceManager.GetString("Field_WORKFORCE_TimePerUnit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WORKFORCE_TimeRate() As String
            Get
                Return ResourceManager.GetString("Field_WORKFORCE_TimeRate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WORKFORCE_TimeUnit() As String
            Get
                Return ResourceManager.GetString("Field_WORKFORCE_TimeUnit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WORKFORCE_TotalCost() As String
            Get
                Return ResourceManager.GetString("Field_WORKFORCE_TotalCost", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WORKFORCE_TotalSellingPrice() As String
            Get
                Return ResourceManager.GetString("Field_WORKFORCE_TotalSellingPrice", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Field_WORKFORCE_TotalTime() As String
            Get
                Return ResourceManager.GetString("Field_WORKFORCE_TotalTime", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FieldCannotBeUsedAnyLonger() As String
            Get
                Return ResourceManager.GetString("FieldCannotBeUsedAnyLonger", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FieldDoesNotExist() As String
            Get
                Return ResourceManager.GetString("FieldDoesNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FieldDoesNotExist1() As String
            Get
                Return ResourceManager.GetString("FieldDoesNotExist1", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FieldIsReturnFieldFromOverheadSheet() As String
            Get
                Return ResourceManager.GetString("FieldIsReturnFieldFromOverheadSheet", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FieldIsReturnFieldFromWBS() As String
            Get
                Return ResourceManager.GetString("FieldIsReturnFieldFromWBS", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FieldNotAllowedAsInputField() As String
            Get
                Return ResourceManager.GetString("FieldNotAllowedAsInputField", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FieldNotAllowedAsInputField2() As String
            Get
                Return ResourceManager.GetString("FieldNotAllowedAsInputField2", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FieldNotAllowedForMinutes() As String
            Get
                Return ResourceManager.GetString("FieldNotAllowedForMinutes", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FieldNotAllowedForNomenclatures() As String
            Get
                Return ResourceManager.GetString("FieldNotAllowedForNomenclatures", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FieldNotKnown() As String
            Get
                Return ResourceManager.GetString("FieldNotKnown", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FieldPosition160() As String
            Get
                Return ResourceManager.GetString("FieldPosition160", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FieldPostition15() As String
            Get
                Return ResourceManager.GetString("FieldPostition15", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FieldSpeMustBeOneChar() As String
            Get
                Return ResourceManager.GetString("FieldSpeMustBeOneChar", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FieldUsedInFormulas() As String
            Get
                Return ResourceManager.GetString("FieldUsedInFormulas", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FileAlreadyExists() As String
            Get
                Return ResourceManager.GetString("FileAlreadyExists", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FileAlreadyOpened() As String
            Get
                Return ResourceManager.GetString("FileAlreadyOpened", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FileDoesNotExist() As String
            Get
                Return ResourceManager.GetString("FileDoesNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FileExtensionsMustBeDifferent() As String
            Get
                Return ResourceManager.GetString("FileExtensionsMustBeDifferent", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FileExtensionsShouldBe3() As String
            Get
                Return ResourceManager.GetString("FileExtensionsShouldBe3", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FileGreaterVersion() As String
            Get
                Return ResourceManager.GetString("FileGreaterVersion", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FileGreaterVersionExtended() As String
            Get
                Return ResourceManager.GetString("FileGreaterVersionExtended", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FileIsProtected() As String
            Get
                Return ResourceManager.GetString("FileIsProtected", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FileMustHavea() As String
            Get
                Return ResourceManager.GetString("FileMustHavea", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FilesInvoledAreCorrupted() As String
            Get
                Return ResourceManager.GetString("FilesInvoledAreCorrupted", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Filewasbadlyclosed() As String
            Get
                Return ResourceManager.GetString("Filewasbadlyclosed", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FiltersAll() As String
            Get
                Return ResourceManager.GetString("FiltersAll", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Fixed_Duration() As String
            Get
                Return ResourceManager.GetString("Fixed_Duration", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Fixed_Units() As String
            Get
                Return ResourceManager.GetString("Fixed_Units", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Fixed_Work() As String
            Get
                Return ResourceManager.GetString("Fixed_Work", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FormulaInvalidWill() As String
            Get
                Return ResourceManager.GetString("FormulaInvalidWill", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FormulasForQuantityColumn() As String
            Get
                Return ResourceManager.GetString("FormulasForQuantityColumn", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FormulaWhenGrouped() As String
            Get
                Return ResourceManager.GetString("FormulaWhenGrouped", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Friday() As String
            Get
                Return ResourceManager.GetString("Friday", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property FridayShort() As String
            Get
                Return ResourceManager.GetString("FridayShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Gantt_Multiple() As String
            Get
                Return ResourceManager.GetString("Gantt_Multiple", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property GanttFieldUsedInFormulas() As String
            Get
                Return ResourceManager.GetString("GanttFieldUsedInFormulas", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property General_None() As String
            Get
                Return ResourceManager.GetString("General_None", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property General_SymbolError() As String
            Get
                Return ResourceManager.GetString("General_SymbolError", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property General_SymbolMinus() As String
            Get
                Return ResourceManager.GetString("General_SymbolMinus", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property General_SymbolNA() As String
            Get
                Return ResourceManager.GetString("General_SymbolNA", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property General_SymbolPlus() As String
            Get
                Return ResourceManager.GetString("General_SymbolPlus", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property General_Warning() As String
            Get
                Return ResourceManager.GetString("General_Warning", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property GlbVariIs() As String
            Get
                Return ResourceManager.GetString("GlbVariIs", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property GlvCannotBeCreatedIllegalChars() As String
            Get
                Return ResourceManager.GetString("GlvCannotBeCreatedIllegalChars", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property GroupDbCannotBeUpgraded() As String
            Get
                Return ResourceManager.GetString("GroupDbCannotBeUpgraded", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property HalfDay() As String
            Get
                Return ResourceManager.GetString("HalfDay", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Hammock_Task() As String
            Get
                Return ResourceManager.GetString("Hammock_Task", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property HeaderNotConsistent() As String
            Get
                Return ResourceManager.GetString("HeaderNotConsistent", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property HeadingColumnsMismatch() As String
            Get
                Return ResourceManager.GetString("HeadingColumnsMismatch", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property HideTotalsDisplayAll() As String
            Get
                Return ResourceManager.GetString("HideTotalsDisplayAll", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property HideTotalsXXX() As String
            Get
                Return ResourceManager.GetString("HideTotalsXXX", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property HostingFieldUsedInFormulas() As String
            Get
                Return ResourceManager.GetString("HostingFieldUsedInFormulas", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Hour() As String
            Get
                Return ResourceManager.GetString("Hour", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property HourHundreths() As String
            Get
                Return ResourceManager.GetString("HourHundreths", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IdentifyFieldDoesNotBelongToMinutesTable() As String
            Get
                Return ResourceManager.GetString("IdentifyFieldDoesNotBelongToMinutesTable", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ImportMissingReferencesFromBuffer() As String
            Get
                Return ResourceManager.GetString("ImportMissingReferencesFromBuffer", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InGlobalVariables() As String
            Get
                Return ResourceManager.GetString("InGlobalVariables", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InMinutes() As String
            Get
                Return ResourceManager.GetString("InMinutes", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InOverhead() As String
            Get
                Return ResourceManager.GetString("InOverhead", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InsertionOfThatMemory() As String
            Get
                Return ResourceManager.GetString("InsertionOfThatMemory", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property INTERNALWRONGA() As String
            Get
                Return ResourceManager.GetString("INTERNALWRONGA", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InvalidCharInGlbVarName() As String
            Get
                Return ResourceManager.GetString("InvalidCharInGlbVarName", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InvalidDate() As String
            Get
                Return ResourceManager.GetString("InvalidDate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InvalidePath() As String
            Get
                Return ResourceManager.GetString("InvalidePath", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InvalidFormula() As String
            Get
                Return ResourceManager.GetString("InvalidFormula", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InvalidGanttImage() As String
            Get
                Return ResourceManager.GetString("InvalidGanttImage", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InvalidOrReservedVariableName() As String
            Get
                Return ResourceManager.GetString("InvalidOrReservedVariableName", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InvalidPassword() As String
            Get
                Return ResourceManager.GetString("InvalidPassword", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InvalidPrefix() As String
            Get
                Return ResourceManager.GetString("InvalidPrefix", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InvalidWorkforceUnit() As String
            Get
                Return ResourceManager.GetString("InvalidWorkforceUnit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property InWBS() As String
            Get
                Return ResourceManager.GetString("InWBS", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IsAReservedNAmeAdapt() As String
            Get
                Return ResourceManager.GetString("IsAReservedNAmeAdapt", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IsAReservedNAmeTherefore() As String
            Get
                Return ResourceManager.GetString("IsAReservedNAmeTherefore", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IsNotAValidString() As String
            Get
                Return ResourceManager.GetString("IsNotAValidString", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property IsNotAValidValue() As String
            Get
                Return ResourceManager.GetString("IsNotAValidValue", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ItemDoesNotExist() As String
            Get
                Return ResourceManager.GetString("ItemDoesNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property January() As String
            Get
                Return ResourceManager.GetString("January", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property JanuaryShort() As String
            Get
                Return ResourceManager.GetString("JanuaryShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property July() As String
            Get
                Return ResourceManager.GetString("July", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property JulyShort() As String
            Get
                Return ResourceManager.GetString("JulyShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property June() As String
            Get
                Return ResourceManager.GetString("June", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property JuneShort() As String
            Get
                Return ResourceManager.GetString("JuneShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property LastAppliedScenario() As String
            Get
                Return ResourceManager.GetString("LastAppliedScenario", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property LastErrorEncouWas() As String
            Get
                Return ResourceManager.GetString("LastErrorEncouWas", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property LicenseNotAllowedForDatabaseOfArticles() As String
            Get
                Return ResourceManager.GetString("LicenseNotAllowedForDatabaseOfArticles", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property LicenseNotAllowedForDatabaseOfSets() As String
            Get
                Return ResourceManager.GetString("LicenseNotAllowedForDatabaseOfSets", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property LINAFTAQUATER() As String
            Get
                Return ResourceManager.GetString("LINAFTAQUATER", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property LINAFTHALF() As String
            Get
                Return ResourceManager.GetString("LINAFTHALF", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property LINAFTTHIRD() As String
            Get
                Return ResourceManager.GetString("LINAFTTHIRD", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property LINAFTTHREEQUATER() As String
            Get
                Return ResourceManager.GetString("LINAFTTHREEQUATER", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property LINAFTTWOTHIRDS() As String
            Get
                Return ResourceManager.GetString("LINAFTTWOTHIRDS", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property LINBEFAQUATER() As String
            Get
                Return ResourceManager.GetString("LINBEFAQUATER", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property LINBEFHALF() As String
            Get
                Return ResourceManager.GetString("LINBEFHALF", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property LINBEFTHIRD() As String
            Get
                Return ResourceManager.GetString("LINBEFTHIRD", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property LINBEFTHREEQUATER() As String
            Get
                Return ResourceManager.GetString("LINBEFTHREEQUATER", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property LINBEFTWOTHIRDS() As String
            Get
                Return ResourceManager.GetString("LINBEFTWOTHIRDS", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property LINDECAFTAQUATER() As String
            Get
                Return ResourceManager.GetString("LINDECAFTAQUATER", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property LINDECAFTTHIRD() As String
            Get
                Return ResourceManager.GetString("LINDECAFTTHIRD", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property LINDECAFTTHREEQUATER() As String
            Get
                Return ResourceManager.GetString("LINDECAFTTHREEQUATER", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property LINDECAFTTWOTHIRDS() As String
            Get
                Return ResourceManager.GetString("LINDECAFTTWOTHIRDS", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property LINDECHALF() As String
            Get
                Return ResourceManager.GetString("LINDECHALF", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property LINDECREASING() As String
            Get
                Return ResourceManager.GetString("LINDECREASING", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property LINEAR() As String
            Get
                Return ResourceManager.GetString("LINEAR", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property LININCAFTAQUATER() As String
            Get
                Return ResourceManager.GetString("LININCAFTAQUATER", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property LININCAFTTHIRD() As String
            Get
                Return ResourceManager.GetString("LININCAFTTHIRD", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property LININCAFTTHREEQUATER() As String
            Get
                Return ResourceManager.GetString("LININCAFTTHREEQUATER", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property LININCAFTTWOTHIRDS() As String
            Get
                Return ResourceManager.GetString("LININCAFTTWOTHIRDS", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property LININCHALF() As String
            Get
                Return ResourceManager.GetString("LININCHALF", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property LININCREASING() As String
            Get
                Return ResourceManager.GetString("LININCREASING", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property LinkToGanttRemoved() As String
            Get
                Return ResourceManager.GetString("LinkToGanttRemoved", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ListID15() As String
            Get
                Return ResourceManager.GetString("ListID15", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property LocalThroughputAloneHasNoMeaning() As String
            Get
                Return ResourceManager.GetString("LocalThroughputAloneHasNoMeaning", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MajorErrorDev() As String
            Get
                Return ResourceManager.GetString("MajorErrorDev", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property March() As String
            Get
                Return ResourceManager.GetString("March", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MarchShort() As String
            Get
                Return ResourceManager.GetString("MarchShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MarketCoefficient() As String
            Get
                Return ResourceManager.GetString("MarketCoefficient", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MasterCurrencyMustBe3Letters() As String
            Get
                Return ResourceManager.GetString("MasterCurrencyMustBe3Letters", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MasterCurrencyNotInList() As String
            Get
                Return ResourceManager.GetString("MasterCurrencyNotInList", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MasterCurrencyNotKnown() As String
            Get
                Return ResourceManager.GetString("MasterCurrencyNotKnown", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MATERIAL() As String
            Get
                Return ResourceManager.GetString("MATERIAL", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MaxNumberErrReached() As String
            Get
                Return ResourceManager.GetString("MaxNumberErrReached", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MaxNumberOfGanttTasks() As String
            Get
                Return ResourceManager.GetString("MaxNumberOfGanttTasks", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property May() As String
            Get
                Return ResourceManager.GetString("May", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MayShort() As String
            Get
                Return ResourceManager.GetString("MayShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Minute() As String
            Get
                Return ResourceManager.GetString("Minute", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Minutes_Color_Blue() As String
            Get
                Return ResourceManager.GetString("Minutes_Color_Blue", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Minutes_Color_Green() As String
            Get
                Return ResourceManager.GetString("Minutes_Color_Green", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Minutes_Color_Orange() As String
            Get
                Return ResourceManager.GetString("Minutes_Color_Orange", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Minutes_Color_Pink() As String
            Get
                Return ResourceManager.GetString("Minutes_Color_Pink", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Minutes_Color_Purple() As String
            Get
                Return ResourceManager.GetString("Minutes_Color_Purple", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Minutes_Color_Red() As String
            Get
                Return ResourceManager.GetString("Minutes_Color_Red", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Minutes_Color_Yellow() As String
            Get
                Return ResourceManager.GetString("Minutes_Color_Yellow", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MinutesWorkbookAndUniqueFields() As String
            Get
                Return ResourceManager.GetString("MinutesWorkbookAndUniqueFields", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MinutesWorkbooks() As String
            Get
                Return ResourceManager.GetString("MinutesWorkbooks", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MinuteViewCannotBeCreated() As String
            Get
                Return ResourceManager.GetString("MinuteViewCannotBeCreated", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MismatchNumberOfRows() As String
            Get
                Return ResourceManager.GetString("MismatchNumberOfRows", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MissingColumn() As String
            Get
                Return ResourceManager.GetString("MissingColumn", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MissingColumnFormulaForQuantity() As String
            Get
                Return ResourceManager.GetString("MissingColumnFormulaForQuantity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MissingColumnFormulaForQuantity2() As String
            Get
                Return ResourceManager.GetString("MissingColumnFormulaForQuantity2", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MissingColumnVariablesForSets() As String
            Get
                Return ResourceManager.GetString("MissingColumnVariablesForSets", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MissingField() As String
            Get
                Return ResourceManager.GetString("MissingField", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MissingFieldForCurve() As String
            Get
                Return ResourceManager.GetString("MissingFieldForCurve", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MissingFieldForCurveInWBSData() As String
            Get
                Return ResourceManager.GetString("MissingFieldForCurveInWBSData", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MissingFilteringField() As String
            Get
                Return ResourceManager.GetString("MissingFilteringField", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MissingLastColumn6() As String
            Get
                Return ResourceManager.GetString("MissingLastColumn6", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MissingReferencesInDbOfEstimate() As String
            Get
                Return ResourceManager.GetString("MissingReferencesInDbOfEstimate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MissingSheet() As String
            Get
                Return ResourceManager.GetString("MissingSheet", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MissingTotalOptional() As String
            Get
                Return ResourceManager.GetString("MissingTotalOptional", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MoMatchingRecInSupplierTable() As String
            Get
                Return ResourceManager.GetString("MoMatchingRecInSupplierTable", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Monday() As String
            Get
                Return ResourceManager.GetString("Monday", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MondayShort() As String
            Get
                Return ResourceManager.GetString("MondayShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Month() As String
            Get
                Return ResourceManager.GetString("Month", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MonthMustSplitInDays() As String
            Get
                Return ResourceManager.GetString("MonthMustSplitInDays", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MuseWhat04() As String
            Get
                Return ResourceManager.GetString("MuseWhat04", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MustProvideAFieldName() As String
            Get
                Return ResourceManager.GetString("MustProvideAFieldName", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MustProvideARefProp() As String
            Get
                Return ResourceManager.GetString("MustProvideARefProp", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MustProvideATimeKind() As String
            Get
                Return ResourceManager.GetString("MustProvideATimeKind", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MustProvideAtLeastOnIField() As String
            Get
                Return ResourceManager.GetString("MustProvideAtLeastOnIField", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MustProvideAValue() As String
            Get
                Return ResourceManager.GetString("MustProvideAValue", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MustProvideInternalFieldName() As String
            Get
                Return ResourceManager.GetString("MustProvideInternalFieldName", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MustProvideMaterIfRoot() As String
            Get
                Return ResourceManager.GetString("MustProvideMaterIfRoot", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MustProvideMatKindID() As String
            Get
                Return ResourceManager.GetString("MustProvideMatKindID", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MustProvideOneField() As String
            Get
                Return ResourceManager.GetString("MustProvideOneField", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MustProvideSupplierRef() As String
            Get
                Return ResourceManager.GetString("MustProvideSupplierRef", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MustProvideValidFile() As String
            Get
                Return ResourceManager.GetString("MustProvideValidFile", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MustProvideWorkforceID() As String
            Get
                Return ResourceManager.GetString("MustProvideWorkforceID", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MustProvTreeItem() As String
            Get
                Return ResourceManager.GetString("MustProvTreeItem", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MustRange0_055() As String
            Get
                Return ResourceManager.GetString("MustRange0_055", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MustRange0100() As String
            Get
                Return ResourceManager.GetString("MustRange0100", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property MustRange01011900() As String
            Get
                Return ResourceManager.GetString("MustRange01011900", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property NameWillBeAdaptedTo() As String
            Get
                Return ResourceManager.GetString("NameWillBeAdaptedTo", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property NeedsNumericValuesForAllRows() As String
            Get
                Return ResourceManager.GetString("NeedsNumericValuesForAllRows", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property NestedBiginNotAllowed() As String
            Get
                Return ResourceManager.GetString("NestedBiginNotAllowed", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property NestedTransactions() As String
            Get
                Return ResourceManager.GetString("NestedTransactions", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property NoArticleWithSpecifiedID() As String
            Get
                Return ResourceManager.GetString("NoArticleWithSpecifiedID", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property NoArtWithSpecExistInDB() As String
            Get
                Return ResourceManager.GetString("NoArtWithSpecExistInDB", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property NoArtWithSpecRefExistInDB() As String
            Get
                Return ResourceManager.GetString("NoArtWithSpecRefExistInDB", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property NOAVAILAIBLEYET() As String
            Get
                Return ResourceManager.GetString("NOAVAILAIBLEYET", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property NoCurrencyDefined() As String
            Get
                Return ResourceManager.GetString("NoCurrencyDefined", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property NoCurrentRow() As String
            Get
                Return ResourceManager.GetString("NoCurrentRow", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property NoDataInBuffer() As String
            Get
                Return ResourceManager.GetString("NoDataInBuffer", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property NoDataInMemory() As String
            Get
                Return ResourceManager.GetString("NoDataInMemory", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property NoDataInSpecWord() As String
            Get
                Return ResourceManager.GetString("NoDataInSpecWord", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property NoEscalationWarning() As String
            Get
                Return ResourceManager.GetString("NoEscalationWarning", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property NoManufacturerCodeFoundInDB() As String
            Get
                Return ResourceManager.GetString("NoManufacturerCodeFoundInDB", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Nomen_Filter1_AllRows() As String
            Get
                Return ResourceManager.GetString("Nomen_Filter1_AllRows", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Nomen_Filter1_AllRowsWithQuantity() As String
            Get
                Return ResourceManager.GetString("Nomen_Filter1_AllRowsWithQuantity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Nomen_Filter1_AllRowsWithValues() As String
            Get
                Return ResourceManager.GetString("Nomen_Filter1_AllRowsWithValues", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Nomen_Filter1_AllRowsWithValuesAndQuantities() As String
            Get
                Return ResourceManager.GetString("Nomen_Filter1_AllRowsWithValuesAndQuantities", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Nomen_Filter1_ArticlesFromDatabases() As String
            Get
                Return ResourceManager.GetString("Nomen_Filter1_ArticlesFromDatabases", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Nomen_Filter1_ArticlesFromDatabasesWithQuantity() As String
            Get
                Return ResourceManager.GetString("Nomen_Filter1_ArticlesFromDatabasesWithQuantity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Nomen_Filter1_ArticlesWithCost() As String
            Get
                Return ResourceManager.GetString("Nomen_Filter1_ArticlesWithCost", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Nomen_Filter1_ArticlesWithCostAndQuantity() As String
            Get
                Return ResourceManager.GetString("Nomen_Filter1_ArticlesWithCostAndQuantity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Nomen_GrandTotalRow() As String
            Get
                Return ResourceManager.GetString("Nomen_GrandTotalRow", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Nomen_Mode_GroupedRows() As String
            Get
                Return ResourceManager.GetString("Nomen_Mode_GroupedRows", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Nomen_Mode_TotalsOnly() As String
            Get
                Return ResourceManager.GetString("Nomen_Mode_TotalsOnly", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Nomen_Mode_UngroupedRows() As String
            Get
                Return ResourceManager.GetString("Nomen_Mode_UngroupedRows", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Nomen_TotalRow() As String
            Get
                Return ResourceManager.GetString("Nomen_TotalRow", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property NoRebateCodeFoundOnTheArt() As String
            Get
                Return ResourceManager.GetString("NoRebateCodeFoundOnTheArt", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property NoRecFoundwSR() As String
            Get
                Return ResourceManager.GetString("NoRecFoundwSR", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property NoRecordInDBtoSave() As String
            Get
                Return ResourceManager.GetString("NoRecordInDBtoSave", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property NoSppForReferenceProvided() As String
            Get
                Return ResourceManager.GetString("NoSppForReferenceProvided", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property NotAllowedToUpdateField() As String
            Get
                Return ResourceManager.GetString("NotAllowedToUpdateField", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property NoTargetRowFoundForCompensation() As String
            Get
                Return ResourceManager.GetString("NoTargetRowFoundForCompensation", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property NoTaskToDelete() As String
            Get
                Return ResourceManager.GetString("NoTaskToDelete", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property NotCompatibleColumns() As String
            Get
                Return ResourceManager.GetString("NotCompatibleColumns", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property NotCompatibleWithDatabaseOfEstimate() As String
            Get
                Return ResourceManager.GetString("NotCompatibleWithDatabaseOfEstimate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property NotCompatibleWithLinkedTasks() As String
            Get
                Return ResourceManager.GetString("NotCompatibleWithLinkedTasks", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property NothingStoredForThisSet() As String
            Get
                Return ResourceManager.GetString("NothingStoredForThisSet", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property NotPossibleToWriteTextValue() As String
            Get
                Return ResourceManager.GetString("NotPossibleToWriteTextValue", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property NotRightEdition() As String
            Get
                Return ResourceManager.GetString("NotRightEdition", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property November() As String
            Get
                Return ResourceManager.GetString("November", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property NovemberShort() As String
            Get
                Return ResourceManager.GetString("NovemberShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property NoZeroRow() As String
            Get
                Return ResourceManager.GetString("NoZeroRow", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property NumberOfBreakdownFieldsTooHigh() As String
            Get
                Return ResourceManager.GetString("NumberOfBreakdownFieldsTooHigh", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property NumberOfColumnsInWBS() As String
            Get
                Return ResourceManager.GetString("NumberOfColumnsInWBS", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property NumberOfRows01000() As String
            Get
                Return ResourceManager.GetString("NumberOfRows01000", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property NumberRowsGreater0() As String
            Get
                Return ResourceManager.GetString("NumberRowsGreater0", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property NumericRange160() As String
            Get
                Return ResourceManager.GetString("NumericRange160", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property October() As String
            Get
                Return ResourceManager.GetString("October", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property OctoberShort() As String
            Get
                Return ResourceManager.GetString("OctoberShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property OldRatesKept() As String
            Get
                Return ResourceManager.GetString("OldRatesKept", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property OldVersionCannotBeUpgraded() As String
            Get
                Return ResourceManager.GetString("OldVersionCannotBeUpgraded", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Only1SheetAllowed() As String
            Get
                Return ResourceManager.GetString("Only1SheetAllowed", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property OnlyOneTaskIsAllowed() As String
            Get
                Return ResourceManager.GetString("OnlyOneTaskIsAllowed", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property OpenReadOnly() As String
            Get
                Return ResourceManager.GetString("OpenReadOnly", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property OpenReadOnly1() As String
            Get
                Return ResourceManager.GetString("OpenReadOnly1", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property OpenReadOnly2() As String
            Get
                Return ResourceManager.GetString("OpenReadOnly2", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property OpenReadOnly3() As String
            Get
                Return ResourceManager.GetString("OpenReadOnly3", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property OptionalQuestion() As String
            Get
                Return ResourceManager.GetString("OptionalQuestion", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Ora() As String
            Get
                Return ResourceManager.GetString("Ora", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property OrientationLandscape() As String
            Get
                Return ResourceManager.GetString("OrientationLandscape", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property OrientationPortrait() As String
            Get
                Return ResourceManager.GetString("OrientationPortrait", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Other() As String
            Get
                Return ResourceManager.GetString("Other", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Overhead_Order() As String
            Get
                Return ResourceManager.GetString("Overhead_Order", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Overhead_RowType_0() As String
            Get
                Return ResourceManager.GetString("Overhead_RowType_0", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Overhead_RowType_1() As String
            Get
                Return ResourceManager.GetString("Overhead_RowType_1", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Overhead_RowType_2() As String
            Get
                Return ResourceManager.GetString("Overhead_RowType_2", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property OverheadFileDoesNotExist() As String
            Get
                Return ResourceManager.GetString("OverheadFileDoesNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property OverheadFileHasSize0() As String
            Get
                Return ResourceManager.GetString("OverheadFileHasSize0", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property OverheadHasErrors() As String
            Get
                Return ResourceManager.GetString("OverheadHasErrors", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property OverheadIsDamaged() As String
            Get
                Return ResourceManager.GetString("OverheadIsDamaged", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property OverheadSheet() As String
            Get
                Return ResourceManager.GetString("OverheadSheet", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property PagesInOverhead() As String
            Get
                Return ResourceManager.GetString("PagesInOverhead", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property PageXOfN() As String
            Get
                Return ResourceManager.GetString("PageXOfN", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property PARABOLIC() As String
            Get
                Return ResourceManager.GetString("PARABOLIC", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Password() As String
            Get
                Return ResourceManager.GetString("Password", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Password2() As String
            Get
                Return ResourceManager.GetString("Password2", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property PasswordIsNotCorrect() As String
            Get
                Return ResourceManager.GetString("PasswordIsNotCorrect", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property PathNumberRange() As String
            Get
                Return ResourceManager.GetString("PathNumberRange", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property PeriodDays() As String
            Get
                Return ResourceManager.GetString("PeriodDays", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property PeriodDecades() As String
            Get
                Return ResourceManager.GetString("PeriodDecades", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property PeriodMonths() As String
            Get
                Return ResourceManager.GetString("PeriodMonths", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property PeriodQuaters() As String
            Get
                Return ResourceManager.GetString("PeriodQuaters", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property PeriodWeeks() As String
            Get
                Return ResourceManager.GetString("PeriodWeeks", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property PeriodYears() As String
            Get
                Return ResourceManager.GetString("PeriodYears", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property PleaeCheckFormulas() As String
            Get
                Return ResourceManager.GetString("PleaeCheckFormulas", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property PleaseReduceNumberOfCells() As String
            Get
                Return ResourceManager.GetString("PleaseReduceNumberOfCells", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public ReadOnly Property PoweredByQDV() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PoweredByQDV", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Public ReadOnly Property PreventFromConnecting() As String
            Get
                Return ResourceManager.GetString("PreventFromConnecting", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ProblemDecryptingdatabase() As String
            Get
                Return ResourceManager.GetString("ProblemDecryptingdatabase", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property QDVVersion7() As String
            Get
                Return ResourceManager.GetString("QDVVersion7", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property QUADRATIC() As String
            Get
                Return ResourceManager.GetString("QUADRATIC", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Quadrimester() As String
            Get
                Return ResourceManager.GetString("Quadrimester", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property QuantitiesOfBranchesSetTo1() As String
            Get
                Return ResourceManager.GetString("QuantitiesOfBranchesSetTo1", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property QuantitiesOfTasksSetTo1() As String
            Get
                Return ResourceManager.GetString("QuantitiesOfTasksSetTo1", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Quantity() As String
            Get
                Return ResourceManager.GetString("Quantity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Quarter() As String
            Get
                Return ResourceManager.GetString("Quarter", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Quater() As String
            Get
                Return ResourceManager.GetString("Quater", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property QuaterMustSplitInMonth() As String
            Get
                Return ResourceManager.GetString("QuaterMustSplitInMonth", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Question() As String
            Get
                Return ResourceManager.GetString("Question", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RepartitionCurvesInOverheadSheet() As String
            Get
                Return ResourceManager.GetString("RepartitionCurvesInOverheadSheet", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ReportsOnlyInconsistency() As String
            Get
                Return ResourceManager.GetString("ReportsOnlyInconsistency", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RequiresWBSDataAndPlannerData() As String
            Get
                Return ResourceManager.GetString("RequiresWBSDataAndPlannerData", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ResNameField() As String
            Get
                Return ResourceManager.GetString("ResNameField", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ResourceNameDoesNotExist() As String
            Get
                Return ResourceManager.GetString("ResourceNameDoesNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ResourceNFieldMissing() As String
            Get
                Return ResourceManager.GetString("ResourceNFieldMissing", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ResultingCoefficient() As String
            Get
                Return ResourceManager.GetString("ResultingCoefficient", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ReturnFieldNotAllowed() As String
            Get
                Return ResourceManager.GetString("ReturnFieldNotAllowed", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RondingsDetatil17() As String
            Get
                Return ResourceManager.GetString("RondingsDetatil17", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Roundings17() As String
            Get
                Return ResourceManager.GetString("Roundings17", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Roundings64() As String
            Get
                Return ResourceManager.GetString("Roundings64", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RowDoesNotExist() As String
            Get
                Return ResourceManager.GetString("RowDoesNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RowDoesntMatchInGantt() As String
            Get
                Return ResourceManager.GetString("RowDoesntMatchInGantt", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RowsMustRange19999() As String
            Get
                Return ResourceManager.GetString("RowsMustRange19999", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property RowToInsAftDoes() As String
            Get
                Return ResourceManager.GetString("RowToInsAftDoes", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SartingLowerThanEnding() As String
            Get
                Return ResourceManager.GetString("SartingLowerThanEnding", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Saturday() As String
            Get
                Return ResourceManager.GetString("Saturday", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SaturdayShort() As String
            Get
                Return ResourceManager.GetString("SaturdayShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Saved() As String
            Get
                Return ResourceManager.GetString("Saved", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SavedAndClosed() As String
            Get
                Return ResourceManager.GetString("SavedAndClosed", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Second() As String
            Get
                Return ResourceManager.GetString("Second", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SelectedPaperSize() As String
            Get
                Return ResourceManager.GetString("SelectedPaperSize", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SellingPriceAfterCoefficients() As String
            Get
                Return ResourceManager.GetString("SellingPriceAfterCoefficients", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Semester() As String
            Get
                Return ResourceManager.GetString("Semester", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property September() As String
            Get
                Return ResourceManager.GetString("September", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SeptemberShort() As String
            Get
                Return ResourceManager.GetString("SeptemberShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SetContainsDisplayText() As String
            Get
                Return ResourceManager.GetString("SetContainsDisplayText", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SetStructureWrouldObliterate() As String
            Get
                Return ResourceManager.GetString("SetStructureWrouldObliterate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SetWithFieldsAlreadyExists() As String
            Get
                Return ResourceManager.GetString("SetWithFieldsAlreadyExists", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SetWithRefAlreadyExists() As String
            Get
                Return ResourceManager.GetString("SetWithRefAlreadyExists", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SheetDoesntHaveSameColumns() As String
            Get
                Return ResourceManager.GetString("SheetDoesntHaveSameColumns", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShouldBe3Char() As String
            Get
                Return ResourceManager.GetString("ShouldBe3Char", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShouldNotExceed100() As String
            Get
                Return ResourceManager.GetString("ShouldNotExceed100", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShouldNotExceed150() As String
            Get
                Return ResourceManager.GetString("ShouldNotExceed150", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShouldNotExceed15Chars() As String
            Get
                Return ResourceManager.GetString("ShouldNotExceed15Chars", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShouldNotExceed255() As String
            Get
                Return ResourceManager.GetString("ShouldNotExceed255", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShouldNotExceed4000() As String
            Get
                Return ResourceManager.GetString("ShouldNotExceed4000", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShouldNotExceed50() As String
            Get
                Return ResourceManager.GetString("ShouldNotExceed50", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShouldNotExceeed1000() As String
            Get
                Return ResourceManager.GetString("ShouldNotExceeed1000", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShouldRange010() As String
            Get
                Return ResourceManager.GetString("ShouldRange010", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShouldRange0127() As String
            Get
                Return ResourceManager.GetString("ShouldRange0127", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShouldRange04() As String
            Get
                Return ResourceManager.GetString("ShouldRange04", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ShouldRange09() As String
            Get
                Return ResourceManager.GetString("ShouldRange09", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SizeOfOverheadTooSmall() As String
            Get
                Return ResourceManager.GetString("SizeOfOverheadTooSmall", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SomeRowsWereUpdated() As String
            Get
                Return ResourceManager.GetString("SomeRowsWereUpdated", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public ReadOnly Property Splash_Screen_Blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Splash_Screen_Blue", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public ReadOnly Property Splash_Screen_Green() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Splash_Screen_Green", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public ReadOnly Property Splash_Screen_Orange() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Splash_Screen_Orange", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public ReadOnly Property Splash_Screen_Purple() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Splash_Screen_Purple", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Public ReadOnly Property Splash_Screen_Title_Browser() As String
            Get
                Return ResourceManager.GetString("Splash_Screen_Title_Browser", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Splash_Screen_Title_Converter() As String
            Get
                Return ResourceManager.GetString("Splash_Screen_Title_Converter", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Splash_Screen_Title_Main() As String
            Get
                Return ResourceManager.GetString("Splash_Screen_Title_Main", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Splash_Screen_Title_ManagementTools() As String
            Get
                Return ResourceManager.GetString("Splash_Screen_Title_ManagementTools", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property StartingRowMustRange09998() As String
            Get
                Return ResourceManager.GetString("StartingRowMustRange09998", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property StartingRowMustRange19999() As String
            Get
                Return ResourceManager.GetString("StartingRowMustRange19999", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Static_Task() As String
            Get
                Return ResourceManager.GetString("Static_Task", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property STATUS_UpgradeDatabase() As String
            Get
                Return ResourceManager.GetString("STATUS_UpgradeDatabase", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Stopping() As String
            Get
                Return ResourceManager.GetString("Stopping", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property StoredInputFieldsNotCompatible() As String
            Get
                Return ResourceManager.GetString("StoredInputFieldsNotCompatible", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property String1() As String
            Get
                Return ResourceManager.GetString("String1", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Summary() As String
            Get
                Return ResourceManager.GetString("Summary", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Sunday() As String
            Get
                Return ResourceManager.GetString("Sunday", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property SundayShort() As String
            Get
                Return ResourceManager.GetString("SundayShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TakeQuestion() As String
            Get
                Return ResourceManager.GetString("TakeQuestion", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TaskIndexDoesNotEx() As String
            Get
                Return ResourceManager.GetString("TaskIndexDoesNotEx", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TaskIndexDoesntmatch() As String
            Get
                Return ResourceManager.GetString("TaskIndexDoesntmatch", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TaskIndexMatchesABranch() As String
            Get
                Return ResourceManager.GetString("TaskIndexMatchesABranch", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TaskInGanttMissing() As String
            Get
                Return ResourceManager.GetString("TaskInGanttMissing", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TaskNotDefined() As String
            Get
                Return ResourceManager.GetString("TaskNotDefined", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TaskNotUnique() As String
            Get
                Return ResourceManager.GetString("TaskNotUnique", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TaskOrKeyInGanttDoesNotExist() As String
            Get
                Return ResourceManager.GetString("TaskOrKeyInGanttDoesNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TextUserFieldsRange15() As String
            Get
                Return ResourceManager.GetString("TextUserFieldsRange15", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TheFieldIsNotDependingOnQuantity() As String
            Get
                Return ResourceManager.GetString("TheFieldIsNotDependingOnQuantity", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TheLayoutIsWrong() As String
            Get
                Return ResourceManager.GetString("TheLayoutIsWrong", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TheNewIDAlreadyExists() As String
            Get
                Return ResourceManager.GetString("TheNewIDAlreadyExists", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TheRowsTaskIndexDoesNotExist() As String
            Get
                Return ResourceManager.GetString("TheRowsTaskIndexDoesNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TheSavedEstimateIsCorrupted() As String
            Get
                Return ResourceManager.GetString("TheSavedEstimateIsCorrupted", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TheSheetNAme() As String
            Get
                Return ResourceManager.GetString("TheSheetNAme", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Thursday() As String
            Get
                Return ResourceManager.GetString("Thursday", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ThursdayShort() As String
            Get
                Return ResourceManager.GetString("ThursdayShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Time() As String
            Get
                Return ResourceManager.GetString("Time", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Timeframe() As String
            Get
                Return ResourceManager.GetString("Timeframe", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TimeframeFollowsHostingOrientedPlanner() As String
            Get
                Return ResourceManager.GetString("TimeframeFollowsHostingOrientedPlanner", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TimeframeFollowsWBSOrientedPlanner() As String
            Get
                Return ResourceManager.GetString("TimeframeFollowsWBSOrientedPlanner", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TimeUnitsNotCompatible() As String
            Get
                Return ResourceManager.GetString("TimeUnitsNotCompatible", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ToManyJoins() As String
            Get
                Return ResourceManager.GetString("ToManyJoins", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TooDeeepNesting() As String
            Get
                Return ResourceManager.GetString("TooDeeepNesting", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TooDeep() As String
            Get
                Return ResourceManager.GetString("TooDeep", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TooManyFilesInCache() As String
            Get
                Return ResourceManager.GetString("TooManyFilesInCache", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TooManyFilesInCacheTitle() As String
            Get
                Return ResourceManager.GetString("TooManyFilesInCacheTitle", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TooManyRows() As String
            Get
                Return ResourceManager.GetString("TooManyRows", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TooManyRowsForExcel() As String
            Get
                Return ResourceManager.GetString("TooManyRowsForExcel", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Tuesday() As String
            Get
                Return ResourceManager.GetString("Tuesday", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property TuesdayShort() As String
            Get
                Return ResourceManager.GetString("TuesdayShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property UnableToWrite() As String
            Get
                Return ResourceManager.GetString("UnableToWrite", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property UnzipNotPossible() As String
            Get
                Return ResourceManager.GetString("UnzipNotPossible", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property UpdateFieldDoesNotExist() As String
            Get
                Return ResourceManager.GetString("UpdateFieldDoesNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property UpdatingRows() As String
            Get
                Return ResourceManager.GetString("UpdatingRows", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property UPGRADE_Warning() As String
            Get
                Return ResourceManager.GetString("UPGRADE_Warning", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property UPGRADE_Warning_ReadOnlyDatabase() As String
            Get
                Return ResourceManager.GetString("UPGRADE_Warning_ReadOnlyDatabase", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property UPGRADE_Warning_Title() As String
            Get
                Return ResourceManager.GetString("UPGRADE_Warning_Title", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property UserSheetWithReservedName() As String
            Get
                Return ResourceManager.GetString("UserSheetWithReservedName", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property UsingDayMainPeriod() As String
            Get
                Return ResourceManager.GetString("UsingDayMainPeriod", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property VariableNoesNotExist() As String
            Get
                Return ResourceManager.GetString("VariableNoesNotExist", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Version32bits() As String
            Get
                Return ResourceManager.GetString("Version32bits", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Version64bits() As String
            Get
                Return ResourceManager.GetString("Version64bits", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WaitingMessage1() As String
            Get
                Return ResourceManager.GetString("WaitingMessage1", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WaitingMessage10() As String
            Get
                Return ResourceManager.GetString("WaitingMessage10", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WaitingMessage11() As String
            Get
                Return ResourceManager.GetString("WaitingMessage11", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WaitingMessage12() As String
            Get
                Return ResourceManager.GetString("WaitingMessage12", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WaitingMessage13() As String
            Get
                Return ResourceManager.GetString("WaitingMessage13", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WaitingMessage14() As String
            Get
                Return ResourceManager.GetString("WaitingMessage14", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WaitingMessage15() As String
            Get
                Return ResourceManager.GetString("WaitingMessage15", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WaitingMessage16() As String
            Get
                Return ResourceManager.GetString("WaitingMessage16", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WaitingMessage17() As String
            Get
                Return ResourceManager.GetString("WaitingMessage17", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WaitingMessage18() As String
            Get
                Return ResourceManager.GetString("WaitingMessage18", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WaitingMessage19() As String
            Get
                Return ResourceManager.GetString("WaitingMessage19", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WaitingMessage2() As String
            Get
                Return ResourceManager.GetString("WaitingMessage2", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WaitingMessage20() As String
            Get
                Return ResourceManager.GetString("WaitingMessage20", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WaitingMessage21() As String
            Get
                Return ResourceManager.GetString("WaitingMessage21", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WaitingMessage22() As String
            Get
                Return ResourceManager.GetString("WaitingMessage22", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WaitingMessage23() As String
            Get
                Return ResourceManager.GetString("WaitingMessage23", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WaitingMessage24() As String
            Get
                Return ResourceManager.GetString("WaitingMessage24", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WaitingMessage25() As String
            Get
                Return ResourceManager.GetString("WaitingMessage25", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WaitingMessage26() As String
            Get
                Return ResourceManager.GetString("WaitingMessage26", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WaitingMessage27() As String
            Get
                Return ResourceManager.GetString("WaitingMessage27", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WaitingMessage3() As String
            Get
                Return ResourceManager.GetString("WaitingMessage3", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WaitingMessage4() As String
            Get
                Return ResourceManager.GetString("WaitingMessage4", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WaitingMessage5() As String
            Get
                Return ResourceManager.GetString("WaitingMessage5", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WaitingMessage6() As String
            Get
                Return ResourceManager.GetString("WaitingMessage6", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WaitingMessage7() As String
            Get
                Return ResourceManager.GetString("WaitingMessage7", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WaitingMessage8() As String
            Get
                Return ResourceManager.GetString("WaitingMessage8", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WaitingMessage9() As String
            Get
                Return ResourceManager.GetString("WaitingMessage9", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WarningX() As String
            Get
                Return ResourceManager.GetString("WarningX", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WbsField_ExpressedInCurrency() As String
            Get
                Return ResourceManager.GetString("WbsField_ExpressedInCurrency", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WbsField_Grouped() As String
            Get
                Return ResourceManager.GetString("WbsField_Grouped", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WbsField_Overhead_For() As String
            Get
                Return ResourceManager.GetString("WbsField_Overhead_For", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WBSFieldUsedInFormulas() As String
            Get
                Return ResourceManager.GetString("WBSFieldUsedInFormulas", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WBSFieldUsedInFormulas2() As String
            Get
                Return ResourceManager.GetString("WBSFieldUsedInFormulas2", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WbsFieldWasUpgradedIncorrectlyCase2() As String
            Get
                Return ResourceManager.GetString("WbsFieldWasUpgradedIncorrectlyCase2", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WBSVariables() As String
            Get
                Return ResourceManager.GetString("WBSVariables", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Wednesday() As String
            Get
                Return ResourceManager.GetString("Wednesday", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WednesdayShort() As String
            Get
                Return ResourceManager.GetString("WednesdayShort", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Week() As String
            Get
                Return ResourceManager.GetString("Week", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WeekMustSplitInDays() As String
            Get
                Return ResourceManager.GetString("WeekMustSplitInDays", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WordNo() As String
            Get
                Return ResourceManager.GetString("WordNo", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WordTake() As String
            Get
                Return ResourceManager.GetString("WordTake", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WorkbookIDUsedMoreThanOnce() As String
            Get
                Return ResourceManager.GetString("WorkbookIDUsedMoreThanOnce", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WORKFORCE() As String
            Get
                Return ResourceManager.GetString("WORKFORCE", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WorkforceAndMatRange099() As String
            Get
                Return ResourceManager.GetString("WorkforceAndMatRange099", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WorkforceUnitPerHourIsOutof() As String
            Get
                Return ResourceManager.GetString("WorkforceUnitPerHourIsOutof", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WouldExceedDepthLimit() As String
            Get
                Return ResourceManager.GetString("WouldExceedDepthLimit", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WouldResultInMorethan9999rows() As String
            Get
                Return ResourceManager.GetString("WouldResultInMorethan9999rows", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WrongHeader() As String
            Get
                Return ResourceManager.GetString("WrongHeader", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WrongMonthValue() As String
            Get
                Return ResourceManager.GetString("WrongMonthValue", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WrongRemoveBookmarkPatternSets() As String
            Get
                Return ResourceManager.GetString("WrongRemoveBookmarkPatternSets", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WrongValueAllocate() As String
            Get
                Return ResourceManager.GetString("WrongValueAllocate", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WrongWeekValue() As String
            Get
                Return ResourceManager.GetString("WrongWeekValue", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WrongWorkbokAreasPatternSets() As String
            Get
                Return ResourceManager.GetString("WrongWorkbokAreasPatternSets", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property Year() As String
            Get
                Return ResourceManager.GetString("Year", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property YearMustSplitInQuatOrMonth() As String
            Get
                Return ResourceManager.GetString("YearMustSplitInQuatOrMonth", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property YoumightChangeIt() As String
            Get
                Return ResourceManager.GetString("YoumightChangeIt", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property YourEstimateCannotBeRenamed() As String
            Get
                Return ResourceManager.GetString("YourEstimateCannotBeRenamed", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property ZipNotPossible() As String
            Get
                Return ResourceManager.GetString("ZipNotPossible", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
