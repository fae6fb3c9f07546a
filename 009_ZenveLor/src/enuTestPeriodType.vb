' A test period is either floating (0) or fixed (1).
Imports System.Runtime.InteropServices

<Guid("86A7C533-9C25-4BC0-B2DC-4E6F4685136E")>
Public Enum enuTestPeriodType
   enuTestPeriodTypeFloating
   enuTestPeriodTypeFixed
End Enum
