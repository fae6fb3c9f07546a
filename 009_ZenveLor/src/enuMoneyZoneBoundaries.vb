''' <summary>
''' Specifies the time boundaries within which a Money Zone should be calculated
''' </summary>
Public Enum enuMoneyZoneBoundaries
    ''' <summary>
    ''' Later members count on from 0: Weekly is 1, Monthly 2 and Quartly 3.
    ''' </summary>
    enuDefault = 0
    enuWeekly
    enuMonthly
    enuQuartly
End Enum
