Imports System.Runtime.InteropServices

<Guid("23697244-7C4E-4645-8E4C-38FF755B8201")>
Public Enum enuUnitType
   ''' <summary>
   ''' Price is 1 and Return 2, so no member is 0.
   ''' </summary>
   enuUnitPrice = 1
   enuUnitReturn
End Enum
