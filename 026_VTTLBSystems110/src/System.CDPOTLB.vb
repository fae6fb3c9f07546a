' Builds a trendline-break trading system on the detrended price oscillator by pairing an owned
' oscillator object with an owned trendline pattern and adding the Long Below and Short Above
' thresholds. New lays out the combined parameters and lines, with the indicator's first, the
' trendlines' next and the system's last, and keeps the boundaries in mnSystemParms and
' mnSystemLines. Both CreateSignals and CreatePlot compute the oscillator over all records, then
' pass it through RunSignals, FilterSignals and RecordSignals in that order. CreatePlot also draws
' the oscillator and the signals over the full range.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTIndi110

Public Class CSystemDPOTLB
    Inherits CSystemBase

    ''' <summary>
    ''' mnSystemParms indexes Long Below, with Short Above at the next index; mnSystemLines indexes
    ''' the first pivot line, after the component lines.
    ''' </summary>
    Private mnSystemParms As Integer, mnSystemLines As Integer

    ''' <summary>
    ''' These are filled only by PrepTALNERIAParms; mnNumSystemLines sets how many extra line slots
    ''' New allocates.
    ''' </summary>
    Private mnNumSystemParms As Integer, mnNumSystemLines As Integer
    ''' <summary>
    ''' The scale from -5 to 5 is passed only to PrepTALNERIAParms; both thresholds default to the
    ''' center value of 0.
    ''' </summary>
    Private Const mfCENTER_VALUE As Single = 0
    Private Const mfLOWEST_VALUE As Single = -5
    Private Const mfHIGHEST_VALUE As Single = 5
    Private Const mfINCREMENT_VALUE As Single = 1
    Private Const mfSHORT_ABOVE As Single = 0
    Private Const mfLONG_BELOW As Single = 0
    Private moInd As CDetrendedPriceOscillator
    Private moTrendlines As CPatternTrendlines

    ''' <summary>
    ''' The parameters are the indicator's, the trendlines' editable ones, then Short Above and Long
    ''' Below; the lines the indicator's, the trendlines' and the pivots'.
    ''' </summary>
    Public Sub New()
        Dim tSysParms As structParms, tSysLines As structLines
        Dim asName() As String = Nothing, anType() As enuParamType = Nothing, afValue() As Single = Nothing, afMin() As Single = Nothing, afMax() As Single = Nothing, anEnumCount() As Integer = Nothing, anEnumValues()() As Integer = Nothing, asEnumNames()() As String = Nothing

        moInd = New CDetrendedPriceOscillator
        moTrendlines = New CPatternTrendlines
        ' This must come before LoadParms and LoadLines read tSysParms and tSysLines, and before
        ' mnNumSystemLines sizes the line arrays.
        PrepTALNERIAParms(mfCENTER_VALUE, mfLOWEST_VALUE, mfHIGHEST_VALUE, mfINCREMENT_VALUE, mfSHORT_ABOVE, mfLONG_BELOW, mnNumSystemParms, mnNumSystemLines, tSysParms, tSysLines)
        mnSystemParms = moInd.NumParameters + moTrendlines.NumUserParms
        mnSystemLines = moInd.NumLines + moTrendlines.NumLines

        InitializeDescription("DPO Trendline Break", "DPOTLB", "Trendline breaks of the detrended price oscillator: buys when it breaks up through a falling trendline drawn through its pivots, sells when it breaks down through a rising one; the breaks are filtered by Short Above and Long Below.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        ' LoadParms is evaluated first, as an argument, so the name, type and value arrays are
        ' filled by the time InitializeParameters receives them.
        InitializeParameters(LoadParms(moInd, moTrendlines, tSysParms, asName, anType, afValue, afMin, afMax, anEnumCount, anEnumValues, asEnumNames), asName, anType, afValue)
        InitializeParameterDisplaySettings(afMin, afMax, Nothing, anEnumCount, anEnumValues, asEnumNames)
        ' Each array's length is indicator lines plus trendline lines plus system lines; -1 turns
        ' that count into the upper bound Dim expects.
        Dim asLineName(mnSystemLines + mnNumSystemLines - 1) As String, aoLineColor(mnSystemLines + mnNumSystemLines - 1) As System.Drawing.Color, anLineStyle(mnSystemLines + mnNumSystemLines - 1) As enuLineStyle
        LoadLines(moInd, moTrendlines, asLineName.Length, asLineName, aoLineColor, anLineStyle, tSysLines)
        InitializeDisplaySettings(asLineName.Length, asLineName, aoLineColor, anLineStyle, Nothing)
    End Sub
    ''' <summary>
    ''' The oscillator is computed over every record so the start of the window has history behind
    ''' it; the patterns and filter then work only on nStartRec to nEndRec.
    ''' </summary>
    Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
    Dim afVoteLine() As Single
    Dim aoVoteResults() As CPatternBase.TypePatternResult
    Dim nDOPPeriods As Integer
    Dim fLongBelow As Single, fShortAbove As Single
    Dim bShowPlots As Boolean, bFilter As Boolean
    Dim sNativeInfo As String = String.Empty

        Try
            bShowPlots = False
            bFilter = True

            ' This runs first so that the period read from moInd below follows it.
            WriteParametersBack(Me, moInd, moTrendlines)

            'parameters to this system:
            '   nDOPPeriods = parameter to the DOP indicator
            '   fLongBelow = parameter to the vote line pattern
            '   fShortAbove = parameter to the vote line pattern
            nDOPPeriods = CInt(moInd.ParameterValue(0))
            ' The system's own values start right after the component parameters: Long Below at
            ' offset 0 and Short Above at offset 1.
            fLongBelow = ParameterValue(mnSystemParms + 0)
            fShortAbove = ParameterValue(mnSystemParms + 1)

            ' Only closing prices are used, and the period is nDOPPeriods read from moInd. A False
            ' return ends the method with nothing recorded.
            If oIndicators.indDetrendedPriceOscillator(0, oDP.NumRec, oDP.ArrClose, nDOPPeriods, afVoteLine) = False Then Exit Sub

            'run the vote line patterns, then the filters
            aoVoteResults = RunSignals(nStartRec, nEndRec, oDP, oSignals, oIndicators, Nothing, False, moTrendlines, moInd, afVoteLine)

            ' The 0 equals mfCENTER_VALUE, the middle of this system's threshold scale.
            aoVoteResults = FilterSignals(nStartRec, nEndRec, fLongBelow, fShortAbove, 0, bFilter, oDP, afVoteLine, aoVoteResults)

            RecordSignals(aoVoteResults, oDP, oSignals, afVoteLine)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
    Dim afVoteLine() As Single, afShortAbove() As Single, afLongBelow() As Single
    Dim aoVoteResults() As CPatternBase.TypePatternResult
    Dim nDOPPeriods As Integer
    Dim fLongBelow As Single, fShortAbove As Single
    Dim bShowPlots As Boolean, bFilter As Boolean
    Dim sNativeInfo As String = String.Empty

        Try
            bFilter = True
            bShowPlots = False

            WriteParametersBack(Me, moInd, moTrendlines)
            WriteLinesBack(Me, moInd, moTrendlines)

            'parameters to this system:
            '   nDOPPeriods = parameter to the DOP indicator
            '   fLongBelow = parameter to the vote line pattern
            '   fShortAbove = parameter to the vote line pattern
            nDOPPeriods = CInt(moInd.ParameterValue(0))
            fLongBelow = ParameterValue(mnSystemParms + 0)
            fShortAbove = ParameterValue(mnSystemParms + 1)

            ' Any oscillator period outside 1 to NumRec ends the plot at once; a period of 0 or
            ' one longer than the data never reaches the indicator.
            If moInd.ParameterValue(0) <= 0 Or moInd.ParameterValue(0) > oDP.NumRec Then Exit Sub
            If oDP.NumRec <= 0 Then Exit Sub

            If oIndicators.indDetrendedPriceOscillator(0, oDP.NumRec, oDP.ArrClose, nDOPPeriods, afVoteLine) = False Then Exit Sub

            ' Both names share the vote line array, so the pivots and signals are drawn against
            ' the oscillator's own values.
            afShortAbove = afVoteLine
            afLongBelow = afVoteLine

            'run the vote line patterns, then the filters
            aoVoteResults = RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, moTrendlines, moInd, afVoteLine)

            ' RunSignals before this call, and this call, use the full range 0 to NumRec - 1 and
            ' draw into oPlot, unlike CreateSignals.
            aoVoteResults = FilterSignals(0, oDP.NumRec - 1, fLongBelow, fShortAbove, 0, bFilter, oDP, afVoteLine, aoVoteResults)

            RecordSignals(aoVoteResults, oDP, oSignals, afVoteLine)

            ' The oscillator line is drawn by its own object; the signal markers follow on top.
            moInd.Plot(oDP, oIndicators, oPlot, Nothing)

            PlotSignals(aoVoteResults, oDP, oSignals, oIndicators, oPlot, True, moTrendlines, moInd, afVoteLine, afShortAbove, afLongBelow, False)

            ' When it runs, PlotPivots begins at line index mnSystemLines, the first line after
            ' the indicator's and the trendlines'.
            If bShowPlots Then
                PlotPivots(afVoteLine, moTrendlines.ParameterValue(0), mnSystemLines, mnSystemLines, oPlot, oDP, manLineColor, manLineStyle, manLineWidth, afShortAbove, afLongBelow, oIndicators)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

End Class
