Imports System.Data.Common
Imports System.Data.SQLite
Imports System.IO
Imports System.Transactions
Imports QDAPI.Common
Imports LorsaTro.Data
Namespace QDAPI
''' <summary>
''' Holds database entries gathered by Load from a folder of files or from a server's
''' QDVDatabasePublished table, and splits them by type through three filtered views; the shared
''' functions build single entries from a path and write the published list plus rebate data on the
''' server.
''' </summary>
Public Class QDVDatabaseList
    ''' <summary>
    ''' Load only appends to this list and nothing clears it, so entries from several paths
    ''' accumulate side by side, each tagged with the pathNo it was loaded with.
    ''' </summary>
    Private _dbList As New List(Of QDVDatabaseInfo)

    ''' <summary>
    ''' The Where query is deferred, so each enumeration re-reads _dbList and reflects entries added
    ''' by later Load calls; the same holds for the two properties below.
    ''' </summary>
    Public ReadOnly Property ArticleDatabaseList As IEnumerable(Of QDVDatabaseInfo)
        Get
            Return _dbList.Where(Function(d) d.QDVDatabaseType = DatabaseType.ArticleDatabase).Select(Function(d) d)
        End Get
    End Property

    Public ReadOnly Property SetDatabaseList As IEnumerable(Of QDVDatabaseInfo)
        Get
            Return _dbList.Where(Function(d) d.QDVDatabaseType = DatabaseType.SetDatabase).Select(Function(d) d)
        End Get
    End Property

    Public ReadOnly Property DescriptorList As IEnumerable(Of QDVDatabaseInfo)
        Get
            Return _dbList.Where(Function(d) d.QDVDatabaseType = DatabaseType.Descriptor).Select(Function(d) d)
        End Get
    End Property

    ''' <summary>
    ''' A semicolon marks dbPath as a connection string rather than a folder, so "Data
    ''' Source=srv;Initial Catalog=db" goes to the server branch while "C:\Databases" is scanned on
    ''' disk.
    ''' </summary>
    Public Sub Load(conMgr As ConnectionManager, dbPath As String, pathNo As Integer)
        If dbPath.Contains(";") Then
            ' When the caller passes no ConnectionManager, one is built from dbPath itself with an
            ' empty second argument.
            LoadRemoteDatabases(If(conMgr, GetConnectionManager(dbPath, "")), dbPath, pathNo)
        Else
            LoadLocalDatabases(dbPath, pathNo)
        End If
    End Sub

    Private Sub LoadLocalDatabases(dirPath As String, pathNo As Integer)
        Dim dirInfo = New DirectoryInfo(dirPath)
        ' The extension is re-checked after the wildcard because on Windows a three-letter pattern
        ' such as "*.qdb" also matches longer extensions like ".qdbx"; ToLower makes ".QDB" pass
        ' as well.
        For Each dbFile In dirInfo.EnumerateFiles("*.qdb", SearchOption.TopDirectoryOnly).ToArray()
            If dbFile.Extension.ToLower() = ".qdb" Then
                ' Local files carry no separate description or rebate code, so the file name with
                ' its extension is used as both name and description and the last argument is
                ' Nothing.
                _dbList.Add(New QDVDatabaseInfo(dbFile.FullName, DatabaseType.ArticleDatabase, dbFile.Name, pathNo, dbFile.Name, Nothing))
            End If
        Next
        For Each dbFile In dirInfo.EnumerateFiles("*.grp").ToArray()
            If dbFile.Extension.ToLower() = ".grp" Then
                _dbList.Add(New QDVDatabaseInfo(dbFile.FullName, DatabaseType.SetDatabase, dbFile.Name, pathNo, dbFile.Name, Nothing))
            End If
        Next
        For Each dbFile In dirInfo.EnumerateFiles("*.qdvdes").ToArray()
            If dbFile.Extension.ToLower() = ".qdvdes" Then
                _dbList.Add(New QDVDatabaseInfo(dbFile.FullName, DatabaseType.Descriptor, dbFile.Name, pathNo, dbFile.Name, Nothing))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each published row becomes an entry whose full path is dbPath followed by the row's name, so
    ''' dbPath must already end in the separator the name is appended to.
    ''' </summary>
    Private Sub LoadRemoteDatabases(conMgr As ConnectionManager, dbPath As String, pathNo As Integer)
        ' Optional columns are replaced by literals so the reader's shape stays fixed: without a
        ' Rebates table the third column is an empty string, and without a description column the
        ' name doubles as description and the date reads '1900-01-01'.
        Using dr = conMgr.GetDataReader($"SELECT name, dbtype{If(conMgr.TableExists("Rebates"), ", RebatesManufacturerCode", ", '' as RebatesManufacturerCode")}{If(conMgr.ColumnExists("QDVPublishedDatabases", "description"), ", description, db_date", ", name as description, '1900-01-01' as db_date")} FROM QDVPublishedDatabases ORDER BY name")
            While dr.Read()
                ' Column 1 is read as a byte and cast straight to DatabaseType, and column 2 is
                ' the rebate manufacturer code passed through DataUtility.GetDftValueIfNull with
                ' "" as the fallback.
                _dbList.Add(New QDVDatabaseInfo(dbPath & dr.GetString(0), CType(dr.GetByte(1), DatabaseType), dr.GetString(0), pathNo, CStr(dr("description")), DataUtility.GetDftValueIfNull(dr.GetValue(2), "")) With {.DatabaseDate = CDate(dr("db_date")), .ViewName = "Articles"})
            End While
        End Using
    End Sub

#Region "STATIC FUNCTIONS"
    ''' <summary>
    ''' Splits a full path into folder and file name, then delegates with pathNo 0.
    ''' </summary>
    Public Shared Function CreateDatabaseInfo(databaseFullPath As String) As QDVDatabaseInfo
        Dim dirPath$ = "", fileName$ = ""
        If databaseFullPath.Contains(";") Then
            ' Connection-string paths are cut at the last backslash: "Server=s;Database=d\Tools"
            ' gives folder "Server=s;Database=d\" and file "Tools", keeping the trailing backslash
            ' on the folder.
            Dim slashPos = databaseFullPath.LastIndexOf("\")
            dirPath = databaseFullPath.Substring(0, slashPos + 1)
            fileName = databaseFullPath.Substring(slashPos + 1, databaseFullPath.Length - slashPos - 1)
        Else
            dirPath = Path.GetDirectoryName(databaseFullPath)
            ' GetDirectoryName drops the trailing backslash ("C:\db\a.qdb" gives "C:\db"), so one
            ' is added back; a root such as "C:\" already ends with one and is left alone.
            If Not dirPath.EndsWith("\") Then dirPath &= "\"
            fileName = Path.GetFileName(databaseFullPath)
        End If
        Return CreateDatabaseInfo(0, dirPath, fileName)
    End Function

    ''' <summary>
    ''' Guarantees a single backslash between folder and file name, then sets the type from the file
    ''' name and uses the name without its extension as the description.
    ''' </summary>
    Public Shared Function CreateDatabaseInfo(pathNo As Integer, dbPath As String, filename As String) As QDVDatabaseInfo
        If Not dbPath.EndsWith("\") Then dbPath &= "\"
        Return New QDVDatabaseInfo(dbPath & filename, GetDatabaseType(filename), filename, pathNo, Path.GetFileNameWithoutExtension(filename), Nothing)
    End Function

    ''' <summary>
    ''' Runs up to four steps on one connection: rebuild the Articles indexes, write one
    ''' published-database row per distinct breakdown value, add rebate headers, and add rebate
    ''' codes; the last three share one transaction scope.
    ''' </summary>
    Public Shared Sub PublishArticleDatabases(connectionMgr As ConnectionManager, _waitingBar As INotifyProgress, breakdownColumnName$, toPublishDatabases As Boolean, toPublishRebateManufacturers As Boolean, toPublishRebateCodes As Boolean, toDeletePublishedDatabases As Boolean, Optional dtManufacturers As DataTable = Nothing, Optional reCreateIndexes As Boolean = True)
        Try
            ' Wrapping the caller's manager in Using disposes it when the method ends, so the
            ' caller must not reuse it afterwards.
            Using conMgr = connectionMgr
                conMgr.OpenConnection()

                _waitingBar.BeginBlock("PAD")

                If reCreateIndexes Then
                    _waitingBar.StartProcess($"Recreate Indexes based on breakdown column: {breakdownColumnName}", 0, True, False, 5000)

                    Using cmd = conMgr.CreateCommand()
                        ' Dropping and rebuilding indexes on a large Articles table can take
                        ' minutes, so the command timeout is raised to 300 seconds.
                        cmd.CommandTimeout = 300
                        _waitingBar.StartProcess("Drop all Articles indexes", 100, True, False, 5000)
                        conMgr.DropIndexIfExists("IndexOnReference", "Articles", cmd)
                        conMgr.DropIndexIfExists("IndexOnDescription", "Articles", cmd)
                        conMgr.DropIndexIfExists("IndexOnFamily", "Articles", cmd)
                        conMgr.DropIndexIfExists("IndexOnManufacturer", "Articles", cmd)
                        conMgr.DropIndexIfExists("IndexOnUserDefinedKey", "Articles", cmd)
                        conMgr.DropIndexIfExists("IndexOnLReference", "Articles", cmd)
                        conMgr.DropIndexIfExists("IndexOnLDescription", "Articles", cmd)
                    End Using

                    Common.CreateArticleIndexes("Articles", conMgr, _waitingBar, breakdownColumnName)
                End If

                If toPublishDatabases OrElse toPublishRebateManufacturers OrElse toPublishRebateCodes Then

                    ' New rows continue numbering after the highest existing TreeID; on an empty
                    ' table MAX yields NULL and numbering starts at 1.
                    Dim treeID = conMgr.GetScalarValue("select max(TreeID)+1 from QDVPublishedDatabases")
                    If IsDBNull(treeID) Then treeID = 1

                    ' A caller-supplied table replaces the distinct-value query and must contain a
                    ' column named breakdownColumnName.
                    Using dt = If(dtManufacturers, conMgr.GetDataTable($"select distinct {breakdownColumnName} from Articles order by {breakdownColumnName}"))
                        Using tsc = conMgr.BeginTranScope()
                            If toPublishDatabases Then

                                _waitingBar.StartProcess($"Publish databases by all {breakdownColumnName}s", 100, True, False, 5000)

                                If toDeletePublishedDatabases Then
                                    Using cmdDelete = conMgr.CreateCommand("delete from QDVPublishedDatabases")
                                        cmdDelete.ExecuteNonQuery()
                                    End Using
                                End If


                                ' The NOT EXISTS guard skips names that are already published, so
                                ' rerunning without deleting only adds new values; the rebate
                                ' manufacturer code is the first 50 characters of the name.
                                Using cmdInsert = conMgr.CreateCommand("insert into QDVPublishedDatabases (name, condition, dbtype, DefaultValues, TreeID, RebatesManufacturerCode) select @name, @condition, 1, @DefaultValues, @TreeID, left(@name,50) where not exists(select * from QDVPublishedDatabases where name = @name)")
                                    conMgr.AddParameter(cmdInsert, "@name", DbType.String, 200, "")
                                    conMgr.AddParameter(cmdInsert, "@condition", DbType.String, -1, "")
                                    conMgr.AddParameter(cmdInsert, "@DefaultValues", DbType.String, -1, "")
                                    conMgr.AddParameter(cmdInsert, "@TreeID", DbType.Int32, -1)
                                    For Each dr As DataRow In dt.Rows
                                        Dim brkValue$ = CStr(dr(breakdownColumnName))
                                        ' A blank breakdown value is published as "No
                                        ' manufacturer", but the condition and default values
                                        ' still use the blank value so its articles are matched.
                                        cmdInsert.Parameters("@name").Value = If(brkValue.Trim() = "", "No manufacturer", brkValue)
                                        cmdInsert.Parameters("@condition").Value = $"{breakdownColumnName}={DataUtility.SQLString(brkValue)}"
                                        ' For column Manufacturer and value ACME this gives
                                        ' "Manufacturer=ACME;Reference=ACME".
                                        cmdInsert.Parameters("@DefaultValues").Value = String.Format("{0}={1};Reference={1}", breakdownColumnName, brkValue)
                                        cmdInsert.Parameters("@TreeID").Value = treeID
                                        ' TreeID advances only when a row was actually inserted:
                                        ' with a maximum of 7, ACME gets 8, an existing BETA is
                                        ' skipped, and GAMMA still gets 9.
                                        If cmdInsert.ExecuteNonQuery() > 0 Then
                                            treeID += 1
                                        End If
                                    Next
                                End Using
                            End If

                            ' One date value is computed here and shared by the header and code
                            ' inserts, so both steps stamp the same day.
                            Dim dbDate = conMgr.ToDbDateAsNumber(Date.Today)

                            If toPublishRebateManufacturers Then
                                _waitingBar.StartProcess("Publish all Rebate Manufacturers", 100, True, False, 5000)
                                ' Adds one header per published database that has both a condition
                                ' and a rebate code, unless a header with that code already exists
                                ' for today's date.
                                Using cmd = conMgr.CreateCommand("insert into Rebates_Header (Date, DateOfIssue, Version, ManufacturerCode, ManufacturerName) select @date, @date, 1, RebatesManufacturerCode, name from QDVPublishedDatabases d where d.condition <> '' and d.RebatesManufacturerCode <> '' and not exists(select * from Rebates_Header rh2 where rh2.ManufacturerCode = d.RebatesManufacturerCode and rh2.Date = @date)")
                                    conMgr.AddParameter(cmd, "@date", DbType.Double, 0, dbDate)
                                    cmd.ExecuteNonQuery()
                                End Using
                            End If

                            If toPublishRebateCodes Then
                                _waitingBar.StartProcess("Publish all Rebate codes", 100, True, False, 5000)
                                Using dtDB = conMgr.GetDataTable("select name,condition,RebatesManufacturerCode from QDVPublishedDatabases d where d.condition <> '' and d.RebatesManufacturerCode <> ''")
                                    ' The text deliberately ends with "and " so that each
                                    ' database's condition, appended below, completes the WHERE
                                    ' clause.
                                    Dim sqlInsertCodes As String = <a><![CDATA[
  insert into Rebates (Date, Version, ManufacturerCode, RebateCode)
  select distinct @date, 1, @ManufacturerCode, mt.RebateCode
  from Articles a join ColumnsDataMT mt on mt.IDInArticles = a.RowID
  where mt.RebateCode <> '' and not exists(select * from Rebates r where r.ManufacturerCode = @ManufacturerCode and r.RebateCode = mt.RebateCode) and 
]]></a>.Value
                                    Using cmd = conMgr.CreateCommand("")
                                        conMgr.AddParameter(cmd, "@date", DbType.Double, 0, dbDate)
                                        conMgr.AddParameter(cmd, "@ManufacturerCode", DbType.String, 50, "")
                                        For Each dtDBRow As DataRow In dtDB.Rows
                                            ' Rows without a condition or a rebate code are
                                            ' skipped; appending an empty condition would leave
                                            ' the statement ending in a bare "and".
                                            If String.IsNullOrEmpty(CStr(dtDBRow("Condition"))) OrElse String.IsNullOrEmpty(CStr(dtDBRow("RebatesManufacturerCode"))) Then Continue For
                                            cmd.Parameters("@ManufacturerCode").Value = dtDBRow("RebatesManufacturerCode")
                                            ' For a condition such as Manufacturer='ACME', only
                                            ' codes from that manufacturer's articles are
                                            ' inserted, and codes already stored for that
                                            ' manufacturer are skipped.
                                            cmd.CommandText = sqlInsertCodes & dtDBRow("Condition")
                                            cmd.ExecuteNonQuery()
                                        Next
                                    End Using
                                End Using
                            End If

                            ' Reached only when every step succeeded; an exception before this
                            ' line skips it, so the delete and inserts made inside the scope are
                            ' not committed.
                            tsc.Complete()

                        End Using
                    End Using
                End If
            End Using
        Finally
            ' Runs even when an earlier step throws, closing the progress block opened above.
            _waitingBar.EndBlock("PAD")
        End Try
    End Sub


    ''' <summary>
    ''' Works like the article version against the Groups table, but only publishes database rows,
    ''' with dbtype 3 and no rebate steps.
    ''' </summary>
    Public Shared Sub PublishSetDatabases(connectionMgr As ConnectionManager, _waitingBar As INotifyProgress, breakdownColumnName$, toPublishDatabases As Boolean, toDeletePublishedDatabases As Boolean, Optional dtViewNames As DataTable = Nothing)
        Try
            Using conMgr = connectionMgr
                conMgr.OpenConnection()

                _waitingBar.BeginBlock("PAD")

                If toPublishDatabases Then
                    Dim treeID = conMgr.GetScalarValue("select max(TreeID)+1 from QDVPublishedDatabases")
                    If IsDBNull(treeID) Then treeID = 1

                    ' A caller-supplied table of view names replaces the distinct query on Groups
                    ' and must contain the breakdown column.
                    Using dt = If(dtViewNames, conMgr.GetDataTable($"select distinct {breakdownColumnName} from Groups order by {breakdownColumnName}"))
                        Using tsc = conMgr.BeginTranScope()
                            If toPublishDatabases Then

                                _waitingBar.StartProcess($"Publish databases by all {breakdownColumnName}s", 100, True, False, 5000)

                                If toDeletePublishedDatabases Then
                                    Using cmdDelete = conMgr.CreateCommand("delete from QDVPublishedDatabases")
                                        cmdDelete.ExecuteNonQuery()
                                    End Using
                                End If


                                ' Set databases are stored with dbtype 3 and no rebate
                                ' manufacturer code; names that already exist are skipped.
                                Using cmdInsert = conMgr.CreateCommand("insert into QDVPublishedDatabases (name, condition, dbtype, DefaultValues, TreeID) select @name, @condition, 3, @DefaultValues, @TreeID where not exists(select * from QDVPublishedDatabases where name = @name)")
                                    conMgr.AddParameter(cmdInsert, "@name", DbType.String, 200, "")
                                    conMgr.AddParameter(cmdInsert, "@condition", DbType.String, -1, "")
                                    conMgr.AddParameter(cmdInsert, "@DefaultValues", DbType.String, -1, "")
                                    conMgr.AddParameter(cmdInsert, "@TreeID", DbType.Int32, -1)
                                    For Each dr As DataRow In dt.Rows
                                        Dim brkValue$ = CStr(dr(breakdownColumnName))
                                        ' A blank breakdown value is published as "Not specified",
                                        ' while its condition still matches the blank value.
                                        cmdInsert.Parameters("@name").Value = If(brkValue.Trim() = "", "Not specified", brkValue)
                                        cmdInsert.Parameters("@condition").Value = $"{breakdownColumnName}={DataUtility.SQLString(brkValue)}"
                                        cmdInsert.Parameters("@DefaultValues").Value = String.Format("{0}={1};Reference={1}", breakdownColumnName, brkValue)
                                        cmdInsert.Parameters("@TreeID").Value = treeID
                                        ' As in the article version, TreeID advances only for rows
                                        ' actually inserted, keeping new IDs consecutive.
                                        If cmdInsert.ExecuteNonQuery() > 0 Then
                                            treeID += 1
                                        End If
                                    Next
                                End Using
                            End If

                            ' Commits the optional delete and the inserts together; any failure
                            ' before this line leaves them uncommitted.
                            tsc.Complete()

                        End Using
                    End Using
                End If
            End Using
        Finally
            _waitingBar.EndBlock("PAD")
        End Try
    End Sub

#End Region

End Class
End Namespace
