Imports ProMoPlus.Apps
Imports ProMoPlus.Common

Partial Class ListTable
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs only if the Change permission on the list table is granted. It asks for a folder,
    ''' starting at the folder remembered in the user settings. It links that folder to the document
    ''' as a DirectoryLink entry, owned by the trimmed Tag of LastDisplayedNode. Then it reloads the
    ''' listing for the node selected in TreeView1.
    ''' </summary>
    Private Sub NMnuNewDir_Activate(ByVal sender As Object, ByVal e As EventArgs) Handles NMnuNewDir.Click
        Try
            ' When permission is refused, the method returns before any dialog opens.
            If Not PermissionGranted(_listTableName, PMListPermission.Change, True) Then
                Return
            End If

            Dim fbrsDlg As New FolderBrowserDialog
            With fbrsDlg
                .Description = My.Resources.EmbDocAddLinkToDirectory
                .SelectedPath = PMapp.UserSettings.AddDirectoryInitialDirectory
                If .ShowDialog() = DialogResult.OK Then
                    ' The folder is remembered as soon as it is chosen, so it stays stored even if
                    ' adding the link then throws.
                    PMapp.UserSettings.AddDirectoryInitialDirectory = .SelectedPath

                    'Try to link the directory to the project
                    Dim PD As New EmbeddedDocument With {.ProjectID = TheDocIdentifier,
                                                         .FilePath = fbrsDlg.SelectedPath,
                                                         .Whoown = Trim(LastDisplayedNode.Tag),
                                                         .DocumentType = DocumentType.DirectoryLink}
                    ' If this block raises PMProjectDirectoryLinkAlreadyExistsException, the
                    ' confirmation and the reload are both skipped and the warning below is shown
                    ' instead.
                    PMapp.AddProjectDocument(PD)

                    MessageBox.Show(String.Format(My.Resources.EmbDocLinkToDirectoryAdded, .SelectedPath), "", MessageBoxButtons.OK, MessageBoxIcon.Information)

                    'Update the project listing
                    LoadData(TreeView1.SelectedNode.Tag, False, String.Empty, False)

                End If
            End With

        Catch e1 As PMProjectDirectoryLinkAlreadyExistsException
            ' The warning names the directory carried by the exception, not the SelectedPath of
            ' the dialog.
            MessageBox.Show(String.Format(My.Resources.EmbDocLinktoDirectoryAlreadyExists, e1.DirectoryName), "", MessageBoxButtons.OK, MessageBoxIcon.Warning)

        Catch ex As Exception
            Utility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' Forwards to _PMControlValue with this list's table name, ParentID and this form. Nothing
    ''' happens while no _PMControlValue is set.
    ''' </summary>
    Private Sub AddPMControlValue(ByVal id As Integer, ByVal number As String)
        If _PMControlValue IsNot Nothing Then _PMControlValue.AddPMControlValue(_listTableName, id, number, ParentID, Me)
    End Sub

    ''' <summary>
    ''' Opens the branch access editor modally for the user selected in the list, under a wait
    ''' cursor. Finally restores the cursor even when no user is selected or an error occurs.
    ''' </summary>
    Private Sub NMnuBranchAccessList_Activate(ByVal sender As Object, ByVal e As EventArgs) Handles NMnuBranchAccessList.Click
        Try
            Me.Cursor = Cursors.WaitCursor

            Dim selUser As PMUser = SelectedUser()

            If selUser IsNot Nothing Then
                ' For an administrator the third argument is an empty string, otherwise it is the
                ' current user's level ID. Using disposes the form once the dialog closes.
                Using _UserBranchAccessTree = New UserBranchAccessForm(selUser.ID, selUser.Login, If(CurrentUser.IsAdmin, "", CurrentUser.UserLevelID), selUser.UserLevelID)
                    ' The access tree is filled before ShowDialog so the dialog opens already
                    ' populated.
                    _UserBranchAccessTree.LoadUserBranchAccessTree()
                    _UserBranchAccessTree.ShowDialog()
                End Using
            End If

        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, True, "")
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' True only while the third entry (index 2) of cmbBranch is selected.
    ''' </summary>
    Private ReadOnly Property IsAccessibleByMode As Boolean
        Get
            Return cmbBranch.SelectedIndex = 2
        End Get
    End Property


    ''' <summary>
    ''' Imports rows from an Excel file into this list after a Yes/No confirmation. A Cancel in
    ''' either dialog leaves the list untouched. After an import the list is reloaded, whether or
    ''' not values were truncated.
    ''' </summary>
    Private Sub NMnuImportFromExcel_Activate(ByVal sender As Object, ByVal e As EventArgs) Handles NMnuImportFromExcel.Click
        Try
            Dim ofd As New OpenFileDialog()

            ofd.FileName = ""
            ofd.DefaultExt = ""
            ofd.Filter = "Excel files (*.xls;*.xlsx;*.xlsm)|*.xls;*.xlsx;*.xlsm"

            If ofd.ShowDialog() = DialogResult.OK Then
                If MessageBox.Show(My.Resources.MsgBoxImportListInfo, "", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then

                    Dim trmLst As List(Of String)

                    ' The number and label headers are looked up by keys built from the table
                    ' name. For a table "x" these are "x.number" and "x.ltlabel", and their
                    ' ShownFieldName values are passed in.
                    trmLst = PMDesc.ImportList(_listTableName, ofd.FileName, PMDesc.PMInternalColumns(_listTableName & ".number").ShownFieldName, PMDesc.PMInternalColumns(_listTableName & ".ltlabel").ShownFieldName)

                    ' An empty result means nothing was truncated. Otherwise every returned entry
                    ' is listed, joined with ", ", in the warning.
                    If trmLst.Count = 0 Then
                        MessageBox.Show(String.Format(My.Resources.MsgBoxImportListCompleted, Text), "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Else
                        MessageBox.Show(String.Format(My.Resources.ListImportFromExcelDataTruncatedWarning, String.Join(", ", trmLst)), "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If

                    'Reload the list
                    ReLoadData()
                End If
            End If
        Catch aex As ArgumentException
            ' An ArgumentException is shown with its own message as a warning. Any other error is
            ' logged without a prompt and then reported with an error box.
            MessageBox.Show(aex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Catch ex As Exception
            ' False is passed here, and the error box below then shows the exception message to
            ' the user.
            CommonUtility.HandleGeneralError(ex, False, "")
            MessageBox.Show(String.Format(My.Resources.ListImportFromExcelFailed, ex.Message), "", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the selected row's ID and the grid column layout before reloading, so the same row and
    ''' columns can be restored.
    ''' </summary>
    Private Sub ReLoadData()
        _editedID = getSelectedItemID(dgList)
        StoreGridColumnsSettings(_listTableName, dgList)

        ' In dictionary mode only the tree is rebuilt. Otherwise the grid reloads with the current
        ' filter and search text, then reselects the saved ID or falls back to the first row.
        If CalledFromForm = ListTableEnum.CalledFromDictionaryForm Then
            PopulateTreeView(False)
        Else
            LoadData(GetListFilter(), False, searchTextBox.Text, False)
            SelectRowByIDorFirstRow(_editedID)
        End If
    End Sub

    ''' <summary>
    ''' Tag of the selected tree node, or an empty string when no node is selected.
    ''' </summary>
    Public ReadOnly Property SelectedBranchIndex As String
        Get
            Return If(TreeView1.SelectedNode IsNot Nothing, TreeView1.SelectedNode.Tag, "")
        End Get
    End Property

    Public ReadOnly Property SelectedBranchName As String
        Get
            ' Text of the selected tree node, or an empty string when no node is selected.
            Return If(TreeView1.SelectedNode IsNot Nothing, TreeView1.SelectedNode.Text, "")
        End Get
    End Property

    ''' <summary>
    ''' In dictionary mode, double-clicking a node sends its Tag and Text to _PMControlValue. Before
    ''' that, DraggingObject is marked as coming from this form and this table.
    ''' </summary>
    Private Sub TreeView1_NodeMouseDoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles TreeView1.NodeMouseDoubleClick
        Try
            If CalledFromForm = ListTableEnum.CalledFromDictionaryForm Then
                If _PMControlValue IsNot Nothing Then
                    PMDescriptor.DraggingObject.DraggingFromWhichForm = _listTableName
                    PMDescriptor.DraggingObject.DraggingSource = Me

                    _PMControlValue.AddPMControlValue(_listTableName, e.Node.Tag.ToString, e.Node.Text, Me)
                End If
            End If

        Catch ex As Exception
            Utility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' Joins the non-empty conditions with AND and can add a WHERE prefix and brackets. For ("a=1",
    ''' "", "b=2") with both flags set, it builds " AND a=1 AND b=2", and Substring(4) cuts " AND".
    ''' The result is "WHERE ( a=1 AND b=2)". If every condition is empty, it returns String.Empty
    ''' with no WHERE.
    ''' </summary>
    Private Function buildSQLWhereConditions(addWhere As Boolean, addBrackets As Boolean, ParamArray conditions As String()) As String
        Dim condition As String = String.Empty

        For Each s In conditions
            ' Each element's Length is read, so every element passed must be a non-Nothing string.
            If s.Length > 0 Then condition &= " AND " & s
        Next

        If condition.Length > 0 Then condition = (If(addWhere, "WHERE ", "")) & $"{If(addBrackets, "(", "")}{condition.Substring(4)}{If(addBrackets, ")", "")}"

        Return condition
    End Function

    ''' <summary>
    ''' Builds a name-to-control map of the ribbon controls, with StatusBar1 passed in as well. It
    ''' then sets each control's visibility from the name/flag pairs that PMDesc returns.
    ''' </summary>
    Private Sub CustomizeMenu()
        Dim erub As New ElegantRibbonUtility(Nothing)
        Dim ctrlsDict As Dictionary(Of String, Elegant.Ui.Control) = erub.CreateControlOverview(Nothing, {StatusBar1}, False)

        Dim configCtrls As Dictionary(Of String, Boolean) = PMDesc.GetPMMenuControls

        Dim ctrl As Elegant.Ui.Control = Nothing

        For Each config As KeyValuePair(Of String, Boolean) In configCtrls
            Select Case config.Key
                ' "txtSearch" goes straight to searchTextBox because that box is not looked up in
                ' the control map.
                Case "txtSearch"
                    searchTextBox.Visible = config.Value
                Case Else
                    ' Configured names with no matching control are skipped without error.
                    If ctrlsDict.TryGetValue(config.Key, ctrl) Then
                        ctrl.Visible = config.Value
                    End If
            End Select
        Next
    End Sub


    ''' <summary>
    ''' Each call attaches the two handlers again, so a second call would run SearchInAllColumns and
    ''' Search twice per command execution.
    ''' </summary>
    Private Sub AddCommandHandlers()
        AddHandler PM.ApplicationCommands.SearchInAllColumns.Executed, AddressOf SearchInAllColumns
        AddHandler PM.ApplicationCommands.Search.Executed, AddressOf Search
    End Sub

    ''' <summary>
    ''' Holds one report's worksheet, name, type, column map, version flag and condition. It derives
    ''' sheet positions from a workbook name built from the report name. It also builds SQL
    ''' fragments from the keys of Cols, which are either plain column names or "="-separated
    ''' directives (groupby, aggfunction, formula).
    ''' </summary>
    Private Class PMReportDef
        Public RptSheet As SpreadsheetGear.IWorksheet
        Public ReportName As String
        Public ReportType As String
        Public Cols As Dictionary(Of String, Integer)
        Public IncludeAllVersions As Boolean
        Public Condition As String

        Public Sub New(rptSheet As SpreadsheetGear.IWorksheet, reportName As String, reportType As String, cols As Dictionary(Of String, Integer), includeAllVersions As Boolean, condition As String)
            Me.RptSheet = rptSheet
            Me.ReportName = reportName
            Me.ReportType = reportType
            Me.Cols = cols
            Me.IncludeAllVersions = includeAllVersions
            Me.Condition = condition
        End Sub

        Public ReadOnly Property DefRowIdx As Integer
            Get
                ' Each read repeats the defined-name lookup, and the same is true for StartRowIdx
                ' and StartColIdx.
                Dim rgeRptDef As SpreadsheetGear.IRange = GetReportDefRange(RptSheet, ReportName)
                Return rgeRptDef.Row
            End Get
        End Property

        ''' <summary>
        ''' Returns the workbook-defined range "pmreport_" &amp; breakDownBy. If no such name
        ''' exists, it falls back to the cell at row 0, column 1 of the given sheet.
        ''' </summary>
        Public Shared Function GetReportDefRange(ByVal rptSheet As SpreadsheetGear.IWorksheet, ByVal breakDownBy As String) As SpreadsheetGear.IRange
            Dim rgeRptDef As SpreadsheetGear.IRange = GetWorkbookDefinedRange(rptSheet.Workbook, "pmreport_" & breakDownBy, "")
            If rgeRptDef IsNot Nothing Then
                Return rgeRptDef
            Else
                Return rptSheet.Range(0, 1)
            End If
        End Function
        ''' <summary>
        ''' Data starts two rows below the definition row. A definition at row 4 gives a start row
        ''' of 6.
        ''' </summary>
        Public ReadOnly Property StartRowIdx() As Integer
            Get
                Return GetReportDefRange(RptSheet, ReportName).Row + 2
            End Get
        End Property
        Public ReadOnly Property StartColIdx() As Integer
            Get
                Return GetReportDefRange(RptSheet, ReportName).Column
            End Get
        End Property

        ''' <summary>
        ''' Builds the SELECT list as ", expression as alias" pieces in Cols order. For Cols
        ''' {Lnumber, ltlabel} it builds ", p.number as Lnumber, tr.label as ltlabel". Substring(1)
        ''' then drops the first comma and a trailing ", " is appended. It returns "" when nothing
        ''' qualifies.
        ''' </summary>
        Public ReadOnly Property ReportColumnsSelect() As String
            Get
                Dim ColNames As String = ""
                For Each col As KeyValuePair(Of String, Integer) In Cols
                    Select Case col.Key
                        ' Count and percent columns, and every "formula*" key, add nothing to the
                        ' select list.
                        Case "numberofprojects", "percentofprojects"
                        Case Else
                            If col.Key Like "formula*" Then

                            ElseIf col.Key Like "groupby=*" Then
                                'groupby
                                Dim groupbr() As String = col.Key.Split("=")
                                ' A key "groupby=1=p.region" splits into groupby / 1 / p.region
                                ' and yields ", p.region as groupby1". Such a key needs at least
                                ' three "="-separated parts.
                                ColNames &= String.Format(", {0} as {1}", groupbr(2), groupbr(0) & groupbr(1))
                            Else
                                'In the IF before, the numberofprojects and percentofprojects columns were ignored, 
                                'so those columns in the query will be null.

                                Select Case col.Key
                                    ' The aliases p and tr used here must exist in the query that
                                    ' receives this list.
                                    Case "Lnumber"
                                        ColNames &= String.Format(", {0} as {1}", "p.number", "Lnumber")
                                    Case "ltlabel"
                                        ColNames &= String.Format(", {0} as {1}", "tr.label", "ltlabel")
                                    Case "projectver_letter"
                                        ' p.projectver is added for the letter only when
                                        ' "projectver" is not itself a key. Otherwise the same
                                        ' column would be selected twice.
                                        If Cols.ContainsKey("projectver") Then
                                            'if this version of the project letter is requested, 
                                            '  the other version (formula) was removed from the list earlier
                                        Else
                                            'project letter from projectver (ordinal digit)
                                            ColNames &= String.Format(", {0} as {1}", "p.projectver", "projectver")
                                        End If
                                    ' These keys are read from the p alias under their own names.
                                    Case "whoown", "number", "creationdate", "lastqdvpath", "lastchguser", "lastchgdate", "projectid", "projectver", "isactive", "project_creationdate"
                                        ColNames &= String.Format(", {0} as {1}", "p." & col.Key, col.Key)
                                    Case Else
                                        'Select column
                                        Dim pmf As PMColumn = PMDesc.GetPMColumnNameByAlias(col.Key)
                                        ' Other keys are resolved by alias through PMDesc. Keys
                                        ' whose column name is empty, and virtual columns, are
                                        ' left out.
                                        If Not String.IsNullOrEmpty(pmf.ColumnName) Then
                                            If Not pmf.IsVirtual Then
                                                ColNames &= String.Format(", {0} as {1}", pmf.SQLFieldsDisplay, pmf.ColumnAlias)
                                            End If
                                        End If
                                End Select
                            End If
                    End Select
                Next
                If Not String.IsNullOrEmpty(ColNames) Then
                    Return ColNames.Substring(1) & ", "
                End If

                Return ""
            End Get
        End Property

        ''' <summary>
        ''' Repeats the select logic in the same order and with the same skips, but uses the bare
        ''' expressions. The result serves as both GROUP BY and ORDER BY, so every selected
        ''' non-aggregate column is grouped. For Lnumber and "groupby=1=p.region" it gives "GROUP BY
        ''' p.number, p.region ORDER BY  p.number, p.region".
        ''' </summary>
        Public ReadOnly Property ReportColumnsGroupBy() As String
            Get
                Dim ColNames As String = ""
                Dim ColGroupByIndex As String = ""
                Dim gNum As Integer = 1
                For Each col As KeyValuePair(Of String, Integer) In Cols
                    Select Case col.Key
                        Case "numberofprojects", "percentofprojects"
                        Case Else
                            If col.Key Like "formula*" Then

                            ElseIf col.Key Like "groupby=*" Then
                                'groupby
                                Dim groupbr() As String = col.Key.Split("=")
                                ColNames &= String.Format(", {0}", groupbr(2))
                                ColGroupByIndex &= String.Format(", {0}", gNum)
                                gNum += 1
                            Else
                                Select Case col.Key
                                    Case "Lnumber"
                                        ColNames &= String.Format(", {0}", "p.number")
                                        ColGroupByIndex &= String.Format(", {0}", gNum)
                                        gNum += 1
                                    Case "ltlabel"
                                        ColNames &= String.Format(", {0}", "tr.label")
                                        ColGroupByIndex &= String.Format(", {0}", gNum)
                                        gNum += 1
                                    Case "projectver_letter"
                                        ' The same projectver rule as in ReportColumnsSelect keeps
                                        ' the grouped columns identical to the selected ones.
                                        If Cols.ContainsKey("projectver") Then
                                            'if this version of the project letter is requested, 
                                            '  the other version (formula) was removed from the list earlier
                                        Else
                                            'project letter from projectver (ordinal digit)
                                            ColNames &= String.Format(", {0}", "p.projectver")
                                            ColGroupByIndex &= String.Format(", {0}", gNum)
                                            gNum += 1
                                        End If
                                    Case "whoown", "number", "creationdate", "lastqdvpath", "lastchguser", "lastchgdate", "projectid", "projectver", "isactive", "project_creationdate"
                                        ColNames &= String.Format(", {0}", "p." & col.Key)
                                        ColGroupByIndex &= String.Format(", {0}", gNum)
                                        gNum += 1
                                    Case Else
                                        'Select column
                                        Dim pmf As PMColumn = PMDesc.GetPMColumnNameByAlias(col.Key)
                                        If Not String.IsNullOrEmpty(pmf.ColumnName) Then
                                            If Not pmf.IsVirtual Then
                                                ColNames &= String.Format(", {0}", pmf.SQLFieldsDisplay)
                                                ColGroupByIndex &= String.Format(", {0}", gNum)
                                                gNum += 1
                                            End If
                                        End If
                                End Select
                            End If
                    End Select
                Next
                If Not String.IsNullOrEmpty(ColNames) Then
                    ' It returns "" when no groupable column exists, so no GROUP BY or ORDER BY
                    ' clause is produced.
                    Return "GROUP BY " & ColNames.Substring(1) & " ORDER BY " & ColNames.Substring(1)
                End If

                Return ""
            End Get
        End Property

        ''' <summary>
        ''' Builds aggregate columns from keys such as "aggfunction=1=SUM=amount". That key splits
        ''' into four parts, and the alias "amount" is resolved through PMDesc. The result is ",
        ''' SUM(&lt;SQLFieldsDisplay&gt;) as aggfunction1".
        ''' </summary>
        Public ReadOnly Property ReportAggregatedColumns() As String
            Get
                Dim ColNames As String = ""
                For Each col As KeyValuePair(Of String, Integer) In Cols
                    If col.Key Like "aggfunction=*" Then
                        'groupby
                        Dim groupbr() As String = col.Key.Split("=")
                        Dim pmf As PMColumn = PMDesc.GetPMColumnNameByAlias(groupbr(3))
                        ' Aggregates whose alias resolves to an empty column name are dropped
                        ' without error.
                        If Not String.IsNullOrEmpty(pmf.ColumnName) Then
                            ColNames &= String.Format(", {0}({1}) as {2}", groupbr(2), pmf.SQLFieldsDisplay, groupbr(0) & groupbr(1))
                        End If
                    End If
                Next

                ' Unlike ReportColumnsSelect, the leading ", " is kept, and "" is returned when no
                ' aggregate key exists.
                Return ColNames
            End Get
        End Property

    End Class

End Class
