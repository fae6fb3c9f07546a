<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctlCommissions
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.tabCommissions = New System.Windows.Forms.TabControl()
        Me.tabComm = New System.Windows.Forms.TabPage()
        Me.lblOptionsComm = New System.Windows.Forms.Label()
        Me.txtOptionsPerTrade = New System.Windows.Forms.TextBox()
        Me.tabSlip = New System.Windows.Forms.TabPage()
        Me.txtStockSlippage = New System.Windows.Forms.TextBox()
        Me.lblOptions = New System.Windows.Forms.Label()
        Me.panFutureSlippageUnit = New System.Windows.Forms.Panel()
        Me.optFutureSlippagePercent = New System.Windows.Forms.RadioButton()
        Me.optFutureSlippageDollar = New System.Windows.Forms.RadioButton()
        Me.lblFutures = New System.Windows.Forms.Label()
        Me.txtFundSlippage = New System.Windows.Forms.TextBox()
        Me.lblFunds = New System.Windows.Forms.Label()
        Me.panOptionSlippageUnit = New System.Windows.Forms.Panel()
        Me.optOptionSlippagePercent = New System.Windows.Forms.RadioButton()
        Me.optOptionSlippageDollar = New System.Windows.Forms.RadioButton()
        Me.lblStocks = New System.Windows.Forms.Label()
        Me.txtFutureSlippage = New System.Windows.Forms.TextBox()
        Me.panFundSlippageUnit = New System.Windows.Forms.Panel()
        Me.optFundSlippagePercent = New System.Windows.Forms.RadioButton()
        Me.optFundSlippageDollar = New System.Windows.Forms.RadioButton()
        Me.txtOptionSlippage = New System.Windows.Forms.TextBox()
        Me.panStockSlippageUnit = New System.Windows.Forms.Panel()
        Me.optStockSlippagePercent = New System.Windows.Forms.RadioButton()
        Me.optStockSlippageDollar = New System.Windows.Forms.RadioButton()
        Me.txtIncrementalLimit = New System.Windows.Forms.TextBox()
        Me.lblFuturesComm = New System.Windows.Forms.Label()
        Me.lblMinPerTrade = New System.Windows.Forms.Label()
        Me.lblFundsComm = New System.Windows.Forms.Label()
        Me.panStocksUnit = New System.Windows.Forms.Panel()
        Me.optStocksPercent = New System.Windows.Forms.RadioButton()
        Me.optStocksDollar = New System.Windows.Forms.RadioButton()
        Me.lblStocksComm = New System.Windows.Forms.Label()
        Me.txtStocks = New System.Windows.Forms.TextBox()
        Me.txtMaxPerTrade = New System.Windows.Forms.TextBox()
        Me.txtFunds = New System.Windows.Forms.TextBox()
        Me.txtFutures = New System.Windows.Forms.TextBox()
        Me.panStocksPer = New System.Windows.Forms.Panel()
        Me.optStocksShare = New System.Windows.Forms.RadioButton()
        Me.optStocksTrade = New System.Windows.Forms.RadioButton()
        Me.panFuturesPer = New System.Windows.Forms.Panel()
        Me.optFuturesTrade = New System.Windows.Forms.RadioButton()
        Me.optFuturesContract = New System.Windows.Forms.RadioButton()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.optFundsDollar = New System.Windows.Forms.RadioButton()
        Me.optFundsPercent = New System.Windows.Forms.RadioButton()
        Me.panMaxUnit = New System.Windows.Forms.Panel()
        Me.optMaxPercent = New System.Windows.Forms.RadioButton()
        Me.optMaxDollar = New System.Windows.Forms.RadioButton()
        Me.panFuturesUnit = New System.Windows.Forms.Panel()
        Me.optFuturesDollar = New System.Windows.Forms.RadioButton()
        Me.optFuturesPercent = New System.Windows.Forms.RadioButton()
        Me.chkMinPerTrade = New System.Windows.Forms.CheckBox()
        Me.txtMinPerTrade = New System.Windows.Forms.TextBox()
        Me.txtIncremental = New System.Windows.Forms.TextBox()
        Me.chkMaxPerTrade = New System.Windows.Forms.CheckBox()
        Me.panIncrementalUnit = New System.Windows.Forms.Panel()
        Me.optIncrementalPercent = New System.Windows.Forms.RadioButton()
        Me.optIncrementalDollar = New System.Windows.Forms.RadioButton()
        Me.chkIncremental = New System.Windows.Forms.CheckBox()
        Me.lblIncremental = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblOptionsPerTrade = New System.Windows.Forms.Label()
        Me.txtOptionsPerContract = New System.Windows.Forms.TextBox()
        Me.lblOptionPerContract = New System.Windows.Forms.Label()
        Me.tabCommissions.SuspendLayout()
        Me.tabSlip.SuspendLayout()
        Me.panFutureSlippageUnit.SuspendLayout()
        Me.panOptionSlippageUnit.SuspendLayout()
        Me.panFundSlippageUnit.SuspendLayout()
        Me.panStockSlippageUnit.SuspendLayout()
        Me.panStocksUnit.SuspendLayout()
        Me.panStocksPer.SuspendLayout()
        Me.panFuturesPer.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.panMaxUnit.SuspendLayout()
        Me.panFuturesUnit.SuspendLayout()
        Me.panIncrementalUnit.SuspendLayout()
        Me.SuspendLayout()
        '
        'tabCommissions
        '
        Me.tabCommissions.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabCommissions.Controls.Add(Me.tabComm)
        Me.tabCommissions.Controls.Add(Me.tabSlip)
        Me.tabCommissions.Location = New System.Drawing.Point(1, 190)
        Me.tabCommissions.Name = "tabCommissions"
        Me.tabCommissions.SelectedIndex = 0
        Me.tabCommissions.Size = New System.Drawing.Size(416, 50)
        Me.tabCommissions.TabIndex = 36
        '
        'tabComm
        '
        Me.tabComm.Location = New System.Drawing.Point(4, 22)
        Me.tabComm.Name = "tabComm"
        Me.tabComm.Padding = New System.Windows.Forms.Padding(3)
        Me.tabComm.Size = New System.Drawing.Size(408, 24)
        Me.tabComm.TabIndex = 0
        Me.tabComm.Text = "Commissions"
        Me.tabComm.UseVisualStyleBackColor = True
        '
        'lblOptionsComm
        '
        Me.lblOptionsComm.Location = New System.Drawing.Point(8, 161)
        Me.lblOptionsComm.Name = "lblOptionsComm"
        Me.lblOptionsComm.Size = New System.Drawing.Size(48, 16)
        Me.lblOptionsComm.TabIndex = 38
        Me.lblOptionsComm.Text = "Options:"
        '
        'txtOptionsPerTrade
        '
        Me.txtOptionsPerTrade.Location = New System.Drawing.Point(66, 157)
        Me.txtOptionsPerTrade.MaxLength = 15
        Me.txtOptionsPerTrade.Name = "txtOptionsPerTrade"
        Me.txtOptionsPerTrade.Size = New System.Drawing.Size(64, 20)
        Me.txtOptionsPerTrade.TabIndex = 18
        Me.txtOptionsPerTrade.Text = "0"
        Me.txtOptionsPerTrade.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'tabSlip
        '
        Me.tabSlip.Controls.Add(Me.txtStockSlippage)
        Me.tabSlip.Controls.Add(Me.lblOptions)
        Me.tabSlip.Controls.Add(Me.panFutureSlippageUnit)
        Me.tabSlip.Controls.Add(Me.lblFutures)
        Me.tabSlip.Controls.Add(Me.txtFundSlippage)
        Me.tabSlip.Controls.Add(Me.lblFunds)
        Me.tabSlip.Controls.Add(Me.panOptionSlippageUnit)
        Me.tabSlip.Controls.Add(Me.lblStocks)
        Me.tabSlip.Controls.Add(Me.txtFutureSlippage)
        Me.tabSlip.Controls.Add(Me.panFundSlippageUnit)
        Me.tabSlip.Controls.Add(Me.txtOptionSlippage)
        Me.tabSlip.Controls.Add(Me.panStockSlippageUnit)
        Me.tabSlip.Location = New System.Drawing.Point(4, 22)
        Me.tabSlip.Name = "tabSlip"
        Me.tabSlip.Padding = New System.Windows.Forms.Padding(3)
        Me.tabSlip.Size = New System.Drawing.Size(408, 285)
        Me.tabSlip.TabIndex = 1
        Me.tabSlip.Text = "Slippage"
        Me.tabSlip.UseVisualStyleBackColor = True
        '
        'txtStockSlippage
        '
        Me.txtStockSlippage.Location = New System.Drawing.Point(61, 5)
        Me.txtStockSlippage.MaxLength = 15
        Me.txtStockSlippage.Name = "txtStockSlippage"
        Me.txtStockSlippage.Size = New System.Drawing.Size(64, 20)
        Me.txtStockSlippage.TabIndex = 27
        Me.txtStockSlippage.Text = "0"
        Me.txtStockSlippage.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblOptions
        '
        Me.lblOptions.Location = New System.Drawing.Point(3, 57)
        Me.lblOptions.Name = "lblOptions"
        Me.lblOptions.Size = New System.Drawing.Size(48, 16)
        Me.lblOptions.TabIndex = 17
        Me.lblOptions.Text = "Options:"
        '
        'panFutureSlippageUnit
        '
        Me.panFutureSlippageUnit.Controls.Add(Me.optFutureSlippagePercent)
        Me.panFutureSlippageUnit.Controls.Add(Me.optFutureSlippageDollar)
        Me.panFutureSlippageUnit.Location = New System.Drawing.Point(137, 77)
        Me.panFutureSlippageUnit.Name = "panFutureSlippageUnit"
        Me.panFutureSlippageUnit.Size = New System.Drawing.Size(150, 24)
        Me.panFutureSlippageUnit.TabIndex = 34
        '
        'optFutureSlippagePercent
        '
        Me.optFutureSlippagePercent.Location = New System.Drawing.Point(36, 4)
        Me.optFutureSlippagePercent.Name = "optFutureSlippagePercent"
        Me.optFutureSlippagePercent.Size = New System.Drawing.Size(111, 16)
        Me.optFutureSlippagePercent.TabIndex = 1
        Me.optFutureSlippagePercent.Text = "%   per Contract"
        '
        'optFutureSlippageDollar
        '
        Me.optFutureSlippageDollar.Checked = True
        Me.optFutureSlippageDollar.Location = New System.Drawing.Point(4, 4)
        Me.optFutureSlippageDollar.Name = "optFutureSlippageDollar"
        Me.optFutureSlippageDollar.Size = New System.Drawing.Size(28, 16)
        Me.optFutureSlippageDollar.TabIndex = 0
        Me.optFutureSlippageDollar.TabStop = True
        Me.optFutureSlippageDollar.Text = "$"
        '
        'lblFutures
        '
        Me.lblFutures.Location = New System.Drawing.Point(3, 81)
        Me.lblFutures.Name = "lblFutures"
        Me.lblFutures.Size = New System.Drawing.Size(48, 16)
        Me.lblFutures.TabIndex = 20
        Me.lblFutures.Text = "Futures:"
        '
        'txtFundSlippage
        '
        Me.txtFundSlippage.Location = New System.Drawing.Point(61, 29)
        Me.txtFundSlippage.MaxLength = 15
        Me.txtFundSlippage.Name = "txtFundSlippage"
        Me.txtFundSlippage.Size = New System.Drawing.Size(64, 20)
        Me.txtFundSlippage.TabIndex = 28
        Me.txtFundSlippage.Text = "0"
        Me.txtFundSlippage.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblFunds
        '
        Me.lblFunds.Location = New System.Drawing.Point(3, 33)
        Me.lblFunds.Name = "lblFunds"
        Me.lblFunds.Size = New System.Drawing.Size(48, 16)
        Me.lblFunds.TabIndex = 14
        Me.lblFunds.Text = "Funds:"
        '
        'panOptionSlippageUnit
        '
        Me.panOptionSlippageUnit.Controls.Add(Me.optOptionSlippagePercent)
        Me.panOptionSlippageUnit.Controls.Add(Me.optOptionSlippageDollar)
        Me.panOptionSlippageUnit.Location = New System.Drawing.Point(137, 53)
        Me.panOptionSlippageUnit.Name = "panOptionSlippageUnit"
        Me.panOptionSlippageUnit.Size = New System.Drawing.Size(150, 24)
        Me.panOptionSlippageUnit.TabIndex = 33
        '
        'optOptionSlippagePercent
        '
        Me.optOptionSlippagePercent.Location = New System.Drawing.Point(36, 4)
        Me.optOptionSlippagePercent.Name = "optOptionSlippagePercent"
        Me.optOptionSlippagePercent.Size = New System.Drawing.Size(111, 16)
        Me.optOptionSlippagePercent.TabIndex = 1
        Me.optOptionSlippagePercent.Text = "%   per Contract"
        '
        'optOptionSlippageDollar
        '
        Me.optOptionSlippageDollar.Checked = True
        Me.optOptionSlippageDollar.Location = New System.Drawing.Point(4, 4)
        Me.optOptionSlippageDollar.Name = "optOptionSlippageDollar"
        Me.optOptionSlippageDollar.Size = New System.Drawing.Size(28, 16)
        Me.optOptionSlippageDollar.TabIndex = 0
        Me.optOptionSlippageDollar.TabStop = True
        Me.optOptionSlippageDollar.Text = "$"
        '
        'lblStocks
        '
        Me.lblStocks.Location = New System.Drawing.Point(3, 9)
        Me.lblStocks.Name = "lblStocks"
        Me.lblStocks.Size = New System.Drawing.Size(48, 16)
        Me.lblStocks.TabIndex = 0
        Me.lblStocks.Text = "Stocks:"
        '
        'txtFutureSlippage
        '
        Me.txtFutureSlippage.Location = New System.Drawing.Point(61, 77)
        Me.txtFutureSlippage.MaxLength = 15
        Me.txtFutureSlippage.Name = "txtFutureSlippage"
        Me.txtFutureSlippage.Size = New System.Drawing.Size(64, 20)
        Me.txtFutureSlippage.TabIndex = 30
        Me.txtFutureSlippage.Text = "0"
        Me.txtFutureSlippage.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'panFundSlippageUnit
        '
        Me.panFundSlippageUnit.Controls.Add(Me.optFundSlippagePercent)
        Me.panFundSlippageUnit.Controls.Add(Me.optFundSlippageDollar)
        Me.panFundSlippageUnit.Location = New System.Drawing.Point(137, 29)
        Me.panFundSlippageUnit.Name = "panFundSlippageUnit"
        Me.panFundSlippageUnit.Size = New System.Drawing.Size(131, 24)
        Me.panFundSlippageUnit.TabIndex = 32
        '
        'optFundSlippagePercent
        '
        Me.optFundSlippagePercent.Location = New System.Drawing.Point(36, 4)
        Me.optFundSlippagePercent.Name = "optFundSlippagePercent"
        Me.optFundSlippagePercent.Size = New System.Drawing.Size(94, 16)
        Me.optFundSlippagePercent.TabIndex = 1
        Me.optFundSlippagePercent.Text = "%   per Trade"
        '
        'optFundSlippageDollar
        '
        Me.optFundSlippageDollar.Checked = True
        Me.optFundSlippageDollar.Location = New System.Drawing.Point(4, 4)
        Me.optFundSlippageDollar.Name = "optFundSlippageDollar"
        Me.optFundSlippageDollar.Size = New System.Drawing.Size(28, 16)
        Me.optFundSlippageDollar.TabIndex = 0
        Me.optFundSlippageDollar.TabStop = True
        Me.optFundSlippageDollar.Text = "$"
        '
        'txtOptionSlippage
        '
        Me.txtOptionSlippage.Location = New System.Drawing.Point(61, 53)
        Me.txtOptionSlippage.MaxLength = 15
        Me.txtOptionSlippage.Name = "txtOptionSlippage"
        Me.txtOptionSlippage.Size = New System.Drawing.Size(64, 20)
        Me.txtOptionSlippage.TabIndex = 29
        Me.txtOptionSlippage.Text = "0"
        Me.txtOptionSlippage.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'panStockSlippageUnit
        '
        Me.panStockSlippageUnit.Controls.Add(Me.optStockSlippagePercent)
        Me.panStockSlippageUnit.Controls.Add(Me.optStockSlippageDollar)
        Me.panStockSlippageUnit.Location = New System.Drawing.Point(137, 1)
        Me.panStockSlippageUnit.Name = "panStockSlippageUnit"
        Me.panStockSlippageUnit.Size = New System.Drawing.Size(131, 24)
        Me.panStockSlippageUnit.TabIndex = 31
        '
        'optStockSlippagePercent
        '
        Me.optStockSlippagePercent.Location = New System.Drawing.Point(36, 4)
        Me.optStockSlippagePercent.Name = "optStockSlippagePercent"
        Me.optStockSlippagePercent.Size = New System.Drawing.Size(94, 16)
        Me.optStockSlippagePercent.TabIndex = 1
        Me.optStockSlippagePercent.Text = "%   per Share"
        '
        'optStockSlippageDollar
        '
        Me.optStockSlippageDollar.Checked = True
        Me.optStockSlippageDollar.Location = New System.Drawing.Point(4, 4)
        Me.optStockSlippageDollar.Name = "optStockSlippageDollar"
        Me.optStockSlippageDollar.Size = New System.Drawing.Size(28, 16)
        Me.optStockSlippageDollar.TabIndex = 0
        Me.optStockSlippageDollar.TabStop = True
        Me.optStockSlippageDollar.Text = "$"
        '
        'txtIncrementalLimit
        '
        Me.txtIncrementalLimit.Location = New System.Drawing.Point(294, 32)
        Me.txtIncrementalLimit.MaxLength = 15
        Me.txtIncrementalLimit.Name = "txtIncrementalLimit"
        Me.txtIncrementalLimit.Size = New System.Drawing.Size(64, 20)
        Me.txtIncrementalLimit.TabIndex = 7
        Me.txtIncrementalLimit.Text = "500"
        Me.txtIncrementalLimit.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblFuturesComm
        '
        Me.lblFuturesComm.Location = New System.Drawing.Point(8, 135)
        Me.lblFuturesComm.Name = "lblFuturesComm"
        Me.lblFuturesComm.Size = New System.Drawing.Size(48, 16)
        Me.lblFuturesComm.TabIndex = 39
        Me.lblFuturesComm.Text = "Futures:"
        '
        'lblMinPerTrade
        '
        Me.lblMinPerTrade.Location = New System.Drawing.Point(158, 84)
        Me.lblMinPerTrade.Name = "lblMinPerTrade"
        Me.lblMinPerTrade.Size = New System.Drawing.Size(92, 16)
        Me.lblMinPerTrade.TabIndex = 13
        Me.lblMinPerTrade.Text = " $ per Trade Min"
        '
        'lblFundsComm
        '
        Me.lblFundsComm.Location = New System.Drawing.Point(8, 108)
        Me.lblFundsComm.Name = "lblFundsComm"
        Me.lblFundsComm.Size = New System.Drawing.Size(48, 16)
        Me.lblFundsComm.TabIndex = 37
        Me.lblFundsComm.Text = "Funds:"
        '
        'panStocksUnit
        '
        Me.panStocksUnit.Controls.Add(Me.optStocksPercent)
        Me.panStocksUnit.Controls.Add(Me.optStocksDollar)
        Me.panStocksUnit.Location = New System.Drawing.Point(142, 4)
        Me.panStocksUnit.Name = "panStocksUnit"
        Me.panStocksUnit.Size = New System.Drawing.Size(96, 24)
        Me.panStocksUnit.TabIndex = 2
        '
        'optStocksPercent
        '
        Me.optStocksPercent.Location = New System.Drawing.Point(36, 4)
        Me.optStocksPercent.Name = "optStocksPercent"
        Me.optStocksPercent.Size = New System.Drawing.Size(60, 16)
        Me.optStocksPercent.TabIndex = 1
        Me.optStocksPercent.Text = "%   per"
        '
        'optStocksDollar
        '
        Me.optStocksDollar.Checked = True
        Me.optStocksDollar.Location = New System.Drawing.Point(4, 4)
        Me.optStocksDollar.Name = "optStocksDollar"
        Me.optStocksDollar.Size = New System.Drawing.Size(28, 16)
        Me.optStocksDollar.TabIndex = 0
        Me.optStocksDollar.TabStop = True
        Me.optStocksDollar.Text = "$"
        '
        'lblStocksComm
        '
        Me.lblStocksComm.Location = New System.Drawing.Point(8, 12)
        Me.lblStocksComm.Name = "lblStocksComm"
        Me.lblStocksComm.Size = New System.Drawing.Size(48, 16)
        Me.lblStocksComm.TabIndex = 36
        Me.lblStocksComm.Text = "Stocks:"
        '
        'txtStocks
        '
        Me.txtStocks.Location = New System.Drawing.Point(66, 8)
        Me.txtStocks.MaxLength = 15
        Me.txtStocks.Name = "txtStocks"
        Me.txtStocks.Size = New System.Drawing.Size(64, 20)
        Me.txtStocks.TabIndex = 1
        Me.txtStocks.Text = "0.01"
        Me.txtStocks.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtMaxPerTrade
        '
        Me.txtMaxPerTrade.Location = New System.Drawing.Point(66, 56)
        Me.txtMaxPerTrade.MaxLength = 15
        Me.txtMaxPerTrade.Name = "txtMaxPerTrade"
        Me.txtMaxPerTrade.Size = New System.Drawing.Size(64, 20)
        Me.txtMaxPerTrade.TabIndex = 10
        Me.txtMaxPerTrade.Text = "10"
        Me.txtMaxPerTrade.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtFunds
        '
        Me.txtFunds.Location = New System.Drawing.Point(66, 104)
        Me.txtFunds.MaxLength = 15
        Me.txtFunds.Name = "txtFunds"
        Me.txtFunds.Size = New System.Drawing.Size(64, 20)
        Me.txtFunds.TabIndex = 15
        Me.txtFunds.Text = "0"
        Me.txtFunds.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtFutures
        '
        Me.txtFutures.Location = New System.Drawing.Point(66, 131)
        Me.txtFutures.MaxLength = 15
        Me.txtFutures.Name = "txtFutures"
        Me.txtFutures.Size = New System.Drawing.Size(64, 20)
        Me.txtFutures.TabIndex = 21
        Me.txtFutures.Text = "2"
        Me.txtFutures.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'panStocksPer
        '
        Me.panStocksPer.Controls.Add(Me.optStocksShare)
        Me.panStocksPer.Controls.Add(Me.optStocksTrade)
        Me.panStocksPer.Location = New System.Drawing.Point(238, 4)
        Me.panStocksPer.Name = "panStocksPer"
        Me.panStocksPer.Size = New System.Drawing.Size(128, 24)
        Me.panStocksPer.TabIndex = 3
        '
        'optStocksShare
        '
        Me.optStocksShare.Checked = True
        Me.optStocksShare.Location = New System.Drawing.Point(8, 4)
        Me.optStocksShare.Name = "optStocksShare"
        Me.optStocksShare.Size = New System.Drawing.Size(52, 16)
        Me.optStocksShare.TabIndex = 0
        Me.optStocksShare.TabStop = True
        Me.optStocksShare.Text = "Share"
        '
        'optStocksTrade
        '
        Me.optStocksTrade.Location = New System.Drawing.Point(76, 4)
        Me.optStocksTrade.Name = "optStocksTrade"
        Me.optStocksTrade.Size = New System.Drawing.Size(56, 16)
        Me.optStocksTrade.TabIndex = 1
        Me.optStocksTrade.Text = "Trade"
        '
        'panFuturesPer
        '
        Me.panFuturesPer.Controls.Add(Me.optFuturesTrade)
        Me.panFuturesPer.Controls.Add(Me.optFuturesContract)
        Me.panFuturesPer.Location = New System.Drawing.Point(238, 131)
        Me.panFuturesPer.Name = "panFuturesPer"
        Me.panFuturesPer.Size = New System.Drawing.Size(124, 24)
        Me.panFuturesPer.TabIndex = 23
        '
        'optFuturesTrade
        '
        Me.optFuturesTrade.Location = New System.Drawing.Point(76, 4)
        Me.optFuturesTrade.Name = "optFuturesTrade"
        Me.optFuturesTrade.Size = New System.Drawing.Size(56, 16)
        Me.optFuturesTrade.TabIndex = 1
        Me.optFuturesTrade.Text = "Trade"
        '
        'optFuturesContract
        '
        Me.optFuturesContract.Checked = True
        Me.optFuturesContract.Location = New System.Drawing.Point(8, 4)
        Me.optFuturesContract.Name = "optFuturesContract"
        Me.optFuturesContract.Size = New System.Drawing.Size(68, 16)
        Me.optFuturesContract.TabIndex = 0
        Me.optFuturesContract.TabStop = True
        Me.optFuturesContract.Text = "Contract"
        '
        'Panel4
        '
        Me.Panel4.Controls.Add(Me.optFundsDollar)
        Me.Panel4.Controls.Add(Me.optFundsPercent)
        Me.Panel4.Location = New System.Drawing.Point(142, 104)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(132, 24)
        Me.Panel4.TabIndex = 16
        '
        'optFundsDollar
        '
        Me.optFundsDollar.Checked = True
        Me.optFundsDollar.Location = New System.Drawing.Point(4, 4)
        Me.optFundsDollar.Name = "optFundsDollar"
        Me.optFundsDollar.Size = New System.Drawing.Size(28, 16)
        Me.optFundsDollar.TabIndex = 0
        Me.optFundsDollar.TabStop = True
        Me.optFundsDollar.Text = "$"
        '
        'optFundsPercent
        '
        Me.optFundsPercent.Location = New System.Drawing.Point(36, 4)
        Me.optFundsPercent.Name = "optFundsPercent"
        Me.optFundsPercent.Size = New System.Drawing.Size(92, 16)
        Me.optFundsPercent.TabIndex = 1
        Me.optFundsPercent.Text = "%   per Trade"
        '
        'panMaxUnit
        '
        Me.panMaxUnit.Controls.Add(Me.optMaxPercent)
        Me.panMaxUnit.Controls.Add(Me.optMaxDollar)
        Me.panMaxUnit.Location = New System.Drawing.Point(142, 56)
        Me.panMaxUnit.Name = "panMaxUnit"
        Me.panMaxUnit.Size = New System.Drawing.Size(144, 24)
        Me.panMaxUnit.TabIndex = 24
        '
        'optMaxPercent
        '
        Me.optMaxPercent.Location = New System.Drawing.Point(36, 4)
        Me.optMaxPercent.Name = "optMaxPercent"
        Me.optMaxPercent.Size = New System.Drawing.Size(116, 16)
        Me.optMaxPercent.TabIndex = 1
        Me.optMaxPercent.Text = "%   per Trade Max"
        '
        'optMaxDollar
        '
        Me.optMaxDollar.Checked = True
        Me.optMaxDollar.Location = New System.Drawing.Point(4, 4)
        Me.optMaxDollar.Name = "optMaxDollar"
        Me.optMaxDollar.Size = New System.Drawing.Size(28, 16)
        Me.optMaxDollar.TabIndex = 0
        Me.optMaxDollar.TabStop = True
        Me.optMaxDollar.Text = "$"
        '
        'panFuturesUnit
        '
        Me.panFuturesUnit.Controls.Add(Me.optFuturesDollar)
        Me.panFuturesUnit.Controls.Add(Me.optFuturesPercent)
        Me.panFuturesUnit.Location = New System.Drawing.Point(142, 131)
        Me.panFuturesUnit.Name = "panFuturesUnit"
        Me.panFuturesUnit.Size = New System.Drawing.Size(100, 24)
        Me.panFuturesUnit.TabIndex = 22
        '
        'optFuturesDollar
        '
        Me.optFuturesDollar.Checked = True
        Me.optFuturesDollar.Location = New System.Drawing.Point(4, 4)
        Me.optFuturesDollar.Name = "optFuturesDollar"
        Me.optFuturesDollar.Size = New System.Drawing.Size(28, 16)
        Me.optFuturesDollar.TabIndex = 0
        Me.optFuturesDollar.TabStop = True
        Me.optFuturesDollar.Text = "$"
        '
        'optFuturesPercent
        '
        Me.optFuturesPercent.Location = New System.Drawing.Point(36, 4)
        Me.optFuturesPercent.Name = "optFuturesPercent"
        Me.optFuturesPercent.Size = New System.Drawing.Size(60, 16)
        Me.optFuturesPercent.TabIndex = 1
        Me.optFuturesPercent.Text = "%   per"
        '
        'chkMinPerTrade
        '
        Me.chkMinPerTrade.Checked = True
        Me.chkMinPerTrade.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkMinPerTrade.Location = New System.Drawing.Point(38, 82)
        Me.chkMinPerTrade.Name = "chkMinPerTrade"
        Me.chkMinPerTrade.Size = New System.Drawing.Size(16, 16)
        Me.chkMinPerTrade.TabIndex = 11
        '
        'txtMinPerTrade
        '
        Me.txtMinPerTrade.Location = New System.Drawing.Point(66, 80)
        Me.txtMinPerTrade.MaxLength = 15
        Me.txtMinPerTrade.Name = "txtMinPerTrade"
        Me.txtMinPerTrade.Size = New System.Drawing.Size(64, 20)
        Me.txtMinPerTrade.TabIndex = 12
        Me.txtMinPerTrade.Text = "1"
        Me.txtMinPerTrade.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtIncremental
        '
        Me.txtIncremental.Location = New System.Drawing.Point(66, 32)
        Me.txtIncremental.MaxLength = 15
        Me.txtIncremental.Name = "txtIncremental"
        Me.txtIncremental.Size = New System.Drawing.Size(64, 20)
        Me.txtIncremental.TabIndex = 5
        Me.txtIncremental.Text = "0.005"
        Me.txtIncremental.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'chkMaxPerTrade
        '
        Me.chkMaxPerTrade.Checked = True
        Me.chkMaxPerTrade.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkMaxPerTrade.Location = New System.Drawing.Point(38, 58)
        Me.chkMaxPerTrade.Name = "chkMaxPerTrade"
        Me.chkMaxPerTrade.Size = New System.Drawing.Size(16, 16)
        Me.chkMaxPerTrade.TabIndex = 9
        '
        'panIncrementalUnit
        '
        Me.panIncrementalUnit.Controls.Add(Me.optIncrementalPercent)
        Me.panIncrementalUnit.Controls.Add(Me.optIncrementalDollar)
        Me.panIncrementalUnit.Location = New System.Drawing.Point(142, 32)
        Me.panIncrementalUnit.Name = "panIncrementalUnit"
        Me.panIncrementalUnit.Size = New System.Drawing.Size(144, 24)
        Me.panIncrementalUnit.TabIndex = 6
        '
        'optIncrementalPercent
        '
        Me.optIncrementalPercent.Location = New System.Drawing.Point(36, 4)
        Me.optIncrementalPercent.Name = "optIncrementalPercent"
        Me.optIncrementalPercent.Size = New System.Drawing.Size(116, 16)
        Me.optIncrementalPercent.TabIndex = 1
        Me.optIncrementalPercent.Text = "%   per Share over"
        '
        'optIncrementalDollar
        '
        Me.optIncrementalDollar.Checked = True
        Me.optIncrementalDollar.Location = New System.Drawing.Point(4, 4)
        Me.optIncrementalDollar.Name = "optIncrementalDollar"
        Me.optIncrementalDollar.Size = New System.Drawing.Size(28, 16)
        Me.optIncrementalDollar.TabIndex = 0
        Me.optIncrementalDollar.TabStop = True
        Me.optIncrementalDollar.Text = "$"
        '
        'chkIncremental
        '
        Me.chkIncremental.Checked = True
        Me.chkIncremental.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkIncremental.Location = New System.Drawing.Point(38, 34)
        Me.chkIncremental.Name = "chkIncremental"
        Me.chkIncremental.Size = New System.Drawing.Size(16, 16)
        Me.chkIncremental.TabIndex = 4
        '
        'lblIncremental
        '
        Me.lblIncremental.Location = New System.Drawing.Point(362, 36)
        Me.lblIncremental.Name = "lblIncremental"
        Me.lblIncremental.Size = New System.Drawing.Size(44, 16)
        Me.lblIncremental.TabIndex = 8
        Me.lblIncremental.Text = "Shares"
        '
        'lblOptionsPerTrade
        '
        Me.lblOptionsPerTrade.Location = New System.Drawing.Point(139, 161)
        Me.lblOptionsPerTrade.Name = "lblOptionsPerTrade"
        Me.lblOptionsPerTrade.Size = New System.Drawing.Size(81, 19)
        Me.lblOptionsPerTrade.TabIndex = 40
        Me.lblOptionsPerTrade.Text = "per Trade    +"
        '
        'txtOptionsPerContract
        '
        Me.txtOptionsPerContract.Location = New System.Drawing.Point(226, 158)
        Me.txtOptionsPerContract.MaxLength = 15
        Me.txtOptionsPerContract.Name = "txtOptionsPerContract"
        Me.txtOptionsPerContract.Size = New System.Drawing.Size(60, 20)
        Me.txtOptionsPerContract.TabIndex = 41
        Me.txtOptionsPerContract.Text = "0"
        Me.txtOptionsPerContract.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblOptionPerContract
        '
        Me.lblOptionPerContract.Location = New System.Drawing.Point(291, 160)
        Me.lblOptionPerContract.Name = "lblOptionPerContract"
        Me.lblOptionPerContract.Size = New System.Drawing.Size(73, 20)
        Me.lblOptionPerContract.TabIndex = 42
        Me.lblOptionPerContract.Text = "per Contract"
        '
        'ctlCommissions
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lblOptionPerContract)
        Me.Controls.Add(Me.txtOptionsPerContract)
        Me.Controls.Add(Me.lblOptionsPerTrade)
        Me.Controls.Add(Me.lblOptionsComm)
        Me.Controls.Add(Me.tabCommissions)
        Me.Controls.Add(Me.txtOptionsPerTrade)
        Me.Controls.Add(Me.txtIncrementalLimit)
        Me.Controls.Add(Me.txtMaxPerTrade)
        Me.Controls.Add(Me.lblFuturesComm)
        Me.Controls.Add(Me.lblIncremental)
        Me.Controls.Add(Me.lblMinPerTrade)
        Me.Controls.Add(Me.chkIncremental)
        Me.Controls.Add(Me.lblFundsComm)
        Me.Controls.Add(Me.panIncrementalUnit)
        Me.Controls.Add(Me.panStocksUnit)
        Me.Controls.Add(Me.chkMaxPerTrade)
        Me.Controls.Add(Me.lblStocksComm)
        Me.Controls.Add(Me.txtIncremental)
        Me.Controls.Add(Me.txtStocks)
        Me.Controls.Add(Me.txtMinPerTrade)
        Me.Controls.Add(Me.txtFunds)
        Me.Controls.Add(Me.chkMinPerTrade)
        Me.Controls.Add(Me.txtFutures)
        Me.Controls.Add(Me.panFuturesUnit)
        Me.Controls.Add(Me.panMaxUnit)
        Me.Controls.Add(Me.panStocksPer)
        Me.Controls.Add(Me.Panel4)
        Me.Controls.Add(Me.panFuturesPer)
        Me.Name = "ctlCommissions"
        Me.Size = New System.Drawing.Size(420, 187)
        Me.tabCommissions.ResumeLayout(False)
        Me.tabSlip.ResumeLayout(False)
        Me.tabSlip.PerformLayout()
        Me.panFutureSlippageUnit.ResumeLayout(False)
        Me.panOptionSlippageUnit.ResumeLayout(False)
        Me.panFundSlippageUnit.ResumeLayout(False)
        Me.panStockSlippageUnit.ResumeLayout(False)
        Me.panStocksUnit.ResumeLayout(False)
        Me.panStocksPer.ResumeLayout(False)
        Me.panFuturesPer.ResumeLayout(False)
        Me.Panel4.ResumeLayout(False)
        Me.panMaxUnit.ResumeLayout(False)
        Me.panFuturesUnit.ResumeLayout(False)
        Me.panIncrementalUnit.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents tabCommissions As System.Windows.Forms.TabControl
    Friend WithEvents tabComm As System.Windows.Forms.TabPage
    Friend WithEvents lblOptionsComm As System.Windows.Forms.Label
    Friend WithEvents txtIncrementalLimit As System.Windows.Forms.TextBox
    Friend WithEvents lblFuturesComm As System.Windows.Forms.Label
    Friend WithEvents lblMinPerTrade As System.Windows.Forms.Label
    Friend WithEvents lblFundsComm As System.Windows.Forms.Label
    Friend WithEvents panStocksUnit As System.Windows.Forms.Panel
    Friend WithEvents optStocksPercent As System.Windows.Forms.RadioButton
    Friend WithEvents optStocksDollar As System.Windows.Forms.RadioButton
    Friend WithEvents lblStocksComm As System.Windows.Forms.Label
    Friend WithEvents txtStocks As System.Windows.Forms.TextBox
    Friend WithEvents txtMaxPerTrade As System.Windows.Forms.TextBox
    Friend WithEvents txtFunds As System.Windows.Forms.TextBox
    Friend WithEvents txtFutures As System.Windows.Forms.TextBox
    Friend WithEvents txtOptionsPerTrade As System.Windows.Forms.TextBox
    Friend WithEvents panStocksPer As System.Windows.Forms.Panel
    Friend WithEvents optStocksShare As System.Windows.Forms.RadioButton
    Friend WithEvents optStocksTrade As System.Windows.Forms.RadioButton
    Friend WithEvents panFuturesPer As System.Windows.Forms.Panel
    Friend WithEvents optFuturesTrade As System.Windows.Forms.RadioButton
    Friend WithEvents optFuturesContract As System.Windows.Forms.RadioButton
    Friend WithEvents Panel4 As System.Windows.Forms.Panel
    Friend WithEvents optFundsDollar As System.Windows.Forms.RadioButton
    Friend WithEvents optFundsPercent As System.Windows.Forms.RadioButton
    Friend WithEvents panMaxUnit As System.Windows.Forms.Panel
    Friend WithEvents optMaxPercent As System.Windows.Forms.RadioButton
    Friend WithEvents optMaxDollar As System.Windows.Forms.RadioButton
    Friend WithEvents panFuturesUnit As System.Windows.Forms.Panel
    Friend WithEvents optFuturesDollar As System.Windows.Forms.RadioButton
    Friend WithEvents optFuturesPercent As System.Windows.Forms.RadioButton
    Friend WithEvents chkMinPerTrade As System.Windows.Forms.CheckBox
    Friend WithEvents txtMinPerTrade As System.Windows.Forms.TextBox
    Friend WithEvents txtIncremental As System.Windows.Forms.TextBox
    Friend WithEvents chkMaxPerTrade As System.Windows.Forms.CheckBox
    Friend WithEvents panIncrementalUnit As System.Windows.Forms.Panel
    Friend WithEvents optIncrementalPercent As System.Windows.Forms.RadioButton
    Friend WithEvents optIncrementalDollar As System.Windows.Forms.RadioButton
    Friend WithEvents chkIncremental As System.Windows.Forms.CheckBox
    Friend WithEvents lblIncremental As System.Windows.Forms.Label
    Friend WithEvents tabSlip As System.Windows.Forms.TabPage
    Friend WithEvents txtStockSlippage As System.Windows.Forms.TextBox
    Friend WithEvents lblOptions As System.Windows.Forms.Label
    Friend WithEvents panFutureSlippageUnit As System.Windows.Forms.Panel
    Friend WithEvents optFutureSlippagePercent As System.Windows.Forms.RadioButton
    Friend WithEvents optFutureSlippageDollar As System.Windows.Forms.RadioButton
    Friend WithEvents lblFutures As System.Windows.Forms.Label
    Friend WithEvents txtFundSlippage As System.Windows.Forms.TextBox
    Friend WithEvents lblFunds As System.Windows.Forms.Label
    Friend WithEvents panOptionSlippageUnit As System.Windows.Forms.Panel
    Friend WithEvents optOptionSlippagePercent As System.Windows.Forms.RadioButton
    Friend WithEvents optOptionSlippageDollar As System.Windows.Forms.RadioButton
    Friend WithEvents lblStocks As System.Windows.Forms.Label
    Friend WithEvents txtFutureSlippage As System.Windows.Forms.TextBox
    Friend WithEvents panFundSlippageUnit As System.Windows.Forms.Panel
    Friend WithEvents optFundSlippagePercent As System.Windows.Forms.RadioButton
    Friend WithEvents optFundSlippageDollar As System.Windows.Forms.RadioButton
    Friend WithEvents txtOptionSlippage As System.Windows.Forms.TextBox
    Friend WithEvents panStockSlippageUnit As System.Windows.Forms.Panel
    Friend WithEvents optStockSlippagePercent As System.Windows.Forms.RadioButton
    Friend WithEvents optStockSlippageDollar As System.Windows.Forms.RadioButton
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents lblOptionsPerTrade As System.Windows.Forms.Label
    Friend WithEvents txtOptionsPerContract As System.Windows.Forms.TextBox
    Friend WithEvents lblOptionPerContract As System.Windows.Forms.Label

End Class
