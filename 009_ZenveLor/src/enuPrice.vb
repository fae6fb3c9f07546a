' Selects a bar field: open through open interest are 1 to 6, and -1 is invalid.
Imports System.Runtime.InteropServices

<Guid("91AD4EB5-AD94-4E9D-A994-A280E4D260FE")>
Public Enum enuPrice
   enuInvalid = -1
   enuOpen = 1
   enuHigh = 2
   enuLow = 3
   enuClose = 4
   enuVolume = 5
   enuOpenInterest = 6
End Enum
