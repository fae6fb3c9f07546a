' Declares the contract for a stop or exit rule. CalculateExit receives the data series, the
' indicator library, the entry record and entry value, and the trade direction. It reports back
' through the ByRef TypeExitInfo structure and the two advisor arrays, and Plot receives the same
' pair of arrays. CalculateParam returns one stop level through its ByRef argument for a span from
' lEntryRec to lEndRec. The Boolean read-only flags next to the settings say whether the term, the
' calculation option and the active option apply.
Option Strict Off
Option Explicit On

<System.Runtime.InteropServices.Guid("11575C81-8FCA-428D-B3A4-A9AE616035B9")> _
Public Interface INSStops
    <System.Runtime.InteropServices.Guid("31E83B7F-F1DF-4A34-8E36-90C078CF181E")> _
    Structure TypeExitInfo
        Dim nExitBar As Integer
        Dim nSigExit As enuStops
        Dim fCurrentLossLevel As Single
        Dim fNextLossLevel As Single
        Dim fCurrentProfitLevel As Single
        Dim fNextProfitLevel As Single
        Dim fThreshold As Single
        Dim bActive As Boolean
        Dim nActiveBar As Integer
        Dim bDirection As Boolean
    End Structure
    <System.Runtime.InteropServices.Guid("4D537349-9D43-4154-9D9B-FAF85881BFEC")> _
    Enum enuEntryCalcOptions
        enuHighLow
        enuClose
        enuEntry
        enuOpen
    End Enum

    ReadOnly Property StopLossType() As Boolean 'True = others, False = PSAR stops

    Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As INSDP, ByVal oIndicators As INSIndicatorLib, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByRef anLongAdvisor() As Short, ByRef anShortAdvisor() As Short, ByRef tExitInfo As TypeExitInfo)
    Sub Plot(ByVal oDP As INSDP, ByVal oSignals As IOTSignals, ByVal oIndicators As INSIndicatorLib, ByVal oPlot As IOTSystemPlot, ByRef anLongAdvisor() As Short, ByRef anShortAdvisor() As Short)
    Property UseClosePrice() As Boolean
    Property Unit() As enuPriceUnit
    Property EntryCalcOption() As enuEntryCalcOptions
    Property Term() As enuTerm
    ReadOnly Property TermUsed() As Boolean
    ReadOnly Property CalcOptionUsed() As Boolean
    Sub CalculateParam(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As INSDP, ByVal oIndicators As INSIndicatorLib, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean)
    ReadOnly Property PriceBased() As Boolean
    ReadOnly Property ActiveOptionUsed() As Boolean
    Property Active() As Boolean
    ReadOnly Property AlwaysBelow() As Boolean 'Used for historical max. loss amount
    ReadOnly Property AlwaysAbove() As Boolean 'Used for historical max. profit amount
End Interface
