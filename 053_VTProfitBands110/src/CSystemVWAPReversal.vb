' Produces reversal signals when a bar pierces one chosen VWAP deviation band, lower or upper, and
' closes back inside it. CreateSignals and CreatePlot both delegate to the private RunSignals, one
' for a given range without drawing and the other for every record with drawing. RunSignals takes
' VWAP and six bands from CVWAPBandsIndicator.indVWAPBands and then tests only the pair picked by
' the Band parameter. It also draws only that pair, plus VWAP, through CVWAPIndicator.PlotBand.
' Parameters are read by position from mafParamValue, so the constructor's order is shared by
' every method.
Imports ZenveLor
''' <summary>
''' Summary of CSystemVWAPReversal.
''' </summary>
Public Class CSystemVWAPReversal
    Inherits ZenveLor.CSystemBase

    ''' <summary>
    ''' Parameter order sets the mafParamValue indexes: 0 Boundary, 1 Boundary Periods, 2 Method, 3
    ''' Band, 4 Deviation Periods, 5 Deviation Factor, 6 Hide Bands. Unlike the pull-back system,
    ''' index 3 here is the band choice and index 4 is the deviation window.
    ''' </summary>
    Public Sub New()
        InitializeDescription("VWAP Reversal", "VWAPReversal", "Long when a bar dips under the chosen lower VWAP band and closes back above it; short when a bar rises over the upper band and closes back below it.")
        InitializeSystem(enuSystemClass.enuSystemClassOscillator)
        ' Defaults are 1, 1, 1, 1, 20, 1 and 0, so by default the first band pair is used with a
        ' 20-record deviation window.
        InitializeParameters(7, New String() {"Boundary", "Boundary Periods", "Method", "Band", "Deviation Periods", "Deviation Factor", "Hide Bands"}, _
                             New enuParamType() {enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeBoolean}, _
                             New Single() {1, 1, 1, 1, 20, 1, 0})
        ' Entries 0 to 6 map to the line color, style and width arrays that RunSignals indexes
        ' when plotting: VWAP, lower 1 to 3, upper 1 to 3.
        InitializeDisplaySettings(7, New String() {"VWAP", "Lower Band 1", "Lower Band 2", "Lower Band 3", "Upper Band 1", "Upper Band 2", "Upper Band 3"})
    End Sub

    '----- mafParamValue(0) = Boundary period
    '----- mafParamValue(2) = Method: 1=Standard, 2=Anchored, 3=Price
    '----- mafParamValue(3) = Bands: 1=First, 2=Second, 3=Third
    '----- mafParamValue(6) = Disable Plotting: 0=Plot bands, 1=No plottings

    Public Overrides Function WarmupPeriod( _
      ByRef afMaxParm() As Single) As Integer

        'HISTORY:   12/12/2007, Created

        Const sSOURCE As String = "WarmupPeriod()"
        ' Filled by the exception filter. An exception the filter accepts is logged and swallowed,
        ' and the function returns 0. Others propagate.
        Dim sNativeStackTrace As String = String.Empty

        ' The warmup equals the Deviation Periods value, 20 by default.
        Try

            '----- Maximum Param Values
            Return CInt(Me.mafParamValue(4))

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
    ''' Evaluates signals over the caller's range only. No plot object is passed and plotting is
    ''' off.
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
    ''' Covers records 0 to NumRec - 1 and plots. Signals are still added to oSignals on this path.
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
    ''' oPlot may be Nothing when bPlot is False, because it is only touched inside the plotting
    ''' block.
    ''' </summary>
    Private Sub RunSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, _
      ByVal oDP As CNSDPBase, ByVal oSignals As IOTSignals, ByVal oIndicators As CIndicatorLibBase, _
      ByVal oPlot As IOTSystemPlot, ByVal bPlot As Boolean)

        'HISTORY:   01/28/2014,     ,           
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

        Dim nBand As Integer

        Dim nBoundaryPeriod As Integer

        '----- Volume Weighted Distance Sum (VWAP Order Distance)

        '----- Get VWAP
        nBoundaryPeriod = CInt(Me.mafParamValue(0) + 1)

        ' Index 4 supplies the deviation window and index 5 the factor. On a False return nothing
        ' is signalled or drawn.
        If Not CVWAPBandsIndicator.indVWAPBands(oDP, oIndicators, nStartRec, nEndRec - nStartRec + 1, nBoundaryPeriod, _
                CInt(Me.mafParamValue(1)), CInt(Me.mafParamValue(2)), CInt(Me.mafParamValue(4)), Me.mafParamValue(5), oDP.ArrDate, oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, oDP.ArrVolume, _
                afStdL3, afStdL2, afStdL1, afVWAP, afStdH1, afStdH2, afStdH3, aanBoundary) Then
            Exit Sub
        End If

        ' Assigning a Single to an Integer rounds to the nearest whole number, with halves going
        ' to the even neighbour. So 1.4 selects band 1, and 2.5 selects band 2.
        nBand = Me.mafParamValue(3)

        'Start on record 2
        For i As Integer = nStartRec + 1 To nEndRec

            ' The loop starts at nStartRec + 1, so the first record of the range never gets a
            ' signal. Example with band 1: L1 = 98, low 97.5, close 98.2 gives a long. The short
            ' test runs only if the long test fails.
            If nBand = 1 Then
                If (oDP.Low(i) < afStdL1(i) AndAlso oDP.Close(i) > afStdL1(i)) Then
                    Call oSignals.AddSignal(enuSignals.enuSignalsLong, i)
                ElseIf (oDP.High(i) > afStdH1(i) AndAlso oDP.Close(i) < afStdH1(i)) Then
                    Call oSignals.AddSignal(enuSignals.enuSignalsShort, i)
                End If
            ElseIf nBand = 2 Then
                ' Same pierce-and-close-back test, applied to the second band pair.
                If ((oDP.Low(i) < afStdL2(i) AndAlso oDP.Close(i) > afStdL2(i))) Then
                    Call oSignals.AddSignal(enuSignals.enuSignalsLong, i)
                ElseIf ((oDP.High(i) > afStdH2(i) AndAlso oDP.Close(i) < afStdH2(i))) Then
                    Call oSignals.AddSignal(enuSignals.enuSignalsShort, i)
                End If
            ElseIf nBand = 3 Then
                ' Same test applied to the third, widest band pair.
                If ((oDP.Low(i) < afStdL3(i) AndAlso oDP.Close(i) > afStdL3(i))) Then
                    Call oSignals.AddSignal(enuSignals.enuSignalsLong, i)
                ElseIf ((oDP.High(i) > afStdH3(i) AndAlso oDP.Close(i) < afStdH3(i))) Then
                    Call oSignals.AddSignal(enuSignals.enuSignalsShort, i)
                End If
            Else
                ' A band value outside 1 to 3 leaves the loop on its first pass, so no signals are
                ' produced at all.
                Exit For
            End If

        Next i

        ' VWAP is plotted whenever plotting is on, whatever the band choice.
        If bPlot Then
            Call CVWAPIndicator.PlotBand(oPlot, oDP.Periodicity, _
                nBoundaryPeriod, oDP.NumRec, afVWAP, aanBoundary, Me.manLineColor(0), Me.manLineStyle(0), Me.manLineWidth(0))

            If Me.mafParamValue(6) = 0 Then
                ' Only the pair that drives signals is drawn. A band value outside 1 to 3 draws no
                ' bands even when Hide Bands is 0.
                If nBand = 1 Then
                    Call CVWAPIndicator.PlotBand(oPlot, oDP.Periodicity, _
                nBoundaryPeriod, oDP.NumRec, afStdL1, aanBoundary, Me.manLineColor(1), Me.manLineStyle(1), Me.manLineWidth(1))

                    Call CVWAPIndicator.PlotBand(oPlot, oDP.Periodicity, _
                nBoundaryPeriod, oDP.NumRec, afStdH1, aanBoundary, Me.manLineColor(4), Me.manLineStyle(4), Me.manLineWidth(4))
                ElseIf nBand = 2 Then
                    Call CVWAPIndicator.PlotBand(oPlot, oDP.Periodicity, _
                nBoundaryPeriod, oDP.NumRec, afStdL2, aanBoundary, Me.manLineColor(2), Me.manLineStyle(2), Me.manLineWidth(2))
                    Call CVWAPIndicator.PlotBand(oPlot, oDP.Periodicity, _
                nBoundaryPeriod, oDP.NumRec, afStdH2, aanBoundary, Me.manLineColor(5), Me.manLineStyle(5), Me.manLineWidth(5))
                ElseIf nBand = 3 Then
                    Call CVWAPIndicator.PlotBand(oPlot, oDP.Periodicity, _
                nBoundaryPeriod, oDP.NumRec, afStdL3, aanBoundary, Me.manLineColor(3), Me.manLineStyle(3), Me.manLineWidth(3))
                    Call CVWAPIndicator.PlotBand(oPlot, oDP.Periodicity, _
                nBoundaryPeriod, oDP.NumRec, afStdH3, aanBoundary, Me.manLineColor(6), Me.manLineStyle(6), Me.manLineWidth(6))
                End If
            End If

        End If

    End Sub

End Class
