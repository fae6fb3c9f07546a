' Turns voting-engine results into signal and pattern values on a geometry object, and queues
' symbols for analysis. matPCS is a growable array with one record per periodicity/compression
' pair, and every method here reads or writes it. PCRecord finds or appends these records, which
' hold the last seen record count, force flags, the last analysed bar date, signal sources and
' pattern info. QueVoting compares each loaded PC's bar count with its stored count and queues an
' analyze command. Vote and UpdateVoteInOtherGroups both go through DoVote, which copies the data,
' optionally runs analysis and then calls UpdateGeometrySignal. That method fills the other PCs
' through SetMTSignals, then sets the signal, strategy name and pattern for the PC matching
' goTransform, using ProcessSignal and FindRecordInSignalArray.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex
Imports VTPatternEngine110

Partial Public Class CAnalyze
    Implements IOTDataNotify
    Implements IAnalyze
    Implements IDisposable


#Region "Local Variables"

    ''' <summary>
    ''' Returns the matPCS index for the periodicity/compression pair, so callers can index matPCS
    ''' without checking first. It searches the first mnPCCount entries in order and appends a new
    ''' record when none matches.
    ''' </summary>
    Private Function PCRecord(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
        Dim nI As Integer
        Dim nIndex As Integer

        nIndex = -1

        For nI = 0 To mnPCCount - 1
            If matPCS(nI).nPeriodicity = nPeriodicity And matPCS(nI).nCompression = nCompression Then
                PCRecord = nI
                Exit Function
            End If
        Next nI

        'Did not find it
        ReDim Preserve matPCS(mnPCCount)
        ' The array has just grown to mnPCCount+1 entries with the existing ones kept. For
        ' example, with a count of 2 the new record goes to index 2, that index is returned, and
        ' the count becomes 3.
        matPCS(mnPCCount).nCompression = nCompression
        matPCS(mnPCCount).nPeriodicity = nPeriodicity
        ' A Nothing date is Date.MinValue, so PCVoteNeeded treats a new record as older than any
        ' real bar.
        matPCS(mnPCCount).dBarDateAnalysisRun = Nothing
        ' dLastUpdate is the value that QueVoting later passes to ForceAnalysis.
        matPCS(mnPCCount).dLastUpdate = Now
        ' colSetupData starts empty, with an initial capacity of 3.
        matPCS(mnPCCount).colSetupData = New SortedList(Of String, CSetupData)(3)
        PCRecord = mnPCCount
        mnPCCount = mnPCCount + 1
    End Function

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Re-evaluates the geometry signals for one PC from real-time data, with the pattern refresh
    ''' forced on. It returns without doing anything when either global server is absent.
    ''' </summary>
    Friend Sub RefreshSignals(ByVal oVote As VTVotingEngine110.CStrategyManager, ByVal oRTData As CRTData, ByVal oGeometry As CGeometry, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nPatternPower As enuPatternPower, ByVal bUseOffset As Boolean, ByVal dOffset As Date, ByVal bRunPattern As Boolean, ByVal bRunStrategy As Boolean)
        If goAnalyzeServer Is Nothing Then
            Exit Sub
        End If

        If goDataServer Is Nothing Then
            Exit Sub
        End If

        Try
            goAnalyzeServer.Busy = True

            Dim oDP As ZenveLor.COTDPBase

            ' The update works on a copy of the real-time series, so it reads a fixed snapshot.
            oDP = CType(oRTData.DPObject(nPeriodicity, nCompression).Copy, ZenveLor.COTDPBase)

            UpdateGeometrySignal(oVote, oDP, oGeometry, nPeriodicity, nCompression, nPatternPower, bUseOffset, dOffset, True, bRunStrategy, bRunPattern)

        Finally
            ' The Finally block lowers Busy on every exit, including exceptions from the copy or
            ' from the update.
            If goAnalyzeServer IsNot Nothing Then goAnalyzeServer.Busy = False
        End Try
    End Sub


    ''' <summary>
    ''' Walks every PC known to goWorld. For each PC that is loaded in moData and whose data changed
    ''' or needs forcing, it queues an analyze request for this symbol. bSetupOnly limits the
    ''' request to analysis and setup columns; bForce queues the request whatever the record counts
    ''' are.
    ''' </summary>
    Public Sub QueVoting(ByRef oRTData As CRTData, ByRef oGeometry As CGeometry, ByVal bSetupOnly As Boolean, ByVal bForce As Boolean)
        Dim nI As Integer
        Dim nIOT As Integer
        Dim nPeriodicity As enuPeriodicity
        Dim nExternalCompression As Short
        Dim bHasSignals As Boolean
        Dim bHasPatterns As Boolean
        Dim bAnalyze As Boolean
        Dim oIOT As ZenveLor.INSDP
        Dim eSymbolCmd As enuSymbolCommand

        'Must use older error filtering because we are dealing with a COM assembly call and must filter "native exceptions"
        Dim sNative As String = String.Empty

        Try
            If goGlobals Is Nothing Then
                Exit Sub
            ElseIf goGlobals.gbExit Then
                Exit Sub
            End If

            If oRTData Is Nothing Then
                Exit Sub
            End If

            If moData Is Nothing Then
                Exit Sub
            End If

            'What to analyze:
            If goAnalyzeServer.AnalyzeDisabled Then Exit Sub

            For nI = 0 To goWorld.NumPCS - 1

                'Get PC
                goWorld.PCByIndex(nI, nPeriodicity, nExternalCompression, bHasPatterns, bHasSignals)

                ' PCs whose data are not loaded for this symbol are skipped.
                If moData.PCLoaded(goDataServer.Period(nPeriodicity, nExternalCompression)) Then

                    ' Clearing both flags drops the pattern and strategy runs from the command
                    ' built below.
                    If bSetupOnly Then
                        bHasSignals = False
                        bHasPatterns = False
                    End If

                    ' The first time a PC is seen, a matPCS record is created for it.
                    nIOT = PCRecord(nPeriodicity, nExternalCompression)
                    oIOT = oRTData.DPObject(nPeriodicity, nExternalCompression)

                    'Compare last DP point
                    If oIOT.NumRec <> matPCS(nIOT).nLastDPCount Or bForce Then
                        ' A changed record count, or bForce, always queues a request and records
                        ' whether it was forced. With an unchanged count, ForceAnalysis (or
                        ' bSetupOnly) can trigger one run. After that run bForceAnalyze stays True
                        ' and blocks further runs until the count changes or bForce is passed
                        ' again. For example, a stored count of 100 and a NumRec of 101 queue a
                        ' request and set the flag to False.
                        bAnalyze = True
                        matPCS(nIOT).bForceAnalyze = bForce
                    ElseIf matPCS(nIOT).bForceAnalyze = False Then
                        bAnalyze = ForceAnalysis(nPeriodicity, nExternalCompression, matPCS(nIOT).dLastUpdate) Or bSetupOnly
                        matPCS(nIOT).bForceAnalyze = bAnalyze
                    Else
                        bAnalyze = False
                    End If

                    If bAnalyze Then

                        'Do it
                        matPCS(nIOT).nLastDPCount = oIOT.NumRec

                        ' Symbols with UI references get chart priority; all others get bulk
                        ' priority.
                        Dim eTestPriority As ZenveLor.enuSymbolTestPriority = CType(IIf(oRTData.HasUIReferences(), enuSymbolTestPriority.enuPriorityChart, enuSymbolTestPriority.enuPriorityBulk), enuSymbolTestPriority)

                        ' The command flags are OR-ed together. The base is analyze, and pattern
                        ' runs, easy-column calculation and strategy runs are added as the PC
                        ' flags and globals allow.
                        eSymbolCmd = enuSymbolCommand.enuSymbolAnalyze Or enuSymbolCommand.enuSymbolAnalyze
                        If bHasPatterns Then eSymbolCmd = eSymbolCmd Or enuSymbolCommand.enuSymbolRunPatterns
                        If goGlobals.SetupColumnPresent Then eSymbolCmd = eSymbolCmd Or enuSymbolCommand.enuSymbolCalculateEasyColumns
                        If bHasSignals Then eSymbolCmd = eSymbolCmd Or enuSymbolCommand.enuSymbolRunStrategies

                        ' This only queues the request; the analysis runs later through the
                        ' callback. nLastDPCount has already been updated, so the same bar count
                        ' is not queued twice.
                        goOTProcessCallback.CmdRequestAddSymbolToAnalyzeEx("", oRTData.Group, oRTData.Symbol, oRTData.Country, oRTData.Exchange, oRTData.SymbolType, nPeriodicity, nExternalCompression, eSymbolCmd, eTestPriority, enuProcessRequire.NotInAnalysisEvent, enuNeuralNetworkPass.enuCollectDataInitialize)

                    End If
                End If
            Next nI

        Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            ' Only exceptions that the native filter accepts reach this handler, and all others
            ' propagate. The native details collected in sNative are appended to the logged stack.
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the PC has no bars, or when its last bar is newer than the bar date stored
    ''' as analysed. A fresh record holds MinValue, so any real last bar gives True. If a filtered
    ''' exception is logged, the function returns False.
    ''' </summary>
    Public Function PCVoteNeeded(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef oRTData As CRTData) As Boolean
        Dim nIOT As Integer
        Dim oIOT As ZenveLor.IOTDP
        'Must use older error filtering because we are dealing with a COM assembly call and must filter "native exceptions"
        Dim sNative As String = String.Empty
        Try
            oIOT = oRTData.DPObject(nPeriodicity, nCompression)
            ' An empty series returns early, so Date(NumRec - 1) is never read at index -1.
            If oIOT.NumRec = 0 Then
                PCVoteNeeded = True
                Exit Function
            End If
            nIOT = PCRecord(nPeriodicity, nCompression)
            PCVoteNeeded = matPCS(nIOT).dBarDateAnalysisRun < oIOT.Date(oIOT.NumRec - 1)
        Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try
    End Function

    ''' <summary>
    ''' Full vote path: calls DoVote with bUpdateOnly False, so analysis may run before the geometry
    ''' update.
    ''' </summary>
    Public Sub Vote(ByVal oVote As VTVotingEngine110.CStrategyManager, ByVal oGeometry As CGeometry, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nPatternPower As enuPatternPower, ByVal bRunStrategies As Boolean, ByVal bRunPatterns As Boolean, ByVal bUseOffset As Boolean, ByVal dOffset As Date, ByVal tSettings As TypeAnalyzeSettings, ByVal nMinPeriodicity As enuPeriodicity, ByVal nMinCompression As Short, ByVal sProfileName As String)
        'Runs Analysis if A) Analysis has not yet been run on this RT PC. B) New data has been retrieved for the PC

        'Must use older error filtering because we are dealing with a COM assembly call and must filter "native exceptions"
        Dim sNative As String = String.Empty
        Try
            DoVote(oVote, oGeometry, nPeriodicity, nCompression, nPatternPower, bRunStrategies, bRunPatterns, bUseOffset, dOffset, False, tSettings, nMinPeriodicity, nMinCompression, sProfileName)

        Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try
    End Sub

    ''' <summary>
    ''' Update-only path: DoVote skips RunAnalysisAsNeeded and refreshes the geometry and client
    ''' notifications from existing results. The settings keep their defaults, the minimum PC is
    ''' zero and the profile is Nothing.
    ''' </summary>
    Public Sub UpdateVoteInOtherGroups(ByVal oVote As VTVotingEngine110.CStrategyManager, ByVal oGeometry As CGeometry, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nPatternPower As enuPatternPower, ByVal bRunStrategies As Boolean, ByVal bRunPatterns As Boolean, ByVal bUseOffset As Boolean, ByVal dOffset As Date)
        'Must use older error filtering because we are dealing with a COM assembly call and must filter "native exceptions"
        Dim sNative As String = String.Empty
        Dim tSettings As TypeAnalyzeSettings
        Try
            DoVote(oVote, oGeometry, nPeriodicity, nCompression, nPatternPower, bRunStrategies, bRunPatterns, bUseOffset, dOffset, True, tSettings, 0, 0, Nothing)

        Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try
    End Sub

    Private Sub DoVote(ByVal oVote As VTVotingEngine110.CStrategyManager, ByVal oGeometry As CGeometry, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nPatternPower As enuPatternPower, ByVal bRunStrategies As Boolean, ByVal bRunPatterns As Boolean, ByVal bUseOffset As Boolean, ByVal dOffset As Date, ByVal bUpdateOnly As Boolean, ByVal tSettings As TypeAnalyzeSettings, ByVal nMinPeriodicity As enuPeriodicity, ByVal nMinCompression As Short, ByVal sProfileName As String)
        'Runs Analysis if A) Analysis has not yet been run on this RT PC. B) New data has been retrieved for the PC
        Dim bAnalyzed As Boolean

        If moData Is Nothing Then Exit Sub

        ' Nothing happens while analysis is switched off or disabled.
        If goAnalyzeServer.Analyze = False Or goAnalyzeServer.AnalyzeDisabled Then Exit Sub

        Dim oDP As VTVotingEngine110.CDP = Nothing

        Try
            ' Busy is set inside the Try, so the Finally resets it even on the early exits below.
            goAnalyzeServer.Busy = True

            '************************************************************************
            'Get the min DP
            '************************************************************************


            Dim oBaseDP As VTVotingEngine110.CDP

            oBaseDP = DirectCast(moData.DPObject(nPeriodicity, nCompression), VTVotingEngine110.CDP)
            ' The copy is disposed in the Finally block. oDP starts as Nothing, so an exception
            ' before the copy skips disposal.
            oDP = DirectCast(oBaseDP.Copy(), VTVotingEngine110.CDP)

            ' Without an offset date, only a series whose last bar is recent is processed; with an
            ' offset, historical bars are allowed.
            If bUseOffset = False Then
                If RecentBar(oDP) = False Then
                    Exit Sub
                End If
            End If

            If bUpdateOnly = False Then
                bAnalyzed = RunAnalysisAsNeeded(oVote, CType(oDP, ZenveLor.COTDPBase), nPeriodicity, nCompression, oDP.Period.BasePeriodicity, oDP.Period.BaseCompression, bRunStrategies, bRunPatterns, tSettings, nMinPeriodicity, nMinCompression, sProfileName)
            End If

            ' The geometry and clients are updated when analysis ran and patterns or strategies
            ' were requested. In update-only mode they are always updated, since bAnalyzed stays
            ' False there.
            If (bAnalyzed AndAlso (bRunPatterns OrElse bRunStrategies)) OrElse bUpdateOnly Then
                UpdateGeometrySignal(oVote, oDP, oGeometry, nPeriodicity, nCompression, nPatternPower, bUseOffset, dOffset, False, bRunStrategies, bRunPatterns)

                NotifyClientsPC(nPeriodicity, nCompression)
            End If

        Finally
            If oDP IsNot Nothing Then oDP.Dispose()
            If goAnalyzeServer IsNot Nothing Then goAnalyzeServer.Busy = False
        End Try
    End Sub

    ''' <summary>
    ''' Sets the signal, the bars since entry, the stats, the strategy name and the pattern data on
    ''' oGeometry for one PC. Whatever was not set ends up blanked.
    ''' </summary>
    Private Sub UpdateGeometrySignal(ByVal oVote As VTVotingEngine110.CStrategyManager, ByVal oDP As ZenveLor.INSDP, ByVal oGeometry As CGeometry, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nPatternPower As enuPatternPower, ByVal bUseOffset As Boolean, ByVal dOffset As Date, ByVal bRefreshPatterns As Boolean, ByVal bRunStrategy As Boolean, ByVal bRunPattern As Boolean)
        Dim bLastBar As Boolean
        Dim anRec() As Integer
        Dim anSig() As Integer
        Dim anCategory() As Short
        Dim asSignalSourceStrategies() As String
        Dim aoOrders() As ZenveLor.COrderStrategy
        Dim bNoPatternsOrSignals As Boolean
        Dim bNoPatterns As Boolean
        Dim nStart As Integer
        Dim nResult As Integer
        Dim tStats As ZenveLor.TSTATS

        If oGeometry Is Nothing Then Exit Sub

        '******************************************************************************
        'Put the signal value into the geometry class object
        '******************************************************************************
        'Set MT signals here
        SetMTSignals(oVote, oDP, oGeometry, bUseOffset, dOffset, bRunStrategy)

        'Check to see if the DP passed is a RT analysis thing
        If nPeriodicity <> goTransform.Periodicity Or nCompression <> goTransform.Compression Then
            ' The other PCs have just been filled by SetMTSignals. Only the PC matching
            ' goTransform continues to the main signal, pattern and setup-column work below.
            Exit Sub
        End If

        Dim nPCIndex As Integer

        ' A result of -1 from FindPCIndex skips the strategy block, and with it the pattern block
        ' nested inside.
        nPCIndex = FindPCIndex(nPeriodicity, nCompression)
        ' Both flags start as True and are cleared only when a value is actually set. At the end
        ' they decide what gets blanked.
        bNoPatternsOrSignals = True
        bNoPatterns = True

        Dim nEnumSig As Integer
        Dim nSigIndex As Integer
        Dim nSigRec As Integer
        Dim sRecSignal As String

        'Returns analysis
        If bRunStrategy AndAlso (nPCIndex <> -1 And oDP.NumRec > 0) Then

            ' By default the reference record is the last bar.
            nSigRec = oDP.NumRec - 1

            'Get pointers to signals and dates for all PCs
            If matPCS(nPCIndex).oSignals IsNot Nothing Then
                ' Signals are taken for the voting engine's best strategy.
                Dim oSignals As ZenveLor.INSVotingSignals = matPCS(nPCIndex).oSignals.GetSignals(oVote.BestStrategy)

                If oSignals Is Nothing Then
                    ' nEnumSig is still zero at this point.
                    oGeometry.SetSignalData(0, 0)

                    oGeometry.SetSignalDataPC(nPeriodicity, nCompression, nEnumSig, 0)
                Else

                    Call oSignals.VotedStatistics(nPeriodicity, nCompression, tStats)

                    'Process signals as normal
                    nResult = oSignals.VotedSignals(nPeriodicity, nCompression, anSig, anRec, anCategory, anCategory)
                    Call oSignals.GetOrders(nPeriodicity, nCompression, aoOrders)
                    Call CType(oSignals, ZenveLor.CVotingSignalsBase).GetSignalSources(nPeriodicity, nCompression, asSignalSourceStrategies)

                    If aoOrders Is Nothing = False AndAlso aoOrders.Length > 0 Then
                        ' Counts the bars since the last order's entry. For example, a NumRec of
                        ' 100 and a last nSigEntryRec of 95 give 100-1-95 = 4. A value of -1 means
                        ' there are no orders.
                        oGeometry.Bars = oDP.NumRec - 1 - aoOrders(aoOrders.Length - 1).nSigEntryRec
                    Else
                        oGeometry.Bars = -1
                    End If

                    oGeometry.Stats = tStats


                    'Get entry date
                    If bUseOffset Then
                        ' With an offset, the reference record is the bar at dOffset. The index is
                        ' then the last signal at or before that bar, or -1 if there is none.
                        nSigRec = GetDPRecord(oDP, bUseOffset, dOffset)
                        nSigIndex = FindRecordInSignalArray(nSigRec, anRec)
                    Else
                        'First signal only
                        nSigIndex = nResult - 1
                    End If

                    'erase variable, used while plotting to see if the PC is being used in the voted stats or not.
                    oGeometry.StrategyName = ""


                    'MOD START MAR 30, 2007_________________________________________________

                    If nSigIndex >= 0 AndAlso anRec(nResult - 1) >= nSigRec Then
                        ' Reached only when a signal index exists and the last signal record is at
                        ' or after the reference bar. Without an offset, this means the newest
                        ' signal sits on the last bar. bLastBar tells whether the chosen signal is
                        ' on the final bar, or on the offset bar in offset mode.
                        bLastBar = (anRec(nSigIndex) = oDP.NumRec - 1)
                        If bUseOffset Then
                            bLastBar = VelnoMex.modUtility.TIIf(anRec(nSigIndex) = nSigRec, True, False)
                            nEnumSig = ConvertSignalToSignalEnum(anSig(nSigIndex), True)
                            ' Per-signal source names are used when available; otherwise the
                            ' strategy name from the voted stats is used.
                            If asSignalSourceStrategies IsNot Nothing AndAlso asSignalSourceStrategies.Length > 0 Then
                                sRecSignal = asSignalSourceStrategies(nSigIndex)
                            Else
                                sRecSignal = tStats.sStrategy
                            End If
                        Else
                            nEnumSig = ConvertSignalToSignalEnum(anSig(nSigIndex), bLastBar)
                            sRecSignal = tStats.sStrategy
                        End If

                        ' ProcessSignal may replace the converted value, depending on neighbouring
                        ' signals and on whether the bar has closed.
                        nEnumSig = ProcessSignal(nEnumSig, anSig, nSigIndex, nSigRec, anRec, bLastBar)

                        oGeometry.SetSignalData(nEnumSig, 0)


                        oGeometry.SetSignalDataPC(nPeriodicity, nCompression, nEnumSig, 0)


                        'update variable, used while plotting to see if the PC is being used in the voted stats or not.
                        oGeometry.StrategyName = sRecSignal

                        ' This is the only path that clears bNoPatternsOrSignals.
                        bNoPatternsOrSignals = False


                    End If

                    'MOD END MAR 30, 2007___________________________________________________

                End If
            End If

            'Get into geometry object
            If ((bRunPattern AndAlso goPatternMgr.PatternsEnabled) And matPCS(nPCIndex).bPatternsInfoValid) AndAlso (nSigRec > -1 And nSigRec <= UBound(matPCS(nPCIndex).aoPatternsInfo)) Then
                ' Pattern info is indexed by bar record, and the UBound check in the condition
                ' guards this read.
                oGeometry.PatternData = matPCS(nPCIndex).aoPatternsInfo(nSigRec)
                If oGeometry.PatternData Is Nothing = False Then
                    bNoPatterns = False
                    If bUseOffset Or bRefreshPatterns Then
                        ' Final patterns are recomputed only for offset views or explicit
                        ' refreshes, such as the calls from RefreshSignals.
                        goPatternMgr.GetFinalPatterns(CType(oDP, ZenveLor.CNSDPBase), oGeometry.PatternData, nSigRec)
                    End If

                    'This if block makes the signals disappear after the last arrow
                    If goPatternMgr.PatternVisibility = CPatternPlotManager.enuPatternVisibility.enuPatternVisibilityRightEdge And goPatternMgr.RightEdge <= oDP.NumRec Then
                        ' Right-edge visibility hides patterns that end before the window of
                        ' RightEdge bars ending at nSigRec. For example, an nSigRec of 99 and a
                        ' RightEdge of 10 give an nStart of 90. A FinalDate earlier than bar 90's
                        ' date hides the pattern, and so does an nStart outside 0 to NumRec-1.
                        nStart = nSigRec - goPatternMgr.RightEdge + 1
                        If nStart >= 0 AndAlso nStart < oDP.NumRec Then
                            If oGeometry.PatternData.FinalDate(nPatternPower) < oDP.Date(nStart) Then
                                bNoPatterns = True
                            End If
                        Else
                            bNoPatterns = True
                        End If
                    End If
                End If
            End If
        End If

        If goGlobals.SetupColumnPresent Then
            Dim nJ As Integer
            If bUseOffset Then
                ' Offset views recalculate only the transform PC, passing False. Live views
                ' recalculate every matPCS PC, passing True.
                CalculateSetupAndDynamicTrendColumns(moData, goTransform.Periodicity, goTransform.Compression, False)
            Else
                For nJ = 0 To mnPCCount - 1
                    CalculateSetupAndDynamicTrendColumns(moData, matPCS(nJ).nPeriodicity, matPCS(nJ).nCompression, True)
                Next nJ
            End If
        End If

        If bNoPatternsOrSignals Then
            oGeometry.SetSignalData(0, 0)
            ' nEnumSig is still zero here, because it is only assigned on the path that clears the
            ' flag. Both the overall signal and the PC signal are therefore blanked.
            oGeometry.SetSignalDataPC(nPeriodicity, nCompression, nEnumSig, 0)

            'erase variable, used while plotting to see if the PC is being used in the voted stats or not.
            oGeometry.StrategyName = ""

        End If
        If bNoPatterns Then
            ' Pattern data is removed when no pattern survived the checks above, including the
            ' right-edge hiding.
            oGeometry.PatternData = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Writes per-PC signal values to oGeometry for each matPCS PC, except the All and Invalid
    ''' periodicities and the transform PC. It uses the same selection rules as UpdateGeometrySignal
    ''' but writes only through SetSignalDataPC.
    ''' </summary>
    Private Sub SetMTSignals(ByVal oVote As VTVotingEngine110.CStrategyManager, ByVal oDP As ZenveLor.INSDP, ByVal oGeometry As CGeometry, ByVal bUseOffset As Boolean, ByVal dOffset As Date, ByVal bRunStrategy As Boolean)
        Dim bLastBar As Boolean
        Dim anRec() As Integer
        Dim anSig() As Integer
        Dim anCategory() As Short
        Dim nI As Integer
        Dim nResult As Integer
        Dim tStats As ZenveLor.TSTATS

        If oGeometry Is Nothing Then Exit Sub
        If matPCS Is Nothing Then Exit Sub

        For nI = 0 To matPCS.Length - 1
            Dim Period As enuPeriodicity = matPCS(nI).nPeriodicity
            If Period <> enuPeriodicity.enuPeriodAll AndAlso Period <> enuPeriodicity.enuPeriodInvalid Then
                'Loop through the MT signal sendings
                Dim compression As Short = matPCS(nI).nCompression

                'Skip setting MT signals if the periodicity/compression is the same one as
                ' the signal being passed in, otherwise we will overwrite the current signal value with the MT one.
                If goTransform.Periodicity <> Period OrElse goTransform.Compression <> compression Then
                    Dim oDPMT As ZenveLor.CNSDPBase
                    If (moData IsNot Nothing) Then
                        ' PCs not loaded for this symbol are skipped without writing anything, so
                        ' their geometry value stays as it was.
                        If moData.PCLoaded(goDataServer.Period(Period, compression)) = False Then
                            Continue For
                        End If
                        oDPMT = moData.DPObject(Period, compression)
                    End If

                    Dim bNoSignals As Boolean = True
                    If (oDPMT IsNot Nothing) AndAlso (oDPMT.NumRec > 0) Then

                        ' Without an offset, the reference record is this PC's own last bar.
                        Dim nSigRec As Integer = oDPMT.NumRec - 1
                        Dim nSigIndex As Integer
                        Dim nEnumSig As Integer

                        If matPCS(nI).oSignals IsNot Nothing Then
                            Dim oSignals As ZenveLor.INSVotingSignals = matPCS(nI).oSignals.GetSignals(oVote.BestStrategy)

                            If oSignals Is Nothing Then
                                oGeometry.SetSignalDataPC(Period, compression, 0, 0)
                            Else

                                Call oSignals.VotedStatistics(Period, compression, tStats)

                                'Process signals as normal
                                nResult = oSignals.VotedSignals(Period, compression, anSig, anRec, anCategory, anCategory)

                                If bUseOffset Then
                                    nSigRec = GetDPRecord(oDPMT, bUseOffset, dOffset)
                                    nSigIndex = FindRecordInSignalArray(nSigRec, anRec)
                                Else
                                    'First signal only
                                    nSigIndex = nResult - 1
                                End If

                                'MOD START MAR 30, 2007_________________________________________________

                                If nSigIndex >= 0 AndAlso anRec(nResult - 1) >= nSigRec Then
                                    ' The same rule as in UpdateGeometrySignal applies: the last
                                    ' signal must be at or after the reference bar, and bLastBar
                                    ' marks a signal on the final bar, or on the offset bar in
                                    ' offset mode.
                                    bLastBar = (anRec(nSigIndex) = oDPMT.NumRec - 1)
                                    If bUseOffset Then
                                        bLastBar = VelnoMex.modUtility.TIIf(anRec(nSigIndex) = nSigRec, True, False)
                                        nEnumSig = ConvertSignalToSignalEnum(anSig(nSigIndex), True)
                                    Else
                                        nEnumSig = ConvertSignalToSignalEnum(anSig(nSigIndex), bLastBar)
                                    End If

                                    nEnumSig = ProcessSignal(nEnumSig, anSig, nSigIndex, nSigRec, anRec, bLastBar)

                                    oGeometry.SetSignalDataPC(Period, compression, nEnumSig, 0)

                                    bNoSignals = False

                                End If

                                'MOD END MAR 30, 2007___________________________________________________

                            End If
                        End If
                    End If
                    ' Any path that set no signal writes zero, so a stale value does not remain.
                    If bNoSignals Then
                        oGeometry.SetSignalDataPC(Period, compression, 0, 0)
                    End If
                End If
            End If
        Next nI

    End Sub

    ''' <summary>
    ''' Adjusts a converted signal value using the raw signal array and the reference bar. On the
    ''' last bar, a zero value with at least two earlier entries is replaced. It becomes the
    ''' converted previous signal, then 16384 or 32768 when the entry two back passes the masked
    ''' tests. For example, a raw value of 1 there gives 1 And 7 = 1, which yields 16384.
    ''' </summary>
    Private Function ProcessSignal(ByVal nSig As Integer, ByVal anSig() As Integer, ByVal nSigRecIndex As Integer, ByVal nSigRec As Integer, ByVal anRec() As Integer, ByVal bLastBar As Boolean) As Integer
        If bLastBar Then
            If nSig = 0 AndAlso nSigRecIndex >= 2 Then 'Enum Signals
                'if last rec closed and no signal then the signal doesn't hold based on the AI signals
                nSig = ConvertSignalToSignalEnum(anSig(nSigRecIndex - 1), False)
                If (anSig(nSigRecIndex - 2) And 196608) = 65536 Or (anSig(nSigRecIndex - 2) And 1536) = 512 Or (anSig(nSigRecIndex - 2) And 7) = 1 Then
                    nSig = 16384
                ElseIf (anSig(nSigRecIndex - 2) And 196608) = 131072 Or (anSig(nSigRecIndex - 2) And 1536) = 1024 Or (anSig(nSigRecIndex - 2) And 7) = 2 Then
                    nSig = 32768
                End If
            End If
        ElseIf nSig = 4 And nSigRec > anRec(nSigRecIndex) Then
            ' A value of 4 becomes 0 once the reference bar is past the signal's bar.
            nSig = 0
        Else
            Dim bNextClosed As Boolean

            ' bNextClosed is True when the reference bar comes after the bar the signal was
            ' recorded on.
            bNextClosed = nSigRec > anRec(nSigRecIndex)
            If bNextClosed And ((anSig(nSigRecIndex) And 7) <> 0 OrElse (anSig(nSigRecIndex) And 196608) <> 0) Then
                ' On a closed bar whose raw signal has bits set under mask 7 or mask 196608, the
                ' value 1 maps to 16384 and 2 maps to 32768.
                If nSig = 1 Then
                    nSig = 16384
                ElseIf nSig = 2 Then
                    nSig = 32768
                End If
            End If

            ' Unless reinforced signals are shown on the signal's own bar, the field under mask
            ' 1536 is remapped: 512 becomes 16384 and 1024 becomes 32768. For example, an nSig of
            ' 512 gives 512 And 1536 = 512, which yields 16384.
            If mbShowReinforcedSignals = False Or nSigRec > anRec(nSigRecIndex) Then
                'Check to see if it is an old version enum that needs to be converted to the new signal values
                If (nSig And 1536) = 512 Then
                    nSig = 16384
                ElseIf (nSig And 1536) = 1024 Then
                    nSig = 32768
                End If
            End If
        End If

        ProcessSignal = nSig
    End Function


    ''' <summary>
    ''' Expects anRec in ascending order. Returns the index of an exact match, or else the index
    ''' just before the first greater record. It returns -1 when the first record is already greater
    ''' or when every record is smaller. For example, with {3,7,12}, 9 gives 1, 7 gives 1, 2 gives
    ''' -1 and 15 gives -1.
    ''' </summary>
    Private Function FindRecordInSignalArray(ByVal nSigRec As Long, ByRef anRec() As Integer) As Integer
        Dim nI As Integer
        'Rather than search for the signal on the current bar, let's use the enum
        For nI = 0 To UBound(anRec)
            If anRec(nI) > nSigRec Then FindRecordInSignalArray = nI - 1 : Exit Function
            If anRec(nI) = nSigRec Then FindRecordInSignalArray = nI : Exit Function
        Next nI
        FindRecordInSignalArray = -1
    End Function
#End Region

End Class
