' Adapts one candle pattern object into a pattern-class trading system; the class only configures
' and forwards, while the base class runs signals, plotting and measurements. Construction order
' matters: the pattern exists before its measurement count and names are registered alongside one
' integer "Pattern Power" parameter (default off) and Bearish/Bullish display lines. CreateSignals
' and CreatePlot both call RunSignals with that power; CreatePlot first syncs line settings into
' the pattern and then passes the results to PlotSignals. Every member runs under an exception
' filter and logs what it catches.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemPATCNTO
    Inherits CSystemBase

    ''' <summary>
    ''' Shared by all members and mutated by CreatePlot, which overwrites its line color, style and
    ''' width.
    ''' </summary>
    Private moPattern As CPatternBase

    Public Sub New()
        moPattern = New CyvoVio.CPatternCandleTO
        InitializeDescription("Three Outside Candle Pattern", "PATCNTO", "Long at the close of the bar that completes a three outside up, short at a three outside down, for patterns of at least the given power.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        InitializeParameters(1, New String() {"Pattern Power"}, New enuParamType() {enuParamType.enuParamTypeInteger}, New Single() {enuPatternPower.enuPatternPowerOff})
        ' Two lines, Bearish at index 0 and Bullish at index 1; the CreatePlot loop copies
        ' settings by index.
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        InitializeSystemMeasurements(moPattern.NumMeasurements, Enumerable.Range(0, moPattern.NumMeasurements).Select(Function(i) moPattern.MeasurementName(i)).ToArray())
    End Sub

    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            ' Empty until the exception filter is evaluated; its contents are added to the log
            ' entry as the native stack.
            Dim sNativeStack As String = String.Empty

            Try
                AdvisorText = "a Three Outside Candle Pattern"
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeStack As String = String.Empty

        Try
            ' Constant 5; neither afMaxParm nor the power parameter affects it.
            WarmupPeriod = 5
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sNativeStack As String = String.Empty

        Try
            ' No parameter check is made, so any power value passes and sErrorDescription is not
            ' set.
            ValidParameters = True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim sNativeStack As String = String.Empty

        Try
            ' ParameterValue(0) holds a Single and is cast to enuPatternPower. No plot is given
            ' and the returned results are dropped; keep 0 and 250 equal to CreatePlot's call.
            RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False, moPattern, CType(ParameterValue(0), enuPatternPower), 0, 250)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sNativeStack As String = String.Empty

        Dim iLine As Integer

        Try
            For iLine = 0 To NumLines - 1
                moPattern.LineColor(iLine) = LineColor(iLine)
                moPattern.LineStyle(iLine) = LineStyle(iLine)
                moPattern.LineWidth(iLine) = LineWidth(iLine)
            Next

            ' Uses the full series, records 0 through NumRec - 1, with the plot object and True
            ' flag, and keeps the results for drawing.
            Dim oSigPats() As CPatternBase.TypePatternResult = RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, moPattern, CType(ParameterValue(0), enuPatternPower), 0, 250)
            PlotSignals(oSigPats, oDP, oSignals, oIndicators, oPlot, True, moPattern)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    Public Overrides Sub CalculateSystemMeasurements(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer, ByRef afMeasurement() As Single)
        Dim sNativeStack As String = String.Empty

        Try
            ' Forwards the caller's range and nIndex but not oSignals; the returned array replaces
            ' afMeasurement, which stays unchanged if an exception is caught.
            afMeasurement = RunSystemMeasurements(lStartRec, lEndRec, oDP, oIndicators, moPattern, nIndex)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

End Class
