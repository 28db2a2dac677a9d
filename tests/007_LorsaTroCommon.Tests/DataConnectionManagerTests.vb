Imports System.Data
Imports System.Data.Common
Imports LorsaTro.Data

''' <summary>
''' ConnectionManager on one provider: the same cases run on a SQLite file and on the PostgreSQL
''' server that stands in for the PM database.
''' </summary>
Public MustInherit Class DataConnectionManagerTests

    ''' <summary>
    ''' Each subclass returns one ConnectionManager for each test instance. Every test creates its
    ''' tables on it, so each provider must start from an empty database.
    ''' </summary>
    Protected MustOverride ReadOnly Property ConMgr As ConnectionManager

    <Fact>
    Public Sub TableIsWrittenAndReadBackEveryWay()
        Dim cm = ConMgr
        cm.ExecuteNonQuery("CREATE TABLE items (id integer PRIMARY KEY, name varchar(50), price float, created timestamp)")
        Using cmd = cm.CreateCommand("INSERT INTO items (id, name, price, created) VALUES (@id, @name, @price, @created)")
            cm.AddParameter(cmd, "@id", DbType.Int32, 1)
            ' This overload takes a size, 50, which matches varchar(50). The apostrophe in the
            ' value checks that parameters carry quotes through unchanged.
            cm.AddParameter(cmd, "@name", DbType.String, 50, "O'Neil")
            ' The name has no "@" and the size argument is left out. The later reads of price, 2.5
            ' and then 7.0, need AddParameter to bind it to @price anyway.
            cm.AddParameter(cmd, "price", DbType.Double, , 2.5)
            cm.AddParameter(cmd, "@created", DbType.DateTime, #2024-03-01 10:00:00#)
            Assert.Equal(1, cmd.ExecuteNonQuery())
            ' The same command runs again with only id and name changed, so price and created keep
            ' their first values. The table then holds ids 1 and 2.
            cm.UpdateParameterValue(cmd, "id", 2)
            cm.UpdateParameterValue(cmd, "name", "Two")
            cmd.ExecuteNonQuery()
        End Using

        Using reader = cm.GetDataReader("SELECT id, name FROM items ORDER BY id")
            Assert.True(reader.Read())
            Assert.Equal("O'Neil", reader.GetString(1))
            ' The column is asked for in upper case but named in lower case, so the reader check
            ' must ignore case. TableExists("ITEMS") below does the same for tables.
            Assert.True(cm.ColumnExists(reader, "NAME"))
        End Using
        Assert.Equal(2, cm.GetDataTable("SELECT * FROM items").Rows.Count)
        Assert.Equal("Two", cm.GetDataTable2("SELECT name FROM items WHERE id = 2").Rows(0)(0))
        ' SQLString must turn O'Neil into a literal that matches the stored value. Otherwise the
        ' WHERE matches nothing and CDbl fails on the result.
        Assert.Equal(2.5, CDbl(cm.ExecuteScalar("SELECT price FROM items WHERE name = " & cm.SQLString("O'Neil"))))
        ' When no row comes back, GetScalarValue gives Nothing. ExecuteScalar on a row holding
        ' NULL gives DBNull, as the next line shows.
        Assert.Null(cm.GetScalarValue("SELECT name FROM items WHERE id = 9"))
        Assert.IsType(Of DBNull)(cm.ExecuteScalar("SELECT NULL"))
        Assert.True(cm.TableExists("ITEMS"))
        Assert.False(cm.TableExists("nothing_here"))
        Assert.True(cm.ColumnExists("items", "price"))
        Assert.False(cm.ColumnExists("items", "cost"))

        ' The adapter's changes are written by the command builder.
        Using adapter = cm.CreateDataAdapter("SELECT id, name, price FROM items ORDER BY id")
            ' The builder must stay alive until Update has run, because it supplies the INSERT,
            ' UPDATE and DELETE commands the adapter sends.
            Using builder = cm.CreateCommandBuilder(adapter)
                Dim table As New DataTable()
                adapter.Fill(table)
                table.Rows(0)("price") = 7.0
                table.Rows.Add(3, "Three", 1.0)
                ' After the Add the rows are ids 1, 2 and 3. Index 1 is therefore id 2, a filled
                ' row, not the new one.
                table.Rows(1).Delete()
                adapter.Update(table)
            End Using
        End Using
        Assert.Equal(7.0, CDbl(cm.ExecuteScalar("SELECT price FROM items WHERE id = 1")))
        ' Traced through: id 1 is kept with price 7.0, id 2 is deleted and id 3 is added, so the
        ' joined ids are "1,3".
        Assert.Equal("1,3", String.Join(",", cm.GetDataTableFromAdapter("SELECT id FROM items ORDER BY id").Rows.Cast(Of DataRow)().Select(Function(r) r(0).ToString())))
    End Sub

    <Fact>
    Public Sub SharedInstanceKeepsItsTransactionAndSurvivesUsing()
        Dim cm = ConMgr
        cm.ExecuteNonQuery("CREATE TABLE counters (name varchar(20), n integer)")
        ' Using on the manager itself disposes it at End Using. The test expects Dispose to close
        ' the connection while leaving the instance usable.
        Using shared1 = cm
            shared1.OpenConnection()
            Using tran = shared1.BeginTransaction()
                ' Made without a transaction, the command takes the pending one.
                Using cmd = shared1.CreateCommand("INSERT INTO counters VALUES ('a', 1)")
                    ' CreateCommand gets no transaction here. The Same assertion shows it takes
                    ' the one BeginTransaction started.
                    Assert.Same(tran, cmd.Transaction)
                    cmd.ExecuteNonQuery()
                End Using
                ' A nested Using of the same instance leaves the connection and transaction alone.
                Using nested = cm
                    ' Disposing the same instance while the outer Using and the transaction are
                    ' open must close neither. Otherwise the count and the Rollback below would
                    ' fail.
                    nested.OpenConnection()
                End Using
                Assert.Equal(ConnectionState.Open, cm.Connection.State)
                ' The count runs inside the open transaction, so it sees the uncommitted row and
                ' returns 1.
                Assert.Equal(1L, CLng(cm.ExecuteScalar("SELECT COUNT(*) FROM counters")))
                tran.Rollback()
            End Using
            ' Once the transaction ends by Rollback, the manager's Transaction property is
            ' cleared.
            Assert.Null(cm.Transaction)
        End Using
        ' Row 'a' was rolled back, so the count taken after reopening is 0.
        Assert.Equal(ConnectionState.Closed, cm.Connection.State)
        ' After Dispose the instance opens again on demand.
        Assert.Equal(0L, CLng(cm.ExecuteScalar("SELECT COUNT(*) FROM counters")))

        ' The returned transaction is ignored. Statements sent through the manager run inside it
        ' until Commit, which also clears Transaction.
        cm.BeginTransaction()
        cm.ExecuteNonQuery("INSERT INTO counters VALUES ('b', 2)")
        cm.Commit()
        Assert.Null(cm.Transaction)
        ' The scope is disposed without being completed, so the insert of 'c' is expected to be
        ' undone. Only 'b' remains, and the final scalar returns it.
        Using scope = cm.BeginTranScope()
            cm.ExecuteNonQuery("INSERT INTO counters VALUES ('c', 3)")
        End Using
        Assert.Equal("b", cm.ExecuteScalar("SELECT name FROM counters"))
        cm.CloseConnection(True)
    End Sub

    <Fact>
    Public Sub DialectMembersGiveSqlTheProviderRuns()
        Dim cm = ConMgr
        ' GetDateFncName gives the provider's expression for the current time. The result only has
        ' to fall within five minutes of the local clock.
        Dim now = CDate(cm.ExecuteScalar("SELECT " & cm.GetDateFncName()))
        Assert.InRange(now, Date.Now.AddMinutes(-5), Date.Now.AddMinutes(5))
        ' IsNullFncName names a two-argument function that returns the second argument when the
        ' first is NULL, so the call yields "x".
        Assert.Equal("x", cm.ExecuteScalar(String.Format("SELECT {0}(NULL, 'x')", cm.IsNullFncName())))
        ' SQLEmptyString is SQL text, not a value. Selected alone, it must come back as an empty
        ' string rather than DBNull.
        Assert.Equal("", cm.ExecuteScalar("SELECT " & cm.SQLEmptyString))

        ' IDColName and SQLDataType supply provider-specific column text, so one CREATE TABLE runs
        ' on either provider.
        cm.ExecuteNonQuery(String.Format("CREATE TABLE Environ ({0} {1}, ID varchar(60), BinaryData {2})", cm.IDColName, cm.SQLDataType("int primary key"), cm.SQLDataType("blob")))
        Using cmd = cm.CreateCommand("INSERT INTO Environ (ID, BinaryData) VALUES (@ID, @Data)")
            cmd.Parameters.Add(cm.CreateParameter("ID", "first"))
            ' The first parameter is named bare, and this one goes through GetParameterName. Both
            ' must bind to @ID and @Data in the text.
            cmd.Parameters.Add(cm.CreateParameter(cm.GetParameterName("Data"), New Byte() {1, 2}))
            cmd.ExecuteNonQuery()
        End Using
        ' LastInsertIDFncName gives an expression for the id just generated in Environ. It is read
        ' on the same manager straight after the insert.
        Dim id = CLng(cm.ExecuteScalar("SELECT " & cm.LastInsertIDFncName("Environ")))
        Assert.Equal(id, CLng(cm.ExecuteScalar(cm.GetSelectCommandText("Environ", cm.IDColName, "ID = 'first'", "ID", Nothing, 1))))
        ' GetAlias quotes an alias that contains a space. The DataTable column then carries the
        ' plain name "The Id".
        Assert.Equal("first", cm.GetDataTable(cm.CreateSelectQuery("ID AS " & cm.GetAlias("The Id"), "Environ", "")).Rows(0)("The Id"))

        Using cmd = cm.CreateCommand()
            cm.CreateIndex("IX_Environ_ID", "Environ", "ID", True, cmd)
            cm.DropIndexIfExists("IX_Environ_ID", "Environ", cmd)
            ' The second drop finds no index and must pass without error. The repeated view drop
            ' below checks the same thing.
            cm.DropIndexIfExists("IX_Environ_ID", "Environ", cmd)
        End Using
        cm.CreateView("EnvironView", "SELECT ID FROM Environ", True)
        ' With the last argument True, an existing view is replaced, which is why the second,
        ' two-column definition succeeds.
        cm.CreateView("EnvironView", "SELECT ID, BinaryData FROM Environ", True)
        Assert.Equal(1L, CLng(cm.ExecuteScalar("SELECT COUNT(*) FROM EnvironView")))
        cm.DropViewIfExists("EnvironView")
        cm.DropViewIfExists("EnvironView")
        cm.AnalyzeDatabase()
        cm.VacuumDatabase()

        ' Dates are stored as Julian day numbers.
        Dim day = #2023-05-17 06:00:00#
        ' 2415020.5 is the Julian day at the midnight that starts 1 January 1900. A time of day
        ' adds its fraction, so 06:00 adds 0.25.
        Assert.Equal(2415020.5, cm.ToDbDateAsNumber(#1900-01-01#))
        ' The number is written with the invariant culture, so the SQL always has a dot as the
        ' decimal separator. ToDateTime turns the returned number back into the same date.
        Assert.Equal(day, cm.ToDateTime(cm.ExecuteScalar("SELECT " & cm.ToDbDateAsNumber(day).ToString(Globalization.CultureInfo.InvariantCulture))))
        ' Surrounding quotes are stripped before parsing. Empty text gives Date.MinValue, and text
        ' that is not a date throws FormatException.
        Assert.Equal(#2001-02-03#, cm.ToDateTime("'2001-02-03'", False))
        Assert.Equal(Date.MinValue, cm.ToDateTime("", False))
        Assert.Throws(Of FormatException)(Function() cm.ToDateTime("getdate()"))
    End Sub

    <Fact>
    Public Sub ReadOnlyCheckWritesNothing()
        Dim cm = ConMgr
        cm.ExecuteNonQuery("CREATE TABLE SettingsTable (VariableName varchar(25))")
        cm.ReadOnlyCheckTableName = "SettingsTable"
        cm.ReadOnlyCheckColumnName = "VariableName"
        Assert.False(cm.IsReadOnly())
        Assert.True(cm.IsUpgradeable())
        ' The read-only and upgrade checks leave no transaction open on the manager.
        Assert.Null(cm.Transaction)
        cm.ReadOnlyCheckTableName = "NoSuchTable"
        ' Pointing the check at a missing table makes the database report as read-only.
        Assert.True(cm.IsReadOnly())
    End Sub

End Class

Public Class DataSQLiteTests
    Inherits DataConnectionManagerTests
    Implements IDisposable

    ''' <summary>
    ''' A GUID in "N" form gives each test instance its own file, which Dispose deletes.
    ''' </summary>
    Private ReadOnly _file As String = IO.Path.Combine(IO.Path.GetTempPath(), "DataTests_" & Guid.NewGuid().ToString("N") & ".qdb")
    Private ReadOnly _conMgr As New ConnectionManager(EProvider.ACCESS, _file, "", "", "", False)

    Protected Overrides ReadOnly Property ConMgr As ConnectionManager
        Get
            Return _conMgr
        End Get
    End Property

    <Fact>
    Public Sub LocalFileOpensAsSQLite()
        ' The manager was built with EProvider.ACCESS on a file path, and the test expects it to
        ' report SOSQLLite. A manager wrapping an open connection reports SQLite instead.
        Assert.Equal(EProvider.SOSQLLite, _conMgr.Provider)
        Assert.True(_conMgr.IsFileDatabase)
        _conMgr.OpenConnection()
        ' The file exists only after OpenConnection, so the first open creates it.
        Assert.True(IO.File.Exists(_file))
        Assert.Equal(IO.Path.GetFileName(_file), _conMgr.DatabaseName)
        Assert.Equal(EProvider.SQLite, New ConnectionManager(EProvider.SQLITE, _conMgr.Connection).Provider)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The connection is closed before the file is deleted, so no open handle remains on it.
        _conMgr.CloseConnection(True)
        IO.File.Delete(_file)
    End Sub

End Class

''' <summary>
''' Each test gets a database of its own on the server that .ci/pg-start starts (role pm/pm).
''' </summary>
Public Class DataPgSQLTests
    Inherits DataConnectionManagerTests
    Implements IDisposable

    Private Const Server As String = "127.0.0.1"
    ''' <summary>
    ''' xUnit builds a new class instance for each test, so each test gets a database with a fresh
    ''' name.
    ''' </summary>
    Private ReadOnly _database As String = "data_tests_" & Guid.NewGuid().ToString("N")
    Private ReadOnly _admin As New ConnectionManager(EProvider.PgSQL, Server, "pm_test", "pm", "pm", False)
    Private ReadOnly _conMgr As ConnectionManager

    Public Sub New()
        ' The test database is created from the admin connection to pm_test, and it must exist
        ' before _conMgr connects to it.
        _admin.CreateDatabase(_database)
        _conMgr = New ConnectionManager(EProvider.PgSQL, Server, _database, "pm", "pm", False)
        ' What the PgSQL schema scripts define for the T-SQL functions used here.
        _conMgr.ExecuteNonQuery("CREATE FUNCTION getdate() RETURNS timestamp AS 'SELECT localtimestamp' LANGUAGE sql;" &
            "CREATE FUNCTION isnull(anyelement, anyelement) RETURNS anyelement AS 'SELECT coalesce($1, $2)' LANGUAGE sql;" &
            "CREATE FUNCTION datediff(part text, a timestamp, b timestamp) RETURNS integer AS $$ SELECT CASE lower(part)" &
            " WHEN 'day' THEN b::date - a::date" &
            " WHEN 'minute' THEN ((extract(epoch FROM date_trunc('minute', b)) - extract(epoch FROM date_trunc('minute', a))) / 60)::integer END $$ LANGUAGE sql")
    End Sub

    Protected Overrides ReadOnly Property ConMgr As ConnectionManager
        Get
            Return _conMgr
        End Get
    End Property

    <Fact>
    Public Sub PMTransactSqlRunsUnchanged()
        Assert.Equal("PgSQL", _conMgr.Provider.ToString())
        Assert.True(_admin.DatabaseExists(_database))
        Dim cm = _conMgr
        cm.ExecuteNonQuery("CREATE TABLE eucc_projects (id serial PRIMARY KEY, pid integer, calculationworkbook bytea, filechecksum varchar(50), status integer, editing_date_time timestamp, being_edited_by varchar(50));" &
            "CREATE TABLE eucc_projects_bu (bu_id integer, pid integer, inputworkbook bytea, filechecksum varchar(50), status integer);" &
            "INSERT INTO eucc_projects_bu VALUES (1, 5, '\x01', 'c', 2), (1, 6, NULL, NULL, 0);" &
            "CREATE TABLE PMNumberSeq (id serial PRIMARY KEY, made timestamp DEFAULT getdate())")
        ' UCC.vb, creating the project's row once.
        For Each pid In {5, 5, 6}
            ' The NOT EXISTS guard turns the second pid 5 into a no-op. That leaves one row for
            ' pid 5 and one for pid 6, each holding the empty 0x workbook.
            Using cmd As DbCommand = cm.CreateCommand("insert into eucc_projects (pid,calculationworkbook,status) select @pid, 0x, 0 where not exists(select * from eucc_projects where pid = @pid)", cm.Transaction)
                cm.AddParameter(cmd, "@pid", DbType.Int32, pid)
                cmd.ExecuteNonQuery()
            End Using
        Next
        ' The pid 6 workbook is still empty, so no row passes <> 0x and the result is Nothing.
        Assert.Null(cm.ExecuteScalar("select id from eucc_projects where calculationworkbook <> 0x and pid = " & 6))
        ' The bracketed, mixed-case name refers to the same table. 0x0A0b is the byte pair 10, 11
        ' that is checked later.
        cm.ExecuteNonQuery("UPDATE [eUCC_projects] SET calculationworkbook = 0x0A0b, filechecksum = 'c', editing_date_time = getdate() WHERE pid = 5")
        ' PMApplication.CopyUCCWorkbooks: two UPDATE FROM joins.
        Using cmd As DbCommand = cm.CreateCommand("
update uccp_dest
set uccp_dest.calculationworkbook = uccp_source.calculationworkbook, uccp_dest.filechecksum = uccp_source.filechecksum, uccp_dest.status = uccp_source.status
from eucc_projects uccp_dest join eucc_projects uccp_source on uccp_dest.pid = @destPID and uccp_source.pid = @sourcePID

update uccp_dest
set uccp_dest.inputworkbook = uccp_source.inputworkbook, uccp_dest.filechecksum = uccp_source.filechecksum, uccp_dest.status = uccp_source.status
from eucc_projects_bu uccp_dest join eucc_projects_bu uccp_source on uccp_dest.bu_id = uccp_source.bu_id
where uccp_dest.pid = @destPID and uccp_source.pid = @sourcePID
")
            cm.AddParameter(cmd, "@sourcePID", DbType.Int32, 5)
            cm.AddParameter(cmd, "@destPID", DbType.Int32, 6)
            ' Parameters bind by name, not by order. Each UPDATE changes one row: project pid 6
            ' takes pid 5's values, and bu_id 1 for pid 6 does the same, giving 2.
            Assert.Equal(2, cmd.ExecuteNonQuery())
        End Using
        Assert.Equal(New Byte() {10, 11}, cm.ExecuteScalar("select calculationworkbook from eucc_projects where calculationworkbook <> 0x and pid = " & 6))
        Assert.Equal("c", cm.ExecuteScalar("select filechecksum from eucc_projects_bu where pid = 6"))
        ' PMDescriptor.getDeleteRequest.
        cm.ExecuteNonQuery("DELETE FROM eucc_projects where pid = 6; if object_id('dbo.eucc_projects_bu') is not null DELETE FROM eucc_projects_bu where pid = 6;")
        Assert.Equal(1L, CLng(cm.ExecuteScalar("SELECT COUNT(*) FROM eucc_projects_bu")))
        ' PMDescriptor.ImportList: update, or insert when no row was updated.
        For Each status In {3, 4}
            ' On the first pass, status 3, no row has bu_id 2, so @@rowcount is 0 and a row is
            ' inserted with pid = max(pid) = 5. The second pass updates that row to 4, giving "4
            ' 5".
            Using cmd As DbCommand = cm.CreateCommand("UPDATE eucc_projects_bu SET status = @status WHERE bu_id = @bu_id" & vbNewLine & "if @@rowcount = 0" & vbNewLine & "INSERT INTO eucc_projects_bu ( bu_id, pid, status) VALUES ( @bu_id, isnull((select max(pid) from eucc_projects), 0), @status)")
                cm.AddParameter(cmd, "@bu_id", DbType.Int32, 2)
                cm.AddParameter(cmd, "@status", DbType.Int32, status)
                cmd.ExecuteNonQuery()
            End Using
        Next
        Assert.Equal("4 5", String.Join(" ", cm.GetDataTable("SELECT status, pid FROM eucc_projects_bu WHERE bu_id = 2").Rows(0).ItemArray))
        ' UCC.vb, reading the editing lock.
        Using dr = cm.GetDataReader(String.Format("SELECT being_edited_by, editing_date_time, case when {1}(minute,editing_date_time,{2}) > 6 then 0 else 1 end as IsLocked FROM eUCC_projects WHERE pid = {0}", 5, cm.GetDateDiffFncName(), cm.GetDateFncName()))
            Assert.True(dr.Read())
            Assert.Equal(1, CInt(dr("IsLocked")))
        End Using
        ' PMNumber.vb, taking the next number.
        Assert.Equal(1, CInt(cm.ExecuteScalar("insert into PMNumberSeq default values; select scope_identity()", Nothing)))
        Assert.Equal(2, CInt(cm.ExecuteScalar("insert into PMNumberSeq default values; SELECT @@IDENTITY as ID")))
        ' TOP in a statement and in a subquery; literals stay as they are.
        Assert.Equal(1L, CLng(cm.ExecuteScalar("SELECT TOP 1 id FROM PMNumberSeq with (updlock) ORDER BY id")))
        ' TOP (5) inside the subquery covers both rows, so the count is 2. The next line shows
        ' that TOP, brackets and 0x inside a string literal are left as they are.
        Assert.Equal(2L, CLng(cm.ExecuteScalar("SELECT COUNT(*) FROM PMNumberSeq WHERE id IN (SELECT TOP (5) id FROM PMNumberSeq)")))
        Assert.Equal("[x] 0x1 TOP 1", cm.ExecuteScalar("SELECT '[x] 0x1 TOP 1'"))
        ' PMControl.FilterCondition lowers the typed text: LIKE ignores case, as on SQL Server.
        Assert.Equal("c", cm.ExecuteScalar("SELECT filechecksum FROM eucc_projects WHERE filechecksum LIKE 'C%'"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _conMgr.CloseConnection(True)
        ' Pooled connections keep sessions open on the test database. Clearing the pools, plus
        ' WITH (FORCE) for any session left over, lets the DROP succeed.
        Npgsql.NpgsqlConnection.ClearAllPools()
        _admin.ExecuteNonQuery("DROP DATABASE " & _database & " WITH (FORCE)")
        _admin.CloseConnection(True)
    End Sub

End Class
