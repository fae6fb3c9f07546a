' Detects a volume reversal: a day whose volume jumps by more than a tolerance share of its moving
' average while the close moves, then a sharp volume drop, then a run of days with shrinking
' volume and the close moving the other way. CreateSignals and CreatePlot both call RunSignals;
' CreatePlot runs it over every record with plotting on. RunSignals reads the parameters, builds a
' simple moving average of volume and hands everything to the shared GenerateSignalsVOLC.
' GenerateSignalsVOLC adds long or short signals and can draw a peak-shaped marker on the volume
' chart.
Imports System.Runtime.InteropServices
Imports ZenveLor
Public Class CSystemVOLC
    Inherits CSystemBase
    Public Sub New()
        InitializeDescription("Volume Reversal", "VOLC", "Signals a reversal when a volume surge on a price move is followed by days of falling volume with price moving the other way.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        InitializeParameters(3, New String() {"Tolerance %", "Days", "Average Periods"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, New Single() {40, 5, 20})
        InitializeDisplaySettings(1, New String() {"Volume"})
    End Sub

    'Return the warmup period for this style of system
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sTrace As String = String.Empty

        Try

            ' Warmup is Days plus Average Periods, 5 + 20 = 25 by default. This matches the record
            ' count RunSignals requires. If an exception is caught below, the function returns 0.
            WarmupPeriod = CInt(afMaxParm(1)) + CInt(afMaxParm(2))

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

            ' No plot object is passed and bPlot is False, so only signals are produced.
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

            ' Plotting always spans the whole series, records 0 to NumRec - 1.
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
        Dim afAverage() As Single
        Dim lVM1 As Integer, lRecs As Integer
        Dim fTol As Single, lCSB As Integer

        ' A percentage parameter, so the default 40 becomes 0.40 of average volume.
        fTol = mafParamValue(0) / 100!
        lVM1 = mafParamValue(1)
        lCSB = mafParamValue(2)

        lRecs = lEndRec - lStartRec + 1

        ' The range must hold more than Average Periods plus Days records; with the defaults, 25
        ' or fewer records exits.
        If lRecs <= 0 Or lRecs <= (lCSB + lVM1) Then Exit Sub

        'Calculate average volume indicator
        If Not oIndicators.indSimpleMovAvg(lStartRec, lRecs, oDP.ArrVolume, lCSB, afAverage) Then Exit Sub

        ' The averaging period is passed first and the day count second, so inside
        ' GenerateSignalsVOLC lVM1 holds Average Periods and lCSB holds Days.
        GenerateSignalsVOLC(lCSB, lVM1, fTol, lStartRec, lEndRec, _
                            oDP.ArrClose, oDP.ArrVolume, afAverage, oSignals, _
                            oPlot, bPlot, _
                            manLineColor, manLineStyle, manLineWidth)

        If bPlot Then
            oPlot.PlotVolumeSignals(oSignals)
        End If

    End Sub

    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    'PURPOSE 1: IDENTIFY A SIGNIFICANT VOLUME MOVE (GREATHER THAN FTOL*AVERAGE) OVER A SHORT TERM (LVM1 DAYS)
    'PURPOSE 2: FIND IF IN THE FOLLOWING DAYS (-1 TO LCSB DAYS) PRICE CHANGES IN THE INVERSE DIRECTION
    '           WITH DECLINING VOLUME
    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Private Shared Sub GenerateSignalsVOLC(ByVal lVM1 As Integer, _
                                           ByVal lCSB As Integer, _
                                           ByVal fTol As Single, _
                                           ByVal lStartRec As Integer, _
                                           ByVal lEndRec As Integer, _
                                           ByVal afClose() As Single, _
                                           ByVal afVolume() As Single, _
                                           ByVal afAverage() As Single, _
                                           ByVal oSignals As CSignalsBase, _
                                           ByVal oPlot As CSystemPlotBase, _
                                           ByVal bPlot As Boolean, _
                                           ByVal anLineColor() As Integer, _
                                           ByVal anLineStyle() As enuLineStyle, _
                                           ByVal anLineWidth() As Short)
        Dim lS As Integer, lR As Integer, lCount As Integer
        Dim fL As Single
        Dim lStartRun As Integer, lEndRun As Integer
        Dim lPCDay1 As Integer, lPCDay2 As Integer

        'LAST DAY TO BE CONSIDERED
        lStartRun = lStartRec + lVM1
        ' The scan starts lVM1 records in, so lS - 1 is always in range. It stops lCSB + 1 records
        ' before the end, leaving room for the drop day and the run.
        lEndRun = lEndRec - lCSB - 1

        'LOOP THROUGH RECORD
        For lS = lStartRun To lEndRun
            'IS VOLUME INCREASE ABOVE AVERAGE
            If ((afVolume(lS) - afVolume(lS - 1)) / afAverage(lS)) > fTol Then
                'VOLUME INCREASED
                'LOOK AT PRICE DIRECTION
                lPCDay1 = -CInt(afClose(lS) - afClose(lS - 1) > 0)
                ' CInt(True) is -1, so the negations make lPCDay1 1 for a rising close and lPCDay2
                ' 1 for a falling one.
                lPCDay2 = -CInt(afClose(lS) - afClose(lS - 1) < 0)

                'DID PRICE INCREASE/DECREASE ON DAY OF LARGE VOLUME?
                lCount = lPCDay1 - lPCDay2
                ' lCount is 1 for an up close, -1 for a down close and 0 for an unchanged close,
                ' which counts as False and skips the day. Multiplying later price changes by
                ' lCount makes an opposite move negative in either direction.
                If lCount Then
                    'PRICE GOES UP/DOWN ON VOLUME JUMP

                    'NEXT DAY
                    lS = lS + 1
                    ' Moving lS inside the For loop consumes the days examined; Next resumes after
                    ' them, so they are not rescanned as surge days.
                    If lS > lEndRec Then Exit For
                    'IS VOLUME UP BELOW AVERAGE AND PRICE GOES DOWN/UP?
                    If (((afVolume(lS) - afVolume(lS - 1)) / afAverage(lS)) < -fTol) AndAlso _
                       ((afClose(lS) - afClose(lS - 1)) * lCount < 0) Then

                        ' The drop must exceed fTol of the average. For example, with average 1000
                        ' and fTol 0.40, volume must fall by more than 400, with the close against
                        ' the surge.
                        lS = lS + 1
                        lR = 0

                        'HOW LONG THIS GOES ON?
                        If lS <= lEndRec Then
                            ' Each later day needs only lower volume than the day before, by any
                            ' amount, plus an opposing close. The loop ends after lCSB such days,
                            ' at the first miss or past lEndRec.
                            Do While lR < lCSB AndAlso _
                                    (afVolume(lS) < afVolume(lS - 1) AndAlso _
                                     (afClose(lS) - afClose(lS - 1)) * lCount < 0)
                                lS = lS + 1
                                lR = lR + 1
                                If lS > lEndRec Then Exit Do
                            Loop
                        End If

                        'DID VOLUME HAVE A CONSISTENT DECLINE AND PRICE GO DOWN/UP FOR 'LCSB' PERIODS
                        If lR = lCSB Then
                            'SIGNAL IS TRUE
                            If lCount = 1 Then
                                ' lS now sits one past the run, so the signal lands on the run's
                                ' last day, valued at the moving average. An up surge gives a
                                ' short and a down surge gives a long.
                                oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, lS - 1, afAverage(lS - 1), enuPCDChartZone.enuChartZoneVolumePlot)
                            Else
                                oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, lS - 1, afAverage(lS - 1), enuPCDChartZone.enuChartZoneVolumePlot)
                            End If

                            'plot
                            If bPlot Then
                                ' Example: a surge on day 100, a drop on day 101 and a run on days
                                ' 102 to 106 with lCSB 5 leave lS at 107 and lR at 5. That makes
                                ' lS - 3 - lR day 99, lS - 2 - lR day 100 (the surge) and lS - 1
                                ' day 106.
                                fL = afVolume(lS - 3 - lR)
                                If fL < afVolume(lS - 1) Then fL = afVolume(lS - 1)
                                ' The two lines form a peak from the day before the surge up to
                                ' the surge volume and back down to the run's last day. Both ends
                                ' sit at fL, the larger of those two volumes, so the base is
                                ' level.
                                oPlot.PlotVolumeLine(lS - 3 - lR, fL, lS - 2 - lR, afVolume(lS - 2 - lR), anLineColor(0), anLineStyle(0), anLineWidth(0))
                                oPlot.PlotVolumeLine(lS - 2 - lR, afVolume(lS - 2 - lR), lS - 1, fL, anLineColor(0), anLineStyle(0), anLineWidth(0))
                            End If
                        End If
                    End If
                End If
            End If
        Next lS
    End Sub

End Class
