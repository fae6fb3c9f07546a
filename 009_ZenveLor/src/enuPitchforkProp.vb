' Numbers the properties of a three-point line drawing from 0 to 9: dates are 3 to 5 and prices
' are 6 to 8.
Imports System.Runtime.InteropServices

<Guid("02576005-8D56-4077-9946-9123D5326FAB")>
Public Enum enuPitchforkProp

   enuLinePropLineWidth = 0
   enuLinePropLineColor = 1
   enuLinePropLinetyle = 2
   enuLinePropDate1 = 3
   enuLinePropDate2 = 4
   enuLinePropDate3 = 5
   enuLinePropPrice1 = 6
   enuLinePropPrice2 = 7
   enuLinePropPrice3 = 8
   enuLinePropTag = 9

End Enum
