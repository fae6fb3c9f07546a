' Fields that portfolio simulation results can be compared or sorted by.
Imports System.Runtime.InteropServices

<Guid("BF9CAF5B-8E49-47A4-8699-1D3353B474D8")>
Public Enum enuPortSimCompareField
   ''' <summary>
   ''' enuStart and enuNone both equal 0, and enuEnd aliases enuStrategy (16), so enuStart to enuEnd
   ''' inclusive spans all 17 values.
   ''' </summary>
   enuStart = 0
   enuNone = 0
   enuLongShort
   enuSymbol
   enuExchange
   enuAdvisor
   enuBTHR
   enuBTAPR
   enuBTNumLongs
   enuBTNumShorts
   enuBTNumTrades
   enuBTNumProfitableLongs
   enuBTNumProfitableShorts
   enuBTNumProfitableTrades
   enuBTNetProfit
   enuBTAvgProfitPerTrade
   enuBTNumDaysInTrade
   enuStrategy
   enuEnd = enuStrategy
End Enum
