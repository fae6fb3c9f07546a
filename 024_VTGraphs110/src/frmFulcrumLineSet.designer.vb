<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmFulcrumLineSet
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents cmdChangeTradingCushionLineColor As System.Windows.Forms.Button
	Public WithEvents txtTradingCushionLineColor As System.Windows.Forms.TextBox
	Public WithEvents cmbTradingCushionLineStyle As System.Windows.Forms.ComboBox
	Public WithEvents lblTradingCushionLineStyle As System.Windows.Forms.Label
	Public WithEvents fraTradingCushionLineProps As System.Windows.Forms.GroupBox
	Public WithEvents cmdSetAsDefault As System.Windows.Forms.Button
	Public WithEvents cmdApply As System.Windows.Forms.Button
	Public WithEvents cmdCancel As System.Windows.Forms.Button
	Public WithEvents cmdOK As System.Windows.Forms.Button
	Public WithEvents lblTradingCushionLineWidth As System.Windows.Forms.Label
	Public WithEvents lblTradingCushionLineColor As System.Windows.Forms.Label
	Friend WithEvents dlgColor As System.Windows.Forms.ColorDialog
	Public WithEvents fraFulcrumCushionLineProps As System.Windows.Forms.GroupBox
	Public WithEvents cmdChangeFulcrumCushionLineColor As System.Windows.Forms.Button
	Public WithEvents txtFulcrumCushionLineColor As System.Windows.Forms.TextBox
	Public WithEvents cmbFulcrumCushionLineStyle As System.Windows.Forms.ComboBox
	Public WithEvents lblFulcrumCushionLineWidth As System.Windows.Forms.Label
	Public WithEvents lblFulcrumCushionLineStyle As System.Windows.Forms.Label
	Public WithEvents lblFulcrumCushionLineColor As System.Windows.Forms.Label
	Friend WithEvents nudFulcrumCushionLineWidth As System.Windows.Forms.NumericUpDown
	Public WithEvents fraFulcrumLineProps As System.Windows.Forms.GroupBox
	Public WithEvents cmdChangeFulcrumLineColor As System.Windows.Forms.Button
	Public WithEvents txtFulcrumLineColor As System.Windows.Forms.TextBox
	Public WithEvents cmbFulcrumLineStyle As System.Windows.Forms.ComboBox
	Public WithEvents lblFulcrumLineWidth As System.Windows.Forms.Label
	Public WithEvents lblFulcrumLineStyle As System.Windows.Forms.Label
	Public WithEvents lblFulcrumLineColor As System.Windows.Forms.Label
	Friend WithEvents nudFulcrumLineWidth As System.Windows.Forms.NumericUpDown
	Friend WithEvents nudTradingCushionLineWidth As System.Windows.Forms.NumericUpDown
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
		Me.fraTradingCushionLineProps = New System.Windows.Forms.GroupBox()
		Me.cmdChangeTradingCushionLineColor = New System.Windows.Forms.Button()
		Me.txtTradingCushionLineColor = New System.Windows.Forms.TextBox()
		Me.cmbTradingCushionLineStyle = New System.Windows.Forms.ComboBox()
		Me.lblTradingCushionLineWidth = New System.Windows.Forms.Label()
		Me.lblTradingCushionLineStyle = New System.Windows.Forms.Label()
		Me.lblTradingCushionLineColor = New System.Windows.Forms.Label()
		Me.nudTradingCushionLineWidth = New System.Windows.Forms.NumericUpDown()
		Me.cmdSetAsDefault = New System.Windows.Forms.Button()
		Me.cmdApply = New System.Windows.Forms.Button()
		Me.cmdCancel = New System.Windows.Forms.Button()
		Me.cmdOK = New System.Windows.Forms.Button()
		Me.dlgColor = New System.Windows.Forms.ColorDialog()
		Me.fraFulcrumCushionLineProps = New System.Windows.Forms.GroupBox()
		Me.cmdChangeFulcrumCushionLineColor = New System.Windows.Forms.Button()
		Me.txtFulcrumCushionLineColor = New System.Windows.Forms.TextBox()
		Me.cmbFulcrumCushionLineStyle = New System.Windows.Forms.ComboBox()
		Me.lblFulcrumCushionLineWidth = New System.Windows.Forms.Label()
		Me.lblFulcrumCushionLineStyle = New System.Windows.Forms.Label()
		Me.lblFulcrumCushionLineColor = New System.Windows.Forms.Label()
		Me.nudFulcrumCushionLineWidth = New System.Windows.Forms.NumericUpDown()
		Me.fraFulcrumLineProps = New System.Windows.Forms.GroupBox()
		Me.cmdChangeFulcrumLineColor = New System.Windows.Forms.Button()
		Me.txtFulcrumLineColor = New System.Windows.Forms.TextBox()
		Me.cmbFulcrumLineStyle = New System.Windows.Forms.ComboBox()
		Me.lblFulcrumLineWidth = New System.Windows.Forms.Label()
		Me.lblFulcrumLineStyle = New System.Windows.Forms.Label()
		Me.lblFulcrumLineColor = New System.Windows.Forms.Label()
		Me.nudFulcrumLineWidth = New System.Windows.Forms.NumericUpDown()
		Me.fraTradingCushionLineProps.SuspendLayout()
		CType(Me.nudTradingCushionLineWidth, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.fraFulcrumCushionLineProps.SuspendLayout()
		CType(Me.nudFulcrumCushionLineWidth, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.fraFulcrumLineProps.SuspendLayout()
		CType(Me.nudFulcrumLineWidth, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'fraTradingCushionLineProps
		'
		Me.fraTradingCushionLineProps.BackColor = System.Drawing.SystemColors.Control
		Me.fraTradingCushionLineProps.Controls.Add(Me.cmdChangeTradingCushionLineColor)
		Me.fraTradingCushionLineProps.Controls.Add(Me.txtTradingCushionLineColor)
		Me.fraTradingCushionLineProps.Controls.Add(Me.cmbTradingCushionLineStyle)
		Me.fraTradingCushionLineProps.Controls.Add(Me.lblTradingCushionLineWidth)
		Me.fraTradingCushionLineProps.Controls.Add(Me.lblTradingCushionLineStyle)
		Me.fraTradingCushionLineProps.Controls.Add(Me.lblTradingCushionLineColor)
		Me.fraTradingCushionLineProps.Controls.Add(Me.nudTradingCushionLineWidth)
		Me.fraTradingCushionLineProps.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.fraTradingCushionLineProps.ForeColor = System.Drawing.SystemColors.ControlText
		Me.fraTradingCushionLineProps.Location = New System.Drawing.Point(4, 4)
		Me.fraTradingCushionLineProps.Name = "fraTradingCushionLineProps"
		Me.fraTradingCushionLineProps.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.fraTradingCushionLineProps.Size = New System.Drawing.Size(233, 109)
		Me.fraTradingCushionLineProps.TabIndex = 0
		Me.fraTradingCushionLineProps.TabStop = False
		Me.fraTradingCushionLineProps.Text = "Trading Cushion Line Properties"
		'
		'cmdChangeTradingCushionLineColor
		'
		Me.cmdChangeTradingCushionLineColor.BackColor = System.Drawing.SystemColors.Control
		Me.cmdChangeTradingCushionLineColor.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdChangeTradingCushionLineColor.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdChangeTradingCushionLineColor.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdChangeTradingCushionLineColor.Location = New System.Drawing.Point(136, 16)
		Me.cmdChangeTradingCushionLineColor.Name = "cmdChangeTradingCushionLineColor"
		Me.cmdChangeTradingCushionLineColor.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdChangeTradingCushionLineColor.Size = New System.Drawing.Size(89, 22)
		Me.cmdChangeTradingCushionLineColor.TabIndex = 3
		Me.cmdChangeTradingCushionLineColor.Text = "&Change..."
		Me.cmdChangeTradingCushionLineColor.UseVisualStyleBackColor = False
		'
		'txtTradingCushionLineColor
		'
		Me.txtTradingCushionLineColor.AcceptsReturn = True
		Me.txtTradingCushionLineColor.BackColor = System.Drawing.Color.Red
		Me.txtTradingCushionLineColor.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtTradingCushionLineColor.Enabled = False
		Me.txtTradingCushionLineColor.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtTradingCushionLineColor.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtTradingCushionLineColor.Location = New System.Drawing.Point(64, 16)
		Me.txtTradingCushionLineColor.MaxLength = 0
		Me.txtTradingCushionLineColor.Name = "txtTradingCushionLineColor"
		Me.txtTradingCushionLineColor.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtTradingCushionLineColor.Size = New System.Drawing.Size(69, 20)
		Me.txtTradingCushionLineColor.TabIndex = 2
		Me.txtTradingCushionLineColor.TabStop = False
		'
		'cmbTradingCushionLineStyle
		'
		Me.cmbTradingCushionLineStyle.BackColor = System.Drawing.SystemColors.Window
		Me.cmbTradingCushionLineStyle.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmbTradingCushionLineStyle.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cmbTradingCushionLineStyle.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmbTradingCushionLineStyle.ForeColor = System.Drawing.SystemColors.WindowText
		Me.cmbTradingCushionLineStyle.Location = New System.Drawing.Point(64, 76)
		Me.cmbTradingCushionLineStyle.Name = "cmbTradingCushionLineStyle"
		Me.cmbTradingCushionLineStyle.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmbTradingCushionLineStyle.Size = New System.Drawing.Size(161, 22)
		Me.cmbTradingCushionLineStyle.TabIndex = 8
		'
		'lblTradingCushionLineWidth
		'
		Me.lblTradingCushionLineWidth.BackColor = System.Drawing.SystemColors.Control
		Me.lblTradingCushionLineWidth.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblTradingCushionLineWidth.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblTradingCushionLineWidth.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblTradingCushionLineWidth.Location = New System.Drawing.Point(8, 48)
		Me.lblTradingCushionLineWidth.Name = "lblTradingCushionLineWidth"
		Me.lblTradingCushionLineWidth.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblTradingCushionLineWidth.Size = New System.Drawing.Size(49, 17)
		Me.lblTradingCushionLineWidth.TabIndex = 4
		Me.lblTradingCushionLineWidth.Text = "&Width:"
		'
		'lblTradingCushionLineStyle
		'
		Me.lblTradingCushionLineStyle.BackColor = System.Drawing.SystemColors.Control
		Me.lblTradingCushionLineStyle.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblTradingCushionLineStyle.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblTradingCushionLineStyle.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblTradingCushionLineStyle.Location = New System.Drawing.Point(8, 80)
		Me.lblTradingCushionLineStyle.Name = "lblTradingCushionLineStyle"
		Me.lblTradingCushionLineStyle.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblTradingCushionLineStyle.Size = New System.Drawing.Size(49, 17)
		Me.lblTradingCushionLineStyle.TabIndex = 7
		Me.lblTradingCushionLineStyle.Text = "&Style:"
		'
		'lblTradingCushionLineColor
		'
		Me.lblTradingCushionLineColor.BackColor = System.Drawing.SystemColors.Control
		Me.lblTradingCushionLineColor.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblTradingCushionLineColor.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblTradingCushionLineColor.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblTradingCushionLineColor.Location = New System.Drawing.Point(8, 20)
		Me.lblTradingCushionLineColor.Name = "lblTradingCushionLineColor"
		Me.lblTradingCushionLineColor.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblTradingCushionLineColor.Size = New System.Drawing.Size(49, 17)
		Me.lblTradingCushionLineColor.TabIndex = 1
		Me.lblTradingCushionLineColor.Text = "Color:"
		'
		'nudTradingCushionLineWidth
		'
		Me.nudTradingCushionLineWidth.Location = New System.Drawing.Point(64, 44)
		Me.nudTradingCushionLineWidth.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
		Me.nudTradingCushionLineWidth.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
		Me.nudTradingCushionLineWidth.Name = "nudTradingCushionLineWidth"
		Me.nudTradingCushionLineWidth.ReadOnly = True
		Me.nudTradingCushionLineWidth.Size = New System.Drawing.Size(52, 20)
		Me.nudTradingCushionLineWidth.TabIndex = 5
		Me.nudTradingCushionLineWidth.Value = New Decimal(New Integer() {1, 0, 0, 0})
		'
		'cmdSetAsDefault
		'
		Me.cmdSetAsDefault.BackColor = System.Drawing.SystemColors.Control
		Me.cmdSetAsDefault.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdSetAsDefault.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdSetAsDefault.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdSetAsDefault.Location = New System.Drawing.Point(240, 92)
		Me.cmdSetAsDefault.Name = "cmdSetAsDefault"
		Me.cmdSetAsDefault.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdSetAsDefault.Size = New System.Drawing.Size(88, 22)
		Me.cmdSetAsDefault.TabIndex = 22
		Me.cmdSetAsDefault.Text = "Set As &Default"
		Me.cmdSetAsDefault.UseVisualStyleBackColor = False
		'
		'cmdApply
		'
		Me.cmdApply.BackColor = System.Drawing.SystemColors.Control
		Me.cmdApply.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdApply.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdApply.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdApply.Location = New System.Drawing.Point(240, 64)
		Me.cmdApply.Name = "cmdApply"
		Me.cmdApply.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdApply.Size = New System.Drawing.Size(88, 22)
		Me.cmdApply.TabIndex = 21
		Me.cmdApply.Text = "Appl&y"
		Me.cmdApply.UseVisualStyleBackColor = False
		'
		'cmdCancel
		'
		Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
		Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.cmdCancel.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdCancel.Location = New System.Drawing.Point(240, 36)
		Me.cmdCancel.Name = "cmdCancel"
		Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdCancel.Size = New System.Drawing.Size(88, 22)
		Me.cmdCancel.TabIndex = 20
		Me.cmdCancel.Text = "Cancel"
		Me.cmdCancel.UseVisualStyleBackColor = False
		'
		'cmdOK
		'
		Me.cmdOK.BackColor = System.Drawing.SystemColors.Control
		Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdOK.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdOK.Location = New System.Drawing.Point(240, 8)
		Me.cmdOK.Name = "cmdOK"
		Me.cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdOK.Size = New System.Drawing.Size(88, 22)
		Me.cmdOK.TabIndex = 19
		Me.cmdOK.Text = "OK"
		Me.cmdOK.UseVisualStyleBackColor = False
		'
		'fraFulcrumCushionLineProps
		'
		Me.fraFulcrumCushionLineProps.BackColor = System.Drawing.SystemColors.Control
		Me.fraFulcrumCushionLineProps.Controls.Add(Me.cmdChangeFulcrumCushionLineColor)
		Me.fraFulcrumCushionLineProps.Controls.Add(Me.txtFulcrumCushionLineColor)
		Me.fraFulcrumCushionLineProps.Controls.Add(Me.cmbFulcrumCushionLineStyle)
		Me.fraFulcrumCushionLineProps.Controls.Add(Me.lblFulcrumCushionLineWidth)
		Me.fraFulcrumCushionLineProps.Controls.Add(Me.lblFulcrumCushionLineStyle)
		Me.fraFulcrumCushionLineProps.Controls.Add(Me.lblFulcrumCushionLineColor)
		Me.fraFulcrumCushionLineProps.Controls.Add(Me.nudFulcrumCushionLineWidth)
		Me.fraFulcrumCushionLineProps.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.fraFulcrumCushionLineProps.ForeColor = System.Drawing.SystemColors.ControlText
		Me.fraFulcrumCushionLineProps.Location = New System.Drawing.Point(4, 120)
		Me.fraFulcrumCushionLineProps.Name = "fraFulcrumCushionLineProps"
		Me.fraFulcrumCushionLineProps.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.fraFulcrumCushionLineProps.Size = New System.Drawing.Size(233, 109)
		Me.fraFulcrumCushionLineProps.TabIndex = 23
		Me.fraFulcrumCushionLineProps.TabStop = False
		Me.fraFulcrumCushionLineProps.Text = "Fulcrum Zone Line Properties"
		'
		'cmdChangeFulcrumCushionLineColor
		'
		Me.cmdChangeFulcrumCushionLineColor.BackColor = System.Drawing.SystemColors.Control
		Me.cmdChangeFulcrumCushionLineColor.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdChangeFulcrumCushionLineColor.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdChangeFulcrumCushionLineColor.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdChangeFulcrumCushionLineColor.Location = New System.Drawing.Point(136, 16)
		Me.cmdChangeFulcrumCushionLineColor.Name = "cmdChangeFulcrumCushionLineColor"
		Me.cmdChangeFulcrumCushionLineColor.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdChangeFulcrumCushionLineColor.Size = New System.Drawing.Size(89, 22)
		Me.cmdChangeFulcrumCushionLineColor.TabIndex = 3
		Me.cmdChangeFulcrumCushionLineColor.Text = "&Change..."
		Me.cmdChangeFulcrumCushionLineColor.UseVisualStyleBackColor = False
		'
		'txtFulcrumCushionLineColor
		'
		Me.txtFulcrumCushionLineColor.AcceptsReturn = True
		Me.txtFulcrumCushionLineColor.BackColor = System.Drawing.Color.Red
		Me.txtFulcrumCushionLineColor.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtFulcrumCushionLineColor.Enabled = False
		Me.txtFulcrumCushionLineColor.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtFulcrumCushionLineColor.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtFulcrumCushionLineColor.Location = New System.Drawing.Point(64, 16)
		Me.txtFulcrumCushionLineColor.MaxLength = 0
		Me.txtFulcrumCushionLineColor.Name = "txtFulcrumCushionLineColor"
		Me.txtFulcrumCushionLineColor.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtFulcrumCushionLineColor.Size = New System.Drawing.Size(69, 20)
		Me.txtFulcrumCushionLineColor.TabIndex = 2
		Me.txtFulcrumCushionLineColor.TabStop = False
		'
		'cmbFulcrumCushionLineStyle
		'
		Me.cmbFulcrumCushionLineStyle.BackColor = System.Drawing.SystemColors.Window
		Me.cmbFulcrumCushionLineStyle.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmbFulcrumCushionLineStyle.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cmbFulcrumCushionLineStyle.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmbFulcrumCushionLineStyle.ForeColor = System.Drawing.SystemColors.WindowText
		Me.cmbFulcrumCushionLineStyle.Location = New System.Drawing.Point(64, 76)
		Me.cmbFulcrumCushionLineStyle.Name = "cmbFulcrumCushionLineStyle"
		Me.cmbFulcrumCushionLineStyle.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmbFulcrumCushionLineStyle.Size = New System.Drawing.Size(161, 22)
		Me.cmbFulcrumCushionLineStyle.TabIndex = 8
		'
		'lblFulcrumCushionLineWidth
		'
		Me.lblFulcrumCushionLineWidth.BackColor = System.Drawing.SystemColors.Control
		Me.lblFulcrumCushionLineWidth.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblFulcrumCushionLineWidth.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblFulcrumCushionLineWidth.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblFulcrumCushionLineWidth.Location = New System.Drawing.Point(8, 48)
		Me.lblFulcrumCushionLineWidth.Name = "lblFulcrumCushionLineWidth"
		Me.lblFulcrumCushionLineWidth.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblFulcrumCushionLineWidth.Size = New System.Drawing.Size(49, 17)
		Me.lblFulcrumCushionLineWidth.TabIndex = 4
		Me.lblFulcrumCushionLineWidth.Text = "&Width:"
		'
		'lblFulcrumCushionLineStyle
		'
		Me.lblFulcrumCushionLineStyle.BackColor = System.Drawing.SystemColors.Control
		Me.lblFulcrumCushionLineStyle.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblFulcrumCushionLineStyle.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblFulcrumCushionLineStyle.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblFulcrumCushionLineStyle.Location = New System.Drawing.Point(8, 80)
		Me.lblFulcrumCushionLineStyle.Name = "lblFulcrumCushionLineStyle"
		Me.lblFulcrumCushionLineStyle.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblFulcrumCushionLineStyle.Size = New System.Drawing.Size(49, 17)
		Me.lblFulcrumCushionLineStyle.TabIndex = 7
		Me.lblFulcrumCushionLineStyle.Text = "&Style:"
		'
		'lblFulcrumCushionLineColor
		'
		Me.lblFulcrumCushionLineColor.BackColor = System.Drawing.SystemColors.Control
		Me.lblFulcrumCushionLineColor.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblFulcrumCushionLineColor.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblFulcrumCushionLineColor.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblFulcrumCushionLineColor.Location = New System.Drawing.Point(8, 20)
		Me.lblFulcrumCushionLineColor.Name = "lblFulcrumCushionLineColor"
		Me.lblFulcrumCushionLineColor.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblFulcrumCushionLineColor.Size = New System.Drawing.Size(49, 17)
		Me.lblFulcrumCushionLineColor.TabIndex = 1
		Me.lblFulcrumCushionLineColor.Text = "Color:"
		'
		'nudFulcrumCushionLineWidth
		'
		Me.nudFulcrumCushionLineWidth.Location = New System.Drawing.Point(64, 44)
		Me.nudFulcrumCushionLineWidth.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
		Me.nudFulcrumCushionLineWidth.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
		Me.nudFulcrumCushionLineWidth.Name = "nudFulcrumCushionLineWidth"
		Me.nudFulcrumCushionLineWidth.ReadOnly = True
		Me.nudFulcrumCushionLineWidth.Size = New System.Drawing.Size(52, 20)
		Me.nudFulcrumCushionLineWidth.TabIndex = 5
		Me.nudFulcrumCushionLineWidth.Value = New Decimal(New Integer() {1, 0, 0, 0})
		'
		'fraFulcrumLineProps
		'
		Me.fraFulcrumLineProps.BackColor = System.Drawing.SystemColors.Control
		Me.fraFulcrumLineProps.Controls.Add(Me.cmdChangeFulcrumLineColor)
		Me.fraFulcrumLineProps.Controls.Add(Me.txtFulcrumLineColor)
		Me.fraFulcrumLineProps.Controls.Add(Me.cmbFulcrumLineStyle)
		Me.fraFulcrumLineProps.Controls.Add(Me.lblFulcrumLineWidth)
		Me.fraFulcrumLineProps.Controls.Add(Me.lblFulcrumLineStyle)
		Me.fraFulcrumLineProps.Controls.Add(Me.lblFulcrumLineColor)
		Me.fraFulcrumLineProps.Controls.Add(Me.nudFulcrumLineWidth)
		Me.fraFulcrumLineProps.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.fraFulcrumLineProps.ForeColor = System.Drawing.SystemColors.ControlText
		Me.fraFulcrumLineProps.Location = New System.Drawing.Point(4, 236)
		Me.fraFulcrumLineProps.Name = "fraFulcrumLineProps"
		Me.fraFulcrumLineProps.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.fraFulcrumLineProps.Size = New System.Drawing.Size(233, 109)
		Me.fraFulcrumLineProps.TabIndex = 24
		Me.fraFulcrumLineProps.TabStop = False
		Me.fraFulcrumLineProps.Text = "Fulcrum Line Properties"
		'
		'cmdChangeFulcrumLineColor
		'
		Me.cmdChangeFulcrumLineColor.BackColor = System.Drawing.SystemColors.Control
		Me.cmdChangeFulcrumLineColor.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdChangeFulcrumLineColor.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdChangeFulcrumLineColor.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdChangeFulcrumLineColor.Location = New System.Drawing.Point(136, 16)
		Me.cmdChangeFulcrumLineColor.Name = "cmdChangeFulcrumLineColor"
		Me.cmdChangeFulcrumLineColor.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdChangeFulcrumLineColor.Size = New System.Drawing.Size(89, 22)
		Me.cmdChangeFulcrumLineColor.TabIndex = 3
		Me.cmdChangeFulcrumLineColor.Text = "&Change..."
		Me.cmdChangeFulcrumLineColor.UseVisualStyleBackColor = False
		'
		'txtFulcrumLineColor
		'
		Me.txtFulcrumLineColor.AcceptsReturn = True
		Me.txtFulcrumLineColor.BackColor = System.Drawing.Color.Red
		Me.txtFulcrumLineColor.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtFulcrumLineColor.Enabled = False
		Me.txtFulcrumLineColor.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtFulcrumLineColor.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtFulcrumLineColor.Location = New System.Drawing.Point(64, 16)
		Me.txtFulcrumLineColor.MaxLength = 0
		Me.txtFulcrumLineColor.Name = "txtFulcrumLineColor"
		Me.txtFulcrumLineColor.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtFulcrumLineColor.Size = New System.Drawing.Size(69, 20)
		Me.txtFulcrumLineColor.TabIndex = 2
		Me.txtFulcrumLineColor.TabStop = False
		'
		'cmbFulcrumLineStyle
		'
		Me.cmbFulcrumLineStyle.BackColor = System.Drawing.SystemColors.Window
		Me.cmbFulcrumLineStyle.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmbFulcrumLineStyle.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cmbFulcrumLineStyle.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmbFulcrumLineStyle.ForeColor = System.Drawing.SystemColors.WindowText
		Me.cmbFulcrumLineStyle.Location = New System.Drawing.Point(64, 76)
		Me.cmbFulcrumLineStyle.Name = "cmbFulcrumLineStyle"
		Me.cmbFulcrumLineStyle.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmbFulcrumLineStyle.Size = New System.Drawing.Size(161, 22)
		Me.cmbFulcrumLineStyle.TabIndex = 8
		'
		'lblFulcrumLineWidth
		'
		Me.lblFulcrumLineWidth.BackColor = System.Drawing.SystemColors.Control
		Me.lblFulcrumLineWidth.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblFulcrumLineWidth.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblFulcrumLineWidth.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblFulcrumLineWidth.Location = New System.Drawing.Point(8, 48)
		Me.lblFulcrumLineWidth.Name = "lblFulcrumLineWidth"
		Me.lblFulcrumLineWidth.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblFulcrumLineWidth.Size = New System.Drawing.Size(49, 17)
		Me.lblFulcrumLineWidth.TabIndex = 4
		Me.lblFulcrumLineWidth.Text = "&Width:"
		'
		'lblFulcrumLineStyle
		'
		Me.lblFulcrumLineStyle.BackColor = System.Drawing.SystemColors.Control
		Me.lblFulcrumLineStyle.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblFulcrumLineStyle.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblFulcrumLineStyle.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblFulcrumLineStyle.Location = New System.Drawing.Point(8, 80)
		Me.lblFulcrumLineStyle.Name = "lblFulcrumLineStyle"
		Me.lblFulcrumLineStyle.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblFulcrumLineStyle.Size = New System.Drawing.Size(49, 17)
		Me.lblFulcrumLineStyle.TabIndex = 7
		Me.lblFulcrumLineStyle.Text = "&Style:"
		'
		'lblFulcrumLineColor
		'
		Me.lblFulcrumLineColor.BackColor = System.Drawing.SystemColors.Control
		Me.lblFulcrumLineColor.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblFulcrumLineColor.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblFulcrumLineColor.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblFulcrumLineColor.Location = New System.Drawing.Point(8, 20)
		Me.lblFulcrumLineColor.Name = "lblFulcrumLineColor"
		Me.lblFulcrumLineColor.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblFulcrumLineColor.Size = New System.Drawing.Size(49, 17)
		Me.lblFulcrumLineColor.TabIndex = 1
		Me.lblFulcrumLineColor.Text = "Color:"
		'
		'nudFulcrumLineWidth
		'
		Me.nudFulcrumLineWidth.Location = New System.Drawing.Point(64, 44)
		Me.nudFulcrumLineWidth.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
		Me.nudFulcrumLineWidth.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
		Me.nudFulcrumLineWidth.Name = "nudFulcrumLineWidth"
		Me.nudFulcrumLineWidth.ReadOnly = True
		Me.nudFulcrumLineWidth.Size = New System.Drawing.Size(52, 20)
		Me.nudFulcrumLineWidth.TabIndex = 5
		Me.nudFulcrumLineWidth.Value = New Decimal(New Integer() {1, 0, 0, 0})
		'
		'frmFulcrumLineSet
		'
		Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.ClientSize = New System.Drawing.Size(332, 349)
		Me.Controls.Add(Me.fraFulcrumLineProps)
		Me.Controls.Add(Me.fraFulcrumCushionLineProps)
		Me.Controls.Add(Me.fraTradingCushionLineProps)
		Me.Controls.Add(Me.cmdSetAsDefault)
		Me.Controls.Add(Me.cmdApply)
		Me.Controls.Add(Me.cmdCancel)
		Me.Controls.Add(Me.cmdOK)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
		Me.Location = New System.Drawing.Point(3, 22)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmFulcrumLineSet"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Text = "Fulcrum Line Settings"
		Me.fraTradingCushionLineProps.ResumeLayout(False)
		Me.fraTradingCushionLineProps.PerformLayout()
		CType(Me.nudTradingCushionLineWidth, System.ComponentModel.ISupportInitialize).EndInit()
		Me.fraFulcrumCushionLineProps.ResumeLayout(False)
		Me.fraFulcrumCushionLineProps.PerformLayout()
		CType(Me.nudFulcrumCushionLineWidth, System.ComponentModel.ISupportInitialize).EndInit()
		Me.fraFulcrumLineProps.ResumeLayout(False)
		Me.fraFulcrumLineProps.PerformLayout()
		CType(Me.nudFulcrumLineWidth, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)

	End Sub
#End Region 
End Class
