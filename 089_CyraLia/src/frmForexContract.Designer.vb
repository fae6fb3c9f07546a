<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmForexContract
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
        Me.cmbSpotForwardRate = New System.Windows.Forms.ComboBox()
        Me.lblSpotForwardRate = New System.Windows.Forms.Label()
        Me.lblContributor = New System.Windows.Forms.Label()
        Me.cmbContributor = New System.Windows.Forms.ComboBox()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.lblContractSymbolLabel = New System.Windows.Forms.Label()
        Me.lblContractSymbol = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'cmbSpotForwardRate
        '
        Me.cmbSpotForwardRate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSpotForwardRate.FormattingEnabled = True
        Me.cmbSpotForwardRate.Location = New System.Drawing.Point(145, 12)
        Me.cmbSpotForwardRate.Name = "cmbSpotForwardRate"
        Me.cmbSpotForwardRate.Size = New System.Drawing.Size(122, 21)
        Me.cmbSpotForwardRate.TabIndex = 1
        '
        'lblSpotForwardRate
        '
        Me.lblSpotForwardRate.AutoSize = True
        Me.lblSpotForwardRate.Location = New System.Drawing.Point(12, 15)
        Me.lblSpotForwardRate.Name = "lblSpotForwardRate"
        Me.lblSpotForwardRate.Size = New System.Drawing.Size(129, 13)
        Me.lblSpotForwardRate.TabIndex = 0
        Me.lblSpotForwardRate.Text = "Spot/Forward Rate Code:"
        '
        'lblContributor
        '
        Me.lblContributor.AutoSize = True
        Me.lblContributor.Location = New System.Drawing.Point(12, 42)
        Me.lblContributor.Name = "lblContributor"
        Me.lblContributor.Size = New System.Drawing.Size(61, 13)
        Me.lblContributor.TabIndex = 2
        Me.lblContributor.Text = "Contributor:"
        '
        'cmbContributor
        '
        Me.cmbContributor.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbContributor.FormattingEnabled = True
        Me.cmbContributor.Location = New System.Drawing.Point(145, 39)
        Me.cmbContributor.Name = "cmbContributor"
        Me.cmbContributor.Size = New System.Drawing.Size(297, 21)
        Me.cmbContributor.TabIndex = 3
        '
        'cmdOK
        '
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.Location = New System.Drawing.Point(266, 73)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(85, 24)
        Me.cmdOK.TabIndex = 6
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(357, 73)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(85, 24)
        Me.cmdCancel.TabIndex = 7
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'lblContractSymbolLabel
        '
        Me.lblContractSymbolLabel.AutoSize = True
        Me.lblContractSymbolLabel.Location = New System.Drawing.Point(12, 79)
        Me.lblContractSymbolLabel.Name = "lblContractSymbolLabel"
        Me.lblContractSymbolLabel.Size = New System.Drawing.Size(87, 13)
        Me.lblContractSymbolLabel.TabIndex = 4
        Me.lblContractSymbolLabel.Text = "Contract Symbol:"
        '
        'lblContractSymbol
        '
        Me.lblContractSymbol.AutoSize = True
        Me.lblContractSymbol.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblContractSymbol.Location = New System.Drawing.Point(142, 79)
        Me.lblContractSymbol.Name = "lblContractSymbol"
        Me.lblContractSymbol.Size = New System.Drawing.Size(30, 13)
        Me.lblContractSymbol.TabIndex = 5
        Me.lblContractSymbol.Text = "N/A"
        '
        'frmForexContract
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(454, 107)
        Me.Controls.Add(Me.lblContractSymbol)
        Me.Controls.Add(Me.lblContractSymbolLabel)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.lblContributor)
        Me.Controls.Add(Me.cmbContributor)
        Me.Controls.Add(Me.lblSpotForwardRate)
        Me.Controls.Add(Me.cmbSpotForwardRate)
        Me.Name = "frmForexContract"
        Me.Text = "Forex Contract to Add"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmbSpotForwardRate As System.Windows.Forms.ComboBox
    Friend WithEvents lblSpotForwardRate As System.Windows.Forms.Label
    Friend WithEvents lblContributor As System.Windows.Forms.Label
    Friend WithEvents cmbContributor As System.Windows.Forms.ComboBox
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents lblContractSymbolLabel As System.Windows.Forms.Label
    Friend WithEvents lblContractSymbol As System.Windows.Forms.Label
End Class
