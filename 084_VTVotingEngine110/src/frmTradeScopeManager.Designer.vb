<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTradeScopeManager
    Inherits ZenveLor.frmBase

    'Form overrides dispose to clean up the component list.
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
    Friend WithEvents tdbTradeScopes As C1.Win.C1TrueDBGrid.C1TrueDBGrid
    Friend WithEvents fraTemplates As System.Windows.Forms.GroupBox
    Friend WithEvents ttMain As System.Windows.Forms.ToolTip
    Friend WithEvents cmdEdit As System.Windows.Forms.Button
    Friend WithEvents cmdDelete As System.Windows.Forms.Button
    Friend WithEvents cmdNew As System.Windows.Forms.Button
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTradeScopeManager))
        Me.fraTemplates = New System.Windows.Forms.GroupBox()
        Me.tdbTradeScopes = New C1.Win.C1TrueDBGrid.C1TrueDBGrid()
        Me.cmdEdit = New System.Windows.Forms.Button()
        Me.cmdDelete = New System.Windows.Forms.Button()
        Me.ttMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdNew = New System.Windows.Forms.Button()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.fraTemplates.SuspendLayout()
        CType(Me.tdbTradeScopes, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'fraTemplates
        '
        Me.fraTemplates.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraTemplates.Controls.Add(Me.tdbTradeScopes)
        Me.fraTemplates.Location = New System.Drawing.Point(4, 4)
        Me.fraTemplates.Name = "fraTemplates"
        Me.fraTemplates.Size = New System.Drawing.Size(411, 164)
        Me.fraTemplates.TabIndex = 0
        Me.fraTemplates.TabStop = False
        Me.fraTemplates.Text = "TradeScope List"
        '
        'tdbTradeScopes
        '
        Me.tdbTradeScopes.AllowArrows = False
        Me.tdbTradeScopes.AllowColMove = False
        Me.tdbTradeScopes.AllowColSelect = False
        Me.tdbTradeScopes.AllowFilter = False
        Me.tdbTradeScopes.AllowRowSelect = False
        Me.tdbTradeScopes.AllowSort = False
        Me.tdbTradeScopes.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tdbTradeScopes.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.tdbTradeScopes.ExtendRightColumn = True
        Me.tdbTradeScopes.FlatStyle = C1.Win.C1TrueDBGrid.FlatModeEnum.Flat
        Me.tdbTradeScopes.GroupByCaption = "Drag a column header here to group by that column"
        Me.tdbTradeScopes.Images.Add(CType(resources.GetObject("tdbTradeScopes.Images"), System.Drawing.Image))
        Me.tdbTradeScopes.Location = New System.Drawing.Point(6, 16)
        Me.tdbTradeScopes.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.HighlightRow
        Me.tdbTradeScopes.Name = "tdbTradeScopes"
        Me.tdbTradeScopes.PreviewInfo.Location = New System.Drawing.Point(0, 0)
        Me.tdbTradeScopes.PreviewInfo.Size = New System.Drawing.Size(0, 0)
        Me.tdbTradeScopes.PreviewInfo.ZoomFactor = 75
        Me.tdbTradeScopes.PrintInfo.PageSettings = CType(resources.GetObject("tdbTradeScopes.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
        Me.tdbTradeScopes.Size = New System.Drawing.Size(399, 142)
        Me.tdbTradeScopes.TabIndex = 5
        Me.tdbTradeScopes.Text = "S"
        Me.tdbTradeScopes.WrapCellPointer = True
        Me.tdbTradeScopes.PropBag = resources.GetString("tdbTradeScopes.PropBag")
        '
        'cmdEdit
        '
        Me.cmdEdit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdEdit.Location = New System.Drawing.Point(144, 174)
        Me.cmdEdit.Name = "cmdEdit"
        Me.cmdEdit.Size = New System.Drawing.Size(64, 24)
        Me.cmdEdit.TabIndex = 2
        Me.cmdEdit.Text = "Edit"
        '
        'cmdDelete
        '
        Me.cmdDelete.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdDelete.Location = New System.Drawing.Point(4, 174)
        Me.cmdDelete.Name = "cmdDelete"
        Me.cmdDelete.Size = New System.Drawing.Size(64, 24)
        Me.cmdDelete.TabIndex = 0
        Me.cmdDelete.Text = "Delete"
        '
        'cmdNew
        '
        Me.cmdNew.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdNew.Location = New System.Drawing.Point(74, 174)
        Me.cmdNew.Name = "cmdNew"
        Me.cmdNew.Size = New System.Drawing.Size(64, 24)
        Me.cmdNew.TabIndex = 1
        Me.cmdNew.Text = "New"
        '
        'cmdClose
        '
        Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdClose.Location = New System.Drawing.Point(350, 174)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(64, 24)
        Me.cmdClose.TabIndex = 3
        Me.cmdClose.Text = "Close"
        '
        'frmTradeScopeManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.ClientSize = New System.Drawing.Size(418, 202)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.cmdNew)
        Me.Controls.Add(Me.cmdDelete)
        Me.Controls.Add(Me.cmdEdit)
        Me.Controls.Add(Me.fraTemplates)
        Me.MaximizeBox = False
        Me.MinimumSize = New System.Drawing.Size(426, 240)
        Me.Name = "frmTradeScopeManager"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "TradeScope Manager"
        Me.fraTemplates.ResumeLayout(False)
        CType(Me.tdbTradeScopes, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
