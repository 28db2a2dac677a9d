' Reads a worksheet of table and column definitions into the dictionaries the caller supplies.
' Rows are scanned in order. A row with a table name starts a new table, and the rows after it
' with an empty table cell define that table's columns until the next table row. Problems such as
' reserved words, bad types or missing group names are added as validation errors on the
' PMApplication, and loading goes on. Each column is a PMColumn structure, so it is stored, edited
' as a local copy and then stored again at the end.
Imports System.Globalization
Imports ProMoPlus.Common
Imports SpreadsheetGear

Public Class PMColumnsLoader
    ''' <summary>
    ''' Member values give the worksheet column index of each field, starting with TableName.
    ''' </summary>
    Private Enum DefCol
        TableName
        ColumnName
        KindOfField
        Size
        DefaultValue
        DisplayOrder
        Index
        RelatedTable
        FieldsDisplayed
        Image
        FieldFormat
        FieldWidth
        IsConfidential
        QDVPermission
        SerieName
        ComputedExpression
        VirtualExpression
        IsQuickSearchEnabled
    End Enum

    Public Shared Sub LoadTables(ByVal PMapp As PMApplication, ByVal tablesSheet As SpreadsheetGear.IWorksheet, ByVal columns As Dictionary(Of String, PMColumn), ByVal tables As Dictionary(Of String, PMTable), ByVal internalTables As Boolean, ByVal internalColumns As Dictionary(Of String, PMColumn))
        Dim tableName As String = String.Empty
        Dim columnName As String
        Dim validTable As Boolean
        Dim columnID As String
        Dim column As PMColumn
        Dim languageCol As Integer
        Dim cellValue As String
        Dim i As Integer
        ' The localized label column sits at N in version 1 templates and at BA otherwise, offset
        ' by the language number.
        Dim pmdefversion As Double = PMDescriptor.GetPMTemplateVersion(tablesSheet.Workbook)
        Select Case pmdefversion
            Case 1
                languageCol = tablesSheet.Range("N1").Column + PMDesc.GetLanguageNo
            Case Else
                languageCol = tablesSheet.Range("BA1").Column + PMDesc.GetLanguageNo
        End Select

        ' Row indexes start at 2, so the first rows are headers.
        For i = 2 To (tablesSheet.UsedRange.RowCount - 1)
            cellValue = CStr(tablesSheet.Cells(i, DefCol.TableName).Value)

            If Not String.IsNullOrEmpty(cellValue) Then
                tableName = cellValue.ToLower
                ' A reserved-word name is reported but still loaded.
                If PMapp.IsReservedWord(tableName) Then
                    PMapp.AddNotPassedValidation(New DatabaseReservedWordException(tableName))
                End If
                ' A table is accepted when internal tables are being loaded, when it is the main
                ' table, or when it is not built-in. Otherwise it is reported, and validTable
                ' False makes its column rows be skipped.
                If internalTables OrElse (tableName = PMDesc.MainTableName OrElse Not PMApplication.IsBuiltInTable(tableName)) Then
                    ' Add throws if the same table name appears twice.
                    tables.Add(tableName, New PMTable(tableName, CStr(tablesSheet.Cells(i, languageCol).Value), CStr(tablesSheet.Cells(i, DefCol.Image).Value), internalTables))
                    validTable = True
                    ' For ntaccount, the column-name cell holds semicolon-separated NT group
                    ' names, which are filtered to the existing ones. Both branches skip the rest
                    ' of the row, so ntaccount never gets the autonumber setting.
                    If tableName = "ntaccount" Then
                        tables(tableName).IsVirtualTable = True
                        If String.IsNullOrEmpty(CStr(tablesSheet.Cells(i, DefCol.ColumnName).Value)) Then
                            PMapp.AddNotPassedValidation(New PMMissingNTGroupException(i))
                            Continue For
                        Else
                            tables(tableName).NTGroupNames = PMapp.AD.GetExistingNTGroups(tablesSheet.Cells(i, DefCol.ColumnName).Value.ToString.Split(";"c))
                        End If
                        Continue For
                    Else
                        ' An "autonumber" value in the column-name cell (any case) turns on auto
                        ' numbering.
                        PMDesc.PMtables(tableName).UseAutoNumbering = If(tablesSheet.Cells(i, DefCol.ColumnName).Value, "").ToString().ToLower() = "autonumber"
                    End If

                Else
                    PMapp.AddNotPassedValidation(New PMTableNameReservedWordException(tableName))
                    validTable = False
                End If

            ElseIf validTable Then
                ' Empty names and names starting with # are skipped.
                columnName = PMDescriptor.SanitizeColumnName(CStr(tablesSheet.Cells(i, DefCol.ColumnName).Value))
                If Not String.IsNullOrEmpty(columnName) AndAlso Not columnName.StartsWith("#") Then
                    If PMapp.IsReservedWord(columnName) Then
                        PMapp.AddNotPassedValidation(New DatabaseReservedWordException(columnName))
                    End If
                    columnID = tableName & "." & columnName
                    ' The shown name comes from the language column; the constructor converts the
                    ' type, size and default value.
                    column = New PMColumn(PMapp, columnName, columnID, CStr(tablesSheet.Cells(i, languageCol).Value), CStr(tablesSheet.Cells(i, DefCol.KindOfField).Value), CInt(tablesSheet.Cells(i, DefCol.Size).Value), tablesSheet.Cells(i, DefCol.DefaultValue).Value)
                    ' Built-in columns go to internalColumns and the rest to columns; a duplicate
                    ' "table.column" id makes Add throw.
                    If Not PMApplication.IsBuiltInColumn(columnName) Then
                        columns.Add(columnID, column)
                    Else
                        internalColumns.Add(columnID, column)
                    End If
                    column.TableName = tableName
                    column.Index = CStr(tablesSheet.Cells(i, DefCol.Index).Value)
                    ' Only the main table reads the fields-displayed cell; other tables pass the
                    ' column's own name. The setter supplies defaults for empty values.
                    column.FieldsDisplay = CStr(If(tableName = PMDesc.MainTableName, tablesSheet.Cells(i, DefCol.FieldsDisplayed).Value, columnName))
                    column.RelatedTable = CStr(If(tablesSheet.Cells(i, DefCol.RelatedTable).Value, "")).ToLower
                    ' A link column with no related table uses its own name as the related table.
                    ' A non-link column that names one is reported.
                    If column.RelatedTable = "" AndAlso (column.ColumnType = PMColumnType.type_tablelink OrElse column.ColumnType = PMColumnType.type_multipletablelink) Then
                        column.RelatedTable = column.ColumnName
                    End If
                    If column.RelatedTable <> "" AndAlso column.ColumnType <> PMColumnType.type_tablelink AndAlso column.ColumnType <> PMColumnType.type_multipletablelink Then
                        PMapp.AddNotPassedValidation(New PMColumnInvalidTypeException(columnName, tableName, column.RelatedTable, column.ColumnType))
                    End If
                    ' Negative cell values are made positive; the setter may then remap 0, and it
                    ' relies on TableName being set above.
                    column.DisplayOrder = Math.Abs(CInt(If(tablesSheet.Cells(i, DefCol.DisplayOrder).Value, 0)))
                    If PMApplication.IsBuiltInColumn(columnName) Then
                        Select Case columnName
                            Case "number"
                                ' number becomes "Lnumber" and other built-ins keep their name.
                                ' User columns get "fieldid" plus their unique ID, for example ID
                                ' 17 gives "fieldid17".
                                column.ColumnAlias = "L" & columnName
                            Case Else
                                column.ColumnAlias = columnName
                        End Select
                    Else
                        column.ColumnAlias = "fieldid" & column.ID
                    End If

                    ' Width is clamped to 50–600, and an empty cell gives 50. For example, 30
                    ' becomes 50 and 800 becomes 600.
                    column.ColumnWidth = Math.Min(Math.Max(CInt(If(tablesSheet.Cells(i, DefCol.FieldWidth).Value, 50)), 50), 600)
                    column.IsConfidential = CommonUtility.String2Boolean(CStr(tablesSheet.Cells(i, DefCol.IsConfidential).Value), False)
                    column.ComputedExpression = CStr(tablesSheet.Cells(i, DefCol.ComputedExpression).Value)
                    column.VirtualExpression = CStr(tablesSheet.Cells(i, DefCol.VirtualExpression).Value)
                    If pmdefversion = 1 OrElse column.ColumnType = PMColumnType.type_multipletablelink Then
                        column.QDVPermission = PMColumn.AllowEntryE.None
                    Else
                        ' R, W and RW are read in any case; anything else gives None.
                        Select Case CStr(If(tablesSheet.Cells(i, DefCol.QDVPermission).Value, "")).ToUpper()
                            Case "R"
                                column.QDVPermission = PMColumn.AllowEntryE.Read_Only
                            Case "W"
                                column.QDVPermission = PMColumn.AllowEntryE.Write_Only
                            Case "RW"
                                column.QDVPermission = PMColumn.AllowEntryE.Read_Write
                            Case Else
                                column.QDVPermission = PMColumn.AllowEntryE.None
                        End Select

                        ' Outside the main table, and for tablelink or computed columns, RW (1)
                        ' drops to Read_Only (0) and W (3) drops to None. Read_Only is not above
                        ' 0, so it stays.
                        If tableName <> PMDesc.MainTableName OrElse column.ColumnType = PMColumnType.type_tablelink OrElse column.IsComputed Then
                            If column.QDVPermission > 0 Then
                                column.QDVPermission = CType(If(column.QDVPermission = PMColumn.AllowEntryE.Read_Write, 0, -1), PMColumn.AllowEntryE)
                            End If
                        End If
                    End If
                    column.SerieName = CStr(tablesSheet.Cells(i, DefCol.SerieName).Value)
                    column.IsQuickSearchEnabled = CommonUtility.String2Boolean(CStr(tablesSheet.Cells(i, DefCol.IsQuickSearchEnabled).Value), False)
                    Try
                        ' The cell's formula text is the format. For dates, "longdate" maps to the
                        ' current culture's long date pattern and any other text maps to the short
                        ' pattern. "@" is cleared for integer and float columns.
                        Dim columnformat As String = tablesSheet.Cells(i, DefCol.FieldFormat).Formula
                        If Not String.IsNullOrEmpty(columnformat) Then
                            If column.ColumnType = PMColumnType.type_date Then
                                Select Case columnformat.ToLower()
                                    Case "longdate"
                                        columnformat = DateTimeFormatInfo.CurrentInfo.LongDatePattern
                                    Case Else
                                        columnformat = DateTimeFormatInfo.CurrentInfo.ShortDatePattern
                                End Select
                            Else
                                If columnformat = "@" Then
                                    If column.ColumnType = PMColumnType.type_integer OrElse column.ColumnType = PMColumnType.type_float Then
                                        columnformat = ""
                                    End If
                                End If
                            End If
                            column.Format = columnformat
                        End If
                        ' Horizontal alignment is read from the same format cell.
                        column.HAlign = tablesSheet.Cells(i, DefCol.FieldFormat).HorizontalAlignment

                    Catch ex As Exception
                        ' A failure while reading the format or alignment is logged, and the
                        ' column keeps whatever was set before.
                        CommonUtility.HandleGeneralError(ex, False, "")
                    End Try
                    ' Stores the edited copy again, because the dictionary still holds the copy
                    ' added before these settings were made.
                    If Not PMApplication.IsBuiltInColumn(columnName) Then
                        columns(columnID) = column
                    Else
                        internalColumns(columnID) = column
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Takes the text between "]" and the first ";" and changes m to M. For example,
    ''' "[$-409]d/m/yyyy;@" gives "d/m/yyyy", which becomes "d/M/yyyy".
    ''' </summary>
    Private Shared Function CCellDateFormatToDateFormat(ByVal numFormat As String) As String
        Dim startIndex As Integer = numFormat.IndexOf("]") 'Find end of the bracket marking the language code
        If startIndex < 0 Then
            startIndex = 0
        End If
        Dim endIndex As Integer = numFormat.IndexOf(";")
        If endIndex < 0 Then
            endIndex = numFormat.Length - 1
        End If

        Return numFormat.Substring(startIndex + 1, endIndex - startIndex - 1).Replace("m", "M")

    End Function
End Class
