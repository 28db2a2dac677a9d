Imports ProMoPlus.Apps

Public Class ReportFields
    ''' <summary>
    ''' Holds only the columns whose table is the main table; the constructor fills it, and its
    ''' order sets the order of the per-column entries.
    ''' </summary>
    Private PMcols As List(Of PMColumn)
    Public Sub New(PMcols As Dictionary(Of String, PMColumn))
        InitializeComponent()
        Me.PMcols = PMcols.Values.Where(Function(c) c.TableName = PMDesc.MainTableName).ToList()
        lwReportColumns.BeginUpdate()
        ' Each item pairs a caption with a subitem holding the field name that reports use; these
        ' fixed entries always come before the per-column ones.
        lwReportColumns.Items.Add(My.Resources.ReportFieldNumberOfProjects).SubItems.Add("NumberOfProjects")
        lwReportColumns.Items.Add(My.Resources.ReportFieldPercentOfProjects).SubItems.Add("PercentOfProjects")
        lwReportColumns.Items.Add(My.Resources.Numero).SubItems.Add("number")
        lwReportColumns.Items.Add(My.Resources.CategorieIndex).SubItems.Add("whoown")
        lwReportColumns.Items.Add(My.Resources.Categorie).SubItems.Add("ltlabel")
        lwReportColumns.Items.Add(My.Resources.DateDeCreation).SubItems.Add("creationdate")
        lwReportColumns.Items.Add(My.Resources.LastQdvPath).SubItems.Add("lastqdvpath")
        lwReportColumns.Items.Add(My.Resources.Utilisateur).SubItems.Add("lastchguser")
        lwReportColumns.Items.Add(My.Resources.LastChangeDate).SubItems.Add("lastchgdate")
        lwReportColumns.Items.Add("projectver").SubItems.Add("projectver")
        lwReportColumns.Items.Add(My.Resources.ColumnVersion).SubItems.Add("projectver_letter")
        lwReportColumns.Items.Add("isactive (only breakdown reports)").SubItems.Add("isactive")
        For Each c In Me.PMcols
            lwReportColumns.Items.Add(c.ShownFieldName).SubItems.Add(c.ColumnName)
            ' A list-backed column gets a second entry under its ID_ name, so a column named
            ' status also adds ID_status.
            If c.HasList Then
                '--- add the ID_XXX field to allow report on collection
                lwReportColumns.Items.Add(String.Format(My.Resources.ReportFieldMnemonic, c.ShownFieldName)).SubItems.Add("ID_" & c.ColumnName)
            End If
        Next
        lwReportColumns.EndUpdate()
    End Sub
    Private Sub ReportFields_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' Each of the two columns takes half the list width, and this is recomputed on every
        ' resize.
        lwReportColumns.Columns(0).Width = lwReportColumns.Width / 2
        lwReportColumns.Columns(1).Width = lwReportColumns.Width / 2
    End Sub

    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Me.Close()
    End Sub

    Private Sub ExportReportFields()
        Try
            ' VB upper bounds are inclusive, so Count + 1 rows fit the header row plus one row per
            ' item; 14 items give a 15-by-2 array.
            Dim ar(lwReportColumns.Items.Count, 1) As Object
            ' Row 0 carries the list's column headers, so the data rows start at index 1.
            ar(0, 0) = lwReportColumns.Columns(0).Text
            ar(0, 1) = lwReportColumns.Columns(1).Text
            Dim i As Integer = 1
            For Each li As ListViewItem In lwReportColumns.Items
                ar(i, 0) = li.Text
                ar(i, 1) = li.SubItems(1).Text
                i += 1
            Next
            ' The rows are passed in the same order as the list, with the header row first.
            XLRoutines.ExportToExcel("PMReportFields", ar, "", False, Nothing)
        Catch ex As Exception
            HandleGeneralError(ex)
        End Try
    End Sub

    Private Sub btnExport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnExport.Click
        ExportReportFields()
    End Sub
End Class
