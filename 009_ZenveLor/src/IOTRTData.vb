' Declares a per-symbol data holder. It holds identifying properties such as symbol, exchange,
' type and class, gives field access by enuField as date, string, double or statistic text, and
' loads, reloads and saves data. Several state members come in a plain form and a form keyed by
' periodicity and compression, so one holder covers several series, and DP returns each series as
' an IOTDP. Dispose is an ordinary member because the interface does not inherit IDisposable, so a
' Using block cannot be applied to a variable of this type.
Imports System.Runtime.InteropServices

<Guid("186C8F4F-B848-4458-98A3-DE904B97B33D")> _
Public Interface IOTRTData

    ''' <summary>
    ''' AddFieldInterest registers a field and returns an Integer.
    ''' </summary>
    Function AddFieldInterest(ByVal nField As enuField) As Integer
    Function GetRTFieldDate(ByVal nField As enuField) As System.DateTime
    Function GetRTFieldString(ByVal nField As enuField) As String
    Function GetRTFieldDouble(ByVal nField As enuField) As Double
    Function GetRTStatistic(ByVal nField As enuField) As String
    Function GetRTStatisticEx(ByVal nField As enuChartField, ByVal nPeriodidicty As enuPeriodicity, ByVal nCompression As Short, ByVal bShort As Boolean) As String
    ''' <summary>
    ''' GetEODSingle returns the value and hands back its timestamp through the ByRef DateTime
    ''' argument.
    ''' </summary>
    Function GetEODSingle(ByVal nField As enuField, ByRef dTimeStamp As System.DateTime) As Single
    Sub LoadData(ByVal sPath As String, ByVal nSourceIndex As Short)
    Sub ReLoadData(ByVal bDelete As Boolean, ByVal bDownload As Boolean)
    Sub SaveData()
    Sub Dispose()
    Property Symbol() As String
    Property Name() As String
    Property Country() As String
    Property Exchange() As String
    Property ExchangeAll() As String
    Property SymbolType() As enuSymbolType
    Property Group() As String
    Property SymbolClass() As enuSymbolClass
    Property RelativeSymbol() As String
    Property EarningsDate() As System.DateTime
    Property ConsensusEstimate() As Single
    Property AllSessions() As Boolean
    ReadOnly Property DataLoadDone() As Boolean
    ''' <summary>
    ''' Because DataLoadDonePC is the Default member, callers can write holder(periodicity,
    ''' compression) to read the load state of one series.
    ''' </summary>
    Default ReadOnly Property DataLoadDonePC(ByVal nPeriodidicty As enuPeriodicity, ByVal nCompression As Short) As Boolean
    ReadOnly Property InitialDataLoaded() As Boolean
    ReadOnly Property InitialDataLoadedPC(ByVal nPeriodidicty As enuPeriodicity, ByVal nCompression As Short) As Boolean
    ReadOnly Property DataOutdated() As Boolean
    ReadOnly Property DataOutdatedPC(ByVal nPeriodidicty As enuPeriodicity, ByVal nCompression As Short) As Boolean
    ReadOnly Property DP(ByVal nPeriodidicty As enuPeriodicity, ByVal nCompression As Short) As ZenveLor.IOTDP
    ReadOnly Property TradePeriodPC(ByVal nPeriodidicty As enuPeriodicity, ByVal nCompression As Short) As ZenveLor.INSTradePeriodPC
    ReadOnly Property ReferenceCount() As Integer
    ReadOnly Property StreamingData() As Boolean
    ReadOnly Property InvalidSymbol() As Boolean
    ''' <summary>
    ''' RequestAllMissingData takes a wait flag with a timeout, plus separate daily and intraday
    ''' switches.
    ''' </summary>
    Sub RequestAllMissingData(ByVal bWaitComplete As Boolean, ByVal nTimeout As Integer, ByVal bDaily As Boolean, ByVal bIntraday As Boolean)

End Interface
