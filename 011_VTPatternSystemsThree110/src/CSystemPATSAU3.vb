' Presents a saucer pattern as a trading system, with bullish saucers and bearish rounded tops as
' its two display lines. The constructor derives the system's parameters from the pattern held in
' moPattern. Each signal or plot run first writes the user's editable values into that same
' instance, then calls RunSignals. CreatePlot also copies line styling, scans every record, and
' forwards the results to PlotSignals. No measurements are produced.
Option Strict On
Option Explicit On

Imports ZenveLor
Imports VTPatternsThree110
Imports VTPatternEngine110

Public Class CSystemPATSAU3
    Inherits CSystemBase

    ' WarningBeginDeclarations
    Private moPattern As CPatternSaucer3


    ' WarningEndDeclarations

    Public Sub New()
        ' Must precede PatternSystemParameters, which builds this system's parameter list from the
        ' pattern.
        moPattern = New CPatternSaucer3
        InitializeDescription("Saucer Pattern 3", "PATSAU3", "Long at the close of the bar that completes a saucer, short at a rounded top, with the settings of the saucer pattern and a minimum pattern power.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        ' The arrays begin as Nothing and pass through PatternSystemParameters before
        ' InitializeParameters and InitializeParameterDisplaySettings read them, so these calls
        ' keep this order.
        Dim asName() As String = Nothing, anType() As enuParamType = Nothing, afDefault() As Single = Nothing, anEnumCount() As Integer = Nothing, anEnumValues()() As Integer = Nothing, asEnumNames()() As String = Nothing
        InitializeParameters(PatternSystemParameters(moPattern, asName, anType, afDefault, anEnumCount, anEnumValues, asEnumNames), asName, anType, afDefault)
        InitializeParameterDisplaySettings(mafMinDisplayValue, mafMaxDisplayValue, Nothing, anEnumCount, anEnumValues, asEnumNames)
        ' Two display lines for two names. Their order is the index order CreatePlot uses when
        ' copying styling.
        InitializeDisplaySettings(2, New String() {"Rounded Top", "Saucer"})
    End Sub

    ' WarningBeginHelp
    ' WarningEndHelp
    ' WarningBeginPropertiesAndMethods
    Public Overloads Overrides ReadOnly Property AdvisorText() As String
        Get
            Const sMETHOD As String = "AdvisorText"

            Dim sTemp As String = String.Empty

            ' Returns "a Consolidation Pattern" as the advisor text. If FilterNativeException
            ' accepts an exception, it is logged with the native details gathered in sTemp and the
            ' property yields Nothing. Otherwise the exception propagates.
            Try
                AdvisorText = "a Consolidation Pattern"
            Catch Exc As Exception When (modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTemp))
                Call modOTError.LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Zero warmup bars, independent of afMaxParm.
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
    ''' Returns True for any parameters without touching sErrorDescription, and False if an
    ''' exception is caught.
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

            ' Only editable pattern parameters have a slot in the system list, so nIndex advances
            ' just on those, starting from 0. With pattern parameter 0 fixed, pattern parameter 1
            ' receives system value 0.
            For i = 0 To moPattern.NumParameters - 1
                If moPattern.ParameterEditable(i) Then
                    ' The parameter type selects the string accessors or the numeric ones.
                    If moPattern.ParameterType(i) = enuParamType.enuParamTypeString Then
                        moPattern.ParameterValueString(i) = ParameterValueString(nIndex)
                    Else
                        moPattern.ParameterValue(i) = ParameterValue(nIndex)
                    End If
                    nIndex = nIndex + 1
                End If
            Next i
            ' The final system parameter becomes the minimum enuPatternPower. No plot object is
            ' passed, so this run only generates signals for lStartRec to lEndRec.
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

            ' Copies color, style and width for each display line so the pattern draws with the
            ' user's styling.
            For i = 0 To Me.NumLines - 1
                moPattern.LineColor(i) = Me.LineColor(i)
                moPattern.LineStyle(i) = Me.LineStyle(i)
                moPattern.LineWidth(i) = Me.LineWidth(i)
            Next i

            ' The same editable-only copy as in CreateSignals, done again so plotting uses current
            ' values.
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

            ' Scans all records from 0 to NumRec - 1 with drawing enabled, and keeps the pattern
            ' results for PlotSignals.
            afResults = RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, moPattern, CType(Me.ParameterValue(Me.NumParameters - 1), enuPatternPower))

            Call PlotSignals(afResults, oDP, oSignals, oIndicators, oPlot, True, moPattern)
        Catch Exc As Exception When (modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTemp))
            Call modOTError.LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, False)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing, leaving afMeasurement as passed, since no measurements are registered for this
    ''' system.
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
