<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTimingAndSafety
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
        Me.txtVBATiming = New System.Windows.Forms.TextBox
        Me.txtVBASafety = New System.Windows.Forms.TextBox
        Me.lblTrend = New System.Windows.Forms.Label
        Me.lblTiming = New System.Windows.Forms.Label
        Me.lblSafety = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.hscTrend = New System.Windows.Forms.HScrollBar
        Me.Label2 = New System.Windows.Forms.Label
        Me.hscTiming = New System.Windows.Forms.HScrollBar
        Me.Label1 = New System.Windows.Forms.Label
        Me.hscSafety = New System.Windows.Forms.HScrollBar
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdSave
        '
        Me.cmdSave.Location = New System.Drawing.Point(820, 512)
        '
        'lblOVWarningLabel
        '
        Me.lblOVWarningLabel.Location = New System.Drawing.Point(6, 481)
        '
        'lblWarnings
        '
        Me.lblWarnings.Location = New System.Drawing.Point(154, 481)
        Me.lblWarnings.Size = New System.Drawing.Size(822, 18)
        Me.lblWarnings.Text = "Interval bars needs to be a positive number."
        '
        'cmdClose
        '
        Me.cmdClose.Location = New System.Drawing.Point(901, 512)
        '
        'ctlThrottleSettings1
        '
        Me.ctlThrottleSettings1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ctlThrottleSettings1.Location = New System.Drawing.Point(3, 278)
        '
        'cmdSaveAs
        '
        Me.cmdSaveAs.Location = New System.Drawing.Point(739, 512)
        '
        'ctlPrivoTraMarketStates1
        '
        Me.ctlPrivoTraMarketStates1.Location = New System.Drawing.Point(613, 129)
        Me.ctlPrivoTraMarketStates1.Size = New System.Drawing.Size(367, 340)
        '
        'lineSeparator
        '
        Me.lineSeparator.Size = New System.Drawing.Size(964, 1)
        '
        'cmdDebug
        '
        Me.cmdDebug.Location = New System.Drawing.Point(658, 512)
        Me.cmdDebug.Visible = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txtVBATrend)
        Me.GroupBox1.Controls.Add(Me.txtVBATiming)
        Me.GroupBox1.Controls.Add(Me.txtVBASafety)
        Me.GroupBox1.Controls.Add(Me.lblTrend)
        Me.GroupBox1.Controls.Add(Me.lblTiming)
        Me.GroupBox1.Controls.Add(Me.lblSafety)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.hscTrend)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.hscTiming)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.hscSafety)
        Me.GroupBox1.Location = New System.Drawing.Point(4, 166)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(611, 106)
        Me.GroupBox1.TabIndex = 16
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Symbol Selection"
        '
        'txtVBATrend
        '
        Me.txtVBATrend.Location = New System.Drawing.Point(154, 71)
        Me.txtVBATrend.Name = "txtVBATrend"
        Me.txtVBATrend.Size = New System.Drawing.Size(152, 20)
        Me.txtVBATrend.TabIndex = 42
        '
        'txtVBATiming
        '
        Me.txtVBATiming.Location = New System.Drawing.Point(154, 45)
        Me.txtVBATiming.Name = "txtVBATiming"
        Me.txtVBATiming.Size = New System.Drawing.Size(152, 20)
        Me.txtVBATiming.TabIndex = 41
        '
        'txtVBASafety
        '
        Me.txtVBASafety.Location = New System.Drawing.Point(154, 19)
        Me.txtVBASafety.Name = "txtVBASafety"
        Me.txtVBASafety.Size = New System.Drawing.Size(152, 20)
        Me.txtVBASafety.TabIndex = 40
        '
        'lblTrend
        '
        Me.lblTrend.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTrend.Location = New System.Drawing.Point(580, 75)
        Me.lblTrend.Name = "lblTrend"
        Me.lblTrend.Size = New System.Drawing.Size(25, 13)
        Me.lblTrend.TabIndex = 23
        Me.lblTrend.Text = "100"
        '
        'lblTiming
        '
        Me.lblTiming.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTiming.Location = New System.Drawing.Point(580, 49)
        Me.lblTiming.Name = "lblTiming"
        Me.lblTiming.Size = New System.Drawing.Size(25, 13)
        Me.lblTiming.TabIndex = 22
        Me.lblTiming.Text = "100"
        '
        'lblSafety
        '
        Me.lblSafety.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSafety.Location = New System.Drawing.Point(580, 23)
        Me.lblSafety.Name = "lblSafety"
        Me.lblSafety.Size = New System.Drawing.Size(25, 13)
        Me.lblSafety.TabIndex = 21
        Me.lblSafety.Text = "100"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(8, 74)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(38, 13)
        Me.Label3.TabIndex = 20
        Me.Label3.Text = "Trend:"
        '
        'hscTrend
        '
        Me.hscTrend.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.hscTrend.LargeChange = 1
        Me.hscTrend.Location = New System.Drawing.Point(336, 73)
        Me.hscTrend.Name = "hscTrend"
        Me.hscTrend.Size = New System.Drawing.Size(239, 18)
        Me.hscTrend.TabIndex = 19
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(8, 48)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(41, 13)
        Me.Label2.TabIndex = 18
        Me.Label2.Text = "Timing:"
        '
        'hscTiming
        '
        Me.hscTiming.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.hscTiming.LargeChange = 1
        Me.hscTiming.Location = New System.Drawing.Point(336, 47)
        Me.hscTiming.Name = "hscTiming"
        Me.hscTiming.Size = New System.Drawing.Size(239, 18)
        Me.hscTiming.TabIndex = 17
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(8, 22)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(40, 13)
        Me.Label1.TabIndex = 16
        Me.Label1.Text = "Safety:"
        '
        'hscSafety
        '
        Me.hscSafety.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.hscSafety.LargeChange = 1
        Me.hscSafety.Location = New System.Drawing.Point(336, 21)
        Me.hscSafety.Name = "hscSafety"
        Me.hscSafety.Size = New System.Drawing.Size(239, 18)
        Me.hscSafety.TabIndex = 15
        '
        'frmTimingAndSafety
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(982, 538)
        Me.Controls.Add(Me.GroupBox1)
        Me.Name = "frmTimingAndSafety"
        Me.Text = "Timing and Safety"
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
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents lblTrend As System.Windows.Forms.Label
    Friend WithEvents lblTiming As System.Windows.Forms.Label
    Friend WithEvents lblSafety As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents hscTrend As System.Windows.Forms.HScrollBar
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents hscTiming As System.Windows.Forms.HScrollBar
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents hscSafety As System.Windows.Forms.HScrollBar
    Friend WithEvents txtVBATrend As System.Windows.Forms.TextBox
    Friend WithEvents txtVBATiming As System.Windows.Forms.TextBox
    Friend WithEvents txtVBASafety As System.Windows.Forms.TextBox
End Class
