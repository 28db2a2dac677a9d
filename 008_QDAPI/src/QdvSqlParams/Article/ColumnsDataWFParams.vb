Imports LorsaTro.Data
Imports LorsaTro.Data.SqlParam
Imports System.Data

Namespace QDAPI.QdvSqlParams.Article
''' <summary>
''' Mirrors ColumnsDataMTParams with WF suffixes. TimePerUnit and TimeKindID take the place of the
''' cost, currency, material kind and rebate columns.
''' </summary>
Public Class ColumnsDataWFParams
    Public Shared ReadOnly RowID As New SqlParam("RowID", DbType.Int64, "integer", 8, Nothing, False)
    Public Shared ReadOnly SetOfFields As New SqlParam("SetOfFields", DbType.String, "nchar", 80, "", False)
    Public Shared ReadOnly IDInArticles As New SqlParam("IDInArticles", DbType.Int64, "int64", 8, 0, False)
    Public Shared ReadOnly TimePerUnit As New SqlParam("TimePerUnit", DbType.Double, "float", 8, 0, False)
    Public Shared ReadOnly TimeKindID As New SqlParam("TimeKindID", DbType.String, "nchar", 15, "", False)
    ''' <summary>
    ''' Like CoefficientMT, the only Double here whose fifth argument is 1 rather than 0.
    ''' </summary>
    Public Shared ReadOnly CoefficientWF As New SqlParam("CoefficientWF", DbType.Double, "float", 8, 1, False)
    Public Shared ReadOnly ForcedSellingCoefficientWF As New SqlParam("ForcedSellingCoefficientWF", DbType.Double, "float", 8, 0, False)
    Public Shared ReadOnly ForcedSellingPricePerUnitWF As New SqlParam("ForcedSellingPricePerUnitWF", DbType.Double, "float", 8, 0, False)

    Public Shared ReadOnly CurrencyOfForcedPriceWF As New SqlParam("CurrencyOfForcedPriceWF", DbType.String, "nchar", 3, "", False)

    Public Shared ReadOnly TakeForcedSellingPriceWF As New SqlParam("TakeForcedSellingPriceWF", DbType.Byte, "byte",
                                                            Int32.MaxValue, 0, False)

    ''' <summary>
    ''' Must follow the fields it lists, since Shared initializers run in textual order. It holds
    ''' all ten members in declaration order.
    ''' </summary>
    Public Shared AllParams As IEnumerable(Of SqlParam) =
        New SqlParam() {RowID, SetOfFields, IDInArticles, TimePerUnit, TimeKindID, CoefficientWF,
                         ForcedSellingCoefficientWF, ForcedSellingPricePerUnitWF, CurrencyOfForcedPriceWF,  TakeForcedSellingPriceWF}
End Class
End Namespace
