Imports CyraLia
Imports VTGraphs110
Imports VTProcess110

''' <summary>
''' A chart (CChart) of a made symbol's daily bars on the GDI+ surface, with a 5-bar simple moving
''' average added as the chart's indicator menu adds one: the average's line holds the average of
''' the closes at each bar, and the picture shows the line's colour where each value is drawn.
''' </summary>
Public Class ChartTests

    ' Thirty NASDAQ trading days (1 April to 10 May 2024, no holidays): closes rise to bar 14, then fall.
    Private Shared Function MadeDates() As Date()
        Dim colDates As New List(Of Date)
        Dim dDay As Date = #4/1/2024#
        Do While colDates.Count < 30
            If dDay.DayOfWeek <> DayOfWeek.Saturday AndAlso dDay.DayOfWeek <> DayOfWeek.Sunday Then colDates.Add(dDay)
            dDay = dDay.AddDays(1)
        Loop
        Return colDates.ToArray()
    End Function

    Private Shared Function MadeCloses() As Single()
        Dim afClose(29) As Single
        For nBar As Integer = 0 To 29
            afClose(nBar) = If(nBar <= 14, 100 + 2 * nBar, 128 - 3 * (nBar - 14))
        Next
        Return afClose
    End Function

    <Fact>
    Public Sub ChartOfMadeBarsDrawsTheMovingAverageWhereItsValuesAre()
        NewFolder(New CPeriod(enuPeriodicity.enuPeriodDaily, 1))
        Dim oData As CRTData = VTProcess110.modMain.goDataServer.GetReference("IBM", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, Nothing)
        Assert.True(oData IsNot Nothing, ErrorLog())
        Dim adDate() As Date = MadeDates(), afClose() As Single = MadeCloses()
        Dim afOpen() As Single = afClose.Select(Function(f) f - 1).ToArray(), afHigh() As Single = afClose.Select(Function(f) f + 2).ToArray()
        Dim afLow() As Single = afClose.Select(Function(f) f - 2).ToArray(), afVolume() As Single = afClose.Select(Function(f) 1000.0F).ToArray()
        Dim afOpenInt(29) As Single
        oData.OnDataChange(enuPeriodicity.enuPeriodDaily, 1, 30, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, True, False)
        Dim oDP As IOTDP = oData.DPObject(enuPeriodicity.enuPeriodDaily, 1)
        Assert.True(oDP IsNot Nothing AndAlso oDP.NumRec = 30, ErrorLog())

        Using oForm As New Form With {.ClientSize = New Size(640, 420), .StartPosition = FormStartPosition.Manual, .Location = New Point(0, 0)}, oPanel As New Panel With {.Dock = DockStyle.Fill}
            oForm.Controls.Add(oPanel)
            oForm.Show()
            Application.DoEvents()
            Dim oSurface As New CGDIPlus
            oSurface.Initialize(oPanel)
            Dim tSym As New tSymbol With {.sSymbol = "IBM", .sDisplaySymbol = "IBM", .sCountry = "US", .sExchange = "NASDAQ", .nSymbolType = enuSymbolType.enuSymbolTypeStock}
            Dim oChart As New CChart
            oChart.Initialize(oData, oDP, Nothing, tSym, tSym, enuPeriodicity.enuPeriodDaily, 1)
            CType(oSurface, IOTGraphManager).AddGraph(oChart, enuPCDChartZone.enuChartZonePricePlot)

            Dim oSMA As New VTIndi110.CSimpleMovAvg
            oSMA.ParameterValue(0) = 5
            Dim oPlot As IOTSystemPlotEx = oChart.AddPlottable2(oSMA, "VTIndi110.CSimpleMovAvg", 0, True, enuPCDChartZone.enuChartZonePricePlot, True)
            Assert.True(oPlot IsNot Nothing, ErrorLog())
            oSurface.Render()

            ' The plot's line, read back from the picture: in each bar's column of the price pane, the
            ' pixels of the line's colour stand where the average of the last five closes is.
            Dim oSystemPlot As CSystemPlot = CType(oPlot, CSystemPlot)
            Assert.True(oSystemPlot.NumGraphs() > 0, ErrorLog())
            Dim oLine As IOTGraph = oSystemPlot.GetGraph(1)
            Dim oPicture As IOTPicture = CType(oChart, IOTPicture)
            Dim nScale As Integer = oLine.GraphScale
            Assert.True(nScale <> 0, "the line has no scale: price scale " & oPicture.GetScale(enuPCDChartZone.enuChartZonePricePlot) & ", TBOs " & oPicture.LeftTBO & "-" & oPicture.RightTBO & ", plot area " & oPlot.PlotArea & "; " & ErrorLog())
            Dim nLineColor As Integer = oSMA.LineColor(0).ToArgb And &HFFFFFF
            Assert.NotEqual(ColorTranslator.FromOle(&H8000&).ToArgb And &HFFFFFF, nLineColor)
            Dim oImage As Bitmap = oSurface.Image
            oImage.Save(IO.Path.Combine(msDir, "Chart.png"))
            Dim fPixel As Single = Math.Abs(oPicture.YDevToUser(0, nScale) - oPicture.YDevToUser(1, nScale))
            Dim nChecked As Integer
            For nRec As Integer = 5 To 28
                Dim fExpected As Single = 0
                For n As Integer = nRec - 4 To nRec
                    fExpected += afClose(n)
                Next
                fExpected /= 5
                Dim nX As Integer = CInt(oPicture.XUserToDev(oDP.TBO(nRec), nScale))
                Dim nYExpected As Integer = CInt(oPicture.YUserToDev(fExpected, nScale))
                Assert.True(nX >= 0 AndAlso nX < oImage.Width, "bar " & nRec & " at x " & nX & " (scale " & nScale & ", TBO " & oDP.TBO(nRec) & ", image " & oImage.Width & "x" & oImage.Height & ", y " & nYExpected & ")")
                ' The line's pixels nearest the expected height in this column.
                Dim nBest As Integer = -1
                For nY As Integer = Math.Max(0, nYExpected - 40) To Math.Min(oImage.Height - 1, nYExpected + 40)
                    If (oImage.GetPixel(nX, nY).ToArgb And &HFFFFFF) = nLineColor AndAlso (nBest < 0 OrElse Math.Abs(nY - nYExpected) < Math.Abs(nBest - nYExpected)) Then nBest = nY
                Next
                Assert.True(nBest >= 0, "no line at bar " & nRec & " (x " & nX & ", y " & nYExpected & "); " & ErrorLog())
                Dim fPlotted As Single = oPicture.YDevToUser(nBest, nScale)
                Assert.True(Math.Abs(fPlotted - fExpected) <= 2 * fPixel + 0.01, "bar " & nRec & ": plotted " & fPlotted & ", average " & fExpected)
                nChecked += 1
            Next
            Assert.Equal(24, nChecked)

            ' The bars under it: each bar's column holds the up bars' colour between its low and high.
            Dim nBarColor As Integer = ColorTranslator.FromOle(New CChartTemplate().ColorPriceBarEdgeUp).ToArgb And &HFFFFFF
            For nRec As Integer = 0 To 29
                Dim nX As Integer = CInt(oPicture.XUserToDev(oDP.TBO(nRec), nScale))
                Dim nTop As Integer = CInt(oPicture.YUserToDev(afHigh(nRec), nScale)), nBottom As Integer = CInt(oPicture.YUserToDev(afLow(nRec), nScale))
                Dim bFound As Boolean = False
                For nDX As Integer = -1 To 1
                    For nY As Integer = Math.Max(0, nTop) To Math.Min(oImage.Height - 1, nBottom)
                        If nX + nDX >= 0 AndAlso nX + nDX < oImage.Width AndAlso (oImage.GetPixel(nX + nDX, nY).ToArgb And &HFFFFFF) = nBarColor Then bFound = True
                    Next
                Next
                Assert.True(bFound, "no bar at bar " & nRec)
            Next

            oChart.Terminate()
            oForm.Close()
        End Using
        Assert.Equal("", LoggedErrors())
    End Sub

    <Fact>
    Public Sub AMonthlyChartTakesTheDailyCompressionThatFitsAMonthAsItsLowerTimeframe()
        ' Timeframes daily, 11 days and monthly. A month of 22 trading days takes 11-day bars, the
        ' next lower timeframe of a monthly chart: with the zoom locked, 100 monthly records show
        ' as many 11-day bars as fit (two or so a month), not the 21 or so a month of daily bars.
        NewFolder(New CPeriod(enuPeriodicity.enuPeriodDaily, 1), New CPeriod(enuPeriodicity.enuPeriodDaily, 11), New CPeriod(enuPeriodicity.enuPeriodMonthly, 1))
        Dim oData As CRTData = VTProcess110.modMain.goDataServer.GetReference("IBM", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, Nothing)
        Dim oDP As IOTDP = oData.DPObject(enuPeriodicity.enuPeriodMonthly, 1)
        Assert.True(oDP IsNot Nothing, ErrorLog())
        Dim tSym As New tSymbol With {.sSymbol = "IBM", .sDisplaySymbol = "IBM", .sCountry = "US", .sExchange = "NASDAQ", .nSymbolType = enuSymbolType.enuSymbolTypeStock}
        Dim oChart As New CChart
        oChart.Initialize(oData, oDP, Nothing, tSym, tSym, enuPeriodicity.enuPeriodMonthly, 1)
        oChart.MultiTimeFrame = -1
        oChart.LockZoom = True
        oChart.NumRec = 100
        Assert.InRange(oChart.NumRec, 30, 100)
        oChart.Terminate()
        Assert.Equal("", LoggedErrors())
    End Sub

End Class
