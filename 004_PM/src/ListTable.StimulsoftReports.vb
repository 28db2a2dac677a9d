' Handles the list form's document and report actions: saving a stored document to disk, exporting
' the project list into a copy of an Excel template, and opening the Stimulsoft report designer.
' To save a document, the code fetches it into a temporary zip, extracts it under the chosen name,
' and deletes the temporary zip whatever the outcome. Each designer path gets its data from
' GetMRTDataSource. That method loads the main table filtered by the outline filter and the user's
' branch access, then each related non-internal table limited to rows the projects table
' references, then sets captions and adds relations. Most failures go to the general error handler
' and are not rethrown.
Partial Friend Class ListTable
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requise par le Concepteur Windows Form

    Private Sub NMnuSaveDoc_Activate(sender As Object, e As System.EventArgs) Handles NMnuSaveDoc.Click
        Try
            ' The click does nothing unless the form was opened from document management and the
            ' selected row is a plain document.
            If (Me.CalledFromForm = ProMoPlus.Apps.ListTableEnum.DocumentManagement) Then
                If (CInt(Me.GetCurrentGridColValue("document_type")) = ProMoPlus.Apps.DocTypeID.Document) Then
                    Dim docName As String = CStr(Me.dgList.Item(Me.dgList.CurrentRowIndex, Me.dgList.IndexByName("ItemName")))
                    ' The stored name's extension drives the filter and default extension, so
                    ' "plan.pdf" gives ".pdf" and the filter "*.pdf|*.pdf".
                    Dim docExt = System.IO.Path.GetExtension(docName)
                    Dim dlg As New SaveFileDialog
                    dlg.DefaultExt = docExt
                    dlg.FileName = docName
                    dlg.AddExtension = True
                    dlg.Title = My.Resources.SaveDocument
                    dlg.Filter = (String.Format("*{0}|*{0}", docExt))
                    dlg.OverwritePrompt = True
                    dlg.InitialDirectory = MainModule.PMapp.UserSettings.SaveDocumentInitialDirectory
                    If dlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                        If SaveDocument(docName, dlg.FileName) Then
                            ' The start folder is remembered only after a successful save, so a
                            ' cancelled or failed save keeps the previous folder.
                            MainModule.PMapp.UserSettings.SaveDocumentInitialDirectory = System.IO.Path.GetDirectoryName(dlg.FileName)
                            MessageBox.Show(String.Format(My.Resources.MsgBoxDocumentSaved, docName), "",
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
                            ' Opens the folder that now holds the saved file.
                            LorsaTro.Common.CommonUtility.TryOpenDirectory(System.IO.Path.GetDirectoryName(dlg.FileName))
                        Else
                            MessageBox.Show(String.Format(My.Resources.MsgBoxDocumentNotSaved, docName), "",
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        End If
                    End If
                    dlg = Nothing
                End If
            End If
        Catch ex As Exception
            ProMoPlus.Common.CommonUtility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the document was fetched into the temporary zip and then extracted.
    ''' Exceptions reach the caller's handler, but Finally still deletes the temporary zip on every
    ''' path.
    ''' </summary>
    Private Function SaveDocument(docName As String, targetFileName As String) As Boolean
        Dim tmpZipFileName = LorsaTro.Common.CommonUtility.GetQdvTempFileName(".zip", "ProMo+", IO.Path.GetFileNameWithoutExtension(docName) + "_", False)
        Try
            If GetDocumentFromList(docName, tmpZipFileName) <> "" Then
                ' The zip is extracted into the target's folder under the target's file name, so
                ' choosing C:\Out\plan.pdf yields plan.pdf in C:\Out.
                If ProMoPlus.Apps.ZipUtility.UnZip(tmpZipFileName, IO.Path.GetDirectoryName(targetFileName), IO.Path.GetFileName(targetFileName), Nothing) Then
                    Return True
                End If
            End If
            Return False
        Finally
            ProMoPlus.Common.CommonUtility.SafeDeleteFile(tmpZipFileName)
        End Try
    End Function

#Region "Reporting"

    'Export to Excel
    Private Sub CreateReportProjectDetail()
        Try
            ' The template must sit in the executable's folder. It is copied, with overwrite, to a
            ' temporary file, so the template itself is never modified.
            Dim ExcelTemplatePath = MainModule.GetPath(System.Windows.Forms.Application.ExecutablePath) + "Excel Template.xls"
            'Copy template to temp file
            Dim tempFileName = LorsaTro.Common.CommonUtility.GetQdvTempFileName(System.IO.Path.GetExtension(ExcelTemplatePath), "QDVTempFiles", "ProjectDetail_", False)
            System.IO.File.Copy(ExcelTemplatePath, tempFileName, True)

            'Open Excel file
            Dim wkb As SpreadsheetGear.IWorkbook = SpreadsheetGear.Factory.GetWorkbook(tempFileName)
            Dim tmpSht As SpreadsheetGear.IWorksheet
            tmpSht = wkb.Worksheets(0) 'first worksheet

            'Fill first sheet with main table info
            PasteProjectsWorksheet(wkb)

            'Delete unused sheets
            Dim dataSht As SpreadsheetGear.IWorksheet = wkb.Worksheets("data")
            ' The "data" and "tree" sheets are deleted only when the lookup finds them, so the
            ' export keeps just the sheets filled by PasteProjectsWorksheet and any others.
            If dataSht IsNot Nothing Then dataSht.Delete()
            Dim treeSht As SpreadsheetGear.IWorksheet = wkb.Worksheets("tree")
            If treeSht IsNot Nothing Then treeSht.Delete()

            'Save document
            wkb.Save()

            ' The workbook is saved and closed before Process.Start, so the file is written and
            ' released before the shell opens it with the application associated with its
            ' extension.
            wkb.Close()

            Process.Start(tempFileName)
        Catch ex As Exception
            Utility.HandleGeneralError(ex, True, "")
        End Try
    End Sub
#End Region

#Region "Stimulsoft Reports"

    Private Sub btnOpenBlankReportDesigner_Click(sender As System.Object, e As System.EventArgs) Handles btnOpenBlankReportDesigner.Click
        OpenBlankReportDesigner()
    End Sub
    Private Sub btnEditReportInDesigner_Click(sender As System.Object, e As System.EventArgs) Handles btnEditReportInDesigner.Click
        EditReportInDesigner()
    End Sub
    ''' <summary>
    ''' Starts a new report with VB scripting and the full report dataset, then opens the designer.
    ''' Finally restores the cursor even when building the data fails.
    ''' </summary>
    Private Sub OpenBlankReportDesigner()
        Me.Cursor = Cursors.WaitCursor
        Try
            Dim ds As DataSet = GetMRTDataSource()

            Dim report As New Stimulsoft.Report.StiReport
            report.ScriptLanguage = Stimulsoft.Report.StiReportLanguageType.VB
            report.RegData(ds)

            report.Design(False)
        Catch ex As Exception
            Utility.HandleGeneralError(ex, True, "")
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' The report file comes from one of two places. For a report-type row, the user picks a save
    ''' location, the stored report is fetched and copied there with overwrite, and the designer
    ''' edits that copy. For other rows, the name is resolved inside the application's reports
    ''' directory. Cancelling the dialog exits before any data is built.
    ''' </summary>
    Private Sub EditReportInDesigner()
        Try
            Dim document_type As Integer = GetCurrentGridColValue("document_type")
            Dim id As Integer = getSelectedItemID(dgList)
            Dim reportFileName As String
            Dim reportName = GetCurrentGridColValue("ItemName")
            If document_type = ProMoPlus.Apps.DocTypeID.Report Then
                Dim dlg As New SaveFileDialog
                dlg.DefaultExt = ".mrt"
                dlg.FileName = reportName
                dlg.AddExtension = True
                dlg.Title = My.Resources.SaveDocument
                dlg.Filter = (String.Format("*{0}|*{0}", ".mrt"))
                dlg.OverwritePrompt = True
                dlg.InitialDirectory = MainModule.PMapp.UserSettings.SaveDocumentInitialDirectory
                If dlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    Me.Cursor = Cursors.WaitCursor
                    reportFileName = GetFileFromDataBaseReports(reportName)
                    IO.File.Copy(reportFileName, dlg.FileName, True)
                    reportFileName = dlg.FileName
                Else
                    Exit Sub
                End If
                dlg = Nothing
            Else
                reportFileName = IO.Path.Combine(MainModule.PMapp.GetPMappReportsDirectory(), reportName)
            End If

            ' Set again because the reports-directory branch never set the wait cursor.
            Me.Cursor = Cursors.WaitCursor

            Dim ds As DataSet = GetMRTDataSource()
            Dim report As New Stimulsoft.Report.StiReport
            report.ScriptLanguage = Stimulsoft.Report.StiReportLanguageType.VB
            report.Load(reportFileName)
            report.RegData(ds)
            ' Synchronize runs after RegData so the loaded report's dictionary picks up the
            ' tables, columns and relations of the freshly registered dataset.
            report.Dictionary.Synchronize()
            report.Design(False)
        Catch ex As Exception
            Utility.HandleGeneralError(ex, True, "")
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    'Old code : report viewer
    Private Sub CreateMRTReport(fileName As String)
        ' Follows the same load, register and synchronize order as EditReportInDesigner but opens
        ' the viewer. Nothing is caught here, so errors reach the caller.
        Dim ds As DataSet = GetMRTDataSource()

        Dim report As New Stimulsoft.Report.StiReport
        report.ScriptLanguage = Stimulsoft.Report.StiReportLanguageType.VB
        report.Load(fileName)
        report.RegData(ds)
        report.Dictionary.Synchronize()
        report.Show()
    End Sub

    Private Function GetMRTDataSource() As DataSet
        Dim connection As LorsaTro.Data.ConnectionManager = MasterConMgr
        Dim ds As New DataSet("ProMo+")
        'Add tables and relations

        'Build where clause for each (used only for the main table)
        Dim where As String = "WHERE isactive=1 " & If(String.IsNullOrEmpty(Outl.CurrentFilter), "", " and " & Outl.CurrentFilter)
        ' Users without all-branch access get one more condition. With UCC enabled, a project must
        ' be linked to the user's BU, or to a BU whose code equals the label, from its third
        ' character on, of a branch the user can access. Otherwise the owner must start with the
        ' user's access-level ID or be one of the user's branches.
        If CurrentUser.HasAllBranchAccess = False Then
            If PMapp.UCCEnabled Then
                where &= "and exists(select * from eucc_projects_bu a where a.pid = p.id and (a.bu_id = " _
                    & CurrentUser.BUid _
                    & " or a.bu_id in (select a.id from eucc_bu a where a.bu_code in (select substring(b.label,3,100) from list_tree b join users_branch_access c on c.uid = " _
                    & CurrentUser.ID & " and c.bid = b.id))))"
            Else
                where &= String.Format("and (p.whoown LIKE {0} or p.whoown in (select bid from users_branch_access uba where uba.uid = {1}))", MainModule.SQLString(CurrentUser.AccessLevelID + "%"), CurrentUser.ID)
            End If
        End If

        Dim selboTables As String = PMDesc.PMtables(PMDesc.MainTableName).ReportRequest
        ' The main ReportRequest is cut from "FROM projects p" onward and wrapped as a projectid
        ' subquery, so the outer select returns every projects column. For example, "select p.a
        ' FROM projects p join x ..." becomes "select px.* from projects px where px.projectid in
        ' (select p.projectid FROM projects p join x ... WHERE isactive=1 ...)". Without that
        ' exact text, IndexOf gives -1 and Substring throws.
        selboTables = "select px.* from projects px where px.projectid in (select p.projectid " & selboTables.Substring(selboTables.IndexOf("FROM projects p")) & where & ")"

        'Table datas
        Dim tbl As DataTable
        Dim col As ProMoPlus.Apps.PMColumn
        ' Each table has its own Try, so a failing query is reported and the remaining tables
        ' still load.
        For Each pmTbl In PMDesc.PMtables.Values.Where(Function(a) a.IsInternalTable = False)
            tbl = Nothing
            Try
                If pmTbl.TableName = PMDesc.MainTableName Then
                    tbl = connection.GetDataTable(selboTables)
                Else
                    ' A related table is loaded only when at least one FK column targets it.
                    ' Otherwise tbl stays Nothing and the table is left out of the dataset.
                    If PMDesc.PMcolumns.Values.Where(Function(a) a.RelatedTable = pmTbl.TableName AndAlso a.ColumnType = ProMoPlus.Apps.PMColumnType.ColumnType_FK).Any() Then
                        Dim selwhere As String = ""
                        For Each col In PMDesc.PMcolumns.Values.Where(Function(a) a.RelatedTable = pmTbl.TableName AndAlso a.ColumnType = ProMoPlus.Apps.PMColumnType.ColumnType_FK)
                            ' Each FK column pointing at this table adds one " and p.id in (...)"
                            ' condition, so a row must be referenced by every such column. A
                            ' multiple link has no column of its own in projects. The
                            ' related ReportRequest must alias its table as p.
                            selwhere &= $" and p.id in (select {col.ColumnName} from projects)"
                        Next
                        ' Substring(5) drops the leading " and ", so " and p.id in (...)" becomes
                        ' "p.id in (...)".
                        tbl = connection.GetDataTable(pmTbl.ReportRequest & " where " & selwhere.Substring(5))
                    End If
                End If
                If tbl IsNot Nothing Then
                    tbl.TableName = pmTbl.TableName
                    ' A DataTable can belong to only one DataSet, so it is detached from any
                    ' DataSet it already has before being added here.
                    If tbl.DataSet IsNot Nothing Then tbl.DataSet.Tables.Remove(tbl)
                    ds.Tables.Add(tbl)
                End If
            Catch ex As Exception
                Utility.HandleGeneralError(ex, True, "Add Table " & pmTbl.TableName & " datasource")
            End Try
        Next

        'Update captions for fields
        Try
            For Each dt As DataTable In ds.Tables
                For Each dc As DataColumn In dt.Columns
                    ' Each column's caption becomes the matching PM column's shown name, but only
                    ' when the looked-up column has a ColumnId. Any other column keeps its default
                    ' caption.
                    col = PMDesc.GetPMColumn(dc.ColumnName)
                    If String.IsNullOrEmpty(col.ColumnId) = False Then
                        dc.Caption = col.ShownFieldName
                    End If
                Next
            Next
        Catch ex As Exception
            Utility.HandleGeneralError(ex, True, "Update datasource captions")
        End Try

        'Relations
        For Each col In PMDesc.PMcolumns.Values.Where(Function(a) a.TableName = PMDesc.MainTableName AndAlso a.ColumnType = ProMoPlus.Apps.PMColumnType.ColumnType_FK)
            Try
                If ds.Tables.Contains(col.RelatedTable) Then
                    Dim parent As DataColumn = ds.Tables(col.RelatedTable).Columns("id")
                    Dim child As DataColumn = ds.Tables(PMDesc.MainTableName).Columns(col.ColumnName)
                    ds.Relations.Add(col.RelatedTable & "_" & col.ColumnName, parent, child, False)
                End If
            Catch ex As Exception
                Utility.HandleGeneralError(ex, True, "Add Relation " & col.RelatedTable)
            End Try

        Next
        Return ds
    End Function

    ''' <summary>
    ''' The comparison ignores case, so "Sales.MRT" and "sales.mrt" both return True.
    ''' </summary>
    Private Function IsMRTReport(fileName As String) As Boolean
        Return (System.IO.Path.GetExtension(fileName).ToLowerInvariant = ".mrt")
    End Function

#End Region

End Class
