' Generates crossover signals from the price rate of change against a symmetric band: with Level
' L, a long comes when the ROC rises back through -L and a short when it falls back through +L.
' CreateSignals and CreatePlot both call RunSignals, which computes the ROC over the requested
' range and passes it to GenerateSignalsROC. That helper blanks the warm-up records in place,
' scans the rest for crossings, and returns the record where scanning began. The plot path uses
' that record to start the ROC line and draws scale lines at -L, 0 and +L.
Option Strict On
Option Explicit On
Imports ZenveLor

Public Class CSystemROCX
    Inherits CSystemBase
    Public Sub New()
        InitializeDescription("Rate of Change Crossover", "ROCX", "Long when the rate of change rises back through minus the level, short when it falls back through the level.")
        InitializeSystem(enuSystemClass.enuSystemClassOscillator)
        InitializeParameters(2, New String() {"ROC Periods", "Level"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat}, New Single() {12, 5})
        InitializeDisplaySettings(1, New String() {"ROC"})
    End Sub

    ''' <summary>
    ''' Warm-up equals the largest ROC period in afMaxParm(0); the Level parameter does not affect
    ''' it.
    ''' </summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeError As String = ""

        Try
            WarmupPeriod = CInt(afMaxParm(0))

        '*** Error Handler
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, _
                            ByVal lEndRec As Integer, _
                            ByVal oDP As CNSDPBase, _
                            ByVal oSignals As CSignalsBase, _
                            ByVal oIndicators As CIndicatorLibBase)
        Dim sNativeError As String = ""

        Try
            Call RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)

        '*** Error Handler
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub

    ''' <summary>
    ''' The plot path recomputes over every record, from 0 to NumRec - 1.
    ''' </summary>
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, _
                            ByVal oSignals As CSignalsBase, _
                            ByVal oIndicators As CIndicatorLibBase, _
                            ByVal oPlot As CSystemPlotBase)
        Dim sNativeError As String = ""

        Try
            Call RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)

        '*** Error Handler
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub


    Private Sub RunSignals(ByVal lStartRec As Integer, _
                            ByVal lEndRec As Integer, _
                            ByVal oDP As CNSDPBase, _
                            ByVal oSignals As CSignalsBase, _
                            ByVal oIndicators As CIndicatorLibBase, _
                            ByVal oPlot As CSystemPlotBase, _
                            ByVal bPlot As Boolean)


        '*** Rate of Change
        Dim afROC() As Single
        Dim afPlotData(3) As Single


        Dim lROCPeriods As Integer
        Dim fLevel1 As Single, flevel2 As Single
        Dim asLabels(3) As String
        Dim lPeriods As Integer, lStartIndex As Integer
        lROCPeriods = CInt(mafParamValue(0))
        ' Level 5 gives fLevel1 = -5, the line a long must rise through, and flevel2 = 5, the line
        ' a short must fall through.
        fLevel1 = -mafParamValue(1)
        flevel2 = mafParamValue(1)
        lPeriods = lEndRec - lStartRec + 1

        ' The range must hold more records than the ROC period, e.g. 12 periods need at least 13
        ' records.
        If ((lPeriods <= 0) Or (lPeriods <= lROCPeriods)) Then Exit Sub

        ' Here the ROC covers only lStartRec for lPeriods records, not the history before
        ' lStartRec.
        If Not (oIndicators.indPriceRateOfChange(lStartRec, lPeriods, oDP.ArrClose, lROCPeriods, afROC)) Then Exit Sub

        ' afROC is passed ByRef and GenerateSignalsROC overwrites its first lROCPeriods entries
        ' from lStartRec with Single.MinValue, so the array plotted below carries those blanks.
        ' lStartIndex is the record where scanning began.
        lStartIndex = GenerateSignalsROC(fLevel1, flevel2, afROC, oSignals, lStartRec, lEndRec, lROCPeriods)

        If bPlot Then
            afPlotData(0) = fLevel1
            afPlotData(1) = flevel2
            asLabels(0) = fLevel1.ToString
            asLabels(1) = flevel2.ToString

            'Added 0 Line
            afPlotData(2) = 0
            asLabels(2) = CStr(0)

            ' Three horizontal scale lines, at -Level, +Level and zero, each labelled with its
            ' value.
            oPlot.PlotFullScaleCustom(3, afPlotData, asLabels, Nothing, Nothing, True, oPlot.Palette(enuPCDPalette.enuPalScale))
            ' On this path lStartRec is 0, so the line starts at the record GenerateSignalsROC
            ' returned.
            oPlot.PlotFullIndicator(lStartRec + lStartIndex, lEndRec, afROC, manLineColor(0), manLineStyle(0), manLineWidth(0), Nothing, Nothing)

            oPlot.PlotFullSignals(CType(oSignals, CSignalsExBase), Nothing, Nothing)
        End If		'If (bPlot) Then
    End Sub

    '*********************
    ' Function GenerateSignalsROC as long
    ' INPUTS:  fLevel1 - Level for buy
    '   flevel2 - Level for sell
    '   afData() - ROC to scan for levels
    '   lStartRec - First Rec to scan
    '   lEndRec - Last Record to Scan
    '   oSignals - container for Long/Short possitions
    '   lPeriods - Total number of periods in the ROC
    ' RETURNS: lDestStart - First Valid Record to be displayed
    Private Shared Function GenerateSignalsROC(ByVal fLevel1 As Single, _
                                        ByVal flevel2 As Single, _
                                        ByRef afData() As Single, _
                                        ByVal oSignals As CSignalsBase, _
                                        ByVal lStartRec As Integer, _
                                        ByVal lEndRec As Integer, _
                                        ByVal lPeriods As Integer) As Integer
        ' Works in three passes over the same array: blank the warm-up, find the first non-blank
        ' record, then compare each record with the one before it. Returns 0 when no non-blank
        ' record is found, because Exit Function leaves the result at its default.
        Dim lPrevNonEmpty As Integer, l1 As Integer

        ' Rate of change Signals
        '  Signal 1 means ROC crosses up through the buy level
        '  Signal 2 means ROC crosses down through the sell level
        lPrevNonEmpty = 0
        ' Blanks records lStartRec through lStartRec + lPeriods - 1 with Single.MinValue, e.g.
        ' lStartRec 0 and 12 periods blank 0..11.
        For l1 = lStartRec To lStartRec + lPeriods - 1
            afData(l1) = Single.MinValue
        Next l1
        ' The search starts at the last blanked record, so in that example it moves on to 12, the
        ' first record the previous loop left untouched, unless that record also holds
        ' Single.MinValue.
        For l1 = lStartRec + lPeriods - 1 To lEndRec
            If Not (afData(l1) = Single.MinValue) Then Exit For
        Next l1
        If l1 > lEndRec Then Exit Function
        ' The first non-blank record only seeds the comparison; crossings are tested from the next
        ' record on, so no signal falls on it.
        lPrevNonEmpty = l1
        l1 = l1 + 1
        Do While (l1 <= lEndRec)
            ' A long needs the previous value below the buy line and the current one at or above
            ' it. With Level 5, -6 then -4 (or -6 then -5) gives a long, marked at -5 in the
            ' system plot zone.
            If ((afData(l1 - 1) < fLevel1) AndAlso (afData(l1) >= fLevel1)) Then
                oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, l1, fLevel1, enuPCDChartZone.enuChartZoneSystemPlot)
            End If

            ' The short test mirrors the long test at the sell line: 6 then 5 gives a short,
            ' because equality counts as a cross. For Level zero or above, no single step can meet
            ' both tests, since the previous value cannot be both below fLevel1 and above flevel2.
            If ((afData(l1 - 1) > flevel2) AndAlso (afData(l1) <= flevel2)) Then
                oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, l1, flevel2, enuPCDChartZone.enuChartZoneSystemPlot)
            End If

            l1 = l1 + 1
        Loop
        ' The result is the seed record as an absolute record index, not an offset from lStartRec.
        GenerateSignalsROC = lPrevNonEmpty
    End Function

End Class
