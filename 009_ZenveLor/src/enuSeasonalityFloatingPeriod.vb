' Floating seasonality windows, from yearly (0) down to daily (4).
Imports System.Runtime.InteropServices

<Guid("3CD4C44B-B33B-498F-A0E3-869323F4832F")>
Public Enum enuSeasonalityFloatingPeriod
   enuYearly
   enuQuarterly
   enuMonthly
   enuWeekly
   enuDaily
End Enum
