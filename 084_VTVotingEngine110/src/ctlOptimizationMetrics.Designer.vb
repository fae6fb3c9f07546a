<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctlOptimizationMetrics
    Inherits ZenveLor.ctlBase

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents fraOptimization As System.Windows.Forms.GroupBox
    Friend WithEvents panTerm As System.Windows.Forms.Panel
    Friend WithEvents optTermLong As System.Windows.Forms.RadioButton
    Friend WithEvents optTermMedium As System.Windows.Forms.RadioButton
    Friend WithEvents optTermShort As System.Windows.Forms.RadioButton
    Friend WithEvents chkReversingSignals As System.Windows.Forms.CheckBox
    Friend WithEvents lblPerformance As System.Windows.Forms.Label
    Friend WithEvents cmbPerformance As System.Windows.Forms.ComboBox
    Friend WithEvents panNumberBars As System.Windows.Forms.Panel
    Friend WithEvents txtNumBars As System.Windows.Forms.TextBox
    Friend WithEvents lblNumbars As System.Windows.Forms.Label
    Friend WithEvents cmbOptimizeBy As System.Windows.Forms.ComboBox
    Friend WithEvents lblOptimizeBy As System.Windows.Forms.Label
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.fraOptimization = New System.Windows.Forms.GroupBox
        Me.lblOptimizeBy = New System.Windows.Forms.Label
        Me.cmbOptimizeBy = New System.Windows.Forms.ComboBox
        Me.panTerm = New System.Windows.Forms.Panel
        Me.optTermLong = New System.Windows.Forms.RadioButton
        Me.optTermMedium = New System.Windows.Forms.RadioButton
        Me.optTermShort = New System.Windows.Forms.RadioButton
        Me.chkReversingSignals = New System.Windows.Forms.CheckBox
        Me.lblPerformance = New System.Windows.Forms.Label
        Me.cmbPerformance = New System.Windows.Forms.ComboBox
        Me.panNumberBars = New System.Windows.Forms.Panel
        Me.txtNumBars = New System.Windows.Forms.TextBox
        Me.lblNumbars = New System.Windows.Forms.Label
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.fraOptimization.SuspendLayout()
        Me.panTerm.SuspendLayout()
        Me.panNumberBars.SuspendLayout()
        Me.SuspendLayout()
        '
        'fraOptimization
        '
        Me.fraOptimization.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraOptimization.Controls.Add(Me.lblOptimizeBy)
        Me.fraOptimization.Controls.Add(Me.cmbOptimizeBy)
        Me.fraOptimization.Controls.Add(Me.panTerm)
        Me.fraOptimization.Controls.Add(Me.chkReversingSignals)
        Me.fraOptimization.Controls.Add(Me.lblPerformance)
        Me.fraOptimization.Controls.Add(Me.cmbPerformance)
        Me.fraOptimization.Controls.Add(Me.panNumberBars)
        Me.fraOptimization.Location = New System.Drawing.Point(0, 0)
        Me.fraOptimization.Name = "fraOptimization"
        Me.fraOptimization.Size = New System.Drawing.Size(360, 96)
        Me.fraOptimization.TabIndex = 0
        Me.fraOptimization.TabStop = False
        Me.fraOptimization.Text = "Performance Settings"
        '
        'lblOptimizeBy
        '
        Me.lblOptimizeBy.Location = New System.Drawing.Point(8, 72)
        Me.lblOptimizeBy.Name = "lblOptimizeBy"
        Me.lblOptimizeBy.Size = New System.Drawing.Size(156, 16)
        Me.lblOptimizeBy.TabIndex = 7
        Me.lblOptimizeBy.Text = "Optimize Using:"
        '
        'cmbOptimizeBy
        '
        Me.cmbOptimizeBy.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbOptimizeBy.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbOptimizeBy.Location = New System.Drawing.Point(176, 68)
        Me.cmbOptimizeBy.Name = "cmbOptimizeBy"
        Me.cmbOptimizeBy.Size = New System.Drawing.Size(176, 21)
        Me.cmbOptimizeBy.TabIndex = 8
        '
        'panTerm
        '
        Me.panTerm.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.panTerm.Controls.Add(Me.optTermLong)
        Me.panTerm.Controls.Add(Me.optTermMedium)
        Me.panTerm.Controls.Add(Me.optTermShort)
        Me.panTerm.Location = New System.Drawing.Point(176, 44)
        Me.panTerm.Name = "panTerm"
        Me.panTerm.Size = New System.Drawing.Size(176, 20)
        Me.panTerm.TabIndex = 4
        '
        'optTermLong
        '
        Me.optTermLong.AutoCheck = False
        Me.optTermLong.Location = New System.Drawing.Point(124, 4)
        Me.optTermLong.Name = "optTermLong"
        Me.optTermLong.Size = New System.Drawing.Size(56, 16)
        Me.optTermLong.TabIndex = 7
        Me.optTermLong.Text = "&Long"
        '
        'optTermMedium
        '
        Me.optTermMedium.AutoCheck = False
        Me.optTermMedium.Location = New System.Drawing.Point(56, 4)
        Me.optTermMedium.Name = "optTermMedium"
        Me.optTermMedium.Size = New System.Drawing.Size(72, 16)
        Me.optTermMedium.TabIndex = 6
        Me.optTermMedium.Text = "&Medium"
        '
        'optTermShort
        '
        Me.optTermShort.AutoCheck = False
        Me.optTermShort.Location = New System.Drawing.Point(4, 4)
        Me.optTermShort.Name = "optTermShort"
        Me.optTermShort.Size = New System.Drawing.Size(52, 16)
        Me.optTermShort.TabIndex = 5
        Me.optTermShort.Text = "&Short"
        '
        'chkReversingSignals
        '
        Me.chkReversingSignals.AutoCheck = False
        Me.chkReversingSignals.Location = New System.Drawing.Point(8, 44)
        Me.chkReversingSignals.Name = "chkReversingSignals"
        Me.chkReversingSignals.Size = New System.Drawing.Size(156, 20)
        Me.chkReversingSignals.TabIndex = 3
        Me.chkReversingSignals.Text = "Use Reversing Signals"
        '
        'lblPerformance
        '
        Me.lblPerformance.Location = New System.Drawing.Point(8, 18)
        Me.lblPerformance.Name = "lblPerformance"
        Me.lblPerformance.Size = New System.Drawing.Size(156, 14)
        Me.lblPerformance.TabIndex = 1
        Me.lblPerformance.Text = "Performance Metric:"
        '
        'cmbPerformance
        '
        Me.cmbPerformance.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbPerformance.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPerformance.Location = New System.Drawing.Point(176, 16)
        Me.cmbPerformance.Name = "cmbPerformance"
        Me.cmbPerformance.Size = New System.Drawing.Size(176, 21)
        Me.cmbPerformance.TabIndex = 2
        '
        'panNumberBars
        '
        Me.panNumberBars.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.panNumberBars.Controls.Add(Me.txtNumBars)
        Me.panNumberBars.Controls.Add(Me.lblNumbars)
        Me.panNumberBars.Location = New System.Drawing.Point(176, 120)
        Me.panNumberBars.Name = "panNumberBars"
        Me.panNumberBars.Size = New System.Drawing.Size(180, 20)
        Me.panNumberBars.TabIndex = 3
        '
        'txtNumBars
        '
        Me.txtNumBars.Location = New System.Drawing.Point(136, 0)
        Me.txtNumBars.MaxLength = 5
        Me.txtNumBars.Name = "txtNumBars"
        Me.txtNumBars.Size = New System.Drawing.Size(40, 20)
        Me.txtNumBars.TabIndex = 4
        Me.txtNumBars.Text = "5"
        '
        'lblNumbars
        '
        Me.lblNumbars.Location = New System.Drawing.Point(0, 4)
        Me.lblNumbars.Name = "lblNumbars"
        Me.lblNumbars.Size = New System.Drawing.Size(104, 16)
        Me.lblNumbars.TabIndex = 0
        Me.lblNumbars.Text = "Number of Bars:"
        '
        'ctlOptimizationMetrics
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.Controls.Add(Me.fraOptimization)
        Me.Name = "ctlOptimizationMetrics"
        Me.Size = New System.Drawing.Size(360, 100)
        Me.fraOptimization.ResumeLayout(False)
        Me.panTerm.ResumeLayout(False)
        Me.panNumberBars.ResumeLayout(False)
        Me.panNumberBars.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
End Class
