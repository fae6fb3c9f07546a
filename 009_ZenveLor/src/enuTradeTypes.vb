' Trade side bits; Both is 3, which is Shorts (1) Or Longs (2).
Imports System.Runtime.InteropServices

<Guid("757914B2-9060-48FD-A282-ED37A3E69200")>
Public Enum enuTradeTypes
   enuShorts = &H1
   enuLongs = &H2
   enuBoth = enuLongs Or enuShorts
End Enum
