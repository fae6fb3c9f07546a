' Computes one CCI series over the requested records and walks it once with an arm-and-fire state
' machine that writes signals into oSignals. CreateSignals runs that walk alone; CreatePlot runs
' it over every record and then draws the scale, the CCI line and the signals. Both public entry
' points go through RunSignals, which calls indCCI and then GenerateSignalsCCI, whose return value
' tells the plotting step where the CCI line first has a value. Arming state lives only in locals
' of GenerateSignalsCCI, so each run starts unarmed.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError

''' <summary>
''' Marks BUY when the CCI crosses back up through -100 and SELL when it crosses back down through
''' 100, each only when that side is armed.
''' </summary>
Public Class CSystemCCIC
    Inherits ZenveLor.CSystemBase
    Public Sub New()
        InitializeDescription("CCI Crossover", "CCIC", "Signals when the commodity channel index crosses back through -100 or +100 after an armed crossing.")
        InitializeSystem(enuSystemClass.enuSystemClassOscillator)
        ' A single period parameter, default 14; RunSignals reads it as mafParamValue(0) and
        ' WarmupPeriod as afMaxParm(0).
        InitializeParameters(1, New String() {"CCI Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod}, New Single() {14})
        InitializeDisplaySettings(1, New String() {"CCI"})
    End Sub

    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Const S_ADVISORTEXT As String = "a CCI Crossover"

                AdvisorText = S_ADVISORTEXT

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                ' The catch takes the exception only when FilterNativeException returns True;
                ' sNativeInfo is appended to the logged stack trace, and the property returns
                ' Nothing if the exception came before the assignment.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property


    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Int32
        Dim sNativeInfo As String = String.Empty
        Try
            ' Twice the largest period plus one, e.g. a maximum of 14 gives 29; CInt rounds a
            ' fractional period half to even before doubling, and the function returns 0 if the
            ' catch below runs.
            WarmupPeriod = CInt(afMaxParm(0)) * 2 + 1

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
            ' Passing Nothing for the plot with bPlot False makes RunSignals leave right after
            ' GenerateSignalsCCI, so no plot object is touched.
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
            ' Always starts at record 0, so lStartRec + lStartIndex in the plotting step equals
            ' the absolute record that GenerateSignalsCCI returns.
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
        Dim afPlotVal(3) As Single
        Dim acPlotLabel(3) As String

        Dim lRecs As Int32
        Dim lCCIAvgPer As Single
        Dim lStartIndex As Int32
        Dim fLevel1 As Single
        Dim fLevel2 As Single

        ' CInt rounds the period parameter, e.g. 14.6 becomes 15.
        lCCIAvgPer = CInt(mafParamValue(0))

        lRecs = lEndRec - lStartRec + 1
        ' A negative start or an empty range (lEndRec before lStartRec) leaves oSignals untouched.
        If (lRecs <= 0 Or lStartRec < 0) Then
            GoTo PROC_EXIT
        End If


        ' The same two values serve as the signal thresholds in GenerateSignalsCCI and as the
        ' first two scale lines on the plot.
        fLevel1 = -100
        fLevel2 = 100
        If Not (oIndicators.indCCI(lStartRec, _
                                   lRecs, _
                                   oDP.ArrHigh(), _
                                   oDP.ArrLow(), _
                                   oDP.ArrClose(), _
                                   lCCIAvgPer, _
                                   afIndicatorLine)) Then
            ' If indCCI reports failure no signals are added and nothing is plotted.
            GoTo PROC_EXIT
        End If

        ' Returns the absolute index of the first CCI value that is not Single.MinValue, or 0 when
        ' no such value exists in range.
        lStartIndex = GenerateSignalsCCI(fLevel1, _
                                         fLevel2, _
                                         afIndicatorLine, _
                                         oSignals, _
                                         lStartRec, _
                                         lEndRec)
        ' CreateSignals stops here; only CreatePlot goes on to draw.
        If Not (bPlot) Then
            GoTo PROC_EXIT
        End If

        'Calculate Plot Pane 1
        'Tack on ZoneLine values & labels
        '----------------------------------
        afPlotVal(0) = fLevel1
        ' Scale lines at -100 and 100 plus a zero line; only three of the four slots are filled,
        ' matching the count of 3 passed to PlotFullScaleCustom.
        afPlotVal(1) = fLevel2
        acPlotLabel(0) = fLevel1.ToString
        acPlotLabel(1) = fLevel2.ToString
        afPlotVal(2) = 0
        ' Option Strict Off lets the integer 0 be stored as the label text "0".
        acPlotLabel(2) = 0

        oPlot.PlotFullScaleCustom(3, _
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

        'Plot Signals
        oPlot.PlotFullSignals(oSignals, _
                              afIndicatorLine, _
                              afIndicatorLine)

PROC_EXIT:

    End Sub 'RunSignals 

    ''' <summary>
    ''' Reads afData by absolute record number from lStartRec to lEndRec. A side fires only when
    ''' armed; firing disarms it and arms the opposite side. Only the very first outward crossing of
    ''' either level is armed through bInitialArm; after that an outward crossing re-arms a side
    ''' only when the last signal came from that same side.
    ''' </summary>
    Private Shared Function GenerateSignalsCCI(ByVal fLevel1 As Single, _
                                               ByVal flevel2 As Single, _
                                               ByRef afData() As Single, _
                                               ByVal oSignals As ZenveLor.CSignalsBase, _
                                               ByVal lStartRec As Int32, _
                                               ByVal lEndRec As Int32) As Int32


        ' Single.MinValue marks a record with no CCI value; the leading run of such records is
        ' skipped.
        Const C_UNDEFINED As Single = Single.MinValue

        Dim bArmTop As Boolean
        Dim bArmBottom As Boolean
        Dim bTopSig As Boolean
        Dim bBottomSig As Boolean = False
        Dim bInitialArm As Boolean
        bInitialArm = True
        bArmTop = False
        bArmBottom = False
        bTopSig = False
        bBottomSig = False

        Dim fPrev As Single
        Dim lLastSig As Int32
        Dim lStartCalc As Int32
        Dim lLastPeak As Int32
        Dim lRec As Int32

        Const C_LASTPEAK_NEITHER As Int32 = 0
        Const C_LASTPEAK_TOP As Int32 = 1
        Const C_LASTPEAK_BOTTOM As Int32 = 2

        fPrev = 0
        lLastPeak = C_LASTPEAK_NEITHER

        'Find starting point in array
        '-----------------------------
        For lRec = lStartRec To lEndRec
            If Not (afData(lRec) = C_UNDEFINED) Then
                Exit For
            End If
        Next lRec

        ' No defined value in range: go straight to the return with lStartCalc still 0 and no
        ' signals.
        If lRec > lEndRec Then GoTo PROC_EXIT

        ' Initialize loop vars and Get Ready to Rumble :-)
        '-------------------------------------------------
        fPrev = afData(lRec)
        ' The first defined value only seeds fPrev; a signal needs a previous bar, so testing
        ' starts one record later.
        lStartCalc = lRec
        lRec = lRec + 1

        Do While lRec <= lEndRec

            'if TopSig armed & fired
            '-------------------------
            If (Not (bBottomSig) And _
               bArmTop And _
               fPrev <= fLevel1 And _
                afData(lRec) > fLevel1) Then

                ' BUY: previous CCI at or below -100 and current above it, e.g. -120 then -95;
                ' -100 then -95 fires too because the fPrev test is inclusive. The signal is
                ' placed at the -100 level, not at the CCI value.
                bTopSig = True
                oSignals.AddSignalToPlot(ZenveLor.enuSignals.enuSignalsLong, lRec, fLevel1, ZenveLor.enuPCDChartZone.enuChartZoneSystemPlot)

                lLastSig = C_LASTPEAK_TOP
                bArmTop = False
                ' With the bottom armed, the next crossing back down through 100 can sell without
                ' any fresh arming crossing.
                bArmBottom = True

            ElseIf (Not (bBottomSig) And _
                  bArmBottom And _
                  fPrev >= flevel2 And _
                  afData(lRec) < flevel2) Then

                ' SELL also sets bTopSig, so either signal blocks both signal branches on the next
                ' bar.
                bTopSig = True
                oSignals.AddSignalToPlot(ZenveLor.enuSignals.enuSignalsShort, lRec, flevel2, ZenveLor.enuPCDChartZone.enuChartZoneSystemPlot)

                lLastSig = C_LASTPEAK_BOTTOM
                bArmBottom = False
                bArmTop = True

            ElseIf (fPrev >= fLevel1 And afData(lRec) < fLevel1) Then

                'if else arming allowed
                '-------------------------------------
                If lLastSig = C_LASTPEAK_TOP Then
                    ' Outward crossing of -100 (e.g. -90 to -110) re-arms BUY only after a BUY
                    ' (lLastSig TOP) or on the very first arming; after a SELL, bArmTop is already
                    ' set by the SELL branch.
                    lLastSig = C_LASTPEAK_NEITHER
                    bArmTop = True
                    bInitialArm = False
                ElseIf (bInitialArm) Then
                    lLastSig = C_LASTPEAK_NEITHER
                    bArmTop = True
                    bInitialArm = False
                End If

            ElseIf (fPrev <= flevel2 And afData(lRec) > flevel2) Then
                ' Mirror for 100. Starting unarmed, 90 to 110 arms the bottom and clears
                ' bInitialArm, so a later -90 to -110 arms nothing until a SELL has armed the top.
                If lLastSig = C_LASTPEAK_BOTTOM Then
                    lLastSig = C_LASTPEAK_NEITHER
                    bArmBottom = True
                    bInitialArm = False
                ElseIf (bInitialArm) Then
                    lLastSig = C_LASTPEAK_NEITHER
                    bArmBottom = True
                    bInitialArm = False
                End If
            End If

            'After the running the arming logic clear ze HrWx
            '------------------------------------------------
            If (bTopSig) Then
                ' A signal on bar n sets bBottomSig here, which blocks both signal tests on bar n
                ' + 1 and is cleared at the end of that bar, so bar n + 2 can signal again; arming
                ' still runs on bar n + 1.
                bBottomSig = True
                bTopSig = False
            ElseIf (bBottomSig) Then
                bBottomSig = False
            End If

            fPrev = afData(lRec)
            lRec = lRec + 1
        Loop

PROC_EXIT:
        ' lStartCalc is an absolute record index, not an offset from lStartRec.
        GenerateSignalsCCI = lStartCalc


    End Function 'GenerateSignalsCCI 

End Class 'CSystemCCIC 
