' Exposes a hammer/hanging man candle pattern object as a CSystemBase trading system that emits
' signals, plots markers and supplies measurement arrays. The constructor creates the pattern and
' then registers the description, one Pattern Power parameter, two display lines and measurement
' names read from the pattern. Every worker method passes that one stored pattern to
' modPatternSystemUtils; CreatePlot first copies the display line settings onto it. Option Strict
' On applies in this file, so the Pattern Power value is converted to enuPatternPower with CType
' before each RunSignals call. Exceptions that pass the native filter are logged rather than
' rethrown.
Option Strict On
Option Explicit On

Imports ZenveLor
Imports VTCandlePatternSystems110.modPatternSystemUtils

Public Class CSystemPATCNHMR
    Inherits CSystemBase

#Region "     Option Declarations"

    'Local variable(s) to hold property value(s)
    '---------------------------------------------------------------------------
    Private moPattern As CPatternBase

    ''' <summary>
    ''' moPattern is created first because InitializeSystemMeasurements below needs its measurement
    ''' count and names.
    ''' </summary>
    Public Sub New()
        moPattern = New CyvoVio.CPatternCandleHMR
        InitializeDescription("Hammer/Hanging Man Candle Pattern", "PATCNHMR", "Long at the close of the bar that completes a hammer, short at a hanging man, for patterns of at least the given power.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        ' Registers one integer parameter, Pattern Power, with enuPatternPowerOff as its Single
        ' default.
        InitializeParameters(1, New String() {"Pattern Power"}, New enuParamType() {enuParamType.enuParamTypeInteger}, New Single() {enuPatternPower.enuPatternPowerOff})
        ' Registers two display lines, index 0 Bearish and index 1 Bullish, which CreatePlot
        ' copies onto the pattern.
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        ' Collects MeasurementName for each index from 0 to NumMeasurements - 1. A count of 0
        ' yields an empty array; a negative count makes Enumerable.Range throw.
        InitializeSystemMeasurements(moPattern.NumMeasurements, Enumerable.Range(0, moPattern.NumMeasurements).Select(Function(i) moPattern.MeasurementName(i)).ToArray())
    End Sub

#End Region

#Region "     System Information"

    ''' <summary>
    ''' Returns a fixed phrase with its own article. It returns Nothing if an exception is logged.
    ''' </summary>
    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim sEH As String = String.Empty

            Try

                AdvisorText = "a Hammer/Hanging Man Candle Pattern"

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sEH)

                ' Runs only when FilterNativeException returns True; other exceptions propagate.
                ' Because the filter executes before unwinding, Marshal.GetExceptionPointers is
                ' still valid there, and sEH is added to the logged trace.
                modOTError.LogError(ex, Err.Number(), Err.Description(), ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sEH, False)
            End Try
        End Get
    End Property

#End Region

#Region "     Parameters"

#End Region

#Region "     Methods"

    ''' <summary>
    ''' Returns a fixed 5 records of warmup, whatever afMaxParm holds.
    ''' </summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sEH As String = String.Empty

        ' Preset so that a caught and logged exception yields 0.
        WarmupPeriod = 0

        Try

            WarmupPeriod = 5

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sEH)
            modOTError.LogError(ex, Err.Number(), Err.Description(), ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sEH, False)
        End Try
    End Function

    ''' <summary>
    ''' Accepts every parameter set without touching sErrorDescription. The False preset survives
    ''' only when an exception is logged.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sEH As String = String.Empty

        ValidParameters = False

        Try

            ValidParameters = True

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sEH)
            modOTError.LogError(ex, Err.Number(), Err.Description(), ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sEH, False)
        End Try
    End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim sEH As String = String.Empty

        Try

            ' Under Option Strict On the parameter value cannot narrow implicitly, so CType turns
            ' it into enuPatternPower. No plot is given (Nothing, False), and the returned results
            ' are discarded.
            modPatternSystemUtils.RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False, moPattern, _
                                CType(ParameterValue(SystemParameters.eParameters.PatternPower), enuPatternPower), 0, PREDICTION_PERIOD)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sEH)
            modOTError.LogError(ex, Err.Number(), Err.Description(), ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sEH, False)
        End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sEH As String = String.Empty

        Try

            Dim nLine As Integer
            ' Each display line's color, style and width goes onto the pattern before RunSignals
            ' and PlotSignals use it.
            For nLine = 0 To NumLines - 1
                moPattern.LineColor(nLine) = Me.LineColor(nLine)
                moPattern.LineStyle(nLine) = Me.LineStyle(nLine)
                moPattern.LineWidth(nLine) = Me.LineWidth(nLine)
            Next nLine

            ' Scans records 0 through oDP.NumRec - 1, with plotting enabled, and applies the same
            ' CType conversion as CreateSignals.
            Dim oPatternResults() As CPatternBase.TypePatternResult = RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, moPattern, CType(ParameterValue(SystemParameters.eParameters.PatternPower), enuPatternPower), 0, PREDICTION_PERIOD)
            ' Draws from the results produced on the previous line, so it depends on that call
            ' running first.
            PlotSignals(oPatternResults, oDP, oSignals, oIndicators, oPlot, True, moPattern)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sEH)
            modOTError.LogError(ex, Err.Number(), Err.Description(), ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sEH, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns through afMeasurement the array for measurement nIndex over the given range;
    ''' oSignals is not used. A logged exception leaves afMeasurement as the caller passed it.
    ''' </summary>
    Public Overrides Sub CalculateSystemMeasurements(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer, ByRef afMeasurement() As Single)
        Dim sEH As String = String.Empty

        Try

            afMeasurement = modPatternSystemUtils.RunSystemMeasurements(lStartRec, lEndRec, oDP, oIndicators, moPattern, nIndex)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sEH)
            modOTError.LogError(ex, Err.Number(), Err.Description(), ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sEH, False)
        End Try
    End Sub

#End Region
End Class
