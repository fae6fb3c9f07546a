' Seasonality buckets numbered 0 (quarterly) through 7 (hour of day), in declaration order.
Imports System.Runtime.InteropServices

<Guid("096616B8-9756-4CC3-B750-71B96C7932FD")>
Public Enum enuSeasonalityPeriodicity
   enuSeasonalityQuarterly
   enuSeasonalityMonthly
   enuSeasonalityWeekOfYear
   enuSeasonalityWeekOfQuarter
   enuSeasonalityDayOfMonth
   enuSeasonalityDayOfWeek
   enuSeasonalityHourOfWeek 'eod only
   enuSeasonalityHourOfDay 'realtime only
End Enum
