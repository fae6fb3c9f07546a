Imports ZenveLor
Imports VTIndi110

'********************************************************************************
'Class:         CSystemStochastics
'
'Description:   Create signals for Stochastics
'
'Changes:       None
'********************************************************************************
Public Class CSystemStochasticsTALNERIA
    Inherits CSystemBase
    ''' <summary>
    ''' Offset of this system's own values in ParameterValue. The short threshold is read at
    ''' mnSystemParms + 0 and the long threshold at mnSystemParms + 1.
    ''' </summary>
    Private mnSystemParms As Integer
    ''' <summary>
    ''' Line index handed to PlotPivots as both of its line arguments.
    ''' </summary>
    Private mnSystemLines As Integer

    Private mnNumSystemParms As Integer
    Private mnNumSystemLines As Integer

    ''' <summary>
    ''' The stochastic scale runs from 0 to 100. Of these constants only the centre value of 50 is
    ''' passed on, to FilterSignals.
    ''' </summary>
    Private Const mfLOWEST_VALUE As Single = 0
    Private Const mfCENTER_VALUE As Single = 50
    Private Const mfHIGHEST_VALUE As Single = 100
    Private Const mfINCREMENT_VALUE As Single = 10

    ''' <summary>
    ''' The default short and long thresholds both sit on the centre line.
    ''' </summary>
    Private Const mfSHORT_ABOVE = 50.0!
    Private Const mfLONG_BELOW = 50.0!

    '*******************************************************************
    'Dimension your plottable objects
    Private moInd As CStochastics
    ''' <summary>
    ''' Trendline pattern object that goes with moInd through RunSignals, PlotSignals and the pivot
    ''' plot.
    ''' </summary>
    Private moTrendlines As CPatternTrendlines

    ''' <summary>
    ''' The parameters are the indicator's, the trendlines' editable ones, then Short Above and Long
    ''' Below; the lines the indicator's, the trendlines' and the pivots'.
    ''' </summary>
    Public Sub New()
        Dim tSysParms As structParms, tSysLines As structLines
        Dim asName() As String = Nothing, anType() As enuParamType = Nothing, afValue() As Single = Nothing, afMin() As Single = Nothing, afMax() As Single = Nothing, anEnumCount() As Integer = Nothing, anEnumValues()() As Integer = Nothing, asEnumNames()() As String = Nothing

        moInd = New CStochastics
        moTrendlines = New CPatternTrendlines
        PrepTALNERIAParms(mfCENTER_VALUE, mfLOWEST_VALUE, mfHIGHEST_VALUE, mfINCREMENT_VALUE, mfSHORT_ABOVE, mfLONG_BELOW, mnNumSystemParms, mnNumSystemLines, tSysParms, tSysLines)
        mnSystemParms = moInd.NumParameters + moTrendlines.NumUserParms
        mnSystemLines = moInd.NumLines + moTrendlines.NumLines

        InitializeDescription("Stochastics Trendline Break", "STOTLB", "Trendline breaks of the full %D stochastic: buys when it breaks up through a falling trendline drawn through its pivots, sells when it breaks down through a rising one; the breaks are filtered by Short Above and Long Below.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        InitializeParameters(LoadParms(moInd, moTrendlines, tSysParms, asName, anType, afValue, afMin, afMax, anEnumCount, anEnumValues, asEnumNames), asName, anType, afValue)
        InitializeParameterDisplaySettings(afMin, afMax, Nothing, anEnumCount, anEnumValues, asEnumNames)
        Dim asLineName(mnSystemLines + mnNumSystemLines - 1) As String, aoLineColor(mnSystemLines + mnNumSystemLines - 1) As System.Drawing.Color, anLineStyle(mnSystemLines + mnNumSystemLines - 1) As enuLineStyle
        LoadLines(moInd, moTrendlines, asLineName.Length, asLineName, aoLineColor, anLineStyle, tSysLines)
        InitializeDisplaySettings(asLineName.Length, asLineName, aoLineColor, anLineStyle, Nothing)
    End Sub

    '********************************************************************************
    'Subroutine:        CreateSignals
    '
    'Description:       Run the ENS against historical data to create signals for
    '                   the given date range.
    '
    'Parameters:        Generic system arguments - See NSB.CreateSignals
    '
    'Returns:           Nothing.
    '
    'Changes:           None.
    '********************************************************************************
    Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)


        Dim fShortAbove As Single
        Dim fLongBelow As Single
        Dim sNativeError As String = String.Empty

        Dim lNumRec As Integer
        Dim lIndex As Integer

        ' afFullD is the line that signals are derived from, filtered against and recorded with.
        ' afFastK is filled by the same call.
        Dim afFastK() As Single
        Dim afFullD() As Single

        Dim afSignals() As CPatternBase.TypePatternResult
        Const bMANUAL As Boolean = False
        ' FilterSignals is always called with bFILTER set to True, so every signal passes through
        ' the threshold filter before it is recorded.
        Const bFILTER As Boolean = True

        ' Parameters must be written back before any are read below. Otherwise moInd would supply
        ' periods that differ from the plottable object's settings.
        Try

            'update...
            WriteParametersBack(Me, moInd, moTrendlines)

            'Retrieve our INS specific parameter values from the Param object
            'Use the appropriate data type as declared above.
            Dim lFastPeriod As Integer = CInt(moInd.ParameterValue(0))
            Dim lSlowPeriod As Integer = CInt(moInd.ParameterValue(1))
            Dim lMAPeriod As Integer = CInt(moInd.ParameterValue(2))

            'Get our restrictions (upper and lower limits of the signal line)
            'Use the appropriate data type
            Dim fShortThreshold As Single = ParameterValue(mnSystemParms + 0)
            ' The thresholds come from this system's parameters, not from moInd, and are used only
            ' by FilterSignals. The stochastic is computed over the whole series from record 0, so
            ' bars at nStartRec have full history. Only RunSignals and FilterSignals are limited
            ' to nStartRec..nEndRec. If indStochastic returns False, nothing is recorded.
            Dim fLongThreshold As Single = ParameterValue(mnSystemParms + 1)

            '*******************************************************************
            'Add the necessary indicators to the indicator object
            '*******************************************************************
            If oIndicators.indStochastic(0, oDP.NumRec, oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, _
                lFastPeriod, lSlowPeriod, lMAPeriod, afFullD, afFastK) Then

                '*******************************************************************
                'Call RunSignals with it's usual parameters.  Be sure you 're-set'
                'things to the calling routine believes will not change
                '*******************************************************************

                afSignals = RunSignals(nStartRec, nEndRec, oDP, oSignals, oIndicators, Nothing, False, _
                    moTrendlines, moInd, afFullD)


                '*******************************************************************
                'Filter the signals
                '*******************************************************************
                afSignals = FilterSignals(nStartRec, nEndRec, _
                    fShortThreshold, fLongThreshold, mfCENTER_VALUE, bFILTER, oDP, afFullD, afSignals)

                '*******************************************************************
                'Record the signals for this system
                '*******************************************************************
                RecordSignals(afSignals, oDP, oSignals, afFullD)
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            ' sNativeError was filled by FilterNativeException in the When filter, which runs
            ' before the stack unwinds. Exceptions the filter rejects are not logged here and
            ' reach the caller.
            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try

    End Sub

    ''' <summary>
    ''' Recomputes the stochastic over the whole series, records signals for every record, then
    ''' draws the indicator and the signals. Parameters and line settings are written back first so
    ''' the drawing matches the current settings.
    ''' </summary>
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)

        Dim lArrowStyle As Integer
        Dim lRootStyle As Integer

        Dim nEndPoint As Integer
        Dim fShortAbove As Single
        Dim fLongBelow As Single
        Dim sNativeError As String = String.Empty

        Dim lNumRec As Integer

        Dim afCycle() As Single
        Dim afDeTrendPrice() As Single
        Dim afFastLine() As Single
        Dim afSlowLine() As Single
        Dim afDeTrendFastLine() As Single
        Dim afDeTrendSlowLine() As Single
        Dim afFullD() As Single
        Dim afFastK() As Single
        Dim afMinValue() As Single
        Dim afMaxValue() As Single

        Dim afSignals() As CPatternBase.TypePatternResult
        Const bMANUAL As Boolean = False
        Const bFILTER As Boolean = True
        Const bSHOW_PATTERNS As Boolean = False

        Try

            'make sure the Indicator is up to date with the Plottable object
            WriteParametersBack(Me, moInd, moTrendlines)

            'same with the line settings
            WriteLinesBack(Me, moInd, moTrendlines)


            'Retrieve our INS specific parameter values from the Param object
            'Use the appropriate data type as declared above.
            Dim lFastPeriod As Integer = CInt(moInd.ParameterValue(0))
            Dim lSlowPeriod As Integer = CInt(moInd.ParameterValue(1))
            Dim lMAPeriod As Integer = CInt(moInd.ParameterValue(2))

            'Get our model parameters directly (that is, not from the Param object)
            Dim fShortThreshold As Single = ParameterValue(mnSystemParms + 0)
            Dim fLongThreshold As Single = ParameterValue(mnSystemParms + 1)

            'Since this ENS expects the user to have properly set the parameters,
            'do some initial validation
            If (moInd.ParameterValue(0) <= 0 Or moInd.ParameterValue(0) > oDP.NumRec) Then Exit Sub
            If (moInd.ParameterValue(1) <= 0 Or moInd.ParameterValue(1) > oDP.NumRec) Then Exit Sub
            If (moInd.ParameterValue(2) <= 0 Or moInd.ParameterValue(2) > oDP.NumRec) Then Exit Sub

            lNumRec = oDP.NumRec
            If lNumRec <= 0 Then Exit Sub

            '*******************************************************************
            'Add the necessary indicators to the indicator object
            '*******************************************************************
            If oIndicators.indStochastic(0, oDP.NumRec, oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, _
                lFastPeriod, lSlowPeriod, lMAPeriod, afFullD, afFastK) Then

                '*******************************************************************
                'Call RunSignals with it's usual parameters.  Be sure you 're-set'
                'things to the calling routine believes will not change
                '*******************************************************************

                'get the max/min
                afMinValue = oIndicators.indMinArray(0, oDP.NumRec, afFullD, afFastK)
                ' The min and max arrays are built from both afFullD and afFastK, so the plot
                ' scale covers both lines. They are passed to PlotSignals and PlotPivots.
                afMaxValue = oIndicators.indMaxArray(0, oDP.NumRec, afFullD, afFastK)

                ' Plotting always covers records 0 to NumRec - 1, whatever range CreateSignals
                ' last used.
                afSignals = RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, _
                    moTrendlines, moInd, afFullD)


                '*******************************************************************
                'Filter the signals
                '*******************************************************************
                afSignals = FilterSignals(0, oDP.NumRec - 1, _
                    fShortThreshold, fLongThreshold, mfCENTER_VALUE, bFILTER, oDP, afFullD, afSignals)

                '*******************************************************************
                'Record the signals for this system
                '*******************************************************************
                RecordSignals(afSignals, oDP, oSignals, afFullD)

                ' The indicator is drawn before PlotSignals places the signals for the same
                ' records.
                moInd.Plot(oDP, oIndicators, oPlot, Nothing)

                '*******************************************************************
                'Plot the system.  If our ENS requires a user to include an indicator
                '   call it here with something like:
                '   call oIndi.Plot(rArrData, lNumRecs, lWidth, oPlot, lShift)
                'Otherwise, just call the default PlotSystem routine directly
                '*******************************************************************
                PlotSignals(afSignals, oDP, oSignals, oIndicators, oPlot, _
                    True, moTrendlines, moInd, afFullD, afMinValue, afMaxValue, False)

                '************************************************************************************
                'Call to plot any trend-lines
                '   Pass in the raw plot array along with the zero scaling.  Notice also that it is
                '   possible to only want to plot either the support or resistance lines.  Here, we
                '   plot both.
                '************************************************************************************
                If bSHOW_PATTERNS Then
                    ' bSHOW_PATTERNS is a False constant, so pivots are not drawn. Set to True,
                    ' this draws pivots of afFullD using the pivot term held in the trendline
                    ' object's first parameter.
                    PlotPivots(afFullD, CType(Me.moTrendlines.ParameterValue(0), CTrendline.enuPivotTerms), _
                        Me.mnSystemLines, Me.mnSystemLines, _
                        oPlot, oDP, Me.manLineColor, Me.manLineStyle, Me.manLineWidth, afMinValue, afMaxValue, _
                        oIndicators)
                End If
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            ' Same native-exception logging as in CreateSignals.
            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try

    End Sub

End Class
