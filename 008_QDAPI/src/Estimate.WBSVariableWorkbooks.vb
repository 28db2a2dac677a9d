' Keeps per-task WBS variables (LocalVars) in step with variables workbooks stored as blobs
' against BoQ rows. A workbook writes a variable through a defined name made of an underscore, the
' dashless GUID of the task that owns the variable, another underscore and the variable name.
' WriteFromWorkbookToVariables matches these names against the LocalVars rows of tasks in the
' hosting task's branch, converts the named cell, logs each write in LocalVarsFromWorkbooks and
' updates LocalVars. That log lets a deeper workbook in the branch take precedence over a higher
' one, and lets a variable that a workbook stops writing fall back to the nearest enclosing
' writer. ComputeAllWBSVarsWorkbooksFromTopToBottom clears the log and replays every workbook in
' screen order, and AdaptAllWorkbooksForPasteOperation renames the GUIDs inside pasted workbooks
' and requests that full replay.
Option Compare Binary
Option Explicit On
Option Infer On


Imports System.Data.SQLite
Imports LorsaTro_Common
Imports SpreadsheetGear
Imports SpreadsheetGear.Shapes
Imports System.Drawing
Imports LorsaTro.Data
Imports Dispatcher
Imports GemBox.Document
Imports System.Text
Imports Qdv.UserApi
Imports System.Drawing.Imaging
Imports LorsaTro
Imports Newtonsoft.Json
Imports Microsoft.VisualBasic.Logging
Imports Microsoft.VisualBasic.PowerPacks
Imports System.Runtime.InteropServices
Imports System.Transactions
Imports QDAPI
Imports Qdv.CommonApi
Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable


#Region ":PROPRIETES"





#End Region ':PROPRIETES

#Region ":METHODES"

#Region "CHANTIER VARIABLES"

    '191019

    Private Function GetInfoForWBSBranchHavingWBSVariables(parentBranchHexID As String) As Dictionary(Of String, InfoForWBSIndexes)
        ' Limits the search to BoQ rows of the current progress statement whose hex index begins
        ' with the significant part of the parent's index, which is the branch under the parent.
        ' Single quotes are doubled before the value goes into the LIKE pattern.
        Dim whereClause As String = ""
        whereClause = "Where ProgressStatementItBelongs = " & Me.ProgressStatement
        Dim significantPart As String = Common.SignificantPart(parentBranchHexID)
        whereClause &= " AND BoQHexIndex Like '" & Replace(significantPart, "'", "''") & "%'"

        Dim myCmd As SQLiteCommand = New SQLiteCommand("", Me.EstimateConnection)
        Dim mySQLStatement As String
        ' The join with LocalVars keeps only tasks that own at least one WBS variable. DISTINCT
        ' collapses the several LocalVars rows of one task into a single row, and sorting by
        ' BoQPosOnScreen makes the ordinal positions follow the on-screen order.
        mySQLStatement = "Select DISTINCT b.RowID, b.BoQHexIndex, b.BOQGuid, d.IDInWBS From LocalVars d Inner Join BoQ b ON d.IDInWBS = b.RowID Where IDInWBS IN (Select RowID From BoQ " & whereClause & ") Order By b.BoQPosOnScreen"
        myCmd.CommandText = mySQLStatement


        Dim myAdapter As SQLiteDataAdapter = New SQLiteDataAdapter(myCmd)
        Dim dt As DataTable = New DataTable

        myAdapter.Fill(dt)

        ' The dictionary is keyed by the task GUID as stored in BoQ, with dashes. An empty
        ' dictionary, not Nothing, comes back when no task in the branch has variables.
        Dim toReturn As Dictionary(Of String, InfoForWBSIndexes) = New Dictionary(Of String, InfoForWBSIndexes)
        Dim ordinalPosition As Integer = 0
        For Each row As DataRow In dt.Rows
            Dim infoForIndex As InfoForWBSIndexes = New InfoForWBSIndexes
            infoForIndex.rowID = CLng(row(0))
            infoForIndex.hexID = CStr(row(1))
            infoForIndex.gUID = CStr(row(2))
            ' This is a zero-based position in screen order, e.g. the third task returned gets 2.
            infoForIndex.ordinalPosition = ordinalPosition
            toReturn.Add(infoForIndex.gUID, infoForIndex)
            ordinalPosition += 1
        Next
        dt.Dispose()
        myAdapter.Dispose()
        Return toReturn


    End Function
    Private Function GetWBSVariablesInfoForATask(rowIDOfTheTask As Long) As List(Of InfoForLocalVars)
        Dim theReader As SQLiteDataReader = GetReader("SELECT RowID, VarName, Type, StringValue, DoubleValue FROM LocalVars WHERE IDInWBS = " & rowIDOfTheTask.ToString)
        ' Returns Nothing rather than an empty list when the task has no variables, so callers
        ' must test for Nothing before looping.
        If Not theReader.HasRows Then
            theReader.Close()
            Return Nothing
        End If

        Dim toReturn As List(Of InfoForLocalVars) = New List(Of InfoForLocalVars)()
        While theReader.Read
            Dim varInfo As InfoForLocalVars = New InfoForLocalVars()
            varInfo.rowID = theReader.GetInt64(theReader.GetOrdinal("RowID"))
            varInfo.varName = theReader.GetString(theReader.GetOrdinal("VarName"))
            varInfo.type = theReader.GetInt32(theReader.GetOrdinal("Type"))
            varInfo.varText = theReader.GetString(theReader.GetOrdinal("StringValue"))
            varInfo.varValue = theReader.GetDouble(theReader.GetOrdinal("DoubleValue"))
            ' The task row ID is copied from the argument, because the query does not select
            ' IDInWBS.
            varInfo.idInWBS = rowIDOfTheTask
            toReturn.Add(varInfo)
        End While
        theReader.Close()

        Return toReturn

    End Function

    ''' <summary>
    ''' Stores a variable's new text and number. Only when either differs from what is stored does
    ''' it flag the rows whose quantity formulas use the variable as dirty, so they get recomputed.
    ''' theVariable.rowID must identify an existing LocalVars row.
    ''' </summary>
    Public Sub WriteValuesToWBSVariable(theVariable As InfoForLocalVars)
        resetBufferForWBSVariables()
        Dim readCmd As SQLiteCommand = New SQLiteCommand("SELECT StringValue, DoubleValue FROM LocalVars WHERE RowID = " & theVariable.rowID.ToString) With {.Connection = Me.EstimateConnection}
        Dim theReader As SQLiteDataReader = readCmd.ExecuteReader()
        theReader.Read()
        ' The old values are read before the update so that the comparison sees the stored content
        ' and not the new one.
        Dim previousText As Object = theReader.GetString(theReader.GetOrdinal("StringValue"))
        Dim previousValue As Object = theReader.GetDouble(theReader.GetOrdinal("DoubleValue"))
        theReader.Close()
        readCmd.Dispose()
        'the quantities using this variable must be computed again when its content changes
        If previousValue <> theVariable.varValue OrElse previousText <> theVariable.varText Then
            ' This relies on the caller filling in theHexIndexOfVariable, as
            ' WriteFromWorkbookToVariables does before each call.
            FlagRowsHavingFormulasInQuantityAsDirty(theVariable.theHexIndexOfVariable, theVariable.varName)
        End If
        Dim updateCmd As SQLiteCommand = New SQLiteCommand("UPDATE LocalVars SET StringValue = @StringValue, DoubleValue = @DoubleValue WHERE RowID = " & theVariable.rowID.ToString) With {.Connection = Me.EstimateConnection}
        ' Text is bound as a string of size 1000 and the number as an 8-byte double. The row ID is
        ' concatenated into the SQL directly since it is a Long.
        Common.AddParameter2Cmd(updateCmd, "@StringValue", DbType.String, 1000, theVariable.varText)
        Common.AddParameter2Cmd(updateCmd, "@DoubleValue", DbType.Double, 8, theVariable.varValue)
        updateCmd.ExecuteNonQuery()
        updateCmd.Dispose()
        mustrecord = True
    End Sub

    ''' <summary>
    ''' Tells whether the task at hexIndex has a variables workbook blob by counting its
    ''' DataBoQFreeCols rows for the _VariablesWorkbook column. Both sides are compared upper-cased,
    ''' so any casing of the column ID counts.
    ''' </summary>
    Public Function HasWBSVariablesWorkbook(hexIndex As String) As Boolean
        Dim theRowID As Long = GetRowIDWBS(hexIndex)
        Dim theCmd As SQLiteCommand = New SQLiteCommand("Select count(*) FROM DataBoQFreeCols WHERE IdInBOQ = " & theRowID.ToString & " AND UPPER(ColumnID) = '" & "_VariablesWorkbook".ToUpper & "'", Me.EstimateConnection)
        Dim howMany As Integer = CInt(theCmd.ExecuteScalar())
        theCmd.Dispose()
        If howMany > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Used after a paste: for each pasted task carrying a variables workbook, rewrites the defined
    ''' names that point at old task GUIDs so they point at the matching new GUIDs. whereClause is
    ''' appended straight after the join and followed by AND conditions, so it must start with
    ''' WHERE. Only rows of progress statement 255 are examined.
    ''' </summary>
    Public Sub AdaptAllWorkbooksForPasteOperation(whereClause As String, oldGUIDsVsNewGUIDs As Dictionary(Of String, String))
        Dim theReader As SQLiteDataReader = GetReader("SELECT BOQHexIndex, b.RowID as TheRowID FROM BoQ b Inner Join DataBoQFreeCols d On b.RowID = d.IdInBoQ " & whereClause & " AND b.ProgressStatementItBelongs = 255 AND d.Columnid = '_VariablesWorkbook' ORDER BY BOQPosOnScreen")
        If Not theReader.HasRows Then
            theReader.Close()
            Return
        End If
        ' Row IDs are gathered first and the reader is closed before any blob is read or saved, so
        ' no reader stays open on the connection during those calls.
        Dim rowIDs As List(Of Long) = New List(Of Long)
        Dim theRowID As String
        While theReader.Read
            theRowID = CStr(theReader.GetInt64(theReader.GetOrdinal("TheRowID")))
            rowIDs.Add(CLng(theRowID))
        End While
        theReader.Close()

        For Each rowID As Long In rowIDs
            ' Each workbook gets its own workbook set with background calculation turned off.
            Dim workbookSet As IWorkbookSet = Factory.GetWorkbookSet()
            workbookSet.BackgroundCalculation = False
            Dim theBlob As Byte() = GetBlobFromDataBOQFreeFields("_VariablesWorkbook", rowID, True)
            Dim theWorkbook As IWorkbook = Nothing
            ' A missing blob leaves theWorkbook as Nothing, and that row is skipped.
            If Not IsNothing(theBlob) Then
                theWorkbook = workbookSet.Workbooks.OpenFromMemory(theBlob)
            End If
            Dim workbookHasChanged As Boolean = False
            If Not IsNothing(theWorkbook) Then
                'names are written as _GUIDWITHOUTDASHES_VarName
                For Each theName As IName In theWorkbook.Names
                    ' A length above 34 means one leading underscore, 32 GUID digits, the
                    ' separating underscore and at least one character of variable name. For
                    ' example, a 36-character name yields a 2-character variable name read from
                    ' index 34.
                    If theName.Name.StartsWith("_") AndAlso theName.Name.Length > 34 Then
                        ' Removing every underscore before taking 32 characters still yields the
                        ' dashless GUID when the variable name contains underscores, because those
                        ' come after the GUID.
                        Dim oldGUID As String = theName.Name.Replace("_", "").Substring(0, 32)
                        Dim theVarName As String = theName.Name.Substring(34)
                        Dim newGUID As String = Nothing
                        ' Matching uses the dictionary's own comparer, so its keys must be
                        ' dashless GUIDs in the same form they take inside the names. Names with
                        ' no entry are left unchanged.
                        oldGUIDsVsNewGUIDs.TryGetValue(oldGUID, newGUID)
                        If Not IsNothing(newGUID) Then
                            workbookHasChanged = True
                            theName.Name = "_" & newGUID & "_" & theVarName
                        End If
                    End If
                Next
                ' Only a changed workbook is saved back, as Open XML. Saving also sets
                ' MustComputeAllWBSVariablesWorkbooks, so the next full replay recomputes every
                ' variable from the renamed names.
                If workbookHasChanged Then
                    Dim theBytes As Byte() = theWorkbook.SaveToMemory(SpreadsheetGear.FileFormat.OpenXMLWorkbook)
                    SaveBlobToDataBoqFreeFields("_VariablesWorkbook", rowID, True, theBytes)
                    MustComputeAllWBSVariablesWorkbooks = True
                End If
            End If
        Next
    End Sub

    Public Sub DeleteAllVariablesForWorkbookGUID(theGUID As String)
        ' GUIDs are stored upper-cased on insert, so the argument is upper-cased in SQL to match
        ' whatever case it arrives in.
        Dim theCmd As SQLiteCommand = New SQLiteCommand("DELETE from LocalVarsFromWorkbooks WHERE GuidOfWorkbookTask = UPPER(@GuidOfWorkbookTask)") With {.Connection = Me.EstimateConnection}
        theCmd.Parameters.AddWithValue("@GuidOfWorkbookTask", theGUID)
        theCmd.ExecuteNonQuery()
        theCmd.Dispose()
        mustrecord = True
    End Sub

    ''' <summary>
    ''' Logs one workbook-to-variable write in LocalVarsFromWorkbooks. The GUID, variable name and
    ''' source reference are stored upper-cased so that the lookups, which upper-case their
    ''' arguments, can find them.
    ''' </summary>
    Private Sub WriteVariableInfoToLocalVarsFromWorkbooks(varInfo As InfoForLocalVarsFromWorkbook)
        resetBufferForWBSVariables()
        Dim theCmd As SQLiteCommand = New SQLiteCommand("INSERT INTO LocalVarsFromWorkbooks (HexIndexOfWorkbookTask, GuidOfWorkbookTask, HexIndexOfVariableTask, VarName, WrittenFrom, Type, StringValue, DoubleValue) Values (@HexIndexOfWorkbookTask, @GuidOfWorkbookTask, @HexIndexOfVariableTask, @VarName, @WrittenFrom, @Type, @StringValue, @DoubleValue)") With {.Connection = Me.EstimateConnection}
        theCmd.Parameters.Clear()
        theCmd.Parameters.Add("@HexIndexOfWorkbookTask", DbType.String)
        theCmd.Parameters.Add("@HexIndexOfVariableTask", DbType.String)
        theCmd.Parameters.Add("@GuidOfWorkbookTask", DbType.String)
        theCmd.Parameters.Add("@VarName", DbType.String)
        theCmd.Parameters.Add("@WrittenFrom", DbType.String)
        theCmd.Parameters.Add("@Type", DbType.Int32)
        theCmd.Parameters.Add("@StringValue", DbType.String)
        theCmd.Parameters.Add("@DoubleValue", DbType.Double)
        theCmd.Parameters("@HexIndexOfWorkbookTask").Value = varInfo.hexIndexOfWorkbookTask
        theCmd.Parameters("@HexIndexOfVariableTask").Value = varInfo.hexIndexOfVariableTask
        theCmd.Parameters("@GuidOfWorkbookTask").Value = varInfo.gUIDOfWrittingWorkbook.ToUpper
        theCmd.Parameters("@VarName").Value = varInfo.varName.ToUpper
        theCmd.Parameters("@WrittenFrom").Value = varInfo.writtenFrom.ToUpper
        theCmd.Parameters("@Type").Value = varInfo.type
        theCmd.Parameters("@StringValue").Value = varInfo.varText
        theCmd.Parameters("@DoubleValue").Value = varInfo.varValue
        theCmd.ExecuteNonQuery()
        theCmd.Dispose()
        mustrecord = True
    End Sub

    ''' <summary>
    ''' Rebuilds the write log and every workbook-driven variable. It clears LocalVarsFromWorkbooks,
    ''' then opens, calculates and replays each workbook of the current progress statement in screen
    ''' order. The replay passes fromRecalcAllWorkbooks = True, which skips the below-me check, so
    ''' when two workbooks write the same variable, the one lower on screen writes last and its
    ''' value stays.
    ''' </summary>
    Public Sub ComputeAllWBSVarsWorkbooksFromTopToBottom()
        ' Below license level 40, a pending full recompute is dropped without running: the flag is
        ' cleared and nothing is written.
        If LorsaTro.Common.LicenseVersion.WhichVersion() < 40 AndAlso MustComputeAllWBSVariablesWorkbooks Then
            MustComputeAllWBSVariablesWorkbooks = False
            Return
        End If
        Dim theReader As SQLiteDataReader
        Dim hexIndexes As List(Of String)
        Dim theHexIndex As String
        ' Nothing happens unless workbook writing is enabled and a full recompute has been
        ' requested.
        If mustHandleWorkbookWrittingToWBSVariables AndAlso MustComputeAllWBSVariablesWorkbooks Then
            Dim deleteCmd As SQLiteCommand = New SQLiteCommand("DELETE from LocalVarsFromWorkbooks") With {.Connection = Me.EstimateConnection}
            deleteCmd.ExecuteNonQuery()
            deleteCmd.Dispose()
            Dim mySQLStatement As String = "Select BOQHexIndex from BoQ b Inner Join DataBoQFreeCols d On b.RowID = d.IdInBoQ Where b.ProgressStatementItBelongs = "
            theReader = GetReader(mySQLStatement & Me.ProgressStatement.ToString & " And d.Columnid = '_VariablesWorkbook' Order by BOQPosOnScreen")
            If Not theReader.HasRows Then
                theReader.Close()
                Return
            End If
            hexIndexes = New List(Of String)
            While theReader.Read
                theHexIndex = theReader.GetString(theReader.GetOrdinal("BOQHexIndex"))
                hexIndexes.Add(theHexIndex)
            End While
            theReader.Close()

            'from top to bottom, in the order of the rows on screen
            For Each hexIndex As String In hexIndexes
                Dim workbookSet As IWorkbookSet = Factory.GetWorkbookSet()
                workbookSet.BackgroundCalculation = False
                ' The row ID is looked up for each hex index, since only hex indexes were read.
                Dim theRowID As Long = GetRowIDWBS(hexIndex)
                Dim theBlob As Byte() = GetBlobFromDataBOQFreeFields("_VariablesWorkbook", theRowID, True)
                Dim theWorkbook As IWorkbook = Nothing
                If Not IsNothing(theBlob) Then
                    theWorkbook = workbookSet.Workbooks.OpenFromMemory(theBlob)
                End If
                If Not IsNothing(theWorkbook) Then
                    ' Calculation runs before reading so that the named cells hold current
                    ' results.
                    workbookSet.Calculate()
                    WriteFromWorkbookToVariables(theWorkbook, hexIndex, True)
                End If
            Next
            ' The flag is cleared once every listed workbook has been replayed.
            MustComputeAllWBSVariablesWorkbooks = False
        End If
    End Sub

    ''' <summary>
    ''' Pushes the values of one workbook's names into the WBS variables of the tasks in its branch.
    ''' Each matching name is converted to a single value, logged in LocalVarsFromWorkbooks and,
    ''' unless a deeper workbook in the branch also writes that variable, written to LocalVars.
    ''' Variables this workbook wrote before but no longer names take the value of the nearest
    ''' enclosing writer. Values are read as the workbook currently holds them.
    ''' </summary>
    Public Sub WriteFromWorkbookToVariables(ByRef theWorkbook As IWorkbook, theHexIndexHostingTheWorkbook As String, Optional fromRecalcAllWorkbooks As Boolean = False)
        ' The same license gate as the full replay is repeated here, so direct callers are gated
        ' too.
        If LorsaTro.Common.LicenseVersion.WhichVersion() < 40 AndAlso MustComputeAllWBSVariablesWorkbooks Then
            MustComputeAllWBSVariablesWorkbooks = False
            Return
        End If
        If Not mustHandleWorkbookWrittingToWBSVariables Then Return

        Dim dicoOfNamesInWorkbook As Dictionary(Of String, IName) = New Dictionary(Of String, IName)
        Dim infoForIndexesWhereVarsAreNamed As Dictionary(Of String, InfoForWBSIndexes)
        Dim parentGUID As String
        Dim dicoOfVariablesWrittenByMeBelowMe As List(Of InfoForLocalVarsFromWorkbook)

        ' Only names starting with an underscore can address a variable. Keys are upper-cased so
        ' the match below ignores case.
        For Each aName As IName In theWorkbook.Names
            If aName.Name.StartsWith("_") Then
                dicoOfNamesInWorkbook.Add(aName.Name.ToUpper, aName)
            End If
        Next

        resetBufferForWBSVariables()

        infoForIndexesWhereVarsAreNamed = GetInfoForWBSBranchHavingWBSVariables(theHexIndexHostingTheWorkbook)
        If IsNothing(infoForIndexesWhereVarsAreNamed) Then Return
        parentGUID = GetGuidFromHexIndex(theHexIndexHostingTheWorkbook)

        'clean-up the variables previously written by this workbook
        dicoOfVariablesWrittenByMeBelowMe = allVariablesWrittenByMeBelowMe(theHexIndexHostingTheWorkbook, parentGUID)
        ' The old records are read before they are deleted, because the fallback branch below
        ' needs to know which variables this workbook used to write.
        DeleteAllVariablesForWorkbookGUID(parentGUID)

        Dim wbsVariables As List(Of InfoForLocalVars) = New List(Of InfoForLocalVars)

        For Each infoForAnIndexWhereVarsAreNamed As InfoForWBSIndexes In infoForIndexesWhereVarsAreNamed.Values
            Dim hereIsMyRowID As Long = infoForAnIndexWhereVarsAreNamed.rowID
            Dim theGUID As String = infoForAnIndexWhereVarsAreNamed.gUID
            ' The GUID loses its dashes, e.g. a standard GUID with four dashes becomes the 32
            ' characters between the two underscores.
            Dim thePrefix As String = "_" & theGUID.Replace("-", "") & "_"
            wbsVariables = GetWBSVariablesInfoForATask(hereIsMyRowID)
            If IsNothing(wbsVariables) Then Continue For

            For Each wbsVariable As InfoForLocalVars In wbsVariables
                Dim theNameInTheWBSVariable As String = thePrefix & wbsVariable.varName

                If dicoOfNamesInWorkbook.ContainsKey(theNameInTheWBSVariable.ToUpper) Then
                    Dim theNameInTheWorkbook As IName = dicoOfNamesInWorkbook(theNameInTheWBSVariable.ToUpper)
                    Dim theRefersTo As String = theNameInTheWorkbook.RefersTo
                    Dim theInfoForLocalVar As InfoForLocalVars = New InfoForLocalVars
                    theInfoForLocalVar.rowID = wbsVariable.rowID
                    theInfoForLocalVar.idInWBS = wbsVariable.idInWBS
                    theInfoForLocalVar.type = wbsVariable.type
                    theInfoForLocalVar.varName = wbsVariable.varName

                    'we only write singletons to the local vars
                    Dim rfs As IRange = theNameInTheWorkbook.RefersToRange
                    If Not IsNothing(rfs) Then
                        ' Only the top-left cell of the named range is used. Type 0 is handled as
                        ' a text variable that keeps its value in varText with varValue 0. Any
                        ' other type is numeric and keeps varText empty.
                        Select Case rfs.Cells(0, 0).ValueType
                            Case SpreadsheetGear.ValueType.Number
                                If wbsVariable.type = 0 Then
                                    theInfoForLocalVar.varValue = 0
                                    theInfoForLocalVar.varText = rfs.Cells(0, 0).Value.ToString
                                Else
                                    theInfoForLocalVar.varValue = CDbl(rfs.Cells(0, 0).Value)
                                    theInfoForLocalVar.varText = ""
                                End If
                            Case SpreadsheetGear.ValueType.Text
                                If wbsVariable.type = 0 Then
                                    theInfoForLocalVar.varValue = 0
                                    theInfoForLocalVar.varText = CStr(rfs.Cells(0, 0).Value)
                                Else
                                    ' Text that goes into a numeric variable stores -9999999.99,
                                    ' the same value written for error cells and for names without
                                    ' a range.
                                    theInfoForLocalVar.varValue = -9999999.99
                                    theInfoForLocalVar.varText = ""
                                End If
                            Case SpreadsheetGear.ValueType.Logical
                                ' Booleans become 1 or 0, stored either as the number or as the
                                ' text "1" or "0".
                                Dim logicalValue As Double = 0.0R
                                If CBool(rfs.Cells(0, 0).Value) Then
                                    logicalValue = 1
                                Else
                                    logicalValue = 0
                                End If

                                If wbsVariable.type = 0 Then
                                    theInfoForLocalVar.varValue = 0
                                    theInfoForLocalVar.varText = logicalValue.ToString
                                Else
                                    theInfoForLocalVar.varValue = logicalValue
                                    theInfoForLocalVar.varText = ""
                                End If
                            Case SpreadsheetGear.ValueType.Error
                                If wbsVariable.type = 0 Then
                                    theInfoForLocalVar.varValue = 0
                                    theInfoForLocalVar.varText = "#ERROR!"
                                Else
                                    theInfoForLocalVar.varValue = -9999999.99
                                    theInfoForLocalVar.varText = ""
                                End If
                            Case SpreadsheetGear.ValueType.Empty
                                If wbsVariable.type = 0 Then
                                    theInfoForLocalVar.varValue = 0
                                    theInfoForLocalVar.varText = ""
                                Else
                                    theInfoForLocalVar.varValue = 0
                                    theInfoForLocalVar.varText = ""
                                End If
                        End Select
                    Else
                        ' When the name refers to no range, it is handled like an error cell.
                        If wbsVariable.type = 0 Then
                            theInfoForLocalVar.varValue = 0
                            theInfoForLocalVar.varText = "#ERROR!"
                        Else
                            theInfoForLocalVar.varValue = -9999999.99
                            theInfoForLocalVar.varText = ""
                        End If
                    End If

                    ' Every match is logged, even one that will not reach LocalVars, so later
                    ' checks know this workbook writes the variable. WrittenFrom keeps the name's
                    ' reference text.
                    Dim theVariablesInfoRecordedFromWorkbook As InfoForLocalVarsFromWorkbook = New InfoForLocalVarsFromWorkbook
                    theVariablesInfoRecordedFromWorkbook.hexIndexOfVariableTask = infoForAnIndexWhereVarsAreNamed.hexID
                    theVariablesInfoRecordedFromWorkbook.hexIndexOfWorkbookTask = theHexIndexHostingTheWorkbook
                    theVariablesInfoRecordedFromWorkbook.gUIDOfWrittingWorkbook = parentGUID.ToUpper
                    theVariablesInfoRecordedFromWorkbook.varName = wbsVariable.varName.ToUpper
                    theVariablesInfoRecordedFromWorkbook.writtenFrom = theNameInTheWorkbook.RefersTo
                    theVariablesInfoRecordedFromWorkbook.type = theInfoForLocalVar.type
                    theVariablesInfoRecordedFromWorkbook.varValue = theInfoForLocalVar.varValue
                    theVariablesInfoRecordedFromWorkbook.varText = theInfoForLocalVar.varText
                    WriteVariableInfoToLocalVarsFromWorkbooks(theVariablesInfoRecordedFromWorkbook)

                    Dim conditionsAreSetForWritingToParentVariable As Boolean = True
                    ' During a full replay this check is skipped and screen order decides instead.
                    If Not fromRecalcAllWorkbooks Then
                        ' The result includes the record just logged by this workbook; the GUID
                        ' test below excludes it.
                        Dim howManyTimesThisVarHasBeenWritten As List(Of InfoForLocalVarsFromWorkbook) = getVariableWrittenFromWorkbookInfo(infoForAnIndexWhereVarsAreNamed.hexID, wbsVariable.varName)
                        If Not IsNothing(howManyTimesThisVarHasBeenWritten) Then
                            'check only variables written from below myself in my branch
                            For Each writtingWorkbookInfo As InfoForLocalVarsFromWorkbook In howManyTimesThisVarHasBeenWritten
                                If Not conditionsAreSetForWritingToParentVariable Then Exit For
                                ' A writer from another workbook placed below the host in the
                                ' host's branch takes precedence, so this workbook leaves the
                                ' variable alone. For example, if the host's significant part is
                                ' '0A' and a workbook at '0A03' writes the same variable, nothing
                                ' is written here.
                                If writtingWorkbookInfo.gUIDOfWrittingWorkbook <> parentGUID AndAlso whereIsThisIndex(theHexIndexHostingTheWorkbook, writtingWorkbookInfo.hexIndexOfWorkbookTask) = PositionOfHexIndex.belowMeInMyBranch Then
                                    conditionsAreSetForWritingToParentVariable = False
                                End If
                            Next
                        End If
                    End If
                    If conditionsAreSetForWritingToParentVariable Then
                        ' WriteValuesToWBSVariable needs the variable task's hex index to flag the
                        ' dependent quantities.
                        theInfoForLocalVar.theHexIndexOfVariable = infoForAnIndexWhereVarsAreNamed.hexID
                        WriteValuesToWBSVariable(theInfoForLocalVar)
                        mustrecord = True
                    End If

                ElseIf Not fromRecalcAllWorkbooks AndAlso Not IsNothing(dicoOfVariablesWrittenByMeBelowMe) Then
                    'this workbook does not write the variable anymore: take the value of the closest other workbook writing to it
                    For Each varInfo As InfoForLocalVarsFromWorkbook In dicoOfVariablesWrittenByMeBelowMe
                        ' Acts only on variables this workbook wrote before its records were
                        ' deleted above.
                        If varInfo.hexIndexOfVariableTask = infoForAnIndexWhereVarsAreNamed.hexID AndAlso varInfo.varName.ToUpper = wbsVariable.varName.ToUpper Then
                            ' This workbook's own records were already deleted, so only other
                            ' workbooks remain as candidates.
                            Dim allWritters As List(Of InfoForLocalVarsFromWorkbook) = allTaksWrittingToMyVariable(infoForAnIndexWhereVarsAreNamed.hexID, wbsVariable.varName)
                            Dim closestWritter As InfoForLocalVarsFromWorkbook = New InfoForLocalVarsFromWorkbook
                            Dim longestSignificantPart As Integer = 0
                            If Not IsNothing(allWritters) Then
                                For Each writter As InfoForLocalVarsFromWorkbook In allWritters
                                    Dim writterSignificantPart As String = CommonFunctions.GetSignificantPart(writter.hexIndexOfWorkbookTask)
                                    ' The closest writer is the one whose significant part is the
                                    ' longest prefix of the variable task's index. For example,
                                    ' for a task at '0A0B0C', writers with parts '0A' and '0A0B'
                                    ' give '0A0B', length 4.
                                    If infoForAnIndexWhereVarsAreNamed.hexID.StartsWith(writterSignificantPart) AndAlso writterSignificantPart.Length > longestSignificantPart Then
                                        longestSignificantPart = writterSignificantPart.Length
                                        closestWritter = writter
                                    End If
                                Next
                            End If
                            ' When no enclosing writer remains, the variable keeps its current
                            ' stored value.
                            If longestSignificantPart = 0 Then Exit For

                            Dim theInfoForLocalVar As InfoForLocalVars = New InfoForLocalVars
                            theInfoForLocalVar.rowID = wbsVariable.rowID
                            theInfoForLocalVar.idInWBS = wbsVariable.idInWBS
                            theInfoForLocalVar.type = wbsVariable.type
                            theInfoForLocalVar.varName = wbsVariable.varName
                            theInfoForLocalVar.varValue = closestWritter.varValue
                            theInfoForLocalVar.varText = closestWritter.varText
                            theInfoForLocalVar.theHexIndexOfVariable = infoForAnIndexWhereVarsAreNamed.hexID
                            WriteValuesToWBSVariable(theInfoForLocalVar)
                            mustrecord = True
                            ' One matching record per variable is enough.
                            Exit For
                        End If
                    Next
                End If

            Next

        Next

    End Sub

    ''' <summary>
    ''' Lists what the workbook with the given GUID logged for variable tasks in its branch, or
    ''' Nothing when there is none. The GUID is compared upper-cased, as it is stored.
    ''' </summary>
    Private Function allVariablesWrittenByMeBelowMe(theParentHexIndex As String, theGuiOfParentHexIndex As String) As List(Of InfoForLocalVarsFromWorkbook)

        Dim significantPart As String = CommonFunctions.GetSignificantPart(theParentHexIndex)
        Dim myReader As SQLiteDataReader = GetReader("SELECT RowID, HexIndexOfWorkbookTask, GuidOfWorkbookTask, HexIndexOfVariableTask, VarName, WrittenFrom, Type, StringValue, DoubleValue FROM LocalVarsFromWorkbooks WHERE HexIndexOfVariableTask LIKE '" & Replace(significantPart, "'", "''") & "%' and GuidOfWorkbookTask = '" & Replace(theGuiOfParentHexIndex.ToUpper, "'", "''") & "'")
        If Not myReader.HasRows Then
            myReader.Close()
            Return Nothing
        End If
        Dim toReturn As List(Of InfoForLocalVarsFromWorkbook) = New List(Of InfoForLocalVarsFromWorkbook)()
        While myReader.Read
            Dim varInfo As InfoForLocalVarsFromWorkbook = New InfoForLocalVarsFromWorkbook
            varInfo.hexIndexOfVariableTask = myReader.GetString(myReader.GetOrdinal("HexIndexOfVariableTask"))
            varInfo.hexIndexOfWorkbookTask = myReader.GetString(myReader.GetOrdinal("HexIndexOfWorkbookTask"))
            varInfo.rowID = myReader.GetInt64(myReader.GetOrdinal("RowID"))
            ' This field is filled from the argument, not from the column.
            varInfo.gUIDOfWrittingWorkbook = theGuiOfParentHexIndex
            varInfo.varName = myReader.GetString(myReader.GetOrdinal("VarName"))
            varInfo.writtenFrom = myReader.GetString(myReader.GetOrdinal("WrittenFrom"))
            varInfo.type = myReader.GetInt32(myReader.GetOrdinal("Type"))
            varInfo.varText = myReader.GetString(myReader.GetOrdinal("StringValue"))
            varInfo.varValue = myReader.GetDouble(myReader.GetOrdinal("DoubleValue"))
            toReturn.Add(varInfo)
        End While
        myReader.Close()
        Return toReturn
    End Function

    ''' <summary>
    ''' Lists every logged write to one variable of one task, from any workbook. VarName is compared
    ''' upper-cased to match how it is stored, and Nothing comes back when nothing is logged.
    ''' </summary>
    Private Function allTaksWrittingToMyVariable(theHexIndexOfVariableTask As String, theVariableName As String) As List(Of InfoForLocalVarsFromWorkbook)

        Dim myReader As SQLiteDataReader = GetReader("SELECT RowID, HexIndexOfWorkbookTask, GuidOfWorkbookTask, HexIndexOfVariableTask, VarName, WrittenFrom, Type, StringValue, DoubleValue FROM LocalVarsFromWorkbooks WHERE HexIndexOfVariableTask = '" & Replace(theHexIndexOfVariableTask, "'", "''") & "' and VarName = '" & Replace(theVariableName.ToUpper, "'", "''") & "'")
        If Not myReader.HasRows Then
            myReader.Close()
            Return Nothing
        End If
        Dim toReturn As List(Of InfoForLocalVarsFromWorkbook) = New List(Of InfoForLocalVarsFromWorkbook)()
        While myReader.Read
            Dim varInfo As InfoForLocalVarsFromWorkbook = New InfoForLocalVarsFromWorkbook
            varInfo.hexIndexOfVariableTask = myReader.GetString(myReader.GetOrdinal("HexIndexOfVariableTask"))
            varInfo.hexIndexOfWorkbookTask = myReader.GetString(myReader.GetOrdinal("HexIndexOfWorkbookTask"))
            varInfo.rowID = myReader.GetInt64(myReader.GetOrdinal("RowID"))
            varInfo.gUIDOfWrittingWorkbook = myReader.GetString(myReader.GetOrdinal("GuidOfWorkbookTask"))
            'already there since the theHexIndexOfVariableTask and varName have been given in the where clause
            varInfo.varName = myReader.GetString(myReader.GetOrdinal("VarName"))
            varInfo.writtenFrom = myReader.GetString(myReader.GetOrdinal("WrittenFrom"))
            varInfo.type = myReader.GetInt32(myReader.GetOrdinal("Type"))
            varInfo.varText = myReader.GetString(myReader.GetOrdinal("StringValue"))
            varInfo.varValue = myReader.GetDouble(myReader.GetOrdinal("DoubleValue"))
            toReturn.Add(varInfo)
        End While
        myReader.Close()
        Return toReturn
    End Function

    ''' <summary>
    ''' Runs the same query as allTaksWrittingToMyVariable, but keeps the caller's spelling of the
    ''' variable name in varName.
    ''' </summary>
    Private Function getVariableWrittenFromWorkbookInfo(theHexIndexOfTheVariable As String, theVariableName As String) As List(Of InfoForLocalVarsFromWorkbook)

        Dim myReader As SQLiteDataReader = GetReader("SELECT RowID, HexIndexOfWorkbookTask, GuidOfWorkbookTask, HexIndexOfVariableTask, VarName, WrittenFrom, Type, StringValue, DoubleValue FROM LocalVarsFromWorkbooks WHERE HexIndexOfVariableTask = '" & Replace(theHexIndexOfTheVariable, "'", "''") & "' and VarName = '" & Replace(theVariableName.ToUpper, "'", "''") & "'")
        If Not myReader.HasRows Then
            myReader.Close()
            Return Nothing
        End If
        Dim toReturn As List(Of InfoForLocalVarsFromWorkbook) = New List(Of InfoForLocalVarsFromWorkbook)()
        While myReader.Read
            Dim varInfo As InfoForLocalVarsFromWorkbook = New InfoForLocalVarsFromWorkbook
            varInfo.hexIndexOfVariableTask = myReader.GetString(myReader.GetOrdinal("HexIndexOfVariableTask"))
            varInfo.hexIndexOfWorkbookTask = myReader.GetString(myReader.GetOrdinal("HexIndexOfWorkbookTask"))
            varInfo.rowID = myReader.GetInt64(myReader.GetOrdinal("RowID"))
            varInfo.gUIDOfWrittingWorkbook = myReader.GetString(myReader.GetOrdinal("GuidOfWorkbookTask"))
            varInfo.varName = theVariableName
            varInfo.writtenFrom = myReader.GetString(myReader.GetOrdinal("WrittenFrom"))
            varInfo.type = myReader.GetInt32(myReader.GetOrdinal("Type"))
            varInfo.varText = myReader.GetString(myReader.GetOrdinal("StringValue"))
            varInfo.varValue = myReader.GetDouble(myReader.GetOrdinal("DoubleValue"))
            toReturn.Add(varInfo)
        End While
        myReader.Close()
        Return toReturn
    End Function
    ''' <summary>
    ''' Places indexToGetInfoAbout relative to referenceIndex using prefix tests on significant
    ''' parts. Equal strings are checked first, then below (the index starts with the reference's
    ''' part), then above (the reference starts with the index's part), and otherwise elsewhere. For
    ''' example, if the reference's part is '0A', then '0A05' is below it.
    ''' </summary>
    Private Function whereIsThisIndex(referenceIndex As String, indexToGetInfoAbout As String) As PositionOfHexIndex

        If referenceIndex = indexToGetInfoAbout Then Return PositionOfHexIndex.sameAsMeSameIndex
        Dim significantPart As String = CommonFunctions.GetSignificantPart(referenceIndex)
        If indexToGetInfoAbout.StartsWith(significantPart) Then
            Return PositionOfHexIndex.belowMeInMyBranch
        Else
            significantPart = CommonFunctions.GetSignificantPart(indexToGetInfoAbout)
            If referenceIndex.StartsWith(significantPart) Then Return PositionOfHexIndex.aboveMeInHigherBranch
        End If

        Return PositionOfHexIndex.soweWhereElse

    End Function

#End Region
    ''' <summary>
    ''' Drops the reference held in GlobalVariables.
    ''' </summary>
    Sub InvalidateGlobalVariables()
        Me.GlobalVariables = Nothing

    End Sub

#End Region ':METHODES


End Class
End Namespace
