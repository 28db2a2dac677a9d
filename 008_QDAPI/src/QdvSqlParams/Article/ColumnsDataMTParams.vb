Imports LorsaTro.Data
Imports LorsaTro.Data.SqlParam
Imports System.Data

Namespace QDAPI.QdvSqlParams.Article
''' <summary>
''' Shared SqlParam descriptors for RowID, SetOfFields, IDInArticles and the columns whose names
''' carry the MT suffix, together with MaterialKindID, Rebate and RebateCode.
''' </summary>
Public Class ColumnsDataMTParams
    Public Shared ReadOnly RowID As New SqlParam("RowID", DbType.Int64, "integer", 8, Nothing, False)
    Public Shared ReadOnly SetOfFields As New SqlParam("SetOfFields", DbType.String, "nchar", 80, "", False)
    ''' <summary>
    ''' Uses DbType.Int64, the same DbType as RowID here and in ArticlesParams.
    ''' </summary>
    Public Shared ReadOnly IDInArticles As New SqlParam("IDInArticles", DbType.Int64, "int64", 8, 0, False)
    Public Shared ReadOnly CostPerUnitMT As New SqlParam("CostPerUnitMT", DbType.Double, "float", 8, 0, False)
    Public Shared ReadOnly CurrencyMT As New SqlParam("CurrencyMT", DbType.String, "nchar", 3, "", False)
    Public Shared ReadOnly MaterialKindID As New SqlParam("MaterialKindID", DbType.String, "nchar", 15, "", False)
    Public Shared ReadOnly Rebate As New SqlParam("Rebate", DbType.Double, "float", 8, 0, False)
    Public Shared ReadOnly RebateCode As New SqlParam("RebateCode", DbType.String, "nvarchar", 25, "", False)
    ''' <summary>
    ''' The only Double in this class whose fifth argument is 1 rather than 0.
    ''' </summary>
    Public Shared ReadOnly CoefficientMT As New SqlParam("CoefficientMT", DbType.Double, "float", 8, 1, False)
    Public Shared ReadOnly ForcedSellingCoefficientMT As New SqlParam("ForcedSellingCoefficientMT", DbType.Double, "float", 8,
                                                              0, False)

    Public Shared ReadOnly ForcedSellingPricePerUnitMT As New SqlParam("ForcedSellingPricePerUnitMT", DbType.Double, "float", 8,
                                                              0, False)

    Public Shared ReadOnly CurrencyOfForcedPriceMT As New SqlParam("CurrencyOfForcedPriceMT", DbType.String, "nchar", 3, "", False)

    Public Shared ReadOnly TakeForcedSellingPriceMT As New SqlParam("TakeForcedSellingPriceMT", DbType.Byte, "byte",
                                                            Int32.MaxValue, 0, False)

    ''' <summary>
    ''' Must stay after the fields it lists, because Shared initializers run in textual order. It
    ''' holds all 13 members in declaration order.
    ''' </summary>
    Public Shared AllParams As IEnumerable(Of SqlParam) =
        New SqlParam() {RowID, SetOfFields, IDInArticles, CostPerUnitMT, CurrencyMT, MaterialKindID,
                        Rebate, RebateCode, CoefficientMT, ForcedSellingCoefficientMT, ForcedSellingPricePerUnitMT,
                        CurrencyOfForcedPriceMT, TakeForcedSellingPriceMT}
End Class
End Namespace
