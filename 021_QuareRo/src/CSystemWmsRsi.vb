' Two oscillator trading systems built on the Williams %R series, both plugged into the
' CSystemBase framework. Each constructor registers a description, the oscillator class, three
' parameters (Periods, Bull Level and Bear Level, with defaults 14, 20 and 80) and one display
' line. CreateSignals and CreatePlot both go through a private RunSignals. CreateSignals uses a
' caller-given record range and does no plotting; CreatePlot covers every record and draws.
' RunSignals gets %R from the indicator library, negates both levels so they match the negative %R
' scale, and adds long and short signals; when plotting it also draws scale lines, the %R line and
' the signals. Exceptions that pass modOTError.FilterNativeException are logged rather than
' rethrown.
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports ZenveLor

''' <summary>
''' Peak system: it signals when %R turns around beyond a level, with its prior bar as the turning
''' point. It plots %R shifted by 100 so the line runs upward from zero.
''' </summary>
Public Class CSystemWLRP
    Inherits CSystemBase
    Public Sub New()
        InitializeDescription("Williams %R Peak", "WLRP", "Long when Williams %R turns up below minus the bear level, short when it turns down above minus the bull level.")
        InitializeSystem(enuSystemClass.enuSystemClassOscillator)
        ' The values land in mafParamValue in this order. RunSignals reads index 0 as the period
        ' and negates indexes 1 and 2, so the defaults 20 and 80 become levels -20 and -80.
        InitializeParameters(3, New String() {"Periods", "Bull Level", "Bear Level"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat}, New Single() {14, 20, 80})
        InitializeDisplaySettings(1, New String() {"%R"})
    End Sub
'---------------------------------------------------------------------------------------
' Procedure : AdvisorText
' DateTime  : 05/21/2002
'---------------------------------------------------------------------------------------
Public Overrides ReadOnly Property AdvisorText() As String
    Get
        Dim sNativeInfo As String = String.Empty
        Dim sTmp As String
        Try
            sTmp = "a Williams %R peak"
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
        Return sTmp
    End Get
End Property
''' <summary>
''' Warmup is the first element of afMaxParm, the Periods slot, converted with CInt. If the filtered
''' exception path is taken, 0 is returned.
''' </summary>
Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
    Dim sNativeInfo As String = String.Empty
    Dim lRet As Integer
    Try
        lRet = CInt(afMaxParm(0))
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
    Return lRet
End Function
''' <summary>
''' Passing Nothing and False keeps RunSignals off every oPlot call, so signals can be made for a
''' sub-range without a chart.
''' </summary>
Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
    Dim sNativeInfo As String = String.Empty
    Try
        RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
End Sub
''' <summary>
''' Covers records 0 to NumRec - 1. With NumRec at 0, lEndRec is -1 and RunSignals exits at its
''' first guard.
''' </summary>
Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
    Dim sNativeInfo As String = String.Empty
    Try
        RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
End Sub
'----------------------------------------------
' Here is the logic:
'   A Signal is given when the indicator peaks and exceeds Parm3 for a buy or drops
'   below Parm2 for a sell.
'
Private Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean)
Dim afWR()          As Single
Dim afScaleVals(1)  As Single
Dim asScaleTexts(1) As String
Dim fMaxBull As Single
Dim fMaxBear As Single
Dim lX As Integer
Dim lQ As Integer
Dim lNumRec As Integer
Dim lPeriod As Integer
    '--- Named Parameters
    lPeriod = CInt(mafParamValue(0))
    ' Negating puts the levels on the negative %R scale: Bull Level 20 becomes -20 and Bear Level
    ' 80 becomes -80.
    fMaxBull = mafParamValue(1) * -1
    fMaxBear = mafParamValue(2) * -1
    
    lNumRec = lEndRec - lStartRec + 1
    If lEndRec < 0 Or lStartRec < 0 Then Exit Sub
    If lNumRec <= 0 Or lPeriod < 1 Then Exit Sub
    ' indWillR fills afWR for the range. A False return ends the run with no signals and no plot.
    If Not oIndicators.indWillR(lStartRec, lNumRec, oDP.ArrHigh(), oDP.ArrLow(), oDP.ArrClose(), lPeriod, afWR) Then Exit Sub

    ' Create our signals and put them into the chartable, which is connected to
    ' the graphing component.
    For lX = Math.Max(lStartRec + lPeriod, 2) To lEndRec
        '--- Bullish signals always come from the bottom up.
        If (afWR(lX - 1) < fMaxBear) AndAlso (afWR(lX) > afWR(lX - 1)) AndAlso (afWR(lX - 1) <= afWR(lX - 2)) Then
            ' Long when the prior bar is a trough below the bear level. With -80 and values -85,
            ' -90, -84 at lX-2, lX-1 and lX: -90 < -80, -84 > -90 and -90 <= -85, so a long goes
            ' at lX with value 10 (100 + -90). The loop starts at 2 or later, so lX-2 stays in
            ' range.
            oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, lX, 100 + afWR(lX - 1), enuPCDChartZone.enuChartZoneSystemPlot)
        '--- Bearish signals always come from the top down.
        ElseIf (afWR(lX - 1) > fMaxBull) AndAlso (afWR(lX) < afWR(lX - 1)) AndAlso (afWR(lX - 1) >= afWR(lX - 2)) Then
            ' Short mirrors the long case at a peak above the bull level. With -20 and values -15,
            ' -10, -12: -10 > -20, -12 < -10 and -10 >= -15, so a short goes at lX with value 90.
            oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, lX, 100 + afWR(lX - 1), enuPCDChartZone.enuChartZoneSystemPlot)
        End If
    Next lX
    
    If bPlot = True Then
        '--- Set up the scale lines for the chart to plot. These are the same
        '    levels that we use as the ceiling and floor in creating our signals.
        afScaleVals(0) = 100 + fMaxBull
        ' Adding 100 puts the level on the plotted %R plus 100: -20 stands at 80. The Single is
        ' turned into its label text.
        asScaleTexts(0) = 100 + fMaxBull
        ' The bear line uses the same shift: -80 is drawn and labelled at 20.
        afScaleVals(1) = 100 + fMaxBear
        asScaleTexts(1) = 100 + fMaxBear
        ' lX is reused here as the offset from GetStartIndex. It is added to lStartRec to give the
        ' first record of the drawn line.
        lX = GetStartIndex(afWR)
        
        For lQ = lStartRec To lEndRec
            ' The shift is done in place and only after the signal loop, because the tests above
            ' compare raw %R with the negative levels. Signal values were already shifted when
            ' added, so they sit on the shifted line.
            afWR(lQ) = 100 + afWR(lQ)
        Next lQ
        
        oPlot.PlotFullScaleCustom(2, afScaleVals, asScaleTexts, afWR, afWR, True, oPlot.Palette(enuPCDPalette.enuPalScale))

        oPlot.PlotFullIndicator(lStartRec + lX, lEndRec, afWR, manLineColor(0), manLineStyle(0), manLineWidth(0), afWR, afWR)
        
        oPlot.PlotFullSignals(oSignals, afWR, afWR)
    End If
End Sub
End Class

''' <summary>
''' Crossover system: it signals on the bar where %R crosses a level. It plots %R on its raw
''' negative scale.
''' </summary>
Public Class CSystemWLRC
    Inherits CSystemBase
    Public Sub New()
        InitializeDescription("Williams %R Crossover", "WLRC", "Signals when Williams %R crosses minus the bull or bear level.")
        InitializeSystem(enuSystemClass.enuSystemClassOscillator)
        ' Same three-parameter layout as the peak system. Index 0 is the period, and indexes 1 and
        ' 2 are negated into levels.
        InitializeParameters(3, New String() {"Periods", "Bull Level", "Bear Level"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat}, New Single() {14, 20, 80})
        InitializeDisplaySettings(1, New String() {"%R"})
    End Sub
'---------------------------------------------------------------------------------------
' Procedure : WarmupPeriod
' Purpose   : Identify the minimum number of data points before we can create signals
'---------------------------------------------------------------------------------------
Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
    Dim sNativeInfo As String = String.Empty
    Dim lRet As Integer
    Try
        lRet = CInt(afMaxParm(0))
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
    Return lRet
End Function
Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
    Dim sNativeInfo As String = String.Empty
    Try
        RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
End Sub
Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
    Dim sNativeInfo As String = String.Empty
    Try
        RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
End Sub
'----------------------------------------------
' Here is the logic:
'   Just see if we are crossing the specified thresholds
'       Parm2 - bearish below
'       Parm3 - bullish below
'
Private Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean)
Dim afScaleVals(2)  As Single '--- 0 is always beginning, 2 is always end. Value is always center of block
Dim afWR()          As Single
Dim asScaleTexts(2) As String
Dim fMaxBull As Single
Dim fMaxBear As Single
Dim lX As Integer
Dim lNumRec As Integer
Dim lPeriod As Integer
     
    lNumRec = lEndRec - lStartRec + 1
    '--- Named Parameters
    lPeriod = CInt(mafParamValue(0))
    fMaxBull = mafParamValue(1) * -1
    fMaxBear = mafParamValue(2) * -1
    
    ' At least lPeriod + 1 records are needed. With lStartRec 0 and period 14, lEndRec must be 14
    ' or more, so the first comparison reads records 13 and 14.
    If lNumRec <= 0 Or lEndRec < (lStartRec + lPeriod) Then Exit Sub
    '--- Retrieve our base indicator first.
    If Not oIndicators.indWillR(lStartRec, lNumRec, oDP.ArrHigh(), oDP.ArrLow(), oDP.ArrClose(), lPeriod, afWR) Then Exit Sub
    
    ' Create our signals and put them into the chartable, which is connected to
    ' the graphing component.
    For lX = (lStartRec + lPeriod) To lEndRec
        ' Short when %R falls from above the bull level to at or below it. With level -20, -15
        ' then -20 triggers. The signal value is the raw prior %R, matching the unshifted plot.
        If (afWR(lX - 1) > fMaxBull) AndAlso (afWR(lX) <= fMaxBull) Then
            oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, lX, afWR(lX - 1), enuPCDChartZone.enuChartZoneSystemPlot)
        ElseIf (afWR(lX - 1) < fMaxBear) AndAlso (afWR(lX) >= fMaxBear) Then
            ' Long when %R rises from below the bear level to at or above it. With level -80, -85
            ' then -78 triggers at lX with value -85.
            oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, lX, afWR(lX - 1), enuPCDChartZone.enuChartZoneSystemPlot)
        End If
    Next lX
    If bPlot = True Then
        '--- Set up the scale lines for the chart to plot.
        afScaleVals(0) = -80
        asScaleTexts(0) = "-80"
        afScaleVals(1) = -20
        asScaleTexts(1) = "-20"
        oPlot.PlotFullScaleCustom(2, afScaleVals, asScaleTexts, afWR, afWR, False, oPlot.Palette(enuPCDPalette.enuPalScale))
        ' The line starts at lStartRec + lPeriod - 1, the earliest record the signal loop reads as
        ' lX - 1.
        oPlot.PlotFullIndicator(lStartRec + lPeriod - 1, lEndRec, afWR, manLineColor(0), manLineStyle(0), manLineWidth(0), afWR, afWR)
        oPlot.PlotFullSignals(oSignals, afWR, afWR)
    End If
End Sub
End Class
