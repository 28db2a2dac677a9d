' Builds a temporary SQLite table on EstimateConnection from a lookup query and indexes it by the
' reference fields. When the reference fields include Guid, the query reads a minutes view limited
' to the current progress statement. Otherwise the query comes from CreateQueryForLookup. The
' table and index are dropped first, so a later call can reuse the same TableName.
Imports LorsaTro

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

    Private Sub CreateTableForLookup(SumFields As List(Of String), Reffields As List(Of String), Extrafields As List(Of String), TakeTreeQuantities As Boolean, TakeOptions As Boolean, OverheadMinutes As Boolean, TableName As String, ShowGrouped As Boolean)
        Dim UseDistinct As Boolean = False
        Dim LookupQuery As String = ""
        ' In the Guid case, all three field lists go into one dictionary. A name that appears in
        ' more than one list makes Dictionary.Add throw.
        If Reffields.Contains("Guid") Then
            Dim TotFields As New Dictionary(Of String, Integer)
            For Each SumField As String In SumFields
                TotFields.Add(SumField, 0)
            Next
            For Each ReffField As String In Reffields
                TotFields.Add(ReffField, 0)
            Next
            For Each ExtraField As String In Extrafields
                TotFields.Add(ExtraField, 0)
            Next
            Dim LookUpViews As List(Of ViewInfo) = CreateMinutesView(ViewType.Normal, TotFields, "LookUpView", KindAndNames.NameOnly, 60, False, Nothing, Nothing, ViewUsage.Normal, False, "", "", False, ShowGrouped, "", False)
            ' Keeps only rows of the current ProgressStatement.
            LookupQuery = "Select * From " & LookUpViews(0).ViewName & " WHERE ProgressStatementItBelongs = " & ProgressStatement
        Else
            LookupQuery = CreateQueryForLookup(SumFields, Reffields, Extrafields, TakeTreeQuantities, TakeOptions, OverheadMinutes, False, UseDistinct)
        End If
        Using CreateSumTableCommand As New SQLite.SQLiteCommand("DROP TABLE IF EXISTS " & TableName, EstimateConnection)
        CreateSumTableCommand.ExecuteNonQuery()

        CreateSumTableCommand.CommandText = "Create TEMP TABLE " & TableName & " AS " & LookupQuery
        CreateSumTableCommand.ExecuteNonQuery()
        ' When UseDistinct is True, a second query built with True adds its rows to the same
        ' table.
        If UseDistinct Then
            LookupQuery = CreateQueryForLookup(SumFields, Reffields, Extrafields, TakeTreeQuantities, TakeOptions, OverheadMinutes, True, UseDistinct)
            CreateSumTableCommand.CommandText = "Insert Into " & TableName & " " & LookupQuery
            CreateSumTableCommand.ExecuteNonQuery()
        End If

        ' For Reffields {"Guid","Code"}, this gives " (Guid,Code)" once the trailing comma is
        ' trimmed.
        Dim RefFieldsString As String = " ("
        For Each RefField As String In Reffields
            RefFieldsString += RefField & ","
        Next
        RefFieldsString = RefFieldsString.TrimEnd(","c) & ")"

        ' The index is named TableName plus "Idx". Dropping it first lets a repeat call create it
        ' again.
        CreateSumTableCommand.CommandText = "DROP INDEX IF EXISTS " & TableName & "Idx"
        CreateSumTableCommand.ExecuteNonQuery()
        CreateSumTableCommand.CommandText = "CREATE INDEX " & TableName & "Idx ON " & TableName & RefFieldsString
        CreateSumTableCommand.ExecuteNonQuery()
        End Using
    End Sub

End Class

End Namespace
