Namespace Global.LorsaTro.Data

    ''' <summary>
    ''' The database kinds. Names that stand for one kind share its value, and ToString gives
    ''' always the same one of them: it names the provider's SQL script files (PgSQL, and
    ''' MSSQLServer for SQL Server). 0 is SQL Server and 1 PostgreSQL, in the order of the
    ''' database type combo of the connection dialog.
    ''' ACCESS with a file that is neither .mdb/.accdb nor a workbook opens it as SQLite.
    ''' </summary>
    Public Enum EProvider
        SQLSERVER = 0
        MSSQL = 0
        MSSQLServer = 0
        MsSQL_2005 = 0
        PgSQL = 1
        SQLite = 2
        SOSQLLite = 2
        Access = 3
        Jet4 = 4
        EXCEL = 5
        Oracle = 6
        SOOracle = 6
        MySql = 7
        Azure = 8
    End Enum

End Namespace
