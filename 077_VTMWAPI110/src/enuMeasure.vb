''' <summary>
''' enuAcceleration shares 0 with enuFirst and enuCount is 16, one past enuVolumeChange, so enuFirst
''' to enuCount - 1 spans every measure.
''' </summary>
Public Enum enuMeasure
    enuInvalid = -1
    enuFirst = 0
    enuAcceleration = 0
    enuDirectionST
    enuDirectionMT
    enuDirection
    enuNetPercent
    enuNetPercentBar
    enuNetPercentSession
    enuReversalST
    enuReversalMT
    enuReversalLT
    enuTrendST
    enuTrendMT
    enuTrendLT
    enuVelocity
    enuVolatilityBreak
    enuVolumeChange
    enuCount
End Enum
