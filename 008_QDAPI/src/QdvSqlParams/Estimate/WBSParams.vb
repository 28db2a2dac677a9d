' Holds the shared SqlParam descriptors for WBS rows, laid out like GanttParams. It has the same
' RowID and ProgressStatementItBelongs declarations, a key of nvarchar 100 and a text of nvarchar
' 1000.
Imports LorsaTro.Data

Namespace QDAPI.QdvSqlParams.Estimate
Public Class WBSParams
    Public Shared ReadOnly RowID As SqlParam = New SqlParam("RowID", DbType.Int64, "integer", 8, Nothing, False)
    Public Shared ReadOnly ProgressStatementItBelongs As SqlParam = New SqlParam("ProgressStatementItBelongs", DbType.Byte, "byte", 2147483647, 0, False)
    Public Shared ReadOnly KeyInWBS As SqlParam = New SqlParam("KeyInWBS", DbType.String, "nvarchar", 100, "", False)
    Public Shared ReadOnly TextInWBS As SqlParam = New SqlParam("TextInWBS", DbType.String, "nvarchar", 1000, "", False)
    ''' <summary>
    ''' Representation is a Double and Origin an Int32, and both default to 0.
    ''' </summary>
    Public Shared ReadOnly Representation As SqlParam = New SqlParam("Representation", DbType.Double, "float", 8, 0, False)
    Public Shared ReadOnly Origin As SqlParam = New SqlParam("Origin", DbType.Int32, "integer", 8, 0, False)
End Class
End Namespace
