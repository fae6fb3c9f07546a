''' <summary>
''' Per-symbol clock leading and trend at one periodicity and compression; CSymbolClockData holds
''' arrays of these.
''' </summary>
Public Structure tSymbolClock
    Public lSymbolId As Integer
    Public nPeriodicity As Byte
    Public nCompression As Byte
    Public fClockLeading As Single
    Public fClockTrend As Single
End Structure
