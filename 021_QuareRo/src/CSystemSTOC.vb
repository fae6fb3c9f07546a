' Implements a stochastic crossover trading system on the ZenveLor system base, overriding its
' WarmupPeriod, CreateSignals and CreatePlot. CreateSignals and CreatePlot both go through
' RunSignals: the first covers a given record range without drawing, and the second covers every
' record and draws. RunSignals reads the parameters from the inherited mafParamValue array and has
' the indicator library compute %K and %D. It passes only %K to GenerateSignalsSTOC, which walks
' it bar by bar and adds long and short signals to oSignals. When plotting is on, RunSignals then
' draws the level lines, both series and the signals on a shared scale.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemSTOC
    Inherits ZenveLor.CSystemBase
    ''' <summary>
    ''' The parameter order set here fixes the mafParamValue indexes that RunSignals reads: 0 to 2
    ''' are the K periods, K smoothing and D periods, and 3 and 4 are the low and high levels. The
    ''' defaults are 14, 3, 3, 20 and 80. RunSignals draws %K with line slot 0 and %D with slot 1,
    ''' in the order of these display names.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Stochastic Crossover", "STOC", "Long when the stochastic rises through the low level, short when it falls through the high level.")
        InitializeSystem(enuSystemClass.enuSystemClassOscillator)
        InitializeParameters(5, New String() {"K Periods", "K Smoothing", "D Periods", "Low Level", "High Level"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat}, New Single() {14, 3, 3, 20, 80})
        InitializeDisplaySettings(2, New String() {"%K", "%D"})
    End Sub

    ''' <summary>
    ''' Adds the K periods, K smoothing and D periods taken from afMaxParm, e.g. 14 + 3 + 3 = 20
    ''' with the defaults, which is the same sum RunSignals requires as its minimum record count.
    ''' </summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            WarmupPeriod = CInt(afMaxParm(0)) + CInt(afMaxParm(1)) + CInt(afMaxParm(2))
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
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
            ' Passes Nothing for the plot and False for bPlot, so RunSignals only adds signals for
            ' lStartRec to lEndRec and never touches a plot object. The same filtered catch as in
            ' WarmupPeriod guards this method and CreatePlot.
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
            ' Recomputes from record 0 to NumRec - 1 (e.g. 0 to 499 for 500 records), so oSignals
            ' is refilled for the whole series before it is drawn.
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
        Dim afSTOC() As Single
        Dim afSTOCMA() As Single
        ' Holds the level values for PlotFullScaleCustom, which is told to use two of these three
        ' slots: the low level in 0 and the high level in 1. asLabel holds their text in the same
        ' slots.
        Dim afPlotData(2) As Single
        Dim asLabel(2) As String
        Dim fLevelHigh As Single
        Dim fLevelLow As Single
        Dim lKPeriods As Integer
        Dim lKSmooth As Integer
        Dim lDPeriods As Integer
        Dim lNumRec As Integer
        Dim lNumRecSTOC As Integer
        Dim j As Integer
        ' ****************************************************************************
        ' get the parameters from the array
        ' ****************************************************************************
        lKPeriods = CInt(mafParamValue(0))
        ' CInt rounds a fractional period to the nearest integer with halves going to even, so 2.5
        ' gives 2 and 3.5 gives 4; the two levels below stay Single.
        lKSmooth = CInt(mafParamValue(1))
        lDPeriods = CInt(mafParamValue(2))
        fLevelLow = mafParamValue(3)
        fLevelHigh = mafParamValue(4)
        ' ****************************************************************************
        ' Make sure that this is a valid request
        ' ****************************************************************************
        lNumRec = lEndRec - lStartRec + 1
        ' Stops on an empty or reversed range, e.g. lEndRec below lStartRec, and on any period
        ' under 1.
        If lNumRec <= 0 Or lKPeriods < 1 Or lDPeriods < 1 Or lKSmooth < 1 Then Exit Sub
        ' Needs at least K periods + D periods + K smoothing records, which is 20 with the
        ' defaults, so a range of 19 records exits without signals. It also exits when the
        ' smoothing exceeds the K periods, e.g. K 3 with smoothing 5.
        If lNumRec < (lKPeriods + lDPeriods + lKSmooth) Or lKPeriods < lKSmooth Then Exit Sub
        ' ****************************************************************************
        ' call the STOC() computation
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
        afSTOC, _
        afSTOCMA) = False Then _
        Exit Sub
        ' ****************************************************************************
        ' ****************************************************************************
        lNumRecSTOC = GenerateSignalsSTOC(fLevelLow, fLevelHigh, lKPeriods, afSTOC, oSignals, lStartRec, lEndRec)
        ' ****************************************************************************
        '   Plot the indicator if necessary
        ' ****************************************************************************
        If bPlot Then
            ' ****************************************************************************
            Dim afPlotDataY() As Single
            Dim afPlotDataX() As Single
            ' Both scale arrays are sized to lEndRec so they are indexed by absolute record
            ' number; entries before lStartRec stay 0.
            ReDim afPlotDataY(lEndRec)
            ReDim afPlotDataX(lEndRec)
            ' Over the range, X starts at 100 and Y at 0. The indMinArray and indMaxArray calls
            ' below feed each array back in with %K and then %D, and the results become the Y and
            ' X arrays handed to every plot call that follows.
            For j = lStartRec To lEndRec
                afPlotDataX(j) = 100
            Next j
            ' ****************************************************************************
            afPlotDataY = oIndicators.indMinArray(lStartRec, lNumRec, afPlotDataY, afSTOC)
            afPlotDataX = oIndicators.indMaxArray(lStartRec, lNumRec, afPlotDataX, afSTOC)
            afPlotDataY = oIndicators.indMinArray(lStartRec, lNumRec, afPlotDataY, afSTOCMA)
            afPlotDataX = oIndicators.indMaxArray(lStartRec, lNumRec, afPlotDataX, afSTOCMA)
            ' ****************************************************************************
            j = GetStartIndex(afSTOC)
            Dim lMin As Single
            lMin = oIndicators.indMin(lStartRec + j, lNumRec - j, afSTOC)
            Dim lMax As Single
            lMax = oIndicators.indMax(lStartRec, lNumRec, afSTOC)
            If lMin = lMax Then
                lMin = lMin - 1
                lMax = lMax + 1
            End If
            ' ****************************************************************************
            ' define the baseline
            ' ****************************************************************************
            afPlotData(0) = fLevelLow
            ' Each level is labelled with its own CStr text, e.g. 20 and 80 for the defaults.
            asLabel(0) = CStr(fLevelLow)
            afPlotData(1) = fLevelHigh
            asLabel(1) = CStr(fLevelHigh)
            ' Draws the two level lines from afPlotData and asLabel against the combined scale
            ' arrays, using the palette's scale colour.
            oPlot.PlotFullScaleCustom( _
            2, _
            afPlotData, _
            asLabel, _
            afPlotDataY, _
            afPlotDataX, True, oPlot.Palette(enuPCDPalette.enuPalScale))
            ' ****************************************************************************
            '   Plot the STOC
            ' ****************************************************************************
            Call oPlot.PlotFullIndicator( _
            lStartRec + j, _
            lEndRec, _
            afSTOC, _
            manLineColor(0), _
            manLineStyle(0), _
            manLineWidth(0), _
            afPlotDataY, _
            afPlotDataX)
            ' ****************************************************************************
            '   Plot the STOC MA
            ' ****************************************************************************
            j = GetStartIndex(afSTOCMA)
            ' j has just been reset to the start index found in %D, so %D is drawn from lStartRec
            ' + j; %K above used the start index found in %K.
            Call oPlot.PlotFullIndicator( _
            lStartRec + j, _
            lEndRec, _
            afSTOCMA, _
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
    ''' <summary>
    ''' Shared, and reads afData without changing it; fLevel1 is the low level and flevel2 the high
    ''' level. Returns the index of the first value that is not Single.MinValue, or 0 when there is
    ''' none, and adds signals only to oSignals.
    ''' </summary>
    Private Shared Function GenerateSignalsSTOC( _
    ByVal fLevel1 As Single, _
    ByVal flevel2 As Single, _
    ByVal lKPeriods As Integer, _
    ByRef afData() As Single, _
    ByVal oSignals As ZenveLor.CSignalsBase, _
    ByVal lStartRec As Integer, _
    ByVal lEndRec As Integer) As Integer

        '//////////////////////////////////////////////////////////////////////////////
        '   This function assumes that the STOC have already been computed
        '
        Dim lMidIndex As Integer
        Dim i As Integer
        ' Starts False. Either crossing branch sets it True, which blocks both crossing branches
        ' on the next bar only, and every other branch clears it. E.g. with levels 20 and 80, %K
        ' values 15, 85, 70 take the long crossing branch at 85, and the fall to 70 through 80 is
        ' then skipped instead of giving a short.
        Dim bSkipIndex As Boolean
        ' Indexed by enuSignals.enuSignalsLong and SHORT, so those values must lie in 0 to 2. All entries
        ' start False. A crossing therefore adds nothing until its side has been armed.
        Dim bNewSignal(2) As Boolean
        Dim fPrevVal As Single
        ' Holds the side of the last signal added; it starts at 0 and returns to 0 when %K exits
        ' that side through the matching level.
        Dim lCurrSignal As Integer
        Dim lFirstValidStoc As Integer
        ' Lets the first fall through the low level, or rise through the high level, arm its side
        ' before any signal exists; the first such exit clears it. Trace with levels 20 and 80: %K
        ' going from 50 to 15 arms long, 25 adds a long at 20 and arms short, 85 rises through 80
        ' but changes nothing because the last signal was long, and 75 adds a short at 80 and arms
        ' long.
        Dim bFirstTime As Boolean

        bFirstTime = True
        ' The scan for the first computed value begins K periods - 1 records after lStartRec, e.g.
        ' record 13 for lStartRec 0 and 14 K periods.
        lMidIndex = lStartRec + lKPeriods - 1

        '//////////////////////////////////////////////////////////////////////////////
        '   Skip all of the MinValues in the STOC to get to the valid region
        '   with the STOC computed
        For i = lMidIndex To lEndRec
            ' Single.MinValue marks a record without a computed value; the loop leaves i on the
            ' first other value.
            If afData(i) <> Single.MinValue Then Exit For
        Next i
        ' When no value is computed, the For leaves i at lEndRec + 1 and the function returns 0
        ' with no signals.
        If i > lEndRec Then Exit Function

        '//////////////////////////////////////////////////////////////////////////////
        '   Init the indicator results
        fPrevVal = afData(i)
        ' The first computed bar only seeds fPrevVal, because each test compares a bar with the
        ' one before it, so signals can start on the next bar.
        lFirstValidStoc = i
        '//////////////////////////////////////////////////////////////////////////////
        '   Loop for the remaining elements now that the stoc has been computed.
        For i = lFirstValidStoc + 1 To lEndRec
            '//////////////////////////////////////////////////////////////////////////////
            '   Select * From Movings Where Value1 > level1 AND PREV <= level1
            '   This statement creates a buy signal at the specified level
            ' //////////////////////////////////////////////////////////////////////////////////////////////////
            '   Generate a buy signal if appropriate
            If bSkipIndex = False And afData(i) > fLevel1 And fPrevVal <= fLevel1 Then
                '   Create a buy signal
                If bNewSignal(enuSignals.enuSignalsLong) Then
                    ' The long is placed at bar i but at the low level value rather than the %K
                    ' value, in the system plot zone. Adding it arms the short side. No arming
                    ' flag is ever cleared, so once a side is armed each later crossing on that
                    ' side adds another signal.
                    oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, i, fLevel1, enuPCDChartZone.enuChartZoneSystemPlot)
                    lCurrSignal = enuSignals.enuSignalsLong
                    bNewSignal(enuSignals.enuSignalsShort) = True
                End If
                ' Set even when the long side was not armed and nothing was added.
                bSkipIndex = True
                '//////////////////////////////////////////////////////////////////////////////
                '   Select * From Movings Where Value1 < level2 AND PREV >= level2
                '   This statement creates a sell signal at the specified level
                ' //////////////////////////////////////////////////////////////////////////////////////////////////
                '   Generate a sell signal if appropriate
            ElseIf bSkipIndex = False And afData(i) < flevel2 And fPrevVal >= flevel2 Then
                '   Create a sell signal
                If bNewSignal(enuSignals.enuSignalsShort) Then
                    ' Mirrors the long case: the short is placed at the high level value, and
                    ' adding it arms the long side.
                    oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, i, flevel2, enuPCDChartZone.enuChartZoneSystemPlot)
                    lCurrSignal = enuSignals.enuSignalsShort
                    bNewSignal(enuSignals.enuSignalsLong) = True
                End If
                bSkipIndex = True
                '//////////////////////////////////////////////////////////////////////////////////////////////////
                '   Value1 < level1 AND PREV >= level1
                ' //////////////////////////////////////////////////////////////////////////////////////////////////
                '   Exit the Long position
            ElseIf fPrevVal >= fLevel1 And afData(i) < fLevel1 Then
                '   Generate an exit from a Long position if appropriate
                '   Create a new position on the other side if we are already
                '   positioned on another side
                If lCurrSignal = enuSignals.enuSignalsLong Or bFirstTime Then
                    lCurrSignal = 0
                    bNewSignal(enuSignals.enuSignalsLong) = True
                    bFirstTime = False
                End If
                bSkipIndex = False
                '//////////////////////////////////////////////////////////////////////////////////////////////////
                '   Value1 > level2 AND PREV <= level2
                ' //////////////////////////////////////////////////////////////////////////////////////////////////
            ElseIf fPrevVal <= flevel2 And afData(i) > flevel2 Then
                '   Generate an exit from a Short position if appropriate
                '   Create a new position on the other side if we are already
                '   positioned on another side
                If lCurrSignal = enuSignals.enuSignalsShort Or bFirstTime Then
                    lCurrSignal = 0
                    bNewSignal(enuSignals.enuSignalsShort) = True
                    bFirstTime = False
                End If
                bSkipIndex = False
            Else
                ' Clearing the flag here is what limits a crossing's block to a single bar.
                bSkipIndex = False
            End If
            '//////////////////////////////////////////////////////////////////////////////////////////////////
            '   Save the current value as a previous value
            '//////////////////////////////////////////////////////////////////////////////////////////////////
            fPrevVal = afData(i)
        Next i
        '//////////////////////////////////////////////////////////////////////////////////////////////////
        '   return the result
        '//////////////////////////////////////////////////////////////////////////////////////////////////
        GenerateSignalsSTOC = lFirstValidStoc
    End Function
    ' ***********************************************************************************
    ' end code
    ' ***********************************************************************************
End Class
