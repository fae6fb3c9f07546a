' Runs the scallop pattern as a trading system whose parameters come from the pattern's own
' settings plus a power value. The constructor builds the parameter list from the pattern object
' it owns. CreateSignals and CreatePlot both copy the current system parameters onto that pattern
' before handing it to RunSignals, so changed settings apply on the next run. CreatePlot also
' copies line styles, scans every record and draws the results through PlotSignals.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports System.Runtime.InteropServices
Imports VTPatternEngine110
Imports VTPatternsFour110


Public Class CSystemPATSCL3
    Inherits CSystemBase

    Dim moPattern As CPatternScallops

    Public Sub New()
        moPattern = New CPatternScallops
        InitializeDescription("Scallop Pattern 3", "PATSCL3", "Long when price breaks above the lip of an ascending scallop, short below that of a descending one, with the settings of the scallop pattern and a minimum pattern power.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        ' These arrays start as Nothing and are passed with the pattern to
        ' PatternSystemParameters; its return value and the same arrays then give the parameter
        ' names, types, defaults and enum choices.
        Dim asName() As String = Nothing, anType() As enuParamType = Nothing, afDefault() As Single = Nothing, anEnumCount() As Integer = Nothing, anEnumValues()() As Integer = Nothing, asEnumNames()() As String = Nothing
        InitializeParameters(PatternSystemParameters(moPattern, asName, anType, afDefault, anEnumCount, anEnumValues, asEnumNames), asName, anType, afDefault)
        InitializeParameterDisplaySettings(mafMinDisplayValue, mafMaxDisplayValue, Nothing, anEnumCount, anEnumValues, asEnumNames)
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase)

        Dim sNative As String = String.Empty
        Try

            Dim I As Integer
            Dim j As Integer
            Dim nParam As Integer

            ' Copies each display line's colour, style and width onto the pattern so its drawing
            ' follows the system's line settings.
            For I = 0 To Me.NumLines - 1
                moPattern.LineColor(I) = Me.LineColor(I)
                moPattern.LineStyle(I) = Me.LineStyle(I)
                moPattern.LineWidth(I) = Me.LineWidth(I)
            Next

            ' Editable pattern parameters take system parameters in order, and a non-editable one
            ' is skipped without using a slot: if pattern parameter 1 is locked, pattern
            ' parameters 0, 2 and 3 get system values 0, 1 and 2.
            nParam = 0
            For j = 0 To moPattern.NumParameters - 1
                If moPattern.ParameterEditable(j) Then
                    If moPattern.ParameterType(j) = enuParamType.enuParamTypeString Then
                        moPattern.ParameterValueString(j) = ParameterValueString(nParam)
                    Else
                        moPattern.ParameterValue(j) = Me.ParameterValue(nParam)
                    End If
                    nParam = nParam + 1
                End If
            Next

            Dim result() As CPatternBase.TypePatternResult
            ' Scans records 0 to NumRec - 1 with plotting on, passing the last system parameter as
            ' the power and 0 and 1000 as bounds.
            result = RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, moPattern, ParameterValue(NumParameters - 1), 0, 1000)

            'Do the results plotting
            PlotSignals(result, oDP, oSignals, oIndicators, oPlot, True, moPattern)

            Exit Sub

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNative)

            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

        End Try

    End Sub

    Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase)

        Dim sNative As String = String.Empty
        Try

            Dim I As Integer
            Dim nParam As Integer

            ' This is the same editable-parameter mapping as in CreatePlot, and it must come
            ' before RunSignals or the pattern would run with stale settings.
            nParam = 0
            For I = 0 To moPattern.NumParameters - 1
                If moPattern.ParameterEditable(I) Then
                    If moPattern.ParameterType(I) = enuParamType.enuParamTypeString Then
                        moPattern.ParameterValueString(I) = ParameterValueString(nParam)
                    Else
                        moPattern.ParameterValue(I) = ParameterValue(nParam)
                    End If
                    nParam = nParam + 1
                End If
            Next

            ' Only the caller's record range is scanned, with no plot object and plotting off.
            Call RunSignals(nStartRec, nEndRec, oDP, oSignals, oIndicators, Nothing, False, moPattern, ParameterValue(NumParameters - 1), 0, 1000)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNative)

            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

        End Try

    End Sub

    Public Overrides Function WarmupPeriod(ByRef afMaxParam() As Single) As Integer

        Dim sNative As String = String.Empty
        Try
            ' The Single is converted to Integer implicitly with half-to-even rounding, so 20.5
            ' gives 20. If an exception is caught, the function ends unassigned and returns 0.
            Return afMaxParam(1)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNative)

            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

        End Try

    End Function

End Class
