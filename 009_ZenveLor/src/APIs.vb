' A set of interfaces with no implementation. It defines the contracts through which the program's
' parts share market data, easy-setup coloring, fulcrum trading rules, simulated game and lab
' sessions, brokerage accounts, calculations, charts and settings. Most members identify an
' instrument by the same four values: symbol, country, exchange and enuSymbolType. Timeframes are
' passed as an enuPeriodicity plus a compression number. Lists usually come back as ByRef arrays,
' with an Integer count or a Boolean success as the return value. Every interface except
' IMarketScans pins its COM identity with a GuidAttribute, so changing those GUIDs breaks any COM
' client compiled against them.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices
Imports dao
Imports System.Windows


#Region "Interfaces"

''' <summary>
''' Hands out per-instrument real-time data objects tied to caller-supplied notify sinks, and
''' exposes the feed's connection, enable, end-of-day and pause state.
''' </summary>
<System.Runtime.InteropServices.GuidAttribute("EF8D0EAE-39EE-4E94-83E0-30C85644B4DB")> _
  Public Interface IDataServer

    Property UIDetectorFeatureEnabled() As Boolean
    Function PCLoadedEx(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean
    Sub SetSymbolPriority(ByVal sSymbol As String, ByVal Country As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sSource As String, ByVal nPriorityTo As enuEventPriority)
    ''' <summary>
    ''' Being Default, this property lets callers index the server directly, as in
    ''' oServer(nPeriodicity, nCompression), to get the IPeriod for that timeframe.
    ''' </summary>
    Default ReadOnly Property Period(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As IPeriod
    ''' <summary>
    ''' The caller passes one sink for data notifications and one for tick notifications.
    ''' FreeDataReference takes the same data object and both sinks back, so a caller has to keep
    ''' all three references to release what it obtained here.
    ''' </summary>
    Function GetDataReference(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal oNotify As IOTDataNotify, ByVal oNotifyTicks As IOTDataNotifyTicks) As IOTRTData
    ''' <summary>
    ''' Releases by object identity rather than by the instrument's four values, unlike ContainsData
    ''' and GetDataReference.
    ''' </summary>
    Sub FreeDataReference(ByVal oData As IOTRTData, ByVal oNotify As IOTDataNotify, ByVal oNotifyTicks As IOTDataNotifyTicks)
    Function ContainsData(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As Boolean
    ReadOnly Property IntradayDataFeed() As Boolean
    ReadOnly Property Connected() As Boolean
    Property Enabled() As Boolean
    Property EOD() As Boolean
    ''' <summary>
    ''' A single Boolean call covers both pausing and resuming. Resuming means calling it again with
    ''' False.
    ''' </summary>
    Sub Pause(ByVal bPaused As Boolean)
    Function GetIBSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As String

End Interface


''' <summary>
''' A named setup is a list of columns. Each column can color a bar for its own timeframe.
''' </summary>
<System.Runtime.InteropServices.GuidAttribute("1B618E26-E166-4D46-9E04-4A118A8A9602")> _
  Public Interface IEasySetup
    ReadOnly Property Name() As String
    ReadOnly Property Columns() As Generic.IList(Of IEasySetupColumn)

    ''' <summary>
    ''' Looks up by the column's Ordinal value, not by its position in Columns. Ordinal is settable
    ''' on IEasySetupColumn, so the interface itself does not force the two to match. A miss is
    ''' reported through the Boolean, and the column comes back ByRef.
    ''' </summary>
    Function TryGetColumn(ByVal nOrdinal As Integer, ByRef oColumn As IEasySetupColumn) As Boolean

End Interface


<System.Runtime.InteropServices.GuidAttribute("87D2FC31-6036-4E82-9106-327672516C43")> _
 Public Interface IEasySetupColumn

    Property Ordinal() As Integer
    Property Timeframe() As Integer
    ''' <summary>
    ''' Yields a color index, not a color value, through nColorIndex. It also reports which rule
    ''' fired through nRuleTriggered, for record nRec of the data object. IEasySetupManager.GetColor
    ''' and GetColorGDI turn that index into actual color values.
    ''' </summary>
    Function GetColor(ByVal oDP As COTDPBase, ByVal nRec As Integer, ByRef nRuleTriggered As Integer, ByRef nColorIndex As Integer) As Boolean

End Interface


<System.Runtime.InteropServices.GuidAttribute("44303139-3D73-45BC-B2C7-136343399206")> _
Public Interface IEasySetupManager
    Property DefaultSetup() As String        ' The default to display in the UI (before any signal is triggered)
    Property GlobalDefaultSetup() As String  ' The "global" Default set for QuoteTrack users.  Consultants use DefaultSetup (above) to override this Per Symbol
    Property UseDefaultSetupWhenNoSignal() As Boolean ' Show default setup if no signal triggered?
    ReadOnly Property NumSquaresDefined() As Integer
    ReadOnly Property Setups() As Generic.IList(Of IEasySetup)

    ''' <summary>
    ''' Being Default, this lets callers write oManager("name"). TryGetSetup is the counterpart that
    ''' reports a missing name through its Boolean result instead of returning an IEasySetup.
    ''' </summary>
    Default ReadOnly Property Setup(ByVal sName As String) As IEasySetup

    Sub Load(ByVal sPath As String)
    Sub Save()
    Sub Compile()
    ''' <summary>
    ''' Dispose is declared as a plain Sub here, and the interface does not inherit IDisposable. A
    ''' Using block therefore cannot be written over an IEasySetupManager reference, so Dispose must
    ''' be called explicitly.
    ''' </summary>
    Sub Dispose()
    Function Edit() As Boolean

    ''' <summary>
    ''' Follows the Try pattern: the Boolean tells whether sName matched, and only then is oSetup
    ''' meaningful.
    ''' </summary>
    Function TryGetSetup(ByVal sName As String, ByRef oSetup As IEasySetup) As Boolean

    ''' <summary>
    ''' Turns a periodicity/compression pair into a string code. DecodeTimeframe takes such a code
    ''' back to the pair, signalling an unparseable code with False.
    ''' </summary>
    Function CodeTimeframe(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As String
    Function DecodeTimeframe(ByVal sCode As String, ByRef nPeriodicity As enuPeriodicity, ByRef nCompression As Short) As Boolean
    ''' <summary>
    ''' Maps an Integer color to its index. GetColor and GetColorGDI go the other way, from index to
    ''' one of two Integer color forms.
    ''' </summary>
    Function GetColorIndex(ByVal nColor As Integer) As Integer
    Function GetColor(ByVal nColorIndex As Integer) As Integer
    Function GetColorGDI(ByVal nColorIndex As Integer) As Integer
    ' Functions used when drawing setups on signal lines.  Not to be used by ScanBOT/ConsultantAPI.
    Function GetRuleFormula(ByVal sSetupName As String, ByVal nColumn As Integer, ByVal nRulePriority As Integer, ByRef sFormula As String) As Boolean
    ''' <summary>
    ''' Both output arrays are ByRef, so the implementation may replace them with new arrays;
    ''' callers should read them after the call rather than keep earlier references.
    ''' nActiveCompression is an Integer here while most other members use Short. A Short argument
    ''' widens implicitly, but under Option Strict an Integer cannot be passed where Short is
    ''' expected without an explicit conversion.
    ''' </summary>
    Function ExtractDrawInfo(ByVal nActivePeriodicity As enuPeriodicity, ByVal nActiveCompression As Integer, ByVal sSetupData As String, ByRef anColors() As Integer, ByRef abCurrentTimeframe() As Boolean) As Integer
    ''' <summary>
    ''' Reads the same sSetupData string as ExtractDrawInfo but returns text for one sub-column,
    ''' chosen by nSubColIndex.
    ''' </summary>
    Function ExtractTooltipInfo(ByVal nActivePeriodicity As enuPeriodicity, ByVal nActiveCompression As Integer, ByVal sSetupData As String, ByVal nSubColIndex As Integer) As String
End Interface


''' <summary>
''' Inheriting IComparable lets fulcrum objects be ordered by non-generic sorting such as
''' Array.Sort. CompareTo receives an Object, so implementations must cast the argument themselves.
''' </summary>
<System.Runtime.InteropServices.GuidAttribute("572FB76C-488C-4ED6-8C39-7EFF0EF3FC53")> _
      Public Interface IFulcrum
    Inherits System.IComparable
    ''' <summary>
    ''' Clone returns a new object. CopyProperties, by contrast, is a Sub that takes another fulcrum
    ''' and returns nothing.
    ''' </summary>
    Function Clone() As IFulcrum
    Function Initialize() As IFulcrum
    ''' <summary>
    ''' This enum and enuFulcrumTradeRule have identical member names and values but are distinct
    ''' types. Under Option Strict, assigning one to the other needs an explicit CType.
    ''' </summary>
    <System.Runtime.InteropServices.GuidAttribute("8E8CFF06-609F-4F40-A0BD-FAE844B98C48")> _
    Enum enuFulcrumArmedRule
        enuLastTradeCrossesLevel = 0
        enuBarClosesThruLevel = 1
    End Enum

    <System.Runtime.InteropServices.GuidAttribute("AA3AB760-58A4-4E77-9E55-2BB7808619B8")> _
    Enum enuFulcrumTradeRule
        enuLastTradeCrossesLevel = 0
        enuBarClosesThruLevel = 1
    End Enum

    ''' <summary>
    ''' The values start at 1, so a field of this type left at its default of 0 matches no named
    ''' state.
    ''' </summary>
    <System.Runtime.InteropServices.GuidAttribute("9A3B6F58-6BF1-4EB1-A4FD-5A49811F4115")> _
    Enum enuFulcrumState
        enuActive = 1
        enuArmed = 2
        enuFired = 3
        enuInTrade = 4
        enuExpired = 5
    End Enum


    ''' <summary>
    ''' ArmedCondition and TradeCondition on this interface are both typed with this enum, while
    ''' ArmedRule and TradeRule use the two rule enums above.
    ''' </summary>
    <System.Runtime.InteropServices.GuidAttribute("59290352-D5DE-497B-96A4-217A5CDF3984")> _
    Enum enuFulcrumTradeCondition
        enuLong = 0
        enuShort = 1
        enuBoth = 2
    End Enum
    Sub CopyProperties(ByVal oFulcrum As IFulcrum)
    ''' <summary>
    ''' This is the Integer that IFulcrumManager's EditFulcrum, DeleteFulcrum and FulcrumLoaded take
    ''' to find a fulcrum.
    ''' </summary>
    Property FulcrumID() As Integer
    Property State() As enuFulcrumState
    Property AdjustPosition() As Boolean
    Property ArmWithinZone() As Boolean
    Property ATRPeriods() As Integer
    Property ArmedCondition() As enuFulcrumTradeCondition
    Property Broker() As String
    Property Symbol() As String
    Property Country() As String
    Property Exchange() As String
    Property SymbolType() As enuSymbolType
    Property Periodicity() As enuPeriodicity
    Property Compression() As Short
    Property Date1() As Date
    Property Date2() As Date
    Property DateActivated() As Date
    Property DateExpired() As Date
    Property DateLastAnalyzed() As Date
    Property Price1() As Single
    Property Price2() As Single
    Property TradingCushionActive() As Boolean
    Property TradingCushion() As Single
    ''' <summary>
    ''' The trading cushion and the fulcrum cushion have the same shape: an active flag, a size, an
    ''' IOrder.enuOffsetUnit giving the unit of that size, and upper and lower levels.
    ''' </summary>
    Property TradingCushionUnit() As IOrder.enuOffsetUnit
    Property TradingUpperCushionLevel() As Single
    Property TradingLowerCushionLevel() As Single
    Property FulcrumCushionActive() As Boolean
    Property FulcrumCushion() As Single
    Property FulcrumCushionUnit() As IOrder.enuOffsetUnit
    Property FulcrumUpperCushionLevel() As Single
    Property FulcrumLowerCushionLevel() As Single
    Property FulcrumLevel() As Single
    Property RespectSignalDirection() As Boolean
    Property AlwaysActive() As Boolean
    Property PeriodsActive() As Integer
    Property PeriodsRemaining() As Integer
    Property AccountName() As String
    Property InitialQuantity() As Single
    Property TradePlan() As String
    Property ArmedRule() As enuFulcrumArmedRule
    Property TradeRule() As enuFulcrumTradeRule
    Property TradeCondition() As enuFulcrumTradeCondition
    Property ReActivateCount() As Integer
    ''' <summary>
    ''' Unlike State, which is settable, Active can only be read.
    ''' </summary>
    ReadOnly Property Active() As Boolean
End Interface


''' <summary>
''' Inheriting IDisposable, unlike IEasySetupManager, means a manager reference can be held in a
''' Using block.
''' </summary>
<System.Runtime.InteropServices.GuidAttribute("F7EC2FF1-0061-4B82-B51A-C77E3227E0B8")> _
        Public Interface IFulcrumManager
    Inherits IDisposable

    Function ActiveFulcrumExists(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As Boolean
    Sub AddFulcrum(ByVal oGraph As IOTGraph, ByVal oSymbol As INSSymbol, ByVal oDP As CNSDPBase, ByVal dCreationDate As Date, ByVal sProfile As String)
    Sub BringEditorToFront()
    Function UpdateFulcrum(ByVal oDP As CNSDPBase, ByVal oGraph As IOTGraph) As Boolean
    Function EditFulcrum(ByVal nFulcrumID As Integer, ByVal oSymbol As INSSymbol, ByVal oDP As CNSDPBase, ByVal sProfile As String) As Boolean
    ''' <summary>
    ''' The fulcrum, template and entry type are ByRef, so the editor may hand back different
    ''' objects than it was given. The positions arrive as strings here, whereas
    ''' EstablishFulcrumLevels takes them as Single values. delAddParam is a delegate handed in for
    ''' the editor to call.
    ''' </summary>
    Function EditStrategyFulcrum(ByRef oFulcrum As IFulcrum, ByRef oTemplate As ITradePlanTemplate, ByRef nEntryType As ITradePlan.enuEntryType, ByRef sPositionLong As String, ByRef sPositionShort As String, ByVal sPath As String, ByVal sUniqueID As String, ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter, ByVal bBlockReadOnly As Boolean) As Boolean

    Function InitializeFulcrum() As IFulcrum
    ''' <summary>
    ''' nActivatedRec and nCurrentRec are record indexes into oDP. The resulting order action is the
    ''' return value, and the cushion level used comes back through fOrderCushionLevel.
    ''' </summary>
    Function AnalyzeFulcrum(ByVal oFulcrum As IFulcrum, ByVal oDP As CNSDPBase, ByVal nActivatedRec As Integer, ByVal nCurrentRec As Integer, ByVal bStrategyBlock As Boolean, ByRef fOrderCushionLevel As Single) As IOrder.enuOrderAction
    ''' <summary>
    ''' The price and both cushion levels are passed in explicitly rather than taken from oFulcrum's
    ''' own cushion properties, so callers can test levels other than the stored ones.
    ''' </summary>
    Function Armed(ByVal oFulcrum As IFulcrum, ByVal fPrice As Single, ByVal fFulcrumLowerCushionLevel As Single, ByVal fFulcrumUpperCushionLevel As Single, ByVal bLong As Boolean) As Boolean
    Function CalculateFulcrumLevels(ByVal oFulcrum As IFulcrum, ByVal oDP As CNSDPBase, ByVal dCalcDate As Date, ByVal nActivatedRec As Integer) As Boolean
    ''' <summary>
    ''' oFulcrum is ByRef, so the caller's variable may point to a different fulcrum object after
    ''' the call.
    ''' </summary>
    Sub EstablishFulcrumLevels(ByVal oDP As CNSDPBase, ByVal nRec As Integer, ByVal fPositionLong As Single, ByVal fPositionShort As Single, ByRef oFulcrum As IFulcrum)

    Function DeleteFulcrum(ByVal nFulcrumID As Integer) As Boolean
    Function ClearFulcrums() As Boolean
    Sub ShowFulcrumList()
    Sub CloseEditSession(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
    Sub CloseAnyEditSession()
    Function FulcrumLoaded(ByVal nFulcrumID As Integer) As Boolean
    Function UpdateGraph(ByVal oDP As CNSDPBase, ByVal oGraph As IOTGraph) As Boolean
    ''' <summary>
    ''' Returns the non-generic SortedList, whose keys and values are typed Object. Under Option
    ''' Strict, callers must cast entries, for example with DirectCast, before using them as
    ''' fulcrums.
    ''' </summary>
    Function Fulcrums() As SortedList
    ''' <summary>
    ''' The state comes back through the ByRef tStateInfo argument, not as a return value.
    ''' INSBrokerage.TradeplanState returns the same type directly.
    ''' </summary>
    Sub FulcrumState(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef tStateInfo As ITradePlan.TypeTradePlanState)


End Interface

''' <summary>
''' Sink that receives a fulcrum when it fires. Name identifies the sink, as it does on
''' INSAnalyzeNotify.
''' </summary>
<System.Runtime.InteropServices.GuidAttribute("141FE44A-563F-4F8F-9E5B-A71F2363E77D")> _
Public Interface IFulcrumNotify
    ReadOnly Property Name() As String
    Sub FulcrumFired(ByVal oFulcrum As IFulcrum)
End Interface


''' <summary>
''' Inherits IDisposable, so a game controller can be scoped with Using.
''' </summary>
<System.Runtime.InteropServices.GuidAttribute("CD4DE16C-3C1A-4CBC-AF13-2A83C407E27D")> _
Public Interface IGameControl
    Inherits IDisposable

    ReadOnly Property GameModeAccountName() As String

    Property AutoTPExecution() As Boolean
    Property DefaultQuantity() As Single

    ''' <summary>
    ''' Takes the same quantity and auto-execution values that DefaultQuantity and AutoTPExecution
    ''' expose as settable properties. Capital is a Double while quantity is a Single.
    ''' </summary>
    Sub StartGameSession(ByVal dGameDate As Date, ByVal dStartingCapital As Double, ByVal fQuantity As Single, ByVal bAutoTPExecution As Boolean)

    ReadOnly Property Client() As IBrokerClient

    Sub EndGameSession()
    Sub MakeDeposit(ByVal dDeposit As Double)
    ''' <summary>
    ''' All five account figures come back through ByRef Doubles in one call, so they are read
    ''' together rather than property by property.
    ''' </summary>
    Sub GetAccountValues(ByRef dCash As Double, ByRef dLongs As Double, ByRef dShorts As Double, ByRef dMargin As Double, ByRef dEquity As Double)
    Sub ShowEndResults(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
    Sub ShowAccountInfo()
    Sub ShowPositionInfo()
    Sub ShowOrderInfo()
    Sub ShowNotifications()
End Interface


''' <summary>
''' Inherits IDisposable, like IGameControl, and exposes its own IBrokerClient through Client.
''' </summary>
<System.Runtime.InteropServices.GuidAttribute("A32F5B2C-05FB-41EE-B624-B521F8F3186B")> _
Public Interface ILabControl
    Inherits IDisposable

    ReadOnly Property Client() As IBrokerClient
    Sub StartLabSession(ByVal sAccountName As String, ByVal dStartDate As Date, ByVal dStartingCapital As Double)
    Sub ContinueLabSession()
    Sub EndLabSession()
    ''' <summary>
    ''' Moves forward by one bar of the given periodicity/compression. bFastest is passed with each
    ''' call.
    ''' </summary>
    Sub AdvanceBar(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bFastest As Boolean)
    Sub PrivoTraAutoTrade()
    Sub ShowAccountInfo()
    Sub ShowPositionInfo()
    Sub ShowOrderInfo()
    Sub ShowNotifications()
    Sub EnableEliteAccount(ByVal nEliteAccountId As Integer, ByVal sEliteAccountName As String)


End Interface


''' <summary>
''' The only interface here without a GuidAttribute, so its COM identity is not pinned in source.
''' </summary>
Public Interface IMarketScans
    Function IsInstalled() As Boolean
    Function IsRunning() As Boolean
    ''' <summary>
    ''' Fills two arrays that line up by index, a name and an id for each list. The id is what
    ''' GetListSymbols expects as sListId.
    ''' </summary>
    Function GetLists(ByRef asListsNames() As String, ByRef asListsIds() As String) As Integer
    ''' <summary>
    ''' Returns the symbols of one list through the ByRef tSymbol array, with an Integer result.
    ''' </summary>
    Function GetListSymbols(ByVal sListId As String, ByRef aoSymbols() As tSymbol) As Integer
End Interface


''' <summary>
''' Like IEasySetupManager, Dispose is a plain Sub rather than an IDisposable implementation, so it
''' must be called by hand.
''' </summary>
<System.Runtime.InteropServices.GuidAttribute("7B2223F5-BB1B-45B3-9AAF-DDFA0CA83EE9")> _
Public Interface IMoneyZoneModuleBase

    Sub Initialize(ByVal nParentHandle As Integer, ByVal bLoadSettings As Boolean)
    Sub ShowUI(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
    Sub Dispose()
    Sub Analyze(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal bReloadData As Boolean)
End Interface


''' <summary>
''' Inherits IComparable for sorting legs. ToBinary and FromBinary must stay symmetric: BinaryReader
''' reads values back strictly in the order and types BinaryWriter wrote them, so adding a field to
''' one without the other corrupts every field after it.
''' </summary>
<System.Runtime.InteropServices.GuidAttribute("4FB9C0FB-158D-48AA-8B69-56DA4B344E27")> _
Public Interface IMultiLeg
    Inherits System.IComparable
    Function Clone() As IMultiLeg
    ''' <summary>
    ''' The parameter is the source, so values flow from oMultiLegSource into this leg.
    ''' </summary>
    Sub CopyProperties(ByVal oMultiLegSource As IMultiLeg)
    Sub ToBinary(ByVal oWriter As System.IO.BinaryWriter)
    Sub FromBinary(ByVal oReader As System.IO.BinaryReader)

    Property Symbol() As String
    Property SymbolType() As enuSymbolType
    Property OptionContract() As IOption
    Property OrderAction() As IOrder.enuOrderAction
    Property LastPrice() As Double
    Property Quantity() As Single
End Interface


''' <summary>
''' Callback sink for analysis results, identified by Name.
''' </summary>
<System.Runtime.InteropServices.GuidAttribute("5DA6B9A8-5390-4D87-8D22-317A460A8F10")> _
Public Interface INSAnalyzeNotify
    ReadOnly Property Name() As String
    ''' <summary>
    ''' Each signal is delivered for both the current and the previous bar, in three forms: a plain
    ''' Integer, an Integer ending in OP, and an enuSignals value, with the advice values as Shorts.
    ''' </summary>
    Sub NotifyVote(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sProfile As String, ByVal sStrategy As String, ByVal nCurrentSignal As Integer, ByVal nCurrentAdv As Short, ByVal nPreviousSignal As Integer, ByVal nPreviousAdv As Short, ByVal nCurrentSignalOP As Integer, ByVal nPreviousSignalOP As Integer, ByVal nCurrentSignalEnum As enuSignals, ByVal nPrevSignalEnum As enuSignals)
    ''' <summary>
    ''' Patterns arrive as a ByRef array of TypePatternInfo for one instrument, timeframe and
    ''' profile.
    ''' </summary>
    Sub NotifyPattern(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sProfile As String, ByRef tPatternInfo() As TypePatternInfo)
    Sub NotifyThrottle()
End Interface


''' <summary>
''' Most operations that can fail return a Boolean and put the message in a ByRef sError. Listing
''' methods return a count and fill ByRef arrays.
''' </summary>
<System.Runtime.InteropServices.GuidAttribute("0BE83AAE-FFFE-4EC8-A7C2-8CE38FB84BA0")> _
Public Interface INSBrokerage
    Function BrokerList(ByRef asBrokers() As String) As Integer
    Function SetDefaultBroker(ByVal sBroker As String, ByVal sAccountName As String, ByRef sError As String) As Boolean
    Function BrokerageDBPath() As String
    Function Connected(ByVal sBroker As String) As Boolean
    Function CloseTradePlan(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef sError As String) As Boolean
    Function CloseAllTradePlansInAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean
    Function CloseAllTradePlans(ByRef sError As String) As Boolean
    Function CreateTradePlan(ByVal sBroker As String, ByVal sTemplate As String, ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal nOrderAction As IOrder.enuOrderAction, ByVal fQuantity As Single, ByRef sError As String) As Boolean
    ''' <summary>
    ''' Same as CreateTradePlan but without the fQuantity argument.
    ''' </summary>
    Function CreateTradePlanEx(ByVal sBroker As String, ByVal sTemplate As String, ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal nOrderAction As IOrder.enuOrderAction, ByRef sError As String) As Boolean
    Function Account(ByVal sBroker As String, ByVal sAccountName As String) As IAccount
    Function AddAccount(ByVal sBroker As String, ByVal sAccountName As String, ByVal sAccountNumber As String, ByVal dCash As Double, ByRef tCommissions As ICommissions, ByVal dMargin As Double, ByVal bDefaultAccount As Boolean, ByRef sError As String) As Boolean
    Function DeleteAccount(ByVal sBroker As String, ByVal sAccountName As String, ByRef sError As String) As Boolean
    Function ResetAccount(ByVal sBroker As String, ByVal sAccountName As String, ByRef sError As String) As Boolean
    Function OpenOrders(ByVal sBroker As String, ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef aoOpenOrders() As IOrder) As Integer
    Function OpenPosition(ByVal sBroker As String, ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As IPositionManager
    Function ActiveTradeplan(ByVal sBroker As String, ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As ITradePlan
    ''' <summary>
    ''' Fills four arrays that line up by index, one entry per instrument. Together they give the
    ''' symbol/country/exchange/type quadruple that the other methods take.
    ''' </summary>
    Function ActiveTradeplanSymbols(ByVal sBroker As String, ByVal sAccountName As String, ByRef asSymbols() As String, ByRef asCountries() As String, ByRef asExchanges() As String, ByRef anSymbolTypes() As enuSymbolType) As Integer
    Function AccountNames(ByVal sBroker As String, ByRef asAccountNames() As String) As Integer
    Function OpenPositionSymbols(ByVal sBroker As String, ByVal sAccountName As String, ByRef asSymbols() As String, ByRef asCountries() As String, ByRef asExchanges() As String, ByRef anSymbolTypes() As enuSymbolType) As Integer
    Function OpenOrderSymbols(ByVal sBroker As String, ByVal sAccountName As String, ByRef asSymbols() As String, ByRef asCountries() As String, ByRef asExchanges() As String, ByRef anSymbolTypes() As enuSymbolType) As Integer
    Function NumActiveTradeplans(ByVal sBroker As String, ByVal sAccountName As String) As Integer
    Function NumOpenPositions(ByVal sBroker As String, ByVal sAccountName As String) As Integer
    Function NumOpenOrders(ByVal sBroker As String, ByVal sAccountName As String) As Integer
    Function NumPositionsLong(ByVal sBroker As String, ByVal sAccountName As String) As Integer
    Function NumPositionsActive(ByVal sBroker As String, ByVal sAccountName As String) As Integer
    Function NumPositionsPending(ByVal sBroker As String, ByVal sAccountName As String) As Integer
    Function DefaultAccount(ByVal sBroker As String) As String
    Function DefaultRoute(ByVal sBroker As String) As String
    Sub ShowPositions(ByVal sBroker As String)
    ''' <summary>
    ''' Returns the trade plan state directly for one instrument and timeframe.
    ''' </summary>
    Function TradeplanState(ByVal sBroker As String, ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As ITradePlan.TypeTradePlanState

    ReadOnly Property CurrentBroker() As String

End Interface


''' <summary>
''' Array slots are addressed by a Short index and records by an Integer index, matching NumArrays
''' being Short and ArrayNumRec being Integer.
''' </summary>
<System.Runtime.InteropServices.GuidAttribute("148973C8-6818-48A9-934C-58B359609B80")> _
Public Interface INSCalculations

    ReadOnly Property Name() As String  'CalculationName
    ReadOnly Property UniqueID() As String
    Property Term() As enuTerm 'CalculationPeriod

    ReadOnly Property NumParameters() As Short
    ''' <summary>
    ''' The index here is an Integer while NumParameters is a Short, so loops bounded by
    ''' NumParameters widen without any conversion.
    ''' </summary>
    Property ParameterValue(ByVal nIndex As Integer) As Single

    ReadOnly Property NumArrays() As Short
    ReadOnly Property ArrayName(ByVal nArrayIndex As Short) As String

    ReadOnly Property ArrayNumRec(ByVal nArrayIndex As Short) As Integer

    ''' <summary>
    ''' Per-record accessors for one array slot. ArraySingleData and its siblings return a whole
    ''' array at once, and SetArraySingleData and its siblings replace one.
    ''' </summary>
    Property SingleData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Single
    Property IntegerData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Integer
    Property DateData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Date

    ReadOnly Property TrendLineDataByRecord(ByVal bUpper As Boolean, ByVal lRec As Integer) As tTrendLine

    ReadOnly Property UpdateOrder() As Integer

    Function ArraySingleData(ByVal nArrayIndex As Short) As Single()
    Function ArrayIntegerData(ByVal nArrayIndex As Short) As Integer()
    Function ArrayDateData(ByVal nArrayIndex As Short) As Date()

    Function TrendLineData(ByVal bUpper As Boolean, ByVal lTrendLineRec As Integer) As tTrendLine
    ''' <summary>
    ''' Column and box counts come back as separate ByRef Integers next to their arrays. afData is a
    ''' ByRef jagged array of Singles.
    ''' </summary>
    Sub PointAndFigureData(ByRef atColumns() As CPNFColumn, ByRef nNumColumns As Integer, ByRef atBoxes() As CPNFBox, ByRef nNumBoxes As Integer, ByRef afData()() As Single)

    ''' <summary>
    ''' Recalculates from record lStartRec of oDP onward.
    ''' </summary>
    Sub Calculate(ByVal oDP As IOTDP, ByVal lStartRec As Integer)

    Function Clone() As INSCalculations

    ''' <summary>
    ''' The arrays are passed ByRef into the setters even though they are inputs.
    ''' </summary>
    Sub SetArraySingleData(ByVal nArrayIndex As Short, ByRef afData() As Single)
    Sub SetArrayIntegerData(ByVal nArrayIndex As Short, ByRef anData() As Integer)
    Sub SetArrayDateData(ByVal nArrayIndex As Short, ByRef adData() As Date)

    Sub SetTrendLineData(ByVal bUpper As Boolean, ByVal lTrendLineRec As Integer, ByRef nData As tTrendLine)


End Interface


''' <summary>
''' Chart-level interface holding record count, right-edge date and backtest date range, plus expand
''' and tab state for the chart UI.
''' </summary>
<System.Runtime.InteropServices.GuidAttribute("80663E34-2AC2-4AC1-B3B8-4FEF37F93267")> _
Public Interface IGalmeLia
    Property NumRec() As Integer
    Property RightDate() As System.DateTime
    Property BTStartDate() As System.DateTime
    Property BTEndDate() As System.DateTime

    ReadOnly Property DP() As IOTDP

    ''' <summary>
    ''' Being Default, this lets callers index the chart by periodicity and compression to get an
    ''' IOTDP for that timeframe.
    ''' </summary>
    Default ReadOnly Property DPEx(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As IOTDP
    Sub SetDirty(ByVal sReason As String)
    Sub PeriodicityCompression(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
    ''' <summary>
    ''' Registers the sink whose RightClick receives right-click menu callbacks from the chart.
    ''' </summary>
    Sub SetMenuEvent(ByVal oEvent As IGalmeLiaMenuEvents)

    Property AutoScale() As Boolean
    Property AutoScaleLockVisible() As Boolean
    Property Template() As Object
    ReadOnly Property ChartHandle() As Integer

    Property ExpandedTop() As Boolean
    Property ExpandedSide() As Boolean
    Property SelectedTab() As Integer
End Interface


''' <summary>
''' Receives which of the enuChartRightClick menus was requested and where.
''' </summary>
<System.Runtime.InteropServices.GuidAttribute("C64CCC70-177D-40CB-A8AC-364908AAFDE0")> _
Public Interface IGalmeLiaMenuEvents
    <System.Runtime.InteropServices.GuidAttribute("314A1FB9-5D01-4088-AFFB-DD74BA239EA0")> _
    Enum enuChartRightClick
        enuChartRightClickMain = 0
        enuChartRightClickTemplates = 1
        enuChartRightClickTimeFrame = 2
        enuChartRightClickLockLeftDate = 3
        enuChartRightClickSymbol = 4
        enuChartRightClickSynchronization = 5
        enuChartRightClickAutoScale = 6
        enuChevronRightClick = 7
        enuStopsRightClick = 8
    End Enum
    ''' <summary>
    ''' The click position arrives as two Single coordinates.
    ''' </summary>
    Sub RightClick(ByVal nMenu As enuChartRightClick, ByVal fX As Single, ByVal fY As Single)
End Interface


''' <summary>
''' Keyed collection that can also be read by position.
''' </summary>
<System.Runtime.InteropServices.GuidAttribute("7692A6C9-AEC6-47D3-A529-C66D67578DFE")> _
Public Interface INSCollection
    ReadOnly Property Count() As Integer
    Overloads Sub Add(ByVal oKey As Object, ByVal oValue As Object)

    Sub Clear()
    Function Contains(ByVal oValue As Object) As Boolean

    ''' <summary>
    ''' The two Default Item overloads differ only by Integer versus Object. An Integer argument
    ''' picks the index overload because it is the exact match, so coll(5) reads position 5. To look
    ''' up an Integer key, the call has to pass it typed as Object, e.g. coll(CObj(5)).
    ''' </summary>
    Default Property Item(ByVal nIndex As Integer) As Object
    Default Property Item(ByVal oKey As Object) As Object
    ReadOnly Property Key(ByVal nIndex As Integer) As Object

    ''' <summary>
    ''' The same overload rule applies to Remove: an Integer argument removes by position, not by
    ''' key.
    ''' </summary>
    Overloads Sub Remove(ByVal nIndex As Integer)
    Overloads Sub Remove(ByVal oKey As Object)

    ''' <summary>
    ''' Converts a key into the position that the Integer overloads of Item and Remove accept.
    ''' </summary>
    Function IndexOfKey(ByVal oKey As Object) As Integer

    ReadOnly Property Values() As ICollection
    ReadOnly Property Keys() As ICollection
End Interface


''' <summary>
''' Price series exposed two ways: as whole arrays (ArrOpen, ArrClose and the others) and as
''' per-record accessors taking a record index. NumRec gives the record count.
''' </summary>
<System.Runtime.InteropServices.GuidAttribute("3D61C3FC-DE0F-4B89-9056-5A969A628A5F")> _
Public Interface INSDP
    ReadOnly Property Period() As IPeriod
    ReadOnly Property ArrOpen() As Single()
    ReadOnly Property ArrHigh() As Single()
    ReadOnly Property ArrLow() As Single()
    ReadOnly Property ArrClose() As Single()
    ReadOnly Property ArrVolume() As Single()
    ReadOnly Property ArrDate() As Date()
    ReadOnly Property NumRec() As Integer
    ReadOnly Property Symbol() As String
    ReadOnly Property TickSize() As Double
    ReadOnly Property Open(ByVal nRec As Integer) As Single
    ReadOnly Property Country() As String
    ReadOnly Property Exchange() As String
    ReadOnly Property SymbolType() As enuSymbolType
    ReadOnly Property Periodicity() As enuPeriodicity
    ReadOnly Property Compression() As Short

    ReadOnly Property High(ByVal lRec As Integer) As Single
    ReadOnly Property Low(ByVal lRec As Integer) As Single
    ReadOnly Property Close(ByVal lRec As Integer) As Single
    ReadOnly Property Volume(ByVal lRec As Integer) As Single
    ReadOnly Property [Date](ByVal lRec As Integer) As Date
    ReadOnly Property CloseDate(ByVal lRec As Integer) As Date

    ReadOnly Property ATR(ByVal lRec As Integer) As Single
    ReadOnly Property ATREx(ByVal lRec As Integer, ByVal lPeriods As Integer) As Single

    ''' <summary>
    ''' GetDP picks a timeframe for this instrument. GetDPEx adds an explicit instrument, and
    ''' GetDPExEx further adds bKeepReference.
    ''' </summary>
    Function GetDP(ByVal nType As enuDPConfirmation, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As INSDP
    Function GetDPEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As INSDP
    Function GetDPExEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bKeepReference As Boolean) As INSDP

    ''' <summary>
    ''' Two lookups by date: one against the bar's Date and one against its CloseDate, matching the
    ''' two per-record date accessors.
    ''' </summary>
    Function FindRecordByDate(ByVal dDate As Date) As Integer
    Function FindRecordByCloseDate(ByVal dDate As Date) As Integer

    ReadOnly Property ArrOpenInt() As Single()
    ReadOnly Property OpenInt(ByVal lRec As Integer) As Single

    Property OptionData() As IOptionable

    ReadOnly Property SupportsOptions() As Boolean

    ReadOnly Property TradePeriod(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As INSTradePeriodPC
End Interface


''' <summary>
''' Every lookup takes a default value for the section and item, returned in the requested type.
''' </summary>
<System.Runtime.InteropServices.GuidAttribute("848B6B73-4E63-42E0-A721-1CF8FEC3DF48")> _
Public Interface INSDisplaySettings
    Function LineWidth(ByVal sSection As String, ByVal sItem As String, ByVal nDefaultLineWidth As Short) As Short
    Function LineColor(ByVal sSection As String, ByVal sItem As String, ByVal lDefaultColor As Integer) As Integer
    Function LineStyle(ByVal sSection As String, ByVal sItem As String, ByVal nDefaultLineStyle As enuLineStyle) As enuLineStyle

End Interface


''' <summary>
''' A single callback carrying only an Integer ID, so one implementation can serve several callers
''' by switching on that ID.
''' </summary>
<System.Runtime.InteropServices.GuidAttribute("FD187EA1-A4F7-4D10-AF8C-F3D3FB5E96DE")> _
Public Interface INSGenericCallback
    Sub MyCallback(ByVal nID As Integer)
End Interface


''' <summary>
''' The Obsolete attribute makes the compiler warn on each .NET use of this interface, pointing to
''' CINI instead.
''' </summary>
<System.Runtime.InteropServices.GuidAttribute("300BC198-A051-484C-BE9D-DE1EF5D9DE89")> _
<Obsolete("Please use CINI directly. INSINI is only meant to be used in VB60!")> _
Public Interface INSINI
    ''' <summary>
    ''' Initialize takes a DAO Database and a path.
    ''' </summary>
    Sub Initialize(ByVal oDB As Database, ByVal sPath As String)
    Sub DeleteSection(ByVal sSection As String)
    Sub DeleteItem(ByVal sSection As String, ByVal sItem As String)
    Sub Dispose()

    Sub SaveDate(ByVal sSection As String, ByVal sItem As String, ByVal dData As Date)
    Function LoadDate(ByVal sSection As String, ByVal sItem As String, ByVal dDefaultData As Date) As Date
    Sub SaveString(ByVal sSection As String, ByVal sItem As String, ByVal sData As String)
    Function LoadString(ByVal sSection As String, ByVal sItem As String, ByVal sDefaultData As String) As String
    Sub SaveBoolean(ByVal sSection As String, ByVal sItem As String, ByVal bData As Boolean)
    Function LoadBoolean(ByVal sSection As String, ByVal sItem As String, ByVal bDefaultData As Boolean) As Boolean
    Sub SaveLong(ByVal sSection As String, ByVal sItem As String, ByVal nData As Integer)
    Function LoadLong(ByVal sSection As String, ByVal sItem As String, ByVal nDefaultData As Integer) As Integer
    Sub SaveSingle(ByVal sSection As String, ByVal sItem As String, ByVal fData As Single)
    Function LoadSingle(ByVal sSection As String, ByVal sItem As String, ByVal fDefaultData As Single) As Single
    Sub SaveBlob(ByVal sSection As String, ByVal sItem As String, ByVal oBlob As Object)
    Function LoadBlob(ByVal sSection As String, ByVal sItem As String, ByVal oBlob As Object) As Object

    ''' <summary>
    ''' These INI helpers take their own sPath on every call, rather than using the path passed to
    ''' Initialize.
    ''' </summary>
    Sub SaveStringToIniVB6(ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal sValue As String)
    Function LoadStringFromIniVB6(ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal sDefault As String) As String
    Function LoadStringBooleanFromIni(ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal bDefault As Boolean) As Boolean
    Sub SaveStringBooleanToIni(ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal bNewValue As Boolean)

    ''' <summary>
    ''' Copies table data from another source into the DAO database passed as dbDest, reporting
    ''' success as a Boolean.
    ''' </summary>
    Function CopyTableDataFromExternalDB(ByVal dbDest As Database, ByVal sTable As String, ByVal sSourceName As String, ByVal sSection As String) As Boolean
End Interface


''' <summary>
''' Indicator contract: reports its type and draws itself.
''' </summary>
<System.Runtime.InteropServices.GuidAttribute("E5079F76-92B5-4A13-9FD4-1FA8CA095D94")> _
Public Interface INSIndicator

    ReadOnly Property IndicatorType() As enuIndicatorType
    ''' <summary>
    ''' Receives the data, the indicator library, a plot target and the vote line together, so one
    ''' call has everything it needs to draw.
    ''' </summary>
    Sub Plot(ByVal oDP As INSDP, ByVal oIndicators As INSIndicatorLib, ByVal oPlot As IOTSystemPlot, ByVal oSignals As INSVoteLine)

    'EntryFilterData Functions - Used for Flags filter indicators
    'Indicator function to "filter" is passed in as the oSwagger object to the "Plot" function.
    Function GetEntryFilterData(ByVal oDP As INSDP, ByVal oIndicators As INSIndicatorLib, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean

End Interface


#End Region    'Interfaces()
