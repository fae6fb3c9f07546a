' Declares the COM-visible contract through which other components reach the hosting application:
' chart and timeframe state, symbol data references, notifications, profiles, FL lists, pages and
' charts, graphs, broker and data-service settings, and strategy parameters. Six kinds of
' notification each have a Subscribe/UnSubscribe pair: Subscribe writes a handle string through
' its ByRef sHandle argument, and the matching UnSubscribe takes one string. Data references are
' paired the same way: GetDataReference or its Ex form returns an IOTRTData, and FreeDataReference
' or its Ex form takes that object again together with the notify objects. Many members return
' several results by filling ByRef arrays and counts rather than through a return value.
Option Strict Off
Option Explicit On

''' <summary>
''' The Guid attribute fixes the interface identifier that COM clients bind to, so changing it or
''' reordering members breaks callers built against the current layout.
''' </summary>
<System.Runtime.InteropServices.Guid("2A19F1EA-BB61-41D3-B9E0-BC87AFF0A430")> _
Public Interface IOTSignalWatch
    ''' <summary>
    ''' Periodicity and Compression have getters only, while Mode, FLVisible, ChartDate and
    ''' ChartBars are read/write; PeriodicityCompression further down is the member that takes the
    ''' pair on its own.
    ''' </summary>
    ReadOnly Property Periodicity() As ZenveLor.enuPeriodicity
    ReadOnly Property Compression() As Short
    Property Mode() As ZenveLor.enuMode
    Property FLVisible() As Boolean
    Property ChartDate() As Date
    Property ChartBars() As Short
    ''' <summary>
    ''' As the Default property it lets a caller write watch(sSymbol, sField) instead of
    ''' watch.GetField(sSymbol, sField); the result is an untyped Object, which Option Strict Off
    ''' lets callers use through late binding.
    ''' </summary>
    Default ReadOnly Property GetField(ByVal sSymbol As String, ByVal sField As String) As Object
    ReadOnly Property ProfileName() As String
    ReadOnly Property GameProfileName() As String
    ReadOnly Property NewLabProfileName() As String
    ReadOnly Property ProfileDate() As Date
    ''' <summary>
    ''' Takes symbol, periodicity and compression as its own arguments, so it can be asked about a
    ''' timeframe other than the one exposed by Periodicity and Compression.
    ''' </summary>
    ReadOnly Property LastDPDate(ByVal sSymbol As String, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) As Date
    ''' <summary>
    ''' Read/write parameterized property keyed by file, section and item; writing uses the form
    ''' IniFile(sFile, sSection, sItem) = value, and the value is a String in both directions.
    ''' </summary>
    Property IniFile(ByVal sFile As String, ByVal sSection As String, ByVal sItem As String) As String
    ReadOnly Property AppPath() As String
    ReadOnly Property Version() As Short
    ReadOnly Property Initialized() As Boolean
    ReadOnly Property CommandCount() As Integer
    ''' <summary>
    ''' sHandle is ByRef, so a caller that passes an expression rather than a variable loses the
    ''' handle that the matching UnSubscribe call takes.
    ''' </summary>
    Sub SubscribeAnalyzeNotification(ByVal oNotifee As INSAnalyzeNotify, ByRef sHandle As String)
    Sub UnSubscribeAnalyzeNotification(ByVal sHandle As String)
    Sub SubscribeOrderNotification(ByVal oNotifee As IOrderEventsNotify, ByRef sHandle As String)
    Sub UnSubscribeOrderNotification(ByVal sHandle As String)
    Sub SubscribeAlertNotification(ByVal oNotifee As IAlertNotify, ByRef sHandle As String)
    ''' <summary>
    ''' The Alert and Fulcrum unsubscribe methods call their single string argument sName, while the
    ''' four other pairs call it sHandle.
    ''' </summary>
    Sub UnSubscribeAlertNotification(ByVal sName As String)
    Sub SubscribeFulcrumNotification(ByVal oNotifee As IFulcrumNotify, ByRef sHandle As String)
    Sub UnSubscribeFulcrumNotification(ByVal sName As String)
    Sub SubscribePositionNotification(ByVal oNotifee As IPositionEventsNotify, ByRef sHandle As String)
    Sub UnSubscribePositionNotification(ByVal sHandle As String)
    Sub SubscribeBrokerNotification(ByVal oNotifee As IBrokerEventsNotify, ByRef sHandle As String)
    Sub UnSubscribeBrokerNotification(ByVal sHandle As String)
    Sub PeriodicityCompression(ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short)
    ''' <summary>
    ''' Both forms identify a symbol by the same four values, symbol, country, exchange and symbol
    ''' type, that RefreshChart, the trendline and fulcrum methods and the graph methods also take;
    ''' the Ex form adds an IOTDataNotifyTicks.
    ''' </summary>
    Function GetDataReference(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal oNotify As ZenveLor.IOTDataNotify) As IOTRTData
    Function GetDataReferenceEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal oNotify As IOTDataNotify, ByVal oNotifyTicks As IOTDataNotifyTicks) As IOTRTData
    ''' <summary>
    ''' Freeing takes the data object and the notify object, and the Ex form the ticks notify as
    ''' well, so a caller has to keep every object it passed to or got from GetDataReference until
    ''' it frees the reference.
    ''' </summary>
    Sub FreeDataReference(ByVal oData As IOTRTData, ByVal oNotify As IOTDataNotify)
    Sub FreeDataReferenceEx(ByVal oData As IOTRTData, ByVal oNotify As IOTDataNotify, ByVal oNotifyTicks As IOTDataNotifyTicks)
    Function CreatePlottable(ByVal sProgID As String) As IZalviRo
    Function IndicatorLib() As INSIndicatorLib
    ''' <summary>
    ''' Names and ProgIDs come back in two ByRef String arrays, which the implementation may
    ''' redimension, alongside an Integer result.
    ''' </summary>
    Function GetAllStops(ByRef SasNames() As String, ByRef asProgIDs() As String) As Integer
    ''' <summary>
    ''' CancelProcess has a query partner, ProcessIsCancellable, that returns Boolean.
    ''' </summary>
    Sub CancelProcess()
    Function ProcessIsCancellable() As Boolean
    Sub RefreshChart(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType)
    Sub RefreshCharts()
    Function GetSymbol(ByVal sSymbol As String, ByVal sCountry As String) As INSSymbol
    Function GetMarketDate(ByVal oTP As INSTradePeriodPC) As Date
    Sub EnableTrendlineAlert(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal lAlertID As Integer, ByVal bEnable As Boolean, ByVal nAlertLine As Short)
    Sub RemoveTrendlineAlert(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal lAlertID As Integer, ByVal bRemoveChart As Boolean)
    Sub RemoveFulcrum(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal lFulcrumID As Integer)
    ''' <summary>
    ''' Reports through two ByRef arrays plus an Integer result, using the same enuPeriodicity and
    ''' Short types that PeriodicityCompression takes.
    ''' </summary>
    Function LoadedPCs(ByRef anPeriodicities() As ZenveLor.enuPeriodicity, ByRef anCompressions() As Short) As Integer
    Sub SetEliteTraderConnection(ByVal bConnected As Boolean)
    Sub SetBroker(ByVal sBroker As String)
    Sub RefreshRowFL(ByVal sSymbol As String)
    Sub NotificationsAlert(ByVal bEnable As Boolean)
    Sub PerformDalrizaSubCheck()
    Sub RefreshBrokerList()
    ''' <summary>
    ''' CreateListSymbolsTable and DeleteListSymbolsTable both identify the table by sTableName.
    ''' </summary>
    Sub CreateListSymbolsTable(ByVal sTableName As String, ByVal sListName As String, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short)
    ''' <summary>
    ''' CreatePage and AddChart return Boolean while DeletePage and SaveChart return nothing;
    ''' AddChart and SaveChart address a chart by page name, symbol, periodicity and compression.
    ''' </summary>
    Function CreatePage(ByVal sPageName As String) As Boolean
    Sub DeletePage(ByVal sPageName As String)
    Function AddChart(ByVal sPageName As String, ByVal sSymbol As String, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal nChartWidth As Short, ByVal nChartHeight As Short, ByVal nNumBars As Integer) As Boolean
    Sub SaveChart(ByVal sPageName As String, ByVal sSymbol As String, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal sPath As String)
    Function MainHandle() As Integer
    Sub DeleteListSymbolsTable(ByVal sTableName As String)
    ''' <summary>
    ''' Fills a ByRef CEquityOrder array for the named account and returns an Integer.
    ''' </summary>
    Function GetSimulationOrdersFromPortfolio(ByVal sAccountName As String, ByRef aoOrders() As CEquityOrder) As Integer
    ''' <summary>
    ''' tSettings is ByRef, so the implementation can write settings back into the caller's
    ''' variable, separately from the Boolean result.
    ''' </summary>
    Function GetAnalyzeSettings(ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByRef tSettings As ZenveLor.TypeAnalyzeSettings) As Boolean
    Function ResetOpenPositions() As Boolean
    Function RefreshList(ByVal sListID As String) As Boolean
    Function SetFieldLong(ByVal sSymbol As String, ByVal sCountry As String, ByVal sField As String, ByVal nValue As Integer) As Boolean
    Function TimeZoneMgr() As INSTimeZoneMgr
    Sub BrokerDisconnected()
    Sub BrokerReconnected()
    Sub EliteConnectionUpdate(ByVal bConnected As Boolean)
    Function DoBrokerageAgreementCheck() As Boolean
    Sub SetMarketDateMode(ByVal bFixed As Boolean)
    Sub SetMarketDate(ByVal dMarketDate As Date)
    Sub SwitchSessionsView(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType)
    Sub GetWebINIFile(ByVal bRetry As Boolean)
    ''' <summary>
    ''' Besides its Boolean result it returns bAnyNewKey, sName, lCustNum, bGXTrader and sDalrizaPW
    ''' through ByRef parameters.
    ''' </summary>
    Function GetMyCDKeys(ByVal sDalrizaID As String, ByVal sPassword As String, ByRef bAnyNewKey As Boolean, ByRef sName As String, ByRef lCustNum As Integer, ByRef bGXTrader As Boolean, ByRef sDalrizaPW As String) As Boolean
    ''' <summary>
    ''' Reports through ByRef bNewKey in addition to its Boolean result.
    ''' </summary>
    Function ProcessKey(ByVal sKey As String, ByRef bNewKey As Boolean) As Boolean


    ''' <summary>
    ''' An enum declared inside an interface is a nested type, so outside code names it
    ''' IOTSignalWatch.enuCheckState; the Guid gives it its own COM identity.
    ''' </summary>
    <System.Runtime.InteropServices.Guid("7A4F1B8F-B1B8-4297-A990-B54822FE49F0")> _
    Enum enuCheckState
        ''' <summary>
        ''' With no explicit values the members take 0, 1 and 2 in order, so enuUnchecked is 0 and
        ''' enuGreyed is 2; inserting a member shifts values already stored or passed across COM.
        ''' </summary>
        enuUnchecked
        enuChecked
        enuGreyed
    End Enum

    ''' <summary>
    ''' Four of its arguments use enuCheckState, and together with SetDataSettings they are the only
    ''' uses in this interface; profile names arrive in a ByRef array, with their count in
    ''' nNumProfiles.
    ''' </summary>
    Sub RunAutoMode(ByVal nNumProfiles As Integer, ByRef asProfiles() As String, ByVal nCollectData As enuCheckState, ByVal nUpdatePortfolio As enuCheckState, ByVal nAnalyze As enuCheckState, ByVal nOptionAsNeeded As enuCheckState)
    ''' <summary>
    ''' MainWindowDetails and MainChartDetails take IWindowInfo ByRef, so the implementation may
    ''' replace the caller's object, not only change its members.
    ''' </summary>
    Sub MainWindowDetails(ByRef oWindow As IWindowInfo)
    Sub MainChartDetails(ByRef oWindow As IWindowInfo)
    Sub CloseOT()
    Function AddSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType) As Boolean
    Function OpenProfile(ByVal sProfileName As String, ByVal bBypassQueue As Boolean, ByVal bSuppressWarnings As Boolean) As Boolean
    Sub CloseProfile()
    Function SymbolExists(ByVal sSymbol As String) As Boolean
    ''' <summary>
    ''' MakeTradeDate, PrevTradeDate and NextTradeDate each map one Date to another with no symbol
    ''' or country argument.
    ''' </summary>
    Function MakeTradeDate(ByVal dDate As Date) As Date
    Function PrevTradeDate(ByVal dDate As Date) As Date
    Function NextTradeDate(ByVal dDate As Date) As Date
    ''' <summary>
    ''' Returns a String for an enuField value, whereas GetField takes a field name and returns
    ''' Object.
    ''' </summary>
    Function GetRTField(ByVal sSymbol As String, ByVal nFieldID As ZenveLor.enuField) As String
    Sub SetupChart(ByVal sFont As String, ByVal fFontSize As Single, ByVal nChartType As ZenveLor.enuChartType, ByVal nColorScheme As ZenveLor.enuChartColorScheme, ByVal lWidth As Integer, ByVal lHeight As Integer)
    Sub AddSignalToChart(ByVal sSymbol As String, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal dSigDate As Date, ByVal nSignal As ZenveLor.enuSignals)
    Function IsCharted(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) As Boolean
    Sub ReplaceChart(ByVal sSymbol As String, ByVal bRequireInProfile As Boolean, ByVal bAddIfNotInProfile As Boolean)
    ''' <summary>
    ''' Returns Boolean and fills six ByRef outputs, from dSignalDate through sChartTemplate, for
    ''' the chart identified by symbol, country, exchange, type, periodicity and compression.
    ''' </summary>
    Function CurrentOrderDetails(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByRef dSignalDate As Date, ByRef dEntryDate As Date, ByRef nAdvisor As Integer, ByRef sClosestStop As String, ByRef fClosestStopLevel As Single, ByRef sChartTemplate As String) As Boolean
    Sub CloseCharts()
    Property Strategy() As String
    ''' <summary>
    ''' EnableFLFilter and DisableFLFilter take the same count plus ByRef profile array shape as
    ''' RunAutoMode.
    ''' </summary>
    Sub EnableFLFilter(ByVal nNumProfiles As Integer, ByRef asProfiles() As String)
    Sub DisableFLFilter(ByVal nNumProfiles As Integer, ByRef asProfiles() As String)
    Sub SetDataService(ByVal sServiceID As String, ByVal sUserName As String, ByVal sPassword As String, ByVal bEndOfDay As Boolean, ByVal bIntraday As Boolean, ByVal bRealtime As Boolean, ByVal nTab As Short)
    Sub SetDataSettings(ByVal nOnDemand As enuCheckState, ByVal nAllowIntraday As enuCheckState)
    Property FLSort() As String
    Property FLList() As String
    Function FLListExists(ByVal sList As String, ByVal bEnabledOnly As Boolean) As Boolean
    Function GetFLQuery(ByVal sList As String) As String
    Sub GetFLLists(ByVal bEnabledOnly As Boolean, ByRef lNumLists As Integer, ByRef asLists() As String)
    ''' <summary>
    ''' Symbols and their count come back through ByRef atSymbols and nNumSymbols; bFilter is input
    ''' only.
    ''' </summary>
    Sub GetListSymbols(ByVal sList As String, ByVal bFilter As Boolean, ByRef atSymbols() As TYPES.tSymbol, ByRef nNumSymbols As Integer)
    ''' <summary>
    ''' Fills two sets of four ByRef arrays, one suffixed Long and one Short, each holding symbols,
    ''' signals, pattern directions and strategy names, plus a ByRef bUseSecondList flag.
    ''' </summary>
    Sub GetCurrentSignalsAndPatterns(ByRef atSymbolsLong() As TYPES.tSymbol, ByRef anSignalsLong() As ZenveLor.enuSignals, ByRef anPatternsLong() As ZenveLor.enuPatternDirection, ByRef asStrategiesLong() As String, ByRef atSymbolsShort() As TYPES.tSymbol, ByRef anSignalsShort() As ZenveLor.enuSignals, ByRef anPatternsShort() As ZenveLor.enuPatternDirection, ByRef asStrategiesShort() As String, ByRef bUseSecondList As Boolean)
    ''' <summary>
    ''' Compressions come back as Integer while other members take compression as Short; under
    ''' Option Strict Off, passing one on converts implicitly and throws OverflowException above
    ''' 32767.
    ''' </summary>
    Function GetProfileTimeframes(ByVal sProfile As String, ByRef anPeriodicity() As ZenveLor.enuPeriodicity, ByRef anCompression() As Integer, ByRef abAnalysis() As Boolean) As Integer
    ''' <summary>
    ''' GetProfileEnabledStrategies and GetProfileLists return String arrays directly instead of
    ''' filling ByRef arrays with a separate count.
    ''' </summary>
    Function GetProfileEnabledStrategies(ByVal sProfile As String) As String()
    Function GetProfileLists(ByVal sProfile As String) As String()
    Function InList(ByVal sListName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType) As Boolean
    Function GetSymbolInfo(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByRef tSymbolInfo As TYPES.TypeSymbolInfo) As Boolean
    ''' <summary>
    ''' AddGraph, ChangeGraph, DeleteGraph and SelectGraph take the same six-part chart key plus an
    ''' IOTGraph and return Boolean; GetGraph takes a graph type and integer tag in place of the
    ''' graph and returns the IOTGraph.
    ''' </summary>
    Function AddGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal oGraph As IOTGraph) As Boolean
    Function ChangeGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal oGraph As IOTGraph) As Boolean
    Function DeleteGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal oGraph As IOTGraph) As Boolean
    Function GetGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal nGraphType As ZenveLor.enuGraphType, ByVal nTag As Integer) As IOTGraph
    Function SelectGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal oGraph As IOTGraph) As Boolean
    Sub RemoveAllSymbols()
    Function ImportMySymbols(ByVal sProfile As String) As Boolean
    Function ImportList(ByVal sProfile As String, ByVal sListName As String) As Boolean
    Function SendEmail(ByVal nCustNum As Integer, ByVal sFrom As String, ByVal sFromName As String, ByVal sTo As String, ByVal sToName As String, ByVal sSubject As String, ByVal sBody As String, ByVal bHighPriority As Boolean) As Boolean
    ''' <summary>
    ''' GetParameterList and GetPerformanceDetailReport return CSFData and SetParameters accepts
    ''' one, so parameter data goes out and comes back in the same type.
    ''' </summary>
    Function GetParameterList() As ZenveLor.CSFData
    Sub SetParameters(ByVal oData As ZenveLor.CSFData)
    ''' <summary>
    ''' SaveStrategy and GetPerformanceDetailReport take the strategy name as an argument,
    ''' independent of the read/write Strategy property.
    ''' </summary>
    Sub SaveStrategy(ByVal sStrategy As String)
    Function GetPerformanceDetailReport(ByVal sStrategy As String) As ZenveLor.CSFData
End Interface
