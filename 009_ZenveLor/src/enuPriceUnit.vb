' Unit of a price distance: none, ATR, percent, points or pip.
Imports System.Runtime.InteropServices

<Guid("DFE37BEE-63CF-4B37-AB39-22F6AB633263")>
Public Enum enuPriceUnit
   enuPriceUnitNone
   enuPriceUnitATR
   enuPriceUnitPercent
   enuPriceUnitPoints
   enuPriceUnitPip
End Enum
