' Builds new article and rebates databases, packs and unpacks estimate files, and moves estimate
' or glossary files between file versions. CreateArticleDatabase follows one of two paths. For a
' file database it checks write access and the extension, then creates the SQLite tables, triggers
' and indexes. For a server database it creates the database and runs a script, and both paths
' then write the version rows into SettingsTable. The downgrade code walks the version down one
' hundredth at a time inside one transaction on the estimate connection, then writes the target
' version into GlobalOptions.
Option Infer On
Option Strict On
Option Explicit On

Imports Qdv.Common
Imports Qdv.LibCultures
Imports LorsaTro.Data
Imports LorsaTro.Common
Imports System.IO
Imports System.Text
Imports System.Reflection
Imports System.Data.SQLite
Imports System.Collections.Generic
Imports System.Text.RegularExpressions

Imports System.Security.Cryptography
Imports Newtonsoft.Json.Linq
Imports Qdv.UserApi
Imports System.Drawing.Printing
Imports SpreadsheetGear.Shapes

Namespace QDAPI
Partial Public Class Common

#Region "Databases creation/update"

    ''' <summary>
    ''' The connection manager is built from the path alone, so the same call serves SQLite files
    ''' and server providers; IsFileDatabase picks the path.
    ''' </summary>
    Public Shared Sub CreateArticleDatabase(ByVal databasefullpath As String,
                                            ByVal OverWrite As Boolean,
                                            ByVal notifyProgress As INotifyProgress,
                                            ByVal collationName As String)
        Using conMgr = GetConnectionManager(databasefullpath, "")
            Dim dbName = conMgr.DatabaseName ' bug fix DI-20150505-8 - used to restore DatabaseName after use
            conMgr.DatabaseName = "" ' Isolates the creation of the "prestructure" of the Manager, if there is a DatabaseName (used with MSSQL), it creates the constructing connection with this DatabaseName, which doesn't exist yet
            ' The empty path check runs only after the manager has been built from that same path,
            ' so an empty path first goes through GetConnectionManager.
            If databasefullpath = "" Then
                Throw New QDAPIException(ExceptionCode.databasefullpathEmpty, "")
            End If

            If conMgr.IsFileDatabase Then
                Try
                    ' Probes write access by creating, writing and deleting a throwaway file in
                    ' the folder built by GetPath. A leftover probe is removed first so the
                    ' StreamWriter starts from a clean file. Any failure in these steps becomes
                    ' NoWritePrivilege.
                    If File.Exists(GetPath(databasefullpath) & "trywrite.tmp") Then
                        My.Computer.FileSystem.DeleteFile(GetPath(databasefullpath) & "trywrite.tmp")
                    End If
                    Dim writeTest = New StreamWriter(GetPath(databasefullpath) & "trywrite.tmp", False)
                    writeTest.WriteLine("test")
                    writeTest.Close()
                    My.Computer.FileSystem.DeleteFile(GetPath(databasefullpath) & "trywrite.tmp")
                Catch ex As Exception
                    Throw New QDAPIException(ExceptionCode.NoWritePrivilege, ex)
                End Try

                ' Both sides go through CaseTrim, so the case of the extension does not matter.
                ' For example "Prices.ABC" yields ".ABC", which must equal "." plus the configured
                ' article extension after the same treatment.
                If CaseTrim(System.IO.Path.GetExtension(databasefullpath)) <> "." & CaseTrim(CommonFunctions.ArticleExtension) Then
                    Throw New QDAPIException(ExceptionCode.NoArticleExtension, "")
                End If

                Try
                    ' With OverWrite False an existing file stops creation. With True the old file
                    ' is deleted so the connection opens on a fresh database.
                    If Not OverWrite Then
                        If System.IO.File.Exists(databasefullpath) Then
                            Throw New QDAPIException(ExceptionCode.CannotOverWriteExistingDBDueToOverWriteValIsFalse, "")
                        End If
                    Else
                        If System.IO.File.Exists(databasefullpath) Then
                            Try
                                My.Computer.FileSystem.DeleteFile(databasefullpath)
                            Catch ex As Exception
                                Throw New QDAPIException(ExceptionCode.RemovingExistingFileError, ex)
                            End Try
                        End If
                    End If
                Catch ex As Exception
                    Throw New QDAPIException(ExceptionCode.databasefullpathEmpty, ex)
                End Try

                conMgr.OpenConnection()

                ' Creates the SQLite database to be used as articles database with shared properties and structure
                CreateArticleTable("Articles", conMgr)
                ' The trigger script runs right after the Articles table is created and before the
                ' other tables.
                conMgr.ExecuteSQLFile(GetEmbeddedFile("CreateSQLiteArticlesTriggers.sql"))
                CreateArticleTable("ColumnsDataMT", conMgr)
                CreateArticleTable("ColumnsDataWF", conMgr)
                CreateArticleTable("xTendedFieldData", conMgr)

                CreateArticleTable("FieldNames", conMgr)
                CreateArticleTable("TreeTable", conMgr)
                CreateArticleTable("SettingsTable", conMgr)
                CreateArticleTable("Suppliers", conMgr)
                CreateArticleTable("Environ", conMgr)

                ' Create indexes
                CreateAllArticleIndexes(conMgr, Nothing, notifyProgress)
            Else
                conMgr.OpenConnection()
                ' Azure skips the existence check. Every other server provider refuses to reuse a
                ' database that already exists under the saved name.
                If conMgr.Provider <> EProvider.Azure AndAlso conMgr.DatabaseExists(dbName) Then
                    Throw New QDAPIException(ExceptionCode.CannotOverWriteExistingDBDueToOverWriteValIsFalse, "")
                End If
                ' Only MSSQL creates the database and its schema here. Other server providers go
                ' straight to index creation on the tables the connection already reaches.
                If conMgr.Provider = EProvider.MSSQL Then
                    conMgr.CreateDatabase(dbName, collationName)
                    ' The saved name is put back before the script runs, so the tables are created
                    ' inside the new database and not in the one used for the creating connection.
                    conMgr.DatabaseName = dbName
                    ' Creates the MSSQL database to be used as articles database with shared properties and structure
                    conMgr.ExecuteSQLFile(GetEmbeddedFile("CreateMSSQLArticleDatabase.sql"))
                End If
                ' Server databases index Articles with "Manufacturer" as the breakdown column.
                ' Their rebates tables share this database, which is why their indexes and version
                ' row are created here.
                CreateAllArticleIndexes(conMgr, "Manufacturer", notifyProgress)
                CreateRebatesIndexes("Rebates_Header", conMgr, notifyProgress)
                CreateRebatesIndexes("Rebates", conMgr, notifyProgress)
                CreateRebatesIndexes("Rebates_SettingsTable", conMgr, notifyProgress)
                ' The rebates version row is 2, separate from the article file version written
                ' below.
                conMgr.ExecuteNonQuery("insert into Rebates_SettingsTable (VariableName, VariableValue) values ('#FILEVERSION#', 2)")
            End If

            ' Both branches end here, so every new article database gets these four SettingsTable
            ' rows. The value slot is unquoted, so it must be numeric, and VariableText receives
            ' the provider's own empty-string literal.
            Dim insertQuery = "INSERT INTO SettingsTable (VariableName, VariableValue, VariableText) VALUES ('{0}', {1}, {2})"
            conMgr.ExecuteNonQuery(String.Format(insertQuery, "#FILEVERSION#", (23).ToString(), conMgr.SQLEmptyString))
            conMgr.ExecuteNonQuery(String.Format(insertQuery, "#REBATESVERSION#", 0, conMgr.SQLEmptyString))
            conMgr.ExecuteNonQuery(String.Format(insertQuery, "#REBATESDATE#", 0, conMgr.SQLEmptyString))
            conMgr.ExecuteNonQuery(String.Format(insertQuery, "#MANUFACTURERCODE#", 0, conMgr.SQLEmptyString))
        End Using
    End Sub

    ''' <summary>
    ''' Indexes the same nine tables that the file branch creates. Only Articles receives the
    ''' breakdown column; the rest pass Nothing.
    ''' </summary>
    Public Shared Sub CreateAllArticleIndexes(ByVal conMgr As ConnectionManager, ByVal ArticlesBreakdownColumn As String, ByVal notifyProgress As INotifyProgress)
        CreateArticleIndexes("Articles", conMgr, notifyProgress, ArticlesBreakdownColumn)
        CreateArticleIndexes("ColumnsDataMT", conMgr, notifyProgress, Nothing)
        CreateArticleIndexes("ColumnsDataWF", conMgr, notifyProgress, Nothing)
        CreateArticleIndexes("xTendedFieldData", conMgr, notifyProgress, Nothing)
        CreateArticleIndexes("FieldNames", conMgr, notifyProgress, Nothing)
        CreateArticleIndexes("TreeTable", conMgr, notifyProgress, Nothing)
        CreateArticleIndexes("SettingsTable", conMgr, notifyProgress, Nothing)
        CreateArticleIndexes("Suppliers", conMgr, notifyProgress, Nothing)
        CreateArticleIndexes("Environ", conMgr, notifyProgress, Nothing)
    End Sub

    ''' <summary>
    ''' Creates the rebates file.
    ''' </summary>
    ''' <param name="dirName">Directory name, not the file name.</param>
    Public Shared Sub CreateRebatesFile(ByVal dirName As String, ByVal notifyProgress As INotifyProgress)
        ' A missing directory is reported with the databasefullpathEmpty code. A trailing
        ' backslash is then added when missing, so "C:\Data" becomes "C:\Data\Rebates.qdbr".
        If Not IO.Directory.Exists(dirName) Then Throw New QDAPIException(ExceptionCode.databasefullpathEmpty, "")
        If CStr(Microsoft.VisualBasic.Right(dirName, 1)) <> "\" Then dirName = dirName & "\"
        Dim rebatesFileName = dirName & "Rebates.qdbr"
        Try
            ' The rebates file is always SQLite, whatever provider the articles use. All tables
            ' are created before any index, and any failure is rethrown as
            ' Provider_MSSQL_FileCreationError.
            Using conMgr As New ConnectionManager(EProvider.SQLite, rebatesFileName)
                conMgr.OpenConnection()
                CreateRebatesTable("Rebates", conMgr)
                CreateRebatesTable("Rebates_Header", conMgr)
                CreateRebatesTable("Rebates_SettingsTable", conMgr)
                CreateRebatesIndexes("Rebates_Header", conMgr, notifyProgress)
                CreateRebatesIndexes("Rebates", conMgr, notifyProgress)
                CreateRebatesIndexes("Rebates_SettingsTable", conMgr, notifyProgress)
                conMgr.ExecuteNonQuery("insert into Rebates_SettingsTable (VariableName, VariableValue) values ('#FILEVERSION#', 2)")
            End Using
        Catch ex As Exception
            Throw New QDAPIException(ExceptionCode.Provider_MSSQL_FileCreationError, ex)
        End Try
    End Sub

#End Region

#Region "Compress and expand QDV file"
    ''' <summary>
    ''' Packs an expanded ".qdx" estimate into a sibling ".qdv" file, for example "Job.qdx" into
    ''' "Job.qdv". The suffix test uses ToUpper, so it ignores case, and Substring drops the four
    ''' characters of the extension. A stale target is deleted first.
    ''' </summary>
    Public Function CompressEstimate(ByVal filename As String, ByVal Password As String) As Boolean
        If filename.ToUpper.EndsWith(".QDX") Then
            Dim tempfilename As String = filename.Substring(0, filename.Length - 4)
            tempfilename &= ".qdv"
            If File.Exists(tempfilename) Then File.Delete(tempfilename)
            ' A result of -1 from CompressFiles means failure. The source file is deleted only
            ' when the result is not -1 and the packed file exists. Otherwise, and for any name
            ' not ending in .qdx, the function returns False.
            If (CompressFiles(filename, tempfilename, "", Password, False, True) <> -1) Then
                If File.Exists(tempfilename) Then
                    File.Delete(filename)
                    Return True
                End If
            Else
                Return False
            End If
        End If
        Return False
    End Function

    ''' <param name="PassWordOut">Supplied password to open the file and returned password used to create the file.</param>
    Public Function ExpandEstimate(ByVal filename As String, ByRef expandedFileName As String, Optional ByRef PassWordOut As String = "") As Integer
        expandedFileName = ""
        If filename.ToUpper.EndsWith(".QDV") Then
            Dim tempfilename As String = filename.Substring(0, filename.Length - 4)
            tempfilename &= ".qdx"
            If File.Exists(tempfilename) Then File.Delete(tempfilename)
            ' PassWordOut is passed ByRef, so the password reported by ExpandFile reaches the
            ' caller. The source .qdv is deleted only after the expanded file is confirmed to
            ' exist.
            Dim ret As Int32 = ExpandFile(filename, tempfilename, "*.*", "", False, "", PassWordOut, True, Nothing)
            If ret = 0 Then
                If File.Exists(tempfilename) Then
                    File.Delete(filename)
                    expandedFileName = tempfilename
                    Return ret
                End If
            Else
                Return ret
            End If
        End If
        Return 1
    End Function

#End Region

#Region "Estimate upgrade"

    ''' <summary>
    ''' <para>Updates the minutes definition file when it contains too old columns definition:
    ''' <para>- first searches the FileVersion in the GlobalOption Table,</para>
    ''' <para>- calls the cumulative transformation missing steps depending on this original file version.</para>
    ''' </summary>
    ''' <param name="filename">File Name of the minutes definition file to update.</param>
    Public Shared Function UpgradeEstimateOrGlossary(filename As String) As Boolean
        ' Only names ending in S3DB or GLO, in any case, are processed; the test has no dot, so
        ' only the suffix letters count. Any other file returns False without being opened.
        If filename.ToUpper.EndsWith("S3DB") Or filename.ToUpper.EndsWith("GLO") Then
            Dim connection = New SQLiteConnection()
            Dim vacuumCmd As SQLiteCommand = Nothing
            Try
                ' Opens the file straight through System.Data.SQLite with journaling-free settings
                ' (Synchronous=Off, in-memory temp store) and Julian-day dates.
                connection.ConnectionString = String.Format("Data Source=""{0}"";PRAGMA encoding=""UTF-8"";New=True;Compress=True;Synchronous=Off;DateTimeFormat=JulianDay;PrepareRetries=20;temp_store=MEMORY", filename)
                connection.Open()
                ' VACUUM compacts the file and ANALYZE refreshes the query planner statistics,
                ' both before the version upgrade runs.
                vacuumCmd = New SQLiteCommand("VACUUM", connection)
                vacuumCmd.ExecuteNonQuery()
                vacuumCmd.CommandText = "ANALYZE"
                vacuumCmd.ExecuteNonQuery()
                vacuumCmd.Dispose()
                Dim ret = UpgradeToLatestVersion(connection, Nothing)
                connection.Close()
                ' Setting the connection to Nothing after Close keeps the Finally block from
                ' disposing it a second time. The Finally block still disposes it if an exception
                ' occurs before this point.
                connection = Nothing
                Return ret
            Finally
                If vacuumCmd IsNot Nothing Then vacuumCmd.Dispose()
                If connection IsNot Nothing Then connection.Dispose()
            End Try
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' We need to add field and find the next point (QtyPL_Money_3 for example)
    ''' </summary>
    Private Shared Sub UpgradeInsertNewField(ByVal estimate As Estimate, ByVal field As String)
        ' Looks up the default definition whose ColumnId matches the field. It writes that
        ' definition once to the General view, then to Minutes and Nomenclatures for every user
        ' from GetAllUsersWithFieldsInfo. Gantt and WBS are written only when those features are
        ' on.
        If estimate IsNot Nothing Then
            Dim lstGroupTrades = estimate.GetAllUsersWithFieldsInfo
            For Each col As ColumnDefiner In DefaultColumnsSettings
                If col.ColumnId = field Then
                    col.PositionOfField = 0                     ' We don't care about it
                    col.SystemPositionOfField = 0               ' We don't care about it
                    col.Estimate = estimate                     ' We don't care about it
                    col.MyAPI = estimate.MyAPI
                    ' The lookup returns Nothing when no "Field_" resource exists for the column.
                    ' In that case ShownFieldName keeps its default value.
                    Dim rescultExplainColumnEvenIfNoExplanation As String = My.Resources.ResourceManager.GetString("Field_" & col.ColumnId, Nothing)    ' Gets the localized name for the column as it may change for irrelevant columns or new column names
                    If rescultExplainColumnEvenIfNoExplanation IsNot Nothing Then col.ShownFieldName = rescultExplainColumnEvenIfNoExplanation
                    estimate.SetColumnDefinition(Estimate.View.General, col, True, False, "", True)
                    For Each strGroupTrades In lstGroupTrades
                        estimate.SetColumnDefinition(Estimate.View.Minutes, col, True, False, strGroupTrades, True)
                        estimate.SetColumnDefinition(Estimate.View.Nomenclatures, col, True, False, strGroupTrades, True)
                        If estimate.GanttInMinutes Then estimate.SetColumnDefinition(Estimate.View.Gantt, col, True, False, strGroupTrades, True)
                        If estimate.WBSFeature Then estimate.SetColumnDefinition(Estimate.View.WBS, col, True, False, strGroupTrades, True)
                    Next
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Full process to insert new hard column MATERIAL based. We simply remaps ColumnID and ParentName
    ''' </summary>
    Private Shared Sub UpgradeInsertNewFieldHC(ByVal estimate As Estimate, ByVal hardColumn As String)
        ' For each default column on the given hard column, except virtual MT/WF ones, the Select
        ' below picks a template by set of fields: MaterialKindID for MATERIAL, TimeKindID for
        ' WORKFORCE and TotalTimePL for PLANNERW. It then copies the template's set, set name and
        ' parent onto the column.
        If estimate IsNot Nothing Then
            Dim lstGroupTrades = estimate.GetAllUsersWithFieldsInfo
            Dim fieldsMaterial = estimate.GetColumnDefinitionMap(Estimate.View.General, False, "")
            For Each col As ColumnDefiner In DefaultColumnsSettings
                col.MyAPI = estimate.MyAPI
                If col.HardColumnName = hardColumn And col.FromWhichTable <> FromWhichTableEnum.VirtualMT _
                                                   And col.FromWhichTable <> FromWhichTableEnum.VirtualWF Then
                    Dim setOfFields As String = col.SetOfFields
                    Select Case setOfFields
                        Case "MATERIAL"
                            For Each colMaterial As ColumnDefiner In fieldsMaterial.Values
                                If colMaterial.HardColumnName = "MaterialKindID" Then
                                    ' eg: PlateForm => Identical to MaterialForm, ProfilingForm,etc...
                                    ' copy all group trades fields from group MATERIAL => Identical to MaterialForm...
                                    With col
                                        .PositionOfField = 0                     ' We don't care about it
                                        .SystemPositionOfField = 0               ' We don't care about it
                                        ' The localized name is looked up before ColumnId is
                                        ' rewritten, so the resource key uses the original
                                        ' MATERIAL_ prefix.
                                        Dim rescultExplainColumnEvenIfNoExplanation As String = My.Resources.ResourceManager.GetString("Field_" & .ColumnId, Nothing)    ' Gets the localized name for the column as it may change for irrelevant columns or new column names
                                        If rescultExplainColumnEvenIfNoExplanation IsNot Nothing Then .ShownFieldName = rescultExplainColumnEvenIfNoExplanation
                                        .SetOfFields = colMaterial.SetOfFields
                                        .SetOfFieldName = colMaterial.SetOfFieldName
                                        .ParentName = colMaterial.ParentName
                                        ' Swaps the generic prefix for the template's set. For
                                        ' example, with a template set of "S2", the ColumnId
                                        ' "MATERIAL_Form" becomes "S2_Form".
                                        .ColumnId = .ColumnId.Replace("MATERIAL_", colMaterial.SetOfFields & "_")
                                        estimate.SetColumnDefinition(Estimate.View.General, col, True, False, "", True)
                                        For Each strGroupTrades In lstGroupTrades
                                            estimate.SetColumnDefinition(Estimate.View.Minutes, col, True, False, strGroupTrades, True)
                                            estimate.SetColumnDefinition(Estimate.View.Nomenclatures, col, True, False, strGroupTrades, True)
                                            If estimate.GanttInMinutes Then estimate.SetColumnDefinition(Estimate.View.Gantt, col, True, False, strGroupTrades, True)
                                            If estimate.WBSFeature Then estimate.SetColumnDefinition(Estimate.View.WBS, col, True, False, strGroupTrades, True)
                                        Next
                                    End With
                                End If
                            Next
                        Case "WORKFORCE"
                            For Each colTime As ColumnDefiner In fieldsMaterial.Values
                                If colTime.HardColumnName = "TimeKindID" Then
                                    ' eg: TimeMaterialProfil => Identical to TimeKindID
                                    ' copy all group trades fields from TimeKindID
                                    With col
                                        .PositionOfField = 0                     ' We don't care about it
                                        .SystemPositionOfField = 0               ' We don't care about it
                                        Dim rescultExplainColumnEvenIfNoExplanation As String = My.Resources.ResourceManager.GetString("Field_" & .ColumnId, Nothing)    ' Gets the localized name for the column as it may change for irrelevant columns or new column names
                                        If rescultExplainColumnEvenIfNoExplanation IsNot Nothing Then .ShownFieldName = rescultExplainColumnEvenIfNoExplanation
                                        .SetOfFields = colTime.SetOfFields
                                        .SetOfFieldName = colTime.SetOfFieldName
                                        .ParentName = colTime.ParentName
                                        .ColumnId = .ColumnId.Replace("WORKFORCE_", colTime.SetOfFields & "_")
                                        estimate.SetColumnDefinition(Estimate.View.General, col, True, False, "", True)
                                        For Each strGroupTrades In lstGroupTrades
                                            estimate.SetColumnDefinition(Estimate.View.Minutes, col, True, False, strGroupTrades, True)
                                            estimate.SetColumnDefinition(Estimate.View.Nomenclatures, col, True, False, strGroupTrades, True)
                                            If estimate.GanttInMinutes Then estimate.SetColumnDefinition(Estimate.View.Gantt, col, True, False, strGroupTrades, True)
                                            If estimate.WBSFeature Then estimate.SetColumnDefinition(Estimate.View.WBS, col, True, False, strGroupTrades, True)
                                        Next
                                    End With
                                End If
                            Next
                        Case "PLANNERW"
                            For Each colTime As ColumnDefiner In fieldsMaterial.Values
                                If colTime.HardColumnName = "TotalTimePL" Then
                                    ' eg: TotalTimePLW_3 => Identical to TotalTimePL
                                    ' copy all group trades fields from TotalTimePL
                                    With col
                                        .PositionOfField = 0                     ' We don't care about it
                                        .SystemPositionOfField = 0               ' We don't care about it
                                        Dim rescultExplainColumnEvenIfNoExplanation As String = My.Resources.ResourceManager.GetString("Field_" & .ColumnId, Nothing)    ' Gets the localized name for the column as it may change for irrelevant columns or new column names
                                        If rescultExplainColumnEvenIfNoExplanation IsNot Nothing Then .ShownFieldName = rescultExplainColumnEvenIfNoExplanation
                                        .SetOfFields = colTime.SetOfFields
                                        .SetOfFieldName = colTime.SetOfFieldName
                                        .ParentName = colTime.ParentName
                                        .ColumnId = .ColumnId.Replace("PLANNERW_", colTime.SetOfFields & "_")
                                        ' For PLANNERW the Excel formula and the group formula are
                                        ' rewritten the same way, so their references follow the
                                        ' renamed column.
                                        .ColumnXLFormula = .ColumnXLFormula.Replace("PLANNERW_", colTime.SetOfFields & "_")
                                        .FormulaOnGroups = .FormulaOnGroups.Replace("PLANNERW_", colTime.SetOfFields & "_")
                                        estimate.SetColumnDefinition(Estimate.View.General, col, True, False, "", True)
                                        For Each strGroupTrades In lstGroupTrades
                                            estimate.SetColumnDefinition(Estimate.View.Minutes, col, True, False, strGroupTrades, True)
                                            estimate.SetColumnDefinition(Estimate.View.Nomenclatures, col, True, False, strGroupTrades, True)
                                            If estimate.GanttInMinutes Then estimate.SetColumnDefinition(Estimate.View.Gantt, col, True, False, strGroupTrades, True)
                                            If estimate.WBSFeature Then estimate.SetColumnDefinition(Estimate.View.WBS, col, True, False, strGroupTrades, True)
                                        Next
                                    End With
                                End If
                            Next
                    End Select
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Function used each time we open an estimate.
    ''' </summary>
    Friend Shared Sub UpgradeAlways(ByVal estimate As Estimate)
        ' Runs on every open, so each step must be safe to repeat. The UPDATE just sets the flag
        ' again, and the column is added only when it is missing.
        Dim command As New SQLiteCommand("", estimate.EstimateConnection)
        estimate.FillLinkedGuidFromLinkedToParent()

        ' Re-flags ArticleDate and AlterDate with ReplaceWhenUpdating = 1 on every open.
        command.CommandText = "Update MinColsDefinition Set ReplaceWhenUpdating = 1 Where ColumnID IN ('ArticleDate','AlterDate')"
        command.ExecuteNonQuery()

        Dim ListOfFields = estimate.GetAllColumnsFromTable("Minutes", False)
        ' SQLite fails on ALTER TABLE ADD COLUMN for a column that already exists, so the column
        ' list is checked first. NOT NULL is allowed here only because a DEFAULT is supplied.
        If Not (ListOfFields.Contains("QuantityInBaseFromHat")) Then
            command.CommandText = "Alter Table Minutes Add Column QuantityInBaseFromHat float DEFAULT 0 NOT NULL"
            command.ExecuteNonQuery()
        End If

        command.Dispose()

    End Sub

    ''' <summary>
    ''' In order be possible to open backup of estimate made on newer version
    ''' <para>Downgrade at a specific fileversion</para>
    ''' </summary>
    Public Shared Function DowngradeToEstimateFileVersion(connection As SQLiteConnection,
                                                          ByVal targetFileVersion As Decimal,
                                                          Optional ByVal estimate As Estimate = Nothing,
                                                          Optional ByVal estimateMacroContainer As IMacroContainerMinimal = Nothing) As Boolean

        ' Targets below 286.05 are refused with False before any transaction starts.
        If targetFileVersion < 286.05D Then Return False         ' Minimal version for estimate downgrading is 2.86.05

        ' All steps and the final version update share this transaction. Any exception rolls it
        ' back and is rethrown as EstimateNewFileVersionImpossible; otherwise it is committed
        ' after the Finally block.
        Dim transaction = connection.BeginTransaction()
        Dim c3 As New SQLiteCommand("Select OptionNumber FROM GlobalOptions WHERE OptionLabel = '#FileVersion#'", connection)
        Try

            Dim currentFileVersion As Decimal = CDec(c3.ExecuteScalar)
            ' Rounding to two decimals lets the Decimal loop land exactly on the Case values
            ' below. When the file is already at or below the target, nothing changes and the
            ' function still returns True.
            currentFileVersion = Math.Round(currentFileVersion, 2)

            If currentFileVersion > targetFileVersion Then
                Dim listofNewFields As New List(Of String)          ' Only used if estimate not Nothing
                Dim listofNewFieldsHC As New List(Of String)        ' Only used if estimate not Nothing
                ' Walks down one hundredth at a time, starting just below the current version and
                ' ending at the target. Each Case is the step applied on reaching that version.
                ' For example, current 289.05 and target 288 visit 289.04 down to 288.
                Dim startVersion = currentFileVersion - 0.01D
                For version = startVersion To targetFileVersion Step -0.01D
                    Select Case version
                        Case 286.05D
                            If estimate IsNot Nothing Then
                                If listofNewFieldsHC.Contains("FixedRateOrFactor") Then listofNewFieldsHC.Remove("FixedRateOrFactor")
                                ' The macro step needs a container whenever an estimate is given;
                                ' without one the function returns False.
                                If estimateMacroContainer Is Nothing Then
                                    Return False
                                End If
                                estimateMacroContainer.ConvertAllMacrosToEstimateFileVersion(version)
                            End If
                        Case 287D
                            'This does not make anything for estimate
                            If estimate IsNot Nothing Then
                                ' SQLite copies the listed columns into a new table, drops the old
                                ' one and renames the copy. Any UserNames column not listed is
                                ' lost.
                                c3.CommandText = "CREATE TABLE UserNames_Backup (RowID INTEGER PRIMARY KEY, UserName Nchar(80) DEFAULT '' NOT NULL, UserPath Nchar(80) DEFAULT '' NOT NULL, LastMerged float DEFAULT 2415020.5 NOT NULL, LastShared float DEFAULT 2415020.5 NOT NULL, Transparency Integer DEFAULT 0 NOT NULL, Protected Integer DEFAULT 0 NOT NULL, UpperUserName Nchar(80) DEFAULT '' NOT NULL)"
                                c3.ExecuteNonQuery()
                                c3.CommandText = "INSERT INTO UserNames_backup Select RowID, UserName, UserPath, LastMerged, LastShared, Transparency, Protected, UpperUserName FROM UserNames"
                                c3.ExecuteNonQuery()
                                c3.CommandText = "DROP TABLE UserNames"
                                c3.ExecuteNonQuery()
                                c3.CommandText = "ALTER TABLE UserNames_backup RENAME TO UserNames"
                                c3.ExecuteNonQuery()
                                ' This call, made only when an estimate exists, trims conditional
                                ' formats to three rules.
                                DowngradeConditionalFormatting(connection, targetFileVersion, estimate)
                            End If
                        Case 288D
                            'This does not make anything for estimate
                            Try
                                ' The drop of LocalVars runs without an estimate, and any error
                                ' from it is swallowed, so it never aborts the downgrade.
                                c3.CommandText = "DROP TABLE IF EXISTS LocalVars;"
                                c3.ExecuteNonQuery()
                            Catch
                            End Try
                        Case 288.06D
                            DowngradeEstimateByStepTo288_06(estimate, c3)
                    End Select
                    If estimate IsNot Nothing Then
                        ' LocalFileVersion follows every visited hundredth, including versions
                        ' that have no Case.
                        estimate.LocalFileVersion = version
                    End If
                Next
                If estimate IsNot Nothing And (listofNewFields.Count > 0 Or listofNewFieldsHC.Count > 0) Then
                    ' We just add new fields X => Y_0 with PositionOfField  => 0, SystemPositionOfField = 0 for each user
                    For Each newField In listofNewFields
                        UpgradeInsertNewField(estimate, newField)
                    Next
                    For Each HardColumnName In listofNewFieldsHC
                        UpgradeInsertNewFieldHC(estimate, HardColumnName)
                    Next
                    estimate.AdaptPositionOfFields()
                End If
                If estimate IsNot Nothing Then estimate.FieldCleanRow0()
                ' Decimal.ToString follows the current culture, so a comma decimal separator is
                ' swapped for a dot. For example "288,06" becomes "288.06", which SQL reads as one
                ' number. Only the row whose Profile is empty is updated.
                c3.CommandText = "Update GlobalOptions Set OptionNumber = " & targetFileVersion.ToString.Replace(",", ".") & " WHERE Profile = '' AND OptionLabel = '#FileVersion#'"
                c3.ExecuteNonQuery()
            End If
        Catch ex As Exception
            transaction.Rollback()
            Throw New QDAPIException(ExceptionCode.EstimateNewFileVersionImpossible, ex)
        Finally
            c3.Dispose()
        End Try
        transaction.Commit()
        Return True

    End Function

    ''' <summary>
    ''' The two WBS tables are dropped even without an estimate. The repository's column profiles
    ''' are downgraded only when an estimate is given.
    ''' </summary>
    Private Shared Sub DowngradeEstimateByStepTo288_06(ByVal estimate As Estimate, cmd As SQLiteCommand)
        cmd.CommandText = "DROP TABLE IF EXISTS WbsFieldsDefinition"
        cmd.ExecuteNonQuery()
        cmd.CommandText = "DROP TABLE IF EXISTS WbsFieldsFormatting"
        cmd.ExecuteNonQuery()

        If estimate Is Nothing Then Exit Sub
        estimate.WbsFieldsRepository.DowngradeColumnProfilesTo288_06()
    End Sub

    Private Shared Function DowngradeConditionalFormatting(connection As SQLiteConnection, ByVal targetFileVersion As Decimal, Optional ByVal estimate As Estimate = Nothing) As Boolean
        ' Reads the Minutes view definitions and saves a definition only when trimming its
        ' conditional format changed the string.
        Dim Fields As Dictionary(Of String, ColumnDefiner) = estimate.GetColumnDefinitionMap(Estimate.View.Minutes, False, "")
        For Each ColDef As ColumnDefiner In Fields.Values
            Dim CondFormat As String = ColDef.ConditionalFormat
            If CondFormat IsNot Nothing Then
                Dim NewCondFormat As String = KeepOnlyThreeConditionalFormattingRules(CondFormat)
                ' Trimming only ever shortens the string, so a length change shows that rules were
                ' dropped.
                If CondFormat.Length <> NewCondFormat.Length Then
                    ColDef.ConditionalFormat = NewCondFormat
                    estimate.SetColumnDefinition(Estimate.View.General, ColDef, False, True, "", True)
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Splits on the "|$|" separator. Fewer than four parts come back unchanged. Otherwise the
    ''' first three are joined again, so "a|$|b|$|c|$|d" becomes "a|$|b|$|c".
    ''' </summary>
    Private Shared Function KeepOnlyThreeConditionalFormattingRules(origRules As String) As String
        'Should return all three conditions, separate with a |$| character
        Dim separators() As String = New String() {"|$|"}
        Dim tab As String() = origRules.Split(separators, StringSplitOptions.None)
        If tab.Count() < 4 Then Return origRules
        Dim KeepThreeRules As String = ""
        For i As Integer = 0 To 2 Step 1
            If KeepThreeRules.Length > 0 Then KeepThreeRules &= "|$|"
            KeepThreeRules &= tab(i)
        Next
        Return KeepThreeRules
    End Function

#End Region

End Class
End Namespace
