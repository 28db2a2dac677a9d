' Declares one holder class per table, each exposing its columns as Shared ReadOnly
' LorsaTro.Data.SqlParam fields built from a column name, a System.Data.DbType, a SQL type name, a
' size, a default value and a final Boolean flag. The classes have no methods or instance state,
' so callers reach a descriptor through the class name, for example GroupsParams.Reference. Each
' field is built once, when its class is first initialized, and that same object is returned on
' every access. Every class begins with an identical RowID descriptor.
Namespace QDAPI.QdvSqlParams.Group
''' <summary>
''' Column descriptors for the groups table; the string columns default to String.Empty, and the
''' numeric and flag columns default to 0 apart from the two date columns.
''' </summary>
Public Class GroupsParams
    ''' <summary>
    ''' RowID is the only descriptor in this class whose default is Nothing rather than a value; the
    ''' same declaration is repeated in each class below.
    ''' </summary>
    Public Shared ReadOnly RowID As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("RowID", DbType.Int64, "integer", 8, Nothing, False)
    Public Shared ReadOnly Description As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("Description", DbType.String, "nvarchar", 1000, String.Empty, False)
    Public Shared ReadOnly Reference As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("Reference", DbType.String, "nvarchar", 100, String.Empty, False)
    Public Shared ReadOnly Family As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("Family", DbType.String, "nvarchar", 50, String.Empty, False)
    Public Shared ReadOnly Manufacturer As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("Manufacturer", DbType.String, "nvarchar", 50, String.Empty, False)
    Public Shared ReadOnly UserDefinedField As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("UserDefinedField", DbType.String, "nvarchar", 50, String.Empty, False)
    Public Shared ReadOnly Unit As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("Unit", DbType.String, "nvarchar", 25, String.Empty, False)
    Public Shared ReadOnly ForcedSellingPricePerUnit As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("ForcedSellingPricePerUnit", DbType.Double, "float", 8, 0, False)
    ''' <summary>
    ''' Pairs DbType.Boolean with the "boolean" type name, while the default is the Integer literal
    ''' 0 rather than False.
    ''' </summary>
    Public Shared ReadOnly TakeForcedSellingPrice As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("TakeForcedSellingPrice", DbType.Boolean, "boolean", 1, 0, False)
    ''' <summary>
    ''' DbType.Int16 is paired with the "tinyint" type name and a size of 1, so the DbType and the
    ''' type name differ in width here.
    ''' </summary>
    Public Shared ReadOnly LockTheGroup As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("LockTheGroup", DbType.Int16, "tinyint", 1, 0, False)
    ''' <summary>
    ''' Both date columns use Double storage and share the same nonzero default, so a row built from
    ''' the defaults does not carry 0 in these columns.
    ''' </summary>
    Public Shared ReadOnly ArticleDate As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("ArticleDate", DbType.Double, "float", 8, 2415020.5, False)
    Public Shared ReadOnly AlterDate As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("AlterDate", DbType.Double, "float", 8, 2415020.5, False)
    Public Shared ReadOnly LastUserInformation As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("LastUserInformation", DbType.String, "varchar", 25, String.Empty, False)
    ''' <summary>
    ''' Uses Int32 with a size of 8, the same size that the Int64 RowID uses, so size and DbType
    ''' width are not kept in step across this file.
    ''' </summary>
    Public Shared ReadOnly KeepDepths As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("KeepDepths", DbType.Int32, "integer", 8, 0, False)
    ''' <summary>
    ''' The three blob columns use Integer.MaxValue as their size and Nothing as their default; in
    ''' this class they are the only columns whose final flag is True.
    ''' </summary>
    Public Shared ReadOnly EmbeddedExcel As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("EmbeddedExcel", DbType.Binary, "blob", Integer.MaxValue, Nothing, True)
    Public Shared ReadOnly EmbeddedWord As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("EmbeddedWord", DbType.Binary, "blob", Integer.MaxValue, Nothing, True)
    Public Shared ReadOnly SetImage As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("SetImage", DbType.Binary, "blob", Integer.MaxValue, Nothing, True)
End Class

''' <summary>
''' Column descriptors for extended field values, one row per column value. Each row carries a
''' number, a text and a binary slot side by side.
''' </summary>
Public Class xTendedFieldDataParams
    Public Shared ReadOnly RowID As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("RowID", DbType.Int64, "integer", 8, Nothing, False)
    ''' <summary>
    ''' Declared with DbType.Int64, the same DbType as GroupsParams.RowID. Its default is typed with
    ''' CLng, so the stored default is a Long rather than an Integer.
    ''' </summary>
    Public Shared ReadOnly IDInGroups As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("IDInGroups", DbType.Int64, "int64", 8, CLng(0), False)
    ''' <summary>
    ''' Declared identically to FieldNamesParams.ColumnId: nchar, 80 long, with an empty default.
    ''' </summary>
    Public Shared ReadOnly ColumnId As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("ColumnId", DbType.String, "nchar", 80, String.Empty, False)
    ''' <summary>
    ''' In this class, this is the one non-blob column whose final flag is True; its default is the
    ''' Double 0 produced by CDbl.
    ''' </summary>
    Public Shared ReadOnly NumericValues As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("NumericValues", DbType.Double, "float", 8, CDbl(0), True)
    Public Shared ReadOnly TextValue As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("TextValue", DbType.String, "nvarchar", 1000, String.Empty, False)
    Public Shared ReadOnly Anydocument As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("Anydocument", DbType.Binary, "blob", Integer.MaxValue, Nothing, True)
End Class

''' <summary>
''' Column descriptors for field definitions: identifiers, display names, defaults and layout
''' settings such as alignment, width, colours and font.
''' </summary>
Public Class FieldNamesParams
    Public Shared ReadOnly RowID As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("RowID", DbType.Int64, "integer", 8, Nothing, False)
    Public Shared ReadOnly HardColumnName As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("HardColumnName", DbType.String, "nchar", 80, String.Empty, False)
    Public Shared ReadOnly ColumnId As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("ColumnId", DbType.String, "nchar", 80, String.Empty, False)
    ''' <summary>
    ''' The integer layout columns from here on share the pattern Int32, "integer", size 8 and
    ''' default 0; only Allowed, AllowFormat and Visible break it.
    ''' </summary>
    Public Shared ReadOnly FromWhichTable As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("FromWhichTable", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly SetOfFields As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("SetOfFields", DbType.String, "nchar", 80, String.Empty, False)
    Public Shared ReadOnly SetOfFieldName As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("SetOfFieldName", DbType.String, "nvarchar", 150, String.Empty, False)
    Public Shared ReadOnly FieldBehavior As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("FieldBehavior", DbType.String, "nchar", 25, String.Empty, False)
    Public Shared ReadOnly UseWhat As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("UseWhat", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly ShownFieldName As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("ShownFieldName", DbType.String, "nvarchar", 150, String.Empty, False)
    Public Shared ReadOnly ParentName As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("ParentName", DbType.String, "nvarchar", 150, String.Empty, False)
    Public Shared ReadOnly DefaultValueTextField As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("DefaultValueTextField", DbType.String, "nvarchar", 50, String.Empty, False)
    ''' <summary>
    ''' Holds the numeric default, while DefaultValueTextField above holds the text default; both
    ''' sit on the same row.
    ''' </summary>
    Public Shared ReadOnly DefaultValueNumericField As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("DefaultValueNumericField", DbType.Double, "float", 8, 0, False)
    Public Shared ReadOnly FieldFormat As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("FieldFormat", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly FieldSize As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("FieldSize", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly PositionOfField As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("PositionOfField", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly NumberFormat As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("NumberFormat", DbType.String, "nvarchar", 50, String.Empty, False)
    Public Shared ReadOnly HAlign As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("HAlign", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly VAlign As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("VAlign", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly Width As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("Width", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly BackColor As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("BackColor", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly ForeColor As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("ForeColor", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly AllowEntry As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("AllowEntry", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly DoNotWordWrap As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("DoNotWordWrap", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly FontShape As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("FontShape", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly FontSize As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("FontSize", DbType.Int32, "integer", 8, 0, False)
    Public Shared ReadOnly FontName As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("FontName", DbType.String, "nvarchar", 30, String.Empty, False)
    ''' <summary>
    ''' Allowed, AllowFormat and Visible default to 1, not 0, so a definition built from the
    ''' defaults starts with these three set.
    ''' </summary>
    Public Shared ReadOnly Allowed As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("Allowed", DbType.Int32, "integer", 8, 1, False)
    Public Shared ReadOnly AllowFormat As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("AllowFormat", DbType.Int32, "integer", 8, 1, False)
    Public Shared ReadOnly Visible As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("Visible", DbType.Int32, "integer", 8, 1, False)
    Public Shared ReadOnly ReservedForSystem As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("ReservedForSystem", DbType.Int32, "integer", 8, 0, False)
End Class

''' <summary>
''' Column descriptors for a two-column value and text table. FamilyValue is limited to 50
''' characters and FamilyText to 255.
''' </summary>
Public Class TreeTableParams
    Public Shared ReadOnly RowID As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("RowID", DbType.Int64, "integer", 8, Nothing, False)
    Public Shared ReadOnly FamilyValue As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("FamilyValue", DbType.String, "nvarchar", 50, String.Empty, False)
    Public Shared ReadOnly FamilyText As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("FamilyText", DbType.String, "nvarchar", 255, String.Empty, False)
End Class

''' <summary>
''' Column descriptors for named settings. A row can carry a numeric value, a text and a blob under
''' one VariableName of up to 25 characters.
''' </summary>
Public Class SettingsTableParams
    Public Shared ReadOnly RowID As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("RowID", DbType.Int64, "integer", 8, Nothing, False)
    Public Shared ReadOnly VariableName As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("VariableName", DbType.String, "nvarchar", 25, String.Empty, False)
    ''' <summary>
    ''' The default is typed with CDbl, so it matches the Double DbType exactly.
    ''' </summary>
    Public Shared ReadOnly VariableValue As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("VariableValue", DbType.Double, "float", 8, CDbl(0), False)
    Public Shared ReadOnly VariableText As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("VariableText", DbType.String, "nvarchar", 1000, String.Empty, False)
    Public Shared ReadOnly VariableBlob As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("VariableBlob", DbType.Binary, "blob", Integer.MaxValue, Nothing, True)
End Class

''' <summary>
''' Column descriptors for named variables. Each row holds a string slot and a double slot next to a
''' Type column.
''' </summary>
Public Class GlobalVarsParams
    Public Shared ReadOnly RowID As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("RowID", DbType.Int64, "integer", 8, Nothing, False)
    Public Shared ReadOnly VarName As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("VarName", DbType.String, "nchar", 80, String.Empty, False)
    ''' <summary>
    ''' The member name Type is valid in Visual Basic and is reached as GlobalVarsParams.Type. Its
    ''' default is a Long produced by CLng.
    ''' </summary>
    Public Shared ReadOnly Type As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("Type", DbType.Int64, "int64", 8, CLng(0), False)
    Public Shared ReadOnly StringValue As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("StringValue", DbType.String, "nvarchar", 80, String.Empty, False)
    Public Shared ReadOnly DoubleValue As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("DoubleValue", DbType.Double, "float", 8, CDbl(0), False)
End Class

''' <summary>
''' Column descriptors for stored files. A row pairs a string ID and a file name with the file's
''' bytes.
''' </summary>
Public Class EnvironParams
    Public Shared ReadOnly RowID As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("RowID", DbType.Int64, "integer", 8, Nothing, False)
    ''' <summary>
    ''' This string ID of up to 40 characters is separate from the Int64 RowID key above.
    ''' </summary>
    Public Shared ReadOnly ID As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("ID", DbType.String, "nchar", 40, String.Empty, False)
    ''' <summary>
    ''' Int16 with the "tinyint" type name and size 1, like GroupsParams.LockTheGroup, but here the
    ''' default is typed as a Short through CShort.
    ''' </summary>
    Public Shared ReadOnly ProgressStatementItBelongs As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("ProgressStatementItBelongs", DbType.Int16, "tinyint", 1, CShort(0), False)
    Public Shared ReadOnly FileName As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("FileName", DbType.String, "nvarchar", 80, String.Empty, False)
    ''' <summary>
    ''' The binary payload follows the same blob pattern as the other classes: Integer.MaxValue
    ''' size, Nothing default and a final flag of True.
    ''' </summary>
    Public Shared ReadOnly BinaryData As LorsaTro.Data.SqlParam = New LorsaTro.Data.SqlParam("BinaryData", DbType.Binary, "blob", Integer.MaxValue, Nothing, True)
End Class
End Namespace
