' Computes Bollinger bands from a simple moving average and standard deviation of the close, then
' marks crossovers. A long is marked when the low comes back above the lower band after breaking
' below it. A short is marked when the high comes back below the upper band after breaking above
' it. CreateSignals runs over a caller-given range; CreatePlot runs over every record and also
' draws the average and both bands. Both go through RunSignals, which reads the two parameters
' from mafParamValue and hands the indicator arrays to GenerateSignalsBOLC for the band and
' crossover pass.
Option Explicit On

Public Class CSystemBOLC
    Inherits ZenveLor.CSystemBase
    Public Sub New()
        InitializeDescription("Bollinger Band Crossover", "BOLC", "Long when the low comes back above the lower Bollinger band after breaking it, short when the high comes back below the upper band.")
        InitializeSystem(enuSystemClass.enuSystemClassOscillator)
        ' The two parameters default to a 20-record window and 2 standard deviations, and
        ' RunSignals reads them from mafParamValue in this order.
        InitializeParameters(2, New String() {"Periods", "Deviations"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat}, New Single() {20, 2})
        InitializeDisplaySettings(3, New String() {"Average", "Upper Band", "Lower Band"})
    End Sub


    ''' <summary>
    ''' The warmup equals the first parameter, the averaging window, converted to Integer. If an
    ''' exception passes the native filter, it is logged and the function returns the default 0.
    ''' </summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer

        Const csPROC As String = "WarmupPeriod"
        Dim sNativeInfo As String = String.Empty

        Try

            WarmupPeriod = CInt(afMaxParm(0))

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)

            Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & "" & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase)

        Const csPROC As String = "CreateSignals"
        Dim sNativeInfo As String = String.Empty

        Try

            Call RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)

            Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & "" & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Sub
    Public Overrides Sub CreatePlot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase)

        Const csPROC As String = "CreatePlot"
        Dim sNativeInfo As String = String.Empty

        Try

            ' Plotting always recomputes over every loaded record, from 0 to NumRec - 1, instead
            ' of a caller-given range.
            Call RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)

            Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & "" & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Sub

    Private Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal bPlot As Boolean)

        Dim nTopeOffset As Integer
        Dim nBaseOffset As Integer

        Dim nPeriods As Integer = mafParamValue(0)
        ' nAngle carries the second parameter, the band width in standard deviations.
        Dim nAngle As Single = mafParamValue(1)

        Dim nCount As Integer = lEndRec - lStartRec + 1
        ' The guard also needs at least nPeriods records, so a 20-period system given 15 records
        ' produces nothing.
        If nCount <= 0 Or nCount < nPeriods Or nPeriods < 1 Then
            Exit Sub
        End If

        Dim afMovAvg() As Single

        ' The average and the deviation use the same window. A failure from either indicator
        ' leaves no signals and no plot.
        If (Not oIndicators.indSimpleMovAvg(lStartRec, nCount, oDP.ArrClose(), nPeriods, afMovAvg)) Then
            Exit Sub
        End If

        Dim afStDev() As Single

        If (Not oIndicators.indStdDev(lStartRec, nCount, oDP.ArrClose(), nPeriods, afStDev)) Then
            Exit Sub
        End If

        Dim afTope() As Single
        Dim afBase() As Single

        ' The average goes in as afDest1 and the deviation as afDest2. afTope and afBase come back
        ' as afDest3 (upper band) and afDest4 (lower band).
        Call GenerateSignalsBOLC(nPeriods, lStartRec, lEndRec, nAngle, oDP.ArrHigh(), oDP.ArrLow(), afMovAvg, afStDev, afTope, afBase, oSignals)

        If bPlot Then

            ' The average is drawn from lStartRec + nPeriods, one record past the end of the first
            ' full window.
            oPlot.PlotPriceIndicator(lStartRec + nPeriods, lEndRec, afMovAvg, manLineColor(0), manLineStyle(0), manLineWidth(0))
            oPlot.PlotPriceIndicator(lStartRec + nTopeOffset, lEndRec, afTope, manLineColor(1), manLineStyle(1), manLineWidth(1))
            oPlot.PlotPriceIndicator(lStartRec + nBaseOffset, lEndRec, afBase, manLineColor(2), manLineStyle(2), manLineWidth(2))

            oPlot.PlotVolumeSignals(oSignals)

        End If
    End Sub
    ''' <summary>
    ''' Fills both bands first, then scans once for crossovers, with two armed flags carried from
    ''' record to record.
    ''' </summary>
    Private Shared Sub GenerateSignalsBOLC(ByVal lPeriods As Integer, ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal fDeviations As Single, ByVal afHigh() As Single, ByVal afLow() As Single, ByRef afDest1() As Single, ByRef afDest2() As Single,  ByRef afDest3() As Single,  ByRef afDest4() As Single, ByVal oSignals As ZenveLor.CSignalsBase)

        ' The arrays are sized to lEndRec so their indexes match record numbers; entries before
        ' lStartRec stay 0.
        ReDim afDest3(0 To lEndRec)
        ReDim afDest4(0 To lEndRec)

        Dim I As Integer = lStartRec
        ' Records before the first full window get Single.MinValue, which marks no value. The
        ' lEndRec test stops this loop early on ranges shorter than the window.
        Do While I <= lEndRec AndAlso I < lStartRec + lPeriods - 1
            afDest3(I) = Single.MinValue
            afDest4(I) = Single.MinValue
            I = I + 1
        Loop
        For I = lStartRec + lPeriods - 1 To lEndRec
            ' If either input is marked as no value, both bands keep the marker, so the crossover
            ' tests never use a partial window.
            If afDest2(I) = Single.MinValue OrElse afDest1(I) = Single.MinValue Then
                afDest3(I) = Single.MinValue
                afDest4(I) = Single.MinValue
            Else
                ' For example, an average of 100, a deviation of 2.5 and 2 deviations give an
                ' upper band of 105 and a lower band of 95.
                afDest3(I) = afDest1(I) + fDeviations * afDest2(I)
                afDest4(I) = afDest1(I) - fDeviations * afDest2(I)
            End If
        Next I

        For I = lStartRec + lPeriods To lEndRec
            If afDest4(I) <> Single.MinValue Then
                Exit For
            End If
        Next I

        ' lUp arms when a high breaks above the upper band, and lDown arms when a low breaks below
        ' the lower band. Each stays armed until its signal fires.
        Dim lUp As Integer = 0
        Dim lDown As Integer = 0
        While I <= lEndRec

            If afHigh(I) > afDest3(I) Then
                lUp = 1
            End If
            If afLow(I) < afDest4(I) Then
                lDown = 1
            End If
            ' A long needs a later record whose low is back above the lower band: a low of 94
            ' under a band of 95 arms lDown, then a low of 96 against 95.5 fires a long placed at
            ' the average. Because of the Else, a long and a short never fire on the same record.
            If lDown <> 0 AndAlso afLow(I) > afDest4(I) Then
                Call oSignals.AddSignalToPlot(ZenveLor.enuSignals.enuSignalsLong, I, afDest1(I), ZenveLor.enuPCDChartZone.enuChartZonePricePlot)
                lDown = 0
            Else
                If lUp <> 0 AndAlso afHigh(I) < afDest3(I) Then
                    Call oSignals.AddSignalToPlot(ZenveLor.enuSignals.enuSignalsShort, I, afDest1(I), ZenveLor.enuPCDChartZone.enuChartZonePricePlot)
                    lUp = 0
                End If
            End If
            I = I + 1
        End While

    End Sub
End Class
