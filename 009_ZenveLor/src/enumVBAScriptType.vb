' Script function kinds. enuStartEnum and enuIndicator share 1, and enuEndEnum aliases
' enuQuickIndicator (21), so the range 1 to 21 spans every real kind.
Imports System.Runtime.InteropServices

<Guid("470392A6-F31F-4EBE-8478-B5D08A0D9DCC")>
Public Enum enumVBAScriptType
   enuInvalid
   enuStartEnum
   enuIndicator = enuStartEnum
   enuSystem
   enuStop
   enuFloatFunc
   enuBoolFunc
   enuTechFormula
   enuColorChartsFunc
   enuNamedFormulas
   enuOmniPilot
   enuFilter
   enuTradePlans
   enuMeasurement
   enuSetupFunc
   enuOptionTarget
   enuTradeScopeFloat
   enuTradeScopeBool
   enuDynamicTrendFunc
   enuDSSSignalRankFunc
   enuDSSMarketFilterFunc 'DSS Signal FILTERS
   enuAlertFunc
   enuQuickIndicator
   enuEndEnum = enuQuickIndicator
   ''' <summary>
   ''' enuAny follows enuEndEnum, so it is 22, outside the range of real kinds, while enuInvalid
   ''' stays 0.
   ''' </summary>
   enuAny
End Enum
