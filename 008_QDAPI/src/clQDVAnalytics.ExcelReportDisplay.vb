' Reads the report template's flags, merges the data source into the template, then opens the
' merged workbook in a visible Excel instance through COM interop. The workbook's data is
' refreshed, and a named macro may then be run. Each failing stage returns its own message built
' from the report and data-source paths; success returns an empty string. If an interop step
' fails, the workbook is closed without saving and Excel is quit, so the failed instance is not
' left running.
Imports Qdv
Imports Stimulsoft.Report
Imports SpreadsheetGear

Namespace QDAPI
Partial Public Class clQDVAnalytics

    ' --------------------------------------------------------
    ' Display a report using an existing Excel document as a report
    '   template.
    '
    ' The data source is merged into the template and the merged
    '   workbook is opened in Excel. If the template names a macro,
    '   it is run after the workbook has been refreshed.
    '
    ' Returns an empty string on success, otherwise an error message.
    ' --------------------------------------------------------
    Public Function DiplayExcelReportFromDataSource(
            ByVal FullPathToReport As String,
            ByVal FullPathToDataSource As String
    ) As String

        Try
            Dim ltlstOutCells As New List(Of String)
            Dim IsHorizontal As Boolean = False
            Dim HasColumnNames As Boolean = True
            Dim KeynamesCellRef As String = ""
            ' Flag reading runs first: a non-empty error stops before any merge. KeynamesCellRef,
            ' as left by this call, later decides whether a macro runs.
            Dim sError As String = GetFieldsReservedNamesInExcelReport(
                   FullPathToReport, IsHorizontal,
                   HasColumnNames, KeynamesCellRef)
            If sError <> "" Then
                Return String.Format("Cannot read flags from: {0}",
                    FullPathToReport) & vbCrLf & sError
            End If
            Dim FullPathToMergedReport As String =
                 AppendDataSourceToExcelReport(FullPathToDataSource, FullPathToReport,
                                        True, True, True,
                                        ltlstOutCells)
            ' An empty path from the merge counts as failure and gives the "Cannot merge" message.
            If FullPathToMergedReport <> "" Then

                Dim oEXCEL As Microsoft.Office.Interop.Excel.Application = Nothing
                Dim oBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

                Try
                    oEXCEL = New Microsoft.Office.Interop.Excel.Application
                    ' Visible and UserControl hand the instance to the user, so on success Excel
                    ' stays open after the function returns.
                    oEXCEL.Visible = True
                    oEXCEL.UserControl = True

                    oBook = oEXCEL.Workbooks.Open(FullPathToMergedReport)
                    ' RefreshAll comes before the macro call, so the macro works on refreshed
                    ' data.
                    oBook.RefreshAll()
                    If KeynamesCellRef <> "" Then
                        oEXCEL.Run(KeynamesCellRef)
                    End If

                    Return ""

                Catch ex As Exception
                    If (Not IsNothing(oBook)) Then

                        Try
                            ' Marking the book as saved lets Close proceed without a save prompt.
                            ' Cleanup errors are swallowed so the original exception message is
                            ' the one returned.
                            oBook.Saved = True
                            oBook.Close()
                        Catch
                        End Try

                    End If
                    If (Not IsNothing(oEXCEL)) Then
                        Try
                            oEXCEL.Quit()
                        Catch
                        End Try
                    End If
                    Return String.Format("Error while computing report: {0} " &
                                          "with data source: {1}",
                        FullPathToReport, FullPathToDataSource) & vbCrLf &
                       ex.Message
                End Try
            Else
                Return String.Format("Cannot merge data source with report: {0}!",
                   FullPathToReport)
            End If
        Catch ex As Exception
            ' Errors outside the interop block, such as an exception thrown while reading flags or
            ' merging, end up here.
            Return String.Format("Error attempting to display report: {0} " &
                                  "with data source: {1}",
                FullPathToReport, FullPathToDataSource) & vbCrLf & ex.Message
        End Try

    End Function

End Class
End Namespace
