Partial Class ctlOpenOrders
    Inherits ZenveLor.ctlBase

    'Control overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents tdbOpenOrders As C1.Win.C1TrueDBGrid.C1TrueDBGrid
    Friend WithEvents tdbOpenOrdersLegs As C1.Win.C1TrueDBGrid.C1TrueDBGrid

    'Required by the Control Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Control Designer
    ' It can be modified using the Control Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ctlOpenOrders))
        Me.tdbOpenOrders = New C1.Win.C1TrueDBGrid.C1TrueDBGrid()
        Me.mnuOrders = New System.Windows.Forms.ContextMenu()
        Me.mnuOrdersPlace = New System.Windows.Forms.MenuItem()
        Me.mnuOrdersEdit = New System.Windows.Forms.MenuItem()
        Me.mnuOrdersCancel = New System.Windows.Forms.MenuItem()
        Me.mnuSeparator = New System.Windows.Forms.MenuItem()
        Me.mnuOrdersCancelAllByAcct = New System.Windows.Forms.MenuItem()
        Me.mnuCopyOrderNumber = New System.Windows.Forms.MenuItem()
        Me.cmdCancelOrder = New System.Windows.Forms.Button()
        Me.cmdEditOrder = New System.Windows.Forms.Button()
        Me.cmdPlaceOrder = New System.Windows.Forms.Button()
        Me.ttMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.tdbOpenOrdersLegs = New C1.Win.C1TrueDBGrid.C1TrueDBGrid()
        CType(Me.tdbOpenOrders, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tdbOpenOrdersLegs, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tdbOpenOrders
        '
        Me.tdbOpenOrders.AllowArrows = False
        Me.tdbOpenOrders.AllowColMove = False
        Me.tdbOpenOrders.AllowColSelect = False
        Me.tdbOpenOrders.AllowRowSelect = False
        Me.tdbOpenOrders.AllowUpdate = False
        Me.tdbOpenOrders.AllowUpdateOnBlur = False
        Me.tdbOpenOrders.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.tdbOpenOrders.ExtendRightColumn = True
        Me.tdbOpenOrders.GroupByCaption = "Drag a column header here to group by that column"
        Me.tdbOpenOrders.Images.Add(CType(resources.GetObject("tdbOpenOrders.Images"), System.Drawing.Image))
        Me.tdbOpenOrders.Location = New System.Drawing.Point(2, 4)
        Me.tdbOpenOrders.Name = "tdbOpenOrders"
        Me.tdbOpenOrders.PreviewInfo.Location = New System.Drawing.Point(0, 0)
        Me.tdbOpenOrders.PreviewInfo.Size = New System.Drawing.Size(0, 0)
        Me.tdbOpenOrders.PreviewInfo.ZoomFactor = 75.0R
        Me.tdbOpenOrders.PrintInfo.PageSettings = CType(resources.GetObject("tdbOpenOrders.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
        Me.tdbOpenOrders.RecordSelectors = False
        Me.tdbOpenOrders.Size = New System.Drawing.Size(572, 282)
        Me.tdbOpenOrders.TabIndex = 2
        Me.tdbOpenOrders.Text = "Pending Alerts"
        Me.tdbOpenOrders.PropBag = resources.GetString("tdbOpenOrders.PropBag")
        '
        'mnuOrders
        '
        Me.mnuOrders.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuOrdersPlace, Me.mnuOrdersEdit, Me.mnuOrdersCancel, Me.mnuSeparator, Me.mnuOrdersCancelAllByAcct, Me.mnuCopyOrderNumber})
        '
        'mnuOrdersPlace
        '
        Me.mnuOrdersPlace.Index = 0
        Me.mnuOrdersPlace.Text = "Place Order"
        '
        'mnuOrdersEdit
        '
        Me.mnuOrdersEdit.Index = 1
        Me.mnuOrdersEdit.Text = "Edit Order"
        '
        'mnuOrdersCancel
        '
        Me.mnuOrdersCancel.Index = 2
        Me.mnuOrdersCancel.Text = "Cancel Order"
        '
        'mnuSeparator
        '
        Me.mnuSeparator.Index = 3
        Me.mnuSeparator.Text = "-"
        '
        'mnuOrdersCancelAllByAcct
        '
        Me.mnuOrdersCancelAllByAcct.Index = 4
        Me.mnuOrdersCancelAllByAcct.Text = "Cancel All Orders"
        '
        'mnuCopyOrderNumber
        '
        Me.mnuCopyOrderNumber.Index = 5
        Me.mnuCopyOrderNumber.Text = "Copy Order Number"
        '
        'cmdCancelOrder
        '
        Me.cmdCancelOrder.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancelOrder.Location = New System.Drawing.Point(578, 60)
        Me.cmdCancelOrder.Name = "cmdCancelOrder"
        Me.cmdCancelOrder.Size = New System.Drawing.Size(96, 24)
        Me.cmdCancelOrder.TabIndex = 11
        Me.cmdCancelOrder.Text = "&Cancel Order"
        '
        'cmdEditOrder
        '
        Me.cmdEditOrder.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdEditOrder.Location = New System.Drawing.Point(578, 32)
        Me.cmdEditOrder.Name = "cmdEditOrder"
        Me.cmdEditOrder.Size = New System.Drawing.Size(96, 24)
        Me.cmdEditOrder.TabIndex = 10
        Me.cmdEditOrder.Text = "&Edit Order"
        '
        'cmdPlaceOrder
        '
        Me.cmdPlaceOrder.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdPlaceOrder.Location = New System.Drawing.Point(578, 4)
        Me.cmdPlaceOrder.Name = "cmdPlaceOrder"
        Me.cmdPlaceOrder.Size = New System.Drawing.Size(96, 24)
        Me.cmdPlaceOrder.TabIndex = 9
        Me.cmdPlaceOrder.Text = "&Place Order"
        '
        'tdbOpenOrdersLegs
        '
        Me.tdbOpenOrdersLegs.AllowArrows = False
        Me.tdbOpenOrdersLegs.AllowColMove = False
        Me.tdbOpenOrdersLegs.AllowColSelect = False
        Me.tdbOpenOrdersLegs.AllowRowSelect = False
        Me.tdbOpenOrdersLegs.AllowUpdate = False
        Me.tdbOpenOrdersLegs.AllowUpdateOnBlur = False
        Me.tdbOpenOrdersLegs.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.tdbOpenOrdersLegs.ExtendRightColumn = True
        Me.tdbOpenOrdersLegs.GroupByCaption = "Drag a column header here to group by that column"
        Me.tdbOpenOrdersLegs.Images.Add(CType(resources.GetObject("tdbOpenOrdersLegs.Images"), System.Drawing.Image))
        Me.tdbOpenOrdersLegs.Location = New System.Drawing.Point(31, 105)
        Me.tdbOpenOrdersLegs.Name = "tdbOpenOrdersLegs"
        Me.tdbOpenOrdersLegs.PreviewInfo.Location = New System.Drawing.Point(0, 0)
        Me.tdbOpenOrdersLegs.PreviewInfo.Size = New System.Drawing.Size(0, 0)
        Me.tdbOpenOrdersLegs.PreviewInfo.ZoomFactor = 75.0R
        Me.tdbOpenOrdersLegs.PrintInfo.PageSettings = CType(resources.GetObject("tdbOpenOrdersLegs.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
        Me.tdbOpenOrdersLegs.RecordSelectors = False
        Me.tdbOpenOrdersLegs.Size = New System.Drawing.Size(332, 67)
        Me.tdbOpenOrdersLegs.TabIndex = 12
        Me.tdbOpenOrdersLegs.Text = "Pending Alerts"
        Me.tdbOpenOrdersLegs.PropBag = resources.GetString("tdbOpenOrdersLegs.PropBag")
        '
        'ctlOpenOrders
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.Controls.Add(Me.tdbOpenOrdersLegs)
        Me.Controls.Add(Me.cmdCancelOrder)
        Me.Controls.Add(Me.cmdEditOrder)
        Me.Controls.Add(Me.cmdPlaceOrder)
        Me.Controls.Add(Me.tdbOpenOrders)
        Me.Name = "ctlOpenOrders"
        Me.Size = New System.Drawing.Size(676, 288)
        CType(Me.tdbOpenOrders, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tdbOpenOrdersLegs, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents mnuOrders As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuOrdersPlace As System.Windows.Forms.MenuItem
    Friend WithEvents mnuOrdersEdit As System.Windows.Forms.MenuItem
    Friend WithEvents mnuOrdersCancel As System.Windows.Forms.MenuItem
    Friend WithEvents cmdCancelOrder As System.Windows.Forms.Button
    Friend WithEvents cmdEditOrder As System.Windows.Forms.Button
    Friend WithEvents cmdPlaceOrder As System.Windows.Forms.Button
    Friend WithEvents mnuOrdersCancelAllByAcct As System.Windows.Forms.MenuItem
    Friend WithEvents ttMain As System.Windows.Forms.ToolTip
    Friend WithEvents mnuSeparator As System.Windows.Forms.MenuItem
    Friend WithEvents mnuCopyOrderNumber As System.Windows.Forms.MenuItem
End Class
