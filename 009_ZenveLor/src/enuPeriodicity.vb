Imports System.Runtime.InteropServices

<Guid("89EF6F05-497D-4AA0-B51F-E77353214F9B")>
Public Enum enuPeriodicity
   enuPeriodInvalid = -100
   ''' <summary>
   ''' Chart types not based on time are negative and time periods count up from ticks at 0;
   ''' &amp;HFF is 255.
   ''' </summary>
   enuPeriodHeikinAshi = -7
   enuPeriodPointAndFigure = -6
   enuPeriodRenko = -5
   enuPeriodKagi = -4
   enuPeriodThreeLineBreak = -3
   enuPeriodRange = -2
   enuPeriodVolume = -1
   enuPeriodTicks = 0
   enuPeriodMinutes = 1
   enuPeriodDaily = 2
   enuPeriodWeekly = 3
   enuPeriodMonthly = 4
   enuPeriodQuarterly = 5
   enuPeriodYearly = 6
   enuPeriodHours = 7 'hour and second bars, which 071's measurement scales name apart; the data layer keeps hours as
   enuPeriodSeconds = 8 'minute bars and has no second bars, so no series reports these two
   enuPeriodAll = &HFF
End Enum
