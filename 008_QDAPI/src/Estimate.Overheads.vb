Imports SpreadsheetGear
Imports SpreadsheetGear.Advanced.Cells
Imports System.Transactions
Imports QDAPI.Common
Imports QdvDataAPI
Imports Allebex.Common

Namespace QDAPI
Partial Class Estimate
    Implements IDisposable


#Region "Overheads"

    Private Function OverheadVerifyMaterial(ByVal worksheet As IWorksheet, _
                                            ByVal Errordata As OverheadErrorData) As Integer
        'returns 0 if no change has happened
        '2 if an error has been found
        '1 if a not serious change  has been found
        'To know if the tab should be assessed again
        Dim returning As Integer = 0
        Dim KindID As String, Temp As String
        Dim setoffields As String = worksheet.Cells("IV4").Text
        Dim row As Integer
        Dim sellingCoefficientMT As Double
        Dim FullName As String
        Dim changedrows As Integer
        Dim worksheetvalues As IValues = worksheet
        Dim MTcmd As New SQLite.SQLiteCommand("", EstimateConnection)
        AddParameter2Cmd(MTcmd, "@SellingCoefficientMT", DbType.Double, 0, 0)
        AddParameter2Cmd(MTcmd, "@MaterialKindID", DbType.String, 0, "")
        AddParameter2Cmd(MTcmd, "@SetOfFields", DbType.String, 0, setoffields)
        AddParameter2Cmd(MTcmd, "@FullNameMT", DbType.String, 0, "")
        Initialize(False)
        ' Every stored kind of this set starts as 'Deleted'; rows still found on the sheet are
        ' re-marked below, so whatever remains 'Deleted' after the loop is removed from the table.
        Dim oleDataAdapter1 As New SQLite.SQLiteDataAdapter("SELECT *, 'Deleted' as Status FROM Material WHERE SetOfFields = @SetOfFields", EstimateConnection)
        oleDataAdapter1.SelectCommand.Parameters.AddWithValue("@SetOfFields", setoffields)
        Dim DTMaterial As New DataTable
        Dim MTColumns(0) As DataColumn
        Dim datarow As DataRow

        oleDataAdapter1.Fill(DTMaterial)
        MTColumns(0) = DTMaterial.Columns("MaterialKindID")
        DTMaterial.PrimaryKey = MTColumns

        Dim items As New SortedList(Of String, String)

        Dim WithMaterialOverhead As Boolean = (worksheet.Range("IK1").Value = 2)
        'we will change the properties for all cells with different selling coefficient
        'that means, we will loop through all overhead types and their names
        '    and after having done that, we will end the loop for all rows with data
        Dim NbOfRows As Integer = GetNbOfRows(worksheet)
        changedrows = 0
        For row = 11 To 11 + NbOfRows - 1
            If Not RowIsAHeaderRow(worksheet, row) Then
                KindID = GetTextFromCell2(worksheet, row, 0, "").ToUpper.Trim
                ' Codes longer than 15 characters are cut; the original cell text then differs
                ' from KindID and is handled below.
                If KindID.Length > 15 Then KindID = KindID.Substring(0, 15)
                'When there is data in the other columns, the Kind ID may not be empty
                If KindID = "" And row > 11 Then Continue For
                sellingCoefficientMT = 1
                ' Sheets other than MATERIAL keep a coefficient of 1; on MATERIAL sheets it is 0
                ' unless IK1 holds 2.
                If worksheet.Cells("IV2").Text = "MATERIAL" Then
                    If WithMaterialOverhead Then
                        sellingCoefficientMT = GetNumberFromCell(worksheetvalues, row, 9, 0)
                    Else
                        sellingCoefficientMT = 0
                    End If
                End If
                FullName = ""
                ' Row 11 never gets a full name.
                If row <> 11 Then
                    FullName = GetTextFromCell2(worksheet, row, 1, "").Trim
                End If
                'We first check if the code has the right "number" type 
                '         (cannot start with a digit or may not contain special characters)
                Select Case IsAlphaNumeric(KindID, False, True, False)
                    Case 1
                        ' Without Errordata the faulty row is skipped and checking goes on; with
                        ' Errordata the first error stops the check with 2, leaving updates and
                        ' inserts already run for earlier rows in place and skipping the delete
                        ' step.
                        OverheadHasErrors = True
                        If Errordata Is Nothing Then
                            Continue For
                        Else
                            With Errordata
                                .sheet = worksheet.Name
                                .row = row
                                .col = 0
                                .ErrNumber = OverheadErrorNumber.NotAlphaNumeric
                            End With
                            Return (2)
                        End If
                    Case 0

                    Case 2
                        'non critical data change
                End Select
                'The code is not acceptable if one of the following conditions is met:
                'The code already exists (all letters capital)
                If items.ContainsKey(KindID) Then
                    OverheadHasErrors = True
                    If Errordata Is Nothing Then
                        Continue For
                    End If
                    With Errordata
                        .sheet = worksheet.Name
                        .row = row
                        .col = 0
                        .ErrNumber = OverheadErrorNumber.DoubleEntry
                        ' The normalised code is written back before reporting, unless the cell
                        ' holds a formula.
                        If Not worksheet.Cells(row, 0).HasFormula Then _
                                worksheetvalues.SetText(row, 0, KindID)
                    End With
                    Return (2)
                End If
                'The kindID cell may not contain lower case, starting and/or ending spaces
                If KindID <> GetTextFromCell2(worksheet, row, 0, "") Then
                    'As the value will be calculated, it has to be handled as a formula
                    If worksheet.Cells(row, 0).HasFormula Then
                        OverheadHasErrors = True
                        If Errordata Is Nothing Then
                            Continue For
                        End If
                        With Errordata
                            .sheet = worksheet.Name
                            .row = row
                            .col = 0 '(column 0 => name is entered in column A)
                            If GetTextFromCell2(worksheet, row, 0, "").Trim.Length > 15 Then
                                .ErrNumber = OverheadErrorNumber.ToLong
                            ElseIf KindID <> GetTextFromCell2(worksheet, row, 0, "").Trim Then
                                .ErrNumber = OverheadErrorNumber.NotCapitals 'just to tell the truth, but anyway        
                            Else
                                .ErrNumber = OverheadErrorNumber.StartsOrEndsWithBlank
                            End If
                        End With
                        Return (2)
                    Else
                        ' The cell is rewritten with the upper-case, trimmed and truncated code.
                        worksheetvalues.SetText(row, 0, KindID)
                    End If
                End If
                'Then we check if the kinds exist:
                datarow = DTMaterial.Rows.Find(KindID)
                'if it exists, we check if the sellingCoefficient has changed:
                If Not datarow Is Nothing Then
                    ' Comparing the ratio rounded to 8 digits keeps floating point noise from
                    ' counting as a change, e.g. 1.15 against a stored 1.1500000001 gives a ratio
                    ' that rounds to 1.
                    If sellingCoefficientMT <> datarow("SellingCoefficientMT") AndAlso _
                            RoundNumber(sellingCoefficientMT / datarow("SellingCoefficientMT"), 8) <> 1 Then
                        'We then  modify the record of that kind with the new selling coefficient
                        MTcmd.CommandText = "UPDATE Material SET " _
                                & "SellingCoefficientMT = @SellingCoefficientMT, FullNameMT = @FullNameMT" _
                                & " WHERE MaterialKindID = @MaterialKindID AND SetOfFields = @SetOfFields"
                        MTcmd.Parameters("@SellingCoefficientMT").Value = sellingCoefficientMT
                        MTcmd.Parameters("@MaterialKindID").Value = KindID
                        MTcmd.Parameters("@FullNameMT").Value = FullName
                        MTcmd.ExecuteNonQuery()
                        datarow("Status") = "Changed"
                        changedrows += 1
                    ElseIf FullName <> datarow("FullNameMT") Then
                        MTcmd.CommandText = "UPDATE Material SET " _
                                & "FullNameMT = @FullNameMT" _
                                & " WHERE MaterialKindID = @MaterialKindID AND SetOfFields = @SetOfFields"
                        MTcmd.Parameters("@MaterialKindID").Value = KindID
                        MTcmd.Parameters("@FullNameMT").Value = FullName
                        MTcmd.ExecuteNonQuery()
                        datarow("Status") = "NameChanged"
                    Else
                        datarow("Status") = "Normal"
                    End If
                Else
                    'if the kindID did not exist, insert a record of that kind with the new coefficient
                    MTcmd.CommandText = "INSERT INTO Material (SetOfFields, MaterialKindID, " _
                            & "SellingCoefficientMT, FullNameMT) Values(@SetOfFields, @MaterialKindID, " _
                            & "@SellingCoefficientMT, @FullNameMT)"
                    MTcmd.Parameters("@SellingCoefficientMT").Value = sellingCoefficientMT
                    MTcmd.Parameters("@MaterialKindID").Value = KindID
                    MTcmd.Parameters("@FullNameMT").Value = FullName
                    MTcmd.ExecuteNonQuery()
                    ' The new row is added to DTMaterial as 'Added' so it is not deleted and its
                    ' data is flagged as wrong below.
                    datarow = DTMaterial.NewRow
                    datarow("MaterialKindID") = KindID
                    datarow("Status") = "Added"
                    DTMaterial.Rows.Add(datarow)
                End If
                ' A kind is registered only after all checks pass, so a row skipped with Continue
                ' For leaves its stored record marked 'Deleted' and it is deleted below.
                items.Add(KindID, Nothing)
            End If
        Next
        Temp = ""
        'The default value must be at its old place or at the end of the overhead list
        If worksheet.Cells("IV2").Text = "MATERIAL" Then
            Temp = GetTextFromCell2(worksheet, 2, 4, "").ToUpper
        Else
            Temp = GetTextFromCell2(worksheet, 2, 9, "").ToUpper
        End If
        ' An unknown default is cleared; with Errordata it is reported at the default cell of this
        ' sheet type.
        If Not items.ContainsKey(Temp) Then
            Temp = "" 'for the price calculation function no error message is shown
            If Not Errordata Is Nothing Then
                With Errordata
                    .sheet = worksheet.Name
                    .row = 2
                    .col = If(worksheet.Cells("IV2").Text = "MATERIAL", 4, 9)
                    .ErrNumber = OverheadErrorNumber.DefaultValueInvalid
                End With
                Return (2)
            End If
        End If
        KindID = setoffields & "_KindID"
        If VarColsMinutes.ContainsKey(KindID) Then
            ' ColumnDefiner is a Structure: the copy is changed, then stored back.
            Dim KindDef As ColumnDefiner = VarColsMinutes(KindID)
            With KindDef
                If .DefaultValueTextField <> Temp Then
                    .DefaultValueTextField = Temp
                    VarColsMinutes(KindID) = KindDef
                    SetColumnDefinition(View.General, KindDef, False, True, "", True)
                    AdaptDefaultKinds(setoffields)
                    ' Forcing changedrows to NbOfRows makes the ratio 1, which always exceeds the
                    ' 20% limit below.
                    changedrows = NbOfRows 'data has to be changed...
                End If
            End With
        End If
        'if more than 20% of the rows have changed, all detail rows will be recalculated

        If (changedrows / NbOfRows) > 0.2 Then
            MustRecalcDetailRowsSelling = True
            SetBoQIsWrongFlags(True, "")
            mustrecord = True
        End If
        'We remove all kindIDs that are no longer in the sheet
        Dim ColNames As New List(Of String)
        ' These columns are used only for MATERIAL sheets; planner sheets receive an empty list.
        ColNames.Add(setoffields & "_SellingCoefficientFromOVH")
        ColNames.Add(setoffields & "_SellingCoefficient")
        For Each datarow In DTMaterial.Rows
            Select Case datarow("Status")
                Case "Normal"
                Case "NameChanged"
                    returning = 1
                    mustrecord = True
                Case "Deleted", "Added", "Changed"
                    ' Per-kind flags are needed only when the full recalculation is not already
                    ' requested.
                    If Not MustRecalcAllDetailRowsSelling Then
                        If worksheet.Cells("IV2").Text = "MATERIAL" Then
                            SetDataIsWrongOnMaterial(setoffields, "MaterialKindID",
                                                    datarow("MaterialKindID"),
                                                    False, True, ColNames)
                        Else
                            SetDataIsWrongOnPlanner(setoffields, datarow("MaterialKindID"),
                                                    False, True, New List(Of String))
                        End If
                    End If
                    returning = 1
            End Select
            ' The delete comes after the per-kind flagging so rows that still use the removed kind
            ' get marked first.
            If datarow("Status") = "Deleted" Then
                'Data is deleted only once the overhead is verified
                MTcmd.CommandText = "DELETE FROM Material WHERE MaterialKindID = @MaterialKindID AND SetOfFields = @SetOfFields"
                MTcmd.Parameters("@MaterialKindID").Value = datarow("MaterialKindID")
                MTcmd.ExecuteNonQuery()
            End If
        Next
        ' Listeners are told only when at least one kind was added, changed, renamed or deleted.
        If returning = 1 Then
            RaiseDbaseChangedEvent(WhatIsChanged.UndefinedData, "", 0)
        End If
        ' This runs on every completed check, whether or not anything changed.
        SetMaterialIsPartOfPrices(setoffields, WithMaterialOverhead)

        MTcmd.Dispose()

        Return (returning)

    End Function

    Private Function CheckSlaveValues(ByVal ValueString As String, ByVal SlaveColumnID As String,
                                          ByRef AdaptedValues As String) As Boolean

        'This function checks if the values in the different value fields of the SlaveCOlumnList fits the ones listed in the Overhead (LABOUR or MATERIAL)

        'slavecommalist must be split as a List (of Strings)
        'The Strings must be trimmed and translated to capitals
        'It must be checked if all values correspond to existing things in the overhead (LABOUR or MATERIAL)
        'The first time a value in a formula is checked, an overview is made
        '     of the existing things in the Overhead (LABOUR or MATERIAL) (all of them in capitals)
        'If the values correspond, "true" is returned and the adapted string (only containing allowed items)
        'If not, "false" is returned
        Dim ValueList As List(Of String) = ValueString.Split(",").ToList
        AdaptedValues = ""
        ' The valid codes are collected once per SlaveColumnID and reused. When no sheet matches,
        ' nothing is stored, so the search repeats on every call and the result is False.
        If Not ValidFieldsForSlaveLists.ContainsKey(SlaveColumnID) Then
            'The values must come from the OverheadWorksheet and must be copied before the sheet(s) is/are deleted
            For Each sheet As IWorksheet In OverheadWorkbook.Worksheets
                ' TEMPLATE sheets are never a source of valid codes.
                If sheet.Cells("IV3").Text = "TEMPLATE" Then Continue For
                ' A slave column may refer to the set either by its name or by its name with
                ' "_KindID".
                If sheet.Cells("IV4").Text = SlaveColumnID OrElse _
                        sheet.Cells("IV4").Text & "_KindID" = SlaveColumnID Then
                    ValidFieldsForSlaveLists.Add(SlaveColumnID, New List(Of String))
                    'the Generic.List of values (ValidFieldsForSlaveLists.Item(SlaveColumnID) is still empty.
                    'We are going to feed it with data
                    Dim NbOfRows As Integer = GetNbOfRows(sheet)
                    For row As Integer = 11 To 11 + NbOfRows - 1
                        ' Codes are stored upper-case and trimmed like the values they are
                        ' compared with; an empty code row adds "" as a valid value.
                        Dim ImportantInfo As String = GetTextFromCell2(sheet, row, 0, "").ToUpper.Trim
                        'Only add info that is not already included. Thisstep gives us the opportunity to Trim the name of the allowed value
                        If Not ValidFieldsForSlaveLists(SlaveColumnID).Contains(ImportantInfo) Then _
                                ValidFieldsForSlaveLists(SlaveColumnID).Add(ImportantInfo)
                    Next
                    ' Only the first matching sheet supplies the codes.
                    Exit For
                End If
            Next
        End If
        If ValidFieldsForSlaveLists.ContainsKey(SlaveColumnID) Then
            ' An empty ValueString splits into one empty value, which is valid only if "" was
            ' collected.
            For Each cell As String In ValueList
                cell = cell.ToUpper.Trim
                If Not ValidFieldsForSlaveLists(SlaveColumnID).Contains(cell) Then
                    'we stop, the calling function will ask the user what to do
                    Return False
                End If
                If AdaptedValues = "" Then
                    AdaptedValues = cell
                Else
                    ' Example: " a, b" becomes "A,B". Duplicates in ValueString are kept.
                    AdaptedValues &= "," & cell
                End If
            Next
            Return True 'all values are OK and adapted values are awailable
        Else
            Return False
        End If
    End Function


#End Region

End Class
End Namespace
