' Builds a pattern-class trading system from a CLinearRegressionSlopeHist indicator and a
' CPatternTrendlines component, whose parameters and lines are merged with the system's own at
' construction. On the signal path, parameter values are copied back into the components and the
' histogram is computed from closes with three integer parameters. RunSignals then finds breaks,
' FilterSignals applies the thresholds and center value, and RecordSignals takes the result.
' CreatePlot repeats this over the whole series, then draws the histogram itself from the system's
' first three parameter values before plotting the signals.
Imports ZenveLor
Imports VTIndi110
Imports System.Runtime.InteropServices

Public Class CSystemLNRHTLB
    Inherits CSystemBase

    'system variables
    Private mnSystemParms As Integer
    Private mnSystemLines As Integer
    Private mnNumSystemParms As Integer
    Private mnNumSystemLines As Integer

    ''' <summary>
    ''' Passed to PrepTALNERIAParms as lowest -2, center 0, highest 2 and step 1; the center also
    ''' goes to FilterSignals along with the thresholds.
    ''' </summary>
    Private Const mfLOWEST_VALUE As Single = -2
    Private Const mfCENTER_VALUE As Single = 0
    Private Const mfHIGHEST_VALUE As Single = 2
    Private Const mfINCREMENT_VALUE As Single = 1
    Private Const mfSHORT_ABOVE As Single = 0
    Private Const mfLONG_BELOW As Single = 0

    Private moInd As CLinearRegressionSlopeHist

    Private moTrendlines As CPatternTrendlines

    ''' <summary>
    ''' The parameters are the indicator's, the trendlines' editable ones, then Short Above and Long
    ''' Below; the lines the indicator's, the trendlines' and the pivots'.
    ''' </summary>
    Public Sub New()
        Dim tSysParms As structParms, tSysLines As structLines
        Dim asName() As String = Nothing, anType() As enuParamType = Nothing, afValue() As Single = Nothing, afMin() As Single = Nothing, afMax() As Single = Nothing, anEnumCount() As Integer = Nothing, anEnumValues()() As Integer = Nothing, asEnumNames()() As String = Nothing

        moInd = New CLinearRegressionSlopeHist
        moTrendlines = New CPatternTrendlines
        PrepTALNERIAParms(mfCENTER_VALUE, mfLOWEST_VALUE, mfHIGHEST_VALUE, mfINCREMENT_VALUE, mfSHORT_ABOVE, mfLONG_BELOW, mnNumSystemParms, mnNumSystemLines, tSysParms, tSysLines)
        ' With, say, three indicator parameters and two editable trendline ones, this is 5, which
        ' puts Short Above at index 5 and Long Below at 6.
        mnSystemParms = moInd.NumParameters + moTrendlines.NumUserParms
        mnSystemLines = moInd.NumLines + moTrendlines.NumLines

        InitializeDescription("Linear Regression Slope Trendline Break", "LNRHTLB", "Trendline breaks of the linear regression slope histogram: buys when it breaks up through a falling trendline drawn through its pivots, sells when it breaks down through a rising one; the breaks are filtered by Short Above and Long Below.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        InitializeParameters(LoadParms(moInd, moTrendlines, tSysParms, asName, anType, afValue, afMin, afMax, anEnumCount, anEnumValues, asEnumNames), asName, anType, afValue)
        InitializeParameterDisplaySettings(afMin, afMax, Nothing, anEnumCount, anEnumValues, asEnumNames)
        ' VB array bounds are inclusive, so each array holds mnSystemLines + mnNumSystemLines
        ' entries; 2 component lines and 3 system lines make 5.
        Dim asLineName(mnSystemLines + mnNumSystemLines - 1) As String, aoLineColor(mnSystemLines + mnNumSystemLines - 1) As System.Drawing.Color, anLineStyle(mnSystemLines + mnNumSystemLines - 1) As enuLineStyle
        LoadLines(moInd, moTrendlines, asLineName.Length, asLineName, aoLineColor, anLineStyle, tSysLines)
        InitializeDisplaySettings(asLineName.Length, asLineName, aoLineColor, anLineStyle, Nothing)
    End Sub

    ''' <summary>
    ''' Only RunSignals and FilterSignals are limited to nStartRec..nEndRec; the histogram is built
    ''' from record 0 over all NumRec closes, so values before nStartRec exist for them.
    ''' </summary>
    Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim strMessage As String = String.Empty

        Try
            Dim bFirstWin As Boolean
            bFirstWin = False
            Dim bSimulated As Boolean
            bSimulated = True
            Dim nParam1 As Integer
            Dim nParam2 As Integer
            Dim nParam3 As Integer
            Dim fFirstThreshold As Single
            Dim fSecondThreshold As Single

            Dim afIndicatorData() As Single
            Dim anSignalHist() As CPatternBase.TypePatternResult

            Call WriteParametersBack(Me, moInd, moTrendlines)

            ' All three indicator parameters are rounded with CInt, which sends halves to even, so
            ' 12.5 becomes 12 and 13.5 becomes 14.
            nParam1 = CInt(moInd.ParameterValue(0))
            nParam2 = CInt(moInd.ParameterValue(1))
            nParam3 = CInt(moInd.ParameterValue(2))

            ' Short Above sits at mnSystemParms + 0 and Long Below at + 1, and they reach
            ' FilterSignals in that order.
            fSecondThreshold = Me.ParameterValue(mnSystemParms + 0)
            fFirstThreshold = Me.ParameterValue(mnSystemParms + 1)

            ' A False return stops here, so nothing reaches RecordSignals and nothing is logged.
            If oIndicators.indLinearRegressionSlopeHistogram(0, oDP.NumRec, oDP.ArrClose, nParam1, nParam2, nParam3, afIndicatorData) = False Then
                Exit Sub
            End If

            anSignalHist = RunSignals(nStartRec, nEndRec, oDP, oSignals, oIndicators, Nothing,
                                      False, moTrendlines, moInd, afIndicatorData)

            anSignalHist = FilterSignals(nStartRec, nEndRec, fSecondThreshold, fFirstThreshold, mfCENTER_VALUE,
                                         bSimulated, oDP, afIndicatorData, anSignalHist)

            Call RecordSignals(anSignalHist, oDP, oSignals, afIndicatorData)

        Catch oErr As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMessage)
            ' FilterNativeException runs inside the When clause before unwinding, and the text it
            ' leaves in strMessage is appended under the native heading; exceptions it turns down
            ' are not caught.
            Call LogError(oErr, Err.Number, Err.Description, oErr.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMessage, False)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the signal path over 0 to NumRec - 1 with oPlot and records the result, then draws the
    ''' histogram and finally the signals.
    ''' </summary>
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim strMessage As String = String.Empty

        Try
            Dim afIndicatorData() As Single
            Dim afTriggerData() As Single
            Dim afTempData() As Single
            Dim anSignalHist() As CPatternBase.TypePatternResult
            Dim bPlotPivots As Boolean = False

            Dim bSimulated As Boolean
            bSimulated = True
            Dim nParam1 As Integer
            Dim nParam2 As Integer
            Dim nParam3 As Integer
            Dim fFirstThreshold As Single
            Dim fSecondThreshold As Single

            Dim bUseCurr As Boolean
            Dim nCurrStart As Integer
            Dim nCurrEnd As Integer

            ' With NumRec at 0, nCurrEnd becomes -1, but the parameter check below then always
            ' exits before the value is used.
            nCurrStart = 0
            nCurrEnd = oDP.NumRec - 1


            bUseCurr = True

            Call WriteParametersBack(Me, moInd, moTrendlines)
            Call WriteLinesBack(Me, moInd, moTrendlines)

            nParam1 = CInt(moInd.ParameterValue(0))
            nParam2 = CInt(moInd.ParameterValue(1))
            nParam3 = CInt(moInd.ParameterValue(2))

            fSecondThreshold = Me.ParameterValue(mnSystemParms + 0)
            fFirstThreshold = Me.ParameterValue(mnSystemParms + 1)

            ' A first parameter of 0 or less, or one larger than the record count, ends the plot;
            ' with 30 records, a value of 40 exits here.
            If moInd.ParameterValue(0) <= 0 Or _
                moInd.ParameterValue(0) > oDP.NumRec Then
                Exit Sub
            End If

            If oDP.NumRec <= 0 Then
                Exit Sub
            End If

            If oIndicators.indLinearRegressionSlopeHistogram(0, oDP.NumRec, oDP.ArrClose, nParam1, nParam2, nParam3, afIndicatorData) = False Then
                Exit Sub
            End If

            ' Assigning an array copies only the reference, so afTriggerData, afTempData and
            ' afIndicatorData are one array under three names.
            afTriggerData = afIndicatorData
            afTempData = afIndicatorData
            anSignalHist = RunSignals(nCurrStart, nCurrEnd, oDP, oSignals, oIndicators, oPlot, bUseCurr, moTrendlines, moInd, afIndicatorData)
            anSignalHist = FilterSignals(nCurrStart, nCurrEnd, fSecondThreshold, fFirstThreshold,
                                         mfCENTER_VALUE, bSimulated, oDP, afIndicatorData, anSignalHist)
            Call RecordSignals(anSignalHist, oDP, oSignals, afIndicatorData)

            Dim afValues() As Single
            With oDP
                ' Computes the histogram again into afValues, taking mafParamValue(0) to (2) as
                ' stored; by the constructor's layout these are the indicator's slots. If this
                ' returns False, only this drawing is skipped and the signals are still plotted.
                If oIndicators.indLinearRegressionSlopeHistogram(0, oDP.NumRec, oDP.ArrClose, mafParamValue(0),
                                                                 mafParamValue(1), mafParamValue(2), afValues) = True Then
                    ' Upper bound NumRec - 1 gives NumRec zero-initialized elements, and all three
                    ' plot calls below share them.
                    Dim afTempData2(oDP.NumRec - 1) As Single
                    oPlot.PlotFullHistogram(0, oDP.NumRec - 1, 0, afValues, manLineColor(0), manLineStyle(0),
                                            manLineWidth(0), afTempData2, afValues)
                    oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afValues, manLineColor(0), manLineStyle(0),
                                            manLineWidth(0), afTempData2, afValues)
                    oPlot.PlotFullScaleAuto(afTempData2, afValues)

                End If

            End With

            ' PlotSignals receives afIndicatorData from the first computation, not the afValues
            ' just drawn.
            Call PlotSignals(anSignalHist, oDP, oSignals, oIndicators, oPlot, True, moTrendlines, moInd, afIndicatorData,
                             afTempData, afTriggerData, False)

            If bPlotPivots = True Then
                Call PlotPivots(afIndicatorData, moTrendlines.ParameterValue(0), mnSystemLines, mnSystemLines, oPlot,
                                oDP, manLineColor, manLineStyle, manLineWidth, afTempData, afTriggerData, oIndicators)
            End If


        Catch oErr As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMessage)
            Call LogError(oErr, Err.Number, Err.Description, oErr.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMessage, False)
        End Try
    End Sub
End Class
