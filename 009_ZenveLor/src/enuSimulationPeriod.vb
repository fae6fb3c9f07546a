' Simulation span: back test, forward test, both, or a date range.
Imports System.Runtime.InteropServices

<Guid("0B095484-82FB-4A93-872D-566DD391760B")>
Public Enum enuSimulationPeriod
   enuBackTest
   enuForwardTest
   enuBoth
   enuDateRange
End Enum
