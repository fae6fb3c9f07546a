Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' GAMS oscillator: 25-bar standard scores of the short-term and long-term GMMA gap sums, the
''' lines CGBSystem trades on. indStandardScore is shared with that system.
''' </summary>
Public Class CGAMSOInd
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("GAMS Oscillator", "GAMSOsc", "Standard scores over 25 bars of the short-term and long-term GMMA gap sums.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
        InitializeParameters(0, New String() {}, New enuParamType() {}, New Single() {})
        InitializeDisplaySettings(2, New String() {"Short-Term Score", "Long-Term Score"})
    End Sub

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Const sHeader = "CGAMSOInd.Plot" : Dim sNativeErrInfo As String = String.Empty
        Try
            Dim afLong() As Single = Nothing, afShort() As Single = Nothing
            If Not GetEntryFilterData(oDP, oIndicators, afLong, afShort, False) Then Exit Sub
            oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afShort, manLineColor(0), manLineStyle(0), manLineWidth(0), afShort, afShort)
            oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afLong, manLineColor(1), manLineStyle(1), manLineWidth(1), afShort, afShort)
            oPlot.PlotFullScaleCustom(5, New Single() {2, 1, 0, -1, -2}, New String() {"2 STD", "1 STD", "Mean", "1 STD", "2 STD"}, afShort, afShort, False, oPlot.Palette(enuPCDPalette.enuPalScale))

        Catch eErr As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrInfo) : LogError(eErr, Err.Number, Err.Description, eErr.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrInfo, False) : End Try
    End Sub

    ''' <summary>
    ''' The long output is the long-term group's score and the short output the short-term group's,
    ''' as in CGMMADInd.
    ''' </summary>
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Const sHeader = "CGAMSOInd.GetEntryFilterData" : Dim sNativeErrInfo As String = String.Empty
        Try
            Dim afGMMD() As Single = Nothing, afGMMAD() As Single = Nothing
            bSeperateArrays = True
            If Not CGMMADInd.indGMMADIndicator(oIndicators, 0, oDP.NumRec, oDP.ArrClose, afGMMD, afGMMAD) Then Return False
            If Not indStandardScore(oIndicators, 0, oDP.NumRec, afGMMAD, 25, afLongIndicator) Then Return False
            Return indStandardScore(oIndicators, 0, oDP.NumRec, afGMMD, 25, afShortIndicator)

        Catch eErr As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrInfo) : LogError(eErr, Err.Number, Err.Description, eErr.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrInfo, False) : End Try
    End Function

    ''' <summary>
    ''' The standard score of each value against the mean and standard deviation of the last
    ''' nPeriods values: values 1 to 5 give (5 - 3) / 1.414 = 1.414 at the fifth. Bars before the
    ''' first full window, and flat windows, stay 0.
    ''' </summary>
    Friend Shared Function indStandardScore(ByVal oIndicators As CIndicatorLibBase, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues() As Single, ByVal nPeriods As Integer, ByRef afScore() As Single) As Boolean
        Dim afMean() As Single = Nothing, afStdDev() As Single = Nothing
        If Not oIndicators.indSimpleMovAvg(lStartRec, lNumRec, afValues, nPeriods, afMean) Then Return False
        If Not oIndicators.indStdDev(lStartRec, lNumRec, afValues, nPeriods, afStdDev) Then Return False
        ReDim afScore(lStartRec + lNumRec - 1)
        For I As Integer = lStartRec + nPeriods - 1 To lStartRec + lNumRec - 1
            If afStdDev(I) <> 0 Then afScore(I) = (afValues(I) - afMean(I)) / afStdDev(I)
        Next I
        Return True
    End Function
End Class
