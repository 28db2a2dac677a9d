' Declares one shared, read-only SqlParam for each named field of a nomenclature view. Each is
' built from a column name, a DbType, a type-name string, a numeric value, a default and a final
' flag. Callers reach a descriptor by field, such as GNomenViewParams.Quantity, so every query
' uses the same name and DbType without repeating literals. The fields are created once, when the
' class is first used, and are shared by every caller. Every field here passes Nothing as the
' default and True as the flag, while the sibling Estimate classes pass concrete defaults and
' False.
Imports LorsaTro.Data

Namespace QDAPI.QdvSqlParams.Estimate
Public Class GNomenViewParams
    ''' <summary>
    ''' RowID pairs DbType.Int64 with the type name "int" and the value 4. The other Estimate
    ''' classes give RowID "integer" and 8, so code that compares descriptors across classes should
    ''' not assume they are equal.
    ''' </summary>
    Public Shared ReadOnly RowID As SqlParam = New SqlParam("RowID", DbType.Int64, "int", 4, Nothing, True)
    ''' <summary>
    ''' The fourth argument is 2147483647 (Int32.MaxValue) for every "text" and "num" field and for
    ''' every entry with an empty type name. Each "int" field uses 4 and each "real" field uses 8.
    ''' </summary>
    Public Shared ReadOnly ProgressStatementItBelongs As SqlParam = New SqlParam("ProgressStatementItBelongs", DbType.Int32, "num", 2147483647, Nothing, True)
    Public Shared ReadOnly TaskIndex As SqlParam = New SqlParam("TaskIndex", DbType.String, "text", 2147483647, Nothing, True)
    Public Shared ReadOnly LineNumber As SqlParam = New SqlParam("LineNumber", DbType.Int32, "int", 4, Nothing, True)
    ''' <summary>
    ''' A VB identifier cannot contain a colon, so the column name "TaskIndex:1" is reached through
    ''' the field TaskIndex_1, and LineNumber_1 works the same way. Anything that matches by column
    ''' string must use the colon form.
    ''' </summary>
    Public Shared ReadOnly TaskIndex_1 As SqlParam = New SqlParam("TaskIndex:1", DbType.String, "text", 2147483647, Nothing, True)
    Public Shared ReadOnly LineNumber_1 As SqlParam = New SqlParam("LineNumber:1", DbType.Int32, "int", 4, Nothing, True)
    Public Shared ReadOnly ReferenceToInternalArticle As SqlParam = New SqlParam("ReferenceToInternalArticle", DbType.String, "text", 2147483647, Nothing, True)
    Public Shared ReadOnly Description As SqlParam = New SqlParam("Description", DbType.String, "text", 2147483647, Nothing, True)
    Public Shared ReadOnly Unit As SqlParam = New SqlParam("Unit", DbType.String, "text", 2147483647, Nothing, True)
    ''' <summary>
    ''' Percent is DbType.String with an empty type name. The same holds for TaskInGantt,
    ''' KeyInGantt, EmbeddedExcel, WPU, MATTER and the whole MATERIAL_ and WORKFORCE_ groups.
    ''' </summary>
    Public Shared ReadOnly Percent As SqlParam = New SqlParam("Percent", DbType.String, "", 2147483647, Nothing, True)
    Public Shared ReadOnly Quantity As SqlParam = New SqlParam("Quantity", DbType.Double, "real", 8, Nothing, True)
    Public Shared ReadOnly QuantityForSellingPrice As SqlParam = New SqlParam("QuantityForSellingPrice", DbType.Double, "real", 8, Nothing, True)
    Public Shared ReadOnly TotalCost As SqlParam = New SqlParam("TotalCost", DbType.Double, "real", 8, Nothing, True)
    Public Shared ReadOnly Manufacturer As SqlParam = New SqlParam("Manufacturer", DbType.String, "text", 2147483647, Nothing, True)
    Public Shared ReadOnly Family As SqlParam = New SqlParam("Family", DbType.String, "text", 2147483647, Nothing, True)
    Public Shared ReadOnly UserDefinedField As SqlParam = New SqlParam("UserDefinedField", DbType.String, "text", 2147483647, Nothing, True)
    Public Shared ReadOnly Supplier As SqlParam = New SqlParam("Supplier", DbType.String, "text", 2147483647, Nothing, True)
    ''' <summary>
    ''' DatabasePath is declared as a 32-bit integer, while DatabaseSource next to it is text.
    ''' </summary>
    Public Shared ReadOnly DatabasePath As SqlParam = New SqlParam("DatabasePath", DbType.Int32, "int", 4, Nothing, True)
    Public Shared ReadOnly DatabaseSource As SqlParam = New SqlParam("DatabaseSource", DbType.String, "text", 2147483647, Nothing, True)
    Public Shared ReadOnly ForcedSellingPricePerUnit As SqlParam = New SqlParam("ForcedSellingPricePerUnit", DbType.Double, "real", 8, Nothing, True)
    Public Shared ReadOnly CurrencyOfForcedPrice As SqlParam = New SqlParam("CurrencyOfForcedPrice", DbType.String, "text", 2147483647, Nothing, True)
    ''' <summary>
    ''' TakeForcedSellingPrice, DataIsWrong and SellingDataIsWrong are DbType.Int32 with the type
    ''' name "num", the same as ProgressStatementItBelongs, so values bound to them are declared as
    ''' 32-bit integers, not Booleans.
    ''' </summary>
    Public Shared ReadOnly TakeForcedSellingPrice As SqlParam = New SqlParam("TakeForcedSellingPrice", DbType.Int32, "num", 2147483647, Nothing, True)
    Public Shared ReadOnly LineSellingPricePerUnit As SqlParam = New SqlParam("LineSellingPricePerUnit", DbType.Double, "real", 8, Nothing, True)
    Public Shared ReadOnly DataIsWrong As SqlParam = New SqlParam("DataIsWrong", DbType.Int32, "num", 2147483647, Nothing, True)
    Public Shared ReadOnly SellingDataIsWrong As SqlParam = New SqlParam("SellingDataIsWrong", DbType.Int32, "num", 2147483647, Nothing, True)
    Public Shared ReadOnly TaskInGantt As SqlParam = New SqlParam("TaskInGantt", DbType.String, "", 2147483647, Nothing, True)
    Public Shared ReadOnly KeyInGantt As SqlParam = New SqlParam("KeyInGantt", DbType.String, "", 2147483647, Nothing, True)
    ''' <summary>
    ''' The MATERIAL_ block reuses names from the costing fields above: TotalCost,
    ''' ForcedSellingPricePerUnit, CurrencyOfForcedPrice and TakeForcedSellingPrice. Every entry
    ''' here, however, is DbType.String with no type name. A MATERIAL_TotalCost value is therefore
    ''' declared as a string, unlike the Double TotalCost.
    ''' </summary>
    Public Shared ReadOnly MATERIAL_CostPerUnit As SqlParam = New SqlParam("MATERIAL_CostPerUnit", DbType.String, "", 2147483647, Nothing, True)
    Public Shared ReadOnly MATERIAL_Currency As SqlParam = New SqlParam("MATERIAL_Currency", DbType.String, "", 2147483647, Nothing, True)
    Public Shared ReadOnly MATERIAL_KindID As SqlParam = New SqlParam("MATERIAL_KindID", DbType.String, "", 2147483647, Nothing, True)
    Public Shared ReadOnly MATERIAL_Rebate As SqlParam = New SqlParam("MATERIAL_Rebate", DbType.String, "", 2147483647, Nothing, True)
    Public Shared ReadOnly MATERIAL_RebateCode As SqlParam = New SqlParam("MATERIAL_RebateCode", DbType.String, "", 2147483647, Nothing, True)
    Public Shared ReadOnly MATERIAL_Coefficient As SqlParam = New SqlParam("MATERIAL_Coefficient", DbType.String, "", 2147483647, Nothing, True)
    Public Shared ReadOnly MATERIAL_TotalCost As SqlParam = New SqlParam("MATERIAL_TotalCost", DbType.String, "", 2147483647, Nothing, True)
    Public Shared ReadOnly MATERIAL_ForcedSellingPricePerUnit As SqlParam = New SqlParam("MATERIAL_ForcedSellingPricePerUnit", DbType.String, "", 2147483647, Nothing, True)
    Public Shared ReadOnly MATERIAL_CurrencyOfForcedPrice As SqlParam = New SqlParam("MATERIAL_CurrencyOfForcedPrice", DbType.String, "", 2147483647, Nothing, True)
    Public Shared ReadOnly MATERIAL_TakeForcedSellingPrice As SqlParam = New SqlParam("MATERIAL_TakeForcedSellingPrice", DbType.String, "", 2147483647, Nothing, True)
    ''' <summary>
    ''' The WORKFORCE_ fields follow the same string-only pattern, including the time and cost
    ''' totals. Any conversion to numbers is left to the code that reads or writes them.
    ''' </summary>
    Public Shared ReadOnly WORKFORCE_TimePerUnit As SqlParam = New SqlParam("WORKFORCE_TimePerUnit", DbType.String, "", 2147483647, Nothing, True)
    Public Shared ReadOnly WORKFORCE_KindID As SqlParam = New SqlParam("WORKFORCE_KindID", DbType.String, "", 2147483647, Nothing, True)
    Public Shared ReadOnly WORKFORCE_TimeUnit As SqlParam = New SqlParam("WORKFORCE_TimeUnit", DbType.String, "", 2147483647, Nothing, True)
    Public Shared ReadOnly WORKFORCE_Coefficient As SqlParam = New SqlParam("WORKFORCE_Coefficient", DbType.String, "", 2147483647, Nothing, True)
    Public Shared ReadOnly WORKFORCE_TotalTime As SqlParam = New SqlParam("WORKFORCE_TotalTime", DbType.String, "", 2147483647, Nothing, True)
    Public Shared ReadOnly WORKFORCE_TotalCost As SqlParam = New SqlParam("WORKFORCE_TotalCost", DbType.String, "", 2147483647, Nothing, True)
    Public Shared ReadOnly WORKFORCE_ForcedSellingPricePerUnit As SqlParam = New SqlParam("WORKFORCE_ForcedSellingPricePerUnit", DbType.String, "", 2147483647, Nothing, True)
    Public Shared ReadOnly WORKFORCE_CurrencyOfForcedPrice As SqlParam = New SqlParam("WORKFORCE_CurrencyOfForcedPrice", DbType.String, "", 2147483647, Nothing, True)
    Public Shared ReadOnly WORKFORCE_TakeForcedSellingPrice As SqlParam = New SqlParam("WORKFORCE_TakeForcedSellingPrice", DbType.String, "", 2147483647, Nothing, True)
    ''' <summary>
    ''' InternalArticleName, TaskInWBS and Reference carry the "text" type name, while
    ''' EmbeddedExcel, WPU and MATTER beside them have none.
    ''' </summary>
    Public Shared ReadOnly InternalArticleName As SqlParam = New SqlParam("InternalArticleName", DbType.String, "text", 2147483647, Nothing, True)
    Public Shared ReadOnly EmbeddedExcel As SqlParam = New SqlParam("EmbeddedExcel", DbType.String, "", 2147483647, Nothing, True)
    Public Shared ReadOnly TaskInWBS As SqlParam = New SqlParam("TaskInWBS", DbType.String, "text", 2147483647, Nothing, True)
    Public Shared ReadOnly Reference As SqlParam = New SqlParam("Reference", DbType.String, "text", 2147483647, Nothing, True)
    Public Shared ReadOnly WPU As SqlParam = New SqlParam("WPU", DbType.String, "", 2147483647, Nothing, True)
    Public Shared ReadOnly MATTER As SqlParam = New SqlParam("MATTER", DbType.String, "", 2147483647, Nothing, True)
End Class
End Namespace
