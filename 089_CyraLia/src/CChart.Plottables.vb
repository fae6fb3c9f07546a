' Attaches plottable objects to the chart by wrapping each one in a CSystemPlot. It then keeps
' three records in step: the mcolPlots list, the per-area matPlotInfo collections and the chart
' template. Callers add plots through AddPlottable or AddPlottable2, which build the wrapper in
' SetupSystemPlot and draw it with PlotPlotObject. UpdatePlots and UpdateRightClickedItemPlots
' later terminate plots, attach the current data provider and draw them again. Template lookups
' match a plot by ProgID, type, area and a CompareTo of its child, and EditPlot writes an edited
' child back at the index found. The last part clamps coordinates and draws lines clipped to a
' chart area, with an optional right-hand margin.
Option Strict Off
Option Explicit On

Imports VTPatternEngine110
Imports VTExchangeMgr110
Imports VTProcess110
Imports VelnoMex
Imports VTVotingEngine110
Imports ZenveLor
Imports VTVBA110
Imports VTIndicators110
Imports VTGraphs110

Partial Public Class CChart
	Implements IGalmeLia, IOTGraph, IOTDataNotify, IOTAnalyzeNotify, ZenveLor.IOTPicture, IOTGraphManager, IOTGraphNotify, IDisposable

#Region " CHART CORE MEMBERS - do not change without care "
	'************************************************************************
	'* Core member for chart plot management
	'************************************************************************
    Public Function AddPlottable(ByVal oPlottable As IZalviRo, ByVal sProgID As String, ByVal bSetDefaults As Boolean, ByVal nChartZone As enuPCDChartZone, ByVal bDraw As Boolean) As IOTSystemPlotEx
        ' Wraps a plottable in a new system plot and optionally resets its line colors and widths.
        ' When bDraw is set it also draws the plot and records it in the template, the plot list
        ' and the per-area collection. Returns the system plot, or Nothing when the filter catches
        ' and logs a native exception.
        Dim strNativeErrorInfo As String = String.Empty

        Dim lColor As Integer
        Dim oSystemPlot As IOTSystemPlotEx
        Dim bUseCurrentColor As Boolean
        Dim lLineNum As Integer
        Dim nChartArea As enuChartArea
        Dim lPlotID As Integer
        Dim oCustomPlot As CSystemPlot


        Try

            oSystemPlot = SetupSystemPlot(oPlottable, sProgID, oPlottable.ShortNameParam, oPlottable.PlotType, "AddPlottable: " & sProgID & " (" & mtSymbolInfo.sSymbol & ")", nChartZone)
            oSystemPlot.Name = oPlottable.ShortNameParam

            'Set the default color and style if SetDefaults is True
            If bSetDefaults = True Then
                ' Each line gets its default color written back and a width of 1; a plottable with
                ' NumLines of 0 skips the loop.
                For lLineNum = 0 To oPlottable.NumLines - 1
                    lColor = TIIf(bUseCurrentColor, 0, oPlottable.LineColorDefault(lLineNum))
                    oPlottable.LineColor(lLineNum) = lColor
                    oPlottable.LineWidth(lLineNum) = 1
                Next

            End If

            If goGlobals.AutoTesting Then
                ' Only indicators in the first indicator zone with more than one line are flagged;
                ' the DirectCast holds because SetupSystemPlot always creates a CSystemPlot.
                If oSystemPlot.PlotType = enuPlotType.enuPlotTypeIndicator AndAlso oSystemPlot.PlotArea = enuPCDChartZone.enuChartZonePlot1 Then
                    If oPlottable.NumLines > 1 Then
                        oCustomPlot = DirectCast(oSystemPlot, CSystemPlot)
                        oCustomPlot.Testing = True
                    End If
                End If
            End If

            If bDraw Then
                'Draw the plot
                PlotPlotObject(oSystemPlot)

                ' Without bDraw none of the template, list or area bookkeeping below happens, so
                ' the returned plot is not tracked by the chart.
                Call moTemplate.UpdateTemplate(CType(oSystemPlot.GetChild, IZalviRo))
                ' Removing before adding keeps the plot from being listed twice and puts it at the
                ' end of mcolPlots.
                mcolPlots.Remove(oSystemPlot)
                mcolPlots.Add(oSystemPlot)
                'Update the PlotArea field in the Template.  The field will change if the user switches the plot
                'from say the Penteract Chart to the Indicator1 Chart or vice versa.
                nChartArea = CType(TIIf(oSystemPlot.PlotArea = -1, enuChartArea.enuPrimaryChart, oSystemPlot.PlotArea), enuChartArea)
                ' nChartArea, with a PlotArea of -1 mapped to the primary chart, is also the index
                ' into matPlotInfo below.
                moTemplate.UpdatePlotArea(oSystemPlot.ProgID, lPlotID, CType(nChartArea, enuPCDChartZone))

                ' Pattern plots register the system plot's child in the area collection, while
                ' every other type registers the plottable passed in.
                If oPlottable.PlotType = enuPlotType.enuPlotTypePatterns Then
                    matPlotInfo(nChartArea).colPlottable.Add(oSystemPlot.GetChild)
                Else
                    matPlotInfo(nChartArea).colPlottable.Add(oPlottable)
                End If

            End If

            ' Adding a plot clears the selection on every plot in mcolPlots, the new one included.
            For Each oOtherPlot As IOTSystemPlotEx In mcolPlots
                oOtherPlot.Selected = False
            Next

            mbDirty = True 'Something changed on the chart
            Return oSystemPlot

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strNativeErrorInfo)
            'Added this try/catch to see if its some plots that are failing and not others.
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Works like AddPlottable, but first subscribes the plottable's own symbol and records
    ''' nSubProgID in the template. It also does the template, list and area bookkeeping whether or
    ''' not bDraw is set.
    ''' </summary>
    Public Function AddPlottable2(ByVal oPlottable As IZalviRo, ByVal sProgID As String, ByVal nSubProgID As Integer, ByVal bSetDefaults As Boolean, ByVal nChartZone As enuPCDChartZone, ByVal bDraw As Boolean) As ZenveLor.IOTSystemPlotEx
        Dim strNativeErrorInfo As String = String.Empty

        Dim lColor As Integer
        Dim oSystemPlot As IOTSystemPlotEx
        Dim bUseCurrentColor As Boolean
        Dim lLineNum As Integer
        Dim nChartArea As enuChartArea
        Dim oCustomPlot As CSystemPlot

        Try
            'Quick fix to subscribe to the custom symbol on chart, to fix the linking of the symbol on the pattern triggered on custom symbol
            If (Not String.IsNullOrEmpty(oPlottable.Symbol)) AndAlso (moDP IsNot Nothing) Then
                ' Each symbol is looked up once per chart; when the data provider has no match,
                ' Nothing is cached under the symbol so the lookup is not repeated.
                If Not mcolPlotsCustomSymbols.ContainsKey(oPlottable.Symbol) Then
                    Dim oCustomItemDP As ZenveLor.CNSDPBase
                    oCustomItemDP = DirectCast(moDP, ZenveLor.CNSDPBase).GetDPEx(oPlottable.Symbol, String.Empty, String.Empty, ZenveLor.enuSymbolType.enuSymbolTypeInvalid, mnPeriodicity, mnCompression)
                    If oCustomItemDP Is Nothing Then
                        mcolPlotsCustomSymbols.Add(oPlottable.Symbol, Nothing)
                    Else
                        ' The cached value is the data server reference for the symbol, country,
                        ' exchange and type that the provider resolved.
                        mcolPlotsCustomSymbols.Add(oPlottable.Symbol, goDataServer.GetReference(oCustomItemDP.Symbol, oCustomItemDP.Country, oCustomItemDP.Exchange, oCustomItemDP.SymbolType, Nothing))
                    End If
                End If
            End If

            Dim ShortName As String
            ' InStr returns 0 when the text is absent, so only names containing neither phrase
            ' pass their short name as the caption; the other two kinds get an empty caption.
            If InStr(oPlottable.Name, "Voted Signals") = 0 AndAlso InStr(oPlottable.Name, "Dynamic Target") = 0 Then 'for voted signal the symbol is saved into shortname
                ShortName = oPlottable.ShortNameParam
            Else
                ShortName = ""
            End If

            oSystemPlot = SetupSystemPlot(oPlottable, sProgID, ShortName, oPlottable.PlotType, "AddPlottable2: " & sProgID & " (" & mtSymbolInfo.sSymbol & ")", nChartZone)
            ' Name is overwritten with ShortNameParam whatever caption was chosen, replacing the
            ' "AddPlottable2: ..." name set in SetupSystemPlot.
            oSystemPlot.Name = oPlottable.ShortNameParam

            'Set the default color and style if SetDefaults is True
            If bSetDefaults = True Then
                For lLineNum = 0 To oPlottable.NumLines - 1
                    lColor = TIIf(bUseCurrentColor, 0, oPlottable.LineColorDefault(lLineNum))
                    oPlottable.LineColor(lLineNum) = lColor
                    oPlottable.LineWidth(lLineNum) = 1
                Next

            End If

            If goGlobals.AutoTesting Then
                If oSystemPlot.PlotType = enuPlotType.enuPlotTypeIndicator AndAlso oSystemPlot.PlotArea = enuPCDChartZone.enuChartZonePlot1 Then
                    If oPlottable.NumLines > 1 Then
                        oCustomPlot = DirectCast(oSystemPlot, CSystemPlot)
                        oCustomPlot.Testing = True
                    End If
                End If
            End If

            If bDraw Then
                'Draw the plot
                PlotPlotObject(oSystemPlot)
            End If

            'Update the PlotArea field in the Template.  The field will change if the user switches the plot
            'from say the Penteract Chart to the Indicator1 Chart or vice versa.
            nChartArea = CType(TIIf(oSystemPlot.PlotArea = -1, enuChartArea.enuPrimaryChart, oSystemPlot.PlotArea), enuChartArea)
            ' Writing the mapped area back means a plot created with PlotArea -1 is afterwards
            ' reported as being in the primary chart area.
            oSystemPlot.PlotArea = CType(nChartArea, enuPCDChartZone)

            moTemplate.UpdateTemplate(CType(oSystemPlot.GetChild, IZalviRo))
            mcolPlots.Remove(oSystemPlot)
            mcolPlots.Add(oSystemPlot)

            ' Unlike AddPlottable, the caller's nSubProgID is passed as the plot identifier for
            ' the template entry.
            moTemplate.UpdatePlotArea(oSystemPlot.ProgID, nSubProgID, CType(nChartArea, enuPCDChartZone))

            If oPlottable.PlotType = enuPlotType.enuPlotTypePatterns Then
                matPlotInfo(nChartArea).colPlottable.Add(oSystemPlot.GetChild)
            Else
                matPlotInfo(nChartArea).colPlottable.Add(oPlottable)
            End If

            ' Every plot in mcolPlots ends up unselected after an add.
            For Each oSystemPlot In mcolPlots
                oSystemPlot.Selected = False
            Next

            mbDirty = True 'Something changed on the chart
            Return oSystemPlot

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strNativeErrorInfo)
            'Added this try/catch to see if its some plots that are failing and not others.
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Shows example occurrences of a selected active pattern. It needs a data provider, pattern or
    ''' CPRM3 authorization, and analysis or test mode. The mbShowingPatternExamples flag blocks
    ''' re-entry while a call is in progress.
    ''' </summary>
    Private Overloads Sub ShowPatternExamples(ByVal oActivePattern As VTPatternEngine110.CActivePattern)
        If oActivePattern Is Nothing Then Exit Sub
        If oActivePattern.Selected = False Then Exit Sub
        If moDP Is Nothing Then Exit Sub
        If goSecurity.AuthorizedPatterns Or goSecurity.AuthorizedCPRM3 Then
            If Not (goGlobals.Mode = enuMode.enuModeAnalysis) And Not (goGlobals.Mode = enuMode.enuModeTest) Then Exit Sub
            If mbShowingPatternExamples Then Exit Sub
            Try
                mbShowingPatternExamples = True
                ' With no existing form, a new one is shown modally and disposed when closed; an
                ' existing form is re-initialized with this pattern and jumps to its first
                ' example.
                If mfrmPatternExamples Is Nothing Then
                    mfrmPatternExamples = New frmPatternExamples
                    mfrmPatternExamples.Initialize(mtSymbolInfo.sSymbol, mtSymbolInfo.sCountry, mtSymbolInfo.sExchange, mtSymbolInfo.nSymbolType, mnPeriodicity, mnCompression, mlNumRec, moTemplate, oActivePattern)
                    mfrmPatternExamples.ShowDialog()
                    mfrmPatternExamples.Dispose()
                    mfrmPatternExamples = Nothing
                Else
                    mfrmPatternExamples.Initialize(mtSymbolInfo.sSymbol, mtSymbolInfo.sCountry, mtSymbolInfo.sExchange, mtSymbolInfo.nSymbolType, mnPeriodicity, mnCompression, mlNumRec, moTemplate, oActivePattern)
                    mfrmPatternExamples.ShowCurrentExample(0)
                End If
            Finally
                ' Finally clears the flag even if Initialize or the dialog throws, so later calls
                ' are not blocked.
                mbShowingPatternExamples = False
            End Try
        End If
    End Sub

	''' <summary>
	''' Opens settings for the active graph. For system graphs, the first selected plot in mcolPlots
	''' is edited and the template saved; other graphs run their own settings dialog against the
	''' picture window. Returns False when there is no active graph.
	''' </summary>
	Public Function EditActiveGraph() As Boolean
		Dim strNativeErrorInfo As String = String.Empty

		Try
			If Not moActiveGraph Is Nothing Then

				' True is set before branching, so the system-graph path returns True even when no
				' plot is selected.
				EditActiveGraph = True
				If moActiveGraph.Type = enuGraphType.enuGraphTypeSystem Then
					Dim oSystemPlot As IOTSystemPlotEx
					For Each oSystemPlot In mcolPlots
						If oSystemPlot.Selected = True Then
                            Call EditPlot(oSystemPlot, True)
                            Call SavePlotsToTemplate()
							Exit For
						End If
					Next
				Else
					EditActiveGraph = moActiveGraph.DoSettings(moPicture.hWnd)
				End If

			End If

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strNativeErrorInfo)
			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorInfo, False)
		End Try
    End Function

    Private Sub EditQuickIndicatorPlot(ByVal oSystemPlot As IOTSystemPlotEx)
        Dim oFrmAddQuickIndicator As frmAddQuickIndicator
        ' The indicator name is the ProgID text after the last dot, e.g. "Lib.Quick.MyInd" gives
        ' "MyInd"; with no dot, LastIndexOf returns -1 and the whole ProgID is used.
        Dim sIndicatorName As String = oSystemPlot.ProgID.Substring(oSystemPlot.ProgID.LastIndexOf(".") + 1)
        oFrmAddQuickIndicator = New frmAddQuickIndicator
        oFrmAddQuickIndicator.EditIndicator(sIndicatorName)
        oFrmAddQuickIndicator.Dispose()
    End Sub
    ''' <summary>
    ''' Deletes the quick indicator's script, then recompiles the color-chart scripts and shows any
    ''' compile errors found in the results text.
    ''' </summary>
    Private Sub DeleteQuickIndicatorPlot(ByVal oSystemPlot As IOTSystemPlotEx)
        Dim sIndicatorName As String = oSystemPlot.ProgID.Substring(oSystemPlot.ProgID.LastIndexOf(".") + 1)
        Dim sResults As String
        Dim aFailedCompileErrors() As CIDE.VBAErrorMsg
        Dim sMsg As String
        goIDE.DeleteScript(sIndicatorName, enumVBAScriptType.enuQuickIndicator, String.Empty, True)
        CIDE.GetInstance().Compile(enuVBACompileProject.enuCompileAllColorCharts, "", False, False, False, True, #12:00:00 AM#, sResults)


        ' A Nothing or whitespace-only result means the compile reported nothing, and no message
        ' is shown.
        If (sResults IsNot Nothing) AndAlso Not sResults.Trim().Length = 0 Then
            aFailedCompileErrors = CIDE.GetFailedFileVBAErrorMsg(sResults)
            sMsg = CIDE.ConvertErrorMsgIntoString(aFailedCompileErrors, False, True, "Quick Indicator")
            MsgBox(TL("The following files have compiling errors: " & vbCrLf & sMsg), MsgBoxStyle.Exclamation, TL("Compile errors"))
        End If

    End Sub

    ''' <summary>
    ''' Edits a plot's settings according to its kind. Plots whose child is an IZalviRo use the
    ''' settings form, and the edited child is written back into the template. Stop plots open the
    ''' trades template editor, pattern plots open the pattern editor, and anything else is left
    ''' alone.
    ''' </summary>
    Public Sub EditPlot(ByVal oSystemPlot As IOTSystemPlotEx, ByVal bCheckSwitchTemplate As Boolean)
        Dim strNativeErrorInfo As String = String.Empty
        Dim lPlotNum As Integer
        Dim oPlotTemplate As CPlotTemplateCollectionCore

        Try

            ' The Using block disposes the settings form on every exit path, including the early
            ' Return and Exit Sub lines.
            Using frmPlotSetting As New frmPlottableSettings

            If Not oSystemPlot.GetChild Is Nothing AndAlso TypeOf oSystemPlot.GetChild Is IZalviRo Then

                ' make sure we find plot in template and set chartype once for new child
                lPlotNum = FindSystemPlotInTemplate(oSystemPlot)

                ' A plot not found in the template (-1) is not edited, since the index is needed
                ' to write the result back.
                If (lPlotNum < 0) Then
                    Return
                End If

                '--- Select settings menu based on plot type
                If frmPlotSetting.ShowForm(oSystemPlot, Me) Then
                    goOTProcessCallback.PreventShadows(True)
                    If bCheckSwitchTemplate Then
                        ' When bCheckSwitchTemplate is set, the chart may switch to a custom
                        ' template before the change is saved.
                        SwitchToCustomIfApplicable()
                    End If
                    ' get current collection
                    oPlotTemplate = New CPlotTemplateCollectionCore
                    ' Template plots are read into a fresh collection, changed at lPlotNum and
                    ' written back with SetPlots, after which the template is refreshed.
                    Call moTemplate.GetPlots(oPlotTemplate)
                    ' dispose if new plot
                    If oPlotTemplate.Item(lPlotNum).Plottable IsNot oSystemPlot.GetChild Then
                        Call oPlotTemplate.Item(lPlotNum).Plottable.Dispose()
                    End If
                    ' update current collection
                    oPlotTemplate.Item(lPlotNum).Plottable = CType(oSystemPlot.GetChild, IZalviRo)
                    ' set collection with updated plottable
                    Call moTemplate.SetPlots(oPlotTemplate)
                    ' dispose collection (with updated plottable, if applicable)
                    Call oPlotTemplate.Dispose()
                    moTemplate.Refresh()
                End If
                goOTProcessCallback.PreventShadows(True)
                Exit Sub

            ElseIf oSystemPlot.PlotType = enuPlotType.enuPlotTypeStops Then

                ' Stops have no settings form of their own; the whole chart template is opened in
                ' the trades category, using the template file in the application folder.
                goChartTemplateMgr.EditTemplate(Me.moTemplate, String.Concat(AppPath, "\VelmeVik.otd"), CChartTemplateMgr.enuTemplateCategory.enuTrades, goGlobals.Mode)

                Exit Sub

            ElseIf oSystemPlot.PlotType = enuPlotType.enuPlotTypePatterns Then

                goOTProcessCallback.EditPatterns()

            Else

                Exit Sub

            End If
            End Using


        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strNativeErrorInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorInfo, False)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Re-plots the chart's plots against the current data provider, choosing them by kind.
    ''' bSignalsBased takes signals-based plots and bDataBased takes the rest, e.g. True for data
    ''' and False for signals redraws only data-based plots. bRender then refreshes the picture.
    ''' </summary>
    Public Sub UpdatePlots(ByVal bRender As Boolean, ByVal bDataBased As Boolean, ByVal bSignalsBased As Boolean)
        Dim strNativeErrorInfo As String = String.Empty

        Dim oTempSystemPlot As IOTSystemPlotEx
        Dim bSelected As Boolean
        Dim bDataBasedPlot As Boolean
        Dim bSignalsBasedPlot As Boolean
        Dim colAllPlots As List(Of IOTSystemPlotEx)

        Try
            colAllPlots = New List(Of IOTSystemPlotEx)

            ' The pending-update flag is cleared before the provider check, so it is reset even
            ' when there is no data to plot.
            mbNeedToUpdatePlots = False
            If moDP Is Nothing Then
                Exit Sub
            End If
            'Save the selection state of each System Plot before updating it.
            If Not mcolPlots Is Nothing AndAlso mcolPlots.Count > 0 Then
                ' The loop runs over a copy, so it does not walk mcolPlots itself while plots are
                ' being terminated and re-plotted.
                colAllPlots.AddRange(mcolPlots)

                For Each oTempSystemPlot In colAllPlots

                    bSignalsBasedPlot = IsSignalsBasedPlot(oTempSystemPlot)
                    bDataBasedPlot = Not bSignalsBasedPlot


                    If (bSignalsBased And bSignalsBasedPlot) Or (bDataBased And bDataBasedPlot) Then
                        ' Selection is read before Terminate and put back after re-plotting, so a
                        ' redraw does not drop the user's selection.
                        bSelected = oTempSystemPlot.Selected
                        oTempSystemPlot.Terminate(True)
                        oTempSystemPlot.DP = CType(moDP, IOTDP)

                        'DPA - 5999
                        PlotPlotObject(oTempSystemPlot)
                        oTempSystemPlot.Selected = bSelected
                        mbDirtyGraphs = True
                    End If

                Next
            End If

            If bRender And Not moPicture Is Nothing Then moPicture.Refresh()

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strNativeErrorInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Re-plots every plot in mcolSystemPlots and mcolFilterPlots against the current data
    ''' provider, without the kind filter or selection handling that UpdatePlots applies.
    ''' </summary>
    Public Sub UpdateRightClickedItemPlots()
        Dim strNativeErrorInfo As String = String.Empty
        Dim oSystemPlot As IOTSystemPlotEx
        Try
            If moDP Is Nothing Then
                Exit Sub
            End If

            For Each oSystemPlot In mcolSystemPlots.Values
                oSystemPlot.Terminate(True)
                oSystemPlot.DP = CType(moDP, IOTDP)
                PlotPlotObject(oSystemPlot)
            Next

            For Each oSystemPlot In mcolFilterPlots.Values
                oSystemPlot.Terminate(True)
                oSystemPlot.DP = CType(moDP, IOTDP)
                PlotPlotObject(oSystemPlot)
            Next
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strNativeErrorInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps a single patterns plot. The first one in mcolPlots is reused after Terminate clears
    ''' it; otherwise a new one with no plottable and no zone is created and added. With bUpdateOnly
    ''' nothing is created, and without moAnalyze nothing happens.
    ''' </summary>
    Private Sub DrawPatterns(ByVal bUpdateOnly As Boolean, ByVal bDraw As Boolean)
        Dim oSystemPlot As IOTSystemPlotEx

        If moAnalyze Is Nothing Then Exit Sub

        oSystemPlot = FindExistingPlot(enuPlotType.enuPlotTypePatterns)

        If oSystemPlot Is Nothing And bUpdateOnly Then
            Exit Sub
        ElseIf oSystemPlot Is Nothing Then
            oSystemPlot = SetupSystemPlot(Nothing, "", "", enuPlotType.enuPlotTypePatterns, "DrawPatterns", enuPCDChartZone.enuChartZoneNone)
            mcolPlots.Add(oSystemPlot)
        Else
            oSystemPlot.Terminate(True)
        End If

        ' Without bDraw the plot is prepared but not drawn.
        If bDraw Then
            'DPA - 5999
            PlotPlotObject(oSystemPlot)
        End If

    End Sub

    ''' <summary>
    ''' Same flow as DrawPatterns, applied to the single stops plot.
    ''' </summary>
    Private Sub DrawStops(ByVal bUpdateOnly As Boolean, ByVal bDraw As Boolean)
        Dim oSystemPlot As IOTSystemPlotEx

        If moAnalyze Is Nothing Then Exit Sub

        oSystemPlot = FindExistingPlot(enuPlotType.enuPlotTypeStops)

        If oSystemPlot Is Nothing And bUpdateOnly Then
            Exit Sub
        ElseIf oSystemPlot Is Nothing Then
            oSystemPlot = SetupSystemPlot(Nothing, "", "", enuPlotType.enuPlotTypeStops, "DrawStops", enuPCDChartZone.enuChartZoneNone)
            mcolPlots.Add(oSystemPlot)
        Else
            oSystemPlot.Terminate(True)
        End If

        If bDraw Then
            'DPA - 5999
            PlotPlotObject(oSystemPlot)
        End If

    End Sub

    ''' <summary>
    ''' Same flow as DrawPatterns for the trade plans plot; it has no child, so IsSignalsBasedPlot
    ''' treats it as data-based.
    ''' </summary>
    Private Sub DrawTradePlans(ByVal bUpdateOnly As Boolean, ByVal bDraw As Boolean)
        Dim oSystemPlot As IOTSystemPlotEx

        If moAnalyze Is Nothing Then Exit Sub

        oSystemPlot = FindExistingPlot(enuPlotType.enuPlotTypeTradePlans)

        If oSystemPlot Is Nothing And bUpdateOnly Then
            Exit Sub
        ElseIf oSystemPlot Is Nothing Then
            oSystemPlot = SetupSystemPlot(Nothing, "", "", enuPlotType.enuPlotTypeTradePlans, "DrawTradePlan", enuPCDChartZone.enuChartZoneNone)
            mcolPlots.Add(oSystemPlot)
        Else
            oSystemPlot.Terminate(True)
        End If

        If bDraw Then
            'DPA - 5999
            PlotPlotObject(oSystemPlot)
        End If

    End Sub
    ''' <summary>
    ''' Creates a CSystemPlot with this chart as its graph manager; without a data provider it is
    ''' set up as daily with compression 1. For indicator zones it updates matPlotInfo, and it links
    ''' the plot and the plottable to each other.
    ''' </summary>
    Private Function SetupSystemPlot(ByVal oPlottable As IZalviRo, ByVal sProgID As String, ByVal sCaption As String, ByVal nPlotType As enuPlotType, ByVal sPlottee As String, ByVal nChartZone As enuPCDChartZone) As IOTSystemPlotEx

        Dim oSystemPlot As IOTSystemPlotEx

        oSystemPlot = New CSystemPlot

        If Not moDP Is Nothing Then
            oSystemPlot.Initialize(CType(Me, IOTGraphManager), CType(moDP, IOTDP), mnPeriodicity, mnCompression, sCaption, nPlotType, nChartZone)
        Else
            oSystemPlot.Initialize(CType(Me, IOTGraphManager), CType(moDP, IOTDP), enuPeriodicity.enuPeriodDaily, 1, sCaption, nPlotType, nChartZone)
        End If

        ' Only zones from Plot1 up to but not including PlotScale1 are counted; the first plot in
        ' such a zone sets its height share to 1/(mnNumFullPlots + 5), e.g. 0.125 when
        ' mnNumFullPlots is 3.
        If nChartZone >= enuPCDChartZone.enuChartZonePlot1 And nChartZone < enuPCDChartZone.enuChartZonePlotScale1 Then
            matPlotInfo(nChartZone).bVisible = True
            matPlotInfo(nChartZone).nNumPlots = matPlotInfo(nChartZone).nNumPlots + 1
            If matPlotInfo(nChartZone).nNumPlots = 1 Then
                matPlotInfo(nChartZone).fHeightPercent = 1.0F / (mnNumFullPlots + 5)
            End If
        End If

        ' A Nothing plottable, as passed by DrawPatterns, DrawStops and DrawTradePlans, leaves the
        ' child empty and the parent link unset.
        oSystemPlot.SetChild(oPlottable)
        If Not oPlottable Is Nothing Then
            oPlottable.Parent = CType(oSystemPlot, CSystemPlotBase)
        End If
        oSystemPlot.ProgID = sProgID
        oSystemPlot.Name = sPlottee

        Return oSystemPlot

    End Function

    ''' <summary>
    ''' Returns the first plot of the given type in mcolPlots, or Nothing when there is none.
    ''' </summary>
    Private Function FindExistingPlot(ByVal nPlotType As enuPlotType) As IOTSystemPlotEx

        Dim oSystemPlot As IOTSystemPlotEx

        For Each oSystemPlot In mcolPlots
            If oSystemPlot.PlotType = nPlotType Then
                Return oSystemPlot
            End If
        Next
    End Function

    ''' <summary>
    ''' Finds the plot whose child compares equal (CompareTo = 0) to oPlottable, so an equal but
    ''' distinct object also matches; returns Nothing if none does.
    ''' </summary>
    Public Function FindSystemPlot(ByVal oPlottable As IZalviRo) As IOTSystemPlotEx

        Dim strNativeErrorInfo As String = String.Empty

        Dim oSystemPlot As IOTSystemPlotEx
        Dim oPlottable2 As IZalviRo

        Try

            For Each oSystemPlot In mcolPlots
                If Not oSystemPlot.GetChild Is Nothing AndAlso TypeOf oSystemPlot.GetChild Is IZalviRo Then
                    oPlottable2 = CType(oSystemPlot.GetChild, IZalviRo)
                    If oPlottable2.CompareTo(oPlottable) = 0 Then
                        ' When the searched plottable is a heatmap, the found child is turned into
                        ' one too, so this lookup can change the plot it returns.
                        If oPlottable.Heatmap = True Then
                            CType(oSystemPlot.GetChild, IZalviRo).MakeHeatmap()
                        End If
                        Return oSystemPlot
                    End If
                End If
            Next

            Return Nothing

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strNativeErrorInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Returns the template index of the entry matching the plot, or -1; the temporary collection
    ''' is disposed on both paths.
    ''' </summary>
    Private Function FindSystemPlotInTemplate(ByVal oSystemPlot As IOTSystemPlotEx) As Integer
        Dim lPlotNum As Integer
        Dim oPlotTemplate As CPlotTemplateCollectionCore
        Dim oCurrentPlot As CPlotTemplate

        oPlotTemplate = New CPlotTemplateCollectionCore
        Call moTemplate.GetPlots(oPlotTemplate)
        For lPlotNum = 0 To oPlotTemplate.Count - 1 'system plots first
            ' An entry matches on ProgID, plot type and plot area, where a template area of None
            ' matches any area, and its plottable must also compare equal to the plot's child.
            oCurrentPlot = oPlotTemplate.Item(lPlotNum)
            With oCurrentPlot
                ' changed comparing from object, to comparing string value comparison logic by change in
                ' loading template process. this comparison was changed because two object of same type 
                ' have reference not equal and hence even though they were equal in the field comparison false is  return
                ' by underlying function.
                ' Before this logic ChangeUniverse was not resetting at time load template on other screen.
                If .ProgID = oSystemPlot.ProgID And .Type = oSystemPlot.PlotType And (.PlotArea = oSystemPlot.PlotArea Or .PlotArea = enuPCDChartZone.enuChartZoneNone) _
                    AndAlso .Plottable.CompareTo(CType(oSystemPlot.GetChild, ZenveLor.IZalviRo)) = 0 Then
                    Call oPlotTemplate.Dispose()
                    Return lPlotNum
                End If
            End With
        Next

        If Not oPlotTemplate Is Nothing Then
            Call oPlotTemplate.Dispose()
        End If
        Return -1
    End Function


    ''' <summary>
    ''' Stop and pattern plots always count as signals-based; other plots take the child's
    ''' SignalsBased flag.
    ''' </summary>
    Private Function IsSignalsBasedPlot(ByVal oPlot As IOTSystemPlotEx) As Boolean

        If oPlot.PlotType = enuPlotType.enuPlotTypeStops Or oPlot.PlotType = enuPlotType.enuPlotTypePatterns Then
            IsSignalsBasedPlot = True
        Else
            ' A plot without a child, or whose child is not an IZalviRo, counts as data-based.
            If oPlot.GetChild Is Nothing Then Exit Function
            If Not TypeOf oPlot.GetChild Is IZalviRo Then Exit Function
            With CType(oPlot.GetChild, ZenveLor.IZalviRo)
                IsSignalsBasedPlot = .SignalsBased
            End With
        End If

    End Function

#Region " CHART CORE VARIABLE/CONTROLS - do not change without care "

	''' <summary>
	''' Clamps a point into the device rectangle of the given chart area: X between fOriginX and
	''' fOriginX + fWidth, Y between fOriginY + fHeight and fOriginY. For example, with fOriginY 400
	''' and fHeight -300, a Y of 450 becomes 400 and a Y of 50 becomes 100.
	''' </summary>
	Private Sub ValidateCoordinates(ByVal nChartArea As enuChartArea, ByRef fX As Single, ByRef fY As Single)
		Dim tDevScale As tScale

		tDevScale = matScales(nChartArea).tDevScale
		If fX < tDevScale.fOriginX Then
			fX = tDevScale.fOriginX
		End If

		If fX > tDevScale.fOriginX + tDevScale.fWidth Then
            fX = CType(tDevScale.fOriginX + tDevScale.fWidth, Single)
		End If

		If fY > tDevScale.fOriginY Then
			fY = tDevScale.fOriginY
		End If

		If fY < tDevScale.fOriginY + tDevScale.fHeight Then
            fY = CType(tDevScale.fOriginY + tDevScale.fHeight, Single)
		End If
	End Sub

	''' <summary>
	''' Draws without the right-hand margin by passing False to the fuller overload.
	''' </summary>
	Private Function DrawClipLine(ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, _
	 ByVal lColor As Integer, ByVal lArea As enuChartArea, ByVal nLineStyle As enuLineStyle) As Boolean
		Return DrawClipLine(False, fX1, fY1, fX2, fY2, lColor, lArea, nLineStyle)
	End Function

	''' <summary>
	''' Draws a line clipped to the chart area and returns True only when something was drawn.
	''' </summary>
	Private Function DrawClipLine(ByVal bAllowmargin As Boolean, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, _
 ByVal lColor As Integer, ByVal lArea As enuChartArea, ByVal nLineStyle As enuLineStyle) As Boolean

		Dim lRight As Integer
		Dim fDevRight As Single

		If bAllowmargin = True Then
			' With the margin, the right edge moves past mlTBORightDate by the size of a negative
			' mfAdjustDateOffsetLabmode and back by DateOffsetPixelToTBO, e.g. 1000 - (-20) - 5 =
			' 1015; a positive offset is ignored.
			lRight = mlTBORightDate - CInt(TIIf(mfAdjustDateOffsetLabmode < 0, mfAdjustDateOffsetLabmode, 0)) - DateOffsetPixelToTBO
		Else
			lRight = mlTBORightDate
		End If
		' The right edge is converted in the primary chart's scale whatever lArea is.
		Call ConvertCoordinates(enuChartArea.enuPrimaryChart, True, lRight, 0, fDevRight, 0)
		' ClipLine may shorten the line to its visible part; when it returns False the line lies
		' outside the area and nothing is drawn.
		If ClipLine(bAllowmargin, fDevRight, fX1, fY1, fX2, fY2, lArea) = False Then Exit Function

		moPicture.LineStyle = nLineStyle
		moPicture.Line(0S, fX1, fY1, fX2, fY2, lColor)
        ' The style is reset to solid so later lines on the picture are not drawn in this one.
        moPicture.LineStyle = enuLineStyle.enuLineStyleSolid
		Return True

	End Function
    ''' <summary>
    ''' Draws a box without the right-hand margin by passing False to the fuller overload.
    ''' </summary>
    Private Sub DrawBox(ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, _
            ByVal lColor As Integer, ByVal lArea As enuChartArea, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Integer)
		DrawBox(False, fX1, fY1, fX2, fY2, lColor, lArea, nLineStyle, nLineWidth)

	End Sub


#End Region

End Class
