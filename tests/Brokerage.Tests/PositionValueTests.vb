Imports Xunit
Imports ZenveLor

''' <summary>The value of a position made of legs on one underlyer, as the account totals use it.</summary>
Public Class PositionValueTests

    ''' <summary>
    ''' A long stock leg counts at its price, a short leg on options on futures at its price times
    ''' the contract's factor, and flat legs count nothing.
    ''' </summary>
    <Fact>
    Public Sub MultiLegPositionIsValuedLegByLeg()
        NewBrokerageDB()
        Dim oManager As IPositionManager = MadePositions.Manager("Growth", "ES")
        MadePositions.AddStock(oManager, 100, 50)
        MadePositions.AddLeg(oManager, "ESH5 C5000", enuSymbolType.enuSymbolTypeFutureOption, -2, 3.5, 50)
        MadePositions.AddLeg(oManager, "ESH5 P4800", enuSymbolType.enuSymbolTypeFutureOption, 0, 2, 50)

        Assert.Equal(4650.0, oManager.AllPositionsValue(Nothing, Nothing))
        Assert.Equal(5000.0, oManager.LongPositionsValue(Nothing, Nothing))
        Assert.Equal(-350.0, oManager.ShortPositionsValue(Nothing, Nothing))
        Assert.Equal("", ErrorLog())
    End Sub

End Class
