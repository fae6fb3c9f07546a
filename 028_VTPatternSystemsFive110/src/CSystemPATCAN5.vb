' Turns candle-pattern detections into long and short signals, keeping only patterns of at least a
' chosen power, either for one selected pattern code or for every code. The constructor builds the
' two parameters and the two display lines. CreateSignals and CreatePlot each turn the parameters
' into a pattern code string and a required power, then hand them to
' modPatternSystemUtils.RunSignals together with the moPattern instance. CreatePlot also copies
' the line settings onto moPattern, scans every record, and passes the results to PlotSignals.
' Each member catches only the exceptions that modOTError.FilterNativeException accepts, and logs
' them with the native info it collects.
Option Strict On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTPatternsThree110
Imports VTPatternsFour110

Public Class CSystemPATCAN5
    Inherits CSystemBase

    ''' <summary>
    ''' Created once per system object and reused by every call. CreatePlot overwrites its line
    ''' settings each time it runs.
    ''' </summary>
    Private moPattern As CPatternCandle3

    Public Sub New()
        moPattern = New CPatternCandle3
        InitializeDescription("Candle Pattern 5", "PATCAN5", "Long at the close of the bar that completes a bullish candle pattern, short at a bearish one, for one candle pattern or all (pattern code 0) of at least the given power.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        ' The defaults are held as Single, so the power default enuPatternPowerOff is stored as
        ' its numeric value. Later calls read it back with CType. A Pattern Code default of 0
        ' selects "All".
        InitializeParameters(2, New String() {"Pattern Code", "Pattern Power"}, New enuParamType() {enuParamType.enuParamTypeEnum, enuParamType.enuParamTypeInteger}, New Single() {0, enuPatternPower.enuPatternPowerOff})
        Dim lstCodes As New List(Of String)(moPattern.GetAllPatternCodes())
        lstCodes.Insert(0, "All")
        ' The enum values run from 0 to Count - 1, in step with the list. With codes {A, B, C} the
        ' choices are All=0, A=1, B=2, C=3, so every value above 0 sits one past its index in
        ' GetAllPatternCodes.
        InitializeParameterEnum(0, Enumerable.Range(0, lstCodes.Count).ToArray(), lstCodes.ToArray())
        ' There are two lines: index 0 is Bearish and index 1 is Bullish. The NumLines loop in
        ' CreatePlot copies them by these indexes.
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
    End Sub

    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                AdvisorText = "a Candle Pattern"
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                ' Runs only when FilterNativeException returns True. Otherwise the exception
                ' leaves this member. If an exception is handled here, the property returns
                ' Nothing.
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            ' No warm-up bars are requested; afMaxParm is not read.
            WarmupPeriod = 0
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            ' Every parameter combination is accepted, and sErrorDescription is left unchanged.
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
            Dim asCodes() As String

            'defaults for function
            nLastEdge = 0
            ' A start edge of 0 and a cap of 1000 patterns are passed to RunSignals, the same
            ' values CreatePlot uses.
            nMaxPatterns = 1000

            asCodes = moPattern.GetAllPatternCodes

            ' The value is shifted down by one to undo the "All" entry added at index 0. For
            ' example, with codes {A, B, C} a parameter of 2 gives asCodes(1) = B. A value of 0
            ' leaves the string empty, which is the "All" choice.
            If ParameterValue(0) > 0 Then
                sTrendStrength = asCodes(CInt(ParameterValue(0)) - 1)
            End If

            eRequiredPower = CType(ParameterValue(1), enuPatternPower)

            ' Nothing and False are passed in place of a plot, and the returned pattern array is
            ' discarded. Only the signals written through oSignals remain.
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
            Dim asCodes() As String
            Dim nLineCount As Integer

            'defaults for function
            nLastEdge = 0
            nMaxPatterns = 1000

            'copy over the cosmetic data from the system to the indicator
            For nLineCount = 0 To NumLines - 1

                ' Only CreatePlot copies these. CreateSignals leaves moPattern's line settings as
                ' the last plot left them.
                moPattern.LineColor(nLineCount) = LineColor(nLineCount)
                moPattern.LineStyle(nLineCount) = LineStyle(nLineCount)
                moPattern.LineWidth(nLineCount) = LineWidth(nLineCount)
            Next nLineCount


            asCodes = moPattern.GetAllPatternCodes

            ' Uses the same one-off mapping from parameter to code as CreateSignals, so a plot and
            ' a signal run pick the same code.
            If ParameterValue(0) > 0 Then
                sTrendStrength = asCodes(CInt(ParameterValue(0)) - 1)
            End If

            eRequiredPower = CType(ParameterValue(1), enuPatternPower)

            ' Scans records 0 to NumRec - 1, whatever range CreateSignals was last given, and
            ' keeps the results for plotting.
            udtPattern = modPatternSystemUtils.RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, moPattern, eRequiredPower, nLastEdge, nMaxPatterns, sTrendStrength)

            ' Draws from the udtPattern array returned just above, so it must run after
            ' RunSignals.
            modPatternSystemUtils.PlotSignals(udtPattern, oDP, oSignals, oIndicators, oPlot, True, moPattern)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub CalculateSystemMeasurements(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer, ByRef afMeasurement() As Single)
        Dim sNativeInfo As String = String.Empty
        Try

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

End Class
