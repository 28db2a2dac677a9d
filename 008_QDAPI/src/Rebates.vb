' Stores and reads rebate data in a rebates database opened through GetConnectionManager.
' Rebates_Header holds one row per manufacturer code, date and version, and Rebates holds per-code
' rows under the same three-part key. Headers are saved and looked up on their own, while rebate
' rows are added one at a time or imported from a worksheet, updating existing codes and inserting
' missing ones. Dates are stored as numbers through ToDbDateAsNumber and read back with
' ToDateTime, and several queries branch on IsFileDatabase. Multi-statement writes and the schema
' upgrade run inside a transaction scope that commits only when Complete is reached.
Imports LorsaTro
Imports LorsaTro.Data
Imports LorsaTro.Common
Imports System.Transactions

Namespace QDAPI
''' <summary>
''' All members are Shared and the class keeps no state, so every call opens its own connection or
''' uses the one the caller passes in.
''' </summary>
Public Class Rebates


    ''' <summary>
    ''' Zero-based column indexes passed as the column argument of wsht.Range(row, col) during
    ''' ImportRebates, so the worksheet order must match the member order here.
    ''' </summary>
    Private Enum RebateColsEnum
        RebateCode
        DerogationRebate
        Rebate
        RebateLabel
        RebateComment
        RowID
    End Enum

    ''' <summary>
    ''' Saves a RebatesHeader entry.
    ''' </summary>
    ''' <returns>RowID of saved record.</returns>
    Public Shared Function SaveManufacturer(rebatesFileName As String, RowID As Long, manCode As String, manName As String, rebateDate As Date, version As Integer, comment As String) As Long
        ' Only the code and name are required; comment may be empty or Nothing and is written as
        ' given.
        If String.IsNullOrEmpty(manCode) OrElse String.IsNullOrEmpty(manName) Then Throw New ArgumentException("Missing Manufacturer code or name.")

        Using conMgr = GetConnectionManager(rebatesFileName, "")
            conMgr.OpenConnection()

            ' A RowID of -1 or lower means a new header. An update changes only name, version and
            ' comment, ignores manCode and rebateDate, and returns the RowID passed in without
            ' reading the affected row count.
            If RowID > -1 Then
                ' update or insert record
                Using cmd = conMgr.CreateCommand("update Rebates_Header set ManufacturerName = @ManufacturerName, Version = @Version, Comment = @Comment where RowID = @RowID")
                    conMgr.AddParameter(cmd, "@RowID", DbType.Int64, RowID)
                    conMgr.AddParameter(cmd, "@ManufacturerName", DbType.String, 100, manName)
                    conMgr.AddParameter(cmd, "@Version", DbType.Int32, version)
                    conMgr.AddParameter(cmd, "@Comment", DbType.String, 2000, comment)

                    cmd.ExecuteNonQuery()
                    Return RowID
                End Using
            Else
                ' The insert and the SELECT of the provider's last-insert-id function run as one
                ' batch, so ExecuteScalar returns the RowID generated for the new header.
                Using cmd = conMgr.CreateCommand("INSERT INTO Rebates_Header (Date, Version, ManufacturerCode, ManufacturerName, Comment) VALUES (@Date, @Version, @ManufacturerCode, @ManufacturerName, @Comment); SELECT " & conMgr.LastInsertIDFncName)
                    ' Dates are stored as a Double from ToDbDateAsNumber, so the header key can
                    ' only be matched against the same numeric form.
                    conMgr.AddParameter(cmd, "@Date", DbType.Double, conMgr.ToDbDateAsNumber(rebateDate))
                    conMgr.AddParameter(cmd, "@ManufacturerCode", DbType.String, 50, manCode)
                    conMgr.AddParameter(cmd, "@ManufacturerName", DbType.String, 100, manName)
                    conMgr.AddParameter(cmd, "@Version", DbType.Int32, version)
                    conMgr.AddParameter(cmd, "@Comment", DbType.String, 2000, comment)

                    Return CLng(cmd.ExecuteScalar())
                End Using
            End If
        End Using
    End Function

    ''' <summary>
    ''' Removes every rebate row and the header for one manufacturer, date and version as a single
    ''' unit, so a failure leaves both tables unchanged.
    ''' </summary>
    Public Shared Sub Delete(rebatesFileName As String, manCode As String, rebateDate As Date, version As Integer)
        Using conMgr = GetConnectionManager(rebatesFileName, "")

            conMgr.OpenConnection()
            Using tran = conMgr.BeginTranScope
                ' Child rows in Rebates are deleted before the header, and the same bound
                ' parameters are reused for both statements.
                Using cmd = conMgr.CreateCommand("DELETE FROM Rebates WHERE ManufacturerCode = @ManufacturerCode AND Date = @Date AND Version = @Version")

                    conMgr.AddParameter(cmd, "@Date", DbType.Double, conMgr.ToDbDateAsNumber(rebateDate))
                    conMgr.AddParameter(cmd, "@ManufacturerCode", DbType.String, 50, manCode)
                    conMgr.AddParameter(cmd, "@Version", DbType.Int32, version)
                    cmd.ExecuteNonQuery()

                    ' Only the command text changes; the three parameters added above stay
                    ' attached to cmd and bind to the second statement.
                    cmd.CommandText = "DELETE FROM Rebates_Header WHERE ManufacturerCode = @ManufacturerCode AND Date = @Date AND Version = @Version"
                    cmd.ExecuteNonQuery()
                End Using
                ' Complete must run before the scope is disposed; if either delete throws, it is
                ' skipped and both deletes roll back.
                tran.Complete()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Works on a connection the caller has already opened and leaves it open. Returns Nothing when
    ''' no header matches; only the first row the reader returns is used.
    ''' </summary>
    Public Shared Function GetRebatesHeader(conMgr As ConnectionManager, manufacturerCode As String, rebateDate As Date, rebatesVersion As Integer,
                                             Optional closest As Boolean = True) As RebatesHeader
        Dim sql = ""
        Dim dblDate = conMgr.ToDbDateAsNumber(rebateDate)
        If closest Then
            ' With closest on a file database, this finds the latest header dated on or before the
            ' request. With stored dates 100 and 200 and a request of 150, it returns the header
            ' at 100, whatever its version.
            If conMgr.IsFileDatabase Then
                ' On a file database this picks the latest header dated on or before the
                ' requested date. If no header is that early, nothing is returned.
                sql = String.Format("select ManufacturerCode, ManufacturerName, Date, Version, Comment, RowID from Rebates_Header where Date = (select max(date) from Rebates_Header where ManufacturerCode = {0} and Date <= {1} ) and ManufacturerCode = {0};",
                                DataUtility.SQLString(manufacturerCode), dblDate.ToString(Globalization.CultureInfo.InvariantCulture))
            Else
                ' On a server database the requested date and version are not used: the latest
                ' header for the manufacturer is returned.
                sql = String.Format("select ManufacturerCode, ManufacturerName, Date, Version, Comment, RowID from Rebates_Header where Date = (select max(date) from Rebates_Header where ManufacturerCode = {0}) and ManufacturerCode = {0};",
                                DataUtility.SQLString(manufacturerCode))
            End If
        Else
            ' Exact match on all three key parts, inlined as literals with the date formatted in
            ' the invariant culture so the decimal separator is always a dot.
            sql = String.Format("select ManufacturerCode, ManufacturerName, Date, Version, Comment, RowID from Rebates_Header where ManufacturerCode = {0} and Date = {1} and Version = {2};",
                        DataUtility.SQLString(manufacturerCode), dblDate.ToString(Globalization.CultureInfo.InvariantCulture), rebatesVersion)
        End If

        Using cmd = conMgr.CreateCommand(sql)
            Dim rbtHeader As RebatesHeader = Nothing
            Using rdr = cmd.ExecuteReader
                If rdr.Read Then
                    rbtHeader = New RebatesHeader
                    rbtHeader.ManufacturerCode = rdr.GetString(0)
                    rbtHeader.ManufacturerName = rdr.GetString(1)
                    rbtHeader.RebatesDate = conMgr.ToDateTime(rdr.GetDouble(2))
                    ' Version is read as a 64-bit value, which is why RebatesHeader.Version is
                    ' Long although the methods here take Integer versions.
                    rbtHeader.Version = rdr.GetInt64(3)
                    rbtHeader.Comment = rdr.GetString(4)
                    ' The ID is read by the column name from IDColName rather than by position 5.
                    rbtHeader.ID = CLng(rdr(conMgr.IDColName))
                End If
            End Using
            If rbtHeader IsNot Nothing Then
                If conMgr.IsFileDatabase Then
                    ' Sets the flag when at least one Rebates row exists for the requested date
                    ' and version, not those of the header found, so a closest match can report on
                    ' a different key.
                    rbtHeader.HasExternalRebates = (conMgr.ExecuteScalar(String.Format("select RowID from Rebates where ManufacturerCode = {0} and Date = {1} and Version = {2} LIMIT 1;",
                                                    DataUtility.SQLString(manufacturerCode), dblDate.ToString(Globalization.CultureInfo.InvariantCulture), rebatesVersion)) IsNot Nothing)
                Else
                    ' Server databases skip the lookup and always report rebate rows as present.
                    rbtHeader.HasExternalRebates = True
                End If
            End If

            Return rbtHeader
        End Using
    End Function

    ''' <summary>
    ''' Remote paths are returned unchanged. A local path is replaced by a file named Rebates.qdbr
    ''' in the same folder, e.g. a\b\data.db becomes a\b\Rebates.qdbr.
    ''' </summary>
    Public Shared Function GetRebatesFileName(path As String) As String
        If QdvDatabasePath.IsRemotePath(path) Then
            Return path
        End If
        Return System.IO.Path.GetDirectoryName(path) & "\Rebates.qdbr"
    End Function

    ''' <summary>
    ''' Runs every upgrade step above currentRebatesVersion up to 2 inside one transaction. From 0
    ''' the loop visits 1 (no step) and 2. From 2 or higher no step runs, but #FILEVERSION# is still
    ''' written as 2.
    ''' </summary>
    Public Shared Sub UpgradeRebatesFile(conMgr As ConnectionManager, currentRebatesVersion As Integer, notifyProgress As INotifyProgress)
        Using tran = conMgr.BeginTranScope
            Using cmd = conMgr.CreateCommand("")
                For i = currentRebatesVersion + 1 To 2
                    Select Case i
                        Case 2
                            ' Every index name that may exist on the three tables is dropped
                            ' first, so the recreate below starts from a known set whatever was
                            ' there before.
                            notifyProgress.StartProcess("Drop all Rebates indexes", 100, True, False, 5000)
                            conMgr.DropIndexIfExists("IX_Rebates", "Rebates", cmd)
                            conMgr.DropIndexIfExists("IX_Rebates2", "Rebates", cmd)
                            conMgr.DropIndexIfExists("MainRebatesIndex", "Rebates", cmd)
                            conMgr.DropIndexIfExists("IX_Rebates_Header", "Rebates_Header", cmd)
                            conMgr.DropIndexIfExists("IX_Rebates_Header2", "Rebates_Header", cmd)
                            conMgr.DropIndexIfExists("ManufacturerNameIndex", "Rebates_Header", cmd)
                            conMgr.DropIndexIfExists("MainHeaderIndex", "Rebates_Header", cmd)
                            conMgr.DropIndexIfExists("IndexOnVariable", "Rebates_SettingsTable", cmd)
                            conMgr.DropIndexIfExists("IX_Rebates_SettingsTable", "Rebates_SettingsTable", cmd)
                            conMgr.DropIndexIfExists("IX_Rebates_SettingsTable2", "Rebates_SettingsTable", cmd)
                            conMgr.DropIndexIfExists("Rebates_SettingsTable_VariableName", "Rebates_SettingsTable", cmd)

                            notifyProgress.StartProcess("Create all Rebates indexes", 100, True, False, 5000)
                            CreateRebatesIndexes("Rebates_Header", conMgr, notifyProgress)
                            CreateRebatesIndexes("Rebates", conMgr, notifyProgress)
                            CreateRebatesIndexes("Rebates_SettingsTable", conMgr, notifyProgress)
                            notifyProgress.StopProcess()

                            ' Server-only step. SQL Server allows one clustered index per table,
                            ' so the primary key on id is dropped and re-added as nonclustered
                            ' before name gets the unique clustered index.
                            If Not conMgr.IsFileDatabase Then
                                notifyProgress.StartProcess("QDVPublishedDatabases update", 100, True, False, 5000)
                                conMgr.ExecuteNonQuery("alter table [QDVPublishedDatabases] drop constraint [PK_QDVPublishedDatabases]")
                                conMgr.ExecuteNonQuery("ALTER TABLE [dbo].[QDVPublishedDatabases] ADD  CONSTRAINT [PK_QDVPublishedDatabases] PRIMARY KEY NONCLUSTERED ([id] ASC)")
                                conMgr.DropIndexIfExists("QDVPublishedDatabases_name", "QDVPublishedDatabases", cmd)
                                conMgr.ExecuteNonQuery("CREATE UNIQUE CLUSTERED INDEX QDVPublishedDatabases_name ON QDVPublishedDatabases(name)")
                                ' The existence check makes this column add repeatable; existing
                                ' rows get an empty RebatesManufacturerCode from the default
                                ' constraint.
                                conMgr.ExecuteNonQuery("if not exists(select * from INFORMATION_SCHEMA.COLUMNS where table_name = 'QDVPublishedDatabases' and column_name = 'RebatesManufacturerCode') begin alter table QDVPublishedDatabases add RebatesManufacturerCode nvarchar(50) not null constraint DF_QDVPublishedDatabases_RebatesManufacturerCode default '' End")

                            End If
                    End Select
                Next


                ' An update that touches no rows means the setting row does not exist yet, so it
                ' is inserted instead.
                If conMgr.ExecuteNonQuery("update Rebates_SettingsTable set VariableValue = 2 where VariableName = '#FILEVERSION#'") = 0 Then
                    conMgr.ExecuteNonQuery("insert into Rebates_SettingsTable (VariableName, VariableValue) values ('#FILEVERSION#', 2)")
                End If

                tran.Complete()
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Inserts one rebate row with empty label and comment under the given key. It does not check
    ''' whether the code already exists for that key.
    ''' </summary>
    Public Shared Sub AddRebateCode(rebatesFileName As String, manCode As String, rebCode As String, rebVersion As Integer, rebateDate As Date)
        If String.IsNullOrEmpty(manCode) OrElse String.IsNullOrEmpty(rebCode) Then Throw New ArgumentException("Missing Manufacturer or Rebate code.")

        Using conMgr = GetConnectionManager(rebatesFileName, "")
            conMgr.OpenConnection()

            Using cmd = conMgr.CreateCommand("INSERT INTO Rebates (Date, Version, ManufacturerCode, RebateCode, RebateLabel, RebateComment) VALUES (@Date, @Version, @ManufacturerCode, @RebateCode, '', '')")
                conMgr.AddParameter(cmd, "@Date", DbType.Double, conMgr.ToDbDateAsNumber(rebateDate))
                conMgr.AddParameter(cmd, "@Version", DbType.Int32, rebVersion)
                conMgr.AddParameter(cmd, "@ManufacturerCode", DbType.String, 50, manCode)
                conMgr.AddParameter(cmd, "@RebateCode", DbType.String, 25, rebCode)

                cmd.ExecuteNonQuery()
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Imports Rebates for the given manufacturer code
    ''' </summary>
    ''' <param name="rebatesFileName">Rebates file name</param>
    ''' <param name="manCode">manufacturer code</param>
    ''' <param name="rebVersion">rebates version</param>
    ''' <param name="wsht">worksheet that contains new rebates</param>
    Public Shared Sub ImportRebates(rebatesFileName As String, manCode As String, rebateDate As Date, rebVersion As Integer, wsht As SpreadsheetGear.IWorksheet)
        ' For each worksheet row with a rebate code, updates the matching Rebates row and inserts
        ' a new one when none matched, all in one transaction.
        Using conMgr = GetConnectionManager(rebatesFileName, "")
            conMgr.OpenConnection()
            Using tran = conMgr.BeginTranScope
                ' Manufacturer, version and date are fixed for the whole import and inlined into
                ' the SQL. The per-row fields are parameters created here with placeholder values
                ' and overwritten for each row.
                Using insertCmd = conMgr.CreateCommand(String.Format("insert into Rebates (Date, Version, ManufacturerCode, RebateCode, UseDerogation, DerogationRebate, RebateLabel, RebateComment) VALUES ({2}, {1}, {0}, @RebateCode, @UseDerogation, @DerogationRebate, @RebateLabel, @RebateComment)",
                                    DataUtility.SQLString(manCode), rebVersion, conMgr.ToDbDateAsNumber(rebateDate).ToString(Globalization.CultureInfo.InvariantCulture)))
                    conMgr.AddParameter(insertCmd, "@RebateCode", DbType.String, 25, "")
                    conMgr.AddParameter(insertCmd, "@UseDerogation", DbType.Int32, 0)
                    conMgr.AddParameter(insertCmd, "@DerogationRebate", DbType.Double, -1)
                    conMgr.AddParameter(insertCmd, "@RebateLabel", DbType.String, "")
                    conMgr.AddParameter(insertCmd, "@RebateComment", DbType.String, "")

                    Dim whereFilter = ""
                    ' On a file database an existing row must match the full key. On a server
                    ' database it only needs the same manufacturer and code, so rows of any date
                    ' or version for that manufacturer are updated.
                    If conMgr.IsFileDatabase Then
                        whereFilter = String.Format("ManufacturerCode = {0} AND Version = {1} AND Date = {2}", DataUtility.SQLString(manCode), rebVersion,
                                                    conMgr.ToDbDateAsNumber(rebateDate).ToString(Globalization.CultureInfo.InvariantCulture))
                    Else
                        whereFilter = String.Format("ManufacturerCode = {0}", DataUtility.SQLString(manCode))
                    End If

                    Using updateCmd = conMgr.CreateCommand(String.Format("update Rebates set UseDerogation=@UseDerogation, DerogationRebate=@DerogationRebate, RebateLabel = @RebateLabel, RebateComment = @RebateComment where {0} AND RebateCode = @RebateCode", whereFilter))
                        conMgr.AddParameter(updateCmd, "@RebateCode", DbType.String, 25, "")
                        conMgr.AddParameter(updateCmd, "@UseDerogation", DbType.Int32, 0)
                        conMgr.AddParameter(updateCmd, "@DerogationRebate", DbType.Double, -1)
                        conMgr.AddParameter(updateCmd, "@RebateLabel", DbType.String, "")
                        conMgr.AddParameter(updateCmd, "@RebateComment", DbType.String, "")

                        ' Visits row indexes 1 through the last used row, so row index 0 is never
                        ' imported.
                        For row = 1 To RangeLastRow(wsht.UsedRange)
                            Dim rcode = CStr(wsht.Range(row, RebateColsEnum.RebateCode).Value)
                            ' Rows with an empty code cell are skipped without touching the
                            ' database.
                            If Not String.IsNullOrEmpty(rcode) Then
                                Dim derivedRebate = wsht.Range(row, RebateColsEnum.DerogationRebate).Value
                                ' The flag is 1 only when IsRebateValid accepts the derogation
                                ' cell.
                                Dim useDerogation = CByte(If(IsRebateValid(derivedRebate), 1, 0))
                                updateCmd.Parameters("@RebateCode").Value = rcode
                                updateCmd.Parameters("@UseDerogation").Value = useDerogation
                                ' The Byte flag acts as a Boolean here. A cell of 12.5 gives
                                ' UseDerogation 1 and DerogationRebate 12.5, while 150, -1, text
                                ' or an empty cell give 0 and 0.
                                updateCmd.Parameters("@DerogationRebate").Value = If(useDerogation, derivedRebate, 0)
                                ' Empty label or comment cells return Nothing and are stored as
                                ' empty strings.
                                updateCmd.Parameters("@RebateLabel").value = If(wsht.Range(row, RebateColsEnum.RebateLabel).Value, "")
                                updateCmd.Parameters("@RebateComment").value = If(wsht.Range(row, RebateColsEnum.RebateComment).Value, "")

                                ' An update that matched no row falls through to an insert with
                                ' the same values under the fixed key.
                                If updateCmd.ExecuteNonQuery = 0 Then
                                    insertCmd.Parameters("@RebateCode").Value = rcode
                                    insertCmd.Parameters("@UseDerogation").Value = useDerogation
                                    insertCmd.Parameters("@DerogationRebate").Value = If(useDerogation, derivedRebate, 0)
                                    insertCmd.Parameters("@RebateLabel").value = If(wsht.Range(row, RebateColsEnum.RebateLabel).Value, "")
                                    insertCmd.Parameters("@RebateComment").value = If(wsht.Range(row, RebateColsEnum.RebateComment).Value, "")
                                    insertCmd.ExecuteNonQuery()
                                End If
                            End If
                        Next
                        ' Reached only after every row has been processed; an exception on any row
                        ' skips it and the whole import rolls back.
                        tran.Complete()
                    End Using
                End Using
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' The checks short-circuit left to right, so Nothing and non-numeric values never reach the
    ''' late-bound comparisons. The range is 0 inclusive to 100 exclusive: 0 and 99.9 pass, while -1
    ''' and 100 fail.
    ''' </summary>
    Public Shared Function IsRebateValid(value) As Boolean
        Return value IsNot Nothing AndAlso IsNumeric(value) AndAlso value >= 0 AndAlso value < 100
    End Function

    ''' <summary>
    ''' Index of the last row in the range. A used range starting at row 2 with 5 rows gives 2 + 5 -
    ''' 1 = 6.
    ''' </summary>
    Private Shared Function RangeLastRow(rng As SpreadsheetGear.IRange) As Integer
        Return rng.Row + rng.RowCount - 1
    End Function


End Class

''' <summary>
''' Plain data holder filled by GetRebatesHeader from one Rebates_Header row.
''' </summary>
Public Class RebatesHeader
    Public ID As Long
    Public ManufacturerCode As String
    Public ManufacturerName As String
    Public RebatesDate As Date
    Public Version As Long
    Public Comment As String
    ''' <summary>
    ''' True when rebate rows are known to exist for the header; on server databases it is always
    ''' set True.
    ''' </summary>
    Public HasExternalRebates As Boolean
End Class

End Namespace
