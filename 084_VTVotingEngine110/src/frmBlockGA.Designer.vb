Partial Class frmBlockGA
#Region "Windows Form Designer generated code "
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

	Private components As System.ComponentModel.IContainer

	Friend WithEvents cmdCancel As System.Windows.Forms.Button
	Friend WithEvents cmdOK As System.Windows.Forms.Button
	Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
	Friend WithEvents fraSymbolFilter As System.Windows.Forms.GroupBox
	Friend WithEvents optSymbolFilterAll As System.Windows.Forms.RadioButton
	Friend WithEvents txtCommodityGroup As System.Windows.Forms.TextBox
	Friend WithEvents txtSymbolList As System.Windows.Forms.TextBox
	Friend WithEvents optSymbolFilterList As System.Windows.Forms.RadioButton
	Friend WithEvents optSymbolFilterCommodityGroup As System.Windows.Forms.RadioButton
	Friend WithEvents cmdEditSettings As System.Windows.Forms.Button
	Friend WithEvents lblInformationLong As System.Windows.Forms.Label
	Friend WithEvents lblInformationShort As System.Windows.Forms.Label
	Public WithEvents fraFitnessResults As System.Windows.Forms.GroupBox
	Public WithEvents txtLongs As System.Windows.Forms.TextBox
	Public WithEvents txtShorts As System.Windows.Forms.TextBox
	Public WithEvents lblShorts As System.Windows.Forms.Label
	Public WithEvents lblLongs As System.Windows.Forms.Label
	Friend WithEvents fraGAInfo As System.Windows.Forms.GroupBox
	Friend WithEvents txtRuleFilter As System.Windows.Forms.TextBox
	Friend WithEvents lblctlCurvePlot1 As System.Windows.Forms.Label
	Friend WithEvents lblctlAIEditor As System.Windows.Forms.Label
	Friend WithEvents cmdEditKBs As System.Windows.Forms.Button
	Friend WithEvents fraDynamic As System.Windows.Forms.GroupBox
	Friend WithEvents lstDate As System.Windows.Forms.ComboBox
	Friend WithEvents lblctlGAAccuracy As System.Windows.Forms.Label

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Me.cmdCancel = New System.Windows.Forms.Button()
		Me.cmdOK = New System.Windows.Forms.Button()
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
		Me.fraSymbolFilter = New System.Windows.Forms.GroupBox()
		Me.txtRuleFilter = New System.Windows.Forms.TextBox()
		Me.txtSymbolList = New System.Windows.Forms.TextBox()
		Me.txtCommodityGroup = New System.Windows.Forms.TextBox()
		Me.optSymbolFilterList = New System.Windows.Forms.RadioButton()
		Me.optSymbolFilterCommodityGroup = New System.Windows.Forms.RadioButton()
		Me.optSymbolFilterAll = New System.Windows.Forms.RadioButton()
		Me.fraGAInfo = New System.Windows.Forms.GroupBox()
		Me.lblctlAIEditor = New System.Windows.Forms.Label()
		Me.fraFitnessResults = New System.Windows.Forms.GroupBox()
		Me.lblctlCurvePlot1 = New System.Windows.Forms.Label()
		Me.txtLongs = New System.Windows.Forms.TextBox()
		Me.txtShorts = New System.Windows.Forms.TextBox()
		Me.lblShorts = New System.Windows.Forms.Label()
		Me.lblLongs = New System.Windows.Forms.Label()
		Me.lblInformationShort = New System.Windows.Forms.Label()
		Me.lblInformationLong = New System.Windows.Forms.Label()
		Me.lblctlGAAccuracy = New System.Windows.Forms.Label()
		Me.cmdEditSettings = New System.Windows.Forms.Button()
		Me.cmdEditKBs = New System.Windows.Forms.Button()
		Me.fraDynamic = New System.Windows.Forms.GroupBox()
		Me.lstDate = New System.Windows.Forms.ComboBox()
		Me.fraSymbolFilter.SuspendLayout
		Me.fraGAInfo.SuspendLayout
		Me.fraFitnessResults.SuspendLayout
		Me.fraDynamic.SuspendLayout
		Me.SuspendLayout
		'
		'cmdCancel
		'
		Me.cmdCancel.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right
		Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.cmdCancel.Location = New System.Drawing.Point(744, 611)
		Me.cmdCancel.Name = "cmdCancel"
		Me.cmdCancel.Size = New System.Drawing.Size(64, 24)
		Me.cmdCancel.TabIndex = 6
		Me.cmdCancel.Text = "&Cancel"
		'
		'cmdOK
		'
		Me.cmdOK.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right
		Me.cmdOK.Location = New System.Drawing.Point(816, 611)
		Me.cmdOK.Name = "cmdOK"
		Me.cmdOK.Size = New System.Drawing.Size(64, 24)
		Me.cmdOK.TabIndex = 7
		Me.cmdOK.Text = "&OK"
		'
		'fraSymbolFilter
		'
		Me.fraSymbolFilter.Controls.Add(Me.txtRuleFilter)
		Me.fraSymbolFilter.Controls.Add(Me.txtSymbolList)
		Me.fraSymbolFilter.Controls.Add(Me.txtCommodityGroup)
		Me.fraSymbolFilter.Controls.Add(Me.optSymbolFilterList)
		Me.fraSymbolFilter.Controls.Add(Me.optSymbolFilterCommodityGroup)
		Me.fraSymbolFilter.Controls.Add(Me.optSymbolFilterAll)
		Me.fraSymbolFilter.Location = New System.Drawing.Point(5, 8)
		Me.fraSymbolFilter.Name = "fraSymbolFilter"
		Me.fraSymbolFilter.Size = New System.Drawing.Size(200, 187)
		Me.fraSymbolFilter.TabIndex = 0
		Me.fraSymbolFilter.TabStop = false
		Me.fraSymbolFilter.Text = "Generate Signals for:"
		'
		'txtRuleFilter
		'
		Me.txtRuleFilter.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
		Me.txtRuleFilter.Location = New System.Drawing.Point(8, 159)
		Me.txtRuleFilter.MaxLength = 6
		Me.txtRuleFilter.Name = "txtRuleFilter"
		Me.txtRuleFilter.Size = New System.Drawing.Size(68, 20)
		Me.txtRuleFilter.TabIndex = 5
		Me.txtRuleFilter.Visible = false
		'
		'txtSymbolList
		'
		Me.txtSymbolList.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right,System.Windows.Forms.AnchorStyles)
		Me.txtSymbolList.Location = New System.Drawing.Point(128, 56)
		Me.txtSymbolList.Multiline = true
		Me.txtSymbolList.Name = "txtSymbolList"
		Me.txtSymbolList.ScrollBars = System.Windows.Forms.ScrollBars.Both
		Me.txtSymbolList.Size = New System.Drawing.Size(64, 123)
		Me.txtSymbolList.TabIndex = 4
		Me.txtSymbolList.WordWrap = false
		'
		'txtCommodityGroup
		'
		Me.txtCommodityGroup.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
		Me.txtCommodityGroup.Location = New System.Drawing.Point(128, 32)
		Me.txtCommodityGroup.Name = "txtCommodityGroup"
		Me.txtCommodityGroup.Size = New System.Drawing.Size(64, 20)
		Me.txtCommodityGroup.TabIndex = 2
		'
		'optSymbolFilterList
		'
		Me.optSymbolFilterList.Location = New System.Drawing.Point(8, 56)
		Me.optSymbolFilterList.Name = "optSymbolFilterList"
		Me.optSymbolFilterList.Size = New System.Drawing.Size(124, 16)
		Me.optSymbolFilterList.TabIndex = 3
		Me.optSymbolFilterList.Text = "Specific Symbols:"
		'
		'optSymbolFilterCommodityGroup
		'
		Me.optSymbolFilterCommodityGroup.Location = New System.Drawing.Point(8, 36)
		Me.optSymbolFilterCommodityGroup.Name = "optSymbolFilterCommodityGroup"
		Me.optSymbolFilterCommodityGroup.Size = New System.Drawing.Size(124, 16)
		Me.optSymbolFilterCommodityGroup.TabIndex = 1
		Me.optSymbolFilterCommodityGroup.Text = "Commodity Group:"
		'
		'optSymbolFilterAll
		'
		Me.optSymbolFilterAll.Location = New System.Drawing.Point(8, 16)
		Me.optSymbolFilterAll.Name = "optSymbolFilterAll"
		Me.optSymbolFilterAll.Size = New System.Drawing.Size(132, 16)
		Me.optSymbolFilterAll.TabIndex = 0
		Me.optSymbolFilterAll.Text = "All Symbols"
		'
		'fraGAInfo
		'
		Me.fraGAInfo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
		Me.fraGAInfo.Controls.Add(Me.lblctlAIEditor)
		Me.fraGAInfo.Controls.Add(Me.fraFitnessResults)
		Me.fraGAInfo.Controls.Add(Me.lblInformationShort)
		Me.fraGAInfo.Controls.Add(Me.lblInformationLong)
		Me.fraGAInfo.Location = New System.Drawing.Point(4, 244)
		Me.fraGAInfo.Name = "fraGAInfo"
		Me.fraGAInfo.Size = New System.Drawing.Size(871, 361)
		Me.fraGAInfo.TabIndex = 4
		Me.fraGAInfo.TabStop = false
		Me.fraGAInfo.Text = "GA Information"
		'
		'lblctlAIEditor
		'
		Me.lblctlAIEditor.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
		Me.lblctlAIEditor.Location = New System.Drawing.Point(8, 120)
		Me.lblctlAIEditor.Name = "lblctlAIEditor"
		Me.lblctlAIEditor.Size = New System.Drawing.Size(460, 232)
		Me.lblctlAIEditor.TabIndex = 58
		Me.lblctlAIEditor.Text = "lblctlAIEditor"
		Me.lblctlAIEditor.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		Me.lblctlAIEditor.Visible = false
		'
		'fraFitnessResults
		'
		Me.fraFitnessResults.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
		Me.fraFitnessResults.BackColor = System.Drawing.SystemColors.Control
		Me.fraFitnessResults.Controls.Add(Me.lblctlCurvePlot1)
		Me.fraFitnessResults.Controls.Add(Me.txtLongs)
		Me.fraFitnessResults.Controls.Add(Me.txtShorts)
		Me.fraFitnessResults.Controls.Add(Me.lblShorts)
		Me.fraFitnessResults.Controls.Add(Me.lblLongs)
		Me.fraFitnessResults.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
		Me.fraFitnessResults.ForeColor = System.Drawing.SystemColors.ControlText
		Me.fraFitnessResults.Location = New System.Drawing.Point(472, 116)
		Me.fraFitnessResults.Name = "fraFitnessResults"
		Me.fraFitnessResults.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.fraFitnessResults.Size = New System.Drawing.Size(388, 236)
		Me.fraFitnessResults.TabIndex = 56
		Me.fraFitnessResults.TabStop = false
		Me.fraFitnessResults.Text = "Fitness Results"
		'
		'lblctlCurvePlot1
		'
		Me.lblctlCurvePlot1.Location = New System.Drawing.Point(4, 16)
		Me.lblctlCurvePlot1.Name = "lblctlCurvePlot1"
		Me.lblctlCurvePlot1.Size = New System.Drawing.Size(380, 216)
		Me.lblctlCurvePlot1.TabIndex = 26
		Me.lblctlCurvePlot1.Text = "ctlCurvePlot1"
		Me.lblctlCurvePlot1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		Me.lblctlCurvePlot1.Visible = false
		'
		'txtLongs
		'
		Me.txtLongs.AcceptsReturn = true
		Me.txtLongs.BackColor = System.Drawing.SystemColors.Window
		Me.txtLongs.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtLongs.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
		Me.txtLongs.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtLongs.Location = New System.Drawing.Point(520, 56)
		Me.txtLongs.MaxLength = 0
		Me.txtLongs.Multiline = true
		Me.txtLongs.Name = "txtLongs"
		Me.txtLongs.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtLongs.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
		Me.txtLongs.Size = New System.Drawing.Size(160, 65)
		Me.txtLongs.TabIndex = 9
		'
		'txtShorts
		'
		Me.txtShorts.AcceptsReturn = true
		Me.txtShorts.BackColor = System.Drawing.SystemColors.Window
		Me.txtShorts.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtShorts.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
		Me.txtShorts.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtShorts.Location = New System.Drawing.Point(520, 144)
		Me.txtShorts.MaxLength = 0
		Me.txtShorts.Multiline = true
		Me.txtShorts.Name = "txtShorts"
		Me.txtShorts.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtShorts.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
		Me.txtShorts.Size = New System.Drawing.Size(168, 65)
		Me.txtShorts.TabIndex = 10
		'
		'lblShorts
		'
		Me.lblShorts.BackColor = System.Drawing.SystemColors.Control
		Me.lblShorts.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblShorts.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
		Me.lblShorts.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblShorts.Location = New System.Drawing.Point(520, 128)
		Me.lblShorts.Name = "lblShorts"
		Me.lblShorts.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblShorts.Size = New System.Drawing.Size(73, 17)
		Me.lblShorts.TabIndex = 24
		Me.lblShorts.Text = "Shorts"
		'
		'lblLongs
		'
		Me.lblLongs.BackColor = System.Drawing.SystemColors.Control
		Me.lblLongs.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblLongs.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
		Me.lblLongs.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblLongs.Location = New System.Drawing.Point(520, 40)
		Me.lblLongs.Name = "lblLongs"
		Me.lblLongs.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblLongs.Size = New System.Drawing.Size(73, 17)
		Me.lblLongs.TabIndex = 23
		Me.lblLongs.Text = "Longs"
		'
		'lblInformationShort
		'
		Me.lblInformationShort.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
		Me.lblInformationShort.Location = New System.Drawing.Point(384, 12)
		Me.lblInformationShort.Name = "lblInformationShort"
		Me.lblInformationShort.Size = New System.Drawing.Size(480, 104)
		Me.lblInformationShort.TabIndex = 55
		'
		'lblInformationLong
		'
		Me.lblInformationLong.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
		Me.lblInformationLong.Location = New System.Drawing.Point(8, 16)
		Me.lblInformationLong.Name = "lblInformationLong"
		Me.lblInformationLong.Size = New System.Drawing.Size(527, 100)
		Me.lblInformationLong.TabIndex = 54
		'
		'lblctlGAAccuracy
		'
		Me.lblctlGAAccuracy.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
		Me.lblctlGAAccuracy.Location = New System.Drawing.Point(211, 8)
		Me.lblctlGAAccuracy.Name = "lblctlGAAccuracy"
		Me.lblctlGAAccuracy.Size = New System.Drawing.Size(669, 248)
		Me.lblctlGAAccuracy.TabIndex = 59
		Me.lblctlGAAccuracy.Text = "lblctlGAAccuracy"
		Me.lblctlGAAccuracy.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		Me.lblctlGAAccuracy.Visible = false
		'
		'cmdEditSettings
		'
		Me.cmdEditSettings.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
		Me.cmdEditSettings.Location = New System.Drawing.Point(671, 612)
		Me.cmdEditSettings.Name = "cmdEditSettings"
		Me.cmdEditSettings.Size = New System.Drawing.Size(64, 24)
		Me.cmdEditSettings.TabIndex = 5
		Me.cmdEditSettings.Text = "&Settings"
		'
		'cmdEditKBs
		'
		Me.cmdEditKBs.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
		Me.cmdEditKBs.Location = New System.Drawing.Point(408, 612)
		Me.cmdEditKBs.Name = "cmdEditKBs"
		Me.cmdEditKBs.Size = New System.Drawing.Size(64, 24)
		Me.cmdEditKBs.TabIndex = 9
		Me.cmdEditKBs.Text = "&Edit KBs"
		Me.cmdEditKBs.Visible = false
		'
		'fraDynamic
		'
		Me.fraDynamic.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
		Me.fraDynamic.Controls.Add(Me.lstDate)
		Me.fraDynamic.Location = New System.Drawing.Point(5, 201)
		Me.fraDynamic.Name = "fraDynamic"
		Me.fraDynamic.Size = New System.Drawing.Size(200, 40)
		Me.fraDynamic.TabIndex = 60
		Me.fraDynamic.TabStop = false
		Me.fraDynamic.Text = "Data Collection End Date"
		'
		'lstDate
		'
		Me.lstDate.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
		Me.lstDate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.lstDate.Location = New System.Drawing.Point(6, 13)
		Me.lstDate.Name = "lstDate"
		Me.lstDate.Size = New System.Drawing.Size(188, 21)
		Me.lstDate.TabIndex = 0
		'
		'frmBlockGA
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(96!, 96!)
		Me.CancelButton = Me.cmdCancel
		Me.ClientSize = New System.Drawing.Size(885, 640)
		Me.Controls.Add(Me.fraDynamic)
		Me.Controls.Add(Me.cmdEditKBs)
		Me.Controls.Add(Me.cmdEditSettings)
		Me.Controls.Add(Me.fraGAInfo)
		Me.Controls.Add(Me.fraSymbolFilter)
		Me.Controls.Add(Me.cmdCancel)
		Me.Controls.Add(Me.cmdOK)
		Me.Controls.Add(Me.lblctlGAAccuracy)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.MaximizeBox = false
		Me.MinimizeBox = false
		Me.Name = "frmBlockGA"
		Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
		Me.Text = "Genetic Algorithm"
		Me.fraSymbolFilter.ResumeLayout(false)
		Me.fraSymbolFilter.PerformLayout
		Me.fraGAInfo.ResumeLayout(false)
		Me.fraFitnessResults.ResumeLayout(false)
		Me.fraFitnessResults.PerformLayout
		Me.fraDynamic.ResumeLayout(false)
		Me.ResumeLayout(false)
	End Sub
#End Region
End Class
