Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' What a chart draws over ACME's bars: a plot's own settings (right click > Properties), the
''' strategy's stops (Chart Options' Show stops) and the dynamic targets of its template.
''' </summary>
Public Class ChartPlotsStopsTargetsTests

    Private Shared Function Manager() As CyraLia.CChartTemplateMgr
        Return CType(modUtilityMain.goChartTemplateManager, CyraLia.CChartTemplateMgr)
    End Function

    Private Shared Function Plots(ByVal oChart As CyraLia.CChart) As IEnumerable(Of IOTSystemPlotEx)
        Return CType(ChartMouseTests.Member(oChart, "mcolPlots"), IEnumerable).Cast(Of IOTSystemPlotEx)()
    End Function

    Private Shared Sub RightClick(ByVal oWindow As Object, ByVal fX As Single, ByVal fY As Single)
        Dim nID As Short = CShort(ChartMouseTests.Member(oWindow, "WindowID"))
        Converted().FormMouseDown(nID, 2S, 0S, fX, fY)
        Converted().FormMouseUp(nID, 2S, 0S, fX, fY)
    End Sub

    Private Shared Function Render(ByVal oWindow As Object) As Drawing.Bitmap
        oWindow.GetType().GetMethod("Render", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(oWindow, Nothing)
        Return CType(ChartMouseTests.Member(ChartMouseTests.Member(oWindow, "moSurface"), "moBitmap"), Drawing.Bitmap)
    End Function

    ''' <summary>
    ''' A copy of the Default template (the shipped one is left as it is), shown by the chart and
    ''' edited in Chart Options by oEdit, which then closes them.
    ''' </summary>
    Friend Shared Function EditedCopy(ByVal oWindow As Object, ByVal sName As String, ByVal sTab As String, ByVal oEdit As Action(Of Form)) As CyraLia.CChartTemplate
        Manager().Duplicate(Manager().GetTemplate("Default", False), sName)
        Dim oTemplate As CyraLia.CChartTemplate = Manager().GetTemplate(sName, False)
        Dim oChart As CyraLia.CChart = ChartMouseTests.Chart(oWindow)
        oChart.Template = oTemplate
        oChart.ApplyTemplate(True, True, CyraLia.CChartTemplate.enuTemplateUpdate.enuAll)
        StrategiesToDoListTests.WithWindows(New Dictionary(Of String, Action(Of Form)) From {
                                                {"frmChartOptions", Sub(oForm)
                                                                        Dim tabsMain As TabControl = CType(Ctl(oForm, "tabsMain"), TabControl)
                                                                        tabsMain.SelectedTab = CType(Ctl(oForm, sTab), TabPage)
                                                                        Application.DoEvents()
                                                                        oEdit(oForm)
                                                                        CType(Ctl(oForm, "cmdClose"), Button).PerformClick()
                                                                    End Sub}},
                                            Sub() Manager().EditTemplate(oTemplate, Path.Combine(msDir, "VelmeVik.otd"), CyraLia.CChartTemplateMgr.enuTemplateCategory.enuDefault, goGlobals.Mode))
        Return oTemplate
    End Function

    ''' <summary>
    ''' Right click > Properties on the line of an indicator added from the chart's menu (Aroon)
    ''' opens its settings; Periods changed there redraws the line at once with the indicator's
    ''' values of the new period, and OK keeps the period in the chart's template.
    ''' </summary>
    <Fact>
    Public Sub PropertiesOnAPlotOpensItsSettingsWhereAChangedParameterRedrawsIt()
        Dim oWindow As Object = ChartMouseTests.OpenChart("ACME")
        Dim oChart As CyraLia.CChart = ChartMouseTests.Chart(oWindow)
        Dim oMenu As VelnoMex.CContextMenu = CType(ChartMouseTests.Member(Converted(), "moChartMenu"), VelnoMex.CContextMenu)
        Dim sErrors As String = LoggedErrors()
        Try
            RightClick(oWindow, 300, 150)
            ChartMouseTests.Items(oMenu.Menu("mnuAddIndicator").DropDownItems).First(Function(o) o.Text = "&Aroon").PerformClick()
            Render(oWindow)
            Dim sAroon As String = CStr(VTVotingEngine110.modSDK.gcolAllIndicators("Aroon"))
            Dim oPlot As IOTSystemPlotEx = Plots(oChart).Single(Function(p) p.ProgID = sAroon)
            ' A point of the Aroon Up line between its 0 and 100 (of the bars shown), where the user
            ' right clicks.
            Dim afUp25() As Single = CType(ChartMouseTests.Member(oPlot.GetGraph(1), "mafValue"), Single())
            Dim nStart As Integer = CInt(ChartMouseTests.Member(oPlot.GetGraph(1), "mnStartRec"))
            Dim nRec As Integer = nStart + Array.FindLastIndex(afUp25, Function(f) f > 30 AndAlso f < 70)
            Dim oPicture As IOTPicture = CType(oChart, IOTPicture)
            Dim nScale As Integer = oPlot.GetGraph(1).GraphScale
            RightClick(oWindow, oPicture.XUserToDev(oChart.DP.TBO(nRec), nScale), oPicture.YUserToDev(afUp25(nRec - nStart), nScale))
            Assert.Same(oPlot, oChart.SelectedPlot)

            Dim sTitle As String = Nothing, oRedrawn As Object = Nothing
            WhenShown(Function(f) TypeOf f Is CyraLia.frmPlottableSettings, Sub(f)
                                                                                sTitle = f.Text
                                                                                Controls(f).OfType(Of DataGridView)().First().Rows(0).Cells(1).Value = "10"
                                                                                ' Redrawn while the settings are still open.
                                                                                oRedrawn = Plots(oChart).Single(Function(p) p.ProgID = sAroon).GetGraph(1)
                                                                                CType(Ctl(f, "cmdOK"), Button).PerformClick()
                                                                            End Sub)
            oMenu.Menu("mnuGraphProperties").PerformClick()

            Assert.Equal("Settings for Aroon", sTitle)
            Dim oAroon10 As CIndicatorBase = VTVotingEngine110.CVotingEngineLib.CreateIndicatorObject(sAroon)
            oAroon10.ParameterValue(0) = 10
            Dim afUp10() As Single = Nothing, afDown10() As Single = Nothing, bSeparate As Boolean
            Assert.True(oAroon10.GetEntryFilterData(CType(oChart.DP, CNSDPBase), New VTIndi110.CIndicatorLib, afUp10, afDown10, bSeparate))
            Dim afDrawn() As Single = CType(ChartMouseTests.Member(oRedrawn, "mafValue"), Single())
            nStart = CInt(ChartMouseTests.Member(oRedrawn, "mnStartRec"))
            Assert.Equal(afUp10.Skip(nStart).Take(afDrawn.Length), afDrawn)
            Assert.NotEqual(afUp25, afDrawn)
            Dim oPlots As New CyraLia.CPlotTemplateCollectionCore
            oChart.Template.GetPlots(oPlots)
            Assert.Equal(10.0F, CType(Enumerable.Range(0, oPlots.Count).Select(Function(i) oPlots.Item(i)).Single(Function(o) o.ProgID = sAroon).Plottable, CPlottableBase).ParameterValue(0))
            Assert.Equal(sErrors, LoggedErrors())
        Finally
            ChartMouseTests.CloseChart(oWindow)
        End Try
    End Sub

    ''' <summary>
    ''' Properties on Aroon's line, Periods changed, then Cancel: the settings close at once without
    ''' asking to save (under Mono the form's Closing ran before the button's Click), and the line is
    ''' drawn with its period as before.
    ''' </summary>
    <Fact>
    Public Sub CancelInAPlotsPropertiesDiscardsTheChangeWithoutAsking()
        Dim oWindow As Object = ChartMouseTests.OpenChart("ACME")
        Dim oChart As CyraLia.CChart = ChartMouseTests.Chart(oWindow)
        Dim oMenu As VelnoMex.CContextMenu = CType(ChartMouseTests.Member(Converted(), "moChartMenu"), VelnoMex.CContextMenu)
        Dim oAsked As Timer = Nothing
        Try
            RightClick(oWindow, 300, 150)
            ChartMouseTests.Items(oMenu.Menu("mnuAddIndicator").DropDownItems).First(Function(o) o.Text = "&Aroon").PerformClick()
            Render(oWindow)
            Dim sAroon As String = CStr(VTVotingEngine110.modSDK.gcolAllIndicators("Aroon"))
            Dim afBefore() As Single = CType(ChartMouseTests.Member(Plots(oChart).Single(Function(p) p.ProgID = sAroon).GetGraph(1), "mafValue"), Single())
            Dim nAsked As Integer
            oAsked = WhenShown(Function(f) f.Text = "Save Changes?", Sub(f)
                                                                         nAsked += 1
                                                                         f.DialogResult = DialogResult.No
                                                                     End Sub, True)
            WhenShown(Function(f) TypeOf f Is CyraLia.frmPlottableSettings, Sub(f)
                                                                                Controls(f).OfType(Of DataGridView)().First().Rows(0).Cells(1).Value = "10"
                                                                                CType(Ctl(f, "cmdCancel"), Button).PerformClick()
                                                                            End Sub)
            oChart.EditPlot(Plots(oChart).Single(Function(p) p.ProgID = sAroon), True)

            Assert.Equal(0, nAsked)
            Dim oPlot As IOTSystemPlotEx = Plots(oChart).Single(Function(p) p.ProgID = sAroon)
            Assert.Equal(25.0F, CType(oPlot.GetChild, CPlottableBase).ParameterValue(0))
            Assert.Equal(afBefore, CType(ChartMouseTests.Member(oPlot.GetGraph(1), "mafValue"), Single()))
        Finally
            If Not oAsked Is Nothing Then oAsked.Dispose()
            ChartMouseTests.CloseChart(oWindow)
        End Try
    End Sub

    ''' <summary>
    ''' Show stops ticked in Chart Options on ACME analysed with the example strategy (its Orders
    ''' block's fixed loss and eights stops on): across each trade of the strategy shown on the
    ''' chart its fixed loss stop is drawn, 2% from the entry price.
    ''' </summary>
    <Fact>
    Public Sub ShowStopsDrawsTheStopsOfTheStrategysTrades()
        Program.Main()
        Directory.CreateDirectory(Path.Combine(msDir, "Strategies"))
        File.Copy(Path.Combine(msDir, "ExampleStrategy.ots"), Path.Combine(msDir, "Strategies", "Example.ots"), True)
        Converted().mnuFileOpenProfileClick("Default")
        Dim oWindow As Object = ChartMouseTests.OpenChart("ACME")
        Dim oChart As CyraLia.CChart = ChartMouseTests.Chart(oWindow)
        Try
            goOTProcessCallback.CmdRequestAddSymbolToAnalyze("", "", "ACME", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock,
                                                             enuSymbolCommand.enuSymbolAnalyze Or enuSymbolCommand.enuSymbolRunStrategies Or enuSymbolCommand.enuSymbolAnalyzeForceBT,
                                                             enuSymbolTestPriority.enuPriorityBulk, enuProcessRequire.None, enuNeuralNetworkPass.enuAnalyze)
            goOTProcessCallback.ProcessCommands(False, True)
            Dim sErrors As String = LoggedErrors()
            EditedCopy(oWindow, "Stops", "tabTrades", Sub(oForm) CType(Ctl(oForm, "chkShowStops"), CheckBox).Checked = True)
            Dim oImage As Drawing.Bitmap = Render(oWindow)

            Dim oStops As IOTSystemPlotEx = Plots(oChart).Single(Function(p) p.PlotType = enuPlotType.enuPlotTypeStops)
            Assert.True(oStops.NumGraphs > 0, LoggedErrors())
            Dim oPicture As IOTPicture = CType(oChart, IOTPicture)
            Dim nScale As Integer = oStops.GetGraph(1).GraphScale
            Dim nColor As Integer = VTVotingEngine110.CVotingEngineLib.CreateStopObject("VTStops110.CStops_FixedLoss").LineColorDefault(0).ToArgb And &HFFFFFF
            Dim oAnalyze As VTProcess110.CAnalyze = CType(ChartMouseTests.Member(oChart, "moAnalyze"), VTProcess110.CAnalyze)
            Dim aoOrders() As COrderStrategy = Nothing
            oAnalyze.SignalsPC(modUtilityMain.goVote.BestStrategy, enuPeriodicity.enuPeriodDaily, 1).GetOrders(enuPeriodicity.enuPeriodDaily, 1, aoOrders)
            Dim nChecked As Integer
            For Each oOrder As COrderStrategy In aoOrders.Where(Function(o) o.sSource = "Example" AndAlso o.nExitRec - o.nEntryRec >= 8)
                Dim nRec As Integer = (oOrder.nEntryRec + oOrder.nExitRec) \ 2
                Dim nX As Integer = CInt(oPicture.XUserToDev(oChart.DP.TBO(nRec), nScale))
                If nX < 4 OrElse nX >= oImage.Width - 4 Then Continue For
                ' The Orders block plots the trade over its span from its signal bar: the stop of the
                ' strategy's first fill in that span.
                Dim oFill As COrderStrategy = aoOrders.Where(Function(o) o.sSource = "Example" AndAlso o.nEntryRec >= oOrder.nSigEntryRec AndAlso o.nEntryRec <= oOrder.nExitRec).OrderBy(Function(o) o.nEntryRec).First()
                Dim fLevel As Single = oFill.fEntryValue * If(oFill.bLong, 0.98F, 1.02F)
                Dim nY As Integer = CInt(oPicture.YUserToDev(fLevel, nScale))
                ' A line across the bar (the bars' own red is upright).
                Assert.True(Enumerable.Range(nY - 2, 5).Any(Function(y) y >= 0 AndAlso y < oImage.Height AndAlso Enumerable.Range(nX - 4, 9).All(Function(x) (oImage.GetPixel(x, y).ToArgb And &HFFFFFF) = nColor)),
                            "trade " & oOrder.nEntryRec & "-" & oOrder.nExitRec & ": no stop at " & fLevel)
                nChecked += 1
            Next
            Assert.True(nChecked >= 2, "trades checked: " & nChecked)
            Assert.Equal(sErrors, LoggedErrors())
        Finally
            ChartMouseTests.CloseChart(oWindow)
            Manager().Delete("Stops")
        End Try
    End Sub

    ''' <summary>
    ''' Long targets (the Fibonacci method's three) chosen in ACME's template: refused by the
    ''' dynamic target licence, the chart draws none; behind that check they are drawn from the
    ''' swing ACME's bars end with (a low of the bars at the swing's bar), at 38, 50 and 62% of the
    ''' average swing above it.
    ''' </summary>
    <Fact>
    Public Sub TargetsChosenInTheTemplateAreDrawnFromTheBarsBehindTheLicenceCheck()
        Dim oWindow As Object = ChartMouseTests.OpenChart("ACME")
        Dim oChart As CyraLia.CChart = ChartMouseTests.Chart(oWindow)
        Dim sErrors As String = LoggedErrors()
        Try
            Dim oTemplate As CyraLia.CChartTemplate = EditedCopy(oWindow, "Targets", "tabTargets", Sub(oForm)
                                                                                                     CType(Ctl(oForm, "optDTLong"), RadioButton).Checked = True
                                                                                                     CType(Ctl(oForm, "cmbTargetMethod"), ComboBox).SelectedIndex = 0
                                                                                                     For Each sTarget As String In {"chkTarget1", "chkTarget2", "chkTarget3"}
                                                                                                         CType(Ctl(oForm, sTarget), CheckBox).Checked = True
                                                                                                     Next
                                                                                                 End Sub)
            Assert.Equal(enuTargetMode.enuLong, oTemplate.TargetMode)
            Assert.Null(ChartMouseTests.Member(oChart, "moTargetPlot"))
            ' Behind the licence check: the chart plots the template's targets.
            GetType(CyraLia.CChart).GetMethod("PlotTargets", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(oChart, Nothing)

            Dim oPlot As IOTSystemPlotEx = CType(ChartMouseTests.Member(oChart, "moTargetPlot"), IOTSystemPlotEx)
            Dim nLong As Integer = CType(oPlot.GetChild, CPlottableBase).ArrLineColor(2)
            Dim aoLines() As Object = Enumerable.Range(1, oPlot.NumGraphs).Select(Function(i) CObj(oPlot.GetGraph(i))).
                Where(Function(g) ChartMouseTests.Member(g, "mnType").ToString() = "enuTrendline" AndAlso CInt(ChartMouseTests.Member(g, "mlColor")) = nLong).ToArray()
            Assert.Equal(3, aoLines.Length)
            Dim fStartX As Single = CSng(ChartMouseTests.Member(aoLines(0), "mfX1")), fStartY As Single = CSng(ChartMouseTests.Member(aoLines(0), "mfY1"))
            Assert.All(aoLines, Sub(g) Assert.Equal(fStartX, CSng(ChartMouseTests.Member(g, "mfX1"))))
            Assert.All(aoLines, Sub(g) Assert.Equal(fStartY, CSng(ChartMouseTests.Member(g, "mfY1"))))
            ' The start is a low of ACME's bars, the lowest of the bars around it.
            Dim oDP As CNSDPBase = CType(oChart.DP, CNSDPBase)
            Dim nStart As Integer = Enumerable.Range(0, oDP.NumRec).Single(Function(r) oChart.DP.TBO(r) = fStartX)
            Assert.Equal(oDP.Low(nStart), fStartY)
            Assert.True(Enumerable.Range(Math.Max(0, nStart - 3), Math.Min(oDP.NumRec, nStart + 4) - Math.Max(0, nStart - 3)).All(Function(r) oDP.Low(r) >= fStartY))
            ' The three targets at 38, 50 and 62% of one swing height above it.
            Dim afHeights() As Single = aoLines.Select(Function(g) CSng(ChartMouseTests.Member(g, "mfY2")) - fStartY).OrderBy(Function(f) f).ToArray()
            Dim fSwing As Single = afHeights(1) / 0.5F
            Assert.True(fSwing > 0)
            Assert.Equal(0.38F * fSwing, afHeights(0), 3)
            Assert.Equal(0.62F * fSwing, afHeights(2), 3)
            Assert.Equal(sErrors, LoggedErrors())
        Finally
            ChartMouseTests.CloseChart(oWindow)
            Manager().Delete("Targets")
        End Try
    End Sub

End Class
