' Plots one account's equity over time on a 2D chart and fills a panel of labels with that
' account's performance statistics. ChangeAccount forwards to UpdateEquityCurve, which clears the
' chart's first group and rebuilds a single series on each call. Because of that, switching
' accounts replaces the curve rather than stacking curves. TranslateForm and UpdateEquityCurve
' both set the chart tooltip through the localization helper.
Imports ZenveLor

Friend Class ctlEquityCurve
    Inherits ctlBase

#Region " Initialization "
    Public Sub New()
        InitializeComponent()
    End Sub
#End Region

#Region "Private Member Variables"
    Private msAccountName As String
#End Region

    Protected Overrides Sub TranslateForm()
        ttMain.SetToolTip(Me.c1cOutput2D, modLocalize.TL("Equity Curve"))
    End Sub

    Friend Sub Initialize(ByVal oINI As VelnoMex.CIni, ByVal bVirtualBroker As Boolean)

    End Sub

    Friend Sub Terminate(ByVal oINI As VelnoMex.CIni)

    End Sub

    Friend Sub ChangeAccount(ByVal oAccount As IAccount)
        UpdateEquityCurve(oAccount)
    End Sub

    Friend Sub UpdateEquityCurve(ByVal oAccount As IAccount)
        c1cOutput2D.ChartGroups(0).ChartData.SeriesList.Clear()
        Me.c1cOutput2D.Footer.Visible = True
        ' A single space keeps the footer shown but visually blank.
        Me.c1cOutput2D.Footer.Text = " "

        Me.c1cOutput2D.ChartArea.AxisX.AnnoFormat = C1.Win.C1Chart.FormatEnum.DateGeneral
        Me.c1cOutput2D.ChartArea.AxisY.AnnoFormat = C1.Win.C1Chart.FormatEnum.NumericCurrency
        Me.c1cOutput2D.BorderStyle = System.Windows.Forms.BorderStyle.None

        Me.c1cOutput2D.Interaction.Enabled = True
        ' Automatic minimum and maximum let both axes rescale to whatever date and value range the
        ' current account has.
        Me.c1cOutput2D.ChartArea.AxisX.AutoMax = True
        Me.c1cOutput2D.ChartArea.AxisX.AutoMin = True
        Me.c1cOutput2D.ChartArea.AxisY.AutoMax = True
        Me.c1cOutput2D.ChartArea.AxisY.AutoMin = True
        Me.c1cOutput2D.ChartArea.AxisX.Text = "Date"
        Me.c1cOutput2D.ChartArea.AxisY.Text = "Equity"

        Me.c1cOutput2D.ChartGroups(0).ChartData.SeriesList.Clear()
        ' This is the only series added, so the chart shows just this account's curve.
        Dim sdsEquityCurve As C1.Win.C1Chart.ChartDataSeries = Me.c1cOutput2D.ChartGroups(0).ChartData.SeriesList.AddNewSeries()
        sdsEquityCurve.SymbolStyle.Color = System.Drawing.Color.Black
        sdsEquityCurve.LineStyle.Color = System.Drawing.Color.Black
        sdsEquityCurve.LineStyle.Pattern = C1.Win.C1Chart.LinePatternEnum.Solid
        sdsEquityCurve.SymbolStyle.Shape = C1.Win.C1Chart.SymbolShapeEnum.Box
        sdsEquityCurve.SymbolStyle.Size = 1
        ' The chart pairs the X and Y arrays by index, so each date matches the equity value at
        ' the same position.
        sdsEquityCurve.X.CopyDataIn(oAccount.EquityDates)
        sdsEquityCurve.Y.CopyDataIn(oAccount.EquityValues)

        'Update the statistics
        lblStartingBalanceValue.Text = Format(oAccount.StartingBalance, "$0.00")
        ' The dollar format always shows two decimals, so an ending balance of 1234.5 shows as
        ' $1234.50.
        lblEndingBalanceValue.Text = Format(oAccount.EndingBalance, "$0.00")
        lblNetProfitValue.Text = Format(oAccount.NetProfit, "$0.00")
        ' The percent format multiplies by 100, so a return of 0.1234 shows as 12.34%.
        lblPercentReturnValue.Text = Format(oAccount.PercentReturn, "0.00%")
        lblMaxDrawdownValue.Text = Format(oAccount.MaxDrawdown, "$0.00")
        lblMaxDDPercentValue.Text = Format(oAccount.MaxDrawdownPercent, "0.00%")
        ' This ratio gets plain two-decimal formatting with no currency or percent sign.
        lblReturnvsDDValue.Text = Format(oAccount.ReturnvsDrawdown, "0.00")
        lblAnnualPercentReturnValue.Text = Format(oAccount.AnnualPercentReturn, "0.00%")
        lblAveragePercentInvestedValue.Text = Format(oAccount.AveragePercentInvested, "0.00%")
        lblNoOfTradesValue.Text = oAccount.NumberOfTrades.ToString()
        lblHitRateValue.Text = Format(oAccount.HitRate, "0.00%")
        lblPPTValue.Text = Format(oAccount.ProfitPerTrade, "0.00%")

        ttMain.SetToolTip(Me.c1cOutput2D, modLocalize.TL("Equity Curve"))
    End Sub

End Class
