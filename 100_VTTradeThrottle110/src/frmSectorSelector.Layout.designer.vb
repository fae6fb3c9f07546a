Partial Class frmSectorSelector
    Inherits VelnoMex.frmThrottleBase

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.tabControl = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.ctlThrottleSettingsGroup1 = New VelnoMex.ctlThrottleSettings()
        Me.fraGroup1 = New System.Windows.Forms.GroupBox()
        Me.cmdGroup1_Method = New System.Windows.Forms.ComboBox()
        Me.fraGroup1_StrongETFs = New System.Windows.Forms.GroupBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Panel10 = New System.Windows.Forms.Panel()
        Me.optGroup1_Descending = New System.Windows.Forms.RadioButton()
        Me.optGroup1_Ascending = New System.Windows.Forms.RadioButton()
        Me.lblGroup1_MS_MaxETFs = New System.Windows.Forms.Label()
        Me.txtGroup1_MS_MaxETFs = New System.Windows.Forms.TextBox()
        Me.txtGroup1_MS_MultiETFs = New System.Windows.Forms.TextBox()
        Me.optGroup1_MS_MultiETFs = New System.Windows.Forms.RadioButton()
        Me.txtGroup1_MS_MultiPairs = New System.Windows.Forms.TextBox()
        Me.optGroup1_MS_Simple = New System.Windows.Forms.RadioButton()
        Me.optGroup1_MS_MultiPairs = New System.Windows.Forms.RadioButton()
        Me.txtGroup1_MS_ETFSelector = New System.Windows.Forms.TextBox()
        Me.Label31 = New System.Windows.Forms.Label()
        Me.Label32 = New System.Windows.Forms.Label()
        Me.optGroup1_HedgeSector = New System.Windows.Forms.RadioButton()
        Me.optGroup1_MaxEquity = New System.Windows.Forms.RadioButton()
        Me.txtGroup1_HedgeAllocation = New System.Windows.Forms.TextBox()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtGroup1_MaxBP = New System.Windows.Forms.TextBox()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.ctlThrottleSettingsGroup2 = New VelnoMex.ctlThrottleSettings()
        Me.fraGroup2 = New System.Windows.Forms.GroupBox()
        Me.cmdGroup2_Method = New System.Windows.Forms.ComboBox()
        Me.Label36 = New System.Windows.Forms.Label()
        Me.fraGroup2_StrongETFs = New System.Windows.Forms.GroupBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Panel9 = New System.Windows.Forms.Panel()
        Me.optGroup2_Descending = New System.Windows.Forms.RadioButton()
        Me.optGroup2_Ascending = New System.Windows.Forms.RadioButton()
        Me.lblGroup2_MS_MaxETFs = New System.Windows.Forms.Label()
        Me.txtGroup2_MS_MaxETFs = New System.Windows.Forms.TextBox()
        Me.txtGroup2_MS_MultiETFs = New System.Windows.Forms.TextBox()
        Me.optGroup2_MS_MultiETFs = New System.Windows.Forms.RadioButton()
        Me.txtGroup2_MS_MultiPairs = New System.Windows.Forms.TextBox()
        Me.optGroup2_MS_Simple = New System.Windows.Forms.RadioButton()
        Me.optGroup2_MS_MultiPairs = New System.Windows.Forms.RadioButton()
        Me.txtGroup2_MS_ETFSelector = New System.Windows.Forms.TextBox()
        Me.Label27 = New System.Windows.Forms.Label()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.optGroup2_HedgeSector = New System.Windows.Forms.RadioButton()
        Me.optGroup2_MaxEquity = New System.Windows.Forms.RadioButton()
        Me.txtGroup2_HedgeAllocation = New System.Windows.Forms.TextBox()
        Me.txtGroup2_MaxBP = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.ctlThrottleSettingsGroup3 = New VelnoMex.ctlThrottleSettings()
        Me.fraGroup3 = New System.Windows.Forms.GroupBox()
        Me.cmdGroup3_Method = New System.Windows.Forms.ComboBox()
        Me.Label43 = New System.Windows.Forms.Label()
        Me.fraGroup3_StrongETFs = New System.Windows.Forms.GroupBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Panel8 = New System.Windows.Forms.Panel()
        Me.optGroup3_Descending = New System.Windows.Forms.RadioButton()
        Me.optGroup3_Ascending = New System.Windows.Forms.RadioButton()
        Me.lblGroup3_MS_MaxETFs = New System.Windows.Forms.Label()
        Me.txtGroup3_MS_MaxETFs = New System.Windows.Forms.TextBox()
        Me.txtGroup3_MS_MultiETFs = New System.Windows.Forms.TextBox()
        Me.optGroup3_MS_MultiETFs = New System.Windows.Forms.RadioButton()
        Me.txtGroup3_MS_MultiPairs = New System.Windows.Forms.TextBox()
        Me.optGroup3_MS_Simple = New System.Windows.Forms.RadioButton()
        Me.optGroup3_MS_MultiPairs = New System.Windows.Forms.RadioButton()
        Me.txtGroup3_MS_ETFSelector = New System.Windows.Forms.TextBox()
        Me.Label37 = New System.Windows.Forms.Label()
        Me.Label38 = New System.Windows.Forms.Label()
        Me.optGroup3_HedgeSector = New System.Windows.Forms.RadioButton()
        Me.optGroup3_MaxEquity = New System.Windows.Forms.RadioButton()
        Me.txtGroup3_HedgeAllocation = New System.Windows.Forms.TextBox()
        Me.txtGroup3_MaxBP = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.TabPage4 = New System.Windows.Forms.TabPage()
        Me.ctlThrottleSettingsGroup4 = New VelnoMex.ctlThrottleSettings()
        Me.fraGroup4 = New System.Windows.Forms.GroupBox()
        Me.cmdGroup4_Method = New System.Windows.Forms.ComboBox()
        Me.Label50 = New System.Windows.Forms.Label()
        Me.fraGroup4_StrongETFs = New System.Windows.Forms.GroupBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Panel7 = New System.Windows.Forms.Panel()
        Me.optGroup4_Descending = New System.Windows.Forms.RadioButton()
        Me.optGroup4_Ascending = New System.Windows.Forms.RadioButton()
        Me.lblGroup4_MS_MaxETFs = New System.Windows.Forms.Label()
        Me.txtGroup4_MS_MaxETFs = New System.Windows.Forms.TextBox()
        Me.txtGroup4_MS_MultiETFs = New System.Windows.Forms.TextBox()
        Me.optGroup4_MS_MultiETFs = New System.Windows.Forms.RadioButton()
        Me.txtGroup4_MS_MultiPairs = New System.Windows.Forms.TextBox()
        Me.optGroup4_MS_Simple = New System.Windows.Forms.RadioButton()
        Me.optGroup4_MS_MultiPairs = New System.Windows.Forms.RadioButton()
        Me.txtGroup4_MS_ETFSelector = New System.Windows.Forms.TextBox()
        Me.Label44 = New System.Windows.Forms.Label()
        Me.Label45 = New System.Windows.Forms.Label()
        Me.optGroup4_HedgeSector = New System.Windows.Forms.RadioButton()
        Me.optGroup4_MaxEquity = New System.Windows.Forms.RadioButton()
        Me.txtGroup4_HedgeAllocation = New System.Windows.Forms.TextBox()
        Me.txtGroup4_MaxBP = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.TabPage5 = New System.Windows.Forms.TabPage()
        Me.ctlThrottleSettingsGroup5 = New VelnoMex.ctlThrottleSettings()
        Me.fraGroup5 = New System.Windows.Forms.GroupBox()
        Me.cmdGroup5_Method = New System.Windows.Forms.ComboBox()
        Me.Label57 = New System.Windows.Forms.Label()
        Me.optGroup5_HedgeSector = New System.Windows.Forms.RadioButton()
        Me.optGroup5_MaxEquity = New System.Windows.Forms.RadioButton()
        Me.txtGroup5_HedgeAllocation = New System.Windows.Forms.TextBox()
        Me.txtGroup5_MaxBP = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.fraGroup5_StrongETFs = New System.Windows.Forms.GroupBox()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.Panel6 = New System.Windows.Forms.Panel()
        Me.optGroup5_Descending = New System.Windows.Forms.RadioButton()
        Me.optGroup5_Ascending = New System.Windows.Forms.RadioButton()
        Me.lblGroup5_MS_MaxETFs = New System.Windows.Forms.Label()
        Me.txtGroup5_MS_MaxETFs = New System.Windows.Forms.TextBox()
        Me.txtGroup5_MS_MultiETFs = New System.Windows.Forms.TextBox()
        Me.optGroup5_MS_MultiETFs = New System.Windows.Forms.RadioButton()
        Me.txtGroup5_MS_MultiPairs = New System.Windows.Forms.TextBox()
        Me.optGroup5_MS_Simple = New System.Windows.Forms.RadioButton()
        Me.optGroup5_MS_MultiPairs = New System.Windows.Forms.RadioButton()
        Me.txtGroup5_MS_ETFSelector = New System.Windows.Forms.TextBox()
        Me.Label51 = New System.Windows.Forms.Label()
        Me.Label52 = New System.Windows.Forms.Label()
        Me.TabPage6 = New System.Windows.Forms.TabPage()
        Me.ctlThrottleSettingsGroup6 = New VelnoMex.ctlThrottleSettings()
        Me.fraGroup6 = New System.Windows.Forms.GroupBox()
        Me.cmdGroup6_Method = New System.Windows.Forms.ComboBox()
        Me.Label64 = New System.Windows.Forms.Label()
        Me.fraGroup6_StrongETFs = New System.Windows.Forms.GroupBox()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.Panel5 = New System.Windows.Forms.Panel()
        Me.optGroup6_Descending = New System.Windows.Forms.RadioButton()
        Me.optGroup6_Ascending = New System.Windows.Forms.RadioButton()
        Me.lblGroup6_MS_MaxETFs = New System.Windows.Forms.Label()
        Me.txtGroup6_MS_MaxETFs = New System.Windows.Forms.TextBox()
        Me.txtGroup6_MS_MultiETFs = New System.Windows.Forms.TextBox()
        Me.optGroup6_MS_MultiETFs = New System.Windows.Forms.RadioButton()
        Me.txtGroup6_MS_MultiPairs = New System.Windows.Forms.TextBox()
        Me.optGroup6_MS_Simple = New System.Windows.Forms.RadioButton()
        Me.optGroup6_MS_MultiPairs = New System.Windows.Forms.RadioButton()
        Me.txtGroup6_MS_ETFSelector = New System.Windows.Forms.TextBox()
        Me.Label58 = New System.Windows.Forms.Label()
        Me.Label59 = New System.Windows.Forms.Label()
        Me.optGroup6_HedgeSector = New System.Windows.Forms.RadioButton()
        Me.optGroup6_MaxEquity = New System.Windows.Forms.RadioButton()
        Me.txtGroup6_HedgeAllocation = New System.Windows.Forms.TextBox()
        Me.txtGroup6_MaxBP = New System.Windows.Forms.TextBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.TabPage7 = New System.Windows.Forms.TabPage()
        Me.ctlThrottleSettingsGroup7 = New VelnoMex.ctlThrottleSettings()
        Me.fraGroup7 = New System.Windows.Forms.GroupBox()
        Me.cmdGroup7_Method = New System.Windows.Forms.ComboBox()
        Me.Label71 = New System.Windows.Forms.Label()
        Me.fraGroup7_StrongETFs = New System.Windows.Forms.GroupBox()
        Me.Label25 = New System.Windows.Forms.Label()
        Me.Label26 = New System.Windows.Forms.Label()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.optGroup7_Descending = New System.Windows.Forms.RadioButton()
        Me.optGroup7_Ascending = New System.Windows.Forms.RadioButton()
        Me.lblGroup7_MS_MaxETFs = New System.Windows.Forms.Label()
        Me.txtGroup7_MS_MaxETFs = New System.Windows.Forms.TextBox()
        Me.txtGroup7_MS_MultiETFs = New System.Windows.Forms.TextBox()
        Me.optGroup7_MS_MultiETFs = New System.Windows.Forms.RadioButton()
        Me.txtGroup7_MS_MultiPairs = New System.Windows.Forms.TextBox()
        Me.optGroup7_MS_Simple = New System.Windows.Forms.RadioButton()
        Me.optGroup7_MS_MultiPairs = New System.Windows.Forms.RadioButton()
        Me.txtGroup7_MS_ETFSelector = New System.Windows.Forms.TextBox()
        Me.Label65 = New System.Windows.Forms.Label()
        Me.Label66 = New System.Windows.Forms.Label()
        Me.optGroup7_HedgeSector = New System.Windows.Forms.RadioButton()
        Me.optGroup7_MaxEquity = New System.Windows.Forms.RadioButton()
        Me.txtGroup7_HedgeAllocation = New System.Windows.Forms.TextBox()
        Me.txtGroup7_MaxBP = New System.Windows.Forms.TextBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.TabPage8 = New System.Windows.Forms.TabPage()
        Me.ctlThrottleSettingsGroup8 = New VelnoMex.ctlThrottleSettings()
        Me.fraGroup8 = New System.Windows.Forms.GroupBox()
        Me.cmdGroup8_Method = New System.Windows.Forms.ComboBox()
        Me.Label78 = New System.Windows.Forms.Label()
        Me.fraGroup8_StrongETFs = New System.Windows.Forms.GroupBox()
        Me.Label29 = New System.Windows.Forms.Label()
        Me.Label30 = New System.Windows.Forms.Label()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.optGroup8_Descending = New System.Windows.Forms.RadioButton()
        Me.optGroup8_Ascending = New System.Windows.Forms.RadioButton()
        Me.lblGroup8_MS_MaxETFs = New System.Windows.Forms.Label()
        Me.txtGroup8_MS_MaxETFs = New System.Windows.Forms.TextBox()
        Me.txtGroup8_MS_MultiETFs = New System.Windows.Forms.TextBox()
        Me.optGroup8_MS_MultiETFs = New System.Windows.Forms.RadioButton()
        Me.txtGroup8_MS_MultiPairs = New System.Windows.Forms.TextBox()
        Me.optGroup8_MS_Simple = New System.Windows.Forms.RadioButton()
        Me.optGroup8_MS_MultiPairs = New System.Windows.Forms.RadioButton()
        Me.txtGroup8_MS_ETFSelector = New System.Windows.Forms.TextBox()
        Me.Label72 = New System.Windows.Forms.Label()
        Me.Label73 = New System.Windows.Forms.Label()
        Me.optGroup8_HedgeSector = New System.Windows.Forms.RadioButton()
        Me.optGroup8_MaxEquity = New System.Windows.Forms.RadioButton()
        Me.txtGroup8_HedgeAllocation = New System.Windows.Forms.TextBox()
        Me.txtGroup8_MaxBP = New System.Windows.Forms.TextBox()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.TabPage9 = New System.Windows.Forms.TabPage()
        Me.ctlThrottleSettingsGroup9 = New VelnoMex.ctlThrottleSettings()
        Me.fraGroup9 = New System.Windows.Forms.GroupBox()
        Me.cmdGroup9_Method = New System.Windows.Forms.ComboBox()
        Me.Label85 = New System.Windows.Forms.Label()
        Me.fraGroup9_StrongETFs = New System.Windows.Forms.GroupBox()
        Me.Label33 = New System.Windows.Forms.Label()
        Me.Label34 = New System.Windows.Forms.Label()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.optGroup9_Descending = New System.Windows.Forms.RadioButton()
        Me.optGroup9_Ascending = New System.Windows.Forms.RadioButton()
        Me.lblGroup9_MS_MaxETFs = New System.Windows.Forms.Label()
        Me.txtGroup9_MS_MaxETFs = New System.Windows.Forms.TextBox()
        Me.txtGroup9_MS_MultiETFs = New System.Windows.Forms.TextBox()
        Me.optGroup9_MS_MultiETFs = New System.Windows.Forms.RadioButton()
        Me.txtGroup9_MS_MultiPairs = New System.Windows.Forms.TextBox()
        Me.optGroup9_MS_Simple = New System.Windows.Forms.RadioButton()
        Me.optGroup9_MS_MultiPairs = New System.Windows.Forms.RadioButton()
        Me.txtGroup9_MS_ETFSelector = New System.Windows.Forms.TextBox()
        Me.Label79 = New System.Windows.Forms.Label()
        Me.Label80 = New System.Windows.Forms.Label()
        Me.optGroup9_HedgeSector = New System.Windows.Forms.RadioButton()
        Me.optGroup9_MaxEquity = New System.Windows.Forms.RadioButton()
        Me.txtGroup9_HedgeAllocation = New System.Windows.Forms.TextBox()
        Me.txtGroup9_MaxBP = New System.Windows.Forms.TextBox()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.TabPage10 = New System.Windows.Forms.TabPage()
        Me.ctlThrottleSettingsGroup10 = New VelnoMex.ctlThrottleSettings()
        Me.fraGroup10 = New System.Windows.Forms.GroupBox()
        Me.cmdGroup10_Method = New System.Windows.Forms.ComboBox()
        Me.Label92 = New System.Windows.Forms.Label()
        Me.fraGroup10_StrongETFs = New System.Windows.Forms.GroupBox()
        Me.Label35 = New System.Windows.Forms.Label()
        Me.Label39 = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.optGroup10_Descending = New System.Windows.Forms.RadioButton()
        Me.optGroup10_Ascending = New System.Windows.Forms.RadioButton()
        Me.lblGroup10_MS_MaxETFs = New System.Windows.Forms.Label()
        Me.txtGroup10_MS_MaxETFs = New System.Windows.Forms.TextBox()
        Me.txtGroup10_MS_MultiETFs = New System.Windows.Forms.TextBox()
        Me.optGroup10_MS_MultiETFs = New System.Windows.Forms.RadioButton()
        Me.txtGroup10_MS_MultiPairs = New System.Windows.Forms.TextBox()
        Me.optGroup10_MS_Simple = New System.Windows.Forms.RadioButton()
        Me.optGroup10_MS_MultiPairs = New System.Windows.Forms.RadioButton()
        Me.txtGroup10_MS_ETFSelector = New System.Windows.Forms.TextBox()
        Me.Label86 = New System.Windows.Forms.Label()
        Me.Label87 = New System.Windows.Forms.Label()
        Me.optGroup10_HedgeSector = New System.Windows.Forms.RadioButton()
        Me.optGroup10_MaxEquity = New System.Windows.Forms.RadioButton()
        Me.txtGroup10_HedgeAllocation = New System.Windows.Forms.TextBox()
        Me.txtGroup10_MaxBP = New System.Windows.Forms.TextBox()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.pnlTradeControls.SuspendLayout()
        Me.tabControl.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.fraGroup1.SuspendLayout()
        Me.fraGroup1_StrongETFs.SuspendLayout()
        Me.Panel10.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.fraGroup2.SuspendLayout()
        Me.fraGroup2_StrongETFs.SuspendLayout()
        Me.Panel9.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.fraGroup3.SuspendLayout()
        Me.fraGroup3_StrongETFs.SuspendLayout()
        Me.Panel8.SuspendLayout()
        Me.TabPage4.SuspendLayout()
        Me.fraGroup4.SuspendLayout()
        Me.fraGroup4_StrongETFs.SuspendLayout()
        Me.Panel7.SuspendLayout()
        Me.TabPage5.SuspendLayout()
        Me.fraGroup5.SuspendLayout()
        Me.fraGroup5_StrongETFs.SuspendLayout()
        Me.Panel6.SuspendLayout()
        Me.TabPage6.SuspendLayout()
        Me.fraGroup6.SuspendLayout()
        Me.fraGroup6_StrongETFs.SuspendLayout()
        Me.Panel5.SuspendLayout()
        Me.TabPage7.SuspendLayout()
        Me.fraGroup7.SuspendLayout()
        Me.fraGroup7_StrongETFs.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.TabPage8.SuspendLayout()
        Me.fraGroup8.SuspendLayout()
        Me.fraGroup8_StrongETFs.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.TabPage9.SuspendLayout()
        Me.fraGroup9.SuspendLayout()
        Me.fraGroup9_StrongETFs.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.TabPage10.SuspendLayout()
        Me.fraGroup10.SuspendLayout()
        Me.fraGroup10_StrongETFs.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdSave
        '
        Me.cmdSave.Location = New System.Drawing.Point(748, 656)
        '
        'lblOVWarningLabel
        '
        Me.lblOVWarningLabel.Location = New System.Drawing.Point(8, 625)
        '
        'lblWarnings
        '
        Me.lblWarnings.Location = New System.Drawing.Point(154, 625)
        Me.lblWarnings.Size = New System.Drawing.Size(1043, 18)
        Me.lblWarnings.Text = "Interval bars needs to be a positive number."
        '
        'cmdClose
        '
        Me.cmdClose.Location = New System.Drawing.Point(829, 656)
        '
        'ctlThrottleSettings1
        '
        Me.ctlThrottleSettings1.Location = New System.Drawing.Point(1, 362)
        Me.ctlThrottleSettings1.Size = New System.Drawing.Size(612, 260)
        Me.ctlThrottleSettings1.Visible = False
        '
        'cmdSaveAs
        '
        Me.cmdSaveAs.Location = New System.Drawing.Point(667, 656)
        '
        'pnlTimeframe
        '
        Me.pnlTimeframe.Location = New System.Drawing.Point(152, 35)
        '
        'lblMaxPercOfEquity
        '
        Me.lblMaxPercOfEquity.Visible = False
        '
        'txtMaxPercEquity
        '
        Me.txtMaxPercEquity.Visible = False
        '
        'ctlPrivoTraMarketStates1
        '
        Me.ctlPrivoTraMarketStates1.Location = New System.Drawing.Point(619, 138)
        Me.ctlPrivoTraMarketStates1.Size = New System.Drawing.Size(294, 484)
        '
        'cmdDebug
        '
        Me.cmdDebug.Location = New System.Drawing.Point(586, 656)
        Me.cmdDebug.Visible = True
        '
        'tabControl
        '
        Me.tabControl.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.tabControl.Controls.Add(Me.TabPage1)
        Me.tabControl.Controls.Add(Me.TabPage2)
        Me.tabControl.Controls.Add(Me.TabPage3)
        Me.tabControl.Controls.Add(Me.TabPage4)
        Me.tabControl.Controls.Add(Me.TabPage5)
        Me.tabControl.Controls.Add(Me.TabPage6)
        Me.tabControl.Controls.Add(Me.TabPage7)
        Me.tabControl.Controls.Add(Me.TabPage8)
        Me.tabControl.Controls.Add(Me.TabPage9)
        Me.tabControl.Controls.Add(Me.TabPage10)
        Me.tabControl.Location = New System.Drawing.Point(2, 134)
        Me.tabControl.Name = "tabControl"
        Me.tabControl.SelectedIndex = 0
        Me.tabControl.Size = New System.Drawing.Size(601, 488)
        Me.tabControl.TabIndex = 36
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.ctlThrottleSettingsGroup1)
        Me.TabPage1.Controls.Add(Me.fraGroup1)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(593, 462)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Sector 1"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'ctlThrottleSettingsGroup1
        '
        Me.ctlThrottleSettingsGroup1.Location = New System.Drawing.Point(6, 256)
        Me.ctlThrottleSettingsGroup1.Name = "ctlThrottleSettingsGroup1"
        Me.ctlThrottleSettingsGroup1.Size = New System.Drawing.Size(584, 193)
        Me.ctlThrottleSettingsGroup1.TabIndex = 0
        '
        'fraGroup1
        '
        Me.fraGroup1.Controls.Add(Me.cmdGroup1_Method)
        Me.fraGroup1.Controls.Add(Me.fraGroup1_StrongETFs)
        Me.fraGroup1.Controls.Add(Me.optGroup1_HedgeSector)
        Me.fraGroup1.Controls.Add(Me.optGroup1_MaxEquity)
        Me.fraGroup1.Controls.Add(Me.txtGroup1_HedgeAllocation)
        Me.fraGroup1.Controls.Add(Me.Label22)
        Me.fraGroup1.Controls.Add(Me.Label5)
        Me.fraGroup1.Controls.Add(Me.txtGroup1_MaxBP)
        Me.fraGroup1.Location = New System.Drawing.Point(8, 11)
        Me.fraGroup1.Name = "fraGroup1"
        Me.fraGroup1.Size = New System.Drawing.Size(582, 250)
        Me.fraGroup1.TabIndex = 1
        Me.fraGroup1.TabStop = False
        Me.fraGroup1.Text = "Symbol Selection"
        '
        'cmdGroup1_Method
        '
        Me.cmdGroup1_Method.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmdGroup1_Method.FormattingEnabled = True
        Me.cmdGroup1_Method.Items.AddRange(New Object() {"Top-Down", "Bottom-Up", "Symbol"})
        Me.cmdGroup1_Method.Location = New System.Drawing.Point(144, 19)
        Me.cmdGroup1_Method.Name = "cmdGroup1_Method"
        Me.cmdGroup1_Method.Size = New System.Drawing.Size(119, 21)
        Me.cmdGroup1_Method.TabIndex = 78
        '
        'fraGroup1_StrongETFs
        '
        Me.fraGroup1_StrongETFs.Controls.Add(Me.Label6)
        Me.fraGroup1_StrongETFs.Controls.Add(Me.Label2)
        Me.fraGroup1_StrongETFs.Controls.Add(Me.Panel10)
        Me.fraGroup1_StrongETFs.Controls.Add(Me.lblGroup1_MS_MaxETFs)
        Me.fraGroup1_StrongETFs.Controls.Add(Me.txtGroup1_MS_MaxETFs)
        Me.fraGroup1_StrongETFs.Controls.Add(Me.txtGroup1_MS_MultiETFs)
        Me.fraGroup1_StrongETFs.Controls.Add(Me.optGroup1_MS_MultiETFs)
        Me.fraGroup1_StrongETFs.Controls.Add(Me.txtGroup1_MS_MultiPairs)
        Me.fraGroup1_StrongETFs.Controls.Add(Me.optGroup1_MS_Simple)
        Me.fraGroup1_StrongETFs.Controls.Add(Me.optGroup1_MS_MultiPairs)
        Me.fraGroup1_StrongETFs.Controls.Add(Me.txtGroup1_MS_ETFSelector)
        Me.fraGroup1_StrongETFs.Controls.Add(Me.Label31)
        Me.fraGroup1_StrongETFs.Controls.Add(Me.Label32)
        Me.fraGroup1_StrongETFs.Location = New System.Drawing.Point(13, 82)
        Me.fraGroup1_StrongETFs.Name = "fraGroup1_StrongETFs"
        Me.fraGroup1_StrongETFs.Size = New System.Drawing.Size(567, 158)
        Me.fraGroup1_StrongETFs.TabIndex = 22
        Me.fraGroup1_StrongETFs.TabStop = False
        Me.fraGroup1_StrongETFs.Text = "Symbol Selection"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(454, 79)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(79, 13)
        Me.Label6.TabIndex = 48
        Me.Label6.Text = "E.g.: A, B, C, D"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(454, 52)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(94, 13)
        Me.Label2.TabIndex = 47
        Me.Label2.Text = "E.g.: A/B, C//D ..."
        '
        'Panel10
        '
        Me.Panel10.Controls.Add(Me.optGroup1_Descending)
        Me.Panel10.Controls.Add(Me.optGroup1_Ascending)
        Me.Panel10.Location = New System.Drawing.Point(303, 120)
        Me.Panel10.Name = "Panel10"
        Me.Panel10.Size = New System.Drawing.Size(255, 32)
        Me.Panel10.TabIndex = 46
        '
        'optGroup1_Descending
        '
        Me.optGroup1_Descending.AutoSize = True
        Me.optGroup1_Descending.Checked = True
        Me.optGroup1_Descending.Location = New System.Drawing.Point(87, 7)
        Me.optGroup1_Descending.Name = "optGroup1_Descending"
        Me.optGroup1_Descending.Size = New System.Drawing.Size(82, 17)
        Me.optGroup1_Descending.TabIndex = 41
        Me.optGroup1_Descending.TabStop = True
        Me.optGroup1_Descending.Text = "Descending"
        Me.optGroup1_Descending.UseVisualStyleBackColor = True
        '
        'optGroup1_Ascending
        '
        Me.optGroup1_Ascending.AutoSize = True
        Me.optGroup1_Ascending.Location = New System.Drawing.Point(4, 7)
        Me.optGroup1_Ascending.Name = "optGroup1_Ascending"
        Me.optGroup1_Ascending.Size = New System.Drawing.Size(75, 17)
        Me.optGroup1_Ascending.TabIndex = 40
        Me.optGroup1_Ascending.Text = "Ascending"
        Me.optGroup1_Ascending.UseVisualStyleBackColor = True
        '
        'lblGroup1_MS_MaxETFs
        '
        Me.lblGroup1_MS_MaxETFs.AutoSize = True
        Me.lblGroup1_MS_MaxETFs.Location = New System.Drawing.Point(97, 99)
        Me.lblGroup1_MS_MaxETFs.Name = "lblGroup1_MS_MaxETFs"
        Me.lblGroup1_MS_MaxETFs.Size = New System.Drawing.Size(117, 13)
        Me.lblGroup1_MS_MaxETFs.TabIndex = 32
        Me.lblGroup1_MS_MaxETFs.Text = "Max Symbols Selected:"
        '
        'txtGroup1_MS_MaxETFs
        '
        Me.txtGroup1_MS_MaxETFs.Location = New System.Drawing.Point(218, 97)
        Me.txtGroup1_MS_MaxETFs.Name = "txtGroup1_MS_MaxETFs"
        Me.txtGroup1_MS_MaxETFs.Size = New System.Drawing.Size(59, 20)
        Me.txtGroup1_MS_MaxETFs.TabIndex = 31
        Me.txtGroup1_MS_MaxETFs.Text = "1"
        '
        'txtGroup1_MS_MultiETFs
        '
        Me.txtGroup1_MS_MultiETFs.Location = New System.Drawing.Point(218, 71)
        Me.txtGroup1_MS_MultiETFs.Name = "txtGroup1_MS_MultiETFs"
        Me.txtGroup1_MS_MultiETFs.Size = New System.Drawing.Size(185, 20)
        Me.txtGroup1_MS_MultiETFs.TabIndex = 30
        '
        'optGroup1_MS_MultiETFs
        '
        Me.optGroup1_MS_MultiETFs.AutoSize = True
        Me.optGroup1_MS_MultiETFs.Location = New System.Drawing.Point(82, 73)
        Me.optGroup1_MS_MultiETFs.Name = "optGroup1_MS_MultiETFs"
        Me.optGroup1_MS_MultiETFs.Size = New System.Drawing.Size(78, 17)
        Me.optGroup1_MS_MultiETFs.TabIndex = 29
        Me.optGroup1_MS_MultiETFs.Text = "Multi ETFs:"
        Me.optGroup1_MS_MultiETFs.UseVisualStyleBackColor = True
        '
        'txtGroup1_MS_MultiPairs
        '
        Me.txtGroup1_MS_MultiPairs.Location = New System.Drawing.Point(218, 45)
        Me.txtGroup1_MS_MultiPairs.Name = "txtGroup1_MS_MultiPairs"
        Me.txtGroup1_MS_MultiPairs.Size = New System.Drawing.Size(185, 20)
        Me.txtGroup1_MS_MultiPairs.TabIndex = 28
        '
        'optGroup1_MS_Simple
        '
        Me.optGroup1_MS_Simple.AutoSize = True
        Me.optGroup1_MS_Simple.Checked = True
        Me.optGroup1_MS_Simple.Location = New System.Drawing.Point(82, 22)
        Me.optGroup1_MS_Simple.Name = "optGroup1_MS_Simple"
        Me.optGroup1_MS_Simple.Size = New System.Drawing.Size(76, 17)
        Me.optGroup1_MS_Simple.TabIndex = 27
        Me.optGroup1_MS_Simple.TabStop = True
        Me.optGroup1_MS_Simple.Text = "All Groups:"
        Me.optGroup1_MS_Simple.UseVisualStyleBackColor = True
        '
        'optGroup1_MS_MultiPairs
        '
        Me.optGroup1_MS_MultiPairs.AutoSize = True
        Me.optGroup1_MS_MultiPairs.Location = New System.Drawing.Point(82, 47)
        Me.optGroup1_MS_MultiPairs.Name = "optGroup1_MS_MultiPairs"
        Me.optGroup1_MS_MultiPairs.Size = New System.Drawing.Size(76, 17)
        Me.optGroup1_MS_MultiPairs.TabIndex = 26
        Me.optGroup1_MS_MultiPairs.Text = "Multi Pairs:"
        Me.optGroup1_MS_MultiPairs.UseVisualStyleBackColor = True
        '
        'txtGroup1_MS_ETFSelector
        '
        Me.txtGroup1_MS_ETFSelector.Location = New System.Drawing.Point(86, 125)
        Me.txtGroup1_MS_ETFSelector.Name = "txtGroup1_MS_ETFSelector"
        Me.txtGroup1_MS_ETFSelector.Size = New System.Drawing.Size(177, 20)
        Me.txtGroup1_MS_ETFSelector.TabIndex = 23
        '
        'Label31
        '
        Me.Label31.AutoSize = True
        Me.Label31.Location = New System.Drawing.Point(10, 128)
        Me.Label31.Name = "Label31"
        Me.Label31.Size = New System.Drawing.Size(51, 13)
        Me.Label31.TabIndex = 22
        Me.Label31.Text = "Indicator:"
        '
        'Label32
        '
        Me.Label32.AutoSize = True
        Me.Label32.Location = New System.Drawing.Point(6, 22)
        Me.Label32.Name = "Label32"
        Me.Label32.Size = New System.Drawing.Size(52, 13)
        Me.Label32.TabIndex = 19
        Me.Label32.Text = "Universe:"
        '
        'optGroup1_HedgeSector
        '
        Me.optGroup1_HedgeSector.AutoSize = True
        Me.optGroup1_HedgeSector.Location = New System.Drawing.Point(406, 53)
        Me.optGroup1_HedgeSector.Name = "optGroup1_HedgeSector"
        Me.optGroup1_HedgeSector.Size = New System.Drawing.Size(91, 17)
        Me.optGroup1_HedgeSector.TabIndex = 24
        Me.optGroup1_HedgeSector.Text = "% of Available"
        Me.optGroup1_HedgeSector.UseVisualStyleBackColor = True
        '
        'optGroup1_MaxEquity
        '
        Me.optGroup1_MaxEquity.AutoSize = True
        Me.optGroup1_MaxEquity.Checked = True
        Me.optGroup1_MaxEquity.Location = New System.Drawing.Point(167, 53)
        Me.optGroup1_MaxEquity.Name = "optGroup1_MaxEquity"
        Me.optGroup1_MaxEquity.Size = New System.Drawing.Size(61, 17)
        Me.optGroup1_MaxEquity.TabIndex = 23
        Me.optGroup1_MaxEquity.TabStop = True
        Me.optGroup1_MaxEquity.Text = "Fixed %"
        Me.optGroup1_MaxEquity.UseVisualStyleBackColor = True
        '
        'txtGroup1_HedgeAllocation
        '
        Me.txtGroup1_HedgeAllocation.Location = New System.Drawing.Point(515, 51)
        Me.txtGroup1_HedgeAllocation.Name = "txtGroup1_HedgeAllocation"
        Me.txtGroup1_HedgeAllocation.Size = New System.Drawing.Size(56, 20)
        Me.txtGroup1_HedgeAllocation.TabIndex = 6
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.Location = New System.Drawing.Point(10, 55)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(148, 13)
        Me.Label22.TabIndex = 5
        Me.Label22.Text = "Max Allocation to This Sector:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(10, 24)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(56, 13)
        Me.Label5.TabIndex = 4
        Me.Label5.Text = "Approach:"
        '
        'txtGroup1_MaxBP
        '
        Me.txtGroup1_MaxBP.Location = New System.Drawing.Point(283, 51)
        Me.txtGroup1_MaxBP.Name = "txtGroup1_MaxBP"
        Me.txtGroup1_MaxBP.Size = New System.Drawing.Size(56, 20)
        Me.txtGroup1_MaxBP.TabIndex = 3
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.ctlThrottleSettingsGroup2)
        Me.TabPage2.Controls.Add(Me.fraGroup2)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(593, 462)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Sector 2"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'ctlThrottleSettingsGroup2
        '
        Me.ctlThrottleSettingsGroup2.Location = New System.Drawing.Point(6, 256)
        Me.ctlThrottleSettingsGroup2.Name = "ctlThrottleSettingsGroup2"
        Me.ctlThrottleSettingsGroup2.Size = New System.Drawing.Size(584, 193)
        Me.ctlThrottleSettingsGroup2.TabIndex = 3
        '
        'fraGroup2
        '
        Me.fraGroup2.Controls.Add(Me.cmdGroup2_Method)
        Me.fraGroup2.Controls.Add(Me.Label36)
        Me.fraGroup2.Controls.Add(Me.fraGroup2_StrongETFs)
        Me.fraGroup2.Controls.Add(Me.optGroup2_HedgeSector)
        Me.fraGroup2.Controls.Add(Me.optGroup2_MaxEquity)
        Me.fraGroup2.Controls.Add(Me.txtGroup2_HedgeAllocation)
        Me.fraGroup2.Controls.Add(Me.txtGroup2_MaxBP)
        Me.fraGroup2.Controls.Add(Me.Label4)
        Me.fraGroup2.Location = New System.Drawing.Point(8, 11)
        Me.fraGroup2.Name = "fraGroup2"
        Me.fraGroup2.Size = New System.Drawing.Size(582, 245)
        Me.fraGroup2.TabIndex = 2
        Me.fraGroup2.TabStop = False
        Me.fraGroup2.Text = "Symbol Selection"
        '
        'cmdGroup2_Method
        '
        Me.cmdGroup2_Method.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmdGroup2_Method.FormattingEnabled = True
        Me.cmdGroup2_Method.Items.AddRange(New Object() {"Top-Down", "Bottom-Up", "Symbol"})
        Me.cmdGroup2_Method.Location = New System.Drawing.Point(144, 19)
        Me.cmdGroup2_Method.Name = "cmdGroup2_Method"
        Me.cmdGroup2_Method.Size = New System.Drawing.Size(119, 21)
        Me.cmdGroup2_Method.TabIndex = 78
        '
        'Label36
        '
        Me.Label36.AutoSize = True
        Me.Label36.Location = New System.Drawing.Point(10, 55)
        Me.Label36.Name = "Label36"
        Me.Label36.Size = New System.Drawing.Size(148, 13)
        Me.Label36.TabIndex = 60
        Me.Label36.Text = "Max Allocation to This Sector:"
        '
        'fraGroup2_StrongETFs
        '
        Me.fraGroup2_StrongETFs.Controls.Add(Me.Label3)
        Me.fraGroup2_StrongETFs.Controls.Add(Me.Label8)
        Me.fraGroup2_StrongETFs.Controls.Add(Me.Panel9)
        Me.fraGroup2_StrongETFs.Controls.Add(Me.lblGroup2_MS_MaxETFs)
        Me.fraGroup2_StrongETFs.Controls.Add(Me.txtGroup2_MS_MaxETFs)
        Me.fraGroup2_StrongETFs.Controls.Add(Me.txtGroup2_MS_MultiETFs)
        Me.fraGroup2_StrongETFs.Controls.Add(Me.optGroup2_MS_MultiETFs)
        Me.fraGroup2_StrongETFs.Controls.Add(Me.txtGroup2_MS_MultiPairs)
        Me.fraGroup2_StrongETFs.Controls.Add(Me.optGroup2_MS_Simple)
        Me.fraGroup2_StrongETFs.Controls.Add(Me.optGroup2_MS_MultiPairs)
        Me.fraGroup2_StrongETFs.Controls.Add(Me.txtGroup2_MS_ETFSelector)
        Me.fraGroup2_StrongETFs.Controls.Add(Me.Label27)
        Me.fraGroup2_StrongETFs.Controls.Add(Me.Label28)
        Me.fraGroup2_StrongETFs.Location = New System.Drawing.Point(13, 82)
        Me.fraGroup2_StrongETFs.Name = "fraGroup2_StrongETFs"
        Me.fraGroup2_StrongETFs.Size = New System.Drawing.Size(567, 158)
        Me.fraGroup2_StrongETFs.TabIndex = 56
        Me.fraGroup2_StrongETFs.TabStop = False
        Me.fraGroup2_StrongETFs.Text = "Symbol Selection"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(454, 79)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(79, 13)
        Me.Label3.TabIndex = 50
        Me.Label3.Text = "E.g.: A, B, C, D"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(454, 52)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(94, 13)
        Me.Label8.TabIndex = 49
        Me.Label8.Text = "E.g.: A/B, C//D ..."
        '
        'Panel9
        '
        Me.Panel9.Controls.Add(Me.optGroup2_Descending)
        Me.Panel9.Controls.Add(Me.optGroup2_Ascending)
        Me.Panel9.Location = New System.Drawing.Point(303, 120)
        Me.Panel9.Name = "Panel9"
        Me.Panel9.Size = New System.Drawing.Size(255, 32)
        Me.Panel9.TabIndex = 46
        '
        'optGroup2_Descending
        '
        Me.optGroup2_Descending.AutoSize = True
        Me.optGroup2_Descending.Checked = True
        Me.optGroup2_Descending.Location = New System.Drawing.Point(87, 7)
        Me.optGroup2_Descending.Name = "optGroup2_Descending"
        Me.optGroup2_Descending.Size = New System.Drawing.Size(82, 17)
        Me.optGroup2_Descending.TabIndex = 41
        Me.optGroup2_Descending.TabStop = True
        Me.optGroup2_Descending.Text = "Descending"
        Me.optGroup2_Descending.UseVisualStyleBackColor = True
        '
        'optGroup2_Ascending
        '
        Me.optGroup2_Ascending.AutoSize = True
        Me.optGroup2_Ascending.Location = New System.Drawing.Point(4, 7)
        Me.optGroup2_Ascending.Name = "optGroup2_Ascending"
        Me.optGroup2_Ascending.Size = New System.Drawing.Size(75, 17)
        Me.optGroup2_Ascending.TabIndex = 40
        Me.optGroup2_Ascending.Text = "Ascending"
        Me.optGroup2_Ascending.UseVisualStyleBackColor = True
        '
        'lblGroup2_MS_MaxETFs
        '
        Me.lblGroup2_MS_MaxETFs.AutoSize = True
        Me.lblGroup2_MS_MaxETFs.Location = New System.Drawing.Point(97, 99)
        Me.lblGroup2_MS_MaxETFs.Name = "lblGroup2_MS_MaxETFs"
        Me.lblGroup2_MS_MaxETFs.Size = New System.Drawing.Size(117, 13)
        Me.lblGroup2_MS_MaxETFs.TabIndex = 32
        Me.lblGroup2_MS_MaxETFs.Text = "Max Symbols Selected:"
        '
        'txtGroup2_MS_MaxETFs
        '
        Me.txtGroup2_MS_MaxETFs.Location = New System.Drawing.Point(218, 97)
        Me.txtGroup2_MS_MaxETFs.Name = "txtGroup2_MS_MaxETFs"
        Me.txtGroup2_MS_MaxETFs.Size = New System.Drawing.Size(59, 20)
        Me.txtGroup2_MS_MaxETFs.TabIndex = 31
        Me.txtGroup2_MS_MaxETFs.Text = "1"
        '
        'txtGroup2_MS_MultiETFs
        '
        Me.txtGroup2_MS_MultiETFs.Location = New System.Drawing.Point(218, 71)
        Me.txtGroup2_MS_MultiETFs.Name = "txtGroup2_MS_MultiETFs"
        Me.txtGroup2_MS_MultiETFs.Size = New System.Drawing.Size(185, 20)
        Me.txtGroup2_MS_MultiETFs.TabIndex = 30
        '
        'optGroup2_MS_MultiETFs
        '
        Me.optGroup2_MS_MultiETFs.AutoSize = True
        Me.optGroup2_MS_MultiETFs.Location = New System.Drawing.Point(82, 73)
        Me.optGroup2_MS_MultiETFs.Name = "optGroup2_MS_MultiETFs"
        Me.optGroup2_MS_MultiETFs.Size = New System.Drawing.Size(78, 17)
        Me.optGroup2_MS_MultiETFs.TabIndex = 29
        Me.optGroup2_MS_MultiETFs.Text = "Multi ETFs:"
        Me.optGroup2_MS_MultiETFs.UseVisualStyleBackColor = True
        '
        'txtGroup2_MS_MultiPairs
        '
        Me.txtGroup2_MS_MultiPairs.Location = New System.Drawing.Point(218, 45)
        Me.txtGroup2_MS_MultiPairs.Name = "txtGroup2_MS_MultiPairs"
        Me.txtGroup2_MS_MultiPairs.Size = New System.Drawing.Size(185, 20)
        Me.txtGroup2_MS_MultiPairs.TabIndex = 28
        '
        'optGroup2_MS_Simple
        '
        Me.optGroup2_MS_Simple.AutoSize = True
        Me.optGroup2_MS_Simple.Checked = True
        Me.optGroup2_MS_Simple.Location = New System.Drawing.Point(82, 22)
        Me.optGroup2_MS_Simple.Name = "optGroup2_MS_Simple"
        Me.optGroup2_MS_Simple.Size = New System.Drawing.Size(59, 17)
        Me.optGroup2_MS_Simple.TabIndex = 27
        Me.optGroup2_MS_Simple.TabStop = True
        Me.optGroup2_MS_Simple.Text = "Simple:"
        Me.optGroup2_MS_Simple.UseVisualStyleBackColor = True
        '
        'optGroup2_MS_MultiPairs
        '
        Me.optGroup2_MS_MultiPairs.AutoSize = True
        Me.optGroup2_MS_MultiPairs.Location = New System.Drawing.Point(82, 47)
        Me.optGroup2_MS_MultiPairs.Name = "optGroup2_MS_MultiPairs"
        Me.optGroup2_MS_MultiPairs.Size = New System.Drawing.Size(76, 17)
        Me.optGroup2_MS_MultiPairs.TabIndex = 26
        Me.optGroup2_MS_MultiPairs.Text = "Multi Pairs:"
        Me.optGroup2_MS_MultiPairs.UseVisualStyleBackColor = True
        '
        'txtGroup2_MS_ETFSelector
        '
        Me.txtGroup2_MS_ETFSelector.Location = New System.Drawing.Point(86, 125)
        Me.txtGroup2_MS_ETFSelector.Name = "txtGroup2_MS_ETFSelector"
        Me.txtGroup2_MS_ETFSelector.Size = New System.Drawing.Size(177, 20)
        Me.txtGroup2_MS_ETFSelector.TabIndex = 23
        '
        'Label27
        '
        Me.Label27.AutoSize = True
        Me.Label27.Location = New System.Drawing.Point(10, 128)
        Me.Label27.Name = "Label27"
        Me.Label27.Size = New System.Drawing.Size(51, 13)
        Me.Label27.TabIndex = 22
        Me.Label27.Text = "Indicator:"
        '
        'Label28
        '
        Me.Label28.AutoSize = True
        Me.Label28.Location = New System.Drawing.Point(6, 22)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(52, 13)
        Me.Label28.TabIndex = 19
        Me.Label28.Text = "Universe:"
        '
        'optGroup2_HedgeSector
        '
        Me.optGroup2_HedgeSector.AutoSize = True
        Me.optGroup2_HedgeSector.Location = New System.Drawing.Point(406, 53)
        Me.optGroup2_HedgeSector.Name = "optGroup2_HedgeSector"
        Me.optGroup2_HedgeSector.Size = New System.Drawing.Size(91, 17)
        Me.optGroup2_HedgeSector.TabIndex = 58
        Me.optGroup2_HedgeSector.Text = "% of Available"
        Me.optGroup2_HedgeSector.UseVisualStyleBackColor = True
        '
        'optGroup2_MaxEquity
        '
        Me.optGroup2_MaxEquity.AutoSize = True
        Me.optGroup2_MaxEquity.Checked = True
        Me.optGroup2_MaxEquity.Location = New System.Drawing.Point(167, 53)
        Me.optGroup2_MaxEquity.Name = "optGroup2_MaxEquity"
        Me.optGroup2_MaxEquity.Size = New System.Drawing.Size(61, 17)
        Me.optGroup2_MaxEquity.TabIndex = 57
        Me.optGroup2_MaxEquity.TabStop = True
        Me.optGroup2_MaxEquity.Text = "Fixed %"
        Me.optGroup2_MaxEquity.UseVisualStyleBackColor = True
        '
        'txtGroup2_HedgeAllocation
        '
        Me.txtGroup2_HedgeAllocation.Location = New System.Drawing.Point(515, 51)
        Me.txtGroup2_HedgeAllocation.Name = "txtGroup2_HedgeAllocation"
        Me.txtGroup2_HedgeAllocation.Size = New System.Drawing.Size(56, 20)
        Me.txtGroup2_HedgeAllocation.TabIndex = 55
        '
        'txtGroup2_MaxBP
        '
        Me.txtGroup2_MaxBP.Location = New System.Drawing.Point(283, 51)
        Me.txtGroup2_MaxBP.Name = "txtGroup2_MaxBP"
        Me.txtGroup2_MaxBP.Size = New System.Drawing.Size(56, 20)
        Me.txtGroup2_MaxBP.TabIndex = 3
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(10, 24)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(56, 13)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "Approach:"
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.ctlThrottleSettingsGroup3)
        Me.TabPage3.Controls.Add(Me.fraGroup3)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(593, 462)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Sector 3"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'ctlThrottleSettingsGroup3
        '
        Me.ctlThrottleSettingsGroup3.Location = New System.Drawing.Point(6, 256)
        Me.ctlThrottleSettingsGroup3.Name = "ctlThrottleSettingsGroup3"
        Me.ctlThrottleSettingsGroup3.Size = New System.Drawing.Size(584, 193)
        Me.ctlThrottleSettingsGroup3.TabIndex = 4
        '
        'fraGroup3
        '
        Me.fraGroup3.Controls.Add(Me.cmdGroup3_Method)
        Me.fraGroup3.Controls.Add(Me.Label43)
        Me.fraGroup3.Controls.Add(Me.fraGroup3_StrongETFs)
        Me.fraGroup3.Controls.Add(Me.optGroup3_HedgeSector)
        Me.fraGroup3.Controls.Add(Me.optGroup3_MaxEquity)
        Me.fraGroup3.Controls.Add(Me.txtGroup3_HedgeAllocation)
        Me.fraGroup3.Controls.Add(Me.txtGroup3_MaxBP)
        Me.fraGroup3.Controls.Add(Me.Label7)
        Me.fraGroup3.Location = New System.Drawing.Point(8, 11)
        Me.fraGroup3.Name = "fraGroup3"
        Me.fraGroup3.Size = New System.Drawing.Size(582, 246)
        Me.fraGroup3.TabIndex = 3
        Me.fraGroup3.TabStop = False
        Me.fraGroup3.Text = "Symbol Selection"
        '
        'cmdGroup3_Method
        '
        Me.cmdGroup3_Method.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmdGroup3_Method.FormattingEnabled = True
        Me.cmdGroup3_Method.Items.AddRange(New Object() {"Top-Down", "Bottom-Up", "Symbol"})
        Me.cmdGroup3_Method.Location = New System.Drawing.Point(144, 19)
        Me.cmdGroup3_Method.Name = "cmdGroup3_Method"
        Me.cmdGroup3_Method.Size = New System.Drawing.Size(119, 21)
        Me.cmdGroup3_Method.TabIndex = 78
        '
        'Label43
        '
        Me.Label43.AutoSize = True
        Me.Label43.Location = New System.Drawing.Point(10, 55)
        Me.Label43.Name = "Label43"
        Me.Label43.Size = New System.Drawing.Size(148, 13)
        Me.Label43.TabIndex = 60
        Me.Label43.Text = "Max Allocation to This Sector:"
        '
        'fraGroup3_StrongETFs
        '
        Me.fraGroup3_StrongETFs.Controls.Add(Me.Label10)
        Me.fraGroup3_StrongETFs.Controls.Add(Me.Label12)
        Me.fraGroup3_StrongETFs.Controls.Add(Me.Panel8)
        Me.fraGroup3_StrongETFs.Controls.Add(Me.lblGroup3_MS_MaxETFs)
        Me.fraGroup3_StrongETFs.Controls.Add(Me.txtGroup3_MS_MaxETFs)
        Me.fraGroup3_StrongETFs.Controls.Add(Me.txtGroup3_MS_MultiETFs)
        Me.fraGroup3_StrongETFs.Controls.Add(Me.optGroup3_MS_MultiETFs)
        Me.fraGroup3_StrongETFs.Controls.Add(Me.txtGroup3_MS_MultiPairs)
        Me.fraGroup3_StrongETFs.Controls.Add(Me.optGroup3_MS_Simple)
        Me.fraGroup3_StrongETFs.Controls.Add(Me.optGroup3_MS_MultiPairs)
        Me.fraGroup3_StrongETFs.Controls.Add(Me.txtGroup3_MS_ETFSelector)
        Me.fraGroup3_StrongETFs.Controls.Add(Me.Label37)
        Me.fraGroup3_StrongETFs.Controls.Add(Me.Label38)
        Me.fraGroup3_StrongETFs.Location = New System.Drawing.Point(13, 82)
        Me.fraGroup3_StrongETFs.Name = "fraGroup3_StrongETFs"
        Me.fraGroup3_StrongETFs.Size = New System.Drawing.Size(567, 158)
        Me.fraGroup3_StrongETFs.TabIndex = 56
        Me.fraGroup3_StrongETFs.TabStop = False
        Me.fraGroup3_StrongETFs.Text = "Symbol Selection"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(454, 79)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(79, 13)
        Me.Label10.TabIndex = 52
        Me.Label10.Text = "E.g.: A, B, C, D"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(454, 52)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(94, 13)
        Me.Label12.TabIndex = 51
        Me.Label12.Text = "E.g.: A/B, C//D ..."
        '
        'Panel8
        '
        Me.Panel8.Controls.Add(Me.optGroup3_Descending)
        Me.Panel8.Controls.Add(Me.optGroup3_Ascending)
        Me.Panel8.Location = New System.Drawing.Point(303, 120)
        Me.Panel8.Name = "Panel8"
        Me.Panel8.Size = New System.Drawing.Size(255, 32)
        Me.Panel8.TabIndex = 46
        '
        'optGroup3_Descending
        '
        Me.optGroup3_Descending.AutoSize = True
        Me.optGroup3_Descending.Checked = True
        Me.optGroup3_Descending.Location = New System.Drawing.Point(87, 7)
        Me.optGroup3_Descending.Name = "optGroup3_Descending"
        Me.optGroup3_Descending.Size = New System.Drawing.Size(82, 17)
        Me.optGroup3_Descending.TabIndex = 41
        Me.optGroup3_Descending.TabStop = True
        Me.optGroup3_Descending.Text = "Descending"
        Me.optGroup3_Descending.UseVisualStyleBackColor = True
        '
        'optGroup3_Ascending
        '
        Me.optGroup3_Ascending.AutoSize = True
        Me.optGroup3_Ascending.Location = New System.Drawing.Point(4, 7)
        Me.optGroup3_Ascending.Name = "optGroup3_Ascending"
        Me.optGroup3_Ascending.Size = New System.Drawing.Size(75, 17)
        Me.optGroup3_Ascending.TabIndex = 40
        Me.optGroup3_Ascending.Text = "Ascending"
        Me.optGroup3_Ascending.UseVisualStyleBackColor = True
        '
        'lblGroup3_MS_MaxETFs
        '
        Me.lblGroup3_MS_MaxETFs.AutoSize = True
        Me.lblGroup3_MS_MaxETFs.Location = New System.Drawing.Point(97, 99)
        Me.lblGroup3_MS_MaxETFs.Name = "lblGroup3_MS_MaxETFs"
        Me.lblGroup3_MS_MaxETFs.Size = New System.Drawing.Size(117, 13)
        Me.lblGroup3_MS_MaxETFs.TabIndex = 32
        Me.lblGroup3_MS_MaxETFs.Text = "Max Symbols Selected:"
        '
        'txtGroup3_MS_MaxETFs
        '
        Me.txtGroup3_MS_MaxETFs.Location = New System.Drawing.Point(218, 97)
        Me.txtGroup3_MS_MaxETFs.Name = "txtGroup3_MS_MaxETFs"
        Me.txtGroup3_MS_MaxETFs.Size = New System.Drawing.Size(59, 20)
        Me.txtGroup3_MS_MaxETFs.TabIndex = 31
        Me.txtGroup3_MS_MaxETFs.Text = "1"
        '
        'txtGroup3_MS_MultiETFs
        '
        Me.txtGroup3_MS_MultiETFs.Location = New System.Drawing.Point(218, 71)
        Me.txtGroup3_MS_MultiETFs.Name = "txtGroup3_MS_MultiETFs"
        Me.txtGroup3_MS_MultiETFs.Size = New System.Drawing.Size(185, 20)
        Me.txtGroup3_MS_MultiETFs.TabIndex = 30
        '
        'optGroup3_MS_MultiETFs
        '
        Me.optGroup3_MS_MultiETFs.AutoSize = True
        Me.optGroup3_MS_MultiETFs.Location = New System.Drawing.Point(82, 73)
        Me.optGroup3_MS_MultiETFs.Name = "optGroup3_MS_MultiETFs"
        Me.optGroup3_MS_MultiETFs.Size = New System.Drawing.Size(78, 17)
        Me.optGroup3_MS_MultiETFs.TabIndex = 29
        Me.optGroup3_MS_MultiETFs.Text = "Multi ETFs:"
        Me.optGroup3_MS_MultiETFs.UseVisualStyleBackColor = True
        '
        'txtGroup3_MS_MultiPairs
        '
        Me.txtGroup3_MS_MultiPairs.Location = New System.Drawing.Point(218, 45)
        Me.txtGroup3_MS_MultiPairs.Name = "txtGroup3_MS_MultiPairs"
        Me.txtGroup3_MS_MultiPairs.Size = New System.Drawing.Size(185, 20)
        Me.txtGroup3_MS_MultiPairs.TabIndex = 28
        '
        'optGroup3_MS_Simple
        '
        Me.optGroup3_MS_Simple.AutoSize = True
        Me.optGroup3_MS_Simple.Checked = True
        Me.optGroup3_MS_Simple.Location = New System.Drawing.Point(82, 22)
        Me.optGroup3_MS_Simple.Name = "optGroup3_MS_Simple"
        Me.optGroup3_MS_Simple.Size = New System.Drawing.Size(59, 17)
        Me.optGroup3_MS_Simple.TabIndex = 27
        Me.optGroup3_MS_Simple.TabStop = True
        Me.optGroup3_MS_Simple.Text = "Simple:"
        Me.optGroup3_MS_Simple.UseVisualStyleBackColor = True
        '
        'optGroup3_MS_MultiPairs
        '
        Me.optGroup3_MS_MultiPairs.AutoSize = True
        Me.optGroup3_MS_MultiPairs.Location = New System.Drawing.Point(82, 47)
        Me.optGroup3_MS_MultiPairs.Name = "optGroup3_MS_MultiPairs"
        Me.optGroup3_MS_MultiPairs.Size = New System.Drawing.Size(76, 17)
        Me.optGroup3_MS_MultiPairs.TabIndex = 26
        Me.optGroup3_MS_MultiPairs.Text = "Multi Pairs:"
        Me.optGroup3_MS_MultiPairs.UseVisualStyleBackColor = True
        '
        'txtGroup3_MS_ETFSelector
        '
        Me.txtGroup3_MS_ETFSelector.Location = New System.Drawing.Point(86, 125)
        Me.txtGroup3_MS_ETFSelector.Name = "txtGroup3_MS_ETFSelector"
        Me.txtGroup3_MS_ETFSelector.Size = New System.Drawing.Size(177, 20)
        Me.txtGroup3_MS_ETFSelector.TabIndex = 23
        '
        'Label37
        '
        Me.Label37.AutoSize = True
        Me.Label37.Location = New System.Drawing.Point(10, 128)
        Me.Label37.Name = "Label37"
        Me.Label37.Size = New System.Drawing.Size(51, 13)
        Me.Label37.TabIndex = 22
        Me.Label37.Text = "Indicator:"
        '
        'Label38
        '
        Me.Label38.AutoSize = True
        Me.Label38.Location = New System.Drawing.Point(6, 22)
        Me.Label38.Name = "Label38"
        Me.Label38.Size = New System.Drawing.Size(52, 13)
        Me.Label38.TabIndex = 19
        Me.Label38.Text = "Universe:"
        '
        'optGroup3_HedgeSector
        '
        Me.optGroup3_HedgeSector.AutoSize = True
        Me.optGroup3_HedgeSector.Location = New System.Drawing.Point(406, 53)
        Me.optGroup3_HedgeSector.Name = "optGroup3_HedgeSector"
        Me.optGroup3_HedgeSector.Size = New System.Drawing.Size(91, 17)
        Me.optGroup3_HedgeSector.TabIndex = 58
        Me.optGroup3_HedgeSector.Text = "% of Available"
        Me.optGroup3_HedgeSector.UseVisualStyleBackColor = True
        '
        'optGroup3_MaxEquity
        '
        Me.optGroup3_MaxEquity.AutoSize = True
        Me.optGroup3_MaxEquity.Checked = True
        Me.optGroup3_MaxEquity.Location = New System.Drawing.Point(167, 53)
        Me.optGroup3_MaxEquity.Name = "optGroup3_MaxEquity"
        Me.optGroup3_MaxEquity.Size = New System.Drawing.Size(61, 17)
        Me.optGroup3_MaxEquity.TabIndex = 57
        Me.optGroup3_MaxEquity.TabStop = True
        Me.optGroup3_MaxEquity.Text = "Fixed %"
        Me.optGroup3_MaxEquity.UseVisualStyleBackColor = True
        '
        'txtGroup3_HedgeAllocation
        '
        Me.txtGroup3_HedgeAllocation.Location = New System.Drawing.Point(515, 51)
        Me.txtGroup3_HedgeAllocation.Name = "txtGroup3_HedgeAllocation"
        Me.txtGroup3_HedgeAllocation.Size = New System.Drawing.Size(56, 20)
        Me.txtGroup3_HedgeAllocation.TabIndex = 55
        '
        'txtGroup3_MaxBP
        '
        Me.txtGroup3_MaxBP.Location = New System.Drawing.Point(283, 51)
        Me.txtGroup3_MaxBP.Name = "txtGroup3_MaxBP"
        Me.txtGroup3_MaxBP.Size = New System.Drawing.Size(56, 20)
        Me.txtGroup3_MaxBP.TabIndex = 3
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(10, 24)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(56, 13)
        Me.Label7.TabIndex = 0
        Me.Label7.Text = "Approach:"
        '
        'TabPage4
        '
        Me.TabPage4.Controls.Add(Me.ctlThrottleSettingsGroup4)
        Me.TabPage4.Controls.Add(Me.fraGroup4)
        Me.TabPage4.Location = New System.Drawing.Point(4, 22)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Size = New System.Drawing.Size(593, 462)
        Me.TabPage4.TabIndex = 3
        Me.TabPage4.Text = "Sector 4"
        Me.TabPage4.UseVisualStyleBackColor = True
        '
        'ctlThrottleSettingsGroup4
        '
        Me.ctlThrottleSettingsGroup4.Location = New System.Drawing.Point(6, 256)
        Me.ctlThrottleSettingsGroup4.Name = "ctlThrottleSettingsGroup4"
        Me.ctlThrottleSettingsGroup4.Size = New System.Drawing.Size(584, 193)
        Me.ctlThrottleSettingsGroup4.TabIndex = 4
        '
        'fraGroup4
        '
        Me.fraGroup4.Controls.Add(Me.cmdGroup4_Method)
        Me.fraGroup4.Controls.Add(Me.Label50)
        Me.fraGroup4.Controls.Add(Me.fraGroup4_StrongETFs)
        Me.fraGroup4.Controls.Add(Me.optGroup4_HedgeSector)
        Me.fraGroup4.Controls.Add(Me.optGroup4_MaxEquity)
        Me.fraGroup4.Controls.Add(Me.txtGroup4_HedgeAllocation)
        Me.fraGroup4.Controls.Add(Me.txtGroup4_MaxBP)
        Me.fraGroup4.Controls.Add(Me.Label9)
        Me.fraGroup4.Location = New System.Drawing.Point(8, 11)
        Me.fraGroup4.Name = "fraGroup4"
        Me.fraGroup4.Size = New System.Drawing.Size(582, 247)
        Me.fraGroup4.TabIndex = 3
        Me.fraGroup4.TabStop = False
        Me.fraGroup4.Text = "Symbol Selection"
        '
        'cmdGroup4_Method
        '
        Me.cmdGroup4_Method.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmdGroup4_Method.FormattingEnabled = True
        Me.cmdGroup4_Method.Items.AddRange(New Object() {"Top-Down", "Bottom-Up", "Symbol"})
        Me.cmdGroup4_Method.Location = New System.Drawing.Point(144, 19)
        Me.cmdGroup4_Method.Name = "cmdGroup4_Method"
        Me.cmdGroup4_Method.Size = New System.Drawing.Size(119, 21)
        Me.cmdGroup4_Method.TabIndex = 78
        '
        'Label50
        '
        Me.Label50.AutoSize = True
        Me.Label50.Location = New System.Drawing.Point(10, 55)
        Me.Label50.Name = "Label50"
        Me.Label50.Size = New System.Drawing.Size(148, 13)
        Me.Label50.TabIndex = 60
        Me.Label50.Text = "Max Allocation to This Sector:"
        '
        'fraGroup4_StrongETFs
        '
        Me.fraGroup4_StrongETFs.Controls.Add(Me.Label14)
        Me.fraGroup4_StrongETFs.Controls.Add(Me.Label16)
        Me.fraGroup4_StrongETFs.Controls.Add(Me.Panel7)
        Me.fraGroup4_StrongETFs.Controls.Add(Me.lblGroup4_MS_MaxETFs)
        Me.fraGroup4_StrongETFs.Controls.Add(Me.txtGroup4_MS_MaxETFs)
        Me.fraGroup4_StrongETFs.Controls.Add(Me.txtGroup4_MS_MultiETFs)
        Me.fraGroup4_StrongETFs.Controls.Add(Me.optGroup4_MS_MultiETFs)
        Me.fraGroup4_StrongETFs.Controls.Add(Me.txtGroup4_MS_MultiPairs)
        Me.fraGroup4_StrongETFs.Controls.Add(Me.optGroup4_MS_Simple)
        Me.fraGroup4_StrongETFs.Controls.Add(Me.optGroup4_MS_MultiPairs)
        Me.fraGroup4_StrongETFs.Controls.Add(Me.txtGroup4_MS_ETFSelector)
        Me.fraGroup4_StrongETFs.Controls.Add(Me.Label44)
        Me.fraGroup4_StrongETFs.Controls.Add(Me.Label45)
        Me.fraGroup4_StrongETFs.Location = New System.Drawing.Point(13, 82)
        Me.fraGroup4_StrongETFs.Name = "fraGroup4_StrongETFs"
        Me.fraGroup4_StrongETFs.Size = New System.Drawing.Size(567, 158)
        Me.fraGroup4_StrongETFs.TabIndex = 56
        Me.fraGroup4_StrongETFs.TabStop = False
        Me.fraGroup4_StrongETFs.Text = "Symbol Selection"
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(454, 79)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(79, 13)
        Me.Label14.TabIndex = 52
        Me.Label14.Text = "E.g.: A, B, C, D"
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(454, 52)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(94, 13)
        Me.Label16.TabIndex = 51
        Me.Label16.Text = "E.g.: A/B, C//D ..."
        '
        'Panel7
        '
        Me.Panel7.Controls.Add(Me.optGroup4_Descending)
        Me.Panel7.Controls.Add(Me.optGroup4_Ascending)
        Me.Panel7.Location = New System.Drawing.Point(303, 120)
        Me.Panel7.Name = "Panel7"
        Me.Panel7.Size = New System.Drawing.Size(255, 32)
        Me.Panel7.TabIndex = 46
        '
        'optGroup4_Descending
        '
        Me.optGroup4_Descending.AutoSize = True
        Me.optGroup4_Descending.Checked = True
        Me.optGroup4_Descending.Location = New System.Drawing.Point(87, 7)
        Me.optGroup4_Descending.Name = "optGroup4_Descending"
        Me.optGroup4_Descending.Size = New System.Drawing.Size(82, 17)
        Me.optGroup4_Descending.TabIndex = 41
        Me.optGroup4_Descending.TabStop = True
        Me.optGroup4_Descending.Text = "Descending"
        Me.optGroup4_Descending.UseVisualStyleBackColor = True
        '
        'optGroup4_Ascending
        '
        Me.optGroup4_Ascending.AutoSize = True
        Me.optGroup4_Ascending.Location = New System.Drawing.Point(4, 7)
        Me.optGroup4_Ascending.Name = "optGroup4_Ascending"
        Me.optGroup4_Ascending.Size = New System.Drawing.Size(75, 17)
        Me.optGroup4_Ascending.TabIndex = 40
        Me.optGroup4_Ascending.Text = "Ascending"
        Me.optGroup4_Ascending.UseVisualStyleBackColor = True
        '
        'lblGroup4_MS_MaxETFs
        '
        Me.lblGroup4_MS_MaxETFs.AutoSize = True
        Me.lblGroup4_MS_MaxETFs.Location = New System.Drawing.Point(97, 99)
        Me.lblGroup4_MS_MaxETFs.Name = "lblGroup4_MS_MaxETFs"
        Me.lblGroup4_MS_MaxETFs.Size = New System.Drawing.Size(117, 13)
        Me.lblGroup4_MS_MaxETFs.TabIndex = 32
        Me.lblGroup4_MS_MaxETFs.Text = "Max Symbols Selected:"
        '
        'txtGroup4_MS_MaxETFs
        '
        Me.txtGroup4_MS_MaxETFs.Location = New System.Drawing.Point(218, 97)
        Me.txtGroup4_MS_MaxETFs.Name = "txtGroup4_MS_MaxETFs"
        Me.txtGroup4_MS_MaxETFs.Size = New System.Drawing.Size(59, 20)
        Me.txtGroup4_MS_MaxETFs.TabIndex = 31
        Me.txtGroup4_MS_MaxETFs.Text = "1"
        '
        'txtGroup4_MS_MultiETFs
        '
        Me.txtGroup4_MS_MultiETFs.Location = New System.Drawing.Point(218, 71)
        Me.txtGroup4_MS_MultiETFs.Name = "txtGroup4_MS_MultiETFs"
        Me.txtGroup4_MS_MultiETFs.Size = New System.Drawing.Size(185, 20)
        Me.txtGroup4_MS_MultiETFs.TabIndex = 30
        '
        'optGroup4_MS_MultiETFs
        '
        Me.optGroup4_MS_MultiETFs.AutoSize = True
        Me.optGroup4_MS_MultiETFs.Location = New System.Drawing.Point(82, 73)
        Me.optGroup4_MS_MultiETFs.Name = "optGroup4_MS_MultiETFs"
        Me.optGroup4_MS_MultiETFs.Size = New System.Drawing.Size(78, 17)
        Me.optGroup4_MS_MultiETFs.TabIndex = 29
        Me.optGroup4_MS_MultiETFs.Text = "Multi ETFs:"
        Me.optGroup4_MS_MultiETFs.UseVisualStyleBackColor = True
        '
        'txtGroup4_MS_MultiPairs
        '
        Me.txtGroup4_MS_MultiPairs.Location = New System.Drawing.Point(218, 45)
        Me.txtGroup4_MS_MultiPairs.Name = "txtGroup4_MS_MultiPairs"
        Me.txtGroup4_MS_MultiPairs.Size = New System.Drawing.Size(185, 20)
        Me.txtGroup4_MS_MultiPairs.TabIndex = 28
        '
        'optGroup4_MS_Simple
        '
        Me.optGroup4_MS_Simple.AutoSize = True
        Me.optGroup4_MS_Simple.Checked = True
        Me.optGroup4_MS_Simple.Location = New System.Drawing.Point(82, 22)
        Me.optGroup4_MS_Simple.Name = "optGroup4_MS_Simple"
        Me.optGroup4_MS_Simple.Size = New System.Drawing.Size(59, 17)
        Me.optGroup4_MS_Simple.TabIndex = 27
        Me.optGroup4_MS_Simple.TabStop = True
        Me.optGroup4_MS_Simple.Text = "Simple:"
        Me.optGroup4_MS_Simple.UseVisualStyleBackColor = True
        '
        'optGroup4_MS_MultiPairs
        '
        Me.optGroup4_MS_MultiPairs.AutoSize = True
        Me.optGroup4_MS_MultiPairs.Location = New System.Drawing.Point(82, 47)
        Me.optGroup4_MS_MultiPairs.Name = "optGroup4_MS_MultiPairs"
        Me.optGroup4_MS_MultiPairs.Size = New System.Drawing.Size(76, 17)
        Me.optGroup4_MS_MultiPairs.TabIndex = 26
        Me.optGroup4_MS_MultiPairs.Text = "Multi Pairs:"
        Me.optGroup4_MS_MultiPairs.UseVisualStyleBackColor = True
        '
        'txtGroup4_MS_ETFSelector
        '
        Me.txtGroup4_MS_ETFSelector.Location = New System.Drawing.Point(86, 125)
        Me.txtGroup4_MS_ETFSelector.Name = "txtGroup4_MS_ETFSelector"
        Me.txtGroup4_MS_ETFSelector.Size = New System.Drawing.Size(177, 20)
        Me.txtGroup4_MS_ETFSelector.TabIndex = 23
        '
        'Label44
        '
        Me.Label44.AutoSize = True
        Me.Label44.Location = New System.Drawing.Point(10, 128)
        Me.Label44.Name = "Label44"
        Me.Label44.Size = New System.Drawing.Size(51, 13)
        Me.Label44.TabIndex = 22
        Me.Label44.Text = "Indicator:"
        '
        'Label45
        '
        Me.Label45.AutoSize = True
        Me.Label45.Location = New System.Drawing.Point(6, 22)
        Me.Label45.Name = "Label45"
        Me.Label45.Size = New System.Drawing.Size(52, 13)
        Me.Label45.TabIndex = 19
        Me.Label45.Text = "Universe:"
        '
        'optGroup4_HedgeSector
        '
        Me.optGroup4_HedgeSector.AutoSize = True
        Me.optGroup4_HedgeSector.Location = New System.Drawing.Point(406, 53)
        Me.optGroup4_HedgeSector.Name = "optGroup4_HedgeSector"
        Me.optGroup4_HedgeSector.Size = New System.Drawing.Size(91, 17)
        Me.optGroup4_HedgeSector.TabIndex = 58
        Me.optGroup4_HedgeSector.Text = "% of Available"
        Me.optGroup4_HedgeSector.UseVisualStyleBackColor = True
        '
        'optGroup4_MaxEquity
        '
        Me.optGroup4_MaxEquity.AutoSize = True
        Me.optGroup4_MaxEquity.Checked = True
        Me.optGroup4_MaxEquity.Location = New System.Drawing.Point(167, 53)
        Me.optGroup4_MaxEquity.Name = "optGroup4_MaxEquity"
        Me.optGroup4_MaxEquity.Size = New System.Drawing.Size(61, 17)
        Me.optGroup4_MaxEquity.TabIndex = 57
        Me.optGroup4_MaxEquity.TabStop = True
        Me.optGroup4_MaxEquity.Text = "Fixed %"
        Me.optGroup4_MaxEquity.UseVisualStyleBackColor = True
        '
        'txtGroup4_HedgeAllocation
        '
        Me.txtGroup4_HedgeAllocation.Location = New System.Drawing.Point(515, 51)
        Me.txtGroup4_HedgeAllocation.Name = "txtGroup4_HedgeAllocation"
        Me.txtGroup4_HedgeAllocation.Size = New System.Drawing.Size(56, 20)
        Me.txtGroup4_HedgeAllocation.TabIndex = 55
        '
        'txtGroup4_MaxBP
        '
        Me.txtGroup4_MaxBP.Location = New System.Drawing.Point(283, 51)
        Me.txtGroup4_MaxBP.Name = "txtGroup4_MaxBP"
        Me.txtGroup4_MaxBP.Size = New System.Drawing.Size(56, 20)
        Me.txtGroup4_MaxBP.TabIndex = 3
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(10, 24)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(56, 13)
        Me.Label9.TabIndex = 0
        Me.Label9.Text = "Approach:"
        '
        'TabPage5
        '
        Me.TabPage5.Controls.Add(Me.ctlThrottleSettingsGroup5)
        Me.TabPage5.Controls.Add(Me.fraGroup5)
        Me.TabPage5.Location = New System.Drawing.Point(4, 22)
        Me.TabPage5.Name = "TabPage5"
        Me.TabPage5.Size = New System.Drawing.Size(593, 462)
        Me.TabPage5.TabIndex = 4
        Me.TabPage5.Text = "Sector 5"
        Me.TabPage5.UseVisualStyleBackColor = True
        '
        'ctlThrottleSettingsGroup5
        '
        Me.ctlThrottleSettingsGroup5.Location = New System.Drawing.Point(6, 256)
        Me.ctlThrottleSettingsGroup5.Name = "ctlThrottleSettingsGroup5"
        Me.ctlThrottleSettingsGroup5.Size = New System.Drawing.Size(584, 193)
        Me.ctlThrottleSettingsGroup5.TabIndex = 4
        '
        'fraGroup5
        '
        Me.fraGroup5.Controls.Add(Me.cmdGroup5_Method)
        Me.fraGroup5.Controls.Add(Me.Label57)
        Me.fraGroup5.Controls.Add(Me.optGroup5_HedgeSector)
        Me.fraGroup5.Controls.Add(Me.optGroup5_MaxEquity)
        Me.fraGroup5.Controls.Add(Me.txtGroup5_HedgeAllocation)
        Me.fraGroup5.Controls.Add(Me.txtGroup5_MaxBP)
        Me.fraGroup5.Controls.Add(Me.Label11)
        Me.fraGroup5.Controls.Add(Me.fraGroup5_StrongETFs)
        Me.fraGroup5.Location = New System.Drawing.Point(8, 11)
        Me.fraGroup5.Name = "fraGroup5"
        Me.fraGroup5.Size = New System.Drawing.Size(582, 246)
        Me.fraGroup5.TabIndex = 3
        Me.fraGroup5.TabStop = False
        Me.fraGroup5.Text = "Symbol Selection"
        '
        'cmdGroup5_Method
        '
        Me.cmdGroup5_Method.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmdGroup5_Method.FormattingEnabled = True
        Me.cmdGroup5_Method.Items.AddRange(New Object() {"Top-Down", "Bottom-Up", "Symbol"})
        Me.cmdGroup5_Method.Location = New System.Drawing.Point(144, 19)
        Me.cmdGroup5_Method.Name = "cmdGroup5_Method"
        Me.cmdGroup5_Method.Size = New System.Drawing.Size(119, 21)
        Me.cmdGroup5_Method.TabIndex = 78
        '
        'Label57
        '
        Me.Label57.AutoSize = True
        Me.Label57.Location = New System.Drawing.Point(10, 55)
        Me.Label57.Name = "Label57"
        Me.Label57.Size = New System.Drawing.Size(148, 13)
        Me.Label57.TabIndex = 60
        Me.Label57.Text = "Max Allocation to This Sector:"
        '
        'optGroup5_HedgeSector
        '
        Me.optGroup5_HedgeSector.AutoSize = True
        Me.optGroup5_HedgeSector.Location = New System.Drawing.Point(406, 53)
        Me.optGroup5_HedgeSector.Name = "optGroup5_HedgeSector"
        Me.optGroup5_HedgeSector.Size = New System.Drawing.Size(91, 17)
        Me.optGroup5_HedgeSector.TabIndex = 58
        Me.optGroup5_HedgeSector.Text = "% of Available"
        Me.optGroup5_HedgeSector.UseVisualStyleBackColor = True
        '
        'optGroup5_MaxEquity
        '
        Me.optGroup5_MaxEquity.AutoSize = True
        Me.optGroup5_MaxEquity.Checked = True
        Me.optGroup5_MaxEquity.Location = New System.Drawing.Point(167, 53)
        Me.optGroup5_MaxEquity.Name = "optGroup5_MaxEquity"
        Me.optGroup5_MaxEquity.Size = New System.Drawing.Size(61, 17)
        Me.optGroup5_MaxEquity.TabIndex = 57
        Me.optGroup5_MaxEquity.TabStop = True
        Me.optGroup5_MaxEquity.Text = "Fixed %"
        Me.optGroup5_MaxEquity.UseVisualStyleBackColor = True
        '
        'txtGroup5_HedgeAllocation
        '
        Me.txtGroup5_HedgeAllocation.Location = New System.Drawing.Point(515, 51)
        Me.txtGroup5_HedgeAllocation.Name = "txtGroup5_HedgeAllocation"
        Me.txtGroup5_HedgeAllocation.Size = New System.Drawing.Size(56, 20)
        Me.txtGroup5_HedgeAllocation.TabIndex = 55
        '
        'txtGroup5_MaxBP
        '
        Me.txtGroup5_MaxBP.Location = New System.Drawing.Point(283, 51)
        Me.txtGroup5_MaxBP.Name = "txtGroup5_MaxBP"
        Me.txtGroup5_MaxBP.Size = New System.Drawing.Size(56, 20)
        Me.txtGroup5_MaxBP.TabIndex = 3
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(10, 24)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(56, 13)
        Me.Label11.TabIndex = 0
        Me.Label11.Text = "Approach:"
        '
        'fraGroup5_StrongETFs
        '
        Me.fraGroup5_StrongETFs.Controls.Add(Me.Label18)
        Me.fraGroup5_StrongETFs.Controls.Add(Me.Label20)
        Me.fraGroup5_StrongETFs.Controls.Add(Me.Panel6)
        Me.fraGroup5_StrongETFs.Controls.Add(Me.lblGroup5_MS_MaxETFs)
        Me.fraGroup5_StrongETFs.Controls.Add(Me.txtGroup5_MS_MaxETFs)
        Me.fraGroup5_StrongETFs.Controls.Add(Me.txtGroup5_MS_MultiETFs)
        Me.fraGroup5_StrongETFs.Controls.Add(Me.optGroup5_MS_MultiETFs)
        Me.fraGroup5_StrongETFs.Controls.Add(Me.txtGroup5_MS_MultiPairs)
        Me.fraGroup5_StrongETFs.Controls.Add(Me.optGroup5_MS_Simple)
        Me.fraGroup5_StrongETFs.Controls.Add(Me.optGroup5_MS_MultiPairs)
        Me.fraGroup5_StrongETFs.Controls.Add(Me.txtGroup5_MS_ETFSelector)
        Me.fraGroup5_StrongETFs.Controls.Add(Me.Label51)
        Me.fraGroup5_StrongETFs.Controls.Add(Me.Label52)
        Me.fraGroup5_StrongETFs.Location = New System.Drawing.Point(13, 82)
        Me.fraGroup5_StrongETFs.Name = "fraGroup5_StrongETFs"
        Me.fraGroup5_StrongETFs.Size = New System.Drawing.Size(567, 158)
        Me.fraGroup5_StrongETFs.TabIndex = 56
        Me.fraGroup5_StrongETFs.TabStop = False
        Me.fraGroup5_StrongETFs.Text = "Symbol Selection"
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(454, 79)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(79, 13)
        Me.Label18.TabIndex = 52
        Me.Label18.Text = "E.g.: A, B, C, D"
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Location = New System.Drawing.Point(454, 52)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(94, 13)
        Me.Label20.TabIndex = 51
        Me.Label20.Text = "E.g.: A/B, C//D ..."
        '
        'Panel6
        '
        Me.Panel6.Controls.Add(Me.optGroup5_Descending)
        Me.Panel6.Controls.Add(Me.optGroup5_Ascending)
        Me.Panel6.Location = New System.Drawing.Point(303, 120)
        Me.Panel6.Name = "Panel6"
        Me.Panel6.Size = New System.Drawing.Size(255, 32)
        Me.Panel6.TabIndex = 46
        '
        'optGroup5_Descending
        '
        Me.optGroup5_Descending.AutoSize = True
        Me.optGroup5_Descending.Checked = True
        Me.optGroup5_Descending.Location = New System.Drawing.Point(87, 7)
        Me.optGroup5_Descending.Name = "optGroup5_Descending"
        Me.optGroup5_Descending.Size = New System.Drawing.Size(82, 17)
        Me.optGroup5_Descending.TabIndex = 41
        Me.optGroup5_Descending.TabStop = True
        Me.optGroup5_Descending.Text = "Descending"
        Me.optGroup5_Descending.UseVisualStyleBackColor = True
        '
        'optGroup5_Ascending
        '
        Me.optGroup5_Ascending.AutoSize = True
        Me.optGroup5_Ascending.Location = New System.Drawing.Point(4, 7)
        Me.optGroup5_Ascending.Name = "optGroup5_Ascending"
        Me.optGroup5_Ascending.Size = New System.Drawing.Size(75, 17)
        Me.optGroup5_Ascending.TabIndex = 40
        Me.optGroup5_Ascending.Text = "Ascending"
        Me.optGroup5_Ascending.UseVisualStyleBackColor = True
        '
        'lblGroup5_MS_MaxETFs
        '
        Me.lblGroup5_MS_MaxETFs.AutoSize = True
        Me.lblGroup5_MS_MaxETFs.Location = New System.Drawing.Point(97, 99)
        Me.lblGroup5_MS_MaxETFs.Name = "lblGroup5_MS_MaxETFs"
        Me.lblGroup5_MS_MaxETFs.Size = New System.Drawing.Size(117, 13)
        Me.lblGroup5_MS_MaxETFs.TabIndex = 32
        Me.lblGroup5_MS_MaxETFs.Text = "Max Symbols Selected:"
        '
        'txtGroup5_MS_MaxETFs
        '
        Me.txtGroup5_MS_MaxETFs.Location = New System.Drawing.Point(218, 97)
        Me.txtGroup5_MS_MaxETFs.Name = "txtGroup5_MS_MaxETFs"
        Me.txtGroup5_MS_MaxETFs.Size = New System.Drawing.Size(59, 20)
        Me.txtGroup5_MS_MaxETFs.TabIndex = 31
        Me.txtGroup5_MS_MaxETFs.Text = "1"
        '
        'txtGroup5_MS_MultiETFs
        '
        Me.txtGroup5_MS_MultiETFs.Location = New System.Drawing.Point(218, 71)
        Me.txtGroup5_MS_MultiETFs.Name = "txtGroup5_MS_MultiETFs"
        Me.txtGroup5_MS_MultiETFs.Size = New System.Drawing.Size(185, 20)
        Me.txtGroup5_MS_MultiETFs.TabIndex = 30
        '
        'optGroup5_MS_MultiETFs
        '
        Me.optGroup5_MS_MultiETFs.AutoSize = True
        Me.optGroup5_MS_MultiETFs.Location = New System.Drawing.Point(82, 73)
        Me.optGroup5_MS_MultiETFs.Name = "optGroup5_MS_MultiETFs"
        Me.optGroup5_MS_MultiETFs.Size = New System.Drawing.Size(78, 17)
        Me.optGroup5_MS_MultiETFs.TabIndex = 29
        Me.optGroup5_MS_MultiETFs.Text = "Multi ETFs:"
        Me.optGroup5_MS_MultiETFs.UseVisualStyleBackColor = True
        '
        'txtGroup5_MS_MultiPairs
        '
        Me.txtGroup5_MS_MultiPairs.Location = New System.Drawing.Point(218, 45)
        Me.txtGroup5_MS_MultiPairs.Name = "txtGroup5_MS_MultiPairs"
        Me.txtGroup5_MS_MultiPairs.Size = New System.Drawing.Size(185, 20)
        Me.txtGroup5_MS_MultiPairs.TabIndex = 28
        '
        'optGroup5_MS_Simple
        '
        Me.optGroup5_MS_Simple.AutoSize = True
        Me.optGroup5_MS_Simple.Checked = True
        Me.optGroup5_MS_Simple.Location = New System.Drawing.Point(82, 22)
        Me.optGroup5_MS_Simple.Name = "optGroup5_MS_Simple"
        Me.optGroup5_MS_Simple.Size = New System.Drawing.Size(59, 17)
        Me.optGroup5_MS_Simple.TabIndex = 27
        Me.optGroup5_MS_Simple.TabStop = True
        Me.optGroup5_MS_Simple.Text = "Simple:"
        Me.optGroup5_MS_Simple.UseVisualStyleBackColor = True
        '
        'optGroup5_MS_MultiPairs
        '
        Me.optGroup5_MS_MultiPairs.AutoSize = True
        Me.optGroup5_MS_MultiPairs.Location = New System.Drawing.Point(82, 47)
        Me.optGroup5_MS_MultiPairs.Name = "optGroup5_MS_MultiPairs"
        Me.optGroup5_MS_MultiPairs.Size = New System.Drawing.Size(76, 17)
        Me.optGroup5_MS_MultiPairs.TabIndex = 26
        Me.optGroup5_MS_MultiPairs.Text = "Multi Pairs:"
        Me.optGroup5_MS_MultiPairs.UseVisualStyleBackColor = True
        '
        'txtGroup5_MS_ETFSelector
        '
        Me.txtGroup5_MS_ETFSelector.Location = New System.Drawing.Point(86, 125)
        Me.txtGroup5_MS_ETFSelector.Name = "txtGroup5_MS_ETFSelector"
        Me.txtGroup5_MS_ETFSelector.Size = New System.Drawing.Size(177, 20)
        Me.txtGroup5_MS_ETFSelector.TabIndex = 23
        '
        'Label51
        '
        Me.Label51.AutoSize = True
        Me.Label51.Location = New System.Drawing.Point(10, 128)
        Me.Label51.Name = "Label51"
        Me.Label51.Size = New System.Drawing.Size(51, 13)
        Me.Label51.TabIndex = 22
        Me.Label51.Text = "Indicator:"
        '
        'Label52
        '
        Me.Label52.AutoSize = True
        Me.Label52.Location = New System.Drawing.Point(6, 22)
        Me.Label52.Name = "Label52"
        Me.Label52.Size = New System.Drawing.Size(52, 13)
        Me.Label52.TabIndex = 19
        Me.Label52.Text = "Universe:"
        '
        'TabPage6
        '
        Me.TabPage6.Controls.Add(Me.ctlThrottleSettingsGroup6)
        Me.TabPage6.Controls.Add(Me.fraGroup6)
        Me.TabPage6.Location = New System.Drawing.Point(4, 22)
        Me.TabPage6.Name = "TabPage6"
        Me.TabPage6.Size = New System.Drawing.Size(593, 462)
        Me.TabPage6.TabIndex = 5
        Me.TabPage6.Text = "Sector 6"
        Me.TabPage6.UseVisualStyleBackColor = True
        '
        'ctlThrottleSettingsGroup6
        '
        Me.ctlThrottleSettingsGroup6.Location = New System.Drawing.Point(6, 256)
        Me.ctlThrottleSettingsGroup6.Name = "ctlThrottleSettingsGroup6"
        Me.ctlThrottleSettingsGroup6.Size = New System.Drawing.Size(584, 193)
        Me.ctlThrottleSettingsGroup6.TabIndex = 5
        '
        'fraGroup6
        '
        Me.fraGroup6.Controls.Add(Me.cmdGroup6_Method)
        Me.fraGroup6.Controls.Add(Me.Label64)
        Me.fraGroup6.Controls.Add(Me.fraGroup6_StrongETFs)
        Me.fraGroup6.Controls.Add(Me.optGroup6_HedgeSector)
        Me.fraGroup6.Controls.Add(Me.optGroup6_MaxEquity)
        Me.fraGroup6.Controls.Add(Me.txtGroup6_HedgeAllocation)
        Me.fraGroup6.Controls.Add(Me.txtGroup6_MaxBP)
        Me.fraGroup6.Controls.Add(Me.Label13)
        Me.fraGroup6.Location = New System.Drawing.Point(8, 11)
        Me.fraGroup6.Name = "fraGroup6"
        Me.fraGroup6.Size = New System.Drawing.Size(582, 249)
        Me.fraGroup6.TabIndex = 4
        Me.fraGroup6.TabStop = False
        Me.fraGroup6.Text = "Symbol Selection"
        '
        'cmdGroup6_Method
        '
        Me.cmdGroup6_Method.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmdGroup6_Method.FormattingEnabled = True
        Me.cmdGroup6_Method.Items.AddRange(New Object() {"Top-Down", "Bottom-Up", "Symbol"})
        Me.cmdGroup6_Method.Location = New System.Drawing.Point(144, 19)
        Me.cmdGroup6_Method.Name = "cmdGroup6_Method"
        Me.cmdGroup6_Method.Size = New System.Drawing.Size(119, 21)
        Me.cmdGroup6_Method.TabIndex = 78
        '
        'Label64
        '
        Me.Label64.AutoSize = True
        Me.Label64.Location = New System.Drawing.Point(10, 55)
        Me.Label64.Name = "Label64"
        Me.Label64.Size = New System.Drawing.Size(148, 13)
        Me.Label64.TabIndex = 60
        Me.Label64.Text = "Max Allocation to This Sector:"
        '
        'fraGroup6_StrongETFs
        '
        Me.fraGroup6_StrongETFs.Controls.Add(Me.Label23)
        Me.fraGroup6_StrongETFs.Controls.Add(Me.Label24)
        Me.fraGroup6_StrongETFs.Controls.Add(Me.Panel5)
        Me.fraGroup6_StrongETFs.Controls.Add(Me.lblGroup6_MS_MaxETFs)
        Me.fraGroup6_StrongETFs.Controls.Add(Me.txtGroup6_MS_MaxETFs)
        Me.fraGroup6_StrongETFs.Controls.Add(Me.txtGroup6_MS_MultiETFs)
        Me.fraGroup6_StrongETFs.Controls.Add(Me.optGroup6_MS_MultiETFs)
        Me.fraGroup6_StrongETFs.Controls.Add(Me.txtGroup6_MS_MultiPairs)
        Me.fraGroup6_StrongETFs.Controls.Add(Me.optGroup6_MS_Simple)
        Me.fraGroup6_StrongETFs.Controls.Add(Me.optGroup6_MS_MultiPairs)
        Me.fraGroup6_StrongETFs.Controls.Add(Me.txtGroup6_MS_ETFSelector)
        Me.fraGroup6_StrongETFs.Controls.Add(Me.Label58)
        Me.fraGroup6_StrongETFs.Controls.Add(Me.Label59)
        Me.fraGroup6_StrongETFs.Location = New System.Drawing.Point(13, 82)
        Me.fraGroup6_StrongETFs.Name = "fraGroup6_StrongETFs"
        Me.fraGroup6_StrongETFs.Size = New System.Drawing.Size(567, 158)
        Me.fraGroup6_StrongETFs.TabIndex = 56
        Me.fraGroup6_StrongETFs.TabStop = False
        Me.fraGroup6_StrongETFs.Text = "Symbol Selection"
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.Location = New System.Drawing.Point(454, 79)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(79, 13)
        Me.Label23.TabIndex = 52
        Me.Label23.Text = "E.g.: A, B, C, D"
        '
        'Label24
        '
        Me.Label24.AutoSize = True
        Me.Label24.Location = New System.Drawing.Point(454, 52)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(94, 13)
        Me.Label24.TabIndex = 51
        Me.Label24.Text = "E.g.: A/B, C//D ..."
        '
        'Panel5
        '
        Me.Panel5.Controls.Add(Me.optGroup6_Descending)
        Me.Panel5.Controls.Add(Me.optGroup6_Ascending)
        Me.Panel5.Location = New System.Drawing.Point(303, 120)
        Me.Panel5.Name = "Panel5"
        Me.Panel5.Size = New System.Drawing.Size(255, 32)
        Me.Panel5.TabIndex = 46
        '
        'optGroup6_Descending
        '
        Me.optGroup6_Descending.AutoSize = True
        Me.optGroup6_Descending.Checked = True
        Me.optGroup6_Descending.Location = New System.Drawing.Point(87, 7)
        Me.optGroup6_Descending.Name = "optGroup6_Descending"
        Me.optGroup6_Descending.Size = New System.Drawing.Size(82, 17)
        Me.optGroup6_Descending.TabIndex = 41
        Me.optGroup6_Descending.TabStop = True
        Me.optGroup6_Descending.Text = "Descending"
        Me.optGroup6_Descending.UseVisualStyleBackColor = True
        '
        'optGroup6_Ascending
        '
        Me.optGroup6_Ascending.AutoSize = True
        Me.optGroup6_Ascending.Location = New System.Drawing.Point(4, 7)
        Me.optGroup6_Ascending.Name = "optGroup6_Ascending"
        Me.optGroup6_Ascending.Size = New System.Drawing.Size(75, 17)
        Me.optGroup6_Ascending.TabIndex = 40
        Me.optGroup6_Ascending.Text = "Ascending"
        Me.optGroup6_Ascending.UseVisualStyleBackColor = True
        '
        'lblGroup6_MS_MaxETFs
        '
        Me.lblGroup6_MS_MaxETFs.AutoSize = True
        Me.lblGroup6_MS_MaxETFs.Location = New System.Drawing.Point(97, 99)
        Me.lblGroup6_MS_MaxETFs.Name = "lblGroup6_MS_MaxETFs"
        Me.lblGroup6_MS_MaxETFs.Size = New System.Drawing.Size(117, 13)
        Me.lblGroup6_MS_MaxETFs.TabIndex = 32
        Me.lblGroup6_MS_MaxETFs.Text = "Max Symbols Selected:"
        '
        'txtGroup6_MS_MaxETFs
        '
        Me.txtGroup6_MS_MaxETFs.Location = New System.Drawing.Point(218, 97)
        Me.txtGroup6_MS_MaxETFs.Name = "txtGroup6_MS_MaxETFs"
        Me.txtGroup6_MS_MaxETFs.Size = New System.Drawing.Size(59, 20)
        Me.txtGroup6_MS_MaxETFs.TabIndex = 31
        Me.txtGroup6_MS_MaxETFs.Text = "1"
        '
        'txtGroup6_MS_MultiETFs
        '
        Me.txtGroup6_MS_MultiETFs.Location = New System.Drawing.Point(218, 71)
        Me.txtGroup6_MS_MultiETFs.Name = "txtGroup6_MS_MultiETFs"
        Me.txtGroup6_MS_MultiETFs.Size = New System.Drawing.Size(185, 20)
        Me.txtGroup6_MS_MultiETFs.TabIndex = 30
        '
        'optGroup6_MS_MultiETFs
        '
        Me.optGroup6_MS_MultiETFs.AutoSize = True
        Me.optGroup6_MS_MultiETFs.Location = New System.Drawing.Point(82, 73)
        Me.optGroup6_MS_MultiETFs.Name = "optGroup6_MS_MultiETFs"
        Me.optGroup6_MS_MultiETFs.Size = New System.Drawing.Size(78, 17)
        Me.optGroup6_MS_MultiETFs.TabIndex = 29
        Me.optGroup6_MS_MultiETFs.Text = "Multi ETFs:"
        Me.optGroup6_MS_MultiETFs.UseVisualStyleBackColor = True
        '
        'txtGroup6_MS_MultiPairs
        '
        Me.txtGroup6_MS_MultiPairs.Location = New System.Drawing.Point(218, 45)
        Me.txtGroup6_MS_MultiPairs.Name = "txtGroup6_MS_MultiPairs"
        Me.txtGroup6_MS_MultiPairs.Size = New System.Drawing.Size(185, 20)
        Me.txtGroup6_MS_MultiPairs.TabIndex = 28
        '
        'optGroup6_MS_Simple
        '
        Me.optGroup6_MS_Simple.AutoSize = True
        Me.optGroup6_MS_Simple.Checked = True
        Me.optGroup6_MS_Simple.Location = New System.Drawing.Point(82, 22)
        Me.optGroup6_MS_Simple.Name = "optGroup6_MS_Simple"
        Me.optGroup6_MS_Simple.Size = New System.Drawing.Size(59, 17)
        Me.optGroup6_MS_Simple.TabIndex = 27
        Me.optGroup6_MS_Simple.TabStop = True
        Me.optGroup6_MS_Simple.Text = "Simple:"
        Me.optGroup6_MS_Simple.UseVisualStyleBackColor = True
        '
        'optGroup6_MS_MultiPairs
        '
        Me.optGroup6_MS_MultiPairs.AutoSize = True
        Me.optGroup6_MS_MultiPairs.Location = New System.Drawing.Point(82, 47)
        Me.optGroup6_MS_MultiPairs.Name = "optGroup6_MS_MultiPairs"
        Me.optGroup6_MS_MultiPairs.Size = New System.Drawing.Size(76, 17)
        Me.optGroup6_MS_MultiPairs.TabIndex = 26
        Me.optGroup6_MS_MultiPairs.Text = "Multi Pairs:"
        Me.optGroup6_MS_MultiPairs.UseVisualStyleBackColor = True
        '
        'txtGroup6_MS_ETFSelector
        '
        Me.txtGroup6_MS_ETFSelector.Location = New System.Drawing.Point(86, 125)
        Me.txtGroup6_MS_ETFSelector.Name = "txtGroup6_MS_ETFSelector"
        Me.txtGroup6_MS_ETFSelector.Size = New System.Drawing.Size(177, 20)
        Me.txtGroup6_MS_ETFSelector.TabIndex = 23
        '
        'Label58
        '
        Me.Label58.AutoSize = True
        Me.Label58.Location = New System.Drawing.Point(10, 128)
        Me.Label58.Name = "Label58"
        Me.Label58.Size = New System.Drawing.Size(51, 13)
        Me.Label58.TabIndex = 22
        Me.Label58.Text = "Indicator:"
        '
        'Label59
        '
        Me.Label59.AutoSize = True
        Me.Label59.Location = New System.Drawing.Point(6, 22)
        Me.Label59.Name = "Label59"
        Me.Label59.Size = New System.Drawing.Size(52, 13)
        Me.Label59.TabIndex = 19
        Me.Label59.Text = "Universe:"
        '
        'optGroup6_HedgeSector
        '
        Me.optGroup6_HedgeSector.AutoSize = True
        Me.optGroup6_HedgeSector.Location = New System.Drawing.Point(406, 53)
        Me.optGroup6_HedgeSector.Name = "optGroup6_HedgeSector"
        Me.optGroup6_HedgeSector.Size = New System.Drawing.Size(91, 17)
        Me.optGroup6_HedgeSector.TabIndex = 58
        Me.optGroup6_HedgeSector.Text = "% of Available"
        Me.optGroup6_HedgeSector.UseVisualStyleBackColor = True
        '
        'optGroup6_MaxEquity
        '
        Me.optGroup6_MaxEquity.AutoSize = True
        Me.optGroup6_MaxEquity.Checked = True
        Me.optGroup6_MaxEquity.Location = New System.Drawing.Point(167, 53)
        Me.optGroup6_MaxEquity.Name = "optGroup6_MaxEquity"
        Me.optGroup6_MaxEquity.Size = New System.Drawing.Size(61, 17)
        Me.optGroup6_MaxEquity.TabIndex = 57
        Me.optGroup6_MaxEquity.TabStop = True
        Me.optGroup6_MaxEquity.Text = "Fixed %"
        Me.optGroup6_MaxEquity.UseVisualStyleBackColor = True
        '
        'txtGroup6_HedgeAllocation
        '
        Me.txtGroup6_HedgeAllocation.Location = New System.Drawing.Point(515, 51)
        Me.txtGroup6_HedgeAllocation.Name = "txtGroup6_HedgeAllocation"
        Me.txtGroup6_HedgeAllocation.Size = New System.Drawing.Size(56, 20)
        Me.txtGroup6_HedgeAllocation.TabIndex = 55
        '
        'txtGroup6_MaxBP
        '
        Me.txtGroup6_MaxBP.Location = New System.Drawing.Point(283, 51)
        Me.txtGroup6_MaxBP.Name = "txtGroup6_MaxBP"
        Me.txtGroup6_MaxBP.Size = New System.Drawing.Size(56, 20)
        Me.txtGroup6_MaxBP.TabIndex = 3
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(10, 24)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(56, 13)
        Me.Label13.TabIndex = 0
        Me.Label13.Text = "Approach:"
        '
        'TabPage7
        '
        Me.TabPage7.Controls.Add(Me.ctlThrottleSettingsGroup7)
        Me.TabPage7.Controls.Add(Me.fraGroup7)
        Me.TabPage7.Location = New System.Drawing.Point(4, 22)
        Me.TabPage7.Name = "TabPage7"
        Me.TabPage7.Size = New System.Drawing.Size(593, 462)
        Me.TabPage7.TabIndex = 6
        Me.TabPage7.Text = "Sector 7"
        Me.TabPage7.UseVisualStyleBackColor = True
        '
        'ctlThrottleSettingsGroup7
        '
        Me.ctlThrottleSettingsGroup7.Location = New System.Drawing.Point(6, 256)
        Me.ctlThrottleSettingsGroup7.Name = "ctlThrottleSettingsGroup7"
        Me.ctlThrottleSettingsGroup7.Size = New System.Drawing.Size(584, 193)
        Me.ctlThrottleSettingsGroup7.TabIndex = 7
        '
        'fraGroup7
        '
        Me.fraGroup7.Controls.Add(Me.cmdGroup7_Method)
        Me.fraGroup7.Controls.Add(Me.Label71)
        Me.fraGroup7.Controls.Add(Me.fraGroup7_StrongETFs)
        Me.fraGroup7.Controls.Add(Me.optGroup7_HedgeSector)
        Me.fraGroup7.Controls.Add(Me.optGroup7_MaxEquity)
        Me.fraGroup7.Controls.Add(Me.txtGroup7_HedgeAllocation)
        Me.fraGroup7.Controls.Add(Me.txtGroup7_MaxBP)
        Me.fraGroup7.Controls.Add(Me.Label15)
        Me.fraGroup7.Location = New System.Drawing.Point(8, 11)
        Me.fraGroup7.Name = "fraGroup7"
        Me.fraGroup7.Size = New System.Drawing.Size(582, 250)
        Me.fraGroup7.TabIndex = 6
        Me.fraGroup7.TabStop = False
        Me.fraGroup7.Text = "Symbol Selection"
        '
        'cmdGroup7_Method
        '
        Me.cmdGroup7_Method.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmdGroup7_Method.FormattingEnabled = True
        Me.cmdGroup7_Method.Items.AddRange(New Object() {"Top-Down", "Bottom-Up", "Symbol"})
        Me.cmdGroup7_Method.Location = New System.Drawing.Point(144, 19)
        Me.cmdGroup7_Method.Name = "cmdGroup7_Method"
        Me.cmdGroup7_Method.Size = New System.Drawing.Size(119, 21)
        Me.cmdGroup7_Method.TabIndex = 78
        '
        'Label71
        '
        Me.Label71.AutoSize = True
        Me.Label71.Location = New System.Drawing.Point(10, 55)
        Me.Label71.Name = "Label71"
        Me.Label71.Size = New System.Drawing.Size(148, 13)
        Me.Label71.TabIndex = 60
        Me.Label71.Text = "Max Allocation to This Sector:"
        '
        'fraGroup7_StrongETFs
        '
        Me.fraGroup7_StrongETFs.Controls.Add(Me.Label25)
        Me.fraGroup7_StrongETFs.Controls.Add(Me.Label26)
        Me.fraGroup7_StrongETFs.Controls.Add(Me.Panel4)
        Me.fraGroup7_StrongETFs.Controls.Add(Me.lblGroup7_MS_MaxETFs)
        Me.fraGroup7_StrongETFs.Controls.Add(Me.txtGroup7_MS_MaxETFs)
        Me.fraGroup7_StrongETFs.Controls.Add(Me.txtGroup7_MS_MultiETFs)
        Me.fraGroup7_StrongETFs.Controls.Add(Me.optGroup7_MS_MultiETFs)
        Me.fraGroup7_StrongETFs.Controls.Add(Me.txtGroup7_MS_MultiPairs)
        Me.fraGroup7_StrongETFs.Controls.Add(Me.optGroup7_MS_Simple)
        Me.fraGroup7_StrongETFs.Controls.Add(Me.optGroup7_MS_MultiPairs)
        Me.fraGroup7_StrongETFs.Controls.Add(Me.txtGroup7_MS_ETFSelector)
        Me.fraGroup7_StrongETFs.Controls.Add(Me.Label65)
        Me.fraGroup7_StrongETFs.Controls.Add(Me.Label66)
        Me.fraGroup7_StrongETFs.Location = New System.Drawing.Point(13, 82)
        Me.fraGroup7_StrongETFs.Name = "fraGroup7_StrongETFs"
        Me.fraGroup7_StrongETFs.Size = New System.Drawing.Size(567, 158)
        Me.fraGroup7_StrongETFs.TabIndex = 56
        Me.fraGroup7_StrongETFs.TabStop = False
        Me.fraGroup7_StrongETFs.Text = "Symbol Selection"
        '
        'Label25
        '
        Me.Label25.AutoSize = True
        Me.Label25.Location = New System.Drawing.Point(454, 79)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(79, 13)
        Me.Label25.TabIndex = 81
        Me.Label25.Text = "E.g.: A, B, C, D"
        '
        'Label26
        '
        Me.Label26.AutoSize = True
        Me.Label26.Location = New System.Drawing.Point(454, 52)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(94, 13)
        Me.Label26.TabIndex = 80
        Me.Label26.Text = "E.g.: A/B, C//D ..."
        '
        'Panel4
        '
        Me.Panel4.Controls.Add(Me.optGroup7_Descending)
        Me.Panel4.Controls.Add(Me.optGroup7_Ascending)
        Me.Panel4.Location = New System.Drawing.Point(303, 120)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(255, 32)
        Me.Panel4.TabIndex = 79
        '
        'optGroup7_Descending
        '
        Me.optGroup7_Descending.AutoSize = True
        Me.optGroup7_Descending.Checked = True
        Me.optGroup7_Descending.Location = New System.Drawing.Point(87, 7)
        Me.optGroup7_Descending.Name = "optGroup7_Descending"
        Me.optGroup7_Descending.Size = New System.Drawing.Size(82, 17)
        Me.optGroup7_Descending.TabIndex = 41
        Me.optGroup7_Descending.TabStop = True
        Me.optGroup7_Descending.Text = "Descending"
        Me.optGroup7_Descending.UseVisualStyleBackColor = True
        '
        'optGroup7_Ascending
        '
        Me.optGroup7_Ascending.AutoSize = True
        Me.optGroup7_Ascending.Location = New System.Drawing.Point(4, 7)
        Me.optGroup7_Ascending.Name = "optGroup7_Ascending"
        Me.optGroup7_Ascending.Size = New System.Drawing.Size(75, 17)
        Me.optGroup7_Ascending.TabIndex = 40
        Me.optGroup7_Ascending.Text = "Ascending"
        Me.optGroup7_Ascending.UseVisualStyleBackColor = True
        '
        'lblGroup7_MS_MaxETFs
        '
        Me.lblGroup7_MS_MaxETFs.AutoSize = True
        Me.lblGroup7_MS_MaxETFs.Location = New System.Drawing.Point(97, 99)
        Me.lblGroup7_MS_MaxETFs.Name = "lblGroup7_MS_MaxETFs"
        Me.lblGroup7_MS_MaxETFs.Size = New System.Drawing.Size(117, 13)
        Me.lblGroup7_MS_MaxETFs.TabIndex = 32
        Me.lblGroup7_MS_MaxETFs.Text = "Max Symbols Selected:"
        '
        'txtGroup7_MS_MaxETFs
        '
        Me.txtGroup7_MS_MaxETFs.Location = New System.Drawing.Point(218, 97)
        Me.txtGroup7_MS_MaxETFs.Name = "txtGroup7_MS_MaxETFs"
        Me.txtGroup7_MS_MaxETFs.Size = New System.Drawing.Size(59, 20)
        Me.txtGroup7_MS_MaxETFs.TabIndex = 31
        Me.txtGroup7_MS_MaxETFs.Text = "1"
        '
        'txtGroup7_MS_MultiETFs
        '
        Me.txtGroup7_MS_MultiETFs.Location = New System.Drawing.Point(218, 71)
        Me.txtGroup7_MS_MultiETFs.Name = "txtGroup7_MS_MultiETFs"
        Me.txtGroup7_MS_MultiETFs.Size = New System.Drawing.Size(185, 20)
        Me.txtGroup7_MS_MultiETFs.TabIndex = 30
        '
        'optGroup7_MS_MultiETFs
        '
        Me.optGroup7_MS_MultiETFs.AutoSize = True
        Me.optGroup7_MS_MultiETFs.Location = New System.Drawing.Point(82, 73)
        Me.optGroup7_MS_MultiETFs.Name = "optGroup7_MS_MultiETFs"
        Me.optGroup7_MS_MultiETFs.Size = New System.Drawing.Size(78, 17)
        Me.optGroup7_MS_MultiETFs.TabIndex = 29
        Me.optGroup7_MS_MultiETFs.Text = "Multi ETFs:"
        Me.optGroup7_MS_MultiETFs.UseVisualStyleBackColor = True
        '
        'txtGroup7_MS_MultiPairs
        '
        Me.txtGroup7_MS_MultiPairs.Location = New System.Drawing.Point(218, 45)
        Me.txtGroup7_MS_MultiPairs.Name = "txtGroup7_MS_MultiPairs"
        Me.txtGroup7_MS_MultiPairs.Size = New System.Drawing.Size(185, 20)
        Me.txtGroup7_MS_MultiPairs.TabIndex = 28
        '
        'optGroup7_MS_Simple
        '
        Me.optGroup7_MS_Simple.AutoSize = True
        Me.optGroup7_MS_Simple.Checked = True
        Me.optGroup7_MS_Simple.Location = New System.Drawing.Point(82, 22)
        Me.optGroup7_MS_Simple.Name = "optGroup7_MS_Simple"
        Me.optGroup7_MS_Simple.Size = New System.Drawing.Size(59, 17)
        Me.optGroup7_MS_Simple.TabIndex = 27
        Me.optGroup7_MS_Simple.TabStop = True
        Me.optGroup7_MS_Simple.Text = "Simple:"
        Me.optGroup7_MS_Simple.UseVisualStyleBackColor = True
        '
        'optGroup7_MS_MultiPairs
        '
        Me.optGroup7_MS_MultiPairs.AutoSize = True
        Me.optGroup7_MS_MultiPairs.Location = New System.Drawing.Point(82, 47)
        Me.optGroup7_MS_MultiPairs.Name = "optGroup7_MS_MultiPairs"
        Me.optGroup7_MS_MultiPairs.Size = New System.Drawing.Size(76, 17)
        Me.optGroup7_MS_MultiPairs.TabIndex = 26
        Me.optGroup7_MS_MultiPairs.Text = "Multi Pairs:"
        Me.optGroup7_MS_MultiPairs.UseVisualStyleBackColor = True
        '
        'txtGroup7_MS_ETFSelector
        '
        Me.txtGroup7_MS_ETFSelector.Location = New System.Drawing.Point(86, 125)
        Me.txtGroup7_MS_ETFSelector.Name = "txtGroup7_MS_ETFSelector"
        Me.txtGroup7_MS_ETFSelector.Size = New System.Drawing.Size(177, 20)
        Me.txtGroup7_MS_ETFSelector.TabIndex = 23
        '
        'Label65
        '
        Me.Label65.AutoSize = True
        Me.Label65.Location = New System.Drawing.Point(10, 128)
        Me.Label65.Name = "Label65"
        Me.Label65.Size = New System.Drawing.Size(51, 13)
        Me.Label65.TabIndex = 22
        Me.Label65.Text = "Indicator:"
        '
        'Label66
        '
        Me.Label66.AutoSize = True
        Me.Label66.Location = New System.Drawing.Point(6, 22)
        Me.Label66.Name = "Label66"
        Me.Label66.Size = New System.Drawing.Size(52, 13)
        Me.Label66.TabIndex = 19
        Me.Label66.Text = "Universe:"
        '
        'optGroup7_HedgeSector
        '
        Me.optGroup7_HedgeSector.AutoSize = True
        Me.optGroup7_HedgeSector.Location = New System.Drawing.Point(406, 53)
        Me.optGroup7_HedgeSector.Name = "optGroup7_HedgeSector"
        Me.optGroup7_HedgeSector.Size = New System.Drawing.Size(91, 17)
        Me.optGroup7_HedgeSector.TabIndex = 58
        Me.optGroup7_HedgeSector.Text = "% of Available"
        Me.optGroup7_HedgeSector.UseVisualStyleBackColor = True
        '
        'optGroup7_MaxEquity
        '
        Me.optGroup7_MaxEquity.AutoSize = True
        Me.optGroup7_MaxEquity.Checked = True
        Me.optGroup7_MaxEquity.Location = New System.Drawing.Point(167, 53)
        Me.optGroup7_MaxEquity.Name = "optGroup7_MaxEquity"
        Me.optGroup7_MaxEquity.Size = New System.Drawing.Size(61, 17)
        Me.optGroup7_MaxEquity.TabIndex = 57
        Me.optGroup7_MaxEquity.TabStop = True
        Me.optGroup7_MaxEquity.Text = "Fixed %"
        Me.optGroup7_MaxEquity.UseVisualStyleBackColor = True
        '
        'txtGroup7_HedgeAllocation
        '
        Me.txtGroup7_HedgeAllocation.Location = New System.Drawing.Point(515, 51)
        Me.txtGroup7_HedgeAllocation.Name = "txtGroup7_HedgeAllocation"
        Me.txtGroup7_HedgeAllocation.Size = New System.Drawing.Size(56, 20)
        Me.txtGroup7_HedgeAllocation.TabIndex = 55
        '
        'txtGroup7_MaxBP
        '
        Me.txtGroup7_MaxBP.Location = New System.Drawing.Point(283, 51)
        Me.txtGroup7_MaxBP.Name = "txtGroup7_MaxBP"
        Me.txtGroup7_MaxBP.Size = New System.Drawing.Size(56, 20)
        Me.txtGroup7_MaxBP.TabIndex = 3
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(10, 24)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(56, 13)
        Me.Label15.TabIndex = 0
        Me.Label15.Text = "Approach:"
        '
        'TabPage8
        '
        Me.TabPage8.Controls.Add(Me.ctlThrottleSettingsGroup8)
        Me.TabPage8.Controls.Add(Me.fraGroup8)
        Me.TabPage8.Location = New System.Drawing.Point(4, 22)
        Me.TabPage8.Name = "TabPage8"
        Me.TabPage8.Size = New System.Drawing.Size(593, 462)
        Me.TabPage8.TabIndex = 7
        Me.TabPage8.Text = "Sector 8"
        Me.TabPage8.UseVisualStyleBackColor = True
        '
        'ctlThrottleSettingsGroup8
        '
        Me.ctlThrottleSettingsGroup8.Location = New System.Drawing.Point(6, 256)
        Me.ctlThrottleSettingsGroup8.Name = "ctlThrottleSettingsGroup8"
        Me.ctlThrottleSettingsGroup8.Size = New System.Drawing.Size(584, 193)
        Me.ctlThrottleSettingsGroup8.TabIndex = 7
        '
        'fraGroup8
        '
        Me.fraGroup8.Controls.Add(Me.cmdGroup8_Method)
        Me.fraGroup8.Controls.Add(Me.Label78)
        Me.fraGroup8.Controls.Add(Me.fraGroup8_StrongETFs)
        Me.fraGroup8.Controls.Add(Me.optGroup8_HedgeSector)
        Me.fraGroup8.Controls.Add(Me.optGroup8_MaxEquity)
        Me.fraGroup8.Controls.Add(Me.txtGroup8_HedgeAllocation)
        Me.fraGroup8.Controls.Add(Me.txtGroup8_MaxBP)
        Me.fraGroup8.Controls.Add(Me.Label17)
        Me.fraGroup8.Location = New System.Drawing.Point(8, 11)
        Me.fraGroup8.Name = "fraGroup8"
        Me.fraGroup8.Size = New System.Drawing.Size(582, 245)
        Me.fraGroup8.TabIndex = 6
        Me.fraGroup8.TabStop = False
        Me.fraGroup8.Text = "Symbol Selection"
        '
        'cmdGroup8_Method
        '
        Me.cmdGroup8_Method.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmdGroup8_Method.FormattingEnabled = True
        Me.cmdGroup8_Method.Items.AddRange(New Object() {"Top-Down", "Bottom-Up", "Symbol"})
        Me.cmdGroup8_Method.Location = New System.Drawing.Point(144, 19)
        Me.cmdGroup8_Method.Name = "cmdGroup8_Method"
        Me.cmdGroup8_Method.Size = New System.Drawing.Size(119, 21)
        Me.cmdGroup8_Method.TabIndex = 78
        '
        'Label78
        '
        Me.Label78.AutoSize = True
        Me.Label78.Location = New System.Drawing.Point(10, 55)
        Me.Label78.Name = "Label78"
        Me.Label78.Size = New System.Drawing.Size(148, 13)
        Me.Label78.TabIndex = 60
        Me.Label78.Text = "Max Allocation to This Sector:"
        '
        'fraGroup8_StrongETFs
        '
        Me.fraGroup8_StrongETFs.Controls.Add(Me.Label29)
        Me.fraGroup8_StrongETFs.Controls.Add(Me.Label30)
        Me.fraGroup8_StrongETFs.Controls.Add(Me.Panel3)
        Me.fraGroup8_StrongETFs.Controls.Add(Me.lblGroup8_MS_MaxETFs)
        Me.fraGroup8_StrongETFs.Controls.Add(Me.txtGroup8_MS_MaxETFs)
        Me.fraGroup8_StrongETFs.Controls.Add(Me.txtGroup8_MS_MultiETFs)
        Me.fraGroup8_StrongETFs.Controls.Add(Me.optGroup8_MS_MultiETFs)
        Me.fraGroup8_StrongETFs.Controls.Add(Me.txtGroup8_MS_MultiPairs)
        Me.fraGroup8_StrongETFs.Controls.Add(Me.optGroup8_MS_Simple)
        Me.fraGroup8_StrongETFs.Controls.Add(Me.optGroup8_MS_MultiPairs)
        Me.fraGroup8_StrongETFs.Controls.Add(Me.txtGroup8_MS_ETFSelector)
        Me.fraGroup8_StrongETFs.Controls.Add(Me.Label72)
        Me.fraGroup8_StrongETFs.Controls.Add(Me.Label73)
        Me.fraGroup8_StrongETFs.Location = New System.Drawing.Point(13, 82)
        Me.fraGroup8_StrongETFs.Name = "fraGroup8_StrongETFs"
        Me.fraGroup8_StrongETFs.Size = New System.Drawing.Size(567, 158)
        Me.fraGroup8_StrongETFs.TabIndex = 56
        Me.fraGroup8_StrongETFs.TabStop = False
        Me.fraGroup8_StrongETFs.Text = "Symbol Selection"
        '
        'Label29
        '
        Me.Label29.AutoSize = True
        Me.Label29.Location = New System.Drawing.Point(454, 79)
        Me.Label29.Name = "Label29"
        Me.Label29.Size = New System.Drawing.Size(79, 13)
        Me.Label29.TabIndex = 52
        Me.Label29.Text = "E.g.: A, B, C, D"
        '
        'Label30
        '
        Me.Label30.AutoSize = True
        Me.Label30.Location = New System.Drawing.Point(454, 52)
        Me.Label30.Name = "Label30"
        Me.Label30.Size = New System.Drawing.Size(94, 13)
        Me.Label30.TabIndex = 51
        Me.Label30.Text = "E.g.: A/B, C//D ..."
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.optGroup8_Descending)
        Me.Panel3.Controls.Add(Me.optGroup8_Ascending)
        Me.Panel3.Location = New System.Drawing.Point(303, 120)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(255, 32)
        Me.Panel3.TabIndex = 46
        '
        'optGroup8_Descending
        '
        Me.optGroup8_Descending.AutoSize = True
        Me.optGroup8_Descending.Checked = True
        Me.optGroup8_Descending.Location = New System.Drawing.Point(87, 7)
        Me.optGroup8_Descending.Name = "optGroup8_Descending"
        Me.optGroup8_Descending.Size = New System.Drawing.Size(82, 17)
        Me.optGroup8_Descending.TabIndex = 41
        Me.optGroup8_Descending.TabStop = True
        Me.optGroup8_Descending.Text = "Descending"
        Me.optGroup8_Descending.UseVisualStyleBackColor = True
        '
        'optGroup8_Ascending
        '
        Me.optGroup8_Ascending.AutoSize = True
        Me.optGroup8_Ascending.Location = New System.Drawing.Point(4, 7)
        Me.optGroup8_Ascending.Name = "optGroup8_Ascending"
        Me.optGroup8_Ascending.Size = New System.Drawing.Size(75, 17)
        Me.optGroup8_Ascending.TabIndex = 40
        Me.optGroup8_Ascending.Text = "Ascending"
        Me.optGroup8_Ascending.UseVisualStyleBackColor = True
        '
        'lblGroup8_MS_MaxETFs
        '
        Me.lblGroup8_MS_MaxETFs.AutoSize = True
        Me.lblGroup8_MS_MaxETFs.Location = New System.Drawing.Point(97, 99)
        Me.lblGroup8_MS_MaxETFs.Name = "lblGroup8_MS_MaxETFs"
        Me.lblGroup8_MS_MaxETFs.Size = New System.Drawing.Size(117, 13)
        Me.lblGroup8_MS_MaxETFs.TabIndex = 32
        Me.lblGroup8_MS_MaxETFs.Text = "Max Symbols Selected:"
        '
        'txtGroup8_MS_MaxETFs
        '
        Me.txtGroup8_MS_MaxETFs.Location = New System.Drawing.Point(218, 97)
        Me.txtGroup8_MS_MaxETFs.Name = "txtGroup8_MS_MaxETFs"
        Me.txtGroup8_MS_MaxETFs.Size = New System.Drawing.Size(59, 20)
        Me.txtGroup8_MS_MaxETFs.TabIndex = 31
        Me.txtGroup8_MS_MaxETFs.Text = "1"
        '
        'txtGroup8_MS_MultiETFs
        '
        Me.txtGroup8_MS_MultiETFs.Location = New System.Drawing.Point(218, 71)
        Me.txtGroup8_MS_MultiETFs.Name = "txtGroup8_MS_MultiETFs"
        Me.txtGroup8_MS_MultiETFs.Size = New System.Drawing.Size(185, 20)
        Me.txtGroup8_MS_MultiETFs.TabIndex = 30
        '
        'optGroup8_MS_MultiETFs
        '
        Me.optGroup8_MS_MultiETFs.AutoSize = True
        Me.optGroup8_MS_MultiETFs.Location = New System.Drawing.Point(82, 73)
        Me.optGroup8_MS_MultiETFs.Name = "optGroup8_MS_MultiETFs"
        Me.optGroup8_MS_MultiETFs.Size = New System.Drawing.Size(78, 17)
        Me.optGroup8_MS_MultiETFs.TabIndex = 29
        Me.optGroup8_MS_MultiETFs.Text = "Multi ETFs:"
        Me.optGroup8_MS_MultiETFs.UseVisualStyleBackColor = True
        '
        'txtGroup8_MS_MultiPairs
        '
        Me.txtGroup8_MS_MultiPairs.Location = New System.Drawing.Point(218, 45)
        Me.txtGroup8_MS_MultiPairs.Name = "txtGroup8_MS_MultiPairs"
        Me.txtGroup8_MS_MultiPairs.Size = New System.Drawing.Size(185, 20)
        Me.txtGroup8_MS_MultiPairs.TabIndex = 28
        '
        'optGroup8_MS_Simple
        '
        Me.optGroup8_MS_Simple.AutoSize = True
        Me.optGroup8_MS_Simple.Checked = True
        Me.optGroup8_MS_Simple.Location = New System.Drawing.Point(82, 22)
        Me.optGroup8_MS_Simple.Name = "optGroup8_MS_Simple"
        Me.optGroup8_MS_Simple.Size = New System.Drawing.Size(59, 17)
        Me.optGroup8_MS_Simple.TabIndex = 27
        Me.optGroup8_MS_Simple.TabStop = True
        Me.optGroup8_MS_Simple.Text = "Simple:"
        Me.optGroup8_MS_Simple.UseVisualStyleBackColor = True
        '
        'optGroup8_MS_MultiPairs
        '
        Me.optGroup8_MS_MultiPairs.AutoSize = True
        Me.optGroup8_MS_MultiPairs.Location = New System.Drawing.Point(82, 47)
        Me.optGroup8_MS_MultiPairs.Name = "optGroup8_MS_MultiPairs"
        Me.optGroup8_MS_MultiPairs.Size = New System.Drawing.Size(76, 17)
        Me.optGroup8_MS_MultiPairs.TabIndex = 26
        Me.optGroup8_MS_MultiPairs.Text = "Multi Pairs:"
        Me.optGroup8_MS_MultiPairs.UseVisualStyleBackColor = True
        '
        'txtGroup8_MS_ETFSelector
        '
        Me.txtGroup8_MS_ETFSelector.Location = New System.Drawing.Point(86, 125)
        Me.txtGroup8_MS_ETFSelector.Name = "txtGroup8_MS_ETFSelector"
        Me.txtGroup8_MS_ETFSelector.Size = New System.Drawing.Size(177, 20)
        Me.txtGroup8_MS_ETFSelector.TabIndex = 23
        '
        'Label72
        '
        Me.Label72.AutoSize = True
        Me.Label72.Location = New System.Drawing.Point(10, 128)
        Me.Label72.Name = "Label72"
        Me.Label72.Size = New System.Drawing.Size(51, 13)
        Me.Label72.TabIndex = 22
        Me.Label72.Text = "Indicator:"
        '
        'Label73
        '
        Me.Label73.AutoSize = True
        Me.Label73.Location = New System.Drawing.Point(6, 22)
        Me.Label73.Name = "Label73"
        Me.Label73.Size = New System.Drawing.Size(52, 13)
        Me.Label73.TabIndex = 19
        Me.Label73.Text = "Universe:"
        '
        'optGroup8_HedgeSector
        '
        Me.optGroup8_HedgeSector.AutoSize = True
        Me.optGroup8_HedgeSector.Location = New System.Drawing.Point(406, 53)
        Me.optGroup8_HedgeSector.Name = "optGroup8_HedgeSector"
        Me.optGroup8_HedgeSector.Size = New System.Drawing.Size(91, 17)
        Me.optGroup8_HedgeSector.TabIndex = 58
        Me.optGroup8_HedgeSector.Text = "% of Available"
        Me.optGroup8_HedgeSector.UseVisualStyleBackColor = True
        '
        'optGroup8_MaxEquity
        '
        Me.optGroup8_MaxEquity.AutoSize = True
        Me.optGroup8_MaxEquity.Checked = True
        Me.optGroup8_MaxEquity.Location = New System.Drawing.Point(167, 53)
        Me.optGroup8_MaxEquity.Name = "optGroup8_MaxEquity"
        Me.optGroup8_MaxEquity.Size = New System.Drawing.Size(61, 17)
        Me.optGroup8_MaxEquity.TabIndex = 57
        Me.optGroup8_MaxEquity.TabStop = True
        Me.optGroup8_MaxEquity.Text = "Fixed %"
        Me.optGroup8_MaxEquity.UseVisualStyleBackColor = True
        '
        'txtGroup8_HedgeAllocation
        '
        Me.txtGroup8_HedgeAllocation.Location = New System.Drawing.Point(515, 51)
        Me.txtGroup8_HedgeAllocation.Name = "txtGroup8_HedgeAllocation"
        Me.txtGroup8_HedgeAllocation.Size = New System.Drawing.Size(56, 20)
        Me.txtGroup8_HedgeAllocation.TabIndex = 55
        '
        'txtGroup8_MaxBP
        '
        Me.txtGroup8_MaxBP.Location = New System.Drawing.Point(283, 51)
        Me.txtGroup8_MaxBP.Name = "txtGroup8_MaxBP"
        Me.txtGroup8_MaxBP.Size = New System.Drawing.Size(56, 20)
        Me.txtGroup8_MaxBP.TabIndex = 3
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(10, 24)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(56, 13)
        Me.Label17.TabIndex = 0
        Me.Label17.Text = "Approach:"
        '
        'TabPage9
        '
        Me.TabPage9.Controls.Add(Me.ctlThrottleSettingsGroup9)
        Me.TabPage9.Controls.Add(Me.fraGroup9)
        Me.TabPage9.Location = New System.Drawing.Point(4, 22)
        Me.TabPage9.Name = "TabPage9"
        Me.TabPage9.Size = New System.Drawing.Size(593, 462)
        Me.TabPage9.TabIndex = 8
        Me.TabPage9.Text = "Sector 9"
        Me.TabPage9.UseVisualStyleBackColor = True
        '
        'ctlThrottleSettingsGroup9
        '
        Me.ctlThrottleSettingsGroup9.Location = New System.Drawing.Point(6, 256)
        Me.ctlThrottleSettingsGroup9.Name = "ctlThrottleSettingsGroup9"
        Me.ctlThrottleSettingsGroup9.Size = New System.Drawing.Size(584, 193)
        Me.ctlThrottleSettingsGroup9.TabIndex = 7
        '
        'fraGroup9
        '
        Me.fraGroup9.Controls.Add(Me.cmdGroup9_Method)
        Me.fraGroup9.Controls.Add(Me.Label85)
        Me.fraGroup9.Controls.Add(Me.fraGroup9_StrongETFs)
        Me.fraGroup9.Controls.Add(Me.optGroup9_HedgeSector)
        Me.fraGroup9.Controls.Add(Me.optGroup9_MaxEquity)
        Me.fraGroup9.Controls.Add(Me.txtGroup9_HedgeAllocation)
        Me.fraGroup9.Controls.Add(Me.txtGroup9_MaxBP)
        Me.fraGroup9.Controls.Add(Me.Label19)
        Me.fraGroup9.Location = New System.Drawing.Point(8, 11)
        Me.fraGroup9.Name = "fraGroup9"
        Me.fraGroup9.Size = New System.Drawing.Size(582, 247)
        Me.fraGroup9.TabIndex = 6
        Me.fraGroup9.TabStop = False
        Me.fraGroup9.Text = "Symbol Selection"
        '
        'cmdGroup9_Method
        '
        Me.cmdGroup9_Method.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmdGroup9_Method.FormattingEnabled = True
        Me.cmdGroup9_Method.Items.AddRange(New Object() {"Top-Down", "Bottom-Up", "Symbol"})
        Me.cmdGroup9_Method.Location = New System.Drawing.Point(144, 19)
        Me.cmdGroup9_Method.Name = "cmdGroup9_Method"
        Me.cmdGroup9_Method.Size = New System.Drawing.Size(119, 21)
        Me.cmdGroup9_Method.TabIndex = 78
        '
        'Label85
        '
        Me.Label85.AutoSize = True
        Me.Label85.Location = New System.Drawing.Point(10, 55)
        Me.Label85.Name = "Label85"
        Me.Label85.Size = New System.Drawing.Size(148, 13)
        Me.Label85.TabIndex = 60
        Me.Label85.Text = "Max Allocation to This Sector:"
        '
        'fraGroup9_StrongETFs
        '
        Me.fraGroup9_StrongETFs.Controls.Add(Me.Label33)
        Me.fraGroup9_StrongETFs.Controls.Add(Me.Label34)
        Me.fraGroup9_StrongETFs.Controls.Add(Me.Panel2)
        Me.fraGroup9_StrongETFs.Controls.Add(Me.lblGroup9_MS_MaxETFs)
        Me.fraGroup9_StrongETFs.Controls.Add(Me.txtGroup9_MS_MaxETFs)
        Me.fraGroup9_StrongETFs.Controls.Add(Me.txtGroup9_MS_MultiETFs)
        Me.fraGroup9_StrongETFs.Controls.Add(Me.optGroup9_MS_MultiETFs)
        Me.fraGroup9_StrongETFs.Controls.Add(Me.txtGroup9_MS_MultiPairs)
        Me.fraGroup9_StrongETFs.Controls.Add(Me.optGroup9_MS_Simple)
        Me.fraGroup9_StrongETFs.Controls.Add(Me.optGroup9_MS_MultiPairs)
        Me.fraGroup9_StrongETFs.Controls.Add(Me.txtGroup9_MS_ETFSelector)
        Me.fraGroup9_StrongETFs.Controls.Add(Me.Label79)
        Me.fraGroup9_StrongETFs.Controls.Add(Me.Label80)
        Me.fraGroup9_StrongETFs.Location = New System.Drawing.Point(13, 82)
        Me.fraGroup9_StrongETFs.Name = "fraGroup9_StrongETFs"
        Me.fraGroup9_StrongETFs.Size = New System.Drawing.Size(567, 158)
        Me.fraGroup9_StrongETFs.TabIndex = 56
        Me.fraGroup9_StrongETFs.TabStop = False
        Me.fraGroup9_StrongETFs.Text = "Symbol Selection"
        '
        'Label33
        '
        Me.Label33.AutoSize = True
        Me.Label33.Location = New System.Drawing.Point(454, 79)
        Me.Label33.Name = "Label33"
        Me.Label33.Size = New System.Drawing.Size(79, 13)
        Me.Label33.TabIndex = 52
        Me.Label33.Text = "E.g.: A, B, C, D"
        '
        'Label34
        '
        Me.Label34.AutoSize = True
        Me.Label34.Location = New System.Drawing.Point(454, 52)
        Me.Label34.Name = "Label34"
        Me.Label34.Size = New System.Drawing.Size(94, 13)
        Me.Label34.TabIndex = 51
        Me.Label34.Text = "E.g.: A/B, C//D ..."
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.optGroup9_Descending)
        Me.Panel2.Controls.Add(Me.optGroup9_Ascending)
        Me.Panel2.Location = New System.Drawing.Point(303, 120)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(255, 32)
        Me.Panel2.TabIndex = 46
        '
        'optGroup9_Descending
        '
        Me.optGroup9_Descending.AutoSize = True
        Me.optGroup9_Descending.Checked = True
        Me.optGroup9_Descending.Location = New System.Drawing.Point(87, 7)
        Me.optGroup9_Descending.Name = "optGroup9_Descending"
        Me.optGroup9_Descending.Size = New System.Drawing.Size(82, 17)
        Me.optGroup9_Descending.TabIndex = 41
        Me.optGroup9_Descending.TabStop = True
        Me.optGroup9_Descending.Text = "Descending"
        Me.optGroup9_Descending.UseVisualStyleBackColor = True
        '
        'optGroup9_Ascending
        '
        Me.optGroup9_Ascending.AutoSize = True
        Me.optGroup9_Ascending.Location = New System.Drawing.Point(4, 7)
        Me.optGroup9_Ascending.Name = "optGroup9_Ascending"
        Me.optGroup9_Ascending.Size = New System.Drawing.Size(75, 17)
        Me.optGroup9_Ascending.TabIndex = 40
        Me.optGroup9_Ascending.Text = "Ascending"
        Me.optGroup9_Ascending.UseVisualStyleBackColor = True
        '
        'lblGroup9_MS_MaxETFs
        '
        Me.lblGroup9_MS_MaxETFs.AutoSize = True
        Me.lblGroup9_MS_MaxETFs.Location = New System.Drawing.Point(97, 99)
        Me.lblGroup9_MS_MaxETFs.Name = "lblGroup9_MS_MaxETFs"
        Me.lblGroup9_MS_MaxETFs.Size = New System.Drawing.Size(117, 13)
        Me.lblGroup9_MS_MaxETFs.TabIndex = 32
        Me.lblGroup9_MS_MaxETFs.Text = "Max Symbols Selected:"
        '
        'txtGroup9_MS_MaxETFs
        '
        Me.txtGroup9_MS_MaxETFs.Location = New System.Drawing.Point(218, 97)
        Me.txtGroup9_MS_MaxETFs.Name = "txtGroup9_MS_MaxETFs"
        Me.txtGroup9_MS_MaxETFs.Size = New System.Drawing.Size(59, 20)
        Me.txtGroup9_MS_MaxETFs.TabIndex = 31
        Me.txtGroup9_MS_MaxETFs.Text = "1"
        '
        'txtGroup9_MS_MultiETFs
        '
        Me.txtGroup9_MS_MultiETFs.Location = New System.Drawing.Point(218, 71)
        Me.txtGroup9_MS_MultiETFs.Name = "txtGroup9_MS_MultiETFs"
        Me.txtGroup9_MS_MultiETFs.Size = New System.Drawing.Size(185, 20)
        Me.txtGroup9_MS_MultiETFs.TabIndex = 30
        '
        'optGroup9_MS_MultiETFs
        '
        Me.optGroup9_MS_MultiETFs.AutoSize = True
        Me.optGroup9_MS_MultiETFs.Location = New System.Drawing.Point(82, 73)
        Me.optGroup9_MS_MultiETFs.Name = "optGroup9_MS_MultiETFs"
        Me.optGroup9_MS_MultiETFs.Size = New System.Drawing.Size(78, 17)
        Me.optGroup9_MS_MultiETFs.TabIndex = 29
        Me.optGroup9_MS_MultiETFs.Text = "Multi ETFs:"
        Me.optGroup9_MS_MultiETFs.UseVisualStyleBackColor = True
        '
        'txtGroup9_MS_MultiPairs
        '
        Me.txtGroup9_MS_MultiPairs.Location = New System.Drawing.Point(218, 45)
        Me.txtGroup9_MS_MultiPairs.Name = "txtGroup9_MS_MultiPairs"
        Me.txtGroup9_MS_MultiPairs.Size = New System.Drawing.Size(185, 20)
        Me.txtGroup9_MS_MultiPairs.TabIndex = 28
        '
        'optGroup9_MS_Simple
        '
        Me.optGroup9_MS_Simple.AutoSize = True
        Me.optGroup9_MS_Simple.Checked = True
        Me.optGroup9_MS_Simple.Location = New System.Drawing.Point(82, 22)
        Me.optGroup9_MS_Simple.Name = "optGroup9_MS_Simple"
        Me.optGroup9_MS_Simple.Size = New System.Drawing.Size(59, 17)
        Me.optGroup9_MS_Simple.TabIndex = 27
        Me.optGroup9_MS_Simple.TabStop = True
        Me.optGroup9_MS_Simple.Text = "Simple:"
        Me.optGroup9_MS_Simple.UseVisualStyleBackColor = True
        '
        'optGroup9_MS_MultiPairs
        '
        Me.optGroup9_MS_MultiPairs.AutoSize = True
        Me.optGroup9_MS_MultiPairs.Location = New System.Drawing.Point(82, 47)
        Me.optGroup9_MS_MultiPairs.Name = "optGroup9_MS_MultiPairs"
        Me.optGroup9_MS_MultiPairs.Size = New System.Drawing.Size(76, 17)
        Me.optGroup9_MS_MultiPairs.TabIndex = 26
        Me.optGroup9_MS_MultiPairs.Text = "Multi Pairs:"
        Me.optGroup9_MS_MultiPairs.UseVisualStyleBackColor = True
        '
        'txtGroup9_MS_ETFSelector
        '
        Me.txtGroup9_MS_ETFSelector.Location = New System.Drawing.Point(86, 125)
        Me.txtGroup9_MS_ETFSelector.Name = "txtGroup9_MS_ETFSelector"
        Me.txtGroup9_MS_ETFSelector.Size = New System.Drawing.Size(177, 20)
        Me.txtGroup9_MS_ETFSelector.TabIndex = 23
        '
        'Label79
        '
        Me.Label79.AutoSize = True
        Me.Label79.Location = New System.Drawing.Point(10, 128)
        Me.Label79.Name = "Label79"
        Me.Label79.Size = New System.Drawing.Size(51, 13)
        Me.Label79.TabIndex = 22
        Me.Label79.Text = "Indicator:"
        '
        'Label80
        '
        Me.Label80.AutoSize = True
        Me.Label80.Location = New System.Drawing.Point(6, 22)
        Me.Label80.Name = "Label80"
        Me.Label80.Size = New System.Drawing.Size(52, 13)
        Me.Label80.TabIndex = 19
        Me.Label80.Text = "Universe:"
        '
        'optGroup9_HedgeSector
        '
        Me.optGroup9_HedgeSector.AutoSize = True
        Me.optGroup9_HedgeSector.Location = New System.Drawing.Point(406, 53)
        Me.optGroup9_HedgeSector.Name = "optGroup9_HedgeSector"
        Me.optGroup9_HedgeSector.Size = New System.Drawing.Size(91, 17)
        Me.optGroup9_HedgeSector.TabIndex = 58
        Me.optGroup9_HedgeSector.Text = "% of Available"
        Me.optGroup9_HedgeSector.UseVisualStyleBackColor = True
        '
        'optGroup9_MaxEquity
        '
        Me.optGroup9_MaxEquity.AutoSize = True
        Me.optGroup9_MaxEquity.Checked = True
        Me.optGroup9_MaxEquity.Location = New System.Drawing.Point(167, 53)
        Me.optGroup9_MaxEquity.Name = "optGroup9_MaxEquity"
        Me.optGroup9_MaxEquity.Size = New System.Drawing.Size(61, 17)
        Me.optGroup9_MaxEquity.TabIndex = 57
        Me.optGroup9_MaxEquity.TabStop = True
        Me.optGroup9_MaxEquity.Text = "Fixed %"
        Me.optGroup9_MaxEquity.UseVisualStyleBackColor = True
        '
        'txtGroup9_HedgeAllocation
        '
        Me.txtGroup9_HedgeAllocation.Location = New System.Drawing.Point(515, 51)
        Me.txtGroup9_HedgeAllocation.Name = "txtGroup9_HedgeAllocation"
        Me.txtGroup9_HedgeAllocation.Size = New System.Drawing.Size(56, 20)
        Me.txtGroup9_HedgeAllocation.TabIndex = 55
        '
        'txtGroup9_MaxBP
        '
        Me.txtGroup9_MaxBP.Location = New System.Drawing.Point(283, 51)
        Me.txtGroup9_MaxBP.Name = "txtGroup9_MaxBP"
        Me.txtGroup9_MaxBP.Size = New System.Drawing.Size(56, 20)
        Me.txtGroup9_MaxBP.TabIndex = 3
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Location = New System.Drawing.Point(10, 24)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(56, 13)
        Me.Label19.TabIndex = 0
        Me.Label19.Text = "Approach:"
        '
        'TabPage10
        '
        Me.TabPage10.Controls.Add(Me.ctlThrottleSettingsGroup10)
        Me.TabPage10.Controls.Add(Me.fraGroup10)
        Me.TabPage10.Location = New System.Drawing.Point(4, 22)
        Me.TabPage10.Name = "TabPage10"
        Me.TabPage10.Size = New System.Drawing.Size(593, 462)
        Me.TabPage10.TabIndex = 9
        Me.TabPage10.Text = "Sector 10"
        Me.TabPage10.UseVisualStyleBackColor = True
        '
        'ctlThrottleSettingsGroup10
        '
        Me.ctlThrottleSettingsGroup10.Location = New System.Drawing.Point(6, 256)
        Me.ctlThrottleSettingsGroup10.Name = "ctlThrottleSettingsGroup10"
        Me.ctlThrottleSettingsGroup10.Size = New System.Drawing.Size(584, 193)
        Me.ctlThrottleSettingsGroup10.TabIndex = 7
        '
        'fraGroup10
        '
        Me.fraGroup10.Controls.Add(Me.cmdGroup10_Method)
        Me.fraGroup10.Controls.Add(Me.Label92)
        Me.fraGroup10.Controls.Add(Me.fraGroup10_StrongETFs)
        Me.fraGroup10.Controls.Add(Me.optGroup10_HedgeSector)
        Me.fraGroup10.Controls.Add(Me.optGroup10_MaxEquity)
        Me.fraGroup10.Controls.Add(Me.txtGroup10_HedgeAllocation)
        Me.fraGroup10.Controls.Add(Me.txtGroup10_MaxBP)
        Me.fraGroup10.Controls.Add(Me.Label21)
        Me.fraGroup10.Location = New System.Drawing.Point(8, 11)
        Me.fraGroup10.Name = "fraGroup10"
        Me.fraGroup10.Size = New System.Drawing.Size(582, 248)
        Me.fraGroup10.TabIndex = 6
        Me.fraGroup10.TabStop = False
        Me.fraGroup10.Text = "Symbol Selection"
        '
        'cmdGroup10_Method
        '
        Me.cmdGroup10_Method.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmdGroup10_Method.FormattingEnabled = True
        Me.cmdGroup10_Method.Items.AddRange(New Object() {"Top-Down", "Bottom-Up", "Symbol"})
        Me.cmdGroup10_Method.Location = New System.Drawing.Point(144, 19)
        Me.cmdGroup10_Method.Name = "cmdGroup10_Method"
        Me.cmdGroup10_Method.Size = New System.Drawing.Size(119, 21)
        Me.cmdGroup10_Method.TabIndex = 78
        '
        'Label92
        '
        Me.Label92.AutoSize = True
        Me.Label92.Location = New System.Drawing.Point(10, 55)
        Me.Label92.Name = "Label92"
        Me.Label92.Size = New System.Drawing.Size(148, 13)
        Me.Label92.TabIndex = 60
        Me.Label92.Text = "Max Allocation to This Sector:"
        '
        'fraGroup10_StrongETFs
        '
        Me.fraGroup10_StrongETFs.Controls.Add(Me.Label35)
        Me.fraGroup10_StrongETFs.Controls.Add(Me.Label39)
        Me.fraGroup10_StrongETFs.Controls.Add(Me.Panel1)
        Me.fraGroup10_StrongETFs.Controls.Add(Me.lblGroup10_MS_MaxETFs)
        Me.fraGroup10_StrongETFs.Controls.Add(Me.txtGroup10_MS_MaxETFs)
        Me.fraGroup10_StrongETFs.Controls.Add(Me.txtGroup10_MS_MultiETFs)
        Me.fraGroup10_StrongETFs.Controls.Add(Me.optGroup10_MS_MultiETFs)
        Me.fraGroup10_StrongETFs.Controls.Add(Me.txtGroup10_MS_MultiPairs)
        Me.fraGroup10_StrongETFs.Controls.Add(Me.optGroup10_MS_Simple)
        Me.fraGroup10_StrongETFs.Controls.Add(Me.optGroup10_MS_MultiPairs)
        Me.fraGroup10_StrongETFs.Controls.Add(Me.txtGroup10_MS_ETFSelector)
        Me.fraGroup10_StrongETFs.Controls.Add(Me.Label86)
        Me.fraGroup10_StrongETFs.Controls.Add(Me.Label87)
        Me.fraGroup10_StrongETFs.Location = New System.Drawing.Point(13, 82)
        Me.fraGroup10_StrongETFs.Name = "fraGroup10_StrongETFs"
        Me.fraGroup10_StrongETFs.Size = New System.Drawing.Size(567, 158)
        Me.fraGroup10_StrongETFs.TabIndex = 56
        Me.fraGroup10_StrongETFs.TabStop = False
        Me.fraGroup10_StrongETFs.Text = "Symbol Selection"
        '
        'Label35
        '
        Me.Label35.AutoSize = True
        Me.Label35.Location = New System.Drawing.Point(454, 79)
        Me.Label35.Name = "Label35"
        Me.Label35.Size = New System.Drawing.Size(79, 13)
        Me.Label35.TabIndex = 52
        Me.Label35.Text = "E.g.: A, B, C, D"
        '
        'Label39
        '
        Me.Label39.AutoSize = True
        Me.Label39.Location = New System.Drawing.Point(454, 52)
        Me.Label39.Name = "Label39"
        Me.Label39.Size = New System.Drawing.Size(94, 13)
        Me.Label39.TabIndex = 51
        Me.Label39.Text = "E.g.: A/B, C//D ..."
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.optGroup10_Descending)
        Me.Panel1.Controls.Add(Me.optGroup10_Ascending)
        Me.Panel1.Location = New System.Drawing.Point(303, 120)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(255, 32)
        Me.Panel1.TabIndex = 46
        '
        'optGroup10_Descending
        '
        Me.optGroup10_Descending.AutoSize = True
        Me.optGroup10_Descending.Checked = True
        Me.optGroup10_Descending.Location = New System.Drawing.Point(87, 7)
        Me.optGroup10_Descending.Name = "optGroup10_Descending"
        Me.optGroup10_Descending.Size = New System.Drawing.Size(82, 17)
        Me.optGroup10_Descending.TabIndex = 41
        Me.optGroup10_Descending.TabStop = True
        Me.optGroup10_Descending.Text = "Descending"
        Me.optGroup10_Descending.UseVisualStyleBackColor = True
        '
        'optGroup10_Ascending
        '
        Me.optGroup10_Ascending.AutoSize = True
        Me.optGroup10_Ascending.Location = New System.Drawing.Point(4, 7)
        Me.optGroup10_Ascending.Name = "optGroup10_Ascending"
        Me.optGroup10_Ascending.Size = New System.Drawing.Size(75, 17)
        Me.optGroup10_Ascending.TabIndex = 40
        Me.optGroup10_Ascending.Text = "Ascending"
        Me.optGroup10_Ascending.UseVisualStyleBackColor = True
        '
        'lblGroup10_MS_MaxETFs
        '
        Me.lblGroup10_MS_MaxETFs.AutoSize = True
        Me.lblGroup10_MS_MaxETFs.Location = New System.Drawing.Point(97, 99)
        Me.lblGroup10_MS_MaxETFs.Name = "lblGroup10_MS_MaxETFs"
        Me.lblGroup10_MS_MaxETFs.Size = New System.Drawing.Size(117, 13)
        Me.lblGroup10_MS_MaxETFs.TabIndex = 32
        Me.lblGroup10_MS_MaxETFs.Text = "Max Symbols Selected:"
        '
        'txtGroup10_MS_MaxETFs
        '
        Me.txtGroup10_MS_MaxETFs.Location = New System.Drawing.Point(218, 97)
        Me.txtGroup10_MS_MaxETFs.Name = "txtGroup10_MS_MaxETFs"
        Me.txtGroup10_MS_MaxETFs.Size = New System.Drawing.Size(59, 20)
        Me.txtGroup10_MS_MaxETFs.TabIndex = 31
        Me.txtGroup10_MS_MaxETFs.Text = "1"
        '
        'txtGroup10_MS_MultiETFs
        '
        Me.txtGroup10_MS_MultiETFs.Location = New System.Drawing.Point(218, 71)
        Me.txtGroup10_MS_MultiETFs.Name = "txtGroup10_MS_MultiETFs"
        Me.txtGroup10_MS_MultiETFs.Size = New System.Drawing.Size(185, 20)
        Me.txtGroup10_MS_MultiETFs.TabIndex = 30
        '
        'optGroup10_MS_MultiETFs
        '
        Me.optGroup10_MS_MultiETFs.AutoSize = True
        Me.optGroup10_MS_MultiETFs.Location = New System.Drawing.Point(82, 73)
        Me.optGroup10_MS_MultiETFs.Name = "optGroup10_MS_MultiETFs"
        Me.optGroup10_MS_MultiETFs.Size = New System.Drawing.Size(78, 17)
        Me.optGroup10_MS_MultiETFs.TabIndex = 29
        Me.optGroup10_MS_MultiETFs.Text = "Multi ETFs:"
        Me.optGroup10_MS_MultiETFs.UseVisualStyleBackColor = True
        '
        'txtGroup10_MS_MultiPairs
        '
        Me.txtGroup10_MS_MultiPairs.Location = New System.Drawing.Point(218, 45)
        Me.txtGroup10_MS_MultiPairs.Name = "txtGroup10_MS_MultiPairs"
        Me.txtGroup10_MS_MultiPairs.Size = New System.Drawing.Size(185, 20)
        Me.txtGroup10_MS_MultiPairs.TabIndex = 28
        '
        'optGroup10_MS_Simple
        '
        Me.optGroup10_MS_Simple.AutoSize = True
        Me.optGroup10_MS_Simple.Checked = True
        Me.optGroup10_MS_Simple.Location = New System.Drawing.Point(82, 22)
        Me.optGroup10_MS_Simple.Name = "optGroup10_MS_Simple"
        Me.optGroup10_MS_Simple.Size = New System.Drawing.Size(59, 17)
        Me.optGroup10_MS_Simple.TabIndex = 27
        Me.optGroup10_MS_Simple.TabStop = True
        Me.optGroup10_MS_Simple.Text = "Simple:"
        Me.optGroup10_MS_Simple.UseVisualStyleBackColor = True
        '
        'optGroup10_MS_MultiPairs
        '
        Me.optGroup10_MS_MultiPairs.AutoSize = True
        Me.optGroup10_MS_MultiPairs.Location = New System.Drawing.Point(82, 47)
        Me.optGroup10_MS_MultiPairs.Name = "optGroup10_MS_MultiPairs"
        Me.optGroup10_MS_MultiPairs.Size = New System.Drawing.Size(76, 17)
        Me.optGroup10_MS_MultiPairs.TabIndex = 26
        Me.optGroup10_MS_MultiPairs.Text = "Multi Pairs:"
        Me.optGroup10_MS_MultiPairs.UseVisualStyleBackColor = True
        '
        'txtGroup10_MS_ETFSelector
        '
        Me.txtGroup10_MS_ETFSelector.Location = New System.Drawing.Point(86, 125)
        Me.txtGroup10_MS_ETFSelector.Name = "txtGroup10_MS_ETFSelector"
        Me.txtGroup10_MS_ETFSelector.Size = New System.Drawing.Size(177, 20)
        Me.txtGroup10_MS_ETFSelector.TabIndex = 23
        '
        'Label86
        '
        Me.Label86.AutoSize = True
        Me.Label86.Location = New System.Drawing.Point(10, 128)
        Me.Label86.Name = "Label86"
        Me.Label86.Size = New System.Drawing.Size(51, 13)
        Me.Label86.TabIndex = 22
        Me.Label86.Text = "Indicator:" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'Label87
        '
        Me.Label87.AutoSize = True
        Me.Label87.Location = New System.Drawing.Point(6, 22)
        Me.Label87.Name = "Label87"
        Me.Label87.Size = New System.Drawing.Size(52, 13)
        Me.Label87.TabIndex = 19
        Me.Label87.Text = "Universe:"
        '
        'optGroup10_HedgeSector
        '
        Me.optGroup10_HedgeSector.AutoSize = True
        Me.optGroup10_HedgeSector.Location = New System.Drawing.Point(406, 53)
        Me.optGroup10_HedgeSector.Name = "optGroup10_HedgeSector"
        Me.optGroup10_HedgeSector.Size = New System.Drawing.Size(91, 17)
        Me.optGroup10_HedgeSector.TabIndex = 58
        Me.optGroup10_HedgeSector.Text = "% of Available"
        Me.optGroup10_HedgeSector.UseVisualStyleBackColor = True
        '
        'optGroup10_MaxEquity
        '
        Me.optGroup10_MaxEquity.AutoSize = True
        Me.optGroup10_MaxEquity.Checked = True
        Me.optGroup10_MaxEquity.Location = New System.Drawing.Point(167, 53)
        Me.optGroup10_MaxEquity.Name = "optGroup10_MaxEquity"
        Me.optGroup10_MaxEquity.Size = New System.Drawing.Size(61, 17)
        Me.optGroup10_MaxEquity.TabIndex = 57
        Me.optGroup10_MaxEquity.TabStop = True
        Me.optGroup10_MaxEquity.Text = "Fixed %"
        Me.optGroup10_MaxEquity.UseVisualStyleBackColor = True
        '
        'txtGroup10_HedgeAllocation
        '
        Me.txtGroup10_HedgeAllocation.Location = New System.Drawing.Point(515, 51)
        Me.txtGroup10_HedgeAllocation.Name = "txtGroup10_HedgeAllocation"
        Me.txtGroup10_HedgeAllocation.Size = New System.Drawing.Size(56, 20)
        Me.txtGroup10_HedgeAllocation.TabIndex = 55
        '
        'txtGroup10_MaxBP
        '
        Me.txtGroup10_MaxBP.Location = New System.Drawing.Point(283, 51)
        Me.txtGroup10_MaxBP.Name = "txtGroup10_MaxBP"
        Me.txtGroup10_MaxBP.Size = New System.Drawing.Size(56, 20)
        Me.txtGroup10_MaxBP.TabIndex = 3
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Location = New System.Drawing.Point(10, 24)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(56, 13)
        Me.Label21.TabIndex = 0
        Me.Label21.Text = "Approach:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 21)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(39, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Group:"
        '
        'frmSectorSelector
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(909, 684)
        Me.Controls.Add(Me.tabControl)
        Me.Name = "frmSectorSelector"
        Me.Text = "Sector Selector"
        Me.Controls.SetChildIndex(Me.ctlThrottleSettings1, 0)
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
        Me.Controls.SetChildIndex(Me.cmdClose, 0)
        Me.Controls.SetChildIndex(Me.lblWarnings, 0)
        Me.Controls.SetChildIndex(Me.cmdSave, 0)
        Me.Controls.SetChildIndex(Me.cmbName, 0)
        Me.Controls.SetChildIndex(Me.cmdSaveAs, 0)
        Me.Controls.SetChildIndex(Me.tabControl, 0)
        Me.pnlTradeControls.ResumeLayout(False)
        Me.pnlTradeControls.PerformLayout()
        Me.tabControl.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.fraGroup1.ResumeLayout(False)
        Me.fraGroup1.PerformLayout()
        Me.fraGroup1_StrongETFs.ResumeLayout(False)
        Me.fraGroup1_StrongETFs.PerformLayout()
        Me.Panel10.ResumeLayout(False)
        Me.Panel10.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.fraGroup2.ResumeLayout(False)
        Me.fraGroup2.PerformLayout()
        Me.fraGroup2_StrongETFs.ResumeLayout(False)
        Me.fraGroup2_StrongETFs.PerformLayout()
        Me.Panel9.ResumeLayout(False)
        Me.Panel9.PerformLayout()
        Me.TabPage3.ResumeLayout(False)
        Me.fraGroup3.ResumeLayout(False)
        Me.fraGroup3.PerformLayout()
        Me.fraGroup3_StrongETFs.ResumeLayout(False)
        Me.fraGroup3_StrongETFs.PerformLayout()
        Me.Panel8.ResumeLayout(False)
        Me.Panel8.PerformLayout()
        Me.TabPage4.ResumeLayout(False)
        Me.fraGroup4.ResumeLayout(False)
        Me.fraGroup4.PerformLayout()
        Me.fraGroup4_StrongETFs.ResumeLayout(False)
        Me.fraGroup4_StrongETFs.PerformLayout()
        Me.Panel7.ResumeLayout(False)
        Me.Panel7.PerformLayout()
        Me.TabPage5.ResumeLayout(False)
        Me.fraGroup5.ResumeLayout(False)
        Me.fraGroup5.PerformLayout()
        Me.fraGroup5_StrongETFs.ResumeLayout(False)
        Me.fraGroup5_StrongETFs.PerformLayout()
        Me.Panel6.ResumeLayout(False)
        Me.Panel6.PerformLayout()
        Me.TabPage6.ResumeLayout(False)
        Me.fraGroup6.ResumeLayout(False)
        Me.fraGroup6.PerformLayout()
        Me.fraGroup6_StrongETFs.ResumeLayout(False)
        Me.fraGroup6_StrongETFs.PerformLayout()
        Me.Panel5.ResumeLayout(False)
        Me.Panel5.PerformLayout()
        Me.TabPage7.ResumeLayout(False)
        Me.fraGroup7.ResumeLayout(False)
        Me.fraGroup7.PerformLayout()
        Me.fraGroup7_StrongETFs.ResumeLayout(False)
        Me.fraGroup7_StrongETFs.PerformLayout()
        Me.Panel4.ResumeLayout(False)
        Me.Panel4.PerformLayout()
        Me.TabPage8.ResumeLayout(False)
        Me.fraGroup8.ResumeLayout(False)
        Me.fraGroup8.PerformLayout()
        Me.fraGroup8_StrongETFs.ResumeLayout(False)
        Me.fraGroup8_StrongETFs.PerformLayout()
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        Me.TabPage9.ResumeLayout(False)
        Me.fraGroup9.ResumeLayout(False)
        Me.fraGroup9.PerformLayout()
        Me.fraGroup9_StrongETFs.ResumeLayout(False)
        Me.fraGroup9_StrongETFs.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.TabPage10.ResumeLayout(False)
        Me.fraGroup10.ResumeLayout(False)
        Me.fraGroup10.PerformLayout()
        Me.fraGroup10_StrongETFs.ResumeLayout(False)
        Me.fraGroup10_StrongETFs.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
