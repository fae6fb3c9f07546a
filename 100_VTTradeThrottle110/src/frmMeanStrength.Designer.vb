<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMeanStrength
    Inherits VelnoMex.frmThrottleBase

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
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.txtVBATrend = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtVBATiming = New System.Windows.Forms.TextBox
        Me.txtVBASafety = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtMaxSymbols = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.pnlTradeControls.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdSave
        '
        Me.cmdSave.Location = New System.Drawing.Point(734, 497)
        '
        'lblOVWarningLabel
        '
        Me.lblOVWarningLabel.Location = New System.Drawing.Point(9, 473)
        '
        'lblWarnings
        '
        Me.lblWarnings.Location = New System.Drawing.Point(161, 473)
        Me.lblWarnings.Size = New System.Drawing.Size(728, 18)
        Me.lblWarnings.Text = "Interval bars needs to be a positive number."
        '
        'cmdClose
        '
        Me.cmdClose.Location = New System.Drawing.Point(815, 497)
        '
        'ctlThrottleSettings1
        '
        Me.ctlThrottleSettings1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ctlThrottleSettings1.Location = New System.Drawing.Point(4, 271)
        Me.ctlThrottleSettings1.Size = New System.Drawing.Size(612, 192)
        '
        'cmdSaveAs
        '
        Me.cmdSaveAs.Location = New System.Drawing.Point(653, 497)
        '
        'ctlPrivoTraMarketStates1
        '
        Me.ctlPrivoTraMarketStates1.Location = New System.Drawing.Point(613, 129)
        Me.ctlPrivoTraMarketStates1.Size = New System.Drawing.Size(279, 331)
        '
        'cmdDebug
        '
        Me.cmdDebug.Location = New System.Drawing.Point(572, 497)
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txtMaxSymbols)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.txtVBATrend)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.txtVBATiming)
        Me.GroupBox1.Controls.Add(Me.txtVBASafety)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Location = New System.Drawing.Point(4, 164)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(606, 101)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Symbol Selection"
        '
        'txtVBATrend
        '
        Me.txtVBATrend.Location = New System.Drawing.Point(157, 71)
        Me.txtVBATrend.Name = "txtVBATrend"
        Me.txtVBATrend.Size = New System.Drawing.Size(152, 20)
        Me.txtVBATrend.TabIndex = 47
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(11, 74)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(60, 13)
        Me.Label3.TabIndex = 46
        Me.Label3.Text = "Indicator 3:"
        '
        'txtVBATiming
        '
        Me.txtVBATiming.Location = New System.Drawing.Point(157, 45)
        Me.txtVBATiming.Name = "txtVBATiming"
        Me.txtVBATiming.Size = New System.Drawing.Size(152, 20)
        Me.txtVBATiming.TabIndex = 45
        '
        'txtVBASafety
        '
        Me.txtVBASafety.Location = New System.Drawing.Point(157, 19)
        Me.txtVBASafety.Name = "txtVBASafety"
        Me.txtVBASafety.Size = New System.Drawing.Size(152, 20)
        Me.txtVBASafety.TabIndex = 44
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(11, 48)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(60, 13)
        Me.Label2.TabIndex = 43
        Me.Label2.Text = "Indicator 2:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(11, 22)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(60, 13)
        Me.Label1.TabIndex = 42
        Me.Label1.Text = "Indicator 1:"
        '
        'txtMaxSymbols
        '
        Me.txtMaxSymbols.Location = New System.Drawing.Point(423, 19)
        Me.txtMaxSymbols.Name = "txtMaxSymbols"
        Me.txtMaxSymbols.Size = New System.Drawing.Size(67, 20)
        Me.txtMaxSymbols.TabIndex = 49
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(345, 22)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(72, 13)
        Me.Label4.TabIndex = 48
        Me.Label4.Text = "Max Symbols:"
        '
        'frmMeanStrength
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(896, 526)
        Me.Controls.Add(Me.GroupBox1)
        Me.MinimumSize = New System.Drawing.Size(625, 433)
        Me.Name = "frmMeanStrength"
        Me.Text = "frmMeanStrength"
        Me.Controls.SetChildIndex(Me.lblOVSwitchingInterval, 0)
        Me.Controls.SetChildIndex(Me.pnlTradeControls, 0)
        Me.Controls.SetChildIndex(Me.cmdDebug, 0)
        Me.Controls.SetChildIndex(Me.lineSeparator, 0)
        Me.Controls.SetChildIndex(Me.ctlPrivoTraMarketStates1, 0)
        Me.Controls.SetChildIndex(Me.lblMaxPercOfEquity, 0)
        Me.Controls.SetChildIndex(Me.txtMaxPercEquity, 0)
        Me.Controls.SetChildIndex(Me.lblOVWarningLabel, 0)
        Me.Controls.SetChildIndex(Me.lblOVName, 0)
        Me.Controls.SetChildIndex(Me.pnlTimeframe, 0)
        Me.Controls.SetChildIndex(Me.cmbName, 0)
        Me.Controls.SetChildIndex(Me.cmdSaveAs, 0)
        Me.Controls.SetChildIndex(Me.GroupBox1, 0)
        Me.Controls.SetChildIndex(Me.cmdClose, 0)
        Me.Controls.SetChildIndex(Me.lblWarnings, 0)
        Me.Controls.SetChildIndex(Me.cmdSave, 0)
        Me.Controls.SetChildIndex(Me.ctlThrottleSettings1, 0)
        Me.pnlTradeControls.ResumeLayout(False)
        Me.pnlTradeControls.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents txtVBATiming As System.Windows.Forms.TextBox
    Friend WithEvents txtVBASafety As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtVBATrend As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtMaxSymbols As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
End Class
