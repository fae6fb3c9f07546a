Imports System.Collections.Generic

''' <summary>
''' The chart side of the trade plans: the plan of a chart's symbol in the broker's default account
''' (running, or completed until it is cleared) drawn in the chart's trade plan plot, one labelled
''' line a level from the bar the plan started on to the last bar, kept up to date as it moves.
''' </summary>
Partial Public Class CTradePlanManager

    ''' <summary>A level of a plan on the chart: its price, label and colour.</summary>
    Friend Structure TypePlanLevel
        Dim fLevel As Single
        Dim sLabel As String
        Dim nColor As Integer
    End Structure

    ''' <summary>Of each chart: the plot its plan is drawn in, the chart's data, and the levels drawn.</summary>
    Private Class CChartDrawing
        Friend oPlot As CSystemPlotBase
        Friend oDP As CNSDPBase
        Friend sDrawn As String = ""
    End Class

    Private ReadOnly mcolCharts As New Dictionary(Of String, CChartDrawing)
    ''' <summary>The bars a level's line spans at least, back from the last bar.</summary>
    Private Const LEVEL_BARS As Integer = 20

    ''' <summary>
    ''' The plan's levels: each filled order at its fill, each sent order at its stop and limit
    ''' prices (a sent market order at the price it was sent at), and each stop of the step being
    ''' worked at the level it stands at now.
    ''' </summary>
    Friend Function PlanLevels(ByVal oPlan As ITradePlan, ByVal oDP As CNSDPBase) As List(Of TypePlanLevel)
        Dim colLevels As New List(Of TypePlanLevel)
        Dim sAction As String
        For nStep As Integer = 0 To oPlan.Steps.Count - 1
            For Each oCondition As ITradeCondition In oPlan.Steps(nStep).Conditions
                For Each oOrder As ITradePlanOrder In oCondition.Orders
                    sAction = COrderUtils.OrderActionToString(oOrder.OrderAction) & " " & CStr(If(oOrder.Quantity > 0, oOrder.Quantity, oPlan.InitialQuantity * oOrder.QuantityPercent / 100.0F))
                    If oOrder.OrderFilled Then
                        AddLevel(colLevels, oOrder.ExecutedPrice, sAction & " @ ", RGB(0, 0, 255))
                    ElseIf oOrder.OrderSubmitted AndAlso Not oOrder.OrderError Then
                        If COrderUtils.IsStopOrder(oOrder.OrderType) Then AddLevel(colLevels, oOrder.SubmittedStopPrice, sAction & " " & TL("stop") & " ", RGB(255, 0, 0))
                        If COrderUtils.IsLimitOrder(oOrder.OrderType) Then AddLevel(colLevels, oOrder.SubmittedPrice, sAction & " " & TL("limit") & " ", RGB(0, 160, 0))
                        If COrderUtils.IsMarketOrder(oOrder.OrderType) Then AddLevel(colLevels, oOrder.SubmittedPrice, sAction & " " & TL("market") & " ", RGB(128, 128, 128))
                    End If
                Next
                If nStep = oPlan.CurrentStep AndAlso Not oPlan.Completed AndAlso oCondition.Stop IsNot Nothing AndAlso oDP IsNot Nothing AndAlso oDP.NumRec > 0 Then
                    Dim dLevel, dNext As Double
                    Dim fThreshold As Single
                    Dim nExitRec, nActiveBar As Integer
                    Dim bActive As Boolean
                    oCondition.TestTickStop(oDP, If(moOTUtility Is Nothing, Nothing, moOTUtility.IndicatorLib), oPlan.LongSide, oDP.FindRecordByDate(oPlan.StartDate), oPlan.GetRecentOrderLevel(oPlan.UnderlyerLegID, oDP, oDP.NumRec - 1),
                                            oDP.Close(oDP.NumRec - 1), Nothing, Nothing, Nothing, nExitRec, dLevel, dNext, fThreshold, bActive, nActiveBar)
                    If bActive Then AddLevel(colLevels, dLevel, oCondition.ConditionSummary & " ", RGB(255, 128, 0))
                End If
            Next
        Next
        Return colLevels
    End Function

    Private Shared Sub AddLevel(ByVal colLevels As List(Of TypePlanLevel), ByVal dLevel As Double, ByVal sLabel As String, ByVal nColor As Integer)
        If dLevel <= 0 Then Exit Sub
        colLevels.Add(New TypePlanLevel With {.fLevel = CSng(dLevel), .sLabel = sLabel & dLevel.ToString("0.00##"), .nColor = nColor})
    End Sub

    ''' <summary>The plan of the data's symbol in the default account, running or completed.</summary>
    Private Function DrawnPlan(ByVal oDP As CNSDPBase) As ITradePlan
        If oDP Is Nothing OrElse moBroker Is Nothing OrElse moBroker.DefaultAccount Is Nothing Then Return Nothing
        Return TradePlan(moBroker.DefaultAccount.AccountName, oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType)
    End Function

    Private Function LevelsText(ByVal oDP As CNSDPBase) As String
        Dim oPlan As ITradePlan = DrawnPlan(oDP)
        If oPlan Is Nothing Then Return ""
        Return String.Join(";", PlanLevels(oPlan, oDP).ConvertAll(Function(t) t.sLabel))
    End Function

    ''' <summary>Draws the chart's plan into the chart's trade plan plot, which the chart draws with its graphs.</summary>
    Public Sub DrawIntoBuffers(ByVal oDP As CNSDPBase, ByVal oPlot As CSystemPlotBase, ByVal sChartID As String) Implements ITradePlanManager.DrawIntoBuffers
        If oDP Is Nothing OrElse oPlot Is Nothing Then Exit Sub
        Dim oDrawing As New CChartDrawing With {.oPlot = oPlot, .oDP = oDP}
        mcolCharts(sChartID) = oDrawing
        DrawPlan(oDrawing)
    End Sub

    Private Sub DrawPlan(ByVal oDrawing As CChartDrawing)
        Dim oDP As CNSDPBase = oDrawing.oDP
        Dim oPlan As ITradePlan = DrawnPlan(oDP)
        Dim nStart, nEnd As Integer
        oDrawing.sDrawn = ""
        If oPlan Is Nothing OrElse oDP.NumRec = 0 Then Exit Sub
        nEnd = oDP.NumRec - 1
        nStart = oDP.FindRecordByDate(oPlan.StartDate)
        ' A plan started on the last bar is drawn over the bars before it, so that its lines show.
        If nStart < 0 OrElse nStart > nEnd - LEVEL_BARS Then nStart = Math.Max(nEnd - LEVEL_BARS, 0)
        For Each tLevel As TypePlanLevel In PlanLevels(oPlan, oDP)
            oDrawing.oPlot.PlotPriceLine(nStart, tLevel.fLevel, nEnd, tLevel.fLevel, tLevel.nColor, enuLineStyle.enuLineStyleSolid, 1)
            oDrawing.oPlot.PlotPriceText(nStart, tLevel.fLevel, tLevel.sLabel)
        Next
        oDrawing.sDrawn = LevelsText(oDP)
    End Sub

    ''' <summary>
    ''' Each time the chart is drawn: a plan that moved since it was drawn (a fill, a step worked,
    ''' a stop moved, a plan started or ended) is drawn again, and shown at the chart's next drawing.
    ''' </summary>
    Public Sub DrawBuffers(ByVal sChartID As String) Implements ITradePlanManager.DrawBuffers
        Dim oDrawing As CChartDrawing = Nothing
        If sChartID Is Nothing OrElse Not mcolCharts.TryGetValue(sChartID, oDrawing) Then Exit Sub
        If LevelsText(oDrawing.oDP) = oDrawing.sDrawn Then Exit Sub
        CType(oDrawing.oPlot, IOTSystemPlotEx).Terminate(True)
        DrawPlan(oDrawing)
    End Sub

    ''' <summary>The chart is closed: its drawing is forgotten.</summary>
    Public Sub DestroyPlot(ByVal sChartID As String) Implements ITradePlanManager.DestroyPlot
        If sChartID IsNot Nothing Then mcolCharts.Remove(sChartID)
    End Sub

    ''' <summary>The width the labels of the chart's plan take beside the price scale (0 without a plan).</summary>
    Public Function ChevronAreaWidth(ByVal sChartID As String, ByVal oPicture As IOTPicture, ByVal oDP As CNSDPBase) As Integer Implements ITradePlanManager.ChevronAreaWidth
        Dim oPlan As ITradePlan = DrawnPlan(oDP)
        Dim fWidth As Single
        If oPlan Is Nothing OrElse oPicture Is Nothing Then Return 0
        For Each tLevel As TypePlanLevel In PlanLevels(oPlan, oDP)
            fWidth = Math.Max(fWidth, oPicture.TextWidth(" " & tLevel.sLabel & " "))
        Next
        Return CInt(Math.Ceiling(fWidth))
    End Function

End Class
