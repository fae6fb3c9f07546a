' Wraps a zero lag exponential moving average of the close for the indicator framework. It is
' registered as price based, with one "Periods" parameter defaulting to 20 and a single "ZMA"
' line. Plot and GetEntryFilterData both compute the series through
' oIndicators.indZeroLagExponentialMovingAverage, using only the close array and the rounded
' period. Plot overlays the result on the price chart, and the entry filter returns one array for
' both long and short. ValidParameters enforces a minimum period of 1.
Option Explicit On
Imports ZenveLor

Public NotInheritable Class CZeroLagExpMovAvg
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Zero Lag Exponential Moving Average", "ZMA", "Exponential moving average of the close corrected for its lag.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
        ' The single value is later read as mafParamValue(0) and passed through CInt, which rounds
        ' halves to even, so 20.5 becomes 20.
        InitializeParameters(1, New String() {"Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {20})
        InitializeDisplaySettings(1, New String() {"ZMA"})
    End Sub

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Const CSUBNAME As String = "CZeroLagExpMovAvg.Plot"
        Dim sProcName As String = String.Empty

        Try

            Dim lNumRec As Integer
            Dim afIndicator() As Single
            With oDP
                ' Only closes feed this average, unlike oscillators that also take highs and lows.
                ' A False return leaves the chart unchanged.
                If oIndicators.indZeroLagExponentialMovingAverage(0, .NumRec, .ArrClose, CInt(mafParamValue(0)), afIndicator) Then
                    ' Uses the price-indicator plot with no scale or reference lines, matching the
                    ' price-based type given in the constructor.
                    oPlot.PlotPriceIndicator(0, .NumRec - 1, afIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0))
                End If
            End With

        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcName)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, False)
        End Try

    End Sub
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Const CSUBNAME As String = "CZeroLagExpMovAvg.ValidParameters"
        Dim sProcName As String = String.Empty

        Try
            ' The minimum of 1 is lower than for range oscillators; a value like 0.7 fails here,
            ' and the result stays False with the message set.
            If mafParamValue(0) < 1 Then
                sErrorDescription = "Periods cannot be less than one (1)."
                Exit Function
            End If

            ValidParameters = True
        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcName)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, False)
        End Try
    End Function
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Const CSUBNAME As String = "CZeroLagExpMovAvg.GetEntryFilterData"
        Dim sProcName As String = String.Empty

        Try
            With oDP
                ' The result of the calculation becomes the function result directly, so a failed
                ' calculation returns False to the caller.
                GetEntryFilterData = oIndicators.indZeroLagExponentialMovingAverage(0, .NumRec, .ArrClose, CInt(mafParamValue(0)), afLongIndicator)
                ' The short side receives the same array reference only when the calculation
                ' succeeded.
                If GetEntryFilterData Then afShortIndicator = afLongIndicator
                ' Always False, because one series serves both directions.
                bSeperateArrays = False
            End With
        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcName)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, False)
        End Try
    End Function
End Class
