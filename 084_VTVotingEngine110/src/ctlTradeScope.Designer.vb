Partial Class ctlTradeScope
    Inherits ZenveLor.ctlBase

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.fraSettings = New System.Windows.Forms.GroupBox
        Me.optCurrentPrice = New System.Windows.Forms.RadioButton
        Me.cmdBins = New System.Windows.Forms.Button
        Me.txtPeriods = New System.Windows.Forms.TextBox
        Me.lblPeriods = New System.Windows.Forms.Label
        Me.cmbUnit = New System.Windows.Forms.ComboBox
        Me.lblUnit = New System.Windows.Forms.Label
        Me.optPriorClose = New System.Windows.Forms.RadioButton
        Me.optOpen = New System.Windows.Forms.RadioButton
        Me.lblDays = New System.Windows.Forms.Label
        Me.txtOutlook = New System.Windows.Forms.TextBox
        Me.lblOutlook = New System.Windows.Forms.Label
        Me.fraVariables = New System.Windows.Forms.GroupBox
        Me.cmdVariableBins = New System.Windows.Forms.Button
        Me.lblctlAIEditor = New System.Windows.Forms.Label
        Me.fraTradeScopeSource = New System.Windows.Forms.GroupBox
        Me.cmbTemplates = New System.Windows.Forms.ComboBox
        Me.lblTemplateBase = New System.Windows.Forms.Label
        Me.fraSettings.SuspendLayout()
        Me.fraVariables.SuspendLayout()
        Me.fraTradeScopeSource.SuspendLayout()
        Me.SuspendLayout()
        '
        'fraSettings
        '
        Me.fraSettings.Controls.Add(Me.optCurrentPrice)
        Me.fraSettings.Controls.Add(Me.cmdBins)
        Me.fraSettings.Controls.Add(Me.txtPeriods)
        Me.fraSettings.Controls.Add(Me.lblPeriods)
        Me.fraSettings.Controls.Add(Me.cmbUnit)
        Me.fraSettings.Controls.Add(Me.lblUnit)
        Me.fraSettings.Controls.Add(Me.optPriorClose)
        Me.fraSettings.Controls.Add(Me.optOpen)
        Me.fraSettings.Controls.Add(Me.lblDays)
        Me.fraSettings.Controls.Add(Me.txtOutlook)
        Me.fraSettings.Controls.Add(Me.lblOutlook)
        Me.fraSettings.Location = New System.Drawing.Point(3, 191)
        Me.fraSettings.Name = "fraSettings"
        Me.fraSettings.Size = New System.Drawing.Size(428, 85)
        Me.fraSettings.TabIndex = 62
        Me.fraSettings.TabStop = False
        Me.fraSettings.Text = "Settings"
        '
        'optCurrentPrice
        '
        Me.optCurrentPrice.Location = New System.Drawing.Point(333, 26)
        Me.optCurrentPrice.Name = "optCurrentPrice"
        Me.optCurrentPrice.Size = New System.Drawing.Size(93, 18)
        Me.optCurrentPrice.TabIndex = 43
        Me.optCurrentPrice.Text = "Current Price"
        '
        'cmdBins
        '
        Me.cmdBins.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdBins.Location = New System.Drawing.Point(331, 53)
        Me.cmdBins.Name = "cmdBins"
        Me.cmdBins.Size = New System.Drawing.Size(90, 24)
        Me.cmdBins.TabIndex = 42
        Me.cmdBins.Text = "Segmentation"
        '
        'txtPeriods
        '
        Me.txtPeriods.AcceptsReturn = True
        Me.txtPeriods.BackColor = System.Drawing.SystemColors.Window
        Me.txtPeriods.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtPeriods.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPeriods.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtPeriods.Location = New System.Drawing.Point(189, 58)
        Me.txtPeriods.MaxLength = 6
        Me.txtPeriods.Name = "txtPeriods"
        Me.txtPeriods.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtPeriods.Size = New System.Drawing.Size(50, 20)
        Me.txtPeriods.TabIndex = 40
        Me.txtPeriods.Text = "5"
        Me.txtPeriods.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblPeriods
        '
        Me.lblPeriods.BackColor = System.Drawing.SystemColors.Control
        Me.lblPeriods.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblPeriods.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPeriods.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblPeriods.Location = New System.Drawing.Point(126, 59)
        Me.lblPeriods.Name = "lblPeriods"
        Me.lblPeriods.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblPeriods.Size = New System.Drawing.Size(57, 18)
        Me.lblPeriods.TabIndex = 41
        Me.lblPeriods.Text = "Periods:"
        '
        'cmbUnit
        '
        Me.cmbUnit.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbUnit.ItemHeight = 13
        Me.cmbUnit.Location = New System.Drawing.Point(60, 58)
        Me.cmbUnit.Name = "cmbUnit"
        Me.cmbUnit.Size = New System.Drawing.Size(60, 21)
        Me.cmbUnit.TabIndex = 39
        '
        'lblUnit
        '
        Me.lblUnit.BackColor = System.Drawing.SystemColors.Control
        Me.lblUnit.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblUnit.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUnit.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblUnit.Location = New System.Drawing.Point(7, 59)
        Me.lblUnit.Name = "lblUnit"
        Me.lblUnit.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblUnit.Size = New System.Drawing.Size(47, 18)
        Me.lblUnit.TabIndex = 38
        Me.lblUnit.Text = "Unit:"
        '
        'optPriorClose
        '
        Me.optPriorClose.Checked = True
        Me.optPriorClose.Location = New System.Drawing.Point(186, 26)
        Me.optPriorClose.Name = "optPriorClose"
        Me.optPriorClose.Size = New System.Drawing.Size(86, 18)
        Me.optPriorClose.TabIndex = 36
        Me.optPriorClose.TabStop = True
        Me.optPriorClose.Text = "Prior Close"
        '
        'optOpen
        '
        Me.optOpen.Location = New System.Drawing.Point(273, 26)
        Me.optOpen.Name = "optOpen"
        Me.optOpen.Size = New System.Drawing.Size(53, 18)
        Me.optOpen.TabIndex = 37
        Me.optOpen.Text = "Open"
        '
        'lblDays
        '
        Me.lblDays.BackColor = System.Drawing.SystemColors.Control
        Me.lblDays.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblDays.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDays.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblDays.Location = New System.Drawing.Point(126, 27)
        Me.lblDays.Name = "lblDays"
        Me.lblDays.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblDays.Size = New System.Drawing.Size(63, 18)
        Me.lblDays.TabIndex = 9
        Me.lblDays.Text = "Days from"
        '
        'txtOutlook
        '
        Me.txtOutlook.AcceptsReturn = True
        Me.txtOutlook.BackColor = System.Drawing.SystemColors.Window
        Me.txtOutlook.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtOutlook.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtOutlook.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtOutlook.Location = New System.Drawing.Point(60, 25)
        Me.txtOutlook.MaxLength = 6
        Me.txtOutlook.Name = "txtOutlook"
        Me.txtOutlook.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtOutlook.Size = New System.Drawing.Size(60, 20)
        Me.txtOutlook.TabIndex = 7
        Me.txtOutlook.Text = "5"
        Me.txtOutlook.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblOutlook
        '
        Me.lblOutlook.BackColor = System.Drawing.SystemColors.Control
        Me.lblOutlook.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblOutlook.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblOutlook.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblOutlook.Location = New System.Drawing.Point(7, 26)
        Me.lblOutlook.Name = "lblOutlook"
        Me.lblOutlook.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblOutlook.Size = New System.Drawing.Size(57, 18)
        Me.lblOutlook.TabIndex = 8
        Me.lblOutlook.Text = "Outlook:"
        '
        'fraVariables
        '
        Me.fraVariables.Controls.Add(Me.cmdVariableBins)
        Me.fraVariables.Controls.Add(Me.lblctlAIEditor)
        Me.fraVariables.Location = New System.Drawing.Point(3, 37)
        Me.fraVariables.Name = "fraVariables"
        Me.fraVariables.Size = New System.Drawing.Size(428, 155)
        Me.fraVariables.TabIndex = 61
        Me.fraVariables.TabStop = False
        Me.fraVariables.Text = "Variables"
        '
        'cmdVariableBins
        '
        Me.cmdVariableBins.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdVariableBins.Location = New System.Drawing.Point(357, 113)
        Me.cmdVariableBins.Name = "cmdVariableBins"
        Me.cmdVariableBins.Size = New System.Drawing.Size(64, 24)
        Me.cmdVariableBins.TabIndex = 59
        Me.cmdVariableBins.Text = "Bins"
        '
        'lblctlAIEditor
        '
        Me.lblctlAIEditor.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblctlAIEditor.Location = New System.Drawing.Point(6, 14)
        Me.lblctlAIEditor.Name = "lblctlAIEditor"
        Me.lblctlAIEditor.Size = New System.Drawing.Size(416, 138)
        Me.lblctlAIEditor.TabIndex = 58
        Me.lblctlAIEditor.Text = "lblctlAIEditor"
        Me.lblctlAIEditor.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblctlAIEditor.Visible = False
        '
        'fraTradeScopeSource
        '
        Me.fraTradeScopeSource.Controls.Add(Me.cmbTemplates)
        Me.fraTradeScopeSource.Controls.Add(Me.lblTemplateBase)
        Me.fraTradeScopeSource.Location = New System.Drawing.Point(3, 0)
        Me.fraTradeScopeSource.Name = "fraTradeScopeSource"
        Me.fraTradeScopeSource.Size = New System.Drawing.Size(428, 37)
        Me.fraTradeScopeSource.TabIndex = 63
        Me.fraTradeScopeSource.TabStop = False
        Me.fraTradeScopeSource.Text = "TradeScope Source"
        '
        'cmbTemplates
        '
        Me.cmbTemplates.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbTemplates.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTemplates.Location = New System.Drawing.Point(129, 12)
        Me.cmbTemplates.Name = "cmbTemplates"
        Me.cmbTemplates.Size = New System.Drawing.Size(292, 21)
        Me.cmbTemplates.TabIndex = 28
        '
        'lblTemplateBase
        '
        Me.lblTemplateBase.Location = New System.Drawing.Point(6, 15)
        Me.lblTemplateBase.Name = "lblTemplateBase"
        Me.lblTemplateBase.Size = New System.Drawing.Size(95, 16)
        Me.lblTemplateBase.TabIndex = 27
        Me.lblTemplateBase.Text = "Based on:"
        '
        'ctlTradeScope
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.Controls.Add(Me.fraTradeScopeSource)
        Me.Controls.Add(Me.fraSettings)
        Me.Controls.Add(Me.fraVariables)
        Me.Name = "ctlTradeScope"
        Me.Size = New System.Drawing.Size(435, 280)
        Me.fraSettings.ResumeLayout(False)
        Me.fraSettings.PerformLayout()
        Me.fraVariables.ResumeLayout(False)
        Me.fraTradeScopeSource.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents fraSettings As System.Windows.Forms.GroupBox
    Friend WithEvents optCurrentPrice As System.Windows.Forms.RadioButton
    Friend WithEvents cmdBins As System.Windows.Forms.Button
    Friend WithEvents txtPeriods As System.Windows.Forms.TextBox
    Friend WithEvents lblPeriods As System.Windows.Forms.Label
    Friend WithEvents cmbUnit As System.Windows.Forms.ComboBox
    Friend WithEvents lblUnit As System.Windows.Forms.Label
    Friend WithEvents optPriorClose As System.Windows.Forms.RadioButton
    Friend WithEvents optOpen As System.Windows.Forms.RadioButton
    Friend WithEvents lblDays As System.Windows.Forms.Label
    Friend WithEvents txtOutlook As System.Windows.Forms.TextBox
    Friend WithEvents lblOutlook As System.Windows.Forms.Label
    Friend WithEvents fraVariables As System.Windows.Forms.GroupBox
    Friend WithEvents cmdVariableBins As System.Windows.Forms.Button
    Friend WithEvents lblctlAIEditor As System.Windows.Forms.Label
    Friend WithEvents fraTradeScopeSource As System.Windows.Forms.GroupBox
    Friend WithEvents cmbTemplates As System.Windows.Forms.ComboBox
    Protected WithEvents lblTemplateBase As System.Windows.Forms.Label

End Class
