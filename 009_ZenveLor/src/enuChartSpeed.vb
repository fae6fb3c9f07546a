Imports System.Runtime.InteropServices

<Guid("0C1DF2EF-9103-4639-9230-8593933233EF")> _
Public Enum enuChartSpeed
    ''' <summary>
    ''' Numbering starts at 1, so enuFocusListSignalOnly is 4.
    ''' </summary>
    enuAnalyzeEntireChart = 1   ' Strategy Engine complete analysis.
    enuVoteLineOnly
    enuCacheSignals             ' Used in plotting.
    enuFocusListSignalOnly
End Enum
