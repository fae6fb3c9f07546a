' Symbol class bit flags 1 through 8; 0 marks an invalid class.
Imports System.Runtime.InteropServices

<Guid("1965AC5D-85BD-4670-AB21-DACA155786C6")>
Public Enum enuSymbolClass
   enuInvalid = 0
   enuDefault = 1
   enuGroup = 2
   enuETF = 4
   enuOptionable = 8
End Enum
