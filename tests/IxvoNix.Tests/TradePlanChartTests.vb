Imports System.Reflection
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

''' <summary>In the running program an order's trade plan is drawn on the chart of its symbol.</summary>
Public Class TradePlanChartTests

    ''' <summary>The trade plan plot of the chart window (the chart's plots are its own).</summary>
    Private Shared Function TradePlanPlot(ByVal oWindow As Object) As Object
        Dim oChart As Object = oWindow.GetType().GetProperty("Chart", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(oWindow)
        Dim colPlots As IEnumerable = CType(oChart.GetType().GetField("mcolPlots", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(oChart), IEnumerable)
        Return colPlots.Cast(Of IOTSystemPlotEx)().Single(Function(p) p.PlotType = enuPlotType.enuPlotTypeTradePlans)
    End Function

    Private Shared Function NumGraphs(ByVal oPlot As Object) As Integer
        Return CInt(oPlot.GetType().GetMethod("NumGraphs").Invoke(oPlot, Nothing))
    End Function

    <Fact>
    Public Sub AnOrdersTradePlanIsDrawnOnTheChartOfItsSymbol()
        Program.Main()
        Dim sErrors As String = LoggedErrors()
        Dim sError As String = ""
        Dim oClient As IBrokerClient = goBrokerManager.DefaultBroker
        If oClient.DefaultAccount Is Nothing Then Assert.True(oClient.AddAccount("", "Charted", 100000, New CCommissions, 0.5, True, Now, sError), sError)
        Dim sAccount As String = oClient.DefaultAccount.AccountName
        ' Edit > Trade Plans: a new template (its one step buys at market), of a name of its own.
        Dim sTemplate As String = "Charted " & Now.Ticks
        Dim oTimer As New Timer With {.Interval = 50}
        AddHandler oTimer.Tick, Sub()
                                    Dim oForm As Form = OpenForms(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso f.Name = "frmTradePlanTemplates")
                                    If oForm Is Nothing Then Exit Sub
                                    oTimer.Dispose()
                                    Ctl(oForm, "txtName").Text = sTemplate
                                    CType(Ctl(oForm, "cmdNew"), Button).PerformClick()
                                    CType(Ctl(oForm, "cmdClose"), Button).PerformClick()
                                End Sub
        oTimer.Start()
        Item("mnuEditTradePlans").PerformClick()

        ' ACME's chart, the active one, has a trade plan plot with nothing in it.
        Dim atSymbols() As tSymbol = Nothing
        goWorld.GetAllSymbols(atSymbols)
        Dim oWindow As Object = GetType(VTVelmeVikDLL110.CVTMain).GetMethod("OpenChart", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Converted(), New Object() {atSymbols.First(Function(t) t.sSymbol = "ACME"), enuPeriodicity.enuPeriodDaily, 1S})
        Assert.Equal(0, NumGraphs(TradePlanPlot(oWindow)))

        ' View > Quick Trade with the template buys 100: the plan's entry is sent at the last close.
        Item("mnuViewQuickTrade").PerformClick()
        Dim oQuick As Form = OpenForms(Of Form)().Single(Function(f) f.Visible AndAlso f.Name = "frmQuickTrade")
        CType(Ctl(oQuick, "cboTemplate"), ComboBox).SelectedItem = sTemplate
        Ctl(oQuick, "txtQuantity").Text = "100"
        CType(Ctl(oQuick, "cmdBuy"), Button).PerformClick()
        Assert.Equal("Trade plan '" & sTemplate & "' started: buy 100 ACME in " & sAccount & ".", Ctl(oQuick, "lblStatus").Text)
        oQuick.Close()

        ' The chart draws the plan: the level of its entry, a line and its label (at the fill in the session, else the price sent).
        Assert.Equal(2, NumGraphs(TradePlanPlot(oWindow)))
        ' The plan, what it bought and its template are taken back, for the other tests.
        Assert.True(oClient.TradePlanManager.CloseTradePlan(sAccount, "ACME", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, False, sError), sError)
        If oClient.OpenPositionCollection.Position(sAccount, "ACME", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock) IsNot Nothing Then oClient.CloseEntirePosition(sAccount, "ACME", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, True, sError)
        IO.File.Delete(IO.Path.Combine(msDir, "TradePlans", sTemplate & ".ott"))
        goBrokerManager.GlobalTradePlanManager.CacheTemplates()
        GetType(VTVelmeVikDLL110.CVTMain).GetMethod("CloseChart", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Converted(), New Object() {oWindow})
        Assert.Equal(sErrors, LoggedErrors())
    End Sub

End Class
