' Builds a trendline-break trading system on momentum by combining an owned momentum indicator
' with an owned trendline pattern and two thresholds, Long Below and Short Above. New sets out the
' combined parameter and line lists and marks where the system's own entries begin. CreateSignals
' and CreatePlot compute momentum over all records from closing prices, then run RunSignals,
' FilterSignals and RecordSignals in turn. Unlike the zero-centered systems, this one centers its
' thresholds on 100 and passes 100 to FilterSignals; CreatePlot also draws the momentum line and
' the signals.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTIndi110

Public Class CSystemMOMTLB
    Inherits CSystemBase

    ''' <summary>
    ''' mnSystemParms is the index of Long Below, with Short Above one after; mnSystemLines is the
    ''' index of the first pivot line.
    ''' </summary>
    Private mnSystemParms As Integer, mnSystemLines As Integer
    ''' <summary>
    ''' PrepTALNERIAParms is the only place these are set; mnNumSystemLines lengthens the line
    ''' arrays in New.
    ''' </summary>
    Private mnNumSystemParms As Integer, mnNumSystemLines As Integer
    ''' <summary>
    ''' The scale runs from 80 to 120 in steps of 5 around a center of 100, and both thresholds
    ''' default to that center; these values are used only by PrepTALNERIAParms.
    ''' </summary>
    Private Const mfLOWEST_VALUE As Single = 80
    Private Const mfCENTER_VALUE As Single = 100
    Private Const mfHIGHEST_VALUE As Single = 120
    Private Const mfINCREMENT_VALUE As Single = 5
    Private Const mfSHORT_ABOVE As Single = 100
    Private Const mfLONG_BELOW As Single = 100
    Private moInd As CMomentum
    Private moTrendlines As CPatternTrendlines

    ''' <summary>
    ''' The parameters are the indicator's, the trendlines' editable ones, then Short Above and Long
    ''' Below; the lines the indicator's, the trendlines' and the pivots'.
    ''' </summary>
    Public Sub New()
        Dim tSysParms As structParms, tSysLines As structLines
        Dim asName() As String = Nothing, anType() As enuParamType = Nothing, afValue() As Single = Nothing, afMin() As Single = Nothing, afMax() As Single = Nothing, anEnumCount() As Integer = Nothing, anEnumValues()() As Integer = Nothing, asEnumNames()() As String = Nothing

        moInd = New CMomentum
        moTrendlines = New CPatternTrendlines
        ' This must precede LoadParms and LoadLines, since both read tSysParms and tSysLines.
        PrepTALNERIAParms(mfCENTER_VALUE, mfLOWEST_VALUE, mfHIGHEST_VALUE, mfINCREMENT_VALUE, mfSHORT_ABOVE, mfLONG_BELOW, mnNumSystemParms, mnNumSystemLines, tSysParms, tSysLines)
        mnSystemParms = moInd.NumParameters + moTrendlines.NumUserParms
        mnSystemLines = moInd.NumLines + moTrendlines.NumLines

        InitializeDescription("Momentum Trendline Break", "MOMTLB", "Trendline breaks of the momentum: buys when it breaks up through a falling trendline drawn through its pivots, sells when it breaks down through a rising one; the breaks are filtered by Short Above and Long Below.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        ' LoadParms runs as the first argument, so the arrays after it are already filled when
        ' InitializeParameters reads them.
        InitializeParameters(LoadParms(moInd, moTrendlines, tSysParms, asName, anType, afValue, afMin, afMax, anEnumCount, anEnumValues, asEnumNames), asName, anType, afValue)
        InitializeParameterDisplaySettings(afMin, afMax, Nothing, anEnumCount, anEnumValues, asEnumNames)
        ' The length is momentum lines plus trendline lines plus system lines; -1 converts the
        ' count to an upper bound.
        Dim asLineName(mnSystemLines + mnNumSystemLines - 1) As String, aoLineColor(mnSystemLines + mnNumSystemLines - 1) As System.Drawing.Color, anLineStyle(mnSystemLines + mnNumSystemLines - 1) As enuLineStyle
        LoadLines(moInd, moTrendlines, asLineName.Length, asLineName, aoLineColor, anLineStyle, tSysLines)
        InitializeDisplaySettings(asLineName.Length, asLineName, aoLineColor, anLineStyle, Nothing)
    End Sub
    ''' <summary>
    ''' Momentum is computed over every record so the window starts with full history; RunSignals
    ''' and FilterSignals then use nStartRec to nEndRec.
    ''' </summary>
    Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
    Dim afVoteLine() As Single
    Dim aoVoteResults() As CPatternBase.TypePatternResult
    Dim nPeriods As Integer
    Dim fLongBelow As Single, fShortAbove As Single
    Dim bShowPlots As Boolean, bFilter As Boolean
    Dim sNativeInfo As String = String.Empty

        Try
            bShowPlots = False
            bFilter = True

            WriteParametersBack(Me, moInd, moTrendlines)

            'parameters to this system:
            '   nPeriods = parameter to TALNERIA Momentum indicator
            '   fLongBelow = parameter to the vote line pattern
            '   fShortAbove = parameter to the vote line pattern
            nPeriods = CInt(moInd.ParameterValue(0))
            ' Long Below and Short Above are the first and second entries after the component
            ' parameters.
            fLongBelow = ParameterValue(mnSystemParms + 0)
            fShortAbove = ParameterValue(mnSystemParms + 1)

            ' The period is mafParamValue(0), the indicator's first parameter in the combined
            ' list. A False return ends the method before anything is recorded.
            If oIndicators.indMomentum(0, oDP.NumRec, oDP.ArrClose, CInt(mafParamValue(0)), afVoteLine) = False Then Exit Sub

            'run the vote line patterns, then the filters
            aoVoteResults = RunSignals(nStartRec, nEndRec, oDP, oSignals, oIndicators, Nothing, False, moTrendlines, moInd, afVoteLine)

            ' The 100 matches mfCENTER_VALUE; momentum thresholds are measured around 100, not 0.
            aoVoteResults = FilterSignals(nStartRec, nEndRec, fLongBelow, fShortAbove, 100, bFilter, oDP, afVoteLine, aoVoteResults)

            RecordSignals(aoVoteResults, oDP, oSignals, afVoteLine)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
    Dim afVoteLine() As Single, afShortAbove() As Single, afLongBelow() As Single
    Dim aoVoteResults() As CPatternBase.TypePatternResult
    Dim nPeriods As Integer
    Dim fLongBelow As Single, fShortAbove As Single
    Dim bShowPlots As Boolean, bFilter As Boolean
    Dim sNativeInfo As String = String.Empty

        Try
            bFilter = True
            bShowPlots = False

            WriteParametersBack(Me, moInd, moTrendlines)
            WriteLinesBack(Me, moInd, moTrendlines)

            'parameters to this system:
            '   nPeriods = parameter to TALNERIA Momentum indicator
            '   fLongBelow = parameter to the vote line pattern
            '   fShortAbove = parameter to the vote line pattern
            nPeriods = CInt(moInd.ParameterValue(0))
            fLongBelow = ParameterValue(mnSystemParms + 0)
            fShortAbove = ParameterValue(mnSystemParms + 1)

            ' Any momentum period outside 1 to NumRec stops the plot before any indicator work.
            If moInd.ParameterValue(0) <= 0 Or moInd.ParameterValue(0) > oDP.NumRec Then Exit Sub
            If oDP.NumRec <= 0 Then Exit Sub

            If oIndicators.indMomentum(0, oDP.NumRec, oDP.ArrClose, CInt(mafParamValue(0)), afVoteLine) = False Then Exit Sub

            ' Both names refer to the momentum array itself, which PlotSignals and PlotPivots get
            ' in their bound-array positions.
            afShortAbove = afVoteLine
            afLongBelow = afVoteLine

            'run the vote line patterns, then the filters
            aoVoteResults = RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, moTrendlines, moInd, afVoteLine)

            ' The same center of 100 as in CreateSignals is used, here across every record from 0
            ' to NumRec - 1.
            aoVoteResults = FilterSignals(0, oDP.NumRec - 1, fLongBelow, fShortAbove, 100, bFilter, oDP, afVoteLine, aoVoteResults)

            RecordSignals(aoVoteResults, oDP, oSignals, afVoteLine)

            ' The momentum line is drawn by its own object before the signal markers.
            moInd.Plot(oDP, oIndicators, oPlot, Nothing)

            PlotSignals(aoVoteResults, oDP, oSignals, oIndicators, oPlot, True, moTrendlines, moInd, afVoteLine, afShortAbove, afLongBelow, False)

            ' When enabled, PlotPivots draws from line index mnSystemLines, after the momentum and
            ' trendline lines.
            If bShowPlots Then
                PlotPivots(afVoteLine, moTrendlines.ParameterValue(0), mnSystemLines, mnSystemLines, oPlot, oDP, manLineColor, manLineStyle, manLineWidth, afShortAbove, afLongBelow, oIndicators)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

End Class
