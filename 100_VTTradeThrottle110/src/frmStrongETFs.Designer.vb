<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmStrongETFs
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

    ''' <summary>
    ''' The fund selection of CThrottle_StrongETFs (the same three ways as one sector of
    ''' frmSectorSelector), above the base form's throttle settings.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.fraStrongETFs = New System.Windows.Forms.GroupBox
        Me.optSimple = New System.Windows.Forms.RadioButton
        Me.txtGroupSymbol1 = New System.Windows.Forms.TextBox
        Me.txtGroupSymbol2 = New System.Windows.Forms.TextBox
        Me.optMultiPairs = New System.Windows.Forms.RadioButton
        Me.txtMultiPairs = New System.Windows.Forms.TextBox
        Me.optMultiETFs = New System.Windows.Forms.RadioButton
        Me.txtMultiETFs = New System.Windows.Forms.TextBox
        Me.lblMaxETFs = New System.Windows.Forms.Label
        Me.txtMaxETFs = New System.Windows.Forms.TextBox
        Me.lblETFSelector = New System.Windows.Forms.Label
        Me.txtETFSelector = New System.Windows.Forms.TextBox
        Me.fraStrongETFs.SuspendLayout()
        Me.SuspendLayout()
        '
        'ctlThrottleSettings1
        '
        Me.ctlThrottleSettings1.Location = New System.Drawing.Point(4, 271)
        Me.ctlThrottleSettings1.Size = New System.Drawing.Size(612, 192)
        '
        'fraStrongETFs
        '
        Me.fraStrongETFs.Controls.AddRange(New System.Windows.Forms.Control() {Me.optSimple, Me.txtGroupSymbol1, Me.txtGroupSymbol2, Me.optMultiPairs, Me.txtMultiPairs, Me.optMultiETFs, Me.txtMultiETFs, Me.lblMaxETFs, Me.txtMaxETFs, Me.lblETFSelector, Me.txtETFSelector})
        Me.fraStrongETFs.Location = New System.Drawing.Point(4, 144)
        Me.fraStrongETFs.Name = "fraStrongETFs"
        Me.fraStrongETFs.Size = New System.Drawing.Size(606, 124)
        Me.fraStrongETFs.TabStop = False
        Me.fraStrongETFs.Text = "Symbol Selection"
        '
        'optSimple
        '
        Me.optSimple.Checked = True
        Me.optSimple.Location = New System.Drawing.Point(11, 18)
        Me.optSimple.Name = "optSimple"
        Me.optSimple.Size = New System.Drawing.Size(140, 20)
        Me.optSimple.Text = "Group Symbols:"
        Me.txtGroupSymbol1.Location = New System.Drawing.Point(157, 18)
        Me.txtGroupSymbol1.Name = "txtGroupSymbol1"
        Me.txtGroupSymbol1.Size = New System.Drawing.Size(70, 20)
        Me.txtGroupSymbol2.Location = New System.Drawing.Point(233, 18)
        Me.txtGroupSymbol2.Name = "txtGroupSymbol2"
        Me.txtGroupSymbol2.Size = New System.Drawing.Size(70, 20)
        '
        'optMultiPairs
        '
        Me.optMultiPairs.Location = New System.Drawing.Point(11, 44)
        Me.optMultiPairs.Name = "optMultiPairs"
        Me.optMultiPairs.Size = New System.Drawing.Size(140, 20)
        Me.optMultiPairs.Text = "Group Pairs:"
        Me.txtMultiPairs.Location = New System.Drawing.Point(157, 44)
        Me.txtMultiPairs.Name = "txtMultiPairs"
        Me.txtMultiPairs.Size = New System.Drawing.Size(440, 20)
        '
        'optMultiETFs
        '
        Me.optMultiETFs.Location = New System.Drawing.Point(11, 70)
        Me.optMultiETFs.Name = "optMultiETFs"
        Me.optMultiETFs.Size = New System.Drawing.Size(140, 20)
        Me.optMultiETFs.Text = "Multiple Groups:"
        Me.txtMultiETFs.Location = New System.Drawing.Point(157, 70)
        Me.txtMultiETFs.Name = "txtMultiETFs"
        Me.txtMultiETFs.Size = New System.Drawing.Size(300, 20)
        Me.lblMaxETFs.Location = New System.Drawing.Point(463, 73)
        Me.lblMaxETFs.Name = "lblMaxETFs"
        Me.lblMaxETFs.Size = New System.Drawing.Size(80, 13)
        Me.lblMaxETFs.Text = "Max Groups:"
        Me.txtMaxETFs.Location = New System.Drawing.Point(547, 70)
        Me.txtMaxETFs.Name = "txtMaxETFs"
        Me.txtMaxETFs.Size = New System.Drawing.Size(50, 20)
        '
        'txtETFSelector
        '
        Me.lblETFSelector.Location = New System.Drawing.Point(11, 99)
        Me.lblETFSelector.Name = "lblETFSelector"
        Me.lblETFSelector.Size = New System.Drawing.Size(140, 13)
        Me.lblETFSelector.Text = "Indicator:"
        Me.txtETFSelector.Location = New System.Drawing.Point(157, 96)
        Me.txtETFSelector.Name = "txtETFSelector"
        Me.txtETFSelector.Size = New System.Drawing.Size(300, 20)
        '
        'frmStrongETFs
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(896, 526)
        Me.Controls.Add(Me.fraStrongETFs)
        Me.MinimumSize = New System.Drawing.Size(625, 433)
        Me.Name = "frmStrongETFs"
        Me.Text = "frmStrongETFs"
        Me.fraStrongETFs.ResumeLayout(False)
        Me.fraStrongETFs.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents fraStrongETFs As System.Windows.Forms.GroupBox
    Friend WithEvents optSimple As System.Windows.Forms.RadioButton
    Friend WithEvents txtGroupSymbol1 As System.Windows.Forms.TextBox
    Friend WithEvents txtGroupSymbol2 As System.Windows.Forms.TextBox
    Friend WithEvents optMultiPairs As System.Windows.Forms.RadioButton
    Friend WithEvents txtMultiPairs As System.Windows.Forms.TextBox
    Friend WithEvents optMultiETFs As System.Windows.Forms.RadioButton
    Friend WithEvents txtMultiETFs As System.Windows.Forms.TextBox
    Friend WithEvents lblMaxETFs As System.Windows.Forms.Label
    Friend WithEvents txtMaxETFs As System.Windows.Forms.TextBox
    Friend WithEvents lblETFSelector As System.Windows.Forms.Label
    Friend WithEvents txtETFSelector As System.Windows.Forms.TextBox
End Class
