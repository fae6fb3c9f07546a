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

End Class
