Imports Xunit
Imports ZenveLor
Imports VTTradePlanEngine110

''' <summary>A trade plan on the paper broker: its entry step sends its order, and the fill completes the step.</summary>
Public Class TradePlanTests

    <Fact>
    Public Sub ATradePlanStepPlacesItsOrderAndMovesOnWhenItFills()
        Dim oDB As DAO.Database = NewBrokerageDB()
        Dim oMarket As New CMadeMarket
        oMarket.AddStock("MSFT", 400, 402, 404)
        Dim oClient As IBrokerClient = PaperTradingTests.ConnectedPaperBroker(oDB, oMarket)
        PaperTradingTests.OpenAccount(oClient, "Plans")
        Dim oPlans As ITradePlanManager = oClient.TradePlanManager

        ' The template: one step, whose only condition buys the plan's whole quantity at market.
        Dim oTemplate As ITradePlanTemplate = oPlans.EmptyTemplate()
        oTemplate.TemplateName = "Enter at market"
        Dim oCondition As New CTradeCondition With {.ConditionType = ITradeCondition.enuConditionType.enuOrder}
        oCondition.Orders.Add(New CTradePlanOrder With {.OrderAction = IOrder.enuOrderAction.enuBuy, .OrderType = IOrder.enuOrderType.enuMarket, .QuantityPercent = 100})
        Dim oStep As New CTradeStep
        oStep.Conditions.Add(oCondition)
        oTemplate.LongPlan.AddTradeStep(oStep)
        Dim sError As String = ""
        Assert.True(oPlans.SaveTemplate(oTemplate, sError), sError)

        Assert.True(oPlans.CreateTradePlanAutoEx("", "Enter at market", "MSFT", "US", "Plans", IOrder.enuOrderAction.enuBuy, 200, sError), sError)

        ' The step's order is with the broker, waiting for the opening.
        Dim oPlan As ITradePlan = oPlans.ActiveTradePlan("Plans", "MSFT", "US", "NYSE", enuSymbolType.enuSymbolTypeStock)
        Assert.NotNull(oPlan)
        Dim oPlanOrder As ITradePlanOrder = oPlan.Steps(0).Conditions(0).Orders(0)
        Assert.True(oPlanOrder.OrderSubmitted)
        Assert.Equal(1, oClient.OpenOrderCollection.NumOrders)
        Dim oOrder As IOrder = oClient.OpenOrderCollection.Orders(0)
        Assert.Equal(oOrder.Token, oPlanOrder.OrderToken)
        Assert.Equal(200.0F, oOrder.Quantity)
        Assert.Equal(IOrder.enuOrderAction.enuBuy, oOrder.OrderAction)

        oMarket.DataManager.Tick("MSFT", 410, oMarket.Opening.AddMinutes(1))

        ' Filled: the plan's only step is done, and so is the plan.
        Assert.True(oPlanOrder.OrderFilled)
        Assert.Equal(410.0, oPlanOrder.ExecutedPrice)
        Assert.True(oPlan.Steps(0).Completed)
        Assert.True(oPlan.Completed)
        Assert.Equal(200.0F, oClient.OpenPositionCollection.Position("Plans", "MSFT", "US", "NYSE", enuSymbolType.enuSymbolTypeStock).Positions(0).AggregateQuantity)
        Assert.Equal("", ErrorLog())
    End Sub

End Class
