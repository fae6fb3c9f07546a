<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctlAccounts
    Inherits ZenveLor.ctlBase

    'UserControl1 overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.fraAccountSummary = New System.Windows.Forms.GroupBox
        Me.lblBuyingPowerValue = New System.Windows.Forms.Label
        Me.lblAvailableCashValue = New System.Windows.Forms.Label
        Me.lblValueShortsValue = New System.Windows.Forms.Label
        Me.lblAccountEquityValue = New System.Windows.Forms.Label
        Me.lblValueShorts = New System.Windows.Forms.Label
        Me.lblValueLongs = New System.Windows.Forms.Label
        Me.lblAccountEquity = New System.Windows.Forms.Label
        Me.lblAvailableCash = New System.Windows.Forms.Label
        Me.lblBuyingPower = New System.Windows.Forms.Label
        Me.lblValueLongsValue = New System.Windows.Forms.Label
        Me.cmdAddAccount = New System.Windows.Forms.Button
        Me.cmdEditAccount = New System.Windows.Forms.Button
        Me.cmdDeleteAccount = New System.Windows.Forms.Button
        Me.fraAccountInfo = New System.Windows.Forms.GroupBox
        Me.lblConfirmation = New System.Windows.Forms.Label
        Me.lblOpenBalanceValue = New System.Windows.Forms.Label
        Me.lblMaxMarginValue = New System.Windows.Forms.Label
        Me.lblMaxMargin = New System.Windows.Forms.Label
        Me.lblOpenBalance = New System.Windows.Forms.Label
        Me.lblTypeValue = New System.Windows.Forms.Label
        Me.lblType = New System.Windows.Forms.Label
        Me.fraDefaultTradingInfo = New System.Windows.Forms.GroupBox
        Me.lblOptionValue = New System.Windows.Forms.Label
        Me.lblOptions = New System.Windows.Forms.Label
        Me.lblMinStocksValue = New System.Windows.Forms.Label
        Me.lblIncrementalStocksValue = New System.Windows.Forms.Label
        Me.lblStocksValue = New System.Windows.Forms.Label
        Me.lblMaxStocksValue = New System.Windows.Forms.Label
        Me.lblFundsValue = New System.Windows.Forms.Label
        Me.lblFutures = New System.Windows.Forms.Label
        Me.lblFunds = New System.Windows.Forms.Label
        Me.lblStocks = New System.Windows.Forms.Label
        Me.lblFuturesValue = New System.Windows.Forms.Label
        Me.cmdImport = New System.Windows.Forms.Button
        Me.fraWELRITECAccountInfo = New System.Windows.Forms.GroupBox
        Me.lblWELRITECUnrealizedPLValue = New System.Windows.Forms.Label
        Me.lblWELRITECUnrealizedPL = New System.Windows.Forms.Label
        Me.lblWELRITECRealizedPLValue = New System.Windows.Forms.Label
        Me.lblWELRITECShortsTotalValue = New System.Windows.Forms.Label
        Me.lblWELRITECLongsTotalValue = New System.Windows.Forms.Label
        Me.lblWELRITECRealizedPL = New System.Windows.Forms.Label
        Me.lblWELRITECShortsTotal = New System.Windows.Forms.Label
        Me.lblWELRITECLongsTotal = New System.Windows.Forms.Label
        Me.lblWELRITECCurrentBPValue = New System.Windows.Forms.Label
        Me.lblWELRITECMorningBPValue = New System.Windows.Forms.Label
        Me.lblWELRITECCurrentCashValue = New System.Windows.Forms.Label
        Me.lblWELRITECCurrentEquityValue = New System.Windows.Forms.Label
        Me.lblWELRITECAccountMarginValue = New System.Windows.Forms.Label
        Me.lblWELRITECMorningBP = New System.Windows.Forms.Label
        Me.lblWELRITECCurrentBP = New System.Windows.Forms.Label
        Me.lblWELRITECCurrentCash = New System.Windows.Forms.Label
        Me.lblWELRITECCurrentEquity = New System.Windows.Forms.Label
        Me.lblWELRITECAccountMargin = New System.Windows.Forms.Label
        Me.fraTKBalances = New System.Windows.Forms.GroupBox
        Me.lblTKOptionsShortValue = New System.Windows.Forms.Label
        Me.lblTKOptionsShort = New System.Windows.Forms.Label
        Me.lblTKOptionsLongValue = New System.Windows.Forms.Label
        Me.lblTKStockShortValue = New System.Windows.Forms.Label
        Me.lblTKOptionsLong = New System.Windows.Forms.Label
        Me.lblTKStocksShort = New System.Windows.Forms.Label
        Me.lblTKStocksLongValue = New System.Windows.Forms.Label
        Me.lblTKSecuritiesValue = New System.Windows.Forms.Label
        Me.lblTKMarginValue = New System.Windows.Forms.Label
        Me.lblTKCashValue = New System.Windows.Forms.Label
        Me.lblTKAccountValueValue = New System.Windows.Forms.Label
        Me.lblTKSecurities = New System.Windows.Forms.Label
        Me.lblTKStocksLong = New System.Windows.Forms.Label
        Me.lblTKMargin = New System.Windows.Forms.Label
        Me.lblTKCash = New System.Windows.Forms.Label
        Me.lblTKAccountValue = New System.Windows.Forms.Label
        Me.fraTKBuyingPower = New System.Windows.Forms.GroupBox
        Me.lblTKEquityPercentageValue = New System.Windows.Forms.Label
        Me.lblTKEquityPercentage = New System.Windows.Forms.Label
        Me.lblTKFundsForWithdrawalValue = New System.Windows.Forms.Label
        Me.lblTKBPOptionSODValue = New System.Windows.Forms.Label
        Me.lblTKFundsForWithdrawal = New System.Windows.Forms.Label
        Me.lblTKBPOptionSOD = New System.Windows.Forms.Label
        Me.lblTKBPOptionValue = New System.Windows.Forms.Label
        Me.lblTKBPStocksSODValue = New System.Windows.Forms.Label
        Me.lblTKBPStocksValue = New System.Windows.Forms.Label
        Me.lblTKDTBPStocksSODValue = New System.Windows.Forms.Label
        Me.lblTKDTBPSotcksValue = New System.Windows.Forms.Label
        Me.lblBPStocksSOD = New System.Windows.Forms.Label
        Me.lblTKBPOption = New System.Windows.Forms.Label
        Me.lblTKBPStocks = New System.Windows.Forms.Label
        Me.lblTKDTBPStocksSOD = New System.Windows.Forms.Label
        Me.lblTKDTBPStocks = New System.Windows.Forms.Label
        Me.fraAccountSummary.SuspendLayout()
        Me.fraAccountInfo.SuspendLayout()
        Me.fraDefaultTradingInfo.SuspendLayout()
        Me.fraWELRITECAccountInfo.SuspendLayout()
        Me.fraTKBalances.SuspendLayout()
        Me.fraTKBuyingPower.SuspendLayout()
        Me.SuspendLayout()
        '
        'fraAccountSummary
        '
        Me.fraAccountSummary.Controls.Add(Me.lblBuyingPowerValue)
        Me.fraAccountSummary.Controls.Add(Me.lblAvailableCashValue)
        Me.fraAccountSummary.Controls.Add(Me.lblValueShortsValue)
        Me.fraAccountSummary.Controls.Add(Me.lblAccountEquityValue)
        Me.fraAccountSummary.Controls.Add(Me.lblValueShorts)
        Me.fraAccountSummary.Controls.Add(Me.lblValueLongs)
        Me.fraAccountSummary.Controls.Add(Me.lblAccountEquity)
        Me.fraAccountSummary.Controls.Add(Me.lblAvailableCash)
        Me.fraAccountSummary.Controls.Add(Me.lblBuyingPower)
        Me.fraAccountSummary.Controls.Add(Me.lblValueLongsValue)
        Me.fraAccountSummary.Location = New System.Drawing.Point(2, 195)
        Me.fraAccountSummary.Name = "fraAccountSummary"
        Me.fraAccountSummary.Size = New System.Drawing.Size(552, 54)
        Me.fraAccountSummary.TabIndex = 2
        Me.fraAccountSummary.TabStop = False
        Me.fraAccountSummary.Text = "Account Summary"
        '
        'lblBuyingPowerValue
        '
        Me.lblBuyingPowerValue.Location = New System.Drawing.Point(428, 36)
        Me.lblBuyingPowerValue.Name = "lblBuyingPowerValue"
        Me.lblBuyingPowerValue.Size = New System.Drawing.Size(110, 16)
        Me.lblBuyingPowerValue.TabIndex = 31
        Me.lblBuyingPowerValue.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblAvailableCashValue
        '
        Me.lblAvailableCashValue.Location = New System.Drawing.Point(324, 36)
        Me.lblAvailableCashValue.Name = "lblAvailableCashValue"
        Me.lblAvailableCashValue.Size = New System.Drawing.Size(110, 16)
        Me.lblAvailableCashValue.TabIndex = 30
        Me.lblAvailableCashValue.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblValueShortsValue
        '
        Me.lblValueShortsValue.Location = New System.Drawing.Point(220, 36)
        Me.lblValueShortsValue.Name = "lblValueShortsValue"
        Me.lblValueShortsValue.Size = New System.Drawing.Size(110, 16)
        Me.lblValueShortsValue.TabIndex = 29
        Me.lblValueShortsValue.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblAccountEquityValue
        '
        Me.lblAccountEquityValue.Location = New System.Drawing.Point(8, 36)
        Me.lblAccountEquityValue.Name = "lblAccountEquityValue"
        Me.lblAccountEquityValue.Size = New System.Drawing.Size(110, 16)
        Me.lblAccountEquityValue.TabIndex = 28
        Me.lblAccountEquityValue.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblValueShorts
        '
        Me.lblValueShorts.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblValueShorts.Location = New System.Drawing.Point(224, 16)
        Me.lblValueShorts.Name = "lblValueShorts"
        Me.lblValueShorts.Size = New System.Drawing.Size(100, 16)
        Me.lblValueShorts.TabIndex = 27
        Me.lblValueShorts.Text = "Value of Shorts"
        Me.lblValueShorts.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblValueLongs
        '
        Me.lblValueLongs.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblValueLongs.Location = New System.Drawing.Point(116, 16)
        Me.lblValueLongs.Name = "lblValueLongs"
        Me.lblValueLongs.Size = New System.Drawing.Size(100, 16)
        Me.lblValueLongs.TabIndex = 26
        Me.lblValueLongs.Text = "Value of Longs"
        Me.lblValueLongs.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblAccountEquity
        '
        Me.lblAccountEquity.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAccountEquity.Location = New System.Drawing.Point(8, 16)
        Me.lblAccountEquity.Name = "lblAccountEquity"
        Me.lblAccountEquity.Size = New System.Drawing.Size(100, 16)
        Me.lblAccountEquity.TabIndex = 25
        Me.lblAccountEquity.Text = "Account Equity"
        Me.lblAccountEquity.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblAvailableCash
        '
        Me.lblAvailableCash.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAvailableCash.Location = New System.Drawing.Point(332, 16)
        Me.lblAvailableCash.Name = "lblAvailableCash"
        Me.lblAvailableCash.Size = New System.Drawing.Size(100, 16)
        Me.lblAvailableCash.TabIndex = 26
        Me.lblAvailableCash.Text = "Available Cash"
        Me.lblAvailableCash.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblBuyingPower
        '
        Me.lblBuyingPower.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBuyingPower.Location = New System.Drawing.Point(440, 16)
        Me.lblBuyingPower.Name = "lblBuyingPower"
        Me.lblBuyingPower.Size = New System.Drawing.Size(100, 16)
        Me.lblBuyingPower.TabIndex = 26
        Me.lblBuyingPower.Text = "Buying Power"
        Me.lblBuyingPower.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblValueLongsValue
        '
        Me.lblValueLongsValue.Location = New System.Drawing.Point(112, 36)
        Me.lblValueLongsValue.Name = "lblValueLongsValue"
        Me.lblValueLongsValue.Size = New System.Drawing.Size(110, 16)
        Me.lblValueLongsValue.TabIndex = 26
        Me.lblValueLongsValue.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'cmdAddAccount
        '
        Me.cmdAddAccount.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAddAccount.Location = New System.Drawing.Point(558, 4)
        Me.cmdAddAccount.Name = "cmdAddAccount"
        Me.cmdAddAccount.Size = New System.Drawing.Size(96, 24)
        Me.cmdAddAccount.TabIndex = 3
        Me.cmdAddAccount.Text = "&Add Account"
        '
        'cmdEditAccount
        '
        Me.cmdEditAccount.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdEditAccount.Location = New System.Drawing.Point(558, 32)
        Me.cmdEditAccount.Name = "cmdEditAccount"
        Me.cmdEditAccount.Size = New System.Drawing.Size(96, 24)
        Me.cmdEditAccount.TabIndex = 4
        Me.cmdEditAccount.Text = "&Edit Account"
        '
        'cmdDeleteAccount
        '
        Me.cmdDeleteAccount.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdDeleteAccount.Location = New System.Drawing.Point(558, 60)
        Me.cmdDeleteAccount.Name = "cmdDeleteAccount"
        Me.cmdDeleteAccount.Size = New System.Drawing.Size(96, 24)
        Me.cmdDeleteAccount.TabIndex = 5
        Me.cmdDeleteAccount.Text = "&Delete Account"
        '
        'fraAccountInfo
        '
        Me.fraAccountInfo.Controls.Add(Me.lblConfirmation)
        Me.fraAccountInfo.Controls.Add(Me.lblOpenBalanceValue)
        Me.fraAccountInfo.Controls.Add(Me.lblMaxMarginValue)
        Me.fraAccountInfo.Controls.Add(Me.lblMaxMargin)
        Me.fraAccountInfo.Controls.Add(Me.lblOpenBalance)
        Me.fraAccountInfo.Controls.Add(Me.lblTypeValue)
        Me.fraAccountInfo.Controls.Add(Me.lblType)
        Me.fraAccountInfo.Location = New System.Drawing.Point(2, 0)
        Me.fraAccountInfo.Name = "fraAccountInfo"
        Me.fraAccountInfo.Size = New System.Drawing.Size(270, 194)
        Me.fraAccountInfo.TabIndex = 15
        Me.fraAccountInfo.TabStop = False
        Me.fraAccountInfo.Text = "General Information"
        '
        'lblConfirmation
        '
        Me.lblConfirmation.Location = New System.Drawing.Point(8, 92)
        Me.lblConfirmation.Name = "lblConfirmation"
        Me.lblConfirmation.Size = New System.Drawing.Size(248, 16)
        Me.lblConfirmation.TabIndex = 30
        '
        'lblOpenBalanceValue
        '
        Me.lblOpenBalanceValue.Location = New System.Drawing.Point(116, 68)
        Me.lblOpenBalanceValue.Name = "lblOpenBalanceValue"
        Me.lblOpenBalanceValue.Size = New System.Drawing.Size(140, 16)
        Me.lblOpenBalanceValue.TabIndex = 23
        '
        'lblMaxMarginValue
        '
        Me.lblMaxMarginValue.Location = New System.Drawing.Point(116, 20)
        Me.lblMaxMarginValue.Name = "lblMaxMarginValue"
        Me.lblMaxMarginValue.Size = New System.Drawing.Size(140, 16)
        Me.lblMaxMarginValue.TabIndex = 22
        '
        'lblMaxMargin
        '
        Me.lblMaxMargin.Location = New System.Drawing.Point(8, 20)
        Me.lblMaxMargin.Name = "lblMaxMargin"
        Me.lblMaxMargin.Size = New System.Drawing.Size(96, 16)
        Me.lblMaxMargin.TabIndex = 20
        Me.lblMaxMargin.Text = "Max Margin:"
        '
        'lblOpenBalance
        '
        Me.lblOpenBalance.Location = New System.Drawing.Point(8, 68)
        Me.lblOpenBalance.Name = "lblOpenBalance"
        Me.lblOpenBalance.Size = New System.Drawing.Size(96, 16)
        Me.lblOpenBalance.TabIndex = 18
        Me.lblOpenBalance.Text = "Opening Balance:"
        '
        'lblTypeValue
        '
        Me.lblTypeValue.Location = New System.Drawing.Point(116, 44)
        Me.lblTypeValue.Name = "lblTypeValue"
        Me.lblTypeValue.Size = New System.Drawing.Size(140, 16)
        Me.lblTypeValue.TabIndex = 24
        '
        'lblType
        '
        Me.lblType.Location = New System.Drawing.Point(8, 44)
        Me.lblType.Name = "lblType"
        Me.lblType.Size = New System.Drawing.Size(96, 16)
        Me.lblType.TabIndex = 23
        Me.lblType.Text = "Type:"
        '
        'fraDefaultTradingInfo
        '
        Me.fraDefaultTradingInfo.Controls.Add(Me.lblOptionValue)
        Me.fraDefaultTradingInfo.Controls.Add(Me.lblOptions)
        Me.fraDefaultTradingInfo.Controls.Add(Me.lblMinStocksValue)
        Me.fraDefaultTradingInfo.Controls.Add(Me.lblIncrementalStocksValue)
        Me.fraDefaultTradingInfo.Controls.Add(Me.lblStocksValue)
        Me.fraDefaultTradingInfo.Controls.Add(Me.lblMaxStocksValue)
        Me.fraDefaultTradingInfo.Controls.Add(Me.lblFundsValue)
        Me.fraDefaultTradingInfo.Controls.Add(Me.lblFutures)
        Me.fraDefaultTradingInfo.Controls.Add(Me.lblFunds)
        Me.fraDefaultTradingInfo.Controls.Add(Me.lblStocks)
        Me.fraDefaultTradingInfo.Controls.Add(Me.lblFuturesValue)
        Me.fraDefaultTradingInfo.Location = New System.Drawing.Point(276, 0)
        Me.fraDefaultTradingInfo.Name = "fraDefaultTradingInfo"
        Me.fraDefaultTradingInfo.Size = New System.Drawing.Size(278, 194)
        Me.fraDefaultTradingInfo.TabIndex = 16
        Me.fraDefaultTradingInfo.TabStop = False
        Me.fraDefaultTradingInfo.Text = "Default Trading Commissions"
        '
        'lblOptionValue
        '
        Me.lblOptionValue.Location = New System.Drawing.Point(63, 167)
        Me.lblOptionValue.Name = "lblOptionValue"
        Me.lblOptionValue.Size = New System.Drawing.Size(209, 16)
        Me.lblOptionValue.TabIndex = 33
        '
        'lblOptions
        '
        Me.lblOptions.Location = New System.Drawing.Point(6, 167)
        Me.lblOptions.Name = "lblOptions"
        Me.lblOptions.Size = New System.Drawing.Size(48, 16)
        Me.lblOptions.TabIndex = 32
        Me.lblOptions.Text = "Options:"
        '
        'lblMinStocksValue
        '
        Me.lblMinStocksValue.Location = New System.Drawing.Point(60, 92)
        Me.lblMinStocksValue.Name = "lblMinStocksValue"
        Me.lblMinStocksValue.Size = New System.Drawing.Size(208, 16)
        Me.lblMinStocksValue.TabIndex = 31
        '
        'lblIncrementalStocksValue
        '
        Me.lblIncrementalStocksValue.Location = New System.Drawing.Point(60, 44)
        Me.lblIncrementalStocksValue.Name = "lblIncrementalStocksValue"
        Me.lblIncrementalStocksValue.Size = New System.Drawing.Size(208, 16)
        Me.lblIncrementalStocksValue.TabIndex = 30
        '
        'lblStocksValue
        '
        Me.lblStocksValue.Location = New System.Drawing.Point(60, 20)
        Me.lblStocksValue.Name = "lblStocksValue"
        Me.lblStocksValue.Size = New System.Drawing.Size(208, 16)
        Me.lblStocksValue.TabIndex = 26
        '
        'lblMaxStocksValue
        '
        Me.lblMaxStocksValue.Location = New System.Drawing.Point(60, 68)
        Me.lblMaxStocksValue.Name = "lblMaxStocksValue"
        Me.lblMaxStocksValue.Size = New System.Drawing.Size(208, 16)
        Me.lblMaxStocksValue.TabIndex = 25
        '
        'lblFundsValue
        '
        Me.lblFundsValue.Location = New System.Drawing.Point(60, 116)
        Me.lblFundsValue.Name = "lblFundsValue"
        Me.lblFundsValue.Size = New System.Drawing.Size(208, 16)
        Me.lblFundsValue.TabIndex = 27
        '
        'lblFutures
        '
        Me.lblFutures.Location = New System.Drawing.Point(4, 140)
        Me.lblFutures.Name = "lblFutures"
        Me.lblFutures.Size = New System.Drawing.Size(48, 16)
        Me.lblFutures.TabIndex = 3
        Me.lblFutures.Text = "Futures:"
        '
        'lblFunds
        '
        Me.lblFunds.Location = New System.Drawing.Point(4, 116)
        Me.lblFunds.Name = "lblFunds"
        Me.lblFunds.Size = New System.Drawing.Size(48, 16)
        Me.lblFunds.TabIndex = 2
        Me.lblFunds.Text = "Funds:"
        '
        'lblStocks
        '
        Me.lblStocks.Location = New System.Drawing.Point(4, 20)
        Me.lblStocks.Name = "lblStocks"
        Me.lblStocks.Size = New System.Drawing.Size(48, 16)
        Me.lblStocks.TabIndex = 1
        Me.lblStocks.Text = "Stocks:"
        '
        'lblFuturesValue
        '
        Me.lblFuturesValue.Location = New System.Drawing.Point(63, 140)
        Me.lblFuturesValue.Name = "lblFuturesValue"
        Me.lblFuturesValue.Size = New System.Drawing.Size(209, 16)
        Me.lblFuturesValue.TabIndex = 29
        '
        'cmdImport
        '
        Me.cmdImport.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdImport.Location = New System.Drawing.Point(558, 88)
        Me.cmdImport.Name = "cmdImport"
        Me.cmdImport.Size = New System.Drawing.Size(96, 24)
        Me.cmdImport.TabIndex = 18
        Me.cmdImport.Text = "&Import"
        '
        'fraWELRITECAccountInfo
        '
        Me.fraWELRITECAccountInfo.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraWELRITECAccountInfo.Controls.Add(Me.lblWELRITECMorningBP)
        Me.fraWELRITECAccountInfo.Controls.Add(Me.lblWELRITECUnrealizedPLValue)
        Me.fraWELRITECAccountInfo.Controls.Add(Me.lblWELRITECUnrealizedPL)
        Me.fraWELRITECAccountInfo.Controls.Add(Me.lblWELRITECRealizedPLValue)
        Me.fraWELRITECAccountInfo.Controls.Add(Me.lblWELRITECShortsTotalValue)
        Me.fraWELRITECAccountInfo.Controls.Add(Me.lblWELRITECLongsTotalValue)
        Me.fraWELRITECAccountInfo.Controls.Add(Me.lblWELRITECRealizedPL)
        Me.fraWELRITECAccountInfo.Controls.Add(Me.lblWELRITECShortsTotal)
        Me.fraWELRITECAccountInfo.Controls.Add(Me.lblWELRITECLongsTotal)
        Me.fraWELRITECAccountInfo.Controls.Add(Me.lblWELRITECCurrentBPValue)
        Me.fraWELRITECAccountInfo.Controls.Add(Me.lblWELRITECMorningBPValue)
        Me.fraWELRITECAccountInfo.Controls.Add(Me.lblWELRITECCurrentCashValue)
        Me.fraWELRITECAccountInfo.Controls.Add(Me.lblWELRITECCurrentEquityValue)
        Me.fraWELRITECAccountInfo.Controls.Add(Me.lblWELRITECAccountMarginValue)
        Me.fraWELRITECAccountInfo.Controls.Add(Me.lblWELRITECCurrentBP)
        Me.fraWELRITECAccountInfo.Controls.Add(Me.lblWELRITECCurrentCash)
        Me.fraWELRITECAccountInfo.Controls.Add(Me.lblWELRITECCurrentEquity)
        Me.fraWELRITECAccountInfo.Controls.Add(Me.lblWELRITECAccountMargin)
        Me.fraWELRITECAccountInfo.Location = New System.Drawing.Point(2, 0)
        Me.fraWELRITECAccountInfo.Name = "fraWELRITECAccountInfo"
        Me.fraWELRITECAccountInfo.Size = New System.Drawing.Size(256, 258)
        Me.fraWELRITECAccountInfo.TabIndex = 31
        Me.fraWELRITECAccountInfo.TabStop = False
        Me.fraWELRITECAccountInfo.Text = "Account Information"
        Me.fraWELRITECAccountInfo.Visible = False
        '
        'lblWELRITECUnrealizedPLValue
        '
        Me.lblWELRITECUnrealizedPLValue.Location = New System.Drawing.Point(136, 187)
        Me.lblWELRITECUnrealizedPLValue.Name = "lblWELRITECUnrealizedPLValue"
        Me.lblWELRITECUnrealizedPLValue.Size = New System.Drawing.Size(88, 20)
        Me.lblWELRITECUnrealizedPLValue.TabIndex = 47
        Me.lblWELRITECUnrealizedPLValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblWELRITECUnrealizedPL
        '
        Me.lblWELRITECUnrealizedPL.Location = New System.Drawing.Point(8, 187)
        Me.lblWELRITECUnrealizedPL.Name = "lblWELRITECUnrealizedPL"
        Me.lblWELRITECUnrealizedPL.Size = New System.Drawing.Size(122, 20)
        Me.lblWELRITECUnrealizedPL.TabIndex = 46
        Me.lblWELRITECUnrealizedPL.Text = "Unrealized Profit\Loss:"
        Me.lblWELRITECUnrealizedPL.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblWELRITECRealizedPLValue
        '
        Me.lblWELRITECRealizedPLValue.Location = New System.Drawing.Point(136, 211)
        Me.lblWELRITECRealizedPLValue.Name = "lblWELRITECRealizedPLValue"
        Me.lblWELRITECRealizedPLValue.Size = New System.Drawing.Size(88, 20)
        Me.lblWELRITECRealizedPLValue.TabIndex = 45
        Me.lblWELRITECRealizedPLValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblWELRITECShortsTotalValue
        '
        Me.lblWELRITECShortsTotalValue.Location = New System.Drawing.Point(136, 163)
        Me.lblWELRITECShortsTotalValue.Name = "lblWELRITECShortsTotalValue"
        Me.lblWELRITECShortsTotalValue.Size = New System.Drawing.Size(88, 20)
        Me.lblWELRITECShortsTotalValue.TabIndex = 44
        Me.lblWELRITECShortsTotalValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblWELRITECLongsTotalValue
        '
        Me.lblWELRITECLongsTotalValue.Location = New System.Drawing.Point(136, 139)
        Me.lblWELRITECLongsTotalValue.Name = "lblWELRITECLongsTotalValue"
        Me.lblWELRITECLongsTotalValue.Size = New System.Drawing.Size(88, 20)
        Me.lblWELRITECLongsTotalValue.TabIndex = 43
        Me.lblWELRITECLongsTotalValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblWELRITECRealizedPL
        '
        Me.lblWELRITECRealizedPL.Location = New System.Drawing.Point(8, 211)
        Me.lblWELRITECRealizedPL.Name = "lblWELRITECRealizedPL"
        Me.lblWELRITECRealizedPL.Size = New System.Drawing.Size(122, 20)
        Me.lblWELRITECRealizedPL.TabIndex = 42
        Me.lblWELRITECRealizedPL.Text = "Realized Profit\Loss:"
        Me.lblWELRITECRealizedPL.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblWELRITECShortsTotal
        '
        Me.lblWELRITECShortsTotal.Location = New System.Drawing.Point(8, 163)
        Me.lblWELRITECShortsTotal.Name = "lblWELRITECShortsTotal"
        Me.lblWELRITECShortsTotal.Size = New System.Drawing.Size(122, 20)
        Me.lblWELRITECShortsTotal.TabIndex = 41
        Me.lblWELRITECShortsTotal.Text = "Shorts Total Value:"
        Me.lblWELRITECShortsTotal.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblWELRITECLongsTotal
        '
        Me.lblWELRITECLongsTotal.Location = New System.Drawing.Point(8, 139)
        Me.lblWELRITECLongsTotal.Name = "lblWELRITECLongsTotal"
        Me.lblWELRITECLongsTotal.Size = New System.Drawing.Size(122, 20)
        Me.lblWELRITECLongsTotal.TabIndex = 40
        Me.lblWELRITECLongsTotal.Text = "Longs Total Value:"
        Me.lblWELRITECLongsTotal.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblWELRITECCurrentBPValue
        '
        Me.lblWELRITECCurrentBPValue.Location = New System.Drawing.Point(136, 117)
        Me.lblWELRITECCurrentBPValue.Name = "lblWELRITECCurrentBPValue"
        Me.lblWELRITECCurrentBPValue.Size = New System.Drawing.Size(88, 20)
        Me.lblWELRITECCurrentBPValue.TabIndex = 39
        Me.lblWELRITECCurrentBPValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblWELRITECMorningBPValue
        '
        Me.lblWELRITECMorningBPValue.Location = New System.Drawing.Point(136, 93)
        Me.lblWELRITECMorningBPValue.Name = "lblWELRITECMorningBPValue"
        Me.lblWELRITECMorningBPValue.Size = New System.Drawing.Size(88, 20)
        Me.lblWELRITECMorningBPValue.TabIndex = 38
        Me.lblWELRITECMorningBPValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblWELRITECCurrentCashValue
        '
        Me.lblWELRITECCurrentCashValue.Location = New System.Drawing.Point(136, 67)
        Me.lblWELRITECCurrentCashValue.Name = "lblWELRITECCurrentCashValue"
        Me.lblWELRITECCurrentCashValue.Size = New System.Drawing.Size(88, 20)
        Me.lblWELRITECCurrentCashValue.TabIndex = 37
        Me.lblWELRITECCurrentCashValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblWELRITECCurrentEquityValue
        '
        Me.lblWELRITECCurrentEquityValue.Location = New System.Drawing.Point(136, 43)
        Me.lblWELRITECCurrentEquityValue.Name = "lblWELRITECCurrentEquityValue"
        Me.lblWELRITECCurrentEquityValue.Size = New System.Drawing.Size(88, 20)
        Me.lblWELRITECCurrentEquityValue.TabIndex = 36
        Me.lblWELRITECCurrentEquityValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblWELRITECAccountMarginValue
        '
        Me.lblWELRITECAccountMarginValue.Location = New System.Drawing.Point(136, 19)
        Me.lblWELRITECAccountMarginValue.Name = "lblWELRITECAccountMarginValue"
        Me.lblWELRITECAccountMarginValue.Size = New System.Drawing.Size(88, 20)
        Me.lblWELRITECAccountMarginValue.TabIndex = 34
        Me.lblWELRITECAccountMarginValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblWELRITECMorningBP
        '
        Me.lblWELRITECMorningBP.Location = New System.Drawing.Point(8, 93)
        Me.lblWELRITECMorningBP.Name = "lblWELRITECMorningBP"
        Me.lblWELRITECMorningBP.Size = New System.Drawing.Size(122, 16)
        Me.lblWELRITECMorningBP.TabIndex = 33
        Me.lblWELRITECMorningBP.Text = "Morning Buying Power:"
        Me.lblWELRITECMorningBP.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblWELRITECCurrentBP
        '
        Me.lblWELRITECCurrentBP.Location = New System.Drawing.Point(8, 117)
        Me.lblWELRITECCurrentBP.Name = "lblWELRITECCurrentBP"
        Me.lblWELRITECCurrentBP.Size = New System.Drawing.Size(122, 16)
        Me.lblWELRITECCurrentBP.TabIndex = 32
        Me.lblWELRITECCurrentBP.Text = "Current Buying Power:"
        Me.lblWELRITECCurrentBP.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblWELRITECCurrentCash
        '
        Me.lblWELRITECCurrentCash.Location = New System.Drawing.Point(8, 67)
        Me.lblWELRITECCurrentCash.Name = "lblWELRITECCurrentCash"
        Me.lblWELRITECCurrentCash.Size = New System.Drawing.Size(122, 16)
        Me.lblWELRITECCurrentCash.TabIndex = 31
        Me.lblWELRITECCurrentCash.Text = "Current Cash:"
        Me.lblWELRITECCurrentCash.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblWELRITECCurrentEquity
        '
        Me.lblWELRITECCurrentEquity.Location = New System.Drawing.Point(8, 43)
        Me.lblWELRITECCurrentEquity.Name = "lblWELRITECCurrentEquity"
        Me.lblWELRITECCurrentEquity.Size = New System.Drawing.Size(122, 16)
        Me.lblWELRITECCurrentEquity.TabIndex = 30
        Me.lblWELRITECCurrentEquity.Text = "Current Equity:"
        Me.lblWELRITECCurrentEquity.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblWELRITECAccountMargin
        '
        Me.lblWELRITECAccountMargin.Location = New System.Drawing.Point(8, 19)
        Me.lblWELRITECAccountMargin.Name = "lblWELRITECAccountMargin"
        Me.lblWELRITECAccountMargin.Size = New System.Drawing.Size(122, 20)
        Me.lblWELRITECAccountMargin.TabIndex = 0
        Me.lblWELRITECAccountMargin.Text = "Account Margin:"
        Me.lblWELRITECAccountMargin.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fraTKBalances
        '
        Me.fraTKBalances.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.fraTKBalances.Controls.Add(Me.lblTKOptionsShortValue)
        Me.fraTKBalances.Controls.Add(Me.lblTKOptionsShort)
        Me.fraTKBalances.Controls.Add(Me.lblTKOptionsLongValue)
        Me.fraTKBalances.Controls.Add(Me.lblTKStockShortValue)
        Me.fraTKBalances.Controls.Add(Me.lblTKOptionsLong)
        Me.fraTKBalances.Controls.Add(Me.lblTKStocksShort)
        Me.fraTKBalances.Controls.Add(Me.lblTKStocksLongValue)
        Me.fraTKBalances.Controls.Add(Me.lblTKSecuritiesValue)
        Me.fraTKBalances.Controls.Add(Me.lblTKMarginValue)
        Me.fraTKBalances.Controls.Add(Me.lblTKCashValue)
        Me.fraTKBalances.Controls.Add(Me.lblTKAccountValueValue)
        Me.fraTKBalances.Controls.Add(Me.lblTKSecurities)
        Me.fraTKBalances.Controls.Add(Me.lblTKStocksLong)
        Me.fraTKBalances.Controls.Add(Me.lblTKMargin)
        Me.fraTKBalances.Controls.Add(Me.lblTKCash)
        Me.fraTKBalances.Controls.Add(Me.lblTKAccountValue)
        Me.fraTKBalances.Location = New System.Drawing.Point(588, 152)
        Me.fraTKBalances.Name = "fraTKBalances"
        Me.fraTKBalances.Size = New System.Drawing.Size(295, 258)
        Me.fraTKBalances.TabIndex = 32
        Me.fraTKBalances.TabStop = False
        Me.fraTKBalances.Text = "Balances"
        Me.fraTKBalances.Visible = False
        '
        'lblTKOptionsShortValue
        '
        Me.lblTKOptionsShortValue.Location = New System.Drawing.Point(199, 187)
        Me.lblTKOptionsShortValue.Name = "lblTKOptionsShortValue"
        Me.lblTKOptionsShortValue.Size = New System.Drawing.Size(88, 20)
        Me.lblTKOptionsShortValue.TabIndex = 47
        Me.lblTKOptionsShortValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblTKOptionsShort
        '
        Me.lblTKOptionsShort.Location = New System.Drawing.Point(8, 187)
        Me.lblTKOptionsShort.Name = "lblTKOptionsShort"
        Me.lblTKOptionsShort.Size = New System.Drawing.Size(184, 20)
        Me.lblTKOptionsShort.TabIndex = 46
        Me.lblTKOptionsShort.Text = "Options Short:"
        Me.lblTKOptionsShort.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblTKOptionsLongValue
        '
        Me.lblTKOptionsLongValue.Location = New System.Drawing.Point(199, 163)
        Me.lblTKOptionsLongValue.Name = "lblTKOptionsLongValue"
        Me.lblTKOptionsLongValue.Size = New System.Drawing.Size(88, 20)
        Me.lblTKOptionsLongValue.TabIndex = 44
        Me.lblTKOptionsLongValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblTKStockShortValue
        '
        Me.lblTKStockShortValue.Location = New System.Drawing.Point(199, 139)
        Me.lblTKStockShortValue.Name = "lblTKStockShortValue"
        Me.lblTKStockShortValue.Size = New System.Drawing.Size(88, 20)
        Me.lblTKStockShortValue.TabIndex = 43
        Me.lblTKStockShortValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblTKOptionsLong
        '
        Me.lblTKOptionsLong.Location = New System.Drawing.Point(8, 163)
        Me.lblTKOptionsLong.Name = "lblTKOptionsLong"
        Me.lblTKOptionsLong.Size = New System.Drawing.Size(184, 20)
        Me.lblTKOptionsLong.TabIndex = 41
        Me.lblTKOptionsLong.Text = "Options Long:"
        Me.lblTKOptionsLong.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblTKStocksShort
        '
        Me.lblTKStocksShort.Location = New System.Drawing.Point(8, 139)
        Me.lblTKStocksShort.Name = "lblTKStocksShort"
        Me.lblTKStocksShort.Size = New System.Drawing.Size(184, 20)
        Me.lblTKStocksShort.TabIndex = 40
        Me.lblTKStocksShort.Text = "Stock Short:"
        Me.lblTKStocksShort.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblTKStocksLongValue
        '
        Me.lblTKStocksLongValue.Location = New System.Drawing.Point(199, 117)
        Me.lblTKStocksLongValue.Name = "lblTKStocksLongValue"
        Me.lblTKStocksLongValue.Size = New System.Drawing.Size(88, 20)
        Me.lblTKStocksLongValue.TabIndex = 39
        Me.lblTKStocksLongValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblTKSecuritiesValue
        '
        Me.lblTKSecuritiesValue.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTKSecuritiesValue.Location = New System.Drawing.Point(199, 93)
        Me.lblTKSecuritiesValue.Name = "lblTKSecuritiesValue"
        Me.lblTKSecuritiesValue.Size = New System.Drawing.Size(88, 20)
        Me.lblTKSecuritiesValue.TabIndex = 38
        Me.lblTKSecuritiesValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblTKMarginValue
        '
        Me.lblTKMarginValue.Location = New System.Drawing.Point(199, 67)
        Me.lblTKMarginValue.Name = "lblTKMarginValue"
        Me.lblTKMarginValue.Size = New System.Drawing.Size(88, 20)
        Me.lblTKMarginValue.TabIndex = 37
        Me.lblTKMarginValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblTKCashValue
        '
        Me.lblTKCashValue.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTKCashValue.Location = New System.Drawing.Point(199, 43)
        Me.lblTKCashValue.Name = "lblTKCashValue"
        Me.lblTKCashValue.Size = New System.Drawing.Size(88, 20)
        Me.lblTKCashValue.TabIndex = 36
        Me.lblTKCashValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblTKAccountValueValue
        '
        Me.lblTKAccountValueValue.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTKAccountValueValue.Location = New System.Drawing.Point(199, 19)
        Me.lblTKAccountValueValue.Name = "lblTKAccountValueValue"
        Me.lblTKAccountValueValue.Size = New System.Drawing.Size(88, 20)
        Me.lblTKAccountValueValue.TabIndex = 34
        Me.lblTKAccountValueValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblTKSecurities
        '
        Me.lblTKSecurities.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTKSecurities.Location = New System.Drawing.Point(8, 93)
        Me.lblTKSecurities.Name = "lblTKSecurities"
        Me.lblTKSecurities.Size = New System.Drawing.Size(184, 16)
        Me.lblTKSecurities.TabIndex = 33
        Me.lblTKSecurities.Text = "Securities:"
        Me.lblTKSecurities.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblTKStocksLong
        '
        Me.lblTKStocksLong.Location = New System.Drawing.Point(8, 117)
        Me.lblTKStocksLong.Name = "lblTKStocksLong"
        Me.lblTKStocksLong.Size = New System.Drawing.Size(184, 16)
        Me.lblTKStocksLong.TabIndex = 32
        Me.lblTKStocksLong.Text = "Stocks Long:"
        Me.lblTKStocksLong.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblTKMargin
        '
        Me.lblTKMargin.Location = New System.Drawing.Point(8, 67)
        Me.lblTKMargin.Name = "lblTKMargin"
        Me.lblTKMargin.Size = New System.Drawing.Size(184, 16)
        Me.lblTKMargin.TabIndex = 31
        Me.lblTKMargin.Text = "Margin:"
        Me.lblTKMargin.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblTKCash
        '
        Me.lblTKCash.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTKCash.Location = New System.Drawing.Point(8, 43)
        Me.lblTKCash.Name = "lblTKCash"
        Me.lblTKCash.Size = New System.Drawing.Size(184, 16)
        Me.lblTKCash.TabIndex = 30
        Me.lblTKCash.Text = "Total Cash and Money Fund:"
        Me.lblTKCash.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblTKAccountValue
        '
        Me.lblTKAccountValue.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTKAccountValue.Location = New System.Drawing.Point(9, 19)
        Me.lblTKAccountValue.Name = "lblTKAccountValue"
        Me.lblTKAccountValue.Size = New System.Drawing.Size(184, 20)
        Me.lblTKAccountValue.TabIndex = 0
        Me.lblTKAccountValue.Text = "Account Value:"
        Me.lblTKAccountValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fraTKBuyingPower
        '
        Me.fraTKBuyingPower.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraTKBuyingPower.Controls.Add(Me.lblTKEquityPercentageValue)
        Me.fraTKBuyingPower.Controls.Add(Me.lblTKEquityPercentage)
        Me.fraTKBuyingPower.Controls.Add(Me.lblTKFundsForWithdrawalValue)
        Me.fraTKBuyingPower.Controls.Add(Me.lblTKBPOptionSODValue)
        Me.fraTKBuyingPower.Controls.Add(Me.lblTKFundsForWithdrawal)
        Me.fraTKBuyingPower.Controls.Add(Me.lblTKBPOptionSOD)
        Me.fraTKBuyingPower.Controls.Add(Me.lblTKBPOptionValue)
        Me.fraTKBuyingPower.Controls.Add(Me.lblTKBPStocksSODValue)
        Me.fraTKBuyingPower.Controls.Add(Me.lblTKBPStocksValue)
        Me.fraTKBuyingPower.Controls.Add(Me.lblTKDTBPStocksSODValue)
        Me.fraTKBuyingPower.Controls.Add(Me.lblTKDTBPSotcksValue)
        Me.fraTKBuyingPower.Controls.Add(Me.lblBPStocksSOD)
        Me.fraTKBuyingPower.Controls.Add(Me.lblTKBPOption)
        Me.fraTKBuyingPower.Controls.Add(Me.lblTKBPStocks)
        Me.fraTKBuyingPower.Controls.Add(Me.lblTKDTBPStocksSOD)
        Me.fraTKBuyingPower.Controls.Add(Me.lblTKDTBPStocks)
        Me.fraTKBuyingPower.Location = New System.Drawing.Point(239, 1)
        Me.fraTKBuyingPower.Name = "fraTKBuyingPower"
        Me.fraTKBuyingPower.Size = New System.Drawing.Size(295, 258)
        Me.fraTKBuyingPower.TabIndex = 33
        Me.fraTKBuyingPower.TabStop = False
        Me.fraTKBuyingPower.Text = "Buying Power"
        Me.fraTKBuyingPower.Visible = False
        '
        'lblTKEquityPercentageValue
        '
        Me.lblTKEquityPercentageValue.Location = New System.Drawing.Point(199, 187)
        Me.lblTKEquityPercentageValue.Name = "lblTKEquityPercentageValue"
        Me.lblTKEquityPercentageValue.Size = New System.Drawing.Size(88, 20)
        Me.lblTKEquityPercentageValue.TabIndex = 47
        Me.lblTKEquityPercentageValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblTKEquityPercentage
        '
        Me.lblTKEquityPercentage.Location = New System.Drawing.Point(8, 187)
        Me.lblTKEquityPercentage.Name = "lblTKEquityPercentage"
        Me.lblTKEquityPercentage.Size = New System.Drawing.Size(184, 20)
        Me.lblTKEquityPercentage.TabIndex = 46
        Me.lblTKEquityPercentage.Text = "Equity Percentage:"
        Me.lblTKEquityPercentage.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblTKFundsForWithdrawalValue
        '
        Me.lblTKFundsForWithdrawalValue.Location = New System.Drawing.Point(199, 163)
        Me.lblTKFundsForWithdrawalValue.Name = "lblTKFundsForWithdrawalValue"
        Me.lblTKFundsForWithdrawalValue.Size = New System.Drawing.Size(88, 20)
        Me.lblTKFundsForWithdrawalValue.TabIndex = 44
        Me.lblTKFundsForWithdrawalValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblTKBPOptionSODValue
        '
        Me.lblTKBPOptionSODValue.Location = New System.Drawing.Point(199, 139)
        Me.lblTKBPOptionSODValue.Name = "lblTKBPOptionSODValue"
        Me.lblTKBPOptionSODValue.Size = New System.Drawing.Size(88, 20)
        Me.lblTKBPOptionSODValue.TabIndex = 43
        Me.lblTKBPOptionSODValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblTKFundsForWithdrawal
        '
        Me.lblTKFundsForWithdrawal.Location = New System.Drawing.Point(8, 163)
        Me.lblTKFundsForWithdrawal.Name = "lblTKFundsForWithdrawal"
        Me.lblTKFundsForWithdrawal.Size = New System.Drawing.Size(184, 20)
        Me.lblTKFundsForWithdrawal.TabIndex = 41
        Me.lblTKFundsForWithdrawal.Text = "Max funds available to withdraw:"
        Me.lblTKFundsForWithdrawal.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblTKBPOptionSOD
        '
        Me.lblTKBPOptionSOD.Location = New System.Drawing.Point(36, 139)
        Me.lblTKBPOptionSOD.Name = "lblTKBPOptionSOD"
        Me.lblTKBPOptionSOD.Size = New System.Drawing.Size(156, 20)
        Me.lblTKBPOptionSOD.TabIndex = 40
        Me.lblTKBPOptionSOD.Text = "Start of Day:"
        Me.lblTKBPOptionSOD.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblTKBPOptionValue
        '
        Me.lblTKBPOptionValue.Location = New System.Drawing.Point(199, 117)
        Me.lblTKBPOptionValue.Name = "lblTKBPOptionValue"
        Me.lblTKBPOptionValue.Size = New System.Drawing.Size(88, 20)
        Me.lblTKBPOptionValue.TabIndex = 39
        Me.lblTKBPOptionValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblTKBPStocksSODValue
        '
        Me.lblTKBPStocksSODValue.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTKBPStocksSODValue.Location = New System.Drawing.Point(199, 93)
        Me.lblTKBPStocksSODValue.Name = "lblTKBPStocksSODValue"
        Me.lblTKBPStocksSODValue.Size = New System.Drawing.Size(88, 20)
        Me.lblTKBPStocksSODValue.TabIndex = 38
        Me.lblTKBPStocksSODValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblTKBPStocksValue
        '
        Me.lblTKBPStocksValue.Location = New System.Drawing.Point(199, 67)
        Me.lblTKBPStocksValue.Name = "lblTKBPStocksValue"
        Me.lblTKBPStocksValue.Size = New System.Drawing.Size(88, 20)
        Me.lblTKBPStocksValue.TabIndex = 37
        Me.lblTKBPStocksValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblTKDTBPStocksSODValue
        '
        Me.lblTKDTBPStocksSODValue.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTKDTBPStocksSODValue.Location = New System.Drawing.Point(199, 43)
        Me.lblTKDTBPStocksSODValue.Name = "lblTKDTBPStocksSODValue"
        Me.lblTKDTBPStocksSODValue.Size = New System.Drawing.Size(88, 20)
        Me.lblTKDTBPStocksSODValue.TabIndex = 36
        Me.lblTKDTBPStocksSODValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblTKDTBPSotcksValue
        '
        Me.lblTKDTBPSotcksValue.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTKDTBPSotcksValue.Location = New System.Drawing.Point(199, 19)
        Me.lblTKDTBPSotcksValue.Name = "lblTKDTBPSotcksValue"
        Me.lblTKDTBPSotcksValue.Size = New System.Drawing.Size(88, 20)
        Me.lblTKDTBPSotcksValue.TabIndex = 34
        Me.lblTKDTBPSotcksValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblBPStocksSOD
        '
        Me.lblBPStocksSOD.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBPStocksSOD.Location = New System.Drawing.Point(33, 93)
        Me.lblBPStocksSOD.Name = "lblBPStocksSOD"
        Me.lblBPStocksSOD.Size = New System.Drawing.Size(159, 16)
        Me.lblBPStocksSOD.TabIndex = 33
        Me.lblBPStocksSOD.Text = "Start of Day:"
        Me.lblBPStocksSOD.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblTKBPOption
        '
        Me.lblTKBPOption.Location = New System.Drawing.Point(8, 117)
        Me.lblTKBPOption.Name = "lblTKBPOption"
        Me.lblTKBPOption.Size = New System.Drawing.Size(184, 16)
        Me.lblTKBPOption.TabIndex = 32
        Me.lblTKBPOption.Text = "Option Buying Power:"
        Me.lblTKBPOption.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblTKBPStocks
        '
        Me.lblTKBPStocks.Location = New System.Drawing.Point(8, 67)
        Me.lblTKBPStocks.Name = "lblTKBPStocks"
        Me.lblTKBPStocks.Size = New System.Drawing.Size(184, 16)
        Me.lblTKBPStocks.TabIndex = 31
        Me.lblTKBPStocks.Text = "Stocks Buying Power:"
        Me.lblTKBPStocks.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblTKDTBPStocksSOD
        '
        Me.lblTKDTBPStocksSOD.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTKDTBPStocksSOD.Location = New System.Drawing.Point(30, 43)
        Me.lblTKDTBPStocksSOD.Name = "lblTKDTBPStocksSOD"
        Me.lblTKDTBPStocksSOD.Size = New System.Drawing.Size(162, 16)
        Me.lblTKDTBPStocksSOD.TabIndex = 30
        Me.lblTKDTBPStocksSOD.Text = "Start of Day:"
        Me.lblTKDTBPStocksSOD.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblTKDTBPStocks
        '
        Me.lblTKDTBPStocks.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTKDTBPStocks.Location = New System.Drawing.Point(9, 19)
        Me.lblTKDTBPStocks.Name = "lblTKDTBPStocks"
        Me.lblTKDTBPStocks.Size = New System.Drawing.Size(194, 20)
        Me.lblTKDTBPStocks.TabIndex = 0
        Me.lblTKDTBPStocks.Text = "Day Trading Buying Power for Stocks:"
        Me.lblTKDTBPStocks.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ctlAccounts
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.Controls.Add(Me.fraTKBuyingPower)
        Me.Controls.Add(Me.fraTKBalances)
        Me.Controls.Add(Me.fraWELRITECAccountInfo)
        Me.Controls.Add(Me.fraAccountInfo)
        Me.Controls.Add(Me.cmdDeleteAccount)
        Me.Controls.Add(Me.cmdEditAccount)
        Me.Controls.Add(Me.cmdAddAccount)
        Me.Controls.Add(Me.cmdImport)
        Me.Controls.Add(Me.fraDefaultTradingInfo)
        Me.Controls.Add(Me.fraAccountSummary)
        Me.Name = "ctlAccounts"
        Me.Size = New System.Drawing.Size(656, 260)
        Me.fraAccountSummary.ResumeLayout(False)
        Me.fraAccountInfo.ResumeLayout(False)
        Me.fraDefaultTradingInfo.ResumeLayout(False)
        Me.fraWELRITECAccountInfo.ResumeLayout(False)
        Me.fraTKBalances.ResumeLayout(False)
        Me.fraTKBuyingPower.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents fraAccountSummary As System.Windows.Forms.GroupBox
    Friend WithEvents cmdAddAccount As System.Windows.Forms.Button
    Friend WithEvents cmdEditAccount As System.Windows.Forms.Button
    Friend WithEvents cmdDeleteAccount As System.Windows.Forms.Button
    Friend WithEvents fraAccountInfo As System.Windows.Forms.GroupBox
    Friend WithEvents lblMaxMargin As System.Windows.Forms.Label
    Friend WithEvents lblOpenBalance As System.Windows.Forms.Label
    Friend WithEvents lblOpenBalanceValue As System.Windows.Forms.Label
    Friend WithEvents lblTypeValue As System.Windows.Forms.Label
    Friend WithEvents lblType As System.Windows.Forms.Label
    Friend WithEvents fraDefaultTradingInfo As System.Windows.Forms.GroupBox
    Friend WithEvents lblFutures As System.Windows.Forms.Label
    Friend WithEvents lblFunds As System.Windows.Forms.Label
    Friend WithEvents lblStocks As System.Windows.Forms.Label
    Friend WithEvents lblMaxMarginValue As System.Windows.Forms.Label
    Friend WithEvents lblFuturesValue As System.Windows.Forms.Label
    Friend WithEvents lblStocksValue As System.Windows.Forms.Label
    Friend WithEvents lblMaxStocksValue As System.Windows.Forms.Label
    Friend WithEvents lblFundsValue As System.Windows.Forms.Label
    Friend WithEvents lblAccountEquity As System.Windows.Forms.Label
    Friend WithEvents lblValueLongs As System.Windows.Forms.Label
    Friend WithEvents lblValueShorts As System.Windows.Forms.Label
    Friend WithEvents lblAvailableCash As System.Windows.Forms.Label
    Friend WithEvents lblAccountEquityValue As System.Windows.Forms.Label
    Friend WithEvents lblValueLongsValue As System.Windows.Forms.Label
    Friend WithEvents lblValueShortsValue As System.Windows.Forms.Label
    Friend WithEvents lblAvailableCashValue As System.Windows.Forms.Label
    Friend WithEvents lblIncrementalStocksValue As System.Windows.Forms.Label
    Friend WithEvents lblMinStocksValue As System.Windows.Forms.Label
    Friend WithEvents lblConfirmation As System.Windows.Forms.Label
    Friend WithEvents cmdImport As System.Windows.Forms.Button
    Friend WithEvents lblBuyingPowerValue As System.Windows.Forms.Label
    Friend WithEvents fraWELRITECAccountInfo As System.Windows.Forms.GroupBox
    Friend WithEvents lblWELRITECAccountMargin As System.Windows.Forms.Label
    Friend WithEvents lblWELRITECCurrentBP As System.Windows.Forms.Label
    Friend WithEvents lblWELRITECCurrentCash As System.Windows.Forms.Label
    Friend WithEvents lblWELRITECCurrentEquity As System.Windows.Forms.Label
    Friend WithEvents lblWELRITECMorningBP As System.Windows.Forms.Label
    Friend WithEvents lblWELRITECAccountMarginValue As System.Windows.Forms.Label
    Friend WithEvents lblWELRITECCurrentBPValue As System.Windows.Forms.Label
    Friend WithEvents lblWELRITECMorningBPValue As System.Windows.Forms.Label
    Friend WithEvents lblWELRITECCurrentCashValue As System.Windows.Forms.Label
    Friend WithEvents lblWELRITECCurrentEquityValue As System.Windows.Forms.Label
    Friend WithEvents lblWELRITECShortsTotalValue As System.Windows.Forms.Label
    Friend WithEvents lblWELRITECLongsTotalValue As System.Windows.Forms.Label
    Friend WithEvents lblWELRITECRealizedPL As System.Windows.Forms.Label
    Friend WithEvents lblWELRITECShortsTotal As System.Windows.Forms.Label
    Friend WithEvents lblWELRITECLongsTotal As System.Windows.Forms.Label
    Friend WithEvents lblWELRITECRealizedPLValue As System.Windows.Forms.Label
    Friend WithEvents lblWELRITECUnrealizedPL As System.Windows.Forms.Label
    Friend WithEvents lblWELRITECUnrealizedPLValue As System.Windows.Forms.Label
    Friend WithEvents lblOptionValue As System.Windows.Forms.Label
    Friend WithEvents lblOptions As System.Windows.Forms.Label
    Friend WithEvents fraTKBalances As System.Windows.Forms.GroupBox
    Friend WithEvents lblTKOptionsShortValue As System.Windows.Forms.Label
    Friend WithEvents lblTKOptionsShort As System.Windows.Forms.Label
    Friend WithEvents lblTKOptionsLongValue As System.Windows.Forms.Label
    Friend WithEvents lblTKStockShortValue As System.Windows.Forms.Label
    Friend WithEvents lblTKOptionsLong As System.Windows.Forms.Label
    Friend WithEvents lblTKStocksShort As System.Windows.Forms.Label
    Friend WithEvents lblTKStocksLongValue As System.Windows.Forms.Label
    Friend WithEvents lblTKSecuritiesValue As System.Windows.Forms.Label
    Friend WithEvents lblTKMarginValue As System.Windows.Forms.Label
    Friend WithEvents lblTKCashValue As System.Windows.Forms.Label
    Friend WithEvents lblTKAccountValueValue As System.Windows.Forms.Label
    Friend WithEvents lblTKSecurities As System.Windows.Forms.Label
    Friend WithEvents lblTKStocksLong As System.Windows.Forms.Label
    Friend WithEvents lblTKMargin As System.Windows.Forms.Label
    Friend WithEvents lblTKCash As System.Windows.Forms.Label
    Friend WithEvents lblTKAccountValue As System.Windows.Forms.Label
    Friend WithEvents fraTKBuyingPower As System.Windows.Forms.GroupBox
    Friend WithEvents lblTKEquityPercentageValue As System.Windows.Forms.Label
    Friend WithEvents lblTKEquityPercentage As System.Windows.Forms.Label
    Friend WithEvents lblTKFundsForWithdrawalValue As System.Windows.Forms.Label
    Friend WithEvents lblTKBPOptionSODValue As System.Windows.Forms.Label
    Friend WithEvents lblTKFundsForWithdrawal As System.Windows.Forms.Label
    Friend WithEvents lblTKBPOptionSOD As System.Windows.Forms.Label
    Friend WithEvents lblTKBPOptionValue As System.Windows.Forms.Label
    Friend WithEvents lblTKBPStocksSODValue As System.Windows.Forms.Label
    Friend WithEvents lblTKBPStocksValue As System.Windows.Forms.Label
    Friend WithEvents lblTKDTBPStocksSODValue As System.Windows.Forms.Label
    Friend WithEvents lblTKDTBPSotcksValue As System.Windows.Forms.Label
    Friend WithEvents lblBPStocksSOD As System.Windows.Forms.Label
    Friend WithEvents lblTKBPOption As System.Windows.Forms.Label
    Friend WithEvents lblTKBPStocks As System.Windows.Forms.Label
    Friend WithEvents lblTKDTBPStocksSOD As System.Windows.Forms.Label
    Friend WithEvents lblTKDTBPStocks As System.Windows.Forms.Label
    Friend WithEvents lblBuyingPower As System.Windows.Forms.Label

End Class
