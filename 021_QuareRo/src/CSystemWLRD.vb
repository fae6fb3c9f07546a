' Looks for divergence between the close and Williams %R. RunSignals computes %R over Periods bars
' and runs a zigzag with a fixed threshold over the %R series to get its peak and valley
' positions. It passes these, the close, Tolerance and Min Oscillator Range to the inherited
' GenericDivergence, together with oSignals and the plot objects. When plotting, it also sets up a
' -100 to 0 band and draws %R with its signals in a full-scale panel.
Imports System.Runtime.InteropServices
Imports ZenveLor
Public Class CSystemWLRD
    Inherits CSystemBase
    Public Sub New()
        InitializeDescription("Williams %R Divergence", "WLRD", "Signals where the close and Williams %R diverge at the %R's zigzag peaks and valleys.")
        InitializeSystem(enuSystemClass.enuSystemClassDivergence)
        InitializeParameters(3, New String() {"Periods", "Tolerance", "Min Oscillator Range"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, New Single() {14, 50, 50})
        InitializeDisplaySettings(2, New String() {"%R", "Divergence"})
    End Sub

    'Return the warmup period for this style of system
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sTrace As String = String.Empty

        Try

            ' Warmup equals Periods, converted from Single to Integer.
            WarmupPeriod = afMaxParm(0)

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

            ' Signal-only pass with no plot object.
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

            ' Plotting covers every record from 0 to NumRec - 1.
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
        Dim lWMPD As Integer, fZZ As Single
        Dim afWLR() As Single, alLow() As Integer, alHigh() As Integer
        Dim afLo() As Single, afHi() As Single, fLo As Single, fHi As Single
        Dim lR As Integer
        Dim afTrack1(2) As Single, aiTrack2(2) As String
        Dim lRecs As Integer
        Dim lTolerance As Integer, lMinOscRange As Integer


        lWMPD = mafParamValue(0)
        lTolerance = mafParamValue(1)
        lMinOscRange = mafParamValue(2)

        lRecs = lEndRec - lStartRec + 1
        ' The zigzag threshold is fixed at 25, not a parameter. It is applied to %R values, which
        ' serve as both the high and low inputs, and it yields alHigh and alLow.
        fZZ = 25

        ' A period below 1 gives no %R window, so the run stops.
        If lRecs <= 0 Or lWMPD < 1 Then Exit Sub

        'PARAMETER TEST
        If lEndRec < 0 Then Exit Sub
        If lStartRec < 0 Then Exit Sub
        If lStartRec > lEndRec Then Exit Sub


        'Calculate the Larry Williams %R indicator
        If Not oIndicators.indWillR(lStartRec, lRecs, _
                                    oDP.ArrHigh, oDP.ArrLow, _
                                    oDP.ArrClose, _
                                    lWMPD, afWLR) Then Exit Sub

        'MAKE HELPER ARRAYS TO HOLD HIGH/LOW SERIES
        If Not oIndicators.indZigZagOld(lStartRec, lRecs, _
                                        afWLR, afWLR, fZZ, _
                                        alHigh, alLow) Then Exit Sub


        If bPlot Then
            ' The band arrays exist only when plotting, indexed 0 to lEndRec. afLo starts at -100
            ' across the range and afHi stays 0, the bounds of %R.
            ReDim afLo(lEndRec), afHi(lEndRec)
            For lR = lStartRec To lEndRec : afLo(lR) = -100! : Next lR
        End If

        ' afLo and afHi go to GenericDivergence before their minimum and maximum are read below.
        ' When bPlot is False they are passed unallocated.
        GenericDivergence(lStartRec, lEndRec, lTolerance, lMinOscRange, _
                          alHigh, _
                          alLow, _
                          oDP.ArrClose, _
                          afWLR, bPlot, _
                          afLo, afHi, _
                          manLineColor, manLineStyle, manLineWidth, 1, _
                          oDP, oSignals, oPlot)

        'SHOW TROUGHS/PEAKS IN WILLIAMS %R
        If bPlot Then
            'FIND MIN OF WILLIAMS R IN THE AREA OF LWMPD, OK TO PLOT
            fLo = oIndicators.indMin(lStartRec + lWMPD, lRecs - lWMPD, afLo)

            'LET PLOT KNOW THE HIGH AND LOW OF THE INDICATOR
            fHi = oIndicators.indMax(lStartRec + lWMPD, lRecs - lWMPD, afHi)
            ' The scale bounds come from lStartRec + lWMPD onward, the first bar of the %R line,
            ' and the two scale marks carry no labels.
            afTrack1(0) = fLo : aiTrack2(0) = ""
            afTrack1(1) = fHi : aiTrack2(1) = ""

            '' PLOT THE ARRAYS
            oPlot.PlotFullScaleCustom(2, afTrack1, aiTrack2, _
                                         afLo, afHi, True, _
                                         oPlot.Palette(enuPCDPalette.enuPalScale))

            ' %R is drawn against the afLo/afHi band, then the signals on the same scale.
            oPlot.PlotFullIndicator(lStartRec + lWMPD, lEndRec, afWLR, _
                                    manLineColor(0), manLineStyle(0), manLineWidth(0), _
                                    afLo, afHi)
            oPlot.PlotFullSignals(oSignals, afLo, afHi)
        End If
    End Sub

End Class
