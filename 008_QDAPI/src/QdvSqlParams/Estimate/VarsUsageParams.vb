' Holds the shared SqlParam descriptors for variable-usage rows. Each row records a VarName with
' its string and double values and the ColumnID, WbookID and IDInMinutes it is tied to.
Imports LorsaTro.Data

Namespace QDAPI.QdvSqlParams.Estimate
Public Class VarsUsageParams
    Public Shared ReadOnly RowID As SqlParam = New SqlParam("RowID", DbType.Int64, "integer", 8, Nothing, False)
    Public Shared ReadOnly VarName As SqlParam = New SqlParam("VarName", DbType.String, "nchar", 80, "", False)
    Public Shared ReadOnly IDInMinutes As SqlParam = New SqlParam("IDInMinutes", DbType.Int64, "int64", 8, 0, False)
    Public Shared ReadOnly StringValue As SqlParam = New SqlParam("StringValue", DbType.String, "nvarchar", 80, "", False)
    Public Shared ReadOnly DoubleValue As SqlParam = New SqlParam("DoubleValue", DbType.Double, "float", 8, 0, False)
    Public Shared ReadOnly ColumnID As SqlParam = New SqlParam("ColumnID", DbType.String, "nvarchar", 80, "", False)
    Public Shared ReadOnly WbookID As SqlParam = New SqlParam("WbookID", DbType.String, "nvarchar", 40, "", False)
    ''' <summary>
    ''' Type here is Int32 with "integer", whereas GlobalVarsParams declares its Type as Int64 with
    ''' "int64", so the two descriptors are not interchangeable.
    ''' </summary>
    Public Shared ReadOnly Type As SqlParam = New SqlParam("Type", DbType.Int32, "integer", 8, 0, False)
End Class
End Namespace
