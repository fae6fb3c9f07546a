Option Strict Off
Option Explicit On


Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>The System uses the Volume Price Trend (A modified version of OBV
'''	(On-Balance volume). The computation for each day is modified by the percentage
'''	volume price trend change from the day before with upper and lower bounds derived
'''	from the volume (computed as a user specified percentage of the moving average
'''	from the volume). A buy signal is generated when the percentage volume price trend
'''	crosses the upper bound line. A sell signal is generated when the percentage VPT
'''	crosses the lower bound line.</summary>
Public Class CSystemVPTT
    Inherits CSystemBase

    Public Sub New()
        InitializeDescription("Volume Price Trend Bounds", "VPTT", "Buys when the volume price trend crosses above a percent of the volume average, sells when it crosses below the negative of it.")
        InitializeSystem(enuSystemClass.enuSystemClassTrend)
        InitializeParameters(0, "VPT Periods", enuParamType.enuParamTypePeriod, 10)
        InitializeParameters(1, "Volume Average Periods", enuParamType.enuParamTypePeriod, 20)
        InitializeParameters(2, "Bound Percent", enuParamType.enuParamTypeFloat, 25)
        InitializeDisplaySettings(3, New String() {"VPT", "Upper Bound", "Lower Bound"})
    End Sub


    ''' -----------------------------------------------------------------------------------
    ''' <summary>Return the number of bars before this system returns valid signals.</summary>
    ''' <param name="afMaxParm">Return maximum values for the system parameters.</param>
    ''' <returns>Number of bars before signals begin</returns>
    ''' -----------------------------------------------------------------------------------
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer

        Dim sNtvXcptInfo As String = String.Empty   'Native Exception Info
        Dim lRecsBeforeSignals As Integer       'Number of records to reject before
        'signals begin
        '
        'Return the number of records in the warmup period
        '-------------------------------------------------
        Try
            ' E.g. a VPT period of 10 and volume average of 20 gives 30 bars. That matches
            ' RunSignals, whose first processed index from start 0 is 10 + 20 - 1 = 29, the 30th
            ' record.
            lRecsBeforeSignals = CInt(afMaxParm(0)) +
           CInt(afMaxParm(1))
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNtvXcptInfo)
            ' The exception is logged and swallowed, and the warm-up returned is 0.
            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNtvXcptInfo, False)
        End Try

        Return (lRecsBeforeSignals)

    End Function

    ''' -----------------------------------------------------------------------------------
    ''' <summary>A buy (sell) signal is generated when the percentage volume price trend
    ''' crosses the upper (lower) bound. The upper bound is computed by using the moving
    ''' average from the volume indicator plotted on the daily price chart.
    ''' We add a user-defined percent of the moving average from the volume for the
    ''' value of the upper bound and subtract a user-defined percent of the moving
    ''' average from the volume for the value of the lower bound.</summary>
    ''' <param name="lStartRec">The record to start processing at</param>
    ''' <param name="lEndRec">The record to end processing before</param>
    ''' <param name="oDP">The current cNSDP object</param>
    ''' <param name="oSignals">The cSignals object to store signals in</param>
    ''' <param name="oIndicators">Instance of indicator class</param>
    ''' -----------------------------------------------------------------------------------
    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer,
                                       ByVal lEndRec As Integer,
                                       ByVal oDP As CNSDPBase,
                                       ByVal oSignals As CSignalsBase,
                                       ByVal oIndicators As CIndicatorLibBase)

        Dim sNtvXcptInfo As String = String.Empty   'Native Exception Info
        '
        'Create the signals
        '------------------
        Try
            ' Signals only. oPlot stays unused because bPlot is False.
            RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNtvXcptInfo)
            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNtvXcptInfo, False)
        End Try

    End Sub

    ''' -----------------------------------------------------------------------------------
    ''' <summary>Creates a plot for the system on the indicator chart</summary>
    ''' <param name="oDP">The cNSDP to work against</param>
    ''' <param name="oSignals">The Signals object to use</param>
    ''' <param name="oIndicators">Instance of indicator class</param>
    ''' <param name="oPlot">The IOTSystemPlot object to draw on</param>
    ''' -----------------------------------------------------------------------------------
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase,
                                    ByVal oSignals As CSignalsBase,
                                    ByVal oIndicators As CIndicatorLibBase,
                                    ByVal oPlot As CSystemPlotBase)

        Dim sNtvXcptInfo As String = String.Empty   'Native Exception Info
        '
        'Plot the system
        '---------------
        Try
            ' Covers all records. NumRec 0 gives an end of -1, which RunSignals rejects.
            RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNtvXcptInfo)
            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNtvXcptInfo, False)
        End Try

    End Sub

    ''' -----------------------------------------------------------------------------------
    ''' <summary>The actual procedure to run the signals and/or plot</summary>
    ''' <param name="lStartRec">The record to start processing at</param>
    ''' <param name="lEndRec">The record to end processing before</param>
    ''' <param name="oDP">The current cNSDP object</param>
    ''' <param name="oSignals">The cSignals object to store signals in.</param>
    ''' <param name="oIndicators">Instance of indicator class</param>
    ''' <param name="oPlot">The cSystemPlot object to draw the plot in. Can be nothing if bPlot = False</param>
    ''' <param name="bPlot">Flag that indicates if plotting is done</param>
    ''' <remarks>
    ''' 1. Compute volume price trend
    ''' 2. Compute a moving average using volume
    ''' 3. Compute upper and lower bounds which are moving averages of volume and
    '''    use a UserInput percentage of the volume MA as the bound
    ''' 4. Time trend signals with the bounds
    ''' </remarks>
    ''' -----------------------------------------------------------------------------------
    Private Sub RunSignals(ByVal lStartRec As Integer,
                           ByVal lEndRec As Integer,
                           ByVal oDP As CNSDPBase,
                           ByVal oSignals As IOTSignals,
                           ByVal oIndicators As CIndicatorLibBase,
                           ByVal oPlot As IOTSystemPlot,
                           ByVal bPlot As Boolean)

        Dim fLineTops() As Single                   'Constant Line Value
        Dim fLineBottoms() As Single                'Constant Line Value
        Dim fLowerBound() As Single                 'The Low Bound
        Dim fUpperBound() As Single                 'The Up Bound
        Dim f3DayMovAvg() As Single                 'The mov avg array
        Dim fVolPcTrend() As Single                 'The Volume Price Trend array
        Dim lStartProcRec As Integer                'First record available for processing
        Dim lMaxNumRec As Integer                   'Max number of records to process
        Dim i As Integer                            'Loop Counter
        Dim iVolMovAvgPeriods As Integer            'The periods of the volume MA
        Dim iPeriods As Integer                     'The VPT periods
        Dim fPercVolAvg As Single                   'Percentage of Volume moving Average Periods
        '
        'Get the periods of the moving average
        iPeriods = CInt(mafParamValue(0))
        ' Period of the volume average, which also delays the first processed record.
        iVolMovAvgPeriods = CInt(mafParamValue(1))
        ' Parameter 2 is a percentage, so 25 becomes 0.25.
        fPercVolAvg = mafParamValue(2) / 100
        '
        '-----------------------------------------------
        'Check if no records are available
        If lEndRec < lStartRec Then Exit Sub
        '
        'Determine the first record for processing
        lStartProcRec = lStartRec + iPeriods + iVolMovAvgPeriods - 1
        ' Inclusive record count, used only for the plot scale.
        lMaxNumRec = lEndRec - lStartRec + 1

        'Compute the volume price trend
        '------------------------------
        If Not (oIndicators.indVolumePriceTrend _
            (lStartRec,
             lEndRec - lStartRec + 1,
             oDP.ArrClose,
             oDP.ArrVolume,
             iPeriods,
             fVolPcTrend)) Then Exit Sub

        'Compute the moving average of the volume
        '----------------------------------------
        If Not oIndicators.indSimpleMovAvg _
            ((lStartRec + iPeriods),
             (lEndRec - lStartRec - iPeriods + 1),
             oDP.ArrVolume,
             iVolMovAvgPeriods,
             f3DayMovAvg) Then
            ' The volume average starts parameter 0 records after lStartRec and covers the rest of
            ' the range.
            Exit Sub
        End If

        'Compute the bounds
        '------------------
        '
        ReDim fUpperBound(lEndRec)
        ' Sized to lEndRec + 1 so indexes match the VPT array. Entries before lStartProcRec stay
        ' 0.
        ReDim fLowerBound(lEndRec)

        ' E.g. start 0, VPT 10, average 20 gives a first bound at index 29. If that index is past
        ' lEndRec, the loop does not run.
        For i = lStartProcRec To lEndRec
            fUpperBound(i) = f3DayMovAvg(i) * fPercVolAvg
            ' The lower bound is always the exact negative of the upper bound.
            fLowerBound(i) = -f3DayMovAvg(i) * fPercVolAvg
        Next i

        'Time the signals
        '-----------------
        Call TrendSignalsWithBounds(lStartProcRec, lEndRec, fUpperBound, fVolPcTrend, oSignals)

        ' Plotting comes after signal timing, so PlotFullSignals draws the finished signals.
        If bPlot = True Then

            'Compute the top and bottom of the graph
            '-----------------------------------------
            fLineBottoms = oIndicators.indMinArray(lStartRec, lMaxNumRec, fVolPcTrend, fLowerBound)
            ' The scale takes the VPT and both bounds from lStartRec over the whole range.
            fLineTops = oIndicators.indMaxArray(lStartRec, lMaxNumRec, fVolPcTrend, fUpperBound)

            'Set the scale of the graph
            oPlot.PlotFullScaleAuto(fLineBottoms, fLineTops)

            'Plot the graph for the signals (volume price trend)
            oPlot.PlotFullIndicator(lStartProcRec, lEndRec, fVolPcTrend,
                                    manLineColor(0), manLineStyle(0), manLineWidth(0), fLineBottoms, fLineTops)
            ' Bounds are drawn from lStartProcRec, skipping their unfilled zero entries.
            oPlot.PlotFullIndicator(lStartProcRec, lEndRec, fUpperBound,
                                    manLineColor(1), manLineStyle(1), manLineWidth(1), fLineBottoms, fLineTops)
            oPlot.PlotFullIndicator(lStartProcRec, lEndRec, fLowerBound,
                                    manLineColor(2), manLineStyle(2), manLineWidth(2), fLineBottoms, fLineTops)

            'Plot the buy/sell chars
            oPlot.PlotFullSignals(oSignals, fLineBottoms, fLineTops)

        End If

        Exit Sub
        '
    End Sub

End Class
