' Fundamental fields numbered 1 to 14 between the enuFirst and enuLast aliases, so a loop over
' that range visits each field once and skips enuNotSet.
Imports System
Imports System.Runtime.InteropServices

''' <summary>Contains fields available for fundamental historical data</summary>
<Guid("B13215BA-04F3-424A-826F-F86994D5B730")>
Public Enum enuFundamentalHistoricalField
    enuNotSet = 0

    enuFirst = 1

    enuBasicEPS = enuFirst
    enuNetIncome
    enuOperatingIncome
    enuCashAndEquivalents
    enuFreeCashFlow
    enuNetCashFromOperatingActivities
    enuTotalDebtEquityRatio
    enuOperatingProfit
    enuOperatingIncomeBeforeDepreciation
    enuGrossMargin
    enuLTMProfitMarginFromTotalOperations

    enuEarningsDate
    enuEarningsEstimate
    enuDaysToEarnings

    ''' <summary>
    ''' Aliases the final field, 14; a field added later must move it.
    ''' </summary>
    enuLast = enuDaysToEarnings

End Enum
