' A chart asks for a menu through RightClick, passing which menu it wants and the click point. The
' method records the chart window and point in moMenuWindow, mfMenuX and mfMenuY. It then shows
' either a templates menu filled by the template manager or the chart's own menu filled by
' CreateChartMenus. The chosen command arrives later in ChartTemplateChosen or moChartMenu_Click,
' which work on those recorded fields rather than on whichever chart is active then. Drawing-tool
' ids go to DrawCommand through a lookup table, plottables are added to the chart's template, and
' other commands act on the chart, its window or its template, with template edits passed through
' SaveAndApply.
Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.Runtime.InteropServices
Imports VTProcess110

''' <summary>
''' The charts' menus: a chart asks for its menu (a right click, its template button) through
''' IGalmeLiaMenuEvents, the launcher shows the chart's own menu (CChart.CreateChartMenus) or the
''' templates' menu (CChartTemplateMgr.InitContextMenu) and carries out the command chosen.
''' </summary>
Partial Public Class CVTMain
    Implements IGalmeLiaMenuEvents

    ''' <summary>
    ''' The one menu object whose Click event moChartMenu_Click handles; the chart fills it through
    ''' CreateChartMenus each time it is shown.
    ''' </summary>
    Private WithEvents moChartMenu As New VelnoMex.CContextMenu
    ''' <summary>
    ''' A new ContextMenu is built for each request for the templates menu; its items call
    ''' ChartTemplateChosen.
    ''' </summary>
    Private moTemplatesMenu As ContextMenu
    ''' <summary>The chart the menu was shown for, and where it was clicked.</summary>
    Private moMenuWindow As CChartWindow
    ''' <summary>
    ''' The click point in the chart window's coordinates; it later picks the chart zone for pane
    ''' commands and the price for a new alert.
    ''' </summary>
    Private mfMenuX, mfMenuY As Single

    ''' <summary>The chart's menu ids of the drawing tools.</summary>
    Private Shared ReadOnly mcolMenuDrawCommands As New Dictionary(Of String, enuDrawCommand)(StringComparer.OrdinalIgnoreCase) From {
        {"mnuAlert", enuDrawCommand.enuDrawTrendlineAlert}, {"mnuSupportAlert", enuDrawCommand.enuDrawSupResAlert},
        {"mnuEightsAlert", enuDrawCommand.enuDrawEightsAlert}, {"mnuSupport", enuDrawCommand.enuDrawSupport},
        {"mnuSegment", enuDrawCommand.enuDrawSegment}, {"mnuRay", enuDrawCommand.enuDrawRay}, {"mnuLine", enuDrawCommand.enuDrawLine},
        {"mnuEights", enuDrawCommand.enuDrawEights}, {"mnuRewardRisk", enuDrawCommand.enuDrawRewardRisk},
        {"mnuFulcrum", enuDrawCommand.enuDrawFulcrum}, {"mnuFibonacciRetracement", enuDrawCommand.enuDrawFibonacciRetracement},
        {"mnuTextLabel", enuDrawCommand.enuDrawText}, {"mnuLongSignal", enuDrawCommand.enuDrawLongSignal},
        {"mnuShortSignal", enuDrawCommand.enuDrawShortSignal}, {"mnuReinforcingLongSignal", enuDrawCommand.enuDrawReinforcingLongSignal},
        {"mnuReinforcingShortSignal", enuDrawCommand.enuDrawReinforcingShortSignal}, {"mnuPitchfork", enuDrawCommand.enuPitchfork},
        {"mnuCyclelines", enuDrawCommand.enuDrawCycleLines}, {"mnuFibArcs", enuDrawCommand.enuFibonacciArc},
        {"mnuFibExts", enuDrawCommand.enuDrawFibonacciExt}, {"mnuGannFan", enuDrawCommand.enuGannFan},
        {"mnuRegressionChannel", enuDrawCommand.enuRegressionChannel}, {"mnuTironeLevels", enuDrawCommand.enuTironeLevels},
        {"mnuDrawArc", enuDrawCommand.enuDrawArc}, {"mnuDrawArrow", enuDrawCommand.enuDrawArrow}, {"mnuDrawEllipse", enuDrawCommand.enuDrawEllipse},
        {"mnuDrawParallellines", enuDrawCommand.enuDrawParallelLines}, {"mnuDrawRectangle", enuDrawCommand.enuDrawRectangle},
        {"mnuDrawVline", enuDrawCommand.enuDrawVLine}, {"mnuSineWave", enuDrawCommand.enuDrawSineWave}}

    ''' <summary>A chart asks for a menu at a point of its window (the chart worked with last).</summary>
    Private Sub ChartRightClick(ByVal nMenu As IGalmeLiaMenuEvents.enuChartRightClick, ByVal fX As Single, ByVal fY As Single) Implements IGalmeLiaMenuEvents.RightClick
        Dim sNative As String = String.Empty
        Try
            ' Both menus need a WinForms Control to show on, so nothing appears without an active
            ' chart whose window is one.
            If moActive Is Nothing OrElse Not TypeOf moActive.Window Is Control Then Exit Sub
            ' These are stored before either menu shows because the click handlers run later and
            ' must act on this chart and point, even if another chart becomes active meanwhile.
            moMenuWindow = moActive
            mfMenuX = fX : mfMenuY = fY
            Dim oControl As Control = CType(moActive.Window, Control)
            If nMenu = IGalmeLiaMenuEvents.enuChartRightClick.enuChartRightClickTemplates Then
                moTemplatesMenu = New ContextMenu
                ' The manager is given the chart's current template name and ChartTemplateChosen
                ' as the handler for every item it adds.
                moLaunch.moChartTemplateMgr.InitContextMenu(moTemplatesMenu, moActive.Chart.Template.Name, AddressOf ChartTemplateChosen)
                moTemplatesMenu.Show(oControl, New Point(CInt(fX), CInt(fY)))
            Else
                moActive.Chart.CreateChartMenus(moChartMenu)
                moChartMenu.Show(oControl, CInt(fX), CInt(fY))
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, True)
        End Try
    End Sub

    Private Sub ChartTemplateChosen(ByVal sender As Object, ByVal e As EventArgs)
        ' The clicked item's text is used as the template name to look up.
        ApplyChartTemplate(moMenuWindow, CType(sender, MenuItem).Text)
    End Sub

    ''' <summary>The chart shows the template of that name.</summary>
    Private Sub ApplyChartTemplate(ByVal oWindow As CChartWindow, ByVal sName As String)
        Dim oTemplate As CyraLia.CChartTemplate = moLaunch.moChartTemplateMgr.GetTemplate(sName, False)
        ' An unknown template name, or a menu with no recorded window, leaves the chart unchanged.
        If oWindow Is Nothing OrElse oTemplate Is Nothing Then Exit Sub
        oWindow.Chart.Template = oTemplate
        oWindow.Chart.ApplyTemplate(True, True, CyraLia.CChartTemplate.enuTemplateUpdate.enuAll)
        oWindow.Render()
    End Sub

    ''' <summary>A command of the chart's menu, by the id CreateChartMenus gave it.</summary>
    Private Sub moChartMenu_Click(ByVal sParentId As String, ByVal sId As String) Handles moChartMenu.Click
        Dim sNative As String = String.Empty
        Try
            Dim oWindow As CChartWindow = moMenuWindow
            If oWindow Is Nothing Then Exit Sub
            Dim oChart As CyraLia.CChart = oWindow.Chart
            ' The zone under the recorded click point is found once here; only the colour-chart
            ' and pane insert/remove commands use it.
            Dim nZone As enuPCDChartZone = oChart.ChartZoneFromPoint(mfMenuX, mfMenuY)
            ' Drawing-tool ids are matched first, whatever submenu they came from, and end the
            ' handler without rendering.
            If mcolMenuDrawCommands.ContainsKey(sId) Then
                DrawCommand(mcolMenuDrawCommands(sId))
                Exit Sub
            End If
            ' Under the add submenus the id is a key into the engine's collections of indicators,
            ' systems or measurements, and the value found is the ProgID to create.
            Select Case sParentId
                Case "mnuAddIndicator" : AddChartPlot(oWindow, VTVotingEngine110.modSDK.gcolAllIndicators(sId), enuPlotType.enuPlotTypeIndicator, False) : Exit Sub
                Case "mnuAddHeatmap" : AddChartPlot(oWindow, VTVotingEngine110.modSDK.gcolAllIndicators(sId), enuPlotType.enuPlotTypeIndicator, True) : Exit Sub
                Case "mnuAddSystem" : AddChartPlot(oWindow, VTVotingEngine110.modSDK.gcolAllSystems(sId), enuPlotType.enuPlotTypeSystem, False) : Exit Sub
                Case "mnuAddMeasurement" : AddChartPlot(oWindow, VTVotingEngine110.modSDK.gcolAllMeasurements(sId), enuPlotType.enuPlotTypeMeasurement, False) : Exit Sub
            End Select
            ' Any parent id beginning with mnuTemplateApply, in any letter case, marks a template
            ' name held in the item id.
            If sParentId.StartsWith("mnuTemplateApply", StringComparison.OrdinalIgnoreCase) Then
                ApplyChartTemplate(oWindow, sId)
                Exit Sub
            End If
            Select Case sId
                Case "mnuAddAlert" : AddChartAlert(oWindow)
                Case "mnuPrint" : PrintChart(oWindow)
                Case "mnuRemoveSymbol"
                    With oWindow.Symbol
                        goWorld.RemoveSymbol(.sSymbol, .sCountry, .sExchange, .nSymbolType, .sGroup, True)
                    End With
                    RefreshFocusList()
                Case "mnuReloadData" : QueueSymbol(oWindow.Symbol, oWindow.Periodicity, oWindow.Compression, enuSymbolCommand.enuSymbolDownloadDataForced)
                Case "mnuViewAllSessions" : If Not oWindow.Data Is Nothing Then oWindow.Data.AllSessions = Not oWindow.Data.AllSessions
                Case "mnuPlotFloatingChart" : PlotFloating(oWindow.Symbol.sSymbol)
                Case "mnuColorChart"
                    ' Like the other template edits here, the change goes to the chart's own
                    ' template copy when editing makes one, and is then saved and refreshed.
                    oChart.SwitchToCustomIfApplicable()
                    oChart.Template.AddColorChartPane(nZone)
                    SaveAndApply(oChart.Template)
                Case "mnuAddQuickIndicator" : ShowDialogForm(New CyraLia.frmAddQuickIndicator)
                Case "mnuTradeScope" : oChart.EditTradeScope()
                Case "mnuPaneInsert" : oChart.PaneInsert(nZone)
                Case "mnuPaneRemove" : oChart.PaneRemove(nZone)
                Case "mnuPaneSizeEqual" : oChart.PaneSizeEqual()
                Case "mnuTemplateSaveAs" : SaveChartTemplateAs(oWindow)
                Case "mnuTemplateManage" : moLaunch.moChartTemplateMgr.Edit(AppPath & "VelmeVik.otd", goGlobals.Mode)
                Case "mnuSetAsAlertLine" : oChart.SetGraphAlert()
                ' A selected drawing takes precedence over a selected plot; with neither selected,
                ' nothing is edited.
                Case "mnuGraphProperties"
                    If Not CType(oChart, IOTGraphManager).SelectedGraph Is Nothing Then
                        oChart.EditActiveGraph()
                    ElseIf Not oChart.SelectedPlot Is Nothing Then
                        oChart.EditPlot(oChart.SelectedPlot, True)
                    End If
                Case "mnuDeleteGraph"
                    If Not CType(oChart, IOTGraphManager).SelectedGraph Is Nothing Then
                        oChart.DeleteGraph()
                    ElseIf Not oChart.SelectedPlot Is Nothing Then
                        oChart.SwitchToCustomIfApplicable()
                        If oChart.RemoveTemplatePlot(oChart.SelectedPlot) Then SaveAndApply(oChart.Template)
                    End If
                Case "mnuDeleteAllAnnotations" : oChart.DeleteAllGraphs()
            End Select
            ' Every command in the Select Case reaches this render, including ids that match no
            ' case. Paths that exit earlier skip it; ApplyChartTemplate renders on its own.
            oWindow.Render()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, True)
        End Try
    End Sub

    ''' <summary>
    ''' A plottable of the chart's menu joins the chart's template (its own copy when editing a chart
    ''' makes one), and every chart of the template plots it.
    ''' </summary>
    Private Sub AddChartPlot(ByVal oWindow As CChartWindow, ByVal sProgID As String, ByVal nType As enuPlotType, ByVal bHeatmap As Boolean)
        ' If no plottable can be created from the ProgID, the template is left unchanged.
        Dim oPlottable As CPlottableBase = VTVotingEngine110.CVotingEngineLib.CreatePlottableObject(sProgID)
        If oPlottable Is Nothing Then Exit Sub
        If bHeatmap Then oPlottable.MakeHeatmap()
        ' The chart switches first, so the plots read and written below belong to the template the
        ' chart will keep.
        oWindow.Chart.SwitchToCustomIfApplicable()
        Dim oTemplate As CyraLia.CChartTemplate = oWindow.Chart.Template
        Dim oPlots As New CyraLia.CPlotTemplateCollectionCore
        oTemplate.GetPlots(oPlots)
        Dim nSubProgID As Integer
        ' The new plot gets one more than the highest SubProgId among plots of the same ProgID,
        ' compared without regard to case. For example, existing SubProgIds 0 and 2 give 3, and no
        ' match gives 0.
        For nIndex As Integer = 0 To oPlots.Count - 1
            If String.Compare(oPlots.Item(nIndex).ProgID, sProgID, True) = 0 Then nSubProgID = Math.Max(nSubProgID, oPlots.Item(nIndex).SubProgId + 1)
        Next
        ' The plot is added with no chart zone; every chart of the template plots it once
        ' SaveAndApply refreshes the template.
        oPlots.Add(New CPlotTemplate(enuPCDChartZone.enuChartZoneNone, nType, CType(oPlottable, IZalviRo), sProgID, nSubProgID))
        oTemplate.SetPlots(oPlots)
        SaveAndApply(oTemplate)
    End Sub

    ''' <summary>The changed template is kept, and its charts show it.</summary>
    Private Shared Sub SaveAndApply(ByVal oTemplate As CyraLia.CChartTemplate)
        ' The template is saved first, then refreshed, so its charts show it.
        oTemplate.Save()
        oTemplate.Refresh()
    End Sub

    ''' <summary>A price alert on the chart's symbol, at the price clicked (else its last price).</summary>
    Private Sub AddChartAlert(ByVal oWindow As CChartWindow)
        Dim oSymbol As INSSymbol = CType(moLaunch.moSignalWatch, IOTSignalWatch).GetSymbol(oWindow.Symbol.sSymbol, oWindow.Symbol.sCountry)
        If oSymbol Is Nothing Then Exit Sub
        ' The symbol's last price is the default. It is replaced only when the click fell inside
        ' the price area, where the point is converted to a price and the date is set aside.
        Dim fPrice As Single = LastPrice(oWindow.Symbol)
        If oWindow.Chart.WithinArea(CyraLia.CChart.enuChartArea.enuChartAreaPrice, mfMenuX, mfMenuY, False) Then
            Dim fDate As Single
            oWindow.Chart.ConvertCoordinates(CyraLia.CChart.enuChartArea.enuChartAreaPrice, False, mfMenuX, mfMenuY, fDate, fPrice)
        End If
        Dim nAlertID As Integer
        goAlertManager.AddRegularAlert(oSymbol, fPrice, True, nAlertID)
    End Sub

    ''' <summary>The chart's picture, as the window shows it, goes to the printer.</summary>
    Private Sub PrintChart(ByVal oWindow As CChartWindow)
        Dim oControl As Control = CType(oWindow.Window, Control)
        ' The bitmap matches the window's client size. Both the bitmap and the document are
        ' disposed when the Using block ends, after Print has run the page handler.
        Using oBitmap As New Bitmap(oControl.ClientSize.Width, oControl.ClientSize.Height), oDocument As New Printing.PrintDocument
            oControl.DrawToBitmap(oBitmap, New Rectangle(Point.Empty, oBitmap.Size))
            oDocument.DocumentName = oWindow.Chart.GetTitle()
            ' The picture is drawn unscaled at the top-left of the page margins.
            AddHandler oDocument.PrintPage, Sub(sender, e) e.Graphics.DrawImage(oBitmap, e.MarginBounds.Location)
            oDocument.Print()
        End Using
    End Sub

    ''' <summary>The chart's template is copied under a new name, which the chart then shows.</summary>
    Private Sub SaveChartTemplateAs(ByVal oWindow As CChartWindow)
        Dim oMgr As CyraLia.CChartTemplateMgr = moLaunch.moChartTemplateMgr
        ' An empty answer, or Cancel, which returns an empty string, ends without change.
        Dim sName As String = Trim(InputBox(TL("Enter the name for the template"), TL("Save Template As")))
        If Len(sName) = 0 Then Exit Sub
        Dim sError As String = String.Empty
        ' A name the manager rejects shows the manager's own message. A valid name that already
        ' exists shows the exists message instead.
        If Not oMgr.ValidTemplateName(sName, sError) OrElse Not oMgr.GetTemplate(sName, False) Is Nothing Then
            MsgBox(If(Len(sError) > 0, sError, TL("The template '%1' already exists!", sName)), MsgBoxStyle.Exclamation, TL("Save Template As"))
            Exit Sub
        End If
        ' The copy must exist under the new name before ApplyChartTemplate looks it up by that
        ' name.
        oMgr.Duplicate(oWindow.Chart.Template, sName)
        ApplyChartTemplate(oWindow, sName)
    End Sub
End Class
