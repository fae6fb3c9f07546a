' Implements a stochastic peak system on the ZenveLor system base, with the same five parameters,
' defaults and two plot lines as the crossover system, plus a fixed advisor phrase. CreateSignals
' covers a given record range without drawing, and CreatePlot covers all records and draws; both
' go through RunSignals. RunSignals reads the parameters from mafParamValue, has the indicator
' library compute %K and %D, and hands %K with the two levels to modSystemSignals.GenericPeak,
' which adds the signals to oSignals. With plotting on, it draws the level lines, %K and %D from
' offsets derived from the parameters, and the signals on a shared scale.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemSTOP
    Inherits ZenveLor.CSystemBase
    ''' <summary>
    ''' mafParamValue slots 0 to 2 hold the K periods, K smoothing and D periods, and slots 3 and 4
    ''' hold the low and high levels; the defaults are 14, 3, 3, 20 and 80. Line slots 0 and 1 style
    ''' %K and %D.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Stochastic Peak", "STOP", "Long when the stochastic turns up below the low level, short when it turns down above the high level.")
        InitializeSystem(enuSystemClass.enuSystemClassOscillator)
        InitializeParameters(5, New String() {"K Periods", "K Smoothing", "D Periods", "Low Level", "High Level"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat}, New Single() {14, 3, 3, 20, 80})
        InitializeDisplaySettings(2, New String() {"%K", "%D"})
    End Sub

    ''' <summary>
    ''' Returns a fixed phrase, guarded by the same filtered catch used in the other overrides.
    ''' </summary>
    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                AdvisorText = "a Stochastic Peak"
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    ' ***********************************************************************************
    ' WarmupPeriod
    ' ***********************************************************************************

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            ' Sums the K periods, K smoothing and D periods in afMaxParm, e.g. 20 for the
            ' defaults, which matches the minimum record count RunSignals checks.
            WarmupPeriod = CInt(afMaxParm(0)) + CInt(afMaxParm(1)) + CInt(afMaxParm(2))
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' Reached only when FilterNativeException accepts the exception; the result is then
            ' unset and the function returns 0. Exceptions the filter rejects leave the method
            ' unhandled.
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
    ' ***********************************************************************************
    ' CreateSignals
    ' ***********************************************************************************
    Public Overrides Sub CreateSignals( _
    ByVal lStartRec As Integer, _
    ByVal lEndRec As Integer, _
    ByVal oDP As ZenveLor.CNSDPBase, _
    ByVal oSignals As ZenveLor.CSignalsBase, _
    ByVal oIndicators As ZenveLor.CIndicatorLibBase)

        Dim sNativeInfo As String = String.Empty
        Try
            ' Passes no plot object and False for bPlot, so RunSignals only adds signals for
            ' lStartRec to lEndRec.
            Call RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    ' ***********************************************************************************
    ' CreatePlot
    ' ***********************************************************************************
    Public Overrides Sub CreatePlot( _
    ByVal oDP As ZenveLor.CNSDPBase, _
    ByVal oSignals As ZenveLor.CSignalsBase, _
    ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
    ByVal oPlot As ZenveLor.CSystemPlotBase)

        Dim sNativeInfo As String = String.Empty
        Try
            ' Recomputes over records 0 to NumRec - 1, so oSignals is refilled for the whole
            ' series before it is drawn.
            Call RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    '--------------------------------------------------------------------------------------------------
    Private Sub RunSignals( _
    ByVal lStartRec As Integer, _
    ByVal lEndRec As Integer, _
    ByVal oDP As ZenveLor.CNSDPBase, _
    ByVal oSignals As ZenveLor.CSignalsBase, _
    ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
    ByVal oPlot As ZenveLor.CSystemPlotBase, _
    ByVal bPlot As Boolean)

        ' ****************************************************************************
        ' ****************************************************************************
        Dim afSTOP() As Single
        Dim afSTOPMA() As Single
        ' Six slots, but PlotFullScaleCustom is told to use only the first two, which hold the low
        ' and high levels; asLabel matches them.
        Dim afPlotData(5) As Single
        Dim asLabel(5) As String
        Dim fLevelHigh As Single
        Dim fLevelLow As Single
        Dim lKPeriods As Integer
        Dim lKSmooth As Integer
        Dim lDPeriods As Integer
        Dim lNumRec As Integer
        Dim j As Integer
        ' ****************************************************************************
        ' get the parameters from the array
        ' ****************************************************************************    
        lKPeriods = CInt(mafParamValue(0))
        ' CInt rounds a fractional period to the nearest integer with halves going to even, e.g.
        ' 2.5 gives 2.
        lKSmooth = CInt(mafParamValue(1))
        lDPeriods = CInt(mafParamValue(2))
        fLevelLow = mafParamValue(3)
        fLevelHigh = mafParamValue(4)
        ' ****************************************************************************
        ' Make sure that this is a valid request
        ' ****************************************************************************
        lNumRec = lEndRec - lStartRec + 1
        ' For integers, <= 0 is the same rule as < 1, so any zero or negative period or an empty
        ' range stops here.
        If lNumRec <= 0 Or lKPeriods <= 0 Or lDPeriods <= 0 Or lKSmooth <= 0 Then Exit Sub
        ' With the defaults at least 20 records are needed. This also keeps the GenericPeak start
        ' of lStartRec + 14 + 3 = lStartRec + 17 inside the range, since the D periods are at
        ' least 1. Smoothing above the K periods also exits.
        If lNumRec < (lKPeriods + lDPeriods + lKSmooth) Or lKPeriods < lKSmooth Then Exit Sub
        ' ****************************************************************************
        ' call the STOP() computation
        ' ****************************************************************************
        If oIndicators.indStochastic( _
        lStartRec, _
        lNumRec, _
        oDP.ArrHigh(), _
        oDP.ArrLow(), _
        oDP.ArrClose(), _
        lKPeriods, _
        lKSmooth, _
        lDPeriods, _
        afSTOP, _
        afSTOPMA) = False Then _
        Exit Sub
        ' ****************************************************************************
        '   Generate a Signal for this Indicator
        ' ****************************************************************************
        Call modSystemSignals.GenericPeak(lStartRec + lKPeriods + lKSmooth, lEndRec, fLevelLow, fLevelHigh, afSTOP, oSignals)
        ' ****************************************************************************
        '   Plot the indicator if request for plot
        ' ****************************************************************************
        If bPlot Then
            ' ****************************************************************************
            Dim afPlotDataY() As Single
            Dim afPlotDataX() As Single
            ReDim afPlotDataY(lEndRec)
            ' Sized to lEndRec so indexes are absolute record numbers; entries before lStartRec
            ' stay 0.
            ReDim afPlotDataX(lEndRec)
            For j = lStartRec To lEndRec
                ' Over the range, X starts at 100 and Y at 0. The indMinArray and indMaxArray
                ' calls below feed each array back in with %K and then %D, giving the scale arrays
                ' passed to every plot call.
                afPlotDataX(j) = 100
            Next j
            ' ****************************************************************************
            afPlotDataY = oIndicators.indMinArray(lStartRec, lNumRec, afPlotDataY, afSTOP)
            afPlotDataX = oIndicators.indMaxArray(lStartRec, lNumRec, afPlotDataX, afSTOP)
            afPlotDataY = oIndicators.indMinArray(lStartRec, lNumRec, afPlotDataY, afSTOPMA)
            afPlotDataX = oIndicators.indMaxArray(lStartRec, lNumRec, afPlotDataX, afSTOPMA)
            ' ****************************************************************************
            j = GetStartIndex(afSTOP)
            Dim lMin As Single
            lMin = oIndicators.indMin(lStartRec + j, lNumRec - j, afSTOP)
            Dim lMax As Single
            lMax = oIndicators.indMax(lStartRec, lNumRec, afSTOP)
            If lMin = lMax Then
                lMin = lMin - 1
                lMax = lMax + 1
            End If
            ' ****************************************************************************
            ' define the baseline
            ' ****************************************************************************
            afPlotData(0) = fLevelLow
            ' Each level is labelled with its CStr text, e.g. 20 and 80.
            asLabel(0) = CStr(fLevelLow)
            afPlotData(1) = fLevelHigh
            asLabel(1) = CStr(fLevelHigh)
            ' After the level lines, %K is drawn from lStartRec + K periods + K smoothing and %D
            ' from that plus the D periods. With lStartRec 0 and the defaults, that is records 17
            ' and 20. These offsets come from the parameters, not from the data.
            oPlot.PlotFullScaleCustom( _
            2, _
            afPlotData, _
            asLabel, _
            afPlotDataY, _
            afPlotDataX, True, _
            oPlot.Palette(enuPCDPalette.enuPalScale))
            ' ****************************************************************************
            '   Plot the STOP
            ' ****************************************************************************
            Call oPlot.PlotFullIndicator( _
            lStartRec + lKPeriods + lKSmooth, _
            lEndRec, _
            afSTOP, _
            manLineColor(0), _
            manLineStyle(0), _
            manLineWidth(0), _
            afPlotDataY, _
            afPlotDataX)
            ' ****************************************************************************
            '   Plot the STOP MA
            ' ****************************************************************************
            Call oPlot.PlotFullIndicator( _
            lStartRec + lKPeriods + lKSmooth + lDPeriods, _
            lEndRec, _
            afSTOPMA, _
            manLineColor(1), _
            manLineStyle(1), _
            manLineWidth(1), _
            afPlotDataY, _
            afPlotDataX)
            ' ****************************************************************************
            '   How about some Signals
            ' ****************************************************************************
            Call oPlot.PlotFullSignals(oSignals, afPlotDataY, afPlotDataX)
        End If

    End Sub
    ' ***********************************************************************************
End Class
