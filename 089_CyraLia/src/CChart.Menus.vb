' Builds the chart's context menu as a tree of CMenuItem objects and then sets which entries are
' enabled and how some are captioned, based on the current selection and symbol. CreateChartMenus
' adds fixed entries, entries gated by goSecurity, and submenus that helper functions build from
' the global indicator, system and measurement collections and from the chart template tree. It
' then loads the finished tree into the caller's CContextMenu. Only after that does it look items
' up by id to set their state, so the ids used in both places must match. EditTradeScope shows the
' TradeScope settings dialog and saves the template if it changed. Option Compare Text makes the =
' and Select Case string comparisons here case-insensitive.
Option Compare Text
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports ZenveLor.modConstants
Imports ZenveLor.modEnums
Imports ZenveLor.modStatic
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports VelnoMex.modConstants
Imports VelnoMex.modEnumerations
Imports VelnoMex.modUtility
Imports VelnoMex.modUtilityMain
Imports VTGraphs110.modGlobals
Imports VTProcess110.modProcessMain
Imports System.Windows

Partial Public Class CChart
    Implements ZenveLor.IGalmeLia, ZenveLor.IOTGraph, ZenveLor.IOTDataNotify, ZenveLor.IOTAnalyzeNotify, ZenveLor.IOTPicture, ZenveLor.IOTGraphManager, ZenveLor.IOTGraphNotify, IDisposable

    ''' <summary>
    ''' Builds the whole new tree in oMenu before touching oChartMenu. The caller's object is then
    ''' disposed, re-initialized with that tree and adjusted, so the caller keeps the same instance
    ''' rather than getting a new one.
    ''' </summary>
    Public Sub CreateChartMenus(ByRef oChartMenu As VelnoMex.CContextMenu)
        Const ksROUTINE As String = "CreateChartsMenu"

        ' Passed to FilterNativeException in the catch filter and appended to the logged stack
        ' trace when the handler runs.
        Dim sMessage As String = String.Empty

        Try

            Dim oMenu As VelnoMex.CMenuItem, oSubMenu As VelnoMex.CMenuItem
            Dim oGraph As ZenveLor.IOTGraph
            Dim bSingleGraphSelected As Boolean
            Dim bSinglePlotSelected As Boolean
            Dim bITA As Boolean


            oMenu = New VelnoMex.CMenuItem
            oMenu.Initialize("Main Menu", "mnuChartMenu", False)


            oMenu.AddItem(TL("Add &Alert..."), "mnuAddAlert", False)
            oMenu("mnuAddAlert").Enabled = True

            oMenu.AddItem(TL("&Print"), "mnuPrint", False)

            oMenu.AddItem(TL("&Remove Symbol"), "mnuRemoveSymbol", False)
            ' This is only a first setting: the symbol checks further down can disable Remove
            ' Symbol again for custom baskets or unlocked symbols.
            oMenu("mnuRemoveSymbol").Enabled = goWorld.IsSymbolsListEditable
            oMenu.AddItem(TL("&Reload Data"), "mnuReloadData", False)

            ' The sessions entry appears only in real mode, with an RT profile and live data
            ' present. Its caption offers the opposite of the current state: with AllSessions True
            ' it reads "View Floor Sessions". Both captions share the id mnuViewAllSessions.
            If goGlobals.Mode = enuMode.REAL_MODE Then
                If goWorld IsNot Nothing AndAlso goWorld.IsRTProfile Then
                    If moRTData IsNot Nothing Then
                        If moRTData.AllSessions Then
                            oMenu.AddItem(TL("&View Floor Sessions"), "mnuViewAllSessions", False)
                        Else
                            oMenu.AddItem(TL("&View All Sessions"), "mnuViewAllSessions", False)
                        End If
                    End If
                End If
            End If

            oMenu.AddItem(TL("&Plot Floating Chart"), "mnuPlotFloatingChart", False)
            ' A caption of "-" adds a separator. Each separator here gets its own id, except the
            ' one before Delete, which uses an empty id.
            oMenu.AddItem("-", "mnuSep1", False)
            oMenu.AddItem(TL("Add Color Chart"), "mnuColorChart", False)
            oMenu.AddItem(TL("Add Quick Indicator"), "mnuAddQuickIndicator", False)

            ' Helpers return complete submenus. The indicator helper runs again below with
            ' bHeatmap True, so that list keeps only heatmap-capable indicators.
            oMenu.AddItem(CreateIndicatorsMenu(TL("Add Indicator"), "mnuAddIndicator", False))
            oMenu.AddItem(CreateSystemsMenu(TL("Add System"), "mnuAddSystem"))
            oMenu.AddItem(CreateMeasurementsMenu(TL("Add Measurement"), "mnuAddMeasurement"))

            If goSecurity.AuthorizedAdvancedCycleTrader Then
                oMenu.AddItem(CreateIndicatorsMenu(TL("Add Heatmap"), "mnuAddHeatmap", True))
            End If
            If goSecurity.AuthorizedTradeScope Then
                oMenu.AddItem(TL("Edit TradeScope"), "mnuTradeScope", False)
            End If

            ' oSubMenu is pointed at a fresh CMenuItem for each submenu, so reusing the variable
            ' does not change submenus already added to oMenu.
            oSubMenu = New VelnoMex.CMenuItem
            oSubMenu.Initialize(TL("Pane"), "mnuPane", False)
            oSubMenu.AddItem(TL("Insert"), "mnuPaneInsert", False)
            oSubMenu.AddItem(TL("Remove"), "mnuPaneRemove", False)
            oSubMenu.AddItem(TL("Size Equal"), "mnuPaneSizeEqual", False)

            oMenu.AddItem(oSubMenu)


            oSubMenu = New VelnoMex.CMenuItem
            oSubMenu.Initialize(TL("Template"), "mnuTemplate", False)
            ' The Apply submenu lists the templates from goChartTemplateMgr, with this chart's
            ' current template checked.
            oSubMenu.AddItem(CreateTemplateApplyMenu(Me, TL("Apply"), "mnuTemplateApply"))
            oSubMenu.AddItem(TL("Save As"), "mnuTemplateSaveAs", False)
            oSubMenu.AddItem("-", "mnuSep2", False)
            oSubMenu.AddItem(TL("Manage"), "mnuTemplateManage", False)

            oMenu.AddItem(oSubMenu)


            oSubMenu = New VelnoMex.CMenuItem
            oSubMenu.Initialize(TL("OptionFinder"), "mnuOptionFinder", False)
            oSubMenu.AddItem(TL("Target"), "mnuOptionFinderTarget", False)
            oSubMenu.AddItem(TL("Range"), "mnuOptionFinderRange", False)
            oSubMenu.AddItem(TL("Double Range"), "mnuOptionFinderDoubleRange", False)
            oMenu.AddItem(oSubMenu)
            ' The OptionFinder submenu is always shown; only its Enabled flag depends on
            ' AuthorizedOptionsModule.
            oSubMenu.Enabled = goSecurity.AuthorizedOptionsModule

            oMenu.AddItem("-", "mnuSep3", False)
            oMenu.AddItem(TL("Draw Trendline with A&lert..."), "mnuAlert", False)
            oMenu.AddItem(TL("Draw Support/Resistance line with Alert..."), "mnuSupportAlert", False)
            oMenu.AddItem(TL("Draw ""Rule of Eights"" with Alert..."), "mnuEightsAlert", False)

            oMenu.AddItem("-", "mnuSep4", False)
            oMenu.AddItem(TL("Draw &Support/Resistance Line"), "mnuSupport", False)
            oMenu.AddItem(TL("Draw Trendline Seg&ment"), "mnuSegment", False)
            oMenu.AddItem(TL("Draw &Trendline Ray"), "mnuRay", False)
            oMenu.AddItem(TL("Draw Trendline (&Full line)"), "mnuLine", False)
            oMenu.AddItem(TL("Draw ""Rule of &Eights"""), "mnuEights", False)
            oMenu.AddItem(TL("Draw Re&ward Risk"), "mnuRewardRisk", False)

            ' The Fulcrum entry appears when either of the two fulcrum authorizations is held.
            If goSecurity.AuthorizedFulcrum Or goSecurity.AuthorizedFulcrumBlock Then oMenu.AddItem(TL("Draw &Fulcrum"), "mnuFulcrum", False)

            oMenu.AddItem(TL("Draw &Fibonacci Retracement"), "mnuFibonacciRetracement", False)
            oMenu.AddItem(TL("Add Te&xt"), "mnuTextLabel", False)
            oSubMenu = New VelnoMex.CMenuItem
            oSubMenu.Initialize(TL("Add Si&gnal"), "mnuAddSignal", False)

            oSubMenu.AddItem(TL("&Long"), "mnuLongSignal", False)
            oSubMenu.AddItem(TL("&Short"), "mnuShortSignal", False)
            oSubMenu.AddItem(TL("&Reinforcing Long"), "mnuReinforcingLongSignal", False)
            oSubMenu.AddItem(TL("R&einforcing Short"), "mnuReinforcingShortSignal", False)
            oMenu.AddItem(oSubMenu)

            ' bITA is set to True just above, so the line-study and drawing submenus are always
            ' added.
            bITA = True
            If bITA Then
                oSubMenu = New VelnoMex.CMenuItem
                oSubMenu.Initialize(TL("Add L&ine Study"), "mnuAddLineStudy", False)
                oSubMenu.AddItem(TL("Andrew's Pitchfork"), "mnuPitchfork", False)
                oSubMenu.AddItem(TL("Cycle Lines"), "mnuCyclelines", False)
                oSubMenu.AddItem(TL("Fibonacci Arcs"), "mnuFibArcs", False)
                oSubMenu.AddItem(TL("Fibonacci Exts"), "mnuFibExts", False)
                oSubMenu.AddItem(TL("Gann Fan"), "mnuGannFan", False)
                oSubMenu.AddItem(TL("Raff Regression"), "mnuRegressionChannel", False)
                oSubMenu.AddItem(TL("Tirone Levels"), "mnuTironeLevels", False)
                oMenu.AddItem(oSubMenu)

                oSubMenu = New VelnoMex.CMenuItem
                oSubMenu.Initialize(TL("Add Drawing"), "mnuAddDrawing", False)
                oSubMenu.AddItem(TL("Arc"), "mnuDrawArc", False)
                oSubMenu.AddItem(TL("Arrow"), "mnuDrawArrow", False)
                oSubMenu.AddItem(TL("Ellipse"), "mnuDrawEllipse", False)
                oSubMenu.AddItem(TL("Parallel Lines"), "mnuDrawParallellines", False)
                oSubMenu.AddItem(TL("Rectangle"), "mnuDrawRectangle", False)
                oSubMenu.AddItem(TL("V Line"), "mnuDrawVline", False)
                ' Sine Wave sits inside the drawing submenu but is added only for
                ' AuthorizedAdvancedCycleTrader.
                If goSecurity.AuthorizedAdvancedCycleTrader Then oSubMenu.AddItem(TL("Draw Sine Wave"), "mnuSineWave", False)
                oMenu.AddItem(oSubMenu)

            End If

            oMenu.AddItem("-", "mnuSep5", False)
            oMenu.AddItem(TL("Set as Alert L&ine..."), "mnuSetAsAlertLine", False)
            oMenu.AddItem(TL("Pr&operties..."), "mnuGraphProperties", False)
            oMenu.AddItem("-", "", False)
            oMenu.AddItem(TL("&Delete"), "mnuDeleteGraph", False)
            oMenu.AddItem(TL("Delete All"), "mnuDeleteAllAnnotations", False)

            ' The old contents are disposed before Initialize loads the new tree. Every lookup
            ' through oChartMenu.Menu below refers to items in that new tree.
            oChartMenu.Dispose()
            oChartMenu.Initialize(oMenu)

            ' SelectedGraph is read through this class's own IOTGraphManager implementation; it is
            ' Nothing when no graph is selected.
            oGraph = DirectCast(Me, ZenveLor.IOTGraphManager).SelectedGraph
            bSingleGraphSelected = oGraph IsNot Nothing

            bSinglePlotSelected = SelectedPlot IsNot Nothing


            ' Delete works on either kind of selection, so it is enabled when a graph or a plot is
            ' selected.
            oChartMenu.Menu("mnuDeleteGraph").Enabled = bSingleGraphSelected Or bSinglePlotSelected

            If bSingleGraphSelected Then
                ' Alert lines apply only to zigzag, line, support and eights graphs. The caption
                ' switches to "Reset Alert Line" when the graph's GP_AlertAcrossPane property is
                ' already True.
                If (oGraph.Type = enuGraphType.enuGraphTypeZigZag Or oGraph.Type = enuGraphType.enuGraphTypeLine Or
                        oGraph.Type = enuGraphType.enuGraphTypeSupport Or oGraph.Type = enuGraphType.enuGraphTypeEights) And bSingleGraphSelected Then
                    oChartMenu.Menu("mnuSetAsAlertLine").Enabled = True
                    oChartMenu.Menu("mnuSetAsAlertLine").Text =
                        TIIf(CBool(oGraph.GetProperties(enuGraphProps.GP_AlertAcrossPane)),
                        TL("Reset Alert Line"), TL("Set as Alert Line"))
                Else
                    oChartMenu.Menu("mnuSetAsAlertLine").Text = TL("Set as Alert Line")
                    oChartMenu.Menu("mnuSetAsAlertLine").Enabled = False
                End If
            Else
                ' The caption loses the ellipsis and access key it was created with, so the
                ' disabled item reads "Set as Alert Line".
                oChartMenu.Menu("mnuSetAsAlertLine").Text = TL("Set as Alert Line")
                oChartMenu.Menu("mnuSetAsAlertLine").Enabled = False
            End If

            ' A temporary CSymbol is resolved from the chart's symbol to inspect its path and
            ' format. The Finally block disposes it even if a check throws.
            Dim oSymbol As New VTProcess110.CSymbol

            oSymbol.SetSymbol(SymbolInfo.sSymbol, "CChart.CreateChartsMenu")

            Try
                ' Reload Data is disabled only when PathIndex is above 0 and Format is "M"; under
                ' Option Compare Text, "m" also matches. Every other format leaves it enabled.
                If (oSymbol.PathIndex > 0) Then
                    Select Case oSymbol.Format
                        Case "M"
                            oChartMenu.Menu("mnuReloadData").Enabled = False
                        Case Else
                    End Select
                End If

                ' Remove Symbol is forced off for custom baskets and whenever the lock type is not
                ' enuLockSymbolCurrent, whatever IsSymbolsListEditable said earlier.
                If (moDP.SymbolType = enuSymbolType.enuCustomBasket) OrElse mnLockType <> enuLockType.enuLockSymbolCurrent Then
                    oChartMenu.Menu("mnuRemoveSymbol").Enabled = False
                End If
            Finally
                oSymbol.Dispose()
            End Try


        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sMessage)
            ' Only exceptions for which FilterNativeException returns True are caught and logged.
            ' Any others pass up to the caller uncaught.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMessage, False)
        End Try

    End Sub

    Public Sub PlotOPtionContract()

        Const ksROUTINE As String = ""

        Dim sMessage As String = String.Empty

        Try


        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMessage, False)
        End Try

    End Sub

    Public Sub PlotOptionTradePlan()

        Const ksROUTINE As String = "PlotOptionTradePlan"

        Dim sMessage As String = String.Empty

        Try


        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMessage, False)
        End Try

    End Sub

    ''' <summary>
    ''' Works in two passes. The first sorts each eligible indicator into a category submenu held in
    ''' a SortedList. The second appends those submenus to the top item in key order. If the global
    ''' collection is Nothing, the caption-only item is returned with no children.
    ''' </summary>
    Private Function CreateIndicatorsMenu(ByVal sCaption As String, ByVal sMenuId As String, ByVal bHeatmap As Boolean) As VelnoMex.CMenuItem
        Dim oMenu As VelnoMex.CMenuItem
        Dim oSubMenu As VelnoMex.CMenuItem
        Dim oInd As ZenveLor.CIndicatorBase
        Dim oItem As VelnoMex.CMenuItem
        Dim colCategories As New System.Collections.Generic.SortedList(Of String, VelnoMex.CMenuItem)
        Dim sCategory As String
        Dim sKey As String
        Dim sLastKey As String

        oMenu = New VelnoMex.CMenuItem
        oMenu.Initialize(sCaption, sMenuId, False)

        If VTVotingEngine110.modSDK.gcolAllIndicatorObjects Is Nothing Then Return oMenu
        For i As Integer = 0 To VTVotingEngine110.modSDK.gcolAllIndicatorObjects.Count - 1
            oInd = CType(VTVotingEngine110.modSDK.gcolAllIndicatorObjects.Item(VTVotingEngine110.modSDK.gcolAllIndicatorObjects.Keys(i)), ZenveLor.CIndicatorBase)
            ' AndAlso binds tighter than OrElse, so the test reads Authorized OrElse (not
            ' PairTrader AndAlso not "Detrend"). An authorized user therefore also sees Detrend;
            ' anyone else loses both PairTrader indicators and Detrend.
            If goSecurity.AuthorizedPairTrader() OrElse Not oInd.Name.StartsWith("PairTrader", System.StringComparison.CurrentCultureIgnoreCase) AndAlso
                Not oInd.Name = "Detrend" Then
                If Not oInd.Proprietary Then
                    ' IIf evaluates both branches, so SupportsHeatmap and Cloud are read even when
                    ' bHeatmap is False. In that case the test always passes.
                    If CBool(IIf(bHeatmap, oInd.SupportsHeatmap And Not oInd.Cloud, True)) Then
                        ' A Nothing or empty MenuCategory falls back to a bucket chosen by the
                        ' first letter of the upper-cased name. For example, "RSI" goes to "Q-S",
                        ' and a name starting with a digit goes to "Other".
                        sCategory = If(oInd.MenuCategory, String.Empty)
                        If sCategory.Length = 0 Then
                            Select Case oInd.Name.ToUpper.Chars(0)
                                Case "A"c, "B"c, "C"c : sCategory = "A-C"
                                Case "D"c, "E"c, "F"c, "G"c, "H"c, "I"c, "J"c : sCategory = "D-J"
                                Case "K"c, "L"c, "M"c : sCategory = "K-M"
                                Case "N"c, "O"c, "P"c : sCategory = "N-P"
                                Case "Q"c, "R"c, "S"c : sCategory = "Q-S"
                                Case "T"c, "U"c : sCategory = "T-U"
                                Case "V"c, "W"c, "X"c, "Y"c, "Z"c : sCategory = "V-Z"
                                Case Else : sCategory = "Other"
                            End Select
                            sKey = sCategory
                        Else
                            ' Named categories are keyed "ZZZZ_" plus the name so they sort after
                            ' all letter buckets, while their caption and id stay the plain name.
                            ' Under the SortedList ordering, "Other" lands between "N-P" and
                            ' "Q-S".
                            sKey = "ZZZZ" & "_" & sCategory
                        End If
                        ' Indicators that share a key share one submenu, created when the first of
                        ' them arrives.
                        If colCategories.ContainsKey(sKey) Then
                            oSubMenu = colCategories.Item(sKey)
                        Else

                            oSubMenu = New VelnoMex.CMenuItem
                            oSubMenu.Initialize(sCategory, sCategory, False)
                            colCategories.Add(sKey, oSubMenu)
                        End If
                        ' The flag is True when the submenu already holds a nonzero multiple of
                        ' mnCHEVRONWIDTHPX items. ParentId records sMenuId because the same
                        ' indicator name is used as the item id under both Add Indicator and Add
                        ' Heatmap.
                        oItem = oSubMenu.AddItem("&" & oInd.Name, oInd.Name, oSubMenu.Count > 0 And oSubMenu.Count Mod mnCHEVRONWIDTHPX = 0)
                        oItem.ParentId = sMenuId
                    End If
                End If
            End If
        Next i

        ' sLastKey tracks the previous key, so exactly one separator goes before the first "ZZZZ"
        ' key. If there are no letter buckets at all, that separator becomes the first child.
        sLastKey = ""
        For i As Integer = 0 To colCategories.Count - 1
            If colCategories.Keys(i).StartsWith("ZZZZ") AndAlso Not sLastKey.StartsWith("ZZZZ") Then oMenu.AddItem("-", "SplitterIndicators1", False)
            oSubMenu = colCategories.Item(colCategories.Keys(i))
            oMenu.AddItem(oSubMenu)
            sLastKey = colCategories.Keys(i)
        Next i
        Return oMenu
    End Function


    ''' <summary>
    ''' Mirrors CreateIndicatorsMenu but first re-sorts the systems by ShortName. Filtering here
    ''' looks only at Proprietary. If two systems share a ShortName, colSortedSystems.Add throws
    ''' ArgumentException.
    ''' </summary>
    Private Function CreateSystemsMenu(ByVal sCaption As String, ByVal sMenuId As String) As VelnoMex.CMenuItem
        Dim oMenu As VelnoMex.CMenuItem
        Dim oSubMenu As VelnoMex.CMenuItem
        Dim colCategories As New SortedList(Of String, VelnoMex.CMenuItem)
        Dim colSortedSystems As New System.Collections.Generic.SortedList(Of String, ZenveLor.CSystemBase)
        Dim oSystem As ZenveLor.CSystemBase
        Dim oItem As VelnoMex.CMenuItem
        Dim sCategory As String
        Dim sKey As String
        Dim sLastKey As String


        oMenu = New VelnoMex.CMenuItem
        oMenu.Initialize(sCaption, sMenuId, False)

        If VTVotingEngine110.modSDK.gcolAllSystemObjects Is Nothing Then Return oMenu


        'Sort the systems by shortname as they are obtained from COK sorted by longname.
        For i As Integer = 0 To VTVotingEngine110.modSDK.gcolAllSystemObjects.Count - 1
            oSystem = CType(VTVotingEngine110.modSDK.gcolAllSystemObjects.Item(VTVotingEngine110.modSDK.gcolAllSystemObjects.Keys(i)), ZenveLor.CSystemBase)
            colSortedSystems.Add(oSystem.ShortName, oSystem)
        Next i

        ' The bound uses the source Count, which equals colSortedSystems.Count once every Add
        ' above has succeeded.
        For i As Integer = 0 To VTVotingEngine110.modSDK.gcolAllSystemObjects.Count - 1
            oSystem = colSortedSystems.Item(colSortedSystems.Keys(i))
            If Not oSystem.Proprietary Then
                sCategory = If(oSystem.MenuCategory, String.Empty)
                If sCategory.Length = 0 Then
                    Select Case oSystem.ShortName.ToUpper.Chars(0)
                        Case "A"c, "B"c, "C"c : sCategory = "A-C"
                        Case "D"c, "E"c, "F"c, "G"c, "H"c, "I"c, "J"c : sCategory = "D-J"
                        Case "K"c, "L"c, "M"c : sCategory = "K-M"
                        Case "N"c, "O"c, "P"c : sCategory = "N-P"
                        Case "Q"c, "R"c, "S"c : sCategory = "Q-S"
                        Case "T"c, "U"c : sCategory = "T-U"
                        Case "V"c, "W"c, "X"c, "Y"c, "Z"c : sCategory = "V-Z"
                        Case Else : sCategory = "Other"
                    End Select
                    sKey = sCategory
                Else
                    sKey = "ZZZZ" & "_" & sCategory
                End If
                If colCategories.ContainsKey(sKey) Then
                    oSubMenu = colCategories.Item(sKey)
                Else
                    oSubMenu = New VelnoMex.CMenuItem
                    oSubMenu.Initialize(sCategory, sCategory, False)
                    colCategories.Add(sKey, oSubMenu)
                End If
                ' Each caption shows the ShortName, a tab, then the full Name; the id is the
                ' ShortName alone.
                oItem = oSubMenu.AddItem("&" & oSystem.ShortName & " " & vbTab & oSystem.Name, oSystem.ShortName, oSubMenu.Count > 0 And oSubMenu.Count Mod mnCHEVRONWIDTHPX = 0)
                oItem.ParentId = sMenuId
            End If
        Next i

        sLastKey = ""
        For i As Integer = 0 To colCategories.Count - 1
            If colCategories.Keys(i).StartsWith("ZZZZ") AndAlso Not sLastKey.StartsWith("ZZZZ") Then oMenu.AddItem("-", "SplitterSystems1", False)
            oSubMenu = colCategories.Item(colCategories.Keys(i))
            oMenu.AddItem(oSubMenu)
            sLastKey = colCategories.Keys(i)
        Next i

        Return oMenu
    End Function

    ''' <summary>
    ''' Lists each measurement key directly under the caption item, with no category grouping. The
    ''' key serves as both caption and id.
    ''' </summary>
    Private Function CreateMeasurementsMenu(ByVal sCaption As String, ByVal sMenuId As String) As VelnoMex.CMenuItem
        Dim oMenu As VelnoMex.CMenuItem
        Dim sTitle As String = ""

        oMenu = New VelnoMex.CMenuItem
        oMenu.Initialize(sCaption, sMenuId, False)

        If VTVotingEngine110.modSDK.gcolAllMeasurements Is Nothing Then Return oMenu
        For i As Integer = 0 To VTVotingEngine110.modSDK.gcolAllMeasurements.Count - 1
            sTitle = CStr(VTVotingEngine110.modSDK.gcolAllMeasurements.GetKey(i))
            ' The flag uses the index, so item 0 is never flagged, and items at nonzero multiples
            ' of mnCHEVRONWIDTHPX are.
            oMenu.AddItem("&" & sTitle, sTitle, i > 0 And i Mod mnCHEVRONWIDTHPX = 0)
        Next i
        Return oMenu
    End Function

    ''' <summary>
    ''' Creates templates menu for Chart properties and chart menu. Uses common form.
    ''' </summary>
    ''' <param name="sCaption">Caption for Templates menu item.</param>
    ''' <param name="sMenuId">name of first "template" menu item.</param>
    ''' <returns>Menu item for menu.</returns>
    Private Function CreateTemplateApplyMenu(ByVal oChart As CChart, ByVal sCaption As String, ByVal sMenuId As String) As VelnoMex.CMenuItem
        Dim oMenu As VelnoMex.CMenuItem

        oMenu = New VelnoMex.CMenuItem
        oMenu.Initialize(sCaption, sMenuId, False)

        ' The template tree comes from the global goChartTemplateMgr, and the current name from
        ' oChart, which is Me at the only call here.
        SetTemplatesMenu(oMenu, goChartTemplateMgr.TemplateTree, oChart.Template.Name)
        Return oMenu
    End Function

    ''' <summary>
    ''' Adds chart templates to templates menu.
    ''' </summary>
    ''' <param name="oMenu">The menu item to add to.</param>
    ''' <param name="oTemplateTree">The Dir in the menu tree.</param>
    ''' <param name="sCurrentTemplate">The current template name.</param>
    ''' <remarks>Recurses oTempaltes tree and all directories.</remarks>
    Private Sub SetTemplatesMenu(ByVal oMenu As VelnoMex.CMenuItem, ByVal oTemplateTree As CDirectoryTree, ByVal sCurrentTemplate As String)
        Dim oItem As VelnoMex.CMenuItem
        ' Directories become submenus whose ids chain from the parent's id. For example,
        ' "mnuTemplateApply" with directory "Stocks" gives "mnuTemplateApply_Stocks", and a
        ' subdirectory "Daily" inside it gives "mnuTemplateApply_Stocks_Daily".
        For i As Integer = 0 To oTemplateTree.NumItems - 1
            If oTemplateTree.Item(i).IsDirectory Then
                ' Only directories with no items at all are skipped. A directory holding just
                ' empty subdirectories still gets a submenu, which is then left empty.
                If oTemplateTree.Item(i).NumItems <> 0 Then
                    oItem = New VelnoMex.CMenuItem
                    oItem.Initialize(oTemplateTree.Item(i).Name, oMenu.Id & "_" & oTemplateTree.Item(i).Name, False)
                    oMenu.AddItem(oItem)
                    SetTemplatesMenu(oItem, oTemplateTree.Item(i), sCurrentTemplate)
                End If
            Else
                ' The break flag counts by index within this directory, directory entries
                ' included. StrComp with CompareMethod.Text checks the current template regardless
                ' of case.
                oMenu.AddItem(oTemplateTree.Item(i).Name, oTemplateTree.Item(i).Name, i > 0 And i Mod mnCHEVRONWIDTHPX = 0)
                oMenu.Item(oTemplateTree.Item(i).Name).Checked = StrComp(oTemplateTree.Item(i).Name, sCurrentTemplate, CompareMethod.Text) = 0
            End If
        Next
    End Sub

    ''' <summary>
    ''' Displays the Trade Scope Settings dialog.
    ''' </summary>
    Public Sub EditTradeScope()
        Const ksROUTINE As String = "EditTradeScope"
        Dim sMessage As String = String.Empty
        Try

            ' Returns without showing anything when TradeScope is not authorized, matching the
            ' rule that adds the menu entry only for authorized users.
            If Not goSecurity.AuthorizedTradeScope() Then : Exit Sub : End If

            ' This runs before the dialog reads moTemplate, so the dialog starts from whatever
            ' template is current after the call.
            SwitchToCustomIfApplicable()
            Using oDlg As New frmTradeScopeSettings
            oDlg.Initialize(moTemplate)
            ' Values are copied back only on OK, and the template is saved only when that copy
            ' left it Dirty. The Using block disposes the dialog either way.
            If oDlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
                oDlg.GetValues(moTemplate)
                If moTemplate.Dirty Then moTemplate.Save()
            End If
            End Using

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sMessage)
            ' Uses the same native-exception filter as CreateChartMenus, so exceptions the filter
            ' rejects propagate to the caller.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf &
                     "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMessage, False)
        End Try
    End Sub

End Class 'End Of Class - CChart
