' Holds the shared SqlParam descriptors for Gantt rows, with one fixed name, DbType, type name and
' default per column. Every field passes False as the last flag, and every field except RowID has
' a concrete default.
Imports LorsaTro.Data

Namespace QDAPI.QdvSqlParams.Estimate
Public Class GanttParams
    Public Shared ReadOnly RowID As SqlParam = New SqlParam("RowID", DbType.Int64, "integer", 8, Nothing, False)
    Public Shared ReadOnly ProgressStatementItBelongs As SqlParam = New SqlParam("ProgressStatementItBelongs", DbType.Byte, "byte", 2147483647, 0, False)
    Public Shared ReadOnly KeyInGantt As SqlParam = New SqlParam("KeyInGantt", DbType.String, "nvarchar", 100, "", False)
    Public Shared ReadOnly TextInGantt As SqlParam = New SqlParam("TextInGantt", DbType.String, "nvarchar", 1000, "", False)
    ''' <summary>
    ''' StartDate and EndDate share the default 2415020.5, and Duration defaults to 0. A row built
    ''' only from defaults therefore has equal start and end values and zero duration.
    ''' </summary>
    Public Shared ReadOnly StartDate As SqlParam = New SqlParam("StartDate", DbType.Double, "float", 8, 2415020.5, False)
    Public Shared ReadOnly Duration As SqlParam = New SqlParam("Duration", DbType.Double, "float", 8, 0, False)
    Public Shared ReadOnly EndDate As SqlParam = New SqlParam("EndDate", DbType.Double, "float", 8, 2415020.5, False)
    Public Shared ReadOnly Position As SqlParam = New SqlParam("Position", DbType.Int32, "integer", 8, 0, False)
End Class
End Namespace
