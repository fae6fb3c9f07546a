Partial Class ctlBlockARM2R2
    Inherits ZenveLor.ctlBase

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    '''<summary>
    '''Required method for Designer support - do not modify
    '''the contents of this method with the code editor.
    '''</summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.tabSymbolType = New System.Windows.Forms.TabControl()
        Me.tabStocks = New System.Windows.Forms.TabPage()
        Me.fraStocksCannedSettings = New System.Windows.Forms.GroupBox()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.lblStocksSignalsDay = New System.Windows.Forms.Label()
        Me.lblStocksTargetAccuracy = New System.Windows.Forms.Label()
        Me.optStocksCustom = New System.Windows.Forms.RadioButton()
        Me.optStocks50 = New System.Windows.Forms.RadioButton()
        Me.optStocks60 = New System.Windows.Forms.RadioButton()
        Me.optStocks65 = New System.Windows.Forms.RadioButton()
        Me.optStocks70 = New System.Windows.Forms.RadioButton()
        Me.optStocks75 = New System.Windows.Forms.RadioButton()
        Me.fraStocksLookup = New System.Windows.Forms.GroupBox()
        Me.lblStocksMinValues = New System.Windows.Forms.Label()
        Me.txtStocksMinRewRisk = New System.Windows.Forms.TextBox()
        Me.lblStocksMinRewRisk = New System.Windows.Forms.Label()
        Me.txtStocksMinDev = New System.Windows.Forms.TextBox()
        Me.lblStocksMinDev = New System.Windows.Forms.Label()
        Me.txtStocksMinHits = New System.Windows.Forms.TextBox()
        Me.lblStocksMinHits = New System.Windows.Forms.Label()
        Me.txtStocksMinAdv = New System.Windows.Forms.TextBox()
        Me.lblStocksMinAdv = New System.Windows.Forms.Label()
        Me.TabFutures = New System.Windows.Forms.TabPage()
        Me.fraFuturesCannedSettings = New System.Windows.Forms.GroupBox()
        Me.Label39 = New System.Windows.Forms.Label()
        Me.Label40 = New System.Windows.Forms.Label()
        Me.Label41 = New System.Windows.Forms.Label()
        Me.Label42 = New System.Windows.Forms.Label()
        Me.Label43 = New System.Windows.Forms.Label()
        Me.Label44 = New System.Windows.Forms.Label()
        Me.Label45 = New System.Windows.Forms.Label()
        Me.Label46 = New System.Windows.Forms.Label()
        Me.Label47 = New System.Windows.Forms.Label()
        Me.lblFuturesSignalsDay = New System.Windows.Forms.Label()
        Me.lblFuturesTargetAccuracy = New System.Windows.Forms.Label()
        Me.optFuturesCustom = New System.Windows.Forms.RadioButton()
        Me.optFutures55 = New System.Windows.Forms.RadioButton()
        Me.optFutures60 = New System.Windows.Forms.RadioButton()
        Me.optFutures65 = New System.Windows.Forms.RadioButton()
        Me.fraFuturesLookup = New System.Windows.Forms.GroupBox()
        Me.lblFuturesMinValues = New System.Windows.Forms.Label()
        Me.txtFuturesMinRewRisk = New System.Windows.Forms.TextBox()
        Me.lblFuturesMinRewRisk = New System.Windows.Forms.Label()
        Me.txtFuturesMinDev = New System.Windows.Forms.TextBox()
        Me.lblFuturesMinDev = New System.Windows.Forms.Label()
        Me.txtFuturesMinHits = New System.Windows.Forms.TextBox()
        Me.lblFuturesMinHits = New System.Windows.Forms.Label()
        Me.txtFuturesMinAdv = New System.Windows.Forms.TextBox()
        Me.lblFuturesMinAdv = New System.Windows.Forms.Label()
        Me.cmbCommodity = New System.Windows.Forms.ComboBox()
        Me.lblCommodity = New System.Windows.Forms.Label()
        Me.TabFunds = New System.Windows.Forms.TabPage()
        Me.fraFundsCannedSettings = New System.Windows.Forms.GroupBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.Label26 = New System.Windows.Forms.Label()
        Me.Label27 = New System.Windows.Forms.Label()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.Label29 = New System.Windows.Forms.Label()
        Me.Label30 = New System.Windows.Forms.Label()
        Me.Label31 = New System.Windows.Forms.Label()
        Me.Label32 = New System.Windows.Forms.Label()
        Me.Label33 = New System.Windows.Forms.Label()
        Me.Label34 = New System.Windows.Forms.Label()
        Me.Label35 = New System.Windows.Forms.Label()
        Me.Label36 = New System.Windows.Forms.Label()
        Me.lblFundsSignalsDay = New System.Windows.Forms.Label()
        Me.lblFundsTargetAccuracy = New System.Windows.Forms.Label()
        Me.optFundsCustom = New System.Windows.Forms.RadioButton()
        Me.optFunds50 = New System.Windows.Forms.RadioButton()
        Me.optFunds60 = New System.Windows.Forms.RadioButton()
        Me.optFunds65 = New System.Windows.Forms.RadioButton()
        Me.optFunds70 = New System.Windows.Forms.RadioButton()
        Me.optFunds75 = New System.Windows.Forms.RadioButton()
        Me.fraFundsLookup = New System.Windows.Forms.GroupBox()
        Me.lblFundsMinValues = New System.Windows.Forms.Label()
        Me.txtFundsMinRewRisk = New System.Windows.Forms.TextBox()
        Me.lblFundsMinRewRisk = New System.Windows.Forms.Label()
        Me.txtFundsMinDev = New System.Windows.Forms.TextBox()
        Me.lblFundsMinDev = New System.Windows.Forms.Label()
        Me.txtFundsMinHits = New System.Windows.Forms.TextBox()
        Me.lblFundsMinHits = New System.Windows.Forms.Label()
        Me.txtFundsMinAdv = New System.Windows.Forms.TextBox()
        Me.lblFundsMinAdv = New System.Windows.Forms.Label()
        Me.tabSymbolType.SuspendLayout()
        Me.tabStocks.SuspendLayout()
        Me.fraStocksCannedSettings.SuspendLayout()
        Me.fraStocksLookup.SuspendLayout()
        Me.TabFutures.SuspendLayout()
        Me.fraFuturesCannedSettings.SuspendLayout()
        Me.fraFuturesLookup.SuspendLayout()
        Me.TabFunds.SuspendLayout()
        Me.fraFundsCannedSettings.SuspendLayout()
        Me.fraFundsLookup.SuspendLayout()
        Me.SuspendLayout()
        '
        'tabSymbolType
        '
        Me.tabSymbolType.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabSymbolType.Controls.Add(Me.tabStocks)
        Me.tabSymbolType.Controls.Add(Me.TabFutures)
        Me.tabSymbolType.Controls.Add(Me.TabFunds)
        Me.tabSymbolType.Location = New System.Drawing.Point(0, 0)
        Me.tabSymbolType.Name = "tabSymbolType"
        Me.tabSymbolType.SelectedIndex = 0
        Me.tabSymbolType.Size = New System.Drawing.Size(376, 188)
        Me.tabSymbolType.TabIndex = 0
        '
        'tabStocks
        '
        Me.tabStocks.Controls.Add(Me.fraStocksCannedSettings)
        Me.tabStocks.Controls.Add(Me.fraStocksLookup)
        Me.tabStocks.Location = New System.Drawing.Point(4, 22)
        Me.tabStocks.Name = "tabStocks"
        Me.tabStocks.Size = New System.Drawing.Size(368, 162)
        Me.tabStocks.TabIndex = 0
        Me.tabStocks.Text = "Stocks"
        '
        'fraStocksCannedSettings
        '
        Me.fraStocksCannedSettings.Controls.Add(Me.Label20)
        Me.fraStocksCannedSettings.Controls.Add(Me.Label21)
        Me.fraStocksCannedSettings.Controls.Add(Me.Label22)
        Me.fraStocksCannedSettings.Controls.Add(Me.Label17)
        Me.fraStocksCannedSettings.Controls.Add(Me.Label18)
        Me.fraStocksCannedSettings.Controls.Add(Me.Label19)
        Me.fraStocksCannedSettings.Controls.Add(Me.Label14)
        Me.fraStocksCannedSettings.Controls.Add(Me.Label15)
        Me.fraStocksCannedSettings.Controls.Add(Me.Label16)
        Me.fraStocksCannedSettings.Controls.Add(Me.Label10)
        Me.fraStocksCannedSettings.Controls.Add(Me.Label12)
        Me.fraStocksCannedSettings.Controls.Add(Me.Label13)
        Me.fraStocksCannedSettings.Controls.Add(Me.Label11)
        Me.fraStocksCannedSettings.Controls.Add(Me.Label9)
        Me.fraStocksCannedSettings.Controls.Add(Me.Label8)
        Me.fraStocksCannedSettings.Controls.Add(Me.lblStocksSignalsDay)
        Me.fraStocksCannedSettings.Controls.Add(Me.lblStocksTargetAccuracy)
        Me.fraStocksCannedSettings.Controls.Add(Me.optStocksCustom)
        Me.fraStocksCannedSettings.Controls.Add(Me.optStocks50)
        Me.fraStocksCannedSettings.Controls.Add(Me.optStocks60)
        Me.fraStocksCannedSettings.Controls.Add(Me.optStocks65)
        Me.fraStocksCannedSettings.Controls.Add(Me.optStocks70)
        Me.fraStocksCannedSettings.Controls.Add(Me.optStocks75)
        Me.fraStocksCannedSettings.Location = New System.Drawing.Point(4, 4)
        Me.fraStocksCannedSettings.Name = "fraStocksCannedSettings"
        Me.fraStocksCannedSettings.Size = New System.Drawing.Size(188, 156)
        Me.fraStocksCannedSettings.TabIndex = 0
        Me.fraStocksCannedSettings.TabStop = False
        Me.fraStocksCannedSettings.Text = "Canned Settings"
        '
        'Label20
        '
        Me.Label20.Location = New System.Drawing.Point(132, 116)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(16, 16)
        Me.Label20.TabIndex = 54
        Me.Label20.Text = "~"
        '
        'Label21
        '
        Me.Label21.Location = New System.Drawing.Point(152, 116)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(24, 16)
        Me.Label21.TabIndex = 53
        Me.Label21.Text = "120"
        '
        'Label22
        '
        Me.Label22.Location = New System.Drawing.Point(104, 116)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(24, 16)
        Me.Label22.TabIndex = 52
        Me.Label22.Text = "100"
        Me.Label22.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label17
        '
        Me.Label17.Location = New System.Drawing.Point(132, 96)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(16, 16)
        Me.Label17.TabIndex = 51
        Me.Label17.Text = "~"
        '
        'Label18
        '
        Me.Label18.Location = New System.Drawing.Point(152, 96)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(24, 16)
        Me.Label18.TabIndex = 50
        Me.Label18.Text = "50"
        '
        'Label19
        '
        Me.Label19.Location = New System.Drawing.Point(104, 96)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(24, 16)
        Me.Label19.TabIndex = 49
        Me.Label19.Text = "30"
        Me.Label19.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label14
        '
        Me.Label14.Location = New System.Drawing.Point(132, 76)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(16, 16)
        Me.Label14.TabIndex = 48
        Me.Label14.Text = "~"
        '
        'Label15
        '
        Me.Label15.Location = New System.Drawing.Point(152, 76)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(24, 16)
        Me.Label15.TabIndex = 47
        Me.Label15.Text = "20"
        '
        'Label16
        '
        Me.Label16.Location = New System.Drawing.Point(104, 76)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(24, 16)
        Me.Label16.TabIndex = 46
        Me.Label16.Text = "10"
        Me.Label16.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(132, 56)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(16, 16)
        Me.Label10.TabIndex = 45
        Me.Label10.Text = "~"
        '
        'Label12
        '
        Me.Label12.Location = New System.Drawing.Point(152, 56)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(24, 16)
        Me.Label12.TabIndex = 44
        Me.Label12.Text = "3"
        '
        'Label13
        '
        Me.Label13.Location = New System.Drawing.Point(104, 56)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(24, 16)
        Me.Label13.TabIndex = 43
        Me.Label13.Text = "1"
        Me.Label13.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label11
        '
        Me.Label11.Location = New System.Drawing.Point(132, 36)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(16, 16)
        Me.Label11.TabIndex = 42
        Me.Label11.Text = "~"
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(152, 36)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(24, 16)
        Me.Label9.TabIndex = 41
        Me.Label9.Text = "1"
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(104, 36)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(24, 16)
        Me.Label8.TabIndex = 40
        Me.Label8.Text = "0"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblStocksSignalsDay
        '
        Me.lblStocksSignalsDay.Location = New System.Drawing.Point(104, 20)
        Me.lblStocksSignalsDay.Name = "lblStocksSignalsDay"
        Me.lblStocksSignalsDay.Size = New System.Drawing.Size(72, 16)
        Me.lblStocksSignalsDay.TabIndex = 39
        Me.lblStocksSignalsDay.Text = "Signals / Day"
        '
        'lblStocksTargetAccuracy
        '
        Me.lblStocksTargetAccuracy.Location = New System.Drawing.Point(8, 20)
        Me.lblStocksTargetAccuracy.Name = "lblStocksTargetAccuracy"
        Me.lblStocksTargetAccuracy.Size = New System.Drawing.Size(92, 16)
        Me.lblStocksTargetAccuracy.TabIndex = 0
        Me.lblStocksTargetAccuracy.Text = "Target Accuracy"
        '
        'optStocksCustom
        '
        Me.optStocksCustom.Location = New System.Drawing.Point(8, 136)
        Me.optStocksCustom.Name = "optStocksCustom"
        Me.optStocksCustom.Size = New System.Drawing.Size(92, 16)
        Me.optStocksCustom.TabIndex = 6
        Me.optStocksCustom.Text = "Custom"
        '
        'optStocks50
        '
        Me.optStocks50.Location = New System.Drawing.Point(8, 116)
        Me.optStocks50.Name = "optStocks50"
        Me.optStocks50.Size = New System.Drawing.Size(92, 16)
        Me.optStocks50.TabIndex = 5
        Me.optStocks50.Text = "50% ~ 60%"
        '
        'optStocks60
        '
        Me.optStocks60.Location = New System.Drawing.Point(8, 96)
        Me.optStocks60.Name = "optStocks60"
        Me.optStocks60.Size = New System.Drawing.Size(92, 16)
        Me.optStocks60.TabIndex = 4
        Me.optStocks60.Text = "60% ~ 65%"
        '
        'optStocks65
        '
        Me.optStocks65.Location = New System.Drawing.Point(8, 76)
        Me.optStocks65.Name = "optStocks65"
        Me.optStocks65.Size = New System.Drawing.Size(92, 16)
        Me.optStocks65.TabIndex = 3
        Me.optStocks65.Text = "65% ~ 70%"
        '
        'optStocks70
        '
        Me.optStocks70.Location = New System.Drawing.Point(8, 56)
        Me.optStocks70.Name = "optStocks70"
        Me.optStocks70.Size = New System.Drawing.Size(92, 16)
        Me.optStocks70.TabIndex = 2
        Me.optStocks70.Text = "70% ~ 75%"
        '
        'optStocks75
        '
        Me.optStocks75.Location = New System.Drawing.Point(8, 36)
        Me.optStocks75.Name = "optStocks75"
        Me.optStocks75.Size = New System.Drawing.Size(92, 16)
        Me.optStocks75.TabIndex = 1
        Me.optStocks75.Text = "75% ~ 80%"
        '
        'fraStocksLookup
        '
        Me.fraStocksLookup.Controls.Add(Me.lblStocksMinValues)
        Me.fraStocksLookup.Controls.Add(Me.txtStocksMinRewRisk)
        Me.fraStocksLookup.Controls.Add(Me.lblStocksMinRewRisk)
        Me.fraStocksLookup.Controls.Add(Me.txtStocksMinDev)
        Me.fraStocksLookup.Controls.Add(Me.lblStocksMinDev)
        Me.fraStocksLookup.Controls.Add(Me.txtStocksMinHits)
        Me.fraStocksLookup.Controls.Add(Me.lblStocksMinHits)
        Me.fraStocksLookup.Controls.Add(Me.txtStocksMinAdv)
        Me.fraStocksLookup.Controls.Add(Me.lblStocksMinAdv)
        Me.fraStocksLookup.Location = New System.Drawing.Point(196, 4)
        Me.fraStocksLookup.Name = "fraStocksLookup"
        Me.fraStocksLookup.Size = New System.Drawing.Size(172, 156)
        Me.fraStocksLookup.TabIndex = 1
        Me.fraStocksLookup.TabStop = False
        Me.fraStocksLookup.Text = "Knowledge Base Lookup"
        '
        'lblStocksMinValues
        '
        Me.lblStocksMinValues.Location = New System.Drawing.Point(8, 20)
        Me.lblStocksMinValues.Name = "lblStocksMinValues"
        Me.lblStocksMinValues.Size = New System.Drawing.Size(156, 16)
        Me.lblStocksMinValues.TabIndex = 19
        Me.lblStocksMinValues.Text = "Minimum Values:"
        '
        'txtStocksMinRewRisk
        '
        Me.txtStocksMinRewRisk.Location = New System.Drawing.Point(108, 112)
        Me.txtStocksMinRewRisk.MaxLength = 5
        Me.txtStocksMinRewRisk.Name = "txtStocksMinRewRisk"
        Me.txtStocksMinRewRisk.Size = New System.Drawing.Size(56, 20)
        Me.txtStocksMinRewRisk.TabIndex = 3
        Me.txtStocksMinRewRisk.Text = ""
        '
        'lblStocksMinRewRisk
        '
        Me.lblStocksMinRewRisk.Location = New System.Drawing.Point(8, 116)
        Me.lblStocksMinRewRisk.Name = "lblStocksMinRewRisk"
        Me.lblStocksMinRewRisk.Size = New System.Drawing.Size(96, 16)
        Me.lblStocksMinRewRisk.TabIndex = 14
        Me.lblStocksMinRewRisk.Text = "Reward - Risk:"
        '
        'txtStocksMinDev
        '
        Me.txtStocksMinDev.Location = New System.Drawing.Point(108, 88)
        Me.txtStocksMinDev.MaxLength = 5
        Me.txtStocksMinDev.Name = "txtStocksMinDev"
        Me.txtStocksMinDev.Size = New System.Drawing.Size(56, 20)
        Me.txtStocksMinDev.TabIndex = 2
        Me.txtStocksMinDev.Text = ""
        '
        'lblStocksMinDev
        '
        Me.lblStocksMinDev.Location = New System.Drawing.Point(8, 92)
        Me.lblStocksMinDev.Name = "lblStocksMinDev"
        Me.lblStocksMinDev.Size = New System.Drawing.Size(96, 16)
        Me.lblStocksMinDev.TabIndex = 13
        Me.lblStocksMinDev.Text = "Deviation:"
        '
        'txtStocksMinHits
        '
        Me.txtStocksMinHits.Location = New System.Drawing.Point(108, 64)
        Me.txtStocksMinHits.MaxLength = 3
        Me.txtStocksMinHits.Name = "txtStocksMinHits"
        Me.txtStocksMinHits.Size = New System.Drawing.Size(56, 20)
        Me.txtStocksMinHits.TabIndex = 1
        Me.txtStocksMinHits.Text = ""
        '
        'lblStocksMinHits
        '
        Me.lblStocksMinHits.Location = New System.Drawing.Point(8, 68)
        Me.lblStocksMinHits.Name = "lblStocksMinHits"
        Me.lblStocksMinHits.Size = New System.Drawing.Size(96, 16)
        Me.lblStocksMinHits.TabIndex = 12
        Me.lblStocksMinHits.Text = "Hits:"
        '
        'txtStocksMinAdv
        '
        Me.txtStocksMinAdv.Location = New System.Drawing.Point(108, 40)
        Me.txtStocksMinAdv.MaxLength = 3
        Me.txtStocksMinAdv.Name = "txtStocksMinAdv"
        Me.txtStocksMinAdv.Size = New System.Drawing.Size(56, 20)
        Me.txtStocksMinAdv.TabIndex = 0
        Me.txtStocksMinAdv.Text = ""
        '
        'lblStocksMinAdv
        '
        Me.lblStocksMinAdv.Location = New System.Drawing.Point(8, 44)
        Me.lblStocksMinAdv.Name = "lblStocksMinAdv"
        Me.lblStocksMinAdv.Size = New System.Drawing.Size(96, 16)
        Me.lblStocksMinAdv.TabIndex = 11
        Me.lblStocksMinAdv.Text = "Advisor:"
        '
        'TabFutures
        '
        Me.TabFutures.Controls.Add(Me.fraFuturesCannedSettings)
        Me.TabFutures.Controls.Add(Me.fraFuturesLookup)
        Me.TabFutures.Controls.Add(Me.cmbCommodity)
        Me.TabFutures.Controls.Add(Me.lblCommodity)
        Me.TabFutures.Location = New System.Drawing.Point(4, 22)
        Me.TabFutures.Name = "TabFutures"
        Me.TabFutures.Size = New System.Drawing.Size(368, 162)
        Me.TabFutures.TabIndex = 1
        Me.TabFutures.Text = "Futures"
        Me.TabFutures.Visible = False
        '
        'fraFuturesCannedSettings
        '
        Me.fraFuturesCannedSettings.Controls.Add(Me.Label39)
        Me.fraFuturesCannedSettings.Controls.Add(Me.Label40)
        Me.fraFuturesCannedSettings.Controls.Add(Me.Label41)
        Me.fraFuturesCannedSettings.Controls.Add(Me.Label42)
        Me.fraFuturesCannedSettings.Controls.Add(Me.Label43)
        Me.fraFuturesCannedSettings.Controls.Add(Me.Label44)
        Me.fraFuturesCannedSettings.Controls.Add(Me.Label45)
        Me.fraFuturesCannedSettings.Controls.Add(Me.Label46)
        Me.fraFuturesCannedSettings.Controls.Add(Me.Label47)
        Me.fraFuturesCannedSettings.Controls.Add(Me.lblFuturesSignalsDay)
        Me.fraFuturesCannedSettings.Controls.Add(Me.lblFuturesTargetAccuracy)
        Me.fraFuturesCannedSettings.Controls.Add(Me.optFuturesCustom)
        Me.fraFuturesCannedSettings.Controls.Add(Me.optFutures55)
        Me.fraFuturesCannedSettings.Controls.Add(Me.optFutures60)
        Me.fraFuturesCannedSettings.Controls.Add(Me.optFutures65)
        Me.fraFuturesCannedSettings.Location = New System.Drawing.Point(4, 40)
        Me.fraFuturesCannedSettings.Name = "fraFuturesCannedSettings"
        Me.fraFuturesCannedSettings.Size = New System.Drawing.Size(188, 120)
        Me.fraFuturesCannedSettings.TabIndex = 1
        Me.fraFuturesCannedSettings.TabStop = False
        Me.fraFuturesCannedSettings.Text = "Canned Settings"
        '
        'Label39
        '
        Me.Label39.Location = New System.Drawing.Point(132, 80)
        Me.Label39.Name = "Label39"
        Me.Label39.Size = New System.Drawing.Size(16, 16)
        Me.Label39.TabIndex = 54
        Me.Label39.Text = "~"
        '
        'Label40
        '
        Me.Label40.Location = New System.Drawing.Point(152, 80)
        Me.Label40.Name = "Label40"
        Me.Label40.Size = New System.Drawing.Size(24, 16)
        Me.Label40.TabIndex = 53
        Me.Label40.Text = "120"
        '
        'Label41
        '
        Me.Label41.Location = New System.Drawing.Point(104, 80)
        Me.Label41.Name = "Label41"
        Me.Label41.Size = New System.Drawing.Size(24, 16)
        Me.Label41.TabIndex = 52
        Me.Label41.Text = "100"
        Me.Label41.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label42
        '
        Me.Label42.Location = New System.Drawing.Point(132, 60)
        Me.Label42.Name = "Label42"
        Me.Label42.Size = New System.Drawing.Size(16, 16)
        Me.Label42.TabIndex = 51
        Me.Label42.Text = "~"
        '
        'Label43
        '
        Me.Label43.Location = New System.Drawing.Point(152, 60)
        Me.Label43.Name = "Label43"
        Me.Label43.Size = New System.Drawing.Size(24, 16)
        Me.Label43.TabIndex = 50
        Me.Label43.Text = "50"
        '
        'Label44
        '
        Me.Label44.Location = New System.Drawing.Point(104, 60)
        Me.Label44.Name = "Label44"
        Me.Label44.Size = New System.Drawing.Size(24, 16)
        Me.Label44.TabIndex = 49
        Me.Label44.Text = "30"
        Me.Label44.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label45
        '
        Me.Label45.Location = New System.Drawing.Point(132, 40)
        Me.Label45.Name = "Label45"
        Me.Label45.Size = New System.Drawing.Size(16, 16)
        Me.Label45.TabIndex = 48
        Me.Label45.Text = "~"
        '
        'Label46
        '
        Me.Label46.Location = New System.Drawing.Point(152, 40)
        Me.Label46.Name = "Label46"
        Me.Label46.Size = New System.Drawing.Size(24, 16)
        Me.Label46.TabIndex = 47
        Me.Label46.Text = "20"
        '
        'Label47
        '
        Me.Label47.Location = New System.Drawing.Point(104, 40)
        Me.Label47.Name = "Label47"
        Me.Label47.Size = New System.Drawing.Size(24, 16)
        Me.Label47.TabIndex = 46
        Me.Label47.Text = "10"
        Me.Label47.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblFuturesSignalsDay
        '
        Me.lblFuturesSignalsDay.Location = New System.Drawing.Point(104, 20)
        Me.lblFuturesSignalsDay.Name = "lblFuturesSignalsDay"
        Me.lblFuturesSignalsDay.Size = New System.Drawing.Size(72, 16)
        Me.lblFuturesSignalsDay.TabIndex = 39
        Me.lblFuturesSignalsDay.Text = "Signals / Day"
        '
        'lblFuturesTargetAccuracy
        '
        Me.lblFuturesTargetAccuracy.Location = New System.Drawing.Point(8, 20)
        Me.lblFuturesTargetAccuracy.Name = "lblFuturesTargetAccuracy"
        Me.lblFuturesTargetAccuracy.Size = New System.Drawing.Size(92, 16)
        Me.lblFuturesTargetAccuracy.TabIndex = 0
        Me.lblFuturesTargetAccuracy.Text = "Target Accuracy"
        '
        'optFuturesCustom
        '
        Me.optFuturesCustom.Location = New System.Drawing.Point(8, 100)
        Me.optFuturesCustom.Name = "optFuturesCustom"
        Me.optFuturesCustom.Size = New System.Drawing.Size(92, 16)
        Me.optFuturesCustom.TabIndex = 4
        Me.optFuturesCustom.Text = "Custom"
        '
        'optFutures55
        '
        Me.optFutures55.Location = New System.Drawing.Point(8, 80)
        Me.optFutures55.Name = "optFutures55"
        Me.optFutures55.Size = New System.Drawing.Size(92, 16)
        Me.optFutures55.TabIndex = 3
        Me.optFutures55.Text = "55% ~ 60%"
        '
        'optFutures60
        '
        Me.optFutures60.Location = New System.Drawing.Point(8, 60)
        Me.optFutures60.Name = "optFutures60"
        Me.optFutures60.Size = New System.Drawing.Size(92, 16)
        Me.optFutures60.TabIndex = 2
        Me.optFutures60.Text = "60% ~ 65%"
        '
        'optFutures65
        '
        Me.optFutures65.Location = New System.Drawing.Point(8, 40)
        Me.optFutures65.Name = "optFutures65"
        Me.optFutures65.Size = New System.Drawing.Size(92, 16)
        Me.optFutures65.TabIndex = 1
        Me.optFutures65.Text = "65% ~ 70%"
        '
        'fraFuturesLookup
        '
        Me.fraFuturesLookup.Controls.Add(Me.lblFuturesMinValues)
        Me.fraFuturesLookup.Controls.Add(Me.txtFuturesMinRewRisk)
        Me.fraFuturesLookup.Controls.Add(Me.lblFuturesMinRewRisk)
        Me.fraFuturesLookup.Controls.Add(Me.txtFuturesMinDev)
        Me.fraFuturesLookup.Controls.Add(Me.lblFuturesMinDev)
        Me.fraFuturesLookup.Controls.Add(Me.txtFuturesMinHits)
        Me.fraFuturesLookup.Controls.Add(Me.lblFuturesMinHits)
        Me.fraFuturesLookup.Controls.Add(Me.txtFuturesMinAdv)
        Me.fraFuturesLookup.Controls.Add(Me.lblFuturesMinAdv)
        Me.fraFuturesLookup.Location = New System.Drawing.Point(196, 4)
        Me.fraFuturesLookup.Name = "fraFuturesLookup"
        Me.fraFuturesLookup.Size = New System.Drawing.Size(172, 156)
        Me.fraFuturesLookup.TabIndex = 2
        Me.fraFuturesLookup.TabStop = False
        Me.fraFuturesLookup.Text = "Knowledge Base Lookup"
        '
        'lblFuturesMinValues
        '
        Me.lblFuturesMinValues.Location = New System.Drawing.Point(8, 20)
        Me.lblFuturesMinValues.Name = "lblFuturesMinValues"
        Me.lblFuturesMinValues.Size = New System.Drawing.Size(156, 16)
        Me.lblFuturesMinValues.TabIndex = 19
        Me.lblFuturesMinValues.Text = "Minimum Values:"
        '
        'txtFuturesMinRewRisk
        '
        Me.txtFuturesMinRewRisk.Location = New System.Drawing.Point(108, 112)
        Me.txtFuturesMinRewRisk.MaxLength = 5
        Me.txtFuturesMinRewRisk.Name = "txtFuturesMinRewRisk"
        Me.txtFuturesMinRewRisk.Size = New System.Drawing.Size(56, 20)
        Me.txtFuturesMinRewRisk.TabIndex = 3
        Me.txtFuturesMinRewRisk.Text = ""
        '
        'lblFuturesMinRewRisk
        '
        Me.lblFuturesMinRewRisk.Location = New System.Drawing.Point(8, 116)
        Me.lblFuturesMinRewRisk.Name = "lblFuturesMinRewRisk"
        Me.lblFuturesMinRewRisk.Size = New System.Drawing.Size(96, 16)
        Me.lblFuturesMinRewRisk.TabIndex = 14
        Me.lblFuturesMinRewRisk.Text = "Reward - Risk:"
        '
        'txtFuturesMinDev
        '
        Me.txtFuturesMinDev.Location = New System.Drawing.Point(108, 88)
        Me.txtFuturesMinDev.MaxLength = 5
        Me.txtFuturesMinDev.Name = "txtFuturesMinDev"
        Me.txtFuturesMinDev.Size = New System.Drawing.Size(56, 20)
        Me.txtFuturesMinDev.TabIndex = 2
        Me.txtFuturesMinDev.Text = ""
        '
        'lblFuturesMinDev
        '
        Me.lblFuturesMinDev.Location = New System.Drawing.Point(8, 92)
        Me.lblFuturesMinDev.Name = "lblFuturesMinDev"
        Me.lblFuturesMinDev.Size = New System.Drawing.Size(96, 16)
        Me.lblFuturesMinDev.TabIndex = 13
        Me.lblFuturesMinDev.Text = "Deviation:"
        '
        'txtFuturesMinHits
        '
        Me.txtFuturesMinHits.Location = New System.Drawing.Point(108, 64)
        Me.txtFuturesMinHits.MaxLength = 3
        Me.txtFuturesMinHits.Name = "txtFuturesMinHits"
        Me.txtFuturesMinHits.Size = New System.Drawing.Size(56, 20)
        Me.txtFuturesMinHits.TabIndex = 1
        Me.txtFuturesMinHits.Text = ""
        '
        'lblFuturesMinHits
        '
        Me.lblFuturesMinHits.Location = New System.Drawing.Point(8, 68)
        Me.lblFuturesMinHits.Name = "lblFuturesMinHits"
        Me.lblFuturesMinHits.Size = New System.Drawing.Size(96, 16)
        Me.lblFuturesMinHits.TabIndex = 12
        Me.lblFuturesMinHits.Text = "Hits:"
        '
        'txtFuturesMinAdv
        '
        Me.txtFuturesMinAdv.Location = New System.Drawing.Point(108, 40)
        Me.txtFuturesMinAdv.MaxLength = 3
        Me.txtFuturesMinAdv.Name = "txtFuturesMinAdv"
        Me.txtFuturesMinAdv.Size = New System.Drawing.Size(56, 20)
        Me.txtFuturesMinAdv.TabIndex = 0
        Me.txtFuturesMinAdv.Text = ""
        '
        'lblFuturesMinAdv
        '
        Me.lblFuturesMinAdv.Location = New System.Drawing.Point(8, 44)
        Me.lblFuturesMinAdv.Name = "lblFuturesMinAdv"
        Me.lblFuturesMinAdv.Size = New System.Drawing.Size(96, 16)
        Me.lblFuturesMinAdv.TabIndex = 11
        Me.lblFuturesMinAdv.Text = "Advisor:"
        '
        'cmbCommodity
        '
        Me.cmbCommodity.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCommodity.Location = New System.Drawing.Point(90, 8)
        Me.cmbCommodity.Name = "cmbCommodity"
        Me.cmbCommodity.Size = New System.Drawing.Size(102, 21)
        Me.cmbCommodity.TabIndex = 0
        '
        'lblCommodity
        '
        Me.lblCommodity.Location = New System.Drawing.Point(4, 12)
        Me.lblCommodity.Name = "lblCommodity"
        Me.lblCommodity.Size = New System.Drawing.Size(76, 16)
        Me.lblCommodity.TabIndex = 0
        Me.lblCommodity.Text = "Commodity:"
        '
        'TabFunds
        '
        Me.TabFunds.Controls.Add(Me.fraFundsCannedSettings)
        Me.TabFunds.Controls.Add(Me.fraFundsLookup)
        Me.TabFunds.Location = New System.Drawing.Point(4, 22)
        Me.TabFunds.Name = "TabFunds"
        Me.TabFunds.Size = New System.Drawing.Size(368, 162)
        Me.TabFunds.TabIndex = 2
        Me.TabFunds.Text = "Funds"
        Me.TabFunds.Visible = False
        '
        'fraFundsCannedSettings
        '
        Me.fraFundsCannedSettings.Controls.Add(Me.Label2)
        Me.fraFundsCannedSettings.Controls.Add(Me.Label3)
        Me.fraFundsCannedSettings.Controls.Add(Me.Label4)
        Me.fraFundsCannedSettings.Controls.Add(Me.Label24)
        Me.fraFundsCannedSettings.Controls.Add(Me.Label26)
        Me.fraFundsCannedSettings.Controls.Add(Me.Label27)
        Me.fraFundsCannedSettings.Controls.Add(Me.Label28)
        Me.fraFundsCannedSettings.Controls.Add(Me.Label29)
        Me.fraFundsCannedSettings.Controls.Add(Me.Label30)
        Me.fraFundsCannedSettings.Controls.Add(Me.Label31)
        Me.fraFundsCannedSettings.Controls.Add(Me.Label32)
        Me.fraFundsCannedSettings.Controls.Add(Me.Label33)
        Me.fraFundsCannedSettings.Controls.Add(Me.Label34)
        Me.fraFundsCannedSettings.Controls.Add(Me.Label35)
        Me.fraFundsCannedSettings.Controls.Add(Me.Label36)
        Me.fraFundsCannedSettings.Controls.Add(Me.lblFundsSignalsDay)
        Me.fraFundsCannedSettings.Controls.Add(Me.lblFundsTargetAccuracy)
        Me.fraFundsCannedSettings.Controls.Add(Me.optFundsCustom)
        Me.fraFundsCannedSettings.Controls.Add(Me.optFunds50)
        Me.fraFundsCannedSettings.Controls.Add(Me.optFunds60)
        Me.fraFundsCannedSettings.Controls.Add(Me.optFunds65)
        Me.fraFundsCannedSettings.Controls.Add(Me.optFunds70)
        Me.fraFundsCannedSettings.Controls.Add(Me.optFunds75)
        Me.fraFundsCannedSettings.Location = New System.Drawing.Point(4, 4)
        Me.fraFundsCannedSettings.Name = "fraFundsCannedSettings"
        Me.fraFundsCannedSettings.Size = New System.Drawing.Size(188, 156)
        Me.fraFundsCannedSettings.TabIndex = 0
        Me.fraFundsCannedSettings.TabStop = False
        Me.fraFundsCannedSettings.Text = "Canned Settings"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(132, 116)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(16, 16)
        Me.Label2.TabIndex = 54
        Me.Label2.Text = "~"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(152, 116)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(24, 16)
        Me.Label3.TabIndex = 53
        Me.Label3.Text = "120"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(104, 116)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(24, 16)
        Me.Label4.TabIndex = 52
        Me.Label4.Text = "100"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label24
        '
        Me.Label24.Location = New System.Drawing.Point(132, 96)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(16, 16)
        Me.Label24.TabIndex = 51
        Me.Label24.Text = "~"
        '
        'Label26
        '
        Me.Label26.Location = New System.Drawing.Point(152, 96)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(24, 16)
        Me.Label26.TabIndex = 50
        Me.Label26.Text = "50"
        '
        'Label27
        '
        Me.Label27.Location = New System.Drawing.Point(104, 96)
        Me.Label27.Name = "Label27"
        Me.Label27.Size = New System.Drawing.Size(24, 16)
        Me.Label27.TabIndex = 49
        Me.Label27.Text = "30"
        Me.Label27.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label28
        '
        Me.Label28.Location = New System.Drawing.Point(132, 76)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(16, 16)
        Me.Label28.TabIndex = 48
        Me.Label28.Text = "~"
        '
        'Label29
        '
        Me.Label29.Location = New System.Drawing.Point(152, 76)
        Me.Label29.Name = "Label29"
        Me.Label29.Size = New System.Drawing.Size(24, 16)
        Me.Label29.TabIndex = 47
        Me.Label29.Text = "20"
        '
        'Label30
        '
        Me.Label30.Location = New System.Drawing.Point(104, 76)
        Me.Label30.Name = "Label30"
        Me.Label30.Size = New System.Drawing.Size(24, 16)
        Me.Label30.TabIndex = 46
        Me.Label30.Text = "10"
        Me.Label30.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label31
        '
        Me.Label31.Location = New System.Drawing.Point(132, 56)
        Me.Label31.Name = "Label31"
        Me.Label31.Size = New System.Drawing.Size(16, 16)
        Me.Label31.TabIndex = 45
        Me.Label31.Text = "~"
        '
        'Label32
        '
        Me.Label32.Location = New System.Drawing.Point(152, 56)
        Me.Label32.Name = "Label32"
        Me.Label32.Size = New System.Drawing.Size(24, 16)
        Me.Label32.TabIndex = 44
        Me.Label32.Text = "3"
        '
        'Label33
        '
        Me.Label33.Location = New System.Drawing.Point(104, 56)
        Me.Label33.Name = "Label33"
        Me.Label33.Size = New System.Drawing.Size(24, 16)
        Me.Label33.TabIndex = 43
        Me.Label33.Text = "1"
        Me.Label33.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label34
        '
        Me.Label34.Location = New System.Drawing.Point(132, 36)
        Me.Label34.Name = "Label34"
        Me.Label34.Size = New System.Drawing.Size(16, 16)
        Me.Label34.TabIndex = 42
        Me.Label34.Text = "~"
        '
        'Label35
        '
        Me.Label35.Location = New System.Drawing.Point(152, 36)
        Me.Label35.Name = "Label35"
        Me.Label35.Size = New System.Drawing.Size(24, 16)
        Me.Label35.TabIndex = 41
        Me.Label35.Text = "1"
        '
        'Label36
        '
        Me.Label36.Location = New System.Drawing.Point(104, 36)
        Me.Label36.Name = "Label36"
        Me.Label36.Size = New System.Drawing.Size(24, 16)
        Me.Label36.TabIndex = 40
        Me.Label36.Text = "0"
        Me.Label36.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblFundsSignalsDay
        '
        Me.lblFundsSignalsDay.Location = New System.Drawing.Point(104, 20)
        Me.lblFundsSignalsDay.Name = "lblFundsSignalsDay"
        Me.lblFundsSignalsDay.Size = New System.Drawing.Size(72, 16)
        Me.lblFundsSignalsDay.TabIndex = 39
        Me.lblFundsSignalsDay.Text = "Signals / Day"
        '
        'lblFundsTargetAccuracy
        '
        Me.lblFundsTargetAccuracy.Location = New System.Drawing.Point(8, 20)
        Me.lblFundsTargetAccuracy.Name = "lblFundsTargetAccuracy"
        Me.lblFundsTargetAccuracy.Size = New System.Drawing.Size(92, 16)
        Me.lblFundsTargetAccuracy.TabIndex = 0
        Me.lblFundsTargetAccuracy.Text = "Target Accuracy"
        '
        'optFundsCustom
        '
        Me.optFundsCustom.Location = New System.Drawing.Point(8, 136)
        Me.optFundsCustom.Name = "optFundsCustom"
        Me.optFundsCustom.Size = New System.Drawing.Size(92, 16)
        Me.optFundsCustom.TabIndex = 6
        Me.optFundsCustom.Text = "Custom"
        '
        'optFunds50
        '
        Me.optFunds50.Location = New System.Drawing.Point(8, 116)
        Me.optFunds50.Name = "optFunds50"
        Me.optFunds50.Size = New System.Drawing.Size(92, 16)
        Me.optFunds50.TabIndex = 5
        Me.optFunds50.Text = "50% ~ 60%"
        '
        'optFunds60
        '
        Me.optFunds60.Location = New System.Drawing.Point(8, 96)
        Me.optFunds60.Name = "optFunds60"
        Me.optFunds60.Size = New System.Drawing.Size(92, 16)
        Me.optFunds60.TabIndex = 4
        Me.optFunds60.Text = "60% ~ 65%"
        '
        'optFunds65
        '
        Me.optFunds65.Location = New System.Drawing.Point(8, 76)
        Me.optFunds65.Name = "optFunds65"
        Me.optFunds65.Size = New System.Drawing.Size(92, 16)
        Me.optFunds65.TabIndex = 3
        Me.optFunds65.Text = "65% ~ 70%"
        '
        'optFunds70
        '
        Me.optFunds70.Location = New System.Drawing.Point(8, 56)
        Me.optFunds70.Name = "optFunds70"
        Me.optFunds70.Size = New System.Drawing.Size(92, 16)
        Me.optFunds70.TabIndex = 2
        Me.optFunds70.Text = "70% ~ 75%"
        '
        'optFunds75
        '
        Me.optFunds75.Location = New System.Drawing.Point(8, 36)
        Me.optFunds75.Name = "optFunds75"
        Me.optFunds75.Size = New System.Drawing.Size(92, 16)
        Me.optFunds75.TabIndex = 1
        Me.optFunds75.Text = "75% ~ 80%"
        '
        'fraFundsLookup
        '
        Me.fraFundsLookup.Controls.Add(Me.lblFundsMinValues)
        Me.fraFundsLookup.Controls.Add(Me.txtFundsMinRewRisk)
        Me.fraFundsLookup.Controls.Add(Me.lblFundsMinRewRisk)
        Me.fraFundsLookup.Controls.Add(Me.txtFundsMinDev)
        Me.fraFundsLookup.Controls.Add(Me.lblFundsMinDev)
        Me.fraFundsLookup.Controls.Add(Me.txtFundsMinHits)
        Me.fraFundsLookup.Controls.Add(Me.lblFundsMinHits)
        Me.fraFundsLookup.Controls.Add(Me.txtFundsMinAdv)
        Me.fraFundsLookup.Controls.Add(Me.lblFundsMinAdv)
        Me.fraFundsLookup.Location = New System.Drawing.Point(196, 4)
        Me.fraFundsLookup.Name = "fraFundsLookup"
        Me.fraFundsLookup.Size = New System.Drawing.Size(172, 156)
        Me.fraFundsLookup.TabIndex = 1
        Me.fraFundsLookup.TabStop = False
        Me.fraFundsLookup.Text = "Knowledge Base Lookup"
        '
        'lblFundsMinValues
        '
        Me.lblFundsMinValues.Location = New System.Drawing.Point(8, 20)
        Me.lblFundsMinValues.Name = "lblFundsMinValues"
        Me.lblFundsMinValues.Size = New System.Drawing.Size(156, 16)
        Me.lblFundsMinValues.TabIndex = 19
        Me.lblFundsMinValues.Text = "Minimum Values:"
        '
        'txtFundsMinRewRisk
        '
        Me.txtFundsMinRewRisk.Location = New System.Drawing.Point(108, 112)
        Me.txtFundsMinRewRisk.MaxLength = 5
        Me.txtFundsMinRewRisk.Name = "txtFundsMinRewRisk"
        Me.txtFundsMinRewRisk.Size = New System.Drawing.Size(56, 20)
        Me.txtFundsMinRewRisk.TabIndex = 3
        Me.txtFundsMinRewRisk.Text = ""
        '
        'lblFundsMinRewRisk
        '
        Me.lblFundsMinRewRisk.Location = New System.Drawing.Point(8, 116)
        Me.lblFundsMinRewRisk.Name = "lblFundsMinRewRisk"
        Me.lblFundsMinRewRisk.Size = New System.Drawing.Size(96, 16)
        Me.lblFundsMinRewRisk.TabIndex = 14
        Me.lblFundsMinRewRisk.Text = "Reward - Risk:"
        '
        'txtFundsMinDev
        '
        Me.txtFundsMinDev.Location = New System.Drawing.Point(108, 88)
        Me.txtFundsMinDev.MaxLength = 5
        Me.txtFundsMinDev.Name = "txtFundsMinDev"
        Me.txtFundsMinDev.Size = New System.Drawing.Size(56, 20)
        Me.txtFundsMinDev.TabIndex = 2
        Me.txtFundsMinDev.Text = ""
        '
        'lblFundsMinDev
        '
        Me.lblFundsMinDev.Location = New System.Drawing.Point(8, 92)
        Me.lblFundsMinDev.Name = "lblFundsMinDev"
        Me.lblFundsMinDev.Size = New System.Drawing.Size(96, 16)
        Me.lblFundsMinDev.TabIndex = 13
        Me.lblFundsMinDev.Text = "Deviation:"
        '
        'txtFundsMinHits
        '
        Me.txtFundsMinHits.Location = New System.Drawing.Point(108, 64)
        Me.txtFundsMinHits.MaxLength = 3
        Me.txtFundsMinHits.Name = "txtFundsMinHits"
        Me.txtFundsMinHits.Size = New System.Drawing.Size(56, 20)
        Me.txtFundsMinHits.TabIndex = 1
        Me.txtFundsMinHits.Text = ""
        '
        'lblFundsMinHits
        '
        Me.lblFundsMinHits.Location = New System.Drawing.Point(8, 68)
        Me.lblFundsMinHits.Name = "lblFundsMinHits"
        Me.lblFundsMinHits.Size = New System.Drawing.Size(96, 16)
        Me.lblFundsMinHits.TabIndex = 12
        Me.lblFundsMinHits.Text = "Hits:"
        '
        'txtFundsMinAdv
        '
        Me.txtFundsMinAdv.Location = New System.Drawing.Point(108, 40)
        Me.txtFundsMinAdv.MaxLength = 3
        Me.txtFundsMinAdv.Name = "txtFundsMinAdv"
        Me.txtFundsMinAdv.Size = New System.Drawing.Size(56, 20)
        Me.txtFundsMinAdv.TabIndex = 0
        Me.txtFundsMinAdv.Text = ""
        '
        'lblFundsMinAdv
        '
        Me.lblFundsMinAdv.Location = New System.Drawing.Point(8, 44)
        Me.lblFundsMinAdv.Name = "lblFundsMinAdv"
        Me.lblFundsMinAdv.Size = New System.Drawing.Size(96, 16)
        Me.lblFundsMinAdv.TabIndex = 11
        Me.lblFundsMinAdv.Text = "Advisor:"
        '
        'ctlBlockARM2R2
        '
        Me.Controls.Add(Me.tabSymbolType)
        Me.Name = "ctlBlockARM2R2"
        Me.Size = New System.Drawing.Size(376, 188)
        Me.tabSymbolType.ResumeLayout(False)
        Me.tabStocks.ResumeLayout(False)
        Me.fraStocksCannedSettings.ResumeLayout(False)
        Me.fraStocksLookup.ResumeLayout(False)
        Me.TabFutures.ResumeLayout(False)
        Me.fraFuturesCannedSettings.ResumeLayout(False)
        Me.fraFuturesLookup.ResumeLayout(False)
        Me.TabFunds.ResumeLayout(False)
        Me.fraFundsCannedSettings.ResumeLayout(False)
        Me.fraFundsLookup.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents tabSymbolType As System.Windows.Forms.TabControl
    Friend WithEvents tabStocks As System.Windows.Forms.TabPage
    Friend WithEvents TabFutures As System.Windows.Forms.TabPage
    Friend WithEvents TabFunds As System.Windows.Forms.TabPage
    Friend WithEvents txtStocksMinRewRisk As System.Windows.Forms.TextBox
    Friend WithEvents txtStocksMinDev As System.Windows.Forms.TextBox
    Friend WithEvents txtStocksMinHits As System.Windows.Forms.TextBox
    Friend WithEvents txtStocksMinAdv As System.Windows.Forms.TextBox
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents optStocksCustom As System.Windows.Forms.RadioButton
    Friend WithEvents optStocks50 As System.Windows.Forms.RadioButton
    Friend WithEvents optStocks60 As System.Windows.Forms.RadioButton
    Friend WithEvents optStocks65 As System.Windows.Forms.RadioButton
    Friend WithEvents optStocks70 As System.Windows.Forms.RadioButton
    Friend WithEvents optStocks75 As System.Windows.Forms.RadioButton
    Friend WithEvents lblStocksMinRewRisk As System.Windows.Forms.Label
    Friend WithEvents lblStocksMinDev As System.Windows.Forms.Label
    Friend WithEvents lblStocksMinHits As System.Windows.Forms.Label
    Friend WithEvents lblStocksMinAdv As System.Windows.Forms.Label
    Friend WithEvents fraStocksLookup As System.Windows.Forms.GroupBox
    Friend WithEvents fraFuturesLookup As System.Windows.Forms.GroupBox
    Friend WithEvents fraFundsLookup As System.Windows.Forms.GroupBox
    Friend WithEvents txtFuturesMinRewRisk As System.Windows.Forms.TextBox
    Friend WithEvents lblFuturesMinRewRisk As System.Windows.Forms.Label
    Friend WithEvents txtFuturesMinDev As System.Windows.Forms.TextBox
    Friend WithEvents lblFuturesMinDev As System.Windows.Forms.Label
    Friend WithEvents txtFuturesMinHits As System.Windows.Forms.TextBox
    Friend WithEvents lblFuturesMinHits As System.Windows.Forms.Label
    Friend WithEvents txtFuturesMinAdv As System.Windows.Forms.TextBox
    Friend WithEvents lblFuturesMinAdv As System.Windows.Forms.Label
    Friend WithEvents txtFundsMinRewRisk As System.Windows.Forms.TextBox
    Friend WithEvents lblFundsMinRewRisk As System.Windows.Forms.Label
    Friend WithEvents txtFundsMinDev As System.Windows.Forms.TextBox
    Friend WithEvents lblFundsMinDev As System.Windows.Forms.Label
    Friend WithEvents txtFundsMinHits As System.Windows.Forms.TextBox
    Friend WithEvents lblFundsMinHits As System.Windows.Forms.Label
    Friend WithEvents txtFundsMinAdv As System.Windows.Forms.TextBox
    Friend WithEvents lblFundsMinAdv As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents Label27 As System.Windows.Forms.Label
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents Label29 As System.Windows.Forms.Label
    Friend WithEvents Label30 As System.Windows.Forms.Label
    Friend WithEvents Label31 As System.Windows.Forms.Label
    Friend WithEvents Label32 As System.Windows.Forms.Label
    Friend WithEvents Label33 As System.Windows.Forms.Label
    Friend WithEvents Label34 As System.Windows.Forms.Label
    Friend WithEvents Label35 As System.Windows.Forms.Label
    Friend WithEvents Label36 As System.Windows.Forms.Label
    Friend WithEvents optFundsCustom As System.Windows.Forms.RadioButton
    Friend WithEvents optFunds50 As System.Windows.Forms.RadioButton
    Friend WithEvents optFunds60 As System.Windows.Forms.RadioButton
    Friend WithEvents optFunds65 As System.Windows.Forms.RadioButton
    Friend WithEvents optFunds70 As System.Windows.Forms.RadioButton
    Friend WithEvents optFunds75 As System.Windows.Forms.RadioButton
    Friend WithEvents Label39 As System.Windows.Forms.Label
    Friend WithEvents Label40 As System.Windows.Forms.Label
    Friend WithEvents Label41 As System.Windows.Forms.Label
    Friend WithEvents Label42 As System.Windows.Forms.Label
    Friend WithEvents Label43 As System.Windows.Forms.Label
    Friend WithEvents Label44 As System.Windows.Forms.Label
    Friend WithEvents Label45 As System.Windows.Forms.Label
    Friend WithEvents Label46 As System.Windows.Forms.Label
    Friend WithEvents Label47 As System.Windows.Forms.Label
    Friend WithEvents optFuturesCustom As System.Windows.Forms.RadioButton
    Friend WithEvents optFutures60 As System.Windows.Forms.RadioButton
    Friend WithEvents optFutures65 As System.Windows.Forms.RadioButton
    Friend WithEvents optFutures55 As System.Windows.Forms.RadioButton
    Friend WithEvents fraStocksCannedSettings As System.Windows.Forms.GroupBox
    Friend WithEvents fraFuturesCannedSettings As System.Windows.Forms.GroupBox
    Friend WithEvents fraFundsCannedSettings As System.Windows.Forms.GroupBox
    Friend WithEvents lblStocksSignalsDay As System.Windows.Forms.Label
    Friend WithEvents lblStocksTargetAccuracy As System.Windows.Forms.Label
    Friend WithEvents lblFuturesSignalsDay As System.Windows.Forms.Label
    Friend WithEvents lblFuturesTargetAccuracy As System.Windows.Forms.Label
    Friend WithEvents lblFundsSignalsDay As System.Windows.Forms.Label
    Friend WithEvents lblFundsTargetAccuracy As System.Windows.Forms.Label
    Friend WithEvents lblStocksMinValues As System.Windows.Forms.Label
    Friend WithEvents lblFuturesMinValues As System.Windows.Forms.Label
    Friend WithEvents lblFundsMinValues As System.Windows.Forms.Label
    Friend WithEvents lblCommodity As System.Windows.Forms.Label
    Friend WithEvents cmbCommodity As System.Windows.Forms.ComboBox

End Class
