Option Strict Off
Option Explicit On
Imports ZenveLor

Public Module modProfit

	'**************************************************
	'*
	'* Name:        modProfit
	'* Description: Routines used to compute profit.
	'*
	'****************************************************************

	<Runtime.InteropServices.Guid("15B370DA-D614-43B4-9D06-8F644C5FE418")> Public Structure TypeProfitStats
        ''' <summary>
        ''' Running totals filled through Accumulate. The derived fields fAPR, fAvgPerTrade,
        ''' fSignificanceRating and nHitRate are recomputed from them at the end of each Calculate
        ''' call.
        ''' </summary>
        Dim nNumLongs As Integer
        Dim nNumProfLongs As Integer
        Dim fLongAPRNet As Single
        Dim nNumShorts As Integer
        Dim nNumProfShorts As Integer
        Dim fShortAPRNet As Single
        Dim fTotalAPRNet As Single
        Dim fTotalNet As Single
        ''' <summary>
        ''' Sum of record differences, exit minus entry, over the counted trades.
        ''' </summary>
        Dim nDaysInTrade As Integer
        Dim fAPR As Single
        Dim fAvgPerTrade As Single
        ''' <summary>
        ''' Ranges from 0 to 100; a rounded rating of 0 is stored as 50.
        ''' </summary>
        Dim fSignificanceRating As Single
        Dim nHitRate As Integer

		Public Sub Clear()

			Dim sngNativeError As String
			sngNativeError = String.Empty

			Try
				Me.nNumLongs = 0
				Me.nNumProfLongs = 0
				Me.fLongAPRNet = 0
				Me.nNumShorts = 0
				Me.nNumProfShorts = 0
				Me.fShortAPRNet = 0
				Me.fTotalAPRNet = 0
				Me.fTotalNet = 0
				Me.nDaysInTrade = 0
				Me.fAPR = 0
				Me.fAvgPerTrade = 0
				Me.fSignificanceRating = 0
				Me.nHitRate = 0
			Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sngNativeError)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sngNativeError, False)
			End Try

		End Sub

		Public Shared Sub CalculateOrders(ByVal alTBO() As Integer, ByVal nNumBarsPerYear As Integer, ByVal oProfitData As IProfitData, ByVal tCommisions As TypeTradeCommissions, ByVal aoOrders() As COrderStrategy, ByVal nNumOrders As Integer)

			Dim sngNativeError As String
			sngNativeError = String.Empty

			Dim nOrder As Integer
			Dim tProfit As modProfit.TypeProfit

			Try
				For nOrder = 0 To nNumOrders - 1
					' Only process orders if selling is turned on and the strategy
					' generated an exit signal.
					If aoOrders(nOrder).nExitRec <> 0 Then
						' Only orders with an exit record, both executions and both prices nonzero
						' are priced; the others keep their current profit fields. One tProfit is
						' reused, and only its writes to each order matter.
						If aoOrders(nOrder).nEntryExecution <> 0 And aoOrders(nOrder).nExitExecution <> 0 And aoOrders(nOrder).fEntryValue <> 0 And aoOrders(nOrder).fExitValue <> 0 Then
							tProfit.Calculate(alTBO, nNumBarsPerYear, oProfitData, tCommisions, aoOrders(nOrder))
						End If
					End If
				Next
			Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sngNativeError)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sngNativeError, False)
			End Try

		End Sub


		''' <summary>
		''' Adds to the existing totals rather than replacing them; only a non-positive nNumRec
		''' clears. Call Clear first when a fresh result is wanted, or earlier trades are counted
		''' again. anRec must be ascending, since the loop stops at the first record past the range.
		''' </summary>
		Public Sub Calculate(ByVal anSig() As Integer, ByVal anRec() As Integer, ByVal nNumSignals As Integer, ByVal afClose() As Single, ByVal alTBO() As Integer, ByVal nNumBarsPerYear As Integer, ByVal oProfitData As IProfitData, ByVal nRecStart As Integer, ByVal nNumRec As Integer)

			Dim sngNativeError As String
			sngNativeError = String.Empty

			Dim nSig As Integer
			Dim nRecEntry As Integer
			Dim nRecExit As Integer
			Dim nSign As enuSigSign
			Dim nCurPos As enuSigSign
			Dim tProfit As TypeProfit

			Try
				If nNumRec <= 0 Then
					Clear()
					Exit Sub
				End If

				' Loop through all trades in the record range, keeping track of
				' total net profit, total APR, total win percent
				nCurPos = enuSigSign.enuNone
				For nSig = 0 To nNumSignals - 1
					If anRec(nSig) >= nRecStart + nNumRec Then Exit For
					If anRec(nSig) >= nRecStart Then
						' A signal is skipped entirely when it is zero or has bit 2097152 set.
						' Within a kept signal the exit test runs before the entry test, so one
						' signal can close the open position and open the next on the same record.
						' Swapping them would overwrite nRecEntry before the closing trade is
						' priced.
						If anSig(nSig) <> 0 And (anSig(nSig) And 2097152) = 0 Then
							If (anSig(nSig) And 786432) <> 0 And nCurPos <> enuSigSign.enuNone Then
								nRecExit = anRec(nSig)
								' Commissions are passed as zero, so for signal-based trades
								' fPctNet equals fPctGross. Bars in trade for the APR come from
								' alTBO, while Accumulate below receives the plain record
								' difference.
								tProfit.Calculate(alTBO, nNumBarsPerYear, oProfitData, 0, nCurPos, nRecEntry, afClose(nRecEntry), nRecExit, afClose(nRecExit))
								Accumulate(nCurPos, nRecExit - nRecEntry, tProfit)
								nCurPos = enuSigSign.enuNone
							End If
							If (anSig(nSig) And 1048576) = 0 Then
								' valid trade
								nSign = OrderSign(anSig(nSig))
								If nSign <> enuSigSign.enuNone Then
									nCurPos = nSign
									nRecEntry = anRec(nSig)
								End If
							End If
						End If
					End If
				Next

				' A position still open after the loop is closed at the last record of the range.
				' If it was opened on that record, nRecExit equals nRecEntry and the trade is left
				' out.
				If nCurPos <> enuSigSign.enuNone Then
					nRecExit = nRecStart + nNumRec - 1
					If nRecExit > nRecEntry Then
						tProfit.Calculate(alTBO, nNumBarsPerYear, oProfitData, 0, nCurPos, nRecEntry, afClose(nRecEntry), nRecExit, afClose(nRecExit))
						Accumulate(nCurPos, nRecExit - nRecEntry, tProfit)
					End If
				End If

				CalculateDerivedStats(nNumBarsPerYear)
			Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sngNativeError)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sngNativeError, False)
			End Try

		End Sub


		'******************************************************
		'*
		'* Name: ProfStats.Calculate
		'*
		'* Parameters: - anSig(), afClose() - Trading Signals and closing prices.
		'*             - nRecStart
		'*             - nNumRec          - record range for profit analysis.
		'*             - oProfitData      - ProfitData object.
		'*
		'* Return Values: None.
		'*
		'* Description: Loops through all trades in the record range,
		'*              keeping track of total net profit, total win percent,
		'*              etc. into object's members.
		'*
		'* Note: If there is a signal on the last bar of analysis
		'*       then we do not include it in the calculations
		'*
		'*******************************************************
		Public Sub Calculate(ByVal anSig() As Integer, ByVal afClose() As Single, ByVal alTBO() As Integer, ByVal nNumBarsPerYear As Integer, ByVal oProfitData As IProfitData, ByVal nRecStart As Integer, ByVal nNumRec As Integer)

			Dim sngNativeError As String
			sngNativeError = String.Empty

			Dim nSig As Integer
			Dim nRecEntry As Integer
			Dim nRecExit As Integer
			Dim nSign As enuSigSign
			Dim nCurPos As enuSigSign
			Dim tProfit As TypeProfit

			' Like the overload above, this adds to the existing totals unless nNumRec is not
			' positive.
			Try
				If nNumRec <= 0 Then
					Clear()
					Exit Sub
				End If

				' Loop through all trades in the record range, keeping track of
				' total net profit, total APR, total win percent
				nCurPos = enuSigSign.enuNone
				' Here the signal index is the record itself, so anSig and afClose are indexed by
				' record. The loop stops at whichever comes first, the array end or the range end.
				For nSig = nRecStart To anSig.Length - 1
					If nSig >= nRecStart + nNumRec Then Exit For
					If anSig(nSig) <> 0 And (anSig(nSig) And 2097152) = 0 Then
						If (anSig(nSig) And 786432) <> 0 And nCurPos <> enuSigSign.enuNone Then
							nRecExit = nSig
							tProfit.Calculate(alTBO, nNumBarsPerYear, oProfitData, 0, nCurPos, nRecEntry, afClose(nRecEntry), nRecExit, afClose(nRecExit))
							Accumulate(nCurPos, nRecExit - nRecEntry, tProfit)
							nCurPos = enuSigSign.enuNone
						End If
						If (anSig(nSig) And 1048576) = 0 Then
							' valid trade
							nSign = OrderSign(anSig(nSig))
							If nSign <> enuSigSign.enuNone Then
								nCurPos = nSign
								nRecEntry = nSig
							End If
						End If
					End If
				Next nSig

				If nCurPos <> enuSigSign.enuNone Then
					nRecExit = nRecStart + nNumRec - 1
					If nRecExit > nRecEntry Then
						tProfit.Calculate(alTBO, nNumBarsPerYear, oProfitData, 0, nCurPos, nRecEntry, afClose(nRecEntry), nRecExit, afClose(nRecExit))
						Accumulate(nCurPos, nRecExit - nRecEntry, tProfit)
					End If
				End If

				CalculateDerivedStats(nNumBarsPerYear)
			Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sngNativeError)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sngNativeError, False)
			End Try
		End Sub

		' Returns True if at least one order was counted.
		'
		' Description: Go through all entries in aoOrders in the
		' range nStartRec to nStartRec + nNumRec. For each entered trade,
		' accumulate the total annualized rate of return plus
		' total net percent return plus net win percent.
		'
		Public Function Calculate(ByVal alTBO() As Integer, ByVal afClose() As Single, ByVal nNumBarsPerYear As Integer, ByVal oProfitData As IProfitData, ByVal aoOrders() As COrderStrategy, ByVal nNumOrders As Integer, ByVal nStartRec As Integer, ByVal nNumRec As Integer) As Boolean

			Dim sngNativeError As String
			sngNativeError = String.Empty

			Dim nOrder As Integer
			Dim nSign As enuSigSign
			Dim nRecExit As Integer
			Dim tProfit As TypeProfit
			Dim bOneOrderCounted As Boolean

			Try
				If nNumRec <= 0 Then
					Clear()
					Return False
				End If

				' Loop through all orders looking for entered trades that start
				' in the range, and accumulate profit statistics.
				For nOrder = 0 To nNumOrders - 1
					' Orders must be sorted by nEntryRec. The bound is one record earlier than in
					' the signal overloads, so an order entered on the last record of the range is
					' never counted.
					If aoOrders(nOrder).nEntryRec >= nStartRec + nNumRec - 1 Then Exit For
					If aoOrders(nOrder).nEntryRec >= nStartRec Then
						If aoOrders(nOrder).nEntryExecution <> 0 And aoOrders(nOrder).nExitExecution <> 0 Then
							If aoOrders(nOrder).bLong Then
								nSign = enuSigSign.enuLong
							Else
								nSign = enuSigSign.enuShort
							End If
							' Profit figures are read from the order rather than recomputed, so
							' fProfitPctGross, fProfitPctNet and fAPR must already be filled, for
							' example by CalculateOrders.
							tProfit.fPctGross = aoOrders(nOrder).fProfitPctGross
							tProfit.fPctNet = aoOrders(nOrder).fProfitPctNet
							tProfit.fAPRNet = aoOrders(nOrder).fAPR

							nRecExit = aoOrders(nOrder).nExitRec
							' The exit record may lie past the range; the full length of the trade
							' is still added.
							Accumulate(nSign, nRecExit - aoOrders(nOrder).nEntryRec, tProfit)
							bOneOrderCounted = True
						End If
					End If
				Next

				CalculateDerivedStats(nNumBarsPerYear)

				' If an exception is logged instead, the function returns False.
				Return bOneOrderCounted
			Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sngNativeError)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sngNativeError, False)
			End Try

        End Function

        ''' <summary>
        ''' Only fPctNet and fAPRNet of tProfit are used. A trade of zero length is still counted; a
        ''' negative length or enuNone adds nothing.
        ''' </summary>
        Private Sub Accumulate(ByVal nSigSign As enuSigSign, ByVal nNumDaysInTrade As Integer, ByVal tProfit As TypeProfit)

            Dim fPctNet As Single
            Dim fAPRNet As Single

            fPctNet = tProfit.fPctNet
            fAPRNet = tProfit.fAPRNet

            If nSigSign = enuSigSign.enuNone Then Exit Sub
            If nNumDaysInTrade < 0 Then Exit Sub

            Me.fTotalAPRNet = Me.fTotalAPRNet + fAPRNet
            Me.fTotalNet = Me.fTotalNet + fPctNet
            Me.nDaysInTrade = Me.nDaysInTrade + nNumDaysInTrade

            If nSigSign = enuSigSign.enuLong Then
                Me.nNumLongs = Me.nNumLongs + 1
                ' A trade counts as profitable when its net APR is positive, not its percent
                ' return. A trade with no bars in trade has its APR forced to 0 and is never
                ' counted as profitable.
                Me.nNumProfLongs = Me.nNumProfLongs + CShort(IIf(fAPRNet > 0, 1, 0))
                Me.fLongAPRNet = Me.fLongAPRNet + fAPRNet
            Else
                Me.nNumShorts = Me.nNumShorts + 1
                Me.nNumProfShorts = Me.nNumProfShorts + CShort(IIf(fAPRNet > 0, 1, 0))
                Me.fShortAPRNet = Me.fShortAPRNet + fAPRNet
            End If
        End Sub

        ''' <summary>
        ''' Everything here is recomputed from the running totals, so the result stays consistent
        ''' however many calls fed them.
        ''' </summary>
        Private Sub CalculateDerivedStats(ByVal nNumBarsPerYear As Integer)

            If Me.nDaysInTrade > 0 Then
                ' Example: a total net of 5 (%) over 50 records with 250 bars per year gives 5 *
                ' 250 / 50 = 25.
                Me.fAPR = Math.Round(Me.fTotalNet * nNumBarsPerYear / Me.nDaysInTrade, 2)
            Else
                Me.fAPR = 0
            End If

            If (Me.nNumLongs + Me.nNumShorts) > 0 Then
                Me.nHitRate = HitRate(Me.nNumLongs + Me.nNumShorts, Me.nNumProfLongs + Me.nNumProfShorts)
                Me.fAvgPerTrade = Math.Round(Me.fTotalNet / (Me.nNumLongs + Me.nNumShorts), 2)
                Me.fSignificanceRating = CSng(SignificanceRating(Me.nNumLongs + Me.nNumShorts, Me.nNumProfLongs + Me.nNumProfShorts))
            Else
                Me.nHitRate = 0
                Me.fAvgPerTrade = 0
                Me.fSignificanceRating = 0
            End If
        End Sub


        Private Shared Function HitRate(ByVal nTotalTrades As Integer, ByVal nProfitTrades As Integer) As Integer
            Dim iBinomialExp As Integer
            If nTotalTrades = 0 Then
                HitRate = 0
            Else
                ' Math.Round on a Double rounds halves to even: 1 of 8 gives 12.5, reported as 12;
                ' 7 of 9 gives 77.78, reported as 78.
                iBinomialExp = Math.Round(nProfitTrades / nTotalTrades * 100.0#)
                HitRate = iBinomialExp
            End If
        End Function

        '*******************************************************
        '* Name: ProfStats.SignificanceRating
        '* Parameters: nTotalTrades   - number of trades
        '*             nProfitTrades  - number of profitable trades
        '* Return Values: double - significance rating 0 - 100
        '* Description: calculate probability rating
        '*              that is aimed to be being good indicator
        '*              whether results are random or statistically
        '*              significant
        '* Algorithm:
        '*             numUnprofTrades = nTotalTrades - nProfitTrades
        '*             numExtremTrades = min(numUnprofTrades,
        '*                                   nProfitTrades)
        '*             prob = (binomial distribution with ProbHit=0.5
        '*                     and numExtremTrades trades
        '*                         if (numExtremTrades < numTotalTrades - numExtremTrades)
        '*                     binomial distribution with ProbHit=0.5
        '*                     and  numTotalTrades-numExtremTrades-1 trades)
        '*                         else
        '*             prob = MAX(prob, nProfitTrades/nTotalTrades)
        '* NOTE  1. For convenient code writing iUnprofitableTrades is
        '*          assigned max(nTotalTrades - nProfitTrades, nProfitTrades)
        '*       2. Function is not accurate enough with big number
        '*          of trades due to pow, factorial, limited width of
        '*          integer numbers in computer
        '*******************************************************
        Public Shared Function SignificanceRating(ByVal nTotalTrades As Integer, ByVal nProfitTrades As Integer) As Double

            Dim sngNativeError As String
            sngNativeError = String.Empty

            ' nTotalTrades must be above zero; CalculateDerivedStats checks this before calling.
            ' On a logged exception the result is 0.
            Try
                Dim dSignificance As Double
                Dim dBinomialExp, dFactorial, dPow2TotalTrades, dLessThanHalfTotalTrades, dProfitableTrades As Double
                Dim iUnprofitableTrades, iProfitableTrades As Integer
                Dim X As Double
                dBinomialExp = 1.0#
                dPow2TotalTrades = 1.0#

                If (nProfitTrades < nTotalTrades - nProfitTrades) Then iUnprofitableTrades = nTotalTrades - nProfitTrades Else iUnprofitableTrades = nProfitTrades
                ' The product runs from nTotalTrades down to iUnprofitableTrades + 1, so divided by
                ' the factorial below it gives the binomial coefficient.
                For iProfitableTrades = nTotalTrades To iUnprofitableTrades + 1 Step -1
                    dBinomialExp = dBinomialExp * iProfitableTrades
                Next
                dFactorial = modMathUtils.Factorial(nTotalTrades - iUnprofitableTrades)
                dLessThanHalfTotalTrades = dBinomialExp / dFactorial
                dPow2TotalTrades = 2.0# ^ nTotalTrades
                dSignificance = dLessThanHalfTotalTrades / dPow2TotalTrades
                ' Each step multiplies the previous term by (n - k + 1) / k, the ratio between
                ' neighbouring binomial coefficients, and adds it over 2 ^ nTotalTrades. The sum
                ' therefore runs from the first term up to k = nTotalTrades.
                For iProfitableTrades = iUnprofitableTrades + 1 To nTotalTrades
                    dLessThanHalfTotalTrades = dLessThanHalfTotalTrades * ((nTotalTrades - CDbl(iProfitableTrades - 1)) / iProfitableTrades)
                    dSignificance = dSignificance + dLessThanHalfTotalTrades / dPow2TotalTrades
                Next

                dProfitableTrades = nProfitTrades / nTotalTrades
                ' When profitable trades are the minority, the rating is at least their share.
                ' Otherwise it is one minus the summed tail, capped at their share. Both sides are
                ' fractions from 0 to 1 until scaled by 100 below.
                If (nProfitTrades < iUnprofitableTrades) Then
                    If (dSignificance < dProfitableTrades) Then dSignificance = dProfitableTrades
                Else
                    dSignificance = 1.0# - dSignificance
                    If (dSignificance > dProfitableTrades) Then dSignificance = dProfitableTrades
                End If
                dSignificance = 100.0# * dSignificance
                X = Math.Round(dSignificance, 2)

                ' A significance rating of zero is reported as 50 (50%)
                If X = 0 Then X = 50
                SignificanceRating = X
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sngNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sngNativeError, False)
            End Try

        End Function

	End Structure


	'**************************************************
	'*
	'* Name:        Profit
	'* Description: Object used to compute profits.
	'*
    '****************************************************************


    <Runtime.InteropServices.Guid("71CB6571-F691-49A0-8897-86C0043BB606")> Public Structure TypeProfit
        Dim fGross As Double
        Dim fNet As Double
        Dim fPctGross As Single
        Dim fPctNet As Single
        Dim fAPRGross As Single
        Dim fAPRNet As Single

        Public Sub Clear()

            Dim sngNativeError As String
            sngNativeError = String.Empty

            Try
                Me.fGross = 0
                Me.fNet = 0
                Me.fPctGross = 0
                Me.fPctNet = 0
                Me.fAPRNet = 0
                Me.fAPRGross = 0
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sngNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sngNativeError, False)
            End Try
        End Sub

        ' Description: Compute the net and percent gross profit statistics
        '              (i.e. this.fGross, this.fGrossPct, etc.) for an order.
        '
        Public Sub Calculate(ByVal nBarsInTrade As Integer, ByVal nNumBarsPerYear As Integer, ByVal oProfitData As IProfitData, ByVal fCommissions As Double, ByVal nSigSign As enuSigSign, ByVal nBarEntry As Integer, ByVal fPriceEntry As Single, ByVal nBarExit As Integer, ByVal fPriceExit As Single)

            Dim sngNativeError As String
            sngNativeError = String.Empty

            Try
                Dim fMargin As Double
                ' SetMargin and SetExchangeRate run before Margin and ExchangeRate are read below.
                ' If either returns False, every result field is zeroed and nothing else is
                ' computed. A negative bar index skips the call and keeps whatever oProfitData
                ' already holds.
                If nBarEntry >= 0 Then
                    If Not oProfitData.SetMargin(nBarEntry, fPriceEntry) Then
                        Me.fGross = 0
                        Me.fNet = 0
                        Me.fAPRNet = 0
                        Me.fAPRGross = 0
                        Me.fPctGross = 0
                        Me.fPctNet = 0
                        Exit Sub
                    End If
                End If

                If nBarExit >= 0 Then
                    If Not oProfitData.SetExchangeRate(nBarExit, fPriceExit) Then
                        Me.fGross = 0
                        Me.fNet = 0
                        Me.fAPRNet = 0
                        Me.fAPRGross = 0
                        Me.fPctGross = 0
                        Me.fPctNet = 0
                        Exit Sub
                    End If
                End If

                ' Use last known margin until next trade
                If oProfitData.SymbolType = enuSymbolType.enuSymbolTypeFuture Then
                    ' For futures the capital base is the full contract value: entry 100 with
                    ' PriceFactor 50 gives 5000, so a 2-point gain worth 100 is 2%.
                    fMargin = fPriceEntry * oProfitData.PriceFactor
                Else
                    If oProfitData.UseMargin Then
                        fMargin = oProfitData.Margin
                    Else
                        ' Without margin the entry price is the base, so percent figures are
                        ' returns on price.
                        fMargin = fPriceEntry
                    End If
                End If
                ' A zero margin would divide by zero in the percent figures below, so all results
                ' are zeroed instead.
                If fMargin = 0 Or nSigSign = enuSigSign.enuNone Then
                    Me.fGross = 0
                    Me.fNet = 0
                    Me.fAPRNet = 0
                    Me.fAPRGross = 0
                    Me.fPctGross = 0
                    Me.fPctNet = 0
                    Exit Sub
                End If

                ' Adjust the profit for forex type positions
                If oProfitData.SymbolType = enuSymbolType.enuSymbolTypeForex Then
                    Dim fNumPips As Double
                    Dim fValuePerPip As Double
                    ' Example for this branch: Pip 0.0001, PriceFactor 100000, entry 1.1000, exit
                    ' 1.1050 and a sign of 1 give about 50 pips worth 10 each, a gross of about
                    ' 500.
                    If (oProfitData.CurrencyIndicator = enuGlobalCurrencyIndicator.enuGlobalCurrencyBase) Then
                        ' We are buying base and selling counter; therefore, we want the exchange rate of our pip.
                        fValuePerPip = oProfitData.Pip * oProfitData.PriceFactor

                        ' Get the number of pips.
                        fNumPips = (fPriceExit - fPriceEntry) * nSigSign / oProfitData.Pip
                        ' Get the net profit in our currency.
                        Me.fGross = fValuePerPip * fNumPips
                    ElseIf (oProfitData.CurrencyIndicator = enuGlobalCurrencyIndicator.enuGlobalCurrencyCounter) Then
                        ' We are selling counter currency for base currency.
                        fValuePerPip = oProfitData.Pip * oProfitData.PriceFactor / fPriceExit

                        ' Get the number of pips.
                        fNumPips = (fPriceExit - fPriceEntry) * nSigSign / oProfitData.Pip
                        ' Get the net profit in our currency.
                        Me.fGross = fValuePerPip * fNumPips
                    Else
                        ' Our currency is not the "messy" part; therefore we need to convert our pip profit
                        ' into our currency.  The exchange rate we need is the base to our currency.
                        fValuePerPip = oProfitData.Pip * oProfitData.PriceFactor / oProfitData.ExchangeRate

                        ' Get the number of pips.
                        fNumPips = (fPriceExit - fPriceEntry) * nSigSign / oProfitData.Pip
                        ' Get the net profit in our currency.
                        Me.fGross = fValuePerPip * fNumPips
                    End If

                Else

                    ' nSigSign is used as a numeric multiplier here and in the forex branches, so
                    ' the values of enuLong and enuShort decide the direction of the profit.
                    Me.fGross = (fPriceExit - fPriceEntry) * nSigSign * oProfitData.PriceFactor

                End If


                ' Compute the percent gross profit
                Me.fPctGross = Math.Round(Me.fGross / fMargin * 100, 2)

                ' Compute the net profit
                Me.fNet = Me.fGross - fCommissions

                ' Compute the percent net profit
                Me.fPctNet = Math.Round(Me.fNet / fMargin * 100, 2)

                ' Compute APR Net
                If nBarsInTrade > 0 Then
                    ' Example: 2 (%) net over 10 bars with 250 bars per year gives 2 * 250 / 10 =
                    ' 50. With no bars in trade both APRs are 0.
                    Me.fAPRNet = Math.Round(Me.fPctNet * nNumBarsPerYear / nBarsInTrade, 2)
                    Me.fAPRGross = Math.Round(Me.fPctGross * nNumBarsPerYear / nBarsInTrade, 2)
                Else
                    Me.fAPRNet = 0
                    Me.fAPRGross = 0
                End If
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sngNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sngNativeError, False)
            End Try

        End Sub

        ' Description: Compute the net and percent gross profit statistics
        '              (i.e. this.fGross, this.fGrossPct, etc.) for an order.
        '
        Public Sub Calculate(ByVal alTBO() As Integer, ByVal nNumBarsPerYear As Integer, ByVal oProfitData As IProfitData, ByVal fCommissions As Double, ByVal nSigSign As enuSigSign, ByVal nBarEntry As Integer, ByVal fPriceEntry As Single, ByVal nBarExit As Integer, ByVal fPriceExit As Single)

            Dim sngNativeError As String
            sngNativeError = String.Empty

            Try
                ' Bars in trade are the alTBO difference, not the record difference, so alTBO must
                ' be indexed by record and cover both entry and exit. An out-of-range index is
                ' logged and leaves the fields as they were.
                Me.Calculate(alTBO(nBarExit) - alTBO(nBarEntry), nNumBarsPerYear, oProfitData, fCommissions, nSigSign, nBarEntry, fPriceEntry, nBarExit, fPriceExit)
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sngNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sngNativeError, False)
            End Try

        End Sub

        ' Description: Compute the net and percent gross profit statistics
        '              (i.e. this.fGross, this.fGrossPct, etc.) for an order.
        '
        '              To completely compute the profitability stats, also
        '              compute the trade's commissions.
        '
        Public Sub Calculate(ByVal alTBO() As Integer, ByVal nNumBarsPerYear As Integer, ByVal oProfitData As IProfitData, ByVal tCommissions As TypeTradeCommissions, ByRef oOrder As COrderStrategy)

            Dim sngNativeError As String
            sngNativeError = String.Empty

            Try
                Dim fCommissions As Double

                ' Orders with a zero entry or exit value get zeroed profit fields, and Me is not
                ' changed.
                If (oOrder.fEntryValue = 0 Or oOrder.fExitValue = 0) Then
                    oOrder.fProfitPctGross = 0
                    oOrder.fProfitPctNet = 0
                    oOrder.fAPR = 0
                    Exit Sub
                End If

                ' Set up fields used by profit data function unit.
                oProfitData.SetCalculatedFields(oOrder.fMargin, oOrder.fExitExchangeRate)

                fCommissions = modProfit.CalculateCommissions(tCommissions, oProfitData, oOrder.fEntryValue, oOrder.fExitValue)
                Me.Calculate(alTBO, nNumBarsPerYear, oProfitData, fCommissions, oOrder)
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sngNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sngNativeError, False)
            End Try

        End Sub

        Public Sub Calculate(ByVal alTBO() As Integer, ByVal nNumBarsPerYear As Integer, ByVal oProfitData As IProfitData, ByVal fCommissions As Double, ByRef oOrder As COrderStrategy)

            Dim sngNativeError As String
            sngNativeError = String.Empty

            Try
                Dim nSigSign As enuSigSign

                nSigSign = IIf(oOrder.bLong = False, enuSigSign.enuShort, enuSigSign.enuLong)

                Me.Calculate(alTBO, nNumBarsPerYear, oProfitData, fCommissions, nSigSign, oOrder.nEntryRec, oOrder.fEntryValue, oOrder.nExitRec, oOrder.fExitValue)

                ' Results are written back to the order, where the order overload of
                ' TypeProfitStats.Calculate later reads them.
                oOrder.fProfitPctGross = Me.fPctGross
                oOrder.fProfitPctNet = Me.fPctNet
                oOrder.fAPR = Me.fAPRNet
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sngNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sngNativeError, False)
            End Try

        End Sub
    End Structure

    Public Function CalculateCommissions(ByVal tCommissions As TypeTradeCommissions, ByVal oProfitData As IProfitData, ByVal fEntryValue As Single, ByVal fExitValue As Single) As Double

        Dim sngNativeError As String
        sngNativeError = String.Empty

        Dim fTotalCommissions As Double
        Dim fTotalCommissionsNoSlippage As Double
        Dim fTotalSlippage As Double

        Try
            If oProfitData.SymbolType <> enuSymbolType.enuSymbolTypeForex Then

                Select Case tCommissions.nCalculationMethod
                    Case enuCalculationMethod.enuCalculationMethodPercent
                        ' Per-dollar rates are percentages. Entry 0.1, exit 0.1 and slippage 0.05
                        ' on values 1000 and 1100 give 1 + 1.1 + 0.5 = 2.6. Slippage is charged on
                        ' the entry value only.
                        fTotalCommissionsNoSlippage = (tCommissions.fEntryCommission / 100 * fEntryValue) + (tCommissions.fExitCommission / 100 * fExitValue)
                        fTotalSlippage = (tCommissions.fSlippage / 100 * fEntryValue)
                    Case enuCalculationMethod.enuCalculationMethodNet
                        ' Per-share amounts are used as they are, with no quantity applied here.
                        ' Any other calculation method leaves both parts at 0.
                        fTotalCommissionsNoSlippage = tCommissions.fEntryCommission + tCommissions.fExitCommission
                        fTotalSlippage = tCommissions.fSlippage
                End Select

                fTotalCommissions = fTotalCommissionsNoSlippage + fTotalSlippage

            Else
                ' Forex pays only the spread, based on the entry value, with no exit charge or
                ' slippage.
                fTotalCommissions = CalculateForexCommissions(oProfitData, fEntryValue)
            End If

            CalculateCommissions = fTotalCommissions
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sngNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sngNativeError, False)
        End Try

    End Function

    ' This procedure accounts for the commissions to be paid to get into a trade.
    ' On a forex trade, we pay a spread to a broker or a market maker.  In this case
    ' we don't know what the spread is, thus we'll use the last spread on file for that
    ' trade.  If we are not entering into the trade, then the commission is zero.
    Public Function CalcTradePlanCommissions(ByVal tCommissions As TypeTradeCommissions, ByVal oProfitData As IProfitData, ByVal fPrice As Single, ByVal fQuantity As Single, ByVal bEntry As Boolean) As Single

        Dim sngNativeError As String
        sngNativeError = String.Empty

        Dim fTotalCommission As Double
        Dim fCommission As Single
        Dim fSlippage As Single

        Try
            If oProfitData.SymbolType <> enuSymbolType.enuSymbolTypeForex Then

                Select Case tCommissions.nCalculationMethod
                    Case enuCalculationMethod.enuCalculationMethodPercent
                        If bEntry Then
                            fCommission = tCommissions.fEntryCommission / 100 * fPrice
                            fSlippage = tCommissions.fSlippage / 100 * fPrice
                        Else
                            fCommission = tCommissions.fExitCommission / 100 * fPrice
                        End If
                    Case enuCalculationMethod.enuCalculationMethodNet
                        If bEntry Then
                            fCommission = tCommissions.fEntryCommission
                            fSlippage = tCommissions.fSlippage
                        Else
                            fCommission = tCommissions.fExitCommission
                        End If
                End Select

                ' On exit fSlippage stays 0, so slippage is charged only on entry.
                fTotalCommission = (fCommission + fSlippage)

            ElseIf bEntry Then  ' only charge commission on the entry transaction

                fTotalCommission = CalculateForexCommissions(oProfitData, fPrice)

            Else

                fTotalCommission = 0

            End If

            ' The per-unit charge is scaled by the absolute quantity, so short quantities cost the
            ' same: 5 + 1 per share at -100 gives 600. On a logged exception the result is 0.
            CalcTradePlanCommissions = CSng(fTotalCommission) * Math.Abs(fQuantity)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sngNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sngNativeError, False)
        End Try

    End Function

    Public Function CalculateForexCommissions(ByVal oProfitData As IProfitData, ByVal fEntryValue As Single) As Double

        Dim sngNativeError As String
        sngNativeError = String.Empty

        Try
            ' This procedure accounts for the commissions to be paid to get into a trade.
            ' On a forex trade, we pay a spread to a broker or a market maker.  In this case
            ' we don't know what the spread is, thus we'll use the last spread on file for that
            ' trade.
            Dim fTotalCommissions As Double

            ' Example: Spread 2, Pip 0.0001 and PriceFactor 100000 give 20 in this branch. The
            ' counter branch divides by the entry value, while the matching profit branch divides
            ' by the exit price.
            If (oProfitData.CurrencyIndicator = enuGlobalCurrencyIndicator.enuGlobalCurrencyBase) Then
                ' Our slip is in our profit currency and it is a number of pips; therefore, convert it
                ' to our currency.
                fTotalCommissions = (oProfitData.Spread) * oProfitData.Pip * oProfitData.PriceFactor
            ElseIf (oProfitData.CurrencyIndicator = enuGlobalCurrencyIndicator.enuGlobalCurrencyCounter) Then
                ' Our slip is in our borrowed currency and it is a number of pips; therefore, convert it
                ' to our currency.
                fTotalCommissions = (oProfitData.Spread) * oProfitData.Pip * oProfitData.PriceFactor / fEntryValue
            Else
                ' Our slip is in our borrowed currency and it is a number of pips; therefore, convert it
                ' to our currency.
                fTotalCommissions = (oProfitData.Spread) * oProfitData.Pip * oProfitData.PriceFactor / oProfitData.ExchangeRate
            End If

            CalculateForexCommissions = fTotalCommissions
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sngNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sngNativeError, False)
        End Try

    End Function
End Module
