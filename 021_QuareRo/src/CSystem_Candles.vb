' Defines four trading systems on the CSystemBase framework: one driven by the Chaikin oscillator
' and three driven by candle shapes. Every class follows the same path: CreateSignals runs its
' RunSignals over the caller's record range without drawing, while CreatePlot runs it over every
' record from 0 to NumRec - 1 and, in the classes that draw, also builds the chart. RunSignals
' reads price arrays from the data provider, finds signals and adds them to the signals object
' passed in. No state survives between calls except the parameter and line settings the classes
' read from the base class. Every override wraps its work in the same filtered Try/Catch, so an
' exception is logged and swallowed only when the filter accepts it.
Option Strict Off
Option Explicit On


''' <summary>
''' Oscillator system with one float parameter, Level, defaulting to 1000, which sets a symmetric
''' band from -Level to +Level on the Chaikin oscillator. GenerateSignalsCHAP produces the signals,
''' and CreatePlot also draws the oscillator with that band.
''' </summary>
Public Class CSystemCHAP
    Inherits ZenveLor.CSystemBase
    Public Sub New()
        InitializeDescription("Chaikin Level Peak", "CHAP", "Long when the Chaikin oscillator turns up below minus the level, short when it turns down above the level.")
        InitializeSystem(enuSystemClass.enuSystemClassOscillator)
        ' The parameter is registered at index 0, which RunSignals reads back as mafParamValue(0);
        ' adding parameters must keep that index.
        InitializeParameters(1, New String() {"Level"}, New enuParamType() {enuParamType.enuParamTypeFloat}, New Single() {1000})
        ' One display line, whose style RunSignals reads from index 0 of manLineColor,
        ' manLineStyle and manLineWidth.
        InitializeDisplaySettings(1, New String() {"Chaikin Oscillator"})
    End Sub

    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                AdvisorText = "a Chaikin Level Peak"
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property


    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            ' A fixed 25 records, whatever Level or afMaxParm hold.
            WarmupPeriod = 25
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase)
        Dim sNativeInfo As String = String.Empty
        Try
            ' Passing Nothing and False keeps RunSignals off its drawing branch, so only signals
            ' for the requested range are added.
            Call RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    Public Overrides Sub CreatePlot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase)
        Dim sNativeInfo As String = String.Empty
        Try
            ' Recomputes signals over every record from 0 to NumRec - 1 and draws them. With
            ' NumRec 0 the end record is -1, and RunSignals returns at its first check without
            ' drawing.
            Call RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Computes the Chaikin oscillator for the range and hands it to GenerateSignalsCHAP. Only when
    ''' bPlot is True does it then draw the scale, the line and the signals. A failed range check or
    ''' a failed indicator call ends the method before any signal or plot is made.
    ''' </summary>
    Private Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal bPlot As Boolean)
        Dim c As Integer
        Dim afChaikinOsc() As Single
        Dim afIndicators(4) As Single
        Dim asLabels(4) As String

        Dim fLevel1 As Single
        Dim fLevel2 As Single

        ' The lower band is the negated parameter: Level 1000 gives fLevel1 = -1000 and fLevel2 =
        ' 1000.
        fLevel1 = mafParamValue(0) * -1
        fLevel2 = mafParamValue(0)

        ' Inclusive record count: records 10 to 19 give c = 10. It is both the length passed to
        ' indChaikinOsc and the span used for the scale.
        c = lEndRec - lStartRec + 1
        ' These four checks exit silently, with no signals, on an empty, reversed or negative
        ' range.
        If c <= 0 Then Exit Sub
        If lEndRec < 0 Then Exit Sub
        If lStartRec < 0 Then Exit Sub
        If lStartRec > lEndRec Then Exit Sub

        'calculate ChaikinOsc
        If Not oIndicators.indChaikinOsc(lStartRec, c, oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, oDP.ArrVolume, afChaikinOsc) Then
            'an error occurred calculating the indicator, don't plot anything
            Exit Sub
        End If

        'run the system to create Signals
        Call GenerateSignalsCHAP(lStartRec, lEndRec, fLevel1, fLevel2, afChaikinOsc, oSignals)

        If (bPlot = True) Then

            'find Max and Min for the indicator
            Dim fMinInd As Single
            Dim fMaxInd As Single
            ' The minimum starts at index l from GetStartIndex and covers c - l records, while the
            ' maximum covers c records from lStartRec. In the plotting call lStartRec is 0, so
            ' both spans end at record c - 1.
            Dim l As Integer = modSystemSignals.GetStartIndex(afChaikinOsc) ' in case the indicator buffer contains properly null prefix
            fMinInd = oIndicators.indMin(l, c - l, afChaikinOsc)
            fMaxInd = oIndicators.indMax(lStartRec, c, afChaikinOsc)

            'little work to prevent chart scale problem when in straightLine
            If fMinInd = fMaxInd Then
                ' A flat oscillator, say 250 on every record, gives min = max = 250. These are
                ' widened to 249 and 251 so the scale height is not zero.
                fMinInd = fMinInd - 1
                fMaxInd = fMaxInd + 1
            End If

            'setup VS scale
            afIndicators(0) = fLevel1
            ' Under Option Strict Off the Single converts implicitly to text, so the band lines
            ' are labelled with their values, such as -1000 and 1000.
            asLabels(0) = fLevel1
            afIndicators(1) = 0
            asLabels(1) = "0"
            afIndicators(2) = fLevel2
            asLabels(2) = fLevel2
            afIndicators(3) = fMinInd
            ' The min and max entries get empty labels: they stretch the scale to the data without
            ' adding text.
            asLabels(3) = ""
            afIndicators(4) = fMaxInd
            asLabels(4) = ""

            With oPlot
                ' Five scale entries are passed, matching the arrays sized 0 to 4. PlotFullSignals
                ' needs oSignals as CSignalsExBase; otherwise CType throws InvalidCastException,
                ' which reaches the filtered handler in CreatePlot.
                .PlotFullScaleCustom(5, afIndicators, asLabels, afChaikinOsc, afChaikinOsc, True, .Palette(ZenveLor.enuPCDPalette.enuPalScale))
                .PlotFullIndicator(lStartRec, lEndRec, afChaikinOsc, manLineColor(0), manLineStyle(0), manLineWidth(0), afChaikinOsc, afChaikinOsc)
                .PlotFullSignals(CType(oSignals, ZenveLor.CSignalsExBase), afChaikinOsc, afChaikinOsc)
            End With

        End If

    End Sub

    ''' <summary>
    ''' Scans afDest once from lStartRec to lEndRec as a state machine. It adds long and short
    ''' signals to oSignals at the record where a turn is seen, plotted at the oscillator value. A
    ''' long needs bPeakedHigh set and a short needs bPeakedLow set; each signal flips these flags,
    ''' and band crossings can also set them.
    ''' </summary>
    Private Shared Sub GenerateSignalsCHAP(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal fLevel1 As Single, ByVal fLevel2 As Single, ByRef afDest() As Single, ByVal oSignals As ZenveLor.CSignalsBase)
        ' bWaitingForExit blocks both signal branches for exactly one record after a signal, so
        ' two signals are always at least two records apart.
        Dim bWaitingForExit As Boolean
        Dim bSignalGiven As Boolean
        ' bFirstTime lets the first band crossing of the scan arm a direction whatever lPrevSignal
        ' holds. After that, arming by a crossing needs the matching last signal.
        Dim bFirstTime As Boolean = True
        Dim bPeakedHigh As Boolean = False
        Dim bPeakedLow As Boolean = False
        Dim i As Integer
        ' Last signal kind: 1 after a long, 2 after a short, and 0 at the start and whenever a
        ' crossing has re-armed.
        Dim lPrevSignal As Integer
        Dim fPrevInd As Single

        lPrevSignal = 0
        ' Reading starts at lStartRec, so the first pair compared is records lStartRec and
        ' lStartRec + 1. A range of fewer than two records gives no signals.
        i = lStartRec
        If (i <= lEndRec) Then
            fPrevInd = afDest(i)
            i = i + 1
        End If
        Do While (i <= lEndRec)
            ' A long fires when longs are armed, the previous value is below fLevel1 and the
            ' oscillator rises. Example with Level 1000 and values 500, -1200, -1500, -1300: the
            ' step to -1200 crosses down and arms longs, -1500 keeps falling, and then -1300 >
            ' -1500 with -1500 < -1000 gives a long on the fourth record.
            If ((bWaitingForExit = False) AndAlso (bPeakedHigh <> 0) AndAlso (fPrevInd < fLevel1) AndAlso (afDest(i) > fPrevInd)) Then
                bSignalGiven = True
                oSignals.AddSignalToPlot(ZenveLor.enuSignals.enuSignalsLong, i, afDest(i), ZenveLor.enuPCDChartZone.enuChartZoneSystemPlot)
                lPrevSignal = 1
                bPeakedHigh = False
                ' A long arms the opposite side directly, so the next short needs no band
                ' crossing, only a turn down above fLevel2.
                bPeakedLow = True
            ElseIf ((bWaitingForExit = False) AndAlso (bPeakedLow <> 0) AndAlso (fPrevInd > fLevel2) AndAlso (afDest(i) < fPrevInd)) Then
                bSignalGiven = True
                oSignals.AddSignalToPlot(ZenveLor.enuSignals.enuSignalsShort, i, afDest(i), ZenveLor.enuPCDChartZone.enuChartZoneSystemPlot)
                lPrevSignal = 2
                bPeakedHigh = True
                bPeakedLow = False
            ElseIf ((fPrevInd > fLevel1) AndAlso (afDest(i) < fLevel1)) Then
                If ((lPrevSignal = 1) OrElse bFirstTime) Then
                    lPrevSignal = 0
                    bPeakedHigh = True
                    bFirstTime = False
                End If
            ElseIf ((fPrevInd < fLevel2) AndAlso (afDest(i) > fLevel2)) Then
                If ((lPrevSignal = 2) OrElse bFirstTime) Then
                    lPrevSignal = 0
                    bPeakedLow = True
                    bFirstTime = False
                End If
            End If

            ' The flag set here takes effect on the next record, and the record after that clears
            ' it. For a signal on record i, record i + 1 can only arm, and record i + 2 may signal
            ' again.
            If bSignalGiven Then
                bWaitingForExit = True
                bSignalGiven = False
            ElseIf bWaitingForExit Then
                bWaitingForExit = False
            End If

            fPrevInd = afDest(i)
            i += 1
        Loop
    End Sub

End Class
''' <summary>
''' Pattern system for the belt hold candle, with no parameters; all detection and drawing are done
''' by GenerateCandleSignals.
''' </summary>
Public Class CSystemCNBH
    Inherits ZenveLor.CSystemBase
    Public Sub New()
        InitializeDescription("Belt Hold Candle Pattern", "CNBH", "Long on a bullish belt hold after a fall, short on a bearish belt hold after a rise.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        ' One display line named Pattern, whose style arrays are passed whole to
        ' GenerateCandleSignals.
        InitializeDisplaySettings(1, New String() {"Pattern"})
    End Sub

    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                AdvisorText = "a Belt Hold Candle Pattern"
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property


    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            WarmupPeriod = 8
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase)
        Dim sNativeInfo As String = String.Empty
        Try
            ' Signals only: Nothing is passed for the plot and bPlot is False.
            Call RunSignals(lStartRec, lEndRec, oDP, oSignals, Nothing, False)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    Public Overrides Sub CreatePlot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase)
        Dim sNativeInfo As String = String.Empty
        Try
            Call RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oPlot, True)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Private Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal bPlot As Boolean)
        ' Only a reversed range is rejected here; an empty data set arrives as 0 to -1 and exits
        ' at this check.
        If (lEndRec < lStartRec) Then Exit Sub

        ' The constant 5 is the only input that sets this class apart from CSystemCNDS, which
        ' makes the same call with 4.
        Call GenerateCandleSignals(lStartRec, lEndRec, 5, oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, oDP.ArrOpen, oSignals, oPlot, bPlot, manLineColor, manLineStyle, manLineWidth)

    End Sub

End Class
''' <summary>
''' Counter attack candle system with no parameters and no display lines. It only adds signals, so
''' CreatePlot regenerates them without drawing.
''' </summary>
Public Class CSystemCNCA
    Inherits ZenveLor.CSystemBase
    Public Sub New()
        InitializeDescription("Counter Attack Candle Pattern", "CNCA", "Long on a bullish counterattack line, short on a bearish one.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        InitializeDisplaySettings(0)
    End Sub

    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                AdvisorText = "a Counter Attack Candle Pattern"
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property


    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            WarmupPeriod = 9
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase)
        Dim sNativeInfo As String = String.Empty
        Try
            ' Both overrides call the same Shared RunSignals; neither oIndicators nor oPlot is
            ' passed on.
            Call RunSignals(lStartRec, lEndRec, oDP, oSignals)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    Public Overrides Sub CreatePlot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase)
        Dim sNativeInfo As String = String.Empty
        Try
            Call RunSignals(0, oDP.NumRec - 1, oDP, oSignals)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Private Shared Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase)
        Dim lRec As Integer
        Dim afOPEN() As Single
        Dim afCLOSE() As Single
        Dim afHIGH() As Single
        Dim afLOW() As Single
        Dim fBodyLen0 As Single
        Dim fBodyLen1 As Single
        Dim fBodyLen2 As Single
        Dim fVolume As Single
        Dim fThreshold As Single
        Dim fWickLen0 As Single
        Dim fWickLen1 As Single
        Dim fWickLen2 As Single
        Dim fTailLen0 As Single
        Dim fTailLen1 As Single
        Dim fTailLen2 As Single

        If (lEndRec < lStartRec) Then Exit Sub

        afCLOSE = oDP.ArrClose
        afOPEN = oDP.ArrOpen
        afHIGH = oDP.ArrHigh
        afLOW = oDP.ArrLow

        ' Testing starts four records after lStartRec, so the first four records of the range
        ' never signal and a range of fewer than five records gives none.
        For lRec = lStartRec + 4 To lEndRec
            ' The body values tested below are the ones this call leaves for record lRec; the
            ' closes are read directly from afCLOSE.
            Call CandleMeasurements(afOPEN, afCLOSE, afHIGH, afLOW, fBodyLen0, fBodyLen1, fBodyLen2, fVolume, fThreshold, fWickLen0, fWickLen1, fWickLen2, fTailLen0, fTailLen1, fTailLen2, lRec)

            'Signal Conditions
            'Bullish Counterattack Line
            'fBodyLen1: negative
            'fBodyLen0: positive and larger than fBodyLen1
            'Difference of closes is less than 1/8 of fBodyLen0
            If (fBodyLen1 < 0 AndAlso fBodyLen0 > 0 AndAlso System.Math.Abs(afCLOSE(lRec) - afCLOSE(lRec - 1)) < fBodyLen0 / 8 AndAlso fBodyLen0 > System.Math.Abs(fBodyLen1)) Then
                ' Example: fBodyLen1 = -5, fBodyLen0 = 8 and closes of 100 then 100.5 give a
                ' difference of 0.5, which is below 8 / 8 = 1. Since 8 > 5, a long is added at
                ' lRec. Closes of 100 and 101.2 would fail the 1/8 test.
                Call oSignals.AddSignal(ZenveLor.enuSignals.enuSignalsLong, lRec)
                'Bearish Counterattack Line
                'fBodyLen1: positive, fBodyLen0: negative and larger
            ElseIf (fBodyLen1 > 0 AndAlso fBodyLen0 < 0 AndAlso System.Math.Abs(afCLOSE(lRec) - afCLOSE(lRec - 1)) < System.Math.Abs(fBodyLen0) / 8 AndAlso System.Math.Abs(fBodyLen0) > fBodyLen1) Then
                ' Mirror test using absolute values: fBodyLen1 = 4 and fBodyLen0 = -6 need the two
                ' closes within 0.75 of each other. The branches exclude each other, so a record
                ' gets at most one signal.
                Call oSignals.AddSignal(ZenveLor.enuSignals.enuSignalsShort, lRec)
            End If
        Next
    End Sub

End Class
''' <summary>
''' Doji star system that, like CSystemCNBH, only forwards to GenerateCandleSignals, here with the
''' constant 4.
''' </summary>
Public Class CSystemCNDS
    Inherits ZenveLor.CSystemBase
    Public Sub New()
        InitializeDescription("Doji Star Candle Pattern", "CNDS", "Long on a bullish doji star after a fall, short on a bearish doji star after a rise.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        InitializeDisplaySettings(1, New String() {"Pattern"})
    End Sub

    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                AdvisorText = "a Doji Star Candle Pattern"
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property


    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            WarmupPeriod = 10
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase)
        Dim sNativeInfo As String = String.Empty
        Try
            Call RunSignals(lStartRec, lEndRec, oDP, oSignals, Nothing, False)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    Public Overrides Sub CreatePlot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase)
        Dim sNativeInfo As String = String.Empty
        Try
            Call RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oPlot, True)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Private Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal bPlot As Boolean)
        If (lEndRec < lStartRec) Then Exit Sub

        ' This is the same call as in CSystemCNBH except for the constant 4, so the two classes
        ' share all range handling and drawing.
        Call GenerateCandleSignals(lStartRec, lEndRec, 4, oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, oDP.ArrOpen, oSignals, oPlot, bPlot, manLineColor, manLineStyle, manLineWidth)

    End Sub

End Class
''' <summary>
''' Engulfing lines system that compares each record's open and close with the previous record's. It
''' has no parameters and draws nothing.
''' </summary>
Public Class CSystemCNEL
    Inherits ZenveLor.CSystemBase
    Public Sub New()
        InitializeDescription("Engulfing Lines Candle Pattern", "CNEL", "Long on a bullish engulfing line, short on a bearish one.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        InitializeDisplaySettings(0)
    End Sub

    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                AdvisorText = "an Engulfing Lines Candle Pattern"
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property


    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            ' One record of look-back, matching the loop in RunSignals that reads lRec - 1.
            WarmupPeriod = 1
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase)
        Dim sNativeInfo As String = String.Empty
        Try
            Call RunSignals(lStartRec, lEndRec, oDP, oSignals)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    Public Overrides Sub CreatePlot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase)
        Dim sNativeInfo As String = String.Empty
        Try
            Call RunSignals(0, oDP.NumRec - 1, oDP, oSignals)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Shared, so it uses only its arguments, reading closes and opens from oDP.
    ''' </summary>
    Private Shared Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase)
        Dim lRec As Integer
        Dim afOPEN() As Single
        Dim afCLOSE() As Single

        If (lEndRec < lStartRec) Then Exit Sub

        afCLOSE = oDP.ArrClose
        afOPEN = oDP.ArrOpen

        ' Starting one record past lStartRec keeps lRec - 1 inside the range, so a range of one
        ' record produces no signal.
        For lRec = lStartRec + 1 To lEndRec
            'Bullish Engulfing Lines Signal Conditions
            If (afCLOSE(lRec) > afOPEN(lRec) AndAlso afOPEN(lRec - 1) > afCLOSE(lRec - 1) AndAlso afOPEN(lRec - 1) < afCLOSE(lRec) AndAlso afCLOSE(lRec - 1) > afOPEN(lRec)) Then
                ' Example: prior open 10, close 9 and current open 8.5, close 10.5. The white body
                ' from 8.5 to 10.5 strictly contains the black body from 9 to 10, so a long is
                ' added. Any equal endpoints fail the strict comparisons.
                Call oSignals.AddSignal(ZenveLor.enuSignals.enuSignalsLong, lRec)
                'Bearish Engulfing Lines Signal Conditions
            ElseIf (afCLOSE(lRec) < afOPEN(lRec) AndAlso afOPEN(lRec - 1) < afCLOSE(lRec - 1) AndAlso afOPEN(lRec - 1) > afCLOSE(lRec) AndAlso afCLOSE(lRec - 1) < afOPEN(lRec)) Then
                ' Mirror case: a black current body strictly containing a white prior body gives a
                ' short.
                Call oSignals.AddSignal(ZenveLor.enuSignals.enuSignalsShort, lRec)
            End If
        Next

    End Sub

End Class
