Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTPatternsFour110
Imports VTPatternEngine110

''' <summary>
''' Cup-and-handle system whose only parameter, 0, is the pattern power. It always asks for all
''' pattern terms and passes an empty pattern code.
''' </summary>
Public Class CSystemPATCUP5
    Inherits CSystemBase

    '*** CLASS-LEVEL VARIABLES
    '-------------------------------------------------------------------------------
    Private moPattern As CPatternCupHandle
    '*** END OF "CLASS LEVEL VARIABLE" SECTION *************************************

    Public Sub New()
        moPattern = New CPatternCupHandle
        InitializeDescription("Cup and Handle Pattern 5", "PATCUP5", "Long when price breaks out of a cup and handle, for patterns of at least the given power.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        InitializeParameters(1, New String() {"Pattern Power"}, New enuParamType() {enuParamType.enuParamTypeInteger}, New Single() {enuPatternPower.enuPatternPowerOff})
        InitializeDisplaySettings(1, New String() {"Cup and Handle"})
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
            Dim sNativeInfo As String = ""

            ' The When filter runs before the stack unwinds, so Marshal.GetExceptionPointers()
            ' still sees the native exception. Exceptions the filter declines propagate. After a
            ' logged exception the property returns Nothing.
            Try
                '** Return a constant...
                AdvisorText = "a Cup and Handle Pattern"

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
            ' Zero means no records are skipped, unlike CSystemPATCUP3, which takes its warmup
            ' from a parameter maximum. A caught exception also leaves the result at 0.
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
            ' No parameter is checked, so any value is reported valid.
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

        Dim sPatternCode As String
        Dim ePatternPower As enuPatternPower

        Try
            nRec = 0

            ' Same start record and vector cap as CreatePlot, so signals and plotted patterns are
            ' searched alike.
            nMaxVectorsToTry = 1000

            sPatternCode = ""

            ' Here parameter 0 is the power, not a pattern-code position as in CSystemPATCON5.
            ' CInt rounds it before the enum conversion.
            ePatternPower = CInt(Me.ParameterValue(0))
            ' No plot object and False are passed, so only signals are written and the returned
            ' results are discarded. All three terms are fixed because this system has no term
            ' switches.
            RunSignals(lStartRec, lEndRec, _
                                    oDP, oSignals, oIndicators, Nothing, False, moPattern, ePatternPower, _
                                    nRec, nMaxVectorsToTry, sPatternCode, CPatternPlotManager.enuPatternTerm.enuPatternTermSML)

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

        Try
            nRec = 0
            nMaxVectorsToTry = 1000
            Dim sPatternCode As String = ""

            ' Copies the user's line settings into moPattern before anything is drawn with them.
            For nLine = 0 To Me.NumLines - 1
                moPattern.LineColor(nLine) = Me.LineColor(nLine)
                moPattern.LineStyle(nLine) = Me.LineStyle(nLine)
                moPattern.LineWidth(nLine) = Me.LineWidth(nLine)
            Next nLine

            ' This must match CreateSignals, or the plotted patterns would differ from those
            ' behind the signals.
            ePatternPower = CInt(Me.ParameterValue(0))
            ' Always covers the full series, whatever range was last requested for signals, so
            ' every pattern is found for the chart. With NumRec at 0 the end record is -1.
            pat = RunSignals(0, oDP.NumRec - 1, _
                                    oDP, oSignals, oIndicators, oPlot, True, _
                                    moPattern, ePatternPower, nRec, nMaxVectorsToTry, sPatternCode, CPatternPlotManager.enuPatternTerm.enuPatternTermSML)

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
