' Declares one shared SqlParam for each column of a table that pairs a SetOfFields and ColumnId
' with an IDInMinutes, a Position and a Double Value, so callers name those columns through these
' fields. RowID passes Nothing as its fifth argument, while the other fields pass "" or 0.
Imports LorsaTro.Data

Namespace QDAPI.QdvSqlParams.Estimate
    Public Class DataMinutesPLDetailParams
        Public Shared ReadOnly RowID As SqlParam = New SqlParam("RowID", DbType.Int64, "integer", 8, Nothing, False)
        Public Shared ReadOnly SetOfFields As SqlParam = New SqlParam("SetOfFields", DbType.String, "nchar", 80, "", False)
        Public Shared ReadOnly ColumnId As SqlParam = New SqlParam("ColumnId", DbType.String, "nchar", 80, "", False)
        Public Shared ReadOnly IDInMinutes As SqlParam = New SqlParam("IDInMinutes", DbType.Int64, "int64", 8, 0, False)
        Public Shared ReadOnly Position As SqlParam = New SqlParam("Position", DbType.Int32, "integer", 8, 0, False)
        Public Shared ReadOnly Value As SqlParam = New SqlParam("Value", DbType.Double, "float", 8, 0, False)
    End Class
End Namespace
