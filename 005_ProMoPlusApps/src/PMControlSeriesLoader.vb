Public Class PMControlSeriesLoader
    Private Enum DefCol
        Name = 0
        Item = 1
        NativeLanguage = 2
        English = 3
        Spanish = 4
        Dutch = 5
        Italian = 6
        German = 7
        Chinese = 8 'only for testing
    End Enum

    Public Shared Sub LoadPMControlSeries(ByVal PMapp As PMApplication, ByVal seriesSheet As SpreadsheetGear.IWorksheet, ByVal series As Dictionary(Of String, Dictionary(Of String, String)))
        Dim currSerieName As String = String.Empty
        Dim currKey As String
        ' Column of the active language's text, e.g. language number 1 reads column 3 (English).
        Dim natLangCol As Integer = DefCol.NativeLanguage + PMDesc.GetLanguageNo
        ' Rows 0 and 1 are never read as series rows.
        For i As Integer = 2 To seriesSheet.UsedRange.RowCount - 1
            currKey = If(seriesSheet.Cells(i, DefCol.Name).Value, String.Empty)
            'If the key of the series has more than one cell then the serie has a new name
            'and every cell inside of the merged cell has the value of the group key
            If currKey = "PROJECTS VIEW" OrElse currKey = "FILTERS VIEW" OrElse currKey = "BALANCE VIEW" Then
                'These are tabs that should be ignored
                currSerieName = String.Empty
                Continue For
            ElseIf Not String.IsNullOrEmpty(currKey) Then
                ' A filled name cell starts a new series; blank name cells keep adding items to
                ' the current one.
                currSerieName = currKey
                If Not series.ContainsKey(currSerieName) Then
                    series.Add(currSerieName, New Dictionary(Of String, String)) 'Add the serie name if does not exists.
                Else
                    ' A repeated series name is reported, and its rows are added to the existing
                    ' series.
                    PMapp.AddNotPassedValidation(New PMSerieAlreadyExistsException(currSerieName, i))
                End If
            End If
            'From this point on, everything should be inside of the current serie
            If Not series.ContainsKey(currSerieName) Then Continue For
            Dim comboboxValue = seriesSheet.Cells(i, DefCol.Item).Value
            currKey = If(comboboxValue, String.Empty)
            If Not series(currSerieName).ContainsKey(currKey) Then 'If the item doesn't exist then add it
                ' The first occurrence of an item wins, and a missing text is stored as an empty
                ' string.
                series(currSerieName).Add(currKey, If(seriesSheet.Cells(i, natLangCol).Value, String.Empty))
            Else
                ' A missing item becomes an empty key, so later blank rows are dropped without a
                ' warning.
                If Not String.IsNullOrEmpty(currKey) Then 'Do not warn when serieItem is empty
                    PMapp.AddNotPassedValidation(New PMSerieKeyAlreadyExistsException(currKey, currSerieName, i))
                End If
            End If
        Next
    End Sub

End Class
