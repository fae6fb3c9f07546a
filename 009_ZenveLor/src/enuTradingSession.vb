' Trading sessions: RTH (1), pre-market (2) and post-market (3); 0 is invalid.
Imports System.Runtime.InteropServices

<Guid("E3C2889D-F753-4CCF-BEDB-810B8A19FD7C")>
Public Enum enuTradingSession
   enuInvalid
   enuRTH = 1
   enuPreMarket
   enuPostMarket
End Enum
