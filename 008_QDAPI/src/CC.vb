' Defines integer codes in two blocks: 0 through 27 in declaration order, with LastColumn closing
' the first, and a second run counted up from 220.
Imports System.ComponentModel
Imports QDAPI

Namespace QDAPI
Public Enum CC
    Item = 0

    Description
    Unit
    Quantity
    CostPerUnit
    CostTotal
    Incidence
    SellingPriceBeforeCoeffPerUnit
    SellingPriceBeforeCoeffTotal
    MarketCoeff1
    MarketCoeff2
    MarketCoeff3
    MarketCoeff4
    MarketCoeff5
    ResultingFactor
    SellingPricePerunit
    SellingPriceTotal
    Incidence2
    CalculatedSellingPricePerUnit
    CalculatedSellingPriceTotal
    CostWithoutOptionsPerUnit
    CostWithoutOptionsTotal
    CostOfOptionsPerUnit
    CostOfOptionsTotal
    SellingPriceWithoutOptionsPerUnit
    SellingPriceWithoutOptionsTotal
    SellingPriceOfOptionsPerUnit
    SellingPriceOfOptionsTotal


    ''' <summary>
    ''' LastColumn shares the value 27 with SellingPriceOfOptionsTotal, so a member added after that
    ''' one would fall beyond LastColumn.
    ''' </summary>
    LastColumn = SellingPriceOfOptionsTotal


    ''' <summary>
    ''' No member takes 28 to 219; the members below count on implicitly, so IsAMinute is 221 and
    ''' SumForced is 232.
    ''' </summary>
    TaskIndex = 220
    IsAMinute
    Level
    BoQByTotal
    BoQOptional
    PositionInCondensed
    TopPositionDetailed
    BottomPositionDetailed
    TotalPositionDetailed
    BoQForcedMode
    IsChild
    IsShared
    SumForced

End Enum

End Namespace
