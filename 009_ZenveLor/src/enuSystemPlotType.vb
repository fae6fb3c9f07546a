' How a system plots: none (-1), full (0), annotation (1) or both (2).
Imports System.Runtime.InteropServices

<Guid("3C29CC8B-BFEC-4C47-AC1F-C2F4FB42F603")>
Public Enum enuSystemPlotType
   enuSystemPlotTypeNone = -1
   enuSystemPlotTypeFull = 0
   enuSystemPlotTypeAnnotation = 1
   enuSystemPlotTypeBoth = 2
End Enum
