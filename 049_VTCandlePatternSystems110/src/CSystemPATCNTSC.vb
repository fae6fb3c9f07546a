' Wraps one candle pattern detector as a trading system that goes long on three white soldiers and
' short on three black crows. The constructor creates the detector and registers with the base
' class a single Pattern Power parameter, two display lines and the detector's measurement names.
' CreateSignals, CreatePlot and CalculateSystemMeasurements all hand that same detector to the
' shared routines in modPatternSystemUtils. The first two pass Pattern Power as the minimum
' strength and a length window of 0 to 250 bars. Each member logs exceptions that pass the
' native-exception filter instead of throwing them.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTPatternEngine110.CPatternPlotManager
Imports ZenveLor.modConstants
Imports ZenveLor.modMain

Public Class CSystemPATCNTSC
    Inherits CSystemBase

    ''' <summary>
    ''' Detector shared by every member. It is created once in the constructor, gets the user's line
    ''' styles in CreatePlot and is passed to each modPatternSystemUtils call.
    ''' </summary>
    Dim moPattern As CPatternBase

    Public Sub New()
        moPattern = New CyvoVio.CPatternCandleTSC
        InitializeDescription("Three White Soldiers/Black Crows Candle Pattern", "PATCNTSC", "Long at the close of the bar that completes three white soldiers, short at three black crows, for patterns of at least the given power.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        ' One integer parameter, read back as ParameterValue(0) and passed to RunSignals as the
        ' minimum strength a found pattern needs before it signals.
        InitializeParameters(1, New String() {"Pattern Power"}, New enuParamType() {enuParamType.enuParamTypeInteger}, New Single() {enuPatternPower.enuPatternPowerOff})
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        ' Names are taken from the detector by index 0 to NumMeasurements - 1, so they line up
        ' with the nIndex that CalculateSystemMeasurements passes on.
        InitializeSystemMeasurements(moPattern.NumMeasurements, Enumerable.Range(0, moPattern.NumMeasurements).Select(Function(i) moPattern.MeasurementName(i)).ToArray())
    End Sub

    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim sNativeInfo As String = String.Empty

            ' Only exceptions for which FilterNativeException returns True are caught and logged,
            ' and the getter then returns Nothing; any other exception reaches the caller.
            Try
                Dim sMsg As String

                sMsg = "a Three White Soldiers/Black Crows Candle Pattern"

                AdvisorText = sMsg

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            ' Fixed at five bars whatever maxima arrive in afMaxParm.
            WarmupPeriod = 5

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            'assume valid initially
            ValidParameters = True

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim sNativeInfo As String = String.Empty

        Try
            ' Signals only, with no plot and the results discarded. Patterns may span 0 to 250
            ' bars from start to completing bar, the same value as PREDICTION_PERIOD.
            Call RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False, moPattern, ParameterValue(0), 0, 250)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sNativeInfo As String = String.Empty

        Try
            'this function is used to plot the system in the Trader main chart window
            Dim i As Integer
            Dim atResults() As CPatternBase.TypePatternResult

            'assign the user defined line styles
            For i = 0 To NumLines - 1
                moPattern.LineColor(i) = LineColor(i)
                moPattern.LineStyle(i) = LineStyle(i)
                moPattern.LineWidth(i) = LineWidth(i)
            Next i

            ' Unlike CreateSignals this scans every record, 0 to NumRec - 1, and keeps the results
            ' so that exactly the patterns that produced signals are redrawn.
            atResults = RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, moPattern, ParameterValue(0), 0, 250)

            PlotSignals(atResults, oDP, oSignals, oIndicators, oPlot, True, moPattern)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Overrides Sub CalculateSystemMeasurements(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer, ByRef afMeasurement() As Single)
        Dim sNativeInfo As String = String.Empty

        Try
            ' Gives one value per bar up to lEndRec + 1: measurement nIndex at each bar where a
            ' pattern completes, and 0 elsewhere.
            afMeasurement = RunSystemMeasurements(lStartRec, lEndRec, oDP, oIndicators, moPattern, nIndex)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

End Class
