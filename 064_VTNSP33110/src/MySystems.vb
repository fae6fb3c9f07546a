Imports ZenveLor

''' <summary>
''' Long plug-in with thresholds fixed in code. A bar gets a Buy when the 40-bar range ratio,
''' opening gap, volatility ratio and pivot reading all pass.
''' </summary>
Public Class CNSP33LongFilterSystem
	Inherits CSystemBase

	Public Sub New()
		MyBase.New()
		InitializeDescription("NSP-33 Long Filter", "NSP33LF", "Buys when the 40-bar range ratio, the opening gap, the volatility ratio and the pivot reading all pass.")
		InitializeSystem(enuSystemClass.enuSystemClassTrend)
		InitializeParameters(0, New String() {}, New enuParamType() {}, New Single() {})
	End Sub

	Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
		'********************************************************************************
		'Purpose:	Validate parameters used by the system
		'Called By:	Main system form, system signal
		'Calls To:	None
		'Input(s):	[None]
		'Returns:	[None]
		'********************************************************************************
		Const cSEMethod As String = "ValidParameters"
		Dim sSex As String = String.Empty

		Try
		Return True

		Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sSex)
			' Reached only when FilterNativeException returns True. The filter runs before the
			' stack unwinds, so GetExceptionPointers still describes the live exception. Any other
			' exception passes on to the caller.
			LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSex, False)

		End Try
	End Function

	Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, _
									ByVal oSignals As CSignalsBase, _
									ByVal oIndicators As CIndicatorLibBase, _
									ByVal oPlot As CSystemPlotBase)
		'********************************************************************************
		'Purpose:	Creates the System Plot object
		'Called By:	Main system form, chart filter
		'Calls To:	None
		'Input(s):	[None]
		'Returns:	[None]
		'********************************************************************************
		Const cSEMethod As String = "CreatePlot"
		Dim sSex As String = String.Empty

		Try

		Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sSex)
			LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSex, False)

		End Try

	End Sub

	Public Overrides Function WarmupPeriod(ByRef afMaxParam() As Single) As Integer
		'********************************************************************************
		'Purpose:	Returns the required number of bars before a signal can be created
		'Called By:	Main system form
		'Calls To:	None
		'Input(s):	[None]
		'Returns:	[None]
		'********************************************************************************
		Const cSEMethod As String = "WarmupPeriod"
		Dim sSex As String = String.Empty

		Try
		Dim nWarmup As Integer
		' The terms give 85, 75, 105 and 100, so this returns 105.
		nWarmup = System.Math.Max(40 + 20 + 21 + 5 - 1, _
						System.Math.Max(40 + 10 + 21 + 5 - 1, _
						System.Math.Max(40 + 40 + 21 + 5 - 1, _
						System.Math.Max(40, 100))))
		Return nWarmup

		Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sSex)
			' A caught exception ends the function without a Return, so it yields 0.
			LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSex, False)

		End Try
	End Function

	Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, _
									   ByVal nEndRec As Integer, _
									   ByVal oDP As CNSDPBase, _
									   ByVal oSignals As CSignalsBase, _
									   ByVal oIndicators As CIndicatorLibBase)
		'********************************************************************************
		'Purpose:	Creates system signals
		'Called By:	Main system form
		'Calls To:	None
		'Input(s):	[None]
		'Returns:	[None]
		'********************************************************************************
		Const cSEMethod As String = "CreateSignals"
		Dim sSex As String = String.Empty

		Try
		Dim dtDate() As Date
		Dim afOpen() As Single
		Dim afVolume() As Single
		Dim afClose() As Single
		Dim afHigh() As Single
		Dim afLow() As Single
		Dim afHigh40SMA() As Single
		Dim afHighest40() As Single
		Dim afLow40SMA() As Single
		Dim afLowest40() As Single
		Dim afWVTY20() As Single
		Dim afVPR() As Single
		Dim afVPR2() As Single
		Dim afPivots() As Single
		Dim bLongEntrySignal As Boolean
		Dim bRangeFilter As Boolean
		Dim bVolatilityFilter As Boolean
		Dim bRevPivotFilter As Boolean
		Dim bVolatilityBreakoutFilter As Boolean
		Dim nBar As Integer
		Dim nWarmup As Integer

		'Retrieve needed elements from the DP object
		dtDate = oDP.ArrDate
		afOpen = oDP.ArrOpen
		afHigh = oDP.ArrHigh
		afLow = oDP.ArrLow
		afClose = oDP.ArrClose
		afVolume = oDP.ArrVolume

		'Dimension output and working arrays
		ReDim afHigh40SMA(nEndRec), afHighest40(nEndRec), afLow40SMA(nEndRec)
		ReDim afLowest40(nEndRec), afWVTY20(nEndRec)
		ReDim afVPR(nEndRec), afVPR2(nEndRec)
		' afPivots spans the whole series because PivotBars writes up to NumRec - 1. Bars it never
		' sets stay 0, so the pivot filter (< 5) passes on them.
		ReDim afPivots(oDP.NumRec - 1)

		'Initialize Boolean variables
		bLongEntrySignal = False
		bRangeFilter = False
		bVolatilityFilter = False
		bRevPivotFilter = False
		bVolatilityBreakoutFilter = False

		'Call WarmupPeriod() to determine warmup period
		nWarmup = WarmupPeriod(mafParamValue)

		'Don't create signals if there's not enough bars, or if nEndRec < 0
		If nEndRec < nStartRec Then GoTo ProcExit

		'Call CalculateHighestHigh() indicator
		If Not oIndicators.indHighestHigh(0, nEndRec + 1, afHigh, 40, afHighest40) Then GoTo ProcExit

		'Call CalculateLowestLow() indicator
		If Not oIndicators.indLowestLow(0, nEndRec + 1, afLow, 40, afLowest40) Then GoTo ProcExit

		'Call CalculateWildersVolatility() indicator to create the full array
		If Not oIndicators.indWildersVolatility(0, nEndRec + 1, afHigh, afLow, afClose, 20, afWVTY20) Then GoTo ProcExit

		'Call CalculateVolatilityPriceRatio() indicator
		If Not oIndicators.indVolatilityPriceRatio(0, nEndRec + 1, afHigh, afLow, afClose, 10, 5, afVPR) Then GoTo ProcExit

		'Call CalculateVolatilityPriceRatio() indicator
		If Not oIndicators.indVolatilityPriceRatio(0, nEndRec + 1, afHigh, afLow, afClose, 100, 5, afVPR2) Then GoTo ProcExit

		'Call PivotBars() indicator
		If Not PivotBars(oDP, oIndicators, afPivots, False, 0, 40) Then GoTo ProcExit

		' afHigh40SMA holds each bar's high minus low, and its 40-bar average lands in afLow40SMA
		' as the range filter's divisor. Example: highest 50, lowest 40 and average range 2 give
		' 10 / 2 = 5 > 4, which passes. A zero average makes the Single division give Infinity or
		' NaN rather than throw, and NaN fails the test.
		For nBar = 0 To nEndRec
			afHigh40SMA(nBar) = afHigh(nBar) - afLow(nBar)
		Next nBar

		'Call SimpleMovAvg() indicator
		If Not oIndicators.indSimpleMovAvg(0, nEndRec + 1, afHigh40SMA, 40, afLow40SMA) Then GoTo ProcExit

		'Create signals
		For nBar = nWarmup To nEndRec

			'High - Low Range filter
			bRangeFilter = (((afHighest40(nBar) - afLowest40(nBar)) / afLow40SMA(nBar)) > 4)

			'Volatility Filter
			bVolatilityFilter = (afOpen(nBar) - afClose(nBar - 1) < 1.02 * afWVTY20(nBar))

			'Volatility Breakout Filter
			bVolatilityBreakoutFilter = (afVPR(nBar) < 1.25 * afVPR2(nBar))

			'Reverse pivot filter
			bRevPivotFilter = (afPivots(nBar) < 5)

			'Final buy entry condition
				bLongEntrySignal = (bRangeFilter And _
									bVolatilityFilter And _
									bVolatilityBreakoutFilter And _
									bRevPivotFilter)

			'Add system signal
			If bLongEntrySignal Then
				' Bars from nWarmup on are evaluated, but a Buy is added only from nStartRec +
				' nWarmup. With nStartRec 10 and a warmup of 105, the first possible signal is at
				' bar 115.
				If nBar >= nStartRec + nWarmup AndAlso nBar <= nEndRec Then
					oSignals.AddSignal(enuSignals.enuSignalsLong, nBar)
				End If
			End If
		Next nBar

' ProcExit sits inside the Try. An indicator returning False ends the sub with no signals, since
' signals are added only in the last loop.
ProcExit:
		Exit Sub

		Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sSex)
			LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSex, False)

		End Try
	End Sub

	''' <summary>
	''' Fills afLongIndicator at bars where a new pivot passes the direction, lookback and hump
	''' tests. Returns True once the scan completes. Returns False if the volatility indicator
	''' fails, leaving the array untouched.
	''' </summary>
	Private Function PivotBars(ByVal oDP As CNSDPBase, _
							   ByVal oIndicators As CIndicatorLibBase, _
							   ByRef afLongIndicator() As Single, _
							   ByVal bAnchor As Boolean, _
							   ByVal fHump As Single, _
							   ByVal nLookback As Integer) As Boolean
		'********************************************************************************
		'Purpose:	Creates signals on a simple pivot
		'Called By:	Main system form
		'Calls To:	None
		'Input(s):	[None]
		'Returns:	[None]
		'********************************************************************************
		Const cnNumPivots As Integer = 3

		Dim nPivotCount As Integer
		Dim fThreshLastVal As Single
		Dim fThreshNewVal As Single
		Dim nLastPivotDir As Integer
		' cnNumPivots is an upper bound here, so each array has four slots, 0 to 3.
		Dim anPivotLoc(cnNumPivots) As Integer
		Dim anPivotDir(cnNumPivots) As Integer
		Dim afPivotVal(cnNumPivots) As Single
		Dim afThreshold(cnNumPivots) As Single
		Dim afHigh() As Single
		Dim afLow() As Single
		Dim afClose() As Single
		Dim afVolatility() As Single
		Dim bNewPivot As Boolean
		Dim nBar As Integer
		Dim nWarmup As Integer

		'Set threshold values before entering loop
		fThreshLastVal = 1
		nWarmup = 21

		ReDim afVolatility(oDP.NumRec - 1)

		afHigh = oDP.ArrHigh

		'Find first low and determine initial direction
		afLow = oDP.ArrLow
		afClose = oDP.ArrClose

		' Volatility covers the whole series because the loop below runs to NumRec - 1.
		If Not oIndicators.indWildersVolatility(0, oDP.NumRec, afHigh, afLow, afClose, 10, afVolatility) Then _
			GoTo ProcExit

		Call CPivots.bInitializePivots(afHigh, afLow, afClose, nLastPivotDir, fThreshNewVal, _
			nPivotCount, anPivotLoc, afPivotVal, anPivotDir, afThreshold, bNewPivot, cnNumPivots, nWarmup)

		'Loop through other bars to look for additional pivots
		For nBar = nWarmup To oDP.NumRec - 1
			Call CPivots.bCalculatePivots(afHigh(nBar), afLow(nBar), afClose(nBar), afClose, nBar, nLastPivotDir, _
				fThreshNewVal, nPivotCount, anPivotLoc, afPivotVal, anPivotDir, afThreshold, _
				fThreshLastVal, bNewPivot, afVolatility)

			If bNewPivot Then
				' With bAnchor False the anchor comparison is skipped. With fHump 0 the last test
				' needs only afThreshold(0) above afPivotVal(0). anPivotLoc(1) must lie within the
				' last nLookback bars.
				If nLastPivotDir = 1 And afPivotVal(0) > afPivotVal(1) And (bAnchor = False Or afPivotVal(1) < afPivotVal(2)) And anPivotLoc(1) > nBar - nLookback _
								 And afThreshold(0) - afPivotVal(0) > fHump * afVolatility(nBar) Then
					afLongIndicator(nBar) = afPivotVal(0) - afPivotVal(1)
					bNewPivot = False
				ElseIf nLastPivotDir = -1 And afThreshold(0) < afThreshold(1) And (bAnchor = False Or afThreshold(1) > afThreshold(2)) And anPivotDir(1) > nBar - nLookback _
								 And afThreshold(0) - afPivotVal(0) > fHump * afVolatility(nBar) Then
					afLongIndicator(nBar) = afThreshold(0) - afThreshold(1)
					bNewPivot = False
				Else
					' A new pivot that fails both tests writes 0, which passes the caller's < 5
					' pivot filter.
					afLongIndicator(nBar) = 0
				End If
			End If
		Next nBar

		PivotBars = True
ProcExit:
		Exit Function

	End Function

End Class
''' <summary>
''' Short plug-in. Bars passing every filter are posted as Sell signals.
''' </summary>
Public Class CNSP33ShortFilterSystem
	Inherits CSystemBase

	Public Sub New()
		MyBase.New()
		InitializeDescription("NSP-33 Short Filter", "NSP33SF", "Sells when the 40-bar range ratio, the opening gap, the volatility ratio and the pivot reading all pass.")
		InitializeSystem(enuSystemClass.enuSystemClassTrend)
		InitializeParameters(0, New String() {}, New enuParamType() {}, New Single() {})
	End Sub

	Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
		'********************************************************************************
		'Purpose:	Validate parameters used by the system
		'Called By:	Main system form, system signal
		'Calls To:	None
		'Input(s):	[None]
		'Returns:	[None]
		'********************************************************************************
		Const cSEMethod As String = "ValidParameters"
		Dim sSex As String = String.Empty

		Try
		Return True

		Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sSex)
			LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSex, False)

		End Try
	End Function

	Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, _
									ByVal oSignals As CSignalsBase, _
									ByVal oIndicators As CIndicatorLibBase, _
									ByVal oPlot As CSystemPlotBase)
		'********************************************************************************
		'Purpose:	Creates the System Plot object
		'Called By:	Main system form, chart filter
		'Calls To:	None
		'Input(s):	[None]
		'Returns:	[None]
		'********************************************************************************
		Const cSEMethod As String = "CreatePlot"
		Dim sSex As String = String.Empty

		Try

		Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sSex)
			LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSex, False)

		End Try

	End Sub

	Public Overrides Function WarmupPeriod(ByRef afMaxParam() As Single) As Integer
		'********************************************************************************
		'Purpose:	Returns the required number of bars before a signal can be created
		'Called By:	Main system form
		'Calls To:	None
		'Input(s):	[None]
		'Returns:	[None]
		'********************************************************************************
		Const cSEMethod As String = "WarmupPeriod"
		Dim sSex As String = String.Empty

		Try
		Dim nWarmup As Integer
		' The terms give 29, 15, 65 and 40, so this returns 65, which keeps every nBar - 1 read at
		' index 64 or above.
		nWarmup = System.Math.Max(10 + 20 - 1, _
						System.Math.Max(14 + 1, _
						System.Math.Max(40 + 20 + 5, 40)))
		Return nWarmup

		Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sSex)
			LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSex, False)

		End Try
	End Function

	Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, _
									   ByVal nEndRec As Integer, _
									   ByVal oDP As CNSDPBase, _
									   ByVal oSignals As CSignalsBase, _
									   ByVal oIndicators As CIndicatorLibBase)
		'********************************************************************************
		'Purpose:	Creates system signals
		'Called By:	Main system form
		'Calls To:	None
		'Input(s):	[None]
		'Returns:	[None]
		'********************************************************************************
		Const cSEMethod As String = "CreateSignals"
		Dim sSex As String = String.Empty

		Try
		Dim dtDate() As Date
		Dim afOpen() As Single
		Dim afHigh() As Single
		Dim afLow() As Single
		Dim afClose() As Single
		Dim afLowest10() As Single
		Dim afWVTY20() As Single
		Dim afTII() As Single
		Dim bLongEntrySignal As Boolean
		Dim bRangeFilter As Boolean
		Dim bVolatilityFilter As Boolean
		Dim bLongRunFilter As Boolean
		Dim bTIIFilter As Boolean
		Dim bTIIDirectionFilter As Boolean
		Dim nBar As Integer
		Dim nWarmup As Integer

		'Retrieve needed elements from the DP object
		dtDate = oDP.ArrDate
		afOpen = oDP.ArrOpen
		afHigh = oDP.ArrHigh
		afLow = oDP.ArrLow
		afClose = oDP.ArrClose

		'Dimension output and working arrays
		ReDim afLowest10(nEndRec), afWVTY20(nEndRec), afTII(nEndRec)

		'Initialize Boolean variables
		bLongEntrySignal = False
		bRangeFilter = False
		bVolatilityFilter = False
		bLongRunFilter = False
		bTIIFilter = False
		bTIIDirectionFilter = False

		'Call WarmupPeriod() to determine warmup period
		nWarmup = WarmupPeriod(mafParamValue)

		'Don't create signals if there's not enough bars, or if nEndRec < 0
		If nEndRec < nStartRec Then GoTo ProcExit

		'Call CalculateLowestLow() indicator
		If Not oIndicators.indLowestLow(0, nEndRec + 1, afLow, 10, afLowest10) Then GoTo ProcExit

		'Call CalculateWildersVolatility() indicator to create the full array
		If Not oIndicators.indWildersVolatility(0, nEndRec + 1, afHigh, afLow, afClose, 20, afWVTY20) Then GoTo ProcExit

		'Call CalculateTrendIntensityIndex() indicator
		If Not oIndicators.indTrendIntensityIndex(0, nEndRec + 1, afClose, 40, 20, afTII) Then GoTo ProcExit

		'Create signals
		For nBar = nWarmup To nEndRec

			'Trending Market Breakaway filter
			bRangeFilter = (afClose(nBar) > 10)

			'Narrow Range filter
			bVolatilityFilter = (afClose(nBar - 1) - afOpen(nBar) < afWVTY20(nBar))

			'Strictly declining range filter
			bLongRunFilter = (afLow(nBar) > afLowest10(nBar - 1))

			'TII filter
			bTIIFilter = (afTII(nBar) < 20)

			'TII direction
			bTIIDirectionFilter = (afTII(nBar) <= afTII(nBar - 1))

			'Final buy entry condition
			bLongEntrySignal = (bRangeFilter And _
								bVolatilityFilter And _
								bLongRunFilter And _
								bTIIFilter And _
								bTIIDirectionFilter)

			'Add system signal
			If bLongEntrySignal Then
				' The lowest low is read at nBar - 1 so the current bar is left out. Including it
				' would make low > lowest always false. Posting waits until nStartRec + nWarmup,
				' though evaluation starts at nWarmup.
				If nBar >= nStartRec + nWarmup AndAlso nBar <= nEndRec Then
					oSignals.AddSignal(enuSignals.enuSignalsShort, nBar)
				End If
			End If
		Next nBar

ProcExit:
		Exit Sub

		Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sSex)
			LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSex, False)

		End Try
	End Sub

End Class
''' <summary>
''' Monthly long plug-in. A trend range test at six offsets plus spike, price and volume tests
''' decide a Buy.
''' </summary>
Public Class CNSP33LongMFilterSystem
	Inherits CSystemBase

	Public Sub New()
		MyBase.New()
		InitializeDescription("NSP-33 Long Monthly Filter", "NSP33LMF", "Monthly long filter: the trend range at six offsets and the spike, price and volume tests decide a buy.")
		InitializeSystem(enuSystemClass.enuSystemClassTrend)
		InitializeParameters(0, New String() {}, New enuParamType() {}, New Single() {})
	End Sub

	Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
		'********************************************************************************
		'Purpose:	Validate parameters used by the system
		'Called By:	Main system form, system signal
		'Calls To:	None
		'Input(s):	[None]
		'Returns:	[None]
		'********************************************************************************
		Const cSEMethod As String = "ValidParameters"
		Dim sSex As String = String.Empty

		Try
		Return True

		Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sSex)
			LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSex, False)

		End Try
	End Function

	Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, _
									ByVal oSignals As CSignalsBase, _
									ByVal oIndicators As CIndicatorLibBase, _
									ByVal oPlot As CSystemPlotBase)
		'********************************************************************************
		'Purpose:	Creates the System Plot object
		'Called By:	Main system form, chart filter
		'Calls To:	None
		'Input(s):	[None]
		'Returns:	[None]
		'********************************************************************************
		Const cSEMethod As String = "CreatePlot"
		Dim sSex As String = String.Empty

		Try

		Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sSex)
			LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSex, False)

		End Try

	End Sub

	Public Overrides Function WarmupPeriod(ByRef afMaxParam() As Single) As Integer
		'********************************************************************************
		'Purpose:	Returns the required number of bars before a signal can be created
		'Called By:	Main system form
		'Calls To:	None
		'Input(s):	[None]
		'Returns:	[None]
		'********************************************************************************
		Const cSEMethod As String = "WarmupPeriod"
		Dim sSex As String = String.Empty

		Try
		Dim nWarmup As Integer
		' The terms give 435, 255, 315, 195, 135, 60 and 180, so this returns 435. The oldest
		' read, nBar - 360, is then bar 75 or later, past the first 60-bar windows.
		nWarmup = System.Math.Max(60 + 360 + 15, _
						System.Math.Max(60 + 180 + 15, _
						System.Math.Max(60 + 240 + 15, _
						System.Math.Max(60 + 120 + 15, _
						System.Math.Max(60 + 60 + 15, _
						System.Math.Max(60, _
						System.Math.Max(14, 180)))))))
		Return nWarmup

		Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sSex)
			LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSex, False)

		End Try
	End Function

	Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, _
									   ByVal nEndRec As Integer, _
									   ByVal oDP As CNSDPBase, _
									   ByVal oSignals As CSignalsBase, _
									   ByVal oIndicators As CIndicatorLibBase)
		'********************************************************************************
		'Purpose:	Creates system signals
		'Called By:	Main system form
		'Calls To:	None
		'Input(s):	[None]
		'Returns:	[None]
		'********************************************************************************
		Const cSEMethod As String = "CreateSignals"
		Dim sSex As String = String.Empty

		Try
		Dim dtDate() As Date
		Dim afVolume() As Single
		Dim afClose() As Single
		Dim afHigh() As Single
		Dim afLow() As Single
		Dim afHighest60() As Single
		Dim afLowest60() As Single
		Dim afWVTY14() As Single
		Dim afSMA60Volume() As Single
		Dim afHigh60SMA() As Single
		Dim afSMA60H_L() As Single
		Dim afSSC41() As Single
		Dim afVT180() As Single
		Dim abSignal() As Boolean
		Dim bTrendFilter As Boolean
		Dim bRangeFilter As Boolean
		Dim bVolatilityFilter As Boolean
		Dim bVT180Filter As Boolean
		Dim bVolFilter As Boolean
		Dim bLongEntrySignal As Boolean
		Dim nBar As Integer
		Dim nWarmup As Integer

		'Retrieve needed elements from the DP object
		dtDate = oDP.ArrDate
		afHigh = oDP.ArrHigh
		afLow = oDP.ArrLow
		afClose = oDP.ArrClose
		afVolume = oDP.ArrVolume

		'Dimension output and working arrays
		ReDim afHigh60SMA(nEndRec), afHighest60(nEndRec), abSignal(nEndRec), _
			afLowest60(nEndRec), afWVTY14(nEndRec), afSMA60Volume(nEndRec), afSMA60H_L(nEndRec), _
			afVT180(nEndRec)
		ReDim afSSC41(nEndRec)

		'Initialize Boolean variables
		bLongEntrySignal = False
		bTrendFilter = False
		bVolatilityFilter = False
		bVT180Filter = False
		bVolFilter = False

		'Call WarmupPeriod() to determine warmup period
		nWarmup = WarmupPeriod(mafParamValue)

		'Don't create signals if there's not enough bars
		If nEndRec < nStartRec + nWarmup Then
			' This exit also requires nWarmup bars beyond nStartRec, a stricter test than the
			' other two systems use.
			GoTo ProcExit
		End If

		'Call CalculateHighestHigh() indicator
		If Not oIndicators.indHighestHigh(0, nEndRec + 1, afHigh, 60, afHighest60) Then GoTo ProcExit
		If Not oIndicators.indLowestLow(0, nEndRec + 1, afLow, 60, afLowest60) Then GoTo ProcExit
		If Not oIndicators.indWildersVolatility(0, nEndRec + 1, afHigh, afLow, afClose, 14, afWVTY14) Then GoTo ProcExit
		If Not oIndicators.indSimpleMovAvg(0, nEndRec + 1, afVolume, 60, afSMA60Volume) Then GoTo ProcExit

		' afSMA60H_L holds each bar's high minus low; its 60-bar average becomes afHigh60SMA.
		For nBar = 0 To nEndRec
			afSMA60H_L(nBar) = afHigh(nBar) - afLow(nBar)
		Next nBar

		' Starting at 15 makes afWVTY14(nBar - 1) begin at bar 14; bars 0 to 14 stay 0 from the
		' ReDim. A 1 marks a cross-bar range more than 7 times the prior bar's volatility.
		For nBar = 15 To nEndRec
			afSSC41(nBar) = IIf(((System.Math.Max(afHigh(nBar) - afLow(nBar - 1), afHigh(nBar - 1) - afLow(nBar))) > 7 * afWVTY14(nBar - 1)), 1, 0)
		Next nBar

		'Call CalculateHighestHigh() indicator
		If Not oIndicators.indHighestHigh(0, nEndRec + 1, afSSC41, 180, afVT180) Then GoTo ProcExit

		If Not oIndicators.indSimpleMovAvg(0, nEndRec + 1, afSMA60H_L, 60, afHigh60SMA) Then GoTo ProcExit

		'Create signals
		For nBar = nWarmup To nEndRec

			' Only the first bar of a new calendar month re-evaluates the filters. On other bars
			' bLongEntrySignal keeps its last value, so a month that opens true posts a Buy on
			' each of its bars until the next month change.
			If dtDate(nBar).Month <> dtDate(nBar - 1).Month Then

				' If any listed average is zero the block is skipped, and the previous entry value
				' stays in force for the month.
				If afHigh60SMA(nBar) <> 0 AndAlso afHigh60SMA(nBar - 60) <> 0 AndAlso afHigh60SMA(nBar - 120) <> 0 AndAlso afHigh60SMA(nBar - 240) <> 0 AndAlso afHigh60SMA(nBar - 360) <> 0 Then

					'MultiMarket Filter
					bTrendFilter = (((afHighest60(nBar) - afLowest60(nBar)) / afHigh60SMA(nBar)) > 7 And _
									((afHighest60(nBar - 60) - afLowest60(nBar - 60)) / afHigh60SMA(nBar - 60)) > 7 And _
									((afHighest60(nBar - 120) - afLowest60(nBar - 120)) / afHigh60SMA(nBar - 120)) > 7)

					' The trend test must pass at offsets 0, 60, 120, 180, 240 and 360. Highest
					' 110, lowest 90 and average range 2.5 give 20 / 2.5 = 8 > 7, which passes.
					bTrendFilter = bTrendFilter And (((afHighest60(nBar - 240) - afLowest60(nBar - 240)) / afHigh60SMA(nBar - 240)) > 7)

					bTrendFilter = bTrendFilter And (((afHighest60(nBar - 180) - afLowest60(nBar - 180)) / afHigh60SMA(nBar - 180)) > 7 And _
									((afHighest60(nBar - 360) - afLowest60(nBar - 360)) / afHigh60SMA(nBar - 360)) > 7)

					'Range Filter
					bVolatilityFilter = (afVT180(nBar) = 0)
					' The line above passes only when afVT180 is 0, meaning afSSC41 flagged no bar
					' in the 180-bar highest-high window. This line only requires a close above 5.
					bVT180Filter = (afClose(nBar) > 5)
					bVolFilter = (afSMA60Volume(nBar) > 100000)

					'Final buy entry condition
					bLongEntrySignal = (bTrendFilter And bVolatilityFilter And bVT180Filter And bVolFilter)

				End If
			End If

			'Add system signal
			If bLongEntrySignal Then
				' Bars before nStartRec + nWarmup are still evaluated, so the value carried from a
				' month start is ready when posting begins; only the posting waits.
				If nBar >= nStartRec + nWarmup AndAlso nBar <= nEndRec Then
					oSignals.AddSignal(enuSignals.enuSignalsLong, nBar)
				End If
			End If
		Next nBar

ProcExit:
		Exit Sub

		Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sSex)
			LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSex, False)

		End Try
	End Sub

End Class
