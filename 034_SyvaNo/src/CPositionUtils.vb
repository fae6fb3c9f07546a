' Shared P&L helpers for positions. UpdatePositionPL walks a position's transactions and writes
' RealizedPL, LastPrice and CurrentPL, using CalcFuturesReturn for futures and CalcStocksReturn
' otherwise. CalcFuturesInvestment adds posted margin to a futures return. Exceptions that pass
' FilterNativeException are logged rather than rethrown.
Imports ZenveLor

Public Class CPositionUtils

	''' <summary>
	''' This pairs each transaction with the next one and sets RealizedPL to the sum of the P&amp;L
	''' of each earlier quantity, from its price to the next price. With no transactions the method
	''' returns early, and LastPrice is not updated. Only Future uses the futures formula, and every
	''' other type uses the stock formula.
	''' </summary>
	Public Shared Sub UpdatePositionPL(ByVal oPosition As IPosition, ByVal dLastPrice As Double)
		Dim nCtr As Integer
		Dim sNativeTrace As String = String.Empty
		Dim oTransaction As IPosition.TypePositionTransaction
		Dim oEarliestTransaction As IPosition.TypePositionTransaction

		Try
			If oPosition.NumTransactions <= 0 Then
				Exit Sub
			End If

			' Reset before summing so repeated calls recompute the total rather than add to it.
			' Stock example: 100 at 10 followed by 100 at 12 adds 100*12 - 100*10 = 200; the last
			' transaction has no successor and adds nothing here.
			oPosition.RealizedPL = 0
			For nCtr = 0 To oPosition.NumTransactions - 1
				oEarliestTransaction = oPosition.Transactions(nCtr)

				If nCtr + 1 <= oPosition.NumTransactions - 1 Then
					oTransaction = oPosition.Transactions(nCtr + 1)

					If oPosition.SymbolType = enuSymbolType.enuSymbolTypeFuture Then
						oPosition.RealizedPL += CalcFuturesReturn(oEarliestTransaction.fQuantity, oTransaction.dPrice, oEarliestTransaction.dPrice, oPosition.PriceFactor)
					Else
						oPosition.RealizedPL += CalcStocksReturn(oEarliestTransaction.fQuantity, oTransaction.dPrice, oEarliestTransaction.dPrice)
					End If
				End If
			Next

			' After the loop oEarliestTransaction holds the last transaction, so current P&L
			' values that transaction's quantity from its price to dLastPrice; continuing the
			' example with dLastPrice 13 gives 100*13 - 100*12 = 100.
			oPosition.LastPrice = dLastPrice
			If oPosition.SymbolType = enuSymbolType.enuSymbolTypeFuture Then
				oPosition.CurrentPL = CalcFuturesReturn(oEarliestTransaction.fQuantity, dLastPrice, oEarliestTransaction.dPrice, oPosition.PriceFactor)
			Else
				oPosition.CurrentPL = CalcStocksReturn(oEarliestTransaction.fQuantity, dLastPrice, oEarliestTransaction.dPrice)
			End If

		Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeTrace)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeTrace, False)

		End Try

	End Sub

	''' <summary>
	''' Futures return plus margin per contract on a long, minus it on a short. With quantity 2,
	''' entry 100, close 105, factor 50 and margin 1000, the result is 500 + 2000 = 2500; quantity
	''' -2 with close 95 gives 500 - 2000 = -1500. Quantity 0 takes the short branch, but its margin
	''' term is 0.
	''' </summary>
	Public Shared Function CalcFuturesInvestment(ByVal fQuantity As Single, ByVal dClose As Double, ByVal dEntryPrice As Double, ByVal dMargin As Double, ByVal dPriceFactor As Double) As Double
		Dim dReturn As Double
		Dim sNativeTrace As String = String.Empty

		Try
			dReturn = CalcFuturesReturn(fQuantity, dClose, dEntryPrice, dPriceFactor)
			If fQuantity > 0 Then
				CalcFuturesInvestment = dReturn + dMargin * Math.Abs(fQuantity)
			Else
				CalcFuturesInvestment = dReturn - dMargin * Math.Abs(fQuantity)
			End If

		Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeTrace)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeTrace, False)

		End Try

	End Function

	''' <summary>
	''' Both branches equal quantity times (close - entry); a short of -50 entered at 20 and now at
	''' 18 gives 50*20 - 50*18 = 100 profit. A zero quantity gives 0.
	''' </summary>
	Public Shared Function CalcStocksReturn(ByVal fQuantity As Single, ByVal dClose As Double, ByVal dEntryPrice As Double) As Double
		Dim sNativeTrace As String = String.Empty

		Try
			If fQuantity > 0 Then
				CalcStocksReturn = fQuantity * dClose - fQuantity * dEntryPrice
			Else
				CalcStocksReturn = Math.Abs(fQuantity) * dEntryPrice - Math.Abs(fQuantity) * dClose
			End If

		Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeTrace)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeTrace, False)

		End Try

	End Function

	' Stocks and futures shouldn't be dealt with the same manner
	Public Shared Function CalcFuturesReturn(ByVal fQuantity As Single, ByVal dClose As Double, ByVal dEntryPrice As Double, ByVal dPriceFactor As Double) As Double
		Dim sNativeTrace As String = String.Empty

		Try
			' Price move times price factor per contract, signed so a favorable move is positive.
			' Quantity 3, entry 100, close 102 and factor 50 give 2*50*3 = 300; a short of -3 with
			' close 98 gives the same 300.
			If fQuantity > 0 Then
				CalcFuturesReturn = (dClose - dEntryPrice) * dPriceFactor * fQuantity
			Else
				CalcFuturesReturn = (dEntryPrice - dClose) * dPriceFactor * Math.Abs(fQuantity)
			End If

		Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeTrace)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeTrace, False)

		End Try
	End Function

End Class
