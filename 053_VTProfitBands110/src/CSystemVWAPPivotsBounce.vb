' Produces long and short signals when price reaches a VWAP-based level and then closes a set
' distance past it, and draws matching marker lines on the price plot. CreateSignals and
' CreatePlot get VWAP, lower-pivot and upper-pivot arrays from CVWAPPivotsIndicator.indVWAPPivots.
' Each then calls RunSystemSignals once for longs and once for shorts, against either the VWAP or
' the pivots. RunSystemSignals splits the level array into runs of one constant value and passes
' each run to TestVWAPLevel. TestVWAPLevel finds at-risk-marker (ARM) crossings, checks them with
' IsValidPenetration and IsValidAnchor, and finds the signal bar with IsPriceAcrossTrigger. Every
' distance is a multiple of an ATR read from the data object. Lines are gathered through
' AddPlotLine into bounded arrays and drawn at the end with PlotPriceMultiPolyLine.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports ZenveLor.modOTError
Imports VelnoMex.modUtility


Public Class CSystemVWAPPivotsBounce
    Inherits ZenveLor.CSystemBase

    Public Sub New()
        ' The first two strings are the display name and the short name. The third string
        ' describes the pullback-and-bounce rule that RunSystemSignals applies.
        InitializeDescription("VWAP Pivots Bounce", "VWAPPivotsBounce", "Long when the price dips to the VWAP or the lower VWAP pivot and bounces past the trigger; short when it rallies to the VWAP or the upper pivot and turns down.")
        InitializeSystem(enuSystemClass.enuSystemClassTrend)
        ' Parameter positions are fixed, and the rest of the class reads them only by index into
        ' mafParamValue. 0 is the Boundary, passed to the indicator as periodicity value plus one.
        ' 2 is Band, where zero means use the VWAP itself. 4 is the deviation periods and 11 the
        ' ATR periods, and together they set the warmup. 5 to 10 are the anchor, lookback, ARM,
        ' cushion, trigger-distance and trigger-time settings. 12 is the deviation factor and 13
        ' turns band plotting on.
        InitializeParameters(14, New String() {"Boundary", "Boundary Periods", "Band", "Method", "Deviation Periods", "Anchor Size (ATRs)", "Anchor Lookback", "ARM Level (ATRs)", "Cushion Size (ATRs)", "Trigger Distance (ATRs)", "Trigger Time", "ATR Periods", "Deviation Factor", "Plot Bands"}, _
                             New enuParamType() {enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeBoolean}, _
                             New Single() {1, 1, 0, 1, 20, 1.5, 5, 0.5, 1, 0.5, 5, 14, 1, 1})
        ' Three display entries are kept. CreatePlot passes these line colours, styles and widths
        ' to the indicator, and RunSystemSignals draws in one of the ArrLineColor entries.
        InitializeDisplaySettings(3, New String() {"VWAP Pivot", "Lower Pivot", "Upper Pivot"})
    End Sub

    '*******************************************************************************************************************
    '**    Function:   WarmupPeriod()
    '
    ' Description:   Estimate number of records or bars needed for start-up calculations.
    '
    '   Parameters:   Array of Input Parameters
    '             
    '    Assumptions:
    '
    '*******************************************************************************************************************

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer

        '**  Declare local variables

        Dim sStackTrace As String = String.Empty

        Try

            ' The warmup is the larger of the deviation periods (index 4) and the ATR periods
            ' (index 11). The defaults of 20 and 14 give 20. If an exception is caught before this
            ' assignment, the function returns the default Integer value, 0.
            WarmupPeriod = Math.Max(CInt(mafParamValue(4)), CInt(mafParamValue(11)))

        Catch oExcept As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
            ' The When filter decides which exceptions are caught here, and the native stack text
            ' it fills in is appended to the log entry. Exceptions it rejects propagate to the
            ' caller.
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & _
                            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace)
        End Try

    End Function

    '******************************************************************************************************************
    '**    Sub:   CreateSignals()
    '
    ' Description:   Create system signals for the full plot
    '
    ' Parameters:   Start and end index in CNSDP to test for signals
    '               A reference to the CNSDP
    '               A reference to the CSignals object for this symbol
    '
    ' Assumptions:  None
    '
    '******************************************************************************************************************

    Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, _
                                       ByVal nEndRec As Integer, _
                                       ByVal oDP As ZenveLor.CNSDPBase, _
                                       ByVal oSignals As ZenveLor.CSignalsBase, _
                                       ByVal oIndicators As ZenveLor.CIndicatorLibBase)


        '**  Declare local variables

        Dim sStackTrace As String = String.Empty


        Try


            ' These arrays start as Nothing and receive the VWAP and pivot series from
            ' indVWAPPivots over records 0 to NumRec. The plotting arguments are zero, False or
            ' Nothing. If the call returns False, the sub returns and no signals are added.
            Dim afWPHigh() As Single = Nothing
            Dim afWPLow() As Single = Nothing
            Dim afVWAP() As Single = Nothing

            '**  Calculate Indicators

            If Not CVWAPPivotsIndicator.indVWAPPivots(oDP, oIndicators, 0, oDP.NumRec, oDP.ArrDate, oDP.ArrHigh, _
                                 oDP.ArrLow, oDP.ArrClose, oDP.ArrVolume, CType(CInt(mafParamValue(0) + 1), ZenveLor.enuPeriodicity), _
                                 CInt(mafParamValue(1)), CInt(mafParamValue(3)), CInt(mafParamValue(4)), _
                                 mafParamValue(12), 0, afVWAP, afWPHigh, afWPLow, False, 0, Nothing, Nothing, Nothing, Nothing) Then Return

            ' With Band at 0, both directions test the VWAP series as their level. Otherwise longs
            ' test the lower pivot and shorts the upper pivot. The afVWAP argument is passed
            ' either way.
            If CInt(mafParamValue(2)) = 0 Then
                ' bPlot is False and oPlot is Nothing, so only signals are added and no lines are
                ' drawn. Both system switches are False, so this is the pullback mode with no
                ' pre-ARM penetration check.
                RunSystemSignals(True, afVWAP, afVWAP, oDP, oSignals, Nothing, False, mafParamValue(8), mafParamValue(9), _
                                    mafParamValue(5), CInt(mafParamValue(6)), CInt(mafParamValue(10)), CInt(mafParamValue(11)), _
                                    ArrLineColor(1), False, mafParamValue(7), False)
                RunSystemSignals(False, afVWAP, afVWAP, oDP, oSignals, Nothing, False, mafParamValue(8), mafParamValue(9), _
                                    mafParamValue(5), CInt(mafParamValue(6)), CInt(mafParamValue(10)), CInt(mafParamValue(11)), _
                                    ArrLineColor(1), False, mafParamValue(7), False)
            Else
                ' A long needs price to come down to the lower pivot's ARM level and then close
                ' above the trigger. The matching short below tests the upper pivot.
                RunSystemSignals(True, afVWAP, afWPLow, oDP, oSignals, Nothing, False, mafParamValue(8), mafParamValue(9), _
                                    mafParamValue(5), CInt(mafParamValue(6)), CInt(mafParamValue(10)), CInt(mafParamValue(11)), _
                                    ArrLineColor(2), False, mafParamValue(7), False)
                RunSystemSignals(False, afVWAP, afWPHigh, oDP, oSignals, Nothing, False, mafParamValue(8), mafParamValue(9), _
                                    mafParamValue(5), CInt(mafParamValue(6)), CInt(mafParamValue(10)), CInt(mafParamValue(11)), _
                                    ArrLineColor(0), False, mafParamValue(7), False)

            End If


        Catch oExcept As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & _
                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace)
        End Try


    End Sub

    '******************************************************************************************************************
    '**    Sub:   CreatePlot()
    '
    ' Description:   Create the plot
    '
    ' Parameters:   A reference to the CNSDP
    '               A reference to the CSignals object for this symbol
    '               A reference to this plot
    '
    ' Assumptions:  None
    '
    '******************************************************************************************************************

    Public Overrides Sub CreatePlot(ByVal oDP As ZenveLor.CNSDPBase, _
                                    ByVal oSignals As ZenveLor.CSignalsBase, _
                                    ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                                    ByVal oPlot As ZenveLor.CSystemPlotBase)

        '**  Declare local variables

        Dim sStackTrace As String = String.Empty

        Try

            ' The same Band choice as in CreateSignals also picks the indicator's plot mode
            ' argument. The value is 1 when using the VWAP and 4 when using the pivots.
            Dim nOver_Under As Integer = CInt(mafParamValue(2))
            Dim afWPHigh() As Single = Nothing
            Dim afWPLow() As Single = Nothing
            Dim afVWAP() As Single = Nothing

            ' The indicator call matches CreateSignals, but it also receives the plot, the display
            ' line settings and the Plot Bands flag, so it can draw the bands. Integer.MaxValue is
            ' passed where CreateSignals passes 0.
            If Not CVWAPPivotsIndicator.indVWAPPivots(oDP, oIndicators, 0, oDP.NumRec, oDP.ArrDate, oDP.ArrHigh, _
                                 oDP.ArrLow, oDP.ArrClose, oDP.ArrVolume, CType(CInt(mafParamValue(0) + 1), ZenveLor.enuPeriodicity), _
                                 CInt(mafParamValue(1)), CInt(mafParamValue(3)), CInt(mafParamValue(4)), _
                                 mafParamValue(12), TIIf(nOver_Under = 0, 1, 4), afVWAP, afWPHigh, afWPLow, _
                                 CBool(mafParamValue(13)), Integer.MaxValue, manLineColor, manLineStyle, manLineWidth, oPlot) Then Return

            nOver_Under = CInt(mafParamValue(2))
            ' Runs the same long and short pair as CreateSignals, but with bPlot True and oPlot
            ' set, so ARM, cushion and trigger lines are collected and drawn as well as signals.
            If nOver_Under = 0 Then
                ' The VWAP case uses ArrLineColor(0) for both directions. The pivot case below
                ' uses index 2 for longs and index 1 for shorts.
                RunSystemSignals(True, afVWAP, afVWAP, oDP, oSignals, oPlot, True, mafParamValue(8), mafParamValue(9), _
                                    mafParamValue(5), CInt(mafParamValue(6)), CInt(mafParamValue(10)), CInt(mafParamValue(11)), _
                                    ArrLineColor(0), False, mafParamValue(7), False)
                RunSystemSignals(False, afVWAP, afVWAP, oDP, oSignals, oPlot, True, mafParamValue(8), mafParamValue(9), _
                                    mafParamValue(5), CInt(mafParamValue(6)), CInt(mafParamValue(10)), CInt(mafParamValue(11)), _
                                    ArrLineColor(0), False, mafParamValue(7), False)
            Else
                RunSystemSignals(True, afVWAP, afWPLow, oDP, oSignals, oPlot, True, mafParamValue(8), mafParamValue(9), _
                                    mafParamValue(5), CInt(mafParamValue(6)), CInt(mafParamValue(10)), CInt(mafParamValue(11)), _
                                    ArrLineColor(2), False, mafParamValue(7), False)
                RunSystemSignals(False, afVWAP, afWPHigh, oDP, oSignals, oPlot, True, mafParamValue(8), mafParamValue(9), _
                                    mafParamValue(5), CInt(mafParamValue(6)), CInt(mafParamValue(10)), CInt(mafParamValue(11)), _
                                    ArrLineColor(1), False, mafParamValue(7), False)
            End If


        Catch oExcept As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & _
                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace)
        End Try


    End Sub


    ''' <summary>
    ''' Adds one direction's signals for a whole level series, and optionally draws its lines.
    ''' afBandLevel is read as a step series: each run of equal nonzero values is one level segment,
    ''' and each segment is tested on its own. Signals are added to oSignals as they are found. Line
    ''' coordinates are gathered in three groups (ARM, anchor, cushion) and drawn together at the
    ''' end when bPlot is True.
    ''' </summary>
    Public Sub RunSystemSignals(ByVal bLong As Boolean, _
                                ByVal afVWAP() As Single, _
                                ByVal afBandLevel() As Single, _
                                ByVal oDP As ZenveLor.CNSDPBase, _
                                ByVal oSignals As ZenveLor.CSignalsBase, _
                                ByVal oPlot As ZenveLor.IOTSystemPlot, _
                                ByVal bPlot As Boolean, _
                                ByVal fCushionSize As Single, _
                                ByVal fTriggerDistance As Single, _
                                ByVal fAnchorSize As Single, _
                                ByVal nAnchorLookback As Integer, _
                                ByVal nTriggerTime As Integer, _
                                ByVal nATRPeriod As Integer, _
                                ByVal nLineColor As Integer, _
                                ByVal bBreakOutSystem As Boolean, _
                                ByVal fARMLevel As Single, _
                                ByVal bReversalSystem As Boolean)

        '**  Declare local variables

        Dim sStackTrace As String = String.Empty

        ' Each line group holds at most this many lines. Once full, AddPlotLine drops the oldest
        ' line's coordinates to make room.
        Const anMaxLine As Integer = 100

        ' The signal-record, ARM-record and level arrays are refilled by each TestVWAPLevel call.
        ' The two-dimensional X/Y arrays and the per-line attribute arrays start as Nothing, and
        ' AddPlotLine allocates them through ByRef on a group's first line.
        Dim anARMRec() As Integer = Nothing
        Dim anSignalRec() As Integer = Nothing
        Dim afAnchorValue() As Single = Nothing
        Dim afCushionValue() As Single = Nothing
        Dim afActiveX(,) As Single = Nothing
        Dim afActiveY(,) As Single = Nothing
        Dim afAnchor1X(,) As Single = Nothing
        Dim afAnchor1Y(,) As Single = Nothing
        Dim afCushionX(,) As Single = Nothing
        Dim afCushionY(,) As Single = Nothing
        Dim anActive_LineBox() As Integer = Nothing
        Dim anCushion_LineBox() As Integer = Nothing
        Dim aeActive_LineStyle() As ZenveLor.enuLineStyle = Nothing
        Dim aeCushion_LineStyle() As ZenveLor.enuLineStyle = Nothing
        Dim anActive_LineWidth() As Short = Nothing
        Dim anCushion_LineWidth() As Short = Nothing

        Dim anActive_NumPoints() As Integer = Nothing
        Dim anAnchor1_NumPoints() As Integer = Nothing
        Dim anCushion_NumPoints() As Integer = Nothing
        Dim anActive_LineStyleIndex() As Short = Nothing
        Dim anCushion_LineStyleIndex() As Short = Nothing
        Dim anActive_LineColor() As Integer = Nothing
        Dim anCushion_LineColor() As Integer = Nothing
        Dim anAnchor1_LineBox() As Integer = Nothing
        Dim anAnchor1_LineStyleIndex() As Short = Nothing
        Dim anAnchor1_LineColor() As Integer = Nothing
        Dim aeAnchor1_LineStyle() As ZenveLor.enuLineStyle = Nothing
        Dim anAnchor1_LineWidth() As Short = Nothing

        ' Each index counts the lines held in its group. AddPlotLine advances it, and it stops at
        ' anMaxLine.
        Dim nActive_Index As Integer
        Dim fActive_Level As Single
        Dim nAnchor1_Index As Integer
        Dim nCushion_Index As Integer

        Try

            Dim nCurLevelStartRec As Integer = 0
            Dim nCurLevelEndRec As Integer
            Dim nCurARMVal As Single
            Dim nRecIndex As Integer
            Dim nNumSignals As Integer

            ' The first value starts the first segment at record 0. A zero value is not treated as
            ' a level: the next value replaces it and a new segment starts there.
            fActive_Level = afBandLevel(0)
            nCurLevelStartRec = 0

            ' Scans the level series from record 1. A segment is only tested when the value
            ' changes, so the final segment is handled after the loop.
            For nRecIndex = 1 To afBandLevel.Length - 1
                ' While no level is held, each record restarts the segment. For example, levels 0,
                ' 0, 5, 5, 6 give a segment of records 2 to 3 at level 5, then a new one from
                ' record 4.
                If fActive_Level = 0 Then
                    fActive_Level = afBandLevel(nRecIndex)
                    nCurLevelStartRec = nRecIndex
                Else
                    If fActive_Level <> afBandLevel(nRecIndex) Then
                        ' The segment ends on the record before the change. TestVWAPLevel's
                        ' trigger levels arrive in afCushionValue and its cushion levels in
                        ' afAnchorValue, by argument position. nCurARMVal receives that segment's
                        ' ARM level.
                        nCurLevelEndRec = nRecIndex - 1

                        '** Short Active and Plotting Lines near VWAP Level
                        If TestVWAPLevel(bLong, fActive_Level, oDP, fCushionSize, fTriggerDistance, fAnchorSize, _
                                         nAnchorLookback, nTriggerTime, nATRPeriod, bBreakOutSystem, _
                                         fARMLevel, nCurLevelStartRec, nCurLevelEndRec, anARMRec, _
                                         anSignalRec, afCushionValue, afAnchorValue, nCurARMVal, bReversalSystem) Then
                            ' anARMRec and anSignalRec are the same length after a True result, so
                            ' one index addresses both and also the two level arrays.
                            For nNumSignals = 0 To anARMRec.Length - 1
                                If bLong Then
                                    ' The signal is placed on the bar whose close crossed the
                                    ' trigger, at that bar's closing price.
                                    oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, anSignalRec(nNumSignals), oDP.Close(anSignalRec(nNumSignals)), enuPCDChartZone.enuChartZonePricePlot)
                                Else
                                    oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, anSignalRec(nNumSignals), oDP.Close(anSignalRec(nNumSignals)), enuPCDChartZone.enuChartZonePricePlot)
                                End If
                                ' The dashed line runs from the ARM record to the signal record at
                                ' the value held in afAnchorValue, which is the cushion level. The
                                ' solid line below spans the same records at the value in
                                ' afCushionValue, which is the trigger level.
                                If bPlot Then
                                    '** Anchor Line
                                    AddPlotLine(anARMRec(nNumSignals), anSignalRec(nNumSignals), _
                                                afAnchorValue(nNumSignals), afAnchor1X, _
                                                afAnchor1Y, anAnchor1_LineBox, anAnchor1_NumPoints, _
                                                anAnchor1_LineStyleIndex, anAnchor1_LineColor, _
                                                aeAnchor1_LineStyle, anAnchor1_LineWidth, _
                                                nAnchor1_Index, nLineColor, (ZenveLor.enuLineStyle.enuLineStyleDash), 1, anMaxLine)
                                    '** Cushion Line
                                    AddPlotLine(anARMRec(nNumSignals), anSignalRec(nNumSignals), _
                                                afCushionValue(nNumSignals), afCushionX, _
                                                afCushionY, anCushion_LineBox, anCushion_NumPoints, _
                                                anCushion_LineStyleIndex, anCushion_LineColor, _
                                                aeCushion_LineStyle, anCushion_LineWidth, _
                                                nCushion_Index, nLineColor, _
                                                (ZenveLor.enuLineStyle.enuLineStyleSolid), 1, anMaxLine)
                                End If
                            Next nNumSignals
                        End If
                        ' The ARM line is drawn for every segment, even when no signal was found,
                        ' because TestVWAPLevel sets nCurARMVal either way. It starts one record
                        ' before the segment so it joins the previous segment's line.
                        If bPlot Then
                            '** Line Near Trigger
                            AddPlotLine(nCurLevelStartRec - 1, nCurLevelEndRec, nCurARMVal, afActiveX, _
                                        afActiveY, anActive_LineBox, anActive_NumPoints, _
                                        anActive_LineStyleIndex, anActive_LineColor, aeActive_LineStyle, _
                                        anActive_LineWidth, nActive_Index, nLineColor, (ZenveLor.enuLineStyle.enuLineStyleDash), 1, anMaxLine)
                        End If

                        ' The record where the value changed starts the next segment, with the new
                        ' value as its level.
                        fActive_Level = afBandLevel(nRecIndex)
                        nCurLevelStartRec = nRecIndex
                    End If
                End If
            Next nRecIndex

            ' The last segment runs to the final element of the level array.
            nCurLevelEndRec = afBandLevel.Length - 1

            '** Last Active and Plotting Lines near VWAP
            If TestVWAPLevel(bLong, fActive_Level, oDP, fCushionSize, fTriggerDistance, fAnchorSize, _
                                             nAnchorLookback, nTriggerTime, nATRPeriod, bBreakOutSystem, _
                                             fARMLevel, nCurLevelStartRec, nCurLevelEndRec, anARMRec, _
                                             anSignalRec, afCushionValue, afAnchorValue, nCurARMVal, bReversalSystem) Then
                ' Handles the final segment in the same way as segments closed inside the loop.
                For nNumSignals = 0 To anARMRec.Length - 1
                    If bLong Then
                        oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, anSignalRec(nNumSignals), oDP.Close(anSignalRec(nNumSignals)), enuPCDChartZone.enuChartZonePricePlot)
                    Else
                        oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, anSignalRec(nNumSignals), oDP.Close(anSignalRec(nNumSignals)), enuPCDChartZone.enuChartZonePricePlot)
                    End If
                    If bPlot Then
                        '** Anchor Line
                        AddPlotLine(anARMRec(nNumSignals), anSignalRec(nNumSignals), _
                                    afAnchorValue(nNumSignals), afAnchor1X, _
                                    afAnchor1Y, anAnchor1_LineBox, anAnchor1_NumPoints, _
                                    anAnchor1_LineStyleIndex, anAnchor1_LineColor, _
                                    aeAnchor1_LineStyle, anAnchor1_LineWidth, _
                                    nAnchor1_Index, nLineColor, (ZenveLor.enuLineStyle.enuLineStyleDash), 1, anMaxLine)
                        '** Cushion Line
                        AddPlotLine(anARMRec(nNumSignals), anSignalRec(nNumSignals), _
                                    afCushionValue(nNumSignals), afCushionX, _
                                    afCushionY, anCushion_LineBox, anCushion_NumPoints, _
                                    anCushion_LineStyleIndex, anCushion_LineColor, _
                                    aeCushion_LineStyle, anCushion_LineWidth, _
                                    nCushion_Index, nLineColor, (ZenveLor.enuLineStyle.enuLineStyleSolid), 1, anMaxLine)
                    End If
                Next nNumSignals
            End If

            ' The final ARM line is always added here, so the ARM group holds at least one line
            ' when it is drawn.
            If bPlot Then
                '** Line Near Trigger
                AddPlotLine(nCurLevelStartRec - 1, nCurLevelEndRec, nCurARMVal, afActiveX, _
                            afActiveY, anActive_LineBox, anActive_NumPoints, _
                            anActive_LineStyleIndex, anActive_LineColor, aeActive_LineStyle, _
                            anActive_LineWidth, nActive_Index, nLineColor, (ZenveLor.enuLineStyle.enuLineStyleDash), 1, anMaxLine)

                ' The ARM group is drawn without a count check. The anchor and cushion groups
                ' below are drawn only if a signal added lines to them, because their arrays are
                ' still Nothing otherwise.
                oPlot.PlotPriceMultiPolyLine(afActiveX, afActiveY, anActive_LineBox, _
                                             anActive_NumPoints, anActive_LineStyleIndex, _
                                             nActive_Index, anActive_LineColor, aeActive_LineStyle, _
                                             anActive_LineWidth)

                '** PLOT
                If nAnchor1_Index > 0 Then
                    ' The anchor group keeps its own box, style, colour and width
                    ' arrays, and its own points and count.
                    oPlot.PlotPriceMultiPolyLine(afAnchor1X, afAnchor1Y, anAnchor1_LineBox, _
                                                 anAnchor1_NumPoints, anAnchor1_LineStyleIndex, _
                                                 nAnchor1_Index, anAnchor1_LineColor, aeAnchor1_LineStyle, _
                                                 anAnchor1_LineWidth)
                End If
                If nCushion_Index > 0 Then
                    oPlot.PlotPriceMultiPolyLine(afCushionX, afCushionY, anCushion_LineBox, _
                                                 anCushion_NumPoints, anCushion_LineStyleIndex, _
                                                 nCushion_Index, anCushion_LineColor, aeCushion_LineStyle, _
                                                 anCushion_LineWidth)
                End If
            End If


        Catch oExcept As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & _
                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace)
        End Try


    End Sub

    ''' <summary>
    ''' Looks for all signals inside one level segment, from nStartRec to nEndRec. It returns True
    ''' with four parallel arrays trimmed to the signal count, or False if none were found.
    ''' fARMValue is always set, to the ARM level of the last record scanned. Because the ATR is
    ''' read once at the segment start, that value is the same for every record in the segment.
    ''' </summary>
    Friend Function TestVWAPLevel(ByVal bLong As Boolean, _
                           ByVal fVWAPLevel As Single, _
                           ByVal oDP As ZenveLor.CNSDPBase, _
                           ByVal fCushionSize As Single, _
                           ByVal fTriggerDistance As Single, _
                           ByVal fAnchorSize As Single, _
                           ByVal nAnchorLookback As Integer, _
                           ByVal nTriggerTime As Integer, _
                           ByVal nATRPeriod As Integer, _
                           ByVal bBreakOutSystem As Boolean, _
                           ByVal fARMLevel As Single, _
                           ByVal nStartRec As Integer, _
                           ByVal nEndRec As Integer, _
                           ByRef anARMRec() As Integer, _
                           ByRef anSignalRec() As Integer, _
                           ByRef afTrigger() As Single, _
                           ByRef afCushionValue() As Single, _
                           ByRef fARMValue As Single, _
                           ByVal bReversalSystem As Boolean) As Boolean

        ' Each call starts with fresh 11-element arrays, so results from an earlier segment never
        ' carry over. The caller only reads them after a True result.
        ReDim anARMRec(10)
        ReDim anSignalRec(10)
        ReDim afTrigger(10)
        ReDim afCushionValue(10)

        '*******************************************************************************************************************
        '** [Direction] Breach (Trigger Anchor Filter) VWAP Pivot
        '** Breach may be made on the same bar or before the signal.
        '*******************************************************************************************************************
        '** Look Back
        '*******************************************************************************************************************


        Dim bFoundARM As Boolean
        Dim fAnchor As Single
        Dim fATR_ARM, fCushion_Level, fTriggerLevel As Single
        ' The ATR at the segment's first record scales the ARM distance for the whole segment. The
        ' cushion, trigger and anchor use the ATR at each ARM record instead.
        Dim fATR As Single = oDP.ATREx(nStartRec, nATRPeriod)
        Dim nARM_Index, nSignalIndex As Integer
        Dim nNumSignals As Integer = 0

        ' Both this loop and IsPriceAcrossTrigger stay within the segment, so a signal is only
        ' found on records where the level holds.
        For nARM_Index = nStartRec To nEndRec
            '** Check for Valid Breach
            If bLong Then
                ' In pullback mode a long's ARM sits above the level. For example, level 100, ATR
                ' 2 and ARM Level 0.5 give 101. In breakout mode the sign flips and it sits at 99,
                ' below the level.
                fARMValue = fVWAPLevel + fARMLevel * fATR * CInt(IIf(bBreakOutSystem, -1, 1))
                If bBreakOutSystem Then
                    ' A breakout long arms when the high moves from at or below the ARM to above
                    ' it. The first record of the segment never arms, because it has no prior bar
                    ' inside the segment.
                    bFoundARM = (nARM_Index > nStartRec AndAlso oDP.High(nARM_Index) - fARMValue > 0 AndAlso oDP.High(nARM_Index - 1) <= fARMValue)
                Else
                    ' A pullback long arms on the first bar whose low drops below the ARM while
                    ' the prior low was at or above it. With the ARM at 101, a prior low of 101.5
                    ' and a current low of 100.8 arm it.
                    bFoundARM = (nARM_Index > nStartRec AndAlso oDP.Low(nARM_Index) - fARMValue < 0 AndAlso oDP.Low(nARM_Index - 1) >= fARMValue)
                End If
            Else
                ' Mirrors the long case. A pullback short's ARM is below the level (99 in the
                ' example above) and arms when the high crosses up through it.
                fARMValue = fVWAPLevel - fARMLevel * fATR * CInt(IIf(bBreakOutSystem, -1, 1))
                If bBreakOutSystem Then
                    bFoundARM = (nARM_Index > nStartRec AndAlso oDP.Low(nARM_Index) - fARMValue < 0 AndAlso oDP.Low(nARM_Index - 1) >= fARMValue)
                Else
                    bFoundARM = (nARM_Index > nStartRec AndAlso oDP.High(nARM_Index) - fARMValue > 0 AndAlso oDP.High(nARM_Index - 1) <= fARMValue)
                End If
            End If

            '** Test for a Valid Bounce
            If bFoundARM Then
                '*******************************************************************************************************************
                '** At-Risk-Marker has been penetrated - Look for Confirmation...
                '** 1) Anchor
                '** 2) Trigger
                '*******************************************************************************************************************
                If IsValidPenetration(bLong, oDP, nStartRec, nARM_Index, nAnchorLookback, fARMValue, bReversalSystem) Then

                    ' Continuing the example with an ATR of 2 at the ARM bar: Cushion 1 gives a
                    ' long cushion of 98, Trigger Distance 0.5 gives a trigger of 101, and Anchor
                    ' Size 1.5 gives an anchor of 103. Shorts mirror these around the level.
                    fATR_ARM = oDP.ATREx(nARM_Index, nATRPeriod)
                    '** Calculate Cushion (stop) Level, VWAP Trigger Level and Anchor Level
                    fCushion_Level = fVWAPLevel - fCushionSize * fATR_ARM * CInt(IIf(bLong, 1, -1))
                    fTriggerLevel = fVWAPLevel + fTriggerDistance * fATR_ARM * CInt(IIf(bLong, 1, -1))
                    ' In pullback mode the anchor lies on the far side of the level from the
                    ' cushion, which is above it for a long. In breakout mode it lies on the
                    ' cushion side.
                    fAnchor = fVWAPLevel + fAnchorSize * fATR_ARM * CInt(IIf(bLong, 1, -1)) * CInt(IIf(bBreakOutSystem, -1, 1))
                    '** Find Signal Record
                    If IsValidAnchor(bLong, fAnchor, oDP, nAnchorLookback, nStartRec, nARM_Index, bBreakOutSystem) AndAlso _
                       IsPriceAcrossTrigger(bLong, fTriggerLevel, oDP, fCushion_Level, nTriggerTime, nARM_Index, nEndRec, bBreakOutSystem, nSignalIndex) Then

                        ' The trigger level, not the anchor, is stored in the third array, and the
                        ' cushion level in the fourth.
                        anSignalRec(nNumSignals) = nSignalIndex
                        anARMRec(nNumSignals) = nARM_Index
                        afTrigger(nNumSignals) = fTriggerLevel
                        afCushionValue(nNumSignals) = fCushion_Level
                        nNumSignals += 1

                        ' When every slot is used, each array grows by 11 slots. For example, the
                        ' 11th signal fills slots 0 to 10 and the arrays grow to upper bound 21.
                        If nNumSignals = anARMRec.Length Then
                            ReDim Preserve anARMRec(nNumSignals + 10)
                            ReDim Preserve anSignalRec(nNumSignals + 10)
                            ReDim Preserve afTrigger(nNumSignals + 10)
                            ReDim Preserve afCushionValue(nNumSignals + 10)
                        End If

                        ' Setting the loop variable to the signal record makes Next resume one
                        ' record after it, so no new ARM is looked for between an ARM and its
                        ' signal.
                        nARM_Index = nSignalIndex
                    End If
                End If
            End If

        Next nARM_Index

        ' Trimming makes each array's Length equal the signal count, which the caller relies on
        ' when it loops to anARMRec.Length - 1.
        If nNumSignals = 0 Then
            Return False
        Else
            ReDim Preserve anARMRec(nNumSignals - 1)
            ReDim Preserve anSignalRec(nNumSignals - 1)
            ReDim Preserve afTrigger(nNumSignals - 1)
            ReDim Preserve afCushionValue(nNumSignals - 1)
        End If

        Return True

    End Function

    ''' <summary>
    ''' When bReversalSystem is set, rejects an ARM crossing if price had already passed the ARM
    ''' level within the lookback before it. CreateSignals and CreatePlot pass False, so for them
    ''' this returns True at once.
    ''' </summary>
    Private Function IsValidPenetration(ByVal bLong As Boolean, _
                                        ByVal [oDP] As ZenveLor.CNSDPBase, _
                                        ByVal nStartRec As Integer, _
                                        ByVal nCurRec As Integer, _
                                        ByVal nLookBack As Integer, _
                                        ByVal fARMValue As Single, _
                                        ByVal bReversalSystem As Boolean) As Boolean

        If Not bReversalSystem Then Return True
        ' The window covers at most nLookBack records before the ARM record and never starts
        ' before the segment. For example, with an ARM at 40, a lookback of 5 and a segment start
        ' of 30, records 35 to 39 are checked.
        If nCurRec - nLookBack > nStartRec Then nStartRec = nCurRec - nLookBack
        Dim nRecIndex As Integer

        If bLong Then

            '*************************************************************************
            '** IF ANY PRICES PENETRATED VWAP PRIOR TO ARM, RETURN INVALID PENETRATION
            '*************************************************************************
            For nRecIndex = nStartRec To nCurRec - 1
                ' For a long, any earlier low under the ARM level invalidates the crossing.
                If oDP.Low(nRecIndex) - fARMValue < 0 Then
                    Return False
                End If
            Next nRecIndex
        Else

            '*************************************************************************
            '** IF ANY PRICES PENETRATED VWAP PRIOR TO ARM, RETURN INVALID PENETRATION
            '*************************************************************************
            For nRecIndex = nStartRec To nCurRec - 1
                ' For a short, any earlier high over the ARM level invalidates the crossing.
                If oDP.High(nRecIndex) - fARMValue > 0 Then
                    Return False
                End If
            Next nRecIndex

        End If

        '*************************************************************************
        '** RETURN WE HAVE A VALID PENETRATION
        '*************************************************************************
        Return True

    End Function

    '**************************************************************************************************************
    '** ANCHOR VALUE
    '***************************************************************************************************************
    '** Find the most extreme price in the
    '** Lookback Period from the ARM Record
    '***************************************************************************************************************

    Friend Function IsValidAnchor(ByVal bLong As Boolean, _
                                  ByVal fAnchor As Single, _
                                  ByVal oDP As ZenveLor.CNSDPBase, _
                                  ByVal nAnchorLookback As Integer, _
                                  ByVal nStartRec As Integer, _
                                  ByVal nCurRec As Integer, _
                                  ByVal bBreakOutSystem As Boolean) As Boolean

        ' Checks that price reached the anchor within the lookback records before the ARM record,
        ' using the same window rule as IsValidPenetration. TestVWAPLevel only calls this for ARM
        ' records after the segment start, so the window holds at least one record.
        Dim fHLPrice As Single
        Dim nRecIndex As Integer

        If nCurRec - nAnchorLookback > nStartRec Then nStartRec = nCurRec - nAnchorLookback
        ' In breakout mode a long takes the lowest low, starting from Single.MaxValue. A short
        ' takes the highest high, starting from the default of 0.
        If bBreakOutSystem Then
            If bLong Then
                fHLPrice = Single.MaxValue
            End If
            For nRecIndex = nStartRec To nCurRec - 1
                If bLong Then
                    If fHLPrice > oDP.Low(nRecIndex) Then fHLPrice = oDP.Low(nRecIndex)
                Else
                    If fHLPrice < oDP.High(nRecIndex) Then fHLPrice = oDP.High(nRecIndex)
                End If
            Next nRecIndex
            ' A breakout long needs a low at or under the anchor, which lies below the level. A
            ' breakout short needs a high at or over the anchor.
            Return (Not bLong AndAlso fHLPrice >= fAnchor) OrElse (bLong AndAlso fHLPrice <= fAnchor)
        Else
            ' In pullback mode the roles swap. A long takes the highest high from 0, and a short
            ' takes the lowest low from Single.MaxValue.
            If Not bLong Then
                fHLPrice = Single.MaxValue
            End If
            For nRecIndex = nStartRec To nCurRec - 1
                If Not bLong Then
                    If fHLPrice > oDP.Low(nRecIndex) Then fHLPrice = oDP.Low(nRecIndex)
                Else
                    If fHLPrice < oDP.High(nRecIndex) Then fHLPrice = oDP.High(nRecIndex)
                End If
            Next nRecIndex
            ' A pullback long passes when some high in the window reached the anchor above the
            ' level. With the anchor at 103, a high of 103.2 passes and a top of 102.9 fails.
            Return (bLong AndAlso fHLPrice >= fAnchor) OrElse (Not bLong AndAlso fHLPrice <= fAnchor)
        End If

    End Function

    ''' <summary>
    ''' Scans forward from the ARM record for the first bar that closes past the trigger, and
    ''' returns that record in nSignalRec. The scan stops and returns False if price breaches the
    ''' cushion first.
    ''' </summary>
    Friend Function IsPriceAcrossTrigger(ByVal bLong As Boolean, _
                                         ByVal fTrigger As Single, _
                                         ByVal [oDP] As ZenveLor.CNSDPBase, _
                                         ByVal fcushionValue As Single, _
                                         ByVal nTriggerTime As Integer, _
                                         ByVal nCurRec As Integer, _
                                         ByVal nEndRec As Integer, _
                                         ByVal bBreakOutSystem As Boolean, _
                                         ByRef nSignalRec As Integer) As Boolean

        ' The scan covers at most nTriggerTime records after the ARM record and never goes past
        ' the segment end. An ARM at 40 with Trigger Time 5 scans records 40 to 45, or 40 to 42 if
        ' the segment ends at 42.
        If nCurRec + nTriggerTime < nEndRec Then nEndRec = nCurRec + nTriggerTime
        Dim nRecIndex As Integer

        ' The ARM bar itself can be the signal bar.
        For nRecIndex = nCurRec To nEndRec
            If bLong Then
                ' The cushion is checked before the close, so a bar that both dips under the
                ' cushion and closes above the trigger gives no signal.
                If oDP.Low(nRecIndex) - fcushionValue < 0 Then Exit For
                If oDP.Close(nRecIndex) > fTrigger Then
                    nSignalRec = nRecIndex
                    Return True
                End If
            Else
                ' For a short, a high above the cushion ends the scan, and a close under the
                ' trigger gives the signal.
                If oDP.High(nRecIndex) - fcushionValue > 0 Then Exit For
                If oDP.Close(nRecIndex) < fTrigger Then
                    nSignalRec = nRecIndex
                    Return True
                End If
            End If
        Next nRecIndex

        ' Reached when the window ends without a close past the trigger, or when the cushion was
        ' breached. nSignalRec is left unchanged.
        Return False

    End Function

    ''' <summary>
    ''' Adds one horizontal line from record nStartRec to nEndRec at fValue to a line group made of
    ''' parallel arrays. All arrays are passed ByRef so that allocation here is seen by the caller.
    ''' nLineIndex is both the number of lines held and the next free row, and it never goes above
    ''' nNumLevels.
    ''' </summary>
    Public Sub AddPlotLine(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal fValue As Single, _
                           ByRef afX(,) As Single, ByRef afY(,) As Single, _
                           ByRef anBox() As Integer, ByRef anNumPoints() As Integer, _
                           ByRef anStyleIndex() As Short, ByRef anLineColor() As Integer, _
                           ByRef anLineStyle() As ZenveLor.enuLineStyle, ByRef anLineWidth() As Short, _
                           ByRef nLineIndex As Integer, ByVal nLineColor As Integer, _
                           ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short, _
                           ByVal nNumLevels As Integer)

        Dim sStackTrace As String = String.Empty

        '*******************************************************************************************************************
        '** INITIALIZE ALL LINE PLOT ARRAYS
        '*******************************************************************************************************************

        Try

            ' A zero count means the group has never been used. Its arrays are sized to nNumLevels
            ' rows, and X and Y get two columns for the start and end points.
            If nLineIndex = 0 Then
                ReDim afX(nNumLevels - 1, 1)
                ReDim afY(nNumLevels - 1, 1)
                ReDim anBox(nNumLevels - 1)
                ReDim anNumPoints(nNumLevels - 1)
                ReDim anStyleIndex(nNumLevels - 1)
                ReDim anLineColor(nNumLevels - 1)
                ReDim anLineStyle(nNumLevels - 1)
                ReDim anLineWidth(nNumLevels - 1)
            End If

            Dim nNDX, nLastNDX As Integer

            ' Once nLineIndex reaches nNumLevels, every new line shifts the X and Y rows down
            ' one and overwrites the last row, dropping the oldest line. The attribute arrays are
            ' not shifted.
            If nLineIndex >= nNumLevels Then
                ' With a full group of 100, rows 1 to 99 move to rows 0 to 98, and the new line
                ' goes into row 99.
                nLastNDX = nNumLevels - 1
                For nNDX = 1 To nLastNDX
                    '-----------------------------------------------------
                    'Shift the trailing line points down one
                    '-----------------------------------------------------
                    afX(nNDX - 1, 0) = afX(nNDX, 0)
                    afX(nNDX - 1, 1) = afX(nNDX, 1)
                    afY(nNDX - 1, 0) = afY(nNDX, 0)
                    afY(nNDX - 1, 1) = afY(nNDX, 1)
                Next nNDX
            Else
                ' While there is still room, the new line goes in the first free row.
                nLastNDX = nLineIndex
            End If

            ' Happens only when nNumLevels is zero or less. In that case there is no row to write,
            ' and the call adds nothing.
            If nLastNDX < 0 Then Exit Sub

            ' X holds record numbers and both Y points use the same value, so each entry draws as
            ' a flat segment.
            afX(nLastNDX, 0) = nStartRec
            afX(nLastNDX, 1) = nEndRec
            afY(nLastNDX, 0) = fValue
            afY(nLastNDX, 1) = fValue

            If Not anBox Is Nothing Then anBox(nLastNDX) = 0
            ' Each line has exactly two points.
            anNumPoints(nLastNDX) = 2
            ' Each row's style index is its own row number.
            If Not anStyleIndex Is Nothing Then anStyleIndex(nLastNDX) = CShort(nLastNDX)
            If Not anLineColor Is Nothing Then anLineColor(nLastNDX) = nLineColor
            If Not anLineStyle Is Nothing Then anLineStyle(nLastNDX) = nLineStyle
            If Not anLineWidth Is Nothing Then anLineWidth(nLastNDX) = nLineWidth

            ' The count stops growing once the group is full, so later calls keep taking the
            ' shifting path above.
            If nLineIndex <= nNumLevels - 1 Then nLineIndex += 1

        Catch oExcept As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & _
                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace)
        End Try


    End Sub

End Class
