' Declares the COM-visible contracts for trade plans: conditions with their orders, steps, plan
' state, templates, the plan manager, and two launcher entry points. A template exposes a long and
' a short ITradePlan, a step exposes a list of ITradeCondition, and each condition exposes lists
' of ITradePlanOrder plus lookups by number or token. Conditions, steps and templates share a
' ToBinary/FromBinary and Clone pattern in which loading and cloning both take a SortedList of
' stops and an IOTUtility, so those collaborators must be on hand for either. The manager's
' members address conditions, orders and stops by step number plus an index, and identify a plan
' by account, symbol, country, exchange and symbol type.
Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' The Guid attribute fixes the interface's COM identity; changing it makes already-registered COM
''' clients see a different, unrelated interface.
''' </summary>
<Guid("13777D52-DA29-4D5F-9C53-F57DC154B21D")>
Public Interface ITradeCondition
       ''' <summary>
       ''' ToBinary takes only a writer, while FromBinary below also needs the stop collection and
       ''' utility, so a reader cannot be consumed without those two objects.
       ''' </summary>
       Sub ToBinary(ByVal oWriter As BinaryWriter)
       Sub FromBinary(oReader As BinaryReader, ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility)
       ''' <summary>
       ''' Plot receives both the long and short score arrays, the same pair the TestVBA members
       ''' take, so a caller can pass one set of arrays through both paths.
       ''' </summary>
       Sub Plot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oSystemPlot As CSystemPlotBase, ByVal oDisplaySettings As INSDisplaySettings, ByVal anLongScore() As Short, ByVal anShortScore() As Short)
       ''' <summary>
       ''' Clone takes the same two collaborators as FromBinary, so code that clones a condition
       ''' needs the stop collection and utility just as code that loads one does.
       ''' </summary>
       Function Clone(ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility) As ITradeCondition
       ''' <summary>
       ''' The bInvertVBAFormulae flag has the same shape as the one on ITradeStep.CompareTo,
       ''' letting a step comparison pass its flag straight through to each condition.
       ''' </summary>
       Function CompareTo(ByVal oTradeCondition As ITradeCondition, ByVal bInvertVBAFormulae As Boolean) As Integer
       ''' <summary>
       ''' The Boolean result comes with eight ByRef outputs that the implementation writes back
       ''' into the caller's variables, so callers must pass variables rather than expressions or
       ''' constants to receive them.
       ''' </summary>
       Function TestStop(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal bLong As Boolean, ByVal nEntryRec As Integer, ByVal dRecentOrderLevel As Double, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByVal aoPositions() As CPositionInfo, ByRef nExitRec As Integer, ByRef dCurrrentStopLevel As Double, ByRef dNextStopLevel As Double, ByRef bActive As Boolean, ByRef fThreshold As Single, ByRef nExitCode As Integer, ByRef bDirection As Boolean) As Boolean
       ''' <summary>
       ''' Unlike TestStop, this takes dCurrentClose and reports nActiveBar instead of nExitCode and
       ''' bDirection; fThreshold and bActive also come in the opposite order, so positional calls
       ''' cannot be copied between the two.
       ''' </summary>
       Function TestTickStop(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal bLong As Boolean, ByVal nEntryRec As Integer, ByVal dRecentOrderLevel As Double, ByVal dCurrentClose As Double, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByVal aoPositions() As CPositionInfo, ByRef nExitRec As Integer, ByRef dCurrentStopLevel As Double, ByRef dNextStopLevel As Double, ByRef fThreshold As Single, ByRef bActive As Boolean, ByRef nActiveBar As Integer) As Boolean
       ''' <summary>
       ''' nStep and nCondition locate this condition within its plan; nExitRec is ByRef and is the
       ''' only record-number output.
       ''' </summary>
       Function TestVBA(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal nMode As enuMode, ByVal nStep As Integer, ByVal nCondition As Integer, ByVal nEntryRec As Integer, ByVal anLongScore() As Short, ByVal anShortScore() As Short, ByRef nExitRec As Integer) As Boolean
       ''' <summary>
       ''' This overload takes nEntryRec and a ByRef nExitRec and returns a single Boolean; VB picks
       ''' it over the next one purely by argument list.
       ''' </summary>
       Function TestVBA_Strategy(ByVal sStrategyName As String, ByVal sBlockID As String, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal nStep As Integer, ByVal nCondition As Integer, ByVal nEntryRec As Integer, ByVal anLongScore() As Short, ByVal anShortScore() As Short, ByRef nExitRec As Integer) As Boolean
       ''' <summary>
       ''' This overload has no entry or exit record and returns a Boolean array instead of one
       ''' Boolean.
       ''' </summary>
       Function TestVBA_Strategy(ByVal sStrategyName As String, ByVal sBlockID As String, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal nStep As Integer, ByVal nCondition As Integer, ByVal anLongScore() As Short, ByVal anShortScore() As Short) As Boolean()
       Function ConditionSummary() As String
       Function OrdersSummary(ByVal bInTrade As Boolean, ByVal fInitialQuantity As Single, ByVal oDP As CNSDPBase, ByVal nRec As Integer, ByVal bShortHand As Boolean) As String
       ''' <summary>
       ''' Validation reports through the Boolean result plus the ByRef sError text, the same shape
       ''' ITradePlanOrder.ValidateOrder uses with an added bCustom flag.
       ''' </summary>
       Function ValidateCondition(ByVal nCurrentStep As Integer, ByVal nCurrentCondition As Integer, ByVal nTotalSteps As Integer, ByVal bCustom As Boolean, ByRef sError As String) As Boolean
       Sub RefreshStopInfo()
       Function NeedsCurrentData() As Boolean
	Function HasAdjustableOrders() As Boolean
       ''' <summary>
       ''' OrderByNumber and OrderByToken share the parameter name sOrderNumber, while
       ''' RemoveOrderByToken names its parameter sOrderToken.
       ''' </summary>
       Function OrderByNumber(ByVal sOrderNumber As String) As ITradePlanOrder
       Function OrderByToken(ByVal sOrderNumber As String) As ITradePlanOrder
       Sub RemoveOrderByNumber(ByVal sOrderNumber As String)
       Sub RemoveOrderByToken(ByVal sOrderToken As String)
       Function SubmittedOrders() As List(Of ITradePlanOrder)
       Function ExecutedOrders() As List(Of ITradePlanOrder)
       ''' <summary>
       ''' nLegID has the same Integer type as ITradePlanOrder.LegID.
       ''' </summary>
       Function LegOrders(ByVal nLegID As Integer) As List(Of ITradePlanOrder)
       Function Orders() As List(Of ITradePlanOrder)
       Function OrdersCopy() As List(Of ITradePlanOrder)
       Function OrdersCopyOpeningFirst() As List(Of ITradePlanOrder)
       Function OrdersCopyClosingFirst() As List(Of ITradePlanOrder)
       Function OrdersCopyLongFirst() As List(Of ITradePlanOrder)
       ''' <summary>
       ''' Clean has the same name and signature as ITradeStep.Clean.
       ''' </summary>
       Sub Clean()

       Property ConditionType() As enuConditionType
       Property VirtualType() As enuVirtualType
       Property ConditionMet() As Boolean
       Property Satisfied() As Boolean
       Property DateSatisfied() As Date
       Property DateModified() As Date
       Property PriorDateModified() As Date        ' added to support vba strategy blocks
       Property Adjusting() As Boolean
       Property AdjustedOffset() As Double
       Property ModifiedEntry() As Double
       Property PriorModifiedEntry() As Double     ' added to support vba strategy blocks
       ''' <summary>
       ''' Square brackets are needed because Stop is a VB keyword; callers write .[Stop] or .Stop
       ''' after a member-access dot.
       ''' </summary>
       Property [Stop]() As CStopBase     ' stop definition
       Property StopInfo() As TypeStopInfo  ' stop info from xref file
       Property NextStep() As Integer

       ' used for unlinked signals and patterns
       Property VBARule() As String
       Property StopAlwaysActive() As Boolean
       Property SimBasedTesting() As Boolean

       Property TestStopDuringTradingSession() As Boolean

       Property Saved() As Boolean

       ''' <summary>
       ''' The multi-leg settings use the same IOrder enum types for time in force, offset unit and
       ''' offset direction as the per-order fields on ITradePlanOrder.
       ''' </summary>
       Property MultiLegOrder() As Boolean
       Property MultiLegOrderType() As IOrder.enuOrderType
       Property MultiLegOrderTIF() As IOrder.enuTimeInForce
       Property MultiLegOrderLevel() As Double
       Property MultiLegOrderLevelUnit() As IOrder.enuOffsetUnit
       Property MultiLegOffsetDirection() As IOrder.enuOffsetDirection
       Property MultiLegTimeLimit() As Integer

       ''' <summary>
       ''' The structure holds array fields, which are references, so assigning a TypeStopInfo
       ''' copies the array references and both copies then share the same name and value arrays.
       ''' </summary>
       <Guid("83FBB280-FB75-41AA-87DE-E1008949FF96")>
       Structure TypeStopInfo
           Public sName As String
           Public nNumParams As Integer
           Public asParamNames() As String
           Public afParamValues() As Single
           ''' <summary>
           ''' Typed with the nested enum of INSStops, so a TypeStopInfo value cannot be compiled
           ''' without that type.
           ''' </summary>
           Public nEntryCalcOption As INSStops.enuEntryCalcOptions
           Public bUseClosePrice As Boolean
           Public nUnit As enuPriceUnit
       End Structure

       ''' <summary>
       ''' Members take implicit values 0 through 3, so an uninitialized enuConditionType reads as
       ''' enuUndefined, and inserting a member shifts every value after it.
       ''' </summary>
       <Guid("D429CCC7-8D9E-4262-92C4-468AAD515A81")>
       Enum enuConditionType
           enuUndefined
           enuVirtual
           enuOrder
           enuBoth
       End Enum

       ''' <summary>
       ''' Values are explicit, so the default 0 of a new variable is enuStop, not enuNone; code
       ''' needing "no virtual type" must assign enuNone (-1) explicitly.
       ''' </summary>
       <Guid("532546B9-E544-41E4-B78D-190B6BA03A17")>
       Enum enuVirtualType
           enuNone = -1
           enuStop = 0
           enuIndicator = 1
           enuSystem = 2
           enuVBA = 3
       End Enum

   End Interface

''' <summary>
''' Inheriting IDisposable obliges every implementer to provide Dispose and lets callers wrap the
''' manager in a Using block.
''' </summary>
<Guid("7A133057-3BF2-4907-A3E6-94F5BCAEDD74")>
Public Interface ITradePlanManager
	Inherits IDisposable     ' for destroying unmanaged resources
       ReadOnly Property FulcrumManager() As IFulcrumManager
       ''' <summary>
       ''' ReadOnly stops callers from replacing the collection, not from adding or removing
       ''' entries; SortedList keys are unique, so adding a duplicate ID throws.
       ''' </summary>
       ReadOnly Property ThrottleTrades() As SortedList(Of String, TypeThrottleTrade)

       ''' <summary>
       ''' Account, symbol, country, exchange and symbol type together identify a plan, the same
       ''' five-part key used by ActiveTradePlan, TradePlan, ClearCompletedPlan, UnapplyTradePlan
       ''' and CloseTradePlan.
       ''' </summary>
       Function HasActiveTradePlan(ByVal sAccount As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As Boolean
       Function NumActiveTradeplans(ByVal sAccountName As String) As Integer
       ''' <summary>
       ''' The Integer result comes with four ByRef arrays that the implementation may replace, so
       ''' arrays passed in can come back as different instances.
       ''' </summary>
       Function ActiveTradeplanSymbols(ByVal sAccountName As String, ByRef asSymbols() As String, ByRef asCountries() As String, ByRef asExchanges() As String, ByRef anSymbolTypes() As enuSymbolType) As Integer

	Function ActiveTradePlan(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As ITradePlan
       Function ActiveTradePlanClone(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As ITradePlan
       Function TradePlan(ByVal sAccount As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As ITradePlan

	''' <summary>
	''' Returns ITradePlan's nested TypeTradePlanState, which is a different type from the
	''' ITradePlanState interface declared below.
	''' </summary>
	Function TradePlanState(ByVal oDP As CNSDPBase, ByVal fAdjuster As Single) As ITradePlan.TypeTradePlanState
	''' <summary>
	''' Creation members report failure through a Boolean result and a ByRef sError string rather
	''' than by returning the plan.
	''' </summary>
	Function CreateTradePlan(ByVal oDP As CNSDPBase, ByVal nEntryRec As Integer, ByVal dEntryPrice As Double, ByVal nOrderAction As IOrder.enuOrderAction, ByVal sProfile As String, ByVal bDragging As Boolean, ByVal bAllowAutoTrade As Boolean, ByRef sError As String) As Boolean
       Function CreateTradePlanAuto(ByVal oDP As CNSDPBase, ByVal nEntryRec As Integer, ByVal dEntryPrice As Double, ByVal sProfile As String, ByVal sTemplate As String, ByVal sAccountName As String, ByVal nOrderAction As IOrder.enuOrderAction, ByVal fQuantity As Single, ByVal bApplyToPosition As Boolean, ByRef sError As String) As Boolean
       Function CreateTradePlanFromChart(ByVal oDP As CNSDPBase, ByVal nEntryRec As Integer, ByVal dEntryPrice As Double, ByVal sProfile As String, ByVal oOrder As CTypePlaceOrderDetails, ByRef sError As String) As Boolean
       Function AddOrderToTradePlan(ByVal oDP As CNSDPBase, ByVal oOrder As CTypePlaceOrderDetails) As Boolean
	''' <summary>
	''' Same parameters as CreateTradePlanAuto except that bEdit replaces bApplyToPosition.
	''' </summary>
	Function CreateTradePlanFromFulcrum(ByVal oDP As CNSDPBase, ByVal nEntryRec As Integer, ByVal dEntryPrice As Double, ByVal sProfile As String, ByVal sTemplate As String, ByVal sAccountName As String, ByVal nOrderAction As IOrder.enuOrderAction, ByVal fQuantity As Single, ByVal bEdit As Boolean, ByRef sError As String) As Boolean
       Function CreateTradePlanAutoEx(ByVal sProfile As String, ByVal sTemplate As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sAccountName As String, ByVal nOrderAction As IOrder.enuOrderAction, ByVal fQuantity As Single, ByRef sError As String) As Boolean
	Function EditTradePlan(ByVal sAccount As String, ByVal oDP As CNSDPBase, ByVal dCurrentPrice As Double, ByVal bAddStop As Boolean, ByRef sError As String) As Boolean
	Sub ClearCompletedPlan(ByVal sAccount As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
	Sub CloseEditSession(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
	Sub CloseAnyEditSession()
	''' <summary>
	''' Like ActiveTradeplanSymbols, the count is the result and the ByRef array may be replaced by
	''' the implementation.
	''' </summary>
	Function CompletedPlans(ByVal sAccountName As String, ByRef aoTradePlans() As ITradePlan) As Integer

	Function UnapplyTradePlan(ByVal sAccount As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef sError As String) As Boolean
	Function CloseAllTradePlans(ByRef sError As String) As Boolean
	Function CloseAllTradePlansInAccount(ByVal sAccount As String, ByRef sError As String) As Boolean
       Function CloseTradePlan(ByVal sAccount As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal bUI As Boolean, ByRef sError As String) As Boolean

       Function EmptyTemplate() As ITradePlanTemplate
	Function CreateTemplate(ByVal nTarget As ITradePlanTemplate.enuTemplateTarget, ByRef sError As String) As Boolean
       Function EditTemplate(ByVal sTemplate As String, ByVal bFulcrum As Boolean, ByRef sError As String) As Boolean
       ''' <summary>
       ''' oTemplate is ByRef, so the implementation may hand back a different template object in
       ''' the caller's variable.
       ''' </summary>
       Function EditTemplate(ByRef oTemplate As ITradePlanTemplate, ByVal bFulcrum As Boolean) As Boolean
       ''' <summary>
       ''' Besides a replaceable template, this overload writes back nEntryType and takes a
       ''' CStrategyBlockBase delegate for adding strategy-finder parameters.
       ''' </summary>
       Function EditTemplate(ByRef oTemplate As ITradePlanTemplate, ByRef nEntryType As ITradePlan.enuEntryType, ByVal sStrategyName As String, ByVal bFulcrum As Boolean, ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter, ByVal bBlockReadOnly As Boolean) As Boolean
	Function SaveTemplate(ByVal oTemplate As ITradePlanTemplate, ByRef sError As String) As Boolean
       Sub CacheTemplates()
       Sub UpdateTemplateInCache(ByVal sTemplateName As String, ByVal oTemplate As ITradePlanTemplate)

       Function TemplateNames() As List(Of String)
       Function TemplateNames(ByVal nTarget As ITradePlanTemplate.enuTemplateTarget) As List(Of String)
       Function Templates() As List(Of ITradePlanTemplate)
       Function Templates(ByVal nTarget As ITradePlanTemplate.enuTemplateTarget) As List(Of ITradePlanTemplate)

       ''' <summary>
       ''' Orders are located by step, condition and order index, the same triple CancelOrder takes;
       ''' AdjustOrder returns nothing, while ReplaceOrder adds a Boolean and sError.
       ''' </summary>
       Sub AdjustOrder(ByVal oDP As CNSDPBase, ByVal nStep As Integer, ByVal nCondition As Integer, ByVal nOrder As Integer, ByVal dLevel As Double, ByVal bStopPrice As Boolean)
       Function ReplaceOrder(ByVal oDP As CNSDPBase, ByVal nStep As Integer, ByVal nCondition As Integer, ByVal nOrder As Integer, ByVal dLevel As Double, ByVal bStopPrice As Boolean, ByRef sError As String) As Boolean
       Sub CancelOrder(ByVal oDP As CNSDPBase, ByVal nStep As Integer, ByVal nConditionIndex As Integer, ByVal nOrderIndex As Integer)

	''' <summary>
	''' AdjustStop is a Sub, so its results come back only through the ByRef fThreshold and
	''' fStopLevel; levels here are Single, unlike the Double levels on the order members.
	''' </summary>
	Sub AdjustStop(ByVal oDP As CNSDPBase, ByVal nStep As Integer, ByVal nCondition As Integer, ByVal bThreshold As Boolean, ByVal fEntryLevel As Single, ByRef fThreshold As Single, ByRef fStopLevel As Single)
	Function ReplaceStop(ByVal oDP As CNSDPBase, ByVal nStep As Integer, ByVal nCondition As Integer, ByVal bThreshold As Boolean, ByVal fEntryLevel As Single, ByRef fThreshold As Single, ByRef fStopLevel As Single, ByRef sError As String) As Boolean
	''' <summary>
	''' RemoveStop and ShowStopDetails take a stop index under the step, whereas AdjustStop and
	''' ReplaceStop take a condition index.
	''' </summary>
	Sub RemoveStop(ByVal oDP As CNSDPBase, ByVal nStep As Integer, ByVal nStopIndex As Integer)
	Sub ShowStopDetails(ByVal oDP As CNSDPBase, ByVal nStep As Integer, ByVal nStopIndex As Integer)

	Function TradePlanTemplate(ByVal sTemplateName As String) As ITradePlanTemplate
	Function LoadSignalTemplate(ByVal sProfile As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As ITradePlanTemplate
       Function LoadSignalTemplate(ByVal sSymbol As String) As ITradePlanTemplate

	''' <summary>
	''' Deserialization members take a BinaryReader the caller owns and positions; each returns the
	''' rebuilt object instead of filling an existing one.
	''' </summary>
	Function TemplateFromBinary(ByVal oBin As BinaryReader) As ITradePlanTemplate
	Function TradePlanFromBinary(ByVal oBin As BinaryReader) As ITradePlan
	''' <summary>
	''' Takes an extra version string naming the format the bytes were written in, alongside the
	''' plain TradePlanFromBinary.
	''' </summary>
	Function TradePlanFromPriorBinary(ByVal oBin As BinaryReader, ByVal sVersionFrom As String) As ITradePlan
	Function CloneTradePlan(ByVal oTradePlan As ITradePlan) As ITradePlan
	Function CloneTemplate(ByVal oTemplate As ITradePlanTemplate) As ITradePlanTemplate
	Sub RemovePlansByAccount(ByVal sAccountName As String)
       Function ManageTemplates(ByVal bModal As Boolean, ByRef sError As String) As Boolean
       Sub UpdateSDKCollections()

	''' <summary>
	''' DrawIntoBuffers, DrawBuffers, DestroyPlot, ChevronAreaWidth and the default GraphObject
	''' property all take a chart ID string as their key.
	''' </summary>
	Sub DrawIntoBuffers(ByVal oDP As CNSDPBase, ByVal oPlot As CSystemPlotBase, ByVal sChartID As String)
	Sub DrawBuffers(ByVal sChartID As String)
	Sub DestroyPlot(ByVal sChartID As String)
	''' <summary>
	''' Takes a periodicity and compression, the same pair stored on ITradePlanState and passed to
	''' LoadSignalTemplate.
	''' </summary>
	Sub ProcessTradePlans(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
       Sub SynchTradePlans()
       Sub ClearVBAFolder()
       Sub InitTradeplans()

       ''' <summary>
       ''' Outcome comes back three ways: the Boolean, a ByRef ITradePlan.enuValidationError code
       ''' and a ByRef message.
       ''' </summary>
       Function ValidateTradePlan(ByVal oTradePlan As ITradePlan, ByVal oOrderSupport As IOrderSupport, ByVal bValidateQuantity As Boolean, ByRef nError As ITradePlan.enuValidationError, ByRef sError As String) As Boolean
       ''' <summary>
       ''' oTradePlan is ByRef, so the caller's variable may point to a different plan object after
       ''' the call.
       ''' </summary>
       Sub TranslatePlan(ByRef oTradePlan As ITradePlan)

       ''' <summary>
       ''' The plan is passed ByRef here as well, so the caller's reference may be replaced.
       ''' </summary>
       Function ApplyTradePlanToPosition(ByVal oPositionMgr As IPositionManager, ByVal oDP As CNSDPBase, ByRef oTradePlan As ITradePlan) As Boolean

       Function ChevronAreaWidth(ByVal sChartID As String, ByVal oPicture As IOTPicture, ByVal oDP As CNSDPBase) As Integer
       Function GetPositionInfo(ByVal oTradePlan As ITradePlan, ByVal oDP As CNSDPBase) As List(Of CPositionInfo)

       Sub DumpOptionChain(ByVal oDP As COTDPBase, ByVal sPath As String, ByVal dDate As Date)
       Sub ShowOptionChain(ByVal oDP As COTDPBase, ByVal bAddOptionToSelectedGroup As Boolean, ByVal sGroup As String, ByVal sName As String, ByRef oWindowinfo As IWindowInfo)
       Function ShowOptionFinder(ByVal oDP As CNSDPBase, ByVal oGraph As IOTGraph) As Boolean
       Sub ShowTradeThrottle(ByVal dStartDate As Date, ByVal bBaseThrottle As Boolean, ByVal bReopen As Boolean)
       Sub StartLabSession()
       Sub ShowQuickTrade(ByVal oDP As CNSDPBase)
       Sub UpdateQuickTrade(ByVal oDP As CNSDPBase)
       Sub CloseTradeThrottle(ByVal bWarn As Boolean)
       Sub RefreshTradeThrottle(ByVal bUpdateMarketState As Boolean)
       Sub CloseThrottleTrades(ByVal bAllThrottleTrades As Boolean, ByVal sThrottleID As String, ByVal sAccount As String)
       Sub DisplayBasketUI(ByVal sGroup As String, ByRef asSymbol() As String, ByRef asCountry() As String, ByRef asExchange() As String, ByRef anSymbolType() As enuSymbolType, ByRef asName() As String)
       Sub CloseBasket(ByVal bAllBaskets As Boolean, ByVal sBasket As String, ByVal sAccount As String)
       Function IsBasketTrade(ByVal sBroker As String, ByVal oPosition As IPosition) As Boolean
       Function IsThrottleTrade(ByVal sBroker As String, ByVal oPosition As IPosition) As Boolean
       Function GetBasketID(ByVal sBroker As String, ByVal oPosition As IPosition) As String
       Function GetThrottleID(ByVal sBroker As String, ByVal oPosition As IPosition) As String
       Sub SetGroupings(ByVal sBroker As String, ByVal colPositions As IPositionCollection)
       Function UpdateOptionFinder(ByVal oDP As CNSDPBase, ByVal oGraph As IOTGraph) As Boolean
       Function TradeIDs() As List(Of Long)

       Sub CreateSpreadPlan(ByVal oTradePlan As ITradePlan, ByVal bTemplateStyle As Boolean)
       Function FindOptionPlan(ByVal oTemplate As ITradePlanTemplate, ByVal oDP As COTDPBase, ByVal nRec As Integer, ByVal bLong As Boolean, ByVal fInitialQuantity As Single, ByVal bAutoTrade As Boolean, ByVal bUpdateOptionsData As Boolean) As ITradePlan
       Sub SubmitPrivoTraTrades(ByVal colTrades As SortedList(Of String, TypeThrottleTrade), ByVal bCloseTrades As Boolean, ByVal sTradePlan As String, ByVal bUseCustomThrottleID As Boolean)
       Sub SetChokeToPrivoTraTrades()

       ''' <summary>
       ''' WriteOnly means callers can assign the value but never read it back; being typed Object,
       ''' anything assigned is accepted at compile time.
       ''' </summary>
       WriteOnly Property BrokerageDB() As Object
	''' <summary>
	''' As the Default property, it can be reached as manager(sChartID) without naming GraphObject.
	''' </summary>
	Default ReadOnly Property GraphObject(ByVal sChartID As String) As CGraphBase
       ReadOnly Property DefaultTemplate() As String
       Property PrivoTraAborted() As Boolean
       ReadOnly Property PrivoTraUsesSignalsOrPatterns() As Boolean

#Region "Enums & UDT's"
       ''' <summary>
       ''' Implicit values 0 through 3 make enuBasketPercOfBP the default of an uninitialized
       ''' variable.
       ''' </summary>
       <Guid("B44D889C-BE87-422A-A4C6-CE59B24A9680")>
       Enum enuInvestmentMethod
           enuBasketPercOfBP
           enuBasketDollar
           enuSymbolDollar
           enuSymbolPercOfBP
       End Enum
#End Region

   End Interface

   <Guid("5155E4A9-1710-4F2A-A12F-53817A67A641")>
   Public Interface ITradePlanOrder

       Sub ToBinary(ByVal oWriter As BinaryWriter)
       Sub FromBinary(ByVal oReader As BinaryReader)
       ''' <summary>
       ''' Same parameter list as ITradeCondition.OrdersSummary.
       ''' </summary>
       Function OrderSummary(ByVal bInTrade As Boolean, ByVal fInitialQuantity As Single, ByVal oDP As CNSDPBase, ByVal nRec As Integer, ByVal bShortHand As Boolean) As String
       Function OrderSymbol(ByVal nRec As Integer, ByVal oDP As CNSDPBase) As String
       ''' <summary>
       ''' Unlike the condition, step and template Clone members, this one needs no stop collection
       ''' or utility.
       ''' </summary>
       Function Clone() As ITradePlanOrder
       Function CompareTo(ByVal oTPOrder As ITradePlanOrder) As Integer
       Sub CopyOrderDetails(ByVal oTradePlanOrder As ITradePlanOrder)
       ''' <summary>
       ''' Same shape as ITradeCondition.ValidateCondition minus the bCustom flag.
       ''' </summary>
       Function ValidateOrder(ByVal nCurrentStep As Integer, ByVal nCurrentCondition As Integer, ByVal nTotalSteps As Integer, ByRef sError As String) As Boolean

	' avoid default Option logic
	Function GetOptionContract(ByVal oDP As CNSDPBase, ByVal nRec As Integer) As IOption

       ''' <summary>
       ''' Matches the nLegID parameter of ITradeCondition.LegOrders.
       ''' </summary>
       Property LegID() As Integer
	Property OrderClass() As IOrder.enuOrderClass

	Property OrderSubmitted() As Boolean
	Property OrderFilled() As Boolean
	Property OrderError() As Boolean
	Property OrderNumber() As String
	Property OrderToken() As String
	Property OrderEvent() As IOrder.enuOrderEvent
	Property OrderAction() As IOrder.enuOrderAction
       Property OrderType() As IOrder.enuOrderType
       Property OrderRoute() As String
       Property OrderTIF() As IOrder.enuTimeInForce

	''' <summary>
	''' Quantities are Single, which holds whole numbers exactly only up to 16777216; assigning
	''' 16777217 stores 16777216.
	''' </summary>
	Property Quantity() As Single
	Property QuantityPercent() As Single

       Property OptionRoll() As Integer
       Property OptionExpiration() As Integer
	Property OptionITM() As Boolean
	Property OptionOffset() As IOptionable.enuMoneyOffset
	Property OptionOffsetAmount() As Single
	Property UseWeeklyOptions() As Boolean

	' avoid default Option logic
	Property OptionContract() As IOption

	''' <summary>
	''' Stop and limit offsets each have their own direction and unit, so the two sides can use
	''' different units.
	''' </summary>
	Property StopOffsetDirection() As IOrder.enuOffsetDirection
	Property StopOffsetUnit() As IOrder.enuOffsetUnit
	Property LimitOffsetDirection() As IOrder.enuOffsetDirection
	Property LimitOffsetUnit() As IOrder.enuOffsetUnit

       ''' <summary>
       ''' Offsets are Double while quantities are Single, so arithmetic mixing them widens the
       ''' Single to Double.
       ''' </summary>
       Property StopOffset() As Double
	Property LimitOffset() As Double

	Property ATRPeriods() As Integer

	Property DateSubmitted() As Date
	Property DateExecuted() As Date
       ''' <summary>
       ''' Submitted, stop and executed prices are separate Double fields, so a filled order can
       ''' keep both what was asked and what was received.
       ''' </summary>
       Property SubmittedPrice() As Double
       Property SubmittedStopPrice() As Double
       Property ExecutedPrice() As Double

	Property TimeLimit() As Integer

	Property Adjusting() As Boolean
	Property AdjustedOffset() As Double

	Property TriggerAtTime() As Boolean
	Property AllorNone() As Boolean
	Property TriggerTime() As Date
	Property StopTriggered() As Boolean
	Property ContractKey() As String
	Property PositionKey() As String

End Interface

''' <summary>
''' Through this interface, per-index values can be supplied only by the three Add methods, while
''' the Num counts are read-write, so setting a count and reading indexes are separate operations.
''' </summary>
<Guid("10D6F6C5-F369-4F9A-AC1F-4AF87EB6249C")>
Public Interface ITradePlanState

	Sub AddStepRecord(ByVal nRec As Integer)
       ''' <summary>
       ''' fStopLevel arrives as Single but StopLevel returns Double; widening is exact yet shows
       ''' binary error, so a level of 1.1 reads back as about 1.10000002384186.
       ''' </summary>
       Sub AddStop(ByVal nStopIndex As Integer, ByVal nStopStep As Integer, ByVal sStopAbbrev As String, ByVal fStopLevel As Single, ByVal bPriceBased As Boolean, ByVal bStopLossType As Boolean)
       ''' <summary>
       ''' Order levels stay Double end to end, unlike stop levels.
       ''' </summary>
       Sub AddOrder(ByVal nOrderIndex As Integer, ByVal nOrderStep As Integer, ByVal sOrderAbbrev As String, ByVal dOrderLevel As Double, ByVal bOrderError As Boolean, ByVal bOrderLossType As Boolean)

       Sub Terminate()

       ''' <summary>
       ''' Each indexed getter takes a position in the state's own lists, not a step or condition
       ''' number.
       ''' </summary>
       ReadOnly Property OrderIndexes(ByVal nIndex As Integer) As Integer
       ReadOnly Property OrderLevel(ByVal nIndex As Integer) As Double
       ReadOnly Property OrderLossType(ByVal nIndex As Integer) As Boolean
       ReadOnly Property OrderError(ByVal nIndex As Integer) As Boolean
       ''' <summary>
       ''' As the Default property, state(n) returns the order abbreviation at position n.
       ''' </summary>
       Default ReadOnly Property OrderAbbrev(ByVal nIndex As Integer) As String
       Property NumOrders() As Integer

       ReadOnly Property StopIndexes(ByVal nIndex As Integer) As Integer
       ReadOnly Property StopLevel(ByVal nIndex As Integer) As Double
       ReadOnly Property StopLossType(ByVal nIndex As Integer) As Boolean
       ReadOnly Property PriceBased(ByVal nIndex As Integer) As Boolean
       ReadOnly Property StopAbbrev(ByVal nIndex As Integer) As String
       Property NumStops() As Integer

       ''' <summary>
       ''' StepRecs holds the record numbers added by AddStepRecord; OrderSteps and StopSteps take
       ''' the step numbers given to AddOrder and AddStop.
       ''' </summary>
       ReadOnly Property StepRecs(ByVal nIndex As Integer) As Integer
       ReadOnly Property OrderSteps(ByVal nIndex As Integer) As Integer
       ReadOnly Property StopSteps(ByVal nIndex As Integer) As Integer
       Property NumSteps() As Integer

       Property LastEntryPrice() As Double

	Property LastOrderAbbrev() As String

	Property Periodicity() As enuPeriodicity
	Property Compression() As Short

	Property InitialError() As Boolean

	Property IsLong() As Boolean

	Property Active() As Boolean
	Property Exists() As Boolean
	Property EditMode() As Boolean

	Property CurrentStep() As Integer
	Property CurrentCondition() As Integer

End Interface

''' <summary>
''' A template carries one plan for each side, LongPlan and ShortPlan, alongside a CopyLong flag.
''' </summary>
<Guid("FA4A21A0-3FEF-4773-8B25-FBBF8AA1EA83")>
Public Interface ITradePlanTemplate
	Sub ToBinary(ByVal oWriter As BinaryWriter)
	''' <summary>
	''' Unlike ITradeCondition.FromBinary, the reader comes last here, after the same trade fields
	''' SetTradeInfo takes plus the stop collection and utility.
	''' </summary>
	Sub FromBinary(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sTPExchange As String, ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility, ByVal oReader As BinaryReader)
	Function Clone(ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility) As ITradePlanTemplate
	Function CompareTo(ByVal oTemplate As ITradePlanTemplate) As Integer

       Sub SetTradeInfo(ByVal sAccountName As String, ByVal fInitialQuantity As Single, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sTPExchange As String)

       ''' <summary>
       ''' Besides the Boolean and error outputs, this writes back whether the template is an
       ''' option-order template.
       ''' </summary>
       Function Validate(ByVal oOrderSupport As IOrderSupport, ByRef bOptionOrderTemplate As Boolean, ByRef nError As ITradePlan.enuValidationError, ByRef sError As String) As Boolean
       Function ValidateForStrategies(ByRef nError As ITradePlan.enuValidationError, ByRef sError As String) As Boolean

	Property TemplateName() As String
	Property Target() As enuTemplateTarget
	Property OptionsClass() As enuOptionsClass

	Property CopyLong() As Boolean
       ''' <summary>
       ''' StrategyBased sits beside ValidateForStrategies, which returns the same error code and
       ''' message pair but takes no IOrderSupport.
       ''' </summary>
       Property StrategyBased() As Boolean

       Property LongPlan() As ITradePlan
	Property ShortPlan() As ITradePlan

	<Guid("C0D2CEC0-2AC7-48AB-80C6-CF177B3B8149")>
	Enum enuTemplateTarget
		''' <summary>
		''' enuStocksFutures is value 0 and so the default target of an uninitialized variable.
		''' </summary>
		enuStocksFutures
		enuOptions
		enuSpreads
	End Enum

	<Guid("3254535E-D4DB-41E2-8D45-6288E97E0EC9")>
	Enum enuOptionsClass
		''' <summary>
		''' enuBullishBearish is value 0 and so the default options class.
		''' </summary>
		enuBullishBearish
		enuNeutral
	End Enum

End Interface

''' <summary>
''' A step is serialized and cloned with the same stop collection and utility as the conditions it
''' lists.
''' </summary>
<Guid("9AEF96E2-72EB-4714-BE88-8A98322F4B8D")>
Public Interface ITradeStep
	Sub ToBinary(ByVal oWriter As BinaryWriter)
	Sub FromBinary(ByVal oReader As BinaryReader, ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility)
	Function Clone(ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility) As ITradeStep
	''' <summary>
	''' Carries the same bInvertVBAFormulae flag as ITradeCondition.CompareTo.
	''' </summary>
	Function CompareTo(ByVal oTradeStep As ITradeStep, ByVal bInvertVBAFormulae As Boolean) As Integer
       Sub Clean()
	Function HasFilledOrder() As Boolean
	Function HasSubmittedOrder() As Boolean
	''' <summary>
	''' The Boolean result comes with two ByRef indexes written back to the caller, which match the
	''' condition and order index parameters of the manager's order members.
	''' </summary>
	Function HasOneOrderCondition(ByRef nConditionIndex As Integer, ByRef nOrderIndex As Integer) As Boolean
	''' <summary>
	''' Takes symbol and exchange plus started, custom and paper-based flags, and reports its
	''' message through ByRef sError.
	''' </summary>
	Function Validate(ByVal nCurrentStep As Integer, ByVal nTotalSteps As Integer, ByVal bStarted As Boolean, ByVal bCustom As Boolean, ByVal bPaperBased As Boolean, ByVal sSymbol As String, ByVal sExchange As String, ByRef sError As String) As Boolean
	Property Completed() As Boolean
	Property CompletedDate() As Date
	Property Started() As Boolean
       Property StartDate() As Date
       ''' <summary>
       ''' ReadOnly blocks replacing the list, not adding or removing conditions in it.
       ''' </summary>
       ReadOnly Property Conditions() As List(Of ITradeCondition)
       Property UnderlyerClose() As Single

   End Interface

   <Guid("B5D06602-DFBD-4584-91D9-20B22F362872")>
   Public Interface IVTEXE
       ''' <summary>
       ''' The parameter named oConverted is typed IVTMDIMain, while CreateMainForm returns the
       ''' separate IVTMDIMainUI type.
       ''' </summary>
       Sub Init(oConverted As IVTMDIMain)
       Function CreateMainForm() As IVTMDIMainUI
   End Interface

   <Guid("749FF080-BC66-4683-A2BE-5289A6AC5218")>
   Public Interface IVTLaunch
       ''' <summary>
       ''' Takes the application path and command arguments as plain strings.
       ''' </summary>
       Sub PreInit(sAppPath As String, sCommandArgs As String)
       ''' <summary>
       ''' Receives an IVTEXE and reports the outcome only as a Boolean.
       ''' </summary>
       Function LaunchVT(oLib As IVTEXE) As Boolean
   End Interface
