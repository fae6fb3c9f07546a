' Detects volume-confirmed moves away from a short-term turning point in the close. A close above
' both neighbours arms a sell watch, and one below both arms a buy watch. Each later day that
' moves on away from that point, with a volume rise above the tolerance share of the moving
' average, adds to a count. Once the count passes the day limit, a signal is added and the watch
' disarms. CreateSignals and CreatePlot both call RunSignals, which builds the moving average of
' volume and passes it to the shared GenerateSignalsVOLT.
Imports System.Runtime.InteropServices
Imports ZenveLor
Public Class CSystemVOLT
    Inherits CSystemBase
    Public Sub New()
        InitializeDescription("Volume Trend", "VOLT", "Signals when, after a peak or valley in the close, price keeps moving away from it on rising volume for enough days.")
        InitializeSystem(enuSystemClass.enuSystemClassTrend)
        InitializeParameters(3, New String() {"Tolerance %", "Days", "Average Periods"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, New Single() {30, 3, 20})
        InitializeDisplaySettings(1, New String() {"Volume"})
    End Sub

    'Return the warmup period for this style of system
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sTrace As String = String.Empty

        Try

            ' Warmup is Average Periods alone, converted from Single to Integer; Days adds
            ' nothing. If the catch below runs, the result is 0.
            WarmupPeriod = afMaxParm(2)

        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)

        End Try

    End Function

    'THIS SUB CALLED WHEN GENERATING SIGNALS AND SUBSYSTEM UNKNOWN
    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, _
                                       ByVal lEndRec As Integer, _
                                       ByVal oDP As CNSDPBase, _
                                       ByVal oSignals As CSignalsBase, _
                                       ByVal oIndicators As CIndicatorLibBase)
        Dim sTrace As String = String.Empty

        Try

            ' Signal-only pass: oPlot is Nothing and bPlot is False.
            RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)

        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)

        End Try

    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, _
                                    ByVal oSignals As CSignalsBase, _
                                    ByVal oIndicators As CIndicatorLibBase, _
                                    ByVal oPlot As CSystemPlotBase)
        Dim sTrace As String = String.Empty

        Try

            ' Plots always cover every record from 0 to NumRec - 1.
            RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)

        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)

        End Try

    End Sub

    Private Sub RunSignals(ByVal lStartRec As Integer, _
                           ByVal lEndRec As Integer, _
                           ByVal oDP As CNSDPBase, _
                           ByVal oSignals As CSignalsBase, _
                           ByVal oIndicators As CIndicatorLibBase, _
                           ByVal oPlot As CSystemPlotBase, _
                           ByVal bPlot As Boolean)
        Dim fTol As Single, lTSB As Integer, lVM1 As Integer, lRecs As Integer
        Dim afAverage() As Single
        Dim afTrack1(3) As Single, aiTrack2(3) As String


        ' The default 30 becomes 0.30, so a day's volume must rise by more than 30% of the
        ' average.
        fTol = mafParamValue(0) / 100!
        lVM1 = mafParamValue(1)
        lTSB = mafParamValue(2)

        lRecs = lEndRec - lStartRec + 1

        ' Only an empty or reversed range is rejected; the record count is not compared with the
        ' parameters.
        If lRecs <= 0 Then Exit Sub
        If Not oIndicators.indSimpleMovAvg(lStartRec, lRecs, oDP.ArrVolume, lTSB, afAverage) Then Exit Sub

        ' By argument order, Average Periods lands in the callee's lVM1 and Days in its lTSB. The
        ' scan therefore starts Average Periods records in, and a signal needs more than Days
        ' qualifying days.
        GenerateSignalsVOLT(lTSB, _
                            fTol, lVM1, _
                            lStartRec, lEndRec, _
                            oDP.ArrClose, oDP.ArrVolume, _
                            afAverage, _
                            oSignals, _
                            oPlot, bPlot, _
                            manLineColor, manLineStyle, manLineWidth)

        If bPlot Then ' plot the volume signals
            afTrack1(0) = 0 : aiTrack2(0) = CStr(0)
            oPlot.PlotVolumeSignals(oSignals)
        End If

    End Sub
    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    'PURPOSE 1: IDENTIFY PERIODS OF THREE DETERIORATING PEAKS AND VALLEYS
    'PURPOSE 2: COUNT DAYS WITH INCREASING VOLUME
    'PURPOSE 3: IF # OF DAYS WITH INCREASING VOLUME LARGER THAN 'LCSB', TAKE SIGNAL
    'OUTPUT:
    'DESTINATION 1 WITH SIGNALS:  1 FOR BUY, 2 FOR SELL
    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Private Shared Sub GenerateSignalsVOLT(ByVal lVM1 As Integer, _
                                           ByVal fTol As Single, _
                                           ByVal lTSB As Integer, _
                                           ByVal lStartRec As Integer, _
                                           ByVal lEndRec As Integer, _
                                           ByVal afClose() As Single, _
                                           ByVal afVolume() As Single, _
                                           ByRef afAverage() As Single, _
                                           ByVal oSignals As CSignalsBase, _
                                           ByVal oPlot As CSystemPlotBase, _
                                           ByVal bPlot As Boolean, _
                                           ByVal anLineColor() As Integer, _
                                           ByVal anLineStyle() As enuLineStyle, _
                                           ByVal anLineWidth() As Short)
        Dim lR As Integer
        Dim lS As Integer, lStartRun As Integer
        Dim bDown As Boolean, bUp As Boolean, lSignal As Integer
        Dim lLastSignal As Integer


        ' Starting lVM1 records in keeps the lLastSignal - 2 look-back at or after lStartRec when
        ' lVM1 is at least 2.
        lStartRun = lStartRec + lVM1

        bDown = False
        bUp = False

        ' Both watches start disarmed with a zero count; the branches below never leave bUp and
        ' bDown both True.
        lSignal = 0

        'INITIATE SEARCHING FOR A RECORD THAT ACCOMPLISHES THE FIRST PART OF SIGNAL
        For lLastSignal = lStartRun To lEndRec

            'IS PRICE RECORDING THREE DETERIORATING PEAKS?
            If afClose(lLastSignal - 2) < afClose(lLastSignal - 1) _
               AndAlso afClose(lLastSignal) < afClose(lLastSignal - 1) Then
                ' The close at lLastSignal - 1 tops both neighbours, so the peak is seen one day
                ' late. The pattern tests come before the watch branches, so a new peak or valley
                ' always re-arms and zeroes the count, and the confirming day itself never counts.
                bUp = True  'YES
                bDown = False
                lSignal = 0

            ElseIf afClose(lLastSignal - 2) > afClose(lLastSignal - 1) _
               AndAlso afClose(lLastSignal) > afClose(lLastSignal - 1) Then
                'IS PRICE RECORDING THREE DETERIORATING VALLEYS?
                bDown = True    'YES
                ' A valley arms the buy watch and clears the sell watch.
                bUp = False
                lSignal = 0
            ElseIf bUp Then
                'COUNT NUMBER OF DAYS WITH INCREASING VOLUME
                If afClose(lLastSignal - 1) > afClose(lLastSignal) Then
                    ' A falling close qualifies when volume rises by more than fTol of the
                    ' average. For example, with average 2000, volume going from 1500 to 2200
                    ' gives 0.35 > 0.30. Too small a rise only zeroes the count. A close that
                    ' neither falls nor completes a new turning point disarms the watch.
                    If ((afVolume(lLastSignal) - afVolume(lLastSignal - 1)) / afAverage(lLastSignal)) > fTol Then
                        lSignal = lSignal + 1
                        'ONCE CONSECUTIVE DAYS WITH INCREASING VOLUME
                        'EXCEED 'LCSB', GENERATE SELL SIGNAL
                        If lSignal > lTSB Then
                            ' Sell fires on the qualifying day after the lTSB-th and disarms, so
                            ' each peak gives at most one signal.
                            oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, lLastSignal, _
                                                     afAverage(lLastSignal), enuPCDChartZone.enuChartZoneVolumePlot)
                            bUp = False
                            'PLOT
                            If bPlot Then
                                ' The line joins the previous day's volume to the signal day's
                                ' volume on the volume chart.
                                oPlot.PlotVolumeLine(lLastSignal - 1, afVolume(lLastSignal - 1), lLastSignal, _
                                                     afVolume(lLastSignal), _
                                                     anLineColor(0), anLineStyle(0), anLineWidth(0))
                            End If
                        End If
                    Else
                        'WAIT FOR A CONSECUTIVE MOVE IN VOLUME TO OCCUR
                        lSignal = 0
                    End If
                Else
                    'IF PRICE DECREASES THEN INCREASES PICK IT UP SINCE
                    'IT CAN HAPPEN...(?)
                    bUp = False
                End If
            ElseIf bDown Then
                'COUNT # OF INCREASING VOLUME DAYS WITH RISING PRICES
                If afClose(lLastSignal - 1) < afClose(lLastSignal) Then
                    ' Mirror of the sell branch. For example, with Days 3, a valley confirmed on
                    ' day 40 followed by qualifying rising days 41 to 44 gives counts 1 to 4, and
                    ' the long fires on day 44.
                    If ((afVolume(lLastSignal) - afVolume(lLastSignal - 1)) / afAverage(lLastSignal)) > fTol Then
                        lSignal = lSignal + 1
                        ' Buy uses > rather than >=, so it needs lTSB + 1 qualifying days. With
                        ' lTSB 2 a sell or a buy fires on the 3rd day.
                        If lSignal > lTSB Then
                            oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, lLastSignal, _
                                                     afAverage(lLastSignal), enuPCDChartZone.enuChartZoneVolumePlot)
                            bDown = False
                            'PLOT
                            If bPlot Then
                                oPlot.PlotVolumeLine(lLastSignal - 1, afVolume(lLastSignal - 1), lLastSignal, _
                                                     afVolume(lLastSignal), _
                                                     anLineColor(0), anLineStyle(0), anLineWidth(0))
                            End If
                        End If
                    Else
                        ' Too small a volume rise resets the count but keeps the buy watch armed.
                        lSignal = 0
                    End If
                Else
                    bDown = False 'TRY IT
                End If
            End If
        Next lLastSignal
    End Sub

End Class
