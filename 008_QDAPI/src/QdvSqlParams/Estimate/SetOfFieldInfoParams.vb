' Describes the columns of a settings table, one row per SetOfFields identifier, with its display
' name, start date, period sizes, display switches and two flags tied to the planner. Each field
' pairs a column name with a DbType, a type-name string, size 8 or a text width, a fifth value and
' False. The fifth values differ by field, so a maintainer copying a column definition should keep
' the value that field already has.
Imports LorsaTro.Data

Namespace QDAPI.QdvSqlParams.Estimate
    Public Class SetOfFieldInfoParams
        Public Shared ReadOnly RowID As SqlParam = New SqlParam("RowID", DbType.Int64, "integer", 8, Nothing, False)
        Public Shared ReadOnly SetOfFields As SqlParam = New SqlParam("SetOfFields", DbType.String, "nchar", 80, "", False)
        Public Shared ReadOnly SetOfFieldName As SqlParam = New SqlParam("SetOfFieldName", DbType.String, "nvarchar", 150, "", False)
        ''' <summary>
        ''' StartDate passes the Double 2.4150205E+06 as its fifth argument. UserNamesParams and
        ''' VersionsParams pass the same number for their date columns.
        ''' </summary>
        Public Shared ReadOnly StartDate As SqlParam = New SqlParam("StartDate", DbType.Double, "float", 8, 2.4150205E+06, False)
        Public Shared ReadOnly DataType As SqlParam = New SqlParam("DataType", DbType.Int32, "integer", 8, 0, False)
        ''' <summary>
        ''' MainPeriod and SubPeriod both pass 6 as their fifth argument, while most other integer
        ''' columns here pass 0.
        ''' </summary>
        Public Shared ReadOnly MainPeriod As SqlParam = New SqlParam("MainPeriod", DbType.Int32, "integer", 8, 6, False)
        Public Shared ReadOnly SubPeriod As SqlParam = New SqlParam("SubPeriod", DbType.Int32, "integer", 8, 6, False)
        Public Shared ReadOnly Curves As SqlParam = New SqlParam("Curves", DbType.Int32, "integer", 8, 0, False)
        Public Shared ReadOnly Periods As SqlParam = New SqlParam("Periods", DbType.Int32, "integer", 8, 0, False)
        Public Shared ReadOnly Show As SqlParam = New SqlParam("Show", DbType.Int32, "integer", 8, 0, False)
        ''' <summary>
        ''' UnitOfTheList passes 3 as its fifth argument, the only other non-zero integer value in
        ''' this class.
        ''' </summary>
        Public Shared ReadOnly UnitOfTheList As SqlParam = New SqlParam("UnitOfTheList", DbType.Int32, "integer", 8, 3, False)
        ''' <summary>
        ''' The two ...FollowsPlanner fields are integer columns with 0 as their fifth argument.
        ''' </summary>
        Public Shared ReadOnly StartDateFollowsPlanner As SqlParam = New SqlParam("StartDateFollowsPlanner", DbType.Int32, "integer", 8, 0, False)
        Public Shared ReadOnly TimeFrameFollowsPlanner As SqlParam = New SqlParam("TimeFrameFollowsPlanner", DbType.Int32, "integer", 8, 0, False)
    End Class
End Namespace
