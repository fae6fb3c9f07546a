' Wraps a gap pattern object as a trading system. The constructor builds the system's parameter
' list from the pattern. Both CreateSignals and CreatePlot first copy the user's current values
' back into the pattern, then hand it to the shared RunSignals routine. The pattern instance in
' moPattern is the only state kept between calls, and its parameters are rewritten on every run.
' CreateSignals scans a requested record range without a plot. CreatePlot scans every record,
' copies line styling as well, and passes the results on to PlotSignals.
Option Strict On
Option Explicit On

Imports ZenveLor
Imports VTPatternsThree110
Imports VTPatternEngine110

Public Class CSystemPATGAP3
    Inherits CSystemBase

    ' WarningBeginDeclarations
    Private moPattern As CPatternGap3
    ' WarningEndDeclarations

    Public Sub New()
        ' The pattern must exist before PatternSystemParameters is called below, because this
        ' system's own parameter list is built from the pattern.
        moPattern = New CPatternGap3
        InitializeDescription("Gap Pattern 3", "PATGAP3", "Long at the close of the bar that completes a bullish gap, short at a bearish one, with the settings of the gap pattern and a minimum pattern power.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        ' These arrays start as Nothing and are handed to PatternSystemParameters. The same arrays
        ' then feed InitializeParameters and the display settings, so the calls that follow depend
        ' on this order.
        Dim asName() As String = Nothing, anType() As enuParamType = Nothing, afDefault() As Single = Nothing, anEnumCount() As Integer = Nothing, anEnumValues()() As Integer = Nothing, asEnumNames()() As String = Nothing
        InitializeParameters(PatternSystemParameters(moPattern, asName, anType, afDefault, anEnumCount, anEnumValues, asEnumNames), asName, anType, afDefault)
        InitializeParameterDisplaySettings(mafMinDisplayValue, mafMaxDisplayValue, Nothing, anEnumCount, anEnumValues, asEnumNames)
        ' The count of 2 matches the two names in the array. These are the display lines whose
        ' color, style and width CreatePlot copies into the pattern by index.
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
    End Sub

    ' WarningBeginHelp
    ' WarningEndHelp
    ' WarningBeginPropertiesAndMethods
    Public Overloads Overrides ReadOnly Property AdvisorText() As String
        Get
            Const sMETHOD As String = "AdvisorText"

            Dim sTemp As String = String.Empty

            ' The When filter lets FilterNativeException decide whether to catch, and it fills
            ' sTemp with native details that are appended to the log. When the filter returns
            ' False, the exception propagates to the caller. When it is caught, the property
            ' returns Nothing because no value was assigned.
            Try
                AdvisorText = "a Gap Pattern"
            Catch Exc As Exception When (modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTemp))
                Call modOTError.LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Reports no warmup bars, whatever afMaxParm holds.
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
    ''' Accepts every parameter set and leaves sErrorDescription unchanged. If an exception is
    ''' caught, the function returns False, the Boolean default.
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

            ' The pattern lists all its parameters, but only the editable ones appear in this
            ' system's list, so nIndex walks the system list separately from i. Like every VB
            ' local, nIndex starts at 0. Example: if pattern parameter 1 is not editable, pattern
            ' parameters 0, 2 and 3 receive system values 0, 1 and 2.
            For i = 0 To moPattern.NumParameters - 1
                If moPattern.ParameterEditable(i) Then
                    ' String and numeric values go through different accessors, so the pattern's
                    ' parameter type decides which pair carries the value.
                    If moPattern.ParameterType(i) = enuParamType.enuParamTypeString Then
                        moPattern.ParameterValueString(i) = ParameterValueString(nIndex)
                    Else
                        moPattern.ParameterValue(i) = ParameterValue(nIndex)
                    End If
                    nIndex = nIndex + 1
                End If
            Next i
            ' The last system parameter is cast to enuPatternPower and passed as the minimum
            ' pattern power. Nothing and False mean no plot is produced on this path.
            Call RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False, moPattern, CType(Me.ParameterValue(NumParameters - 1), enuPatternPower))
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

            ' Line styling is pushed into the pattern before the run, so the plot drawn from it
            ' uses the user's colors, styles and widths. Index i addresses the same line on both
            ' sides.
            For i = 0 To Me.NumLines - 1
                moPattern.LineColor(i) = Me.LineColor(i)
                moPattern.LineStyle(i) = Me.LineStyle(i)
                moPattern.LineWidth(i) = Me.LineWidth(i)
            Next i

            ' Repeats the editable-parameter copy from CreateSignals, so the pattern holds current
            ' values on this path as well.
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

            ' Unlike CreateSignals, this scans the whole series from record 0 to NumRec - 1 with
            ' oPlot and True, and keeps the returned results for plotting.
            afResults = RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, moPattern, CType(Me.ParameterValue(Me.NumParameters - 1), enuPatternPower))

            Call PlotSignals(afResults, oDP, oSignals, oIndicators, oPlot, True, moPattern)
        Catch Exc As Exception When (modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTemp))
            Call modOTError.LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, False)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing, and afMeasurement is left as the caller passed it. This constructor registers
    ''' no system measurements.
    ''' </summary>
    Public Overrides Sub CalculateSystemMeasurements(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer, ByRef afMeasurement() As Single)
        Const sMETHOD As String = "CalculateSystemMeasurements"

        Dim sTemp As String = String.Empty

        Try
        Catch Exc As Exception When (modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTemp))
            Call modOTError.LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, False)
        End Try
    End Sub
    ' WarningEndPropertiesAndMethods
End Class
