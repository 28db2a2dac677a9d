' Reads report configuration from SpreadsheetGear worksheets into caller-supplied collections:
' colour highlighting rules, labels in the current language, and maps from worksheet header cells
' to query column aliases with their sheet positions. The loaders append to the collections they
' are given and never clear them first. Header resolution looks up the PMcolumns dictionary by the
' key "projects.<name>". PMProject holds one project row, checks the database to see whether that
' row has changed, and loads its linked BU branches.
Imports System.DirectoryServices.AccountManagement
Imports SpreadsheetGear
Imports ProMoPlus.Common
Imports LorsaTro.Data
Imports LorsaTro.Common
Imports ProMoPlus.API
Imports System.Linq
Imports System.Collections.Generic

''' <summary>
''' Derives from DbException, so handlers that catch database errors also catch it; it adds no
''' members of its own.
''' </summary>
Public Class PMListItemInUseException
    Inherits System.Data.Common.DbException
End Class

Public Class PMHighlightingLoader
    ''' <summary>
    ''' Enum values 0 to 5 are used directly as zero-based SpreadsheetGear column indexes, so Name
    ''' is read from column A and ForeColor from column F.
    ''' </summary>
    Private Enum DefCol
        Name
        RuleOperator
        Value
        ValueTo
        BackColor
        ForeColor
    End Enum
    Public Shared Sub LoadHighlightingRules(rulesSheet As IWorksheet, rules As List(Of PMHighlighting))
        Dim colName As String
        ' Row index 2 is the first rule row, so rows 0 and 1 are never read.
        Dim I As Integer = 2
        ' The scan stops at the first row whose Name cell is empty, so rules below a blank row are
        ' ignored.
        Do While rulesSheet.Cells(I, DefCol.Name).Value IsNot Nothing
            colName = rulesSheet.Cells(I, DefCol.Name).Value
            With rulesSheet
                ' Color.FromName does not fail on an unrecognised name; it returns a colour that
                ' is not a known colour.
                rules.Add(New PMHighlighting(colName, CStr(.Cells(I, DefCol.RuleOperator).Value), .Cells(I, DefCol.Value).Value, .Cells(I, DefCol.ValueTo).Value, Drawing.Color.FromName(.Cells(I, DefCol.BackColor).Value), Drawing.Color.FromName(.Cells(I, DefCol.ForeColor).Value)))
            End With
            I = I + 1
        Loop
    End Sub
End Class
Public Class PMHighlighting
    Public ColumnName, RuleOperator As String
    Public Value, ValueTo As Object
    Public BackColor, ForeColor As Drawing.Color
    Public Sub New(name As String, oper As String, value As Object, valueTo As Object, backColor As Drawing.Color, foreColor As Drawing.Color)
        With Me
            ' Brackets are removed and the name is lowercased, so "[Budget]" is stored as "budget"
            ' and lookups must use that form.
            .ColumnName = name.Replace("[", "").Replace("]", "").ToLower
            .RuleOperator = oper
            .Value = value
            .ValueTo = valueTo
            .BackColor = backColor
            .ForeColor = foreColor
        End With
    End Sub
End Class

Public Class PMLabelLoader
    Public Enum PMLblDefCol
        Name
        NativeLanguage
    End Enum
    Public Shared Sub LoadLabels(labelsSheet As IWorksheet, labels As Dictionary(Of String, PMLabel))
        ' Column 0 holds the label name, so language number n is read from column 1 + n; for
        ' example, language 2 is read from column 3.
        Dim langColNo As Integer = 1 + PMDesc.GetLanguageNo
        Dim I As Integer = 2
        Dim labelName As String
        Dim J As Integer
        ' Reads rows 2 through UsedRange.RowCount - 1. Unlike the highlighting loader, a blank
        ' name skips that row instead of ending the scan.
        For J = I To labelsSheet.UsedRange.RowCount - 1
            labelName = CStr(labelsSheet.Cells(J, PMLblDefCol.Name).Value)
            ' The first row with a given name wins, and later duplicates are ignored.
            If Not (String.IsNullOrEmpty(labelName) OrElse labels.ContainsKey(labelName)) Then
                labels.Add(labelName, New PMLabel(labelName, CStr(labelsSheet.Cells(J, langColNo).Value)))
            End If
        Next J
    End Sub
End Class

Public Class PMLabel
    Public Name As String
    Public NativeLanguage As String
    Public Sub New(ByVal name As String, ByVal natLang As String)

        'initialisation des valeurs spécifiques aux items de cette table.
        With Me
            .Name = name
            .NativeLanguage = natLang
        End With

    End Sub
End Class
Public Class PMProject
    ''' <summary>
    ''' Stays at -1 until it is assigned; IsProjectChanged and LoadBUBranches put this value into
    ''' their SQL.
    ''' </summary>
    Public id As Integer = -1
    Public number, lastqdvpath As String
    Public lastchgdate As Date
    Public projectid As Guid
    Public projectver As Integer
    Public isactive As Boolean
    Public LeadBUCode As String = ""
    Public LeadBUID As Integer

    ''' <summary>
    ''' The project has an estimate when its last estimate path is set.
    ''' </summary>
    Public ReadOnly Property HasProjectEstimate() As Boolean
        Get
            Return Not String.IsNullOrEmpty(lastqdvpath)
        End Get
    End Property

    ''' <summary>
    ''' Queries the database on every read. Returns False only when a date comes back that is not
    ''' later than the date held in memory. A missing row or a NULL date counts as changed.
    ''' </summary>
    Public ReadOnly Property IsProjectChanged() As Boolean
        Get
            Dim dteFromDB As Object
            dteFromDB = MasterConMgr.ExecuteScalar("select lastchgdate from projects where id = " & Me.id.ToString, Nothing)
            If dteFromDB IsNot Nothing AndAlso Not IsDBNull(dteFromDB) AndAlso CDate(dteFromDB) <= Me.lastchgdate Then Return False
            Return True
        End Get
    End Property

    Public CurrentUserIsProjectAdmin As Boolean
    Public IsLoaded As Boolean
    Public BUBranches As New Dictionary(Of Integer, PMBranch)

    Public Sub LoadBUBranches(conMgr As ConnectionManager)
        ' Replacing the dictionary drops branches from an earlier load. Add throws if two result
        ' rows share a BUID.
        BUBranches = New Dictionary(Of Integer, PMBranch)
        ' Selects the BUs linked to this project through list_relations. The left join to the
        ' users tree node labelled "BU" plus the BU code leaves lt.id and lt.label NULL when no
        ' such node exists.
        Using rd = conMgr.GetDataReader(String.Format("SELECT lt.id, lt.label, b.id as bu_id, b.bu_name, b.bu_code FROM list_relations lr JOIN eucc_bu b ON lr.source = 'eucc_bu.bu' AND lr.pid = {0} AND lr.lid = b.id left join list_tree lt on lt.source = 'users' and lt.label = 'BU' + b.bu_code", id))
            Do While rd.Read
                Dim bu As PMBranch = PMBranch.GetBUBranch(rd)
                BUBranches.Add(bu.BUID, bu)
            Loop
        End Using
    End Sub
End Class
Public Class PMSheetColumnNamesLoader
    Public Shared Sub LoadSheetColumnNames(PMapp As PMApplication, rptSheet As IWorksheet, cols As Dictionary(Of String, Integer), ByRef startColIdx As Integer, startRowIdx As Integer, PMcolumns As Generic.Dictionary(Of String, PMColumn), horizontalTable As Boolean)
        Dim rowidx, colidx As Integer
        Dim colname, desiredcol, tmpstr As String
        Dim indexName As Integer
        Dim formulaIdx As Integer

        ' If startColIdx is negative, the column of the first cell containing "Field names" is
        ' used and written back through ByRef. If no such cell is found, it stays negative and
        ' nothing is loaded.
        If startColIdx < 0 Then
            Dim rng As IRange = rptSheet.Range.Find("Field names", Nothing, FindLookIn.Values, LookAt.Part, SearchOrder.ByRows, SearchDirection.Next, False)
            If rng IsNot Nothing Then
                startColIdx = rng.Column
            End If
        End If

        rowidx = startRowIdx
        colidx = startColIdx
        ' indexName is the moving coordinate: a column index for horizontal tables and a row index
        ' otherwise. That index is what gets stored for each header.
        indexName = If(horizontalTable, colidx, rowidx)
        formulaIdx = 1
        If colidx >= 0 AndAlso rowidx >= 0 Then
            Do While colidx < rptSheet.UsedRange.ColumnCount AndAlso rowidx < rptSheet.UsedRange.RowCount
                If rptSheet.Range(rowidx, colidx).HasFormula Then
                    ' Formula cells are not resolved as headers; the cell address is stored in the
                    ' key.
                    cols.Add("formula" & CStr(formulaIdx) & "=" & rptSheet.Range(rowidx, colidx).Address, indexName)
                Else
                    colname = rptSheet.Range(rowidx, colidx).Value
                    If Not String.IsNullOrEmpty(colname) Then
                        colname = colname.ToLower
                        desiredcol = ""

                        ' Order of resolution: a known projects column maps to its
                        ' SerieValueColumnAlias. An "id_" prefix maps to the ColumnAlias of the
                        ' rest of the name, so "id_status" uses projects.status. An unknown "id_"
                        ' field is reported as a failed validation instead.
                        If PMcolumns.ContainsKey("projects." & colname) Then
                            desiredcol = PMcolumns("projects." & colname).SerieValueColumnAlias
                        ElseIf colname Like "id_*" Then
                            tmpstr = colname.Substring(3, colname.Length - 3)
                            If PMcolumns.ContainsKey("projects." & tmpstr) Then
                                desiredcol = PMcolumns("projects." & tmpstr).ColumnAlias
                            Else
                                PMapp.AddNotPassedValidation(New PMColumnNotExistsException(rptSheet.Name, colname))
                            End If
                        ElseIf colname = "number" Then
                            ' A "number" header becomes "Lnumber" when no projects.number column
                            ' is defined.
                            desiredcol = "Lnumber"
                        Else
                            ' Fixed project fields keep their name. Any other unknown header is
                            ' silently ignored.
                            Select Case colname
                                Case "whoown", "number", "creationdate", "lastqdvpath", "lastchguser", "lastchgdate", "projectid", "projectver", "projectver_letter", "ltlabel", "project_creationdate"
                                    desiredcol = colname
                                Case "hasdocument"
                                    desiredcol = "HasDocument"
                                Case "numberofdocuments"
                                    desiredcol = "NumberOfDocuments"
                            End Select
                        End If
                        ' When two headers resolve to the same alias, the first position is kept.
                        If (Not String.IsNullOrEmpty(desiredcol)) AndAlso (Not cols.ContainsKey(desiredcol)) Then
                            cols.Add(desiredcol, indexName)
                        End If
                    End If
                End If

                indexName = indexName + 1
                If horizontalTable Then
                    colidx = indexName
                Else
                    rowidx = indexName
                End If
            Loop
        End If

    End Sub

    ''' <summary>
    ''' Scans only across startRowIdx and stores the actual sheet column index for each header.
    ''' indexName here is a counter shared by formula, group-by and aggregate keys, which keeps
    ''' those keys distinct.
    ''' </summary>
    Public Shared Sub LoadBreakdownColumnNames(rptSheet As IWorksheet, cols As Dictionary(Of String, Integer), ByRef startColIdx As Integer, startRowIdx As Integer, PMcolumns As Dictionary(Of String, PMColumn), serieColName As String)
        Dim rowidx, colidx As Integer
        Dim colname, desiredcol, tmpstr As String
        Dim indexName As Integer

        Dim posAs As Integer
        Dim field, func As String

        rowidx = startRowIdx
        colidx = startColIdx
        indexName = 1
        If colidx >= 0 AndAlso rowidx >= 0 Then
            Do While colidx < rptSheet.UsedRange.ColumnCount
                If rptSheet.Range(rowidx, colidx).HasFormula Then
                    cols.Add("formula" & CStr(indexName) & "=" & rptSheet.Range(rowidx, colidx).Address, colidx)
                    indexName = indexName + 1
                Else
                    colname = rptSheet.Range(rowidx, colidx).Value
                    If Not String.IsNullOrEmpty(colname) Then
                        ' "by(...)" headers are kept as typed, so their inner field is not passed
                        ' through SanitizeColumnName.
                        If colname Like "by(*)" Then
                        Else
                            colname = PMDescriptor.SanitizeColumnName(colname)
                        End If
                        ' A "*" header ends the scan, and columns to its right are not read.
                        If colname = "*" Then
                            Exit Do
                        End If
                        desiredcol = ""

                        Select Case colname
                            Case "id"
                                ' "id" maps to the ColumnAlias of the serie column, and "value"
                                ' maps to the serie column name itself.
                                If PMcolumns.ContainsKey("projects." & serieColName) Then
                                    desiredcol = PMcolumns("projects." & serieColName).ColumnAlias
                                End If
                            Case "value"
                                desiredcol = serieColName
                            Case "numberofprojects", "percentofprojects", "whoown", "number", "creationdate", "lastqdvpath", "lastchguser", "lastchgdate", "projectid", "projectver", "projectver_letter", "isactive", "ltlabel", "project_creationdate"
                                desiredcol = colname
                            Case Else
                                If PMcolumns.ContainsKey("projects." & colname) Then
                                    desiredcol = PMcolumns("projects." & colname).SerieValueColumnAlias
                                ElseIf colname Like "id_*" Then
                                    tmpstr = colname.Substring(3, colname.Length - 3)
                                    If PMcolumns.ContainsKey("projects." & tmpstr) Then
                                        desiredcol = PMcolumns("projects." & tmpstr).ColumnAlias
                                    End If
                                ElseIf colname Like "by(*)" Then
                                    ' For example, "by(region)" with the counter at 2 yields
                                    ' "groupby=2=region".
                                    desiredcol = "groupby=" & CStr(indexName) & "=" & colname.Substring(3, colname.Length - 4)
                                    indexName += 1
                                ElseIf colname Like "*(*)" Then
                                    ' For example, "sum(budget)" gives posAs = 3, field "budget"
                                    ' and func "sum", which yields "aggfunction=<n>=sum=<alias of
                                    ' budget>". The counter advances even when the field is
                                    ' unknown and nothing is added.
                                    posAs = colname.IndexOf("(")
                                    field = colname.Substring(posAs + 1, colname.Length - posAs - 2)
                                    func = colname.Substring(0, posAs)
                                    If PMcolumns.ContainsKey("projects." & field) Then
                                        desiredcol = "aggfunction=" & CStr(indexName) & "=" & func & "=" & PMcolumns("projects." & field).SerieValueColumnAlias
                                    End If
                                    indexName = indexName + 1
                                ElseIf colname = "number" Then
                                    desiredcol = "Lnumber"
                                End If
                        End Select
                        If (Not String.IsNullOrEmpty(desiredcol)) AndAlso (Not cols.ContainsKey(desiredcol)) Then
                            ' The first column to resolve to a given key is kept.
                            cols.Add(desiredcol, colidx)
                        End If
                    End If
                End If
                colidx = colidx + 1
            Loop
        End If

    End Sub

End Class
