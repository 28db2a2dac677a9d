' Describes the columns of a versions table: a short VersionID, creation and validation dates, a
' type, two comment fields, a progress-statement value, a created-with value and a validation
' name. The two date columns are Doubles whose fifth argument is 2.4150205E+06, the same number
' used for dates in the other classes here.
Imports LorsaTro.Data

Namespace QDAPI.QdvSqlParams.Estimate
    Public Class VersionsParams
        Public Shared ReadOnly RowID As SqlParam = New SqlParam("RowID", DbType.Int64, "integer", 8, Nothing, False)
        ''' <summary>
        ''' VersionID is an nchar column of size 10, narrower than most identifier columns in this
        ''' namespace.
        ''' </summary>
        Public Shared ReadOnly VersionID As SqlParam = New SqlParam("VersionID", DbType.String, "nchar", 10, "", False)
        Public Shared ReadOnly CreationDate As SqlParam = New SqlParam("CreationDate", DbType.Double, "float", 8, 2.4150205E+06, False)
        Public Shared ReadOnly Type As SqlParam = New SqlParam("Type", DbType.Int32, "integer", 8, 0, False)
        ''' <summary>
        ''' Comment, Comment2 and ValidationName are each nvarchar of size 40.
        ''' </summary>
        Public Shared ReadOnly Comment As SqlParam = New SqlParam("Comment", DbType.String, "nvarchar", 40, "", False)
        Public Shared ReadOnly ProgressStatement As SqlParam = New SqlParam("ProgressStatement", DbType.Int32, "integer", 8, 0, False)
        ''' <summary>
        ''' CreatedWithVersion is an integer column, not a string, so any version marker stored in
        ''' it must be numeric.
        ''' </summary>
        Public Shared ReadOnly CreatedWithVersion As SqlParam = New SqlParam("CreatedWithVersion", DbType.Int32, "integer", 8, 0, False)
        Public Shared ReadOnly Comment2 As SqlParam = New SqlParam("Comment2", DbType.String, "nvarchar", 40, "", False)
        Public Shared ReadOnly ValidationName As SqlParam = New SqlParam("ValidationName", DbType.String, "nvarchar", 40, "", False)
        Public Shared ReadOnly ValidationDate As SqlParam = New SqlParam("ValidationDate", DbType.Double, "float", 8, 2.4150205E+06, False)
    End Class
End Namespace
