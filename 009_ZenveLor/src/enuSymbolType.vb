Imports System.Runtime.InteropServices

<Guid("CD0DD8B5-7333-4619-8E5A-D1F7327C7392")>
Public Enum enuSymbolType
   enuSymbolTypeInvalid = -1
   ''' <summary>
   ''' Stock is 1 and the rest follow up to 24, so no member is 0.
   ''' </summary>
   enuSymbolTypeStock = 1
   enuSymbolTypeGroup
   enuSymbolTypeIndex
   enuSymbolTypeStockSpread
   enuSymbolTypeCommodity
   enuSymbolTypeFuture
   enuSymbolTypeFutureSpread
   enuSymbolTypeFund
   enuSymbolTypeComposite
   enuSymbolTypeOption
   enuSymbolTypeForex
   enuSymbolTypeForexBase
   enuSymbolTypeOptionableEquity
   enuSymbolTypeOptionableEquityV2
   ''' <summary>
   ''' Types that 017's symbol translation names beside the above (corporate and municipal
   ''' bonds go through its Indexes table; the others keep their symbol).
   ''' </summary>
   enuCorp
   enuMuni
   enuO2
   enuCurrency
   enuCDS
   enuDefinedPool
   enuCommDT
   enuCustomBasket
   enuCollateral
   enuCashEq
   ' The symbol types of the scan and analytics services (25 to 28), which the gateway's
   ' entitlements and the service clients name (006 CLoginResult.IsEntitledForSymbolType).
   enuRTScan
   enuOmniScan
   enuOmniVest
   enuSnapshot
   ' Options on futures and contracts for difference, which the brokerage model values on a
   ' margin basis (034 CPositionManager, CBrokerUtils).
   enuSymbolTypeFutureOption
   enuSymbolTypeCFD
   ' The data layer's own kinds of series (004 CRTData): a data set of end-of-day series, yield
   ' curves and their spot series, and the news and events series of the scan service.
   EodDataSet
   YieldCurve
   YieldCurveSpot
   enuSymbolTypeOmniNews
   enuSymbolTypeOmniEvents
End Enum
