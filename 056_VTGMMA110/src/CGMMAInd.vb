' Draws a Guppy-style set of twelve close-price EMAs as a price-based indicator for the
' CIndicatorBase framework. The constructor registers the indicator's name, type, an empty
' parameter list and twelve display lines. Plot then asks the indicator library for one EMA array
' per period and hands each array to the plotting object with the style slot of the same position.
' The validation and entry-filter overrides give fixed answers, so the class only draws lines.
' Each overridden member uses the same guarded Try that logs the managed stack trace together with
' native exception details.
Imports System.Math
Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' Draws the twelve EMAs of the close on the price chart: six short-term (periods 3 to 15) and six
''' long-term (periods 30 to 60).
''' </summary>
Public Class CGMMAInd
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("GMMA", "GMMA", "Guppy multiple moving averages: six short-term (3 to 15) and six long-term (30 to 60) EMAs of the close.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
        ' Zero parameters are declared with empty name, type and value arrays, which is why
        ' ValidParameters has nothing to check.
        InitializeParameters(0, New String() {}, New enuParamType() {}, New Single() {})
        ' The twelve names are listed in the same order as Plot's style slots, from "EMA 3" at
        ' index 0 to "EMA 60" at index 11. Adding or removing a line means changing this count,
        ' both arrays and the Plot calls together.
        InitializeDisplaySettings(12, New String() {"EMA 3", "EMA 5", "EMA 8", "EMA 10", "EMA 12", "EMA 15", "EMA 30", "EMA 35", "EMA 40", "EMA 45", "EMA 50", "EMA 60"}, New Color() {Color.Blue, Color.Blue, Color.Blue, Color.Blue, Color.Blue, Color.Blue, Color.Red, Color.Red, Color.Red, Color.Red, Color.Red, Color.Red})
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Const sHeader = "CGMMAInd.ValidParameters" : Dim sNativeErrInfo As String = String.Empty
        ' An exception is caught only when FilterNativeException lets it through; otherwise it
        ' propagates. After a caught exception is logged, control falls out of the Try and the
        ' function returns Boolean's default, False.
        Try
            ' There are no parameters to check, so any set is accepted.
            Return True

        Catch eErr As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrInfo) : LogError(eErr, Err.Number, Err.Description, eErr.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrInfo, False) : End Try
    End Function

    ''' <summary>
    ''' Inside the With block, .NumRec and .ArrClose are the data provider's record count and close
    ''' series, and every EMA runs over all of them from index 0.
    ''' </summary>
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Const sHeader = "CGMMAInd.Plot" : Dim sNativeErrInfo As String = String.Empty
        Try
            With oDP
                Dim afEMA60() As Single, afEMA3() As Single, afEMA5() As Single, afEMA8() As Single, afEMA10() As Single, afEMA12() As Single, afEMA15() As Single, afEMA30() As Single
                Dim afEMA35() As Single, afEMA40() As Single, afEMA45() As Single, afEMA50() As Single
                ' All twelve averages are computed before anything is drawn, so one failed EMA
                ' leaves the chart with none of them.
                If Not oIndicators.indExpMovAvg(0, .NumRec, .ArrClose, 60, afEMA60) Then Exit Sub
                ' The 60-period EMA is requested first but drawn last, in slot 11. Each result
                ' lives in its own array, so the requests and the drawing calls are paired by
                ' array name, not by order.
                If Not oIndicators.indExpMovAvg(0, .NumRec, .ArrClose, 3, afEMA3) Then Exit Sub
                If Not oIndicators.indExpMovAvg(0, .NumRec, .ArrClose, 5, afEMA5) Then Exit Sub
                If Not oIndicators.indExpMovAvg(0, .NumRec, .ArrClose, 8, afEMA8) Then Exit Sub
                If Not oIndicators.indExpMovAvg(0, .NumRec, .ArrClose, 10, afEMA10) Then Exit Sub
                If Not oIndicators.indExpMovAvg(0, .NumRec, .ArrClose, 12, afEMA12) Then Exit Sub
                If Not oIndicators.indExpMovAvg(0, .NumRec, .ArrClose, 15, afEMA15) Then Exit Sub
                If Not oIndicators.indExpMovAvg(0, .NumRec, .ArrClose, 30, afEMA30) Then Exit Sub
                If Not oIndicators.indExpMovAvg(0, .NumRec, .ArrClose, 35, afEMA35) Then Exit Sub
                If Not oIndicators.indExpMovAvg(0, .NumRec, .ArrClose, 40, afEMA40) Then Exit Sub
                If Not oIndicators.indExpMovAvg(0, .NumRec, .ArrClose, 45, afEMA45) Then Exit Sub
                If Not oIndicators.indExpMovAvg(0, .NumRec, .ArrClose, 50, afEMA50) Then Exit Sub

                ' Style slots 0 to 5 go to the short-term group and slots 6 to 11 to the long-term
                ' group, in increasing period. The colour, style and width arrays need at least
                ' twelve entries.
                oPlot.PlotPriceIndicator(0, .NumRec - 1, afEMA3, manLineColor(0), manLineStyle(0), manLineWidth(0))
                ' Every line is drawn from record 0 to NumRec - 1, the last index of a zero-based
                ' series of NumRec entries. With 250 records, indices 0 to 249 are drawn.
                oPlot.PlotPriceIndicator(0, .NumRec - 1, afEMA5, manLineColor(1), manLineStyle(1), manLineWidth(1))
                oPlot.PlotPriceIndicator(0, .NumRec - 1, afEMA8, manLineColor(2), manLineStyle(2), manLineWidth(2))
                oPlot.PlotPriceIndicator(0, .NumRec - 1, afEMA10, manLineColor(3), manLineStyle(3), manLineWidth(3))
                oPlot.PlotPriceIndicator(0, .NumRec - 1, afEMA12, manLineColor(4), manLineStyle(4), manLineWidth(4))
                oPlot.PlotPriceIndicator(0, .NumRec - 1, afEMA15, manLineColor(5), manLineStyle(5), manLineWidth(5))
                oPlot.PlotPriceIndicator(0, .NumRec - 1, afEMA30, manLineColor(6), manLineStyle(6), manLineWidth(6))
                oPlot.PlotPriceIndicator(0, .NumRec - 1, afEMA35, manLineColor(7), manLineStyle(7), manLineWidth(7))
                oPlot.PlotPriceIndicator(0, .NumRec - 1, afEMA40, manLineColor(8), manLineStyle(8), manLineWidth(8))
                oPlot.PlotPriceIndicator(0, .NumRec - 1, afEMA45, manLineColor(9), manLineStyle(9), manLineWidth(9))
                oPlot.PlotPriceIndicator(0, .NumRec - 1, afEMA50, manLineColor(10), manLineStyle(10), manLineWidth(10))
                ' Pairing afEMA60 with slot 11 matches the "EMA 60" entry at index 11 of the
                ' constructor's name and colour arrays.
                oPlot.PlotPriceIndicator(0, .NumRec - 1, afEMA60, manLineColor(11), manLineStyle(11), manLineWidth(11))
            End With

        Catch eErr As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrInfo) : LogError(eErr, Err.Number, Err.Description, eErr.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrInfo, False) : End Try
    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        ' If an exception is caught here, the function still ends with False, which is also the
        ' answer on the normal path.
        Const sHeader = "CGMMAInd.GetEntryFilterData" : Dim sNativeErrInfo As String = String.Empty
        Try
            ' Offers no entry-filter data. It always returns False and leaves the arrays and
            ' bSeperateArrays as passed.
            Return False

        Catch eErr As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrInfo) : LogError(eErr, Err.Number, Err.Description, eErr.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrInfo, False) : End Try
    End Function
End Class
