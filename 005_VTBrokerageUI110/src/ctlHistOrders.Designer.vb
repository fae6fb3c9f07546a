<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctlHistOrders
    Inherits ZenveLor.ctlBase

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso Not components Is Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents tdbHistOrders As C1.Win.C1TrueDBGrid.C1TrueDBGrid

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ctlHistOrders))
        Me.tdbHistOrders = New C1.Win.C1TrueDBGrid.C1TrueDBGrid
        Me.cmdDeleteRecord = New System.Windows.Forms.Button
        Me.mnuOrders = New System.Windows.Forms.ContextMenu
        Me.mnuOrdersCancel = New System.Windows.Forms.MenuItem
        Me.ttMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.tdbHistOrdersLegs = New C1.Win.C1TrueDBGrid.C1TrueDBGrid
        CType(Me.tdbHistOrders, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tdbHistOrdersLegs, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tdbHistOrders
        '
        Me.tdbHistOrders.AllowColMove = False
        Me.tdbHistOrders.AllowColSelect = False
        Me.tdbHistOrders.AllowFilter = False
        Me.tdbHistOrders.AllowRowSelect = False
        Me.tdbHistOrders.AllowUpdate = False
        Me.tdbHistOrders.AllowUpdateOnBlur = False
        Me.tdbHistOrders.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tdbHistOrders.ExtendRightColumn = True
        Me.tdbHistOrders.GroupByCaption = "Drag a column header here to group by that column"
        Me.tdbHistOrders.Images.Add(CType(resources.GetObject("tdbHistOrders.Images"), System.Drawing.Image))
        Me.tdbHistOrders.Location = New System.Drawing.Point(2, 4)
        Me.tdbHistOrders.Name = "tdbHistOrders"
        Me.tdbHistOrders.PreviewInfo.Location = New System.Drawing.Point(0, 0)
        Me.tdbHistOrders.PreviewInfo.Size = New System.Drawing.Size(0, 0)
        Me.tdbHistOrders.PreviewInfo.ZoomFactor = 75
        Me.tdbHistOrders.PrintInfo.PageSettings = CType(resources.GetObject("tdbHistOrders.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
        Me.tdbHistOrders.RecordSelectors = False
        Me.tdbHistOrders.Size = New System.Drawing.Size(540, 282)
        Me.tdbHistOrders.TabIndex = 3
        Me.tdbHistOrders.Text = "Pending Alerts"
        Me.tdbHistOrders.PropBag = resources.GetString("tdbHistOrders.PropBag")
        '
        'cmdDeleteRecord
        '
        Me.cmdDeleteRecord.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdDeleteRecord.Location = New System.Drawing.Point(546, 4)
        Me.cmdDeleteRecord.Name = "cmdDeleteRecord"
        Me.cmdDeleteRecord.Size = New System.Drawing.Size(96, 24)
        Me.cmdDeleteRecord.TabIndex = 10
        Me.cmdDeleteRecord.Text = "&Delete Orders"
        '
        'mnuOrders
        '
        Me.mnuOrders.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuOrdersCancel})
        '
        'mnuOrdersCancel
        '
        Me.mnuOrdersCancel.Index = 0
        Me.mnuOrdersCancel.Text = "Delete Orders"
        '
        'tdbHistOrdersLegs
        '
        Me.tdbHistOrdersLegs.AllowArrows = False
        Me.tdbHistOrdersLegs.AllowColMove = False
        Me.tdbHistOrdersLegs.AllowColSelect = False
        Me.tdbHistOrdersLegs.AllowRowSelect = False
        Me.tdbHistOrdersLegs.AllowUpdate = False
        Me.tdbHistOrdersLegs.AllowUpdateOnBlur = False
        Me.tdbHistOrdersLegs.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tdbHistOrdersLegs.ExtendRightColumn = True
        Me.tdbHistOrdersLegs.GroupByCaption = "Drag a column header here to group by that column"
        Me.tdbHistOrdersLegs.Images.Add(CType(resources.GetObject("tdbHistOrdersLegs.Images"), System.Drawing.Image))
        Me.tdbHistOrdersLegs.Location = New System.Drawing.Point(107, 96)
        Me.tdbHistOrdersLegs.Name = "tdbHistOrdersLegs"
        Me.tdbHistOrdersLegs.PreviewInfo.Location = New System.Drawing.Point(0, 0)
        Me.tdbHistOrdersLegs.PreviewInfo.Size = New System.Drawing.Size(0, 0)
        Me.tdbHistOrdersLegs.PreviewInfo.ZoomFactor = 75
        Me.tdbHistOrdersLegs.PrintInfo.PageSettings = CType(resources.GetObject("tdbHistOrdersLegs.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
        Me.tdbHistOrdersLegs.RecordSelectors = False
        Me.tdbHistOrdersLegs.Size = New System.Drawing.Size(332, 67)
        Me.tdbHistOrdersLegs.TabIndex = 13
        Me.tdbHistOrdersLegs.Text = "Pending Alerts"
        Me.tdbHistOrdersLegs.PropBag = resources.GetString("tdbHistOrdersLegs.PropBag")
        '
        'ctlHistOrders
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.Controls.Add(Me.tdbHistOrdersLegs)
        Me.Controls.Add(Me.cmdDeleteRecord)
        Me.Controls.Add(Me.tdbHistOrders)
        Me.Name = "ctlHistOrders"
        Me.Size = New System.Drawing.Size(644, 288)
        CType(Me.tdbHistOrders, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tdbHistOrdersLegs, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cmdDeleteRecord As System.Windows.Forms.Button
    Friend WithEvents mnuOrders As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuOrdersCancel As System.Windows.Forms.MenuItem
    Friend WithEvents ttMain As System.Windows.Forms.ToolTip
    Friend WithEvents tdbHistOrdersLegs As C1.Win.C1TrueDBGrid.C1TrueDBGrid

End Class
