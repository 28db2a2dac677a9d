' Turns optional estimate features on and off: call-off contract mode, the estimate database task,
' the overhead "hat" task, temporary tasks and a WBS sheet in the overhead workbook. Each switch
' writes its flag through SetInformation, with AllowWritingPrivateVariables set to True just
' before and False just after. It then changes the BoQ and minutes rows of the current progress
' statement through SQLite, or edits the overhead workbook through SpreadsheetGear. Most switches
' end by setting a dirty or reload flag (MustReindex, mustrecord, MustReloadOverheadCosts,
' OverheadMustBeSaved) or raising a schema-changed event, so other parts of the estimate rebuild.
' Three tree helpers and a position lookup support the rest.
Imports System.Data.SQLite
Imports System.Windows.Forms
Imports LorsaTro.Data
Imports Stimulsoft.Report
Imports SpreadsheetGear
Imports SpreadsheetGear.Data
Imports Qdv.CommonApi
Imports ChilkatDotNet4
Imports LorsaTro.Common
Imports LorsaTro
Namespace QDAPI
Partial Public Class Estimate : Implements IDisposable

#Region "Get-Set"
    ''' <summary>
    ''' Returns BOQPosOnScreen of the BoQ row with the given hex index in the current progress
    ''' statement. Single quotes are doubled so the value stays inside the SQL literal. If no row
    ''' matches, the reader is closed and QDAPIException 30019 is thrown. If several rows match,
    ''' only the first one read is used.
    ''' </summary>
    Public Function GetPosOnScreen(ByVal hexIndex As String) As Integer
        Dim myReader As SQLiteDataReader = GetReader("SELECT BOQPosOnScreen FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex = '" & Replace(hexIndex, "'", "''") & "'")
        If myReader.HasRows = False Then
            myReader.Close()
            Throw New QDAPIException(30019, "")
        End If
        myReader.Read()
        Dim GlobalCellId As Integer = myReader.GetInt32(myReader.GetOrdinal("BOQPosOnScreen"))
        myReader.Close()
        Return GlobalCellId
    End Function

    ''' <summary>
    ''' Depth-first search by TreeNode.Name that returns the first match, or Nothing. Each root is
    ''' tested before its own subtree, and the next root is only tried when the whole subtree fails.
    ''' The TreeView is passed ByRef but never reassigned.
    ''' </summary>
    Public Function GetNodeFromName(ByRef theTreeView As TreeView, ByVal nodeName As String) As TreeNode
        For Each RootNode As TreeNode In theTreeView.Nodes
            If RootNode.Name = nodeName Then
                Return RootNode
            Else
                Dim Res As TreeNode = GetSubNode(RootNode, nodeName)
                If IsNothing(Res) = False Then
                    Return Res
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Recursive helper for GetNodeFromName that tests each child of parentNode in order. It
    ''' descends into a child only when that child has children of its own. It returns Nothing when
    ''' no node at any depth has the name.
    ''' </summary>
    Private Function GetSubNode(ByVal parentNode As TreeNode, ByVal nodeName As String) As TreeNode
        For Each SubNode As TreeNode In parentNode.Nodes
            If SubNode.Name = nodeName Then
                Return SubNode
            ElseIf SubNode.Nodes.Count > 0 Then
                Dim Res As TreeNode = GetSubNode(SubNode, nodeName)
                If IsNothing(Res) = False Then
                    Return Res
                End If
            End If
        Next
        Return Nothing
    End Function
#End Region

#Region "CallOffContract"
    ''' <summary>
    ''' Switches call-off contract mode. The mode is stored, MustReindex is raised, and the listed
    ''' modes reset the five BoQCoCValue columns of the current progress statement to 1. PerFamily
    ''' then adds the COC_FAMILY overhead column and lays out its sheet. Every other mode removes
    ''' COC_FAMILY. The method always finishes with AdaptPositionOfFields.
    ''' </summary>
    Public Sub CreateCallOffContract(ByVal Mode As IdiqModeKind)
        _IdiqMode = Mode
        AllowWritingPrivateVariables = True
        SetInformation("#CocMode#", IdiqMode, "", False, True)
        AllowWritingPrivateVariables = False
        MustReindex = True
        Dim Command As New SQLiteCommand("", EstimateConnection)
        Select Case Mode
            ' Only these three modes reset the coefficients; any other IdiqModeKind leaves the
            ' stored CoC values as they are.
            Case IdiqModeKind.NoIdiq, IdiqModeKind.WholeEstimate, IdiqModeKind.PerFamily
                Command.CommandText = "Update BoQ Set BOQCoCValue00 = 1, BOQCoCValue01 = 1, BOQCoCValue02 = 1, BOQCoCValue03 = 1, BOQCoCValue04 = 1 Where ProgressStatementItBelongs = " & ProgressStatement
                Command.ExecuteNonQuery()
        End Select
        If Mode = IdiqModeKind.PerFamily Then
            ' COC_FAMILY is a text input column stored in TextValue of the extended minutes data,
            ' with allowed and entry rules taken from AllowedByVm and behaving as an overhead
            ' column.
            Dim CoCFamilyC As New ColumnDefiner
            CoCFamilyC.InitAll(MyAPI)
            CoCFamilyC.ColumnId = "COC_FAMILY"
            CoCFamilyC.ShownFieldName = My.Resources.CoCFamily
            CoCFamilyC.ListBox = ListBoxConst.ListBoxInput
            CoCFamilyC.FieldFormat = FieldFormat.Lib
            CoCFamilyC.NumberFormat = "@"
            CoCFamilyC.AllowedDef = AllowedByVm
            CoCFamilyC.AllowEntryDef = AllowedByVm
            CoCFamilyC.HAlign = ColumnHalign.TextAlign
            CoCFamilyC.UseWhat = UseWhatEnum.Text
            CoCFamilyC.HardColumnName = "TextValue"
            CoCFamilyC.FromWhichTable = FromWhichTableEnum.DataMinutesExtended
            CoCFamilyC._SumGroupsKind = SumGroupsKindEnum.TypedFormula
            CoCFamilyC.FieldBehavior = FieldBehaviorEnum.OverheadColumn
            Dim NewColumns As New Dictionary(Of String, ColumnDefiner)
            NewColumns.Add(CoCFamilyC.ColumnId, CoCFamilyC)
            FieldsAdd(NewColumns)
            ' Inserts the COC_FAMILY return-data column and its free columns into the overhead
            ' workbook. The sheet edited below is then found by the "COC_FAMILY" marker in IV4.
            OvHInsertColumnsAndSets("COC_FAMILY", KindOfColumns.ReturnDataColumn, 2, 1, Nothing)
            OvHInsertColumnsAndSets("COC_FAMILY", KindOfColumns.FreeColumn, 3, 7, Nothing)
            Dim OverheadSheet As IWorksheet = Nothing
            For Each W As IWorksheet In Me.GetOverheadWorkbook.Worksheets
                If W.Cells("IV4").Text = "COC_FAMILY" Then
                    OverheadSheet = W
                    Exit For
                End If
            Next
            If IsNothing(OverheadSheet) = False Then
                ' The sheet is unprotected with an empty password for the edits and protected
                ' again at the end.
                OverheadSheet.Unprotect("")
                Dim TheLastRow As Integer = GetLastRow(OverheadSheet)
                Dim TheNbOfRows As Integer = GetNbOfRows(OverheadSheet)
                ' CoCFamilyC is reused here to hold the definer of LineSellingTotalPrice, whose
                ' parent and shown names label column C (index 2) as a free column.
                CoCFamilyC = VarColsMinutes("LineSellingTotalPrice")
                OverheadSheet.Cells(4, 2).ClearContents()
                OverheadSheet.Cells(4, 2).Borders.Weight = BorderWeight.Thin
                OverheadSheet.Range(4, 2).Borders.ColorIndex = -1
                OverheadSheet.Cells(7, 2).Value = "LineSellingTotalPrice"
                OverheadSheet.Cells(4, 2).Value = CoCFamilyC.ParentNameL("")
                OverheadSheet.Cells(TheLastRow + 9, 2).Value = "Selling"
                OverheadSheet.Cells(TheLastRow + 2, 2).Value = ""
                OverheadSheet.Cells(5, 2).Value = CoCFamilyC.ShownFieldNameL("")
                OverheadSheet.Cells(6, 2).Value = ""
                OverheadSheet.Cells(8, 2).Value = ""
                OverheadSheet.Cells(9, 2).Value = ""
                SetColumnKind(OverheadSheet, 2, SortOfColumn.FreeColumn)
                ' The row just after the last view row the loop below fills, capped like the loop
                ' at 2510. Example: MaxViews 100 and 20 rows gives 121.
                Dim LastCol As Integer = Math.Min(MaxViews + TheNbOfRows, 2510) + 1
                ' Indices are zero-based, so columns 3 to 7 are D to H (five market coefficients),
                ' 8 is I (resulting coefficient) and 9 is J (selling price after coefficients).
                For ColNum As Integer = 3 To 9
                    OverheadSheet.Cells(2, ColNum).Clear()
                    OverheadSheet.Cells(4, ColNum).ClearContents()
                    OverheadSheet.Cells(4, ColNum).Borders.Weight = BorderWeight.Thin
                    OverheadSheet.Range(4, ColNum).Borders.ColorIndex = -1
                    SetColumnKind(OverheadSheet, ColNum, SortOfColumn.UserColumn)
                    If ColNum = 9 Then
                        ' Column J takes the number format of cell (TheLastRow - 2, 2) in column
                        ' C, so the adjusted price is shown like the original price; the other
                        ' columns use General.
                        OverheadSheet.Cells(0, ColNum).EntireColumn.NumberFormat = OverheadSheet.Cells(TheLastRow - 2, 2).NumberFormat
                    Else
                        OverheadSheet.Cells(0, ColNum).EntireColumn.NumberFormat = "General"
                    End If
                    ' Seeds every coefficient cell of the first block with 1, so the products
                    ' start as neutral multipliers.
                    OverheadSheet.Cells(11, ColNum, 11 + TheNbOfRows, ColNum).Value = 1
                    For ViewNum As Integer = 11 To Math.Min(MaxViews + TheNbOfRows, 2510)
                        If RowIsAHeaderRow(OverheadSheet, ViewNum) Then
                            OverheadSheet.Range(ViewNum, ColNum).ClearContents()
                        Else
                            If ColNum = 8 Then
                                ' A1 references are the zero-based row plus 1. For ViewNum 11 this
                                ' gives "=D12*E12*F12*G12*H12", the product of the five market
                                ' coefficients of that row.
                                OverheadSheet.Range(ViewNum, ColNum).Formula = "=D" & ViewNum + 1 & "*E" & ViewNum + 1 & "*F" & ViewNum + 1 & "*G" & ViewNum + 1 & "*H" & ViewNum + 1
                            ElseIf ColNum = 9 Then
                                OverheadSheet.Range(ViewNum, ColNum).Formula = "=C" & ViewNum + 1 & "*I" & ViewNum + 1
                                ' Column J also gets a formula in the second and third blocks,
                                ' each offset by TheNbOfRows + 3 rows. Example: with 20 rows, view
                                ' 11 yields formulas at rows 11, 34 and 57 (A1 rows 12, 35, 58).
                                OverheadSheet.Range(ViewNum + TheNbOfRows + 3, ColNum).Formula = "=C" & ViewNum + TheNbOfRows + 3 + 1 & "*I" & ViewNum + TheNbOfRows + 3 + 1
                                OverheadSheet.Range(ViewNum + (2 * (TheNbOfRows + 3)), ColNum).Formula = "=C" & ViewNum + (2 * (TheNbOfRows + 3)) + 1 & "*I" & ViewNum + (2 * (TheNbOfRows + 3)) + 1
                            End If
                        End If
                        ' Colour and lock apply to every row in the range, header rows included,
                        ' so users cannot type over the formulas once the sheet is protected.
                        OverheadSheet.Range(ViewNum, ColNum).Interior.ColorIndex = -2
                        OverheadSheet.Range(ViewNum, ColNum).Locked = True
                    Next
                    If ColNum = 8 Then
                        OverheadSheet.Range(LastCol, ColNum).Formula = "=D" & LastCol + 1 & "*E" & LastCol + 1 & "*F" & LastCol + 1 & "*G" & LastCol + 1 & "*H" & LastCol + 1
                    ElseIf ColNum = 9 Then
                        OverheadSheet.Range(LastCol, ColNum).Formula = "=C" & LastCol + 1 & "*I" & LastCol + 1
                    End If
                    If ColNum = 8 Then
                        OverheadSheet.Cells(TheLastRow + 2, ColNum).Value = ""
                        OverheadSheet.Cells(TheLastRow + 3, ColNum).Value = "NothingInTotal"
                        OverheadSheet.Cells(TheLastRow + 1, ColNum).ClearContents()
                        OverheadSheet.Cells(5, ColNum).Value = My.Resources.ResultingCoefficient
                        OverheadSheet.Cells(7, ColNum).Value = "ResultingCoeff"
                        OverheadSheet.Cells(TheLastRow + 9, ColNum).Value = "MarketCoefficients"
                    ElseIf ColNum = 9 Then
                        OverheadSheet.Cells(TheLastRow + 2, ColNum).Value = ""
                        OverheadSheet.Cells(TheLastRow + 3, ColNum).Value = "SumInTotal"
                        Dim Letter As String = Common.GetColumnAsLetters(ColNum)
                        Dim starting As Integer = 11
                        Dim ending As Integer = starting + TheNbOfRows
                        ' Sums the first block of column J; the second and third sums are built
                        ' the same way after shifting. Example: with 20 rows, starting 11 and
                        ' ending 31 give SUM over A1 rows 12 to 32, written in row index 32 (A1
                        ' row 33). The later sums shift both bounds by 23 rows each time.
                        OverheadSheet.Cells(ending + 1, ColNum).Formula = "=SUM(" & Letter & (starting + 1.ToString) & ":" & Letter & (ending + 1.ToString) & ")"
                        starting += (TheNbOfRows + 3)
                        ending += (TheNbOfRows + 3)
                        OverheadSheet.Cells(ending + 1, ColNum).Formula = "=SUM(" & Letter & (starting + 1.ToString) & ":" & Letter & (ending + 1.ToString) & ")"
                        starting += (TheNbOfRows + 3)
                        ending += (TheNbOfRows + 3)
                        OverheadSheet.Cells(ending + 1, ColNum).Formula = "=SUM(" & Letter & (starting + 1.ToString) & ":" & Letter & (ending + 1.ToString) & ")"
                        OverheadSheet.Cells(TheLastRow + 1, ColNum).ClearContents()
                        OverheadSheet.Cells(5, ColNum).Value = My.Resources.SellingPriceAfterCoefficients
                        OverheadSheet.Cells(7, ColNum).Value = "SellingPrice"
                        OverheadSheet.Cells(TheLastRow + 9, ColNum).Value = "Selling"
                    Else
                        OverheadSheet.Cells(TheLastRow + 3, ColNum).Value = "NoFormula"
                        OverheadSheet.Cells(5, ColNum).Value = My.Resources.MarketCoefficient
                        ' Rows 6 and 9 number the five market coefficients 1 to 5 (ColNum - 2).
                        OverheadSheet.Cells(6, ColNum).Value = ColNum - 2
                        OverheadSheet.Cells(7, ColNum).Value = "MarketCoeff"
                        OverheadSheet.Cells(8, ColNum).Value = "MarketCoeff"
                        OverheadSheet.Cells(9, ColNum).Value = ColNum - 2
                        OverheadSheet.Cells(TheLastRow + 9, ColNum).Value = "MarketCoefficients"
                    End If
                Next
                MergeTitles(OverheadSheet)
                OverheadSheet.Protect("")
            End If
        Else
            ' Modes other than PerFamily remove COC_FAMILY.
            Dim FieldsToRemove As New List(Of String)
            FieldsToRemove.Add("COC_FAMILY")
            FieldsRemove(FieldsToRemove)
        End If
        AdaptPositionOfFields()
        Command.Dispose()
    End Sub

    ''' <summary>
    ''' Resets to NoIdiq. It stores the mode, raises MustReindex, puts all five CoC coefficients of
    ''' the current progress statement back to 1, removes COC_FAMILY and repositions fields. This
    ''' matches CreateCallOffContract with NoIdiq apart from the mode argument.
    ''' </summary>
    Public Sub RemoveCallOffContract()
        _IdiqMode = IdiqModeKind.NoIdiq
        AllowWritingPrivateVariables = True
        SetInformation("#CocMode#", IdiqMode, "", False, True)
        AllowWritingPrivateVariables = False
        MustReindex = True
        Dim Command As New SQLiteCommand("", EstimateConnection)
        Command.CommandText = "Update BoQ Set BOQCoCValue00 = 1, BOQCoCValue01 = 1, BOQCoCValue02 = 1, BOQCoCValue03 = 1, BOQCoCValue04 = 1 Where ProgressStatementItBelongs = " & ProgressStatement
        Command.ExecuteNonQuery()
        Dim FieldsToRemove As New List(Of String)
        FieldsToRemove.Add("COC_FAMILY")
        FieldsRemove(FieldsToRemove)
        AdaptPositionOfFields()
        Command.Dispose()
    End Sub

#End Region

#Region "DataBaseOfEstimate"
    ''' <summary>
    ''' Adds the fixed 'YYYYYYYYYYYYYYYYYYYYYYYY' BoQ row labelled BASE, at position -1, to the
    ''' current progress statement. It inserts only when the count is 0, so repeated calls create no
    ''' duplicate row. CheckAndCreateDefaultRows for that index runs either way. The method then
    ''' stores the flag, clears IsInitializedCalc, sets mustrecord and raises a MinutesFieldsSchema
    ''' change.
    ''' </summary>
    Public Sub CreateDataBaseOfEstimate()
        Dim Command As New SQLiteCommand("Select Count(*) from BoQ Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND BoqHexindex = 'YYYYYYYYYYYYYYYYYYYYYYYY'", EstimateConnection)
        Dim TheRes As Object = Command.ExecuteScalar()
        If IsNumeric(TheRes) AndAlso CInt(TheRes) = 0 Then
            Threading.Thread.Sleep(1)
            ' HEX(RANDOMBLOB(16)) gives a 32-character hex GUID. The row's hex index and parent
            ' link are both the fixed index, and its quantities are all 1.
            SQLiteExecNonQuery("INSERT INTO BOQ (BOQGuid, BOQHexIndex, BOQLinkedToParent, BOQPosOnScreen, BOQLabel, BOQIsAMinute, BoQInternalQuantity, BOQInternalQuantityWithOptions, BoQInternalQuantityTotal, BOQInternalQuantityWithOptionsTotal, ProgressStatementItBelongs, BoQDataIsWrong, BoQSellingDataIsWrong) VALUES (HEX(RANDOMBLOB(16)),'YYYYYYYYYYYYYYYYYYYYYYYY','YYYYYYYYYYYYYYYYYYYYYYYY', -1, 'BASE', 1, 1, 1, 1, 1, " & TheCurrentProgressStatement & ",0,0)", Command)
        End If
        Command.Dispose()
        CheckAndCreateDefaultRows("YYYYYYYYYYYYYYYYYYYYYYYY")
        _DatabaseOfEstimate = True
        AllowWritingPrivateVariables = True
        SetInformation("#DataBaseOfEstimate#", DatabaseOfEstimate, "", False, True)
        AllowWritingPrivateVariables = False
        IsInitializedCalc = False
        mustrecord = True
        RaiseDbaseChangedEvent(WhatIsChanged.MinutesFieldsSchema, "", 0)
    End Sub

    ''' <summary>
    ''' Same pattern as CreateDataBaseOfEstimate for the 'ZZZZZZZZZZZZZZZZZZZZZZZZ' Overhead row at
    ''' position -2. It then sets the Hat flag and refreshes which overhead task rows are shown
    ''' before raising the schema change.
    ''' </summary>
    Public Sub CreateHat()
        Dim Command As New SQLiteCommand("Select Count(*) from BoQ Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND BoqHexindex = 'ZZZZZZZZZZZZZZZZZZZZZZZZ'", EstimateConnection)
        Dim TheRes As Object = Command.ExecuteScalar()
        If IsNumeric(TheRes) AndAlso CInt(TheRes) = 0 Then
            Threading.Thread.Sleep(1)
            SQLiteExecNonQuery("INSERT INTO BOQ (BOQGuid, BOQHexIndex, BOQLinkedToParent, BOQPosOnScreen, BOQLabel, BOQIsAMinute, BoQInternalQuantity, BOQInternalQuantityWithOptions, BoQInternalQuantityTotal, BOQInternalQuantityWithOptionsTotal, ProgressStatementItBelongs, BoQDataIsWrong, BoQSellingDataIsWrong) VALUES (HEX(RANDOMBLOB(16)),'ZZZZZZZZZZZZZZZZZZZZZZZZ','ZZZZZZZZZZZZZZZZZZZZZZZZ', -2, 'Overhead', 1, 1, 1, 1, 1, " & TheCurrentProgressStatement & ",0,0)", Command)
        End If
        Command.Dispose()
        CheckAndCreateDefaultRows("ZZZZZZZZZZZZZZZZZZZZZZZZ")
        _Hat = True
        AllowWritingPrivateVariables = True
        SetInformation("#Hat#", Hat, "", False, True)
        AllowWritingPrivateVariables = False
        ShowHideOverheadTaskRows(Nothing)
        mustrecord = True
        RaiseDbaseChangedEvent(WhatIsChanged.MinutesFieldsSchema, "", 0)
    End Sub

    ''' <summary>
    ''' Inserts a BoQ row at position -3 whose hex index and parent link are the given task string,
    ''' with doubled single quotes, unless one already exists in the current progress statement.
    ''' Unlike the other create methods, it stores no flag and raises no event.
    ''' </summary>
    Public Sub CreateTemporaryTask(ByVal TempTask As String)
        Dim SafeTempTask As String = Replace(TempTask, "'", "''")
        Dim Command As New SQLiteCommand("Select Count(*) from BoQ Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND BoqHexindex = '" & SafeTempTask & "'", EstimateConnection)
        Dim TheRes As Object = Command.ExecuteScalar()
        If IsNumeric(TheRes) AndAlso CInt(TheRes) = 0 Then
            Threading.Thread.Sleep(1)
            SQLiteExecNonQuery("INSERT INTO BOQ (BOQGuid, BOQHexIndex, BOQLinkedToParent, BOQPosOnScreen, BOQLabel, BOQIsAMinute, BoQInternalQuantity, BOQInternalQuantityWithOptions, BoQInternalQuantityTotal, BOQInternalQuantityWithOptionsTotal, ProgressStatementItBelongs, BoQDataIsWrong, BoQSellingDataIsWrong) VALUES (HEX(RANDOMBLOB(16)),'" & SafeTempTask & "','" & SafeTempTask & "', -3, 'Temporary task', 1, 1, 1, 1, 1, " & TheCurrentProgressStatement & ",0,0)", Command)
        End If
        Command.Dispose()
    End Sub

    ''' <summary>
    ''' Deletes the minutes rows, then the BoQ row, of the fixed BASE index in the current progress
    ''' statement. It then clears and stores the flag, resets IsInitializedCalc, sets mustrecord and
    ''' raises the schema change.
    ''' </summary>
    Public Sub RemoveDataBaseOfEstimate()
        Dim Command As New SQLiteCommand("", EstimateConnection)
        DeleteFromMinutesTables("", "WHERE ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY'", Command)
        DeleteFromBoQTables("", "Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND BoqHexindex = 'YYYYYYYYYYYYYYYYYYYYYYYY'", Command)
        Command.Dispose()
        _DatabaseOfEstimate = False
        AllowWritingPrivateVariables = True
        SetInformation("#DataBaseOfEstimate#", DatabaseOfEstimate, "", False, True)
        AllowWritingPrivateVariables = False
        IsInitializedCalc = False
        mustrecord = True
        RaiseDbaseChangedEvent(WhatIsChanged.MinutesFieldsSchema, "", 0)
    End Sub

    ''' <summary>
    ''' Deletes the Overhead task's minutes and BoQ row, stores Hat as False and asks for overhead
    ''' costs to reload. A Gantt refresh is requested only when a Gantt feature is active. The
    ''' method then updates the overhead task rows' visibility and raises the schema change.
    ''' </summary>
    Public Sub RemoveHat()
        Dim Command As New SQLiteCommand("", EstimateConnection)
        DeleteFromMinutesTables("", "WHERE ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TaskIndex = 'ZZZZZZZZZZZZZZZZZZZZZZZZ'", Command)
        DeleteFromBoQTables("", "Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND BoqHexindex = 'ZZZZZZZZZZZZZZZZZZZZZZZZ'", Command)
        Command.Dispose()
        _Hat = False
        AllowWritingPrivateVariables = True
        SetInformation("#Hat#", Hat, "", False, True)
        AllowWritingPrivateVariables = False
        MustReloadOverheadCosts = True
        If GanttFeature <> EGantt.None Then
            MustReFreshGantt = True
        End If
        ShowHideOverheadTaskRows(Nothing)
        mustrecord = True
        RaiseDbaseChangedEvent(WhatIsChanged.MinutesFieldsSchema, "", 0)
    End Sub

    ''' <summary>
    ''' Deletes the minutes rows, then the BoQ row, of the given temporary task in the current
    ''' progress statement. Like CreateTemporaryTask, it leaves flags and events alone.
    ''' </summary>
    Public Sub RemoveTemporaryTask(ByVal TempTask As String)
        Dim SafeTempTask As String = Replace(TempTask, "'", "''")
        Dim Command As New SQLiteCommand("", EstimateConnection)
        DeleteFromMinutesTables("", "WHERE ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TaskIndex = '" & SafeTempTask & "'", Command)
        DeleteFromBoQTables("", "Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND BoqHexindex = '" & SafeTempTask & "'", Command)
        Command.Dispose()
    End Sub

#End Region

#Region "WBS in overhead"

    ''' <summary>
    ''' Copies the worksheet marked "WBS" in IV2 from overhead.xls in the application startup
    ''' folder. The copy goes right after the sheet marked "SUMMARY" in the estimate's overhead
    ''' workbook. The flag is stored first, so it stays True even when either marker is missing and
    ''' nothing is copied. The template workbook is closed afterwards.
    ''' </summary>
    Public Sub CreateWBSSheetInOverhead()
        WBSInOverhead1 = True
        AllowWritingPrivateVariables = True
        SetInformation("#WBSInOverhead#", WBSInOverhead1, "", False, True)
        AllowWritingPrivateVariables = False
        Dim MyWorkBook As IWorkbook = GetOverheadWorkbook()
        Dim WBSWorkBook As IWorkbook = MyWorkBook.WorkbookSet.Workbooks.Open(LorsaTro.Common.CommonUtility.ApplicationStartupPath() & "\overhead.xls")
        For Each sh As IWorksheet In WBSWorkBook.Worksheets
            Dim tmpStr As String = sh.Cells("IV2").Text
            If tmpStr = "WBS" Then
                For Each shTo As IWorksheet In MyWorkBook.Worksheets
                    If shTo.Cells("IV2").Text = "SUMMARY" Then
                        Dim NewSheet As IWorksheet = CType(sh.CopyAfter(shTo), IWorksheet)
                        NewSheet.Name = "WBS"
                        ' The copy is hidden and marked "NATIVE" in IV3; RemoveWBSSheetInOverhead
                        ' needs both the IV2 and IV3 marks to find it.
                        NewSheet.Visible = SheetVisibility.Hidden
                        NewSheet.Unprotect("")
                        NewSheet.Cells("IV3").Value = "NATIVE"
                        ' Links the sheet's title and header cells to the QDV_Names sheet of the
                        ' estimate workbook, so they follow the names stored there.
                        NewSheet.Cells("IE3").Formula = "=QDV_Names!$A$15"
                        NewSheet.Cells("A5").Formula = "=QDV_Names!I7"
                        NewSheet.Cells("F5").Formula = "=QDV_Names!A11"
                        NewSheet.Cells("H5").Formula = "=QDV_Names!A13"
                        NewSheet.Cells("A6").Formula = "=QDV_Names!I1"
                        NewSheet.Cells("B6").Formula = "=QDV_Names!I2"
                        NewSheet.Cells("C6").Formula = "=QDV_Names!I3"
                        NewSheet.Cells("D6").Formula = "=QDV_Names!I4"
                        NewSheet.Cells("E6").Formula = "=QDV_Names!I5"
                        NewSheet.Cells("F6").Formula = "=QDV_Names!I8"
                        NewSheet.Cells("G6").Formula = "=QDV_Names!I6"
                        NewSheet.Cells("H6").Formula = "=QDV_Names!I9"
                        NewSheet.Cells("I6").Formula = "=QDV_Names!I6"
                        NewSheet.Protect("")
                        MyWorkBook.Worksheets("QDV_Names").Unprotect("")
                        ' QDV_Names is unprotected with an empty password only long enough to
                        ' clear $H$1.
                        MyWorkBook.Worksheets("QDV_Names").Cells("$H$1").Value = ""
                        MyWorkBook.Worksheets("QDV_Names").Protect("")
                        Exit For
                    End If
                Next
                Exit For
            End If
        Next
        WBSWorkBook.Close()
        MustReloadOverheadCosts = True
        OverheadMustBeSaved = True
    End Sub

    ''' <summary>
    ''' Stores the flag as False, deletes the first sheet marked both "WBS" in IV2 and "NATIVE" in
    ''' IV3, re-checks the overhead return columns and marks the overhead for saving. If no sheet
    ''' carries both marks, nothing is deleted.
    ''' </summary>
    Public Sub RemoveWBSSheetInOverhead()
        WBSInOverhead1 = False
        AllowWritingPrivateVariables = True
        SetInformation("#WBSInOverhead#", WBSInOverhead1, "", False, True)
        AllowWritingPrivateVariables = False
        Dim MyWorkBook As IWorkbook = GetOverheadWorkbook()
        For Each sh As IWorksheet In MyWorkBook.Worksheets
            ' This uses And rather than AndAlso, so both cells are read for every sheet.
            If sh.Cells("IV2").Text = "WBS" And sh.Cells("IV3").Text = "NATIVE" Then
                sh.Delete()
                Exit For
            End If
        Next
        CheckReturnColumns(Nothing)
        OverheadMustBeSaved = True
    End Sub

#End Region

End Class
End Namespace
