''' <summary>
''' Loads control definitions from a definitions sheet and links each one to the cell on the
''' controls sheet that holds its name followed by ";". Reading starts at lastRowLoaded and stops at
''' a "FILTERS VIEW" or "BALANCE VIEW" row or at the end of the used range. The row where it stopped
''' is written back through lastRowLoaded for the caller. Each control is keyed by the lowercased
''' sheet name plus its merge-area address. A second control on an address already taken is stored
''' in PMDesc.PMInactiveControls and marked inactive.
''' </summary>
Public Class PMControlsLoader
    ''' <summary>
    ''' Loads every defined control in the PMDescProjets
    ''' </summary>
    ''' <param name="PMapp"></param>
    ''' <param name="controlDefsSheet"></param>
    ''' <param name="PMcontrols"></param>
    ''' <param name="controlsSheet"></param>
    ''' <param name="lastRowLoaded"></param>
    ''' <remarks></remarks>
    Public Shared Sub LoadPMControls(PMapp As PMApplication, controlDefsSheet As SpreadsheetGear.IWorksheet, PMcontrols As Dictionary(Of String, PMControl), controlsSheet As SpreadsheetGear.IWorksheet, ByRef lastRowLoaded As Integer)
        Dim multiLanguageCommentColumn As Integer
        ' Names already read in this call, so a repeated definition is reported instead of being
        ' built twice.
        Dim DefinedControls As New List(Of String)

        ' Lowercased prefix for the dictionary key, e.g. sheet "Projects" gives keys like
        ' "projects.$B$3:$D$3".
        Dim sheetName As String = controlsSheet.Name.ToLower & "."
        Dim row As Integer
        Dim name As String
        Dim fullAddress As String
        Dim control As PMControl
        With controlDefsSheet
            Select Case PMDescriptor.GetPMTemplateVersion(controlDefsSheet.Workbook)
                ' The comment text lives in a language-specific column offset from U (template
                ' version 1) or BA (other versions). For example, version 1 with GetLanguageNo
                ' returning 2 gives column 20 + 2 = 22.
                Case 1 : multiLanguageCommentColumn = controlDefsSheet.Range("U1").Column + PMDesc.GetLanguageNo
                Case Else : multiLanguageCommentColumn = controlDefsSheet.Range("BA1").Column + PMDesc.GetLanguageNo
            End Select
            ' Cells are zero-based here. After a normal finish, row equals UsedRange.RowCount.
            For row = lastRowLoaded To controlDefsSheet.UsedRange.RowCount - 1
                name = If(.Cells(row, 0).Value, String.Empty)
                Select Case name
                    Case "FILTERS VIEW" : Exit For ' break from the for
                    Case "BALANCE VIEW" : Exit For ' break from the for
                End Select
                If Not String.IsNullOrEmpty(name) Then
                    ' A leading "#" disables the definition. Its name is not recorded, so a later
                    ' active row with the same name is still accepted.
                    If name.StartsWith("#") Then Continue For 'Go Next if this control is commented
                    If Not DefinedControls.Contains(name) Then
                        DefinedControls.Add(name)
                        ' Whole-value, case-insensitive search, so "Budget" matches a cell
                        ' containing exactly "budget;".
                        Dim cell = controlsSheet.Range.Find(name & ";", Nothing, SpreadsheetGear.FindLookIn.Values, SpreadsheetGear.LookAt.Whole, SpreadsheetGear.SearchOrder.ByRows, SpreadsheetGear.SearchDirection.Next, False) 'All has to be found using xlValues and xlWhole.
                        If cell IsNot Nothing Then
                            fullAddress = sheetName & cell.EntireMergeArea.Address
                            'Start creating controls
                            ProMoPlus.Common.CommonUtility.WriteLog(name & " control found: " & fullAddress, False)
                            ' The A1 string "r+1:r+1" is one-based, so it selects the same
                            ' definition row as the zero-based Cells(row, …). The column 1 value
                            ' defaults to 1 and the column 12 value defaults to True when empty.
                            control = New PMControl(PMapp, controlsSheet, controlDefsSheet.Cells(row + 1 & ":" & row + 1), name, If(.Cells(row, 1).Value, 1), .Cells(row, 4).Value, .Cells(row, 5).Value, String.Empty, cell, .Cells(row, 8).Value, If(.Cells(row, 12).Value, True))
                            control.Mandatory = .Cells(row, 9).Value
                            control.LinkedToControl = .Cells(row, 10).Value
                            control.FieldsDisplay = If(.Cells(row, 6).Value, String.Empty)
                            control.Size = .Cells(row, 2).Value
                            control.Comment = .Cells(row, multiLanguageCommentColumn).Value
                            control.FontStyle = .Cells(row, 17).Value
                            control.FilterField = .Cells(row, 23).Value
                            control.IsConfidential = ProMoPlus.Common.CommonUtility.String2Boolean(.Cells(row, 19).Value, False)
                            control.VirtualExpression = .Cells(row, 20).Value
                            ' The first control found at an address stays active. Later ones are
                            ' collected per address as inactive alternatives.
                            If PMcontrols.ContainsKey(fullAddress) Then
                                ProMoPlus.Common.CommonUtility.WriteLog("Inactive control", False)
                                If Not PMDesc.PMInactiveControls.ContainsKey(fullAddress) Then PMDesc.PMInactiveControls.Add(fullAddress, New List(Of PMControl))
                                PMDesc.PMInactiveControls(fullAddress).Add(control)
                                control.IsActive = False
                            Else
                                PMcontrols.Add(fullAddress, control) 'Add control to the controls list
                            End If
                        Else
                            PMapp.AddNotPassedValidation(New PMControlCellNotFoundException(name)) 'Control is not found.
                        End If
                    Else
                        PMapp.AddNotPassedValidation(New PMControlAlreadyExistsException(name)) 'Ignore double controls
                    End If
                End If
            Next
            ' Written back so the caller sees where reading ended: the marker row or the row
            ' count.
            lastRowLoaded = row
        End With
    End Sub
End Class
