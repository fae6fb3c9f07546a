Partial Class ctlHistPositions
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ctlHistPositions))
        Me.tdbHistPositions = New C1.Win.C1TrueDBGrid.C1TrueDBGrid
        Me.tdbHPTransactions = New C1.Win.C1TrueDBGrid.C1TrueDBGrid
        Me.mnuPositions = New System.Windows.Forms.ContextMenu
        Me.mnuPositionsAdd = New System.Windows.Forms.MenuItem
        Me.mnuPositionsEdit = New System.Windows.Forms.MenuItem
        Me.mnuPositionsRemove = New System.Windows.Forms.MenuItem
        Me.cmdDeletePosition = New System.Windows.Forms.Button
        Me.cmdEditPosition = New System.Windows.Forms.Button
        Me.cmdInsertPosition = New System.Windows.Forms.Button
        Me.ttMain = New System.Windows.Forms.ToolTip(Me.components)
        CType(Me.tdbHistPositions, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tdbHPTransactions, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tdbHistPositions
        '
        Me.tdbHistPositions.AllowColMove = False
        Me.tdbHistPositions.AllowColSelect = False
        Me.tdbHistPositions.AllowFilter = False
        Me.tdbHistPositions.AllowRowSelect = False
        Me.tdbHistPositions.AllowSort = False
        Me.tdbHistPositions.AllowUpdate = False
        Me.tdbHistPositions.AllowUpdateOnBlur = False
        Me.tdbHistPositions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.tdbHistPositions.ExtendRightColumn = True
        Me.tdbHistPositions.GroupByCaption = "Drag a column header here to group by that column"
        Me.tdbHistPositions.Images.Add(CType(resources.GetObject("tdbHistPositions.Images"), System.Drawing.Image))
        Me.tdbHistPositions.Location = New System.Drawing.Point(2, 4)
        Me.tdbHistPositions.Name = "tdbHistPositions"
        Me.tdbHistPositions.PreviewInfo.Location = New System.Drawing.Point(0, 0)
        Me.tdbHistPositions.PreviewInfo.Size = New System.Drawing.Size(0, 0)
        Me.tdbHistPositions.PreviewInfo.ZoomFactor = 75
        Me.tdbHistPositions.PrintInfo.PageSettings = CType(resources.GetObject("tdbHistPositions.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
        Me.tdbHistPositions.RecordSelectors = False
        Me.tdbHistPositions.Size = New System.Drawing.Size(716, 282)
        Me.tdbHistPositions.TabIndex = 4
        Me.tdbHistPositions.Text = "Pending Alerts"
        Me.tdbHistPositions.PropBag = resources.GetString("tdbHistPositions.PropBag")
        '
        'tdbHPTransactions
        '
        Me.tdbHPTransactions.AllowArrows = False
        Me.tdbHPTransactions.AllowColSelect = False
        Me.tdbHPTransactions.AllowFilter = False
        Me.tdbHPTransactions.AllowRowSelect = False
        Me.tdbHPTransactions.AllowSort = False
        Me.tdbHPTransactions.AllowUpdate = False
        Me.tdbHPTransactions.AllowUpdateOnBlur = False
        Me.tdbHPTransactions.ExtendRightColumn = True
        Me.tdbHPTransactions.GroupByCaption = "Drag a column header here to group by that column"
        Me.tdbHPTransactions.Images.Add(CType(resources.GetObject("tdbHPTransactions.Images"), System.Drawing.Image))
        Me.tdbHPTransactions.Location = New System.Drawing.Point(12, 100)
        Me.tdbHPTransactions.Name = "tdbHPTransactions"
        Me.tdbHPTransactions.PreviewInfo.Location = New System.Drawing.Point(0, 0)
        Me.tdbHPTransactions.PreviewInfo.Size = New System.Drawing.Size(0, 0)
        Me.tdbHPTransactions.PreviewInfo.ZoomFactor = 75
        Me.tdbHPTransactions.PrintInfo.PageSettings = CType(resources.GetObject("tdbHPTransactions.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
        Me.tdbHPTransactions.RecordSelectors = False
        Me.tdbHPTransactions.Size = New System.Drawing.Size(695, 68)
        Me.tdbHPTransactions.TabIndex = 6
        Me.tdbHPTransactions.PropBag = resources.GetString("tdbHPTransactions.PropBag")
        '
        'mnuPositions
        '
        Me.mnuPositions.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuPositionsAdd, Me.mnuPositionsEdit, Me.mnuPositionsRemove})
        '
        'mnuPositionsAdd
        '
        Me.mnuPositionsAdd.Index = 0
        Me.mnuPositionsAdd.Text = "Insert Position"
        '
        'mnuPositionsEdit
        '
        Me.mnuPositionsEdit.Index = 1
        Me.mnuPositionsEdit.Text = "Edit Position"
        '
        'mnuPositionsRemove
        '
        Me.mnuPositionsRemove.Index = 2
        Me.mnuPositionsRemove.Text = "Delete Position"
        '
        'cmdDeletePosition
        '
        Me.cmdDeletePosition.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdDeletePosition.Location = New System.Drawing.Point(722, 60)
        Me.cmdDeletePosition.Name = "cmdDeletePosition"
        Me.cmdDeletePosition.Size = New System.Drawing.Size(96, 24)
        Me.cmdDeletePosition.TabIndex = 12
        Me.cmdDeletePosition.Text = "&Delete Position"
        '
        'cmdEditPosition
        '
        Me.cmdEditPosition.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdEditPosition.Location = New System.Drawing.Point(722, 32)
        Me.cmdEditPosition.Name = "cmdEditPosition"
        Me.cmdEditPosition.Size = New System.Drawing.Size(96, 24)
        Me.cmdEditPosition.TabIndex = 11
        Me.cmdEditPosition.Text = "&Edit Position"
        '
        'cmdInsertPosition
        '
        Me.cmdInsertPosition.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdInsertPosition.Location = New System.Drawing.Point(722, 4)
        Me.cmdInsertPosition.Name = "cmdInsertPosition"
        Me.cmdInsertPosition.Size = New System.Drawing.Size(96, 24)
        Me.cmdInsertPosition.TabIndex = 10
        Me.cmdInsertPosition.Text = "&Insert Position"
        '
        'ctlHistPositions
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.Controls.Add(Me.tdbHPTransactions)
        Me.Controls.Add(Me.cmdDeletePosition)
        Me.Controls.Add(Me.cmdEditPosition)
        Me.Controls.Add(Me.cmdInsertPosition)
        Me.Controls.Add(Me.tdbHistPositions)
        Me.Name = "ctlHistPositions"
        Me.Size = New System.Drawing.Size(820, 288)
        CType(Me.tdbHistPositions, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tdbHPTransactions, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tdbHistPositions As C1.Win.C1TrueDBGrid.C1TrueDBGrid
    Friend WithEvents tdbHPTransactions As C1.Win.C1TrueDBGrid.C1TrueDBGrid
    Friend WithEvents mnuPositions As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuPositionsAdd As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPositionsEdit As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPositionsRemove As System.Windows.Forms.MenuItem
    Friend WithEvents cmdDeletePosition As System.Windows.Forms.Button
    Friend WithEvents cmdEditPosition As System.Windows.Forms.Button
    Friend WithEvents cmdInsertPosition As System.Windows.Forms.Button
    Friend WithEvents ttMain As System.Windows.Forms.ToolTip

End Class
