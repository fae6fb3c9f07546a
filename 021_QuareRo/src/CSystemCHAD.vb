' Computes the Chaikin oscillator from high, low, close and volume, runs a zigzag over it, and
' hands the zigzag results, the close and the oscillator to modSystemSignals.GenericDivergence,
' the only call here that receives oSignals before plotting. CreateSignals and CreatePlot both run
' RunSignals; only the plot path, which covers every record, then draws a two-line scale from the
' oscillator's minimum and maximum, the oscillator itself and the signals. The two divergence
' parameters reach GenericDivergence unchanged apart from CInt rounding.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError

Public Class CSystemCHAD
    Inherits ZenveLor.CSystemBase
    Public Sub New()
        InitializeDescription("Chaikin Oscillator Divergence", "CHAD", "Signals where the close and the Chaikin oscillator diverge at the oscillator's zigzag peaks and valleys.")
        InitializeSystem(enuSystemClass.enuSystemClassDivergence)
        ' Two integer parameters, both 50 by default; RunSignals passes index 0 as lHiDiv and
        ' index 1 as lLoDiv.
        InitializeParameters(2, New String() {"High Divergence Periods", "Low Divergence Periods"}, New enuParamType() {enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, New Single() {50, 50})
        ' Two display slots; the whole manLineColor, manLineStyle and manLineWidth arrays go to
        ' GenericDivergence, while the oscillator line below uses only slot 0.
        InitializeDisplaySettings(2, New String() {"Chaikin Oscillator", "Divergence"})
    End Sub

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Int32
        Dim sNativeInfo As String = String.Empty
        Try
            ' Fixed at 32; the parameter maxima in afMaxParm are not read.
            Const I_WARMUPPERIOD As Int32 = 32

            WarmupPeriod = I_WARMUPPERIOD

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function 'WarmupPeriod 

    Public Overrides Sub CreateSignals(ByVal lStartRec As Int32, _
                                       ByVal lEndRec As Int32, _
                                       ByVal oDP As ZenveLor.CNSDPBase, _
                                       ByVal oSignals As ZenveLor.CSignalsBase, _
                                       ByVal oIndicators As ZenveLor.CIndicatorLibBase)
        Dim sNativeInfo As String = String.Empty
        Try
            ' No plot object and bPlot False, so only the divergence step runs.
            RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub 'CreateSignals 

    Public Overrides Sub CreatePlot(ByVal oDP As ZenveLor.CNSDPBase, _
                                    ByVal oSignals As ZenveLor.CSignalsBase, _
                                    ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                                    ByVal oPlot As ZenveLor.CSystemPlotBase)
        Dim sNativeInfo As String = String.Empty
        Try
            ' Covers records 0 through NumRec - 1 with plotting on.
            RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub 'CreatePlot 

    Private Sub RunSignals(ByVal lStartRec As Int32, _
                           ByVal lEndRec As Int32, _
                           ByVal oDP As ZenveLor.CNSDPBase, _
                           ByVal oSignals As ZenveLor.CSignalsBase, _
                           ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                           ByVal oPlot As ZenveLor.CSystemPlotBase, _
                           ByVal bPlot As Boolean)

        Dim afIndicatorLine() As Single
        Dim afPlotVal(2) As Single
        Dim alValUp() As Int32
        Dim alValDwn() As Int32
        Dim acPlotLabel(2) As String

        Dim lRecs As Int32
        Dim fPh As Single
        Dim fPl As Single
        Dim fEpsilon As Single
        Dim lStartIndex As Int32
        Dim lHiDiv As Int32
        Dim lLoDiv As Int32


        lRecs = lEndRec - lStartRec + 1
        ' An empty or reversed range exits before any indicator is computed.
        If (lRecs <= 0 Or lEndRec < 0 Or lEndRec < lStartRec) Then
            GoTo PROC_EXIT
        End If

        lHiDiv = CInt(mafParamValue(0))
        lLoDiv = CInt(mafParamValue(1))
        ' Fixed at 25, independent of both parameters, and passed to indZigZagOld.
        fEpsilon = 25

        If Not (oIndicators.indChaikinOsc(lStartRec, _
                                          lRecs, _
                                          oDP.ArrHigh(), _
                                          oDP.ArrLow(), _
                                          oDP.ArrClose(), _
                                          oDP.ArrVolume(), _
                                          afIndicatorLine)) Then
            GoTo PROC_EXIT
        End If

        ' The zigzag always starts at record 0 and spans lEndRec + 1 records whatever lStartRec
        ' is, with the oscillator passed for both of its series inputs; its results come back in
        ' the Int32 arrays alValUp and alValDwn.
        If Not (oIndicators.indZigZagOld(0, _
                                         lEndRec + 1, _
                                         afIndicatorLine, _
                                         afIndicatorLine, _
                                         fEpsilon, _
                                         alValUp, _
                                         alValDwn)) Then
            GoTo PROC_EXIT
        End If

        'Generate signals
        '----------------
        Call modSystemSignals.GenericDivergence(lStartRec, _
                                                lEndRec, _
                                                lHiDiv, _
                                                lLoDiv, _
                                                alValUp, _
                                                alValDwn, _
                                                oDP.ArrClose(), _
                                                afIndicatorLine, _
                                                bPlot, _
                                                afIndicatorLine, _
                                                afIndicatorLine, _
                                                manLineColor, _
                                                manLineStyle, _
                                                manLineWidth, _
                                                1, _
                                                oDP, _
                                                oSignals, _
                                                oPlot)

        ' GenericDivergence runs on both paths and receives bPlot and oPlot itself; the scale and
        ' oscillator drawing below is added only when plotting.
        If Not (bPlot) Then
            GoTo PROC_EXIT
        End If

        'Calculate Plot Pane 1
        'Tack on ZoneLine values & labels
        '----------------------------------
        lStartIndex = GetStartIndex(afIndicatorLine)
        ' The minimum starts at lStartRec + lStartIndex, while the maximum covers the whole range.
        fPl = oIndicators.indMin(lStartRec + lStartIndex, lRecs - lStartIndex, afIndicatorLine)
        fPh = oIndicators.indMax(lStartRec, lRecs, afIndicatorLine)

        ' ReDim without Preserve replaces the three-slot arrays with two empty slots, one for the
        ' minimum and one for the maximum, matching the count of 2 below.
        ReDim afPlotVal(1)
        ReDim acPlotLabel(1)

        afPlotVal(0) = fPl
        acPlotLabel(0) = ""
        afPlotVal(1) = fPh
        acPlotLabel(1) = ""

        oPlot.PlotFullScaleCustom(2, _
                                  afPlotVal, _
                                  acPlotLabel, _
                                  afIndicatorLine, _
                                  afIndicatorLine, _
                                  True, _
                                  oPlot.Palette(ZenveLor.enuPCDPalette.enuPalScale))

        'Plot Average
        oPlot.PlotFullIndicator(lStartRec + lStartIndex, _
                                lEndRec, _
                                afIndicatorLine, _
                                Me.manLineColor(0), _
                                Me.manLineStyle(0), _
                                Me.manLineWidth(0), _
                                afIndicatorLine, _
                                afIndicatorLine)

        ' Signals are drawn against the oscillator line.
        oPlot.PlotFullSignals(oSignals, afIndicatorLine, afIndicatorLine)

PROC_EXIT:

    End Sub 'RunSignals 

End Class 'CSystemCHAD 
