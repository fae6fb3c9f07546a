' Runs one broker client's trade plans and keeps each plan as a binary row in the brokerage
' database. Ticks, closed bars, order events and ProcessTradePlans all lead into ProcessPlan.
' ProcessPlan tests the current step's conditions, sends a met condition's orders through the
' broker, reads their state back from the broker's order collections, and moves the plan on once
' they are all filled. Every path shares mcolPlans and the mbProcessing/mcolPending pair, which
' defers a nested call instead of running it. Plans are loaded before order events are advised,
' and Dispose undoes both.
Imports System.IO
Imports System.Collections.Generic
Imports System.Runtime.InteropServices

''' <summary>
''' The trade plans of one broker client: they are kept in the brokerage database's TradePlans
''' table, follow the ticks of their symbols, and send the orders of each step's conditions
''' through the broker client once a condition is met; a condition whose orders are filled moves
''' its plan on to the condition's next step.
''' </summary>
Partial Public Class CTradePlanManager
    Implements ITradePlanManager
    Implements IOTDataNotifyTicks
    Implements IOrderEventsNotify
    Implements INSAnalyzeNotify

    ''' <summary>
    ''' Every query below uses this table. Rows are filtered by Brokerage and keyed by account,
    ''' symbol, country, exchange and symbol type; the plan itself is in the TradePlanData blob.
    ''' </summary>
    Private Const TRADE_PLANS_TABLE As String = "TradePlans"

    ''' <summary>
    ''' Nothing makes a templates-only manager: StartPlan refuses plans, SavePlan writes nothing,
    ''' and CancelPlanOrders succeeds without acting.
    ''' </summary>
    Private moBroker As IBrokerClient
    Private moDataManager As IDataManager
    Private moAnalyzeManager As IAnalyzeManager
    Private moOTUtility As IOTUtility
    Private moSWLiveTradeServer As Object
    Private moThreadSynch As Object
    Private moBrokerageDB As DAO.Database
    Private mbPaperBased As Boolean
    ''' <summary>
    ''' Stays empty without a broker. It is part of every plan key, every Brokerage filter and the
    ''' listener Name.
    ''' </summary>
    Private msBroker As String = ""
    ''' <summary>
    ''' The same variable goes to AdviseOrderEvents here and to UnadviseOrderEvents in Dispose, so
    ''' the subscription is ended with whatever handle it then holds.
    ''' </summary>
    Private msOrderHandle As String = ""

    ''' <summary>The active and the completed plans, by CTradePlanUtils.CreateKey.</summary>
    Private ReadOnly mcolPlans As New SortedList(Of String, ITradePlan)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Built with this manager in the constructor and disposed with it.
    ''' </summary>
    Private moFulcrumManager As CFulcrumManager
    ''' <summary>
    ''' The stop collection from the utility object; it stays Nothing when there is none.
    ''' InitTradeplans passes it to every plan it reads, so it must be filled before plans are
    ''' loaded.
    ''' </summary>
    Private mcolStops As SortedList

    ''' <summary>
    ''' True while ProcessPlan runs for any plan. A call arriving meanwhile (for example from an
    ''' order event raised inside PlaceOrder) only queues its plan's key.
    ''' </summary>
    Private mbProcessing As Boolean
    ''' <summary>
    ''' Keys of plans whose work was deferred, each listed at most once. ProcessPlan only takes out
    ''' its own plan's key, so a key for another plan waits until that plan is worked again.
    ''' </summary>
    Private ReadOnly mcolPending As New List(Of String)

    ''' <summary>
    ''' oBroker Nothing makes a manager of the templates only (the brokerage engine's default
    ''' one); with a broker client its plans are loaded and run.
    ''' </summary>
    Public Sub New(ByVal oBroker As IBrokerClient, ByVal oDataManager As IDataManager, ByVal oAnalyzeManager As IAnalyzeManager, ByVal oOTUtility As IOTUtility,
                   ByVal oSWLiveTradeServer As Object, ByVal oThreadSynch As Object, ByVal oBrokerageDB As DAO.Database, ByVal bPaperBased As Boolean)
        moBroker = oBroker
        moDataManager = oDataManager
        moAnalyzeManager = oAnalyzeManager
        moOTUtility = oOTUtility
        moSWLiveTradeServer = oSWLiveTradeServer
        moThreadSynch = oThreadSynch
        moBrokerageDB = oBrokerageDB
        mbPaperBased = bPaperBased
        ' Set before UpdateSDKCollections, the fulcrum manager and any plan key are made, so all
        ' of them see the broker's name.
        If oBroker IsNot Nothing Then msBroker = oBroker.Broker

        ' goSecurity is shared by all instances and is created and initialized by the first one
        ' only.
        If goSecurity Is Nothing Then
            goSecurity = New CSecurity
            goSecurity.Initialize()
        End If

        ' Loads the stops before InitTradeplans, which hands them to each plan it reads.
        UpdateSDKCollections()
        moFulcrumManager = New CFulcrumManager(moBrokerageDB, msBroker, Me)
        CacheTemplates()

        ' Plans are read before order events are advised, so an event that arrives right away
        ' already finds its plan in mcolPlans.
        If moBroker IsNot Nothing Then
            InitTradeplans()
            moBroker.AdviseOrderEvents(Me, msOrderHandle)
        End If
    End Sub

    ''' <summary>
    ''' Unsubscribes from order and tick notifications before the plans are dropped. The database
    ''' rows are left in place, so a new manager for the broker loads them again.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If moBroker IsNot Nothing Then moBroker.UnadviseOrderEvents(msOrderHandle)
        If moDataManager IsNot Nothing Then moDataManager.RemoveNotifyTicks(Me)
        If moFulcrumManager IsNot Nothing Then moFulcrumManager.Dispose()
        mcolPlans.Clear()
        moBroker = Nothing
        moDataManager = Nothing
        moAnalyzeManager = Nothing
        moFulcrumManager = Nothing
    End Sub

    Public ReadOnly Property FulcrumManager() As IFulcrumManager Implements ITradePlanManager.FulcrumManager
        Get
            Return moFulcrumManager
        End Get
    End Property

    ''' <summary>
    ''' The value must be a DAO.Database or Nothing; anything else makes CType throw. Nothing makes
    ''' every database step skip.
    ''' </summary>
    Public WriteOnly Property BrokerageDB() As Object Implements ITradePlanManager.BrokerageDB
        Set(ByVal value As Object)
            moBrokerageDB = CType(value, DAO.Database)
        End Set
    End Property

    ''' <summary>
    ''' Call again after the stop collection changes, so that plans read later get the current one.
    ''' </summary>
    Public Sub UpdateSDKCollections() Implements ITradePlanManager.UpdateSDKCollections
        If moOTUtility IsNot Nothing Then mcolStops = moOTUtility.GetSDKCollection(IOTUtility.enuSDKCollectionType.enuStops)
    End Sub

    ''' <summary>
    ''' Allows one plan per broker, account, symbol, country, exchange and symbol type. Periodicity
    ''' is not part of the key, so a second plan on the same position replaces the first in
    ''' StartPlan.
    ''' </summary>
    Private Function Key(ByVal sAccount As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As String
        Return CTradePlanUtils.CreateKey(msBroker, sAccount, sSymbol, sCountry, sExchange, nSymbolType)
    End Function

    ''' <summary>
    ''' Built from the plan's own fields. A plan's account and symbol fields must therefore not
    ''' change while it sits in mcolPlans, or RemovePlan would look under a different key.
    ''' </summary>
    Private Function Key(ByVal oPlan As ITradePlan) As String
        Return Key(oPlan.AccountName, oPlan.Symbol, oPlan.Country, oPlan.Exchange, oPlan.SymbolType)
    End Function

#Region "Plans"
    ''' <summary>
    ''' A completed plan still held in the list counts as not active.
    ''' </summary>
    Public Function HasActiveTradePlan(ByVal sAccount As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As Boolean Implements ITradePlanManager.HasActiveTradePlan
        Return ActiveTradePlan(sAccount, sSymbol, sCountry, sExchange, nSymbolType) IsNot Nothing
    End Function

    Public Function NumActiveTradeplans(ByVal sAccountName As String) As Integer Implements ITradePlanManager.NumActiveTradeplans
        Return ActivePlans(sAccountName).Count
    End Function

    ''' <summary>
    ''' An empty or Nothing account name matches every account; otherwise names are compared
    ''' ignoring case.
    ''' </summary>
    Private Function ActivePlans(ByVal sAccountName As String) As List(Of ITradePlan)
        Dim colPlans As New List(Of ITradePlan)
        For Each oPlan As ITradePlan In mcolPlans.Values
            If Not oPlan.Completed AndAlso (String.IsNullOrEmpty(sAccountName) OrElse String.Equals(oPlan.AccountName, sAccountName, StringComparison.OrdinalIgnoreCase)) Then colPlans.Add(oPlan)
        Next
        Return colPlans
    End Function

    ''' <summary>
    ''' Fills four parallel arrays in the same order. With no active plans, ReDim to -1 leaves empty
    ''' arrays and the function returns 0.
    ''' </summary>
    Public Function ActiveTradeplanSymbols(ByVal sAccountName As String, ByRef asSymbols() As String, ByRef asCountries() As String, ByRef asExchanges() As String, ByRef anSymbolTypes() As enuSymbolType) As Integer Implements ITradePlanManager.ActiveTradeplanSymbols
        Dim colPlans As List(Of ITradePlan) = ActivePlans(sAccountName)
        ReDim asSymbols(colPlans.Count - 1)
        ReDim asCountries(colPlans.Count - 1)
        ReDim asExchanges(colPlans.Count - 1)
        ReDim anSymbolTypes(colPlans.Count - 1)
        For nIndex As Integer = 0 To colPlans.Count - 1
            asSymbols(nIndex) = colPlans(nIndex).Symbol
            asCountries(nIndex) = colPlans(nIndex).Country
            asExchanges(nIndex) = colPlans(nIndex).Exchange
            anSymbolTypes(nIndex) = colPlans(nIndex).SymbolType
        Next
        Return colPlans.Count
    End Function

    Public Function ActiveTradePlan(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As ITradePlan Implements ITradePlanManager.ActiveTradePlan
        Dim oPlan As ITradePlan = TradePlan(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)
        If oPlan Is Nothing OrElse oPlan.Completed Then Return Nothing
        Return oPlan
    End Function

    Public Function ActiveTradePlanClone(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As ITradePlan Implements ITradePlanManager.ActiveTradePlanClone
        Dim oPlan As ITradePlan = ActiveTradePlan(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)
        If oPlan Is Nothing Then Return Nothing
        Return CloneTradePlan(oPlan)
    End Function

    ''' <summary>The account's plan on the symbol, active or completed.</summary>
    Public Function TradePlan(ByVal sAccount As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As ITradePlan Implements ITradePlanManager.TradePlan
        Dim oPlan As ITradePlan = Nothing
        mcolPlans.TryGetValue(Key(sAccount, sSymbol, sCountry, sExchange, nSymbolType), oPlan)
        Return oPlan
    End Function

    ''' <summary>
    ''' Here an empty account name is not a wildcard: String.Equals only matches plans whose account
    ''' name compares equal to it.
    ''' </summary>
    Public Function CompletedPlans(ByVal sAccountName As String, ByRef aoTradePlans() As ITradePlan) As Integer Implements ITradePlanManager.CompletedPlans
        Dim colPlans As New List(Of ITradePlan)
        For Each oPlan As ITradePlan In mcolPlans.Values
            If oPlan.Completed AndAlso String.Equals(oPlan.AccountName, sAccountName, StringComparison.OrdinalIgnoreCase) Then colPlans.Add(oPlan)
        Next
        aoTradePlans = colPlans.ToArray
        Return colPlans.Count
    End Function

    ''' <summary>
    ''' An active plan under the key is left alone; only a completed one is removed.
    ''' </summary>
    Public Sub ClearCompletedPlan(ByVal sAccount As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) Implements ITradePlanManager.ClearCompletedPlan
        Dim oPlan As ITradePlan = TradePlan(sAccount, sSymbol, sCountry, sExchange, nSymbolType)
        If oPlan IsNot Nothing AndAlso oPlan.Completed Then RemovePlan(oPlan)
    End Sub

    ''' <summary>Takes the plan off the position: it no longer runs and leaves the database.</summary>
    Public Function UnapplyTradePlan(ByVal sAccount As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef sError As String) As Boolean Implements ITradePlanManager.UnapplyTradePlan
        Dim oPlan As ITradePlan = TradePlan(sAccount, sSymbol, sCountry, sExchange, nSymbolType)
        ' No orders are cancelled, unlike CloseTradePlan. The result is always True and sError is
        ' never set.
        If oPlan IsNot Nothing Then RemovePlan(oPlan)
        Return True
    End Function

    ''' <summary>Ends the plan: its sent, unfilled orders are cancelled and the plan removed.</summary>
    Public Function CloseTradePlan(ByVal sAccount As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal bUI As Boolean, ByRef sError As String) As Boolean Implements ITradePlanManager.CloseTradePlan
        Dim oPlan As ITradePlan = TradePlan(sAccount, sSymbol, sCountry, sExchange, nSymbolType)
        If oPlan Is Nothing Then Return True
        ' Nothing as the kept condition means every condition of the current step has its open
        ' orders cancelled. Orders of other steps are not touched. If a cancel fails, the plan
        ' stays in the list and the database, and sError holds the broker's message.
        If Not CancelPlanOrders(oPlan, Nothing, sError) Then Return False
        RemovePlan(oPlan)
        Return True
    End Function

    Public Function CloseAllTradePlans(ByRef sError As String) As Boolean Implements ITradePlanManager.CloseAllTradePlans
        Return CloseAllTradePlansInAccount(Nothing, sError)
    End Function

    Public Function CloseAllTradePlansInAccount(ByVal sAccount As String, ByRef sError As String) As Boolean Implements ITradePlanManager.CloseAllTradePlansInAccount
        ' Works on a copy of the values, because CloseTradePlan removes entries from mcolPlans
        ' inside the loop. The first failure stops the loop, and plans closed before it stay
        ' closed. Completed plans are closed as well.
        For Each oPlan As ITradePlan In New List(Of ITradePlan)(mcolPlans.Values)
            If String.IsNullOrEmpty(sAccount) OrElse String.Equals(oPlan.AccountName, sAccount, StringComparison.OrdinalIgnoreCase) Then
                If Not CloseTradePlan(oPlan.AccountName, oPlan.Symbol, oPlan.Country, oPlan.Exchange, oPlan.SymbolType, False, sError) Then Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Removes the plans without cancelling their orders. The account match ignores case, and an
    ''' empty name matches only plans whose account name compares equal to it.
    ''' </summary>
    Public Sub RemovePlansByAccount(ByVal sAccountName As String) Implements ITradePlanManager.RemovePlansByAccount
        For Each oPlan As ITradePlan In New List(Of ITradePlan)(mcolPlans.Values)
            If String.Equals(oPlan.AccountName, sAccountName, StringComparison.OrdinalIgnoreCase) Then RemovePlan(oPlan)
        Next
    End Sub

    Private Sub RemovePlan(ByVal oPlan As ITradePlan)
        ' Takes the plan out of memory and deletes its row.
        mcolPlans.Remove(Key(oPlan))
        DeletePlanRow(oPlan)
        ' Ticks of the symbol are given up only when no plan left in the list, active or completed
        ' and from any account, has the same symbol, country, exchange and type.
        If moDataManager IsNot Nothing AndAlso Not mcolPlans.Values.Any(Function(p) p.Symbol = oPlan.Symbol AndAlso p.Country = oPlan.Country AndAlso p.Exchange = oPlan.Exchange AndAlso p.SymbolType = oPlan.SymbolType) Then
            moDataManager.UnNotifyTicks(oPlan.Symbol, oPlan.Country, oPlan.Exchange, oPlan.SymbolType, Me)
        End If
    End Sub

    ''' <summary>
    ''' Puts the plan to work on the position: its account and symbol become the position's, it
    ''' starts, and the steps whose orders the position already holds count as done.
    ''' </summary>
    Public Function ApplyTradePlanToPosition(ByVal oPositionMgr As IPositionManager, ByVal oDP As CNSDPBase, ByRef oTradePlan As ITradePlan) As Boolean Implements ITradePlanManager.ApplyTradePlanToPosition
        ' The signed sum over all of the manager's positions. For example, +300 and -100 make 200,
        ' so the plan goes long with 200 shares; -500 makes it short with 500.
        Dim fQuantity As Single
        ' Returns False without changing the plan.
        If oTradePlan Is Nothing OrElse oPositionMgr Is Nothing Then Return False
        For Each oPosition As IPosition In oPositionMgr.Positions
            fQuantity += oPosition.AggregateQuantity
        Next
        oTradePlan.AccountName = oPositionMgr.AccountName
        oTradePlan.Symbol = oPositionMgr.Symbol
        oTradePlan.Country = oPositionMgr.Country
        oTradePlan.Exchange = oPositionMgr.Exchange
        oTradePlan.SymbolType = oPositionMgr.SymbolType
        ' Without a data object the plan keeps its own periodicity and compression.
        If oDP IsNot Nothing Then
            oTradePlan.Periodicity = oDP.Periodicity
            oTradePlan.Compression = oDP.Compression
        End If
        ' A flat position (sum 0) leaves the plan's quantity and direction as they were, and the
        ' plan starts from step 0.
        If fQuantity <> 0 Then
            oTradePlan.InitialQuantity = Math.Abs(fQuantity)
            oTradePlan.SetPlanDirection(If(fQuantity > 0, IOrder.enuOrderAction.enuBuy, IOrder.enuOrderAction.enuSellShort))
            ' The position stands for the entry: a first step that only opens it is done.
            If oTradePlan.Steps.Count > 1 AndAlso IsEntryStep(oTradePlan.Steps(0)) Then
                Dim oCondition As ITradeCondition = oTradePlan.Steps(0).Conditions(0)
                For Each oOrder As ITradePlanOrder In oCondition.Orders
                    oOrder.OrderSubmitted = True
                    oOrder.OrderFilled = True
                Next
                oCondition.Satisfied = True
                oCondition.ConditionMet = True
                oTradePlan.Steps(0).Started = True
                oTradePlan.Steps(0).Completed = True
                oTradePlan.CurrentStep = Math.Max(oCondition.NextStep, 0)
            End If
        End If
        ' The caller's plan has already been changed even when StartPlan returns False because
        ' there is no broker.
        Return StartPlan(oTradePlan)
    End Function

    ''' <summary>
    ''' Only the first condition counts. It must be an orders condition with at least one order, and
    ''' every order must buy or sell short: Buy plus SellShort qualifies, while a single Sell order
    ''' does not.
    ''' </summary>
    Private Shared Function IsEntryStep(ByVal oStep As ITradeStep) As Boolean
        If oStep.Conditions.Count = 0 Then Return False
        Dim oCondition As ITradeCondition = oStep.Conditions(0)
        Return oCondition.ConditionType = ITradeCondition.enuConditionType.enuOrder AndAlso oCondition.Orders.Count > 0 AndAlso
            oCondition.Orders.TrueForAll(Function(o) o.OrderAction = IOrder.enuOrderAction.enuBuy OrElse o.OrderAction = IOrder.enuOrderAction.enuSellShort)
    End Function

    ''' <summary>Adds the plan to the running ones, saves it and works its first step.</summary>
    Friend Function StartPlan(ByVal oPlan As ITradePlan) As Boolean
        If moBroker Is Nothing Then Return False
        ' StartDate is set on the first start only. ConditionReached finds the entry bar from it,
        ' so restarting a plan keeps its original entry bar.
        If Not oPlan.Started Then
            oPlan.Started = True
            oPlan.StartDate = Now
        End If
        ' Clearing Completed lets a completed plan be started again.
        oPlan.Completed = False
        ' The indexer replaces any plan already held under the same key.
        mcolPlans(Key(oPlan)) = oPlan
        ' Saved before it is worked, so the row exists even if processing fails; ProcessPlan saves
        ' it again at the end.
        SavePlan(oPlan)
        If moDataManager IsNot Nothing Then
            moDataManager.AddNotifyTicks(Me)
            moDataManager.NotifyTicks(oPlan.Symbol, oPlan.Country, oPlan.Exchange, oPlan.SymbolType, Me)
        End If
        ' Works the first step at once. An orders-only first step sends its orders here.
        ProcessPlan(oPlan, LastPrice(oPlan))
        ' The symbol's charts draw the new plan.
        If moOTUtility IsNot Nothing Then moOTUtility.RefreshChart(oPlan.Symbol, oPlan.Country, oPlan.Exchange, oPlan.SymbolType)
        Return True
    End Function
#End Region

#Region "Running the plans"
    ''' <summary>The last trade of the plan's symbol, else the close of its last bar.</summary>
    Private Function LastPrice(ByVal oPlan As ITradePlan) As Double
        ' Uses the plan's own periodicity and compression for the bar fallback.
        Return SymbolPrice(oPlan.Symbol, oPlan.Country, oPlan.Exchange, oPlan.SymbolType, oPlan.Periodicity, oPlan.Compression)
    End Function

    ''' <summary>The last trade of a symbol, else the close of its last bar in the timeframe (daily by default).</summary>
    Friend Function SymbolPrice(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType,
                                Optional ByVal nPeriodicity As enuPeriodicity = enuPeriodicity.enuPeriodDaily, Optional ByVal nCompression As Short = 1) As Double
        Dim dTime As Date
        Dim dPrice As Double
        Dim oDP As CNSDPBase
        ' Returns 0 when there is no data manager, no real-time last price and no bars. Callers
        ' pass that 0 on unchanged, and a zero price keeps stop conditions from being reached.
        If moDataManager Is Nothing Then Return 0
        dPrice = moDataManager.GetRTFieldValue(sSymbol, sCountry, sExchange, nSymbolType, enuField.enuFieldLast, True, dTime)
        If dPrice <> 0 Then Return dPrice
        oDP = moDataManager.GetDP(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression)
        ' The last record is at index NumRec - 1.
        If oDP IsNot Nothing AndAlso oDP.NumRec > 0 Then Return oDP.Close(oDP.NumRec - 1)
        Return 0
    End Function

    Private Function PlanDP(ByVal oPlan As ITradePlan) As CNSDPBase
        ' Returns Nothing without a data manager; ConditionReached then treats the stop as not
        ' reached.
        If moDataManager Is Nothing Then Return Nothing
        Return moDataManager.GetDP(oPlan.Symbol, oPlan.Country, oPlan.Exchange, oPlan.SymbolType, oPlan.Periodicity, oPlan.Compression)
    End Function

    ''' <summary>
    ''' Works the plan's current step at the given price: each condition not yet met is tested
    ''' (an orders-only condition is met at once), a met condition sends its orders, and once they
    ''' are all filled the plan goes on to the condition's next step; the other conditions' sent
    ''' orders are then cancelled. A step reached this way is worked at once.
    ''' </summary>
    Friend Sub ProcessPlan(ByVal oPlan As ITradePlan, ByVal dPrice As Double)
        ' Computed once, for the pending-list checks below.
        Dim sKey As String = Key(oPlan)
        ' Limits the loop to 100 passes. Steps whose conditions are met and filled at once, and
        ' that lead back to each other, therefore cannot loop for ever.
        Dim nGuard As Integer
        Dim bMoved As Boolean
        Dim sNativeError As String = String.Empty

        ' The flag covers the whole manager, so while any plan is being worked, a call for any
        ' other plan is also only queued.
        If mbProcessing Then
            ' An order event during a submission: the plan is worked again once it returns.
            If Not mcolPending.Contains(sKey) Then mcolPending.Add(sKey)
            Exit Sub
        End If
        ' Set before the Try, so the Finally clears it on every exit, including an exception.
        mbProcessing = True
        Try
            Do
                bMoved = False
                ' A plan that is done, not started, or whose CurrentStep is out of range ends the
                ' loop without being marked completed.
                If oPlan.Completed OrElse Not oPlan.Started OrElse oPlan.CurrentStep < 0 OrElse oPlan.CurrentStep >= oPlan.Steps.Count Then Exit Do
                Dim oStep As ITradeStep = oPlan.Steps(oPlan.CurrentStep)
                ' The first visit to a step records its start time and the price it began at,
                ' stored as a Single.
                If Not oStep.Started Then
                    oStep.Started = True
                    oStep.StartDate = Now
                    oStep.UnderlyerClose = CSng(dPrice)
                End If
                ' Conditions are tried in list order. The first one whose orders are all filled
                ' moves the plan, and the later ones are not looked at in that pass.
                For Each oCondition As ITradeCondition In oStep.Conditions
                    ' Satisfied is never cleared here, so once a stop is reached it stays reached
                    ' even if the price moves back.
                    If Not oCondition.Satisfied AndAlso ConditionReached(oPlan, oCondition, dPrice) Then
                        oCondition.Satisfied = True
                        oCondition.DateSatisfied = Now
                    End If
                    If oCondition.Satisfied Then
                        For Each oOrder As ITradePlanOrder In oCondition.Orders
                            ' Each order is sent at most once. SubmitOrder marks it submitted
                            ' before calling the broker, so an order whose placement failed is not
                            ' sent again either.
                            If Not oOrder.OrderSubmitted Then SubmitOrder(oPlan, oOrder, dPrice)
                        Next
                        ' Reads back fills the broker may already have reported for the orders
                        ' just sent.
                        SyncOrders(oCondition)
                        ' An empty Orders list makes TrueForAll return True, so a satisfied
                        ' condition with no orders moves the plan at once. An order that was
                        ' cancelled or rejected never counts as filled, so its condition keeps
                        ' waiting.
                        If oCondition.Orders.TrueForAll(Function(o) o.OrderFilled) Then
                            oCondition.ConditionMet = True
                            ' MoveOn has set the next CurrentStep, and the loop works that step at
                            ' the same price.
                            MoveOn(oPlan, oStep, oCondition)
                            bMoved = True
                            Exit For
                        End If
                    End If
                Next
                nGuard += 1
                ' A call deferred for this plan during the pass forces one more pass, even when
                ' nothing moved.
                If mcolPending.Contains(sKey) Then
                    mcolPending.Remove(sKey)
                    bMoved = True
                End If
            Loop While bMoved AndAlso nGuard < 100
            ' Saved once after the loop, whether or not anything changed. An exception skips the
            ' save.
            SavePlan(oPlan)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        Finally
            ' Cleared on every path; a flag left set would queue every later call and never run
            ' it.
            mbProcessing = False
        End Try
    End Sub

    ''' <summary>An orders-only condition is met at once; a stop when the price goes through it.</summary>
    Private Function ConditionReached(ByVal oPlan As ITradePlan, ByVal oCondition As ITradeCondition, ByVal dPrice As Double) As Boolean
        Dim oDP As CNSDPBase
        Dim nExitRec, nActiveBar, nEntryRec As Integer
        Dim dCurrent, dNext As Double
        Dim fThreshold As Single
        Dim bActive As Boolean

        ' Condition types other than the three listed are never reached (the Return False at the
        ' end).
        Select Case oCondition.ConditionType
            Case ITradeCondition.enuConditionType.enuOrder
                Return True
            Case ITradeCondition.enuConditionType.enuVirtual, ITradeCondition.enuConditionType.enuBoth
                ' A condition without a stop, or a zero price, is not reached.
                If oCondition.Stop Is Nothing OrElse dPrice = 0 Then Return False
                oDP = PlanDP(oPlan)
                If oDP Is Nothing OrElse oDP.NumRec <= 0 Then Return False
                ' Finds the bar of the plan's StartDate and passes it to TestTickStop as the
                ' entry. The side, the recent order level at the last bar and the current price go
                ' with it. Only the returned Boolean is used; the ByRef outputs are discarded.
                nEntryRec = oDP.FindRecordByDate(oPlan.StartDate)
                Return oCondition.TestTickStop(oDP, If(moOTUtility Is Nothing, Nothing, moOTUtility.IndicatorLib), oPlan.LongSide, nEntryRec,
                                               oPlan.GetRecentOrderLevel(oPlan.UnderlyerLegID, oDP, oDP.NumRec - 1), dPrice, Nothing, Nothing, Nothing,
                                               nExitRec, dCurrent, dNext, fThreshold, bActive, nActiveBar)
        End Select
        Return False
    End Function

    ''' <summary>Sends a plan's order through the broker client, with stop and limit prices from its offsets.</summary>
    Private Sub SubmitOrder(ByVal oPlan As ITradePlan, ByVal oOrder As ITradePlanOrder, ByVal dPrice As Double)
        Dim oDetails As New CTypePlaceOrderDetails
        Dim sToken As String = ""

        oDetails.sAccountName = oPlan.AccountName
        oDetails.sSymbol = oPlan.Symbol
        oDetails.nSymbolType = oPlan.SymbolType
        oDetails.nPeriodicity = oPlan.Periodicity
        oDetails.nCompression = oPlan.Compression
        oDetails.nOrderAction = oOrder.OrderAction
        oDetails.nOrderType = oOrder.OrderType
        oDetails.nOrderTIF = oOrder.OrderTIF
        ' An empty route falls back to the default route.
        oDetails.sOrderRoute = If(String.IsNullOrEmpty(oOrder.OrderRoute), COrderUtils.DefaultRoute, oOrder.OrderRoute)
        ' A fixed quantity wins. Otherwise the quantity is a percent of InitialQuantity, rounded
        ' with Math.Round's default to-even rule: 50% of 250 is 125, and 33% of 250 is 82.5, which
        ' rounds to 82.
        oDetails.fQuantity = If(oOrder.Quantity > 0, oOrder.Quantity, CSng(Math.Round(oPlan.InitialQuantity * oOrder.QuantityPercent / 100.0F)))
        oDetails.dLastPrice = dPrice
        oDetails.bAllOrNone = oOrder.AllorNone
        oDetails.bTimeTrigger = oOrder.TriggerAtTime
        oDetails.dTriggerTime = oOrder.TriggerTime
        ' The option contract is copied only for orders outside the stock/future class.
        If oOrder.OrderClass <> IOrder.enuOrderClass.enuStockFuture Then oDetails.OptionContract = oOrder.OptionContract
        ' Stop and limit prices are both offset from the price this pass was worked at. A
        ' stop-limit order gets both.
        If COrderUtils.IsStopOrder(oOrder.OrderType) Then
            oDetails.dStopPrice = CTradePlanUtils.OffsetPrice(dPrice, oOrder.StopOffset, oOrder.StopOffsetUnit, CTradePlanUtils.IsAbove(oOrder.StopOffsetDirection))
        End If
        If COrderUtils.IsLimitOrder(oOrder.OrderType) Then
            oDetails.dLimitPrice = CTradePlanUtils.OffsetPrice(dPrice, oOrder.LimitOffset, oOrder.LimitOffsetUnit, CTradePlanUtils.IsAbove(oOrder.LimitOffsetDirection))
        End If

        ' Marked submitted before the broker call, so a failure also leaves the order submitted.
        ' SubmittedPrice is the limit price when there is one, else the current price.
        oOrder.OrderSubmitted = True
        oOrder.DateSubmitted = Now
        oOrder.SubmittedPrice = If(oDetails.dLimitPrice <> 0, oDetails.dLimitPrice, dPrice)
        oOrder.SubmittedStopPrice = oDetails.dStopPrice
        ' sToken is passed ByRef and holds the order token on success.
        If moBroker.PlaceOrder(oDetails, sToken, Nothing) Then
            oOrder.OrderToken = sToken
            oOrder.OrderError = False
        Else
            ' On failure the broker gives the reason in place of the token.
            oOrder.OrderError = True
            SyvaNo.CLogUtils.LogIt(TL("The trade plan order for '%1' could not be placed: %2", oPlan.Symbol, sToken), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)
        End If
    End Sub

    ''' <summary>The broker's state of the condition's sent orders: number, event, fill.</summary>
    Private Sub SyncOrders(ByVal oCondition As ITradeCondition)
        ' Only orders that were sent, are unfilled and have a token are looked up. The OrderNumber
        ' copied here is what CancelPlanOrders needs to cancel an order.
        Dim oBrokerOrder As IOrder
        For Each oOrder As ITradePlanOrder In oCondition.Orders
            If oOrder.OrderSubmitted AndAlso Not oOrder.OrderFilled AndAlso Not String.IsNullOrEmpty(oOrder.OrderToken) Then
                oBrokerOrder = FindBrokerOrder(oOrder.OrderToken)
                If oBrokerOrder IsNot Nothing Then
                    oOrder.OrderNumber = oBrokerOrder.OrderNumber
                    oOrder.OrderEvent = oBrokerOrder.OrderEvent
                    If oBrokerOrder.OrderEvent = IOrder.enuOrderEvent.enuOrderExecuted Then
                        oOrder.OrderFilled = True
                        oOrder.ExecutedPrice = oBrokerOrder.ExecutionPrice
                        oOrder.DateExecuted = oBrokerOrder.ExecutionDate
                    ElseIf oBrokerOrder.OrderEvent = IOrder.enuOrderEvent.enuOrderCanceled OrElse oBrokerOrder.OrderEvent = IOrder.enuOrderEvent.enuOrderRejected Then
                        ' A cancelled or rejected order is flagged as an error. It never becomes
                        ' filled, and CancelPlanOrders skips it.
                        oOrder.OrderError = True
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Looks in history, then open orders, then open confirmations, and the first match wins.
    ''' Nothing means SyncOrders leaves the order as it was.
    ''' </summary>
    Private Function FindBrokerOrder(ByVal sToken As String) As IOrder
        Dim oOrder As IOrder = Nothing
        If moBroker.HistOrderCollection IsNot Nothing Then oOrder = moBroker.HistOrderCollection.OrderByToken(sToken)
        If oOrder Is Nothing AndAlso moBroker.OpenOrderCollection IsNot Nothing Then oOrder = moBroker.OpenOrderCollection.OrderByToken(sToken)
        If oOrder Is Nothing AndAlso moBroker.OpenConfirmationCollection IsNot Nothing Then oOrder = moBroker.OpenConfirmationCollection.OrderByToken(sToken)
        Return oOrder
    End Function

    ''' <summary>
    ''' The step is done: the other conditions' sent, unfilled orders are cancelled, and the plan
    ''' goes to the condition's next step, or ends when there is none. A step gone back to runs
    ''' afresh.
    ''' </summary>
    Private Sub MoveOn(ByVal oPlan As ITradePlan, ByVal oStep As ITradeStep, ByVal oCondition As ITradeCondition)
        Dim sError As String = ""
        ' Must run while CurrentStep still points at this step, because CancelPlanOrders reads it.
        ' A cancel failure is ignored here and the plan moves on anyway.
        CancelPlanOrders(oPlan, oCondition, sError)
        oStep.Completed = True
        oStep.CompletedDate = Now
        oPlan.PreviousStep = oPlan.CurrentStep
        ' A NextStep of 0 or less, or past the last step, ends the plan. With 3 steps, NextStep 3
        ' ends it, and so does NextStep 0, so step 0 cannot be a target.
        If oCondition.NextStep <= 0 OrElse oCondition.NextStep >= oPlan.Steps.Count Then
            oPlan.Completed = True
            oPlan.CompletedDate = Now
        Else
            oPlan.CurrentStep = oCondition.NextStep
            ' Checks the target step's state, whatever it is, before the loop in ProcessPlan works
            ' it.
            If oPlan.Steps(oPlan.CurrentStep).Completed OrElse oPlan.Steps(oPlan.CurrentStep).Started Then oPlan.Steps(oPlan.CurrentStep).Clean()
        End If
    End Sub

    ''' <summary>Cancels the plan's current-step orders that were sent and not filled (all but oKeep's).</summary>
    Private Function CancelPlanOrders(ByVal oPlan As ITradePlan, ByVal oKeep As ITradeCondition, ByRef sError As String) As Boolean
        ' With no broker or an out-of-range current step, nothing is done and the result is True.
        If moBroker Is Nothing OrElse oPlan.CurrentStep < 0 OrElse oPlan.CurrentStep >= oPlan.Steps.Count Then Return True
        For Each oCondition As ITradeCondition In oPlan.Steps(oPlan.CurrentStep).Conditions
            If oCondition IsNot oKeep Then
                ' Syncing first fills in order numbers and drops orders that have already been
                ' filled.
                SyncOrders(oCondition)
                For Each oOrder As ITradePlanOrder In oCondition.Orders
                    ' An order the broker has not yet given a number is not cancelled.
                    If oOrder.OrderSubmitted AndAlso Not oOrder.OrderFilled AndAlso Not oOrder.OrderError AndAlso Not String.IsNullOrEmpty(oOrder.OrderNumber) Then
                        ' The first failed cancel stops the loop with the broker's message in
                        ' sError; cancels already made stand.
                        If Not moBroker.CancelOrder(oOrder.OrderNumber, sError) Then Return False
                        ' Flagging the order as an error keeps it from being cancelled twice and
                        ' from ever counting as filled.
                        oOrder.OrderError = True
                    End If
                Next
            End If
        Next
        Return True
    End Function

    ''' <summary>Works every running plan (the program calls this on new bars).</summary>
    Public Sub ProcessTradePlans(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements ITradePlanManager.ProcessTradePlans
        ' enuPeriodAll works every running plan; otherwise only plans with both the same
        ' periodicity and the same compression are worked. The loop runs over a copy of the
        ' values.
        For Each oPlan As ITradePlan In New List(Of ITradePlan)(mcolPlans.Values)
            If Not oPlan.Completed AndAlso (nPeriodicity = enuPeriodicity.enuPeriodAll OrElse (oPlan.Periodicity = nPeriodicity AndAlso oPlan.Compression = nCompression)) Then
                ProcessPlan(oPlan, LastPrice(oPlan))
            End If
        Next
    End Sub

    Public ReadOnly Property Name() As String Implements IOTDataNotifyTicks.Name, IOrderEventsNotify.Name, INSAnalyzeNotify.Name
        Get
            ' One name serves all three listener interfaces, and it includes the broker so that
            ' each client's manager is told apart.
            Return "TradePlanManager_" & msBroker
        End Get
    End Property

    ''' <summary>New trades of a symbol: its running plans are worked at the last one.</summary>
    Public Sub NotifyTrades(ByVal oRTData As IOTRTData, ByRef afTicks() As Single, ByRef adTimes() As Date) Implements IOTDataNotifyTicks.NotifyTrades
        ' Only the last tick of the batch is used.
        If oRTData Is Nothing OrElse afTicks Is Nothing OrElse afTicks.Length = 0 Then Exit Sub
        For Each oPlan As ITradePlan In New List(Of ITradePlan)(mcolPlans.Values)
            ' Matches symbol and type only, not country or exchange, and plans of every account
            ' are worked.
            If Not oPlan.Completed AndAlso String.Equals(oPlan.Symbol, oRTData.Symbol, StringComparison.OrdinalIgnoreCase) AndAlso oPlan.SymbolType = oRTData.SymbolType Then
                ProcessPlan(oPlan, afTicks(afTicks.Length - 1))
            End If
        Next
    End Sub

    ''' <summary>
    ''' A bar of the symbol closed (the lab's next bar, the portfolio's update): its running plans
    ''' are worked at the close of their bar now (the lab's present in the lab mode).
    ''' </summary>
    Public Sub NotifyVote(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sProfile As String, ByVal sStrategy As String, ByVal nCurrentSignal As Integer, ByVal nCurrentAdv As Short, ByVal nPreviousSignal As Integer, ByVal nPreviousAdv As Short, ByVal nCurrentSignalOP As Integer, ByVal nPreviousSignalOP As Integer, ByVal nCurrentSignalEnum As enuSignals, ByVal nPrevSignalEnum As enuSignals) Implements INSAnalyzeNotify.NotifyVote
        Dim nRec As Integer, dDate As Date, dClose As Double
        ' The vote's periodicity and signal arguments are not used. Each plan reads the last bar
        ' of its own timeframe.
        For Each oPlan As ITradePlan In New List(Of ITradePlan)(mcolPlans.Values)
            If Not oPlan.Completed AndAlso String.Equals(oPlan.Symbol, sSymbol, StringComparison.OrdinalIgnoreCase) AndAlso oPlan.SymbolType = nSymbolType Then
                moDataManager.GetLastBarInfo(PlanDP(oPlan), True, nRec, dDate, dClose)
                ' No close, or a close of 0 or less, skips the plan.
                If dClose > 0 Then ProcessPlan(oPlan, dClose)
            End If
        Next
    End Sub

    ''' <summary>The plans have no pattern rules (PrivoTraUsesSignalsOrPatterns), as the paper client's votes have none.</summary>
    Public Sub NotifyPattern(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sProfile As String, ByRef tPatternInfo() As TypePatternInfo) Implements INSAnalyzeNotify.NotifyPattern
    End Sub

    ''' <summary>The lab's bar for the throttle (088 CLabControl PrivoTraAutoTrade): the open throttle trades by itself, as its auto-trade box says.</summary>
    Public Sub NotifyThrottle() Implements INSAnalyzeNotify.NotifyThrottle
        If moThrottle IsNot Nothing Then moThrottle.AutoTrade(True)
    End Sub

    ''' <summary>A fill or a cancel of one of the plans' orders works its plan.</summary>
    Private Sub OnOrderEvent(ByVal oOrder As IOrder)
        ' Each running plan with the order's account and underlyer symbol is worked at the
        ' execution price. If that price is 0, stop conditions are not reached, but orders
        ' conditions still go ahead.
        If oOrder Is Nothing Then Exit Sub
        For Each oPlan As ITradePlan In New List(Of ITradePlan)(mcolPlans.Values)
            If Not oPlan.Completed AndAlso String.Equals(oPlan.AccountName, oOrder.AccountName, StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(oPlan.Symbol, oOrder.UnderlyerSymbol, StringComparison.OrdinalIgnoreCase) Then
                ProcessPlan(oPlan, oOrder.ExecutionPrice)
            End If
        Next
    End Sub

    Private Sub OrderExecuted(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderExecuted
        OnOrderEvent(oOrder)
    End Sub
    Private Sub OrderRemoved(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderRemoved
        OnOrderEvent(oOrder)
    End Sub
    Private Sub OrderHistoryAdded(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderHistoryAdded
        OnOrderEvent(oOrder)
    End Sub
    ''' <summary>
    ''' These events leave the plans alone. Fills, removals and history entries reach ProcessPlan
    ''' through the three handlers above, and SyncOrders picks up the new order state.
    ''' </summary>
    Private Sub OrderSubmitted(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderSubmitted
    End Sub
    Private Sub OrderAcknowledged(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderAcknowledged
    End Sub
    Private Sub OrderExecuting(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderExecuting
    End Sub
    Private Sub OrderReplacePlaced(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderReplacePlaced
    End Sub
    Private Sub OrderReplaceRejected(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderReplaceRejected
    End Sub
    Private Sub OrderSubmissionError(ByVal oOrder As IOrder, ByVal sError As String) Implements IOrderEventsNotify.OrderSubmissionError
    End Sub
    Private Sub OrderHistoryRemoved(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderHistoryRemoved
    End Sub
#End Region

#Region "Database"
    ''' <summary>Reads the broker's plans from the TradePlans table and follows their symbols.</summary>
    Public Sub InitTradeplans() Implements ITradePlanManager.InitTradeplans
        Dim oQuery As DAO.QueryDef
        Dim oRS As DAO.Recordset
        Dim oReader As BinaryReader
        Dim oPlan As ITradePlan

        ' The list is emptied first, so a missing database or table leaves no plans.
        mcolPlans.Clear()
        If moBrokerageDB Is Nothing OrElse Not CDBUtils.TableExists(moBrokerageDB, TRADE_PLANS_TABLE) Then Exit Sub
        ' Reads only this broker's rows; the brokerage value is passed as a query parameter.
        oQuery = moBrokerageDB.CreateQueryDef("", "Parameters [parBrokerage] Text; Select * From [" & TRADE_PLANS_TABLE & "] Where [Brokerage] = [parBrokerage]")
        oQuery.Parameters("parBrokerage").Value = msBroker
        oRS = oQuery.OpenRecordset()
        Do Until oRS.EOF
            oReader = CDBUtils.ReadBinaryData(oRS.Fields("TradePlanData"))
            ' A row whose blob cannot be read is skipped. A later row with the same key replaces
            ' an earlier one.
            If oReader IsNot Nothing Then
                oPlan = New CTradePlan
                oPlan.FromBinary(CStr(oRS.Fields("AccountName").Value), CStr(oRS.Fields("Symbol").Value), CStr(oRS.Fields("Country").Value),
                                 CStr(oRS.Fields("Exchange").Value), CType(CInt(oRS.Fields("SymbolType").Value), enuSymbolType),
                                 CType(CInt(oRS.Fields("Periodicity").Value), enuPeriodicity), CShort(oRS.Fields("Compression").Value),
                                 CStr(modDBUtils.ScreenForNull(oRS.Fields("TPExchange").Value, "")), mcolStops, moOTUtility, oReader)
                oReader.Close()
                mcolPlans(Key(oPlan)) = oPlan
            End If
            oRS.MoveNext()
        Loop
        oRS.Close()
        oQuery.Close()

        ' Only active plans subscribe to their symbols' ticks; completed ones stay in the list but
        ' are not followed. Loaded plans are not worked here; they wait for their first tick, bar
        ' or order event.
        If moDataManager IsNot Nothing AndAlso mcolPlans.Count > 0 Then
            moDataManager.AddNotifyTicks(Me)
            For Each oPlan In mcolPlans.Values
                If Not oPlan.Completed Then moDataManager.NotifyTicks(oPlan.Symbol, oPlan.Country, oPlan.Exchange, oPlan.SymbolType, Me)
            Next
        End If
    End Sub

    ''' <summary>Writes every plan to the database again.</summary>
    Public Sub SynchTradePlans() Implements ITradePlanManager.SynchTradePlans
        ' SavePlan does not change mcolPlans, so the live values can be enumerated directly.
        For Each oPlan As ITradePlan In mcolPlans.Values
            SavePlan(oPlan)
        Next
    End Sub

    Private Sub SavePlan(ByVal oPlan As ITradePlan)
        Dim oQuery As DAO.QueryDef
        Dim oRS As DAO.Recordset
        Dim oStream As MemoryStream
        Dim oWriter As BinaryWriter

        ' Nothing is written without both a database and a broker.
        If moBrokerageDB Is Nothing OrElse moBroker Is Nothing Then Exit Sub
        ' Delete-then-add keeps at most one row per key, matching the in-memory key, which also
        ' leaves out periodicity.
        DeletePlanRow(oPlan)
        oQuery = moBrokerageDB.CreateQueryDef("", "Parameters [parBrokerage] Text; Select * From [" & TRADE_PLANS_TABLE & "] Where [Brokerage] = [parBrokerage]")
        oQuery.Parameters("parBrokerage").Value = msBroker
        ' The dynaset over the broker's rows is opened only to add the new row.
        oRS = oQuery.OpenRecordset(DAO.RecordsetTypeEnum.dbOpenDynaset)
        oStream = New MemoryStream
        oWriter = New BinaryWriter(oStream)
        ' The plan is serialized before AddNew, and AppendBinaryData copies the stream into the
        ' blob field.
        oPlan.ToBinary(oWriter)
        oRS.AddNew()
        oRS.Fields("Brokerage").Value = msBroker
        oRS.Fields("AccountName").Value = oPlan.AccountName
        oRS.Fields("Symbol").Value = oPlan.Symbol
        oRS.Fields("Country").Value = oPlan.Country
        oRS.Fields("Exchange").Value = oPlan.Exchange
        oRS.Fields("SymbolType").Value = CInt(oPlan.SymbolType)
        oRS.Fields("Periodicity").Value = CInt(oPlan.Periodicity)
        oRS.Fields("Compression").Value = CInt(oPlan.Compression)
        oRS.Fields("TPExchange").Value = If(oPlan.TPExchange, "")
        ' The Active column mirrors Completed.
        oRS.Fields("Active").Value = Not oPlan.Completed
        CDBUtils.AppendBinaryData(oStream, oRS.Fields("TradePlanData"))
        oRS.Update()
        ' The writer is closed only after Update, since the stream is still needed until then.
        oWriter.Close()
        oRS.Close()
        oQuery.Close()
        ' The plan's UpdateInDB flag is cleared once its row is written.
        oPlan.UpdateInDB = False
    End Sub

    Private Sub DeletePlanRow(ByVal oPlan As ITradePlan)
        Dim oQuery As DAO.QueryDef
        ' Needs only the database, not a broker, so RemovePlan deletes rows in either mode.
        If moBrokerageDB Is Nothing Then Exit Sub
        ' Deletes every row with the same six key columns. The values are bound as declared
        ' parameters rather than joined into the SQL text.
        oQuery = moBrokerageDB.CreateQueryDef("", "Parameters [parBrokerage] Text, [parAccountName] Text, [parSymbol] Text, [parCountry] Text, [parExchange] Text, [parSymbolType] Long;" &
            " Delete From [" & TRADE_PLANS_TABLE & "] Where [Brokerage] = [parBrokerage] And [AccountName] = [parAccountName] And [Symbol] = [parSymbol]" &
            " And [Country] = [parCountry] And [Exchange] = [parExchange] And [SymbolType] = [parSymbolType]")
        oQuery.Parameters("parBrokerage").Value = msBroker
        oQuery.Parameters("parAccountName").Value = oPlan.AccountName
        oQuery.Parameters("parSymbol").Value = oPlan.Symbol
        oQuery.Parameters("parCountry").Value = oPlan.Country
        oQuery.Parameters("parExchange").Value = oPlan.Exchange
        oQuery.Parameters("parSymbolType").Value = CInt(oPlan.SymbolType)
        oQuery.Execute()
        oQuery.Close()
    End Sub
#End Region

End Class
