' Trendline property ids stored as Short. They run from 100 (style) to 111 (enuInRange), unlike
' the 0-based pitchfork ids.
Imports System.Runtime.InteropServices

<Guid("5BD92198-8610-4ABA-A898-77E194FE1005")>
Public Enum enuTrendlineProp As Short
   enuLinePropStyle = 100
   enuLinePropWidth
   enuLinePropColor
   enuLinePropDate1
   enuLinePropDate2
   enuLinePropPrice1
   enuLinePropPrice2
   enuLinePropTag
   enuLinePropAlert
   enuLinePropAlertEnabled
   enuGraphPoints
   enuInRange
End Enum
