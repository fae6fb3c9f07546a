Partial Friend Class frmMBManager
    Inherits ZenveLor.frmBase

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ctlMBBalances.Dispose()
            ctlMBOpenOrders.Dispose()
            ctlMBWatch.Dispose()
            ctlMBOrderBook.Dispose()
            ctlMBOpenPositions.Dispose()
            ctlMBFXBoard.Dispose()
            ctlMBLevelII.Dispose()

            ctlMBBalances.ContainingControl = Nothing
            ctlMBOpenOrders.ContainingControl = Nothing
            ctlMBWatch.ContainingControl = Nothing
            ctlMBOrderBook.ContainingControl = Nothing
            ctlMBOpenPositions.ContainingControl = Nothing
            ctlMBFXBoard.ContainingControl = Nothing
            ctlMBLevelII.ContainingControl = Nothing

            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If

        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Friend WithEvents tpAccounts As System.Windows.Forms.TabPage
    Friend WithEvents tpPositions As System.Windows.Forms.TabPage
    Friend WithEvents tpWatch As System.Windows.Forms.TabPage
    Friend WithEvents tpOpenOrders As System.Windows.Forms.TabPage
    Friend WithEvents tpOrderHistory As System.Windows.Forms.TabPage
    Friend WithEvents tabBrokerAreas As System.Windows.Forms.TabControl
    Friend WithEvents ctlMBBalances As AxMBTQQLib.AxMbtBalances
    Friend WithEvents ctlMBOpenOrders As AxMBTGRIDSLib.AxMbtOpenOrdersCtrl
    Friend WithEvents ctlMBWatch As AxMBTGRIDSLib.AxMbtWatch
    Friend WithEvents ctlMBOrderBook As AxMBTGRIDSLib.AxMbtOrderBook
    Friend WithEvents cmdSave As System.Windows.Forms.Button
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents ttMain As System.Windows.Forms.ToolTip
    Friend WithEvents ctlMBOpenPositions As AxMBTGRIDSLib.AxMbtPositionsCtrl
    Friend WithEvents tpFXBoard As System.Windows.Forms.TabPage
    Friend WithEvents ctlMBFXBoard As AxMBTQQLib.AxMbtFX
    Friend WithEvents chkAlwaysTop As System.Windows.Forms.CheckBox
    Friend WithEvents tpLevelII As System.Windows.Forms.TabPage
    Friend WithEvents ctlMBLevelII As AxMBTGRIDSLib.AxMbtL2
    Friend WithEvents txtLevelIISymbol As System.Windows.Forms.TextBox

    <DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMBManager))
        Me.tpAccounts = New System.Windows.Forms.TabPage()
        Me.ctlMBBalances = New AxMBTQQLib.AxMbtBalances()
        Me.tpPositions = New System.Windows.Forms.TabPage()
        Me.ctlMBOpenPositions = New AxMBTGRIDSLib.AxMbtPositionsCtrl()
        Me.tpOpenOrders = New System.Windows.Forms.TabPage()
        Me.ctlMBOpenOrders = New AxMBTGRIDSLib.AxMbtOpenOrdersCtrl()
        Me.tpWatch = New System.Windows.Forms.TabPage()
        Me.ctlMBWatch = New AxMBTGRIDSLib.AxMbtWatch()
        Me.tabBrokerAreas = New System.Windows.Forms.TabControl()
        Me.tpOrderHistory = New System.Windows.Forms.TabPage()
        Me.ctlMBOrderBook = New AxMBTGRIDSLib.AxMbtOrderBook()
        Me.tpLevelII = New System.Windows.Forms.TabPage()
        Me.txtLevelIISymbol = New System.Windows.Forms.TextBox()
        Me.ctlMBLevelII = New AxMBTGRIDSLib.AxMbtL2()
        Me.tpFXBoard = New System.Windows.Forms.TabPage()
        Me.ctlMBFXBoard = New AxMBTQQLib.AxMbtFX()
        Me.cmdSave = New System.Windows.Forms.Button()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.ttMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.chkAlwaysTop = New System.Windows.Forms.CheckBox()
        Me.tpAccounts.SuspendLayout()
        CType(Me.ctlMBBalances, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tpPositions.SuspendLayout()
        CType(Me.ctlMBOpenPositions, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tpOpenOrders.SuspendLayout()
        CType(Me.ctlMBOpenOrders, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tpWatch.SuspendLayout()
        CType(Me.ctlMBWatch, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabBrokerAreas.SuspendLayout()
        Me.tpOrderHistory.SuspendLayout()
        CType(Me.ctlMBOrderBook, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tpLevelII.SuspendLayout()
        CType(Me.ctlMBLevelII, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tpFXBoard.SuspendLayout()
        CType(Me.ctlMBFXBoard, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tpAccounts
        '
        Me.tpAccounts.Controls.Add(Me.ctlMBBalances)
        Me.tpAccounts.Location = New System.Drawing.Point(4, 22)
        Me.tpAccounts.Name = "tpAccounts"
        Me.tpAccounts.Size = New System.Drawing.Size(556, 306)
        Me.tpAccounts.TabIndex = 2
        Me.tpAccounts.Text = "Account Summary"
        '
        'ctlMBBalances
        '
        Me.ctlMBBalances.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ctlMBBalances.Enabled = True
        Me.ctlMBBalances.Location = New System.Drawing.Point(0, 0)
        Me.ctlMBBalances.Name = "ctlMBBalances"
        Me.ctlMBBalances.OcxState = CType(resources.GetObject("ctlMBBalances.OcxState"), System.Windows.Forms.AxHost.State)
        Me.ctlMBBalances.Size = New System.Drawing.Size(556, 306)
        Me.ctlMBBalances.TabIndex = 0
        '
        'tpPositions
        '
        Me.tpPositions.Controls.Add(Me.ctlMBOpenPositions)
        Me.tpPositions.Location = New System.Drawing.Point(4, 22)
        Me.tpPositions.Name = "tpPositions"
        Me.tpPositions.Size = New System.Drawing.Size(556, 306)
        Me.tpPositions.TabIndex = 1
        Me.tpPositions.Text = "Positions"
        '
        'ctlMBOpenPositions
        '
        Me.ctlMBOpenPositions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ctlMBOpenPositions.Enabled = True
        Me.ctlMBOpenPositions.Location = New System.Drawing.Point(0, 0)
        Me.ctlMBOpenPositions.Name = "ctlMBOpenPositions"
        Me.ctlMBOpenPositions.OcxState = CType(resources.GetObject("ctlMBOpenPositions.OcxState"), System.Windows.Forms.AxHost.State)
        Me.ctlMBOpenPositions.Size = New System.Drawing.Size(556, 306)
        Me.ctlMBOpenPositions.TabIndex = 0
        '
        'tpOpenOrders
        '
        Me.tpOpenOrders.Controls.Add(Me.ctlMBOpenOrders)
        Me.tpOpenOrders.Location = New System.Drawing.Point(4, 22)
        Me.tpOpenOrders.Name = "tpOpenOrders"
        Me.tpOpenOrders.Size = New System.Drawing.Size(556, 306)
        Me.tpOpenOrders.TabIndex = 0
        Me.tpOpenOrders.Text = "Orders"
        '
        'ctlMBOpenOrders
        '
        Me.ctlMBOpenOrders.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ctlMBOpenOrders.Enabled = True
        Me.ctlMBOpenOrders.Location = New System.Drawing.Point(0, 0)
        Me.ctlMBOpenOrders.Name = "ctlMBOpenOrders"
        Me.ctlMBOpenOrders.OcxState = CType(resources.GetObject("ctlMBOpenOrders.OcxState"), System.Windows.Forms.AxHost.State)
        Me.ctlMBOpenOrders.Size = New System.Drawing.Size(556, 306)
        Me.ctlMBOpenOrders.TabIndex = 0
        '
        'tpWatch
        '
        Me.tpWatch.Controls.Add(Me.ctlMBWatch)
        Me.tpWatch.Location = New System.Drawing.Point(4, 22)
        Me.tpWatch.Name = "tpWatch"
        Me.tpWatch.Size = New System.Drawing.Size(556, 306)
        Me.tpWatch.TabIndex = 4
        Me.tpWatch.Text = "Watch List"
        '
        'ctlMBWatch
        '
        Me.ctlMBWatch.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ctlMBWatch.Enabled = True
        Me.ctlMBWatch.Location = New System.Drawing.Point(0, 0)
        Me.ctlMBWatch.Name = "ctlMBWatch"
        Me.ctlMBWatch.OcxState = CType(resources.GetObject("ctlMBWatch.OcxState"), System.Windows.Forms.AxHost.State)
        Me.ctlMBWatch.Size = New System.Drawing.Size(556, 306)
        Me.ctlMBWatch.TabIndex = 0
        '
        'tabBrokerAreas
        '
        Me.tabBrokerAreas.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
        Or System.Windows.Forms.AnchorStyles.Left) _
        Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabBrokerAreas.Controls.Add(Me.tpAccounts)
        Me.tabBrokerAreas.Controls.Add(Me.tpWatch)
        Me.tabBrokerAreas.Controls.Add(Me.tpPositions)
        Me.tabBrokerAreas.Controls.Add(Me.tpOpenOrders)
        Me.tabBrokerAreas.Controls.Add(Me.tpOrderHistory)
        Me.tabBrokerAreas.Controls.Add(Me.tpLevelII)
        Me.tabBrokerAreas.Controls.Add(Me.tpFXBoard)
        Me.tabBrokerAreas.ItemSize = New System.Drawing.Size(57, 18)
        Me.tabBrokerAreas.Location = New System.Drawing.Point(4, 4)
        Me.tabBrokerAreas.Name = "tabBrokerAreas"
        Me.tabBrokerAreas.Padding = New System.Drawing.Point(0, 0)
        Me.tabBrokerAreas.SelectedIndex = 0
        Me.tabBrokerAreas.Size = New System.Drawing.Size(564, 332)
        Me.tabBrokerAreas.TabIndex = 0
        '
        'tpOrderHistory
        '
        Me.tpOrderHistory.Controls.Add(Me.ctlMBOrderBook)
        Me.tpOrderHistory.Location = New System.Drawing.Point(4, 22)
        Me.tpOrderHistory.Name = "tpOrderHistory"
        Me.tpOrderHistory.Size = New System.Drawing.Size(556, 306)
        Me.tpOrderHistory.TabIndex = 5
        Me.tpOrderHistory.Text = "Order History"
        '
        'ctlMBOrderBook
        '
        Me.ctlMBOrderBook.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ctlMBOrderBook.Enabled = True
        Me.ctlMBOrderBook.Location = New System.Drawing.Point(0, 0)
        Me.ctlMBOrderBook.Name = "ctlMBOrderBook"
        Me.ctlMBOrderBook.OcxState = CType(resources.GetObject("ctlMBOrderBook.OcxState"), System.Windows.Forms.AxHost.State)
        Me.ctlMBOrderBook.Size = New System.Drawing.Size(556, 306)
        Me.ctlMBOrderBook.TabIndex = 0
        '
        'tpLevelII
        '
        Me.tpLevelII.Controls.Add(Me.txtLevelIISymbol)
        Me.tpLevelII.Controls.Add(Me.ctlMBLevelII)
        Me.tpLevelII.Location = New System.Drawing.Point(4, 22)
        Me.tpLevelII.Name = "tpLevelII"
        Me.tpLevelII.Size = New System.Drawing.Size(556, 306)
        Me.tpLevelII.TabIndex = 7
        Me.tpLevelII.Text = "Level II"
        '
        'txtLevelIISymbol
        '
        Me.txtLevelIISymbol.Location = New System.Drawing.Point(10, 7)
        Me.txtLevelIISymbol.Name = "txtLevelIISymbol"
        Me.txtLevelIISymbol.Size = New System.Drawing.Size(81, 20)
        Me.txtLevelIISymbol.TabIndex = 1
        '
        'ctlMBLevelII
        '
        Me.ctlMBLevelII.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ctlMBLevelII.Enabled = True
        Me.ctlMBLevelII.Location = New System.Drawing.Point(0, 0)
        Me.ctlMBLevelII.Name = "ctlMBLevelII"
        Me.ctlMBLevelII.OcxState = CType(resources.GetObject("ctlMBLevelII.OcxState"), System.Windows.Forms.AxHost.State)
        Me.ctlMBLevelII.Size = New System.Drawing.Size(556, 306)
        Me.ctlMBLevelII.TabIndex = 0
        '
        'tpFXBoard
        '
        Me.tpFXBoard.Controls.Add(Me.ctlMBFXBoard)
        Me.tpFXBoard.Location = New System.Drawing.Point(4, 22)
        Me.tpFXBoard.Name = "tpFXBoard"
        Me.tpFXBoard.Size = New System.Drawing.Size(556, 306)
        Me.tpFXBoard.TabIndex = 6
        Me.tpFXBoard.Text = "FX Board"
        '
        'ctlMBFXBoard
        '
        Me.ctlMBFXBoard.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ctlMBFXBoard.Enabled = True
        Me.ctlMBFXBoard.Location = New System.Drawing.Point(0, 0)
        Me.ctlMBFXBoard.Name = "ctlMBFXBoard"
        Me.ctlMBFXBoard.OcxState = CType(resources.GetObject("ctlMBFXBoard.OcxState"), System.Windows.Forms.AxHost.State)
        Me.ctlMBFXBoard.Size = New System.Drawing.Size(556, 306)
        Me.ctlMBFXBoard.TabIndex = 0
        '
        'cmdSave
        '
        Me.cmdSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSave.Location = New System.Drawing.Point(442, 340)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.Size = New System.Drawing.Size(60, 24)
        Me.cmdSave.TabIndex = 1
        Me.cmdSave.Text = "Save"
        '
        'cmdClose
        '
        Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdClose.Location = New System.Drawing.Point(508, 340)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(60, 24)
        Me.cmdClose.TabIndex = 2
        Me.cmdClose.Text = "Close"
        '
        'chkAlwaysTop
        '
        Me.chkAlwaysTop.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkAlwaysTop.Location = New System.Drawing.Point(4, 344)
        Me.chkAlwaysTop.Name = "chkAlwaysTop"
        Me.chkAlwaysTop.Size = New System.Drawing.Size(144, 20)
        Me.chkAlwaysTop.TabIndex = 3
        Me.chkAlwaysTop.Text = "Always On Top"
        '
        'frmMBManager
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(572, 368)
        Me.Controls.Add(Me.chkAlwaysTop)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.cmdSave)
        Me.Controls.Add(Me.tabBrokerAreas)
        Me.MinimumSize = New System.Drawing.Size(288, 112)
        Me.Name = "frmMBManager"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "MB Trading"
        Me.tpAccounts.ResumeLayout(False)
        CType(Me.ctlMBBalances, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tpPositions.ResumeLayout(False)
        CType(Me.ctlMBOpenPositions, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tpOpenOrders.ResumeLayout(False)
        CType(Me.ctlMBOpenOrders, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tpWatch.ResumeLayout(False)
        CType(Me.ctlMBWatch, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabBrokerAreas.ResumeLayout(False)
        Me.tpOrderHistory.ResumeLayout(False)
        CType(Me.ctlMBOrderBook, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tpLevelII.ResumeLayout(False)
        Me.tpLevelII.PerformLayout()
        CType(Me.ctlMBLevelII, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tpFXBoard.ResumeLayout(False)
        CType(Me.ctlMBFXBoard, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
