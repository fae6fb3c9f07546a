' Builds the bars of a custom data point from incoming price ticks, for time-based periods and for
' tick-count, volume, range, three-line-break, Heikin Ashi, Renko and point-and-figure periods.
' ProcessTick is the entry point: it drops ticks that fall outside the session or arrive out of
' order, takes the writer lock and marks the data dirty. It then folds the tick into an existing
' bar, appends a new one, or hands it to the routine for the period type. The volume, range,
' three-line-break, Heikin Ashi and Renko routines work on the shared bar arrays and record count
' through CreateNewBar and UpdateExistingBar, and several keep a pending open time in
' mdOpenCalcDate between calls. They run under the lock held by ProcessTick, report through the
' ByRef nNumBarsAdded (-1 for a rejected tick), and the volume, range and Renko routines call
' ProcessDP from the first new record once bars were added.
Option Strict Off
Option Explicit On

Imports ZenveLor.COTDPBaseHelper
Imports ZenveLor
Imports VelnoMex
Imports VTGraphs110
Imports VTVBA110
Imports QuareRo
Imports VTEditor110
Imports VTIndicators110
Imports DataAccess
Imports VTDataStoreAPI110
Imports VTEvents110
Imports ZenveLor.Language
Imports VTGraphsAPI110
Imports VTReportingEngine110
Imports VTReportingAPI110

Partial Public Class CDP
	Inherits COTDPBase


	'this is what is used to calculate the data points		
	'this is the trade time period for this data point
	'reader writer lock for custom data point data

	'these arrays hold the custom data point data

	'flag used to track customer data dirty state - when dirty, new Master is created

	'flag to use OHLC from parent DP for calculations (for NTB charts)

#Region "Exponential Moving Average"
	''' <summary>
	''' Returns the larger of two Singles; IIf evaluates both arguments and returns Object, so the
	''' result is converted back to Single.
	''' </summary>
	Private Function fMax(ByVal fArg1 As Single, ByVal fArg2 As Single) As Single
		fMax = CType(IIf(fArg1 > fArg2, fArg1, fArg2), Single)
	End Function
	''' <summary>
	''' Same pattern for the smaller value; with equal arguments fArg2 is returned, which is the
	''' same number.
	''' </summary>
	Private Function fMin(ByVal fArg1 As Single, ByVal fArg2 As Single) As Single
		fMin = CType(IIf(fArg1 < fArg2, fArg1, fArg2), Single)
	End Function

#End Region

	''' <summary>
	''' Routes one tick into the bar arrays. nNumBarsAdded is set to -1 when the tick is rejected:
	''' outside the session, older than the last bar on a live feed, or with no usable base bar.
	''' Otherwise it is left to CreateNewBar and the per-period routines. bHistorical relaxes the
	''' ordering check and the base-bar lookup so history can be replayed, and bProcessDP decides
	''' whether dependent calculations run after bars are added.
	''' </summary>
	Private Sub ProcessTick(ByVal dTickTime As DateTime, ByVal fLast As Single, ByVal fVolume As Single, ByVal bProcessDP As Boolean, ByVal bHistorical As Boolean, ByRef nNumBarsAdded As Integer)
		' A Static local keeps its value between calls, one copy per object in an instance method.
		' It counts ticks within the current tick bar: with Compression 3 the counts 0, 1, 2 give
		' new, update, update, then wrap to 0.
		Static nTickCount As Integer

		' The session check comes before the lock is taken, so filtered ticks never wait on it.
		If Not moTradePeriodPC.AllSessions AndAlso Not moTradePeriodPC.InSession(dTickTime) Then
			nNumBarsAdded = -1
			Exit Sub
		End If

		' Acquired outside the Try so the Finally only releases a lock that was granted; every
		' Exit Sub inside the Try still passes through the Finally.
		moDataLock.AcquireWriterLock(TIMEOUT)

		Dim bNewBaseBar As Boolean
		Dim bNewHABar As Boolean
		Dim bUpdateBar As Boolean
		Dim dTradeDate As DateTime
		Dim fHigh As Single
		Dim fLow As Single
		Dim fOpen As Single

		Try
			' Set before any checks, so even a tick rejected further down leaves the data marked
			' dirty.
			mbDirty = True

			If CPeriod.IsTimeBased(moPeriod.Periodicity) Then
				dTradeDate = moTradePeriodPC.MakeTradeDate(dTickTime)
			Else
				dTradeDate = dTickTime
			End If

			' On a live feed a tick dated before the last bar is rejected; historical loads skip
			' this check.
			If mlNumRec > 0 AndAlso Not bHistorical AndAlso dTradeDate < madDate(mlNumRec - 1) Then
				nNumBarsAdded = -1
				Exit Sub
			End If

			If CPeriod.IsTimeBased(moPeriod.Periodicity) Then
				' When FindDate returns an index and the trade date is not later than that bar's
				' date, the tick belongs to that bar; any other result falls through to appending
				' a new bar.
				Dim lRec As Integer = FindDate(madDate, dTradeDate)
				If lRec >= 0 Then
					If dTradeDate <= madDate(lRec) Then
						bUpdateBar = True
					End If
				End If
			Else
				' A calculated period fed live from a non-tick base periodicity, and not set to
				' update on every tick, is built only from a bar reported by NewBarInBasePC (or
				' GetBarFromBasePC for Heikin Ashi). The base bar's prices are then used below. If
				' no base bar is available the tick is rejected with -1.
				If moPeriod.Calculated AndAlso Not mbUpdateOnTicks AndAlso Not bHistorical AndAlso moPeriod.BasePeriodicity <> enuPeriodicity.enuPeriodTicks Then
					If moPeriod.Periodicity = enuPeriodicity.enuPeriodHeikinAshi Then
						' GetBarFromBasePC also supplies bNewHABar, which ProcessTickHeikinAshi
						' uses to choose between appending a bar and revising the last one.
						If Not GetBarFromBasePC(dTradeDate, fOpen, fHigh, fLow, fLast, fVolume, bNewHABar) Then
							nNumBarsAdded = -1
							Exit Sub
						End If
					ElseIf Not NewBarInBasePC(dTradeDate, fOpen, fHigh, fLow, fLast, fVolume) Then
						nNumBarsAdded = -1
						Exit Sub
					End If
					' Tells the range, Renko, point-and-figure and Heikin Ashi branches that
					' fOpen, fHigh and fLow hold a base bar.
					bNewBaseBar = True
				End If

				Select Case moPeriod.Periodicity
					Case enuPeriodicity.enuPeriodTicks
						' The first tick of each group of Compression ticks opens a bar and the
						' rest update it; Mod wraps the count back to 0.
						bUpdateBar = nTickCount > 0
						nTickCount = (nTickCount + 1) Mod moPeriod.Compression

					Case enuPeriodicity.enuPeriodVolume
						' Volume bars do their own appending and splitting, so nothing after the
						' Select applies.
						ProcessTickVolume(dTradeDate, fLast, fVolume, bProcessDP, nNumBarsAdded)
						Exit Sub

					Case enuPeriodicity.enuPeriodRange
						' When a whole base bar arrives and mbUseOHLCForNTB is set, its prices are
						' replayed as a path. An up bar (close above open) goes open, low, high,
						' close; any other bar goes open, high, low, close. Without the flag only
						' the close is fed. Each later point is offset from dTradeDate by
						' nNumBarsAdded + 1 milliseconds, using the count left by the previous
						' call.
						If bNewBaseBar Then
							If fLast > fOpen Then
								If mbUseOHLCForNTB Then
									ProcessTickRange(dTradeDate, fOpen, fVolume, bProcessDP, nNumBarsAdded)
									ProcessTickRange(dTradeDate.AddMilliseconds(nNumBarsAdded + 1), fLow, fVolume, bProcessDP, nNumBarsAdded)
									ProcessTickRange(dTradeDate.AddMilliseconds(nNumBarsAdded + 1), fHigh, fVolume, bProcessDP, nNumBarsAdded)
								End If
							ElseIf mbUseOHLCForNTB Then
								ProcessTickRange(dTradeDate, fOpen, fVolume, bProcessDP, nNumBarsAdded)
								ProcessTickRange(dTradeDate.AddMilliseconds(nNumBarsAdded + 1), fHigh, fVolume, bProcessDP, nNumBarsAdded)
								ProcessTickRange(dTradeDate.AddMilliseconds(nNumBarsAdded + 1), fLow, fVolume, bProcessDP, nNumBarsAdded)
							End If
							ProcessTickRange(dTradeDate.AddMilliseconds(nNumBarsAdded + 1), fLast, fVolume, bProcessDP, nNumBarsAdded)
							Exit Sub
						End If
						' Without a base bar the raw tick is fed once at its own time.
						ProcessTickRange(dTradeDate, fLast, fVolume, bProcessDP, nNumBarsAdded)
						Exit Sub

					Case enuPeriodicity.enuPeriodThreeLineBreak
						ProcessTickThreeLineBreak(dTradeDate, fLast, fVolume, bProcessDP, nNumBarsAdded)
						Exit Sub

					Case enuPeriodicity.enuPeriodHeikinAshi
						' Heikin Ashi bars are built only from a base bar or during a historical
						' load; live ticks without a base bar are dropped. In historical mode the
						' tick price is used as open, high and low, and bNewHABar stays False, so
						' once a bar exists ProcessTickHeikinAshi revises the last bar instead of
						' appending one.
						If bNewBaseBar OrElse bHistorical Then
							If Not bNewBaseBar Then
								fOpen = fLast
								fHigh = fLast
								fLow = fLast
							End If
							ProcessTickHeikinAshi(dTradeDate, fOpen, fHigh, fLow, fLast, fVolume, bNewHABar, bProcessDP, nNumBarsAdded)
						End If
						Exit Sub

					Case enuPeriodicity.enuPeriodRenko
						' Same replay order and timing as the range branch, feeding the Renko
						' routine.
						If bNewBaseBar Then
							If fLast > fOpen Then
								If mbUseOHLCForNTB Then
									ProcessTickRenko(dTradeDate, fOpen, fVolume, bProcessDP, nNumBarsAdded)
									ProcessTickRenko(dTradeDate.AddMilliseconds(nNumBarsAdded + 1), fLow, fVolume, bProcessDP, nNumBarsAdded)
									ProcessTickRenko(dTradeDate.AddMilliseconds(nNumBarsAdded + 1), fHigh, fVolume, bProcessDP, nNumBarsAdded)
								End If
							ElseIf mbUseOHLCForNTB Then
								ProcessTickRenko(dTradeDate, fOpen, fVolume, bProcessDP, nNumBarsAdded)
								ProcessTickRenko(dTradeDate.AddMilliseconds(nNumBarsAdded + 1), fHigh, fVolume, bProcessDP, nNumBarsAdded)
								ProcessTickRenko(dTradeDate.AddMilliseconds(nNumBarsAdded + 1), fLow, fVolume, bProcessDP, nNumBarsAdded)
							End If
							ProcessTickRenko(dTradeDate.AddMilliseconds(nNumBarsAdded + 1), fLast, fVolume, bProcessDP, nNumBarsAdded)
							Exit Sub
						End If
						ProcessTickRenko(dTradeDate, fLast, fVolume, bProcessDP, nNumBarsAdded)
						Exit Sub

					Case enuPeriodicity.enuPeriodPointAndFigure
						' Same replay order and timing as the range branch, feeding the
						' point-and-figure routine.
						If bNewBaseBar Then
							If fLast > fOpen Then
								If mbUseOHLCForNTB Then
									ProcessTickPointAndFigure(dTradeDate, fOpen, fVolume, bProcessDP, nNumBarsAdded)
									ProcessTickPointAndFigure(dTradeDate.AddMilliseconds(nNumBarsAdded + 1), fLow, fVolume, bProcessDP, nNumBarsAdded)
									ProcessTickPointAndFigure(dTradeDate.AddMilliseconds(nNumBarsAdded + 1), fHigh, fVolume, bProcessDP, nNumBarsAdded)
								End If
							ElseIf mbUseOHLCForNTB Then
								ProcessTickPointAndFigure(dTradeDate, fOpen, fVolume, bProcessDP, nNumBarsAdded)
								ProcessTickPointAndFigure(dTradeDate.AddMilliseconds(nNumBarsAdded + 1), fHigh, fVolume, bProcessDP, nNumBarsAdded)
								ProcessTickPointAndFigure(dTradeDate.AddMilliseconds(nNumBarsAdded + 1), fLow, fVolume, bProcessDP, nNumBarsAdded)
							End If
							ProcessTickPointAndFigure(dTradeDate.AddMilliseconds(nNumBarsAdded + 1), fLast, fVolume, bProcessDP, nNumBarsAdded)
							Exit Sub
						End If
						ProcessTickPointAndFigure(dTradeDate, fLast, fVolume, bProcessDP, nNumBarsAdded)
						Exit Sub
				End Select
			End If

			' Time-based and tick-count periods reach this point, as does any non-time periodicity
			' not handled in the Select.
			If bUpdateBar Then
				UpdateExistingBar(dTradeDate, fLast, fVolume)
				Exit Sub
			End If

			' A bar created from a single tick gets the trade date as both its open and its close
			' date.
			CreateNewBar(fLast, fVolume, dTradeDate, dTradeDate, bProcessDP, nNumBarsAdded)
		Finally
			' Runs on every exit from the Try, including the early Exit Sub paths and exceptions.
			moDataLock.ReleaseWriterLock()
		End Try
	End Sub

	''' <summary>
	''' Builds volume bars against a target volume per bar. The target is mfCalcParam, or for ATR
	''' units mfCalcParam times a value from the base data point's volatility calculation at the
	''' tick's record, floored at 1. A tick that keeps the last bar under the target is added to it;
	''' otherwise a new bar is opened and any volume above the target is split into further bars.
	''' </summary>
	Private Sub ProcessTickVolume(ByVal dTime As DateTime, ByVal fPrice As Single, ByVal fVolume As Single, ByVal bProcessDP As Boolean, ByRef nNumBarsAdded As Integer)
		Dim fAvgVolume As Single
		Dim fBarVolume As Single
		Dim lRec As Integer
		Dim lStartRec As Integer

		' The base data point is one-minute when the period is built from ticks, otherwise the
		' configured base periodicity and compression.
		If mnCalcParamUnit = enuPriceUnit.enuPriceUnitATR Then
			Dim oBaseDP As CNSDPBase
			If moPeriod.BasePeriodicity = enuPeriodicity.enuPeriodTicks Then
				oBaseDP = GetDP(enuDPConfirmation.enuDPConfirmationTimeFrame, enuPeriodicity.enuPeriodMinutes, 1)
			Else
				oBaseDP = GetDP(enuDPConfirmation.enuDPConfirmationTimeFrame, moPeriod.BasePeriodicity, moPeriod.BaseCompression)
			End If
			If oBaseDP Is Nothing Then
				Exit Sub
			End If

			' A missing base data point, record 0 and records past the end all drop the tick
			' silently, leaving nNumBarsAdded unchanged.
			lRec = oBaseDP.FindRecordByDate(dTime)
			If lRec <= 0 Then
				Exit Sub
			End If
			If lRec >= oBaseDP.NumRec Then
				Exit Sub
			End If

			Dim oCalc As CCalculationsBase
			' The calculation is requested with mnCalcATRPeriods and 5 as parameters, and its
			' first series must exist before it is read.
			oCalc = CType(CObj(oBaseDP), COTDPBase).GetDPCalculation(enuDPCalculationType.enuDPCalculationTypeVolatility, enuTerm.enuTermShort, New Single() {mnCalcATRPeriods, 5})
			If oCalc.ArraySingleData(0) Is Nothing Then
				Exit Sub
			End If

			fAvgVolume = oCalc.SingleData(0, lRec)
			If fAvgVolume <= 0 Then
				Exit Sub
			End If
			' Single.MinValue marks a record with no calculated value.
			If fAvgVolume = Single.MinValue Then
				Exit Sub
			End If

			' For example, mfCalcParam 2 and a value of 350 give a target of 700 per bar; a
			' product of 1 or less becomes 1 so the target stays positive.
			fBarVolume = mfCalcParam * fAvgVolume
			If fBarVolume <= 1 Then
				fBarVolume = 1
			End If
		Else
			fBarVolume = mfCalcParam
		End If

		lStartRec = mlNumRec
		' The bar only grows while the sum stays below the target; reaching it exactly opens a new
		' bar instead.
		If mlNumRec > 0 AndAlso mafVolume(mlNumRec - 1) + fVolume < fBarVolume Then
			UpdateExistingBar(dTime, fPrice, fVolume)
		Else
			CreateNewBar(fPrice, fVolume, dTime, dTime, bProcessDP, nNumBarsAdded)
			dTime = dTime.AddMilliseconds(1)
			' Trace with a target of 100 and a 250-volume tick, if the new bar takes the tick
			' volume: 250 is capped to 100 and 150 carried, then 150 is capped to 100 and 50
			' carried, and 50 stays. Split bars are each 1 ms later than the one before and skip
			' ProcessDP here, because the call below covers them.
			Do While mafVolume(mlNumRec - 1) > fBarVolume
				fVolume = mafVolume(mlNumRec - 1) - fBarVolume
				mafVolume(mlNumRec - 1) = fBarVolume
				CreateNewBar(fPrice, fVolume, dTime, dTime, False, nNumBarsAdded)
				dTime = dTime.AddMilliseconds(1)
			Loop
		End If

		' lStartRec is the first record this tick added, so dependent calculations restart from
		' there.
		If bProcessDP AndAlso lStartRec < mlNumRec Then
			ProcessDP(True, True, lStartRec, False)
		End If
	End Sub

	''' <summary>
	''' Range bars: a bar is closed once its high-low span reaches fRange. fRange is mfCalcParam in
	''' points, a percentage of the last bar's low, high or close, or mfCalcParam times the base
	''' data point's ATR.
	''' </summary>
	Private Sub ProcessTickRange(ByVal dTime As DateTime, ByVal fLast As Single, ByVal fVolume As Single, ByVal bProcessDP As Boolean, ByRef nNumBarsAdded As Integer)
		Dim fRange As Single
		Dim lStartRec As Integer

		Select Case mnCalcParamUnit
			Case enuPriceUnit.enuPriceUnitPoints
				fRange = mfCalcParam

			Case enuPriceUnit.enuPriceUnitPercent
				' A tick at or above the high measures the range from the low, one at or below the
				' low measures from the high, and one inside the bar from the close. For example,
				' 0.5 percent of a low of 200 gives 1. With no bar yet fRange stays 0, and the
				' first-bar branch below does not use it.
				If mlNumRec > 0 Then
					If fLast >= mafHigh(mlNumRec - 1) Then
						fRange = mafLow(mlNumRec - 1) * mfCalcParam / 100
					ElseIf fLast <= mafLow(mlNumRec - 1) Then
						fRange = mafHigh(mlNumRec - 1) * mfCalcParam / 100
					Else
						fRange = mafClose(mlNumRec - 1) * mfCalcParam / 100
					End If
				End If

			Case enuPriceUnit.enuPriceUnitATR
				Dim fATR As Single
				Dim lRec As Integer
				Dim oBaseDP As CNSDPBase
				If moPeriod.BasePeriodicity = enuPeriodicity.enuPeriodTicks Then
					oBaseDP = GetDP(enuDPConfirmation.enuDPConfirmationTimeFrame, enuPeriodicity.enuPeriodMinutes, 1)
				Else
					oBaseDP = GetDP(enuDPConfirmation.enuDPConfirmationTimeFrame, moPeriod.BasePeriodicity, moPeriod.BaseCompression)
				End If
				If oBaseDP Is Nothing Then
					Exit Sub
				End If

				' Same drop rules as the volume routine: no base data point, record 0, a record
				' past the end, or an ATR that is not positive or is Single.MinValue.
				lRec = oBaseDP.FindRecordByDate(dTime)
				If lRec <= 0 Then
					Exit Sub
				End If
				If lRec >= oBaseDP.NumRec Then
					Exit Sub
				End If

				fATR = oBaseDP.ATREx(lRec, mnCalcATRPeriods)
				If fATR <= 0 Then
					Exit Sub
				End If
				If fATR = Single.MinValue Then
					Exit Sub
				End If

				fRange = mfCalcParam * fATR
		End Select

		lStartRec = mlNumRec
		' The first tick opens the first bar whatever the range.
		If mlNumRec = 0 Then
			CreateNewBar(fLast, fVolume, dTime, dTime, bProcessDP, nNumBarsAdded)
		ElseIf fLast <= mafLow(mlNumRec - 1) AndAlso mafHigh(mlNumRec - 1) - fLast >= fRange Then
			Do While fLast <= mafLow(mlNumRec - 1) AndAlso mafHigh(mlNumRec - 1) - fLast >= fRange
				' Closing at exactly high - fRange caps each finished bar's span at the range;
				' closing updates add no volume, while each new bar gets the tick volume.
				UpdateExistingBar(dTime, mafHigh(mlNumRec - 1) - fRange, 0)
				' The new bar opens 0.01 beyond the previous close, so the two bars do not share a
				' price.
				CreateNewBar(mafClose(mlNumRec - 1) - 0.01F, fVolume, dTime, dTime, bProcessDP, nNumBarsAdded)
				dTime = dTime.AddMilliseconds(1)
			Loop
			' dTime was advanced after the last bar was created, so stepping back 1 ms gives that
			' bar's own time.
			UpdateExistingBar(dTime.AddMilliseconds(-1), fLast, 0)
		ElseIf fLast >= mafHigh(mlNumRec - 1) AndAlso fLast - mafLow(mlNumRec - 1) >= fRange Then
			Do While fLast >= mafHigh(mlNumRec - 1) AndAlso fLast - mafLow(mlNumRec - 1) >= fRange
				UpdateExistingBar(dTime, mafLow(mlNumRec - 1) + fRange, 0)
				CreateNewBar(mafClose(mlNumRec - 1) + 0.01F, fVolume, dTime, dTime, bProcessDP, nNumBarsAdded)
				dTime = dTime.AddMilliseconds(1)
			Loop
			UpdateExistingBar(dTime.AddMilliseconds(-1), fLast, 0)
		Else
			' Inside the range the tick just extends the current bar, volume included.
			UpdateExistingBar(dTime, fLast, fVolume)
		End If

		If bProcessDP AndAlso lStartRec < mlNumRec Then
			ProcessDP(True, True, lStartRec, False)
		End If
	End Sub

	''' <summary>
	''' Three-line-break: a new line is added only when the price goes beyond the highs (or lows) of
	''' the last three bars, or of all bars when there are fewer. The new bar is reshaped after
	''' creation: an up line spans from the previous bar's high to the price, and a down line from
	''' the previous bar's low down to the price. The indexes rely on CreateNewBar having just added
	''' one record, so mlNumRec - 2 is the bar before the new one.
	''' </summary>
	Private Sub ProcessTickThreeLineBreak(ByVal dTime As DateTime, ByVal fPrice As Single, ByVal fVolume As Single, ByVal bProcessDP As Boolean, ByRef nNumBarsAdded As Integer)
		Dim dOpenDate As DateTime = dTime

		If mlNumRec >= 3 Then
			If fPrice > mafHigh(mlNumRec - 1) AndAlso fPrice > mafHigh(mlNumRec - 2) AndAlso fPrice > mafHigh(mlNumRec - 3) Then
				' mdOpenCalcDate holds the time of the first tick since the last line, so the new
				' line's open date covers the wait; it is then reset to this tick's time.
				If mdOpenCalcDate <> DateTime.MinValue Then
					dOpenDate = mdOpenCalcDate
				End If
				CreateNewBar(fPrice, fVolume, dOpenDate, dTime, bProcessDP, nNumBarsAdded)
				mafLow(mlNumRec - 1) = mafHigh(mlNumRec - 2)
				mafOpen(mlNumRec - 1) = mafHigh(mlNumRec - 2)
				mafHigh(mlNumRec - 1) = fPrice
				mafClose(mlNumRec - 1) = fPrice
				mafVolume(mlNumRec - 1) = fVolume
				mdOpenCalcDate = dTime
			ElseIf fPrice < mafLow(mlNumRec - 1) AndAlso fPrice < mafLow(mlNumRec - 2) AndAlso fPrice < mafLow(mlNumRec - 3) Then
				If mdOpenCalcDate <> DateTime.MinValue Then
					dOpenDate = mdOpenCalcDate
				End If
				CreateNewBar(fPrice, fVolume, dOpenDate, dTime, bProcessDP, nNumBarsAdded)
				mafHigh(mlNumRec - 1) = mafLow(mlNumRec - 2)
				mafOpen(mlNumRec - 1) = mafLow(mlNumRec - 2)
				mafLow(mlNumRec - 1) = fPrice
				mafClose(mlNumRec - 1) = fPrice
				mafVolume(mlNumRec - 1) = fVolume
				mdOpenCalcDate = dTime
			ElseIf mdOpenCalcDate = DateTime.MinValue Then
				mdOpenCalcDate = dTime
			End If
		ElseIf mlNumRec >= 2 Then
			If fPrice > mafHigh(mlNumRec - 1) AndAlso fPrice > mafHigh(mlNumRec - 2) Then
				If mdOpenCalcDate <> DateTime.MinValue Then
					dOpenDate = mdOpenCalcDate
				End If
				CreateNewBar(fPrice, fVolume, dOpenDate, dTime, bProcessDP, nNumBarsAdded)
				mafLow(mlNumRec - 1) = mafHigh(mlNumRec - 2)
				mafOpen(mlNumRec - 1) = mafHigh(mlNumRec - 2)
				mafHigh(mlNumRec - 1) = fPrice
				mafClose(mlNumRec - 1) = fPrice
				mafVolume(mlNumRec - 1) = fVolume
				mdOpenCalcDate = dTime
			ElseIf fPrice < mafLow(mlNumRec - 1) AndAlso fPrice < mafLow(mlNumRec - 2) Then
				If mdOpenCalcDate <> DateTime.MinValue Then
					dOpenDate = mdOpenCalcDate
				End If
				CreateNewBar(fPrice, fVolume, dOpenDate, dTime, bProcessDP, nNumBarsAdded)
				mafHigh(mlNumRec - 1) = mafLow(mlNumRec - 2)
				mafOpen(mlNumRec - 1) = mafLow(mlNumRec - 2)
				mafLow(mlNumRec - 1) = fPrice
				mafClose(mlNumRec - 1) = fPrice
				mafVolume(mlNumRec - 1) = fVolume
				mdOpenCalcDate = dTime
			ElseIf mdOpenCalcDate = DateTime.MinValue Then
				mdOpenCalcDate = dTime
			End If
		ElseIf mlNumRec >= 1 Then
			If fPrice > mafHigh(mlNumRec - 1) Then
				If mdOpenCalcDate <> DateTime.MinValue Then
					dOpenDate = mdOpenCalcDate
				End If
				CreateNewBar(fPrice, fVolume, dOpenDate, dTime, bProcessDP, nNumBarsAdded)
				mafLow(mlNumRec - 1) = mafHigh(mlNumRec - 2)
				mafOpen(mlNumRec - 1) = mafHigh(mlNumRec - 2)
				mafHigh(mlNumRec - 1) = fPrice
				mafClose(mlNumRec - 1) = fPrice
				mafVolume(mlNumRec - 1) = fVolume
				mdOpenCalcDate = dTime
			ElseIf fPrice < mafLow(mlNumRec - 1) Then
				If mdOpenCalcDate <> DateTime.MinValue Then
					dOpenDate = mdOpenCalcDate
				End If
				CreateNewBar(fPrice, fVolume, dOpenDate, dTime, bProcessDP, nNumBarsAdded)
				mafHigh(mlNumRec - 1) = mafLow(mlNumRec - 2)
				mafOpen(mlNumRec - 1) = mafLow(mlNumRec - 2)
				mafLow(mlNumRec - 1) = fPrice
				mafClose(mlNumRec - 1) = fPrice
				mafVolume(mlNumRec - 1) = fVolume
				mdOpenCalcDate = dTime
			ElseIf mdOpenCalcDate = DateTime.MinValue Then
				mdOpenCalcDate = dTime
			End If
		Else
			' The very first tick becomes the first bar and clears the pending start time.
			If mdOpenCalcDate <> DateTime.MinValue Then
				dOpenDate = mdOpenCalcDate
			End If
			CreateNewBar(fPrice, fVolume, dOpenDate, dTime, bProcessDP, nNumBarsAdded)
			mdOpenCalcDate = DateTime.MinValue
		End If
	End Sub

	''' <summary>
	''' Heikin Ashi: the close is the average of the base bar's four prices, and the open is the
	''' midpoint of the previous HA bar's open and close. High and low widen the base extremes to
	''' include that open and close. For example, a previous open of 10 and close of 12 give an open
	''' of 11; base prices 12, 14, 11, 13 give a close of 12.5, a high of 14 and a low of 11.
	''' </summary>
	Private Sub ProcessTickHeikinAshi(ByVal dTime As DateTime, ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, ByVal fLast As Single, ByVal fVolume As Single, ByVal bNewBar As Boolean, ByVal bProcessDP As Boolean, ByRef nNumBarsAdded As Integer)
		Dim dOpenDate As DateTime = dTime
		Dim fHAClose As Single = (fOpen + fHigh + fLow + fLast) / 4

		' The first bar is built from the HA close alone, since there is no previous bar to derive
		' an open from.
		If mlNumRec = 0 Then
			If mdOpenCalcDate <> DateTime.MinValue Then
				dOpenDate = mdOpenCalcDate
			End If
			CreateNewBar(fHAClose, fVolume, dTime, dTime, bProcessDP, nNumBarsAdded)
			mdOpenCalcDate = DateTime.MinValue
		Else
			If mdOpenCalcDate <> DateTime.MinValue Then
				dOpenDate = mdOpenCalcDate
			End If

			Dim fHAHigh As Single
			Dim fHALow As Single
			Dim fHAOpen As Single
			If bNewBar Then
				fHAOpen = (mafOpen(mlNumRec - 1) + mafClose(mlNumRec - 1)) / 2
				fHAHigh = Math.Max(fHigh, Math.Max(fHAOpen, fHAClose))
				fHALow = Math.Min(fLow, Math.Min(fHAOpen, fHAClose))
				CreateNewBar(fHAOpen, fHAHigh, fHALow, fHAClose, fVolume, dTime, dTime, bProcessDP, nNumBarsAdded)
			ElseIf mlNumRec > 1 Then
				fHAOpen = (mafOpen(mlNumRec - 2) + mafClose(mlNumRec - 2)) / 2
				fHAHigh = Math.Max(fHigh, Math.Max(fHAOpen, fHAClose))
				fHALow = Math.Min(fLow, Math.Min(fHAOpen, fHAClose))
				UpdateExistingBar(dTime, fHAOpen, fHAHigh, fHALow, fHAClose, fVolume)
			End If
			mdOpenCalcDate = dTime
		End If
	End Sub

	''' <summary>
	''' Picks the brick-size rule by unit; any other unit raises an ApplicationException.
	''' </summary>
	Private Sub ProcessTickRenko(ByVal dTime As DateTime, ByVal fLast As Single, ByVal fVolume As Single, ByVal bProcessDP As Boolean, ByRef nNumBarsAdded As Integer)
		Select Case mnCalcParamUnit
			Case enuPriceUnit.enuPriceUnitPoints
				ProcessTickRenkoPoints(dTime, fLast, fVolume, bProcessDP, nNumBarsAdded)
			Case enuPriceUnit.enuPriceUnitPercent
				ProcessTickRenkoPercent(dTime, fLast, fVolume, bProcessDP, nNumBarsAdded)
			Case enuPriceUnit.enuPriceUnitATR
				ProcessTickRenkoATR(dTime, fLast, fVolume, bProcessDP, nNumBarsAdded)
			Case Else
				Throw New ApplicationException("Invalid period parameter: Unit=" & mnCalcParamUnit.ToString())
		End Select
	End Sub

	''' <summary>
	''' Renko with a fixed brick size of mfCalcParam points.
	''' </summary>
	Private Sub ProcessTickRenkoPoints(ByVal dTime As DateTime, ByVal fLast As Single, ByVal fVolume As Single, ByVal bProcessDP As Boolean, ByRef nNumBarsAdded As Integer)
		Dim dOpenDate As DateTime
		Dim fBrickSize As Single = mfCalcParam
		dOpenDate = dTime
		Dim lStartRec As Integer = mlNumRec

		If mlNumRec = 0 Then
			' CInt rounds to the nearest integer, ties to even, so the first brick sits on a brick
			' multiple: brick 5 and price 103.7 give 20.74, then 21, then 105; 102.5 gives 20.5,
			' then 20, then 100.
			Dim fStartPrice As Single = CInt(fLast / fBrickSize) * fBrickSize
			CreateNewBar(fStartPrice, fVolume, dTime, dTime, bProcessDP, nNumBarsAdded)
		ElseIf fLast >= mafHigh(mlNumRec - 1) + fBrickSize Then
			Dim fBrickBase As Single = mafHigh(mlNumRec - 1)
			If mdOpenCalcDate <> DateTime.MinValue Then
				dOpenDate = mdOpenCalcDate
			End If
			Do While fBrickBase + fBrickSize <= fLast
				' An up brick has open = low = base and high = close = top. The first brick uses
				' the pending open date, and later ones are 1 ms apart.
				CreateNewBar(fBrickBase, fBrickBase + fBrickSize, fBrickBase, fBrickBase + fBrickSize, fVolume, dOpenDate, dTime, bProcessDP, nNumBarsAdded)
				dTime = dTime.AddMilliseconds(1)
				dOpenDate = dTime
				fBrickBase += fBrickSize
			Loop
			mdOpenCalcDate = DateTime.MinValue
		ElseIf fLast <= mafLow(mlNumRec - 1) - fBrickSize Then
			Dim fBrickTop As Single = mafLow(mlNumRec - 1)
			If mdOpenCalcDate <> DateTime.MinValue Then
				dOpenDate = mdOpenCalcDate
			End If
			Do While fBrickTop - fBrickSize >= fLast
				CreateNewBar(fBrickTop, fBrickTop, fBrickTop - fBrickSize, fBrickTop - fBrickSize, fVolume, dOpenDate, dTime, bProcessDP, nNumBarsAdded)
				dTime = dTime.AddMilliseconds(1)
				dOpenDate = dTime
				fBrickTop -= fBrickSize
			Loop
			mdOpenCalcDate = DateTime.MinValue
		ElseIf mdOpenCalcDate = DateTime.MinValue Then
			mdOpenCalcDate = dTime
		End If

		If bProcessDP AndAlso lStartRec < mlNumRec Then
			ProcessDP(True, True, lStartRec, False)
		End If
	End Sub

	''' <summary>
	''' Percent Renko: the first bar is at the raw price. The brick size is taken once from the last
	''' high for up moves and kept for the whole loop. For example, 1 percent of a high of 200 gives
	''' 2, and a tick at 205 gives 200-202 and 202-204 before 206 exceeds 205.
	''' </summary>
	Private Sub ProcessTickRenkoPercent(ByVal dTime As DateTime, ByVal fLast As Single, ByVal fVolume As Single, ByVal bProcessDP As Boolean, ByRef nNumBarsAdded As Integer)
		Dim dOpenDate As DateTime = dTime
		Dim fBrickSize As Single
		Dim lStartRec As Integer = mlNumRec

		If mlNumRec = 0 Then
			CreateNewBar(fLast, fVolume, dTime, dTime, bProcessDP, nNumBarsAdded)
		Else
			fBrickSize = mafHigh(mlNumRec - 1) * mfCalcParam / 100
			If fLast >= mafHigh(mlNumRec - 1) + fBrickSize Then
				Dim fBrickBase As Single = mafHigh(mlNumRec - 1)
				If mdOpenCalcDate <> DateTime.MinValue Then
					dOpenDate = mdOpenCalcDate
				End If
				Do While fBrickBase + fBrickSize <= fLast
					CreateNewBar(fBrickBase, fBrickBase + fBrickSize, fBrickBase, fBrickBase + fBrickSize, fVolume, dOpenDate, dTime, bProcessDP, nNumBarsAdded)
					dTime = dTime.AddMilliseconds(1)
					dOpenDate = dTime
					fBrickBase += fBrickSize
				Loop
				mdOpenCalcDate = DateTime.MinValue
			Else
				' The down size is computed from the low only after the up test fails, so the two
				' directions can use different brick sizes.
				fBrickSize = mafLow(mlNumRec - 1) * mfCalcParam / 100
				If fLast <= mafLow(mlNumRec - 1) - fBrickSize Then
					Dim fBrickTop As Single = mafLow(mlNumRec - 1)
					If mdOpenCalcDate <> DateTime.MinValue Then
						dOpenDate = mdOpenCalcDate
					End If
					Do While fBrickTop - fBrickSize >= fLast
						CreateNewBar(fBrickTop, fBrickTop, fBrickTop - fBrickSize, fBrickTop - fBrickSize, fVolume, dOpenDate, dTime, bProcessDP, nNumBarsAdded)
						dTime = dTime.AddMilliseconds(1)
						dOpenDate = dTime
						fBrickTop -= fBrickSize
					Loop
					mdOpenCalcDate = DateTime.MinValue
				ElseIf mdOpenCalcDate = DateTime.MinValue Then
					mdOpenCalcDate = dTime
				End If
			End If
		End If

		If bProcessDP AndAlso lStartRec < mlNumRec Then
			ProcessDP(True, True, lStartRec, False)
		End If
	End Sub

	''' <summary>
	''' ATR Renko: the brick size is mfCalcParam times the base data point's ATR at the tick's
	''' record, and bricks follow the same shapes and timing as the points version. The tick is
	''' dropped silently when there is no base data point, the record is 0 or past the end, or the
	''' ATR is not positive or is Single.MinValue.
	''' </summary>
	Private Sub ProcessTickRenkoATR(ByVal dTime As DateTime, ByVal fLast As Single, ByVal fVolume As Single, ByVal bProcessDP As Boolean, ByRef nNumBarsAdded As Integer)
		Dim dOpenDate As DateTime = dTime
		Dim fATR As Single
		Dim fBrickSize As Single
		Dim lRec As Integer
		Dim lStartRec As Integer
		Dim oBaseDP As CNSDPBase

		If moPeriod.BasePeriodicity = enuPeriodicity.enuPeriodTicks Then
			oBaseDP = GetDP(enuDPConfirmation.enuDPConfirmationTimeFrame, enuPeriodicity.enuPeriodMinutes, 1)
		Else
			oBaseDP = GetDP(enuDPConfirmation.enuDPConfirmationTimeFrame, moPeriod.BasePeriodicity, moPeriod.BaseCompression)
		End If
		If oBaseDP Is Nothing Then
			Exit Sub
		End If

		lRec = oBaseDP.FindRecordByDate(dTime)
		If lRec > 0 Then
			If lRec >= oBaseDP.NumRec Then
				Exit Sub
			End If

			fATR = oBaseDP.ATREx(lRec, mnCalcATRPeriods)
			If Not (fATR <= 0) Then
				If fATR = Single.MinValue Then
					Exit Sub
				End If

				fBrickSize = mfCalcParam * fATR
				lStartRec = mlNumRec

				' The first brick is aligned to a multiple of the ATR-based size, as in the points
				' version.
				If mlNumRec <= 0 Then
					Dim fStartPrice As Single = CInt(fLast / fBrickSize) * fBrickSize
					CreateNewBar(fStartPrice, fVolume, dTime, dTime, bProcessDP, nNumBarsAdded)
				ElseIf fLast >= mafHigh(mlNumRec - 1) + fBrickSize Then
					Dim fBrickBase As Single = mafHigh(mlNumRec - 1)
					If mdOpenCalcDate <> DateTime.MinValue Then
						dOpenDate = mdOpenCalcDate
					End If
					Do While fBrickBase + fBrickSize <= fLast
						CreateNewBar(fBrickBase, fBrickBase + fBrickSize, fBrickBase, fBrickBase + fBrickSize, fVolume, dOpenDate, dTime, bProcessDP, nNumBarsAdded)
						dTime = dTime.AddMilliseconds(1)
						dOpenDate = dTime
						fBrickBase += fBrickSize
					Loop
					mdOpenCalcDate = DateTime.MinValue
				ElseIf fLast <= mafLow(mlNumRec - 1) - fBrickSize Then
					Dim fBrickTop As Single = mafLow(mlNumRec - 1)
					If mdOpenCalcDate <> DateTime.MinValue Then
						dOpenDate = mdOpenCalcDate
					End If
					Do While fBrickTop - fBrickSize >= fLast
						CreateNewBar(fBrickTop, fBrickTop, fBrickTop - fBrickSize, fBrickTop - fBrickSize, fVolume, dOpenDate, dTime, bProcessDP, nNumBarsAdded)
						dTime = dTime.AddMilliseconds(1)
						dOpenDate = dTime
						fBrickTop -= fBrickSize
					Loop
					mdOpenCalcDate = DateTime.MinValue
				ElseIf mdOpenCalcDate = DateTime.MinValue Then
					mdOpenCalcDate = dTime
				End If

				If bProcessDP AndAlso lStartRec < mlNumRec Then
					ProcessDP(True, True, lStartRec, False)
				End If
			End If
		End If
	End Sub
End Class
