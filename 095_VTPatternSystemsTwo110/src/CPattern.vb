' Two pattern trading systems built on CSystemBase. One finds cup-and-handle formations itself
' from bar highs, lows and closes, and emits a long signal when a close rises above the rim. The
' other hands double and triple top/bottom detection to a CPatternTopBottom object and the
' RunSignals and PlotSignals helpers. In each class, CreatePlot runs over every record with
' drawing on, while CreateSignals runs over a range the caller gives, with drawing off. The
' top/bottom system copies its parameter values into the pattern before every run, so the pattern
' passed to the helpers carries the system's current settings.
Imports System.Math
Imports ZenveLor
Imports VTPatternsFour110


Public Class CSystemPATCup
    '   CALCULATE CUP AND HANDLE
    Inherits CSystemBase

    Public Sub New()
        InitializeDescription("Cup and Handle", "PATCup", "Long when the close breaks above the rim of a cup at least 30 bars wide, after a handle that held in the cup's upper part.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        InitializeParameters(0, New String() {}, New enuParamType() {}, New Single() {})
        InitializeDisplaySettings(2, New String() {"Cup", "Breakout"})
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sNatEH = String.Empty
        Try
            Me.CalcCupandHandle(oDP, oSignals, oIndicators, oPlot, True, 0, oDP.NumRec - 1, manLineColor, manLineStyle, manLineWidth)

        Catch oEX As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatEH)
            ' Only exceptions that FilterNativeException accepts are caught here; they are logged
            ' with the sNatEH text appended to the stack trace and are not rethrown.
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatEH, False)
        End Try
    End Sub

    Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim sNatEH = String.Empty
        Try
            ' Same calculation over the requested range with no plot object, so only signals are
            ' produced.
            Me.CalcCupandHandle(oDP, oSignals, oIndicators, Nothing, False, nStartRec, nEndRec, manLineColor, manLineStyle, manLineWidth)

        Catch oEX As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatEH)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatEH, False)
        End Try
    End Sub

    Public Overrides Function WarmupPeriod(ByRef afMaxParam As Single()) As Integer
        Dim sNatEH = String.Empty
        Try
            ' Fixed at 30 bars, equal to nMinCupWidth, the narrowest cup the calculation accepts;
            ' afMaxParam is not used.
            Return 30

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatEH)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatEH, False)
        End Try
    End Function

    ' ================================
    '  PERFORM INDICATOR AND SIGNAL CALCULATIONS (PRIVATE)
    ' ================================

    Private Shared Sub CalcCupandHandle(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean, ByVal nStart As Integer, ByVal nEndRec As Integer, ByVal anColor As Integer(), ByVal anStyle As enuLineStyle(), ByVal anWidth As Short())
        ' bGotHandle, fLongEntryPt, fHandleBottom and nLongEntryWait describe a pending breakout
        ' across loop iterations; fLip3Level and nLastBar are never reset, so they also carry over
        ' from bar to bar.
        Dim afHigh As Single()
        Dim afHighest As Single()
        Dim afLow As Single()
        Dim afClose As Single()
        Dim nCupStartRec As Integer
        Dim fLip3Level As Single
        Dim bGotLong As Boolean
        Dim fCupMax As Single
        Dim nCup1Rec As Integer
        Dim bCupBottom As Boolean
        Dim bLip1 As Boolean
        Dim bLip2 As Boolean
        Dim bLip3 As Boolean
        Dim bLipBar As Boolean
        Dim bCupFound As Boolean
        Dim bGoodSetup As Boolean
        Dim bGoodCompletion As Boolean
        Dim nRec As Integer
        Dim bGotHandle As Boolean
        Dim fLongEntryPt As Single
        Dim fHandleBottom As Single
        ' Period of the highest-high series, and also how far back the peak bar is searched.
        Dim nExtremeHighPeriod As Integer = 20
        ' Minimum number of bars from the left rim to the peak bar.
        Dim nMinCupWidth As Integer = 30
        Dim nLongEntryWait As Integer
        ' Number of bars a handle may wait for a breakout before it is dropped.
        Dim nHandleWaitPeriod As Integer = 20
        Dim fCup1Level As Single
        Dim fStep As Single
        ' fCupLevel0 to fCupLevel375 hold bar positions (time boundaries), while fCupLevel5 to
        ' fCupLevel875 hold prices.
        Dim fCupLevel0 As Single
        Dim fCupLevel125 As Single
        Dim fCupLevel25 As Single
        Dim fCupLevel375 As Single
        Dim fCupLevel5 As Single
        Dim fCupLevel625 As Single
        Dim fCupLevel75 As Single
        Dim fCupLevel875 As Single
        Dim nLongFirstBar() As Integer
        Dim fLongFirstLevel() As Single
        Dim nLastBar As Integer
        Dim nLongBars As Integer

        '------------------------------------------------------'
        '   CALCULATE CUP AND HANDLE                           '
        '   Input:                                             '
        '       oDP - Data Pool                                '
        '       oSignals - Signals                             '
        '       oIndicators - Indicator library                '
        '       bPlot - flag indicating plotting is desired    '
        '       nStart - start calc here                       '
        '       nEndRec - end calc here                        '
        '       anColor - color array                          '
        '       anStyle - line style array                     '
        '       anWidth - line width array                     '
        '   Output:                                            '
        '       oSignals - updated with new signals            '
        '       oPlot - updated with new lines                 '
        '                                                      '
        '   Notes:    Lip 1 - left top                         '
        '             Lines are drawn from CupStartRec to      '
        '                            CupStartRec + nLongBars   '
        '                                                      '
        '------------------------------------------------------'

        'set up data pool
        afHigh = oDP.ArrHigh
        afLow = oDP.ArrLow
        afClose = oDP.ArrClose

        ReDim afHighest(oDP.NumRec - 1)
        ' If indHighestHigh reports failure, nothing is signalled or plotted.
        If oIndicators.indHighestHigh(0, nEndRec + 1, afHigh, nExtremeHighPeriod, afHighest) = False Then Exit Sub

        ' Cleared so that a breakout plot can only use arrays built by a setup during this call.
        nLongFirstBar = Nothing
        fLongFirstLevel = Nothing

        ' Starts one past nStart, so bar nStart itself is never evaluated; a setup armed on a bar
        ' is first tested for breakout on the next bar.
        For nRec = nStart + 1 To nEndRec
            'Check to see if a handle is forming
            If bGotHandle Then
                'Beyond breakout point
                If afClose(nRec) > fLongEntryPt Then
                    'New breakout point
                    oSignals.AddSignal(enuSignals.enuSignalsLong, nRec)

                    bGotHandle = False

                    ' Redraws the cup curve stored when the setup was armed, using the breakout
                    ' style (index 1).
                    If bPlot Then oPlot.PlotPricePolyLine(nLongFirstBar, fLongFirstLevel, nLongBars, anColor(1), anStyle(1), anWidth(1))
                Else
                    'Wait for handle
                    nLongEntryWait = nLongEntryWait - 1

                    ' The count starts at 20, so it reaches -1 on the 21st bar without a breakout,
                    ' and that drops the handle.
                    If (nLongEntryWait < 0) Then bGotHandle = False

                    ' A low below the handle floor, 40% of the cup depth above the bottom, also
                    ' cancels it.
                    If (afLow(nRec) < fHandleBottom) Then bGotHandle = False
                End If
            End If

            bCupFound = False
            fCupMax = afHighest(nRec)

            ' While a handle is pending, a new cup is searched for only once the highest high
            ' rises above the pending rim; a successful search then replaces the pending setup.
            If bGotHandle And fCupMax <= fLongEntryPt Then Continue For

            ' Finds the most recent bar within the last 20 whose high equals the highest high;
            ' that bar is the cup's right rim (peak). If no bar matches, nLastBar keeps its
            ' previous value.
            For nCup1Rec = 0 To nExtremeHighPeriod - 1
                If afHigh(nRec - nCup1Rec) = fCupMax Then
                    nLastBar = nRec - nCup1Rec
                    Exit For
                End If
            Next

            If nLastBar >= 1 Then
                nCup1Rec = nLastBar - 1
                ' fLip3Level is a running maximum, over the whole loop, of the highest high at the
                ' bar before the peak; the search continues only when it is at least the current
                ' peak.
                fLip3Level = Max(fLip3Level, afHighest(nCup1Rec))

                If fLip3Level < fCupMax Then Continue For

                fCup1Level = fCupMax
                ' Walks left from the bar before the peak, keeping the lowest low as the cup
                ' bottom, until it reaches a bar whose high is at or below the peak while the bar
                ' before it was above the peak; that bar is the left rim.
                While nCup1Rec > 0
                    fCup1Level = Min(fCup1Level, afLow(nCup1Rec))

                    If (afHigh(nCup1Rec) <= fCupMax) And (afHigh(nCup1Rec - 1) > fCupMax) Then
                        ' The first such crossing ends the search. If it lies fewer than 30 bars
                        ' before the peak, there is no cup at this bar, and earlier crossings are
                        ' not tried.
                        If (nLastBar - nCup1Rec) < nMinCupWidth Then Exit While

                        'Long Entry eligible
                        nCupStartRec = nCup1Rec
                        bCupFound = True
                        Exit While
                    End If

                    nCup1Rec = nCup1Rec - 1
                End While

                'See if a valid cup formation exists
                If bCupFound Then
                    ' Splits the cup into five equal time zones and five equal price bands.
                    ' Example: left rim at bar 100, peak at bar 140, bottom price 10 and peak
                    ' price 20 give bar boundaries 108, 116, 124 and 132 and price levels 12, 14,
                    ' 16 and 18 (20%, 40%, 60% and 80% of the depth).
                    fStep = (nLastBar - nCupStartRec) / 5
                    fCupLevel0 = nCupStartRec + fStep
                    fCupLevel125 = fCupLevel0 + fStep
                    fCupLevel25 = fCupLevel125 + fStep
                    fCupLevel375 = fCupLevel25 + fStep

                    fStep = (fCupMax - fCup1Level) / 5
                    fCupLevel5 = fCup1Level + fStep
                    fCupLevel625 = fCupLevel5 + fStep
                    fCupLevel75 = fCupLevel625 + fStep
                    fCupLevel875 = fCupLevel75 + fStep

                    bCupBottom = False
                    bLip1 = False
                    bLip3 = False
                    bLip2 = False
                    bGoodCompletion = True

                    'If flow reaches this point, do all checks on cup and handle
                    For nCup1Rec = nCupStartRec To nLastBar
                        ' Zone 1 wants a low in the 20–40% band. Zone 2 wants a low under 20% and
                        ' no high over 60%. Zone 3 allows no high over 40%. Zone 4 wants a low
                        ' under 20% and no high over 60%. Zone 5, which includes the peak bar,
                        ' wants a low in the 20–40% band.
                        If nCup1Rec < fCupLevel0 Then
                            'Check for cup bottom sides
                            If afLow(nCup1Rec) > fCupLevel5 And afLow(nCup1Rec) < fCupLevel625 Then
                                bCupBottom = True
                            End If
                        ElseIf nCup1Rec < fCupLevel125 Then
                            'Check for down Lip1
                            If afLow(nCup1Rec) < fCupLevel5 Then
                                bLip1 = True
                            End If

                            If afHigh(nCup1Rec) > fCupLevel75 Then bGoodCompletion = False
                        ElseIf nCup1Rec < fCupLevel25 Then
                            'Check that top of Lip1 is clear
                            If afHigh(nCup1Rec) > fCupLevel625 Then bGoodCompletion = False
                        ElseIf nCup1Rec < fCupLevel375 Then
                            'Check for down lip3
                            If afLow(nCup1Rec) < fCupLevel5 Then bLip3 = True

                            If afHigh(nCup1Rec) > fCupLevel75 Then bGoodCompletion = False
                        Else
                            'Check for up lip2
                            If afLow(nCup1Rec) > fCupLevel5 And afLow(nCup1Rec) < fCupLevel625 Then bLip2 = True
                        End If
                    Next

                    ' A cup qualifies when both outer zones sit in the 20–40% band, or when zones
                    ' 2 and 4 both dip below 20%; any high breach in zones 2–4 vetoes it on the
                    ' next line.
                    bGotLong = (bCupBottom And bLip2) Or (bLip1 And bLip3)

                    'Check for high probability setup using only price
                    bGoodSetup = bGotLong And bGoodCompletion

                    If bGoodSetup Then
                        ' Scans from the peak to the current bar. A high under the 80% level marks
                        ' the handle pullback, but any low under 40% rejects it. With levels 18
                        ' and 14, a bar with high 17.5 and low 15 qualifies.
                        bLipBar = False
                        'Check for a bar exceeding next region
                        For nCup1Rec = nLastBar To nRec
                            If afHigh(nCup1Rec) < fCupLevel875 Then bLipBar = True

                            If afLow(nCup1Rec) < fCupLevel625 Then
                                bLipBar = False
                                Exit For
                            End If
                        Next

                        If bLipBar Then
                            'Set up breakout
                            bGotHandle = True
                            ' Arms the breakout: a later close above the peak price fires the
                            ' long, the 40% level becomes the handle floor, and the wait count
                            ' restarts at 20.
                            fLongEntryPt = fCupMax
                            fHandleBottom = fCupLevel625
                            nLongEntryWait = nHandleWaitPeriod

                            'Plot if desired
                            If bPlot Then
                                ' The plot arrays hold nLongBars + 1 points, one per bar from the
                                ' left rim to the current bar, and are kept for the breakout plot.
                                nLongBars = nRec - nCupStartRec

                                ReDim nLongFirstBar(nLongBars)
                                ReDim fLongFirstLevel(nLongBars)

                                For nCup1Rec = nCupStartRec To nRec
                                    nLongFirstBar(nCup1Rec - nCupStartRec) = nCup1Rec
                                    ' Sixth-power bowl centred on the cup's middle bar, 0.5 ×
                                    ' ((start + 2 steps) + (start + 3 steps)) = start + 2.5 steps.
                                    ' It equals the peak price at both rims, the bottom at the
                                    ' centre, and is capped at the peak price past the right rim.
                                    ' Example: rim at bar 100, peak at bar 140, centre at bar 120;
                                    ' at bar 110 the ratio is −0.5, giving bottom + depth/64.
                                    fLongFirstLevel(nCup1Rec - nCupStartRec) = Min(fCupMax, (fCupMax - fCup1Level) * ((nCup1Rec - 0.5 * (fCupLevel125 + fCupLevel25)) / (nCupStartRec - 0.5 * (fCupLevel125 + fCupLevel25))) ^ 6 + fCup1Level)
                                Next

                                ' Drawn in the cup style (index 0) at the moment the setup is
                                ' armed.
                                oPlot.PlotPricePolyLine(nLongFirstBar, fLongFirstLevel, nLongBars, anColor(0), anStyle(0), anWidth(0))
                            End If
                        End If
                    End If
                End If
            End If
        Next
    End Sub

End Class

''' <summary>
''' Double/triple top/bottom breakout that delegates detection to a CPatternTopBottom. The system's
''' parameters are copied positionally into the pattern's editable parameters, and the last one is
''' also read separately and passed to RunSignals.
''' </summary>
Public Class CSystemPATDM
    '   DEAD MAN BREAKOUT
    Inherits CSystemBase

    Public Sub New()
        ' The pattern must exist before the parameters are set up, because the choices for
        ' parameter 0 are read from it.
        moPattern = New CPatternTopBottom
        InitializeDescription("Double Top/Bottom Breakout", "PATDM", "Long when price confirms a double or triple bottom, short when it confirms a double or triple top, with the top/bottom pattern's settings.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        ' Defaults by position: pattern types 7, W sense 33, symmetry 10, anchor 5, pivot sense 2,
        ' width 14, peak cross 1, and pattern power off.
        InitializeParameters(8, New String() {"Pattern Types", "W Sense", "Symmetry Percent", "Anchor Percent", "Pivot Sense", "Width", "Peak Cross", "Pattern Power"}, _
                             New enuParamType() {enuParamType.enuParamTypeEnum, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeBoolean, enuParamType.enuParamTypeInteger}, _
                             New Single() {7, 33, 10, 5, 2, 14, 1, enuPatternPower.enuPatternPowerOff})
        Dim anTypes() As Integer = Nothing, asTypes() As String = Nothing
        ' Parameter 0's option values and labels come from the pattern, so the enum list follows
        ' whatever options the pattern offers.
        moPattern.ParameterDisplayEnum(0, anTypes, asTypes)
        InitializeParameterEnum(0, anTypes, asTypes)
        InitializeDisplaySettings(3, New String() {"Pattern", "Bullish", "Bearish"})
    End Sub

    'define the pattern
    Private moPattern As CPatternTopBottom

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sNatEH = String.Empty
        Try
            'resulting scored patterns
            Dim PatternResult As ZenveLor.CPatternBase.TypePatternResult()
            Dim nCtr As Integer

            'set up the pattern
            For nCtr = 0 To Me.NumLines - 1
                Me.moPattern.LineColor(nCtr) = Me.LineColor(nCtr)
                Me.moPattern.LineStyle(nCtr) = Me.LineStyle(nCtr)
                Me.moPattern.LineWidth(nCtr) = Me.LineWidth(nCtr)
            Next

            Dim nPattCtr As Integer
            Dim nDefCtr As Integer

            ' Only editable pattern parameters receive values, and nDefCtr advances only for them,
            ' so this system's parameter i feeds the pattern's i-th editable parameter. String
            ' parameters go through the string accessor.
            For nPattCtr = 0 To moPattern.NumParameters - 1
                If Me.moPattern.ParameterEditable(nPattCtr) Then
                    If moPattern.ParameterType(nPattCtr) = enuParamType.enuParamTypeString Then
                        moPattern.ParameterValueString(nPattCtr) = Me.ParameterValueString(nDefCtr)
                    Else
                        moPattern.ParameterValue(nPattCtr) = Me.ParameterValue(nDefCtr)
                    End If
                    nDefCtr = nDefCtr + 1
                End If
            Next nPattCtr

            'create signals
            PatternResult = RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, moPattern, MyBase.ParameterValue(MyBase.NumParameters - 1), 0, 1000)

            'plot signals
            PlotSignals(PatternResult, oDP, oSignals, oIndicators, oPlot, True, moPattern)

        Catch oEX As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatEH)
            LogError(oEX, Err.Number, Err.Description, String.Concat(oEX.StackTrace, vbCrLf, vbCrLf, "NATIVE EXCEPTION INFO/STACK:", vbCrLf, sNatEH), False)
        End Try
    End Sub

    Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim sNatEH = String.Empty
        Try

            'set up the pattern
            Dim nPattCtr As Integer
            Dim nDefCtr As Integer

            ' Same positional copy as in CreatePlot, repeated on every call so parameter changes
            ' reach the pattern before signals are made.
            For nPattCtr = 0 To moPattern.NumParameters - 1
                If Me.moPattern.ParameterEditable(nPattCtr) Then
                    If moPattern.ParameterType(nPattCtr) = enuParamType.enuParamTypeString Then
                        moPattern.ParameterValueString(nPattCtr) = Me.ParameterValueString(nDefCtr)
                    Else
                        moPattern.ParameterValue(nPattCtr) = Me.ParameterValue(nDefCtr)
                    End If
                    nDefCtr = nDefCtr + 1
                End If
            Next nPattCtr

            'create signals
            Call modPatternSystemUtils.RunSignals(nStartRec, nEndRec, oDP, oSignals, oIndicators, Nothing, False, moPattern, MyBase.ParameterValue(MyBase.NumParameters - 1), 0, 1000)

        Catch oEX As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatEH)
            LogError(oEX, Err.Number, Err.Description, String.Concat(oEX.StackTrace, vbCrLf, vbCrLf, "NATIVE EXCEPTION INFO/STACK:", vbCrLf, sNatEH), False)
        End Try
    End Sub

    Public Overrides Function WarmupPeriod(ByRef afMaxParam As Single()) As Integer
        Dim sNatEH = String.Empty
        Try
            ' Warm-up is the Width entry (index 5) of afMaxParam, whose default is 14. If an
            ' exception is logged, the function ends without a Return and yields 0.
            Return CInt(afMaxParam(5))
        Catch oEX As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatEH)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatEH, False)
        End Try
    End Function

End Class
