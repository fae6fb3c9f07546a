' Each name is a Const of type enuChartField, so with Option Strict On it can be passed wherever
' an enuChartField is expected without a conversion, and it can serve as a Case label.
Option Strict On
Option Explicit On

''' <summary>
''' The chart fields under the short names the data objects' statistics use (004 CRTData's
''' GetRTStatisticEx and IsGroupStatistic): each is the enuChartField of that name.
''' </summary>
Public Module modRTDataAccessMethods
    ''' <summary>
    ''' A Const's value is fixed when the code is compiled, so a renumbered enuChartField reaches a
    ''' caller only after that caller is rebuilt.
    ''' </summary>
    Public Const YFieldOpen As enuChartField = enuChartField.enuChartFieldOpen
    Public Const YFieldHigh As enuChartField = enuChartField.enuChartFieldHigh
    Public Const YFieldLow As enuChartField = enuChartField.enuChartFieldLow
    Public Const YFieldLast As enuChartField = enuChartField.enuChartFieldLast
    Public Const YFieldClose As enuChartField = enuChartField.enuChartFieldClose
    Public Const YFieldPrevClose As enuChartField = enuChartField.enuChartFieldPrevClose
    Public Const YFieldVolume As enuChartField = enuChartField.enuChartFieldVolume
    Public Const YFieldOpenInt As enuChartField = enuChartField.enuChartFieldOpenInt
    Public Const YFieldNet As enuChartField = enuChartField.enuChartFieldNet
    Public Const YFieldNetPct As enuChartField = enuChartField.enuChartFieldNetPct
    Public Const YField52WeekHigh As enuChartField = enuChartField.enuChartField52WeekHigh
    Public Const YField52WeekLow As enuChartField = enuChartField.enuChartField52WeekLow
    Public Const YFieldTradeTime As enuChartField = enuChartField.enuChartFieldTradeTime
    Public Const YFieldTradeSize As enuChartField = enuChartField.enuChartFieldTradeSize
    Public Const YFieldBidIndicator As enuChartField = enuChartField.enuChartFieldBidIndicator
    Public Const YFieldBid As enuChartField = enuChartField.enuChartFieldBid
    Public Const YFieldAsk As enuChartField = enuChartField.enuChartFieldAsk
    Public Const YFieldBidSize As enuChartField = enuChartField.enuChartFieldBidSize
    Public Const YFieldAskSize As enuChartField = enuChartField.enuChartFieldAskSize
    Public Const YFieldBidExchange As enuChartField = enuChartField.enuChartFieldBidExchange
    Public Const YFieldAskExchange As enuChartField = enuChartField.enuChartFieldAskExchange
    ''' <summary>
    ''' Only Open, High, Low, Close, PrevClose, Volume, Net and NetPct have a Bar-prefixed form
    ''' here; Last, OpenInt, the 52-week, trade and bid/ask fields have none.
    ''' </summary>
    Public Const YFieldBarOpen As enuChartField = enuChartField.enuChartFieldBarOpen
    Public Const YFieldBarHigh As enuChartField = enuChartField.enuChartFieldBarHigh
    Public Const YFieldBarLow As enuChartField = enuChartField.enuChartFieldBarLow
    Public Const YFieldBarClose As enuChartField = enuChartField.enuChartFieldBarClose
    Public Const YFieldBarPrevClose As enuChartField = enuChartField.enuChartFieldBarPrevClose
    Public Const YFieldBarVolume As enuChartField = enuChartField.enuChartFieldBarVolume
    Public Const YFieldBarNet As enuChartField = enuChartField.enuChartFieldBarNet
    Public Const YFieldBarNetPct As enuChartField = enuChartField.enuChartFieldBarNetPct
    Public Const YFieldSymbol As enuChartField = enuChartField.enuChartFieldSymbol
    Public Const YFieldCountry As enuChartField = enuChartField.enuChartFieldCountry
    Public Const YFieldExchange As enuChartField = enuChartField.enuChartFieldExchange
    Public Const YFieldType As enuChartField = enuChartField.enuChartFieldType
    ''' <summary>
    ''' YFieldBarEnds carries the Bar prefix but stands after the symbol fields, outside the Bar
    ''' group above.
    ''' </summary>
    Public Const YFieldBarEnds As enuChartField = enuChartField.enuChartFieldBarEnds
End Module
