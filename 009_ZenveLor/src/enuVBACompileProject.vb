' Selects which VBA projects to compile. Members run from 0 (invalid) to 23 (quick indicators),
' with the "All" group selectors declared before the single-kind entries.
Imports System.Runtime.InteropServices

<Guid("865F920E-84C2-4D40-A6C4-0C641FF17D52")>
Public Enum enuVBACompileProject
   enuCompileInvalid
   enuCompileAll

   enuCompileAllUserDefined
   enuCompileAllUserDefinedGlobal
   enuCompileAllLists
   enuCompileAllStrategies
   enuCompileAllColorCharts
   enuCompileAllTradePlans
   enuCompileAllSetups
   enuCompileGlobal
   enuCompileOuterloop

   ''' <summary>
   ''' The blank lines group members but do not affect numbering, so enuCompileUserDefined is 11.
   ''' </summary>
   enuCompileUserDefined
   enuCompileLists
   enuCompileStrategies
   enuCompileColorCharts
   enuCompileTradePlans
   enuCompileSetups
   enuCompileOptionTargets
   enuCompileTradeScopes   'added 20110524
   enuCompileDynamicTrends 'added 20110623 
   enuCompileDSSSignalRanks 'added 20110623 
   enuCompileDSSMarketFilters 'added 20110623 
   enuCompileAlerts
   enuCompileQuickIndicators 'added 20200427
End Enum
