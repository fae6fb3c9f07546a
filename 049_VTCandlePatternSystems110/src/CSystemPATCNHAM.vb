' Adapts a harami candle pattern object to the CSystemBase system contract, turning detected
' patterns into signals, plot markers and per-measurement arrays. Construction must create the
' pattern before the measurement names are registered, because those names are read from it.
' Signal creation, plotting and measurement all go through modPatternSystemUtils with the same
' stored pattern and the single Pattern Power setting. Plotting also pushes the display line
' settings onto the pattern first. Failures that pass the native exception filter are logged and
' swallowed, so each overridden member returns its preset or unchanged value.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports VTCandlePatternSystems110.modPatternSystemUtils

Public Class CSystemPATCNHAM
    Inherits CSystemBase

#Region "     Option Declarations"

    'Local variable(s) to hold property value(s)
    '---------------------------------------------------------------------------
    Private moPattern As CPatternBase

    ''' <summary>
    ''' The pattern must exist before the last line, which sizes and names the system measurements
    ''' from moPattern.
    ''' </summary>
    Public Sub New()
        moPattern = New CyvoVio.CPatternCandleHAM
        InitializeDescription("Harami Candle Pattern", "PATCNHAM", "Long at the close of the bar that completes a bullish harami, short at a bearish one, for patterns of at least the given power.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        ' Declares a single integer parameter, Pattern Power, defaulting to enuPatternPowerOff
        ' held as a Single. It is read back through SystemParameters.eParameters.PatternPower.
        InitializeParameters(1, New String() {"Pattern Power"}, New enuParamType() {enuParamType.enuParamTypeInteger}, New Single() {enuPatternPower.enuPatternPowerOff})
        ' Two display lines are declared, Bearish at index 0 and Bullish at index 1, and
        ' CreatePlot copies them onto the pattern by these indexes.
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        ' Produces one name per measurement index from 0 up to NumMeasurements - 1. With a count
        ' of 0 the array is empty.
        InitializeSystemMeasurements(moPattern.NumMeasurements, Enumerable.Range(0, moPattern.NumMeasurements).Select(Function(i) moPattern.MeasurementName(i)).ToArray())
    End Sub

#End Region

#Region "     System Information"

    ''' <summary>
    ''' Returns a constant phrase that already carries its article. If an exception is logged, the
    ''' getter returns Nothing.
    ''' </summary>
    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim sEH As String = String.Empty

            Try

                AdvisorText = "a Harami Candle Pattern"

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sEH)

                ' Entered only when FilterNativeException returns True. The filter runs before the
                ' stack unwinds, so Marshal.GetExceptionPointers still refers to this exception.
                ' The text in sEH is appended after the managed stack trace.
                modOTError.LogError(ex, Err.Number(), Err.Description(), ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sEH, False)
            End Try
        End Get
    End Property

#End Region

#Region "     Methods"

    ''' <summary>
    ''' Always asks for 5 records of history; afMaxParm does not change the result.
    ''' </summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sEH As String = String.Empty

        ' Gives the function a defined result of 0 if the Try block is left through a logged
        ' exception.
        WarmupPeriod = 0

        Try

            WarmupPeriod = 5

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sEH)

            modOTError.LogError(ex, Err.Number(), Err.Description(), ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sEH, False)
        End Try
    End Function

    ''' <summary>
    ''' Never rejects a parameter set and never writes sErrorDescription. It returns False only when
    ''' an exception has been caught and logged.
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

    ''' <summary>
    ''' Fills oSignals for lStartRec through lEndRec without drawing (Nothing, False). The result
    ''' array from RunSignals is dropped.
    ''' </summary>
    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim sEH As String = String.Empty

        Try

            modPatternSystemUtils.RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False, moPattern, ParameterValue(SystemParameters.eParameters.PatternPower), 0, PREDICTION_PERIOD)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sEH)

            modOTError.LogError(ex, Err.Number(), Err.Description(), ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sEH, False)
        End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sEH As String = String.Empty

        Try

            Dim nLine As Integer
            ' Pushes color, style and width for every display line onto the shared pattern. This
            ' must happen before RunSignals and PlotSignals draw with it.
            For nLine = 0 To NumLines - 1
                moPattern.LineColor(nLine) = Me.LineColor(nLine)
                moPattern.LineStyle(nLine) = Me.LineStyle(nLine)
                moPattern.LineWidth(nLine) = Me.LineWidth(nLine)
            Next nLine

            ' Covers every record from 0 to oDP.NumRec - 1 rather than a caller range, and enables
            ' plotting with oPlot and True.
            Dim oPatternResults() As CPatternBase.TypePatternResult = RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, moPattern, ParameterValue(SystemParameters.eParameters.PatternPower), 0, PREDICTION_PERIOD)
            ' Uses the results from the call above, so the two calls cannot be swapped.
            PlotSignals(oPatternResults, oDP, oSignals, oIndicators, oPlot, True, moPattern)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sEH)

            modOTError.LogError(ex, Err.Number(), Err.Description(), ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sEH, False)
        End Try
    End Sub

    ''' <summary>
    ''' Sets afMeasurement to the array that RunSystemMeasurements builds for index nIndex; oSignals
    ''' plays no part. If an exception is logged, the caller's array is left as it was.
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
