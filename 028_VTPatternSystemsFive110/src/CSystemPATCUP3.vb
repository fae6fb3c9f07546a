' Turns the cup-and-handle pattern object held in moPattern into a trading system. Its parameters
' are the pattern's editable parameters plus a trailing power value. CreatePlot and CreateSignals
' both push the system's current parameter values into moPattern, then hand it to RunSignals with
' the last system parameter as the power. CreatePlot also copies line styling first, scans every
' record and draws the results with PlotSignals. Because both methods share moPattern, the copy
' has to come before each run.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTPatternsFour110

Public Class CSystemPATCUP3
    Inherits CSystemBase


    '*** CLASS-LEVEL VARIABLES
    '-------------------------------------------------------------------------------
    Private moPattern As CPatternCupHandle
    '*** END OF "CLASS LEVEL VARIABLE" SECTION *************************************

    Public Sub New()
        moPattern = New CPatternCupHandle
        InitializeDescription("Cup and Handle Pattern 3", "PATCUP3", "Long when price breaks out of a cup and handle, with the settings of the cup and handle pattern and a minimum pattern power.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        ' PatternSystemParameters fills these empty arrays through its ByRef arguments and returns
        ' the parameter count. Arguments are evaluated left to right, so by the time
        ' InitializeParameters reads asName, anType and afDefault they already hold the filled
        ' names, types and defaults.
        Dim asName() As String = Nothing, anType() As enuParamType = Nothing, afDefault() As Single = Nothing, anEnumCount() As Integer = Nothing, anEnumValues()() As Integer = Nothing, asEnumNames()() As String = Nothing
        InitializeParameters(PatternSystemParameters(moPattern, asName, anType, afDefault, anEnumCount, anEnumValues, asEnumNames), asName, anType, afDefault)
        ' The enum counts, values and names from that same call set up the display of any
        ' enum-typed parameters.
        InitializeParameterDisplaySettings(mafMinDisplayValue, mafMaxDisplayValue, Nothing, anEnumCount, anEnumValues, asEnumNames)
        InitializeDisplaySettings(1, New String() {"Cup and Handle"})
    End Sub

    Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, _
                                ByVal oSignals As CSignalsBase, _
                                ByVal oIndicators As CIndicatorLibBase, _
                                ByVal oPlot As CSystemPlotBase)
        Dim sNativeInfo As String = ""

        Dim pat As CPatternBase.TypePatternResult()

        Dim nLine As Integer
        Dim nParam As Integer
        Dim lParamIndex As Integer

        Try
            ' The pattern object gets the user's colour, style and width for each line, so
            ' PlotSignals draws with the system's display settings.
            For nLine = 0 To Me.NumLines - 1
                moPattern.LineColor(nLine) = Me.LineColor(nLine)
                moPattern.LineStyle(nLine) = Me.LineStyle(nLine)
                moPattern.LineWidth(nLine) = Me.LineWidth(nLine)
            Next nLine

            ' lParamIndex starts at 0, and each system parameter feeds the next editable pattern
            ' parameter while non-editable ones are skipped. With editable flags True, False,
            ' True, system parameters 0 and 1 land in pattern parameters 0 and 2. This relies on
            ' the system parameters being listed in the same order as the editable pattern
            ' parameters.
            For nParam = 0 To moPattern.NumParameters - 1
                If (moPattern.ParameterEditable(nParam) = True) Then
                    'DIRECTION IS A STRING
                    If (moPattern.ParameterType(nParam) = enuParamType.enuParamTypeString) Then
                        moPattern.ParameterValueString(nParam) = Me.ParameterValueString(lParamIndex)
                    Else
                        moPattern.ParameterValue(nParam) = Me.ParameterValue(lParamIndex)
                    End If
                    lParamIndex = lParamIndex + 1
                End If
            Next nParam

            ' Scans every record from 0 to NumRec - 1, with the plot object and True. The last
            ' system parameter is the power, followed by a start record of 0 and a limit of 1000.
            ' The results are kept for drawing.
            pat = RunSignals(0, oDP.NumRec - 1, _
                                    oDP, oSignals, oIndicators, oPlot, True, _
                                    moPattern, MyBase.ParameterValue(MyBase.NumParameters - 1), _
                                    0, 1000)
            ' Draws the results of the run just made, using the line settings copied above.
            PlotSignals(pat, oDP, oSignals, oIndicators, oPlot, True, moPattern)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Overrides Sub CreateSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, _
                                    ByVal oDP As CNSDPBase, _
                                    ByVal oSignals As CSignalsBase, _
                                    ByVal oIndicators As CIndicatorLibBase)
        Dim sNativeInfo As String = ""

        Dim nParam As Integer
        Dim lParamIndex As Integer

        Try
            ' Same mapping as in CreatePlot, repeated so signals use the current settings even
            ' when CreatePlot has not run.
            For nParam = 0 To moPattern.NumParameters - 1
                If (moPattern.ParameterEditable(nParam) = True) Then
                    'DIRECTION IS A STRING
                    If (moPattern.ParameterType(nParam) = enuParamType.enuParamTypeString) Then
                        moPattern.ParameterValueString(nParam) = Me.ParameterValueString(lParamIndex)
                    Else
                        moPattern.ParameterValue(nParam) = Me.ParameterValue(lParamIndex)
                    End If
                    lParamIndex = lParamIndex + 1
                End If
            Next nParam

            ' Only the requested record range is scanned. No plot object is given, and the
            ' returned results are discarded.
            RunSignals(nStartRec, nEndRec, _
                                    oDP, oSignals, oIndicators, Nothing, False, _
                                    moPattern, MyBase.ParameterValue(MyBase.NumParameters - 1), _
                                    0, 1000)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub


    Overrides Function WarmupPeriod(ByRef afMaxParam() As Single) As Integer
        Dim sNativeInfo As String = ""

        Try
            ' Uses the second entry of afMaxParam. CInt rounds to the nearest whole number with
            ' halves going to even, so 12.5 gives 12 and 13.5 gives 14.
            WarmupPeriod = CInt(afMaxParam(1))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
End Class
