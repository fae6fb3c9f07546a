Imports System.Runtime.InteropServices
Imports VTPatternsThree110
Imports VTPatternEngine110
Imports ZenveLor

''' <summary>
''' Consolidation-pattern system. It turns its own parameters into a pattern code, a set of pattern
''' terms and a pattern power, then hands them with moPattern to RunSignals. Parameter 0 picks the
''' pattern code, parameters 1 to 3 switch on the inline, continues and completes terms, and
''' parameter 4 is the pattern power.
''' </summary>
Public Class CSystemPATCON5
    Inherits CSystemBase

    '*** CLASS-LEVEL VARIABLES
    '-------------------------------------------------------------------------------
    Private moPattern As CPatternConsolidations3
    '*** END OF "CLASS LEVEL VARIABLE" SECTION *************************************

    Public Sub New()
        moPattern = New CPatternConsolidations3
        InitializeDescription("Consolidation Pattern 5", "PATCON5", "Long when price leaves a consolidation upward, short when it leaves one downward, for one pattern code or all (0), the chosen terms and at least the given power.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        InitializeParameters(5, New String() {"Pattern Code", "Short Term", "Medium Term", "Long Term", "Pattern Power"}, New enuParamType() {enuParamType.enuParamTypeEnum, enuParamType.enuParamTypeBoolean, enuParamType.enuParamTypeBoolean, enuParamType.enuParamTypeBoolean, enuParamType.enuParamTypeInteger}, New Single() {0, 1, 1, 1, enuPatternPower.enuPatternPowerOff})
        Dim lstCodes As New List(Of String)(moPattern.GetAllPatternCodes())
        lstCodes.Insert(0, "All")
        InitializeParameterEnum(0, Enumerable.Range(0, lstCodes.Count).ToArray(), lstCodes.ToArray())
        InitializeDisplaySettings(3, New String() {"Bearish", "Bullish", "Trend Line"})
    End Sub

    ' **************************************************************************
    ' * AdvisorText
    ' *
    ' *    This property holds the text to be displayed for this pattern.
    ' *    Don't include a ending period as the system will add it.
    ' *    Don't include any embedded periods, though.
    ' *    This error catching system isn't perfect...if you have errors of your
    ' *    own that you are expecting (i.e. divide by zero), correct the problem
    ' *    instead of masking it.
    ' **************************************************************************
    Overrides ReadOnly Property AdvisorText() As String
        Get
            ' sNativeInfo is handed to the exception filter, and its content is appended to the
            ' logged stack trace.
            Dim sNativeInfo As String = ""

            ' The When filter runs before the stack unwinds, so Marshal.GetExceptionPointers() can
            ' still read the native exception there. If the filter declines, the exception
            ' propagates instead of being logged. After a logged exception the property returns
            ' Nothing.
            Try
                '** Return a constant...
                AdvisorText = "a Consolidation Pattern"

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ' **************************************************************************
    ' * WarmupPeriod
    ' *
    ' *    For most patterns, it will take more than one record to determine the presence
    ' *    of a pattern.  For example, a moving average crossover might be three records.
    ' *    The system really can't calculate signals for these records.  One exception is
    ' *    trendline signals...if they exist due to a trendline escape the day before, they
    ' *    can easily be given the original trendline signal value AND the continuation value
    ' *    even though the escape just ocured.  This lets a system that relies solely on trendlines
    ' *    to generate signals show that it works on even small numbers of datapoints (otherwise
    ' *    it might not make a trade override TradeStation's superior signals in a small set
    ' *    of data.
    ' *
    ' * Therefore, the "NumWarmupBars" value tell the signal generation engine how many
    ' * records to skip over before trusting the system to track it's own position.  Usually
    ' * this is zero...rarely one.
    ' *
    ' **************************************************************************
    Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeInfo As String = ""

        Try
            ' Zero means no records are skipped before the system tracks its own position. A
            ' caught exception also leaves the result at 0.
            WarmupPeriod = 0

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ' **************************************************************************
    ' * ValidParameters
    ' *
    ' *    Make sure parameters are valid and make sense.
    ' *
    ' **************************************************************************
    Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sNativeInfo As String = ""

        Try
            ' No parameter is checked, so any combination is reported valid.
            ValidParameters = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ' **************************************************************************
    ' * CreateSignals
    ' *
    ' *    The goal is to fill the signal structure with trading signals
    ' *    The calling program may include data from a single point in time
    ' *    in order to generate an individual signal and it may include
    ' *    more than one record...up to a full set of historical data.
    ' *    It must ALWAYS include the most recent data though.  The required
    ' *    number of records of past data varies from method to method
    ' *    but must be supplied by the calling program.
    ' *    The signal structure may ALSO have valid setups/signals in
    ' *    it when it comes in.  This must also be dealt with by the
    ' *    system code when the time comes.  The signals must be set so
    ' *    that the metrics at the bottom of the system display reflect
    ' *    what happens.  For instance a setup followed by a signal of 1
    ' *    means the setup was sucessful...i.e. the signal occured.
    ' *    Also, we should allow for exiting setups without cancelling
    ' *    them...usually in the form of a trailing stop.
    ' *
    ' **************************************************************************
    Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, _
                                    ByVal oDP As CNSDPBase, _
                                    ByVal oSignals As CSignalsBase, _
                                    ByVal oIndicators As CIndicatorLibBase)

        Dim sNativeInfo As String = ""

        Dim nRec As Integer
        Dim nMaxVectorsToTry As Integer

        Dim asAllPatternCodes() As String
        Dim sPatternCode As String
        Dim nWhichTerms As CPatternPlotManager.enuPatternTerm
        Dim ePatternPower As enuPatternPower

        Try
            nRec = 0

            ' Same start record and vector cap as CreatePlot, so signals and plotted patterns are
            ' searched the same way.
            nMaxVectorsToTry = 1000

            sPatternCode = ""
            asAllPatternCodes = moPattern.GetAllPatternCodes()
            ' ParameterValue(0) is a 1-based position in asAllPatternCodes: 2 selects
            ' asAllPatternCodes(1). CInt rounds to the nearest integer with ties to even, so 1.5
            ' also selects index 1. Zero or below leaves sPatternCode empty.
            If (Me.ParameterValue(0) > 0) Then
                sPatternCode = asAllPatternCodes(CInt(Me.ParameterValue(0)) - 1)
            End If

            ' nWhichTerms starts at 0, and each switched-on parameter adds its term exactly once,
            ' so the sum combines the chosen terms. With parameters 1 to 3 all zero, it stays 0.
            If (Me.ParameterValue(1) <> 0) Then
                nWhichTerms = nWhichTerms + CPatternPlotManager.enuPatternTerm.enuPatternTermShort
            End If
            If (Me.ParameterValue(2) <> 0) Then
                nWhichTerms = nWhichTerms + CPatternPlotManager.enuPatternTerm.enuPatternTermMedium
            End If
            If (Me.ParameterValue(3) <> 0) Then
                nWhichTerms = nWhichTerms + CPatternPlotManager.enuPatternTerm.enuPatternTermLong
            End If

            ' CInt rounds the stored Single before it becomes an enuPatternPower value.
            ePatternPower = CInt(Me.ParameterValue(4))
            ' No plot object and False are passed, so this call only writes signals. The returned
            ' pattern results are not kept.
            RunSignals(lStartRec, lEndRec, _
                                    oDP, oSignals, oIndicators, Nothing, False, moPattern, ePatternPower, _
                                    nRec, nMaxVectorsToTry, sPatternCode, nWhichTerms)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ' **************************************************************************
    ' * CreatePlot
    ' *
    ' *    Plot the signals created for the given security.  Different securities
    ' *    will have different signals.
    ' *
    ' **************************************************************************
    Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, _
                                ByVal oSignals As CSignalsBase, _
                                ByVal oIndicators As CIndicatorLibBase, _
                                ByVal oPlot As CSystemPlotBase)
        Dim sNativeInfo As String = ""

        Dim pat As CPatternBase.TypePatternResult()
        Dim nRec As Integer
        Dim nMaxVectorsToTry As Integer
        Dim ePatternPower As enuPatternPower

        Dim nLine As Integer

        Dim asAllPatternCodes() As String
        Dim nWhichTerms As CPatternPlotManager.enuPatternTerm

        Try
            nRec = 0
            nMaxVectorsToTry = 1000
            Dim sPatternCode As String = ""

            ' Copies the user's line settings into moPattern before RunSignals and PlotSignals
            ' draw with them.
            For nLine = 0 To Me.NumLines - 1
                moPattern.LineColor(nLine) = Me.LineColor(nLine)
                moPattern.LineStyle(nLine) = Me.LineStyle(nLine)
                moPattern.LineWidth(nLine) = Me.LineWidth(nLine)
            Next nLine

            ' This must stay identical to the mapping in CreateSignals, or the chart would show
            ' different patterns than the signals were built from.
            asAllPatternCodes = moPattern.GetAllPatternCodes()
            If (Me.ParameterValue(0) > 0) Then
                sPatternCode = asAllPatternCodes(CInt(Me.ParameterValue(0)) - 1)
            End If

            If (Me.ParameterValue(1) <> 0) Then
                nWhichTerms = nWhichTerms + CPatternPlotManager.enuPatternTerm.enuPatternTermShort
            End If
            If (Me.ParameterValue(2) <> 0) Then
                nWhichTerms = nWhichTerms + CPatternPlotManager.enuPatternTerm.enuPatternTermMedium
            End If
            If (Me.ParameterValue(3) <> 0) Then
                nWhichTerms = nWhichTerms + CPatternPlotManager.enuPatternTerm.enuPatternTermLong
            End If

            ePatternPower = CInt(Me.ParameterValue(4))
            ' Always covers the whole series and ignores any requested range, so every pattern on
            ' the chart is found. With NumRec at 0 the end record is -1.
            pat = RunSignals(0, oDP.NumRec - 1, _
                                    oDP, oSignals, oIndicators, oPlot, True, _
                                    moPattern, ePatternPower, nRec, nMaxVectorsToTry, sPatternCode, nWhichTerms)

            ' Draws the results returned above on oPlot.
            PlotSignals(pat, oDP, oSignals, oIndicators, oPlot, True, moPattern)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ' **************************************************************************
    ' * CalculateSystemMeasurements
    ' *
    ' *    Measure the system...calculate all measurements for the date
    ' *    range indicated.  They should be kept in the measurement buffer
    ' *    in timestamp order.  The calling system being used by a particular
    ' *    data provider is responsible for filling in the date/time portion
    ' *    of the GMeasurement array.  That situation varies by system/empirical...
    ' *
    ' *    Measurement calculation should start with the first record since
    ' *    the calling engine is responsible for telling me what the range
    ' *    of data is.
    ' *
    ' *    I pass in ALL historical data in order to properly fill up the signals
    ' *    array.  But, the engine passes in a time range so that it doesn't
    ' *    have to spend time copying signals that were dealt with in previous
    ' *    passes.  This is a complicated way of dealing with the fact that the
    ' *    engine can't pass us the exact minimum data range.
    ' *
    ' **************************************************************************
    Overrides Sub CalculateSystemMeasurements(ByVal lStartRec As Integer, ByVal lEndRec As Integer, _
                                            ByVal oDP As CNSDPBase, _
                                            ByVal oSignals As CSignalsBase, _
                                            ByVal oIndicators As CIndicatorLibBase, _
                                            ByVal nIndex As Integer, _
                                            ByRef afMeasurement() As Single)
        Dim sNativeInfo As String = ""

        Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
End Class
