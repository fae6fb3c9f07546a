Option Strict Off
Option Explicit On

Imports ZenveLor
Imports VTProcess110
Imports VelnoMex
Imports VTVotingEngine110
Imports VTEditor110
Imports VTUIControls110
Imports VTGraphs110
Imports VTIndicators110
Imports VTIndi110

Imports VTExchangeMgr110
Imports VTPatternEngine110
Imports System.Drawing
#If LINUX Then
#End If

Partial Public Class CChart
    Implements IGalmeLia, IOTGraph, IOTDataNotify, IOTAnalyzeNotify, IOTPicture, IOTGraphManager, IOTGraphNotify, IDisposable

    ''' <summary>
    ''' Deletes a graph in delete mode. When no graph is active, the click first selects one. Once a
    ''' valid active graph exists, DeleteGraph runs whatever MouseDown returns.
    ''' </summary>
    Private Function HandleDeleteGraph(ByVal nChartArea As enuChartArea, ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByRef tgScale As tScale) As Boolean
        If IsDeleteGraph() = False Then
            'Not processing delete key.
            HandleDeleteGraph = False
            Exit Function
        End If

        Dim btag As Boolean
        btag = False

        'If it is not in delete mode, select the graph to delete it.
        'If it is in delete mode, the graph should be already selected 
        'by a previous click.
        If (moActiveGraph Is Nothing) Then
            btag = HandleSelectGraph(nChartArea, nButton, nShift, fX, fY, tgScale)
        End If

        'No graph selected, can't proceed with delete.

        If (moActiveGraph Is Nothing) Then
            HandleDeleteGraph = False
            Exit Function
        ElseIf ((IsValidGraph(moActiveGraph)) = False) Then
            HandleDeleteGraph = False
            Exit Function
        End If

        ' With a valid active graph the click counts as handled, unless the reselection below
        ' returns False.
        btag = True

        'Run mouse down with graph selected. If deleted flag is set, we need
        'to process graph manager activate here.

        'Since the graph will delete itself after returning from MouseDown,
        'get the scale info beforehand.

        mlGraphScale = moActiveGraph.GraphScale

        ' If the active graph does not take the click, another graph is selected from it, and that
        ' result is returned. DeleteGraph still runs afterward.
        If (moActiveGraph.MouseDown(nButton, nShift, fX, fY, tgScale.fOriginX, tgScale.fOriginY, tgScale.fWidth, tgScale.fHeight) = False) Then
            btag = HandleSelectGraph(nChartArea, nButton, nShift, fX, fY, tgScale)
        End If

        DeleteGraph()

        HandleDeleteGraph = btag


    End Function

    Private Function IsGraphSelectableInArea(ByVal nChartArea As enuChartArea) As Boolean


        Select Case nChartArea
            Case enuChartArea.enuChartAreaPrice, enuChartArea.enuChartAreaVolume
                IsGraphSelectableInArea = True
            ' The range matches every enum value between Pane1 and Pane16.
            Case enuChartArea.enuChartAreaPane1 To enuChartArea.enuChartAreaPane16
                IsGraphSelectableInArea = True
            Case Else
                IsGraphSelectableInArea = False
        End Select

    End Function

    ''' <summary>
    ''' Deactivates any active graph, then activates the first graph in mcolGraphs whose MouseDown
    ''' accepts the click. Returns True if a graph was deactivated or activated, and False after a
    ''' logged exception.
    ''' </summary>
    Private Function HandleSelectGraph(ByVal nChartArea As enuChartArea, ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByRef tgScale As tScale) As Boolean

        Dim sCallStack As String = String.Empty

        Try

            'Check to see if option to scale left is set.
            'Don't allow graph select for left scale.
            If (nChartArea = TIIf(mbScaleAtLeft, 52, 2)) Then
                HandleSelectGraph = False
                Exit Function
            End If


            Dim bFound As Boolean = False

            'If something is already activated deactivate it. 
            'We will activate a different one. We dont want to have two activated.
            If ((moActiveGraph Is Nothing) = False) Then
                GraphDeActivate()
                ' Clearing an earlier selection counts as handled even when no graph is hit below.
                bFound = True
            End If

            For Each oGraph As IOTGraph In mcolGraphs
                If oGraph.Type = 6 Then GoTo continue_for
                ' mlGraphScale is set before each graph's MouseDown, so it ends holding the scale
                ' of the last graph tested. In areas other than price, volume and panes, no
                ' graph's MouseDown is called.
                If IsValidGraph(oGraph) = True Then
                    'Get graph Scale Region Name
                    mlGraphScale = oGraph.GraphScale()

                    'If there is only one graph selectable in an Area, many graphs
                    'may have to adjust themselves. We need to select a selectable graph in the area
                    'not just the one. If the graph overlaps the selection will fall through and select another one
                    If ((IsGraphSelectableInArea(nChartArea) = True) AndAlso (oGraph.MouseDown(nButton, nShift, fX, fY, tgScale.fOriginX, tgScale.fOriginY, tgScale.fWidth, tgScale.fHeight) = True)) Then
                        'we clicked the graph
                        GraphActivate(oGraph)
                        bFound = True
                        Exit For
                    End If
                End If
continue_for:
            Next

            HandleSelectGraph = bFound


        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sCallStack)
            ' Err is read first in the handler, before LogError runs.
            Dim exceptionNumber As Int32 = Err.Number
            Dim exceptionDescription As String = Err.Description

            LogError(ex, exceptionNumber, exceptionDescription, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCallStack, True)
        End Try

    End Function
    ''' <summary>
    ''' Starts placing a new graph only for a valid active graph that is not yet in mcolGraphs, and
    ''' only on a left button press.
    ''' </summary>
    Private Function HandleNewGraph(ByVal nChartArea As enuChartArea, ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByRef tgScale As tScale) As Boolean
        Dim bFound As Boolean = False

        'Check the Active graph to see if user is starting a new graph
        If (moActiveGraph Is Nothing) Then
            Return False
        ElseIf ((IsValidGraph(moActiveGraph)) = False) Then
            Return False
        ElseIf (IsLeftMouseDown(nButton) = False) Then
            Return False
        End If

        'Is the graph alresdy plotted?
        If (mcolGraphs.Contains(moActiveGraph)) Then
            Return False
        End If

        'Is the pane already something on it

        If (nChartArea >= enuChartArea.enuChartAreaPane1 And nChartArea <= enuChartArea.enuChartAreaPane16) Then
            ' A pane holding more than one plot takes no new graph.
            If IsMultiPlotsInChartArea(CType(nChartArea, enuPCDChartZone)) = True Then
                Return False
            End If
        End If

        'Assume the start area is the graph area.  If this is a graph in
        'the price chart, but area indicator is closed, the area is actually
        'the price scale area.  Even if this graph is really in charteAreaPrice
        'or an indicator area chartArea<n>.

        If nChartArea = enuChartArea.enuChartAreaPrice Or nChartArea = enuChartArea.enuChartAreaVolume Or (nChartArea >= enuChartArea.enuChartAreaPane1 And nChartArea <= enuChartArea.enuChartAreaPane16) Then
            moActiveGraph.GraphScale = nChartArea

        Else
            ' kill the graph. 
            moActiveGraph.Terminate()
            GraphDeActivate()
            ' A click outside price, volume and panes discards the pending graph and returns True,
            ' so the click counts as consumed.
            Return True
        End If

        'Get the scale Region that the graph should process in.
        mlGraphScale = CType(moActiveGraph.GraphScale, enuChartArea)

        'Kick the mouse down into the graph.  If it is a line, this will set
        'the start point.
        If (moActiveGraph.MouseDown(nButton, nShift, fX, fY, tgScale.fOriginX, tgScale.fOriginY, tgScale.fWidth, tgScale.fHeight)) Then

            'Active graph processed a 'mouse down'.
            bFound = True

            ' Recorded only when the graph accepted the mouse down.
            mnChartAreaDragStart = nChartArea
            mbAddNewGraphStart = True
        End If

        Return bFound
    End Function

    ''' <summary>
    ''' Selects the first plot in mcolPlots whose area matches the click and whose MouseHandled
    ''' accepts it. Other plots' Selected flags are not cleared here, and pattern plots are skipped.
    ''' </summary>
    Private Function HandleSelectPlot(ByVal nChartArea As enuChartArea, ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByRef tgScale As tScale) As Boolean

        Dim sCallstack As String = String.Empty

        Try

            'Check to see if option to scale left is set.
            'Don't allow plot select for left scale.
            If (nChartArea = TIIf(mbScaleAtLeft, 52, 2)) Then
                HandleSelectPlot = False
                Exit Function
            End If


            'Loop thru the plots
            For Each oPlot As IOTSystemPlotEx In mcolPlots

                'ignore the plots that don't respond to mouse events
                If oPlot.PlotType = enuPlotType.enuPlotTypePatterns Then GoTo continue_for

                If ((oPlot.PlotArea = nChartArea) AndAlso oPlot.MouseHandled(fX, fY, tgScale.fOriginX, tgScale.fOriginY, tgScale.fWidth, tgScale.fHeight)) Then
                    oPlot.Selected = True
                    HandleSelectPlot = True
                    Exit Function
                End If
continue_for:
            Next


            HandleSelectPlot = False

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sCallstack)
            Dim exceptionNumber As Int32 = Err.Number
            Dim exceptionDescription As String = Err.Description

            LogError(ex, exceptionNumber, exceptionDescription, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCallstack, True)
        End Try

    End Function
    Private Function IsInDatesArea(ByVal fX As Single, ByVal fY As Single) As Boolean
        If WithinArea(enuChartArea.enuChartAreaDates, fX, fY, True) Then
            IsInDatesArea = True
        Else
            IsInDatesArea = False
        End If
    End Function
    Private Function IsInPriceScaleArea(ByVal fX As Single, ByVal fY As Single) As Boolean
        If WithinArea(enuChartArea.enuChartAreaPriceScale, fX, fY, True) Then
            IsInPriceScaleArea = True
        Else
            IsInPriceScaleArea = False
        End If
    End Function

    Private Sub ProcessCrossHairsMouseMove(ByVal fX As Single, ByVal fY As Single)

        'Get current mouse position and save.
        'If in hold mode, don't mess with NewX and NewY.
        'These will be replaced on mouse move with saved value.
        If (mnCrosshairsState <> enuCrosshairsStates.enuCrosshairsHold) Then
            mfCrosshairsX = fX
            mfCrosshairsY = fY
            'Don't allow y setting below the bottom of the price graph.
            'Solid pixel check.
            If (mfCrosshairsY < matScales(1).tDevScale.fOriginY + matScales(1).tDevScale.fHeight) Then
                mfCrosshairsY = matScales(1).tDevScale.fOriginY + matScales(1).tDevScale.fHeight + mfOnePixelSizeY
            End If
        End If


        If (mbCrosshairs) Then
            Dim nDataValuesWinPos As enuDataValuesWinPos
            nDataValuesWinPos = mnUseDataValuesWinPos


            ' The window is placed from the raw mouse point, so in hold mode it follows the mouse
            ' while the crosshair stays put.
            SetDataValuesWinPosition(fX, fY)

            moPicture.SetCrossHairs(True, CType(mfCrosshairsX, Integer))
            moPicture.Refresh()

            Dim dTempDate As Date
            Dim nRec As Integer
            Dim fOpen As Single
            Dim fClose As Single

            ' The record lookup uses the stored crosshair point, not the mouse point.
            GetCurrentRecordHighlightedTBO(mbLogScale, mfCrosshairsX, mfCrosshairsY, nRec, fClose, fOpen)

            ' A record outside 0 to NumRec - 1 leaves the data window and trade scope unchanged.
            If nRec >= 0 AndAlso nRec < moDP.NumRec Then
                dTempDate = moDP.Date(nRec)
                goOTProcessCallback.SetDataValuesWindow(Me, dTempDate)

                'Need to call DrawTradeScope to display the historical price corresponding to the trade scope Y Position
                If goSecurity.AuthorizedTradeScope2 AndAlso moTemplate.TradeScopePlotHistorical Then
                    DrawTradeScope(moTemplate.TradeScope, moTemplate.SymbolTradeScope, moTemplate.TradeScopeLowColor, moTemplate.TradeScopeMiddleColor, moTemplate.TradeScopeHighColor, moTemplate.TradeScopeLowColorValue, moTemplate.TradeScopeMiddleColorValue, moTemplate.TradeScopeHighColorValue, nRec)
                End If
            End If
        End If

    End Sub

    Private Function GetScaleUnderMousePointer(ByVal fX As Single, ByVal fY As Single) As tScale

        Dim enuArea As enuChartArea

        ' While the button is down, the scale of the area where the click began is returned, not
        ' the area under the pointer.
        If (mbMouseDown) Then
            'Because we snap to the mouse screen during a drag, the fx and 
            'fy values may be outside of the current mouse click area.  For this
            'reason, we need to snap to the last valid fx and fy for the click area.
            ValidateCoordinates(mnMouseClickArea, fX, fY)
            GetScaleUnderMousePointer = matScales(mnMouseClickArea).tDevScale
        Else
            enuArea = AreaFromPoint(fX, fY)

            ValidateCoordinates(enuArea, fX, fY)
            GetScaleUnderMousePointer = matScales(enuArea).tDevScale
        End If


    End Function

    ''' <summary>
    ''' Moves a plot to a price, volume or pane area by terminating it and plotting it again there.
    ''' It then re-sorts panes, resizes plots and saves the layout to the template.
    ''' </summary>
    Private Sub MovePlot(ByVal oSystemPlot As IOTSystemPlotEx, ByVal nChartArea As enuChartArea)

        'Dont move a plot to the area it currently occupies
        If (oSystemPlot.PlotArea = nChartArea) Then Exit Sub

        'Dont toggle a plot which is a fill AddIn
        If (oSystemPlot.PlotType = enuPlotType.enuPlotTypeStops) Then Exit Sub
        If (oSystemPlot.PlotType = enuPlotType.enuPlotTypePatterns) Then Exit Sub
        If (oSystemPlot.PlotType = enuPlotType.enuPlotTypeTradePlans) Then Exit Sub

        'Toggle only applies to indicators and systems 
        If (nChartArea >= enuChartArea.enuChartAreaPane1 And nChartArea <= enuChartArea.enuChartAreaPane16 Or nChartArea = enuChartArea.enuChartAreaPrice Or nChartArea = enuChartArea.enuChartAreaVolume) = 0 Then Exit Sub

        'if chart area is a pane, we need determine if the pane already has a graph on it
        If (IsGraphInChartArea(nChartArea)) Then
            ' When the target already holds a graph, ProcessAddPlotWhenGraphExists decides whether
            ' the move goes ahead.
            If (ProcessAddPlotWhenGraphExists(nChartArea) = False) Then
                Exit Sub
            End If
        End If


        'Keep selected state
        Dim bSelected As Boolean
        ' Selection is saved because the plot is terminated and replotted below; it is restored
        ' after replotting.
        bSelected = oSystemPlot.Selected

        'Get rid of the old plot
        oSystemPlot.Terminate(True)

        'Make area available
        ReleasePlotArea(oSystemPlot.PlotArea)

        ' The old area was released above while PlotArea still held it, so that step must stay
        ' before the reassignment. Only pane targets count toward nNumPlots; price and volume do
        ' not.
        If (nChartArea >= enuChartArea.enuChartAreaPane1 And nChartArea <= enuChartArea.enuChartAreaPane16) Then
            matPlotInfo(nChartArea).nNumPlots += 1
        End If

        'Set the plot Info
        oSystemPlot.PlotArea = CType(nChartArea, enuPCDChartZone)

        'Something has been modified.
        SetDirty("ToggleChartArea")

        'Plot the plot
        PlotPlotObject(oSystemPlot)

        'Restore selected state
        oSystemPlot.Selected = bSelected

        PanesResort()

        'Adjust Plot Sizes of all plots in left overs.
        FixFullPlotSize(mfTotalUsableHeight)

        'Made the call to save plots to template
        SavePlotsToTemplate()

        UpdateTemplateWithPaneHeights(True)
    End Sub

    ''' <summary>
    ''' Only stores the pattern; the next pattern plot in PlotPlotObject uses it when the key is not
    ''' empty. Errors here are logged with False, unlike the mouse handlers.
    ''' </summary>
    Public Sub PlotSpecificPattern(ByVal dPatterStartDate As Date, ByVal dPatternBreakDate As Date, ByVal sPatterName As String, ByVal sPatternKey As String)
        Dim sCallstack As String = String.Empty

        Try

            'Drill down
            mdPatterStartDate = dPatterStartDate
            mdPatternBreakDate = dPatternBreakDate
            msPatterName = sPatterName
            msPatternKey = sPatternKey


        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sCallstack)
            Dim exceptionNumber As Int32 = Err.Number
            Dim exceptionDescription As String = Err.Description

            LogError(ex, exceptionNumber, exceptionDescription, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCallstack, False)
        End Try
    End Sub

    '-----------------------------------------------------------
    ' PlotPlotObject
    '-----------------------------------------------------------

    Private Sub PlotPlotObject(ByVal oSystemPlot As IOTSystemPlotEx)

        Dim fY() As Single
        Dim fOpens() As Single
        Dim bSnapOpens As Boolean
        Dim oSymbol As INSSymbol
        Dim oVoteSignals As INSVotingSignals
        Dim nItemsArray As Integer()
        Dim tAnalyzeSettings As TypeAnalyzeSettings
        Dim oEx As Exception

        Try

            ' The pattern case reads moDP.Date(moDP.NumRec - 1), which needs at least one record.
            If (moDP Is Nothing) Then Return

            'protect client from no DP records, indicator would abort
            If (moDP.NumRec = 0) Then Return


            Dim fValuesHighestYValue As SortedList(Of Single, Single())
            Dim fonAveValue As Single

            Dim fHeatmapSec As Single()

            Dim fHeatmapVal As Single
            Dim fHeatmapAveVal As Single
            Dim fHeatmapHighVal As Single
            Dim HeatNumHeatmaps As Integer
            Dim HeatmapValLoopCounter As Integer
            Dim nHeatmapAveRed As Integer
            Dim nHeatmapAveGreen As Integer
            Dim nHeatmapAveBlue As Integer
            Dim nHeatmapColor As Color
            Dim nHeatmapColor2 As Color
            Dim nHeatmapColor3 As Color
            Dim nHeatmapARGB As Integer

            Dim oDP As CNSDPBase

            Dim oIndicator As CIndicatorBase
            Dim oIndicatorLib As CIndicatorLib
            Dim oMeasure As CMeasurementBase
            Dim oSignals As CSignalsBase
            Dim oSystem As CSystemBase
            Dim nItems As Integer
            Dim nCurrentBar As Integer
            Dim nCurrentValue As Integer
            Dim pArrFullHeat() As Integer
            Dim pArrFullScale As Single() ' ver 3.0.39

            ' Without moAnalyze, oVoteSignals stays Nothing, so voted signals and stop fills are
            ' not drawn.
            If (moAnalyze Is Nothing) = False Then
                oVoteSignals = moAnalyze.SignalsPC(goVote.BestStrategy, mnPeriodicity, mnCompression)
            End If

            CDPMgr.CurrentPlottingGroup = SymbolInfo.sGroup
            CDPMgr.CurrentPlottingSymbol = SymbolInfo.sSymbol

            Select Case oSystemPlot.PlotType

                Case enuPlotType.enuPlotTypeFilter
                    'Do nothing.  System plots explicitly created by user

                Case enuPlotType.enuPlotTypeIndicator
                    oIndicator = DirectCast(oSystemPlot.GetChild, CIndicatorBase)

                    ' LibraryID 0 needs no authorization; any other library must be authorized or
                    ' the indicator is not plotted.
                    If (oIndicator.LibraryID = 0 OrElse goSecurity.AuthorizedSystem(oIndicator.LibraryID)) Then

                        'Make change
                        oDP = moDP
                        ' AdjustDP may replace oDP. When it returns False nothing is plotted and
                        ' the rest of the routine is skipped.
                        If oIndicator.AdjustDP(oDP) = False Then Exit Sub

                        '-----------------------------------------------------------------
                        'Bring in a library which may also be used by an addin.  There is
                        'very little overhead since the plot indicator functions are not
                        'exported.
                        oIndicatorLib = New VTIndi110.CIndicatorLib
                        '-----------------------------------------------------------------


                        If (oIndicator.HeatMap AndAlso oIndicator.NumParameters > 0 AndAlso oIndicator.HeatmapParameterIndex >= 0 AndAlso oIndicator.HeatmapParameterIndex < oIndicator.NumParameters AndAlso oIndicator.HeatmapParameterMinimum < oIndicator.HeatmapParameterMaximum AndAlso oIndicator.HeatmapParameterIncrement > 0) Then
                            ' Reached only with at least one parameter, an index inside the
                            ' parameter list, a minimum below the maximum and a positive
                            ' increment. When those checks fail the indicator is plotted normally
                            ' below. A heatmap parameter of any other type plots nothing.
                            If (oIndicator.ParameterType(oIndicator.HeatmapParameterIndex) = enuParamType.enuParamTypeFloat OrElse oIndicator.ParameterType(oIndicator.HeatmapParameterIndex) = enuParamType.enuParamTypeInteger OrElse oIndicator.ParameterType(oIndicator.HeatmapParameterIndex) = enuParamType.enuParamTypePeriod) Then
                                'Array that will be passed to heatmap Plot Value                        
                                fValuesHighestYValue = New SortedList(Of Single, Single())()

                                'Heatmap Value for each increment
                                fHeatmapVal = oIndicator.HeatmapParameterMinimum

                                'Heatmap Colors
                                nHeatmapColor = oIndicator.HeatmapHighColor
                                nHeatmapColor3 = oIndicator.HeatmapMiddleColor
                                nHeatmapColor2 = oIndicator.HeatmapLowColor

                                'Max and min, for determine aveVal
                                fHeatmapAveVal = FLT_CEIL
                                fHeatmapHighVal = FLT_FLOOR

                                ' Runs at least once, then steps from the minimum by the increment
                                ' while the value stays at or below the maximum. It makes at most
                                ' 101 passes, since nCurrentBar counts passes from 0 up to 100.
                                ' With minimum 5, maximum 20 and increment 5 it computes 5, 10, 15
                                ' and 20.
                                Do
                                    'Set the current heatmap parameter value.
                                    oIndicator.ParameterValue(oIndicator.HeatmapParameterIndex) = fHeatmapVal

                                    If oIndicator.GetEntryFilterData(oDP, oIndicatorLib, fY, fOpens, bSnapOpens) Then

                                        For HeatmapValLoopCounter = 0 To (fY.Length - 1)
                                            ' Values at or beyond FLT_FLOOR and FLT_CEIL are left
                                            ' out of the range.
                                            If fY(HeatmapValLoopCounter) > FLT_FLOOR AndAlso fY(HeatmapValLoopCounter) < FLT_CEIL Then
                                                If fY(HeatmapValLoopCounter) < fHeatmapAveVal Then fHeatmapAveVal = fY(HeatmapValLoopCounter)
                                                If fY(HeatmapValLoopCounter) > fHeatmapHighVal Then fHeatmapHighVal = fY(HeatmapValLoopCounter)
                                            End If
                                        Next
                                        ' Counts only parameter values whose data was obtained.
                                        ' This count is later passed as the number of heatmaps and
                                        ' decides whether the scale is drawn.
                                        HeatNumHeatmaps = HeatNumHeatmaps + 1

                                        'Add this indicator heatmap data to the heatmap collection list.
                                        fValuesHighestYValue.Add(fHeatmapVal, fY)

                                    End If

                                    'Increment to the next heatmap value.
                                    fHeatmapVal = fHeatmapVal + oIndicator.HeatmapParameterIncrement
                                    nCurrentBar = nCurrentBar + 1

                                Loop While (fHeatmapVal <= oIndicator.HeatmapParameterMaximum) AndAlso (nCurrentBar <= 100)

                                'Check before doing anything that there was at least 2 heatmap value and these values where not all the same.
                                If (fHeatmapHighVal > fHeatmapAveVal) AndAlso fValuesHighestYValue.Count > 0 Then

                                    'Reset Counting control variables
                                    nCurrentBar = 0
                                    ' fonAveValue is the point where the middle colour applies;
                                    ' with low 10 and high 30 it is 20. The check above requires
                                    ' high above low, which is the only thing keeping both
                                    ' divisors in the colour formulas nonzero.
                                    fonAveValue = (fHeatmapAveVal + fHeatmapHighVal) / 2

                                    'The first value pass to PlotHeatmap will be the HeatmapMin, heatmap value incrementation will start from this value
                                    fHeatmapVal = oIndicator.HeatmapParameterMinimum

                                    ' This pass must repeat the same additions from the same
                                    ' minimum as the first pass. That way the accumulated Single
                                    ' values equal the stored keys and ContainsKey finds them;
                                    ' stepping any other way would miss keys and skip heatmaps.
                                    Do
                                        'Set the current heatmap parameter value.Above we are doing exactly the same
                                        oIndicator.ParameterValue(oIndicator.HeatmapParameterIndex) = fHeatmapVal

                                        If fValuesHighestYValue.ContainsKey(fHeatmapVal) Then
                                            fY = fValuesHighestYValue(fHeatmapVal) 'Get the pHeatVal values for the specific value of this Parameter

                                            ReDim pArrFullHeat(oDP.NumRec - 1) 'This array will hold all the values for this heatmap, and will be pass thru parameters

                                            For HeatmapValLoopCounter = 0 To (fY.Length - 1)
                                                ' NaN and infinite values are skipped, and their
                                                ' entries in the freshly sized pArrFullHeat stay 0.
                                                If (Not Single.IsNaN(fY(HeatmapValLoopCounter)) AndAlso Not Single.IsNegativeInfinity(fY(HeatmapValLoopCounter)) AndAlso Not Single.IsPositiveInfinity(fY(HeatmapValLoopCounter))) Then

                                                    ' Each channel blends linearly from the high colour
                                                    ' at fHeatmapHighVal to the middle colour at the
                                                    ' midpoint, then to the low colour at
                                                    ' fHeatmapAveVal. The Min/Max clamps keep the result
                                                    ' between those colours, so CByte always gets 0 to
                                                    ' 255. With low 10, high 30 and midpoint 20, a value
                                                    ' of 25 gives a channel halfway between the high and
                                                    ' middle colours, and a value of 10 gives the low
                                                    ' colour.
                                                    nHeatmapAveRed = nHeatmapColor.R + (CInt(nHeatmapColor3.R) - nHeatmapColor.R) * Math.Min(Math.Max(0, fHeatmapHighVal - fY(HeatmapValLoopCounter)), fHeatmapHighVal - fonAveValue) / (fHeatmapHighVal - fonAveValue) + (CInt(nHeatmapColor2.R) - nHeatmapColor3.R) * Math.Min(fonAveValue - fHeatmapAveVal, Math.Max(fonAveValue - fY(HeatmapValLoopCounter), 0)) / (fonAveValue - fHeatmapAveVal)
                                                    nHeatmapAveBlue = nHeatmapColor.B + (CInt(nHeatmapColor3.B) - nHeatmapColor.B) * Math.Min(Math.Max(0, fHeatmapHighVal - fY(HeatmapValLoopCounter)), fHeatmapHighVal - fonAveValue) / (fHeatmapHighVal - fonAveValue) + (CInt(nHeatmapColor2.B) - nHeatmapColor3.B) * Math.Min(fonAveValue - fHeatmapAveVal, Math.Max(fonAveValue - fY(HeatmapValLoopCounter), 0)) / (fonAveValue - fHeatmapAveVal)
                                                    nHeatmapAveGreen = nHeatmapColor.G + (CInt(nHeatmapColor3.G) - nHeatmapColor.G) * Math.Min(Math.Max(0, fHeatmapHighVal - fY(HeatmapValLoopCounter)), fHeatmapHighVal - fonAveValue) / (fHeatmapHighVal - fonAveValue) + (CInt(nHeatmapColor2.G) - nHeatmapColor3.G) * Math.Min(fonAveValue - fHeatmapAveVal, Math.Max(fonAveValue - fY(HeatmapValLoopCounter), 0)) / (fonAveValue - fHeatmapAveVal)

                                                    'Assign the calculated heatmap color back into array argument.
                                                    nHeatmapARGB = Color.FromArgb(255, CByte(nHeatmapAveRed), CByte(nHeatmapAveGreen), CByte(nHeatmapAveBlue)).ToArgb
                                                    nHeatmapARGB = CUtility.ReverseColor(nHeatmapARGB)
                                                    pArrFullHeat(HeatmapValLoopCounter) = nHeatmapARGB
                                                End If
                                            Next

                                            CType(oSystemPlot, CSystemPlotExBase).PlotFullHeatmap(fHeatmapVal, oIndicator.HeatmapParameterMinimum, oIndicator.HeatmapParameterMaximum, HeatNumHeatmaps, 0, oDP.NumRec - 1, pArrFullHeat)

                                            ' The first plotted parameter value fills
                                            ' pArrFullScale and the last fills fHeatmapSec, one
                                            ' entry per record. Every value counted in
                                            ' HeatNumHeatmaps has a stored key, so nCurrentValue
                                            ' reaches HeatNumHeatmaps - 1 on the last one.
                                            If (nCurrentValue = 0) Then
                                                ReDim pArrFullScale(oDP.NumRec - 1)
                                                For HeatmapValLoopCounter = 0 To oDP.NumRec - 1
                                                    pArrFullScale(HeatmapValLoopCounter) = fHeatmapVal
                                                Next
                                            End If
                                            If (nCurrentValue = HeatNumHeatmaps - 1) Then
                                                ReDim fHeatmapSec(oDP.NumRec - 1)
                                                For HeatmapValLoopCounter = 0 To oDP.NumRec - 1
                                                    fHeatmapSec(HeatmapValLoopCounter) = fHeatmapVal

                                                Next

                                            End If
                                            nCurrentValue = nCurrentValue + 1


                                        End If
                                        'Increment to the next heatmap value.
                                        fHeatmapVal = fHeatmapVal + oIndicator.HeatmapParameterIncrement
                                        nCurrentBar = nCurrentBar + 1

                                    Loop While (fHeatmapVal <= oIndicator.HeatmapParameterMaximum) AndAlso (nCurrentBar <= 100)

                                    ' Skipped when no parameter value produced data.
                                    If Not HeatNumHeatmaps <= 0 Then
                                        CType(oSystemPlot, CSystemPlotExBase).PlotFullScaleAuto(pArrFullScale, fHeatmapSec)
                                    End If
                                End If
                                fValuesHighestYValue = Nothing
                            End If
                        Else


                            'Voted signals is the only indicator that uses voting.  It is also the
                            'only indicator that doesn't have value.

                            'ver 3.0.43 - pocessor may have time inconsistencies between strategies
                            If TypeOf (oIndicator) Is CVotedSignalsInd AndAlso Not oVoteSignals Is Nothing Then

                                Dim signals() As Integer = Nothing
                                Dim lines() As Int16 = Nothing
                                Dim signs() As Int16 = Nothing

                                nItems = oVoteSignals.VotedSignals(mnPeriodicity, mnCompression, signals, nItemsArray, lines, signs)
                                If nItems > 0 Then
                                    ' Voted signals whose last item index is at or past the loaded
                                    ' record count are not plotted at all.
                                    If nItemsArray(nItems - 1) >= oDP.NumRec Then
                                        Exit Sub
                                    End If
                                End If
                            End If
                            ' The analysis's signals are no vote line (indicators then get none).
                            oIndicator.Plot(oDP, oIndicatorLib, oSystemPlot, TryCast(oVoteSignals, CVoteLineBase))
                        End If

                    End If

                ' Measurements use moDP directly, with no AdjustDP and no library authorization
                ' check.
                Case enuPlotType.enuPlotTypeMeasurement
                    oMeasure = DirectCast(oSystemPlot.GetChild, CMeasurementBase)
                    oMeasure.Plot(moDP, New CIndicatorLib, oSystemPlot)


                Case enuPlotType.enuPlotTypeSystem
                    oSystem = DirectCast(oSystemPlot.GetChild, CSystemBase)

                    If (oSystem.LibraryID = 0 OrElse goSecurity.AuthorizedSystem(oSystem.LibraryID)) Then

                        oSignals = New CSignals
                        'Make change
                        oDP = moDP
                        If oSystem.AdjustDP(oDP) = False Then Exit Sub

                        ' CreatePlot fills oSignals, which are then drawn on the price.
                        oSystem.CreatePlot(oDP, oSignals, New CIndicatorLib, oSystemPlot)

                        'Plot general sample system "Signals"
                        oSystemPlot.PlotPriceSignals(oSignals)
                    End If

                ' This plot type draws nothing here.
                Case enuPlotType.enuPlotTypeSystem


                Case enuPlotType.enuPlotTypePatterns

                    ' A key stored by PlotSpecificPattern plots that single pattern between its
                    ' stored dates. Otherwise patterns are plotted from the first to the last
                    ' record.
                    If Len(msPatternKey) > 0 Then
                        'This is coming from replot
                        goPatternMgr.PlotPatterns(goWorld.Name, moDP, New VTIndi110.CIndicatorLib(), oSystemPlot, moTemplate.PatternPowerToolbar, mdPatterStartDate, mdPatternBreakDate, msPatterName, msPatternKey)
                    Else
                        goPatternMgr.PlotPatterns(goWorld.Name, moDP, New VTIndi110.CIndicatorLib(), oSystemPlot, moTemplate.PatternPowerToolbar, moDP.Date(0), moDP.Date(moDP.NumRec - 1), "", "")
                    End If

                Case enuPlotType.enuPlotTypeStops
                    'Brand Stops Fill Logic
                    If Not oVoteSignals Is Nothing Then
                        oSymbol = New CSymbol
                        oSymbol.Initialize(mtSymbolInfo.sSymbol, mtSymbolInfo.sCountry, mtSymbolInfo.sExchange, mtSymbolInfo.nSymbolType, "CChart.PlotPlotObject-Stops")
                        ' Finally disposes the symbol even when the plot throws. Clearing it keeps
                        ' the check after the Select from disposing it twice.
                        Try
                            CType(goVote, INSStrategyBlock).Plot(goVote.BestStrategy, "Stops", moDP, mnPeriodicity, mnCompression, 0, moDP.NumRec, oSymbol, oVoteSignals, oSystemPlot, moTemplate.GetDisplaySettings, tAnalyzeSettings)
                        Finally
                            oSymbol.Dispose()
                            oSymbol = Nothing
                        End Try

                    End If

                Case enuPlotType.enuPlotTypeTradePlans
                    goBrokerManager.DrawIntoBuffers(moDP, oSystemPlot, msChartID)


            End Select

            If oSymbol Is Nothing = False Then

                oSymbol.Dispose()

            End If


        Catch oEx
            ' The plot name and ProgID are logged before rethrowing, so the caller still receives
            ' the failure.
            Log("PlotPlotObject: " & oSystemPlot.Name & "; " & oSystemPlot.ProgID)
            Throw oEx

        End Try

    End Sub


    ''' <summary>
    ''' Returns, by position mnSubProgIDIndex, the SubProgIds of template plots whose ProgID matches sProgID,
    ''' ignoring case, or -1 once mnSubProgIDIndex passes the last match. The list is rebuilt from the template on
    ''' every call, so template changes between calls shift positions.
    ''' </summary>
    Private Function GetNextSubProgID(ByVal sProgID As String, ByVal bInitialize As Boolean) As Integer

        'Get the next subprogid for the given ProgID.  If bInitialize is True,
        'then get the first subprogid.

        Dim oColl As CPlotTemplateCollectionCore
        Dim oUnique As INSCollection


        If (Len(sProgID) < 0) Then
            GetNextSubProgID = -1
            Exit Function
        End If

        oColl = New CPlotTemplateCollectionCore

        ' ver 2.3
        moTemplate.GetPlots(oColl)



        'Make a list of unique SubProgIds
        oUnique = New CNSCollection
        Dim nUnique As Integer = 0
        Dim j As Integer

        For j = 0 To oColl.Count - 1
            If (StrComp(sProgID, oColl.Item(j).ProgID, CompareMethod.Text) = 0) Then
                oUnique.Add(nUnique, oColl.Item(j).SubProgId)
                nUnique = nUnique + 1
            End If
        Next

        'Get the next subprogid for the entity
        If (bInitialize) Then
            ' mnSubProgIDIndex keeps its value between calls; only bInitialize resets it.
            mnSubProgIDIndex = 0
        Else
            mnSubProgIDIndex = mnSubProgIDIndex + 1
        End If


        If (mnSubProgIDIndex < oUnique.Count And mnSubProgIDIndex >= 0) Then
            GetNextSubProgID = oUnique(mnSubProgIDIndex)
        Else
            GetNextSubProgID = -1
        End If

        If (oColl Is Nothing = False) Then
            oColl.Dispose()
            oColl = Nothing
        End If

        If (oUnique Is Nothing = False) Then
            oUnique.Clear()
            oUnique = Nothing
        End If

    End Function


End Class
