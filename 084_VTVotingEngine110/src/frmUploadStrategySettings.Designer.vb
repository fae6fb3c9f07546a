<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUploadStrategySettings
    Inherits System.Windows.Forms.Form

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmUploadStrategySettings))
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.lblServerStrategyName = New System.Windows.Forms.Label()
        Me.txtServerStrategyName = New System.Windows.Forms.TextBox()
        Me.lblSymbolListToRunOn = New System.Windows.Forms.Label()
        Me.cmbSymbolListToRunOn = New System.Windows.Forms.ComboBox()
        Me.cmbStartYear = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.grpVBACodeUploadOptions = New System.Windows.Forms.GroupBox()
        Me.optSelectVBACodeToUpload = New System.Windows.Forms.RadioButton()
        Me.optUploadAllVBACode = New System.Windows.Forms.RadioButton()
        Me.grpVBACodeToUpload = New System.Windows.Forms.GroupBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lstStops = New System.Windows.Forms.ListBox()
        Me.lstSystems = New System.Windows.Forms.ListBox()
        Me.lstIndicators = New System.Windows.Forms.ListBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.cmbSystemType = New System.Windows.Forms.ComboBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cmbSystemDirection = New System.Windows.Forms.ComboBox()
        Me.txtOmniVestStrategy = New System.Windows.Forms.TextBox()
        Me.chkCreateOmniVestStrategy = New System.Windows.Forms.CheckBox()
        Me.txtOmniVestPortfolio = New System.Windows.Forms.TextBox()
        Me.chkCreateOmniVestPortfolio = New System.Windows.Forms.CheckBox()
        Me.chkPrivoTraVBAStrategy = New System.Windows.Forms.CheckBox()
        Me.grpVBACodeUploadOptions.SuspendLayout()
        Me.grpVBACodeToUpload.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.Location = New System.Drawing.Point(305, 573)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(71, 27)
        Me.cmdOK.TabIndex = 0
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(382, 573)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(71, 27)
        Me.cmdCancel.TabIndex = 0
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'lblServerStrategyName
        '
        Me.lblServerStrategyName.AutoSize = True
        Me.lblServerStrategyName.Location = New System.Drawing.Point(12, 17)
        Me.lblServerStrategyName.Name = "lblServerStrategyName"
        Me.lblServerStrategyName.Size = New System.Drawing.Size(165, 13)
        Me.lblServerStrategyName.TabIndex = 1
        Me.lblServerStrategyName.Text = "Enter the OmniVest system name:"
        '
        'txtServerStrategyName
        '
        Me.txtServerStrategyName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtServerStrategyName.Location = New System.Drawing.Point(185, 14)
        Me.txtServerStrategyName.Name = "txtServerStrategyName"
        Me.txtServerStrategyName.Size = New System.Drawing.Size(268, 20)
        Me.txtServerStrategyName.TabIndex = 2
        '
        'lblSymbolListToRunOn
        '
        Me.lblSymbolListToRunOn.AutoSize = True
        Me.lblSymbolListToRunOn.Location = New System.Drawing.Point(13, 150)
        Me.lblSymbolListToRunOn.Name = "lblSymbolListToRunOn"
        Me.lblSymbolListToRunOn.Size = New System.Drawing.Size(153, 13)
        Me.lblSymbolListToRunOn.TabIndex = 1
        Me.lblSymbolListToRunOn.Text = "Select the symbol list to run on:"
        '
        'cmbSymbolListToRunOn
        '
        Me.cmbSymbolListToRunOn.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbSymbolListToRunOn.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSymbolListToRunOn.FormattingEnabled = True
        Me.cmbSymbolListToRunOn.Location = New System.Drawing.Point(186, 147)
        Me.cmbSymbolListToRunOn.Name = "cmbSymbolListToRunOn"
        Me.cmbSymbolListToRunOn.Size = New System.Drawing.Size(268, 21)
        Me.cmbSymbolListToRunOn.TabIndex = 3
        '
        'cmbStartYear
        '
        Me.cmbStartYear.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbStartYear.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbStartYear.FormattingEnabled = True
        Me.cmbStartYear.Location = New System.Drawing.Point(234, 177)
        Me.cmbStartYear.Name = "cmbStartYear"
        Me.cmbStartYear.Size = New System.Drawing.Size(220, 21)
        Me.cmbStartYear.TabIndex = 5
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(13, 180)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(205, 13)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Select the start year for the historical data:"
        '
        'grpVBACodeUploadOptions
        '
        Me.grpVBACodeUploadOptions.Controls.Add(Me.optSelectVBACodeToUpload)
        Me.grpVBACodeUploadOptions.Controls.Add(Me.optUploadAllVBACode)
        Me.grpVBACodeUploadOptions.Location = New System.Drawing.Point(20, 212)
        Me.grpVBACodeUploadOptions.Name = "grpVBACodeUploadOptions"
        Me.grpVBACodeUploadOptions.Size = New System.Drawing.Size(433, 49)
        Me.grpVBACodeUploadOptions.TabIndex = 6
        Me.grpVBACodeUploadOptions.TabStop = False
        Me.grpVBACodeUploadOptions.Text = "VBA Code Selection"
        '
        'optSelectVBACodeToUpload
        '
        Me.optSelectVBACodeToUpload.AutoSize = True
        Me.optSelectVBACodeToUpload.Location = New System.Drawing.Point(188, 19)
        Me.optSelectVBACodeToUpload.Name = "optSelectVBACodeToUpload"
        Me.optSelectVBACodeToUpload.Size = New System.Drawing.Size(179, 17)
        Me.optSelectVBACodeToUpload.TabIndex = 0
        Me.optSelectVBACodeToUpload.Text = "Select what VBA code to upload"
        Me.optSelectVBACodeToUpload.UseVisualStyleBackColor = True
        '
        'optUploadAllVBACode
        '
        Me.optUploadAllVBACode.AutoSize = True
        Me.optUploadAllVBACode.Checked = True
        Me.optUploadAllVBACode.Location = New System.Drawing.Point(20, 19)
        Me.optUploadAllVBACode.Name = "optUploadAllVBACode"
        Me.optUploadAllVBACode.Size = New System.Drawing.Size(123, 17)
        Me.optUploadAllVBACode.TabIndex = 0
        Me.optUploadAllVBACode.TabStop = True
        Me.optUploadAllVBACode.Text = "Upload all VBA code"
        Me.optUploadAllVBACode.UseVisualStyleBackColor = True
        '
        'grpVBACodeToUpload
        '
        Me.grpVBACodeToUpload.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpVBACodeToUpload.Controls.Add(Me.Label4)
        Me.grpVBACodeToUpload.Controls.Add(Me.Label3)
        Me.grpVBACodeToUpload.Controls.Add(Me.Label2)
        Me.grpVBACodeToUpload.Controls.Add(Me.lstStops)
        Me.grpVBACodeToUpload.Controls.Add(Me.lstSystems)
        Me.grpVBACodeToUpload.Controls.Add(Me.lstIndicators)
        Me.grpVBACodeToUpload.Location = New System.Drawing.Point(15, 267)
        Me.grpVBACodeToUpload.Name = "grpVBACodeToUpload"
        Me.grpVBACodeToUpload.Size = New System.Drawing.Size(438, 298)
        Me.grpVBACodeToUpload.TabIndex = 7
        Me.grpVBACodeToUpload.TabStop = False
        Me.grpVBACodeToUpload.Text = "Select VBA code to upload"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(288, 16)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(37, 13)
        Me.Label4.TabIndex = 1
        Me.Label4.Text = "Stops:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(146, 16)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(49, 13)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "Systems:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(3, 16)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(56, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Indicators:"
        '
        'lstStops
        '
        Me.lstStops.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstStops.FormattingEnabled = True
        Me.lstStops.Location = New System.Drawing.Point(291, 32)
        Me.lstStops.Name = "lstStops"
        Me.lstStops.SelectionMode = System.Windows.Forms.SelectionMode.MultiSimple
        Me.lstStops.Size = New System.Drawing.Size(141, 251)
        Me.lstStops.TabIndex = 0
        '
        'lstSystems
        '
        Me.lstSystems.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lstSystems.FormattingEnabled = True
        Me.lstSystems.Location = New System.Drawing.Point(149, 32)
        Me.lstSystems.Name = "lstSystems"
        Me.lstSystems.SelectionMode = System.Windows.Forms.SelectionMode.MultiSimple
        Me.lstSystems.Size = New System.Drawing.Size(136, 251)
        Me.lstSystems.TabIndex = 0
        '
        'lstIndicators
        '
        Me.lstIndicators.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lstIndicators.FormattingEnabled = True
        Me.lstIndicators.Location = New System.Drawing.Point(6, 32)
        Me.lstIndicators.Name = "lstIndicators"
        Me.lstIndicators.SelectionMode = System.Windows.Forms.SelectionMode.MultiSimple
        Me.lstIndicators.Size = New System.Drawing.Size(136, 251)
        Me.lstIndicators.TabIndex = 0
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(12, 43)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(113, 13)
        Me.Label5.TabIndex = 4
        Me.Label5.Text = "OmniVest system type:"
        '
        'cmbSystemType
        '
        Me.cmbSystemType.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbSystemType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSystemType.FormattingEnabled = True
        Me.cmbSystemType.Items.AddRange(New Object() {"Custom", "Breakout", "RTM", "Swing", "Trending"})
        Me.cmbSystemType.Location = New System.Drawing.Point(185, 40)
        Me.cmbSystemType.Name = "cmbSystemType"
        Me.cmbSystemType.Size = New System.Drawing.Size(268, 21)
        Me.cmbSystemType.TabIndex = 5
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(12, 70)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(133, 13)
        Me.Label6.TabIndex = 4
        Me.Label6.Text = "OmniVest system direction:"
        '
        'cmbSystemDirection
        '
        Me.cmbSystemDirection.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbSystemDirection.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSystemDirection.FormattingEnabled = True
        Me.cmbSystemDirection.Items.AddRange(New Object() {"Both", "Long", "Short"})
        Me.cmbSystemDirection.Location = New System.Drawing.Point(185, 67)
        Me.cmbSystemDirection.Name = "cmbSystemDirection"
        Me.cmbSystemDirection.Size = New System.Drawing.Size(268, 21)
        Me.cmbSystemDirection.TabIndex = 5
        '
        'txtOmniVestStrategy
        '
        Me.txtOmniVestStrategy.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtOmniVestStrategy.Location = New System.Drawing.Point(185, 94)
        Me.txtOmniVestStrategy.Name = "txtOmniVestStrategy"
        Me.txtOmniVestStrategy.Size = New System.Drawing.Size(268, 20)
        Me.txtOmniVestStrategy.TabIndex = 2
        '
        'chkCreateOmniVestStrategy
        '
        Me.chkCreateOmniVestStrategy.AutoSize = True
        Me.chkCreateOmniVestStrategy.Checked = True
        Me.chkCreateOmniVestStrategy.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkCreateOmniVestStrategy.Location = New System.Drawing.Point(15, 94)
        Me.chkCreateOmniVestStrategy.Name = "chkCreateOmniVestStrategy"
        Me.chkCreateOmniVestStrategy.Size = New System.Drawing.Size(148, 17)
        Me.chkCreateOmniVestStrategy.TabIndex = 8
        Me.chkCreateOmniVestStrategy.Text = "Create OmniVest strategy:"
        Me.chkCreateOmniVestStrategy.UseVisualStyleBackColor = True
        '
        'txtOmniVestPortfolio
        '
        Me.txtOmniVestPortfolio.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtOmniVestPortfolio.Location = New System.Drawing.Point(185, 120)
        Me.txtOmniVestPortfolio.Name = "txtOmniVestPortfolio"
        Me.txtOmniVestPortfolio.Size = New System.Drawing.Size(268, 20)
        Me.txtOmniVestPortfolio.TabIndex = 2
        '
        'chkCreateOmniVestPortfolio
        '
        Me.chkCreateOmniVestPortfolio.AutoSize = True
        Me.chkCreateOmniVestPortfolio.Checked = True
        Me.chkCreateOmniVestPortfolio.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkCreateOmniVestPortfolio.Location = New System.Drawing.Point(15, 120)
        Me.chkCreateOmniVestPortfolio.Name = "chkCreateOmniVestPortfolio"
        Me.chkCreateOmniVestPortfolio.Size = New System.Drawing.Size(148, 17)
        Me.chkCreateOmniVestPortfolio.TabIndex = 8
        Me.chkCreateOmniVestPortfolio.Text = "Create OmniVest portfolio:"
        Me.chkCreateOmniVestPortfolio.UseVisualStyleBackColor = True
        '
        'chkPrivoTraVBAStrategy
        '
        Me.chkPrivoTraVBAStrategy.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkPrivoTraVBAStrategy.AutoSize = True
        Me.chkPrivoTraVBAStrategy.Location = New System.Drawing.Point(20, 579)
        Me.chkPrivoTraVBAStrategy.Name = "chkPrivoTraVBAStrategy"
        Me.chkPrivoTraVBAStrategy.Size = New System.Drawing.Size(143, 17)
        Me.chkPrivoTraVBAStrategy.TabIndex = 9
        Me.chkPrivoTraVBAStrategy.Text = "PrivoTra VBA strategy"
        Me.chkPrivoTraVBAStrategy.UseVisualStyleBackColor = True
        '
        'frmUploadStrategySettings
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(466, 612)
        Me.Controls.Add(Me.chkPrivoTraVBAStrategy)
        Me.Controls.Add(Me.chkCreateOmniVestPortfolio)
        Me.Controls.Add(Me.chkCreateOmniVestStrategy)
        Me.Controls.Add(Me.grpVBACodeToUpload)
        Me.Controls.Add(Me.grpVBACodeUploadOptions)
        Me.Controls.Add(Me.cmbSystemDirection)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.cmbSystemType)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.cmbStartYear)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cmbSymbolListToRunOn)
        Me.Controls.Add(Me.txtOmniVestPortfolio)
        Me.Controls.Add(Me.txtOmniVestStrategy)
        Me.Controls.Add(Me.txtServerStrategyName)
        Me.Controls.Add(Me.lblSymbolListToRunOn)
        Me.Controls.Add(Me.lblServerStrategyName)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmUploadStrategySettings"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Upload Strategy Settings"
        Me.grpVBACodeUploadOptions.ResumeLayout(False)
        Me.grpVBACodeUploadOptions.PerformLayout()
        Me.grpVBACodeToUpload.ResumeLayout(False)
        Me.grpVBACodeToUpload.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents lblServerStrategyName As System.Windows.Forms.Label
    Friend WithEvents txtServerStrategyName As System.Windows.Forms.TextBox
    Friend WithEvents lblSymbolListToRunOn As System.Windows.Forms.Label
    Friend WithEvents cmbSymbolListToRunOn As System.Windows.Forms.ComboBox
    Friend WithEvents cmbStartYear As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents grpVBACodeUploadOptions As System.Windows.Forms.GroupBox
    Friend WithEvents optSelectVBACodeToUpload As System.Windows.Forms.RadioButton
    Friend WithEvents optUploadAllVBACode As System.Windows.Forms.RadioButton
    Friend WithEvents grpVBACodeToUpload As System.Windows.Forms.GroupBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lstStops As System.Windows.Forms.ListBox
    Friend WithEvents lstSystems As System.Windows.Forms.ListBox
    Friend WithEvents lstIndicators As System.Windows.Forms.ListBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents cmbSystemType As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cmbSystemDirection As System.Windows.Forms.ComboBox
    Friend WithEvents txtOmniVestStrategy As System.Windows.Forms.TextBox
    Friend WithEvents chkCreateOmniVestStrategy As System.Windows.Forms.CheckBox
    Friend WithEvents txtOmniVestPortfolio As System.Windows.Forms.TextBox
    Friend WithEvents chkCreateOmniVestPortfolio As System.Windows.Forms.CheckBox
    Friend WithEvents chkPrivoTraVBAStrategy As System.Windows.Forms.CheckBox
End Class
