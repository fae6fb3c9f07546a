' Builds a trendline-break trading system on the MACD line: an owned MACD indicator supplies the
' series, an owned trendline pattern finds the breaks, and Long Below and Short Above filter them.
' New merges the component parameters and lines with the system's own, placing the system's after
' mnSystemParms and mnSystemLines. CreateSignals computes the MACD over all records from the fast
' and slow periods, then applies RunSignals, FilterSignals and RecordSignals. CreatePlot repeats
' that over the full range, computes the MACD again together with a 9-period exponential signal
' line, plots both on a shared scale and passes that scale's arrays to PlotSignals.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTIndi110

Public Class CSystemMACDTLB
    Inherits CSystemBase

    ''' <summary>
    ''' mnSystemParms is where Long Below sits, with Short Above next; mnSystemLines is the first
    ''' line index after the MACD and trendline lines.
    ''' </summary>
    Private mnSystemParms As Integer, mnSystemLines As Integer
    ''' <summary>
    ''' Only PrepTALNERIAParms assigns these; mnNumSystemLines extends the line arrays built in New.
    ''' </summary>
    Private mnNumSystemParms As Integer, mnNumSystemLines As Integer
    ''' <summary>
    ''' The -2 to 2 scale in steps of 1 goes only to PrepTALNERIAParms; both thresholds default to
    ''' 0.
    ''' </summary>
    Private Const mfLOWEST_VALUE As Single = -2
    Private Const mfCENTER_VALUE As Single = 0
    Private Const mfHIGHEST_VALUE As Single = 2
    Private Const mfINCREMENT_VALUE As Single = 1
    Private Const mfSHORT_ABOVE As Single = 0
    Private Const mfLONG_BELOW As Single = 0
    Private moInd As CMACD
    Private moTrendlines As CPatternTrendlines

    ''' <summary>
    ''' The parameters are the indicator's, the trendlines' editable ones, then Short Above and Long
    ''' Below; the lines the indicator's, the trendlines' and the pivots'.
    ''' </summary>
    Public Sub New()
        Dim tSysParms As structParms, tSysLines As structLines
        Dim asName() As String = Nothing, anType() As enuParamType = Nothing, afValue() As Single = Nothing, afMin() As Single = Nothing, afMax() As Single = Nothing, anEnumCount() As Integer = Nothing, anEnumValues()() As Integer = Nothing, asEnumNames()() As String = Nothing

        moInd = New CMACD
        moTrendlines = New CPatternTrendlines
        ' Runs ahead of LoadParms and LoadLines, which consume tSysParms and tSysLines.
        PrepTALNERIAParms(mfCENTER_VALUE, mfLOWEST_VALUE, mfHIGHEST_VALUE, mfINCREMENT_VALUE, mfSHORT_ABOVE, mfLONG_BELOW, mnNumSystemParms, mnNumSystemLines, tSysParms, tSysLines)
        mnSystemParms = moInd.NumParameters + moTrendlines.NumUserParms
        mnSystemLines = moInd.NumLines + moTrendlines.NumLines

        InitializeDescription("MACD Trendline Break", "MACDTLB", "Trendline breaks of the MACD: buys when it breaks up through a falling trendline drawn through its pivots, sells when it breaks down through a rising one; the breaks are filtered by Short Above and Long Below.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        ' Left-to-right argument evaluation lets LoadParms fill the arrays before
        ' InitializeParameters reads them.
        InitializeParameters(LoadParms(moInd, moTrendlines, tSysParms, asName, anType, afValue, afMin, afMax, anEnumCount, anEnumValues, asEnumNames), asName, anType, afValue)
        InitializeParameterDisplaySettings(afMin, afMax, Nothing, anEnumCount, anEnumValues, asEnumNames)
        ' Sized as component lines plus system lines; -1 gives the upper bound, so Length equals
        ' that total.
        Dim asLineName(mnSystemLines + mnNumSystemLines - 1) As String, aoLineColor(mnSystemLines + mnNumSystemLines - 1) As System.Drawing.Color, anLineStyle(mnSystemLines + mnNumSystemLines - 1) As enuLineStyle
        LoadLines(moInd, moTrendlines, asLineName.Length, asLineName, aoLineColor, anLineStyle, tSysLines)
        InitializeDisplaySettings(asLineName.Length, asLineName, aoLineColor, anLineStyle, Nothing)
    End Sub
    ''' <summary>
    ''' The MACD is computed from record 0 through NumRec; only the patterns and filter are limited
    ''' to nStartRec to nEndRec.
    ''' </summary>
    Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
    Dim afVoteLine() As Single
    Dim aoVoteResults() As CPatternBase.TypePatternResult
    Dim nFastPeriods As Integer, nSlowPeriods As Integer
    Dim fLongBelow As Single, fShortAbove As Single
    Dim bShowPlots As Boolean, bFilter As Boolean
    Dim sNativeInfo As String = String.Empty

        Try
            bShowPlots = False
            bFilter = True

            ' This runs before the fast and slow periods are read from moInd below.
            WriteParametersBack(Me, moInd, moTrendlines)

            'parameters to this system:
            '   nFastPeriods, nSlowPeriods = parameters to the MACD indicator
            '   fLongBelow = parameter to the vote line pattern
            '   fShortAbove = parameter to the vote line pattern
            nFastPeriods = CInt(moInd.ParameterValue(0))
            ' The MACD is the one indicator here with two parameters, at indices 0 and 1 of moInd.
            nSlowPeriods = CInt(moInd.ParameterValue(1))
            ' Long Below and Short Above sit at offsets 0 and 1 past the component parameters.
            fLongBelow = ParameterValue(mnSystemParms + 0)
            fShortAbove = ParameterValue(mnSystemParms + 1)

            ' The vote line here is built from the closing prices.
            If oIndicators.indMACD(0, oDP.NumRec, oDP.ArrClose, nFastPeriods, nSlowPeriods, afVoteLine) = False Then Exit Sub

            'run the vote line patterns, then the filters
            aoVoteResults = RunSignals(nStartRec, nEndRec, oDP, oSignals, oIndicators, Nothing, False, moTrendlines, moInd, afVoteLine)

            ' The 0 equals mfCENTER_VALUE for this scale.
            aoVoteResults = FilterSignals(nStartRec, nEndRec, fLongBelow, fShortAbove, 0, bFilter, oDP, afVoteLine, aoVoteResults)

            RecordSignals(aoVoteResults, oDP, oSignals, afVoteLine)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
    Dim afVoteLine() As Single, afSignalLine() As Single
    Dim aoVoteResults() As CPatternBase.TypePatternResult
    Dim nFastPeriods As Integer, nSlowPeriods As Integer
    Dim fLongBelow As Single, fShortAbove As Single
    Dim bShowPlots As Boolean, bFilter As Boolean
    Dim afMaxArray() As Single, afMinArray() As Single
    Dim sNativeInfo As String = String.Empty

        Try
            bFilter = True
            bShowPlots = False

            WriteParametersBack(Me, moInd, moTrendlines)
            WriteLinesBack(Me, moInd, moTrendlines)

            'parameters to this system:
            '   nFastPeriods, nSlowPeriods = parameters to the MACD indicator
            '   fLongBelow = parameter to the vote line pattern
            '   fShortAbove = parameter to the vote line pattern
            nFastPeriods = CInt(moInd.ParameterValue(0))
            nSlowPeriods = CInt(moInd.ParameterValue(1))
            fLongBelow = ParameterValue(mnSystemParms + 0)
            fShortAbove = ParameterValue(mnSystemParms + 1)

            ' Only the first MACD parameter is checked against the record count; a value of 0 or
            ' more than NumRec ends the plot here.
            If moInd.ParameterValue(0) <= 0 Or moInd.ParameterValue(0) > oDP.NumRec Then Exit Sub
            If oDP.NumRec <= 0 Then Exit Sub

            If oIndicators.indMACD(0, oDP.NumRec, oDP.ArrClose, nFastPeriods, nSlowPeriods, afVoteLine) = False Then Exit Sub

            'run the vote line patterns, then the filters
            aoVoteResults = RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, moTrendlines, moInd, afVoteLine)

            ' RunSignals before this call, and this call, span 0 to NumRec - 1 and draw into
            ' oPlot, where CreateSignals uses the caller's window.
            aoVoteResults = FilterSignals(0, oDP.NumRec - 1, fLongBelow, fShortAbove, 0, bFilter, oDP, afVoteLine, aoVoteResults)

            RecordSignals(aoVoteResults, oDP, oSignals, afVoteLine)

            ' AndAlso skips the moving average if the MACD fails. The MACD is recomputed into
            ' afVoteLine, and the signal line is its exponential average over 9 periods.
            If oIndicators.indMACD(0, oDP.NumRec, oDP.ArrClose, nFastPeriods, nSlowPeriods, afVoteLine) AndAlso oIndicators.indExpMovAvg(0, oDP.NumRec, afVoteLine, 9, afSignalLine) Then

                ' Both bound arrays come from the MACD and signal lines together, so the two plots
                ' and the signal markers share one vertical scale.
                afMinArray = oIndicators.indMinArray(0, oDP.NumRec, afVoteLine, afSignalLine)
                afMaxArray = oIndicators.indMaxArray(0, oDP.NumRec, afVoteLine, afSignalLine)

                ' The MACD uses line style slot 0 and the signal line slot 1, the first two lines
                ' in the combined list.
                oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afVoteLine, manLineColor(0), manLineStyle(0), manLineWidth(0), afMinArray, afMaxArray)
                oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afSignalLine, manLineColor(1), manLineStyle(1), manLineWidth(1), afMinArray, afMaxArray)
                oPlot.PlotFullScaleAuto(afMinArray, afMaxArray)
            End If

            ' If either indicator call above returned False, afMinArray and afMaxArray are still
            ' Nothing when passed here.
            PlotSignals(aoVoteResults, oDP, oSignals, oIndicators, oPlot, True, moTrendlines, moInd, afVoteLine, afMinArray, afMaxArray, False)

            ' PlotPivots, when it runs, starts drawing at line index mnSystemLines and uses the
            ' same min and max arrays as the MACD plot.
            If bShowPlots Then
                PlotPivots(afVoteLine, moTrendlines.ParameterValue(0), mnSystemLines, mnSystemLines, oPlot, oDP, manLineColor, manLineStyle, manLineWidth, afMinArray, afMaxArray, oIndicators)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

End Class
