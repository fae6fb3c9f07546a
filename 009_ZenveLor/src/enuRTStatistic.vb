' Quote statistics numbered 1 (open) through 22 (ask time); 0 matches no member, so an unset value
' names none of them.
Imports System.Runtime.InteropServices

<Guid("7C1F26B8-AA5E-4CA4-B33B-26BA8BA88CBB")>
Public Enum enuRTStatistic
   enuRTOpen = 1
   enuRTHigh
   enuRTLow
   enuRTLast
   enuRTPrevClose
   enuRTBid
   enuRTAsk
   enuRTVolume
   enuRTOpenInt
   enuRTTradeSize
   enuRTBidSize
   enuRTAskSize
   enuRTBidExchange
   enuRTAskExchange
   enuRTTradeTime
   enuRT52WeekHigh
   enuRT52WeekLow
   enuRTNet
   enuRTNetPct
   enuRTBidIndicator
   enuRTBidTime
   enuRTAskTime
End Enum
