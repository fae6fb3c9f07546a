' Lists account quantities numbered from 1, with each later member adding one: CashBalance is 1
' and NetLiquidation is 19. The value 0 names no member, and 0 is what an unset variable of this
' type holds.
Imports System.Runtime.InteropServices

<Guid("5BD37221-9ABE-44F9-BD80-6AB294E8D8B9")> _
Public Enum enuAccountValues As Integer
    enuAccountValuesCashBalance = 1
    enuAccountValuesAccountValue
    enuAccountValuesStockValue
    enuAccountValuesAvailableCash
    enuAccountValuesAvailableCashwoOpenOrders
    enuAccountValuesAvailableCashForWithDrawal
    enuAccountValuesAvailableCashForWithDrawalwoOpenOrders
    enuAccountValuesStockBuyingPower
    enuAccountValuesStockBuyingPowerwoOpenOrders
    enuAccountValuesStockDayTradingBuyingPower
    enuAccountValuesOptionBuyingPower
    enuAccountValuesOptionValue
    enuAccountValuesMarginableEquity
    enuAccountValuesEquityWithLoan
    enuAccountValuesInitMarginReq
    enuAccountValuesUnalteredInitMarginReq
    enuAccountValuesMaintMarginReq
    enuAccountValuesUnalteredMaintMarginReq
    enuAccountValuesNetLiquidation
End Enum
