' Holds the shared SqlParam descriptors for named-variable rows. Each row carries a VarName along
' with both a StringValue and a DoubleValue, plus Type and Access as 64-bit integers. Every
' default is an empty string or 0, except RowID, which passes Nothing.
Imports LorsaTro.Data

Namespace QDAPI.QdvSqlParams.Estimate
Public Class GlobalVarsParams
    Public Shared ReadOnly RowID As SqlParam = New SqlParam("RowID", DbType.Int64, "integer", 8, Nothing, False)
    ''' <summary>
    ''' VarName is nchar 80 and StringValue is nvarchar 80, and VarsUsageParams repeats both
    ''' declarations.
    ''' </summary>
    Public Shared ReadOnly VarName As SqlParam = New SqlParam("VarName", DbType.String, "nchar", 80, "", False)
    Public Shared ReadOnly ProgressStatementItBelongs As SqlParam = New SqlParam("ProgressStatementItBelongs", DbType.Byte, "byte", 2147483647, 0, False)
    Public Shared ReadOnly Type As SqlParam = New SqlParam("Type", DbType.Int64, "int64", 8, 0, False)
    Public Shared ReadOnly StringValue As SqlParam = New SqlParam("StringValue", DbType.String, "nvarchar", 80, "", False)
    Public Shared ReadOnly DoubleValue As SqlParam = New SqlParam("DoubleValue", DbType.Double, "float", 8, 0, False)
    Public Shared ReadOnly [Access] As SqlParam = New SqlParam("Access", DbType.Int64, "int64", 8, 0, False)
End Class
End Namespace
