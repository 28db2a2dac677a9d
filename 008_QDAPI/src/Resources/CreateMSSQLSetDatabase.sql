-- CreateMSSQLSetDatabase.sql: the tables of a server (SQL Server) set database, the same as the file database
-- tables of Common.ArticleAndGroupTables.vb CreateGroupTable; run by ConnectionManager.ExecuteSQLFile, batches split on GO.
CREATE TABLE Groups (
    RowID bigint IDENTITY(1,1) PRIMARY KEY,
    Description nvarchar(1000) DEFAULT '' NOT NULL,
    Reference nvarchar(100) DEFAULT '' NOT NULL,
    Family nvarchar(50) DEFAULT '' NOT NULL,
    Manufacturer nvarchar(50) DEFAULT '' NOT NULL,
    UserDefinedField nvarchar(50) DEFAULT '' NOT NULL,
    Unit nvarchar(25) DEFAULT '' NOT NULL,
    ForcedSellingPricePerUnit float DEFAULT 0 NOT NULL,
    TakeForcedSellingPrice bit DEFAULT 0 NOT NULL,
    LockTheGroup tinyint DEFAULT 0 NOT NULL,
    ArticleDate float DEFAULT 2415020.5 NOT NULL,
    AlterDate float DEFAULT 2415020.5 NOT NULL,
    LastUserInformation varchar(25) DEFAULT '' NOT NULL,
    KeepDepths integer DEFAULT 0 NOT NULL,
    EmbeddedExcel varbinary(max),
    EmbeddedWord varbinary(max),
    SetImage varbinary(max)
)
GO
CREATE TABLE xTendedFieldData (
    RowID bigint IDENTITY(1,1) PRIMARY KEY,
    IDInGroups bigint DEFAULT 0 NOT NULL,
    ColumnId Nchar(80) DEFAULT '' NOT NULL,
    NumericValues float DEFAULT 0,
    TextValue nvarchar(1000) DEFAULT '' NOT NULL,
    Anydocument varbinary(max)
)
GO
CREATE TABLE FieldNames (
    RowID bigint IDENTITY(1,1) PRIMARY KEY,
    HardColumnName Nchar(80) DEFAULT '' NOT NULL,
    ColumnId Nchar(80) DEFAULT '' NOT NULL,
    FromWhichTable integer DEFAULT 0 NOT NULL,
    SetOfFields Nchar(80) DEFAULT '' NOT NULL,
    SetOfFieldName nvarchar(150) DEFAULT '' NOT NULL,
    FieldBehavior Nchar(25) DEFAULT '' NOT NULL,
    UseWhat integer DEFAULT 0 NOT NULL,
    ShownFieldName nvarchar(150) DEFAULT '' NOT NULL,
    ParentName nvarchar(150) DEFAULT '' NOT NULL,
    DefaultValueTextField nvarchar(50) DEFAULT '' NOT NULL,
    DefaultValueNumericField float DEFAULT 0 NOT NULL,
    FieldFormat integer DEFAULT 0 NOT NULL,
    FieldSize integer DEFAULT 0 NOT NULL,
    PositionOfField integer DEFAULT 0 NOT NULL,
    NumberFormat nvarchar(50) DEFAULT '' NOT NULL,
    HAlign integer DEFAULT 0 NOT NULL,
    VAlign integer DEFAULT 0 NOT NULL,
    Width integer DEFAULT 0 NOT NULL,
    BackColor integer DEFAULT 0 NOT NULL,
    ForeColor integer DEFAULT 0 NOT NULL,
    AllowEntry integer DEFAULT 0 NOT NULL,
    DoNotWordWrap integer DEFAULT 0 NOT NULL,
    FontShape integer DEFAULT 0 NOT NULL,
    FontSize integer DEFAULT 0 NOT NULL,
    FontName nvarchar(30) DEFAULT '' NOT NULL,
    Allowed integer DEFAULT 1 NOT NULL,
    AllowFormat integer DEFAULT 1 NOT NULL,
    Visible integer DEFAULT 1 NOT NULL,
    ReservedForSystem integer DEFAULT 0 NOT NULL
)
GO
CREATE TABLE TreeTable (
    RowID bigint IDENTITY(1,1) PRIMARY KEY,
    FamilyValue nvarchar(50) DEFAULT '' NOT NULL,
    FamilyText nvarchar(255) DEFAULT '' NOT NULL
)
GO
CREATE TABLE SettingsTable (
    RowID bigint IDENTITY(1,1) PRIMARY KEY,
    VariableName nvarchar(25) DEFAULT '' NOT NULL,
    VariableValue float DEFAULT 0 NOT NULL,
    VariableText nvarchar(1000) DEFAULT '' NOT NULL,
    VariableBlob varbinary(max)
)
GO
CREATE TABLE GlobalVars (
    RowID bigint IDENTITY(1,1) PRIMARY KEY,
    VarName Nchar(80) DEFAULT '' NOT NULL,
    Type bigint DEFAULT 0 NOT NULL,
    StringValue nvarchar(80) DEFAULT '' NOT NULL,
    DoubleValue float DEFAULT 0 NOT NULL
)
GO
CREATE TABLE Environ (
    RowID bigint IDENTITY(1,1) PRIMARY KEY,
    ID nchar(60) DEFAULT '' NOT NULL,
    ProgressStatementItBelongs tinyint DEFAULT 0 NOT NULL,
    FileName nvarchar(260) DEFAULT '' NOT NULL,
    BinaryData varbinary(max)
)
GO
