' Optimization filter: any (0), non-optimized (1) or optimized (2).
Imports System.Runtime.InteropServices

<Guid("42464972-A34D-49E6-A10D-ACDC124A7AF7")>
Public Enum enuStrategyOptimizationType
   enuAny
   enuNonOptimized
   enuOptimized
End Enum
