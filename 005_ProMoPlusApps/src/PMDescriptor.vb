' Loads a template workbook into lookup tables of controls, columns, series, labels, tables,
' validations and highlighting rules, and binds its three view sheets (projects, filters, balance)
' to a workbook view. InitializePM must run first: it opens the workbook, fills the sheet arrays
' and loads every dictionary. InitializePMWorkbookView then attaches the view, and
' PostInitializePM builds the SELECT text per table, which reads the attached view when it
' refreshes controls. Values reach controls from drag and drop, cell edits and DisplayProject, and
' each user change passes through AddUserValues, which refreshes the view and raises
' PMControlValueChanged. SaveProject, SaveListItem, ImportList and the delete methods write back
' with SQL built from the same control and column dictionaries, so the statement builders and the
' parameter loops must keep the same filters.
Imports System.Data.Common
Imports SpreadsheetGear
Imports ProMoPlus.Common
Imports System.Globalization
Imports ProMoPlus.Common.UIUtility
Imports LorsaTro.Common
''' <summary>
''' This class contains everything from  the ProMo template.
''' An instance of this class belongs to an instance of the PMApplication class.
''' </summary>
''' <remarks></remarks>
Public Class PMDescriptor

#Region "Members"
    ''' <summary>
    ''' Active controls keyed by the lower-case sheet name, a dot and the cell's merge-area address;
    ''' GetPMControl builds that key from a clicked range, and SwitchActiveControls splits it at the
    ''' first dot back into sheet name and address.
    ''' </summary>
    Public PMcontrols As New Dictionary(Of String, PMControl)
    ''' <summary>
    ''' Alternative controls declared for the same sheet-and-address key as an entry of PMcontrols;
    ''' SwitchActiveControls swaps one of them with the active control when the visible one changes.
    ''' </summary>
    Public PMInactiveControls As New Dictionary(Of String, List(Of PMControl))
    ''' <summary>
    ''' Columns keyed by lower-case table name, a dot and column name (GetPMColumn looks up
    ''' MainTableName &amp; "." &amp; name); getSelectRequest and the control loop in InitializePM
    ''' write entries back under their ColumnId.
    ''' </summary>
    Public PMcolumns As New Dictionary(Of String, PMColumn)
    Public PMInternalColumns As New Dictionary(Of String, PMColumn)
    Public PMhighlighting As New List(Of PMHighlighting)
    Public PMvalidations As New Dictionary(Of String, PMValidation)
    ''' <summary>
    ''' Series name (the owning control's name) mapped to a code-to-text dictionary;
    ''' FillValidationLists hands these same dictionary objects to controls and to the per-view
    ''' validation lists, so changes to one show in the others.
    ''' </summary>
    Public PMseries As New Dictionary(Of String, Dictionary(Of String, String))
    Public PMlabels As New Dictionary(Of String, PMLabel)
    Public PMtables As New Dictionary(Of String, PMTable)
    ''' <summary>
    ''' Delete statements for project rows: a full initialization stores one under the projects view
    ''' name, a light one stores two with the suffixes Version and InactiveVersions.
    ''' </summary>
    Public PMDeleteRequests As New Dictionary(Of String, String)
    ''' <summary>
    ''' Per view SELECT text; only the projects entry is filled, and it holds a {0} placeholder that
    ''' DisplayProject fills with the project id through String.Format.
    ''' </summary>
    Public PMViewRequests As New Dictionary(Of ViewModeE, String)
    ''' <summary>
    ''' For the projects view, the controls keyed "fieldid" plus control ID, matching the column
    ''' aliases of the display request so DisplayProject can map each result column straight to its
    ''' control.
    ''' </summary>
    Public PMProjectControls As New Dictionary(Of ViewModeE, Dictionary(Of String, PMControl))
    ''' <summary>
    ''' Balance_Data column key mapped to its zero-based sheet column index; PasteReportData places
    ''' each value at that index minus the start column.
    ''' </summary>
    Public PMBalanceDataCols As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Replaced by LoadProject after a display or save; DisplayProject resets it to an unloaded
    ''' PMProject first, so a failed load leaves IsLoaded False.
    ''' </summary>
    Public CurrentProject As New PMProject
    ''' <summary>
    ''' When True, GetNTUserProperty returns the login unchanged and the virtual NT account controls
    ''' are not updated.
    ''' </summary>
    Public DisableAD As Boolean

    ''' <summary>
    ''' This class to define handling of dragging objects
    ''' </summary>
    Public Class DraggingObject
        'Displacement for some element's properties
        Public Shared ChildListFieldsDisplayed As String
        ''' <summary>
        ''' Shared across all instances: the list forms set these fields before a drag, and
        ''' OnDropableDestination, DragDrop and AddPMControlValue read them at drop time; -1 in the
        ''' ID fields means no item.
        ''' </summary>
        Public Shared ChildListNumber As String
        Public Shared ChildListItemID As Integer = -1
        Public Shared ChildListParentID As Integer = -1
        Public Shared TheDraggedCustomerRow As Integer = -1
        Public Shared DraggingFromWhichForm As String = String.Empty
        ''' <summary>
        ''' The form the drag started from; the tree-node overload of AddPMControlValue hides it
        ''' when CloseListOnSelectData is set, so it must be assigned before such a drop.
        ''' </summary>
        Public Shared DraggingSource As Form
    End Class

    'used for AutoCalcHeight:
    Public ViewHeight(2) As Single
    ''' <summary>
    ''' Pixel size of each view's display area, indexed by ViewModeE value 0-2, including scroll bar
    ''' and margin; InitViewSize fills both arrays.
    ''' </summary>
    Public ViewWidth(2) As Single

#End Region 'Members

#Region "Constructor"

    Sub New(PMapp As PMApplication)
        _PMapp = PMapp

        ' Several SQL statements below name the projects table literally (delete statements,
        ' validation keys, the re-read after saving), so this value and those texts must agree.
        MainTableName = "projects"
    End Sub

#End Region 'Constructor

#Region "Public Properties"

    Public MainTableName As String

    ''' <summary>
    ''' Nothing until InitializePM has opened the template workbook.
    ''' </summary>
    Public ReadOnly Property Workbook As SpreadsheetGear.IWorkbook
        Get
            Return cfgWBook
        End Get
    End Property

    Public ReadOnly Property PMApplication As PMApplication
        Get
            Return _PMapp
        End Get
    End Property

#End Region 'Public Properties

#Region "Public Methods"

    ''' <summary>
    ''' Depends on InitializePM having run with full initialization: InitViewSize reads all three
    ''' entries of _sheets and _displayRefs, and the ViewMode setter reads _valLists.
    ''' </summary>
    Public Sub InitializePMWorkbookView(ww As MyWorkbookView)

        WriteToLog("->InitializePMWorkbookView")

        Me.ww = ww
        ww.ActiveWorkbook = cfgWBook

        ' OwnEdit and the three delegates let the view consult this class for drag and drop;
        ' OnDragableObject returns False, so dragging never starts from a cell here, only drops
        ' are handled.
        Dim wb As New MyWorkbookView.ViewBehavior
        wb.OwnEdit = True
        wb.OnDragableObject = AddressOf OnDragableObject
        wb.OnDropableDestination = AddressOf OnDropableDestination
        wb.GetDragObject = AddressOf GetDragObject
        ww.SetBehavior(wb)
        ' The view receives the same dictionary object, so later additions, swaps and clears of
        ' PMcontrols are visible to it.
        ww.PMControls = PMcontrols
        ' Sizes are computed before ViewMode is set so the first view shown already has its width
        ' and height.
        InitViewSize()
        ' Assigning through the property runs its setter, which points the view at sheet 0, its
        ' validation lists and its display reference.
        ViewMode = ViewModeE.projects

        ' Contents stay protected while the view is shown; methods that write cells unprotect the
        ' sheet, then restore the earlier state in a Finally block.
        activeSheet.ProtectContents = True


        WriteToLog("<-InitializePMWorkbookView")
    End Sub

    ''' <summary>
    ''' Converts the width and height of each view's display range from points to pixels with the
    ''' screen DPI, then adds the scroll bar size and a 10-pixel margin. Example: if Points2Pixels
    ''' gives 400 for a range and the vertical scroll bar is 17 pixels wide, ViewWidth is 427.
    ''' ScanRowsAndColumns calls this again after hiding or showing rows or columns, since that
    ''' changes the range size.
    ''' </summary>
    Private Sub InitViewSize()
        Using g As Graphics = ww.CreateGraphics()

            For i = 0 To 2
                ViewWidth(i) = Points2Pixels(CSng(_sheets(i).Range(_displayRefs(i)).Width), g.DpiX) + SystemInformation.VerticalScrollBarWidth + 10
                ViewHeight(i) = Points2Pixels(CSng(_sheets(i).Range(_displayRefs(i)).Height), g.DpiY) + SystemInformation.HorizontalScrollBarHeight + 10
            Next
        End Using
    End Sub

    ''' <summary>
    ''' With lightInitialization only the main sheet is loaded and labels, highlighting,
    ''' validations, balance columns and control setup are skipped; the second and third entries of
    ''' _sheets then stay Nothing, so view and refresh methods that touch all three sheets need a
    ''' full initialization.
    ''' </summary>
    Public Sub InitializePM(lightInitialization As Boolean)

        WriteToLog("->InitializePM")

        'open the PM workbook from db
        cfgWBook = Factory.GetWorkbook(_PMapp.TemplateFileName, CultureInfo.CurrentCulture)
        ' Logs application, template and company version so a log shows which template was loaded.
        WriteToLog(String.Format("*** Name: {0}, Version: {1}, Template version: {2}, Company template version: {3}",
                                 _PMapp.PMappName, (PMApplication.VersionComplete), GetPMTemplateVersion(cfgWBook), GetCompanyPMversion))

        WriteToLog(String.Format("*** Server name: {0}, user name: {1}, CLR version: {2}, Culture: {3}, UI Culture: {4}",
                                     Environment.MachineName, Environment.UserName, Environment.Version, CultureInfo.CurrentCulture.ToString, CultureInfo.CurrentUICulture.ToString))

        ' If(s, "") turns a Nothing cell text into an empty string before ToLower, which would
        ' otherwise throw.
        Dim s As String = cfgWBook.Worksheets("internal_tables").Range("C17").Text
        ' When C17 of internal_tables reads "date" in any letter case, the value in E17 is
        ' removed.
        If (If(s, "")).ToLower = "date" Then
            'clear the default currency
            cfgWBook.Worksheets("internal_tables").Range("E17").Value = Nothing
        End If

        ' Control declarations on the projects and filters sheets are updated before the controls
        ' are loaded from them further down.
        PMApplication.UpdateControlDeclarations(cfgWBook.Worksheets(ViewModeE.projects.ToString))
        PMApplication.UpdateControlDeclarations(cfgWBook.Worksheets(ViewModeE.filters.ToString))
        ' The defined name PM_ADDCONTROLVALUEEXCELNAMES decides the flag, defaulting to False when
        ' the workbook lacks it.
        PMApplication.AddControlNames(cfgWBook, CBool(GetWorkbookDefinedName(cfgWBook, "PM_ADDCONTROLVALUEEXCELNAMES", False)))

        With _PMapp.UserSettings
            ' Only when the user has no connection settings of their own are the connection and
            ' licensing settings read from the workbook; a user's own settings are left untouched.
            If .ConnectionConfig_IsDefault Then 'the connection parameters is not defined 
                'read the default Pgs connection parameters from Setup.xls
                LoadConfig(.ConnectionConfig, cfgWBook)
                LoadConfig(.LicensingConfig, cfgWBook)
            End If
        End With

        ' Kept as a WithEvents field so the Controls sheet can raise events into this class.
        controls = cfgWBook.Worksheets("Controls")

        ' Background calculation is off so formula results are ready when cells are read right
        ' after being written.
        cfgWBook.WorkbookSet.BackgroundCalculation = False

        cfgWBook.WindowInfo.DisplayWorkbookTabs = False

        Dim sheets As SpreadsheetGear.IWorksheet()

        'Assign to sheets the spreadsheets ProjectMngt and Nav
        If Not lightInitialization Then
            ' The array order must match ViewModeE: index 0 projects, 1 filters, 2 balance,
            ' because _sheets, _displayRefs, _valLists and the scan arrays are all indexed by the
            ' enum value.
            sheets = New SpreadsheetGear.IWorksheet() {cfgWBook.Worksheets(MainTableName),
                                         cfgWBook.Worksheets("Filters"),
                                         cfgWBook.Worksheets("Balance")}
        Else
            sheets = New SpreadsheetGear.IWorksheet() {cfgWBook.Worksheets(MainTableName)}
        End If


        WriteToLog("initialize worksheets")
        'Set(Initialize) data from worksheet ProjectMngt and Nav
        For i = 0 To sheets.Length - 1
            _sheets(i) = sheets(i)
            ' Headings are hidden for the embedded view; sheets are left unprotected during
            ' loading, and only the active sheet is protected again in InitializePMWorkbookView.
            _sheets(i).WindowInfo.DisplayHeadings = False ' False is to avoid displaying the row and column headers
            _sheets(i).ProtectContents = False
            ''Activate in view mode, the cell A1
            _sheets(i).Cells(0, 0).Activate()

            Try
                'Fill the dictionary _displayRef with the IRange to diplay from Namesheet
                Dim nm = cfgWBook.Names("PM_VisibleArea_" & _sheets(i).Name)
                If (nm IsNot Nothing) AndAlso (nm.RefersToRange IsNot Nothing) Then
                    _displayRefs(i) = nm.RefersToRange.Address
                Else
                    ' Without the name, the area runs from B2 to the position of the two marker
                    ' cells. Despite their names, iLastCol holds the zero-based row of <LAST_ROW>
                    ' and iLastRow the zero-based column of <LAST_COLUMN>. Example: <LAST_ROW> at
                    ' row index 40 gives an area ending at row 40 in A1 notation, the row just
                    ' above the marker; the end column is the letters for the marker's column
                    ' index minus one.
                    Dim iLastCol As Integer = _sheets(i).Cells.Find("<LAST_ROW>", Nothing, FindLookIn.Values, LookAt.Whole, SearchOrder.ByRows, SearchDirection.Next, False).Row
                    Dim iLastRow As Integer = _sheets(i).Cells.Find("<LAST_COLUMN>", Nothing, FindLookIn.Values, LookAt.Whole, SearchOrder.ByRows, SearchDirection.Next, False).Column
                    _displayRefs(i) = "B2:" & GetSpreadsheetLetters(iLastRow - 1) & iLastCol
                End If
                ' {SCANCOLUMNS} is searched in column A to find the row holding per-column hide
                ' and show flags, and {SCANROWS} in row 1 to find the column holding per-row
                ' flags.
                Dim rngScanCols As IRange = _sheets(i).Cells(0, 0).EntireColumn.Find("{SCANCOLUMNS}", Nothing, FindLookIn.Values, LookAt.Whole, SearchOrder.ByColumns, SearchDirection.Next, False)
                Dim rngScanRows As IRange = _sheets(i).Cells(0, 0).EntireRow.Find("{SCANROWS}", Nothing, FindLookIn.Values, LookAt.Whole, SearchOrder.ByRows, SearchDirection.Next, False)
                ' -1 marks a missing marker, and ScanRowsAndColumns then skips that direction.
                _scanColsRowIdxs(i) = If(rngScanCols Is Nothing, -1, rngScanCols.Row)
                _scanRowsColIdxs(i) = If(rngScanRows Is Nothing, -1, rngScanRows.Column)
            Catch ex As Exception
                ' Any failure above, such as a missing marker whose Find result is Nothing, leaves
                ' the sheet with the fixed area B2:ZZ100.
                _displayRefs(i) = "B2:ZZ100"
            End Try
        Next
        ' The main sheet becomes the active sheet until ViewMode is set.
        activeSheet = _sheets(0)

        WriteToLog("LoadPMControls")

        ' The loader receives 3 for the main sheet, 4 for Filters and 5 for Balance.
        Dim numberOfVirtualPMControls As Integer = 3

        ' Cleared before loading so a second initialization does not add duplicate keys.
        PMcontrols.Clear()
        PMControlsLoader.LoadPMControls(_PMapp, cfgWBook.Worksheets("Controls"), PMcontrols, cfgWBook.Worksheets(MainTableName), numberOfVirtualPMControls)
        numberOfVirtualPMControls += 1
        If Not lightInitialization Then
            PMControlsLoader.LoadPMControls(_PMapp, cfgWBook.Worksheets("Controls"), PMcontrols, cfgWBook.Worksheets("Filters"), numberOfVirtualPMControls)
            numberOfVirtualPMControls += 1
            PMControlsLoader.LoadPMControls(_PMapp, cfgWBook.Worksheets("Controls"), PMcontrols, cfgWBook.Worksheets("Balance"), numberOfVirtualPMControls)
        End If

        WriteToLog("LoadPMControlSeries")

        PMseries.Clear()
        ' Series must be loaded before FillValidationLists, which reads PMseries and the loaded
        ' controls.
        PMControlSeriesLoader.LoadPMControlSeries(_PMapp, cfgWBook.Worksheets("Series"), PMseries)     'create the series of controls to associate with the controls

        FillValidationLists()

        WriteToLog("LoadTables")

        PMcolumns.Clear()

        ' The tables sheet is loaded as non-internal in both modes; internal_tables is added only
        ' in a full initialization.
        PMColumnsLoader.LoadTables(_PMapp, cfgWBook.Worksheets("tables"), PMcolumns, PMtables, False, PMInternalColumns)

        If Not lightInitialization Then
            ' Dictionary.Add throws on an existing key, so a second full InitializePM on the same
            ' instance fails here.
            PMDeleteRequests.Add(ViewModeE.projects.ToString, getDeleteRequest(True, False))

            PMColumnsLoader.LoadTables(_PMapp, cfgWBook.Worksheets("internal_tables"), PMcolumns, PMtables, True, PMInternalColumns)

            WriteToLog("LoadLabels")

            PMlabels.Clear()
            PMLabelLoader.LoadLabels(cfgWBook.Worksheets("Labels"), PMlabels)

            ' FillLabels needs PMlabels filled just above; it replaces label names in cells of
            ' every view sheet.
            FillLabels()

            WriteToLog("LoadHighlightingRules")

            PMhighlighting.Clear()
            PMHighlightingLoader.LoadHighlightingRules(cfgWBook.Worksheets("highlighting"), PMhighlighting)

            WriteToLog("LoadValidations")

            PMvalidations.Clear()
            PMValidationsLoader.LoadValidations(cfgWBook.Worksheets("Validations"), PMvalidations)

            WriteToLog("LoadBalanceDataCols")

            PMBalanceDataCols.Clear()
            ' Reset to -1 before the loader receives it; CopyBalanceFormulaRow and
            ' PasteProjectBalanceData later use it as the first data column of Balance_Data.
            _balanceDataStartColIdx = -1
            PMSheetColumnNamesLoader.LoadSheetColumnNames(_PMapp, cfgWBook.Worksheets("Balance_Data"), PMBalanceDataCols, _balanceDataStartColIdx, 2, PMcolumns, True)

            ' Spaces are removed so a name written as "Light Gray" becomes "LightGray", which
            ' Color.FromName recognises; LightGray is used when the workbook has no such name.
            PMControl.BackgroundColorReadMode = Color.FromName(CStr(GetWorkbookDefinedName(cfgWBook, "BackgroundColorReadMode", "LightGray")).Replace(" ", ""))

            WriteToLog("Init PM controls")

            ' Runs over every control of every sheet, inactive alternatives included, so a
            ' swapped-in control already carries its column data.
            For Each PMctl In ViewControlList(ViewModeE.all, True)
                Dim pmclm As PMColumn = GetPMColumn(PMctl.ColumnName)
                ' GetPMColumn returns an empty PMColumn on a miss, so an empty ColumnName means
                ' the control has no main-table column and nothing is copied.
                If Not String.IsNullOrEmpty(pmclm.ColumnName) Then
                    PMctl.PMColumn = pmclm
                    PMctl.ColumnAlias = pmclm.ColumnAlias
                    PMctl.ColumnType = pmclm.ColumnType
                    ' Only project controls feed list data back into the column: HasList and, for
                    ' lists, the control name as SerieName, which UpdateSerieValues uses to find
                    ' the series.
                    If PMctl.IsProjectControl Then
                        pmclm.HasList = PMctl.HasList
                        If pmclm.HasList Then
                            pmclm.SerieName = PMctl.ControlName
                        End If
                        ' Stores the updated column under its ColumnId key.
                        PMcolumns(pmclm.ColumnId) = pmclm
                    End If
                End If

                'in project view of NT account lists we display the active directory groups
                If PMctl.TableName = ListTableEnum.ntaccount.ToString Then
                    If String.IsNullOrEmpty(CStr(PMctl.DefaultValue)) Then
                        ' An empty default takes the group names of the ntaccount table; it is
                        ' read through PMDesc rather than Me.
                        PMctl.NTGroupNames = PMDesc.PMtables(ListTableEnum.ntaccount.ToString).NTGroupNames
                    Else
                        'these values will be readed from the control cell when handling the update control
                        PMctl.NTGroupNames = _PMapp.AD.GetExistingNTGroups(PMctl.DefaultValue.ToString.Split(";"c))
                    End If
                    'the default current user will be adjusted in After Load project handling
                    PMctl.SetDefaultValue(Nothing, Nothing)
                End If

                PMctl.Initialize()
            Next

            ' Controls whose VirtualExpression starts with getntuserproperty( are collected once
            ' here; UpdateVirtualNTAccountControls iterates this list, which stays Nothing after a
            ' light initialization.
            _virtualPMctls = PMcontrols.Values.Where(Function(c) c.VirtualExpression.StartsWith("getntuserproperty(")).Select(Function(c) c).ToList
        Else
            ' A light initialization registers delete statements for one version by id and for the
            ' inactive versions of a project id instead of the full one.
            PMDeleteRequests.Add(ViewModeE.projects.ToString + "Version", getDeleteRequest(False, False))
            PMDeleteRequests.Add(ViewModeE.projects.ToString + "InactiveVersions", getDeleteRequest(True, True))
        End If

        WriteToLog("<-InitializePM")
    End Sub

    Public Property ViewMode() As ViewModeE
        Get
            Return _viewMode
        End Get
        Set(Value As ViewModeE)
            ' Valid values are 0 to 2 only: all (3) is outside the three-element arrays indexed
            ' below.
            _viewMode = Value

            activeSheet = _sheets(_viewMode)
            ww.ActiveWorksheet = activeSheet
            ' The view receives the series lists of this sheet's list controls, filled by
            ' FillValidationLists.
            ww.ValidationListAddress = _valLists(_viewMode)
            ' Prefixed with the sheet name so the view shows that area of that sheet, e.g. the
            ' projects sheet name followed by "!B2:ZZ100" when the fallback area applies.
            ww.DisplayReference = activeSheet.Name + "!" + _displayRefs(_viewMode)
        End Set
    End Property

    ''' <summary>
    ''' The views of the project sheet, one value each: 0 the projects, 1 the filters, 2 the balance,
    ''' 3 all of them. The names of one value name the same view; ToString gives its sheet's name.
    ''' </summary>
    Public Enum ViewModeE
        LIST = 0
        CurrentPM = 0
        projects = 0
        Proposal = 0
        FILTER = 1
        FilterPM = 1
        filters = 1
        Order = 1
        FILTERdefinition = 1
        balance = 2
        BalancePM = 2
        CUSTFILTER = 2
        ''' <summary>
        ''' all matches every sheet when ViewControlList and RefreshControls filter controls.
        ''' </summary>
        all = 3
    End Enum

    ''' <summary>
    ''' Builds the SELECT for one project row: fixed project columns, the owner label as LTlabel,
    ''' and one expression per single-value project control aliased "fieldid" plus its ID, the same
    ''' keys as PMProjectControls, so DisplayProject maps result columns to controls. The text keeps
    ''' a {0} placeholder for the id, filled later by String.Format, so any other braces in it would
    ''' be read as placeholders.
    ''' </summary>
    Private Function getDisplayRequest(columns As IEnumerable(Of PMControl)) As String
        Dim joins As New List(Of String)
        Dim sql As String = String.Format("SELECT p.id, p.number, p.creationdate{2}, p.whoown, p.lastqdvpath, p.lastchgdate, p.projectid, p.projectver, p.isactive, {1}(tr.label, {0}) as LTlabel, ",
                                          SQLString(My.Resources.Tous), PMGlobal.MasterConMgr.IsNullFncName(), If(_PMapp.ProjectCreationDateEnabled, ", p.project_creationdate", ""))

        For Each ctl In columns
            If ctl.IsProjectControl Then
                ' Multiple lists have no column in the project row; LoadLists reads them from
                ' list_relations.
                If ctl.IsMultipleList Then Continue For
                ' A control sourced from another table reads three columns: the display
                ' expression, the raw key p.<column> that DisplayProject uses as code, and
                ' <alias>.number as <alias>_number for the control's Number. Example: ID 7 on
                ' column client_id with alias t2 gives "... as fieldid7, p.client_id, t2.number as
                ' t2_number" and the join " LEFT JOIN <table> t2 ON p.client_id = t2.id". The
                ' alias comes from getSelectRequest through PostInitializePM, so that must run
                ' first.
                If Not String.IsNullOrEmpty(ctl.TableName) AndAlso ctl.TableName.ToLower <> MainTableName AndAlso ctl.TableName <> ListTableEnum.ntaccount.ToString Then
                    sql += String.Format("{0} as {1}, p.{2}, {3}.number as {4},{5}",
                                         PrepareFieldName(ctl.FieldsDisplay, ctl.TableName, ctl.TableAlias), "fieldid" & CStr(ctl.ID),
                                         ctl.ColumnName, ctl.TableAlias, ctl.TableAlias & "_number", Environment.NewLine)
                    joins.Add(String.Format(" LEFT JOIN {0} {1} ON p.{2} = {1}.{3} ", ctl.TableName, ctl.TableAlias, ctl.ColumnName, "id"))
                ElseIf Not String.IsNullOrEmpty(ctl.ColumnName) Then
                    ' NT account controls select the stored login itself; DisplayProject turns it
                    ' into the display text through the directory.
                    If ctl.TableName = ListTableEnum.ntaccount.ToString Then
                        sql += String.Format("{0} as {1},{2}", PrepareFieldName(ctl.ColumnName, ctl.TableName, "p"), "fieldid" & CStr(ctl.ID), Environment.NewLine)
                    Else
                        sql += String.Format("{0} as {1},{2}", PrepareFieldName(ctl.FieldsDisplay, ctl.TableName, "p"), "fieldid" & CStr(ctl.ID), Environment.NewLine)
                    End If
                End If
            End If
        Next

        ' Every appended field ends with a comma and Environment.NewLine, so cutting both removes
        ' the last separator. Example: "..., x as fieldid7,<CR><LF>" becomes "..., x as fieldid7".
        sql = sql.Substring(0, sql.Length - 1 - Environment.NewLine.Length) & Environment.NewLine & "FROM " & MainTableName & " p"
        ' The owner label join comes after the control joins; LTlabel above depends on it.
        joins.Add(" LEFT JOIN list_tree tr ON tr.id = p.whoown AND tr.source = 'users'")
        For Each joinClause In joins
            sql = sql & joinClause & Environment.NewLine
        Next
        sql = sql & " WHERE p.id = {0}" & Environment.NewLine
        Return sql
    End Function

    Private Function getInsertRequest(columns As Dictionary(Of String, PMControl)) As String
        Dim sqlInsert As String = "INSERT INTO " & MainTableName & " ( whoown, number, creationdate, lastchguser, lastchgdate, projectid, "
        Dim sqlValues As String = String.Format(" VALUES ( @whoown, @number, {0}, @lastchguser, {0}, @projectid, ", MasterConMgr.GetDateFncName())

        For Each ctl In columns.Values
            If ctl.IsProjectControl Then
                If ctl.IsMultipleList Then Continue For
                If ctl.PMColumn.IsComputed Then Continue For
                If Not String.IsNullOrEmpty(ctl.ColumnName) AndAlso ctl.Visible AndAlso Not sqlValues.Contains("@" & ctl.ColumnName & ", ") Then
                    sqlInsert = sqlInsert & ctl.ColumnName & ", "
                    sqlValues = sqlValues & "@" & ctl.ColumnName & ", "
                End If
            End If
        Next

        ' Both parts end with ", "; cutting two characters closes each list. Example: "INSERT INTO
        ' projects ( whoown, ..., title, " and " VALUES ( @whoown, ..., @title, " become "...
        ' title)" and "... @title)".
        sqlInsert = sqlInsert.Substring(0, sqlInsert.Length - 2) & ")" & sqlValues.Substring(0, sqlValues.Length - 2) & ")"
        Return sqlInsert
    End Function

    ''' <summary>
    ''' Same shape for a list table: every named column whose TableName equals tableName, with no
    ''' visibility or computed filter; columns of other tables fall into the empty first branch.
    ''' </summary>
    Private Function getInsertRequest(tableName As String, columns As Dictionary(Of String, PMColumn)) As String
        Dim sqlInsert As String = "INSERT INTO " & tableName & " ( whoown, number, creationdate, lastchguser, lastchgdate, "
        Dim sqlValues As String = String.Format(" VALUES ( @whoown, @number, {0}, @lastchguser, {0}, ", MasterConMgr.GetDateFncName())

        For Each clm In columns.Values
            If clm.TableName <> tableName Then
            ElseIf Not String.IsNullOrEmpty(clm.ColumnName) Then
                sqlInsert = sqlInsert & clm.ColumnName & ", "
                sqlValues = sqlValues & "@" & clm.ColumnName & ", "
            End If
        Next

        sqlInsert = sqlInsert.Substring(0, sqlInsert.Length - 2) & ")" & sqlValues.Substring(0, sqlValues.Length - 2) & ")"
        Return sqlInsert
    End Function

    ''' <summary>
    ''' Besides the fields, the update releases the editing mark by resetting being_edited_by and
    ''' editing_date_time to their defaults.
    ''' </summary>
    Private Function getUpdateRequest(columns As Dictionary(Of String, PMControl)) As String
        Dim sql As String = "UPDATE " & MainTableName & String.Format(" SET whoown = @whoown, number = @number, lastchguser = @lastchguser, lastchgdate = {0}, being_edited_by = default, editing_date_time = default, ", MasterConMgr.GetDateFncName())

        For Each ctl In columns.Values
            If ctl.IsProjectControl Then
                If ctl.IsMultipleList Then Continue For
                If ctl.PMColumn.IsComputed Then Continue For
                If Not String.IsNullOrEmpty(ctl.ColumnName) AndAlso Not sql.Contains("@" & ctl.ColumnName & ", ") AndAlso ctl.Visible Then
                    sql = sql & ctl.ColumnName & " = @" & ctl.ColumnName & ", "
                End If
            End If
        Next

        ' The WHERE clause gives optimistic concurrency: the row updates only if lastchgdate still
        ' equals the value read earlier and the version is active; SaveProject treats any count
        ' other than 1 as a change by someone else.
        sql = sql.Substring(0, sql.Length - 2) & " WHERE id = @id AND lastchgdate = @oldLastChgdate AND isactive = 1"
        Return sql
    End Function

    ''' <summary>
    ''' With useNumberAsKey the row is found by number and number is not set, so ImportList can
    ''' update items by their list number; otherwise it matches id and the last change date like the
    ''' project update.
    ''' </summary>
    Private Function getUpdateRequest(tableName As String, columns As Dictionary(Of String, PMColumn), useNumberAsKey As Boolean) As String
        Dim sql As String = "UPDATE " & tableName & String.Format(" SET {1}whoown = @whoown, lastchguser = @lastchguser, lastchgdate = {0}, ", MasterConMgr.GetDateFncName(), If(useNumberAsKey, "", "number = @number, "))

        For Each clm In columns.Values
            If clm.TableName <> tableName Then
            ElseIf Not String.IsNullOrEmpty(clm.ColumnName) Then
                sql = sql & clm.ColumnName & " = @" & clm.ColumnName & ", "
            End If
        Next

        sql = sql.Substring(0, sql.Length - 2) & If(useNumberAsKey, " WHERE number = @number", " WHERE id = @id AND lastchgdate = @oldLastChgdate")
        Return sql
    End Function

    Private Function getDeleteRequest(deleteAllVersions As Boolean, deleteOnlyInactiveVersions As Boolean) As String
        Dim condition As String = If(deleteAllVersions, String.Format("in (select id from projects where projectid = @projectid{0})", If(deleteOnlyInactiveVersions, " and isactive = 0", "")), "= @id")
        Dim sql As String = String.Format("DELETE FROM list_relations WHERE pid {0}; DELETE FROM list_values WHERE pid {0}; DELETE FROM embededdocuments WHERE estimatenumber {0};", condition)
        sql += String.Format(" DELETE FROM eucc_projects where pid {0}; DELETE FROM eucc_projects_bu where pid {0}; if object_id('dbo.eucc_projects_bu_access') is not null DELETE FROM eucc_projects_bu_access where pid {0};", condition)
        Return sql
    End Function

    ''' <summary>
    ''' Must follow InitializePM and the attaching of the view: it builds SQL from the loaded
    ''' columns and finishes with RefreshControls, which reads the view's edit mode.
    ''' </summary>
    Public Sub PostInitializePM()

        For Each tbl In PMtables.Values

            ' getSelectRequest also assigns each column's table alias and SQL display expression,
            ' which the control loop below copies.
            tbl.DisplayRequest = getSelectRequest(PMcolumns, tbl.TableName, True)
            ' For PostgreSQL the connection turns TOP into a LIMIT at the end of the statement, after
            ' the WHERE that SaveListItem appends.
            tbl.DisplayRequestWithoutTree = getSelectRequest(PMcolumns, tbl.TableName, False)

        Next

        WriteToLog("Init PM controls and columns")

        ' Controls get the alias and SQL expression their column received above; getDisplayRequest
        ' and DisplayProject depend on TableAlias.
        For Each PMctl In ViewControlList(ViewModeE.all, True)
            Dim pmclm As PMColumn = GetPMColumn(PMctl.ColumnName)
            If Not String.IsNullOrEmpty(pmclm.ColumnName) Then
                PMctl.TableAlias = pmclm.TableAlias
                PMctl.SQLFieldsDisplay = pmclm.SQLFieldsDisplay
                PMctl.IsHyperlink = pmclm.IsHyperlink
            End If
        Next

        'dictionary contained project controls
        Dim PMProject_ctls As New Dictionary(Of String, PMControl)
        ' Clearing PMProjectControls first makes ViewControlList build a new list in the loop
        ' below instead of returning _PMProjectControls, which is being cleared and refilled.
        PMProjectControls.Clear()
        _PMProjectControls.Clear()
        For Each PMctl In ViewControlList(ViewModeE.projects, True)
            ' Keys match the "fieldid" aliases of getDisplayRequest; a duplicate control ID would
            ' make Add throw.
            PMProject_ctls.Add("fieldid" + CStr(PMctl.ID), PMctl)
            _PMProjectControls.Add(PMctl)
        Next
        PMProjectControls(ViewModeE.projects) = PMProject_ctls

        ' Built only after the controls have their aliases.
        PMViewRequests(ViewModeE.projects) = getDisplayRequest(PMProjectControls(ViewModeE.projects).Values)

        ' The built-in ID and user group controls are cached here; GetBuiltInIDControl and
        ' GetBuiltInUSERGROUPControl return Nothing before this point.
        _builtInIDControl = (From ctlID As PMControl In PMDesc.PMcontrols.Values Where ctlID.ControlName = BUILD_IN_ID Select ctlID).FirstOrDefault
        _builtInUSERGROUPControl = (From ctlID As PMControl In PMDesc.PMcontrols.Values Where ctlID.ControlName = BUILT_IN_USERGROUP Select ctlID).FirstOrDefault

        ' First full refresh: applies overwrite values, picks active alternatives, sets colors and
        ' runs the hide/show scans on all three sheets.
        RefreshControls(ViewModeE.all, True, True)
    End Sub

    ''' <summary>
    ''' Builds the grid SELECT for a table, capped by PMMaxNumberOfGridRows. Main-table link columns
    ''' get joins aliased t1, t2, ... in loop order, e.g. a link column then a multiple link column
    ''' become t1 and t2. Confidential columns are left out of the selected fields unless the user
    ''' holds the Projects permission, while their join stays. Each column's alias and SQL
    ''' expression are written back into the dictionary.
    ''' </summary>
    Private Function getSelectRequest(columns As Dictionary(Of String, PMColumn), tableName As String, addListTree As Boolean) As String
        Dim fieldsDisplayCtl As PMControl
        Dim hasProjectsPermission As Boolean
        Dim joins As New List(Of String)
        Dim sql As String
        Dim tableIdx As Integer = 1

        hasProjectsPermission = _PMapp.CurrentUser.HasUserPermission(PMUserPermission.Projects)
        ' TOP is SQL Server syntax. For PostgreSQL the connection turns it into a LIMIT at the end
        ' of the statement, after any WHERE that a caller appends.
        sql = String.Format("SELECT TOP {0} p.id, p.whoown, p.number as Lnumber, p.creationdate{1}, p.lastchguser, p.lastchgdate, ",
                            My.Settings.PMMaxNumberOfGridRows, If(tableName = MainTableName AndAlso _PMapp.ProjectCreationDateEnabled, ", p.project_creationdate", ""))
        ' Only the main table adds version fields and, per user settings, the document indicator
        ' and count; UpdateProjectSelectQuery rebuilds this when those settings change.
        If tableName = MainTableName Then
            sql += "projectver, p.lastqdvpath, p.projectid, "
            If _PMapp.PMEstimateWorkflowEnabled Then sql += "p.ewf_parent_projectid, "
            If _PMapp.UserSettings.DisplayHasDocument Then
                sql += "(SELECT CASE WHEN EXISTS(SELECT * FROM embededdocuments ed WHERE ed.estimatenumber = p.id) THEN 'x' ELSE '' END) AS HasDocument, "
            End If
            If _PMapp.UserSettings.DisplayNumberOfDocuments Then
                sql += "(SELECT COUNT(*) FROM embededdocuments ed WHERE ed.estimatenumber = p.id and reportchunk=1) AS NumberOfDocuments, "
            End If
        End If

        For Each clm In columns.Values.ToList
            If clm.TableName = tableName Then
                ' Virtual columns have no database field and are not selected.
                If clm.IsVirtual Then Continue For

                ' A link column of a non-main table does not take this branch and is selected as a
                ' plain expression on alias p.
                If clm.ColumnType = PMColumnType.type_tablelink AndAlso clm.TableName = MainTableName Then
                    clm.TableAlias = "t" & CStr(tableIdx)
                    clm.SQLFieldsDisplay = PrepareFieldName(clm.FieldsDisplay, clm.RelatedTable, clm.TableAlias)
                    If hasProjectsPermission OrElse Not clm.IsConfidential Then
                        sql += String.Format("{0} as {1},{2}", clm.SQLFieldsDisplay, "fieldid" & CStr(clm.ID), Environment.NewLine)
                    End If
                    joins.Add(String.Format(" LEFT JOIN {0} t{1} ON p.{2} = t{1}.{3} ", clm.RelatedTable, tableIdx, clm.ColumnName, "id"))
                    tableIdx += 1
                ElseIf clm.ColumnType = PMColumnType.type_multipletablelink Then
                    clm.TableAlias = "t" & CStr(tableIdx)
                    clm.SQLFieldsDisplay = PrepareFieldName("value", clm.RelatedTable, clm.TableAlias)
                    If hasProjectsPermission OrElse Not clm.IsConfidential Then
                        sql += String.Format("{0} as {1},{2}", clm.SQLFieldsDisplay, "fieldid" & CStr(clm.ID), Environment.NewLine)
                    End If
                    ' The value read is the text line that SaveLists writes into list_values; the
                    ' source compared is the lower-case "relatedtable.column", and SaveLists
                    ' writes under the control's ColumnID, so the two must be the same text for
                    ' this join to find rows.
                    joins.Add(String.Format(" LEFT JOIN list_values t{0} on t{0}.source = {1} and t{0}.pid = p.id ", tableIdx, SQLString((clm.RelatedTable & "." & clm.ColumnName).ToLower)))
                    tableIdx += 1
                ElseIf Not String.IsNullOrEmpty(clm.ColumnName) Then
                    clm.TableAlias = "p"
                    clm.SQLFieldsDisplay = PrepareFieldName(clm.FieldsDisplay, clm.RelatedTable, "p")
                    If hasProjectsPermission OrElse Not clm.IsConfidential Then
                        sql += String.Format("{0} as {1},{2}", clm.SQLFieldsDisplay, "fieldid" & CStr(clm.ID), Environment.NewLine)
                    End If
                End If
                columns(clm.ColumnId) = clm
            End If
        Next

        If addListTree Then
            ' Rows without a list_tree owner show the resource text instead of NULL.
            sql += String.Format("{2}(tr.label, {0}) as LTlabel,{1}", SQLString(My.Resources.Tous), vbCrLf, PMGlobal.MasterConMgr.IsNullFncName())
            ' The main table's owners live under source 'users'; other tables use their own name
            ' as source.
            joins.Add(String.Format(" LEFT JOIN list_tree tr ON tr.id = p.whoown AND tr.source = {0}", If(tableName = PMDesc.MainTableName, SQLString("users"), SQLString(tableName))))
        End If

        ' FieldsDisplayed uses the display fields of the first control bound to this table, or the
        ' number column when no control is.
        fieldsDisplayCtl = (From c As PMControl In PMDesc.PMcontrols.Values Where c.TableName = tableName).FirstOrDefault
        If fieldsDisplayCtl IsNot Nothing Then
            sql = sql & PrepareFieldName(fieldsDisplayCtl.FieldsDisplay, fieldsDisplayCtl.TableName, "p") & " as FieldsDisplayed," & Environment.NewLine
        Else
            sql = sql & PrepareFieldName("number", tableName, "p") & " as FieldsDisplayed," & Environment.NewLine
        End If

        ' The FieldsDisplayed line is always appended just above, so the last characters are
        ' always its comma and line break.
        sql = String.Format("{0}{1}FROM {2} p", sql.Substring(0, sql.Length - 1 - Environment.NewLine.Length), Environment.NewLine, tableName)
        For Each joinClause In joins
            sql = sql & joinClause & Environment.NewLine
        Next
        Return sql
    End Function

#End Region 'Public Methods

#Region "Private Methods"

#Region "Definitions"
    Public Delegate Sub PMControlValueChangedEventHandler(ctl As PMControl)
    Public Event PMControlValueChanged As PMControlValueChangedEventHandler

    ''' <summary>
    ''' Raised by ScanRowsAndColumns after a row or column actually changed visibility, once
    ''' ViewWidth and ViewHeight have been recomputed.
    ''' </summary>
    Public Delegate Sub PMScanRowsAndColumnsChangedEventHandler()
    Public Event PMScanRowsAndColumnsChanged As PMScanRowsAndColumnsChangedEventHandler

    ''' <summary>
    ''' SetWorkbookMode sets a workbook name of the chosen value's name to TRUE and the others to
    ''' FALSE.
    ''' </summary>
    Public Enum PMProjectStatus
        PMNewProject = 0
        PMNewCopyProject = 1
        PMEditProject = 2
        PMDisplayProject = 3
        View = PMDisplayProject
    End Enum
#End Region

#Region "Members"
    'The an instance of the PMApplication class who parented to this class
    Dim _PMapp As PMApplication
#End Region 'Members

#Region "Constants"

    ''' <summary>
    ''' field name of the project table
    ''' </summary>
    ''' <remarks></remarks>
    Public Const BUILD_IN_ID As String = "BUILT_IN_ID"

    ''' <summary>
    ''' field name of the project table of the active directory group
    ''' </summary>
    ''' <remarks></remarks>
    Public Const BUILT_IN_USERGROUP As String = "BUILT_IN_USERGROUP"

    ''' <summary>
    ''' field name of the project table of the active directory group
    ''' </summary>
    ''' <remarks></remarks>
    Public Const BUILT_IN_FILTERGROUP As String = "BUILT_IN_FILTERGROUP"


#End Region 'Constants

#Region "Variables"
    ''' <summary>
    ''' Per view index: the column holding the {HIDEROW}/{SHOWROW} flags and the row holding the
    ''' {HIDECOLUMN}/{SHOWCOLUMN} flags, -1 when the sheet has no such marker.
    ''' </summary>
    Dim _scanRowsColIdxs(2) As Integer
    Dim _scanColsRowIdxs(2) As Integer

    ' Instance of workbook of Pm
    Dim cfgWBook As SpreadsheetGear.IWorkbook

    ' Instance of Control worksheet
    Private WithEvents controls As SpreadsheetGear.IWorksheet
    ''' <summary>
    ''' Per view index: control name mapped to that control's series, handed to the view by the
    ''' ViewMode setter.
    ''' </summary>
    Dim _valLists(2) As Dictionary(Of String, Dictionary(Of String, String))
    ''' <summary>
    ''' First column of Balance_Data filled from the database; columns to its left hold formulas
    ''' that CopyBalanceFormulaRow copies down.
    ''' </summary>
    Dim _balanceDataStartColIdx As Integer

    'Where we store the worksheet to display
    Dim _sheets(2) As SpreadsheetGear.IWorksheet
    ''' <summary>
    ''' The sheet the view shows; it is also the sheet a refreshAll call unprotects.
    ''' </summary>
    Dim activeSheet As SpreadsheetGear.IWorksheet

    'table of IRange where we store the range to display in the view
    Public _displayRefs(2) As String

    ''' <summary>
    ''' The workbook view where the Pm workbook to display will be copied
    ''' </summary>
    Private WithEvents ww As MyWorkbookView

    Dim _viewMode As ViewModeE
    ''' <summary>
    ''' Set only in a full InitializePM; UpdateVirtualNTAccountControls reads it.
    ''' </summary>
    Dim _virtualPMctls As List(Of PMControl)
    ''' <summary>
    ''' Cached on first read of ProjectReturnFields and never rebuilt.
    ''' </summary>
    Dim _projectReturnFieldNames As List(Of String)
    Dim _builtInIDControl As PMControl
    Dim _builtInUSERGROUPControl As PMControl
    Dim _PMProjectControls As New List(Of PMControl)
    ''' <summary>
    ''' Directory lookups cached by "login:property", including Nothing for unknown users; entries
    ''' are never removed, so a directory change appears only in a new instance.
    ''' </summary>
    Dim _NTUserProperties As New Dictionary(Of String, String)
#End Region 'Variables

#Region "Methods"

    'the table contains the rows with the mandatory fields and control
    Private Sub FillValidationLists()
        'initialization of _valLists
        For i = 0 To _valLists.Length - 1
            ' Recreated on each call so lists from an earlier initialization are dropped.
            _valLists(i) = New Dictionary(Of String, Dictionary(Of String, String))
        Next

        Dim ctl As PMControl
        For Each v In PMseries
            ' A series belongs to the control whose name equals its key, inactive alternatives
            ' included.
            ctl = (From c In ViewControlList(ViewModeE.all, True) Where c.ControlName = v.Key).FirstOrDefault
            Dim i As Integer

            If ctl IsNot Nothing Then
                ' Controls whose parent is not one of the view sheets get index -1 and neither
                ' their series nor ListValues are set here.
                i = Array.IndexOf(_sheets, ctl.Parent)
                If i > -1 Then
                    _valLists(i).Add(ctl.ControlName, v.Value)
                    ' The control receives the same dictionary object as PMseries, not a copy.
                    ctl.ListValues = PMseries(v.Key)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fills the (external) labels of the pm project 
    ''' </summary>
    Private Sub FillLabels()

        'fill the labels
        Try
            Dim oldProtection As Boolean
            For i = 0 To _sheets.Length - 1
                ' Each sheet's earlier protection state is kept and restored in the Finally even
                ' when a replacement fails.
                oldProtection = MyWorkbookView.UnProtectContents(_sheets(i))
                Try
                    For Each label In PMlabels.Values
                        ' Only cells whose whole text equals the label name are replaced, with the
                        ' native-language text.
                        _sheets(i).Cells.Replace(label.Name, label.NativeLanguage, LookAt.Whole, SearchOrder.ByRows, False)
                    Next
                Finally
                    MyWorkbookView.ProtectContents(_sheets(i), oldProtection)
                End Try
            Next

        Catch ex As Exception
            ' Errors are reported and swallowed, so initialization continues with unreplaced
            ' labels.
            HandleGeneralError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Brings controls up to date in a fixed order: apply overwrite values, swap in the visible
    ''' alternatives, set editability and colors, then scan the flag cells. With refreshAll every
    ''' control and all three sheets are processed and the active sheet is unprotected; otherwise
    ''' only the sheet of mode is unprotected and scanned.
    ''' </summary>
    Public Sub RefreshControls(mode As ViewModeE, refreshAll As Boolean, overWriteValue As Boolean)

        Dim rngMode = If(refreshAll, ViewModeE.all, mode)
        Dim rngSheet = If(refreshAll, activeSheet, _sheets(mode))
        Dim oldProtection As Boolean = MyWorkbookView.UnProtectContents(rngSheet)
        Try
            If overWriteValue Then OverwriteValueOfCurrentControls(rngMode)
            SwitchActiveControls(rngMode)

            ' Without refreshAll the controls of the current view (_viewMode) are recolored, not
            ' necessarily those of mode.
            For Each ctl In If(refreshAll, PMcontrols.Values.ToList, ViewControlList(_viewMode, False))
                ' Filter controls stay editable in any mode; other controls only while the view is
                ' in edit mode.
                ctl.SetEditableAndColors(ww.EnabledEditMode OrElse ctl.IsFilterControl)
            Next

            If rngMode = ViewModeE.all Then
                ' Needs all three sheets, so a light initialization cannot go through this branch.
                ScanRowsAndColumns(_sheets(0).UsedRange(), _scanRowsColIdxs(0), _scanColsRowIdxs(0))
                ScanRowsAndColumns(_sheets(1).UsedRange(), _scanRowsColIdxs(1), _scanColsRowIdxs(1))
                ScanRowsAndColumns(_sheets(2).UsedRange(), _scanRowsColIdxs(2), _scanColsRowIdxs(2))
            Else
                ScanRowsAndColumns(_sheets(rngMode).UsedRange(), _scanRowsColIdxs(rngMode), _scanColsRowIdxs(rngMode))
            End If

        Catch ex As Exception
            HandleGeneralError(ex)
        Finally
            MyWorkbookView.ProtectContents(rngSheet, oldProtection)
        End Try
    End Sub

    ''' <summary>
    ''' Repeats passes until a pass changes nothing, so a value set in one pass can change what
    ''' another control reads in the next. A control is set when its OverwriteValue is not empty and
    ''' differs from its Code as text; "BLANK" in any case clears it, unless it is already empty.
    ''' Example: OverwriteValue "blank" on a control holding 5 gives AddValue(Nothing, Nothing), and
    ''' the next pass skips it because it is empty. AddValue must leave CStr(Code) equal to the
    ''' overwrite text, or the loop keeps going.
    ''' </summary>
    Private Sub OverwriteValueOfCurrentControls(vm As ViewModeE)
        Dim haschanged = True
        While haschanged
            haschanged = False
            For Each ctl In ViewControlList(vm, True)
                If CStr(ctl.OverwriteValue) <> "" AndAlso CStr(ctl.Code) <> CStr(ctl.OverwriteValue) AndAlso
                    Not (ctl.IsEmpty AndAlso CStr(ctl.OverwriteValue).ToUpper = "BLANK") Then
                    Dim val = If(CStr(ctl.OverwriteValue).ToUpper = "BLANK", Nothing, ctl.OverwriteValue)
                    ctl.AddValue(val, val)
                    haschanged = True
                End If
            Next
        End While
    End Sub

    ''' <summary>
    ''' For each key with inactive alternatives, on the current view's sheet or on every sheet when
    ''' vm is all, swaps a hidden active control for a visible alternative at the same address. The
    ''' swapped-in control is re-given its own codes and values, and the swapped-out one is stored
    ''' in the inactive list.
    ''' </summary>
    Private Sub SwitchActiveControls(vm As ViewModeE)
        For Each ctlHash In New List(Of String)(PMInactiveControls.Keys)
            ' The text before the first dot is the lower-case sheet name, compared below with the
            ' parent sheet name in lower case.
            Dim sheetname As String = ctlHash.Substring(0, ctlHash.IndexOf("."))

            If _viewMode.ToString = sheetname OrElse vm = ViewModeE.all Then
                Dim cellAddress As String = ctlHash.Substring(ctlHash.IndexOf(".") + 1)
                Dim ActiveViewMode = CType(String2Enum(GetType(ViewModeE), sheetname), ViewModeE)
                ' The active control is replaced only when it is hidden and an alternative on the
                ' same sheet is visible; otherwise nothing changes.
                Dim ActiveCtl = (From c As PMControl In ViewControlList(ActiveViewMode, False) Where c.CellAddress = cellAddress AndAlso Not c.Visible).Select(Function(c) c).FirstOrDefault
                Dim InactiveCtl = (From c As PMControl In PMInactiveControls(ctlHash) Where c.Visible AndAlso c.Parent.Name.ToLower = sheetname).Select(Function(c) c).FirstOrDefault

                If (ActiveCtl IsNot Nothing) AndAlso (InactiveCtl IsNot Nothing) Then
                    WriteLog(String.Format("    Switch controls {0}({1}) - {2}({3})",
                                           ActiveCtl.ControlName, ActiveCtl.ColumnName, InactiveCtl.ControlName, InactiveCtl.ColumnName), True)

                    PMcontrols(ctlHash) = InactiveCtl
                    PMInactiveControls(ctlHash).Remove(InactiveCtl)
                    PMInactiveControls(ctlHash).Add(ActiveCtl)

                    ActiveCtl.IsActive = False
                    InactiveCtl.IsActive = True
                    InactiveCtl.AddValues(InactiveCtl.Codes.ToList, InactiveCtl.Values.ToList)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns whether the active sheet was protected; pass that result to ProtectContents so a
    ''' sheet that was open stays open.
    ''' </summary>
    Private Function UnProtectContents() As Boolean
        Dim locked As Boolean = activeSheet.ProtectContents
        If locked Then
            activeSheet.ProtectContents = False
        End If
        Return locked
    End Function

    Private Sub ProtectContents(locked As Boolean)
        If locked Then
            activeSheet.ProtectContents = True
        End If
    End Sub

    ''' <summary>
    ''' The edited cell's values serve as both codes and values, and addCode False replaces the
    ''' control's whole list.
    ''' </summary>
    Private Sub ww_MyEndEdit(sender As MyWorkbookView, e As MyWorkbookView.myEventParams) Handles ww.MyEndEdit
        Try
            AddUserValues(GetPMControl(e.range), e.values, e.values, False)
        Catch ex As Exception
            HandleGeneralError(ex)
        End Try
    End Sub

    Public Sub ResetControls(hasBeenSetOnce As Boolean)
        Try
            ' Writes to every cell of the Controls sheet column whose letters
            ' GetSpreadsheetLetters gives for 14. CInt(True) is -1 in Visual Basic, so Math.Abs
            ' turns True into 1 and False into 0.
            Dim col As String = GetSpreadsheetLetters(14)
            MyWorkbookView.SetRangeValue("ResetControls", cfgWBook.Worksheets("Controls").Range(String.Format("{0}:{0}", col)), Math.Abs(CInt(hasBeenSetOnce)))
        Catch ex As Exception
            HandleGeneralError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Puts every control of the view, inactive ones included, back to its default code and value,
    ''' clears Number and OldCode, resets the project workbook names and the reset column, then
    ''' refreshes with overwrite so overwrite values apply on top of the defaults.
    ''' </summary>
    Public Sub SetDefaultValues(mode As ViewModeE)
        Dim wsht As SpreadsheetGear.IWorksheet = _sheets(mode)
        Dim oldProtection As Boolean = MyWorkbookView.UnProtectContents(wsht)
        Try
            For Each ctl In ViewControlList(mode, True)
                ctl.AddValue(ctl.DefaultCode, ctl.DefaultValue)
                ctl.Number = ""
                ctl.OldCode = Nothing
            Next
            SetDefaultProjectExcelNames(cfgWBook)
            ResetControls(False)
            RefreshControls(mode, False, True)
        Catch ex As Exception
            HandleGeneralError(ex)
        Finally
            MyWorkbookView.ProtectContents(wsht, oldProtection)
        End Try
    End Sub

    ''' <summary>
    ''' Only project controls change editability; filter controls keep theirs, and only the projects
    ''' sheet is unprotected for the change.
    ''' </summary>
    Public Sub EnableProjectView(enabled As Boolean)
        Dim wsht As SpreadsheetGear.IWorksheet = _sheets(0)
        Dim oldProtection As Boolean = MyWorkbookView.UnProtectContents(wsht)
        Try
            ww.EnabledEditMode = enabled
            For Each ctl In PMcontrols.Values
                If ctl.IsProjectControl Then
                    ctl.SetEditableAndColors(enabled)
                End If
            Next
        Catch ex As Exception
            HandleGeneralError(ex)
        Finally
            MyWorkbookView.ProtectContents(wsht, oldProtection)
        End Try
    End Sub

    Friend Function OnDragableObject(SelectedRange As IRange) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Accepts only a grid column drag or a tree node; the drop position is horizontal middle and
    ''' the decision uses the shared drag state. Any exception is reported without a dialog and
    ''' refuses the drop.
    ''' </summary>
    Friend Function OnDropableDestination(data As IDataObject, selection As IRange, ByRef PositionToDrop As MyWorkbookView.DropPosition) As Boolean
        Try
            If data.GetDataPresent("ColumnDragDataGrid.ColumnDragDataGrid") OrElse data.GetDataPresent("System.Windows.Forms.TreeNode") Then
                PositionToDrop = MyWorkbookView.DropPosition.HorizontalMiddle
                Return CanPMControlReceiveValue(DraggingObject.DraggingFromWhichForm, DraggingObject.ChildListNumber, DraggingObject.ChildListParentID, data, selection)
            End If
            Return False
        Catch ex As Exception
            HandleGeneralError(ex, False)
            Return False
        End Try
    End Function

    Friend Function GetDragObject() As DataObject
        Try
            Dim dragObject As New DataObject
            ' The view itself travels as data under the custom "DragListItem" format.
            Dim fmt As DataFormats.Format = DataFormats.GetFormat("DragListItem")
            dragObject.SetData(fmt.Name, ww)
            Return dragObject
        Catch ex As Exception
            HandleGeneralError(ex)
            Return Nothing
        End Try
    End Function

    Private Sub wbView_MyDragDrop(sender As MyWorkbookView, data As IDataObject, range As IRange, ByRef completed As Boolean) Handles ww.MyDragDrop
        Try
            ' The view reads completed back through the ByRef argument; it stays unchanged when
            ' DragDrop throws.
            completed = DragDrop(sender, data, range)
        Catch ex As Exception
            HandleGeneralError(ex)
        End Try
    End Sub

    Private Function DragDrop(sender As MyWorkbookView, data As IDataObject, range As IRange) As Boolean
        If data.GetDataPresent("ColumnDragDataGrid.ColumnDragDataGrid") Then
            ' Grid drops carry no data of their own: the item comes from the shared DraggingObject
            ' fields, and parent ID 0 is passed, so a tree-view control stores such an item as
            ' "<id>;0".
            AddPMControlValue(range, DraggingObject.ChildListItemID, DraggingObject.ChildListNumber, 0, DraggingObject.DraggingSource)
        ElseIf data.GetDataPresent("System.Windows.Forms.TreeNode") Then
            Dim node As TreeNode = CType(data.GetData("System.Windows.Forms.TreeNode"), TreeNode)
            ' Tree node drops use the node's Tag as code and its Text as display value.
            AddPMControlValue(range, node.Tag.ToString, node.Text)
        End If
        ' True even when the data format matched neither branch.
        Return True
    End Function

    ''' <summary>
    ''' AddUserValues is the core of everything concerning values.
    ''' Whenever a value is selected for a control in the UI, this method is called with a range and a value.
    ''' It is also called whenever a cell is changed with a list.
    ''' </summary>
    ''' <param name="ctl">PMControl which value has changed</param>
    ''' <param name="values">Value List</param>
    ''' <param name="codes">Code list</param>
    ''' <param name="addCode">If TRUE, the passed values are added to lst (lst.Add), if FALSE, lst is filled with the list (lst.AddString</param>
    Public Sub AddUserValues(ctl As PMControl, codes As List(Of Object), values As List(Of Object), addCode As Boolean)
        If ctl IsNot Nothing Then
            If addCode Then
                ctl.AddValue(codes(0), values(0), addCode)
            Else
                ctl.AddValues(codes, values)
            End If

            ' A changed NT account login updates the virtual controls that show properties of that
            ' account.
            If ctl.TableName = ListTableEnum.ntaccount.ToString Then
                UpdateVirtualNTAccountControls(ctl, False, False)
            End If

            ' The refresh runs after the value is set so overwrite values and active alternatives
            ' react to it, and the event is raised last, when the sheet is already up to date.
            ctl.SetHasBeenSetOnce()

            RefreshControls(_viewMode, False, True)

            RaiseEvent PMControlValueChanged(ctl)
        End If
    End Sub

#End Region 'Methods

#Region "functions"

    ''' <summary>
    ''' Return the control linked to the hidden field PMProject
    ''' </summary>
    Public Function GetBuiltInIDControl() As PMControl
        Return _builtInIDControl
    End Function

    ''' <summary>
    ''' Return the control linked to the hidden field PMProject
    ''' </summary>
    Public Function GetBuiltInFILTERGROUPControl() As PMControl
        ' Unlike the ID and user group controls, this one is searched on every call.
        Return (From ctlID As PMControl In PMDesc.PMcontrols.Values Where ctlID.ControlName = BUILT_IN_FILTERGROUP Select ctlID).FirstOrDefault
    End Function

    ''' <summary>
    ''' Return the control linked to the hidden field User_GROUP
    ''' </summary>
    Public Function GetBuiltInUSERGROUPControl() As PMControl
        Return _builtInUSERGROUPControl
    End Function

    ''' <summary>
    ''' Returns the PMControl linked to the field "columnName" (not alias) in the view defined by the "viewMode"
    ''' </summary>
    Public Function GetPMControldByColumnName(colName As String, viewMode As ViewModeE) As PMControl

        'Is the colName passed?
        If String.IsNullOrEmpty(colName) Then Return Nothing

        ' Only active controls are searched; the parent sheet name is compared case-insensitively
        ' with the view's name, and the first match wins.
        Return (From c As PMControl In PMcontrols.Values
                            Where
                                c.ColumnName = colName AndAlso LCase(c.Parent.Name) = LCase(viewMode.ToString)).FirstOrDefault
    End Function

    ''' <summary>
    ''' Returns the PMControl linked to the field "columnName" (not alias) in the view defined by the "viewMode"
    ''' </summary>
    Public Function GetPMControldByName(name As String) As PMControl

        'Try to find the pmctrl in the view
        If String.IsNullOrEmpty(name) Then Return Nothing

        ' Active controls are searched first, then the inactive lists in dictionary order; the
        ' first name match is returned.
        Dim PMctl As PMControl = (From c As PMControl In PMcontrols.Values
                            Where
                                c.ControlName = name
                                ).FirstOrDefault
        If PMctl Is Nothing Then
            For Each ctlsList In PMInactiveControls.Values
                PMctl = (From c As PMControl In ctlsList
                            Where
                                c.ControlName = name
                                ).FirstOrDefault
                If (PMctl IsNot Nothing) Then
                    Exit For
                End If
            Next
        End If

        Return PMctl
    End Function

    ''' <summary>
    ''' Find the PMControl which mapped with the cell range
    ''' </summary>
    Public Function GetPMControl(rng As SpreadsheetGear.IRange) As PMControl
        If rng Is Nothing Then Return Nothing

        GetPMControl = Nothing
        ' Using EntireMergeArea lets any cell of a merged control area find the control;
        ' TryGetValue leaves Nothing on a miss.
        PMcontrols.TryGetValue(rng.Worksheet.Name.ToLower & "." & rng.EntireMergeArea.Address, GetPMControl)
    End Function

    ''' <summary>
    ''' Gets a PMColumn from a column name
    ''' </summary>
    ''' <param name="colName">col name (without table name)</param>
    ''' <returns>a PMColumn if found and an empty PMColumn if not.
    ''' <para>NO EXCEPTION EVER IS THROWN IF THE SERIES NAME IS NOT FOUND!</para></returns>
    Public Function GetPMColumn(colName As String) As PMColumn
        ' A miss returns a new empty PMColumn, never Nothing; callers test ColumnName for
        ' emptiness instead.
        GetPMColumn = New PMColumn
        If String.IsNullOrEmpty(colName) Then Return GetPMColumn

        ' Only main-table columns are found; the column name is lower-cased to match the
        ' dictionary keys.
        PMcolumns.TryGetValue(MainTableName + "." + colName.ToLower, GetPMColumn)
    End Function

    ''' <summary>
    ''' Returns the name of a column name from its alias
    ''' </summary>
    Public Function GetPMColumnNameByAlias(colAlias As String) As PMColumn
        Dim cleanColAlias As String = SanitizeColumnName(colAlias)
        Return (From c As PMColumn In PMcolumns.Values Where c.SerieValueColumnAlias = cleanColAlias).FirstOrDefault
    End Function

    ''' <summary>
    ''' Sanitizes the ColumnName or ColumnAlias as is is done in worksheet Tables.
    ''' This SHOULD be done in PMColumn itself and, sooner or later, moved to code there.
    ''' This function exists because the other modules are completely messed up, and untill
    ''' they're redone, it HAS to be done this way.
    ''' </summary>
    Public Shared Function SanitizeColumnName(name As String) As String
        ' Example: "[Order Date] DESC" loses its brackets, then "DESC", is trimmed to "Order Date"
        ' and becomes "order_date". Removing "DESC" is case-sensitive and also cuts it out of the
        ' middle of a word.
        Return If(name, "").Replace("[", "").Replace("]", "").Replace("DESC", "").Trim.Replace(" ", "_").Replace("-", "_").ToLower
    End Function

    ''' <summary>
    ''' Clears the formula columns left of the data start from row index 4 down to the used range
    ''' end, then fills row index 3 down over rowCount rows. Example: rowCount 3 copies row 3's
    ''' formulas into rows 4 and 5.
    ''' </summary>
    Private Sub CopyBalanceFormulaRow(wsht As IWorksheet, rowCount As Integer)
        If wsht.UsedRange.RowCount > 4 Then
            wsht.Range(4, 0, wsht.UsedRange.RowCount - 1, _balanceDataStartColIdx - 1).Clear()
        End If
        If rowCount > 1 Then
            wsht.Range(3, 0, 3 + rowCount - 1, _balanceDataStartColIdx - 1).FillDown()
        End If
    End Sub

    Public Sub PasteProjectBalanceData(dt As DataView, ByRef balanceData As Object(,))
        Dim wsht As SpreadsheetGear.IWorksheet = cfgWBook.Worksheets("Balance_Data")
        Dim oldProtection As Boolean = MyWorkbookView.UnProtectContents(wsht)
        Try
            CopyBalanceFormulaRow(wsht, dt.Count)
            ' Data starts at row index 3 and the data start column, rows are not inserted and no
            ' formula row is copied (-1); balanceData is built from dt when the caller passes
            ' Nothing and returned for reuse.
            PasteReportData(wsht, dt, PMBalanceDataCols, 3, _balanceDataStartColIdx, False, balanceData, -1)
        Finally
            MyWorkbookView.ProtectContents(wsht, oldProtection)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the view's rows as a block into sh at startRowIdx and startColIdx, with each key of
    ''' cols naming a field and its sheet column. projectData is built from dt only when Nothing is
    ''' passed, and the filled array goes back to the caller.
    ''' </summary>
    Public Sub PasteReportData(sh As SpreadsheetGear.IWorksheet, dt As DataView, cols As Dictionary(Of String, Integer), startRowIdx As Integer, startColIdx As Integer, insertData As Boolean, _
                               ByRef projectData As Object(,), defRowIdx As Integer)
        Dim dtrows As Integer = dt.Count
        Dim datacols As Integer

        If cols.Count = 0 Then Exit Sub

        ' Width runs to the highest mapped column. Example: cols {a:5, b:7} with start 5 gives 3
        ' columns, and column 6 stays empty.
        datacols = cols.Values.Max - startColIdx + 1

        'delete cell area startRowIdx +1 - sh.UserRange.RowCount - 1
        If Not insertData Then sh.Range(startRowIdx, startColIdx, sh.UsedRange.RowCount - 1, sh.UsedRange.ColumnCount - 1).Clear()
        If (dtrows < 1) Then Exit Sub

        If projectData Is Nothing Then
            ReDim projectData(dtrows - 1, datacols - 1)

            Dim rowIdx As Integer = 0
            For Each row As DataRowView In dt
                'fill up the data
                For Each kvp As KeyValuePair(Of String, Integer) In cols
                    ' Formula columns and percentofprojects are left empty here and filled after
                    ' the paste when a formula row is given.
                    If kvp.Key Like "formula*" OrElse kvp.Key = "percentofprojects" Then
                        projectData(rowIdx, kvp.Value - startColIdx) = Nothing
                    ElseIf kvp.Key Like "aggfunction=*" OrElse kvp.Key Like "groupby=*" Then
                        ' Keys such as "groupby=region" read the field named "groupbyregion": the
                        ' two parts are joined without the equals sign.
                        Dim sKeys() As String = kvp.Key.Split("="c)
                        projectData(rowIdx, kvp.Value - startColIdx) = row(sKeys(0) & sKeys(1))
                    Else
                        projectData(rowIdx, kvp.Value - startColIdx) = row(kvp.Key)
                    End If
                Next

                rowIdx += 1
            Next
        End If

        If insertData AndAlso dtrows > 1 Then
            ' Inserts dtrows - 1 rows below the first one, so the first row is reused and the
            ' content below moves down. Example: 4 rows insert 3.
            sh.Range(startRowIdx + 1, startColIdx, startRowIdx + dtrows - 1, startColIdx + datacols - 1).EntireRow.Insert()
        End If
        ' The whole block is written in one assignment.
        sh.Range(startRowIdx, startColIdx, startRowIdx + dtrows - 1, startColIdx + datacols - 1).Value = projectData

        'if defRowIdx is idx of the default row : the formula in the row defRowIdx will be copied for each row( until the number of project rows)
        If defRowIdx >= 0 Then
            For Each kvp As KeyValuePair(Of String, Integer) In cols
                If kvp.Key Like "formula*" Then
                    ' The formulas of the template row defRowIdx go into the first data row, and
                    ' FillDown copies them to the rest.
                    sh.Range(defRowIdx, kvp.Value).Copy(sh.Range(startRowIdx, kvp.Value, startRowIdx, kvp.Value), PasteType.Formulas, PasteOperation.None, False, False)
                    If dtrows > 1 Then sh.Range(startRowIdx, kvp.Value, startRowIdx + dtrows - 1, kvp.Value).FillDown()
                ElseIf kvp.Key = "percentofprojects" Then
                    Dim fld As String = "numberofprojects"
                    Dim col As Integer = If(cols.ContainsKey(fld), cols(fld), -1)
                    If col > -1 Then
                        Dim spcol As String = GetSpreadsheetLetters(cols("numberofprojects"))
                        With sh.Range(startRowIdx, kvp.Value, startRowIdx + dtrows - 1, kvp.Value)
                            ' Builds each row's share of the project count. Example:
                            ' numberofprojects in the column with letters X, the block starts at
                            ' row index 10 with 4 rows, so .Row is 10 and .RowCount 4 and the
                            ' formula is "=X11/SUM(X$11:X$14)"; FillDown moves the first reference
                            ' row by row while the absolute rows stay. Nothing is written when
                            ' cols has no numberofprojects.
                            .Item(0, 0).Formula = String.Format("={0}{1}/SUM({0}${1}:{0}${2})", spcol, .Row + 1, .Row + .RowCount)
                            If dtrows > 1 Then .FillDown()
                        End With
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes one data row down a single column: each value in cols is a sheet row index, and the
    ''' field goes to that row minus startRowIdx. Example: rows 5 and 8 with start 5 give a 4-row
    ''' array with entries at 0 and 3. The Exit Sub inside the Try still restores protection through
    ''' the Finally.
    ''' </summary>
    Public Sub PasteProjectDataVertically(sh As SpreadsheetGear.IWorksheet, dr As DataRowView, cols As Dictionary(Of String, Integer), startRowIdx As Integer, startColIdx As Integer)
        Dim oldProtection As Boolean = MyWorkbookView.UnProtectContents(sh)
        Dim datacols As Integer
        Try
            If cols.Count = 0 Then Exit Sub

            Dim rowCount As Integer = (From kvp As KeyValuePair(Of String, Integer) In cols Select kvp.Value).Max - startRowIdx + 1

            datacols = 1

            'delete cell area startRowIdx +1 - sh.UserRange.RowCount - 1
            sh.Range(startRowIdx, startColIdx, sh.UsedRange.RowCount - 1, sh.UsedRange.ColumnCount - 1).Clear()

            Dim projectData(rowCount - 1, datacols - 1) As Object

            Dim colIdx As Integer = 0
            For Each kvp As KeyValuePair(Of String, Integer) In cols
                projectData(kvp.Value - startRowIdx, colIdx) = dr(kvp.Key)
            Next

            sh.Range(startRowIdx, startColIdx, startRowIdx + rowCount - 1, startColIdx + datacols - 1).Value = projectData
        Finally
            MyWorkbookView.ProtectContents(sh, oldProtection)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the list of _all_ the controls of a certain view. If controls are variable,
    ''' the List returned will contain only the active ones of the view, but they will
    ''' be the ones of the appropriate type, regardless the type they have now.
    ''' </summary>
    Public Function ViewControlList(view As ViewModeE, includeInactive As Boolean) As List(Of PMControl)
        ' After PostInitializePM, projects with inactive controls returns the cached list object
        ' itself, the same one each time, so callers must not change it.
        If view = ViewModeE.projects AndAlso includeInactive AndAlso PMProjectControls.ContainsKey(view) Then Return _PMProjectControls

        ' A control belongs to a view when its parent sheet name equals the view name, ignoring
        ' case.
        Dim l As List(Of PMControl) = (From c As PMControl In PMcontrols.Values
                                       Where (LCase(c.Parent.Name) = LCase(view.ToString) OrElse view = ViewModeE.all)
                                       Select c).ToList
        If includeInactive Then
            For Each li In PMInactiveControls.Values
                ' Inactive alternatives are appended after the active controls.
                l.AddRange((From c As PMControl In li
                            Where (LCase(c.Parent.Name) = LCase(view.ToString) OrElse view = ViewModeE.all)
                            Select c).ToList)
            Next
        End If
        Return l
    End Function

    Private _childPMTables As List(Of String)
    Private _childPMTablesDictionary As Dictionary(Of String, List(Of String))
    ''' <summary>
    ''' Creates a list with the names of the child tables
    ''' This list will be initialized once
    ''' </summary>
    ''' <returns></returns>
    Public Function ListChildPMTables() As List(Of String)
        ' Built once from PMcolumns: non-main tables that have a link column. Later changes to
        ' PMcolumns are not reflected.
        If _childPMTables Is Nothing Then
            _childPMTables = New List(Of String)
            Dim listTableColumns = (From c As PMColumn In PMcolumns.Values
                            Where c.TableName <> MainTableName AndAlso c.ColumnType = PMColumnType.type_tablelink).ToList
            For Each item In listTableColumns
                If Not _childPMTables.Contains(item.TableName) Then _childPMTables.Add(item.TableName)
            Next
        End If
        Return _childPMTables
    End Function
    ''' <summary>
    ''' Creates a Dictionary with the name of a child table as key and the name of the child table
    ''' to which it is assigned on as value
    ''' This list will be initialized once per a list table name
    ''' </summary>
    ''' <returns></returns>
    Public Function ListChildPMTables(listTableName As String) As List(Of String)
        If _childPMTablesDictionary Is Nothing Then _childPMTablesDictionary = New Dictionary(Of String, List(Of String))
        ' Cached per list table name: non-main tables with a link column whose related table is
        ' listTableName.
        If Not _childPMTablesDictionary.ContainsKey(listTableName) Then
            _childPMTablesDictionary.Add(listTableName, New List(Of String))
            'list all childs for table
            Dim listTableColumns = (From c As PMColumn In PMcolumns.Values
                            Where c.TableName <> MainTableName AndAlso c.RelatedTable = listTableName AndAlso c.ColumnType = PMColumnType.type_tablelink).ToList
            For Each item In listTableColumns
                If Not _childPMTablesDictionary(listTableName).Contains(item.TableName) Then _childPMTablesDictionary(listTableName).Add(item.TableName)
            Next
        End If
        Return _childPMTablesDictionary(listTableName)
    End Function

    ''' <summary>
    ''' Save a save in db 
    ''' </summary>
    ''' <param name="insertItem"><para> The Boolean idicating the save mode,</para>
    ''' <para>if TRUE: a new NewPMProject will be added to db, </para>
    ''' <para>if FALSE: a existing NewPMProject will be updated to db</para></param>
    Public Sub SaveProject(insertItem As Boolean, id As Integer, oldLastChgdate As DateTime, sourcePID As Integer)
        Dim uccMgr As UCC = _PMapp.UCC

        'Use 'using' to insure the disposing of conMgr
        Using conMgr = _PMapp.ConMgr
            conMgr.OpenConnection()

            Using cmd = conMgr.CreateCommand("")
                If insertItem Then
                    ' The trailing SELECT returns the new id, so ExecuteScalar below gets it.
                    cmd.CommandText = getInsertRequest(PMcontrols) + String.Format(";SELECT {0} as ID", conMgr.LastInsertIDFncName())
                    CommandAddParameter(cmd, IntCols.projectid, Guid.NewGuid, DbType.Guid)
                Else
                    cmd.CommandText = getUpdateRequest(PMcontrols)
                    CommandAddParameter(cmd, "id", id, DbType.Int32)
                    CommandAddParameter(cmd, "oldLastChgdate", oldLastChgdate, DbType.DateTime)
                End If
                ' The built-in user group and ID controls must exist in the template; they give
                ' whoown and number.
                CommandAddParameter(cmd, "whoown", GetBuiltInUSERGROUPControl.ParameterValue, DbType.String)
                CommandAddParameter(cmd, "number", GetBuiltInIDControl.ParameterValue, DbType.String)
                CommandAddParameter(cmd, IntCols.lastchguser, _PMapp.GetChangeUserName, DbType.String)

                ' Same filter as getInsertRequest and getUpdateRequest, so each parameter named in
                ' the text gets a value.
                For Each PMctl In PMcontrols.Values
                    If PMctl.IsProjectControl Then
                        If PMctl.IsMultipleList Then Continue For
                        If PMctl.PMColumn.IsComputed Then Continue For
                        If Not String.IsNullOrEmpty(PMctl.ColumnName) AndAlso PMctl.Visible Then
                            CommandAddParameter(cmd, PMctl.ColumnName, PMctl.ParameterValue)
                        End If
                    End If
                Next

                ' The ID control's value goes to BeginProjectSaving together with the Excel_Editor
                ' properties; the return fields it gives back are applied to the controls before
                ' the command runs.
                uccMgr.BeginProjectSaving(GetBuiltInIDControl.Value.ToString(), GetUCCProperties)
                For Each returnFieldKeyValue In uccMgr.ProjectReturnFields
                    ' The first 12 characters of each key, the length of "returnfield_", are
                    ' dropped to get the column name.
                    Dim PMctl = GetPMControldByColumnName(returnFieldKeyValue.Key.Substring(12), ViewModeE.projects)
                    ' Link and multiple-link columns are not overwritten by return fields.
                    If PMctl IsNot Nothing AndAlso PMctl.ColumnType <> PMColumnType.type_tablelink AndAlso PMctl.ColumnType <> PMColumnType.type_multipletablelink Then
                        PMctl.AddValue(returnFieldKeyValue.Value, returnFieldKeyValue.Value)
                        CommandAddParameter(cmd, returnFieldKeyValue.Key.Substring(12), PMctl.ParameterValue)
                    End If
                Next

                Using tran As DbTransaction = conMgr.BeginTransaction()
                    cmd.Transaction = tran

                    If insertItem Then
                        ' On insert, id takes the new row's id so the list and UCC rows below
                        ' attach to it.
                        id = CInt(cmd.ExecuteScalar())
                    Else
                        Dim cnt As Integer = cmd.ExecuteNonQuery()

                        ' Zero rows means the row was changed or deactivated since it was read;
                        ' throwing inside the Using disposes the uncommitted transaction, so the
                        ' work is not committed.
                        If cnt <> 1 Then
                            Throw New ProjectChangedException
                        End If
                    End If

                    'Save ucc table and their values
                    uccMgr.InsertUCCProject(conMgr, id)

                    ' SaveLists reuses cmd and clears its parameters, so it must come after the
                    ' main statement has run.
                    SaveLists(conMgr, cmd, tran, id)

                    If _PMapp.UCCEnabled Then
                        'copy excel files in cas of save as from an existing project
                        If insertItem AndAlso sourcePID > -1 Then _PMapp.CopyUCCWorkbooks(sourcePID, id)
                        'try to save the project permissions on BU level
                        For Each bu_branch In PMDesc.CurrentProject.BUBranches.Values
                            ' Permissions are written when changed, or on a save-as for branches
                            ' not open to every user, so the copy gets its own rows.
                            If bu_branch.IsPermissionChanged OrElse (sourcePID > -1 AndAlso Not bu_branch.AllUsersAccess) Then
                                bu_branch.SaveListPermissions(conMgr, id, tran)
                            End If
                        Next bu_branch
                    End If

                    tran.Commit()
                End Using

                'get the new id and fill all field for current project
                Dim dtProject As DataTable = conMgr.GetDataTable2(String.Format("select id,number,creationdate{0},lastchgdate,projectid,projectver,isactive,lastqdvpath from projects where id = {1}", If(_PMapp.ProjectCreationDateEnabled, ",project_creationdate", ""), id))

                'load the new project
                CurrentProject = LoadProject(dtProject.Rows(0))
                'update names of workbooks
                UpdateProjectWorkbookNames(dtProject.Rows(0))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Deletes a project in one transaction: the dependent rows of every version by projectid, then
    ''' the active row by id, which must affect exactly one row, then the remaining version rows
    ''' with the same projectid. A count other than 1 throws ProjectChangedException before Commit.
    ''' </summary>
    Public Sub DeleteProject(proj As PMProject)
        Using conMgr As LorsaTro.Data.ConnectionManager = MasterConMgr
            conMgr.OpenConnection()
            Using tran As DbTransaction = conMgr.BeginTransaction
                Using cmd As DbCommand = MasterConMgr.CreateCommand(PMDesc.PMDeleteRequests("projects"), tran)
                    CommandAddParameter(cmd, "projectid", proj.projectid, DbType.Guid)
                    cmd.ExecuteNonQuery()
                End Using
                Using cmd As DbCommand = conMgr.CreateCommand("DELETE FROM projects WHERE id = ?id AND isactive = 1", tran)
                    CommandAddParameter(cmd, "id", proj.id, DbType.Int32)
                    CommandAddParameter(cmd, "oldLastChgdate", proj.lastchgdate, DbType.DateTime)
                    Dim cnt As Integer = cmd.ExecuteNonQuery()

                    If cnt <> 1 Then
                        Throw New ProjectChangedException
                    End If
                End Using
                Using cmd As DbCommand = conMgr.CreateCommand("DELETE FROM projects WHERE projectid = ?projectid", tran)
                    CommandAddParameter(cmd, "projectid", proj.projectid, DbType.Guid)
                    cmd.ExecuteNonQuery()
                End Using

                tran.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Display the project which the id was passed in parameter
    ''' </summary>
    ''' <param name="id">Id of the selected project to display</param>
    Public Sub DisplayProject(id As Integer)
        'display the project and relations of the project

        Dim wsht As SpreadsheetGear.IWorksheet = _sheets(ViewModeE.projects)
        Dim wshtCtrl As SpreadsheetGear.IWorksheet = cfgWBook.Worksheets("Controls")

        Dim oldProtectionWsht As Boolean = MyWorkbookView.UnProtectContents(wsht)
        Dim oldProtectionCtrlWsht As Boolean = MyWorkbookView.UnProtectContents(wshtCtrl)

        ww.ActiveWorkbookSet.Calculation = Calculation.Manual
        ww.BeginUpdate()

        ' Reset before loading so a failure leaves CurrentProject unloaded and the refresh in
        ' Finally is skipped.
        CurrentProject = New PMProject
        Try
            If (id > -1) Then
                Using conMgr = MasterConMgr
                    conMgr.OpenConnection()

                    ' String.Format puts the integer id into the {0} placeholder of the display
                    ' request.
                    Using cmd As DbCommand = conMgr.CreateCommand(String.Format(PMViewRequests(ViewModeE.projects), id))
                        Using dataAdapter As DbDataAdapter = PMGlobal.MasterConMgr.CreateDataAdapter
                            Dim dt As New DataTable
                            dataAdapter.SelectCommand = cmd

                            dataAdapter.Fill(dt)

                            If dt.Rows.Count > 0 Then
                                Dim dr As System.Data.DataRow = dt.Rows(0)

                                Dim sVal As String
                                Dim PMctl As PMControl = Nothing

                                For Each dc As DataColumn In dt.Columns
                                    sVal = dc.ColumnName
                                    PMctl = Nothing
                                    ' Only columns aliased "fieldid" plus a project control ID map
                                    ' to controls; the fixed columns are read separately below.
                                    If PMProjectControls(ViewModeE.projects).TryGetValue(sVal, PMctl) Then
                                        Select Case PMctl.TableName
                                            Case MainTableName
                                                ' A main-table field uses the same value as code and
                                                ' display text.
                                                PMctl.AddValue(dr(sVal), dr(sVal))
                                            Case ListTableEnum.ntaccount.ToString
                                                Dim oVal = dr(sVal)
                                                Dim lgn As String = If(IsDBNull(oVal), Nothing, CStr(oVal))
                                                ' The stored login is the code; the display text
                                                ' comes from the directory, or the login itself when
                                                ' the lookup gives Nothing.
                                                PMctl.AddValue(lgn, If(GetNTUserProperty(lgn, PMctl.FieldsDisplay), lgn))
                                                UpdateVirtualNTAccountControls(PMctl, True, False)
                                            Case Else
                                                ' For a linked table the code is the raw key column
                                                ' named after the control's column, the display text
                                                ' the joined expression, and Number comes from the
                                                ' "<alias>_number" column.
                                                PMctl.AddValue(dr(PMctl.ColumnName), dr(sVal))
                                                PMctl.Number = dr(PMctl.TableAlias & "_number").ToString
                                        End Select
                                        ' OldCode records the loaded code so later code can tell
                                        ' which controls changed.
                                        PMctl.OldCode = PMctl.Code
                                    End If
                                Next

                                Dim ctlId = PMDesc.GetBuiltInIDControl
                                Dim ctlUsergroup = PMDesc.GetBuiltInUSERGROUPControl
                                If ctlId IsNot Nothing Then
                                    ctlId.AddValue(dr("number"), dr("number"))
                                    ctlId.OldCode = ctlId.Code
                                End If
                                If ctlUsergroup IsNot Nothing Then
                                    ' The user group control's code is the whoown id and its
                                    ' display text the owner label.
                                    ctlUsergroup.AddValue(dt.Rows(0)("whoown"), dr("LTlabel"))
                                    ctlUsergroup.OldCode = ctlUsergroup.Code
                                End If

                                ' Liste des projets
                                LoadLists(cmd, id)

                                'load the project
                                CurrentProject = LoadProject(dr)
                                'update names of workbooks
                                UpdateProjectWorkbookNames(dr)
                            Else
                                ' A missing project shows the defaults before throwing, and the
                                ' Finally still restores the view.
                                SetDefaultValues(ViewModeE.projects)

                                Throw New ProjectNotExistsException
                            End If
                        End Using
                    End Using
                End Using
            Else
                SetDefaultValues(ViewModeE.projects)

            End If
        Finally
            ww.EndUpdate()

            ww.ActiveWorkbookSet.Calculation = Calculation.Automatic
            ' overWriteValue False keeps the loaded values from being replaced by overwrite
            ' values.
            If CurrentProject.IsLoaded = True Then RefreshControls(ViewModeE.projects, False, False)

            MyWorkbookView.ProtectContents(wsht, oldProtectionWsht)
            MyWorkbookView.ProtectContents(wshtCtrl, oldProtectionCtrlWsht)
        End Try
    End Sub

    ''' <summary>
    ''' Save a listitem in db 
    ''' </summary>
    ''' <param name="insertItem"><para> The Boolean idicating the save mode,</para>
    ''' <para>if TRUE: a new PMListITem will be added to db, </para>
    ''' <para>if FALSE: an existing PMListItem will be updated to db</para></param>
    Public Sub SaveListItem(tableName As String, insertItem As Boolean, id As Integer, dtChanges As DataTable, itemLastChgDate As DateTime)

        'Use 'using' to insure the disposing of conMgr
        Using conMgr = MasterConMgr
            conMgr.OpenConnection()

            Using cmd = conMgr.CreateCommand("")
                If insertItem Then
                    cmd.CommandText = getInsertRequest(tableName, PMcolumns) + String.Format(";SELECT {0} as ID", conMgr.LastInsertIDFncName())
                Else
                    cmd.CommandText = getUpdateRequest(tableName, PMcolumns, False)
                    CommandAddParameter(cmd, "id", id)
                    CommandAddParameter(cmd, "oldLastChgdate", itemLastChgDate)
                End If
                CommandAddParameter(cmd, "whoown", dtChanges.Rows(0)("whoown"))
                CommandAddParameter(cmd, "number", dtChanges.Rows(0)("Lnumber"))
                CommandAddParameter(cmd, IntCols.lastchguser, _PMapp.GetChangeUserName)

                For Each PMclm In PMcolumns.Values
                    If (PMclm.TableName <> tableName) OrElse String.IsNullOrEmpty(PMclm.ColumnName) Then Continue For

                    Dim vl = dtChanges.Rows(0)(PMclm.ColumnAlias)
                    CommandAddParameter(cmd, PMclm.ColumnName, If(IsDBNull(vl), PMclm.DefaultValue, vl))
                Next

                Dim number As String = CStr(dtChanges.Rows(0)("Lnumber"))
                'if use auto-numbering is for current list table active 
                If String.IsNullOrEmpty(number) AndAlso PMtables(tableName).UseAutoNumbering Then
                    cmd.Parameters("@number").Value = Date.UtcNow.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)
                End If

                Using tran As DbTransaction = conMgr.BeginTransaction()
                    cmd.Transaction = tran

                    If insertItem Then
                        id = CInt(cmd.ExecuteScalar())
                        'update number with id when is empty and use auto-numbering is active for current list table
                        If String.IsNullOrEmpty(number) AndAlso PMtables(tableName).UseAutoNumbering Then
                            Using updateCMD As DbCommand = conMgr.CreateCommand("UPDATE " & tableName & " SET number = id WHERE id = " & id.ToString, tran)
                                updateCMD.ExecuteNonQuery()
                            End Using
                        End If
                    Else
                        Dim cnt As Integer = cmd.ExecuteNonQuery()

                        If cnt <> 1 Then
                            ' Zero rows updated means the item changed since it was read, which is
                            ' reported with the same exception as for projects.
                            Throw New ProjectChangedException
                        End If
                    End If

                    tran.Commit()
                End Using
            End Using

            ' Read after commit, on the open connection, with the table's request without the tree
            ' join plus a WHERE on the id.
            Using cmd As DbCommand = conMgr.CreateCommand(PMDesc.PMtables(tableName).DisplayRequestWithoutTree + " WHERE p.id = " + id.ToString)
                Using dtr As DbDataReader = cmd.ExecuteReader
                    If dtr.Read Then
                        dtChanges.Rows(0)("id") = dtr.GetInt32(dtr.GetOrdinal("id"))
                        dtChanges.Rows(0)("Lnumber") = dtr.GetString(dtr.GetOrdinal("Lnumber"))
                        dtChanges.Rows(0)("FieldsDisplayed") = dtr.GetString(dtr.GetOrdinal("FieldsDisplayed"))
                        dtChanges.Rows(0)(IntCols.creationdate) = dtr.GetDateTime(dtr.GetOrdinal(IntCols.creationdate))
                        dtChanges.Rows(0)(IntCols.lastchgdate) = dtr.GetDateTime(dtr.GetOrdinal(IntCols.lastchgdate))
                        dtChanges.Rows(0)(IntCols.lastchguser) = dtr.GetString(dtr.GetOrdinal(IntCols.lastchguser))
                        ' AcceptChanges marks the refreshed row as unchanged so it is not seen as
                        ' a pending edit.
                        dtChanges.AcceptChanges()
                    End If
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reloads every multiple-list control of all sheets from list_relations, joined with its list
    ''' table and sorted by the display expression (ORDER BY 2). Tree-view codes are "id;parentid",
    ''' other codes the integer id. Errors are reported and swallowed, leaving later controls
    ''' unloaded.
    ''' </summary>
    Private Sub LoadLists(cmd As DbCommand, id As Integer)

        'load the selected IDs from the database for this project
        Try
            cmd.Parameters.Clear()
            CommandAddParameter(cmd, "source", "")
            CommandAddParameter(cmd, "pid", id)
            Dim dic As New Dictionary(Of Object, Object)
            For Each ctl In PMDesc.PMcontrols.Values
                If ctl.IsMultipleList Then
                    ' Emptied first so a control without rows shows nothing from the previous
                    ' project.
                    ctl.AddValue(Nothing, Nothing)
                    dic.Clear()

                    cmd.CommandText = String.Format("SELECT l.id, {0} as FieldsDisplayed, lr.parentid FROM list_relations lr JOIN {1} l ON lr.source = ?source AND lr.pid = ?pid AND lr.lid = l.id ORDER BY 2",
                                                    PrepareFieldName(ctl.FieldsDisplay, ctl.TableName, "l"), ctl.TableName)
                    CommandAddParameter(cmd, "source", ctl.ColumnID)

                    Using dtr = cmd.ExecuteReader
                        While dtr.Read
                            If ctl.Type = PMControlType.TREEVIEW Then
                                ' A repeated id and parent pair would make Add throw, which stops
                                ' loading at the Catch.
                                dic.Add(dtr.GetInt32(0).ToString + ";" + dtr.GetInt32(2).ToString, dtr.GetString(1))
                            Else
                                dic.Add(dtr.GetInt32(0), dtr.GetString(1))
                            End If
                        End While
                    End Using

                    ctl.AddValues(dic.Keys.ToList, dic.Values.ToList)
                End If
            Next

        Catch ex As Exception
            HandleGeneralError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Rewrites every multiple-list project control for project id: old relation and value rows for
    ''' its source are deleted, one list_relations row is inserted per code, and one list_values row
    ''' keeps all codes and texts joined by " | ". Runs inside the caller's transaction on the
    ''' caller's command.
    ''' </summary>
    Private Sub SaveLists(conMgr As LorsaTro.Data.ConnectionManager, cmd As DbCommand, tran As DbTransaction, id As Integer)
        cmd.Parameters.Clear()
        CommandAddParameter(cmd, "pid", id)

        Dim codeList As String

        For Each ctl As PMControl In PMDesc.PMcontrols.Values
            If ctl.IsProjectControl Then
                If ctl.IsMultipleList Then
                    cmd.CommandText = "DELETE FROM list_relations WHERE source = ?source AND pid = ?pid; DELETE FROM list_values WHERE source = ?source AND pid = ?pid"
                    CommandAddParameter(cmd, "source", ctl.ColumnID)
                    cmd.ExecuteNonQuery()

                    codeList = ""
                    Dim valueList As String = ""
                    cmd.CommandText = "INSERT INTO list_relations (source, pid, lid, parentid) VALUES (?source, ?pid, ?lid, ?parentid)"
                    Dim treeID As Integer
                    Dim treeParentID As Integer
                    For i = 0 To ctl.Codes.Count - 1
                        If ctl.Type = PMControlType.TREEVIEW Then
                            ' Tree codes are split into item and parent id; ids below 1 are
                            ' skipped and also left out of the joined text.
                            TreeViewUtility.GetTreeIDandParentID(CStr(ctl.Codes(i)), treeID, treeParentID)
                            If treeID < 1 Then
                                Continue For
                            End If
                            CommandAddParameter(cmd, "lid", treeID)
                            CommandAddParameter(cmd, "parentid", treeParentID)
                            ' Each tree item is also registered as a BU of the project.
                            _PMapp.UCC.InsertUCCProjectBU(conMgr, id, treeID)
                        Else
                            CommandAddParameter(cmd, "lid", ctl.Codes(i))
                            CommandAddParameter(cmd, "parentid", 0)
                        End If
                        cmd.ExecuteNonQuery()

                        codeList += " | " + ctl.Codes(i).ToString
                        valueList += " | " + ctl.Values(i).ToString
                    Next
                    If _PMapp.UCCEnabled AndAlso ctl.Type = PMControlType.TREEVIEW Then
                        ' BU rows and BU access rows whose BU is no longer among the stored
                        ' relations are removed.
                        cmd.CommandText = "delete from eucc_projects_bu where pid = @pid and bu_id not in (select lid from list_relations " +
                        "where source = @source and pid = @pid); delete from eucc_projects_bu_access where pid = @pid and bu_id not in (select lid from list_relations " +
                        "where source = @source and pid = @pid);"
                        cmd.ExecuteNonQuery()
                    End If

                    If codeList.Length > 0 Then
                        ' Both texts start with " | ", so Substring(3) drops it. Example: codes 3
                        ' and 8 with texts A and B give "3 | 8" and "A | B". An empty list writes
                        ' no list_values row.
                        codeList = codeList.Substring(3)
                        valueList = valueList.Substring(3)
                        cmd.CommandText = "INSERT INTO list_values (pid, source, number, value) VALUES (?pid, ?source, ?codeList, ?valueList)"
                        CommandAddParameter(cmd, "codeList", codeList)
                        CommandAddParameter(cmd, "valueList", valueList)
                        cmd.ExecuteNonQuery()
                    End If
                End If
            End If
        Next
    End Sub

    Public Function GetLanguageNo() As Integer

        Dim lang As String = _PMapp.UserSettings.PMappLanguage

        ' The codes that the template language buttons store, in the order of the language columns.
        Dim ll = {"en", "fr", "sp", "du", "it", "ge", "po", "ch"}
        'Array.IndexOf returns -1, when not found, in this case we return 0 (english)
        Return Math.Max(Array.IndexOf(ll, lang), 0)
    End Function

    Public Sub UpdateProjectSelectQuery()
        ' The main SELECT depends on the user's Projects permission and display settings at build
        ' time, so it is rebuilt here after those change.
        PMtables(MainTableName).DisplayRequest = getSelectRequest(PMcolumns, MainTableName, True)
    End Sub

    ''' <summary>
    ''' Validate the template and returns a string containing validation failures. 
    ''' If no validation failures are found, it returns a string containing the version of the
    ''' PMProject and the validationresults. The first part of the result string is delimited with a pipe.
    ''' </summary>
    Public Function ValidateTemplate() As List(Of String)
        Dim r As SpreadsheetGear.IRange

        For Each ctl As PMControl In PMcontrols.Values
            ' Built-in controls and the whoown control are not checked.
            If Not ctl.IsBuiltInControl AndAlso ctl.ColumnName <> "whoown" Then
                ' Filter or virtual controls with neither table nor column fall into the empty
                ' branch and skip the table and column checks.
                If ctl.TableName = "" AndAlso ctl.ColumnName = "" AndAlso (ctl.IsFilterControl OrElse
                ctl.IsVirtual) Then
                Else
                    If Not PMDesc.PMtables.ContainsKey(ctl.TableName) Then
                        _PMapp.AddNotPassedValidation(New PMControlTableNameNotExistsException(ctl.ControlName, ctl.TableName))
                    End If

                    ' The column must exist as a projects column, except for a filter control
                    ' bound to a built-in column.
                    If Not PMDesc.PMcolumns.ContainsKey("projects." & ctl.ColumnName) AndAlso
                        (Not ctl.IsFilterControl OrElse Not PMApplication.IsBuiltInColumn(ctl.ColumnName)) Then
                        _PMapp.AddNotPassedValidation(New PMControlColumnNameNotExistsException(ctl.ControlName, ctl.ColumnName))
                    Else
                        'Verify that is only compound Tables for Multiple Link Column
                        If ctl.TableName <> MainTableName AndAlso ctl.TableName <> ListTableEnum.ntaccount.ToString Then
                            Dim PMclm = PMDesc.PMcolumns("projects." & ctl.ColumnName)

                            Select Case PMclm.ColumnType
                                Case PMColumnType.type_tablelink, PMColumnType.type_multipletablelink
                                Case Else
                                    _PMapp.AddNotPassedValidation(New PMControlInvalidSourceTableException(ctl.ControlName, ctl.TableName, ctl.ColumnName))
                            End Select
                        End If
                    End If

                    If ctl.IsProjectControl AndAlso ctl.ColumnType = PMColumnType.type_multipletablelink AndAlso Not ctl.IsMultipleList Then
                        _PMapp.AddNotPassedValidation(New PMControlInvalidTypeException(ctl.ControlName, ctl.Type, ctl.ColumnID, ctl.ColumnType))
                    End If

                    'verify filtercontrol
                    If ctl.IsFilterControl Then
                        If ctl.ColumnType = PMColumnType.type_multipletablelink AndAlso ctl.Type <> PMControlType.TEXTBOX Then
                            _PMapp.AddNotPassedValidation(New PMControlInvalidTypeException(ctl.ControlName, ctl.Type, ctl.ColumnID, ctl.ColumnType))
                        End If

                        Dim tblColName = ctl.TableName & "." & ctl.FilterField
                        If Not String.IsNullOrEmpty(ctl.FilterField) AndAlso
                            Not PMApplication.IsBuiltInColumn(ctl.FilterField) AndAlso Not PMDesc.PMcolumns.ContainsKey(tblColName) Then
                            _PMapp.AddNotPassedValidation(New PMControlColumnNameNotExistsException(ctl.ControlName, tblColName))
                        End If
                    End If

                    Select Case ctl.Type
                        Case PMControlType.MULTIPLELIST
                            If ctl.ColumnType <> PMColumnType.type_multipletablelink Then
                                _PMapp.AddNotPassedValidation(New PMControlInvalidTypeException(ctl.ControlName, ctl.Type, ctl.ColumnID, ctl.ColumnType))
                            End If

                        Case PMControlType.COMBOLIST
                            If ctl.ColumnType <> PMColumnType.type_varchar Then
                                _PMapp.AddNotPassedValidation(New PMControlInvalidTypeException(ctl.ControlName, ctl.Type, ctl.ColumnID, ctl.ColumnType))
                            End If
                            If ctl.DefaultCode IsNot Nothing Then
                                ' A default code must be a key of the control's own series when
                                ' the control has one.
                                If PMseries.ContainsKey(ctl.ControlName) AndAlso Not PMseries(ctl.ControlName).ContainsKey(CStr(ctl.DefaultCode)) Then
                                    _PMapp.AddNotPassedValidation(New PMInvalidDefaultValueException(ctl.DefaultCode, ctl.ControlName))
                                End If
                            End If


                        Case PMControlType.CHECKEDLISTBOX
                            If ctl.ColumnType <> PMColumnType.type_varchar AndAlso ctl.ColumnType <> PMColumnType.type_boolean Then
                                _PMapp.AddNotPassedValidation(New PMControlInvalidTypeException(ctl.ControlName, ctl.Type, ctl.ColumnID, ctl.ColumnType))
                            End If

                        Case PMControlType.TEXTBOX
                            If Not ctl.DefaultCode Is Nothing Then
                                Dim pmclm As PMColumn = ctl.PMColumn
                                If pmclm.ColumnId IsNot Nothing Then
                                    Dim iInt As Integer
                                    Dim dFloat As Double
                                    Try
                                        Select Case pmclm.ColumnType
                                            Case PMColumnType.type_integer
                                                ' The conversion only tests the default; a failure
                                                ' is logged without a dialog and recorded as an
                                                ' invalid default.
                                                iInt = CInt(ctl.DefaultCode)
                                            Case PMColumnType.type_float
                                                dFloat = CDbl(ctl.DefaultCode)
                                        End Select
                                    Catch ex As Exception
                                        HandleGeneralError(ex, False)
                                        _PMapp.AddNotPassedValidation(New PMInvalidDefaultValueException(ctl.DefaultCode, ctl.ControlName))
                                    End Try
                                End If
                            End If
                    End Select
                End If

                ' These two checks also cover controls skipped above, such as filter controls
                ' without table and column.
                If Not String.IsNullOrEmpty(ctl.LinkedToControl) AndAlso ctl.ParentControl Is Nothing Then
                    _PMapp.AddNotPassedValidation(New PMControlParentNotExistsException(ctl.ControlName, ctl.LinkedToControl))
                End If
                If ctl.HasList AndAlso Not PMseries.ContainsKey(ctl.ControlName) Then
                    _PMapp.AddNotPassedValidation(New PMControlSeriesNotExistsException(ctl.ControlName))
                End If
            End If
        Next

        ''Validate Highlighting column
        For Each hl As PMHighlighting In PMhighlighting
            If Not PMcolumns.ContainsKey("projects." & hl.ColumnName) Then
                _PMapp.AddNotPassedValidation(New PMColumnNotExistsException("highlighting", hl.ColumnName))
            End If
        Next

        ' add the necessary stuff for PgS
        For Each clm In PMcolumns.Values
            If Not String.IsNullOrEmpty(clm.RelatedTable) AndAlso Not PMtables.ContainsKey(clm.RelatedTable) Then
                _PMapp.AddNotPassedValidation(New PMTableNotExistsException(clm.ColumnId, clm.RelatedTable))
            End If
            If clm.ColumnType = PMColumnType.type_tablelink OrElse clm.ColumnType = PMColumnType.type_multipletablelink Then
                If String.IsNullOrEmpty(clm.RelatedTable) Then
                    _PMapp.AddNotPassedValidation(New PMColumnRelatedTableException(clm.ColumnId))
                End If
            End If
        Next

        ''Validate Labels for project worksheet
        r = cfgWBook.Worksheets("Projects").Range.Find("LBL_", Nothing, FindLookIn.Values, LookAt.Part, SearchOrder.ByRows, SearchDirection.Next, False)
        If r IsNot Nothing Then
            _PMapp.AddNotPassedValidation(New PMLabelNotExistsException(r.Text, r.Worksheet.Name))
        End If

        ''Validate Labels for filter worksheet
        r = cfgWBook.Worksheets("Filters").Range.Find("LBL_", Nothing, FindLookIn.Values, LookAt.Part, SearchOrder.ByRows, SearchDirection.Next, False)
        If r IsNot Nothing Then
            _PMapp.AddNotPassedValidation(New PMLabelNotExistsException(r.Text, r.Worksheet.Name))
        End If

        ' Every control type is checked for a leftover "<TYPE>_" text on the Projects and Filters
        ' sheets.
        For Each controlType In [Enum].GetValues(GetType(PMControlType))
            checkViewOrphanControl(CType(controlType, PMControlType))
        Next

        For Each tbl In PMtables.Values
            If Not PMtables(tbl.TableName).IsInternalTable AndAlso Not LorsaTro.Common.CommonUtility.CanNameBeUsedToNameAVariable(tbl.TableName, False) Then
                MessageBox.Show(String.Format("Table name '{0}' is not a valid variable name. If you keep it you won’t be able to use this field in the QDV macro language!", tbl.TableName) _
                                & vbNewLine & vbNewLine & My.Resources.SupportedChars, String.Empty, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit For
            End If
        Next

        For Each clm In PMcolumns.Values
            If Not PMtables(clm.TableName).IsInternalTable AndAlso Not LorsaTro.Common.CommonUtility.CanNameBeUsedToNameAVariable(clm.ColumnName, False) Then
                MessageBox.Show(String.Format("Column name '{0}' is not a valid variable name. If you keep it you won’t be able to use this field in the QDV macro language!", clm.ColumnName) _
                                & vbNewLine & vbNewLine & My.Resources.SupportedChars, String.Empty, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit For
            End If
        Next

        Return _PMapp.NotPassedValidationsList

    End Function

    ''' <summary>
    ''' Reports the first cell on each of the Projects and Filters sheets whose text contains the
    ''' type name and an underscore, unless the text starts with "#".
    ''' </summary>
    Private Sub checkViewOrphanControl(controlType As PMControlType)
        Dim r As SpreadsheetGear.IRange

        'Validate Views control.
        'An orphan control is a pmcontrol declared in the worksheet "Views" but which has been removed in the view (in the sheets ProjectMgnt,Filter,...)
        r = cfgWBook.Worksheets("Projects").Range.Find(controlType.ToString & "_", Nothing, FindLookIn.Values, LookAt.Part, SearchOrder.ByRows, SearchDirection.Next, False)
        If (r IsNot Nothing) AndAlso (Not r.Text.StartsWith("#")) Then
            _PMapp.AddNotPassedValidation(New PMControlNotExistsException(r.Text, r.Worksheet.Name))
        End If

        r = cfgWBook.Worksheets("Filters").Range.Find(controlType.ToString & "_", Nothing, FindLookIn.Values, LookAt.Part, SearchOrder.ByRows, SearchDirection.Next, False)
        If (r IsNot Nothing) AndAlso (Not r.Text.StartsWith("#")) Then
            _PMapp.AddNotPassedValidation(New PMControlNotExistsException(r.Text, r.Worksheet.Name))
        End If

    End Sub

#End Region 'functions

#Region "PM relative methods"

    Public ReadOnly Property BridgeFullPathToTemplate As String
        Get
            Return GetWorkbookDefinedName(cfgWBook, "BridgeFullPathToTemplate", "").ToString
        End Get
    End Property

    Public ReadOnly Property BridgePathToEstimate As String
        Get
            Return GetWorkbookDefinedName(cfgWBook, "BridgePathToEstimate", "").ToString
        End Get
    End Property

    Public ReadOnly Property BridgeFileNameOfEstimate As String
        Get
            Return GetWorkbookDefinedName(cfgWBook, "BridgeFileNameOfEstimate", "").ToString
        End Get
    End Property

    Public ReadOnly Property BridgeAutoCreateFolder As Boolean
        Get
            ' The defined name's value is converted with False passed as the default.
            Return String2Boolean(GetWorkbookDefinedName(cfgWBook, "BridgeAutoCreateFolder", False), False)
        End Get
    End Property

    ''' <summary>
    ''' The QuickSearchOperator name that the quick find starts with.
    ''' </summary>
    Public ReadOnly Property QuickFindDefaultCondition As String
        Get
            ' When the workbook has no such name, the quick find starts with StartsWith.
            Return CStr(GetWorkbookDefinedName(cfgWBook, "QuickFindDefaultCondition", QuickSearchOperator.StartsWith.ToString))
        End Get
    End Property

    Public ReadOnly Property MemorizeSearchOptionsForChildTables As Boolean
        Get
            Return String2Boolean(GetWorkbookDefinedName(cfgWBook, "MemorizeSearchOptionsForChildTables", False), False)
        End Get
    End Property

    ''' <summary>
    ''' Set by the main window: the versions of a project are shown with all their rows and columns.
    ''' </summary>
    Public DisplayAllRowsAndColumnsForVersions As Boolean

    ''' <summary>
    ''' The area of the view's sheet that the window shows.
    ''' </summary>
    Public Function GetDisplayRef(view As ViewModeE) As String
        ' Indexed by the enum value, so only views 0 to 2 have an area.
        Return _displayRefs(view)
    End Function

    ''' <summary>
    ''' The menu controls that the template's PMMenu sheet shows (True) or hides (False): the
    ''' control name in column A, from row 2, and its visibility in column B. Empty without the sheet.
    ''' </summary>
    Public Function GetPMMenuControls() As Dictionary(Of String, Boolean)
        Dim menuControls As New Dictionary(Of String, Boolean)
        Dim menuSheet As IWorksheet = cfgWBook.Worksheets("PMMenu")
        ' A missing sheet gives Nothing from the worksheet lookup, and the result is then empty.
        If menuSheet IsNot Nothing Then
            Dim row As Integer = 1
            While menuSheet.Cells(row, 0).Value IsNot Nothing
                ' Reading stops at the first empty cell in column A; a name listed twice keeps its
                ' last value, and True is passed as the default for the column B value.
                menuControls(CStr(menuSheet.Cells(row, 0).Value)) = String2Boolean(menuSheet.Cells(row, 1).Value, True)
                row += 1
            End While
        End If
        Return menuControls
    End Function

    ''' <summary>
    ''' The projects of the display request, in the active versions only when activeVersionsOnly,
    ''' and meeting rowFilter (a condition on the alias p) when there is one.
    ''' </summary>
    Public Function LoadProjects(conMgr As LorsaTro.Data.ConnectionManager, rowFilter As String, activeVersionsOnly As Boolean) As DataTable
        Dim conditions As New List(Of String)
        If activeVersionsOnly Then conditions.Add("p.isactive = 1")
        If Not String.IsNullOrEmpty(rowFilter) Then conditions.Add("(" & rowFilter & ")")
        ' The display request has no WHERE of its own, so the conditions are joined with AND and
        ' appended. Example: activeVersionsOnly with rowFilter "p.number like 'A%'" appends "
        ' WHERE p.isactive = 1 AND (p.number like 'A%')". rowFilter goes into the SQL unchanged.
        Dim dt As DataTable = conMgr.GetDataTable2(PMtables(MainTableName).DisplayRequest & If(conditions.Count > 0, " WHERE " & String.Join(" AND ", conditions), ""))
        ' The version letter is no database column: it is the letter of projectver, as in the
        ' workbook name PM_PROJECTVER_LETTER. The rows stay unchanged.
        dt.Columns.Add(ProjectCols.VersionLetter, GetType(String))
        For Each dr As DataRow In dt.Rows
            dr(ProjectCols.VersionLetter) = GetSpreadsheetLetters(CInt(dr(ProjectCols.Version)))
        Next
        ' AcceptChanges keeps the added letters from counting as row changes.
        dt.AcceptChanges()
        Return dt
    End Function

    ''' <summary>
    ''' Puts the series text of each list column's code into the column's serie value column, in
    ''' every row of dt, or in row only when one is given.
    ''' </summary>
    Public Sub UpdateSerieValues(dt As DataTable, row As DataRow)
        ' Only list columns whose series is loaded are handled; a column whose code column is
        ' absent from dt, or whose text alias equals the code alias, is skipped so codes are not
        ' overwritten.
        For Each col In PMcolumns.Values.Where(Function(c) c.HasList AndAlso PMseries.ContainsKey(c.SerieName))
            Dim codeCol As String = col.ColumnAlias
            Dim textCol As String = col.SerieValueColumnAlias
            If Not dt.Columns.Contains(codeCol) OrElse codeCol = textCol Then Continue For
            If Not dt.Columns.Contains(textCol) Then dt.Columns.Add(textCol, GetType(String))
            Dim serie As Dictionary(Of String, String) = PMseries(col.SerieName)
            For Each dr As DataRow In If(row Is Nothing, dt.Rows.Cast(Of DataRow).ToArray, {row})
                Dim code As String = If(IsDBNull(dr(codeCol)), "", CStr(dr(codeCol)))
                ' A code missing from the series is shown as itself. Example: series {"2":"Open"}
                ' turns code "2" into "Open" and leaves "9" as "9"; DBNull becomes "".
                dr(textCol) = If(serie.ContainsKey(code), serie(code), code)
            Next
        Next
    End Sub

    Public ReadOnly Property NTGroupPattern As String
        Get
            Return CStr(GetWorkbookDefinedName(cfgWBook, "NTGroupPattern", ""))
        End Get
    End Property

    ''' <summary>
    ''' Returns the requested property of a NT user.
    ''' </summary>
    Public Function GetNTUserProperty(login As String, NTUserProperty As String) As String
        ' The plain login property and DisableAD bypass the directory; this test is
        ' case-sensitive, unlike the replacements below.
        If NTUserProperty = "ntaccount.login" OrElse DisableAD Then
            Return login
        End If

        ' An unreachable domain gives Nothing and caches nothing, so a later call asks again.
        If Not _PMapp.AD.IsDomainAccessible Then
            Return Nothing
        End If
        Try
            Dim key As String = login + ":" + NTUserProperty
            If _NTUserProperties.ContainsKey(key) Then Return _NTUserProperties(key)

            Using p = _PMapp.AD.GetNTUser(login)
                If p IsNot Nothing Then
                    ' The property text is a template: after lower-casing, each
                    ' "ntaccount.<field>" token is replaced by the user's value, so
                    ' "ntaccount.givenname ntaccount.surname" becomes "<given name> <surname>". A
                    ' Nothing value removes its token.
                    Dim value As String = NTUserProperty.ToLower.Replace("ntaccount.login", login).Replace("ntaccount.name", p.Name) _
                        .Replace("ntaccount.email", p.EmailAddress).Replace("ntaccount.displayname", p.DisplayName) _
                        .Replace("ntaccount.description", p.Description)
                    _NTUserProperties.Add(key, value.Replace("ntaccount.employeeid", p.EmployeeId) _
                        .Replace("ntaccount.givenname", p.GivenName).Replace("ntaccount.middlename", p.MiddleName) _
                        .Replace("ntaccount.surname", p.Surname).Replace("ntaccount.voicetelephonenumber", p.VoiceTelephoneNumber))
                Else
                    ' An unknown login caches Nothing, so it is not looked up again.
                    _NTUserProperties.Add(key, Nothing)
                End If
                Return _NTUserProperties(key)
            End Using
        Catch
            ' Exceptions give Nothing and cache nothing.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Found the control and lost row wich contain the "{HIDEROW}" or '{SHOWROW}' in cellCol  and hide or show the row and change the pmcontrol's state
    ''' </summary>
    ''' <param name="rng">RangeName of balance Tab sheet </param>
    ''' <remarks></remarks>
    Private Sub ScanRowsAndColumns(rng As IRange, scanRowsColIdx As Integer, scanColsRowIdx As Integer)
        Dim textCell As String
        Dim EnableColorChanged As Boolean
        Dim oldProtection As Boolean = MyWorkbookView.UnProtectContents(rng.Worksheet)
        Try
            ''changing of  color assiocated to  the cell having  "BalancingDetails" in value that may having a formulat

            If scanRowsColIdx > -1 Then
                ' Example: a used range starting at column index 1 with flags in column index 4
                ' reads offset 3.
                Dim col = scanRowsColIdx - rng.Column
                For i = 0 To rng.RowCount - 1
                    textCell = CStr(rng.Item(i, col).Text)
                    If (textCell Is Nothing) Then
                        textCell = ""
                    End If
                    If textCell.ToUpper() = "{HIDEROW}" Then
                        ' EnableColorChanged is set only when visibility actually changes, so an
                        ' already hidden row does not trigger the resize and event.
                        EnableColorChanged = EnableColorChanged OrElse Not (rng.Item(i, 0).EntireRow.Hidden)
                        rng.Item(i, 0).EntireRow.Hidden = True
                    Else
                        textCell = CStr(rng.Item(i, col).Text)
                        If (textCell Is Nothing) Then
                            textCell = ""
                        End If
                        If textCell.ToUpper() = "{SHOWROW}" Then
                            EnableColorChanged = EnableColorChanged OrElse rng.Item(i, 0).EntireRow.Hidden
                            rng.Item(i, 0).EntireRow.Hidden = False
                        End If
                    End If
                Next
            End If

            If scanColsRowIdx > -1 Then

                Dim row = scanColsRowIdx - rng.Row
                For j = 0 To rng.ColumnCount - 1
                    textCell = CStr(rng.Item(row, j).Text)
                    If (textCell Is Nothing) Then
                        textCell = ""
                    End If
                    If textCell.ToUpper() = "{HIDECOLUMN}" Then
                        EnableColorChanged = EnableColorChanged OrElse Not (rng.Item(0, j).EntireColumn.Hidden)
                        rng.Item(0, j).EntireColumn.Hidden = True
                    Else
                        textCell = CStr(rng.Item(row, j).Text)
                        If (textCell Is Nothing) Then
                            textCell = ""
                        End If
                        If textCell.ToUpper() = "{SHOWCOLUMN}" Then
                            EnableColorChanged = EnableColorChanged OrElse rng.Item(0, j).EntireColumn.Hidden
                            rng.Item(0, j).EntireColumn.Hidden = False
                        End If
                    End If
                Next
            End If
            ' After a change the view sizes are recomputed before the event, so handlers read the
            ' new sizes.
            If EnableColorChanged Then
                InitViewSize()
                RaiseEvent PMScanRowsAndColumnsChanged()
            End If
        Finally
            MyWorkbookView.ProtectContents(rng.Worksheet, oldProtection)
        End Try
    End Sub

    ''' <summary>
    ''' Refuses to delete an item still in use: any project row whose link column holds the id, or a
    ''' list_relations row whose source starts with the list name and a dot and whose lid is the id,
    ''' throws PMListItemInUseException. Users for admin go to PMUser.Delete; other tables delete by
    ''' id and last change date, which must match exactly one row.
    ''' </summary>
    Public Sub DeleteListItem(id As Integer, listTable As ListTableEnum, listTableName As String, itemLastChgDate As DateTime)
        'Use 'using' to insure the disposing of conMgr
        Using conMgr = MasterConMgr
            conMgr.OpenConnection()

            'check projects
            For Each PMclm In PMcolumns.Values.Where(Function(c) c.TableName = MainTableName AndAlso c.ColumnType = PMColumnType.type_tablelink AndAlso c.RelatedTable = listTableName)
                Dim cnt As Integer = CInt(conMgr.ExecuteScalar(String.Format("SELECT COUNT(*) FROM projects WHERE {0} = {1}", PMclm.ColumnName, id)))

                If cnt > 0 Then
                    Throw New PMListItemInUseException
                End If
            Next

            If listTable = ListTableEnum.UsersForAdmin Then
                PMUser.Delete(id)
            Else
                'for other tables: de facto bureau and direction and PgS users and so on
                'search after list_relations
                For Each PMclm In PMcolumns.Values.Where(Function(c) c.TableName = MainTableName AndAlso c.ColumnType = PMColumnType.type_multipletablelink AndAlso c.RelatedTable = listTableName)
                    ' The scalar is the first matching pid; no row gives Nothing, which CInt turns
                    ' into 0.
                    Dim cnt As Integer = CInt(conMgr.ExecuteScalar(String.Format("SELECT pid FROM list_relations WHERE source like {0} AND lid = {1}", SQLString(listTableName & ".%"), id)))

                    If cnt > 0 Then
                        Throw New PMListItemInUseException
                    End If
                Next

                Using cmd As DbCommand = conMgr.CreateCommand(String.Format("DELETE FROM {0} WHERE id = ?id AND lastchgdate = ?oldLastChgdate", listTableName))
                    CommandAddParameter(cmd, "id", id)
                    CommandAddParameter(cmd, "oldLastChgdate", itemLastChgDate)
                    Dim cnt As Integer = cmd.ExecuteNonQuery()

                    If cnt <> 1 Then
                        Throw New ProjectChangedException
                    End If
                End Using
            End If
        End Using
    End Sub

    Private Sub UpdateVirtualNTAccountControls(PMctl As PMControl, updateOnlyControlsNotMappedToColumns As Boolean, updateOnlyEmptyControls As Boolean)
        If Me.DisableAD Then Return


        ' Handles the virtual controls whose first parameter names this control's column; the
        ' second parameter names the directory property, e.g. "email" reads "ntaccount.email".
        For Each ctl In From c In _virtualPMctls Where c.VirtualParams(0) = PMctl.ColumnName Select c
            ' With updateOnlyControlsNotMappedToColumns, controls that have their own column keep
            ' their loaded value, as DisplayProject requests.
            If updateOnlyControlsNotMappedToColumns AndAlso Not String.IsNullOrEmpty(ctl.ColumnName) Then Continue For
            ' With updateOnlyEmptyControls only empty controls are filled.
            If updateOnlyEmptyControls AndAlso Not String.IsNullOrEmpty(CStr(ctl.Code)) Then Continue For

            Dim s As String = GetNTUserProperty(CStr(PMctl.Code), "ntaccount." + ctl.VirtualParams(1))
            ctl.AddValue(s, s)
        Next
    End Sub

    ''' <summary>
    ''' When the AD is available again after a problem the virtual controls will be updated again
    ''' </summary>
    Public Sub RefreshVirtualNTAccountControls()
        If Me.DisableAD Then Return


        Dim fltr = From ctl In PMcontrols.Values Where ctl.TableName = ListTableEnum.ntaccount.ToString
        For Each ctl As PMControl In fltr
            ' Only empty virtual controls are filled, so values already shown stay.
            UpdateVirtualNTAccountControls(ctl, False, True)
        Next
    End Sub

    Public Function GetCompanyPMversion() As String
        ' Commas become dots so "3,2" reads as "3.2" in any culture.
        Return CStr(GetWorkbookDefinedName(cfgWBook, "CompanyPMversion", PMApplication.CurrentPMVersion)).Replace(",", ".")
    End Function

    ''' <summary>
    ''' Verifies whether a control can receive the value of the dragged list field 
    ''' </summary>
    Public Function CanPMControlReceiveValue(ByVal listTableName As String, number As String, ByVal parentId As Integer,
                                             data As IDataObject, selection As IRange) As Boolean
        Try
            Dim dropPMctl As PMControl = GetPMControl(selection)
            If dropPMctl Is Nothing OrElse Not dropPMctl.Enabled Then
                Return False
            End If

            'list must be the same type
            If dropPMctl.TableName = listTableName Then
                'Special case: 'NTAccount' list
                If dropPMctl.TableName = ListTableEnum.ntaccount.ToString Then
                    'Verify that the user had Active Directory access and was member of the target group
                    Return _PMapp.AD.IsUserMemberOfNTGroupsByGroupName(number, dropPMctl.NTGroupNames)
                Else
                    Dim parentctl = dropPMctl.ParentControl
                    If parentctl IsNot Nothing Then
                        If dropPMctl.IsFilterControl OrElse CInt(parentctl.Code) = parentId Then
                            Return True
                        End If
                    Else
                        Return True
                    End If
                End If
            ElseIf dropPMctl.IsBuiltInGroupControl AndAlso listTableName = ListTableEnum.users.ToString Then
                ' The node's Tag is compared with the current user's level; filter controls accept
                ' any node.
                Dim node As TreeNode = CType(data.GetData("System.Windows.Forms.TreeNode"), TreeNode)
                If Not node Is Nothing Then
                    If dropPMctl.IsFilterControl Then Return True
                    Return _PMapp.CurrentUser.IsSameOrBelowLevel(CStr(node.Tag))
                End If
            End If
        Catch ex As Exception
            HandleGeneralError(ex, False)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Builds one code and display pair for a grid drop and passes it to AddUserValues, appending
    ''' for multiple lists and replacing otherwise. Project NT account controls use the login and
    ''' its display property, tree views "id;parentid", others the item id; filter controls use the
    ''' list number as code, or the login and name for NT accounts. The control under rng must
    ''' exist, since its members are read without a Nothing check.
    ''' </summary>
    Public Sub AddPMControlValue(rng As IRange, childListItemID As Integer, childListNumber As String, childListItemParentID As Integer, Optional sourceForm As Form = Nothing)
        Dim codesToAdd As New Dictionary(Of Object, Object)

        Dim dropPMctl As PMControl = GetPMControl(rng)

        If dropPMctl.IsProjectControl Then
            If dropPMctl.TableName = ListTableEnum.ntaccount.ToString Then
                Dim lgn As String = childListNumber
                codesToAdd.Add(lgn, If(GetNTUserProperty(lgn, dropPMctl.FieldsDisplay), lgn))
            ElseIf dropPMctl.Type = PMControlType.TREEVIEW Then
                Dim treeID As Integer
                Dim treeParentID As Integer
                For Each kvp In dropPMctl.CodesAndValues
                    TreeViewUtility.GetTreeIDandParentID(CStr(kvp.Key), treeID, treeParentID)
                    ' An item already in the tree is ignored, and then Number is not changed
                    ' either.
                    If childListItemID = treeID Then
                        'already existing
                        Exit Sub
                    End If
                Next
                codesToAdd.Add(childListItemID.ToString + ";" + childListItemParentID.ToString, DraggingObject.ChildListFieldsDisplayed)
            Else
                codesToAdd.Add(childListItemID, DraggingObject.ChildListFieldsDisplayed)
            End If
        Else
            If dropPMctl.TableName = ListTableEnum.ntaccount.ToString Then
                Dim lgn As String = childListNumber
                codesToAdd.Add(lgn, If(GetNTUserProperty(lgn, "ntaccount.name"), lgn))
            Else
                codesToAdd.Add(childListNumber, DraggingObject.ChildListFieldsDisplayed)
            End If
        End If

        dropPMctl.Number = childListNumber

        AddUserValues(dropPMctl, codesToAdd.Keys.ToList, codesToAdd.Values.ToList, dropPMctl.IsMultipleList)

        'Close the List after Dragging the element (not for MultipleList)
        'via sourceForm
        If _PMapp.UserSettings.CloseListOnSelectData AndAlso Not sourceForm Is Nothing AndAlso Not dropPMctl.IsMultipleList Then
            sourceForm.Hide()
        End If
    End Sub

    Public Sub AddPMControlValue(rng As IRange, id As String, text As String)
        Dim codesToAdd As New Dictionary(Of Object, Object)

        'get the selected control
        Dim dropPMctl As PMControl = GetPMControl(rng)

        codesToAdd.Add(id, text)

        ' addCode False replaces the control's value with the node's single id and text.
        AddUserValues(dropPMctl, codesToAdd.Keys.ToList, codesToAdd.Values.ToList, False)

        'Close the List after Dragging the element
        'via sourceForm
        If _PMapp.UserSettings.CloseListOnSelectData Then
            DraggingObject.DraggingSource.Hide()
        End If
    End Sub

    Public Shared Function GetPMTemplateVersion(wbk As IWorkbook) As Double
        ' Templates without TEMPLATE_VERSION count as version 1.
        Return CDbl(GetWorkbookDefinedName(wbk, "TEMPLATE_VERSION", 1))
    End Function

    ''' <summary>
    ''' Reads key and value pairs from the Excel_Editor sheet from row index 1 until column A is
    ''' empty. Rows with 1 in the fourth column are skipped; with 1 in the third column the second
    ''' column names a control whose value is used, or Nothing when it is empty or unknown;
    ''' otherwise the second column's cell value is used. A repeated key makes Add throw.
    ''' </summary>
    Public Function GetUCCProperties() As Dictionary(Of String, Object)
        Dim properties As New Dictionary(Of String, Object)
        Dim wsht As IWorksheet = cfgWBook.Worksheets("Excel_Editor")
        If wsht IsNot Nothing Then
            Dim row = 1
            While wsht.Range(row, 0).Value IsNot Nothing
                Dim key As String = CStr(If(wsht.Range(row, 0).Value, ""))
                If Not String.IsNullOrEmpty(key) Then
                    If CInt(wsht.Range(row, 3).Value) <> 1 Then
                        Dim val As Object = Nothing
                        ' control column?
                        If CInt(wsht.Range(row, 2).Value) = 1 Then
                            Dim ctlName = CStr(wsht.Range(row, 1).Value)
                            Dim PMCtl As PMControl = GetPMControldByName(ctlName)
                            If PMCtl IsNot Nothing AndAlso Not PMCtl.IsEmpty Then
                                val = PMCtl.Value
                            End If

                        Else
                            val = wsht.Range(row, 1).Value
                        End If
                        properties.Add(key, val)
                    End If
                End If
                row += 1
            End While
        End If
        Return properties
    End Function

    ''' <summary>
    ''' loads a DataRow into a PMProject
    ''' </summary>
    Private Function LoadProject(dr As DataRow) As PMProject

        Dim NewPMProject As New PMProject
        With NewPMProject
            .id = CInt(dr("id"))
            .number = CStr(dr("number"))
            .lastqdvpath = CStr(dr("lastqdvpath"))
            .lastchgdate = CDate(dr("lastchgdate"))
            ' The GUID default applies when the field gives Nothing.
            .projectid = If(dr("projectid"), CType(Nothing, Guid))
            .projectver = CInt(dr("projectver"))
            .isactive = CBool(dr("isactive"))
            ' EUCC lead BU                
            .LeadBUID = 0
            .LeadBUCode = ""
            .CurrentUserIsProjectAdmin = False
            If _PMapp.UCCEnabled Then
                Dim ctrl = GetPMControldByName(CStr(GetWorkbookDefinedName(cfgWBook, "EUCC_PROJECT_LEADBU", "")))
                If ctrl IsNot Nothing AndAlso Not ctrl.IsEmpty Then
                    Dim bu As New ProMoPlus_API.BUOrganisation
                    UCC.FillBUOrganization(MasterConMgr, bu, CInt(ctrl.Code), -1)
                    ' A BU id of 0 or lower leaves the lead BU empty and the user not admin.
                    If bu.BUID > 0 Then
                        .LeadBUID = bu.BUID
                        .LeadBUCode = bu.TerrangaCode
                        .CurrentUserIsProjectAdmin = _PMapp.CurrentUser.IsMemberOfBU(.LeadBUID)
                    End If
                End If
                .LoadBUBranches(_PMapp.ConMgr)
                'try to load the project permissions for current user on list level
                For Each branch In _PMapp.CurrentUser.BranchAccessList
                    branch.LoadListPermissions(.id, _PMapp.CurrentUser.ID)
                Next branch
            End If
            .IsLoaded = True
        End With

        Return NewPMProject
    End Function

    ''' <summary>
    ''' Use a spreadsheet to update the list data
    ''' </summary>
    ''' <param name="tableName">the name of the list table</param>
    ''' <param name="fileName">the spreadsheet containing the data to import</param>
    ''' <param name="numberColumnName">the name of the column containing the list item number</param>
    ''' <param name="branchColumnName">the name of the column containing the branch name for the whoown field</param>
    ''' <remarks>Only the first worksheet in the selected workbook will be used and columns are identified by the header row values.
    ''' The header row    ''' values must be identical with schownfeldalias from projectMngt sheet (no spaces at begin or end, no DESC, [] etc.)
    ''' If the first data row will be missing an exception will be thrown
    ''' The numberColumnName header will identify the list item number
    ''' The branchColumnName header will identify the branch to wich the items will belong (to the whoown field)
    ''' The column with the header names will be based on fieldsdisplayed column in tables sheet if includehidden is false for the field(hidden column are not considered)
    ''' </remarks>
    ''' <summary>
    ''' Returns the cells that were cut to their column's size, as "number: column".
    ''' </summary>
    Public Function ImportList(tableName As String, fileName As String, numberColumnName As String, branchColumnName As String) As List(Of String)
        Dim truncated As New List(Of String)
        Dim wbk As IWorkbook = Factory.GetWorkbook(fileName, CultureInfo.CurrentCulture)
        Dim wsht As IWorksheet = wbk.Worksheets("data")
        If wsht Is Nothing Then Throw New ArgumentException(My.Resources.ListImportFromExcelMissingDataWorksheet)
        Dim columns As New List(Of PMColumn)(GetTableColumns(tableName)) 'all columns which will be updated for a item in the given list table
        Dim columnIdxs As New Dictionary(Of String, Integer) 'colum index as value with colum name as key
        Dim idx As Integer
        For Each column In columns
            idx = GetWorksheetColumnIdx(wsht, column.ShownFieldName)
            If idx = -1 Then
                Throw New ArgumentException(String.Format(My.Resources.ListImportFromExcelMissingColumn, column.ShownFieldName))
            End If
            columnIdxs.Add(column.ColumnName, idx)
        Next
        idx = GetWorksheetColumnIdx(wsht, numberColumnName)
        If idx = -1 Then
            Throw New ArgumentException(String.Format(My.Resources.ListImportFromExcelMissingColumn, numberColumnName))
        End If
        columnIdxs.Add("number", idx)
        idx = GetWorksheetColumnIdx(wsht, branchColumnName)
        columnIdxs.Add("whoown", idx)
        ' The @@rowcount test makes the INSERT run only when the UPDATE found no row with that
        ' number.
        Dim cmd = getUpdateRequest(tableName, PMcolumns, True) + vbNewLine +
                  "if @@rowcount = 0" + vbNewLine +
                  getInsertRequest(tableName, PMcolumns)
        ' @whoown in both statements becomes a lookup of the branch label in list_tree for this
        ' table, giving '' when no label matches, so the parameter carries the label text, not an
        ' id.
        cmd = cmd.Replace("@whoown", String.Format("isnull((select id from list_tree where source = {0} and label = @whoown),'')", SQLString(tableName)))
        Using conMgr = MasterConMgr
            conMgr.OpenConnection()
            Using trans = conMgr.BeginTransaction()
                Using command = conMgr.CreateCommand(cmd, trans)
                    command.CommandTimeout = 120
                    With conMgr
                        .AddParameter(command, "@number", DbType.String, 25, "")
                        .AddParameter(command, "@whoown", DbType.String, 50, "")
                        .AddParameter(command, "@lastchguser", DbType.String, 50, _PMapp.GetChangeUserName)
                    End With
                    Dim Lnumber As String
                    ' When the used range starts at row index 0 this covers rows 1 to the last
                    ' used row; row 0 holds the headers.
                    For rowIdx = wsht.UsedRange.Row + 1 To wsht.UsedRange.RowCount - 1
                        Lnumber = CStr(wsht.Range(rowIdx, columnIdxs("number")).Value)
                        ' Rows without a number are skipped.
                        If String.IsNullOrEmpty(Lnumber) Then Continue For
                        CommandAddParameter(command, "number", Lnumber)
                        If columnIdxs("whoown") > -1 Then
                            CommandAddParameter(command, "whoown", If(wsht.Range(rowIdx, columnIdxs("whoown")).Value, ""))
                        End If
                        For Each column In columns
                            If columnIdxs(column.ColumnName) > -1 Then
                                Dim cellValue As Object = If(wsht.Range(rowIdx, columnIdxs(column.ColumnName)).Value, column.DefaultValue)
                                ' Text longer than a positive FieldSize is cut and reported.
                                ' Example: FieldSize 10 turns "ABCDEFGHIJKL" into "ABCDEFGHIJ" and
                                ' adds "<number>: <header>".
                                If column.ColumnType = PMColumnType.type_varchar AndAlso column.FieldSize > 0 AndAlso TypeOf cellValue Is String AndAlso CStr(cellValue).Length > column.FieldSize Then
                                    cellValue = CStr(cellValue).Substring(0, column.FieldSize)
                                    truncated.Add(Lnumber & ": " & column.ShownFieldName)
                                End If
                                CommandAddParameter(command, column.ColumnName, cellValue)
                            End If
                        Next
                        command.ExecuteNonQuery()
                    Next
                    trans.Commit()
                End Using
            End Using
        End Using
        Return truncated
    End Function

    ''' <summary>
    ''' Returns the 0 based column index  for the given column name
    ''' </summary>
    Private Function GetWorksheetColumnIdx(wsht As IWorksheet, columName As String) As Integer
        ' Searches row 1 for a cell whose whole text equals the name, ignoring case; the result is
        ' a zero-based column index or -1.
        Dim rng = wsht.Range("1:1").Find(columName, Nothing, FindLookIn.Values, LookAt.Whole, SearchOrder.ByRows, SearchDirection.Next, False)
        If (rng Is Nothing) Then
            Return -1
        Else
            Return rng.Column
        End If
    End Function

    ''' <summary>
    ''' Returns all the columns from the given tbale with a visible column name
    ''' </summary>
    Private Function GetTableColumns(tableName As String) As IEnumerable(Of PMColumn)
        ' The query is evaluated on each enumeration, so ImportList copies it into a list once.
        Return From c In Me.PMcolumns.Values Where c.TableName = tableName AndAlso Not String.IsNullOrEmpty(c.ColumnName)
    End Function

    ''' <summary>
    ''' Returns all field name for which projectfield = 1 and field starts with returnfield_
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ProjectReturnFields() As List(Of String)
        Get
            ' Built once from every project column whose name starts with "returnfield_" and kept
            ' for the object's lifetime.
            If _projectReturnFieldNames Is Nothing Then
                Dim ret As New List(Of String)
                For Each col In _PMapp.PMDescriptor.PMcolumns.Values
                    If col.IsProjectColumn AndAlso col.ColumnName.StartsWith("returnfield_") Then
                        ret.Add(col.ColumnName)
                    End If
                Next
                _projectReturnFieldNames = ret
            End If
            Return _projectReturnFieldNames
        End Get
    End Property

    ''' <summary>
    ''' Set the global variable to indicated the Mode ( new or edit, Copy, Save ) 
    ''' and reset the view to Project mode 
    ''' </summary>
    Public Sub SetWorkbookMode(mode As PMProjectStatus)
        ' All four mode names are reset to FALSE before the chosen one is set to TRUE, e.g.
        ' PMEditProject gives the name "PMEditProject" the value "=TRUE". A copy also resets the
        ' project names so it keeps none of the source's id, number or version.
        SetDefaultModeExcelNames(cfgWBook)
        AddWorkbookName(cfgWBook, mode.ToString(), "=TRUE")
        If mode = PMProjectStatus.PMNewCopyProject Then SetDefaultProjectExcelNames(cfgWBook)
    End Sub

    ''' <summary>
    ''' Publishes the loaded row as workbook names for template formulas; PM_PROJECT_CREATIONDATE
    ''' only when that column is enabled, since the row then has it.
    ''' </summary>
    Private Sub UpdateProjectWorkbookNames(dr As DataRow)
        AddWorkbookName(cfgWBook, "PM_ID", dr("id"))
        AddWorkbookName(cfgWBook, "PM_NUMBER", dr("number"))
        AddWorkbookName(cfgWBook, "PM_CREATIONDATE", dr("creationdate"))
        If _PMapp.ProjectCreationDateEnabled Then
            AddWorkbookName(cfgWBook, "PM_PROJECT_CREATIONDATE", dr("project_creationdate"))
        End If
        AddWorkbookName(cfgWBook, "PM_LASTCHGDATE", dr("lastchgdate"))
        AddWorkbookName(cfgWBook, "PM_LASTQDVPATH", dr("lastqdvpath"))
        AddWorkbookName(cfgWBook, "PM_PROJECTVER", dr("projectver"))
        ' The version number is also published as spreadsheet column letters, the same letters
        ' LoadProjects puts in the version column.
        AddWorkbookName(cfgWBook, "PM_PROJECTVER_LETTER", GetSpreadsheetLetters(CInt(dr("projectver"))))
        AddWorkbookName(cfgWBook, "PM_ISACTIVE", dr("isactive"))

    End Sub

    Friend Shared Sub SetDefaultProjectExcelNames(wbk As IWorkbook)
        ' Defaults for no project: -1 for id and version, 1 for the dates, empty texts, and a
        ' FALSE formula for the active flag.
        AddWorkbookName(wbk, "PM_ID", -1)
        AddWorkbookName(wbk, "PM_NUMBER", "")
        AddWorkbookName(wbk, "PM_CREATIONDATE", 1)
        AddWorkbookName(wbk, "PM_PROJECT_CREATIONDATE", 1)
        AddWorkbookName(wbk, "PM_LASTCHGDATE", 1)
        AddWorkbookName(wbk, "PM_LASTQDVPATH", "")
        AddWorkbookName(wbk, "PM_PROJECTVER", -1)
        AddWorkbookName(wbk, "PM_PROJECTVER_LETTER", "")
        AddWorkbookName(wbk, "PM_ISACTIVE", "=FALSE")
    End Sub

    Friend Shared Sub SetDefaultModeExcelNames(wbk As IWorkbook)
        AddWorkbookName(wbk, PMProjectStatus.PMNewProject.ToString(), "=FALSE")
        AddWorkbookName(wbk, PMProjectStatus.PMNewCopyProject.ToString(), "=FALSE")
        AddWorkbookName(wbk, PMProjectStatus.PMEditProject.ToString(), "=FALSE")
        AddWorkbookName(wbk, PMProjectStatus.PMDisplayProject.ToString(), "=FALSE")
    End Sub
#End Region

#End Region 'Private Methods
End Class
