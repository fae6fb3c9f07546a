Partial Class ctlOpenPositions
    Inherits ZenveLor.ctlBase

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ctlOpenPositions))
        Me.tdbOpenPositions = New C1.Win.C1TrueDBGrid.C1TrueDBGrid()
        Me.mnuPositions = New System.Windows.Forms.ContextMenu()
        Me.mnuPositionsOpen = New System.Windows.Forms.MenuItem()
        Me.mnuPositionsEdit = New System.Windows.Forms.MenuItem()
        Me.mnuPositionsClose = New System.Windows.Forms.MenuItem()
        Me.mnuSeparator = New System.Windows.Forms.MenuItem()
        Me.mnuPositionsCloseAllByAcct = New System.Windows.Forms.MenuItem()
        Me.cmdClosePosition = New System.Windows.Forms.Button()
        Me.cmdEditPosition = New System.Windows.Forms.Button()
        Me.cmdOpenPosition = New System.Windows.Forms.Button()
        Me.tdbOPTransactions = New C1.Win.C1TrueDBGrid.C1TrueDBGrid()
        Me.ttMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.tdbOPGrouping = New C1.Win.C1TrueDBGrid.C1TrueDBGrid()
        Me.optDisplayThrottle = New System.Windows.Forms.RadioButton()
        Me.optDisplayBasket = New System.Windows.Forms.RadioButton()
        Me.optDisplayOptions = New System.Windows.Forms.RadioButton()
        Me.optDisplayAll = New System.Windows.Forms.RadioButton()
        Me.fraFilter = New System.Windows.Forms.GroupBox()
        Me.mnuGrouping = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuCloseOptionTrade = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCloseBasket = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCloseThrottleTrade = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGroupingSeparator = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuCloseAllOptionTrades = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCloseAllBaskets = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCloseAllThrottleTrades = New System.Windows.Forms.ToolStripMenuItem()
        CType(Me.tdbOpenPositions, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tdbOPTransactions, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tdbOPGrouping, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.fraFilter.SuspendLayout()
        Me.mnuGrouping.SuspendLayout()
        Me.SuspendLayout()
        '
        'tdbOpenPositions
        '
        Me.tdbOpenPositions.AllowColMove = False
        Me.tdbOpenPositions.AllowColSelect = False
        Me.tdbOpenPositions.AllowFilter = False
        Me.tdbOpenPositions.AllowRowSelect = False
        Me.tdbOpenPositions.AllowUpdate = False
        Me.tdbOpenPositions.AllowUpdateOnBlur = False
        Me.tdbOpenPositions.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tdbOpenPositions.ExtendRightColumn = True
        Me.tdbOpenPositions.GroupByCaption = "Drag a column header here to group by that column"
        Me.tdbOpenPositions.Images.Add(CType(resources.GetObject("tdbOpenPositions.Images"), System.Drawing.Image))
        Me.tdbOpenPositions.Location = New System.Drawing.Point(2, 50)
        Me.tdbOpenPositions.Name = "tdbOpenPositions"
        Me.tdbOpenPositions.PreviewInfo.Location = New System.Drawing.Point(0, 0)
        Me.tdbOpenPositions.PreviewInfo.Size = New System.Drawing.Size(0, 0)
        Me.tdbOpenPositions.PreviewInfo.ZoomFactor = 75
        Me.tdbOpenPositions.PrintInfo.PageSettings = CType(resources.GetObject("tdbOpenPositions.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
        Me.tdbOpenPositions.RecordSelectors = False
        Me.tdbOpenPositions.Size = New System.Drawing.Size(624, 236)
        Me.tdbOpenPositions.TabIndex = 3
        Me.tdbOpenPositions.Text = "Pending Alerts"
        Me.tdbOpenPositions.PropBag = resources.GetString("tdbOpenPositions.PropBag")
        '
        'mnuPositions
        '
        Me.mnuPositions.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuPositionsOpen, Me.mnuPositionsEdit, Me.mnuPositionsClose, Me.mnuSeparator, Me.mnuPositionsCloseAllByAcct})
        '
        'mnuPositionsOpen
        '
        Me.mnuPositionsOpen.Index = 0
        Me.mnuPositionsOpen.Text = "Open Position"
        '
        'mnuPositionsEdit
        '
        Me.mnuPositionsEdit.Index = 1
        Me.mnuPositionsEdit.Text = "Edit Position"
        '
        'mnuPositionsClose
        '
        Me.mnuPositionsClose.Index = 2
        Me.mnuPositionsClose.Text = "Close Position"
        '
        'mnuSeparator
        '
        Me.mnuSeparator.Index = 3
        Me.mnuSeparator.Text = "-"
        '
        'mnuPositionsCloseAllByAcct
        '
        Me.mnuPositionsCloseAllByAcct.Index = 4
        Me.mnuPositionsCloseAllByAcct.Text = "Close All Positions"
        '
        'cmdClosePosition
        '
        Me.cmdClosePosition.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdClosePosition.Location = New System.Drawing.Point(630, 60)
        Me.cmdClosePosition.Name = "cmdClosePosition"
        Me.cmdClosePosition.Size = New System.Drawing.Size(96, 24)
        Me.cmdClosePosition.TabIndex = 13
        Me.cmdClosePosition.Text = "&Close Position"
        '
        'cmdEditPosition
        '
        Me.cmdEditPosition.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdEditPosition.Location = New System.Drawing.Point(630, 32)
        Me.cmdEditPosition.Name = "cmdEditPosition"
        Me.cmdEditPosition.Size = New System.Drawing.Size(96, 24)
        Me.cmdEditPosition.TabIndex = 12
        Me.cmdEditPosition.Text = "&Edit Position"
        '
        'cmdOpenPosition
        '
        Me.cmdOpenPosition.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOpenPosition.Location = New System.Drawing.Point(630, 4)
        Me.cmdOpenPosition.Name = "cmdOpenPosition"
        Me.cmdOpenPosition.Size = New System.Drawing.Size(96, 24)
        Me.cmdOpenPosition.TabIndex = 11
        Me.cmdOpenPosition.Text = "&Open Position"
        '
        'tdbOPTransactions
        '
        Me.tdbOPTransactions.AllowArrows = False
        Me.tdbOPTransactions.AllowColMove = False
        Me.tdbOPTransactions.AllowColSelect = False
        Me.tdbOPTransactions.AllowFilter = False
        Me.tdbOPTransactions.AllowRowSelect = False
        Me.tdbOPTransactions.AllowSort = False
        Me.tdbOPTransactions.AllowUpdate = False
        Me.tdbOPTransactions.AllowUpdateOnBlur = False
        Me.tdbOPTransactions.ExtendRightColumn = True
        Me.tdbOPTransactions.GroupByCaption = "Drag a column header here to group by that column"
        Me.tdbOPTransactions.Images.Add(CType(resources.GetObject("tdbOPTransactions.Images"), System.Drawing.Image))
        Me.tdbOPTransactions.Location = New System.Drawing.Point(14, 110)
        Me.tdbOPTransactions.Name = "tdbOPTransactions"
        Me.tdbOPTransactions.PreviewInfo.Location = New System.Drawing.Point(0, 0)
        Me.tdbOPTransactions.PreviewInfo.Size = New System.Drawing.Size(0, 0)
        Me.tdbOPTransactions.PreviewInfo.ZoomFactor = 75
        Me.tdbOPTransactions.PrintInfo.PageSettings = CType(resources.GetObject("tdbOPTransactions.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
        Me.tdbOPTransactions.RecordSelectors = False
        Me.tdbOPTransactions.Size = New System.Drawing.Size(695, 68)
        Me.tdbOPTransactions.TabIndex = 14
        Me.tdbOPTransactions.PropBag = resources.GetString("tdbOPTransactions.PropBag")
        '
        'tdbOPGrouping
        '
        Me.tdbOPGrouping.AllowColMove = False
        Me.tdbOPGrouping.AllowColSelect = False
        Me.tdbOPGrouping.AllowFilter = False
        Me.tdbOPGrouping.AllowRowSelect = False
        Me.tdbOPGrouping.AllowUpdate = False
        Me.tdbOPGrouping.AllowUpdateOnBlur = False
        Me.tdbOPGrouping.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tdbOPGrouping.ExtendRightColumn = True
        Me.tdbOPGrouping.GroupByCaption = "Drag a column header here to group by that column"
        Me.tdbOPGrouping.Images.Add(CType(resources.GetObject("tdbOPGrouping.Images"), System.Drawing.Image))
        Me.tdbOPGrouping.Location = New System.Drawing.Point(91, 150)
        Me.tdbOPGrouping.Name = "tdbOPGrouping"
        Me.tdbOPGrouping.PreviewInfo.Location = New System.Drawing.Point(0, 0)
        Me.tdbOPGrouping.PreviewInfo.Size = New System.Drawing.Size(0, 0)
        Me.tdbOPGrouping.PreviewInfo.ZoomFactor = 75
        Me.tdbOPGrouping.PrintInfo.PageSettings = CType(resources.GetObject("tdbOPGrouping.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
        Me.tdbOPGrouping.RecordSelectors = False
        Me.tdbOPGrouping.Size = New System.Drawing.Size(634, 106)
        Me.tdbOPGrouping.TabIndex = 15
        Me.tdbOPGrouping.Text = "Pending Alerts"
        Me.tdbOPGrouping.PropBag = resources.GetString("tdbOPGrouping.PropBag")
        '
        'optDisplayThrottle
        '
        Me.optDisplayThrottle.AutoSize = True
        Me.optDisplayThrottle.Location = New System.Drawing.Point(274, 15)
        Me.optDisplayThrottle.Name = "optDisplayThrottle"
        Me.optDisplayThrottle.Size = New System.Drawing.Size(61, 17)
        Me.optDisplayThrottle.TabIndex = 27
        Me.optDisplayThrottle.TabStop = True
        Me.optDisplayThrottle.Text = "Throttle"
        Me.optDisplayThrottle.UseVisualStyleBackColor = True
        '
        'optDisplayBasket
        '
        Me.optDisplayBasket.AutoSize = True
        Me.optDisplayBasket.Location = New System.Drawing.Point(179, 15)
        Me.optDisplayBasket.Name = "optDisplayBasket"
        Me.optDisplayBasket.Size = New System.Drawing.Size(58, 17)
        Me.optDisplayBasket.TabIndex = 26
        Me.optDisplayBasket.TabStop = True
        Me.optDisplayBasket.Text = "Basket"
        Me.optDisplayBasket.UseVisualStyleBackColor = True
        '
        'optDisplayOptions
        '
        Me.optDisplayOptions.AutoSize = True
        Me.optDisplayOptions.Location = New System.Drawing.Point(85, 15)
        Me.optDisplayOptions.Name = "optDisplayOptions"
        Me.optDisplayOptions.Size = New System.Drawing.Size(56, 17)
        Me.optDisplayOptions.TabIndex = 25
        Me.optDisplayOptions.TabStop = True
        Me.optDisplayOptions.Text = "Option"
        Me.optDisplayOptions.UseVisualStyleBackColor = True
        '
        'optDisplayAll
        '
        Me.optDisplayAll.AutoSize = True
        Me.optDisplayAll.Checked = True
        Me.optDisplayAll.Location = New System.Drawing.Point(6, 15)
        Me.optDisplayAll.Name = "optDisplayAll"
        Me.optDisplayAll.Size = New System.Drawing.Size(36, 17)
        Me.optDisplayAll.TabIndex = 24
        Me.optDisplayAll.TabStop = True
        Me.optDisplayAll.Text = "All"
        Me.optDisplayAll.UseVisualStyleBackColor = True
        '
        'fraFilter
        '
        Me.fraFilter.Controls.Add(Me.optDisplayAll)
        Me.fraFilter.Controls.Add(Me.optDisplayThrottle)
        Me.fraFilter.Controls.Add(Me.optDisplayOptions)
        Me.fraFilter.Controls.Add(Me.optDisplayBasket)
        Me.fraFilter.Location = New System.Drawing.Point(3, 4)
        Me.fraFilter.Name = "fraFilter"
        Me.fraFilter.Size = New System.Drawing.Size(383, 40)
        Me.fraFilter.TabIndex = 28
        Me.fraFilter.TabStop = False
        Me.fraFilter.Text = "Display Trades"
        '
        'mnuGrouping
        '
        Me.mnuGrouping.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCloseOptionTrade, Me.mnuCloseBasket, Me.mnuCloseThrottleTrade, Me.mnuGroupingSeparator, Me.mnuCloseAllOptionTrades, Me.mnuCloseAllBaskets, Me.mnuCloseAllThrottleTrades})
        Me.mnuGrouping.Name = "mnuGrouping"
        Me.mnuGrouping.Size = New System.Drawing.Size(204, 142)
        '
        'mnuCloseOptionTrade
        '
        Me.mnuCloseOptionTrade.Name = "mnuCloseOptionTrade"
        Me.mnuCloseOptionTrade.Size = New System.Drawing.Size(203, 22)
        Me.mnuCloseOptionTrade.Text = "Close Option Trade"
        '
        'mnuCloseBasket
        '
        Me.mnuCloseBasket.Name = "mnuCloseBasket"
        Me.mnuCloseBasket.Size = New System.Drawing.Size(203, 22)
        Me.mnuCloseBasket.Text = "Close Basket"
        '
        'mnuCloseThrottleTrade
        '
        Me.mnuCloseThrottleTrade.Name = "mnuCloseThrottleTrade"
        Me.mnuCloseThrottleTrade.Size = New System.Drawing.Size(203, 22)
        Me.mnuCloseThrottleTrade.Text = "Close Throttle Trade"
        '
        'mnuGroupingSeparator
        '
        Me.mnuGroupingSeparator.Name = "mnuGroupingSeparator"
        Me.mnuGroupingSeparator.Size = New System.Drawing.Size(200, 6)
        '
        'mnuCloseAllOptionTrades
        '
        Me.mnuCloseAllOptionTrades.Name = "mnuCloseAllOptionTrades"
        Me.mnuCloseAllOptionTrades.Size = New System.Drawing.Size(203, 22)
        Me.mnuCloseAllOptionTrades.Text = "Close All Option Trades"
        '
        'mnuCloseAllBaskets
        '
        Me.mnuCloseAllBaskets.Name = "mnuCloseAllBaskets"
        Me.mnuCloseAllBaskets.Size = New System.Drawing.Size(203, 22)
        Me.mnuCloseAllBaskets.Text = "Close All Baskets"
        '
        'mnuCloseAllThrottleTrades
        '
        Me.mnuCloseAllThrottleTrades.Name = "mnuCloseAllThrottleTrades"
        Me.mnuCloseAllThrottleTrades.Size = New System.Drawing.Size(203, 22)
        Me.mnuCloseAllThrottleTrades.Text = "Close All Throttle Trades"
        '
        'ctlOpenPositions
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.Controls.Add(Me.fraFilter)
        Me.Controls.Add(Me.tdbOPGrouping)
        Me.Controls.Add(Me.tdbOPTransactions)
        Me.Controls.Add(Me.cmdClosePosition)
        Me.Controls.Add(Me.cmdEditPosition)
        Me.Controls.Add(Me.cmdOpenPosition)
        Me.Controls.Add(Me.tdbOpenPositions)
        Me.Name = "ctlOpenPositions"
        Me.Size = New System.Drawing.Size(728, 288)
        CType(Me.tdbOpenPositions, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tdbOPTransactions, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tdbOPGrouping, System.ComponentModel.ISupportInitialize).EndInit()
        Me.fraFilter.ResumeLayout(False)
        Me.fraFilter.PerformLayout()
        Me.mnuGrouping.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tdbOPGrouping As C1.Win.C1TrueDBGrid.C1TrueDBGrid
    Friend WithEvents optDisplayThrottle As System.Windows.Forms.RadioButton
    Friend WithEvents optDisplayBasket As System.Windows.Forms.RadioButton
    Friend WithEvents optDisplayOptions As System.Windows.Forms.RadioButton
    Friend WithEvents optDisplayAll As System.Windows.Forms.RadioButton
    Friend WithEvents fraFilter As System.Windows.Forms.GroupBox
    Friend WithEvents tdbOpenPositions As C1.Win.C1TrueDBGrid.C1TrueDBGrid
    Friend WithEvents mnuPositions As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuPositionsOpen As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPositionsEdit As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPositionsClose As System.Windows.Forms.MenuItem
    Friend WithEvents cmdClosePosition As System.Windows.Forms.Button
    Friend WithEvents cmdEditPosition As System.Windows.Forms.Button
    Friend WithEvents cmdOpenPosition As System.Windows.Forms.Button
    Friend WithEvents tdbOPTransactions As C1.Win.C1TrueDBGrid.C1TrueDBGrid
    Friend WithEvents mnuPositionsCloseAllByAcct As System.Windows.Forms.MenuItem
    Friend WithEvents ttMain As System.Windows.Forms.ToolTip
    Friend WithEvents mnuSeparator As System.Windows.Forms.MenuItem
    Friend WithEvents mnuGrouping As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuCloseOptionTrade As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCloseBasket As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCloseThrottleTrade As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuGroupingSeparator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuCloseAllOptionTrades As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCloseAllBaskets As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCloseAllThrottleTrades As System.Windows.Forms.ToolStripMenuItem

End Class
