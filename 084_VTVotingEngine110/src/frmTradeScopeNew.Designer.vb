Partial Class frmTradeScopeNew
	Inherits ZenveLor.frmBase
	
	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub
	
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Friend WithEvents lblStrategyName As System.Windows.Forms.Label
	Friend WithEvents txtTradeScopeName As System.Windows.Forms.TextBox
	Friend WithEvents lblBaseStrategy As System.Windows.Forms.Label
	Friend WithEvents cmbTradeScopeBase As System.Windows.Forms.ComboBox
	Friend WithEvents cmdOK As System.Windows.Forms.Button
	Friend WithEvents cmdCancel As System.Windows.Forms.Button
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()>  Private Sub InitializeComponent()
        Me.lblBaseStrategy = New System.Windows.Forms.Label()
        Me.lblStrategyName = New System.Windows.Forms.Label()
        Me.cmbTradeScopeBase = New System.Windows.Forms.ComboBox()
        Me.txtTradeScopeName = New System.Windows.Forms.TextBox()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblBaseStrategy
        '
        Me.lblBaseStrategy.Location = New System.Drawing.Point(8, 12)
        Me.lblBaseStrategy.Name = "lblBaseStrategy"
        Me.lblBaseStrategy.Size = New System.Drawing.Size(134, 16)
        Me.lblBaseStrategy.TabIndex = 0
        Me.lblBaseStrategy.Text = "Base the TradeScope on:"
        '
        'lblStrategyName
        '
        Me.lblStrategyName.Location = New System.Drawing.Point(8, 44)
        Me.lblStrategyName.Name = "lblStrategyName"
        Me.lblStrategyName.Size = New System.Drawing.Size(120, 16)
        Me.lblStrategyName.TabIndex = 1
        Me.lblStrategyName.Text = "TradeScope Name:"
        '
        'cmbTradeScopeBase
        '
        Me.cmbTradeScopeBase.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTradeScopeBase.Location = New System.Drawing.Point(148, 8)
        Me.cmbTradeScopeBase.Name = "cmbTradeScopeBase"
        Me.cmbTradeScopeBase.Size = New System.Drawing.Size(168, 21)
        Me.cmbTradeScopeBase.TabIndex = 2
        '
        'txtTradeScopeName
        '
        Me.txtTradeScopeName.Location = New System.Drawing.Point(148, 40)
        Me.txtTradeScopeName.MaxLength = 32
        Me.txtTradeScopeName.Name = "txtTradeScopeName"
        Me.txtTradeScopeName.Size = New System.Drawing.Size(168, 20)
        Me.txtTradeScopeName.TabIndex = 3
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(252, 72)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(64, 24)
        Me.cmdOK.TabIndex = 5
        Me.cmdOK.Text = "&OK"
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.Location = New System.Drawing.Point(184, 72)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(64, 24)
        Me.cmdCancel.TabIndex = 6
        Me.cmdCancel.Text = "&Cancel"
        '
        'frmTradeScopeNew
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.ClientSize = New System.Drawing.Size(324, 102)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.txtTradeScopeName)
        Me.Controls.Add(Me.cmbTradeScopeBase)
        Me.Controls.Add(Me.lblStrategyName)
        Me.Controls.Add(Me.lblBaseStrategy)
        Me.Name = "frmTradeScopeNew"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "New TradeScope"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
