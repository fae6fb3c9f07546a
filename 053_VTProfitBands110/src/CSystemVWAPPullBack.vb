' Generates long and short signals by comparing each bar, and a volume-weighted average of recent
' closes, with bands placed at multiples of a deviation around VWAP; it can also draw those bands.
' CreateSignals and CreatePlot both pass control to the private RunSignals and differ only in the
' record range and whether a plot target is given. RunSignals gets VWAP and six band arrays from
' CVWAPBandsIndicator.indVWAPBands, builds its own weighted close from two summations, tests the
' first and second bands, and then hands arrays to CVWAPIndicator.PlotBand. Every method reads
' settings by position from mafParamValue, so the parameter order declared in the constructor is
' state they all share.
Imports ZenveLor
''' <summary>
''' Summary of CSystemVWAPPullBack.
''' </summary>
Public Class CSystemVWAPPullBack
    Inherits ZenveLor.CSystemBase

    ''' <summary>
    ''' Declares seven parameters whose order fixes the mafParamValue indexes used below: 0
    ''' Boundary, 1 Boundary Periods, 2 Method, 3 Deviation Periods, 4 Average Periods, 5 Deviation
    ''' Factor, 6 Hide Bands.
    ''' </summary>
    Public Sub New()
        InitializeDescription("VWAP Pull Back", "VWAPPullBack", "Long when the volume weighted close of the last bars is under the first or second lower band and a bar dips under that band and closes above it; short the mirror image at the upper bands.")
        InitializeSystem(enuSystemClass.enuSystemClassOscillator)
        ' Defaults are 1, 1, 1, 20, 10, 1 and 0. Inserting or reordering a name here silently
        ' shifts which value WarmupPeriod and RunSignals read.
        InitializeParameters(7, New String() {"Boundary", "Boundary Periods", "Method", "Deviation Periods", "Average Periods", "Deviation Factor", "Hide Bands"}, _
                             New enuParamType() {enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeBoolean}, _
                             New Single() {1, 1, 1, 20, 10, 1, 0})
        ' The seven display entries are indexes 0 to 6 of manLineColor, manLineStyle and
        ' manLineWidth: VWAP, then lower bands 1 to 3, then upper bands 1 to 3. RunSignals relies
        ' on that order when plotting.
        InitializeDisplaySettings(7, New String() {"VWAP", "Lower Band 1", "Lower Band 2", "Lower Band 3", "Upper Band 1", "Upper Band 2", "Upper Band 3"})
    End Sub

    '----- mafParamValue(0) = Boundary period
    '----- mafParamValue(2) = Method: 1=Standard, 2=Anchored, 3=Price
    '----- mafParamValue(4) = Volume Periods
    '----- mafParamValue(6) = Disable Plotting: 0=Plot bands, 1=No plottings
    Public Overrides Function WarmupPeriod( _
      ByRef afMaxParm() As Single) As Integer

        'HISTORY:   12/12/2007, Created

        Const sSOURCE As String = "WarmupPeriod()"
        ' The exception filter fills this with native stack text, which is appended to the logged
        ' trace. Exceptions the filter accepts are logged and swallowed, so the function then
        ' returns 0. Exceptions it rejects propagate to the caller.
        Dim sNativeStackTrace As String = String.Empty

        ' The warmup is the deviation window plus the averaging window. With the defaults this is
        ' 20 + 10 = 30 records.
        Try

            '----- Maximum Param Values
            Return CInt(Me.mafParamValue(3) + Me.mafParamValue(4))

        Catch e As Exception When modOTError.FilterNativeException( _
          System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStackTrace)

            'Log the error.
            Call modOTError.LogError( _
              e, _
              Err.Number, _
              Err.Description, _
              e.StackTrace & _
              mcsNEWLINE & mcsNEWLINE & "NATIVE EXCEPTION INFO/STACK:" & mcsNEWLINE & _
              sNativeStackTrace, False)
        End Try

    End Function

    ''' <summary>
    ''' Runs the signal logic over only the requested record range, with no plot target and plotting
    ''' switched off.
    ''' </summary>
    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, _
      ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, _
      ByVal oIndicators As CIndicatorLibBase)

        'HISTORY:   12/12/2007, Created

        Const sPROCEDURE As String = "CreateSignals()"
        Dim sNativeStackTrace As String = String.Empty

        Try

            ' Call RunSignals
            Call RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)

        Catch e As Exception When modOTError.FilterNativeException( _
          System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStackTrace)

            'Log the error.
            Call modOTError.LogError( _
              e, Err.Number, Err.Description, _
              e.StackTrace & _
              mcsNEWLINE & mcsNEWLINE & "NATIVE EXCEPTION INFO/STACK:" & mcsNEWLINE & _
              sNativeStackTrace, False)
        End Try

    End Sub

    ''' <summary>
    ''' Recomputes everything over all records, 0 to NumRec - 1, and draws the bands. Signals are
    ''' added to oSignals here as well.
    ''' </summary>
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, _
      ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)

        'HISTORY:   12/12/2007, Created

        Const sPROCEDURE As String = "CreatePlot()"
        Dim sNativeStackTrace As String = String.Empty

        Try

            ' Call RunSignals
            Call RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)

        Catch e As Exception When modOTError.FilterNativeException( _
          System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStackTrace)

            'Log the error.
            Call modOTError.LogError( _
              e, Err.Number, Err.Description, _
              e.StackTrace & _
              mcsNEWLINE & mcsNEWLINE & "NATIVE EXCEPTION INFO/STACK:" & mcsNEWLINE & _
              sNativeStackTrace, False)
        End Try

    End Sub

    ''' <summary>
    ''' Shared worker for both entry points. oPlot is used only when bPlot is True, so CreateSignals
    ''' may pass Nothing.
    ''' </summary>
    Private Sub RunSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, _
      ByVal oDP As CNSDPBase, ByVal oSignals As IOTSignals, ByVal oIndicators As CIndicatorLibBase, _
      ByVal oPlot As IOTSystemPlot, ByVal bPlot As Boolean)

        'HISTORY:   01/27/2014,     ,           
        '           Plot VWAP Bands
        '           02/20/2014,     ,           User select method

        Dim afStdL3() As Single
        Dim afStdL2() As Single
        Dim afStdL1() As Single
        Dim afStdH1() As Single
        Dim afStdH2() As Single
        Dim afStdH3() As Single

        Dim afVWAP() As Single

        afStdL3 = Nothing
        afStdL2 = Nothing
        afStdL1 = Nothing
        afStdH1 = Nothing
        afStdH2 = Nothing
        afStdH3 = Nothing
        afVWAP = Nothing

        Dim aanBoundary() As Integer

        Dim afAVWP() As Single
        Dim afVol() As Single

        Dim afVDSum() As Single
        Dim afVDSumVol() As Single

        Dim nBoundaryPeriod As Integer

        '----- Volume Weighted Distance Sum (VWAP Order Distance)

        '----- Get VWAP
        nBoundaryPeriod = CInt(Me.mafParamValue(0) + 1)

        ' The count argument is nEndRec - nStartRec + 1, so the bands cover exactly nStartRec
        ' through nEndRec. The Deviation Periods value (index 3) feeds the deviation, and the
        ' factor comes from index 5. A False result ends the method with no signals and no plot.
        If Not CVWAPBandsIndicator.indVWAPBands(oDP, oIndicators, nStartRec, nEndRec - nStartRec + 1, nBoundaryPeriod, _
                CInt(Me.mafParamValue(1)), CInt(Me.mafParamValue(2)), CInt(Me.mafParamValue(3)), Me.mafParamValue(5), oDP.ArrDate, oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, oDP.ArrVolume, _
                afStdL3, afStdL2, afStdL1, afVWAP, afStdH1, afStdH2, afStdH3, aanBoundary) Then
            Exit Sub
        End If

        ' Sized so that index nEndRec is valid. Entries before nStartRec stay 0.
        ReDim afVDSumVol(nEndRec)

        For i As Integer = nStartRec To nEndRec

            afVDSumVol(i) = oDP.Close(i) * oDP.Volume(i)
        Next

        ' Summing close times volume, and then volume alone, over the Average Periods window gives
        ' the numerator and denominator of the weighted close. If either summation fails, no
        ' signals are produced.
        If oIndicators.indSummation(nStartRec, nEndRec, Me.mafParamValue(4), afVDSumVol, afVDSum) = False Then
            Exit Sub
        End If

        If oIndicators.indSummation(nStartRec, nEndRec, Me.mafParamValue(4), oDP.ArrVolume, afVol) = False Then
            Exit Sub
        End If

        ReDim afAVWP(nEndRec)

        For i As Integer = nStartRec To nEndRec

            ' Zero summed volume would divide by zero, so the average is forced to 0. Zero sits
            ' below any positive lower band, which leaves only the wick test deciding a long.
            If afVol(i) = 0 Then
                afAVWP(i) = 0
            Else
                ' Example: if the window covers closes 10 and 12 with volumes 100 and 300, the
                ' result is (1000 + 3600) / 400 = 11.5.
                afAVWP(i) = afVDSum(i) / afVol(i)
            End If

            ' AndAlso binds tighter than OrElse, so this reads as (band 1 test) OrElse (band 2
            ' test). Each test needs three things: the weighted close below the band, the low
            ' below it, and the close above it. Example: L1 = 98, L2 = 96, weighted close 97, low
            ' 97.5, close 98.5 gives a long through band 1.
            If afAVWP(i) < afStdL1(i) AndAlso oDP.Low(i) < afStdL1(i) AndAlso oDP.Close(i) > afStdL1(i) OrElse _
               (afAVWP(i) < afStdL2(i) AndAlso oDP.Low(i) < afStdL2(i) AndAlso oDP.Close(i) > afStdL2(i)) Then
                Call oSignals.AddSignal(enuSignals.enuSignalsLong, i)
            ElseIf afAVWP(i) > afStdH1(i) AndAlso oDP.High(i) > afStdH1(i) AndAlso oDP.Close(i) < afStdH1(i) OrElse _
               (afAVWP(i) > afStdH2(i) AndAlso oDP.High(i) > afStdH2(i) AndAlso oDP.Close(i) < afStdH2(i)) Then
                ' The mirror test on upper bands 1 and 2 runs only when no long was found, so a
                ' bar never gets both signals.
                Call oSignals.AddSignal(enuSignals.enuSignalsShort, i)
            End If

        Next i

        ' VWAP is drawn whenever plotting is on, even when the bands are hidden.
        If bPlot Then
            Call CVWAPIndicator.PlotBand(oPlot, oDP.Periodicity, _
                nBoundaryPeriod, oDP.NumRec, afVWAP, aanBoundary, Me.manLineColor(0), Me.manLineStyle(0), Me.manLineWidth(0))

            ' Hide Bands at 0 draws all six bands. Any other value leaves only the VWAP line.
            If Me.mafParamValue(6) = 0 Then
                Call CVWAPIndicator.PlotBand(oPlot, oDP.Periodicity, _
            nBoundaryPeriod, oDP.NumRec, afStdL1, aanBoundary, Me.manLineColor(1), Me.manLineStyle(1), Me.manLineWidth(1))
                Call CVWAPIndicator.PlotBand(oPlot, oDP.Periodicity, _
            nBoundaryPeriod, oDP.NumRec, afStdL2, aanBoundary, Me.manLineColor(2), Me.manLineStyle(2), Me.manLineWidth(2))
                Call CVWAPIndicator.PlotBand(oPlot, oDP.Periodicity, _
            nBoundaryPeriod, oDP.NumRec, afStdL3, aanBoundary, Me.manLineColor(3), Me.manLineStyle(3), Me.manLineWidth(3))
                Call CVWAPIndicator.PlotBand(oPlot, oDP.Periodicity, _
            nBoundaryPeriod, oDP.NumRec, afStdH1, aanBoundary, Me.manLineColor(4), Me.manLineStyle(4), Me.manLineWidth(4))
                Call CVWAPIndicator.PlotBand(oPlot, oDP.Periodicity, _
            nBoundaryPeriod, oDP.NumRec, afStdH2, aanBoundary, Me.manLineColor(5), Me.manLineStyle(5), Me.manLineWidth(5))
                Call CVWAPIndicator.PlotBand(oPlot, oDP.Periodicity, _
            nBoundaryPeriod, oDP.NumRec, afStdH3, aanBoundary, Me.manLineColor(6), Me.manLineStyle(6), Me.manLineWidth(6))
            End If

        End If

    End Sub

End Class
