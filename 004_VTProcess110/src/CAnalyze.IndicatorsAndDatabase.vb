Imports System.Runtime.InteropServices

Imports QuariVex.modPrilaVikMain
Imports ZenveLor
Imports ZenveLor.COTDataNotifyBase
Imports ZenveLor.modMain
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports VTIndicators110
Imports VTIndicators110.modIndicatorsCollection
Imports QuariVex
Imports QuariVex.modNSDPBaseCollection
Imports VTPatternEngine110
Imports VTPatternEngine110.modMain
Imports VTStrategyRunnerAPI110
Imports VelnoMex
Imports VelnoMex.modDBUtils
Imports VelnoMex.modUtilityMain
Imports VelnoMex.CCLError
Imports VTVotingEngine110
Imports VTWeb110

'Analyze a particular symbol.  This class will (maybe) call the Pattern Engine and/or the Strategy Voting Engine on the symbol to
'    generate new analysis results.
Partial Public Class CAnalyze
    Implements IAnalyze
    Implements IDisposable
    Implements IOTDataNotify

    Partial Private Class CSetupData
        Public Sub New(sStrategy As String)
            Strategy = sStrategy
            Data = "(Not Set)"
            Dirty = False
        End Sub
    End Class

    Partial Private Class CDynamicTrendData
        Public Sub New()
            Data = "(Not Set)"
            Dirty = False
        End Sub
    End Class

#Region "Runs Indicators and optionally runs Trading Strategies"
    'This function will take a symbol and ask it if it needs to be analyzed.  If it does, it will call the Pattern
    '    and Strategy analysis functions.  This is the core function of the Analysis Server
    Private Function RunAnalysisAsNeeded(ByVal oVote As CStrategyManager, ByVal oDP As COTDPBase, ByVal nPeriodicity As enuPeriodicity, _
                                         ByVal nCompression As Short, ByVal nBasePeriodicity As enuPeriodicity, ByVal nBaseCompression As Short, _
                                         ByVal bRunStrategies As Boolean, ByVal bRunPatterns As Boolean, _
                                         ByVal tSettings As TypeAnalyzeSettings, ByVal nMinPeriodicity As enuPeriodicity, _
                                         ByVal nMinCompression As Short, ByVal sProfileName As String) As Boolean

        Dim tEnd As Double
        Dim tStart As Double
        Dim tSignals As INSVotingSignals
        Dim tStats() As Short
        Dim tTStats() As Short

        '*** Only analyze if enough data
        Dim tPatternInfo As New CPatternInfo

        With oDP

            ' I use Data Count here because as an analysis thread, the data wont be updating external
            '   to the server, so no external count will change
            If .NumRec > 0 Then

                goGlobals.ResetAnalyzeStats(1)

                tEnd = Timer

                tSettings.dBTRunDate = Now
                tSettings.dLastOptimized = mdUpdatedBackTest


                Dim lCurRec As Integer = .NumRec - 1
                Dim lPC As Integer = PCRecord(nPeriodicity, nCompression)

                ' Analysis runs only when the last bar is newer than the bar last analyzed for
                ' this periodicity and compression, or when a force is pending, so repeated calls
                ' on the same bar do nothing and return False.
                If matPCS(lPC).dBarDateAnalysisRun < .Date(.NumRec - 1) Or matPCS(lPC).bForceAnalyze Then

                    'we add in the notion of lookback into the mix here now.  If normal analysis, lookback will be zero
                    '    If we are doing a backtest, lookback = how many bars ago did we want analysis to start
                    Dim lLookBack As Integer = 0

                    ' Clamping the lookback to the last record index keeps the bar count passed to
                    ' Analyze at 1 or more.
                    If lLookBack > lCurRec Then lLookBack = lCurRec

                    ' The bar date is recorded before the strategies and patterns run, so a later
                    ' step on this bar does not cause the same bar to be analyzed again.
                    matPCS(lPC).dBarDateAnalysisRun = .Date(.NumRec - 1)

                    matPCS(lPC).dLastUpdate = Now
                    matPCS(lPC).lLastRec = lCurRec

                    If goAnalyzeServer.AnalyzeSignals And bRunStrategies Then

                        tStart = Timer
                        If oVote.NumStrategies > 0 Then

                            goProcess.ProcessMajor = TL("%1: Analyzing Strategies...", .Symbol)

                            ' Margin and typical price are written only for forex cash symbols and
                            ' only on the smallest timeframe, so the Commodities row is updated
                            ' once per pass rather than once per timeframe.
                            If mnSymbolType = enuSymbolType.enuSymbolTypeForex And .Periodicity = nMinPeriodicity And .Compression = nMinCompression Then
                                If .ProfitData.IsMarginValid = False Then
                                    .ProfitData.Calculate(.NumRec - 1, .Close(.NumRec - 1), .NumRec - 1, .Close(.NumRec - 1))
                                End If
                                ' Invoke runs the database update on the thread that owns
                                ' gfrmThreadSynch and blocks until it finishes.
                                gfrmThreadSynch.Invoke(moSetDBFieldsDelegate, New Object() {.Symbol, .ProfitData.Margin, .Close(.NumRec - 1)})
                            End If

                            ' The bar count passed is lCurRec - lLookBack + 1. With 500 records
                            ' and a lookback of 0, that is 499 - 0 + 1 = 500 bars.
                            DirectCast(oVote, INSStrategyBlock).Analyze(oDP, nPeriodicity, nCompression, lLookBack, _
                                          lCurRec - lLookBack + 1, False, tSettings, moSymbol, _
                                          tSignals, tStats, tTStats)

                            '************************************************************
                            'Update our orders in the DB with the new results
                            'NOTE:  tSignals contains the details of how each strategy votes
                            If goAnalyzeServer.AnalyzeUpdateOrders Then
                                goProcess.ProcessMajor = TL("%1: Saving Results", .Symbol)
                                UpdateOrders(sProfileName, oVote, tSignals, oDP, nPeriodicity, nCompression, tSettings)
                            End If

                        End If

                        goGlobals.TotalTimeSignals = goGlobals.TotalTimeSignals + (Timer - tStart)
                        goGlobals.NumRunsSignals = goGlobals.NumRunsSignals + 1

                        ' The average is reported in milliseconds. For example, 3.0 seconds over 4
                        ' runs gives 3.0 * 1000 / 4 = 750.
                        goProcess.AnalyzeTime(goGlobals.TotalTimeSignals * 1000 / goGlobals.NumRunsSignals)

                        With matPCS(lPC)

                            ' This is stored even when there are no strategies, in which case
                            ' tSignals was never assigned.
                            .oSignals = tSignals
                        End With

                    End If

                    If goGlobals.SetupColumnPresent Then
                        For n As Integer = 0 To mnPCCount - 1
                            ' Setup and dynamic trend columns are recalculated for every
                            ' periodicity and compression, not only the one just analyzed.
                            Call CalculateSetupAndDynamicTrendColumns(moData, matPCS(n).nPeriodicity, matPCS(n).nCompression, True)
                        Next
                    End If

                    If goAnalyzeServer.AnalyzePatterns And bRunPatterns Then
                        tStart = Timer
                        If goPatternMgr.PatternsEnabled Then

                            goPatternMgr.AnalyzePatterns(sProfileName, oDP, goIndiLib, tPatternInfo)

                            ' GetAllPatterns must run before the latest bar is assigned below, or
                            ' it would overwrite the result that AnalyzePatterns just produced.
                            goPatternMgr.GetAllPatterns(oDP, matPCS(lPC).aoPatternsInfo)

                            'Put the info from the latest bar into the pattern 2.0 pattern values
                            matPCS(lPC).aoPatternsInfo(oDP.NumRec - 1) = tPatternInfo

                            'Update our flag to say we have pattern data...we just calculated it
                            '   this will fake out the chart to remake patterns from the DP
                            matPCS(lPC).bPatternsInfoValid = True

                        End If

                        goGlobals.TotalTimePatterns = goGlobals.TotalTimePatterns + (Timer - tStart)
                        goGlobals.NumRunsPatterns = goGlobals.NumRunsPatterns + 1
                        goProcess.PatternsTime(goGlobals.TotalTimePatterns * 1000 / goGlobals.NumRunsPatterns)

                    End If

                    If tSettings.bFloatingBacktest Then
                        matPCS(lPC).dDateBTEnd = tSettings.dBTEndDate
                        ' With no base periodicity given, the backtest length is counted in
                        ' 1-minute bars.
                        If nBasePeriodicity = enuPeriodicity.enuPeriodInvalid Then
                            nBasePeriodicity = enuPeriodicity.enuPeriodMinutes
                            nBaseCompression = 1
                        End If
                        Dim oTP As INSTradePeriodPC = goTradePeriodMgr.DefaultTP(nBasePeriodicity, nBaseCompression)
                        ' A floating window starts nLenBT base bars before its end date. For
                        ' example, with nLenBT = 1000 on 1-minute bars, the start is 1000 minute
                        ' bars before dBTEndDate.
                        matPCS(lPC).dDataBTStart = oTP.DateBarsAfter(matPCS(lPC).dDateBTEnd, -tSettings.nLenBT)
                    Else
                        ' A fixed window uses the stored start and end dates as they are.
                        matPCS(lPC).dDateBTEnd = tSettings.dBTFixedEndDate
                        matPCS(lPC).dDataBTStart = tSettings.dBTFixedStartDate
                    End If
                    matPCS(lPC).dForwardTestStart = tSettings.dFTStartDate
                    matPCS(lPC).dForwardTestEnd = tSettings.dFTEndDate

                    'Reset the force analyze flag so we do not have to submit to determine it according to the server
                    '       every single time
                    matPCS(lPC).bForceAnalyze = False

                    'Clear out our OTs so that they will be freshly retrieved on the next pass
                    If .OptionData IsNot Nothing Then
                        .OptionData.ClearTempCache(True)
                    End If

                    goProcess.ProcessMajor = ""

                    Return True
                End If
                '*****************************************************
            End If

        End With

    End Function
#End Region

#Region "Database Functions"

    Private Function GetDPRecord(oDP As INSDP, ByVal bUseOffset As Boolean, dOffset As Date) As Integer
        'If we are using lag, go find the need record for this system
        If bUseOffset Then
            If oDP.Period.TimeBased Then
                GetDPRecord = oDP.FindRecordByDate(dOffset)
            Else
                GetDPRecord = oDP.FindRecordByCloseDate(dOffset)
            End If
        Else
            GetDPRecord = oDP.NumRec - 1
        End If
    End Function

    Private Function RecentBar(oDP As COTDPBase) As Boolean
        Dim dToday As Date
        With oDP
            ' An empty data set never counts as recent.
            If .NumRec <= 0 Then Return False

            dToday = .Date(.NumRec - 1)
            Select Case .Periodicity
                Case enuPeriodicity.enuPeriodMinutes
                    ' Minute data is recent within 100 bars of now, while hourly and daily data
                    ' are recent within 5 bars. Any other periodicity always counts as recent.
                    Return dToday > oDP.TradePeriodPC.DateBarsAfter(Now, -100)
                Case enuPeriodicity.enuPeriodHours
                    Return dToday > oDP.TradePeriodPC.DateBarsAfter(Now, -5)
                Case enuPeriodicity.enuPeriodDaily
                    Return dToday > oDP.TradePeriodPC.DateBarsAfter(Now, -5)
                Case Else
                    Return True
            End Select
        End With
    End Function

    Public Sub Revote()
        Dim sNativeInfo As String = String.Empty
        Try
            ' Clearing the analyzed bar date makes the bar-date check in RunAnalysisAsNeeded pass
            ' on the next call, so every periodicity is analyzed again.
            For n As Integer = 0 To mnPCCount - 1
                matPCS(n).dLastUpdate = Nothing
                matPCS(n).dBarDateAnalysisRun = Nothing
                matPCS(n).nLastDPCount = -1
                matPCS(n).lLastRec = 0
            Next
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    '********************************************************************************
    'Updates all the Votes, Probability, Win/Loss, etc. Orders that this signal has generated
    '********************************************************************************
    Private Sub UpdateOrders(ByVal sProfileName As String, ByVal oStrategyMgr As CStrategyManager, ByVal oSignals As INSVotingSignals, ByVal oDP As INSDP, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tSettings As TypeAnalyzeSettings)
        Dim tTStats As TSTATS
        ' Each child signal saves its orders first, and then the combined signal saves its own.
        ' The same tTStats variable is reused for every call.
        For n As Integer = 0 To oSignals.NumChildSignals - 1
            With oSignals.ChildSignals(n)
                .VotedStatistics(nPeriodicity, nCompression, tTStats)
                .SaveOrders(oDP, sProfileName, nPeriodicity, nCompression, tSettings)
            End With
        Next

        With oSignals
            .VotedStatistics(nPeriodicity, nCompression, tTStats)
            .SaveOrders(oDP, sProfileName, nPeriodicity, nCompression, tSettings)

        End With
    End Sub

    Public Sub GetDataObject(ByVal sGroup As String)
        Dim sNativeInfo As String = String.Empty
        Try
            ' The previous data reference is freed before a new one is taken, so references do not
            ' pile up when the group changes.
            If Not moData Is Nothing Then
                goDataServer.FreeReference(moData, Nothing)
            End If
            moData = goDataServer.GetReferenceVT(msSymbol, String.Empty, "", msCountry, msExchange, sGroup, mnSymbolType, False, False, Nothing)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
#End Region

    Private Function ForceAnalysis(ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal dLastAnalyzed As Date) As Boolean
        'Intraday is not reforced by time
        If VelnoMex.CPeriod.IsIntradayPeriodicity(nPeriodicity) Then
            Return False
        End If

        If goAnalyzeServer.ForceAnalyzeDaily Then
            ' DateDiff with "n" counts minutes. With an interval of 60, a symbol last analyzed 61
            ' minutes ago is forced.
            Return DateDiff("n", dLastAnalyzed, Now) > goAnalyzeServer.AnalyzeDailyInterval
        End If

        Return False
    End Function

    Private Sub SetDatabaseFields(ByVal sForexBase As String, ByVal dMargin As Double, ByVal dTypicalPrice As Double)

        ' NumericToUS writes the numbers with a period as the decimal point whatever the machine
        ' locale, and the symbol text goes through SQLFixup before being placed in the quoted
        ' literal.
        Dim sSQL As String = String.Format("UPDATE [Commodities] SET [Margin]={0}, [Typical]={1} " & _
                        "WHERE [Commodity]='{2}'", VelnoMex.modDBUtils.NumericToUS(dMargin), VelnoMex.modDBUtils.NumericToUS(dTypicalPrice), _
                        VelnoMex.modDBUtils.SQLFixup(sForexBase))
        VelnoMex.modUtilityMain.goGlobals.gdbSymbols.Execute(sSQL)

    End Sub

End Class
