Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>This system confirms a trend reversal in the price trend when either a
''' crossover occurs in moving averages of volume-price trend or when both a crossover
''' occurs in moving averages of price and the same-direction crossover occurs in
''' the moving averages of volume-price trend.</summary>
Public Class CSystemVPTC
    Inherits CSystemBase

    Public Sub New()
        InitializeDescription("Volume Price Trend Crossover", "VPTC", "Signals when the short moving average of the volume price trend crosses its long moving average.")
        InitializeSystem(enuSystemClass.enuSystemClassMovingAverage)
        InitializeParameters(0, "VPT Periods", enuParamType.enuParamTypePeriod, 10)
        InitializeParameters(1, "Short Average", enuParamType.enuParamTypePeriod, 3)
        InitializeParameters(2, "Long Average", enuParamType.enuParamTypePeriod, 9)
        InitializeDisplaySettings(2, New String() {"Short Average", "Long Average"})
    End Sub


    ''' -----------------------------------------------------------------------------------
    ''' <summary>Return the number of bars before this system returns valid signals.</summary>
    ''' <param name="afMaxParm">Return maximum values for the system parameters.</param>
    ''' <returns>Number of bars before signals begin</returns>
    ''' -----------------------------------------------------------------------------------
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer

        ' Passed to the exception filter and appended to the logged stack text.
        Dim sNtvXcptInfo As String = String.Empty   'Native Exception Info
        Dim nRecsBeforeSignals As Integer       'Number of records to reject before
        'signals begin
        '
        'Return the number of records in the warmup period
        '-------------------------------------------------
        Try
            ' Warm-up is the longer of the two average periods plus the VPT period, e.g. VPT 10
            ' with averages 3 and 9 gives 9 + 10 = 19 bars.
            nRecsBeforeSignals = System.Math.Max(CInt(afMaxParm(1)),
                                                 CInt(afMaxParm(2))) + CInt(afMaxParm(0))
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNtvXcptInfo)
            ' Exceptions that pass the filter are logged, not rethrown, and the count stays at its
            ' Integer default of 0.
            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNtvXcptInfo, False)
        End Try

        ' Returns 0 if the assignment above threw, so callers see no warm-up rather than an error.
        Return (nRecsBeforeSignals)

    End Function

    ''' -----------------------------------------------------------------------------------
    ''' <summary>Creates a signal array that is timed at
    ''' the actual trend reversal. If a crossover occurs in moving averages of
    ''' volume-price trend or if both a crossover occurs in moving averages of price
    ''' and the same-direction crossover occurs in the moving averages of volume-price
    ''' trend, then the current price has reversed its trend.</summary>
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
            ' With bPlot False and no plot object, RunSignals only fills oSignals and never
            ' touches oPlot.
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
            ' Runs over every record, 0 to NumRec - 1. With no records the end index is -1, so
            ' RunSignals exits at once.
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
    ''' 1. Compute Volume-Price Trend (VPT) for the base sequence
    ''' 2. Compute 2 moving averages of the VPT
    ''' 3. Call a procedure from modSystemSignals that detects
    '''    crossovers and time them to create the buy/sell signals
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
        Dim floVolPcTrend() As Single               'The Volume Price Trend array
        ' Average over parameter 1, which the check below forces to be the shorter period.
        Dim flo3DayMovAvg() As Single               'The mov avg array
        ' Average over parameter 2, the longer period.
        Dim fhi3DayMovAvg() As Single               'The mov avg array
        Dim lMaxDataNeeded As Integer               'Max periods to lookback
        Dim lMaxNumRec As Integer                   'Max number of records to process
        '
        '-----------------------------------------------
        'Check if no records are available
        If lEndRec < lStartRec Then Exit Sub

        'Check the parameter values
        If (mafParamValue(1) >= mafParamValue(2)) Then
            ' A short period that is not strictly below the long one gives no crossover pair, so
            ' no signals are made.
            Exit Sub
        End If

        'Check if there are enough records
        lMaxDataNeeded = System.Math.Max(CInt(mafParamValue(1)),
                                         CInt(mafParamValue(2))) + CInt(mafParamValue(0)) - 1
        ' lMaxDataNeeded is a lookback, not a count. E.g. start 0, VPT 10, averages 3 and 9 gives
        ' 9 + 10 - 1 = 18, so the end index must be at least 18 (19 records).
        If (lStartRec + lMaxDataNeeded) > lEndRec Then Exit Sub 'Not enough records for processing
        ' Inclusive count of records from lStartRec to lEndRec.
        lMaxNumRec = lEndRec - lStartRec + 1

        'Compute the volume price trend
        '------------------------------
        If Not (oIndicators.indVolumePriceTrend _
            (lStartRec,
             lMaxNumRec,
             oDP.ArrClose,
             oDP.ArrVolume,
             CInt(mafParamValue(0)),
             floVolPcTrend)) Then Exit Sub

        'Compute the first moving average
        '--------------------------------
        If Not oIndicators.indSimpleMovAvg _
            ((lStartRec + CInt(mafParamValue(0))),
             (lMaxNumRec - CInt(mafParamValue(0))),
             floVolPcTrend,
             CInt(mafParamValue(1)),
             flo3DayMovAvg) Then
            ' Both averages start parameter 0 records after lStartRec and cover that many fewer
            ' records, so they skip the first VPT records.
            Exit Sub
        End If

        'Compute the second moving average
        '---------------------------------
        If Not oIndicators.indSimpleMovAvg _
            ((lStartRec + CInt(mafParamValue(0))),
             (lMaxNumRec - CInt(mafParamValue(0))),
             floVolPcTrend,
             CInt(mafParamValue(2)),
             fhi3DayMovAvg) Then
            ' A failed indicator step exits before any signal is written, leaving oSignals as it
            ' was.
            Exit Sub
        End If

        'Call the routine that returns the crossover-timed
        'buy/sell signals
        CrossoverSignals((lStartRec + lMaxDataNeeded), lEndRec, flo3DayMovAvg, fhi3DayMovAvg, oSignals)

        'Plot the signals
        If bPlot = True Then
            'Compute the top and bottom of the graph
            fLineBottoms = oIndicators.indMinArray(lStartRec, lMaxNumRec, flo3DayMovAvg, fhi3DayMovAvg)
            ' Bottoms and tops take both averages over the whole range, so one scale fits both
            ' lines.
            fLineTops = oIndicators.indMaxArray(lStartRec, lMaxNumRec, flo3DayMovAvg, fhi3DayMovAvg)

            'Plot the graph for the DPs
            oPlot.PlotFullScaleAuto(fLineBottoms, fLineTops)

            'Plot the graph for the moving averages
            oPlot.PlotFullIndicator(lStartRec + lMaxDataNeeded, lEndRec, flo3DayMovAvg,
                                    manLineColor(0), manLineStyle(0), manLineWidth(0), fLineBottoms, fLineTops)
            ' Both averages are drawn only from lStartRec + lMaxDataNeeded, the first record where
            ' crossovers are timed, so the warm-up stretch is not drawn.
            oPlot.PlotFullIndicator(lStartRec + lMaxDataNeeded, lEndRec, fhi3DayMovAvg,
                                    manLineColor(1), manLineStyle(1), manLineWidth(1), fLineBottoms, fLineTops)

            'Plot the buy/sell chars
            oPlot.PlotFullSignals(oSignals, fLineBottoms, fLineTops)

        End If

    End Sub

End Class
