' Side of the chart for the price scale: right (0) or left (1).
Imports System.Runtime.InteropServices

<Guid("3272A3E9-F297-474A-B78D-A50261099B09")>
Public Enum enuPriceScalePosition
   enuPriceScaleRight
   enuPriceScaleLeft
End Enum
