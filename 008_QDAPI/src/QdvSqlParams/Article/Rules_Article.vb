' Declares one class per table, each holding shared read-only SqlParam descriptors, one per
' column: field definitions, a family tree, a settings store, supplier prices, rebates and rebate
' headers. Every descriptor is built from six positional arguments: the column name string, a
' DbType, a type-name string, a size, a fifth value (empty string, 0, 1, Nothing or a fixed
' number), and a Boolean. These fields are initialized when their class is first touched and
' cannot be reassigned afterwards. The classes do not reference each other, so they can be used in
' any order.
Imports Qdv.CommonApi
Imports QDAPI.QdvSqlParams.Article
Imports LorsaTro.Data
Imports SpreadsheetGear

Namespace QDAPI.QdvSqlParams.Article
    ''' <summary>
    ''' Column set for a table of field definitions. It covers how a field is identified
    ''' (HardColumnName, ColumnId), where it comes from (FromWhichTable, SetOfFields), default
    ''' values split into a text column and a numeric column, and display settings such as
    ''' alignment, colours, font and width. Allowed, AllowFormat and Visible are the only Int32
    ''' entries here whose fifth argument is 1 instead of 0.
    ''' </summary>
    Public Class FieldNamesParams

        ''' <summary>ID, unique in the table. Most of the time, the RowID is a better candidate, as  it does not change between versions.</summary>
        Public Shared ReadOnly RowID As New SqlParam("RowID", DbType.Int64, "integer", 8, Nothing, False)

        ''' <summary>
        ''' HardColumnName and ColumnId use the fixed-width "nchar" type name with size 80. The
        ''' longer display names further down use "nvarchar" with size 150.
        ''' </summary>
        Public Shared ReadOnly HardColumnName As New SqlParam("HardColumnName", DbType.String, "nchar", 80, "", False)

        Public Shared ReadOnly ColumnId As New SqlParam("ColumnId", DbType.String, "nchar", 80, "", False)

        ''' <summary>
        ''' Integer entries in both files pass 8 as the size even when the DbType is Int32, which is
        ''' four bytes. The size argument therefore does not follow the DbType width, and new Int32
        ''' columns should copy this pattern rather than pass 4.
        ''' </summary>
        Public Shared ReadOnly FromWhichTable As New SqlParam("FromWhichTable", DbType.Int32, "integer", 8, 0, False)

        Public Shared ReadOnly SetOfFields As New SqlParam("SetOfFields", DbType.String, "nchar", 80, "", False)

        Public Shared ReadOnly SetOfFieldName As New SqlParam("SetOfFieldName", DbType.String, "nvarchar", 150, "", False)

        Public Shared ReadOnly FieldBehavior As New SqlParam("FieldBehavior", DbType.String, "nchar", 25, "", False)

        Public Shared ReadOnly UseWhat As New SqlParam("UseWhat", DbType.Int32, "integer", 8, 0, False)

        Public Shared ReadOnly ShownFieldName As New SqlParam("ShownFieldName", DbType.String, "nvarchar", 150, "", False)

        Public Shared ReadOnly ParentName As New SqlParam("ParentName", DbType.String, "nvarchar", 150, "", False)

        ''' <summary>
        ''' Default values are kept as two columns of different types: this nvarchar(50) text column
        ''' and the Double column below. Each has its own empty or zero fifth argument.
        ''' </summary>
        Public Shared ReadOnly DefaultValueTextField As New SqlParam("DefaultValueTextField", DbType.String, "nvarchar", 50, "", False)

        ''' <summary>
        ''' Double entries in both files use the "float" type name with size 8, and all but the date
        ''' and CoC columns pass 0 as the fifth argument.
        ''' </summary>
        Public Shared ReadOnly DefaultValueNumericField As New SqlParam("DefaultValueNumericField", DbType.Double, "float", 8, 0, False)

        Public Shared ReadOnly FieldFormat As New SqlParam("FieldFormat", DbType.Int32, "integer", 8, 0, False)

        ''' <summary>Field size for text fields</summary>
        Public Shared ReadOnly FieldSize As New SqlParam("FieldSize", DbType.Int32, "integer", 8, 0, False)

        Public Shared ReadOnly PositionOfField As New SqlParam("PositionOfField", DbType.Int32, "integer", 8, 0, False)

        Public Shared ReadOnly NumberFormat As New SqlParam("NumberFormat", DbType.String, "nvarchar", 50, "", False)

        Public Shared ReadOnly HAlign As New SqlParam("HAlign", DbType.Int32, "integer", 8, 0, False)

        Public Shared ReadOnly VAlign As New SqlParam("VAlign", DbType.Int32, "integer", 8, 0, False)

        Public Shared ReadOnly Width As New SqlParam("Width", DbType.Int32, "integer", 8, 0, False)

        ''' <summary>
        ''' Colours are held as plain Int32 integers, with 0 as the fifth argument, for both
        ''' BackColor and ForeColor.
        ''' </summary>
        Public Shared ReadOnly BackColor As New SqlParam("BackColor", DbType.Int32, "integer", 8, 0, False)

        Public Shared ReadOnly ForeColor As New SqlParam("ForeColor", DbType.Int32, "integer", 8, 0, False)

        Public Shared ReadOnly AllowEntry As New SqlParam("AllowEntry", DbType.Int32, "integer", 8, 0, False)

        Public Shared ReadOnly DoNotWordWrap As New SqlParam("DoNotWordWrap", DbType.Int32, "integer", 8, 0, False)

        Public Shared ReadOnly FontShape As New SqlParam("FontShape", DbType.Int32, "integer", 8, 0, False)

        Public Shared ReadOnly FontSize As New SqlParam("FontSize", DbType.Int32, "integer", 8, 0, False)

        ''' <summary>
        ''' FontName is limited to nvarchar 30, the narrowest text column in this class.
        ''' </summary>
        Public Shared ReadOnly FontName As New SqlParam("FontName", DbType.String, "nvarchar", 30, "", False)

        Public Shared ReadOnly Allowed As New SqlParam("Allowed", DbType.Int32, "integer", 8, 1, False)

        Public Shared ReadOnly AllowFormat As New SqlParam("AllowFormat", DbType.Int32, "integer", 8, 1, False)

        Public Shared ReadOnly Visible As New SqlParam("Visible", DbType.Int32, "integer", 8, 1, False)

        Public Shared ReadOnly ReservedForSystem As New SqlParam("ReservedForSystem", DbType.Int32, "integer", 8, 0, False)

    End Class

    ''' <summary>
    ''' Family tree table with two text columns beside RowID: a 50-wide value and a 255-wide text.
    ''' </summary>
    Public Class TreeTableParams

        ''' <summary>ID, unique in the table. Most of the time, the RowID is a better candidate, as the HexIndex does not change between versions.</summary>
        Public Shared ReadOnly RowID As New SqlParam("RowID", DbType.Int64, "integer", 8, Nothing, False)

        Public Shared ReadOnly FamilyValue As New SqlParam("FamilyValue", DbType.String, "nvarchar", 50, "", False)

        Public Shared ReadOnly FamilyText As New SqlParam("FamilyText", DbType.String, "nvarchar", 255, "", False)

    End Class
    ''' <Summary>
    ''' Table qui donne des infos sur les tables
    ''' </Summary>
    Public Class SettingsTableParams

        ''' <summary>ID, unique in the table. Most of the time, the RowID is a better candidate, as the HexIndex does not change between versions.</summary>
        Public Shared ReadOnly RowID As New SqlParam("RowID", DbType.Int64, "integer", 8, Nothing, False)

        ''' <summary>
        ''' Each settings row is keyed by a 25-wide name and carries three value columns of
        ''' different types: a Double, text up to 1000 characters, and the binary blob below.
        ''' </summary>
        Public Shared ReadOnly VariableName As New SqlParam("VariableName", DbType.String, "nvarchar", 25, "", False)

        Public Shared ReadOnly VariableValue As New SqlParam("VariableValue", DbType.Double, "float", 8, 0, False)

        Public Shared ReadOnly VariableText As New SqlParam("VariableText", DbType.String, "nvarchar", 1000, "", False)

        ''' <summary>
        ''' Binary entries use DbType.Binary, the "blob" type name, a size of 2147483647
        ''' (Int32.MaxValue) and Nothing. They are the only entries in either file whose last
        ''' argument is True.
        ''' </summary>
        Public Shared ReadOnly VariableBlob As New SqlParam("VariableBlob", DbType.Binary, "blob", 2147483647, Nothing, True)

    End Class

    ''' <summary>
    ''' Supplier price rows: a supplier name, rebate code, unit, three-letter currency, price,
    ''' rebate, two date columns and the last user.
    ''' </summary>
    Public Class SuppliersParams

        ''' <summary>ID, unique in the table. Most of the time, the RowID is a better candidate, as the HexIndex does not change between versions.</summary>
        Public Shared ReadOnly RowID As New SqlParam("RowID", DbType.Int64, "integer", 8, Nothing, False)

        ''' <summary>
        ''' Typed Int64 like RowID, but with the type name "int64" and 0 instead of Nothing as the
        ''' fifth argument; it is the same form as the Version columns.
        ''' </summary>
        Public Shared ReadOnly RowIDinColumnsDataMT As New SqlParam("RowIDinColumnsDataMT", DbType.Int64, "int64", 8, 0, False)

        Public Shared ReadOnly SupplierName As New SqlParam("SupplierName", DbType.String, "nvarchar", 50, "", False)

        Public Shared ReadOnly RebateCode As New SqlParam("RebateCode", DbType.String, "nvarchar", 25, "", False)

        Public Shared ReadOnly Unit As New SqlParam("Unit", DbType.String, "nvarchar", 25, "", False)

        ''' <summary>
        ''' Currency is the only column fixed at three characters, using "nchar".
        ''' </summary>
        Public Shared ReadOnly Currency As New SqlParam("Currency", DbType.String, "nchar", 3, "", False)

        Public Shared ReadOnly PricePerUnit As New SqlParam("PricePerUnit", DbType.Double, "float", 8, 0, False)

        Public Shared ReadOnly Rebate As New SqlParam("Rebate", DbType.Double, "float", 8, 0, False)

        ''' <summary>
        ''' Dates are stored as Double "float" columns. Every date column in this file, including
        ''' AlterDate, passes the same constant 2415020.5 as its fifth argument instead of 0.
        ''' </summary>
        Public Shared ReadOnly ArticleDate As New SqlParam("ArticleDate", DbType.Double, "float", 8, 2415020.5, False)

        Public Shared ReadOnly AlterDate As New SqlParam("AlterDate", DbType.Double, "float", 8, 2415020.5, False)

        ''' <summary>
        ''' This is the only column in either file that uses the non-Unicode "varchar" type name.
        ''' </summary>
        Public Shared ReadOnly LastUserInformation As New SqlParam("LastUserInformation", DbType.String, "varchar", 25, "", False)

    End Class
    ''' <summary>
    ''' Rebate rows keyed by manufacturer, supplier and rebate code, each with a Rebate, a
    ''' DerogationRebate, a UseDerogation Int32, a label of up to 500 characters and a comment of up
    ''' to 1000.
    ''' </summary>
    Public Class RebatesParams

        ''' <summary>ID, unique in the table. Most of the time, the RowID is a better candidate, as the HexIndex does not change between versions.</summary>
        Public Shared ReadOnly RowID As New SqlParam("RowID", DbType.Int64, "integer", 8, Nothing, False)

        ''' <summary>Version of rebate set, we take the Stamp of when the PART table was first modified</summary>
        Public Shared ReadOnly Version As New SqlParam("Version", DbType.Int64, "int64", 8, 0, False)

        ''' <summary>
        ''' The field is called DateParam, but the column name passed is "Date". This holds for both
        ''' DateParam fields, and they are the only entries in either file whose field name differs
        ''' from the first argument.
        ''' </summary>
        Public Shared ReadOnly DateParam As New SqlParam("Date", DbType.Double, "float", 8, 2415020.5, False)

        Public Shared ReadOnly ManufacturerCode As New SqlParam("ManufacturerCode", DbType.String, "nvarchar", 50, "", False)

        Public Shared ReadOnly SupplierCode As New SqlParam("SupplierCode", DbType.String, "nvarchar", 50, "", False)

        Public Shared ReadOnly RebateCode As New SqlParam("RebateCode", DbType.String, "nvarchar", 25, "", False)

        Public Shared ReadOnly Rebate As New SqlParam("Rebate", DbType.Double, "float", 8, 0, False)

        Public Shared ReadOnly DerogationRebate As New SqlParam("DerogationRebate", DbType.Double, "float", 8, 0, False)

        Public Shared ReadOnly UseDerogation As New SqlParam("UseDerogation", DbType.Int32, "integer", 8, 0, False)

        Public Shared ReadOnly RebateLabel As New SqlParam("RebateLabel", DbType.String, "nvarchar", 500, "", False)

        Public Shared ReadOnly RebateComment As New SqlParam("RebateComment", DbType.String, "nvarchar", 1000, "", False)

    End Class

    ''' <summary>
    ''' Header rows for rebate sets. Version, Date and ManufacturerCode are declared here with
    ''' exactly the same arguments as in RebatesParams. The class adds an issue date, previous
    ''' manufacturer code and name, an applicable date range, a supplier flag and two binary
    ''' columns.
    ''' </summary>
    Public Class Rebates_HeaderParams

        ''' <summary>ID, unique in the table. Most of the time, the RowID is a better candidate, as the HexIndex does not change between versions.</summary>
        Public Shared ReadOnly RowID As New SqlParam("RowID", DbType.Int64, "integer", 8, Nothing, False)

        Public Shared ReadOnly DateOfIssue As New SqlParam("DateOfIssue", DbType.Double, "float", 8, 2415020.5, False)

        ''' <summary>
        ''' Same column name, type and fifth value as RebatesParams.DateParam, so both tables
        ''' describe "Date" identically.
        ''' </summary>
        Public Shared ReadOnly DateParam As New SqlParam("Date", DbType.Double, "float", 8, 2415020.5, False)

        ''' <summary>Version of rebate set, we take the Stamp of when the PART table was first modified</summary>
        Public Shared ReadOnly Version As New SqlParam("Version", DbType.Int64, "int64", 8, 0, False)

        Public Shared ReadOnly ManufacturerCode As New SqlParam("ManufacturerCode", DbType.String, "nvarchar", 50, "", False)

        ''' <summary>
        ''' The previous manufacturer code and name mirror the current ones exactly in type and size
        ''' (50 and 100).
        ''' </summary>
        Public Shared ReadOnly PreviousManufacturerCode As New SqlParam("PreviousManufacturerCode", DbType.String, "nvarchar", 50, "", False)

        Public Shared ReadOnly IsSupplier As New SqlParam("IsSupplier", DbType.Int32, "integer", 8, 0, False)

        Public Shared ReadOnly ManufacturerName As New SqlParam("ManufacturerName", DbType.String, "nvarchar", 100, "", False)

        Public Shared ReadOnly PreviousManufacturerName As New SqlParam("PreviousManufacturerName", DbType.String, "nvarchar", 100, "", False)

        ''' <summary>
        ''' ApplicableStartDate and ApplicableEndDate follow the same Double-with-constant pattern
        ''' as the other date columns.
        ''' </summary>
        Public Shared ReadOnly ApplicableStartDate As New SqlParam("ApplicableStartDate", DbType.Double, "float", 8, 2415020.5, False)

        Public Shared ReadOnly ApplicableEndDate As New SqlParam("ApplicableEndDate", DbType.Double, "float", 8, 2415020.5, False)

        Public Shared ReadOnly GenericInformation As New SqlParam("GenericInformation", DbType.Binary, "blob", 2147483647, Nothing, True)

        ''' <summary>
        ''' IsEncrypted is a plain Int32 placed between the two blob columns. Nothing here ties it
        ''' to DataEncryption beyond the naming.
        ''' </summary>
        Public Shared ReadOnly IsEncrypted As New SqlParam("IsEncrypted", DbType.Int32, "integer", 8, 0, False)

        Public Shared ReadOnly DataEncryption As New SqlParam("DataEncryption", DbType.Binary, "blob", 2147483647, Nothing, True)

        ''' <summary>
        ''' At nvarchar 2000, Comment is the widest text column in either file.
        ''' </summary>
        Public Shared ReadOnly Comment As New SqlParam("Comment", DbType.String, "nvarchar", 2000, "", False)

    End Class

End Namespace
