''' <summary>
''' One byte per enuMeasuredItem member, in that enum's order.
''' </summary>
Public Structure tTransformSettings
    Dim byHeight As Byte
    Dim byRadius As Byte
    Dim byBodyColor As Byte
    Dim byRoofColor As Byte
    Dim byClockLeading As Byte
    Dim byClockTrend As Byte
End Structure
