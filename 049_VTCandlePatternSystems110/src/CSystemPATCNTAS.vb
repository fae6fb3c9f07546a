' Turns one candle pattern object into a trading system, with signals, chart and measurements all
' produced by base-class helpers that are handed that object. The constructor creates the pattern
' first, then registers a single integer "Pattern Power" parameter that defaults to off, a Bearish
' and a Bullish display line, and measurement names read from the pattern. CreateSignals and
' CreatePlot pass the same power and pattern to RunSignals. Only CreatePlot keeps the results,
' passing them to PlotSignals after copying line settings into the pattern.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemPATCNTAS : Inherits CSystemBase

    ''' <summary>
    ''' Created once in the constructor and shared by every member; CreatePlot writes line settings
    ''' into it, so those stay set between plots.
    ''' </summary>
    Private moPattern As CPatternBase

    Public Sub New()
        ' Must run before InitializeSystemMeasurements, which reads NumMeasurements and
        ' MeasurementName from this object.
        moPattern = New CyvoVio.CPatternCandleBH
        InitializeDescription("Belt Hold Candle Pattern", "PATCNTAS", "Long at the close of the bar that completes a bullish belt hold, short at a bearish one, for patterns of at least the given power.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        InitializeParameters(1, New String() {"Pattern Power"}, New enuParamType() {enuParamType.enuParamTypeInteger}, New Single() {enuPatternPower.enuPatternPowerOff})
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        ' Names are gathered by index: with 3 measurements, Range(0, 3) yields 0, 1, 2 and the
        ' array holds MeasurementName(0) through MeasurementName(2); with 0 it is an empty array.
        InitializeSystemMeasurements(moPattern.NumMeasurements, Enumerable.Range(0, moPattern.NumMeasurements).Select(Function(i) moPattern.MeasurementName(i)).ToArray())
    End Sub

    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim sNativeStack As String = String.Empty

            Try
                AdvisorText = "a Belt Hold Candle Pattern"
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeStack As String = String.Empty

        Try
            ' Fixed at 5; afMaxParm is not read, so changing the power parameter never changes the
            ' warmup.
            WarmupPeriod = 5
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sNativeStack As String = String.Empty

        Try
            ValidParameters = True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim sNativeStack As String = String.Empty

        Try
            ' Runs with no plot (Nothing, False) and discards the returned results; the trailing 0
            ' and 250 are the same values CreatePlot passes, so keep the two calls in step.
            RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False, moPattern, CType(ParameterValue(0), enuPatternPower), 0, 250)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sNativeStack As String = String.Empty

        Dim iLine As Integer

        Try
            ' Copies each display line's color, style and width into the pattern before
            ' RunSignals, so drawing uses the current settings.
            For iLine = 0 To NumLines - 1
                moPattern.LineColor(iLine) = LineColor(iLine)
                moPattern.LineStyle(iLine) = LineStyle(iLine)
                moPattern.LineWidth(iLine) = LineWidth(iLine)
            Next

            ' Scans the whole series from record 0 to NumRec - 1 rather than a caller's range;
            ' with NumRec = 0 the end index is -1.
            Dim oSigPats() As CPatternBase.TypePatternResult = RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, moPattern, CType(ParameterValue(0), enuPatternPower), 0, 250)
            PlotSignals(oSigPats, oDP, oSignals, oIndicators, oPlot, True, moPattern)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    Public Overrides Sub CalculateSystemMeasurements(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer, ByRef afMeasurement() As Single)
        Dim sNativeStack As String = String.Empty

        Try
            afMeasurement = RunSystemMeasurements(lStartRec, lEndRec, oDP, oIndicators, moPattern, nIndex)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

End Class
