' Provides shared helpers for the forms. Logging, file deletion and error handling are passed
' straight to CommonUtility. The other methods read named ranges from SpreadsheetGear workbooks,
' and values or rows from ColumnDragDataGrid and DevExpress GridView grids. The grid readers share
' one rule: an invalid index or a DBNull cell yields a neutral value (an empty string, the default
' Date or -1) rather than an exception. The selection helpers rely on getCurrentRowIndex, so a
' current row whose first column is DBNull counts as no row.
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports DevExpress.XtraGrid.Views.Grid
Imports ProMoPlus.Common
Imports ProMoPlus.Apps
Imports LorsaTro.Common

Public Module Utility
    Public Sub WriteToLog(ByVal mes As String)
        CommonUtility.WriteToLog(mes)
    End Sub

    Public Sub SafeDeleteFile(ByVal fileName As String)
        CommonUtility.SafeDeleteFile(fileName)
    End Sub

    Public Sub HandleGeneralError(ex As Exception, Optional informUser As Boolean = True, Optional infoMes As String = "")

        CommonUtility.HandleGeneralError(ex, informUser, infoMes)

    End Sub

    ''' <summary>
    ''' Returns Nothing both when the name is not defined and when any lookup step throws, so
    ''' callers must check the result for Nothing before using it.
    ''' </summary>
    Public Function GetWorkbookDefinedRange(wbk As SpreadsheetGear.IWorkbook, name As String, Optional defValue As Object = "") As SpreadsheetGear.IRange
        Try
            If Not (wbk.Names(name) Is Nothing) Then
                Return wbk.Names(name).RefersToRange
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function GetResourceString(ByVal value As String) As String
        Return My.Resources.ResourceManager.GetString(value)
    End Function

    ''' <summary>
    ''' Finds the column by name. A -1 column index, a -1 row, a row past the end or a DBNull cell
    ''' all give an empty string; otherwise the cell is converted with CStr.
    ''' </summary>
    Public Function GetGridColValue(dg As ColumnDragDataGrid.ColumnDragDataGrid, rowIdx As Integer, colName As String) As String
        Dim colIdx As Integer = dg.IndexByName(colName)
        If rowIdx = -1 OrElse colIdx = -1 OrElse rowIdx >= dg.RowsCount OrElse TypeOf dg.Item(rowIdx, colIdx) Is DBNull Then
            Return String.Empty
        End If
        Return CStr(dg.Item(rowIdx, colIdx))
    End Function
    Public Function GetGridColValue(dg As GridView, rowIdx As Integer, colName As String) As String
        Dim colIdx As Integer = dg.IndexByName(colName)
        If rowIdx = -1 OrElse colIdx = -1 OrElse rowIdx >= dg.RowCount OrElse TypeOf dg.Item(rowIdx, colIdx) Is DBNull Then
            Return String.Empty
        End If
        Return CStr(dg.Item(rowIdx, colIdx))
    End Function

    ''' <summary>
    ''' Nothing converted to Date is the default value (1/1/0001 00:00), which callers get for a
    ''' missing column, an invalid row or a DBNull cell.
    ''' </summary>
    Public Function GetGridColDateValue(dg As ColumnDragDataGrid.ColumnDragDataGrid, rowIdx As Integer, colName As String) As Date
        Dim colIdx As Integer = dg.IndexByName(colName)
        If rowIdx = -1 OrElse colIdx = -1 OrElse rowIdx >= dg.RowsCount OrElse TypeOf dg.Item(rowIdx, colIdx) Is DBNull Then
            Return Nothing
        End If
        Return CDate(dg.Item(rowIdx, colIdx))
    End Function


    Public Sub SelectCurrentGridRow(dg As ColumnDragDataGrid.ColumnDragDataGrid)
        If getCurrentRowIndex(dg) > -1 Then dg.Select(dg.CurrentRowIndex)
    End Sub
    Public Sub UnSelectCurrentGridRow(dg As ColumnDragDataGrid.ColumnDragDataGrid)
        If getCurrentRowIndex(dg) > -1 Then dg.UnSelect(dg.CurrentRowIndex)
    End Sub

    ''' <summary>
    ''' Column 0 is read as the row's integer ID. A result of -1 means there is no valid current row
    ''' or the ID cell is empty.
    ''' </summary>
    Public Function getSelectedItemID(dg As ColumnDragDataGrid.ColumnDragDataGrid) As Integer
        If (dg.CurrentRowIndex > -1 AndAlso dg.CurrentRowIndex < dg.RowsCount AndAlso TypeOf dg.Item(dg.CurrentRowIndex, 0) IsNot DBNull) Then
            Return CInt(dg.Item(dg.CurrentRowIndex, 0))
        End If
        Return -1
    End Function

    Public Function getCurrentRowIndex(dg As ColumnDragDataGrid.ColumnDragDataGrid) As Integer
        If (dg.CurrentRowIndex > -1 AndAlso dg.CurrentRowIndex < dg.RowsCount AndAlso TypeOf dg.Item(dg.CurrentRowIndex, 0) IsNot DBNull) Then
            Return dg.CurrentRowIndex
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Builds an empty table with the DataView's columns and copies the selected rows in only when
    ''' more than one cell is selected, so a single selected cell returns an empty view. DataSource
    ''' must be a DataView or CType throws.
    ''' </summary>
    Public Function GetDataTableOfSelectedRows(dg As GridView) As DataView
        Dim selectedData As DataTable = CType(dg.DataSource, DataView).ToTable().Clone()
        If dg.GetSelectedCells().Count > 1 Then
            For Each itm As Integer In dg.GetSelectedRows()
                selectedData.ImportRow(dg.GetDataRow(itm))
            Next
        End If

        Return selectedData.DefaultView
    End Function
End Module
