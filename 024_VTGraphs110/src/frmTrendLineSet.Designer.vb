Partial Class frmTrendLineSet
		Inherits ZenveLor.frmBase
#Region "Windows Form Designer generated code "
	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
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
	Public WithEvents optExtendLinesToLastBar As System.Windows.Forms.RadioButton
	Public WithEvents txtDivideBy As System.Windows.Forms.TextBox
	Public WithEvents txtNumExtendBars As System.Windows.Forms.TextBox
	Public WithEvents optExtendLinesBy As System.Windows.Forms.RadioButton
	Public WithEvents lblDivideBy As System.Windows.Forms.Label
	Public WithEvents fraEights As System.Windows.Forms.GroupBox
	Public WithEvents chkAlert As System.Windows.Forms.CheckBox
	Public WithEvents cmdChangeColor As System.Windows.Forms.Button
	Public WithEvents txtColor As System.Windows.Forms.TextBox
	Public WithEvents cboStyle As System.Windows.Forms.ComboBox
	Public WithEvents lblStyle As System.Windows.Forms.Label
	Public WithEvents fraLine As System.Windows.Forms.GroupBox
	Public WithEvents cmdSetAsDefault As System.Windows.Forms.Button
	Public WithEvents cmdApply As System.Windows.Forms.Button
	Public WithEvents cmdCancel As System.Windows.Forms.Button
	Public WithEvents cmdOK As System.Windows.Forms.Button
	Public WithEvents lblWidth As System.Windows.Forms.Label
	Public WithEvents lblColor As System.Windows.Forms.Label
	Friend WithEvents dlgColor As System.Windows.Forms.ColorDialog
	Public WithEvents lblBars As System.Windows.Forms.Label
	Friend WithEvents UdLineWidth As System.Windows.Forms.NumericUpDown
	Friend WithEvents lblSlash As System.Windows.Forms.Label
	Friend WithEvents lblDivisor As System.Windows.Forms.Label
	Friend WithEvents fraPriceLabel As System.Windows.Forms.GroupBox
	Public WithEvents chkPriceLabels As System.Windows.Forms.CheckBox
	Friend WithEvents optAbsValues As System.Windows.Forms.RadioButton
	Friend WithEvents optPercentage As System.Windows.Forms.RadioButton
    Friend WithEvents chkShowAccrossTimeframes As System.Windows.Forms.CheckBox
	Friend WithEvents fraExtn As System.Windows.Forms.GroupBox
    'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.fraEights = New System.Windows.Forms.GroupBox
        Me.fraExtn = New System.Windows.Forms.GroupBox
        Me.lblBars = New System.Windows.Forms.Label
        Me.lblDivideBy = New System.Windows.Forms.Label
        Me.optExtendLinesBy = New System.Windows.Forms.RadioButton
        Me.txtNumExtendBars = New System.Windows.Forms.TextBox
        Me.txtDivideBy = New System.Windows.Forms.TextBox
        Me.optExtendLinesToLastBar = New System.Windows.Forms.RadioButton
        Me.lblSlash = New System.Windows.Forms.Label
        Me.lblDivisor = New System.Windows.Forms.Label
        Me.fraPriceLabel = New System.Windows.Forms.GroupBox
        Me.optPercentage = New System.Windows.Forms.RadioButton
        Me.optAbsValues = New System.Windows.Forms.RadioButton
        Me.chkPriceLabels = New System.Windows.Forms.CheckBox
        Me.fraLine = New System.Windows.Forms.GroupBox
        Me.chkShowAccrossTimeframes = New System.Windows.Forms.CheckBox
        Me.chkAlert = New System.Windows.Forms.CheckBox
        Me.cmdChangeColor = New System.Windows.Forms.Button
        Me.txtColor = New System.Windows.Forms.TextBox
        Me.cboStyle = New System.Windows.Forms.ComboBox
        Me.lblWidth = New System.Windows.Forms.Label
        Me.lblStyle = New System.Windows.Forms.Label
        Me.lblColor = New System.Windows.Forms.Label
        Me.UdLineWidth = New System.Windows.Forms.NumericUpDown
        Me.cmdSetAsDefault = New System.Windows.Forms.Button
        Me.cmdApply = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdOK = New System.Windows.Forms.Button
        Me.dlgColor = New System.Windows.Forms.ColorDialog
        Me.fraEights.SuspendLayout()
        Me.fraExtn.SuspendLayout()
        Me.fraPriceLabel.SuspendLayout()
        Me.fraLine.SuspendLayout()
        CType(Me.UdLineWidth, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'fraEights
        '
        Me.fraEights.BackColor = System.Drawing.SystemColors.Control
        Me.fraEights.Controls.Add(Me.fraExtn)
        Me.fraEights.Controls.Add(Me.fraPriceLabel)
        Me.fraEights.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraEights.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraEights.Location = New System.Drawing.Point(8, 142)
        Me.fraEights.Name = "fraEights"
        Me.fraEights.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraEights.Size = New System.Drawing.Size(328, 187)
        Me.fraEights.TabIndex = 9
        Me.fraEights.TabStop = False
        Me.fraEights.Text = "Eights Properties"
        '
        'fraExtn
        '
        Me.fraExtn.Controls.Add(Me.lblBars)
        Me.fraExtn.Controls.Add(Me.lblDivideBy)
        Me.fraExtn.Controls.Add(Me.optExtendLinesBy)
        Me.fraExtn.Controls.Add(Me.txtNumExtendBars)
        Me.fraExtn.Controls.Add(Me.txtDivideBy)
        Me.fraExtn.Controls.Add(Me.optExtendLinesToLastBar)
        Me.fraExtn.Controls.Add(Me.lblSlash)
        Me.fraExtn.Controls.Add(Me.lblDivisor)
        Me.fraExtn.Location = New System.Drawing.Point(8, 88)
        Me.fraExtn.Name = "fraExtn"
        Me.fraExtn.Size = New System.Drawing.Size(312, 92)
        Me.fraExtn.TabIndex = 26
        Me.fraExtn.TabStop = False
        '
        'lblBars
        '
        Me.lblBars.BackColor = System.Drawing.SystemColors.Control
        Me.lblBars.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblBars.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBars.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblBars.Location = New System.Drawing.Point(172, 36)
        Me.lblBars.Name = "lblBars"
        Me.lblBars.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblBars.Size = New System.Drawing.Size(60, 16)
        Me.lblBars.TabIndex = 14
        Me.lblBars.Text = "bars"
        '
        'lblDivideBy
        '
        Me.lblDivideBy.BackColor = System.Drawing.SystemColors.Control
        Me.lblDivideBy.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblDivideBy.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDivideBy.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblDivideBy.Location = New System.Drawing.Point(8, 63)
        Me.lblDivideBy.Name = "lblDivideBy"
        Me.lblDivideBy.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblDivideBy.Size = New System.Drawing.Size(100, 20)
        Me.lblDivideBy.TabIndex = 15
        Me.lblDivideBy.Text = "&Divide By:"
        '
        'optExtendLinesBy
        '
        Me.optExtendLinesBy.BackColor = System.Drawing.SystemColors.Control
        Me.optExtendLinesBy.Cursor = System.Windows.Forms.Cursors.Default
        Me.optExtendLinesBy.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optExtendLinesBy.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optExtendLinesBy.Location = New System.Drawing.Point(8, 36)
        Me.optExtendLinesBy.Name = "optExtendLinesBy"
        Me.optExtendLinesBy.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optExtendLinesBy.Size = New System.Drawing.Size(96, 19)
        Me.optExtendLinesBy.TabIndex = 27
        Me.optExtendLinesBy.TabStop = True
        Me.optExtendLinesBy.Text = "E&xtend Lines By"
        Me.optExtendLinesBy.UseVisualStyleBackColor = False
        '
        'txtNumExtendBars
        '
        Me.txtNumExtendBars.AcceptsReturn = True
        Me.txtNumExtendBars.BackColor = System.Drawing.SystemColors.Window
        Me.txtNumExtendBars.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtNumExtendBars.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtNumExtendBars.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtNumExtendBars.Location = New System.Drawing.Point(120, 36)
        Me.txtNumExtendBars.MaxLength = 0
        Me.txtNumExtendBars.Name = "txtNumExtendBars"
        Me.txtNumExtendBars.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtNumExtendBars.Size = New System.Drawing.Size(48, 20)
        Me.txtNumExtendBars.TabIndex = 13
        Me.txtNumExtendBars.Text = "14"
        '
        'txtDivideBy
        '
        Me.txtDivideBy.AcceptsReturn = True
        Me.txtDivideBy.BackColor = System.Drawing.SystemColors.Window
        Me.txtDivideBy.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtDivideBy.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDivideBy.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtDivideBy.Location = New System.Drawing.Point(120, 63)
        Me.txtDivideBy.MaxLength = 0
        Me.txtDivideBy.Name = "txtDivideBy"
        Me.txtDivideBy.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtDivideBy.Size = New System.Drawing.Size(28, 20)
        Me.txtDivideBy.TabIndex = 16
        Me.txtDivideBy.Text = "8"
        Me.txtDivideBy.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.txtDivideBy.WordWrap = False
        '
        'optExtendLinesToLastBar
        '
        Me.optExtendLinesToLastBar.BackColor = System.Drawing.SystemColors.Control
        Me.optExtendLinesToLastBar.Cursor = System.Windows.Forms.Cursors.Default
        Me.optExtendLinesToLastBar.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optExtendLinesToLastBar.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optExtendLinesToLastBar.Location = New System.Drawing.Point(8, 12)
        Me.optExtendLinesToLastBar.Name = "optExtendLinesToLastBar"
        Me.optExtendLinesToLastBar.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optExtendLinesToLastBar.Size = New System.Drawing.Size(184, 16)
        Me.optExtendLinesToLastBar.TabIndex = 26
        Me.optExtendLinesToLastBar.TabStop = True
        Me.optExtendLinesToLastBar.Text = "&Extend Lines to Last Bar"
        Me.optExtendLinesToLastBar.UseVisualStyleBackColor = False
        '
        'lblSlash
        '
        Me.lblSlash.Location = New System.Drawing.Point(152, 60)
        Me.lblSlash.Name = "lblSlash"
        Me.lblSlash.Size = New System.Drawing.Size(16, 20)
        Me.lblSlash.TabIndex = 17
        Me.lblSlash.Text = "/"
        Me.lblSlash.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblDivisor
        '
        Me.lblDivisor.Location = New System.Drawing.Point(172, 60)
        Me.lblDivisor.Name = "lblDivisor"
        Me.lblDivisor.Size = New System.Drawing.Size(16, 20)
        Me.lblDivisor.TabIndex = 18
        Me.lblDivisor.Text = "1"
        Me.lblDivisor.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'fraPriceLabel
        '
        Me.fraPriceLabel.Controls.Add(Me.optPercentage)
        Me.fraPriceLabel.Controls.Add(Me.optAbsValues)
        Me.fraPriceLabel.Controls.Add(Me.chkPriceLabels)
        Me.fraPriceLabel.Location = New System.Drawing.Point(8, 12)
        Me.fraPriceLabel.Name = "fraPriceLabel"
        Me.fraPriceLabel.Size = New System.Drawing.Size(312, 76)
        Me.fraPriceLabel.TabIndex = 25
        Me.fraPriceLabel.TabStop = False
        '
        'optPercentage
        '
        Me.optPercentage.Location = New System.Drawing.Point(40, 48)
        Me.optPercentage.Name = "optPercentage"
        Me.optPercentage.Size = New System.Drawing.Size(104, 20)
        Me.optPercentage.TabIndex = 24
        Me.optPercentage.Text = "Percentage"
        Me.optPercentage.Visible = False
        '
        'optAbsValues
        '
        Me.optAbsValues.Checked = True
        Me.optAbsValues.Location = New System.Drawing.Point(40, 28)
        Me.optAbsValues.Name = "optAbsValues"
        Me.optAbsValues.Size = New System.Drawing.Size(104, 20)
        Me.optAbsValues.TabIndex = 23
        Me.optAbsValues.TabStop = True
        Me.optAbsValues.Text = "Absolute Values"
        Me.optAbsValues.Visible = False
        '
        'chkPriceLabels
        '
        Me.chkPriceLabels.BackColor = System.Drawing.SystemColors.Control
        Me.chkPriceLabels.Checked = True
        Me.chkPriceLabels.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkPriceLabels.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkPriceLabels.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkPriceLabels.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkPriceLabels.Location = New System.Drawing.Point(8, 8)
        Me.chkPriceLabels.Name = "chkPriceLabels"
        Me.chkPriceLabels.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkPriceLabels.Size = New System.Drawing.Size(128, 20)
        Me.chkPriceLabels.TabIndex = 22
        Me.chkPriceLabels.Text = "Show &Price Labels"
        Me.chkPriceLabels.UseVisualStyleBackColor = False
        '
        'fraLine
        '
        Me.fraLine.BackColor = System.Drawing.SystemColors.Control
        Me.fraLine.Controls.Add(Me.chkShowAccrossTimeframes)
        Me.fraLine.Controls.Add(Me.chkAlert)
        Me.fraLine.Controls.Add(Me.cmdChangeColor)
        Me.fraLine.Controls.Add(Me.txtColor)
        Me.fraLine.Controls.Add(Me.cboStyle)
        Me.fraLine.Controls.Add(Me.lblWidth)
        Me.fraLine.Controls.Add(Me.lblStyle)
        Me.fraLine.Controls.Add(Me.lblColor)
        Me.fraLine.Controls.Add(Me.UdLineWidth)
        Me.fraLine.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraLine.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraLine.Location = New System.Drawing.Point(8, 8)
        Me.fraLine.Name = "fraLine"
        Me.fraLine.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraLine.Size = New System.Drawing.Size(233, 128)
        Me.fraLine.TabIndex = 0
        Me.fraLine.TabStop = False
        Me.fraLine.Text = "Line Properties"
        '
        'chkShowAccrossTimeframes
        '
        Me.chkShowAccrossTimeframes.AutoSize = True
        Me.chkShowAccrossTimeframes.Location = New System.Drawing.Point(11, 104)
        Me.chkShowAccrossTimeframes.Name = "chkShowAccrossTimeframes"
        Me.chkShowAccrossTimeframes.Size = New System.Drawing.Size(189, 18)
        Me.chkShowAccrossTimeframes.TabIndex = 9
        Me.chkShowAccrossTimeframes.Text = "Show Line Across All Timeframes"
        Me.chkShowAccrossTimeframes.UseVisualStyleBackColor = True
        '
        'chkAlert
        '
        Me.chkAlert.BackColor = System.Drawing.SystemColors.Control
        Me.chkAlert.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkAlert.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkAlert.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkAlert.Location = New System.Drawing.Point(132, 44)
        Me.chkAlert.Name = "chkAlert"
        Me.chkAlert.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkAlert.Size = New System.Drawing.Size(84, 21)
        Me.chkAlert.TabIndex = 6
        Me.chkAlert.Text = "A&lert Line"
        Me.chkAlert.UseVisualStyleBackColor = False
        '
        'cmdChangeColor
        '
        Me.cmdChangeColor.BackColor = System.Drawing.SystemColors.Control
        Me.cmdChangeColor.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdChangeColor.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdChangeColor.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdChangeColor.Location = New System.Drawing.Point(136, 16)
        Me.cmdChangeColor.Name = "cmdChangeColor"
        Me.cmdChangeColor.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdChangeColor.Size = New System.Drawing.Size(89, 22)
        Me.cmdChangeColor.TabIndex = 3
        Me.cmdChangeColor.Text = "&Change..."
        Me.cmdChangeColor.UseVisualStyleBackColor = False
        '
        'txtColor
        '
        Me.txtColor.AcceptsReturn = True
        Me.txtColor.BackColor = System.Drawing.Color.Red
        Me.txtColor.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtColor.Enabled = False
        Me.txtColor.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtColor.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtColor.Location = New System.Drawing.Point(64, 16)
        Me.txtColor.MaxLength = 0
        Me.txtColor.Name = "txtColor"
        Me.txtColor.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtColor.Size = New System.Drawing.Size(69, 20)
        Me.txtColor.TabIndex = 2
        Me.txtColor.TabStop = False
        '
        'cboStyle
        '
        Me.cboStyle.BackColor = System.Drawing.SystemColors.Window
        Me.cboStyle.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboStyle.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboStyle.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboStyle.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboStyle.Location = New System.Drawing.Point(64, 76)
        Me.cboStyle.Name = "cboStyle"
        Me.cboStyle.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboStyle.Size = New System.Drawing.Size(161, 22)
        Me.cboStyle.TabIndex = 8
        '
        'lblWidth
        '
        Me.lblWidth.BackColor = System.Drawing.SystemColors.Control
        Me.lblWidth.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblWidth.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblWidth.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblWidth.Location = New System.Drawing.Point(8, 48)
        Me.lblWidth.Name = "lblWidth"
        Me.lblWidth.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblWidth.Size = New System.Drawing.Size(49, 17)
        Me.lblWidth.TabIndex = 4
        Me.lblWidth.Text = "&Width:"
        '
        'lblStyle
        '
        Me.lblStyle.BackColor = System.Drawing.SystemColors.Control
        Me.lblStyle.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblStyle.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStyle.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblStyle.Location = New System.Drawing.Point(8, 80)
        Me.lblStyle.Name = "lblStyle"
        Me.lblStyle.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblStyle.Size = New System.Drawing.Size(49, 17)
        Me.lblStyle.TabIndex = 7
        Me.lblStyle.Text = "&Style:"
        '
        'lblColor
        '
        Me.lblColor.BackColor = System.Drawing.SystemColors.Control
        Me.lblColor.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblColor.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblColor.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblColor.Location = New System.Drawing.Point(8, 20)
        Me.lblColor.Name = "lblColor"
        Me.lblColor.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblColor.Size = New System.Drawing.Size(49, 17)
        Me.lblColor.TabIndex = 1
        Me.lblColor.Text = "Color:"
        '
        'UdLineWidth
        '
        Me.UdLineWidth.Location = New System.Drawing.Point(64, 44)
        Me.UdLineWidth.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.UdLineWidth.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.UdLineWidth.Name = "UdLineWidth"
        Me.UdLineWidth.ReadOnly = True
        Me.UdLineWidth.Size = New System.Drawing.Size(52, 20)
        Me.UdLineWidth.TabIndex = 5
        Me.UdLineWidth.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'cmdSetAsDefault
        '
        Me.cmdSetAsDefault.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSetAsDefault.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSetAsDefault.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdSetAsDefault.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSetAsDefault.Location = New System.Drawing.Point(244, 96)
        Me.cmdSetAsDefault.Name = "cmdSetAsDefault"
        Me.cmdSetAsDefault.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSetAsDefault.Size = New System.Drawing.Size(92, 22)
        Me.cmdSetAsDefault.TabIndex = 22
        Me.cmdSetAsDefault.Text = "Set As &Default"
        Me.cmdSetAsDefault.UseVisualStyleBackColor = False
        '
        'cmdApply
        '
        Me.cmdApply.BackColor = System.Drawing.SystemColors.Control
        Me.cmdApply.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdApply.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdApply.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdApply.Location = New System.Drawing.Point(248, 68)
        Me.cmdApply.Name = "cmdApply"
        Me.cmdApply.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdApply.Size = New System.Drawing.Size(89, 22)
        Me.cmdApply.TabIndex = 21
        Me.cmdApply.Text = "Appl&y"
        Me.cmdApply.UseVisualStyleBackColor = False
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(248, 40)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(89, 22)
        Me.cmdCancel.TabIndex = 20
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = False
        '
        'cmdOK
        '
        Me.cmdOK.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOK.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOK.Location = New System.Drawing.Point(248, 12)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOK.Size = New System.Drawing.Size(89, 22)
        Me.cmdOK.TabIndex = 19
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = False
        '
        'frmTrendLineSet
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(346, 338)
        Me.Controls.Add(Me.fraEights)
        Me.Controls.Add(Me.fraLine)
        Me.Controls.Add(Me.cmdSetAsDefault)
        Me.Controls.Add(Me.cmdApply)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Location = New System.Drawing.Point(3, 22)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmTrendLineSet"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Text = "Trendline Settings"
        Me.fraEights.ResumeLayout(False)
        Me.fraExtn.ResumeLayout(False)
        Me.fraExtn.PerformLayout()
        Me.fraPriceLabel.ResumeLayout(False)
        Me.fraLine.ResumeLayout(False)
        Me.fraLine.PerformLayout()
        CType(Me.UdLineWidth, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

	End Sub
#End Region 
End Class
