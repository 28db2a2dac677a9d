' These are cleanup and schema-maintenance routines of the Estimate class that work on the SQLite
' estimate database through EstimateConnection. Most cleanups are limited to the current
' ProgressStatement. They treat the BoQ as a tree: a LIKE pattern built from GetSignificantPart of
' a row's BoQHexIndex selects that row's branch. Rows are read in BoQHexIndex order, so a prefix
' sorts before its extensions. A reference prefix then lets the loop skip every descendant of a
' branch it has already accepted. The set-of-fields routines rewrite or delete rows in several
' minute tables, then rebuild the cached minutes column map (VarColsMinutes), reset calculation
' flags and raise a schema-changed event.
Imports System.IO
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Threading
Imports Qdv
Imports System.Drawing
Imports System.Math
Imports DocumentFormat.OpenXml.Wordprocessing
Imports LorsaTro.Common
Imports KS.Gantt.Data
Imports KS.Gantt.Model
Imports System.Transactions
Imports Qdv.CommonApi.CommonObjects
Imports Qdv.CommonApi.CommonFunctions
Imports System.Data.SQLite
Imports Qdv.UserApi.UserFunctions
Imports Qdv.CommonApi
Imports System.Net.Mail
Imports System.Text.Encoding
Imports SpreadsheetGear
Imports LorsaTro.Data
Imports System.Data.SqlClient
Imports Newtonsoft.Json

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

#Region "Detected field Information"

#End Region

#Region "Attributes"

#End Region

#Region "Optional Tasks"

    ''' <summary>
    ''' Cleanup miss placed Optional Markers
    ''' </summary>
    '''
    Public Sub CleanUpOptionalTasks()
        Dim Reader As SQLiteDataReader
        ' Every leftover marker value 2 in this progress statement is first reset to 0, so markers
        ' from an earlier run do not survive for rows no longer under an option.
        Dim AdeSQLCOmmand As New SQLiteCommand("Update Boq Set BoQIsAnOption = 0 Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoqIsAnOption = 2", EstimateConnection)
        Dim A2 As String
        Dim A3 As String
        Dim AdaptSQLCommand As New SQLiteDataAdapter(AdeSQLCOmmand)
        Dim DTable As DataTable
        Dim DRow As DataRow

        AdeSQLCOmmand.ExecuteNonQuery()

        DTable = New DataTable

        ' The adapter wraps this same command object, so changing CommandText before Fill changes
        ' what the adapter reads. Only non-minute rows flagged 1 are loaded into a snapshot table.
        AdeSQLCOmmand.CommandText = "Select BoQHexIndex From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQIsAnOption = 1 AND BoQIsAMinute = 0"
        AdaptSQLCommand.Fill(DTable)

        For Each DRow In DTable.Rows
            A2 = DRow.Item(0)
            A3 = GetSignificantPart(A2)

            ' Every other row whose index starts with the option row's significant part is marked
            ' 2. The option row keeps its value 1 because of the explicit inequality on its own
            ' index.
            AdeSQLCOmmand.CommandText = "Update BoQ Set BoQIsAnOption = 2 Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQHexIndex Like '" & A3 & "%' AND BoQHexIndex <> '" & A2 & "'"

            AdeSQLCOmmand.ExecuteNonQuery()

        Next
        AdeSQLCOmmand.Dispose()
        AdaptSQLCommand.Dispose()

    End Sub

#End Region

#Region "Allocated Quantities "

    ''' <summary>
    ''' Deletes Allocated Quantities equal to 0 or 1
    ''' </summary>
    Public Sub CleanupQEvalWBS()

        ' Unlike the other cleanups, this statement has no ProgressStatement filter, so matching
        ' rows of every progress statement are removed.
        Dim AdeSQLCommand As New SQLiteCommand("DELETE FROM DataBoqFreeCols Where ColumnID = 'QUANTITY_FOR_EVALUATION_WBS' and (NumericValues = 0 or NumericValues = 1)", EstimateConnection)

        AdeSQLCommand.ExecuteNonQuery()

        AdeSQLCommand.Dispose()

    End Sub


#End Region

#Region "Task Owners"

    Public Sub CleanUpTaskOwners()
        Dim ReferenceCode As String

        Dim A0 As String
        Dim A2 As String
        Dim A3 As String

        Dim AdeSQLCOmmand As SQLiteCommand
        Dim AdaptSQLCommand As SQLiteDataAdapter
        Dim DTable As DataTable
        Dim DRow As DataRow

        ' This cleanup runs only when UserPath is empty; otherwise the method returns without
        ' changing anything.
        If UserPath <> "" Then Exit Sub

        ' A trailing backslash is appended to non-empty owners that lack one. Later prefix tests
        ' use LIKE 'owner%', so owner "A\" then matches "A\B\" but not "AB\".
        AdeSQLCOmmand = New SQLiteCommand("Update BOQ Set BoQTheTaskOwner = BoQTheTaskOwner || '\' Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQTheTaskOwner NOT Like '%\' AND BoQTheTaskOwner <> ''", EstimateConnection)

        AdeSQLCOmmand.ExecuteNonQuery()

        ReferenceCode = ""
        ' The rows are loaded once into a DataTable, so updates made inside the loop do not change
        ' the values iterated later. A row whose owner was cleared is still visited with its old
        ' owner.
        AdeSQLCOmmand.CommandText = "Select BoQTheTaskOwner, BoQHexIndex From BOQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQTheTaskOwner <> '' AND BOQIsAMinute = 0 Order by BoQHexIndex"
        AdaptSQLCommand = New SQLiteDataAdapter(AdeSQLCOmmand)
        DTable = New DataTable
        AdaptSQLCommand.Fill(DTable)

        For Each DRow In DTable.Rows
            A0 = DRow.Item(0)
            A2 = DRow.Item(1)
            A3 = GetSignificantPart(A2)

            ' Rows inside the branch last stored in ReferenceCode are skipped. A row starts a new
            ' check when no branch is accepted yet or its significant part falls outside that
            ' branch.
            If ReferenceCode = "" OrElse Not A3.StartsWith(ReferenceCode) Then
                ' This counts rows in the branch whose owner does not start with this row's owner.
                ' An empty owner never matches, so it is counted too.
                AdeSQLCOmmand.CommandText = "Select Count(*) from BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQHexIndex Like '" & A3 & "%' AND NOT BoQTheTaskOwner Like '" & A0.Replace("'", "''") & "%'"

                If CInt(AdeSQLCOmmand.ExecuteScalar()) > 0 Then
                    AdeSQLCOmmand.CommandText = "Select Count(*) from BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQHexIndex Like '" & A3 & "%' AND BoQTheTaskOwner <> ''"

                    ' More than one owned row in a branch with some disagreement means a
                    ' descendant holds a different owner. Only this row's owner is cleared, and
                    ' ReferenceCode stays unchanged so the descendants are examined in turn.
                    If CInt(AdeSQLCOmmand.ExecuteScalar()) > 1 Then
                        AdeSQLCOmmand.CommandText = "Update BOQ Set BoQTheTaskOwner = '' Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQHexIndex = '" & A2 & "'"

                        AdeSQLCOmmand.ExecuteNonQuery()

                    Else
                        ' In this branch only this row has an owner, so it is copied to every row
                        ' in the branch whose owner does not already start with it. The branch is
                        ' then accepted so its descendants are skipped.
                        AdeSQLCOmmand.CommandText = "Update BOQ Set BoQTheTaskOwner = '" & A0.Replace("'", "''") & "' Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQHexIndex Like '" & A3 & "%' AND NOT BoQTheTaskOwner Like '" & A0.Replace("'", "''") & "%'"

                        AdeSQLCOmmand.ExecuteNonQuery()

                        ReferenceCode = A3
                    End If
                Else
                    ' Every row in the branch already carries an owner starting with this one, so
                    ' the branch is accepted as it is.
                    ReferenceCode = A3
                End If
            End If
        Next
        AdeSQLCOmmand.Dispose()
        AdaptSQLCommand.Dispose()
    End Sub

#End Region

#Region "CLeanup of fiels where propagation involves"
    ''' <summary>
    '''  'Cleanup the fields wehre propagation isinvolved in WBS
    ''' </summary>
    Public Sub CleanUpWBSWithPropagationFields()
        Dim Coldef As ColumnDefiner

        ' Only columns with bit 8 set and bit 4 clear in AllowEntryDef are cleaned. For example, a
        ' value of 9 qualifies, while 12 does not because bit 4 is set.
        For Each ColDef In VarColsMinutes.Values
            If (Coldef.AllowEntryDef And 8) <> 0 Then

                ' Propagate value for fields specified as previously filled or merged even if not atleast an empty field needs to be filled
                If (Coldef.AllowEntryDef And 4) = 0 Then

                    CleanUpWBSWithPropagationFields(ColDef)

                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Cleans up the Propagation fields from their values when needed
    ''' </summary>
    ''' <param name="Coldef"></param>
    Private Sub CleanUpWBSWithPropagationFields(ByVal Coldef As ColumnDefiner)

        Dim ColumnID As String
        Dim RowID As Long
        Dim BaseTable As String

        Dim BoQVal As String
        Dim BoQValNumeric As Double
        Dim BoqHexIndex As String
        Dim SignificantIndex As String
        Dim BoqIndexLen As Integer
        Dim ReferenceCode As String

        Dim valinbaseleveltext As String

        Dim valinbaseleveldouble As Double

        Dim valinbaseleveldate As DateTime
        Dim valinbaseleveldateJulian As Double
        Dim resultofeval As Integer
        Dim Reader As SQLiteDataReader
        Dim AdeSQLCOmmand As SQLiteCommand
        Dim Dtable As DataTable
        Dim AdaptSQLCommand As SQLiteDataAdapter
        Dim DRow As DataRow

        ColumnID = Coldef.ColumnId

        AdeSQLCOmmand = New SQLiteCommand("", EstimateConnection)

        ' Both parameters are created once with placeholder values and reassigned per row. Only
        ' the one matching the column's UseWhat is referenced by the queries.
        Common.AddParameter2Cmd(AdeSQLCOmmand, "@NumericValue", DbType.Double, 4, 0)
        Common.AddParameter2Cmd(AdeSQLCOmmand, "@TextValue", DbType.String, 8, "")

        ReferenceCode = ""
        BaseTable = ""

        ' This is a snapshot, in index order, of every non-minute row's entry for this column in
        ' the current progress statement. Deletions and propagations inside the loop do not alter
        ' it.
        AdeSQLCOmmand.CommandText = "Select NumericValues, TextValue, BoQHexIndex, d.RowId From BOQ b Inner Join DataBoQFreeCols d On b.RowID = d.IdInBoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND ColumnID = '" & ColumnID & "' AND BOQIsAMinute = 0 Order by BoQHexIndex"
        AdaptSQLCommand = New SQLiteDataAdapter(AdeSQLCOmmand)
        Dtable = New DataTable

        AdaptSQLCommand.Fill(Dtable)

        For Each DRow In Dtable.Rows

            BoQValNumeric = DRow.Item(0)
            BoQVal = DRow.Item(1)
            BoqHexIndex = DRow.Item(2)
            RowID = DRow.Item(3)

            SignificantIndex = GetSignificantPart(BoqHexIndex)

            ' Rows inside a branch already stored in ReferenceCode are skipped. ReferenceCode is
            ' set only when no entry in the branch holds a different value.
            If ReferenceCode = "" OrElse Not SignificantIndex.StartsWith(ReferenceCode) Then
                Select Case Coldef.UseWhat
                    Case ColumnDefiner.NumericOrText.Numeric
                        AdeSQLCOmmand.Parameters("@NumericValue").Value = BoQValNumeric
                        ' This counts entries in the branch, this row included, whose numeric
                        ' value differs from this row's value.
                        AdeSQLCOmmand.CommandText = "Select Count(*) from BoQ b Inner Join DataBoQFreeCols d On b.RowID = d.IdInBoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND ColumnID = '" & ColumnID & "' AND BoQHexIndex Like '" & SignificantIndex & "%' AND NOT NumericValues = @NumericValue"

                        resultofeval = AdeSQLCOmmand.ExecuteScalar()

                        ' A differing value lower down means this row's value is not shared by the
                        ' whole branch, so only this row's entry is removed. The descendants are
                        ' still processed later because ReferenceCode is not updated.
                        If resultofeval > 0 Then
                            'Entry with a value different from level above exist, therefore the level above's values gets deleted
                            AdeSQLCOmmand.CommandText = "Delete From DataBoQFreeCols Where RowID = " & RowID

                            resultofeval = AdeSQLCOmmand.ExecuteNonQuery()

                            Me.MustReindex = True
                        Else

                            ' Putting ColumnID in the ON clause keeps rows without an entry for
                            ' this column, and IS NULL then counts exactly those rows in the
                            ' branch.
                            AdeSQLCOmmand.CommandText = "Select Count(*) from BoQ b Left Join DataBoQFreeCols d On b.RowID = d.IdInBoQ AND ColumnID = '" & ColumnID & "' Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQHexIndex Like '" & SignificantIndex & "%' AND ColumnID is NULL"

                            resultofeval = AdeSQLCOmmand.ExecuteScalar

                            If resultofeval > 0 Then
                                'One line has no value, therefore the level above's value gets deleted
                                AdeSQLCOmmand.CommandText = "Select Count(*) from BoQ b Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQHexIndex Like '" & SignificantIndex & "%'"

                                Dim NumberOfItemsInBranch As Integer

                                NumberOfItemsInBranch = AdeSQLCOmmand.ExecuteScalar()

                                ' The branch count includes this row, which has an entry. Example:
                                ' in a 5-row branch with 2 empty rows, 2 + 1 <> 5, so other rows
                                ' share the value and this row's entry is deleted. With 4 empty
                                ' rows, 4 + 1 = 5, so only this row holds the value and it is
                                ' pushed down.
                                If resultofeval + 1 <> NumberOfItemsInBranch Then

                                    AdeSQLCOmmand.CommandText = "Delete From DataBoQFreeCols Where RowID = " & RowID

                                    resultofeval = AdeSQLCOmmand.ExecuteNonQuery()

                                    Me.MustReindex = True
                                Else
                                    'Case where there is already no value in the level above
                                    If Coldef.FieldFormat = FieldFormat.Date_DD_MM_YYYY Then
                                        Try
                                            valinbaseleveldateJulian = Common.DateTimeFromJulianDay(BoQValNumeric, 0).ToOADate

                                            PerformEditFreeField(valinbaseleveldateJulian.ToString, ColumnID, BoqHexIndex, ChildOptions.BranchAndSubBranchesAndMinutes, False, Coldef)

                                        Catch ex2 As Exception
                                        End Try
                                    Else
                                        ' This writes the value to the branch, its sub-branches
                                        ' and its minutes through PerformEditFreeField, which
                                        ' fills the empty rows counted above.
                                        PerformEditFreeField(BoQValNumeric.ToString, ColumnID, BoqHexIndex, ChildOptions.BranchAndSubBranchesAndMinutes, False, Coldef)

                                    End If

                                    Me.MustReindex = True
                                End If
                            End If
                            ' The branch is accepted whether or not an entry was deleted or
                            ' propagated, since no row in it holds a different value.
                            ReferenceCode = SignificantIndex
                        End If
                    Case Else
                        AdeSQLCOmmand.Parameters("@TextValue").Value = BoQVal
                        ' The text path mirrors the numeric one but compares TextValue through the
                        ' @TextValue parameter.
                        AdeSQLCOmmand.CommandText = "Select Count(*) from BoQ b Inner Join DataBoQFreeCols d On b.RowID = d.IdInBoQ Where ProgressStatementItBelongs = " & ProgressStatement & " And ColumnID = '" & ColumnID & "' AND BoQHexIndex Like '" & SignificantIndex & "%' AND NOT TextValue = @TextValue"

                        resultofeval = AdeSQLCOmmand.ExecuteScalar

                        If resultofeval > 0 Then
                            AdeSQLCOmmand.CommandText = "Delete From DataBoQFreeCols Where RowID = " & RowID

                            resultofeval = AdeSQLCOmmand.ExecuteNonQuery()

                            Me.MustReindex = True
                        Else
                            AdeSQLCOmmand.CommandText = "Select Count(*) from BoQ b Left Join DataBoQFreeCols d On b.RowID = d.IdInBoQ AND ColumnID = '" & ColumnID & "' Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQHexIndex Like '" & SignificantIndex & "%' AND ColumnID is NULL"

                            resultofeval = AdeSQLCOmmand.ExecuteScalar

                            If resultofeval > 0 Then
                                'Method with application of the parent value To all children only if all of the children have no values  AndAlso all of the siblings have no values
                                AdeSQLCOmmand.CommandText = "Select Count(*) from BoQ b Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQHexIndex Like '" & SignificantIndex & "%'"

                                Dim NumberOfItemsInBranch As Integer

                                NumberOfItemsInBranch = AdeSQLCOmmand.ExecuteScalar()

                                ' This uses the same test as the numeric path: if empty rows plus
                                ' this row do not fill the branch, this row's entry is deleted;
                                ' otherwise its text is pushed down to the branch.
                                If resultofeval + 1 <> NumberOfItemsInBranch Then

                                    AdeSQLCOmmand.CommandText = "Delete From DataBoQFreeCols Where RowID = " & RowID

                                    resultofeval = AdeSQLCOmmand.ExecuteNonQuery()

                                    Me.MustReindex = True

                                Else
                                    PerformEditFreeField(BoQVal.ToString, ColumnID, BoqHexIndex, ChildOptions.BranchAndSubBranchesAndMinutes, False, Coldef)

                                    Me.MustReindex = True
                                End If

                            End If
                            ReferenceCode = SignificantIndex
                        End If
                End Select
            End If
        Next
        AdeSQLCOmmand.Dispose()
        AdaptSQLCommand.Dispose()
    End Sub

#End Region

#Region "Merging Dates"
    Public Sub CleanUpMergingDates()
        Dim Reader As SQLiteDataReader
        Dim AdeSQLCOmmand As SQLiteCommand
        Dim A0 As Double
        Dim A1 As Integer
        Dim A2 As String
        Dim A3 As String
        Dim A4 As String
        Dim A5 As Long
        Dim ColumnID As String
        Dim BaseTable As String
        Dim Dtable As DataTable
        Dim DRow As DataRow
        Dim AdaptSQLCommand As SQLiteDataAdapter

        ' Like the task-owner cleanup, this only runs when UserPath is empty.
        If UserPath <> "" Then Exit Sub

        AdeSQLCOmmand = New SQLiteCommand("", EstimateConnection)

        A3 = ""
        BaseTable = ""

        ' Unlike the propagation cleanup, merging dates are never pushed down. A branch whose
        ' entries are not all equal and all present loses the entry of the row heading it.
        AdeSQLCOmmand.CommandText = "Select NumericValues, BoQHexIndex, d.RowID From BOQ b Inner Join DataBoQFreeCols d ON b.RowID = d.IdInBoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND ColumnID = '_MergingDate' AND BOQIsAMinute = 0 Order by BoQHexIndex"
        AdaptSQLCommand = New SQLiteDataAdapter(AdeSQLCOmmand)
        Dtable = New DataTable

        AdaptSQLCommand.Fill(Dtable)

        For Each DRow In Dtable.Rows

            A0 = DRow.Item(0)
            A2 = DRow.Item(1)
            A5 = DRow.Item(2)
            A4 = GetSignificantPart(A2)

            If A3 = "" OrElse Not A4.StartsWith(A3) Then

                ' This counts entries in the branch whose merging date differs from this row's
                ' value.
                AdeSQLCOmmand.CommandText = "Select Count(*) from BoQ b Inner Join DataBoQFreeCols d On b.RowID = d.IdInBoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQHexIndex Like '" & A4 & "%' AND ColumnID = '_MergingDate' AND NumericValues <> @NumericValues"

                Common.AddParameter2Cmd(AdeSQLCOmmand, "@NumericValues", DbType.Double, 4, A0)

                A1 = AdeSQLCOmmand.ExecuteScalar
                ' The missing-entry count is taken only when no differing value was found, so A1
                ' is non-zero if either condition holds.
                If A1 = 0 Then

                    AdeSQLCOmmand.CommandText = "Select Count(*) from BoQ b Left Join DataBoQFreeCols d On b.RowID = d.IdInBoQ AND ColumnID = '_MergingDate' Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQHexIndex Like '" & A4 & "%' AND ColumnID IS NULL"

                    A1 = AdeSQLCOmmand.ExecuteScalar
                End If

                ' On a mismatch, only this row's entry is deleted and ReferenceCode stays
                ' unchanged, so descendants are checked next. Otherwise the branch is uniform and
                ' accepted.
                If A1 > 0 Then
                    AdeSQLCOmmand.CommandText = "Delete from DataBoqFreeCols Where RowID = @RowID"
                    Common.AddParameter2Cmd(AdeSQLCOmmand, "@RowID", DbType.Int64, 8, A5)

                    ' The delete is executed through ExecuteScalar. Its return value is
                    ' overwritten before it is read again.
                    A1 = AdeSQLCOmmand.ExecuteScalar
                Else
                    A3 = A4
                End If
            End If
        Next
        AdeSQLCOmmand.Dispose()
        AdaptSQLCommand.Dispose()
    End Sub

#End Region

#Region "Merging Version"
    ''' <summary>
    ''' Deletion of  incoherent merging version
    ''' </summary>
    Public Sub CleanUpMergingVersions()

        Dim Reader As SQLiteDataReader
        Dim AdeSQLCOmmand As SQLiteCommand
        Dim A0 As String
        Dim A1 As Integer
        Dim A2 As String
        Dim A3 As String
        Dim A4 As Long
        Dim A5 As String
        Dim ColumnID As String
        Dim BaseTable As String
        Dim Dtable As DataTable
        Dim DRow As DataRow
        Dim AdaptSQLCommand As SQLiteDataAdapter

        If UserPath <> "" Then Exit Sub

        AdeSQLCOmmand = New SQLiteCommand("", EstimateConnection)

        A3 = ""
        BaseTable = ""

        ' This follows the same branch logic as the merging-date cleanup, comparing
        ' _MergingVersion text through a parameter.
        AdeSQLCOmmand.CommandText = "Select TextValue, BoQHexIndex, d.RowID From BOQ b Inner Join DataBoQFreeCols d ON b.RowID = d.IdInBoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND ColumnID = '_MergingVersion' AND BOQIsAMinute = 0 Order by BoQHexIndex"
        AdaptSQLCommand = New SQLiteDataAdapter(AdeSQLCOmmand)
        Dtable = New DataTable

        AdaptSQLCommand.Fill(Dtable)

        For Each DRow In Dtable.Rows

            A0 = DRow.Item(0)
            A2 = DRow.Item(1)
            A4 = DRow.Item(2)
            A5 = GetSignificantPart(A2)

            If A3 = "" OrElse Not A5.StartsWith(A3) Then

                AdeSQLCOmmand.CommandText = "Select Count(*) from BoQ b Inner Join DataBoQFreeCols d On b.RowID = d.IdInBoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQHexIndex Like '" & A5 & "%' AND ColumnID = '_MergingVersion' AND TextValue <> @TextValue"

                Common.AddParameter2Cmd(AdeSQLCOmmand, "@TextValue", DbType.String, 8, A0)

                A1 = AdeSQLCOmmand.ExecuteScalar
                If A1 = 0 Then

                    AdeSQLCOmmand.CommandText = "Select Count(*) from BoQ b Left Join DataBoQFreeCols d On b.RowID = d.IdInBoQ AND ColumnID = '_MergingVersion' Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQHexIndex Like '" & A5 & "%' AND ColumnID IS NULL"

                    A1 = AdeSQLCOmmand.ExecuteScalar

                End If

                ' A branch with a different version or a row without a version loses the version
                ' of the row heading it. A uniform, complete branch is accepted and skipped.
                If A1 > 0 Then
                    AdeSQLCOmmand.CommandText = "Delete from DataBoqFreeCols Where RowID = @RowID"
                    Common.AddParameter2Cmd(AdeSQLCOmmand, "@RowID", DbType.Int64, 8, A4)

                    A1 = AdeSQLCOmmand.ExecuteScalar
                Else
                    A3 = A5
                End If
            End If
        Next
        AdeSQLCOmmand.Dispose()
        AdaptSQLCommand.Dispose()

    End Sub


#End Region

#Region "Source File"

    Public Sub CleanUpMergingSourceFiles()

        Dim Reader As SQLiteDataReader
        Dim AdeSQLCOmmand As SQLiteCommand
        Dim A0 As String
        Dim A1 As Integer
        Dim A2 As String
        Dim A3 As String
        Dim A4 As Long
        Dim A5 As String
        Dim ColumnID As String
        Dim BaseTable As String
        Dim Dtable As DataTable
        Dim DRow As DataRow
        Dim AdaptSQLCommand As SQLiteDataAdapter

        If UserPath <> "" Then Exit Sub

        AdeSQLCOmmand = New SQLiteCommand("", EstimateConnection)

        A3 = ""
        BaseTable = ""

        ' This applies the same branch logic to _SourceFile.
        AdeSQLCOmmand.CommandText = "Select TextValue, BoQHexIndex, d.RowID From BOQ b Inner Join DataBoQFreeCols d ON b.RowID = d.IdInBoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND ColumnID = '_SourceFile' AND BOQIsAMinute = 0 Order by BoQHexIndex"
        AdaptSQLCommand = New SQLiteDataAdapter(AdeSQLCOmmand)
        Dtable = New DataTable

        AdaptSQLCommand.Fill(Dtable)

        For Each DRow In Dtable.Rows

            A0 = DRow.Item(0)
            A2 = DRow.Item(1)
            A4 = DRow.Item(2)
            A5 = GetSignificantPart(A2)

            If A3 = "" OrElse Not A5.StartsWith(A3) Then
                'ajout du check des sous sous taches
                AdeSQLCOmmand.CommandText = "Select Count(*) from BoQ b Inner Join DataBoQFreeCols d On b.RowID = d.IdInBoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQHexIndex Like '" & A5 & "%' AND ColumnID = '_SourceFile' AND TextValue <> '" & A0.Replace("'", "''") & "'"

                A1 = AdeSQLCOmmand.ExecuteScalar

                If A1 = 0 Then
                    AdeSQLCOmmand.CommandText = "Select Count(*) from BoQ b Left Join DataBoQFreeCols d On b.RowID = d.IdInBoQ AND ColumnID = '_SourceFile' Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQHexIndex Like '" & A5 & "%' AND ColumnID IS NULL"

                    A1 = AdeSQLCOmmand.ExecuteScalar

                End If

                ' On a mismatch or a missing entry this row's source file entry is deleted;
                ' otherwise the branch is accepted.
                If A1 > 0 Then
                    AdeSQLCOmmand.CommandText = "Delete from DataBoqFreeCols Where RowID = @RowID"
                    Common.AddParameter2Cmd(AdeSQLCOmmand, "@RowID", DbType.Int64, 8, A4)

                    A1 = AdeSQLCOmmand.ExecuteScalar
                Else
                    A3 = A5
                End If
            End If
        Next
        AdeSQLCOmmand.Dispose()
        AdaptSQLCommand.Dispose()

    End Sub

#End Region

    ''' <summary>
    ''' Update Minutes Columns definition from the base field commans
    ''' </summary>
    Public Sub ColumnDefinitionAdapted()

        ' VarColsMinutes is the map the propagation cleanup iterates, so it must be rebuilt after
        ' minutes column definitions change.
        VarColsMinutes = GetColumnDefinitionMap(View.Minutes, False, "")

    End Sub

    Public Sub SetOfFieldsRemove(ByVal SetOfFields As List(Of String))

        Dim A As String
        Dim I As Integer

        Dim AdeSQLCommand As New SQLiteCommand("", EstimateConnection)

        A = ""
        I = 0

        ' One placeholder is built per name. For example, two names give "@SetOfFields0,
        ' @SetOfFields1", and both parameters are added to the same command reused by every delete
        ' below.
        For Each B As String In SetOfFields
            If A = "" Then
                A = "@SetOfFields" & I
            Else
                A = A & ", @SetOfFields" & I
            End If
            AdeSQLCommand.Parameters.AddWithValue("@SetOfFields" & I, B)
            I += 1
        Next

        AdeSQLCommand.CommandText = "Delete from DataMinutesMT where SetOfFields IN (" & A & ")"
        AdeSQLCommand.ExecuteNonQuery()

        AdeSQLCommand.CommandText = "Delete from DataMinutesWF where SetOfFields IN (" & A & ")"
        AdeSQLCommand.ExecuteNonQuery()

        AdeSQLCommand.CommandText = "Delete from DataMinutesPL where SetOfFields IN (" & A & ")"
        AdeSQLCommand.ExecuteNonQuery()

        AdeSQLCommand.CommandText = "Delete from DataMinutesPLDetail where SetOfFields IN (" & A & ")"
        AdeSQLCommand.ExecuteNonQuery()

        ' Formatting rows are deleted before the definitions because the subquery finds them
        ' through MincolsDefinition. Running it afterwards would find no column IDs.
        AdeSQLCommand.CommandText = "Delete from MincolsFormatting where ColumnID IN (Select ColumnID from MincolsDefinition where SetOFFields IN (" & A & "))"
        AdeSQLCommand.ExecuteNonQuery()

        AdeSQLCommand.CommandText = "Delete from MincolsDefinition where SetOFFields IN (" & A & ")"
        AdeSQLCommand.ExecuteNonQuery()

        AdeSQLCommand.CommandText = "Delete from SetOfFieldInfo where SetOFFields IN (" & A & ")"
        AdeSQLCommand.ExecuteNonQuery()

        ' The cached sort and grouping lists are cleared.
        _SortBySortedList = Nothing
        _SortBySortedListReport = Nothing
        _GroupbySortedList = Nothing

        RemoveSetOfFields(SetOfFields)

        'Update the information of SetOfFields Fields
        For Each Aa As String In SetOfFields
            If SetOfFieldInfos.ContainsKey(Aa) Then
                SetOfFieldInfos.Remove(Aa)
            End If
        Next

        ' The column map is rebuilt only after the definitions and cached set infos are removed,
        ' so the deleted columns disappear from it.
        VarColsMinutes = GetColumnDefinitionMap(View.Minutes, False, "")

        ' These flags are reset so calculations, overheads and detail rows are recomputed without
        ' the removed fields.
        IsInitializedCalc = False
        IsInitializedOvh = False
        MustRecalcDetailRows = True
        MustRecalcDetailRowsSelling = True

        SetBoQIsWrongFlags(True, "")

        mustrecord = True

        CleanUp(True)

        RaiseDbaseChangedEvent(WhatIsChanged.MinutesFieldsSchema, "", 0)

    End Sub

    Public Sub SetOfFieldsChange(ByVal SetOfFields As Dictionary(Of String, String))

        Dim AdeSQLCommand As New SQLiteCommand("", EstimateConnection)
        Dim FieldsChangeDict As New Dictionary(Of String, String)

        ' The four parameters are created once and reassigned for each renamed set.
        AdeSQLCommand.Parameters.AddWithValue("@OldSetOfFields", "")
        AdeSQLCommand.Parameters.AddWithValue("@NewSetOfFields", "")
        AdeSQLCommand.Parameters.AddWithValue("@OldPrefix", "")
        AdeSQLCommand.Parameters.AddWithValue("@NewPrefix", "")

        For Each Aa As String In SetOfFields.Keys
            AdeSQLCommand.Parameters("@OldSetOfFields").Value = Aa
            AdeSQLCommand.Parameters("@NewSetOfFields").Value = SetOfFields(Aa)
            ' The prefixes include the underscore. Renaming "S1" to "S2" turns column "S1_COST"
            ' into "S2_COST". SQLite's replace changes every occurrence inside the ID, not only
            ' the leading one.
            AdeSQLCommand.Parameters("@OldPrefix").Value = Aa & "_"
            AdeSQLCommand.Parameters("@NewPrefix").Value = SetOfFields(Aa) & "_"

            'DataMinutesMT table
            AdeSQLCommand.CommandText = "Update DataMinutesMT set SetOfFields = @NewSetOfFields Where SetOfFields = @OldSetOfFields"

            AdeSQLCommand.ExecuteNonQuery()

            'DataMinutesWF Table
            AdeSQLCommand.CommandText = "Update DataMinutesWF set SetOfFields = @NewSetOfFields Where SetOfFields = @OldSetOfFields"

            AdeSQLCommand.ExecuteNonQuery()

            ' The PL tables are updated only when TimeFrameUsed is true.
            If TimeFrameUsed Then

                'DataMinutesPL Table
                AdeSQLCommand.CommandText = "Update DataMinutesPL set SetOfFields = @NewSetOfFields Where SetOfFields = @OldSetOfFields"

                AdeSQLCommand.ExecuteNonQuery()

                'DataMinutesPLDetail Table
                AdeSQLCommand.CommandText = "Update DataMinutesPLDetail set ColumnID = Replace(ColumnID, @OldPrefix, @NewPrefix) Where SetOfFields = @OldSetOfFields"

                AdeSQLCommand.ExecuteNonQuery()

                AdeSQLCommand.CommandText = "Update DataMinutesPLDetail set SetOfFields = @NewSetOfFields Where SetOfFields = @OldSetOfFields"

                AdeSQLCommand.ExecuteNonQuery()
            End If

            'SetOfFieldInfo Table
            AdeSQLCommand.CommandText = "Update SetOfFieldInfo set SetOfFields = @NewSetOfFields Where SetOfFields = @OldSetOfFields"

            AdeSQLCommand.ExecuteNonQuery()

            If SetOfFieldInfos.ContainsKey(Aa) Then
                SetOfFieldInfos.Remove(Aa)
            End If

            'MincolsFormatting Table
            AdeSQLCommand.CommandText = "Update MincolsFormatting set ColumnID = Replace(ColumnID, @OldPrefix, @NewPrefix) Where ColumnID In (Select ColumnID from Mincolsdefinition Where SetOfFields = @OldSetOfFields)"

            AdeSQLCommand.ExecuteNonQuery()

            'MincolsDefinition Table
            AdeSQLCommand.CommandText = "Update MincolsDefinition set ColumnID = Replace(ColumnID, @OldPrefix, @NewPrefix) Where SetOfFields = @OldSetOfFields"

            AdeSQLCommand.ExecuteNonQuery()

            AdeSQLCommand.CommandText = "Update MincolsDefinition set SetOfFields = @NewSetOfFields Where SetOfFields = @OldSetOfFields"

            AdeSQLCommand.ExecuteNonQuery()

            'UserProfileCols Table
            AdeSQLCommand.CommandText = "Update UserProfileCols set SheetID2 = @NewSetOfFields Where TabID = 'O' AND SheetID2 = @OldSetOfFields"

            AdeSQLCommand.ExecuteNonQuery()

            ' VarColsMinutes still holds the old map here. FieldsChangeDict gathers old-to-new
            ' column IDs built with the same prefix rule as the SQL.
            For Each Coldef As ColumnDefiner In VarColsMinutes.Values
                If Coldef.SetOfFields = Aa Then
                    FieldsChangeDict.Add(Coldef.ColumnId, Coldef.ColumnId.Replace(Aa & "_", SetOfFields(Aa) & "_"))
                End If
            Next
        Next

        ' The collected column renames are applied through FieldsChange before the map is rebuilt
        ' from the updated definitions.
        FieldsChange(FieldsChangeDict)

        VarColsMinutes = GetColumnDefinitionMap(View.Minutes, False, "")

        IsInitializedCalc = False
        IsInitializedOvh = False

        mustrecord = True

        ' Overhead references are given the same old-to-new set names before listeners are told
        ' the minutes schema changed.
        ChangeSetOfFieldsInOverhead(SetOfFields)

        RaiseDbaseChangedEvent(WhatIsChanged.MinutesFieldsSchema, "", 0)

    End Sub

End Class
End Namespace
