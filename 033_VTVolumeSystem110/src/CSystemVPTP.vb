Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>This system uses volume price trend. VPT is a modified version of the
'''	Performance index (On-Balance volume = OBV) In VPT, each cumulative computation
'''	is modified by multiplying by the percentage change from the day before.
''' A peak filter is applied to the volume price trend to isolate the peaks for a valid
'''	trading signal.
''' Peak or valley in the VPT indicator defines a peak (valley) in the signal results.</summary>
Public Class CSystemVPTP
    Inherits CSystemBase

    Public Sub New()
        InitializeDescription("Volume Price Trend Peaks", "VPTP", "Signals at zigzag peaks (sell) and valleys (buy) of the volume price trend that lie beyond a percent of the volume average.")
        InitializeSystem(enuSystemClass.enuSystemClassOscillator)
        InitializeParameters(0, "VPT Periods", enuParamType.enuParamTypePeriod, 14)
        InitializeParameters(1, "Bound Percent", enuParamType.enuParamTypeFloat, 50)
        InitializeDisplaySettings(4, New String() {"VPT", "Upper Bound", "Lower Bound", "Zigzag"})
    End Sub


    ''' -----------------------------------------------------------------------------------
    ''' <summary>Volume Moving Average Periods</summary>
    ''' -----------------------------------------------------------------------------------
    '''
    Private Const VOLMOVAVGPERIODS As Short = 20

    ''' -----------------------------------------------------------------------------------
    ''' <summary>Zigzag Minimum Periods</summary>
    ''' -----------------------------------------------------------------------------------
    '''
    Private Const ZZMINPERIODS As Short = 5

    ''' -----------------------------------------------------------------------------------
    ''' <summary>Zigzag Percentage</summary>
    ''' -----------------------------------------------------------------------------------
    '''
    Private Const ZZPERCENTAGE As Short = 25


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
            ' E.g. a VPT period of 14 gives 14 + 20 + 3 = 37 bars.
            lRecsBeforeSignals = CInt(afMaxParm(0)) +
           VOLMOVAVGPERIODS + 3      'at least three days are need for ZigZag
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNtvXcptInfo)
            ' A logged exception leaves the count at 0, and 0 is returned.
            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNtvXcptInfo, False)
        End Try

        Return (lRecsBeforeSignals)

    End Function

    ''' -----------------------------------------------------------------------------------
    ''' <summary>Creates a signal array that has peaks or valleys in the VPT plotted
    ''' at the appropriate place in the signal results.</summary>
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
            ' Signals only. bPlot False means the plot arrays below are never filled.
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
            ' Plots the full data set. With NumRec 0, lMaxNumRec becomes 0 and RunSignals exits.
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
    ''' 1. Compute the volume price trend
    ''' 2. Compute the zig-zags of the sequence (the zigzag is used to mark peaks and
    '''    valleys in the price series)
    ''' 3. Compute the Moving average of volume
    ''' 4. Compute the upper and lower bounds of the MA of the volume movement
    ''' 5. Identify the VPT peaks or valleys on the
    '''		zig-zag of the sequence, and mark the peaks/valleys of the zig=zag as
    '''		buy/sell signal if according to the VPT, they are not rejected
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
        Dim flo3DayMovAvg() As Single               'The 20 Day Moving Average of Volumes
        Dim fUpperBound() As Single                 'The Upper Bound
        Dim fLowerBound() As Single                 'The Lower Bound
        Dim fVolPcTrend() As Single                 'The Volume Price Trend array
        Dim lZigZagDeDo() As Integer                'The dedo Value of each zigzag point
        Dim lZigZagTBO() As Integer                 'The tbo Value of each zigzag point
        Dim lMaxDataNeeded As Integer               'Max periods to lookback
        Dim lMaxNumRec As Integer                   'Max number of records to process
        Dim i As Integer                            'Loop Counter
        Dim iPeriods As Integer                     'The zigzag periods
        Dim fPercVolPriceTrend As Single            'VPT Percentage
        '
        iPeriods = CInt(mafParamValue(0))
        ' Parameter 1 is a percentage, so 50 becomes a factor of 0.5.
        fPercVolPriceTrend = mafParamValue(1) / 100
        '
        '-----------------------------------------------
        'Check if no records are available
        lMaxNumRec = lEndRec - lStartRec + 1
        ' Zero or negative means an empty or reversed range.
        If lMaxNumRec <= 0 Then Exit Sub


        'Check if there are enough records
        lMaxDataNeeded = lStartRec + iPeriods + VOLMOVAVGPERIODS
        ' Unlike a lookback, lMaxDataNeeded is an absolute index. E.g. start 0 with VPT period 14
        ' gives 34, so the end index must be at least 34.
        If lMaxDataNeeded > lEndRec Then Exit Sub 'Not enough records for processing

        'Compute the volume price trend
        '------------------------------
        If Not (oIndicators.indVolumePriceTrend _
                (lStartRec,
                 lMaxNumRec,
                 oDP.ArrClose,
                 oDP.ArrVolume,
                 iPeriods,
                 fVolPcTrend)) Then Exit Sub

        'Compute the 1 Zigzag of the sequence
        If Not (oIndicators.indZigZagOld _
            (lStartRec,
             lMaxNumRec,
             fVolPcTrend,
             fVolPcTrend,
             ZZPERCENTAGE,
             lZigZagDeDo,
             lZigZagTBO)) Then Exit Sub

        'Compute the moving average of the volume
        '-----------------------------------------
        If Not (oIndicators.indSimpleMovAvg _
            ((lStartRec + iPeriods - 1),
             (lMaxNumRec - iPeriods + 1),
             oDP.ArrVolume,
             VOLMOVAVGPERIODS,
             flo3DayMovAvg)) Then Exit Sub

        'Compute the upper and lower bounds of the MA of the volume movement
        '-------------------------------------------------------------------
        ReDim fUpperBound(lEndRec)
        ' Sized to lEndRec + 1 elements so the bounds share indexes with the price arrays. Entries
        ' before lMaxDataNeeded stay 0.
        ReDim fLowerBound(lEndRec)

        ' Bounds are filled only from lMaxDataNeeded, the same first record passed to
        ' PeakSignalsUsingZigZag.
        For i = lMaxDataNeeded To lEndRec
            ' Abs keeps the upper bound non-negative, and the lower bound mirrors it. E.g. an
            ' average of 1,000,000 at 0.5 gives +500,000 and -500,000.
            fUpperBound(i) = System.Math.Abs(flo3DayMovAvg(i)) * fPercVolPriceTrend
            fLowerBound(i) = -fUpperBound(i)
        Next i

        'Plot if necessary
        If bPlot = True Then
            ' The scale covers the VPT and both bounds, so all three lines fit.
            fLineBottoms = oIndicators.indMinArray(lMaxDataNeeded, lEndRec - lMaxDataNeeded + 1, fVolPcTrend, fLowerBound)
            fLineTops = oIndicators.indMaxArray(lMaxDataNeeded, lEndRec - lMaxDataNeeded + 1, fVolPcTrend, fUpperBound)

            ' VPT and bounds are drawn from lMaxDataNeeded, skipping records where the bounds are
            ' still 0.
            oPlot.PlotFullIndicator(lMaxDataNeeded, lEndRec, fVolPcTrend,
                                    manLineColor(0), manLineStyle(0), manLineWidth(0), fLineBottoms, fLineTops)
            oPlot.PlotFullIndicator(lMaxDataNeeded, lEndRec, fUpperBound,
                                    manLineColor(1), manLineStyle(1), manLineWidth(1), fLineBottoms, fLineTops)
            oPlot.PlotFullIndicator(lMaxDataNeeded, lEndRec, fLowerBound,
                                    manLineColor(2), manLineStyle(2), manLineWidth(2), fLineBottoms, fLineTops)
        End If

        ' This runs after the plot step because it takes fLineBottoms and fLineTops. With bPlot
        ' False those arrays are never assigned and are passed as Nothing.
        Call PeakSignalsUsingZigZag _
            (lMaxDataNeeded, lEndRec, fVolPcTrend, CType(oDP, COTDPBase).ArrTBO, fUpperBound, fLowerBound, ZZMINPERIODS, lZigZagDeDo, lZigZagTBO,
             oSignals, bPlot, oPlot, fLineBottoms, fLineTops, manLineColor, manLineStyle, manLineWidth, 3)

        If bPlot = True Then
            ' The final scale and signal marks use the VPT alone, not the bounds.
            oPlot.PlotFullScaleAuto(fVolPcTrend, fVolPcTrend)
            oPlot.PlotFullSignals(oSignals, fVolPcTrend, fVolPcTrend)
        End If

    End Sub

End Class
