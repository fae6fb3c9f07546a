' Runs each selected strategy of the manager over one data series, then merges their voting
' signals into a single combined signal set. The main Analyze overload picks strategies by the
' analyzed-strategies setting and by timeframe, runs each one, and wraps each result in its own
' CVotingSignals with statistics. It then hands the run list to VoteStrategiesClassic. That
' function runs the ranking and vote blocks on the combined signals, walks the voted sources in
' record order, and asks ApplyStrategyStops for one order per source, keeping an order only if it
' passes the priority and date checks against the last accepted order. Neural-network
' data-collection and training passes run the strategies but skip statistics and voting, and the
' SF parameter methods move the parameter list into and out of a CSFData object.
Option Strict Off
Option Explicit On

Imports System.Threading
Imports ZenveLor
Imports VelnoMex
Imports QuareRo
Imports VTReportingEngine110

''' -----------------------------------------------------------------------------
''' <summary>
''' This class is intended to manage the complex strategy class with voting.
''' The voting class can then be put into a general voting class.
''' </summary>
''' -----------------------------------------------------------------------------
Partial Public Class CStrategyManager
    Inherits CStrategyBlockBase

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Analyze a strategy block and update the analysis settings.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase, ByRef anScoreLong() As Short, ByRef anScoreShort() As Short)
        ' The exception filter fills this with native crash details and decides whether the
        ' exception is caught and logged here.
        Dim sCrashReport As String = String.Empty

        Try
            ' Delegates to the interface overload below, passing Nothing for its DSS signals
            ' argument.
            Analyze(oDP, nPeriodicity, nCompression, lStartRec, lNumRec, bOptimize, tSettings, oSymbol, oResult, oSignals, Nothing)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCrashReport)
            ' Errors are logged and not rethrown, so the caller gets a normal return with
            ' tSettings and oSignals possibly only partly updated.
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCrashReport, False)
        End Try
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Analyze a strategy block and update the analysis settings.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overloads Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase, ByRef oSignalsDSS As CVotingSignalsBase) Implements IStrategyManager.Analyze
        Dim sCrashReport As String = String.Empty

        ' The strategies write their scores into these arrays ByRef, and the same arrays are
        ' reused for every strategy.
        Dim anLongScore() As Short, anShortScore() As Short
        ' Both run lists are sized for every strategy, but only the first lNumRun entries get
        ' filled.
        Dim asStrategyRunList() As TypeStrategyRun
        Dim asStrategyRunUnlimitedList() As TypeStrategyRun
        Dim bBoostPriority As Boolean
        Dim bIsActive As Boolean
        Dim bOptimized As Boolean
        Dim bUnlimited As Boolean
        Dim lAnalyzedStrategyIndex As Integer
        Dim lBeginTestIndex As Integer
        Dim lDSSStartRec As Integer
        Dim lDSSEndRec As Integer
        Dim StartAtPriority As ProcessPriorityClass
        Dim lStatsEndRec As Integer
        Dim lNumRun As Integer
        Dim lStart As Integer
        Dim lNum As Integer
        Dim oCurrentSignals As CVotingSignalsBase
        Dim tSettingsEntry As TypeAnalyzeSettings
        Dim oPeriod As CPeriod
        Dim nMaxThreadPriority As ThreadPriority

        Try
            ' Used to test whether each strategy is enabled for the requested periodicity and
            ' compression.
            oPeriod = New CPeriod(nPeriodicity, nCompression)

            Try
                '   '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                '   Set the priority of the main thread temporarily.
                '   '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                bBoostPriority = mbBoostPriority
                ' Saves the process priority class and the thread priority, so the Finally block
                ' can restore them even when the code exits early; the thread itself runs at
                ' Normal during the analysis.
                If bBoostPriority Then
                    StartAtPriority = Process.GetCurrentProcess.PriorityClass
                    nMaxThreadPriority = Thread.CurrentThread.Priority

                    Thread.CurrentThread.Priority = ThreadPriority.Normal
                End If

                ' Unlimited passes (neural-network data collection and training) ignore each
                ' strategy's timeframe, and they skip the interval, statistics and voting steps.
                bUnlimited = tSettings.nPass = enuNeuralNetworkPass.enuCollectDataInitialize Or _
                                tSettings.nPass = enuNeuralNetworkPass.enuCollectData Or _
                                tSettings.nPass = enuNeuralNetworkPass.enuCollectDataFinalize Or _
                                tSettings.nPass = enuNeuralNetworkPass.enuTrain

                ' With an empty strategy collection the upper bound is -1, which gives empty
                ' arrays, so lNumRun stays 0.
                ReDim asStrategyRunList(mcolStrategies.Count - 1)
                ReDim asStrategyRunUnlimitedList(mcolStrategies.Count - 1)

                For lAnalyzedStrategyIndex = 0 To mcolStrategies.Count - 1

                    Dim oStrategy As CStrategyMain

                    oStrategy = mcolStrategies.GetByIndex(lAnalyzedStrategyIndex)

                    ' enuNone selects nothing and enuAll selects everything; enuSpecified selects
                    ' a strategy only if its UniqueID appears in asStrategies.
                    Select Case tSettings.nAnalyzedStrategies

                        Case enuAnalyzedStrategies.enuNone
                            bIsActive = False

                        Case enuAnalyzedStrategies.enuAll
                            bIsActive = True

                        Case enuAnalyzedStrategies.enuSpecified
                            bIsActive = False

                            For lBeginTestIndex = 0 To tSettings.asStrategies.Length - 1
                                ' The comparison is case-insensitive, so an entry "Trend1" matches
                                ' a strategy whose UniqueID is "TREND1".
                                If StrComp(tSettings.asStrategies(lBeginTestIndex), oStrategy.UniqueID, CompareMethod.Text) = 0 Then
                                    bIsActive = True
                                    Exit For

                                End If
                            Next lBeginTestIndex

                    End Select

                    If bIsActive Then

                        ' A selected strategy runs if its timeframe matches, if it accepts all
                        ' timeframes, or if this is an unlimited pass.
                        If oStrategy.TimeframeEnabled(oPeriod.Periodicity, oPeriod.Compression) Or oStrategy.AllTimeframes Or bUnlimited Then
                            ' Both lists hold the same strategy at the same compacted index, so
                            ' entries 0 to lNumRun-1 are exactly the strategies that will run.
                            asStrategyRunList(lNumRun).moStrategy = oStrategy
                            asStrategyRunUnlimitedList(lNumRun).moStrategy = oStrategy
                            lNumRun += 1
                        End If

                    End If

                Next lAnalyzedStrategyIndex

                If Not bUnlimited Then

                    ' Returns the DSS record range and the forward-test start and count; all later
                    ' statistics calls reuse these four values.
                    Call CStrategyBlockUtils.GetOptimizationIntervals(oDP, tSettings, lDSSStartRec, lDSSEndRec, lStart, lNum)

                    ' Both ends of the forward-test window must lie in 0..NumRec-1. For example,
                    ' lStart=90, lNum=20 and NumRec=100 give an end of 109, so both dates fall
                    ' back to 1/1/1900.
                    If lStart >= 0 And lStart < oDP.NumRec And lStart + lNum - 1 >= 0 And lStart + lNum - 1 < oDP.NumRec Then
                        tSettings.dFTStartDate = oDP.Date(lStart)
                        tSettings.dFTEndDate = oDP.Date(lStart + lNum - 1)
                    Else
                        tSettings.dFTStartDate = #1/1/1900#
                        tSettings.dFTEndDate = #1/1/1900#
                    End If

                    ' Statistics end either at the last bar or at the record that FindRecordByDate
                    ' returns for dStatsDate.
                    If tSettings.bStatsAtLastBar Then
                        lStatsEndRec = oDP.NumRec - 1
                    Else
                        lStatsEndRec = oDP.FindRecordByDate(tSettings.dStatsDate)
                    End If

                End If

                ' Snapshot of the incoming settings, restored before each strategy so one
                ' strategy's ByRef changes do not carry into the next.
                tSettingsEntry = tSettings

                For lAnalyzedStrategyIndex = 0 To lNumRun - 1

                    ' Lets the process handle pending events between strategy runs.
                    Call goProcess.DoEvents(False)

                    tSettings = tSettingsEntry

                    oCurrentSignals = Nothing

                    ' Existing per-strategy signals are reused only in an RT profile with both
                    ' dynamic and floating backtests on, and only for a strategy with a non-empty
                    ' UniqueID. They are looked up by that ID, and the first child is used when
                    ' one exists.
                    If Not (oSignals Is Nothing) AndAlso goWorld.IsRTProfile AndAlso _
                        tSettings.bDynamicBacktest AndAlso tSettings.bFloatingBacktest AndAlso asStrategyRunList(lAnalyzedStrategyIndex).moStrategy.UniqueID <> "" Then

                        oCurrentSignals = oSignals.GetSignals(asStrategyRunList(lAnalyzedStrategyIndex).moStrategy.UniqueID)

                        If Not oCurrentSignals Is Nothing Then
                            If oCurrentSignals.NumChildSignals > 0 Then
                                oCurrentSignals = oCurrentSignals.ChildSignals(0)
                            End If
                        End If

                    End If

                    ' oCurrentSignals is passed ByRef, so the strategy can fill or replace it; the
                    ' code below reads the strategy's signals from it.
                    asStrategyRunList(lAnalyzedStrategyIndex).moStrategy.Analyze(oDP, nPeriodicity, nCompression, lStartRec, lNumRec, bOptimize, tSettings, oSymbol, oResult, oCurrentSignals, anLongScore, anShortScore)

                    If Not bUnlimited Then

                        ' Builds a wrapper named after the strategy's UniqueID, with the same
                        ' vote, track and filter flags and one child slot.
                        asStrategyRunList(lAnalyzedStrategyIndex).moSignals = New CVotingSignals(asStrategyRunList(lAnalyzedStrategyIndex).moStrategy.UniqueID, oCurrentSignals.HasVote, oCurrentSignals.HasTracks, oCurrentSignals.HasFilters, 1)

                        ' The per-strategy statistics use the same stats end, DSS range and
                        ' forward-test window that the combined set uses later.
                        oCurrentSignals.CalcVotedStatistics(oDP, CType(oDP, COTDPBase).TradePeriodPC.NumBarsPerYear, oSymbol, oDP.ProfitData, nPeriodicity, nCompression, lStatsEndRec, lDSSStartRec, lDSSEndRec, lStart, lNum, False, tSettings)
                        ' After the copy, child slot 0 of the wrapper holds the strategy's own
                        ' signal object; the wrapper is what VoteStrategiesClassic reads.
                        oCurrentSignals.CopyTo(asStrategyRunList(lAnalyzedStrategyIndex).moSignals, True, True, True)
                        asStrategyRunList(lAnalyzedStrategyIndex).moSignals.ChildSignals(0) = oCurrentSignals

                        oCurrentSignals = Nothing

                        ' Accumulated as an OR across strategies because tSettings is reset each
                        ' iteration; it is written back at the end of voting.
                        bOptimized = (bOptimized Or tSettings.bOptimized)

                    End If

                Next lAnalyzedStrategyIndex

                ' In unlimited passes moSignals is never assigned, so this loop returns as soon as
                ' any strategy has run. Exit Sub still runs the Finally block that restores
                ' priority.
                For lAnalyzedStrategyIndex = 0 To lNumRun - 1

                    If asStrategyRunList(lAnalyzedStrategyIndex).moSignals Is Nothing Then
                        Exit Sub
                    End If

                Next lAnalyzedStrategyIndex

                If Not bUnlimited Then

                    ' The combined signals get one child slot per run strategy and copy the
                    ' series' symbol, country, exchange and type.
                    oSignals = New CVotingSignals("", True, False, False, lNumRun)

                    With oSignals
                        .SetSymbol(oDP.Symbol)
                        .SetCountry(oDP.Country)
                        .SetExchange(oDP.Exchange)
                        .SetSymbolType(oDP.SymbolType)

                    End With

                    ' Starts with an empty vote line sized to the series; VoteStrategiesClassic
                    ' replaces it when voting succeeds.
                    oSignals.SetVoteLine(nPeriodicity, nCompression, oDP.NumRec, 0, Nothing, Nothing, Nothing, Nothing)

                    ' With no strategies to vote, statistics are computed on the empty vote line
                    ' and the method returns.
                    If lNumRun = 0 Then
                        oSignals.CalcVotedStatistics(oDP, CType(oDP, COTDPBase).TradePeriodPC.NumBarsPerYear, oSymbol, oDP.ProfitData, nPeriodicity, nCompression, lStatsEndRec, lDSSStartRec, lDSSEndRec, lStart, lNum, True, tSettings)

                        Exit Sub
                    End If

                    ' The Boolean result is not checked; when voting returns False, the empty vote
                    ' line set above stays and still gets statistics.
                    Call VoteStrategiesClassic(asStrategyRunList, lNumRun, oDP, nPeriodicity, nCompression, lStartRec, lNumRec, bOptimize, tSettings, oSymbol, oResult, oSignals)

                    oSignals.CalcVotedStatistics(oDP, CType(oDP, COTDPBase).TradePeriodPC.NumBarsPerYear, oSymbol, oDP.ProfitData, nPeriodicity, nCompression, lStatsEndRec, lDSSStartRec, lDSSEndRec, lStart, lNum, True, tSettings)

                    ' Reports whether any strategy optimized, since each strategy's own flag was
                    ' lost when tSettings was restored.
                    tSettings.bOptimized = bOptimized

                End If

            Finally
                '   '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                '   Reset priority to original value.
                '   '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                If bBoostPriority Then
                    ' Runs on every exit path, including the early Exit Sub returns.
                    Process.GetCurrentProcess.PriorityClass = StartAtPriority
                    Thread.CurrentThread.Priority = nMaxThreadPriority
                End If
            End Try
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCrashReport)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCrashReport, False)
        End Try
    End Sub

    ''' <summary>
    ''' This function will form the path to a strategy relative to its
    ''' containing application.
    ''' </summary>
    ''' <param name="sStrategyName">The strategy name.</param>
    Private Function FormPath(ByVal sStrategyName As String) As String
        ' For example, "Trend" becomes UserAppPath & "\Strategies\Trend.ots"; the name is not
        ' checked or escaped.
        Return modAppUtils.UserAppPath & "\Strategies\" & sStrategyName & ".ots"

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Return the strategy and its corresponding parameter list.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Function GetSFParameterList() As CSFData
        Dim sCrashReport As String = String.Empty

        Try
            Dim colParameters As New SortedList
            Dim oSFData As New CSFData

            ' GetParameterList fills the sorted list, which is then stored in the CSFData object.
            GetParameterList(colParameters)

            oSFData.SetParameterData(colParameters)

            ' If an exception is caught and logged, the function returns Nothing.
            GetSFParameterList = oSFData

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCrashReport)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCrashReport, False)
        End Try
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Set the strategy and its corresponding parameter list.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Sub SetSFParameters(ByVal oSFParameters As CSFData)
        Dim sCrashReport As String = String.Empty

        Try
            Dim colParameters As SortedList

            ' Reads the sorted list back out of the CSFData object and applies it through
            ' SetParameters.
            colParameters = oSFParameters.GetParameterData

            SetParameters(colParameters)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCrashReport)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCrashReport, False)
        End Try
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Vote signals based on the list of strategies analyzed.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Function VoteStrategiesClassic(ByVal aoStrategyRun() As TypeStrategyRun, _
                                           ByVal nNumRun As Integer, _
                                           ByVal oDP As CNSDPBase, _
                                           ByVal nPeriodicity As enuPeriodicity, _
                                           ByVal nCompression As Short, _
                                           ByVal nStartRec As Integer, _
                                           ByVal nNumRec As Integer, _
                                           ByVal bOptimize As Boolean, _
                                           ByRef tSettings As TypeAnalyzeSettings, _
                                           ByVal oSymbol As INSSymbol, _
                                           ByVal oResult As CVotingResultBase, _
                                           ByRef oSignals As CVotingSignalsBase) As Boolean

        ' A one-element scaling array passed to GetDPCalculation when the priority values are
        ' read.
        Dim afPriceScaling() As Single = New Single() {0}
        ' These jagged arrays are indexed by slot, meaning only strategies that have voted
        ' signals, not by run index.
        Dim aalStrategySig()() As Integer
        Dim aanStrategyLongScore()() As Short
        Dim aanStrategyShortScore()() As Short
        Dim aaoStrategyOrders()() As COrderStrategy
        Dim alVote() As Integer
        Dim aoStrategies() As CStrategyMain
        Dim asResult() As String
        Dim alSigRec() As Integer
        Dim anUnfilteredLongScore() As Short
        Dim anUnfilteredShortScore() As Short
        Dim alVoteRun() As Integer

        Dim anSignalList() As Integer
        Dim anVoteStatus() As Integer
        Dim aoOrders() As COrderStrategy
        Dim asSource() As String = Nothing
        Dim asSourceDelim() As String

        Dim bValid As Boolean
        Dim bMechanicalExits As Boolean
        Dim colStrategyIndex As Hashtable
        Dim nEndRec As Integer
        Dim nExitRec As Integer
        Dim nNumStopResults As Integer
        Dim nNumOrders As Integer
        Dim nNumSignals As Integer
        Dim nNumSigRec As Integer
        Dim lSignalIndex As Integer
        Dim nSigList As Integer
        Dim nSlot As Integer
        Dim nStrategyIndex As Integer
        Dim nTol As Integer
        Dim nVoteIndex As Integer
        Dim nVoteLastPriority As Integer
        Dim nVotePriority As Integer
        Dim oCalcs As CCalculationsBase
        Dim oOrderLast As COrderStrategy
        Dim oOrderStopHold As COrderStrategy
        Dim oStrategyToStopOn As CStrategyMain
        Dim oVoteOrders As CBlockClassicOTVoting
        Dim sVoteStatus As String
        Dim tVotedStats As TSTATS

        Dim lIndex As Integer

        ReDim aalStrategySig(nNumRun - 1)
        ReDim aanStrategyLongScore(nNumRun - 1)
        ReDim aanStrategyShortScore(nNumRun - 1)
        ReDim aaoStrategyOrders(nNumRun - 1)
        ' Per-record arrays are sized to nEndRec+1. alVote, alVoteRun, aoOrders and asResult are
        ' filled as compact lists, while the score arrays are indexed by record.
        nEndRec = nStartRec + nNumRec - 1
        ReDim alVote(nEndRec)
        ReDim alVoteRun(nEndRec)
        ReDim anUnfilteredLongScore(nEndRec)
        ReDim anUnfilteredShortScore(nEndRec)
        ReDim aoOrders(nEndRec)
        ReDim asResult(nEndRec)
        ReDim aoStrategies(nNumRun - 1)
        ' Maps a strategy's signals UniqueID to its slot, so the source strings from the vote can
        ' be traced back to a strategy.
        colStrategyIndex = New Hashtable(nNumRun)

        For nStrategyIndex = 0 To nNumRun - 1

            ' Every run strategy becomes a child of the combined signals, but only those with
            ' voted signals at this timeframe get a slot.
            oSignals.ChildSignals(nStrategyIndex) = aoStrategyRun(nStrategyIndex).moSignals

            If CType(aoStrategyRun(nStrategyIndex).moSignals, CVotingSignals).NumVotedSignals(nPeriodicity, nCompression) > 0 Then

                aoStrategyRun(nStrategyIndex).moSignals.VotedSignalsRange(nPeriodicity, nCompression, nStartRec, nNumRec, aalStrategySig(nSlot), aanStrategyLongScore(nSlot), aanStrategyShortScore(nSlot))
                CType(aoStrategyRun(nStrategyIndex).moSignals, CVotingSignals).GetOrders(nPeriodicity, nCompression, aaoStrategyOrders(nSlot))
                aoStrategies(nSlot) = aoStrategyRun(nStrategyIndex).moStrategy
                ' Hashtable.Add throws on a duplicate key, so two strategies with the same signals
                ' UniqueID raise an exception, which the caller's handler logs.
                colStrategyIndex.Add(aoStrategyRun(nStrategyIndex).moSignals.UniqueID, nSlot)
                nSlot += 1

            End If

        Next nStrategyIndex

        ' No strategy produced voted signals, so the caller keeps the empty vote line.
        If nSlot = 0 Then Return False

        ' Ranking runs before the vote, and both work directly on the combined signals whose
        ' children were just set.
        Call moRanking.Analyze(oDP, nPeriodicity, nCompression, nStartRec, nNumRec, bOptimize, tSettings, oSymbol, oResult, oSignals, Nothing, Nothing)

        moVote.IgnoreReinforcedSignals = Not mbUseReinforcingSignals
        Call moVote.Analyze(oDP, nPeriodicity, nCompression, nStartRec, nNumRec, bOptimize, tSettings, oSymbol, oResult, oSignals, Nothing, Nothing)

        ' alSigRec receives the record of each voted signal, in the same order as the sources read
        ' below.
        nNumSigRec = CType(oSignals, CVotingSignals).VotedSignals(nPeriodicity, nCompression, Nothing, alSigRec, Nothing, Nothing)

        If nNumSigRec = 0 Then Return False

        ' anVoteStatus holds the per-record vote status for the range; ApplyStrategyStops may
        ' write into it.
        nNumSignals = oSignals.VotedSignalsRange(nPeriodicity, nCompression, nStartRec, nNumRec, anVoteStatus, Nothing, Nothing)

        If nNumSignals = 0 Then Return False

        ' Keeps an unmodified copy of the vote status, so rejected orders can restore their
        ' records.
        ReDim anSignalList(anVoteStatus.Length - 1)
        anVoteStatus.CopyTo(anSignalList, 0)

        ' Each source string is pipe-delimited; the second field names the strategy and any extra
        ' fields count the additional strategies.
        nNumStopResults = oSignals.VotedSignalsSource(nPeriodicity, nCompression, asSource)
        nTol = moVote.Tolerance

        '   '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '   Determine how to handle exit signals amoung different strategies.
        '   '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        bMechanicalExits = MechanicalExits()

        ' Iterates over voted signals rather than strategies, and the index is moved forward
        ' inside the loop to skip signals covered by an accepted order.
        For nStrategyIndex = 0 To nNumStopResults - 1

            '   Parse out entity & strategy.
            asSourceDelim = asSource(nStrategyIndex).Split("|"c)

            ' For example, "a|S1|S2|S3" gives sVoteStatus "S1 (+2)", since 4 fields minus 2 leaves
            ' 2 extra strategies.
            If asSourceDelim.Length > 1 Then

                sVoteStatus = asSourceDelim(1)
                nVoteIndex = CInt(colStrategyIndex(sVoteStatus))

                If asSourceDelim.Length - 2 > 0 Then
                    sVoteStatus &= " (+" & CStr(asSourceDelim.Length - 2) & ")"
                End If

                ' Applies the strategy's stops from this signal's record to the end of the range.
                ' For example, a record of 40 with nEndRec 99 passes a count of 60.
                If ApplyStrategyStops(aoStrategies(nVoteIndex), oDP, anVoteStatus, nNumSignals, alSigRec(nStrategyIndex), nEndRec - alSigRec(nStrategyIndex) + 1, aanStrategyLongScore(nVoteIndex), aanStrategyShortScore(nVoteIndex), False, tSettings, oSymbol, oResult, nExitRec, oOrderLast) Then

                    bValid = True

                    ' The priority check runs only when neither exit-on-reversing-signals nor
                    ' mechanical exits are in effect.
                    If Not mbExitOnReversingSignals AndAlso Not bMechanicalExits Then

                        oCalcs = CType(oDP, COTDPBase).GetDPCalculation(enuDPCalculationType.enuDPCalculationTypeMedian, enuTerm.enuTermShort, afPriceScaling)
                        ' Priority is the larger of two median-calculation series at the new
                        ' order's entry record, compared with the same value at the last accepted
                        ' order's exit record.
                        nVotePriority = Math.Max(oCalcs.IntegerData(0, oOrderLast.nSigEntryRec), oCalcs.IntegerData(1, oOrderLast.nSigEntryRec))

                        If nNumOrders > 0 Then
                            oOrderStopHold = aoOrders(nNumOrders - 1)
                            nVoteLastPriority = Math.Max(oCalcs.IntegerData(0, oOrderStopHold.nExitRec), oCalcs.IntegerData(1, oOrderStopHold.nExitRec))
                        Else
                            ' A value of -1 means no order has been accepted yet, so the priority
                            ' rule is skipped.
                            nVoteLastPriority = -1
                        End If

                        '   If possible validate with priority rules.
                        If nVoteLastPriority > 0 AndAlso nVotePriority > 0 Then
                            ' When both priorities are positive, the new order is kept only if its
                            ' priority is strictly higher; a tie rejects it.
                            bValid = nVotePriority > nVoteLastPriority

                        End If

                    End If

                    ' Date checks run only on calculated periods. An order must not exit before it
                    ' enters and must enter after the previous accepted order ends, measured by
                    ' the trade plan's first and last legs when it has more than one.
                    If bValid And oDP.Period.Calculated Then

                        If oOrderLast.aoOrderTradePlan Is Nothing Then

                            ' Comparing to Nothing tests against the default Date, so orders with
                            ' no entry date skip the date checks.
                            If oOrderLast.dEntryDate <> Nothing Then

                                If oOrderLast.dEntryDate > oOrderLast.dExitDate Then
                                    bValid = False
                                ElseIf nNumOrders > 0 Then
                                    If oOrderLast.dEntryDate <= aoOrders(nNumOrders - 1).dExitDate Then
                                        bValid = False
                                    End If
                                End If

                            End If

                        ElseIf oOrderLast.aoOrderTradePlan.Length > 1 Then

                            If oOrderLast.aoOrderTradePlan(0).dDate > oOrderLast.aoOrderTradePlan(oOrderLast.aoOrderTradePlan.Length - 1).dDate Then
                                bValid = False
                            ElseIf nNumOrders > 0 Then
                                If oOrderLast.aoOrderTradePlan(0).dDate <= aoOrders(nNumOrders - 1).aoOrderTradePlan(aoOrders(nNumOrders - 1).aoOrderTradePlan.Length - 1).dDate Then
                                    bValid = False
                                End If
                            End If

                        End If

                    End If

                    If Not bValid Then

                        ' Every rejection restores its record range from the snapshot taken
                        ' before the stops ran, which undoes what the stops wrote into anVoteStatus.

                        If nSigList > 0 Then
                            ' Rejection clears bits outside a fixed mask on the last recorded vote
                            ' entry.
                            alVote(nSigList - 1) = alVote(nSigList - 1) And &HF0F07F0

                        End If

                        '   Restore the original signals.
                        For lIndex = oOrderLast.nSigEntryRec To oOrderLast.nExitRec
                            anVoteStatus(lIndex) = anSignalList(lIndex)
                        Next lIndex

                    Else

                        '   Add first signal entry record.
                        If oOrderLast.nSigEntryRec <= nEndRec Then

                            ' The order's ADV value is stored as the unfiltered score at its entry
                            ' record, long or short depending on direction.
                            If oOrderLast.bLong Then
                                anUnfilteredLongScore(oOrderLast.nSigEntryRec) = oOrderLast.nADV
                            Else
                                anUnfilteredShortScore(oOrderLast.nSigEntryRec) = oOrderLast.nADV
                            End If

                            '   Copy forward signal history (for any active orders).
                            For lIndex = oOrderLast.nSigEntryRec To oOrderLast.nExitRec

                                ' Only records with a non-zero status are added to the vote line.
                                If anVoteStatus(lIndex) Then

                                    '   Avoid adding duplicates.  Signals of multiple strategies on the
                                    '   same day are combined.
                                    If nSigList > 0 AndAlso lIndex = alVoteRun(nSigList - 1) Then
                                        alVote(nSigList - 1) = alVote(nSigList - 1) Or anVoteStatus(lIndex)
                                        asResult(nSigList - 1) = sVoteStatus
                                    Else

                                        alVote(nSigList) = anVoteStatus(lIndex)
                                        alVoteRun(nSigList) = lIndex
                                        asResult(nSigList) = sVoteStatus
                                        nSigList += 1

                                    End If

                                End If
                            Next lIndex

                            '   Copy Signal Info.
                            aoOrders(nNumOrders) = oOrderLast
                            ' The order's source is the bare strategy ID, without the "(+n)"
                            ' suffix used in the vote-line labels.
                            aoOrders(nNumOrders).sSource = asSourceDelim(1)
                            nNumOrders += 1

                            nExitRec = oOrderLast.nExitRec
                            ' The last accepted order's strategy later supplies the advisor cutoff
                            ' for the voted statistics.
                            oStrategyToStopOn = aoStrategies(nVoteIndex)

                        End If

                        '  Go to next order.
                        For lSignalIndex = nStrategyIndex + 1 To nNumStopResults - 1
                            If alSigRec(lSignalIndex) >= oOrderLast.nExitRec Then
                                nStrategyIndex = lSignalIndex - 1
                                Exit For
                            End If
                        Next lSignalIndex

                        ' When no later signal starts at or after the exit, lSignalIndex ends past
                        ' the last index, including when the inner loop never ran, and voting
                        ' stops.
                        If lSignalIndex > nNumStopResults - 1 Then
                            '   nothing more to add.
                            Exit For
                        End If

                    End If

                Else
                    '   Cancel any leading signals.

                    If nSigList > 0 Then
                        ' The stops produced no order for this signal, so the last vote entry is
                        ' masked just as on a rejection.
                        alVote(nSigList - 1) = alVote(nSigList - 1) And &HF0F07F0
                    End If

                End If

            End If

        Next nStrategyIndex

        ' Copies the advisor cutoff from the last accepted strategy's classic voting block into
        ' the combined voted statistics.
        If Not oStrategyToStopOn Is Nothing Then
            oVoteOrders = oStrategyToStopOn.GetClassicOTVotingBlock
            If Not oVoteOrders Is Nothing Then
                CType(oSignals, CVotingSignals).VotedStatistics(oDP.Periodicity, oDP.Compression, tVotedStats)
                tVotedStats.nAdvCutoff = CShort(oVoteOrders.AdvisorCutOff)
                oSignals.SetVotedStatistics(oDP.Periodicity, oDP.Compression, tVotedStats)
            End If
        End If

        ' Only the first nSigList vote entries and labels and the first nNumOrders orders are
        ' meaningful; the rest of each array is unused capacity.
        oSignals.SetVoteLine(nPeriodicity, nCompression, oDP.NumRec, nSigList, alVote, alVoteRun, anUnfilteredLongScore, anUnfilteredShortScore)
        oSignals.SetOrders(nPeriodicity, nCompression, nNumOrders, aoOrders)
        oSignals.SetVoteLineSource(nPeriodicity, nCompression, nSigList, asResult)

        Return True

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Apply strategy defined stops.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Function ApplyStrategyStops(ByVal oStrategy As CStrategyMain, _
                                        ByVal oDP As CNSDPBase, _
                                        ByVal anSig() As Integer, _
                                        ByVal nNumSig As Integer, _
                                        ByVal nStartRec As Integer, _
                                        ByVal nNumRec As Integer, _
                                        ByVal anLongScore() As Short, _
                                        ByVal anShortScore() As Short, _
                                        ByVal bOptimize As Boolean, _
                                        ByRef tSettings As TypeAnalyzeSettings, _
                                        ByVal oSymbol As INSSymbol, _
                                        ByVal oResult As CVotingResultBase, _
                                        ByRef nLastExitRec As Integer, _
                                        ByRef oOrder As COrderStrategy) As Boolean
        ' The stop block's settings are cached here and restored in the Finally block, so this
        ' temporary override does not change the strategy.
        Dim bCachedExits As Boolean
        Dim bCachedReversingSignals As Boolean

        Dim bOneOrderOnly As Boolean
        Dim oFulcrum As CBlockFulcrum
        Dim oTradePlan As CBlockTradePlans
        ' Two-element buffer that the stop, trade-plan or fulcrum block fills with orders; only
        ' the last result is returned.
        Dim aoOrders(1) As COrderStrategy
        Dim nNumStopResults As Integer
        Dim oDPOT As COTDPBase
        Dim oStops As CBlockStops

        oDPOT = oDP

        ' Precedence is stops, then trade plans, then fulcrum; a strategy with none of them yields
        ' False before anything is changed.
        oStops = oStrategy.GetStopsBlock
        If oStops Is Nothing Then
            oTradePlan = oStrategy.GetTradePlansBlock
            If oTradePlan Is Nothing Then
                oFulcrum = oStrategy.GetFulcrumBlock
                If oFulcrum Is Nothing Then
                    Return False
                End If
            End If
        End If

        Try

            If Not oStops Is Nothing Then
                bCachedReversingSignals = oStops.ReversingSignals
                bCachedExits = oStops.CacheExits
                ' Turns off exit caching and applies the manager's reversing-signal setting for
                ' this call only.
                oStops.CacheExits = False
                oStops.ReversingSignals = mbExitOnReversingSignals
                nNumStopResults = oStops.ApplyStops(oDP, oDPOT.ArrTBO, oDP.ArrClose, oDPOT.TradePeriodPC.NumBarsPerYear, tSettings.tCommissions, anLongScore, anShortScore, anSig, Nothing, nNumSig, aoOrders, nStartRec, nStartRec + nNumRec - 1, mbUseReinforcingSignals, False, oStops.MechanicalExits, True)

            ElseIf Not oTradePlan Is Nothing Then
                bOneOrderOnly = oTradePlan.OneOrderOnly
                ' Forces a single order, so each voted signal maps to at most one order; the
                ' previous setting is restored in Finally.
                oTradePlan.OneOrderOnly = True
                nNumStopResults = oTradePlan.ApplyPlan(oDP, oDPOT, oDPOT.ArrTBO, oDP.ArrClose, oDPOT.TradePeriodPC.NumBarsPerYear, tSettings.tCommissions, anLongScore, anShortScore, anSig, Nothing, nNumSig, aoOrders, nStartRec, nStartRec + nNumRec - 1, oTradePlan.MechanicalExits)

            Else
                bOneOrderOnly = oFulcrum.OneOrderOnly
                oFulcrum.OneOrderOnly = True
                nNumStopResults = oFulcrum.ApplyPlan(oDP, oDPOT, oDPOT.ArrTBO, oDP.ArrClose, oDPOT.TradePeriodPC.NumBarsPerYear, tSettings.tCommissions, anLongScore, anShortScore, anSig, Nothing, nNumSig, aoOrders, nStartRec, nStartRec + nNumRec - 1, oFulcrum.MechanicalExits)

            End If
        Finally
            ' Restores whichever block was changed. For stops it also resets the cache, since
            ' exits computed during this call must not be reused.
            If Not oStops Is Nothing Then
                oStops.ReversingSignals = bCachedReversingSignals
                oStops.CacheExits = bCachedExits
                oStops.ResetCache()

            ElseIf Not oTradePlan Is Nothing Then
                oTradePlan.OneOrderOnly = bOneOrderOnly

            Else
                oFulcrum.OneOrderOnly = bOneOrderOnly

            End If

        End Try

        ' No order was produced, so oOrder and nLastExitRec stay unchanged and the caller masks
        ' the last vote entry.
        If nNumStopResults = 0 Then
            Return False
        End If

        ' The last order produced is returned, and its exit record tells the caller where the next
        ' usable signal may start.
        oOrder = aoOrders(nNumStopResults - 1)
        nLastExitRec = oOrder.nExitRec

        Return True

    End Function

End Class
