<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMoneyZone
    Inherits ZenveLor.frmBase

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
        Me.components = New System.ComponentModel.Container
        Me.cmdClose = New System.Windows.Forms.Button
        Me.cmdSettings = New System.Windows.Forms.Button
        Me.picMoneyZone = New System.Windows.Forms.PictureBox
        Me.cmdAnalyze = New System.Windows.Forms.Button
        Me.txtSymbol = New System.Windows.Forms.TextBox
        Me.lblSymbol = New System.Windows.Forms.Label
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.chkDisplayChart = New System.Windows.Forms.CheckBox
        Me.chkDisplayVAP = New System.Windows.Forms.CheckBox
        CType(Me.picMoneyZone, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdClose
        '
        Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdClose.Location = New System.Drawing.Point(886, 415)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(64, 26)
        Me.cmdClose.TabIndex = 13
        Me.cmdClose.Text = "Close"
        Me.cmdClose.UseVisualStyleBackColor = True
        '
        'cmdSettings
        '
        Me.cmdSettings.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdSettings.Location = New System.Drawing.Point(3, 415)
        Me.cmdSettings.Name = "cmdSettings"
        Me.cmdSettings.Size = New System.Drawing.Size(94, 26)
        Me.cmdSettings.TabIndex = 9
        Me.cmdSettings.Text = "Edit Settings"
        Me.cmdSettings.UseVisualStyleBackColor = True
        '
        'picMoneyZone
        '
        Me.picMoneyZone.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picMoneyZone.BackColor = System.Drawing.SystemColors.Control
        Me.picMoneyZone.Location = New System.Drawing.Point(3, 9)
        Me.picMoneyZone.Name = "picMoneyZone"
        Me.picMoneyZone.Size = New System.Drawing.Size(947, 397)
        Me.picMoneyZone.TabIndex = 1
        Me.picMoneyZone.TabStop = False
        '
        'cmdAnalyze
        '
        Me.cmdAnalyze.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAnalyze.Location = New System.Drawing.Point(815, 415)
        Me.cmdAnalyze.Name = "cmdAnalyze"
        Me.cmdAnalyze.Size = New System.Drawing.Size(64, 26)
        Me.cmdAnalyze.TabIndex = 12
        Me.cmdAnalyze.Text = "Analyze"
        Me.cmdAnalyze.UseVisualStyleBackColor = True
        '
        'txtSymbol
        '
        Me.txtSymbol.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSymbol.Location = New System.Drawing.Point(759, 419)
        Me.txtSymbol.Name = "txtSymbol"
        Me.txtSymbol.Size = New System.Drawing.Size(50, 20)
        Me.txtSymbol.TabIndex = 11
        '
        'lblSymbol
        '
        Me.lblSymbol.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSymbol.AutoSize = True
        Me.lblSymbol.Location = New System.Drawing.Point(709, 422)
        Me.lblSymbol.Name = "lblSymbol"
        Me.lblSymbol.Size = New System.Drawing.Size(44, 13)
        Me.lblSymbol.TabIndex = 10
        Me.lblSymbol.Text = "Symbol:"
        '
        'chkDisplayChart
        '
        Me.chkDisplayChart.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkDisplayChart.AutoSize = True
        Me.chkDisplayChart.Location = New System.Drawing.Point(103, 409)
        Me.chkDisplayChart.Name = "chkDisplayChart"
        Me.chkDisplayChart.Size = New System.Drawing.Size(88, 17)
        Me.chkDisplayChart.TabIndex = 14
        Me.chkDisplayChart.Text = "Display Chart"
        Me.chkDisplayChart.UseVisualStyleBackColor = True
        '
        'chkDisplayVAP
        '
        Me.chkDisplayVAP.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkDisplayVAP.AutoSize = True
        Me.chkDisplayVAP.Location = New System.Drawing.Point(103, 426)
        Me.chkDisplayVAP.Name = "chkDisplayVAP"
        Me.chkDisplayVAP.Size = New System.Drawing.Size(137, 17)
        Me.chkDisplayVAP.TabIndex = 15
        Me.chkDisplayVAP.Text = "Display Volume at Price"
        Me.chkDisplayVAP.UseVisualStyleBackColor = True
        '
        'frmMoneyZone
        '
        Me.AcceptButton = Me.cmdAnalyze
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(955, 445)
        Me.Controls.Add(Me.chkDisplayVAP)
        Me.Controls.Add(Me.chkDisplayChart)
        Me.Controls.Add(Me.picMoneyZone)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.cmdSettings)
        Me.Controls.Add(Me.cmdAnalyze)
        Me.Controls.Add(Me.txtSymbol)
        Me.Controls.Add(Me.lblSymbol)
        Me.Name = "frmMoneyZone"
        Me.Text = "frmMoneyZone"
        CType(Me.picMoneyZone, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents cmdSettings As System.Windows.Forms.Button
    Friend WithEvents cmdAnalyze As System.Windows.Forms.Button
    Friend WithEvents txtSymbol As System.Windows.Forms.TextBox
    Friend WithEvents lblSymbol As System.Windows.Forms.Label
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents picMoneyZone As System.Windows.Forms.PictureBox
    Friend WithEvents chkDisplayChart As System.Windows.Forms.CheckBox
    Friend WithEvents chkDisplayVAP As System.Windows.Forms.CheckBox
End Class
