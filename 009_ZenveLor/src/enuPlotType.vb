' Kinds of chart plot, numbered from 0; enuNumPlotTypes comes last at 8, the count of kinds
' declared before it, None included.
Imports System.Runtime.InteropServices

<Guid("A20919D3-54B3-4939-B4E5-77788076AAB7")>
Public Enum enuPlotType
   enuPlotTypeNone
   enuPlotTypeSystem
   enuPlotTypeIndicator
   enuPlotTypeFilter
   enuPlotTypeStops
   enuPlotTypePatterns
   enuPlotTypeTradePlans 'in 6.3 from enuPlotTypePatternFound name to enuPlotTypeTradePlans
   enuPlotTypeMeasurement
   enuNumPlotTypes
End Enum
