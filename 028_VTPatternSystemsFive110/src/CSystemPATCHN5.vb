' Turns channel-pattern detections into long and short signals, using only a minimum pattern power
' as the system's parameter. Both CreateSignals and CreatePlot cast that one parameter to
' enuPatternPower and call modPatternSystemUtils.RunSignals. They also pass a fixed start edge of
' 0, a cap of 1000 patterns, and an empty code string. CreatePlot first copies the line settings
' onto moPattern, scans every record, then passes the results to PlotSignals. Each member logs
' only the exceptions that modOTError.FilterNativeException accepts.
Option Strict On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports vtpatternsFour110
Imports VTPatternEngine110

Public Class CSystemPATCHN5
    Inherits CSystemBase

#Region "Variable declarations"
    ''' <summary>
    ''' The field is fully qualified, but the lower-case import names the same namespace, since
    ''' Visual Basic ignores case. The object is created once and reused by every call.
    ''' </summary>
    Private moPattern As vtPatternsFour110.CPatternChannels
#End Region

    Public Sub New()
        moPattern = New CPatternChannels
        InitializeDescription("Channel Pattern 5", "PATCHN5", "Long when price leaves a channel upward, short when it leaves one downward, for channels of at least the given power.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        ' There is only one parameter, so the power is always ParameterValue(0). Its default is
        ' stored as the Single value of enuPatternPowerOff.
        InitializeParameters(1, New String() {"Pattern Power"}, New enuParamType() {enuParamType.enuParamTypeInteger}, New Single() {enuPatternPower.enuPatternPowerOff})
        ' Index 0 is Bearish and index 1 is Bullish, matching the line indexes copied in
        ' CreatePlot.
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
    End Sub

    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' If an exception is handled below, the property returns Nothing.
                AdvisorText = "a Channel Pattern"
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

#Region "Methods and Functions"


    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            ' No warm-up is requested, and afMaxParm is ignored.
            WarmupPeriod = 0
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            ' Every power value is accepted here. The CType in CreateSignals and CreatePlot takes
            ' the stored number as it is.
            ValidParameters = True
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim nLastEdge As Integer
            Dim eRequiredPower As enuPatternPower
            Dim sTrendStrength As String = ""
            Dim nMaxPatterns As Integer

            'defaults for function
            nLastEdge = 0
            ' These are the same start edge and cap as in CreatePlot, so both paths detect the
            ' same patterns.
            nMaxPatterns = 1000

            ' The cast reads the numeric parameter back as the enum it was stored from.
            eRequiredPower = CType(ParameterValue(0), enuPatternPower)

            ' sTrendStrength stays empty, so no single code is picked, unlike the candle system.
            ' No plot is passed, and the returned array is dropped.
            modPatternSystemUtils.RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False, moPattern, eRequiredPower, nLastEdge, nMaxPatterns, sTrendStrength)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim udtPattern() As CPatternBase.TypePatternResult
            Dim nLastEdge As Integer
            Dim eRequiredPower As enuPatternPower
            Dim sTrendStrength As String = ""
            Dim nMaxPatterns As Integer
            Dim nLineCount As Integer

            'defaults for function
            nLastEdge = 0
            nMaxPatterns = 1000

            'copy over the cosmetic data from the system to the indicator
            For nLineCount = 0 To NumLines - 1

                ' Only the plot path copies line settings. CreateSignals relies on whatever values
                ' moPattern already has.
                moPattern.LineColor(nLineCount) = LineColor(nLineCount)
                moPattern.LineStyle(nLineCount) = LineStyle(nLineCount)
                moPattern.LineWidth(nLineCount) = LineWidth(nLineCount)
            Next nLineCount

            eRequiredPower = CType(ParameterValue(0), enuPatternPower)

            ' Scans records 0 to NumRec - 1 with the plot passed in, and keeps the detected
            ' patterns for the next step.
            udtPattern = modPatternSystemUtils.RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, moPattern, eRequiredPower, nLastEdge, nMaxPatterns, sTrendStrength)

            ' Must follow RunSignals, because it draws the udtPattern array that call returned.
            modPatternSystemUtils.PlotSignals(udtPattern, oDP, oSignals, oIndicators, oPlot, True, moPattern)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub CalculateSystemMeasurements(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer, ByRef afMeasurement() As Single)
        Dim sNativeInfo As String = String.Empty
        Try

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' Runs only when the filter returns True; any other exception leaves the method.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

#End Region

End Class
