Option Strict On
Option Explicit On

''' <summary>
''' How the equity statistics report shows each statistic (CEquity.FormList): its value type, and
''' for the sign column the type whose values carry a sign (0 for none).
''' </summary>
Friend Module modEquity

    Friend Enum enuEquityStatsTypes As Short
        NUMBER_STAT = 1
        CURRENCY_STAT
        PERCENT_STAT
        NO_SIGN_STAT
        STRING_STAT
    End Enum

End Module
