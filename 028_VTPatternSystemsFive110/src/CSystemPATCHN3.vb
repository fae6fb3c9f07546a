' Turns channel-pattern detections into signals, using the channel pattern's own editable
' parameters followed by a minimum pattern power. The constructor asks PatternSystemParameters to
' build the parameter list from moPattern. Before each run, CreatePlot and CreateSignals copy the
' system's parameter values back onto the editable parameters of moPattern, in order. The system's
' last parameter is read as the required power. CreatePlot also copies line settings, scans every
' record, and plots the returned patterns.
Option Strict On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTPatternEngine110
Imports VTPatternsFour110
Imports VTPatternsThree110


Public Class CSystemPATCHN3
    Inherits CSystemBase
#Region "Variable declarations"
    ''' <summary>
    ''' Shared by every call on this system. Each run overwrites its parameters, so they always
    ''' reflect the latest system values.
    ''' </summary>
    Dim moPattern As CPatternChannels
#End Region

    Public Sub New()
        moPattern = New CPatternChannels
        InitializeDescription("Channel Pattern 3", "PATCHN3", "Long when price leaves a channel upward, short when it leaves one downward, with the settings of the channel pattern and a minimum pattern power.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        ' These arrays start as Nothing and are filled by PatternSystemParameters. Its return
        ' value is the parameter count.
        Dim asName() As String = Nothing, anType() As enuParamType = Nothing, afDefault() As Single = Nothing, anEnumCount() As Integer = Nothing, anEnumValues()() As Integer = Nothing, asEnumNames()() As String = Nothing
        InitializeParameters(PatternSystemParameters(moPattern, asName, anType, afDefault, anEnumCount, anEnumValues, asEnumNames), asName, anType, afDefault)
        ' The enum counts, values and names come from the same PatternSystemParameters call, so
        ' they line up with the parameters built above.
        InitializeParameterDisplaySettings(mafMinDisplayValue, mafMaxDisplayValue, Nothing, anEnumCount, anEnumValues, asEnumNames)
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
    End Sub

#Region "Methods and Functions"
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sNativeInfo As String = String.Empty
        Dim udtPattern() As CPatternBase.TypePatternResult
        Dim nCount As Integer
        Dim nParameterCount As Integer
        Try
            'copy over the cosmetic data from the system to the indicator
            For nCount = 0 To NumLines - 1

                moPattern.LineColor(nCount) = LineColor(nCount)
                moPattern.LineStyle(nCount) = LineStyle(nCount)
                moPattern.LineWidth(nCount) = LineWidth(nCount)
            Next nCount

            'copy over the parameters
            For nCount = 0 To moPattern.NumParameters - 1

                ' nParameterCount starts at 0 and moves on only for editable pattern parameters,
                ' so system parameters map onto them in order. For example, if only pattern
                ' parameters 0 and 2 are editable, they receive system parameters 0 and 1.
                If moPattern.ParameterEditable(nCount) Then
                    ' String parameters go through ParameterValueString and all others through
                    ' ParameterValue, matched on the pattern's own type.
                    If moPattern.ParameterType(nCount) = ZenveLor.enuParamType.enuParamTypeString Then
                        moPattern.ParameterValueString(nCount) = Me.ParameterValueString(nParameterCount)
                    Else
                        moPattern.ParameterValue(nCount) = Me.ParameterValue(nParameterCount)
                    End If

                    nParameterCount = nParameterCount + 1
                End If
            Next nCount
            ' The power is read from the last system parameter (NumParameters - 1). A start edge
            ' of 0 and a cap of 1000 patterns are passed, and no code string is given.
            udtPattern = RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, moPattern, CType(ParameterValue(NumParameters - 1), enuPatternPower), 0, 1000)
            PlotSignals(udtPattern, oDP, oSignals, oIndicators, oPlot, True, moPattern)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim sNativeInfo As String = String.Empty
        Dim nCount As Integer
        Dim nParameterCount As Integer
        Try
            'copy over the parameters
            For nCount = 0 To moPattern.NumParameters - 1

                If moPattern.ParameterEditable(nCount) Then
                    If moPattern.ParameterType(nCount) = ZenveLor.enuParamType.enuParamTypeString Then
                        moPattern.ParameterValueString(nCount) = Me.ParameterValueString(nParameterCount)
                    Else
                        moPattern.ParameterValue(nCount) = Me.ParameterValue(nParameterCount)
                    End If

                    nParameterCount = nParameterCount + 1
                End If
            Next nCount

            ' This is the same parameter copy and call as CreatePlot, but over the given record
            ' range and with no plot. The returned array is discarded.
            RunSignals(nStartRec, nEndRec, oDP, oSignals, oIndicators, Nothing, False, moPattern, CType(ParameterValue(NumParameters - 1), enuPatternPower), 0, 1000)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Function WarmupPeriod(ByRef afMaxParam() As Single) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            ' The warm-up comes from index 1 of the largest parameter values, truncated to
            ' Integer. If that index is missing, the function returns 0, but only when the filter
            ' accepts the exception.
            WarmupPeriod = CInt(afMaxParam(1))
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
#End Region

End Class
