' Holds one trade plan's steps and run state, writes it to and reads it from a binary stream, and
' answers questions about its orders grouped into legs. Orders are reached through AllOrders,
' which walks steps, then conditions, then orders, and most leg queries filter that list by LegID.
' Leg IDs are given out by IdentifyLegs through GetLegID, which share the mcolLegKeys list of
' option contract choices, so IdentifyLegs has to run after steps are loaded or cloned, as
' FromBinary and Clone do. The step editing methods keep each condition's NextStep and the plan's
' CurrentStep pointing at the same steps as the list changes. COrderClassInfo copies one order's
' contract choice for GetExpectedLegs.
Imports System.IO
Imports System.Collections.Generic

''' <summary>
''' A trade plan on one symbol of one account: its steps, the step being worked, and when it
''' started and ended. The account, symbol and chart settings are stored beside the plan (the
''' TradePlans table's columns), not in its binary form.
''' </summary>
Public Class CTradePlan
    Implements ITradePlan

    ''' <summary>
    ''' The plan's steps in run order. A step's index is its position in this list, and conditions'
    ''' NextStep and the plan's CurrentStep refer to those positions, which is why InsertTradeStep
    ''' and RemoveTradeStep renumber them.
    ''' </summary>
    Private mcolSteps As New List(Of ITradeStep)
    ''' <summary>
    ''' Keys of the option contract choices met by GetLegID since IdentifyLegs last cleared it; a
    ''' key's position plus one is its leg ID. ToBinary does not write it, so it is rebuilt after
    ''' each load and clone.
    ''' </summary>
    Private mcolLegKeys As New List(Of String)

    Public Property TemplateTarget As ITradePlanTemplate.enuTemplateTarget Implements ITradePlan.TemplateTarget
    Public Property OptionsClass As ITradePlanTemplate.enuOptionsClass Implements ITradePlan.OptionsClass
    ''' <summary>
    ''' The settings from here through TPExchange are not written by ToBinary; FromBinary takes them
    ''' as arguments instead.
    ''' </summary>
    Public Property AccountName As String = "" Implements ITradePlan.AccountName
    Public Property Symbol As String = "" Implements ITradePlan.Symbol
    Public Property Country As String = "" Implements ITradePlan.Country
    Public Property Exchange As String = "" Implements ITradePlan.Exchange
    Public Property SymbolType As enuSymbolType = enuSymbolType.enuSymbolTypeStock Implements ITradePlan.SymbolType
    Public Property Periodicity As enuPeriodicity = enuPeriodicity.enuPeriodDaily Implements ITradePlan.Periodicity
    Public Property Compression As Short = 1 Implements ITradePlan.Compression
    Public Property TPExchange As String = "" Implements ITradePlan.TPExchange
    Public Property LongSide As Boolean = True Implements ITradePlan.LongSide
    Public Property CloseAllOnComplete As Boolean Implements ITradePlan.CloseAllOnComplete
    Public Property Started As Boolean Implements ITradePlan.Started
    Public Property StartDate As Date Implements ITradePlan.StartDate
    Public Property Completed As Boolean Implements ITradePlan.Completed
    Public Property CompletedDate As Date Implements ITradePlan.CompletedDate
    Public Property ProcessedDate As Date Implements ITradePlan.ProcessedDate
    ''' <summary>
    ''' The base for orders that give a QuantityPercent rather than a Quantity, as worked out in
    ''' OrderQuantity.
    ''' </summary>
    Public Property InitialQuantity As Single Implements ITradePlan.InitialQuantity
    ''' <summary>
    ''' An index into mcolSteps; RemoveTradeStep clamps it into range and HasOrdersToSubmit checks
    ''' it before use.
    ''' </summary>
    Public Property CurrentStep As Integer Implements ITradePlan.CurrentStep
    Public Property PreviousStep As Integer Implements ITradePlan.PreviousStep
    ''' <summary>The template the plan was made from; empty for a plan made by hand.</summary>
    Public Property TradePlanBase As String = "" Implements ITradePlan.TradePlanBase
    Public Property UpdateInDB As Boolean Implements ITradePlan.UpdateInDB
    Public Property ReProcess As Boolean Implements ITradePlan.ReProcess
    ''' <summary>
    ''' Each new plan gets its own settings objects; FromBinary and Clone replace them with new
    ''' ones.
    ''' </summary>
    Public Property OptionFinderSettings As IOptionFinderSettings = New COptionFinderSettings Implements ITradePlan.OptionFinderSettings
    Public Property OptionSearchSettings As IOptionSearchSettings = New COptionSearchSettings Implements ITradePlan.OptionSearchSettings

    Public ReadOnly Property CustomPlan As Boolean Implements ITradePlan.CustomPlan
        Get
            ' True for Nothing as well as an empty name, since String.IsNullOrEmpty accepts both.
            Return String.IsNullOrEmpty(TradePlanBase)
        End Get
    End Property

    Public ReadOnly Property Steps As List(Of ITradeStep) Implements ITradePlan.Steps
        Get
            Return mcolSteps
        End Get
    End Property

    Public ReadOnly Property LegCount As Integer Implements ITradePlan.LegCount
        Get
            ' Counts distinct LegID values over all orders, so orders on legs 0, 1, 1 and 2 give
            ' 3, and a plan with no orders gives 0. The values are whatever IdentifyLegs or
            ' CopyLegInfo last left on the orders.
            Dim colLegs As New List(Of Integer)
            For Each oOrder As ITradePlanOrder In AllOrders()
                If Not colLegs.Contains(oOrder.LegID) Then colLegs.Add(oOrder.LegID)
            Next
            Return colLegs.Count
        End Get
    End Property

    ''' <summary>Every order of the plan, step by step and condition by condition.</summary>
    Friend Function AllOrders() As List(Of ITradePlanOrder)
        ' A new list on each call, but it holds the plan's own order objects, so changes made to
        ' its items reach the plan. Its order (step, then condition, then order) is what
        ' LegOrders, FirstOrder and GetOptionFromPriorLegOrder rely on for "first" and "last".
        Dim colOrders As New List(Of ITradePlanOrder)
        For Each oStep As ITradeStep In mcolSteps
            For Each oCondition As ITradeCondition In oStep.Conditions
                colOrders.AddRange(oCondition.Orders)
            Next
        Next
        Return colOrders
    End Function

#Region "Binary"
    ''' <summary>
    ''' The plan in its stored form: header, steps, then the option finder and search settings.
    ''' </summary>
    Public Sub ToBinary(ByVal oWriter As BinaryWriter) Implements ITradePlan.ToBinary
        ' The fields are written in exactly the order FromBinary reads them; the enums go as Int16
        ' and the dates as OLE Automation doubles.
        oWriter.Write(CShort(TemplateTarget))
        oWriter.Write(CShort(OptionsClass))
        ' BinaryWriter.Write(String) does not accept Nothing, so a missing base is written as an
        ' empty string and reads back as one, which keeps CustomPlan True.
        oWriter.Write(If(TradePlanBase, ""))
        oWriter.Write(LongSide)
        oWriter.Write(CloseAllOnComplete)
        oWriter.Write(Started)
        oWriter.Write(Completed)
        oWriter.Write(StartDate.ToOADate)
        oWriter.Write(CompletedDate.ToOADate)
        oWriter.Write(CurrentStep)
        oWriter.Write(PreviousStep)
        oWriter.Write(InitialQuantity)
        ' The step count goes ahead of the steps so FromBinary knows how many step records to read
        ' before the settings begin.
        oWriter.Write(mcolSteps.Count)
        For Each oStep As ITradeStep In mcolSteps
            oStep.ToBinary(oWriter)
        Next
        ' The two settings blocks come after all the steps, and FromBinary reads them in the same
        ' order.
        OptionFinderSettings.ToBinary(oWriter)
        OptionSearchSettings.ToBinary(oWriter)
    End Sub

    ''' <summary>
    ''' The account, symbol and chart settings come from the caller; everything else is read from
    ''' the stream in ToBinary's order. colStops and oOTUtility are passed on to each step so its
    ''' conditions can rebuild their stops.
    ''' </summary>
    Public Sub FromBinary(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sTPExchange As String, ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility, ByVal oReader As BinaryReader) Implements ITradePlan.FromBinary
        Dim nCount As Integer
        Dim oStep As ITradeStep
        AccountName = sAccountName
        Symbol = sSymbol
        Country = sCountry
        Exchange = sExchange
        SymbolType = nSymbolType
        Periodicity = nPeriodicity
        Compression = nCompression
        TPExchange = sTPExchange
        ' CType does no range check on an enum, so a stored number outside the enum is kept as it
        ' is.
        TemplateTarget = CType(oReader.ReadInt16, ITradePlanTemplate.enuTemplateTarget)
        OptionsClass = CType(oReader.ReadInt16, ITradePlanTemplate.enuOptionsClass)
        TradePlanBase = oReader.ReadString
        LongSide = oReader.ReadBoolean
        CloseAllOnComplete = oReader.ReadBoolean
        Started = oReader.ReadBoolean
        Completed = oReader.ReadBoolean
        StartDate = Date.FromOADate(oReader.ReadDouble)
        CompletedDate = Date.FromOADate(oReader.ReadDouble)
        CurrentStep = oReader.ReadInt32
        PreviousStep = oReader.ReadInt32
        InitialQuantity = oReader.ReadSingle
        nCount = oReader.ReadInt32
        ' Cleared so that reading into a plan that already has steps replaces them rather than
        ' adding to them.
        mcolSteps.Clear()
        For nIndex As Integer = 0 To nCount - 1
            ' Each step record is read into a new CTradeStep, whatever ITradeStep type wrote it.
            oStep = New CTradeStep
            oStep.FromBinary(oReader, colStops, oOTUtility)
            mcolSteps.Add(oStep)
        Next
        ' Leg IDs are worked out again from the loaded orders' contract choices, which also
        ' refills mcolLegKeys; this needs all the steps to be in place first.
        IdentifyLegs()
        OptionFinderSettings = New COptionFinderSettings
        OptionFinderSettings.FromBinary(oReader)
        OptionSearchSettings = New COptionSearchSettings
        OptionSearchSettings.FromBinary(oReader)
    End Sub

    Public Function Clone(ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility) As ITradePlan Implements ITradePlan.Clone
        ' MemberwiseClone copies every property value, the account, symbol and run state included;
        ' the steps and settings are then replaced with their own clones.
        Dim oClone As CTradePlan = CType(Me.MemberwiseClone, CTradePlan)
        ' MemberwiseClone shares the lists; the clone gets its own.
        oClone.mcolSteps = New List(Of ITradeStep)
        ' A new key list, refilled by IdentifyLegs below, so numbering the clone's legs leaves
        ' this plan's keys untouched.
        oClone.mcolLegKeys = New List(Of String)
        For Each oStep As ITradeStep In mcolSteps
            oClone.Steps.Add(oStep.Clone(colStops, oOTUtility))
        Next
        oClone.OptionFinderSettings = OptionFinderSettings.Clone
        oClone.OptionSearchSettings = OptionSearchSettings.Clone
        ' The cloned orders are visited in the same order as this plan's, so they get the
        ' numbering a fresh IdentifyLegs would give this plan.
        oClone.IdentifyLegs()
        Return oClone
    End Function

    ''' <summary>0 when both plans are set up alike, step by step.</summary>
    Public Function CompareTo(ByVal oTradePlan As ITradePlan, ByVal bInvertVBAFormulae As Boolean) As Integer Implements ITradePlan.CompareTo
        ' Only the side, CloseAllOnComplete, the step count and the steps themselves are compared;
        ' the symbol, account, dates and run state are not. Boolean.CompareTo puts False before
        ' True, so a short plan compared with a long one gives -1, and a missing plan gives 1.
        Dim nResult As Integer
        If oTradePlan Is Nothing Then Return 1
        nResult = LongSide.CompareTo(oTradePlan.LongSide)
        If nResult = 0 Then nResult = CloseAllOnComplete.CompareTo(oTradePlan.CloseAllOnComplete)
        If nResult = 0 Then nResult = mcolSteps.Count.CompareTo(oTradePlan.Steps.Count)
        ' The loop stops at the first difference, and when the step counts differ nResult is
        ' already non-zero, so oTradePlan.Steps is only indexed when both plans have the same
        ' number of steps.
        For nIndex As Integer = 0 To mcolSteps.Count - 1
            If nResult <> 0 Then Exit For
            nResult = mcolSteps(nIndex).CompareTo(oTradePlan.Steps(nIndex), bInvertVBAFormulae)
        Next
        Return nResult
    End Function
#End Region

#Region "Steps"
    Public Sub AddTradeStep(ByVal oTradeStep As ITradeStep) Implements ITradePlan.AddTradeStep
        ' Appends without touching any NextStep, CurrentStep or leg ID; the new step's orders keep
        ' the LegID they carry until IdentifyLegs runs.
        mcolSteps.Add(oTradeStep)
    End Sub

    ''' <summary>Inserts a step; the conditions that went to later steps follow them.</summary>
    Public Sub InsertTradeStep(ByVal nIndex As Integer, ByVal oNewStep As ITradeStep) Implements ITradePlan.InsertTradeStep
        ' Every condition pointing at nIndex or later is moved up by one before the insert, so it
        ' still reaches the same step once that step shifts. A NextStep of 0 is never moved, since
        ' RemoveTradeStep uses 0 for ending the plan. Inserting at 2 into four steps turns
        ' NextStep 3 into 4 and leaves NextStep 1 alone.
        For Each oStep As ITradeStep In mcolSteps
            For Each oCondition As ITradeCondition In oStep.Conditions
                If oCondition.NextStep > 0 AndAlso oCondition.NextStep >= nIndex Then oCondition.NextStep += 1
            Next
        Next
        ' The new step goes in after the renumbering, so its own conditions' NextStep values are
        ' kept as they were given.
        mcolSteps.Insert(nIndex, oNewStep)
        ' A started plan's CurrentStep follows the step it was on; an unstarted plan keeps the
        ' same index, so it still begins at step 0.
        If CurrentStep >= nIndex AndAlso Started Then CurrentStep += 1
    End Sub

    ''' <summary>Removes a step; conditions that went to it end the plan instead.</summary>
    Public Sub RemoveTradeStep(ByVal nIndex As Integer) Implements ITradePlan.RemoveTradeStep
        ' The step is removed first, then conditions that went to it are set to 0 and those going
        ' further drop by one. Removing step 2 of five turns NextStep 2 into 0, 4 into 3, and
        ' leaves 1 alone.
        mcolSteps.RemoveAt(nIndex)
        For Each oStep As ITradeStep In mcolSteps
            For Each oCondition As ITradeCondition In oStep.Conditions
                If oCondition.NextStep = nIndex Then
                    oCondition.NextStep = 0
                ElseIf oCondition.NextStep > nIndex Then
                    oCondition.NextStep -= 1
                End If
            Next
        Next
        ' A CurrentStep past the removed step moves down with its step; one that was on the
        ' removed step keeps its index and so lands on the step that followed.
        If CurrentStep > nIndex Then CurrentStep -= 1
        ' Keeps CurrentStep inside the list: with three steps, CurrentStep 2 and step 2 removed, 2
        ' is not less than the new count of 2, so it becomes 1. An empty plan gives 0.
        If CurrentStep >= mcolSteps.Count Then CurrentStep = Math.Max(mcolSteps.Count - 1, 0)
    End Sub

    Public Sub UpdateNextStep(ByVal nStepIndex As Integer, ByVal nConditionIndex As Integer, ByVal nNextStep As Integer) Implements ITradePlan.UpdateNextStep
        ' Sets the value with no range check; Validate later reports a NextStep beyond the last
        ' step as enuNextStepError.
        mcolSteps(nStepIndex).Conditions(nConditionIndex).NextStep = nNextStep
    End Sub

    ''' <summary>How many conditions go on to the given step.</summary>
    Public Function GetReferenceCount(ByVal nNextStep As Integer) As Integer Implements ITradePlan.GetReferenceCount
        ' Counts across every step, the target step's own conditions included. Asking for 0 also
        ' counts the conditions that end the plan, since RemoveTradeStep sets those to 0.
        Dim nCount As Integer
        For Each oStep As ITradeStep In mcolSteps
            For Each oCondition As ITradeCondition In oStep.Conditions
                If oCondition.NextStep = nNextStep Then nCount += 1
            Next
        Next
        Return nCount
    End Function

    Public Function GetStepSummary(ByVal nStep As Integer) As String Implements ITradePlan.GetStepSummary
        Dim asText As New List(Of String)
        ' A step outside the plan gives an empty summary rather than an error.
        If nStep < 0 OrElse nStep >= mcolSteps.Count Then Return ""
        For Each oCondition As ITradeCondition In mcolSteps(nStep).Conditions
            Dim sText As String = oCondition.ConditionSummary
            Dim sOrders As String = oCondition.OrdersSummary(Started, InitialQuantity, Nothing, -1, True)
            ' A condition's text and its orders' text are joined with ": ", and either is left out
            ' when empty; the conditions are then joined with "; ", giving for example "A: B; C".
            If sOrders.Length > 0 Then sText = If(sText.Length > 0, sText & ": ", "") & sOrders
            asText.Add(sText)
        Next
        Return String.Join("; ", asText)
    End Function

    ''' <summary>Forgets what was sent, met and filled, so the plan can run from its first step.</summary>
    Public Sub Clean() Implements ITradePlan.Clean
        ' Each step clears its own state first; the plan's run state is then reset and both dates
        ' go back to Date's default. InitialQuantity, leg IDs and the steps themselves are kept.
        For Each oStep As ITradeStep In mcolSteps
            oStep.Clean()
        Next
        Started = False
        Completed = False
        StartDate = Nothing
        CompletedDate = Nothing
        CurrentStep = 0
        PreviousStep = 0
    End Sub
#End Region

#Region "Legs"
    ''' <summary>
    ''' Numbers the legs: the underlyer's orders are leg 0; option orders on the same contract
    ''' choice (class, roll, expiration, moneyness) share one leg each.
    ''' </summary>
    Public Sub IdentifyLegs() Implements ITradePlan.IdentifyLegs
        ' Clearing first starts numbering again from 1 in order of first appearance: option orders
        ' on choices A, B, A and one stock order get legs 1, 2, 1 and 0.
        mcolLegKeys.Clear()
        For Each oOrder As ITradePlanOrder In AllOrders()
            oOrder.LegID = GetLegID(oOrder)
        Next
    End Sub

    Public Function GetLegID(ByVal oTPOrder As ITradePlanOrder) As Integer Implements ITradePlan.GetLegID
        Dim sKey As String
        ' Stock or future orders always belong to the underlyer's leg 0 and add no key.
        If oTPOrder.OrderClass = IOrder.enuOrderClass.enuStockFuture Then Return UnderlyerLegID()
        ' The key joins the class, roll, expiration, ITM flag, offset kind and offset amount with
        ' ";", and orders that agree on all six share a leg. UseWeeklyOptions is not part of the
        ' key, although CopyLegInfo copies it.
        sKey = CInt(oTPOrder.OrderClass) & ";" & oTPOrder.OptionRoll & ";" & oTPOrder.OptionExpiration & ";" & oTPOrder.OptionITM & ";" & CInt(oTPOrder.OptionOffset) & ";" & oTPOrder.OptionOffsetAmount
        ' New keys are appended, so an order seen later never changes the ID of a key already in
        ' the list; IndexOf counts from 0, so adding 1 keeps option legs clear of the underlyer's
        ' 0.
        If Not mcolLegKeys.Contains(sKey) Then mcolLegKeys.Add(sKey)
        Return mcolLegKeys.IndexOf(sKey) + 1
    End Function

    Public Function UnderlyerLegID() As Integer Implements ITradePlan.UnderlyerLegID
        Return 0
    End Function

    Public Function LegOrders(ByVal nLegID As Integer, ByVal bAll As Boolean, ByVal bSubmitted As Boolean, ByVal bExecuted As Boolean) As List(Of ITradePlanOrder) Implements ITradePlan.LegOrders
        ' With bAll every order of the leg is kept; otherwise an order is kept when it is
        ' submitted and bSubmitted is set, or filled and bExecuted is set. So (False, False, True)
        ' gives the leg's filled orders in plan order.
        Return AllOrders().FindAll(Function(o) o.LegID = nLegID AndAlso (bAll OrElse (bSubmitted AndAlso o.OrderSubmitted) OrElse (bExecuted AndAlso o.OrderFilled)))
    End Function

    Public Function FirstOrder(ByVal nLegID As Integer, ByRef nStepIndex As Integer, ByRef nConditionIndex As Integer, ByRef nOrderIndex As Integer) As ITradePlanOrder Implements ITradePlan.FirstOrder
        ' Searches step by step, condition by condition, order by order, and the first match wins;
        ' when no order has the leg all three indexes come back as -1 along with Nothing.
        For nStep As Integer = 0 To mcolSteps.Count - 1
            For nCondition As Integer = 0 To mcolSteps(nStep).Conditions.Count - 1
                Dim colOrders As List(Of ITradePlanOrder) = mcolSteps(nStep).Conditions(nCondition).Orders
                For nOrder As Integer = 0 To colOrders.Count - 1
                    If colOrders(nOrder).LegID = nLegID Then
                        nStepIndex = nStep : nConditionIndex = nCondition : nOrderIndex = nOrder
                        Return colOrders(nOrder)
                    End If
                Next
            Next
        Next
        nStepIndex = -1 : nConditionIndex = -1 : nOrderIndex = -1
        Return Nothing
    End Function

    Public Function FirstOrderInLeg(ByVal nStep As Integer, ByVal nCondition As Integer, ByVal nOrder As Integer) As Boolean Implements ITradePlan.FirstOrderInLeg
        Dim nFirstStep, nFirstCondition, nFirstOrder As Integer
        ' Positions outside the plan make the list indexing throw; the order is the leg's first
        ' when FirstOrder finds it at these same three positions.
        Dim oOrder As ITradePlanOrder = mcolSteps(nStep).Conditions(nCondition).Orders(nOrder)
        FirstOrder(oOrder.LegID, nFirstStep, nFirstCondition, nFirstOrder)
        Return nFirstStep = nStep AndAlso nFirstCondition = nCondition AndAlso nFirstOrder = nOrder
    End Function

    ''' <summary>The legs that the given step's orders trade, each with its contract choice.</summary>
    Public Function GetExpectedLegs(ByVal nStep As Integer, ByVal oDP As CNSDPBase, ByVal nRec As Integer) As Dictionary(Of Integer, IOrderClassInfo) Implements ITradePlan.GetExpectedLegs
        ' Gives one entry per leg, built from that leg's first order in the step. The contract
        ' comes from the leg's last submitted or filled order with one, else from that order's
        ' own. A step outside the plan gives an empty dictionary.
        Dim colLegs As New Dictionary(Of Integer, IOrderClassInfo)
        If nStep < 0 OrElse nStep >= mcolSteps.Count Then Return colLegs
        For Each oCondition As ITradeCondition In mcolSteps(nStep).Conditions
            For Each oOrder As ITradePlanOrder In oCondition.Orders
                If Not colLegs.ContainsKey(oOrder.LegID) Then
                    colLegs.Add(oOrder.LegID, New COrderClassInfo(oOrder, GetOptionFromPriorLegOrder(oOrder.LegID)))
                End If
            Next
        Next
        Return colLegs
    End Function

    ''' <summary>The position a leg holds once the orders of the steps before the given one are filled.</summary>
    Public Function GetExpectedLegQuantity(ByVal nLegID As Integer, ByVal nStep As Integer) As Single Implements ITradePlan.GetExpectedLegQuantity
        Dim fQuantity As Single
        ' Only steps before nStep count, so nStep 2 sums steps 0 and 1, and Math.Min stops a large
        ' nStep from running past the list. A filled buy of 100 in step 0 and a filled sell of 40
        ' in step 1 give 60; orders that are not filled add nothing.
        For nIndex As Integer = 0 To Math.Min(nStep, mcolSteps.Count) - 1
            For Each oCondition As ITradeCondition In mcolSteps(nIndex).Conditions
                For Each oOrder As ITradePlanOrder In oCondition.LegOrders(nLegID)
                    If oOrder.OrderFilled Then fQuantity += If(CTradePlanUtils.IsBuy(oOrder.OrderAction), 1, -1) * OrderQuantity(oOrder)
                Next
            Next
        Next
        Return fQuantity
    End Function

    ''' <summary>An order's share count: its own, or its percent of the plan's initial quantity.</summary>
    Friend Function OrderQuantity(ByVal oOrder As ITradePlanOrder) As Single
        ' A positive quantity of its own wins; otherwise the percent of InitialQuantity is rounded
        ' with Math.Round's default round-half-to-even. InitialQuantity 250 at 30% gives 75, and
        ' at 33% gives 82.5, which rounds to 82.
        If oOrder.Quantity > 0 Then Return oOrder.Quantity
        Return CSng(Math.Round(InitialQuantity * oOrder.QuantityPercent / 100.0F))
    End Function

    Public Function GetOptionFromPriorLegOrder(ByVal nLegID As Integer) As IOption Implements ITradePlan.GetOptionFromPriorLegOrder
        Dim oOption As IOption = Nothing
        ' Later orders in plan order overwrite earlier ones, so the last submitted or filled order
        ' carrying a contract wins; Nothing when none carries one.
        For Each oOrder As ITradePlanOrder In LegOrders(nLegID, False, True, True)
            If oOrder.OptionContract IsNot Nothing Then oOption = oOrder.OptionContract
        Next
        Return oOption
    End Function

    Public Function LastExecutedOrder(ByVal nLegID As Integer) As ITradePlanOrder Implements ITradePlan.LastExecutedOrder
        Dim oLast As ITradePlanOrder = Nothing
        For Each oOrder As ITradePlanOrder In LegOrders(nLegID, False, False, True)
            ' Only filled orders are looked at, and the >= lets the later order in plan order win
            ' when two have the same DateExecuted.
            If oLast Is Nothing OrElse oOrder.DateExecuted >= oLast.DateExecuted Then oLast = oOrder
        Next
        Return oLast
    End Function

    ''' <summary>The last fill price of the leg, else the close of the given bar.</summary>
    Public Function GetRecentOrderLevel(ByVal nLegID As Integer, ByVal oDP As CNSDPBase, ByVal nEndRec As Integer) As Double Implements ITradePlan.GetRecentOrderLevel
        Dim oOrder As ITradePlanOrder = LastExecutedOrder(nLegID)
        ' An ExecutedPrice of 0 counts as no price. The fallback is the close of bar nEndRec when
        ' that bar is within the data, and 0 when neither is available.
        If oOrder IsNot Nothing AndAlso oOrder.ExecutedPrice <> 0 Then Return oOrder.ExecutedPrice
        If oDP IsNot Nothing AndAlso nEndRec >= 0 AndAlso nEndRec < oDP.NumRec Then Return oDP.Close(nEndRec)
        Return 0
    End Function

    Public Sub SetOptionContractForLeg(ByVal oOption As IOption, ByVal nLegID As Integer) Implements ITradePlan.SetOptionContractForLeg
        For Each oOrder As ITradePlanOrder In LegOrders(nLegID, True, False, False)
            ' Submitted orders keep the contract they were sent with; only the leg's unsubmitted
            ' orders take the new one.
            If Not oOrder.OrderSubmitted Then oOrder.OptionContract = oOption
        Next
    End Sub

    Public Sub CopyLegInfo(ByVal oTPOrderSource As ITradePlanOrder) Implements ITradePlan.CopyLegInfo
        ' Copies the contract choice from the source to every other order of its leg, submitted
        ' ones included. LegID itself is not changed here.
        For Each oOrder As ITradePlanOrder In LegOrders(oTPOrderSource.LegID, True, False, False)
            If oOrder IsNot oTPOrderSource Then
                oOrder.OrderClass = oTPOrderSource.OrderClass
                oOrder.OptionRoll = oTPOrderSource.OptionRoll
                oOrder.OptionExpiration = oTPOrderSource.OptionExpiration
                oOrder.OptionITM = oTPOrderSource.OptionITM
                oOrder.OptionOffset = oTPOrderSource.OptionOffset
                oOrder.OptionOffsetAmount = oTPOrderSource.OptionOffsetAmount
                oOrder.UseWeeklyOptions = oTPOrderSource.UseWeeklyOptions
            End If
        Next
    End Sub

    ''' <summary>Scales the orders on a spread's second symbol by the pair's weight (a spread's ratio).</summary>
    Public Sub ApplySpreadRatio(ByVal fRatio As Single) Implements ITradePlan.ApplySpreadRatio
        For Each oOrder As ITradePlanOrder In AllOrders()
            ' Only unsubmitted orders on enuSpreadB are scaled, and both the quantity and the
            ' percent are, so OrderQuantity gives a scaled result either way. A ratio of 1.5 turns
            ' 200 into 300, and each call scales again.
            If oOrder.OrderClass = IOrder.enuOrderClass.enuSpreadB AndAlso Not oOrder.OrderSubmitted Then
                oOrder.Quantity *= fRatio
                oOrder.QuantityPercent *= fRatio
            End If
        Next
    End Sub

    ''' <summary>Gives unsubmitted option orders the contract for their leg.</summary>
    Public Sub ExtendPlan(ByVal oOrderSupport As IOrderSupport, ByVal oDP As CNSDPBase, ByVal bPopulateOrder As Boolean, ByVal oOption As IOption) Implements ITradePlan.ExtendPlan
        ' Does nothing without bPopulateOrder and an option. Otherwise every unsubmitted non-stock
        ' order without a contract gets this same oOption, whatever its leg.
        If Not bPopulateOrder OrElse oOption Is Nothing Then Exit Sub
        For Each oOrder As ITradePlanOrder In AllOrders()
            If oOrder.OrderClass <> IOrder.enuOrderClass.enuStockFuture AndAlso Not oOrder.OrderSubmitted AndAlso oOrder.OptionContract Is Nothing Then
                oOrder.OptionContract = oOption
            End If
        Next
    End Sub
#End Region

#Region "Direction"
    ''' <summary>Makes a long plan short or the other way round: buys become short sales and sells covers.</summary>
    Public Sub SetPlanDirection(ByVal nAction As IOrder.enuOrderAction) Implements ITradePlan.SetPlanDirection
        ' Nothing changes when the plan is already on the asked-for side; otherwise every order is
        ' turned round, submitted and filled ones included, and only then does LongSide change.
        Dim bLong As Boolean = CTradePlanUtils.IsBuy(nAction)
        If bLong = LongSide Then Exit Sub
        For Each oOrder As ITradePlanOrder In AllOrders()
            oOrder.OrderAction = Opposite(oOrder.OrderAction)
        Next
        LongSide = bLong
    End Sub

    Public Sub SetLegDirection(ByVal nAction As IOrder.enuOrderAction, ByVal nStep As Integer, ByVal nCondition As Integer, ByVal nOrder As Integer) Implements ITradePlan.SetLegDirection
        Dim oFirst As ITradePlanOrder = mcolSteps(nStep).Conditions(nCondition).Orders(nOrder)
        ' The chosen order's side is compared with nAction; when they differ, every order of that
        ' order's leg is turned round. LongSide is not changed.
        If CTradePlanUtils.IsBuy(oFirst.OrderAction) = CTradePlanUtils.IsBuy(nAction) Then Exit Sub
        For Each oOrder As ITradePlanOrder In LegOrders(oFirst.LegID, True, False, False)
            oOrder.OrderAction = Opposite(oOrder.OrderAction)
        Next
    End Sub

    Friend Shared Function Opposite(ByVal nAction As IOrder.enuOrderAction) As IOrder.enuOrderAction
        ' Pairs buy with sell short and sell with cover; any other action is returned as it is.
        ' Applying it twice gives back the action it started from.
        Select Case nAction
            Case IOrder.enuOrderAction.enuBuy : Return IOrder.enuOrderAction.enuSellShort
            Case IOrder.enuOrderAction.enuSellShort : Return IOrder.enuOrderAction.enuBuy
            Case IOrder.enuOrderAction.enuSell : Return IOrder.enuOrderAction.enuCover
            Case IOrder.enuOrderAction.enuCover : Return IOrder.enuOrderAction.enuSell
        End Select
        Return nAction
    End Function

    ''' <summary>Script rules are not run by this engine, so there is nothing to turn round.</summary>
    Public Sub InvertVBA() Implements ITradePlan.InvertVBA
    End Sub
#End Region

#Region "Checks"
    ''' <summary>Makes again the stops that are only known by name; False when one is missing.</summary>
    Public Function EnsureConditions(ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility) As Boolean Implements ITradePlan.EnsureConditions
        Dim bAll As Boolean = True
        For Each oStep As ITradeStep In mcolSteps
            For Each oCondition As ITradeCondition In oStep.Conditions
                ' Only stop conditions that are not order conditions and have no stop object are
                ' rebuilt.
                If oCondition.VirtualType = ITradeCondition.enuVirtualType.enuStop AndAlso oCondition.ConditionType <> ITradeCondition.enuConditionType.enuOrder AndAlso oCondition.Stop Is Nothing Then
                    Dim sName As String = oCondition.StopInfo.sName
                    If colStops IsNot Nothing AndAlso oOTUtility IsNot Nothing AndAlso sName IsNot Nothing AndAlso colStops.ContainsKey(sName) Then
                        Dim tInfo As ITradeCondition.TypeStopInfo = oCondition.StopInfo
                        ' The stop is made from the text stored under the condition's saved name,
                        ' and the saved parameter values are copied in before RefreshStopInfo
                        ' runs.
                        oCondition.Stop = oOTUtility.CreateStop(CStr(colStops(sName)))
                        If oCondition.Stop IsNot Nothing Then
                            ' Runs to the smaller of the saved count and the new stop's count, so
                            ' neither more values than the stop takes nor more parameters than
                            ' were saved are touched.
                            For nIndex As Integer = 0 To Math.Min(tInfo.nNumParams, oCondition.Stop.NumParameters) - 1
                                oCondition.Stop.ParameterValue(nIndex) = tInfo.afParamValues(nIndex)
                            Next
                            oCondition.RefreshStopInfo()
                        End If
                    End If
                    ' A stop that could not be made turns the result False, but the loop goes on,
                    ' so every other missing stop is still tried.
                    bAll = bAll AndAlso oCondition.Stop IsNot Nothing
                End If
            Next
        Next
        Return bAll
    End Function

    Public Function Validate(ByVal oOrderSupport As IOrderSupport, ByRef bOptionOrderWarning As Boolean, ByRef nError As ITradePlan.enuValidationError, ByRef sError As String) As Boolean Implements ITradePlan.Validate
        ' The first failure wins and returns its code and text: an empty plan first, then each
        ' step's conditions in order, then a step with none. bOptionOrderWarning is only ever set
        ' to True here, so it keeps the caller's value when no option order is met.
        If mcolSteps.Count = 0 Then
            nError = ITradePlan.enuValidationError.enuNoStepsError
            sError = TL("The trade plan has no steps.")
            Return False
        End If
        For nStep As Integer = 0 To mcolSteps.Count - 1
            For nCondition As Integer = 0 To mcolSteps(nStep).Conditions.Count - 1
                If Not ValidateCondition(SymbolType, nStep, nCondition, oOrderSupport, bOptionOrderWarning, nError, sError) Then Return False
            Next
            ' Checked after the conditions loop, which does nothing for an empty step, so an empty
            ' step is reported here.
            If mcolSteps(nStep).Conditions.Count = 0 Then
                nError = ITradePlan.enuValidationError.enuConditionError
                sError = TL("Step %1 has no conditions.", CStr(nStep + 1))
                Return False
            End If
        Next
        nError = ITradePlan.enuValidationError.enuNoError
        Return True
    End Function

    Public Function ValidateCondition(ByVal nUnderlyerSymbolType As enuSymbolType, ByVal nStepIndex As Integer, ByVal nConditionIndex As Integer, ByVal oOrderSupport As IOrderSupport, ByRef bOptionOrderWarning As Boolean, ByRef nError As ITradePlan.enuValidationError, ByRef sError As String) As Boolean Implements ITradePlan.ValidateCondition
        Dim oCondition As ITradeCondition = mcolSteps(nStepIndex).Conditions(nConditionIndex)
        ' The condition's own check fills sError; on failure a NextStep past the last step becomes
        ' enuNextStepError and anything else enuConditionError.
        If Not oCondition.ValidateCondition(nStepIndex, nConditionIndex, mcolSteps.Count, CustomPlan, sError) Then
            nError = If(oCondition.NextStep >= mcolSteps.Count, ITradePlan.enuValidationError.enuNextStepError, ITradePlan.enuValidationError.enuConditionError)
            Return False
        End If
        For Each oOrder As ITradePlanOrder In oCondition.Orders
            ' Stock and future orders are checked as the underlyer's symbol type and every other
            ' class as an option; with no oOrderSupport the broker check is skipped.
            Dim nType As enuSymbolType = If(oOrder.OrderClass = IOrder.enuOrderClass.enuStockFuture, nUnderlyerSymbolType, enuSymbolType.enuSymbolTypeOption)
            If nType = enuSymbolType.enuSymbolTypeOption Then bOptionOrderWarning = True
            If oOrderSupport IsNot Nothing AndAlso Not oOrderSupport.IsOrderTypeSupported(nType, oOrder.OrderType) Then
                nError = ITradePlan.enuValidationError.enuOrderError
                sError = TL("Step %1: the broker does not take %2 orders.", CStr(nStepIndex + 1), COrderUtils.OrderTypeToString(oOrder.OrderType))
                Return False
            End If
        Next
        Return True
    End Function

    Public Function ValidateForExecution(ByVal oOrderSupport As IOrderSupport, ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal nMode As enuMode, ByVal bValidateQuantity As Boolean, ByRef nError As ITradePlan.enuValidationError, ByRef sError As String) As Boolean Implements ITradePlan.ValidateForExecution
        Dim bWarning As Boolean
        If Not Validate(oOrderSupport, bWarning, nError, sError) Then Return False
        ' Fails only when InitialQuantity is not positive and some order has no positive quantity
        ' of its own, because such an order's percent would then come to nothing. InitialQuantity
        ' 0 with one 100-share order and one percent order fails.
        If bValidateQuantity AndAlso InitialQuantity <= 0 AndAlso AllOrders().Exists(Function(o) o.Quantity <= 0) Then
            nError = ITradePlan.enuValidationError.enuTradePlanError
            sError = TL("The trade plan has no quantity.")
            Return False
        End If
        ' Needs only a data source holding at least one record.
        If Not ValidateCurrentData(oDP, Nothing) Then
            nError = ITradePlan.enuValidationError.enuTradePlanError
            sError = TL("No data is available for '%1'.", Symbol)
            Return False
        End If
        Return True
    End Function

    Public Function ValidateCurrentData(ByVal oDP As CNSDPBase, ByVal oOTUtility As IOTUtility) As Boolean Implements ITradePlan.ValidateCurrentData
        Return oDP IsNot Nothing AndAlso oDP.NumRec > 0
    End Function

    Public Function ValidateCurrentData(ByVal oDP As CNSDPBase, ByVal oOTUtility As IOTUtility, ByVal oCondition As ITradeCondition) As Boolean Implements ITradePlan.ValidateCurrentData
        ' Conditions that do not need current data pass without any; a missing condition falls
        ' through to the plain data check.
        If oCondition IsNot Nothing AndAlso Not oCondition.NeedsCurrentData Then Return True
        Return ValidateCurrentData(oDP, oOTUtility)
    End Function

    Public Function IsBeingAdjusted() As Boolean Implements ITradePlan.IsBeingAdjusted
        For Each oStep As ITradeStep In mcolSteps
            For Each oCondition As ITradeCondition In oStep.Conditions
                ' True as soon as any condition, or any order under one, is flagged Adjusting.
                If oCondition.Adjusting OrElse oCondition.Orders.Exists(Function(o) o.Adjusting) Then Return True
            Next
        Next
        Return False
    End Function

    ''' <summary>The plan's quantity: the first entry order's own, else the one given.</summary>
    Public Function DetermineInitialQuantity(ByVal fNewQuantity As Single) As Single Implements ITradePlan.DetermineInitialQuantity
        ' Only the first stock or future entry order in plan order counts; if its quantity is not
        ' positive, fNewQuantity is returned without looking further.
        For Each oOrder As ITradePlanOrder In AllOrders()
            If oOrder.OrderClass = IOrder.enuOrderClass.enuStockFuture AndAlso (oOrder.OrderAction = IOrder.enuOrderAction.enuBuy OrElse oOrder.OrderAction = IOrder.enuOrderAction.enuSellShort) Then
                If oOrder.Quantity > 0 Then Return oOrder.Quantity
                Exit For
            End If
        Next
        Return fNewQuantity
    End Function

    Public Function HasOptionOrders() As Boolean Implements ITradePlan.HasOptionOrders
        ' Every class other than stock or future counts, spread classes included.
        Return AllOrders().Exists(Function(o) o.OrderClass <> IOrder.enuOrderClass.enuStockFuture)
    End Function

    Public Function HasOrdersToSubmit() As Boolean Implements ITradePlan.HasOrdersToSubmit
        ' Nothing is due when the plan is completed or CurrentStep is outside the steps; otherwise
        ' any unsubmitted order in the current step's conditions counts.
        If Completed OrElse CurrentStep < 0 OrElse CurrentStep >= mcolSteps.Count Then Return False
        For Each oCondition As ITradeCondition In mcolSteps(CurrentStep).Conditions
            If oCondition.Orders.Exists(Function(o) Not o.OrderSubmitted) Then Return True
        Next
        Return False
    End Function
#End Region

    ''' <summary>What a chart shows of the plan: its steps, orders and where it stands.</summary>
    Public Function GetStateInfo(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal colPositions As List(Of CPositionInfo), ByVal bEditMode As Boolean, ByVal fAdjusterValue As Single, ByVal nCurrentStep As Integer, ByVal nCurrentCondition As Integer, ByVal nEndRec As Integer, ByVal dEndDate As DateTime, ByVal dLastClose As Double) As ITradePlan.TypeTradePlanState Implements ITradePlan.GetStateInfo
        Dim tState As ITradePlan.TypeTradePlanState
        Dim tOrder As ITradePlan.TypeTradePlanStateOrder
        tState.tSymbolInfo.sSymbol = Symbol
        tState.tSymbolInfo.sCountry = Country
        tState.tSymbolInfo.sExchange = Exchange
        tState.tSymbolInfo.nSymbolType = SymbolType
        tState.nPeriodicity = Periodicity
        tState.nCompression = Compression
        tState.bLong = LongSide
        ' bInPosition and bActive are both set from started and not yet completed.
        tState.bInPosition = Started AndAlso Not Completed
        tState.bCompleted = Completed
        tState.bActive = Started AndAlso Not Completed
        tState.bEditMode = bEditMode
        tState.sTPExchange = TPExchange
        tState.sAccountName = AccountName
        tState.nCurrentStep = CurrentStep
        tState.colPositions = colPositions
        ' The entry level is the underlyer leg's last fill price, falling back to the close of bar
        ' nEndRec as in GetRecentOrderLevel.
        tState.fEntryLevel = CSng(GetRecentOrderLevel(UnderlyerLegID, oDP, nEndRec))
        tState.fUnderlyerLevel = CSng(dLastClose)
        tState.bCurveLabelsPercent = OptionFinderSettings.CurveLabelsPercent
        tState.bCurveLabelsPoints = OptionFinderSettings.CurveLabelsPoints
        tState.bCurveLabelsTotalGain = OptionFinderSettings.CurveLabelsTotalGain
        tState.nOptionLabelJustify = OptionFinderSettings.OptionLabelJustify
        ' One step record per step, then one record per order carrying its step, condition and
        ' order indexes so a chart mark can be traced back to its order; only buys and short sales
        ' are marked as entries.
        For nStep As Integer = 0 To mcolSteps.Count - 1
            tState.AddStepRecord(nEndRec)
            For nCondition As Integer = 0 To mcolSteps(nStep).Conditions.Count - 1
                Dim colOrders As List(Of ITradePlanOrder) = mcolSteps(nStep).Conditions(nCondition).Orders
                For nOrder As Integer = 0 To colOrders.Count - 1
                    tOrder = New ITradePlan.TypeTradePlanStateOrder
                    tOrder.sAbbreviation = COrderUtils.OrderActionToString(colOrders(nOrder).OrderAction)
                    tOrder.nOrderType = colOrders(nOrder).OrderType
                    tOrder.nStepIndex = nStep
                    tOrder.nConditionIndex = nCondition
                    tOrder.nOrderIndex = nOrder
                    tOrder.fStopLevel = CSng(colOrders(nOrder).SubmittedStopPrice)
                    tOrder.fLimitLevel = CSng(colOrders(nOrder).SubmittedPrice)
                    tOrder.bSubmitted = colOrders(nOrder).OrderSubmitted
                    tOrder.bFilled = colOrders(nOrder).OrderFilled
                    tOrder.bEntry = colOrders(nOrder).OrderAction = IOrder.enuOrderAction.enuBuy OrElse colOrders(nOrder).OrderAction = IOrder.enuOrderAction.enuSellShort
                    tState.AddOrder(tOrder)
                Next
            Next
        Next
        Return tState
    End Function

End Class

''' <summary>A leg of a plan as the option finder sees it.</summary>
Friend Class COrderClassInfo
    Implements IOrderClassInfo

    ''' <summary>
    ''' A given option wins over the order's own contract; IsLeg is False only for stock and future
    ''' orders.
    ''' </summary>
    Friend Sub New(ByVal oOrder As ITradePlanOrder, ByVal oOption As IOption)
        LegID = oOrder.LegID
        OrderClass = oOrder.OrderClass
        OptionExpiration = oOrder.OptionExpiration
        OptionITM = oOrder.OptionITM
        OptionOffsetAmount = oOrder.OptionOffsetAmount
        OptionRoll = oOrder.OptionRoll
        OptionContract = If(oOption, oOrder.OptionContract)
        QuantityPercent = oOrder.QuantityPercent
        IsLong = CTradePlanUtils.IsBuy(oOrder.OrderAction)
        IsLeg = oOrder.OrderClass <> IOrder.enuOrderClass.enuStockFuture
    End Sub

    Public Property LegID As Integer Implements IOrderClassInfo.LegID
    Public Property OrderClass As IOrder.enuOrderClass Implements IOrderClassInfo.OrderClass
    Public Property OptionExpiration As Integer Implements IOrderClassInfo.OptionExpiration
    Public Property OptionITM As Boolean Implements IOrderClassInfo.OptionITM
    Public Property OptionOffsetAmount As Single Implements IOrderClassInfo.OptionOffsetAmount
    Public Property OptionRoll As Integer Implements IOrderClassInfo.OptionRoll
    Public Property OptionContract As IOption Implements IOrderClassInfo.OptionContract
    Public Property QuantityPercent As Single Implements IOrderClassInfo.QuantityPercent
    Public Property IsLong As Boolean Implements IOrderClassInfo.IsLong
    Public Property IsLeg As Boolean Implements IOrderClassInfo.IsLeg
End Class
