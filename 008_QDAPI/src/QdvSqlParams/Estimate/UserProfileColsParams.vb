' Lists the columns of a table holding per-profile column settings, keyed by ProfileId and Level.
' Each row addresses up to three sheet and column identifier pairs and carries four integer
' switches. All identifier columns are nchar of size 80 except TabID, and every field passes False
' as its last argument.
Imports LorsaTro.Data

Namespace QDAPI.QdvSqlParams.Estimate
    Public Class UserProfileColsParams
        Public Shared ReadOnly RowID As SqlParam = New SqlParam("RowID", DbType.Int64, "integer", 8, Nothing, False)
        Public Shared ReadOnly ProfileId As SqlParam = New SqlParam("ProfileId", DbType.String, "nchar", 80, "", False)
        Public Shared ReadOnly Level As SqlParam = New SqlParam("Level", DbType.Int32, "integer", 8, 0, False)
        ''' <summary>
        ''' TabID is an nchar column of size 2, so only very short tab codes fit.
        ''' </summary>
        Public Shared ReadOnly TabID As SqlParam = New SqlParam("TabID", DbType.String, "nchar", 2, "", False)
        ''' <summary>
        ''' SheetId1 to SheetId3 line up with ColumnId1 to ColumnId3 below. Each pair carries the
        ''' same number suffix and the same nchar size of 80.
        ''' </summary>
        Public Shared ReadOnly SheetId1 As SqlParam = New SqlParam("SheetId1", DbType.String, "nchar", 80, "", False)
        Public Shared ReadOnly SheetId2 As SqlParam = New SqlParam("SheetId2", DbType.String, "nchar", 80, "", False)
        Public Shared ReadOnly SheetId3 As SqlParam = New SqlParam("SheetId3", DbType.String, "nchar", 80, "", False)
        Public Shared ReadOnly ColumnId1 As SqlParam = New SqlParam("ColumnId1", DbType.String, "nchar", 80, "", False)
        Public Shared ReadOnly ColumnId2 As SqlParam = New SqlParam("ColumnId2", DbType.String, "nchar", 80, "", False)
        Public Shared ReadOnly ColumnId3 As SqlParam = New SqlParam("ColumnId3", DbType.String, "nchar", 80, "", False)
        ''' <summary>
        ''' Visible, Editable, Formatting and RowHandling are all integer columns whose fifth
        ''' argument is 0.
        ''' </summary>
        Public Shared ReadOnly Visible As SqlParam = New SqlParam("Visible", DbType.Int32, "integer", 8, 0, False)
        Public Shared ReadOnly Editable As SqlParam = New SqlParam("Editable", DbType.Int32, "integer", 8, 0, False)
        Public Shared ReadOnly Formatting As SqlParam = New SqlParam("Formatting", DbType.Int32, "integer", 8, 0, False)
        Public Shared ReadOnly RowHandling As SqlParam = New SqlParam("RowHandling", DbType.Int32, "integer", 8, 0, False)
    End Class
End Namespace
