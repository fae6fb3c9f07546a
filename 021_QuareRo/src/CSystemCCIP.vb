' Computes one CCI series and scans it with a state machine in which an outward crossing of a
' level arms that side and a later turn back beyond the level fires it. Both public entry points
' go through RunSignals: CreateSignals stops once GenerateSignalsCCIP has written to oSignals,
' while CreatePlot, which covers every record, goes on to draw a five-line scale, the CCI and the
' signals. Unlike the other two CCI scans, the BUY and SELL conditions here are first evaluated
' into lCond1 and lCond2 before either fires, and only a BUY holds off the next bar.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError

''' <summary>
''' Marks BUY and SELL at turns of a single CCI beyond fixed levels of -100 and 100. The CCI period
''' comes from mafParamValue(0).
''' </summary>
Public Class CSystemCCIP
    Inherits ZenveLor.CSystemBase
    Public Sub New()
        InitializeDescription("Commodity Channel Index Peak", "CCIP", "Signals turns of the commodity channel index beyond -100 and +100.")
        InitializeSystem(enuSystemClass.enuSystemClassOscillator)
        ' Period defaults to 14; RunSignals rounds it with CInt and rejects anything below 1.
        InitializeParameters(1, New String() {"CCI Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod}, New Single() {14})
        InitializeDisplaySettings(1, New String() {"CCI"})
    End Sub

    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Const S_ADVISORTEXT As String = "a Commodity Channel Index Peak"

                AdvisorText = S_ADVISORTEXT

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property 'AdvisorText 

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Int32
        Dim sNativeInfo As String = String.Empty
        Try
            ' Twice the largest period, e.g. 14 gives 28, the same count of records RunSignals
            ' requires before it scans; 0 is returned if the catch below runs.
            WarmupPeriod = CInt(afMaxParm(0)) * 2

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
            ' No plot object and bPlot False, so RunSignals ends after the signals are written.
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
            ' Covers records 0 through NumRec - 1.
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
        Dim afPlotVal(4) As Single
        Dim acPlotLabel(4) As String

        Dim lCCIPer As Int32
        Dim fPl As Single
        Dim fPh As Single
        Dim lLevel1 As Int32
        Dim lLevel2 As Int32
        Dim lStartIndex As Int32
        Dim lRecs As Int32

        lCCIPer = CInt(mafParamValue(0))

        ' Levels are kept as Int32; comparisons with the Single CCI values widen them, and the
        ' plot arrays take them converted.
        lLevel1 = -100
        lLevel2 = 100

        lRecs = lEndRec - lStartRec + 1
        ' Needs at least twice the period in records: with period 14 and lStartRec 0, lEndRec must
        ' be 27 or more. A period below 1, such as a parameter of 0.4 rounded to 0, also exits.
        If (lRecs <= 0 Or lCCIPer < 1 Or _
            lStartRec + (lCCIPer * 2) - 1 > lEndRec) Then
            GoTo PROC_EXIT
        End If

        ' indCCI fills afIndicatorLine for the range; failure ends the run with no signals.
        If Not (oIndicators.indCCI(lStartRec, _
                                   lRecs, _
                                   oDP.ArrHigh(), _
                                   oDP.ArrLow(), _
                                   oDP.ArrClose(), _
                                   lCCIPer, _
                                   afIndicatorLine)) Then
            GoTo PROC_EXIT
        End If

        ' Scanning starts at lStartRec + 2 * period - 1, e.g. record 27 for period 14 from 0,
        ' which the length check above keeps within lEndRec.
        GenerateSignalsCCIP(lStartRec + (lCCIPer * 2) - 1, _
                            lEndRec, _
                            lLevel1, _
                            lLevel2, _
                            afIndicatorLine, _
                            oSignals)

        If Not (bPlot) Then
            GoTo PROC_EXIT
        End If

        'Calculate Plot Pane 1
        'Tack on ZoneLine values & labels
        '----------------------------------
        lStartIndex = modSystemSignals.GetStartIndex(afIndicatorLine)
        ' The minimum starts at lStartIndex, but the maximum spans the whole range from lStartRec.
        fPl = oIndicators.indMin(lStartRec + lStartIndex, lRecs - lStartIndex, afIndicatorLine)
        fPh = oIndicators.indMax(lStartRec, lRecs, afIndicatorLine)

        ' Five scale lines: -100, 0 and 100 labelled, then the CCI minimum and maximum with empty
        ' labels; the count 5 below matches.
        afPlotVal(0) = lLevel1
        acPlotLabel(0) = lLevel1
        afPlotVal(1) = 0
        acPlotLabel(1) = 0
        afPlotVal(2) = lLevel2
        acPlotLabel(2) = lLevel2
        afPlotVal(3) = fPl
        acPlotLabel(3) = ""
        afPlotVal(4) = fPh
        acPlotLabel(4) = ""

        oPlot.PlotFullScaleCustom(5, _
                                  afPlotVal, _
                                  acPlotLabel, _
                                  afIndicatorLine, _
                                  afIndicatorLine, _
                                  True, _
                                  oPlot.Palette(ZenveLor.enuPCDPalette.enuPalScale))


        oPlot.PlotFullIndicator(lStartRec + lStartIndex, _
                                lEndRec, _
                                afIndicatorLine, _
                                Me.manLineColor(0), _
                                Me.manLineStyle(0), _
                                Me.manLineWidth(0), _
                                afIndicatorLine, _
                                afIndicatorLine)

        oPlot.PlotFullSignals(oSignals, _
                              afIndicatorLine, _
                              afIndicatorLine)


PROC_EXIT:

    End Sub 'RunSignals 

    ''' <summary>
    ''' As in CCIFP, crossing down through lLevel1 arms the top side, which buys on a turn up below
    ''' it, and crossing up through lLevel2 arms the bottom side, which sells on a turn down above it.
    ''' </summary>
    Private Shared Sub GenerateSignalsCCIP(ByVal lStartRec As Int32, _
                                           ByVal lEndRec As Int32, _
                                           ByVal lLevel1 As Int32, _
                                           ByVal lLevel2 As Int32, _
                                           ByRef afDest() As Single, _
                                           ByVal oSignals As ZenveLor.CSignalsBase)

        ' lCond1 and lCond2 hold these constants, 1 for a BUY setup and 2 for a SELL setup, and
        ' lLastPeak keeps which side fired last.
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
        Dim lCond1 As Int32
        Dim lCond2 As Int32

        'Arm if allowed and set when cond is satisfied
        'Sig if armed and set when cond is satisfied
        'Cleared when sig fired

        bInitialArm = True
        bArmTop = False
        bArmBottom = False
        bTopSig = False
        bBottomSig = False
        lLastPeak = C_LASTPEAK_NEITHER
        lSigCount = 0

        lLastSig = lStartRec
        ' The first scanned record only seeds fPrev.
        fPrev = afDest(lLastSig)

        For lLastSig = lStartRec + 1 To lEndRec
            ' Both conditions restart at 0 each bar; they cannot both be set, because BUY needs
            ' fPrev below -100 and SELL needs it above 100.
            lCond1 = 0
            lCond2 = 0
            ' bBottomSig is still set on the bar after a BUY, so a second BUY cannot fire then.
            If Not (bBottomSig) Then
                If (bArmTop) Then
                    If (fPrev < lLevel1) Then
                        ' A turn up: fPrev -130 and current -120 sets lCond1; -130 then -140 does
                        ' not.
                        If (afDest(lLastSig) > fPrev) Then
                            lCond1 = C_LASTPEAK_TOP
                        End If
                    End If
                End If
            End If

            If Not (bTopSig) Then
                If (bArmBottom) Then
                    ' SELL test: armed bottom, previous value above lLevel2 and now falling sets
                    ' lCond2 to 2.
                    If (fPrev > lLevel2) Then
                        If (afDest(lLastSig) < fPrev) Then
                            lCond2 = C_LASTPEAK_BOTTOM
                        End If
                    End If
                End If
            End If

            'if top signal fired...
            If (lCond1 And bArmTop) Then
                ' Reached when lCond1 And bArmTop is nonzero. Under Option Strict Off this is a
                ' bitwise And in which True becomes -1, so 1 And -1 = 1 here and 2 And -1 = 2 for
                ' SELL, both read as True; an unarmed side gives x And 0 = 0.
                bTopSig = True
                oSignals.AddSignalToPlot(ZenveLor.enuSignals.enuSignalsLong, lLastSig, afDest(lLastSig), ZenveLor.enuPCDChartZone.enuChartZoneSystemPlot)
                lLastPeak = C_LASTPEAK_TOP
                bArmTop = False
                ' After a BUY only the SELL side is armed, so a second BUY needs a new outward
                ' crossing below -100.
                bArmBottom = True
            ElseIf (lCond2 And bArmBottom) Then
                ' Sets bBottomSig directly, and the block at the end clears it in this same pass,
                ' so a SELL imposes no hold-off on the next bar.
                bBottomSig = True
                oSignals.AddSignalToPlot(ZenveLor.enuSignals.enuSignalsShort, lLastSig, afDest(lLastSig), ZenveLor.enuPCDChartZone.enuChartZoneSystemPlot)
                lLastPeak = C_LASTPEAK_BOTTOM
                bArmBottom = False
                ' After a SELL the BUY side is armed at once, with no crossing needed.
                bArmTop = True
            Else
                ' Arming runs only on bars with no signal. Crossing down through -100 (e.g. -95 to
                ' -105) arms BUY after a BUY or on the first arming; because the tests are strict,
                ' a value of exactly -100 counts on neither side of the crossing.
                If (fPrev > lLevel1 And afDest(lLastSig) < lLevel1) Then
                    If lLastPeak = C_LASTPEAK_TOP Then
                        lLastPeak = C_LASTPEAK_NEITHER
                        bArmTop = True
                        bInitialArm = False
                    ElseIf bInitialArm Then
                        lLastPeak = C_LASTPEAK_NEITHER
                        bArmTop = True
                        bInitialArm = False
                    End If
                End If

                ' Crossing up through 100 arms SELL after a SELL or on the first arming; once
                ' bInitialArm is cleared, e.g. by an earlier -95 to -105, a 95 to 105 crossing
                ' arms nothing until a BUY has armed the bottom.
                If (fPrev < lLevel2 And afDest(lLastSig) > lLevel2) Then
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
            End If

            ' Turns a BUY's bTopSig into bBottomSig for the next bar only.
            If (bTopSig) Then
                bBottomSig = True
                bTopSig = False
            ElseIf (bBottomSig) Then
                bBottomSig = False
            End If
            fPrev = afDest(lLastSig)
        Next lLastSig

    End Sub 'GenerateSignalsCCIP 

End Class 'CSystemCCIP 
