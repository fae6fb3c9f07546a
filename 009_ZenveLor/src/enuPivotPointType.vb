' Picks which pivots to match: peaks (0), valleys (1) or either (2).
Imports System.Runtime.InteropServices

<Guid("0CF827CF-1738-4197-B769-277CEE3CE3F0")>
Public Enum enuPivotPointType
   enuPeak
   enuValley
   enuAny
End Enum
