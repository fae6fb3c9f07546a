Imports System.IO
Imports System.Windows.Forms
Imports VTGraphs110

''' <summary>
''' The chart drawing tools at work: each is created and placed on a chart picture with the mouse
''' as the chart does it, drawn, saved and read back. The program folder is the built one, with
''' the icon and texture the tools load. COTGraphsLib reports errors the library caught, as the
''' voting engine's tests read it.
''' </summary>
Public Class DrawingTests
    Implements IDisposable

    Private ReadOnly moLib As New COTGraphsLib

    Public Sub New()
        VelnoMex.modAppUtils.AppPath = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(DrawingTests).Assembly.Location), "..", "..", "..", "..", "out"))
        Dim sLog As String = Path.Combine(Path.GetTempPath(), "vtgraphs-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sLog)
        moLib.InitError(sLog, "VTGraphs.log")
        moLib.ResetError()
        VelnoMex.goGlobals = New VelnoMex.CGlobals With {.Mode = enuMode.REAL_MODE}
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Assert.False(moLib.ErrorOccurred(), "the graphs library logged an error")
    End Sub

    ''' <summary>Bars 0 to 20 closing one point higher each bar from 10, high and low one away.</summary>
    Private Shared Function RisingBars() As CMadeData
        Return New CMadeData(Enumerable.Range(0, 21).Select(Function(i) New Single() {10 + i, 11 + i, 9 + i}).ToArray())
    End Function

    Private Shared Function NewChart(ByVal oDP As CMadeData, ByVal oGraph As CGraphBase) As CMadeChart
        Dim oChart As New CMadeChart(oDP, 20, 0, 40)
        oGraph.GraphScale = 1
        oChart.AddGraph(oGraph, enuPCDChartZone.enuChartZonePricePlot)
        Return oChart
    End Function

    ''' <summary>The lines drawn at the last paint, in prices and TBOs, handles left out.</summary>
    Private Shared Function Drawn(ByVal oChart As CMadeChart) As Single()()
        oChart.Lines.Clear()
        oChart.Texts.Clear()
        oChart.Paint()
        Return oChart.Lines.Where(Function(l) l.nFlags = 0).Select(Function(l) New Single() {
            CSng(Math.Round(oChart.XDevToUser(l.fX1, 1), 2)), CSng(Math.Round(oChart.YDevToUser(l.fY1, 1), 2)),
            CSng(Math.Round(oChart.XDevToUser(l.fX2, 1), 2)), CSng(Math.Round(oChart.YDevToUser(l.fY2, 1), 2))}).ToArray()
    End Function

    <Fact>
    Public Sub TrendLineHasItsValueAtABarAndShowsOnTheChart()
        Dim oLine As New CDrawTrendline
        oLine.SetProperties(enuGraphProp.enuGraphType, enuGraphType.enuGraphTypeLine)
        Dim oChart As CMadeChart = NewChart(RisingBars(), oLine)

        oChart.Place(oLine, 2, 10, 4, 12)
        Dim afLine() As Single = Drawn(oChart).Single()

        Assert.Equal(28.0!, afLine(1) + (20 - afLine(0)) * (afLine(3) - afLine(1)) / (afLine(2) - afLine(0)), 2)
        Assert.Equal(Color.Blue.ToArgb(), oChart.Picture.GetPixel(CInt(oChart.XUserToDev(10, 1)), CInt(oChart.YUserToDev(18, 1))).ToArgb())
        Assert.Equal(1, oChart.Changes)
    End Sub

    ''' <summary>
    ''' A segment stops at its points, a ray and a line run on to the plot's edge (0 and 40 are its
    ''' bottom and top), and a horizontal line runs from its first point to the right edge.
    ''' </summary>
    <Theory>
    <InlineData(enuGraphType.enuGraphTypeSegment, 2, 10, 4, 12)>
    <InlineData(enuGraphType.enuGraphTypeRay, 2, 10, 32, 40)>
    <InlineData(enuGraphType.enuGraphTypeLine, -8, 0, 32, 40)>
    <InlineData(enuGraphType.enuGraphTypeSupport, 2, 12, 20, 12)>
    Public Sub EachKindOfTrendLineEndsWhereItShould(ByVal nType As enuGraphType, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single)
        Dim oLine As New CDrawTrendline
        oLine.SetProperties(enuGraphProp.enuGraphType, nType)
        Dim oChart As CMadeChart = NewChart(RisingBars(), oLine)

        oChart.Place(oLine, 2, 10, 4, 12)

        Assert.Equal(New Single() {fX1, fY1, fX2, fY2}, Drawn(oChart).Single())
    End Sub

    <Fact>
    Public Sub FibonacciExtensionDrawsItsLevelsFromTheMove()
        Dim oFib As New CDrawFibonacciExt
        Dim oChart As CMadeChart = NewChart(RisingBars(), oFib)

        oChart.Place(oFib, 2, 10, 6, 20)
        Dim aafLines()() As Single = Drawn(oChart)

        ' Each level is the second point's price plus its ratio of the move: 20 + 0.618 * 10 and so on.
        Assert.Equal(New Single() {26.18, 30, 36.18}, aafLines.Take(3).Select(Function(a) a(1)).ToArray())
        Assert.Equal(New String() {"26.18", "61.8%", "30.00", "100%", "36.18", "161.8%"}, oChart.Texts.ToArray())
    End Sub

    ''' <summary>
    ''' The channel's middle line is the least-squares fit of the closes, also for a flat run, and
    ''' its sides stand off it by the bar that strays farthest: bar 2, whose high is 3 above its close.
    ''' </summary>
    <Theory>
    <InlineData(2.0!, 18.0!)>
    <InlineData(0.0!, 10.0!)>
    Public Sub RegressionChannelFitsTheClosesAndBoundsTheFarthestBar(ByVal fRise As Single, ByVal fEnd As Single)
        Dim oDP As New CMadeData(Enumerable.Range(0, 5).Select(Function(i) New Single() {10 + fRise * i, 10 + fRise * i + If(i = 2, 3, 1), 10 + fRise * i - 1}).ToArray())
        Dim oChannel As New CDrawRegressionChannel
        Dim oChart As CMadeChart = NewChart(oDP, oChannel)

        oChart.Place(oChannel, 0, 10, 4, 12)

        Assert.Equal(New Single()() {New Single() {0, 10, 4, fEnd}, New Single() {0, 7, 4, fEnd - 3}, New Single() {0, 13, 4, fEnd + 3}}, Drawn(oChart))
    End Sub

    ''' <summary>
    ''' Every drawing tool saves its settings and a new one built from them, as the chart rebuilds
    ''' saved drawings, saves the same bytes back.
    ''' </summary>
    <Theory>
    <InlineData(GetType(CDrawTrendline))>
    <InlineData(GetType(CDrawAlert))>
    <InlineData(GetType(CDrawArrow))>
    <InlineData(GetType(CDrawCycleLines))>
    <InlineData(GetType(CDrawEights))>
    <InlineData(GetType(CDrawEllipse))>
    <InlineData(GetType(CDrawFibonacciArc))>
    <InlineData(GetType(CDrawFibonacciExt))>
    <InlineData(GetType(CDrawFulcrum))>
    <InlineData(GetType(CDrawGannFan))>
    <InlineData(GetType(CDrawOutsideRange))>
    <InlineData(GetType(CDrawParallelLines))>
    <InlineData(GetType(CDrawPitchfork))>
    <InlineData(GetType(CDrawRectangle))>
    <InlineData(GetType(CDrawRegressionChannel))>
    <InlineData(GetType(CDrawRewardRisk))>
    <InlineData(GetType(CDrawSignal))>
    <InlineData(GetType(CDrawSineWave))>
    <InlineData(GetType(CDrawTarget))>
    <InlineData(GetType(CDrawTironeLevels))>
    <InlineData(GetType(CDrawVLine))>
    Public Sub SettingsSavedAreReadBack(ByVal oType As Type)
        Dim oDP As CMadeData = RisingBars()
        Dim oGraph As CGraphBase = CType(Activator.CreateInstance(oType), CGraphBase)
        Dim oChart As CMadeChart = NewChart(oDP, oGraph)
        oChart.Place(oGraph, 2, 14, 6, 10)
        oGraph.SetTag(7)
        Dim abySaved() As Byte = oGraph.GetSettings()

        Dim oCopy As CGraphBase = CType(Activator.CreateInstance(oType), CGraphBase)
        oCopy.SetSettings(abySaved)
        oCopy.GraphScale = 1
        oCopy.Initialize(oChart, oChart, oDP)

        Assert.Equal(abySaved, oCopy.GetSettings())
        Assert.Equal(oGraph.Type, oCopy.Type)
        Assert.Equal(7, CInt(oCopy.GetTag()))
    End Sub

    ''' <summary>
    ''' The alert lines keep their alert flag and its enabling through saving: the process part
    ''' reads them from the saved drawings by the common ids 108 and 109.
    ''' </summary>
    <Theory>
    <InlineData(GetType(CDrawTrendline))>
    <InlineData(GetType(CDrawAlert))>
    <InlineData(GetType(CDrawEights))>
    Public Sub AlertLinesKeepTheirAlertWhenSaved(ByVal oType As Type)
        Dim oGraph As CGraphBase = CType(Activator.CreateInstance(oType), CGraphBase)
        oGraph.SetProperties(enuTrendlineProp.enuLinePropAlert, True)
        oGraph.SetProperties(enuTrendlineProp.enuLinePropAlertEnabled, False)

        Dim oCopy As CGraphBase = CType(Activator.CreateInstance(oType), CGraphBase)
        oCopy.SetSettings(oGraph.GetSettings())

        Assert.True(CBool(oCopy.GetProperties(enuTrendlineProp.enuLinePropAlert)))
        Assert.False(CBool(oCopy.GetProperties(enuTrendlineProp.enuLinePropAlertEnabled)))
    End Sub

    <Fact>
    Public Sub AlertLineShowsTheAlertTextureOfTheProgramFolder()
        Dim oLine As New CDrawTrendline
        Dim oChart As CMadeChart = NewChart(RisingBars(), oLine)
        oChart.Place(oLine, 2, 10, 4, 12)
        oLine.SetProperties(enuTrendlineProp.enuLinePropAlert, True)

        oChart.Paint()

        Assert.Equal(VelnoMex.modAppUtils.AppPath & "\Textures\AlertGraph.bmp", oChart.Textures.Single())
    End Sub

    ''' <summary>
    ''' A line's settings dialog opens from the line, takes a new width and saves it into the line
    ''' when OK is pressed; the fulcrum has a dialog of its own.
    ''' </summary>
    <Theory>
    <InlineData(GetType(CDrawTrendline), "frmTrendLineSet", "UdLineWidth", enuTrendlineProp.enuLinePropWidth)>
    <InlineData(GetType(CDrawFulcrum), "frmFulcrumLineSet", "nudFulcrumLineWidth", enuFulcrumProp.enuLinePropFulcrumWidth)>
    Public Sub SettingsDialogOpensAndSavesTheLine(ByVal oType As Type, ByVal sDialog As String, ByVal sWidthBox As String, ByVal nWidthProperty As Short)
        Dim oLine As CGraphBase = CType(Activator.CreateInstance(oType), CGraphBase)
        Dim oChart As CMadeChart = NewChart(RisingBars(), oLine)
        oChart.Place(oLine, 2, 10, 4, 12)
        Dim nChanges As Integer = oChart.Changes
        Dim bShown As Boolean

        ' The user sets the width to 3 and presses OK.
        Using oUser As New Timer With {.Interval = 100}
            AddHandler oUser.Tick, Sub()
                                       Dim oForm As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Name = sDialog AndAlso f.Visible)
                                       If oForm Is Nothing Then Return
                                       oUser.Stop()
                                       bShown = True
                                       CType(oForm.Controls.Find(sWidthBox, True).Single(), NumericUpDown).Value = 3
                                       CType(oForm.Controls.Find("cmdOK", True).Single(), Button).PerformClick()
                                   End Sub
            oUser.Start()
            Assert.True(oLine.DoSettings(Nothing))
        End Using

        Assert.True(bShown)
        Assert.Equal(3, CInt(oLine.GetProperties(nWidthProperty)))
        Assert.True(oChart.Changes > nChanges, "the chart was not told of the change")
    End Sub

    ''' <summary>
    ''' A part the user dragged after placing, the parallel line's gap or the outside range's upper
    ''' band, is where it was put when the chart rebuilds the drawing from its saved settings.
    ''' </summary>
    <Theory>
    <InlineData(GetType(CDrawParallelLines), 2, 10, 6, 14, 4, 5.33!, 8.33!)>
    <InlineData(GetType(CDrawOutsideRange), 2, 30, 10, 10, 10, 21, 25)>
    Public Sub ADraggedPartIsKeptWhenTheDrawingIsSavedAndRebuilt(ByVal oType As Type, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal fGrabX As Single, ByVal fGrabY As Single, ByVal fDropY As Single)
        Dim oDP As CMadeData = RisingBars()
        Dim oGraph As CGraphBase = CType(Activator.CreateInstance(oType), CGraphBase)
        Dim oChart As CMadeChart = NewChart(oDP, oGraph)
        oChart.Place(oGraph, fX1, fY1, fX2, fY2)
        Dim aafPlaced()() As Single = Drawn(oChart)
        oChart.Place(oGraph, fGrabX, fGrabY, fGrabX, fDropY)
        Dim aafDragged()() As Single = Drawn(oChart)

        Dim oCopy As CGraphBase = CType(Activator.CreateInstance(oType), CGraphBase)
        oCopy.SetSettings(oGraph.GetSettings())

        Assert.NotEqual(aafPlaced, aafDragged)
        Assert.Equal(aafDragged, Drawn(NewChart(oDP, oCopy)))
    End Sub

    ''' <summary>
    ''' A fulcrum's band in percent is drawn where it was dragged: on a flat line at 20 (the close
    ''' before the last bar is 29) the upper band dragged to 25 is 25 percent of the line, so the
    ''' bands stand at 25 and 15.
    ''' </summary>
    <Fact>
    Public Sub FulcrumPercentBandIsDrawnWhereItWasDragged()
        Dim oFulcrum As New CDrawFulcrum
        Dim oChart As CMadeChart = NewChart(RisingBars(), oFulcrum)
        oChart.Place(oFulcrum, 2, 20, 2, 20)
        oFulcrum.SetProperties(enuFulcrumProp.enuLinePropFulcrumCushionActive, True)
        oFulcrum.SetProperties(enuFulcrumProp.enuLinePropFulcrumCushionUnit, IOrder.enuOffsetUnit.enuOffsetUnitPercent)
        oFulcrum.SetProperties(enuFulcrumProp.enuLinePropFulcrumCushion, 10)
        Dim fBand As Single = Drawn(oChart)(1)(1)

        oChart.Place(oFulcrum, 10, fBand, 10, 25)

        Assert.Equal(New Single()() {New Single() {2, 20, 20, 20}, New Single() {2, 25, 20, 25}, New Single() {2, 15, 20, 15}}, Drawn(oChart))
    End Sub

    ''' <summary>
    ''' An ellipse made an arc and then a plain ellipse again takes the ellipse defaults the user
    ''' saved on the chart, as the settings dialog saves them, when it is put on the chart.
    ''' </summary>
    <Fact>
    Public Sub EllipseSetBackFromArcTakesTheEllipseDefaults()
        Dim oSaved As New CDrawEllipse
        Dim oChart As CMadeChart = NewChart(RisingBars(), oSaved)
        oChart.Place(oSaved, 2, 10, 6, 14)
        oSaved.SetProperties(enuTrendlineProp.enuLinePropColor, ColorTranslator.ToOle(Color.Red))
        oChart.SetDefaultSettings(oSaved.Type, oSaved.GetSettings())

        Dim oEllipse As New CDrawEllipse
        oEllipse.Arc = True
        oEllipse.Arc = False
        oChart.AddGraph(oEllipse, enuPCDChartZone.enuChartZonePricePlot)

        Assert.Equal(ColorTranslator.ToOle(Color.Red), CInt(oEllipse.GetProperties(enuTrendlineProp.enuLinePropColor)))
    End Sub

    <Fact>
    Public Sub SineWaveIsDeletedByAPressOnIt()
        Dim oWave As New CDrawSineWave
        Dim oChart As CMadeChart = NewChart(RisingBars(), oWave)
        oChart.Place(oWave, 2, 10, 10, 20)

        Assert.False(oWave.Delete(oChart.XUserToDev(16, 1), oChart.YUserToDev(15, 1), 0, 0, oChart.Width, oChart.Height))
        Assert.True(oWave.Delete(oChart.XUserToDev(6, 1), oChart.YUserToDev(15, 1), 0, 0, oChart.Width, oChart.Height))
    End Sub

    <Fact>
    Public Sub SystemPlotPutsAPluginsLineOnTheChart()
        Dim oDP As CMadeData = RisingBars()
        Dim oChart As New CMadeChart(oDP, 20, 0, 40)
        Dim oPlot As IOTSystemPlotEx = New CSystemPlot
        oPlot.Initialize(oChart, oDP, enuPeriodicity.enuPeriodDaily, 1, "Made", enuPlotType.enuPlotTypeSystem, enuPCDChartZone.enuChartZonePricePlot)

        oPlot.PlotPriceLine(1, 10, 5, 15, ColorTranslator.ToOle(Color.Red), enuLineStyle.enuLineStyleSolid, 1)

        Assert.Equal(1, oPlot.NumGraphs())
        Assert.Equal(New Single()() {New Single() {1, 10, 5, 15}}, Drawn(oChart))
    End Sub
End Class
