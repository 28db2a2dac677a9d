' Shows or hides rows and columns on workbook sheets, and removes the overhead entry from the
' SQLite store. Both show/hide routines use a Static flag so that a nested call made while one is
' running returns at once, and a Finally block always clears that flag. Workbook-wide changes run
' inside a BeginUpdate/EndUpdate pair and recalculate first. Overhead sheets are matched by the
' text in cell IV2 and have their protection lifted and restored around each change.
Imports System.Windows.Forms
Imports SpreadsheetGear
Imports LorsaTro.Common

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable


#Region "SubsForm"

    Public Sub ShowHideInUserColumns(ByVal Workbook As IWorkbook, ByVal Password As String, ByVal Show As Boolean)
        ' Static, so one flag is shared by every call on every instance; it blocks re-entry only,
        ' not a later call.
        Static alreadyInCall As Boolean = False

        If alreadyInCall Then
            Exit Sub
        End If

        alreadyInCall = True
        Try
            Workbook.WorkbookSet.BeginUpdate()

            Workbook.WorkbookSet.Calculate()

            For Each Sheet As IWorksheet In Workbook.Worksheets
                ' User sheets pass "A1" and False, and all other sheets pass "A2" and True; the
                ' Show flag changes only the fourth and fifth arguments.
                If IsUserSheet(Sheet) Then
                    If Show Then
                        ShowHideRowsAndColumns(Sheet, Password, True, True, True, "A1", False)
                    Else
                        ShowHideRowsAndColumns(Sheet, Password, True, False, False, "A1", False)
                    End If
                Else
                    If Show Then
                        ShowHideRowsAndColumns(Sheet, Password, True, True, True, "A2", True)
                    Else
                        ShowHideRowsAndColumns(Sheet, Password, True, False, False, "A2", True)
                    End If
                End If
            Next
        Finally
            ' EndUpdate sits in Finally, so an exception thrown on one sheet still closes the
            ' update opened above.
            Workbook.WorkbookSet.EndUpdate()
            alreadyInCall = False
        End Try
    End Sub

    Public Sub ShowHideOverheadTaskRows(Optional Sheet As IWorksheet = Nothing)
        Static alreadyInCall As Boolean = False

        If alreadyInCall Then
            Exit Sub
        End If

        alreadyInCall = True
        Try
            For Each osheet As IWorksheet In OverheadWorkbook.Worksheets
                If osheet.Visible <> SheetVisibility.Hidden Then
                    ' When Sheet is Nothing, every visible overhead sheet is processed; otherwise
                    ' only that one sheet is.
                    If Sheet Is Nothing OrElse (Not Sheet Is Nothing AndAlso osheet Is Sheet) Then
                        Select Case osheet.Cells("IV2").Text
                            Case "CURRENCIES", "MATERIAL", "WORKFORCE", "FAMILIES", "PLANNER", "MANUFACTURERS", "SUPPLIERS", "USER DEFINED FIELDS", "CUSTOM COLUMNS", _
                            "LIST BOX", "TIMEFRAMEM", "TIMEFRAMEW"
                                Dim NbOFRows = GetNbOfRows(osheet)
                                Dim shift As Integer = MaxViews
                                If osheet.Cells("IV2").Text = "PLANNER" Then
                                    shift = 12
                                End If

                                ' For example, a PLANNER sheet with 5 rows gives start 12+5+3=20
                                ' and end 20+5+2=27 (zero-based), so rows 20 to 27 follow Hat and
                                ' row 26 is always hidden.
                                Dim startpsit As Integer = shift + NbOFRows + 3
                                Dim endposit As Integer = startpsit + NbOFRows + 2

                                Dim rowpos As Integer = endposit - 1

                                ' Saves the protection state so the sheet is protected again only
                                ' if it was protected before.
                                Dim bheet As Boolean = osheet.ProtectContents
                                osheet.Unprotect("")

                                osheet.Cells(startpsit, 0, endposit, 0).EntireRow.Hidden = Not Hat

                                osheet.Cells(rowpos, 0).EntireRow.Hidden = True

                                If bheet Then
                                    osheet.Protect("")
                                End If
                        End Select
                    End If
                End If
            Next
        Finally
            alreadyInCall = False
        End Try
    End Sub


    Public Sub RemoveOverheadDatasheet()
        Dim mycmd = GetNewCommand()
        Try
            SQLiteExecNonQuery("DELETE FROM Environ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND UPPER(ID)= '" & UCase("#OVERHEAD#") & "'", mycmd)
        Finally
            ' The command is disposed even when the delete throws; in that case mustrecord stays
            ' unchanged.
            mycmd.Dispose()
        End Try

        mustrecord = True
    End Sub

#End Region

End Class
End Namespace
