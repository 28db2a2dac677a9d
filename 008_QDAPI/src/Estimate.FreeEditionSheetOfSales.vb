' Adds a sales sheet from a template workbook to an estimate workbook, but only under the Gold
' license. AddSheetOfSalesForFreeEdition finds the summary sheet and any existing free sales sheet
' from marker cells in column IV. It then inserts a fresh sheet or rebuilds the existing one.
' Rebuilding renames the old sheet first and copies its free_recover_ named ranges into the new
' sheet before deleting it. InsertFreeSheetOfSales fills a sheet from the template file and
' returns Nothing when the file is absent, which tells the caller to roll back.
Imports LorsaTro.Common
Imports SpreadsheetGear

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable


    ''' <summary>
    ''' AddSheetOfSalesForFreeEdition
    ''' </summary>
    Private Sub AddSheetOfSalesForFreeEdition(ByRef WBook As SpreadsheetGear.IWorkbook)
        ' Any license other than Gold returns at once and leaves the workbook untouched.
        If LicenseVersion.WhichVersion() <> LicenseVersion.QDV7Versions.QDVGold Then
            Return
        End If
        ' The value 5 is the limit for both the IV5 line count and the IV4 row index.
        Dim LimitedNumberOfLines As Integer = 5
        Dim CurrentRowIndex As Integer = 0
        Dim FoundFreeSheet As Boolean = False
        Dim SummarySheet As SpreadsheetGear.IWorksheet = Nothing
        Dim WsFreeSheetOfSales As SpreadsheetGear.IWorksheet = Nothing

        ' The scan stops at the summary sheet, so only sheets placed before it can be taken as the
        ' existing free sheet.
        For Each ws As SpreadsheetGear.IWorksheet In WBook.Worksheets
            Dim DisplayValues As SpreadsheetGear.Advanced.Cells.IValues
            DisplayValues = ws
            If ws.Cells("IV3").Text = "TEMPLATE" Then
                Continue For
            End If
            ' A blank IV2 falls through to the IV3 check, and any IV2 value other than SUMMARY
            ' skips the sheet.
            Select Case ws.Cells("IV2").Text
                Case "SUMMARY"
                    SummarySheet = ws
                    Exit For
                Case ""
                Case Else
                    Continue For
            End Select
            Select Case ws.Cells("IV3").Text
                Case "FREESHEETOFSALES"
                    ' A numeric IV5 of 5 or more ends the whole method with no change. A
                    ' non-numeric or smaller IV5 adopts the sheet and reads its row index from
                    ' IV4.
                    If IsNumeric(ws.Cells("IV5").Value) Then
                        If ws.Cells("IV5").Value >= LimitedNumberOfLines Then
                            Return
                        Else
                            CurrentRowIndex = ws.Cells("IV4").Value
                            FoundFreeSheet = True
                            WsFreeSheetOfSales = ws
                        End If
                    Else
                        CurrentRowIndex = ws.Cells("IV4").Value
                        FoundFreeSheet = True
                        WsFreeSheetOfSales = ws
                    End If
                Case Else
            End Select
        Next

        ' When no free sheet was found, a new one is added just before the summary sheet.
        If Not FoundFreeSheet Then
            Dim WsInserted As SpreadsheetGear.IWorksheet = WBook.Worksheets.AddBefore(SummarySheet)
            InsertFreeSheetOfSales(WsInserted)
        Else
            ' For example, IV4 = 2 rebuilds the sheet, while IV4 = 7 leaves it as it is.
            If CurrentRowIndex < LimitedNumberOfLines Then
                'Please delete unwanted sheets created befor myWBook.Delete or rename it
                'I need to delete later
                Dim OldFreeSheetName As String = WsFreeSheetOfSales.Name
                ' The rename frees the name "Sheet Of Sales" for the inserted sheet, and the time
                ' suffix gives the old sheet a separate name.
                WsFreeSheetOfSales.Name = "TempSheet" & Format(Now, "hhmmss")
                Dim WsInserted As SpreadsheetGear.IWorksheet = WBook.Worksheets.AddBefore(SummarySheet)
                Dim WsNewSheetCorrectlyInserted As SpreadsheetGear.IWorksheet = InsertFreeSheetOfSales(WsInserted)
                ' If the template is missing, the blank sheet is removed and the old name is
                ' restored, so the workbook returns to its earlier state.
                If WsNewSheetCorrectlyInserted Is Nothing Then
                    WsInserted.Delete()
                    WsFreeSheetOfSales.Name = OldFreeSheetName
                    Return
                End If
                For Each MyName As SpreadsheetGear.IName In WsFreeSheetOfSales.Names
                    Dim FreeRecoverNumber As String = ""
                    ' InStr returns a position, and any nonzero position counts as true. Mid keeps
                    ' the text from the prefix on, so "Sales!Free_Recover_12" gives
                    ' "Free_Recover_12", and names are matched case-insensitively on that suffix.
                    If InStr(MyName.Name.ToLower(), "free_recover_") Then
                        FreeRecoverNumber = Mid(MyName.Name, InStr(MyName.Name.ToLower(), "free_recover_"))
                    End If
                    If FreeRecoverNumber <> "" Then
                        For Each MybookName As SpreadsheetGear.IName In WsNewSheetCorrectlyInserted.Names
                            Dim MybookFreeRecoverNumber As String = ""
                            If InStr(MybookName.Name.ToLower(), "free_recover_") Then
                                MybookFreeRecoverNumber = Mid(MybookName.Name, InStr(MybookName.Name.ToLower(), "free_recover_"))
                            End If
                            If MybookFreeRecoverNumber.ToLower() = FreeRecoverNumber.ToLower() Then
                                'copy converted sheet into book's sheet

                                For CopyRowIndex As Integer = 0 To MyName.RefersToRange.RowCount - 1
                                    For CopyColIndex As Integer = 0 To MyName.RefersToRange.ColumnCount - 1
                                        ' Formulas are copied only where both ranges have the
                                        ' cell, so a smaller target range drops the extra rows and
                                        ' columns.
                                        If ((MybookName.RefersToRange.RowCount - 1 >= CopyRowIndex) And (MybookName.RefersToRange.ColumnCount - 1 >= CopyColIndex)) Then
                                            MybookName.RefersToRange(CopyRowIndex, CopyColIndex).Formula =
                                    MyName.RefersToRange(CopyRowIndex, CopyColIndex).Formula
                                        End If
                                    Next
                                Next
                                ' Only the first matching name on the new sheet receives the copy.
                                Exit For
                            Else

                            End If
                        Next
                    End If
                Next

                ' The old sheet is deleted only after all matching ranges have been copied.
                WsFreeSheetOfSales.Delete()
            Else

            End If
        End If
    End Sub

    Private Function InsertFreeSheetOfSales(ByRef WSheetTarget As SpreadsheetGear.IWorksheet) As SpreadsheetGear.IWorksheet
        ' The template file must be in the application startup folder.
        If IO.File.Exists(CommonUtility.ApplicationStartupPath() & "\free_sheet_of_sales.xls") Then
            WSheetTarget.Name = "Sheet Of Sales"
            Dim myCultureInfo As New System.Globalization.CultureInfo(My.Application.Culture.Name)
            ' Only the first worksheet of the template file is used, opened with the application's
            ' current culture.
            Dim WSheetOfSalesTarget As SpreadsheetGear.IWorksheet =
                SpreadsheetGear.Factory.GetWorkbook(CommonUtility.ApplicationStartupPath() & "\free_sheet_of_sales.xls", myCultureInfo).Worksheets(0)
            WSheetOfSalesTarget.Range.Copy(WSheetTarget.Range, , , False, False)
            ' Checkbox form controls are rebuilt one by one with their position, linked cell,
            ' value and caption. Other shape types are not added.
            For Each MyShape As SpreadsheetGear.Shapes.IShape In WSheetOfSalesTarget.Shapes
                If MyShape.Type = SpreadsheetGear.Shapes.ShapeType.FormControl
                    If MyShape.FormControlType = SpreadsheetGear.Shapes.FormControlType.CheckBox Then
                        Dim chk As Shapes.IShape = WSheetTarget.Shapes.AddFormControl(SpreadsheetGear.Shapes.FormControlType.CheckBox, MyShape.Left, MyShape.Top, MyShape.Width, MyShape.Height)

                        chk.ControlFormat.LinkedCell = MyShape.ControlFormat.LinkedCell
                        chk.ControlFormat.Value = MyShape.ControlFormat.Value
                        chk.TextFrame.Characters.Text = MyShape.TextFrame.Characters.Text
                    End If

                End If
            Next
            ' Names that already exist get their reference updated. Others are added under the
            ' name left after KeepNamingPartOnly strips any sheet prefix.
            For Each MyName As SpreadsheetGear.IName In WSheetOfSalesTarget.Names
                If WSheetTarget.Names.Contains(MyName) Then
                    WSheetTarget.Names.Item(KeepNamingPartOnly(MyName.Name)).RefersTo = MyName.RefersTo
                Else
                    WSheetTarget.Names.Add(KeepNamingPartOnly(MyName.Name), MyName.RefersTo)
                End If
            Next
            ' Flags the estimate as changed before returning the filled sheet.
            MustBeSaved = True
            Return WSheetTarget
        Else
            MyMsgBoxForAPI("Missing sheet of sales!", MsgBoxStyle.Critical, "", 0)
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Keep text after the "!"
    ''' </summary>
    Private Function KeepNamingPartOnly(FullName As String) As String
        ' Mid is 1-based, so "Sheet1!Total" gives "Total", and a name without "!" is returned
        ' unchanged.
        If InStr(FullName, "!") > 0 Then
            Return Mid(FullName, InStr(FullName, "!") + 1)
        End If
        Return FullName
    End Function
End Class
End Namespace
