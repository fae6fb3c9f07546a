' Sizes and places a basket of orders for a focus-list group. Initialize binds the form to the
' default broker's trade plan manager and default account. It also lists each symbol with its last
' price, keeping a TypeThrottleTrade in the row's Tag, and fills the side, method and template
' choices. Quantities turns the typed amount, the method and the checked rows into whole-share
' quantities. SettingChanged reruns it on each change, and the Trade button reruns it once more
' and passes the trades with a quantity to the manager's TradeBasket.
Imports System.IO
Imports System.Collections.Generic

''' <summary>
''' The focus list's Trade Basket: the symbols of a group traded together in the default account of
''' the default broker, bought or sold short, each for its share of what the investment method gives
''' (a part of the buying power or an amount, for the basket or for each symbol) at its last price,
''' at market or as the entry of a plan from a template. The positions are the group's basket, which
''' Close Basket (the focus list's, the Portfolio window's) closes.
''' </summary>
Friend Class frmBasket

    Private msGroup As String
    ''' <summary>The default broker's manager, which trades and keeps the basket.</summary>
    Private moManager As CTradePlanManager
    ''' <summary>
    ''' The default account found by Initialize. It stays Nothing without a default broker or
    ''' account, which makes buying power 0 and stops the Trade button.
    ''' </summary>
    Private moAccount As IAccount

    Public Sub New()
        InitializeComponent()
        Dim sIcon As String = modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico"
        If File.Exists(sIcon) Then Me.Icon = New Icon(sIcon)
    End Sub

    Protected Overrides Sub TranslateForm()
        colSymbol.Text = TL("Symbol")
        colName.Text = TL("Name")
        colPrice.Text = TL("Last")
        colQuantity.Text = TL("Quantity")
        lblAccountCaption.Text = TL("Account:")
        lblSide.Text = TL("Trade:")
        lblMethod.Text = TL("Invest:")
        lblTemplate.Text = TL("Trade plan:")
        cmdTrade.Text = TL("&Trade")
        cmdClose.Text = TL("&Close")
    End Sub

    Friend Sub Initialize(ByVal sGroup As String, ByVal asSymbol() As String, ByVal asCountry() As String, ByVal asExchange() As String, ByVal anSymbolType() As enuSymbolType, ByVal asName() As String)
        ' goBrokerManager may be Nothing. Then moManager and moAccount stay Nothing, the account
        ' shows as (none) and every price stays 0.
        Dim oBroker As IBrokerClient = If(goBrokerManager Is Nothing, Nothing, goBrokerManager.DefaultBroker)
        Dim oItem As ListViewItem
        msGroup = sGroup
        Me.Text = TL("Trade Basket - %1", sGroup)
        If oBroker IsNot Nothing Then
            moManager = TryCast(oBroker.TradePlanManager, CTradePlanManager)
            moAccount = oBroker.DefaultAccount
        End If
        ' moAccount is only set inside the broker check above, so oBroker is never Nothing when
        ' its name is read here.
        lblAccount.Text = If(moAccount Is Nothing, TL("(none)"), moAccount.AccountName & " (" & oBroker.Broker & ")")
        cboSide.Items.AddRange(New Object() {TL("Buy"), TL("Sell Short")})
        ' In the order of ITradePlanManager.enuInvestmentMethod.
        cboMethod.Items.AddRange(New Object() {TL("% of buying power, for the basket"), TL("Amount for the basket"), TL("Amount for each symbol"), TL("% of buying power, for each symbol")})
        cboTemplate.Items.Add(TL("(none)"))
        If moManager IsNot Nothing Then cboTemplate.Items.AddRange(moManager.TemplateNames.ToArray)
        cboSide.SelectedIndex = 0
        cboMethod.SelectedIndex = 0
        cboTemplate.SelectedIndex = 0
        ' A Nothing symbol array gives 0 To -1, an empty loop. The other arrays are read at the
        ' same index, so they must be at least as long as asSymbol.
        For nIndex As Integer = 0 To If(asSymbol Is Nothing, -1, asSymbol.Length - 1)
            Dim tTrade As New TypeThrottleTrade
            tTrade.oSymbol.sSymbol = asSymbol(nIndex)
            tTrade.oSymbol.sDisplaySymbol = asSymbol(nIndex)
            tTrade.oSymbol.sCountry = asCountry(nIndex)
            tTrade.oSymbol.sExchange = asExchange(nIndex)
            tTrade.oSymbol.nSymbolType = anSymbolType(nIndex)
            tTrade.nPeriodicity = enuPeriodicity.enuPeriodDaily
            tTrade.nCompression = 1
            If moManager IsNot Nothing Then tTrade.dLastPrice = moManager.SymbolPrice(tTrade.oSymbol.sSymbol, tTrade.oSymbol.sCountry, tTrade.oSymbol.sExchange, tTrade.oSymbol.nSymbolType)
            oItem = lvwSymbols.Items.Add(asSymbol(nIndex))
            oItem.SubItems.Add(asName(nIndex))
            oItem.SubItems.Add(tTrade.dLastPrice.ToString("0.00"))
            oItem.SubItems.Add("")
            oItem.Tag = tTrade
            ' Rows without a price start unchecked, and Quantities gives them no quantity even if
            ' they are checked later.
            oItem.Checked = tTrade.dLastPrice > 0
        Next
        Quantities()
    End Sub

    ''' <summary>Each chosen symbol's quantity: its share of the amount over its last price, in whole shares.</summary>
    Private Function Quantities() As List(Of TypeThrottleTrade)
        Dim colTrades As New List(Of TypeThrottleTrade)
        Dim dAmount, dEach As Double
        Dim nChecked As Integer = lvwSymbols.CheckedItems.Count
        ' Text that does not parse leaves the amount at 0, so every quantity becomes 0.
        Double.TryParse(txtAmount.Text, dAmount)
        Dim dBuyingPower As Double = If(moAccount Is Nothing, 0, moAccount.CurrentBP)
        Select Case CType(cboMethod.SelectedIndex, ITradePlanManager.enuInvestmentMethod)
            ' With 100,000 buying power, 10 typed and 4 rows checked, this gives 100000 * 10 / 100
            ' / 4 = 2,500 per symbol, so a 40.00 symbol gets Floor(62.5) = 62 shares. Math.Max
            ' keeps the divisor at 1 or more when nothing is checked.
            Case ITradePlanManager.enuInvestmentMethod.enuBasketPercOfBP : dEach = dBuyingPower * dAmount / 100 / Math.Max(nChecked, 1)
            Case ITradePlanManager.enuInvestmentMethod.enuBasketDollar : dEach = dAmount / Math.Max(nChecked, 1)
            Case ITradePlanManager.enuInvestmentMethod.enuSymbolDollar : dEach = dAmount
            ' Case Else covers the fourth item (percent of buying power for each symbol) and any
            ' index outside the list.
            Case Else : dEach = dBuyingPower * dAmount / 100
        End Select
        For Each oItem As ListViewItem In lvwSymbols.Items
            Dim tTrade As TypeThrottleTrade = CType(oItem.Tag, TypeThrottleTrade)
            ' Floor rounds down, so no symbol spends more than its share. A price of 0 gives a
            ' quantity of 0 instead of a division.
            tTrade.nQuantity = If(oItem.Checked AndAlso tTrade.dLastPrice > 0, CInt(Math.Floor(dEach / tTrade.dLastPrice)), 0)
            ' Index 0 of cboSide is Buy; any other index means Sell Short.
            tTrade.bLong = cboSide.SelectedIndex = 0
            tTrade.sAccount = If(moAccount Is Nothing, "", moAccount.AccountName)
            oItem.SubItems(3).Text = If(oItem.Checked, CStr(tTrade.nQuantity), "")
            ' Only positive quantities are returned. A checked symbol priced above its share shows
            ' 0 and is not traded.
            If tTrade.nQuantity > 0 Then colTrades.Add(tTrade)
        Next
        Return colTrades
    End Function

    Private Sub SettingChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboMethod.SelectedIndexChanged, cboSide.SelectedIndexChanged, txtAmount.TextChanged, lvwSymbols.ItemChecked
        ' The handlers fire while Initialize is still filling the combos and the list. This check
        ' waits until the list has rows and the last row added has its Tag, because Quantities
        ' casts every row's Tag.
        If lvwSymbols.Items.Count > 0 AndAlso lvwSymbols.Items(lvwSymbols.Items.Count - 1).Tag IsNot Nothing Then Quantities()
    End Sub

    Private Sub cmdTrade_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdTrade.Click
        Dim sError As String = ""
        ' Recomputed here so the trades match the current settings even if no change event has run
        ' since.
        Dim colTrades As List(Of TypeThrottleTrade) = Quantities()
        If moManager Is Nothing OrElse moAccount Is Nothing Then
            lblStatus.Text = TL("The default broker has no account.")
        ElseIf colTrades.Count = 0 Then
            lblStatus.Text = TL("No symbol gets a quantity.")
        Else
            ' Template index 0 is (none) and is sent as an empty name. TradeBasket returns how
            ' many trades it placed and fills sError with any message, which is added to the
            ' status.
            Dim nPlaced As Integer = moManager.TradeBasket(msGroup, colTrades, If(cboTemplate.SelectedIndex > 0, CStr(cboTemplate.SelectedItem), ""), sError)
            lblStatus.Text = TL("%1 of %2 trades of the basket '%3' placed in %4.", CStr(nPlaced), CStr(colTrades.Count), msGroup, moAccount.AccountName) & If(sError.Length > 0, " " & sError, "")
        End If
    End Sub

    Private Sub cmdClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

End Class
