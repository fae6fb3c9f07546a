' Rebuilds derived bar series, such as volume, Renko, range, point-and-figure and Heikin-Ashi,
' from base price arrays, and serves pair-ratio and base-bar lookups. Calculate dispatches on the
' period's periodicity. Most builders replay each input bar as one or more ticks into a temporary
' CDP set up through InitializeInternal with this instance's symbol and period settings. They then
' replace the caller's ByRef arrays and bar count with that instance's output. The builders also
' set mdLastCalcDate, which NewBarInBasePC and GetBarFromBasePC compare against the base data
' provider's newest bar to tell when a new base bar has arrived.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports ZenveLor
Imports VelnoMex.CPeriod
Imports VelnoMex.modGlobals
Imports VelnoMex.modUtility
Imports VelnoMex.modMath
Imports VelnoMex.modPrice
Imports ZenveLor.modGlobals
Imports ZenveLor.modMain
Imports ZenveLor.modStrings
Imports VelnoMex.modUtilityMain
Imports System.Threading
Imports ZenveLor.modPrice
Imports ZenveLor.CCOTFilter
Imports ZenveLor.CCOTConfig
Imports ZenveLor.modAppStrings
Imports ZenveLor.modOTError
Imports ZenveLor.CUR_SAR_SAF

Partial Public Class CDP
    Inherits COTDPBase
    Implements IDisposable

    'Local copies of arrays as calculated by the engine

    Public Overrides ReadOnly Property PairWeight2(ByVal nRec As Integer) As Single
        Get
            Dim sTrace As String = String.Empty

            Try

                ' In pair-trader mode, a fixed second weight of 1 is returned as is. Otherwise the
                ' weight is the negated ratio for the record, so a ratio of 1.5 at nRec gives
                ' -1.5. Outside pair mode, mfPairWt2 applies to every record.
                If mbPairTrader Then
                    If mfPairWt2 = 1 Then
                        Return 1
                    Else
                        ' A missing ratio array, or an nRec at or past its end, yields 0 instead
                        ' of raising an index error.
                        If mafRatios Is Nothing OrElse mafRatios.Length <= nRec Then
                            Return 0
                        Else
                            Return -mafRatios(nRec)
                        End If
                    End If
                Else
                    Return mfPairWt2
                End If

            Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sTrace)
                ' The When filter runs before unwinding and fills sTrace with native details.
                ' After logging, the Get falls through and returns the default Single, 0.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Stores the caller's array reference, not a copy, under the writer lock and flags the data as
    ''' dirty. Later edits the caller makes to that array therefore show through PriceRatio and
    ''' PairWeight2.
    ''' </summary>
    Public Sub SetArrPairRatio(ByRef afRatio() As Single)
        Dim sTrace As String = String.Empty

        Try

            ' The wait is bounded by TIMEOUT. If the lock is not obtained, the inner Try is never
            ' entered, so no release is attempted for a lock that was never held.
            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                mafRatios = afRatio
                mbDirty = True
            Finally
                ' Releasing in Finally keeps the lock from staying held if either assignment
                ' throws.
                moDataLock.ReleaseWriterLock()
            End Try

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
        End Try
    End Sub
    Public ReadOnly Property PriceRatio(ByVal nRec As Integer) As Single
        Get
            Dim sTrace As String = String.Empty

            Try

                ' Uses the same bound as PairWeight2: nRec must be below Length, else 0. The read
                ' takes no lock.
                If mafRatios Is Nothing OrElse mafRatios.Length < nRec + 1 Then
                    Return 0
                Else
                    Return mafRatios(nRec)
                End If

            Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
            End Try
        End Get
    End Property

    Private Function Calculate(ByVal nMaxNumBars As Integer, ByRef nNumBars As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, ByRef adDate() As Date, ByRef adCloseDate() As Date, ByRef anTBO() As Integer) As Boolean
        Dim bSuccess As Boolean

        bSuccess = True

        ' The ByRef arrays hold the base bars on entry. Builders that rebuild replace them
        ' wholesale, along with nNumBars. A periodicity with no case leaves everything untouched
        ' and reports success.
        Select Case moPeriod.Periodicity
            Case enuPeriodicity.enuPeriodTicks
                bSuccess = CalculateTicks(nNumBars, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, adDate, adCloseDate, anTBO)
            ' Volume periods go to CalculateGeneric, which feeds only each bar's close as a tick.
            Case enuPeriodicity.enuPeriodVolume, enuPeriodicity.enuPeriodTicks
                bSuccess = CalculateGeneric(nMaxNumBars, nNumBars, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, adDate, adCloseDate, anTBO)
            Case enuPeriodicity.enuPeriodHeikinAshi
                bSuccess = CalculateHeikinAshi(nMaxNumBars, nNumBars, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, adDate, adCloseDate, anTBO)
            ' These non-time-based types go to CalculateGenericEx, which can also feed open, high
            ' and low when mbUseOHLCForNTB is set.
            Case enuPeriodicity.enuPeriodPointAndFigure, _
                enuPeriodicity.enuPeriodRenko, _
                enuPeriodicity.enuPeriodRange
                bSuccess = CalculateGenericEx(nMaxNumBars, nNumBars, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, adDate, adCloseDate, anTBO)
            Case Else
                bSuccess = True
        End Select

        Return bSuccess

    End Function
    ''' <summary>
    ''' Keeps the tick prices and dates as they are. It only recreates the open-interest array,
    ''' which is all zeros after ReDim, and fills the close dates. With nNumBars of 0, both ReDims
    ''' give empty arrays and the loop does not run.
    ''' </summary>
    Private Function CalculateTicks(ByRef nNumBars As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, ByRef adDate() As Date, ByRef adCloseDate() As Date, ByRef anTBO() As Integer) As Boolean
        Dim i As Integer
        Dim oTP As INSTradePeriodPC

        ReDim afOpenInt(0 To nNumBars - 1)
        ReDim adCloseDate(0 To nNumBars - 1)

        ' Each tick's close date comes from a one-minute trade period, following the intraday
        ' close-time comment below.
        oTP = Me.TradePeriod(enuPeriodicity.enuPeriodMinutes, 1)

        'compute the intraday close time of each tick and update the close date array
        For i = 0 To nNumBars - 1
            adCloseDate(i) = oTP.MakeBarCloseDate(adDate(i))
        Next i

        Return True

    End Function
    Private Function CalculateGeneric(ByVal nMaxNumBars As Integer, ByRef nNumBars As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, ByRef adDate() As Date, ByRef adCloseDate() As Date, ByRef anTBO() As Integer) As Boolean
        Dim i As Integer
        Dim nOldStart As Integer
        Dim nLastCalcRec As Integer
        Dim oNewDP As CDP

        oNewDP = New CDP()
        ' False keeps the temporary builder from being registered on the shared trade period
        ' through SetDP.
        oNewDP.InitializeInternal(msSymbol, msCountry, msExchange, mnSymbolType, mdTickSize, moPeriod, moTradePeriodPC, moDPMgr, moCOTCmdtyData, moSeasonalityData, False)
        ' Reserves room for the kept records plus the larger of the incoming and maximum bar
        ' counts. For example, 100 kept bars with 500 incoming and a maximum of 300 reserve 600.
        oNewDP.InitialSize = mlNumRec + Math.Max(nNumBars, nMaxNumBars)

        'If backfilling (data is going backwards)..
        If mnCalcParamUnit = enuPriceUnit.enuPriceUnitPoints Then

            'Load the data in reverse order...
            For i = nNumBars - 1 To 0 Step -1
                ' Only the close of each input bar is replayed, starting from the newest input bar
                ' and moving back.
                oNewDP.ProcessTick(adDate(i), afClose(i), afVolume(i), False, True, 0)
                ' Stops once the built bars reach 1.2 times the maximum. With nMaxNumBars of 1000,
                ' the loop stops at 1200 bars, and nOldStart then holds the oldest input index
                ' reached.
                If oNewDP.NumRec >= 1.2 * nMaxNumBars Then
                    nOldStart = i
                    Exit For
                End If
            Next i
            oNewDP.Dispose()

        End If

        'Now, if we have kept existing data, continue adding bars to the end
        If mlNumRec > 0 Then

            ' When this instance already has bars, its last bar seeds the new series, and its
            ' close date is copied across so later ticks build on that bar.
            Call oNewDP.AddBar(madDate(mlNumRec - 1), 0, mafOpen(mlNumRec - 1), mafHigh(mlNumRec - 1), mafLow(mlNumRec - 1), mafClose(mlNumRec - 1), mafVolume(mlNumRec - 1), mafOpenInt(mlNumRec - 1), False)
            oNewDP.madCloseDate(oNewDP.NumRec - 1) = madCloseDate(mlNumRec - 1)

        Else
            ' With no kept bars, the start index moves forward to a calendar boundary whose size
            ' depends on how many daily bars the data spans.
            nOldStart = AdjustStartRec(TradePeriod(enuPeriodicity.enuPeriodDaily, 1), adDate, nNumBars, nOldStart)
        End If

        ' When the feed is intraday and the base periodicity is not ticks, the last input bar is
        ' left out. For 10 bars, indices 0 to 8 are processed in that case, and 0 to 9 otherwise.
        nLastCalcRec = TIIf(Not (goIDataServer.IntradayDataFeed AndAlso moPeriod.BasePeriodicity <> enuPeriodicity.enuPeriodTicks), nNumBars - 1, nNumBars - 2)

        ' The clamp keeps the index at 0 when a single input bar would otherwise give -1.
        If nLastCalcRec < 0 Then nLastCalcRec = 0

        'Now process the rest of the bars
        For i = nOldStart To nLastCalcRec
            oNewDP.ProcessTick(adDate(i), afClose(i), afVolume(i), False, True, 0)
        Next i

        ' Records the date of the last input bar consumed. The base-bar helpers later compare
        ' their newest bar against this date.
        mdLastCalcDate = adDate(nLastCalcRec)
        mdOpenCalcDate = oNewDP.mdOpenCalcDate

        'Give the arrays to the parent..
        nNumBars = oNewDP.NumRec
        ' Output arrays come from the temporary builder's Arr properties. Only the close-date
        ' array is explicitly cloned, and it is left unchanged when the builder has none.
        afOpen = oNewDP.ArrOpen
        afHigh = oNewDP.ArrHigh
        afLow = oNewDP.ArrLow
        afClose = oNewDP.ArrClose
        afVolume = oNewDP.ArrVolume
        afOpenInt = oNewDP.ArrOpenInt
        adDate = oNewDP.ArrDate
        If Not oNewDP.madCloseDate Is Nothing Then
            adCloseDate = oNewDP.madCloseDate.Clone
        End If
        anTBO = oNewDP.ArrTBO

        ' Success means at least one bar was built.
        Return oNewDP.NumRec > 0
    End Function

    ''' <summary>
    ''' Converts every input bar with its full open, high, low and close, without the backfill
    ''' window or start-date adjustment. anTBO is left as passed in.
    ''' </summary>
    Private Function CalculateHeikinAshi(ByVal nMaxNumBars As Integer, ByRef nNumBars As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, ByRef adDate() As Date, ByRef adCloseDate() As Date, ByRef anTBO() As Integer) As Boolean
        Dim i As Integer
        Dim nOldStart As Integer
        Dim nLastCalcRec As Integer
        Dim oNewDP As CDP

        oNewDP = New CDP()
        oNewDP.InitializeInternal(msSymbol, msCountry, msExchange, mnSymbolType, mdTickSize, moPeriod, moTradePeriodPC, moDPMgr, moCOTCmdtyData, moSeasonalityData, False)
        ' Sized to the input count, because Heikin-Ashi produces at most one bar per input bar.
        oNewDP.InitialSize = nNumBars

        nOldStart = 0
        ' The whole input range is processed, with no intraday exclusion of the last bar.
        nLastCalcRec = nNumBars - 1
        For i = nOldStart To nLastCalcRec
            oNewDP.ProcessTickHeikinAshi(adDate(i), afOpen(i), afHigh(i), afLow(i), afClose(i), afVolume(i), True, False, 0)
        Next i

        mdLastCalcDate = adDate(nLastCalcRec)
        mdOpenCalcDate = oNewDP.mdOpenCalcDate

        'Give the arrays to the parent..
        nNumBars = oNewDP.NumRec
        afOpen = oNewDP.ArrOpen
        afHigh = oNewDP.ArrHigh
        afLow = oNewDP.ArrLow
        afClose = oNewDP.ArrClose
        afVolume = oNewDP.ArrVolume
        afOpenInt = oNewDP.ArrOpenInt
        adDate = oNewDP.ArrDate
        If Not oNewDP.madCloseDate Is Nothing Then
            adCloseDate = oNewDP.madCloseDate.Clone
        End If

        Return oNewDP.NumRec > 0
    End Function

    Private Function CalculateGenericEx(ByVal nMaxNumBars As Integer, ByRef nNumBars As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, ByRef adDate() As Date, ByRef adCloseDate() As Date, ByRef anTBO() As Integer) As Boolean
        Dim i As Integer
        Dim nOldStart As Integer
        ' j is reset to 0 for each input bar and passed to ProcessTick. The extra ticks for a bar
        ' are stamped j + 1 milliseconds after the bar's date, so they come after its first tick.
        Dim nLastCalcRec, j As Integer
        Dim oNewDP As CDP

        oNewDP = New CDP()
        oNewDP.InitializeInternal(msSymbol, msCountry, msExchange, mnSymbolType, mdTickSize, moPeriod, moTradePeriodPC, moDPMgr, moCOTCmdtyData, moSeasonalityData, False)
        oNewDP.InitialSize = mlNumRec + Math.Max(nNumBars, nMaxNumBars)

        'If backfilling (data is going backwards)..
        If mnCalcParamUnit = enuPriceUnit.enuPriceUnitPoints Then
            'Load the data in reverse order...
            For i = nNumBars - 1 To 0 Step -1
                j = 0
                If mbUseOHLCForNTB Then
                    'For volume bars, needed to know the direction of
                    'volume, so process the high/low for those.
                    oNewDP.ProcessTick(adDate(i), afClose(i), afVolume(i), False, True, j)
                    ' Walking backward in time, an up bar is fed close, high, low, open, which is
                    ' its likely path reversed. A down bar is fed close, low, high, open.
                    If afClose(i) > afOpen(i) Then
                        'up bar
                        oNewDP.ProcessTick(adDate(i).AddMilliseconds(j + 1), afHigh(i), afVolume(i), False, True, j)
                        oNewDP.ProcessTick(adDate(i).AddMilliseconds(j + 1), afLow(i), afVolume(i), False, True, j)
                    Else
                        'down bar
                        oNewDP.ProcessTick(adDate(i).AddMilliseconds(j + 1), afLow(i), afVolume(i), False, True, j)
                        oNewDP.ProcessTick(adDate(i).AddMilliseconds(j + 1), afHigh(i), afVolume(i), False, True, j)
                    End If
                    oNewDP.ProcessTick(adDate(i).AddMilliseconds(j + 1), afOpen(i), afVolume(i), False, True, j)
                Else
                    oNewDP.ProcessTick(adDate(i), afClose(i), afVolume(i), False, True, j)
                End If
                ' Stops once the built bar count exceeds 1.2 times the maximum. With a maximum of
                ' 1000, the loop stops at 1201 bars.
                If oNewDP.NumRec > 1.2 * nMaxNumBars Then
                    nOldStart = i
                    Exit For
                End If
            Next i
            oNewDP.Dispose()
        End If

        'Now, if we have kept existing data, continue adding bars to the end
        If mlNumRec > 0 Then

            Call oNewDP.AddBar(madDate(mlNumRec - 1), 0, mafOpen(mlNumRec - 1), mafHigh(mlNumRec - 1), mafLow(mlNumRec - 1), mafClose(mlNumRec - 1), mafVolume(mlNumRec - 1), mafOpenInt(mlNumRec - 1), False)
            oNewDP.madCloseDate(oNewDP.NumRec - 1) = madCloseDate(mlNumRec - 1)

        Else
            nOldStart = AdjustStartRec(TradePeriod(enuPeriodicity.enuPeriodDaily, 1), adDate, nNumBars, nOldStart)
        End If

        ' Same last-bar rule as CalculateGeneric: the newest input bar is skipped for an intraday
        ' feed whose base periodicity is not ticks.
        nLastCalcRec = TIIf(Not (goIDataServer.IntradayDataFeed AndAlso moPeriod.BasePeriodicity <> enuPeriodicity.enuPeriodTicks), nNumBars - 1, nNumBars - 2)

        If nLastCalcRec < 0 Then nLastCalcRec = 0

        'Now process the rest of the bars
        For i = nOldStart To nLastCalcRec
            j = 0
            ' Forward in time, the open comes first. An up bar then visits the low before the
            ' high, and a down bar the high before the low. For example, O 10, H 12, L 9, C 11 is
            ' fed as 10, 9, 12, 11.
            If mbUseOHLCForNTB Then
                'For volume bars, needed to know the direction of
                'volume, so process the high/low for those.
                oNewDP.ProcessTick(adDate(i), afOpen(i), afVolume(i), False, True, j)
                If afClose(i) > afOpen(i) Then
                    'up bar
                    oNewDP.ProcessTick(adDate(i).AddMilliseconds(j + 1), afLow(i), afVolume(i), False, True, j)
                    oNewDP.ProcessTick(adDate(i).AddMilliseconds(j + 1), afHigh(i), afVolume(i), False, True, j)
                Else
                    'down bar
                    oNewDP.ProcessTick(adDate(i).AddMilliseconds(j + 1), afHigh(i), afVolume(i), False, True, j)
                    oNewDP.ProcessTick(adDate(i).AddMilliseconds(j + 1), afLow(i), afVolume(i), False, True, j)
                End If
            End If
            ' The close is fed for every bar. Without OHLC replay it is the only tick, still
            ' stamped j + 1 milliseconds after the bar's date.
            oNewDP.ProcessTick(adDate(i).AddMilliseconds(j + 1), afClose(i), afVolume(i), False, True, j)
        Next i

        ' Marks the last consumed input bar's date for the base-bar helpers.
        mdLastCalcDate = adDate(nLastCalcRec)
        mdOpenCalcDate = oNewDP.mdOpenCalcDate

        'Give the arrays to the parent..
        nNumBars = oNewDP.NumRec
        afOpen = oNewDP.ArrOpen
        afHigh = oNewDP.ArrHigh
        afLow = oNewDP.ArrLow
        afClose = oNewDP.ArrClose
        afVolume = oNewDP.ArrVolume
        afOpenInt = oNewDP.ArrOpenInt
        adDate = oNewDP.ArrDate
        If Not oNewDP.madCloseDate Is Nothing Then
            adCloseDate = oNewDP.madCloseDate.Clone
        End If
        anTBO = oNewDP.ArrTBO

        ' Success means the replay produced at least one bar.
        Return oNewDP.NumRec > 0
    End Function

    ''' <summary>
    ''' Counts the daily trading bars from nStartRec to the last date, then moves the start to the
    ''' first record after a calendar boundary sized to that span. Fewer than two records returns 0.
    ''' If no boundary is found, nStartRec comes back unchanged.
    ''' </summary>
    Private Function AdjustStartRec(ByVal oDailyTP As INSTradePeriodPC, ByVal adDate() As Date, ByVal nNumRec As Integer, ByVal nStartRec As Integer) As Integer
        Dim i, nMatchCnt As Integer

        If nNumRec < 2 Then Return 0

        Dim nDailyFactor As Integer = oDailyTP.NumTradeBarsBetween(adDate(nStartRec), adDate(nNumRec - 1))

        For i = nStartRec + 1 To nNumRec - 1
            ' Thresholds from largest to smallest: 500 or more needs a year change, 120 a second
            ' month change, 60 one month change, 30 a second Monday, 10 one Monday, 4 a second day
            ' change, and anything less one day change. For example, a 45-bar span starting on a
            ' Wednesday moves the start to the second Monday record.
            If nDailyFactor >= 500 Then
                If adDate(i).Year <> adDate(i - 1).Year Then
                    nStartRec = i
                    Exit For
                End If
            ElseIf nDailyFactor >= 120 Then
                If adDate(i).Month <> adDate(i - 1).Month Then
                    'need at least 2 month boundaries
                    nMatchCnt += 1
                    If nMatchCnt >= 2 Then
                        nStartRec = i
                        Exit For
                    End If
                End If
            ElseIf nDailyFactor >= 60 Then
                If adDate(i).Month <> adDate(i - 1).Month Then
                    nStartRec = i
                    Exit For
                End If
            ElseIf nDailyFactor >= 30 Then
                ' The Monday test counts each record dated Monday, not only the first one after a
                ' change. Two intraday records on the same Monday therefore reach the count of 2.
                If adDate(i).DayOfWeek = DayOfWeek.Monday Then
                    'need at least 2 week boundaries
                    nMatchCnt += 1
                    If nMatchCnt >= 2 Then
                        nStartRec = i
                        Exit For
                    End If
                End If
            ElseIf nDailyFactor >= 10 Then
                If adDate(i).DayOfWeek = DayOfWeek.Monday Then
                    nStartRec = i
                    Exit For
                End If
            ElseIf nDailyFactor >= 4 Then
                If adDate(i).Day <> adDate(i - 1).Day Then
                    'need at least 2 days boundaries
                    nMatchCnt += 1
                    If nMatchCnt >= 2 Then
                        nStartRec = i
                        Exit For
                    End If
                End If
            Else
                If adDate(i).Day <> adDate(i - 1).Day Then
                    nStartRec = i
                    Exit For
                End If
            End If
        Next i
        Return nStartRec
    End Function
    Private Sub InitializeInternal(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal dTickSize As Double, ByVal oPeriod As IPeriod, ByVal oTradePeriod As INSTradePeriodPC, ByVal oDPMgr As IOTDPMgr, ByVal oCOTCmdtyData As CCOTCommodityDataBase, ByVal oSeasonalityData As CSeasonalityBase, ByVal bSetTradePeriodDP As Boolean)
        msSymbol = sSymbol
        msCountry = sCountry
        msExchange = sExchange
        mnSymbolType = nSymbolType
        mdTickSize = dTickSize

        moPeriod = oPeriod
        moTradePeriodPC = oTradePeriod
        mbUpdateOnTicks = False
        ' Period parameters are parsed only for non-time-based periodicities that carry them. They
        ' fill the unit, calculation parameter, ATR periods, first user parameter and
        ' update-on-ticks flag.
        If VelnoMex.CPeriod.IsNonTimeBased(moPeriod.Periodicity) Then
            If VelnoMex.CPeriod.HasParameters(moPeriod.Periodicity) Then
                VelnoMex.CPeriod.ParsePeriodParams(moPeriod.Parameters, mnCalcParamUnit, mfCalcParam, mnCalcATRPeriods, mfUserParam1, mbUpdateOnTicks)
                ' For point and figure, a first user parameter at or below 0 is raised to 1.
                If moPeriod.Periodicity = enuPeriodicity.enuPeriodPointAndFigure AndAlso mfUserParam1 <= 0 Then
                    mfUserParam1 = 1
                End If
            End If
            ' Builders created by the Calculate helpers pass False, so only the owning instance is
            ' set on the trade period.
            If bSetTradePeriodDP Then
                moTradePeriodPC.SetDP(Me)
            End If
        End If

        moDPMgr = oDPMgr
        moCOTCmdtyData = oCOTCmdtyData
        moSeasonalityData = oSeasonalityData
        ' Each initialization starts a fresh, empty child dictionary.
        mcolChildDPs = New Dictionary(Of String, CDP)
        ' Bad-tick filtering is turned on for every symbol type except forex, future spreads and
        ' stock spreads.
        mbFilterBadTicks = mnSymbolType <> enuSymbolType.enuSymbolTypeForex AndAlso mnSymbolType <> enuSymbolType.enuSymbolTypeFutureSpread AndAlso mnSymbolType <> enuSymbolType.enuSymbolTypeStockSpread
        mdOpenCalcDate = Date.MinValue

        ' AndAlso binds tighter than OrElse, so each periodicity is paired with its own global
        ' calculation-price setting. Open-high-low-close replay is used only when that setting
        ' asks for it.
        mbUseOHLCForNTB = moPeriod.Periodicity = enuPeriodicity.enuPeriodRenko AndAlso goGlobals.RenkoCalculationPrice = enuNTBCalcPrice.enuOpenHighLowClose _
            OrElse moPeriod.Periodicity = enuPeriodicity.enuPeriodRange AndAlso goGlobals.RangeBarCalculationPrice = enuNTBCalcPrice.enuOpenHighLowClose _
            OrElse moPeriod.Periodicity = enuPeriodicity.enuPeriodPointAndFigure AndAlso goGlobals.PFCalculationPrice = enuNTBCalcPrice.enuOpenHighLowClose

        ' Variable tick size applies only when a trade period exists, its tick size is 0, and the
        ' exchange matches ASX ignoring case.
        mbVariableTickSize = moTradePeriodPC IsNot Nothing AndAlso moTradePeriodPC.TickSize = 0 AndAlso String.Compare(msExchange, "ASX", True) = 0
    End Sub

    ''' <summary>
    ''' Returns True only when the base provider's newest bar is dated after mdLastCalcDate. It then
    ''' moves that marker forward and outputs the second-newest bar, because a new newest bar means
    ''' the one before it has closed.
    ''' </summary>
    Private Function NewBarInBasePC(ByRef dTime As Date, ByRef fOpen As Single, ByRef fHigh As Single, ByRef fLow As Single, ByRef fLast As Single, ByRef fVolume As Single) As Boolean
        Dim dBTime As Date

        Dim oBaseDP As CNSDPBase = GetDP(enuDPConfirmation.enuDPConfirmationTimeFrame, moPeriod.BasePeriodicity, moPeriod.BaseCompression)
        ' At least two base bars are needed because the reported bar sits one before the newest.
        If oBaseDP Is Nothing OrElse oBaseDP.NumRec < 2 Then Return False

        dBTime = oBaseDP.Date(oBaseDP.NumRec - 1)

        If dBTime <= mdLastCalcDate Then
            Return False
        Else
            mdLastCalcDate = dBTime
            dTime = oBaseDP.Date(oBaseDP.NumRec - 2)
            fOpen = oBaseDP.Open(oBaseDP.NumRec - 2)
            fHigh = oBaseDP.High(oBaseDP.NumRec - 2)
            fLow = oBaseDP.Low(oBaseDP.NumRec - 2)
            fLast = oBaseDP.Close(oBaseDP.NumRec - 2)
            fVolume = oBaseDP.Volume(oBaseDP.NumRec - 2)

            Return True
        End If

    End Function

    ''' <summary>
    ''' Always outputs the newest base bar when at least two exist, and sets bNewBar only if its
    ''' date moved past mdLastCalcDate. The marker is overwritten on every call, so a repeat call
    ''' for the same bar reports False.
    ''' </summary>
    Private Function GetBarFromBasePC(ByRef dTime As Date, ByRef fOpen As Single, ByRef fHigh As Single, ByRef fLow As Single, ByRef fLast As Single, ByRef fVolume As Single, ByRef bNewBar As Boolean) As Boolean
        Dim dBTime As Date
        Dim oBaseDP As CNSDPBase

        oBaseDP = GetDPExEx(msSymbol, msCountry, msExchange, mnSymbolType, moPeriod.BasePeriodicity, moPeriod.BaseCompression, True)
        If oBaseDP Is Nothing OrElse oBaseDP.NumRec < 2 Then Return False

        dBTime = oBaseDP.Date(oBaseDP.NumRec - 1)

        bNewBar = dBTime > mdLastCalcDate
        mdLastCalcDate = dBTime
        dTime = oBaseDP.Date(oBaseDP.NumRec - 1)
        fOpen = oBaseDP.Open(oBaseDP.NumRec - 1)
        fHigh = oBaseDP.High(oBaseDP.NumRec - 1)
        fLow = oBaseDP.Low(oBaseDP.NumRec - 1)
        fLast = oBaseDP.Close(oBaseDP.NumRec - 1)
        fVolume = oBaseDP.Volume(oBaseDP.NumRec - 1)

        Return True

    End Function

    Public Sub SortOptionChain(ByVal bForce As Boolean)
        Dim sTrace As String = String.Empty

        Try

            If NumRec > 0 AndAlso Not moOptionData Is Nothing Then
                ' Sorting is throttled to once every 60 seconds by wall-clock time. It orders the
                ' chain around the latest close and records both the time and the price used.
                If Now.Subtract(mdLastOptionChainSorted).TotalSeconds > 60 Then
                    moOptionData.Sort(Close(NumRec - 1), Nothing, True)
                    mdLastOptionChainSorted = Now
                    mfLastOptionSortPrice = Close(NumRec - 1)
                End If
            End If

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
        End Try
    End Sub

End Class
