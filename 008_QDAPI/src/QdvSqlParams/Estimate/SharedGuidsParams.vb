' Declares the three columns of a table that links a UserName to a Guid, with the Guid stored as
' nvarchar of size 40 and RowID as the key.
Imports LorsaTro.Data

Namespace QDAPI.QdvSqlParams.Estimate
    Public Class SharedGuidsParams
        Public Shared ReadOnly RowID As SqlParam = New SqlParam("RowID", DbType.Int64, "integer", 8, Nothing, False)
        Public Shared ReadOnly UserName As SqlParam = New SqlParam("UserName", DbType.String, "nchar", 80, "", False)
        Public Shared ReadOnly Guid As SqlParam = New SqlParam("Guid", DbType.String, "nvarchar", 40, "", False)
    End Class
End Namespace
