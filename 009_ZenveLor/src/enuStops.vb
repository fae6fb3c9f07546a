' Stop kinds coded in steps of 16 (&H10), so the low four bits of every code are zero and 0 is no
' member. Values come as hex literals or as sums built on a neighboring member.
Imports System.Runtime.InteropServices

<Guid("08FB7E75-F2AF-4B1D-A053-D8B9F6FB8DDB")>
Public Enum enuStops
   enuStopReversing = &H10
   enuStopSystemDefined = &H20 '32
   enuStopFixedLoss = &H30 '48
   enuStopLossPivot = &H40
   ''' <summary>
   ''' Inactivity is &amp;H40 + 16 = 80 (&amp;H50), which fills the slot between the pivot loss and
   ''' fixed profit stops.
   ''' </summary>
   enuStopInactivity = enuStopLossPivot + 16
   enuStopFixedProfit = &H60
   enuStopProfitPivot = &H70  '112 -- 01110000 100000
   enuStopProfitTrail = &H80  '128 -- 10000000
   enuStopBreakEven = &H90  '144 -- 10010000 010000
   ''' <summary>
   ''' The values &amp;HA0 through &amp;HD0 are taken by no member.
   ''' </summary>
   enuStopTrailPivot = &HE0  '224 -- 11100000 100000
   enuStopNextPivot = &HF0 '240
   enuStopMovAvgXOver = &H100 '256
   enuStop2MovAvgXOver = enuStopMovAvgXOver + 16 '272
   ''' <summary>
   ''' 256 + 16 + 32 = 304 (&amp;H130); this skips 288 (&amp;H120), which no member takes.
   ''' </summary>
   enuStopEights = enuStop2MovAvgXOver + 32 'Reserved so works doing -1 * EnumIndex '304
   enuStopUserDefined = &H140 '320
   ''' <summary>
   ''' The user-defined block steps by &amp;H10 from 320: NBar is 336, and the steps run up to
   ''' GENERATED at 448 (&amp;H1C0).
   ''' </summary>
   enuStopNBar = enuStopUserDefined + &H10 '336
   enuStopTimeBoundary = enuStopUserDefined + &H20 '352
   enuStopOptionExpiration = enuStopUserDefined + &H30 '368
   enuStopPositionFixedLoss = enuStopUserDefined + &H40 '384
   enuStopPositionFixedProfit = enuStopUserDefined + &H50 '400
   enuStopPositionTrailing = enuStopUserDefined + &H60 '416
   enuStopTRADEPLAN = enuStopUserDefined + &H70 '432
   enuStopGENERATED = enuStopUserDefined + &H80 '448
   enuStopEndOfData = &H1F0 '496 -- 11110000
End Enum
