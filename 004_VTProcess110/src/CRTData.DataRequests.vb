' Requests and tracks bar data for one symbol across its periodicity/compression slots held in
' maryPCS, of which the first mnPCCount are walked. StartRT and RequestMissingData feed each slot
' to RequestIntradayDataByIndex, which works out a start and end date from the slot's trade
' period. It then either queues a request through goOTProcessCallback.CmdRequestAddDataItem or,
' when no request is needed, fires the historical-update notification at once.
' RequestAllMissingData loads and requests the chosen slots and can block, polling the slots'
' DataLoadIsPending flags until they clear, time runs out, or the user cancels or exits. Every
' public method logs exceptions accepted by FilterNativeException, while LoadDataByIndex rethrows
' them wrapped in CException.
Option Explicit On

Imports System.Globalization.CultureInfo
Imports ZenveLor.modOTError
Imports VelnoMex.modUtilityMain
Imports VelnoMex

Imports Microsoft.VisualBasic
Imports System.Security
Imports System.Runtime.InteropServices

Imports ZenveLor.modMain
Imports ZenveLor.modLocalize

Imports ZenveLor
Imports VTVotingEngine110.modOrderTicket
Imports VTExchangeMgr110
Partial Public Class CRTData ' do not change GUID, as it impacts VTGateway itf for strategies over gateway
    Implements IOTRTData, IOTDataNotify

#Region "Public Methods"

    ''' <summary>
    ''' An EodDataSet has no data of its own here, so starting it enables and starts each child in
    ''' mcolRTData with the same flag. Any other symbol proceeds only for a native data source.
    ''' RequestIntradayDataByIndex does nothing while mnHandle is still 0, so requests only go out
    ''' once the handle has been set.
    ''' </summary>
    Public Sub StartRT(ByVal bRequestData As Boolean)

        Dim sExcInfo As String = String.Empty
        Dim eSTP As enuSymbolTestPriority
        Dim oRD As CRTData

        Try

            If mnSymbolType = enuSymbolType.EodDataSet Then

                'starting an EODDS expands the DS
                For Each oRD In mcolRTData.Values
                    oRD.Enabled = True
                    oRD.StartRT(bRequestData)
                Next

            Else

                If mbNativeDataSource = False Then Exit Sub

                If mnHandle = 0& Then
                    'add our handle
                    eSTP = IIf((HasUIReferences = False) And mnEventsPriority = enuEventPriority.enuPriorityNone, enuSymbolTestPriority.enuPriorityBulk, enuSymbolTestPriority.enuPriorityChart)

                    ' An open-handle command carries no data range, so the periodicity,
                    ' compression, dates and record count are passed as invalid, -1 or minimum
                    ' values.
                    goOTProcessCallback.CmdRequestAddDataItem(enuCommandId.enuOpenHandle, Me, enuPeriodicity.enuPeriodInvalid, -1, Date.MinValue, Date.MinValue,
                                                              -1, eSTP, enuProcessRequire.None, False, False)
                End If

                'request initial data if needed
                If bRequestData Then
                    ' False means only slots whose bDataRequested is still False are requested, so
                    ' calling StartRT again does not re-request slots already asked for.
                    Me.RequestMissingData(False)
                End If

            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExcInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExcInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' get bars for both DPs
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RequestMissingData(ByVal bForce As Boolean)

        Dim sExcInfo As String = String.Empty

        Try

            ' Once a symbol is flagged bad, no slot is requested and no flags change.
            If mbBadSymbol Then Exit Sub

            Dim i As Integer
            For i = 0 To mnPCCount - 1
                ' With bForce every slot is requested again. Without it, a slot is skipped once
                ' bDataRequested is set, either by a real request or by the immediate-notification
                ' path.
                If bForce Or maryPCS(i).bDataRequested = False Then
                    RequestIntradayDataByIndex(i)
                End If
            Next

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExcInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExcInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' bDaily and bIntraday select which slots take part. With both False, nothing is loaded or
    ''' requested, and any wait loop ends on its first pass because no slot is checked.
    ''' </summary>
    Public Sub RequestAllMissingData(ByVal bWaitComplete As Boolean, ByVal nTimeout As Integer, ByVal bDaily As Boolean, ByVal bIntraday As Boolean) Implements IOTRTData.RequestAllMissingData
        'called after IOTMain.DoDataRequest()
        Dim nStartTime As Date
        Dim bEnabledPrev As Boolean
        Dim bPausedPrev As Boolean
        Dim bRequestsdone As Boolean
        Dim i As Integer

        Dim sExcInfo As String = String.Empty

        Try

            ' The connection check applies only in RT mode. EOD servers are used without it, and
            ' an unconnected RT server makes the call return silently.
            If goDataServer.EOD = False Then
                'RT
                If goDataServer.RTConnected() = False Then Exit Sub
            End If

            ' A blocking wait is refused while the data server reports it is inside an event.
            ' Non-waiting calls still go ahead.
            If bWaitComplete And goDataServer.InEvent Then
                Log(msSymbol & ": Request data ignored (in data event).")
                Exit Sub
            End If

            ' The server's Enabled and Paused states are forced on and unpaused for the duration.
            ' The saved values are put back in the Finally block, even on timeout or exception.
            bEnabledPrev = goDataServer.Enabled
            bPausedPrev = goDataServer.Paused
            goDataServer.Enabled = True
            Call goDataServer.Pause(False)

            If bWaitComplete Then
                'turn on the cancel button
                goProcess.ProcessIsCancelable = True
                goProcess.ProcessIsDone = False   'UI showing
            End If

            ' mbWaitingOnData stays True from here until the Finally block resets it.
            mbWaitingOnData = True

            Try

                ' Unlike StartRT, which queues an open-handle command, the handle is opened
                ' directly through goDataServer. This lets the requests below pass the mnHandle
                ' check in RequestIntradayDataByIndex.
                If mnHandle = 0 Then
                    'for p'f setup (immediate), open data handler and request default data
                    goDataServer.OpenHandle(Me, msSymbol, msCountry, msExchange, mnSymbolType, "CRTData.RequestAllMissingData")
                End If

                'request indicator data
                For i = 0 To mnPCCount - 1

                    ' For example, with bDaily True and bIntraday False, a 5-minute slot is
                    ' skipped and a daily slot goes on to be loaded and requested.
                    If Not ((bIntraday AndAlso CPeriod.IsIntradayPeriodicity(maryPCS(i).oPeriod.Periodicity)) OrElse
                            (bDaily AndAlso Not CPeriod.IsIntradayPeriodicity(maryPCS(i).oPeriod.Periodicity))) Then
                        Continue For
                    End If

                    ' LoadDataByIndex only fills a slot whose data object exists and is empty. The
                    ' request that follows then decides from the loaded records how much more to
                    ' ask for.
                    LoadDataByIndex(i, False, True)
                    RequestIntradayDataByIndex(i)

                Next

                If bWaitComplete Then
                    If nTimeout <= 0 Then
                        ' A non-positive timeout becomes twice the server timeout, but never less
                        ' than 180 seconds. A server timeout of 60 gives max(180, 120) = 180; a
                        ' server timeout of 120 gives 240.
                        nTimeout = Math.Max(180, 2 * goDataServer.Timeout)    'wait up to 2x server timeout
                    End If

                    goProcess.ProcessMajor = TL("%1: Downloading data...", msSymbol)
                    nStartTime = Date.Now

                    ' The polling loop runs only when DataOutdated reports True. Otherwise only
                    ' the elapsed time is logged.
                    If DataOutdated Then

                        Do Until (bRequestsdone _
                        OrElse goGlobals.gbExit _
                        OrElse goProcess.ProcessIsCanceled)

                            If mbBadSymbol Then Exit Do   'remove this symbol from dependencies in EODHDev

                            ' On an EOD profile a timeout throws instead of giving up quietly. The
                            ' Finally block still restores the server state before the exception
                            ' reaches the outer handler.
                            If Date.Now.Subtract(nStartTime).TotalSeconds > nTimeout Then
                                If goProfile IsNot Nothing AndAlso goProfile.IsEODProfile Then
                                    Throw New ApplicationException("Data download timeout.")
                                Else
                                    Exit Do
                                End If
                            End If

                            ' Done is assumed until a selected slot is found still pending. Slots
                            ' filtered out by bDaily and bIntraday are never waited on.
                            bRequestsdone = True

                            For i = 0 To mnPCCount - 1

                                If mbBadSymbol Then Exit For 'remove this symbol from dependencies in EODHDev

                                If Not ((bIntraday AndAlso CPeriod.IsIntradayPeriodicity(maryPCS(i).oPeriod.Periodicity)) OrElse
                                        (bDaily AndAlso Not CPeriod.IsIntradayPeriodicity(maryPCS(i).oPeriod.Periodicity))) Then
                                    Continue For
                                End If

                                If mbBadSymbol = False Then
                                    If maryPCS(i).DataLoadIsPending Then
                                        bRequestsdone = False
                                        Exit For
                                    End If
                                End If
                            Next

                            ' Yields to goProcess between polls. The loop is a busy wait that ends
                            ' only when pending flags change, the timeout passes, or gbExit or
                            ' cancel is set.
                            Call goProcess.DoEvents(True)

                        Loop

                    End If

                    Log(String.Format("{0}: Downloading RT data took {1}", msSymbol, Now().Subtract(nStartTime).ToString))

                End If

                '---------------------------------------------------------------------------

            Finally

                ' Clears the UI busy state set above before the server state is restored.
                If bWaitComplete Then goProcess.ProcessIsDone = True 'UI not showing
                goDataServer.Enabled = bEnabledPrev
                goDataServer.Pause(bPausedPrev)
                mbWaitingOnData = False

            End Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExcInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExcInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' The caller fixes the start date instead of deriving it from MinRecs. The slot is found
    ''' through PCRecord for the periodicity and compression, and the end date is always derived
    ''' from DataNow.
    ''' </summary>
    Public Sub RequestMissingDataEx(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dStartDate As Date)
        Dim sExcInfo As String = String.Empty

        Try

            If mbBadSymbol Then Exit Sub

            If AllowRequestData(nPeriodicity) = False Then Exit Sub

            Dim nIndex As Integer

            Dim nBasePeriodicity As enuPeriodicity
            Dim nBaseCompression As Short
            Dim oTradePeriod As INSTradePeriodPC
            Dim eSTP As enuSymbolTestPriority

            nIndex = PCRecord(nPeriodicity, nCompression)

            With maryPCS(nIndex)

                .bDataSavedUpToDate = True

                ' A slot with no base periodicity is requested as 1-minute bars.
                If .oPeriod.BasePeriodicity = enuPeriodicity.enuPeriodInvalid Then
                    nBasePeriodicity = enuPeriodicity.enuPeriodMinutes
                    nBaseCompression = 1
                Else
                    nBasePeriodicity = .oPeriod.BasePeriodicity
                    nBaseCompression = .oPeriod.BaseCompression
                End If
                .dStartDate = dStartDate
                .dStartDateRequested = dStartDate

                If .oPeriod.TimeBased Then
                    ' A time-based slot uses its own trade period. Minute slots end at the raw
                    ' DataNow time, and other slots end at the trade date that DataNow falls in.
                    .dEndDate = IIf(.oPeriod.Periodicity = enuPeriodicity.enuPeriodMinutes, DataNow(), .oTradePeriodPC.MakeTradeDate(DataNow))
                    ' The record count is inclusive of both ends: 9 trade bars between start and
                    ' end gives 10 records requested.
                    .lNumRecsRequested = .oTradePeriodPC.NumTradeBarsBetween(.dStartDate, .dEndDate) + 1
                Else
                    ' A non-time-based slot measures its range with the trade period of its base
                    ' periodicity and compression, fetched for this symbol in the system time
                    ' zone.
                    oTradePeriod = goTradePeriodMgr.GetReference(msSymbol, msCountry, msExchange, nBasePeriodicity, nBaseCompression, enuNSTimeZone.enuTZSystem, Nothing)
                    .dEndDate = IIf(nBasePeriodicity = enuPeriodicity.enuPeriodMinutes, DataNow(), oTradePeriod.MakeTradeDate(DataNow))
                    .lNumRecsRequested = oTradePeriod.NumTradeBarsBetween(.dStartDate, .dEndDate) + 1
                End If
                ' The pending and outdated flags are set before queuing, so a wait loop in
                ' RequestAllMissingData sees this slot as unfinished until they are cleared.
                .DataLoadIsPending = True
                .DataOutdated = True
                .dRequested = goGlobals.OT_Now

            End With

            If mbBadSymbol = False Then

                ' This object is passed to goDataServer.AddTimeOut before the request is queued,
                ' as RequestIntradayDataByIndex also does.
                goDataServer.AddTimeOut(Me)

                If goTraceSwitch.TraceInfo Or goTraceSwitch.TraceVerbose Then
                    TraceInfo("RequestMissingDataEx: " & msSymbol & " " & maryPCS(nIndex).oPeriod.Periodicity & "/" & maryPCS(nIndex).oPeriod.Compression & ", " & Format(maryPCS(nIndex).dStartDate) & "-" & Format(maryPCS(nIndex).dEndDate) & ", " &
                              "Call Stack:" & vbCrLf &
                              New System.Diagnostics.StackTrace().ToString)
                End If

                eSTP = IIf((HasUIReferences = False) And mnEventsPriority = enuEventPriority.enuPriorityNone, enuSymbolTestPriority.enuPriorityBulk, enuSymbolTestPriority.enuPriorityChart)

                ' Queues the request in base periodicity and compression, with the start, end and
                ' count just stored on the slot.
                goOTProcessCallback.CmdRequestAddDataItem(enuCommandId.enuRequestData, Me, nBasePeriodicity, nBaseCompression, maryPCS(nIndex).dStartDate, maryPCS(nIndex).dEndDate,
                                                          maryPCS(nIndex).lNumRecsRequested, eSTP, enuProcessRequire.None, False, False)

            End If

            maryPCS(nIndex).bDataRequested = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExcInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExcInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Loads and requests one slot, then repeats for every child in mcolRTData when this is an
    ''' EodDataSet or a pair trader, enabling each child first.
    ''' </summary>
    Public Sub RequestIntradayDataPCSpecific(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)

        Dim nIndex As Integer
        Dim oSeasonedData As CRTData
        Dim sExcInfo As String = String.Empty

        Try

            nIndex = PCRecord(nPeriodicity, nCompression)
            LoadDataByIndex(nIndex, False, True)
            RequestIntradayDataByIndex(nIndex)

            If mnSymbolType = enuSymbolType.EodDataSet OrElse mbPairTrader Then
                For Each oSeasonedData In mcolRTData.Values
                    oSeasonedData.Enabled = True
                    oSeasonedData.RequestIntradayDataPCSpecific(nPeriodicity, nCompression)
                Next
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExcInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExcInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Linear search by periodicity and compression that returns the first match, or -1 when no
    ''' slot matches.
    ''' </summary>
    Public Function GetPCIndex(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
        Dim sExcInfo As String = String.Empty

        Try

            Dim nIndex As Integer
            For nIndex = 0 To maryPCS.Length - 1
                With maryPCS(nIndex)
                    If .oPeriod.Periodicity = nPeriodicity AndAlso .oPeriod.Compression = nCompression Then
                        Return nIndex
                    End If
                End With
            Next nIndex

            Return -1   'not found

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExcInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExcInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Unlike RequestIntradayDataPCSpecific, this neither loads data nor reaches child symbols, and
    ''' an unknown pair returns silently.
    ''' </summary>
    Public Sub RequestIntradayDataByPC(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)

        Dim nIndex As Integer
        Dim sExcInfo As String = String.Empty

        Try

            nIndex = GetPCIndex(nPeriodicity, nCompression)
            If nIndex < 0 Then Exit Sub
            RequestIntradayDataByIndex(nIndex)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExcInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExcInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Decides whether a slot needs data and from when. The no-request path still notifies
    ''' listeners, so waiters and dependent slots are released either way.
    ''' </summary>
    Private Sub RequestIntradayDataByIndex(ByVal nIndex As Integer)

        Dim bRequestNeeded As Boolean
        Dim dBase As Date
        Dim dStart As Date
        Dim dStartDTTM As Date
        Dim dNow As Date
        Dim dTemp As Date
        Dim dFirstSaved As Date
        Dim nPC As Integer

        Dim nBasePeriodicity As enuPeriodicity
        Dim nBaseCompression As Short        'make 3 if 3 min as we only support "index" style comps now, spplied by user in UI
        Dim oTradePeriod As INSTradePeriodPC
        Dim eSTP As enuSymbolTestPriority

        ' Returns before touching any slot flag, so a slot skipped here keeps whatever pending
        ' state it had.
        If mbBadSymbol Or mbEnabled = False Or mnHandle = 0 Or mbNativeDataSource = False Then Exit Sub

        ' When AllowRequestData refuses, bRequestNeeded stays False. The slot then takes the
        ' not-requested branch below: it is notified and its flags are cleared.
        If AllowRequestData(maryPCS(nIndex).oPeriod.Periodicity) Then

            With maryPCS(nIndex)

                If .oPeriod.BasePeriodicity = enuPeriodicity.enuPeriodInvalid Then
                    nBasePeriodicity = enuPeriodicity.enuPeriodMinutes
                    nBaseCompression = 1
                Else
                    nBasePeriodicity = .oPeriod.BasePeriodicity
                    nBaseCompression = .oPeriod.BaseCompression
                End If
                ' bDataSavedUpToDate is set on every pass that reaches the slot, whether or not a
                ' request follows.
                .bDataSavedUpToDate = True

                dStart = DataNow()
                dNow = dStart

                If .oPeriod.TimeBased Then
                    oTradePeriod = .oTradePeriodPC
                Else
                    oTradePeriod = goTradePeriodMgr.GetReference(msSymbol, msCountry, msExchange, nBasePeriodicity, nBaseCompression, enuNSTimeZone.enuTZSystem, Nothing)
                End If

                ' The end date dBase is DataNow plus 15 minutes for a minute base or when the
                ' slot's trade period has overnight sessions. Otherwise it is the trade date of
                ' DataNow.
                dBase = IIf(nBasePeriodicity = enuPeriodicity.enuPeriodMinutes OrElse .oTradePeriodPC.HasOvernightSessions, dStart.AddMinutes(15), oTradePeriod.MakeTradeDate(dStart))    'had issue at HK close with 16:00 vs. open 1 day in future

                ' An empty slot always requests MinRecs bars back from now. For example, MinRecs
                ' 500 starts the range 500 bars before DataNow.
                If .oDP.NumRec <= 0 Then
                    dStartDTTM = oTradePeriod.DateBarsAfter(dNow, -.MinRecs)
                    .dStartDateRequested = dStartDTTM
                    bRequestNeeded = True
                Else
                    ' A slot that already has records is asked for one bar fewer. If that start is
                    ' earlier than a previously recorded start, more history is needed and a
                    ' request is made.
                    dStartDTTM = oTradePeriod.DateBarsAfter(dNow, -.MinRecs + 1)  'changed from +3 to +1, but extra record needed in NotifyForExtendedHistorical
                    If .dStartDateRequested <> SystemMinDate AndAlso dStartDTTM < .dStartDateRequested Then
                        .dStartDateRequested = dStartDTTM
                        bRequestNeeded = True
                    Else
                        ' Otherwise the new start is only recorded, and the decision rests on how
                        ' current the saved data is.
                        .dStartDateRequested = dStartDTTM

                        'this is used in logging to show why we're not requesting data
                        dTemp = .dStartDateRequested
                        ' dTemp and dFirstSaved are kept only for the trace line written when no
                        ' request is made.
                        dFirstSaved = .oDP.Date(0)    'firstdate

                        If .dLastSaved <> SystemMinDate Then
                            ' When a last-saved date exists, the start moves to the date
                            ' AdjustStartDate derives from the newest record and dLastSaved. A
                            ' request follows only if that start is not after dBase.
                            dStartDTTM = AdjustStartDate(.oDP.Date(.oDP.NumRec - 1), .dLastSaved, oTradePeriod)
                        End If
                        bRequestNeeded = (dStartDTTM <= dBase)
                        .DataLoadIsPending = bRequestNeeded
                    End If
                End If
            End With

        End If

        If bRequestNeeded Then

            If nBasePeriodicity <> enuPeriodicity.enuPeriodMinutes Then
                ' Bases coarser than minutes step back one trade date from the start, so the range
                ' begins one period earlier.
                dStartDTTM = oTradePeriod.PrevTradeDate(dStartDTTM)
            End If

            maryPCS(nIndex).dStartDate = dStartDTTM
            maryPCS(nIndex).dEndDate = dBase
            maryPCS(nIndex).DataLoadIsPending = True
            maryPCS(nIndex).DataOutdated = True
            maryPCS(nIndex).dRequested = goGlobals.OT_Now

            If mbBadSymbol = False Then

                goDataServer.AddTimeOut(Me)

                ' Counted inclusively in the chosen trade period, as in RequestMissingDataEx.
                maryPCS(nIndex).lNumRecsRequested = oTradePeriod.NumTradeBarsBetween(maryPCS(nIndex).dStartDate, maryPCS(nIndex).dEndDate) + 1

                If goTraceSwitch.TraceInfo Or goTraceSwitch.TraceVerbose Then
                    TraceInfo("RequestIntradayDataByIndex: " & msSymbol & " " & maryPCS(nIndex).oPeriod.Periodicity & "/" & maryPCS(nIndex).oPeriod.Compression & ", " & Format(maryPCS(nIndex).dStartDate) & "-" & Format(maryPCS(nIndex).dEndDate) & ", " &
                             "Call Stack:" & vbCrLf &
                             New System.Diagnostics.StackTrace().ToString)
                End If

                eSTP = IIf((HasUIReferences = False) And mnEventsPriority = enuEventPriority.enuPriorityNone, enuSymbolTestPriority.enuPriorityBulk, enuSymbolTestPriority.enuPriorityChart)

                goOTProcessCallback.CmdRequestAddDataItem(enuCommandId.enuRequestData, Me, nBasePeriodicity, nBaseCompression, maryPCS(nIndex).dStartDate, maryPCS(nIndex).dEndDate,
                                                          maryPCS(nIndex).lNumRecsRequested, eSTP, enuProcessRequire.None, False, False)

            End If

            ' The slot is marked requested even if the symbol turned bad in between, so
            ' RequestMissingData without bForce will not retry it.
            maryPCS(nIndex).bDataRequested = True

        Else

            TraceInfo("{0}:{1} {2}/{3}: Data not requested. Now={4}, StartDate={5}, StartDateAdjusted={6}, FirstSavedDate={7}, LastSaved={8}", msExchange, msSymbol, CInt(maryPCS(nIndex).oPeriod.Periodicity), maryPCS(nIndex).oPeriod.Compression, dStart, dTemp, dStartDTTM, dFirstSaved, maryPCS(nIndex).dLastSaved)
            maryPCS(nIndex).bDataRequested = True
            ' NotifyForHistoricalUpdates is called with both flags raised, so the slot looks like
            ' a finished load. Both flags are then cleared so no wait loop treats it as pending.
            maryPCS(nIndex).DataOutdated = True   'needed for the notification
            maryPCS(nIndex).DataLoadIsPending = True  'needed for the notification
            NotifyForHistoricalUpdates(nIndex, True)
            maryPCS(nIndex).DataOutdated = False
            maryPCS(nIndex).DataLoadIsPending = False

            ' Non-time-based slots built on this slot's periodicity and compression as their base
            ' are cleared too. Otherwise RequestAllMissingData would keep waiting on them.
            For nPC = 0 To mnPCCount - 1
                If maryPCS(nPC).oPeriod.TimeBased = False AndAlso maryPCS(nIndex).oPeriod.Periodicity = maryPCS(nPC).oPeriod.BasePeriodicity And maryPCS(nIndex).oPeriod.Compression = maryPCS(nPC).oPeriod.BaseCompression Then
                    maryPCS(nPC).DataOutdated = False
                    maryPCS(nPC).DataLoadIsPending = False
                End If
            Next

        End If

    End Sub

    Public Sub LoadData(ByVal sPath As String, ByVal nSourceIndex As Short)
        Dim sExcInfo As String = String.Empty

        Try

            ' Forwards to the interface implementation so that its exceptions are filtered and
            ' logged here.
            IOTRTData_LoadData(sPath, nSourceIndex)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExcInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExcInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' The attribute stops the JIT from inlining or optimizing this method. The function returns
    ''' False without loading when there is no data object or it already holds records, and True
    ''' after creating data.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
    Private Function LoadDataByIndex(ByVal nIndex As Integer, ByVal bLoadFromLowerTimeframes As Boolean, ByVal bNotify As Boolean) As Boolean

        Dim nLabel As Integer

        Try

            With maryPCS(nIndex)

                nLabel = 1
                If .oDP Is Nothing Then Return False

                If .oDP.NumRec <> 0 Then Return False

                nLabel = 2
                ' Any of these checks failing raises error -3. That error is caught below, logged
                ' with the stage label, and rethrown.
                If (.oPeriod.Compression <= 0) Or (.oPeriod.Periodicity = -100) Or (.MinRecs <= 0) Or (.oTradePeriodPC Is Nothing) Then
                    Err.Raise(-3, "CRTData:LoadDataByIndex", "Invalid Periodicity, Compression, MinRecs or TP.")
                End If

                ' nLabel marks the last stage reached, so the log written before rethrowing shows
                ' where loading failed.
                nLabel = 3
                'if always false for EA we don't get logs for no data on missing strats
                'setup process sends a dataobject with logs to est1 
                If goGlobals.Mode <> enuMode.REMOTE_MODE Then 'For EA we don't want to display this for each aggregation 
                    goProcess.ProcessMajor = TL("%1: Loading data for %2...", msSymbol, .oPeriod.DescriptionTL)
                End If

                nLabel = 4
                ' Daily and longer bases on an EOD profile are built by CreateDP_EOD. Everything
                ' else goes to CreateDP_RT, which is the only path that uses
                ' bLoadFromLowerTimeframes.
                If goWorld.IsEODProfile And (CPeriod.IsIntradayPeriodicity(.oPeriod.BasePeriodicity) = False) Then
                    Call CreateDP_EOD(nIndex, bNotify)
                Else
                    'caIntraday component of RT when live RT and historical data in profile dp's
                    'for EOD components of RT, as well as preloading multiple component strategies, intraday based on EOD
                    Call CreateDP_RT(nIndex, bLoadFromLowerTimeframes, bNotify)
                End If

                ' Set only after a data object was actually created, never on the early False
                ' returns.
                .InitialDataLoaded = True

                Return True

            End With

        Catch ex As Exception

            Log("LoadDataByIndex Label: " & nLabel)

            ' Unlike the public methods, failures here propagate to the caller wrapped in
            ' CException.
            Throw New CException(ex.Message, ex)

        End Try

    End Function

    Public Sub UpdateSymbolPriceData(ByVal oSymbol As INSSymbol)
        Dim nAdjIndex As Integer
        Dim dTradeDate As Date
        Dim oBackAdjDP As IOTDP
        Dim sExcInfo As String = String.Empty

        Try

            ' Runs only while goWorld.ProfileMode is enuInvalid; any other profile mode returns at
            ' once.
            If goWorld.ProfileMode <> enuProfileMode.enuInvalid Then Exit Sub

            'get the data above the base dp
            oBackAdjDP = DPObject(enuPeriodicity.enuPeriodDaily, 1)
            If oBackAdjDP Is Nothing Then Exit Sub

            ' Fills the symbol from the daily bar of the current trade date. With no such record,
            ' the symbol is left untouched.
            dTradeDate = TP(enuPeriodicity.enuPeriodDaily, 1).MakeTradeDate(goGlobals.OT_Now)
            nAdjIndex = oBackAdjDP.FindRecordByDate(dTradeDate)
            If nAdjIndex >= 0 Then
                oSymbol.Initialize(msSymbol, msCountry, msExchange, mnSymbolType, "CRTData.UpdateSymbolPriceData")
                oSymbol.BeginUpdate()

                oSymbol.SetDouble("OPEN", oBackAdjDP.Open(nAdjIndex))
                oSymbol.SetDouble("HIGH", oBackAdjDP.High(nAdjIndex))
                oSymbol.SetDouble("LOW", oBackAdjDP.Low(nAdjIndex))
                oSymbol.SetDouble("CLOSE", oBackAdjDP.Close(nAdjIndex))
                oSymbol.SetDouble("VOLUME", oBackAdjDP.Volume(nAdjIndex))
                ' The previous close comes from the record just before today's. At index 0 there
                ' is none, so both previous-close fields keep their old values.
                If nAdjIndex > 0 Then
                    If oSymbol.FieldExists("RT_PREVCLOSE", enuFieldType.enuFieldTypeDouble) Then oSymbol.SetDouble("RT_PREVCLOSE", oBackAdjDP.Close(nAdjIndex - 1))
                    If oSymbol.FieldExists("PREVCLOSE", enuFieldType.enuFieldTypeDouble) Then oSymbol.SetDouble("PREVCLOSE", oBackAdjDP.Close(nAdjIndex - 1))
                End If
                ' Closes the BeginUpdate bracket opened above; all fields between are set as one
                ' update.
                oSymbol.EndUpdate()

            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExcInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExcInfo, False)
        End Try

    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' This version takes the new parameter sets as PCS only have one PC
    ''' does not add the new PC
    ''' </summary>
    ''' <returns>array index of new PC</returns>
    ''' <remarks></remarks>
    Private Function PCRecord(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
        ' Profile periods are preferred. An unknown pair gets a new CPeriod with a 1-day base, so
        ' the overload PCRecord(CPeriod) always receives a period.
        Dim oPeriod As CPeriod

        oPeriod = CProfile.GetPeriod(nPeriodicity, nCompression)
        If oPeriod Is Nothing Then
            oPeriod = New CPeriod(nPeriodicity, nCompression, enuPeriodicity.enuPeriodDaily, 1, "")    'for calendar adjust
        End If

        Return PCRecord(oPeriod)

    End Function

#End Region

End Class
