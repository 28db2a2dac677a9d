' Lists the SqlParam descriptors for every column of a line-level table, covering the base line
' fields plus MATERIAL_- and WORKFORCE_-prefixed groups. Unlike the other parameter classes in
' this namespace, every field here passes Nothing as its fifth argument and True as its last. Most
' columns are DbType.String with an empty type-name string and size 2147483647, which equals
' Integer.MaxValue. Only a few integer columns and TaskIndex depart from that pattern. Because
' amounts and flags are declared as strings, code that binds them has to supply text, not numbers.
Imports LorsaTro.Data

Namespace QDAPI.QdvSqlParams.Estimate
    Public Class GNomenclatures2Params
        ''' <summary>
        ''' LineNumber is one of the four Int32 columns, declared as "int" with size 4. The others
        ''' are Linenr, IDInMinutes and BaseLineNumber.
        ''' </summary>
        Public Shared ReadOnly LineNumber As SqlParam = New SqlParam("LineNumber", DbType.Int32, "int", 4, Nothing, True)
        ''' <summary>
        ''' From here down to NumOfRows, each field uses the same string shape: DbType.String, an
        ''' empty type name and size Integer.MaxValue.
        ''' </summary>
        Public Shared ReadOnly ReferenceToInternalArticle As SqlParam = New SqlParam("ReferenceToInternalArticle", DbType.String, "", 2147483647, Nothing, True)
        Public Shared ReadOnly Description As SqlParam = New SqlParam("Description", DbType.String, "", 2147483647, Nothing, True)
        Public Shared ReadOnly Unit As SqlParam = New SqlParam("Unit", DbType.String, "", 2147483647, Nothing, True)
        ''' <summary>
        ''' Quantity and QuantityForSellingPrice are declared DbType.String, not a numeric DbType,
        ''' so values pass through them as text.
        ''' </summary>
        Public Shared ReadOnly Quantity As SqlParam = New SqlParam("Quantity", DbType.String, "", 2147483647, Nothing, True)
        Public Shared ReadOnly QuantityForSellingPrice As SqlParam = New SqlParam("QuantityForSellingPrice", DbType.String, "", 2147483647, Nothing, True)
        Public Shared ReadOnly TotalCost As SqlParam = New SqlParam("TotalCost", DbType.String, "", 2147483647, Nothing, True)
        Public Shared ReadOnly Manufacturer As SqlParam = New SqlParam("Manufacturer", DbType.String, "", 2147483647, Nothing, True)
        Public Shared ReadOnly Family As SqlParam = New SqlParam("Family", DbType.String, "", 2147483647, Nothing, True)
        Public Shared ReadOnly UserDefinedField As SqlParam = New SqlParam("UserDefinedField", DbType.String, "", 2147483647, Nothing, True)
        Public Shared ReadOnly Supplier As SqlParam = New SqlParam("Supplier", DbType.String, "", 2147483647, Nothing, True)
        Public Shared ReadOnly DatabasePath As SqlParam = New SqlParam("DatabasePath", DbType.String, "", 2147483647, Nothing, True)
        Public Shared ReadOnly DatabaseSource As SqlParam = New SqlParam("DatabaseSource", DbType.String, "", 2147483647, Nothing, True)
        ''' <summary>
        ''' ForcedSellingPricePerUnit, CurrencyOfForcedPrice and TakeForcedSellingPrice form a trio.
        ''' The same trio is repeated later with MATERIAL_ and WORKFORCE_ prefixes.
        ''' </summary>
        Public Shared ReadOnly ForcedSellingPricePerUnit As SqlParam = New SqlParam("ForcedSellingPricePerUnit", DbType.String, "", 2147483647, Nothing, True)
        Public Shared ReadOnly CurrencyOfForcedPrice As SqlParam = New SqlParam("CurrencyOfForcedPrice", DbType.String, "", 2147483647, Nothing, True)
        Public Shared ReadOnly TakeForcedSellingPrice As SqlParam = New SqlParam("TakeForcedSellingPrice", DbType.String, "", 2147483647, Nothing, True)
        Public Shared ReadOnly LineSellingPricePerUnit As SqlParam = New SqlParam("LineSellingPricePerUnit", DbType.String, "", 2147483647, Nothing, True)
        Public Shared ReadOnly TaskInGantt As SqlParam = New SqlParam("TaskInGantt", DbType.String, "", 2147483647, Nothing, True)
        ''' <summary>
        ''' The MATERIAL_ group starts here. It has cost, currency, kind, rebate, coefficient and
        ''' total fields, followed by its own forced-selling-price trio.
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
        ''' The WORKFORCE_ group starts here. It is time-based: time per unit, time unit and total
        ''' time replace the material cost and rebate fields, and it ends with the same
        ''' forced-selling-price trio.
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
        Public Shared ReadOnly InternalArticleName As SqlParam = New SqlParam("InternalArticleName", DbType.String, "", 2147483647, Nothing, True)
        Public Shared ReadOnly EmbeddedExcel As SqlParam = New SqlParam("EmbeddedExcel", DbType.String, "", 2147483647, Nothing, True)
        Public Shared ReadOnly KeyInGantt As SqlParam = New SqlParam("KeyInGantt", DbType.String, "", 2147483647, Nothing, True)
        Public Shared ReadOnly TaskInWBS As SqlParam = New SqlParam("TaskInWBS", DbType.String, "", 2147483647, Nothing, True)
        Public Shared ReadOnly Reference As SqlParam = New SqlParam("Reference", DbType.String, "", 2147483647, Nothing, True)
        Public Shared ReadOnly WPU As SqlParam = New SqlParam("WPU", DbType.String, "", 2147483647, Nothing, True)
        Public Shared ReadOnly MATTER As SqlParam = New SqlParam("MATTER", DbType.String, "", 2147483647, Nothing, True)
        Public Shared ReadOnly NumOfRows As SqlParam = New SqlParam("NumOfRows", DbType.String, "", 2147483647, Nothing, True)
        ''' <summary>
        ''' TaskIndex is the only string column that names a type, "text". All the other string
        ''' fields leave the type name empty.
        ''' </summary>
        Public Shared ReadOnly TaskIndex As SqlParam = New SqlParam("TaskIndex", DbType.String, "text", 2147483647, Nothing, True)
        ''' <summary>
        ''' Linenr and LineNumber are separate fields with separate column names, so each must be
        ''' bound under its own name.
        ''' </summary>
        Public Shared ReadOnly Linenr As SqlParam = New SqlParam("Linenr", DbType.Int32, "int", 4, Nothing, True)
        ''' <summary>
        ''' Here IDInMinutes is DbType.Int32 with size 4. DataMinutesPLParams and
        ''' DataMinutesPLDetailParams declare their IDInMinutes as Int64 with size 8, so values
        ''' moved between these tables change width.
        ''' </summary>
        Public Shared ReadOnly IDInMinutes As SqlParam = New SqlParam("IDInMinutes", DbType.Int32, "int", 4, Nothing, True)
        ''' <summary>
        ''' DataIsWrong and SellingDataIsWrong are string-typed here. The similarly named
        ''' PlannerDataIsWrong in DataMinutesPLParams is a Byte.
        ''' </summary>
        Public Shared ReadOnly DataIsWrong As SqlParam = New SqlParam("DataIsWrong", DbType.String, "", 2147483647, Nothing, True)
        Public Shared ReadOnly SellingDataIsWrong As SqlParam = New SqlParam("SellingDataIsWrong", DbType.String, "", 2147483647, Nothing, True)
        ''' <summary>
        ''' BaseLineNumber is the last of the Int32 columns.
        ''' </summary>
        Public Shared ReadOnly BaseLineNumber As SqlParam = New SqlParam("BaseLineNumber", DbType.Int32, "int", 4, Nothing, True)
        Public Shared ReadOnly Type As SqlParam = New SqlParam("Type", DbType.String, "", 2147483647, Nothing, True)
    End Class
End Namespace
