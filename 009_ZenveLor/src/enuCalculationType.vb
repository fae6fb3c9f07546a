' HitRate is 0 and APR is explicitly 2, leaving 1 unused; NetProfit is 3 and AvgPerTrade is 4.
Imports System.Runtime.InteropServices
<Guid("ED91A400-F449-47B0-A4D8-FE8C4DBD206B")> _
Public Enum enuCalculationType
    enuCalculationTypeHitRate
    enuCalculationTypeAPR = 2
    enuCalculationTypeNetProfit
    enuCalculationTypeAvgPerTrade
End Enum
