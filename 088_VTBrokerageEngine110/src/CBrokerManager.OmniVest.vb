''' <summary>An order with its position relayed to the trade server, as the order events relay orders.</summary>
Partial Public Class CBrokerManager

	Private Sub SendOrderAndPositionToOmniVest(ByVal oOrder As IOrder, ByVal oPosition As IPosition) Implements IBrokerManager.SendOrderAndPositionToOmniVest
		Dim sError As String = ""
		If oOrder Is Nothing OrElse Not AccountTradedIntoElite(oOrder.AccountName) Then Exit Sub
		If Not moEliteTraderManager.SaveEliteTraderOrderAndPosition(oOrder, oPosition, mlistEliteAccounts.Item(oOrder.AccountName), False, (goGlobals.Mode = enuMode.LAB_MODE), sError) Then
			CLogUtils.LogIt(String.Format("{0},{1}: Failed to submit the order and position to EliteTrader/OmniVest server: {2}", oOrder.AccountName, oOrder.Symbol, sError), CLogUtils.enuLogFrequency.enuNormal)
		End If
	End Sub

End Class
