' Builds the schema of the article and group databases. Each routine takes a table name, picks the
' matching DDL in a Select Case and runs it through a command from the ConnectionManager, which
' the Using block disposes when the routine ends. Article tables are created by CreateArticleTable
' and get their unique indexes in a separate call to CreateArticleIndexes, so a table must exist
' before its indexes are requested. Group tables instead have CreateGroupIndexes called right
' after each CREATE TABLE. An unknown table name raises nothing; it is reported through
' MyMsgBoxForAPI and no SQL runs.
Imports LorsaTro.Data

Namespace QDAPI
Partial Class Common

    ''' <summary>
    ''' Creates one empty article-database table and no indexes. TableName must match a Case label
    ''' exactly; any other value only reaches Case Else. ExecuteNonQuery throws if the table already
    ''' exists, and that exception goes to the caller unhandled.
    ''' </summary>
    Public Shared Sub CreateArticleTable(TableName As String, ByVal conMgr As LorsaTro.Data.ConnectionManager)
        Using dbc = conMgr.CreateCommand()
            Select Case TableName
                Case "Articles"
                    ' Every scalar column is NOT NULL with a default of '' or 0, so inserts may
                    ' leave them out; only the blob columns accept NULL. LReference and
                    ' LDescription are the columns that the file-database branch of
                    ' CreateArticleIndexes indexes in place of Reference and Description.
                    dbc.CommandText = "CREATE TABLE Articles (RowID INTEGER PRIMARY KEY, Description nvarchar(1000) DEFAULT '' NOT NULL, Reference nvarchar(100) DEFAULT '' NOT NULL , Family nvarchar(50) DEFAULT '' NOT NULL, UserDefinedField nvarchar(50) DEFAULT '' NOT NULL, Manufacturer nvarchar(50) DEFAULT '' NOT NULL, Unit nvarchar(25) DEFAULT '' NOT NULL, ForcedSellingPricePerUnit float DEFAULT 0 NOT NULL , CurrencyOfForcedPrice nchar(3) DEFAULT '' NOT NULL , TakeForcedSellingPrice tinyint DEFAULT 0 NOT NULL , ArticleDate float DEFAULT 2415020.5 NOT NULL, AlterDate float DEFAULT 2415020.5 NOT NULL, LastUserInformation varchar(25) DEFAULT '' NOT NULL, DatabasePath tinyint DEFAULT 0 NOT NULL, DatabaseSource nvarchar(255) DEFAULT '' NOT NULL, EmbeddedExcel blob , EmbeddedWord blob, LReference nvarchar(100) not null default '', LDescription nvarchar(1000) not null default '')"
                    dbc.ExecuteNonQuery()
                Case "ColumnsDataMT"
                    ' Rows refer to an Articles row through IDInArticles. CreateArticleIndexes
                    ' makes (IDInArticles, SetOfFields) unique, so each article holds at most one
                    ' row per SetOfFields value. CoefficientMT defaults to 1, unlike the other
                    ' numeric columns.
                    dbc.CommandText = "CREATE TABLE ColumnsDataMT (RowID INTEGER PRIMARY KEY, SetOfFields Nchar(80) DEFAULT '' NOT NULL, IDInArticles integer DEFAULT 0 NOT NULL, CostPerUnitMT float DEFAULT 0 NOT NULL , CurrencyMT nchar(3) DEFAULT '' NOT NULL , MaterialKindID nchar(15) DEFAULT '' NOT NULL , Rebate float DEFAULT 0 NOT NULL , RebateCode nvarchar(25) DEFAULT '' NOT NULL , CoefficientMT float DEFAULT 1 NOT NULL , ForcedSellingCoefficientMT float DEFAULT 0 NOT NULL , ForcedSellingPricePerUnitMT float DEFAULT 0 NOT NULL , CurrencyOfForcedPriceMT nchar(3) DEFAULT '' NOT NULL , TakeForcedSellingPriceMT tinyint DEFAULT 0 NOT NULL)"
                    dbc.ExecuteNonQuery()
                Case "ColumnsDataWF"
                    ' Mirrors ColumnsDataMT with time columns in place of cost and currency, and
                    ' with the same unique key (IDInArticles, SetOfFields) from
                    ' CreateArticleIndexes.
                    dbc.CommandText = "CREATE TABLE ColumnsDataWF (RowID INTEGER PRIMARY KEY, SetOfFields nchar(80) DEFAULT '' NOT NULL, IDInArticles integer DEFAULT 0 NOT NULL, TimePerUnit float DEFAULT 0 NOT NULL , TimeKindID nchar(15) DEFAULT '' NOT NULL , CoefficientWF float DEFAULT 1 NOT NULL , ForcedSellingCoefficientWF float DEFAULT 0 NOT NULL , ForcedSellingPricePerUnitWF float DEFAULT 0 NOT NULL , CurrencyOfForcedPriceWF nchar(3) DEFAULT '' NOT NULL , TakeForcedSellingPriceWF tinyint DEFAULT 0 NOT NULL)"
                    dbc.ExecuteNonQuery()
                Case "xTendedFieldData"
                    ' NumericValues is the only scalar column here without NOT NULL, so an
                    ' explicit NULL is stored as given. The index built later allows one row per
                    ' (IDInArticles, ColumnId) pair.
                    dbc.CommandText = "CREATE TABLE xTendedFieldData (RowID INTEGER PRIMARY KEY, ColumnId nchar(80) DEFAULT '' NOT NULL, IDInArticles integer DEFAULT 0 NOT NULL, NumericValues float DEFAULT 0, TextValue nvarchar(1000) DEFAULT '' NOT NULL, Anydocument blob)"
                    dbc.ExecuteNonQuery()
                Case "FieldNames"
                    ' CreateArticleIndexes makes ColumnId unique, so a second definition for the
                    ' same ColumnId fails on insert. This table has a ColumnXLFormula column that
                    ' the group version of FieldNames lacks.
                    dbc.CommandText = "CREATE TABLE FieldNames (RowID INTEGER PRIMARY KEY, HardColumnName Nchar(80) DEFAULT '' NOT NULL, ColumnId Nchar(80) DEFAULT '' NOT NULL, FromWhichTable integer DEFAULT 0 NOT NULL , SetOfFields Nchar(80) DEFAULT '' NOT NULL , SetOfFieldName nvarchar(150) DEFAULT '' NOT NULL , FieldBehavior Nchar(25) DEFAULT '' NOT NULL , UseWhat integer DEFAULT 0 NOT NULL , ShownFieldName nvarchar(150) DEFAULT '' NOT NULL , ParentName nvarchar(150) DEFAULT '' NOT NULL , ColumnXLFormula nvarchar(2000) DEFAULT '' NOT NULL , DefaultValueTextField nvarchar(50) DEFAULT '' NOT NULL , DefaultValueNumericField float DEFAULT 0 NOT NULL , FieldFormat integer DEFAULT 0 NOT NULL , FieldSize integer DEFAULT 0 NOT NULL , PositionOfField integer DEFAULT 0 NOT NULL, NumberFormat nvarchar(50) DEFAULT '' NOT NULL , HAlign integer DEFAULT 0 NOT NULL , VAlign integer DEFAULT 0 NOT NULL , Width integer DEFAULT 0 NOT NULL , BackColor integer DEFAULT 0 NOT NULL , ForeColor integer DEFAULT 0 NOT NULL , AllowEntry integer DEFAULT 0 NOT NULL , DoNotWordWrap integer DEFAULT 0 NOT NULL , FontShape integer DEFAULT 0 NOT NULL , FontSize integer DEFAULT 0 NOT NULL , FontName nvarchar(30) DEFAULT '' NOT NULL , Allowed integer DEFAULT 1 NOT NULL , AllowFormat integer DEFAULT 1 NOT NULL , Visible integer DEFAULT 1 NOT NULL , ReservedForSystem integer DEFAULT 0 NOT NULL)"
                    dbc.ExecuteNonQuery()
                Case "TreeTable"
                    ' In a file database, FamilyValue alone is unique once CreateArticleIndexes
                    ' has run.
                    dbc.CommandText = "CREATE TABLE TreeTable (RowID INTEGER PRIMARY KEY, FamilyValue nvarchar(50) DEFAULT '' NOT NULL, FamilyText nvarchar(255) DEFAULT '' NOT NULL)"
                    dbc.ExecuteNonQuery()
                Case "SettingsTable"
                    ' The later index spans VariableName, VariableValue and VariableText. The same
                    ' VariableName may therefore appear on several rows, as long as its value or
                    ' text differs.
                    dbc.CommandText = "CREATE TABLE SettingsTable (RowID INTEGER PRIMARY KEY, VariableName nvarchar(25) DEFAULT '' NOT NULL, VariableValue float DEFAULT 0 NOT NULL, VariableText nvarchar(1000) DEFAULT '' NOT NULL, VariableBlob blob)"
                    dbc.ExecuteNonQuery()
                Case "Suppliers"
                    dbc.CommandText = "CREATE TABLE Suppliers (RowID INTEGER PRIMARY KEY, RowIDinColumnsDataMT integer DEFAULT 0 NOT NULL, SupplierName nvarchar(50) DEFAULT '' NOT NULL, RebateCode nvarchar(25) DEFAULT '' NOT NULL, Unit nvarchar(25) DEFAULT '' NOT NULL, Currency nchar(3) DEFAULT '' NOT NULL, PricePerUnit float DEFAULT 0 NOT NULL, Rebate float DEFAULT 0 NOT NULL, ArticleDate float DEFAULT 2415020.5 NOT NULL, AlterDate float DEFAULT 2415020.5 NOT NULL, LastUserInformation varchar(25) DEFAULT '' NOT NULL)"
                    dbc.ExecuteNonQuery()
                Case "Environ"
                    ' Made unique on (ProgressStatementItBelongs, ID) by CreateArticleIndexes.
                    dbc.CommandText = "CREATE TABLE Environ (RowID INTEGER PRIMARY KEY, ID nchar(60) DEFAULT '' NOT NULL , ProgressStatementItBelongs tinyint DEFAULT 0 NOT NULL , FileName nvarchar(260) DEFAULT '' NOT NULL , BinaryData blob)"
                    dbc.ExecuteNonQuery()
                Case Else
                    ' Shows the resource text followed by the bad name. Nothing is created, and
                    ' the caller gets no error.
                    MyMsgBoxForAPI(My.Resources.INTERNALWRONGA & TableName, MsgBoxStyle.Exclamation, "", Nothing)
            End Select
        End Using
    End Sub

    ''' <summary>
    ''' Adds the unique indexes for one article table, so it must run after that table exists.
    ''' ArticlesBreakdownColumn, when given, becomes the leading key of each Articles index built on
    ''' a server, and of the Family, Manufacturer and UserDefinedField indexes in a file database.
    ''' notifyProgress is used only for Articles: five StartProcess steps are announced there and
    ''' then closed by one StopProcess.
    ''' </summary>
    Friend Shared Sub CreateArticleIndexes(TableName As String, ByVal conMgr As LorsaTro.Data.ConnectionManager, notifyProgress As INotifyProgress, Optional ArticlesBreakdownColumn As String = Nothing)
        Using dbc = conMgr.CreateCommand()
            ' Allows 300 seconds per statement, because building an index on a large Articles
            ' table can outlast the provider's default timeout.
            dbc.CommandTimeout = 300

            Select Case TableName
                Case "Articles"
                    ' File databases index the L-prefixed columns. Other providers index Reference
                    ' and Description, with the optional breakdown column in front and
                    ' conMgr.IDColName as the last key.
                    If conMgr.IsFileDatabase Then
                        notifyProgress.StartProcess("Create index on LReference", NumberOfDatabasePaths, True, False, 5000)
                        ' The pair with RowID, the INTEGER PRIMARY KEY from CreateArticleTable,
                        ' never repeats. UNIQUE therefore never rejects articles that share a
                        ' reference.
                        dbc.CommandText = "CREATE UNIQUE INDEX IndexOnLReference ON Articles (LReference, RowID)"
                        dbc.ExecuteNonQuery()
                        ' The fourth argument changes from False to True on every step after the
                        ' first one in this method.
                        notifyProgress.StartProcess("Create index on LDescription", NumberOfDatabasePaths, True, True, 5000)
                        dbc.CommandText = "CREATE UNIQUE INDEX IndexOnLDescription ON Articles (LDescription, RowID)"
                        dbc.ExecuteNonQuery()
                    Else
                        notifyProgress.StartProcess("Create index on Reference", NumberOfDatabasePaths, True, False, 5000)
                        ' With ArticlesBreakdownColumn "Family", this gives "(Family, Reference,
                        ' <IDColName>)". When the breakdown column is Nothing or equals the
                        ' indexed column, the prefix is empty, which keeps a column from appearing
                        ' twice.
                        dbc.CommandText = String.Format("CREATE UNIQUE INDEX IndexOnReference ON Articles ({0}Reference, {1})", If(ArticlesBreakdownColumn Is Nothing OrElse ArticlesBreakdownColumn = "Reference", "", ArticlesBreakdownColumn & ", "), conMgr.IDColName)
                        dbc.ExecuteNonQuery()
                        notifyProgress.StartProcess("Create index on Description", NumberOfDatabasePaths, True, True, 5000)
                        ' Any exception from the Description index is discarded. The Family,
                        ' Manufacturer and UserDefinedField indexes are still created after a
                        ' failure here.
                        Try
                            dbc.CommandText = String.Format("CREATE UNIQUE INDEX IndexOnDescription ON Articles ({0}Description, {1})", If(ArticlesBreakdownColumn Is Nothing OrElse ArticlesBreakdownColumn = "Description", "", ArticlesBreakdownColumn & ", "), conMgr.IDColName)
                            dbc.ExecuteNonQuery()
                        Catch
                        End Try
                    End If

                    ' Runs on both branches. With breakdown "Family", the prefix test yields
                    ' "(Family, <IDColName>)" rather than "(Family, Family, <IDColName>)".
                    notifyProgress.StartProcess("Create index on Family", NumberOfDatabasePaths, True, True, 5000)
                    dbc.CommandText = String.Format("CREATE UNIQUE INDEX IndexOnFamily ON Articles ({0}Family, {1})", If(ArticlesBreakdownColumn Is Nothing OrElse ArticlesBreakdownColumn = "Family", "", ArticlesBreakdownColumn & ", "), conMgr.IDColName)
                    dbc.ExecuteNonQuery()
                    notifyProgress.StartProcess("Create index on Manufacturer", NumberOfDatabasePaths, True, True, 5000)
                    dbc.CommandText = String.Format("CREATE UNIQUE INDEX IndexOnManufacturer ON Articles ({0}Manufacturer, {1})", If(ArticlesBreakdownColumn Is Nothing OrElse ArticlesBreakdownColumn = "Manufacturer", "", ArticlesBreakdownColumn & ", "), conMgr.IDColName)
                    dbc.ExecuteNonQuery()
                    notifyProgress.StartProcess("Create index on UserDefinedField", NumberOfDatabasePaths, True, True, 5000)
                    ' The index is named IndexOnUserDefinedKey even though the progress text and
                    ' the column say UserDefinedField.
                    dbc.CommandText = String.Format("CREATE UNIQUE INDEX IndexOnUserDefinedKey ON Articles ({0}UserDefinedField, {1})", If(ArticlesBreakdownColumn Is Nothing OrElse ArticlesBreakdownColumn = "UserDefinedField", "", ArticlesBreakdownColumn & ", "), conMgr.IDColName)
                    dbc.ExecuteNonQuery()

                    ' Closes the progress sequence opened by the five StartProcess calls above. An
                    ' exception from an earlier unguarded ExecuteNonQuery skips this call.
                    notifyProgress.StopProcess()
                Case "ColumnsDataMT"
                    ' The detail tables need no progress reporting. Each gets one fixed unique
                    ' index, and ExecuteNonQuery fails if that index already exists or if current
                    ' rows violate it.
                    dbc.CommandText = "CREATE UNIQUE INDEX IndexOnColumnsDataMT ON ColumnsDataMT (IDInArticles, SetOfFields)"
                    dbc.ExecuteNonQuery()
                Case "ColumnsDataWF"
                    dbc.CommandText = "CREATE UNIQUE INDEX IndexOnColumnsDataWF ON ColumnsDataWF (IDInArticles, SetOfFields)"
                    dbc.ExecuteNonQuery()
                Case "xTendedFieldData"
                    dbc.CommandText = "CREATE UNIQUE INDEX IndexOnData ON xTendedFieldData (IDInArticles, ColumnId)"
                    dbc.ExecuteNonQuery()
                Case "FieldNames"
                    dbc.CommandText = "CREATE UNIQUE INDEX FieldNamesIndex ON FieldNames (ColumnId)"
                    dbc.ExecuteNonQuery()
                Case "TreeTable"
                    ' A file database keys the tree on FamilyValue alone. Other providers key it
                    ' on (TreeID, FamilyValue), so there the same FamilyValue may repeat under
                    ' different TreeID values.
                    If conMgr.IsFileDatabase Then
                        dbc.CommandText = "CREATE UNIQUE INDEX IndexOnTree ON TreeTable (FamilyValue)"
                        dbc.ExecuteNonQuery()
                    Else
                        dbc.CommandText = "CREATE UNIQUE INDEX IndexOnTree ON TreeTable (TreeID, FamilyValue)"
                        dbc.ExecuteNonQuery()
                    End If
                Case "SettingsTable"
                    dbc.CommandText = "CREATE UNIQUE INDEX IndexOnVariable ON SettingsTable (VariableName,VariableValue,VariableText)"
                    dbc.ExecuteNonQuery()
                Case "Suppliers"
                    ' Oracle gets no Suppliers index. Exit Sub still leaves through the Using
                    ' block, so the command is disposed.
                    If conMgr.Provider = EProvider.Oracle Then Exit Sub
                    dbc.CommandText = "CREATE UNIQUE INDEX IndexSupplier ON Suppliers (RowIDinColumnsDataMT, SupplierName)"
                    dbc.ExecuteNonQuery()
                Case "Environ"
                    ' Unique over (ProgressStatementItBelongs, ID), so the same ID may appear once
                    ' for each ProgressStatementItBelongs value.
                    dbc.CommandText = "CREATE UNIQUE INDEX IX_Environ_ID ON Environ (ProgressStatementItBelongs, ID)"
                    dbc.ExecuteNonQuery()
                Case Else
                    ' Reports the unknown name the same way CreateArticleTable does, and creates
                    ' no index.
                    MyMsgBoxForAPI(My.Resources.INTERNALWRONGA & TableName, MsgBoxStyle.Exclamation, "", Nothing)
            End Select

        End Using
    End Sub

    ''' <summary>
    ''' Builds the unique indexes of the rebate tables. Unlike the other routines, it binds the
    ''' command to conMgr.Transaction, so the statements run inside the caller's current
    ''' transaction. Each case wraps its work in its own StartProcess and StopProcess pair.
    ''' </summary>
    Friend Shared Sub CreateRebatesIndexes(TableName As String, ByVal conMgr As LorsaTro.Data.ConnectionManager, notifyProgress As INotifyProgress)
        Using dbc = conMgr.CreateCommand("", conMgr.Transaction)
            dbc.CommandTimeout = 300

            Select Case TableName
                Case "Rebates_Header"
                    notifyProgress.StartProcess("Create Rebates_Header index", NumberOfDatabasePaths, True, False, 5000)
                    ' A file database gets a narrow key index and a second, wider one holding the
                    ' extra columns. A server gets a single index whose key differs by provider.
                    If conMgr.IsFileDatabase Then
                        dbc.CommandText = "create unique index IX_Rebates_Header on Rebates_Header(ManufacturerCode, Date, Version);"
                        dbc.ExecuteNonQuery()
                        ' Carries the same columns that the SQL Server branch places in INCLUDE.
                        dbc.CommandText = "create unique index IX_Rebates_Header2 on Rebates_Header(ManufacturerCode, Date, Version, ManufacturerName, Comment);"
                        dbc.ExecuteNonQuery()
                    Else
                        ' SQL Server gives "(ManufacturerCode, Date) include (Version,
                        ' ManufacturerName, Comment)". Oracle gives "(ManufacturerCode, DATEX)",
                        ' and other providers give "(ManufacturerCode, Date)". The server key
                        ' leaves out Version, so two versions for the same code and date break
                        ' uniqueness there, but not in a file database.
                        dbc.CommandText = "create unique index IX_Rebates_Header on Rebates_Header(ManufacturerCode, " & If(conMgr.Provider = EProvider.Oracle, "DATEX", "Date") & ")" & If(conMgr.Provider = EProvider.SqlServer, " include (Version, ManufacturerName, Comment)", "")
                        dbc.ExecuteNonQuery()
                    End If
                    notifyProgress.StopProcess()
                Case "Rebates"
                    notifyProgress.StartProcess("Create Rebates indexes", NumberOfDatabasePaths, True, False, 5000)
                    If conMgr.IsFileDatabase Then
                        ' The file key includes Date and Version, so one rebate code may recur
                        ' across dates and versions.
                        dbc.CommandText = "create unique index IX_Rebates on Rebates(ManufacturerCode,Date,Version,RebateCode);"
                        dbc.ExecuteNonQuery()
                        dbc.CommandText = "create unique index IX_Rebates2 on Rebates(ManufacturerCode,Date,Version,RebateCode,UseDerogation,DerogationRebate,Rebate);"
                        dbc.ExecuteNonQuery()
                    Else
                        ' The server key is only (ManufacturerCode, RebateCode), so each code pair
                        ' is allowed once, whatever the date or version. SQL Server adds the three
                        ' rebate columns via INCLUDE; other server providers index the key alone.
                        dbc.CommandText = "create unique index IX_Rebates on Rebates(ManufacturerCode, RebateCode)" & If(conMgr.Provider = EProvider.SqlServer, " include (UseDerogation,DerogationRebate,Rebate)", "")
                        dbc.ExecuteNonQuery()
                    End If
                    notifyProgress.StopProcess()
                Case "Rebates_SettingsTable"
                    notifyProgress.StartProcess("Create Rebates_SettingsTable index", NumberOfDatabasePaths, True, False, 5000)
                    If conMgr.IsFileDatabase Then
                        ' In a file database, VariableName alone must be unique, and
                        ' IX_Rebates_SettingsTable2 adds the value and text columns beside it.
                        dbc.CommandText = "create unique index IX_Rebates_SettingsTable on Rebates_SettingsTable(VariableName);"
                        dbc.ExecuteNonQuery()
                        dbc.CommandText = "create unique index IX_Rebates_SettingsTable2 on Rebates_SettingsTable(VariableName, VariableValue, VariableText);"
                        dbc.ExecuteNonQuery()
                    Else
                        ' On servers, VariableName is also the whole unique key. Only SQL Server
                        ' carries the value and text columns through INCLUDE.
                        dbc.CommandText = "create unique index IX_Rebates_SettingsTable on Rebates_SettingsTable(VariableName)" & If(conMgr.Provider = EProvider.SqlServer, " include (VariableValue, VariableText)", "")
                        dbc.ExecuteNonQuery()
                    End If
                    notifyProgress.StopProcess()
                Case Else
                    ' An unknown rebate table name shows the message, and no progress step is
                    ' started.
                    MyMsgBoxForAPI(My.Resources.INTERNALWRONGA & TableName, MsgBoxStyle.Exclamation, "", Nothing)
            End Select

        End Using
    End Sub

    ''' <summary>
    ''' Creates one group-database table and then calls CreateGroupIndexes with the same name, so
    ''' each table comes back with its indexes. A failing CREATE TABLE throws before
    ''' CreateGroupIndexes runs.
    ''' </summary>
    Public Shared Sub CreateGroupTable(TableName As String, ByVal conMgr As LorsaTro.Data.ConnectionManager)
        Using dbc = conMgr.CreateCommand()
            Select Case TableName
                Case "Groups"
                    ' Same text columns as Articles, with the NOT NULL defaults applied in the
                    ' same way. It adds LockTheGroup, KeepDepths and SetImage, and declares
                    ' TakeForcedSellingPrice as Boolean.
                    dbc.CommandText = "CREATE TABLE Groups (RowID INTEGER PRIMARY KEY, Description nvarchar(1000) DEFAULT '' NOT NULL, Reference nvarchar(100) DEFAULT '' NOT NULL , Family nvarchar(50) DEFAULT '' NOT NULL, Manufacturer nvarchar(50) DEFAULT '' NOT NULL, UserDefinedField nvarchar(50) DEFAULT '' NOT NULL, Unit nvarchar(25) DEFAULT '' NOT NULL, ForcedSellingPricePerUnit float DEFAULT 0 NOT NULL, TakeForcedSellingPrice Boolean DEFAULT 0 NOT NULL, LockTheGroup tinyint DEFAULT 0 NOT NULL, ArticleDate float DEFAULT 2415020.5 NOT NULL, AlterDate float DEFAULT 2415020.5 NOT NULL, LastUserInformation varchar(25) DEFAULT '' NOT NULL, KeepDepths integer DEFAULT 0 NOT NULL, EmbeddedExcel blob, EmbeddedWord blob, SetImage blob)"
                    dbc.ExecuteNonQuery()
                    CreateGroupIndexes(TableName, conMgr)
                Case "xTendedFieldData"
                    ' Extended values here belong to a group through IDInGroups (int64), where the
                    ' article schema uses IDInArticles.
                    dbc.CommandText = "CREATE TABLE xTendedFieldData (RowID INTEGER PRIMARY KEY, IDInGroups int64 DEFAULT 0 NOT NULL, ColumnId Nchar(80) DEFAULT '' NOT NULL, NumericValues float DEFAULT 0, TextValue nvarchar(1000) DEFAULT '' NOT NULL, Anydocument blob)"
                    dbc.ExecuteNonQuery()
                    CreateGroupIndexes(TableName, conMgr)
                Case "TreeTable"
                    dbc.CommandText = "CREATE TABLE TreeTable (RowID INTEGER PRIMARY KEY, FamilyValue nvarchar(50) DEFAULT '' NOT NULL, FamilyText nvarchar(255) DEFAULT '' NOT NULL)"
                    dbc.ExecuteNonQuery()
                    CreateGroupIndexes(TableName, conMgr)
                Case "SettingsTable"
                    dbc.CommandText = "CREATE TABLE SettingsTable (RowID INTEGER PRIMARY KEY, VariableName nvarchar(25) DEFAULT '' NOT NULL, VariableValue float DEFAULT 0 NOT NULL, VariableText nvarchar(1000) DEFAULT '' NOT NULL, VariableBlob blob)"
                    dbc.ExecuteNonQuery()
                    CreateGroupIndexes(TableName, conMgr)
                Case "GlobalVars"
                    ' Each row holds a named variable with a Type number plus both a string value
                    ' and a double value, each defaulting to '' and 0.
                    dbc.CommandText = "CREATE TABLE GlobalVars (RowID INTEGER PRIMARY KEY, VarName Nchar(80) DEFAULT '' NOT NULL, Type int64 DEFAULT 0 NOT NULL, StringValue nvarchar(80) DEFAULT '' NOT NULL, DoubleValue float DEFAULT 0 NOT NULL)"
                    dbc.ExecuteNonQuery()
                    CreateGroupIndexes(TableName, conMgr)
                Case "FieldNames"
                    ' Same layout as the article FieldNames table except for ColumnXLFormula,
                    ' which this version does not have.
                    dbc.CommandText = "CREATE TABLE FieldNames (RowID INTEGER PRIMARY KEY, HardColumnName Nchar(80) DEFAULT '' NOT NULL, ColumnId Nchar(80) DEFAULT '' NOT NULL, FromWhichTable integer DEFAULT 0 NOT NULL , SetOfFields Nchar(80) DEFAULT '' NOT NULL , SetOfFieldName nvarchar(150) DEFAULT '' NOT NULL , FieldBehavior Nchar(25) DEFAULT '' NOT NULL , UseWhat integer DEFAULT 0 NOT NULL , ShownFieldName nvarchar(150) DEFAULT '' NOT NULL , ParentName nvarchar(150) DEFAULT '' NOT NULL , DefaultValueTextField nvarchar(50) DEFAULT '' NOT NULL , DefaultValueNumericField float DEFAULT 0 NOT NULL , FieldFormat integer DEFAULT 0 NOT NULL , FieldSize integer DEFAULT 0 NOT NULL , PositionOfField integer DEFAULT 0 NOT NULL, NumberFormat nvarchar(50) DEFAULT '' NOT NULL , HAlign integer DEFAULT 0 NOT NULL , VAlign integer DEFAULT 0 NOT NULL , Width integer DEFAULT 0 NOT NULL , BackColor integer DEFAULT 0 NOT NULL , ForeColor integer DEFAULT 0 NOT NULL , AllowEntry integer DEFAULT 0 NOT NULL , DoNotWordWrap integer DEFAULT 0 NOT NULL , FontShape integer DEFAULT 0 NOT NULL , FontSize integer DEFAULT 0 NOT NULL , FontName nvarchar(30) DEFAULT '' NOT NULL , Allowed integer DEFAULT 1 NOT NULL , AllowFormat integer DEFAULT 1 NOT NULL , Visible integer DEFAULT 1 NOT NULL , ReservedForSystem integer DEFAULT 0 NOT NULL)"
                    dbc.ExecuteNonQuery()
                    CreateGroupIndexes(TableName, conMgr)
                Case "Environ"
                    dbc.CommandText = "CREATE TABLE Environ (RowID INTEGER PRIMARY KEY, ID nchar(60) DEFAULT '' NOT NULL , ProgressStatementItBelongs tinyint DEFAULT 0 NOT NULL , FileName nvarchar(260) DEFAULT '' NOT NULL , BinaryData blob)"
                    dbc.ExecuteNonQuery()
                    CreateGroupIndexes(TableName, conMgr)
                Case Else
                    ' Neither a table nor indexes are created, because CreateGroupIndexes is only
                    ' called inside the matched cases.
                    MyMsgBoxForAPI(My.Resources.INTERNALWRONGA & TableName, MsgBoxStyle.Exclamation, "", Nothing)
            End Select
        End Using
    End Sub

End Class

End Namespace
