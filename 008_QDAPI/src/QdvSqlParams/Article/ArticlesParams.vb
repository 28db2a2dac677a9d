Imports LorsaTro.Data
Imports LorsaTro.Data.SqlParam
Imports System.Data

Namespace QDAPI.QdvSqlParams.Article
''' <summary>
''' One shared SqlParam per column, each built from the column name, a System.Data.DbType, a type
''' name string and further positional settings. Callers read these through AllParams or by member
''' name.
''' </summary>
Public Class ArticlesParams
    Public Shared ReadOnly RowID As New SqlParam("RowID", DbType.Int64, "integer", 8, Nothing, False)
    Public Shared ReadOnly Description As New SqlParam("Description", DbType.String, "nvarchar", 1000, "", False)
    Public Shared ReadOnly Reference As New SqlParam("Reference", DbType.String, "nvarchar", 100, "", False)
    Public Shared ReadOnly Family As New SqlParam("Family", DbType.String, "nvarchar", 50, "", False)
    Public Shared ReadOnly UserDefinedField As New SqlParam("UserDefinedField", DbType.String, "nvarchar", 50, "", False)
    Public Shared ReadOnly Manufacturer As New SqlParam("Manufacturer", DbType.String, "nvarchar", 50, "", False)
    Public Shared ReadOnly Unit As New SqlParam("Unit", DbType.String, "nvarchar", 25, "", False)
    Public Shared ReadOnly ForcedSellingPricePerUnit As New SqlParam("ForcedSellingPricePerUnit", DbType.Double, "float", 8, 0, False)
    Public Shared ReadOnly CurrencyOfForcedPrice As New SqlParam("CurrencyOfForcedPrice", DbType.String, "nchar", 3, "", False)
    Public Shared ReadOnly TakeForcedSellingPrice As New SqlParam("TakeForcedSellingPrice", DbType.Byte, "byte", Int32.MaxValue, 0, False)
    ''' <summary>
    ''' ArticleDate and AlterDate use DbType.Double rather than a date DbType, and both pass the
    ''' same fifth argument.
    ''' </summary>
    Public Shared ReadOnly ArticleDate As New SqlParam("ArticleDate", DbType.Double, "float", 8, 2415020.5, False)
    Public Shared ReadOnly AlterDate As New SqlParam("AlterDate", DbType.Double, "float", 8, 2415020.5, False)
    Public Shared ReadOnly LastUserInformation As New SqlParam("LastUserInformation", DbType.String, "varchar", 25, "", False)
    Public Shared ReadOnly DatabasePath As New SqlParam("DatabasePath", DbType.Int16, "tinyint", 1, 0, False)
    Public Shared ReadOnly DatabaseSource As New SqlParam("DatabaseSource", DbType.String, "nvarchar", 255, "", False)

    ''' <summary>
    ''' The two blob members are the only ones in this class built with True as the last argument.
    ''' </summary>
    Public Shared ReadOnly EmbeddedExcel As New SqlParam("EmbeddedExcel", DbType.Binary, "blob", Int32.MaxValue, Nothing, True)
    Public Shared ReadOnly EmbeddedWord As New SqlParam("EmbeddedWord", DbType.Binary, "blob", Int32.MaxValue, Nothing, True)

    ''' <summary>
    ''' LReference and LDescription repeat the DbType, type name and size of Reference and
    ''' Description.
    ''' </summary>
    Public Shared ReadOnly LReference As New SqlParam("LReference", DbType.String, "nvarchar", 100, "", False)
    Public Shared ReadOnly LDescription As New SqlParam("LDescription", DbType.String, "nvarchar", 1000, "", False)



    ''' <summary>
    ''' Shared initializers run in textual order, so AllParams must stay below the fields it lists
    ''' or it would capture Nothing entries. It holds all 19 members in declaration order.
    ''' </summary>
    Public Shared AllParams As IEnumerable(Of SqlParam) = New SqlParam() {
        RowID, Description, Reference, Family, UserDefinedField, Manufacturer, Unit, ForcedSellingPricePerUnit,
        CurrencyOfForcedPrice, TakeForcedSellingPrice,ArticleDate, AlterDate, LastUserInformation, DatabasePath,
        DatabaseSource, EmbeddedExcel, EmbeddedWord, LReference, LDescription}

End Class
End Namespace
