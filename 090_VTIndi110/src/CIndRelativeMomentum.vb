' Computes a relative-momentum line and either plots it or returns it as an entry filter. The line
' compares the charted symbol's percent change in close with a benchmark symbol's percent change
' over the same bars. Plot and GetEntryFilterData read the lookback and benchmark parameters and
' stop unless the data are daily and not time-based. They then send a lookback of 0 to
' CalculateMultiTimeframe and any other lookback to CalculateSingleTimeframe. Both calculations
' fetch benchmark closes through moDataCache and read them at the same indexes as the symbol's
' closes. GetFullScale supplies the divisor that the blended calculation scales by.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

Public Class CIndRelativeMomentum : Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Relative Momentum", "RelMom", "The symbol's percent change less the benchmark's over the periods; 0 periods blends 5, 10 and 20 bars.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
        InitializeParameters(2, New String() {"Periods", "Benchmark Symbol"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeString}, _
                             New Single() {0, 0})
        ' Gives the string parameter at index 1, read back by ParameterValueString(1), a default
        ' of SPY, while Periods starts at 0 and so selects the blended calculation by default.
        InitializeParametersString(1, New Integer() {1}, New String() {"SPY"})
        InitializeDisplaySettings(1, New String() {"Relative Momentum"})
    End Sub

    ''' <summary>
    ''' Benchmark-price cache used by both calculate methods; it is created on the first calculation
    ''' and then reused by later calls on the same instance.
    ''' </summary>
    Dim moDataCache As CCustomDataCache

    ''' <summary>
    ''' No parameter is rejected here: any Periods value reaches the calculations, and
    ''' CalculateSingleTimeframe itself returns False for a negative lookback or too few bars.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Const sPROC As String = "CIndRelativeMomentum.ValidParameters"
        Dim sERROR_DESC As String = String.Empty

        Try
            ValidParameters = True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_DESC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sERROR_DESC, False)
            Exit Function
        End Try

    End Function

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Const sPROC As String = "CIndRelativeMomentum.Plot"
        Dim sERROR_DESC As String = String.Empty

        Try
            Dim afValues() As Single = Nothing
            Dim iPeriods As Integer = mafParamValue(0)
            Dim sSymbol As String = ParameterValueString(1)
            ' Only daily data that is not time-based is drawn; for anything else the sub returns
            ' before any calculation runs.
            If (oDP.Periodicity <> enuPeriodicity.enuPeriodDaily) Or oDP.Period.TimeBased = True Then Exit Sub

            ' A lookback of 0 selects the blended calculation and the plot starts at bar 0;
            ' otherwise the plot starts at bar iPeriods, the first bar with a full lookback.
            If iPeriods = 0 Then
                If CalculateMultiTimeframe(oDP, oIndicators, sSymbol, afValues) = True Then
                    oPlot.PlotFullScaleAuto(afValues, afValues)
                    oPlot.PlotFullIndicator(iPeriods, oDP.NumRec - 1, afValues, System.Drawing.ColorTranslator.ToWin32(LineColor(0)), LineStyle(0), LineWidth(0), afValues, afValues)
                End If
            Else
                If CalculateSingleTimeframe(oDP, oIndicators, iPeriods, sSymbol, afValues) = True Then
                    oPlot.PlotFullScaleAuto(afValues, afValues)
                    oPlot.PlotFullIndicator(iPeriods, oDP.NumRec - 1, afValues, System.Drawing.ColorTranslator.ToWin32(LineColor(0)), LineStyle(0), LineWidth(0), afValues, afValues)
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_DESC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sERROR_DESC, False)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Returns the same line as Plot for use as an entry filter, or False for data that is not
    ''' daily or is time-based, or when the calculation fails.
    ''' </summary>
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Const sPROC As String = "CIndRelativeMomentum.GetEntryFilterData"
        Dim sERROR_DESC As String = String.Empty

        Try
            Dim afValues() As Single = Nothing
            Dim iPeriods As Integer = mafParamValue(0)
            Dim sSymbol As String = ParameterValueString(1)
            If (oDP.Periodicity <> enuPeriodicity.enuPeriodDaily) Or oDP.Period.TimeBased = True Then Return False

            Dim bVal As Boolean
            If iPeriods = 0 Then
                bVal = CalculateMultiTimeframe(oDP, oIndicators, sSymbol, afLongIndicator)
            Else
                bVal = CalculateSingleTimeframe(oDP, oIndicators, iPeriods, sSymbol, afLongIndicator)
            End If
            ' Long and short filters share one array, so both sides read identical values.
            afShortIndicator = afLongIndicator
            Return bVal
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_DESC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sERROR_DESC, False)
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Fills afValues with 100 times the difference between the symbol's and the benchmark's close
    ''' ratios over Periods bars, and returns True when it runs. Example: with Periods 10, a symbol
    ''' close going from 50 to 55 (ratio 1.10) and a benchmark going from 400 to 420 (ratio 1.05)
    ''' gives 100 × 0.05 = 5.
    ''' </summary>
    Public Function CalculateSingleTimeframe(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal Periods As Integer, ByVal Sym As String, ByRef afValues() As Single) As Boolean
        Const sPROC As String = "CIndRelativeMomentum.CalculateSingleTimeframe"
        Dim sERROR_DESC As String = String.Empty

        Try

            ' Fewer bars than the lookback, or a negative lookback, gives no result, so nothing is
            ' drawn or filtered.
            If oDP.NumRec < Periods Or Periods < 0 Then Return False

            Dim fFullScale As Single = GetFullScale(oDP.Period)

            If moDataCache Is Nothing Then
                moDataCache = New CCustomDataCache
            End If
            Dim afPrices() As Single = oDP.ArrClose()
            ' Benchmark closes are read at the same indexes as the symbol's closes, so the two
            ' arrays are expected to line up bar for bar.
            Dim afSymPrices() As Single = moDataCache.GetData(oDP, Sym, oDP.Country, String.Empty, enuSymbolType.enuSymbolTypeStock, CCustomDataCache.enuField.Close)
            ' Bars before index Periods keep the array's default of 0.
            ReDim afValues(oDP.NumRec - 1)
            For c As Integer = Periods To oDP.NumRec - 1
                ' A base close that is zero or negative on either side would divide by zero or
                ' give a meaningless ratio, so that bar is set to 0 instead.
                If (afSymPrices(c - Periods) > 0) And (afPrices(c - Periods) > 0) Then
                    afValues(c) = 100 * ((afPrices(c) / afPrices(c - Periods)) - (afSymPrices(c) / afSymPrices(c - Periods)))
                Else
                    afValues(c) = 0
                End If
            Next
            Return True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_DESC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sERROR_DESC, False)
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Blends relative changes over several lookbacks into one value per bar, and returns True
    ''' unless there are no bars. Periods that are not intraday use 5, 10 and 20 bars. Intraday
    ''' periods use 6, 12 and 24 bars plus a since-anchor term that restarts each day.
    ''' </summary>
    Public Function CalculateMultiTimeframe(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal Sym As String, ByRef afValues() As Single) As Boolean
        Const sPROC As String = "CIndRelativeMomentum.CalculateMultiTimeframe"
        Dim sERROR_DESC As String = String.Empty

        Try

            If oDP.NumRec <= 0 Then Return False

            ' The daily path divides by this full scale directly, and the intraday path divides by
            ' it together with the compression multiplier.
            Dim fFullScale As Single = GetFullScale(oDP.Period)
            Dim fMultiplier As Single

            Dim afPrices() As Single = oDP.ArrClose()
            If moDataCache Is Nothing Then
                moDataCache = New CCustomDataCache
            End If
            Dim afSymPrices() As Single = moDataCache.GetData(oDP, Sym, oDP.Country, String.Empty, enuSymbolType.enuSymbolTypeStock, CCustomDataCache.enuField.Close)
            ReDim afValues(oDP.NumRec - 1)

            If oDP.Period.Intraday = False Then
                Dim fAtoC5 As Single
                Dim fAOtoC10 As Single
                Dim fA020 As Single

                ' Starting at bar 20 keeps every lookback index valid, and bars 0 to 19 stay 0;
                ' with fewer than 21 bars the loop never runs and the result is all zeros but
                ' still True. Each difference is divided by a larger constant the longer its
                ' lookback.
                For c As Integer = 20 To oDP.NumRec - 1
                    ' Only the base closes are tested for being positive; if any one is not, the
                    ' bar is 0.
                    If (afPrices(c - 5) > 0) And (afPrices(c - 10) > 0) And (afPrices(c - 20) > 0) And _
                            (afSymPrices(c - 5) > 0) And (afSymPrices(c - 10) > 0) And (afSymPrices(c - 20) > 0) Then
                        fAtoC5 = (((afPrices(c) / afPrices(c - 5)) - (afSymPrices(c) / afSymPrices(c - 5))) / 2.24)
                        fAOtoC10 = (((afPrices(c) / afPrices(c - 10)) - (afSymPrices(c) / afSymPrices(c - 10))) / 3.16)
                        fA020 = (((afPrices(c) / afPrices(c - 20)) - (afSymPrices(c) / afSymPrices(c - 20))) / 4.47)
                        ' Example: differences of 0.02, 0.03 and 0.05 become about 0.00893,
                        ' 0.00949 and 0.01119, which sum to about 0.0296; times 100 that is 2.96,
                        ' and with a daily full scale of 10 the bar gets about 0.296.
                        afValues(c) = 100 * (fAtoC5 + fAOtoC10 + fA020) / fFullScale
                    Else
                        afValues(c) = 0
                    End If
                Next
            Else
                ' Both price arrays must be non-empty before bar 0 can be read as the first day's
                ' anchor.
                If Not afPrices Is Nothing AndAlso afPrices.Length > 0 AndAlso _
                        Not afSymPrices Is Nothing AndAlso afSymPrices.Length > 0 Then
                    ' The anchors are closes: the first bar's close, and after each day change
                    ' that bar's close, serve as the reference for the since-anchor terms.
                    Dim fAOpen As Single = afPrices(0)
                    Dim fSymAOpen As Single = afSymPrices(0)
                    Dim fATimeBarsInDay As Single = 0
                    Dim fAOColl As Single
                    Dim fAtoC5 As Single
                    Dim fAOtoC10 As Single
                    Dim fA020 As Single
                    ' Compression 5 gives a multiplier of 1 and 15-minute bars give 3, so coarser
                    ' bars are divided down further.
                    fMultiplier = oDP.Compression / 5
                    Dim c As Integer = 1
                    ' The loop also stops at the end of the shorter price array, and values after
                    ' that stay 0.
                    Do While c < oDP.NumRec AndAlso afPrices.Length > c AndAlso afSymPrices.Length > c
                        'did the day change?
                        If oDP.ArrDate(c).DayOfYear <> oDP.ArrDate(c - 1).DayOfYear Then
                            fAOpen = afPrices(c)
                            fSymAOpen = afSymPrices(c)
                            fATimeBarsInDay = 0
                            afValues(c) = 0
                        Else
                            ' Once the counter reaches a lookback, the bar that far back lies on
                            ' or after the anchor bar and is used; before then the day's anchor
                            ' stands in. This keeps every term inside the current day. For
                            ' example, six bars after a new-day bar the counter is 6 and c - 6 is
                            ' the anchor bar itself.
                            If fATimeBarsInDay >= 6 Then
                                fAtoC5 = (((afPrices(c) / afPrices(c - 6)) - (afSymPrices(c) / afSymPrices(c - 6))) / 2.45)
                            Else
                                fAtoC5 = (((afPrices(c) / fAOpen) - (afSymPrices(c) / fSymAOpen)) / 2.45)
                            End If

                            If fATimeBarsInDay >= 12 Then
                                fAOtoC10 = (((afPrices(c) / afPrices(c - 12)) - (afSymPrices(c) / afSymPrices(c - 12))) / 3.46)
                            Else
                                fAOtoC10 = (((afPrices(c) / fAOpen) - (afSymPrices(c) / fSymAOpen)) / 3.46)
                            End If

                            If fATimeBarsInDay >= 24 Then
                                fA020 = (((afPrices(c) / afPrices(c - 24)) - (afSymPrices(c) / afSymPrices(c - 24))) / 4.9)
                            Else
                                fA020 = (((afPrices(c) / fAOpen) - (afSymPrices(c) / fSymAOpen)) / 4.9)
                            End If
                            ' This divisor grows with the bars counted so far today: about 2.503
                            ' at a count of 1 and about 3.31 at a count of 10.
                            fAOColl = (((afPrices(c) / fAOpen) - (afSymPrices(c) / fSymAOpen)) / ((0.0893 * fATimeBarsInDay) + 2.4137))
                            ' Example: 15-minute bars give a multiplier of 3 and, from
                            ' GetFullScale, a full scale of 2, so the sum of the four terms times
                            ' 100 is divided by 6.
                            afValues(c) = 100 * (fAOColl + fAtoC5 + fAOtoC10 + fA020) / (fMultiplier * fFullScale)
                        End If
                        ' The counter advances on every bar, including the new-day bar, so the
                        ' first bar after a day change sees a count of 1.
                        fATimeBarsInDay += 1
                        c += 1
                    Loop
                End If
            End If
            Return True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_DESC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sERROR_DESC, False)
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Returns the divisor for the blended values: 0.5 for ticks and for minute bars under 5, 2 for
    ''' minute bars of 5 or more, and 10 for every other periodicity. For example, 1-minute bars
    ''' give 0.5 and 5-minute bars give 2.
    ''' </summary>
    Private Function GetFullScale(ByVal oPeriod As IPeriod) As Single
        Dim ePeriodicity As ZenveLor.enuPeriodicity
        Dim nCompression As Short
        ' Time-based periods are judged by their own periodicity and compression, all others by
        ' the base periodicity and compression.
        If oPeriod.TimeBased = True Then
            ePeriodicity = oPeriod.Periodicity
            nCompression = oPeriod.Compression
        Else
            ePeriodicity = oPeriod.BasePeriodicity
            nCompression = oPeriod.BaseCompression
        End If

        Select Case ePeriodicity
            Case enuPeriodicity.enuPeriodYearly
                Return 10
            Case enuPeriodicity.enuPeriodQuarterly
                Return 10
            Case enuPeriodicity.enuPeriodMonthly
                Return 10
            Case enuPeriodicity.enuPeriodWeekly
                Return 10
            Case enuPeriodicity.enuPeriodDaily
                Return 10
            Case enuPeriodicity.enuPeriodTicks
                Return 0.5
            Case enuPeriodicity.enuPeriodMinutes
                '' its intraday
                If nCompression < 5 Then
                    Return 0.5
                Else
                    Return 2
                End If
            Case Else
                Return 10
        End Select
    End Function
End Class
