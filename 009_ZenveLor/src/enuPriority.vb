' Priority levels numbered high (0), normal (1), low (2), then system (3).
Imports System.Runtime.InteropServices

<Guid("D5058F51-04B1-4217-BEBC-659BEF7F7B8F")>
Public Enum enuPriority
   enuPriorityHigh
   enuPriorityNormal
   enuPriorityLow
   enuPrioritySystem
End Enum
