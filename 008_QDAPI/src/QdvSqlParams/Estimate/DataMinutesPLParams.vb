' Holds one shared SqlParam per column of a planner table keyed by RowID, SetOfFields and
' IDInMinutes, so code binding or reading those rows names each column through these fields. The
' fields are created once, when the class is first used, and every caller gets the same instances.
' ReadOnly stops a field being reassigned but not changes made through the instance itself, and
' any caller would see such changes. RowID is the only field here that passes Nothing as its fifth
' argument. Text columns pass "" and numeric columns pass 0.
Imports LorsaTro.Data

Namespace QDAPI.QdvSqlParams.Estimate
    Public Class DataMinutesPLParams
        Public Shared ReadOnly RowID As SqlParam = New SqlParam("RowID", DbType.Int64, "integer", 8, Nothing, False)
        Public Shared ReadOnly SetOfFields As SqlParam = New SqlParam("SetOfFields", DbType.String, "nchar", 80, "", False)
        Public Shared ReadOnly IDInMinutes As SqlParam = New SqlParam("IDInMinutes", DbType.Int64, "int64", 8, 0, False)
        ''' <summary>
        ''' PlannerKindID is an nchar column of size 15, far narrower than the 80 used for
        ''' SetOfFields.
        ''' </summary>
        Public Shared ReadOnly PlannerKindID As SqlParam = New SqlParam("PlannerKindID", DbType.String, "nchar", 15, "", False)
        ''' <summary>
        ''' Instruction is declared as a Double ("float") even though its name does not suggest a
        ''' number, so bound values must be numeric.
        ''' </summary>
        Public Shared ReadOnly Instruction As SqlParam = New SqlParam("Instruction", DbType.Double, "float", 8, 0, False)
        Public Shared ReadOnly Curve As SqlParam = New SqlParam("Curve", DbType.String, "nvarchar", 25, "", False)
        Public Shared ReadOnly StartPeriod As SqlParam = New SqlParam("StartPeriod", DbType.Double, "float", 8, 0, False)
        Public Shared ReadOnly Duration As SqlParam = New SqlParam("Duration", DbType.Double, "float", 8, 0, False)
        ''' <summary>
        ''' CurrencyPL has size 3, so it holds a short fixed-width currency text.
        ''' </summary>
        Public Shared ReadOnly CurrencyPL As SqlParam = New SqlParam("CurrencyPL", DbType.String, "nchar", 3, "", False)
        Public Shared ReadOnly TotalTimePL As SqlParam = New SqlParam("TotalTimePL", DbType.Double, "float", 8, 0, False)
        Public Shared ReadOnly TotalCostPL As SqlParam = New SqlParam("TotalCostPL", DbType.Double, "float", 8, 0, False)
        ''' <summary>
        ''' The per-unit totals sit beside the whole-line totals TotalTimePL and TotalCostPL.
        ''' TotalCostPerUnitEstCur adds a third cost figure alongside them.
        ''' </summary>
        Public Shared ReadOnly TotalTimePerUnit As SqlParam = New SqlParam("TotalTimePerUnit", DbType.Double, "float", 8, 0, False)
        Public Shared ReadOnly TotalCostPerUnit As SqlParam = New SqlParam("TotalCostPerUnit", DbType.Double, "float", 8, 0, False)
        Public Shared ReadOnly TotalCostPerUnitEstCur As SqlParam = New SqlParam("TotalCostPerUnitEstCur", DbType.Double, "float", 8, 0, False)
        Public Shared ReadOnly PlannerDataIsWrong As SqlParam = New SqlParam("PlannerDataIsWrong", DbType.Byte, "byte", 2147483647, 0, False)
        Public Shared ReadOnly CostPerUnitPL As SqlParam = New SqlParam("CostPerUnitPL", DbType.Double, "float", 8, 0, False)
        Public Shared ReadOnly TotalQuantityPerUnit As SqlParam = New SqlParam("TotalQuantityPerUnit", DbType.Double, "float", 8, 0, False)
        Public Shared ReadOnly TotalQuantity As SqlParam = New SqlParam("TotalQuantity", DbType.Double, "float", 8, 0, False)
    End Class
End Namespace
