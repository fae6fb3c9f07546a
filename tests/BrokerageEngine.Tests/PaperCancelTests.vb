' Runs the paper broker's Open Orders and Order History windows, and its PlaceOrder call, through
' a cancel, a delete and two refusals. Each test builds a fresh brokerage database and a made
' market, then connects a paper client and opens "Practice" through PaperTradingTests' helpers.
' Dialogs are answered by WhenShown, which has to be armed before the click that opens them,
' because that click does not return until the modal dialog closes. The window tests end by
' asserting that ErrorLog returned an empty string.
Imports System.Windows.Forms
Imports Xunit
Imports ZenveLor
Imports VTBrokerageUI110

''' <summary>The paper broker's Open Orders page: a limit order placed, then cancelled with Cancel Order; an order it refuses.</summary>
Public Class PaperCancelTests

    ''' <summary>
    ''' Find with searchAllChildren True searches nested containers too, and Single throws if the
    ''' name is missing or appears twice, so a renamed control fails the test right here.
    ''' </summary>
    Private Shared Function Ctl(ByVal oForm As Control, ByVal sName As String) As Control
        Return oForm.Controls.Find(sName, True).Single()
    End Function

    ''' <summary>
    ''' FindStringExact returns -1 when no item matches, and a SelectedIndex of -1 clears the
    ''' selection without throwing, so a misspelt item leaves the combo empty instead of failing
    ''' here.
    ''' </summary>
    Private Shared Sub Choose(ByVal oCombo As Control, ByVal sItem As String)
        CType(oCombo, ComboBox).SelectedIndex = CType(oCombo, ComboBox).FindStringExact(sItem)
    End Sub

    ''' <summary>The next window of that type name that opens (a dialog waits in its own message loop) is answered by fnFill.</summary>
    Private Shared Sub WhenShown(ByVal sType As String, ByVal fnFill As Action(Of Form))
        ' A Windows Forms timer ticks through the UI thread's message loop, so it still fires
        ' while a modal dialog runs its own loop and the test's thread is blocked inside
        ' PerformClick.
        Dim oTimer As New Timer With {.Interval = 50}
        AddHandler oTimer.Tick, Sub()
                                    ' Only the type's simple name is compared, so any visible form
                                    ' with that class name matches, and the first such form in
                                    ' OpenForms is the one answered.
                                    Dim oForm As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso f.GetType().Name = sType)
                                    If oForm Is Nothing Then Exit Sub
                                    ' The timer is disposed before fnFill runs so the handler
                                    ' fires only once; a live timer would also answer a later
                                    ' window of the same type.
                                    oTimer.Dispose()
                                    fnFill(oForm)
                                End Sub
        oTimer.Start()
    End Sub

    <Fact>
    Public Sub ACancelledLimitOrderLeavesTheOpenOrdersForTheHistory()
        Dim oDB As DAO.Database = NewBrokerageDB()
        Dim oMarket As New CMadeMarket
        oMarket.AddStock("ACME", 20, 21, 22)
        Dim oClient As IBrokerClient = PaperTradingTests.ConnectedPaperBroker(oDB, oMarket)
        PaperTradingTests.OpenAccount(oClient, "Practice")

        oClient.ShowOrderInfo()
        Dim oWindow As frmBrokerManager = Application.OpenForms.OfType(Of frmBrokerManager)().Single(Function(f) f.Visible)
        ' This has to be armed before the click below, because PerformClick on cmdPlaceOrder
        ' blocks until the order dialog is closed by cmdOk.
        WhenShown("frmOrderSetup", Sub(f)
                                       Ctl(f, "txtSymbol").Text = "ACME"
                                       Choose(Ctl(f, "cmbType"), "Limit")
                                       Ctl(f, "txtLimitPrice").Text = "10"
                                       Choose(Ctl(f, "cmbTime"), "GTC")
                                       Ctl(f, "txtQuantity").Text = "100"
                                       CType(Ctl(f, "cmdOk"), Button).PerformClick()
                                   End Sub)
        CType(Ctl(oWindow, "cmdPlaceOrder"), Button).PerformClick()
        Assert.Equal(1, oClient.OpenOrderCollection.NumOrders)
        ' The number is kept now because after the cancel the order is no longer at Orders(0) of
        ' the open collection, and the history is looked up by this number.
        Dim sNumber As String = oClient.OpenOrderCollection.Orders(0).OrderNumber
        Assert.Equal(IOrder.enuOrderEvent.enuOrderLive, oClient.OpenOrderCollection.Orders(0).OrderEvent)

        ' The row clicked: selected, and the mouse let go over it.
        Dim oGrid As DataGridView = CType(Ctl(oWindow, "tdbOpenOrders"), DataGridView)
        oGrid.Rows(0).Selected = True
        ' OnMouseUp is protected, so it is called through reflection; this runs the grid's own
        ' mouse-up handling on the selected row, as a real click would.
        GetType(Control).GetMethod("OnMouseUp", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(oGrid, {New MouseEventArgs(MouseButtons.Left, 1, 10, 30, 0)})
        WhenShown("MessageBoxForm", Sub(f)
                                        ' Ampersands are stripped because a button's text can
                                        ' carry a mnemonic marker before its access key.
                                        f.Controls.OfType(Of Button)().Single(Function(b) b.Text.Replace("&", "") = "Yes").PerformClick()
                                    End Sub)
        CType(Ctl(oWindow, "cmdCancelOrder"), Button).PerformClick()

        Assert.Equal(0, oClient.OpenOrderCollection.NumOrders)
        Assert.Equal(IOrder.enuOrderEvent.enuOrderCanceled, oClient.HistOrderCollection.Order(sNumber).OrderEvent)
        oWindow.Shutdown()
        Assert.Equal("", ErrorLog())
    End Sub

    <Fact>
    Public Sub AnOrderInTheHistoryIsDeletedWithDeleteOrders()
        Dim oMarket As New CMadeMarket
        oMarket.AddStock("ACME", 20, 21, 22)
        Dim oClient As IBrokerClient = PaperTradingTests.ConnectedPaperBroker(NewBrokerageDB(), oMarket)
        PaperTradingTests.OpenAccount(oClient, "Practice")
        Dim oDetails As New CTypePlaceOrderDetails With {.sSymbol = "ACME", .nSymbolType = enuSymbolType.enuSymbolTypeStock, .nPeriodicity = enuPeriodicity.enuPeriodDaily,
            .nCompression = 1, .nOrderAction = IOrder.enuOrderAction.enuBuy, .nOrderType = IOrder.enuOrderType.enuLimit, .nOrderTIF = IOrder.enuTimeInForce.enuGTC,
            .sOrderRoute = "Default", .fQuantity = 100, .dLastPrice = 22, .sAccountName = "Practice"}
        ' These are the same details the refusal test below uses, a limit order with no limit
        ' price, so the order is refused and goes straight into the history; that is why the
        ' history holds one order without any fill.
        oClient.PlaceOrder(oDetails, "", Nothing)
        Assert.Equal(1, oClient.HistOrderCollection.NumOrders)

        ' The Order History page: its row clicked, then Delete Orders, answered Yes.
        oClient.ShowOrderInfo()
        Dim oWindow As frmBrokerManager = Application.OpenForms.OfType(Of frmBrokerManager)().Single(Function(f) f.Visible)
        CType(Ctl(oWindow, "tabBrokerAreas"), TabControl).SelectedTab = CType(Ctl(oWindow, "tpHistOrderInfo"), TabPage)
        ' The tab switch queues messages; DoEvents processes them before the history grid is read.
        Application.DoEvents()
        Dim oGrid As DataGridView = CType(Ctl(oWindow, "tdbHistOrders"), DataGridView)
        oGrid.Rows(0).Selected = True
        GetType(Control).GetMethod("OnMouseUp", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(oGrid, {New MouseEventArgs(MouseButtons.Left, 1, 10, 30, 0)})
        Dim oDelete As Button = CType(Ctl(oWindow, "cmdDeleteRecord"), Button)
        ' PerformClick raises Click only when the button can be selected, so without this check a
        ' hidden or disabled button would make the click do nothing and the failure would show up
        ' later as a wrong count.
        Assert.True(oDelete.Visible AndAlso oDelete.Enabled)
        WhenShown("MessageBoxForm", Sub(f)
                                        f.Controls.OfType(Of Button)().Single(Function(b) b.Text.Replace("&", "") = "Yes").PerformClick()
                                    End Sub)
        oDelete.PerformClick()

        Assert.Equal(0, oClient.HistOrderCollection.NumOrders)
        oWindow.Shutdown()
        Assert.Equal("", ErrorLog())
    End Sub

    <Fact>
    Public Sub AnOrderTheBrokerRefusesHandsBackTheReason()
        Dim oMarket As New CMadeMarket
        oMarket.AddStock("ACME", 20, 21, 22)
        Dim oClient As IBrokerClient = PaperTradingTests.ConnectedPaperBroker(NewBrokerageDB(), oMarket)
        PaperTradingTests.OpenAccount(oClient, "Practice")
        ' A limit order without its price, as the order window lets it through.
        Dim oDetails As New CTypePlaceOrderDetails With {.sSymbol = "ACME", .nSymbolType = enuSymbolType.enuSymbolTypeStock, .nPeriodicity = enuPeriodicity.enuPeriodDaily,
            .nCompression = 1, .nOrderAction = IOrder.enuOrderAction.enuBuy, .nOrderType = IOrder.enuOrderType.enuLimit, .nOrderTIF = IOrder.enuTimeInForce.enuGTC,
            .sOrderRoute = "Default", .fQuantity = 100, .dLastPrice = 22, .sAccountName = "Practice"}
        Dim sToken As String = ""
        ' The reason is handed back through the sToken argument, which this test reads after the
        ' call returns False.
        Assert.False(oClient.PlaceOrder(oDetails, sToken, Nothing))
        Assert.Equal("The given limit price is invalid.", sToken)
        Assert.Equal(IOrder.enuOrderEvent.enuOrderRejected, oClient.HistOrderCollection.Orders(0).OrderEvent)
    End Sub

    <Fact>
    Public Sub AMarketOrderBeyondTheBuyingPowerHandsBackTheReason()
        ' The market trades round the clock: the order is executed (refused) at once (good till cancelled: a day
        ' order ends with the made session's 16:00 of the machine's clock).
        Dim oMarket As New CMadeMarket(Date.Today, True)
        oMarket.AddStock("ACME", 20, 21, 22)
        Dim oClient As IBrokerClient = PaperTradingTests.ConnectedPaperBroker(NewBrokerageDB(), oMarket)
        PaperTradingTests.OpenAccount(oClient, "Practice")
        Dim oDetails As New CTypePlaceOrderDetails With {.sSymbol = "ACME", .nSymbolType = enuSymbolType.enuSymbolTypeStock, .nPeriodicity = enuPeriodicity.enuPeriodDaily,
            .nCompression = 1, .nOrderAction = IOrder.enuOrderAction.enuBuy, .nOrderType = IOrder.enuOrderType.enuMarket, .nOrderTIF = IOrder.enuTimeInForce.enuGTC,
            .sOrderRoute = "Default", .fQuantity = 5000000, .dLastPrice = 22, .sAccountName = "Practice"}
        Dim sToken As String = ""
        Assert.False(oClient.PlaceOrder(oDetails, sToken, Nothing))
        Assert.Equal("Insufficent funds to execute order.", sToken)
        Assert.Equal(IOrder.enuOrderEvent.enuOrderRejected, oClient.HistOrderCollection.Orders(0).OrderEvent)
    End Sub

End Class
