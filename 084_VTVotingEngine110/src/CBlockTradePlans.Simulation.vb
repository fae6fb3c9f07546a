Option Strict On

Imports System.Collections.Generic
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' The members of the trade-plan simulation that CBlockTradePlans calls and lacked: the tests of
''' the current step's conditions (ProcessConditions), the execution of the chosen condition's
''' orders, the open positions handed to the stops, the per-exit return statistics ApplyPlan
''' weighs into a plan's return, the order statistics after all plans ran, and the two plot
''' helpers of the fulcrum lines.
'''
''' The model: a step's virtual conditions (stop or VBA rule) are tested from the step's start bar;
''' its order conditions place their orders on the start bar, and each order is tried on every
''' later bar at the levels COrderUtils works out from the order's offsets, filling at the price
''' COrderUtils.GetFillPrice gives for that bar. The chosen condition's orders then fill on its bar
''' (after a virtual condition, market orders fill at the triggered level, inside the bar's range).
''' Orders on option legs need an option contract and are not filled here; virtual conditions on
''' an indicator or a system are not tested (their rule is run as VBA when compiled).
''' </summary>
Partial Public Class CBlockTradePlans

#Region " Conditions "

    ''' <summary>
    ''' The virtual (or virtual and order) condition of the current step that triggers first at or
    ''' after the step's start bar, with its bar, exit code and level in oData; Nothing when none
    ''' triggers before the last bar.
    ''' </summary>
    Private Function TestVirtualConditions(ByVal oData As CTradePlanData) As ITradeCondition
        Dim oBest As ITradeCondition = Nothing
        Dim nBestRec As Integer = Integer.MaxValue
        Dim nCond As Integer = -1

        For Each oCondition As ITradeCondition In oData.oCurrentStep.Conditions
            nCond += 1
            If oCondition.ConditionType <> ITradeCondition.enuConditionType.enuVirtual AndAlso _
               oCondition.ConditionType <> ITradeCondition.enuConditionType.enuBoth Then Continue For

            Dim nExitRec As Integer = -1
            Dim nExitCode As Integer = 0
            Dim dLevel As Double = 0
            Dim bHit As Boolean = False

            Select Case oCondition.VirtualType
                Case ITradeCondition.enuVirtualType.enuStop
                    If oCondition.Stop Is Nothing Then Continue For
                    Dim dNextLevel As Double
                    Dim bActive As Boolean
                    Dim fThreshold As Single
                    Dim bDirection As Boolean = oData.bDirection
                    bHit = oCondition.TestStop(oData.oDP, goIndiLib, oData.oTradePlan.LongSide, oData.nStartRec, _
                                               RecentOrderLevel(oData), oData.anLongScore, oData.anShortScore, _
                                               oData.aoPositions, nExitRec, dLevel, dNextLevel, bActive, fThreshold, _
                                               nExitCode, bDirection)
                    If bHit Then oData.bDirection = bDirection

                Case ITradeCondition.enuVirtualType.enuVBA
                    bHit = oCondition.TestVBA_Strategy(oData.sStrategyName, oData.sUniqueID, oData.oDP, goIndiLib, _
                                                       oData.oTradePlan.CurrentStep, nCond, oData.nStartRec, _
                                                       oData.anLongScore, oData.anShortScore, nExitRec)
                    If bHit AndAlso nExitRec >= 0 AndAlso nExitRec < oData.oDP.NumRec Then dLevel = oData.oDP.Close(nExitRec)

                Case Else
                    Continue For
            End Select

            If Not bHit Then Continue For
            If nExitRec < oData.nStartRec OrElse nExitRec > oData.nEndRec Then Continue For

            ' The earliest trigger wins; on the same bar the first condition listed.
            If nExitRec < nBestRec Then
                nBestRec = nExitRec
                oBest = oCondition
                oData.nVirtualExecutedRec = nExitRec
                oData.nVirtualExitCode = nExitCode
                oData.dCurrentVirtualLevel = dLevel
            End If
        Next

        If oBest IsNot Nothing Then oBest.ConditionMet = True
        Return oBest
    End Function

    ''' <summary>
    ''' The order condition of the current step whose orders, placed on the step's start bar, fill
    ''' first on a later bar, with that bar and fill price in oData; Nothing when none fills before
    ''' the last bar.
    ''' </summary>
    Private Function TestOrderConditions(ByVal oData As CTradePlanData) As ITradeCondition
        Dim oBest As ITradeCondition = Nothing
        Dim nBestRec As Integer = Integer.MaxValue

        For Each oCondition As ITradeCondition In oData.oCurrentStep.Conditions
            If oCondition.ConditionType <> ITradeCondition.enuConditionType.enuOrder Then Continue For
            If oCondition.Orders() Is Nothing OrElse oCondition.Orders().Count = 0 Then Continue For

            For nRec As Integer = oData.nStartRec + 1 To Math.Min(oData.nEndRec, nBestRec - 1)
                Dim dFill As Double = 0
                For Each oOrder As ITradePlanOrder In oCondition.Orders()
                    dFill = OrderFillPrice(oData, oOrder, nRec, 0)
                    If dFill > 0 Then Exit For
                Next
                If dFill > 0 Then
                    nBestRec = nRec
                    oBest = oCondition
                    oData.nOrderExecutedRec = nRec
                    oData.dCurrentOrderLevel = dFill
                    Exit For
                End If
            Next
        Next

        If oBest IsNot Nothing Then oBest.ConditionMet = True
        Return oBest
    End Function

#End Region

#Region " Orders and positions "

    ''' <summary>
    ''' Fills the current condition's orders on its bar (oData.nVirtualExecutedRec): each filled
    ''' order moves its leg's position, is logged on the strategy order (AppendOrder) and, when it
    ''' closes quantity, adds a return to the leg's statistics. The condition is satisfied when an
    ''' order filled, or when it has no orders (a virtual condition that only moves the plan on).
    ''' </summary>
    Private Sub ProcessOrders(ByVal oData As CTradePlanData)
        Dim oCondition As ITradeCondition = oData.oCurrentCondition
        Dim nRec As Integer = oData.nVirtualExecutedRec
        Dim bAnyFilled As Boolean
        Dim bHasOrders As Boolean

        If oCondition Is Nothing Then Exit Sub
        If nRec < 0 OrElse nRec >= oData.oDP.NumRec Then Exit Sub

        Dim dMarketLevel As Double = 0
        If oCondition.ConditionType <> ITradeCondition.enuConditionType.enuOrder Then dMarketLevel = oData.dMarketStopPrice

        For Each oOrder As ITradePlanOrder In oCondition.Orders()
            bHasOrders = True
            If oOrder.OrderFilled Then Continue For

            Dim dFill As Double = OrderFillPrice(oData, oOrder, nRec, dMarketLevel)
            If dFill <= 0 Then Continue For

            Dim oPos As CTradePlanPosition = PositionForLeg(oData, oOrder)
            If oPos Is Nothing Then Continue For

            Dim fQuantity As Single = oData.oTradePlan.InitialQuantity * oOrder.QuantityPercent / 100.0!
            Dim bOpening As Boolean = (oOrder.OrderAction = IOrder.enuOrderAction.enuBuy OrElse oOrder.OrderAction = IOrder.enuOrderAction.enuSellShort)
            If oOrder.OrderAction = IOrder.enuOrderAction.enuSell OrElse oOrder.OrderAction = IOrder.enuOrderAction.enuSellShort Then fQuantity = -fQuantity

            ' A closing order closes at most what the leg holds.
            If Not bOpening Then
                If Math.Abs(oPos.fClosableQuantity) <= MIN_QUANTITY Then Continue For
                fQuantity = Math.Sign(-oPos.fClosableQuantity) * Math.Min(Math.Abs(fQuantity), Math.Abs(oPos.fClosableQuantity))
            End If
            If Math.Abs(fQuantity) <= MIN_QUANTITY Then Continue For

            Dim oDetails As CTypePlaceOrderDetails = Nothing
            COrderUtils.GetOrderLevels(oOrder, oData.oDP, nRec, RecentOrderLevel(oData), oData.oDP.Close(nRec), oDetails)
            Dim dStop As Double = If(oDetails Is Nothing, 0.0R, oDetails.dStopPrice)
            Dim dLimit As Double = If(oDetails Is Nothing, 0.0R, oDetails.dLimitPrice)

            If Not bOpening Then
                ' The closed part's return, from the leg's entry to this fill.
                Dim nEntryRec As Integer = Math.Max(0, Math.Min(oPos.nLastOrderRec, nRec))
                CalculateTradeStats(oPos, nEntryRec, nRec, CSng(oPos.dEntryPrice), CSng(dFill), _
                                    oData.oOTDP.ArrTBO, oPos.oProfitData, oData.tCommissions, _
                                    oData.oOTDP.ArrTBO(nRec) - oData.oOTDP.ArrTBO(nEntryRec), oData.nNumBarsPerYear, Math.Abs(fQuantity))
            Else
                ' The leg's entry price is the average of its opening fills.
                Dim fHeld As Single = Math.Abs(oPos.fClosableQuantity)
                oPos.dEntryPrice = (oPos.dEntryPrice * fHeld + dFill * Math.Abs(fQuantity)) / (fHeld + Math.Abs(fQuantity))
                If oPos.nNumOrders = 0 Then oPos.fUnderlyerAtEntry = oData.oDP.Close(nRec)
            End If

            AppendOrder(oData.oStrategyOrder, oPos, oCondition, fQuantity, dStop, dLimit, CSng(dFill), nRec, _
                        oData.oDP.Date(nRec), oData.oOTDP.ArrTBO(nRec), oData.oTradePlan.CurrentStep, oPos.nLegID, _
                        If(oData.sCondition, String.Empty), oData.tCommissions, bOpening, oData.oDP.Close(nRec), oData.nNumPlanOrders)

            oPos.fPrevOrderPrice = oPos.fLastOrderPrice
            oPos.fLastOrderPrice = CSng(dFill)
            oPos.nLastOrderRec = nRec
            oPos.nNumOrders += 1
            oPos.fClosableQuantity += fQuantity

            oOrder.OrderSubmitted = True
            oOrder.OrderFilled = True
            oOrder.SubmittedPrice = If(dLimit > 0, dLimit, dStop)
            oOrder.ExecutedPrice = dFill
            oOrder.Quantity = Math.Abs(fQuantity)
            oOrder.DateSubmitted = oData.oDP.Date(oData.nStartRec)
            oOrder.DateExecuted = oData.oDP.Date(nRec)
            oOrder.OrderEvent = IOrder.enuOrderEvent.enuOrderExecuted
            bAnyFilled = True

            With oData.oStrategyOrder
                If .sSource Is Nothing Then
                    ' The first fill is the plan's entry.
                    .sSource = oData.sUniqueID
                    .bLong = oData.oTradePlan.LongSide
                    .nEntryRec = nRec
                    .dEntryDate = oData.oDP.Date(nRec)
                    .fEntryExchangeRate = CSng(oPos.oProfitData.ExchangeRate)
                    .fMargin = CSng(oPos.oProfitData.Margin)
                End If
            End With
        Next

        ' All legs flat after a fill: the plan's exit.
        If bAnyFilled AndAlso oData.oStrategyOrder.sSource IsNot Nothing Then
            Dim bFlat As Boolean = True
            For Each oPos As CTradePlanPosition In oData.colPositions.Values
                If Math.Abs(oPos.fClosableQuantity) > MIN_QUANTITY Then bFlat = False
            Next
            If bFlat Then
                oData.oStrategyOrder.nExitRec = nRec
                oData.oStrategyOrder.dExitDate = oData.oDP.Date(nRec)
                oData.oStrategyOrder.fExitExchangeRate = oData.oStrategyOrder.fEntryExchangeRate
                If oData.nFinalExitCode = 0 Then oData.nFinalExitRec = nRec
            End If
        End If

        If bAnyFilled OrElse Not bHasOrders Then
            oCondition.Satisfied = True
            oCondition.DateSatisfied = oData.oDP.Date(nRec)
        End If

        oData.aoPositions = GetPositionInfo(oData)
    End Sub

    ''' <summary>
    ''' The fill price of oOrder on bar nRec at its levels for that bar, 0 when it does not fill
    ''' there. dMarketLevel: the level a virtual condition triggered at, which a market order fills
    ''' at when it lies within the bar (else at the open, the gap).
    ''' </summary>
    Private Function OrderFillPrice(ByVal oData As CTradePlanData, ByVal oOrder As ITradePlanOrder, ByVal nRec As Integer, ByVal dMarketLevel As Double) As Double
        If nRec < 0 OrElse nRec >= oData.oDP.NumRec Then Return 0
        If IsOptionClass(oOrder.OrderClass) Then Return 0

        If COrderUtils.IsMarketOrder(oOrder.OrderType) AndAlso dMarketLevel > 0 Then
            If dMarketLevel >= oData.oDP.Low(nRec) AndAlso dMarketLevel <= oData.oDP.High(nRec) Then Return dMarketLevel
            Return oData.oDP.Open(nRec)
        End If

        Dim oDetails As CTypePlaceOrderDetails = Nothing
        COrderUtils.GetOrderLevels(oOrder, oData.oDP, nRec, RecentOrderLevel(oData), oData.oDP.Close(Math.Max(0, nRec - 1)), oDetails)
        Dim dStop As Double = If(oDetails Is Nothing, 0.0R, oDetails.dStopPrice)
        Dim dLimit As Double = If(oDetails Is Nothing, 0.0R, oDetails.dLimitPrice)

        Dim fClosable As Single = 0
        If oData.colPositions.ContainsKey(oOrder.LegID) Then fClosable = oData.colPositions(oOrder.LegID).fClosableQuantity

        Return COrderUtils.GetFillPrice(oData.oDP, nRec, oOrder.OrderType, oOrder.OrderAction, False, dStop, dLimit, fClosable, True)
    End Function

    Private Shared Function IsOptionClass(ByVal nClass As IOrder.enuOrderClass) As Boolean
        Select Case nClass
            Case IOrder.enuOrderClass.enuStockFuture, IOrder.enuOrderClass.enuSpreadA, IOrder.enuOrderClass.enuSpreadB
                Return False
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>The last fill of the underlying leg, or the close of the step's start bar.</summary>
    Private Function RecentOrderLevel(ByVal oData As CTradePlanData) As Double
        If oData.colPositions IsNot Nothing AndAlso oData.colPositions.ContainsKey(oData.nUnderlyerLegID) Then
            Dim oPos As CTradePlanPosition = oData.colPositions(oData.nUnderlyerLegID)
            If oPos.nNumOrders > 0 Then Return oPos.fLastOrderPrice
        End If
        Return oData.oDP.Close(Math.Max(0, Math.Min(oData.nStartRec, oData.oDP.NumRec - 1)))
    End Function

    ''' <summary>The position of the order's leg, created on its first order (on the plan's symbol).</summary>
    Private Function PositionForLeg(ByVal oData As CTradePlanData, ByVal oOrder As ITradePlanOrder) As CTradePlanPosition
        Dim oPos As CTradePlanPosition = Nothing

        If oData.colPositions.TryGetValue(oOrder.LegID, oPos) Then Return oPos

        oPos = New CTradePlanPosition
        With oPos
            .sSymbol = oData.oDP.Symbol
            .sCountry = oData.oDP.Country
            .sExchange = oData.oDP.Exchange
            .nSymbolType = oData.oDP.SymbolType
            .oProfitData = oData.oDP.ProfitData
            .nLegID = oOrder.LegID
            .nOrderClass = oOrder.OrderClass
            .nLastOrderRec = oData.nStartRec
        End With
        oData.colPositions.Add(oOrder.LegID, oPos)
        Return oPos
    End Function

    ''' <summary>The legs still held, as the position objects the stops and VBA rules read.</summary>
    Private Function GetPositionInfo(ByVal oData As CTradePlanData) As CPositionInfo()
        Dim colInfo As New List(Of CPositionInfo)
        Dim nRec As Integer = Math.Max(0, Math.Min(oData.nRec, oData.oDP.NumRec - 1))

        If oData.colPositions Is Nothing Then Return colInfo.ToArray()

        For Each oPos As CTradePlanPosition In oData.colPositions.Values
            If Math.Abs(oPos.fClosableQuantity) <= MIN_QUANTITY Then Continue For
            Dim oInfo As New CPositionInfo(oData.oDP, True)
            oInfo.Open = True
            oInfo.Symbol = oPos.sSymbol
            oInfo.Country = oPos.sCountry
            oInfo.Exchange = oPos.sExchange
            oInfo.SymbolType = oPos.nSymbolType
            oInfo.LegID = oPos.nLegID
            oInfo.OrderClass = oPos.nOrderClass
            oInfo.EntryPrice = CSng(oPos.dEntryPrice)
            oInfo.StockPriceAtEntry = oPos.fUnderlyerAtEntry
            oInfo.Quantity = oPos.fClosableQuantity
            oInfo.Last = oData.oDP.Close(nRec)
            If oPos.oProfitData IsNot Nothing Then oInfo.Margin = oPos.oProfitData.Margin
            colInfo.Add(oInfo)
        Next

        Return colInfo.ToArray()
    End Function

#End Region

#Region " Statistics "

    ''' <summary>
    ''' Adds one exit to a leg's statistics: the gross and net return (as fractions of the entry
    ''' price, signed by the leg's side; net after the exit's commissions), its time width (the
    ''' bars held, at least 1) and the quantity it was on (fQuantity, by default all the leg holds).
    ''' ApplyPlan weighs these into the plan's return.
    ''' </summary>
    Private Sub CalculateTradeStats(ByVal oPos As CTradePlanPosition, _
                                    ByVal nStartRec As Integer, _
                                    ByVal nExitRec As Integer, _
                                    ByVal fEntryPrice As Single, _
                                    ByVal fExitPrice As Single, _
                                    ByVal anTBO() As Integer, _
                                    ByVal oProfitData As IProfitData, _
                                    ByVal tCommissions As TypeTradeCommissions, _
                                    ByVal nTimeWidth As Integer, _
                                    ByVal nNumBarsPerYear As Integer, _
                                    Optional ByVal fQuantity As Single = -1)

        If fQuantity < 0 Then fQuantity = Math.Abs(oPos.fClosableQuantity)
        If fQuantity <= MIN_QUANTITY OrElse fEntryPrice <= 0 Then Exit Sub

        Dim nSide As Integer = If(oPos.fClosableQuantity < 0, -1, 1)
        Dim fGross As Single = nSide * (fExitPrice - fEntryPrice) / fEntryPrice
        Dim fCommission As Single = 0
        If oProfitData IsNot Nothing Then fCommission = CalcTradePlanCommissions(tCommissions, oProfitData, fExitPrice, fQuantity, False)
        Dim fNet As Single = fGross - fCommission / (fEntryPrice * fQuantity)

        Dim n As Integer = oPos.nNumPlanExits
        ReDim Preserve oPos.afReturnGross(n)
        ReDim Preserve oPos.afReturnNet(n)
        ReDim Preserve oPos.afTimeWidth(n)
        ReDim Preserve oPos.afAmountInvested(n)
        oPos.afReturnGross(n) = fGross
        oPos.afReturnNet(n) = fNet
        oPos.afTimeWidth(n) = Math.Max(1, nTimeWidth)
        oPos.afAmountInvested(n) = fQuantity
        oPos.nNumPlanExits = n + 1
    End Sub

    ''' <summary>
    ''' After all plans ran: each order's percent returns are the plan returns ApplyPlan worked out
    ''' (afLongRiskReward holds the net, afShortRiskReward the gross, in percent), its entry and
    ''' exit values the whole position's, and its APR the net return over the bars held.
    ''' </summary>
    Private Sub CalculateTradePlanOrders(ByVal anTBO() As Integer, _
                                         ByVal nNumBarsPerYear As Integer, _
                                         ByVal oProfitData As IProfitData, _
                                         ByVal aoOrders() As COrderStrategy, _
                                         ByVal afLongRiskReward() As Single, _
                                         ByVal afShortRiskReward() As Single, _
                                         ByVal nCount As Integer)

        For n As Integer = 0 To Math.Min(nCount, aoOrders.Length) - 1
            Dim oOrder As COrderStrategy = aoOrders(n)
            If oOrder Is Nothing OrElse oOrder.aoOrderTradePlan Is Nothing Then Continue For

            VTReportingEngine110.COrders.CalcEntryExitPriceForWholePosition(oOrder, oOrder.fEntryValue, oOrder.fExitValue)

            If n < afLongRiskReward.Length Then oOrder.fProfitPctNet = afLongRiskReward(n)
            If n < afShortRiskReward.Length Then oOrder.fProfitPctGross = afShortRiskReward(n)

            Dim nBars As Integer = 0
            If anTBO IsNot Nothing AndAlso oOrder.nExitRec < anTBO.Length AndAlso oOrder.nEntryRec >= 0 AndAlso oOrder.nEntryRec < anTBO.Length Then
                nBars = anTBO(oOrder.nExitRec) - anTBO(oOrder.nEntryRec)
            End If
            oOrder.fAPR = If(nBars > 0, CSng(Math.Round(oOrder.fProfitPctNet * nNumBarsPerYear / nBars, 2)), 0.0!)
        Next
    End Sub

#End Region

#Region " Plot helpers "

    ''' <summary>
    ''' Appends a two-point line (bar nX1 at fY1 to bar nX2 at fY2) to the multi-line arrays, laid
    ''' out afX(point)(line); the arrays grow 16 lines at a time and nNumLines counts the lines.
    ''' </summary>
    Private Shared Sub PlotLine(ByVal nX1 As Integer, ByVal fY1 As Single, ByVal nX2 As Integer, ByVal fY2 As Single, _
                                ByVal nStyleIndex As Short, ByRef afX()() As Single, ByRef afY()() As Single, _
                                ByRef anNumPoints() As Integer, ByRef anStyleIndex() As Short, ByRef nNumLines As Integer)
        Dim nCapacity As Integer = If(anNumPoints Is Nothing OrElse afX Is Nothing, 0, anNumPoints.Length)

        If nCapacity = 0 Then
            ReDim afX(1)
            ReDim afY(1)
        End If
        If nNumLines + 1 > nCapacity Then
            nCapacity += 16
            ReDim Preserve afX(0)(nCapacity - 1)
            ReDim Preserve afX(1)(nCapacity - 1)
            ReDim Preserve afY(0)(nCapacity - 1)
            ReDim Preserve afY(1)(nCapacity - 1)
            ReDim Preserve anNumPoints(nCapacity - 1)
            ReDim Preserve anStyleIndex(nCapacity - 1)
        End If

        afX(0)(nNumLines) = nX1
        afY(0)(nNumLines) = fY1
        afX(1)(nNumLines) = nX2
        afY(1)(nNumLines) = fY2
        anNumPoints(nNumLines) = 2
        anStyleIndex(nNumLines) = nStyleIndex
        nNumLines += 1
    End Sub

    ''' <summary>
    ''' Draws the lines PlotLine collected on the price plot in one call, each with the colour,
    ''' style and width of its style index.
    ''' </summary>
    Private Shared Sub PlotPriceMultiLine(ByVal oPlot As CSystemPlotExBase, ByVal nStartRec As Integer, ByVal nEndRec As Integer, _
                                          ByVal afX()() As Single, ByVal afY()() As Single, _
                                          ByVal anNumPoints() As Integer, ByVal anStyleIndex() As Short, ByVal nNumLines As Integer, _
                                          ByVal anLineColor() As Integer, ByVal anLineStyle() As enuLineStyle, ByVal anLineWidth() As Short)
        If nNumLines <= 0 OrElse oPlot Is Nothing Then Exit Sub

        Dim afXPoints(nNumLines - 1, 1) As Single
        Dim afYPoints(nNumLines - 1, 1) As Single
        Dim anBox(nNumLines - 1) As Integer
        Dim anPoints(nNumLines - 1) As Integer
        Dim anStyles(nNumLines - 1) As Short

        For nLine As Integer = 0 To nNumLines - 1
            afXPoints(nLine, 0) = afX(0)(nLine)
            afXPoints(nLine, 1) = afX(1)(nLine)
            afYPoints(nLine, 0) = afY(0)(nLine)
            afYPoints(nLine, 1) = afY(1)(nLine)
            anPoints(nLine) = anNumPoints(nLine)
            anStyles(nLine) = anStyleIndex(nLine)
        Next

        oPlot.PlotPriceMultiPolyLine(afXPoints, afYPoints, anBox, anPoints, anStyles, nNumLines, anLineColor, anLineStyle, anLineWidth)
    End Sub

#End Region

End Class
