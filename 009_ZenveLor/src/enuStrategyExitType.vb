' Exit filter: any (0), mechanical (1) or next pivot point (2).
Imports System.Runtime.InteropServices

<Guid("0B01277A-AC76-4644-BF2B-04598F16CAA4")>
Public Enum enuStrategyExitType
   enuAny
   enuMechanical
   enuNextPivotPoint
End Enum
