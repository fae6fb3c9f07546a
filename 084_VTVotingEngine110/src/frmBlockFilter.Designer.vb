Option Strict Off
Option Explicit On
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Friend Class frmBlockFilter
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		InitializeComponent()
		Me.Icon = New System.Drawing.Icon(VelnoMex.modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico")
		DisableControls()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
	Friend WithEvents cmdCancel As System.Windows.Forms.Button
	Friend WithEvents cmdOK As System.Windows.Forms.Button
	Friend WithEvents chkEnable As System.Windows.Forms.CheckBox
	Friend WithEvents chkOptimize As System.Windows.Forms.CheckBox
	Friend WithEvents cmdDelete As System.Windows.Forms.Button
	Friend WithEvents fraConfirmation As System.Windows.Forms.GroupBox
	Friend WithEvents lblTimeFrame As System.Windows.Forms.Label
	Friend WithEvents txtSymbol As System.Windows.Forms.TextBox
	Friend WithEvents lblSymbol As System.Windows.Forms.Label
	Friend WithEvents fraParameters As System.Windows.Forms.GroupBox
	Friend WithEvents tdbParameters As C1.Win.C1TrueDBGrid.C1TrueDBGrid
	Friend WithEvents tdbFilters As C1.Win.C1TrueDBGrid.C1TrueDBGrid
	Friend WithEvents lblPercent As System.Windows.Forms.Label
	Friend WithEvents optPercent As System.Windows.Forms.RadioButton
	Friend WithEvents optAll As System.Windows.Forms.RadioButton
	Friend WithEvents optAny As System.Windows.Forms.RadioButton
	Friend WithEvents txtFilterPct As System.Windows.Forms.TextBox
	Friend WithEvents fraFilterConsensus As System.Windows.Forms.GroupBox
	Friend WithEvents cmdAdd As System.Windows.Forms.Button
	Friend WithEvents txtTimeFrame As System.Windows.Forms.TextBox
	Friend WithEvents cmdAdvanced As System.Windows.Forms.Button
	Friend WithEvents lblctlOptimization As System.Windows.Forms.Label
	Friend WithEvents cmdDelParam As System.Windows.Forms.Button
	Friend WithEvents cmdAddParam As System.Windows.Forms.Button
	Friend WithEvents lblLongCondition As System.Windows.Forms.Label
	Friend WithEvents txtLongCondition As System.Windows.Forms.TextBox
	Friend WithEvents cmdEditShort As System.Windows.Forms.Button
	Friend WithEvents txtShortCondition As System.Windows.Forms.TextBox
	Friend WithEvents lblShortCondition As System.Windows.Forms.Label
	Friend WithEvents cmdEditLong As System.Windows.Forms.Button
	Friend WithEvents fraConditions As System.Windows.Forms.GroupBox
	Friend WithEvents mnuPopup As System.Windows.Forms.ContextMenu
	Friend WithEvents CtlLibraryLong As VelnoMex.ctlDropDownButton
	Friend WithEvents CtlLibraryShort As VelnoMex.ctlDropDownButton
	Friend WithEvents mnuNamedFormulas As System.Windows.Forms.ContextMenu
	Friend WithEvents mnuAddFilter As System.Windows.Forms.MenuItem
	Friend WithEvents mnuDelFilter As System.Windows.Forms.MenuItem
	Friend WithEvents fraHigherTimeframes As System.Windows.Forms.GroupBox
	Friend WithEvents optFormingBar As System.Windows.Forms.RadioButton
	Friend WithEvents optUsePreviousFullBar As System.Windows.Forms.RadioButton
	Friend WithEvents optAlignHigherTimeframes As System.Windows.Forms.RadioButton
	Friend WithEvents mnuRename As System.Windows.Forms.MenuItem
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmBlockFilter))
		Me.cmdCancel = New System.Windows.Forms.Button()
		Me.cmdOK = New System.Windows.Forms.Button()
		Me.tdbFilters = New C1.Win.C1TrueDBGrid.C1TrueDBGrid()
		Me.chkEnable = New System.Windows.Forms.CheckBox()
		Me.chkOptimize = New System.Windows.Forms.CheckBox()
		Me.cmdDelete = New System.Windows.Forms.Button()
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
		Me.txtSymbol = New System.Windows.Forms.TextBox()
		Me.txtTimeFrame = New System.Windows.Forms.TextBox()
		Me.fraConfirmation = New System.Windows.Forms.GroupBox()
		Me.fraHigherTimeframes = New System.Windows.Forms.GroupBox()
		Me.optFormingBar = New System.Windows.Forms.RadioButton()
		Me.optUsePreviousFullBar = New System.Windows.Forms.RadioButton()
		Me.optAlignHigherTimeframes = New System.Windows.Forms.RadioButton()
		Me.cmdAdvanced = New System.Windows.Forms.Button()
		Me.lblTimeFrame = New System.Windows.Forms.Label()
		Me.lblSymbol = New System.Windows.Forms.Label()
		Me.fraParameters = New System.Windows.Forms.GroupBox()
		Me.cmdDelParam = New System.Windows.Forms.Button()
		Me.cmdAddParam = New System.Windows.Forms.Button()
		Me.tdbParameters = New C1.Win.C1TrueDBGrid.C1TrueDBGrid()
		Me.fraFilterConsensus = New System.Windows.Forms.GroupBox()
		Me.lblPercent = New System.Windows.Forms.Label()
		Me.txtFilterPct = New System.Windows.Forms.TextBox()
		Me.optPercent = New System.Windows.Forms.RadioButton()
		Me.optAll = New System.Windows.Forms.RadioButton()
		Me.optAny = New System.Windows.Forms.RadioButton()
		Me.cmdAdd = New System.Windows.Forms.Button()
		Me.lblctlOptimization = New System.Windows.Forms.Label()
		Me.fraConditions = New System.Windows.Forms.GroupBox()
		Me.CtlLibraryShort = New VelnoMex.ctlDropDownButton()
		Me.mnuNamedFormulas = New System.Windows.Forms.ContextMenu()
		Me.CtlLibraryLong = New VelnoMex.ctlDropDownButton()
		Me.lblLongCondition = New System.Windows.Forms.Label()
		Me.txtLongCondition = New System.Windows.Forms.TextBox()
		Me.cmdEditShort = New System.Windows.Forms.Button()
		Me.txtShortCondition = New System.Windows.Forms.TextBox()
		Me.lblShortCondition = New System.Windows.Forms.Label()
		Me.cmdEditLong = New System.Windows.Forms.Button()
		Me.mnuPopup = New System.Windows.Forms.ContextMenu()
		Me.mnuAddFilter = New System.Windows.Forms.MenuItem()
		Me.mnuDelFilter = New System.Windows.Forms.MenuItem()
		Me.mnuRename = New System.Windows.Forms.MenuItem()
		CType(Me.tdbFilters, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.fraConfirmation.SuspendLayout()
		Me.fraHigherTimeframes.SuspendLayout()
		Me.fraParameters.SuspendLayout()
		CType(Me.tdbParameters, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.fraFilterConsensus.SuspendLayout()
		Me.fraConditions.SuspendLayout()
		Me.SuspendLayout()
		'
		'cmdCancel
		'
		Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.cmdCancel.Location = New System.Drawing.Point(628, 397)
		Me.cmdCancel.Name = "cmdCancel"
		Me.cmdCancel.Size = New System.Drawing.Size(64, 25)
		Me.cmdCancel.TabIndex = 10
		Me.cmdCancel.Text = "&Cancel"
		Me.ToolTip1.SetToolTip(Me.cmdCancel, "Cancel any changes made")
		'
		'cmdOK
		'
		Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdOK.Location = New System.Drawing.Point(701, 397)
		Me.cmdOK.Name = "cmdOK"
		Me.cmdOK.Size = New System.Drawing.Size(64, 25)
		Me.cmdOK.TabIndex = 11
		Me.cmdOK.Text = "&OK"
		Me.ToolTip1.SetToolTip(Me.cmdOK, "Accept the changes")
		'
		'tdbFilters
		'
		Me.tdbFilters.AllowColMove = False
		Me.tdbFilters.AllowColSelect = False
		Me.tdbFilters.AllowRowSelect = False
		Me.tdbFilters.AllowRowSizing = C1.Win.C1TrueDBGrid.RowSizingEnum.None
		Me.tdbFilters.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.tdbFilters.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
		Me.tdbFilters.DirectionAfterEnter = C1.Win.C1TrueDBGrid.DirectionAfterEnterEnum.MoveDown
		Me.tdbFilters.ExtendRightColumn = True
		Me.tdbFilters.FilterBar = True
		Me.tdbFilters.FlatStyle = C1.Win.C1TrueDBGrid.FlatModeEnum.Standard
		Me.tdbFilters.GroupByCaption = "Drag a column header here to group by that column"
		Me.tdbFilters.Images.Add(CType(resources.GetObject("tdbFilters.Images"), System.Drawing.Image))
		Me.tdbFilters.Location = New System.Drawing.Point(4, 8)
		Me.tdbFilters.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.HighlightRow
		Me.tdbFilters.MultiSelect = C1.Win.C1TrueDBGrid.MultiSelectEnum.None
		Me.tdbFilters.Name = "tdbFilters"
		Me.tdbFilters.PreviewInfo.Location = New System.Drawing.Point(0, 0)
		Me.tdbFilters.PreviewInfo.Size = New System.Drawing.Size(0, 0)
		Me.tdbFilters.PreviewInfo.ZoomFactor = 75.0R
		Me.tdbFilters.PrintInfo.PageSettings = CType(resources.GetObject("tdbFilters.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
		Me.tdbFilters.Size = New System.Drawing.Size(397, 145)
		Me.tdbFilters.TabIndex = 0
		Me.tdbFilters.Text = "C1TrueDBGrid1"
		Me.tdbFilters.WrapCellPointer = True
		Me.tdbFilters.PropBag = resources.GetString("tdbFilters.PropBag")
		'
		'chkEnable
		'
		Me.chkEnable.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.chkEnable.Location = New System.Drawing.Point(12, 162)
		Me.chkEnable.Name = "chkEnable"
		Me.chkEnable.Size = New System.Drawing.Size(72, 15)
		Me.chkEnable.TabIndex = 1
		Me.chkEnable.Text = "&Enable"
		Me.ToolTip1.SetToolTip(Me.chkEnable, "Enable the selected filters")
		'
		'chkOptimize
		'
		Me.chkOptimize.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.chkOptimize.Location = New System.Drawing.Point(88, 162)
		Me.chkOptimize.Name = "chkOptimize"
		Me.chkOptimize.Size = New System.Drawing.Size(72, 15)
		Me.chkOptimize.TabIndex = 2
		Me.chkOptimize.Text = "O&ptimize"
		Me.ToolTip1.SetToolTip(Me.chkOptimize, "Optimize the selected filters")
		'
		'cmdDelete
		'
		Me.cmdDelete.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdDelete.Location = New System.Drawing.Point(266, 162)
		Me.cmdDelete.Name = "cmdDelete"
		Me.cmdDelete.Size = New System.Drawing.Size(64, 23)
		Me.cmdDelete.TabIndex = 3
		Me.cmdDelete.Text = "D&elete"
		Me.ToolTip1.SetToolTip(Me.cmdDelete, "Delete the selected filter")
		'
		'txtSymbol
		'
		Me.txtSymbol.Enabled = False
		Me.txtSymbol.Location = New System.Drawing.Point(72, 20)
		Me.txtSymbol.MaxLength = 250
		Me.txtSymbol.Name = "txtSymbol"
		Me.txtSymbol.Size = New System.Drawing.Size(88, 20)
		Me.txtSymbol.TabIndex = 1
		Me.ToolTip1.SetToolTip(Me.txtSymbol, "Enter a specific symbol, or leave blank to analyze the current symbol")
		'
		'txtTimeFrame
		'
		Me.txtTimeFrame.Enabled = False
		Me.txtTimeFrame.Location = New System.Drawing.Point(252, 20)
		Me.txtTimeFrame.MaxLength = 250
		Me.txtTimeFrame.Name = "txtTimeFrame"
		Me.txtTimeFrame.Size = New System.Drawing.Size(64, 20)
		Me.txtTimeFrame.TabIndex = 3
		Me.txtTimeFrame.Text = "Current +1"
		Me.ToolTip1.SetToolTip(Me.txtTimeFrame, "Enter a specific symbol, or leave blank to analyze the current symbol")
		'
		'fraConfirmation
		'
		Me.fraConfirmation.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.fraConfirmation.Controls.Add(Me.fraHigherTimeframes)
		Me.fraConfirmation.Controls.Add(Me.cmdAdvanced)
		Me.fraConfirmation.Controls.Add(Me.txtTimeFrame)
		Me.fraConfirmation.Controls.Add(Me.lblTimeFrame)
		Me.fraConfirmation.Controls.Add(Me.txtSymbol)
		Me.fraConfirmation.Controls.Add(Me.lblSymbol)
		Me.fraConfirmation.Location = New System.Drawing.Point(410, 199)
		Me.fraConfirmation.Name = "fraConfirmation"
		Me.fraConfirmation.Size = New System.Drawing.Size(356, 88)
		Me.fraConfirmation.TabIndex = 8
		Me.fraConfirmation.TabStop = False
		Me.fraConfirmation.Text = "Symbol && Timeframe"
		'
		'fraHigherTimeframes
		'
		Me.fraHigherTimeframes.Controls.Add(Me.optFormingBar)
		Me.fraHigherTimeframes.Controls.Add(Me.optUsePreviousFullBar)
		Me.fraHigherTimeframes.Controls.Add(Me.optAlignHigherTimeframes)
		Me.fraHigherTimeframes.Location = New System.Drawing.Point(6, 45)
		Me.fraHigherTimeframes.Name = "fraHigherTimeframes"
		Me.fraHigherTimeframes.Size = New System.Drawing.Size(344, 39)
		Me.fraHigherTimeframes.TabIndex = 24
		Me.fraHigherTimeframes.TabStop = False
		Me.fraHigherTimeframes.Text = "Higher Timeframes"
		'
		'optFormingBar
		'
		Me.optFormingBar.AutoSize = True
		Me.optFormingBar.Location = New System.Drawing.Point(219, 15)
		Me.optFormingBar.Name = "optFormingBar"
		Me.optFormingBar.Size = New System.Drawing.Size(81, 17)
		Me.optFormingBar.TabIndex = 24
		Me.optFormingBar.TabStop = True
		Me.optFormingBar.Text = "Forming Bar"
		Me.optFormingBar.UseVisualStyleBackColor = True
		'
		'optUsePreviousFullBar
		'
		Me.optUsePreviousFullBar.AutoSize = True
		Me.optUsePreviousFullBar.Location = New System.Drawing.Point(113, 15)
		Me.optUsePreviousFullBar.Name = "optUsePreviousFullBar"
		Me.optUsePreviousFullBar.Size = New System.Drawing.Size(85, 17)
		Me.optUsePreviousFullBar.TabIndex = 24
		Me.optUsePreviousFullBar.TabStop = True
		Me.optUsePreviousFullBar.Text = "Previous Bar"
		Me.optUsePreviousFullBar.UseVisualStyleBackColor = True
		'
		'optAlignHigherTimeframes
		'
		Me.optAlignHigherTimeframes.AutoSize = True
		Me.optAlignHigherTimeframes.Location = New System.Drawing.Point(24, 15)
		Me.optAlignHigherTimeframes.Name = "optAlignHigherTimeframes"
		Me.optAlignHigherTimeframes.Size = New System.Drawing.Size(66, 17)
		Me.optAlignHigherTimeframes.TabIndex = 23
		Me.optAlignHigherTimeframes.TabStop = True
		Me.optAlignHigherTimeframes.Text = "Dynamic"
		Me.optAlignHigherTimeframes.UseVisualStyleBackColor = True
		'
		'cmdAdvanced
		'
		Me.cmdAdvanced.Location = New System.Drawing.Point(324, 16)
		Me.cmdAdvanced.Name = "cmdAdvanced"
		Me.cmdAdvanced.Size = New System.Drawing.Size(24, 24)
		Me.cmdAdvanced.TabIndex = 4
		Me.cmdAdvanced.Text = "..."
		'
		'lblTimeFrame
		'
		Me.lblTimeFrame.Location = New System.Drawing.Point(176, 24)
		Me.lblTimeFrame.Name = "lblTimeFrame"
		Me.lblTimeFrame.Size = New System.Drawing.Size(72, 16)
		Me.lblTimeFrame.TabIndex = 2
		Me.lblTimeFrame.Text = "Timeframe:"
		'
		'lblSymbol
		'
		Me.lblSymbol.Location = New System.Drawing.Point(8, 24)
		Me.lblSymbol.Name = "lblSymbol"
		Me.lblSymbol.Size = New System.Drawing.Size(56, 16)
		Me.lblSymbol.TabIndex = 0
		Me.lblSymbol.Text = "Symbol:"
		'
		'fraParameters
		'
		Me.fraParameters.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.fraParameters.Controls.Add(Me.cmdDelParam)
		Me.fraParameters.Controls.Add(Me.cmdAddParam)
		Me.fraParameters.Controls.Add(Me.tdbParameters)
		Me.fraParameters.Location = New System.Drawing.Point(410, 3)
		Me.fraParameters.Name = "fraParameters"
		Me.fraParameters.Size = New System.Drawing.Size(356, 150)
		Me.fraParameters.TabIndex = 6
		Me.fraParameters.TabStop = False
		Me.fraParameters.Text = "Parameters"
		'
		'cmdDelParam
		'
		Me.cmdDelParam.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdDelParam.Location = New System.Drawing.Point(213, 124)
		Me.cmdDelParam.Name = "cmdDelParam"
		Me.cmdDelParam.Size = New System.Drawing.Size(64, 23)
		Me.cmdDelParam.TabIndex = 1
		Me.cmdDelParam.Text = "Delete"
		'
		'cmdAddParam
		'
		Me.cmdAddParam.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdAddParam.Location = New System.Drawing.Point(283, 124)
		Me.cmdAddParam.Name = "cmdAddParam"
		Me.cmdAddParam.Size = New System.Drawing.Size(64, 23)
		Me.cmdAddParam.TabIndex = 2
		Me.cmdAddParam.Text = "Add"
		'
		'tdbParameters
		'
		Me.tdbParameters.AllowRowSelect = False
		Me.tdbParameters.AllowRowSizing = C1.Win.C1TrueDBGrid.RowSizingEnum.None
		Me.tdbParameters.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.tdbParameters.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
		Me.tdbParameters.ExtendRightColumn = True
		Me.tdbParameters.FlatStyle = C1.Win.C1TrueDBGrid.FlatModeEnum.Standard
		Me.tdbParameters.GroupByCaption = "Drag a column header here to group by that column"
		Me.tdbParameters.Images.Add(CType(resources.GetObject("tdbParameters.Images"), System.Drawing.Image))
		Me.tdbParameters.Location = New System.Drawing.Point(8, 16)
		Me.tdbParameters.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.HighlightRow
		Me.tdbParameters.MultiSelect = C1.Win.C1TrueDBGrid.MultiSelectEnum.None
		Me.tdbParameters.Name = "tdbParameters"
		Me.tdbParameters.PreviewInfo.Location = New System.Drawing.Point(0, 0)
		Me.tdbParameters.PreviewInfo.Size = New System.Drawing.Size(0, 0)
		Me.tdbParameters.PreviewInfo.ZoomFactor = 75.0R
		Me.tdbParameters.PrintInfo.PageSettings = CType(resources.GetObject("tdbParameters.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
		Me.tdbParameters.Size = New System.Drawing.Size(340, 94)
		Me.tdbParameters.TabIndex = 0
		Me.tdbParameters.PropBag = resources.GetString("tdbParameters.PropBag")
		'
		'fraFilterConsensus
		'
		Me.fraFilterConsensus.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.fraFilterConsensus.Controls.Add(Me.lblPercent)
		Me.fraFilterConsensus.Controls.Add(Me.txtFilterPct)
		Me.fraFilterConsensus.Controls.Add(Me.optPercent)
		Me.fraFilterConsensus.Controls.Add(Me.optAll)
		Me.fraFilterConsensus.Controls.Add(Me.optAny)
		Me.fraFilterConsensus.Location = New System.Drawing.Point(410, 152)
		Me.fraFilterConsensus.Name = "fraFilterConsensus"
		Me.fraFilterConsensus.Size = New System.Drawing.Size(356, 44)
		Me.fraFilterConsensus.TabIndex = 7
		Me.fraFilterConsensus.TabStop = False
		Me.fraFilterConsensus.Text = "Entry filter consensus"
		'
		'lblPercent
		'
		Me.lblPercent.Location = New System.Drawing.Point(300, 20)
		Me.lblPercent.Name = "lblPercent"
		Me.lblPercent.Size = New System.Drawing.Size(32, 16)
		Me.lblPercent.TabIndex = 4
		Me.lblPercent.Text = "%"
		'
		'txtFilterPct
		'
		Me.txtFilterPct.Location = New System.Drawing.Point(252, 16)
		Me.txtFilterPct.MaxLength = 5
		Me.txtFilterPct.Name = "txtFilterPct"
		Me.txtFilterPct.Size = New System.Drawing.Size(48, 20)
		Me.txtFilterPct.TabIndex = 3
		Me.txtFilterPct.Text = "0"
		Me.txtFilterPct.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
		'
		'optPercent
		'
		Me.optPercent.Location = New System.Drawing.Point(172, 20)
		Me.optPercent.Name = "optPercent"
		Me.optPercent.Size = New System.Drawing.Size(76, 16)
		Me.optPercent.TabIndex = 2
		Me.optPercent.Text = "At &Least"
		'
		'optAll
		'
		Me.optAll.Location = New System.Drawing.Point(90, 20)
		Me.optAll.Name = "optAll"
		Me.optAll.Size = New System.Drawing.Size(76, 16)
		Me.optAll.TabIndex = 1
		Me.optAll.Text = "All"
		'
		'optAny
		'
		Me.optAny.Location = New System.Drawing.Point(8, 20)
		Me.optAny.Name = "optAny"
		Me.optAny.Size = New System.Drawing.Size(56, 16)
		Me.optAny.TabIndex = 0
		Me.optAny.Text = "An&y"
		'
		'cmdAdd
		'
		Me.cmdAdd.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdAdd.Location = New System.Drawing.Point(337, 162)
		Me.cmdAdd.Name = "cmdAdd"
		Me.cmdAdd.Size = New System.Drawing.Size(64, 23)
		Me.cmdAdd.TabIndex = 4
		Me.cmdAdd.Text = "&Add"
		'
		'lblctlOptimization
		'
		Me.lblctlOptimization.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.lblctlOptimization.Location = New System.Drawing.Point(410, 292)
		Me.lblctlOptimization.Name = "lblctlOptimization"
		Me.lblctlOptimization.Size = New System.Drawing.Size(356, 97)
		Me.lblctlOptimization.TabIndex = 9
		Me.lblctlOptimization.Text = "ctlOptimization"
		Me.lblctlOptimization.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		Me.lblctlOptimization.Visible = False
		'
		'fraConditions
		'
		Me.fraConditions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.fraConditions.Controls.Add(Me.CtlLibraryShort)
		Me.fraConditions.Controls.Add(Me.CtlLibraryLong)
		Me.fraConditions.Controls.Add(Me.lblLongCondition)
		Me.fraConditions.Controls.Add(Me.txtLongCondition)
		Me.fraConditions.Controls.Add(Me.cmdEditShort)
		Me.fraConditions.Controls.Add(Me.txtShortCondition)
		Me.fraConditions.Controls.Add(Me.lblShortCondition)
		Me.fraConditions.Controls.Add(Me.cmdEditLong)
		Me.fraConditions.Location = New System.Drawing.Point(4, 190)
		Me.fraConditions.Name = "fraConditions"
		Me.fraConditions.Size = New System.Drawing.Size(399, 202)
		Me.fraConditions.TabIndex = 5
		Me.fraConditions.TabStop = False
		Me.fraConditions.Text = "Conditions"
		'
		'CtlLibraryShort
		'
		Me.CtlLibraryShort.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.CtlLibraryShort.ButtonText = "Libra&ry"
		Me.CtlLibraryShort.ContextMenu = Me.mnuNamedFormulas
		Me.CtlLibraryShort.Location = New System.Drawing.Point(300, 168)
		Me.CtlLibraryShort.Name = "CtlLibraryShort"
		Me.CtlLibraryShort.Size = New System.Drawing.Size(96, 23)
		Me.CtlLibraryShort.TabIndex = 7
		Me.CtlLibraryShort.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		'
		'CtlLibraryLong
		'
		Me.CtlLibraryLong.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.CtlLibraryLong.ButtonText = "Li&brary"
		Me.CtlLibraryLong.ContextMenu = Me.mnuNamedFormulas
		Me.CtlLibraryLong.Location = New System.Drawing.Point(300, 88)
		Me.CtlLibraryLong.Name = "CtlLibraryLong"
		Me.CtlLibraryLong.Size = New System.Drawing.Size(96, 23)
		Me.CtlLibraryLong.TabIndex = 6
		Me.CtlLibraryLong.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		'
		'lblLongCondition
		'
		Me.lblLongCondition.Location = New System.Drawing.Point(8, 20)
		Me.lblLongCondition.Name = "lblLongCondition"
		Me.lblLongCondition.Size = New System.Drawing.Size(43, 16)
		Me.lblLongCondition.TabIndex = 0
		Me.lblLongCondition.Text = "Long "
		'
		'txtLongCondition
		'
		Me.txtLongCondition.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.txtLongCondition.Location = New System.Drawing.Point(8, 36)
		Me.txtLongCondition.Multiline = True
		Me.txtLongCondition.Name = "txtLongCondition"
		Me.txtLongCondition.ReadOnly = True
		Me.txtLongCondition.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
		Me.txtLongCondition.Size = New System.Drawing.Size(388, 44)
		Me.txtLongCondition.TabIndex = 1
		'
		'cmdEditShort
		'
		Me.cmdEditShort.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdEditShort.Location = New System.Drawing.Point(196, 168)
		Me.cmdEditShort.Name = "cmdEditShort"
		Me.cmdEditShort.Size = New System.Drawing.Size(96, 23)
		Me.cmdEditShort.TabIndex = 5
		Me.cmdEditShort.Text = "Formula B&ulider"
		'
		'txtShortCondition
		'
		Me.txtShortCondition.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.txtShortCondition.Location = New System.Drawing.Point(8, 120)
		Me.txtShortCondition.Multiline = True
		Me.txtShortCondition.Name = "txtShortCondition"
		Me.txtShortCondition.ReadOnly = True
		Me.txtShortCondition.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
		Me.txtShortCondition.Size = New System.Drawing.Size(388, 44)
		Me.txtShortCondition.TabIndex = 4
		'
		'lblShortCondition
		'
		Me.lblShortCondition.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.lblShortCondition.Location = New System.Drawing.Point(8, 104)
		Me.lblShortCondition.Name = "lblShortCondition"
		Me.lblShortCondition.Size = New System.Drawing.Size(47, 16)
		Me.lblShortCondition.TabIndex = 3
		Me.lblShortCondition.Text = "Short "
		'
		'cmdEditLong
		'
		Me.cmdEditLong.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdEditLong.Location = New System.Drawing.Point(196, 88)
		Me.cmdEditLong.Name = "cmdEditLong"
		Me.cmdEditLong.Size = New System.Drawing.Size(96, 23)
		Me.cmdEditLong.TabIndex = 2
		Me.cmdEditLong.Text = "For&mula Builder"
		'
		'mnuPopup
		'
		Me.mnuPopup.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuAddFilter, Me.mnuDelFilter, Me.mnuRename})
		'
		'mnuAddFilter
		'
		Me.mnuAddFilter.Index = 0
		Me.mnuAddFilter.Text = "Add"
		'
		'mnuDelFilter
		'
		Me.mnuDelFilter.Index = 1
		Me.mnuDelFilter.Text = "Delete"
		'
		'mnuRename
		'
		Me.mnuRename.Index = 2
		Me.mnuRename.Text = "Rename"
		'
		'frmBlockFilter
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
		Me.ClientSize = New System.Drawing.Size(768, 428)
		Me.Controls.Add(Me.lblctlOptimization)
		Me.Controls.Add(Me.cmdAdd)
		Me.Controls.Add(Me.fraFilterConsensus)
		Me.Controls.Add(Me.fraParameters)
		Me.Controls.Add(Me.fraConfirmation)
		Me.Controls.Add(Me.cmdDelete)
		Me.Controls.Add(Me.chkOptimize)
		Me.Controls.Add(Me.chkEnable)
		Me.Controls.Add(Me.tdbFilters)
		Me.Controls.Add(Me.cmdCancel)
		Me.Controls.Add(Me.cmdOK)
		Me.Controls.Add(Me.fraConditions)
		Me.MinimumSize = New System.Drawing.Size(776, 455)
		Me.Name = "frmBlockFilter"
		Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
		Me.Text = "Filters"
		CType(Me.tdbFilters, System.ComponentModel.ISupportInitialize).EndInit()
		Me.fraConfirmation.ResumeLayout(False)
		Me.fraConfirmation.PerformLayout()
		Me.fraHigherTimeframes.ResumeLayout(False)
		Me.fraHigherTimeframes.PerformLayout()
		Me.fraParameters.ResumeLayout(False)
		CType(Me.tdbParameters, System.ComponentModel.ISupportInitialize).EndInit()
		Me.fraFilterConsensus.ResumeLayout(False)
		Me.fraFilterConsensus.PerformLayout()
		Me.fraConditions.ResumeLayout(False)
		Me.fraConditions.PerformLayout()
		Me.ResumeLayout(False)

	End Sub
#End Region
End Class
