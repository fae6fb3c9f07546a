Partial Class ctlAIEditor

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'This call is required by the Windows Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ctlAIEditor))
        Me.tdbAIEditor = New C1.Win.C1TrueDBGrid.C1TrueDBGrid
        Me.cmdDelete = New System.Windows.Forms.Button
        Me.cmdEdit = New System.Windows.Forms.Button
        Me.ToolBar1 = New System.Windows.Forms.ToolBar
        Me.cmdAdd = New System.Windows.Forms.ToolBarButton
        Me.mnuAdd = New System.Windows.Forms.ContextMenu
        Me.mnuSystem = New System.Windows.Forms.MenuItem
        Me.mnuMeasurement = New System.Windows.Forms.MenuItem
        Me.mnuBoolean = New System.Windows.Forms.MenuItem
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.mnuCopyPaste = New System.Windows.Forms.ContextMenu
        Me.mnuCopy = New System.Windows.Forms.MenuItem
        Me.mnuPaste = New System.Windows.Forms.MenuItem
        Me.chkDisable = New System.Windows.Forms.CheckBox
        Me.cmdCondition = New System.Windows.Forms.Button
        CType(Me.tdbAIEditor, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tdbAIEditor
        '
        Me.tdbAIEditor.AllowArrows = False
        Me.tdbAIEditor.AllowColMove = False
        Me.tdbAIEditor.AllowColSelect = False
        Me.tdbAIEditor.AllowFilter = False
        Me.tdbAIEditor.AllowRowSelect = False
        Me.tdbAIEditor.AllowSort = False
        Me.tdbAIEditor.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tdbAIEditor.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.tdbAIEditor.ExtendRightColumn = True
        Me.tdbAIEditor.FlatStyle = C1.Win.C1TrueDBGrid.FlatModeEnum.Standard
        Me.tdbAIEditor.GroupByCaption = "Drag a column header here to group by that column"
        Me.tdbAIEditor.Images.Add(CType(resources.GetObject("tdbAIEditor.Images"), System.Drawing.Image))
        Me.tdbAIEditor.Location = New System.Drawing.Point(0, 0)
        Me.tdbAIEditor.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.HighlightRow
        Me.tdbAIEditor.Name = "tdbAIEditor"
        Me.tdbAIEditor.PreviewInfo.Location = New System.Drawing.Point(0, 0)
        Me.tdbAIEditor.PreviewInfo.Size = New System.Drawing.Size(0, 0)
        Me.tdbAIEditor.PreviewInfo.ZoomFactor = 75
        Me.tdbAIEditor.PrintInfo.PageSettings = CType(resources.GetObject("tdbAIEditor.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
        Me.tdbAIEditor.Size = New System.Drawing.Size(340, 212)
        Me.tdbAIEditor.TabIndex = 0
        Me.tdbAIEditor.Text = "S"
        Me.tdbAIEditor.WrapCellPointer = True
        Me.tdbAIEditor.PropBag = resources.GetString("tdbAIEditor.PropBag")
        '
        'cmdDelete
        '
        Me.cmdDelete.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdDelete.Location = New System.Drawing.Point(0, 216)
        Me.cmdDelete.Name = "cmdDelete"
        Me.cmdDelete.Size = New System.Drawing.Size(64, 24)
        Me.cmdDelete.TabIndex = 1
        Me.cmdDelete.Text = "&Delete"
        '
        'cmdEdit
        '
        Me.cmdEdit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdEdit.Location = New System.Drawing.Point(69, 216)
        Me.cmdEdit.Name = "cmdEdit"
        Me.cmdEdit.Size = New System.Drawing.Size(64, 24)
        Me.cmdEdit.TabIndex = 2
        Me.cmdEdit.Text = "&Edit"
        '
        'ToolBar1
        '
        Me.ToolBar1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ToolBar1.Buttons.AddRange(New System.Windows.Forms.ToolBarButton() {Me.cmdAdd})
        Me.ToolBar1.ButtonSize = New System.Drawing.Size(64, 24)
        Me.ToolBar1.Divider = False
        Me.ToolBar1.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolBar1.DropDownArrows = True
        Me.ToolBar1.Location = New System.Drawing.Point(140, 214)
        Me.ToolBar1.Name = "ToolBar1"
        Me.ToolBar1.ShowToolTips = True
        Me.ToolBar1.Size = New System.Drawing.Size(100, 34)
        Me.ToolBar1.TabIndex = 3
        Me.ToolBar1.TextAlign = System.Windows.Forms.ToolBarTextAlign.Right
        '
        'cmdAdd
        '
        Me.cmdAdd.DropDownMenu = Me.mnuAdd
        Me.cmdAdd.Name = "cmdAdd"
        Me.cmdAdd.Style = System.Windows.Forms.ToolBarButtonStyle.DropDownButton
        Me.cmdAdd.Text = "Add"
        '
        'mnuAdd
        '
        Me.mnuAdd.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuSystem, Me.mnuMeasurement, Me.mnuBoolean})
        '
        'mnuSystem
        '
        Me.mnuSystem.Index = 0
        Me.mnuSystem.Text = "System"
        '
        'mnuMeasurement
        '
        Me.mnuMeasurement.Index = 1
        Me.mnuMeasurement.Text = "Measurement"
        '
        'mnuBoolean
        '
        Me.mnuBoolean.Index = 2
        Me.mnuBoolean.Text = "Boolean"
        '
        'mnuCopyPaste
        '
        Me.mnuCopyPaste.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuCopy, Me.mnuPaste})
        '
        'mnuCopy
        '
        Me.mnuCopy.Index = 0
        Me.mnuCopy.Text = "Copy"
        '
        'mnuPaste
        '
        Me.mnuPaste.Index = 1
        Me.mnuPaste.Text = "Paste"
        '
        'chkDisable
        '
        Me.chkDisable.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkDisable.Location = New System.Drawing.Point(240, 220)
        Me.chkDisable.Name = "chkDisable"
        Me.chkDisable.Size = New System.Drawing.Size(92, 16)
        Me.chkDisable.TabIndex = 4
        Me.chkDisable.Text = "Disable Gene"
        '
        'cmdCondition
        '
        Me.cmdCondition.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdCondition.Location = New System.Drawing.Point(222, 216)
        Me.cmdCondition.Name = "cmdCondition"
        Me.cmdCondition.Size = New System.Drawing.Size(64, 24)
        Me.cmdCondition.TabIndex = 5
        Me.cmdCondition.Text = "&Condition"
        '
        'ctlAIEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.Controls.Add(Me.cmdCondition)
        Me.Controls.Add(Me.chkDisable)
        Me.Controls.Add(Me.ToolBar1)
        Me.Controls.Add(Me.cmdEdit)
        Me.Controls.Add(Me.cmdDelete)
        Me.Controls.Add(Me.tdbAIEditor)
        Me.Name = "ctlAIEditor"
        Me.Size = New System.Drawing.Size(340, 256)
        CType(Me.tdbAIEditor, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdCondition As System.Windows.Forms.Button
    Private components As System.ComponentModel.IContainer
    Friend WithEvents tdbAIEditor As C1.Win.C1TrueDBGrid.C1TrueDBGrid
    Friend WithEvents cmdEdit As System.Windows.Forms.Button
    Friend WithEvents cmdDelete As System.Windows.Forms.Button
    Friend WithEvents ToolBar1 As System.Windows.Forms.ToolBar
    Friend WithEvents cmdAdd As System.Windows.Forms.ToolBarButton
    Friend WithEvents mnuAdd As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuSystem As System.Windows.Forms.MenuItem
    Friend WithEvents mnuMeasurement As System.Windows.Forms.MenuItem
    Friend WithEvents mnuBoolean As System.Windows.Forms.MenuItem
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents mnuCopyPaste As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuCopy As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPaste As System.Windows.Forms.MenuItem
    Friend WithEvents chkDisable As System.Windows.Forms.CheckBox

End Class
