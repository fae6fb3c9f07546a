Partial Class ctlNotifyConfirm
	Inherits ZenveLor.ctlBase

	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	Friend WithEvents ttMain As System.Windows.Forms.ToolTip
	Friend WithEvents tabNotifications As System.Windows.Forms.TabControl
	Friend WithEvents tpOpenNotifications As System.Windows.Forms.TabPage
	Friend WithEvents tdbOpenNotifications As C1.Win.C1TrueDBGrid.C1TrueDBGrid
	Friend WithEvents tpHistNotifications As System.Windows.Forms.TabPage
	Friend WithEvents tdbHistNotifications As C1.Win.C1TrueDBGrid.C1TrueDBGrid
	Friend WithEvents tpOpenConfirmations As System.Windows.Forms.TabPage
	Friend WithEvents cmdConfirm As System.Windows.Forms.Button
	Friend WithEvents tdbOpenConfirmations As C1.Win.C1TrueDBGrid.C1TrueDBGrid
	Friend WithEvents tpHistConfirmations As System.Windows.Forms.TabPage
	Friend WithEvents tdbHistConfirmations As C1.Win.C1TrueDBGrid.C1TrueDBGrid
	Friend WithEvents mnuConfirmations As System.Windows.Forms.ContextMenu
	Friend WithEvents mnuNotifications As System.Windows.Forms.ContextMenu
	Friend WithEvents mnuNotificationAcknowledge As System.Windows.Forms.MenuItem
	Friend WithEvents mnuNotificationDelete As System.Windows.Forms.MenuItem
	Friend WithEvents mnuConfirmationConfirm As System.Windows.Forms.MenuItem
	Friend WithEvents mnuConfirmationDelete As System.Windows.Forms.MenuItem
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ctlNotifyConfirm))
		Me.ttMain = New System.Windows.Forms.ToolTip(Me.components)
		Me.mnuConfirmations = New System.Windows.Forms.ContextMenu()
		Me.mnuConfirmationConfirm = New System.Windows.Forms.MenuItem()
		Me.mnuConfirmationDelete = New System.Windows.Forms.MenuItem()
		Me.tabNotifications = New System.Windows.Forms.TabControl()
		Me.tpOpenNotifications = New System.Windows.Forms.TabPage()
		Me.tdbOpenNotifications = New C1.Win.C1TrueDBGrid.C1TrueDBGrid()
		Me.tpHistNotifications = New System.Windows.Forms.TabPage()
		Me.tdbHistNotifications = New C1.Win.C1TrueDBGrid.C1TrueDBGrid()
		Me.tpOpenConfirmations = New System.Windows.Forms.TabPage()
		Me.cmdConfirm = New System.Windows.Forms.Button()
		Me.tdbOpenConfirmations = New C1.Win.C1TrueDBGrid.C1TrueDBGrid()
		Me.tpHistConfirmations = New System.Windows.Forms.TabPage()
		Me.tdbHistConfirmations = New C1.Win.C1TrueDBGrid.C1TrueDBGrid()
		Me.mnuNotifications = New System.Windows.Forms.ContextMenu()
		Me.mnuNotificationAcknowledge = New System.Windows.Forms.MenuItem()
		Me.mnuNotificationDelete = New System.Windows.Forms.MenuItem()
		Me.tabNotifications.SuspendLayout()
		Me.tpOpenNotifications.SuspendLayout()
		CType(Me.tdbOpenNotifications, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.tpHistNotifications.SuspendLayout()
		CType(Me.tdbHistNotifications, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.tpOpenConfirmations.SuspendLayout()
		CType(Me.tdbOpenConfirmations, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.tpHistConfirmations.SuspendLayout()
		CType(Me.tdbHistConfirmations, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'mnuConfirmations
		'
		Me.mnuConfirmations.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuConfirmationConfirm, Me.mnuConfirmationDelete})
		'
		'mnuConfirmationConfirm
		'
		Me.mnuConfirmationConfirm.Index = 0
		Me.mnuConfirmationConfirm.Text = "Confirm"
		'
		'mnuConfirmationDelete
		'
		Me.mnuConfirmationDelete.Index = 1
		Me.mnuConfirmationDelete.Text = "Delete"
		'
		'tabNotifications
		'
		Me.tabNotifications.Controls.Add(Me.tpOpenNotifications)
		Me.tabNotifications.Controls.Add(Me.tpHistNotifications)
		Me.tabNotifications.Controls.Add(Me.tpOpenConfirmations)
		Me.tabNotifications.Controls.Add(Me.tpHistConfirmations)
		Me.tabNotifications.Dock = System.Windows.Forms.DockStyle.Fill
		Me.tabNotifications.Location = New System.Drawing.Point(0, 0)
		Me.tabNotifications.Name = "tabNotifications"
		Me.tabNotifications.SelectedIndex = 0
		Me.tabNotifications.Size = New System.Drawing.Size(772, 264)
		Me.tabNotifications.TabIndex = 2
		'
		'tpOpenNotifications
		'
		Me.tpOpenNotifications.Controls.Add(Me.tdbOpenNotifications)
		Me.tpOpenNotifications.Location = New System.Drawing.Point(4, 22)
		Me.tpOpenNotifications.Name = "tpOpenNotifications"
		Me.tpOpenNotifications.Size = New System.Drawing.Size(764, 238)
		Me.tpOpenNotifications.TabIndex = 2
		Me.tpOpenNotifications.Text = "Open Notifications"
		'
		'tdbOpenNotifications
		'
		Me.tdbOpenNotifications.AllowArrows = False
		Me.tdbOpenNotifications.AllowColMove = False
		Me.tdbOpenNotifications.AllowColSelect = False
		Me.tdbOpenNotifications.AllowFilter = False
		Me.tdbOpenNotifications.AllowRowSelect = False
		Me.tdbOpenNotifications.Dock = System.Windows.Forms.DockStyle.Fill
		Me.tdbOpenNotifications.ExtendRightColumn = True
		Me.tdbOpenNotifications.GroupByCaption = "Drag a column header here to group by that column"
		Me.tdbOpenNotifications.Images.Add(CType(resources.GetObject("tdbOpenNotifications.Images"), System.Drawing.Image))
		Me.tdbOpenNotifications.Location = New System.Drawing.Point(0, 0)
		Me.tdbOpenNotifications.Name = "tdbOpenNotifications"
		Me.tdbOpenNotifications.PreviewInfo.Location = New System.Drawing.Point(0, 0)
		Me.tdbOpenNotifications.PreviewInfo.Size = New System.Drawing.Size(0, 0)
		Me.tdbOpenNotifications.PreviewInfo.ZoomFactor = 75
		Me.tdbOpenNotifications.PrintInfo.PageSettings = CType(resources.GetObject("tdbOpenNotifications.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
		Me.tdbOpenNotifications.RecordSelectors = False
		Me.tdbOpenNotifications.Size = New System.Drawing.Size(764, 238)
		Me.tdbOpenNotifications.TabIndex = 3
		Me.tdbOpenNotifications.PropBag = resources.GetString("tdbOpenNotifications.PropBag")
		'
		'tpHistNotifications
		'
		Me.tpHistNotifications.Controls.Add(Me.tdbHistNotifications)
		Me.tpHistNotifications.Location = New System.Drawing.Point(4, 22)
		Me.tpHistNotifications.Name = "tpHistNotifications"
		Me.tpHistNotifications.Size = New System.Drawing.Size(764, 238)
		Me.tpHistNotifications.TabIndex = 3
		Me.tpHistNotifications.Text = "Historical Notifications"
		Me.tpHistNotifications.Visible = False
		'
		'tdbHistNotifications
		'
		Me.tdbHistNotifications.AllowArrows = False
		Me.tdbHistNotifications.AllowColMove = False
		Me.tdbHistNotifications.AllowColSelect = False
		Me.tdbHistNotifications.AllowFilter = False
		Me.tdbHistNotifications.AllowRowSelect = False
		Me.tdbHistNotifications.AllowUpdate = False
		Me.tdbHistNotifications.AllowUpdateOnBlur = False
		Me.tdbHistNotifications.Dock = System.Windows.Forms.DockStyle.Fill
		Me.tdbHistNotifications.ExtendRightColumn = True
		Me.tdbHistNotifications.GroupByCaption = "Drag a column header here to group by that column"
		Me.tdbHistNotifications.Images.Add(CType(resources.GetObject("tdbHistNotifications.Images"), System.Drawing.Image))
		Me.tdbHistNotifications.Location = New System.Drawing.Point(0, 0)
		Me.tdbHistNotifications.Name = "tdbHistNotifications"
		Me.tdbHistNotifications.PreviewInfo.Location = New System.Drawing.Point(0, 0)
		Me.tdbHistNotifications.PreviewInfo.Size = New System.Drawing.Size(0, 0)
		Me.tdbHistNotifications.PreviewInfo.ZoomFactor = 75
		Me.tdbHistNotifications.PrintInfo.PageSettings = CType(resources.GetObject("tdbHistNotifications.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
		Me.tdbHistNotifications.RecordSelectors = False
		Me.tdbHistNotifications.Size = New System.Drawing.Size(764, 238)
		Me.tdbHistNotifications.TabIndex = 4
		Me.tdbHistNotifications.PropBag = resources.GetString("tdbHistNotifications.PropBag")
		'
		'tpOpenConfirmations
		'
		Me.tpOpenConfirmations.Controls.Add(Me.cmdConfirm)
		Me.tpOpenConfirmations.Controls.Add(Me.tdbOpenConfirmations)
		Me.tpOpenConfirmations.Location = New System.Drawing.Point(4, 22)
		Me.tpOpenConfirmations.Name = "tpOpenConfirmations"
		Me.tpOpenConfirmations.Size = New System.Drawing.Size(764, 238)
		Me.tpOpenConfirmations.TabIndex = 0
		Me.tpOpenConfirmations.Text = "Current Confirmations"
		Me.tpOpenConfirmations.Visible = False
		'
		'cmdConfirm
		'
		Me.cmdConfirm.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.cmdConfirm.Location = New System.Drawing.Point(0, 212)
		Me.cmdConfirm.Name = "cmdConfirm"
		Me.cmdConfirm.Size = New System.Drawing.Size(64, 24)
		Me.cmdConfirm.TabIndex = 11
		Me.cmdConfirm.Text = "&Confirm"
		'
		'tdbOpenConfirmations
		'
		Me.tdbOpenConfirmations.AllowArrows = False
		Me.tdbOpenConfirmations.AllowColMove = False
		Me.tdbOpenConfirmations.AllowColSelect = False
		Me.tdbOpenConfirmations.AllowFilter = False
		Me.tdbOpenConfirmations.AllowRowSelect = False
		Me.tdbOpenConfirmations.AllowUpdate = False
		Me.tdbOpenConfirmations.AllowUpdateOnBlur = False
		Me.tdbOpenConfirmations.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
			Or System.Windows.Forms.AnchorStyles.Left) _
			Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.tdbOpenConfirmations.ExtendRightColumn = True
		Me.tdbOpenConfirmations.GroupByCaption = "Drag a column header here to group by that column"
		Me.tdbOpenConfirmations.Images.Add(CType(resources.GetObject("tdbOpenConfirmations.Images"), System.Drawing.Image))
		Me.tdbOpenConfirmations.Location = New System.Drawing.Point(0, 0)
		Me.tdbOpenConfirmations.Name = "tdbOpenConfirmations"
		Me.tdbOpenConfirmations.PreviewInfo.Location = New System.Drawing.Point(0, 0)
		Me.tdbOpenConfirmations.PreviewInfo.Size = New System.Drawing.Size(0, 0)
		Me.tdbOpenConfirmations.PreviewInfo.ZoomFactor = 75
		Me.tdbOpenConfirmations.PrintInfo.PageSettings = CType(resources.GetObject("tdbOpenConfirmations.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
		Me.tdbOpenConfirmations.RecordSelectors = False
		Me.tdbOpenConfirmations.Size = New System.Drawing.Size(764, 208)
		Me.tdbOpenConfirmations.TabIndex = 2
		Me.tdbOpenConfirmations.PropBag = resources.GetString("tdbOpenConfirmations.PropBag")
		'
		'tpHistConfirmations
		'
		Me.tpHistConfirmations.Controls.Add(Me.tdbHistConfirmations)
		Me.tpHistConfirmations.Location = New System.Drawing.Point(4, 22)
		Me.tpHistConfirmations.Name = "tpHistConfirmations"
		Me.tpHistConfirmations.Size = New System.Drawing.Size(764, 238)
		Me.tpHistConfirmations.TabIndex = 1
		Me.tpHistConfirmations.Text = "Historical Confirmations"
		Me.tpHistConfirmations.Visible = False
		'
		'tdbHistConfirmations
		'
		Me.tdbHistConfirmations.AllowArrows = False
		Me.tdbHistConfirmations.AllowColMove = False
		Me.tdbHistConfirmations.AllowColSelect = False
		Me.tdbHistConfirmations.AllowFilter = False
		Me.tdbHistConfirmations.AllowRowSelect = False
		Me.tdbHistConfirmations.AllowUpdate = False
		Me.tdbHistConfirmations.AllowUpdateOnBlur = False
		Me.tdbHistConfirmations.Dock = System.Windows.Forms.DockStyle.Fill
		Me.tdbHistConfirmations.ExtendRightColumn = True
		Me.tdbHistConfirmations.GroupByCaption = "Drag a column header here to group by that column"
		Me.tdbHistConfirmations.Images.Add(CType(resources.GetObject("tdbHistConfirmations.Images"), System.Drawing.Image))
		Me.tdbHistConfirmations.Location = New System.Drawing.Point(0, 0)
		Me.tdbHistConfirmations.Name = "tdbHistConfirmations"
		Me.tdbHistConfirmations.PreviewInfo.Location = New System.Drawing.Point(0, 0)
		Me.tdbHistConfirmations.PreviewInfo.Size = New System.Drawing.Size(0, 0)
		Me.tdbHistConfirmations.PreviewInfo.ZoomFactor = 75
		Me.tdbHistConfirmations.PrintInfo.PageSettings = CType(resources.GetObject("tdbHistConfirmations.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
		Me.tdbHistConfirmations.RecordSelectors = False
		Me.tdbHistConfirmations.Size = New System.Drawing.Size(764, 238)
		Me.tdbHistConfirmations.TabIndex = 1
		Me.tdbHistConfirmations.PropBag = resources.GetString("tdbHistConfirmations.PropBag")
		'
		'mnuNotifications
		'
		Me.mnuNotifications.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuNotificationAcknowledge, Me.mnuNotificationDelete})
		'
		'mnuNotificationAcknowledge
		'
		Me.mnuNotificationAcknowledge.Index = 0
		Me.mnuNotificationAcknowledge.Text = "Acknowledge"
		'
		'mnuNotificationDelete
		'
		Me.mnuNotificationDelete.Index = 1
		Me.mnuNotificationDelete.Text = "Delete"
		'
		'ctlNotifyConfirm
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
		Me.Controls.Add(Me.tabNotifications)
		Me.Name = "ctlNotifyConfirm"
		Me.Size = New System.Drawing.Size(772, 264)
		Me.tabNotifications.ResumeLayout(False)
		Me.tpOpenNotifications.ResumeLayout(False)
		CType(Me.tdbOpenNotifications, System.ComponentModel.ISupportInitialize).EndInit()
		Me.tpHistNotifications.ResumeLayout(False)
		CType(Me.tdbHistNotifications, System.ComponentModel.ISupportInitialize).EndInit()
		Me.tpOpenConfirmations.ResumeLayout(False)
		CType(Me.tdbOpenConfirmations, System.ComponentModel.ISupportInitialize).EndInit()
		Me.tpHistConfirmations.ResumeLayout(False)
		CType(Me.tdbHistConfirmations, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)

	End Sub

End Class
