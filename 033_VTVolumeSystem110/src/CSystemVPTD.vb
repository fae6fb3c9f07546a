Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>This system signals a trend reversal in the price trend when a divergence
'''	occurs between the volume price trend (VPT) and the price trend.</summary>
Public Class CSystemVPTD
    Inherits CSystemBase

    Public Sub New()
        InitializeDescription("Volume Price Trend Divergence", "VPTD", "Signals a trend reversal when the volume price trend diverges from the price at its zigzag peaks or valleys.")
        InitializeSystem(enuSystemClass.enuSystemClassDivergence)
        InitializeParameters(0, "VPT Periods", enuParamType.enuParamTypePeriod, 14)
        InitializeParameters(1, "Zigzag Percent", enuParamType.enuParamTypeFloat, 25)
        InitializeParameters(2, "Divergence Periods", enuParamType.enuParamTypePeriod, 50)
        InitializeDisplaySettings(2, New String() {"VPT", "Divergence"})
    End Sub


    ''' -----------------------------------------------------------------------------------
    ''' <summary>Return the number of bars before this system returns valid signals.</summary>
    ''' <param name="afMaxParm">Return maximum values for the system parameters.</param>
    ''' <returns>Number of bars before signals begin</returns>
    ''' -----------------------------------------------------------------------------------
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer

        Dim sNtvXcptInfo As String = String.Empty   'Native Exception Info
        Dim lRecsBeforeSignals As Integer           'Number of records to reject before signals begin
        '
        'Return the number of records in the warmup period
        '-------------------------------------------------
        Try
            ' Only the VPT period sets the warm-up here. The zigzag and divergence steps add no
            ' bars to it.
            lRecsBeforeSignals = CInt(afMaxParm(0))
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNtvXcptInfo)
            ' The logged exception is swallowed, and 0 is returned as the warm-up.
            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNtvXcptInfo, False)
        End Try

        Return (lRecsBeforeSignals)

    End Function

    ''' -----------------------------------------------------------------------------------
    ''' <summary>Creates a signal array that is timed at
    ''' the actual trend reversal. If a Divergence occurs between the volume price
    ''' trend (VPT) and the price trend, then the current price has reversed its trend.</summary>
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
            ' No plot object is passed, so GenericDivergence below gets oPlot as Nothing and bPlot
            ' False.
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
            ' With NumRec 0 the end index is -1, which the range check in RunSignals rejects.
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
    ''' 1. Compute VPT for the base sequence
    ''' 2. Compute the zig-zags of the sequence (the zigzag is used to mark peaks and
    '''    valleys in the price series)
    ''' 3. Call a procedure from modSystemSignals that detects
    '''    Divergence and times the buy/sell signals
    ''' </remarks>
    ''' -----------------------------------------------------------------------------------
    Private Sub RunSignals(ByVal lStartRec As Integer,
                           ByVal lEndRec As Integer,
                           ByVal oDP As CNSDPBase,
                           ByVal oSignals As IOTSignals,
                           ByVal oIndicators As CIndicatorLibBase,
                           ByVal oPlot As IOTSystemPlot,
                           ByVal bPlot As Boolean)

        Dim fVolPcTrend() As Single                 'The Volume Price Trend array
        Dim lZigZagDeDo() As Integer                'The dedo Value of each zigzag point
        Dim lZigZagTBO() As Integer                 'The tbo Value of each zigzag point
        Dim lRetVal As Integer                      'Return value from a function call
        '
        '-----------------------------------------------
        'Check if no records are available
        If (lStartRec > lEndRec) OrElse (lEndRec < 0) Then lRetVal = 1 Else lRetVal = 0
        If lRetVal Then Exit Sub

        'Compute the volume price trend
        If Not (oIndicators.indVolumePriceTrend _
            (lStartRec,
             lEndRec - lStartRec + 1,
             oDP.ArrClose,
             oDP.ArrVolume,
             CInt(mafParamValue(0)),
             fVolPcTrend)) Then
            ' Any failed indicator step exits before GenericDivergence, so no signals are written.
            Exit Sub
        End If

        'Compute the 0 Zigzag of the movement of the VPT
        If Not (oIndicators.indZigZagOld _
            (lStartRec,
             lEndRec - lStartRec + 1,
             fVolPcTrend,
             fVolPcTrend,
             mafParamValue(1),
             lZigZagDeDo,
             lZigZagTBO)) Then
            ' The zigzag runs on the VPT alone, passed as both input series. Parameter 1 goes in
            ' as given, with no division by 100.
            Exit Sub
        End If

        ' CType throws if oDP is not a COTDPBase. Parameter 2 is rounded to an Integer by CInt.
        ' oPlot is Nothing whenever bPlot is False.
        Call GenericDivergence _
            (lStartRec, lEndRec, fVolPcTrend, oDP.ArrClose, CType(oDP, COTDPBase).ArrTBO,
             0, 0, CInt(mafParamValue(2)),
             lZigZagDeDo, lZigZagTBO, bPlot, fVolPcTrend, fVolPcTrend, oSignals, oPlot,
             manLineColor, manLineStyle, manLineWidth)

        'Plot the signals
        If bPlot = True Then
            'Compute the top and bottom of the graph
            oPlot.PlotFullScaleAuto(fVolPcTrend, fVolPcTrend)
            'Plot the buy/sell chars
            oPlot.PlotFullSignals(oSignals, fVolPcTrend, fVolPcTrend)
        End If

        Exit Sub

    End Sub

End Class
