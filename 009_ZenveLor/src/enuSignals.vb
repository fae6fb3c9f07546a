Imports System.Runtime.InteropServices

<Guid("D933E88C-7519-4FF8-9013-44BEE8CB1822")>
Public Enum enuSignals
   ''' <summary>
   ''' Each member is a single bit, so flags combine with Or; bits &amp;H10 through &amp;H100 are
   ''' unused.
   ''' </summary>
   enuSignalsNone = 0
   enuSignalsLong = &H1
   enuSignalsShort = &H2
   enuSignalsExit = &H4
   enuSignalsSRLevel = &H8 'the close is at a support/resistance level, no direction (050's Fulcrum system)
   enuSignalsReinforcingLong = &H200 'added 20201111
   enuSignalsReinforcingShort = &H400
   enuSignalsTradingLong = &H4000 'added 20201111
   enuSignalsTradingShort = &H8000
   enuSignalsPendingLong = &H1000 'added 20201111
   enuSignalsPendingShort = &H2000 'added 20201111
   enuSignalsPendingExit = &H800 'added 20201111
End Enum
