' Declares SqlParam column descriptors for estimate tables, in the same six-argument form as the
' article tables. BoQParams describes bill-of-quantities rows: quantities, cost and selling
' prices, forced values, coefficients, link data, Excel position and Gantt settings.
' DataBoQFreeColsParams describes extra per-column values attached to a BoQ row through IDInBoQ.
' LocalVarsParams describes named variables attached through IDInWBS. Repeated data is flattened
' into numbered columns (five CoC text/value pairs, ten alternate quantities) rather than kept in
' a child table.
Imports QDAPI.QdvSqlParams
Imports LorsaTro.Data
Imports Qdv.CommonApi
Imports SpreadsheetGear

Namespace QDAPI.QdvSqlParams.Estimate

    ''' <summary>
    ''' Boolean columns here use DbType.Boolean with the "boolean" type name and size 1. Tinyint
    ''' columns pair DbType.Int16 with "tinyint" and size 1.
    ''' </summary>
    Public Class BoQParams

        ''' <summary>ID, unique in the table. Most of the time, the RowID is a better candidate, as the HexIndex does not change between versions.</summary>
        Public Shared ReadOnly RowID As New SqlParam("RowID", DbType.Int64, "integer", 8, Nothing, False)

        Public Shared ReadOnly BOQID As New SqlParam("BOQID", DbType.Int32, "integer", 8, 0, False)

        ''' <summary>
        ''' The hex index is a fixed-width nchar(24) whose fifth argument is a zero-filled string
        ''' rather than an empty one.
        ''' </summary>
        Public Shared ReadOnly BOQHexIndex As New SqlParam("BOQHexIndex", DbType.String, "nchar", 24, "000000000000000000000000", False)

        Public Shared ReadOnly ProgressStatementItBelongs As New SqlParam("ProgressStatementItBelongs", DbType.Byte, "byte", 2147483647, 0, False)

        Public Shared ReadOnly BOQPosOnScreen As New SqlParam("BOQPosOnScreen", DbType.Int32, "integer", 8, 0, False)

        Public Shared ReadOnly BOQLabel As New SqlParam("BOQLabel", DbType.String, "nvarchar", 25, "", False)

        Public Shared ReadOnly BOQUnit As New SqlParam("BOQUnit", DbType.String, "nvarchar", 25, "", False)

        Public Shared ReadOnly BOQQuantity As New SqlParam("BOQQuantity", DbType.Double, "float", 8, 0, False)

        Public Shared ReadOnly BOQPricePerUnit As New SqlParam("BOQPricePerUnit", DbType.Double, "float", 8, 0, False)

        Public Shared ReadOnly BOQTotalPrice As New SqlParam("BOQTotalPrice", DbType.Double, "float", 8, 0, False)

        Public Shared ReadOnly BOQCoeff As New SqlParam("BOQCoeff", DbType.Double, "float", 8, 0, False)

        ''' <summary>
        ''' BOQByTotal and BOQIsAMinute pass 0 as the fifth argument. The two "DataIsWrong" booleans
        ''' below pass 1.
        ''' </summary>
        Public Shared ReadOnly BOQByTotal As New SqlParam("BOQByTotal", DbType.Boolean, "boolean", 1, 0, False)

        Public Shared ReadOnly BOQForcedMode As New SqlParam("BOQForcedMode", DbType.Int16, "tinyint", 1, 0, False)

        Public Shared ReadOnly BOQForcedPrice As New SqlParam("BOQForcedPrice", DbType.Double, "float", 8, 0, False)

        Public Shared ReadOnly BOQForcedCoeff As New SqlParam("BOQForcedCoeff", DbType.Double, "float", 8, 0, False)

        ''' <summary>
        ''' BOQDataIsWrong and BOQSellingDataIsWrong are the only Boolean entries whose fifth
        ''' argument is 1.
        ''' </summary>
        Public Shared ReadOnly BOQDataIsWrong As New SqlParam("BOQDataIsWrong", DbType.Boolean, "boolean", 1, 1, False)

        Public Shared ReadOnly BOQCostDataFromMinute As New SqlParam("BOQCostDataFromMinute", DbType.Double, "float", 8, 0, False)

        Public Shared ReadOnly BOQIsAMinute As New SqlParam("BOQIsAMinute", DbType.Boolean, "boolean", 1, 0, False)

        Public Shared ReadOnly BOQSellingPricePerUnit As New SqlParam("BOQSellingPricePerUnit", DbType.Double, "float", 8, 0, False)

        Public Shared ReadOnly BOQSellingTotalPrice As New SqlParam("BOQSellingTotalPrice", DbType.Double, "float", 8, 0, False)

        Public Shared ReadOnly BOQForcedSellingPricePerUnit As New SqlParam("BOQForcedSellingPricePerUnit", DbType.Double, "float", 8, 0, False)

        Public Shared ReadOnly BOQForcedSellingTotalPrice As New SqlParam("BOQForcedSellingTotalPrice", DbType.Double, "float", 8, 0, False)

        ''' <summary>
        ''' Four Double internal quantity columns cover each combination of with or without options
        ''' and per-unit or total.
        ''' </summary>
        Public Shared ReadOnly BOQInternalQuantity As New SqlParam("BOQInternalQuantity", DbType.Double, "float", 8, 0, False)

        Public Shared ReadOnly BOQInternalQuantityWithOptions As New SqlParam("BOQInternalQuantityWithOptions", DbType.Double, "float", 8, 0, False)

        Public Shared ReadOnly BOQInternalQuantityTotal As New SqlParam("BOQInternalQuantityTotal", DbType.Double, "float", 8, 0, False)

        Public Shared ReadOnly BOQInternalQuantityWithOptionsTotal As New SqlParam("BOQInternalQuantityWithOptionsTotal", DbType.Double, "float", 8, 0, False)

        ''' <summary>Field reserved for future developments</summary>
        Public Shared ReadOnly BOQDataMemo As New SqlParam("BOQDataMemo", DbType.Binary, "blob", 2147483647, Nothing, True)

        Public Shared ReadOnly BOQSellingDataIsWrong As New SqlParam("BOQSellingDataIsWrong", DbType.Boolean, "boolean", 1, 1, False)

        ''' <summary>
        ''' The Excel position is recorded as four Int32 columns: sheet, line, column and an
        ''' identifier.
        ''' </summary>
        Public Shared ReadOnly BOQSheetInExcel As New SqlParam("BOQSheetInExcel", DbType.Int32, "integer", 8, 0, False)

        Public Shared ReadOnly BOQLineInExcel As New SqlParam("BOQLineInExcel", DbType.Int32, "integer", 8, 0, False)

        Public Shared ReadOnly BOQColumnInExcel As New SqlParam("BOQColumnInExcel", DbType.Int32, "integer", 8, 0, False)

        Public Shared ReadOnly BOQUUIDInExcel As New SqlParam("BOQUUIDInExcel", DbType.Int32, "integer", 8, 0, False)

        Public Shared ReadOnly BOQIsAnOption As New SqlParam("BOQIsAnOption", DbType.Int16, "tinyint", 1, 0, False)

        Public Shared ReadOnly BOQSellingDataFromMinute As New SqlParam("BOQSellingDataFromMinute", DbType.Double, "float", 8, 0, False)

        Public Shared ReadOnly BOQSPPerUnitAfterCoeffs As New SqlParam("BOQSPPerUnitAfterCoeffs", DbType.Double, "float", 8, 0, False)

        Public Shared ReadOnly BOQSPTotalAfterCoeffs As New SqlParam("BOQSPTotalAfterCoeffs", DbType.Double, "float", 8, 0, False)

        Public Shared ReadOnly BOQTheTaskOwner As New SqlParam("BOQTheTaskOwner", DbType.String, "nvarchar", 100, "", False)

        ''' <summary>
        ''' Declared with exactly the same type, size and zero-filled fifth value as BOQHexIndex.
        ''' </summary>
        Public Shared ReadOnly BOQLinkedToParent As New SqlParam("BOQLinkedToParent", DbType.String, "nchar", 24, "000000000000000000000000", False)

        Public Shared ReadOnly BOQTypeOfLink As New SqlParam("BOQTypeOfLink", DbType.Int16, "tinyint", 1, 0, False)

        Public Shared ReadOnly BOQLinkID As New SqlParam("BOQLinkID", DbType.Int32, "integer", 8, 0, False)

        ''' <summary>
        ''' Five numbered text/value pairs, 00 to 04. Each Value column passes 1 as its fifth
        ''' argument, while every other Double in this class passes 0. Adding a pair means declaring
        ''' both the Text and Value fields with the next number.
        ''' </summary>
        Public Shared ReadOnly BOQCoCText00 As New SqlParam("BOQCoCText00", DbType.String, "nvarchar", 100, "", False)

        Public Shared ReadOnly BOQCoCValue00 As New SqlParam("BOQCoCValue00", DbType.Double, "float", 8, 1, False)

        Public Shared ReadOnly BOQCoCText01 As New SqlParam("BOQCoCText01", DbType.String, "nvarchar", 100, "", False)

        Public Shared ReadOnly BOQCoCValue01 As New SqlParam("BOQCoCValue01", DbType.Double, "float", 8, 1, False)

        Public Shared ReadOnly BOQCoCText02 As New SqlParam("BOQCoCText02", DbType.String, "nvarchar", 100, "", False)

        Public Shared ReadOnly BOQCoCValue02 As New SqlParam("BOQCoCValue02", DbType.Double, "float", 8, 1, False)

        Public Shared ReadOnly BOQCoCText03 As New SqlParam("BOQCoCText03", DbType.String, "nvarchar", 100, "", False)

        Public Shared ReadOnly BOQCoCValue03 As New SqlParam("BOQCoCValue03", DbType.Double, "float", 8, 1, False)

        Public Shared ReadOnly BOQCoCText04 As New SqlParam("BOQCoCText04", DbType.String, "nvarchar", 100, "", False)

        Public Shared ReadOnly BOQCoCValue04 As New SqlParam("BOQCoCValue04", DbType.Double, "float", 8, 1, False)

        ''' <summary>
        ''' Ten numbered alternate quantity columns, 00 to 09, all Double with 0.
        ''' </summary>
        Public Shared ReadOnly BOQAlternateQty00 As New SqlParam("BOQAlternateQty00", DbType.Double, "float", 8, 0, False)

        Public Shared ReadOnly BOQAlternateQty01 As New SqlParam("BOQAlternateQty01", DbType.Double, "float", 8, 0, False)

        Public Shared ReadOnly BOQAlternateQty02 As New SqlParam("BOQAlternateQty02", DbType.Double, "float", 8, 0, False)

        Public Shared ReadOnly BOQAlternateQty03 As New SqlParam("BOQAlternateQty03", DbType.Double, "float", 8, 0, False)

        Public Shared ReadOnly BOQAlternateQty04 As New SqlParam("BOQAlternateQty04", DbType.Double, "float", 8, 0, False)

        Public Shared ReadOnly BOQAlternateQty05 As New SqlParam("BOQAlternateQty05", DbType.Double, "float", 8, 0, False)

        Public Shared ReadOnly BOQAlternateQty06 As New SqlParam("BOQAlternateQty06", DbType.Double, "float", 8, 0, False)

        Public Shared ReadOnly BOQAlternateQty07 As New SqlParam("BOQAlternateQty07", DbType.Double, "float", 8, 0, False)

        Public Shared ReadOnly BOQAlternateQty08 As New SqlParam("BOQAlternateQty08", DbType.Double, "float", 8, 0, False)

        Public Shared ReadOnly BOQAlternateQty09 As New SqlParam("BOQAlternateQty09", DbType.Double, "float", 8, 0, False)

        Public Shared ReadOnly BOQIsShared As New SqlParam("BOQIsShared", DbType.Int32, "integer", 8, 0, False)

        ''' <summary>
        ''' GUIDs are stored as nvarchar(40) text; BOQLinkedGuid below uses the same declaration.
        ''' </summary>
        Public Shared ReadOnly BOQGuid As New SqlParam("BOQGuid", DbType.String, "nvarchar", 40, "", False)

        Public Shared ReadOnly BOQKeyInGantt As New SqlParam("BOQKeyInGantt", DbType.String, "nvarchar", 100, "", False)

        Public Shared ReadOnly BOQGanttMode As New SqlParam("BOQGanttMode", DbType.Int32, "integer", 8, 0, False)

        Public Shared ReadOnly BOQDescription As New SqlParam("BOQDescription", DbType.String, "nvarchar", 100, "", False)

        Public Shared ReadOnly BOQLinkedGuid As New SqlParam("BOQLinkedGuid", DbType.String, "nvarchar", 40, "", False)

        ''' <summary>
        ''' Unlike BOQPosOnScreen, which is Int32, this position is a Double. Its "BoQ" casing
        ''' appears in both the field and the column name.
        ''' </summary>
        Public Shared ReadOnly BoQProgressPosOnScreen As New SqlParam("BoQProgressPosOnScreen", DbType.Double, "float", 8, 0, False)

    End Class

    ''' <summary>
    ''' Free column values for BoQ rows, identified by a ColumnID string and the Int64 IDInBoQ.
    ''' Three value columns cover numeric, text up to 1000 characters and a binary document. UseWhat
    ''' is declared with the same arguments as FieldNamesParams.UseWhat.
    ''' </summary>
    Public Class DataBoQFreeColsParams

        ''' <summary>ID, unique in the table. Most of the time, the RowID is a better candidate, as the HexIndex does not change between versions.</summary>
        Public Shared ReadOnly RowID As New SqlParam("RowID", DbType.Int64, "integer", 8, Nothing, False)

        Public Shared ReadOnly ColumnID As New SqlParam("ColumnID", DbType.String, "nvarchar", 100, "", False)

        ''' <summary>
        ''' Declared as Int64 with the "int64" type name and 0, the same form as
        ''' SuppliersParams.RowIDinColumnsDataMT.
        ''' </summary>
        Public Shared ReadOnly IDInBoQ As New SqlParam("IDInBoQ", DbType.Int64, "int64", 8, 0, False)

        Public Shared ReadOnly UseWhat As New SqlParam("UseWhat", DbType.Int32, "integer", 8, 0, False)

        Public Shared ReadOnly NumericValues As New SqlParam("NumericValues", DbType.Double, "float", 8, 0, False)

        Public Shared ReadOnly TextValue As New SqlParam("TextValue", DbType.String, "nvarchar", 1000, "", False)

        Public Shared ReadOnly Anydocument As New SqlParam("Anydocument", DbType.Binary, "blob", 2147483647, Nothing, True)

    End Class

    ''' <summary>
    ''' Local variable rows keyed by the Int64 IDInWBS and a 100-wide fixed "nchar" name, with an
    ''' Int64 Type plus a text value and a Double value.
    ''' </summary>
    Public Class LocalVarsParams

        ''' <summary>ID, unique in the table. Most of the time, the RowID is a better candidate, as the HexIndex does not change between versions.</summary>
        Public Shared ReadOnly RowID As New SqlParam("RowID", DbType.Int64, "integer", 8, Nothing, False)

        Public Shared ReadOnly IDInWBS As New SqlParam("IDInWBS", DbType.Int64, "int64", 8, 0, False)

        Public Shared ReadOnly VarName As New SqlParam("VarName", DbType.String, "nchar", 100, "", False)

        ''' <summary>
        ''' Type pairs DbType.Int64 with the "integer" type name, as RowID does, but passes 0
        ''' instead of Nothing as its fifth argument.
        ''' </summary>
        Public Shared ReadOnly Type As New SqlParam("Type", DbType.Int64, "integer", 8, 0, False)

        Public Shared ReadOnly StringValue As New SqlParam("StringValue", DbType.String, "nvarchar", 1000, "", False)

        Public Shared ReadOnly DoubleValue As New SqlParam("DoubleValue", DbType.Double, "float", 8, 0, False)

    End Class
End Namespace
