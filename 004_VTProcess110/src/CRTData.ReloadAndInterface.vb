' Keeps one symbol's bar data in step with its data sources: it loads and reloads the per-period
' bar containers in maryPCS, patches the last bar from real-time quote fields, saves intraday
' bars, and answers field queries through the IOTRTData interface. LoadDataInternal is the common
' load path; ReloadDataEx tears everything down, rebuilds the trade-period references and empty
' CDP objects, then calls it with the path and source index remembered from the previous load.
' Group and pair-trader instances delegate loading to their child CRTData objects in mcolRTData
' and then build composite bars. Listeners in mcolNotify are told of reloads, connection and
' destruction, always while holding a lock on that collection.
Imports ZenveLor
Imports VelnoMex
Imports VTVotingEngine110
Imports VTIndi110
Imports QuariVex
Imports VTStrategyRunnerAPI110
Imports VTRTManager110
Imports System.Runtime.InteropServices

Partial Public Class CRTData
    Implements _
        IOTRTData, _
        IOTDataNotify


    ''' <summary>
    ''' Prepares a loaded bar container for use: optionally attaches trendline calculations,
    ''' rescales prices by a modifier, and attaches a fresh CProfitData. Index symbols derive the
    ''' modifier from the symbol's typical price and the last close; other symbols take it from the
    ''' trade period. The symbol object is disposed at the end, so it must not be kept beyond this
    ''' call.
    ''' </summary>
    Private Sub SetDPWithProfitDataNET( _
                ByVal bSetTrendlines As Boolean, _
                ByRef oDP As CDP, _
                ByVal nSymbolType As enuSymbolType, _
                ByVal oTP As INSTradePeriodPC, _
                ByVal oDPMgr As IOTDPMgr)

        ' With no bars there is nothing to scale and no last close to read, so the method leaves
        ' the container untouched.
        If oDP.NumRec = 0 Then
            Exit Sub
        End If

        If bSetTrendlines Then AttachTrendLineToDP(oDP)

        ' A modifier of 0 or 1 means no adjustment; both are filtered out before the data is
        ' rewritten.
        Dim lPriceModifier As Single

        ' Attach the Profit Data to the DP
        Dim lProfit As CProfitData
        Dim lSymbol As INSSymbol

        lSymbol = oDPMgr.GetSymbolObject(oDP)

        lProfit = New CProfitData

        ' For INDIs, we will set Pricemodifier based on typical price for the current symbol
        If nSymbolType = enuSymbolType.enuSymbolTypeIndex Then
            If oDP.NumRec > 0 Then
                lPriceModifier = lProfit.CalculatePriceAdjustment( _
                    lSymbol.TypicalPrice, _
                    (oDP.Close(oDP.NumRec - 1)))
            Else
                lPriceModifier = 0
            End If
        Else
            ' For stocks, lookup the price modifier (for adjusted prices)
            lPriceModifier = oTP.PriceModifier
        End If

        ' Modify the actual OVC data array. We are treating price modifier only as a
        ' historical price modifier. So it modifies all data, including realtime data
        If (lPriceModifier <> 0) And _
            (lPriceModifier <> 1) _
        Then
            oDP.AdjustDPDataWithPriceModifier(lPriceModifier)
        End If

        ' Profit data is computed after any price adjustment, so it sees the modified prices.
        lProfit.SetProfitData(lSymbol, oDP)
        oDP.ProfitData = lProfit

        lSymbol.Dispose()
    End Sub


    ''' <summary>
    ''' Ensures the container carries one trendline calculation for each of the terms 0, 1 and 2,
    ''' then asks it to update its calculations. Existence is checked by UniqueID, so calling this
    ''' repeatedly does not add duplicates.
    ''' </summary>
    Public Sub AttachTrendLineToDP(ByVal oDP As CDP)

        Dim lCalc As VTIndi110.CCalc_DPTrendLines
        Dim lTerm As Short
        Dim sStack As String = String.Empty

        ' Trendline Support

        Try

            If oDP Is Nothing Then Exit Sub

            For lTerm = 0 To 2

                lCalc = New VTIndi110.CCalc_DPTrendLines
                lCalc.Term = lTerm

                ' If there is none
                If Not oDP.CalculationExist(lCalc.UniqueID) Then
                    oDP.AddCalculation(lCalc)
                End If

            Next

            oDP.UpdateCalculations(0)

        Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sStack)
            modOTError.LogError( _
                ex, _
                Err.Number, _
                Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, _
                False)

            ' Clears the VB Err object so the logged error does not linger for later Err checks.
            Err.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Puts every period slot back into its not-loaded state: pending, outdated, not yet requested,
    ''' and with no buffered ticks. The option-chain flag is cleared as well.
    ''' </summary>
    Public Sub Reset()
        Dim sStack As String = String.Empty
        Dim lPC As Integer

        Try

            For lPC = 0 To mnPCCount - 1
                With maryPCS(lPC)
                    .DataLoadIsPending = True
                    .DataOutdated = True
                    .bDataRequested = False
                    .nTicks = 0
                End With
            Next

            mbOptionChainUpdated = False

        Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sStack)
            modOTError.LogError( _
                ex, _
                Err.Number, _
                Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, _
                False)

            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the index of the date in a sorted array that matches dSearchVal within one second,
    ''' or the nearest neighbour when none matches. Values at or before the first entry return 0 and
    ''' at or after the last return lNumVals - 1. Example with 10:00:00, 10:01:00, 10:02:00 and a
    ''' search for 10:01:30: index 1 differs by 30 s, so Low becomes 2; index 2 is later, so High
    ''' becomes 1 and the loop ends. bDefaultLow then picks 1 (10:01:00), otherwise 2 (10:02:00).
    ''' </summary>
    Private Function BinarySearchDate(ByRef adVals() As DateTime, _
                                        lNumVals As Integer, _
                                        ByVal dSearchVal As DateTime, _
                                        ByVal bDefaultLow As Boolean) As Integer

        Dim lCurPos As Integer
        Dim Low As Integer, High As Integer
        ' Two dates closer than this are treated as equal, so small timestamp differences still
        ' count as a hit.
        Dim dTolerance As New TimeSpan(0, 0, 1) ' 1 second

        Low = 0
        High = lNumVals - 1

        If dSearchVal <= adVals(Low) Then
            Return Low
        End If

        If dSearchVal >= adVals(High) Then
            Return High
        End If

        Do While High >= Low    'Keep checking until we find it or it can't be found
            lCurPos = (High + Low) \ 2 ' Divide By 2
            ' Both differences must be under the tolerance, which makes the test symmetric: the
            ' match may lie just before or just after the searched time.
            If dSearchVal - adVals(lCurPos) < dTolerance AndAlso adVals(lCurPos) - dSearchVal < dTolerance Then
                Return lCurPos
            End If

            If adVals(lCurPos) > dSearchVal Then
                High = lCurPos - 1 ' Too high
            Else
                Low = lCurPos + 1 ' Too low
            End If
        Loop


        ' if not found set lCurPos to closest

        ' Init the return value for if not found
        If High >= lNumVals Then
            lCurPos = lNumVals - 1
        ElseIf High < 0 Then
            lCurPos = 0
        Else
            ' After the loop High sits just below the insertion point, so High is the earlier
            ' neighbour and High + 1 the later one, clamped to the last index.
            If bDefaultLow Then
                lCurPos = High
            Else
                lCurPos = IIf(High + 1 < lNumVals, _
                                    High + 1, _
                                    High)
            End If
        End If

        Return lCurPos
    End Function

    ''' <summary>
    ''' Merges the current real-time quote fields into the last bar of period slot nIndex and
    ''' returns True only when the bar was rewritten. It returns False for a missing container, an
    ''' empty series, any zero OHLC field or unset trade time, a zero volume on an index, a quote
    ''' from another trade date, or no effective change. nFieldsMask tells which fields changed in
    ''' this update.
    ''' </summary>
    Private Function UpdateDailyBar(ByVal nIndex As Integer, ByVal nFieldsMask As Integer) As Boolean

        If maryPCS(nIndex).oDP Is Nothing Then _
            Exit Function

        ' If we are missing a field then just exit, get it all together next time or we will end up with a bar with
        ' a missing field like we saw with the NQ futures 6-12-2013
        If mdFieldTradeTime = Date.MinValue Or _
                mfFieldOpen = 0 Or _
                mfFieldHigh = 0 Or _
                mfFieldLow = 0 Or _
                mfFieldClose = 0 Then
            Return False
        End If

        Dim dLastDate As Date
        Dim dCurDate As Date
        Dim nLastIndex As Integer
        Dim sngClose As Single
        Dim sngHigh As Single
        Dim sngLow As Single
        Dim sngOpen As Single
        Dim sngVolume As Single

        ' NumRec is a count, so the last bar is at NumRec - 1.
        nLastIndex = maryPCS(nIndex).oDP.NumRec
        If nLastIndex <= 0 Then Return False

        If mnSymbolType = enuSymbolType.enuSymbolTypeIndex Then
            If mfFieldVolume = 0 Then
                Return False
            End If
        End If

        ' Get the current bar values
        With maryPCS(nIndex).oDP
            dLastDate = .Date(nLastIndex - 1)
            sngOpen = .Open(nLastIndex - 1)
            sngHigh = .High(nLastIndex - 1)
            sngLow = .Low(nLastIndex - 1)
            sngClose = .Close(nLastIndex - 1)
            sngVolume = .Volume(nLastIndex - 1)
        End With

        With maryPCS(nIndex)
            ' Create a date object with the new update time
            dCurDate = .oTradePeriodPC.MakeTradeDate(mdFieldTradeTime)

            ' A quote for a different trade date would start a new bar, which this method does not
            ' do; it only updates the existing last bar.
            If dCurDate <> dLastDate Then
                Return False
            End If

            ' Return if no change, we check date/vol twice when both vol and tr price are changed in the RTMgr
            ' equal enough if we round off the difference due to precision
            ' OK to round fieldclose since if both are zero we can assume there was no change
            ' High/low/close are converted to double before making the comparison
            If Math.Round(sngHigh, 6) = Math.Round(mfFieldHigh, 6) And _
                    Math.Round(sngLow, 6) = Math.Round(mfFieldLow, 6) And _
                    (.oPeriod.Periodicity <> enuPeriodicity.enuPeriodDaily Or _
                    Math.Round(sngOpen, 6) = Math.Round(mfFieldOpen, 6) And _
                    Math.Round(sngClose, 6) = Math.Round(mfFieldLast, 6) And _
                    Math.Round(mfFieldVolume, 2) = Math.Round(sngVolume, 2)) Then
                Return False
            End If

            ' Daily bars take each flagged field as is, since the quote already describes the
            ' whole day. In the mask, 1 flags open, 2 high, 4 low, 4194304 close and 128 volume.
            If .oPeriod.Periodicity = enuPeriodicity.enuPeriodDaily Then
                If (nFieldsMask And 1) <> 0 Then sngOpen = mfFieldOpen
                If (nFieldsMask And 2) <> 0 Then sngHigh = mfFieldHigh
                If (nFieldsMask And 4) <> 0 Then sngLow = mfFieldLow
                If (nFieldsMask And 4194304) <> 0 Then sngClose = mfFieldClose
                If (nFieldsMask And 128) <> 0 Then sngVolume = mfFieldVolume
            Else
                ' &H6 combines the high (2) and low (4) bits; an intraday bar is only widened by a
                ' new high or low, so without either there is nothing to do.
                If (nFieldsMask And &H6) = 0 Then Return False

                ' Bump high/low if needed
                If (nFieldsMask And 2) <> 0 Then
                    If mfFieldHigh > sngHigh Then sngHigh = mfFieldHigh
                End If
                If (nFieldsMask And 4) <> 0 Then
                    If mfFieldLow < sngLow Then sngLow = mfFieldLow
                End If
            End If

            ' Repairs bars whose low or high does not bound the other prices, for example open 10,
            ' high 9.5, low 9, close 10 gets high 10.
            If (nFieldsMask And OHLC_MASK) <> 0 Then
                ' Low must be the lowest price and High must be the highest price.
                If sngLow > sngOpen _
                    OrElse sngLow > sngHigh _
                    OrElse sngLow > sngClose Then
                    sngLow = Math.Min(sngLow, Math.Min(sngOpen, Math.Min(sngHigh, sngClose)))
                End If

                If sngHigh < sngOpen _
                    OrElse sngHigh < sngLow _
                    OrElse sngHigh < sngClose Then
                    sngHigh = Math.Max(sngHigh, Math.Max(sngOpen, Math.Max(sngLow, sngClose)))
                End If
            End If
        End With

        ' Update the daily bar
        With maryPCS(nIndex).oDP
            ' The date is rewritten unchanged; only the prices and volume change. The trailing 0
            ' passed to SetPrice is kept as it is.
            .SetDate(nLastIndex - 1, dLastDate)
            .SetPrice(nLastIndex - 1, sngOpen, sngHigh, sngLow, sngClose, sngVolume, 0)
        End With

        Return True

    End Function

    ''' <summary>
    ''' Interface entry point for loading; it forwards directly to LoadDataInternal.
    ''' </summary>
    Private Sub IOTRTData_LoadData( _
                ByVal sPath As String, _
                ByVal nSourceIndex As Short) _
    Implements IOTRTData.LoadData

        LoadDataInternal(sPath, nSourceIndex)

    End Sub

    ''' <summary>
    ''' Loads data for every period slot or, for group and pair-trader instances, for every child
    ''' instance, then notifies listeners. mbBusyLoadingData makes a nested or concurrent call
    ''' return at once, and the Finally block always clears it, even when loading throws.
    ''' </summary>
    Private Sub LoadDataInternal( _
                ByVal sPath As String, _
                ByVal nSourceIndex As Short)

        Dim bNeedNotify As Boolean
        Dim lPC As Integer

        Dim bIsPTFile As Boolean = False
        Dim nFLSource As Integer = 0

        If mbBusyLoadingData Then Exit Sub

        Try
            mbBusyLoadingData = True
            ' The path and source index are stored so ReloadDataEx can repeat the load later
            ' without being given them again.
            msPath = sPath
            mnSourceIndex = nSourceIndex

            ' Group and pair-trader instances hold no source data of their own; each child loads
            ' itself, and composite bars are built only if at least one child reported its load
            ' done.
            If mnSymbolType = enuSymbolType.enuSymbolTypeGroup OrElse mbPairTrader Then
                goProcess.ProcessIsDone = False

                Dim sec As CSymbol
                Dim loadData As CRTData

                ' One CSymbol is reused for every child to look up its path name and index, and
                ' the Finally block disposes it even if a child load throws.
                sec = New CSymbol()

                Try
                    For Each loadData In mcolRTData.Values

                        sec.SymType = loadData.SymbolType
                        sec.SetSymbol(loadData.Symbol, "CRTData.IOTRTData_LoadData")
                        goProcess.ProcessMajor = TL("%1: Loading data", loadData.Symbol)
                        loadData.LoadData(sec.PathName(), sec.PathIndex())

                        ' OR-accumulates the done flags, so a single finished child is enough to
                        ' trigger the composite rebuild.
                        bNeedNotify = bNeedNotify Or loadData.DataLoadDone
                    Next
                Finally
                    sec.Dispose()
                End Try

                goProcess.ProcessMajor = ""
                goProcess.ProcessIsDone = True

                If bNeedNotify Then
                    For lPC = 0 To mnPCCount - 1
                        CompositeCreateDP(maryPCS(lPC).oPeriod.Periodicity, maryPCS(lPC).oPeriod.Compression)
                    Next
                End If

            Else
                ' In a test profile the symbol's FLSource integer is read from a temporary
                ' CSymbol, which is disposed right away.
                If goWorld.IsTestProfile Then
                    Dim lSym As CSymbol

                    lSym = New CSymbol
                    Try
                        lSym.SymType = mnSymbolType
                        lSym.SetSymbol(msSymbol, "CRTData.IOTRTData_LoadData")
                        nFLSource = lSym.GetFieldInteger("FLSource")
                    Finally
                        lSym.Dispose()
                    End Try
                End If

                ' True when no profile exists or the profile mode is anything other than
                ' enuInvalid; in that case the reload notifications below are skipped.
                bIsPTFile = If(goProfile Is Nothing OrElse goProfile.ProfileMode <> enuProfileMode.enuInvalid, True, _
                                False)

                bNeedNotify = False

                ' Each period slot is loaded in turn, always with the same False and True
                ' arguments.
                For lPC = 0 To mnPCCount - 1
                    LoadDataByIndex(lPC, False, True)
                Next

                bNeedNotify = DataLoadDone

                ' Reduce any intraday bars that were not compressed during the rollover
                If goWorld IsNot Nothing AndAlso goWorld.ProfileMode = enuProfileMode.enuInvalid Then
                    ' Bar reduction runs only when a world object exists and its profile mode is
                    ' enuInvalid.
                    ReduceBars(False, True)
                End If

                ' Sends one reload notification per period, carrying that period's periodicity and
                ' compression, to each non-null listener. The lock is taken per period, not across
                ' the whole loop.
                If bNeedNotify And Not bIsPTFile Then
                    For lPC = 0 To mnPCCount - 1
                        SyncLock mcolNotify
                            For Each notify As IOTDataNotify In mcolNotify
                                If Not notify Is Nothing Then
                                    notify.NotifyChange( _
                                        Me, _
                                        enuDataChangedType.lDataTypeReload, _
                                        maryPCS(lPC).oPeriod.Periodicity, _
                                        maryPCS(lPC).oPeriod.Compression)
                                End If
                            Next
                        End SyncLock
                    Next
                End If

                ' Quote fields are loaded before the net change is computed, because
                ' CalculateNetChange writes its results into mfFieldNet and mfFieldNetPct.
                LoadDataFields()

                CUtility.CalculateNetChange( _
                    GetNetChangeDP(), _
                    -1, _
                    mfFieldNet, _
                    mfFieldNetPct)

                ' A connection notification with zero periodicity and compression always follows,
                ' even when no reload notification was sent.
                SyncLock mcolNotify
                    For Each notify As IOTDataNotify In mcolNotify
                        If Not notify Is Nothing Then
                            notify.NotifyChange(Me, _
                                                enuDataChangedType.lDataTypeConnection, _
                                                0, _
                                                0)
                        End If
                    Next
                End SyncLock
            End If

        Finally
            mbBusyLoadingData = False

        End Try

    End Sub

    ''' <summary>
    ''' Public reload that always asks for notification and logs, rather than rethrows, exceptions
    ''' accepted by the native-exception filter.
    ''' </summary>
    Public Sub ReloadData(ByVal bDelete As Boolean, ByVal bDownload As Boolean) _
    Implements IOTRTData.ReLoadData

        Dim sStack As String = String.Empty

        Try

            ReloadDataEx(bDelete, bDownload, True)

        Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sStack)
            modOTError.LogError( _
                ex, _
                Err.Number, _
                Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, _
                False)

            Err.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds all period data from scratch. The order matters: existing data is destroyed and the
    ''' data-server handle closed before the cache is optionally compacted and new containers are
    ''' created, and the handle is reopened only after fresh containers exist.
    ''' </summary>
    Friend Sub ReloadDataEx(ByVal bDelete As Boolean, ByVal bDownload As Boolean, ByVal bNotify As Boolean)

        Dim lPC As Integer
        Dim oAnalyze As CAnalyze

        oAnalyze = Nothing

        ' dispose and reload the data from scratch from cache

        Destroy()

        goDataServer.CloseHandle(Me, True, "CRTData.ReloadDataEx")

        If bDelete Then
            CompactData(True)
        End If

        For lPC = 0 To mnPCCount - 1
            With maryPCS(lPC)
                ' Chooses trade-period arguments in three cases: no base periodicity uses the
                ' period itself; calculated time-based periods use the base periodicity for both
                ' pairs; others pass period and base separately. In every case the all-sessions
                ' exchange is used only when mbAllSessions is set and the base periodicity ranks
                ' below daily in the enum.
                If .oPeriod.BasePeriodicity = enuPeriodicity.enuPeriodInvalid Then
                    .oTradePeriodPC = goTradePeriodMgr.GetReferenceEx(msSymbol, msCountry, TIIf(mbAllSessions AndAlso (.oPeriod.BasePeriodicity < enuPeriodicity.enuPeriodDaily), msExchangeAll, msExchange), _
                                                                      .oPeriod.Periodicity, .oPeriod.Compression, 1, 1, 0, 0, -100, False, Nothing)
                ElseIf .oPeriod.Calculated AndAlso .oPeriod.TimeBased Then
                    .oTradePeriodPC = goTradePeriodMgr.GetReferenceEx(msSymbol, msCountry, TIIf(mbAllSessions AndAlso (.oPeriod.BasePeriodicity < enuPeriodicity.enuPeriodDaily), msExchangeAll, msExchange), _
                                                                      .oPeriod.BasePeriodicity, .oPeriod.BaseCompression, .oPeriod.BasePeriodicity, .oPeriod.BaseCompression, 0, 0, -100, False, Nothing)
                Else
                    .oTradePeriodPC = goTradePeriodMgr.GetReferenceEx(msSymbol, msCountry, TIIf(mbAllSessions AndAlso (.oPeriod.BasePeriodicity < enuPeriodicity.enuPeriodDaily), msExchangeAll, msExchange), _
                                                                      .oPeriod.Periodicity, .oPeriod.Compression, .oPeriod.BasePeriodicity, .oPeriod.BaseCompression, 0, 0, -100, False, Nothing)
                End If
                ' Each slot gets a new, empty CDP, so no bars from before the reload survive.
                .oDP = New CDP()
                InitializeDP(.oDP, .oPeriod)
            End With
        Next lPC


        ' The real-time handle is reopened only for enabled instances with a native data source;
        ' others reload from cache only.
        If mbEnabled And mbNativeDataSource Then
            goDataServer.OpenHandle(Me, msSymbol, msCountry, msExchange, mnSymbolType, "CRTData.ReloadDataEx")
        End If
        ' Any analysis object for this symbol is asked to re-vote and is then released, so it is
        ' not held beyond this call.
        oAnalyze = goAnalyzeServer.GetReference(msSymbol, msCountry, msExchange, mnSymbolType, Nothing)
        If Not oAnalyze Is Nothing Then
            oAnalyze.Revote()
            goAnalyzeServer.FreeReference(oAnalyze, Nothing)
        End If

        ' Reuses msPath and mnSourceIndex from the previous load.
        LoadDataInternal(msPath, mnSourceIndex)

        If bDownload Then
            RequestMissingData(True)
        End If

    End Sub


    ''' <summary>
    ''' Writes intraday bars to storage for each time-based slot that has finished loading and is
    ''' not yet saved. Groups and data-server EOD mode save nothing.
    ''' </summary>
    Private Sub IOTRTData_SaveData() Implements IOTRTData.SaveData
        Dim bSomethingSaved As Boolean = False

        If mnSymbolType = enuSymbolType.enuSymbolTypeGroup Then
            Exit Sub
        End If

        If goDataServer.EOD Then
            Exit Sub
        End If

        Dim lPC As Integer
        Dim lLastIndex As Integer

        For lPC = 0 To mnPCCount - 1
            With maryPCS(lPC)
                ' Don't ever save daily or longer periodicity
                If Not .DataLoadIsPending AndAlso _
                        .oPeriod.TimeBased AndAlso _
                        Not .bDataSavedUpToDate Then
                    ' Buffered ticks are first folded into the container so the saved bars include
                    ' them.
                    If .nTicks > 0 Then
                        ' Just need to put the ticks into the OVC control
                        lLastIndex = .oDP.ProcessTicks(.adTimes, .afPrices, .afVolume, .nTicks)
                    End If
                    ' First save current PC requested
                    If .oDP.NumRec > 0 Then
                        SaveDP(.oDP, .oPeriod.Periodicity, .oPeriod.Compression, .MinRecs, .dStartDateRequested)
                    End If


                    ' Marked as saved even when there were no bars, so an empty slot is not
                    ' revisited until the flag is cleared again.
                    .bDataSavedUpToDate = True
                End If
            End With
        Next

    End Sub

    ''' <summary>
    ''' Tells every listener about destruction before the containers are disposed, so listeners are
    ''' notified while the data still exists. Option data is unloaded from the options manager
    ''' before its container is disposed.
    ''' </summary>
    Private Sub IOTRTData_Dispose() Implements IOTRTData.Dispose

        Dim lPC As Integer

        SyncLock mcolNotify
            For Each notify As IOTDataNotify In mcolNotify
                If Not notify Is Nothing Then
                    notify.NotifyChange(Me, _
                                        enuDataChangedType.lDataTypeDestroyed, _
                                        0, _
                                        0)
                End If
            Next
        End SyncLock

        For lPC = 0 To mnPCCount - 1
            If Not maryPCS(lPC).oDP Is Nothing Then
                If Not (maryPCS(lPC).oDP.OptionData) Is Nothing Then
                    goOptionsDataManager.UnloadOptionable(maryPCS(lPC).oDP.OptionData)
                End If
                DirectCast(maryPCS(lPC).oDP, IDisposable).Dispose()
            End If
            ' Slots are marked pending and not loaded, so they read as unloaded after disposal.
            maryPCS(lPC).DataLoadIsPending = True
            maryPCS(lPC).InitialDataLoaded = False
        Next

        mbCallLoadOTData = False
        mdStartDate = Nothing
        mbAdjustNumRec = False
        mfSavedPriceModifier = 0
        mfPriceModifier = 0
        mbIsDisposed = True
        mbOptionChainUpdated = False

    End Sub

    ''' <summary>
    ''' Only the trade-time field is a date; any other field falls through and returns the default
    ''' Date value.
    ''' </summary>
    Private Function IOTRTData_GetRTFieldDate(ByVal nField As enuField) As Date _
    Implements IOTRTData.GetRTFieldDate
        Select Case nField

            Case enuField.enuFieldTradeTime
                Return (mdFieldTradeTime)

        End Select
    End Function

    ''' <summary>
    ''' Returns the numeric real-time quote fields; a field not listed falls through and returns 0.
    ''' </summary>
    Private Function IOTRTData_GetRTFieldDouble(ByVal nField As enuField) As Double _
        Implements IOTRTData.GetRTFieldDouble

        Select Case nField

            Case enuField.enuFieldOpen
                Return (mfFieldOpen)
            Case enuField.enuFieldHigh
                Return (mfFieldHigh)
            Case enuField.enuFieldLow
                Return (mfFieldLow)
            Case enuField.enuFieldLast
                Return (mfFieldLast)
            Case enuField.enuFieldClose
                Return (mfFieldClose)
            Case enuField.enuFieldPrevClose
                Return (mfFieldPrevClose)
            Case enuField.enuFieldBid
                Return (mfFieldBid)
            Case enuField.enuFieldAsk
                Return (mfFieldAsk)
            Case enuField.enuFieldVolume
                Return (mfFieldVolume)
            Case enuField.enuFieldOpenInt
                Return (mfFieldOpenInt)
            Case enuField.enuFieldTradeSize
                Return (mfFieldTradeSize)
            Case enuField.enuFieldBidSize
                Return (mfFieldBidSize)
            Case enuField.enuFieldAskSize
                Return (mfFieldAskSize)
            Case enuField.enuField52WeekHigh
                Return (mfField52WeekHigh)
            Case enuField.enuField52WeekLow
                Return (mfField52WeekLow)
            Case enuField.enuFieldNet
                Return (mfFieldNet)
            Case enuField.enuFieldNetPct
                Return (mfFieldNetPct)

        End Select
    End Function

    ''' <summary>
    ''' Returns the text fields for bid exchange, ask exchange and bid indicator; any other field
    ''' gives an empty string.
    ''' </summary>
    Private Function IOTRTData_GetRTFieldString(ByVal nField As enuField) As String _
    Implements IOTRTData.GetRTFieldString

        Select Case nField

            Case enuField.enuFieldBidExchange
                Return (msFieldBidExchange)
            Case enuField.enuFieldAskExchange
                Return (msFieldAskExchange)
            Case enuField.enuFieldBidIndicator
                Return (msFieldBidIndicator)
            Case Else
                Return ("")
        End Select

    End Function

    ''' <summary>
    ''' Returns any single field as text, formatting numbers and the trade time with CStr, which
    ''' follows the current culture. String fields are returned unchanged, and enuFieldAll or an
    ''' unlisted field gives an empty string.
    ''' </summary>
    Private Function IOTRTData_GetRTStatistic(ByVal nField As enuField) As String _
        Implements IOTRTData.GetRTStatistic

        Select Case nField

            Case enuField.enuFieldOpen
                Return (CStr(mfFieldOpen))
            Case enuField.enuFieldHigh
                Return (CStr(mfFieldHigh))
            Case enuField.enuFieldLow
                Return (CStr(mfFieldLow))
            Case enuField.enuFieldLast
                Return (CStr(mfFieldLast))
            Case enuField.enuFieldClose
                Return (CStr(mfFieldClose))
            Case enuField.enuFieldPrevClose
                Return (CStr(mfFieldPrevClose))
            Case enuField.enuFieldBid
                Return (CStr(mfFieldBid))
            Case enuField.enuFieldAsk
                Return (CStr(mfFieldAsk))
            Case enuField.enuFieldVolume
                Return (CStr(mfFieldVolume))
            Case enuField.enuFieldOpenInt
                Return (CStr(mfFieldOpenInt))
            Case enuField.enuFieldTradeSize
                Return (CStr(mfFieldTradeSize))
            Case enuField.enuFieldBidSize
                Return (CStr(mfFieldBidSize))
            Case enuField.enuFieldAskSize
                Return (CStr(mfFieldAskSize))
            Case enuField.enuFieldBidExchange
                Return (msFieldBidExchange)
            Case enuField.enuFieldAskExchange
                Return (msFieldAskExchange)
            Case enuField.enuFieldTradeTime
                Return (CStr(mdFieldTradeTime))
            Case enuField.enuField52WeekHigh
                Return (CStr(mfField52WeekHigh))
            Case enuField.enuField52WeekLow
                Return (CStr(mfField52WeekLow))
            Case enuField.enuFieldNet
                Return (CStr(mfFieldNet))
            Case enuField.enuFieldNetPct
                Return (CStr(mfFieldNetPct))
            Case enuField.enuFieldBidIndicator
                Return (msFieldBidIndicator)
            Case enuField.enuFieldAll
                ' no opinion
                Return ("")
            Case Else
                ' no opinion
                Return ("")
        End Select

    End Function


End Class
