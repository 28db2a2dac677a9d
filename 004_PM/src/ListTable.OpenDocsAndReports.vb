Imports DevExpress.XtraGrid
Imports ProMoPlus.Apps
Imports ProMoPlus.Common
Imports System.IO
Imports SpreadsheetGear
Imports LorsaTro.Data
Imports LorsaTro.Common

Partial Class ListTable
    Inherits System.Windows.Forms.Form

#Region "Gestion des Documents embarques dans la base de donnees"

    ''' <summary>
    ''' Opens the document selected in dgList in one of three modes held in TmpCheckedDocument: 1
    ''' copies a linked file to a temporary read-only copy and opens that copy, 2 opens the linked
    ''' file in place, and 3 opens the file returned by PMapp.GetProjectDocument. The button is
    ''' disabled on entry and re-enabled on every exit path.
    ''' </summary>
    Private Sub OpenDoc()

        Dim TmpFileDestination As String
        Dim TmpLocalFileDoc As String = ""
        Dim Rep As Integer
        Dim TmpCheckedDocument As Integer
        Dim DtTmpItem As New DataTable
        Dim DsTmpItem As New DataSet
        Dim TmpPath As String

        ' Each early exit below sets Enabled back to True, so any new return path must do the same
        ' or the button stays greyed out.
        btnCreateRepOrDoc.Enabled = False

        TmpCheckedDocument = 0

        TmpPath = ""

        Dim TheName As String = ""
        ' Reading the ItemName cell can throw when no row is current; both that failure and a
        ' blank name beep and abort before any dialog is shown.
        Try
            TheName = Me.dgList.Item(Me.dgList.CurrentRowIndex, Me.dgList.IndexByName("ItemName"))
        Catch ex As Exception
            Beep()
            btnCreateRepOrDoc.Enabled = True
            Exit Sub
        End Try
        If Trim(TheName) = "" Then
            Beep()
            btnCreateRepOrDoc.Enabled = True
            Exit Sub
        End If

        ' Only document_type 5 rows get the copy-or-original choice; every other type goes
        ' straight to mode 3.
        If CInt(Me.GetCurrentGridColValue("document_type")) = 5 Then
            Rep = MsgBox(My.Resources.INFO240 + vbCrLf + vbCrLf + My.Resources.QUESTION53, MsgBoxStyle.Question + MsgBoxStyle.YesNoCancel, My.Resources.QUESTION54)
            ' 6 and 7 are the MsgBoxResult values for Yes and No; Cancel or closing the dialog
            ' falls into the Else branch and aborts.
            If Rep = 6 Then
                'YES
                TmpCheckedDocument = 1
            ElseIf Rep = 7 Then
                'NO
                Try
                    If Not String.IsNullOrEmpty(TmpLocalFileDoc) Then 'Possibility of error if the file isn't accessible
                        SetAttr(TmpLocalFileDoc, FileAttribute.Archive)
                    End If
                Catch
                End Try
                ' Mode 2 opens the original linked file directly, so changes made by the opening
                ' program apply to that file.
                TmpCheckedDocument = 2
            Else
                btnCreateRepOrDoc.Enabled = True
                Exit Sub
            End If
        Else
            TmpCheckedDocument = 3
        End If


        If TmpCheckedDocument = 1 Or TmpCheckedDocument = 2 Then
            ' Deletes leftover ProjectsMonitor~ copies from earlier opens before a new one is
            ' made.
            CleanTempIfPossible()

            Using DevisManager As ConnectionManager = MasterConMgr
                DevisManager.OpenConnection()
                ' The row is looked up by the selected item's id, and only its filepath column is
                ' used afterwards.
                Using cmd As System.Data.Common.DbCommand = MasterConMgr.CreateCommand(String.Format("SELECT * FROM embededdocuments WHERE id = {0}", Utility.getSelectedItemID(dgList)))
                    Using da As System.Data.Common.DbDataAdapter = MasterConMgr.CreateDataAdapter
                        da.SelectCommand = cmd
                        DtTmpItem.Rows.Clear()
                        da.Fill(DtTmpItem)

                        If DtTmpItem.Rows.Count = 0 Then
                            MsgBox(My.Resources.LeDocumentSpecifieNEstPasDisponible, MsgBoxStyle.Exclamation, My.Resources.DocumentAbsent)
                            btnCreateRepOrDoc.Enabled = True
                            Exit Sub
                        End If

                        ' The view has no filter, so Item(0) is the first row returned; if several
                        ' rows came back, only the first path is used.
                        Dim row As DataRowView = (New DataView(DtTmpItem) With {.RowFilter = ""}).Item(0)
                        TmpPath = Trim(row.Row.Item("filepath"))
                    End Using
                End Using
            End Using

            If Trim(TmpPath) <> "" Then
                Try
                    ' Dir returns an empty string for a path that does not exist, which reports
                    ' and aborts; if Dir itself throws, the error is shown but execution continues
                    ' to the open attempt.
                    If Dir(Trim(TmpPath)) = "" Then
                        MsgBox(String.Format(My.Resources.INFO243, vbCrLf, TmpPath), MsgBoxStyle.Critical, My.Resources.INFO244)
                        btnCreateRepOrDoc.Enabled = True
                        Exit Sub
                    End If
                Catch ex As Exception
                    MsgBox(String.Format(My.Resources.ImpossibleDOuvrirLeDocumentParLeLien, vbCrLf, TmpPath) + vbCrLf + vbCrLf + ex.Message, MsgBoxStyle.Critical, My.Resources.INFO244)
                End Try

                If TmpCheckedDocument = 1 Then

                    ' GetTempFileName reserves a unique name by creating an empty .tmp file; that
                    ' name gets the ProjectsMonitor~ prefix and the linked file's extension, so
                    ' the copy matches the pattern CleanTempIfPossible searches for, and the
                    ' reserved .tmp is then deleted.
                    TmpFileDestination = Path.GetTempFileName()

                    TmpLocalFileDoc = Path.ChangeExtension(GetPath(TmpFileDestination) + "ProjectsMonitor~" + GetFile(TmpFileDestination), Path.GetExtension(TmpPath))
                    Utility.SafeDeleteFile(TmpFileDestination) 'delete the .tmp file from GetTempFileName

                    ' If a copy with the same name is already present and cannot be deleted, the
                    ' open is abandoned rather than writing over it.
                    If File.Exists(TmpLocalFileDoc) Then
                        Try
                            File.Delete(TmpLocalFileDoc)
                        Catch ex As Exception
                            MsgBox(String.Format(My.Resources.ImpossibleDeSupprimerLeFichierTemporaire, vbCrLf, GetFile(TmpLocalFileDoc)), MsgBoxStyle.Critical, My.Resources.DocumentDejrOuvert)
                            btnCreateRepOrDoc.Enabled = True
                            Exit Sub
                        End Try
                    End If

                    Try
                        FileCopy(TmpPath, TmpLocalFileDoc)
                    Catch ex As Exception
                        MsgBox(String.Format(My.Resources.INFO248, GetFile(TmpPath)), MsgBoxStyle.Critical, My.Resources.INFO249)
                        btnCreateRepOrDoc.Enabled = True
                        Exit Sub
                    End Try
                    Try
                        ' The read-only flag keeps edits from being saved into the temporary copy;
                        ' CleanTempIfPossible sets the Archive attribute before deleting, which
                        ' clears this flag so the delete can succeed.
                        SetAttr(TmpLocalFileDoc, vbReadOnly)
                    Catch ex As Exception
                    End Try
                    Try
                        ' Process.Start on a file path opens it with the application associated
                        ' with its extension.
                        System.Diagnostics.Process.Start(TmpLocalFileDoc)
                    Catch exp As Exception
                        MsgBox(String.Format(My.Resources.ImpossibleDOuvrirLeDocument, vbCrLf, TmpLocalFileDoc) + vbCrLf + vbCrLf + exp.Message, MsgBoxStyle.Critical, My.Resources.INFO244)
                    End Try
                Else
                    Try
                        Process.Start(TmpPath)
                    Catch ex As Exception
                        MsgBox(String.Format(My.Resources.ImpossibleDOuvrirLeDocumentParLeLien, vbCrLf, TmpPath) + vbCrLf + vbCrLf + ex.Message, MsgBoxStyle.Critical, My.Resources.INFO244)
                    End Try
                End If
            End If

            btnCreateRepOrDoc.Enabled = True
            Exit Sub

        ElseIf TmpCheckedDocument = 3 Then
            CleanTempIfPossible()
            ' The selected item's id is passed and the returned string is treated as a local file
            ' path; when no file exists there, the error message is built with TmpLocalFileDoc,
            ' which is still empty in this branch.
            TmpFileDestination = MainModule.PMapp.GetProjectDocument(Utility.getSelectedItemID(dgList))

            If File.Exists(TmpFileDestination) Then
                Try
                    Process.Start(TmpFileDestination)
                Catch ex As Exception
                    MsgBox(String.Format(My.Resources.ImpossibleDOuvrirLeDocument, vbCrLf, TmpFileDestination) + vbCrLf + vbCrLf + ex.Message, MsgBoxStyle.Critical, My.Resources.INFO244)
                End Try
            Else
                MessageBox.Show(String.Format(My.Resources.MsgBox_UnZipFileToFailed, TmpFileDestination, TmpLocalFileDoc), "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

            btnCreateRepOrDoc.Enabled = True
            Exit Sub

        End If


        btnCreateRepOrDoc.Enabled = True

    End Sub
    ''' <summary>
    ''' Nettoie le dossier temporaire de tous les fichiers temporaires des precedents exports
    ''' </summary>
    Private Sub CleanTempIfPossible()
        ' Works in two passes: all names matching ProjectsMonitor~*.* in %Temp% are collected
        ' first, then each is deleted. The array holds 1001 names (indexes 0 to 1000), and an
        ' empty string marks the end of the list.
        Try
            Dim strFileName As String
            Dim OldFileName(1000) As String
            Dim i As Integer
            Dim TempTarget As String

            strFileName = ""
            TempTarget = ""
            For i = 0 To 1000
                OldFileName(i) = ""
            Next
            TempTarget = Environment.GetEnvironmentVariable("Temp") & "\"
            ' The first Dir call sets the pattern; each later Dir() with no argument returns the
            ' next match, and an empty string when none remain.
            strFileName = Dir(TempTarget & "ProjectsMonitor~*.*", FileAttribute.Normal)
            i = 0
            While strFileName <> ""
                OldFileName(i) = strFileName
                strFileName = Dir()
                i = i + 1
            End While
            ' Stops at the first empty slot, which is the end of the names collected above.
            For i = 0 To 1000
                If OldFileName(i) = "" Then
                    Exit For
                Else
                    Try
                        ' Setting only Archive replaces the read-only flag that OpenDoc puts on
                        ' its copies; a failure here is ignored and the delete is still attempted.
                        SetAttr(TempTarget + OldFileName(i), vbArchive)
                    Catch exp As Exception
                    End Try
                    Utility.SafeDeleteFile(TempTarget + OldFileName(i))
                End If
            Next
        Catch ex As Exception
            ' Any exception, including an index error when more than 1001 files match, is handed
            ' to HandleGeneralError, and the remaining files are left in place.
            Utility.HandleGeneralError(ex, True, "")
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds a document stored as BLOB chunks. The rows for TheDocIdentifier and the given file
    ''' name come back sorted by reportchunk, their datareport byte arrays are joined in that order
    ''' and written to TagetFilePassed. Returns that path, or an empty string when ConnectionOpen is
    ''' false or no row is found.
    ''' </summary>
    Private Function GetDocumentFromList(ThePassedFile As String, TagetFilePassed As String) As String

        ' ======================================================
        ' Cette fonction lit d une table d enregistrements BLOB
        ' ======================================================

        Dim cmd As System.Data.Common.DbCommand = MasterConMgr.CreateCommand
        Dim da As System.Data.Common.DbDataAdapter = MasterConMgr.CreateDataAdapter
        Dim DtTmp As New DataTable     'DataTable would contain the retrieved file
        Dim DsTmp As New DataSet

        Dim TmpFileName As String
        Dim TmpPath As String
        Dim i As Integer

        Dim LTotalLength As Integer
        Dim LcurrentLength As Integer
        Dim LTotalData() As Byte
        Dim LnewData() As Byte
        Dim Lrecord As Integer

        GetDocumentFromList = ""

        If ConnectionOpen() Then
            Try
            cmd.Connection = Master()
            ' ORDER BY reportchunk is what puts the pieces back in sequence; Format(..., "0")
            ' renders the identifier as whole-number text before SQLString is applied.
            cmd.CommandText = String.Format("SELECT * FROM embededdocuments WHERE estimatenumber =  {0} AND filename = {1} ORDER BY reportchunk ASC", SQLString(Format(TheDocIdentifier, "0")), SQLString(ThePassedFile))
            da.SelectCommand = cmd
            DtTmp.Rows.Clear()
            da.Fill(DtTmp)

            If DtTmp.Rows.Count = 0 Then
                MsgBox(My.Resources.LeDocumentSpecifieNEstPasDisponible, MsgBoxStyle.Exclamation, My.Resources.DocumentAbsent)
                Exit Function
            End If

            ' The first pass only sums chunk sizes, since UBound + 1 is each array's length;
            ' chunks of 4 and 3 bytes give Lrecord = 7.
            Lrecord = 0
            For i = 0 To DtTmp.Rows.Count - 1
                LnewData = DtTmp.Rows(i).Item("datareport")
                Lrecord += UBound(LnewData) + 1
            Next
            ' ReDim takes an upper bound, so this allocates Lrecord + 1 bytes, and the Write call
            ' below writes only the first Lrecord of them.
            ReDim LTotalData(Lrecord)
            LTotalLength = 0
            ' The second pass copies each chunk's bytes in order, leaving LTotalLength equal to
            ' Lrecord at the end.
            For i = 0 To DtTmp.Rows.Count - 1
                LnewData = CType(DtTmp.Rows(i).Item("datareport"), Byte())
                For LcurrentLength = 0 To UBound(LnewData)
                    LTotalData(LTotalLength) = LnewData(LcurrentLength)
                    LTotalLength += 1
                Next
            Next


            TmpFileName = ""
            TmpPath = TagetFilePassed

            ' FileMode.Create replaces any existing file at the target path.
            Using TmpFileTarget As New FileStream(TmpPath, FileMode.Create, FileAccess.Write)
                TmpFileTarget.Write(LTotalData, 0, Lrecord)
            End Using

            da = Nothing
            cmd = Nothing

            GetDocumentFromList = TmpPath

            Finally
                ' Runs whether the read and write succeed or throw, so the connection opened by
                ' ConnectionOpen is closed on both paths.
                ConnectionClose()
            End Try
        End If

    End Function

    ''' <summary>
    ''' Fills the Excel template at TheTarget with SpreadsheetGear, saves it in place and opens it.
    ''' It adds the PMNTAccount name, scans column A of every sheet for pmreport(...) markers,
    ''' builds one PMReportDef per valid marker, pastes either grid data or fresh breakdown SQL
    ''' results for each, then adds the filter and balance sheets.
    ''' </summary>
    Private Sub CreateNatifReport(ByVal TheTarget As String)
        Dim workbook As IWorkbook = Factory.GetWorkbook(TheTarget, System.Globalization.CultureInfo.CurrentCulture)
        ProMoPlus.Common.CommonUtility.AddWorkbookName(workbook, "PMNTAccount", MainModule.PMapp.AD.CurrentUserNTName)
        ' If no sheet is named HOR_REPORT_SHEET_NAME, the first sheet is used and the report is
        ' treated as vertical.
        Dim worksheet As IWorksheet = If(workbook.Worksheets(My.Settings.HOR_REPORT_SHEET_NAME), workbook.Worksheets(0))
        Dim IsVertical As Boolean = worksheet.Name <> My.Settings.HOR_REPORT_SHEET_NAME
        Dim Filter As String = ""
        ' By default the data is the focused grid view's DataView.
        Dim DtView As DataView = CType(CType(Outl.GridControl1.FocusedView, DevExpress.XtraGrid.Views.Grid.GridView).DataSource, DataView)
        ' In ViewMode 2 the rows selected in dgMain are used; with none selected the whole source
        ' is used, otherwise their ids become a filter for the breakdown SQL, e.g. ids 3 and 8
        ' give " AND p.id IN (3, 8)".
        If MainModule.PMDesc.ViewMode = 2 Then
            DtView = Utility.GetDataTableOfSelectedRows(Outl.dgMain)
            If DtView.Count = 0 Then
                DtView = CType(Outl.dgMain.DataSource, DataView)
            Else
                'Build the filter based on the selected rows
                Filter = " AND p.id IN (" & String.Join(", ", DtView.Table.Rows.Cast(Of Object).Select(Function(row) CStr(CType(row, DataRow)("id"))).ToArray()) & ")"
            End If
        End If
        Dim cols As New Dictionary(Of String, Integer)
        ' For a horizontal report, the column names are read from the top-left of that sheet and
        ' the current project row of dgMain is pasted against them.
        If Not IsVertical Then
            PMSheetColumnNamesLoader.LoadSheetColumnNames(PMapp, worksheet, cols, 0, 0, PMDesc.PMcolumns, IsVertical)
            PMDesc.PasteProjectDataVertically(worksheet, DirectCast(Outl.GridControl1.BindingContext(Outl.dgMain.DataSource, Outl.GridControl1.DataMember).Current, DataRowView), cols, 0, 1)
        End If
        Using DevisManager As ConnectionManager = MasterConMgr
            DevisManager.OpenConnection()
            Using cmd As System.Data.Common.DbCommand = DevisManager.CreateCommand
                Using da As System.Data.Common.DbDataAdapter = DevisManager.CreateDataAdapter
                    'Create a list of dimensions
                    Dim DefList As New List(Of PMReportDef)

                    For Each currentSheet As IWorksheet In workbook.Worksheets

                        Dim row As Integer = 0
                        Dim cell As String = ""
                        Dim isVersions As Boolean
                        Dim DimColumns As String

                        ' The scan stops at the first empty cell in column A, so markers below a
                        ' gap are never found.
                        While currentSheet.Range(row, 0).Value IsNot Nothing
                            cell = CStr(If(currentSheet.Range(row, 0).Value, ""))
                            ' The pattern needs at least one comma. Substring(9, Length - 10)
                            ' removes "pmreport(" and the closing parenthesis, so
                            ' "PMReport(breakdown, Costs, allversions)" gives the trimmed tokens
                            ' breakdown, Costs and allversions.
                            If cell.Trim().ToLower() Like "pmreport(*,*)" Then
                                Try
                                    'extract the reporttype
                                    Dim tokens() As String = cell.Trim().Substring(9, cell.Trim().Length - 10).Split(","c)
                                    For j As Integer = 0 To tokens.Length - 1
                                        tokens(j) = tokens(j).Trim()
                                    Next
                                    'Process the definition
                                    Dim ReportDef = PMReportDef.GetReportDefRange(currentSheet, tokens(1))
                                    cols = New Dictionary(Of String, Integer)
                                    isVersions = False
                                    DimColumns = ""
                                    If tokens.Length > 1 Then
                                        If tokens(0) = "standard" Then
                                            PMSheetColumnNamesLoader.LoadSheetColumnNames(PMapp, currentSheet, cols, ReportDef.Column, ReportDef.Row, PMDesc.PMcolumns, IsVertical)
                                        ElseIf tokens(0) = "breakdown" Then
                                            PMSheetColumnNamesLoader.LoadBreakdownColumnNames(currentSheet, cols, ReportDef.Column, ReportDef.Row, PMDesc.PMcolumns, tokens(1))
                                            If tokens.Length > 2 Then
                                                isVersions = tokens(2).ToLower() = "allversions"
                                            End If
                                            If tokens.Length > 3 Then
                                                DimColumns = tokens(3)
                                            End If
                                        End If
                                    End If
                                    ' A marker with an unknown type or no columns found adds
                                    ' nothing to the list, but its row is still hidden; any
                                    ' exception skips both silently.
                                    If cols.Count > 0 Then
                                        'Add a new item to the list
                                        DefList.Add(New PMReportDef(currentSheet, tokens(1), tokens(0), cols, isVersions, DimColumns))
                                    End If
                                    currentSheet.Range(row, 0).EntireRow.Hidden = True
                                Catch
                                End Try
                            End If
                            row += 1
                        End While
                    Next

                    If DefList.Count > 0 Then

                        ' Formatting with an empty string yields " WHERE 1=1 ", so every later
                        ' condition can be added with AND.
                        Dim ConditionSql As String = String.Format(" WHERE 1=1{0} ", "") & Filter 'Post condition
                        If Not String.IsNullOrEmpty(Outl.CurrentFilter) Then
                            ConditionSql &= " AND " & Outl.CurrentFilter 'Add current vlist filter
                        End If

                        'Add branch restriction to the projects extraction SQL
                        If Not CurrentUser.HasAllBranchAccess Then
                            If PMapp.UCCEnabled Then
                                ConditionSql = ConditionSql & "and exists(select * from eucc_projects_bu a where a.pid = p.id and (a.bu_id = " & CurrentUser.BUid & " or a.bu_id in (select a.id from eucc_bu a where a.bu_code in (select substring(b.label,3,100) from list_tree b join users_branch_access c on c.uid = " & CurrentUser.ID & " and c.bid = b.id))))"
                            Else
                                ConditionSql &= String.Format("and (p.whoown LIKE {0} or p.whoown in (select bid from users_branch_access uba where uba.uid = {1}))", SQLString(CurrentUser.AccessLevelID & "%"), CurrentUser.ID)
                            End If
                        End If

                        Dim SqlRequest As String = PMDesc.PMtables(PMDesc.MainTableName).DisplayRequest
                        ' The display query is cut at "FROM projects p" and given a new SELECT
                        ' DISTINCT with a project count; {0} to {4} are filled for each definition
                        ' with the selected columns, aggregates, active-only clause, definition
                        ' condition and GROUP BY. If that FROM text is missing, Substring throws.
                        SqlRequest = "SELECT DISTINCT {0} COUNT(*) as NumberOfProjects{1} " & vbCrLf & SqlRequest.Substring(SqlRequest.IndexOf("FROM projects p")) & ConditionSql & vbCrLf & "{2} {3} {4}"
                        Dim dtResult As DataTable
                        For Each def In DefList
                            If def.ReportType = "breakdown" Then
                                'Need to issue a new SQL query to get the breakdown data
                                dtResult = New DataTable
                                ' Without IncludeAllVersions only rows with p.isactive = 1 are
                                ' counted.
                                cmd.CommandText = String.Format(SqlRequest, def.ReportColumnsSelect, def.ReportAggregatedColumns, If(def.IncludeAllVersions, "", " and p.isactive = 1 "), If(String.IsNullOrEmpty(def.Condition), "", " and (" & def.Condition & ")"), def.ReportColumnsGroupBy)
                                da.SelectCommand = cmd
                                da.Fill(dtResult)
                                PMDesc.UpdateSerieValues(dtResult, Nothing)
                                'Paste worksheet data
                                PMDesc.PasteReportData(def.RptSheet, dtResult.DefaultView, def.Cols, def.StartRowIdx, def.StartColIdx, True, Nothing, def.DefRowIdx)
                            Else
                                ' Standard definitions reuse the grid rows chosen above instead of
                                ' running a query.
                                PMDesc.PasteReportData(def.RptSheet, DtView, def.Cols, def.StartRowIdx, def.StartColIdx, True, Nothing, def.DefRowIdx)
                            End If

                            ' Hides the row two rows above the pasted block on each definition's
                            ' sheet.
                            def.RptSheet.Range(def.StartRowIdx - 2, 0).EntireRow.Hidden = True

                        Next

                    End If
                End Using
            End Using
        End Using

        PasteFilterWorksheet(workbook)
        PasteBalanceWorksheet(workbook)

        ' Selecting the first sheet makes the saved workbook open on it.
        CType(workbook.Worksheets(0), IWorksheet).Select()

        ' Save writes over TheTarget, and Close comes before Process.Start opens the same file.
        workbook.Save()
        workbook.Close()

        Process.Start(TheTarget)

    End Sub

    ''' <summary>
    ''' Needs create permission on the main table. getReportFileName returns either a marker naming
    ''' a built-in report or a file path, which is opened directly.
    ''' </summary>
    Private Sub MnuNewReport_Activate(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MnuNewReport.Click
        Try
            If Not PermissionGranted(PMDesc.MainTableName, PMListPermission.lpCreate, True) Then
                Exit Sub
            End If
            Dim reportFile As String = getReportFileName()
            If reportFile = "PMREPORT_STANDARD" Then
                'Need to use PM ddefault behavior with creation form
                Outl.ExportProjectData(True)
            ElseIf reportFile = "PMREPORT_ProjectDetail" Then
                ' Built in code, as CreateReport does: there is no file to open.
                CreateReportProjectDetail()
            Else
                'Simply open the file as it is
                Process.Start(reportFile)
            End If
        Catch ex As Exception
            Utility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' For type 1 reports, id 1 and Lnumber ReportProjectDetail map to built-in markers; other ids
    ''' map to "Excel Sample {id-1}.xls" in the install directory, so id 3 gives "Excel Sample
    ''' 2.xls". Type 2 files come from GetFileFromDataBaseReports, and others from the PMapp reports
    ''' directory.
    ''' </summary>
    Private Function getReportFileName() As String

        Dim DocumentType As Integer = GetCurrentGridColValue("document_type")
        Dim selectedID As Integer = Utility.getSelectedItemID(dgList)
        Dim reportFile As String
        If DocumentType = 1 Then 'Reports
            If selectedID = 1 Then
                Return "PMREPORT_STANDARD"
            ElseIf GetCurrentGridColValue("Lnumber") = "ReportProjectDetail" Then
                Return "PMREPORT_ProjectDetail"
            End If

            reportFile = PMApplication.GetInstallationDirectory() & String.Format("\Excel Sample {0}.xls", selectedID - 1)
        Else
            Dim docName As String = GetCurrentGridColValue("ItemName")
            If DocumentType = 2 Then 'External folder
                reportFile = GetFileFromDataBaseReports(docName)
            Else 'PMAPP Folder
                reportFile = IO.Path.Combine(PMapp.GetPMappReportsDirectory(), docName)
            End If
        End If

        ' The marker returns happen earlier, so only real files reach this point; every type other
        ' than 2 is copied to a new temp name, so opening it leaves the source file unchanged.
        If DocumentType <> 2 Then 'Create temp tile
            'Copy the file on the fly to temp directory
            Dim NewFileTmp As String = LorsaTro.Common.CommonUtility.GetQdvTempFileName(Path.GetExtension(reportFile), "QDVTempFiles", Path.GetFileNameWithoutExtension(reportFile) & "_", False)
            File.Copy(reportFile, NewFileTmp, True)
            reportFile = NewFileTmp
        End If

        Return reportFile

    End Function

#End Region

    ''' <summary>
    ''' The extension is lower-cased, its dot is removed and it is compared with Like against each
    ''' configured pattern; a name with no extension is rejected and an empty list allows
    ''' everything, e.g. "plan.DOCX" gives "docx", which matches "doc*".
    ''' </summary>
    Private Function IsAllowedDocExtension(ByVal fileName As String) As Boolean

        Dim ext As String = Path.GetExtension(fileName).ToLower()

        If String.IsNullOrEmpty(ext) Then
            Return False
        End If

        'Remove the dot
        ext = ext.Substring(1)

        If PMapp.GLB_DOC_ALLOWED_EXTENSIONS.Length = 0 Then
            Return True
        End If

        For Each AllowedExtension In PMapp.GLB_DOC_ALLOWED_EXTENSIONS
            If ext Like AllowedExtension.Trim() Then 'Allow wildcards
                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Treats the embedded document's FilePath as a folder and opens it in the shell; a missing
    ''' document does nothing, while a missing folder shows a message.
    ''' </summary>
    Private Sub OpenDirectory(ByVal docID As Integer)

        Dim doc As EmbeddedDocument = PMapp.GetEmbeddedDocument(docID, False)
        If doc IsNot Nothing Then
            Dim directoryname As String = doc.FilePath
            If IO.Directory.Exists(directoryname) Then
                Process.Start(directoryname)
            Else
                MessageBox.Show(String.Format(My.Resources.MsgBoxEmbDocDirectoryNotFound, directoryname))
            End If
        End If

    End Sub

End Class
