' Gathers the string keys the API uses to name things, each as a public constant grouped by what
' it names: row and column fields, profile items, category data, global variables, table and
' column names, SQL parameter names, stored-blob markers and private settings. QDAPIException
' follows them for reporting numbered errors. The constant classes hold no state and no methods,
' so they can be used in any order. Their values, not their identifiers, are the text other code
' receives. QDAPIException builds its message from CommonFunctions.GetError for the number it is
' given and keeps that number, so callers can test for it through a chain of wrapped
' QDAPIExceptions.
Option Explicit On
Option Strict Off

Imports System.Windows.Forms
Imports System.Environment
Imports System.Xml
Imports System.Math

Namespace QDAPI
''' <summary>
''' Each key's value spells its own identifier, apart from SynchronizeWhenUnique, so HC.Quantity
''' yields "Quantity". Because these are Public Const members, .NET copies each value into every
''' assembly that uses it at compile time. Altering a value here takes effect elsewhere only after
''' those assemblies are rebuilt.
''' </summary>
Public Class HC

    Public Const AlterDate As String = "AlterDate"
    Public Const ArticleDate As String = "ArticleDate"

    Public Const CalculatedSellingPricePerUnit As String = "CalculatedSellingPricePerUnit"
    Public Const CostPerUnit As String = "CostPerUnit"
    Public Const CurrencyOfForcedPrice As String = "CurrencyOfForcedPrice"
    Public Const CurrencyRateOfForcedPrice As String = "CurrencyRateOfForcedPrice"


    Public Const DatabasePath As String = "DatabasePath"
    Public Const DatabaseSource As String = "DatabaseSource"
    ''' <summary>
    ''' The flag keys of this kind are distinct strings per area: DataIsWrong, SellingDataIsWrong,
    ''' MaterialDataIsWrong, MaterialSellingDataIsWrong, WorkforceDataIsWrong,
    ''' WorkforceSellingDataIsWrong and PlannerDataIsWrong. Code that clears or tests every such
    ''' flag has to name each one.
    ''' </summary>
    Public Const DataIsWrong As String = "DataIsWrong"
    Public Const Description As String = "Description"


    Public Const EncodingFreeNumField As String = "EncodingFreeNumField"

    Public Const Family As String = "Family"
    Public Const ForcedSellingPricePerUnit As String = "ForcedSellingPricePerUnit"
    Public Const FreeField As String = "FreeField"
    ''' <summary>
    ''' The six FutureUse keys are numbered 1 to 6 in both name and value, so one can be built as
    ''' "FutureUse" &amp; n for n in that range; any other n gives a string with no constant behind
    ''' it.
    ''' </summary>
    Public Const FutureUse1 As String = "FutureUse1"
    Public Const FutureUse2 As String = "FutureUse2"
    Public Const FutureUse3 As String = "FutureUse3"
    Public Const FutureUse4 As String = "FutureUse4"
    Public Const FutureUse5 As String = "FutureUse5"
    Public Const FutureUse6 As String = "FutureUse6"

    Public Const GroupSellingPricePerUnit As String = "GroupSellingPricePerUnit"
    Public Const GroupSellingTotalPrice As String = "GroupSellingTotalPrice"


    Public Const IsGroupHeader As String = "IsGroupHeader"
    Public Const IsSplittedIntoSeveralGantt As String = "IsSplittedIntoSeveralGantt"

    Public Const LastUserInformation As String = "LastUserInformation"
    Public Const LineNumber As String = "LineNumber"
    Public Const LineSellingPricePerUnit As String = "LineSellingPricePerUnit"
    Public Const LineSellingTotalPrice As String = "LineSellingTotalPrice"
    Public Const LockedStatus As String = "LockedStatus"

    Public Const Manufacturer As String = "Manufacturer"

    Public Const EmbeddedExcel As String = "EmbeddedExcel"
    Public Const EmbeddedWord As String = "EmbeddedWord"
    Public Const EmbeddedExcelNeedsCalc As String = "EmbeddedExcelNeedsCalc"

    ''' <summary>
    ''' Most keys in this block end in MT. Rebate, RebateCode, TotalMaterial, MaterialKindID,
    ''' MaterialDataIsWrong and MaterialSellingDataIsWrong do not, so adding or stripping the suffix
    ''' cannot map this block onto the WF block one for one.
    ''' </summary>
    Public Const CalculatedSellingPricePerUnitMT As String = "CalculatedSellingPricePerUnitMT"
    Public Const CoefficientMT As String = "CoefficientMT"
    Public Const CoefficientMTPct As String = "CoefficientMTPct"
    Public Const CostPerUnitMT As String = "CostPerUnitMT"
    Public Const CurrencyMT As String = "CurrencyMT"
    Public Const CurrencyOfForcedPriceMT As String = "CurrencyOfForcedPriceMT"
    Public Const CurrencyRateMT As String = "CurrencyRateMT"
    Public Const CurrencyRateOfForcedPriceMT As String = "CurrencyRateOfForcedPriceMT"
    Public Const MaterialDataIsWrong As String = "MaterialDataIsWrong"
    Public Const ForcedSellingPricePerUnitMT As String = "ForcedSellingPricePerUnitMT"
    Public Const MaterialKindID As String = "MaterialKindID"
    Public Const RealCostPerUnitMT As String = "RealCostPerUnitMT"
    Public Const RealSellingPricePerUnitMT As String = "RealSellingPricePerUnitMT"
    Public Const Rebate As String = "Rebate"
    Public Const RebateCode As String = "RebateCode"
    Public Const SellingCoefficientMT As String = "SellingCoefficientMT"
    Public Const MaterialSellingDataIsWrong As String = "MaterialSellingDataIsWrong"
    Public Const TakeForcedSellingPriceMT As String = "TakeForcedSellingPriceMT"
    Public Const TotalMaterial As String = "TotalMaterial"
    Public Const TotalSellingPriceMT As String = "TotalSellingPriceMT"

    Public Const NewFreeTextField As String = "NewFreeTextField"

    Public Const ProgressStatementItBelongs As String = "ProgressStatementItBelongs"

    Public Const Quantity As String = "Quantity"
    Public Const QuantityInBase As String = "QuantityInBase"
    Public Const QuantityInBaseOfOptions As String = "QuantityInBaseOfOptions"
    Public Const QuantityForSellingPrice As String = "QuantityForSellingPrice"
    Public Const QuantityPerUnit As String = "QuantityPerUnit"

    Public Const Reference As String = "Reference"
    Public Const ReferenceToInternalArticle As String = "ReferenceToInternalArticle"
    Public Const InternalArticleName As String = "InternalArticleName"
    Public Const RowID As String = "RowID"
    Public Const IDInMinutes As String = "IDInMinutes"

    Public Const SellingDataIsWrong As String = "SellingDataIsWrong"

    Public Const SetDepth As String = "SetDepth"
    Public Const SetStatus As String = "SetStatus"
    Public Const SetVisibility As String = "SetVisibility"

    Public Const Supplier As String = "Supplier"

    Public Const TakeForcedSellingPrice As String = "TakeForcedSellingPrice"
    Public Const TaskIndex As String = "TaskIndex"
    Public Const TaskInGantt As String = "TaskInGantt"
    Public Const TotalCost As String = "TotalCost"

    Public Const Unit As String = "Unit"
    Public Const UserDefinedField As String = "UserDefinedField"

    ''' <summary>
    ''' This block is not a mirror of the MT block. CostForTimePerUnit, RealTimePerUnit,
    ''' TimePerBasicUnit, TimePerUnit, TimeRate, TimeUnit, TotalCostForTime and TotalTime have no MT
    ''' twin. CostPerUnitMT and RealCostPerUnitMT have no WF twin. CurrencyWF and CurrencyRateWF sit
    ''' further down rather than here.
    ''' </summary>
    Public Const CalculatedSellingPricePerUnitWF As String = "CalculatedSellingPricePerUnitWF"
    Public Const CoefficientWF As String = "CoefficientWF"
    Public Const CoefficientWFPct As String = "CoefficientWFPct"
    Public Const CostForTimePerUnit As String = "CostForTimePerUnit"
    Public Const CurrencyOfForcedPriceWF As String = "CurrencyOfForcedPriceWF"
    Public Const CurrencyRateOfForcedPriceWF As String = "CurrencyRateOfForcedPriceWF"
    Public Const WorkforceDataIsWrong As String = "WorkforceDataIsWrong"
    Public Const ForcedSellingPricePerUnitWF As String = "ForcedSellingPricePerUnitWF"
    Public Const TimeKindID As String = "TimeKindID"
    Public Const RealSellingPricePerUnitWF As String = "RealSellingPricePerUnitWF"
    Public Const RealTimePerUnit As String = "RealTimePerUnit"
    Public Const SellingCoefficientWF As String = "SellingCoefficientWF"
    Public Const WorkforceSellingDataIsWrong As String = "WorkforceSellingDataIsWrong"
    Public Const TakeForcedSellingPriceWF As String = "TakeForcedSellingPriceWF"
    Public Const TimePerBasicUnit As String = "TimePerBasicUnit"
    Public Const TimePerUnit As String = "TimePerUnit"
    Public Const TimeRate As String = "TimeRate"
    Public Const TimeUnit As String = "TimeUnit"
    Public Const TotalCostForTime As String = "TotalCostForTime"
    Public Const TotalSellingPriceWF As String = "TotalSellingPriceWF"
    Public Const TotalTime As String = "TotalTime"


    Public Const KeepDepths As String = "KeepDepths"

    ''' <summary>
    ''' FullName, KindAndName and NameAndKind each exist with both the MT and the WF suffix, so a
    ''' suffix chosen at run time lands on a real key, for example "FullName" &amp; "WF" gives
    ''' FullNameWF.
    ''' </summary>
    Public Const FullNameMT As String = "FullNameMT"
    Public Const FullNameWF As String = "FullNameWF"

    Public Const KindAndNameMT As String = "KindAndNameMT"
    Public Const KindAndNameWF As String = "KindAndNameWF"

    Public Const NameAndKindMT As String = "NameAndKindMT"
    Public Const NameAndKindWF As String = "NameAndKindWF"


    Public Const CurrencyWF As String = "CurrencyWF"
    Public Const FamilyValue As String = "FamilyValue"
    Public Const FamilyText As String = "FamilyText"
    Public Const IDInArticles As String = "IDInArticles"
    Public Const SetOfFields As String = "SetOfFields"

    ''' <summary>
    ''' In this block the PL suffix appears on TotalTimePL, TotalCostPL and CurrencyPL, with
    ''' CurrencyRatePL and CostPerUnitPL further down; the other keys here carry no suffix.
    ''' </summary>
    Public Const PlannerKindID As String = "PlannerKindID"
    Public Const Instruction As String = "Instruction"
    Public Const NoEscalation As String = "NoEscalation"
    Public Const Curve As String = "Curve"
    Public Const StartPeriod As String = "StartPeriod"
    Public Const Duration As String = "Duration"
    Public Const TotalTimePL As String = "TotalTimePL"
    Public Const TotalCostPL As String = "TotalCostPL"
    Public Const PlannerDataIsWrong As String = "PlannerDataIsWrong"
    Public Const CurrencyPL As String = "CurrencyPL"

    Public Const TotalTimePerUnit As String = "TotalTimePerUnit"
    Public Const TotalCostPerUnit As String = "TotalCostPerUnit"
    Public Const TotalCostPerUnitEstCur As String = "TotalCostPerUnitEstCur"

    Public Const CurrencyRateWF As String = "CurrencyRateWF"
    Public Const CurrencyRatePL As String = "CurrencyRatePL"
    Public Const CostOnly As String = "CostOnly"
    Public Const FixedRateOrFactor As String = "FixedRateOrFactor"
    Public Const Guid As String = "Guid"
    Public Const CostPerUnitPL As String = "CostPerUnitPL"
    Public Const PublicCost As String = "PublicCost"
    Public Const CostAfterRebate As String = "CostAfterRebate"
    Public Const GrossTime As String = "GrossTime"

    Public Const QuantityInMinutes As String = "QuantityInMinutes"
    Public Const QuantityInOptions As String = "QuantityInOptions"

    ''' <summary>
    ''' These constants have no As clause; a Const without one takes the type of its initializer, so
    ''' each is still a String.
    ''' </summary>
    Public Const SumGroupQuantities = "SumGroupQuantities"
    Public Const SetImage = "SetImage"
    Public Const SpecialHandling = "SpecialHandling"
    Public Const WorkbookID = "WorkbookID"
    Public Const SumOfReferencesCore = "SumOfReferencesCore"
    Public Const SumOfReferencesAll = "SumOfReferencesAll"
    ''' <summary>
    ''' Unlike every other key in HC, this value is upper case and so differs from its identifier. A
    ''' case-sensitive comparison against "SynchronizeWhenUnique" would not match it, so refer to
    ''' the constant rather than retyping the name.
    ''' </summary>
    Public Const SynchronizeWhenUnique = "SYNCHRONIZEWHENUNIQUE"

    Public Const SumForced = "SumForced"
    Public Const TotalQuantityPerUnit = "TotalQuantityPerUnit"
    Public Const TotalQuantity = "TotalQuantity"
    Public Const VariableName = "VariableName"
    Public Const VariableText = "VariableText"
    Public Const VariableValue = "VariableValue"
    Public Const VariableBlob = "VariableBlob"
    Public Const ColumnXLFormula = "ColumnXLFormula"

End Class
''' <summary>
''' Values are markers wrapped in '#', except three. TechDoc_ has no '#' at all, while Macro_ and
''' FileToEstimate_ open with '#' but end in '_'. Several values differ from their identifiers: WBS
''' is "#BOQ#", FileToEstimate_ is "#FILETO#_", and BookMarks is stored upper case. The identifier
''' is therefore no guide to the stored text.
''' </summary>
Public Class Blobs
    Public Const MinutesOverview As String = "#MinutesOverview#"
    Public Const NomenOverview As String = "#NomenOverview#"
    Public Const WBSMinutesOverview As String = "#WBSMinutesOverview#"
    Public Const GanttOverview As String = "#GanttOverview#"
    Public Const RepartitionCurves As String = "#RepartitionCurves#"
    Public Const WBSBOQ_Formatted As String = "#WBSBOQ_Formatted#"
    Public Const GANTT As String = "#GANTT#"
    Public Const BookMarks As String = "#BOOKMARKS#"
    Public Const TOPDOWNTPMAPFILE As String = "#TOPDOWNTPMAPFILE#"
    Public Const WBS As String = "#BOQ#"
    Public Const Overhead As String = "#OVERHEAD#"
    Public Const OriginalBoQ As String = "#ORIGINALBOQ#"
    ''' <summary>
    ''' The three keys ending in '_' leave room for appended text. For example "#MACRO#_" &amp;
    ''' "Init" gives "#MACRO#_Init", which still starts with the marker, so a StartsWith test on the
    ''' constant matches every key built that way.
    ''' </summary>
    Public Const TechDoc_ As String = "TechDoc_"
    Public Const Macro_ As String = "#MACRO#_"
    Public Const FileToEstimate_ As String = "#FILETO#_"
    Public Const DatabaseOfEstimateTree As String = "#DatabaseOfEstimateTree#"
End Class

''' <summary>
''' Each value equals its identifier, so a profile item is named by the constant or by the same
''' literal interchangeably.
''' </summary>
Public Class PI ' PI : Profile Items
    Public Const Breakdown As String = "Breakdown"   ' No Linked Objects calculated out of other workbooks
    Public Const Links As String = "Links"   ' No Links out of or in
    Public Const Model As String = "Model"
    Public Const Numbering As String = "Numbering"
    Public Const Prefix As String = "Prefix"
    Public Const Scenarios As String = "Scenarios"   ' No Scenarios
    Public Const Sharing As String = "Sharing"
    Public Const TechDoc As String = "TechDoc"  ' WBS can not see LINK FOR TechDoc
    Public Const TechDocEditing As String = "TechDocEditing"  ' Can not Edit Documentation in Screen, can still import or delete
    Public Const Versions As String = "Versions" ' No Versions

    Public Const GlobalVars As String = "GlobalVars"
    Public Const GlobalVarsDisplay As String = "GlobalVarsDisplay"
    Public Const ForcedSellingWBS As String = "ForcedSellingWBS"
    Public Const ForcedSellingMinutes As String = "ForcedSellingMinutes"
    Public Const Permissions As String = "Permissions" '  No Access to permission Tab
    Public Const SetAsOption As String = "SetAsOption" ' Set As Option
    Public Const SetByTotal As String = "SetByTotal"
    Public Const ProjectData As String = "ProjectData"
    Public Const EditReport As String = "EditReport" ' Can Not Export nor Import in Reports
    Public Const ShowHide As String = "ShowHide"

    Public Const Languages As String = "Languages" ' No acces to Languages
    Public Const Miscellaneous As String = "Miscellaneous" ' No acces to Miscellaneous
    Public Const ExportFormulas As String = "ExportFormulas"
    Public Const ExportAllColumns As String = "ExportAllColumns" ' Gives you the right to export All Hidden Columns/Columns outside tabs
    Public Const EditMode As String = "EditMode" ' Gives user the ability to switch to Edit Mode
    Public Const TruePlanning As String = "TruePlanning" ' Gives you the ability to switch to TruePlanning 

    ''' <summary>
    ''' Macro, request and event rights are split into separate keys: Macros for the tab, RunMacros
    ''' against EditMacros, and RunRequests against EditRequests. Each is a distinct string and has
    ''' to be named on its own wherever these rights are read or written.
    ''' </summary>
    Public Const Macros As String = "Macros" ' Macros Tab Disabled
    Public Const RunMacros As String = "RunMacros"  ' RunMacros
    Public Const EditMacros As String = "EditMacros"  ' ImportMacros, ExportMacros
    Public Const RunRequests As String = "RunRequests"   ' Execute Requests
    Public Const EditRequests As String = "EditRequests"  ' Import Requests, Export Requests, Delete Requests
    Public Const EditEvents As String = "EditEvents" ' Export Events
    Public Const ExcelMacros As String = "ExcelMacros" ' Can Not Access to ANY Excel Macros
    Public Const BuiltInFunctions As String = "BuiltInFunctions" ' No ActivateMacro or DeactivateMacro in Macro Textboxes

    Public Const CreateAndEditCashCurves As String = "CreateAndEditCashCurves"
    Public Const ExportOverhead As String = "ExportOverhead" ' Can Not Export Oberhead Sheet
    Public Const StorePassword As String = "StorePassword"
    Public Const Roundings As String = "Roundings"
    Public Const DbaseSettings As String = "DbaseSettings" ' No Database Settings
    Public Const DisplayOptions As String = "DisplayOptions" ' No DisplayOptions Tab in Options
    Public Const EditingOptions As String = "EditingOptions" ' No EditingOptions Tab in Options
    Public Const VAT As String = "VAT" ' No Acces To VAT 

    Public Const Curves As String = "Curves" ' No Access to Curves
    Public Const PageSettings As String = "PageSettings"  ' No Access to PageSettings
    Public Const ImportOverheadSheets As String = "ImportOverheadSheets"
    Public Const EditAnalyticalReportsAndDataSources As String = "EditAnalyticalReportsAndDataSources"

    Public Const TaskHandling As String = "TaskHandling" ' You can not Create/Delete Tasks
    Public Const NotFrozenVersion As String = "NotFrozenVersion" ' Allows To Force Do not Freeze Version
    Public Const NotOldVersion As String = "NotOldVersion" ' Can not select old versions
    Public Const Edit As String = "Edit"
    Public Const Formatting As String = "Formatting" ' Can Not Change Formatting Options
    Public Const RowHandling As String = "RowHandling" ' Can not CreateRow or Delete Rows, CreateSet , DeleteSet
    Public Const EditGlobal As String = "EditGlobal" ' Global is locked in Edit Mode, Can not activate or Deactivate It
    Public Const FormattingGlobal As String = "FormattingGlobal" ' Global Formatting Tab is Locked
    Public Const FormattingDesc As String = "FormattingDesc" ' 'FreeText Lines Formatting is greyed
    Public Const FormattingTree As String = "FormattingTree" ' Can not change tree Style

    Public Const RowHandlingMinutes As String = "RowHandlingMinutes" ' Can not CreateRow or Delete Rows, CreateSet , DeleteSet
    Public Const EditAndFormatting As String = "EditAndFormatting"
    Public Const EditGlobalMinutes As String = "EditGlobalMinutes"

    Public Const EditWord As String = "EditWord"
    Public Const EditWorkbook As String = "EditWorkbook" ' Can not Create New Workbook
    Public Const OpenWorkbook As String = "OpenWorkbook" ' Can not Open Workbook
    Public Const OpenWord As String = "OpenWord" ' Can not Open Word

    Public Const Admin As String = "Admin" ' Give Total Access To Everything
    Public Const User As String = "User" ' Lock Everything

End Class
''' <summary>
''' Each value equals its identifier; the keys cover the kinds of custom data a category can carry,
''' from rates, costs and factors to defaults and period settings.
''' </summary>
Public Class PC ' PC: Profile Custom Data for Categories

    Public Const Mnemonics As String = "Mnemonics"

    Public Const Definition As String = "Definition"

    Public Const Rates As String = "Rates"

    Public Const Costs As String = "Costs"
    Public Const Selling As String = "Selling"
    Public Const Negotiation As String = "Negotiation"
    Public Const Efficiency As String = "Efficiency"
    Public Const CostFactor As String = "CostFactor"
    Public Const SellingFactor As String = "SellingFactor"
    Public Const SlaveList As String = "SlaveList"
    Public Const Defaults As String = "Defaults"
    Public Const UnitOfTheList As String = "UnitOfTheList"
    Public Const StartDate As String = "StartDate"
    Public Const NrOfPeriods As String = "NrOfPeriods"
    Public Const MarketCoefficients As String = "MarketCoefficients"

End Class
''' <summary>
''' Every value begins with "SYS_". The mixed capitalisation, such as SYS_LANG_REPORT and
''' SYS_REPORT_PATH beside SYS_Lang_UI, is part of each value, so keys should come from these
''' constants to match exactly.
''' </summary>
Public Class GLV  ' GLV: Global Variables

    Public Const SYS_Lang_UI As String = "SYS_Lang_UI"
    Public Const SYS_VAT_Rate As String = "SYS_VAT_Rate"
    Public Const SYS_TotalCost As String = "SYS_TotalCost"
    Public Const SYS_TotalSellingPrice As String = "SYS_TotalSellingPrice"
    Public Const SYS_TotalSellingPriceAfterCOFFactors As String = "SYS_TotalSellingPriceAfterCOFFactors"
    Public Const SYS_LANG_REPORT As String = "SYS_LANG_REPORT" ' Language for the Final Report
    Public Const SYS_Lang_Settings As String = "SYS_Lang_Settings" ' Language to use in settings
    Public Const SYS_FilePath As String = "SYS_FilePath"
    Public Const SYS_FileName As String = "SYS_FileName"
    Public Const SYS_UserName As String = "SYS_UserName"
    Public Const SYS_UserNameOfParents As String = "SYS_UserNameOfParents"  ' Can be Empty ot Have One or several lines
    Public Const SYS_Diff_Target_Value As String = "SYS_Diff_Target_Value"
    Public Const SYS_Anomaly_Met As String = "SYS_Anomaly_Met"  ' Yes/No indicates a Difference of more than 1 cent between Selling Price and Cost
    Public Const SYS_Refresh_Needed As String = "SYS_Refresh_Needed"
    Public Const SYS_MustCalc_SellPrice As String = "SYS_MustCalc_SellPrice" ' Automaticaly calc Selling prices of groups and costs
    Public Const SYS_Version_Num As String = "SYS_Version_Num"
    Public Const SYS_Version_Letter As String = "SYS_Version_Letter"
    Public Const SYS_Progress_Statement As String = "SYS_Progress_Statement" ' SortOrder For periods & Progress Statements
    Public Const SYS_Version_Frozen As String = "SYS_Version_Frozen"
    Public Const SYS_DiffInducedByForcedMinutes As String = "SYS_DiffInducedByForcedMinutes"
    Public Const SYS_DiffInducedByForcedWBS As String = "SYS_DiffInducedByForcedWBS"
    Public Const SYS_CompensatedInMinutes As String = "SYS_CompensatedInMinutes"
    Public Const SYS_CompensatedInWBS As String = "SYS_CompensatedInWBS"
    Public Const SYS_CompensationFactorInMinutes As String = "SYS_CompensationFactorInMinutes"
    Public Const SYS_Date_Of_Current_Version As String = "SYS_Date_Of_Current_Version"
    Public Const SYS_File_Creation_Date As String = "SYS_File_Creation_Date"
    Public Const SYS_TopDown_Hours As String = "SYS_TopDown_Hours"
    Public Const SYS_TopDown_CostOfLabor As String = "SYS_TopDown_CostOfLabor"
    Public Const SYS_TopDown_CostOfNonLabor As String = "SYS_TopDown_CostOfNonLabor"
    Public Const SYS_TopDown_TotalCost As String = "SYS_TopDown_TotalCost"
    Public Const SYS_ProfileType As String = "SYS_ProfileType"
    Public Const SYS_ProfileID As String = "SYS_ProfileID"
    ''' <summary>
    ''' The value is a composite format string. String.Format(GLV.SYS_PathToDatabases_, "MATERIAL")
    ''' gives "SYS_PathToDatabases_MATERIAL"; using the constant unformatted leaves the literal
    ''' "{0}" in the key.
    ''' </summary>
    Public Const SYS_PathToDatabases_ As String = "SYS_PathToDatabases_{0}"  ' {0}=MATERIAL or WORKFORCE
    Public Const SYS_EstimateHasOptions As String = "SYS_EstimateHasOptions"
    Public Const SYS_CurrentProgressNumber As String = "SYS_CurrentProgressNumber"
    Public Const SYS_CurrentProgressIndex As String = "SYS_CurrentProgressIndex"
    Public Const SYS_Prevent_From_Merging As String = "SYS_Prevent_From_Merging"
    Public Const SYS_Is_Temp_File As String = "SYS_Is_Temp_File"
    Public Const SYS_Gantt_StartDate As String = "SYS_Gantt_StartDate"
    Public Const SYS_Gantt_EndDate As String = "SYS_Gantt_EndDate"
    Public Const SYS_AD_Group As String = "SYS_AD_Group"
    Public Const SYS_Current_Sharing_Level As String = "SYS_Current_Sharing_Level"
    Public Const SYS_Sharing_Transparency_Mode As String = "SYS_Sharing_Transparency_Mode"
    Public Const SYS_Status_Bar_Custom_Label As String = "SYS_Status_Bar_Custom_Label"

    Public Const SYS_CostFromPlanner As String = "SYS_CostFromPlanner"  ' 0=No, 1=TotalCosts, 2=CostPerUnit
    Public Const SYS_NameOfParents As String = "SYS_NameOfParents"
    Public Const SYS_NameOfChild As String = "SYS_NameOfChild"
    Public Const SYS_REPORT_PATH As String = "SYS_REPORT_PATH"
    Public Const SYS_REPORT_NAME As String = "SYS_REPORT_NAME"


    ''' <summary>
    ''' The identifier says Shows but the value says has. A search for the identifier text will not
    ''' find this variable; only "SYS_WBS_has_NA_In_Selling_Prices" matches.
    ''' </summary>
    Public Const SYS_WBS_Shows_NA_In_Selling_Prices As String = "SYS_WBS_has_NA_In_Selling_Prices"
    ''' <summary>
    ''' These three lack an As clause and take String from their literals.
    ''' </summary>
    Public Const SYS_Currency_Of_Parent_Estimate = "SYS_Currency_Of_Parent_Estimate"
    Public Const SYS_Currency_Of_Estimate = "SYS_Currency_Of_Estimate"
    Public Const SYS_Active_Scenario_Name = "SYS_Active_Scenario_Name"

End Class

''' <summary>
''' The two TakeForcedSellingPrice keys carry a MATERIAL_ or WORKFORCE_ prefix. That keeps them
''' distinct from HC.TakeForcedSellingPriceMT and HC.TakeForcedSellingPriceWF, whose values are
''' different strings.
''' </summary>
Public Class CID ' Internal Columns of a Data Table

    Public Const MATERIAL_TakeForcedSellingPrice As String = "MATERIAL_TakeForcedSellingPrice"  ' Not seen in CoForm
    Public Const WORKFORCE_TakeForcedSellingPrice As String = "WORKFORCE_TakeForcedSellingPrice"  ' Not seen in CoForm
    ''' <summary>
    ''' The value has a leading underscore and no other prefix, and no other constant in this file
    ''' shares it.
    ''' </summary>
    Public Const WBS_Owner As String = "_Owner"   ' Used to Say if it's a Header or not in WBS

End Class
''' <summary>
''' Each value is a field name with an '@' prefix, the named-parameter form used in SQL command
''' text. Apart from TheUserName, each matches an HC key: PARNM.Reference is HC.Reference with '@'
''' in front.
''' </summary>
Public Class PARNM ' Parameter Names
    Public Const RowID As String = "@RowID"
    Public Const Reference As String = "@Reference"
    Public Const Description As String = "@Description"
    Public Const Family As String = "@Family"
    Public Const Manufacturer As String = "@Manufacturer"
    Public Const UserDefinedField As String = "@UserDefinedField"
    Public Const TheUserName As String = "@TheUserName"
End Class

''' <summary>
''' Values equal identifiers, including the lower-case x of xTendedFieldData and the Rebates_ prefix
''' on two tables. TN.GlobalVars and PI.GlobalVars share the value "GlobalVars", so the string alone
''' does not tell a table name from a profile item.
''' </summary>
Public Class TN ' Table Names

    Public Const Articles As String = "Articles"
    Public Const ColumnsDataMT As String = "ColumnsDataMT"
    Public Const ColumnsDataWF As String = "ColumnsDataWF"
    Public Const FieldNames As String = "FieldNames"
    Public Const SettingsTable As String = "SettingsTable"
    Public Const Suppliers As String = "Suppliers"
    Public Const TreeTable As String = "TreeTable"
    Public Const xTendedFieldData As String = "xTendedFieldData"
    Public Const ArticlesView As String = "ArticlesView"
    Public Const GroupsView As String = "GroupsView"
    Public Const Rebates As String = "Rebates"
    Public Const Rebates_Header As String = "Rebates_Header"
    Public Const Rebates_SettingsTable As String = "Rebates_SettingsTable"

    Public Const BoQ As String = "BoQ"
    Public Const DataBoQFreeCols As String = "DataBoQFreeCols"
    Public Const Currency As String = "Currency"
    Public Const DataMinutesExtended As String = "DataMinutesExtended"
    Public Const DataMinutesMT As String = "DataMinutesMT"
    Public Const DataMinutesWF As String = "DataMinutesWF"

    Public Const Environ As String = "Environ"
    Public Const GlobalOptions As String = "GlobalOptions"
    Public Const Material As String = "Material"
    Public Const MinColsDefinition As String = "MinColsDefinition"
    Public Const MinColsFormatting As String = "MinColsFormatting"

    Public Const Minutes As String = "Minutes"
    Public Const Workforce As String = "Workforce"
    Public Const LocalVars As String = "LocalVars"
    Public Const Groups As String = "Groups"
    Public Const ArticlesInGroups As String = "ArticlesInGroups"
    Public Const GlobalVars As String = "GlobalVars"
    Public Const QDVPublishedDatabases As String = "QDVPublishedDatabases"

End Class

''' <summary>
''' Most values carry a BOQ prefix. RowID and ProgressStatementItBelongs do not, and they equal the
''' HC keys of the same name, so those columns are spelt the same whichever class supplies them.
''' </summary>
Public Class BoQFN ' Field Names for BoQ and Minutes Tables

    Public Const RowID As String = "RowID"
    Public Const BOQHexIndex As String = "BOQHexIndex"

    Public Const ProgressStatementItBelongs As String = "ProgressStatementItBelongs"

    Public Const BOQPosOnScreen As String = "BOQPosOnScreen"
    Public Const BOQLabel As String = "BOQLabel"
    Public Const BOQDescription As String = "BOQDescription"
    Public Const BOQUnit As String = "BOQUnit"
    Public Const BOQQuantity As String = "BOQQuantity"
    Public Const BOQIsAMinute As String = "BOQIsAMinute"
    Public Const BOQDataMemo As String = "BOQDataMemo"
    Public Const BOQLinkedToParent As String = "BOQLinkedToParent"
    Public Const BOQDataIsWrong As String = "BOQDataIsWrong"
    Public Const BOQSellingDataIsWrong As String = "BOQSellingDataIsWrong"
    Public Const BOQColumnInExcel As String = "BOQColumnInExcel"
    Public Const BOQGuid As String = "BOQGuid"

End Class

''' <summary>
''' Every value here except TaskInWBS equals an HC key of the same name, such as HC.Guid,
''' HC.SetDepth and HC.QuantityPerUnit, so either class yields the same column name for those.
''' </summary>
Public Class MinFN ' Field Names for BoQ and Minutes Tables

    Public Const ReferenceToInternalArticle As String = "ReferenceToInternalArticle"
    Public Const QuantityPerUnit As String = "QuantityPerUnit"
    Public Const SetDepth As String = "SetDepth"

    Public Const InternalArticleName As String = "InternalArticleName"
    Public Const TaskInWBS As String = "TaskInWBS"
    Public Const Guid As String = "Guid"

End Class

''' <summary>
''' This class, DataMinutesExtendedFN and XTendedFieldDataFN share NumericValues, TextValue and
''' Anydocument. They differ in their IDIn key (IDInBoQ, IDInMinutes, IDInArticles), and only this
''' one has UseWhat.
''' </summary>
Public Class DataBoQFreeColsFN ' Field Names for Fields tables linked to Fields
    ''' <summary>
    ''' Spelt ColumnID here but ColumnId in the other two classes; the strings are unequal under a
    ''' case-sensitive comparison.
    ''' </summary>
    Public Const ColumnID As String = "ColumnID"
    Public Const IDInBoQ As String = "IDInBoQ"
    Public Const UseWhat As String = "UseWhat"
    Public Const NumericValues As String = "NumericValues"
    Public Const TextValue As String = "TextValue"
    Public Const Anydocument As String = "Anydocument"
End Class

Public Class DataMinutesExtendedFN ' Field Names for Fields tables linked to Fields
    Public Const ColumnId As String = "ColumnId"
    Public Const IDInMinutes As String = "IDInMinutes"
    Public Const NumericValues As String = "NumericValues"
    Public Const TextValue As String = "TextValue"
    Public Const Anydocument As String = "Anydocument"
End Class

Public Class XTendedFieldDataFN ' Field Names for Fields tables linked to Fields
    Public Const ColumnId As String = "ColumnId"
    Public Const IDInArticles As String = "IDInArticles"
    Public Const NumericValues As String = "NumericValues"
    Public Const TextValue As String = "TextValue"
    Public Const Anydocument As String = "Anydocument"
End Class

''' <summary>
''' Values are upper case and wrapped in '#', the same form as most Blobs markers, but none of them
''' equals a Blobs value.
''' </summary>
Public Class PrivateSN ' Private  Setting Names
    Public Const FileVersion As String = "#FILEVERSION#"
    Public Const RebatesVersion As String = "#REBATESVERSION#"
    Public Const RebatesDate As String = "#REBATESDATE#"
    Public Const ManufacturerCode As String = "#MANUFACTURERCODE#"
    Public Const TreeStructureBoundOn As String = "#TREESTRUCTUREBOUNDON#"
    Public Const UseTreeShortFormat As String = "#USETREESHORTFORMAT#"
    Public Const ManageDatabase As String = "#MANAGEDATABASE#"
    Public Const MapNegotiationOnMaterial As String = "#MAPNEGOTIATIONONMATERIAL#"
    Public Const MapEfficiencyOnWorkforce As String = "#MAPEFFICIENCYONWORKFORCE#"
End Class

''' <summary>
''' Every constructor passes the number to CommonFunctions.GetError for the message text and then
''' stores the number. ErrorNumber therefore returns the number exactly as passed, independent of
''' how the message reads.
''' </summary>
Public Class QDAPIException
    Inherits System.ApplicationException

    ''' <summary>
    ''' The members of both enums are Integer-valued. One can be passed straight to a constructor's
    ''' ErrorNumber parameter, or to ContainsErrorNumber, which takes Object.
    ''' </summary>
    Public Enum Err
        RoundingError = 30098
    End Enum

    Public Enum ERROR_ADDRESS
        LINE_DOESNT_EXIST = 30035
        STOP_CALCULATION = 30206
    End Enum

    ''' <summary>
    ''' These start at their defaults: 0, Nothing, 0 and 0. Only _ErrorNumber is set by a
    ''' constructor; the other three change only through their properties.
    ''' </summary>
    Private _ErrorNumber As Integer
    Private _TaskIndex As String
    Private _LineNumber As Integer
    Private _RowID As Long

    ''' <summary>
    ''' Will provide a message Build with the corresponding Error Number
    ''' </summary>
    ''' <param name="ErrorNumber"></param>
    ''' <remarks></remarks>
    Public Sub New(ErrorNumber As Integer)
        ' A VB constructor must call MyBase.New first, so the message is computed inline from the
        ' number before _ErrorNumber is assigned.
        MyBase.New(CommonFunctions.GetError(ErrorNumber))
        _ErrorNumber = ErrorNumber
    End Sub

    ''' <summary>
    ''' Will provide a message with the corresponding Error Number plus an Error Text
    ''' </summary>
    ''' <param name="ErrorNumber">The Error Number</param>
    ''' <param name="ErrorText">And a complementary information added to error Message</param>
    ''' <remarks></remarks>
    Public Sub New(ErrorNumber As Integer, ErrorText As String)
        ' ErrorText goes on a new line after the looked-up message only when non-empty. In VB,
        ' Nothing <> "" is False, so Nothing adds no line, just as an empty string does.
        MyBase.New(CommonFunctions.GetError(ErrorNumber) & If(ErrorText <> "", (vbCrLf & ErrorText), ""))
        _ErrorNumber = ErrorNumber
    End Sub

    ''' <summary>
    ''' Contains the original Error that triggered the QDAPIEXception.
    ''' </summary>
    ''' <param name="ErrorNumber"></param>
    ''' <param name="Inner">Original error</param>
    ''' <remarks></remarks>
    Public Sub New(ErrorNumber As Integer, Inner As Exception)
        ' The message is the looked-up text alone. Inner becomes InnerException, which is the link
        ' ContainsErrorNumber follows.
        MyBase.New(CommonFunctions.GetError(ErrorNumber), Inner)
        _ErrorNumber = ErrorNumber
    End Sub

    ''' <summary>
    ''' Contains the original Error that triggered the QDAPIEXception.
    ''' </summary>
    ''' <param name="ErrorNumber"></param>
    ''' <param name="ErrorText">ErrorText is Inserted in the Error Message for localization purpose (ErrorMessage can contain {0} )</param>
    ''' <param name="Inner">Original error</param>
    ''' <remarks></remarks>
    Public Sub New(ErrorNumber As Integer, ErrorText As String, Inner As Exception)
        ' Unlike the two-argument overload, ErrorText is substituted for {0} in the looked-up
        ' message rather than appended. A message "Cannot open {0}" with ErrorText "a.xml" becomes
        ' "Cannot open a.xml". A message without {0} drops ErrorText entirely, and one with stray
        ' braces makes String.Format throw FormatException before this exception exists.
        MyBase.New(String.Format(CommonFunctions.GetError(ErrorNumber), ErrorText), Inner)
        _ErrorNumber = ErrorNumber
    End Sub

    ''' <summary>
    ''' Read-only: the number can only be supplied through a constructor.
    ''' </summary>
    Public ReadOnly Property ErrorNumber As Integer
        Get
            Return _ErrorNumber
        End Get
    End Property

    ''' <summary>
    ''' Determines if ErrorNumber of QDAPIException or their corresponding inner QDAPIException contains a precise errorNumber
    ''' </summary>
    ''' <param name="ErrorNumber"></param>
    ''' <returns></returns>
    Public Function ContainsErrorNumber(ErrorNumber As Object) As Boolean
        ' Walks the chain starting with this instance, comparing each link's ErrorNumber, and
        ' descends only while InnerException is itself a QDAPIException. For example, 30206
        ' wrapping an IOException that wraps 30035 returns True for 30206 but False for 30035,
        ' because the walk stops at the IOException.
        Dim ex As QDAPIException = Me
        Do
            ' The parameter is Object, so under Option Strict Off this comparison is late-bound; a
            ' boxed enum member compares by its Integer value.
            If ex.ErrorNumber = ErrorNumber Then Return True
            If ex.InnerException Is Nothing Then Return False
            If TypeOf ex.InnerException Is QDAPIException Then
                ex = DirectCast(ex.InnerException, QDAPIException)
            Else
                ' A non-QDAPIException inner leaves the loop for the final Return False, and
                ' anything nested beneath it is never examined.
                Exit Do
            End If
        Loop
        Return False
    End Function

    ''' <summary>
    ''' TaskIndex, LineNumber and RowID are not set by any constructor. The code that throws has to
    ''' assign them, and otherwise readers get Nothing or 0.
    ''' </summary>
    Public Property TaskIndex As String
        Get
            Return _TaskIndex
        End Get
        Set(value As String)
            _TaskIndex = value
        End Set
    End Property

    ''' <summary>
    ''' Declared without an access modifier, which for a property in a class means Public, so it is
    ''' exposed like its neighbours.
    ''' </summary>
    Property LineNumber As Integer
        Get
            Return _LineNumber
        End Get
        Set(value As Integer)
            _LineNumber = value
        End Set
    End Property

    ''' <summary>
    ''' RowID is Long, unlike the Integer LineNumber, so a row id beyond Integer range is stored
    ''' without overflow.
    ''' </summary>
    Public Property RowID As Long
        Get
            Return _RowID
        End Get
        Set(value As Long)
            _RowID = value
        End Set
    End Property


End Class
End Namespace
