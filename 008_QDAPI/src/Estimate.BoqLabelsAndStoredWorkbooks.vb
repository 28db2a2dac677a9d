' Reads and rewrites per-task fields of the BoQ table, maps task hex indexes to screen positions
' and back, and moves workbook files in and out of the Environ table. The label and owner writers
' load a position-ordered slice of BoQ into a DataSet and overwrite one column by array index.
' They then push the changed rows back through the adapter. Most queries filter on the
' ProgressStatement member, while the workbook loaders take a statement number as a parameter. The
' loaders copy a stored file to a temporary path, open it with SpreadsheetGear and delete the
' file.
#Region "Imports"

Imports System.IO
Imports System.Windows.Forms
Imports SpreadsheetGear
Imports System.Data
Imports System.Data.Common
Imports System.Data.SQLite
Imports LorsaTro.Data
Imports LorsaTro.Common.CommonUtility

#End Region

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable


    ''' <summary>
    ''' ArrayWithLabels is matched by index to rows ordered by BOQPosOnScreen, then BOQHexIndex.
    ''' Without StartingTaskIndex, only rows with BOQPosOnScreen &gt;= 0 are taken. With it, only
    ''' rows whose hex index starts with its significant part are taken, so one branch is
    ''' relabelled.
    ''' </summary>
    Public Sub RenumberBoqWithData(ArrayWithLabels() As String, Optional StartingTaskIndex As String = "")

        'un tableau labels dans l'ordre des Position contient les 
        Dim BoQCmd As SQLiteDataAdapter
        If StartingTaskIndex <> "" Then
            ' Single quotes are doubled before going into the LIKE literal, and the trailing %
            ' turns it into a prefix match.
            BoQCmd = New SQLiteDataAdapter("SELECT RowID, BOQHexIndex, BOQPosOnScreen, BOQLabel FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex LIKE '" & Replace(GetSignificantPart(StartingTaskIndex), "'", "''") & "%' ORDER BY BOQPosOnScreen, BOQHexIndex", EstimateConnection)
            Dim blop1 As Integer = GetLevel(StartingTaskIndex) - 1
        Else
            BoQCmd = New SQLiteDataAdapter("SELECT RowID, BOQHexIndex, BOQPosOnScreen, BOQLabel FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQPosOnScreen >= 0 ORDER BY BOQPosOnScreen, BOQHexIndex", EstimateConnection)
        End If
        ' The command builder gives the adapter the update command that Update needs later, and
        ' the selected RowID gives it a row key.
        Dim BoQCB As SQLiteCommandBuilder = New SQLiteCommandBuilder(BoQCmd)
        Dim BoQDs As DataSet = New DataSet
        BoQCmd.Fill(BoQDs, "BoQ")

        'une seule raison à introduire un tableau ordonné des labels dans l'ordre de BoQ
        ' ne pas bêtement modifier l'arbre car il oblige à faire un tri des labels par profondeur d'arbre
        ' au lieu de pouvoir les modifier un par un.

        ' et donc meme pas necessaire de faire un tri des labels
        If BoQDs.Tables("BoQ").Rows.Count > 0 Then
            Dim ii As Integer = 0
            ' Math.Min stops at the shorter of the two. With 5 rows and 3 labels, ii runs 0 to 2,
            ' so rows 3 and 4 keep their labels. Extra labels are ignored.
            For ii = 0 To Math.Min(BoQDs.Tables("BoQ").Rows.Count - 1, ArrayWithLabels.Length - 1)
                ' The untrimmed values are compared but the trimmed label is stored. A row is
                ' marked modified only when it differs, so Update sends only those rows.
                If BoQDs.Tables("BoQ").Rows(ii)("BOQLabel") <> ArrayWithLabels(ii) Then BoQDs.Tables("BoQ").Rows(ii)("BOQLabel") = ArrayWithLabels(ii).Trim
            Next ii
            BoQCmd.Update(BoQDs, "BoQ")
        End If

        ' This runs after Update, so CheckMinutesNeedsCalc, given a list naming WBS_Item, sees the
        ' new labels.
        Dim tb As New List(Of String)
        tb.Add("WBS_Item")
        CheckMinutesNeedsCalc("", tb, True)

        BoQDs.Dispose()
        BoQCmd.Dispose()
    End Sub

    ''' <summary>
    ''' Parses each of the seven rule strings Me(0) to Me(6) into seven fields separated by six
    ''' carets: start text, variable part, end text, level, type, uppercase flag and step.
    ''' </summary>
    Private Sub SetNumberRules()
        Try
            Dim index As Integer
            For index = 0 To 6
                'récupération des règles de numérotation depuis la "registry table"
                Dim ss As String = Me.NumberingNewRule(index)
                Dim wok As Integer() = New Integer(5) {}
                Dim ii As Integer = 1
                For jj As Integer = 0 To 5
                    ' InStr starts at ii, which moves just past the previous caret, so wok holds
                    ' the six caret positions in order.
                    wok(jj) = InStr(ii, Me(index), "^", CompareMethod.Binary)
                    ss = Mid(ss, ii + 1, Len(ss))
                    ii = wok(jj) + 1
                Next
                ss = Me(index)
                ' For "A^1^.^2^0^True^1", the carets sit at 2, 4, 6, 8, 10 and 15. This gives
                ' start "A", variable "1", end ".", level 2, type 0, uppercase True and step 1.
                NumberingArray.NumberingArray(index).NB_start = Mid(ss, 1, wok(0) - 1)
                NumberingArray.NumberingArray(index).NB_Variable = Mid(ss, wok(0) + 1, wok(1) - wok(0) - 1)
                NumberingArray.NumberingArray(index).NB_End = Mid(ss, wok(1) + 1, wok(2) - wok(1) - 1)
                NumberingArray.NumberingArray(index).NB_Level = CInt(Mid(ss, wok(2) + 1, wok(3) - wok(2) - 1))
                NumberingArray.NumberingArray(index).NB_Type = CType(CInt(Mid(ss, wok(3) + 1, wok(4) - wok(3) - 1)), NumberingRules.Type_NB)
                NumberingArray.NumberingArray(index).NB_Ucase = CBool(Mid(ss, wok(4) + 1, wok(5) - wok(4) - 1))
                ' Val reads the leading number of everything after the last caret.
                NumberingArray.NumberingArray(index).NB_Pas = CInt(Val(Mid(ss, wok(5) + 1, Len(ss))))
            Next
        Catch ex As Exception
            ' The first failing rule, such as a string with fewer than six carets, ends the loop.
            ' Rules parsed before it are kept, and later indexes keep their earlier values.
            Common.MyMsgBoxForAPI(ex.Message, MsgBoxStyle.Exclamation, "", CType(0, MsgBoxResult))
        End Try
    End Sub

    ''' <summary>
    ''' Same slice and positional matching as RenumberBoqWithData, but for BOQTheTaskOwner. No
    ''' recalculation check follows.
    ''' </summary>
    Public Sub FillOwnerWithData(ArrayWithOwners() As String, Optional StartingTaskIndex As String = "")

        'un tableau owners dans l'ordre des Position contient les 
        Dim BoQCmd As SQLiteDataAdapter
        If StartingTaskIndex <> "" Then
            BoQCmd = New SQLiteDataAdapter("SELECT RowID, BOQTheTaskOwner FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex LIKE '" & Replace(GetSignificantPart(StartingTaskIndex), "'", "''") & "%' ORDER BY BOQPosOnScreen, BOQHexIndex", EstimateConnection)
            Dim blop1 As Integer = GetLevel(StartingTaskIndex) - 1
        Else
            BoQCmd = New SQLiteDataAdapter("SELECT RowID, BOQTheTaskOwner FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQPosOnScreen >= 0 ORDER BY BOQPosOnScreen, BOQHexIndex", EstimateConnection)
        End If
        Dim BoQCB As SQLiteCommandBuilder = New SQLiteCommandBuilder(BoQCmd)
        Dim BoQDs As DataSet = New DataSet
        BoQCmd.Fill(BoQDs, "BoQ")

        'une seule raison à introduire un tableau ordonné des owners dans l'ordre de BoQ
        ' ne pas bêtement modifier l'arbre car il oblige à faire un tri des owners par profondeur d'arbre
        ' au lieu de pouvoir les modifier un par un.

        ' et donc meme pas necessaire de faire un tri des owners
        If BoQDs.Tables("BoQ").Rows.Count > 0 Then
            Dim ii As Integer = 0
            For ii = 0 To Math.Min(BoQDs.Tables("BoQ").Rows.Count - 1, ArrayWithOwners.Length - 1)
                ' Convert.ToString turns a DBNull owner into an empty string, so the comparison
                ' works on rows without an owner.
                If Convert.ToString(BoQDs.Tables("BoQ").Rows(ii)("BOQTheTaskOwner")) <> ArrayWithOwners(ii) Then BoQDs.Tables("BoQ").Rows(ii)("BOQTheTaskOwner") = ArrayWithOwners(ii).Trim
            Next ii
            BoQCmd.Update(BoQDs, "BoQ")
        End If
        BoQDs.Dispose()
        BoQCmd.Dispose()

    End Sub

    Public Function GetRecordCountInBoQ() As Integer
        Dim iCount As Integer = 0
        ' Only the FROM and WHERE part is passed to GetCount. Position 0 is excluded here, unlike
        ' the >= 0 filter used by the label and owner writers.
        Dim mySqlString As String = "FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BoQPosOnScreen > 0"
        iCount = GetCount(mySqlString)
        Return iCount
    End Function

    ''' <summary>
    ''' Looks up a task by exact hex index and returns its screen position. An unknown index closes
    ''' the reader and throws QDAPIException 30089.
    ''' </summary>
    Public Function GetPositionFromID(taskindex As String) As Integer
        Dim tmpRdr As SQLiteDataReader
        tmpRdr = getReader("SELECT BOQHexIndex, BOQPosOnScreen FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex = '" & Replace(taskindex, "'", "''") & "'")
        If Not tmpRdr.HasRows Then
            tmpRdr.Close()
            GetPositionFromID = -1
            Throw New QDAPIException(30089)
        End If
        tmpRdr.Read()
        ' If several rows match, the first one read gives the result.
        GetPositionFromID = tmpRdr.GetInt32(tmpRdr.GetOrdinal("BOQPosOnScreen"))
        tmpRdr.Close()
    End Function

    ''' <summary>
    ''' Inverse of GetPositionFromID. Format with "0" writes the integer without separators for the
    ''' SQL text.
    ''' </summary>
    Public Function GetIDFromPosition(position As Integer) As String
        Dim tmpRdr As SQLiteDataReader
        tmpRdr = getReader("SELECT BOQHexIndex, BOQPosOnScreen FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQPosOnScreen = " & Format(position, "0"))
        If Not tmpRdr.HasRows Then
            tmpRdr.Close()
            GetIDFromPosition = ""
            Throw New QDAPIException(30089)
        End If
        tmpRdr.Read()
        GetIDFromPosition = tmpRdr.GetString(tmpRdr.GetOrdinal("BOQHexIndex"))
        tmpRdr.Close()
    End Function


    ''' <summary>
    ''' For the current statement, this returns the in-memory WBSWorkbook itself. Otherwise it loads
    ''' the #BOQ# file stored for the requested statement and returns Nothing when no file was
    ''' written.
    ''' </summary>
    Public Function GetWBSWorkbook(ProgressStatement As Integer) As IWorkbook

        If ProgressStatement = Me.ProgressStatement Then
            GetWBSWorkbook = WBSWorkbook
            Exit Function
        End If

        Dim savinglocation = GetQdvTempFileName("tmp", "QDVTempFiles", "QDVtemp_", False)
        GetAFileFromEnvironTable("#BOQ#", savinglocation, True, ProgressStatement)

        Dim iCultInfo As New System.Globalization.CultureInfo(My.Application.Culture.Name)
        If File.Exists(savinglocation) Then
            Dim AnOpenedWorkbook As IWorkbook = Factory.GetWorkbook(savinglocation, iCultInfo)
            ' Iterative calculation is enabled and background calculation is turned off on the
            ' workbook set of the loaded copy.
            AnOpenedWorkbook.WorkbookSet.Iteration = True
            AnOpenedWorkbook.WorkbookSet.BackgroundCalculation = False
            AnOpenedWorkbook.FullName = "WBS"
            ' The temporary file is removed once the workbook has been opened from it.
            File.Delete(savinglocation)
            ' Mnemonics are created on this loaded copy as well.
            CreateWBSMnemonics(AnOpenedWorkbook)
            GetWBSWorkbook = AnOpenedWorkbook
        Else
            GetWBSWorkbook = Nothing
        End If
    End Function

    Public Function GetOverheadWorkbook(ProgressStatement As Integer) As IWorkbook

        ' The parameterless overload handles the current statement, so no file is read.
        If ProgressStatement = Me.ProgressStatement Then GetOverheadWorkbook = GetOverheadWorkbook() : Exit Function

        Dim savinglocation = GetQdvTempFileName("tmp", "QDVTempFiles", "QDVtemp_", False)
        GetAFileFromEnvironTable("#OVERHEAD#", savinglocation, True, ProgressStatement)

        Dim iCultInfo As New System.Globalization.CultureInfo(My.Application.Culture.Name)
        If File.Exists(savinglocation) Then
            Dim AnOpenedWorkbook As IWorkbook = Factory.GetWorkbook(savinglocation, iCultInfo)
            AnOpenedWorkbook.WorkbookSet.Iteration = True
            AnOpenedWorkbook.WorkbookSet.BackgroundCalculation = False
            AnOpenedWorkbook.FullName = "Overhead"
            Try
                File.Delete(savinglocation)
            Catch
            End Try
            GetOverheadWorkbook = AnOpenedWorkbook
        Else
            GetOverheadWorkbook = Nothing
        End If
    End Function

    Private Sub GetWbsWorkbookFile(savinglocation As String, replace As Boolean)
        GetAFileFromEnvironTable("#BOQ#", savinglocation, replace, ProgressStatement)
    End Sub

    ''' <summary>
    ''' Unlike GetWBSWorkbook, this always loads from Environ, even for the current statement. It
    ''' uses an xlsx temp name and sets manual calculation, so formulas are not recalculated on
    ''' their own.
    ''' </summary>
    Public Function GetWbsWorkbook2(ProgressStatement As Integer) As IWorkbook

        Dim savinglocation = MyAPI.GetQdvTempFileName("xlsx", "QDVtemp_", False)
        GetAFileFromEnvironTable("#BOQ#", savinglocation, True, ProgressStatement)

        Dim iCultInfo As New System.Globalization.CultureInfo(My.Application.Culture.Name)
        If File.Exists(savinglocation) Then
            Dim AnOpenedWorkbook As IWorkbook = Factory.GetWorkbook(savinglocation, iCultInfo)
            AnOpenedWorkbook.WorkbookSet.Iteration = True
            AnOpenedWorkbook.WorkbookSet.BackgroundCalculation = False
            AnOpenedWorkbook.WorkbookSet.Calculation = Calculation.Manual
            AnOpenedWorkbook.FullName = "WBS"
            Try
                File.Delete(savinglocation)
            Catch ex As Exception
            End Try

            CreateWBSMnemonics(AnOpenedWorkbook)
            GetWbsWorkbook2 = AnOpenedWorkbook
        Else
            GetWbsWorkbook2 = Nothing
        End If
    End Function

    Private Sub SaveWbsWorkbook(sourcelocation As String)
        SaveAFileToEnvironTable("#BOQ#", sourcelocation, "", -1)
    End Sub

    Public Function GetOriginalCustomerBoQ(savinglocation As String, replace As Boolean) As String
        ' Returns whatever GetAFileFromEnvironTable returns for the #ORIGINALBOQ# entry of the
        ' current statement.
        Return GetAFileFromEnvironTable("#ORIGINALBOQ#", savinglocation, replace, ProgressStatement)
    End Function

    ''' <summary>
    ''' Tells whether the task has rows below it. A row under the prefix whose significant part is
    ''' strictly longer lies deeper in the tree. The task's own row has equal length and does not
    ''' count.
    ''' </summary>
    Public Function hexIDMatchesABranch(taskindex As String) As Boolean
        ' Indexes starting with YYY or ZZZ are never treated as branches and skip the query.
        If taskindex.StartsWith("YYY") OrElse taskindex.StartsWith("ZZZ") Then
            Return False
        End If
        Dim significantpart = GetSignificantPart(taskindex)
        Dim tmpRdr As SQLiteDataReader = getReader("SELECT BOQHexIndex FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex LIKE '" & Replace(significantpart, "'", "''") & "%'")
        If tmpRdr.HasRows Then
            While tmpRdr.Read
                If GetSignificantPart(EnsureNotNullString(tmpRdr.GetString(tmpRdr.GetOrdinal("BOQHexIndex")))).Length > significantpart.Length Then
                    tmpRdr.Close()
                    Return True
                End If
            End While
        End If
        tmpRdr.Close()
        Return False
    End Function

    ''' <summary>
    ''' Saves a file 
    ''' Note that the caller is responsible for getting rid of the file located at savinglocation after it has been save in the environ table
    ''' </summary>
    ''' <param name="sourcelocation">savinglocation: where to save the file and where to find it</param>
    Private Sub SaveOriginalCustomerBoQ(sourcelocation As String)
        SaveAFileToEnvironTable("#ORIGINALBOQ#", sourcelocation, "", -1)
    End Sub

    Public Sub RemoveTPMapFileImage()
        Dim cmd As SQLiteCommand = getNewCommand()
        ' Deletes by uppercase ID for the current statement only. mustrecord is then raised so the
        ' change is recorded.
        SQLiteExecNonQuery("DELETE FROM Environ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND UPPER(ID)= '" & UCase("#TOPDOWNTPMAPFILE#") & "'", cmd)
        cmd.Dispose()
        mustrecord = True
    End Sub

    Public Sub RemoveWbsWorkbook()
        Dim cmd As SQLiteCommand = getNewCommand()
        ' Same removal as RemoveTPMapFileImage, for the #BOQ# workbook entry.
        SQLiteExecNonQuery("DELETE FROM Environ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND UPPER(ID)= '" & UCase("#BOQ#") & "'", cmd)
        cmd.Dispose()
        mustrecord = True
    End Sub
End Class
End Namespace
