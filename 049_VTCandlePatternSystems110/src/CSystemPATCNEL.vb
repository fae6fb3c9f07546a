' Wraps one candle pattern object in the CSystemBase interface so that an engulfing-lines pattern
' can produce trading signals, a chart and measurements. The constructor creates the pattern
' first, then registers the description, one Pattern Power parameter, two display lines and the
' pattern's measurement names with the base class. CreateSignals, CreatePlot and
' CalculateSystemMeasurements hand the same stored pattern and the Pattern Power value to
' modPatternSystemUtils. CreatePlot first copies the line display settings onto the pattern. Each
' overridden member logs exceptions that pass the native filter instead of rethrowing them.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports VTCandlePatternSystems110.modPatternSystemUtils

Public Class CSystemPATCNEL
    Inherits CSystemBase


    ''' <summary>
    ''' The only pattern detector this system owns. It is created in the constructor and passed to
    ''' every signal, plot and measurement call, so it must be assigned before any of them runs.
    ''' </summary>
    Private moPattern As CPatternBase

    ''' <summary>
    ''' Order matters here. moPattern is assigned first because the last step reads its
    ''' NumMeasurements and MeasurementName.
    ''' </summary>
    Public Sub New()
        moPattern = New CyvoVio.CPatternCandleEL
        InitializeDescription("Engulfing Lines Candle Pattern", "PATCNEL", "Long at the close of the bar that completes a bullish engulfing line, short at a bearish one, for patterns of at least the given power.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        ' Registers one integer parameter whose default is enuPatternPowerOff, stored as a Single.
        ' Later methods read it back through SystemParameters.eParameters.PatternPower.
        InitializeParameters(1, New String() {"Pattern Power"}, New enuParamType() {enuParamType.enuParamTypeInteger}, New Single() {enuPatternPower.enuPatternPowerOff})
        ' Registers two display lines: index 0 is Bearish and index 1 is Bullish. CreatePlot
        ' copies the settings at these indexes onto the pattern.
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        ' Builds the names for indexes 0 to NumMeasurements - 1. A count of 0 gives an empty
        ' array; a negative count would make Enumerable.Range throw.
        InitializeSystemMeasurements(moPattern.NumMeasurements, Enumerable.Range(0, moPattern.NumMeasurements).Select(Function(i) moPattern.MeasurementName(i)).ToArray())
    End Sub

#Region "     System Information"

    ''' <summary>
    ''' Returns a fixed phrase with its article included, ready to drop into a sentence. If an
    ''' exception were logged, the property would return Nothing.
    ''' </summary>
    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim sEH As String = String.Empty

            Try

                AdvisorText = "an Engulfing Lines Candle Pattern"

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sEH)

                ' Runs only when FilterNativeException returns True; otherwise the exception keeps
                ' propagating. The filter runs before unwinding, while
                ' Marshal.GetExceptionPointers can still describe the fault, and sEH is appended
                ' after the managed trace.
                modOTError.LogError(ex, Err.Number(), Err.Description(), ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sEH, False)
            End Try
        End Get
    End Property

#End Region
#Region "     Parameters"

#End Region
    ''' <summary>
    ''' Requests a fixed 5 records of history, whatever the values in afMaxParm.
    ''' </summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sEH As String = String.Empty

        ' Preset so that a logged exception makes the function return 0.
        WarmupPeriod = 0

        Try

            WarmupPeriod = 5

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sEH)

            modOTError.LogError(ex, Err.Number(), Err.Description(), ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sEH, False)
        End Try
    End Function

    ''' <summary>
    ''' Accepts any parameter set and leaves sErrorDescription as the caller passed it. The False
    ''' preset is returned only after a logged exception.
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
    ''' Scans lStartRec to lEndRec with no plot (Nothing, False), so only oSignals receives output.
    ''' The pattern results that RunSignals returns are not kept.
    ''' </summary>
    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim sEH As String = String.Empty

        Try

            modPatternSystemUtils.RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False, moPattern, _
                                    ParameterValue(SystemParameters.eParameters.PatternPower), 0, PREDICTION_PERIOD)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sEH)

            modOTError.LogError(ex, Err.Number(), Err.Description(), ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sEH, False)
        End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sEH As String = String.Empty
        Dim nLine As Integer

        Try

            ' Copies each display line's color, style and width onto the pattern before RunSignals
            ' and PlotSignals use it, so the drawing follows this system's settings.
            For nLine = 0 To NumLines - 1
                moPattern.LineColor(nLine) = Me.LineColor(nLine)
                moPattern.LineStyle(nLine) = Me.LineStyle(nLine)
                moPattern.LineWidth(nLine) = Me.LineWidth(nLine)
            Next nLine

            ' Unlike CreateSignals, this scans the whole series, records 0 to oDP.NumRec - 1, and
            ' passes the plot with True. The results are kept for PlotSignals.
            Dim oPatternResults() As CPatternBase.TypePatternResult = RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, moPattern, ParameterValue(SystemParameters.eParameters.PatternPower), 0, PREDICTION_PERIOD)

            ' Draws from the results just computed, so it must come after RunSignals.
            PlotSignals(oPatternResults, oDP, oSignals, oIndicators, oPlot, True, moPattern)


        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sEH)

            modOTError.LogError(ex, Err.Number(), Err.Description(), ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sEH, False)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces afMeasurement with the array computed for measurement nIndex over the record range;
    ''' oSignals is not passed on. A logged exception leaves the caller's array unchanged.
    ''' </summary>
    Public Overrides Sub CalculateSystemMeasurements(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer, ByRef afMeasurement() As Single)
        Dim sEH As String = String.Empty

        Try

            afMeasurement = modPatternSystemUtils.RunSystemMeasurements(lStartRec, lEndRec, oDP, oIndicators, moPattern, nIndex)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sEH)

            modOTError.LogError(ex, Err.Number(), Err.Description(), ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sEH, False)
        End Try

    End Sub

End Class
