''' <summary>
''' The funds one unit of a trade plan ties up when it is entered on a symbol: what 100
''' VTTradeThrottle110 divides an account's buying power by to size a plan on options. The plan's
''' entry orders (the orders of its first step's first condition) are priced on the bar: a stock or
''' future leg at the bar's close times the symbol's margin, an option leg at its contract's close
''' times the contract's unit. Bought legs cost, sold legs bring their price in; a plan that takes
''' in more than it pays ties up what its sold legs would cost to buy back.
''' </summary>
Public Class CTradeSize

    Private ReadOnly moSymbol As INSSymbol
    Private ReadOnly mdEndDate As Date
    Private ReadOnly mdLastClose As Double
    Private ReadOnly mdEntryPrice As Double
    Private ReadOnly moOrderSupport As IOrderSupport
    Private ReadOnly msProfile As String
    Private ReadOnly mbStrategy As Boolean

    ''' <summary>
    ''' oSymbol is the underlying symbol, dEndDate and dLastClose its last bar; dEntryPrice, when
    ''' not 0, prices the stock legs instead of the close.
    ''' </summary>
    Public Sub New(ByVal oSymbol As INSSymbol, ByVal dEndDate As Date, ByVal dLastClose As Double, ByVal dEntryPrice As Double,
                   ByVal oOrderSupport As IOrderSupport, ByVal sProfile As String, ByVal bStrategy As Boolean)
        moSymbol = oSymbol
        mdEndDate = dEndDate
        mdLastClose = dLastClose
        mdEntryPrice = dEntryPrice
        moOrderSupport = oOrderSupport
        msProfile = sProfile
        mbStrategy = bStrategy
    End Sub

    ''' <summary>The funds one unit of the plan ties up on bar nEndRec of oDP; 0 when nothing can be priced.</summary>
    Public Function Margin(ByVal oDP As CNSDPBase, ByVal nEndRec As Integer, ByVal oPlan As ITradePlan) As Double
        Dim dDebit, dCredit, dBuyBack As Double
        Dim oEntry As ITradeCondition = EntryCondition(oPlan)
        If oEntry Is Nothing OrElse oDP Is Nothing OrElse nEndRec < 0 OrElse nEndRec >= oDP.NumRec Then Return 0

        For Each oOrder As ITradePlanOrder In oEntry.Orders
            Dim dWeight As Double = If(oOrder.QuantityPercent > 0, oOrder.QuantityPercent / 100.0, 1.0)
            Dim dValue As Double = LegValue(oDP, nEndRec, oOrder) * dWeight
            If CTradePlanUtils.IsBuy(oOrder.OrderAction) Then
                dDebit += dValue
            Else
                dCredit += dValue
                dBuyBack += dValue
            End If
        Next
        If dDebit - dCredit > 0 Then Return dDebit - dCredit
        Return dBuyBack
    End Function

    Private Shared Function EntryCondition(ByVal oPlan As ITradePlan) As ITradeCondition
        If oPlan Is Nothing OrElse oPlan.Steps.Count = 0 Then Return Nothing
        For Each oCondition As ITradeCondition In oPlan.Steps(0).Conditions
            If oCondition.Orders.Count > 0 Then Return oCondition
        Next
        Return Nothing
    End Function

    ''' <summary>One unit of the leg on the bar: an option at its contract's close times its unit, else the underlying's price times the symbol's margin.</summary>
    Private Function LegValue(ByVal oDP As CNSDPBase, ByVal nRec As Integer, ByVal oOrder As ITradePlanOrder) As Double
        If oOrder.OptionContract IsNot Nothing Then
            If oDP.OptionData Is Nothing Then Return 0
            Dim oContract As IOptionContract = oDP.OptionData.GetOptionContract(oOrder.OptionContract.Symbol)
            If oContract Is Nothing Then Return 0
            Dim nUnit As Integer = If(oOrder.OptionContract.Unit > 0, oOrder.OptionContract.Unit, 100)
            Return Math.Max(0, oContract.HistClose(oDP, nRec)) * nUnit
        End If
        Dim dPrice As Double = If(mdEntryPrice > 0, mdEntryPrice, oDP.Close(nRec))
        Dim dMargin As Double = If(moSymbol IsNot Nothing AndAlso moSymbol.Margin > 0, moSymbol.Margin, 1.0)
        Return dPrice * dMargin
    End Function
End Class
