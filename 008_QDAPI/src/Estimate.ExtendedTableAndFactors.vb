' Reads per-row figures kept in the Minutes and DataMinutesExtended tables of the estimate's
' SQLite database through the shared EstimateConnection. Quantity factor and local throughput are
' read only when the mustHandleQuantityFactor or mustHandleLocalThroughput flags ask for them.
' Extended columns are returned as dictionaries of extendedData, and set membership is taken from
' GetCurrentSetInfo and turned into a quantity factor.
Imports System.Collections.Generic
Imports Qdv
Imports LorsaTro.PgsHelper
Imports System.Windows
Imports System.Math
Imports SpreadsheetGear
Imports GemBox.Spreadsheet
Imports System.Data.SQLite


Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

    ''' <summary>
    ''' Both outputs start at 1 and keep that value when neither flag is set, when no
    ''' DataMinutesExtended row matches, or when the stored value is not positive.
    ''' </summary>
    Private Sub GetQuantityFactorAndLocalThroughputForRowID(RowID As Long, ByRef quantityFactor As Double, ByRef localThroughput As Double)
        quantityFactor = 1 : localThroughput = 1
        If mustHandleQuantityFactor OrElse mustHandleLocalThroughput Then
            ' One command object serves every query below and is disposed once at the end.
            Using cnx1 As SQLiteCommand = New SQLiteCommand(EstimateConnection)
            Dim IDRowToScan As Long = RowID
            ' When the row references an internal article, the factors are read from another row
            ' if one exists: a row with ProgressStatementItBelongs = 0, the fixed TaskIndex value
            ' and the same InternalArticleName.
            If DatabaseOfEstimate Then
                Dim newText As String = ""
                Dim NKtext As String = "SELECT ReferenceToInternalArticle FROM Minutes WHERE RowID = " & IDRowToScan.ToString
                cnx1.CommandText = NKtext

                Dim code = cnx1.ExecuteScalar()
                If Not IsNothing(code) Then newText = code

                If newText <> "" Then
                    '---is this an original labor line
                    cnx1.CommandText = "SELECT RowID FROM Minutes WHERE ProgressStatementItBelongs = 0 And TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND InternalArticleName = @InternalArticleName"
                    cnx1.Parameters.AddWithValue("@InternalArticleName", newText)
                    code = cnx1.ExecuteScalar()
                    ' The same command runs the later queries, so the parameter is removed here
                    ' before they use it.
                    cnx1.Parameters.Clear()
                    Dim oLaborIDRow As Long = 0
                    If Not IsNothing(code) Then oLaborIDRow = code
                    ' A result of 0 or no result leaves the original RowID in use.
                    If oLaborIDRow <> 0 Then IDRowToScan = oLaborIDRow
                End If
            End If

            If mustHandleQuantityFactor Then
                '--- Quantity Factor
                Dim NKtext As String = "SELECT NumericValues FROM DataMinutesExtended WHERE ColumnID = 'QUANTITY_FACTOR' AND IdInMinutes = " & IDRowToScan.ToString
                cnx1.CommandText = NKtext
                Dim oCode = cnx1.ExecuteScalar()
                If Not IsNothing(oCode) Then
                    Dim oQuantityFactor As Double = oCode
                    ' A stored 0 or -2 becomes 1, while 2.5 is kept, so callers never get a zero
                    ' or negative multiplier.
                    If oQuantityFactor <= 0 Then oQuantityFactor = 1
                    quantityFactor = oQuantityFactor
                End If
            End If

            If mustHandleLocalThroughput Then
                Dim NKtext As String = "SELECT NumericValues FROM DataMinutesExtended WHERE ColumnID = 'LOCAL_THROUGHPUT' AND IdInMinutes = " & IDRowToScan.ToString
                cnx1.CommandText = NKtext
                Dim oCode = cnx1.ExecuteScalar()
                If Not IsNothing(oCode) Then
                    Dim oLocalThroughput As Double = oCode
                    ' Follows the same rule as the quantity factor: a non-positive throughput
                    ' becomes 1.
                    If oLocalThroughput <= 0 Then oLocalThroughput = 1
                    localThroughput = oLocalThroughput
                End If
            End If
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Builds a dictionary keyed by ColumnId for one Minutes row. AnyDocument holds only 'x' or an
    ''' empty string, which flags whether a document is stored without loading it. Dictionary.Add
    ''' throws if the same ColumnId appears twice for the row.
    ''' </summary>
    Private Function GetExtendedTable(RowID As Long) As Dictionary(Of String, extendedData)
        '----return a Dictionary with Data Minutes Extended : Column Id ; numeric and text data
        Dim NKsql As String = "Select ColumnId, NumericValues, TextValue, Case When AnyDocument IS NULL THEN '' ELSE 'x' END as AnyDocument From DataMinutesExtended Where IdInMinutes = " & RowID
        Dim dt1 As New DataTable
        Using cmd1 As New SQLiteCommand(NKsql, EstimateConnection)
            Using da1 As New SQLiteDataAdapter(cmd1)
                da1.Fill(dt1)
            End Using
        End Using
        Dim result As New Dictionary(Of String, extendedData)
        For Each row As DataRow In dt1.Rows
            Dim ColumnID As String = row.Item(0)
            Dim oExtendedIemData As New extendedData
            oExtendedIemData.NumericValues = row.Item(1)
            oExtendedIemData.TextValue = row.Item(2)
            oExtendedIemData.AnyDocument = row.Item(3)
            result.Add(ColumnID, oExtendedIemData)
        Next
        Return result
    End Function
    ''' <summary>
    ''' Passes GetCurrentSetInfo's result straight back to the caller. When the row's number in the
    ''' set equals the set's row count, the row is flagged as first and its factor is 1. In every
    ''' other case, including a False result, the factor is the set's overall quantity. For example,
    ''' row 3 of a 3-row set gets factor 1, while row 1 of that set gets the overall quantity.
    ''' </summary>
    Private Function rowBelongsToASet(RowID As Long, ByRef isFirstRowOfASet As Boolean, ByRef theOverallFactorForQuantity As Double) As Boolean
        isFirstRowOfASet = False

        Dim numberOfRowsOfTheSet As Integer = 0
        Dim numberOfRowInTheSet As Integer = 0
        Dim listOfRowID As New List(Of String)
        Dim setSequenceNumber As Integer = 0
        Dim theOverallQuantitySet As Double = 0
        Dim anyDocumentInTheSet As String = ""
        Dim oLevel1 = RowID
        Dim returnValue = GetCurrentSetInfo( _
                            oLevel1, _
                            numberOfRowsOfTheSet, _
                            setSequenceNumber, _
                            numberOfRowInTheSet, _
                            theOverallQuantitySet, _
                            True, _
                            anyDocumentInTheSet, _
                            listOfRowID, _
                            New SpecialinfoOnSetForTooltip)
        If returnValue AndAlso numberOfRowInTheSet = numberOfRowsOfTheSet Then
            isFirstRowOfASet = True
            theOverallFactorForQuantity = 1
            Return returnValue
        End If
        theOverallFactorForQuantity = theOverallQuantitySet
        Return returnValue
    End Function
    ''' <summary>
    ''' WhereClause is added to the SQL text as it is, so it can filter on columns of both Minutes
    ''' and DataMinutesExtended through the join.
    ''' </summary>
    Private Function GetExtendedTable1(WhereClause As String) As Dictionary(Of String, extendedData)
        '----return a Dictionary with Data Minutes Extended : Column Id ; numeric and text data
        Dim NKsql As String = "Select ColumnId, NumericValues, TextValue, Case When AnyDocument IS NULL THEN '' ELSE 'x' END as AnyDocument, IDInMinutes From Minutes m Inner Join DataMinutesExtended d On m.RowID = d.IDInMinutes Where " & WhereClause
        Dim dt1 As New DataTable
        Using cmd1 As New SQLiteCommand(NKsql, EstimateConnection)
            Using da1 As New SQLiteDataAdapter(cmd1)
                da1.Fill(dt1)
            End Using
        End Using
        Dim result As New Dictionary(Of String, extendedData)
        For Each row As DataRow In dt1.Rows
            ' The key joins the column and the row, for example "QUANTITY_FACTOR*42", so one
            ' dictionary can hold the same column for many rows without key clashes.
            Dim ColumnID As String = row.Item(0) & "*" & row.Item(4)
            Dim oExtendedIemData As New extendedData
            oExtendedIemData.NumericValues = row.Item(1)
            oExtendedIemData.TextValue = row.Item(2)
            oExtendedIemData.AnyDocument = row.Item(3)
            result.Add(ColumnID, oExtendedIemData)
        Next
        Return result
    End Function
End Class
End Namespace
