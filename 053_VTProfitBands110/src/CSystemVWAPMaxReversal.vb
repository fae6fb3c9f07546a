Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
'''CSystemVWAPMaxReversal class
''' </summary>
''' <remarks>Inherits from CSystemBase
''' to enforce required methods
''' </remarks>
Public Class CSystemVWAPMaxReversal
    Inherits CSystemBase

    Public Sub New()
        InitializeDescription("VWAP Max Reversal", "VWAPMaxRev", "Long when the close crosses up through the third lower VWAP band, short when it crosses down through the third upper band.")
        InitializeSystem(enuSystemClass.enuSystemClassOscillator)
        InitializeParameters(6, New String() {"Boundary", "Boundary Periods", "Method", "Deviation Periods", "Deviation Factor", "Plot Bands"}, _
                             New enuParamType() {enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeBoolean}, _
                             New Single() {1, 1, 1, 20, 1, 1})
        InitializeDisplaySettings(7, New String() {"VWAP", "Lower Band 1", "Lower Band 2", "Lower Band 3", "Upper Band 1", "Upper Band 2", "Upper Band 3"})
    End Sub
    ''' <summary>
    ''' Warmup period of the system
    ''' </summary>
    ''' <param name="afMaxParm"> Array of maximum parameters </param> 
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeInfo As String = String.Empty
        Dim nWARMUP_PERIODS As Integer

        Try
            ' Parameter 3 is both the warmup length and the fourth band parameter. If the read
            ' fails, 0 is returned.
            nWARMUP_PERIODS = mafParamValue(3) 'GET WARMUP FROM PARAMETERS
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

        Return nWARMUP_PERIODS
    End Function

    ''' <summary>Main method only called once from VT OptionsTool's pattern discovery</summary>
    ''' <param name="lStartRec">Start bar number in current profit series to run signal calculations</param>
    ''' <param name="lEndRec">End bar number in current profit series to run signal calculations</param>
    ''' <param name="oDP">Data points array of open, high, low, close, volume, date/times and other info</param>
    ''' <param name="oSignals">Signals Collection to add signals. Mandatory parameter.</param>
    ''' <param name="oIndicators">Indicator Library Reference, Mandatory parameter.</param>
    ''' <remarks>This sub is used in System program runs and is only called to retrieve signals
    ''' throughout entire profit series to determine if buy or short, sell or cover signal found.
    ''' It calls the method or function performing work on the profit series.
    ''' </remarks>
    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim sNativeInfo As String = String.Empty

        Try
            ' No plot object is passed, so plotting stays off.
            RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    ''' <summary>
    ''' Create plots overload which is run when Status, Add, or Update system is run.
    ''' </summary>
    ''' <param name="oDP"> CNSDPBase date class </param>
    ''' <param name="oSignals"> CSignalsBase class </param>
    ''' <param name="oIndicators"> CIndicatorLibBase class</param>
    ''' <param name="oPlot"> CSystemPlotBase class</param>
    ''' <remarks> Overloads the base class called for plotting on charts</remarks>
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sNativeInfo As String = String.Empty

        Try
            ' Plotting always covers every record, not a caller-chosen range.
            RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    ''' <summary>
    ''' Private method calculates signals and optionally Plots Indicators
    ''' </summary>
    ''' <param name="nStartRec">Start Rec</param>
    ''' <param name="nEndRec">End Rec</param>
    ''' <param name="oDP">VT DP Base Class</param>
    ''' <param name="oSignals">Signals Class</param>
    ''' <param name="oIndicators">Indicators Class</param>
    ''' <param name="oPlot">Plot Class</param>
    ''' <param name="bPlot">Boolean - True to Plot</param>
    Private Sub RunSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As IOTSignals, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As IOTSystemPlot, ByVal bPlot As Boolean)
        Dim vwapMiddle() As Single = Nothing
        Dim avwapShort2() As Single = Nothing
        Dim avwapShort1() As Single = Nothing
        Dim avwapShort() As Single = Nothing
        Dim vwapMiddle2() As Single = Nothing
        Dim vwapLong() As Single = Nothing
        Dim vwapLong1() As Single = Nothing
        Dim vwapLong2() As Single = Nothing
        Dim lStartBand() As Integer = Nothing
        Dim nDays As enuPeriodicity

        ' The period count is one more than the first parameter, so a parameter of 4 gives 5. The
        ' Single is converted to an Integer on assignment.
        nDays = mafParamValue(0) + 1

        ' The count is inclusive. For example, bars 10 to 19 pass 10. If the call returns False,
        ' no signals are added and nothing is plotted.
        If CVWAPBandsIndicator.indVWAPBands(oDP, oIndicators, nStartRec, nEndRec - nStartRec + 1, nDays, mafParamValue(1), mafParamValue(2), mafParamValue(3), mafParamValue(4), oDP.ArrDate, oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, oDP.ArrVolume, _
           avwapShort, avwapShort1, avwapShort2, vwapMiddle, vwapLong, vwapLong1, vwapLong2, lStartBand) = False Then Exit Sub

        ' The loop starts one bar after nStartRec because each bar is compared with the previous
        ' close. A one-bar range adds no signals.
        For lInd As Integer = nStartRec + 1 To nEndRec
            ' Both comparisons are strict, so a close landing exactly on the band is not a
            ' crossing. The long test runs first, so a bar meeting both conditions only adds a
            ' long signal.
            If oDP.Close(lInd - 1) < avwapShort(lInd) AndAlso oDP.Close(lInd) > avwapShort(lInd) Then
                oSignals.AddSignal(enuSignals.enuSignalsLong, lInd)
            ElseIf oDP.Close(lInd - 1) > vwapLong2(lInd) AndAlso oDP.Close(lInd) < vwapLong2(lInd) Then
                oSignals.AddSignal(enuSignals.enuSignalsShort, lInd)
            End If
        Next

        'FOR PLOTTING ONLY IF TURNED ON
        If bPlot Then
            ' The middle band is drawn whenever plotting is on, whatever parameter 5 holds.
            CVWAPIndicator.PlotBand(oPlot, oDP.Periodicity, nDays, oDP.NumRec, vwapMiddle, lStartBand, manLineColor(0), manLineStyle(0), manLineWidth(0))

            ' Signals are already added at this point. A zero here only stops the outer bands from
            ' being drawn, never the middle one.
            If mafParamValue(5) = 0 Then Exit Sub 'band disabled, abort plotting

            ' The style index matches the band being drawn: 3 for this band and 6 for the next.
            CVWAPIndicator.PlotBand(oPlot, oDP.Periodicity, nDays, oDP.NumRec, avwapShort, lStartBand, manLineColor(3), manLineStyle(3), manLineWidth(3))
            CVWAPIndicator.PlotBand(oPlot, oDP.Periodicity, nDays, oDP.NumRec, vwapLong2, lStartBand, manLineColor(6), manLineStyle(6), manLineWidth(6))

        End If
    End Sub
End Class
