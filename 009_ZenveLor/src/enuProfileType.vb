' Profile kinds: stocks (0), futures (1), funds (2); -1 is invalid.
Imports System.Runtime.InteropServices

<Guid("77062945-F69B-4FD8-B03A-4068B3152462")>
Public Enum enuProfileType
   enuInvalid = -1
   enuStocks
   enuFutures
   enuFunds
End Enum
