' Sizes a position in dollars (0) or in shares (1).
Imports System.Runtime.InteropServices

<Guid("32CACE1D-DCF9-42DB-AFDA-B3901AB99055")>
Public Enum enuPositionUnit
   enuDollars
   enuShares
End Enum
