' Wraps a support and resistance pattern as a trading system that also reports measurements. The
' constructor builds parameters, four display lines and a measurement list from the pattern.
' CreateSignals, CreatePlot and CalculateSystemMeasurements each copy the user's editable values
' into moPattern before use. Each of these paths then forces pattern parameter 9: to -1 for
' signals and measurements, and to 1 for plotting. Signal and plot runs also pass system
' parameters 3 and 4 as integers, and take the minimum power from the index given by the pattern's
' NumUserParms.
Option Strict On
Option Explicit On

Imports ZenveLor
Imports VTPatternsThree110
Imports VTPatternEngine110


Public Class CSystemPATSAR
    Inherits CSystemBase

    ' WarningBeginDeclarations
    Private moPattern As CPatternSupportResistance3
    ' WarningEndDeclarations

    Public Sub New()
        ' Created first, because the parameter, display and measurement setup below all read from
        ' this instance.
        moPattern = New CPatternSupportResistance3
        InitializeDescription("Support and Resistance Pattern", "PATSAR", "Long when price breaks out upward through a support or resistance line, short when it breaks out downward, for lines between the minimum and maximum length, with the settings of the pattern and a minimum pattern power.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        ' These arrays start as Nothing and pass through PatternSystemParameters before
        ' InitializeParameters and the display settings use them, so the order of these calls
        ' matters.
        Dim asName() As String = Nothing, anType() As enuParamType = Nothing, afDefault() As Single = Nothing, anEnumCount() As Integer = Nothing, anEnumValues()() As Integer = Nothing, asEnumNames()() As String = Nothing
        InitializeParameters(PatternSystemParameters(moPattern, asName, anType, afDefault, anEnumCount, anEnumValues, asEnumNames), asName, anType, afDefault)
        InitializeParameterDisplaySettings(mafMinDisplayValue, mafMaxDisplayValue, Nothing, anEnumCount, anEnumValues, asEnumNames)
        ' Four display lines, matching the four names. CreatePlot copies styling for each of them
        ' into the pattern by index.
        InitializeDisplaySettings(4, New String() {"Bearish Breakout", "Bullish Breakout", "Forming Line", "ATR Band"})
        ' Measurement names are read from the pattern for indices 0 to NumMeasurements - 1, so the
        ' count and the names stay in step. With 3 measurements, Range yields 0, 1 and 2.
        InitializeSystemMeasurements(moPattern.NumMeasurements, Enumerable.Range(0, moPattern.NumMeasurements).Select(Function(i) moPattern.MeasurementName(i)).ToArray())
    End Sub

    ' WarningBeginHelp
    ' WarningEndHelp
    ' WarningBeginPropertiesAndMethods
    Public Overloads Overrides ReadOnly Property AdvisorText() As String
        Get
            Const sMETHOD As String = "AdvisorText"

            Dim sTemp As String = String.Empty

            ' The exception filter both decides whether to catch and collects native details into
            ' sTemp for the log. An uncaught exception reaches the caller. A caught one leaves the
            ' property returning Nothing.
            Try
                AdvisorText = "a Support and Resistance Pattern"
            Catch Exc As Exception When (modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTemp))
                Call modOTError.LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Reports no warmup bars and ignores afMaxParm.
    ''' </summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Const sMETHOD As String = "WarmupPeriod"

        Dim sTemp As String = String.Empty

        Try
            WarmupPeriod = 0
        Catch Exc As Exception When (modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTemp))
            Call modOTError.LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, False)
        End Try
    End Function

    ''' <summary>
    ''' Every parameter set passes and sErrorDescription is untouched. If an exception is caught,
    ''' the result is False.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Const sMETHOD As String = "ValidParameters"

        Dim sTemp As String = String.Empty

        Try
            ValidParameters = True
        Catch Exc As Exception When (modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTemp))
            Call modOTError.LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, False)
        End Try
    End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Const sMETHOD As String = "CreateSignals"

        Dim sTemp As String = String.Empty

        Try

            Dim i As Integer
            Dim nIndex As Integer

            ' Maps only the editable pattern parameters onto consecutive system values, with
            ' nIndex counting from 0. If pattern parameter 2 is not editable, pattern parameter 3
            ' takes system value 2.
            For i = 0 To moPattern.NumParameters - 1
                If moPattern.ParameterEditable(i) Then
                    If moPattern.ParameterType(i) = enuParamType.enuParamTypeString Then
                        moPattern.ParameterValueString(i) = ParameterValueString(nIndex)
                    Else
                        moPattern.ParameterValue(i) = ParameterValue(nIndex)
                    End If
                    nIndex = nIndex + 1
                End If
            Next i
            ' Set after the copy loop, so it overrides any value just copied into pattern index 9.
            ' Signal generation runs with -1 here, while CreatePlot uses 1.
            moPattern.ParameterValue(9) = -1

            ' The minimum power comes from system index NumUserParms rather than from the last
            ' parameter. System values 3 and 4 go through CInt, which rounds halves to even, so
            ' 2.5 becomes 2 and 3.5 becomes 4.
            Call RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False, moPattern, CType(Me.ParameterValue(Me.moPattern.NumUserParms), enuPatternPower), CInt(Me.ParameterValue(3)), CInt(Me.ParameterValue(4)))
        Catch Exc As Exception When (modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTemp))
            Call modOTError.LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, False)
        End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Const sMETHOD As String = "CreatePlot"

        Dim sTemp As String = String.Empty

        Try
            Dim afResults() As CPatternBase.TypePatternResult
            Dim i As Integer
            Dim nIndex As Integer

            ' Styling is copied before the run so the drawn lines follow the user's settings.
            For i = 0 To Me.NumLines - 1
                moPattern.LineColor(i) = Me.LineColor(i)
                moPattern.LineStyle(i) = Me.LineStyle(i)
                moPattern.LineWidth(i) = Me.LineWidth(i)
            Next i

            ' Repeats the parameter copy so this path does not depend on values left in the
            ' pattern by an earlier call.
            For i = 0 To moPattern.NumParameters - 1
                If moPattern.ParameterEditable(i) Then
                    If moPattern.ParameterType(i) = enuParamType.enuParamTypeString Then
                        moPattern.ParameterValueString(i) = ParameterValueString(nIndex)
                    Else
                        moPattern.ParameterValue(i) = ParameterValue(nIndex)
                    End If
                    nIndex = nIndex + 1
                End If
            Next i
            ' Plotting is the only path that runs with 1 in pattern index 9. It must come after
            ' the loop, or the copied value would remain.
            moPattern.ParameterValue(9) = 1

            ' Covers records 0 to NumRec - 1 and draws into oPlot. It passes the same power and
            ' integer arguments as CreateSignals, and its results go to PlotSignals.
            afResults = RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, moPattern, CType(Me.ParameterValue(Me.moPattern.NumUserParms), enuPatternPower), CInt(Me.ParameterValue(3)), CInt(Me.ParameterValue(4)))

            Call PlotSignals(afResults, oDP, oSignals, oIndicators, oPlot, True, moPattern)
        Catch Exc As Exception When (modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTemp))
            Call modOTError.LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, False)
        End Try
    End Sub

    Public Overrides Sub CalculateSystemMeasurements(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer, ByRef afMeasurement() As Single)
        Const sMETHOD As String = "CalculateSystemMeasurements"

        Dim sTemp As String = String.Empty

        Try

            Dim i As Integer
            Dim nIndex2 As Integer

            ' nIndex2 is needed because nIndex is already this method's parameter, which is passed
            ' unchanged to RunSystemMeasurements.
            For i = 0 To moPattern.NumParameters - 1
                If moPattern.ParameterEditable(i) Then
                    If moPattern.ParameterType(i) = enuParamType.enuParamTypeString Then
                        moPattern.ParameterValueString(i) = ParameterValueString(nIndex2)
                    Else
                        moPattern.ParameterValue(i) = ParameterValue(nIndex2)
                    End If
                    nIndex2 = nIndex2 + 1
                End If
            Next i
            ' Measurements use the same -1 setting in pattern index 9 as signal generation.
            moPattern.ParameterValue(9) = -1

            ' The returned array replaces afMeasurement through ByRef. If an exception is caught
            ' before this line, afMeasurement keeps the caller's array.
            afMeasurement = RunSystemMeasurements(lStartRec, lEndRec, oDP, oIndicators, moPattern, nIndex)
        Catch Exc As Exception When (modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTemp))
            Call modOTError.LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, False)
        End Try
    End Sub
    ' WarningEndPropertiesAndMethods
End Class
