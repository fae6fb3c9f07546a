Partial Class frmBlockGASignals
    Inherits ZenveLor.frmBase

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.fraGASettings = New System.Windows.Forms.GroupBox()
        Me.txtMinGenes = New System.Windows.Forms.TextBox()
        Me.lblMinGenes = New System.Windows.Forms.Label()
        Me.lblDiscretization = New System.Windows.Forms.Label()
        Me.txtDiscretization = New System.Windows.Forms.TextBox()
        Me.txtMutation = New System.Windows.Forms.TextBox()
        Me.txtPopSize = New System.Windows.Forms.TextBox()
        Me.lblIterations = New System.Windows.Forms.Label()
        Me.lblMutation = New System.Windows.Forms.Label()
        Me.lblPopSize = New System.Windows.Forms.Label()
        Me.txtNumRules = New System.Windows.Forms.TextBox()
        Me.lblNumRules = New System.Windows.Forms.Label()
        Me.chkDontCare = New System.Windows.Forms.CheckBox()
        Me.chkAutomatic = New System.Windows.Forms.CheckBox()
        Me.txtReInitialize = New System.Windows.Forms.TextBox()
        Me.lblIterations2 = New System.Windows.Forms.Label()
        Me.lblReinitialize = New System.Windows.Forms.Label()
        Me.optManual = New System.Windows.Forms.RadioButton()
        Me.optMaxIter = New System.Windows.Forms.RadioButton()
        Me.txtIterations = New System.Windows.Forms.TextBox()
        Me.lblIter = New System.Windows.Forms.Label()
        Me.fraConstraints = New System.Windows.Forms.GroupBox()
        Me.txtUniqueness = New System.Windows.Forms.TextBox()
        Me.chkUniqueness = New System.Windows.Forms.CheckBox()
        Me.lblMinProfit = New System.Windows.Forms.Label()
        Me.txtHitRate = New System.Windows.Forms.TextBox()
        Me.chkHitRate = New System.Windows.Forms.CheckBox()
        Me.txtHits = New System.Windows.Forms.TextBox()
        Me.txtProfit = New System.Windows.Forms.TextBox()
        Me.chkHits = New System.Windows.Forms.CheckBox()
        Me.chkProfit = New System.Windows.Forms.CheckBox()
        Me.chkAPR = New System.Windows.Forms.CheckBox()
        Me.txtAPR = New System.Windows.Forms.TextBox()
        Me.txtMinProfit = New System.Windows.Forms.TextBox()
        Me.optBoth = New System.Windows.Forms.RadioButton()
        Me.optShorts = New System.Windows.Forms.RadioButton()
        Me.optLongs = New System.Windows.Forms.RadioButton()
        Me.fraGenRules = New System.Windows.Forms.GroupBox()
        Me.chkRerun = New System.Windows.Forms.CheckBox()
        Me.cmdReset = New System.Windows.Forms.Button()
        Me.lblBarsPriorTo = New System.Windows.Forms.Label()
        Me.txtBarsPriorTo = New System.Windows.Forms.TextBox()
        Me.optCustomDate = New System.Windows.Forms.RadioButton()
        Me.optBacktest = New System.Windows.Forms.RadioButton()
        Me.fraDataPeriod = New System.Windows.Forms.GroupBox()
        Me.tpLastDate = New System.Windows.Forms.DateTimePicker()
        Me.lblctlAIEditor = New System.Windows.Forms.Label()
        Me.fraConvergenceSettings = New System.Windows.Forms.GroupBox()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblctlAITarget = New System.Windows.Forms.Label()
        Me.optDynamic = New System.Windows.Forms.RadioButton()
        Me.lstDynamicStep = New System.Windows.Forms.ComboBox()
        Me.optStatic = New System.Windows.Forms.RadioButton()
        Me.fraTrain = New System.Windows.Forms.GroupBox()
        Me.tabGrids = New System.Windows.Forms.TabControl()
        Me.tabGenes = New System.Windows.Forms.TabPage()
        Me.tabFilters = New System.Windows.Forms.TabPage()
        Me.lblctlAIDataFilters = New System.Windows.Forms.Label()
        Me.fraGASettings.SuspendLayout()
        Me.fraConstraints.SuspendLayout()
        Me.fraGenRules.SuspendLayout()
        Me.fraDataPeriod.SuspendLayout()
        Me.fraConvergenceSettings.SuspendLayout()
        Me.fraTrain.SuspendLayout()
        Me.tabGrids.SuspendLayout()
        Me.tabGenes.SuspendLayout()
        Me.tabFilters.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(728, 353)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(64, 24)
        Me.cmdCancel.TabIndex = 0
        Me.cmdCancel.Text = "&Cancel"
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(800, 353)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(64, 24)
        Me.cmdOK.TabIndex = 1
        Me.cmdOK.Text = "&OK"
        '
        'fraGASettings
        '
        Me.fraGASettings.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraGASettings.BackColor = System.Drawing.SystemColors.Control
        Me.fraGASettings.Controls.Add(Me.txtMinGenes)
        Me.fraGASettings.Controls.Add(Me.lblMinGenes)
        Me.fraGASettings.Controls.Add(Me.lblDiscretization)
        Me.fraGASettings.Controls.Add(Me.txtDiscretization)
        Me.fraGASettings.Controls.Add(Me.txtMutation)
        Me.fraGASettings.Controls.Add(Me.txtPopSize)
        Me.fraGASettings.Controls.Add(Me.lblIterations)
        Me.fraGASettings.Controls.Add(Me.lblMutation)
        Me.fraGASettings.Controls.Add(Me.lblPopSize)
        Me.fraGASettings.Controls.Add(Me.txtNumRules)
        Me.fraGASettings.Controls.Add(Me.lblNumRules)
        Me.fraGASettings.Controls.Add(Me.chkDontCare)
        Me.fraGASettings.Controls.Add(Me.chkAutomatic)
        Me.fraGASettings.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraGASettings.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraGASettings.Location = New System.Drawing.Point(472, 155)
        Me.fraGASettings.Name = "fraGASettings"
        Me.fraGASettings.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraGASettings.Size = New System.Drawing.Size(396, 122)
        Me.fraGASettings.TabIndex = 9
        Me.fraGASettings.TabStop = False
        Me.fraGASettings.Text = "Genetic Algorithm Settings"
        '
        'txtMinGenes
        '
        Me.txtMinGenes.AcceptsReturn = True
        Me.txtMinGenes.BackColor = System.Drawing.SystemColors.Window
        Me.txtMinGenes.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtMinGenes.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMinGenes.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtMinGenes.Location = New System.Drawing.Point(332, 48)
        Me.txtMinGenes.MaxLength = 6
        Me.txtMinGenes.Name = "txtMinGenes"
        Me.txtMinGenes.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMinGenes.Size = New System.Drawing.Size(56, 20)
        Me.txtMinGenes.TabIndex = 24
        '
        'lblMinGenes
        '
        Me.lblMinGenes.BackColor = System.Drawing.SystemColors.Control
        Me.lblMinGenes.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblMinGenes.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMinGenes.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblMinGenes.Location = New System.Drawing.Point(212, 52)
        Me.lblMinGenes.Name = "lblMinGenes"
        Me.lblMinGenes.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblMinGenes.Size = New System.Drawing.Size(96, 16)
        Me.lblMinGenes.TabIndex = 23
        Me.lblMinGenes.Text = "Min Active Genes: "
        '
        'lblDiscretization
        '
        Me.lblDiscretization.Location = New System.Drawing.Point(212, 76)
        Me.lblDiscretization.Name = "lblDiscretization"
        Me.lblDiscretization.Size = New System.Drawing.Size(120, 16)
        Me.lblDiscretization.TabIndex = 4
        Me.lblDiscretization.Text = "Discretization intervals:"
        '
        'txtDiscretization
        '
        Me.txtDiscretization.BackColor = System.Drawing.SystemColors.Window
        Me.txtDiscretization.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtDiscretization.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDiscretization.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtDiscretization.Location = New System.Drawing.Point(332, 72)
        Me.txtDiscretization.MaxLength = 6
        Me.txtDiscretization.Name = "txtDiscretization"
        Me.txtDiscretization.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtDiscretization.Size = New System.Drawing.Size(56, 20)
        Me.txtDiscretization.TabIndex = 4
        '
        'txtMutation
        '
        Me.txtMutation.AcceptsReturn = True
        Me.txtMutation.BackColor = System.Drawing.SystemColors.Window
        Me.txtMutation.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtMutation.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMutation.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtMutation.Location = New System.Drawing.Point(332, 96)
        Me.txtMutation.MaxLength = 6
        Me.txtMutation.Name = "txtMutation"
        Me.txtMutation.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMutation.Size = New System.Drawing.Size(56, 20)
        Me.txtMutation.TabIndex = 5
        '
        'txtPopSize
        '
        Me.txtPopSize.AcceptsReturn = True
        Me.txtPopSize.BackColor = System.Drawing.SystemColors.Window
        Me.txtPopSize.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtPopSize.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPopSize.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtPopSize.Location = New System.Drawing.Point(128, 96)
        Me.txtPopSize.MaxLength = 6
        Me.txtPopSize.Name = "txtPopSize"
        Me.txtPopSize.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtPopSize.Size = New System.Drawing.Size(56, 20)
        Me.txtPopSize.TabIndex = 3
        '
        'lblIterations
        '
        Me.lblIterations.BackColor = System.Drawing.SystemColors.Control
        Me.lblIterations.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblIterations.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblIterations.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblIterations.Location = New System.Drawing.Point(456, 16)
        Me.lblIterations.Name = "lblIterations"
        Me.lblIterations.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblIterations.Size = New System.Drawing.Size(81, 17)
        Me.lblIterations.TabIndex = 21
        Me.lblIterations.Text = "Iterations:"
        '
        'lblMutation
        '
        Me.lblMutation.BackColor = System.Drawing.SystemColors.Control
        Me.lblMutation.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblMutation.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMutation.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblMutation.Location = New System.Drawing.Point(212, 100)
        Me.lblMutation.Name = "lblMutation"
        Me.lblMutation.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblMutation.Size = New System.Drawing.Size(100, 12)
        Me.lblMutation.TabIndex = 8
        Me.lblMutation.Text = "Mutation Rate (%):"
        '
        'lblPopSize
        '
        Me.lblPopSize.BackColor = System.Drawing.SystemColors.Control
        Me.lblPopSize.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblPopSize.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPopSize.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblPopSize.Location = New System.Drawing.Point(8, 100)
        Me.lblPopSize.Name = "lblPopSize"
        Me.lblPopSize.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblPopSize.Size = New System.Drawing.Size(88, 16)
        Me.lblPopSize.TabIndex = 6
        Me.lblPopSize.Text = "Population Size:"
        '
        'txtNumRules
        '
        Me.txtNumRules.AcceptsReturn = True
        Me.txtNumRules.BackColor = System.Drawing.SystemColors.Window
        Me.txtNumRules.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtNumRules.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtNumRules.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtNumRules.Location = New System.Drawing.Point(128, 72)
        Me.txtNumRules.MaxLength = 6
        Me.txtNumRules.Name = "txtNumRules"
        Me.txtNumRules.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtNumRules.Size = New System.Drawing.Size(56, 20)
        Me.txtNumRules.TabIndex = 2
        '
        'lblNumRules
        '
        Me.lblNumRules.BackColor = System.Drawing.SystemColors.Control
        Me.lblNumRules.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblNumRules.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNumRules.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblNumRules.Location = New System.Drawing.Point(8, 76)
        Me.lblNumRules.Name = "lblNumRules"
        Me.lblNumRules.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblNumRules.Size = New System.Drawing.Size(96, 16)
        Me.lblNumRules.TabIndex = 2
        Me.lblNumRules.Text = "Number of Rules: "
        '
        'chkDontCare
        '
        Me.chkDontCare.Checked = True
        Me.chkDontCare.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDontCare.Location = New System.Drawing.Point(8, 48)
        Me.chkDontCare.Name = "chkDontCare"
        Me.chkDontCare.Size = New System.Drawing.Size(148, 16)
        Me.chkDontCare.TabIndex = 1
        Me.chkDontCare.Text = "Allow Don't Care Genes"
        '
        'chkAutomatic
        '
        Me.chkAutomatic.Checked = True
        Me.chkAutomatic.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAutomatic.Location = New System.Drawing.Point(8, 20)
        Me.chkAutomatic.Name = "chkAutomatic"
        Me.chkAutomatic.Size = New System.Drawing.Size(80, 16)
        Me.chkAutomatic.TabIndex = 0
        Me.chkAutomatic.Text = "Automatic"
        '
        'txtReInitialize
        '
        Me.txtReInitialize.AcceptsReturn = True
        Me.txtReInitialize.BackColor = System.Drawing.SystemColors.Window
        Me.txtReInitialize.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtReInitialize.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtReInitialize.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtReInitialize.Location = New System.Drawing.Point(268, 44)
        Me.txtReInitialize.MaxLength = 6
        Me.txtReInitialize.Name = "txtReInitialize"
        Me.txtReInitialize.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtReInitialize.Size = New System.Drawing.Size(64, 20)
        Me.txtReInitialize.TabIndex = 22
        Me.txtReInitialize.Text = "100"
        '
        'lblIterations2
        '
        Me.lblIterations2.Location = New System.Drawing.Point(336, 44)
        Me.lblIterations2.Name = "lblIterations2"
        Me.lblIterations2.Size = New System.Drawing.Size(52, 16)
        Me.lblIterations2.TabIndex = 18
        Me.lblIterations2.Text = "iterations"
        '
        'lblReinitialize
        '
        Me.lblReinitialize.Location = New System.Drawing.Point(128, 44)
        Me.lblReinitialize.Name = "lblReinitialize"
        Me.lblReinitialize.Size = New System.Drawing.Size(136, 16)
        Me.lblReinitialize.TabIndex = 16
        Me.lblReinitialize.Text = "Reinitialize population every"
        '
        'optManual
        '
        Me.optManual.Location = New System.Drawing.Point(4, 20)
        Me.optManual.Name = "optManual"
        Me.optManual.Size = New System.Drawing.Size(112, 16)
        Me.optManual.TabIndex = 6
        Me.optManual.Text = "Stop Manually"
        '
        'optMaxIter
        '
        Me.optMaxIter.Checked = True
        Me.optMaxIter.Location = New System.Drawing.Point(124, 20)
        Me.optMaxIter.Name = "optMaxIter"
        Me.optMaxIter.Size = New System.Drawing.Size(108, 16)
        Me.optMaxIter.TabIndex = 7
        Me.optMaxIter.TabStop = True
        Me.optMaxIter.Text = "Stop After"
        '
        'txtIterations
        '
        Me.txtIterations.AcceptsReturn = True
        Me.txtIterations.BackColor = System.Drawing.SystemColors.Window
        Me.txtIterations.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtIterations.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtIterations.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtIterations.Location = New System.Drawing.Point(268, 20)
        Me.txtIterations.MaxLength = 6
        Me.txtIterations.Name = "txtIterations"
        Me.txtIterations.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtIterations.Size = New System.Drawing.Size(64, 20)
        Me.txtIterations.TabIndex = 8
        Me.txtIterations.Text = "1000"
        '
        'lblIter
        '
        Me.lblIter.Location = New System.Drawing.Point(336, 20)
        Me.lblIter.Name = "lblIter"
        Me.lblIter.Size = New System.Drawing.Size(52, 16)
        Me.lblIter.TabIndex = 15
        Me.lblIter.Text = "iterations"
        '
        'fraConstraints
        '
        Me.fraConstraints.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraConstraints.Controls.Add(Me.txtUniqueness)
        Me.fraConstraints.Controls.Add(Me.chkUniqueness)
        Me.fraConstraints.Controls.Add(Me.lblMinProfit)
        Me.fraConstraints.Controls.Add(Me.txtHitRate)
        Me.fraConstraints.Controls.Add(Me.chkHitRate)
        Me.fraConstraints.Controls.Add(Me.txtHits)
        Me.fraConstraints.Controls.Add(Me.txtProfit)
        Me.fraConstraints.Controls.Add(Me.chkHits)
        Me.fraConstraints.Controls.Add(Me.chkProfit)
        Me.fraConstraints.Controls.Add(Me.chkAPR)
        Me.fraConstraints.Controls.Add(Me.txtAPR)
        Me.fraConstraints.Controls.Add(Me.txtMinProfit)
        Me.fraConstraints.Location = New System.Drawing.Point(703, -1)
        Me.fraConstraints.Name = "fraConstraints"
        Me.fraConstraints.Size = New System.Drawing.Size(165, 156)
        Me.fraConstraints.TabIndex = 8
        Me.fraConstraints.TabStop = False
        Me.fraConstraints.Text = "Minimum Requirements"
        '
        'txtUniqueness
        '
        Me.txtUniqueness.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtUniqueness.Location = New System.Drawing.Point(108, 132)
        Me.txtUniqueness.MaxLength = 6
        Me.txtUniqueness.Name = "txtUniqueness"
        Me.txtUniqueness.Size = New System.Drawing.Size(49, 20)
        Me.txtUniqueness.TabIndex = 12
        '
        'chkUniqueness
        '
        Me.chkUniqueness.AutoSize = True
        Me.chkUniqueness.Location = New System.Drawing.Point(5, 134)
        Me.chkUniqueness.Name = "chkUniqueness"
        Me.chkUniqueness.Size = New System.Drawing.Size(82, 17)
        Me.chkUniqueness.TabIndex = 11
        Me.chkUniqueness.Text = "Uniqueness"
        '
        'lblMinProfit
        '
        Me.lblMinProfit.AutoSize = True
        Me.lblMinProfit.BackColor = System.Drawing.SystemColors.Control
        Me.lblMinProfit.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblMinProfit.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMinProfit.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblMinProfit.Location = New System.Drawing.Point(17, 62)
        Me.lblMinProfit.Name = "lblMinProfit"
        Me.lblMinProfit.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblMinProfit.Size = New System.Drawing.Size(85, 14)
        Me.lblMinProfit.TabIndex = 10
        Me.lblMinProfit.Text = "Min Profit for HR"
        '
        'txtHitRate
        '
        Me.txtHitRate.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtHitRate.Location = New System.Drawing.Point(108, 36)
        Me.txtHitRate.MaxLength = 6
        Me.txtHitRate.Name = "txtHitRate"
        Me.txtHitRate.Size = New System.Drawing.Size(49, 20)
        Me.txtHitRate.TabIndex = 3
        '
        'chkHitRate
        '
        Me.chkHitRate.AutoSize = True
        Me.chkHitRate.Location = New System.Drawing.Point(5, 38)
        Me.chkHitRate.Name = "chkHitRate"
        Me.chkHitRate.Size = New System.Drawing.Size(65, 17)
        Me.chkHitRate.TabIndex = 2
        Me.chkHitRate.Text = "Hit Rate"
        '
        'txtHits
        '
        Me.txtHits.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtHits.Location = New System.Drawing.Point(108, 108)
        Me.txtHits.MaxLength = 6
        Me.txtHits.Name = "txtHits"
        Me.txtHits.Size = New System.Drawing.Size(49, 20)
        Me.txtHits.TabIndex = 7
        '
        'txtProfit
        '
        Me.txtProfit.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtProfit.Location = New System.Drawing.Point(108, 12)
        Me.txtProfit.MaxLength = 6
        Me.txtProfit.Name = "txtProfit"
        Me.txtProfit.Size = New System.Drawing.Size(49, 20)
        Me.txtProfit.TabIndex = 1
        '
        'chkHits
        '
        Me.chkHits.AutoSize = True
        Me.chkHits.Location = New System.Drawing.Point(5, 110)
        Me.chkHits.Name = "chkHits"
        Me.chkHits.Size = New System.Drawing.Size(44, 17)
        Me.chkHits.TabIndex = 6
        Me.chkHits.Text = "Hits"
        '
        'chkProfit
        '
        Me.chkProfit.AutoSize = True
        Me.chkProfit.Location = New System.Drawing.Point(5, 14)
        Me.chkProfit.Name = "chkProfit"
        Me.chkProfit.Size = New System.Drawing.Size(99, 17)
        Me.chkProfit.TabIndex = 0
        Me.chkProfit.Text = "Profit per Trade"
        '
        'chkAPR
        '
        Me.chkAPR.AutoSize = True
        Me.chkAPR.Location = New System.Drawing.Point(5, 86)
        Me.chkAPR.Name = "chkAPR"
        Me.chkAPR.Size = New System.Drawing.Size(48, 17)
        Me.chkAPR.TabIndex = 4
        Me.chkAPR.Text = "APR"
        '
        'txtAPR
        '
        Me.txtAPR.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtAPR.Location = New System.Drawing.Point(108, 84)
        Me.txtAPR.MaxLength = 10
        Me.txtAPR.Name = "txtAPR"
        Me.txtAPR.Size = New System.Drawing.Size(49, 20)
        Me.txtAPR.TabIndex = 5
        '
        'txtMinProfit
        '
        Me.txtMinProfit.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtMinProfit.Location = New System.Drawing.Point(108, 60)
        Me.txtMinProfit.MaxLength = 6
        Me.txtMinProfit.Name = "txtMinProfit"
        Me.txtMinProfit.Size = New System.Drawing.Size(49, 20)
        Me.txtMinProfit.TabIndex = 9
        Me.txtMinProfit.Tag = ""
        '
        'optBoth
        '
        Me.optBoth.AccessibleName = ""
        Me.optBoth.Location = New System.Drawing.Point(176, 12)
        Me.optBoth.Name = "optBoth"
        Me.optBoth.Size = New System.Drawing.Size(48, 26)
        Me.optBoth.TabIndex = 2
        Me.optBoth.Text = "Both"
        '
        'optShorts
        '
        Me.optShorts.AccessibleName = ""
        Me.optShorts.Location = New System.Drawing.Point(90, 12)
        Me.optShorts.Name = "optShorts"
        Me.optShorts.Size = New System.Drawing.Size(64, 26)
        Me.optShorts.TabIndex = 1
        Me.optShorts.Text = "Shorts"
        '
        'optLongs
        '
        Me.optLongs.AccessibleName = ""
        Me.optLongs.Location = New System.Drawing.Point(4, 12)
        Me.optLongs.Name = "optLongs"
        Me.optLongs.Size = New System.Drawing.Size(64, 26)
        Me.optLongs.TabIndex = 0
        Me.optLongs.Text = "Longs"
        '
        'fraGenRules
        '
        Me.fraGenRules.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraGenRules.Controls.Add(Me.optBoth)
        Me.fraGenRules.Controls.Add(Me.optShorts)
        Me.fraGenRules.Controls.Add(Me.optLongs)
        Me.fraGenRules.Location = New System.Drawing.Point(472, -1)
        Me.fraGenRules.Name = "fraGenRules"
        Me.fraGenRules.Size = New System.Drawing.Size(230, 40)
        Me.fraGenRules.TabIndex = 6
        Me.fraGenRules.TabStop = False
        Me.fraGenRules.Text = "Generate Rules for"
        '
        'chkRerun
        '
        Me.chkRerun.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkRerun.Location = New System.Drawing.Point(474, 357)
        Me.chkRerun.Name = "chkRerun"
        Me.chkRerun.Size = New System.Drawing.Size(106, 16)
        Me.chkRerun.TabIndex = 3
        Me.chkRerun.Text = "Train GA"
        '
        'cmdReset
        '
        Me.cmdReset.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdReset.Location = New System.Drawing.Point(596, 353)
        Me.cmdReset.Name = "cmdReset"
        Me.cmdReset.Size = New System.Drawing.Size(64, 24)
        Me.cmdReset.TabIndex = 2
        Me.cmdReset.Text = "Reset GA"
        '
        'lblBarsPriorTo
        '
        Me.lblBarsPriorTo.AutoSize = True
        Me.lblBarsPriorTo.Location = New System.Drawing.Point(74, 39)
        Me.lblBarsPriorTo.Name = "lblBarsPriorTo"
        Me.lblBarsPriorTo.Size = New System.Drawing.Size(62, 13)
        Me.lblBarsPriorTo.TabIndex = 3
        Me.lblBarsPriorTo.Text = "bars prior to"
        '
        'txtBarsPriorTo
        '
        Me.txtBarsPriorTo.AcceptsReturn = True
        Me.txtBarsPriorTo.BackColor = System.Drawing.SystemColors.Window
        Me.txtBarsPriorTo.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtBarsPriorTo.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBarsPriorTo.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtBarsPriorTo.Location = New System.Drawing.Point(20, 35)
        Me.txtBarsPriorTo.MaxLength = 6
        Me.txtBarsPriorTo.Name = "txtBarsPriorTo"
        Me.txtBarsPriorTo.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtBarsPriorTo.Size = New System.Drawing.Size(50, 20)
        Me.txtBarsPriorTo.TabIndex = 2
        '
        'optCustomDate
        '
        Me.optCustomDate.Location = New System.Drawing.Point(4, 35)
        Me.optCustomDate.Name = "optCustomDate"
        Me.optCustomDate.Size = New System.Drawing.Size(16, 24)
        Me.optCustomDate.TabIndex = 1
        '
        'optBacktest
        '
        Me.optBacktest.Location = New System.Drawing.Point(4, 11)
        Me.optBacktest.Name = "optBacktest"
        Me.optBacktest.Size = New System.Drawing.Size(128, 24)
        Me.optBacktest.TabIndex = 0
        Me.optBacktest.Text = "Use backtest period"
        '
        'fraDataPeriod
        '
        Me.fraDataPeriod.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraDataPeriod.Controls.Add(Me.tpLastDate)
        Me.fraDataPeriod.Controls.Add(Me.lblBarsPriorTo)
        Me.fraDataPeriod.Controls.Add(Me.txtBarsPriorTo)
        Me.fraDataPeriod.Controls.Add(Me.optCustomDate)
        Me.fraDataPeriod.Controls.Add(Me.optBacktest)
        Me.fraDataPeriod.Location = New System.Drawing.Point(472, 94)
        Me.fraDataPeriod.Name = "fraDataPeriod"
        Me.fraDataPeriod.Size = New System.Drawing.Size(230, 61)
        Me.fraDataPeriod.TabIndex = 7
        Me.fraDataPeriod.TabStop = False
        Me.fraDataPeriod.Text = "Data Collection Period"
        '
        'tpLastDate
        '
        Me.tpLastDate.Format = System.Windows.Forms.DateTimePickerFormat.Short
        Me.tpLastDate.Location = New System.Drawing.Point(137, 36)
        Me.tpLastDate.Name = "tpLastDate"
        Me.tpLastDate.Size = New System.Drawing.Size(88, 20)
        Me.tpLastDate.TabIndex = 14
        '
        'lblctlAIEditor
        '
        Me.lblctlAIEditor.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblctlAIEditor.Location = New System.Drawing.Point(0, 0)
        Me.lblctlAIEditor.Name = "lblctlAIEditor"
        Me.lblctlAIEditor.Size = New System.Drawing.Size(454, 218)
        Me.lblctlAIEditor.TabIndex = 4
        Me.lblctlAIEditor.Text = "lblctlAIEditor"
        Me.lblctlAIEditor.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblctlAIEditor.Visible = False
        '
        'fraConvergenceSettings
        '
        Me.fraConvergenceSettings.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraConvergenceSettings.Controls.Add(Me.lblIter)
        Me.fraConvergenceSettings.Controls.Add(Me.txtReInitialize)
        Me.fraConvergenceSettings.Controls.Add(Me.optManual)
        Me.fraConvergenceSettings.Controls.Add(Me.lblIterations2)
        Me.fraConvergenceSettings.Controls.Add(Me.optMaxIter)
        Me.fraConvergenceSettings.Controls.Add(Me.lblReinitialize)
        Me.fraConvergenceSettings.Controls.Add(Me.txtIterations)
        Me.fraConvergenceSettings.Location = New System.Drawing.Point(472, 278)
        Me.fraConvergenceSettings.Name = "fraConvergenceSettings"
        Me.fraConvergenceSettings.Size = New System.Drawing.Size(396, 68)
        Me.fraConvergenceSettings.TabIndex = 10
        Me.fraConvergenceSettings.TabStop = False
        Me.fraConvergenceSettings.Text = "Convergence Settings"
        '
        'lblctlAITarget
        '
        Me.lblctlAITarget.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblctlAITarget.Location = New System.Drawing.Point(4, -1)
        Me.lblctlAITarget.Name = "lblctlAITarget"
        Me.lblctlAITarget.Size = New System.Drawing.Size(468, 156)
        Me.lblctlAITarget.TabIndex = 5
        Me.lblctlAITarget.Text = "lblctlAITarget"
        Me.lblctlAITarget.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblctlAITarget.Visible = False
        '
        'optDynamic
        '
        Me.optDynamic.Location = New System.Drawing.Point(4, 35)
        Me.optDynamic.Name = "optDynamic"
        Me.optDynamic.Size = New System.Drawing.Size(74, 19)
        Me.optDynamic.TabIndex = 1
        Me.optDynamic.Text = "Dynamic:"
        '
        'lstDynamicStep
        '
        Me.lstDynamicStep.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstDynamicStep.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.lstDynamicStep.Location = New System.Drawing.Point(137, 33)
        Me.lstDynamicStep.Name = "lstDynamicStep"
        Me.lstDynamicStep.Size = New System.Drawing.Size(88, 21)
        Me.lstDynamicStep.TabIndex = 2
        '
        'optStatic
        '
        Me.optStatic.Location = New System.Drawing.Point(4, 13)
        Me.optStatic.Name = "optStatic"
        Me.optStatic.Size = New System.Drawing.Size(62, 19)
        Me.optStatic.TabIndex = 0
        Me.optStatic.Text = "Static"
        '
        'fraTrain
        '
        Me.fraTrain.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraTrain.Controls.Add(Me.lstDynamicStep)
        Me.fraTrain.Controls.Add(Me.optDynamic)
        Me.fraTrain.Controls.Add(Me.optStatic)
        Me.fraTrain.Location = New System.Drawing.Point(472, 38)
        Me.fraTrain.Name = "fraTrain"
        Me.fraTrain.Size = New System.Drawing.Size(230, 57)
        Me.fraTrain.TabIndex = 12
        Me.fraTrain.TabStop = False
        Me.fraTrain.Text = "Train GA"
        '
        'tabGrids
        '
        Me.tabGrids.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabGrids.Controls.Add(Me.tabGenes)
        Me.tabGrids.Controls.Add(Me.tabFilters)
        Me.tabGrids.Location = New System.Drawing.Point(4, 155)
        Me.tabGrids.Name = "tabGrids"
        Me.tabGrids.SelectedIndex = 0
        Me.tabGrids.Size = New System.Drawing.Size(462, 229)
        Me.tabGrids.TabIndex = 14
        '
        'tabGenes
        '
        Me.tabGenes.Controls.Add(Me.lblctlAIEditor)
        Me.tabGenes.Location = New System.Drawing.Point(4, 22)
        Me.tabGenes.Name = "tabGenes"
        Me.tabGenes.Size = New System.Drawing.Size(454, 203)
        Me.tabGenes.TabIndex = 0
        Me.tabGenes.Text = "Genes"
        '
        'tabFilters
        '
        Me.tabFilters.Controls.Add(Me.lblctlAIDataFilters)
        Me.tabFilters.Location = New System.Drawing.Point(4, 22)
        Me.tabFilters.Name = "tabFilters"
        Me.tabFilters.Size = New System.Drawing.Size(454, 203)
        Me.tabFilters.TabIndex = 1
        Me.tabFilters.Text = "Data Filters"
        Me.tabFilters.Visible = False
        '
        'lblctlAIDataFilters
        '
        Me.lblctlAIDataFilters.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblctlAIDataFilters.Location = New System.Drawing.Point(0, 0)
        Me.lblctlAIDataFilters.Name = "lblctlAIDataFilters"
        Me.lblctlAIDataFilters.Size = New System.Drawing.Size(454, 219)
        Me.lblctlAIDataFilters.TabIndex = 5
        Me.lblctlAIDataFilters.Text = "lblctlAIDataFilters"
        Me.lblctlAIDataFilters.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblctlAIDataFilters.Visible = False
        '
        'frmBlockGASignals
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.ClientSize = New System.Drawing.Size(870, 384)
        Me.Controls.Add(Me.tabGrids)
        Me.Controls.Add(Me.fraTrain)
        Me.Controls.Add(Me.fraConstraints)
        Me.Controls.Add(Me.fraGenRules)
        Me.Controls.Add(Me.lblctlAITarget)
        Me.Controls.Add(Me.fraConvergenceSettings)
        Me.Controls.Add(Me.cmdReset)
        Me.Controls.Add(Me.chkRerun)
        Me.Controls.Add(Me.fraDataPeriod)
        Me.Controls.Add(Me.fraGASettings)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.MinimumSize = New System.Drawing.Size(886, 422)
        Me.Name = "frmBlockGASignals"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "frmBlockGASignals"
        Me.fraGASettings.ResumeLayout(False)
        Me.fraGASettings.PerformLayout()
        Me.fraConstraints.ResumeLayout(False)
        Me.fraConstraints.PerformLayout()
        Me.fraGenRules.ResumeLayout(False)
        Me.fraDataPeriod.ResumeLayout(False)
        Me.fraDataPeriod.PerformLayout()
        Me.fraConvergenceSettings.ResumeLayout(False)
        Me.fraConvergenceSettings.PerformLayout()
        Me.fraTrain.ResumeLayout(False)
        Me.tabGrids.ResumeLayout(False)
        Me.tabGenes.ResumeLayout(False)
        Me.tabFilters.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Public WithEvents fraGASettings As System.Windows.Forms.GroupBox
    Friend WithEvents lblIterations2 As System.Windows.Forms.Label
    Friend WithEvents lblReinitialize As System.Windows.Forms.Label
    Friend WithEvents lblDiscretization As System.Windows.Forms.Label
    Friend WithEvents txtDiscretization As System.Windows.Forms.TextBox
    Public WithEvents txtMutation As System.Windows.Forms.TextBox
    Public WithEvents txtPopSize As System.Windows.Forms.TextBox
    Public WithEvents lblIterations As System.Windows.Forms.Label
    Public WithEvents lblMutation As System.Windows.Forms.Label
    Public WithEvents lblPopSize As System.Windows.Forms.Label
    Public WithEvents txtNumRules As System.Windows.Forms.TextBox
    Public WithEvents lblNumRules As System.Windows.Forms.Label
    Friend WithEvents optManual As System.Windows.Forms.RadioButton
    Friend WithEvents optMaxIter As System.Windows.Forms.RadioButton
    Public WithEvents txtIterations As System.Windows.Forms.TextBox
    Friend WithEvents chkDontCare As System.Windows.Forms.CheckBox
    Friend WithEvents chkAutomatic As System.Windows.Forms.CheckBox
    Friend WithEvents lblIter As System.Windows.Forms.Label
    Friend WithEvents fraConstraints As System.Windows.Forms.GroupBox
    Friend WithEvents txtHitRate As System.Windows.Forms.TextBox
    Friend WithEvents chkHitRate As System.Windows.Forms.CheckBox
    Friend WithEvents txtHits As System.Windows.Forms.TextBox
    Friend WithEvents txtProfit As System.Windows.Forms.TextBox
    Friend WithEvents chkHits As System.Windows.Forms.CheckBox
    Friend WithEvents chkProfit As System.Windows.Forms.CheckBox
    Friend WithEvents chkAPR As System.Windows.Forms.CheckBox
    Friend WithEvents txtAPR As System.Windows.Forms.TextBox
    Public WithEvents txtReInitialize As System.Windows.Forms.TextBox
    Public WithEvents txtMinGenes As System.Windows.Forms.TextBox
    Public WithEvents lblMinGenes As System.Windows.Forms.Label
    Public WithEvents lblMinProfit As System.Windows.Forms.Label
    Friend WithEvents txtMinProfit As System.Windows.Forms.TextBox
    Friend WithEvents optBoth As System.Windows.Forms.RadioButton
    Friend WithEvents optShorts As System.Windows.Forms.RadioButton
    Friend WithEvents optLongs As System.Windows.Forms.RadioButton
    Friend WithEvents fraGenRules As System.Windows.Forms.GroupBox
    Friend WithEvents chkRerun As System.Windows.Forms.CheckBox
    Friend WithEvents cmdReset As System.Windows.Forms.Button
    Friend WithEvents lblBarsPriorTo As System.Windows.Forms.Label
    Public WithEvents txtBarsPriorTo As System.Windows.Forms.TextBox
    Friend WithEvents optCustomDate As System.Windows.Forms.RadioButton
    Friend WithEvents optBacktest As System.Windows.Forms.RadioButton
    Friend WithEvents fraDataPeriod As System.Windows.Forms.GroupBox
    Friend WithEvents lblctlAIEditor As System.Windows.Forms.Label
    Friend WithEvents fraConvergenceSettings As System.Windows.Forms.GroupBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents optDynamic As System.Windows.Forms.RadioButton
    Friend WithEvents lstDynamicStep As System.Windows.Forms.ComboBox
    Friend WithEvents optStatic As System.Windows.Forms.RadioButton
    Friend WithEvents fraTrain As System.Windows.Forms.GroupBox
    Friend WithEvents txtUniqueness As System.Windows.Forms.TextBox
    Friend WithEvents chkUniqueness As System.Windows.Forms.CheckBox
    Friend WithEvents tpLastDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents tabGrids As System.Windows.Forms.TabControl
    Friend WithEvents tabGenes As System.Windows.Forms.TabPage
    Friend WithEvents tabFilters As System.Windows.Forms.TabPage
    Friend WithEvents lblctlAIDataFilters As System.Windows.Forms.Label
    Friend WithEvents lblctlAITarget As System.Windows.Forms.Label
End Class
