' Offers the four IOTSignals members plus LastSignal, a signal count, and array views of signals,
' record numbers, plot values and zones. It repeats those members rather than inheriting
' IOTSignals, so an object implementing only this interface cannot be passed where IOTSignals is
' required, as in IOTSystem.CreateSignals.
Option Strict Off
Option Explicit On
<System.Runtime.InteropServices.Guid("25C28795-F550-42A3-B6F2-E4ECC88CE002")> _
Public Interface IOTSignalsEx
    ReadOnly Property LastSignal() As enuSignals
    Sub AddSignal(ByVal nSignal As enuSignals, ByVal lRec As Integer)
    Sub AddSignalToPlot(ByVal nSignal As enuSignals, ByVal lRec As Integer, ByVal fPlotAtValue As Single, ByVal nZone As enuPCDChartZone)
    Sub Reset()
    Function GetNextTradeEx(ByVal lStartRec As Integer, ByRef lEntryRec As Integer, ByRef lExitRec As Integer, ByRef nNextEntryRec As Integer, ByRef nLastExitRec As Integer, ByRef fEntryValue As Single, ByRef bLong As Boolean) As Boolean
    ReadOnly Property NumberOfSignals() As Integer
    ReadOnly Property ArrSignals() As enuSignals()
    ReadOnly Property ArrRecordNumbers() As Integer()
    ReadOnly Property ArrPlotAtValues() As Single()
    ReadOnly Property ArrZone() As enuPCDChartZone()

End Interface
