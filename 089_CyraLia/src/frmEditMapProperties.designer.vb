Partial Class frmEditMapProperties
    Inherits ZenveLor.frmBase

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.fraTransformColors = New System.Windows.Forms.GroupBox
        Me.cmdShortSignalColor = New System.Windows.Forms.Button
        Me.lblShortSignalColor = New System.Windows.Forms.Label
        Me.lblShortSignal = New System.Windows.Forms.Label
        Me.cmdLongSignalColor = New System.Windows.Forms.Button
        Me.lblLongSignalColor = New System.Windows.Forms.Label
        Me.lblLongSignal = New System.Windows.Forms.Label
        Me.hscRoofColorMultiplier = New System.Windows.Forms.HScrollBar
        Me.hscBodyColorMultiplier = New System.Windows.Forms.HScrollBar
        Me.lblRoofSaturation = New System.Windows.Forms.Label
        Me.lblBodySaturation = New System.Windows.Forms.Label
        Me.cmdHighlightColor = New System.Windows.Forms.Button
        Me.lblHighLightColor = New System.Windows.Forms.Label
        Me.lblHighlight = New System.Windows.Forms.Label
        Me.cmdDownColor = New System.Windows.Forms.Button
        Me.lblDownColor = New System.Windows.Forms.Label
        Me.lblMedian = New System.Windows.Forms.Label
        Me.cmdMedianColor = New System.Windows.Forms.Button
        Me.lblMedianColor = New System.Windows.Forms.Label
        Me.lblDown = New System.Windows.Forms.Label
        Me.cmdUpColor = New System.Windows.Forms.Button
        Me.lblUpColor = New System.Windows.Forms.Label
        Me.lblUp = New System.Windows.Forms.Label
        Me.fraColorSettings = New System.Windows.Forms.GroupBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.cmdSectorBodyColor = New System.Windows.Forms.Button
        Me.lblSectorBodyColor = New System.Windows.Forms.Label
        Me.cmdGridColor = New System.Windows.Forms.Button
        Me.lblGridColor = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.cmdSectorColor = New System.Windows.Forms.Button
        Me.lblSectorColor = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.cmdSectorTextColor = New System.Windows.Forms.Button
        Me.lblSectorTextColor = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.cmdBackgroundColor = New System.Windows.Forms.Button
        Me.lblBackgroundColor = New System.Windows.Forms.Label
        Me.cmdControlTextColor = New System.Windows.Forms.Button
        Me.lblSky = New System.Windows.Forms.Label
        Me.lblControlTextColor = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.cmdControlColor = New System.Windows.Forms.Button
        Me.lblControlColor = New System.Windows.Forms.Label
        Me.hscChartOpaqueness = New System.Windows.Forms.HScrollBar
        Me.lblChartOpaqueness = New System.Windows.Forms.Label
        Me.cmdFloorColor = New System.Windows.Forms.Button
        Me.lblFloorColor = New System.Windows.Forms.Label
        Me.hscAmbientLight = New System.Windows.Forms.HScrollBar
        Me.hscGroupOpaqueness = New System.Windows.Forms.HScrollBar
        Me.hscFloorOpaqueness = New System.Windows.Forms.HScrollBar
        Me.hscControlOpaqueness = New System.Windows.Forms.HScrollBar
        Me.lblText = New System.Windows.Forms.Label
        Me.lblFloor = New System.Windows.Forms.Label
        Me.lblAmbientLight = New System.Windows.Forms.Label
        Me.lblGroupOpaqueness = New System.Windows.Forms.Label
        Me.lblFloorOpaqueness = New System.Windows.Forms.Label
        Me.cmdTextColor = New System.Windows.Forms.Button
        Me.lblTextColor = New System.Windows.Forms.Label
        Me.lblControlOpaqueness = New System.Windows.Forms.Label
        Me.fraDisplayOptions = New System.Windows.Forms.GroupBox
        Me.chkDisplayTooltips = New System.Windows.Forms.CheckBox
        Me.chkAutoSortPlateCylinders = New System.Windows.Forms.CheckBox
        Me.chkDisplaySymbolInfo = New System.Windows.Forms.CheckBox
        Me.chkGroupNames = New System.Windows.Forms.CheckBox
        Me.chkShowGrid = New System.Windows.Forms.CheckBox
        Me.fraSignalOptions = New System.Windows.Forms.GroupBox
        Me.txtNumBlinkSeconds = New System.Windows.Forms.TextBox
        Me.lblNumBlinkSeconds = New System.Windows.Forms.Label
        Me.chkDisplayExitSignals = New System.Windows.Forms.CheckBox
        Me.chkDisplayInTradeSignals = New System.Windows.Forms.CheckBox
        Me.chkDisplayReinforcedSignals = New System.Windows.Forms.CheckBox
        Me.chkDisplayNewSignals = New System.Windows.Forms.CheckBox
        Me.cmdOK = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdReset = New System.Windows.Forms.Button
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.ColorDialog1 = New System.Windows.Forms.ColorDialog
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.lblBackgroundImage = New System.Windows.Forms.Label
        Me.cmdBackgroundImage = New System.Windows.Forms.Button
        Me.optBackgroundImageFixed = New System.Windows.Forms.RadioButton
        Me.optBackgroundImageNone = New System.Windows.Forms.RadioButton
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.cmbControlLook = New System.Windows.Forms.ComboBox
        Me.cmbGroupShape = New System.Windows.Forms.ComboBox
        Me.cmbCylinderShape = New System.Windows.Forms.ComboBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog
        Me.mnuSkins = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuSkinDefault = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSkinClassic = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSkinLight = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSkinStealth = New System.Windows.Forms.ToolStripMenuItem
        Me.fraSectorPlacement = New System.Windows.Forms.GroupBox
        Me.hscGroupSpacingY = New System.Windows.Forms.HScrollBar
        Me.Label13 = New System.Windows.Forms.Label
        Me.hscGroupSpacingX = New System.Windows.Forms.HScrollBar
        Me.Label12 = New System.Windows.Forms.Label
        Me.hscMaxRadius = New System.Windows.Forms.HScrollBar
        Me.Label10 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.txtMaxColumns = New System.Windows.Forms.TextBox
        Me.txtMaxRows = New System.Windows.Forms.TextBox
        Me.optSectorPlacementMaxColumns = New System.Windows.Forms.RadioButton
        Me.optSectorPlacementMaxRows = New System.Windows.Forms.RadioButton
        Me.optSectorPlacementAuto = New System.Windows.Forms.RadioButton
        Me.fraTransformColors.SuspendLayout()
        Me.fraColorSettings.SuspendLayout()
        Me.fraDisplayOptions.SuspendLayout()
        Me.fraSignalOptions.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.mnuSkins.SuspendLayout()
        Me.fraSectorPlacement.SuspendLayout()
        Me.SuspendLayout()
        '
        'fraTransformColors
        '
        Me.fraTransformColors.Controls.Add(Me.hscRoofColorMultiplier)
        Me.fraTransformColors.Controls.Add(Me.hscBodyColorMultiplier)
        Me.fraTransformColors.Controls.Add(Me.lblRoofSaturation)
        Me.fraTransformColors.Controls.Add(Me.lblBodySaturation)
        Me.fraTransformColors.Controls.Add(Me.cmdHighlightColor)
        Me.fraTransformColors.Controls.Add(Me.lblHighLightColor)
        Me.fraTransformColors.Controls.Add(Me.lblHighlight)
        Me.fraTransformColors.Controls.Add(Me.cmdDownColor)
        Me.fraTransformColors.Controls.Add(Me.lblDownColor)
        Me.fraTransformColors.Controls.Add(Me.lblMedian)
        Me.fraTransformColors.Controls.Add(Me.cmdMedianColor)
        Me.fraTransformColors.Controls.Add(Me.lblMedianColor)
        Me.fraTransformColors.Controls.Add(Me.lblDown)
        Me.fraTransformColors.Controls.Add(Me.cmdUpColor)
        Me.fraTransformColors.Controls.Add(Me.lblUpColor)
        Me.fraTransformColors.Controls.Add(Me.lblUp)
        Me.fraTransformColors.Location = New System.Drawing.Point(8, 6)
        Me.fraTransformColors.Name = "fraTransformColors"
        Me.fraTransformColors.Size = New System.Drawing.Size(300, 174)
        Me.fraTransformColors.TabIndex = 0
        Me.fraTransformColors.TabStop = False
        Me.fraTransformColors.Text = "Transformation Colors"
        '
        'cmdShortSignalColor
        '
        Me.cmdShortSignalColor.Location = New System.Drawing.Point(270, 397)
        Me.cmdShortSignalColor.Name = "cmdShortSignalColor"
        Me.cmdShortSignalColor.Size = New System.Drawing.Size(24, 24)
        Me.cmdShortSignalColor.TabIndex = 21
        Me.cmdShortSignalColor.Text = "..."
        Me.cmdShortSignalColor.UseVisualStyleBackColor = True
        '
        'lblShortSignalColor
        '
        Me.lblShortSignalColor.Location = New System.Drawing.Point(147, 403)
        Me.lblShortSignalColor.Name = "lblShortSignalColor"
        Me.lblShortSignalColor.Size = New System.Drawing.Size(120, 13)
        Me.lblShortSignalColor.TabIndex = 20
        Me.lblShortSignalColor.Text = "lblShortSignalColor"
        '
        'lblShortSignal
        '
        Me.lblShortSignal.AutoSize = True
        Me.lblShortSignal.Location = New System.Drawing.Point(6, 403)
        Me.lblShortSignal.Name = "lblShortSignal"
        Me.lblShortSignal.Size = New System.Drawing.Size(130, 13)
        Me.lblShortSignal.TabIndex = 19
        Me.lblShortSignal.Text = "Short Signal/Pattern Color"
        '
        'cmdLongSignalColor
        '
        Me.cmdLongSignalColor.Location = New System.Drawing.Point(270, 373)
        Me.cmdLongSignalColor.Name = "cmdLongSignalColor"
        Me.cmdLongSignalColor.Size = New System.Drawing.Size(24, 24)
        Me.cmdLongSignalColor.TabIndex = 18
        Me.cmdLongSignalColor.Text = "..."
        Me.cmdLongSignalColor.UseVisualStyleBackColor = True
        '
        'lblLongSignalColor
        '
        Me.lblLongSignalColor.Location = New System.Drawing.Point(147, 379)
        Me.lblLongSignalColor.Name = "lblLongSignalColor"
        Me.lblLongSignalColor.Size = New System.Drawing.Size(120, 13)
        Me.lblLongSignalColor.TabIndex = 17
        Me.lblLongSignalColor.Text = "lblLongSignalColor"
        '
        'lblLongSignal
        '
        Me.lblLongSignal.AutoSize = True
        Me.lblLongSignal.Location = New System.Drawing.Point(6, 379)
        Me.lblLongSignal.Name = "lblLongSignal"
        Me.lblLongSignal.Size = New System.Drawing.Size(129, 13)
        Me.lblLongSignal.TabIndex = 16
        Me.lblLongSignal.Text = "Long Signal/Pattern Color"
        '
        'hscRoofColorMultiplier
        '
        Me.hscRoofColorMultiplier.LargeChange = 100
        Me.hscRoofColorMultiplier.Location = New System.Drawing.Point(150, 144)
        Me.hscRoofColorMultiplier.Maximum = 1009
        Me.hscRoofColorMultiplier.Minimum = 10
        Me.hscRoofColorMultiplier.Name = "hscRoofColorMultiplier"
        Me.hscRoofColorMultiplier.Size = New System.Drawing.Size(144, 16)
        Me.hscRoofColorMultiplier.SmallChange = 10
        Me.hscRoofColorMultiplier.TabIndex = 15
        Me.hscRoofColorMultiplier.Value = 100
        '
        'hscBodyColorMultiplier
        '
        Me.hscBodyColorMultiplier.LargeChange = 100
        Me.hscBodyColorMultiplier.Location = New System.Drawing.Point(150, 117)
        Me.hscBodyColorMultiplier.Maximum = 1009
        Me.hscBodyColorMultiplier.Minimum = 10
        Me.hscBodyColorMultiplier.Name = "hscBodyColorMultiplier"
        Me.hscBodyColorMultiplier.Size = New System.Drawing.Size(144, 16)
        Me.hscBodyColorMultiplier.SmallChange = 10
        Me.hscBodyColorMultiplier.TabIndex = 13
        Me.hscBodyColorMultiplier.Value = 100
        '
        'lblRoofSaturation
        '
        Me.lblRoofSaturation.AutoSize = True
        Me.lblRoofSaturation.Location = New System.Drawing.Point(6, 144)
        Me.lblRoofSaturation.Name = "lblRoofSaturation"
        Me.lblRoofSaturation.Size = New System.Drawing.Size(81, 13)
        Me.lblRoofSaturation.TabIndex = 14
        Me.lblRoofSaturation.Text = "Roof Saturation"
        '
        'lblBodySaturation
        '
        Me.lblBodySaturation.AutoSize = True
        Me.lblBodySaturation.Location = New System.Drawing.Point(6, 120)
        Me.lblBodySaturation.Name = "lblBodySaturation"
        Me.lblBodySaturation.Size = New System.Drawing.Size(82, 13)
        Me.lblBodySaturation.TabIndex = 12
        Me.lblBodySaturation.Text = "Body Saturation"
        '
        'cmdHighlightColor
        '
        Me.cmdHighlightColor.Location = New System.Drawing.Point(270, 89)
        Me.cmdHighlightColor.Name = "cmdHighlightColor"
        Me.cmdHighlightColor.Size = New System.Drawing.Size(24, 24)
        Me.cmdHighlightColor.TabIndex = 11
        Me.cmdHighlightColor.Text = "..."
        Me.cmdHighlightColor.UseVisualStyleBackColor = True
        '
        'lblHighLightColor
        '
        Me.lblHighLightColor.Location = New System.Drawing.Point(147, 95)
        Me.lblHighLightColor.Name = "lblHighLightColor"
        Me.lblHighLightColor.Size = New System.Drawing.Size(120, 13)
        Me.lblHighLightColor.TabIndex = 10
        Me.lblHighLightColor.Text = "lblHighLightColor"
        '
        'lblHighlight
        '
        Me.lblHighlight.AutoSize = True
        Me.lblHighlight.Location = New System.Drawing.Point(6, 95)
        Me.lblHighlight.Name = "lblHighlight"
        Me.lblHighlight.Size = New System.Drawing.Size(79, 13)
        Me.lblHighlight.TabIndex = 9
        Me.lblHighlight.Text = "HighLight Color"
        '
        'cmdDownColor
        '
        Me.cmdDownColor.Location = New System.Drawing.Point(270, 64)
        Me.cmdDownColor.Name = "cmdDownColor"
        Me.cmdDownColor.Size = New System.Drawing.Size(24, 24)
        Me.cmdDownColor.TabIndex = 8
        Me.cmdDownColor.Text = "..."
        Me.cmdDownColor.UseVisualStyleBackColor = True
        '
        'lblDownColor
        '
        Me.lblDownColor.Location = New System.Drawing.Point(147, 70)
        Me.lblDownColor.Name = "lblDownColor"
        Me.lblDownColor.Size = New System.Drawing.Size(120, 13)
        Me.lblDownColor.TabIndex = 7
        Me.lblDownColor.Text = "lblDownColor"
        '
        'lblMedian
        '
        Me.lblMedian.AutoSize = True
        Me.lblMedian.Location = New System.Drawing.Point(6, 45)
        Me.lblMedian.Name = "lblMedian"
        Me.lblMedian.Size = New System.Drawing.Size(69, 13)
        Me.lblMedian.TabIndex = 3
        Me.lblMedian.Text = "Median Color"
        '
        'cmdMedianColor
        '
        Me.cmdMedianColor.Location = New System.Drawing.Point(270, 39)
        Me.cmdMedianColor.Name = "cmdMedianColor"
        Me.cmdMedianColor.Size = New System.Drawing.Size(24, 24)
        Me.cmdMedianColor.TabIndex = 5
        Me.cmdMedianColor.Text = "..."
        Me.cmdMedianColor.UseVisualStyleBackColor = True
        '
        'lblMedianColor
        '
        Me.lblMedianColor.Location = New System.Drawing.Point(147, 45)
        Me.lblMedianColor.Name = "lblMedianColor"
        Me.lblMedianColor.Size = New System.Drawing.Size(120, 13)
        Me.lblMedianColor.TabIndex = 4
        Me.lblMedianColor.Text = "lblMedianColor"
        '
        'lblDown
        '
        Me.lblDown.AutoSize = True
        Me.lblDown.Location = New System.Drawing.Point(6, 70)
        Me.lblDown.Name = "lblDown"
        Me.lblDown.Size = New System.Drawing.Size(62, 13)
        Me.lblDown.TabIndex = 6
        Me.lblDown.Text = "Down Color"
        '
        'cmdUpColor
        '
        Me.cmdUpColor.Location = New System.Drawing.Point(270, 15)
        Me.cmdUpColor.Name = "cmdUpColor"
        Me.cmdUpColor.Size = New System.Drawing.Size(24, 24)
        Me.cmdUpColor.TabIndex = 2
        Me.cmdUpColor.Text = "..."
        Me.cmdUpColor.UseVisualStyleBackColor = True
        '
        'lblUpColor
        '
        Me.lblUpColor.Location = New System.Drawing.Point(147, 21)
        Me.lblUpColor.Name = "lblUpColor"
        Me.lblUpColor.Size = New System.Drawing.Size(120, 13)
        Me.lblUpColor.TabIndex = 1
        Me.lblUpColor.Text = "lblUpColor"
        '
        'lblUp
        '
        Me.lblUp.AutoSize = True
        Me.lblUp.Location = New System.Drawing.Point(6, 21)
        Me.lblUp.Name = "lblUp"
        Me.lblUp.Size = New System.Drawing.Size(48, 13)
        Me.lblUp.TabIndex = 0
        Me.lblUp.Text = "Up Color"
        '
        'fraColorSettings
        '
        Me.fraColorSettings.Controls.Add(Me.cmdShortSignalColor)
        Me.fraColorSettings.Controls.Add(Me.Label5)
        Me.fraColorSettings.Controls.Add(Me.lblShortSignalColor)
        Me.fraColorSettings.Controls.Add(Me.cmdSectorBodyColor)
        Me.fraColorSettings.Controls.Add(Me.lblSectorBodyColor)
        Me.fraColorSettings.Controls.Add(Me.cmdGridColor)
        Me.fraColorSettings.Controls.Add(Me.lblShortSignal)
        Me.fraColorSettings.Controls.Add(Me.lblGridColor)
        Me.fraColorSettings.Controls.Add(Me.Label11)
        Me.fraColorSettings.Controls.Add(Me.cmdLongSignalColor)
        Me.fraColorSettings.Controls.Add(Me.Label8)
        Me.fraColorSettings.Controls.Add(Me.cmdSectorColor)
        Me.fraColorSettings.Controls.Add(Me.lblLongSignalColor)
        Me.fraColorSettings.Controls.Add(Me.lblSectorColor)
        Me.fraColorSettings.Controls.Add(Me.Label4)
        Me.fraColorSettings.Controls.Add(Me.lblLongSignal)
        Me.fraColorSettings.Controls.Add(Me.cmdSectorTextColor)
        Me.fraColorSettings.Controls.Add(Me.lblSectorTextColor)
        Me.fraColorSettings.Controls.Add(Me.Label1)
        Me.fraColorSettings.Controls.Add(Me.cmdBackgroundColor)
        Me.fraColorSettings.Controls.Add(Me.lblBackgroundColor)
        Me.fraColorSettings.Controls.Add(Me.cmdControlTextColor)
        Me.fraColorSettings.Controls.Add(Me.lblSky)
        Me.fraColorSettings.Controls.Add(Me.lblControlTextColor)
        Me.fraColorSettings.Controls.Add(Me.Label2)
        Me.fraColorSettings.Controls.Add(Me.cmdControlColor)
        Me.fraColorSettings.Controls.Add(Me.lblControlColor)
        Me.fraColorSettings.Controls.Add(Me.hscChartOpaqueness)
        Me.fraColorSettings.Controls.Add(Me.lblChartOpaqueness)
        Me.fraColorSettings.Controls.Add(Me.cmdFloorColor)
        Me.fraColorSettings.Controls.Add(Me.lblFloorColor)
        Me.fraColorSettings.Controls.Add(Me.hscAmbientLight)
        Me.fraColorSettings.Controls.Add(Me.hscGroupOpaqueness)
        Me.fraColorSettings.Controls.Add(Me.hscFloorOpaqueness)
        Me.fraColorSettings.Controls.Add(Me.hscControlOpaqueness)
        Me.fraColorSettings.Controls.Add(Me.lblText)
        Me.fraColorSettings.Controls.Add(Me.lblFloor)
        Me.fraColorSettings.Controls.Add(Me.lblAmbientLight)
        Me.fraColorSettings.Controls.Add(Me.lblGroupOpaqueness)
        Me.fraColorSettings.Controls.Add(Me.lblFloorOpaqueness)
        Me.fraColorSettings.Controls.Add(Me.cmdTextColor)
        Me.fraColorSettings.Controls.Add(Me.lblTextColor)
        Me.fraColorSettings.Controls.Add(Me.lblControlOpaqueness)
        Me.fraColorSettings.Location = New System.Drawing.Point(8, 186)
        Me.fraColorSettings.Name = "fraColorSettings"
        Me.fraColorSettings.Size = New System.Drawing.Size(300, 425)
        Me.fraColorSettings.TabIndex = 1
        Me.fraColorSettings.TabStop = False
        Me.fraColorSettings.Text = "Color Settings"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(6, 353)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(93, 13)
        Me.Label5.TabIndex = 34
        Me.Label5.Text = "Sector Color Edge"
        '
        'cmdSectorBodyColor
        '
        Me.cmdSectorBodyColor.Location = New System.Drawing.Point(270, 347)
        Me.cmdSectorBodyColor.Name = "cmdSectorBodyColor"
        Me.cmdSectorBodyColor.Size = New System.Drawing.Size(24, 24)
        Me.cmdSectorBodyColor.TabIndex = 36
        Me.cmdSectorBodyColor.Text = "..."
        Me.cmdSectorBodyColor.UseVisualStyleBackColor = True
        '
        'lblSectorBodyColor
        '
        Me.lblSectorBodyColor.Location = New System.Drawing.Point(147, 353)
        Me.lblSectorBodyColor.Name = "lblSectorBodyColor"
        Me.lblSectorBodyColor.Size = New System.Drawing.Size(120, 13)
        Me.lblSectorBodyColor.TabIndex = 35
        Me.lblSectorBodyColor.Text = "Sector Body Color"
        '
        'cmdGridColor
        '
        Me.cmdGridColor.Location = New System.Drawing.Point(270, 196)
        Me.cmdGridColor.Name = "cmdGridColor"
        Me.cmdGridColor.Size = New System.Drawing.Size(24, 24)
        Me.cmdGridColor.TabIndex = 18
        Me.cmdGridColor.Text = "..."
        Me.cmdGridColor.UseVisualStyleBackColor = True
        '
        'lblGridColor
        '
        Me.lblGridColor.Location = New System.Drawing.Point(147, 202)
        Me.lblGridColor.Name = "lblGridColor"
        Me.lblGridColor.Size = New System.Drawing.Size(120, 13)
        Me.lblGridColor.TabIndex = 17
        Me.lblGridColor.Text = "lblGridColor"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(6, 202)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(53, 13)
        Me.Label11.TabIndex = 16
        Me.Label11.Text = "Grid Color"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(6, 328)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(65, 13)
        Me.Label8.TabIndex = 31
        Me.Label8.Text = "Sector Color"
        '
        'cmdSectorColor
        '
        Me.cmdSectorColor.Location = New System.Drawing.Point(270, 322)
        Me.cmdSectorColor.Name = "cmdSectorColor"
        Me.cmdSectorColor.Size = New System.Drawing.Size(24, 24)
        Me.cmdSectorColor.TabIndex = 33
        Me.cmdSectorColor.Text = "..."
        Me.cmdSectorColor.UseVisualStyleBackColor = True
        '
        'lblSectorColor
        '
        Me.lblSectorColor.Location = New System.Drawing.Point(147, 328)
        Me.lblSectorColor.Name = "lblSectorColor"
        Me.lblSectorColor.Size = New System.Drawing.Size(120, 13)
        Me.lblSectorColor.TabIndex = 32
        Me.lblSectorColor.Text = "Sector Color"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(6, 303)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(89, 13)
        Me.Label4.TabIndex = 28
        Me.Label4.Text = "Sector Text Color"
        '
        'cmdSectorTextColor
        '
        Me.cmdSectorTextColor.Location = New System.Drawing.Point(270, 297)
        Me.cmdSectorTextColor.Name = "cmdSectorTextColor"
        Me.cmdSectorTextColor.Size = New System.Drawing.Size(24, 24)
        Me.cmdSectorTextColor.TabIndex = 30
        Me.cmdSectorTextColor.Text = "..."
        Me.cmdSectorTextColor.UseVisualStyleBackColor = True
        '
        'lblSectorTextColor
        '
        Me.lblSectorTextColor.Location = New System.Drawing.Point(147, 303)
        Me.lblSectorTextColor.Name = "lblSectorTextColor"
        Me.lblSectorTextColor.Size = New System.Drawing.Size(120, 13)
        Me.lblSectorTextColor.TabIndex = 29
        Me.lblSectorTextColor.Text = "lblSectortextColor"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 252)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(91, 13)
        Me.Label1.TabIndex = 22
        Me.Label1.Text = "Control Text Color"
        '
        'cmdBackgroundColor
        '
        Me.cmdBackgroundColor.Location = New System.Drawing.Point(270, 147)
        Me.cmdBackgroundColor.Name = "cmdBackgroundColor"
        Me.cmdBackgroundColor.Size = New System.Drawing.Size(24, 24)
        Me.cmdBackgroundColor.TabIndex = 12
        Me.cmdBackgroundColor.Text = "..."
        Me.cmdBackgroundColor.UseVisualStyleBackColor = True
        '
        'lblBackgroundColor
        '
        Me.lblBackgroundColor.Location = New System.Drawing.Point(147, 153)
        Me.lblBackgroundColor.Name = "lblBackgroundColor"
        Me.lblBackgroundColor.Size = New System.Drawing.Size(120, 13)
        Me.lblBackgroundColor.TabIndex = 11
        Me.lblBackgroundColor.Text = "lblBackgroundColor"
        '
        'cmdControlTextColor
        '
        Me.cmdControlTextColor.Location = New System.Drawing.Point(270, 246)
        Me.cmdControlTextColor.Name = "cmdControlTextColor"
        Me.cmdControlTextColor.Size = New System.Drawing.Size(24, 24)
        Me.cmdControlTextColor.TabIndex = 24
        Me.cmdControlTextColor.Text = "..."
        Me.cmdControlTextColor.UseVisualStyleBackColor = True
        '
        'lblSky
        '
        Me.lblSky.AutoSize = True
        Me.lblSky.Location = New System.Drawing.Point(6, 153)
        Me.lblSky.Name = "lblSky"
        Me.lblSky.Size = New System.Drawing.Size(92, 13)
        Me.lblSky.TabIndex = 10
        Me.lblSky.Text = "Background Color"
        '
        'lblControlTextColor
        '
        Me.lblControlTextColor.Location = New System.Drawing.Point(147, 252)
        Me.lblControlTextColor.Name = "lblControlTextColor"
        Me.lblControlTextColor.Size = New System.Drawing.Size(120, 13)
        Me.lblControlTextColor.TabIndex = 23
        Me.lblControlTextColor.Text = "lblControlTextColor"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(6, 227)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(128, 13)
        Me.Label2.TabIndex = 19
        Me.Label2.Text = "Control Background Color"
        '
        'cmdControlColor
        '
        Me.cmdControlColor.Location = New System.Drawing.Point(270, 221)
        Me.cmdControlColor.Name = "cmdControlColor"
        Me.cmdControlColor.Size = New System.Drawing.Size(24, 24)
        Me.cmdControlColor.TabIndex = 21
        Me.cmdControlColor.Text = "..."
        Me.cmdControlColor.UseVisualStyleBackColor = True
        '
        'lblControlColor
        '
        Me.lblControlColor.Location = New System.Drawing.Point(147, 227)
        Me.lblControlColor.Name = "lblControlColor"
        Me.lblControlColor.Size = New System.Drawing.Size(120, 13)
        Me.lblControlColor.TabIndex = 20
        Me.lblControlColor.Text = "lblControlColor"
        '
        'hscChartOpaqueness
        '
        Me.hscChartOpaqueness.Location = New System.Drawing.Point(150, 101)
        Me.hscChartOpaqueness.Maximum = 109
        Me.hscChartOpaqueness.Name = "hscChartOpaqueness"
        Me.hscChartOpaqueness.Size = New System.Drawing.Size(144, 16)
        Me.hscChartOpaqueness.TabIndex = 7
        Me.hscChartOpaqueness.Value = 100
        '
        'lblChartOpaqueness
        '
        Me.lblChartOpaqueness.AutoSize = True
        Me.lblChartOpaqueness.Location = New System.Drawing.Point(6, 101)
        Me.lblChartOpaqueness.Name = "lblChartOpaqueness"
        Me.lblChartOpaqueness.Size = New System.Drawing.Size(95, 13)
        Me.lblChartOpaqueness.TabIndex = 6
        Me.lblChartOpaqueness.Text = "Chart Opaqueness"
        '
        'cmdFloorColor
        '
        Me.cmdFloorColor.Location = New System.Drawing.Point(270, 171)
        Me.cmdFloorColor.Name = "cmdFloorColor"
        Me.cmdFloorColor.Size = New System.Drawing.Size(24, 24)
        Me.cmdFloorColor.TabIndex = 15
        Me.cmdFloorColor.Text = "..."
        Me.cmdFloorColor.UseVisualStyleBackColor = True
        '
        'lblFloorColor
        '
        Me.lblFloorColor.Location = New System.Drawing.Point(147, 177)
        Me.lblFloorColor.Name = "lblFloorColor"
        Me.lblFloorColor.Size = New System.Drawing.Size(120, 13)
        Me.lblFloorColor.TabIndex = 14
        Me.lblFloorColor.Text = "lblFloorColor"
        '
        'hscAmbientLight
        '
        Me.hscAmbientLight.Location = New System.Drawing.Point(150, 125)
        Me.hscAmbientLight.Maximum = 264
        Me.hscAmbientLight.Name = "hscAmbientLight"
        Me.hscAmbientLight.Size = New System.Drawing.Size(144, 16)
        Me.hscAmbientLight.TabIndex = 9
        Me.hscAmbientLight.Value = 100
        '
        'hscGroupOpaqueness
        '
        Me.hscGroupOpaqueness.Location = New System.Drawing.Point(150, 76)
        Me.hscGroupOpaqueness.Maximum = 109
        Me.hscGroupOpaqueness.Name = "hscGroupOpaqueness"
        Me.hscGroupOpaqueness.Size = New System.Drawing.Size(144, 16)
        Me.hscGroupOpaqueness.TabIndex = 5
        Me.hscGroupOpaqueness.Value = 100
        '
        'hscFloorOpaqueness
        '
        Me.hscFloorOpaqueness.Location = New System.Drawing.Point(150, 51)
        Me.hscFloorOpaqueness.Maximum = 109
        Me.hscFloorOpaqueness.Name = "hscFloorOpaqueness"
        Me.hscFloorOpaqueness.Size = New System.Drawing.Size(144, 16)
        Me.hscFloorOpaqueness.TabIndex = 3
        Me.hscFloorOpaqueness.Value = 100
        '
        'hscControlOpaqueness
        '
        Me.hscControlOpaqueness.Location = New System.Drawing.Point(150, 27)
        Me.hscControlOpaqueness.Maximum = 109
        Me.hscControlOpaqueness.Name = "hscControlOpaqueness"
        Me.hscControlOpaqueness.Size = New System.Drawing.Size(144, 16)
        Me.hscControlOpaqueness.TabIndex = 1
        Me.hscControlOpaqueness.Value = 100
        '
        'lblText
        '
        Me.lblText.AutoSize = True
        Me.lblText.Location = New System.Drawing.Point(6, 278)
        Me.lblText.Name = "lblText"
        Me.lblText.Size = New System.Drawing.Size(87, 13)
        Me.lblText.TabIndex = 25
        Me.lblText.Text = "Group Text Color"
        '
        'lblFloor
        '
        Me.lblFloor.AutoSize = True
        Me.lblFloor.Location = New System.Drawing.Point(6, 177)
        Me.lblFloor.Name = "lblFloor"
        Me.lblFloor.Size = New System.Drawing.Size(57, 13)
        Me.lblFloor.TabIndex = 13
        Me.lblFloor.Text = "Floor Color"
        '
        'lblAmbientLight
        '
        Me.lblAmbientLight.AutoSize = True
        Me.lblAmbientLight.Location = New System.Drawing.Point(6, 125)
        Me.lblAmbientLight.Name = "lblAmbientLight"
        Me.lblAmbientLight.Size = New System.Drawing.Size(71, 13)
        Me.lblAmbientLight.TabIndex = 8
        Me.lblAmbientLight.Text = "Ambient Light"
        '
        'lblGroupOpaqueness
        '
        Me.lblGroupOpaqueness.AutoSize = True
        Me.lblGroupOpaqueness.Location = New System.Drawing.Point(6, 76)
        Me.lblGroupOpaqueness.Name = "lblGroupOpaqueness"
        Me.lblGroupOpaqueness.Size = New System.Drawing.Size(99, 13)
        Me.lblGroupOpaqueness.TabIndex = 4
        Me.lblGroupOpaqueness.Text = "Group Opaqueness"
        '
        'lblFloorOpaqueness
        '
        Me.lblFloorOpaqueness.AutoSize = True
        Me.lblFloorOpaqueness.Location = New System.Drawing.Point(6, 51)
        Me.lblFloorOpaqueness.Name = "lblFloorOpaqueness"
        Me.lblFloorOpaqueness.Size = New System.Drawing.Size(93, 13)
        Me.lblFloorOpaqueness.TabIndex = 2
        Me.lblFloorOpaqueness.Text = "Floor Opaqueness"
        '
        'cmdTextColor
        '
        Me.cmdTextColor.Location = New System.Drawing.Point(270, 272)
        Me.cmdTextColor.Name = "cmdTextColor"
        Me.cmdTextColor.Size = New System.Drawing.Size(24, 24)
        Me.cmdTextColor.TabIndex = 27
        Me.cmdTextColor.Text = "..."
        Me.cmdTextColor.UseVisualStyleBackColor = True
        '
        'lblTextColor
        '
        Me.lblTextColor.Location = New System.Drawing.Point(147, 278)
        Me.lblTextColor.Name = "lblTextColor"
        Me.lblTextColor.Size = New System.Drawing.Size(120, 13)
        Me.lblTextColor.TabIndex = 26
        Me.lblTextColor.Text = "lblTextColor"
        '
        'lblControlOpaqueness
        '
        Me.lblControlOpaqueness.AutoSize = True
        Me.lblControlOpaqueness.Location = New System.Drawing.Point(6, 27)
        Me.lblControlOpaqueness.Name = "lblControlOpaqueness"
        Me.lblControlOpaqueness.Size = New System.Drawing.Size(103, 13)
        Me.lblControlOpaqueness.TabIndex = 0
        Me.lblControlOpaqueness.Text = "Control Opaqueness"
        '
        'fraDisplayOptions
        '
        Me.fraDisplayOptions.Controls.Add(Me.chkDisplayTooltips)
        Me.fraDisplayOptions.Controls.Add(Me.chkAutoSortPlateCylinders)
        Me.fraDisplayOptions.Controls.Add(Me.chkDisplaySymbolInfo)
        Me.fraDisplayOptions.Controls.Add(Me.chkGroupNames)
        Me.fraDisplayOptions.Controls.Add(Me.chkShowGrid)
        Me.fraDisplayOptions.Location = New System.Drawing.Point(314, 6)
        Me.fraDisplayOptions.Name = "fraDisplayOptions"
        Me.fraDisplayOptions.Size = New System.Drawing.Size(300, 118)
        Me.fraDisplayOptions.TabIndex = 2
        Me.fraDisplayOptions.TabStop = False
        Me.fraDisplayOptions.Text = "Display Options"
        '
        'chkDisplayTooltips
        '
        Me.chkDisplayTooltips.AutoSize = True
        Me.chkDisplayTooltips.Location = New System.Drawing.Point(9, 97)
        Me.chkDisplayTooltips.Name = "chkDisplayTooltips"
        Me.chkDisplayTooltips.Size = New System.Drawing.Size(100, 17)
        Me.chkDisplayTooltips.TabIndex = 4
        Me.chkDisplayTooltips.Text = "Display &Tooltips"
        Me.chkDisplayTooltips.UseVisualStyleBackColor = True
        '
        'chkAutoSortPlateCylinders
        '
        Me.chkAutoSortPlateCylinders.AutoSize = True
        Me.chkAutoSortPlateCylinders.Location = New System.Drawing.Point(9, 78)
        Me.chkAutoSortPlateCylinders.Name = "chkAutoSortPlateCylinders"
        Me.chkAutoSortPlateCylinders.Size = New System.Drawing.Size(191, 17)
        Me.chkAutoSortPlateCylinders.TabIndex = 3
        Me.chkAutoSortPlateCylinders.Text = "Disable &Auto-sort of plate cylinders."
        Me.chkAutoSortPlateCylinders.UseVisualStyleBackColor = True
        '
        'chkDisplaySymbolInfo
        '
        Me.chkDisplaySymbolInfo.AutoSize = True
        Me.chkDisplaySymbolInfo.Location = New System.Drawing.Point(9, 59)
        Me.chkDisplaySymbolInfo.Name = "chkDisplaySymbolInfo"
        Me.chkDisplaySymbolInfo.Size = New System.Drawing.Size(227, 17)
        Me.chkDisplaySymbolInfo.TabIndex = 2
        Me.chkDisplaySymbolInfo.Text = "Display &Symbol informaiton on mouse over."
        Me.chkDisplaySymbolInfo.UseVisualStyleBackColor = True
        '
        'chkGroupNames
        '
        Me.chkGroupNames.AutoSize = True
        Me.chkGroupNames.Location = New System.Drawing.Point(9, 40)
        Me.chkGroupNames.Name = "chkGroupNames"
        Me.chkGroupNames.Size = New System.Drawing.Size(188, 17)
        Me.chkGroupNames.TabIndex = 1
        Me.chkGroupNames.Text = "Display Group &Names in the world."
        Me.chkGroupNames.UseVisualStyleBackColor = True
        '
        'chkShowGrid
        '
        Me.chkShowGrid.AutoSize = True
        Me.chkShowGrid.Location = New System.Drawing.Point(9, 21)
        Me.chkShowGrid.Name = "chkShowGrid"
        Me.chkShowGrid.Size = New System.Drawing.Size(113, 17)
        Me.chkShowGrid.TabIndex = 0
        Me.chkShowGrid.Text = "Display World &Grid"
        Me.chkShowGrid.UseVisualStyleBackColor = True
        '
        'fraSignalOptions
        '
        Me.fraSignalOptions.Controls.Add(Me.txtNumBlinkSeconds)
        Me.fraSignalOptions.Controls.Add(Me.lblNumBlinkSeconds)
        Me.fraSignalOptions.Controls.Add(Me.chkDisplayExitSignals)
        Me.fraSignalOptions.Controls.Add(Me.chkDisplayInTradeSignals)
        Me.fraSignalOptions.Controls.Add(Me.chkDisplayReinforcedSignals)
        Me.fraSignalOptions.Controls.Add(Me.chkDisplayNewSignals)
        Me.fraSignalOptions.Location = New System.Drawing.Point(314, 127)
        Me.fraSignalOptions.Name = "fraSignalOptions"
        Me.fraSignalOptions.Size = New System.Drawing.Size(300, 119)
        Me.fraSignalOptions.TabIndex = 3
        Me.fraSignalOptions.TabStop = False
        Me.fraSignalOptions.Text = "Signal Options"
        '
        'txtNumBlinkSeconds
        '
        Me.txtNumBlinkSeconds.Location = New System.Drawing.Point(225, 33)
        Me.txtNumBlinkSeconds.Name = "txtNumBlinkSeconds"
        Me.txtNumBlinkSeconds.Size = New System.Drawing.Size(69, 20)
        Me.txtNumBlinkSeconds.TabIndex = 2
        Me.txtNumBlinkSeconds.Text = "0"
        '
        'lblNumBlinkSeconds
        '
        Me.lblNumBlinkSeconds.AutoSize = True
        Me.lblNumBlinkSeconds.Location = New System.Drawing.Point(29, 36)
        Me.lblNumBlinkSeconds.Name = "lblNumBlinkSeconds"
        Me.lblNumBlinkSeconds.Size = New System.Drawing.Size(139, 13)
        Me.lblNumBlinkSeconds.TabIndex = 1
        Me.lblNumBlinkSeconds.Text = "Number of seconds to blink:"
        '
        'chkDisplayExitSignals
        '
        Me.chkDisplayExitSignals.AutoSize = True
        Me.chkDisplayExitSignals.Location = New System.Drawing.Point(9, 95)
        Me.chkDisplayExitSignals.Name = "chkDisplayExitSignals"
        Me.chkDisplayExitSignals.Size = New System.Drawing.Size(118, 17)
        Me.chkDisplayExitSignals.TabIndex = 5
        Me.chkDisplayExitSignals.Text = "Display &Exit signals."
        Me.chkDisplayExitSignals.UseVisualStyleBackColor = True
        '
        'chkDisplayInTradeSignals
        '
        Me.chkDisplayInTradeSignals.AutoSize = True
        Me.chkDisplayInTradeSignals.Location = New System.Drawing.Point(9, 75)
        Me.chkDisplayInTradeSignals.Name = "chkDisplayInTradeSignals"
        Me.chkDisplayInTradeSignals.Size = New System.Drawing.Size(138, 17)
        Me.chkDisplayInTradeSignals.TabIndex = 4
        Me.chkDisplayInTradeSignals.Text = "Display &InTrade signals."
        Me.chkDisplayInTradeSignals.UseVisualStyleBackColor = True
        '
        'chkDisplayReinforcedSignals
        '
        Me.chkDisplayReinforcedSignals.AutoSize = True
        Me.chkDisplayReinforcedSignals.Location = New System.Drawing.Point(9, 55)
        Me.chkDisplayReinforcedSignals.Name = "chkDisplayReinforcedSignals"
        Me.chkDisplayReinforcedSignals.Size = New System.Drawing.Size(153, 17)
        Me.chkDisplayReinforcedSignals.TabIndex = 3
        Me.chkDisplayReinforcedSignals.Text = "Display Rein&forced signals."
        Me.chkDisplayReinforcedSignals.UseVisualStyleBackColor = True
        '
        'chkDisplayNewSignals
        '
        Me.chkDisplayNewSignals.AutoSize = True
        Me.chkDisplayNewSignals.Location = New System.Drawing.Point(9, 19)
        Me.chkDisplayNewSignals.Name = "chkDisplayNewSignals"
        Me.chkDisplayNewSignals.Size = New System.Drawing.Size(180, 17)
        Me.chkDisplayNewSignals.TabIndex = 0
        Me.chkDisplayNewSignals.Text = "Display New &Long/Short signals."
        Me.chkDisplayNewSignals.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(579, 618)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 30)
        Me.cmdOK.TabIndex = 9
        Me.cmdOK.Text = "&OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(498, 618)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 30)
        Me.cmdCancel.TabIndex = 8
        Me.cmdCancel.Text = "&Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdReset
        '
        Me.cmdReset.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdReset.Location = New System.Drawing.Point(8, 618)
        Me.cmdReset.Name = "cmdReset"
        Me.cmdReset.Size = New System.Drawing.Size(75, 30)
        Me.cmdReset.TabIndex = 7
        Me.cmdReset.Text = "&Set Colors"
        Me.cmdReset.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.lblBackgroundImage)
        Me.GroupBox1.Controls.Add(Me.cmdBackgroundImage)
        Me.GroupBox1.Controls.Add(Me.optBackgroundImageFixed)
        Me.GroupBox1.Controls.Add(Me.optBackgroundImageNone)
        Me.GroupBox1.Location = New System.Drawing.Point(314, 350)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(299, 67)
        Me.GroupBox1.TabIndex = 5
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Background Image"
        '
        'lblBackgroundImage
        '
        Me.lblBackgroundImage.AutoEllipsis = True
        Me.lblBackgroundImage.Location = New System.Drawing.Point(106, 40)
        Me.lblBackgroundImage.Name = "lblBackgroundImage"
        Me.lblBackgroundImage.Size = New System.Drawing.Size(155, 13)
        Me.lblBackgroundImage.TabIndex = 2
        Me.lblBackgroundImage.Text = "lblBackgroundImage"
        '
        'cmdBackgroundImage
        '
        Me.cmdBackgroundImage.Location = New System.Drawing.Point(267, 32)
        Me.cmdBackgroundImage.Name = "cmdBackgroundImage"
        Me.cmdBackgroundImage.Size = New System.Drawing.Size(24, 24)
        Me.cmdBackgroundImage.TabIndex = 3
        Me.cmdBackgroundImage.Text = "..."
        Me.cmdBackgroundImage.UseVisualStyleBackColor = True
        '
        'optBackgroundImageFixed
        '
        Me.optBackgroundImageFixed.AutoSize = True
        Me.optBackgroundImageFixed.Location = New System.Drawing.Point(13, 38)
        Me.optBackgroundImageFixed.Name = "optBackgroundImageFixed"
        Me.optBackgroundImageFixed.Size = New System.Drawing.Size(82, 17)
        Me.optBackgroundImageFixed.TabIndex = 1
        Me.optBackgroundImageFixed.TabStop = True
        Me.optBackgroundImageFixed.Text = "Fixed Image"
        Me.optBackgroundImageFixed.UseVisualStyleBackColor = True
        '
        'optBackgroundImageNone
        '
        Me.optBackgroundImageNone.AutoSize = True
        Me.optBackgroundImageNone.Checked = True
        Me.optBackgroundImageNone.Location = New System.Drawing.Point(13, 19)
        Me.optBackgroundImageNone.Name = "optBackgroundImageNone"
        Me.optBackgroundImageNone.Size = New System.Drawing.Size(51, 17)
        Me.optBackgroundImageNone.TabIndex = 0
        Me.optBackgroundImageNone.TabStop = True
        Me.optBackgroundImageNone.Text = "None"
        Me.optBackgroundImageNone.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.cmbControlLook)
        Me.GroupBox2.Controls.Add(Me.cmbGroupShape)
        Me.GroupBox2.Controls.Add(Me.cmbCylinderShape)
        Me.GroupBox2.Controls.Add(Me.Label7)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Location = New System.Drawing.Point(314, 252)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(297, 92)
        Me.GroupBox2.TabIndex = 4
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Look and Feel"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(6, 69)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(70, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Control Look:"
        '
        'cmbControlLook
        '
        Me.cmbControlLook.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbControlLook.FormattingEnabled = True
        Me.cmbControlLook.Items.AddRange(New Object() {"Classic", "Modern", "Stealth"})
        Me.cmbControlLook.Location = New System.Drawing.Point(143, 65)
        Me.cmbControlLook.Name = "cmbControlLook"
        Me.cmbControlLook.Size = New System.Drawing.Size(148, 21)
        Me.cmbControlLook.TabIndex = 5
        '
        'cmbGroupShape
        '
        Me.cmbGroupShape.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbGroupShape.FormattingEnabled = True
        Me.cmbGroupShape.Items.AddRange(New Object() {"Triangle", "Square", "Pentagon", "Hexagon", "Heptagon", "Octagon", "Circle"})
        Me.cmbGroupShape.Location = New System.Drawing.Point(143, 40)
        Me.cmbGroupShape.Name = "cmbGroupShape"
        Me.cmbGroupShape.Size = New System.Drawing.Size(148, 21)
        Me.cmbGroupShape.TabIndex = 3
        '
        'cmbCylinderShape
        '
        Me.cmbCylinderShape.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCylinderShape.FormattingEnabled = True
        Me.cmbCylinderShape.Items.AddRange(New Object() {"Triangle", "Square", "Pentagon", "Hexagon", "Heptagon", "Octagon", "Circle"})
        Me.cmbCylinderShape.Location = New System.Drawing.Point(143, 15)
        Me.cmbCylinderShape.Name = "cmbCylinderShape"
        Me.cmbCylinderShape.Size = New System.Drawing.Size(148, 21)
        Me.cmbCylinderShape.TabIndex = 1
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(6, 42)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(73, 13)
        Me.Label7.TabIndex = 2
        Me.Label7.Text = "Group Shape:"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(6, 18)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(81, 13)
        Me.Label6.TabIndex = 0
        Me.Label6.Text = "Cylinder Shape:"
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'mnuSkins
        '
        Me.mnuSkins.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSkinDefault, Me.mnuSkinClassic, Me.mnuSkinLight, Me.mnuSkinStealth})
        Me.mnuSkins.Name = "mnuSkins"
        Me.mnuSkins.Size = New System.Drawing.Size(110, 92)
        '
        'mnuSkinDefault
        '
        Me.mnuSkinDefault.Name = "mnuSkinDefault"
        Me.mnuSkinDefault.Size = New System.Drawing.Size(109, 22)
        Me.mnuSkinDefault.Text = "Default"
        '
        'mnuSkinClassic
        '
        Me.mnuSkinClassic.Name = "mnuSkinClassic"
        Me.mnuSkinClassic.Size = New System.Drawing.Size(109, 22)
        Me.mnuSkinClassic.Text = "Classic"
        '
        'mnuSkinLight
        '
        Me.mnuSkinLight.Name = "mnuSkinLight"
        Me.mnuSkinLight.Size = New System.Drawing.Size(109, 22)
        Me.mnuSkinLight.Text = "Light"
        '
        'mnuSkinStealth
        '
        Me.mnuSkinStealth.Name = "mnuSkinStealth"
        Me.mnuSkinStealth.Size = New System.Drawing.Size(109, 22)
        Me.mnuSkinStealth.Text = "Stealth"
        '
        'fraSectorPlacement
        '
        Me.fraSectorPlacement.Controls.Add(Me.hscGroupSpacingY)
        Me.fraSectorPlacement.Controls.Add(Me.Label13)
        Me.fraSectorPlacement.Controls.Add(Me.hscGroupSpacingX)
        Me.fraSectorPlacement.Controls.Add(Me.Label12)
        Me.fraSectorPlacement.Controls.Add(Me.hscMaxRadius)
        Me.fraSectorPlacement.Controls.Add(Me.Label10)
        Me.fraSectorPlacement.Controls.Add(Me.Label9)
        Me.fraSectorPlacement.Controls.Add(Me.txtMaxColumns)
        Me.fraSectorPlacement.Controls.Add(Me.txtMaxRows)
        Me.fraSectorPlacement.Controls.Add(Me.optSectorPlacementMaxColumns)
        Me.fraSectorPlacement.Controls.Add(Me.optSectorPlacementMaxRows)
        Me.fraSectorPlacement.Controls.Add(Me.optSectorPlacementAuto)
        Me.fraSectorPlacement.Location = New System.Drawing.Point(314, 423)
        Me.fraSectorPlacement.Name = "fraSectorPlacement"
        Me.fraSectorPlacement.Size = New System.Drawing.Size(344, 188)
        Me.fraSectorPlacement.TabIndex = 6
        Me.fraSectorPlacement.TabStop = False
        Me.fraSectorPlacement.Text = "Placement"
        '
        'hscGroupSpacingY
        '
        Me.hscGroupSpacingY.LargeChange = 5
        Me.hscGroupSpacingY.Location = New System.Drawing.Point(194, 57)
        Me.hscGroupSpacingY.Maximum = 200
        Me.hscGroupSpacingY.Minimum = 5
        Me.hscGroupSpacingY.Name = "hscGroupSpacingY"
        Me.hscGroupSpacingY.Size = New System.Drawing.Size(144, 16)
        Me.hscGroupSpacingY.TabIndex = 12
        Me.hscGroupSpacingY.Value = 10
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(6, 59)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(139, 13)
        Me.Label13.TabIndex = 11
        Me.Label13.Text = "Group Spacing in Sector (Y)"
        '
        'hscGroupSpacingX
        '
        Me.hscGroupSpacingX.LargeChange = 5
        Me.hscGroupSpacingX.Location = New System.Drawing.Point(193, 36)
        Me.hscGroupSpacingX.Maximum = 200
        Me.hscGroupSpacingX.Minimum = 5
        Me.hscGroupSpacingX.Name = "hscGroupSpacingX"
        Me.hscGroupSpacingX.Size = New System.Drawing.Size(144, 16)
        Me.hscGroupSpacingX.TabIndex = 10
        Me.hscGroupSpacingX.Value = 10
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(5, 38)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(139, 13)
        Me.Label12.TabIndex = 9
        Me.Label12.Text = "Group Spacing in Sector (X)"
        '
        'hscMaxRadius
        '
        Me.hscMaxRadius.Location = New System.Drawing.Point(193, 14)
        Me.hscMaxRadius.Minimum = 10
        Me.hscMaxRadius.Name = "hscMaxRadius"
        Me.hscMaxRadius.Size = New System.Drawing.Size(144, 16)
        Me.hscMaxRadius.SmallChange = 5
        Me.hscMaxRadius.TabIndex = 8
        Me.hscMaxRadius.Value = 10
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(6, 78)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(156, 13)
        Me.Label10.TabIndex = 2
        Me.Label10.Text = "Group Placement inside Sector:"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(5, 16)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(70, 13)
        Me.Label9.TabIndex = 0
        Me.Label9.Text = "Cylinder Size:"
        '
        'txtMaxColumns
        '
        Me.txtMaxColumns.Location = New System.Drawing.Point(196, 132)
        Me.txtMaxColumns.MaxLength = 1
        Me.txtMaxColumns.Name = "txtMaxColumns"
        Me.txtMaxColumns.Size = New System.Drawing.Size(34, 20)
        Me.txtMaxColumns.TabIndex = 7
        Me.txtMaxColumns.Text = "1"
        '
        'txtMaxRows
        '
        Me.txtMaxRows.Location = New System.Drawing.Point(196, 112)
        Me.txtMaxRows.MaxLength = 1
        Me.txtMaxRows.Name = "txtMaxRows"
        Me.txtMaxRows.Size = New System.Drawing.Size(34, 20)
        Me.txtMaxRows.TabIndex = 5
        Me.txtMaxRows.Text = "1"
        '
        'optSectorPlacementMaxColumns
        '
        Me.optSectorPlacementMaxColumns.AutoSize = True
        Me.optSectorPlacementMaxColumns.Location = New System.Drawing.Point(24, 134)
        Me.optSectorPlacementMaxColumns.Name = "optSectorPlacementMaxColumns"
        Me.optSectorPlacementMaxColumns.Size = New System.Drawing.Size(141, 17)
        Me.optSectorPlacementMaxColumns.TabIndex = 6
        Me.optSectorPlacementMaxColumns.Text = "Limit Number of Columns"
        Me.optSectorPlacementMaxColumns.UseVisualStyleBackColor = True
        '
        'optSectorPlacementMaxRows
        '
        Me.optSectorPlacementMaxRows.AutoSize = True
        Me.optSectorPlacementMaxRows.Location = New System.Drawing.Point(24, 114)
        Me.optSectorPlacementMaxRows.Name = "optSectorPlacementMaxRows"
        Me.optSectorPlacementMaxRows.Size = New System.Drawing.Size(128, 17)
        Me.optSectorPlacementMaxRows.TabIndex = 4
        Me.optSectorPlacementMaxRows.Text = "Limit Number of Rows"
        Me.optSectorPlacementMaxRows.UseVisualStyleBackColor = True
        '
        'optSectorPlacementAuto
        '
        Me.optSectorPlacementAuto.AutoSize = True
        Me.optSectorPlacementAuto.Location = New System.Drawing.Point(24, 94)
        Me.optSectorPlacementAuto.Name = "optSectorPlacementAuto"
        Me.optSectorPlacementAuto.Size = New System.Drawing.Size(47, 17)
        Me.optSectorPlacementAuto.TabIndex = 3
        Me.optSectorPlacementAuto.Text = "Auto"
        Me.optSectorPlacementAuto.UseVisualStyleBackColor = True
        '
        'frmEditMapProperties
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(661, 651)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.fraSectorPlacement)
        Me.Controls.Add(Me.cmdReset)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.fraColorSettings)
        Me.Controls.Add(Me.fraDisplayOptions)
        Me.Controls.Add(Me.fraSignalOptions)
        Me.Controls.Add(Me.fraTransformColors)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmEditMapProperties"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Edit Map Properties"
        Me.fraTransformColors.ResumeLayout(False)
        Me.fraTransformColors.PerformLayout()
        Me.fraColorSettings.ResumeLayout(False)
        Me.fraColorSettings.PerformLayout()
        Me.fraDisplayOptions.ResumeLayout(False)
        Me.fraDisplayOptions.PerformLayout()
        Me.fraSignalOptions.ResumeLayout(False)
        Me.fraSignalOptions.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.mnuSkins.ResumeLayout(False)
        Me.fraSectorPlacement.ResumeLayout(False)
        Me.fraSectorPlacement.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
End Class
