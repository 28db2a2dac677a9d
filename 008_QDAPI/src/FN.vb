Option Explicit On
Namespace QDAPI
''' <summary>
''' The values are the exact field-name strings, and some differ from their constant names. Consts
''' are copied into the assemblies that use them, so a changed value reaches callers only after they
''' are rebuilt.
''' </summary>
Public Class FN
    ''' <summary>
    ''' Each member is a String constant and therefore implicitly Shared, so callers read it as
    ''' FN.AlterDate with no instance. Being a compile-time constant, it can also serve as a Select
    ''' Case label or an attribute argument.
    ''' </summary>
    Public Const AlterDate As String = "AlterDate"
    Public Const ArticleDate As String = "ArticleDate"
    Public Const CalculatedSellingPricePerUnit As String = "CalculatedSellingPricePerUnit"
    Public Const CostPerUnit As String = "CostPerUnit"
    Public Const CurrencyOfForcedPrice As String = "CurrencyOfForcedPrice"
    Public Const CurrencyRateOfForcedPrice As String = "CurrencyRateOfForcedPrice"
    ''' <summary>
    ''' DatabaseSource and DatabasePath hold different strings from FORCED_DATABASE_SOURCE and
    ''' FORCED_DATABASE_PATH further down. A value stored under one pair is not found by a lookup
    ''' with the other pair.
    ''' </summary>
    Public Const DatabasePath As String = "DatabasePath"
    Public Const DatabaseSource As String = "DatabaseSource"
    ''' <summary>
    ''' "DataIsWrong" is the ending of "SellingDataIsWrong", "WBS_CostDataIsWrong" and
    ''' "WBS_SellingDataIsWrong". An EndsWith or Contains test on this value therefore matches all
    ''' four, and only an exact comparison singles it out.
    ''' </summary>
    Public Const DataIsWrong As String = "DataIsWrong"
    Public Const Description As String = "Description"
    Public Const EncodingFreeNumField As String = "EncodingFreeNumField"
    Public Const Family As String = "Family"
    ''' <summary>
    ''' ForcedSellingPricePerUnit and WBS_ForcedSellingPricePerUnit differ only by the "WBS_" prefix
    ''' inside the value, so they are two separate keys.
    ''' </summary>
    Public Const ForcedSellingPricePerUnit As String = "ForcedSellingPricePerUnit"
    Public Const FreeField As String = "FreeField"
    ''' <summary>
    ''' The six FutureUse values differ only in their final digit. Concatenating "FutureUse" with a
    ''' number from 1 to 6 yields exactly the same strings as these constants.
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
    ''' <summary>
    ''' "LineNumber" is the tail of ProgressLineNumber's value further down, so a suffix test on
    ''' this constant also matches that one.
    ''' </summary>
    Public Const LineNumber As String = "LineNumber"
    Public Const LineSellingPricePerUnit As String = "LineSellingPricePerUnit"
    Public Const LineSellingTotalPrice As String = "LineSellingTotalPrice"
    Public Const LockedStatus As String = "LockedStatus"
    Public Const Manufacturer As String = "Manufacturer"
    ''' <summary>
    ''' "EmbeddedExcel" is the start of "EmbeddedExcelNeedsCalc". A StartsWith test on EmbeddedExcel
    ''' also matches that constant, so telling them apart needs an exact comparison.
    ''' </summary>
    Public Const EmbeddedExcel As String = "EmbeddedExcel"
    Public Const EmbeddedWord As String = "EmbeddedWord"
    Public Const EmbeddedExcelNeedsCalc As String = "EmbeddedExcelNeedsCalc"
    ''' <summary>
    ''' The MATERIAL_ and WORKFORCE_ prefixes are part of the stored strings. "MATERIAL_TotalCost",
    ''' "WORKFORCE_TotalCost", "WBS_TotalCost" and plain "TotalCost" are therefore four distinct
    ''' keys, even though all of them end in "TotalCost".
    ''' </summary>
    Public Const MATERIAL_KindID As String = "MATERIAL_KindID"
    Public Const MATERIAL_RealSellingPricePerUnit As String = "MATERIAL_RealSellingPricePerUnit"
    Public Const MATERIAL_TotalCost As String = "MATERIAL_TotalCost"
    Public Const NewFreeTextField As String = "NewFreeTextField"
    Public Const ProgressStatementItBelongs As String = "ProgressStatementItBelongs"
    ''' <summary>
    ''' "Quantity" begins seven other mixed-case values, such as QuantityInBase, QuantityPerUnit and
    ''' QuantityInMinutes, so a prefix match on it picks up eight constants. Under a
    ''' case-insensitive match, QUANTITY_FACTOR and QUANTITY_FOR_EVALUATION_WBS are caught as well.
    ''' </summary>
    Public Const Quantity As String = "Quantity"
    ''' <summary>
    ''' "QuantityInBase" is also the start of the two values that follow it. These three differ only
    ''' in their trailing text.
    ''' </summary>
    Public Const QuantityInBase As String = "QuantityInBase"
    Public Const QuantityInBaseOfOptions As String = "QuantityInBaseOfOptions"
    Public Const QuantityInBaseFromHat As String = "QuantityInBaseFromHat"
    Public Const QuantityForSellingPrice As String = "QuantityForSellingPrice"
    Public Const QuantityPerUnit As String = "QuantityPerUnit"
    Public Const Reference As String = "Reference"
    Public Const ReferenceToInternalArticle As String = "ReferenceToInternalArticle"
    Public Const InternalArticleName As String = "InternalArticleName"
    Public Const RowID As String = "RowID"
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
    ''' WORKFORCE_TotalTime and WORKFORCE_TimeRate have no MATERIAL_ counterpart here. The MATERIAL_
    ''' prefix covers three keys and the WORKFORCE_ prefix covers five.
    ''' </summary>
    Public Const WORKFORCE_KindID As String = "WORKFORCE_KindID"
    Public Const WORKFORCE_RealSellingPricePerUnit As String = "WORKFORCE_RealSellingPricePerUnit"
    Public Const WORKFORCE_TotalCost As String = "WORKFORCE_TotalCost"
    Public Const WORKFORCE_TotalTime As String = "WORKFORCE_TotalTime"
    Public Const WORKFORCE_TimeRate As String = "WORKFORCE_TimeRate"
    ''' <summary>
    ''' KeyInGantt and TextInGantt mirror KeyInWBS and TextInWBS below. Each value differs from its
    ''' mirror only in the final word, "Gantt" versus "WBS".
    ''' </summary>
    Public Const KeyInGantt As String = "KeyInGantt"
    Public Const TextInGantt As String = "TextInGantt"
    Public Const Percent As String = "Percent"
    Public Const KeyInWBS As String = "KeyInWBS"
    Public Const TextInWBS As String = "TextInWBS"
    Public Const KeepDepths As String = "KeepDepths"
    Public Const LineColor As String = "LineColor"
    Public Const LineTargetValue As String = "LineTargetValue"
    ''' <summary>
    ''' WBS_Description and the WBS_Forced, WBS_Cost and WBS_Selling keys declared further down
    ''' share this "WBS_" prefix. A search of this class by that prefix must therefore look beyond
    ''' this block.
    ''' </summary>
    Public Const WBS_Item As String = "WBS_Item"
    Public Const WBS_Level As String = "WBS_Level"
    Public Const WBS_MergingDate As String = "WBS_MergingDate"
    Public Const WBS_MergingVersion As String = "WBS_MergingVersion"
    Public Const WBS_Owner As String = "WBS_Owner"
    Public Const WBS_Quantity As String = "WBS_Quantity"
    ''' <summary>
    ''' "WBS_InternalQuantity" begins the three values after it, and "WBS_InternalQuantityOptions"
    ''' begins "WBS_InternalQuantityOptionsTotal". Only an exact comparison separates these four.
    ''' </summary>
    Public Const WBS_InternalQuantity As String = "WBS_InternalQuantity"
    Public Const WBS_InternalQuantityOptions As String = "WBS_InternalQuantityOptions"
    Public Const WBS_InternalQuantityTotal As String = "WBS_InternalQuantityTotal"
    Public Const WBS_InternalQuantityOptionsTotal As String = "WBS_InternalQuantityOptionsTotal"
    Public Const WBS_IsOption As String = "WBS_IsOption"
    Public Const WBS_IsAMinute As String = "WBS_IsAMinute"
    Public Const WBS_ByTotal As String = "WBS_ByTotal"
    ''' <summary>
    ''' WBS_Guid and the plain Guid constant below are distinct keys that differ by the "WBS_"
    ''' prefix.
    ''' </summary>
    Public Const WBS_Guid As String = "WBS_Guid"
    Public Const WBS_HexIndex As String = "WBS_HexIndex"
    Public Const WBS_SellingPriceBeforeCoeffPerUnit As String = "WBS_SellingPriceBeforeCoeffPerUnit"
    Public Const WBS_Incidence As String = "WBS_Incidence"
    ''' <summary>
    ''' TreeTable_FamilyValue and TreeTable_FamilyText are distinct from Family and from COC_FAMILY.
    ''' These are four separate keys whose values contain "family" in some casing.
    ''' </summary>
    Public Const TreeTable_FamilyValue As String = "TreeTable_FamilyValue"
    Public Const TreeTable_FamilyText As String = "TreeTable_FamilyText"
    Public Const TreeTable_ContractCode As String = "TreeTable_ContractCode"
    ''' <summary>
    ''' Gantt_StartDate and Gantt_Duration have "Set" counterparts, Gantt_SetStartDate and
    ''' Gantt_SetDuration, after Guid. Gantt_EndDate has no such counterpart in this class.
    ''' </summary>
    Public Const Gantt_StartDate As String = "Gantt_StartDate"
    Public Const Gantt_EndDate As String = "Gantt_EndDate"
    Public Const Gantt_Duration As String = "Gantt_Duration"
    ''' <summary>
    ''' Inside FN, the name Guid means this constant, not System.Guid.
    ''' </summary>
    Public Const Guid As String = "Guid"
    Public Const Gantt_SetStartDate As String = "Gantt_SetStartDate"
    Public Const Gantt_SetDuration As String = "Gantt_SetDuration"
    Public Const QuantityInOptions As String = "QuantityInOptions"
    Public Const QuantityInMinutes As String = "QuantityInMinutes"
    Public Const SumGroupQuantities As String = "SumGroupQuantities"
    ''' <summary>
    ''' Reference, ReferenceToInternalArticle, IMPORTED_REFERENCE and FORCED_REFERENCE are separate
    ''' keys. A case-insensitive Contains test for "reference" matches seven constants, because
    ''' SumOfReferencesCore, SumOfReferencesAll and HAS_REFERENCE_IN_BOQ also contain it.
    ''' </summary>
    Public Const IMPORTED_REFERENCE As String = "IMPORTED_REFERENCE"
    ''' <summary>
    ''' SetImage and SET_IMAGE hold different strings, "SetImage" and "SET_IMAGE", and are not
    ''' interchangeable.
    ''' </summary>
    Public Const SetImage As String = "SetImage"
    Public Const WorkbookID As String = "WorkbookID"
    ''' <summary>
    ''' SumOfReferencesCore and SumOfReferencesAll share their first fifteen characters,
    ''' "SumOfReferences", and differ only in the last word.
    ''' </summary>
    Public Const SumOfReferencesCore As String = "SumOfReferencesCore"
    Public Const SumOfReferencesAll As String = "SumOfReferencesAll"
    ''' <summary>
    ''' The value is upper case, unlike the name, so a comparison by value must use this exact
    ''' casing.
    ''' </summary>
    Public Const SynchronizeWhenUnique As String = "SYNCHRONIZEWHENUNIQUE"
    Public Const WBS_Description As String = "WBS_Description"
    Public Const SumForced As String = "SumForced"
    ''' <summary>
    ''' The value is "EXCLUDE_UPDATE_ROWS", not the constant's name.
    ''' </summary>
    Public Const ExcludeUpdateRows As String = "EXCLUDE_UPDATE_ROWS"
    Public Const ProgressLineNumber As String = "ProgressLineNumber"

    ''' <summary>
    ''' From here on, upper-case values with underscores are interleaved with camel-case ones such
    ''' as WBS_Description. A case-sensitive lookup has to match each value's own casing rather than
    ''' any single convention.
    ''' </summary>
    Public Const HAS_REFERENCE_IN_BOQ As String = "HAS_REFERENCE_IN_BOQ"
    Public Const LOCK_SET_IN_ESTIMATE As String = "LOCK_SET_IN_ESTIMATE"

    Public Const FORCED_DATABASE_SOURCE As String = "FORCED_DATABASE_SOURCE"
    Public Const FORCED_DATABASE_PATH As String = "FORCED_DATABASE_PATH"
    ''' <summary>
    ''' FORCED_ROWTYPE has no camel-case counterpart in this class. The other three FORCED_ values
    ''' have counterparts: DatabaseSource, DatabasePath and Reference.
    ''' </summary>
    Public Const FORCED_ROWTYPE As String = "FORCED_ROWTYPE"
    Public Const FORCED_REFERENCE As String = "FORCED_REFERENCE"
    Public Const SET_IMAGE As String = "SET_IMAGE"
    Public Const COC_FAMILY As String = "COC_FAMILY"

    ''' <summary>
    ''' The value is "THROUGHPUT_PACE", which is not the same as the name THROUGHPUT.
    ''' </summary>
    Public Const THROUGHPUT As String = "THROUGHPUT_PACE"
    Public Const FORMULA_FOR_QUANTITY As String = "FORMULA_FOR_QUANTITY"
    Public Const COMMENT_ABOUT_QUANTITY As String = "COMMENT_ABOUT_QUANTITY"

    Public Const WBS_ForcedCoeff As String = "WBS_ForcedCoeff"
    Public Const WBS_ForcedMode As String = "WBS_ForcedMode"
    Public Const WBS_ForcedSellingPricePerUnit As String = "WBS_ForcedSellingPricePerUnit"
    Public Const WBS_ForcedSellingTotalPrice As String = "WBS_ForcedSellingTotalPrice"
    ''' <summary>
    ''' The FromMinute and IsWrong keys come in Cost and Selling pairs whose values differ only in
    ''' that one word, for example "WBS_CostDataFromMinute" and "WBS_SellingDataFromMinute".
    ''' </summary>
    Public Const WBS_CostDataFromMinute As String = "WBS_CostDataFromMinute"
    Public Const WBS_SellingDataFromMinute As String = "WBS_SellingDataFromMinute"
    Public Const WBS_CostPerUnit As String = "WBS_CostPerUnit"
    Public Const WBS_TotalCost As String = "WBS_TotalCost"
    Public Const WBS_SPPerUnitAfterCoeffs As String = "WBS_SPPerUnitAfterCoeffs"
    Public Const WBS_SPTotalAfterCoeffs As String = "WBS_SPTotalAfterCoeffs"
    Public Const WBS_TypeOfLink As String = "WBS_TypeOfLink"
    Public Const WBS_CostDataIsWrong As String = "WBS_CostDataIsWrong"
    Public Const WBS_SellingDataIsWrong As String = "WBS_SellingDataIsWrong"

    Public Const VARIABLES_FOR_SETS As String = "VARIABLES_FOR_SETS"
    ''' <summary>
    ''' EVALUATED_QUANTITY and QUANTITY_FOR_EVALUATION_WBS are unrelated strings, so neither can be
    ''' derived from the other by reordering or prefixing.
    ''' </summary>
    Public Const EVALUATED_QUANTITY As String = "EVALUATED_QUANTITY"
    Public Const DIVIDE_BY_WBS_QTY As String = "DIVIDE_BY_WBS_QTY"
    ''' <summary>
    ''' The value is spelled "COREDATABASEOVERHEAD", which differs from the constant name. Code that
    ''' matches by value must use the value's spelling.
    ''' </summary>
    Public Const COREDATABBASEOVERHEAD As String = "COREDATABASEOVERHEAD"
    Public Const UNITSOFTHROUGHPUT As String = "UNITSOFTHROUGHPUT"
    Public Const IS_HEADER_OF_SET As String = "IS_HEADER_OF_SET"
    ''' <summary>
    ''' PERCENT_TO_ALLOCATE_TO_WBS and EXTRA_COSTS_TO_ALLOCATE_TO_WBS share the ending
    ''' "_TO_ALLOCATE_TO_WBS", so a suffix test on it matches both. Neither is the same key as
    ''' Percent.
    ''' </summary>
    Public Const PERCENT_TO_ALLOCATE_TO_WBS As String = "PERCENT_TO_ALLOCATE_TO_WBS"
    Public Const EXTRA_COSTS_TO_ALLOCATE_TO_WBS As String = "EXTRA_COSTS_TO_ALLOCATE_TO_WBS"
    Public Const QUANTITY_FOR_EVALUATION_WBS As String = "QUANTITY_FOR_EVALUATION_WBS"

    ''' <summary>
    ''' The value starts with an underscore and has no WBS text, unlike its name.
    ''' </summary>
    Public Const WBSHasLocalVariables As String = "_HasLocalVariables"
    ''' <summary>
    ''' The value is "_VariablesWorkbook", with the same leading underscore and no WBS text.
    ''' </summary>
    Public Const WBSVariablesWorkbook As String = "_VariablesWorkbook"
    ''' <summary>
    ''' BOQLinkedToParent is camel case, while HAS_REFERENCE_IN_BOQ is upper case. Constants that
    ''' mention BOQ follow no single casing.
    ''' </summary>
    Public Const BOQLinkedToParent As String = "BOQLinkedToParent"
    Public Const QUANTITY_FACTOR As String = "QUANTITY_FACTOR"

    ''' <summary>
    ''' LOCAL_THROUGHPUT, UNITSOFTHROUGHPUT and THROUGHPUT (whose value is "THROUGHPUT_PACE") are
    ''' three distinct keys. A case-sensitive Contains test for "THROUGHPUT" matches all three.
    ''' </summary>
    Public Const LOCAL_THROUGHPUT As String = "LOCAL_THROUGHPUT"
End Class
End Namespace
