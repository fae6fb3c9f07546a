' Cancels orders, closes positions, maintains accounts and places orders for a broker client whose
' state lives in in-memory collections (mcolAccounts, mcolOpenOrders, mcolOpenConfirmations,
' mcolOpenPositions and their history counterparts) backed by the mo*Data stores. Closing runs
' from CloseAllPositions, the per-account variants or CloseEntirePosition down to
' CloseSubPosition, and every actual close becomes a market GTC order sent through PlaceOrder.
' Before positions are closed, any applied trade plan is unapplied and open orders are cancelled.
' ResetAccount is DeleteAccount followed by AddAccount, so the account keeps its settings but
' starts again with a fresh balance. PlaceOrder resolves the symbol's data package and dates, may
' turn a market order into market-on-open, and then routes the created order either to open
' confirmations or to open orders for processing.
#Region "Imports"

Option Strict On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports SyvaNo
Imports SyvaNo.CLogUtils
Imports SyvaNo.Paper
Imports VelnoMex
Imports VelnoMex.modUtilityMain
Imports ZenveLor.modLocalize

#End Region

Partial Public Class CPaperClient
	Implements IBrokerClient, IOTDataNotifyTicks

#Region "CR Session Member Variables"

#End Region

#Region "Order Cancellation"

	''' <summary>
	''' Cancels open orders first and then open confirmations for the underlyer, and returns False
	''' at the first CancelOrder failure with sError as CancelOrder set it. No orders means True.
	''' </summary>
	Private Function CancelOrdersByUnderlyer(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef sError As String) As Boolean Implements IBrokerClient.CancelOrdersByUnderlyer
		Dim bRes As Boolean = True
		Dim oOrder As IOrder

		For Each oOrder In mcolOpenOrders.OrdersByUnderlyer(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)
			' Relies on the enum ordering: only orders whose event is at or before enuOrderLive
			' are cancelled, and later states are skipped.
			If oOrder.OrderEvent <= IOrder.enuOrderEvent.enuOrderLive Then
				bRes = bRes And CancelOrder(oOrder.OrderNumber, sError)
				If bRes = False Then Return False
			End If
		Next

		For Each oOrder In mcolOpenConfirmations.OrdersByUnderlyer(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)
			If oOrder.OrderEvent <= IOrder.enuOrderEvent.enuOrderLive Then
				bRes = bRes And CancelOrder(oOrder.OrderNumber, sError)
				If bRes = False Then Return False
			End If
		Next

		Return bRes
	End Function

	''' <summary>
	''' Cancels only open orders, not open confirmations. For an unknown account bRes keeps its
	''' default False and sError names the account.
	''' </summary>
	Private Function CancelAllOrdersInAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean Implements IBrokerClient.CancelAllOrdersInAccount
		Dim bRes As Boolean
		Dim colOrders As List(Of IOrder)
		Dim oOrder As IOrder

		If mcolAccounts.ContainsAccount(sAccountName) = True Then
			colOrders = mcolOpenOrders.OrdersByAccount(sAccountName)
			bRes = True
			For Each oOrder In colOrders
				' And does not short-circuit, so CancelOrder is still called for every remaining
				' order after a failure; the result stays False and sError holds the last error
				' written.
				bRes = bRes And CancelOrder(oOrder.OrderNumber, sError)
			Next
		Else
			sError = TL("The given account does not exist: '%1'", sAccountName)
		End If

		Return bRes
	End Function

#End Region

#Region "Account Maintenance"

	''' <summary>
	''' Unapplies the trade plan, cancels underlyer orders, then closes every sub-position either as
	''' one multi-leg order or one by one through CloseSubPosition. Returns True when no position
	''' manager exists for the underlyer.
	''' </summary>
	Private Function CloseEntirePosition(ByVal sAccountName As String, ByVal sUnderlyer As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal bMultiLegOrder As Boolean, ByRef sError As String) As Boolean Implements IBrokerClient.CloseEntirePosition

		Dim oPosition As IPosition
		Dim oPositionManager As IPositionManager
		Dim nLoopIndex As Integer
		Dim oOrderDetails As CTypePlaceOrderDetails
		Dim sOrderToken As String
		Dim sToken As String
		Dim bRes As Boolean = True

		' Make sure we reset the count to zero.
		nLoopIndex = 0

		' do we need to remove that trade plan for a symbol before closing positions.
		If Not moTradePlanManager Is Nothing Then
			' A trade plan that cannot be unapplied stops the close before any order is cancelled.
			If Not moTradePlanManager.UnapplyTradePlan(sAccountName, sUnderlyer, sCountry, sExchange, nSymbolType, sError) Then
				Return False
			End If
		End If

		' Cancel any open order for the several orders sent.
		If Not CancelOrdersByUnderlyer(sAccountName, sUnderlyer, sCountry, sExchange, nSymbolType, sToken) Then
			' A cancellation failure is only logged and closing goes on; its text goes to sToken,
			' so sError is not overwritten.
			LogIt(String.Format("{0}: Failed to cancel orders for symbol during position closure. Error: {1}", sUnderlyer, sToken), CLogUtils.enuLogFrequency.enuNormal)
		End If

		oPositionManager = mcolOpenPositions.Position(sAccountName, sUnderlyer, sCountry, sExchange, nSymbolType)
		If Not oPositionManager Is Nothing Then
			' A manager that has no sub-positions left is simply removed from the open positions.
			If oPositionManager.NumPositions > 0 Then
				' make sure we are obeying the multiLeg guidelines (even if not in simulated trading)
				bMultiLegOrder = ((bMultiLegOrder = True) AndAlso (oPositionManager.NumPositions >= 2))

				' Multi-leg is honoured only when requested and at least two sub-positions exist,
				' so a single position always closes through CloseSubPosition.
				If bMultiLegOrder Then
					' Build a multi leg order to close the flat underlyer.
					oOrderDetails = New CTypePlaceOrderDetails()
					oOrderDetails.bMultiLeg = True
					For Each oPosition In oPositionManager.Positions
						' Do we have a manually closed position that still needs to be purged?
						If oPosition.CloseableQuantity = 0.0F Then
							' A sub-position with nothing closeable is purged, the removal is
							' notified, and the whole manager goes once it is empty.
							oPositionManager.RemovePosition(oPosition)
							moNotifyManager.NotifyPositionEvent(Name, CNotificationManager.enuPositionEvent.enuPositionRemoved, oPosition)

							' do we need to remove the entire position?
							If oPositionManager.NumPositions = 0 Then
								mcolOpenPositions.RemovePosition(oPositionManager)
							End If
						Else
							' Closeable but with zero aggregate quantity: removed via
							' RemoveOpenPositionEx with True, no order leg is built.
							If oPosition.AggregateQuantity = 0.0F Then
								' Remove the position without generating a confirmation...
								RemoveOpenPositionEx(oPosition, True)
							Else
								' Account, underlyer, period and the market GTC settings come from
								' the first leg only. fQuantity stays 1 while per-leg sizes go in
								' afMultiLegQuantities.
								If nLoopIndex = 0 Then
									oOrderDetails.sAccountName = oPosition.AccountName
									oOrderDetails.sSymbol = oPosition.UnderlyerSymbol
									oOrderDetails.nPeriodicity = oPosition.Periodicity
									oOrderDetails.nCompression = oPosition.Compression
									oOrderDetails.nOrderType = IOrder.enuOrderType.enuMarket
									oOrderDetails.nOrderTIF = IOrder.enuTimeInForce.enuGTC
									oOrderDetails.sOrderRoute = COrderUtils.DefaultRoute
									oOrderDetails.fQuantity = 1
								End If

								' Each leg grows all five arrays by one and keeps earlier entries;
								' after three legs each array holds indexes 0 to 2 and nLoopIndex
								' is 3.
								ReDim Preserve oOrderDetails.asMultiLegSymbols(0 To nLoopIndex)
								ReDim Preserve oOrderDetails.anMutliLegSymbolTypes(0 To nLoopIndex)
								ReDim Preserve oOrderDetails.aoMultiLegOptionContracts(0 To nLoopIndex)
								ReDim Preserve oOrderDetails.anMultiLegOrderActions(0 To nLoopIndex)
								ReDim Preserve oOrderDetails.afMultiLegQuantities(0 To nLoopIndex)

								oOrderDetails.asMultiLegSymbols(nLoopIndex) = oPosition.Symbol
								oOrderDetails.anMutliLegSymbolTypes(nLoopIndex) = oPosition.SymbolType
								oOrderDetails.aoMultiLegOptionContracts(nLoopIndex) = oPosition.OptionContract

								' Long legs are sold, short legs covered at the absolute size:
								' CloseableQuantity -200 gives enuCover with 200.
								If oPosition.CloseableQuantity > 0.0F Then
									oOrderDetails.anMultiLegOrderActions(nLoopIndex) = IOrder.enuOrderAction.enuSell
								Else
									oOrderDetails.anMultiLegOrderActions(nLoopIndex) = IOrder.enuOrderAction.enuCover
								End If
								oOrderDetails.afMultiLegQuantities(nLoopIndex) = Math.Abs(oPosition.CloseableQuantity)

								nLoopIndex += 1
							End If
						End If
					Next

					' nNumLegs counts only legs actually added, not purged or removed
					' sub-positions.
					oOrderDetails.nNumLegs = nLoopIndex

					' The result is PlaceOrder's result; its token is not used further here.
					If PlaceOrder(oOrderDetails, sOrderToken, Nothing) = False Then
						sError = TL("The order to close the position for '%1' could not be placed!", oOrderDetails.sSymbol)
						Return False
					Else
						Return True
					End If
				Else
					' AndAlso stops further CloseSubPosition calls after the first failure,
					' leaving that failure's sError.
					For Each oPosition In oPositionManager.Positions
						bRes = bRes AndAlso CloseSubPosition(oPosition, sError)
						If bRes = False Then Exit For
					Next
				End If
			Else
				mcolOpenPositions.RemovePosition(oPositionManager)
			End If
		End If

		Return bRes
	End Function

	''' <summary>
	''' Cancels orders on the sub-position's own symbol, unapplies the trade plan of its underlyer,
	''' then purges, removes or closes it with one market GTC order. Returns True also when no
	''' position manager is found.
	''' </summary>
	Public Function CloseSubPosition(ByVal oSubPosition As IPosition, _
									ByRef sError As String) As Boolean Implements IBrokerClient.CloseSubPosition

		Dim sOrderToken As String
		Dim sNativeError As String = String.Empty

		Try
			Dim oOrderDetails As New CTypePlaceOrderDetails()

			Try
				' The result of CancelOrders is ignored; sError may be replaced by later steps.
				CancelOrders(oSubPosition.AccountName, oSubPosition.Symbol, oSubPosition.Country, oSubPosition.Exchange, oSubPosition.SymbolType, sError)

				' do we need to remove that trade plan for a symbol before closing positions.
				If Not moTradePlanManager Is Nothing Then
					If Not moTradePlanManager.UnapplyTradePlan(oSubPosition.AccountName, oSubPosition.UnderlyerSymbol, _
															   oSubPosition.UnderlyerCountry, oSubPosition.UnderlyerExchange, _
															   oSubPosition.UnderlyerSymbolType, sError) Then
						Return False
					End If
				End If

				With oSubPosition
					' The manager is looked up by the underlyer fields, not the sub-position's own
					' symbol.
					Dim oPositionManager As IPositionManager = mcolOpenPositions.Position(.AccountName, .UnderlyerSymbol, .UnderlyerCountry, .UnderlyerExchange, .UnderlyerSymbolType)
					If Not oPositionManager Is Nothing Then
						' Zero closeable quantity: purge without an order and drop the manager
						' once it has no positions.
						If oSubPosition.CloseableQuantity = 0.0F Then
							oPositionManager.RemovePosition(oSubPosition)
							moNotifyManager.NotifyPositionEvent(Name, CNotificationManager.enuPositionEvent.enuPositionRemoved, oSubPosition)
							' do we need to remove the entire position?
							If oPositionManager.NumPositions = 0 Then
								mcolOpenPositions.RemovePosition(oPositionManager)
							End If
						Else
							' Zero aggregate quantity: removed without a confirmation and returns
							' at once; the Finally block still runs.
							If oSubPosition.AggregateQuantity = 0.0F Then
								' Remove the position without generating a confirmation...
								RemoveOpenPositionEx(oSubPosition, True)
								Return True
							End If
							With oOrderDetails
								.sAccountName = oSubPosition.AccountName
								.sSymbol = oSubPosition.UnderlyerSymbol
								.OptionContract = oSubPosition.OptionContract
								.nPeriodicity = oSubPosition.Periodicity
								.nCompression = oSubPosition.Compression
								' Positive closeable quantity sells, otherwise covers; fQuantity
								' is the absolute value, so -50 covers 50.
								If oSubPosition.CloseableQuantity > 0.0F Then
									.nOrderAction = IOrder.enuOrderAction.enuSell
								Else
									.nOrderAction = IOrder.enuOrderAction.enuCover
								End If
								.nOrderType = IOrder.enuOrderType.enuMarket
								.nOrderTIF = IOrder.enuTimeInForce.enuGTC
								.sOrderRoute = COrderUtils.DefaultRoute
								.fQuantity = Math.Abs(oSubPosition.CloseableQuantity)
							End With

							' sError names the sub-position's own symbol, while the order was
							' built on the underlyer.
							If PlaceOrder(oOrderDetails, sOrderToken, Nothing) = False Then
								sError = TL("The order to close the position for '%1' could not be placed!", oSubPosition.Symbol)
								Return False
							End If
						End If
					End If
				End With

			Finally
				' The Finally block runs on every exit from the inner Try, including the early
				' Return statements. For an option, the data object is freed under the symbol
				' returned by OptionSymbolOSIToDalriza.
				If oSubPosition.SymbolType = enuSymbolType.enuSymbolTypeOption Then
					' The OSI option symbol is converted first because the data object is freed
					' under the converted symbol.
					Dim sExpirationSymbol As String = VelnoMex.modOptionsUtils.OptionSymbolOSIToDalriza(oSubPosition.Symbol)

					moDataManager.FreeDataObject(sExpirationSymbol, oSubPosition.Country, oSubPosition.Exchange, oSubPosition.SymbolType)
				End If
			End Try

			' Reached after an order is placed, after a purge, or when no position manager was
			' found.
			Return True

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)

			' The exception filter collects native exception details into sNativeError before
			' unwinding; after logging, the function ends and returns False.
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
					 "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)

		End Try
	End Function

	''' <summary>
	''' Closes every position manager of the account with bMultiLegOrder False. And keeps closing
	''' after a failure, with sError from the last failure. An unknown account returns False.
	''' </summary>
	Private Function CloseAllPositionsInAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean Implements IBrokerClient.CloseAllPositionsInAccount
		Dim colPositions As List(Of IPositionManager)
		Dim oPositionManager As IPositionManager
		Dim bRes As Boolean

		If mcolAccounts.ContainsAccount(sAccountName) = True Then
			colPositions = mcolOpenPositions.PositionsByAccount(sAccountName)
			bRes = True
			For Each oPositionManager In colPositions
				With oPositionManager
					bRes = bRes And CloseEntirePosition(.AccountName, .Symbol, .Country, .Exchange, .SymbolType, False, sError)
				End With
			Next
		Else
			sError = TL("The account does not exist: '%1'", sAccountName)
		End If

		Return bRes
	End Function

	''' <summary>
	''' Closes only sub-positions with positive aggregate quantity. Exit For leaves just the inner
	''' loop; later managers are still visited, and because And does not short-circuit, their first
	''' long sub-position is still passed to CloseSubPosition while the result stays False.
	''' </summary>
	Private Function CloseLongPositionsInAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean Implements IBrokerClient.CloseLongPositionsInAccount
		Dim colPositions As List(Of IPositionManager)
		Dim oPositionManager As IPositionManager
		Dim oPosition As IPosition
		Dim bRes As Boolean

		If mcolAccounts.ContainsAccount(sAccountName) = True Then
			colPositions = mcolOpenPositions.PositionsByAccount(sAccountName)
			bRes = True
			For Each oPositionManager In colPositions
				For Each oPosition In oPositionManager.Positions
					With oPosition
						If .AggregateQuantity > 0.0F Then
							bRes = bRes And CloseSubPosition(oPosition, sError)
							If bRes = False Then Exit For
						End If
					End With
				Next
			Next
		Else
			sError = TL("The account does not exist: '%1'", sAccountName)
		End If

		Return bRes
	End Function

	''' <summary>
	''' Mirror of the long variant for negative aggregate quantities, with the same loop and And
	''' behaviour.
	''' </summary>
	Private Function CloseShortPositionsInAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean Implements IBrokerClient.CloseShortPositionsInAccount
		Dim colPositions As List(Of IPositionManager)
		Dim oPositionManager As IPositionManager
		Dim oPosition As IPosition
		Dim bRes As Boolean
		If mcolAccounts.ContainsAccount(sAccountName) = True Then
			colPositions = mcolOpenPositions.PositionsByAccount(sAccountName)
			bRes = True
			For Each oPositionManager In colPositions
				For Each oPosition In oPositionManager.Positions
					With oPosition
						If .AggregateQuantity < 0.0F Then
							bRes = bRes And CloseSubPosition(oPosition, sError)
							If bRes = False Then Exit For
						End If
					End With
				Next
			Next
		Else
			sError = TL("The account does not exist: '%1'", sAccountName)
		End If

		Return bRes
	End Function

	''' <summary>
	''' Covers every account without checking any, each manager closed leg by leg through
	''' CloseEntirePosition.
	''' </summary>
	Private Function CloseAllPositions(ByRef sError As String) As Boolean Implements IBrokerClient.CloseAllPositions
		Dim oPositionManager As IPositionManager
		Dim bRes As Boolean

		bRes = True
		For Each oPositionManager In mcolOpenPositions.Positions
			With oPositionManager
				bRes = bRes And CloseEntirePosition(.AccountName, .Symbol, .Country, .Exchange, .SymbolType, False, sError)
			End With
		Next

		Return bRes
	End Function

	''' <summary>
	''' Requires cash above zero and margin from 0.01 to 1.0. A name already present returns True
	''' without changing anything; any validation failure leaves the default False.
	''' </summary>
	Private Function AddAccount(ByVal sAccountNumber As String, _
			ByVal sAccountName As String, _
			ByVal dCash As Double, _
			ByRef oCommissions As ICommissions, _
			ByVal dMargin As Double, _
			ByVal bDefaultAccount As Boolean, _
			ByVal dDate As Date, _
			ByRef sError As String) As Boolean Implements IBrokerClient.AddAccount

		Dim oAccount As IAccount

		If dCash > 0.0 Then
			If dMargin >= 0.01 And dMargin <= 1.0 Then
				If mcolAccounts.ContainsAccount(sAccountName) = False Then
					oAccount = New CAccount
					With oAccount
						.AccountName = sAccountName
						.AccountNumber = sAccountNumber
						.Margin = dMargin
						.OpeningBalance = dCash
						.CurrentCash = dCash
						.CurrentEquity = dCash
						If dMargin > 0.0 Then
							' Buying power is equity over margin: 50000 cash at margin 0.5 gives
							' 100000.
							.CurrentBP = .CurrentEquity / .Margin
						Else
							.CurrentBP = .CurrentEquity
						End If
						.Commissions.SetCommissions(oCommissions)
						.TaxType = IAccount.enuTaxType.enuTaxable
						' The opening cash is also recorded as a deposit transaction dated dDate.
						.AddTransaction(dDate, IAccount.enuTransactionType.enuDeposit, .CurrentCash, "Opening balance")
					End With

					' Added to the collection before SetDefaultAccount, which only acts on
					' accounts mcolAccounts already contains.
					mcolAccounts.AddAccount(oAccount.AccountName, oAccount)
					moAccountData.Add(oAccount)
					moNotifyManager.NotifyAccountEvent(Broker, CNotificationManager.enuAccountEvent.enuAccountAdded, oAccount)

					If bDefaultAccount = True Then SetDefaultAccount(oAccount.AccountName)
				End If
				Return True
			Else
				' The message gives the range as 1 to 100 while the checked value is the fraction
				' 0.01 to 1.0.
				sError = TL("The maximum margin value must be numeric value between %1 and %2.", 1, 100)
			End If
		Else
			sError = TL("No cash amount was given to start the account with.")
		End If

	End Function

	''' <summary>
	''' Keeps number, commissions, margin and default flag, deletes with bLeaveOne False and re-adds
	''' with a fixed 50000 cash dated OT_Now. Unknown or undeletable accounts return False.
	''' </summary>
	Private Function ResetAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean Implements IBrokerClient.ResetAccount
		Dim oAccount As IAccount
		Dim sAccountNumber As String
		Dim oCommissions As ICommissions
		Dim dMargin As Double
		Dim bDefaultAccount As Boolean

		If mcolAccounts.ContainsAccount(sAccountName) Then
			oAccount = mcolAccounts.Account(sAccountName)
			sAccountNumber = oAccount.AccountNumber
			oCommissions = oAccount.Commissions
			dMargin = oAccount.Margin
			bDefaultAccount = oAccount.DefaultAccount

			' The last account may be deleted here because it is reopened straight away.
			If DeleteAccount(sAccountName, False, sError) Then
				Return AddAccount(sAccountNumber, sAccountName, 50000.0, oCommissions, dMargin, bDefaultAccount, goGlobals.OT_Now(), sError)
			End If
		Else
			sError = TL("The account does not exist: '%1'", sAccountName)
		End If

	End Function

	''' <summary>
	''' After the collection moves the default flag, every account is persisted because other
	''' accounts' flags may have changed. An unknown name returns False with no message.
	''' </summary>
	Private Function SetDefaultAccount(ByVal sAccountName As String) As Boolean Implements ZenveLor.IBrokerClient.SetDefaultAccount
		Dim oAccount As IAccount

		If mcolAccounts.ContainsAccount(sAccountName) = True Then
			mcolAccounts.SetDefaultAccount(sAccountName)
			For Each oAccount In mcolAccounts.Accounts
				moAccountData.Update(oAccount)
			Next

			moNotifyManager.NotifyAccountEvent(Broker, CNotificationManager.enuAccountEvent.enuAccountDefaultChanged, mcolAccounts.Account(sAccountName))
			Return True
		End If

	End Function

	''' <summary>
	''' Deletes with bLeaveOne False, so even the last account goes; stops at the first failure with
	''' its sError.
	''' </summary>
	Public Function DeleteAllAccounts(ByRef sError As String) As Boolean Implements IBrokerClient.DeleteAllAccounts
		Dim oAccount As IAccount
		Dim sNativeError As String = String.Empty

		Try
			For Each oAccount In mcolAccounts.Accounts
				If DeleteAccount(oAccount.AccountName, False, sError) = False Then Return False
			Next

			Return True
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
				   "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
		End Try

	End Function

	''' <summary>
	''' Public entry point that refuses to delete the last remaining account.
	''' </summary>
	Public Function DeleteAccount(ByVal sAccountName As String, ByRef sError As String) As Boolean Implements IBrokerClient.DeleteAccount

		Dim sNativeError As String = String.Empty


		Try

			Return DeleteAccount(sAccountName, True, sError)

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & _
				   vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
		End Try

	End Function

	''' <summary>
	''' Clears the account from the persisted stores, trade plans, open and history positions,
	''' orders and confirmations, moves the default elsewhere if needed, notifies and then removes
	''' the account itself. Any refusal returns False with sError set.
	''' </summary>
	Public Function DeleteAccount(ByVal sAccountName As String, ByVal bLeaveOne As Boolean, ByRef sError As String) As Boolean
		Dim oAccount As IAccount
		Dim oPositionManager As IPositionManager
		Dim oOrder As IOrder
		Dim colPositions As List(Of IPositionManager)

		Dim sNativeError As String = String.Empty

		Try
			If mcolAccounts.ContainsAccount(sAccountName) = True Then
				'Only allow the deletion of an account if it is not the last account or
				'the bLeaveOne flag is false.
				If bLeaveOne = False OrElse mcolAccounts.NumAccounts > 1 Then

					moAccountData.Remove(sAccountName)
					moOrderData.RemoveAllByAccount(sAccountName)
					moConfirmationData.RemoveAllByAccount(sAccountName)
					moPositionData.RemoveAllByAccount(sAccountName)
					'remove the plans associated with the account.
					If Not moTradePlanManager Is Nothing Then
						moTradePlanManager.RemovePlansByAccount(sAccountName)
					End If

					colPositions = mcolOpenPositions.PositionsByAccount(sAccountName)
					For Each oPositionManager In colPositions
						mcolOpenPositions.RemovePosition(oPositionManager)
					Next

					colPositions = mcolHistPositions.PositionsByAccount(sAccountName)
					For Each oPositionManager In colPositions
						mcolHistPositions.RemovePosition(oPositionManager)
					Next

					For Each oOrder In mcolOpenOrders.OrdersByAccount(sAccountName)
						mcolOpenOrders.RemoveOrder(oOrder.OrderNumber)
					Next

					For Each oOrder In mcolHistOrders.OrdersByAccount(sAccountName)
						mcolHistOrders.RemoveOrder(oOrder.OrderNumber)
					Next

					For Each oOrder In mcolOpenConfirmations.OrdersByAccount(sAccountName)
						mcolOpenConfirmations.RemoveOrder(oOrder.OrderNumber)
					Next

					For Each oOrder In mcolHistConfirmations.OrdersByAccount(sAccountName)
						mcolHistConfirmations.RemoveOrder(oOrder.OrderNumber)
					Next

					If mcolAccounts.Account(sAccountName).DefaultAccount = True And _
							mcolAccounts.NumAccounts > 1 Then
						For Each oAccount In mcolAccounts.Accounts
							' Case-insensitive comparison; the first account with a different name
							' becomes the default.
							If StrComp(oAccount.AccountName, sAccountName, CompareMethod.Text) <> 0 Then
								SetDefaultAccount(oAccount.AccountName)
								Exit For
							End If
						Next
					End If

					' Notified before removal because the account is fetched from mcolAccounts for
					' the event.
					moNotifyManager.NotifyAccountEvent(Broker, CNotificationManager.enuAccountEvent.enuAccountRemoved, mcolAccounts.Account(sAccountName))
					mcolAccounts.RemoveAccount(sAccountName)
					Return True
				Else
					sError = TL("You must have at least (%1) account at all times.", 1)
				End If
			Else
				sError = TL("The account does not exist: '%1'", sAccountName)
			End If

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
				   "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
		End Try

	End Function

#End Region

#Region "Order Maintenance"

	''' <summary>
	''' sOrderToken carries the order token on success and the failure reason otherwise. A symbol
	''' that cannot be resolved returns the default False.
	''' </summary>
	Private Function PlaceOrder(ByVal oOrderDetails As CTypePlaceOrderDetails, ByRef sOrderToken As String, ByRef aoOrdersToSubmit As List(Of ITradePlanOrder)) As Boolean Implements IBrokerClient.PlaceOrder
		Dim dEntryTime As Date
		Dim dDate1 As Date
		Dim dDate2 As Date
		Dim nBarNum As Integer
		Dim dOpeningPrice As Double
		Dim sSymbol As String
		Dim sCountry As String
		Dim sExchange As String
		Dim nSymbolType As enuSymbolType
		Dim dBid As Double
		Dim dAsk As Double
		Dim oDataPackage As CNSDPBase
		Dim oOrder As IOrder
		Dim oTradePlanOrder As ITradePlanOrder

		Dim sError As String
		Dim oSymbolTradePeriod As INSTradePeriodPC

		If GetSymbolDetails(oOrderDetails.sSymbol, sCountry, sExchange, nSymbolType, _
									dBid, dAsk, -1) Then
			' Registers this client for tick updates on the symbol before the data package is
			' fetched.
			moDataManager.NotifyTicks(oOrderDetails.sSymbol, sCountry, sExchange, _
			  nSymbolType, CType(Me, IOTDataNotifyTicks))

			oDataPackage = moDataManager.GetDP(oOrderDetails.sSymbol, sCountry, sExchange, _
					nSymbolType, oOrderDetails.nPeriodicity, oOrderDetails.nCompression)

			' Without a data package or with no records the order cannot be timed.
			If oDataPackage Is Nothing OrElse oDataPackage.NumRec <= 0 Then
				sOrderToken = "No Data"
				Return False
			End If

			' For a calculated period the order details switch to the base periodicity and
			' compression, and the base-frame package is used from here on.
			If oDataPackage.Period.Calculated Then
				oOrderDetails.nPeriodicity = oDataPackage.Period.BasePeriodicity
				oOrderDetails.nCompression = oDataPackage.Period.BaseCompression
				oDataPackage = oDataPackage.GetDP(enuDPConfirmation.enuDPConfirmationTimeFrame, oOrderDetails.nPeriodicity, oOrderDetails.nCompression)
				If oDataPackage Is Nothing OrElse oDataPackage.NumRec <= 0 Then
					sOrderToken = "No Data"
					Return False
				End If
			End If

			oSymbolTradePeriod = oDataPackage.TradePeriod(oOrderDetails.nPeriodicity, oOrderDetails.nCompression)

			' nBarNum below zero means the end of the loaded data was not found.
			moDataManager.GetLastBarInfo(oDataPackage, True, nBarNum, dDate1, dOpeningPrice)
			If nBarNum < 0 Then
				sOrderToken = "Could not find end of data, if trading non-time based charts ensure you have enough data loaded in the base time frame."
				Return False
			End If

			' DetermineDates works from the last bar's date and the current time, yielding the
			' entry time and dDate2 passed to CreateOrder.
			If DetermineDates(oSymbolTradePeriod, _
									dDate1, _
									oOrderDetails.nOrderType, _
									oOrderDetails.dStopPrice, _
									Now, _
									dEntryTime, _
									dDate2, _
									sError) = False Then
				sOrderToken = sError
				Return False
			End If

			' In sim mode a market order without a stop price becomes market-on-open; otherwise
			' only a market order outside the trading session does.
			If moOTUtility.SimMode = True Then
				' Convert a market order to a market on open order if there is no price...
				If oOrderDetails.nOrderType = IOrder.enuOrderType.enuMarket And oOrderDetails.dStopPrice = 0.0 Then
					oOrderDetails.nOrderType = IOrder.enuOrderType.enuMarketOpen
				End If
			Else
				' Check for an order submitted outside of market hours...
				If oOrderDetails.nOrderType = IOrder.enuOrderType.enuMarket And Not oSymbolTradePeriod.InSession(dEntryTime) Then
					' Convert to a market on open order...
					oOrderDetails.nOrderType = IOrder.enuOrderType.enuMarketOpen
				End If
			End If

			oOrder = CreateOrder(oOrderDetails, oDataPackage, nBarNum, dDate2, dEntryTime)
			sOrderToken = oOrder.Token
			' Assign order token to the order to submit
			If oOrder.MultiLeg AndAlso aoOrdersToSubmit IsNot Nothing Then
				For Each oTradePlanOrder In aoOrdersToSubmit
					oTradePlanOrder.OrderToken = sOrderToken
				Next
			End If
			' If the account requires confirmation of trades, then put the order in the open
			' confirmations collection instead of the open orders collection...
			If mcolAccounts.Account(oOrder.AccountName).RequireNotificationConfirmation = True AndAlso _
					oOrder.Submitted = False AndAlso oOrder.MultiLeg = False Then
				' Only single-leg, not yet submitted orders of accounts that require confirmation
				' wait in open confirmations; they are notified as submitted and return True
				' without processing.
				AddOpenConfirmation(oOrder)
				moNotifyManager.NotifyOrderEvent(Broker, CNotificationManager.enuOrderEvent.enuOrderSubmitted, oOrder)
			Else
				AddOpenOrder(oOrder)
				' The order goes into the open collection before processing, and the result of
				' ProcessOrder becomes the result of the call; a refused order hands back its reason.
				If ProcessOrder(oOrder, oDataPackage, nBarNum, dEntryTime) Then Return True
				sOrderToken = oOrder.Message
				Return False
			End If

			Return True
		Else
			' The message travels back in sOrderToken, not sError.
			sOrderToken = TL("The symbol information for '%1' could not be loaded.", oOrderDetails.sSymbol)
		End If

	End Function

#End Region

End Class
