Imports System.IO

''' <summary>
''' View > Quick Trade: a market order on the active chart's symbol, bought or sold in the default
''' account of the default broker (the one of the current mode); with a trade plan template chosen,
''' the order is the entry of a plan made from it (a buy enters its long plan, a sell its short
''' plan), which then places its further steps' orders. A click on another chart moves the window
''' to that chart's symbol (UpdateQuickTrade).
''' </summary>
Friend Class frmQuickTrade

    Private moDP As CNSDPBase

    Public Sub New()
        InitializeComponent()
        Dim sIcon As String = modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico"
        If File.Exists(sIcon) Then Me.Icon = New Icon(sIcon)
    End Sub

    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Quick Trade")
        lblSymbolCaption.Text = TL("Symbol:")
        lblAccountCaption.Text = TL("Account:")
        lblQuantity.Text = TL("Quantity:")
        lblTemplate.Text = TL("Trade plan:")
        cmdBuy.Text = TL("&Buy at Market")
        cmdSell.Text = TL("&Sell at Market")
    End Sub

    ''' <summary>The chart's data whose symbol is traded; the default account shown.</summary>
    Friend Sub Initialize(ByVal oDP As CNSDPBase)
        moDP = oDP
        lblSymbol.Text = If(oDP Is Nothing, "", oDP.Symbol)
        lblStatus.Text = ""
        Dim oBroker As IBrokerClient = DefaultBroker()
        If oBroker Is Nothing OrElse oBroker.DefaultAccount Is Nothing Then
            lblAccount.Text = TL("(none)")
        Else
            lblAccount.Text = oBroker.DefaultAccount.AccountName & " (" & oBroker.Broker & ")"
        End If
        ' The templates (none chosen when the window opens: a plain market order).
        Dim sChosen As String = If(cboTemplate.SelectedIndex > 0, CStr(cboTemplate.SelectedItem), "")
        cboTemplate.Items.Clear()
        cboTemplate.Items.Add(TL("(none)"))
        If oBroker IsNot Nothing Then cboTemplate.Items.AddRange(oBroker.TradePlanManager.TemplateNames.ToArray)
        cboTemplate.SelectedIndex = Math.Max(cboTemplate.Items.IndexOf(sChosen), 0)
    End Sub

    Private Shared Function DefaultBroker() As IBrokerClient
        If goBrokerManager Is Nothing Then Return Nothing
        Return goBrokerManager.DefaultBroker
    End Function

    ''' <summary>Sends the market order of the action for the quantity typed; the broker's answer shows below.</summary>
    Private Sub PlaceOrder(ByVal nAction As IOrder.enuOrderAction)
        Dim oBroker As IBrokerClient = DefaultBroker()
        Dim oDetails As New CTypePlaceOrderDetails
        Dim fQuantity As Single
        Dim sToken As String = ""
        If moDP Is Nothing Then Exit Sub
        If oBroker Is Nothing OrElse oBroker.DefaultAccount Is Nothing Then
            lblStatus.Text = TL("The default broker has no account.")
            Exit Sub
        End If
        If Not Single.TryParse(txtQuantity.Text, fQuantity) OrElse fQuantity <= 0 Then
            lblStatus.Text = TL("Enter a quantity.")
            Exit Sub
        End If
        oDetails.sAccountName = oBroker.DefaultAccount.AccountName
        oDetails.sSymbol = moDP.Symbol
        oDetails.nSymbolType = moDP.SymbolType
        oDetails.nPeriodicity = moDP.Periodicity
        oDetails.nCompression = moDP.Compression
        oDetails.nOrderAction = nAction
        oDetails.nOrderType = IOrder.enuOrderType.enuMarket
        oDetails.nOrderTIF = IOrder.enuTimeInForce.enuDay
        oDetails.sOrderRoute = COrderUtils.DefaultRoute
        oDetails.fQuantity = fQuantity
        If moDP.NumRec > 0 Then oDetails.dLastPrice = moDP.Close(moDP.NumRec - 1)
        If cboTemplate.SelectedIndex > 0 Then
            PlacePlan(oBroker, CStr(cboTemplate.SelectedItem), If(nAction = IOrder.enuOrderAction.enuBuy, nAction, IOrder.enuOrderAction.enuSellShort), oDetails)
            Exit Sub
        End If
        ' The broker hands back the order's token, or on failure the reason in its place.
        If oBroker.PlaceOrder(oDetails, sToken, Nothing) Then
            lblStatus.Text = TL("Order placed: %1 %2 %3 in %4.", If(nAction = IOrder.enuOrderAction.enuBuy, TL("buy"), TL("sell")), CStr(fQuantity), moDP.Symbol, oDetails.sAccountName)
        Else
            lblStatus.Text = TL("The order was not placed: %1", sToken)
        End If
    End Sub

    ''' <summary>A plan from the template on the chart's symbol, started at once: its first step sends the entry.</summary>
    Private Sub PlacePlan(ByVal oBroker As IBrokerClient, ByVal sTemplate As String, ByVal nAction As IOrder.enuOrderAction, ByVal oDetails As CTypePlaceOrderDetails)
        Dim sError As String = ""
        If oBroker.TradePlanManager.CreateTradePlanAuto(moDP, moDP.NumRec - 1, oDetails.dLastPrice, "", sTemplate, oDetails.sAccountName, nAction, oDetails.fQuantity, False, sError) Then
            lblStatus.Text = TL("Trade plan '%1' started: %2 %3 %4 in %5.", sTemplate, If(nAction = IOrder.enuOrderAction.enuBuy, TL("buy"), TL("sell short")), CStr(oDetails.fQuantity), moDP.Symbol, oDetails.sAccountName)
        Else
            lblStatus.Text = TL("The trade plan was not started: %1", sError)
        End If
    End Sub

    Private Sub cmdBuy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdBuy.Click
        PlaceOrder(IOrder.enuOrderAction.enuBuy)
    End Sub

    Private Sub cmdSell_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdSell.Click
        PlaceOrder(IOrder.enuOrderAction.enuSell)
    End Sub

End Class
