' Builds a pattern-class trading system from a CMoneyFlowIndex indicator and a CPatternTrendlines
' component, whose parameters and lines join the system's own at construction. Each run copies
' parameter values back into the components and computes the indicator from high, low, close and
' volume with one integer parameter. It then finds breaks with RunSignals, filters them with the
' thresholds and a center of 50, and records them. CreatePlot does this over every record, then
' draws the indicator through the component's own Plot followed by the signals.
Imports ZenveLor
Imports VTIndi110
Imports System.Runtime.InteropServices

Public Class CSystemMFITLB
    Inherits CSystemBase

    'system variables
    Private mnSystemParms As Integer
    ''' <summary>
    ''' These are the component totals; the system's thresholds are stored right after the component
    ''' parameters, at mnSystemParms and mnSystemParms + 1.
    ''' </summary>
    Private mnSystemLines As Integer
    Private mnNumSystemParms As Integer
    Private mnNumSystemLines As Integer

    ''' <summary>
    ''' Center 50, lowest 0, highest 100 and step 1 are given to PrepTALNERIAParms, and
    ''' FilterSignals is given that same center of 50.
    ''' </summary>
    Private Const mfCENTER_VALUE As Single = 50
    Private Const mfLOWEST_VALUE As Single = 0
    Private Const mfHIGHEST_VALUE As Single = 100
    Private Const mfINCREMENT_VALUE As Single = 1
    Private Const mfSHORT_ABOVE As Single = 0
    Private Const mfLONG_BELOW As Single = 0

    Private moInd As CMoneyFlowIndex

    Private moTrendlines As CPatternTrendlines

    ''' <summary>
    ''' The parameters are the indicator's, the trendlines' editable ones, then Short Above and Long
    ''' Below; the lines the indicator's, the trendlines' and the pivots'.
    ''' </summary>
    Public Sub New()
        Dim tSysParms As structParms, tSysLines As structLines
        Dim asName() As String = Nothing, anType() As enuParamType = Nothing, afValue() As Single = Nothing, afMin() As Single = Nothing, afMax() As Single = Nothing, anEnumCount() As Integer = Nothing, anEnumValues()() As Integer = Nothing, asEnumNames()() As String = Nothing

        moInd = New CMoneyFlowIndex
        moTrendlines = New CPatternTrendlines
        PrepTALNERIAParms(mfCENTER_VALUE, mfLOWEST_VALUE, mfHIGHEST_VALUE, mfINCREMENT_VALUE, mfSHORT_ABOVE, mfLONG_BELOW, mnNumSystemParms, mnNumSystemLines, tSysParms, tSysLines)
        ' For example, one indicator parameter and three editable trendline ones make 4, so Short
        ' Above is at index 4 and Long Below at 5.
        mnSystemParms = moInd.NumParameters + moTrendlines.NumUserParms
        mnSystemLines = moInd.NumLines + moTrendlines.NumLines

        InitializeDescription("Money Flow Index Trendline Break", "MFITLB", "Trendline breaks of the money flow index: buys when it breaks up through a falling trendline drawn through its pivots, sells when it breaks down through a rising one; the breaks are filtered by Short Above and Long Below.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        ' Arguments are evaluated left to right, so LoadParms has run before asName, anType and
        ' afValue are read.
        InitializeParameters(LoadParms(moInd, moTrendlines, tSysParms, asName, anType, afValue, afMin, afMax, anEnumCount, anEnumValues, asEnumNames), asName, anType, afValue)
        InitializeParameterDisplaySettings(afMin, afMax, Nothing, anEnumCount, anEnumValues, asEnumNames)
        ' Inclusive upper bounds give each array mnSystemLines + mnNumSystemLines entries.
        Dim asLineName(mnSystemLines + mnNumSystemLines - 1) As String, aoLineColor(mnSystemLines + mnNumSystemLines - 1) As System.Drawing.Color, anLineStyle(mnSystemLines + mnNumSystemLines - 1) As enuLineStyle
        LoadLines(moInd, moTrendlines, asLineName.Length, asLineName, aoLineColor, anLineStyle, tSysLines)
        InitializeDisplaySettings(asLineName.Length, asLineName, aoLineColor, anLineStyle, Nothing)
    End Sub

    ''' <summary>
    ''' The index is computed from record 0 over all NumRec records; only RunSignals and
    ''' FilterSignals are confined to nStartRec..nEndRec, with no plot and False.
    ''' </summary>
    Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim strMessage As String = String.Empty

        Try
            Dim bFirstWin As Boolean
            bFirstWin = False
            Dim bSimulated As Boolean
            bSimulated = True
            Dim nParam1 As Integer
            Dim fFirstThreshold As Single
            Dim fSecondThreshold As Single

            Dim afIndicatorData() As Single
            Dim anSignalHist() As CPatternBase.TypePatternResult

            Call WriteParametersBack(Me, moInd, moTrendlines)

            ' CInt rounds a stored 14.5 to 14 and 15.5 to 16.
            nParam1 = CInt(moInd.ParameterValue(0))
            ' Short Above at offset 0 and Long Below at offset 1 are passed to FilterSignals in
            ' that order.
            fSecondThreshold = Me.ParameterValue(mnSystemParms + 0)
            fFirstThreshold = Me.ParameterValue(mnSystemParms + 1)

            ' A False result leaves the method with nothing recorded.
            If oIndicators.indMoneyFlowIndex(0, oDP.NumRec, oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, oDP.ArrVolume, nParam1, afIndicatorData) = False Then
                Exit Sub
            End If

            anSignalHist = RunSignals(nStartRec, nEndRec, oDP, oSignals, oIndicators, Nothing,
                                      False, moTrendlines, moInd, afIndicatorData)

            anSignalHist = FilterSignals(nStartRec, nEndRec, fSecondThreshold, fFirstThreshold, mfCENTER_VALUE,
                                         bSimulated, oDP, afIndicatorData, anSignalHist)

            Call RecordSignals(anSignalHist, oDP, oSignals, afIndicatorData)

        Catch oErr As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMessage)
            ' The When clause calls FilterNativeException before unwinding; its message in
            ' strMessage follows the stack trace in the log, and rejected exceptions escape.
            Call LogError(oErr, Err.Number, Err.Description, oErr.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMessage, False)
        End Try
    End Sub

    ''' <summary>
    ''' Signals for the full series, 0 to NumRec - 1, are found with oPlot and True, then recorded,
    ''' and then drawn after moInd.Plot draws the indicator.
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
            Dim fFirstThreshold As Single
            Dim fSecondThreshold As Single

            Call WriteParametersBack(Me, moInd, moTrendlines)
            Call WriteLinesBack(Me, moInd, moTrendlines)

            nParam1 = CInt(moInd.ParameterValue(0))
            fSecondThreshold = Me.ParameterValue(mnSystemParms + 0)
            fFirstThreshold = Me.ParameterValue(mnSystemParms + 1)

            ' Stops before any drawing if the first indicator parameter is 0 or less or above
            ' NumRec; 20 records with a value of 21 exits here.
            If moInd.ParameterValue(0) <= 0 Or _
                moInd.ParameterValue(0) > oDP.NumRec Then
                Exit Sub
            End If

            If oDP.NumRec <= 0 Then
                Exit Sub
            End If

            If oIndicators.indMoneyFlowIndex(0, oDP.NumRec, oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, oDP.ArrVolume, nParam1, afIndicatorData) = False Then
                Exit Sub
            End If

            ' Only references are copied, so the three names share one array.
            afTriggerData = afIndicatorData
            afTempData = afIndicatorData
            anSignalHist = RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, moTrendlines, moInd, afIndicatorData)
            anSignalHist = FilterSignals(0, oDP.NumRec - 1, fSecondThreshold, fFirstThreshold,
                                         mfCENTER_VALUE, bSimulated, oDP, afIndicatorData, anSignalHist)
            Call RecordSignals(anSignalHist, oDP, oSignals, afIndicatorData)
            ' Drawn after RecordSignals and before PlotSignals.
            moInd.Plot(oDP, oIndicators, oPlot, Nothing)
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
