' Declares the COM contract for recording signals at record numbers, optionally with a plot value
' and chart zone, clearing them with Reset, and walking trades from a start record with results
' returned through GetNextTradeEx's ByRef outputs.
Option Strict Off
Option Explicit On

<System.Runtime.InteropServices.Guid("374B539E-4A66-4104-B1CC-FC25AB2914B6")> _
Public Interface IOTSignals
    Sub AddSignal(ByVal nSignal As enuSignals, ByVal lRec As Integer)
    Sub AddSignalToPlot(ByVal nSignal As enuSignals, ByVal lRec As Integer, ByVal fPlotAtValue As Single, ByVal nZone As enuPCDChartZone)
    Sub Reset()
    Function GetNextTradeEx(ByVal lStartRec As Integer, ByRef lEntryRec As Integer, ByRef lExitRec As Integer, ByRef nNextEntryRec As Integer, ByRef nLastExitRec As Integer, ByRef fEntryValue As Single, ByRef bLong As Boolean) As Boolean
End Interface
