<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOmniScan
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmOmniScan))
        Me.imgListTree = New System.Windows.Forms.ImageList(Me.components)
        Me.ttOmniScan = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdUpdateSubscriptions = New System.Windows.Forms.Button()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.updownMinGroup = New System.Windows.Forms.NumericUpDown()
        Me.lblTotalCount = New System.Windows.Forms.Label()
        Me.lblUpdownMinGroup = New System.Windows.Forms.Label()
        Me.upDownMaxGroup = New System.Windows.Forms.NumericUpDown()
        Me.lblMaxGroup = New System.Windows.Forms.Label()
        Me.mtreeCurrentList = New DevComponents.AdvTree.AdvTree()
        Me.ElementStyle2 = New DevComponents.DotNetBar.ElementStyle()
        Me.Group = New DevComponents.AdvTree.ColumnHeader()
        Me.Symbols = New DevComponents.AdvTree.ColumnHeader()
        Me.Sort = New DevComponents.AdvTree.ColumnHeader()
        Me.Node1 = New DevComponents.AdvTree.Node()
        Me.NodeConnector1 = New DevComponents.AdvTree.NodeConnector()
        Me.ElementStyle1 = New DevComponents.DotNetBar.ElementStyle()
        Me.grpAddSymbolGroup = New System.Windows.Forms.GroupBox()
        Me.cmdRemoveSelected = New System.Windows.Forms.Button()
        Me.cmdRemoveAll = New System.Windows.Forms.Button()
        Me.cmdAddGroup = New System.Windows.Forms.Button()
        Me.cmdAddSymbol = New System.Windows.Forms.Button()
        Me.txtGroup = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtSymbol = New System.Windows.Forms.TextBox()
        Me.lblAddSymbol = New System.Windows.Forms.Label()
        Me.btnExpandCollapse = New System.Windows.Forms.Button()
        Me.lblCurrentList = New System.Windows.Forms.Label()
        Me.lblListsLastUpdated = New System.Windows.Forms.Label()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.mctlOmniScan = New QuariVex.ctlOmniScansV2()
        Me.mnuTreeViewRightClick = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuRemoveGroupOrSymbol = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuAddGroup = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAddSymbol = New System.Windows.Forms.ToolStripMenuItem()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.updownMinGroup, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.upDownMaxGroup, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.mtreeCurrentList, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpAddSymbolGroup.SuspendLayout()
        Me.mnuTreeViewRightClick.SuspendLayout()
        Me.SuspendLayout()
        '
        'imgListTree
        '
        Me.imgListTree.ImageStream = CType(resources.GetObject("imgListTree.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgListTree.TransparentColor = System.Drawing.Color.Red
        Me.imgListTree.Images.SetKeyName(0, "Plus.bmp")
        Me.imgListTree.Images.SetKeyName(1, "Minus.bmp")
        '
        'cmdUpdateSubscriptions
        '
        Me.cmdUpdateSubscriptions.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdUpdateSubscriptions.Location = New System.Drawing.Point(3, 586)
        Me.cmdUpdateSubscriptions.Name = "cmdUpdateSubscriptions"
        Me.cmdUpdateSubscriptions.Size = New System.Drawing.Size(171, 23)
        Me.cmdUpdateSubscriptions.TabIndex = 14
        Me.cmdUpdateSubscriptions.Text = "Download Data && Subscriptions"
        Me.ttOmniScan.SetToolTip(Me.cmdUpdateSubscriptions, "Downloads data and subscription data from the server and updates all lists and ch" & _
        "ecked scans")
        Me.cmdUpdateSubscriptions.UseVisualStyleBackColor = True
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.Location = New System.Drawing.Point(7, 3)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.updownMinGroup)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lblTotalCount)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lblUpdownMinGroup)
        Me.SplitContainer1.Panel1.Controls.Add(Me.upDownMaxGroup)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lblMaxGroup)
        Me.SplitContainer1.Panel1.Controls.Add(Me.mtreeCurrentList)
        Me.SplitContainer1.Panel1.Controls.Add(Me.grpAddSymbolGroup)
        Me.SplitContainer1.Panel1.Controls.Add(Me.btnExpandCollapse)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lblCurrentList)
        Me.SplitContainer1.Panel1MinSize = 300
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.lblListsLastUpdated)
        Me.SplitContainer1.Panel2.Controls.Add(Me.cmdUpdateSubscriptions)
        Me.SplitContainer1.Panel2.Controls.Add(Me.btnCancel)
        Me.SplitContainer1.Panel2.Controls.Add(Me.btnOK)
        Me.SplitContainer1.Panel2.Controls.Add(Me.mctlOmniScan)
        Me.SplitContainer1.Size = New System.Drawing.Size(1015, 617)
        Me.SplitContainer1.SplitterDistance = 330
        Me.SplitContainer1.TabIndex = 13
        '
        'updownMinGroup
        '
        Me.updownMinGroup.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.updownMinGroup.Location = New System.Drawing.Point(74, 587)
        Me.updownMinGroup.Name = "updownMinGroup"
        Me.updownMinGroup.Size = New System.Drawing.Size(37, 20)
        Me.updownMinGroup.TabIndex = 17
        '
        'lblTotalCount
        '
        Me.lblTotalCount.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTotalCount.Location = New System.Drawing.Point(250, 592)
        Me.lblTotalCount.Name = "lblTotalCount"
        Me.lblTotalCount.Size = New System.Drawing.Size(74, 13)
        Me.lblTotalCount.TabIndex = 15
        Me.lblTotalCount.Text = "Total #"
        Me.lblTotalCount.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblUpdownMinGroup
        '
        Me.lblUpdownMinGroup.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblUpdownMinGroup.AutoSize = True
        Me.lblUpdownMinGroup.Location = New System.Drawing.Point(12, 590)
        Me.lblUpdownMinGroup.Name = "lblUpdownMinGroup"
        Me.lblUpdownMinGroup.Size = New System.Drawing.Size(61, 13)
        Me.lblUpdownMinGroup.TabIndex = 16
        Me.lblUpdownMinGroup.Text = "Min/Group:"
        '
        'upDownMaxGroup
        '
        Me.upDownMaxGroup.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.upDownMaxGroup.Location = New System.Drawing.Point(179, 587)
        Me.upDownMaxGroup.Name = "upDownMaxGroup"
        Me.upDownMaxGroup.Size = New System.Drawing.Size(37, 20)
        Me.upDownMaxGroup.TabIndex = 18
        '
        'lblMaxGroup
        '
        Me.lblMaxGroup.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblMaxGroup.AutoSize = True
        Me.lblMaxGroup.Location = New System.Drawing.Point(117, 590)
        Me.lblMaxGroup.Name = "lblMaxGroup"
        Me.lblMaxGroup.Size = New System.Drawing.Size(64, 13)
        Me.lblMaxGroup.TabIndex = 14
        Me.lblMaxGroup.Text = "Max/Group:"
        '
        'mtreeCurrentList
        '
        Me.mtreeCurrentList.AccessibleRole = System.Windows.Forms.AccessibleRole.Outline
        Me.mtreeCurrentList.AllowDrop = True
        Me.mtreeCurrentList.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.mtreeCurrentList.BackColor = System.Drawing.SystemColors.Window
        '
        '
        '
        Me.mtreeCurrentList.BackgroundStyle.Class = "TreeBorderKey"
        Me.mtreeCurrentList.CellStyleSelected = Me.ElementStyle2
        Me.mtreeCurrentList.Columns.Add(Me.Group)
        Me.mtreeCurrentList.Columns.Add(Me.Symbols)
        Me.mtreeCurrentList.Columns.Add(Me.Sort)
        Me.mtreeCurrentList.ExpandWidth = 12
        Me.mtreeCurrentList.GridColumnLines = False
        Me.mtreeCurrentList.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.mtreeCurrentList.Location = New System.Drawing.Point(9, 123)
        Me.mtreeCurrentList.Name = "mtreeCurrentList"
        Me.mtreeCurrentList.Nodes.AddRange(New DevComponents.AdvTree.Node() {Me.Node1})
        Me.mtreeCurrentList.NodesConnector = Me.NodeConnector1
        Me.mtreeCurrentList.NodeStyle = Me.ElementStyle1
        Me.mtreeCurrentList.PathSeparator = ";"
        Me.mtreeCurrentList.SelectionBox = False
        Me.mtreeCurrentList.SelectionBoxStyle = DevComponents.AdvTree.eSelectionStyle.HighlightCells
        Me.mtreeCurrentList.Size = New System.Drawing.Size(315, 454)
        Me.mtreeCurrentList.Styles.Add(Me.ElementStyle1)
        Me.mtreeCurrentList.Styles.Add(Me.ElementStyle2)
        Me.mtreeCurrentList.SuspendPaint = False
        Me.mtreeCurrentList.TabIndex = 13
        Me.mtreeCurrentList.Text = "AdvTree1"
        '
        'ElementStyle2
        '
        Me.ElementStyle2.BackColor = System.Drawing.Color.White
        Me.ElementStyle2.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(228, Byte), Integer), CType(CType(228, Byte), Integer), CType(CType(240, Byte), Integer))
        Me.ElementStyle2.BackColorGradientAngle = 90
        Me.ElementStyle2.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.ElementStyle2.BorderBottomWidth = 1
        Me.ElementStyle2.BorderColor = System.Drawing.Color.DarkGray
        Me.ElementStyle2.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.ElementStyle2.BorderLeftWidth = 1
        Me.ElementStyle2.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.ElementStyle2.BorderRightWidth = 1
        Me.ElementStyle2.BorderTop = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.ElementStyle2.BorderTopWidth = 1
        Me.ElementStyle2.CornerDiameter = 4
        Me.ElementStyle2.Description = "Gray"
        Me.ElementStyle2.Name = "ElementStyle2"
        Me.ElementStyle2.PaddingBottom = 1
        Me.ElementStyle2.PaddingLeft = 1
        Me.ElementStyle2.PaddingRight = 1
        Me.ElementStyle2.PaddingTop = 1
        Me.ElementStyle2.TextColor = System.Drawing.Color.Black
        '
        'Group
        '
        Me.Group.Name = "Group"
        Me.Group.Text = "Group"
        Me.Group.Width.Absolute = 165
        '
        'Symbols
        '
        Me.Symbols.Name = "Symbols"
        Me.Symbols.Text = "Symbols"
        Me.Symbols.Width.Absolute = 50
        '
        'Sort
        '
        Me.Sort.Name = "Sort"
        Me.Sort.Text = "Sort"
        Me.Sort.Width.Absolute = 75
        '
        'Node1
        '
        Me.Node1.Expanded = True
        Me.Node1.Name = "Node1"
        Me.Node1.Text = "Node1"
        '
        'NodeConnector1
        '
        Me.NodeConnector1.LineColor = System.Drawing.SystemColors.ControlText
        '
        'ElementStyle1
        '
        Me.ElementStyle1.Name = "ElementStyle1"
        Me.ElementStyle1.TextColor = System.Drawing.SystemColors.ControlText
        '
        'grpAddSymbolGroup
        '
        Me.grpAddSymbolGroup.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpAddSymbolGroup.Controls.Add(Me.cmdRemoveSelected)
        Me.grpAddSymbolGroup.Controls.Add(Me.cmdRemoveAll)
        Me.grpAddSymbolGroup.Controls.Add(Me.cmdAddGroup)
        Me.grpAddSymbolGroup.Controls.Add(Me.cmdAddSymbol)
        Me.grpAddSymbolGroup.Controls.Add(Me.txtGroup)
        Me.grpAddSymbolGroup.Controls.Add(Me.Label1)
        Me.grpAddSymbolGroup.Controls.Add(Me.txtSymbol)
        Me.grpAddSymbolGroup.Controls.Add(Me.lblAddSymbol)
        Me.grpAddSymbolGroup.Location = New System.Drawing.Point(8, 28)
        Me.grpAddSymbolGroup.Margin = New System.Windows.Forms.Padding(0)
        Me.grpAddSymbolGroup.Name = "grpAddSymbolGroup"
        Me.grpAddSymbolGroup.Size = New System.Drawing.Size(316, 92)
        Me.grpAddSymbolGroup.TabIndex = 12
        Me.grpAddSymbolGroup.TabStop = False
        Me.grpAddSymbolGroup.Visible = False
        '
        'cmdRemoveSelected
        '
        Me.cmdRemoveSelected.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdRemoveSelected.Location = New System.Drawing.Point(7, 66)
        Me.cmdRemoveSelected.Name = "cmdRemoveSelected"
        Me.cmdRemoveSelected.Size = New System.Drawing.Size(105, 20)
        Me.cmdRemoveSelected.TabIndex = 3
        Me.cmdRemoveSelected.Text = "Remove Selected"
        Me.cmdRemoveSelected.UseVisualStyleBackColor = True
        '
        'cmdRemoveAll
        '
        Me.cmdRemoveAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdRemoveAll.Location = New System.Drawing.Point(205, 66)
        Me.cmdRemoveAll.Name = "cmdRemoveAll"
        Me.cmdRemoveAll.Size = New System.Drawing.Size(105, 20)
        Me.cmdRemoveAll.TabIndex = 3
        Me.cmdRemoveAll.Text = "Remove All"
        Me.cmdRemoveAll.UseVisualStyleBackColor = True
        '
        'cmdAddGroup
        '
        Me.cmdAddGroup.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAddGroup.Location = New System.Drawing.Point(275, 41)
        Me.cmdAddGroup.Name = "cmdAddGroup"
        Me.cmdAddGroup.Size = New System.Drawing.Size(35, 20)
        Me.cmdAddGroup.TabIndex = 2
        Me.cmdAddGroup.Text = "Add"
        Me.cmdAddGroup.UseVisualStyleBackColor = True
        '
        'cmdAddSymbol
        '
        Me.cmdAddSymbol.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAddSymbol.Location = New System.Drawing.Point(275, 15)
        Me.cmdAddSymbol.Name = "cmdAddSymbol"
        Me.cmdAddSymbol.Size = New System.Drawing.Size(35, 20)
        Me.cmdAddSymbol.TabIndex = 2
        Me.cmdAddSymbol.Text = "Add"
        Me.cmdAddSymbol.UseVisualStyleBackColor = True
        '
        'txtGroup
        '
        Me.txtGroup.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtGroup.Location = New System.Drawing.Point(50, 40)
        Me.txtGroup.Name = "txtGroup"
        Me.txtGroup.Size = New System.Drawing.Size(225, 20)
        Me.txtGroup.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(4, 43)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(39, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Group:"
        '
        'txtSymbol
        '
        Me.txtSymbol.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSymbol.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtSymbol.Location = New System.Drawing.Point(50, 15)
        Me.txtSymbol.Name = "txtSymbol"
        Me.txtSymbol.Size = New System.Drawing.Size(225, 20)
        Me.txtSymbol.TabIndex = 1
        '
        'lblAddSymbol
        '
        Me.lblAddSymbol.AutoSize = True
        Me.lblAddSymbol.Location = New System.Drawing.Point(4, 17)
        Me.lblAddSymbol.Name = "lblAddSymbol"
        Me.lblAddSymbol.Size = New System.Drawing.Size(44, 13)
        Me.lblAddSymbol.TabIndex = 0
        Me.lblAddSymbol.Text = "Symbol:"
        '
        'btnExpandCollapse
        '
        Me.btnExpandCollapse.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExpandCollapse.Location = New System.Drawing.Point(254, 3)
        Me.btnExpandCollapse.Name = "btnExpandCollapse"
        Me.btnExpandCollapse.Size = New System.Drawing.Size(70, 23)
        Me.btnExpandCollapse.TabIndex = 11
        Me.btnExpandCollapse.Text = "Collapse"
        Me.btnExpandCollapse.UseVisualStyleBackColor = True
        '
        'lblCurrentList
        '
        Me.lblCurrentList.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCurrentList.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblCurrentList.Location = New System.Drawing.Point(8, 4)
        Me.lblCurrentList.Name = "lblCurrentList"
        Me.lblCurrentList.Size = New System.Drawing.Size(244, 20)
        Me.lblCurrentList.TabIndex = 10
        Me.lblCurrentList.Text = "Current List"
        Me.lblCurrentList.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblListsLastUpdated
        '
        Me.lblListsLastUpdated.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblListsLastUpdated.AutoSize = True
        Me.lblListsLastUpdated.Location = New System.Drawing.Point(176, 591)
        Me.lblListsLastUpdated.Name = "lblListsLastUpdated"
        Me.lblListsLastUpdated.Size = New System.Drawing.Size(74, 13)
        Me.lblListsLastUpdated.TabIndex = 15
        Me.lblListsLastUpdated.Text = "Last Updated:"
        Me.lblListsLastUpdated.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(596, 586)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(78, 23)
        Me.btnCancel.TabIndex = 12
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(512, 586)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(78, 23)
        Me.btnOK.TabIndex = 13
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'mctlOmniScan
        '
        Me.mctlOmniScan.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.mctlOmniScan.BackColor = System.Drawing.SystemColors.Control
        Me.mctlOmniScan.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.mctlOmniScan.Location = New System.Drawing.Point(5, 3)
        Me.mctlOmniScan.MinListUpdateInterval = 0
        Me.mctlOmniScan.Name = "mctlOmniScan"
        Me.mctlOmniScan.Size = New System.Drawing.Size(676, 574)
        Me.mctlOmniScan.TabIndex = 2
        '
        'mnuTreeViewRightClick
        '
        Me.mnuTreeViewRightClick.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuRemoveGroupOrSymbol, Me.ToolStripSeparator1, Me.mnuAddGroup, Me.mnuAddSymbol})
        Me.mnuTreeViewRightClick.Name = "mnuTreeViewRightClick"
        Me.mnuTreeViewRightClick.Size = New System.Drawing.Size(140, 76)
        '
        'mnuRemoveGroupOrSymbol
        '
        Me.mnuRemoveGroupOrSymbol.Name = "mnuRemoveGroupOrSymbol"
        Me.mnuRemoveGroupOrSymbol.Size = New System.Drawing.Size(139, 22)
        Me.mnuRemoveGroupOrSymbol.Text = "Remove"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(136, 6)
        '
        'mnuAddGroup
        '
        Me.mnuAddGroup.Name = "mnuAddGroup"
        Me.mnuAddGroup.Size = New System.Drawing.Size(139, 22)
        Me.mnuAddGroup.Text = "Add Group"
        '
        'mnuAddSymbol
        '
        Me.mnuAddSymbol.Name = "mnuAddSymbol"
        Me.mnuAddSymbol.Size = New System.Drawing.Size(139, 22)
        Me.mnuAddSymbol.Text = "Add Symbol"
        '
        'frmOmniScan
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1027, 622)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmOmniScan"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "OmniScan Editor"
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.Panel2.PerformLayout()
        Me.SplitContainer1.ResumeLayout(False)
        CType(Me.updownMinGroup, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.upDownMaxGroup, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.mtreeCurrentList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpAddSymbolGroup.ResumeLayout(False)
        Me.grpAddSymbolGroup.PerformLayout()
        Me.mnuTreeViewRightClick.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents imgListTree As System.Windows.Forms.ImageList
    Friend WithEvents ttOmniScan As System.Windows.Forms.ToolTip
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents updownMinGroup As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblTotalCount As System.Windows.Forms.Label
    Friend WithEvents lblUpdownMinGroup As System.Windows.Forms.Label
    Friend WithEvents upDownMaxGroup As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblMaxGroup As System.Windows.Forms.Label
    Friend WithEvents mtreeCurrentList As DevComponents.AdvTree.AdvTree
    Friend WithEvents ElementStyle2 As DevComponents.DotNetBar.ElementStyle
    Friend WithEvents Group As DevComponents.AdvTree.ColumnHeader
    Friend WithEvents Symbols As DevComponents.AdvTree.ColumnHeader
    Friend WithEvents Sort As DevComponents.AdvTree.ColumnHeader
    Friend WithEvents Node1 As DevComponents.AdvTree.Node
    Friend WithEvents NodeConnector1 As DevComponents.AdvTree.NodeConnector
    Friend WithEvents ElementStyle1 As DevComponents.DotNetBar.ElementStyle
    Friend WithEvents grpAddSymbolGroup As System.Windows.Forms.GroupBox
    Friend WithEvents cmdRemoveSelected As System.Windows.Forms.Button
    Friend WithEvents cmdRemoveAll As System.Windows.Forms.Button
    Friend WithEvents cmdAddGroup As System.Windows.Forms.Button
    Friend WithEvents cmdAddSymbol As System.Windows.Forms.Button
    Friend WithEvents txtGroup As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtSymbol As System.Windows.Forms.TextBox
    Friend WithEvents lblAddSymbol As System.Windows.Forms.Label
    Friend WithEvents btnExpandCollapse As System.Windows.Forms.Button
    Friend WithEvents lblCurrentList As System.Windows.Forms.Label
    Friend WithEvents lblListsLastUpdated As System.Windows.Forms.Label
    Friend WithEvents cmdUpdateSubscriptions As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents mctlOmniScan As QuariVex.ctlOmniScansV2
    Friend WithEvents mnuTreeViewRightClick As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuRemoveGroupOrSymbol As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuAddGroup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAddSymbol As System.Windows.Forms.ToolStripMenuItem
End Class
