Partial Class ctlEquityCurve
    Inherits ZenveLor.ctlBase

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents ttMain As System.Windows.Forms.ToolTip
    Private WithEvents c1cOutput2D As C1.Win.C1Chart.C1Chart

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ctlEquityCurve))
        Me.ttMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.c1cOutput2D = New C1.Win.C1Chart.C1Chart()
        Me.fraEquityStats = New System.Windows.Forms.GroupBox()
        Me.lblStartingBalanceValue = New System.Windows.Forms.Label()
        Me.lblAveragePercentInvestedValue = New System.Windows.Forms.Label()
        Me.lblAvgPercentInvested = New System.Windows.Forms.Label()
        Me.lblAnnualPercentReturnValue = New System.Windows.Forms.Label()
        Me.lblAnnualPercentReturn = New System.Windows.Forms.Label()
        Me.lblReturnvsDDValue = New System.Windows.Forms.Label()
        Me.lblReturnvsDrawdown = New System.Windows.Forms.Label()
        Me.lblMaxDDPercentValue = New System.Windows.Forms.Label()
        Me.lblMaxDrawdownPercent = New System.Windows.Forms.Label()
        Me.lblMaxDrawdownValue = New System.Windows.Forms.Label()
        Me.lblMaxDrawdown = New System.Windows.Forms.Label()
        Me.lblPercentReturnValue = New System.Windows.Forms.Label()
        Me.lblPercentReturn = New System.Windows.Forms.Label()
        Me.lblPPTValue = New System.Windows.Forms.Label()
        Me.lblPPT = New System.Windows.Forms.Label()
        Me.lblHitRateValue = New System.Windows.Forms.Label()
        Me.lblHitRate = New System.Windows.Forms.Label()
        Me.lblNoOfTradesValue = New System.Windows.Forms.Label()
        Me.lblNoOfTrades = New System.Windows.Forms.Label()
        Me.lblNetProfitValue = New System.Windows.Forms.Label()
        Me.lblNetProfit = New System.Windows.Forms.Label()
        Me.lblEndingBalanceValue = New System.Windows.Forms.Label()
        Me.lblEndingBalance = New System.Windows.Forms.Label()
        Me.lblStartingBalance = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        CType(Me.c1cOutput2D, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.fraEquityStats.SuspendLayout()
        Me.SuspendLayout()
        '
        'c1cOutput2D
        '
        Me.c1cOutput2D.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.c1cOutput2D.BackColor = System.Drawing.Color.Transparent
        Me.c1cOutput2D.Location = New System.Drawing.Point(-15, -17)
        Me.c1cOutput2D.Name = "c1cOutput2D"
        Me.c1cOutput2D.PropBag = resources.GetString("c1cOutput2D.PropBag")
        Me.c1cOutput2D.Size = New System.Drawing.Size(638, 391)
        Me.c1cOutput2D.TabIndex = 11
        '
        'fraEquityStats
        '
        Me.fraEquityStats.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraEquityStats.Controls.Add(Me.lblAvgPercentInvested)
        Me.fraEquityStats.Controls.Add(Me.lblAnnualPercentReturn)
        Me.fraEquityStats.Controls.Add(Me.lblReturnvsDrawdown)
        Me.fraEquityStats.Controls.Add(Me.lblMaxDrawdownPercent)
        Me.fraEquityStats.Controls.Add(Me.lblMaxDrawdown)
        Me.fraEquityStats.Controls.Add(Me.lblPercentReturn)
        Me.fraEquityStats.Controls.Add(Me.lblPPT)
        Me.fraEquityStats.Controls.Add(Me.lblHitRate)
        Me.fraEquityStats.Controls.Add(Me.lblNoOfTrades)
        Me.fraEquityStats.Controls.Add(Me.lblNetProfit)
        Me.fraEquityStats.Controls.Add(Me.lblEndingBalance)
        Me.fraEquityStats.Controls.Add(Me.lblStartingBalance)
        Me.fraEquityStats.Controls.Add(Me.lblStartingBalanceValue)
        Me.fraEquityStats.Controls.Add(Me.lblAveragePercentInvestedValue)
        Me.fraEquityStats.Controls.Add(Me.lblAnnualPercentReturnValue)
        Me.fraEquityStats.Controls.Add(Me.lblReturnvsDDValue)
        Me.fraEquityStats.Controls.Add(Me.lblMaxDDPercentValue)
        Me.fraEquityStats.Controls.Add(Me.lblMaxDrawdownValue)
        Me.fraEquityStats.Controls.Add(Me.lblPercentReturnValue)
        Me.fraEquityStats.Controls.Add(Me.lblPPTValue)
        Me.fraEquityStats.Controls.Add(Me.lblHitRateValue)
        Me.fraEquityStats.Controls.Add(Me.lblNoOfTradesValue)
        Me.fraEquityStats.Controls.Add(Me.lblNetProfitValue)
        Me.fraEquityStats.Controls.Add(Me.lblEndingBalanceValue)
        Me.fraEquityStats.Location = New System.Drawing.Point(609, 3)
        Me.fraEquityStats.Name = "fraEquityStats"
        Me.fraEquityStats.Size = New System.Drawing.Size(198, 276)
        Me.fraEquityStats.TabIndex = 12
        Me.fraEquityStats.TabStop = False
        Me.fraEquityStats.Text = "Statistics"
        '
        'lblStartingBalanceValue
        '
        Me.lblStartingBalanceValue.Location = New System.Drawing.Point(113, 22)
        Me.lblStartingBalanceValue.Name = "lblStartingBalanceValue"
        Me.lblStartingBalanceValue.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblStartingBalanceValue.Size = New System.Drawing.Size(81, 13)
        Me.lblStartingBalanceValue.TabIndex = 24
        Me.lblStartingBalanceValue.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblAveragePercentInvestedValue
        '
        Me.lblAveragePercentInvestedValue.Location = New System.Drawing.Point(113, 190)
        Me.lblAveragePercentInvestedValue.Name = "lblAveragePercentInvestedValue"
        Me.lblAveragePercentInvestedValue.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblAveragePercentInvestedValue.Size = New System.Drawing.Size(78, 13)
        Me.lblAveragePercentInvestedValue.TabIndex = 23
        Me.lblAveragePercentInvestedValue.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblAvgPercentInvested
        '
        Me.lblAvgPercentInvested.AutoSize = True
        Me.lblAvgPercentInvested.Location = New System.Drawing.Point(5, 190)
        Me.lblAvgPercentInvested.Name = "lblAvgPercentInvested"
        Me.lblAvgPercentInvested.Size = New System.Drawing.Size(134, 13)
        Me.lblAvgPercentInvested.TabIndex = 11
        Me.lblAvgPercentInvested.Text = "Average Percent Invested:"
        '
        'lblAnnualPercentReturnValue
        '
        Me.lblAnnualPercentReturnValue.Location = New System.Drawing.Point(113, 169)
        Me.lblAnnualPercentReturnValue.Name = "lblAnnualPercentReturnValue"
        Me.lblAnnualPercentReturnValue.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblAnnualPercentReturnValue.Size = New System.Drawing.Size(78, 13)
        Me.lblAnnualPercentReturnValue.TabIndex = 22
        Me.lblAnnualPercentReturnValue.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblAnnualPercentReturn
        '
        Me.lblAnnualPercentReturn.AutoSize = True
        Me.lblAnnualPercentReturn.Location = New System.Drawing.Point(5, 169)
        Me.lblAnnualPercentReturn.Name = "lblAnnualPercentReturn"
        Me.lblAnnualPercentReturn.Size = New System.Drawing.Size(118, 13)
        Me.lblAnnualPercentReturn.TabIndex = 10
        Me.lblAnnualPercentReturn.Text = "Annual Percent Return:"
        '
        'lblReturnvsDDValue
        '
        Me.lblReturnvsDDValue.Location = New System.Drawing.Point(113, 148)
        Me.lblReturnvsDDValue.Name = "lblReturnvsDDValue"
        Me.lblReturnvsDDValue.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblReturnvsDDValue.Size = New System.Drawing.Size(78, 13)
        Me.lblReturnvsDDValue.TabIndex = 21
        Me.lblReturnvsDDValue.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblReturnvsDrawdown
        '
        Me.lblReturnvsDrawdown.AutoSize = True
        Me.lblReturnvsDrawdown.Location = New System.Drawing.Point(5, 148)
        Me.lblReturnvsDrawdown.Name = "lblReturnvsDrawdown"
        Me.lblReturnvsDrawdown.Size = New System.Drawing.Size(91, 13)
        Me.lblReturnvsDrawdown.TabIndex = 9
        Me.lblReturnvsDrawdown.Text = "Return/DD Ratio:"
        '
        'lblMaxDDPercentValue
        '
        Me.lblMaxDDPercentValue.Location = New System.Drawing.Point(113, 127)
        Me.lblMaxDDPercentValue.Name = "lblMaxDDPercentValue"
        Me.lblMaxDDPercentValue.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblMaxDDPercentValue.Size = New System.Drawing.Size(78, 13)
        Me.lblMaxDDPercentValue.TabIndex = 20
        Me.lblMaxDDPercentValue.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblMaxDrawdownPercent
        '
        Me.lblMaxDrawdownPercent.AutoSize = True
        Me.lblMaxDrawdownPercent.Location = New System.Drawing.Point(5, 127)
        Me.lblMaxDrawdownPercent.Name = "lblMaxDrawdownPercent"
        Me.lblMaxDrawdownPercent.Size = New System.Drawing.Size(89, 13)
        Me.lblMaxDrawdownPercent.TabIndex = 8
        Me.lblMaxDrawdownPercent.Text = "Max DD Percent:"
        '
        'lblMaxDrawdownValue
        '
        Me.lblMaxDrawdownValue.Location = New System.Drawing.Point(113, 106)
        Me.lblMaxDrawdownValue.Name = "lblMaxDrawdownValue"
        Me.lblMaxDrawdownValue.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblMaxDrawdownValue.Size = New System.Drawing.Size(78, 13)
        Me.lblMaxDrawdownValue.TabIndex = 19
        Me.lblMaxDrawdownValue.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblMaxDrawdown
        '
        Me.lblMaxDrawdown.AutoSize = True
        Me.lblMaxDrawdown.Location = New System.Drawing.Point(5, 106)
        Me.lblMaxDrawdown.Name = "lblMaxDrawdown"
        Me.lblMaxDrawdown.Size = New System.Drawing.Size(84, 13)
        Me.lblMaxDrawdown.TabIndex = 7
        Me.lblMaxDrawdown.Text = "Max Drawdown:"
        '
        'lblPercentReturnValue
        '
        Me.lblPercentReturnValue.Location = New System.Drawing.Point(113, 85)
        Me.lblPercentReturnValue.Name = "lblPercentReturnValue"
        Me.lblPercentReturnValue.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblPercentReturnValue.Size = New System.Drawing.Size(78, 13)
        Me.lblPercentReturnValue.TabIndex = 18
        Me.lblPercentReturnValue.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblPercentReturn
        '
        Me.lblPercentReturn.AutoSize = True
        Me.lblPercentReturn.Location = New System.Drawing.Point(5, 85)
        Me.lblPercentReturn.Name = "lblPercentReturn"
        Me.lblPercentReturn.Size = New System.Drawing.Size(82, 13)
        Me.lblPercentReturn.TabIndex = 6
        Me.lblPercentReturn.Text = "Percent Return:"
        '
        'lblPPTValue
        '
        Me.lblPPTValue.Location = New System.Drawing.Point(113, 253)
        Me.lblPPTValue.Name = "lblPPTValue"
        Me.lblPPTValue.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblPPTValue.Size = New System.Drawing.Size(78, 13)
        Me.lblPPTValue.TabIndex = 17
        Me.lblPPTValue.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblPPT
        '
        Me.lblPPT.AutoSize = True
        Me.lblPPT.Location = New System.Drawing.Point(5, 253)
        Me.lblPPT.Name = "lblPPT"
        Me.lblPPT.Size = New System.Drawing.Size(83, 13)
        Me.lblPPT.TabIndex = 5
        Me.lblPPT.Text = "Profit per Trade:"
        '
        'lblHitRateValue
        '
        Me.lblHitRateValue.Location = New System.Drawing.Point(113, 232)
        Me.lblHitRateValue.Name = "lblHitRateValue"
        Me.lblHitRateValue.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblHitRateValue.Size = New System.Drawing.Size(78, 13)
        Me.lblHitRateValue.TabIndex = 16
        Me.lblHitRateValue.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblHitRate
        '
        Me.lblHitRate.AutoSize = True
        Me.lblHitRate.Location = New System.Drawing.Point(5, 232)
        Me.lblHitRate.Name = "lblHitRate"
        Me.lblHitRate.Size = New System.Drawing.Size(49, 13)
        Me.lblHitRate.TabIndex = 4
        Me.lblHitRate.Text = "Hit Rate:"
        '
        'lblNoOfTradesValue
        '
        Me.lblNoOfTradesValue.Location = New System.Drawing.Point(113, 211)
        Me.lblNoOfTradesValue.Name = "lblNoOfTradesValue"
        Me.lblNoOfTradesValue.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblNoOfTradesValue.Size = New System.Drawing.Size(78, 13)
        Me.lblNoOfTradesValue.TabIndex = 15
        Me.lblNoOfTradesValue.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblNoOfTrades
        '
        Me.lblNoOfTrades.AutoSize = True
        Me.lblNoOfTrades.Location = New System.Drawing.Point(5, 211)
        Me.lblNoOfTrades.Name = "lblNoOfTrades"
        Me.lblNoOfTrades.Size = New System.Drawing.Size(95, 13)
        Me.lblNoOfTrades.TabIndex = 3
        Me.lblNoOfTrades.Text = "Number of Trades:"
        '
        'lblNetProfitValue
        '
        Me.lblNetProfitValue.Location = New System.Drawing.Point(113, 64)
        Me.lblNetProfitValue.Name = "lblNetProfitValue"
        Me.lblNetProfitValue.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblNetProfitValue.Size = New System.Drawing.Size(78, 13)
        Me.lblNetProfitValue.TabIndex = 14
        Me.lblNetProfitValue.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblNetProfit
        '
        Me.lblNetProfit.AutoSize = True
        Me.lblNetProfit.Location = New System.Drawing.Point(5, 64)
        Me.lblNetProfit.Name = "lblNetProfit"
        Me.lblNetProfit.Size = New System.Drawing.Size(54, 13)
        Me.lblNetProfit.TabIndex = 2
        Me.lblNetProfit.Text = "Net Profit:"
        '
        'lblEndingBalanceValue
        '
        Me.lblEndingBalanceValue.Location = New System.Drawing.Point(113, 43)
        Me.lblEndingBalanceValue.Name = "lblEndingBalanceValue"
        Me.lblEndingBalanceValue.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblEndingBalanceValue.Size = New System.Drawing.Size(78, 13)
        Me.lblEndingBalanceValue.TabIndex = 13
        Me.lblEndingBalanceValue.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblEndingBalance
        '
        Me.lblEndingBalance.AutoSize = True
        Me.lblEndingBalance.Location = New System.Drawing.Point(5, 43)
        Me.lblEndingBalance.Name = "lblEndingBalance"
        Me.lblEndingBalance.Size = New System.Drawing.Size(85, 13)
        Me.lblEndingBalance.TabIndex = 1
        Me.lblEndingBalance.Text = "Ending Balance:"
        '
        'lblStartingBalance
        '
        Me.lblStartingBalance.AutoSize = True
        Me.lblStartingBalance.Location = New System.Drawing.Point(5, 22)
        Me.lblStartingBalance.Name = "lblStartingBalance"
        Me.lblStartingBalance.Size = New System.Drawing.Size(88, 13)
        Me.lblStartingBalance.TabIndex = 0
        Me.lblStartingBalance.Text = "Starting Balance:"
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.Location = New System.Drawing.Point(615, -3)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(18, 347)
        Me.Panel1.TabIndex = 13
        '
        'ctlEquityCurve
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.Controls.Add(Me.fraEquityStats)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.c1cOutput2D)
        Me.Name = "ctlEquityCurve"
        Me.Size = New System.Drawing.Size(810, 332)
        CType(Me.c1cOutput2D, System.ComponentModel.ISupportInitialize).EndInit()
        Me.fraEquityStats.ResumeLayout(False)
        Me.fraEquityStats.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents fraEquityStats As System.Windows.Forms.GroupBox
    Friend WithEvents lblAvgPercentInvested As System.Windows.Forms.Label
    Friend WithEvents lblAnnualPercentReturn As System.Windows.Forms.Label
    Friend WithEvents lblReturnvsDrawdown As System.Windows.Forms.Label
    Friend WithEvents lblMaxDrawdownPercent As System.Windows.Forms.Label
    Friend WithEvents lblMaxDrawdown As System.Windows.Forms.Label
    Friend WithEvents lblPercentReturn As System.Windows.Forms.Label
    Friend WithEvents lblPPT As System.Windows.Forms.Label
    Friend WithEvents lblHitRate As System.Windows.Forms.Label
    Friend WithEvents lblNoOfTrades As System.Windows.Forms.Label
    Friend WithEvents lblNetProfit As System.Windows.Forms.Label
    Friend WithEvents lblEndingBalance As System.Windows.Forms.Label
    Friend WithEvents lblStartingBalance As System.Windows.Forms.Label
    Friend WithEvents lblAveragePercentInvestedValue As System.Windows.Forms.Label
    Friend WithEvents lblAnnualPercentReturnValue As System.Windows.Forms.Label
    Friend WithEvents lblReturnvsDDValue As System.Windows.Forms.Label
    Friend WithEvents lblMaxDDPercentValue As System.Windows.Forms.Label
    Friend WithEvents lblMaxDrawdownValue As System.Windows.Forms.Label
    Friend WithEvents lblPercentReturnValue As System.Windows.Forms.Label
    Friend WithEvents lblPPTValue As System.Windows.Forms.Label
    Friend WithEvents lblHitRateValue As System.Windows.Forms.Label
    Friend WithEvents lblNoOfTradesValue As System.Windows.Forms.Label
    Friend WithEvents lblNetProfitValue As System.Windows.Forms.Label
    Friend WithEvents lblEndingBalanceValue As System.Windows.Forms.Label
    Friend WithEvents lblStartingBalanceValue As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel

End Class
