Imports System.Data.Common
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Transactions

Namespace Global.LorsaTro.Data

    ''' <summary>
    ''' One database connection and its pending transaction, for every provider. A single instance
    ''' is shared and used in Using blocks and after them: Dispose closes the connection only, and
    ''' every member reopens it on demand. Commands made while a transaction is pending take it.
    ''' The callers write T-SQL; for PostgreSQL, GetCommandText adapts what no SQL function can.
    ''' </summary>
    Public Class ConnectionManager
        Implements IDisposable

        Private _provider As EProvider
        Private _server As String
        Private _database As String
        Private _login As String
        Private _password As String
        Private _windowsAuth As Boolean
        Private _connection As DbConnection
        Private _ownsConnection As Boolean = True
        Private _transaction As DbTransaction
        Private _attached As Boolean

        Public Property ReadOnlyCheckTableName As String = ""
        Public Property ReadOnlyCheckColumnName As String = ""
        ''' <summary>
        ''' Values of a condition that the program keeps and builds into later SQL (the current
        ''' filter), by parameter name: a command gets those that its text names, or all of them when
        ''' it is made without text.
        ''' </summary>
        Public ReadOnly Property FilterParameters As New Dictionary(Of String, Object)

        ''' <summary>
        ''' For the file providers (SQLite, Access, Jet4, EXCEL) server is the file path.
        ''' </summary>
        Public Sub New(provider As EProvider, server As String, database As String, login As String, password As String, windowsAuth As Boolean)
            _provider = provider
            _server = server
            _database = database
            _login = login
            _password = password
            _windowsAuth = windowsAuth
            If _provider = EProvider.Access Then
                Select Case Path.GetExtension(server).ToLowerInvariant()
                    Case ".mdb", ".accdb"
                    Case ".xls", ".xlsx", ".xlsm"
                        _provider = EProvider.EXCEL
                    Case Else
                        _provider = EProvider.SQLite
                End Select
            End If
        End Sub

        Public Sub New(provider As EProvider, fileName As String)
            Me.New(provider, fileName, "", "", "", False)
        End Sub

        ''' <summary>
        ''' A remote database path's provider name: OracleServer, ProviderRemoteDatabaseServer
        ''' (SQL Server) or an EProvider name.
        ''' </summary>
        Public Sub New(providerName As String, server As String, proxy As String, database As String, login As String, password As String, windowsAuth As Boolean)
            Me.New(ProviderFromName(providerName), server, database, login, password, windowsAuth)
        End Sub

        ''' <summary>
        ''' Works on a connection that its owner opens and closes.
        ''' </summary>
        Public Sub New(provider As EProvider, connection As DbConnection)
            Me.New(provider, connection.DataSource, connection.Database, "", "", False)
            _connection = connection
            _ownsConnection = False
        End Sub

        Private Shared Function ProviderFromName(providerName As String) As EProvider
            Dim provider As EProvider
            If providerName = "OracleServer" Then Return EProvider.Oracle
            If [Enum].TryParse(providerName, True, provider) Then Return provider
            Return EProvider.SQLSERVER
        End Function

        Public ReadOnly Property Provider As EProvider
            Get
                Return _provider
            End Get
        End Property

        Public ReadOnly Property IsFileDatabase As Boolean
            Get
                Return _provider = EProvider.SQLite OrElse _provider = EProvider.Access OrElse _provider = EProvider.Jet4 OrElse _provider = EProvider.EXCEL
            End Get
        End Property

        Private ReadOnly Property IsSqlServer As Boolean
            Get
                Return _provider = EProvider.SQLSERVER OrElse _provider = EProvider.Azure
            End Get
        End Property

        Private ReadOnly Property Factory As DbProviderFactory
            Get
                Select Case _provider
                    Case EProvider.PgSQL : Return Npgsql.NpgsqlFactory.Instance
                    Case EProvider.SQLite : Return System.Data.SQLite.SQLiteFactory.Instance
                    Case EProvider.Access, EProvider.Jet4, EProvider.EXCEL : Return OleDb.OleDbFactory.Instance
                    Case EProvider.Oracle : Return System.Data.OracleClient.OracleClientFactory.Instance
                    Case EProvider.MySql : Return Odbc.OdbcFactory.Instance
                    Case Else : Return SqlClient.SqlClientFactory.Instance
                End Select
            End Get
        End Property

        Private Function ConnectionString() As String
            Dim file As String = _server
            ' The native SQLite library sees the path as it is: it gets this system's separators.
            If IsFileDatabase AndAlso Path.DirectorySeparatorChar = "/"c Then file = file.Replace("\"c, "/"c)
            Select Case _provider
                Case EProvider.SQLite
                    Return "Data Source=" & file & ";Pooling=False"
                Case EProvider.Access, EProvider.Jet4
                    Return "Provider=" & If(file.ToLowerInvariant().EndsWith(".accdb"), "Microsoft.ACE.OLEDB.12.0", "Microsoft.Jet.OLEDB.4.0") & ";Data Source=" & file
                Case EProvider.EXCEL
                    Return "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & file & ";Extended Properties=""Excel 12.0;HDR=YES"""
                Case EProvider.PgSQL
                    ' A port follows the host after ":" or ",", as SQL Server writes it.
                    Dim parts As String() = _server.Split(":"c, ","c)
                    Return "Host=" & parts(0) & If(parts.Length > 1, ";Port=" & parts(1), "") & ";Database=" & _database &
                        If(_windowsAuth, ";Integrated Security=True", ";Username=" & _login & ";Password=" & _password)
                Case EProvider.Oracle
                    Return "Data Source=" & _server & If(String.IsNullOrEmpty(_database), "", "/" & _database) & ";User Id=" & _login & ";Password=" & _password
                Case EProvider.MySql
                    Return "Driver={MySQL ODBC 8.0 Unicode Driver};Server=" & _server & ";Database=" & _database & ";User=" & _login & ";Password=" & _password
                Case Else
                    Return "Data Source=" & _server & If(String.IsNullOrEmpty(_database), "", ";Initial Catalog=" & _database) &
                        If(_windowsAuth, ";Integrated Security=True", ";User ID=" & _login & ";Password=" & _password)
            End Select
        End Function

#Region "Connection and transactions"

        Public ReadOnly Property Connection As DbConnection
            Get
                If _connection Is Nothing Then
                    _connection = Factory.CreateConnection()
                    _connection.ConnectionString = ConnectionString()
                End If
                Return _connection
            End Get
        End Property

        ''' <summary>
        ''' Points a file database at another file and opens it; the current connection is closed.
        ''' </summary>
        Public Function CreateConnection(fileName As String) As DbConnection
            CloseConnection(True)
            _server = fileName
            _connection = Nothing
            _ownsConnection = True
            OpenConnection()
            Return Connection
        End Function

        ''' <summary>
        ''' Opens the connection unless it is open.
        ''' </summary>
        Public Sub OpenConnection()
            If Connection.State = ConnectionState.Open Then Return
            If Connection.State <> ConnectionState.Closed Then Connection.Close()
            Try
                Connection.Open()
            Catch ex As Exception
                Throw New DatabaseNotAccessibleException(String.Format("The database {0} {1} is not accessible: {2}", _server, _database, ex.Message), ex)
            End Try
        End Sub

        ''' <summary>
        ''' Closes the connection. While a transaction is pending it stays open, unless force is
        ''' set: then the transaction is rolled back. Inside a transaction scope it stays open too
        ''' (unless forced): opened again, it would join the scope a second time. So it does while
        ''' it holds an attached SQLite database, which lives as long as the connection.
        ''' </summary>
        Public Sub CloseConnection(Optional force As Boolean = False)
            If _connection Is Nothing OrElse Not _ownsConnection Then Return
            If Not force AndAlso (_attached OrElse System.Transactions.Transaction.Current IsNot Nothing) Then Return
            _attached = False
            If Transaction IsNot Nothing Then
                If Not force Then Return
                DataUtility.SafeTranRollback(_transaction)
                _transaction = Nothing
            End If
            _connection.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            CloseConnection(False)
        End Sub

        ''' <summary>
        ''' The pending transaction begun by BeginTransaction, or Nothing once it is committed,
        ''' rolled back or disposed.
        ''' </summary>
        Public ReadOnly Property Transaction As DbTransaction
            Get
                ' A finished transaction has no connection; SQLite's throws once it is disposed.
                Try
                    If _transaction IsNot Nothing AndAlso _transaction.Connection Is Nothing Then _transaction = Nothing
                Catch ex As ObjectDisposedException
                    _transaction = Nothing
                End Try
                Return _transaction
            End Get
        End Property

        Public Function BeginTransaction() As DbTransaction
            OpenConnection()
            _transaction = Connection.BeginTransaction()
            Return _transaction
        End Function

        Public Sub Commit()
            If Transaction IsNot Nothing Then _transaction.Commit()
            _transaction = Nothing
        End Sub

        ''' <summary>
        ''' A transaction scope that the open connection joins.
        ''' </summary>
        Public Function BeginTranScope() As TransactionScope
            Dim scope As New TransactionScope()
            If Connection.State = ConnectionState.Open Then
                Connection.EnlistTransaction(System.Transactions.Transaction.Current)
            Else
                OpenConnection()
            End If
            Return scope
        End Function

#End Region

#Region "Commands and parameters"

        ''' <summary>
        ''' A command on the open connection, in tran or else in the pending transaction. Its text
        ''' goes through GetCommandText.
        ''' </summary>
        Public Function CreateCommand(Optional sql As String = "", Optional tran As DbTransaction = Nothing) As DbCommand
            OpenConnection()
            Dim cmd As DbCommand = Connection.CreateCommand()
            cmd.CommandText = GetCommandText(sql)
            cmd.Transaction = If(tran, Transaction)
            For Each kept In FilterParameters.Where(Function(p) sql = "" OrElse Regex.IsMatch(sql, Regex.Escape(p.Key) & "(?!\w)"))
                cmd.Parameters.Add(CreateParameter(kept.Key, kept.Value))
            Next
            Return cmd
        End Function

        ''' <summary>
        ''' The SQL as the provider runs it. T-SQL stays as written, but for PostgreSQL the forms
        ''' that no function of the schema can serve are rewritten outside literals: IF OBJECT_ID,
        ''' the IF @@ROWCOUNT = 0 upsert, UPDATE FROM JOIN, [name] quoting, 0x binary literals,
        ''' @@IDENTITY and scope_identity(), the unquoted date part of DATEDIFF-like calls, table
        ''' hints, [_] in LIKE and TOP n (as LIMIT n).
        ''' </summary>
        Public Function GetCommandText(sql As String) As String
            ' SQLite opens an attached file itself: its path gets this system's separators, as in
            ' ConnectionString.
            If _provider = EProvider.SQLite AndAlso sql IsNot Nothing AndAlso sql.StartsWith("ATTACH ", StringComparison.OrdinalIgnoreCase) Then
                _attached = True
                If Path.DirectorySeparatorChar = "/"c Then Return sql.Replace("\"c, "/"c)
            End If
            If _provider <> EProvider.PgSQL OrElse String.IsNullOrEmpty(sql) Then Return sql
            ' Literals are set aside as numbered marks and put back at the end.
            Dim literals As New List(Of String)
            sql = Regex.Replace(sql, "'(?:[^']|'')*'|""(?:[^""])*""", Function(m)
                                                                       literals.Add(m.Value)
                                                                       Return ChrW(1) & (literals.Count - 1).ToString() & ChrW(2)
                                                                   End Function)
            ' IF OBJECT_ID('t') IS NOT NULL stmt: the schema has every table.
            sql = Regex.Replace(sql, "\bif\s+object_id\s*\(\s*\x01\d+\x02\s*\)\s+is\s+not\s+null\s+", "", RegexOptions.IgnoreCase)
            ' UPDATE ... IF @@ROWCOUNT = 0 INSERT ... VALUES (...): the insert runs when the update found no row.
            sql = Regex.Replace(sql, "\A\s*(update\b.+?)\s+if\s+@@rowcount\s*=\s*0\s+(insert\s+into\s+\w+\s*\([^)]*\))\s*values\s*\((.*)\)\s*;?\s*\z",
                                "WITH upd AS ($1 RETURNING 1) $2 SELECT $3 WHERE NOT EXISTS (SELECT 1 FROM upd)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            ' UPDATE a SET a.c = b.c FROM t a JOIN u b ON cond [WHERE w], each ended by ";".
            sql = Regex.Replace(sql, "\bupdate\s+(\w+)\s+set\s+(.+?)\s+from\s+(\w+)\s+\1\s+(?:inner\s+)?join\s+(\w+)\s+(\w+)\s+on\s+(.+?)(?:\s+where\s+(.+?))?\s*(?=;|\bupdate\b|\binsert\b|\bdelete\b|\z)",
                                Function(m) "update " & m.Groups(3).Value & " AS " & m.Groups(1).Value & " set " &
                                    Regex.Replace(m.Groups(2).Value, "(^|,)\s*" & m.Groups(1).Value & "\.(\w+)\s*=", "$1 $2 =") &
                                    " from " & m.Groups(4).Value & " " & m.Groups(5).Value & " where (" & m.Groups(6).Value & ")" &
                                    If(m.Groups(7).Success, " and (" & m.Groups(7).Value & ")", "") & ";",
                                RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            sql = Regex.Replace(sql, "\[([^\]\x01]+)\]", Function(m) """" & m.Groups(1).Value.ToLowerInvariant() & """")
            sql = Regex.Replace(sql, "(?<![\w.])0x([0-9a-f]*)\b", "'\x$1'::bytea", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "@@identity\b|\bscope_identity\s*\(\s*\)", "lastval()", RegexOptions.IgnoreCase)
            ' SQL Server's default collation compares case-insensitively in LIKE.
            sql = Regex.Replace(sql, "\blike\b", "ILIKE", RegexOptions.IgnoreCase)
            ' A wildcard escaped as [_] or [%] in a LIKE pattern is \_ or \% here.
            For Each m As Match In Regex.Matches(sql, "\bILIKE\s*\x01(\d+)\x02")
                Dim i As Integer = CInt(m.Groups(1).Value)
                literals(i) = Regex.Replace(literals(i), "\[([_%])\]", "\$1")
            Next
            sql = Regex.Replace(sql, "\b(datediff|dateadd|datepart|datename)\s*\(\s*([a-z]+)\s*,", "$1('$2',", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\s*\bwith\s*\(\s*(nolock|updlock|rowlock|holdlock|readpast|tablock|xlock)(\s*,\s*\w+)*\s*\)", "", RegexOptions.IgnoreCase)
            Dim top As Match = Regex.Match(sql, "\b(select\s+(?:distinct\s+)?)top\s*(?:\(\s*(\d+)\s*\)|(\d+))\s*", RegexOptions.IgnoreCase)
            While top.Success
                ' LIMIT goes at the end of the statement or subquery that holds the TOP.
                Dim depth As Integer = 0
                Dim pos As Integer = top.Index + top.Length
                While pos < sql.Length AndAlso depth >= 0 AndAlso Not (depth = 0 AndAlso sql(pos) = ";"c)
                    If sql(pos) = "("c Then depth += 1
                    If sql(pos) = ")"c Then depth -= 1
                    pos += 1
                End While
                If depth < 0 Then pos -= 1
                Dim limit As String = " LIMIT " & top.Groups(2).Value & top.Groups(3).Value
                sql = sql.Substring(0, top.Index) & top.Groups(1).Value & sql.Substring(top.Index + top.Length, pos - top.Index - top.Length).TrimEnd() & limit & sql.Substring(pos)
                top = Regex.Match(sql, "\b(select\s+(?:distinct\s+)?)top\s*(?:\(\s*(\d+)\s*\)|(\d+))\s*", RegexOptions.IgnoreCase)
            End While
            Return Regex.Replace(sql, "\x01(\d+)\x02", Function(m) literals(CInt(m.Groups(1).Value)))
        End Function

        Public ReadOnly Property ParameterPrefix As String
            Get
                Select Case _provider
                    Case EProvider.Oracle : Return ":"
                    Case EProvider.Access, EProvider.Jet4, EProvider.EXCEL, EProvider.MySql : Return "?"
                    Case Else : Return "@"
                End Select
            End Get
        End Property

        ''' <summary>
        ''' The name with the provider's prefix in place of any prefix it has.
        ''' </summary>
        Public Function GetParameterName(name As String) As String
            Return ParameterPrefix & name.TrimStart("@"c, ":"c, "?"c)
        End Function

        Public Function CreateParameter(name As String, value As Object) As DbParameter
            Dim param As DbParameter = Factory.CreateParameter()
            param.ParameterName = GetParameterName(name)
            param.Value = If(value, DBNull.Value)
            Return param
        End Function

        Public Function AddParameter(cmd As IDbCommand, name As String, type As DbType, value As Object) As DbParameter
            Return AddParameter(cmd, name, type, 0, value)
        End Function

        Public Function AddParameter(cmd As IDbCommand, name As String, type As DbType, value As Integer) As DbParameter
            Return AddParameter(cmd, name, type, 0, value)
        End Function

        Public Function AddParameter(cmd As IDbCommand, name As String, type As DbType, Optional size As Integer = 0, Optional value As Object = Nothing) As DbParameter
            Dim param As DbParameter = CreateParameter(name, value)
            param.DbType = type
            If size > 0 Then param.Size = size
            cmd.Parameters.Add(param)
            Return param
        End Function

        Public Sub UpdateParameterValue(cmd As IDbCommand, name As String, value As Object)
            CType(cmd.Parameters(GetParameterName(name)), IDataParameter).Value = If(value, DBNull.Value)
        End Sub

        ''' <summary>
        ''' A string value as the provider stores it: Oracle and Excel store an empty string as a
        ''' blank, since they read '' as NULL.
        ''' </summary>
        Public Function ParameterStringValue(value As String) As String
            If String.IsNullOrEmpty(value) AndAlso (_provider = EProvider.Oracle OrElse _provider = EProvider.EXCEL) Then Return " "
            Return If(value, "")
        End Function

#End Region

#Region "Execution"

        Public Function ExecuteNonQuery(sql As String, Optional tran As DbTransaction = Nothing) As Integer
            Using cmd As DbCommand = CreateCommand(sql, tran)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteNonQuery2(sql As String) As Integer
            Return ExecuteNonQuery(sql)
        End Function

        ''' <summary>
        ''' The first column of the first row: Nothing when there is no row, DBNull for NULL.
        ''' </summary>
        Public Function ExecuteScalar(sql As String, Optional tran As DbTransaction = Nothing) As Object
            Using cmd As DbCommand = CreateCommand(sql, tran)
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Public Function GetScalarValue(sql As String, Optional tran As DbTransaction = Nothing) As Object
            Return ExecuteScalar(sql, tran)
        End Function

        Public Function GetDataReader(sql As String, Optional tran As DbTransaction = Nothing) As DbDataReader
            Return CreateCommand(sql, tran).ExecuteReader()
        End Function

        Public Function ExecuteReader(sql As String) As DbDataReader
            Return GetDataReader(sql)
        End Function

        ''' <summary>
        ''' The rows, filled by a data adapter.
        ''' </summary>
        Public Function GetDataTable(sql As String, Optional tran As DbTransaction = Nothing) As DataTable
            Dim table As New DataTable()
            Using adapter As DbDataAdapter = CreateDataAdapter(sql, tran)
                adapter.Fill(table)
            End Using
            Return table
        End Function

        Public Function GetDataTableFromAdapter(sql As String) As DataTable
            Return GetDataTable(sql)
        End Function

        ''' <summary>
        ''' The rows, loaded from a reader.
        ''' </summary>
        Public Function GetDataTable2(sql As String) As DataTable
            Dim table As New DataTable()
            Using reader As DbDataReader = GetDataReader(sql)
                table.Load(reader)
            End Using
            Return table
        End Function

        Public Function CreateDataAdapter(Optional sql As String = "", Optional tran As DbTransaction = Nothing) As DbDataAdapter
            Return CreateDataAdapter(CreateCommand(sql, tran))
        End Function

        Public Function CreateDataAdapter(cmd As DbCommand) As DbDataAdapter
            Dim adapter As DbDataAdapter = Factory.CreateDataAdapter()
            adapter.SelectCommand = cmd
            Return adapter
        End Function

        Public Function CreateDataAdapter2(sql As String) As DbDataAdapter
            Return CreateDataAdapter(sql)
        End Function

        ''' <summary>
        ''' A command builder that makes the insert, update and delete commands of adapter.
        ''' </summary>
        Public Function CreateCommandBuilder(Optional adapter As DbDataAdapter = Nothing) As DbCommandBuilder
            Dim builder As DbCommandBuilder = Factory.CreateCommandBuilder()
            If adapter IsNot Nothing Then builder.DataAdapter = adapter
            Return builder
        End Function

        ''' <summary>
        ''' Runs a script; a line holding only GO ends a batch.
        ''' </summary>
        Public Sub ExecuteSQLFile(script As StreamReader)
            Using script
                For Each batch As String In Regex.Split(script.ReadToEnd(), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    If batch.Trim() <> "" Then ExecuteNonQuery(batch)
                Next
            End Using
        End Sub

#End Region

#Region "Database and schema"

        ''' <summary>
        ''' The file name of a file database, else the server database; setting it moves the
        ''' connection to that database.
        ''' </summary>
        Public Property DatabaseName As String
            Get
                Return If(IsFileDatabase, Path.GetFileName(_server), _database)
            End Get
            Set(value As String)
                _database = value
                If _connection IsNot Nothing AndAlso _connection.State = ConnectionState.Open Then
                    _connection.ChangeDatabase(value)
                ElseIf _connection IsNot Nothing Then
                    _connection.ConnectionString = ConnectionString()
                End If
            End Set
        End Property

        Public Function DatabaseExists(name As String) As Boolean
            Dim sql As String
            Select Case _provider
                Case EProvider.PgSQL : sql = "SELECT COUNT(*) FROM pg_database WHERE datname = {0}"
                Case EProvider.Oracle : sql = "SELECT COUNT(*) FROM all_users WHERE username = UPPER({0})"
                Case Else
                    If IsFileDatabase Then Return File.Exists(_server)
                    sql = "SELECT COUNT(*) FROM sys.databases WHERE name = {0}"
            End Select
            Return CountOf(sql, name) > 0
        End Function

        Public Sub CreateDatabase(name As String, Optional collation As String = "")
            If IsFileDatabase Then Return
            ExecuteNonQuery("CREATE DATABASE " & GetAlias(name) & If(String.IsNullOrEmpty(collation), "", " COLLATE " & collation))
        End Sub

        Public Function TableExists(table As String) As Boolean
            Dim sql As String
            Select Case _provider
                Case EProvider.SQLite : sql = "SELECT COUNT(*) FROM sqlite_master WHERE type = 'table' AND lower(name) = lower({0})"
                Case EProvider.PgSQL : sql = "SELECT COUNT(*) FROM information_schema.tables WHERE table_schema = current_schema() AND lower(table_name) = lower({0})"
                Case EProvider.Oracle : sql = "SELECT COUNT(*) FROM user_tables WHERE table_name = UPPER({0})"
                Case EProvider.Access, EProvider.Jet4, EProvider.EXCEL
                    OpenConnection()
                    Return Connection.GetSchema("Tables", {Nothing, Nothing, table}).Rows.Count > 0
                Case Else : sql = "SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = {0}"
            End Select
            Return CountOf(sql, table) > 0
        End Function

        ''' <summary>
        ''' The count that sql gives, with value as the parameter at its {0}.
        ''' </summary>
        Private Function CountOf(sql As String, value As String) As Integer
            Using cmd As DbCommand = CreateCommand(String.Format(sql, GetParameterName("name")))
                cmd.Parameters.Add(CreateParameter("name", value))
                Return CInt(cmd.ExecuteScalar())
            End Using
        End Function

        Public Function ColumnExists(table As String, column As String) As Boolean
            Using data As DataTable = GetDataTable(CreateSelectQuery("*", table, "WHERE 1 = 0"))
                Return data.Columns.Contains(column)
            End Using
        End Function

        Public Function ColumnExists(reader As IDataRecord, column As String) As Boolean
            For i As Integer = 0 To reader.FieldCount - 1
                If String.Equals(reader.GetName(i), column, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' True when the file is read-only, or when the table ReadOnlyCheckTableName cannot be
        ''' written.
        ''' </summary>
        Public Function IsReadOnly() As Boolean
            If IsFileDatabase AndAlso File.Exists(_server) AndAlso (File.GetAttributes(_server) And FileAttributes.ReadOnly) <> 0 Then Return True
            If String.IsNullOrEmpty(ReadOnlyCheckTableName) OrElse String.IsNullOrEmpty(ReadOnlyCheckColumnName) Then Return False
            Dim tran As DbTransaction = Nothing
            Try
                ' Inside a transaction scope the test runs in the scope's transaction: rolling back one of
                ' its own would roll back the scope's work too.
                If Transaction Is Nothing AndAlso System.Transactions.Transaction.Current Is Nothing Then tran = BeginTransaction()
                ExecuteNonQuery(String.Format("UPDATE {0} SET {1} = {1} WHERE 1 = 0", ReadOnlyCheckTableName, ReadOnlyCheckColumnName))
                Return False
            Catch ex As DbException
                Return True
            Finally
                If tran IsNot Nothing Then DataUtility.SafeTranRollback(tran)
            End Try
        End Function

        Public Function IsUpgradeable() As Boolean
            Return Not IsReadOnly()
        End Function

        Public Sub CreateIndex(name As String, table As String, columns As String, unique As Boolean, cmd As DbCommand)
            cmd.CommandText = String.Format("CREATE {0}INDEX {1} ON {2} ({3})", If(unique, "UNIQUE ", ""), name, table, columns)
            cmd.ExecuteNonQuery()
        End Sub

        Public Sub DropIndexIfExists(name As String, table As String, cmd As DbCommand)
            Select Case _provider
                Case EProvider.SQLite, EProvider.PgSQL
                    cmd.CommandText = "DROP INDEX IF EXISTS " & name
                Case EProvider.Oracle
                    cmd.CommandText = String.Format("BEGIN EXECUTE IMMEDIATE 'DROP INDEX {0}'; EXCEPTION WHEN OTHERS THEN NULL; END;", name)
                Case EProvider.Access, EProvider.Jet4, EProvider.EXCEL, EProvider.MySql
                    If Not Connection.GetSchema("Indexes", {Nothing, Nothing, name}).Rows.Count > 0 Then Return
                    cmd.CommandText = String.Format("DROP INDEX {0} ON {1}", name, table)
                Case Else
                    cmd.CommandText = String.Format("IF EXISTS (SELECT * FROM sys.indexes WHERE name = '{0}' AND object_id = OBJECT_ID('{1}')) DROP INDEX {0} ON {1}", name, table)
            End Select
            cmd.ExecuteNonQuery()
        End Sub

        Public Sub CreateView(name As String, sql As String, replace As Boolean)
            If replace Then DropViewIfExists(name)
            ' SQLite lets only a temporary view read an attached database.
            ExecuteNonQuery(String.Format("CREATE {0}VIEW {1} AS {2}", If(_attached, "TEMP ", ""), name, sql))
        End Sub

        Public Sub DropViewIfExists(name As String)
            Select Case _provider
                Case EProvider.SQLite, EProvider.PgSQL, EProvider.MySql
                    ExecuteNonQuery("DROP VIEW IF EXISTS " & name)
                Case EProvider.Oracle
                    ExecuteNonQuery(String.Format("BEGIN EXECUTE IMMEDIATE 'DROP VIEW {0}'; EXCEPTION WHEN OTHERS THEN NULL; END;", name))
                Case EProvider.Access, EProvider.Jet4, EProvider.EXCEL
                    OpenConnection()
                    If Connection.GetSchema("Views", {Nothing, Nothing, name}).Rows.Count > 0 Then ExecuteNonQuery("DROP VIEW " & name)
                Case Else
                    ExecuteNonQuery(String.Format("IF OBJECT_ID('{0}', 'V') IS NOT NULL DROP VIEW {0}", name))
            End Select
        End Sub

        Public Sub AnalyzeDatabase()
            Select Case _provider
                Case EProvider.SQLite, EProvider.PgSQL : ExecuteNonQuery("ANALYZE")
                Case EProvider.SQLSERVER, EProvider.Azure : ExecuteNonQuery("EXEC sp_updatestats")
            End Select
        End Sub

        Public Sub VacuumDatabase()
            If _provider = EProvider.SQLite OrElse _provider = EProvider.PgSQL Then ExecuteNonQuery("VACUUM")
        End Sub

#End Region

#Region "SQL dialect"

        Public Function GetDateFncName() As String
            Select Case _provider
                Case EProvider.PgSQL : Return "localtimestamp"
                Case EProvider.SQLite : Return "datetime('now', 'localtime')"
                Case EProvider.Access, EProvider.Jet4, EProvider.EXCEL : Return "Now()"
                Case EProvider.Oracle : Return "SYSDATE"
                Case EProvider.MySql : Return "NOW()"
                Case Else : Return "getdate()"
            End Select
        End Function

        ''' <summary>
        ''' Called as name(minute, start, end); PostgreSQL gets DATEDIFF from the schema.
        ''' </summary>
        Public Function GetDateDiffFncName() As String
            Select Case _provider
                Case EProvider.Access, EProvider.Jet4, EProvider.EXCEL : Return "DateDiff"
                Case EProvider.MySql : Return "TIMESTAMPDIFF"
                Case Else : Return "DATEDIFF"
            End Select
        End Function

        Public Function IsNullFncName() As String
            Select Case _provider
                Case EProvider.PgSQL : Return "coalesce"
                Case EProvider.SQLite, EProvider.MySql : Return "ifnull"
                Case EProvider.Oracle : Return "nvl"
                Case EProvider.Access, EProvider.Jet4, EProvider.EXCEL : Return "Nz"
                Case Else : Return "isnull"
            End Select
        End Function

        ''' <summary>
        ''' The id of the row last inserted; Oracle reads the current value of the table's
        ''' sequence, named SEQ_table.
        ''' </summary>
        Public Function LastInsertIDFncName(Optional table As String = Nothing) As String
            Select Case _provider
                Case EProvider.PgSQL : Return "lastval()"
                Case EProvider.SQLite : Return "last_insert_rowid()"
                Case EProvider.MySql : Return "LAST_INSERT_ID()"
                Case EProvider.Oracle : Return "SEQ_" & table & ".CURRVAL FROM DUAL"
                Case EProvider.Access, EProvider.Jet4, EProvider.EXCEL : Return "@@IDENTITY"
                Case Else : Return "scope_identity()"
            End Select
        End Function

        Public ReadOnly Property IDColName As String
            Get
                Select Case _provider
                    Case EProvider.Jet4 : Return "ROW_ID"
                    Case EProvider.EXCEL : Return "ID"
                    Case Else : Return "RowID"
                End Select
            End Get
        End Property

        Public ReadOnly Property SQLEmptyString As String
            Get
                Return SQLString(ParameterStringValue(""))
            End Get
        End Property

        ''' <summary>
        ''' A string literal; SQL Server gets it as Unicode.
        ''' </summary>
        Public Function SQLString(value As String) As String
            Return If(IsSqlServer, "N", "") & DataUtility.SQLString(value)
        End Function

        ''' <summary>
        ''' The name quoted as an identifier.
        ''' </summary>
        Public Function GetAlias(name As String) As String
            Select Case _provider
                Case EProvider.PgSQL, EProvider.Oracle : Return """" & name & """"
                Case EProvider.MySql : Return "`" & name & "`"
                Case Else : Return "[" & name & "]"
            End Select
        End Function

        ''' <summary>
        ''' The provider's type for a type written as SQLite has it: "int primary key" (an
        ''' automatic row id) or "blob".
        ''' </summary>
        Public Function SQLDataType(typeName As String) As String
            Dim isKey As Boolean = typeName.ToLowerInvariant() = "int primary key"
            Dim isBlob As Boolean = typeName.ToLowerInvariant() = "blob"
            Select Case _provider
                Case EProvider.PgSQL
                    If isKey Then Return "serial primary key"
                    If isBlob Then Return "bytea"
                Case EProvider.SQLite
                    If isKey Then Return "INTEGER PRIMARY KEY"
                Case EProvider.Access, EProvider.Jet4, EProvider.EXCEL
                    If isKey Then Return "COUNTER PRIMARY KEY"
                    If isBlob Then Return "LONGBINARY"
                Case EProvider.Oracle
                    If isKey Then Return "NUMBER GENERATED BY DEFAULT AS IDENTITY PRIMARY KEY"
                Case EProvider.MySql
                    If isKey Then Return "INT AUTO_INCREMENT PRIMARY KEY"
                Case Else
                    If isKey Then Return "int IDENTITY(1,1) PRIMARY KEY"
                    If isBlob Then Return "varbinary(max)"
            End Select
            Return typeName
        End Function

        ''' <summary>
        ''' where is the whole clause, with its WHERE, or "".
        ''' </summary>
        Public Function CreateSelectQuery(columns As String, table As String, where As String) As String
            Return String.Format("SELECT {0} FROM {1} {2}", columns, table, where).TrimEnd()
        End Function

        Public Function GetSelectCommandText(table As String, columns As String, where As String, orderBy As String, groupBy As String, Optional top As Integer = 0) As String
            Dim sql As String = "SELECT " & If(top > 0 AndAlso (IsSqlServer OrElse _provider = EProvider.Access OrElse _provider = EProvider.Jet4), "TOP " & top & " ", "") & columns & " FROM " & table
            If Not String.IsNullOrEmpty(where) Then sql &= If(_provider = EProvider.Oracle AndAlso top > 0, " WHERE (" & where & ") AND ROWNUM <= " & top, " WHERE " & where)
            If _provider = EProvider.Oracle AndAlso top > 0 AndAlso String.IsNullOrEmpty(where) Then sql &= " WHERE ROWNUM <= " & top
            If Not String.IsNullOrEmpty(groupBy) Then sql &= " GROUP BY " & groupBy
            If Not String.IsNullOrEmpty(orderBy) Then sql &= " ORDER BY " & orderBy
            If top > 0 AndAlso (_provider = EProvider.SQLite OrElse _provider = EProvider.PgSQL OrElse _provider = EProvider.MySql) Then sql &= " LIMIT " & top
            Return sql
        End Function

        Private Shared ReadOnly ReservedWords As New HashSet(Of String)(
            ("ADD ALL ALTER AND ANY AS ASC AUTHORIZATION BACKUP BEGIN BETWEEN BREAK BROWSE BULK BY CASCADE CASE CHECK " &
             "CHECKPOINT CLOSE CLUSTERED COLLATE COLUMN COMMIT COMPUTE CONSTRAINT CONTAINS CONTINUE CONVERT CREATE CROSS " &
             "CURRENT CURRENT_DATE CURRENT_TIME CURRENT_TIMESTAMP CURRENT_USER CURSOR DATABASE DEALLOCATE DECLARE DEFAULT " &
             "DELETE DENY DESC DISTINCT DISTRIBUTED DOUBLE DROP ELSE END ESCAPE EXCEPT EXEC EXECUTE EXISTS EXIT FETCH FILE " &
             "FOR FOREIGN FREETEXT FROM FULL FUNCTION GOTO GRANT GROUP HAVING HOLDLOCK IDENTITY IF IN INDEX INNER INSERT " &
             "INTERSECT INTO IS JOIN KEY KILL LEFT LIKE LIMIT LINENO MERGE NATIONAL NOCHECK NONCLUSTERED NOT NULL NULLIF OF " &
             "OFF OFFSETS ON OPEN OPTION OR ORDER OUTER OVER PERCENT PIVOT PLAN PRIMARY PRINT PROC PROCEDURE PUBLIC RAISERROR " &
             "READ RECONFIGURE REFERENCES REPLICATION RESTORE RESTRICT RETURN REVERT REVOKE RIGHT ROLLBACK ROWCOUNT RULE SAVE " &
             "SCHEMA SELECT SESSION_USER SET SETUSER SHUTDOWN SOME STATISTICS SYSTEM_USER TABLE TEXTSIZE THEN TO TOP TRAN " &
             "TRANSACTION TRIGGER TRUNCATE UNION UNIQUE UNPIVOT UPDATE USE USER VALUES VARYING VIEW WAITFOR WHEN WHERE WHILE " &
             "WITH ANALYSE ANALYZE ARRAY ASYMMETRIC BOTH CAST DEFERRABLE DO FALSE INITIALLY LATERAL LEADING LOCALTIME " &
             "LOCALTIMESTAMP OFFSET ONLY PLACING RETURNING SYMMETRIC TRAILING TRUE USING VARIADIC WINDOW").Split(" "c),
            StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' True for a word that SQL Server or PostgreSQL reserves, so it cannot name a table or a
        ''' column unquoted.
        ''' </summary>
        Public Shared Function IsReservedWord(identifier As String) As Boolean
            Return ReservedWords.Contains(identifier)
        End Function

#End Region

#Region "Dates"

        ' Dates are stored as Julian day numbers: 1900-01-01 is 2415020.5, the OLE date 2.
        Private Const JulianDayOfOleDateZero As Double = 2415018.5

        Public Function ToDbDateAsNumber(value As Date) As Double
            Return value.ToOADate() + JulianDayOfOleDateZero
        End Function

        ''' <summary>
        ''' A stored date as a Date: a Julian day number, a Date, or a date text. Nothing, DBNull
        ''' and text that is no date give Date.MinValue, unless throwOnError is set.
        ''' </summary>
        Public Function ToDateTime(value As Object, Optional throwOnError As Boolean = True) As Date
            Dim number As Double
            Dim result As Date
            If TypeOf value Is Date Then Return CDate(value)
            If value IsNot Nothing AndAlso Not TypeOf value Is DBNull Then
                Dim text As String = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture).Trim("("c, ")"c, "'"c, " "c)
                If Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, number) Then Return Date.FromOADate(number - JulianDayOfOleDateZero)
                If Date.TryParse(text, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, result) Then Return result
                If Date.TryParse(text, result) Then Return result
            End If
            If throwOnError Then Throw New FormatException(String.Format("{0} is no date.", value))
            Return Date.MinValue
        End Function

#End Region

    End Class

End Namespace
