' Runs trading-signal analysis for one symbol across the voting periods in goVote and stores the
' results. RunSignals decides whether a full timeframe test is needed or signals only, resets
' fields and old orders, then calls RunSignalsPC once per analyzed period, and afterwards saves
' the analysis fields and refreshes clients. RunSignalsPC runs goVote.Analyze on a copy of that
' period's data, then runs pattern analysis, fills the period's matPCS slot, calls UpdateFL and
' computes the indicator columns. Indicator columns go through CalculateIndicatorColumn, which
' caches indicator arrays in moIndicatorColObjects in AUTO_MODE. Neural-network passes run in a
' fixed order: collect data, then train, then finalize.
Option Explicit On


Imports ZenveLor.modMain
Imports VTGraphs110.modGraphs
Imports VTIndicators110.modIndicators
Imports QuariVex.modPrilaVikMain
Imports VTPatternEngine110.modMain
Imports VTRTManager110.modRTMain
Imports VelnoMex.modUtilityMain
Imports VTVBA110.modVBA
Imports VTVotingEngine110.modVotingEngineMain
Imports VTWeb110

Imports ZenveLor
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports QuariVex.modPrilaVikLib
Imports VTPatternEngine110
Imports VTPatternEngine110.modPatterns
Imports VelnoMex
Imports VTVotingEngine110
Imports VTWeb110.modWebJSON
Imports VTWeb110.modMySQL

Partial Public Class CAnalyze
	Implements IOTDataNotify, IAnalyze, IDisposable
	''' <summary>
	''' Recomputes setup and dynamic trend columns for every voting period. A change in
	''' goProfile.ChangedData triggers Initialize first and records the new stamp, so
	''' re-initialization happens once per profile change; bForce allows the calculation before data
	''' loading finishes.
	''' </summary>
	Sub RunEasySetupColumns(ByVal bForce As Boolean)
		Const sPROC As String = "RunEasySetupColumns"
		Dim sKey As String = String.Empty
		
		Try
			
			If moData Is Nothing Then Return
			
			' Outside simulation mode, symbols that fail SymbolExistsInFL are skipped entirely.
			If goGlobals.Mode <> enuMode.SIMULATION_MODE AndAlso moSymbol.SymbolExistsInFL(msSymbol, False) = False Then Return
			
			'CLEAR OUT ARRAY IF PROFILE HAS BEEN UPDATED
			If goProfile.ChangedData <> mdUpdatedData Then
				' Initialize runs before the stamp is stored, so the stamp is recorded only once
				' the reset has been done.
				Initialize()
				mdUpdatedData = goProfile.ChangedData
			End If
			
			
			' Non-short-circuit And evaluates every flag; the method returns only when loading is
			' unfinished, the profile is neither EOD nor test, and the caller did not force the
			' run.
			If Not moData.DataLoadDone And Not goProfile.IsEODProfile And Not goProfile.IsTestProfile And Not bForce Then Return
			
			goProcess.ProcessMajor = TL("%1: Calculating Easy setup columns...", msSymbol)
			For nPeriod As Integer = 0 To goVote.NumPeriods - 1
				Call CalculateSetupAndDynamicTrendColumns(moData, goVote.Period(nPeriod).Periodicity, goVote.Period(nPeriod).Compression, True)
			Next nPeriod
			goProcess.ProcessMajor = TL("Done")
			
		Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sKey)
			' Only exceptions accepted by FilterNativeException are caught here, with the native
			' details it writes into sKey appended to the log; others propagate to the caller.
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sKey, False)
		End Try
		
	End Sub
	''' <summary>
	''' Fills tSettings by reference in order: profile settings for the minimum
	''' periodicity/compression trade period, then the enabled strategies, then the run date from
	''' OT_Now and the last-optimized date from mdUpdatedBackTest.
	''' </summary>
	Sub GetAnalyzeSettings(ByRef tSettings As TypeAnalyzeSettings)
		Const sPROC As String = "GetAnalyzeSettings"
		Dim sKey As String = String.Empty
		
		Try
			
			'Get Profile Specs
			goProfile.GetAnalyzeSettings(moData.TP(mnMinPeriodicity, mnMinCompression), mnMinPeriodicity, mnMinCompression, tSettings)
			
			GetSymbolEnabledStrategies(tSettings)
			
			tSettings.dBTRunDate = goGlobals.OT_Now()
			tSettings.dLastOptimized = mdUpdatedBackTest
			
		Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sKey)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sKey, False)
		End Try
	End Sub
	''' <summary>
	''' nTrainingPass travels in tSettings.nPass; bRunSignals comes from NeedToRunSignals, and
	''' bAnalyzeTimeframe is true when forced or when NeedToTest is set.
	''' </summary>
	Private Sub RunSignals(ByVal bForceOptimize As Boolean, ByVal nTrainingPass As enuNeuralNetworkPass, ByVal bCalcGroupStats As Boolean)
		
		Const sPROC As String = "RunSignals"
		
		Dim bAnalyzeTimeframe As Boolean
		Dim bUpdatingFL As Boolean
		Dim bRunSignals As Boolean
		
		Dim tSettings As TypeAnalyzeSettings
		Dim nPeriod As Integer
		Dim oPeriod As CPeriod
		
		'nTrainingStatus = 0 then this is regular analysis, Pass 1 then Second pass 2.
		GetAnalyzeSettings(tSettings)
		tSettings.nPass = nTrainingPass
		
		bRunSignals = NeedToRunSignals
		
		bAnalyzeTimeframe = bForceOptimize Or NeedToTest
		
		' With "DontTestOpenPositions" on and no forced optimize, a symbol with open positions and
		' a stored BTEnd date skips the full test: bOptimizeAsNeeded is set, bAnalyzeTimeframe is
		' cleared and signals still run.
		If Not bForceOptimize AndAlso goProfileIni.LoadData("Time Periods", "DontTestOpenPositions", False) Then
			
			Dim lPositions As Long = moSymbol.GetLong("Pos")
			
			' The Long is used as a condition, so any nonzero position count, negative included,
			' counts as open.
			If lPositions Then
				tSettings.dSymBTEndDate = moSymbol.GetDate("BTEnd", True)
				
				' BTEnd dates before this threshold count as not set, and the normal test decision
				' stands.
				If tSettings.dSymBTEndDate >= #1/2/1970# Then
					tSettings.bOptimizeAsNeeded = True
					bAnalyzeTimeframe = False
					bRunSignals = True
				End If
			End If
			
		End If
		
		' A full test first clears the analysis fields (and the DSS fields when ProcessDSS is on);
		' in test profile mode the bars are reduced beforehand.
		If bAnalyzeTimeframe Then
			If goProfile.ProfileMode = enuProfileMode.enuTest Then
				moData.ReduceBars(False, True)
			End If
			
			ResetFields(False)
			
			If goProfile.ProcessDSS = True Then
				ResetFields(True)
			End If
		End If
		
		If bRunSignals Or bAnalyzeTimeframe Then
			
			'******************************************************************************************
			'this is needed with the demo version of TradeStation Activex where the user can change
			'symbols in the radar screen. In this case we run the signals on the current shown symbol.
			'******************************************************************************************
			moSymbol.Initialize(msSymbol, msCountry, msExchange, mnSymbolType, "CAnalyze.RunSignals")
			
			' Existing orders for this symbol are deleted before re-analysis, so the orders
			' produced by this run replace them.
			goVote.DeleteSymbolOrders(goProfile.Name, msSymbol, msCountry, mnSymbolType, True, False)
			
			'NEURAL NETWORK TRAINING, PASS 1. If bOptimize is true, previous pass (2). If it is false, this is regular analysis already completed.
			If tSettings.nPass = enuNeuralNetworkPass.enuCollectData Then
				
				' The collect-data pass makes one goVote.Analyze call with no data and periodicity
				' -100 before the loop, then switches to enuTrain so the periods train and the
				' finalize call after the loop runs.
				goVote.Analyze(Nothing, -100, 1, 0, 0, False, tSettings, moSymbol, Nothing, Nothing, Nothing)
				tSettings.nPass = enuNeuralNetworkPass.enuTrain
				
			End If
			
			For nPeriod = 0 To goVote.NumPeriods - 1
				
				oPeriod = goVote.Period(nPeriod)
				
				If oPeriod.Analyze Then
				
					If goGlobals.Mode = enuMode.LAB_MODE Then
						' In lab mode, periods finer than the main one are skipped, e.g. the same
						' periodicity with a lower compression. Continue For also skips the setup
						' columns for that period.
						If (oPeriod.Periodicity < goGlobals.MainPeriodicity) OrElse _
							(oPeriod.Periodicity = goGlobals.MainPeriodicity AndAlso _
								oPeriod.Compression < goGlobals.MainCompression) Then Continue For
					End If
					
					If tSettings.bOptimizeAsNeeded Then
						' When optimizing as needed, BTStart is re-read for each period before it
						' is analyzed.
						tSettings.dSymBTStartDate = moSymbol.GetDate("BTStart", False)
					End If
					RunSignalsPC(oPeriod, tSettings, bAnalyzeTimeframe, bForceOptimize, bCalcGroupStats)
					' Accumulates across periods: one period that was tested or optimized is
					' enough to save fields after the loop. RunSignalsPC resets
					' tSettings.bOptimized per period.
					bUpdatingFL = bUpdatingFL Or bAnalyzeTimeframe Or tSettings.bOptimized
					
					If goGlobals.ChartSpeed = enuChartSpeed.enuAnalyzeEntireChart OrElse goProfile.ProcessDSS = True Then
						SaveVoteLine(oPeriod.Periodicity, oPeriod.Compression)
					End If
				
				End If
				
				' Setup columns are computed for each period that reaches this point, including
				' periods whose Analyze flag is off.
				If goGlobals.SetupColumnPresent Then Call CalculateSetupAndDynamicTrendColumns(moData, oPeriod.Periodicity, oPeriod.Compression, True)
				
			Next nPeriod
			
			' Analysis fields are saved once, after all periods, using the last period's
			' tSettings.
			If bUpdatingFL Then SaveAnalysisFields(tSettings)
			
			'NEURAL NETWORK TRAINING, PASS 2. If bOptimize is true, previous pass (1). If it is false, this is regular analysis already completed.
			If tSettings.nPass = enuNeuralNetworkPass.enuTrain Then
				' Reached only when the pass is enuTrain, i.e. it started as enuTrain or as
				' enuCollectData; this finalize call completes the sequence.
				tSettings.nPass = enuNeuralNetworkPass.enuCollectDataFinalize
				goVote.Analyze(Nothing, -100, 1, 0, 0, False, tSettings, moSymbol, Nothing, Nothing, Nothing)
			End If
			
		End If
		
		' moData is checked again because the notifications below dereference it.
		If moData Is Nothing Then Return
		
		' Clients and the focus-list row are refreshed even when no signals ran.
		NotifyClients()
		
		goOTProcessCallback.frmFocusListDataChanged()
		goOTProcessCallback.frmFocusListRefreshRow(moData.Symbol, moData.Country, moData.Exchange, moData.SymbolType)
		
		goProcess.ProcessMajor = ""
		
	End Sub
	''' <summary>
	''' Analyzes one period. Work is done on the object returned by oDP.Copy, not on oDP itself.
	''' Results go into the matPCS slot returned by PCRecord. goAnalyzeServer.Busy stays true across
	''' the analysis phase.
	''' </summary>
	Private Sub RunSignalsPC(ByVal oPeriod As CPeriod, ByRef tSettings As TypeAnalyzeSettings, ByVal bOptimize As Boolean, ByVal bFullOptimize As Boolean, ByVal bCalcGroupStats As Boolean)
		
		Dim bAnalysisValuesChanged As Boolean
		Dim bUpdatingDB As Boolean
		Dim bDoSignals As Boolean
		Dim nPSType As Integer
		Dim sGroup As String
		Dim dStartTime As Double
		Dim dSectionStart As Double
		Dim dPatternTime As Double
		Dim nForcastType As Short
		Dim oDP1 As COTDPBase
		Dim oDP2 As COTDPBase
		Dim oDPLab As COTDPBase
		Dim oSignals As CVotingSignalsBase
		Dim oTrainedSignals As CVotingSignalsBase
		Dim oPatterns As New CPatternInfo
		Dim oPatternsFinal As New CPatternInfo
		Dim nBarStart As Integer
		Dim nBarFinalPattern As Integer
		Dim nPCS As Integer
		Dim oDP As CDP
		Dim oTP As INSTradePeriodPC
		Dim sStats As String
		Dim ex As Exception
		
		Const sPROC As String = "RunSignalsPC"
		
		Try
			If moData Is Nothing Then Return
			
			oDP = moData.DPObject(oPeriod.Periodicity, oPeriod.Compression)
			If oDP Is Nothing Then Return
			' Periods with no records return before Busy is set.
			If oDP.NumRec = 0 Then Return
			
			'SEARCH FOR AND COPY THE SIGNALS SAVED FROM THE LAST LIVE OPTIMIZATION
			nPCS = PCRecord(oPeriod.Periodicity, oPeriod.Compression, False)
			' A negative slot index means this period has no matPCS entry, so nothing can be
			' stored.
			If nPCS < 0 Then Return
			
			oDP1 = oDP.Copy
			
			If oDP1.OptionData IsNot Nothing Then
				' Option data is sorted against the last bar's close.
				oDP1.OptionData.Sort(oDP1.Close(oDP1.NumRec - 1), Nothing, True)
			End If
			
			dStartTime = Timer
			
			bUpdatingDB = moData.IsGroupSymbol
			
			' Non-short-circuit Or: signals run unless group trading is on, strategies are not run
			' on groups for this kind of symbol, and the symbol is a group symbol.
			bDoSignals = (Not goGlobals.GroupTrader) Or goProfile.RunStrategiesOnGroups(Not (bUpdatingDB)) Or Not (moData.IsGroupSymbol)
			' Group statistics need the caller's request, group-trader mode and a group symbol or
			' group symbol class.
			bCalcGroupStats = bCalcGroupStats And goGlobals.GroupTrader And (bUpdatingDB Or moData.IsGroupSymbolClass)
			
			tSettings.bOptimized = False
			
			If bDoSignals Then
				If tSettings.nPass = enuNeuralNetworkPass.enuAnalyze Then
					goProcess.ProcessMajor = TL("%1: Analyzing %2...", msSymbol, oPeriod.DescriptionTL)
				Else
					goProcess.ProcessMajor = TL("%1: Collecting Samples...", msSymbol)
				End If
			End If
			
			oTP = moData.TP(oPeriod.Periodicity, oPeriod.Compression)
			
			goAnalyzeServer.Busy = True
			bAnalysisValuesChanged = True
			
			nBarStart = 0
			' The final pattern bar is the record count when signals run and 0 otherwise.
			nBarFinalPattern = IIf(bDoSignals, oDP1.NumRec, 0)
			
			tSettings.bFullRun = mbFullRun
			tSettings.bStatsAtLastBar = goGlobals.UseLastBarOfData
			tSettings.dStatsDate = oTP.MakeTradeDate(goGlobals.OT_Now)
			
			dSectionStart = Timer
			
			' bOptimize is the caller's timeframe-test flag; bFullOptimize is its forced-optimize
			' flag.
			tSettings.bForceFullOptimization = bFullOptimize
			'PROCESS SIGNALS NOW
			goVote.Analyze(oDP1, oPeriod.Periodicity, oPeriod.Compression, nBarStart, nBarFinalPattern, bOptimize,
				tSettings, moSymbol, Nothing, oSignals, oTrainedSignals)
			
			'NOTICE THAT POSSIBLE FT DATES ARE COALLESCED INTO DSSBL[DSSB] IN UPDATE FL.
			
			If bCalcGroupStats Then
				RunGroupSignalsPC(oPeriod, oSignals)
			End If
			
			' In real-time profiles or simulation mode, calculations are removed from oDP1 after
			' Analyze.
			If (goProfile.ProfileMode = enuProfileMode.enuRT) OrElse (goGlobals.Mode = enuMode.SIMULATION_MODE) Then
				'THE TEST/CUSTOM CYCLE NEVER COMES TO HERE
				oDP1.RemoveCalculations(False)
			End If
			
			goGlobals.ResetAnalyzeStats(1)
			
			' Totals and run counts feed the average timings reported under DebugStats.
			goGlobals.TotalTimeSignals = goGlobals.TotalTimeSignals + (Timer - dSectionStart)
			goGlobals.NumRunsSignals += 1
			
			goProcess.ProcessMajor = TL("%1: ", msSymbol)
			
			If tSettings.nPass = enuNeuralNetworkPass.enuAnalyze Then
				
				oDP2 = oDP1
				' At lab-mode start, patterns are analyzed from the record after
				' LabModeEndDataDate; final patterns then come from a copy starting after the
				' OT_Now record, taken at its last bar.
				If goGlobals.LabModeBegin Then
					
					nBarStart = oDP1.FindRecordByDate(goGlobals.LabModeEndDataDate)
					
					'TO IMPROVE PERFORMANCE WE ONLY LOAD FROM LABMODEEND DATA DATE (ALREADY COMPLETED) TO LAB MODE END SIM DATE
					oDPLab = oDP2.Copy(nBarStart + 1)
					
					'FOR PERFORMANCE REASONS, WE ADVANCE NOT ALL THE WAY TO THE BEGINNING OF THE 400 RUN. THIS IS POSSIBLE
					'AS THE PATTERN ANALYSIS AND OPTIMIZATION HAVE CACHE/OPTIMIZATIONS THAT ALLOW THIS. TO LINE UP THE TURTLE
					'CHART, WE NEED LESS BARS.
					
					goPatternMgr.AnalyzePatterns(goProfile.Name, oDPLab, goIndiLib, oPatterns)
					
					'GET EXACT SAME AS IF DB UPDATES.
					oDPLab = oDP2.Copy(oDP1.FindRecordByDate(goGlobals.OT_Now) + 1)
					goPatternMgr.GetFinalPatterns(oDPLab, oPatternsFinal, oDPLab.NumRec - 1)
					
				Else
					
					dSectionStart = Timer
					
					' Non-short-circuit And; patterns are skipped in simulation mode.
					If goPatternMgr.PatternsEnabled = True And Not goGlobals.Mode = enuMode.SIMULATION_MODE Then

						goPatternMgr.AnalyzePatterns(goProfile.Name, oDP1, goIndiLib, oPatternsFinal)
						
						goPatternMgr.GetAllPatterns(oDP1, matPCS(nPCS).aoPatternsInfo)
						' The full per-bar pattern array is stored first, then its last element is
						' replaced with the final patterns and the slot is marked valid.
						matPCS(nPCS).aoPatternsInfo(oDP1.NumRec - 1) = oPatternsFinal
						matPCS(nPCS).bPatternsInfoValid = True
						
					End If
					
					dPatternTime = Timer - dSectionStart
					
					goGlobals.TotalTimePatterns = goGlobals.TotalTimePatterns + dPatternTime
					goGlobals.NumRunsPatterns += 1
					
				End If
				
			End If
			
			' Busy is lowered once analysis is done; clearing bAnalysisValuesChanged keeps the
			' Catch block from touching Busy after this point.
			goAnalyzeServer.Busy = False
			bAnalysisValuesChanged = False
			
			If moData Is Nothing Then Return
			
			'SAVE SIGNALS TO BE SAVED AT THE END OF OPTIMIZATION.
			matPCS(nPCS).oSignals = oSignals
			' The slot keeps the signals, the record count as offset, the forward-test dates and
			' the last bar date for later saving.
			matPCS(nPCS).lOffset = oDP1.NumRec
			matPCS(nPCS).dForwardTestStart = tSettings.dFTStartDate
			matPCS(nPCS).dForwardTestEnd = tSettings.dFTEndDate
			matPCS(nPCS).dBarDateAnalysisRun = oDP1.Date(oDP1.NumRec - 1)
			
			' UpdateFL, pattern strength and indicator columns run only in the regular analysis
			' pass; training passes stop after filling the slot.
			If tSettings.nPass = enuNeuralNetworkPass.enuAnalyze Then

				If goGlobals.LabModeBegin Then
					
					' Lab mode passes oPatterns from the lab copy. Floating backtests anchor
					' pattern updates at BTEndDate, otherwise at LabModeStartDate.
					UpdateFL(oSignals, oPeriod, oDP1, oTP, tSettings, oPatterns, matPCS(nPCS).stats, matPCS(nPCS).colStats, bCalcGroupStats, False, 0)
					If goPatternMgr.PatternsEnabled Then
						If tSettings.bFloatingBacktest Then
							UpdatePSLab(oDP1, tSettings.dBTEndDate, oTP, goProfile.ProcessDSS)
							Call UpdatePatternsInfoInLabMode(oDP1, oTP, tSettings.dBTEndDate)
						Else
							UpdatePSLab(oDP1, goGlobals.LabModeStartDate, oTP, goProfile.ProcessDSS)
							Call UpdatePatternsInfoInLabMode(oDP1, oTP, goGlobals.LabModeStartDate)
						End If
					End If
					
				Else
					
					dSectionStart = Timer
					' Normal mode passes oPatternsFinal to UpdateFL.
					UpdateFL(oSignals, oPeriod, oDP1, oTP, tSettings, oPatternsFinal, matPCS(nPCS).stats, matPCS(nPCS).colStats, bCalcGroupStats, False, 0)
					
					dPatternTime = Timer - dSectionStart
					goGlobals.TotalTimeUpdateFL = goGlobals.TotalTimeUpdateFL + dPatternTime
					goGlobals.NumUpdatesFL += 1
					
					'PATTERN STRENGTH
					dSectionStart = Timer
					If goPatternMgr.PatternsEnabled = True And Not goGlobals.Mode = enuMode.SIMULATION_MODE Then
						' The stored pattern info is replaced only when UpdatePatternStrengh
						' reports True.
						If UpdatePatternStrengh(oDP1, oPatternsFinal, matPCS(nPCS).oPatternInfo) Then
							matPCS(nPCS).oPatternInfo = oPatternsFinal
						End If
					End If
					
					dPatternTime = Timer - dSectionStart
					goGlobals.TotalTimeUpdatePS = goGlobals.TotalTimeUpdatePS + dPatternTime
					goGlobals.NumUpdatesPS += 1
					
				End If
				
				CalculateIndicatorColumns(oDP1, oPeriod, oTP, tSettings)
				
				' For options under an invalid profile type at the profile's minimum period,
				' margin is calculated at the last bar if not yet valid. It is then sent with the
				' symbol and last close through gfrmThreadSynch.Invoke.
				If (goProfile.ProfileType = enuProfileType.enuInvalid) And _
					(mnSymbolType = enuSymbolType.enuSymbolTypeOption) And _
					oPeriod.Periodicity = goProfile.MinPeriodicity And _
					oPeriod.Compression = goProfile.MinCompression Then
					'we need to calculate margin here so we can show margin on
					'screen for all options.
					If oDP1.ProfitData.IsMarginValid = False Then
						Call oDP1.ProfitData.Calculate(oDP1.NumRec - 1, oDP1.Close(oDP1.NumRec - 1), oDP1.NumRec - 1, oDP1.Close(oDP1.NumRec - 1))
					End If
					gfrmThreadSynch.Invoke(moSetDBFieldsDelegate, oDP1.Symbol, oDP1.ProfitData.Margin, oDP1.Close(oDP1.NumRec - 1))
				End If
				
				goProcess.ProcessMajor = TL("Done")
				
			End If
			
			'This should be used only temporarily to measure run times
			If goGlobals.DebugStats Then
				
				If goGlobals.NumRunsSignals > 0 Then
					' Averages are in milliseconds: total seconds × 1000 / runs, e.g. 2.5 s over
					' 10 runs gives "S=250.0,".
					sStats = sStats & "S=" & Format(goGlobals.TotalTimeSignals * 1000 / goGlobals.NumRunsSignals, "0.0") & ","
				End If
				If goGlobals.NumRunsPatterns > 0 Then
					sStats = sStats & "P=" & Format(goGlobals.TotalTimePatterns * 1000 / goGlobals.NumRunsPatterns, "0.0") & ","
				End If
				If goGlobals.NumUpdatesFL > 0 Then
					sStats = sStats & "FL=" & Format(goGlobals.TotalTimeUpdateFL * 1000 / goGlobals.NumUpdatesFL, "0.0") & ","
				End If
				If goGlobals.NumUpdatesFL > 0 Then
					sStats = sStats & "PS=" & Format(goGlobals.TotalTimeUpdatePS * 1000 / goGlobals.NumUpdatesPS, "0.0") & ","
				End If
				
				' Left drops the trailing comma from the last entry.
				goProcess.DebugStats(Left(sStats, Len(sStats) - 1))
				
			End If
			
			' Lab-mode-begin runs are excluded. The integer average is ms \ runs, e.g. 12.3456 s
			' over 4 runs gives 12346 \ 4 = 3086.
			If Not goGlobals.LabModeBegin Then
				dPatternTime = Timer - dStartTime
				goGlobals.TotalTimeAnalysis = goGlobals.TotalTimeAnalysis + dPatternTime
				goGlobals.NumAnalysis += 1
				
				goProcess.AnalyzeTime(CInt(goGlobals.TotalTimeAnalysis * 1000) \ goGlobals.NumAnalysis)
			End If
			
		Catch ex2 As Exception
			ex = ex2
			If bAnalysisValuesChanged Then goAnalyzeServer.Busy = False
			' The original exception is wrapped as the inner exception of a CException and
			' rethrown.
			Throw New CException(ex.Message, ex)
			
		End Try
		
	End Sub
	''' <summary>
	''' Only the main periodicity/compression calculates a value; the per-strategy and "All
	''' Strategies" writes reuse fValue as it stands. A failed calculation stores NaN.
	''' </summary>
	Private Sub CalculateIndicatorColumns(ByVal oDP As CNSDPBase, ByVal oPeriod As CPeriod, ByVal oTP As INSTradePeriodPC, ByVal tSettings As TypeAnalyzeSettings)
		
		Dim sDBPrefix As String
		Dim i As Integer
		Dim oArray As Array
		Dim nCount As Integer = 0
		Dim sSettings() As String = Nothing
		Dim sColNames() As String = Nothing
		Dim sColNameWithNOPrefix As String 'RADAR COL NAME WITHOUT "NO_" IF PRESENT
		Dim fValue As Single
		Dim j As Integer
		
		' Zero or negative column counts mean no indicator columns are configured.
		nCount = CProfile.GetIndicatorColumnsVT(sSettings, sColNames)
		If nCount <= 0 Then
			Return
		End If
		
		For j = 0 To nCount - 1
			
			If oDP.Periodicity = goGlobals.MainPeriodicity _
					AndAlso oDP.Compression = goGlobals.MainCompression Then
				
				If CalculateIndicatorColumn(oDP, sColNames(j), fValue, sSettings(j), oTP, tSettings) = False Then
					fValue = Single.NaN
				End If
				
				UpdateIndicatorColumns(oDP, "FocusList", sSettings(j), fValue)
			End If
			
			'ALSO UPDATE SETTINGS FOR THE ACTIVE STRATEGY IF EXISTING
			For i = 0 To goVote.NumStrategies - 1
				
				' Prefix format, e.g. strategy "X", periodicity 1, compression 5 gives
				' "FocusList_X_1_5".
				sDBPrefix = "FocusList_" & goVote.Strategy(i) & "_" & CStr(CInt(oDP.Periodicity)) & "_" & CStr(CInt(oDP.Compression))
				
				UpdateIndicatorColumns(oDP, sDBPrefix, sSettings(j), fValue)
			Next i
			
			sDBPrefix = "FocusList_All Strategies_" & CStr(CInt(oDP.Periodicity)) & "_" & CStr(CInt(oDP.Compression))
			UpdateIndicatorColumns(oDP, sDBPrefix, sSettings(j), fValue)
		Next
		
	End Sub
	''' <summary>
	''' Stores the value for the symbol and field through goWorld.SetindIcatorValue.
	''' </summary>
	Private Sub UpdateIndicatorColumns(ByVal oDP As CNSDPBase, ByVal sTable As String, ByVal sField As String, ByVal fValue As Single)
		goWorld.SetindIcatorValue(oDP.Symbol, sField, fValue)
	End Sub
	''' <summary>
	''' Builds the configured indicator, gets its entry-filter arrays and reads one bar. It uses fHi
	''' when bLongOrig is set, else fLo. Returns False for unreadable or disabled settings,
	''' unauthorized libraries, failed data, an out-of-range record, or NaN, infinite or
	''' Single.MinValue results.
	''' </summary>
	Private Function CalculateIndicatorColumn(ByVal oDP As CNSDPBase, ByVal sSettings As String, ByRef fValue As Single, ByVal sColNameWithNOPrefix As String, ByVal oTP As INSTradePeriodPC, ByVal tSettings As TypeAnalyzeSettings) As Boolean
		Dim sSymbolEx As String
		Dim fOpen() As Single
		Dim fLo() As Single
		Dim fLoOrig() As Single
		Dim fHiOrig() As Single
		Dim fHi() As Single
		Dim bLong As Boolean
		Dim bOK As Boolean
		Dim nRecCur As Integer
		Dim lpIndicatorCallback As ZenveLor.CIndicatorBase
		Dim enuLibID As Integer
		Dim nSectionID As Integer
		Dim sIndicatorName As String
		Dim sSettingsIndi As String
		Dim sTargetList As String
		Dim sSettingsDBArg As String
		Dim sSettingsName As String
		Dim aoParamVal() As Single
		Dim aenuParamType() As enuParamType
		Dim anParamsDB() As String
		Dim bFound As Boolean
		Dim bUse As Boolean
		Dim bLongOrig As Boolean
		Dim lpPathArr() As String = Nothing
		
		If Not CProfile.ReadIndicatorColumnSettings(sSettings, bLong, sSettingsIndi, sSettingsDBArg, sSettingsName, nSectionID, lpPathArr, aenuParamType, aoParamVal, anParamsDB, bLongOrig) Then
			Return False
		End If
		If Not bLong Then Return False 'USER HAS COMPLETELY DISABLED THIS SETTING OR PASIVATED
		
		lpIndicatorCallback = CProfile.CreateIndicatorObject(VTVotingEngine110.CVotingEngineLib.CreateIndicatorObject(sSettingsIndi), nSectionID, aenuParamType, aoParamVal, anParamsDB)
		If lpIndicatorCallback Is Nothing Then Return False
		
		'IF THIS STATEMENT IS TRUE THEN THE THIRDPARTY EXTENTION DLL DOES NOT SUPPORT THE INDICATOR
		If lpIndicatorCallback.LibraryID <> 0 AndAlso (goSecurity.AuthorizedSystem(lpIndicatorCallback.LibraryID) = False) Then
			lpIndicatorCallback.Dispose()
			Return False
		End If
		
		sSymbolEx = oDP.Symbol
		lpIndicatorCallback.SetSymbol(sSettingsName, "", "", enuSymbolType.enuSymbolTypeInvalid)
		
		If goGlobals.Mode = enuMode.AUTO_MODE Then
			'FINDING THE INDICATOR IN THE CACHE IS EXPENSIVE. TEST SHOWS CYCLE REDUCTION OF FROM 2.21 TO 0.73 MS
			Dim sKey As String = oDP.Symbol & CInt(oDP.Periodicity).ToString.PadLeft(3, "0"c) & "_" & oDP.Compression.ToString.PadLeft(3, "0"c) & CStr(lpIndicatorCallback.GetHashCode)
			bFound = moIndicatorColObjects.ContainsKey(sKey)
			
			If bFound Then
				fOpen = moIndicatorColObjects(sKey)
				' A cached array is reused only if it covers every current record; a shorter one
				' is recomputed.
				bFound = (fOpen.Length >= oDP.NumRec)
			End If
			
			If Not bFound Then
				lpIndicatorCallback.AdjustDP(oDP)
				bOK = lpIndicatorCallback.GetEntryFilterData(oDP, New VTIndi110.CIndicatorLib, fLo, fHi, bUse)
				If Not bOK Then
					' When GetEntryFilterData fails, zero-filled arrays are used and not cached,
					' so the column reads 0 rather than failing.
					ReDim fLo(oDP.NumRec - 1)
					ReDim fHi(oDP.NumRec - 1)
					fOpen = IIf(bLongOrig, fHi, fLo)
				Else
					'Only use original filter settings to avoid several known issues.
					fOpen = IIf(bLongOrig, fHi, fLo)
					' Any existing entry is removed before adding, because Add would throw on a
					' duplicate key.
					If moIndicatorColObjects.ContainsKey(sKey) Then
						moIndicatorColObjects.Remove(sKey)
					End If
					moIndicatorColObjects.Add(sKey, fOpen)
				End If
			Else
				' AdjustDP is still called when the cached array is reused.
				lpIndicatorCallback.AdjustDP(oDP)
				fOpen = moIndicatorColObjects(sKey)
			End If
		Else
			' Outside AUTO_MODE nothing is cached, and a failed GetEntryFilterData returns False.
			lpIndicatorCallback.AdjustDP(oDP)
			bOK = lpIndicatorCallback.GetEntryFilterData(oDP, New VTIndi110.CIndicatorLib, fLo, fHi, bUse)
			If Not bOK Then
				lpIndicatorCallback.Dispose()
				Return False
			End If
		End If
		
		' The indicator is disposed once its arrays have been obtained.
		lpIndicatorCallback.Dispose()
		
		'Get last Immediate valid date value
		If goGlobals.Mode = enuMode.AUTO_MODE Then
			' AUTO_MODE reads the record at OT_Now and rejects indices outside 0..NumRec-1; other
			' modes read the last record.
			nRecCur = oDP.FindRecordByDate(goGlobals.OT_Now)
			If nRecCur < 0 Or nRecCur >= oDP.NumRec Then
				Return False
			End If
		Else
			nRecCur = oDP.NumRec - 1
		End If
		
		' fOpen is assigned only in AUTO_MODE; other modes fall through to fHi or fLo according to
		' bLongOrig.
		If Not (fOpen) Is Nothing Then
			fValue = fOpen(nRecCur)
		ElseIf bLongOrig Then
			If fHi Is Nothing Then Return False
			fValue = fHi(nRecCur)
		Else
			If fLo Is Nothing Then Return False
			fValue = fLo(nRecCur)
		End If
		
		' Single.MinValue is treated like NaN or infinity, meaning no usable value.
		If Single.IsNaN(fValue) OrElse Single.IsInfinity(fValue) OrElse fValue = Single.MinValue Then Return False
		
		Return True
		
	End Function
End Class
