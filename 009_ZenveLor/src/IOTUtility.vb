' Declares the COM-visible contract that a host implements for components that chart, trade and
' watch symbols. It merges six notify interfaces and IDisposable with members for charts and
' graphs, symbol and real-time data lookups, SDK object creation, broker and account settings, and
' order text helpers. Several members come in pairs that must be used in order. A data reference
' obtained with GetDataReference is later released through FreeDataReference, passing the same
' notify object. The handle written by SubscribeAnalyzeNotification is the only key that
' UnSubscribeAnalyzeNotification accepts.
Option Strict Off
Option Explicit On

''' <summary>
''' The GUID fixes the COM identity. Implementers must also implement all six notify interfaces and
''' IDisposable, so an owner should call Dispose. COM export does not fold inherited members into
''' this interface, so COM clients reach them through the base interfaces.
''' </summary>
<System.Runtime.InteropServices.Guid("6ACAA7BA-E269-461C-B70C-AE57F5EDB938")> _
Public Interface IOTUtility
    Inherits IBrokerEventsNotify, IOrderEventsNotify, IPositionEventsNotify, IOrderNotificationEventsNotify, IAlertNotify, IFulcrumNotify, System.IDisposable
    Sub RelayBrokerConnection(ByVal bConnection As Boolean)
    ReadOnly Property Mode() As ZenveLor.enuMode
    Function ResetOpenPositions() As Boolean
    ReadOnly Property ActiveChartHandle() As Integer
    Sub SetFLPositionValue(ByVal oPosition As ZenveLor.IPosition)
    ''' <summary>
    ''' oWindow is ByRef, so an implementation may fill or replace the caller's reference. Pass a
    ''' variable rather than an expression, or the result is lost in a temporary.
    ''' </summary>
    Sub MainWindowDetails(ByRef oWindow As ZenveLor.IWindowInfo)
    Function MainHandle() As Integer
    ''' <summary>
    ''' The symbol comes back through the ByRef oSymbol, separately from the Boolean result, so a
    ''' caller needs both the variable and the return value.
    ''' </summary>
    Function GetSymbolInfo(ByVal sSymbol As String, ByVal sCountry As String, ByRef oSymbol As INSSymbol) As Boolean
    ''' <summary>
    ''' Both values come back only through ByRef arguments, as one periodicity and compression pair.
    ''' PeriodicityCompression takes the same pair of types as input.
    ''' </summary>
    Sub GetCurrentPC(ByRef nPeriodicity As ZenveLor.enuPeriodicity, ByRef nCompression As Short)
    ''' <summary>
    ''' This signature repeats the IOTSignalWatch member exactly, so a change must be made in both
    ''' places.
    ''' </summary>
    Sub GetCurrentSignalsAndPatterns(ByRef atSymbolsLong() As TYPES.tSymbol, ByRef anSignalsLong() As ZenveLor.enuSignals, ByRef anPatternsLong() As ZenveLor.enuPatternDirection, ByRef asStrategiesLong() As String, ByRef atSymbolsShort() As TYPES.tSymbol, ByRef anSignalsShort() As ZenveLor.enuSignals, ByRef anPatternsShort() As ZenveLor.enuPatternDirection, ByRef asStrategiesShort() As String, ByRef bUseSecondList As Boolean)
    ''' <summary>
    ''' A SortedList keeps its entries ordered by key, so callers iterating the result see them in
    ''' key order rather than insertion order.
    ''' </summary>
    Function GetSDKCollection(ByVal nType As enuSDKCollectionType) As System.Collections.SortedList
    ''' <summary>
    ''' Values start at 1. A variable of this type left at its default of 0 matches no member.
    ''' </summary>
    <System.Runtime.InteropServices.Guid("EA4F0717-7CE0-4368-906B-58640BC7085F")> _
    Enum enuSDKCollectionType
        enuIndicators = 1
        enuStops = 2
        enuSystems = 3
    End Enum
    Sub RefreshChart(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType)
    Sub RefreshCharts()
    ''' <summary>
    ''' sProgID is a COM programmatic identifier string. The created object is returned typed as the
    ''' stop base class, so callers reach only the base members without a cast.
    ''' </summary>
    Function CreateStop(ByVal sProgID As String) As ZenveLor.CStopBase
    Function CreateIndicator(ByVal sProgID As String) As CIndicatorBase
    Function IndicatorLib() As CIndicatorLibBase
    ''' <summary>
    ''' The symbol is identified by four values: symbol, country, exchange and symbol type.
    ''' oDataNotify is passed again to FreeDataReference together with the returned object, so a
    ''' caller must keep both until release.
    ''' </summary>
    Function GetDataReference(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal oDataNotify As ZenveLor.IOTDataNotify) As ZenveLor.IOTRTData
    ReadOnly Property ProUser() As Boolean
    ReadOnly Property CustNum() As Integer
    ReadOnly Property ProfileName() As String
    Sub FreeDataReference(ByVal oData As ZenveLor.IOTRTData, ByVal oDataNotify As ZenveLor.IOTDataNotify)
    ''' <summary>
    ''' sHandle is written by the call, and the caller must store it for
    ''' UnSubscribeAnalyzeNotification. No other value identifies the subscription.
    ''' </summary>
    Sub SubscribeAnalyzeNotification(ByVal oNotify As ZenveLor.INSAnalyzeNotify, ByRef sHandle As String)
    Sub UnSubscribeAnalyzeNotification(ByVal sHandle As String)
    ''' <summary>
    ''' AddGraph, ChangeGraph, DeleteGraph and SelectGraph share one seven-part key of symbol,
    ''' country, exchange, symbol type, periodicity and compression plus the graph object. All four
    ''' return Boolean.
    ''' </summary>
    Function AddGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal oGraph As ZenveLor.IOTGraph) As Boolean
    Function ChangeGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal oGraph As ZenveLor.IOTGraph) As Boolean
    Function DeleteGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal oGraph As ZenveLor.IOTGraph) As Boolean
    ''' <summary>
    ''' Unlike its neighbours, GetGraph locates a graph by graph type and an integer tag instead of
    ''' taking a graph object, and returns the object itself.
    ''' </summary>
    Function GetGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal nGraphType As ZenveLor.enuGraphType, ByVal nTag As Integer) As ZenveLor.IOTGraph
    Function SelectGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal oGraph As ZenveLor.IOTGraph) As Boolean
    Function GetMarketDate(ByVal oTP As INSTradePeriodPC) As Date
    ''' <summary>
    ''' An alert is addressed by the four-part symbol key plus nAlertID. The same key reaches
    ''' RemoveTrendlineAlert, where bRemoveChart is the only extra input.
    ''' </summary>
    Sub EnableTrendlineAlert(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nAlertID As Integer, ByVal bEnable As Boolean, ByVal nAlertLine As Short)
    Sub RemoveTrendlineAlert(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nAlertID As Integer, ByVal bRemoveChart As Boolean)
    ''' <summary>
    ''' Fulcrums are addressed like trendline alerts, by the symbol key plus an integer ID.
    ''' </summary>
    Sub RemoveFulcrum(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nFulcrumID As Integer)
    ''' <summary>
    ''' The result is Long (64-bit), whereas IOTSignalWatch.LoadedPCs returns Integer.
    ''' Implementations must match the type declared on each interface.
    ''' </summary>
    Function LoadedPCs(ByRef anPeriodicities() As ZenveLor.enuPeriodicity, ByRef anCompressions() As Short) As Long
    Sub SetBroker(ByVal sBroker As String)
    Function SimMode() As Boolean
    Sub RefreshRowFL(ByVal sSymbol As String)
    Function EnsureSymbolInFL(ByVal oSymbol As INSSymbol) As Boolean
    ''' <summary>
    ''' The parameter list differs from IOTSignalWatch.ReplaceChart, so one implementation cannot
    ''' serve both interfaces.
    ''' </summary>
    Sub ReplaceChart(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal bAddSymbolToFL As Boolean)
    ''' <summary>
    ''' Takes the same periodicity and Short compression pair that GetCurrentPC writes back, and
    ''' returns nothing.
    ''' </summary>
    Sub PeriodicityCompression(ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short)
    Sub MainChartDetails(ByRef oWindow As ZenveLor.IWindowInfo)
    Sub NotificationsAlert(ByVal bEnable As Boolean)
    Sub PerformDalrizaSubCheck()
    Sub RefreshBrokerList()
    Sub RelayEliteConnection(ByVal bConnection As Boolean)
    Function DoBrokerageAgreementCheck() As Boolean
    ''' <summary>
    ''' Looks up by broker and account name. The elite account name, ID and trade-view flag come
    ''' back ByRef. SetSendTradesToElite takes the same fields plus bSend as inputs.
    ''' </summary>
    Function GetSendTradesToElite(ByVal sBroker As String, ByVal sAccountName As String, ByRef sETAccountName As String, ByRef nETAccountID As Integer, ByRef bTradeView As Boolean) As Boolean
    Sub SetSendTradesToElite(ByVal sBroker As String, ByVal sAccountName As String, ByVal sETAccountName As String, ByVal nETAccountID As Integer, ByVal bSend As Boolean, ByVal bTradeView As Boolean)
    ''' <summary>
    ''' The symbol key plus periodicity and compression select the order. Six ByRef arguments carry
    ''' the dates, advisor, closest stop name and level, and chart template, so callers must supply
    ''' a variable for each.
    ''' </summary>
    Function CurrentOrderDetails(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByRef dSignalDate As Date, ByRef dEntryDate As Date, ByRef nAdvisor As Integer, ByRef sClosestStop As String, ByRef fClosestStopLevel As Single, ByRef sChartTemplate As String) As Boolean
    Sub SwitchSessionsView(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType)
    Sub SetEliteTraderConnection(ByVal bConnected As Boolean)
    ''' <summary>
    ''' The order type and time-in-force arguments use enums nested in IOrder, so changes to those
    ''' enums reach these four members.
    ''' </summary>
    Function OrderTypeToString(ByVal nOrderType As ZenveLor.IOrder.enuOrderType) As String
    Function OrderTIFToString(ByVal nOrderTIF As ZenveLor.IOrder.enuTimeInForce) As String
    Function IsLimitOrder(ByVal nOrderType As ZenveLor.IOrder.enuOrderType) As Boolean
    Function IsStopOrder(ByVal nOrderType As ZenveLor.IOrder.enuOrderType) As Boolean
End Interface
