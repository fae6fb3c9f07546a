<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBlockRTTrading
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmBlockRTTrading))
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.fraConditions = New System.Windows.Forms.GroupBox()
        Me.lblTimeframeValue = New System.Windows.Forms.Label()
        Me.lblTrendValue = New System.Windows.Forms.Label()
        Me.lblQualityValue = New System.Windows.Forms.Label()
        Me.cmdRestoreDefaults = New System.Windows.Forms.Button()
        Me.lblTimeframe = New System.Windows.Forms.Label()
        Me.cmbTimeframe = New System.Windows.Forms.ComboBox()
        Me.lblLessAccurate = New System.Windows.Forms.Label()
        Me.lblLessSignals = New System.Windows.Forms.Label()
        Me.lblLongTermHTC = New System.Windows.Forms.Label()
        Me.lblLongTermTrend = New System.Windows.Forms.Label()
        Me.lblShortTemrHTC = New System.Windows.Forms.Label()
        Me.lblShortTrendTrend = New System.Windows.Forms.Label()
        Me.picLongTermHTC = New System.Windows.Forms.PictureBox()
        Me.picLongTermTrend = New System.Windows.Forms.PictureBox()
        Me.tbTimeframe = New System.Windows.Forms.TrackBar()
        Me.tbTrend = New System.Windows.Forms.TrackBar()
        Me.picShortTermHTC = New System.Windows.Forms.PictureBox()
        Me.picShortTermTrend = New System.Windows.Forms.PictureBox()
        Me.lblmoreAccurate = New System.Windows.Forms.Label()
        Me.chkHTTrednConfirmation = New System.Windows.Forms.CheckBox()
        Me.lblMoreSignals = New System.Windows.Forms.Label()
        Me.tbQuality = New System.Windows.Forms.TrackBar()
        Me.chkTrendConfirmation = New System.Windows.Forms.CheckBox()
        Me.chkSignalQuality = New System.Windows.Forms.CheckBox()
        Me.lblEndMinute = New System.Windows.Forms.Label()
        Me.lblEndHour = New System.Windows.Forms.Label()
        Me.txtEndMinute = New System.Windows.Forms.TextBox()
        Me.txtEndHour = New System.Windows.Forms.TextBox()
        Me.lblStartMinute = New System.Windows.Forms.Label()
        Me.lblStartHour = New System.Windows.Forms.Label()
        Me.txtStartMinute = New System.Windows.Forms.TextBox()
        Me.txtStartHour = New System.Windows.Forms.TextBox()
        Me.chkTimeControls = New System.Windows.Forms.CheckBox()
        Me.lblBefore = New System.Windows.Forms.Label()
        Me.lblAfter = New System.Windows.Forms.Label()
        Me.mnuNamedFormulas = New System.Windows.Forms.ContextMenu()
        Me.mnuPopup = New System.Windows.Forms.ContextMenu()
        Me.mnuAddFilter = New System.Windows.Forms.MenuItem()
        Me.mnuDelFilter = New System.Windows.Forms.MenuItem()
        Me.mnuRename = New System.Windows.Forms.MenuItem()
        Me.fraConditions.SuspendLayout()
        CType(Me.picLongTermHTC, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picLongTermTrend, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tbTimeframe, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tbTrend, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picShortTermHTC, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picShortTermTrend, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tbQuality, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(231, 390)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(64, 25)
        Me.cmdCancel.TabIndex = 10
        Me.cmdCancel.Text = "&Cancel"
        Me.ToolTip1.SetToolTip(Me.cmdCancel, "Cancel any changes made")
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.Location = New System.Drawing.Point(304, 390)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(64, 25)
        Me.cmdOK.TabIndex = 11
        Me.cmdOK.Text = "&OK"
        Me.ToolTip1.SetToolTip(Me.cmdOK, "Accept the changes")
        '
        'fraConditions
        '
        Me.fraConditions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraConditions.Controls.Add(Me.lblTimeframeValue)
        Me.fraConditions.Controls.Add(Me.lblTrendValue)
        Me.fraConditions.Controls.Add(Me.lblQualityValue)
        Me.fraConditions.Controls.Add(Me.cmdRestoreDefaults)
        Me.fraConditions.Controls.Add(Me.lblTimeframe)
        Me.fraConditions.Controls.Add(Me.cmbTimeframe)
        Me.fraConditions.Controls.Add(Me.lblLessAccurate)
        Me.fraConditions.Controls.Add(Me.lblLessSignals)
        Me.fraConditions.Controls.Add(Me.lblLongTermHTC)
        Me.fraConditions.Controls.Add(Me.lblLongTermTrend)
        Me.fraConditions.Controls.Add(Me.lblShortTemrHTC)
        Me.fraConditions.Controls.Add(Me.lblShortTrendTrend)
        Me.fraConditions.Controls.Add(Me.picLongTermHTC)
        Me.fraConditions.Controls.Add(Me.picLongTermTrend)
        Me.fraConditions.Controls.Add(Me.tbTimeframe)
        Me.fraConditions.Controls.Add(Me.tbTrend)
        Me.fraConditions.Controls.Add(Me.picShortTermHTC)
        Me.fraConditions.Controls.Add(Me.picShortTermTrend)
        Me.fraConditions.Controls.Add(Me.lblmoreAccurate)
        Me.fraConditions.Controls.Add(Me.chkHTTrednConfirmation)
        Me.fraConditions.Controls.Add(Me.lblMoreSignals)
        Me.fraConditions.Controls.Add(Me.tbQuality)
        Me.fraConditions.Controls.Add(Me.chkTrendConfirmation)
        Me.fraConditions.Controls.Add(Me.chkSignalQuality)
        Me.fraConditions.Controls.Add(Me.lblEndMinute)
        Me.fraConditions.Controls.Add(Me.lblEndHour)
        Me.fraConditions.Controls.Add(Me.txtEndMinute)
        Me.fraConditions.Controls.Add(Me.txtEndHour)
        Me.fraConditions.Controls.Add(Me.lblStartMinute)
        Me.fraConditions.Controls.Add(Me.lblStartHour)
        Me.fraConditions.Controls.Add(Me.txtStartMinute)
        Me.fraConditions.Controls.Add(Me.txtStartHour)
        Me.fraConditions.Controls.Add(Me.chkTimeControls)
        Me.fraConditions.Controls.Add(Me.lblBefore)
        Me.fraConditions.Controls.Add(Me.lblAfter)
        Me.fraConditions.Location = New System.Drawing.Point(2, 4)
        Me.fraConditions.Name = "fraConditions"
        Me.fraConditions.Size = New System.Drawing.Size(369, 380)
        Me.fraConditions.TabIndex = 5
        Me.fraConditions.TabStop = False
        Me.fraConditions.Text = "Conditions"
        '
        'lblTimeframeValue
        '
        Me.lblTimeframeValue.AutoSize = True
        Me.lblTimeframeValue.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.lblTimeframeValue.ForeColor = System.Drawing.SystemColors.Info
        Me.lblTimeframeValue.Location = New System.Drawing.Point(234, 323)
        Me.lblTimeframeValue.Name = "lblTimeframeValue"
        Me.lblTimeframeValue.Size = New System.Drawing.Size(13, 13)
        Me.lblTimeframeValue.TabIndex = 81
        Me.lblTimeframeValue.Text = "5"
        Me.lblTimeframeValue.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblTrendValue
        '
        Me.lblTrendValue.AutoSize = True
        Me.lblTrendValue.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.lblTrendValue.ForeColor = System.Drawing.SystemColors.Info
        Me.lblTrendValue.Location = New System.Drawing.Point(233, 216)
        Me.lblTrendValue.Name = "lblTrendValue"
        Me.lblTrendValue.Size = New System.Drawing.Size(13, 13)
        Me.lblTrendValue.TabIndex = 80
        Me.lblTrendValue.Text = "5"
        Me.lblTrendValue.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblQualityValue
        '
        Me.lblQualityValue.AutoSize = True
        Me.lblQualityValue.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.lblQualityValue.ForeColor = System.Drawing.SystemColors.Info
        Me.lblQualityValue.Location = New System.Drawing.Point(235, 138)
        Me.lblQualityValue.Name = "lblQualityValue"
        Me.lblQualityValue.Size = New System.Drawing.Size(13, 13)
        Me.lblQualityValue.TabIndex = 79
        Me.lblQualityValue.Text = "5"
        Me.lblQualityValue.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'cmdRestoreDefaults
        '
        Me.cmdRestoreDefaults.Location = New System.Drawing.Point(265, 349)
        Me.cmdRestoreDefaults.Name = "cmdRestoreDefaults"
        Me.cmdRestoreDefaults.Size = New System.Drawing.Size(96, 25)
        Me.cmdRestoreDefaults.TabIndex = 49
        Me.cmdRestoreDefaults.Text = "Restore Defaults"
        Me.cmdRestoreDefaults.UseVisualStyleBackColor = True
        '
        'lblTimeframe
        '
        Me.lblTimeframe.AutoSize = True
        Me.lblTimeframe.Location = New System.Drawing.Point(32, 268)
        Me.lblTimeframe.Name = "lblTimeframe"
        Me.lblTimeframe.Size = New System.Drawing.Size(59, 13)
        Me.lblTimeframe.TabIndex = 78
        Me.lblTimeframe.Text = "Timeframe:"
        '
        'cmbTimeframe
        '
        Me.cmbTimeframe.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmbTimeframe.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTimeframe.FormattingEnabled = True
        Me.cmbTimeframe.Items.AddRange(New Object() {"Current + 1", "Current + 2", "Current + 3"})
        Me.cmbTimeframe.Location = New System.Drawing.Point(100, 265)
        Me.cmbTimeframe.Name = "cmbTimeframe"
        Me.cmbTimeframe.Size = New System.Drawing.Size(78, 21)
        Me.cmbTimeframe.TabIndex = 77
        '
        'lblLessAccurate
        '
        Me.lblLessAccurate.AutoSize = True
        Me.lblLessAccurate.Location = New System.Drawing.Point(32, 129)
        Me.lblLessAccurate.Name = "lblLessAccurate"
        Me.lblLessAccurate.Size = New System.Drawing.Size(75, 13)
        Me.lblLessAccurate.TabIndex = 76
        Me.lblLessAccurate.Text = "Less Accurate"
        '
        'lblLessSignals
        '
        Me.lblLessSignals.AutoSize = True
        Me.lblLessSignals.Location = New System.Drawing.Point(283, 114)
        Me.lblLessSignals.Name = "lblLessSignals"
        Me.lblLessSignals.Size = New System.Drawing.Size(66, 13)
        Me.lblLessSignals.TabIndex = 75
        Me.lblLessSignals.Text = "Less Signals"
        '
        'lblLongTermHTC
        '
        Me.lblLongTermHTC.AutoSize = True
        Me.lblLongTermHTC.Location = New System.Drawing.Point(273, 330)
        Me.lblLongTermHTC.Name = "lblLongTermHTC"
        Me.lblLongTermHTC.Size = New System.Drawing.Size(58, 13)
        Me.lblLongTermHTC.TabIndex = 74
        Me.lblLongTermHTC.Text = "Long Term"
        '
        'lblLongTermTrend
        '
        Me.lblLongTermTrend.AutoSize = True
        Me.lblLongTermTrend.Location = New System.Drawing.Point(272, 217)
        Me.lblLongTermTrend.Name = "lblLongTermTrend"
        Me.lblLongTermTrend.Size = New System.Drawing.Size(58, 13)
        Me.lblLongTermTrend.TabIndex = 73
        Me.lblLongTermTrend.Text = "Long Term"
        '
        'lblShortTemrHTC
        '
        Me.lblShortTemrHTC.AutoSize = True
        Me.lblShortTemrHTC.Location = New System.Drawing.Point(56, 328)
        Me.lblShortTemrHTC.Name = "lblShortTemrHTC"
        Me.lblShortTemrHTC.Size = New System.Drawing.Size(59, 13)
        Me.lblShortTemrHTC.TabIndex = 72
        Me.lblShortTemrHTC.Text = "Short Term"
        '
        'lblShortTrendTrend
        '
        Me.lblShortTrendTrend.AutoSize = True
        Me.lblShortTrendTrend.Location = New System.Drawing.Point(55, 215)
        Me.lblShortTrendTrend.Name = "lblShortTrendTrend"
        Me.lblShortTrendTrend.Size = New System.Drawing.Size(59, 13)
        Me.lblShortTrendTrend.TabIndex = 71
        Me.lblShortTrendTrend.Text = "Short Term"
        '
        'picLongTermHTC
        '
        Me.picLongTermHTC.Image = CType(resources.GetObject("picLongTermHTC.Image"), System.Drawing.Image)
        Me.picLongTermHTC.Location = New System.Drawing.Point(283, 293)
        Me.picLongTermHTC.Name = "picLongTermHTC"
        Me.picLongTermHTC.Size = New System.Drawing.Size(38, 38)
        Me.picLongTermHTC.TabIndex = 68
        Me.picLongTermHTC.TabStop = False
        '
        'picLongTermTrend
        '
        Me.picLongTermTrend.Image = CType(resources.GetObject("picLongTermTrend.Image"), System.Drawing.Image)
        Me.picLongTermTrend.Location = New System.Drawing.Point(281, 181)
        Me.picLongTermTrend.Name = "picLongTermTrend"
        Me.picLongTermTrend.Size = New System.Drawing.Size(38, 38)
        Me.picLongTermTrend.TabIndex = 67
        Me.picLongTermTrend.TabStop = False
        '
        'tbTimeframe
        '
        Me.tbTimeframe.Location = New System.Drawing.Point(99, 299)
        Me.tbTimeframe.Maximum = 100
        Me.tbTimeframe.Name = "tbTimeframe"
        Me.tbTimeframe.Size = New System.Drawing.Size(188, 42)
        Me.tbTimeframe.TabIndex = 70
        Me.tbTimeframe.TickFrequency = 10
        Me.tbTimeframe.Value = 50
        '
        'tbTrend
        '
        Me.tbTrend.Location = New System.Drawing.Point(98, 192)
        Me.tbTrend.Maximum = 100
        Me.tbTrend.Name = "tbTrend"
        Me.tbTrend.Size = New System.Drawing.Size(188, 42)
        Me.tbTrend.TabIndex = 69
        Me.tbTrend.TickFrequency = 10
        Me.tbTrend.Value = 50
        '
        'picShortTermHTC
        '
        Me.picShortTermHTC.Image = CType(resources.GetObject("picShortTermHTC.Image"), System.Drawing.Image)
        Me.picShortTermHTC.Location = New System.Drawing.Point(62, 294)
        Me.picShortTermHTC.Name = "picShortTermHTC"
        Me.picShortTermHTC.Size = New System.Drawing.Size(38, 38)
        Me.picShortTermHTC.TabIndex = 66
        Me.picShortTermHTC.TabStop = False
        '
        'picShortTermTrend
        '
        Me.picShortTermTrend.Image = CType(resources.GetObject("picShortTermTrend.Image"), System.Drawing.Image)
        Me.picShortTermTrend.Location = New System.Drawing.Point(62, 182)
        Me.picShortTermTrend.Name = "picShortTermTrend"
        Me.picShortTermTrend.Size = New System.Drawing.Size(38, 38)
        Me.picShortTermTrend.TabIndex = 65
        Me.picShortTermTrend.TabStop = False
        '
        'lblmoreAccurate
        '
        Me.lblmoreAccurate.AutoSize = True
        Me.lblmoreAccurate.Location = New System.Drawing.Point(283, 130)
        Me.lblmoreAccurate.Name = "lblmoreAccurate"
        Me.lblmoreAccurate.Size = New System.Drawing.Size(77, 13)
        Me.lblmoreAccurate.TabIndex = 62
        Me.lblmoreAccurate.Text = "More Accurate"
        '
        'chkHTTrednConfirmation
        '
        Me.chkHTTrednConfirmation.AutoSize = True
        Me.chkHTTrednConfirmation.Location = New System.Drawing.Point(8, 242)
        Me.chkHTTrednConfirmation.Name = "chkHTTrednConfirmation"
        Me.chkHTTrednConfirmation.Size = New System.Drawing.Size(204, 17)
        Me.chkHTTrednConfirmation.TabIndex = 46
        Me.chkHTTrednConfirmation.Text = "Higher Timeframe Trend Confirmation:"
        Me.chkHTTrednConfirmation.UseVisualStyleBackColor = True
        '
        'lblMoreSignals
        '
        Me.lblMoreSignals.AutoSize = True
        Me.lblMoreSignals.Location = New System.Drawing.Point(32, 113)
        Me.lblMoreSignals.Name = "lblMoreSignals"
        Me.lblMoreSignals.Size = New System.Drawing.Size(68, 13)
        Me.lblMoreSignals.TabIndex = 61
        Me.lblMoreSignals.Text = "More Signals"
        '
        'tbQuality
        '
        Me.tbQuality.Location = New System.Drawing.Point(100, 116)
        Me.tbQuality.Maximum = 100
        Me.tbQuality.Name = "tbQuality"
        Me.tbQuality.Size = New System.Drawing.Size(188, 42)
        Me.tbQuality.TabIndex = 64
        Me.tbQuality.TickFrequency = 10
        Me.tbQuality.Value = 50
        '
        'chkTrendConfirmation
        '
        Me.chkTrendConfirmation.AutoSize = True
        Me.chkTrendConfirmation.Location = New System.Drawing.Point(8, 159)
        Me.chkTrendConfirmation.Name = "chkTrendConfirmation"
        Me.chkTrendConfirmation.Size = New System.Drawing.Size(115, 17)
        Me.chkTrendConfirmation.TabIndex = 45
        Me.chkTrendConfirmation.Text = "Trend Confirmation"
        Me.chkTrendConfirmation.UseVisualStyleBackColor = True
        '
        'chkSignalQuality
        '
        Me.chkSignalQuality.AutoSize = True
        Me.chkSignalQuality.Location = New System.Drawing.Point(8, 85)
        Me.chkSignalQuality.Name = "chkSignalQuality"
        Me.chkSignalQuality.Size = New System.Drawing.Size(90, 17)
        Me.chkSignalQuality.TabIndex = 63
        Me.chkSignalQuality.Text = "Signal Quality"
        Me.chkSignalQuality.UseVisualStyleBackColor = True
        '
        'lblEndMinute
        '
        Me.lblEndMinute.AutoSize = True
        Me.lblEndMinute.Location = New System.Drawing.Point(232, 61)
        Me.lblEndMinute.Name = "lblEndMinute"
        Me.lblEndMinute.Size = New System.Drawing.Size(44, 13)
        Me.lblEndMinute.TabIndex = 60
        Me.lblEndMinute.Text = "Minutes"
        '
        'lblEndHour
        '
        Me.lblEndHour.AutoSize = True
        Me.lblEndHour.Location = New System.Drawing.Point(158, 60)
        Me.lblEndHour.Name = "lblEndHour"
        Me.lblEndHour.Size = New System.Drawing.Size(35, 13)
        Me.lblEndHour.TabIndex = 59
        Me.lblEndHour.Text = "Hours"
        '
        'txtEndMinute
        '
        Me.txtEndMinute.Location = New System.Drawing.Point(202, 56)
        Me.txtEndMinute.Name = "txtEndMinute"
        Me.txtEndMinute.Size = New System.Drawing.Size(28, 20)
        Me.txtEndMinute.TabIndex = 58
        '
        'txtEndHour
        '
        Me.txtEndHour.Location = New System.Drawing.Point(130, 56)
        Me.txtEndHour.Name = "txtEndHour"
        Me.txtEndHour.Size = New System.Drawing.Size(28, 20)
        Me.txtEndHour.TabIndex = 57
        '
        'lblStartMinute
        '
        Me.lblStartMinute.AutoSize = True
        Me.lblStartMinute.Location = New System.Drawing.Point(232, 38)
        Me.lblStartMinute.Name = "lblStartMinute"
        Me.lblStartMinute.Size = New System.Drawing.Size(44, 13)
        Me.lblStartMinute.TabIndex = 56
        Me.lblStartMinute.Text = "Minutes"
        '
        'lblStartHour
        '
        Me.lblStartHour.AutoSize = True
        Me.lblStartHour.Location = New System.Drawing.Point(158, 37)
        Me.lblStartHour.Name = "lblStartHour"
        Me.lblStartHour.Size = New System.Drawing.Size(35, 13)
        Me.lblStartHour.TabIndex = 55
        Me.lblStartHour.Text = "Hours"
        '
        'txtStartMinute
        '
        Me.txtStartMinute.Location = New System.Drawing.Point(201, 33)
        Me.txtStartMinute.Name = "txtStartMinute"
        Me.txtStartMinute.Size = New System.Drawing.Size(28, 20)
        Me.txtStartMinute.TabIndex = 54
        '
        'txtStartHour
        '
        Me.txtStartHour.Location = New System.Drawing.Point(130, 33)
        Me.txtStartHour.Name = "txtStartHour"
        Me.txtStartHour.Size = New System.Drawing.Size(28, 20)
        Me.txtStartHour.TabIndex = 53
        '
        'chkTimeControls
        '
        Me.chkTimeControls.AutoSize = True
        Me.chkTimeControls.Location = New System.Drawing.Point(8, 17)
        Me.chkTimeControls.Name = "chkTimeControls"
        Me.chkTimeControls.Size = New System.Drawing.Size(90, 17)
        Me.chkTimeControls.TabIndex = 52
        Me.chkTimeControls.Text = "Time Controls"
        Me.chkTimeControls.UseVisualStyleBackColor = True
        '
        'lblBefore
        '
        Me.lblBefore.AutoSize = True
        Me.lblBefore.Location = New System.Drawing.Point(19, 58)
        Me.lblBefore.Name = "lblBefore"
        Me.lblBefore.Size = New System.Drawing.Size(110, 13)
        Me.lblBefore.TabIndex = 51
        Me.lblBefore.Text = "Before Session Close:"
        '
        'lblAfter
        '
        Me.lblAfter.AutoSize = True
        Me.lblAfter.Location = New System.Drawing.Point(19, 37)
        Me.lblAfter.Name = "lblAfter"
        Me.lblAfter.Size = New System.Drawing.Size(101, 13)
        Me.lblAfter.TabIndex = 50
        Me.lblAfter.Text = "After Session Open:"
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
        'frmBlockRTTrading
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.ClientSize = New System.Drawing.Size(382, 426)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.fraConditions)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(390, 458)
        Me.MinimumSize = New System.Drawing.Size(390, 458)
        Me.Name = "frmBlockRTTrading"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "RT Trading"
        Me.fraConditions.ResumeLayout(False)
        Me.fraConditions.PerformLayout()
        CType(Me.picLongTermHTC, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picLongTermTrend, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tbTimeframe, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tbTrend, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picShortTermHTC, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picShortTermTrend, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tbQuality, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents fraConditions As System.Windows.Forms.GroupBox
    Friend WithEvents mnuPopup As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuNamedFormulas As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuAddFilter As System.Windows.Forms.MenuItem
    Friend WithEvents mnuDelFilter As System.Windows.Forms.MenuItem
    Friend WithEvents lblTimeframeValue As System.Windows.Forms.Label
    Friend WithEvents lblTrendValue As System.Windows.Forms.Label
    Friend WithEvents lblQualityValue As System.Windows.Forms.Label
    Friend WithEvents cmdRestoreDefaults As System.Windows.Forms.Button
    Friend WithEvents lblTimeframe As System.Windows.Forms.Label
    Friend WithEvents cmbTimeframe As System.Windows.Forms.ComboBox
    Friend WithEvents lblLessAccurate As System.Windows.Forms.Label
    Friend WithEvents lblLessSignals As System.Windows.Forms.Label
    Friend WithEvents lblLongTermHTC As System.Windows.Forms.Label
    Friend WithEvents lblLongTermTrend As System.Windows.Forms.Label
    Friend WithEvents lblShortTemrHTC As System.Windows.Forms.Label
    Friend WithEvents lblShortTrendTrend As System.Windows.Forms.Label
    Friend WithEvents picLongTermHTC As System.Windows.Forms.PictureBox
    Friend WithEvents picLongTermTrend As System.Windows.Forms.PictureBox
    Friend WithEvents tbTimeframe As System.Windows.Forms.TrackBar
    Friend WithEvents tbTrend As System.Windows.Forms.TrackBar
    Friend WithEvents picShortTermHTC As System.Windows.Forms.PictureBox
    Friend WithEvents picShortTermTrend As System.Windows.Forms.PictureBox
    Friend WithEvents lblmoreAccurate As System.Windows.Forms.Label
    Friend WithEvents chkHTTrednConfirmation As System.Windows.Forms.CheckBox
    Friend WithEvents lblMoreSignals As System.Windows.Forms.Label
    Friend WithEvents tbQuality As System.Windows.Forms.TrackBar
    Friend WithEvents chkTrendConfirmation As System.Windows.Forms.CheckBox
    Friend WithEvents chkSignalQuality As System.Windows.Forms.CheckBox
    Friend WithEvents lblEndMinute As System.Windows.Forms.Label
    Friend WithEvents lblEndHour As System.Windows.Forms.Label
    Friend WithEvents txtEndMinute As System.Windows.Forms.TextBox
    Friend WithEvents txtEndHour As System.Windows.Forms.TextBox
    Friend WithEvents lblStartMinute As System.Windows.Forms.Label
    Friend WithEvents lblStartHour As System.Windows.Forms.Label
    Friend WithEvents txtStartMinute As System.Windows.Forms.TextBox
    Friend WithEvents txtStartHour As System.Windows.Forms.TextBox
    Friend WithEvents chkTimeControls As System.Windows.Forms.CheckBox
    Friend WithEvents lblBefore As System.Windows.Forms.Label
    Friend WithEvents lblAfter As System.Windows.Forms.Label
    Friend WithEvents mnuRename As System.Windows.Forms.MenuItem
End Class
