' Numbers quote, bar and symbol fields from Open at 0 up to BarEnds at 33, with None at -1 meaning
' no field. A second range starting at 100 holds group statistics, so the two ranges stay apart.
Imports System.Runtime.InteropServices

<Guid("0BFBB6C8-437C-403E-9272-B5214A5409DC")> _
Public Enum enuChartField
    enuChartFieldNone = -1
    enuChartFieldOpen = 0
    enuChartFieldHigh
    enuChartFieldLow
    enuChartFieldLast
    enuChartFieldPrevClose
    enuChartFieldVolume
    enuChartFieldOpenInt
    enuChartFieldNet
    enuChartFieldNetPct
    enuChartField52WeekHigh
    enuChartField52WeekLow
    enuChartFieldTradeTime
    enuChartFieldTradeSize
    enuChartFieldBidIndicator
    enuChartFieldBid
    enuChartFieldAsk
    enuChartFieldBidSize
    enuChartFieldAskSize
    enuChartFieldBidExchange
    enuChartFieldAskExchange
    enuChartFieldBarOpen
    enuChartFieldBarHigh
    enuChartFieldBarLow
    enuChartFieldBarClose
    enuChartFieldBarPrevClose
    enuChartFieldBarVolume
    enuChartFieldBarNet
    enuChartFieldBarNetPct
    enuChartFieldSymbol
    enuChartFieldCountry
    enuChartFieldExchange
    enuChartFieldType
    enuChartFieldClose
    enuChartFieldBarEnds
    ''' <summary>
    ''' This is an alias with the same value, 33, not a new member, so adding a field after BarEnds
    ''' leaves it pointing at BarEnds unless it is moved too.
    ''' </summary>
    enuChartFieldLastField = enuChartFieldBarEnds
    ' The statistics of a group's members (004 CRTData.IsGroupStatistic), outside the bar fields.
    Average = 100
    ''' <summary>
    ''' The following values count up from Average: Median is 101 and TotalOpenInt is 107.
    ''' </summary>
    Median
    Lowest
    Highest
    Total
    PctOpenInt
    AveOpenInt
    TotalOpenInt
End Enum
