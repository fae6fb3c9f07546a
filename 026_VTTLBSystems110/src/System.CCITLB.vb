' Builds a CCI trendline-break trading system from two components it owns, a CCI indicator and a
' trendline pattern, plus two thresholds of its own, Long Below and Short Above. New merges the
' parameter and line lists of both components with those PrepTALNERIAParms prepares, and records
' in mnSystemParms where the system's own parameters start. CreateSignals and CreatePlot share one
' path: WriteParametersBack, read the thresholds, compute the CCI over every record, find
' trendline breaks with RunSignals, narrow them with FilterSignals and store them with
' RecordSignals. CreatePlot covers the full record range and then draws the indicator and the
' signals.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTIndi110

Public Class CSystemCCITLB
    Inherits CSystemBase

    ''' <summary>
    ''' mnSystemParms is the index of Long Below, and Short Above sits one past it; 1 indicator
    ''' parameter and 2 trendline parameters would put them at 3 and 4. mnSystemLines is likewise
    ''' the index of the first line after the indicator's and trendlines' lines.
    ''' </summary>
    Private mnSystemParms As Integer, mnSystemLines As Integer
    ''' <summary>
    ''' These are set only through PrepTALNERIAParms; mnNumSystemLines adds that many extra slots to
    ''' the line arrays sized in New.
    ''' </summary>
    Private mnNumSystemParms As Integer, mnNumSystemLines As Integer

    ''' <summary>
    ''' These six constants are used only as arguments to PrepTALNERIAParms; the defaults of 80 and
    ''' -80 lie inside the -100 to 100 range.
    ''' </summary>
    Private Const mfLOWEST_VALUE As Single = -100
    Private Const mfCENTER_VALUE As Single = 0
    Private Const mfHIGHEST_VALUE As Single = 100
    Private Const mfINCREMENT_VALUE As Single = 20
    Private Const mfSHORT_ABOVE As Single = 80
    Private Const mfLONG_BELOW As Single = -80

    Private moInd As CCCI
    Private moTrendlines As CPatternTrendlines

    ''' <summary>
    ''' The parameters are the indicator's, the trendlines' editable ones, then Short Above and Long
    ''' Below; the lines the indicator's, the trendlines' and the pivots'.
    ''' </summary>
    Public Sub New()
        Dim tSysParms As structParms, tSysLines As structLines
        Dim asName() As String = Nothing, anType() As enuParamType = Nothing, afValue() As Single = Nothing, afMin() As Single = Nothing, afMax() As Single = Nothing, anEnumCount() As Integer = Nothing, anEnumValues()() As Integer = Nothing, asEnumNames()() As String = Nothing

        moInd = New CCCI
        moTrendlines = New CPatternTrendlines
        ' This must run before LoadParms and LoadLines, which read tSysParms and tSysLines, and
        ' before the line arrays are sized from mnNumSystemLines.
        PrepTALNERIAParms(mfCENTER_VALUE, mfLOWEST_VALUE, mfHIGHEST_VALUE, mfINCREMENT_VALUE, mfSHORT_ABOVE, mfLONG_BELOW, mnNumSystemParms, mnNumSystemLines, tSysParms, tSysLines)
        mnSystemParms = moInd.NumParameters + moTrendlines.NumUserParms
        mnSystemLines = moInd.NumLines + moTrendlines.NumLines

        InitializeDescription("CCI Trendline Break", "CCITLB", "Trendline breaks of the CCI: buys when it breaks up through a falling trendline drawn through its pivots, sells when it breaks down through a rising one; the breaks are filtered by Short Above and Long Below.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        ' Arguments are evaluated left to right, so LoadParms fills asName, anType and afValue
        ' before InitializeParameters reads them.
        InitializeParameters(LoadParms(moInd, moTrendlines, tSysParms, asName, anType, afValue, afMin, afMax, anEnumCount, anEnumValues, asEnumNames), asName, anType, afValue)
        InitializeParameterDisplaySettings(afMin, afMax, Nothing, anEnumCount, anEnumValues, asEnumNames)
        ' The upper bound is the count minus one, so each array holds exactly the indicator,
        ' trendline and system lines; with 2, 3 and 1 lines the bound is 5 and Length is 6.
        Dim asLineName(mnSystemLines + mnNumSystemLines - 1) As String, aoLineColor(mnSystemLines + mnNumSystemLines - 1) As System.Drawing.Color, anLineStyle(mnSystemLines + mnNumSystemLines - 1) As enuLineStyle
        LoadLines(moInd, moTrendlines, asLineName.Length, asLineName, aoLineColor, anLineStyle, tSysLines)
        InitializeDisplaySettings(asLineName.Length, asLineName, aoLineColor, anLineStyle, Nothing)
    End Sub

    ''' <summary>
    ''' The CCI is computed from record 0 through NumRec rather than only over nStartRec to nEndRec,
    ''' so the window has the earlier data behind it; RunSignals and FilterSignals get the window
    ''' itself.
    ''' </summary>
    Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
    Dim afVoteLine() As Single
    Dim aoVoteResults() As CPatternBase.TypePatternResult
    Dim nPeriod As Integer
    Dim fLongBelow As Single, fShortAbove As Single
    Dim bShowPlots As Boolean, bFilter As Boolean
    Dim sNativeInfo As String = String.Empty

        Try
            bShowPlots = False
            bFilter = True

            ' This is called before any ParameterValue read below, so values taken from moInd and
            ' from this system are the ones in effect for this run.
            WriteParametersBack(Me, moInd, moTrendlines)

            'parameters to this system:
            '   nPeriod = parameter to the CCI indicator
            '   fLongBelow = parameter to the vote line pattern
            '   fShortAbove = parameter to the vote line pattern
            nPeriod = CInt(moInd.ParameterValue(0))
            ' Long Below and Short Above follow straight after the component parameters, at
            ' offsets 0 and 1 from mnSystemParms.
            fLongBelow = ParameterValue(mnSystemParms + 0)
            fShortAbove = ParameterValue(mnSystemParms + 1)

            ' The period comes from mafParamValue(0), the first slot of the combined list, which
            ' belongs to the indicator. On a False return the method leaves before any signal is
            ' recorded.
            If oIndicators.indCCI(0, _
                                  oDP.NumRec, _
                                  oDP.ArrHigh, _
                                  oDP.ArrLow, _
                                  oDP.ArrClose, _
                                  CInt(mafParamValue(0)), _
                                  afVoteLine) = False Then Exit Sub

            'run the vote line patterns, then the filters
            aoVoteResults = RunSignals(nStartRec, nEndRec, oDP, oSignals, oIndicators, Nothing, False, moTrendlines, moInd, afVoteLine)

            ' The 0 equals mfCENTER_VALUE, and bFilter is passed as True.
            aoVoteResults = FilterSignals(nStartRec, nEndRec, fLongBelow, fShortAbove, 0, bFilter, oDP, afVoteLine, aoVoteResults)

            RecordSignals(aoVoteResults, oDP, oSignals, afVoteLine)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
    Dim afVoteLine() As Single, afShortAbove() As Single, afLongBelow() As Single
    Dim aoVoteResults() As CPatternBase.TypePatternResult
    Dim nPeriod As Integer
    Dim fLongBelow As Single, fShortAbove As Single
    Dim bShowPlots As Boolean, bFilter As Boolean
    Dim sNativeInfo As String = String.Empty

        Try
            bFilter = True
            bShowPlots = False

            WriteParametersBack(Me, moInd, moTrendlines)
            WriteLinesBack(Me, moInd, moTrendlines)

            'parameters to this system:
            '   nPeriod = parameter to the CCI indicator
            '   fLongBelow = parameter to the vote line pattern
            '   fShortAbove = parameter to the vote line pattern
            nPeriod = CInt(moInd.ParameterValue(0))
            fLongBelow = ParameterValue(mnSystemParms + 0)
            fShortAbove = ParameterValue(mnSystemParms + 1)

            ' Leaves before any work when the first indicator parameter is outside 1 to NumRec;
            ' with 50 records, a period of 60 stops here.
            If moInd.ParameterValue(0) <= 0 Or moInd.ParameterValue(0) > oDP.NumRec Then Exit Sub
            If oDP.NumRec <= 0 Then Exit Sub

            If oIndicators.indCCI(0, _
                                  oDP.NumRec, _
                                  oDP.ArrHigh, _
                                  oDP.ArrLow, _
                                  oDP.ArrClose, _
                                  CInt(mafParamValue(0)), _
                                  afVoteLine) = False Then Exit Sub

            ' Arrays are reference types, so both names point at the vote line array itself.
            ' PlotSignals and PlotPivots receive it where CSystemMACDTLB passes its min and max
            ' arrays.
            afShortAbove = afVoteLine
            afLongBelow = afVoteLine

            'run the vote line patterns, then the filters
            aoVoteResults = RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, moTrendlines, moInd, afVoteLine)

            ' Here RunSignals and FilterSignals span records 0 to NumRec - 1, and RunSignals gets
            ' oPlot and True, where CreateSignals uses the caller's window, Nothing and False.
            aoVoteResults = FilterSignals(0, oDP.NumRec - 1, fLongBelow, fShortAbove, 0, bFilter, oDP, afVoteLine, aoVoteResults)

            RecordSignals(aoVoteResults, oDP, oSignals, afVoteLine)

            moInd.Plot(oDP, oIndicators, oPlot, Nothing)

            PlotSignals(aoVoteResults, oDP, oSignals, oIndicators, oPlot, True, moTrendlines, moInd, afVoteLine, afShortAbove, afLongBelow, False)

            ' PlotPivots starts at line index mnSystemLines, the first slot after the indicator
            ' and trendline lines, where New placed the pivot lines.
            If bShowPlots Then
                PlotPivots(afVoteLine, moTrendlines.ParameterValue(0), mnSystemLines, mnSystemLines, oPlot, oDP, manLineColor, manLineStyle, manLineWidth, afShortAbove, afLongBelow, oIndicators)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

End Class
