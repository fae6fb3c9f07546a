Option Strict Off
Option Explicit On

Imports ZenveLor
Imports VelnoMex
Imports VelnoMex.modUtility.enuDataSource
Imports VelnoMex.CNOptimFunc
Imports ZenveLor.modBase
Imports ZenveLor.enuDataQualifier
Imports VelnoMex.modProgress
Imports VelnoMex.modUtility
Imports VelnoMex.modSignals
Imports VelnoMex.modProfit
Imports ZenveLor.modTradeSystemData
Imports ZenveLor.OTDataPeriodicity
Imports ZenveLor.OTRealTimeMode
Imports ZenveLor.OTSystemDefaultType
Imports VTEditor110.basEnums
Imports VTDataStoreAPI110
Imports VTDataStoreAPI110.CResultsMgr
Imports VTVotingEngineResource110.CVotingEngineResourceLoader

Partial Public Class CVotingSignals
    Inherits ZenveLor.CVotingSignalsBase
    Implements IComparable

    Partial Friend Structure TypeTrack
        Implements IComparable

        ''' <summary>
        ''' Splices the source's signals into this track from nStartRec on. The destination keeps
        ''' its signals before the splice point. The source supplies everything from its first
        ''' usable signal onward. The two ByRef outputs return the source and destination records
        ''' where the splice happened, or -1 when nothing was taken.
        ''' </summary>
        Public Sub Merge(ByVal tSourceTrack As TypeTrack, ByVal nStartRec As Integer, ByVal nEndRec As Integer, _
            ByVal bOverwriteEntireSection As Boolean, ByVal bVoteLine As Boolean, ByRef nSrcStartRec As Integer, ByRef nDstStartRec As Integer)
            Dim nSrcSigCount As Integer
            Dim i As Integer, j As Integer
            Dim nSrcStartSig As Integer
            Dim nLastDstRec As Integer, nDstStartSig As Integer, nSigBefore As Integer

            ' Every index and record here uses -1 for "not found". The later branches test for < 0
            ' and >= 0, so the sentinel must stay negative.
            nSrcStartSig = -1
            nLastDstRec = -1
            nDstStartSig = -1
            nSrcStartRec = -1
            nDstStartRec = -1

            'Merge stats
            If Not tSourceTrack.colDynamicStats Is Nothing Then
                ' Source stats replace target stats that have the same dBTEndDate. colDynamicStats
                ' must already exist on this track whenever the source has stats, or ContainsKey
                ' fails on Nothing.
                For Each tStats As TypeSysStats In tSourceTrack.colDynamicStats.Values
                    If colDynamicStats.ContainsKey(tStats.dBTEndDate) Then colDynamicStats.Remove(tStats.dBTEndDate)
                    colDynamicStats.Add(tStats.dBTEndDate, tStats)
                Next
            End If

            'For the target track or voting line we find the last time some
            'signals occur at position equal or less than the start position
            'rounded to the nearest past bar started  (never ended exits)
            For i = 0 To nNumSignals - 1
                ' Any of these bits marks a record the source must reach before this track's exits
                ' may be cut short. A signal with all 496 bits set pushes that record one bar
                ' later.
                If anSig(i) And 786928 Then
                    nLastDstRec = anRec(i)
                    'We do this to account for daily protections that expire after
                    '2 non-tradable days
                    If (anSig(i) And 496) = 496 Then nLastDstRec += 1
                End If
                If anRec(i) >= nStartRec Then
                    If PureSigSign(anSig(i)) <> enuSigSign.enuNone Then
                        If anSig(i) And 496 Then
                            ' The bits are cleared on the first live signal at or past nStartRec,
                            ' and the following slot is zeroed. If that slot is past the end,
                            ' nDstStartSig is left equal to nNumSignals.
                            anSig(i) = anSig(i) And -6503952
                            nDstStartSig = i + 1
                            If nDstStartSig >= nNumSignals Then Exit For
                            anSig(nDstStartSig) = 0
                        Else
                            nDstStartSig = i
                        End If
                        Exit For
                    End If
                End If
            Next

            'For the source track we find the first forward time (not
            'matter how far after end date) where non-zero signals occur.
            For i = 0 To tSourceTrack.nNumSignals - 1
                If tSourceTrack.anRec(i) >= nStartRec Then
                    If PureSigSign(tSourceTrack.anSig(i)) <> enuSigSign.enuNone Then
                        'Once we found the first signal replace beyond the starting position,
                        'we check to make sure that if there are exit signals in the voting
                        'line or the target track, that these signals are followed by existing
                        'source signals.  In other words, we check to make sure that the source has 
                        'signals starting from which the target or voting line's exit signals should
                        'end, else we do not attempt to exit.  The reason for this, for example, is
                        'that if you force the engine to combine an intraday strategy with daily signals
                        'this would result in erroneous results caused by the extra long signal (with
                        'an implicit or explicit exit) on the source date, while the source system is
                        'inactive in that it generates no signals on the source date (typically the end
                        'date of the data series assigned to the voting line).  Alternatively, we could
                        'allow such exit signals whose follow-up date is beyond the period date and
                        'should be pushed to the history date, but this would not be smart because
                        'their entry signal date is beyond the history date of the voting line.
                        If (nDstStartSig <= 0 And nLastDstRec < 0) OrElse tSourceTrack.anRec(i) >= nLastDstRec Then
                            nSrcStartSig = i
                            Exit For
                        End If
                    End If
                End If
            Next

            ' The source offers nothing to splice. The destination is trimmed instead and never
            ' extended.
            If nSrcStartSig < 0 Then
                'Src system had no signals beyond nStartRec... This ir rather the mirror o the earlier
                'code portion.  Note that we do NOT Nullify dst signals beyond nStartRec

                ' Remove stale nontradable exit signals from the first dst record
                'beyond nStartRec
                If nDstStartSig >= 0 And nDstStartSig < nNumSignals Then
                    'Find the actual number of signals to preserve beyond nStartRec in the
                    'destination file.
                    anSig(nDstStartSig) = anSig(nDstStartSig) And -259210768
                    If anSig(nDstStartSig) <> 0 Then
                        'There are live signals on the first day beyond nStartRec.  Do not
                        'truncate anything beyond.
                        nNumSignals = nDstStartSig + 1
                    Else
                        'Truncate everything at and beyond the first day beyond nStartRec
                        nNumSignals = nDstStartSig
                    End If
                    ' With nNumSignals = 0 this becomes ReDim x(-1), which leaves an empty array
                    ' rather than Nothing.
                    ReDim Preserve anRec(nNumSignals - 1)
                    ReDim Preserve anSig(nNumSignals - 1)
                ElseIf nNumSignals > 0 Then
                    ' When there is no live signal past nStartRec, only a trailing signal carrying
                    ' bit 1048576 is dropped.
                    If anSig(nNumSignals - 1) And 1048576 Then
                        'Truncate the last live signal if it's a nonetnrable signal
                        nNumSignals -= 1
                        ReDim Preserve anRec(nNumSignals - 1)
                        ReDim Preserve anSig(nNumSignals - 1)
                    End If
                End If

                nSrcStartRec = -1
                If nNumSignals > 0 Then
                    nDstStartRec = anRec(nNumSignals - 1)
                Else
                    nDstStartRec = -1
                End If
                Exit Sub
            End If

            ' Find the first destination date greater or equal to the the source start date
            ' This is neccessary for the vote line as we only want to bring the source signal
            ' iff the vote line also has a live signal on the same day or if the first voting line
            ' signal is an exit signal.
            For j = nDstStartSig - 1 To 0 Step -1
                If anRec(j) = tSourceTrack.anRec(nSrcStartSig) Then
                    nDstStartSig = j
                    Exit For
                End If
            Next

            ' TypeTrack is a structure, but anSig is an array reference. This masking therefore
            ' changes the caller's source array too.
            tSourceTrack.anSig(nSrcStartSig) = tSourceTrack.anSig(nSrcStartSig) And -252447217
            If nDstStartSig < 0 Then
                'No future dates where existing voter signals occur (typically due to historical change)
                If nNumSignals > 0 AndAlso anRec(nNumSignals - 1) = tSourceTrack.anRec(nSrcStartSig) Then
                    'Last well-aligned (daily vs intraday) dst signal occurs on src start date
                    nDstStartSig = nNumSignals - 1
                Else
                    'Last well-aligned (daily vs intraday) dst signal occurs before src start date
                    nDstStartSig = nNumSignals
                End If
            ElseIf nDstStartSig < nNumSignals AndAlso anRec(nDstStartSig) <> tSourceTrack.anRec(nSrcStartSig) Then
                'Just incase there was an exit signal on the same date
                anSig(nDstStartSig) = anSig(nDstStartSig) And -6503952
            End If

            ' Worked example: the destination keeps 3 signals (nDstStartSig = 3) and the source
            ' has 10 signals starting at index 6. That gives nSrcSigCount = 4 and nNumSignals = 7.
            nSrcSigCount = tSourceTrack.nNumSignals - nSrcStartSig

            If nDstStartSig + nSrcSigCount <> nNumSignals Then
                nNumSignals = nDstStartSig + nSrcSigCount
                ReDim Preserve anRec(nNumSignals - 1)
                ReDim Preserve anSig(nNumSignals - 1)
            End If

            If nSrcSigCount > 0 Then
                ' Index 0 is never OR-combined, and neither is a splice point at or beyond the old
                ' end. nSigBefore then stays 0 and the copied source signal stands alone.
                If nDstStartSig > 0 And nDstStartSig < nNumSignals Then
                    If tSourceTrack.anRec(nSrcStartSig) = anRec(nDstStartSig) Then
                        nSigBefore = (anSig(nDstStartSig) Or tSourceTrack.anSig(nSrcStartSig))
                    Else
                        'Attempt to merge to daily signals with different dates (typically due to historical change)
                        nSigBefore = 0
                    End If
                End If
                nSrcStartRec = tSourceTrack.anRec(nSrcStartSig)
                nDstStartRec = anRec(nDstStartSig)

                Array.Copy(tSourceTrack.anRec, nSrcStartSig, anRec, nDstStartSig, nSrcSigCount)
                Array.Copy(tSourceTrack.anSig, nSrcStartSig, anSig, nDstStartSig, nSrcSigCount)
                'Update variables related to system signals.
                If nSigBefore <> 0 Then anSig(nDstStartSig) = nSigBefore
            End If
        End Sub

        ''' <summary>
        ''' Copies the caller's arrays rather than keeping them, so later changes on either side do
        ''' not leak across. nNumSignals = 0 leaves empty arrays.
        ''' </summary>
        Public Sub Update(ByVal bPassed As Boolean, ByVal bForced As Boolean, _
                ByVal nNumSignals As Integer, ByVal anSig() As Integer, ByVal anRec() As Integer, ByVal nColor As Integer)
            Me.bPassed = bPassed
            Me.bForced = bForced
            Me.nColor = nColor
            Me.nNumSignals = nNumSignals
            ReDim Me.anSig(nNumSignals - 1)
            ReDim Me.anRec(nNumSignals - 1)
            If nNumSignals > 0 Then
                Array.Copy(anSig, Me.anSig, nNumSignals)
                Array.Copy(anRec, Me.anRec, nNumSignals)
            End If
        End Sub

        ' Update track with signal segment
        Public Sub Update(ByVal bPassed As Boolean, ByVal bForced As Boolean, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal anSig() As Integer, ByVal nColor As Integer)
            Dim i As Integer, nSig As Integer
            Me.bPassed = bPassed
            Me.bForced = bForced
            Me.nColor = nColor
            ReDim Me.anSig(nNumRec - 1)
            ReDim anRec(nNumRec - 1)
            nNumSignals = 0
            For i = nStartRec To nStartRec + nNumRec - 1
                nSig = anSig.GetValue(i)
                If nSig <> 0 Then
                    Me.anSig(nNumSignals) = nSig
                    anRec(nNumSignals) = i
                    nNumSignals = nNumSignals + 1
                End If
            Next i
            ReDim Preserve Me.anSig(nNumSignals - 1)
            ReDim Preserve anRec(nNumSignals - 1)
        End Sub

        ''' <summary>
        ''' Returns a dense array indexed by absolute record, sized nStartRec + nNumRec, so entries
        ''' below nStartRec stay 0. Example: start 100 and count 50 give a 150-slot array and a
        ''' return of 150. With no signal in range it returns 0 and leaves anSig untouched.
        ''' </summary>
        Public Function GetSignalsRange(ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByRef anSig() As Integer) As Integer
            Dim i As Integer, bSigExist As Boolean
            Dim anRangeSig(nStartRec + nNumRec - 1) As Integer

            For i = 0 To nNumSignals - 1
                If anRec(i) >= nStartRec And anRec(i) < nStartRec + nNumRec Then
                    anRangeSig(anRec(i)) = Me.anSig(i)
                    bSigExist = True
                End If
            Next
            If Not bSigExist Then
                Return 0
            End If
            anSig = anRangeSig
            Return nStartRec + nNumRec
        End Function

        ' Convert track to specified datapoint
        Public Sub Convert(ByVal oDPFrom As COTDPBase, ByVal oDPTo As COTDPBase, ByVal bPreventCheating As Boolean, _
            ByVal bSignalsOnly As Boolean, ByVal nToleranceBefore As Integer, ByVal nToleranceAfter As Integer)
            Dim nOPIndex As Integer, nIndex As Integer
            Dim nRec As Integer, nLastRec As Integer, bSetPrevBarLine As Boolean
            Dim nSigInProgress As Integer
            Dim nRecInProgress As Integer, nSigCount As Integer, bOverwr As Boolean, bHasOPSignals As Boolean
            Dim nPrevRec As Integer
            Dim dDate As DateTime, dNextBarDate As DateTime

            ' The data periodicity and compression record the source series even when the track
            ' has no signals to convert.
            nDataPeriodicity = oDPFrom.Periodicity
            nDataCompression = oDPFrom.Compression

            If nNumSignals = 0 Then Exit Sub

            Dim anOPSig(oDPTo.NumRec - 1) As Integer
            Dim anOPRec(oDPTo.NumRec - 1) As Integer
            nLastRec = -1
            nRecInProgress = -1

            If Not bSignalsOnly Then
                'Check if there is an OP signal in the source track
                For nIndex = 0 To nNumSignals - 1
                    If anSig(nIndex) And 786432 Then
                        bHasOPSignals = True
                        Exit For
                    End If
                Next
            End If

            ' Overwrite mode needs the same bar size and the same symbol, compared
            ' case-insensitively.
            bOverwr = (oDPFrom.Compression = oDPTo.Compression AndAlso oDPFrom.Periodicity = oDPTo.Periodicity AndAlso String.Compare(oDPFrom.Symbol, oDPTo.Symbol, True) = 0)
            ' True when the target bars are coarser than the source bars. Several source signals
            ' can then land on one target bar, and the later one replaces the earlier.
            bSetPrevBarLine = (oDPTo.Periodicity > oDPFrom.Periodicity OrElse (oDPTo.Periodicity = oDPFrom.Periodicity AndAlso oDPTo.Compression > oDPFrom.Compression))

            For nIndex = 0 To nNumSignals - 1
                nRec = CStrategyBlockUtils.ConvertRecord(oDPFrom, oDPTo, anRec(nIndex), bOverwr, bPreventCheating)
                If nRec >= 0 Then
                    ' Finds the last source bar inside the target bar. Source signals more than
                    ' nToleranceBefore bars before it are dropped. Example: the last hourly bar of
                    ' a day is record 107 and the tolerance is 2, so signals below record 105 are
                    ' skipped.
                    If bSetPrevBarLine Then
                        dNextBarDate = oDPTo.TradePeriodPC.NextTradeDate(oDPTo.Date(nRec))
                        dDate = oDPFrom.TradePeriodPC.PrevTradeDate(dNextBarDate)
                        nPrevRec = oDPFrom.FindRecordByDate(dDate)
                        If nPrevRec <> anRec(nIndex) Then
                            If anRec(nIndex) < nPrevRec - nToleranceBefore Then Continue For
                        End If
                    End If

                    ' Target records must increase. Only coarser targets accept a repeat of the
                    ' last record, which SetSignal then replaces.
                    If nRec > nLastRec OrElse (bSetPrevBarLine AndAlso nRec >= nLastRec) Then
                        If bSignalsOnly Then
                            Dim nSigSign As VelnoMex.modSignals.enuSigSign = VelnoMex.modSignals.SigSign(anSig(nIndex))
                            If nSigSign <> enuSigSign.enuNone Then
                                ' Signals-only mode keeps just the direction, written as 1 for buy
                                ' or 2 for sell.
                                SetSignal(anOPSig, anOPRec, TIIf(nSigSign = enuSigSign.enuLong, 1, 2), nRec, nSigCount, 1, bSetPrevBarLine)
                            End If
                        ElseIf bHasOPSignals AndAlso Not bOverwr Then
                            ' A held signal waits in slot nSigCount. Same-direction followers are
                            ' written straight into the slots after it. The flush then advances
                            ' nSigCount by nOPIndex + 1 so those followers survive. Example: held
                            ' at slot 5 with two followers in slots 6 and 7 gives nSigCount = 8.
                            If nSigInProgress <> 0 Then
                                If anSig(nIndex) And 1835008 Then
                                    SetSignal(anOPSig, anOPRec, nSigInProgress, nRecInProgress, nSigCount, nOPIndex + 1, bSetPrevBarLine)
                                    If nRec > nRecInProgress Then SetSignal(anOPSig, anOPRec, anSig(nIndex), nRec, nSigCount, 1, bSetPrevBarLine)
                                    nSigInProgress = 0
                                    nOPIndex = 0
                                ElseIf (anSig(nIndex) And 1543) <> 0 And SigSign(nSigInProgress) = SigSign(anSig(nIndex)) Then
                                    nOPIndex += 1
                                    anOPSig(nSigCount + nOPIndex) = anSig(nIndex)
                                    anOPRec(nSigCount + nOPIndex) = nRec
                                End If
                            End If
                            If nSigInProgress = 0 And (anSig(nIndex) And 196608) <> 0 Then
                                nRecInProgress = nRec
                                nSigInProgress = anSig(nIndex)
                                nOPIndex = 0
                            End If
                        Else
                            SetSignal(anOPSig, anOPRec, anSig(nIndex), nRec, nSigCount, 1, bSetPrevBarLine)
                        End If
                        nLastRec = nRec
                    End If

                End If
            Next nIndex

            If Not bOverwr And Not bSignalsOnly And bHasOPSignals Then
                ' A signal still held when the loop ends is flushed here. If the source ended on
                ' its last record, a closing signal is also placed on the target's last record.
                If nSigInProgress <> 0 Then
                    SetSignal(anOPSig, anOPRec, nSigInProgress, nRecInProgress, nSigCount, nOPIndex + 1, bSetPrevBarLine)
                    If nRecInProgress < oDPTo.NumRec - 1 And anRec(nNumSignals - 1) = oDPFrom.NumRec - 1 Then
                        SetSignal(anOPSig, anOPRec, If((nSigInProgress And 65536) <> 0, 251920880, 252183024), oDPTo.NumRec - 1, nSigCount, 1, bSetPrevBarLine)
                    End If
                End If
            End If

            ' anOPSig was sized to the target's record count, so it is trimmed to the number
            ' actually written.
            If nSigCount <> anOPSig.Length Then
                ReDim Preserve anOPSig(nSigCount - 1)
                ReDim Preserve anOPRec(nSigCount - 1)
                nNumSignals = nSigCount
            End If

            anSig = anOPSig
            anRec = anOPRec

        End Sub

        Public Sub CalcProfitStats(ByVal oDP As COTDPBase, ByVal nNumBarsPerYear As Integer, ByVal oSymbol As INSSymbol, ByVal oProfitData As IProfitData, ByVal nStartRec As Integer, ByVal nNumRec As Integer)
            Dim tProfitStats As TypeProfitStats

            ' Every stat is reset except resParm. Empty signals or a zero range leave the zeroed
            ' stats in place.
            tStats = New TypeSysStats() With {.resParm = tStats.resParm}

            If nNumSignals = 0 Or nNumRec = 0 Then Exit Sub

            CalcProfitInRange(oDP, nNumBarsPerYear, oSymbol, oProfitData, nStartRec, nNumRec, tProfitStats)

            tStats.nl = tProfitStats.nNumLongs
            tStats.pl = tProfitStats.nNumProfLongs
            tStats.lpp = tProfitStats.fLongAPRNet
            tStats.ns = tProfitStats.nNumShorts
            tStats.ps = tProfitStats.nNumProfShorts
            tStats.spp = tProfitStats.fShortAPRNet
            tStats.fNet = tProfitStats.fTotalNet
            tStats.nDaysInMarket = tProfitStats.nDaysInTrade
            tStats.fAPR = tProfitStats.fAPR
            ' CShort throws OverflowException if the hit rate does not fit in a Short.
            tStats.nHitRate = CShort(tProfitStats.nHitRate)
            tStats.nSigRate = tProfitStats.fSignificanceRating
            tStats.fAvgPerTrade = tProfitStats.fAvgPerTrade
        End Sub

        ''' <summary>
        ''' tStats here is the ByRef parameter and shadows the structure's own tStats field. nSigRec
        ''' indexes the signal arrays, while nDPRec is a data record compared against
        ''' anRec(nSigRec).
        ''' </summary>
        Public Sub CalcSignalStats(ByVal nDPRec As Integer, ByVal nSigRec As Integer, ByVal bAllStrategies As Boolean, _
                ByVal bIgnoreExits As Boolean, ByVal oOrder As COrderStrategy, ByRef tStats As TSTATS)
            Dim nSig As Integer, nSigRecNoEx As Integer, i As Integer, nSigNoEx As Integer
            nSig = anSig(nSigRec)
            nSigRecNoEx = anRec(nSigRec)

            tStats.sig = 0
            tStats.sigOP = 0

            tStats.sigUnMasked = nSig
            'If the float stop is hit or reversal after a stop or exit is followed
            'by reversal in the entry direction or if danger exit or profit target is hit
            'followed by signal in the entry direction, then the underlying trading signal
            'goes live on the next bar.

            If bIgnoreExits Then nSigNoEx = 0 Else nSigNoEx = nSig And 496

            If nSig And 69633 Then
                If (nSig And 196608) <> 0 AndAlso (nSig And 786432) = 0 AndAlso (nSig And 14336) = 0 Then
                    ' A signal on this very bar reports its direction. One from an earlier bar
                    ' reports that a position is being carried.
                    If nSigRecNoEx = nDPRec Then
                        tStats.sigOP = enuSigSign.enuLong
                    ElseIf nSigRecNoEx < nDPRec Then
                        tStats.sigOP = SIG_TRADING_LONG
                    End If
                Else
                    'If the entry signal coincides with an exit signal, then the underlying
                    'entry signal doe NOT go live on the next bar but rather acts like 
                    'an OnClose AAB entry signal, except that we need to confirm that the
                    'strategy executes on the follow-up bar open

                    If nSigRecNoEx = nDPRec Then
                        If (nSig And 983040) = 50331648 Then
                            tStats.sigOP = enuSigSign.enuLong
                        Else
                            tStats.sigOP = 4096
                        End If
                    End If
                End If
            ElseIf nSig And 139266 Then
                If (nSig And 196608) <> 0 AndAlso (nSig And 786432) = 0 AndAlso (nSig And 14336) = 0 Then
                    If nSigRecNoEx = nDPRec Then
                        tStats.sigOP = enuSigSign.enuShort
                    ElseIf nSigRecNoEx < nDPRec Then
                        tStats.sigOP = SIG_TRADING_SHORT
                    End If
                Else
                    'If the entry signal coincides with an exit signal, then the underlying
                    'entry signal doe NOT go live on the next bar but rather acts like 
                    'an OnClose AAB entry signal, except that we need to confirm that the
                    'strategy executes on the follow-up bar open
                    If nSigRecNoEx = nDPRec Then
                        If (nSig And 983040) = 50331648 Then
                            tStats.sigOP = enuSigSign.enuShort
                        Else
                            tStats.sigOP = 8192
                        End If
                    End If
                End If
            End If

            Dim nSigTemp As Integer
            ' Only a signal with every 496 bit set takes this path. A partial exit falls through
            ' to the later branches.
            If nSigNoEx = 496 Then
                If tStats.sigOP = 0 And (nSig And 14336) = 0 Then
                    'Override reversal entry with nontradable exit?  We should
                    'not trust the nontradable exit signal but because we
                    'push dbts's change in history conditions in history mode
                    'sometimes the source track or the extended signals lose
                    'the live entry signal since dbt does not make a good
                    'enough job pushing to the future...
                    If (nSig And 512) Then
                        tStats.sigOP = tStats.sigOP Or 512
                    ElseIf (nSig And 1024) Then
                        tStats.sigOP = tStats.sigOP Or 1024
                    ElseIf nSigRec > 0 Then
                        'Find the last open entry signal with ep vs token
                        'longr or shortr
                        For i = nSigRec - 1 To 0 Step -1
                            nSigTemp = anSig(i)
                            If (nSigTemp And 69633) Then
                                tStats.sigOP = tStats.sigOP Or SIG_TRADING_LONG
                                Exit For
                            ElseIf (nSigTemp And 139266) Then
                                tStats.sigOP = tStats.sigOP Or SIG_TRADING_SHORT
                                Exit For
                            End If
                        Next i
                    End If
                End If
            ElseIf (nSig And 786432) <> 0 AndAlso nSigRecNoEx = nDPRec AndAlso (oOrder.nExitExecution And 496) = 0 AndAlso (oOrder.nExitExecution And 251658240) = 0 Then
                ' This scan starts at nSigRec itself, unlike the one above, so the current
                ' signal's own exit bits count.
                For i = nSigRec To 0 Step -1
                    If (anSig(i) And 496) Then
                        tStats.sigOP = tStats.sigOP Or (anSig(i) And 496)
                        Exit For
                    End If
                Next i
            ElseIf nSigNoEx <> 0 AndAlso nSigRecNoEx = nDPRec Then
                tStats.sigOP = tStats.sigOP Or nSigNoEx
            ElseIf nSig And 1536 Then
                nSig = nSig And 1536
                'Buy or sell is the underlying strategy entry signal: If A live entry signal
                'occurs in nSigRec, then OP signal of the underlying strategy is the live
                'entry signal unless the signal in nSigRec is bOnClose enry signal
                'for which the OP signal will go live after the end of nSigRec.
                'If the live enty signal occurs after nSigRec, then the underlying strategy
                'signal is the sign of the live entry-signal

                If nSigRecNoEx = nDPRec Then
                    tStats.sigOP = tStats.sigOP Or nSig
                ElseIf nSigRecNoEx < nDPRec Then
                    'Consecuitve OP buy or sell
                    tStats.sigOP = tStats.sigOP Or CInt(IIf(nSig = 512, SIG_TRADING_LONG, SIG_TRADING_SHORT))
                End If
            End If

            ' tStats.sig follows the same rules as sigOP, but only when no exit bits are in play.
            ' SigType records the direction, 1 or -1.
            If (nSig And 69633) <> 0 AndAlso nSigNoEx = 0 Then
                If (nSig And 196608) <> 0 AndAlso (nSig And 786432) = 0 AndAlso (nSig And 14336) = 0 Then
                    If nSigRecNoEx = nDPRec Then
                        tStats.sig = enuSigSign.enuLong
                    ElseIf nSigRecNoEx < nDPRec Then
                        tStats.sig = SIG_TRADING_LONG
                    End If
                    tStats.SigType = enuSigSign.enuLong
                Else
                    If nSigRecNoEx = nDPRec Then
                        If (nSig And 983040) = 50331648 Then
                            tStats.sig = enuSigSign.enuLong
                        Else
                            tStats.sig = 4096
                        End If
                        tStats.SigType = enuSigSign.enuLong
                    End If
                End If
            ElseIf (nSig And 139266) <> 0 AndAlso nSigNoEx = 0 Then
                If (nSig And 196608) <> 0 AndAlso (nSig And 786432) = 0 AndAlso (nSig And 14336) = 0 Then
                    If nSigRecNoEx = nDPRec Then
                        tStats.sig = enuSigSign.enuShort
                    ElseIf nSigRecNoEx < nDPRec Then
                        tStats.sig = SIG_TRADING_SHORT
                    End If
                    tStats.SigType = -1
                Else
                    If nSigRecNoEx = nDPRec Then
                        If (nSig And 983040) = 50331648 Then
                            tStats.sig = enuSigSign.enuShort
                        Else
                            tStats.sig = 8192
                        End If
                        tStats.SigType = -1
                    End If
                End If
            ElseIf nSigNoEx = 496 Then
                'Nontradable exit or entry signal: They live signals

                'Check for a reversal entry, which is follow by an exit signal followed by an immediate next intra-bar session,
                ' signals are tradable signals
                If (nSig And 512) Then
                    tStats.sig = 512
                    tStats.SigType = enuSigSign.enuLong
                ElseIf (nSig And 1024) Then
                    tStats.sig = 1024
                    tStats.SigType = -1
                ElseIf (nSig And 65536) = 65536 Then
                    tStats.sig = enuSigSign.enuLong
                    tStats.SigType = enuSigSign.enuLong
                ElseIf (nSig And 131072) = 131072 Then
                    tStats.sig = enuSigSign.enuShort
                    tStats.SigType = -1
                ElseIf nSigRec > 0 Then
                    'Find the last open entry signal with ep vs token
                    'longr or shortr
                    For i = nSigRec - 1 To 0 Step -1
                        nSigTemp = anSig(i)
                        If (nSigTemp And 69633) Then
                            tStats.sig = SIG_TRADING_LONG
                            tStats.SigType = enuSigSign.enuLong
                            Exit For
                        ElseIf (nSigTemp And 139266) Then
                            tStats.sig = SIG_TRADING_SHORT
                            tStats.SigType = -1
                            Exit For
                        End If
                    Next i
                End If
            ElseIf nSigNoEx <> 0 And nSigRecNoEx = nDPRec Then
                tStats.sig = nSig And 496
            ElseIf (nSig And 786432) <> 0 And nSigRecNoEx = nDPRec Then
                'Long or Short PctT, DolT
                For i = nSigRec To 0 Step -1
                    If anSig(i) And 496 Then
                        tStats.sig = anSig(i) And 496
                        Exit For
                    End If
                Next i
            ElseIf (nSig And 1536) Then
                'Reversals
                nSig = nSig And 1536
                If nSigRecNoEx = nDPRec Then
                    tStats.sig = nSig
                ElseIf nSigRecNoEx < nDPRec Then
                    tStats.sig = IIf(nSig = 512, SIG_TRADING_LONG, SIG_TRADING_SHORT)
                End If
                ' IIf returns Object. Option Strict Off lets it convert to SigType.
                tStats.SigType = IIf(nSig = 512, 1, -1)
            End If


            If tStats.SigType Then
                For i = nSigRec To 0 Step -1
                    If PureSigSign(anSig(i)) Then
                        ' Counts bars since the latest signal with a direction, at or before
                        ' nSigRec. CShort throws if that exceeds 32767 bars.
                        tStats.DaysInSig = CShort(nDPRec - anRec(i))
                        Exit For
                    End If
                Next i
                ' On the signal's own bar, a signal with bit 1048576 and none of 50331648 is
                ' reported as 4096 or 8192 by direction. This does not happen when bAllStrategies
                ' is set.
                If tStats.DaysInSig = 0 And (nSig And 1048576) <> 0 And (nSig And 50331648) = 0 And Not bAllStrategies Then
                    Select Case tStats.SigType
                        Case enuSigSign.enuLong
                            tStats.sig = 4096
                        Case -1
                            tStats.sig = 8192
                    End Select
                End If
            End If

        End Sub

        Public Sub CalcProfitInRange(ByVal oDP As COTDPBase, ByVal nNumBarsPerYear As Integer, ByVal oSymbol As INSSymbol, _
                                     ByVal oProfitData As IProfitData, ByVal nStartRec As Integer, ByVal nNumRec As Integer, _
                                     ByRef tProfitStats As VelnoMex.modProfit.TypeProfitStats)
            tProfitStats.Calculate(anSig, anRec, nNumSignals, CType(oDP, ZenveLor.CNSDPBase).ArrClose(), oDP.ArrTBO, nNumBarsPerYear, oProfitData, nStartRec, nNumRec)
        End Sub


        ''' <summary>
        ''' All three lookups assume anRec is in ascending order and stop at the first record past
        ''' nRec.
        ''' </summary>
        Default Public ReadOnly Property Signal(ByVal nRec As Integer) As modSignals.enuSigSign
            Get
                Dim nIndex As Integer
                For nIndex = 0 To nNumSignals - 1
                    If anRec(nIndex) = nRec Then
                        Return SigSign(anSig(nIndex))
                    ElseIf anRec(nIndex) > nRec Then
                        Return enuSigSign.enuNone
                    End If
                Next
                Return enuSigSign.enuNone
            End Get
        End Property

        Public ReadOnly Property RawSignal(ByVal nRec As Integer) As Integer
            Get
                Dim nIndex As Integer
                For nIndex = 0 To nNumSignals - 1
                    If anRec(nIndex) = nRec Then
                        Return anSig(nIndex)
                    ElseIf anRec(nIndex) > nRec Then
                        Return 0
                    End If
                Next

                Return 0
            End Get
        End Property

        ''' <summary>
        ''' 0 also comes back when nRec has no signal, so the result cannot be told apart from the
        ''' first entry.
        ''' </summary>
        Public ReadOnly Property Index(ByVal nRec As Integer) As Integer
            Get
                Dim nIndex As Integer
                For nIndex = 0 To nNumSignals - 1
                    If anRec(nIndex) = nRec Then
                        Return nIndex
                    ElseIf anRec(nIndex) > nRec Then
                        Return 0
                    End If
                Next

                Return 0
            End Get
        End Property

        ''' <summary>
        ''' The arrays are passed ByVal, but element writes still reach the caller's arrays. With
        ''' bReplace, a signal on the same record as the last one overwrites it. Otherwise only an
        ''' exact duplicate of the last signal is skipped.
        ''' </summary>
        Private Sub SetSignal(ByVal anSig() As Integer, ByVal anRec() As Integer, ByVal nSig As Integer, ByVal nRec As Integer, ByRef nNumSig As Integer, ByVal nIncrementBy As Integer, ByVal bReplace As Boolean)
            If nNumSig > 0 Then
                If bReplace Then
                    If anRec(nNumSig - 1) = nRec Then
                        anSig(nNumSig - 1) = nSig
                        Exit Sub
                    End If
                ElseIf anSig(nNumSig - 1) = nSig And anRec(nNumSig - 1) = nRec Then
                    Exit Sub
                End If
            End If
            anSig(nNumSig) = nSig
            anRec(nNumSig) = nRec
            ' nIncrementBy above 1 leaves room for slots already filled past nNumSig.
            nNumSig += nIncrementBy
        End Sub

        'Only signals saved
        Public Function CompareTo(ByVal oObj As Object) As Integer Implements System.IComparable.CompareTo
            Dim i As Integer, nResult As Integer

            ' Any track ranks above Nothing. bForced, the data periodicity and compression, and
            ' the stats do not take part in the comparison.
            If oObj Is Nothing Then Return 1
            If Not TypeOf oObj Is TypeTrack Then _
                Throw New ArgumentException("Invalid object type (!=TypeTrack).", oObj.ToString)

            With CType(oObj, TypeTrack)
                nResult = String.Compare(sSystem, .sSystem)
                ' With Option Strict Off, a non-zero Integer counts as True, so any difference
                ' returns at once.
                If nResult Then Return nResult
                nResult = bPassed.CompareTo(.bPassed)
                If nResult Then Return nResult
                nResult = nPeriodicity.CompareTo(.nPeriodicity)
                If nResult Then Return nResult
                nResult = nCompression.CompareTo(.nCompression)
                If nResult Then Return nResult
                nResult = nColor.CompareTo(.nColor)
                If nResult Then Return nResult
                nResult = nNumSignals.CompareTo(.nNumSignals)
                If nResult Then Return nResult
                ' Reaching here means nNumSignals match, so both arrays are read only up to that
                ' count.
                For i = 0 To nNumSignals - 1
                    nResult = anSig(i).CompareTo(.anSig(i))
                    If nResult Then Return nResult
                    nResult = anRec(i).CompareTo(.anRec(i))
                    If nResult Then Return nResult
                Next
            End With

            ' All the same...

            Return 0
        End Function

        ''' <summary>
        ''' The write order must match FromBinary field for field. The data periodicity, compression
        ''' and stats are not written.
        ''' </summary>
        Public Sub ToBinary(ByVal oBin As System.IO.BinaryWriter)

            Dim i As Integer
            CResultsMgr.StringToBinary(sSystem, oBin)
            oBin.Write(bForced)
            oBin.Write(bPassed)
            oBin.Write(CShort(nPeriodicity))
            oBin.Write(nCompression)
            oBin.Write(nColor)
            oBin.Write(nNumSignals)
            For i = 0 To nNumSignals - 1
                oBin.Write(anSig(i))
                oBin.Write(anRec(i))
            Next i
        End Sub

        Public Sub FromBinary(ByVal oBin As System.IO.BinaryReader, ByVal adOriginalDates() As DateTime, ByVal adActualDates() As DateTime)
            Dim i As Integer, nSig As Integer, nRec As Integer, nTrimmedNumSignals As Integer
            sSystem = CResultsMgr.StringFromBinary(oBin)
            bForced = oBin.ReadBoolean
            bPassed = oBin.ReadBoolean
            nPeriodicity = CType(oBin.ReadInt16, enuPeriodicity)
            ' The data periodicity and compression are not stored, so they start equal to the
            ' display values.
            nDataPeriodicity = nPeriodicity
            nCompression = oBin.ReadInt16
            nDataCompression = nCompression
            nColor = oBin.ReadInt32
            nNumSignals = oBin.ReadInt32
            ReDim anSig(nNumSignals - 1)
            ReDim anRec(nNumSignals - 1)
            For i = 0 To nNumSignals - 1
                nSig = oBin.ReadInt32
                ' Saved records are remapped from the original dates to the current ones. Records
                ' that map below 0 are dropped. Example: 10 saved signals with 2 unmapped load as
                ' 8.
                nRec = TypeSignals.ConvertDPRecord(oBin.ReadInt32, adOriginalDates, adActualDates)
                If nRec >= 0 Then
                    anRec(nTrimmedNumSignals) = nRec
                    anSig(nTrimmedNumSignals) = nSig
                    nTrimmedNumSignals += 1
                End If
            Next i
            If nNumSignals <> nTrimmedNumSignals Then
                ReDim Preserve anRec(nTrimmedNumSignals - 1)
                ReDim Preserve anSig(nTrimmedNumSignals - 1)
                nNumSignals = nTrimmedNumSignals
            End If
            ' Dynamic stats always start empty after loading.
            colDynamicStats = New Dictionary(Of DateTime, TypeSysStats)
        End Sub

    End Structure

    Partial Friend Structure TypeFilter
        Implements IComparable

        Public sName As String
        Public sShortName As String
        Public abLongs() As Boolean
        Public abShorts() As Boolean
        Public nNumRec As Integer

        ' Construct from datasource
        Public Sub New(ByVal sName As String, ByVal sShortName As String, ByVal nNumRec As Integer, ByVal abLongs As Array, _
            ByVal abShorts As Array)
            Me.sName = sName
            Me.sShortName = sShortName
            Me.nNumRec = nNumRec
            ' CopyTo needs the destination to be at least as long as the source. The source arrays
            ' must therefore hold no more than nNumRec items, and shorter ones leave the tail
            ' False.
            ReDim Me.abLongs(nNumRec - 1)
            ReDim Me.abShorts(nNumRec - 1)
            abLongs.CopyTo(Me.abLongs, 0)
            abShorts.CopyTo(Me.abShorts, 0)
        End Sub


        Public Sub New(ByVal sName As String, ByVal sShortName As String, ByVal nNumRec As Integer, ByVal abLongs() As Boolean, _
            ByVal abShorts() As Boolean)
            Me.sName = sName
            Me.sShortName = sShortName
            Me.nNumRec = nNumRec
            ReDim Me.abLongs(nNumRec - 1)
            ReDim Me.abShorts(nNumRec - 1)
            abLongs.CopyTo(Me.abLongs, 0)
            abShorts.CopyTo(Me.abShorts, 0)
        End Sub

        Public Sub New(ByVal oBinReader As System.IO.BinaryReader, ByVal adOriginalDates() As DateTime, ByVal adActualDates() As DateTime)
            FromBinary(oBinReader, adOriginalDates, adActualDates)
        End Sub

        ' Convert track to specified datapoint
        Public Sub Convert(ByVal oDPFrom As COTDPBase, ByVal oDPTo As COTDPBase, ByVal bPreventCheating As Boolean, _
            ByVal bNextBar As Boolean)
            ' An empty filter is left as it is. Otherwise nNumRec becomes the target's record
            ' count.
            If nNumRec = 0 Then Exit Sub
            Dim abNewLongs(), abNewShorts() As Boolean
            Convert(oDPFrom, oDPTo, nNumRec, abLongs, abShorts, abNewLongs, abNewShorts, bPreventCheating, bNextBar)
            abShorts = abNewShorts
            abLongs = abNewLongs
            nNumRec = oDPTo.NumRec()
        End Sub

    End Structure


End Class
