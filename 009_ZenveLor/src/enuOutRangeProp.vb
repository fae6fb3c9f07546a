' Property numbers for out-of-range drawings, stored as Short and taking implicit values from 0
' (Style) to 12 (GraphPoints).
Imports System.Runtime.InteropServices

''' <summary>
''' Specifies property parameters for OutRange objects. 
''' </summary>
<Guid("43E5F735-15D9-47C1-AAA5-0B0FA9BE4C5E")>
Public Enum enuOutRangeProp As Short
    ''' <summary>
    ''' No member has an explicit value, so inserting one shifts every later number.
    ''' </summary>
    enuLinePropStyle
    enuLinePropWidth
    enuLinePropColor
    enuLinePropDate1
    enuLinePropDate2
    enuLinePropPrice1
    enuLinePropPrice2
    enuLinePropPriceR1
    enuLinePropPriceR2
    enuLinePropTag
    enuLinePropAlert
    enuLinePropAlertEnabled

    enuGraphPoints
End Enum
