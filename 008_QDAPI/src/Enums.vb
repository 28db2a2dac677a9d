' Enums and constants of the estimate code. Where the files use one meaning under several names,
' the names stand for one value.
Namespace QDAPI

    ''' <summary>
    ''' How a column adds up on group headers: ColumnDefiner.SumGroupsKind (0 none, 1 sum,
    ''' 2 formula, 3 min, 4 max, 6/7 min/max on DataMinutesExtended columns).
    ''' DoNotActOnCollapsedGroups is never stored: the header keeps its own value.
    ''' </summary>
    Public Enum SumGroupsEnum
        DoNotActOnCollapsedGroups = -1
        DoNotSumupGroups = 0
        SumupFromSelection = 1
        CalculateFromFormula = 2
        SumupFromFormulaOnList = 2
        SumupFromFormulaInDataEntry = 2
        SumupFromSelectionExcludingHostingRows = 3
        SumupAlways = 5
    End Enum

    Public Enum SumGroupKind
        None = SumGroupsEnum.DoNotSumupGroups
        Sum = SumGroupsEnum.SumupFromSelection
        Formula = SumGroupsEnum.CalculateFromFormula
        Minimum = 3
        Maximum = 4
    End Enum

    Public Enum SumGroupsKindEnum
        TypedFormula = SumGroupsEnum.CalculateFromFormula
    End Enum

    ''' <summary>
    ''' Error numbers of the task tree, as CommonFunctions.GetError knows them.
    ''' </summary>
    Public Enum ErrorCodes
        TaskHexIndexInvalid = 30017
        TooManySubTasks = 30018
        TaskStructureInvalid = 30021
        DeletingTask = 30023
        CreatingNewTask = 30024
        FirstTaskCannotBeDeleted = 30026
        TooManyTasks = 30027
        TaskIndexNonExistent = 30089
    End Enum

    Public Enum ECommonErrorTypes
        DoNotAcceptTooOldFiles = 30102
        FileIsNewerThanAPIVersion = 30105
        UpgradingOperationCancelledByTheUser = 30111
    End Enum

    Public Enum ExceptionCode
        databasefullpathEmpty = 30002
        NoWritePrivilege = 30003
        CannotOverWriteExistingDBDueToOverWriteValIsFalse = 30004
        Provider_MSSQL_FileCreationError = 30005
        RemovingExistingFileError = 30007
        NoArticleExtension = 30016
        EstimateNewFileVersionImpossible = 30221
    End Enum

    Public Enum MinutesFlagsForComputation
        None = 0
        Data = 1
        SellingData = 2
    End Enum

    Public Enum BOQFlagsForComputation
        None = 0
        Data = 1
        SellingData = 2
    End Enum

    <Flags>
    Public Enum ColumnIdentifyOn
        Reference = 1
        Description = 2
        Family = 4
        Manufacturer = 8
        UserDefinedField = 16
    End Enum

    ''' <summary>
    ''' ColumnDefiner._TakeHostingRow: 0 the row itself, 1 its hosting row, 2 the WBS (last hosting).
    ''' </summary>
    Public Enum GetSourceColumnEnum
        Listbox_Current_Current = 0
        Listbox_Current_Hosting = 1
        Listbox_Last_Hosting = 2
    End Enum

    ''' <summary>
    ''' ColumnDefiner.AllowedDef and AllowEntryDef: 1 minutes, 2 other views, 3 both, 4 reports only.
    ''' </summary>
    Public Enum EAllowed
        Null = 0
        View = 3
    End Enum

    Public Enum exAllowedDef
        ReportOnly = 4
    End Enum

    Public Enum ColumnAllowed
        No = 0
        Yes = 1
    End Enum

    Public Enum EAllowEntry
        xNo = 0
    End Enum

    Public Enum ColAllowEntry
        DoNotAllowLabeling = EAllowEntryDef.NoPropagationInWBS
    End Enum

    Public Enum SpreadOrSum
        NoSpread = 0
    End Enum

    ''' <summary>
    ''' ColumnDefiner.ListBox: 0 none, 1 a list typed in the column (ListBoxData).
    ''' </summary>
    Public Enum ListboxType
        None = 0
    End Enum

    Public Enum ListBoxConst
        ListBoxInput = 1
    End Enum

    ''' <summary>
    ''' The free lists of the overhead.
    ''' </summary>
    Public Enum EListBox
        ListBox0 = 2
        ListBox1 = 3
        ListBox2 = 4
        ListBox3 = 5
        ListBox4 = 6
    End Enum

    Public Class SOF_Info
        Public Enum QField_Type
            Money = Common.EDataType.Cost
        End Enum
    End Class

    Public Enum DataTypeEnum
        Material = Common.EDataType.Cost
    End Enum

    Public Enum ESetOfFields
        M
    End Enum

    Public Enum WORKSHEETNAMES
        WorkSheet = 0
        Expanded = 1
    End Enum

    ''' <summary>
    ''' The results of Common.IsAlphaNumeric.
    ''' </summary>
    Public Enum IsAlpha
        AlphaNumeric = 0
        NotAlphaNumeric = 1
        StartsWithNumber = 2
    End Enum

    Public Enum VisibleInGridEnum
        Hidden = 0
        Visible = 1
    End Enum

    ''' <summary>
    ''' Values of ColumnDefiner.FieldBehavior, which is a text.
    ''' </summary>
    Public Class FieldBehaviorEnum
        Public Const OverheadColumn As String = "OverheadColumn"
    End Class

    ''' <summary>
    ''' Estimate.CalculationMode, read from cell O3 of the overhead summary (3 also computes the
    ''' selling prices of the detail rows).
    ''' </summary>
    Public Enum ECalculationMode
        TotalOnly = 1
    End Enum

    Public Enum CalculationModeEnum
        modAllTimeDetails = 2
    End Enum

    ''' <summary>
    ''' ColumnDefiner.TreeStructure: 1 a field split into 8 levels, 2 one of its sub-fields.
    ''' </summary>
    Public Enum TreeStructure
        None = 0
        _8Levels = 1
        SubField = 2
    End Enum

    Public Enum TreeStructureType
        Family = TreeStructure._8Levels
    End Enum

    Public Class clOptions
        Public Enum GanttFeatureOptions
            No = Estimate.EGantt.NoGantt
        End Enum
    End Class

    Public Enum GanttStatus
        Without = Estimate.EGantt.NoGantt
    End Enum

    Public Enum KindOfGanttAvailable
        NoGanttFeature = Estimate.EGantt.NoGantt
    End Enum

    ''' <summary>
    ''' MinColsFormatting.ViewedWhere takes the values of Estimate.View.
    ''' </summary>
    Public Enum EViewedWhere
        BoQ = Estimate.View.WBS
    End Enum

    Public Class MinuteColumnsFormatting
        Public Enum FormattingView
            WBS = Estimate.View.WBS
        End Enum
    End Class

    ''' <summary>
    ''' MincolsDefinition.FromWhichTable of the time-frame sets of fields.
    ''' </summary>
    Public Enum SetOfFieldTable
        TimeFramesDetailTable = FromWhichTableEnum.DataMinutesPLDetail
        TimeFrameTable = FromWhichTableEnum.DataMinutesPL
        TimeFrameTableWithRates = FromWhichTableEnum.WorkForcePL
    End Enum

    ''' <summary>
    ''' NumericID of native WBS fields (3 is the quantity).
    ''' </summary>
    Public Enum WbsNativeField
        Type1 = 1
        Guid = 2
        Quantity = 3
        CostOfLabor = 4
        CostOfNonLabor = 5
        TotalCost = 6
        Hours = 7
    End Enum

    Public Enum TypeOfCurve
        Curve = 0
        Line = 1
    End Enum

    ''' <summary>
    ''' Editions as LicenseVersion.WhichVersion gives them.
    ''' </summary>
    Public Enum EVersion
        Free = LorsaTro.Common.LicenseVersion.QDV7Versions.Free
        SmallBusiness = LorsaTro.Common.LicenseVersion.QDV7Versions.SmallBusiness
        Enterprise = LorsaTro.Common.LicenseVersion.QDV7Versions.Business
    End Enum

    Public Module FieldFormatConstants
        Public Const qdFFnumeric As Integer = Qdv.CommonApi.FieldFormat.Integer_fmt
        Public Const qdFFrealnumber As Integer = Qdv.CommonApi.FieldFormat.Numeric
        Public Const qdFFtext As Integer = Qdv.CommonApi.FieldFormat.Text
        Public Const qdFFDate As Integer = Qdv.CommonApi.FieldFormat.Date
        Public Const Date_ As Integer = Qdv.CommonApi.FieldFormat.Date
        ''' <summary>
        ''' AllowedDef/AllowEntryDef of a column seen and editable in every view.
        ''' </summary>
        Public Const AllowedByVm As Integer = 3
    End Module

End Namespace
