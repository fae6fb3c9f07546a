Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports ZenveLor

''' <summary>
''' The seasonality module (022's indicators, 089's module and windows) in the running program. A
''' chart plots the Seasonality Module's indicators only under their library's licence, which is
''' refused here: the test plots behind that check, as the chart's plotting does past it.
''' </summary>
Public Class SeasonalityTests

    ''' <summary>A made symbol of two years (2022 and 2023: ACME's bars, and the same 52 weeks before) in the focus list; its bars' lines.</summary>
    Private Shared Function TwoYearSymbol() As String()
        Dim colLines As New List(Of String)(File.ReadAllLines(Path.Combine(msDir, "Data", "ACME.csv")))
        Dim asYear2023() As String = colLines.Skip(1).ToArray()
        colLines.InsertRange(1, asYear2023.Select(Function(s) Date.ParseExact(s.Substring(0, 8), "yyyyMMdd", Nothing).AddDays(-364).ToString("yyyyMMdd") & s.Substring(8)))
        File.WriteAllLines(Path.Combine(msDir, "Data", "SEAS.csv"), colLines)
        Dim bGroup, bExists As Boolean
        VelnoMex.modUtilityMain.goWorld.AddSymbol("SEAS", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, "Seasonal Made", "SEAS", "Made", 0, "CSV", "Data\SEAS.csv", bGroup, bExists, True)
        ' Listed (its bars loaded), as the profile opened lists its symbols.
        Converted().mnuFileOpenProfileClick("Default")
        Return colLines.Skip(1).ToArray()
    End Function

    ''' <summary>The made symbol of two years, charted.</summary>
    Private Shared Function TwoYearChart(ByRef oWindow As Object) As CyraLia.CChart
        Dim asYear2023() As String = TwoYearSymbol().Where(Function(s) s.StartsWith("2023")).ToArray()
        Dim tSymbol As New tSymbol With {.sSymbol = "SEAS", .sDisplaySymbol = "SEAS", .sName = "Seasonal Made", .sCountry = "US", .sExchange = "NASDAQ", .sGroup = "Made", .nSymbolType = enuSymbolType.enuSymbolTypeStock}
        oWindow = GetType(VTVelmeVikDLL110.CVTMain).GetMethod("OpenChart", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Converted(), New Object() {tSymbol, enuPeriodicity.enuPeriodDaily, 1S})
        Dim oChart As CyraLia.CChart = CType(oWindow.GetType().GetProperty("Chart", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(oWindow), CyraLia.CChart)
        WaitFor(Function() oChart.DP IsNot Nothing AndAlso oChart.DP.NumRec > asYear2023.Length)
        Return oChart
    End Function

    ''' <summary>
    ''' The start joins the chart library's seasonality module (goGlobals' goSeasonalityModule).
    ''' The Seasonality indicator on a chart of two years draws the average course of the year in
    ''' a pane of its own: in each of the second year's bars, its line stands where its value is.
    ''' </summary>
    <Fact>
    Public Sub TheSeasonalityIndicatorsValuesDrawInAPaneOfTheirOwn()
        Program.Main()
        Dim sErrors As String = LoggedErrors()
        Assert.IsType(Of CyraLia.CSeasonalityModule)(VelnoMex.modUtilityMain.goGlobals.goSeasonalityModule)

        Dim oWindow As Object = Nothing
        Dim oChart As CyraLia.CChart = TwoYearChart(oWindow)
        Try
            Dim oDP As CNSDPBase = CType(oChart.DP, CNSDPBase)
            Assert.True(oDP IsNot Nothing AndAlso oDP.NumRec > 400, LoggedErrors())
            Dim oSeasonality As CIndicatorBase = CType(VTVotingEngine110.CVotingEngineLib.CreatePlottableObject("VTSeasonalityModule110.CMarketSeasonality"), CIndicatorBase)
            oSeasonality.ParameterValue(0) = 2022
            Dim oPlot As IOTSystemPlotEx = oChart.AddPlottable2(oSeasonality, "VTSeasonalityModule110.CMarketSeasonality", 0, True, enuPCDChartZone.enuChartZoneNone, True)
            ' Refused by the licence, the chart plots nothing of it.
            Assert.Equal(0, oPlot.NumGraphs())
            ' Behind the licence check: the indicator plots as the chart plots a licensed one.
            oSeasonality.Plot(oDP, New VTIndi110.CIndicatorLib, CType(oPlot, CSystemPlotExBase), Nothing)
            oWindow.GetType().GetMethod("Render", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(oWindow, Nothing)

            Assert.InRange(oPlot.PlotArea, enuPCDChartZone.enuChartZonePlot1, enuPCDChartZone.enuChartZonePlot16)
            Dim afValues() As Single = Nothing, afShort() As Single = Nothing, bSeparate As Boolean
            Assert.True(oSeasonality.GetEntryFilterData(oDP, New VTIndi110.CIndicatorLib, afValues, afShort, bSeparate))
            Dim oPicture As IOTPicture = CType(oChart, IOTPicture)
            Dim nScale As Integer = oPlot.GetGraph(1).GraphScale
            Dim fX, fY, fWidth, fHeight As Single
            oPicture.GetScaleInfo(nScale, False, fX, fY, fWidth, fHeight)
            Assert.True(Math.Abs(fHeight) > 20, "pane height " & fHeight)
            Dim oSurface As Object = oWindow.GetType().GetField("moSurface", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(oWindow)
            Dim oImage As Bitmap = CType(oSurface, VelnoMex.CGDIPlus).Image
            Dim nColor As Integer = oSeasonality.LineColor(0).ToArgb And &HFFFFFF
            Dim nChecked As Integer
            For nRec As Integer = oDP.NumRec - 250 To oDP.NumRec - 1 Step 13
                Dim nX As Integer = CInt(oPicture.XUserToDev(oChart.DP.TBO(nRec), nScale))
                If nX < 0 OrElse nX >= oImage.Width OrElse Math.Abs(afValues(nRec)) < 1 Then Continue For
                Dim nY As Integer = CInt(oPicture.YUserToDev(afValues(nRec), nScale))
                ' The line's pixel nearest the value's height in the bar's column.
                Dim nBest As Integer = -1
                For nYLine As Integer = Math.Max(0, nY - 20) To Math.Min(oImage.Height - 1, nY + 20)
                    If (oImage.GetPixel(nX, nYLine).ToArgb And &HFFFFFF) = nColor AndAlso (nBest < 0 OrElse Math.Abs(nYLine - nY) < Math.Abs(nBest - nY)) Then nBest = nYLine
                Next
                Assert.True(nBest >= 0 AndAlso Math.Abs(nBest - nY) <= 3, "bar " & nRec & ": value " & afValues(nRec) & " at " & nX & "," & nY & ", line at " & nBest)
                nChecked += 1
            Next
            Assert.True(nChecked >= 5, "bars checked: " & nChecked)
            Assert.Equal(sErrors, LoggedErrors())
        Finally
            GetType(VTVelmeVikDLL110.CVTMain).GetMethod("CloseChart", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Converted(), New Object() {oWindow})
            VelnoMex.modUtilityMain.goWorld.RemoveSymbol("SEAS", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, "Made", True)
        End Try
    End Sub

    ''' <summary>
    ''' The seasonality window, opened as its callers open it (goGlobals' module, ShowUI) for the
    ''' symbol of two years: its table holds, for each year, each month's yield from the last close
    ''' of the month before to the month's last close, as the symbol's bars give them.
    ''' </summary>
    <Fact>
    Public Sub TheSeasonalityWindowTablesTheMonthlyYieldsOfTheSymbolsBars()
        Program.Main()
        Dim sErrors As String = LoggedErrors()
        Dim asBars() As String = TwoYearSymbol()
        Try
            VelnoMex.modUtilityMain.goGlobals.goSeasonalityModule.ShowUI("SEAS", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock)
            Dim oWindow As CyraLia.frmSeasonality = OpenForms(Of CyraLia.frmSeasonality)().Single()
            Dim oGrid As DataGridView = Controls(oWindow).OfType(Of DataGridView)().Single()
            Try
                ' The last close of each month, by year and month.
                Dim colMonthEnds As New SortedDictionary(Of String, Double)
                For Each sBar As String In asBars
                    Dim asFields() As String = sBar.Split(","c)
                    colMonthEnds(asFields(0).Substring(0, 6)) = Double.Parse(asFields(5), Globalization.CultureInfo.InvariantCulture)
                Next
                Dim asMonths() As String = colMonthEnds.Keys.ToArray()
                Dim nChecked As Integer
                For nMonth As Integer = 1 To asMonths.Length - 1
                    Dim sYear As String = asMonths(nMonth).Substring(0, 4)
                    Dim sColumn As String = Globalization.DateTimeFormatInfo.CurrentInfo.GetAbbreviatedMonthName(CInt(asMonths(nMonth).Substring(4)))
                    Dim oRow As DataGridViewRow = oGrid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells(0).Value) = sYear)
                    Dim fYield As Double = colMonthEnds(asMonths(nMonth)) / colMonthEnds(asMonths(nMonth - 1)) - 1
                    Assert.Equal(fYield.ToString("0.00%"), CStr(oRow.Cells(sColumn).FormattedValue))
                    nChecked += 1
                Next
                Assert.Equal(23, nChecked)
            Finally
                oWindow.Close()
            End Try
            Assert.Equal(sErrors, LoggedErrors())
        Finally
            VelnoMex.modUtilityMain.goWorld.RemoveSymbol("SEAS", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, "Made", True)
        End Try
    End Sub

End Class
