' Upgrades an estimate's SQLite database from the structure version it records to 289.05 inside
' one transaction, and can also adjust an open estimate and its spreadsheet workbooks along the
' way. The stored '#FileVersion#' number sets the starting point, and each 0.01 sub-version above
' it is visited in ascending order. Sub-versions that match a Case apply their schema changes,
' data migrations or workbook edits through one shared command. Minute fields and option fields
' queued by the steps are inserted only after the last step, and then the version number is
' written back. Any exception rolls the database back and is rethrown wrapped; files below 185 are
' refused with False.
Imports System.Data.SQLite
Imports LorsaTro.Common
Imports KS.Gantt

Namespace QDAPI
Partial Public Class Common

    ''' <summary>
    ''' Returns False without changing anything when the stored version is below 185. Returns True
    ''' after a successful commit, which includes a file already at or above 289.05 where no step
    ''' runs. On any other error it rolls back and throws QDAPIException. The estimate argument is
    ''' optional: with Nothing, every block guarded by IsNothing(estimate) is skipped, so those
    ''' steps do only their unguarded database work and queued field names are never inserted.
    ''' </summary>
    Friend Shared Function UpgradeToLatestVersion(connection As SQLiteConnection, Optional estimate As Estimate = Nothing) As Boolean
        ' ============================================================================================
        '   Routine:    UpgradeToLatestVersion
        '   Purpose:    Make sure the database structure will be updated to latest version.
        ' ============================================================================================

        ' Transaction is required in order not to create intermediary backups each time DB structure is altered
        Dim dbTransaction As SQLiteTransaction = connection.BeginTransaction

        ' A single command object is reused by every step. Each step overwrites CommandText before
        ' executing, and steps that add parameters clear them afterwards so no stale parameter
        ' reaches a later statement. The Finally block disposes it, including on the early Return
        ' False.
        Dim sqlcmd As New SQLiteCommand("Select OptionNumber FROM GlobalOptions WHERE OptionLabel = '#FileVersion#'", connection)

        Try
            Dim currentFileVersion As Decimal = sqlcmd.ExecuteScalar
            ' ExecuteScalar's Object result is converted implicitly to Decimal, and rounding to
            ' two places aligns it with the 0.01 grid the step loop walks. For example, a stored
            ' 271.004 is treated as 271.00, so the first sub-version visited is 271.01.
            currentFileVersion = Math.Round(currentFileVersion, 2)

            ' The Return sits inside the Try, so the Finally block still disposes the command,
            ' while the Commit after the Try is never reached.
            If currentFileVersion < 185 Then
                dbTransaction.Rollback()
                Return False
            End If

            ' Only files below the target version enter the step loop. A file already at 289.05,
            ' or one carrying a larger number, goes straight to the commit and the method returns
            ' True with nothing changed.
            If currentFileVersion < 289.05D Then
                ' Every add to newOptions and newFields is guarded by Contains, so a name queued
                ' by two steps is kept once. Examples are QuantityInBaseOfOptions from steps 187
                ' and 198, and WBS_InternalQuantityOptionsTotal from 210 and 241. Several steps
                ' queue names even without an estimate.
                Dim newOptions As New List(Of String)
                Dim newFields As New List(Of String)
                ' Set only by step 216, when its update changes at least one row. After the loop
                ' it triggers BuildFormulasAcrossSheets followed by ColumnDefinitionAdapted.
                Dim is792 As Boolean = False
                ' Starts False and is never assigned in this method. Its only use inside the loop
                ' is as the argument of the FixedDurationUsed event raised in step 283.01.
                Dim modeCalc As Boolean = False
                ' Because bounds and step are Decimal, each 0.01 increment is exact, and values
                ' such as 272.01 compare equal to the Decimal Case labels. Example: a stored
                ' 288.04 starts at 288.05 and runs steps 288.05 and 288.06, then 289, 289.02,
                ' 289.03, 289.04 and the empty 289.05 case. The values 288.07 to 288.99 and 289.01
                ' match no Case.
                Dim firstVersionUpgrade As Decimal = currentFileVersion + 0.01D
                Dim lastVersionUpgrade As Decimal = 289.05D
                Dim incrementVersionUpgrade As Decimal = 0.01D
                For currentSubVersion = firstVersionUpgrade To lastVersionUpgrade Step incrementVersionUpgrade
                    ' Integer Case labels are compared after widening to Decimal, so Case 186
                    ' matches 186.00 only. Sub-versions with no label, such as 186.01 or 282, fall
                    ' through without action. Steps run in ascending order and later ones build on
                    ' earlier ones; for example, the Minutes Guid column added at 231 is indexed
                    ' at 273.
                    Select Case currentSubVersion
                        Case 186
                            ' New tables are created through CreateEstimateTable by name, and it
                            ' is given the shared command so the statement runs on the same
                            ' connection.
                            CreateEstimateTable("DataBoQFreeCols", sqlcmd, False)
                        Case 187
                            ' SQLite only lets ALTER TABLE ADD COLUMN add a NOT NULL column when a
                            ' non-null DEFAULT is given, which is why every such column here has
                            ' one; existing rows take that default. Adding a column that already
                            ' exists raises an error. Unless a local Try catches it, that error
                            ' reaches the outer Catch and rolls back the whole upgrade.
                            sqlcmd.CommandText = "Alter Table Minutes Add Column QuantityInBaseOfOptions float DEFAULT 0 NOT NULL"
                            sqlcmd.ExecuteNonQuery()
                            If Not (newFields.Contains("QuantityInBaseOfOptions")) Then newFields.Add("QuantityInBaseOfOptions")
                        Case 188
                            sqlcmd.CommandText = "Alter Table BoQ Add Column BOQInternalQuantityTotal float DEFAULT 0 NOT NULL"
                            sqlcmd.ExecuteNonQuery()
                            sqlcmd.CommandText = "Alter Table BoQ Add Column BOQInternalQuantityWithOptionsTotal float DEFAULT 0 NOT NULL"
                            sqlcmd.ExecuteNonQuery()
                            ' Every existing BoQ row gets its parent link set to its own hex
                            ' index, and this happens before HexKey1 is built over that column.
                            sqlcmd.CommandText = "UPDATE BoQ Set BOQLinkedToParent = BOQHexIndex"
                            sqlcmd.ExecuteNonQuery()
                            sqlcmd.CommandText = "CREATE INDEX HexKey1 ON BoQ (ProgressStatementItBelongs, BOQLinkedToParent, BOQPosOnScreen)"
                            sqlcmd.ExecuteNonQuery()
                            ' The internal quantity totals are recalculated only after both total
                            ' columns exist and the parent links have been set.
                            If Not IsNothing(estimate) Then
                                estimate.RecalcInternalQuantitiesTotals("")
                            End If
                        Case 189
                            ' Building a unique index fails when WBS already holds two rows with
                            ' the same statement, text and key, and that failure aborts the
                            ' upgrade through the outer Catch. Without an estimate, or with the
                            ' WBS feature off, WBSidx1 is not created, and no later step creates
                            ' it.
                            If (Not IsNothing(estimate)) AndAlso
                                    (estimate.WBSFeature = True) Then
                                sqlcmd.CommandText = "CREATE UNIQUE INDEX WBSidx1 ON WBS (ProgressStatementItBelongs, TextInWBS, KeyInWBS)"
                                sqlcmd.ExecuteNonQuery()
                            End If
                        Case 190
                            CreateEstimateTable("UserNames", sqlcmd, False)
                        Case 191
                            sqlcmd.CommandText = "Alter Table Minutes Add Column RowType byte default 0 NOT NULL"
                            sqlcmd.ExecuteNonQuery()
                            ' UPPER makes the extension test independent of letter case. A
                            ' DatabaseSource of 'walls.grp' becomes 'WALLS.GRP' and matches, so
                            ' that row gets RowType 1, while all other rows keep the default 0.
                            ' Step 257 later selects rows by RowType >= 2.
                            sqlcmd.CommandText = "Update Minutes Set RowType = 1 Where UPPER(DatabaseSource) like '%.GRP'"
                            sqlcmd.ExecuteNonQuery()
                        Case 192
                            sqlcmd.CommandText = "Alter Table MinColsDefinition Add Column ReplacementColumnId Nchar(80) DEFAULT '' NOT NULL"
                            sqlcmd.ExecuteNonQuery()
                            ' Like other steps that change MinColsDefinition, this one calls
                            ' ColumnDefinitionAdapted only when an estimate is open. A file
                            ' upgraded without one gets the new column but not this call.
                            If Not IsNothing(estimate) Then
                                estimate.ColumnDefinitionAdapted()
                            End If
                        Case 193
                            If Not IsNothing(estimate) Then
                                estimate.AdaptDefaultValuesInMinColsDefinition()
                            End If
                        Case 194
                            ' IF EXISTS lets both drops succeed whether or not the indexes were
                            ' present. The recreated indexes both start with
                            ' ProgressStatementItBelongs and end with LineNumber and TaskIndex.
                            sqlcmd.CommandText = "DROP INDEX IF EXISTS MINIndexOnWrong"
                            sqlcmd.ExecuteNonQuery()
                            sqlcmd.CommandText = "DROP INDEX IF EXISTS MINIndexOnEmbedded"
                            sqlcmd.ExecuteNonQuery()
                            sqlcmd.CommandText = "CREATE INDEX MINIndexOnWrong ON Minutes (ProgressStatementItBelongs, DataIsWrong, LineNumber, TaskIndex)"
                            sqlcmd.ExecuteNonQuery()
                            sqlcmd.CommandText = "CREATE INDEX MINIndexOnEmbedded ON Minutes (ProgressStatementItBelongs, EmbeddedExcelNeedsCalc, LineNumber, TaskIndex)"
                            sqlcmd.ExecuteNonQuery()
                        Case 195
                            If Not IsNothing(estimate) Then
                                ' The overhead workbook is edited in memory. The template
                                ' overhead.xls from the startup folder is opened in the overhead's
                                ' own workbook set, and its sheets are then copied across with
                                ' CopyAfter. Sheets of both workbooks are recognised by the type
                                ' text in cell IV2, the last column of a 256-column sheet, not by
                                ' their names.
                                Dim refDoc = estimate.GetOverheadWorkbook
                                Dim workDoc = refDoc.WorkbookSet.Workbooks.Open(CommonUtility.ApplicationStartupPath() & "\overhead.xls")
                                For Each workSheet As SpreadsheetGear.IWorksheet In workDoc.Worksheets
                                    ' Only template sheets typed PLANNER or CASHDATA are used;
                                    ' every other template sheet is ignored.
                                    Dim thisType = workSheet.Cells("IV2").Text
                                    If thisType = "PLANNER" Then
                                        ' Planner is one of the pages that has been moved to Nominative
                                        '       The rows with tasks should be copied before new row with days
                                        '       And the last column should be kept at the last possible place
                                        Dim sheetInDoc As Boolean = False
                                        For Each KeepSheet As SpreadsheetGear.IWorksheet In refDoc.Worksheets
                                            If KeepSheet.Cells("IV2").Text = "PLANNER" Then
                                                ' Overhead sheets are protected with an empty
                                                ' password. Sheet edits throughout this method are
                                                ' bracketed by Unprotect("") and Protect("") so that
                                                ' each sheet ends protected again.
                                                KeepSheet.Unprotect("")

                                                ' Insertion of rows
                                                KeepSheet.Cells("11:12").EntireRow.Insert()
                                                ' Two blank rows were inserted at rows 11 and 12 of
                                                ' the kept planner just above, and the template's
                                                ' rows 11 and 12 are copied into them. The existing
                                                ' rows therefore move down by two instead of being
                                                ' overwritten.
                                                workSheet.Cells("11:12").EntireRow.Copy(KeepSheet.Cells("11:12").EntireRow)

                                                ' Column move
                                                KeepSheet.Cells(NumberFavoriteDatabases, 250, 11, 250).Copy(KeepSheet.Cells(NumberFavoriteDatabases, 3, 11, 200))

                                                KeepSheet.Protect("")
                                                sheetInDoc = True
                                                Exit For
                                            End If
                                        Next
                                        ' Continue For moves to the next template sheet once the
                                        ' overhead's own planner has been updated. The copy below
                                        ' runs only when the overhead has no PLANNER sheet.
                                        If sheetInDoc Then
                                            Continue For
                                        End If

                                        ' Else the page is a page from user, and thus is should be copied after supplier list
                                        For Each KeepSheet As SpreadsheetGear.IWorksheet In refDoc.Worksheets
                                            ' If the overhead has no SUPPLIERS sheet, this loop
                                            ' ends without copying, and the template planner is
                                            ' not added.
                                            If KeepSheet.Cells("IV2").Text = "SUPPLIERS" Then
                                                Dim newSheet As SpreadsheetGear.IWorksheet
                                                newSheet = workSheet.CopyAfter(KeepSheet)
                                                ' When the copied sheet's name contains "2", it is
                                                ' set back to the template sheet's name; any other
                                                ' name is left as CopyAfter produced it.
                                                If newSheet.Name.Contains("2") Then
                                                    newSheet.Name = workSheet.Name
                                                End If
                                                Exit For
                                            End If
                                        Next

                                    ElseIf thisType = "CASHDATA" Then
                                        ' Place the page after the planner page
                                        For Each KeepSheet As SpreadsheetGear.IWorksheet In refDoc.Worksheets
                                            ' The PLANNER sheet found here may be one added to the
                                            ' overhead earlier in this same pass over template
                                            ' sheets. If there is none, the CASHDATA sheet is not
                                            ' copied.
                                            If KeepSheet.Cells("IV2").Text = "PLANNER" Then
                                                Dim newSheet As SpreadsheetGear.IWorksheet
                                                newSheet = workSheet.CopyAfter(KeepSheet)
                                                If newSheet.Name.Contains("2") Then
                                                    newSheet.Name = workSheet.Name
                                                End If

                                                ' The copy takes the planner sheet's visibility, so
                                                ' a hidden planner gives a hidden cash data sheet.
                                                newSheet.Visible = KeepSheet.Visible
                                                Exit For
                                            End If
                                        Next
                                    End If
                                Next
                                ' The template is closed only after every template sheet has been
                                ' examined; the copied sheets now exist in the overhead alone.
                                workDoc.Close()

                                ' Overhead must be saved again just after loading estimate
                                estimate.OverheadMustBeSaved = True
                            End If
                        Case 196
                            If Not IsNothing(estimate) Then
                                Dim overDoc As SpreadsheetGear.IWorkbook = estimate.GetOverheadWorkbook
                                For Each overSheet As SpreadsheetGear.IWorksheet In overDoc.Worksheets
                                    If overSheet.Cells("IV2").Text = "WORKFORCE" Then
                                        overSheet.Unprotect("")
                                        overSheet.Cells("C12").Value = ""
                                        overSheet.Protect("")
                                    End If
                                Next
                            End If
                        Case 197
                            If Not IsNothing(estimate) Then
                                estimate.MustReindex = True
                            End If
                        Case 198
                            If Not IsNothing(estimate) Then
                                ' These minute fields are queued only when an estimate is present.
                                ' QuantityInBaseOfOptions may already be queued by step 187, and
                                ' the Contains check keeps it from being added twice.
                                If Not (newFields.Contains("LineColor")) Then newFields.Add("LineColor")
                                If Not (newFields.Contains("QuantityForSellingPrice")) Then newFields.Add("QuantityForSellingPrice")
                                If Not (newFields.Contains("SetStatus")) Then newFields.Add("SetStatus")
                                If Not (newFields.Contains("GroupSellingPricePerUnit")) Then newFields.Add("GroupSellingPricePerUnit")
                                If Not (newFields.Contains("GroupSellingTotalPrice")) Then newFields.Add("GroupSellingTotalPrice")
                                If Not (newFields.Contains("QuantityInBase")) Then newFields.Add("QuantityInBase")
                                If Not (newFields.Contains("QuantityInBaseOfOptions")) Then newFields.Add("QuantityInBaseOfOptions")
                                Dim overDoc As SpreadsheetGear.IWorkbook = estimate.GetOverheadWorkbook
                                For Each overSheet As SpreadsheetGear.IWorksheet In overDoc.Worksheets
                                    If overSheet.Cells("IV2").Text = "MATERIAL" Then
                                        overSheet.Unprotect("")
                                        overSheet.Cells("F6").Value = "Negotiation (factor)"

                                        ' GetNbOfRows sizes the three stacked blocks of the
                                        ' material sheet. Each block spans NbRows + 1 rows and
                                        ' starts NbRows + 3 rows after the previous one. With
                                        ' NbRows = 20 the zero-based row ranges are 11–31, 34–54
                                        ' and 57–77.
                                        Dim NbRows As Integer = estimate.GetNbOfRows(overSheet)
                                        For section = 0 To 2
                                            For currRow = 11 + (NbRows + 3) * section To 11 + (NbRows + 3) * section + NbRows
                                                ' Cells uses zero-based indexes, so column 5 is F
                                                ' and the A1 row is currRow + 1. For currRow = 11
                                                ' and a list separator of ';', the formula becomes
                                                ' =IF(E12<>0;IF(G12<>E12;G12/E12;0);0). That is the
                                                ' ratio of G to E, or 0 when E is zero or G equals
                                                ' E.
                                                overSheet.Cells(currRow, 5).NumberFormat = "0" & DecimalSeparator & "00"
                                                overSheet.Cells(currRow, 5).Formula = String.Format("=IF(E{0}<>0" & ListSeparator & "IF(G{0}<>E{0}" & ListSeparator & "G{0}/E{0}" & ListSeparator & "0)" & ListSeparator & "0)", (currRow + 1).ToString)
                                            Next
                                        Next
                                        overSheet.Protect("")
                                    ElseIf overSheet.Cells("IV2").Text = "WORKFORCE" Then
                                        overSheet.Unprotect("")
                                        overSheet.Cells("J6").Value = "Efficiency (factor)"
                                        overSheet.Protect("")
                                    ElseIf overSheet.Cells("IV2").Text = "PLANNER" Then
                                        overSheet.Unprotect("")
                                        Dim NbRows As Integer = estimate.GetNbOfRows(overSheet)
                                        For nbPeriod = 0 To 2
                                            ' Planner blocks use the same NbRows + 3 stride but
                                            ' begin at zero-based row 13. Column indexes 1 and 2
                                            ' are B and C, which get a date format and a
                                            ' two-decimal format and a shared alignment.
                                            For currRow = 13 + (NbRows + 3) * nbPeriod To 13 + (NbRows + 3) * nbPeriod + NbRows
                                                overSheet.Cells(currRow, 1).NumberFormat = "d/mm/yyyy"
                                                overSheet.Cells(currRow, 2).NumberFormat = "0" & DecimalSeparator & "00"
                                                overSheet.Cells(currRow, 1, currRow, 2).HorizontalAlignment = 0
                                            Next
                                        Next
                                        overSheet.Protect("")
                                    End If
                                Next
                                ' The ShownFieldName = 'Coefficient' condition renames only
                                ' headings that still carry that text; any other heading is left
                                ' unchanged.
                                sqlcmd.CommandText = "Update Mincolsdefinition set ShownFieldName = 'Negotiation (factor)' Where HardColumnName = 'CoefficientMT' And ShownFieldName = 'Coefficient'"
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.CommandText = "Update Mincolsdefinition set ShownFieldName = 'Efficiency (factor)' Where HardColumnName = 'CoefficientWF' And ShownFieldName = 'Coefficient'"
                                sqlcmd.ExecuteNonQuery()

                                If Not IsNothing(estimate) Then
                                    estimate.ColumnDefinitionAdapted()
                                End If
                            End If
                        Case 199
                            sqlcmd.CommandText = "Alter Table BoQ Add Column BOQIsShared integer DEFAULT 0 NOT NULL "
                            sqlcmd.ExecuteNonQuery()
                            sqlcmd.CommandText = "Alter Table BoQ Add Column BOQGuid nvarchar(40) DEFAULT '' NOT NULL "
                            sqlcmd.ExecuteNonQuery()
                            If Not IsNothing(estimate) Then
                                ' HEX(RANDOMBLOB(16)) gives each BoQ row its own 32-character
                                ' hexadecimal string, which fits the nvarchar(40) column. Without
                                ' an estimate, the rows keep the '' default.
                                sqlcmd.CommandText = "Update BOQ Set BOQGuid = HEX(RANDOMBLOB(16))"
                                sqlcmd.ExecuteNonQuery()

                                ' Both ALTERs share one Try, so if the first one fails the second
                                ' is not attempted. The empty Catch keeps such a failure from
                                ' reaching the outer handler and aborting the upgrade.
                                Try
                                    sqlcmd.CommandText = "Alter Table Usernames Add Column LastMerged float DEFAULT 2415020.5 NOT NULL"
                                    sqlcmd.ExecuteNonQuery()
                                    sqlcmd.CommandText = "Alter Table Usernames Add Column LastShared float DEFAULT 2415020.5 NOT NULL"
                                    sqlcmd.ExecuteNonQuery()
                                Catch err As Exception
                                    ' Make sure that the code works whatever the version of the user's database
                                End Try


                                ' SharedGuids is created only with an estimate, after the BoQ Guid
                                ' column already exists.
                                CreateEstimateTable("SharedGuids", sqlcmd, False)
                            End If
                        Case 200
                            sqlcmd.CommandText = "Alter Table MinColsDefinition Add Column SharedField integer DEFAULT 0 NOT NULL"
                            sqlcmd.ExecuteNonQuery()
                            If Not IsNothing(estimate) Then
                                estimate.ColumnDefinitionAdapted()
                            End If
                        Case 201
                            CreateEstimateTable("Versions", sqlcmd, False)
                        Case 202
                            ' Only changes fields in Mincolsdefinition
                            If Not IsNothing(estimate) Then
                                ' FromWhichTable takes NumberFavoriteDatabases for the material
                                ' column and the literal 11 for the workforce column. Both option
                                ' names are queued for insertion after the loop.
                                sqlcmd.CommandText = "Update Mincolsdefinition set FromWhichTable = " & NumberFavoriteDatabases & " Where HardColumnName = 'SellingCoefficientMT'"
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.CommandText = "Update Mincolsdefinition set FromWhichTable = " & 11 & " Where HardColumnName = 'SellingCoefficientWF'"
                                sqlcmd.ExecuteNonQuery()
                                If Not (newOptions.Contains("SellingCoefficientMT")) Then newOptions.Add("SellingCoefficientMT")
                                If Not (newOptions.Contains("SellingCoefficientWF")) Then newOptions.Add("SellingCoefficientWF")
                                estimate.ColumnDefinitionAdapted()
                            End If
                        Case 203
                            If Not IsNothing(estimate) Then
                                ' Replace turns each '=' into '=ROUND(' and the concatenation
                                ' closes the call. A formula such as '=[A]*[B]' therefore becomes
                                ' '=ROUND([A]*[B],Rounding)'. Running this statement again on the
                                ' same rows would wrap the formula a second time; the step loop
                                ' visits 203 once per upgrade.
                                sqlcmd.CommandText = "Update Mincolsdefinition set ColumnXLFormula = Replace(ColumnXLFormula,'=','=ROUND(') || ',Rounding)' Where HardColumnName = 'CalculatedSellingPricePerUnitMT'"
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.CommandText = "Update Mincolsdefinition set ColumnXLFormula = Replace(ColumnXLFormula,'=','=ROUND(') || ',Rounding)' Where HardColumnName = 'CalculatedSellingPricePerUnitWF'"
                                sqlcmd.ExecuteNonQuery()

                                ' IsPartOfSellingPricePerUnit for CalculatedSellingPricePerUnitMT & CalculatedSellingPricePerUnitWF set to 2 if RealSellingPricePerUnitMT/WF is set to 1
                                sqlcmd.CommandText = "Update Mincolsdefinition Set IsPartOfSellingPricePerUnit = 2 Where SetOfFields IN (select SetOfFields from Mincolsdefinition where HardColumnName = 'RealSellingPricePerUnitMT' and IsPartOfSellingPricePerUnit = 1) AND HardColumnName = 'CalculatedSellingPricePerUnitMT'"
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.CommandText = "Update Mincolsdefinition Set IsPartOfSellingPricePerUnit = 2 Where SetOfFields IN (select SetOfFields from Mincolsdefinition where HardColumnName = 'RealSellingPricePerUnitWF' and IsPartOfSellingPricePerUnit = 1) AND HardColumnName = 'CalculatedSellingPricePerUnitWF'"
                                sqlcmd.ExecuteNonQuery()

                                ' Misc changes
                                sqlcmd.CommandText = "Update Mincolsdefinition Set ColumnXLFormula = '=SumCalculatedPrices' Where ColumnID = 'CalculatedSellingPricePerUnit'"
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.CommandText = "Update Mincolsdefinition Set ColumnXLFormula = Replace(ColumnXLFormula,'[CalculatedSellingPricePerUnit]','SumSellingPrices') Where ColumnID = 'LineSellingPricePerUnit'"
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.CommandText = "Update Mincolsdefinition Set ShownFieldName = 'Calculated selling price per unit (ignoring any forced)' Where ColumnID = 'CalculatedSellingPricePerUnit'"
                                sqlcmd.ExecuteNonQuery()

                                estimate.ColumnDefinitionAdapted()

                            End If
                        Case 204
                            If Not IsNothing(estimate) Then
                                estimate.InitHeadersInOverheadWorkbook()
                            End If
                        Case 205
                            If Not IsNothing(estimate) Then
                                ' Formatting rows are matched through MincolsDefinition's
                                ' ColumnID, so the formatting row of every view for these columns
                                ' is opened, whatever its ViewedWhere value.
                                sqlcmd.CommandText = "Update MincolsFormatting set AllowEntry = 1, Allowed = 1, AllowFormat = 1 Where ColumnID IN (Select ColumnID From Mincolsdefinition Where HardColumnName = 'TakeForcedSellingPriceMT')"
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.CommandText = "Update MincolsFormatting set AllowEntry = 1, Allowed = 1, AllowFormat = 1 Where ColumnID IN (Select ColumnID From Mincolsdefinition Where HardColumnName = 'TakeForcedSellingPriceWF')"
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.CommandText = "Update MincolsFormatting set AllowEntry = 1, Allowed = 1, AllowFormat = 1 Where ColumnID IN (Select ColumnID From Mincolsdefinition Where HardColumnName = 'TakeForcedSellingPrice')"
                                sqlcmd.ExecuteNonQuery()

                                sqlcmd.CommandText = "Update MincolsDefinition set ReservedForSystem = 0 Where HardColumnName = 'TakeForcedSellingPriceMT'"
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.CommandText = "Update MincolsDefinition set ReservedForSystem = 0 Where HardColumnName = 'TakeForcedSellingPriceWF'"
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.CommandText = "Update MincolsDefinition set ReservedForSystem = 0 Where HardColumnName = 'TakeForcedSellingPrice'"
                                sqlcmd.ExecuteNonQuery()

                                estimate.ColumnDefinitionAdapted()
                            End If
                        Case 206
                            If Not IsNothing(estimate) Then
                                If Not (newFields.Contains("LineTargetValue")) Then newFields.Add("LineTargetValue")
                                If Not (newFields.Contains("WBS_Item")) Then newFields.Add("WBS_Item")
                                If Not (newFields.Contains("WBS_Level")) Then newFields.Add("WBS_Level")
                                If Not (newFields.Contains("WBS_MergingDate")) Then newFields.Add("WBS_MergingDate")
                                If Not (newFields.Contains("WBS_Owner")) Then newFields.Add("WBS_Owner")
                            End If
                        Case 207
                            ' The index is dropped first so that CREATE succeeds on files that
                            ' already had it. If Environ holds duplicate
                            ' (ProgressStatementItBelongs, ID) pairs, the unique build fails and
                            ' the upgrade is rolled back.
                            sqlcmd.CommandText = "DROP INDEX IF EXISTS IndexOnID"
                            sqlcmd.ExecuteNonQuery()
                            sqlcmd.CommandText = "CREATE UNIQUE INDEX IndexOnID ON Environ (ProgressStatementItBelongs, ID)"
                            sqlcmd.ExecuteNonQuery()
                        Case 208
                            If Not IsNothing(estimate) Then
                                Dim overDoc As SpreadsheetGear.IWorkbook = estimate.GetOverheadWorkbook
                                For Each overSheet As SpreadsheetGear.IWorksheet In overDoc.Worksheets
                                    If overSheet.Cells("IV2").Text = "WORKFORCE" Then
                                        overSheet.Unprotect("")
                                        Dim NbRows As Integer = estimate.GetNbOfRows(overSheet)
                                        For currRow = 11 To 11 + NbRows
                                            ' Column indexes 246 and 247 are IM and IN. Prefixing
                                            ' the letter with the list separator limits the change
                                            ' to references that follow a separator. With ';',
                                            ' =SUM(A12;G12) becomes =SUM(A12;N12), while a G
                                            ' reference in first position, with no separator
                                            ' before it, is left alone.
                                            overSheet.Cells(currRow, 246).Formula = overSheet.Cells(currRow, 246).Formula.Replace(ListSeparator & "G", ListSeparator & "N")
                                            overSheet.Cells(currRow, 247).Formula = overSheet.Cells(currRow, 247).Formula.Replace(ListSeparator & "K", ListSeparator & "S")
                                        Next
                                        overSheet.Protect("")
                                    End If
                                Next
                            End If
                        Case 209
                            If Not IsNothing(estimate) Then
                                For Each colDefiner In DefaultColumnsSettings
                                    Select Case colDefiner.SetOfFields
                                        Case "MATERIAL", "WORKFORCE"
                                            ' Only defaults whose SetOfFields is MATERIAL or
                                            ' WORKFORCE are applied. However, the update matches
                                            ' every non-empty set of fields by HardColumnName, so
                                            ' copies of these columns in other sets get the same
                                            ' ForArticles value.
                                            sqlcmd.CommandText = "Update MincolsDefinition set ForArticles = " & colDefiner.ForArticles & " Where SetOfFields <> '' And HardColumnName = '" & colDefiner.HardColumnName & "'"
                                            sqlcmd.ExecuteNonQuery()
                                    End Select
                                Next
                                estimate.ColumnDefinitionAdapted()
                            End If
                        Case 210
                            If Not IsNothing(estimate) Then
                                If Not (newFields.Contains("WBS_InternalQuantity")) Then newFields.Add("WBS_InternalQuantity")
                                If Not (newFields.Contains("WBS_InternalQuantityOptions")) Then newFields.Add("WBS_InternalQuantityOptions")
                                If Not (newFields.Contains("WBS_InternalQuantityOptionsTotal")) Then newFields.Add("WBS_InternalQuantityOptionsTotal")
                                If Not (newFields.Contains("WBS_InternalQuantityTotal")) Then newFields.Add("WBS_InternalQuantityTotal")

                                If Not (newFields.Contains("WBS_Quantity")) Then newFields.Add("WBS_Quantity")
                                If Not (newFields.Contains("WBS_IsOption")) Then newFields.Add("WBS_IsOption")
                            End If
                        Case 211
                            sqlcmd.CommandText = "Alter Table GlobalVars Add Column Access int64 DEFAULT 0 NOT NULL"
                            sqlcmd.ExecuteNonQuery()
                        Case 212
                            If Not IsNothing(estimate) Then
                                If Not (newOptions.Contains("FullNameMT")) Then newOptions.Add("FullNameMT")
                                If Not (newOptions.Contains("FullNameWF")) Then newOptions.Add("FullNameWF")
                                If Not (newOptions.Contains("NameAndKindMT")) Then newOptions.Add("NameAndKindMT")
                                If Not (newOptions.Contains("NameAndKindWF")) Then newOptions.Add("NameAndKindWF")
                                If Not (newOptions.Contains("KindAndNameMT")) Then newOptions.Add("KindAndNameMT")
                                If Not (newOptions.Contains("KindAndNameWF")) Then newOptions.Add("KindAndNameWF")
                            End If
                        Case 213
                            If (Not IsNothing(estimate)) AndAlso (Not (newOptions.Contains("CurrencyWF"))) Then newOptions.Add("CurrencyWF")
                        Case 214
                            If Not IsNothing(estimate) Then
                                Dim overDoc As SpreadsheetGear.IWorkbook = estimate.GetOverheadWorkbook
                                ' The ListBox_Template sheet supplies the cells that are pasted
                                ' into column IE of every material and workforce sheet. Column
                                ' indexes 238 and 254 are IE and IU.
                                Dim listBoxTemplate As SpreadsheetGear.IWorksheet = overDoc.Worksheets("ListBox_Template")
                                For Each overSheet As SpreadsheetGear.IWorksheet In overDoc.Worksheets
                                    If overSheet.Cells("IV2").Text = "MATERIAL" Or overSheet.Cells("IV2").Text = "WORKFORCE" Then
                                        overSheet.Unprotect("")

                                        ' Copy formulas from total in one unit in the applicable unit
                                        overSheet.Cells("IU:IU").Copy(overSheet.Cells("IE:IE"), 0)
                                        ' After column IU has been copied over IE, rows 1 to 11 of
                                        ' IE are replaced by the template's header cells.
                                        listBoxTemplate.Cells("IE1:IE11").Copy(overSheet.Cells("IE1:IE11"), 0)

                                        ' Each sheet has three blocks spaced NbRows + 3 rows
                                        ' apart. With NbRows = 10, the zero-based header rows are
                                        ' 11, 24 and 37, and the total rows are 21, 34 and 47. The
                                        ' rows 22, 35 and 48 are cleared, and the five-row totals
                                        ' block lands on rows 49 to 53.
                                        Dim NbRows As Integer = estimate.GetNbOfRows(overSheet)

                                        ' For first section
                                        Dim currSection As Integer = 11

                                        ' List Filter
                                        overSheet.Cells(currSection, 238, currSection + NbRows, 238).Value = 1
                                        ' The template holds one model cell per role at fixed
                                        ' rows. Rows 11, 12 and 14 serve the first block's header,
                                        ' detail and total, then rows 17, 18 and 20 serve the
                                        ' second block and rows 23, 24 and 26 the third. Each
                                        ' model is pasted over the matching part of its block.
                                        listBoxTemplate.Cells(11, 238).Copy(overSheet.Cells(currSection, 238), 4)
                                        listBoxTemplate.Cells(12, 238).Copy(overSheet.Cells(currSection + 1, 238, currSection + NbRows - 1, 238), 4)
                                        ' Total row
                                        listBoxTemplate.Cells(14, 238).Copy(overSheet.Cells(currSection + NbRows, 238), 4)
                                        overSheet.Cells(currSection + NbRows + 1, 238).Value = ""

                                        ' For second and third section
                                        currSection += NbRows + 3
                                        ' For the second and third blocks, column A of the block
                                        ' is copied into IE first, and the template's header,
                                        ' detail and total cells are then pasted over it.
                                        overSheet.Cells(currSection, 0, currSection + NbRows - 1, 0).Copy(overSheet.Cells(currSection, 238, currSection + NbRows, 238), 0)

                                        ' Second main header
                                        listBoxTemplate.Cells(17, 238).Copy(overSheet.Cells(currSection, 238), 4)
                                        ' Second sub headers
                                        listBoxTemplate.Cells(18, 238).Copy(overSheet.Cells(currSection + 1, 238, currSection + NbRows - 1, 238), 4)
                                        ' Second total row
                                        listBoxTemplate.Cells(20, 238).Copy(overSheet.Cells(currSection + NbRows, 238), 4)
                                        overSheet.Cells(currSection + NbRows + 1, 238).Value = ""

                                        currSection += NbRows + 3
                                        overSheet.Cells(currSection, 0, currSection + NbRows - 1, 0).Copy(overSheet.Cells(currSection, 238, currSection + NbRows - 1, 238), 0)
                                        listBoxTemplate.Cells(23, 238).Copy(overSheet.Cells(currSection, 238), 4)
                                        listBoxTemplate.Cells(24, 238).Copy(overSheet.Cells(currSection + 1, 238, currSection + NbRows - 1, 238), 4)
                                        listBoxTemplate.Cells(26, 238).Copy(overSheet.Cells(currSection + NbRows, 238), 4)
                                        overSheet.Cells(currSection + NbRows + 1, 238).Value = ""

                                        ' Add block with totals in 3 groups
                                        listBoxTemplate.Cells("IE29:IE33").Copy(overSheet.Cells(currSection + NbRows + 2, 238, currSection + NbRows + 6, 238), 0)

                                        overSheet.Protect("")
                                    End If
                                Next

                            End If
                        Case 215
                            If Not IsNothing(estimate) Then
                                For Each colDefiner In DefaultColumnsSettings
                                    ' Defaults with SumGroupsKind 0 fall into the empty Case 0, so
                                    ' those columns keep whatever value the file already holds.
                                    Select Case colDefiner.SumGroupsKind
                                        Case 0
                                        Case Else
                                            sqlcmd.CommandText = "Update MincolsDefinition set SumGroupsKind = " & colDefiner.SumGroupsKind & " Where HardColumnName = '" & colDefiner.HardColumnName & "'"
                                            sqlcmd.ExecuteNonQuery()
                                    End Select
                                Next
                                ' In LIKE, '_' matches any single character. 'DESCRIPTION_%'
                                ' therefore matches every ColumnID of at least twelve characters
                                ' that starts with DESCRIPTION, whatever character follows.
                                sqlcmd.CommandText = "Update MincolsDefinition set SumGroupsKind = 4 Where ColumnID Like 'DESCRIPTION_%'"
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.CommandText = "Update MincolsDefinition set SumGroupsKind = 4 Where ColumnID Like 'UNIT_%'"
                                sqlcmd.ExecuteNonQuery()
                                estimate.ColumnDefinitionAdapted()
                            End If
                        Case 216
                            If Not IsNothing(estimate) Then
                                ' ExecuteNonQuery returns the number of rows changed. is792 is set
                                ' only when at least one row moves from 0 to 1, and that later
                                ' makes the estimate rebuild its cross-sheet formulas.
                                sqlcmd.CommandText = "Update Mincolsdefinition set IsPartOfCostPerUnit = 1 Where HardcolumnName IN ('RealCostPerUnitMT', 'CostForTimePerUnit') AND IsPartOfCostPerUnit = 0"
                                If sqlcmd.ExecuteNonQuery > 0 Then
                                    is792 = True
                                End If
                            End If
                        Case 217
                            If Not IsNothing(estimate) Then
                                If Not (newFields.Contains("Gantt_Duration")) Then newFields.Add("Gantt_Duration")
                                If Not (newFields.Contains("Gantt_StartDate")) Then newFields.Add("Gantt_StartDate")
                                If Not (newFields.Contains("Gantt_EndDate")) Then newFields.Add("Gantt_EndDate")

                                ' The Gantt table columns and EvaluateGantt apply only when the
                                ' estimate uses the Gantt feature, while the three Gantt minute
                                ' fields are queued either way. EvaluateGantt runs after both
                                ' columns exist.
                                If estimate.GanttFeature <> GanttStatus.Without Then
                                    sqlcmd.CommandText = "Alter Table Gantt Add Column EndDate float DEFAULT 2415020.5 NOT NULL"
                                    sqlcmd.ExecuteNonQuery()
                                    sqlcmd.CommandText = "Alter Table Gantt Add Column Position Integer DEFAULT 0 NOT NULL"
                                    sqlcmd.ExecuteNonQuery()
                                    estimate.EvaluateGantt()
                                End If
                            End If
                        Case 218
                            If Not IsNothing(estimate) Then
                                ' Every comma in ListBoxData becomes a pipe, so 'Red,Green,Blue'
                                ' is stored as 'Red|Green|Blue'.
                                sqlcmd.CommandText = "Update Mincolsdefinition set ListBoxData = Replace(ListBoxData,',','|')"
                                sqlcmd.ExecuteNonQuery()
                                estimate.ColumnDefinitionAdapted()
                            End If
                        Case 219
                            ' All these commands are executed without condition IF Not IsNothing(estimate) ... because in this case, the SQL command is chained with last command modifying the table
                            CreateEstimateTable("UserProfileCols", sqlcmd, False)
                            CreateEstimateTable("UserProfileNames", sqlcmd, False)
                            If Not IsNothing(estimate) Then
                                ' The security information is written into the overhead, and the
                                ' overhead is saved at once instead of being flagged with
                                ' OverheadMustBeSaved as in other steps.
                                UpgradeOverheadWithSecurityInfo(estimate)
                                estimate.SaveOverheadWorkbook()
                            End If
                        Case 220
                            ' currentFileVersion is the version read before the loop, not the step
                            ' being run, so this ALTER happens only for a file that started
                            ' exactly at 219. Later steps use the same starting-version test for
                            ' tables this loop may create itself: UserProfileNames at 219,
                            ' Versions at 201, SetOfFieldInfo and DataMinutesPL at 229, and
                            ' UserNames at 190. When a file started below such a version, its
                            ' table was created earlier in this run by CreateEstimateTable, and
                            ' the ALTER is skipped.
                            If Not IsNothing(estimate) And currentFileVersion = 219 Then
                                sqlcmd.CommandText = "Alter Table UserProfileNames Add Column ProjectData integer DEFAULT 1 NOT NULL "
                                sqlcmd.ExecuteNonQuery()
                            End If
                        Case 221
                            If Not IsNothing(estimate) Then
                                sqlcmd.CommandText = "Update Mincolsformatting set Allowed = 1, AllowFormat = 1 Where ColumnID = 'IsGroupHeader' AND ViewedWhere = " & EViewedWhere.BoQ
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.CommandText = "Update Mincolsdefinition set ReservedForSystem = 0 Where ColumnID = 'IsGroupHeader'"
                                sqlcmd.ExecuteNonQuery()
                                estimate.ColumnDefinitionAdapted()
                            End If
                        Case 222
                            If Not IsNothing(estimate) Then
                                ' The localised shown name goes in as a parameter, so quotes in
                                ' the resource text need no escaping. Only a blank ShownFieldName
                                ' is filled, and Parameters.Clear then empties the shared command
                                ' for later steps.
                                sqlcmd.CommandText = "Update Mincolsdefinition set ShownFieldName = @shownFieldName Where ColumnID = 'IsGroupHeader' AND ShownFieldName = ''"
                                sqlcmd.Parameters.AddWithValue("@shownFieldName", My.Resources.Field_IsGroupHeader)
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.Parameters.Clear()
                                estimate.ColumnDefinitionAdapted()
                            End If
                        Case 223
                            ' Delete first column of custom column sheet in overhead and create a column before it that emulates a newline
                            ' Also repeat comment of newlines in first column
                            ' Also remove data in H1 of QDV_Names sheet
                            ' New columns must be loaded in Overhead
                            If Not IsNothing(estimate) Then
                                Dim refDoc = estimate.GetOverheadWorkbook
                                For Each thisSheet As SpreadsheetGear.IWorksheet In refDoc.Worksheets
                                    If thisSheet.Cells("IV2").Text = "CUSTOM COLUMNS" Then
                                        ' Change in Custom Column Sheet
                                        Dim overSheet As SpreadsheetGear.IWorksheet = thisSheet
                                        overSheet.Unprotect("")

                                        ' The deletion runs first, so its index refers to the
                                        ' layout before the new column B is inserted. Column A
                                        ' stays in place, and the old column B and those after it
                                        ' move one place right.
                                        overSheet.Cells(0, NumberFavoriteDatabases).EntireColumn.Delete()
                                        overSheet.Cells(0, 1).EntireColumn.Insert()

                                        Dim NbRows As Integer = estimate.GetNbOfRows(overSheet)
                                        Dim LastRow As Integer = Estimate.GetLastRow(overSheet)
                                        ' The second and third blocks start NbRows + 3 and 2 ×
                                        ' (NbRows + 3) rows after row 11; with NbRows = 10 that
                                        ' gives zero-based rows 24 and 37. The first cell of
                                        ' column A in each block is copied into column B over
                                        ' NbRows + 1 rows.
                                        Dim currSection As Integer = 11 + NbRows + 3
                                        overSheet.Cells(currSection, 0).Copy(overSheet.Cells(currSection, 1, currSection + NbRows, 1), 5)

                                        currSection += NbRows + 3
                                        overSheet.Cells(currSection, 0).Copy(overSheet.Cells(currSection, 1, currSection + NbRows, 1), 5)

                                        ' The row after GetLastRow and rows 5 to 7 also get column
                                        ' A's content in B, so B mirrors A in those rows too.
                                        overSheet.Cells(LastRow + 1, 0).Copy(overSheet.Cells(LastRow + 1, 1))

                                        overSheet.Cells("A5:A7").Copy(overSheet.Cells("B5:B7"))

                                        overSheet.Protect("")

                                        estimate.MustReloadOverheadCosts = True
                                    ElseIf thisSheet.Name = "QDV_Names" Then
                                        thisSheet.Unprotect("")
                                        thisSheet.Cells("H1").Value = ""
                                        thisSheet.Protect("")
                                    End If
                                Next
                            End If
                        Case 224
                            sqlcmd.CommandText = "Alter Table MinColsDefinition Add Column ShowDefaultValue integer DEFAULT 0 NOT NULL"
                            sqlcmd.ExecuteNonQuery()
                            If Not IsNothing(estimate) Then
                                estimate.ColumnDefinitionAdapted()
                            End If
                        Case 225
                            ' This test uses >= against the starting version, so any file that
                            ' began at 219 or later gets the column.
                            If Not IsNothing(estimate) And currentFileVersion >= 219 Then
                                sqlcmd.CommandText = "Alter Table UserProfileNames Add Column TruePlanning integer DEFAULT 1 NOT NULL "
                                sqlcmd.ExecuteNonQuery()
                            End If
                        Case 226
                            If Not IsNothing(estimate) Then
                                ' Every column with fieldformat 4 gets a date-and-time format, and
                                ' then the two Gantt date columns are set to date only. If those
                                ' two are also fieldformat 4, the second update's value is the one
                                ' that remains.
                                sqlcmd.CommandText = "Update Mincolsformatting Set Numberformat = 'ShortDateLongTime' where ColumnID IN (Select ColumnID From Mincolsdefinition Where fieldformat = 4)"
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.CommandText = "Update Mincolsformatting Set Numberformat = 'ShortDate' where ColumnID IN ('Gantt_StartDate', 'Gantt_EndDate')"
                                sqlcmd.ExecuteNonQuery()
                                estimate.ColumnDefinitionAdapted()
                            End If
                        Case 227
                            sqlcmd.CommandText = "Alter Table BoQ Add Column BOQKeyInGantt Nvarchar(100) DEFAULT '' NOT NULL"
                            sqlcmd.ExecuteNonQuery()
                            sqlcmd.CommandText = "Alter Table BoQ Add Column BOQGanttMode integer DEFAULT 0 NOT NULL"
                            sqlcmd.ExecuteNonQuery()
                        Case 228
                            If Not IsNothing(estimate) Then
                                ' The inner join limits the deletion to Gantt links whose minute
                                ' row carries exactly that TaskIndex. The returned row count
                                ' decides whether the user sees the warning, which is shown while
                                ' the transaction is still open.
                                sqlcmd.CommandText = "Delete From DataMinutesGantt Where IDInMinutes IN (Select m.RowID from Minutes m Inner Join DataMinutesGantt d ON m.RowID = d.IDInMinutes Where Taskindex = 'YYYYYYYYYYYYYYYYYYYYYYYY')"
                                If sqlcmd.ExecuteNonQuery > 0 Then
                                    ' A pricing line can no longer be represented several times in the Gantt
                                    MyMsgBoxForAPI(My.Resources.LinkToGanttRemoved, MsgBoxStyle.Exclamation, My.Resources.WarningX, 0)
                                End If
                                If estimate.GanttFeature <> GanttStatus.Without Then
                                    estimate.EvaluateGantt()
                                End If
                            End If
                        Case 229
                            CreateEstimateTable("DataMinutesPL", sqlcmd, False)
                            CreateEstimateTable("DataMinutesPLDetail", sqlcmd, False)
                            CreateEstimateTable("SetOfFieldInfo", sqlcmd, False)
                            sqlcmd.CommandText = "Alter Table MinColsDefinition Add Column NrOfPositions integer DEFAULT 1 NOT NULL"
                            sqlcmd.ExecuteNonQuery()
                            If Not IsNothing(estimate) Then
                                estimate.ColumnDefinitionAdapted()
                            End If
                            If Not IsNothing(estimate) Then
                                ' Timeframe sheets of the reference overhead are copied after the matching material or workforce sheet
                                Dim refDoc = estimate.GetOverheadWorkbook
                                ' As in step 195, the template opens in the overhead's workbook
                                ' set. Each TIMEFRAMEM or TIMEFRAMEW template sheet is placed
                                ' after the first overhead sheet typed MATERIAL or WORKFORCE
                                ' respectively. When no such sheet exists, it is not copied.
                                Dim workDoc = refDoc.WorkbookSet.Workbooks.Open(CommonUtility.ApplicationStartupPath() & "\overhead.xls")
                                For Each workSheet As SpreadsheetGear.IWorksheet In workDoc.Worksheets
                                    Dim thisType = workSheet.Cells("IV2").Text
                                    If (thisType = "TIMEFRAMEM") OrElse (thisType = "TIMEFRAMEW") Then
                                        For Each KeepSheet As SpreadsheetGear.IWorksheet In refDoc.Worksheets
                                            ' AndAlso binds more tightly than OrElse, so the
                                            ' condition reads as (TIMEFRAMEM with MATERIAL) or
                                            ' (TIMEFRAMEW with WORKFORCE).
                                            If (workSheet.Cells("IV2").Text = "TIMEFRAMEM") AndAlso (KeepSheet.Cells("IV2").Text = "MATERIAL") OrElse
                                                    (workSheet.Cells("IV2").Text = "TIMEFRAMEW") AndAlso (KeepSheet.Cells("IV2").Text = "WORKFORCE") Then
                                                Dim newSheet As SpreadsheetGear.IWorksheet
                                                newSheet = workSheet.CopyAfter(KeepSheet)
                                                newSheet.Unprotect("")

                                                ' Cells of the copy are pointed at fixed QDV_Names
                                                ' cells. The material variant puts its three section
                                                ' labels in column B, and the workforce variant puts
                                                ' them in column E and also fills G5 and H3.
                                                newSheet.Name = workSheet.Name
                                                newSheet.Cells("A6").Formula = "=QDV_Names!A9"
                                                newSheet.Cells("B6").Formula = "=QDV_Names!A10"
                                                newSheet.Cells("A11").Formula = "=QDV_Names!$A$1"
                                                newSheet.Cells("A17").Formula = "=QDV_Names!$A$2"
                                                newSheet.Cells("A23").Formula = "=QDV_Names!$A$3"
                                                newSheet.Cells("B12").Formula = "=QDV_Names!$A$7"
                                                If workSheet.Cells("IV2").Text = "TIMEFRAMEM" Then
                                                    newSheet.Cells("B16").Formula = "=QDV_Names!$A$4"
                                                    newSheet.Cells("B22").Formula = "=QDV_Names!$A$5"
                                                    newSheet.Cells("B28").Formula = "=QDV_Names!$A$6"
                                                    newSheet.Cells("C5").Formula = "=QDV_Names!$A$11"
                                                Else
                                                    ' Retreives currency list from overhead
                                                    Dim currenciesListSheet As String = ""
                                                    ' If no CURRENCIES sheet is found, the name stays
                                                    ' empty and the currency price formula below is not
                                                    ' written.
                                                    Dim NbRowsInList As Integer = 0
                                                    For Each listSheet As SpreadsheetGear.IWorksheet In refDoc.Worksheets
                                                        If listSheet.Cells("IV2").Text = "CURRENCIES" Then
                                                            currenciesListSheet = listSheet.Name
                                                            NbRowsInList = estimate.GetNbOfRows(listSheet)
                                                            Exit For
                                                        End If
                                                    Next

                                                    newSheet.Cells("E16").Formula = "=QDV_Names!$A$4"
                                                    newSheet.Cells("E22").Formula = "=QDV_Names!$A$5"
                                                    newSheet.Cells("E28").Formula = "=QDV_Names!$A$6"
                                                    newSheet.Cells("C5").Formula = "=QDV_Names!$A$14"
                                                    newSheet.Cells("G5").Formula = "=QDV_Names!$A$16"
                                                    newSheet.Cells("H3").Formula = "=QDV_Names!$D$4"
                                                    ' Adds a line containing currency price
                                                    If currenciesListSheet <> "" Then
                                                        ' The VLOOKUP range runs from row 12 to row 12 +
                                                        ' NbRowsInList of the currencies sheet and returns
                                                        ' its third column. With 8 currencies on a sheet
                                                        ' named Currencies, the range is
                                                        ' Currencies!$A$12:$C$20. The lookup result is
                                                        ' multiplied by M and divided by D of the same row,
                                                        ' then the whole is multiplied by N. The result is 0
                                                        ' when D is 0 or E is not text.
                                                        Dim formulaInG As String = "=IF($D12<>0" & ListSeparator _
                                                            & "IF(ISTEXT($E12)" & ListSeparator _
                                                            & "VLOOKUP($E12" & ListSeparator & currenciesListSheet & "!$A$12:$C$" & 12 + NbRowsInList & ListSeparator & "3" & ListSeparator & "FALSE)*M12/$D12" & ListSeparator _
                                                            & "0)" & ListSeparator _
                                                            & "0)*N12"
                                                        newSheet.Cells("O12").Formula = formulaInG
                                                        ' Copying O12 down shifts its row-relative
                                                        ' references, so O13 reads $D13, $E13, M13 and N13,
                                                        ' while the $-anchored lookup range stays fixed. The
                                                        ' targets are rows 13–15, 18–21 and 24–27.
                                                        newSheet.Cells("O12").Copy(newSheet.Cells("O13:O15"), 5)
                                                        newSheet.Cells("O12").Copy(newSheet.Cells("O18:O21"), 5)
                                                        newSheet.Cells("O12").Copy(newSheet.Cells("O24:O27"), 5)
                                                    End If
                                                End If
                                                newSheet.Protect("")
                                                ' QDV_Names H1 is emptied after each timeframe copy,
                                                ' as steps 223, 269 and 286.02 also do.
                                                refDoc.Worksheets("QDV_Names").Unprotect("")
                                                refDoc.Worksheets("QDV_Names").Cells("$H$1").Value = ""
                                                refDoc.Worksheets("QDV_Names").Protect("")
                                                Exit For
                                            End If
                                        Next
                                    End If
                                Next
                                workDoc.Close()

                                ' Overhead must be saved again just after loading estimate
                                estimate.OverheadMustBeSaved = True
                                estimate.DeleteGlobalVariable("SYS_Lang_Report")
                                ' New fields in SetOfFieldInfo should be used
                                estimate.MustReFreshCashDataSheets = True
                            End If
                        Case 230
                            If Not IsNothing(estimate) Then
                                Dim refDoc = estimate.GetOverheadWorkbook
                                For Each keepSheet As SpreadsheetGear.IWorksheet In refDoc.Worksheets
                                    If keepSheet.Cells("IV2").Text = "LIST BOX" Then
                                        keepSheet.Unprotect("")
                                        ' Cell B3 of each LIST BOX sheet gets thin borders and
                                        ' B5's fill colour, so the two cells match.
                                        keepSheet.Cells("B3").Borders.Weight = 1
                                        keepSheet.Cells("B3").Borders.ColorIndex = -1
                                        keepSheet.Cells("B3").Interior.Color = keepSheet.Cells("B5").Interior.Color
                                        keepSheet.Protect("")
                                    End If
                                Next

                            End If
                        Case 231
                            sqlcmd.CommandText = "Alter Table Minutes Add Column Guid nvarchar(40) DEFAULT '' NOT NULL"
                            sqlcmd.ExecuteNonQuery()
                            If Not IsNothing(estimate) Then
                                ' Each existing minute gets its own 32-character hex Guid only
                                ' when an estimate is open; otherwise the rows keep the ''
                                ' default. The Guid field is queued in both cases.
                                sqlcmd.CommandText = "Update Minutes Set Guid = HEX(RANDOMBLOB(16))"
                                sqlcmd.ExecuteNonQuery()
                            End If
                            If Not (newFields.Contains("Guid")) Then newFields.Add("Guid")
                        Case 232
                            If Not IsNothing(estimate) Then
                                ' Only the WBS workbook's worksheet at index 1 is edited, and
                                ' mustrecord is raised once the scan below finishes.
                                Dim overSheet As SpreadsheetGear.IWorksheet = estimate.GetWBSWorkbook.Worksheets(1)
                                overSheet.Unprotect("")
                                ' Columns from index 26 (AA) onward are scanned until the first
                                ' column whose zero-based row 0 is empty. A column is reset to the
                                ' general format when its row-2 value is 1 or its row-8 text
                                ' begins with DESCRIPTION_.
                                For colDef = 26 To 255
                                    If overSheet.Cells(0, colDef).Text = "" Then Exit For

                                    If (overSheet.Cells(1, colDef).Value = 1) OrElse
                                        overSheet.Cells(7, colDef).Text.StartsWith("DESCRIPTION_") Then

                                        ' Reinitialise format of column
                                        overSheet.Cells(1, colDef).EntireColumn.NumberFormat = "general"
                                    End If
                                Next
                                overSheet.Protect("")

                                estimate.mustrecord = True
                            End If
                        Case 233
                            If Not IsNothing(estimate) Then
                                Dim refDoc = estimate.GetOverheadWorkbook
                                For Each keepSheet As SpreadsheetGear.IWorksheet In refDoc.Worksheets
                                    If keepSheet.Cells("IV2").Text = "CURRENCIES" Then
                                        ' With nbLines = 5, lastLine is 17, so IN3 looks up $F$3
                                        ' in IM11:IN17 and returns column IN, or 0 when the code
                                        ' is missing. C12 divides IN12 by that same looked-up
                                        ' rate, again giving 0 when the code is missing.
                                        Dim nbLines As Integer = estimate.GetNbOfRows(keepSheet)
                                        Dim lastLine As Integer = 11 + nbLines + 1
                                        keepSheet.Unprotect("")
                                        Dim formulaInMultiplyCoef As String
                                        formulaInMultiplyCoef = "=IF(ISNA(VLOOKUP($F$3" & ListSeparator & "IM11:IN" & lastLine & ListSeparator & "2" & ListSeparator & "FALSE))" &
                                    ListSeparator & "0" & ListSeparator &
                                    "VLOOKUP($F$3" & ListSeparator & "IM11:IN" & lastLine & ListSeparator & "2" & ListSeparator & "FALSE))"
                                        keepSheet.Cells("IN3").Formula = formulaInMultiplyCoef


                                        ' Totals in currency page
                                        formulaInMultiplyCoef = "=IF(ISNA(VLOOKUP($F$3" & ListSeparator & "$IM$11:$IN$" & lastLine & ListSeparator & "2" & ListSeparator & "FALSE))" &
                                ListSeparator & "0" & ListSeparator &
                                "IN12/VLOOKUP($F$3" & ListSeparator & "$IM$11:$IN$" & lastLine & ListSeparator & "2" & ListSeparator & "FALSE))"
                                        keepSheet.Cells("C12").Formula = formulaInMultiplyCoef
                                        ' In the example, Cells(11, 2, lastLine - 1, 2) is
                                        ' C12:C17, so C12's formula, with its relative IN12, is
                                        ' repeated down to the last currency row.
                                        keepSheet.Cells("C12").Copy(keepSheet.Cells(11, 2, lastLine - 1, 2), 5)

                                        ' Empty values in column IN are initialised with IN3
                                        For currRow = 11 To 11 + nbLines
                                            ' Zero-based rows 11 to 11 + nbLines are A1 rows 12 to
                                            ' 17 for five lines. An empty or zero rate in column
                                            ' IN (index 247) is replaced by the value computed in
                                            ' IN3.
                                            If keepSheet.Cells(currRow, 247).Value Is Nothing OrElse keepSheet.Cells(currRow, 247).Value = 0 Then
                                                keepSheet.Cells(currRow, 247).Value = keepSheet.Cells(2, 247).Value
                                            End If
                                        Next

                                        keepSheet.Cells("A12").Select()
                                        keepSheet.Protect("")
                                        estimate.OverheadMustBeSaved = True
                                        ' Only the first CURRENCIES sheet is adapted.
                                        Exit For
                                    End If
                                Next
                            End If
                        Case 234
                            sqlcmd.CommandText = "Alter Table Minutes Add Column Gantt_SetStartDate float DEFAULT 2415020.5 NOT NULL "
                            sqlcmd.ExecuteNonQuery()

                            sqlcmd.CommandText = "Alter Table Minutes Add Column Gantt_SetDuration float DEFAULT 0 NOT NULL"
                            sqlcmd.ExecuteNonQuery()


                            If Not (newFields.Contains("Gantt_SetStartDate")) Then newFields.Add("Gantt_SetStartDate")
                            If Not (newFields.Contains("Gantt_SetDuration")) Then newFields.Add("Gantt_SetDuration")
                        Case 235
                            If (Not IsNothing(estimate)) And (currentFileVersion >= 219) Then
                                sqlcmd.CommandText = "Alter Table UserProfileNames Add Column ExportOverhead integer DEFAULT 0 NOT NULL "
                                sqlcmd.ExecuteNonQuery()
                            End If
                        Case 236
                            ' The last row of column IN is copied on the nominative rows
                            '       MustRecalcDetailRowsSelling is set
                            If Not IsNothing(estimate) Then
                                Dim refDoc = estimate.GetOverheadWorkbook
                                For Each refSheet As SpreadsheetGear.IWorksheet In refDoc.Worksheets
                                    Select Case refSheet.Cells("IV2").Text
                                        Case "LIST BOX", "MATERIAL", "WORKFORCE", "TIMEFRAMEM", "TIMEFRAMEW"
                                            refSheet.Unprotect("")
                                            Dim LastPosForNominative As Integer = estimate.GetNbOfRows(refSheet)
                                            ' For each matching sheet, the IN cell at zero-based
                                            ' row 11 + N, where N comes from GetNbOfRows, is
                                            ' copied over rows 11 to 10 + N of the same column.
                                            ' With N = 10, IN22 is copied into IN12:IN21 in A1
                                            ' terms.
                                            refSheet.Range(11 + LastPosForNominative, 247).Copy(refSheet.Range(11, 247, 11 + LastPosForNominative - 1, 247), 5)
                                            refSheet.Protect("")
                                            estimate.OverheadMustBeSaved = True
                                            estimate.MustRecalcDetailRowsSelling = True
                                    End Select
                                Next
                            End If
                        Case 237
                            ' Add a new field to store the value of current quantity in BoQ, but stored in Minutes
                            If (Not IsNothing(estimate)) AndAlso (Not (newFields.Contains("QuantityInOptions"))) Then newFields.Add("QuantityInOptions")
                        Case 238
                            If currentFileVersion >= 229 Then
                                sqlcmd.CommandText = "Alter Table SetOfFieldInfo Add Column StartDateFollowsPlanner integer DEFAULT 0 NOT NULL "
                                sqlcmd.ExecuteNonQuery()
                            End If
                        Case 239
                            If (Not IsNothing(estimate)) AndAlso (Not (newOptions.Contains("CurrencyRateWF"))) Then newOptions.Add("CurrencyRateWF")
                        Case 240
                            If (Not IsNothing(estimate)) AndAlso (Not (newFields.Contains("QuantityInMinutes"))) Then newFields.Add("QuantityInMinutes")

                        Case 241
                            If (Not IsNothing(estimate)) Then
                                ' Recreates Qdv_num and ancestors in BoQ
                                estimate.MustReindex = True

                                If Not (newFields.Contains("WBS_InternalQuantityOptionsTotal")) Then newFields.Add("WBS_InternalQuantityOptionsTotal")
                                If Not (newFields.Contains("WBS_InternalQuantityTotal")) Then newFields.Add("WBS_InternalQuantityTotal")

                            End If
                        Case 242
                            If Not IsNothing(estimate) Then
                                ' Change for CASHDATA sheet => Option = NATIVE but Sheet exists only if GANTT
                                Dim refDoc As SpreadsheetGear.IWorkbook = estimate.GetOverheadWorkbook
                                Dim currentSheet As SpreadsheetGear.IWorksheet = Nothing
                                For Each overSheet As SpreadsheetGear.IWorksheet In refDoc.Worksheets
                                    ' Only the first sheet typed CASHDATA is used. Profile columns
                                    ' that pointed at it through 'CASHDATA' and 'NATIVE' are
                                    ' redirected to its real sheet name as a USER sheet, and
                                    ' mustrecord is raised only when at least one row changed.
                                    If overSheet.Cells("IV2").Text = "CASHDATA" Then
                                        currentSheet = overSheet
                                        Exit For
                                    End If
                                Next
                                If currentSheet IsNot Nothing Then
                                    sqlcmd.CommandText = "Update UserProfileCols Set SheetId1 = @sheetName, SheetId2 = '', SheetId3 = 'USER' Where TabID = 'O' AND SheetId1 = 'CASHDATA' AND SheetId3 = 'NATIVE'"
                                    sqlcmd.Parameters.AddWithValue("@sheetName", currentSheet.Name)
                                    If (sqlcmd.ExecuteNonQuery > 0) Then estimate.mustrecord = True
                                    sqlcmd.Parameters.Clear()
                                End If

                                ' The redirect above runs while the sheet still exists. Without
                                ' the Gantt feature, the sheet is then deleted and the overhead
                                ' marked for saving.
                                If estimate.GanttFeature = GanttStatus.Without Then
                                    If currentSheet IsNot Nothing Then
                                        currentSheet.Delete()
                                        estimate.OverheadMustBeSaved = True
                                    End If
                                End If

                            End If
                        Case 243
                            If Not IsNothing(estimate) Then
                                sqlcmd.CommandText = "Update Mincolsdefinition Set ReservedForSystem = 0 Where ColumnID = 'SetVisibility'"
                                sqlcmd.ExecuteNonQuery()

                                ' Double columns IDs are eliminated
                                estimate.RemoveDoubleNamesInOverhead()

                                estimate.EnsureMinuteGuids()

                                If currentFileVersion >= 201 Then
                                    sqlcmd.CommandText = "Alter Table Versions Add Column CreatedWithVersion integer DEFAULT 0 NOT NULL"
                                    sqlcmd.ExecuteNonQuery()
                                End If

                                ' WBS markers are moved from the names of the customer BoQs
                                If (estimate.WBSFeature = True) Then
                                    ' This must be performed for each version, and not only the current version
                                    Dim allVersions As Dictionary(Of String, Integer) = estimate.GetCollectionOfVersions()
                                    ' The Integer values of GetCollectionOfVersions are used as
                                    ' progress statement numbers. For each one, the customer BoQ
                                    ' workbook is opened and three kinds of WBS markers are
                                    ' handled by name. The WBS_ names are then deleted and the
                                    ' workbook is saved back for that number.
                                    For Each versionProgress In allVersions.Values
                                        ' Open the BoQ of a Version (progress statement > 0) or of the current estimate (progress statement = 0)
                                        Dim customerBoqWB As SpreadsheetGear.IWorkbookSet = estimate.GetCustomerBoQs(False, versionProgress)
                                        Dim boqWorkbook As SpreadsheetGear.IWorkbook = customerBoqWB.Workbooks(0)

                                        sqlcmd.CommandText = "Select KeyInWBS From WBS Where ProgressStatementItBelongs = " & versionProgress & " AND Origin = 2"
                                        ' The adapter wraps the shared command, so each Fill runs
                                        ' whatever CommandText is set at that moment. A new
                                        ' DataTable is created before each later Fill so the rows
                                        ' of the previous query are not mixed in.
                                        Dim adapter As New SQLiteDataAdapter(sqlcmd)
                                        Dim table As New DataTable
                                        adapter.Fill(table)

                                        For Each row As DataRow In table.Rows
                                            Dim shownKey As String = row.Item(0)
                                            ' A name whose RefersToRange is Nothing is skipped.
                                            ' For a found range, the cell's comments are cleared
                                            ' before the marker is registered through
                                            ' AddOverheadToBoQRef.
                                            Dim currentRange As SpreadsheetGear.IRange = boqWorkbook.Names(shownKey).RefersToRange
                                            If currentRange IsNot Nothing Then
                                                currentRange.ClearComments()
                                                estimate.AddOverheadToBoQRef(shownKey, currentRange, versionProgress)
                                            End If
                                        Next

                                        ' Repeat this process with the other Origins
                                        sqlcmd.CommandText = "Select KeyInWBS, BOQHexIndex, ColumnRef from BoQ b Inner Join DataBoQWBS d ON b.RowID = d.IDInBoQ Where ProgressStatementItBelongs = " & versionProgress
                                        table = New DataTable
                                        adapter.Fill(table)
                                        ' DataBoQWBS rows supply the BoQ hex index and the column
                                        ' reference, which AddWBSToBoQRef takes in addition to the
                                        ' range.
                                        For Each row As DataRow In table.Rows
                                            Dim shownField As String = row.Item(0)
                                            Dim fieldHexIndex As String = row.Item(1)
                                            Dim ColumnInReference As Integer = row.Item(2)
                                            Dim currentRange As SpreadsheetGear.IRange = boqWorkbook.Names(shownField).RefersToRange
                                            If currentRange IsNot Nothing Then
                                                currentRange.ClearComments()
                                                estimate.AddWBSToBoQRef(fieldHexIndex, ColumnInReference, currentRange, versionProgress)
                                            End If
                                        Next
                                        sqlcmd.CommandText = "Select KeyInWBS From WBS Where ProgressStatementItBelongs = " & versionProgress & " AND Origin = 0"
                                        table = New DataTable
                                        adapter.Fill(table)
                                        For Each row As DataRow In table.Rows
                                            Dim shownField As String = row.Item(0)
                                            Dim currentRange As SpreadsheetGear.IRange = boqWorkbook.Names(shownField).RefersToRange
                                            If currentRange IsNot Nothing Then
                                                currentRange.ClearComments()
                                                ' Only the current estimate (progress 0) gets
                                                ' =GetDataFromMinute() written into the range.
                                                ' Earlier versions keep their cell content and only
                                                ' go through WriteWBSEntry.
                                                If versionProgress = 0 Then currentRange.Formula = "=GetDataFromMinute()"
                                                estimate.WriteWBSEntry(currentRange, versionProgress)
                                            End If
                                        Next

                                        ' The WBS_ names are deleted only after the three passes
                                        ' that look ranges up by name. The workbook is then saved
                                        ' for this progress number.
                                        For Each aName As SpreadsheetGear.IName In customerBoqWB.Workbooks(0).Names
                                            If aName.Name.StartsWith("WBS_") Then aName.Delete()
                                        Next
                                        estimate.SaveCustomerBoQs(customerBoqWB, versionProgress)
                                    Next

                                    ' After every version has been processed, WBS keeps only rows
                                    ' with Origin 3; the rows of origins 0 and 2 read above are
                                    ' deleted.
                                    sqlcmd.CommandText = "Delete From WBS Where Origin <> 3"
                                    sqlcmd.ExecuteNonQuery()

                                    ' All open BoQ for users must be refreshed
                                    estimate.MustReFreshCustomerBoQ = True
                                End If

                                ' These drops come after the per-version loop, whose second query
                                ' still reads DataBoQWBS. IF EXISTS lets them run whether or not
                                ' those tables are present.
                                sqlcmd.CommandText = "Drop Table If Exists DataBoQWBS"
                                sqlcmd.ExecuteNonQuery()

                                sqlcmd.CommandText = "Drop Table If Exists DataMinutesWBS"
                                sqlcmd.ExecuteNonQuery()

                                sqlcmd.CommandText = "DROP TABLE IF EXISTS DataMinutesWBSAll"
                                sqlcmd.ExecuteNonQuery()

                                ' Columns are unregistered in MincolsDefinition
                                sqlcmd.CommandText = "Delete From MincolsDefinition Where ColumnID IN ('TaskInWBS', 'TextInWBS', 'KeyInWBS', 'PercentWBS')"
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.CommandText = "Delete From MincolsFormatting Where ColumnID IN ('TaskInWBS', 'TextInWBS', 'KeyInWBS', 'PercentWBS')"
                                sqlcmd.ExecuteNonQuery()


                                estimate.AdaptPositionOfFields()
                            End If
                        Case 244
                            ' Add a new field in MinColsDefinition that indicates that the field should be equal to the one in the hosting cell
                            sqlcmd.CommandText = "Alter Table MinColsDefinition Add Column TakeHostingRow integer DEFAULT 0 NOT NULL"
                            sqlcmd.ExecuteNonQuery()
                            If Not IsNothing(estimate) Then
                                estimate.ColumnDefinitionAdapted()

                                ' Only the Environ entry belonging to the estimate's current
                                ' progress statement is removed.
                                sqlcmd.CommandText = "Delete from Environ Where ProgressStatementItBelongs = " & estimate.ProgressStatement & " AND ID = '#WBSBOQ_Original#'"
                                sqlcmd.ExecuteNonQuery()

                                ' Unregister columns in MincolsDefinition (again)
                                sqlcmd.CommandText = "Delete From MincolsDefinition Where ColumnID IN ('TaskInWBS', 'TextInWBS', 'KeyInWBS', 'PercentWBS')"
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.CommandText = "Delete From MincolsFormatting Where ColumnID IN ('TaskInWBS', 'TextInWBS', 'KeyInWBS', 'PercentWBS')"
                                sqlcmd.ExecuteNonQuery()

                                estimate.AdaptPositionOfFields()
                            End If
                        Case 245
                            If Not IsNothing(estimate) Then
                                If Not (newOptions.Contains("CoefficientMTPct")) Then newOptions.Add("CoefficientMTPct")
                                If Not (newOptions.Contains("CoefficientWFPct")) Then newOptions.Add("CoefficientWFPct")
                            End If
                        Case 246
                            If Not IsNothing(estimate) Then
                                sqlcmd.CommandText = "Update MincolsDefinition Set ForArticles = 0 Where HardColumnName IN ('CoefficientMTPct', 'CoefficientWFPct')"
                                sqlcmd.ExecuteNonQuery()
                                estimate.ColumnDefinitionAdapted()
                            End If

                        Case 247
                        Case 248

                        Case 249
                            If Not IsNothing(estimate) AndAlso currentFileVersion >= 201 Then
                                sqlcmd.CommandText = "Alter Table Versions Add Column Comment2 nvarchar(40) default '' NOT NULL"
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.CommandText = "Alter Table Versions Add Column ValidationName nvarchar(40) default '' NOT NULL"
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.CommandText = "Alter Table Versions Add Column ValidationDate float DEFAULT 2415020.5 NOT NULL"
                                sqlcmd.ExecuteNonQuery()
                            End If

                        Case 250
                            If (Not IsNothing(estimate)) And (currentFileVersion >= 219) Then
                                sqlcmd.CommandText = "Alter Table UserProfileNames Add Column StorePassword integer DEFAULT 1 NOT NULL "
                                sqlcmd.ExecuteNonQuery()
                            End If

                        Case 251
                            If currentFileVersion >= 229 Then
                                sqlcmd.CommandText = "Alter Table DataMinutesPL Add Column CostPerUnitPL float DEFAULT 0 NOT NULL"
                                sqlcmd.ExecuteNonQuery()
                            End If
                            If Not (newOptions.Contains("CostPerUnitPL")) Then newOptions.Add("CostPerUnitPL")
                            If Not IsNothing(estimate) Then
                                ' Each template formula uses PLANNERW as a placeholder that
                                ' Replace swaps for the row's own SetOfFields. For a set named
                                ' PLANNER2, the first statement stores
                                ' '=IF([PLANNER2_CostOnly]=0,SumPDTimes,0)'. The WHERE clause
                                ' limits this to sets whose SetOfFieldInfo DataType is not 0, and
                                ' to the single column whose ColumnID is the set name plus the
                                ' suffix.
                                sqlcmd.CommandText = "Update MincolsDefinition Set ColumnXLFormula = Replace('=IF([PLANNERW_CostOnly]=0,SumPDTimes,0)','PLANNERW',SetOfFields) Where SetOfFields IN (Select SetOfFields From SetOfFieldInfo Where DataType <> 0) AND ColumnID = SetOfFields || '_TotalTimePerUnit'"
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.CommandText = "Update MincolsDefinition Set ColumnXLFormula = Replace('=IF([PLANNERW_CostOnly]=0,[PLANNERW_TotalCostPerUnitEstCur] / [PLANNERW_CurrencyRate],IF([PLANNERW_CostOnly] = 1,SumPDTimeXTimeRate,SumPDTimeXTimeRate*[PLANNERW_CostPerUnit]))','PLANNERW',SetOfFields) Where SetOfFields IN (Select SetOfFields From SetOfFieldInfo Where DataType <> 0) AND ColumnID = SetOfFields || '_TotalCostPerUnit'"
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.CommandText = "Update MincolsDefinition Set ColumnXLFormula = Replace('=IF([PLANNERW_CostOnly]=0,SumPDTimeXTimeRate * [PLANNERW_TimePerBasicUnit],[PLANNERW_TotalCostPerUnit]*[PLANNERW_CurrencyRate])','PLANNERW',SetOfFields) Where SetOfFields IN (Select SetOfFields From SetOfFieldInfo Where DataType <> 0) AND ColumnID = SetOfFields || '_TotalCostPerUnitEstCur'"
                                sqlcmd.ExecuteNonQuery()

                                sqlcmd.CommandText = "Update MincolsDefinition Set ColumnXLFormula = Replace('@IF([PLANNERW_CostOnly]=0,[Quantity] * [PLANNERW_TotalTimePerUnit] * [PLANNERW_TimePerBasicUnit],0)','PLANNERW',SetOfFields) Where SetOfFields IN (Select SetOfFields From SetOfFieldInfo Where DataType <> 0) AND ColumnID = SetOfFields || '_TotalTime'"
                                sqlcmd.ExecuteNonQuery()

                                sqlcmd.CommandText = "Update MincolsDefinition Set ColumnXLFormula = Replace('@IF([PLANNERW_CostOnly]=0,[Quantity] * [PLANNERW_TimePerBasicUnit] * UnitPDTime,0)','PLANNERW',SetOfFields) Where SetOfFields IN (Select SetOfFields From SetOfFieldInfo Where DataType <> 0) AND ColumnID = SetOfFields || '_TotalTimePeriods'"
                                sqlcmd.ExecuteNonQuery()

                                sqlcmd.CommandText = "Update MincolsDefinition Set ColumnXLFormula = Replace('@IF([PLANNERW_CostOnly]=0,TotalPDTime*PDTimeRate,UnitPDTime*PDTimeRate*[PLANNERW_CurrencyRate]*IF([PLANNERW_CostOnly]= 1, 1, [PLANNERW_CostPerUnit]))','PLANNERW',SetOfFields) Where SetOfFields IN (Select SetOfFields From SetOfFieldInfo Where DataType <> 0) AND ColumnID = SetOfFields || '_TotalCostPeriods'"
                                sqlcmd.ExecuteNonQuery()

                                Dim refDoc = estimate.GetOverheadWorkbook
                                refDoc.Worksheets("QDV_Names").Unprotect("")
                                ' QDV_Names receives three localised row-type labels in D11:D13.
                                ' On every TIMEFRAMEW sheet, column F (index 5) of the rows 11 to
                                ' 11 + N is then rewritten: cells that showed 'x' get the second
                                ' label and all others get the first.
                                refDoc.Worksheets("QDV_Names").Cells("D11").Value = My.Resources.Overhead_RowType_0
                                refDoc.Worksheets("QDV_Names").Cells("D12").Value = My.Resources.Overhead_RowType_1
                                refDoc.Worksheets("QDV_Names").Cells("D13").Value = My.Resources.Overhead_RowType_2
                                refDoc.Worksheets("QDV_Names").Protect("")
                                For Each refSheet As SpreadsheetGear.IWorksheet In refDoc.Worksheets
                                    If refSheet.Cells("IV2").Text = "TIMEFRAMEW" Then
                                        refSheet.Unprotect("")
                                        Dim LastPosForNominative As Integer = estimate.GetNbOfRows(refSheet)
                                        For currPos = 11 To 11 + LastPosForNominative
                                            If refSheet.Cells(currPos, 5).Text = "x" Then
                                                refSheet.Cells(currPos, 5).Value = My.Resources.Overhead_RowType_1
                                            Else
                                                refSheet.Cells(currPos, 5).Value = My.Resources.Overhead_RowType_0
                                            End If
                                        Next
                                        refSheet.Protect("")
                                    End If
                                Next

                                estimate.IsInitializedCalc = False
                            End If
                        Case 252
                            If Not IsNothing(estimate) AndAlso currentFileVersion >= 190 Then
                                sqlcmd.CommandText = "Alter Table UserNames Add Column UserPath Nchar(80) DEFAULT '' NOT NULL"
                                sqlcmd.ExecuteNonQuery()
                            End If

                        Case 253
                            If Not IsNothing(estimate) Then
                                If Not (newOptions.Contains("PublicCost")) Then newOptions.Add("PublicCost")
                                If Not (newOptions.Contains("CostAfterRebate")) Then newOptions.Add("CostAfterRebate")
                                If Not (newOptions.Contains("GrossTime")) Then newOptions.Add("GrossTime")
                            End If

                        Case 254
                            If (Not IsNothing(estimate)) And (currentFileVersion >= 219) Then
                                sqlcmd.CommandText = "Alter Table UserProfileNames Add Column Macros integer DEFAULT 1 NOT NULL "
                                sqlcmd.ExecuteNonQuery()
                            End If


                        Case 255
                            If Not IsNothing(estimate) Then
                                Try
                                    ' The two new unique indexes are created before the old ones
                                    ' are dropped, all inside one Try. If a creation fails, for
                                    ' example on duplicate (IDInBoQ, ColumnID) pairs, the drops
                                    ' are skipped, the old indexes remain, and the empty Catch
                                    ' lets the step continue.
                                    sqlcmd.CommandText = "CREATE UNIQUE INDEX IF NOT EXISTS BoQFreeColsIndex3 ON DataBoQFreeCols (IDInBoQ, ColumnID)"
                                    sqlcmd.ExecuteNonQuery()
                                    sqlcmd.CommandText = "CREATE UNIQUE INDEX IF NOT EXISTS BoQFreeColsIndex4 ON DataBoQFreeCols (ColumnID, IDInBoQ)"
                                    sqlcmd.ExecuteNonQuery()
                                    sqlcmd.CommandText = "DROP INDEX IF EXISTS BoQFreeColsIndex1"
                                    sqlcmd.ExecuteNonQuery()
                                    sqlcmd.CommandText = "DROP INDEX IF EXISTS BoQFreeColsIndex2"
                                    sqlcmd.ExecuteNonQuery()
                                Catch err As Exception
                                    ' Backward compatibility with old versions
                                End Try

                                ' Empty free columns are removed
                                sqlcmd.CommandText = "Delete From DataBoqFreeCols Where NumericValues = 0 AND TextValue = '' AND Anydocument IS NULL"
                                ' A free column row counts as empty when its number is 0, its text
                                ' is '' and it holds no document. Such rows are deleted only with
                                ' an estimate open.
                                sqlcmd.ExecuteNonQuery()
                            End If

                            ' SumGroupQuantities is added and queued whether or not an estimate is
                            ' open.
                            sqlcmd.CommandText = "Alter Table Minutes Add Column SumGroupQuantities tinyint DEFAULT 0 NOT NULL "
                            sqlcmd.ExecuteNonQuery()

                            If Not (newFields.Contains("SumGroupQuantities")) Then newFields.Add("SumGroupQuantities")
                        Case 256
                            ' All existing definitions take the default 1. Step 258 then sets 0 on
                            ' selected columns when an estimate is open.
                            sqlcmd.CommandText = "Alter Table MinColsDefinition Add Column ReplaceWhenUpdating integer DEFAULT 1 NOT NULL"
                            sqlcmd.ExecuteNonQuery()

                        Case 257
                            ' SetImage has no NOT NULL constraint, so it needs no default and
                            ' starts as NULL on existing rows.
                            sqlcmd.CommandText = "Alter Table Minutes Add Column SetImage blob "
                            sqlcmd.ExecuteNonQuery()

                            ' Pictures of sets are stored in a set image column
                            sqlcmd.CommandText = "Update Minutes Set SetImage = EmbeddedExcel, EmbeddedExcel = NULL Where Rowtype >= 2"
                            ' SQL evaluates every SET expression against the row as it was before
                            ' the update. SetImage therefore receives the old EmbeddedExcel
                            ' content even though the same statement sets EmbeddedExcel to NULL.
                            ' Rows below RowType 2 are untouched.
                            sqlcmd.ExecuteNonQuery()

                            If Not (newFields.Contains("SetImage")) Then newFields.Add("SetImage")

                        Case 258
                            If Not IsNothing(estimate) Then
                                Dim excludedFromUpdate As String = ""
                                ' The IN list is built from defaults marked ReplaceWhenUpdating =
                                ' 0, skipping Duration, Value and NumericValues. For defaults
                                ' named A and B the string becomes 'A','B', and TrimEnd removes
                                ' the trailing comma. If no default qualifies, the list is empty,
                                ' and SQLite accepts IN () as matching no row.
                                For Each colDefiner In DefaultColumnsSettings
                                    If colDefiner.ReplaceWhenUpdating = 0 Then
                                        Select Case colDefiner.HardColumnName
                                            Case "Duration", "Value", "NumericValues"
                                            Case Else
                                                excludedFromUpdate &= "'" & colDefiner.HardColumnName & "',"
                                        End Select
                                    End If
                                Next
                                excludedFromUpdate = excludedFromUpdate.TrimEnd(","c)

                                sqlcmd.CommandText = "Update MincolsDefinition Set ReplaceWhenUpdating = 0 Where HardColumnName IN (" & excludedFromUpdate & ")"
                                sqlcmd.ExecuteNonQuery()

                                ' Duration in Gantt
                                sqlcmd.CommandText = "Update MincolsDefinition Set ReplaceWhenUpdating = 0 Where ColumnID = 'Gantt_Duration'"
                                sqlcmd.ExecuteNonQuery()

                                ' Merging dates for WBS
                                sqlcmd.CommandText = "Update MincolsDefinition Set ReplaceWhenUpdating = 0 Where ColumnID = 'WBS_MergingDate'"
                                sqlcmd.ExecuteNonQuery()

                                ' All planners fields
                                sqlcmd.CommandText = "Update MincolsDefinition Set ReplaceWhenUpdating = 0 Where FromWhichTable = " & 17 & " AND ColumnID NOT LIKE '%_InputPerUnitPeriods'"
                                ' Every column with FromWhichTable = 17 is excluded from
                                ' replacement, except those matching '%_InputPerUnitPeriods',
                                ' where '_' stands for any one character.
                                sqlcmd.ExecuteNonQuery()
                            End If

                        Case 259
                            If Not IsNothing(estimate) Then
                                Dim refDoc = estimate.GetOverheadWorkbook
                                For Each overSheet As SpreadsheetGear.IWorksheet In refDoc.Worksheets
                                    Select Case overSheet.Cells("IV2").Text
                                        Case "CURRENCIES", "MATERIAL", "WORKFORCE", "TIMEFRAMEM", "TIMEFRAMEW", "LIST BOX"
                                            overSheet.Unprotect("")
                                            ' On each of the six listed sheet types, 'Mnemonics'
                                            ' goes into column A nine rows below the row
                                            ' GetLastRow returns, counting zero-based.
                                            Dim lastRow As Integer = Estimate.GetLastRow(overSheet)
                                            overSheet.Cells(lastRow + 9, 0).Value = "Mnemonics"
                                            overSheet.Protect("")

                                    End Select
                                Next
                                ' The "Definition" column of each overhead profile is duplicated as "Mnemonics"
                                Dim allFields As String = estimate.GetAllColumnsFromTable("UserProfileCols", True)
                                ' The same column list serves as the INSERT target and, with
                                ' ColumnId1 replaced by the literal 'Mnemonics', as the SELECT
                                ' list, so values line up by position. For a list such as TabID,
                                ' ColumnId1, SheetId1, the select becomes TabID, 'Mnemonics',
                                ' SheetId1. Each overhead profile row for Definition is thereby
                                ' duplicated as Mnemonics.
                                Dim Select_Profilecols As String = allFields
                                Select_Profilecols = Select_Profilecols.Replace("ColumnId1", "'Mnemonics'")

                                sqlcmd.CommandText = "Insert Into UserProfileCols (" & allFields & ") Select " & Select_Profilecols & " From UserProfileCols Where TabID = 'O' AND ColumnId1 = 'Definition'"
                                sqlcmd.ExecuteNonQuery()
                            End If

                        Case 260
                            sqlcmd.CommandText = "Alter Table Minutes Add Column WorkbookID nvarchar(40) DEFAULT '' NOT NULL"
                            sqlcmd.ExecuteNonQuery()

                            If Not (newFields.Contains("WorkbookID")) Then newFields.Add("WorkbookID")

                            If Not IsNothing(estimate) Then
                                ' Substr is 1-based: 'IN_Price' gives 'Price' from position 4 and
                                ' is typed 1, and 'RET_Total' gives 'Total' from position 5 and is
                                ' typed 2.
                                Estimate.SQLiteExecNonQuery("Alter Table VarsUsage Add Column ColumnID nvarchar(80) DEFAULT '' NOT NULL", sqlcmd)
                                Estimate.SQLiteExecNonQuery("Alter Table VarsUsage Add Column WbookID nvarchar(40) DEFAULT '' NOT NULL", sqlcmd)
                                Estimate.SQLiteExecNonQuery("Alter Table VarsUsage Add Column Type integer DEFAULT 0 NOT NULL", sqlcmd)
                                Estimate.SQLiteExecNonQuery("Update VarsUsage Set ColumnID = Substr(VarName,4), Type = 1 Where VarName Like 'IN_%'", sqlcmd)
                                Estimate.SQLiteExecNonQuery("Update VarsUsage Set ColumnID = Substr(VarName,5), Type = 2 Where VarName Like 'RET_%'", sqlcmd)

                            End If

                        Case 261
                            ' Steps 260 and 261 split the VarsUsage change by whether an estimate
                            ' is present. In a run that passes both steps, the change is applied
                            ' once: by 260 with an estimate, and by 261 without.
                            If IsNothing(estimate) Then
                                ' If estimate is opened, the following lines have been made in version 2.60
                                Estimate.SQLiteExecNonQuery("Alter Table VarsUsage Add Column ColumnID nvarchar(80) DEFAULT '' NOT NULL", sqlcmd)
                                Estimate.SQLiteExecNonQuery("Alter Table VarsUsage Add Column WbookID nvarchar(40) DEFAULT '' NOT NULL", sqlcmd)
                                Estimate.SQLiteExecNonQuery("Alter Table VarsUsage Add Column Type integer DEFAULT 0 NOT NULL", sqlcmd)
                                Estimate.SQLiteExecNonQuery("Update VarsUsage Set ColumnID = Substr(VarName,4), Type = 1 Where VarName Like 'IN_%'", sqlcmd)
                                Estimate.SQLiteExecNonQuery("Update VarsUsage Set ColumnID = Substr(VarName,5), Type = 2 Where VarName Like 'RET_%'", sqlcmd)

                            End If

                        Case 262
                            ' Add field for sum of references
                            sqlcmd.CommandText = "Alter Table Minutes Add Column SumOfReferencesCore float DEFAULT 0 NOT NULL"
                            sqlcmd.ExecuteNonQuery()
                            sqlcmd.CommandText = "Alter Table Minutes Add Column SumOfReferencesAll float DEFAULT 0 NOT NULL"
                            sqlcmd.ExecuteNonQuery()
                            sqlcmd.CommandText = "CREATE INDEX MINIndexOnReference ON Minutes (ProgressStatementItBelongs, Reference)"
                            sqlcmd.ExecuteNonQuery()
                            If Not (newFields.Contains("SumOfReferencesCore")) Then newFields.Add("SumOfReferencesCore")
                            If Not (newFields.Contains("SumOfReferencesAll")) Then newFields.Add("SumOfReferencesAll")

                        Case 263
                            If Not IsNothing(estimate) Then
                                If Not (newFields.Contains("WBS_Guid")) Then newFields.Add("WBS_Guid")
                                If Not (newFields.Contains("WBS_HexIndex")) Then newFields.Add("WBS_HexIndex")

                            End If

                        Case 264
                            ' A new field is used to synchronize automatically master with nominative datas
                            sqlcmd.CommandText = "Alter Table Minutes Add Column SYNCHRONIZEWHENUNIQUE tinyint DEFAULT 0 NOT NULL"
                            sqlcmd.ExecuteNonQuery()

                            If Not (newFields.Contains("SYNCHRONIZEWHENUNIQUE")) Then newFields.Add("SYNCHRONIZEWHENUNIQUE")

                            sqlcmd.CommandText = "Alter Table MinColsDefinition Add Column UniqueField integer DEFAULT 0 NOT NULL"
                            sqlcmd.ExecuteNonQuery()

                        Case 265
                            ' A new field stores the description of an item in WBS
                            sqlcmd.CommandText = "Alter Table BoQ Add Column BOQDescription nvarchar(100) Default '' NOT NULL"
                            sqlcmd.ExecuteNonQuery()
                            ' FillDescriptionField gets the shared command and runs only after
                            ' BOQDescription exists.
                            If Not (newFields.Contains("WBS_Description")) Then newFields.Add("WBS_Description")

                            ' Fill field with latest value in BoQ
                            FillDescriptionField(sqlcmd)


                        Case 266
                            ' Add roundings setting for each profile
                            If (Not IsNothing(estimate)) And (currentFileVersion >= 219) Then
                                sqlcmd.CommandText = "Alter Table UserProfileNames Add Column Roundings integer DEFAULT 0 NOT NULL "
                                sqlcmd.ExecuteNonQuery()
                            End If

                        Case 267
                            ' It is now possible to store format conditions by user/profile
                            ' Add "User" in primary key of MinColsFormatting table
                            sqlcmd.CommandText = "Alter Table MinColsFormatting Add Column User Nchar(80) DEFAULT '' NOT NULL"
                            ' Existing formatting rows all get User '', so they stay unique in the
                            ' rebuilt index as long as no two of them share ViewedWhere and
                            ' ColumnId. A duplicate would make the CREATE fail and abort the
                            ' upgrade.
                            sqlcmd.ExecuteNonQuery()

                            sqlcmd.CommandText = "DROP INDEX IF EXISTS KeyDefinitions"
                            sqlcmd.ExecuteNonQuery()
                            sqlcmd.CommandText = "CREATE UNIQUE INDEX KeyDefinitions ON MinColsFormatting (User, ViewedWhere, ColumnId)"
                            sqlcmd.ExecuteNonQuery()

                            ' Setting for default account
                            sqlcmd.CommandText = "Alter Table MinColsDefinition Add Column AllowEntry integer DEFAULT 0 NOT NULL"
                            sqlcmd.ExecuteNonQuery()
                            sqlcmd.CommandText = "Alter Table MinColsDefinition Add Column Allowed integer DEFAULT 0 NOT NULL"
                            sqlcmd.ExecuteNonQuery()
                            sqlcmd.CommandText = "Alter Table MinColsDefinition Add Column AllowFormat integer DEFAULT 0 NOT NULL"
                            sqlcmd.ExecuteNonQuery()
                            If Not IsNothing(estimate) Then
                                ' Transfer from MinColsFormatting to MinColsDefinition for each BoQ fields
                                sqlcmd.CommandText = "Update MincolsDefinition Set AllowEntry = 1 Where ColumnID In (Select ColumnID from Mincolsformatting where ViewedWhere = 0 AND AllowEntry = 1)"
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.CommandText = "Update MincolsDefinition Set Allowed = 1 Where ColumnID In (Select ColumnID from Mincolsformatting where ViewedWhere = 0 AND Allowed = 1)"
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.CommandText = "Update MincolsDefinition Set AllowFormat = 1 Where ColumnID In (Select ColumnID from Mincolsformatting where ViewedWhere = 0 AND AllowFormat = 1)"
                                sqlcmd.ExecuteNonQuery()

                                ' Possibility to enter / read / format a default column is handled by 2 bit
                                sqlcmd.CommandText = "Update MincolsDefinition Set AllowEntry = CASE WHEN AllowEntry = 0 THEN 2 ELSE 3 END Where ColumnID In (Select ColumnID from Mincolsformatting where ViewedWhere = 1 AND AllowEntry = 1)"
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.CommandText = "Update MincolsDefinition Set Allowed = CASE WHEN Allowed = 0 THEN 2 ELSE 3 END Where ColumnID In (Select ColumnID from Mincolsformatting where ViewedWhere = 1 AND Allowed = 1)"
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.CommandText = "Update MincolsDefinition Set AllowFormat = CASE WHEN AllowFormat = 0 THEN 2 ELSE 3 END Where ColumnID In (Select ColumnID from Mincolsformatting where ViewedWhere = 1 AND AllowFormat = 1)"
                                sqlcmd.ExecuteNonQuery()

                            End If

                        Case 268
                            sqlcmd.CommandText = "Alter Table Minutes Add Column SumForced float DEFAULT 0 NOT NULL"
                            sqlcmd.ExecuteNonQuery()
                            If Not (newFields.Contains("SumForced")) Then newFields.Add("SumForced")

                        Case 269
                            If currentFileVersion >= 229 Then
                                sqlcmd.CommandText = "Alter Table DataMinutesPL Add Column TotalQuantityPerUnit float DEFAULT 0 NOT NULL"
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.CommandText = "Alter Table DataMinutesPL Add Column TotalQuantity float DEFAULT 0 NOT NULL"
                                sqlcmd.ExecuteNonQuery()
                            End If

                            If Not IsNothing(estimate) Then
                                ' Add new global options
                                If Not (newOptions.Contains("TotalQuantity")) Then newOptions.Add("TotalQuantity")
                                If Not (newOptions.Contains("TotalQuantityPerUnit")) Then newOptions.Add("TotalQuantityPerUnit")

                                Dim refDoc = estimate.GetOverheadWorkbook
                                For Each refSheet As SpreadsheetGear.IWorksheet In refDoc.Worksheets
                                    ' Walk sheet by sheet
                                    Dim sType As String = refSheet.Cells("IV2").Text
                                    ' Only working timeframe sheets are adapted: the IV3 marker
                                    ' excludes template sheets, and a sheet whose column F is
                                    ' hidden is skipped.
                                    If (sType = "TIMEFRAMEW") AndAlso
                                            (refSheet.Cells("IV3").Text <> "TEMPLATE") AndAlso
                                            (Not refSheet.Cells("$F:$F").EntireColumn.Hidden) Then
                                        refSheet.Unprotect("")
                                        ' Implement formulas
                                        estimate.ImplementFormulasForNestedOutlines(refSheet)
                                        refSheet.Protect("")
                                        refDoc.Worksheets("QDV_Names").Unprotect("")
                                        refDoc.Worksheets("QDV_Names").Cells("$H$1").Value = ""
                                        refDoc.Worksheets("QDV_Names").Protect("")
                                    End If
                                Next
                            End If

                        Case 270
                            If Not IsNothing(estimate) Then
                                sqlcmd.CommandText = "Update MincolsDefinition Set ForArticles = 1 Where ColumnID In ('TaskInGantt','Gantt_SetDuration','Gantt_SetStartDate')"
                                sqlcmd.ExecuteNonQuery()

                            End If

                        Case 271
                            sqlcmd.CommandText = "Alter Table MinColsDefinition Add Column Comment nvarchar(150) DEFAULT '' NOT NULL"
                            sqlcmd.ExecuteNonQuery()

                        Case 272
                            ' New fields for BOQ bound
                            sqlcmd.CommandText = "Alter Table BoQ Add Column BOQLinkedGuid nvarchar(40) DEFAULT '' NOT NULL"
                            sqlcmd.ExecuteNonQuery()
                            If Not IsNothing(estimate) Then
                                estimate.FillLinkedGuidFromLinkedToParent()
                                ' The BOQGuid index is created only with an estimate; without one,
                                ' this step adds just the column.
                                sqlcmd.CommandText = "CREATE INDEX BOQGuidIdx1 ON BoQ (ProgressStatementItBelongs, BOQGuid)"
                                sqlcmd.ExecuteNonQuery()
                            End If

                        Case 272.01D
                            ' Sub-version labels need the D suffix so that they are Decimals equal
                            ' to the loop value, and the exact 0.01 steps reach 272.01 and 272.02.
                            sqlcmd.CommandText = "Update Mincolsdefinition Set ReplaceWhenUpdating = 1 Where ColumnID = 'SYNCHRONIZEWHENUNIQUE'"
                            sqlcmd.ExecuteNonQuery()

                        Case 272.02D
                            sqlcmd.CommandText = "Update Mincolsdefinition Set ForArticles = 1, ReplaceWhenUpdating = 1 Where ColumnID = 'WorkbookID'"
                            sqlcmd.ExecuteNonQuery()

                        Case 273
                            sqlcmd.CommandText = "Alter Table BoQ Add Column BoQProgressPosOnScreen float DEFAULT 0 NOT NULL"
                            sqlcmd.ExecuteNonQuery()
                            sqlcmd.CommandText = "Alter Table Minutes Add Column ProgressLineNumber float DEFAULT -1 NOT NULL"
                            sqlcmd.ExecuteNonQuery()
                            sqlcmd.CommandText = "Alter Table MinColsDefinition Add Column ProgressField Nchar(80) DEFAULT '' NOT NULL"
                            sqlcmd.ExecuteNonQuery()
                            sqlcmd.CommandText = "Alter Table MinColsDefinition Add Column ProgressLevel integer DEFAULT 0 NOT NULL"
                            sqlcmd.ExecuteNonQuery()
                            ' The Guid column indexed here was added to Minutes in step 231, which
                            ' runs before this one for any file starting below 273.
                            sqlcmd.CommandText = "CREATE INDEX GuidIdx ON Minutes (ProgressStatementItBelongs, Guid)"
                            sqlcmd.ExecuteNonQuery()

                        Case 274
                            sqlcmd.CommandText = "CREATE INDEX BoQProgressIdx ON BoQ (ProgressStatementItBelongs, BoQProgressPosOnScreen)"
                            sqlcmd.ExecuteNonQuery()

                            sqlcmd.CommandText = "CREATE INDEX BoQProgressIdx1 ON BoQ (BoQProgressPosOnScreen, ProgressStatementItBelongs)"
                            sqlcmd.ExecuteNonQuery()
                            ' BOQGuidIdx2 reverses the column order of BOQGuidIdx1. BOQGuidIdx1
                            ' exists only if step 272 ran with an estimate.
                            sqlcmd.CommandText = "CREATE INDEX BOQGuidIdx2 ON BoQ (BOQGuid, ProgressStatementItBelongs)"
                            sqlcmd.ExecuteNonQuery()

                        Case 275
                            ' Global options can be stored by profile
                            sqlcmd.CommandText = "DROP INDEX IF EXISTS OptionsKey"
                            sqlcmd.ExecuteNonQuery()
                            ' Existing options all get Profile '', which keeps one row per label
                            ' unique under the new (Profile, OptionLabel) key. The final version
                            ' write after the loop updates that '' row.
                            sqlcmd.CommandText = "Alter Table GlobalOptions Add Column Profile Nchar(80) DEFAULT '' NOT NULL"
                            sqlcmd.ExecuteNonQuery()
                            sqlcmd.CommandText = "CREATE UNIQUE INDEX OptionsKey ON GlobalOptions (Profile, OptionLabel)"
                            sqlcmd.ExecuteNonQuery()

                            ' Add the possibility to select database, BoQ and minutes columns by user profile
                            If (Not IsNothing(estimate)) And (currentFileVersion >= 219) Then
                                sqlcmd.CommandText = "Alter Table UserProfileNames Add Column DbaseSettings integer DEFAULT 0 NOT NULL "
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.CommandText = "Alter Table UserProfileNames Add Column EditingOptions integer DEFAULT 0 NOT NULL "
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.CommandText = "Alter Table UserProfileNames Add Column DisplayOptions integer DEFAULT 0 NOT NULL "
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.CommandText = "Alter Table UserProfileNames Add Column VAT integer DEFAULT 0 NOT NULL "
                                sqlcmd.ExecuteNonQuery()

                            End If

                        Case 276
                            If Not IsNothing(estimate) Then
                                sqlcmd.CommandText = "Alter Table MinColsFormatting Add Column Collapsed integer DEFAULT 0 NOT NULL"
                                sqlcmd.ExecuteNonQuery()
                            End If

                        Case 277
                            ' Store the ASAP flag of each Gantt task in property MyASAP
                            If (Not IsNothing(estimate)) AndAlso (estimate.Gantt1 IsNot Nothing) Then
                                For Each nor As TaskItem In estimate.Gantt1.Tasks
                                    nor.SetProperty("MyASAP", If(nor.ASAP, "x", ""))
                                Next
                            End If

                        Case 278
                            ' New fields "Public Cost" and "Cost after rebate" in material, "Gross time" in workforce
                            ' Coefficients on groups are calculated from these fields

                            sqlcmd.CommandText = "Alter Table DataMinutesMT Add Column PublicCost float DEFAULT 0 NOT NULL"
                            sqlcmd.ExecuteNonQuery()
                            sqlcmd.CommandText = "Alter Table DataMinutesMT Add Column CostAfterRebate float DEFAULT 0 NOT NULL"
                            sqlcmd.ExecuteNonQuery()
                            sqlcmd.CommandText = "Alter Table DataMinutesWF Add Column GrossTime float DEFAULT 0 NOT NULL"
                            sqlcmd.ExecuteNonQuery()
                            ' Material rows are back-calculated from their stored totals. With
                            ' TotalMaterial 90 and CoefficientMT 0.9, CostAfterRebate becomes 100,
                            ' and PublicCost is that value divided again by the rebate factor.
                            ' Rows with a zero coefficient or a rebate of 100 are excluded, which
                            ' avoids division by zero. Rows of minutes whose LineNumber is 0 are
                            ' excluded as well.
                            sqlcmd.CommandText = "Update DataMinutesMT Set CostAfterRebate = TotalMaterial/CoefficientMT, PublicCost = TotalMaterial/(CoefficientMT * (1-Rebate/100)) Where IdInMinutes Not IN (Select RowID From Minutes Where LineNumber = 0) AND CoefficientMT <> 0 and Rebate <> 100"
                            sqlcmd.ExecuteNonQuery()
                            sqlcmd.CommandText = "Update DataMinutesWF Set GrossTime = TotalTime/CoefficientWF Where IdInMinutes Not IN (Select RowID From Minutes Where LineNumber = 0) AND CoefficientWF <> 0"
                            sqlcmd.ExecuteNonQuery()

                            If Not IsNothing(estimate) Then
                                ' The new columns get template formulas in which MATERIAL or
                                ' WORKFORCE is replaced by each row's SetOfFields, so each copy
                                ' refers to its own set. The group formulas for the coefficients
                                ' divide the total by the rebate-adjusted or gross value. They
                                ' give 0 when the divisor is 0 or equal to the total.
                                sqlcmd.CommandText = "Update MincolsDefinition Set ColumnXLFormula = Replace('@[Quantity] * [MATERIAL_CostPerUnit] * [MATERIAL_CurrencyRate]','MATERIAL',SetOfFields), SumGroupsKind = 1, Allowed = 3  Where HardColumnName = 'PublicCost'"
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.CommandText = "Update MincolsDefinition Set ColumnXLFormula = Replace('@[MATERIAL_PublicCost] * (1-[MATERIAL_Rebate]/100)','MATERIAL',SetOfFields), SumGroupsKind = 1, Allowed = 3 Where HardColumnName = 'CostAfterRebate'"
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.CommandText = "Update MincolsDefinition Set ColumnXLFormula = Replace('@[Quantity] * [WORKFORCE_TimePerUnit] * [WORKFORCE_TimePerBasicUnit]','WORKFORCE',SetOfFields), SumGroupsKind = 1, Allowed = 3 Where HardColumnName = 'GrossTime'"
                                sqlcmd.ExecuteNonQuery()

                                sqlcmd.CommandText = "Update MincolsDefinition Set FormulaOnGroups = Replace('=IF(OR([MATERIAL_CostAfterRebate]  = 0, [MATERIAL_TotalCost]=[MATERIAL_CostAfterRebate]),0,[MATERIAL_TotalCost]/[MATERIAL_CostAfterRebate])','MATERIAL',SetOfFields), SumGroupsKind = 3 Where HardColumnName = 'CoefficientMT'"
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.CommandText = "Update MincolsDefinition Set FormulaOnGroups = Replace('=IF([MATERIAL_Coefficient] = 0, 0, (1-[MATERIAL_Coefficient]))','MATERIAL',SetOfFields), SumGroupsKind = 3 Where HardColumnName = 'CoefficientMTPct'"
                                sqlcmd.ExecuteNonQuery()

                                sqlcmd.CommandText = "Update MincolsDefinition Set FormulaOnGroups = Replace('=IF(OR([WORKFORCE_GrossTime] = 0, [WORKFORCE_TotalTime] = [WORKFORCE_GrossTime]), 0, [WORKFORCE_TotalTime]/[WORKFORCE_GrossTime])','WORKFORCE',SetOfFields), SumGroupsKind = 3 Where HardColumnName = 'CoefficientWF'"
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.CommandText = "Update MincolsDefinition Set FormulaOnGroups = Replace('=IF([WORKFORCE_Coefficient] = 0, 0, (1-[WORKFORCE_Coefficient]))','WORKFORCE',SetOfFields), SumGroupsKind = 3 Where HardColumnName = 'CoefficientWFPct'"
                                sqlcmd.ExecuteNonQuery()

                                ' Pct fields of each set of fields are replaced in formulas
                                sqlcmd.CommandText = "Select distinct SetOfFields From MincolsDefinition"
                                Dim adapter As New SQLiteDataAdapter(sqlcmd)
                                Dim table As New DataTable
                                adapter.Fill(table)
                                ' Root minutes (LineNumber 0) are flagged for recalculation only
                                ' in an estimate that is not frozen and is at progress statement
                                ' 0.
                                If (estimate.VersionFrozen = False) AndAlso (estimate.ProgressStatement = 0) Then
                                    ' The data has changed and must be recalculated. Only root progress should be changed
                                    sqlcmd.CommandText = "Update Minutes Set DataIsWrong = 1, SellingDataIsWrong = 1 Where ProgressStatementItBelongs = " & estimate.ProgressStatement & " AND LineNumber = 0"
                                    sqlcmd.ExecuteNonQuery()
                                End If

                                For Each row As DataRow In table.Rows
                                    Dim setOfFields As String = row.Item(0)
                                    If setOfFields <> "" Then
                                        ' Each set name is passed through the @setOfFields
                                        ' parameter and the brackets are built in SQL. For
                                        ' MATERIAL, '[MATERIAL_CoefficientPct]' becomes
                                        ' '(1-[MATERIAL_Coefficient])' in both formula columns.
                                        ' Parameters are cleared at the end of each pass so the
                                        ' next AddWithValue starts from an empty collection, and
                                        ' blank set names are skipped.
                                        sqlcmd.Parameters.AddWithValue("@setOfFields", setOfFields)
                                        sqlcmd.CommandText = "Update MincolsDefinition Set FormulaOnGroups = Replace(FormulaOnGroups,'[' || @setOfFields || '_CoefficientPct]' ,'(1-[' || @setOfFields || '_Coefficient])')"
                                        sqlcmd.ExecuteNonQuery()
                                        sqlcmd.CommandText = "Update MincolsDefinition Set ColumnXLFormula = Replace(ColumnXLFormula,'[' || @setOfFields || '_CoefficientPct]' ,'(1-[' || @setOfFields || '_Coefficient])')"
                                        sqlcmd.ExecuteNonQuery()
                                        sqlcmd.CommandText = "Update MincolsDefinition Set FormulaOnGroups = Replace(FormulaOnGroups,'[' || @setOfFields || '_CoefficientPct]' ,'(1-[' || @setOfFields || '_Coefficient])')"
                                        sqlcmd.ExecuteNonQuery()
                                        sqlcmd.CommandText = "Update MincolsDefinition Set ColumnXLFormula = Replace(ColumnXLFormula,'[' || @setOfFields || '_CoefficientPct]' ,'(1-[' || @setOfFields || '_Coefficient])')"
                                        sqlcmd.ExecuteNonQuery()
                                        sqlcmd.Parameters.Clear()
                                    End If
                                Next

                                estimate.ColumnDefinitionAdapted()
                                estimate.IsInitializedCalc = False
                            End If

                        Case 279
                            sqlcmd.CommandText = "Alter Table MinColsDefinition Add Column ConditionalFormat nvarchar(2000) DEFAULT '' NOT NULL"
                            sqlcmd.ExecuteNonQuery()

                        Case 280
                            ' If a user is present in list of users, it cannot be deleted
                            If (Not IsNothing(estimate)) AndAlso currentFileVersion >= 190 Then
                                sqlcmd.CommandText = "Alter Table UserNames Add Column Protected Integer DEFAULT 0 NOT NULL"
                                sqlcmd.ExecuteNonQuery()
                            End If

                        Case 280.01D
                            ' kinds and currencies may have been renamed
                            ' they should be recorded in the new database sheets
                            If (Not IsNothing(estimate)) Then estimate.MustCheckKindsAndCurrencies = True

                        Case 280.02D
                            ' UserDefinedField may be used as external reference instead of Reference
                            If (Not IsNothing(estimate)) Then
                                If estimate.CalculationFlags.GetFlag(clCalculationFlags.FL.UseUserDefinedFieldInsteadOfReference) Then
                                    estimate.ReferenceField = "UserDefinedField"
                                Else
                                    estimate.ReferenceField = "Reference"
                                End If
                            End If
                        ' Step 281 does nothing, and 282 has no Case. Like every unmatched
                        ' sub-version, both only advance LocalFileVersion.
                        Case 281

                        Case 283
                            If Not IsNothing(estimate) Then
                                If Not (newFields.Contains("WBS_IsAMinute")) Then newFields.Add("WBS_IsAMinute")

                                ' All fields must be visible
                                Estimate.SQLiteExecNonQuery("Update MincolsFormatting Set Visible = 1", sqlcmd)

                                ' GetAllColumnsFromTable returns the column list as a String, and
                                ' Contains tests it for the name, so this block runs only while
                                ' UpperUserName is missing. Step 285 repeats the same test, so a
                                ' file where this attempt failed tries again there.
                                If Not estimate.GetAllColumnsFromTable("UserNames", False).Contains("UpperUserName") Then
                                    ' Fill UpperUserName is performed only if field doesn't exist
                                    ' A window indicates that at least 2 users have the same name and thus the field couldn't be added
                                    Dim TransactionManagedOutsideHere As Boolean = estimate.TransactionsAreManagedOutside
                                    estimate.TransactionsAreManagedOutside = True
                                    estimate.BeginTransaction("Common1", False)
                                    Try
                                        sqlcmd.CommandText = "DROP INDEX IF EXISTS UserNamesIdx"
                                        sqlcmd.ExecuteNonQuery()

                                        sqlcmd.CommandText = "Alter Table Usernames Add UpperUserName Nchar(80) DEFAULT '' NOT NULL "
                                        sqlcmd.ExecuteNonQuery()
                                        sqlcmd.CommandText = "Update UserNames Set UpperUserName = Upper(UserName)"
                                        sqlcmd.ExecuteNonQuery()
                                        ' The unique index fails when two user names differ only
                                        ' in letter case, such as 'abc' and 'ABC', because both
                                        ' become 'ABC'. The Catch then warns, rolls back the
                                        ' estimate's transaction, and lets the upgrade continue
                                        ' without the column. The Finally block restores the
                                        ' previous TransactionsAreManagedOutside value in every
                                        ' case.
                                        sqlcmd.CommandText = "CREATE UNIQUE INDEX UserNamesIdx ON UserNames (UpperUserName)"
                                        sqlcmd.ExecuteNonQuery()
                                        estimate.CommitTransaction(False, False)

                                    Catch upgradeError As Exception
                                        MyMsgBoxForAPI(My.Resources.DuplicatedUserNames, MsgBoxStyle.Exclamation, My.Resources.General_Warning, 0)
                                        estimate.RollbackTransaction(False)

                                    Finally
                                        estimate.TransactionsAreManagedOutside = TransactionManagedOutsideHere
                                    End Try
                                End If

                                Dim refList As String = ""

                                ' This is the same list pattern as step 258, now for defaults
                                ' marked 2. The ReplaceWhenUpdating = 0 conditions move only
                                ' columns still at 0, so rows already at 1 or 2 are left
                                ' unchanged.
                                For Each colDefiner In DefaultColumnsSettings
                                    If colDefiner.ReplaceWhenUpdating = 2 Then
                                        Select Case colDefiner.HardColumnName
                                            Case "Duration", "Value", "NumericValues"
                                            Case Else
                                                refList &= "'" & colDefiner.HardColumnName & "',"
                                        End Select
                                    End If
                                Next
                                refList = refList.TrimEnd(","c)

                                sqlcmd.CommandText = "Update MincolsDefinition Set ReplaceWhenUpdating = 2 Where HardColumnName IN (" & refList & ") AND ReplaceWhenUpdating = 0"
                                sqlcmd.ExecuteNonQuery()

                                ' Duration in Gantt
                                sqlcmd.CommandText = "Update MincolsDefinition Set ReplaceWhenUpdating = 2 Where ColumnID = 'Gantt_Duration' AND ReplaceWhenUpdating = 0"
                                sqlcmd.ExecuteNonQuery()

                                ' Merging dates for WBS
                                sqlcmd.CommandText = "Update MincolsDefinition Set ReplaceWhenUpdating = 2 Where ColumnID = 'WBS_MergingDate' AND ReplaceWhenUpdating = 0"
                                sqlcmd.ExecuteNonQuery()

                                ' All planners fields
                                sqlcmd.CommandText = "Update MincolsDefinition Set ReplaceWhenUpdating = 2 Where FromWhichTable = " & 17 & " AND ColumnID NOT LIKE '%_InputPerUnitPeriods' AND ReplaceWhenUpdating = 0"
                                sqlcmd.ExecuteNonQuery()

                                Dim allCols As String = estimate.GetAllColumnsFromTable("MincolsDefinition", False)
                                ' Each ALTER in this step is guarded by a check of the current
                                ' column list. The step therefore also runs on files that already
                                ' have these columns, without the duplicate-column error that
                                ' would abort the upgrade.
                                If Not allCols.Contains("MinMaxID") Then
                                    sqlcmd.CommandText = "Alter Table MinColsDefinition Add Column MinMaxID Nchar(80) DEFAULT '' NOT NULL"
                                    sqlcmd.ExecuteNonQuery()
                                End If

                                If Not allCols.Contains("TreeStructure") Then
                                    sqlcmd.CommandText = "Alter Table MinColsDefinition Add Column TreeStructure Integer DEFAULT 0 NOT NULL"
                                    sqlcmd.ExecuteNonQuery()
                                End If
                                Dim profileCols As String = estimate.GetAllColumnsFromTable("UserProfileNames", False)
                                If Not profileCols.Contains("Curves") Then
                                    sqlcmd.CommandText = "Alter Table UserProfileNames Add Column Curves integer DEFAULT 0 NOT NULL "
                                    sqlcmd.ExecuteNonQuery()
                                End If
                                If Not profileCols.Contains("PageSettings") Then
                                    sqlcmd.CommandText = "Alter Table UserProfileNames Add Column PageSettings integer DEFAULT 0 NOT NULL "
                                    sqlcmd.ExecuteNonQuery()
                                End If

                                ' AllowEntry is treated as bit flags for FromWhichTable 13: 4
                                ' becomes 12 and 0 becomes 8, both adding 8, while other values
                                ' stay as they are.
                                sqlcmd.CommandText = "Update MincolsDefinition Set AllowEntry = 12 Where AllowEntry = 4 AND FromWhichTable = " & 13
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.CommandText = "Update MincolsDefinition Set AllowEntry = 8 Where AllowEntry = 0 AND FromWhichTable = " & 13
                                sqlcmd.ExecuteNonQuery()

                                ' Column HAS_REFERENCE_IN_BOQ should not be writable from BoQ
                                sqlcmd.CommandText = "Update MincolsDefinition Set AllowEntry = 0 Where ColumnID = 'HAS_REFERENCE_IN_BOQ'"
                                sqlcmd.ExecuteNonQuery()

                                ' Only SYS_Prevent_From_Merging remains
                                estimate.DeleteGlobalVariable("SYS_Anomaly_Met")
                                estimate.DeleteGlobalVariable("SYS_Refresh_Needed")
                                ' DataRowCollection.Find looks the variable up by the table's
                                ' primary key. SYS_Prevent_From_Merging is written only when it is
                                ' absent, so an existing value survives the upgrade.
                                If estimate.GlobalVars.Rows.Find("SYS_Prevent_From_Merging") Is Nothing Then
                                    estimate.WriteGlobalVariable("SYS_Prevent_From_Merging", Estimate.EGlobalVarType.FormulaWithOneValueOrAll, 0, Estimate.EGlobalVarAccess.Admin, False, True, False, False)

                                End If
                            End If

                        Case 283.01D
                            If Not IsNothing(estimate) Then
                                ' After AdaptAllGanttProperties, the first task whose TaskType is
                                ' not 0 raises FixedDurationUsed, unless an import is busy. It
                                ' then sets CompatibleWithVersion7_11 to the inverse of modeCalc.
                                ' The loop stops at that task, so the event fires at most once.
                                AdaptAllGanttProperties(estimate)

                                If estimate.Gantt1 IsNot Nothing Then
                                    For Each nor As TaskItem In estimate.Gantt1.Tasks
                                        If nor.TaskType <> 0 Then
                                            If Not Estimate.ImportContentBusy Then RaiseEvent FixedDurationUsed(modeCalc)
                                            estimate.DisplayOptions.SetFlag(clDisplayOptions.FL.CompatibleWithVersion7_11, Not modeCalc, True)
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If

                        Case 284
                            If Not IsNothing(estimate) Then
                                If Not (newFields.Contains("WBS_ByTotal")) Then newFields.Add("WBS_ByTotal")

                                ' TechDocEditing starts as a copy of TechDoc in every profile row,
                                ' but only when the column is first added.
                                Dim allCols As String = estimate.GetAllColumnsFromTable("UserProfileNames", False)
                                If Not allCols.Contains("TechDocEditing") Then
                                    sqlcmd.CommandText = "Alter Table UserProfileNames Add Column TechDocEditing integer DEFAULT 0 NOT NULL "
                                    sqlcmd.ExecuteNonQuery()
                                    sqlcmd.CommandText = "Update UserProfileNames Set TechDocEditing = TechDoc"
                                    sqlcmd.ExecuteNonQuery()
                                End If
                                If Not allCols.Contains("ImportOverheadSheets") Then
                                    sqlcmd.CommandText = "Alter Table UserProfileNames Add Column ImportOverheadSheets integer DEFAULT 0 NOT NULL "
                                    sqlcmd.ExecuteNonQuery()
                                End If

                                ' For a licence version below 40, a Gantt default task type of 1
                                ' or 2 is changed to 3; other values stay.
                                If LorsaTro.Common.LicenseVersion.WhichVersion < 40 Then
                                    If Not estimate.Gantt1 Is Nothing Then
                                        Select Case estimate.Gantt1.DefaultTaskType
                                            Case 1, 2
                                                estimate.Gantt1.DefaultTaskType = 3
                                        End Select
                                    End If
                                End If

                                ' Make sure that the global string that describes the status exists
                                If estimate.GlobalVars.Rows.Find("SYS_Status_Bar_Custom_Label") Is Nothing Then
                                    estimate.WriteGlobalVariable("SYS_Status_Bar_Custom_Label", Estimate.EGlobalVarType.SimpleValue, "", Estimate.EGlobalVarAccess.AllUsers, False, True, False, False)
                                End If

                                ' CREATE TABLE IF NOT EXISTS lets step 285 issue the same
                                ' statement without error when this one has already run.
                                sqlcmd.CommandText = "CREATE TABLE IF NOT EXISTS HiddenColumns (RowID INTEGER PRIMARY KEY, User Nchar(80) DEFAULT '' NOT NULL , ColumnID integer default 0 NOT NULL, Expanded integer default 0 NOT NULL)"
                                sqlcmd.ExecuteNonQuery()

                            End If

                        Case 284.01D
                            ' Curve, Instruction, PerUnitCost, Currency are allowed for articles
                            If Not IsNothing(estimate) Then
                                sqlcmd.CommandText = "Update Mincolsdefinition Set ForArticles = 1 Where FromWhichTable = " & 16 & " AND HardColumnName IN ('Curve','Instruction','CostPerUnitPL','PlannerKindID','CurrencyPL','StartPeriod','Duration')"
                                sqlcmd.ExecuteNonQuery()
                            End If


                        Case 285
                            ' No escalation option
                            Try
                                ' The empty Catch lets the step continue when DataMinutesPL
                                ' already has the column or the ALTER fails for another reason.
                                sqlcmd.CommandText = "Alter Table DataMinutesPL Add NoEscalation tinyint DEFAULT 0 Not NULL"
                                sqlcmd.ExecuteNonQuery()
                            Catch Err As Exception
                                ' Already done
                            End Try

                            If Not IsNothing(estimate) Then
                                ' The SetOfFieldInfo columns are added only when missing, using
                                ' the same column-list check as step 283.
                                Dim allCols As String = estimate.GetAllColumnsFromTable("SetOfFieldInfo", False)
                                If Not allCols.Contains("TimeFrameFollowsPlanner") Then
                                    sqlcmd.CommandText = "Alter Table SetOfFieldInfo Add Column TimeFrameFollowsPlanner integer DEFAULT 0 NOT NULL "
                                    sqlcmd.ExecuteNonQuery()
                                End If
                                If Not allCols.Contains("DefaultCurve") Then
                                    sqlcmd.CommandText = "Alter Table SetOfFieldInfo Add Column DefaultCurve nvarchar(50) DEFAULT '' NOT NULL "
                                    sqlcmd.ExecuteNonQuery()
                                End If

                                ' This restates the _TotalCostPeriods formula of step 251, with
                                ' [Quantity] multiplied in, in the branch taken when CostOnly is
                                ' not 0.
                                sqlcmd.CommandText = "Update MincolsDefinition Set ColumnXLFormula = Replace('@IF([PLANNERW_CostOnly]=0,TotalPDTime*PDTimeRate,[Quantity] * UnitPDTime*PDTimeRate*[PLANNERW_CurrencyRate]*IF([PLANNERW_CostOnly]= 1, 1, [PLANNERW_CostPerUnit]))','PLANNERW',SetOfFields) Where SetOfFields IN (Select SetOfFields From SetOfFieldInfo Where DataType <> 0) AND ColumnID = SetOfFields || '_TotalCostPeriods'"
                                sqlcmd.ExecuteNonQuery()

                                sqlcmd.CommandText = "CREATE TABLE IF NOT EXISTS HiddenColumns (RowID INTEGER PRIMARY KEY, User Nchar(80) DEFAULT '' NOT NULL , ColumnID integer default 0 NOT NULL, Expanded integer default 0 NOT NULL)"
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.CommandText = "CREATE TABLE IF NOT EXISTS VersionWBSInfo (RowID INTEGER PRIMARY KEY, ProgressStatement Integer DEFAULT 0 NOT NULL, Guid nvarchar(40) DEFAULT '' NOT NULL , ColumnDefiner nvarchar(40) DEFAULT '' NOT NULL , WBSValue DEFAULT '' Not NULL)"
                                sqlcmd.ExecuteNonQuery()
                                ' The unique index allows one VersionWBSInfo row per progress
                                ' statement, Guid and column definer, and IF NOT EXISTS makes the
                                ' statement repeatable.
                                sqlcmd.CommandText = "CREATE UNIQUE INDEX IF NOT EXISTS VersionsWBS1 ON VersionWBSInfo (ProgressStatement, Guid, ColumnDefiner)"
                                sqlcmd.ExecuteNonQuery()

                                If Not estimate.GetAllColumnsFromTable("UserNames", False).Contains("UpperUserName") Then
                                    Dim TransactionManagedOutsideHere As Boolean = estimate.TransactionsAreManagedOutside
                                    estimate.TransactionsAreManagedOutside = True
                                    estimate.BeginTransaction("Common2", False)
                                    Try
                                        sqlcmd.CommandText = "DROP INDEX IF EXISTS UserNamesIdx"
                                        sqlcmd.ExecuteNonQuery()

                                        sqlcmd.CommandText = "Alter Table Usernames Add UpperUserName Nchar(80) DEFAULT '' NOT NULL "
                                        sqlcmd.ExecuteNonQuery()
                                        sqlcmd.CommandText = "Update UserNames Set UpperUserName = Upper(UserName)"
                                        sqlcmd.ExecuteNonQuery()
                                        sqlcmd.CommandText = "CREATE UNIQUE INDEX UserNamesIdx ON UserNames (UpperUserName)"
                                        sqlcmd.ExecuteNonQuery()
                                        estimate.CommitTransaction(False, False)

                                    Catch upgradeError As Exception
                                        MyMsgBoxForAPI(My.Resources.DuplicatedUserNames, MsgBoxStyle.Exclamation, My.Resources.General_Warning, 0)
                                        estimate.RollbackTransaction(False)

                                    Finally
                                        estimate.TransactionsAreManagedOutside = TransactionManagedOutsideHere
                                    End Try
                                End If

                                ' Add field to sheet profile for No escalation
                                If Not (newOptions.Contains("NoEscalation")) Then newOptions.Add("NoEscalation")
                            End If
                        Case 285.01D
                            If Not IsNothing(estimate) Then
                                sqlcmd.CommandText = "Update MincolsDefinition Set DontTakeWhileSortingNoms = 1 Where FromWhichTable = " & 13
                                sqlcmd.ExecuteNonQuery()

                            End If

                        Case 285.02D
                            ' Calculated data must be adapted to follow Timeframe VS Planner option
                            If Not IsNothing(estimate) Then estimate.MustReFreshCashDataSheets = True
                        Case 285.03D
                            If Not IsNothing(estimate) Then estimate.AdaptGanttConsistencyWithDelete(False, "", 0, 0)

                        Case 285.04D
                            ' AndAlso short-circuits, so the Quantity entry is read only after
                            ' ContainsKey confirms it exists. 'General' list boxes are cleared
                            ' only when that entry's ListBoxData is non-empty.
                            If Not IsNothing(estimate) AndAlso
                                estimate.VarColsMinutes.ContainsKey("Quantity") AndAlso
                                estimate.VarColsMinutes("Quantity").ListBoxData <> "" Then
                                sqlcmd.CommandText = "Update MincolsDefinition Set ListBoxData = '', ListBox = 0 Where ListBox = 1 and ListBoxData = 'General'"
                                sqlcmd.ExecuteNonQuery()
                            End If

                        Case 285.05D
                            If Not IsNothing(estimate) Then
                                ' This repeats step 258's list building for defaults marked 2.
                                ' Unlike step 283, it overwrites any value other than 2, so rows
                                ' left at 0 or 1 by earlier steps also become 2.
                                Dim excludedFromUpdate As String = ""
                                For Each colDefiner In DefaultColumnsSettings
                                    If colDefiner.ReplaceWhenUpdating = 2 Then
                                        Select Case colDefiner.HardColumnName
                                            Case "Duration", "Value", "NumericValues"
                                            Case Else
                                                excludedFromUpdate &= "'" & colDefiner.HardColumnName & "',"
                                        End Select
                                    End If
                                Next
                                excludedFromUpdate = excludedFromUpdate.TrimEnd(","c)

                                sqlcmd.CommandText = "Update MincolsDefinition Set ReplaceWhenUpdating = 2 Where HardColumnName IN (" & excludedFromUpdate & ") AND ReplaceWhenUpdating <> 2"
                                sqlcmd.ExecuteNonQuery()

                                ' Duration in Gantt
                                sqlcmd.CommandText = "Update MincolsDefinition Set ReplaceWhenUpdating = 2 Where ColumnID = 'Gantt_Duration' AND ReplaceWhenUpdating <> 2"
                                sqlcmd.ExecuteNonQuery()

                                ' Merging dates for WBS
                                sqlcmd.CommandText = "Update MincolsDefinition Set ReplaceWhenUpdating = 2 Where ColumnID = 'WBS_MergingDate' AND ReplaceWhenUpdating <> 2"
                                sqlcmd.ExecuteNonQuery()

                                ' All planners fields
                                sqlcmd.CommandText = "Update MincolsDefinition Set ReplaceWhenUpdating = 2 Where FromWhichTable = " & 17 & " AND ColumnID NOT LIKE '%_InputPerUnitPeriods' AND ReplaceWhenUpdating <> 2"
                                sqlcmd.ExecuteNonQuery()

                            End If


                        Case 286
                            If Not IsNothing(estimate) Then
                                If estimate.GanttFeature <> GanttStatus.Without Then
                                    ' The two Gantt columns are added, and SaveGantt runs, only
                                    ' when the Gantt table lacks IsGroup.
                                    If Not estimate.GetAllColumnsFromTable("Gantt", False).Contains("IsGroup") Then
                                        sqlcmd.CommandText = "Alter Table Gantt Add Column IsGroup Integer Default 0 Not NULL "
                                        sqlcmd.ExecuteNonQuery()
                                        sqlcmd.CommandText = "Alter Table Gantt Add Column OutlineLevel Integer Default 1 Not NULL "
                                        ' Existing Gantt rows take OutlineLevel 1 from the column
                                        ' default.
                                        sqlcmd.ExecuteNonQuery()
                                        ' Gantt must be saved to initiate the grouping
                                        estimate.SaveGantt(True)
                                    End If
                                End If

                                ' HAS_REFERENCE_IN_BOQ is taken from hosting row
                                sqlcmd.CommandText = "Update MincolsDefinition Set TakeHostingRow = 1 Where ColumnID = 'HAS_REFERENCE_IN_BOQ'"
                                sqlcmd.ExecuteNonQuery()
                            End If

                        Case 286.01D
                            ' OutlineLevel=0 doesn't exist
                            ' Replace all 0 by 1
                            If (Not IsNothing(estimate)) AndAlso (estimate.GanttFeature <> GanttStatus.Without) Then
                                sqlcmd.CommandText = "Update Gantt SET OutlineLevel = 1 Where OutLineLevel = 0"
                                sqlcmd.ExecuteNonQuery()
                            End If

                        Case 286.02D
                            If Not IsNothing(estimate) Then
                                Dim refDoc = estimate.GetOverheadWorkbook
                                For Each refSheet As SpreadsheetGear.IWorksheet In refDoc.Worksheets
                                    ' Walk sheet by sheet
                                    Dim sType As String = refSheet.Cells("IV2").Text
                                    If (sType = "TIMEFRAMEW") Then
                                        refSheet.Unprotect("")
                                        Dim LastPosForNominative As Integer = estimate.GetNbOfRows(refSheet)
                                        Dim LastPlanningRow As Integer = Estimate.GetLastRow(refSheet)
                                        ' Column L (index 11) is unhidden when the sheet's set of
                                        ' fields is unknown or of type CostAndTime; other types
                                        ' keep L's current visibility.
                                        Dim TitleInTimeFrame As Estimate.SetOfFieldInfo = estimate.GetSetOfFieldInfo(refSheet.Cells("IV4").Text)
                                        If (TitleInTimeFrame Is Nothing) OrElse (TitleInTimeFrame.DataType = EDataType.CostAndTime) Then
                                            refSheet.Cells(0, 11).EntireColumn.Hidden = False
                                        End If
                                        refSheet.Cells("L5").Borders.Color = SpreadsheetGear.Colors.Black
                                        refSheet.Cells("L5").Borders.LineStyle = 6

                                        ' Column M (index 12) is copied into L over the planning
                                        ' rows. Rows 11 to 11 + N of L are then cleared, and the
                                        ' nine rows below the last planning row are copied from M
                                        ' to L. With N = 10, the cleared range is zero-based rows
                                        ' 11 to 21, which are A1 rows 12 to 22.
                                        refSheet.Cells(11, 12, LastPlanningRow, 12).Copy(refSheet.Cells(11, 11, LastPlanningRow, 11), 6)
                                        refSheet.Cells(11, 11, 11 + LastPosForNominative, 11).ClearContents()
                                        refSheet.Cells(LastPlanningRow + 1, 12, LastPlanningRow + 9, 12).Copy(refSheet.Cells(LastPlanningRow + 1, 11, LastPlanningRow + 9, 11))
                                        refSheet.Protect("")
                                    ElseIf refSheet.Name = "QDV_Names" Then
                                        refSheet.Unprotect("")
                                        refSheet.Cells("H1").Value = ""
                                        refSheet.Protect("")
                                    End If
                                Next

                                sqlcmd.CommandText = "Select Count(*) From DataMinutesPL Where NoEscalation <> 0"
                                ' Count(*) returns an Int64 object that CInt converts. Any row
                                ' with NoEscalation set causes the warning to be shown once and
                                ' the detail rows to be flagged for recalculation.
                                If CInt(sqlcmd.ExecuteScalar) > 0 Then
                                    MyMsgBoxForAPI(String.Format(My.Resources.NoEscalationWarning, ControlChars.NewLine), MsgBoxStyle.Exclamation, My.Resources.General_Warning, 0)
                                    ' The detailed rows must be recalculated to align the formulas
                                    estimate.MustRecalcDetailRows = True
                                End If
                            End If
                        Case 286.03D
                            If Not IsNothing(estimate) Then
                                estimate.AdaptFormulaInTimeFrameForQuantityPerUnitColumn()
                            End If

                        Case 286.04D
                            sqlcmd.CommandText = "Alter Table MinColsDefinition Add Column HideInDatabaseOfEstimate integer DEFAULT 0 NOT NULL"
                            sqlcmd.ExecuteNonQuery()
                            sqlcmd.CommandText = "Alter Table MinColsDefinition Add Column HideInOverheadMinute integer DEFAULT 0 NOT NULL"
                            sqlcmd.ExecuteNonQuery()

                            If Not IsNothing(estimate) Then
                                estimate.ColumnDefinitionAdapted()
                            End If


                        Case 286.05D
                            sqlcmd.CommandText = "Alter Table MinColsDefinition Add Column HideInCore integer DEFAULT 0 NOT NULL"
                            sqlcmd.ExecuteNonQuery()

                            If Not IsNothing(estimate) Then
                                estimate.ColumnDefinitionAdapted()
                            End If


                        Case 287
                            If Not IsNothing(estimate) Then
                                If Not (newOptions.Contains("FixedRateOrFactor")) Then newOptions.Add("FixedRateOrFactor")

                            End If

                        Case 288
                            ' Add field to users to store the version of the merging module
                            If Not IsNothing(estimate) Then
                                sqlcmd.CommandText = "Alter Table UserNames Add Column MergingVersion Nchar(5) DEFAULT '' NOT NULL"
                                sqlcmd.ExecuteNonQuery()
                            End If

                        ' Sub-versions 288.01 to 288.04 have empty cases. Like 289.01 and 289.05,
                        ' they only advance LocalFileVersion.
                        Case 288.01D
                        Case 288.02D
                        Case 288.03D
                        Case 288.04D

                        Case 288.05D
                            Try
                                ' The bare Catch keeps a failure to create LocalVars, for instance
                                ' when it already exists, from aborting the upgrade.
                                CreateEstimateTable("LocalVars", sqlcmd, False)
                            Catch
                                ' already processed
                            End Try

                        Case 288.06D
                            If Not IsNothing(estimate) Then
                                ' UPPER makes the deletion match WBV_QEVAL in any letter case.
                                sqlcmd.CommandText = "DELETE FROM LocalVars Where UPPER(VarName) = 'WBV_QEVAL'"
                                sqlcmd.ExecuteNonQuery()
                            End If

                        Case 289
                            ' Steps 289, 289.03 and 289.04 are handed to helpers along with the
                            ' shared command, and the estimate is passed even when it is Nothing.
                            UpgradeEstimateByStepTo289_00(estimate, sqlcmd)

                        Case 289.02D
                            If Not IsNothing(estimate) Then
                                Try
                                    CreateEstimateTable("LocalVarsFromWorkbooks", sqlcmd, False)
                                Catch
                                    ' already processed
                                End Try
                            End If

                        Case 289.03D
                            UpgradeEstimateByStepTo289_03(estimate, sqlcmd)
                        Case 289.04D
                            UpgradeEstimateByStepTo289_04(estimate, sqlcmd)
                        Case 289.05D
                    End Select

                    ' With an estimate, LocalFileVersion follows every sub-version visited,
                    ' matched or not, so it reaches 289.05 when the loop completes. If a step
                    ' throws, it keeps the last completed sub-version, and the Rollback does not
                    ' reset it.
                    If Not IsNothing(estimate) Then estimate.LocalFileVersion = currentSubVersion

                Next

                ' This branch runs only if modeCalc was changed through FixedDurationUsed in step
                ' 283.01. The estimate is then initialised again and CompatibleWithVersion7_11 is
                ' set to False.
                If modeCalc AndAlso (Not IsNothing(estimate)) Then
                    estimate.Initialize(False)
                    estimate.DisplayOptions.SetFlag(clDisplayOptions.FL.CompatibleWithVersion7_11, Not modeCalc, True)

                End If

                If Not IsNothing(estimate) Then
                    ' This runs once after all steps rather than inside step 216, so the formulas
                    ' are rebuilt against the final column definitions.
                    If is792 Then
                        ' Check that cost on groups are of the same type than those of the estimate
                        ' If not, adapt formulas
                        estimate.BuildFormulasAcrossSheets()
                        estimate.ColumnDefinitionAdapted()
                    End If
                End If

                ' Queued names are inserted only here, after every step, and only with an
                ' estimate. Minute fields go through UpgradeInsertNewField and option fields
                ' through UpgradeInsertNewFieldHC, and AdaptPositionOfFields runs once afterwards.
                If (Not IsNothing(estimate)) And (newOptions.Count > 0 Or newFields.Count > 0) Then
                    For Each aField In newFields
                        UpgradeInsertNewField(estimate, aField)
                    Next
                    For Each aField In newOptions
                        UpgradeInsertNewFieldHC(estimate, aField)
                    Next
                    estimate.AdaptPositionOfFields()

                End If

                If Not IsNothing(estimate) Then
                    ' FieldCleanRow0 runs for every upgrade made with an estimate, even when no
                    ' field was queued.
                    estimate.FieldCleanRow0()
                End If


                ' Decimal.ToString follows the current culture, so with a comma decimal separator
                ' it gives '289,05', and replacing the comma yields the SQL literal 289.05. The
                ' Profile = '' filter updates the file-wide row; step 275 added the Profile column
                ' to any file that started below it.
                sqlcmd.CommandText = "Update GlobalOptions Set OptionNumber = " & (289.05D).ToString.Replace(",", ".") & " WHERE Profile = '' AND OptionLabel = '#FileVersion#'"
                sqlcmd.ExecuteNonQuery()
            End If

        Catch ex As Exception
            ' Any failure that escapes a step, such as a duplicate column or a failed unique index
            ' build, ends here. The whole database upgrade is rolled back and rethrown as
            ' QDAPIException carrying the original exception. Errors swallowed by a step's own Try
            ' block never reach this point.
            dbTransaction.Rollback()
            Throw New QDAPIException(30177, ex)

        Finally
            sqlcmd.Dispose()

        End Try

        ' Commit is reached only when no exception escaped the Try and the early Return False was
        ' not taken. For a file already at 289.05, it commits a transaction in which nothing
        ' changed.
        dbTransaction.Commit()

        Return True

    End Function
End Class
End Namespace
