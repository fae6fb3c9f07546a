Imports System.Collections.Generic
Imports Xunit
Imports ZenveLor
Imports VelnoMex

Public Class TradingMathTests

    ''' <summary>Seven winners in ten trades rate 70, capped at their share, not below 0.</summary>
    <Fact>
    Public Sub SignificanceRatingStaysAPercentage()
        Assert.Equal(70.0, TypeProfitStats.SignificanceRating(10, 7), 2)
    End Sub

    ''' <summary>"3 FR C" in March 2024, whose 1st is a Friday, is the 15th.</summary>
    <Fact>
    Public Sub ThirdFridayCountsTheFirstOfTheMonth()
        Assert.Equal(#3/15/2024#, modFuturesUtils.CalcDateByRule("3 FR C", #3/10/2024#, Nothing))
    End Sub

    ''' <summary>Ten units of a commodity at 5 need 50 of margin, not 500.</summary>
    <Fact>
    Public Sub MarginGrowsWithQuantityOnce()
        Dim oPosition As New CPositionInfo(Nothing, False) With {.SymbolType = enuSymbolType.enuSymbolTypeCommodity, .Quantity = 10, .EntryPrice = 5}
        Assert.Equal(50.0, CTradeStats.Margin(New List(Of CPositionInfo) From {oPosition}, 1.0F), 6)
    End Sub
End Class
