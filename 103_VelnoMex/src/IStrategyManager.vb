' Declares three COM-visible interfaces, each tied to a fixed Guid. ITradePeriodMgr hands out
' trade period objects through GetReference or GetReferenceEx, and takes them back through
' FreeReference. Each of these three calls can carry an ITradePeriodNotify client, whose
' NotifyChange reports an initialize or terminate message with the period's periodicity and
' compression. IStrategyManager holds a list of strategies and a list of periods, loads and saves
' test settings, and runs Analyze over a data provider's records.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' The exchange and trade-period manager that goTradePeriodMgr holds (065's CTradePeriodMgr
''' implements it): trading calendars, time zones and trade bar dates per exchange.
''' </summary>
<Guid(ITradePeriodMgr_GUID)> _
Public Interface ITradePeriodMgr
    Property FixedMarketDate() As Boolean
    Property MarketDate() As Date
    ReadOnly Property TimeZoneMgr() As ZenveLor.INSTimeZoneMgr
    Property SymbolsDBCountry() As String
    Property DefaultCountry() As String
    Property DefaultExchange() As String
    ReadOnly Property ExchageFile() As String
    ReadOnly Property SystemTimeZone() As ZenveLor.enuNSTimeZone
    Property UseExchangeTimeZone() As Boolean
    ''' <summary>
    ''' As the Default member, this lets callers index the manager itself with a periodicity and
    ''' compression pair, without naming DefaultTP.
    ''' </summary>
    Default ReadOnly Property DefaultTP(ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) As ZenveLor.INSTradePeriodPC
    ReadOnly Property CurrencySymbols() As ZenveLor.INSCollection
    Sub InitializeADO(ByVal sExcInfoDb As String)
    ''' <summary>
    ''' Takes a settings file as well as the exchange-info database; the overload above takes only
    ''' the database.
    ''' </summary>
    Sub InitializeADO(ByVal sSettingsFile As String, ByVal sExcInfoDb As String)
    Sub Terminate()
    Function CheckDatabaseVersion(ByVal sUserDb As String, ByVal sInstallDb As String) As Boolean
    Sub Reset()
    ''' <summary>
    ''' nTimeZone defaults to enuTZSystem and oNotify to Nothing, so a caller can get a period
    ''' without passing a notify client.
    ''' </summary>
    Function GetReference(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, Optional ByVal nTimeZone As ZenveLor.enuNSTimeZone = ZenveLor.enuNSTimeZone.enuTZSystem, Optional ByVal oNotify As ITradePeriodNotify = Nothing) As ZenveLor.INSTradePeriodPC
    ''' <summary>
    ''' Has no optional parameters and adds what GetReference lacks: a base periodicity and
    ''' compression, an offset with its own periodicity, and a flag for ignoring holidays.
    ''' </summary>
    Function GetReferenceEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal nBasePeriodicity As ZenveLor.enuPeriodicity, ByVal nBaseCompression As Short, ByVal nTimeZone As ZenveLor.enuNSTimeZone, ByVal nOffset As Integer, ByVal nOffsetPeriodicity As ZenveLor.enuPeriodicity, ByVal bIgnoreHolidays As Boolean, ByVal oNotify As ITradePeriodNotify) As ZenveLor.INSTradePeriodPC
    ''' <summary>
    ''' Takes the period together with a notify client, the same pair that GetReference and
    ''' GetReferenceEx accept.
    ''' </summary>
    Sub FreeReference(ByVal oTradePeriodPC As ZenveLor.INSTradePeriodPC, ByVal oNotify As ITradePeriodNotify)
    Function MakeTradeDate(ByVal sCountry As String, ByVal sExchange As String, ByVal dDate As Date, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) As Date
    ''' <summary>
    ''' Maps an Integer TBO to a Date for one exchange and timeframe; ConvertDateToTBO below takes
    ''' the same country, exchange, periodicity and compression and maps the other way.
    ''' </summary>
    Function ConvertTBOToDate(ByVal sCountry As String, ByVal sExchange As String, ByVal lTBO As Integer, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) As Date
    Function ConvertDateToTBO(ByVal sCountry As String, ByVal sExchange As String, ByVal dDate As Date, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) As Integer
    Function DateBarsAfter(ByVal sCountry As String, ByVal sExchange As String, ByVal dDate As Date, ByVal lNumBars As Integer, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) As Date
    Function NumTradeBarsBetween(ByVal sCountry As String, ByVal sExchange As String, ByVal dDate1 As Date, ByVal dDate2 As Date, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) As Integer
    Function IsValidDate(ByVal sCountry As String, ByVal sExchange As String, ByVal dDate As Date, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) As Boolean
    ''' <summary>
    ''' Of the conversion methods, only this one takes no exchange; it works from a source and a
    ''' target time zone and a DST flag.
    ''' </summary>
    Function ConvertDate(ByVal dDate As Date, ByVal nTZFrom As ZenveLor.enuNSTimeZone, ByVal nTZTo As ZenveLor.enuNSTimeZone, ByVal bUseDST As Boolean) As Date
    Sub FillControl(ByVal oControl As Object, ByVal eTZSelect As ZenveLor.enuNSTimeZone)
    Function DefaultTimeZoneId(ByVal nDiffGmt As Short) As ZenveLor.enuNSTimeZone
    Function IsTableFieldExist(ByVal sTable As String, ByVal sField As String) As Boolean
    Sub DoExchangeSettings(ByVal bEditSymbolsDBCountry As Boolean)
    Sub DoHolidaySettings()
    ''' <summary>
    ''' The chosen country and exchange come back through the ByRef arguments, and the Boolean gives
    ''' the outcome of the selection.
    ''' </summary>
    Function DoExchangeSelect(ByRef sCountry As String, ByRef sExchange As String) As Boolean
    Function MaxTBOSize(ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) As Integer
    ReadOnly Property ExchangesList() As ZenveLor.INSCollection
    ReadOnly Property CountriesList() As ZenveLor.INSCollection
    ReadOnly Property ExchangesCountriesList() As System.Collections.Generic.IList(Of String)
    Function ExchangesForCountry(ByVal sCountry As String) As System.Collections.Generic.IList(Of String)
    ReadOnly Property BASETBOOFFSET() As Integer
End Interface

''' <summary>
''' A client of a trade period, told when the period it holds is initialized or terminated.
''' </summary>
<Guid(ITradePeriodNotify_GUID)> _
Public Interface ITradePeriodNotify
    ''' <summary>
    ''' The periodicity and compression arrive beside the period, so a client that holds several
    ''' periods can tell which one the message is about.
    ''' </summary>
    Sub NotifyChange(ByVal oTradePeriod As ZenveLor.INSTradePeriodPC, ByVal nMessage As enuTradePeriodChangedType, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short)

    ''' <summary>
    ''' The enum is nested, so code outside the interface has to name it as
    ''' ITradePeriodNotify.enuTradePeriodChangedType.
    ''' </summary>
    Enum enuTradePeriodChangedType
        initialized = 1
        terminated = 2
        ''' <summary>
        ''' These aliases take the values of the two members above, so OTTP_CHANGED_INITIALIZE
        ''' equals initialized (1) and OTTP_CHANGED_TERMINATE equals terminated (2); a test against
        ''' either name matches the same message.
        ''' </summary>
        OTTP_CHANGED_INITIALIZE = initialized
        OTTP_CHANGED_TERMINATE = terminated
    End Enum
End Interface

''' <summary>
''' The strategy manager that goVote holds (084's CStrategyManager implements it): the strategies
''' and timeframes of the current profile, their analysis and their results.
''' </summary>
<Guid(IStrategyManager_GUID)> _
Public Interface IStrategyManager
    Function StrategyLoaded(ByVal sStrategy As String) As Boolean
    Function GetStrategyByUniqueId(ByVal sUniqueId As String) As CStrategyBlockBase
    Function GetResult(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal bDSS As Boolean) As CVotingResultBase
    Function GetSignals(ByVal oBinReader As System.IO.BinaryReader, ByVal adActualDPDates() As Date, ByVal oConditionsMgr As CConditionManager) As CVotingSignalsBase
    Sub DeleteSymbolOrders(ByVal sProfileName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal bRegular As Boolean, ByVal bDSS As Boolean)
    Property BestStrategy() As String
    Function ValidateStrategySystems(ByVal sStrategyPath As String, ByVal sStrategyPassWord As String) As Boolean
    ''' <summary>
    ''' The same check as the overload above, with a bSilent flag added.
    ''' </summary>
    Function ValidateStrategySystems(ByVal sStrategyPath As String, ByVal sStrategyPassWord As String, ByVal bSilent As Boolean) As Boolean
    Function LoadStrategies(ByVal sProfilePath As String, ByVal nProfileMode As ZenveLor.enuProfileMode, ByVal oSymbol As ZenveLor.INSSymbol, ByVal bValidateStrategySymbols As Boolean) As String
    Function IsTimeFrameEnabledForStrategy(ByVal sStrategy As String, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) As Boolean
    ''' <summary>
    ''' All twelve settings come back through ByRef arguments; SaveTestSettings takes the same
    ''' twelve, in the same order, by value.
    ''' </summary>
    Sub LoadTestSettings(ByRef bFloatingTestPeriod As Boolean, ByRef nBackTestPeriod As Integer, ByRef nForwardTestPeriod As Integer, ByRef oFixedPeriod As CPeriod, ByRef dFixedStartDate As Date, ByRef dFixedEndDate As Date, ByRef nProfitPerShare As enuCalculationMethod, ByRef fSlippage As Single, ByRef fEntryCommission As Single, ByRef fExitCommission As Single, ByRef bDontOptimize As Boolean, ByRef bOptimizedBackTest As Boolean)
    Sub SaveTestSettings(ByVal bFloatingTestPeriod As Boolean, ByVal nBackTestPeriod As Integer, ByVal nForwardTestPeriod As Integer, ByVal oFixedPeriod As CPeriod, ByVal dFixedStartDate As Date, ByVal dFixedEndDate As Date, ByVal nProfitPerShare As enuCalculationMethod, ByVal fSlippage As Single, ByVal fEntryCommission As Single, ByVal fExitCommission As Single, ByVal bDontOptimize As Boolean, ByVal bOptimizedBackTest As Boolean)
    Sub RefreshProfile()
    Function WarnAboutDynamicOptimizationPerformance(ByVal nForwardTest As Integer, ByVal bForce As Boolean) As Boolean
    ''' <summary>
    ''' ClearPeriods, AddPeriod, NumPeriods and the two Period indexers together manage the
    ''' manager's period list.
    ''' </summary>
    Sub ClearPeriods()
    Sub AddPeriod(ByVal oPeriod As CPeriod)
    ReadOnly Property NumPeriods() As Integer
    Sub Reset()
    ''' <summary>
    ''' NumStrategies with Strategy, NumLocalStrategies with LocalStrategy, and NumServerStrategies
    ''' with ServerStrategy form three count-and-index pairs over the strategy names.
    ''' </summary>
    Function NumStrategies() As Integer
    Function NumLocalStrategies() As Integer
    Function NumServerStrategies() As Integer
    Function LocalStrategy(ByVal nIndex As Integer) As String
    Function ServerStrategy(ByVal nIndex As Integer) As String
    Function Strategy(ByVal nIndex As Integer) As String
    Function IsServerStrategy(ByVal sStrategy As String) As Boolean
    Function IsStrategyEnabled(ByVal sStrategy As String) As Boolean
    ''' <summary>
    ''' EnableStrategy and DisableStrategy take a strategy name, and IsStrategyEnabled reads back
    ''' the state they set.
    ''' </summary>
    Sub EnableStrategy(ByVal sStrategy As String)
    Sub DisableStrategy(ByVal sStrategy As String)
    Default ReadOnly Property Period(ByVal nIndex As Integer) As CPeriod
    ''' <summary>
    ''' A second Default overload, so a period can be looked up either by position or by its
    ''' periodicity and compression.
    ''' </summary>
    Default ReadOnly Property Period(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As CPeriod
    ''' <summary>
    ''' Fills the ByRef array with names and returns an Integer.
    ''' </summary>
    Function GetStrategyNames(ByRef asStrategyNames() As String) As Integer
    ReadOnly Property SettingsDate() As Date
    ''' <summary>
    ''' lStartRec and lNumRec give the range of records in oDP. oResult is passed by value, while
    ''' tSettings, oSignals and oSignalsDSS are passed ByRef, so Analyze can assign new objects to
    ''' the caller's variables.
    ''' </summary>
    Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase, ByRef oSignalsDSS As CVotingSignalsBase)
End Interface
