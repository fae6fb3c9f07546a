Option Strict Off
Option Explicit On

Partial Public Class CSeasonalityModule

    ''' <summary>
    ''' The statistics of a seasonality table. The period members carry the numbers of
    ''' enuSeasonalityPeriodicity (callers convert one into the other); AvgQuarterly and AvgMonthly
    ''' are the averages per quarter and per month.
    ''' </summary>
    Public Enum enuSeasonalityStats
        enuQuarterly = 0
        AvgQuarterly = 0
        enuMonthly = 1
        AvgMonthly = 1
        enuWeekOfYear = 2
        enuWeekOfQuarter = 3
        enuDayOfMonth = 4
        enuDayOfWeek = 5
        enuHourOfWeek = 6
        enuHourOfDay = 7
        enuZScore = 8
        enuNormalized = 9
        enuDirectional = 10
        enuStdDev = 11
    End Enum

End Class
