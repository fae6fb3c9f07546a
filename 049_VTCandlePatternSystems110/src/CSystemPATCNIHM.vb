' Connects an inverted hammer/shooting star candle pattern object to the CSystemBase system
' framework, so the pattern can drive signals, chart markers and measurement arrays. The
' constructor builds the pattern before registering anything, because the measurement names are
' taken from it. After that, CreateSignals, CreatePlot and CalculateSystemMeasurements each
' forward to modPatternSystemUtils with the stored pattern and the Pattern Power parameter.
' CreatePlot copies display line settings onto the pattern first, and it scans the whole series
' instead of a given record range. Exceptions that pass the native filter are logged and not
' rethrown.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports VTCandlePatternSystems110.modPatternSystemUtils

Public Class CSystemPATCNIHM
    Inherits CSystemBase

#Region "     Option Declarations"

    'Local variable(s) to hold property value(s)
    '---------------------------------------------------------------------------
    Private moPattern As CPatternBase

    ''' <summary>
    ''' moPattern must be assigned before the final call, which reads NumMeasurements and
    ''' MeasurementName from it.
    ''' </summary>
    Public Sub New()
        moPattern = New CyvoVio.CPatternCandleIHM
        InitializeDescription("Inverted Hammer/Shooting Star Candle Pattern", "PATCNIHM", "Long at the close of the bar that completes an inverted hammer, short at a shooting star, for patterns of at least the given power.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        ' Declares the one integer parameter, Pattern Power, with a Single default of
        ' enuPatternPowerOff. Later methods read it by SystemParameters.eParameters.PatternPower.
        InitializeParameters(1, New String() {"Pattern Power"}, New enuParamType() {enuParamType.enuParamTypeInteger}, New Single() {enuPatternPower.enuPatternPowerOff})
        ' Sets up two display lines, index 0 Bearish and index 1 Bullish. CreatePlot copies them
        ' onto the pattern index by index.
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        ' Gathers one name per measurement index from 0 to NumMeasurements - 1, giving an empty
        ' array when the count is 0.
        InitializeSystemMeasurements(moPattern.NumMeasurements, Enumerable.Range(0, moPattern.NumMeasurements).Select(Function(i) moPattern.MeasurementName(i)).ToArray())
    End Sub

#End Region

#Region "     System Information"

    ''' <summary>
    ''' Returns a constant phrase that includes its leading article. If an exception is logged, the
    ''' result is Nothing.
    ''' </summary>
    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim sEH As String = String.Empty

            Try

                AdvisorText = "anInverted Hammer/Shooting Star Candle Pattern"

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sEH)

                ' Only exceptions for which FilterNativeException returns True reach this line;
                ' the rest propagate. The filter runs before the stack unwinds, while
                ' Marshal.GetExceptionPointers is meaningful, and sEH is added after the managed
                ' trace.
                modOTError.LogError(ex, Err.Number(), Err.Description(), ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sEH, False)
            End Try
        End Get
    End Property

#End Region

#Region "     Parameters"

#End Region

#Region "     Methods"

    ''' <summary>
    ''' Reports a constant warmup of 5 records, with no dependence on afMaxParm.
    ''' </summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sEH As String = String.Empty

        ' Defined result of 0 in case the Try block exits through a logged exception.
        WarmupPeriod = 0

        Try

            WarmupPeriod = 5

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sEH)

            modOTError.LogError(ex, Err.Number(), Err.Description(), ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sEH, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns True for any parameters and leaves sErrorDescription untouched. False comes back
    ''' only after a logged exception.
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

            ' Signals only, for lStartRec to lEndRec, with Nothing and False as the plot
            ' arguments. The results that RunSignals returns are not used.
            modPatternSystemUtils.RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False, moPattern, _
                                    ParameterValue(SystemParameters.eParameters.PatternPower), 0, PREDICTION_PERIOD)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sEH)

            modOTError.LogError(ex, Err.Number(), Err.Description(), ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sEH, False)
        End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sEH As String = String.Empty

        Try

            Dim nLine As Integer
            ' Before anything is drawn, this copies color, style and width for each display line
            ' from this system onto the shared pattern.
            For nLine = 0 To NumLines - 1
                moPattern.LineColor(nLine) = Me.LineColor(nLine)
                moPattern.LineStyle(nLine) = Me.LineStyle(nLine)
                moPattern.LineWidth(nLine) = Me.LineWidth(nLine)
            Next nLine

            ' Runs over all records, 0 to oDP.NumRec - 1, with the plot and True, and keeps the
            ' pattern results for drawing.
            Dim oPatternResults() As CPatternBase.TypePatternResult = RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, moPattern, ParameterValue(SystemParameters.eParameters.PatternPower), 0, PREDICTION_PERIOD)

            ' Needs the results from RunSignals, so its place after that call is required.
            PlotSignals(oPatternResults, oDP, oSignals, oIndicators, oPlot, True, moPattern)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sEH)

            modOTError.LogError(ex, Err.Number(), Err.Description(), ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sEH, False)
        End Try
    End Sub

    ''' <summary>
    ''' Assigns afMeasurement the array computed for measurement nIndex between lStartRec and
    ''' lEndRec; oSignals is not forwarded. If an exception is logged, afMeasurement keeps the
    ''' caller's array.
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
