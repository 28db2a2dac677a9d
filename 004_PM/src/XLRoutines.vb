' Turns grid data into an Excel workbook and opens it. Each CSVExport overload copies the grid's
' bound table, keeps the visible columns (plus "whoown") in on-screen order, and builds two
' arrays: one with a header row of captions followed by the data rows, and one with internal
' column names. Both arrays go to ExportToExcel. ExportToExcel copies the template to a temp file,
' writes and formats the array there, and can add internal-name rows and extra sheets. It fills
' the "Tree" sheet through FillSheet and LoadDataSet, or deletes that sheet, then saves and
' launches the file. PasteViewToWorksheet copies a configured view range from cfgWBook into a
' named sheet.
Imports ProMoPlus.Apps.PMDescriptor
Imports ProMoPlus.Common
Imports LorsaTro.Common
Imports LorsaTro.Data
Imports SpreadsheetGear
Imports ProMoPlus.Apps

Friend Module XLRoutines

  ''' <summary>
  ''' Row 0 of ArrayPassed is the header, so the sheet uses UBound(ArrayPassed, 1) + 1 rows. For
  ''' example, an array sized (3, n) fills rows 1 to 4. The template file is never edited; only its
  ''' temp copy is.
  ''' </summary>
  Friend Sub ExportToExcel(ByVal reportName As String, ByRef ArrayPassed(,) As Object, ByVal selectCommand As String, ByVal exportIntColumnNames As Boolean, ByVal columnNames(,) As String)
    Try
      Dim tplPath As String = GetPath(Application.ExecutablePath) & "Excel Template.xls"
      Dim tmpBasePath As String = LorsaTro.Common.CommonUtility.GetQdvTempFileName(IO.Path.GetExtension(tplPath), "QDVTempFiles", reportName & "_", False)
      IO.File.Copy(tplPath, tmpBasePath, True)
      Dim wb As IWorkbook = Factory.GetWorkbook(tmpBasePath)
      Dim sheet As IWorksheet = wb.Worksheets(0)

      Dim headerRange As String = "A1:" & GetSpreadsheetLetters(UBound(ArrayPassed, 2)) & "1"
      Dim tableRange As String = "A2:" & GetSpreadsheetLetters(UBound(ArrayPassed, 2)) & Format(UBound(ArrayPassed, 1) + 1, "0")
      ' Start and end rows are both the last row, so this range covers only the final data row,
      ' which gets a top border below.
      Dim tableTotalsRange As String = "A" & Format(UBound(ArrayPassed, 1) + 1, "0") & ":" & GetSpreadsheetLetters(UBound(ArrayPassed, 2)) & Format(UBound(ArrayPassed, 1) + 1, "0")
      Dim printRange As String = "A1:" & GetSpreadsheetLetters(UBound(ArrayPassed, 2)) & UBound(ArrayPassed, 1) + 1
      Dim LtLabelCol As Integer = -1
      If columnNames IsNot Nothing Then
        ' Scanning from the highest index and exiting on the first hit means the rightmost
        ' "whoown" column wins.
        For i As Integer = columnNames.GetUpperBound(1) To 0 Step -1
          If columnNames(0, i) = "whoown" Then
            LtLabelCol = i
            Exit For
          End If
        Next
      End If

      With sheet
        If LtLabelCol > -1 Then
          ' The column is set to text format before the values are assigned, so that column's
          ' values are stored as text rather than converted to numbers.
          .Range(0, LtLabelCol).EntireColumn.NumberFormat = "@"
        End If
        .Range(printRange).Value = ArrayPassed
        .Range(printRange).HorizontalAlignment = HAlign.Center
        .Range(printRange).ColumnWidth = 20
        .Range(headerRange).HorizontalAlignment = HAlign.Center
        .Range(headerRange).Borders.LineStyle = LineStyle.Continuous
        .Range(headerRange).Interior.ColorIndex = 35
        .Range(headerRange).Interior.Pattern = Pattern.Solid

        .Range(tableRange).Borders(BordersIndex.InsideHorizontal).LineStyle = LineStyle.Continuous
        .Range(tableRange).Borders(BordersIndex.InsideVertical).LineStyle = LineStyle.Continuous
        .Range(tableTotalsRange).Borders(BordersIndex.EdgeTop).LineStyle = LineStyle.Continuous


        With .PageSetup
          ' Fits all columns to one page width while letting the height run over as many pages as
          ' needed, with the header row repeated on every page.
          .PrintArea = "A1:" & GetSpreadsheetLetters(UBound(ArrayPassed, 2)) & Format(UBound(ArrayPassed, 1) + 1, "0")
          .PrintTitleRows = "$1:$1"
          .Orientation = PageOrientation.Landscape
          .Zoom = 100
          .FitToPagesWide = 1
          .FitToPagesTall = 0
        End With
      End With
      ' Errors in the optional sheets are reported here, so the workbook is still saved and
      ' opened.
      Try
        ' columnNames must then hold one row with as many entries as the header width.
        If exportIntColumnNames = True Then
          With sheet
            ' Inserting a row shifts the formatted table down, so headerRange ("A1:…1") now points
            ' at the empty new row, which receives the internal column names above the shown
            ' captions.
            .Range(0, 0, 0, 0).EntireRow.Insert()
            .Range(headerRange).Value = columnNames
            wb.Names.Add("pmreport_default", "=" & sheet.Name & "!$A$1")
            ' A second insert puts a marker row on top, so the internal-name row ends up as row 2
            ' and the captions as row 3.
            .Range(0, 0, 0, 0).EntireRow.Insert()
            .Range("A1").Value = "pmreport(standard,default)"
          End With
          PasteFilterWorksheet(wb)

          PasteBalanceWorksheet(wb)
        End If
        ' include the current tree configuration
        If Not String.IsNullOrEmpty(selectCommand) Then
          FillSheet(wb.Worksheets("Tree"), selectCommand)
        ElseIf wb.Worksheets("Tree") IsNot Nothing Then
          wb.Worksheets("Tree").Delete()
        End If

      Catch ex As Exception
        HandleGeneralError(ex, True, "")
      End Try

      ' Makes the data sheet the active sheet when the file opens.
      sheet.Select()

      wb.Save()
      wb.Close()

      ' Opens the saved temp copy with whatever application the shell associates with its
      ' extension.
      Process.Start(tmpBasePath)
    Catch ex As Exception
      HandleGeneralError(ex, True, "")
    End Try
  End Sub

  ''' <summary>
  ''' Reuses the sheet (clearing it) or creates it. It then copies the range that
  ''' PMDesc.GetDisplayRef gives for the view, from the cfgWBook sheet named after the view, to the
  ''' same address. Formats, values and formulas are copied in three passes.
  ''' </summary>
  Friend Sub PasteViewToWorksheet(ByVal wbk As IWorkbook, ByVal view As ProMoPlus.Apps.PMDescriptor.ViewModeE, ByVal sheetName As String)
    Dim wsh As IWorksheet

    wsh = wbk.Worksheets(sheetName)
    If wsh IsNot Nothing Then
      wbk.Worksheets(sheetName).Range.Clear()
    Else
      wsh = wbk.Worksheets.Add()
      wsh.Name = sheetName
    End If
    Dim rng As IRange = cfgWBook.Worksheets(view.ToString()).Range(PMDesc.GetDisplayRef(view))
    Dim target As IRange = wsh.Range(PMDesc.GetDisplayRef(view))

    rng.Copy(target, PasteType.Formats, PasteOperation.None, False, False)
    rng.Copy(target, PasteType.Values, PasteOperation.None, False, False)
    rng.Copy(target, PasteType.Formulas, PasteOperation.None, False, False)

    ' Row index RowCount relative to target is the first row below the copied block. The filter
    ' name goes there, and the login with the current time goes in the row after it.
    target.Range(target.RowCount, 0).Value = Outl.FilterName
    target.Range(target.RowCount + 1, 0).Value = UserSettings.ConnectLogin & ", " & Date.Now
  End Sub

  ''' <summary>
  ''' Runs selectCmd on MasterConMgr into a DataTable and writes it to the sheet. Failures are
  ''' reported here and not rethrown, so the caller carries on.
  ''' </summary>
  Private Sub FillSheet(ByVal sh As IWorksheet, ByVal selectCmd As String)
    Try
      Dim table As New DataTable()
      Using con As ConnectionManager = MasterConMgr
        con.OpenConnection()
        Using cmd As Common.DbCommand = con.CreateCommand(selectCmd)
          Using da As Common.DbDataAdapter = MasterConMgr.CreateDataAdapter()
            da.SelectCommand = cmd
            da.Fill(table)
          End Using
        End Using
      End Using
      LoadDataSet(sh, table)
    Catch ex As Exception
      HandleGeneralError(ex, True, "")
    End Try
  End Sub

  ''' <summary>
  ''' An empty table leaves the sheet untouched. Otherwise rows go from the second row down, leaving
  ''' row 1 as it was. For example, 3 rows × 4 columns fill A2:D4 as text.
  ''' </summary>
  Private Sub LoadDataSet(ByVal sheet As IWorksheet, ByVal table As DataTable)
    Dim FromRecord, FromField As Integer
    Dim dataArray(,) As Object
    Dim rangeToPaste As IRange
    Try
      If table.Rows.Count = 0 Then Exit Sub
      ReDim dataArray(table.Rows.Count - 1, table.Columns.Count - 1)
      For FromRecord = 0 To table.Rows.Count - 1
        For FromField = 0 To table.Columns.Count - 1
          dataArray(FromRecord, FromField) = table.Rows(FromRecord)(FromField)
        Next FromField
      Next FromRecord
      rangeToPaste = sheet.Range(1, 0, table.Rows.Count, table.Columns.Count - 1)
      rangeToPaste.NumberFormat = "@"
      rangeToPaste.Value = dataArray
    Catch ex As Exception
      HandleGeneralError(ex, True, "")
    End Try
  End Sub

  ''' <summary>
  ''' Builds the Excel export from a ColumnDragDataGrid whose DataSource must be a DataView. The
  ''' table is copied so that removing and reordering columns does not change the grid's own data.
  ''' </summary>
  Friend Sub CSVExport(ByVal reportName As String, ByVal dg As ColumnDragDataGrid.ColumnDragDataGrid, ByVal selectCommand As String, ByVal exportIntColumnNames As Boolean, ByVal exportHeaderOnly As Boolean)
    Try

      Dim dt As DataTable = CType(dg.DataSource, DataView).Table.Copy
      Dim dca(dt.Columns.Count - 1) As DataColumn
      ' Columns are iterated over this snapshot because removing them while enumerating dt.Columns
      ' would break the loop.
      dt.Columns.CopyTo(dca, 0)
      For Each col As DataColumn In dca
        ' "whoown" is always kept, even when the grid has no visible style for it. Other columns
        ' without a style, or with width 0, are dropped, and the rest take the grid's header text
        ' as caption.
        If col.ColumnName <> "whoown" Then
          If dg.IndexByName(col.ColumnName) = -1 OrElse dg.TableStyles(0).GridColumnStyles(dg.IndexByName(col.ColumnName)).Width = 0 Then
            dt.Columns.Remove(col.ColumnName)
          Else
            col.Caption = dg.TableStyles(0).GridColumnStyles(dg.IndexByName(col.ColumnName)).HeaderText
          End If
        End If
      Next

      ' Visible columns move to the front in grid order. A zero-width column still present (only
      ' "whoown") is pushed to the end.
      Dim ctr As Integer = 0
      For Each gc As DataGridColumnStyle In dg.TableStyles(0).GridColumnStyles
        If dt.Columns.Contains(gc.MappingName) Then
          If gc.Width > 0 Then
            dt.Columns(gc.MappingName).SetOrdinal(ctr)
            ctr += 1
          Else
            dt.Columns(gc.MappingName).SetOrdinal(dt.Columns.Count - 1)
          End If
        End If
      Next
      Dim rows As Integer, numcols As Integer, ctr1 As Integer, ctr2 As Integer
      Dim s(,) As Object
      Dim columnNames(,) As String

      ' ReDim s(rows, …) gives rows + 1 rows, with row 0 as the header. A header-only export
      ' therefore has one empty data row.
      If exportHeaderOnly = True Then
        rows = 1
      Else
        rows = dt.Rows.Count
      End If
      numcols = dt.Columns.Count
      ReDim s(rows, numcols - 1)
      ReDim columnNames(0, numcols - 1)

      For ctr2 = 0 To numcols - 1
        ' Caption becomes the header cell and columnNames gets the internal name. "Lnumber" in any
        ' case maps to "number", and other columns not in the fixed list are resolved through
        ' PMDesc.GetPMColumnNameByAlias.
        If dt.Columns(ctr2).ColumnName.Equals("Lnumber", StringComparison.OrdinalIgnoreCase) Then
          s(0, ctr2) = dt.Columns(ctr2).Caption
          columnNames(0, ctr2) = "number"
        ElseIf dt.Columns(ctr2).ColumnName = "whoown" Then
          s(0, ctr2) = PMDesc.PMInternalColumns("xlreports.whoown").ShownFieldName
          columnNames(0, ctr2) = "whoown"
        ElseIf dt.Columns(ctr2).ColumnName = "ltlabel" Then
          s(0, ctr2) = dt.Columns(ctr2).Caption
          columnNames(0, ctr2) = "ltlabel"
        Else
          Select Case dt.Columns(ctr2).ColumnName
            Case "whoown", "number", "creationdate", "lastqdvpath", "lastchguser", "lastchgdate", "projectid", "projectver", "projectver_letter", "isactive", "project_creationdate"
              s(0, ctr2) = dt.Columns(ctr2).Caption
              columnNames(0, ctr2) = dt.Columns(ctr2).ColumnName
            Case Else
              s(0, ctr2) = dt.Columns(ctr2).Caption
              columnNames(0, ctr2) = PMDesc.GetPMColumnNameByAlias(dt.Columns(ctr2).ColumnName).ColumnName
          End Select
        End If
      Next ctr2

      If exportHeaderOnly = False Then
        Dim dv As DataView = dt.DefaultView
        Dim sort As String = (CType(dg.DataSource, DataView)).Sort

        ' The grid's sort is applied only if the sanitized sort column still exists in the copy. A
        ' sort on a removed column is ignored.
        If dt.Columns.Contains(ProMoPlus.Apps.PMDescriptor.SanitizeColumnName(sort)) Then dv.Sort = sort
        For ctr1 = 0 To rows - 1
          For ctr2 = 0 To numcols - 1
            s(ctr1 + 1, ctr2) = dv(ctr1)(ctr2)
          Next ctr2
        Next ctr1
      End If

      ExportToExcel(reportName, s, selectCommand, exportIntColumnNames, columnNames)
    Catch eX As Exception
      ' Shows the localized export-error text with the exception message, then logs through
      ' HandleGeneralError.
      MsgBox(My.Resources.Resources.ErreurDExport & vbCrLf & vbCrLf & eX.Message, MsgBoxStyle.Critical, "")
      HandleGeneralError(eX, False, "")
    End Try

  End Sub

  ''' <summary>
  ''' Same export for a DevExpress GridView: a column is kept by its Visible flag instead of its
  ''' width, and column order follows VisibleIndex.
  ''' </summary>
  Friend Sub CSVExport(ByVal reportName As String, ByVal dg As DevExpress.XtraGrid.Views.Grid.GridView, ByVal selectCommand As String, ByVal exportIntColumnNames As Boolean, ByVal exportHeaderOnly As Boolean)

    Try

      Dim dt As DataTable = CType(dg.DataSource, DataView).Table.Copy
      Dim dca(dt.Columns.Count - 1) As DataColumn
      dt.Columns.CopyTo(dca, 0)
      For Each col As DataColumn In dca
        If col.ColumnName <> "whoown" Then
          If dg.Columns(col.ColumnName) Is Nothing OrElse dg.Columns(col.ColumnName).Visible = False Then
            dt.Columns.Remove(col.ColumnName)
          Else
            col.Caption = dg.Columns(col.ColumnName).Caption
          End If
        End If
      Next

      Dim ctr As Integer = 0
      For Each gc As DevExpress.XtraGrid.Columns.GridColumn In dg.Columns.OrderBy(Function(c) c.VisibleIndex)
        If dt.Columns.Contains(gc.FieldName) Then
          If gc.Visible = True Then
            dt.Columns(gc.FieldName).SetOrdinal(ctr)
            ctr += 1
          Else
            dt.Columns(gc.FieldName).SetOrdinal(dt.Columns.Count - 1)
          End If
        End If
      Next
      Dim rows As Integer, numcols As Integer, ctr1 As Integer, ctr2 As Integer
      Dim s(,) As Object
      Dim columnNames(,) As String

      If exportHeaderOnly = True Then
        rows = 1
      Else
        rows = dt.Rows.Count
      End If
      numcols = dt.Columns.Count
      ReDim s(rows, numcols - 1)
      ReDim columnNames(0, numcols - 1)

      For ctr2 = 0 To numcols - 1
        If dt.Columns(ctr2).ColumnName.Equals("Lnumber", StringComparison.OrdinalIgnoreCase) Then
          s(0, ctr2) = dt.Columns(ctr2).Caption
          columnNames(0, ctr2) = "number"
        ElseIf dt.Columns(ctr2).ColumnName = "whoown" Then
          s(0, ctr2) = PMDesc.PMInternalColumns("xlreports.whoown").ShownFieldName
          columnNames(0, ctr2) = "whoown"
        ElseIf dt.Columns(ctr2).ColumnName = "ltlabel" Then
          s(0, ctr2) = dt.Columns(ctr2).Caption
          columnNames(0, ctr2) = "ltlabel"
        Else
          Select Case dt.Columns(ctr2).ColumnName
            Case "whoown", "number", "creationdate", "lastqdvpath", "lastchguser", "lastchgdate", "projectid", "projectver", "projectver_letter", "isactive", "project_creationdate"
              s(0, ctr2) = dt.Columns(ctr2).Caption
              columnNames(0, ctr2) = dt.Columns(ctr2).ColumnName
            Case Else
              s(0, ctr2) = dt.Columns(ctr2).Caption
              columnNames(0, ctr2) = PMDesc.GetPMColumnNameByAlias(dt.Columns(ctr2).ColumnName).ColumnName
          End Select
        End If
      Next ctr2

      If exportHeaderOnly = False Then
        Dim dv As DataView = dt.DefaultView
        Dim sort As String = (CType(dg.DataSource, DataView)).Sort
        If dt.Columns.Contains(ProMoPlus.Apps.PMDescriptor.SanitizeColumnName(sort)) Then dv.Sort = sort
        For ctr1 = 0 To rows - 1
          For ctr2 = 0 To numcols - 1
            s(ctr1 + 1, ctr2) = dv(ctr1)(ctr2)
          Next ctr2
        Next ctr1
      End If
      ExportToExcel(reportName, s, selectCommand, exportIntColumnNames, columnNames)
    Catch eX As Exception
      MsgBox(My.Resources.Resources.ErreurDExport & vbCrLf & vbCrLf & eX.Message, MsgBoxStyle.Critical, "")
      HandleGeneralError(eX, False, "")
    End Try
  End Sub

End Module
