''' <summary>
''' enuHeight shares 0 with enuFirst; enuCount is 6, one past enuClockTrend.
''' </summary>
Public Enum enuMeasuredItem
    enuInvalid = -1
    enuFirst = 0
    enuHeight = 0
    enuRadius
    enuBodyColor
    enuRoofColor
    enuClockLeading
    enuClockTrend
    enuCount
End Enum
