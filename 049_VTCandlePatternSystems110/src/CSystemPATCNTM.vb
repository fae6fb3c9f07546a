' Makes a single candle pattern object usable as a trading system by forwarding signal, plot and
' measurement work to base-class helpers along with that object. The constructor builds the
' pattern before it registers measurements, because the measurement count and names are read from
' it. The system has one integer "Pattern Power" parameter defaulting to off, which both
' CreateSignals and CreatePlot convert and pass to RunSignals. CreatePlot also copies the two
' display lines' settings into the pattern and draws the results with PlotSignals.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemPATCNTM
    Inherits CSystemBase

    ''' <summary>
    ''' Owned by this system from construction on; every override uses this same instance.
    ''' </summary>
    Private moPattern As CPatternBase

    Public Sub New()
        moPattern = New CyvoVio.CPatternCandleTM
        InitializeDescription("Three Methods Candle Pattern", "PATCNTM", "Long at the close of the bar that completes a rising three methods, short at a falling three methods, for patterns of at least the given power.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        ' The default is stored as a Single and is cast back to enuPatternPower when signals are
        ' run.
        InitializeParameters(1, New String() {"Pattern Power"}, New enuParamType() {enuParamType.enuParamTypeInteger}, New Single() {enuPatternPower.enuPatternPowerOff})
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        ' For a pattern reporting 4 measurements, Range(0, 4) gives indices 0 to 3 and four names
        ' are registered; a count of 0 registers an empty list.
        InitializeSystemMeasurements(moPattern.NumMeasurements, Enumerable.Range(0, moPattern.NumMeasurements).Select(Function(i) moPattern.MeasurementName(i)).ToArray())
    End Sub

    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim sNativeStack As String = String.Empty

            Try
                AdvisorText = "a Three Methods Candle Pattern"
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeStack As String = String.Empty

        Try
            ' Returns 5 for any afMaxParm contents; the array is not inspected.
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
            ' Signal-only run: no plot object, False flag, result array discarded. The 0 and 250
            ' must match the CreatePlot call.
            RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False, moPattern, CType(ParameterValue(0), enuPatternPower), 0, 250)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sNativeStack As String = String.Empty

        Dim iLine As Integer

        Try
            ' Writes each line's color, style and width into the shared pattern so the plot
            ' reflects the current display settings.
            For iLine = 0 To NumLines - 1
                moPattern.LineColor(iLine) = LineColor(iLine)
                moPattern.LineStyle(iLine) = LineStyle(iLine)
                moPattern.LineWidth(iLine) = LineWidth(iLine)
            Next

            ' Covers records 0 to NumRec - 1 whatever range CreateSignals last used; with NumRec =
            ' 0 the end index is -1.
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
