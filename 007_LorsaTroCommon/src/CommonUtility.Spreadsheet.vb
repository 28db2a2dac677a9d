' The spreadsheet helpers of CommonUtility, on SpreadsheetGear.
Partial Public Class CommonUtility

    Public Shared Function GetSpreadsheetGearFileFormat(extension As String) As SpreadsheetGear.FileFormat
        Select Case extension.Trim.TrimStart("."c).ToLower
            Case "xls"
                Return SpreadsheetGear.FileFormat.Excel8
            Case "xlsm"
                Return SpreadsheetGear.FileFormat.OpenXMLWorkbookMacroEnabled
            Case "csv"
                Return SpreadsheetGear.FileFormat.CSV
            Case "txt"
                Return SpreadsheetGear.FileFormat.UnicodeText
            Case Else
                Return SpreadsheetGear.FileFormat.OpenXMLWorkbook
        End Select
    End Function

    ''' <summary>
    ''' Opens the workbook; an empty path gives a new, empty workbook.
    ''' </summary>
    Public Shared Function OpenWorkbook(fileName As String) As SpreadsheetGear.IWorkbook
        If String.IsNullOrEmpty(fileName) Then Return SpreadsheetGear.Factory.GetWorkbook()
        Return SpreadsheetGear.Factory.GetWorkbook(fileName)
    End Function

    ''' <summary>
    ''' Merges the cells of the range; a range that cannot be merged (one that overlaps a merged
    ''' area in part, or a protected sheet) is left as it is.
    ''' </summary>
    Public Shared Sub SafeMergeRange(range As SpreadsheetGear.IRange)
        Try
            range.Merge()
        Catch ex As Exception
            logger.Warn(ex, "SafeMergeRange")
        End Try
    End Sub

    Public Shared Sub SafeUnMergeRange(range As SpreadsheetGear.IRange)
        Try
            range.UnMerge()
        Catch ex As Exception
            logger.Warn(ex, "SafeUnMergeRange")
        End Try
    End Sub

End Class
