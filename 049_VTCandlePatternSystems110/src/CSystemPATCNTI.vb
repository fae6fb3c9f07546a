' Exposes one candle pattern object as a pattern-class trading system; everything after the
' constructor forwards to base-class routines together with that object. Construction fixes one
' integer "Pattern Power" parameter (default off), two display lines in the order Bearish then
' Bullish, and the pattern's own measurement names. Signal creation and plotting share one
' RunSignals call shape and differ only in the plot arguments. Each member runs inside a Try whose
' filter decides which exceptions get logged with native stack text.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemPATCNTI
    Inherits CSystemBase

    ''' <summary>
    ''' The single pattern instance behind signals, plots and measurements; its line settings are
    ''' overwritten on each CreatePlot.
    ''' </summary>
    Private moPattern As CPatternBase

    Public Sub New()
        moPattern = New CyvoVio.CPatternCandleTI
        InitializeDescription("Three Inside Candle Pattern", "PATCNTI", "Long at the close of the bar that completes a three inside up, short at a three inside down, for patterns of at least the given power.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        InitializeParameters(1, New String() {"Pattern Power"}, New enuParamType() {enuParamType.enuParamTypeInteger}, New Single() {enuPatternPower.enuPatternPowerOff})
        ' Index 0 is Bearish and index 1 Bullish; CreatePlot copies settings into the pattern by
        ' these same indices.
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        InitializeSystemMeasurements(moPattern.NumMeasurements, Enumerable.Range(0, moPattern.NumMeasurements).Select(Function(i) moPattern.MeasurementName(i)).ToArray())
    End Sub

    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            ' Starts empty and is handed to the exception filter; whatever it holds when an
            ' exception is caught is appended to the logged trace.
            Dim sNativeStack As String = String.Empty

            Try
                AdvisorText = "a Three Inside Candle Pattern"
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeStack As String = String.Empty

        Try
            ' A constant warmup, independent of afMaxParm and of the power chosen.
            WarmupPeriod = 5
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sNativeStack As String = String.Empty

        Try
            ' Accepts every value of the power parameter and leaves sErrorDescription untouched.
            ValidParameters = True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim sNativeStack As String = String.Empty

        Try
            ' The stored parameter is a Single and is converted to enuPatternPower here. The call
            ' passes Nothing for the plot and False, and its returned pattern results are not
            ' kept.
            RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False, moPattern, CType(ParameterValue(0), enuPatternPower), 0, 250)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sNativeStack As String = String.Empty

        Dim iLine As Integer

        Try
            ' Line settings must be in the pattern before RunSignals runs, since the same object
            ' is then handed to PlotSignals.
            For iLine = 0 To NumLines - 1
                moPattern.LineColor(iLine) = LineColor(iLine)
                moPattern.LineStyle(iLine) = LineStyle(iLine)
                moPattern.LineWidth(iLine) = LineWidth(iLine)
            Next

            ' Always covers records 0 to NumRec - 1, regardless of any range used for
            ' CreateSignals.
            Dim oSigPats() As CPatternBase.TypePatternResult = RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, moPattern, CType(ParameterValue(0), enuPatternPower), 0, 250)
            PlotSignals(oSigPats, oDP, oSignals, oIndicators, oPlot, True, moPattern)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    Public Overrides Sub CalculateSystemMeasurements(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer, ByRef afMeasurement() As Single)
        Dim sNativeStack As String = String.Empty

        Try
            ' oSignals is not forwarded; the returned array replaces the caller's afMeasurement,
            ' which stays as passed if the filter catches an exception.
            afMeasurement = RunSystemMeasurements(lStartRec, lEndRec, oDP, oIndicators, moPattern, nIndex)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

End Class
