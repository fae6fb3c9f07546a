' Service bit flags 1, 2 and 4; All (&HFFFF) sets all 16 low bits.
Imports System.Runtime.InteropServices

<Guid("42BB6B3E-004E-41C6-8243-4F591A6C2E5A")>
Public Enum enuService
   enuServiceQuotes = 1
   enuServiceIntraday = 2
   enuServiceHistorical = 4
   enuServiceAll = &HFFFF
End Enum
