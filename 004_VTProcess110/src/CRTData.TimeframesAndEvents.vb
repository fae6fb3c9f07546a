' Keeps a growing array of per-period records (maryPCS, with mnPCCount slots in use), each holding
' a CDP data container and a trade-period reference, and feeds streaming events into them.
' PCRecord finds or appends a record, and a new one gets its container built through InitializeDP
' and SetProfitData; PCRecordIndex and PCLoaded search the same array. OnSymbolError,
' OnMultiFieldChange, OnFieldChange and OnDataChange take symbol errors, tick updates and bar
' history. Tick updates go through ProcessTicks and out to mcolNotifyTicks listeners, while bar
' history updates the matching records before notifying. The mcolNotify object is the lock taken
' around both notifier loops.
#Region "imports"

Imports System.Runtime.InteropServices
Imports System.Threading
Imports ZenveLor
Imports VelnoMex
Imports VTVotingEngine110
Imports ZenveLor.modMain
Imports ZenveLor.modOTError
Imports VelnoMex.modOS
Imports VelnoMex.modUtility
Imports VelnoMex.modUtilityMain
Imports ZenveLor.modConstants

#End Region 'imports

Partial Public Class CRTData
    Implements IOTRTData
    Implements IOTDataNotify

#Region "Member Variables"

#End Region 'Member Variables

#Region "Properties"

#End Region 'Properties

#Region "Methods"

#Region "Members"


    ''' <summary>
    ''' Returns the index of the record whose period Key matches, replacing its MinRecs when the
    ''' caller passes a positive value; otherwise it appends a new record and returns its index. For
    ''' example, with 3 records and no match the new record goes in slot 3 and mnPCCount becomes 4.
    ''' </summary>
    Private Function PCRecord(oPeriod As CPeriod) As Integer
        Dim nIdx As Integer
        Dim nRetIdx As Integer

        For nIdx = 0 To mnPCCount - 1
            If oPeriod.Key = maryPCS(nIdx).oPeriod.Key Then
                PCRecord = nIdx
                If oPeriod.MinRecs > 0 Then
                    maryPCS(nIdx).MinRecs = oPeriod.MinRecs
                End If
                Exit Function
            End If
        Next nIdx

        ' The array may be larger than the count in use, so it grows only when full and then by a
        ' single slot: with mnPCCount 3 and UBound 2, ReDim Preserve makes the bounds 0 to 3.
        If mnPCCount > UBound(maryPCS) Then
            ReDim Preserve maryPCS(mnPCCount)
        End If
        nRetIdx = mnPCCount
        mnPCCount += 1
        With maryPCS(nRetIdx)
            ' The record keeps its own CPeriod built from the argument rather than the caller's
            ' instance.
            .oPeriod = New CPeriod(oPeriod)
            ' A MinRecs of zero or less falls back to 350 records.
            .MinRecs = IIf(oPeriod.MinRecs > 0, oPeriod.MinRecs, 350)
            ' Periodicities with history start as pending and outdated until bar data arrives; the
            ' others count as loaded at once, so nothing waits on them.
            If HaveHistory(maryPCS(nRetIdx).oPeriod.Periodicity) Then
                .DataLoadIsPending = True
                .InitialDataLoaded = False
                .DataOutdated = True
            Else
                .DataLoadIsPending = False
                .InitialDataLoaded = True
                .DataOutdated = False
            End If

            ' 1/1/1900 marks "never saved" and "never requested", and Date.MinValue marks that no
            ' tick has been notified yet.
            .dLastSaved = #1/1/1900#
            .dStartDateRequested = #1/1/1900#
            .dLastTickNotified = Date.MinValue

            .oDP = New CDP
            ' InitializeDP builds its own trade-period reference for the container by the same
            ' three-way rule used below for oTradePeriodPC.
            InitializeDP(.oDP, .oPeriod)

            ' Tick-based periods use 1-minute bars as the base, calculated time-based periods use
            ' their base periodicity as both period and base, and others use their period with its
            ' base. The all-sessions exchange is used only when mbAllSessions is set and the
            ' relevant periodicity is below daily.
            If .oPeriod.BasePeriodicity = enuPeriodicity.enuPeriodTicks Then
                .oTradePeriodPC = goTradePeriodMgr.GetReferenceEx(msSymbol, msCountry, TIIf(mbAllSessions AndAlso .oPeriod.Periodicity < enuPeriodicity.enuPeriodDaily, msExchangeAll, msExchange), oPeriod.Periodicity, oPeriod.Compression, enuPeriodicity.enuPeriodMinutes, 1, enuNSTimeZone.enuTZSystem, 0, enuPeriodicity.enuPeriodInvalid, False, Nothing)
            ElseIf oPeriod.Calculated AndAlso oPeriod.TimeBased Then
                .oTradePeriodPC = goTradePeriodMgr.GetReferenceEx(msSymbol, msCountry, TIIf(mbAllSessions AndAlso .oPeriod.BasePeriodicity < enuPeriodicity.enuPeriodDaily, msExchangeAll, msExchange), oPeriod.BasePeriodicity, oPeriod.BaseCompression, oPeriod.BasePeriodicity, oPeriod.BaseCompression, enuNSTimeZone.enuTZSystem, 0, enuPeriodicity.enuPeriodInvalid, False, Nothing)
            Else
                .oTradePeriodPC = goTradePeriodMgr.GetReferenceEx(msSymbol, msCountry, TIIf(mbAllSessions AndAlso .oPeriod.Periodicity < enuPeriodicity.enuPeriodDaily, msExchangeAll, msExchange), oPeriod.Periodicity, oPeriod.Compression, oPeriod.BasePeriodicity, oPeriod.BaseCompression, enuNSTimeZone.enuTZSystem, 0, enuPeriodicity.enuPeriodInvalid, False, Nothing)
            End If
        End With
        PCRecord = nRetIdx
    End Function

    ''' <summary>
    ''' Linear search that matches on periodicity and compression only, not the full Key; returns
    ''' the first match or -1 when none is found.
    ''' </summary>
    Private Function PCRecordIndex(nPeriodicity As enuPeriodicity, nCompression As Short) As Integer
        Dim nIdx As Integer

        For nIdx = 0 To mnPCCount - 1
            If nPeriodicity = maryPCS(nIdx).oPeriod.Periodicity And nCompression = maryPCS(nIdx).oPeriod.Compression Then
                PCRecordIndex = nIdx
                Exit Function
            End If
        Next nIdx

        PCRecordIndex = -1
    End Function

    ''' <summary>
    ''' Unlike PCRecordIndex, this compares the whole period Key, so two records that share
    ''' periodicity and compression but differ elsewhere in the Key are told apart.
    ''' </summary>
    Friend Function PCLoaded(oPeriod As CPeriod) As Boolean
        Dim nIdx As Integer

        For nIdx = 0 To mnPCCount - 1
            If maryPCS(nIdx).oPeriod.Key() = oPeriod.Key() Then
                Return True
            End If
        Next nIdx
        Return False
    End Function

    ''' <summary>
    ''' Builds a CDP for one period. It reads symbol details, attaches COT and seasonality data for
    ''' futures and options, builds a trade-period reference, then adds profit and option data and
    ''' queues LoadAtTime on the thread pool. With no Catch, an exception goes to the caller, and
    ''' the Finally still disposes oSym.
    ''' </summary>
    Private Sub InitializeDP(oDP As CDP, oPeriod As CPeriod)
        Dim oSym As INSSymbol = New CSymbol
        Dim fTickSize As Double
        Dim oCOT As CCOTCommodityData
        Dim oDPMgr As IOTDPMgr
        Dim oSeasonality As CSeasonalityData

        Dim tp As INSTradePeriodPC

        Try
            oSym.Initialize(msSymbol, msCountry, msExchange, mnSymbolType, "CRTData.InitializeDP")

            ' The tick size is read only for option and future symbols; for any other type
            ' fTickSize stays 0 when passed to oDP.Initialize.
            If (mnSymbolType = enuSymbolType.enuSymbolTypeOption Or _
                mnSymbolType = enuSymbolType.enuSymbolTypeFuture Or _
                mnSymbolType = enuSymbolType.enuSymbolTypeOption Or _
                mnSymbolType = enuSymbolType.enuSymbolTypeFuture) Then
                fTickSize = oSym.TickSize
            End If

            'if streaming exchange all sessions and there is a composite exchange in symbols
            If (StrComp(msExchangeAll, oSym.ExchangeAll, CompareMethod.Text) <> 0) Then
                msExchangeAll = oSym.ExchangeAll
            End If

            If (msExchangeAll Is Nothing OrElse msExchangeAll.Length = 0) Then
                msExchangeAll = msExchange
            End If

            ' These are object-level fields, so each period initialized for the symbol writes them
            ' again.
            mdEarningsDate = oSym.EarningsDate
            mfConsensusEstimate = oSym.ConsensusEstimate

            ' Only futures and options get COT and seasonality data; every other symbol type
            ' passes Nothing for both.
            If mnSymbolType = enuSymbolType.enuSymbolTypeFuture Or _
                mnSymbolType = enuSymbolType.enuSymbolTypeOption Then

                oCOT = goCOTData.Item(oSym.Commodity, True)
                oSeasonality = goSeasonality.Item(oSym.Commodity, True)
            Else
                oCOT = Nothing
                oSeasonality = Nothing
            End If

            oDPMgr = New CDPMgr

            If oPeriod.BasePeriodicity = enuPeriodicity.enuPeriodTicks Then
                tp = goTradePeriodMgr.GetReferenceEx(msSymbol, msCountry, TIIf(mbAllSessions AndAlso oPeriod.Periodicity < enuPeriodicity.enuPeriodDaily, msExchangeAll, msExchange), oPeriod.Periodicity, oPeriod.Compression, enuPeriodicity.enuPeriodMinutes, 1, enuNSTimeZone.enuTZSystem, 0, enuPeriodicity.enuPeriodInvalid, False, Nothing)
            ElseIf oPeriod.Calculated AndAlso oPeriod.TimeBased Then
                tp = goTradePeriodMgr.GetReferenceEx(msSymbol, msCountry, TIIf(mbAllSessions AndAlso oPeriod.BasePeriodicity < enuPeriodicity.enuPeriodDaily, msExchangeAll, msExchange), oPeriod.BasePeriodicity, oPeriod.BaseCompression, oPeriod.BasePeriodicity, oPeriod.BaseCompression, enuNSTimeZone.enuTZSystem, 0, enuPeriodicity.enuPeriodInvalid, False, Nothing)
            Else
                tp = goTradePeriodMgr.GetReferenceEx(msSymbol, msCountry, TIIf(mbAllSessions AndAlso oPeriod.Periodicity < enuPeriodicity.enuPeriodDaily, msExchangeAll, msExchange), oPeriod.Periodicity, oPeriod.Compression, oPeriod.BasePeriodicity, oPeriod.BaseCompression, enuNSTimeZone.enuTZSystem, 0, enuPeriodicity.enuPeriodInvalid, False, Nothing)
            End If

            oDP.Initialize(msSymbol, msCountry, msExchange, mnSymbolType, fTickSize, oPeriod, tp, oDPMgr, oCOT, oSeasonality, True)

            ' The already open symbol is passed so SetProfitData does not fetch and dispose a
            ' second one.
            Call SetProfitData(oDP, oSym)

            ' Any option data already on the container is released through the options manager
            ' before a new one is loaded, so the container never holds two.
            If oDP.OptionData IsNot Nothing Then
                goGlobals.goOptionsDataManager.UnloadOptionable(oDP.OptionData)
                oDP.OptionData = Nothing
            End If
            oDP.OptionData = goGlobals.goOptionsDataManager.LoadOptionable(msSymbol, msCountry, msExchange, mnSymbolType)
        Finally
            oSym.Dispose()
        End Try

        'Fire and forget - put off as an unimportant task because GetAtTime can be slow
        Call ThreadPool.QueueUserWorkItem(New WaitCallback(Sub() Call LoadAtTime(oDP)))

        ' These are set after the work item is queued, so LoadAtTime may start before Group and
        ' Name are assigned.
        oDP.Group = msGroup
        oDP.Name = msName

    End Sub

    ''' <summary>
    ''' When no symbol is given, one is fetched from a CDPMgr and disposed in the Finally; a symbol
    ''' passed in is left for the caller to dispose. ProfitData is assigned only if
    ''' oPD.SetProfitData returns without throwing.
    ''' </summary>
    Private Sub SetProfitData(oDP As CDP, oSymbol As INSSymbol)
        Dim bDisposeSymbol As Boolean
        Dim oDPMgr As IOTDPMgr = New CDPMgr

        If oSymbol Is Nothing Then
            oSymbol = oDPMgr.GetSymbolObject(oDP)
            bDisposeSymbol = True
        End If

        Try
            Dim oPD As New CProfitData

            oPD.SetProfitData(oSymbol, oDP)

            oDP.ProfitData = oPD
        Finally
            If bDisposeSymbol Then
                oSymbol.Dispose()
            End If
        End Try
    End Sub

#End Region 'Members

#Region "Events"

    ''' <summary>
    ''' Reacts only to the intraday-range and invalid-symbol codes and ignores other codes. It flags
    ''' the symbol as bad and marks every record as requested. Each record that was still waiting
    ''' for its first load gets one NetChange notification to every listener, so those listeners
    ''' stop waiting. Exceptions are caught only when FilterNativeException accepts them.
    ''' </summary>
    Public Sub OnSymbolError(nErrCode As enuErrorCode)
        Dim nPC As Integer
        Dim oNotifier As IOTDataNotify
        Dim sOSTracerMessage As String = String.Empty

        Try
            If nErrCode = enuErrorCode.IntraDayDataUnavailableForSpecifiedTimeRange Or _
                nErrCode = enuErrorCode.enuErrorInvalidSymbol Then

                mbBadSymbol = True

                For nPC = 0 To mnPCCount - 1
                    ' Marking every record as requested as well as clearing its pending flag keeps
                    ' the bad symbol's records from waiting on data again.
                    maryPCS(nPC).bDataRequested = True

                    'if we were expecting data when we created, then
                    ' just throw out the request
                    If maryPCS(nPC).DataLoadIsPending Then
                        maryPCS(nPC).DataLoadIsPending = False
                        'notify that the problem symbol has returned a symol error
                        ' set the data load is pending to false so we can switch datacaches
                        ' this notification is more important than notifying of the return
                        ' of data representing the period we want
                        ' yes .. I know that this is a ultimately wrong way to do this
                        ' but we are switching pieces under the hood

                        SyncLock mcolNotify
                            For Each oNotifier In mcolNotify
                                If oNotifier IsNot Nothing Then
                                    oNotifier.NotifyChange(Me, enuDataChangedType.NetChange, maryPCS(nPC).oPeriod.Periodicity, maryPCS(nPC).oPeriod.Compression)
                                End If
                            Next oNotifier
                        End SyncLock

                    End If
                    ' shut it down
                    maryPCS(nPC).DataLoadIsPending = False
                Next nPC
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sOSTracerMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOSTracerMessage, False)
        End Try
    End Sub

    ''' <summary>
    ''' Converts a batch of field changes into trade arrays. Each change goes to ProcessTicks with
    ''' the running tick count and shared buffers, and only the last change gets True as the
    ''' final-tick flag. Because bNotify is overwritten on each pass, only the last call's return
    ''' decides whether listeners hear about the batch.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Sub OnMultiFieldChange(lNumFieldChanges As Integer, ByRef pArrFieldChanges() As t_RTFieldChange)
        '******************************************************
        'This routine is only a bridge between the messages from CTool
        'and the tick notification intra this class to the IOTDataNotifyTicks object
        'once we move streaming to COM, ticks should be passed as arrays from the source
        '******************************************************
        Dim nTickNum As Integer 'tick count - not the same as nFieldCount because we might have trade AND price change
        Dim nNumTicks As Integer 'number of ticks in convenience arrays
        ' One slot per field change is the upper bound on trades; with lNumFieldChanges 0 the
        ' arrays are empty, the loop never runs and nothing is notified.
        Dim afTradePrice As Single() = New Single(lNumFieldChanges - 1) {}
        Dim adTradeTime As Date() = New Date(lNumFieldChanges - 1) {}
        Dim bNotify As Boolean
        Dim oTickNotifier As IOTDataNotifyTicks
        Dim sOSTracerMessage As String = String.Empty

        Try
            ' The process event pump runs only while no data load is being waited on.
            If Not mbWaitingOnData Then goProcess.DoEvents(True)

            For nTickNum = 0 To lNumFieldChanges - 1
                With pArrFieldChanges(nTickNum)
                    bNotify = ProcessTicks(.nNumFields, .anFields, .aoValues, .bCorrection, nTickNum = lNumFieldChanges - 1, nNumTicks, afTradePrice, adTradeTime)
                End With
            Next nTickNum

            If nNumTicks > 0 Then
                ' Listeners also hear trades when no period records exist, so raw tick listeners
                ' still get prices without any bar container.
                If bNotify OrElse mnPCCount = 0 Then
                    'adjust array size
                    ReDim Preserve afTradePrice(nNumTicks - 1)
                    ReDim Preserve adTradeTime(nNumTicks - 1)

                    ' The walk over mcolNotifyTicks is guarded by the mcolNotify lock, the same
                    ' one OnSymbolError takes around its notifications.
                    SyncLock mcolNotify
                        For Each oTickNotifier In mcolNotifyTicks
                            If oTickNotifier IsNot Nothing Then
                                oTickNotifier.NotifyTrades(Me, afTradePrice, adTradeTime)
                            End If
                        Next oTickNotifier
                    End SyncLock
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sOSTracerMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOSTracerMessage, False)
        End Try

    End Sub

    ''' <summary>
    ''' Single-update form of OnMultiFieldChange: one-slot buffers, the final-tick flag always True,
    ''' and nTickNum used as the count of trades ProcessTicks recorded.
    ''' </summary>
    Public Sub OnFieldChange(nNumFields As Integer, ByRef narrFields() As enuField, ByRef varrValues() As Object, bCorrection As Boolean)
        '******************************************************
        'This routine is only a bridge between the messages from CTool
        'and the tick notification intra this class to the IOTDataNotifyTicks object
        'once we move streaming to COM, change data should be NUM and values by field 
        '******************************************************
        Dim nTickNum As Integer
        Dim afTradePrice(0) As Single
        Dim adTradeTime(0) As Date
        Dim oTickNotifier As IOTDataNotifyTicks
        Dim sOSTracerMessage As String = String.Empty

        Try
            If Not mbWaitingOnData Then
                goProcess.DoEvents(True)
            End If

            Dim bNotify As Boolean = ProcessTicks(nNumFields, narrFields, varrValues, bCorrection, True, nTickNum, afTradePrice, adTradeTime)
            ' Listeners hear from this path only when the update held a trade.
            If nTickNum > 0 Then
                If bNotify OrElse mnPCCount = 0 Then
                    SyncLock mcolNotify
                        For Each oTickNotifier In mcolNotifyTicks
                            If oTickNotifier IsNot Nothing Then
                                oTickNotifier.NotifyTrades(Me, afTradePrice, adTradeTime)
                            End If
                        Next oTickNotifier
                    End SyncLock
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sOSTracerMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOSTracerMessage, False)
        End Try

    End Sub

    ''' <summary>
    ''' Merges a block of bars into every record, other than tick-based ones, whose own period or
    ''' base period matches the incoming data. Calculated records are rebuilt from their full base
    ''' buffer. After each merge the record is saved when more than one bar was built, net change is
    ''' updated, and listeners are notified. Updates are dropped when AllowRequestData rejects the
    ''' periodicity or when bCorrection is set.
    ''' </summary>
    Public Sub OnDataChange(nPeriodicity As enuPeriodicity, nCompression As Short, nNumRecs As Integer, ByRef adDateTime() As Date, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, bEndOfData As Boolean, bCorrection As Boolean)
        Dim nIdx As Integer
        Dim nEquityType As Integer
        Dim nBasePeriodicity As enuPeriodicity
        Dim nBaseCompression As Short
        Dim nNumBuiltRecs As Integer
        Dim nNumModifiedRecs As Integer

        Dim sOSTracerMessage As String = String.Empty

        Try
            If Not mbWaitingOnData Then
                goProcess.DoEvents(True)
            End If

            If Not AllowRequestData(nPeriodicity) Then
                Exit Sub
            End If

            If bCorrection Then
                Exit Sub
            End If

            For nIdx = 0 To mnPCCount - 1
                ' Records built on ticks are skipped by this bar path.
                If maryPCS(nIdx).oPeriod.BasePeriodicity <> enuPeriodicity.enuPeriodTicks Then
                    nBasePeriodicity = maryPCS(nIdx).oPeriod.BasePeriodicity
                    nBaseCompression = maryPCS(nIdx).oPeriod.BaseCompression

                    ' A record matches its own period or its base, so a calculated 5-minute record
                    ' built on 1-minute bars also takes incoming 1-minute data.
                    If (nPeriodicity = maryPCS(nIdx).oPeriod.Periodicity And nCompression = maryPCS(nIdx).oPeriod.Compression) Or _
                        (nPeriodicity = nBasePeriodicity And nCompression = nBaseCompression) Then

                        If maryPCS(nIdx).oPeriod.Calculated Then
                            Dim oBP As CNSDPBase = DPObject(nBasePeriodicity, nBaseCompression)

                            If oBP IsNot Nothing AndAlso oBP.NumRec > 0 Then
                                ' The ByRef parameters are replaced with the full base buffer, so
                                ' the caller and any later record in this loop see the substituted
                                ' count and arrays rather than the original block.
                                nNumRecs = oBP.NumRec
                                adDateTime = oBP.ArrDate()
                                afOpen = oBP.ArrOpen()
                                afHigh = oBP.ArrHigh()
                                afLow = oBP.ArrLow()
                                afClose = oBP.ArrClose()
                                afVolume = oBP.ArrVolume()
                                afOpenInt = oBP.ArrOpenInt

                                'most of the time we need to clear our bars because we are going to recalculate the whole buffer
                                'ONE EXCEPTION - we are not saving calculated data (for performance reasons) so do not recalculate
                                maryPCS(nIdx).oDP.SetNumRec(0)
                            End If
                        End If

                        ' ValidateDP gets the first incoming date, so an empty block skips the
                        ' merge, the save and the bDataSavedUpToDate update for this record.
                        If nNumRecs > 0 Then
                            'What are we going to do with our latest bar?
                            nEquityType = ValidateDP(nIdx, nNumRecs, adDateTime(0))

                            AdjustDPDataWithPriceModifier(False, 0, nNumRecs, afOpen, afHigh, afLow, afClose)

                            nNumBuiltRecs = UpdateDPWithBars(nIdx, nNumRecs, nEquityType, Date.MaxValue, adDateTime, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt)

                            With maryPCS(nIdx)
                                ' A save happens only when more than one bar was built and the
                                ' period is time-based; a single-bar update leaves
                                ' bDataSavedUpToDate False.
                                If nNumBuiltRecs > 1 Then
                                    If .oPeriod.TimeBased Then
                                        Call SaveDP(.oDP, .oPeriod.Periodicity, .oPeriod.Compression, .MinRecs, .dStartDateRequested)
                                    End If

                                    .bDataSavedUpToDate = True
                                Else
                                    .bDataSavedUpToDate = False
                                End If
                            End With
                        End If

                        ' The first merge above uses Date.MaxValue as its cutoff; with a fixed
                        ' market date the bars are merged again with OT_Now as the cutoff.
                        If goProfile IsNot Nothing AndAlso goProfile.FixedMarketDate Then
                            'we are set to a fixed market date OTE setting ... keep updated
                            nNumBuiltRecs = UpdateDPWithBars(nIdx, nNumRecs, nEquityType, goGlobals.OT_Now(), adDateTime, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt)
                        End If

                        ' Net change is recalculated only when a 1-day record exists to take it
                        ' from.
                        If PCRecordIndex(enuPeriodicity.enuPeriodDaily, 1) >= 0 Then
                            CUtility.CalculateNetChange(GetNetChangeDP, -1, mfFieldNet, mfFieldNetPct)
                        End If

                        ' And binds tighter than Or, so this reads (records arrived And built
                        ' count not negative) Or end of data; an end-of-data call with zero
                        ' records still notifies.
                        If nNumRecs > 0 And nNumBuiltRecs >= 0 Or bEndOfData Then
                            NotifyForHistoricalUpdates(nIdx, bEndOfData)
                        End If
                    End If
                End If
            Next nIdx
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sOSTracerMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOSTracerMessage, False)
        End Try

    End Sub

#End Region 'Events

#End Region 'Methods

#Region "innerclasses"

#End Region 'innerclasses

#Region "ISupportsErrorInfoImpl"


#End Region 'ISupportsErrorInfoImpl

    ''' <summary>
    ''' Flags a streamed price as bad only when a nonzero stored value exists, the tick is within 5
    ''' minutes of the last trade time, and the change is more than 10% of the stored value. For
    ''' example, stored 100 and streamed 111 differ by 11, above 10, so the tick is bad, while 109
    ''' passes.
    ''' </summary>
    Private Function IsBadTick(dTimestamp As Date, fOrigValue As Double, fNewValue As Double, nField As enuField) As Boolean
        Dim sTracer As String = ""

        If (fOrigValue = 0) Then    'any value is valid to replace the original
            Return False
        End If

        ' A default trade time means no trade has been seen, so the time test is skipped.
        ' Otherwise a tick at least 5 minutes after it is accepted however far the price moved: a
        ' last trade at 10:00 and a tick at 10:06 always pass.
        If (mdFieldTradeTime <> Nothing AndAlso dTimestamp.Subtract(mdFieldTradeTime).TotalMinutes >= 5) Then
            Return False    'if the streaming time is more than 5 minutes ahead, then consider it a valid tick
        End If

        If Math.Abs(fOrigValue - fNewValue) > (fOrigValue * 0.1) Then    'percent difference
            sTracer = Now.ToString & " - Bad tick received for "

            Select Case nField
                Case enuField.enuFieldOpen
                    sTracer &= "Open - "
                Case enuField.enuFieldHigh
                    sTracer &= "High - "
                Case enuField.enuFieldLow
                    sTracer &= "Low - "
                Case enuField.enuFieldLast
                    sTracer &= "Last Price - "
                Case enuField.enuFieldClose
                    sTracer &= "Close Price - "
                Case Else
                    sTracer &= "Unknown {" & nField.ToString & "} - "
            End Select

            sTracer &= "Original Timestamp - " & mdFieldTradeTime.ToString
            sTracer &= ", Original Value - " & fOrigValue.ToString
            sTracer &= ", Streamed Timestamp - " & dTimestamp.ToString
            sTracer &= ", Streamed Value - " & fNewValue.ToString

            Return True
        End If

        Return False
    End Function

End Class
