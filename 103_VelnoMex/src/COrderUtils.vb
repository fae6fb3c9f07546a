' Static helpers for trade-plan orders. They classify order types, turn order enums into display
' text, and convert between absolute price levels and offsets in points, percent, ATRs or pips.
' They also decide whether a working order should be replaced and simulate fill prices from a
' bar's open, high, low and close. Offsets flow from SetOrderLevel through CalculateOffset into
' the order; GetOrderLevels rebuilds prices from them with GetPriceFromOffset, and ReplaceOrder
' compares those prices with what was submitted. No state is held, and every public member wraps
' its body in the same filtered Try that logs and returns the type's default.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports enuOrderAction = ZenveLor.IOrder.enuOrderAction
Imports enuOrderType = ZenveLor.IOrder.enuOrderType
Imports enuTimeInForce = ZenveLor.IOrder.enuTimeInForce
Imports enuOrderClass = ZenveLor.IOrder.enuOrderClass
Imports enuOrderEvent = ZenveLor.IOrder.enuOrderEvent
Imports enuOffsetDirection = ZenveLor.IOrder.enuOffsetDirection
Imports enuOffsetUnit = ZenveLor.IOrder.enuOffsetUnit
Imports enuConditionType = ZenveLor.ITradeCondition.enuConditionType
''' <summary>
''' The type predicates overlap: enuStopLimit is both a limit and a stop order, and the reserve and
''' discretionary types count as limit orders. Code that branches on them must test the narrowest
''' type first, as SetOrderLevel does.
''' </summary>
Public Class COrderUtils

	''' <summary>
	''' Private so the class cannot be created; every other member is Shared.
	''' </summary>
	Private Sub New()

	End Sub

	''' <summary>
	''' True for the five market variants plus enuBarOpen; GetBaseOrderSupport uses this to pick
	''' which types funds also receive.
	''' </summary>
	Public Shared Function IsMarketOrder(ByVal nOrderType As enuOrderType) As Boolean

		Const cPROC As String = "IsMarketOrder"

		Dim sKey As String = String.Empty

		Try


			IsMarketOrder = nOrderType = enuOrderType.enuMarket Or _
																	nOrderType = enuOrderType.enuMarketOpen Or _
																	nOrderType = enuOrderType.enuMarketClose Or _
																	nOrderType = enuOrderType.enuMarketTrail Or _
																	nOrderType = enuOrderType.enuMarketTTO Or _
																	nOrderType = enuOrderType.enuBarOpen


		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			' Only exceptions for which FilterNativeException returns True are caught here, and
			' they are logged with the managed stack trace plus the native text held in sKey. The
			' result was never assigned, so the caller gets False; exceptions the filter rejects
			' propagate. Every Catch in this class follows this pattern, returning False, 0,
			' Nothing or an empty result as the member's type gives.
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' Besides the plain limit variants, enuStopLimit, the discretionary types and the reserve
	''' types are limit orders here, so enuReserveTTO is both a limit order and a TTO order.
	''' </summary>
	Public Shared Function IsLimitOrder(ByVal nOrderType As enuOrderType) As Boolean

		Const cPROC As String = "IsLimitOrder"

		Dim sKey As String = String.Empty

		Try

			' OrElse binds more loosely than Or, so the six Or comparisons form one term; the two
			' helper calls run only when none of them matched.
			IsLimitOrder = nOrderType = enuOrderType.enuLimit Or _
																	nOrderType = enuOrderType.enuLimitClose Or _
																	nOrderType = enuOrderType.enuLimitOpen Or _
																	nOrderType = enuOrderType.enuLimitTrail Or _
																	nOrderType = enuOrderType.enuLimitTTO Or _
																	nOrderType = enuOrderType.enuStopLimit OrElse _
																	IsDiscretionaryOrder(nOrderType) OrElse _
																	IsReserveOrder(nOrderType)


		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' True for five TTO types spread over two Case lines that give the same result; everything
	''' else is False.
	''' </summary>
	Public Shared Function IsTTOOrder(ByVal nOrderType As enuOrderType) As Boolean

		Const cPROC As String = "IsTTOOrder"

		Dim sKey As String = String.Empty

		Try

			Select Case nOrderType
				Case enuOrderType.enuLimitTTO, enuOrderType.enuMarketTTO, enuOrderType.enuStopTTO
					IsTTOOrder = True
				Case enuOrderType.enuReserveTTO, enuOrderType.enuTTOOrder
					IsTTOOrder = True
				Case Else
					IsTTOOrder = False
			End Select

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' Only three types count as stops; enuStopTrail and enuTrailingStop do not, so trailing stops
	''' go through IsTrailingOrder instead.
	''' </summary>
	Public Shared Function IsStopOrder(ByVal nOrderType As enuOrderType) As Boolean

		Const cPROC As String = "IsStopOrder"

		Dim sKey As String = String.Empty

		Try

			IsStopOrder = nOrderType = enuOrderType.enuStopMarket Or _
																	nOrderType = enuOrderType.enuStopLimit Or _
																	nOrderType = enuOrderType.enuStopTTO


		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' enuReserveDisc is both discretionary and reserve, so IsLimitOrder reaches it through either
	''' check.
	''' </summary>
	Public Shared Function IsDiscretionaryOrder(ByVal nOrderType As enuOrderType) As Boolean

		Const cPROC As String = "IsDiscretionaryOrder"

		Dim sKey As String = String.Empty

		Try

			Select Case nOrderType
				Case enuOrderType.enuDiscretionary, enuOrderType.enuReserveDisc
					Return True
				Case Else
					Return False
			End Select

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' Reserve, discretionary reserve and reserve TTO; enuReservePEG is not included.
	''' </summary>
	Public Shared Function IsReserveOrder(ByVal nOrderType As enuOrderType) As Boolean

		Const cPROC As String = "IsReserveOrder"

		Dim sKey As String = String.Empty

		Try

			IsReserveOrder = nOrderType = enuOrderType.enuReserve Or _
																	nOrderType = enuOrderType.enuReserveDisc Or _
																	nOrderType = enuOrderType.enuReserveTTO


		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' Only enuTrailingStop; enuStopTrail, enuLimitTrail and enuMarketTrail all return False.
	''' </summary>
	Public Shared Function IsTrailingOrder(ByVal nOrderType As enuOrderType) As Boolean

		Const cPROC As String = "IsTrailingOrder"

		Dim sKey As String = String.Empty

		Try

			IsTrailingOrder = nOrderType = enuOrderType.enuTrailingStop

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' Only the plain Limit and Market types; every variant of them returns False.
	''' </summary>
	Public Shared Function SupportsTimeTrigger(ByVal nOrderType As enuOrderType) As Boolean

		Const cPROC As String = "SupportsTimeTrigger"

		Dim sKey As String = String.Empty

		Try

			Select Case nOrderType
				Case enuOrderType.enuLimit
					Return True
				Case enuOrderType.enuMarket
					Return True
				Case Else
					Return False
			End Select

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' These five types are exactly the ones ReplaceOrder has a price-delta case for. A type added
	''' here without a case there keeps a delta of 0, and ReplaceOrder then returns False for it.
	''' </summary>
	Public Shared Function IsAdjustable(ByVal nOrderType As enuOrderType) As Boolean

		Const cPROC As String = "IsAdjustable"

		Dim sKey As String = String.Empty

		Try

			Select Case nOrderType
				Case enuOrderType.enuLimit, enuOrderType.enuLimitOpen, enuOrderType.enuStopMarket, enuOrderType.enuTrailingStop, enuOrderType.enuStopLimit
					Return True
				Case Else
					Return False
			End Select

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' Only plain Limit and StopMarket orders may be virtual dependents.
	''' </summary>
	Public Shared Function IsVirtualDependentAllowed(ByVal nOrderType As enuOrderType) As Boolean

		Const cPROC As String = "IsVirtualDependentAllowed"

		Dim sKey As String = String.Empty

		Try

			Select Case nOrderType
				Case enuOrderType.enuLimit, enuOrderType.enuStopMarket
					Return True
				Case Else
					Return False
			End Select

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' Looks only at conditions of type enuOrder. Each order's stop unit is checked if it is a stop
	''' type and its limit unit if it is a limit type, so a StopLimit has both checked. Non-order
	''' conditions, empty order lists and no match all fall off the end, returning the Boolean
	''' default False.
	''' </summary>
	Public Shared Function HasVirtualDependent(ByVal oCondition As ITradeCondition) As Boolean

		Const cPROC As String = "HasVirtualDependent"

		Dim sKey As String = String.Empty

		Try

			If oCondition.ConditionType = enuConditionType.enuOrder Then
				For Each oTPOrder As ITradePlanOrder In oCondition.Orders
					' Checked independently of the limit test below, so either side of a StopLimit
					' can produce True.
					If IsStopOrder(oTPOrder.OrderType) Then
						If oTPOrder.StopOffsetUnit = enuOffsetUnit.enuOffsetVirtualLevel Then
							Return True
						End If
					End If
					If IsLimitOrder(oTPOrder.OrderType) Then
						If oTPOrder.LimitOffsetUnit = enuOffsetUnit.enuOffsetVirtualLevel Then
							Return True
						End If
					End If
				Next
			End If

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' Same scan limited to orders of one leg, with bStopLoss choosing the side: True looks only at
	''' virtual stop offsets, False only at virtual limit offsets. Example: a StopLimit on leg 2
	''' with a virtual stop offset and a points limit offset gives True for (2, True) and False for
	''' (2, False).
	''' </summary>
	Public Shared Function HasVirtualDependent(ByVal oCondition As ITradeCondition, ByVal nLegID As Integer, ByVal bStopLoss As Boolean) As Boolean

		Const cPROC As String = "HasVirtualDependent"

		Dim sKey As String = String.Empty

		Try

			If oCondition.ConditionType = enuConditionType.enuOrder Then
				For Each oTPOrder As ITradePlanOrder In oCondition.Orders
					If oTPOrder.LegID = nLegID Then
						If IsStopOrder(oTPOrder.OrderType) Then
							If oTPOrder.StopOffsetUnit = enuOffsetUnit.enuOffsetVirtualLevel Then
								If bStopLoss Then
									Return True
								End If
							End If
						End If
						If IsLimitOrder(oTPOrder.OrderType) Then
							If oTPOrder.LimitOffsetUnit = enuOffsetUnit.enuOffsetVirtualLevel Then
								If Not bStopLoss Then
									Return True
								End If
							End If
						End If
					End If
				Next
			End If

			' Explicit False when no order of the leg matched the requested side.
			Return False

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' The stop test comes first, so a StopLimit is judged by its stop offset unit alone and its
	''' limit unit is never read. Types that are neither stop nor limit fall through and return
	''' False.
	''' </summary>
	Public Shared Function IsVirtualDependent(ByVal oTPOrder As ITradePlanOrder) As Boolean

		Const cPROC As String = "IsVirtualDependent"

		Dim sKey As String = String.Empty

		Try

			If IsStopOrder(oTPOrder.OrderType) Then
				Return (oTPOrder.StopOffsetUnit = enuOffsetUnit.enuOffsetVirtualLevel)
			ElseIf IsLimitOrder(oTPOrder.OrderType) Then
				Return (oTPOrder.LimitOffsetUnit = enuOffsetUnit.enuOffsetVirtualLevel)
			End If

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' Returns fixed literals without passing them through TL, unlike most of the other ToString
	''' helpers. An unknown class gives "UNK" rather than an empty string.
	''' </summary>
	Public Shared Function OrderClassToString(ByVal nOrderClass As enuOrderClass) As String

		Const cPROC As String = "OrderClassToString"

		Dim sKey As String = String.Empty

		Try

			Select Case nOrderClass
				Case enuOrderClass.enuStockFuture
					Return "SYM"
				Case enuOrderClass.enuCall
					Return "CALL"
				Case enuOrderClass.enuPut
					Return "PUT"
				Case enuOrderClass.enuSpread
					Return "SPREAD"
				Case enuOrderClass.enuSpreadA
					Return "SPREAD A"
				Case enuOrderClass.enuSpreadB
					Return "SPREAD B"
				Case Else
					Return "UNK"
			End Select

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' Each label goes through TL; an unlisted action returns "" directly.
	''' </summary>
	Public Shared Function OrderActionToString(ByVal nOrderAction As enuOrderAction) As String

		Const cPROC As String = "OrderActionToString"

		Dim sKey As String = String.Empty

		Try

			Select Case nOrderAction
				Case enuOrderAction.enuBuy
					Return TL("Buy")
				Case enuOrderAction.enuCover
					Return TL("Cover")
				Case enuOrderAction.enuSell
					Return TL("Sell")
				Case enuOrderAction.enuSellShort
					Return TL("Short")
				Case enuOrderAction.enuNoAction
					Return TL("-")
				Case Else
					Return ""
			End Select

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' One label per type, each passed through TL; an unlisted type returns "" directly.
	''' </summary>
	Public Shared Function OrderTypeToString(ByVal nOrderType As enuOrderType) As String

		Const cPROC As String = "OrderTypeToString"

		Dim sKey As String = String.Empty

		Try

			Select Case nOrderType
				Case enuOrderType.enuAON
					Return TL("All or Nothing")
				Case enuOrderType.enuBarOpen
					Return TL("Bar on Open")
				Case enuOrderType.enuCondOrdLimit
					Return TL("Conditional Limit")
				Case enuOrderType.enuCondOrdMarket
					Return TL("Conditional Market")
				Case enuOrderType.enuDiscretionary
					Return TL("Descretionary")
				Case enuOrderType.enuHidden
					Return TL("Hidden")
				Case enuOrderType.enuLimit
					Return TL("Limit")
				Case enuOrderType.enuLimitClose
					Return TL("Limit on Close")
				Case enuOrderType.enuLimitOpen
					Return TL("Limit on Open")
				Case enuOrderType.enuLimitTrail
					Return TL("Limit Trail")
				Case enuOrderType.enuLimitTTO
					Return TL("Limit TTO")
				Case enuOrderType.enuMarket
					Return TL("Market")
				Case enuOrderType.enuMarketClose
					Return TL("Market on Close")
				Case enuOrderType.enuMarketOpen
					Return TL("Market on Open")
				Case enuOrderType.enuMarketTrail
					Return TL("Market Trail")
				Case enuOrderType.enuMarketTTO
					Return TL("Market TTO")
				Case enuOrderType.enuNoOrder
					Return TL("No Order")
				Case enuOrderType.enuNormal
					Return TL("Normal")
				Case enuOrderType.enuNOW
					Return TL("NOW")
				Case enuOrderType.enuPartial
					Return TL("Partial")
				Case enuOrderType.enuPNP
					Return TL("PNP")
				Case enuOrderType.enuReserve
					Return TL("Reserve")
				Case enuOrderType.enuReserveDisc
					Return TL("Disc. Reserve")
				Case enuOrderType.enuReservePEG
					Return TL("Reserve PEG")
				Case enuOrderType.enuReserveTTO
					Return TL("Reserve TTO")
				Case enuOrderType.enuStopLimit
					Return TL("Stop Limit")
				Case enuOrderType.enuStopMarket
					Return TL("Stop Market")
				Case enuOrderType.enuStopTrail
					Return TL("Stop Trailing")
				Case enuOrderType.enuStopTTO
					Return TL("Stop TTO")
				Case enuOrderType.enuThru
					Return TL("Thru")
				Case enuOrderType.enuTrailingStop
					Return TL("Trailing Stop")
				Case enuOrderType.enuTTOOrder
					Return TL("TTO")
				Case Else
					Return ""
			End Select

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' Time-in-force labels go through TL; unlisted values return "".
	''' </summary>
	Public Shared Function OrderTIFToString(ByVal nOrderTIF As enuTimeInForce) As String

		Const cPROC As String = "OrderTIFToString"

		Dim sKey As String = String.Empty

		Try

			Select Case nOrderTIF
				Case enuTimeInForce.enuDay
					Return TL("Day")
				Case enuTimeInForce.enuDayNB
					Return TL("Day NB")
				Case enuTimeInForce.enuDayPlus
					Return TL("Day+")
				Case enuTimeInForce.enuGTC
					Return TL("GTC")
				Case enuTimeInForce.enuIOC
					Return TL("IOC")
				Case enuTimeInForce.enuOPG
					Return TL("OPG")
				Case enuTimeInForce.enuNone
					Return TL("None")
				Case Else
					Return ""
			End Select

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' Two-letter codes passed through TL. enuNoOrder sends an empty string through TL, which
	''' differs from the Else branch that returns "" without it.
	''' </summary>
	Public Shared Function OrderAbbreviation(ByVal nOrderType As enuOrderType) As String

		Const cPROC As String = "OrderAbbreviation"

		Dim sKey As String = String.Empty

		Try

			Select Case nOrderType
				Case enuOrderType.enuAON
					Return TL("AN")
				Case enuOrderType.enuBarOpen
					Return TL("BO")
				Case enuOrderType.enuCondOrdLimit
					Return TL("CL")
				Case enuOrderType.enuCondOrdMarket
					Return TL("CM")
				Case enuOrderType.enuDiscretionary
					Return TL("DS")
				Case enuOrderType.enuHidden
					Return TL("HD")
				Case enuOrderType.enuLimit
					Return TL("LI")
				Case enuOrderType.enuLimitClose
					Return TL("LC")
				Case enuOrderType.enuLimitOpen
					Return TL("LO")
				Case enuOrderType.enuLimitTrail
					Return TL("LR")
				Case enuOrderType.enuLimitTTO
					Return TL("LT")
				Case enuOrderType.enuMarket
					Return TL("MA")
				Case enuOrderType.enuMarketClose
					Return TL("MC")
				Case enuOrderType.enuMarketOpen
					Return TL("MO")
				Case enuOrderType.enuMarketTrail
					Return TL("MR")
				Case enuOrderType.enuMarketTTO
					Return TL("MT")
				Case enuOrderType.enuNormal
					Return TL("NM")
				Case enuOrderType.enuNOW
					Return TL("NW")
				Case enuOrderType.enuPartial
					Return TL("PT")
				Case enuOrderType.enuPNP
					Return TL("PN")
				Case enuOrderType.enuReserve
					Return TL("RV")
				Case enuOrderType.enuReserveDisc
					Return TL("RD")
				Case enuOrderType.enuReservePEG
					Return TL("RP")
				Case enuOrderType.enuReserveTTO
					Return TL("RT")
				Case enuOrderType.enuStopLimit
					' StopLimit has its own abbreviation, separate from the "LI" used for
					' Limit.
					Return TL("SL")
				Case enuOrderType.enuStopMarket
					Return TL("SM")
				Case enuOrderType.enuStopTrail
					Return TL("SR")
				Case enuOrderType.enuStopTTO
					Return TL("ST")
				Case enuOrderType.enuThru
					Return TL("TH")
				Case enuOrderType.enuTrailingStop
					Return TL("TS")
				Case enuOrderType.enuTTOOrder
					Return TL("TT")
				Case enuOrderType.enuNoOrder
					Return TL("")
				Case Else
					Return ""
			End Select

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' Event names are returned as literals without TL; unlisted events give "".
	''' </summary>
	Public Shared Function OrderEventToString(ByVal nOrderEvent As enuOrderEvent) As String

		Const cPROC As String = "OrderEventToString"

		Dim sKey As String = String.Empty

		Try

			Select Case nOrderEvent
				Case enuOrderEvent.enuOrderAcknowleged
					Return "Acknowledged"
				Case enuOrderEvent.enuOrderCanceled
					Return "Canceled"
				Case enuOrderEvent.enuOrderCancelRejected
					Return "Cancel Rejected"
				Case enuOrderEvent.enuOrderEnter
					Return "Enter"
				Case enuOrderEvent.enuOrderExecuted
					Return "Executed"
				Case enuOrderEvent.enuOrderExecuting
					Return "Executing"
				Case enuOrderEvent.enuOrderLive
					Return "Live"
				Case enuOrderEvent.enuOrderNotSubmitted
					Return "Not Submitted"
				Case enuOrderEvent.enuOrderPendingCancel
					Return "Pending Cancel"
				Case enuOrderEvent.enuOrderPriceUpdate
					Return "Price Update"
				Case enuOrderEvent.enuOrderRejected
					Return "Rejected"
				Case enuOrderEvent.enuOrderRemoved
					Return "Removed"
				Case enuOrderEvent.enuOrderReplacePlaced
					Return "Replace Placed"
				Case enuOrderEvent.enuOrderReplaceRejected
					Return "Replace Rejected"
				Case enuOrderEvent.enuOrderStopped
					Return "Stopped"
				Case enuOrderEvent.enuOrderSubmitted
					Return "Submitted"
				Case enuOrderEvent.enuOrderExpired
					Return "Expired"
				Case Else
					Return ""
			End Select

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' enuAboveClose and enuBelowClose display as "Last" because their basis in the offset math is
	''' the close of the current record.
	''' </summary>
	Public Shared Function OffsetDirectionToString(ByVal nDirection As enuOffsetDirection) As String

		Const cPROC As String = "OffsetDirectionToString"

		Dim sKey As String = String.Empty

		Try

			Select Case nDirection
				Case enuOffsetDirection.enuAboveClose
					Return TL("Above Last")
				Case enuOffsetDirection.enuAboveHigh
					Return TL("Above High")
				Case enuOffsetDirection.enuBelowClose
					Return TL("Below Last")
				Case enuOffsetDirection.enuBelowLow
					Return TL("Below Low")
				Case enuOffsetDirection.enuAbovePriorFill
					Return TL("Above Prior Fill")
				Case enuOffsetDirection.enuBelowPriorFill
					Return TL("Below Prior Fill")
				Case enuOffsetDirection.enuAboveClosePrior
					Return TL("Above Close Prior Bar")
				Case enuOffsetDirection.enuAboveHighPrior
					Return TL("Above High Prior Bar")
				Case enuOffsetDirection.enuBelowClosePrior
					Return TL("Below Close Prior Bar")
				Case enuOffsetDirection.enuBelowLowPrior
					Return TL("Below Low Prior Bar")
				Case enuOffsetDirection.enuBelowOpen
					Return TL("Below Open")
				Case enuOffsetDirection.enuAboveOpen
					Return TL("Above Open")
				Case enuOffsetDirection.enuBidAskSpread
					Return TL("Bid-Ask Spread")
				Case Else
					Return ""
			End Select

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' enuOffsetUnitNone shows as "Actual Value" because, like enuOffsetVirtualLevel, it makes the
	''' offset math treat the stored offset as the price itself.
	''' </summary>
	Public Shared Function OffsetUnitToString(ByVal nUnit As enuOffsetUnit) As String

		Const cPROC As String = "OffsetUnitToString"

		Dim sKey As String = String.Empty

		Try

			Select Case nUnit
				Case enuOffsetUnit.enuOffsetUnitNone
					Return TL("Actual Value")
				Case enuOffsetUnit.enuOffsetUnitATR
					Return TL("ATRs")
				Case enuOffsetUnit.enuOffsetUnitPercent
					Return TL("Percent")
				Case enuOffsetUnit.enuOffsetUnitPoints
					Return TL("Points")
				Case enuOffsetUnit.enuOffsetUnitPip
					Return TL("PIPs")
				Case enuOffsetUnit.enuOffsetVirtualLevel
					Return TL("Virtual Level")
				Case Else
					Return ""
			End Select

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' Fixed defaults; each property returns a literal inside the standard error wrapper.
	''' </summary>
	Public Shared ReadOnly Property DefaultQuantity() As Single
		Get

			Const cPROC As String = "DefaultQuantity"

			Dim sKey As String = String.Empty

			Try

				Return 100

			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

			End Try

		End Get
	End Property

	''' <summary>
	''' Used wherever an order's ATRPeriods is zero or negative: in SetOrderLevel, GetOrderLevels
	''' and both GetPriceFromOffset overloads.
	''' </summary>
	Public Shared ReadOnly Property DefaultATRPeriods() As Integer
		Get

			Const cPROC As String = "DefaultATRPeriods"

			Dim sKey As String = String.Empty

			Try

				Return 14

			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

			End Try

		End Get
	End Property

	Public Shared ReadOnly Property DefaultQuantityPercent() As Single
		Get

			Const cPROC As String = "DefaultQuantityPercent"

			Dim sKey As String = String.Empty

			Try

				Return 100

			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

			End Try

		End Get
	End Property

	''' <summary>
	''' The only route offered by GetBaseOrderSupport, which also sets it as that support object's
	''' default.
	''' </summary>
	Public Shared ReadOnly Property DefaultRoute() As String
		Get

			Const cPROC As String = "DefaultRoute"

			Dim sKey As String = String.Empty

			Try

				Return "Default"

			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

			End Try

		End Get
	End Property

	''' <summary>
	''' True only for a submitted, unfilled order that has an order number and token, is not already
	''' in the replace-placed state, and is of an adjustable type. Its newly computed price in
	''' oOrderDetails must also differ from the submitted one by at least one tick. oOrderDetails is
	''' normally filled by GetOrderLevels.
	''' </summary>
	Public Shared Function ReplaceOrder(ByVal oTradePlanOrder As ITradePlanOrder, ByVal oOrderDetails As CTypePlaceOrderDetails, ByVal dTickSize As Double, ByVal dCurrentClose As Double) As Boolean

		Const cPROC As String = "ReplaceOrder"

		Dim sKey As String = String.Empty

		Try

			Dim dDelta As Double

			'have we already replaced this order?
			If oTradePlanOrder.OrderEvent = enuOrderEvent.enuOrderReplacePlaced Then
				Return False
			ElseIf oTradePlanOrder.OrderSubmitted = False Or oTradePlanOrder.OrderFilled Then
				Return False
			ElseIf String.IsNullOrEmpty(oTradePlanOrder.OrderNumber) = True Or String.IsNullOrEmpty(oTradePlanOrder.OrderToken) = True Then
				Return False
			End If

			' Non-adjustable types stop here, so the Select below only ever sees the five
			' IsAdjustable types.
			If Not IsAdjustable(oTradePlanOrder.OrderType) Then Return False
			' A zero or negative tick falls back to 0.01, so RoundPrice has a step and the final
			' comparison has a threshold.
			If dTickSize <= 0.0# Then
				dTickSize = 0.01
			End If

			Select Case oTradePlanOrder.OrderType

				Case enuOrderType.enuStopMarket
					' Rounding the absolute difference to the tick removes floating-point noise.
					' Submitted 50.00 and new 50.03 with tick 0.01 gives 3 ticks, 0.03, so True;
					' new 50.004 is 0.4 ticks, rounds to 0, so False.
					dDelta = RoundPrice(Math.Abs(oTradePlanOrder.SubmittedPrice - oOrderDetails.dStopPrice), dTickSize)
				Case enuOrderType.enuLimit
					dDelta = RoundPrice(Math.Abs(oTradePlanOrder.SubmittedPrice - oOrderDetails.dLimitPrice), dTickSize)
				Case enuOrderType.enuLimitOpen
					dDelta = RoundPrice(Math.Abs(oTradePlanOrder.SubmittedPrice - oOrderDetails.dLimitPrice), dTickSize)
				Case enuOrderType.enuStopLimit
					' For a StopLimit, SubmittedPrice is compared with the limit price first; only
					' when that moved less than a tick is the submitted stop compared with the new
					' stop. A move of either one is enough.
					dDelta = RoundPrice(Math.Abs(oTradePlanOrder.SubmittedPrice - oOrderDetails.dLimitPrice), dTickSize)
					If CompareDoubles(dDelta, dTickSize) < 0 Then
						dDelta = RoundPrice(Math.Abs(oTradePlanOrder.SubmittedStopPrice - oOrderDetails.dStopPrice), dTickSize)
					End If
				Case enuOrderType.enuTrailingStop
					' Trailing stops compare SubmittedStopPrice with dTrailOffset, which
					' GetOrderLevels stores as a distance from the close rather than a price.
					dDelta = RoundPrice(Math.Abs(oTradePlanOrder.SubmittedStopPrice - oOrderDetails.dTrailOffset), dTickSize)

			End Select

			' Equality counts, so a move of exactly one tick triggers a replace.
			Return (CompareDoubles(dDelta, dTickSize) >= 0)

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' Turns an absolute price dLevel into the offset stored on the order, in the order's own
	''' direction, unit and ATR periods, so GetPriceFromOffset can later rebuild the price. oOrder
	''' refers to the same object as oTPOrder, so the caller's order is changed, including
	''' ATRPeriods when it is defaulted.
	''' </summary>
	Public Shared Sub SetOrderLevel(ByVal oTPOrder As ITradePlanOrder, ByVal oDP As CNSDPBase, ByVal dRecentOrderLevel As Double, _
																	ByVal nRec As Integer, ByVal dLevel As Double, ByVal bRoundToTick As Boolean, ByVal bStopPrice As Boolean)

		Const cPROC As String = "SetOrderLevel"

		Dim sKey As String = String.Empty

		Try
			Dim oOrder As ITradePlanOrder

			If oTPOrder Is Nothing Then Exit Sub
			' Missing or empty data leaves the order unchanged.
			If (oDP Is Nothing) OrElse (oDP.NumRec <= 0) Then Exit Sub
			' A negative nRec means the latest record: with 250 records it becomes 249.
			If nRec < 0 Then nRec = oDP.NumRec - 1

			oOrder = oTPOrder

			With oOrder
				If .ATRPeriods <= 0 Then .ATRPeriods = DefaultATRPeriods

				' Select Case True runs the first case whose expression is True. StopLimit is
				' tested first because it also passes IsLimitOrder and IsStopOrder, and only here
				' does bStopPrice choose which of its two offsets is written. Other types ignore
				' bStopPrice, and types matching no case, such as market orders, are left as they
				' were.
				Select Case True
					Case .OrderType = enuOrderType.enuStopLimit
						If bStopPrice Then
							.StopOffset = CalculateOffset(oDP, nRec, _
																						.StopOffsetDirection, _
																						.StopOffsetUnit, _
																						.ATRPeriods, _
																						dRecentOrderLevel, _
																						dLevel, _
																						oDP.TickSize, _
																						bRoundToTick)
						Else
							.LimitOffset = CalculateOffset(oDP, nRec, _
																						.LimitOffsetDirection, _
																						.LimitOffsetUnit, _
																						.ATRPeriods, _
																						dRecentOrderLevel, _
																						dLevel, _
																						oDP.TickSize, _
																						bRoundToTick)
						End If
					' Covers plain limits and the reserve and discretionary types that
					' IsLimitOrder accepts.
					Case IsLimitOrder(.OrderType)
						.LimitOffset = CalculateOffset(oDP, nRec, _
																						 .LimitOffsetDirection, _
																						 .LimitOffsetUnit, _
																						 .ATRPeriods, _
																						 dRecentOrderLevel, _
																						 dLevel, _
																						 oDP.TickSize, _
																						 bRoundToTick)
					Case IsStopOrder(.OrderType)
						.StopOffset = CalculateOffset(oDP, nRec, _
																					.StopOffsetDirection, _
																					.StopOffsetUnit, _
																					.ATRPeriods, _
																					dRecentOrderLevel, _
																					dLevel, _
																					oDP.TickSize, _
																					bRoundToTick)
					' Trailing stops keep their offset in the stop fields, like stop orders.
					Case IsTrailingOrder(.OrderType)
						.StopOffset = CalculateOffset(oDP, nRec, _
																					.StopOffsetDirection, _
																					.StopOffsetUnit, _
																					.ATRPeriods, _
																					dRecentOrderLevel, _
																					dLevel, _
																					oDP.TickSize, _
																					bRoundToTick)

				End Select

			End With

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Sub

	''' <summary>
	''' Inverse of GetPriceFromOffset: it picks a basis price for the direction, then expresses
	''' dLevel's distance from that basis in the requested unit. Example: enuAboveClose, close 100,
	''' level 102 gives 2 in Points and 2 in Percent, and 0.5 in ATRs when the ATR is 4. The
	''' prior-bar directions read record nRec - 1, so they need nRec of at least 1.
	''' </summary>
	Public Shared Function CalculateOffset(ByVal oDP As CNSDPBase, ByVal nRec As Integer, _
																	 ByVal nDirection As enuOffsetDirection, ByVal nUnit As enuOffsetUnit, ByVal nATRPeriods As Integer, ByVal dEntry As Double, _
																	 ByVal dLevel As Double, ByVal dTickSize As Double, ByVal bRoundToTick As Boolean) As Double

		Const cPROC As String = "CalculateOffset"

		Dim sKey As String = String.Empty

		Try

			Dim dBasis As Double
			Dim dOffset As Double

			' enuBidAskSpread has no case here, so its basis stays 0. The PriorFill directions use
			' dEntry, which SetOrderLevel passes in as the recent order level.
			Select Case nDirection
				Case enuOffsetDirection.enuAboveClose, enuOffsetDirection.enuBelowClose
					dBasis = oDP.Close(nRec)
				Case enuOffsetDirection.enuAboveHigh
					dBasis = oDP.High(nRec)
				Case enuOffsetDirection.enuBelowLow
					dBasis = oDP.Low(nRec)
				Case enuOffsetDirection.enuAbovePriorFill, enuOffsetDirection.enuBelowPriorFill
					dBasis = dEntry
				Case enuOffsetDirection.enuAboveClosePrior, enuOffsetDirection.enuBelowClosePrior
					dBasis = oDP.Close(nRec - 1)
				Case enuOffsetDirection.enuAboveHighPrior
					dBasis = oDP.High(nRec - 1)
				Case enuOffsetDirection.enuBelowLowPrior
					dBasis = oDP.Low(nRec - 1)
				Case enuOffsetDirection.enuBelowOpen, enuOffsetDirection.enuAboveOpen
					dBasis = oDP.Open(nRec)
			End Select

			' Rounding both basis and level before subtracting makes Points offsets whole
			' multiples of the tick.
			If bRoundToTick Then
				dBasis = RoundPrice(dBasis, dTickSize)
				dLevel = RoundPrice(dLevel, dTickSize)
			End If

			Select Case nUnit
				Case enuOffsetUnit.enuOffsetUnitATR
					' The ATR is read at nRec - 1, the record before the basis, which is also
					' where GetPriceFromOffset reads it when rebuilding the price.
					dOffset = CalculateATROffset(nDirection, oDP.ATREx(nRec - 1, nATRPeriods), dLevel, dBasis)
				Case enuOffsetUnit.enuOffsetUnitPercent
					dOffset = CalculatePercentOffset(nDirection, dLevel, dBasis)
				Case enuOffsetUnit.enuOffsetUnitPoints
					dOffset = CalculatePointsOffset(nDirection, dLevel, dBasis)
				Case enuOffsetUnit.enuOffsetUnitPip
					dOffset = CalculatePIPOffset(nDirection, oDP.ProfitData.Pip, dLevel, dBasis)
				' For these units the offset is the level itself, unchanged by direction or basis.
				Case enuOffsetUnit.enuOffsetUnitNone, enuOffsetUnit.enuOffsetVirtualLevel
					dOffset = dLevel
			End Select

			' The final rounding snaps the offset in its own unit to the tick size. With tick
			' 0.25, a percent offset of 0.53 is 2.12 ticks, which becomes 2 ticks, or 0.5.
			If bRoundToTick Then dOffset = RoundPrice(dOffset, dTickSize)

			Return dOffset

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)


		End Try

	End Function

	''' <summary>
	''' Above directions return level minus basis and Below directions return basis minus level, so
	''' a level on the named side gives a positive result before dividing by the ATR. Example:
	''' BelowLow, low 40, level 37, ATR 2 gives 1.5. Unlisted directions such as enuBidAskSpread
	''' return 0. dATR is widened to Double, so a zero ATR yields Infinity or NaN instead of an
	''' exception.
	''' </summary>
	Public Shared Function CalculateATROffset(ByVal nDirection As enuOffsetDirection, ByVal dATR As Single, ByVal dLevel As Double, ByVal dBasis As Double) As Double

		Const cPROC As String = "CalculateATROffset"

		Dim sKey As String = String.Empty

		Try

			Select Case nDirection
				Case enuOffsetDirection.enuAboveClose, enuOffsetDirection.enuAboveClosePrior, enuOffsetDirection.enuAboveHigh, enuOffsetDirection.enuAboveHighPrior
					Return (dLevel - dBasis) / dATR
				Case enuOffsetDirection.enuBelowClose, enuOffsetDirection.enuBelowClosePrior, enuOffsetDirection.enuBelowLow, enuOffsetDirection.enuBelowLowPrior
					Return (dBasis - dLevel) / dATR
				Case enuOffsetDirection.enuAbovePriorFill
					Return (dLevel - dBasis) / dATR
				Case enuOffsetDirection.enuBelowPriorFill
					Return (dBasis - dLevel) / dATR
				Case enuOffsetDirection.enuBelowOpen
					Return (dBasis - dLevel) / dATR
				Case enuOffsetDirection.enuAboveOpen
					Return (dLevel - dBasis) / dATR
			End Select

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' Same sign rule, expressed as a percent of the basis: AboveHigh with high 50 and level 51
	''' gives 2. A zero basis yields Infinity or NaN, and unlisted directions return 0.
	''' </summary>
	Public Shared Function CalculatePercentOffset(ByVal nDirection As enuOffsetDirection, ByVal dLevel As Double, ByVal dBasis As Double) As Double

		Const cPROC As String = "CalculatePercentOffset"

		Dim sKey As String = String.Empty

		Try

			Select Case nDirection
				Case enuOffsetDirection.enuAboveClose, enuOffsetDirection.enuAboveClosePrior, enuOffsetDirection.enuAboveHigh, enuOffsetDirection.enuAboveHighPrior
					Return ((dLevel - dBasis) / dBasis) * 100.0#
				Case enuOffsetDirection.enuBelowClose, enuOffsetDirection.enuBelowClosePrior, enuOffsetDirection.enuBelowLow, enuOffsetDirection.enuBelowLowPrior
					Return ((dBasis - dLevel) / dBasis) * 100.0#
				Case enuOffsetDirection.enuAbovePriorFill
					Return ((dLevel - dBasis) / dBasis) * 100.0#
				Case enuOffsetDirection.enuBelowPriorFill
					Return ((dBasis - dLevel) / dBasis) * 100.0#
				Case enuOffsetDirection.enuBelowOpen
					Return ((dBasis - dLevel) / dBasis) * 100.0#
				Case enuOffsetDirection.enuAboveOpen
					Return ((dLevel - dBasis) / dBasis) * 100.0#
			End Select

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)


		End Try

	End Function

	''' <summary>
	''' Same sign rule as the ATR and percent versions, returning the raw price difference:
	''' BelowClose with close 20 and level 19.5 gives 0.5.
	''' </summary>
	Public Shared Function CalculatePointsOffset(ByVal nDirection As enuOffsetDirection, ByVal dLevel As Double, ByVal dBasis As Double) As Double

		Const cPROC As String = "CalculatePointsOffset"

		Dim sKey As String = String.Empty

		Try

			Select Case nDirection
				Case enuOffsetDirection.enuAboveClose, enuOffsetDirection.enuAboveClosePrior, enuOffsetDirection.enuAboveHigh, enuOffsetDirection.enuAboveHighPrior
					Return (dLevel - dBasis)
				Case enuOffsetDirection.enuBelowClose, enuOffsetDirection.enuBelowClosePrior, enuOffsetDirection.enuBelowLow, enuOffsetDirection.enuBelowLowPrior
					Return (dBasis - dLevel)
				Case enuOffsetDirection.enuAbovePriorFill
					Return (dLevel - dBasis)
				Case enuOffsetDirection.enuBelowPriorFill
					Return (dBasis - dLevel)
				Case enuOffsetDirection.enuBelowOpen
					Return (dBasis - dLevel)
				Case enuOffsetDirection.enuAboveOpen
					Return (dLevel - dBasis)
			End Select

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' Same sign rule, with the difference divided by the pip size: AboveClose with close 1.2000,
	''' level 1.2050 and pip 0.0001 gives 50.
	''' </summary>
	Public Shared Function CalculatePIPOffset(ByVal nDirection As enuOffsetDirection, ByVal dPIP As Double, ByVal dLevel As Double, ByVal dBasis As Double) As Double

		Const cPROC As String = "CalculatePIPOffset"

		Dim sKey As String = String.Empty

		Try

			Select Case nDirection
				Case enuOffsetDirection.enuAboveClose, enuOffsetDirection.enuAboveClosePrior, enuOffsetDirection.enuAboveHigh, enuOffsetDirection.enuAboveHighPrior
					Return (dLevel - dBasis) / dPIP
				Case enuOffsetDirection.enuBelowClose, enuOffsetDirection.enuBelowClosePrior, enuOffsetDirection.enuBelowLow, enuOffsetDirection.enuBelowLowPrior
					Return (dBasis - dLevel) / dPIP
				Case enuOffsetDirection.enuAbovePriorFill
					Return (dLevel - dBasis) / dPIP
				Case enuOffsetDirection.enuBelowPriorFill
					Return (dBasis - dLevel) / dPIP
				Case enuOffsetDirection.enuBelowOpen
					Return (dBasis - dLevel) / dPIP
				Case enuOffsetDirection.enuAboveOpen
					Return (dLevel - dBasis) / dPIP
			End Select

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' Fills the four ByRef prices for an option. Live data from the data manager is tried first,
	''' then the prices carried on oOptionData. All four outputs are reset to 0 first, so a failed
	''' lookup never leaves stale values.
	''' </summary>
	Public Shared Sub GetOptionPrice(ByVal bBuyOrCover As Boolean, _
																	 ByVal sSymbol As String, ByVal sCountry As String, _
																	 ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, _
																	 ByVal oOptionData As IOptionContract, _
																	 ByRef dOpenPrice As Double, ByRef dHighPrice As Double, _
																	 ByRef dLowPrice As Double, ByRef dClosePrice As Double, _
																	 ByVal oDataManager As IDataManager)

		Const cPROC As String = "GetOptionPrice"

		Dim sKey As String = String.Empty

		Try

			Dim oOTRTData As IOTRTData
			Dim sRICS As String

			dOpenPrice = 0
			dHighPrice = 0
			dLowPrice = 0
			dClosePrice = 0

			' The plain symbol is looked up first. Only if it is absent is a symbol built from the
			' contract's call flag, underlying, expiration and strike tried, and if neither exists
			' oOTRTData stays Nothing.
			If oDataManager.ContainsDataObject(sSymbol, sCountry, sExchange, nSymbolType) Then

				oOTRTData = oDataManager.GetDataObject(sSymbol, sCountry, sExchange, nSymbolType)

			Else

				sRICS = BuildOptionSymbolDalriza(oOptionData.Contract.Call, oOptionData.Contract.UnderlyingSymbol, oOptionData.Contract.ExpirationDate, oOptionData.Contract.StrikePrice)

				If oDataManager.ContainsDataObject(sRICS, sCountry, sExchange, nSymbolType) Then _
					oOTRTData = oDataManager.GetDataObject(sRICS, sCountry, sExchange, nSymbolType)

			End If

			If Not (oOTRTData Is Nothing) Then

				dOpenPrice = oOTRTData.GetRTFieldDouble(enuField.enuFieldOpen)
				dHighPrice = oOTRTData.GetRTFieldDouble(enuField.enuFieldHigh)
				dLowPrice = oOTRTData.GetRTFieldDouble(enuField.enuFieldLow)

				' Buys and covers take the ask and sells and shorts take the bid, the side each
				' one would trade against.
				If bBuyOrCover Then
					dClosePrice = oOTRTData.GetRTFieldDouble(enuField.enuFieldAsk)
				Else
					dClosePrice = oOTRTData.GetRTFieldDouble(enuField.enuFieldBid)
				End If

			End If

			'if we don't have a close, use what ever price we have (open)
			If dClosePrice = 0 Then
				dOpenPrice = oOptionData.Open
				dHighPrice = oOptionData.High
				dLowPrice = oOptionData.Low
				If bBuyOrCover Then
					dClosePrice = oOptionData.Ask
				Else
					dClosePrice = oOptionData.Bid
				End If

				If dOpenPrice = 0 Then
					dOpenPrice = dClosePrice
				End If
				If dHighPrice = 0 Then
					dHighPrice = dClosePrice
				End If
				If dLowPrice = 0 Then
					dLowPrice = dClosePrice
				End If
			End If

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Sub

	''' <summary>
	''' Fills oOrderDetails with prices rebuilt from the order's stored offsets at record nCalcRec,
	''' using the option contract GetOptionContract returns for the order. ReplaceOrder compares
	''' these prices with what was submitted.
	''' </summary>
	Public Shared Sub GetOrderLevels(ByVal oTPOrder As ITradePlanOrder, ByVal oDP As CNSDPBase, ByVal nCalcRec As Integer, ByVal dRecentOrderLevel As Double, _
																	 ByVal dCurrentClose As Double, ByRef oOrderDetails As CTypePlaceOrderDetails)

		Const cPROC As String = "GetOrderLevels"

		Dim sKey As String = String.Empty

		Try

			If (oDP Is Nothing) OrElse (oDP.NumRec <= 0) Then Exit Sub
			' Records 0 and 1 return early, leaving oOrderDetails untouched, so the nCalcRec - 1
			' reads below always use record 1 or later.
			If nCalcRec <= 1 Then Exit Sub
			' oOrderDetails is ByRef, so a details object created here reaches the caller.
			If oOrderDetails Is Nothing Then oOrderDetails = New CTypePlaceOrderDetails

			Dim bBuyOrCover As Boolean
			Dim dTrailPrice As Double

			With oTPOrder

				' Passed as bLong to GetPriceFromOffset, where it chooses ask or bid for
				' spread-based offsets.
				bBuyOrCover = (oTPOrder.OrderAction = enuOrderAction.enuBuy) Or (oTPOrder.OrderAction = enuOrderAction.enuCover)

				If .ATRPeriods <= 0 Then .ATRPeriods = DefaultATRPeriods

				'if problems with this level of code consider using oTradePlanOrder.GetOptionContract()
				'that function will check to see if the order is an Option, and if so it will return
				'the IOption object for the option on the strategy.  If the order is on the underlying/
				'basis, then the underlying/basis is returned (passed in oDP.ProfitData.Parent).
				If IsLimitOrder(.OrderType) Then
					' A StopLimit passes both this test and the stop test below, so both its limit
					' and stop prices are filled.
					oOrderDetails.dLimitPrice = GetPriceFromOffset(oDP, oTPOrder.GetOptionContract(oDP, nCalcRec), nCalcRec, .ATRPeriods, .LimitOffset, .LimitOffsetDirection, .LimitOffsetUnit, dRecentOrderLevel, bBuyOrCover, True)
				End If
				If IsStopOrder(.OrderType) Then
					oOrderDetails.dStopPrice = GetPriceFromOffset(oDP, oTPOrder.GetOptionContract(oDP, nCalcRec), nCalcRec, .ATRPeriods, .StopOffset, .StopOffsetDirection, .StopOffsetUnit, dRecentOrderLevel, bBuyOrCover, True)
				End If
				' For market types StopOffset is read as an absolute stop price and only rounded;
				' a zero or negative offset leaves dStopPrice as it was.
				If IsMarketOrder(.OrderType) And (.StopOffset > 0) Then
					oOrderDetails.dStopPrice = RoundPrice(.StopOffset, oDP.TickSize)
				End If
				If IsTrailingOrder(.OrderType) Then
					dTrailPrice = GetPriceFromOffset(oDP, oTPOrder.GetOptionContract(oDP, nCalcRec), nCalcRec, .ATRPeriods, .StopOffset, .StopOffsetDirection, .StopOffsetUnit, dRecentOrderLevel, bBuyOrCover, True)
					' Stored as a distance from the current close: close 50.00 and trail price
					' 48.50 with tick 0.01 give 1.50.
					oOrderDetails.dTrailOffset = RoundPrice(Math.Abs(oDP.Close(nCalcRec) - dTrailPrice), oDP.TickSize)
				End If

			End With

			' Set whenever the method gets this far, even if no type branch matched.
			oOrderDetails.dLastPrice = dCurrentClose

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Sub

	''' <summary>
	''' Variant without an option contract: converts the offset from its unit into a price distance,
	''' then adds it to or subtracts it from the basis the direction names. Example: 1.5 ATRs with
	''' an ATR of 2 at nCalcRec - 1 is 3, and BelowLow with low 40 gives 37.
	''' </summary>
	Public Shared Function GetPriceFromOffset(ByVal oDP As CNSDPBase, ByVal nCalcRec As Integer, ByVal nATRPeriods As Integer, _
																						ByVal dOffset As Double, ByVal nDirection As enuOffsetDirection, ByVal nUnit As enuOffsetUnit, _
																						ByVal dEntry As Double, ByVal bRound As Boolean) As Double

		Const cPROC As String = "GetPriceFromOffset"

		Dim dLevel As Double
		Dim sKey As String = String.Empty

		Try

			' Single, so the distance carries Single precision before it is combined with the
			' Double basis.
			Dim fOffset As Single

			If nATRPeriods <= 0 Then nATRPeriods = DefaultATRPeriods

			Select Case nUnit

				Case enuOffsetUnit.enuOffsetUnitATR
					fOffset = dOffset * oDP.ATREx(nCalcRec - 1, nATRPeriods)
				Case enuOffsetUnit.enuOffsetUnitPercent
					' Percent is always taken of the previous record's close, whatever the
					' direction: 2 percent of 80 is 1.6.
					fOffset = (dOffset / 100.0#) * oDP.Close(nCalcRec - 1)
				Case enuOffsetUnit.enuOffsetUnitPoints
					fOffset = dOffset
				Case enuOffsetUnit.enuOffsetUnitPip
					fOffset = dOffset * oDP.ProfitData.Pip
				' The offset is the level; the direction Select below is skipped for these units.
				Case enuOffsetUnit.enuOffsetUnitNone, enuOffsetUnit.enuOffsetVirtualLevel
					dLevel = dOffset

			End Select

			If (nUnit <> enuOffsetUnit.enuOffsetVirtualLevel) And (nUnit <> enuOffsetUnit.enuOffsetUnitNone) Then
				Select Case nDirection
					Case enuOffsetDirection.enuAboveClose
						dLevel = oDP.Close(nCalcRec) + fOffset
					Case enuOffsetDirection.enuAboveHigh
						dLevel = oDP.High(nCalcRec) + fOffset
					Case enuOffsetDirection.enuBelowClose
						dLevel = oDP.Close(nCalcRec) - fOffset
					Case enuOffsetDirection.enuBelowLow
						dLevel = oDP.Low(nCalcRec) - fOffset
					Case enuOffsetDirection.enuAbovePriorFill
						dLevel = dEntry + fOffset
					Case enuOffsetDirection.enuBelowPriorFill
						dLevel = dEntry - fOffset
					Case enuOffsetDirection.enuAboveClosePrior
						dLevel = oDP.Close(nCalcRec - 1) + fOffset
					Case enuOffsetDirection.enuAboveHighPrior
						dLevel = oDP.High(nCalcRec - 1) + fOffset
					Case enuOffsetDirection.enuBelowClosePrior
						dLevel = oDP.Close(nCalcRec - 1) - fOffset
					Case enuOffsetDirection.enuBelowLowPrior
						dLevel = oDP.Low(nCalcRec - 1) - fOffset
					Case enuOffsetDirection.enuBelowOpen
						dLevel = oDP.Open(nCalcRec) - fOffset
					Case enuOffsetDirection.enuAboveOpen
						dLevel = oDP.Open(nCalcRec) + fOffset
					' The current close is used and the offset is ignored for the spread direction
					' in this variant.
					Case enuOffsetDirection.enuBidAskSpread
						dLevel = oDP.Close(nCalcRec)
				End Select
			End If

			' Rounding uses the data object's tick size, not a caller-supplied one.
			If bRound Then
				Return RoundPrice(dLevel, oDP.TickSize)
			Else
				Return dLevel
			End If

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' Option-aware variant. It takes its bar values from the option contract when one is given and
	''' otherwise from the underlying data, then applies the same unit and direction rules. Spread
	''' offsets are also measured from the option's ask or bid.
	''' </summary>
	Public Shared Function GetPriceFromOffset(ByVal oDP As CNSDPBase, ByVal oOption As IOption, ByVal nCalcRec As Integer, ByVal nATRPeriods As Integer, _
																						ByVal dOffset As Double, ByVal nDirection As enuOffsetDirection, ByVal nUnit As enuOffsetUnit, _
																						ByVal dEntry As Double, ByVal bLong As Boolean, ByVal bRound As Boolean) As Double

		Const cPROC As String = "GetPriceFromOffset"

		Dim dLevel As Double
		Dim sKey As String = String.Empty

		Try

			Const sTHIS_PRICE As String = "THIS"
			Const sPREV_PRICE As String = "PREV"

			Dim fOffset As Single
			Dim dOptionAsk As Double
			Dim dOptionBid As Double
			Dim fOpen As Single
			Dim fHigh As Single
			Dim fLow As Single
			Dim fClose As Single
			Dim fPriorLow As Single
			Dim fPriorHigh As Single
			Dim fPriorClose As Single
			Dim oRTData As IOptionContract

			If nATRPeriods <= 0 Then nATRPeriods = DefaultATRPeriods

			' With no option, oRTData is Nothing and the underlying bars are used below.
			If Not (oOption Is Nothing) Then
				oRTData = oDP.OptionData.GetOptionContract(oOption.Symbol)
			Else
				oRTData = Nothing
			End If

			If Not (oRTData Is Nothing) Then

				' Real-time values are used only when the contract comes from a real chain and its
				' date matches the bar at nCalcRec; otherwise the contract's historical values are
				' computed against oDP. Only the real-time branch gives a separate bid and ask;
				' the others set both to the close, making the spread zero.
				If (oRTData.Contract.IsFromRealChain) AndAlso _
					 (oRTData.Date.Date = oDP.Date(nCalcRec)) Then

					fOpen = oRTData.Open
					fHigh = oRTData.High
					fLow = oRTData.Low
					fClose = oRTData.Last
					fPriorLow = oRTData.PrevLow
					fPriorHigh = oRTData.PrevHigh
					fPriorClose = oRTData.PrevClose

					dOptionAsk = oRTData.Ask
					dOptionBid = oRTData.Bid

				Else

					fOpen = oRTData.HistOpen(oDP, nCalcRec)
					fHigh = oRTData.HistHigh(oDP, nCalcRec)
					fLow = oRTData.HistLow(oDP, nCalcRec)
					fClose = oRTData.HistClose(oDP, nCalcRec)
					fPriorLow = oRTData.HistLow(oDP, nCalcRec - 1)
					fPriorHigh = oRTData.HistHigh(oDP, nCalcRec - 1)
					fPriorClose = oRTData.HistClose(oDP, nCalcRec - 1)

					dOptionAsk = fClose
					dOptionBid = fClose

				End If

			Else

				fOpen = oDP.Open(nCalcRec)
				fHigh = oDP.High(nCalcRec)
				fLow = oDP.Low(nCalcRec)
				fClose = oDP.Close(nCalcRec)
				fPriorLow = oDP.Low(nCalcRec - 1)
				fPriorHigh = oDP.High(nCalcRec - 1)
				fPriorClose = oDP.Close(nCalcRec - 1)

				dOptionAsk = fClose
				dOptionBid = fClose

			End If

			' For the spread direction only Percent (of the bid-ask spread), Points, None and
			' VirtualLevel are handled. ATR or Pip leave fOffset at 0, so the level is just the
			' ask or bid.
			If nDirection = enuOffsetDirection.enuBidAskSpread Then

				Select Case nUnit
					Case enuOffsetUnit.enuOffsetUnitPercent
						fOffset = ((dOffset / 100.0#) * Math.Abs(dOptionBid - dOptionAsk))
					Case enuOffsetUnit.enuOffsetUnitPoints
						fOffset = dOffset
					Case enuOffsetUnit.enuOffsetUnitNone, enuOffsetUnit.enuOffsetVirtualLevel
						dLevel = dOffset
				End Select

			Else

				Select Case nUnit
					Case enuOffsetUnit.enuOffsetUnitATR
						fOffset = dOffset * oDP.ATREx(nCalcRec - 1, nATRPeriods)
					Case enuOffsetUnit.enuOffsetUnitPercent
						' Percent is taken of the prior close from whichever source was chosen
						' above, option or underlying.
						fOffset = (dOffset / 100.0#) * fPriorClose
					Case enuOffsetUnit.enuOffsetUnitPoints
						fOffset = dOffset
					Case enuOffsetUnit.enuOffsetUnitPip
						fOffset = dOffset * oDP.ProfitData.Pip
					Case enuOffsetUnit.enuOffsetUnitNone, enuOffsetUnit.enuOffsetVirtualLevel
						dLevel = dOffset
				End Select

			End If

			If (nUnit <> enuOffsetUnit.enuOffsetVirtualLevel) And (nUnit <> enuOffsetUnit.enuOffsetUnitNone) Then
				Select Case nDirection
					Case enuOffsetDirection.enuAboveClose
						dLevel = fClose + fOffset
					Case enuOffsetDirection.enuAboveHigh
						dLevel = fHigh + fOffset
					Case enuOffsetDirection.enuBelowClose
						dLevel = fClose - fOffset
					Case enuOffsetDirection.enuBelowLow
						dLevel = fLow - fOffset
					Case enuOffsetDirection.enuAbovePriorFill
						dLevel = dEntry + fOffset
					Case enuOffsetDirection.enuBelowPriorFill
						dLevel = dEntry - fOffset
					Case enuOffsetDirection.enuAboveClosePrior
						dLevel = fPriorClose + fOffset
					Case enuOffsetDirection.enuAboveHighPrior
						dLevel = fPriorHigh + fOffset
					Case enuOffsetDirection.enuBelowClosePrior
						dLevel = fPriorClose - fOffset
					Case enuOffsetDirection.enuBelowLowPrior
						dLevel = fPriorLow - fOffset
					Case enuOffsetDirection.enuBelowOpen
						dLevel = fOpen - fOffset
					Case enuOffsetDirection.enuAboveOpen
						dLevel = fOpen + fOffset

					Case enuOffsetDirection.enuBidAskSpread
						' Long orders step in from the ask (ask minus offset) and short orders
						' from the bid (bid plus offset). With ask 2.10, bid 2.00 and 50 percent,
						' the offset is 0.05, giving 2.05 for both.
						dLevel = (IIf(bLong, dOptionAsk, dOptionBid) + (IIf(bLong, -1, 1) * fOffset))

				End Select
			End If

			If bRound Then
				Return RoundPrice(dLevel, oDP.TickSize)
			Else
				Return dLevel
			End If

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' Snaps dLevel to the nearest multiple of the tick size, rounded to as many decimals as the
	''' tick's text shows. With tick 0.25, level 10.37 is 41.48 ticks, which rounds to 41, giving
	''' 10.25.
	''' </summary>
	Public Shared Function RoundPrice(ByVal dLevel As Double, ByVal dTickSize As Double) As Double

		Const cPROC As String = "RoundPrice"

		Dim sKey As String = String.Empty

		Try

			Dim nDecimalPlaces As Integer
			Dim lTicks As Long

			' A zero level and a non-positive tick come back unchanged, which also avoids dividing
			' by zero.
			If dLevel = 0 Then Return dLevel
			If dTickSize <= 0 Then Return dLevel

			Try

				' Decimals are the length of the text after the first "." in the tick's string
				' form. When there is no ".", IndexOf gives -1 and the whole text is counted, so a
				' tick of 1 gives one decimal place.
				nDecimalPlaces = dTickSize.ToString.Substring(dTickSize.ToString.IndexOf(".") + 1).Length
				' CLng rounds halves to even: 10.375 / 0.25 = 41.5 becomes 42 (10.5), while 10.125
				' / 0.25 = 40.5 becomes 40 (10.0).
				lTicks = CLng(dLevel / dTickSize)
				Return Math.Round((lTicks * dTickSize), nDecimalPlaces)

			Catch ex As OverflowException

				' A quotient too large for a Long returns the level unrounded instead of failing.
				Return dLevel

			End Try

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' Returns the data object's record for dDate, or -1 when there are no records.
	''' </summary>
	Public Shared Function FindRecordByDate(ByVal oDP As CNSDPBase, ByVal dDate As Date) As Integer

		Const cPROC As String = "FindRecordByDate"

		Dim sKey As String = String.Empty

		Try

			Dim nRec As Integer

			If oDP.NumRec <= 0 Then Return -1
			nRec = oDP.FindRecordByDate(dDate)
			'if the date is valid but it wasn't found in the DP, we should still use the last
			'record
			If (nRec < 0) And (dDate > System.DateTime.MinValue) And (oDP.Date(0) >= dDate) Then
				nRec = 0
			End If

			Return nRec

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' A single-leg order returns its symbol. A multi-leg order joins its legs as action, quantity
	''' and symbol separated by " | ", for example "Buy 2 XYZ | Sell 1 ABC"; no legs gives "".
	''' </summary>
	Public Shared Function MultiLegOrderDescription(ByVal oOrder As IOrder) As String

		Const cPROC As String = "MultiLegOrderDescription"

		Dim sKey As String = String.Empty

		Try

			Dim oLeg As IMultiLeg
			Dim sDescription As String = ""
			Dim nIndex As Integer

			If Not oOrder.MultiLeg Then

				Return oOrder.Symbol

			Else

				For Each oLeg In oOrder.MultiLegs

					' nIndex only decides whether a separator goes before the leg.
					If nIndex > 0 Then sDescription &= " | "
					sDescription &= OrderActionToString(oLeg.OrderAction) & " "
					sDescription &= oLeg.Quantity.ToString & " "
					sDescription &= oLeg.Symbol

					nIndex += 1

				Next

				Return sDescription

			End If

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' Builds the paper-trading order support: seven order types, four actions, Day and GTC, and
	''' one route, registered per symbol type. Funds get only the four of the seven that
	''' IsMarketOrder accepts (Market, MarketOpen, MarketClose and BarOpen), so limit and stop
	''' orders are not registered for funds.
	''' </summary>
	Public Shared Function GetBaseOrderSupport() As IOrderSupport

		Const cPROC As String = "GetBaseOrderSupport"

		Dim sKey As String = String.Empty

		Try

			'define a set of defaults
			Dim nActions() As enuOrderAction = {enuOrderAction.enuBuy, enuOrderAction.enuSell, enuOrderAction.enuSellShort, enuOrderAction.enuCover}
			Dim nTIFs() As enuTimeInForce = {enuTimeInForce.enuDay, enuTimeInForce.enuGTC}
			Dim nTypes() As enuOrderType = {enuOrderType.enuBarOpen, enuOrderType.enuLimit, enuOrderType.enuMarket, enuOrderType.enuMarketOpen, enuOrderType.enuMarketClose, enuOrderType.enuStopLimit, enuOrderType.enuStopMarket}
			' Filled from DefaultRoute, so the route list and the default route below always
			' agree.
			Dim sRoutes() As String = {DefaultRoute}
			Dim nType As enuOrderType
			Dim oSupport As IOrderSupport

			oSupport = New COrderSupport("Paper")

			oSupport.PaperBased = True
			oSupport.DefaultRoute = DefaultRoute
			oSupport.AllorNone = False
			' The same action, route and time-in-force arrays are passed to every registration.
			For Each nType In nTypes
				'ADDED:  01/30/2008
				oSupport.AddOrderTypeSupport(enuSymbolType.enuSymbolTypeForex, nType, nActions, sRoutes, nTIFs)
				oSupport.AddOrderTypeSupport(enuSymbolType.enuSymbolTypeIndex, nType, nActions, sRoutes, nTIFs)
				oSupport.AddOrderTypeSupport(enuSymbolType.enuSymbolTypeFuture, nType, nActions, sRoutes, nTIFs)
				oSupport.AddOrderTypeSupport(enuSymbolType.enuSymbolTypeOption, nType, nActions, sRoutes, nTIFs)
				oSupport.AddOrderTypeSupport(enuSymbolType.enuSymbolTypeStock, nType, nActions, sRoutes, nTIFs)
				oSupport.AddOrderTypeSupport(enuSymbolType.enuSymbolTypeOption, nType, nActions, sRoutes, nTIFs)
				If IsMarketOrder(nType) OrElse nType = enuOrderType.enuBarOpen Then
					oSupport.AddOrderTypeSupport(enuSymbolType.enuSymbolTypeFund, nType, nActions, sRoutes, nTIFs)
					oSupport.AddOrderTypeSupport(enuSymbolType.enuSymbolTypeForex, nType, nActions, sRoutes, nTIFs)
				End If
			Next

			Return oSupport

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' Underlying wrapper: reads the open, high, low and close at nRec and delegates to the
	''' price-based overload. An nRec past the last record exits and returns 0.
	''' </summary>
	Public Shared Function GetFillPrice(ByVal oDP As CNSDPBase, ByVal nRec As Integer, _
																			ByVal nOrderType As enuOrderType, ByVal nOrderAction As enuOrderAction, ByVal bProfitStop As Boolean, _
																			ByVal dStopPrice As Double, ByVal dLimitPrice As Double, ByVal fCloseableQuantity As Single, _
																			ByVal bStrategy As Boolean) As Double

		Const cPROC As String = "GetFillPrice"

		Dim sKey As String = String.Empty

		Try

			If nRec > oDP.NumRec - 1 Then Exit Function
			Return GetFillPrice(nOrderType, _
													nOrderAction, _
													bProfitStop, _
													dStopPrice, _
													dLimitPrice, _
													fCloseableQuantity, _
													oDP.Open(nRec), _
													oDP.High(nRec), _
													oDP.Low(nRec), _
													oDP.Close(nRec), _
													bStrategy)

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' Option wrapper: each underlying open, high, low and close is turned into an option price
	''' with OptionPrice. It uses that bar's date and the option's call flag, strike and expiration,
	''' and the result goes to the price-based overload.
	''' </summary>
	Public Shared Function GetFillPrice(ByVal oDP As CNSDPBase, ByVal oOption As IOption, ByVal nRec As Integer, _
																		ByVal nOrderType As enuOrderType, ByVal nOrderAction As enuOrderAction, ByVal bProfitStop As Boolean, _
																		ByVal dStopPrice As Double, ByVal dLimitPrice As Double, ByVal fCloseableQuantity As Single, _
																		ByVal bStrategy As Boolean) As Double

		Const cPROC As String = "GetFillPrice"

		Dim sKey As String = String.Empty

		Try

			Dim dOpen As Double
			Dim dHigh As Double
			Dim dLow As Double
			Dim dClose As Double

			If nRec > oDP.NumRec - 1 Then Exit Function

			dOpen = oDP.OptionData.OptionPrice(oDP.Date(nRec), oOption.Call, oOption.StrikePrice, oOption.ExpirationDate, oDP.Open(nRec))
			dHigh = oDP.OptionData.OptionPrice(oDP.Date(nRec), oOption.Call, oOption.StrikePrice, oOption.ExpirationDate, oDP.High(nRec))
			dLow = oDP.OptionData.OptionPrice(oDP.Date(nRec), oOption.Call, oOption.StrikePrice, oOption.ExpirationDate, oDP.Low(nRec))
			dClose = oDP.OptionData.OptionPrice(oDP.Date(nRec), oOption.Call, oOption.StrikePrice, oOption.ExpirationDate, oDP.Close(nRec))

			Return GetFillPrice(nOrderType, _
													nOrderAction, _
													bProfitStop, _
													dStopPrice, _
													dLimitPrice, _
													fCloseableQuantity, _
													dOpen, _
													dHigh, _
													dLow, _
													dClose, _
													bStrategy)

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' Simulates where an order would fill within one bar. Types with no case here, such as Limit,
	''' LimitClose and TrailingStop, return 0.
	''' </summary>
	Public Shared Function GetFillPrice(ByVal nOrderType As enuOrderType, ByVal nOrderAction As enuOrderAction, _
																			ByVal bProfitStop As Boolean, ByVal dStopPrice As Double, ByVal dLimitPrice As Double, _
																			ByVal fCloseableQuantity As Single, ByVal dOpenPrice As Double, ByVal dHighPrice As Double, _
																			ByVal dLowPrice As Double, ByVal dClosePrice As Double, _
																			ByVal bStrategy As Boolean) As Double

		Const cPROC As String = "GetFillPrice"

		Dim sKey As String = String.Empty

		Try

			Dim bLong As Boolean
			Dim dTempPrice As Double

			Select Case nOrderType

				Case enuOrderType.enuMarket
					' With no stop, a strategy fills at the open and anything else at the close.
					If dStopPrice = 0 Then
						If bStrategy Then 'a strategy, you hit the mkt on the open, why would you miss?
							dTempPrice = dOpenPrice
						Else
							dTempPrice = dClosePrice
						End If
					Else
						If fCloseableQuantity <> 0 Then
							' The sign of the closeable quantity gives the position side; the
							' order action is not consulted here.
							bLong = (fCloseableQuantity > 0)
							If Not bProfitStop Then
								' Loss stop: a long fills at the stop when the bar opens at or
								' above it and the low reaches it, and a short mirrors that with
								' the high. Otherwise the fill is the open, which covers gaps.
								' Long stop 95 with open 97 and low 94 fills at 95; with open 93
								' it fills at 93.
								If (CompareDoubles(dOpenPrice, dStopPrice) <= 0) And (CompareDoubles(dHighPrice, dStopPrice) >= 0) And Not bLong Then
									dTempPrice = dStopPrice
								ElseIf (CompareDoubles(dOpenPrice, dStopPrice) >= 0) And (CompareDoubles(dLowPrice, dStopPrice) <= 0) And bLong Then
									dTempPrice = dStopPrice
								Else
									dTempPrice = dOpenPrice
								End If
							Else
								' Profit stop swaps the sides: a long fills at the stop when the
								' bar opens at or below it and the high reaches it.
								If (CompareDoubles(dOpenPrice, dStopPrice) <= 0) And (CompareDoubles(dHighPrice, dStopPrice) >= 0) And bLong Then
									dTempPrice = dStopPrice
								ElseIf (CompareDoubles(dOpenPrice, dStopPrice) >= 0) And (CompareDoubles(dLowPrice, dStopPrice) <= 0) And Not bLong Then
									dTempPrice = dStopPrice
								Else
									dTempPrice = dOpenPrice
								End If
							End If
						Else
							'used in Instinet, where a CQ exists however there is no CP - therefore, we must figure a fill based
							'on the order entries, but on the same "side of the bar" as open for that action - the CQ insures it too would
							'have filled!
							dTempPrice = dStopPrice
							' Fill at the stop, unless the open is already past it in the order's
							' direction, in which case fill at the open. A sell at 50 with open 49
							' fills at 49; a buy at 50 with open 51 fills at 51.
							If (nOrderAction = enuOrderAction.enuSell) Or (nOrderAction = enuOrderAction.enuSellShort) Then
								If (CompareDoubles(dOpenPrice, dTempPrice) <= 0) Then dTempPrice = dOpenPrice
							Else
								If (CompareDoubles(dOpenPrice, dTempPrice) >= 0) Then dTempPrice = dOpenPrice
							End If
						End If
					End If

				Case enuOrderType.enuMarketOpen, enuOrderType.enuBarOpen
					dTempPrice = dOpenPrice

				Case enuOrderType.enuMarketClose
					dTempPrice = dClosePrice

				Case enuOrderType.enuStopMarket
					' Same stop rule as the zero-quantity market case above.
					dTempPrice = dStopPrice
					If (nOrderAction = enuOrderAction.enuSell) Or (nOrderAction = enuOrderAction.enuSellShort) Then
						If (CompareDoubles(dOpenPrice, dTempPrice) <= 0) Then dTempPrice = dOpenPrice
					Else
						If (CompareDoubles(dOpenPrice, dTempPrice) >= 0) Then dTempPrice = dOpenPrice
					End If

				Case enuOrderType.enuLimitOpen
					'look at the open - which came first - stop loss or limit price
					'if a stop loss and a limit
					If (dStopPrice <= 0) Then
						' With no stop, a buy fills at the open when it is at or below the limit,
						' and otherwise at the limit; sells mirror this. Buy limit 20 with open
						' 19.80 fills at 19.80; with open 20.50 it fills at 20.
						If ((nOrderAction = enuOrderAction.enuBuy) Or (nOrderAction = enuOrderAction.enuCover)) And CompareDoubles(dOpenPrice, dLimitPrice) <= 0 Then
							dTempPrice = dOpenPrice
						ElseIf ((nOrderAction = enuOrderAction.enuSell) Or (nOrderAction = enuOrderAction.enuSellShort)) And (CompareDoubles(dOpenPrice, dLimitPrice) >= 0) Then
							dTempPrice = dOpenPrice
						Else
							dTempPrice = dLimitPrice
						End If

					Else 'what if ALL are set???

						' With a stop set, a buy fills at the stop when the limit is at or above
						' it, and a sell when the limit is at or below it. Otherwise dTempPrice
						' stays 0 and 0 is returned.
						If (nOrderAction = enuOrderAction.enuBuy) Or (nOrderAction = enuOrderAction.enuCover) Then
							If CompareDoubles(dLimitPrice, dStopPrice) >= 0 Then
								dTempPrice = dStopPrice
							End If
						Else
							If CompareDoubles(dLimitPrice, dStopPrice) <= 0 Then
								dTempPrice = dStopPrice
							End If
						End If

					End If

				' Same rules as enuLimitOpen above, both with and without a stop.
				Case enuOrderType.enuStopLimit

					'This will result in a fill prior to the next bar (as a rule - no gapping?)- The open is used here - more work is nec
					'if an SL and LP
					If dStopPrice <= 0 Then
						If ((nOrderAction = enuOrderAction.enuBuy) Or (nOrderAction = enuOrderAction.enuCover)) And CompareDoubles(dOpenPrice, dLimitPrice) <= 0 Then
							dTempPrice = dOpenPrice
						ElseIf ((nOrderAction = enuOrderAction.enuSell) Or (nOrderAction = enuOrderAction.enuSellShort)) And CompareDoubles(dOpenPrice, dLimitPrice) >= 0 Then
							dTempPrice = dOpenPrice
						Else
							dTempPrice = dLimitPrice
						End If

					Else 'what if ALL are set???

						If (nOrderAction = enuOrderAction.enuBuy) Or (nOrderAction = enuOrderAction.enuCover) Then
							If CompareDoubles(dLimitPrice, dStopPrice) >= 0 Then
								dTempPrice = dStopPrice
							End If
						Else
							If CompareDoubles(dLimitPrice, dStopPrice) <= 0 Then
								dTempPrice = dStopPrice
							End If
						End If

					End If

			End Select

			Return dTempPrice

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' Variant that adds the order class, loss and position stop flags and a direction. Market
	''' stops choose between the loss-side and profit-side comparisons from these flags, and
	''' LimitClose is handled.
	''' </summary>
	Public Shared Function GetFillPrice(ByVal nOrderClass As enuOrderClass, ByVal nOrderType As enuOrderType, ByVal nOrderAction As enuOrderAction, _
																			ByVal bLossStop As Boolean, ByVal bPositionStop As Boolean, ByVal bDirection As Boolean, _
																			ByVal dStopPrice As Double, ByVal dLimitPrice As Double, ByVal fCloseableQuantity As Single, _
																			ByVal dOpenPrice As Double, ByVal dHighPrice As Double, ByVal dLowPrice As Double, ByVal dClosePrice As Double, _
																			ByVal bStrategy As Boolean) As Double

		Const cPROC As String = "GetFillPrice"

		Dim sKey As String = String.Empty

		Try

			Dim dTempPrice As Double

			Select Case nOrderType

				Case enuOrderType.enuMarket
					If dStopPrice = 0 Then
						If bStrategy Then 'a strategy, you hit the mkt on the open, why would you miss?
							dTempPrice = dOpenPrice
						Else
							dTempPrice = dClosePrice
						End If
					Else
						If fCloseableQuantity <> 0 Then
							Dim bLong As Boolean = (fCloseableQuantity > 0)
							' True only for the StockFuture and Call classes.
							Dim bMultiLeg As Boolean = ((nOrderClass = enuOrderClass.enuStockFuture) Or (nOrderClass = enuOrderClass.enuCall))

							If bPositionStop Then

								' The eight listed combinations of bLong, bDirection, bLossStop
								' and bMultiLeg are exactly those with an even number of True
								' values, and they go on to the loss-side comparison below. The
								' other eight jump to NO_CHECKS. For example, long with direction
								' and loss stop on a Put class has three True values, so it uses
								' the profit side.
								If (bLong) AndAlso (bDirection) AndAlso (bLossStop) AndAlso (bMultiLeg) Then
								ElseIf (bLong) AndAlso (bDirection) AndAlso (Not bLossStop) AndAlso (Not bMultiLeg) Then
								ElseIf (bLong) AndAlso (Not bDirection) AndAlso (bLossStop) AndAlso (Not bMultiLeg) Then
								ElseIf (bLong) AndAlso (Not bDirection) AndAlso (Not bLossStop) AndAlso (bMultiLeg) Then
								ElseIf (Not bLong) AndAlso (bDirection) AndAlso (bLossStop) AndAlso (Not bMultiLeg) Then
								ElseIf (Not bLong) AndAlso (bDirection) AndAlso (Not bLossStop) AndAlso (bMultiLeg) Then
								ElseIf (Not bLong) AndAlso (Not bDirection) AndAlso (bLossStop) AndAlso (bMultiLeg) Then
								ElseIf (Not bLong) AndAlso (Not bDirection) AndAlso (Not bLossStop) AndAlso (Not bMultiLeg) Then
								Else
									'invalid conditions just make a bunch of
									'any false will be default profit stop, no checks
									GoTo NO_CHECKS
								End If

								' Loss-side comparison, identical to the one in the simpler
								' overload.
								If (CompareDoubles(dOpenPrice, dStopPrice) <= 0) And (CompareDoubles(dHighPrice, dStopPrice) >= 0) And Not bLong Then
									dTempPrice = dStopPrice
								ElseIf (CompareDoubles(dOpenPrice, dStopPrice) >= 0) And (CompareDoubles(dLowPrice, dStopPrice) <= 0) And bLong Then
									dTempPrice = dStopPrice
								Else
									dTempPrice = dOpenPrice
								End If

							ElseIf bLossStop Then

								If (CompareDoubles(dOpenPrice, dStopPrice) <= 0) And (CompareDoubles(dHighPrice, dStopPrice) >= 0) And Not bLong Then
									dTempPrice = dStopPrice
								ElseIf (CompareDoubles(dOpenPrice, dStopPrice) >= 0) And (CompareDoubles(dLowPrice, dStopPrice) <= 0) And bLong Then
									dTempPrice = dStopPrice
								Else
									dTempPrice = dOpenPrice
								End If

							Else

' Reached by the GoTo above or when neither position nor loss stop is set; uses the profit-side
' comparison.
NO_CHECKS:

								If (CompareDoubles(dOpenPrice, dStopPrice) <= 0) And (CompareDoubles(dHighPrice, dStopPrice) >= 0) And bLong Then
									dTempPrice = dStopPrice
								ElseIf (CompareDoubles(dOpenPrice, dStopPrice) >= 0) And (CompareDoubles(dLowPrice, dStopPrice) <= 0) And Not bLong Then
									dTempPrice = dStopPrice
								Else
									dTempPrice = dOpenPrice
								End If

							End If
						Else
							'used in Instinet, where a CQ exists however there is no CP - therefore, we must figure a fill based
							'on the order entries, but on the same "side of the bar" as open for that action - the CQ insures it too would
							'have filled!
							dTempPrice = dStopPrice
							If (nOrderAction = enuOrderAction.enuSell) Or (nOrderAction = enuOrderAction.enuSellShort) Then
								If (CompareDoubles(dOpenPrice, dTempPrice) <= 0) Then dTempPrice = dOpenPrice
							Else
								If (CompareDoubles(dOpenPrice, dTempPrice) >= 0) Then dTempPrice = dOpenPrice
							End If
						End If
					End If

				Case enuOrderType.enuMarketOpen, enuOrderType.enuBarOpen
					dTempPrice = dOpenPrice

				Case enuOrderType.enuMarketClose
					dTempPrice = dClosePrice

				Case enuOrderType.enuStopMarket
					dTempPrice = dStopPrice
					If (nOrderAction = enuOrderAction.enuSell) Or (nOrderAction = enuOrderAction.enuSellShort) Then
						If (CompareDoubles(dOpenPrice, dTempPrice) <= 0) Then dTempPrice = dOpenPrice
					Else
						If (CompareDoubles(dOpenPrice, dTempPrice) >= 0) Then dTempPrice = dOpenPrice
					End If

				Case enuOrderType.enuLimitOpen

					'look at the open - which came first - stop loss or limit price
					'if a stop loss and a limit
					If (dStopPrice <= 0) Then
						If ((nOrderAction = enuOrderAction.enuBuy) Or (nOrderAction = enuOrderAction.enuCover)) And CompareDoubles(dOpenPrice, dLimitPrice) <= 0 Then
							dTempPrice = dOpenPrice
						ElseIf ((nOrderAction = enuOrderAction.enuSell) Or (nOrderAction = enuOrderAction.enuSellShort)) And (CompareDoubles(dOpenPrice, dLimitPrice) >= 0) Then
							dTempPrice = dOpenPrice
						Else
							dTempPrice = dLimitPrice
						End If

					Else 'what if ALL are set???

						If (nOrderAction = enuOrderAction.enuBuy) Or (nOrderAction = enuOrderAction.enuCover) Then
							If CompareDoubles(dLimitPrice, dStopPrice) >= 0 Then
								dTempPrice = dStopPrice
							End If
						Else
							If CompareDoubles(dLimitPrice, dStopPrice) <= 0 Then
								dTempPrice = dStopPrice
							End If
						End If

					End If

				Case enuOrderType.enuStopLimit

					'if an SL and LP
					If dStopPrice <= 0 Then
						If ((nOrderAction = enuOrderAction.enuBuy) Or (nOrderAction = enuOrderAction.enuCover)) And CompareDoubles(dOpenPrice, dLimitPrice) <= 0 Then
							dTempPrice = dOpenPrice
						ElseIf ((nOrderAction = enuOrderAction.enuSell) Or (nOrderAction = enuOrderAction.enuSellShort)) And CompareDoubles(dOpenPrice, dLimitPrice) >= 0 Then
							dTempPrice = dOpenPrice
						Else
							dTempPrice = dLimitPrice
						End If

					Else 'what if ALL are set???

						If (nOrderAction = enuOrderAction.enuBuy) Or (nOrderAction = enuOrderAction.enuCover) Then
							If CompareDoubles(dLimitPrice, dStopPrice) >= 0 Then
								dTempPrice = dStopPrice
							End If
						Else
							If CompareDoubles(dLimitPrice, dStopPrice) <= 0 Then
								dTempPrice = dStopPrice
							End If
						End If

					End If

				' Buys fill at the open when it is at or below the limit, otherwise at the limit,
				' and sells mirror this; a stop price is not consulted.
				Case enuOrderType.enuLimitClose 'guaranteed this
					If ((nOrderAction = enuOrderAction.enuBuy) Or (nOrderAction = enuOrderAction.enuCover)) And CompareDoubles(dOpenPrice, dLimitPrice) <= 0 Then
						dTempPrice = dOpenPrice
					ElseIf ((nOrderAction = enuOrderAction.enuSell) Or (nOrderAction = enuOrderAction.enuSellShort)) And CompareDoubles(dOpenPrice, dLimitPrice) >= 0 Then
						dTempPrice = dOpenPrice
					Else
						dTempPrice = dLimitPrice
					End If

			End Select

			Return dTempPrice

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' Events not listed count as live, including Enter, Submitted, Acknowledged, Live,
	''' PendingCancel, PriceUpdate, Stopped, Removed and Expired.
	''' </summary>
	Public Shared Function IsOrderLive(ByVal nOrderEvent As enuOrderEvent) As Boolean

		Const cPROC As String = "IsOrderLive"

		Dim sKey As String = String.Empty

		Try

			Select Case nOrderEvent
				Case enuOrderEvent.enuOrderNotSubmitted, enuOrderEvent.enuOrderExecuted, enuOrderEvent.enuOrderCanceled, enuOrderEvent.enuOrderCancelRejected, _
						 enuOrderEvent.enuOrderReplacePlaced, enuOrderEvent.enuOrderReplaceRejected, enuOrderEvent.enuOrderRejected
					Return False
				Case Else
					Return True
			End Select

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' Same excluded set as IsOrderLive plus Submitted and Enter, so an order must reach a later
	''' event such as Acknowledged or Live before it is replaceable.
	''' </summary>
	Public Shared Function IsOrderReplaceable(ByVal nOrderEvent As enuOrderEvent) As Boolean

		Const cPROC As String = "IsOrderReplaceable"

		Dim sKey As String = String.Empty

		Try

			Select Case nOrderEvent
				Case enuOrderEvent.enuOrderNotSubmitted, enuOrderEvent.enuOrderExecuted, enuOrderEvent.enuOrderCanceled, enuOrderEvent.enuOrderCancelRejected, _
						 enuOrderEvent.enuOrderReplacePlaced, enuOrderEvent.enuOrderReplaceRejected, enuOrderEvent.enuOrderRejected, _
						 enuOrderEvent.enuOrderSubmitted, enuOrderEvent.enuOrderEnter
					Return False
				Case Else
					Return True
			End Select

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

	''' <summary>
	''' Projects the line through two date-price points to dCalcDate, measuring dates as
	''' trade-period indexes. Indexes 100 at price 10 and 110 at price 12, with a calc index of 115,
	''' give a slope of 0.2 and a level of 13; points outside the pair extrapolate the same way. On
	''' False, fFulcrumLevel is left unchanged.
	''' </summary>
	Public Shared Function CalculateFulcrumLevel(ByVal oDP As CNSDPBase, ByVal dDate1 As Date, ByVal dDate2 As Date, _
																							 ByVal fPrice1 As Single, ByVal fPrice2 As Single, ByVal dCalcDate As Date, _
																							 ByRef fFulcrumLevel As Single) As Boolean

		Const cPROC As String = "CalculateFulcrumLevel"

		Dim sKey As String = String.Empty

		Try

			Dim oTrPr As INSTradePeriodPC = Nothing
			Dim dY As Single
			Dim lDate1 As Long
			Dim lDate2 As Long
			Dim lDate3 As Long

			If (oDP Is Nothing) OrElse (oDP.NumRec <= 0) Then Return False

			' The trade period comes from the data's own periodicity and compression, so indexes
			' follow its bar spacing.
			oTrPr = oDP.TradePeriod(oDP.Periodicity, oDP.Compression)
			If oTrPr Is Nothing Then Return False

			lDate1 = oTrPr.ConvertDateToTBO(dDate1)
			lDate2 = oTrPr.ConvertDateToTBO(dDate2)
			lDate3 = oTrPr.ConvertDateToTBO(dCalcDate)

			' Equal indexes would divide by zero, and an index of zero or less fails the call.
			If ((lDate2 - lDate1) = 0) Or (lDate1 <= 0) Or (lDate2 <= 0) Or (lDate3 <= 0) Then Return False

			' dY is Single, so the slope is kept in Single precision.
			dY = (fPrice2 - fPrice1) / (lDate2 - lDate1)
			fFulcrumLevel = (dY * (lDate3 - lDate1)) + fPrice1

			Return True

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sKey)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey)

		End Try

	End Function

End Class
