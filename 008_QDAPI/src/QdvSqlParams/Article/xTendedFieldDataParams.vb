Imports LorsaTro.Data
Imports LorsaTro.Data.SqlParam
Imports System.Data

Namespace QDAPI.QdvSqlParams.Article
''' <summary>
''' Values are split across NumericValues, TextValue and Anydocument, and ColumnId uses the same
''' nchar size of 80 as SetOfFields in the MT and WF classes.
''' </summary>
Public Class xTendedFieldDataParams
    Public Shared ReadOnly RowID As New SqlParam("RowID", DbType.Int64, "integer", 8, Nothing, False)
    Public Shared ReadOnly ColumnId As New SqlParam("ColumnId", DbType.String, "nchar", 80, "", False)
    Public Shared ReadOnly IDInArticles As New SqlParam("IDInArticles", DbType.Int64, "int64", 8, 0, False)
    ''' <summary>
    ''' This and Anydocument are the only members here built with True as the last argument.
    ''' </summary>
    Public Shared ReadOnly NumericValues As New SqlParam("NumericValues", DbType.Double, "float", 8, 0, True)
    Public Shared ReadOnly TextValue As New SqlParam("TextValue", DbType.String, "nvarchar", 1000, "", False)
    Public Shared ReadOnly Anydocument As New SqlParam("Anydocument", DbType.Binary, "blob", Int32.MaxValue, Nothing, True)

    ''' <summary>
    ''' Must stay after the six fields it lists, because Shared initializers run in textual order.
    ''' </summary>
    Public Shared AllParams As IEnumerable(Of SqlParam) =
        New SqlParam() {RowID, ColumnId, IDInArticles, NumericValues, TextValue, Anydocument}
End Class
End Namespace
