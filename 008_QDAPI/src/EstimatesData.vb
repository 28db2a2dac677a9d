' Keeps a customer spreadsheet, called the "BoQ" workbook, linked to estimate data held in SQLite.
' It imports that workbook, stores it compressed per progress statement in the Environ table,
' reloads it, and writes GetDataFrom... formulas into its cells. Each linked cell's
' sheet-qualified address, built by GetAddress, is recorded in the WBS table. The loaded workbook
' set is cached in CustomerBoQSet, and every time a set is built the four GetDataFrom function
' objects are added to it. AdaptWBSEntries rebuilds the WBS rows by scanning formulas,
' WriteWBSEntry records and highlights one cell, and RemoveWBSFeature clears all of this and drops
' the tables.
Option Strict Off
Option Explicit On

Imports SpreadsheetGear
Imports System.IO
Imports System.Math
Imports System.Data.SQLite
Imports LorsaTro
Imports LorsaTro.Common
Imports Qdv.UserApi
Imports Qdv.CommonApi
Imports System.Globalization

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable



    ''' <summary>
    ''' Turns the feature off: clears task links in Minutes, deletes the current statement's stored
    ''' workbooks and the overhead references, and stores the flag. It then deletes the WBS-view
    ''' formatting, drops the WBS tables, marks the estimate for recording and raises a
    ''' schema-changed event.
    ''' </summary>
    Public Sub RemoveWBSFeature()
        Dim Command = New SQLiteCommand("", EstimateConnection)
        Command.CommandText = "Update Minutes Set TaskInWBS = '' Where TaskInWBS <> ''" 'Here again the trick is to update without taking timestamps into account
        Command.ExecuteNonQuery()

        ' Environ rows are scoped by progress statement, so only the current statement's stored
        ' workbooks are deleted; blobs of other statements stay.
        Command.CommandText = "Delete from Environ Where ProgressStatementItBelongs = " & ProgressStatement & " AND ID = '#WBSBOQ_Formatted#'"
        Command.ExecuteNonQuery()

        Command.CommandText = "Delete from Environ Where ProgressStatementItBelongs = " & ProgressStatement & " AND ID = '#ORIGINALBOQ#'"
        Command.ExecuteNonQuery()

        RemoveAllOverheadToBoQRefs()

        WBSFeature1 = False
        ' The private-variable permission is opened only around this single SetInformation call;
        ' CInt(False) stores 0.
        AllowWritingPrivateVariables = True
        SetInformation("#WBSFeature#", CInt(WBSFeature1), "", False, True)
        AllowWritingPrivateVariables = False

        SQLiteExecNonQuery("Delete From MinColsFormatting Where ViewedWhere = " & MinuteColumnsFormatting.FormattingView.WBS, Command)

        ' IF EXISTS keeps these statements from failing when the tables are already gone, for
        ' example on a second call.
        Command.CommandText = "DROP TABLE IF EXISTS WBS"
        Command.ExecuteNonQuery()

        Command.CommandText = "DROP TABLE IF EXISTS DataMinutesWBSAll"
        Command.ExecuteNonQuery()

        mustrecord = True

        RaiseDbaseChangedEvent(WhatIsChanged.MinutesFieldsSchema, "", 0)
    End Sub


    ''' <summary>
    ''' The file is first opened alone only to validate it. If it is unreadable, or has more than
    ''' one sheet below the Advanced edition, a warning is shown and Nothing is returned, with
    ''' CustomerBoQSet left untouched. Otherwise the original file is saved and reopened in a new
    ''' set that replaces CustomerBoQSet. WBS rows are then rebuilt, and the compressed copy is
    ''' stored.
    ''' </summary>
    Public Function ImportCustomerBoQ(ByVal FileName As String) As IWorkbookSet
        ' The application's culture is used so values and formulas are read the way the user
        ' interface expects.
        Dim MyCultureInfo = New System.Globalization.CultureInfo(My.Application.Culture.Name)
        Try
            Dim tmp = SpreadsheetGear.Factory.GetWorkbook(FileName, MyCultureInfo)
            If tmp.Worksheets.Count > 1 AndAlso LocalFileEdition < LicenseVersion.QDV7Versions.QDV7Advanced Then
                Common.MyMsgBoxForAPI(My.Resources.Resources.Only1SheetAllowed, MsgBoxStyle.Exclamation, My.Resources.Resources.WarningX, Nothing)
                Return Nothing
            End If
        Catch ex As Exception
            Common.MyMsgBoxForAPI(My.Resources.Resources.CannotImportWorkbook, MsgBoxStyle.Exclamation, My.Resources.Resources.WarningX, Nothing)
            Return Nothing
        End Try

        SaveOriginalCustomerBoQ(FileName)
        CustomerBoQSet = SpreadsheetGear.Factory.GetWorkbookSet(MyCultureInfo)
        Dim WB = CustomerBoQSet.Workbooks.Open(FileName)
        ' Gives the workbook the same fixed name that GetCustomerBoQs gives it on reload,
        ' independent of the file path.
        WB.FullName = "BoQ"
        CustomerBoQSet.ReferenceStyle = ReferenceStyle.A1
        ' The extension test is case-insensitive through ToUpper, so ".xlsx" and ".XLSX" both
        ' qualify.
        If Path.GetExtension(FileName).ToUpper = ".XLSX" Then
            CommonFunctions.RemoveImageBordersCauseSGBug(WB)
        End If
        ' With manual calculation and no calculate-before-save, the custom functions are not
        ' evaluated while the workbook is edited or serialized.
        CustomerBoQSet.BackgroundCalculation = False
        CustomerBoQSet.Calculation = SpreadsheetGear.Calculation.Manual
        CustomerBoQSet.CalculateBeforeSave = False

        ' The formulas written by AddMinuteToBoQRef, AddWBSToBoQRef and AddOverheadToBoQRef call
        ' these functions by name, so they must be registered on every set that holds the
        ' workbook.
        CustomerBoQSet.Add(New GetDataFromMinute(Me, False))

        CustomerBoQSet.Add(New GetDataFromWBS(Me))

        CustomerBoQSet.Add(New GetDataFromWBSExtended(Me, False))

        CustomerBoQSet.Add(New GetDataFromOverhead(Me))

        ' AdaptWBSEntries reads CustomerBoQSet, so it must run after the field is assigned above.
        AdaptWBSEntries()

        SaveCustomerBoQs()
        Return CustomerBoQSet
    End Function

    ''' <summary>
    ''' Serializes the first workbook of the given set (default CustomerBoQSet) and stores it
    ''' compressed under "#WBSBOQ_Formatted#" for the given statement (default the current one).
    ''' Nothing is stored when the feature is off or the set is Nothing or empty.
    ''' </summary>
    Public Sub SaveCustomerBoQs(Optional ByVal Customerboqset As IWorkbookSet = Nothing, Optional ProgressStatement As Integer = -1)
        If Customerboqset Is Nothing Then Customerboqset = Me.CustomerBoQSet
        If ProgressStatement = -1 Then ProgressStatement = Me.ProgressStatement
        ' Operators are evaluated left to right, so Workbooks.Count is only read when the set is
        ' not Nothing.
        If WBSFeature1 And Customerboqset IsNot Nothing AndAlso Customerboqset.Workbooks.Count >= 1 Then
            Dim Blobbed As Byte()
            Dim CompressedBoQ As Byte()
            Dim MustUseXLSX As Boolean = False
            ' The Excel8 format holds at most 256 columns and 65536 rows, so a used range that
            ' reaches past either limit on any sheet forces OpenXML. Example: a range starting at
            ' column 200 with 60 columns gives 260 > 256.
            For Each ws As IWorksheet In Customerboqset.Workbooks(0).Worksheets
                If ws.UsedRange.Column + ws.UsedRange.ColumnCount > 256 Then
                    MustUseXLSX = True
                End If
                If ws.UsedRange.Row + ws.UsedRange.RowCount > 65536 Then
                    MustUseXLSX = True
                End If
            Next
            If MustUseXLSX Then
                Blobbed = Customerboqset.Workbooks(0).SaveToMemory(FileFormat.OpenXMLWorkbook)
            Else
                Blobbed = Customerboqset.Workbooks(0).SaveToMemory(FileFormat.Excel8)
                ' The Excel8 bytes are test-reopened in a throwaway set; if that throws, the
                ' workbook is saved again as OpenXML instead.
                Try
                    Dim tmpws = SpreadsheetGear.Factory.GetWorkbookSet()
                    tmpws.Workbooks.OpenFromMemory(Blobbed)
                Catch ex As Exception
                    Blobbed = Customerboqset.Workbooks(0).SaveToMemory(FileFormat.OpenXMLWorkbook)
                End Try
            End If

            ' GetCustomerBoQs reverses this with InflateByteArray before opening the bytes.
            CompressedBoQ = MyAPI.CompressByteArray(Blobbed, "MyName")
            SaveBlobToEnviron("#WBSBOQ_Formatted#", CompressedBoQ, ProgressStatement, False)
        End If
    End Sub

    ''' <summary>
    ''' To be used only on opening tender after a few tests.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub AdaptWBSEntries()
        ' Rebuilds the current statement's WBS rows from CustomerBoQSet, which must already be
        ' set. All rows are deleted first. Then every used cell in every sheet of the first
        ' workbook whose formula contains "GetDataFrom" is highlighted and has its address
        ' inserted.
        Dim Command = New SQLiteCommand("", EstimateConnection)
        ' Screen updates are suspended for the whole scan, and the Finally block re-enables them
        ' even if a sheet throws.
        CustomerBoQSet.BeginUpdate()
        Try
            Command.CommandText = "Delete From WBS Where ProgressStatementItBelongs = " & ProgressStatement
            Command.ExecuteNonQuery()

            For Each ws As IWorksheet In CustomerBoQSet.Workbooks(0).Worksheets
                ' The protection state is remembered before unprotecting with an empty password so
                ' the highlight can be applied. The inner Finally re-protects only sheets that
                ' were protected.
                Dim [Protected] As Boolean = ws.ProtectContents
                ws.Unprotect("")
                Try
                    For Each cell As IRange In ws.UsedRange.Cells()
                        If cell.HasFormula AndAlso cell.Formula.Contains("GetDataFrom") Then
                            cell.MergeArea.Interior.Color = Colors.LightBlue
                            cell.MergeArea.Borders.LineStyle = LineStyle.Continuous
                            cell.MergeArea.Borders.Weight = BorderWeight.Medium
                            cell.MergeArea.Borders.Color = Colors.Red
                            ' Single quotes are doubled because the address, which may begin with
                            ' a quoted sheet name, is spliced into an SQL literal.
                            Dim Adress = GetAddress(cell).Replace("'", "''")
                            ' No Origin is given here, whereas WriteWBSEntry writes Origin 3.
                            Command.CommandText = "Insert Into WBS (TextInWBS, ProgressStatementItBelongs) Values('" & Adress & "'," & ProgressStatement & ")"
                            Command.ExecuteNonQuery()
                        End If
                    Next
                Finally
                    If [Protected] Then
                        ws.Protect("")
                    End If
                End Try
            Next
        Finally
            CustomerBoQSet.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' The scan runs only when the current statement has no WBS rows at all; existing rows are
    ''' never rebuilt here.
    ''' </summary>
    Public Sub CreateWBSEntriesIfNoneExists()
        Dim Command = New SQLiteCommand("Select count(*) from WBS where ProgressStatementItBelongs = " & ProgressStatement, EstimateConnection)
        Dim Nben = CInt(Command.ExecuteScalar)
        Command.Dispose()
        If Nben = 0 Then
            AdaptWBSEntries()
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when the feature is off. The cached set is returned unless forced is set or
    ''' a specific statement is asked for. Otherwise a new set is built from the stored blob, or
    ''' from an empty workbook when there is none. Only a request for the current statement (-1)
    ''' replaces the cache, so loading another statement's workbook leaves CustomerBoQSet unchanged.
    ''' </summary>
    Public Function GetCustomerBoQs(Optional ByVal forced As Boolean = False, Optional ByVal ProgressStatement As Integer = -1) As IWorkbookSet
        If WBSFeature1 = False Then Return Nothing
        If CustomerBoQSet IsNot Nothing And forced = False And ProgressStatement = -1 Then Return CustomerBoQSet
        Dim TmpWb = SpreadsheetGear.Factory.GetWorkbookSet(New System.Globalization.CultureInfo(My.Application.Culture.Name))
        ' ProgressStatement is passed on as received, including -1; this method does not
        ' substitute Me.ProgressStatement.
        Dim WBSBoQ = GetBlobFromEnviron("#WBSBOQ_Formatted#", ProgressStatement, False)
        If WBSBoQ Is Nothing Then
            Dim W = TmpWb.Workbooks.Add
            ' From the Advanced edition on, two extra sheets are added, matching the multi-sheet
            ' limit enforced at import.
            If LocalFileEdition >= LicenseVersion.QDV7Versions.QDV7Advanced Then
                W.Worksheets.Add()
                W.Worksheets.Add()
            End If
        Else
            Dim Bl = MyAPI.InflateByteArray(WBSBoQ)
            Try
                TmpWb.Workbooks.OpenFromMemory(Bl)
            Catch ex As Exception
                Common.MyMsgBoxForAPI(String.Format(My.Resources.Resources.BoQIsCorrupted, vbCrLf), MsgBoxStyle.Critical, My.Resources.Resources.ErrorSimple, Nothing)
                Return Nothing
            End Try
        End If
        ' The same fixed name and the same function registrations as at import are applied, so
        ' stored formulas resolve after reload.
        TmpWb.Workbooks(0).FullName = "BoQ"
        TmpWb.Calculation = SpreadsheetGear.Calculation.Manual
        TmpWb.CalculateBeforeSave = False
        TmpWb.Add(New GetDataFromMinute(Me, False))
        TmpWb.Add(New GetDataFromWBS(Me))
        TmpWb.Add(New GetDataFromWBSExtended(Me, False))
        TmpWb.Add(New GetDataFromOverhead(Me))

        If ProgressStatement = -1 Then CustomerBoQSet = TmpWb
        Return TmpWb
    End Function

    ''' <summary>
    ''' Records one cell address with Origin 3 for the given statement (default current), highlights
    ''' its merge area and flags the customer workbook for refresh. "Insert Or Replace" lets SQLite
    ''' replace a conflicting row instead of failing on a unique constraint.
    ''' </summary>
    Public Function WriteWBSEntry(ByVal CellInBoQ As SpreadsheetGear.IRange, Optional ByVal ProgressStatement As Integer = -1) As Boolean
        ' Nothing converts to False for a Boolean result, so callers get False when the feature is
        ' off.
        If Me.WBSFeature1 = False Then Return Nothing
        If ProgressStatement = -1 Then ProgressStatement = Me.ProgressStatement

        Dim Adress = GetAddress(CellInBoQ).Replace("'", "''")
        Dim Command As New SQLiteCommand("", EstimateConnection)

        Dim CommandText = "Insert Or Replace Into WBS (ProgressStatementItBelongs, TextInWBS, Origin) Values (" & ProgressStatement & ",'" & Adress & "', 3)"
        Command.CommandText = CommandText
        Command.ExecuteNonQuery()

        ' This is the same highlight that AdaptWBSEntries applies, so cells linked one at a time
        ' look like those found by a scan.
        CellInBoQ.MergeArea.Interior.Color = Colors.LightBlue
        CellInBoQ.MergeArea.Borders.LineStyle = LineStyle.Continuous
        CellInBoQ.MergeArea.Borders.Weight = BorderWeight.Medium
        CellInBoQ.MergeArea.Borders.Color = Colors.Red

        MustReFreshCustomerBoQ = True
        Return True
    End Function

    ''' <summary>
    ''' Check if a cell in wbs has been set. Origin Cell not yet determined.
    ''' </summary>
    ''' <param name="Cell"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function HasWBSEntry(ByVal Cell As SpreadsheetGear.IRange) As Boolean
        ' The address is escaped the same way as when it was stored, so the text comparison
        ' matches. Rows with Origin 4 are ignored, and a null or zero count gives False.
        Dim Address = GetAddress(Cell).Replace("'", "''")
        Dim C3 As New SQLiteCommand("Select count(*) from WBS Where ProgressStatementItBelongs = " & ProgressStatement _
                                    & " AND TextInWBS = '" & Address & "' AND Origin <> 4", EstimateConnection)
        Dim tmp = C3.ExecuteScalar
        If tmp Is Nothing OrElse IsDBNull(tmp) OrElse CType(tmp, Integer) = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Reads the task index from the text in column 0 of the cell's row, and the column key from
    ''' row index 1 of the cell's column. Example: a cell at row 10, column 5 uses Cells(10,0) and
    ''' Cells(1,5). Option Strict Off lets the Value convert implicitly to Integer.
    ''' </summary>
    Public Function AddWBSToBoQRef(ByVal CellInWBS As SpreadsheetGear.IRange, ByVal CellInBoQ As SpreadsheetGear.IRange) As Boolean
        If Me.WBSFeature1 = False Then Return Nothing
        Dim Tascindex As String = CellInWBS.Worksheet.Cells(CellInWBS.Row, 0).Text
        Dim ColumnIndex As Integer = CellInWBS.Worksheet.Cells(1, CellInWBS.Column).Value
        Return AddWBSToBoQRef(Tascindex, ColumnIndex, CellInBoQ)
    End Function

    ''' <summary>
    ''' A cell formatted as Text would hold the formula as literal text, so it is switched to
    ''' General first. A General alignment becomes Left so the result keeps the placement the text
    ''' had.
    ''' </summary>
    Public Sub WriteFormulaInBoQ(ByVal CellInBoQ As SpreadsheetGear.IRange, ByVal formula As String)
        If CellInBoQ.NumberFormatType = NumberFormatType.Text Then
            CellInBoQ.NumberFormat = "General"
            If CellInBoQ.HorizontalAlignment = HAlign.General Then CellInBoQ.HorizontalAlignment = HAlign.Left
        End If
        CellInBoQ.Formula = formula
    End Sub

    ''' <summary>
    ''' Validates the 24-character task index and looks up its BoQGuid for the statement. If the
    ''' guid is empty, EnsureBoQGuids is called and the lookup runs once more. The method then
    ''' writes =GetDataFromWBS(guid, key) into the cell and records the cell through WriteWBSEntry.
    ''' </summary>
    Public Function AddWBSToBoQRef(ByVal TaskIndex As String, ByVal ColumnKey As Integer, ByVal CellInBoQ As SpreadsheetGear.IRange, Optional ByVal ProgressStatement As Integer = -1) As Boolean
        If Me.WBSFeature1 = False Then Return Nothing
        Dim CancelTemporaryBoQend As Boolean = False
        ' Only when the caller omits the statement does the cell's previous reference get removed
        ' through RemoveBoQReference.
        If ProgressStatement = -1 Then
            ProgressStatement = Me.ProgressStatement
            CancelTemporaryBoQend = True
        End If
        ' A wrong length and an index not found in BoQ both raise BoQHexIndexInvalid.
        If TaskIndex Is Nothing OrElse TaskIndex.Length <> 24 Then
            Throw New QDAPIException(Common.ErrNumbers.BoQHexIndexInvalid, "")
        End If
        Dim BoQGuid As String = ""
        For I As Integer = 1 To 2
            Dim Command As New SQLiteCommand("Select RowID, BoQIsAMinute, BoQGuid from BoQ Where BOQHexIndex = @TaskIndex AND ProgressStatementItBelongs = " & ProgressStatement, EstimateConnection)
            Command.Parameters.AddWithValue("@TaskIndex", TaskIndex)
            Dim DataAdapter = New SQLiteDataAdapter(Command)
            Dim tbl = New DataTable
            DataAdapter.Fill(tbl)
            If tbl.Rows.Count = 0 Then
                Throw New QDAPIException(Common.ErrNumbers.BoQHexIndexInvalid, "")
            End If
            Dim RowID = CLng(tbl.Rows(0)(0))
            BoQGuid = CStr(tbl.Rows(0)(2))

            If BoQGuid <> "" Then Exit For
            EnsureBoQGuids()
        Next

        If CancelTemporaryBoQend Then RemoveBoQReference(CellInBoQ)
        ' Arguments are separated with ListSeparator so the formula parses under the set's
        ' culture. Example: with ";" and key 7 this gives =GetDataFromWBS("<guid>";"7"), with the
        ' key quoted as text.
        Dim formula = String.Format("=GetDataFromWBS(""{0}""" & Common.ListSeparator & """{1}"")", BoQGuid, ColumnKey)
        WriteFormulaInBoQ(CellInBoQ, formula)
        mustrecord = True
        RaiseDbaseChangedEvent(WhatIsChanged.UndefinedData, "", 0)

        Return WriteWBSEntry(CellInBoQ, ProgressStatement)
    End Function

    ''' <summary>
    ''' Joins Minutes to BoQ on TaskIndex = BoQLinkedToParent for the hex index and line number.
    ''' Exactly one row is required; otherwise it returns False without writing anything. When a
    ''' guid is missing, EnsureBoQGuids and EnsureMinuteGuids are called and the lookup is retried
    ''' once. The feature flag is checked only inside the final WriteWBSEntry call, after the
    ''' formula is already in the cell.
    ''' </summary>
    Public Function AddMinuteToBoQRef(ByVal Taskindex As String, ByVal LineNumber As Integer, ByVal ColumnIdToSum As String,
                                   ByVal UseTreeQuantities As Boolean, ByVal UseOptions As Boolean, ByVal ShowGrouped As Boolean,
                                   ByVal CellInBoQ As SpreadsheetGear.IRange) As Boolean
        Dim Command As SQLiteCommand
        Dim DataAdapter As SQLiteDataAdapter
        Dim tbl As DataTable
        Dim Guid = ""
        Dim BoQGuid = ""

        Dim BoQTaskindex = ""
        For I As Integer = 0 To 1
            Command = New SQLiteCommand("Select Guid, BoQGuid, TaskIndex From Minutes m Inner Join BoQ b On m.TaskIndex = b.BoQLinkedToParent Where m.ProgressStatementItBelongs = " & ProgressStatement & _
                                        " AND b.ProgressStatementItBelongs = " & ProgressStatement & " AND b.BoQHexindex = @Taskindex AND m.LineNumber = " & LineNumber, EstimateConnection)
            Command.Parameters.AddWithValue("@Taskindex", Taskindex)
            DataAdapter = New SQLiteDataAdapter(Command)
            tbl = New DataTable
            DataAdapter.Fill(tbl)
            If tbl.Rows.Count <> 1 Then Return False
            Guid = CStr(tbl.Rows(0)(0))
            BoQGuid = CStr(tbl.Rows(0)(1))
            BoQTaskindex = CStr(tbl.Rows(0)(2))
            If Guid <> "" AndAlso BoQGuid <> "" Then Exit For
            EnsureBoQGuids()
            EnsureMinuteGuids()
        Next

        ' A seventh argument, BoQGuid, is added only when the task index equals the linked
        ' TaskIndex and CheckIfParent holds. Example with ",":
        ' =GetDataFromMinute("Guid","<guid>","<col>",True,False,True,"<boqguid>"); the first
        ' argument is the literal text "Guid" and the booleans are unquoted.
        If Taskindex = BoQTaskindex AndAlso CheckIfParent(Taskindex, 0) Then
            Dim formula = String.Format("=GetDataFromMinute(""{0}""" & Common.ListSeparator & """{1}""" & Common.ListSeparator & """{2}""" & Common.ListSeparator & "{3}" & Common.ListSeparator & "{4}" & Common.ListSeparator & "{5}" & Common.ListSeparator & """{6}"")", "Guid", Guid, ColumnIdToSum, UseTreeQuantities.ToString, UseOptions.ToString, ShowGrouped.ToString, BoQGuid)
            WriteFormulaInBoQ(CellInBoQ, formula)
        Else
            Dim formula = String.Format("=GetDataFromMinute(""{0}""" & Common.ListSeparator & """{1}""" & Common.ListSeparator & """{2}""" & Common.ListSeparator & "{3}" & Common.ListSeparator & "{4}" & Common.ListSeparator & "{5})", "Guid", Guid, ColumnIdToSum, UseTreeQuantities.ToString, UseOptions.ToString, ShowGrouped.ToString)
            WriteFormulaInBoQ(CellInBoQ, formula)
        End If

        ' This overload always records the entry under the current progress statement.
        Return WriteWBSEntry(CellInBoQ)
    End Function

    ''' <summary>
    ''' The Static generator is created once per Estimate instance and reused. Next excludes Max, so
    ''' (1, 90000000) yields 1 to 89999999.
    ''' </summary>
    Public Function GetRandom(ByVal Min As Integer, ByVal Max As Integer) As Integer
        Static Generator As System.Random = New System.Random()
        Return Generator.Next(Min, Max)
    End Function

    ''' <summary>
    ''' Picks an unused name "WBS_" plus eight digits; for example, 4321 gives "WBS_00004321". It
    ''' loops until OverheadWorkbook has no such name. Only after WriteWBSEntry succeeds is the
    ''' formula written, the name defined to point at the overhead cell and the overhead workbook
    ''' saved.
    ''' </summary>
    Public Function AddOverheadToBoQRef(ByVal CellInOverhead As SpreadsheetGear.IRange, ByVal CellInBoQ As SpreadsheetGear.IRange) As Boolean
        If Me.WBSFeature1 = False Then Return Nothing
        Dim tmp As Integer
        Dim S As String : Dim Name As String
        Do
            tmp = GetRandom(1, 90000000)
            S = Format(tmp, "00000000")
            Name = "WBS_" & S
        Loop Until OverheadWorkbook.Names(Name) Is Nothing
        If WriteWBSEntry(CellInBoQ) Then
            Dim formula = String.Format("=GetDataFromOverhead(""{0}"")", Name)
            WriteFormulaInBoQ(CellInBoQ, formula)
            OverheadWorkbook.Names.Add(Name, "=" & GetAddress(CellInOverhead))
            SaveOverheadWorkbook()
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Uses the given key directly as the name. It neither defines that name nor saves the overhead
    ''' workbook, and it sets Formula directly, skipping WriteFormulaInBoQ's text-format handling.
    ''' </summary>
    Friend Function AddOverheadToBoQRef(ByVal KeyInWBS As String, ByVal CellInBoQ As SpreadsheetGear.IRange, ProgressStatement As Integer) As Boolean
        If Me.WBSFeature1 = False Then Return Nothing
        Dim Name As String = KeyInWBS
        If WriteWBSEntry(CellInBoQ, ProgressStatement) Then
            Dim formula = String.Format("=GetDataFromOverhead(""{0}"")", Name)
            CellInBoQ.Formula = formula
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the longest Description among the current statement's Minutes rows with this
    ''' reference, or "" when none match. The parameter is declared with size 8.
    ''' </summary>
    Public Function GetLargestDescriptionForReference(ByVal Reference As String) As String
        Dim Command As New SQLiteCommand("Select Description from Minutes Where ProgressStatementItBelongs = " & ProgressStatement & " AND Reference = @Reference", EstimateConnection)

        Common.AddParameter2Cmd(Command, "@Reference", DbType.String, 8, Reference)

        Dim DataAdapter = New SQLiteDataAdapter(Command)
        Dim tbl = New DataTable
        DataAdapter.Fill(tbl)

        Dim Description = ""
        Dim Max = 0
        If tbl.Rows.Count > 0 Then
            For Each Row As DataRow In tbl.Rows
                ' The strict > keeps the earlier row when two lengths are equal; a DBNull
                ' description counts as "".
                If Row(0).ToString.Length > Max Then
                    Description = Row(0).ToString
                    Max = Row(0).ToString.Length
                End If
            Next
            Return Description
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Uses the top-left cell of the merge area, so every cell of a merged block gives the same
    ''' key. The absolute external A1 address is cut after "]", which removes the workbook part.
    ''' Example: "'[BoQ]My Sheet'!$B$3" becomes "My Sheet'!$B$3", and the lost leading quote is
    ''' added back. "[BoQ]Sheet1!$B$3" becomes "Sheet1!$B$3".
    ''' </summary>
    Public Function GetAddress(ByVal range As IRange) As String
        Dim s = range.MergeArea.Cells(0, 0).GetAddress(True, True, ReferenceStyle.A1, True, Nothing)
        s = s.Substring(s.IndexOf("]") + 1)
        If s.Contains("'!") Then
            s = "'" & s
        End If
        Return s
    End Function

    ''' <summary>
    ''' Opens the stored original in its own set, or a blank workbook when none is stored. It then
    ''' copies every WBS-recorded cell from the customer workbook to the same sheet position and
    ''' cell. Formulas are copied when ForEditing is set and the source has one; values are copied
    ''' otherwise. Corrupted is set when a source sheet index has no counterpart.
    ''' </summary>
    Public Function GetOriginalBoQWorkbook(ByVal ForEditing As Boolean, Optional ByRef Corrupted As Boolean = False) As IWorkbook
        Dim wbSet = SpreadsheetGear.Factory.GetWorkbookSet(New System.Globalization.CultureInfo(My.Application.Culture.Name))
        wbSet.BackgroundCalculation = False
        Dim wb As SpreadsheetGear.IWorkbook = Nothing

        Dim OrigFileName = MyAPI.GetQdvTempFileName("tmp", "QDVtemp_", False)
        Dim ext = GetOriginalCustomerBoQ(OrigFileName, True)
        If ext = "" Then
            wb = wbSet.Workbooks.Add
            If LocalFileEdition >= LicenseVersion.QDV7Versions.QDV7Advanced Then
                wb.Worksheets.Add()
                wb.Worksheets.Add()
            End If
        ElseIf ext.ToLower.EndsWith(".xls") Then
            ' The temp file is renamed to carry the extension reported for the stored original
            ' before it is opened.
            System.IO.File.Move(OrigFileName, OrigFileName.Replace(".tmp", ".xls"))
            OrigFileName = OrigFileName.Replace(".tmp", ".xls")
            wb = wbSet.Workbooks.Open(OrigFileName)
        Else
            System.IO.File.Move(OrigFileName, OrigFileName.Replace(".tmp", ".xlsx"))
            OrigFileName = OrigFileName.Replace(".tmp", ".xlsx")
            wb = wbSet.Workbooks.Open(OrigFileName)
        End If

        Dim Command = New SQLiteCommand("Select TextInWBS from WBS Where ProgressStatementItBelongs = " & ProgressStatement, EstimateConnection)
        Dim DataAdapter = New SQLiteDataAdapter(Command)
        Dim tbl = New DataTable
        DataAdapter.Fill(tbl)
        ' Loads or reuses CustomerBoQSet before AdaptWBSEntries may run, since that method scans
        ' the cached set.
        Dim wbSetBoq = GetCustomerBoQs()
        If tbl.Rows.Count = 0 Then AdaptWBSEntries() : DataAdapter.Fill(tbl)

        Try
            wbSet.BeginUpdate()
            wbSet.Calculation = SpreadsheetGear.Calculation.Manual

            For Each Row As DataRow In tbl.Rows
                ' Only addresses with exactly one "!" are used. Doubled quotes in the sheet part
                ' are undone and the outer quotes trimmed; for example, "'My Sheet'!$B$3" gives
                ' sheet "My Sheet" and cell "$B$3".
                Dim Address = CStr(Row(0)).Split("!"c)
                If Address.Length = 2 Then
                    Address(0) = Address(0).Replace("''", "'")
                    Dim ws = wbSetBoq.Workbooks(0).Worksheets(Address(0).Trim("'"c))
                    If ws IsNot Nothing Then
                        Dim SourceCell = ws.Cells(Address(1))
                        Dim r = SourceCell.Row
                        Dim c = SourceCell.Column
                        ' Sheets are matched by position, not by name, between the customer
                        ' workbook and the original.
                        Dim iOftheSameSheet = CInt(SourceCell.Worksheet.Index)
                        If iOftheSameSheet > wb.Worksheets.Count - 1 Then
                            Corrupted = True
                        ElseIf ForEditing And SourceCell.HasFormula Then
                            wb.Worksheets(iOftheSameSheet).Cells(r, c).Formula = SourceCell.Formula
                        Else
                            wb.Worksheets(iOftheSameSheet).Cells(r, c).Value = SourceCell.Value
                        End If
                    End If
                End If
            Next
        Finally
            ' Automatic calculation is restored in the Finally block, so the returned workbook
            ' recalculates even if copying threw.
            wbSet.Calculation = SpreadsheetGear.Calculation.Automatic
            wbSet.EndUpdate()
        End Try
        Return wb
    End Function

    ''' <summary>
    ''' Returns Nothing when the customer set cannot be obtained. A set holding one workbook gets
    ''' the original (or a blank workbook) opened as its second workbook. Otherwise the existing
    ''' second workbook is returned, so the original is loaded only once per set.
    ''' </summary>
    Private Function AddOriginalBoQToWorkbookset() As SpreadsheetGear.IWorkbook
        Dim wbSet = GetCustomerBoQs()
        If wbSet Is Nothing Then Return Nothing

        Dim wb As SpreadsheetGear.IWorkbook = Nothing
        If wbSet.Workbooks.Count = 1 Then
            Dim OrigFileName = MyAPI.GetQdvTempFileName("tmp", "QDVtemp_", False)
            Dim ext = GetOriginalCustomerBoQ(OrigFileName, True)
            If ext = "" Then
                wb = wbSet.Workbooks.Add
                If LocalFileEdition >= LicenseVersion.QDV7Versions.QDV7Advanced Then
                    wb.Worksheets.Add()
                    wb.Worksheets.Add()
                End If
            ElseIf ext.ToLower.EndsWith(".xls") Then
                System.IO.File.Move(OrigFileName, OrigFileName.Replace(".tmp", ".xls"))
                OrigFileName = OrigFileName.Replace(".tmp", ".xls")
                wb = wbSet.Workbooks.Open(OrigFileName)
            Else
                System.IO.File.Move(OrigFileName, OrigFileName.Replace(".tmp", ".xlsx"))
                OrigFileName = OrigFileName.Replace(".tmp", ".xlsx")
                wb = wbSet.Workbooks.Open(OrigFileName)
            End If
        Else
            wb = wbSet.Workbooks(1)
        End If
        Return wb
    End Function

End Class
End Namespace
