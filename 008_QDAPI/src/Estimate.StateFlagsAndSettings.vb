' Exposes the estimate's persisted state flags and settings as properties. Many setters store the
' new value through SetInformation or WriteGlobalVariable, setting AllowWritingPrivateVariables to
' True before the call and back afterwards. LoadEstimateSettings reads those stored values back
' when a file opens, rewrites the one-shot recalc flags in storage and builds the option objects.
' It then checks the file version and edition against the API and licence, upgrading or
' downgrading and saving when needed. Initialize next loads the planner, the overhead sheets and
' the calculation structures, each guarded by its own initialized flag. GetReader, GetCount and
' RollbackTransaction run SQL and undo work on the estimate connection.
Imports QDAPI.Common
Imports SpreadsheetGear.Drawing.Printing
Imports System.Runtime.InteropServices
Imports SpreadsheetGear
Imports SpreadsheetGear.Shapes
Imports SpreadsheetGear.Windows.Forms
Imports System.ComponentModel
Imports System.Globalization
Imports System.Threading
Imports GemBox.Document
Imports LorsaTro.Common
Imports SpreadsheetGear.Advanced.Cells
Imports System.Transactions
Imports Stimulsoft.Report.Dictionary
Imports Stimulsoft.Report
Imports QDAPI.CalcEngine
Imports LorsaTro.Data
Imports System.Data.SQLite
Imports Qdv.UserApi
Imports Qdv.CommonApi
Imports LorsaTro.Common.Compression
Imports System.IO
Imports LorsaTro.Data.Tabes
Imports LorsaTro.Common.CalendarIterator
Imports KS.Gantt.Modele.Struct
Imports KS.Gantt.Controles

Namespace QDAPI
    Partial Public Class Estimate
        Implements IDisposable

        ''' <summary>
        ''' Zero-based index into NumberingNewRule1, while the stored keys are one-based: index 0 is
        ''' "NumberingNewRule1" and index 6 is "NumberingNewRule7", matching the seven keys
        ''' LoadEstimateSettings reads.
        ''' </summary>
        Default Public Property NumberingNewRule(ByVal i) As String
            Get
                Return NumberingNewRule1(i)
            End Get
            Set(value As String)
                ' Only a changed value is stored, so assigning the current text leaves storage
                ' untouched.
                If value <> NumberingNewRule1(i) Then
                    AllowWritingPrivateVariables = True
                    NumberingNewRule1(i) = value
                    ' The + operator binds tighter than &, so the key suffix is i + 1: with i = 2
                    ' the key becomes "NumberingNewRule3".
                    SetInformation("NumberingNewRule" & i + 1, 0, value, False, True)
                    AllowWritingPrivateVariables = False
                End If
            End Set
        End Property

        Public ReadOnly Property MaxDepth As Integer
            Get
                Return _MaxDepth
            End Get
        End Property

        ''' <summary>
        ''' The first read, while the cached table is Nothing, runs GlobalVarsChanged before
        ''' returning _GlobalVars.
        ''' </summary>
        Public ReadOnly Property GlobalVars As DataTable
            Get
                If _GlobalVars Is Nothing Then
                    GlobalVarsChanged()
                End If
                Return _GlobalVars
            End Get
        End Property


        ''' <summary>
        ''' True when the stored flag is set or when the UI language code in the common settings
        ''' differs from the SYS_Lang_UI global variable. If that variable is absent, the code is
        ''' compared with an empty string.
        ''' </summary>
        Public Property MustReindex As Boolean
            Get
                Dim Highest As String = ""
                If GetGlobalVariables(-1).ContainsKey("SYS_Lang_UI") Then Highest = CStr(GlobalVariables("SYS_Lang_UI").Value)
                Return (MyAPI.CommonSettings.UserInterfaceLanguageCode <> Highest) OrElse _MustReindex
            End Get
            Set(value As Boolean)
                ' A frozen version, or an estimate whose ProgressStatement is above zero, can't be
                ' flagged for reindexing; Exit Property skips both the field and storage. Clearing
                ' the flag (False) is always applied.
                If value AndAlso (VersionFrozen OrElse ProgressStatement > 0) Then Exit Property
                _MustReindex = value
                AllowWritingPrivateVariables = True
                ' CInt(True) is -1 in VB, so True is stored as -1 and False as 0;
                ' LoadEstimateSettings reads the value back with <> 0.
                SetInformation("#MustReindex#", CInt(_MustReindex), "", False, True)
                AllowWritingPrivateVariables = False
            End Set
        End Property

        ''' <summary>
        ''' Persisted like MustReindex, but with no frozen or progress-statement guard.
        ''' </summary>
        Public Property MustComputeAllWBSVariablesWorkbooks As Boolean
            Get
                Return _MustComputeAllWBSVariablesWorkbooks
            End Get
            Set(value As Boolean)
                _MustComputeAllWBSVariablesWorkbooks = value
                AllowWritingPrivateVariables = True
                SetInformation("#MustComputeAllWBSVariablesWorkbooks#", CInt(_MustComputeAllWBSVariablesWorkbooks), "", False, True)
                AllowWritingPrivateVariables = False
            End Set
        End Property

        Public Property MustInitAfterSharing As Boolean
            Get
                Return _MustInitAfterSharing
            End Get
            Set(value As Boolean)
                _MustInitAfterSharing = value
                AllowWritingPrivateVariables = True
                SetInformation("#MustInitAfterSharing#", CInt(_MustInitAfterSharing), "", False, True)
                AllowWritingPrivateVariables = False
            End Set
        End Property

        ''' <summary>
        ''' The setter mirrors the factor into the SYS_CompensationFactorInMinutes global variable.
        ''' On load, that variable takes precedence over the stored #CompensationFactorMinutes#
        ''' value.
        ''' </summary>
        Public Property CompensationFactorMinutes As Double
            Get
                Return _CompensationFactorMinutes
            End Get
            Set(value As Double)
                _CompensationFactorMinutes = value
                Me.WriteGlobalVariable("SYS_CompensationFactorInMinutes",
                                  EGlobalVarType.CompensationFactorMinutes, _CompensationFactorMinutes, EGlobalVarAccess.Read, False, True, False, False)
            End Set
        End Property

        Public ReadOnly Property CompensationValue As Double
            Get
                Return _CompensationValue
            End Get
        End Property

        Public ReadOnly Property TimeFrameUsed As Boolean
            Get
                Return _TimeFrameUsed
            End Get
        End Property

        Public ReadOnly Property TimeFrameCurvesUsed As Boolean
            Get
                Return _TimeFrameCurvesUsed
            End Get
        End Property

        Public ReadOnly Property SomeTimeFrameFollowingPlannerUsed As Boolean
            Get
                Return _SomeTimeFrameFollowingPlannerUsed
            End Get
        End Property

        Public ReadOnly Property GetMasterCurrency As String
            Get
                Return MasterCurrency
            End Get
        End Property

        ''' <summary>
        ''' Changing the profile rebuilds the minutes column map and clears _WbsFieldsRepository, so
        ''' neither keeps the previous profile's state.
        ''' </summary>
        Public Property UserProfile As UserProfile
            Get
                Return _UserProfile
            End Get
            Set(value As UserProfile)
                _UserProfile = value
                VarColsMinutes = GetColumnDefinitionMap(View.Minutes, False, "")
                _WbsFieldsRepository = Nothing
            End Set
        End Property

        ''' <summary>
        ''' Some BoQ rows need recalculation from another Boq or Sell BoQ 
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property MustRecalcBoQRows As Boolean
            Get
                Return MustRecalcAllBoQRows
            End Get
        End Property

        'La liste des champs dans la feuille des minutes susceptibles de contenir des montants ou totaux de coûts
        Public ReadOnly Property CostFields As List(Of String)
            Get
                Return _CostFields
            End Get
        End Property

        'Indique à l'appelant si la colonne qui a été passée en argument correspond à la colonne de la quantité pour la répartition, ou pas.
        Public ReadOnly Property IsQuantityRep(ByVal ColumnID As String) As Boolean
            Get
                ' Plain string comparison against QuantityRep; no other normalisation is applied.
                Return QuantityRep = ColumnID
            End Get
        End Property

        Public Property PassWord As String
            Get
                Return _PassWord
            End Get
            Set(value As String)
                ' The field keeps the plain text, while storage receives the result of
                ' Crypto.EncryptData; LoadEstimateSettings reverses this with Crypto.DecryptData.
                _PassWord = value

                AllowWritingPrivateVariables = True
                SetInformation("#PassWord#", 0, Crypto.EncryptData(value), False, True)
                AllowWritingPrivateVariables = False
            End Set
        End Property

        Public Property DefaultProfileID As String
            Get
                Return _DefaultProfileID
            End Get
            Set(value As String)
                _DefaultProfileID = value
                AllowWritingPrivateVariables = True
                SetInformation("#DefaultProfileID#", 0, value, False, True)
                AllowWritingPrivateVariables = False
            End Set
        End Property

        ''' <summary>
        ''' Held in memory only; unlike the flags above, this setter writes nothing to storage.
        ''' </summary>
        Public Property NoNeedForLoadingEventsMacro As Boolean
            Get
                Return _NoNeedForLoadingEventsMacro
            End Get
            Set(value As Boolean)
                _NoNeedForLoadingEventsMacro = value
            End Set
        End Property

        ''' <summary>
        ''' Held in memory only; the array reference is kept as given.
        ''' </summary>
        Public Property ButtonStatusForMacro As ButtonMacros()
            Get
                Return _ButtonStatusForMacro
            End Get
            Set(value As ButtonMacros())
                _ButtonStatusForMacro = value
            End Set
        End Property

        Public ReadOnly Property MinutesFieldsNotToExposeToAPIs As List(Of String)
            Get

                ' The list is built on the first read and cached, and every later read returns the
                ' same instance. A caller that modifies the returned list therefore changes what
                ' later reads see.
                If IsNothing(MinuteFieldsNotExposedToForeignAPIs) Then
                    Dim NotToExpose As New List(Of String)
                    NotToExpose.Add("RowID")
                    NotToExpose.Add("TaskIndex")
                    NotToExpose.Add("ProgressStatementItBelongs")
                    NotToExpose.Add("ReferenceToInternalArticle")
                    NotToExpose.Add("QuantityForSellingPrice")
                    NotToExpose.Add("IsSplittedIntoSeveralGantt")
                    NotToExpose.Add("EncodingFreeNumField")
                    NotToExpose.Add("NewFreeTextField")
                    NotToExpose.Add("DataIsWrong")
                    NotToExpose.Add("SellingDataIsWrong")
                    NotToExpose.Add("LockedStatus")
                    NotToExpose.Add("SetStatus")
                    NotToExpose.Add("FutureUse1")
                    NotToExpose.Add("FutureUse2")
                    NotToExpose.Add("FutureUse3")
                    NotToExpose.Add("FutureUse4")
                    NotToExpose.Add("FutureUse5")
                    NotToExpose.Add("FutureUse6")
                    NotToExpose.Add("InternalArticleName")
                    NotToExpose.Add("EmbeddedExcelNeedsCalc")
                    NotToExpose.Add("TextInGantt")
                    NotToExpose.Add("KeyInGantt")
                    NotToExpose.Add("Percent")
                    NotToExpose.Add("TextInWBS")
                    NotToExpose.Add("KeyInWBS")
                    NotToExpose.Add("PercentWBS")
                    NotToExpose.Add("TaskInWBS")
                    NotToExpose.Add("QuantityInOptions")
                    NotToExpose.Add("QuantityInMinutes")
                    MinuteFieldsNotExposedToForeignAPIs = NotToExpose
                    Return MinuteFieldsNotExposedToForeignAPIs
                Else
                    Return MinuteFieldsNotExposedToForeignAPIs
                End If
            End Get
        End Property


        Public Property BufferFileName As String
            Get
                ' The two parts are joined by plain concatenation, so any path separator must come
                ' from one of them.
                Return MyAPI.TempDirectory + TheUndoRedoBufferFile
            End Get
            Set(value As String)

            End Set
        End Property

        Public Property FullPathInCache As String
            Get
                Return NameInCache
            End Get
            Set(value As String)

            End Set
        End Property

        Public Property FullPathOnDisk As String
            Get
                Return RealName
            End Get
            Set(value As String)

            End Set
        End Property

        ''' <summary>
        ''' Wraps the mustrecord field, which RollbackTransaction also sets to True.
        ''' </summary>
        Public Property MustBeSaved As Boolean
            Get
                Return mustrecord
            End Get
            Set(value As Boolean)
                mustrecord = value
            End Set
        End Property


        Public Property TransactionsAreManual As Boolean
            Get
                Return _TransactionsAreManual
            End Get
            Set(value As Boolean)
                _TransactionsAreManual = value
            End Set
        End Property

        Public Property TransactionsAreManagedOutside As Boolean
            Get
                Return _TransactionsAreManagedOutside
            End Get
            Set(value As Boolean)
                _TransactionsAreManagedOutside = value
            End Set
        End Property

        'Fonctions utilisées dans les macros afin de forcer un recalcul de la Boq et de la dépense
        Public Property MustRecalcDetailRows As Boolean
            Get
                Return MustRecalcAllDetailRows
            End Get
            Set(value As Boolean)
                ' Same guard as MustReindex: a frozen version or a progress statement can't be
                ' flagged for recalculation, but clearing is allowed.
                If value AndAlso (VersionFrozen OrElse ProgressStatement > 0) Then Exit Property

                MustRecalcAllDetailRows = value
                ' The Might flag follows the Must flag in both directions. Only True also sets
                ' MustRecalcEmbeddedWorkbooks; False leaves that flag unchanged.
                MightNeedRecalcAllDetailRows = value

                If value Then MustRecalcEmbeddedWorkbooks = True
            End Set
        End Property

        'Flag used when opening a file during the opening of which we need a recalculation (coming from the important shrink, at least)
        Public Property MustRecalcPLDetails As Boolean
            Get
                Return MustRecalcPLDetails1
            End Get
            Set(value As Boolean)
                ' Same frozen/progress-statement guard; only turning the flag on is refused.
                If value AndAlso (VersionFrozen OrElse ProgressStatement > 0) Then Exit Property

                MustRecalcPLDetails1 = value
            End Set
        End Property

        Public Property MustRecalcDetailRowsSelling As Boolean
            Get
                Return MustRecalcAllDetailRowsSelling
            End Get
            Set(value As Boolean)
                If value AndAlso (VersionFrozen OrElse ProgressStatement > 0) Then Exit Property

                MustRecalcAllDetailRowsSelling = value
                MightNeedRecalcAllDetailRowsSelling = value

                ' The overhead is told about the new value in both directions, so its variable
                ' stays in step with MightNeedRecalcAllDetailRowsSelling.
                SetMightNeedRecalcVariableInOverhead(value)

            End Set
        End Property

        Public Property OverheadHasErrors As Boolean
            Get
                Return _OverheadHasErrors
            End Get
            Set(value As Boolean)
                _OverheadHasErrors = value
            End Set
        End Property

        ''' <summary>
        ''' Order matters here. Stored settings are read first, then the one-shot flags are
        ''' rewritten and the option objects built. Frozen state and compensation factor come from
        ''' global variables next. Version and edition are then checked, which can close the
        ''' estimate and throw, upgrade or downgrade it, and save it. HandleTriggerForRecalc runs
        ''' last.
        ''' </summary>
        Friend Sub LoadEstimateSettings(ByVal NewCreatedEstimate As Boolean)
            'Reading of the file settings
            On Error Resume Next
            LocalFileVersion = CDec(GetInformationValue("#FileVersion#", False))
            ' Rounded to two decimals so the later comparisons with 289.05 work on a stable value.
            LocalFileVersion = Math.Round(LocalFileVersion, 2)

            UserPath1 = GetInformationText("#UserPath#", False)
            Transparency1 = (GetInformationValue("#Transparency#", False) <> 0)
            WorkFlowControlled1 = (GetInformationValue("#WorkFlowControlled#", False) <> 0)
            ChildIsRegistered1 = (GetInformationValue("#ChildIsRegistered#", False) <> 0)
            DoNotBoldFaceTitlesOfSets1 = (GetInformationValue("#DoNotBoldFaceTitlesOfSets#", False) <> 0)
            Insert999999999WhenMissing1 = (GetInformationValue("#Insert999999999WhenMissing#", False) <> 0)
            Set999InMissingArticles1 = (GetInformationValue("#Set999InMissingArticles#", False) <> 0)
            MasterCurrency = GetInformationText("#DefaultCurrency#", False)
            Roundings.RoundingDecimalsInDetail = GetInformationValue("#RoundingDecInDetail#", False)
            Roundings.RoundingDecimalsInBoQ = GetInformationValue("#RoundingDecInBoQ#", False)
            Roundings.NoRoundInMinutes = (GetInformationValue("#NoRoundInMinutes#", False) <> 0)
            Roundings.ShownDecimalsInDetail = GetInformationValue("#ShownDecimalsInDetail#", False)
            Roundings.ShownDecimalsInBoQ = GetInformationValue("#ShownDecimalsInBoQ#", False)
            Roundings.ProportionalRounding = (GetInformationValue("#ProportionalRounding#", False) <> 0)

            Roundings.ProportionalRoundingsNew = GetInformationValue("#ProportionalRoundingsNew#", False)

            ' A non-zero stored value counts as True. The comma list is used only when it has
            ' exactly MaxViews entries: with MaxViews = 3, the text "2,0,1" becomes {2, 0, 1}. Any
            ' other count leaves ProportionalRoundings as it was.
            If Roundings.ProportionalRoundingsNew Then

                Dim Valls() As String = GetInformationText("#ProportionalRoundings#", False).Split(CChar(","))
                If Not Valls Is Nothing AndAlso Valls.Count = MaxViews Then
                    ReDim Roundings.ProportionalRoundings(0 To Valls.Length - 1)
                    For i = 0 To UBound(Valls)
                        Roundings.ProportionalRoundings(i) = CInt(Valls(i))
                    Next
                End If
            End If

            ' Each stored recalc or refresh flag is honoured only when ProgressStatement is zero
            ' or less; for a progress statement, all of them start False whatever is stored.
            MustRecalcAllBoQRows = ProgressStatement <= 0 AndAlso (GetInformationValue("#MustRecalcAllBoQRows#", False) <> 0)
            MustRecalcAllDetailRows = ProgressStatement <= 0 AndAlso (GetInformationValue("#MustRecalcAllDetailRows#", False) <> 0)
            MustRecalcPLDetails1 = ProgressStatement <= 0 AndAlso (GetInformationValue("#MustRecalcPLDetails1#", False) <> 0)

            MustRecalcEmbeddedWorkbooks = ProgressStatement <= 0 AndAlso (GetInformationValue("#MustRecalcEmbeddedWorkbooks#", False) <> 0)
            MustRecalcAllDetailRowsSelling = ProgressStatement <= 0 AndAlso (GetInformationValue("#MustRecalcAllDetailRowsSelling#", False) <> 0)
            MightNeedRecalcAllDetailRows = ProgressStatement <= 0 AndAlso (GetInformationValue("#MightNeedRecalcAllDetailRows#", False) <> 0)
            MightNeedRecalcAllDetailRowsSelling = ProgressStatement <= 0 AndAlso (GetInformationValue("#MightNeedRecalcAllDetailRowsSelling#", False) <> 0)
            MustReloadOverheadCosts1 = ProgressStatement <= 0 AndAlso (GetInformationValue("#MustReloadOverheadCosts#", False) <> 0)
            MustReloadOverheadSelling1 = ProgressStatement <= 0 AndAlso (GetInformationValue("#MustReloadOverheadSelling#", False) <> 0)
            MustReFreshCashDataSheets1 = ProgressStatement <= 0 AndAlso (GetInformationValue("#MustRefreshCashCurve#", False) <> 0)
            MustReFreshPlannerSheet1 = ProgressStatement <= 0 AndAlso (GetInformationValue("#MustReFreshPlannerSheet#", False) <> 0)
            MustRefreshTimeFrameDetails1 = ProgressStatement <= 0 AndAlso (GetInformationValue("#MustRefreshTimeFrameDetails#", False) <> 0)
            MustReFreshCustomerBoQ1 = ProgressStatement <= 0 AndAlso (GetInformationValue("#MustReFreshCustomerBoQ#", False) <> 0)

            MustReFreshGantt1 = ProgressStatement <= 0 AndAlso (GetInformationValue("#MustReFreshGantt#", False) <> 0)

            MustCheckKindsAndCurrencies = ProgressStatement <= 0 AndAlso (GetInformationValue("#MustCheckKindsAndCurrencies#", False) <> 0)

            _MustReindex = ProgressStatement <= 0 AndAlso (GetInformationValue("#MustReindex#", False) <> 0)
            _MustComputeAllWBSVariablesWorkbooks = ProgressStatement <= 0 AndAlso (GetInformationValue("#MustComputeAllWBSVariablesWorkbooks#", False) <> 0)
            _MustInitAfterSharing = ProgressStatement <= 0 AndAlso (GetInformationValue("#MustInitAfterSharing#", False) <> 0)

            ' Read from the #BugFixForOfficialVersions# key and consumed by HandleTriggerForRecalc
            ' at the end of this method.
            TriggerForRecalc = GetInformationValue("#BugFixForOfficialVersions#", False)

            LocalFileEdition = CInt(GetInformationValue("#FileEdition#", False))

            _DatabaseOfEstimate = (GetInformationValue("#DatabaseOfEstimate#", False) <> 0)

            _Hat = (GetInformationValue("#Hat#", False) <> 0)

            GanttFeature1 = CInt(GetInformationValue("#GanttFeature#", False))
            _IdiqMode = CInt(GetInformationValue("#CocMode#", False))

            WBSFeature1 = (GetInformationValue("#WBSFeature#", False) <> 0)

            WBSInOverhead1 = (GetInformationValue("#WBSInoverhead#", False) <> 0)

            AllVersionsMustBePushed1 = (GetInformationValue("#AllVersionsMustBePushed#", False) <> 0)

            _CompensationFactorMinutes = GetInformationValue("#CompensationFactorMinutes#", False)

            Dim MustRecalculateBoq, MustRecalculateDV, MustRecalculateDA, MustReLoadOvh As Boolean
            GetProjectSettings(MustRecalculateBoq, MustRecalculateDV, MustRecalculateDA, MustReLoadOvh)

            ' A NaN or infinite stored factor falls back to 1.
            If Double.IsNaN(_CompensationFactorMinutes) Or Double.IsInfinity(_CompensationFactorMinutes) Then _CompensationFactorMinutes = 1

            _ReferenceField = GetInformationText("#ReferenceField#", False)

            _PassWord = Crypto.DecryptData(GetInformationText("#PassWord#", False))

            _PrintPreviewOnDemand = GetInformationValue("#PrintPreviewOnDemand#", False)

            _DefaultProfileID = GetInformationText("#DefaultProfileID#", False)
            ' The seven numbering rules map keys NumberingNewRule1 to NumberingNewRule7 onto array
            ' slots 0 to 6.
            AutoNumbering1 = (GetInformationValue("frmAutoNumbering", False) <> 0)
            NumberingNewRule1(0) = GetInformationText("NumberingNewRule1", False)
            NumberingNewRule1(1) = GetInformationText("NumberingNewRule2", False)
            NumberingNewRule1(2) = GetInformationText("NumberingNewRule3", False)
            NumberingNewRule1(3) = GetInformationText("NumberingNewRule4", False)
            NumberingNewRule1(4) = GetInformationText("NumberingNewRule5", False)
            NumberingNewRule1(5) = GetInformationText("NumberingNewRule6", False)
            NumberingNewRule1(6) = GetInformationText("NumberingNewRule7", False)

            ' Error trapping ends here, so from this point on every failure propagates to the
            ' caller.
            On Error GoTo 0

            SetNumberRules()

            ' The flags just loaded are rewritten in storage with the value -1 and empty text. The
            ' in-memory copies read above are not changed by this.
            AllowWritingPrivateVariables = True
            SetInformation("#MustRecalcAllBoQRows#", -1, "", False, False)
            SetInformation("#MustRecalcAllDetailRows#", -1, "", False, False)
            SetInformation("#MustRecalcPLDetails1#", -1, "", False, False)
            SetInformation("#MustRecalcAllDetailRowsSelling#", -1, "", False, False)
            SetInformation("#MustRecalcEmbeddedWorkbooks#", -1, "", False, False)

            SetInformation("#MightNeedRecalcAllDetailRows#", -1, "", False, False)
            SetInformation("#MightNeedRecalcAllDetailRowsSelling#", -1, "", False, False)
            SetInformation("#MustReloadOverheadCosts#", -1, "", False, False)
            SetInformation("#MustReloadOverheadSelling#", -1, "", False, False)
            SetInformation("#MustReFreshCashCurve#", -1, "", False, False)
            SetInformation("#MustRefreshTimeFrameDetails#", -1, "", False, False)
            SetInformation("#MustReFreshPlannerSheet#", -1, "", False, False)
            SetInformation("#MustReFreshCustomerBoQ#", -1, "", False, False)

            SetInformation("#MustReFreshGantt#", -1, "", False, False)
            SetInformation("#MustCheckKindsAndCurrencies#", -1, "", False, False)

            ' A file with no stored version (0) is stamped with 289.05 in storage and in memory.
            ' It then passes the version checks below without calling UpgradeTheFile.
            If LocalFileVersion = 0 Then
                SetInformation("#FileVersion#", 289.05, "", False, False)
                LocalFileVersion = 289.05D
            End If
            ' Writes 0 so the key exists in storage; HandleTriggerForRecalc later replaces it with
            ' 1.
            If TriggerForRecalc = 0 Then SetInformation("#BugFixForOfficialVersions#", 0, "", False, False)
            ' A stored edition of -1 is replaced by 40, both in storage and in LocalFileEdition.
            If LocalFileEdition = -1 Then
                SetInformation("#FileEdition#", 40, "", False, False)
                LocalFileEdition = CType(40, LicenseVersion.QDV7Versions)
            End If

            ' These option objects are constructed while AllowWritingPrivateVariables is still
            ' True, and EditingOptions and SecurityOptions receive NewCreatedEstimate.
            CalculationFlags = New clCalculationFlags(Me)
            DisplayOptions = New clDisplayOptions(Me)
            EditingOptions = New clEditingOptions(Me, NewCreatedEstimate)
            SecurityOptions = New clSecurityOptions(Me, NewCreatedEstimate)

            AllowWritingPrivateVariables = False

            ' The frozen state comes from the global variable, where 1 means frozen. If the
            ' variable is missing, it is created with 0 and read access, and the version counts as
            ' not frozen.
            If GetGlobalVariables(-1).ContainsKey("SYS_Version_Frozen") Then
                _VersionFrozen = (GlobalVariables("SYS_Version_Frozen").Value = 1)
            Else
                _VersionFrozen = False
                WriteGlobalVariable("SYS_Version_Frozen",
                                  EGlobalVarType.Frozenstate, 0, EGlobalVarAccess.Read, False, True, False, False)
            End If

            ' An existing global variable overrides the factor read from the stored information.
            ' Otherwise the variable is created from the value already loaded, which is 1 if that
            ' value was NaN or infinite.
            If GlobalVariables.ContainsKey("SYS_CompensationFactorInMinutes") Then
                _CompensationFactorMinutes = CType(GlobalVariables("SYS_CompensationFactorInMinutes").Value, Double)
            Else
                WriteGlobalVariable("SYS_CompensationFactorInMinutes",
                                  EGlobalVarType.CompensationFactorMinutes, _CompensationFactorMinutes,
                                 EGlobalVarAccess.Read, False, True, False, False)
            End If

            SetMightNeedRecalcVariableInOverhead(MightNeedRecalcAllDetailRowsSelling)

            ' Linked button cells in the overhead are locked for a frozen version and unlocked
            ' otherwise, but only when ProgressStatement is exactly 0.
            If ProgressStatement = 0 Then
                LockOrUnlockLinkedCellsInOverhead(VersionFrozen)
            End If

            UserPath = UserPath1
            Transparency = Transparency1

            ' Only integer parts are compared. A file at 290.00 gives 290 > 289, so the estimate
            ' is closed and FileIsNewerThanAPIVersion is thrown; a file at 289.99 gives 289 and is
            ' accepted.
            If CInt(Int(289.05D)) < CInt(Int(Me.LocalFileVersion)) Then
                CloseEstimate()
                Throw New QDAPIException(ECommonErrorTypes.FileIsNewerThanAPIVersion)
            End If

            Dim MustSaveLater As Boolean = False

            ' A file below 289.05, such as 289.00 or 250.3, goes through UpgradeTheFile, which
            ' either returns True or closes the estimate and throws.
            If (LocalFileVersion < 289.05D) Then
                If UpgradeTheFile() Then
                    MustSaveLater = True
                End If
            End If

            ' Runs on every load, whatever the file version.
            Common.UpgradeAlways(Me)

            ' The licence version is compared with the file edition: a lower licence downgrades
            ' the file and a higher one upgrades it. On failure, each helper closes the estimate
            ' and throws; Exit Sub is reached only if a helper returns False.
            If Not Common.DontDowngradeOfUpgrade Then

                If LicenseVersion.WhichVersion() < LocalFileEdition Then
                    If DownGradeTheFileAccordingToEdition() Then
                        MustSaveLater = True
                    Else
                        Exit Sub
                    End If
                End If

                If LicenseVersion.WhichVersion() > LocalFileEdition Then
                    If UpGradeTheFileAccordingToEdition() Then
                        MustSaveLater = True
                    Else
                        Exit Sub
                    End If
                End If
            End If

            ' After any upgrade or downgrade, the edition is aligned with the licence and the
            ' estimate is saved at once, unless DontDowngradeOfUpgrade is set.
            If MustSaveLater AndAlso Not Common.DontDowngradeOfUpgrade Then
                LocalFileEdition = LicenseVersion.WhichVersion()
                Me.SaveEstimate("", True, True)
            End If

            HandleTriggerForRecalc()

        End Sub

        ''' <summary>
        ''' Runs the one-time adjustment for files whose trigger is below 1. When time-frame curves
        ''' are used, it forces a detail recalculation and a cash-sheet refresh. It then stores 1,
        ''' so the same file does not trigger this again.
        ''' </summary>
        Private Sub HandleTriggerForRecalc()
            If TriggerForRecalc < 1 Then
                If TimeFrameCurvesUsed Then
                    MustRecalcAllDetailRows = True
                    MustReFreshCashDataSheets = True
                End If
                ' The caller's AllowWritingPrivateVariables value is restored rather than forced
                ' to False, because this may run while writing is already enabled.
                Dim SaveOldFlag As Boolean = AllowWritingPrivateVariables
                AllowWritingPrivateVariables = True
                SetInformation("#BugFixForOfficialVersions#", 1, "", False, True)
                AllowWritingPrivateVariables = SaveOldFlag
            End If
        End Sub

        ''' <summary>
        ''' The version is read again here, independent of LocalFileVersion. The function either
        ''' returns True or closes the estimate and throws, so callers never see False.
        ''' </summary>
        Private Function UpgradeTheFile() As Boolean

            Dim MustUpgrade As Boolean = False
            Dim VersionTexte As Decimal = CDec(GetInformationValue("#FileVersion#", False))
            VersionTexte = Math.Round(VersionTexte, 2)
            ' Files below version 185 are refused outright, and the estimate is closed before the
            ' exception.
            If VersionTexte < 185 Then
                CloseEstimate()
                Throw New QDAPIException(ECommonErrorTypes.DoNotAcceptTooOldFiles)
            End If

            Dim CancelUpgrade As Boolean = False

            ' The UpgradeEstimate event fires only when the integer part is below 289 and no
            ' content import is in progress; a handler cancels by setting the ByRef flag. At
            ' 289.02 the integer part is 289, so no event fires, but the upgrade below still runs.
            If (CInt(Int(VersionTexte)) < CInt(Int(289.05D))) AndAlso Not ImportContentBusy Then
                RaiseEvent UpgradeEstimate(Me, CancelUpgrade)
            End If

            If CancelUpgrade Then
                CloseEstimate()
                Throw New QDAPIException(ECommonErrorTypes.UpgradingOperationCancelledByTheUser)
            End If

            ' A failed upgrade closes the estimate and reports it with the same cancellation error
            ' as a user cancel.
            If Not Common.UpgradeToLatestVersion(EstimateConnection, Me) Then
                CloseEstimate()
                Throw New QDAPIException(ECommonErrorTypes.UpgradingOperationCancelledByTheUser)
            End If

            Return True

        End Function

        ''' <summary>
        ''' Either returns True or closes the estimate and throws when the downgrade to the current
        ''' edition fails.
        ''' </summary>
        Private Function DownGradeTheFileAccordingToEdition() As Boolean

            If Not Common.DownGradeToCurrentEdition(EstimateConnection, Me) Then

                CloseEstimate()
                Throw New QDAPIException(ECommonErrorTypes.UpgradingOperationCancelledByTheUser)

            End If

            Return True

        End Function

        ''' <summary>
        ''' Either returns True or closes the estimate and throws when the upgrade to the current
        ''' edition fails.
        ''' </summary>
        Private Function UpGradeTheFileAccordingToEdition() As Boolean

            If Not Common.UpGradeToCurrentEdition(EstimateConnection, Me) Then

                CloseEstimate()
                Throw New QDAPIException(ECommonErrorTypes.UpgradingOperationCancelledByTheUser)

            End If

            Return True

        End Function

        ''' <summary>
        ''' Walks the user sheets of the overhead workbook and, for each button shape with a linked
        ''' cell, locks or unlocks that cell. The "_LOCKED" suffix on the button name records which
        ''' cells this method locked. Unlocking only touches cells whose button carries the suffix,
        ''' so cells locked in some other way stay locked.
        ''' </summary>
        Private Sub LockOrUnlockLinkedCellsInOverhead(ByVal Lock As Boolean)

            Dim Wb = GetOverheadWorkbook()
            ' BeginUpdate is called only when the workbook set isn't already locked, and the
            ' Finally block mirrors this, so a lock taken by a caller is left for that caller to
            ' release.
            Dim WasLocked = Wb.WorkbookSet.HasLock

            Try
                If Not WasLocked Then Wb.WorkbookSet.BeginUpdate()

                For Each Ws As IWorksheet In Wb.Worksheets

                    If IsUserSheet(Ws) Then

                        For Each Shape As IShape In Ws.Shapes
                            If Shape.Type = ShapeType.Button Then

                                Dim LinkedCell = GetLinkedCell(Shape)

                                If Not LinkedCell Is Nothing Then

                                    If Lock AndAlso Not LinkedCell.Locked Then

                                        ' Content protection is lifted with an empty password for
                                        ' the change and restored afterwards, so the sheet ends in
                                        ' the same protection state.
                                        Dim ProtectContent = LinkedCell.Worksheet.ProtectContents

                                        If ProtectContent Then
                                            LinkedCell.Worksheet.Unprotect("")
                                        End If

                                        LinkedCell.Locked = True

                                        If Not Shape.Name.EndsWith("_LOCKED") Then
                                            Shape.Name += "_LOCKED"
                                        End If

                                        If ProtectContent Then
                                            LinkedCell.Worksheet.Protect("")
                                        End If

                                    ElseIf Not Lock AndAlso LinkedCell.Locked AndAlso Shape.Name.EndsWith("_LOCKED") Then

                                        Dim ProtectContent = LinkedCell.Worksheet.ProtectContents

                                        If ProtectContent Then
                                            LinkedCell.Worksheet.Unprotect("")
                                        End If

                                        LinkedCell.Locked = False
                                        ' Removes the last 7 characters, which is the length of
                                        ' "_LOCKED".
                                        Shape.Name = Shape.Name.Substring(0, Shape.Name.Length - 7)

                                        If ProtectContent Then
                                            LinkedCell.Worksheet.Protect("")
                                        End If
                                    End If

                                End If

                            End If
                        Next

                    End If
                Next

            Catch ex As Exception
                'On the matter it does not matter

            Finally
                ' Paired with the conditional BeginUpdate above. Exceptions in the loop are caught
                ' and ignored, so changes already made stay in place.
                If Not WasLocked Then Wb.WorkbookSet.EndUpdate()

            End Try

        End Sub

        ''' <summary>
        ''' The planner is reloaded on every call when a Gantt feature is active. The overhead and
        ''' calculation setup run once each, tracked by IsInitializedOvh and IsInitializedCalc,
        ''' unless forced is True.
        ''' </summary>
        Public Sub Initialize(Optional forced As Boolean = False)
            If GanttFeature <> EGantt.None Then LoadPlanner()
            If Not IsInitializedOvh Or forced Then

                ' GlobalVariables is cleared before the overhead sheets are read again.
                GlobalVariables = Nothing

                ' A failure only shows a message; IsInitializedOvh is still set afterwards.
                If Not OpenAndReadOverheadSheets(False, 0) Then
                    Common.MyMsgBoxForAPI(My.Resources.OverheadHasErrors, MsgBoxStyle.Critical, My.Resources.ErrorSimple,)
                End If

                IsInitializedOvh = True
            End If

            ' Calculation setup needs a non-empty minutes column map and a file version of at
            ' least 289.05.
            If Not VarColsMinutes Is Nothing AndAlso VarColsMinutes.Count <> 0 AndAlso CType(LocalFileVersion, Decimal) >= 289.05D AndAlso (Not IsInitializedCalc Or forced) Then

                ' Maps a ColumnId to its ReplacementColumnId only when that replacement is itself
                ' a column in the map; other replacement ids are ignored.
                Replacements = New Dictionary(Of String, String)()

                For Each Definer As ColumnDefiner In VarColsMinutes.Values
                    If Definer.ReplacementColumnId IsNot Nothing AndAlso VarColsMinutes.ContainsKey(Definer.ReplacementColumnId) Then
                        Replacements.Add(Definer.ColumnId, Definer.ReplacementColumnId)
                    End If
                Next

                stopWatch = Stopwatch.StartNew()

                ' The order is CalcInit, CalcInitSum, then GlobalVarsChanged, and repartition
                ' curves are ensured last.
                CalcInit(True, False)
                CalcInitSum()
                GlobalVarsChanged()

                EsClReadCurves.EnsureRepartitionCurvesAreLoaded(Me)


                IsInitializedCalc = True
            End If


        End Sub

        ''' <summary>
        ''' The command is disposed as soon as the reader is created; the returned reader is the
        ''' caller's to close.
        ''' </summary>
        Public Function GetReader(ByVal SQLString As String) As System.Data.SQLite.SQLiteDataReader
            Dim CurrentCommand As SQLiteCommand = GetNewCommand()
            CurrentCommand.CommandText = SQLString
            GetReader = CurrentCommand.ExecuteReader
            CurrentCommand.Dispose()
        End Function

        ''' <summary>
        ''' SQLCondition is appended after "SELECT COUNT(*) ", so it must start with the FROM
        ''' clause: "FROM T WHERE X = 1" gives "SELECT COUNT(*) FROM T WHERE X = 1". The scalar
        ''' result is converted with CInt.
        ''' </summary>
        Public Function GetCount(ByVal SQLCondition As String) As Integer

            GetCount = 0

            Dim CurrentCommand As SQLiteCommand = GetNewCommand()
            CurrentCommand.CommandText = "SELECT COUNT(*) " & SQLCondition
            Dim RetVal = CurrentCommand.ExecuteScalar

            GetCount = CInt(RetVal)

            CurrentCommand.Dispose()

        End Function

        ''' <summary>
        ''' Used only inside major updating loops of figures
        ''' Used only in REDO commands
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub RollbackTransaction(Optional ByVal AlsoOverheadWorkbook As Boolean = False)

            ' Any exception during the rollback or the workbook reload is shown in a message box
            ' and not rethrown.
            Try

                CurrentTransaction.Rollback()

                If AlsoOverheadWorkbook Then

                    ' Restoring the overhead also rebuilds the minutes column map, so the map
                    ' matches the rolled-back data.
                    VarColsMinutes = GetColumnDefinitionMap(View.Minutes, False, "")

                    Dim OurCulture As System.Globalization.CultureInfo = New CultureInfo(My.Application.Culture.Name)

                    If Not StoredOverheadWorkbook Is Nothing Then
                        ' The overhead workbook is reopened from the stored bytes in a new
                        ' workbook set using the application's culture, with background
                        ' calculation off. It is named "Overhead", and the change event is raised.
                        ' With no stored bytes, the current workbook is kept.
                        Dim OvhWorkbookset As IWorkbookSet = SpreadsheetGear.Factory.GetWorkbookSet(OurCulture)
                        OverheadWorkbook = OvhWorkbookset.Workbooks.OpenFromMemory(StoredOverheadWorkbook)
                        OvhWorkbookset.BackgroundCalculation = False
                        OverheadWorkbook.FullName = "Overhead"
                        RaiseDbaseChangedEvent(WhatIsChanged.OverheadWorkbook, "", 0)
                    End If
                End If

            Catch ex As Exception
                Common.MyMsgBoxForAPI(ex.Message, MsgBoxStyle.Exclamation, "",)
            End Try

            ' RollBackInfo is cleared and the estimate is marked as needing to be saved, even when
            ' the rollback failed.
            RollBackInfo = ""
            mustrecord = True
        End Sub


    End Class

End Namespace
