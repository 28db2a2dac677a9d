-- CreateMSSQLArticleDatabase.sql: the tables of a server (SQL Server) article database, the same as the file database
-- tables of Common.ArticleAndGroupTables.vb CreateArticleTable and Common.GroupIndexesAndSqlValues.vb CreateRebatesTable; run by ConnectionManager.ExecuteSQLFile, batches split on GO.
CREATE TABLE Articles (
    RowID bigint IDENTITY(1,1) PRIMARY KEY,
    Description nvarchar(1000) DEFAULT '' NOT NULL,
    Reference nvarchar(100) DEFAULT '' NOT NULL,
    Family nvarchar(50) DEFAULT '' NOT NULL,
    UserDefinedField nvarchar(50) DEFAULT '' NOT NULL,
    Manufacturer nvarchar(50) DEFAULT '' NOT NULL,
    Unit nvarchar(25) DEFAULT '' NOT NULL,
    ForcedSellingPricePerUnit float DEFAULT 0 NOT NULL,
    CurrencyOfForcedPrice nchar(3) DEFAULT '' NOT NULL,
    TakeForcedSellingPrice tinyint DEFAULT 0 NOT NULL,
    ArticleDate float DEFAULT 2415020.5 NOT NULL,
    AlterDate float DEFAULT 2415020.5 NOT NULL,
    LastUserInformation varchar(25) DEFAULT '' NOT NULL,
    DatabasePath tinyint DEFAULT 0 NOT NULL,
    DatabaseSource nvarchar(255) DEFAULT '' NOT NULL,
    EmbeddedExcel varbinary(max),
    EmbeddedWord varbinary(max)
)
GO
CREATE TABLE ColumnsDataMT (
    RowID bigint IDENTITY(1,1) PRIMARY KEY,
    SetOfFields Nchar(80) DEFAULT '' NOT NULL,
    IDInArticles integer DEFAULT 0 NOT NULL,
    CostPerUnitMT float DEFAULT 0 NOT NULL,
    CurrencyMT nchar(3) DEFAULT '' NOT NULL,
    MaterialKindID nchar(15) DEFAULT '' NOT NULL,
    Rebate float DEFAULT 0 NOT NULL,
    RebateCode nvarchar(25) DEFAULT '' NOT NULL,
    CoefficientMT float DEFAULT 1 NOT NULL,
    ForcedSellingCoefficientMT float DEFAULT 0 NOT NULL,
    ForcedSellingPricePerUnitMT float DEFAULT 0 NOT NULL,
    CurrencyOfForcedPriceMT nchar(3) DEFAULT '' NOT NULL,
    TakeForcedSellingPriceMT tinyint DEFAULT 0 NOT NULL
)
GO
CREATE TABLE ColumnsDataWF (
    RowID bigint IDENTITY(1,1) PRIMARY KEY,
    SetOfFields nchar(80) DEFAULT '' NOT NULL,
    IDInArticles integer DEFAULT 0 NOT NULL,
    TimePerUnit float DEFAULT 0 NOT NULL,
    TimeKindID nchar(15) DEFAULT '' NOT NULL,
    CoefficientWF float DEFAULT 1 NOT NULL,
    ForcedSellingCoefficientWF float DEFAULT 0 NOT NULL,
    ForcedSellingPricePerUnitWF float DEFAULT 0 NOT NULL,
    CurrencyOfForcedPriceWF nchar(3) DEFAULT '' NOT NULL,
    TakeForcedSellingPriceWF tinyint DEFAULT 0 NOT NULL
)
GO
CREATE TABLE xTendedFieldData (
    RowID bigint IDENTITY(1,1) PRIMARY KEY,
    ColumnId nchar(80) DEFAULT '' NOT NULL,
    IDInArticles integer DEFAULT 0 NOT NULL,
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
    ColumnXLFormula nvarchar(2000) DEFAULT '' NOT NULL,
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
CREATE TABLE Suppliers (
    RowID bigint IDENTITY(1,1) PRIMARY KEY,
    RowIDinColumnsDataMT integer DEFAULT 0 NOT NULL,
    SupplierName nvarchar(50) DEFAULT '' NOT NULL,
    RebateCode nvarchar(25) DEFAULT '' NOT NULL,
    Unit nvarchar(25) DEFAULT '' NOT NULL,
    Currency nchar(3) DEFAULT '' NOT NULL,
    PricePerUnit float DEFAULT 0 NOT NULL,
    Rebate float DEFAULT 0 NOT NULL,
    ArticleDate float DEFAULT 2415020.5 NOT NULL,
    AlterDate float DEFAULT 2415020.5 NOT NULL,
    LastUserInformation varchar(25) DEFAULT '' NOT NULL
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
CREATE TABLE Rebates (
    RowID bigint IDENTITY(1,1) PRIMARY KEY,
    Version integer DEFAULT 0 NOT NULL,
    Date float DEFAULT 2415020.5 NOT NULL,
    ManufacturerCode nvarchar(50) DEFAULT '' NOT NULL,
    SupplierCode nvarchar(50) DEFAULT '' NOT NULL,
    RebateCode nvarchar(25) DEFAULT '' NOT NULL,
    Rebate float DEFAULT 0 NOT NULL,
    DerogationRebate float DEFAULT 0 NOT NULL,
    UseDerogation integer DEFAULT 0 NOT NULL,
    RebateLabel nvarchar(500) DEFAULT '' NOT NULL,
    RebateComment nvarchar(1000) DEFAULT '' NOT NULL
)
GO
CREATE TABLE Rebates_Header (
    RowID bigint IDENTITY(1,1) PRIMARY KEY,
    DateOfIssue float DEFAULT 2415020.5 NOT NULL,
    Date float DEFAULT 2415020.5 NOT NULL,
    Version integer DEFAULT 0 NOT NULL,
    ManufacturerCode nvarchar(50) DEFAULT '' NOT NULL,
    PreviousManufacturerCode nvarchar(50) DEFAULT '' NOT NULL,
    IsSupplier integer DEFAULT 0 NOT NULL,
    ManufacturerName nvarchar(100) DEFAULT '' NOT NULL,
    PreviousManufacturerName nvarchar(100) DEFAULT '' NOT NULL,
    ApplicableStartDate float DEFAULT 2415020.5 NOT NULL,
    ApplicableEndDate float DEFAULT 2415020.5 NOT NULL,
    GenericInformation varbinary(max),
    IsEncrypted integer DEFAULT 0 NOT NULL,
    DataEncryption varbinary(max),
    Comment nvarchar(2000) DEFAULT '' NOT NULL
)
GO
CREATE TABLE Rebates_SettingsTable (
    RowID bigint IDENTITY(1,1) PRIMARY KEY,
    VariableName nvarchar(25) DEFAULT '' NOT NULL,
    VariableValue float DEFAULT 0 NOT NULL,
    VariableText nvarchar(1000) DEFAULT '' NOT NULL,
    VariableBlob varbinary(max)
)
GO
