<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmCDKeys
	Inherits ZenveLor.frmBase

	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	Friend WithEvents lblCDkeys As System.Windows.Forms.Label
	Friend WithEvents chkAsk As System.Windows.Forms.CheckBox
	Friend WithEvents cmdYes As System.Windows.Forms.Button
	Friend WithEvents cmdNo As System.Windows.Forms.Button

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me.lblCDkeys = New System.Windows.Forms.Label
		Me.chkAsk = New System.Windows.Forms.CheckBox
		Me.cmdYes = New System.Windows.Forms.Button
		Me.cmdNo = New System.Windows.Forms.Button
		Me.SuspendLayout()
		'
		'lblCDkeys
		'
		Me.lblCDkeys.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
					Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
		Me.lblCDkeys.Location = New System.Drawing.Point(8, 8)
		Me.lblCDkeys.Name = "lblCDkeys"
		Me.lblCDkeys.Size = New System.Drawing.Size(338, 50)
		Me.lblCDkeys.TabIndex = 0
		Me.lblCDkeys.Text = "Label1"
		'
		'chkAsk
		'
		Me.chkAsk.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.chkAsk.Location = New System.Drawing.Point(8, 66)
		Me.chkAsk.Name = "chkAsk"
		Me.chkAsk.Size = New System.Drawing.Size(344, 32)
		Me.chkAsk.TabIndex = 1
		Me.chkAsk.Text = "CheckBox1"
		'
		'cmdYes
		'
		Me.cmdYes.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.cmdYes.DialogResult = System.Windows.Forms.DialogResult.Yes
		Me.cmdYes.Location = New System.Drawing.Point(80, 106)
		Me.cmdYes.Name = "cmdYes"
		Me.cmdYes.Size = New System.Drawing.Size(80, 24)
		Me.cmdYes.TabIndex = 2
		Me.cmdYes.Text = "&Yes"
		'
		'cmdNo
		'
		Me.cmdNo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.cmdNo.DialogResult = System.Windows.Forms.DialogResult.No
		Me.cmdNo.Location = New System.Drawing.Point(192, 106)
		Me.cmdNo.Name = "cmdNo"
		Me.cmdNo.Size = New System.Drawing.Size(80, 24)
		Me.cmdNo.TabIndex = 3
		Me.cmdNo.Text = "&No"
		'
		'frmCDKeys
		'
		Me.AcceptButton = Me.cmdYes
		Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
		Me.CancelButton = Me.cmdNo
		Me.ClientSize = New System.Drawing.Size(354, 136)
		Me.Controls.Add(Me.cmdNo)
		Me.Controls.Add(Me.cmdYes)
		Me.Controls.Add(Me.chkAsk)
		Me.Controls.Add(Me.lblCDkeys)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmCDKeys"
		Me.Text = "New Library Found"
		Me.TopMost = True
		Me.ResumeLayout(False)

	End Sub

End Class
