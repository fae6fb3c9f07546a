''' <summary>
''' Types of the trading engine that the plug-ins share. TypeEntryInfo holds the record numbers
''' that GetNextTrade hands back for a trade (086's pivot stop).
''' </summary>
Public Interface INSEngine
    Structure TypeEntryInfo
        Dim lExitRec As Integer
        Dim nSignal As Integer
    End Structure
End Interface
