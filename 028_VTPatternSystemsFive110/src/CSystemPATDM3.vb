' Turns the double/triple top-bottom pattern object held in moPattern into a trading system. Its
' parameters mirror the pattern's editable parameters, with one extra trailing power value. Before
' each run, CreatePlot and CreateSignals copy the system's parameter values into the shared
' moPattern, then call RunSignals with the last system parameter as the power. CreatePlot alone
' copies line styles beforehand, covers all records and passes the results to PlotSignals.
' WarmupPeriod reads one fixed slot of the maximum-parameter array.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTPatternsFour110

Public Class CSystemPATDM3
    Inherits CSystemBase

    '*** CLASS-LEVEL VARIABLES
    '-------------------------------------------------------------------------------
    Private moPattern As CPatternTopBottom
    '*** END OF "CLASS LEVEL VARIABLE" SECTION *************************************

    Public Sub New()
        moPattern = New CPatternTopBottom
        InitializeDescription("Double Top/Bottom Pattern 3", "PATDM3", "Long when price confirms a double or triple bottom, short when it confirms a double or triple top, with the settings of the top/bottom pattern and a minimum pattern power.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        ' These arrays start empty and are filled by PatternSystemParameters through ByRef. Its
        ' return value, the parameter count, is evaluated first, so the filled arrays are what
        ' InitializeParameters receives.
        Dim asName() As String = Nothing, anType() As enuParamType = Nothing, afDefault() As Single = Nothing, anEnumCount() As Integer = Nothing, anEnumValues()() As Integer = Nothing, asEnumNames()() As String = Nothing
        InitializeParameters(PatternSystemParameters(moPattern, asName, anType, afDefault, anEnumCount, anEnumValues, asEnumNames), asName, anType, afDefault)
        ' Enum counts, values and names from the same call describe any enum parameters to the
        ' parameter display.
        InitializeParameterDisplaySettings(mafMinDisplayValue, mafMaxDisplayValue, Nothing, anEnumCount, anEnumValues, asEnumNames)
        ' Three lines named Pattern, Bullish and Bearish; the CreatePlot loop copies the style of
        ' each onto the pattern object.
        InitializeDisplaySettings(3, New String() {"Pattern", "Bullish", "Bearish"})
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
            ' Line colour, style and width move onto the pattern object, so drawing through
            ' moPattern matches the user's display settings.
            For nLine = 0 To Me.NumLines - 1
                moPattern.LineColor(nLine) = Me.LineColor(nLine)
                moPattern.LineStyle(nLine) = Me.LineStyle(nLine)
                moPattern.LineWidth(nLine) = Me.LineWidth(nLine)
            Next nLine

            ' Each editable pattern parameter takes the next system parameter in turn, and
            ' non-editable ones are passed over. For flags False, True, True, system parameters 0
            ' and 1 go to pattern parameters 1 and 2. String-typed parameters go through
            ' ParameterValueString so their text is kept.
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

            ' Runs from record 0 to NumRec - 1 with the plot object and True. The power comes from
            ' the last system parameter, then 0 and 1000 are passed in the same positions as a
            ' start record and a limit.
            pat = RunSignals(0, oDP.NumRec - 1, _
                                    oDP, oSignals, oIndicators, oPlot, True, _
                                    moPattern, MyBase.ParameterValue(MyBase.NumParameters - 1), _
                                    0, 1000)

            ' The results of that run are drawn with the pattern's copied line styles.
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
            ' Repeats CreatePlot's mapping so signal creation always works from the current
            ' parameter values.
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

            ' Covers only nStartRec to nEndRec. Nothing and False are passed in place of a plot,
            ' and the returned results are not kept.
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
            ' Uses the sixth entry of afMaxParam. CInt rounds halves to even, so 20.5 gives 20 and
            ' 21.5 gives 22.
            WarmupPeriod = CInt(afMaxParam(5))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
End Class
