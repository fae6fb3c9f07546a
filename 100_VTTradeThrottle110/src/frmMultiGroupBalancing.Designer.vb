Imports VelnoMex

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMultiGroupBalancing
    Inherits frmThrottleBase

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
        Me.tabControl = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.ctlThrottleSettingsGroup1 = New VelnoMex.ctlThrottleSettings()
        Me.fraGroup1 = New System.Windows.Forms.GroupBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtGroup1_MaxBP = New System.Windows.Forms.TextBox()
        Me.txtGroup1_Group = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.ctlThrottleSettingsGroup2 = New VelnoMex.ctlThrottleSettings()
        Me.fraGroup2 = New System.Windows.Forms.GroupBox()
        Me.txtGroup2_MaxBP = New System.Windows.Forms.TextBox()
        Me.txtGroup2_Group = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.ctlThrottleSettingsGroup3 = New VelnoMex.ctlThrottleSettings()
        Me.fraGroup3 = New System.Windows.Forms.GroupBox()
        Me.txtGroup3_MaxBP = New System.Windows.Forms.TextBox()
        Me.txtGroup3_Group = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.TabPage4 = New System.Windows.Forms.TabPage()
        Me.ctlThrottleSettingsGroup4 = New VelnoMex.ctlThrottleSettings()
        Me.fraGroup4 = New System.Windows.Forms.GroupBox()
        Me.txtGroup4_MaxBP = New System.Windows.Forms.TextBox()
        Me.txtGroup4_Group = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.TabPage5 = New System.Windows.Forms.TabPage()
        Me.ctlThrottleSettingsGroup5 = New VelnoMex.ctlThrottleSettings()
        Me.fraGroup5 = New System.Windows.Forms.GroupBox()
        Me.txtGroup5_MaxBP = New System.Windows.Forms.TextBox()
        Me.txtGroup5_Group = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TabPage6 = New System.Windows.Forms.TabPage()
        Me.TabPage7 = New System.Windows.Forms.TabPage()
        Me.TabPage8 = New System.Windows.Forms.TabPage()
        Me.TabPage9 = New System.Windows.Forms.TabPage()
        Me.TabPage10 = New System.Windows.Forms.TabPage()
        Me.ctlThrottleSettingsGroup6 = New VelnoMex.ctlThrottleSettings()
        Me.fraGroup6 = New System.Windows.Forms.GroupBox()
        Me.txtGroup6_MaxBP = New System.Windows.Forms.TextBox()
        Me.txtGroup6_Group = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.ctlThrottleSettingsGroup7 = New VelnoMex.ctlThrottleSettings()
        Me.fraGroup7 = New System.Windows.Forms.GroupBox()
        Me.txtGroup7_MaxBP = New System.Windows.Forms.TextBox()
        Me.txtGroup7_Group = New System.Windows.Forms.TextBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.ctlThrottleSettingsGroup8 = New VelnoMex.ctlThrottleSettings()
        Me.fraGroup8 = New System.Windows.Forms.GroupBox()
        Me.txtGroup8_MaxBP = New System.Windows.Forms.TextBox()
        Me.txtGroup8_Group = New System.Windows.Forms.TextBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.ctlThrottleSettingsGroup9 = New VelnoMex.ctlThrottleSettings()
        Me.fraGroup9 = New System.Windows.Forms.GroupBox()
        Me.txtGroup9_MaxBP = New System.Windows.Forms.TextBox()
        Me.txtGroup9_Group = New System.Windows.Forms.TextBox()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.ctlThrottleSettingsGroup10 = New VelnoMex.ctlThrottleSettings()
        Me.fraGroup10 = New System.Windows.Forms.GroupBox()
        Me.txtGroup10_MaxBP = New System.Windows.Forms.TextBox()
        Me.txtGroup10_Group = New System.Windows.Forms.TextBox()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.pnlTradeControls.SuspendLayout()
        Me.tabControl.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.fraGroup1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.fraGroup2.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.fraGroup3.SuspendLayout()
        Me.TabPage4.SuspendLayout()
        Me.fraGroup4.SuspendLayout()
        Me.TabPage5.SuspendLayout()
        Me.fraGroup5.SuspendLayout()
        Me.TabPage6.SuspendLayout()
        Me.TabPage7.SuspendLayout()
        Me.TabPage8.SuspendLayout()
        Me.TabPage9.SuspendLayout()
        Me.TabPage10.SuspendLayout()
        Me.fraGroup6.SuspendLayout()
        Me.fraGroup7.SuspendLayout()
        Me.fraGroup8.SuspendLayout()
        Me.fraGroup9.SuspendLayout()
        Me.fraGroup10.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdSave
        '
        Me.cmdSave.Location = New System.Drawing.Point(748, 485)
        '
        'lblOVWarningLabel
        '
        Me.lblOVWarningLabel.Location = New System.Drawing.Point(8, 454)
        '
        'lblWarnings
        '
        Me.lblWarnings.Location = New System.Drawing.Point(154, 454)
        Me.lblWarnings.Size = New System.Drawing.Size(1043, 18)
        Me.lblWarnings.Text = "Interval bars needs to be a positive number."
        '
        'cmdClose
        '
        Me.cmdClose.Location = New System.Drawing.Point(829, 485)
        '
        'ctlThrottleSettings1
        '
        Me.ctlThrottleSettings1.Location = New System.Drawing.Point(1, 191)
        Me.ctlThrottleSettings1.Size = New System.Drawing.Size(612, 260)
        Me.ctlThrottleSettings1.Visible = False
        '
        'cmdSaveAs
        '
        Me.cmdSaveAs.Location = New System.Drawing.Point(667, 485)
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
        Me.ctlPrivoTraMarketStates1.Size = New System.Drawing.Size(294, 324)
        '
        'cmdDebug
        '
        Me.cmdDebug.Location = New System.Drawing.Point(586, 485)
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
        Me.tabControl.Size = New System.Drawing.Size(601, 317)
        Me.tabControl.TabIndex = 36
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.ctlThrottleSettingsGroup1)
        Me.TabPage1.Controls.Add(Me.fraGroup1)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(593, 291)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Group 1"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'ctlThrottleSettingsGroup1
        '
        Me.ctlThrottleSettingsGroup1.Location = New System.Drawing.Point(6, 94)
        Me.ctlThrottleSettingsGroup1.Name = "ctlThrottleSettingsGroup1"
        Me.ctlThrottleSettingsGroup1.Size = New System.Drawing.Size(584, 193)
        Me.ctlThrottleSettingsGroup1.TabIndex = 0
        '
        'fraGroup1
        '
        Me.fraGroup1.Controls.Add(Me.Label5)
        Me.fraGroup1.Controls.Add(Me.txtGroup1_MaxBP)
        Me.fraGroup1.Controls.Add(Me.txtGroup1_Group)
        Me.fraGroup1.Controls.Add(Me.Label2)
        Me.fraGroup1.Location = New System.Drawing.Point(8, 11)
        Me.fraGroup1.Name = "fraGroup1"
        Me.fraGroup1.Size = New System.Drawing.Size(582, 80)
        Me.fraGroup1.TabIndex = 1
        Me.fraGroup1.TabStop = False
        Me.fraGroup1.Text = "Symbol Selection"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(10, 24)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(39, 13)
        Me.Label5.TabIndex = 4
        Me.Label5.Text = "Group:"
        '
        'txtGroup1_MaxBP
        '
        Me.txtGroup1_MaxBP.Location = New System.Drawing.Point(154, 47)
        Me.txtGroup1_MaxBP.Name = "txtGroup1_MaxBP"
        Me.txtGroup1_MaxBP.Size = New System.Drawing.Size(56, 20)
        Me.txtGroup1_MaxBP.TabIndex = 3
        '
        'txtGroup1_Group
        '
        Me.txtGroup1_Group.Location = New System.Drawing.Point(154, 21)
        Me.txtGroup1_Group.Name = "txtGroup1_Group"
        Me.txtGroup1_Group.Size = New System.Drawing.Size(185, 20)
        Me.txtGroup1_Group.TabIndex = 2
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(9, 50)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(85, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Max % of Equity:"
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.ctlThrottleSettingsGroup2)
        Me.TabPage2.Controls.Add(Me.fraGroup2)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(593, 291)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Group 2"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'ctlThrottleSettingsGroup2
        '
        Me.ctlThrottleSettingsGroup2.Location = New System.Drawing.Point(6, 94)
        Me.ctlThrottleSettingsGroup2.Name = "ctlThrottleSettingsGroup2"
        Me.ctlThrottleSettingsGroup2.Size = New System.Drawing.Size(584, 193)
        Me.ctlThrottleSettingsGroup2.TabIndex = 3
        '
        'fraGroup2
        '
        Me.fraGroup2.Controls.Add(Me.txtGroup2_MaxBP)
        Me.fraGroup2.Controls.Add(Me.txtGroup2_Group)
        Me.fraGroup2.Controls.Add(Me.Label3)
        Me.fraGroup2.Controls.Add(Me.Label4)
        Me.fraGroup2.Location = New System.Drawing.Point(8, 11)
        Me.fraGroup2.Name = "fraGroup2"
        Me.fraGroup2.Size = New System.Drawing.Size(582, 80)
        Me.fraGroup2.TabIndex = 2
        Me.fraGroup2.TabStop = False
        Me.fraGroup2.Text = "Symbol Selection"
        '
        'txtGroup2_MaxBP
        '
        Me.txtGroup2_MaxBP.Location = New System.Drawing.Point(154, 47)
        Me.txtGroup2_MaxBP.Name = "txtGroup2_MaxBP"
        Me.txtGroup2_MaxBP.Size = New System.Drawing.Size(56, 20)
        Me.txtGroup2_MaxBP.TabIndex = 3
        '
        'txtGroup2_Group
        '
        Me.txtGroup2_Group.Location = New System.Drawing.Point(154, 21)
        Me.txtGroup2_Group.Name = "txtGroup2_Group"
        Me.txtGroup2_Group.Size = New System.Drawing.Size(185, 20)
        Me.txtGroup2_Group.TabIndex = 2
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(9, 50)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(85, 13)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "Max % of Equity:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(10, 24)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(39, 13)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "Group:"
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.ctlThrottleSettingsGroup3)
        Me.TabPage3.Controls.Add(Me.fraGroup3)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(593, 291)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Group 3"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'ctlThrottleSettingsGroup3
        '
        Me.ctlThrottleSettingsGroup3.Location = New System.Drawing.Point(6, 94)
        Me.ctlThrottleSettingsGroup3.Name = "ctlThrottleSettingsGroup3"
        Me.ctlThrottleSettingsGroup3.Size = New System.Drawing.Size(584, 193)
        Me.ctlThrottleSettingsGroup3.TabIndex = 4
        '
        'fraGroup3
        '
        Me.fraGroup3.Controls.Add(Me.txtGroup3_MaxBP)
        Me.fraGroup3.Controls.Add(Me.txtGroup3_Group)
        Me.fraGroup3.Controls.Add(Me.Label6)
        Me.fraGroup3.Controls.Add(Me.Label7)
        Me.fraGroup3.Location = New System.Drawing.Point(8, 11)
        Me.fraGroup3.Name = "fraGroup3"
        Me.fraGroup3.Size = New System.Drawing.Size(582, 80)
        Me.fraGroup3.TabIndex = 3
        Me.fraGroup3.TabStop = False
        Me.fraGroup3.Text = "Symbol Selection"
        '
        'txtGroup3_MaxBP
        '
        Me.txtGroup3_MaxBP.Location = New System.Drawing.Point(154, 47)
        Me.txtGroup3_MaxBP.Name = "txtGroup3_MaxBP"
        Me.txtGroup3_MaxBP.Size = New System.Drawing.Size(56, 20)
        Me.txtGroup3_MaxBP.TabIndex = 3
        '
        'txtGroup3_Group
        '
        Me.txtGroup3_Group.Location = New System.Drawing.Point(154, 21)
        Me.txtGroup3_Group.Name = "txtGroup3_Group"
        Me.txtGroup3_Group.Size = New System.Drawing.Size(185, 20)
        Me.txtGroup3_Group.TabIndex = 2
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(9, 50)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(85, 13)
        Me.Label6.TabIndex = 1
        Me.Label6.Text = "Max % of Equity:"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(10, 24)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(39, 13)
        Me.Label7.TabIndex = 0
        Me.Label7.Text = "Group:"
        '
        'TabPage4
        '
        Me.TabPage4.Controls.Add(Me.ctlThrottleSettingsGroup4)
        Me.TabPage4.Controls.Add(Me.fraGroup4)
        Me.TabPage4.Location = New System.Drawing.Point(4, 22)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Size = New System.Drawing.Size(593, 291)
        Me.TabPage4.TabIndex = 3
        Me.TabPage4.Text = "Group 4"
        Me.TabPage4.UseVisualStyleBackColor = True
        '
        'ctlThrottleSettingsGroup4
        '
        Me.ctlThrottleSettingsGroup4.Location = New System.Drawing.Point(6, 94)
        Me.ctlThrottleSettingsGroup4.Name = "ctlThrottleSettingsGroup4"
        Me.ctlThrottleSettingsGroup4.Size = New System.Drawing.Size(584, 193)
        Me.ctlThrottleSettingsGroup4.TabIndex = 4
        '
        'fraGroup4
        '
        Me.fraGroup4.Controls.Add(Me.txtGroup4_MaxBP)
        Me.fraGroup4.Controls.Add(Me.txtGroup4_Group)
        Me.fraGroup4.Controls.Add(Me.Label8)
        Me.fraGroup4.Controls.Add(Me.Label9)
        Me.fraGroup4.Location = New System.Drawing.Point(8, 11)
        Me.fraGroup4.Name = "fraGroup4"
        Me.fraGroup4.Size = New System.Drawing.Size(582, 80)
        Me.fraGroup4.TabIndex = 3
        Me.fraGroup4.TabStop = False
        Me.fraGroup4.Text = "Symbol Selection"
        '
        'txtGroup4_MaxBP
        '
        Me.txtGroup4_MaxBP.Location = New System.Drawing.Point(154, 47)
        Me.txtGroup4_MaxBP.Name = "txtGroup4_MaxBP"
        Me.txtGroup4_MaxBP.Size = New System.Drawing.Size(56, 20)
        Me.txtGroup4_MaxBP.TabIndex = 3
        '
        'txtGroup4_Group
        '
        Me.txtGroup4_Group.Location = New System.Drawing.Point(154, 21)
        Me.txtGroup4_Group.Name = "txtGroup4_Group"
        Me.txtGroup4_Group.Size = New System.Drawing.Size(185, 20)
        Me.txtGroup4_Group.TabIndex = 2
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(9, 50)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(85, 13)
        Me.Label8.TabIndex = 1
        Me.Label8.Text = "Max % of Equity:"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(10, 24)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(39, 13)
        Me.Label9.TabIndex = 0
        Me.Label9.Text = "Group:"
        '
        'TabPage5
        '
        Me.TabPage5.Controls.Add(Me.ctlThrottleSettingsGroup5)
        Me.TabPage5.Controls.Add(Me.fraGroup5)
        Me.TabPage5.Location = New System.Drawing.Point(4, 22)
        Me.TabPage5.Name = "TabPage5"
        Me.TabPage5.Size = New System.Drawing.Size(593, 291)
        Me.TabPage5.TabIndex = 4
        Me.TabPage5.Text = "Group 5"
        Me.TabPage5.UseVisualStyleBackColor = True
        '
        'ctlThrottleSettingsGroup5
        '
        Me.ctlThrottleSettingsGroup5.Location = New System.Drawing.Point(6, 94)
        Me.ctlThrottleSettingsGroup5.Name = "ctlThrottleSettingsGroup5"
        Me.ctlThrottleSettingsGroup5.Size = New System.Drawing.Size(584, 193)
        Me.ctlThrottleSettingsGroup5.TabIndex = 4
        '
        'fraGroup5
        '
        Me.fraGroup5.Controls.Add(Me.txtGroup5_MaxBP)
        Me.fraGroup5.Controls.Add(Me.txtGroup5_Group)
        Me.fraGroup5.Controls.Add(Me.Label10)
        Me.fraGroup5.Controls.Add(Me.Label11)
        Me.fraGroup5.Location = New System.Drawing.Point(8, 11)
        Me.fraGroup5.Name = "fraGroup5"
        Me.fraGroup5.Size = New System.Drawing.Size(582, 80)
        Me.fraGroup5.TabIndex = 3
        Me.fraGroup5.TabStop = False
        Me.fraGroup5.Text = "Symbol Selection"
        '
        'txtGroup5_MaxBP
        '
        Me.txtGroup5_MaxBP.Location = New System.Drawing.Point(154, 47)
        Me.txtGroup5_MaxBP.Name = "txtGroup5_MaxBP"
        Me.txtGroup5_MaxBP.Size = New System.Drawing.Size(56, 20)
        Me.txtGroup5_MaxBP.TabIndex = 3
        '
        'txtGroup5_Group
        '
        Me.txtGroup5_Group.Location = New System.Drawing.Point(154, 21)
        Me.txtGroup5_Group.Name = "txtGroup5_Group"
        Me.txtGroup5_Group.Size = New System.Drawing.Size(185, 20)
        Me.txtGroup5_Group.TabIndex = 2
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(9, 50)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(85, 13)
        Me.Label10.TabIndex = 1
        Me.Label10.Text = "Max % of Equity:"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(10, 24)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(39, 13)
        Me.Label11.TabIndex = 0
        Me.Label11.Text = "Group:"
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
        'TabPage6
        '
        Me.TabPage6.Controls.Add(Me.ctlThrottleSettingsGroup6)
        Me.TabPage6.Controls.Add(Me.fraGroup6)
        Me.TabPage6.Location = New System.Drawing.Point(4, 22)
        Me.TabPage6.Name = "TabPage6"
        Me.TabPage6.Size = New System.Drawing.Size(593, 291)
        Me.TabPage6.TabIndex = 5
        Me.TabPage6.Text = "Group 6"
        Me.TabPage6.UseVisualStyleBackColor = True
        '
        'TabPage7
        '
        Me.TabPage7.Controls.Add(Me.ctlThrottleSettingsGroup7)
        Me.TabPage7.Controls.Add(Me.fraGroup7)
        Me.TabPage7.Location = New System.Drawing.Point(4, 22)
        Me.TabPage7.Name = "TabPage7"
        Me.TabPage7.Size = New System.Drawing.Size(593, 291)
        Me.TabPage7.TabIndex = 6
        Me.TabPage7.Text = "Group 7"
        Me.TabPage7.UseVisualStyleBackColor = True
        '
        'TabPage8
        '
        Me.TabPage8.Controls.Add(Me.ctlThrottleSettingsGroup8)
        Me.TabPage8.Controls.Add(Me.fraGroup8)
        Me.TabPage8.Location = New System.Drawing.Point(4, 22)
        Me.TabPage8.Name = "TabPage8"
        Me.TabPage8.Size = New System.Drawing.Size(593, 291)
        Me.TabPage8.TabIndex = 7
        Me.TabPage8.Text = "Group 8"
        Me.TabPage8.UseVisualStyleBackColor = True
        '
        'TabPage9
        '
        Me.TabPage9.Controls.Add(Me.ctlThrottleSettingsGroup9)
        Me.TabPage9.Controls.Add(Me.fraGroup9)
        Me.TabPage9.Location = New System.Drawing.Point(4, 22)
        Me.TabPage9.Name = "TabPage9"
        Me.TabPage9.Size = New System.Drawing.Size(593, 291)
        Me.TabPage9.TabIndex = 8
        Me.TabPage9.Text = "Group 9"
        Me.TabPage9.UseVisualStyleBackColor = True
        '
        'TabPage10
        '
        Me.TabPage10.Controls.Add(Me.ctlThrottleSettingsGroup10)
        Me.TabPage10.Controls.Add(Me.fraGroup10)
        Me.TabPage10.Location = New System.Drawing.Point(4, 22)
        Me.TabPage10.Name = "TabPage10"
        Me.TabPage10.Size = New System.Drawing.Size(593, 291)
        Me.TabPage10.TabIndex = 9
        Me.TabPage10.Text = "Group 10"
        Me.TabPage10.UseVisualStyleBackColor = True
        '
        'ctlThrottleSettingsGroup6
        '
        Me.ctlThrottleSettingsGroup6.Location = New System.Drawing.Point(6, 94)
        Me.ctlThrottleSettingsGroup6.Name = "ctlThrottleSettingsGroup6"
        Me.ctlThrottleSettingsGroup6.Size = New System.Drawing.Size(584, 193)
        Me.ctlThrottleSettingsGroup6.TabIndex = 5
        '
        'fraGroup6
        '
        Me.fraGroup6.Controls.Add(Me.txtGroup6_MaxBP)
        Me.fraGroup6.Controls.Add(Me.txtGroup6_Group)
        Me.fraGroup6.Controls.Add(Me.Label12)
        Me.fraGroup6.Controls.Add(Me.Label13)
        Me.fraGroup6.Location = New System.Drawing.Point(8, 11)
        Me.fraGroup6.Name = "fraGroup6"
        Me.fraGroup6.Size = New System.Drawing.Size(582, 80)
        Me.fraGroup6.TabIndex = 4
        Me.fraGroup6.TabStop = False
        Me.fraGroup6.Text = "Symbol Selection"
        '
        'txtGroup6_MaxBP
        '
        Me.txtGroup6_MaxBP.Location = New System.Drawing.Point(154, 47)
        Me.txtGroup6_MaxBP.Name = "txtGroup6_MaxBP"
        Me.txtGroup6_MaxBP.Size = New System.Drawing.Size(56, 20)
        Me.txtGroup6_MaxBP.TabIndex = 3
        '
        'txtGroup6_Group
        '
        Me.txtGroup6_Group.Location = New System.Drawing.Point(154, 21)
        Me.txtGroup6_Group.Name = "txtGroup6_Group"
        Me.txtGroup6_Group.Size = New System.Drawing.Size(185, 20)
        Me.txtGroup6_Group.TabIndex = 2
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(9, 50)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(85, 13)
        Me.Label12.TabIndex = 1
        Me.Label12.Text = "Max % of Equity:"
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(10, 24)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(39, 13)
        Me.Label13.TabIndex = 0
        Me.Label13.Text = "Group:"
        '
        'ctlThrottleSettingsGroup7
        '
        Me.ctlThrottleSettingsGroup7.Location = New System.Drawing.Point(6, 94)
        Me.ctlThrottleSettingsGroup7.Name = "ctlThrottleSettingsGroup7"
        Me.ctlThrottleSettingsGroup7.Size = New System.Drawing.Size(584, 193)
        Me.ctlThrottleSettingsGroup7.TabIndex = 7
        '
        'fraGroup7
        '
        Me.fraGroup7.Controls.Add(Me.txtGroup7_MaxBP)
        Me.fraGroup7.Controls.Add(Me.txtGroup7_Group)
        Me.fraGroup7.Controls.Add(Me.Label14)
        Me.fraGroup7.Controls.Add(Me.Label15)
        Me.fraGroup7.Location = New System.Drawing.Point(8, 11)
        Me.fraGroup7.Name = "fraGroup7"
        Me.fraGroup7.Size = New System.Drawing.Size(582, 80)
        Me.fraGroup7.TabIndex = 6
        Me.fraGroup7.TabStop = False
        Me.fraGroup7.Text = "Symbol Selection"
        '
        'txtGroup7_MaxBP
        '
        Me.txtGroup7_MaxBP.Location = New System.Drawing.Point(154, 47)
        Me.txtGroup7_MaxBP.Name = "txtGroup7_MaxBP"
        Me.txtGroup7_MaxBP.Size = New System.Drawing.Size(56, 20)
        Me.txtGroup7_MaxBP.TabIndex = 3
        '
        'txtGroup7_Group
        '
        Me.txtGroup7_Group.Location = New System.Drawing.Point(154, 21)
        Me.txtGroup7_Group.Name = "txtGroup7_Group"
        Me.txtGroup7_Group.Size = New System.Drawing.Size(185, 20)
        Me.txtGroup7_Group.TabIndex = 2
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(9, 50)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(85, 13)
        Me.Label14.TabIndex = 1
        Me.Label14.Text = "Max % of Equity:"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(10, 24)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(39, 13)
        Me.Label15.TabIndex = 0
        Me.Label15.Text = "Group:"
        '
        'ctlThrottleSettingsGroup8
        '
        Me.ctlThrottleSettingsGroup8.Location = New System.Drawing.Point(6, 94)
        Me.ctlThrottleSettingsGroup8.Name = "ctlThrottleSettingsGroup8"
        Me.ctlThrottleSettingsGroup8.Size = New System.Drawing.Size(584, 193)
        Me.ctlThrottleSettingsGroup8.TabIndex = 7
        '
        'fraGroup8
        '
        Me.fraGroup8.Controls.Add(Me.txtGroup8_MaxBP)
        Me.fraGroup8.Controls.Add(Me.txtGroup8_Group)
        Me.fraGroup8.Controls.Add(Me.Label16)
        Me.fraGroup8.Controls.Add(Me.Label17)
        Me.fraGroup8.Location = New System.Drawing.Point(8, 11)
        Me.fraGroup8.Name = "fraGroup8"
        Me.fraGroup8.Size = New System.Drawing.Size(582, 80)
        Me.fraGroup8.TabIndex = 6
        Me.fraGroup8.TabStop = False
        Me.fraGroup8.Text = "Symbol Selection"
        '
        'txtGroup8_MaxBP
        '
        Me.txtGroup8_MaxBP.Location = New System.Drawing.Point(154, 47)
        Me.txtGroup8_MaxBP.Name = "txtGroup8_MaxBP"
        Me.txtGroup8_MaxBP.Size = New System.Drawing.Size(56, 20)
        Me.txtGroup8_MaxBP.TabIndex = 3
        '
        'txtGroup8_Group
        '
        Me.txtGroup8_Group.Location = New System.Drawing.Point(154, 21)
        Me.txtGroup8_Group.Name = "txtGroup8_Group"
        Me.txtGroup8_Group.Size = New System.Drawing.Size(185, 20)
        Me.txtGroup8_Group.TabIndex = 2
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(9, 50)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(85, 13)
        Me.Label16.TabIndex = 1
        Me.Label16.Text = "Max % of Equity:"
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(10, 24)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(39, 13)
        Me.Label17.TabIndex = 0
        Me.Label17.Text = "Group:"
        '
        'ctlThrottleSettingsGroup9
        '
        Me.ctlThrottleSettingsGroup9.Location = New System.Drawing.Point(6, 94)
        Me.ctlThrottleSettingsGroup9.Name = "ctlThrottleSettingsGroup9"
        Me.ctlThrottleSettingsGroup9.Size = New System.Drawing.Size(584, 193)
        Me.ctlThrottleSettingsGroup9.TabIndex = 7
        '
        'fraGroup9
        '
        Me.fraGroup9.Controls.Add(Me.txtGroup9_MaxBP)
        Me.fraGroup9.Controls.Add(Me.txtGroup9_Group)
        Me.fraGroup9.Controls.Add(Me.Label18)
        Me.fraGroup9.Controls.Add(Me.Label19)
        Me.fraGroup9.Location = New System.Drawing.Point(8, 11)
        Me.fraGroup9.Name = "fraGroup9"
        Me.fraGroup9.Size = New System.Drawing.Size(582, 80)
        Me.fraGroup9.TabIndex = 6
        Me.fraGroup9.TabStop = False
        Me.fraGroup9.Text = "Symbol Selection"
        '
        'txtGroup9_MaxBP
        '
        Me.txtGroup9_MaxBP.Location = New System.Drawing.Point(154, 47)
        Me.txtGroup9_MaxBP.Name = "txtGroup9_MaxBP"
        Me.txtGroup9_MaxBP.Size = New System.Drawing.Size(56, 20)
        Me.txtGroup9_MaxBP.TabIndex = 3
        '
        'txtGroup9_Group
        '
        Me.txtGroup9_Group.Location = New System.Drawing.Point(154, 21)
        Me.txtGroup9_Group.Name = "txtGroup9_Group"
        Me.txtGroup9_Group.Size = New System.Drawing.Size(185, 20)
        Me.txtGroup9_Group.TabIndex = 2
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(9, 50)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(85, 13)
        Me.Label18.TabIndex = 1
        Me.Label18.Text = "Max % of Equity:"
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Location = New System.Drawing.Point(10, 24)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(39, 13)
        Me.Label19.TabIndex = 0
        Me.Label19.Text = "Group:"
        '
        'ctlThrottleSettingsGroup10
        '
        Me.ctlThrottleSettingsGroup10.Location = New System.Drawing.Point(6, 94)
        Me.ctlThrottleSettingsGroup10.Name = "ctlThrottleSettingsGroup10"
        Me.ctlThrottleSettingsGroup10.Size = New System.Drawing.Size(584, 193)
        Me.ctlThrottleSettingsGroup10.TabIndex = 7
        '
        'fraGroup10
        '
        Me.fraGroup10.Controls.Add(Me.txtGroup10_MaxBP)
        Me.fraGroup10.Controls.Add(Me.txtGroup10_Group)
        Me.fraGroup10.Controls.Add(Me.Label20)
        Me.fraGroup10.Controls.Add(Me.Label21)
        Me.fraGroup10.Location = New System.Drawing.Point(8, 11)
        Me.fraGroup10.Name = "fraGroup10"
        Me.fraGroup10.Size = New System.Drawing.Size(582, 80)
        Me.fraGroup10.TabIndex = 6
        Me.fraGroup10.TabStop = False
        Me.fraGroup10.Text = "Symbol Selection"
        '
        'txtGroup10_MaxBP
        '
        Me.txtGroup10_MaxBP.Location = New System.Drawing.Point(154, 47)
        Me.txtGroup10_MaxBP.Name = "txtGroup10_MaxBP"
        Me.txtGroup10_MaxBP.Size = New System.Drawing.Size(56, 20)
        Me.txtGroup10_MaxBP.TabIndex = 3
        '
        'txtGroup10_Group
        '
        Me.txtGroup10_Group.Location = New System.Drawing.Point(154, 21)
        Me.txtGroup10_Group.Name = "txtGroup10_Group"
        Me.txtGroup10_Group.Size = New System.Drawing.Size(185, 20)
        Me.txtGroup10_Group.TabIndex = 2
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Location = New System.Drawing.Point(9, 50)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(85, 13)
        Me.Label20.TabIndex = 1
        Me.Label20.Text = "Max % of Equity:"
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Location = New System.Drawing.Point(10, 24)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(39, 13)
        Me.Label21.TabIndex = 0
        Me.Label21.Text = "Group:"
        '
        'frmMultiGroupBalancing
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(909, 513)
        Me.Controls.Add(Me.tabControl)
        Me.Name = "frmMultiGroupBalancing"
        Me.Text = "Multi Group Balancing"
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
        Me.Controls.SetChildIndex(Me.ctlThrottleSettings1, 0)
        Me.Controls.SetChildIndex(Me.cmbName, 0)
        Me.Controls.SetChildIndex(Me.cmdSaveAs, 0)
        Me.Controls.SetChildIndex(Me.tabControl, 0)
        Me.pnlTradeControls.ResumeLayout(False)
        Me.pnlTradeControls.PerformLayout()
        Me.tabControl.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.fraGroup1.ResumeLayout(False)
        Me.fraGroup1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.fraGroup2.ResumeLayout(False)
        Me.fraGroup2.PerformLayout()
        Me.TabPage3.ResumeLayout(False)
        Me.fraGroup3.ResumeLayout(False)
        Me.fraGroup3.PerformLayout()
        Me.TabPage4.ResumeLayout(False)
        Me.fraGroup4.ResumeLayout(False)
        Me.fraGroup4.PerformLayout()
        Me.TabPage5.ResumeLayout(False)
        Me.fraGroup5.ResumeLayout(False)
        Me.fraGroup5.PerformLayout()
        Me.TabPage6.ResumeLayout(False)
        Me.TabPage7.ResumeLayout(False)
        Me.TabPage8.ResumeLayout(False)
        Me.TabPage9.ResumeLayout(False)
        Me.TabPage10.ResumeLayout(False)
        Me.fraGroup6.ResumeLayout(False)
        Me.fraGroup6.PerformLayout()
        Me.fraGroup7.ResumeLayout(False)
        Me.fraGroup7.PerformLayout()
        Me.fraGroup8.ResumeLayout(False)
        Me.fraGroup8.PerformLayout()
        Me.fraGroup9.ResumeLayout(False)
        Me.fraGroup9.PerformLayout()
        Me.fraGroup10.ResumeLayout(False)
        Me.fraGroup10.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents tabControl As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents fraGroup1 As System.Windows.Forms.GroupBox
    Friend WithEvents ctlThrottleSettingsGroup1 As VelnoMex.ctlThrottleSettings
    Friend WithEvents txtGroup1_MaxBP As System.Windows.Forms.TextBox
    Friend WithEvents txtGroup1_Group As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ctlThrottleSettingsGroup2 As VelnoMex.ctlThrottleSettings
    Friend WithEvents fraGroup2 As System.Windows.Forms.GroupBox
    Friend WithEvents txtGroup2_MaxBP As System.Windows.Forms.TextBox
    Friend WithEvents txtGroup2_Group As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage5 As System.Windows.Forms.TabPage
    Friend WithEvents ctlThrottleSettingsGroup3 As VelnoMex.ctlThrottleSettings
    Friend WithEvents fraGroup3 As System.Windows.Forms.GroupBox
    Friend WithEvents txtGroup3_MaxBP As System.Windows.Forms.TextBox
    Friend WithEvents txtGroup3_Group As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents ctlThrottleSettingsGroup4 As VelnoMex.ctlThrottleSettings
    Friend WithEvents fraGroup4 As System.Windows.Forms.GroupBox
    Friend WithEvents txtGroup4_MaxBP As System.Windows.Forms.TextBox
    Friend WithEvents txtGroup4_Group As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents ctlThrottleSettingsGroup5 As VelnoMex.ctlThrottleSettings
    Friend WithEvents fraGroup5 As System.Windows.Forms.GroupBox
    Friend WithEvents txtGroup5_MaxBP As System.Windows.Forms.TextBox
    Friend WithEvents txtGroup5_Group As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents TabPage6 As System.Windows.Forms.TabPage
    Friend WithEvents ctlThrottleSettingsGroup6 As VelnoMex.ctlThrottleSettings
    Friend WithEvents fraGroup6 As System.Windows.Forms.GroupBox
    Friend WithEvents txtGroup6_MaxBP As System.Windows.Forms.TextBox
    Friend WithEvents txtGroup6_Group As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents TabPage7 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage8 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage9 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage10 As System.Windows.Forms.TabPage
    Friend WithEvents ctlThrottleSettingsGroup7 As VelnoMex.ctlThrottleSettings
    Friend WithEvents fraGroup7 As System.Windows.Forms.GroupBox
    Friend WithEvents txtGroup7_MaxBP As System.Windows.Forms.TextBox
    Friend WithEvents txtGroup7_Group As System.Windows.Forms.TextBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents ctlThrottleSettingsGroup8 As VelnoMex.ctlThrottleSettings
    Friend WithEvents fraGroup8 As System.Windows.Forms.GroupBox
    Friend WithEvents txtGroup8_MaxBP As System.Windows.Forms.TextBox
    Friend WithEvents txtGroup8_Group As System.Windows.Forms.TextBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents ctlThrottleSettingsGroup9 As VelnoMex.ctlThrottleSettings
    Friend WithEvents fraGroup9 As System.Windows.Forms.GroupBox
    Friend WithEvents txtGroup9_MaxBP As System.Windows.Forms.TextBox
    Friend WithEvents txtGroup9_Group As System.Windows.Forms.TextBox
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents ctlThrottleSettingsGroup10 As VelnoMex.ctlThrottleSettings
    Friend WithEvents fraGroup10 As System.Windows.Forms.GroupBox
    Friend WithEvents txtGroup10_MaxBP As System.Windows.Forms.TextBox
    Friend WithEvents txtGroup10_Group As System.Windows.Forms.TextBox
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents Label21 As System.Windows.Forms.Label
End Class
