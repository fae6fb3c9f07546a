' Two trading systems turn intrinsic trend series into long and short signals, and a helper class
' tracks swing pivots. In each system, CreatePlot and CreateSignals both call a private
' RunSignals. CreatePlot covers every record and draws; CreateSignals covers a caller-given range
' and draws nothing. RunSignals first has CIntrinsicTrendBase.CalculateIndicator build the series.
' It then scans the bars and flags a return to a band or line once more than a set number of bars
' have passed since the current background state began. CPivots must be built before
' bCalculatePivots is called, and it then moves forward one bar per call, keeping a newest-first
' history of confirmed highs and lows.
Option Strict Off
Option Explicit On

Imports System.Math
Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' Band system: a long signal needs the close to return to the front band and a short signal needs
''' it to return to the background band, and the plot colours lines by whether the delay has passed.
''' </summary>
Public Class CIntrinsicTrendSysBandBounce
'The class encapsulates the systems involving multiple indicators derived from the Intrinsic Trend

    Inherits ZenveLor.CSystemBase

    ''' <summary>
    ''' Parameters are read back by position in RunSignals: slot 0 is the pivot sensitivity, slot 1
    ''' the bandwidth and slot 2 the delay, with defaults 3, 2 and 3.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeDescription("Intrinsic Trend Band Bounce", "ITBB", "Buys when the close returns to the front band of the intrinsic trend after a wait, sells when it returns to the background band.")
        InitializeSystem(enuSystemClass.enuSystemClassTrend)
        InitializeParameters(3, New String() {"Major Pivot Sense", "Bandwidth", "Delay Bars"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger}, New Single() {3, 2, 3})
        ' RunSignals uses colour slot 0 for the indicator once the delay has passed, slot 1 for
        ' both bands once the delay has passed, and slot 2 for all lines while still within the
        ' delay.
        InitializeDisplaySettings(3, New String() {"Up Trend", "Down Trend", "Bands"}, New Color() {Color.Green, Color.Red, Color.Blue})
    End Sub

    ''' <summary>
    ''' Scans every record from 0 to NumRec-1 with drawing on. Only exceptions that the native
    ''' filter accepts are caught and logged; any others propagate to the caller.
    ''' </summary>
    Public Overrides Sub CreatePlot(ByVal oDP As ZenveLor.CNSDPBase, _
                                    ByVal oSignals As ZenveLor.CSignalsBase, _
                                    ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                                    ByVal oPlot As ZenveLor.CSystemPlotBase)

        Dim sNativeInfo As String = String.Empty

        Try
            RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Passes Nothing for the plot together with bPlot False, so RunSignals never touches the plot
    ''' object on this path.
    ''' </summary>
    Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, _
                                        ByVal nEndRec As Integer, _
                                        ByVal oDP As ZenveLor.CNSDPBase, _
                                        ByVal oSignals As ZenveLor.CSignalsBase, _
                                        ByVal oIndicators As ZenveLor.CIndicatorLibBase)

        Dim sNativeInfo As String = String.Empty

        Try
            RunSignals(nStartRec, nEndRec, oDP, oSignals, oIndicators, Nothing, False)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub
    ''' <summary>
    ''' Returns the first entry of the maximum-parameter array, the sensitivity, implicitly
    ''' converted from Single to Integer with banker's rounding (2.5 gives 2, 3.5 gives 4). If an
    ''' exception is caught, the function falls through and returns 0.
    ''' </summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParam() As Single) As Integer

        Dim sNativeInfo As String = String.Empty

        Try
            Return afMaxParam(0)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Shared worker. When CalculateIndicator returns False, it ends with no signals and no
    ''' drawing; otherwise it tests each bar for a long or short return and, when drawing, builds
    ''' per-bar colours and draws runs of equal background state.
    ''' </summary>
    Private Sub RunSignals(ByVal nStartRec As Integer, _
                         ByVal nEndRec As Integer, _
                         ByVal oDP As ZenveLor.CNSDPBase, _
                         ByVal oSignals As ZenveLor.CSignalsBase, _
                         ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                         ByVal oPlot As ZenveLor.CSystemPlotBase, _
                         ByVal bPlot As Boolean)

        Dim afPriceIndicator() As Single = Nothing
        Dim afHigh() As Single
        Dim afLow() As Single
        Dim afClose() As Single
        Dim afBackgPriceSeries() As Single = Nothing
        Dim anBackgPriceSeriesBase() As Integer = Nothing
        Dim afFrontPriceSeries() As Single = Nothing
        Dim abBackgSeries() As Boolean = Nothing
        Dim anProxyBarsSinceChange() As Single = Nothing

        Dim bSwitchTrendUp As Boolean
        Dim bSwitchTrendDown As Boolean
        ' Sized to every record even when only a sub-range is scanned; entries below the first
        ' scanned bar keep their zero default.
        Dim anBackgroundColor() As Integer = New Integer(oDP.NumRec - 1) {}
        Dim anBackgroundLineColor() As Integer = New Integer(oDP.NumRec - 1) {}

        Dim nDelayBars As Integer
        Dim i As Integer
        Dim nPlotBegin As Integer

        ' Uses the sensitivity and bandwidth. The arrays declared above are all read after this
        ' call.
        If CIntrinsicTrendBase.CalculateIndicator(oDP, oIndicators, ParameterValue(0), ParameterValue(1), _
                             afPriceIndicator, afBackgPriceSeries, afFrontPriceSeries, _
                             abBackgSeries, anBackgPriceSeriesBase, anProxyBarsSinceChange) = False Then

            Exit Sub
        End If

        ' CInt rounds a fractional delay to the nearest even integer on ties.
        nDelayBars = CInt(ParameterValue(2))
        afHigh = oDP.ArrHigh()
        afLow = oDP.ArrLow()
        afClose = oDP.ArrClose()


        ' Start of the current run of bars that share one background state. It is drawn as one
        ' piece when the state flips.
        nPlotBegin = 0

        ' Starts at bar 1 or later because each test reads bar i-1; with nStartRec 0 the first bar
        ' tested is 1.
        For i = Max(1, nStartRec) To nEndRec

            bSwitchTrendUp = False
            bSwitchTrendDown = False

            ' Background true selects the long test and false selects the short test, so at most
            ' one signal is added per bar.
            If abBackgSeries(i) = True Then
                ' The delay must be strictly exceeded: with a base bar of 10 and a delay of 3,
                ' bars 14 onward qualify (14-10=4>3).
                If i - anBackgPriceSeriesBase(i) > nDelayBars Then
                    ' Keeps the index inside the front band series if that series is shorter than
                    ' the price arrays.
                    If (i < afFrontPriceSeries.Length) Then
                        If (afClose(i) >= afFrontPriceSeries(i)) Then
                            ' The close sits at or above the front band, and either the previous
                            ' close was below it (a cross back up) or this bar's low dipped under
                            ' it and recovered.
                            If (afClose(i - 1) < afFrontPriceSeries(i - 1)) OrElse (i < afFrontPriceSeries.Length AndAlso afLow(i) < afFrontPriceSeries(i)) Then
                                bSwitchTrendUp = True
                            End If
                        End If
                    End If
                End If
            End If

            If (abBackgSeries(i) = False) Then
                If ((i - anBackgPriceSeriesBase(i)) > nDelayBars) Then
                    If (i < afBackgPriceSeries.Length) Then
                        If (afClose(i) <= afBackgPriceSeries(i)) Then
                            ' Mirror of the long test: the close is at or below the background
                            ' band, after either a previous close above it or this bar's high
                            ' poking through it.
                            If (afClose(i - 1) > afBackgPriceSeries(i - 1)) OrElse (i < afBackgPriceSeries.Length AndAlso afHigh(i) > afBackgPriceSeries(i)) Then
                                bSwitchTrendDown = True
                            End If
                        End If
                    End If
                End If
            End If

            If bSwitchTrendUp = True Then
                oSignals.AddSignal(enuSignals.enuSignalsLong, i)
            End If

            If bSwitchTrendDown = True Then
                oSignals.AddSignal(enuSignals.enuSignalsShort, i)
            End If

            If bPlot Then
                ' Colouring depends only on the delay, not on the signal; bars still within the
                ' delay draw every line in colour slot 2.
                If (i - anBackgPriceSeriesBase(i) > nDelayBars) Then
                    anBackgroundColor(i) = manLineColor(0)
                    anBackgroundLineColor(i) = manLineColor(1)
                Else
                    anBackgroundColor(i) = manLineColor(2)
                    anBackgroundLineColor(i) = manLineColor(2)
                End If
                'bars
                If (msSymbol Is Nothing OrElse msSymbol.Length = 0) Then
                    ' On a state flip at bar i, the run from nPlotBegin to i-1 is drawn and a new
                    ' run starts at i. For example, states T,T,F at bars 1,2,3 draw 0..2 at i=3.
                    ' The first run begins at 0 even though the scan starts at 1.
                    If abBackgSeries(i) <> abBackgSeries(i - 1) Then

                        oPlot.PlotPriceIndicatorWithColors(nPlotBegin, i - 1, afPriceIndicator, anBackgroundColor, manLineStyle(0), CInt(manLineWidth(0)))
                        oPlot.PlotPriceIndicatorWithColors(nPlotBegin, i - 1, afBackgPriceSeries, anBackgroundLineColor, manLineStyle(1), manLineWidth(1))
                        oPlot.PlotPriceIndicatorWithColors(nPlotBegin, i - 1, afFrontPriceSeries, anBackgroundLineColor, manLineStyle(1), manLineWidth(1))
                        nPlotBegin = i
                    Else
                        ' The last run has no flip to close it, so it is drawn when the loop
                        ' reaches nEndRec, using the same styles and widths as the other runs.
                        If i = nEndRec Then

                            oPlot.PlotPriceIndicatorWithColors(nPlotBegin, i, afPriceIndicator, anBackgroundColor, manLineStyle(0), manLineWidth(0))
                            oPlot.PlotPriceIndicatorWithColors(nPlotBegin, i, afBackgPriceSeries, anBackgroundLineColor, manLineStyle(1), manLineWidth(1))
                            oPlot.PlotPriceIndicatorWithColors(nPlotBegin, i, afFrontPriceSeries, anBackgroundLineColor, manLineStyle(1), manLineWidth(1))
                        End If
                    End If
                End If
            End If

        Next i

        ' With a symbol set, the per-run branch never runs, so nPlotBegin stays 0 and the whole
        ' series is drawn in one call that relies on the per-bar colour arrays.
        If bPlot AndAlso msSymbol IsNot Nothing AndAlso msSymbol.Length > 0 Then
            oPlot.PlotPriceIndicatorWithColors(nPlotBegin, oDP.NumRec - 1, afPriceIndicator, anBackgroundColor, manLineStyle(0), manLineWidth(0))
            oPlot.PlotPriceIndicatorWithColors(nPlotBegin, oDP.NumRec - 1, afBackgPriceSeries, anBackgroundLineColor, manLineStyle(1), manLineWidth(1))
            oPlot.PlotPriceIndicatorWithColors(nPlotBegin, oDP.NumRec - 1, afFrontPriceSeries, anBackgroundLineColor, manLineStyle(1), manLineWidth(1))
        End If

    End Sub

End Class

''' <summary>
''' Line system: the same flow as the band system, but every test is made against the trend line
''' itself and bars are coloured only by background state.
''' </summary>
Public Class CIntrinsicTrendSysTrendLineBounce
    Inherits ZenveLor.CSystemBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Intrinsic Trend Line Bounce", "ITLB", "Buys when the close returns to the intrinsic trend line after a wait in an up trend, sells in a down trend.")
        InitializeSystem(enuSystemClass.enuSystemClassTrend)
        ' Slot 0 is the sensitivity and slot 1 is the delay, with defaults of 3 and 3.
        InitializeParameters(2, New String() {"Major Pivot Sense", "Delay Bars"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger}, New Single() {3, 3})
        InitializeDisplaySettings(2, New String() {"Up Trend", "Down Trend"}, New Color() {Color.Green, Color.Red})
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As ZenveLor.CNSDPBase, _
                                ByVal oSignals As ZenveLor.CSignalsBase, _
                                ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                                ByVal oPlot As ZenveLor.CSystemPlotBase)

        Dim sNativeInfo As String = String.Empty

        Try
            RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, _
                                        ByVal nEndRec As Integer, _
                                        ByVal oDP As ZenveLor.CNSDPBase, _
                                        ByVal oSignals As ZenveLor.CSignalsBase, _
                                        ByVal oIndicators As ZenveLor.CIndicatorLibBase)

        Dim sNativeInfo As String = String.Empty

        Try
            RunSignals(nStartRec, nEndRec, oDP, oSignals, oIndicators, Nothing, False)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Overrides Function WarmupPeriod(ByRef afMaxParam() As Single) As Integer

        Dim sNativeInfo As String = String.Empty

        Try
            Return afMaxParam(0)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Private Sub RunSignals(ByVal nStartRec As Integer, _
                         ByVal nEndRec As Integer, _
                         ByVal oDP As ZenveLor.CNSDPBase, _
                         ByVal oSignals As ZenveLor.CSignalsBase, _
                         ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                         ByVal oPlot As ZenveLor.CSystemPlotBase, _
                         ByVal bPlot As Boolean)

        Dim afPriceIndicator() As Single = Nothing
        Dim afHigh() As Single
        Dim afLow() As Single
        Dim afClose() As Single
        Dim afBackgPriceSeries() As Single = Nothing
        Dim anBackgPriceSeriesBase() As Integer = Nothing
        Dim afFrontPriceSeries() As Single = Nothing
        Dim abBackgSeries() As Boolean = Nothing
        Dim anProxyBarsSinceChange() As Single = Nothing

        Dim bSwitchTrendUp As Boolean
        Dim bSwitchTrendDown As Boolean
        Dim anBackgroundColor() As Integer = New Integer(oDP.NumRec - 1) {}

        Dim nDelayBars As Integer
        Dim i As Integer
        Dim nPlotBegin As Integer

        ' The bandwidth is passed as 0. Among the price series, only afPriceIndicator is tested
        ' afterwards.
        If CIntrinsicTrendBase.CalculateIndicator(oDP, oIndicators, ParameterValue(0), 0.0F, _
                             afPriceIndicator, afBackgPriceSeries, afFrontPriceSeries, _
                            abBackgSeries, anBackgPriceSeriesBase, anProxyBarsSinceChange) = False Then

            Exit Sub
        End If


        ' The delay sits in slot 1 here, not slot 2 as in the band system.
        nDelayBars = CInt(ParameterValue(1))
        afHigh = oDP.ArrHigh()
        afLow = oDP.ArrLow()
        afClose = oDP.ArrClose()


        nPlotBegin = 0
        For i = Max(1, nStartRec) To nEndRec

            bSwitchTrendUp = False
            bSwitchTrendDown = False

            ' Long test: the state must be true and past the delay, and the close at or above the
            ' line after a prior close below it or a low below it on this bar.
            If abBackgSeries(i) = True Then

                If i - anBackgPriceSeriesBase(i) > nDelayBars Then
                    If (i < afPriceIndicator.Length) Then
                        If (afClose(i) >= afPriceIndicator(i)) Then
                            If (afClose(i - 1) < afPriceIndicator(i - 1)) OrElse (i < afPriceIndicator.Length AndAlso afLow(i) < afPriceIndicator(i)) Then
                                bSwitchTrendUp = True
                            End If
                        End If
                    End If
                End If
            End If

            ' Short test: the state must be false and past the delay, and the close at or below
            ' the line after a prior close above it or a high above it on this bar.
            If (abBackgSeries(i) = False) Then
                If ((i - anBackgPriceSeriesBase(i)) > nDelayBars) Then
                    If (i < afPriceIndicator.Length) Then
                        If (afClose(i) <= afPriceIndicator(i)) Then
                            If (afClose(i - 1) > afPriceIndicator(i - 1)) OrElse (i < afPriceIndicator.Length AndAlso afHigh(i) > afPriceIndicator(i)) Then
                                bSwitchTrendDown = True
                            End If
                        End If
                    End If
                End If
            End If

            If bSwitchTrendUp = True Then
                oSignals.AddSignal(enuSignals.enuSignalsLong, i)
            End If

            If bSwitchTrendDown = True Then
                oSignals.AddSignal(enuSignals.enuSignalsShort, i)
            End If

            ' Each bar gets colour slot 0 when the background state is true and slot 1 otherwise.
            ' IIf evaluates both choices before picking one.
            If bPlot Then

                'background
                anBackgroundColor(i) = CInt(IIf(abBackgSeries(i) = True, manLineColor(0), manLineColor(1)))

                'bars
                If (msSymbol Is Nothing OrElse msSymbol.Length = 0) Then
                    ' A state flip closes the run at i-1 and starts a new one at i, as in the band
                    ' system.
                    If abBackgSeries(i) <> abBackgSeries(i - 1) Then

                        oPlot.PlotPriceIndicatorWithColors(nPlotBegin, i - 1, afPriceIndicator, anBackgroundColor, manLineStyle(0), CInt(manLineWidth(0)))
                        nPlotBegin = i
                    Else
                        ' The final run is tested against the last data record rather than
                        ' nEndRec; on the plotting path these are equal because CreatePlot passes
                        ' NumRec-1.
                        If i = oDP.NumRec - 1 Then
                            oPlot.PlotPriceIndicatorWithColors(nPlotBegin, i, afPriceIndicator, anBackgroundColor, manLineStyle(0), manLineWidth(0))
                        End If
                    End If
                End If
            End If

        Next i

        ' In symbol mode, the line is drawn once over the full span with per-bar colours.
        If bPlot AndAlso msSymbol IsNot Nothing AndAlso msSymbol.Length > 0 Then
            oPlot.PlotPriceIndicatorWithColors(nPlotBegin, oDP.NumRec - 1, afPriceIndicator, anBackgroundColor, manLineStyle(0), manLineWidth(0))

        End If

    End Sub

End Class

''' <summary>
''' Swing-pivot tracker. It holds one candidate extreme in the direction being tracked and confirms
''' it as a pivot once price reverses far enough, shifting the confirmed pivot into slot 0 of the
''' matching history arrays.
''' </summary>
Friend Class CPivots

    ''' <summary>
    ''' 1 means an up swing is tracked and the candidate is a high; -1 means a down swing and the
    ''' candidate is a low.
    ''' </summary>
    Public nPivotType As Integer
    Public fNewPivot As Single  'candidate pivot value
    Public nNewPivotBar As Integer  'candidate pivot bar number
    Public anLowBar() As Integer  'array of low pivot bar numbers
    Public afLowPivot() As Single  'array of low pivot values
    Public anHighBar() As Integer  'array of high pivot bar numbers
    Public afHighPivot() As Single 'array of high pivot values
    Public bSignalOk As Boolean
    ''' <summary>
    ''' ReDim uses this as the upper bound, so each history array holds PivotCount+1 entries, 6 by
    ''' default.
    ''' </summary>
    Public PivotCount As Integer = 5
    Private TargetValue As Single
    ''' <summary>
    ''' Multiplier on the ATR that sets how far price must retreat from a candidate before it is
    ''' confirmed.
    ''' </summary>
    Private fSense As Single

    ''' <summary>
    ''' nStart+1 must be a valid index in the high and low arrays. History slots 1 to PivotCount-1
    ''' are seeded with the close at nStart.
    ''' </summary>
    Public Sub New(ByRef afHigh() As Single, _
                   ByRef afLow() As Single, _
                   ByRef afClose() As Single, _
                   ByVal nStart As Integer, _
                   ByVal Sensitivity As Single)

        Dim nPivot As Integer

        fSense = Sensitivity

        ReDim afHighPivot(PivotCount)
        ReDim afLowPivot(PivotCount)
        ReDim anHighBar(PivotCount)
        ReDim anLowBar(PivotCount)
        For nPivot = 1 To PivotCount - 1

            afHighPivot(nPivot) = afClose(nStart)
            afLowPivot(nPivot) = afClose(nStart)
            anLowBar(nPivot) = nStart
            anHighBar(nPivot) = nStart

        Next nPivot

        ' A higher high on bar nStart+1 starts an up swing, with that bar's low as the latest low
        ' pivot and its high as the candidate. Otherwise a down swing starts the mirror way.
        If (afHigh(nStart + 1) > afHigh(nStart)) Then

            nPivotType = 1
            anLowBar(0) = nStart + 1
            afLowPivot(0) = afLow(nStart + 1)
            fNewPivot = afHigh(nStart + 1)
            nNewPivotBar = nStart + 1
        Else

            nPivotType = -1
            anHighBar(0) = nStart + 1
            afHighPivot(0) = afHigh(nStart + 1)
            fNewPivot = afLow(nStart + 1)
            nNewPivotBar = nStart + 1
        End If

        bSignalOk = False
    End Sub

    ''' <summary>
    ''' Advances one bar and returns -1 when a high pivot is confirmed, 1 when a low pivot is
    ''' confirmed and 0 otherwise. Calls are meant to come in increasing nRec after construction.
    ''' </summary>
    Public Function bCalculatePivots(ByVal afHigh() As Single, _
                    ByVal afLow() As Single, _
                    ByVal afClose() As Single, _
                    ByRef afATR() As Single, _
                    ByVal nRec As Integer) As Integer

        Dim nPivot As Integer
        Dim nNewPivot As Integer
        Dim nNumPivots As Single
        Dim H As Single
        Dim L As Single
        Dim C As Single
        Dim maxPivotToTry As Integer

        ' Equals PivotCount+1, so the shift loops below move entries 5 down to 1 into slots 6 down
        ' to... more precisely, each loop copies slot 4 into 5, 3 into 4, and so on down to 0 into
        ' 1, before slot 0 is overwritten.
        maxPivotToTry = afLowPivot.Length

        nNewPivot = 0
        H = afHigh(nRec)
        L = afLow(nRec)
        C = afClose(nRec)
        nNumPivots = 0

        If (nPivotType > 0) Then

            ' A new higher high replaces the candidate; confirmation waits for a later bar.
            If (H > fNewPivot) Then

                fNewPivot = H
                nNewPivotBar = nRec
                nNewPivot = 0
            Else
                ' Confirms the high when this bar's high is more than fSense times ATR below the
                ' candidate bar's high: a candidate of 100 with ATR 2 and sense 3 needs a high
                ' under 94. A low under the last low pivot also confirms it. Or evaluates both
                ' sides.
                If ((afHigh(nRec) < (afHigh(nNewPivotBar) - fSense * afATR(nRec))) Or (afLow(nRec) < afLowPivot(0))) Then

                    For nPivot = maxPivotToTry - 1 To 1 Step -1

                        afHighPivot(nPivot) = afHighPivot(nPivot - 1)
                        anHighBar(nPivot) = anHighBar(nPivot - 1)
                    Next nPivot

                    afHighPivot(0) = fNewPivot
                    anHighBar(0) = nNewPivotBar
                    nNewPivot = -1
                    nPivotType = -1
                    ' After confirming a high, the tracker switches to a down swing with this
                    ' bar's low as the first candidate low.
                    fNewPivot = L
                    nNewPivotBar = nRec
                    nNumPivots = nNumPivots + 1
                End If
            End If

        ElseIf (nPivotType < 0) Then

            If (L < fNewPivot) Then

                fNewPivot = L
                nNewPivotBar = nRec
                nNewPivot = 0
            Else

                ' Mirror test: a candidate low of 50 with ATR 2 and sense 3 needs a low above 56,
                ' or a high above the last high pivot.
                If (afLow(nRec) > afLow(nNewPivotBar) + fSense * afATR(nRec)) Or (afHigh(nRec) > afHighPivot(0)) Then


                    For nPivot = maxPivotToTry - 1 To 1 Step -1

                        afLowPivot(nPivot) = afLowPivot(nPivot - 1)
                        anLowBar(nPivot) = anLowBar(nPivot - 1)
                    Next nPivot

                    afLowPivot(0) = fNewPivot
                    anLowBar(0) = nNewPivotBar
                    nNewPivot = 1
                    nPivotType = 1
                    fNewPivot = H
                    nNewPivotBar = nRec
                    nNumPivots = nNumPivots + 1
                End If
            End If
        End If

        'Set flag when criteria previously met is now achieved. thereby only signaling
        'once per episode. This is important on swing highs and lows when pivots are update intrabar.
        If nNumPivots > 3 Then

            bSignalOk = True
        End If

        ' Reports 0 both when nothing changed and when the candidate was only extended.
        Return nNewPivot
    End Function

End Class
