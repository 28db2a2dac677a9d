Imports SpreadsheetGear.Advanced
Namespace QDAPI
Module MdlUnitConvertor
    ''' <summary>
    ''' Conversion factors keyed "unit|unit" in lower case. The dictionary stays Nothing until Init
    ''' runs, so GetConversionFactor must not be called before Init.
    ''' </summary>
    Private UnitConverterValues As Dictionary(Of String, Double) = Nothing
    ''' <summary>
    ''' Filled with one label per unit row whose column-1 type cell is not empty.
    ''' </summary>
    Private UnitConverterList As List(Of String) = Nothing 'Unitname [Unittype]

#Region "Init needed dictionaries"
    Sub Init()
        LoadDataIntoDictionaries()
    End Sub
    Function GetAvailableUnits() As List(Of String)
        ' Returns the module's own list instance, so a caller that modifies it changes the list
        ' for every other caller.
        Return UnitConverterList
    End Function
    ''' <summary>
    ''' Return conversion factor to convert SourceUnit to TargetUnit
    ''' </summary>
    ''' <param name="SourceUnit">Unit of the value to convert</param>
    ''' <param name="TargetUnit">Unit in which the value should be converted into</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetConversionFactor(ByVal SourceUnit As String, ByVal TargetUnit As String) As Double
        Dim SrcUnit As String = SourceUnit.ToLower.Trim
        Dim TrgUnit As String = TargetUnit.ToLower.Trim
        ' A missing pair and blank input both return the sentinel -9999999.9999, which
        ' ConvertUnits maps to #N/A.
        If Not SrcUnit = "" And Not TrgUnit = "" Then
            If UnitConverterValues.ContainsKey(SrcUnit & "|" & TrgUnit) Then
                Return UnitConverterValues.Item(SrcUnit & "|" & TrgUnit)
            Else
                Return -9999999.9999 ' Keep Error "NV"
            End If
        Else
            Return -9999999.9999 ' Keep Error "NV"
        End If
    End Function

    ''' <summary>
    ''' Read converter data from DataConversion.xlsx and store it in a dictionary: Key=SourceUnit;TheDest;Value=factor
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadDataIntoDictionaries()
        UnitConverterValues = New Dictionary(Of String, Double)
        UnitConverterList = New List(Of String)
        ' The converter table is an embedded workbook resource, read through a private workbook
        ' set.
        Dim stream As IO.Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("QDAPI.DataConversion.xlsx")
        Dim wbSet As SpreadsheetGear.IWorkbookSet = SpreadsheetGear.Factory.GetWorkbookSet()
        Dim wbook As SpreadsheetGear.IWorkbook = Nothing
        Try
            wbook = wbSet.Workbooks.OpenFromStream(stream)
        Catch
            ' If opening fails, the set and stream are released here and the exception is rethrown
            ' before any table reading.
            wbSet.Dispose()
            If stream IsNot Nothing Then stream.Dispose()
            Throw
        End Try
        Dim wsheet As SpreadsheetGear.IWorksheet = wbook.Worksheets(0)
        ' The advanced IValues view returns Nothing for an empty cell, and the loops below use
        ' that as the end-of-table marker.
        Dim wCells As SpreadsheetGear.Advanced.Cells.IValues = wsheet
        Dim aktUnitType As String = ""
        Dim startRow As Integer = 0
        Try
            For i As Integer = 0 To wsheet.UsedRange.RowCount - 1
                Dim wCell As SpreadsheetGear.Advanced.Cells.IValue
                'Lookup unit type
                wCell = wCells(i, 0)
                If IsNothing(wCell) = False Then
                    Dim aktType As String = wCell.Text
                    ' Column 0 holds the unit type. The first row of each new type is a header
                    ' row, and the unit rows for that type start on the next row.
                    If Not aktType = aktUnitType Then
                        aktUnitType = aktType
                        startRow = i + 1
                    Else
                        wCell = wCells(i, 2)
                        Dim TheDest As String = wCell.Text.Trim
                        Dim TheDestType As String = ""
                        wCell = wCells(i, 1)
                        If IsNothing(wCell) = False Then
                            TheDestType = wCell.Text.Trim
                            UnitConverterList.Add(TheDest & " (" & TheDestType & ")")
                        End If
                        TheDest = TheDest.ToLower
                        Dim col As Integer = 3 ' Unit factor starts at col 3
                        ' For the unit in row i, this walks every unit row j of the same group and
                        ' reads the factor from row i, column 3 + (j - startRow), so each group
                        ' forms a square matrix. For example, with a header in row 4, m in row 5
                        ' and km in row 6, row 5 yields "m|m" from column 3 and "m|km" from column
                        ' 4.
                        For j = startRow To 10000
                            wCell = wCells(j, 0)
                            If IsNothing(wCell) Then
                                Exit For
                            Else
                                aktType = wCell.Text
                                If Not aktType = aktUnitType Then
                                    Exit For
                                Else
                                    wCell = wCells(j, 2)
                                    Dim SrcUnit As String = wCell.Text.ToLower.Trim
                                    wCell = wCells(i, col)
                                    Dim Fact As Double = wCell.Number
                                    'Convert SrcUnit -> TheDest using factor Fact 
                                    UnitConverterValues.Add(TheDest & "|" & SrcUnit, Fact)
                                    col = col + 1
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        Catch ex As Exception
            Common.MyMsgBoxForAPI("Cannot load units from unit-converter!" & vbCrLf & ex.Message(), MsgBoxStyle.Critical, "", Nothing)
        Finally
            wbook.Close()
            wbSet.Dispose()
            stream.Dispose()
        End Try
    End Sub

#End Region

End Module
End Namespace
