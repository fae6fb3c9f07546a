' Aligns the bar series of a symbol pair, and an optional reference series, onto one common date
' range with no missing bars, and prepares pair-ratio calculation on top of that alignment.
' PraprePairTraderRatioCalculation and AlignUpAllDpsToSameSize both end in
' MakeDpsWithSameStartDate, which trims early bars and hands gapped or short series to
' MakeNoGapDPs. Through ByRef they may swap the caller's series objects for trimmed copies. Other
' methods rebuild a composite's last bar from its components (maryPCS, mcolRTData and the mf field
' values), fill 52-week and shares-outstanding fields, cut parallel bar arrays to a date window,
' and derive timeouts, compressions and start dates.
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.CompilerServices.RuntimeHelpers

Imports ZenveLor
Imports VelnoMex
Imports VTVotingEngine110
Imports VTIndi110

'''<summary>Class for RTData server </summary>
Partial Public Class CRTData
    Implements IOTRTData
    Implements IOTDataNotify

    ''' <summary>
    ''' Returns False when the beta reference symbol cannot be resolved or has no bars, and also
    ''' after a caught exception, because the result is only set to True at the end. On success,
    ''' dStartDate, dEndDate and nDpSize describe the aligned range. oDp1, oDP2 and, for the beta
    ''' method, oDpRef may have been replaced by trimmed or filled copies.
    ''' </summary>
    Public Shared Function PraprePairTraderRatioCalculation(ByRef oDp1 As CDP, ByRef oDP2 As CDP, ByVal tRatioSettings As t_RatioSettings, ByRef afRatio() As Single, ByRef oDpRef As CDP, ByVal fRatio As Single, ByRef nDpSize As Integer, ByRef dStartDate As DateTime, ByRef dEndDate As DateTime, ByRef bEODFutures As Boolean) As Boolean
        Dim tSym As tSymbol, tResolved As tSymbol
        Dim ErrorString As String = String.Empty

        Try
            ' Only futures with a periodicity other than minutes or ticks count as end-of-day
            ' here. A daily future gives True and a 5-minute future gives False.
            ' FindTheDateRangeToCoverAllDPs uses this flag when it picks the range.
            bEODFutures = (oDp1.SymbolType = enuSymbolType.enuSymbolTypeFuture AndAlso oDp1.Periodicity <> enuPeriodicity.enuPeriodMinutes AndAlso oDp1.Periodicity <> enuPeriodicity.enuPeriodTicks)

            If tRatioSettings.RatioMethod = enuSymPairRatioMethod.BetaRatio Then
                tSym.sSymbol = tRatioSettings.sBetaRefSymbol
                ' If resolution fails, the function returns before any series is touched.
                ' bEODFutures is the only output already set.
                If Not goOTProcessCallback.ResolveSymbolEx(tRatioSettings.sBetaRefSymbol, "US", "", enuSymbolType.enuSymbolTypeInvalid, tSym, tResolved) Then
                    Return False
                End If

                Dim oDpBeta As CDP
                Dim oRefData As CRTData = goDataServer.GetReferenceEx(tRatioSettings.sBetaRefSymbol, tResolved.sCountry, tResolved.sExchange, tResolved.nSymbolType, Nothing, Nothing)
                ' Data for the first series' periodicity and compression is requested before
                ' DPObject is read, so the beta series has the same bar size as the pair.
                oRefData.RequestIntradayDataPCSpecific(oDp1.Periodicity, oDp1.Compression)
                oDpBeta = CType(oRefData.DPObject(oDp1.Periodicity, oDp1.Compression), CDP)
                If oDpBeta Is Nothing OrElse oDpBeta.NumRec = 0 Then
                    Return False
                End If

                ' The beta series is cut to the longer of the two pair series, keeping its newest
                ' bars. For example, with 300 and 250 bars in the pair and 1000 beta bars, the
                ' last 300 beta bars remain.
                If oDpBeta.NumRec > Math.Max(oDp1.NumRec, oDP2.NumRec) Then
                    oDpBeta = CType(oDpBeta.CopyLastNumRec(Math.Max(oDp1.NumRec, oDP2.NumRec)), CDP)
                End If
                ' oDpRef receives the result of Copy rather than oDpBeta itself. The ByRef
                ' alignment calls below then replace oDpRef, not the object held by the reference
                ' data.
                oDpRef = CType(oDpBeta.Copy(), CDP)
                FindTheDateRangeToCoverAllDPs(oDp1, oDP2, oDpRef, dStartDate, dEndDate, bEODFutures)
                MakeDpsWithSameStartDate(oDp1, oDP2, oDpRef, dStartDate, dEndDate)
                nDpSize = oDp1.TradePeriodPC.NumTradeBarsBetween(dStartDate, dEndDate) + 1
            ElseIf tRatioSettings.RatioMethod <> enuSymPairRatioMethod.Division Then
                FindTheDateRangeToCoverAllDPs(oDp1, oDP2, Nothing, dStartDate, dEndDate, bEODFutures)
                MakeDpsWithSameStartDate(oDp1, oDP2, Nothing, dStartDate, dEndDate)
                nDpSize = oDp1.TradePeriodPC.NumTradeBarsBetween(dStartDate, dEndDate) + 1
                ' afRatio gets nDpSize slots, indices 0 to nDpSize - 1, one for each trade bar in
                ' the aligned range counted inclusively.
                ReDim afRatio(nDpSize - 1)
            End If

            ' Only the Dynamic ratio type computes anything here. For any other type the function
            ' returns True after the alignment alone.
            If tRatioSettings.RatioType = enuPairRatioDateType.Dynamic Then
                DetrendOrDynamicCalculation(oDp1, oDP2, oDpRef, dStartDate, dEndDate, tRatioSettings.RatioLookbackPeriod, tRatioSettings.DetrendPeriod, tRatioSettings.RatioMethod, tRatioSettings.RatioType, fRatio, tRatioSettings.UseDetrend, afRatio)
            End If

            PraprePairTraderRatioCalculation = True

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), ErrorString)
            ' The catch runs only when FilterNativeException accepts the exception, and that call
            ' fills ErrorString with native details that are appended to the logged stack. The
            ' function then returns False.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + ErrorString, False)
        End Try
    End Function

    ''' <summary>
    ''' Combines every pairing of each leg's high and low under the weights, then takes the largest
    ''' and smallest of the four sums. This gives correct bounds even when a weight is negative. For
    ''' example, with weights 1 and -1, high1 10, low1 8, high2 5 and low2 4, the sums are 5, 6, 3
    ''' and 4, so fHigh is 6 and fLow is 3.
    ''' </summary>
    Private Sub CalculatePairHLPrices(ByVal fHigh1 As Single, ByVal fHigh2 As Single, ByVal fLow1 As Single, ByVal fLow2 As Single, ByVal fWt1 As Single, ByVal fWt2 As Single, ByRef fHigh As Single, ByRef fLow As Single)
        Dim fHighHigh As Single = fHigh1 * fWt1 + fHigh2 * fWt2
        Dim fHighLow As Single = fHigh1 * fWt1 + fLow2 * fWt2
        Dim fLowHigh As Single = fLow1 * fWt1 + fHigh2 * fWt2
        Dim fLowLow As Single = fLow1 * fWt1 + fLow2 * fWt2

        fHigh = Math.Max(fHighHigh, fHighLow)
        fHigh = Math.Max(fHigh, fLowHigh)
        fHigh = Math.Max(fHigh, fLowLow)
        fLow = Math.Min(fHighHigh, fHighLow)
        fLow = Math.Min(fLow, fLowHigh)
        fLow = Math.Min(fLow, fLowLow)
    End Sub

    ''' <summary>
    ''' Rebuilds the last bar of each time-based period as the average of the components' last bars,
    ''' and rebuilds the real-time fields the same way. A pair-trader instance delegates each period
    ''' to UpdatePairTraderLastBar instead.
    ''' </summary>
    Private Sub CompositeUpdateLastBar()
        Dim fClose As Single
        Dim fHigh As Single, fLow As Single
        Dim fVolume As Single
        Dim nDPRec As Integer
        Dim nCompRec As Integer
        Dim nNumActual As Integer
        Dim nIndex As Integer

        Dim oDP As IOTDP
        Dim oCompDP As IOTDP
        Dim oComponent As CRTData
        Dim bPartialCalc As Boolean

        Dim fOpen As Single

        ' If any component is not a composite, composite components are left out of the sums
        ' below. If every component is a composite, all of them are used.
        bPartialCalc = False
        For Each oComponent In mcolRTData.Values
            If oComponent.SymbolType <> enuSymbolType.enuSymbolTypeComposite Then
                bPartialCalc = True
                Exit For
            End If
        Next oComponent

        ' The divisor is the full component count and is fixed for the whole pass. Each summed
        ' component adds 1/Count of its value, so closes of 10, 20, 30 and 40 from four components
        ' give 25.
        nNumActual = mcolRTData.Count

        For nIndex = 0 To mnPCCount - 1
            If mbPairTrader Then
                'Set last bar data
                UpdatePairTraderLastBar(nIndex)
            Else
                ' Periods that are not time-based keep their last bar unchanged.
                If maryPCS(nIndex).oPeriod.TimeBased = True Then
                    oDP = Me.DPObject(maryPCS(nIndex).oPeriod.Periodicity, maryPCS(nIndex).oPeriod.Compression)
                    nDPRec = oDP.NumRec - 1
                    If nDPRec >= 0 Then
                        ' The last bar and the fields are zeroed first because the loop below adds
                        ' each component's share onto the current values. Open interest is written
                        ' back from this zeroed bar, so it ends at 0.
                        oDP.SetPrice(nDPRec, 0, 0, 0, 0, 0, 0)
                        mfFieldLast = 0
                        mfFieldClose = 0
                        mfFieldHigh = 0
                        mfFieldLow = 0
                        mfFieldClose = 0
                        mfFieldVolume = 0
                        mfFieldBid = 0
                        mfFieldAsk = 0
                        mfFieldNet = 0
                        mfFieldNetPct = 0

                        For Each oComponent In mcolRTData.Values
                            If bPartialCalc = False OrElse oComponent.SymbolType <> enuSymbolType.enuSymbolTypeComposite Then
                                oCompDP = oComponent.DPObject(maryPCS(nIndex).oPeriod.Periodicity, maryPCS(nIndex).oPeriod.Compression)
                                ' A component with no bars for this period adds nothing, but it
                                ' still counts in nNumActual.
                                nCompRec = oCompDP.NumRec - 1
                                If nCompRec >= 0 Then
                                    fOpen = oDP.Open(nDPRec) + oCompDP.Open(nCompRec) / nNumActual

                                    fClose = oDP.Close(nDPRec) + oCompDP.Close(nCompRec) / nNumActual

                                    fHigh = oDP.High(nDPRec) + oCompDP.High(nCompRec) / nNumActual

                                    fLow = oDP.Low(nDPRec) + oCompDP.Low(nCompRec) / nNumActual

                                    fVolume = oDP.Volume(nDPRec) + oCompDP.Volume(nCompRec) / nNumActual

                                    oDP.SetPrice(nDPRec, fOpen, fHigh, fLow, fClose, fVolume, oDP.OpenInt(nDPRec))

                                    ' The fields are reset at the start of each period index, so
                                    ' after the outer loop they hold the sums from the last
                                    ' time-based period that had a bar.
                                    mfFieldHigh = mfFieldHigh + oComponent.GetRTFieldDouble(enuField.enuFieldHigh) / nNumActual
                                    mfFieldLow = mfFieldLow + oComponent.GetRTFieldDouble(enuField.enuFieldLow) / nNumActual
                                    mfFieldLast = mfFieldLast + oComponent.GetRTFieldDouble(enuField.enuFieldLast) / nNumActual
                                    ' Close is kept equal to the running Last sum, not to a sum of
                                    ' component closes.
                                    mfFieldClose = mfFieldLast
                                    mfFieldVolume = mfFieldVolume + oComponent.GetRTFieldDouble(enuField.enuFieldVolume) / nNumActual
                                    mfFieldBid = mfFieldBid + oComponent.GetRTFieldDouble(enuField.enuFieldBid) / nNumActual
                                    mfFieldAsk = mfFieldAsk + oComponent.GetRTFieldDouble(enuField.enuFieldAsk) / nNumActual
                                    mfFieldNet = mfFieldNet + oComponent.GetRTFieldDouble(enuField.enuFieldNet) / nNumActual
                                    mfFieldNetPct = mfFieldNetPct + oComponent.GetRTFieldDouble(enuField.enuFieldNetPct) / nNumActual
                                    ' Trade time is not averaged; it takes the latest component
                                    ' trade time. It is not reset above, so it can only move
                                    ' forward.
                                    If oComponent.GetRTFieldDate(enuField.enuFieldTradeTime) > mdFieldTradeTime Then
                                        mdFieldTradeTime = oComponent.GetRTFieldDate(enuField.enuFieldTradeTime)
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fills the database fields first, then derives the 52-week high and low from daily,
    ''' compression-1 bars. If there is no daily series the 52-week fields are left unchanged, and
    ''' if it has no bars the method exits before computing them.
    ''' </summary>
    Private Sub LoadDataFields()
        Dim oIndicatorLib As CIndicatorLib
        Dim oDP As IOTDP
        Dim fH() As Single, fL() As Single
        Dim bOK As Boolean

        oIndicatorLib = New CIndicatorLib
        Call SetDatabaseFields()

        oDP = Me.DPObject(enuPeriodicity.enuPeriodDaily, 1)
        If Not (oDP Is Nothing) Then
            If oDP.NumRec < 1 Then
                Exit Sub
            End If
            ' The 250-bar lookback is applied to daily bars. The value read is the indicator
            ' output at the newest bar, index NumRec - 1, and only when the call reports success.
            bOK = oIndicatorLib.indHighestHigh(0, oDP.NumRec, oDP.ArrHigh, 250, fH)

            If bOK Then
                mfField52WeekHigh = fH(oDP.NumRec - 1)
            End If
            bOK = oIndicatorLib.indLowestLow(0, oDP.NumRec, oDP.ArrLow, 250, fL)
            If bOK Then
                mfField52WeekLow = fL(oDP.NumRec - 1)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Non-stock symbols get shares outstanding, earnings date and consensus estimate cleared. For
    ''' stocks, only shares outstanding can change, taken from the "SHRS" field when OmniScans is
    ''' enabled and the lookup succeeds. Otherwise the previous value stays.
    ''' </summary>
    Private Sub SetDatabaseFields()
        Dim dRet As Double
        If mnSymbolType <> enuSymbolType.enuSymbolTypeStock Then
            Me.mdFieldSharesOutstanding = 0
            Me.mdEarningsDate = Nothing
            Me.mfConsensusEstimate = 0
            Exit Sub
        End If

        If goGlobals.OmniScans Then
            Dim syminfo As tSymbol
            syminfo.sSymbol = Me.msSymbol
            syminfo.sCountry = Me.msCountry
            syminfo.sExchange = Me.msExchange
            syminfo.nSymbolType = Me.mnSymbolType
            If goOmniScans IsNot Nothing AndAlso goOmniScans.GetFieldDouble(syminfo, "SHRS", dRet) Then
                Me.mdFieldSharesOutstanding = dRet
            End If
        End If

    End Sub

    ''' <summary>
    ''' Compacts the parallel arrays in place and returns how many bars were kept. It keeps at most
    ''' nMaxNumRec bars that end at the newest bar dated on or before dEndDate and start no earlier
    ''' than dStartDate. For example, with ten daily bars on days 1 to 10, an end of day 8, a
    ''' maximum of 5 and a start of day 5, the window is days 4 to 8, days 5 to 8 are kept, and the
    ''' result is 4.
    ''' </summary>
    Private Function ReduceBarsVB(ByVal lNumRec As Integer, ByRef adDate() As Date, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, ByVal dStartDate As Date, ByVal dEndDate As Date, ByVal nMaxNumRec As Integer) As Integer
        'VB' version of ReduceBars (performs the same function)
        Dim i As Integer
        Dim j As Integer, k As Integer
        Dim nStartIndex As Integer, nEndIndex As Integer

        ' If no bar is on or before dEndDate, nEndIndex stays -1 and no bar is kept.
        nEndIndex = -1
        ' Dates are taken as ascending. Scanning backwards, the first bar at or before dEndDate is
        ' the newest one in range.
        For i = (lNumRec - 1) To 0 Step -1
            If adDate(i) <= dEndDate Then
                nEndIndex = i
                Exit For
            End If
        Next i
        nStartIndex = nEndIndex - nMaxNumRec + 1
        If nStartIndex < 0 Then nStartIndex = 0

        ' Copying to index j while reading index i is safe in place because j never passes i.
        j = 0
        For i = nStartIndex To nEndIndex
            If adDate(i) >= dStartDate Then
                adDate(j) = adDate(i)
                afOpen(j) = afOpen(i)
                afHigh(j) = afHigh(i)
                afLow(j) = afLow(i)
                afClose(j) = afClose(i)
                afVolume(j) = afVolume(i)
                afOpenInt(j) = afOpenInt(i)
                j = j + 1
            End If
        Next i
        ' When nothing survives, every array becomes Nothing, so callers must check for a zero
        ' return before indexing. When all lNumRec bars survive, the arrays are not resized.
        If j = 0 Then
            adDate = Nothing
            afOpen = Nothing
            afHigh = Nothing
            afLow = Nothing
            afClose = Nothing
            afVolume = Nothing
            afOpenInt = Nothing
        ElseIf j <> lNumRec Then
            ReDim Preserve adDate(j - 1)
            ReDim Preserve afOpen(j - 1)
            ReDim Preserve afHigh(j - 1)
            ReDim Preserve afLow(j - 1)
            ReDim Preserve afClose(j - 1)
            ReDim Preserve afVolume(j - 1)
            ReDim Preserve afOpenInt(j - 1)
        End If

        ReduceBarsVB = j
    End Function

    ''' <summary>
    ''' Every caller gets the same clock choice. In lab mode the clock is the system's Now;
    ''' otherwise it is goGlobals.OT_Now.
    ''' </summary>
    Private Function DataNow() As Date
        'DATA SERVER WILL USE THE "OT" CLOCK, CLIENTS WILL USE STANDARD CLOCK
        If goGlobals.LabModeBegin Then
            DataNow = Now()
        Else
            DataNow = goGlobals.OT_Now
        End If
    End Function

    '3.0 -------------------------------------------------------------------------------------------------------------------------------------------

    Private Function GetRequestTimeout(ByVal nIndex As Integer) As Integer
        'assumption here is 1000 recs in a minute request, so the timeout should be in seconds as such
        'if you request 250 recs for this resolution your timeout is less
        'if you request 1,250 recs for this resolution your timeout is longer
        If maryPCS(nIndex).lNumRecsRequested < 1000 Then
            GetRequestTimeout = TIMEOUTPERIOD
        Else
            ' Allows 60 seconds per 1000 records, and assigning to Integer rounds the result. 5000
            ' records give 300, 1500 give 90, and 1234 give 74.04, which rounds to 74.
            GetRequestTimeout = maryPCS(nIndex).lNumRecsRequested / 1000 * 60
        End If
    End Function

    ''' <summary>
    ''' Returns the largest divisor of nCompression that is smaller than nCompression itself, or 1
    ''' if there is none. For example, 15 gives 5, 60 gives 30 and 7 gives 1. For 1, 0 or negative
    ''' values the loop never runs, so the result is 1.
    ''' </summary>
    Private Function CalcLowerCompression(ByVal nCompression As Short) As Short
        Dim c As Short
        Dim nNewCompression As Short = 1
        For c = nCompression - 1 To 1 Step -1
            If nCompression Mod c = 0 Then
                nNewCompression = c
                Exit For
            End If
        Next c
        CalcLowerCompression = nNewCompression
    End Function

    ''' <summary>
    ''' Moves the start to the next trade date only when the last save is at or past a cutoff. For
    ''' minute bars the cutoff is one bar after the start; otherwise it is 30 minutes after that
    ''' day's close. For example, with 5-minute bars starting at 09:30, a save at 09:33 keeps 09:30,
    ''' while a save at 09:35 moves the start on.
    ''' </summary>
    Private Function AdjustStartDate(ByVal dStartDate As Date, ByVal dLastSaved As Date, ByVal oTP As INSTradePeriodPC) As Date
        Dim dAdjustCutoff As Date

        If dLastSaved < dStartDate Then Return dStartDate

        If oTP.Periodicity = enuPeriodicity.enuPeriodMinutes Then
            dAdjustCutoff = dStartDate.AddMinutes(oTP.Compression)
        Else
            dAdjustCutoff = oTP.MakeCloseDate(dStartDate).AddMinutes(30)
        End If
        If dLastSaved < dAdjustCutoff Then Return dStartDate

        AdjustStartDate = oTP.NextTradeDate(dStartDate)
    End Function

    ''' <summary>
    ''' Builds a new CPeriod from each entry's period, in maryPCS order. After a caught exception
    ''' the function returns Nothing.
    ''' </summary>
    Public Function GetPCLoad() As CPeriod()
        Dim aPCLoad() As CPeriod
        Dim ErrorString As String = String.Empty

        Try

            ReDim aPCLoad(maryPCS.Length - 1)

            For i = 0 To maryPCS.Length - 1
                aPCLoad(i) = New CPeriod(maryPCS(i).oPeriod)
            Next
            GetPCLoad = aPCLoad

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), ErrorString)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + ErrorString, False)
        End Try
    End Function

#Region " Local Functions "

    ''' <summary>
    ''' Picks a common start and end for the pair and the optional reference, trims series that are
    ''' gap-free, and lets MakeDpsWithSameStartDate fill the rest. oDp1 and oDp2 must each hold at
    ''' least one bar, since their first and last dates are read straight away. bAnyDpChanged starts
    ''' as True and is cleared only on the two early no-change paths.
    ''' </summary>
    Public Shared Sub AlignUpAllDpsToSameSize(ByRef oDp1 As CDP, ByRef oDp2 As CDP, ByRef oDpRef As CDP, ByVal nBarsToLoad As Integer, ByVal oPeriod As CPeriod, ByRef bAnyDpChanged As Boolean)
        Dim bRefNoGaps As Boolean = True
        Dim ErrorString As String = String.Empty
        Dim bNoGaps As Boolean, bNeedAlign As Boolean
        Dim dEndDate As DateTime, dStartDate As DateTime
        Dim nNumRecsCount1 As Integer, nNumRecsCount2 As Integer, nNumRecsCount3 As Integer
        Dim nNumRecsNow1 As Integer, nNumRecsNow2 As Integer, nNumRecsNow3 As Integer

        Try
            bNeedAlign = True
            nNumRecsNow1 = oDp1.NumRec
            nNumRecsNow2 = oDp2.NumRec
            bAnyDpChanged = True
            If Not oDpRef Is Nothing Then
                nNumRecsNow3 = oDpRef.NumRec
            End If

            'Nothing to do if all dps already cover the same range
            If oDp1.Date(0) = oDp2.Date(0) AndAlso oDp1.Date(nNumRecsNow1 - 1) = oDp2.Date(nNumRecsNow2 - 1) AndAlso nNumRecsNow1 = nNumRecsNow2 Then
                ' The reference, when present, must match the pair's first date, last date and bar
                ' count before the method skips all work.
                If oDpRef Is Nothing OrElse (oDp1.Date(0) = oDpRef.Date(0) AndAlso nNumRecsNow1 = nNumRecsNow3 AndAlso oDp1.Date(nNumRecsNow1 - 1) = oDpRef.Date(nNumRecsNow3 - 1)) Then
                    bNeedAlign = False
                    bAnyDpChanged = False
                End If
            End If

            If bNeedAlign Then
                ' A Count value is how many bars the trading calendar expects between a series'
                ' first and last dates; a Now value is how many records the series actually holds.
                ' When they are equal the series has no missing bars. For example, 5-minute bars
                ' from 09:30 to 10:00 give a Count of 7, so only 6 records would mean a gap.
                nNumRecsCount1 = oDp1.TradePeriodPC.NumTradeBarsBetween(oDp1.Date(0), oDp1.Date(nNumRecsNow1 - 1)) + 1
                nNumRecsCount2 = oDp2.TradePeriodPC.NumTradeBarsBetween(oDp2.Date(0), oDp2.Date(nNumRecsNow2 - 1)) + 1
                If Not oDpRef Is Nothing Then
                    nNumRecsCount3 = oDpRef.TradePeriodPC.NumTradeBarsBetween(oDpRef.Date(0), oDpRef.Date(nNumRecsNow3 - 1)) + 1
                End If

                ' When both pair series are gap-free, the longer one is cut to the shorter one's
                ' length. It keeps its first bars if the two share a start and its last bars if
                ' they share an end; if they share neither, no cut is made.
                If nNumRecsCount1 = nNumRecsNow1 AndAlso nNumRecsCount2 = nNumRecsNow2 Then
                    bNoGaps = True
                    If nNumRecsNow1 <> nNumRecsNow2 Then
                        If oDp1.Date(0) = oDp2.Date(0) Then
                            If nNumRecsNow1 > nNumRecsNow2 Then
                                oDp1 = CType(oDp1.Copy(nNumRecsNow2), CDP)
                                nNumRecsNow1 = nNumRecsNow2
                                nNumRecsCount1 = nNumRecsCount2
                            Else
                                oDp2 = CType(oDp2.Copy(nNumRecsNow1), CDP)
                                nNumRecsNow2 = nNumRecsNow1
                                nNumRecsCount2 = nNumRecsCount1
                            End If
                        ElseIf oDp1.Date(nNumRecsNow1 - 1) = oDp2.Date(nNumRecsNow2 - 1) Then
                            If nNumRecsNow1 > nNumRecsNow2 Then
                                oDp1 = CType(oDp1.CopyLastNumRec(nNumRecsNow2), CDP)
                                nNumRecsNow1 = nNumRecsNow2
                                nNumRecsCount1 = nNumRecsCount2
                            Else
                                oDp2 = CType(oDp2.CopyLastNumRec(nNumRecsNow1), CDP)
                                nNumRecsNow2 = nNumRecsNow1
                                nNumRecsCount2 = nNumRecsCount1
                            End If
                        End If
                    End If
                    ' The range is the overlap of the pair: the later of the first dates and the
                    ' earlier of the last dates.
                    dStartDate = TIIf(oDp1.Date(0) > oDp2.Date(0), oDp1.Date(0), oDp2.Date(0))
                    dEndDate = TIIf(oDp1.Date(nNumRecsNow1 - 1) < oDp2.Date(nNumRecsNow2 - 1), oDp1.Date(nNumRecsNow1 - 1), oDp2.Date(nNumRecsNow2 - 1))
                    If Not oDpRef Is Nothing Then
                        If nNumRecsCount3 = nNumRecsNow3 Then
                            bNoGaps = bRefNoGaps And bNoGaps
                            ' oDp1 and oDp2 are cut to the reference length together, the same way
                            ' as the pair step above: the first bars when the starts match, the
                            ' last bars when the ends match.
                            If oDp1.Date(0) = oDpRef.Date(0) Then
                                If nNumRecsNow1 > nNumRecsNow3 Then
                                    oDp1 = CType(oDp1.Copy(nNumRecsNow3), CDP)
                                    oDp2 = CType(oDp2.Copy(nNumRecsNow3), CDP)
                                    nNumRecsNow1 = nNumRecsNow3
                                    nNumRecsNow2 = nNumRecsNow3
                                    nNumRecsCount1 = nNumRecsCount3
                                    nNumRecsCount2 = nNumRecsCount3
                                Else
                                    oDpRef = CType(oDpRef.Copy(nNumRecsNow1), CDP)
                                    nNumRecsNow3 = nNumRecsNow1
                                    nNumRecsCount3 = nNumRecsCount1
                                End If
                            ElseIf oDp1.Date(nNumRecsNow1 - 1) = oDpRef.Date(nNumRecsNow3 - 1) Then
                                If nNumRecsNow1 > nNumRecsNow3 Then
                                    oDp1 = CType(oDp1.CopyLastNumRec(nNumRecsNow3), CDP)
                                    oDp2 = CType(oDp2.CopyLastNumRec(nNumRecsNow3), CDP)
                                    nNumRecsNow1 = nNumRecsNow3
                                    nNumRecsNow2 = nNumRecsNow3
                                    nNumRecsCount1 = nNumRecsCount3
                                    nNumRecsCount2 = nNumRecsCount3
                                Else
                                    oDpRef = CType(oDpRef.CopyLastNumRec(nNumRecsNow1), CDP)
                                    nNumRecsNow3 = nNumRecsNow1
                                    nNumRecsCount3 = nNumRecsCount1
                                End If
                            End If
                            dStartDate = TIIf(dStartDate > oDpRef.Date(0), dStartDate, oDpRef.Date(0))
                        Else
                            ' A reference with gaps makes the pair count as not gap-free, which
                            ' forces the MakeDpsWithSameStartDate pass below.
                            bNoGaps = False
                        End If
                        dEndDate = TIIf(dEndDate < oDpRef.Date(nNumRecsNow3 - 1), dEndDate, oDpRef.Date(nNumRecsNow3 - 1))
                    End If
                    ' This exit happens only when there are no gaps and both pair series already
                    ' begin at dStartDate. Any cuts made above still stand in the ByRef arguments.
                    If bNoGaps AndAlso oDp1.Date(0) = dStartDate AndAlso oDp2.Date(0) = dStartDate Then
                        bAnyDpChanged = False
                        Exit Sub
                    End If
                ElseIf nNumRecsCount1 = nNumRecsNow1 Then
                    dStartDate = TIIf(oDp1.Date(0) > oDp2.Date(0), oDp1.Date(0), oDp2.Date(0))
                    dEndDate = TIIf(oDp1.Date(nNumRecsNow1 - 1) < oDp2.Date(nNumRecsNow2 - 1), oDp1.Date(nNumRecsNow1 - 1), oDp2.Date(nNumRecsNow2 - 1))
                    If Not oDpRef Is Nothing Then
                        If nNumRecsCount3 = nNumRecsNow3 Then
                            If nNumRecsNow1 > nNumRecsNow3 Then
                                oDp1 = CType(oDp1.CopyLastNumRec(nNumRecsNow3), CDP)
                                nNumRecsNow1 = nNumRecsNow3
                                nNumRecsCount1 = nNumRecsCount3
                            Else
                                oDpRef = CType(oDpRef.CopyLastNumRec(nNumRecsNow1), CDP)
                                nNumRecsNow3 = nNumRecsNow1
                                nNumRecsCount3 = nNumRecsCount1
                            End If
                            dStartDate = TIIf(dStartDate > oDpRef.Date(0), dStartDate, oDpRef.Date(0))
                        End If
                        dEndDate = TIIf(dEndDate < oDpRef.Date(nNumRecsNow3 - 1), dEndDate, oDpRef.Date(nNumRecsNow3 - 1))
                    End If
                ElseIf nNumRecsCount2 = nNumRecsNow2 Then
                    dStartDate = TIIf(oDp1.Date(0) > oDp2.Date(0), oDp1.Date(0), oDp2.Date(0))
                    dEndDate = TIIf(oDp1.Date(nNumRecsNow1 - 1) < oDp2.Date(nNumRecsNow2 - 1), oDp1.Date(nNumRecsNow1 - 1), oDp2.Date(nNumRecsNow2 - 1))
                    If Not oDpRef Is Nothing Then
                        If nNumRecsCount3 = nNumRecsNow3 Then
                            If nNumRecsNow2 > nNumRecsNow3 Then
                                oDp2 = CType(oDp2.CopyLastNumRec(nNumRecsNow3), CDP)
                                nNumRecsNow2 = nNumRecsNow3
                                nNumRecsCount2 = nNumRecsCount3
                            Else
                                oDpRef = CType(oDpRef.CopyLastNumRec(nNumRecsNow2), CDP)
                                nNumRecsNow3 = nNumRecsNow2
                                nNumRecsCount3 = nNumRecsCount2
                            End If
                            dStartDate = TIIf(dStartDate > oDpRef.Date(0), dStartDate, oDpRef.Date(0))
                        End If
                        dEndDate = TIIf(dEndDate < oDpRef.Date(nNumRecsNow3 - 1), dEndDate, oDpRef.Date(nNumRecsNow3 - 1))
                    End If
                Else
                    ' Neither pair series is gap-free. The end is the earliest last date among all
                    ' the series. The start is the reference's first date when the reference has
                    ' no gaps. Otherwise the start is nBarsToLoad bars of oPeriod before the end,
                    ' moved later if needed so it is no earlier than any series' first date. For
                    ' example, an end of 10:00 with 5-minute bars and 12 bars to load gives 09:00,
                    ' or 09:20 if oDp1 starts at 09:20.
                    dEndDate = TIIf(oDp1.Date(nNumRecsNow1 - 1) < oDp2.Date(nNumRecsNow2 - 1), oDp1.Date(nNumRecsNow1 - 1), oDp2.Date(nNumRecsNow2 - 1))
                    If Not oDpRef Is Nothing Then
                        dEndDate = TIIf(dEndDate < oDpRef.Date(nNumRecsNow3 - 1), dEndDate, oDpRef.Date(nNumRecsNow3 - 1))
                    End If
                    If Not oDpRef Is Nothing AndAlso nNumRecsCount3 = nNumRecsNow3 Then
                        dStartDate = oDpRef.Date(0)
                    Else
                        dStartDate = oDp1.ConvertTBOToDate(oDp1.ConvertDateToTBO(dEndDate, oPeriod.Periodicity, oPeriod.Compression) - nBarsToLoad, oPeriod.Periodicity, oPeriod.Compression)
                        If dStartDate < oDp1.Date(0) Then
                            dStartDate = oDp1.Date(0)
                        End If
                        If dStartDate < oDp2.Date(0) Then
                            dStartDate = oDp2.Date(0)
                        End If
                        If Not oDpRef Is Nothing AndAlso dStartDate < oDpRef.Date(0) Then
                            dStartDate = oDpRef.Date(0)
                        End If
                    End If
                End If

                ' Every path that did not exit early ends here, which trims the starts and fills
                ' gaps up to the chosen range.
                MakeDpsWithSameStartDate(oDp1, oDp2, oDpRef, dStartDate, dEndDate)
            End If
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), ErrorString)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + ErrorString, False)
        End Try
    End Sub

    ''' <summary>
    ''' For each series that is not Nothing, drops bars before dStartDate, keeping the last earlier
    ''' bar when no bar falls exactly on dStartDate. Then MakeNoGapDPs refills any series that has
    ''' gaps or holds fewer bars than the range expects. oDp1 is required; oDp2 and oDpRef may be
    ''' Nothing.
    ''' </summary>
    Public Shared Sub MakeDpsWithSameStartDate(ByRef oDp1 As CDP, ByRef oDp2 As CDP, ByRef oDpRef As CDP, ByVal dStartDate As DateTime, ByVal dEndDate As DateTime)
        Dim nIndex As Integer = 0
        Dim nNumExpectedRecs As Integer
        Dim nNumRecsCount1 As Integer, nNumRecsCount2 As Integer, nNumRecsCount3 As Integer
        Dim nNumRecsNow1 As Integer, nNumRecsNow2 As Integer, nNumRecsNow3 As Integer
        Dim ErrorString As String = String.Empty

        Try

            nNumRecsNow1 = oDp1.NumRec
            If Not oDp2 Is Nothing Then
                nNumRecsNow2 = oDp2.NumRec
            End If
            If Not oDpRef Is Nothing Then
                nNumRecsNow3 = oDpRef.NumRec
            End If

            'Trim the start of the data, so that all dps start at the same point.
            While dStartDate > oDp1.Date(nIndex)
                ' This needs a bar at or after dStartDate; otherwise the scan runs past the end
                ' and the failure lands in the catch below.
                nIndex += 1
            End While

            'Delete old bars
            If nIndex > 0 Then
                ' Steps back to the last bar before dStartDate when the date itself is missing.
                ' For bars at 09:20, 09:25 and 09:35 with a start of 09:30, the scan stops at
                ' index 2, steps back to 1, and keeps 09:25 and 09:35.
                If oDp1.Date(nIndex) > dStartDate Then nIndex -= 1
                oDp1 = oDp1.CopyLastNumRec(nNumRecsNow1 - nIndex)
                nNumRecsNow1 = oDp1.NumRec
            End If

            If Not oDp2 Is Nothing Then
                nIndex = 0
                While dStartDate > oDp2.Date(nIndex)
                    nIndex += 1
                End While
                If nIndex > 0 Then
                    If oDp2.Date(nIndex) > dStartDate Then nIndex -= 1
                    oDp2 = oDp2.CopyLastNumRec(nNumRecsNow2 - nIndex)
                    nNumRecsNow2 = oDp2.NumRec
                End If
                nIndex = 0
            End If

            If Not oDpRef Is Nothing Then
                While dStartDate > oDpRef.Date(nIndex)
                    nIndex += 1
                End While
                If nIndex > 0 Then
                    If oDpRef.Date(nIndex) > dStartDate Then nIndex -= 1
                    oDpRef = oDpRef.CopyLastNumRec(nNumRecsNow3 - nIndex)
                    nNumRecsNow3 = oDpRef.NumRec
                End If
            End If
            ' These counts are compared with the actual record counts below to find series that
            ' have gaps inside them.
            nNumRecsCount1 = oDp1.TradePeriodPC.NumTradeBarsBetween(oDp1.Date(0), oDp1.Date(nNumRecsNow1 - 1)) + 1
            If Not oDp2 Is Nothing Then
                nNumRecsCount2 = oDp2.TradePeriodPC.NumTradeBarsBetween(oDp2.Date(0), oDp2.Date(nNumRecsNow2 - 1)) + 1
            End If
            If Not oDpRef Is Nothing Then
                nNumRecsCount3 = oDpRef.TradePeriodPC.NumTradeBarsBetween(oDpRef.Date(0), oDpRef.Date(nNumRecsNow3 - 1)) + 1
            End If
            ' The expected count comes from oDp1's trading calendar between dStartDate and
            ' dEndDate, and it is used for all three series.
            nNumExpectedRecs = oDp1.TradePeriodPC.NumTradeBarsBetween(dStartDate, dEndDate) + 1
            ' A gap-free series is still refilled when it is too short. For example, with 100 bars
            ' expected, a series of 98 unbroken records goes through MakeNoGapDPs.
            If nNumRecsCount1 <> nNumRecsNow1 OrElse nNumRecsNow1 < nNumExpectedRecs Then
                MakeNoGapDPs(oDp1, nNumExpectedRecs, dStartDate, dEndDate)
                nNumRecsNow1 = oDp1.NumRec
            End If
            If Not oDp2 Is Nothing Then
                If nNumRecsCount2 <> nNumRecsNow2 OrElse nNumRecsNow2 < nNumExpectedRecs Then
                    MakeNoGapDPs(oDp2, nNumExpectedRecs, dStartDate, dEndDate)
                    nNumRecsNow2 = oDp2.NumRec
                End If
            End If
            If Not oDpRef Is Nothing Then
                If nNumRecsCount3 <> nNumRecsNow3 OrElse nNumRecsNow3 < nNumExpectedRecs Then
                    MakeNoGapDPs(oDpRef, nNumExpectedRecs, dStartDate, dEndDate)
                    nNumRecsNow3 = oDpRef.NumRec
                End If
            End If
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), ErrorString)
            ' After a logged failure, the ByRef series keep whatever copies were assigned before
            ' the error.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + ErrorString, False)
        End Try
    End Sub
#End Region

End Class
