' Produces long and short signals where the +DI and -DI lines of the directional movement
' indicator cross, and can draw them in a sub-chart. CreateSignals and CreatePlot both call
' RunSignals, which gets the ADX, +DI and -DI arrays from the indicator library and passes the two
' DI arrays to GenerateSignalsDMI. Only the plot path, chosen by bPlot with a real plot object,
' goes on to scale and draw the lines. The DI period is read from the first stored parameter
' value.
Option Strict On
Option Explicit On

Imports ZenveLor 'Ignore Namespace
Imports System.Runtime.InteropServices

'***************************************************
'CSystemDMI: System Event Calculations for the
'           Directional Movement Indicator system which calculates
'           buy/sell  when +DI crosses the -DI
'CHANGE LOG
'***************************************************
' 080208 - Created
Public Class CSystemDMI
    Inherits CSystemBase
    ''' <summary>
    ''' Registers one period parameter with a default of 14 and two line styles; in RunSignals,
    ''' index 0 of the line color, style and width arrays is used for +DI and index 1 for -DI.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Directional Movement +DI/-DI Crossover", "DMI", "Long when +DI crosses above -DI, short when it crosses below.")
        InitializeSystem(enuSystemClass.enuSystemClassTrend)
        InitializeParameters(1, New String() {"DI Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod}, New Single() {14})
        InitializeDisplaySettings(2, New String() {"+DI", "-DI"})
    End Sub
    '************************************************************
    ' CSystemDMI.AdvisorText
    ' --------------------------------------------------
    ' 080803 - Created
    '
    ' NOTES:
    ' 1.0.0 3/8/2011 - Converted To .Net
    '************************************************************
    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return "a Directional Movement +DI/-DI Crossover"
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                ' report error and clean up
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Warm-up is three times the largest DI period the caller passes in, so 14 gives 42 records;
    ''' CType rounds a fractional Single half to even first, so 14.5 becomes 14 before the multiply.
    ''' </summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            Return CType(afMaxParm(0), Integer) * 3
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' report error and clean up
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
    ''' <summary>
    ''' Signals only: Nothing and False make RunSignals stop after the signals are added, so the
    ''' plot object is never touched.
    ''' </summary>
    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, _
    ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim sNativeInfo As String = String.Empty
        Try
            RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' report error and clean up
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    ''' <summary>
    ''' Covers every record from 0 to NumRec - 1, and draws the sub-chart as well as adding signals.
    ''' </summary>
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, _
    ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sNativeInfo As String = String.Empty
        Try
            RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' report error and clean up
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    '************************************************************
    ' CSystemDMI.RunSignals
    ' --------------------------------------------------
    ' 080215 - Created
    '************************************************************
    Private Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, _
    ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, _
    ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean)
        Dim fADXLine() As Single
        Dim fADXRLine() As Single
        Dim fPlusDIP() As Single
        Dim fMinusDIP() As Single
        Dim fADX(2) As Single     ' array to save the scale min/max values
        Dim sArrayDesc(2) As String ' array to save the scale descriptions
        Dim lDiPeriods As Integer
        Dim lDataCnt As Integer
        Dim bCreated As Boolean
        Dim fADXmin As Single
        Dim fADXmax As Single
        Dim fPriceMin() As Single
        Dim fPriceMax() As Single
        Dim fAxis() As Single
        Dim lBeg As Integer
        ' An empty or reversed range, a period below 1, or fewer records than one period ends the
        ' run with no signals; with 14 periods, a 10-record span adds nothing.
        If (lEndRec < lStartRec) Then Exit Sub
        'get user settings
        lDiPeriods = CType(mafParamValue(0), Integer)
        lDataCnt = lEndRec - lStartRec + 1
        'Check for sufficient data.
        If lDataCnt <= 0 Or lDiPeriods < 1 Or lDataCnt < lDiPeriods Then Exit Sub
        fADXmax = 0.0#
        fADXmin = 0.0#
        ' load the price and indicator arrays into memory
        bCreated = oIndicators.indADX(lStartRec, lDataCnt, oDP.ArrHigh(), oDP.ArrLow(), oDP.ArrClose(), lDiPeriods, _
                 fADXLine, fADXRLine, fPlusDIP, fMinusDIP)
        ' If the ADX calculation reports failure, its output arrays are not used and no signals
        ' are added.
        If Not bCreated Then Exit Sub

        ' Signals are generated before any plotting, so the signal-only path and the plot path add
        ' the same signals; PlotFullSignals later draws them from oSignals.
        GenerateSignalsDMI(lDiPeriods, lStartRec, lEndRec, fPlusDIP, fMinusDIP, oSignals)
        If bPlot = False Then Exit Sub

        lBeg = GetStartIndex(fADXLine)
        ' These calls build element-wise minimum and maximum arrays across the ADX line and +DI,
        ' then fold -DI into the same arrays, so each record holds the extreme of the three lines.
        fPriceMin = oIndicators.indMinArray(lStartRec, lDataCnt, fADXLine, fPlusDIP)
        fPriceMax = oIndicators.indMaxArray(lStartRec, lDataCnt, fADXLine, fPlusDIP)
        fPriceMin = oIndicators.indMinArray(lStartRec, lDataCnt, fPriceMin, fMinusDIP)
        fPriceMax = oIndicators.indMaxArray(lStartRec, lDataCnt, fPriceMax, fMinusDIP)
        ' The scale minimum is searched only from lStartRec plus the GetStartIndex offset of the
        ' ADX line, while the maximum scans the whole span; the two values and two blank labels
        ' become the scale's two entries.
        fADXmin = oIndicators.indMin(lStartRec + lBeg, lDataCnt - lBeg, fPriceMin)
        fADXmax = oIndicators.indMax(lStartRec, lDataCnt, fPriceMax)
        'Set up custom plot in sub-chart
        ReDim fAxis(lEndRec)
        fADX(0) = fADXmin
        fADX(1) = fADXmax
        sArrayDesc(0) = ""
        sArrayDesc(1) = ""
        ' fAxis was sized to lEndRec + 1 entries so it can be indexed by every record up to
        ' lEndRec; it and fPriceMax go to each plot call that follows.
        oPlot.PlotFullScaleCustom(2, fADX, sArrayDesc, fAxis, fPriceMax, True, oPlot.Palette(enuPCDPalette.enuPalScale))
        'Plot +DI
        lBeg = GetStartIndex(fPlusDIP)
        ' Each DI line starts at the offset GetStartIndex returns for its own array, not at the
        ' ADX line's offset.
        oPlot.PlotFullIndicator(lStartRec + lBeg, lEndRec, fPlusDIP, manLineColor(0), manLineStyle(0), manLineWidth(0), fAxis, fPriceMax)
        'Plot -DI
        lBeg = GetStartIndex(fMinusDIP)
        oPlot.PlotFullIndicator(lStartRec + lBeg, lEndRec, fMinusDIP, manLineColor(1), manLineStyle(1), manLineWidth(1), fAxis, fPriceMax)
        'Plot signals in chart zone 0
        oPlot.PlotFullSignals(CType(oSignals, CSignalsExBase), fAxis, fPriceMax)

        Exit Sub
    End Sub
    ' ************************************************************
    ' CSystemDMI.GenerateSignalsDMI
    ' --------------------------------------------------
    ' 101118 - Modified Set Yellow Arrow by setting plot zone = -2
    ' 080215 - Created
    '************************************************************
    Private Shared Sub GenerateSignalsDMI(ByVal nPeriods As Integer, ByVal nStartRec As Integer, _
    ByVal nEndRec As Integer, ByRef afPlusDIP() As Single, ByRef afMinusDIP() As Single, _
    ByVal oSignals As CSignalsBase)
        Dim nRec As Integer
        Dim fLastPosDelta As Single
        Dim fLastNegDelta As Single

        ' The previous-order values are seeded from record nPeriods - 1 whatever nStartRec is, so
        ' the first record tested is compared with that early record.
        fLastPosDelta = afPlusDIP((nPeriods - 1))
        fLastNegDelta = afMinusDIP((nPeriods - 1))

        ' nStartRec is raised to at least nPeriods, and the loop then starts nPeriods later again;
        ' with 14 periods and a start of 0, the first record tested is 28.
        If nStartRec < nPeriods Then nStartRec = nPeriods

        ' add signals to array
        For nRec = nStartRec + nPeriods To nEndRec
            ' A long needs +DI below -DI at the last recorded point and above it now; a short is
            ' the mirror case. The marker sits at the value of the line now on top, in the system
            ' plot zone.
            If (fLastPosDelta < fLastNegDelta) AndAlso (afPlusDIP(nRec) > afMinusDIP(nRec)) Then
                oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, nRec, afPlusDIP(nRec), enuPCDChartZone.enuChartZoneSystemPlot)
            ElseIf (fLastPosDelta > fLastNegDelta) AndAlso (afPlusDIP(nRec) < afMinusDIP(nRec)) Then
                oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, nRec, afMinusDIP(nRec), enuPCDChartZone.enuChartZoneSystemPlot)
            End If
            ' set new last array values if arrays crossed
            If afPlusDIP(nRec) <> afMinusDIP(nRec) Then
                ' The last values are updated only when the lines differ, so a tie keeps the
                ' earlier order: +DI/-DI of 20/25, then 22/22, then 24/21 gives a long on the
                ' third record, not on the tie.
                fLastPosDelta = afPlusDIP(nRec)
                fLastNegDelta = afMinusDIP(nRec)
            End If
        Next nRec
    End Sub

End Class
