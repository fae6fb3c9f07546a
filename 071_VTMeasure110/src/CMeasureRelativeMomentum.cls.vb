' Computes a relative-momentum indicator: the instrument's percent change over several lookbacks
' minus the same change in a market index, with each difference divided by a fixed constant,
' summed, multiplied by 100 and divided by a period-dependent scale. The index closes come from a
' lazily created data cache, keyed by the market symbol read from the INI "Options" section.
' Transform computes one record and can also compute a second "ghost" value further back.
' TransformAll fills an array for every record, and Plot draws that array. Daily-type periods use
' 5, 10 and 20 bar lookbacks. Intraday periods use 6, 12 and 24 bar lookbacks within the current
' day plus a since-open term, all divided by compression/5.
Imports System.Drawing
Imports System.Runtime.InteropServices

''' <summary>
''' The ComClass attribute exposes this class to COM under the given class and interface GUIDs.
''' </summary>
<ComClass("E4E99951-28FE-4235-B6A4-A525B5B63136", "E337024D-35E6-4C95-B6EF-8EB2D0458E90")>
Public Class CMeasureRelativeMomentum
    Inherits ZenveLor.CMeasurementBase

    ''' <summary>
    ''' Registers the name and a single period-type parameter "Periods" defaulting to 20.
    ''' Parameter(0) is then set explicitly so that the setter copies 20 into mnNumBars, the minimum
    ''' record count and the first plotted bar.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Relative Momentum", "RelMomentum", "The 5, 10 and 20 bar percent changes less the market index's, blended and scaled to the bar period.")
        InitializeParameters(1, New String() {"Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod}, New Single() {20})
        Parameter(0) = 20
    End Sub

    'IMPORTANT for matching up to old versions:
    'Bars Back - the number of bars back from the LAST bar where the Relative Value is the starting
    '   value for TimeRank indicators for intraday.  This value must be the same here as in the 1B measure- EOD will 0.

    Private mnNumBars As Integer
    ''' <summary>
    ''' Created on first use by Transform or TransformAll and then reused for later index lookups by
    ''' this instance.
    ''' </summary>
    Private moDataCache As VelnoMex.CCustomDataCache

    ''' <summary>
    ''' No threshold is defined for this measure, so both the positive and the negative threshold
    ''' are 0.
    ''' </summary>
    Public Overrides ReadOnly Property PositiveThreshold() As Single
        Get
            Dim sSource As String = String.Empty

            ' The exception filter runs FilterNativeException before any unwinding. Only
            ' exceptions it accepts are logged here, and the getter then ends without a Return and
            ' yields 0; others propagate to the caller.
            Try

                Return 0

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property NegativeThreshold() As Single
        Get
            Dim sSource As String = String.Empty

            Try

                Return 0

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Computes the value for record lRec into fValue and returns True, or returns False when the
    ''' period is not time-based, there are too few records, or no open bar is found. A logged
    ''' exception also ends in False, because the Boolean function falls off the end.
    ''' </summary>
    Public Overrides Function Transform(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal lRec As Integer, ByVal bCalculateMaxValue As Boolean, ByVal dLastTick As Date, ByRef fValue As Single, ByRef fGhostValue As Single) As Boolean
        Dim fScale As Single
        Dim afC(), afM() As Single
        Dim f10DayRate, f20DayRate, f30DayRate, f1DayRate As Single
        Dim Ghost As Single
        Dim sSymbol As String
        Dim c1Daysback, m1Daysback As Single
        Dim fCompression As Single, nFirstRecOfDay As Integer
        Dim fLastTradedPrice As Single, fLastTradedMP As Single, nNumTradeBars As Single
        Dim cRate As Single, mRate As Single

        Dim sSource As String = String.Empty

        Try

            If Not (oDP.Period.TimeBased) Then Return False

            ' Requires at least mnNumBars records and that lRec is a valid index.
            If oDP.NumRec < mnNumBars OrElse oDP.NumRec <= lRec Then Return False

            '-- Get Scale Factors
            fScale = GetFullScale(oDP.Period)

            '-- Get price data.
            afC = oDP.ArrClose()

            If moDataCache Is Nothing Then moDataCache = New VelnoMex.CCustomDataCache

            'Get market symbol.
            sSymbol = VelnoMex.modUtilityMain.goGlobals.goIni.LoadData("Options", "MarketSymbol", "SPY")
            ' An empty INI value falls back to SPY just as a missing key does.
            If sSymbol.Length = 0 Then sSymbol = "SPY"
            ' The index closes are assumed to share record positions with oDP, since both arrays
            ' are indexed by the same lRec below.
            afM = moDataCache.GetData(oDP, sSymbol, oDP.Country, "", ZenveLor.enuSymbolType.enuSymbolTypeFund, VelnoMex.CCustomDataCache.enuField.Close)

            'Check for insufficient data.
            If afC.Length <= lRec OrElse afM.Length <= lRec Then Return False

            ' Daily-type branch: it needs lRec >= 20 so the 20-bar lookback stays in range.
            ' Example: close 110 now and 100 five bars back gives 1.10; index 105 against 100
            ' gives 1.05; (1.10 - 1.05) / 2.24 ≈ 0.0223. If the three terms sum to 0.04 with scale
            ' 10, the value is 100 * 0.04 / 10 = 0.4.
            If Not (oDP.Period.Intraday) Then

                '*********************
                'PRE-GHOST DATA CHECK
                '*********************
                If lRec - 20 < 0 Then Return False

                '-- Get price 5 days ago.
                c1Daysback = afC(lRec - 5)
                '-- Get close rate 5 days back.
                cRate = (afC(lRec) / c1Daysback)

                ' These are Single divisions, so a zero close produces Infinity or NaN rather than
                ' an exception.
                m1Daysback = afM(lRec - 5)
                '-- Get market rate 5 days back.
                mRate = (afM(lRec) / m1Daysback)

                'Relative Close Rate - Relative Market Rate
                f10DayRate = ((cRate - mRate) / 2.24)

                '-- Get price 10 days ago.
                c1Daysback = afC(lRec - 10)
                '-- Get close rate 10 days back.
                cRate = (afC(lRec) / c1Daysback)

                m1Daysback = afM(lRec - 10)
                '-- Get market rate 10 days back.
                mRate = (afM(lRec) / m1Daysback)

                'Relative Close Rate - Relative Market Rate
                f20DayRate = ((cRate - mRate) / 3.16)

                '-- Get price 20 days ago.
                c1Daysback = afC(lRec - 20)
                '-- Get close rate 20 days back.
                cRate = (afC(lRec) / c1Daysback)

                m1Daysback = afM(lRec - 20)
                '-- Get market rate 20 days back.
                mRate = (afM(lRec) / m1Daysback)

                'Relative Close Rate - Relative Market Rate
                f30DayRate = ((cRate - mRate) / 4.47)

                '-- Calculate indicator value.
                fValue = 100 * (f10DayRate + f20DayRate + f30DayRate) / fScale
            Else
                ' Normalises by bar size: 5-minute bars give 1 and 15-minute bars give 3, which
                ' divides the final value.
                fCompression = oDP.Compression / 5

                ' Locates the record of the day's opening bar. Its closes are the baseline for
                ' every term whose lookback would cross into the previous day.
                If Not FindOpenBar(oDP, lRec, nFirstRecOfDay) Then Return False
                fLastTradedPrice = afC(nFirstRecOfDay)
                fLastTradedMP = afM(nFirstRecOfDay)
                ' This count is 0 on the open bar, so the bar five after the open gives 5. At 6
                ' or more, lRec - 6 reaches back only as far as the day's open bar.
                nNumTradeBars = lRec - nFirstRecOfDay

                ' Example: open at record 100 and lRec = 110 gives nNumTradeBars = 10. This 6-bar
                ' term uses record 104, while the 12- and 24-bar terms below fall back to the open
                ' bar's closes.
                If nNumTradeBars >= 6 Then
                    c1Daysback = afC(lRec - 6)
                    cRate = (afC(lRec) / c1Daysback)
                    m1Daysback = afM(lRec - 6)
                    mRate = (afM(lRec) / m1Daysback)
                    f10DayRate = ((cRate - mRate) / 2.45)
                Else
                    cRate = (afC(lRec) / fLastTradedPrice)
                    mRate = (afM(lRec) / fLastTradedMP)
                    f10DayRate = ((cRate - mRate) / 2.45)
                End If

                ' Same rule with a 12-bar lookback; before 12 bars have passed, the change since
                ' the open is used instead.
                If nNumTradeBars >= 12 Then
                    c1Daysback = afC(lRec - 12)
                    cRate = (afC(lRec) / c1Daysback)
                    m1Daysback = afM(lRec - 12)
                    mRate = (afM(lRec) / m1Daysback)
                    f20DayRate = ((cRate - mRate) / 3.46)
                Else
                    cRate = (afC(lRec) / fLastTradedPrice)
                    mRate = (afM(lRec) / fLastTradedMP)
                    f20DayRate = ((cRate - mRate) / 3.46)
                End If

                ' Same rule with a 24-bar lookback, which on most short days stays on the open-bar
                ' fallback.
                If nNumTradeBars >= 24 Then
                    c1Daysback = afC(lRec - 24)
                    cRate = (afC(lRec) / c1Daysback)
                    m1Daysback = afM(lRec - 24)
                    mRate = (afM(lRec) / m1Daysback)
                    f30DayRate = ((cRate - mRate) / 4.9)
                Else
                    cRate = (afC(lRec) / fLastTradedPrice)
                    mRate = (afM(lRec) / fLastTradedMP)
                    f30DayRate = ((cRate - mRate) / 4.9)
                End If

                ' The since-open change is always added as a fourth term, whatever the other
                ' lookbacks used.
                cRate = (afC(lRec) / fLastTradedPrice)
                mRate = (afM(lRec) / fLastTradedMP)

                ' The divisor grows with bars elapsed: 0 bars gives 2.4137 and 10 bars gives 0.893
                ' + 2.4137 = 3.3067.
                f1DayRate = ((cRate - mRate) / (0.0893 * nNumTradeBars + 2.4137))
                ' Example: terms summing to 0.02 on 15-minute bars (fCompression 3) with scale 10
                ' give 100 * 0.02 / 30 ≈ 0.0667.
                fValue = 100 * (f1DayRate + f10DayRate + f20DayRate + f30DayRate) / (fCompression * fScale)

            End If

            ' fValue is already set before this point, so the ghost step only fills fGhostValue.
            If bCalculateMaxValue Then
                '-- Calculate the ghost value.
                Ghost = 0
                ' Recomputes the measure Bars_Back records earlier and writes it straight into
                ' fGhostValue. Passing False stops further recursion, and Ghost only absorbs the
                ' inner call's ghost output. The inner call's return value is ignored, so this
                ' call still returns True.
                Call Transform(oDP, oIndicators, lRec - Bars_Back, False, dLastTick, fGhostValue, Ghost)
            Else
                fGhostValue = 0
            End If

            Return True

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)

        End Try

    End Function

    ''' <summary>
    ''' Fills afValues with one value per record of oDP and returns True, or False for a
    ''' non-time-based period or fewer than mnNumBars records. Records that are never computed keep
    ''' the 0 set by ReDim.
    ''' </summary>
    Public Overrides Function TransformAll(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afValues() As Single) As Boolean
        Dim afC(), afM() As Single
        Dim f10DayRate, f20DayRate, f30DayRate, f1DayRate As Single
        Dim lLoop As Integer
        Dim sSymbol As String
        Dim c1Daysback, m1Daysback As Single
        Dim fCompression As Single
        Dim fLastTradedPrice As Single, fLastTradedMP As Single, nNumTradeBars As Single
        Dim fScale As Single, dtDPDate As Date
        Dim cRate As Single, mRate As Single

        Dim sSource As String = String.Empty

        Try

            '-- Verify appropriate period.
            If Not (oDP.Period.TimeBased) Then Return False
            If oDP.NumRec < mnNumBars Then Return False

            '-- Get scale factors.
            fScale = GetFullScale(oDP.Period)

            '-- Get price data.
            afC = oDP.ArrClose()

            If moDataCache Is Nothing Then moDataCache = New VelnoMex.CCustomDataCache

            'Get market symbol.
            sSymbol = VelnoMex.modUtilityMain.goGlobals.goIni.LoadData("Options", "MarketSymbol", "SPY")
            If sSymbol.Length = 0 Then sSymbol = "SPY"
            afM = moDataCache.GetData(oDP, sSymbol, oDP.Country, "", ZenveLor.enuSymbolType.enuSymbolTypeFund, VelnoMex.CCustomDataCache.enuField.Close)

            ' Resizing here zero-fills every slot, so skipped records read as 0 rather than
            ' keeping earlier contents.
            ReDim afValues(oDP.NumRec - 1)

            If Not (oDP.Period.Intraday) Then
                ' Starts at 20 so the 20-bar lookback is always in range, leaving records 0 to 19
                ' at 0. It stops at the shorter of the record count and the index array, so
                ' records with no matching index close also stay 0.
                For lLoop = 20 To Math.Min(oDP.NumRec, afM.Length) - 1
                    '-- Get price 5 days ago.
                    c1Daysback = afC(lLoop - 5)
                    '-- Get close rate 5 days back.
                    cRate = (afC(lLoop) / c1Daysback)

                    m1Daysback = afM(lLoop - 5)
                    '-- Get market rate 5 days back.
                    mRate = (afM(lLoop) / m1Daysback)

                    'Relative Close Rate - Relative Market Rate
                    f10DayRate = ((cRate - mRate) / 2.24)

                    '-- Get price 10 days ago.
                    c1Daysback = afC(lLoop - 10)
                    '-- Get close rate 10 days back.
                    cRate = (afC(lLoop) / c1Daysback)

                    m1Daysback = afM(lLoop - 10)
                    '-- Get market rate 10 days back.
                    mRate = (afM(lLoop) / m1Daysback)

                    'Relative Close Rate - Relative Market Rate
                    f20DayRate = ((cRate - mRate) / 3.16)

                    '-- Get price 20 days ago.
                    c1Daysback = afC(lLoop - 20)
                    '-- Get close rate 20 days back.
                    cRate = (afC(lLoop) / c1Daysback)

                    m1Daysback = afM(lLoop - 20)
                    '-- Get market rate 20 days back.
                    mRate = (afM(lLoop) / m1Daysback)

                    'Relative Close Rate - Relative Market Rate
                    f30DayRate = ((cRate - mRate) / 4.47)

                    '-- Calculate indicator value.
                    afValues(lLoop) = 100 * (f10DayRate + f20DayRate + f30DayRate) / fScale
                Next
            Else
                ' Intraday pass: it tracks the day's open baseline and a bar counter in a single
                ' forward sweep instead of searching for the open bar per record as Transform
                ' does.
                If Not (afC Is Nothing) AndAlso afC.Length > 0 AndAlso Not (afM Is Nothing) AndAlso afM.Length > 0 Then
                    fLastTradedPrice = afC(0)
                    fLastTradedMP = afM(0)
                    nNumTradeBars = 0

                    ' Same bar-size normalisation as in Transform; it is constant across the loop.
                    fCompression = oDP.Compression / 5

                    For lLoop = 1 To oDP.NumRec - 1

                        ' Records beyond either array are skipped entirely, including the counter
                        ' increment.
                        If Not (afC Is Nothing) AndAlso lLoop < afC.Length AndAlso Not (afM Is Nothing) AndAlso lLoop < afM.Length Then
                            dtDPDate = oDP.Date(lLoop)
                            ' A change in day of year marks a new session. Its first bar becomes
                            ' the baseline and is written as 0; afterwards the counter is
                            ' incremented to 1.
                            If dtDPDate.DayOfYear <> oDP.Date(lLoop - 1).DayOfYear Then
                                fLastTradedPrice = afC(lLoop)
                                fLastTradedMP = afM(lLoop)
                                nNumTradeBars = 0
                                afValues(lLoop) = 0
                            Else
                                ' The counter equals bars since the day's first bar, so the 6-,
                                ' 12- and 24-bar lookbacks only reach back as far as that bar,
                                ' matching the fallback rule in Transform.
                                If nNumTradeBars >= 6 Then
                                    c1Daysback = afC(lLoop - 6)
                                    cRate = (afC(lLoop) / c1Daysback)
                                    m1Daysback = afM(lLoop - 6)
                                    mRate = (afM(lLoop) / m1Daysback)
                                    f10DayRate = ((cRate - mRate) / 2.45)
                                Else
                                    cRate = (afC(lLoop) / fLastTradedPrice)
                                    mRate = (afM(lLoop) / fLastTradedMP)
                                    f10DayRate = ((cRate - mRate) / 2.45)
                                End If

                                If nNumTradeBars >= 12 Then
                                    c1Daysback = afC(lLoop - 12)
                                    cRate = (afC(lLoop) / c1Daysback)
                                    m1Daysback = afM(lLoop - 12)
                                    mRate = (afM(lLoop) / m1Daysback)
                                    f20DayRate = ((cRate - mRate) / 3.46)
                                Else
                                    cRate = (afC(lLoop) / fLastTradedPrice)
                                    mRate = (afM(lLoop) / fLastTradedMP)
                                    f20DayRate = ((cRate - mRate) / 3.46)
                                End If

                                If nNumTradeBars >= 24 Then
                                    c1Daysback = afC(lLoop - 24)
                                    cRate = (afC(lLoop) / c1Daysback)
                                    m1Daysback = afM(lLoop - 24)
                                    mRate = (afM(lLoop) / m1Daysback)
                                    f30DayRate = ((cRate - mRate) / 4.9)
                                Else
                                    cRate = (afC(lLoop) / fLastTradedPrice)
                                    mRate = (afM(lLoop) / fLastTradedMP)
                                    f30DayRate = ((cRate - mRate) / 4.9)
                                End If
                                ' As in Transform, the since-open term is always added, with a
                                ' divisor that widens as the counter rises.
                                cRate = (afC(lLoop) / fLastTradedPrice)
                                mRate = (afM(lLoop) / fLastTradedMP)

                                f1DayRate = ((cRate - mRate) / (0.0893 * (nNumTradeBars) + 2.4137))
                                afValues(lLoop) = 100 * (f1DayRate + f10DayRate + f20DayRate + f30DayRate) / (fCompression * fScale)
                            End If
                            ' Runs for every in-range record, so the next bar sees a count one
                            ' higher; after a day change it reads 1 on the following bar.
                            nNumTradeBars = nNumTradeBars + 1
                        End If
                    Next
                End If
            End If

            Return True

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)

        End Try

    End Function

    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotExBase)

        Dim sSource As String = String.Empty

        Try

            Dim afValues() As Single = Nothing

            If Not (oDP.Period.TimeBased) Then Exit Sub

            If TransformAll(oDP, oIndicators, afValues) Then
                ' The same array is passed for both scaling inputs, so the range comes from the
                ' indicator values alone.
                oPlot.PlotFullScaleAuto(afValues, afValues)
                ' Drawing starts at record mnNumBars, so leading records, which are zero or
                ' unreliable, are not shown. The .NET colour is converted to a Win32 colour value
                ' for the plot API.
                oPlot.PlotFullIndicator(mnNumBars, oDP.NumRec - 1, afValues, ColorTranslator.ToWin32(Me.LineColor(0)), Me.LineStyle(0), Me.LineWidth(0), afValues, afValues)

            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)

        End Try

    End Sub

    ''' <summary>
    ''' Returns the divisor for the final value. A time-based period that is not calculated uses its
    ''' own periodicity and compression; otherwise the base period's are used.
    ''' </summary>
    Private Function GetFullScale(ByVal oPeriod As ZenveLor.IPeriod) As Single
        Dim nPeriodicity As ZenveLor.enuPeriodicity
        Dim nCompression As Short

        If (oPeriod.TimeBased) AndAlso Not (oPeriod.Calculated) Then
            nPeriodicity = oPeriod.Periodicity
            nCompression = oPeriod.Compression
        Else
            nPeriodicity = oPeriod.BasePeriodicity
            nCompression = oPeriod.BaseCompression
        End If

        ' Every periodicity returns 10 except ticks, which return 0.5, and hours, which return 0.5
        ' below compression 5 and 2 from compression 5 up.
        Select Case nPeriodicity
            Case ZenveLor.enuPeriodicity.enuPeriodYearly
                GetFullScale = 10
            Case ZenveLor.enuPeriodicity.enuPeriodMonthly
                GetFullScale = 10
            Case ZenveLor.enuPeriodicity.enuPeriodWeekly
                GetFullScale = 10
            Case ZenveLor.enuPeriodicity.enuPeriodDaily
                GetFullScale = 10
            Case ZenveLor.enuPeriodicity.enuPeriodMinutes
                GetFullScale = 10
            Case ZenveLor.enuPeriodicity.enuPeriodTicks
                GetFullScale = 0.5

            Case ZenveLor.enuPeriodicity.enuPeriodHours
                If nCompression < 5 Then
                    GetFullScale = 0.5
                Else
                    GetFullScale = 2
                End If

            Case Else
                GetFullScale = 10
        End Select
    End Function

    ''' <summary>
    ''' Maps the date of record nStartRec to that session's open time and finds the matching record.
    ''' It returns False when no record has that date, so nOpenRec is negative.
    ''' </summary>
    Private Function FindOpenBar(ByVal oDP As ZenveLor.COTDPBase, ByVal nStartRec As Integer, ByRef nOpenRec As Integer) As Boolean
        Dim dtOpen As Date

        dtOpen = oDP.TradePeriodPC.MakeOpenDate(oDP.Date(nStartRec))
        nOpenRec = oDP.FindRecordByDate(dtOpen)

        Return (nOpenRec >= 0)
    End Function

    Public Overrides ReadOnly Property DisplayName() As String
        Get
            Dim sSource As String = String.Empty

            Try

                ' The display name passes through the localisation lookup, unlike the fixed text
                ' given to InitializeDescription.
                Return ZenveLor.modLocalize.TL("Relative Momentum")

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Only index 0 is backed by storage; any other index reads as 0 and is ignored on write.
    ''' </summary>
    Public Overrides Property Parameter(ByVal nParameter As Short) As Single
        Get
            Dim sSource As String = String.Empty

            Try

                Select Case nParameter
                    Case 0
                        Return mnNumBars
                End Select

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try

        End Get
        Set(ByVal fValue As Single)
            Select Case nParameter
                Case 0
                    ' CInt rounds to the nearest integer, with halves going to the even value, so
                    ' 20.5 is stored as 20. The rounded value is also mirrored into the base
                    ' class's ParameterValue(0).
                    mnNumBars = CInt(fValue)
                    MyBase.ParameterValue(0) = mnNumBars
            End Select
        End Set
    End Property

End Class
