' Builds an averaged oscillator from three CCI series and scans it with an arm-and-fire state
' machine that writes BUY and SELL signals into oSignals. CreateSignals and CreatePlot both run
' RunSignals, which computes the three CCIs and has GenerateSignalsCCIFP fill afAvg and emit the
' signals; only on the plot path does it then derive the scale from afAvg and draw the line and
' the signals. afAvg is allocated inside GenerateSignalsCCIFP and handed back by reference, so the
' plotting steps depend on that call running first. The single parameter sets the level width; the
' three periods are fixed in code.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError

''' <summary>
''' Averages three CCI lines with fixed periods 8, 13 and 21, and marks BUY and SELL at turns beyond
''' a symmetric zone of minus and plus mafParamValue(0).
''' </summary>
Public Class CSystemCCIFP
    Inherits ZenveLor.CSystemBase
    Public Sub New()
        InitializeDescription("Commodity Channel Index Fibonacci Peak", "CCIFP", "Averages the commodity channel index of 8, 13 and 21 periods and signals its turns beyond minus and plus the level.")
        InitializeSystem(enuSystemClass.enuSystemClassOscillator)
        ' Level defaults to 100, giving lines at -100 and 100; RunSignals negates it for the lower
        ' line.
        InitializeParameters(1, New String() {"Level"}, New enuParamType() {enuParamType.enuParamTypeFloat}, New Single() {100})
        InitializeDisplaySettings(1, New String() {"CCI Average"})
    End Sub

    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Const S_ADVISORTEXT As String = "a Commodity Channel Index Fibonacci Peak"

                AdvisorText = S_ADVISORTEXT

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property 'AdvisorText 

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Int32
        Dim sNativeInfo As String = String.Empty
        Try
            ' Fixed at 46 whatever the parameters hold; afMaxParm is not read.
            Const I_WARMUPPERIOD As Int32 = 46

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
            ' Nothing for the plot with bPlot False, so RunSignals returns right after the signals
            ' are generated.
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
            ' The plot path covers every record from 0 to NumRec - 1.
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


        Dim afIndicatorLine1() As Single
        Dim afIndicatorLine2() As Single
        Dim afIndicatorLine3() As Single
        Dim afAvg() As Single
        Dim afPlotVal(4) As Single
        Dim acPlotLabel(4) As String

        Dim fLevel1 As Single
        Dim fLevel2 As Single
        Dim fPl As Single
        Dim fPh As Single
        Dim lCCIPer1 As Int32
        Dim lCCIPer2 As Int32
        Dim lCCIPer3 As Int32
        Dim lStartIndex As Int32
        Dim lRecs As Int32


        ' E.g. a Level of 100 yields fLevel1 -100 and fLevel2 100.
        fLevel1 = -mafParamValue(0)
        fLevel2 = mafParamValue(0)

        lCCIPer1 = 8
        lCCIPer2 = 13
        lCCIPer3 = 21

        lRecs = lEndRec - lStartRec + 1
        ' The average is only computed from lStartRec + 41 (twice 21, less one), so fewer than 42
        ' records exits with no signals; e.g. lStartRec 0 needs lEndRec of at least 41.
        If (lRecs <= 0 Or lStartRec + (lCCIPer3 * 2) - 1 > lEndRec) Then
            GoTo PROC_EXIT
        End If

        ' Each indCCI call covers the same lStartRec..lEndRec range with a different period; any
        ' failure ends the run before any signal is added.
        If Not (oIndicators.indCCI(lStartRec, _
                                   lRecs, _
                                   oDP.ArrHigh(), _
                                   oDP.ArrLow(), _
                                   oDP.ArrClose(), _
                                   lCCIPer1, _
                                   afIndicatorLine1)) Then
            GoTo PROC_EXIT
        End If

        ' lEndRec - lStartRec + 1 here is the same count as lRecs.
        If Not (oIndicators.indCCI(lStartRec, _
                                   lEndRec - lStartRec + 1, _
                                   oDP.ArrHigh(), _
                                   oDP.ArrLow(), _
                                   oDP.ArrClose(), _
                                   lCCIPer2, _
                                   afIndicatorLine2)) Then
            GoTo PROC_EXIT
        End If

        If Not (oIndicators.indCCI(lStartRec, _
                                   lRecs, _
                                   oDP.ArrHigh(), _
                                   oDP.ArrLow(), _
                                   oDP.ArrClose(), _
                                   lCCIPer3, _
                                   afIndicatorLine3)) Then
            GoTo PROC_EXIT
        End If

        ' afAvg comes back sized 0..lEndRec, holding zeros below the start index passed here.
        GenerateSignalsCCIFP(lStartRec + (lCCIPer3 * 2) - 1, _
                             lEndRec, _
                             fLevel1, _
                             fLevel2, _
                             afIndicatorLine1, _
                             afIndicatorLine2, _
                             afIndicatorLine3, _
                             afAvg, _
                             oSignals)

        If Not (bPlot) Then
            GoTo PROC_EXIT
        End If

        'Calculate Plot Pane 1
        'Tack on ZoneLine values & labels
        '----------------------------------
        lStartIndex = modSystemSignals.GetStartIndex(afAvg)
        ' The minimum skips the first lStartIndex records; the maximum spans the computed
        ' averages, from lStartRec + 41 on.
        fPl = oIndicators.indMin(lStartRec + lStartIndex, lRecs - lStartIndex, afAvg)
        fPh = oIndicators.indMax(lStartRec + (lCCIPer3 * 2) - 1, lRecs - (lCCIPer3 * 2) + 1, afAvg)

        ' Five scale lines: the two levels around a zero line, then the minimum and maximum of the
        ' average with blank labels.
        afPlotVal(0) = fLevel1
        ' Option Strict Off converts the Single level into its text for the label.
        acPlotLabel(0) = fLevel1
        afPlotVal(1) = 0
        acPlotLabel(1) = 0
        afPlotVal(2) = fLevel2
        acPlotLabel(2) = fLevel2
        afPlotVal(3) = fPl
        acPlotLabel(3) = ""
        afPlotVal(4) = fPh
        acPlotLabel(4) = ""

        ' The count 5 matches the five entries filled above.
        oPlot.PlotFullScaleCustom(5, _
                                  afPlotVal, _
                                  acPlotLabel, _
                                  afAvg, _
                                  afAvg, _
                                  True, _
                                  oPlot.Palette(ZenveLor.enuPCDPalette.enuPalScale))

        'Plot Average
        oPlot.PlotFullIndicator(lStartRec + lStartIndex, _
                                lEndRec, _
                                afAvg, _
                                Me.manLineColor(0), _
                                Me.manLineStyle(0), _
                                Me.manLineWidth(0), _
                                afAvg, _
                                afAvg)

        oPlot.PlotFullSignals(oSignals, afAvg, afAvg)

PROC_EXIT:

    End Sub 'RunSignals 

    ''' <summary>
    ''' Averages the three CCI arrays into afAvg for lStartRec..lEndRec, then walks afAvg from
    ''' lStartRec + 1. A side arms on an outward crossing of its level and fires on the first turn
    ''' back while the previous value is still beyond the level; firing disarms that side and arms
    ''' the other. lLastSig serves only as the record index here, and lLastPeak records which side
    ''' fired last.
    ''' </summary>
    Private Shared Sub GenerateSignalsCCIFP(ByVal lStartRec As Int32, _
                                            ByVal lEndRec As Int32, _
                                            ByVal fLevel1 As Single, _
                                            ByVal fLevel2 As Single, _
                                            ByRef afDest1() As Single, _
                                            ByRef afDest2() As Single, _
                                            ByRef afDest3() As Single, _
                                            ByRef afAvg() As Single, _
                                            ByVal oSignals As ZenveLor.CSignalsBase)

        Const C_LASTPEAK_NEITHER As Int32 = 0
        Const C_LASTPEAK_TOP As Int32 = 1
        Const C_LASTPEAK_BOTTOM As Int32 = 2

        Dim lSigCount As Int32
        Dim lLastSig As Int32
        Dim lLastPeak As Int32
        Dim fPrev As Single
        Dim bArmTop As Boolean
        Dim bArmBottom As Boolean
        Dim bTopSig As Boolean
        Dim bBottomSig As Boolean
        Dim bInitialArm As Boolean

        bInitialArm = True
        bArmTop = False
        bArmBottom = False
        bTopSig = False
        bBottomSig = False
        lLastPeak = C_LASTPEAK_NEITHER
        lSigCount = 0

        ' ReDim gives indices 0..lEndRec, all zero; only lStartRec onward is written below, so
        ' earlier entries stay 0.
        ReDim afAvg(lEndRec)

        For lLastSig = lStartRec To lEndRec
            ' Plain mean, e.g. CCIs of -90, -120 and -150 average to -120.
            afAvg(lLastSig) = (afDest1(lLastSig) + _
            afDest2(lLastSig) + _
            afDest3(lLastSig)) / 3
        Next lLastSig

        lLastSig = lStartRec
        ' The first averaged record only seeds fPrev; testing starts one record later.
        fPrev = afAvg(lLastSig)

        For lLastSig = lStartRec + 1 To lEndRec
            ' Armed top, previous value below fLevel1 and now rising gives BUY, then the bottom
            ' side is armed instead.
            If (Not bBottomSig And bArmTop And fPrev < fLevel1 And afAvg(lLastSig) > fPrev) Then
                ' With levels at -100 and 100, an armed top seeing -130 then -125 fires here,
                ' plotted at -125; -130 then -135 keeps waiting.
                bTopSig = True
                oSignals.AddSignalToPlot(ZenveLor.enuSignals.enuSignalsLong, lLastSig, afAvg(lLastSig), ZenveLor.enuPCDChartZone.enuChartZoneSystemPlot)
                lLastPeak = C_LASTPEAK_TOP
                bArmTop = False
                bArmBottom = True
            ElseIf (Not bBottomSig And bArmBottom And fPrev > fLevel2 And afAvg(lLastSig) < fPrev) Then
                ' Sets bTopSig as the BUY branch does, so any signal blocks both signal branches
                ' on the next bar.
                bTopSig = True
                ' SELL is plotted at the average's current value, e.g. 130 then 120 with the
                ' bottom armed fires here at 120.
                oSignals.AddSignalToPlot(ZenveLor.enuSignals.enuSignalsShort, lLastSig, afAvg(lLastSig), ZenveLor.enuPCDChartZone.enuChartZoneSystemPlot)
                lLastPeak = C_LASTPEAK_BOTTOM
                bArmTop = True
                bArmBottom = False
            ElseIf (fPrev > fLevel1 And afAvg(lLastSig) < fLevel1) Then
                ' Outward crossing of the lower level with strict tests: a value landing exactly
                ' on fLevel1 neither arms here nor, on the next bar, counts as fPrev > fLevel1. It
                ' re-arms BUY after a BUY or on the very first arming.
                If lLastPeak = C_LASTPEAK_TOP Then
                    lLastPeak = C_LASTPEAK_NEITHER
                    bArmTop = True
                    bInitialArm = False
                ElseIf bInitialArm Then
                    lLastPeak = C_LASTPEAK_NEITHER
                    bArmTop = True
                    bInitialArm = False
                End If
            ElseIf (fPrev < fLevel2 And afAvg(lLastSig) > fLevel2) Then
                ' Mirror for fLevel2; starting unarmed, 90 then 110 arms only the bottom, and the
                ' top side can then be armed only through a SELL.
                If lLastPeak = C_LASTPEAK_BOTTOM Then
                    lLastPeak = C_LASTPEAK_NEITHER
                    bArmBottom = True
                    bInitialArm = False
                ElseIf bInitialArm Then
                    lLastPeak = C_LASTPEAK_NEITHER
                    bArmBottom = True
                    bInitialArm = False
                End If
            End If

            If bTopSig Then
                ' bBottomSig is cleared again at the end of the blocked bar, so after a signal on
                ' bar n the next one can come no earlier than bar n + 2, while arming still runs
                ' on bar n + 1.
                bBottomSig = True
                bTopSig = False
            ElseIf bBottomSig Then
                bBottomSig = False
            End If

            fPrev = afAvg(lLastSig)
        Next lLastSig

    End Sub 'GenerateSignalsCCIFP 

End Class 'CSystemCCIFP 
