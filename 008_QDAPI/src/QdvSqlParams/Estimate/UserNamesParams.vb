' Lists the columns of a per-user table: user name and its upper-cased copy, a transparency value,
' last-merged and last-shared dates, a user path and a protection flag. Date columns are Doubles
' whose fifth argument is the same 2.4150205E+06 used elsewhere in this namespace.
Imports LorsaTro.Data

Namespace QDAPI.QdvSqlParams.Estimate
    Public Class UserNamesParams
        Public Shared ReadOnly RowID As SqlParam = New SqlParam("RowID", DbType.Int64, "integer", 8, Nothing, False)
        Public Shared ReadOnly UserName As SqlParam = New SqlParam("UserName", DbType.String, "nchar", 80, "", False)
        Public Shared ReadOnly Transparency As SqlParam = New SqlParam("Transparency", DbType.Int32, "integer", 8, 0, False)
        Public Shared ReadOnly LastMerged As SqlParam = New SqlParam("LastMerged", DbType.Double, "float", 8, 2.4150205E+06, False)
        Public Shared ReadOnly LastShared As SqlParam = New SqlParam("LastShared", DbType.Double, "float", 8, 2.4150205E+06, False)
        Public Shared ReadOnly UserPath As SqlParam = New SqlParam("UserPath", DbType.String, "nchar", 80, "", False)
        ''' <summary>
        ''' Protected is a VB keyword, so the field is named ProtectedParam. The column name passed
        ''' is still "Protected", and its fifth argument is 1, not 0.
        ''' </summary>
        Public Shared ReadOnly ProtectedParam As SqlParam = New SqlParam("Protected", DbType.Int32, "integer", 8, 1, False)
        ''' <summary>
        ''' UpperUserName has the same type and size as UserName, an nchar column of 80.
        ''' </summary>
        Public Shared ReadOnly UpperUserName As SqlParam = New SqlParam("UpperUserName", DbType.String, "nchar", 80, "", False)
    End Class
End Namespace
