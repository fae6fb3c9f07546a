' Declares a COM contract for test support. It runs tests with the results text and failure count
' returned ByRef, builds data sets and standard profiles, dumps data, picks a random FL symbol,
' and exposes a DP and a graph manager. CreatePlot takes an IOTDP and an IOTGraphManager, the
' types that GetDP and GetGraphManager return, and returns an IOTSystemPlotEx.
Option Strict Off
Option Explicit On
<System.Runtime.InteropServices.Guid("E1367288-E66D-4193-A9F2-A3714172CCC0")> _
Public Interface IOTTesting
    Function RunTests(ByRef sResults As String, ByRef nFailedTests As Integer) As Boolean
    Sub CreateDataSet(ByVal nDataSet As Integer, ByVal oDP As IOTDP, ByVal nNumRec As Integer, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal bZZ As Boolean)
    Sub DumpData(ByVal oDP As IOTDP, ByVal sSymbol As String)
    Function FLRandomSymbol(ByRef sSymbol As String, ByRef sCountry As String, ByRef sExchange As String, ByRef nType As ZenveLor.enuSymbolType) As Boolean
    ReadOnly Property GetDP() As IOTDP
    ReadOnly Property GetGraphManager() As IOTGraphManager
    Property Testing() As Boolean
    Sub GetFocusListData(ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByRef aoDP() As ZenveLor.IOTDP, ByRef nNumSymbols As Integer)
    Sub CreateStandardProfile(ByVal sProfileName As String, ByVal bFutures As Boolean, ByVal sImportList As String, ByVal nNumBarsToLoad As Integer)
    ''' <summary>
    ''' Returns Boolean, with any message placed in ByRef sError.
    ''' </summary>
    Function CheckMinBars(ByVal nNumBars As Integer, ByRef sError As String) As Boolean
    Function CreatePlot(ByVal sPlotName As String, ByVal oDP As ZenveLor.IOTDP, ByVal oGraphMgr As ZenveLor.IOTGraphManager) As ZenveLor.IOTSystemPlotEx

End Interface
