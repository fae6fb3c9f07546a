<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctlMatrixSettings
    Inherits ZenveLor.ctlBase

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents ToolTip2 As System.Windows.Forms.ToolTip
    Friend WithEvents lblPriorTo As System.Windows.Forms.Label
    Public WithEvents txtMaxSamples As System.Windows.Forms.TextBox
    Public WithEvents lblMaxSamples As System.Windows.Forms.Label
    Public WithEvents lblConvergence As System.Windows.Forms.Label
    Public WithEvents txtConvergence As System.Windows.Forms.TextBox
    Friend WithEvents chkDataMining As System.Windows.Forms.CheckBox
    Friend WithEvents fraMatrixSettings As System.Windows.Forms.GroupBox
    Public WithEvents lblWarmup As System.Windows.Forms.Label
    Public WithEvents txtWarmup As System.Windows.Forms.TextBox

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents fraDataPeriod As System.Windows.Forms.GroupBox
    Friend WithEvents lblBars As System.Windows.Forms.Label
    Public WithEvents txtLastDate As System.Windows.Forms.TextBox
    Public WithEvents txtBarsPriorTo As System.Windows.Forms.TextBox
    Friend WithEvents optCustomDate As System.Windows.Forms.RadioButton
    Friend WithEvents optBacktest As System.Windows.Forms.RadioButton
    Friend WithEvents fraTrainFor As System.Windows.Forms.GroupBox
    Friend WithEvents optBoth As System.Windows.Forms.RadioButton
    Friend WithEvents optShorts As System.Windows.Forms.RadioButton
    Friend WithEvents optLongs As System.Windows.Forms.RadioButton
    Friend WithEvents fraConvergenceSettings As System.Windows.Forms.GroupBox
    Public WithEvents lblIterations As System.Windows.Forms.Label
    Public WithEvents txtIterations As System.Windows.Forms.TextBox
    Friend WithEvents fraTrainMatrix As System.Windows.Forms.GroupBox
    Friend WithEvents optAllSymbols As System.Windows.Forms.RadioButton
    Friend WithEvents optOneSymbol As System.Windows.Forms.RadioButton
    Public WithEvents fraSearchSettings As System.Windows.Forms.GroupBox
    Public WithEvents lblMutation As System.Windows.Forms.Label
    Public WithEvents txtMutation As System.Windows.Forms.TextBox
    Public WithEvents txtSurvivors As System.Windows.Forms.TextBox
    Public WithEvents txtBins As System.Windows.Forms.TextBox
    Public WithEvents lblSurvivors As System.Windows.Forms.Label
    Public WithEvents lblBins As System.Windows.Forms.Label
    Public WithEvents txtPopulation As System.Windows.Forms.TextBox
    Public WithEvents lblPopulation As System.Windows.Forms.Label
    Friend WithEvents chkAutomatic As System.Windows.Forms.CheckBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.fraDataPeriod = New System.Windows.Forms.GroupBox()
        Me.lblPriorTo = New System.Windows.Forms.Label()
        Me.lblBars = New System.Windows.Forms.Label()
        Me.txtLastDate = New System.Windows.Forms.TextBox()
        Me.txtBarsPriorTo = New System.Windows.Forms.TextBox()
        Me.optCustomDate = New System.Windows.Forms.RadioButton()
        Me.optBacktest = New System.Windows.Forms.RadioButton()
        Me.fraTrainFor = New System.Windows.Forms.GroupBox()
        Me.optBoth = New System.Windows.Forms.RadioButton()
        Me.optShorts = New System.Windows.Forms.RadioButton()
        Me.optLongs = New System.Windows.Forms.RadioButton()
        Me.fraConvergenceSettings = New System.Windows.Forms.GroupBox()
        Me.lblConvergence = New System.Windows.Forms.Label()
        Me.txtConvergence = New System.Windows.Forms.TextBox()
        Me.lblIterations = New System.Windows.Forms.Label()
        Me.txtIterations = New System.Windows.Forms.TextBox()
        Me.chkDataMining = New System.Windows.Forms.CheckBox()
        Me.fraTrainMatrix = New System.Windows.Forms.GroupBox()
        Me.optAllSymbols = New System.Windows.Forms.RadioButton()
        Me.optOneSymbol = New System.Windows.Forms.RadioButton()
        Me.fraSearchSettings = New System.Windows.Forms.GroupBox()
        Me.lblMutation = New System.Windows.Forms.Label()
        Me.txtMutation = New System.Windows.Forms.TextBox()
        Me.txtSurvivors = New System.Windows.Forms.TextBox()
        Me.lblSurvivors = New System.Windows.Forms.Label()
        Me.txtPopulation = New System.Windows.Forms.TextBox()
        Me.lblPopulation = New System.Windows.Forms.Label()
        Me.chkAutomatic = New System.Windows.Forms.CheckBox()
        Me.txtMaxSamples = New System.Windows.Forms.TextBox()
        Me.lblMaxSamples = New System.Windows.Forms.Label()
        Me.txtBins = New System.Windows.Forms.TextBox()
        Me.lblBins = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.ToolTip2 = New System.Windows.Forms.ToolTip(Me.components)
        Me.fraMatrixSettings = New System.Windows.Forms.GroupBox()
        Me.lblWarmup = New System.Windows.Forms.Label()
        Me.txtWarmup = New System.Windows.Forms.TextBox()
        Me.fraDataPeriod.SuspendLayout()
        Me.fraTrainFor.SuspendLayout()
        Me.fraConvergenceSettings.SuspendLayout()
        Me.fraTrainMatrix.SuspendLayout()
        Me.fraSearchSettings.SuspendLayout()
        Me.fraMatrixSettings.SuspendLayout()
        Me.SuspendLayout()
        '
        'fraDataPeriod
        '
        Me.fraDataPeriod.Controls.Add(Me.lblPriorTo)
        Me.fraDataPeriod.Controls.Add(Me.lblBars)
        Me.fraDataPeriod.Controls.Add(Me.txtLastDate)
        Me.fraDataPeriod.Controls.Add(Me.txtBarsPriorTo)
        Me.fraDataPeriod.Controls.Add(Me.optCustomDate)
        Me.fraDataPeriod.Controls.Add(Me.optBacktest)
        Me.fraDataPeriod.Location = New System.Drawing.Point(3, 80)
        Me.fraDataPeriod.Name = "fraDataPeriod"
        Me.fraDataPeriod.Size = New System.Drawing.Size(397, 42)
        Me.fraDataPeriod.TabIndex = 2
        Me.fraDataPeriod.TabStop = False
        Me.fraDataPeriod.Text = "Data Collection Period"
        '
        'lblPriorTo
        '
        Me.lblPriorTo.Location = New System.Drawing.Point(254, 18)
        Me.lblPriorTo.Name = "lblPriorTo"
        Me.lblPriorTo.Size = New System.Drawing.Size(42, 16)
        Me.lblPriorTo.TabIndex = 5
        Me.lblPriorTo.Text = "prior to"
        '
        'lblBars
        '
        Me.lblBars.Location = New System.Drawing.Point(231, 18)
        Me.lblBars.Name = "lblBars"
        Me.lblBars.Size = New System.Drawing.Size(29, 16)
        Me.lblBars.TabIndex = 3
        Me.lblBars.Text = "bars"
        '
        'txtLastDate
        '
        Me.txtLastDate.AcceptsReturn = True
        Me.txtLastDate.BackColor = System.Drawing.SystemColors.Window
        Me.txtLastDate.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtLastDate.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtLastDate.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtLastDate.Location = New System.Drawing.Point(297, 16)
        Me.txtLastDate.MaxLength = 0
        Me.txtLastDate.Name = "txtLastDate"
        Me.txtLastDate.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtLastDate.Size = New System.Drawing.Size(95, 20)
        Me.txtLastDate.TabIndex = 4
        '
        'txtBarsPriorTo
        '
        Me.txtBarsPriorTo.AcceptsReturn = True
        Me.txtBarsPriorTo.BackColor = System.Drawing.SystemColors.Window
        Me.txtBarsPriorTo.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtBarsPriorTo.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBarsPriorTo.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtBarsPriorTo.Location = New System.Drawing.Point(174, 16)
        Me.txtBarsPriorTo.MaxLength = 6
        Me.txtBarsPriorTo.Name = "txtBarsPriorTo"
        Me.txtBarsPriorTo.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtBarsPriorTo.Size = New System.Drawing.Size(56, 20)
        Me.txtBarsPriorTo.TabIndex = 2
        '
        'optCustomDate
        '
        Me.optCustomDate.Location = New System.Drawing.Point(151, 16)
        Me.optCustomDate.Name = "optCustomDate"
        Me.optCustomDate.Size = New System.Drawing.Size(16, 20)
        Me.optCustomDate.TabIndex = 1
        '
        'optBacktest
        '
        Me.optBacktest.Location = New System.Drawing.Point(8, 17)
        Me.optBacktest.Name = "optBacktest"
        Me.optBacktest.Size = New System.Drawing.Size(132, 18)
        Me.optBacktest.TabIndex = 0
        Me.optBacktest.Text = "Use backtest period"
        '
        'fraTrainFor
        '
        Me.fraTrainFor.Controls.Add(Me.optBoth)
        Me.fraTrainFor.Controls.Add(Me.optShorts)
        Me.fraTrainFor.Controls.Add(Me.optLongs)
        Me.fraTrainFor.Location = New System.Drawing.Point(3, 0)
        Me.fraTrainFor.Name = "fraTrainFor"
        Me.fraTrainFor.Size = New System.Drawing.Size(397, 40)
        Me.fraTrainFor.TabIndex = 0
        Me.fraTrainFor.TabStop = False
        Me.fraTrainFor.Text = "Generate Matrix for"
        '
        'optBoth
        '
        Me.optBoth.AccessibleName = ""
        Me.optBoth.Location = New System.Drawing.Point(336, 11)
        Me.optBoth.Name = "optBoth"
        Me.optBoth.Size = New System.Drawing.Size(48, 27)
        Me.optBoth.TabIndex = 2
        Me.optBoth.Text = "Both"
        '
        'optShorts
        '
        Me.optShorts.AccessibleName = ""
        Me.optShorts.Location = New System.Drawing.Point(172, 11)
        Me.optShorts.Name = "optShorts"
        Me.optShorts.Size = New System.Drawing.Size(64, 27)
        Me.optShorts.TabIndex = 1
        Me.optShorts.Text = "Shorts"
        '
        'optLongs
        '
        Me.optLongs.AccessibleName = ""
        Me.optLongs.Location = New System.Drawing.Point(8, 11)
        Me.optLongs.Name = "optLongs"
        Me.optLongs.Size = New System.Drawing.Size(64, 27)
        Me.optLongs.TabIndex = 0
        Me.optLongs.Text = "Longs"
        '
        'fraConvergenceSettings
        '
        Me.fraConvergenceSettings.Controls.Add(Me.lblConvergence)
        Me.fraConvergenceSettings.Controls.Add(Me.txtConvergence)
        Me.fraConvergenceSettings.Controls.Add(Me.lblIterations)
        Me.fraConvergenceSettings.Controls.Add(Me.txtIterations)
        Me.fraConvergenceSettings.Location = New System.Drawing.Point(3, 258)
        Me.fraConvergenceSettings.Name = "fraConvergenceSettings"
        Me.fraConvergenceSettings.Size = New System.Drawing.Size(397, 43)
        Me.fraConvergenceSettings.TabIndex = 5
        Me.fraConvergenceSettings.TabStop = False
        Me.fraConvergenceSettings.Text = "Convergence Settings"
        '
        'lblConvergence
        '
        Me.lblConvergence.BackColor = System.Drawing.SystemColors.Control
        Me.lblConvergence.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblConvergence.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblConvergence.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblConvergence.Location = New System.Drawing.Point(208, 19)
        Me.lblConvergence.Name = "lblConvergence"
        Me.lblConvergence.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblConvergence.Size = New System.Drawing.Size(123, 16)
        Me.lblConvergence.TabIndex = 2
        Me.lblConvergence.Text = "Convergence Iterations:"
        '
        'txtConvergence
        '
        Me.txtConvergence.AcceptsReturn = True
        Me.txtConvergence.BackColor = System.Drawing.SystemColors.Window
        Me.txtConvergence.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtConvergence.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtConvergence.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtConvergence.Location = New System.Drawing.Point(336, 17)
        Me.txtConvergence.MaxLength = 0
        Me.txtConvergence.Name = "txtConvergence"
        Me.txtConvergence.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtConvergence.Size = New System.Drawing.Size(56, 20)
        Me.txtConvergence.TabIndex = 3
        Me.txtConvergence.Text = "100"
        '
        'lblIterations
        '
        Me.lblIterations.BackColor = System.Drawing.SystemColors.Control
        Me.lblIterations.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblIterations.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblIterations.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblIterations.Location = New System.Drawing.Point(8, 19)
        Me.lblIterations.Name = "lblIterations"
        Me.lblIterations.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblIterations.Size = New System.Drawing.Size(84, 16)
        Me.lblIterations.TabIndex = 0
        Me.lblIterations.Text = "Max Iterations:"
        '
        'txtIterations
        '
        Me.txtIterations.AcceptsReturn = True
        Me.txtIterations.BackColor = System.Drawing.SystemColors.Window
        Me.txtIterations.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtIterations.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtIterations.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtIterations.Location = New System.Drawing.Point(100, 17)
        Me.txtIterations.MaxLength = 0
        Me.txtIterations.Name = "txtIterations"
        Me.txtIterations.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtIterations.Size = New System.Drawing.Size(56, 20)
        Me.txtIterations.TabIndex = 1
        Me.txtIterations.Text = "1000"
        '
        'chkDataMining
        '
        Me.chkDataMining.Location = New System.Drawing.Point(234, 18)
        Me.chkDataMining.Name = "chkDataMining"
        Me.chkDataMining.Size = New System.Drawing.Size(159, 19)
        Me.chkDataMining.TabIndex = 5
        Me.chkDataMining.Text = "Perform Data Mining Only"
        '
        'fraTrainMatrix
        '
        Me.fraTrainMatrix.Controls.Add(Me.optAllSymbols)
        Me.fraTrainMatrix.Controls.Add(Me.optOneSymbol)
        Me.fraTrainMatrix.Enabled = False
        Me.fraTrainMatrix.Location = New System.Drawing.Point(3, 39)
        Me.fraTrainMatrix.Name = "fraTrainMatrix"
        Me.fraTrainMatrix.Size = New System.Drawing.Size(397, 40)
        Me.fraTrainMatrix.TabIndex = 1
        Me.fraTrainMatrix.TabStop = False
        Me.fraTrainMatrix.Text = "Train Matrix"
        '
        'optAllSymbols
        '
        Me.optAllSymbols.Location = New System.Drawing.Point(8, 14)
        Me.optAllSymbols.Name = "optAllSymbols"
        Me.optAllSymbols.Size = New System.Drawing.Size(162, 21)
        Me.optAllSymbols.TabIndex = 0
        Me.optAllSymbols.Text = "Global for all Symbols in list"
        '
        'optOneSymbol
        '
        Me.optOneSymbol.Location = New System.Drawing.Point(172, 14)
        Me.optOneSymbol.Name = "optOneSymbol"
        Me.optOneSymbol.Size = New System.Drawing.Size(163, 21)
        Me.optOneSymbol.TabIndex = 1
        Me.optOneSymbol.Text = "Individually for each Symbol"
        '
        'fraSearchSettings
        '
        Me.fraSearchSettings.BackColor = System.Drawing.SystemColors.Control
        Me.fraSearchSettings.Controls.Add(Me.lblMutation)
        Me.fraSearchSettings.Controls.Add(Me.txtMutation)
        Me.fraSearchSettings.Controls.Add(Me.txtSurvivors)
        Me.fraSearchSettings.Controls.Add(Me.lblSurvivors)
        Me.fraSearchSettings.Controls.Add(Me.txtPopulation)
        Me.fraSearchSettings.Controls.Add(Me.lblPopulation)
        Me.fraSearchSettings.Controls.Add(Me.chkAutomatic)
        Me.fraSearchSettings.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraSearchSettings.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraSearchSettings.Location = New System.Drawing.Point(3, 189)
        Me.fraSearchSettings.Name = "fraSearchSettings"
        Me.fraSearchSettings.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraSearchSettings.Size = New System.Drawing.Size(397, 70)
        Me.fraSearchSettings.TabIndex = 4
        Me.fraSearchSettings.TabStop = False
        Me.fraSearchSettings.Text = "Search Settings"
        '
        'lblMutation
        '
        Me.lblMutation.BackColor = System.Drawing.SystemColors.Control
        Me.lblMutation.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblMutation.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMutation.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblMutation.Location = New System.Drawing.Point(243, 45)
        Me.lblMutation.Name = "lblMutation"
        Me.lblMutation.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblMutation.Size = New System.Drawing.Size(81, 16)
        Me.lblMutation.TabIndex = 5
        Me.lblMutation.Text = "Mutation Rate:"
        '
        'txtMutation
        '
        Me.txtMutation.AcceptsReturn = True
        Me.txtMutation.BackColor = System.Drawing.SystemColors.Window
        Me.txtMutation.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtMutation.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMutation.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtMutation.Location = New System.Drawing.Point(336, 43)
        Me.txtMutation.MaxLength = 0
        Me.txtMutation.Name = "txtMutation"
        Me.txtMutation.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMutation.Size = New System.Drawing.Size(56, 20)
        Me.txtMutation.TabIndex = 6
        '
        'txtSurvivors
        '
        Me.txtSurvivors.AcceptsReturn = True
        Me.txtSurvivors.BackColor = System.Drawing.SystemColors.Window
        Me.txtSurvivors.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtSurvivors.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSurvivors.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtSurvivors.Location = New System.Drawing.Point(174, 43)
        Me.txtSurvivors.MaxLength = 0
        Me.txtSurvivors.Name = "txtSurvivors"
        Me.txtSurvivors.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtSurvivors.Size = New System.Drawing.Size(56, 20)
        Me.txtSurvivors.TabIndex = 14
        '
        'lblSurvivors
        '
        Me.lblSurvivors.BackColor = System.Drawing.SystemColors.Control
        Me.lblSurvivors.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblSurvivors.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSurvivors.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblSurvivors.Location = New System.Drawing.Point(8, 46)
        Me.lblSurvivors.Name = "lblSurvivors"
        Me.lblSurvivors.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblSurvivors.Size = New System.Drawing.Size(160, 17)
        Me.lblSurvivors.TabIndex = 13
        Me.lblSurvivors.Text = "Survivors:"
        '
        'txtPopulation
        '
        Me.txtPopulation.AcceptsReturn = True
        Me.txtPopulation.BackColor = System.Drawing.SystemColors.Window
        Me.txtPopulation.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtPopulation.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPopulation.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtPopulation.Location = New System.Drawing.Point(336, 16)
        Me.txtPopulation.MaxLength = 0
        Me.txtPopulation.Name = "txtPopulation"
        Me.txtPopulation.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtPopulation.Size = New System.Drawing.Size(56, 20)
        Me.txtPopulation.TabIndex = 12
        '
        'lblPopulation
        '
        Me.lblPopulation.BackColor = System.Drawing.SystemColors.Control
        Me.lblPopulation.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblPopulation.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPopulation.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblPopulation.Location = New System.Drawing.Point(243, 19)
        Me.lblPopulation.Name = "lblPopulation"
        Me.lblPopulation.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblPopulation.Size = New System.Drawing.Size(92, 16)
        Me.lblPopulation.TabIndex = 11
        Me.lblPopulation.Text = "Population Size: "
        '
        'chkAutomatic
        '
        Me.chkAutomatic.Location = New System.Drawing.Point(11, 20)
        Me.chkAutomatic.Name = "chkAutomatic"
        Me.chkAutomatic.Size = New System.Drawing.Size(92, 16)
        Me.chkAutomatic.TabIndex = 4
        Me.chkAutomatic.Text = "Automatic"
        '
        'txtMaxSamples
        '
        Me.txtMaxSamples.AcceptsReturn = True
        Me.txtMaxSamples.BackColor = System.Drawing.SystemColors.Window
        Me.txtMaxSamples.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtMaxSamples.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMaxSamples.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtMaxSamples.Location = New System.Drawing.Point(100, 41)
        Me.txtMaxSamples.MaxLength = 0
        Me.txtMaxSamples.Name = "txtMaxSamples"
        Me.txtMaxSamples.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMaxSamples.Size = New System.Drawing.Size(56, 20)
        Me.txtMaxSamples.TabIndex = 16
        '
        'lblMaxSamples
        '
        Me.lblMaxSamples.BackColor = System.Drawing.SystemColors.Control
        Me.lblMaxSamples.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblMaxSamples.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMaxSamples.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblMaxSamples.Location = New System.Drawing.Point(8, 44)
        Me.lblMaxSamples.Name = "lblMaxSamples"
        Me.lblMaxSamples.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblMaxSamples.Size = New System.Drawing.Size(92, 16)
        Me.lblMaxSamples.TabIndex = 15
        Me.lblMaxSamples.Text = "Max Samples: "
        '
        'txtBins
        '
        Me.txtBins.AcceptsReturn = True
        Me.txtBins.BackColor = System.Drawing.SystemColors.Window
        Me.txtBins.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtBins.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBins.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtBins.Location = New System.Drawing.Point(100, 15)
        Me.txtBins.MaxLength = 0
        Me.txtBins.Name = "txtBins"
        Me.txtBins.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtBins.Size = New System.Drawing.Size(56, 20)
        Me.txtBins.TabIndex = 10
        '
        'lblBins
        '
        Me.lblBins.BackColor = System.Drawing.SystemColors.Control
        Me.lblBins.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblBins.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBins.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblBins.Location = New System.Drawing.Point(8, 19)
        Me.lblBins.Name = "lblBins"
        Me.lblBins.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblBins.Size = New System.Drawing.Size(86, 16)
        Me.lblBins.TabIndex = 9
        Me.lblBins.Text = "Number of Bins:"
        '
        'fraMatrixSettings
        '
        Me.fraMatrixSettings.Controls.Add(Me.lblWarmup)
        Me.fraMatrixSettings.Controls.Add(Me.txtWarmup)
        Me.fraMatrixSettings.Controls.Add(Me.txtMaxSamples)
        Me.fraMatrixSettings.Controls.Add(Me.chkDataMining)
        Me.fraMatrixSettings.Controls.Add(Me.lblMaxSamples)
        Me.fraMatrixSettings.Controls.Add(Me.lblBins)
        Me.fraMatrixSettings.Controls.Add(Me.txtBins)
        Me.fraMatrixSettings.Location = New System.Drawing.Point(3, 122)
        Me.fraMatrixSettings.Name = "fraMatrixSettings"
        Me.fraMatrixSettings.Size = New System.Drawing.Size(397, 65)
        Me.fraMatrixSettings.TabIndex = 3
        Me.fraMatrixSettings.TabStop = False
        Me.fraMatrixSettings.Text = "Matrix Training Settings"
        '
        'lblWarmup
        '
        Me.lblWarmup.BackColor = System.Drawing.SystemColors.Control
        Me.lblWarmup.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblWarmup.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblWarmup.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblWarmup.Location = New System.Drawing.Point(243, 44)
        Me.lblWarmup.Name = "lblWarmup"
        Me.lblWarmup.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblWarmup.Size = New System.Drawing.Size(59, 16)
        Me.lblWarmup.TabIndex = 18
        Me.lblWarmup.Text = "Warmup:"
        '
        'txtWarmup
        '
        Me.txtWarmup.AcceptsReturn = True
        Me.txtWarmup.BackColor = System.Drawing.SystemColors.Window
        Me.txtWarmup.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtWarmup.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtWarmup.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtWarmup.Location = New System.Drawing.Point(337, 41)
        Me.txtWarmup.MaxLength = 0
        Me.txtWarmup.Name = "txtWarmup"
        Me.txtWarmup.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtWarmup.Size = New System.Drawing.Size(56, 20)
        Me.txtWarmup.TabIndex = 17
        Me.txtWarmup.Text = "10"
        '
        'ctlMatrixSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.Controls.Add(Me.fraMatrixSettings)
        Me.Controls.Add(Me.fraDataPeriod)
        Me.Controls.Add(Me.fraTrainFor)
        Me.Controls.Add(Me.fraConvergenceSettings)
        Me.Controls.Add(Me.fraTrainMatrix)
        Me.Controls.Add(Me.fraSearchSettings)
        Me.Name = "ctlMatrixSettings"
        Me.Size = New System.Drawing.Size(403, 304)
        Me.fraDataPeriod.ResumeLayout(False)
        Me.fraDataPeriod.PerformLayout()
        Me.fraTrainFor.ResumeLayout(False)
        Me.fraConvergenceSettings.ResumeLayout(False)
        Me.fraConvergenceSettings.PerformLayout()
        Me.fraTrainMatrix.ResumeLayout(False)
        Me.fraSearchSettings.ResumeLayout(False)
        Me.fraSearchSettings.PerformLayout()
        Me.fraMatrixSettings.ResumeLayout(False)
        Me.fraMatrixSettings.PerformLayout()
        Me.ResumeLayout(False)

    End Sub


End Class
