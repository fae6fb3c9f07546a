<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFulcrumSettings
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.chkTradingCushion = New System.Windows.Forms.CheckBox
        Me.txtTradingCushion = New System.Windows.Forms.TextBox
        Me.cboTradingUnit = New System.Windows.Forms.ComboBox
        Me.chkFulcrumCushion = New System.Windows.Forms.CheckBox
        Me.txtFulcrumCushion = New System.Windows.Forms.TextBox
        Me.cboFulcrumUnit = New System.Windows.Forms.ComboBox
        Me.lblATR = New System.Windows.Forms.Label
        Me.txtATR = New System.Windows.Forms.TextBox
        Me.lblArmedRule = New System.Windows.Forms.Label
        Me.cboArmedRule = New System.Windows.Forms.ComboBox
        Me.lblTradeRule = New System.Windows.Forms.Label
        Me.cboTradeRule = New System.Windows.Forms.ComboBox
        Me.lblTradeCondition = New System.Windows.Forms.Label
        Me.cboTradeCondition = New System.Windows.Forms.ComboBox
        Me.lblPeriods = New System.Windows.Forms.Label
        Me.txtPeriods = New System.Windows.Forms.TextBox
        Me.chkAlwaysActive = New System.Windows.Forms.CheckBox
        Me.lblReactivate = New System.Windows.Forms.Label
        Me.txtReactivate = New System.Windows.Forms.TextBox
        Me.chkAdjustPosition = New System.Windows.Forms.CheckBox
        Me.chkRespectDirection = New System.Windows.Forms.CheckBox
        Me.chkArmWithinZone = New System.Windows.Forms.CheckBox
        Me.lblPositionLong = New System.Windows.Forms.Label
        Me.txtPositionLong = New System.Windows.Forms.TextBox
        Me.lblPositionShort = New System.Windows.Forms.Label
        Me.txtPositionShort = New System.Windows.Forms.TextBox
        Me.lblQuantity = New System.Windows.Forms.Label
        Me.txtQuantity = New System.Windows.Forms.TextBox
        Me.lblTemplate = New System.Windows.Forms.Label
        Me.cboTemplate = New System.Windows.Forms.ComboBox
        Me.cmdTradePlan = New System.Windows.Forms.Button
        Me.cmdOK = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        Me.chkTradingCushion.Location = New System.Drawing.Point(8, 8)
        Me.chkTradingCushion.Size = New System.Drawing.Size(150, 20)
        Me.chkTradingCushion.Name = "chkTradingCushion"
        Me.chkTradingCushion.TabIndex = 0
        Me.txtTradingCushion.Location = New System.Drawing.Point(160, 8)
        Me.txtTradingCushion.Size = New System.Drawing.Size(60, 20)
        Me.txtTradingCushion.Name = "txtTradingCushion"
        Me.txtTradingCushion.TabIndex = 1
        Me.cboTradingUnit.Location = New System.Drawing.Point(226, 8)
        Me.cboTradingUnit.Size = New System.Drawing.Size(90, 21)
        Me.cboTradingUnit.Name = "cboTradingUnit"
        Me.cboTradingUnit.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTradingUnit.TabIndex = 2
        Me.chkFulcrumCushion.Location = New System.Drawing.Point(8, 35)
        Me.chkFulcrumCushion.Size = New System.Drawing.Size(150, 20)
        Me.chkFulcrumCushion.Name = "chkFulcrumCushion"
        Me.chkFulcrumCushion.TabIndex = 3
        Me.txtFulcrumCushion.Location = New System.Drawing.Point(160, 35)
        Me.txtFulcrumCushion.Size = New System.Drawing.Size(60, 20)
        Me.txtFulcrumCushion.Name = "txtFulcrumCushion"
        Me.txtFulcrumCushion.TabIndex = 4
        Me.cboFulcrumUnit.Location = New System.Drawing.Point(226, 35)
        Me.cboFulcrumUnit.Size = New System.Drawing.Size(90, 21)
        Me.cboFulcrumUnit.Name = "cboFulcrumUnit"
        Me.cboFulcrumUnit.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFulcrumUnit.TabIndex = 5
        Me.lblATR.Location = New System.Drawing.Point(8, 65)
        Me.lblATR.Size = New System.Drawing.Size(150, 16)
        Me.lblATR.Name = "lblATR"
        Me.txtATR.Location = New System.Drawing.Point(160, 62)
        Me.txtATR.Size = New System.Drawing.Size(60, 20)
        Me.txtATR.Name = "txtATR"
        Me.txtATR.TabIndex = 6
        Me.lblArmedRule.Location = New System.Drawing.Point(8, 92)
        Me.lblArmedRule.Size = New System.Drawing.Size(150, 16)
        Me.lblArmedRule.Name = "lblArmedRule"
        Me.cboArmedRule.Location = New System.Drawing.Point(160, 89)
        Me.cboArmedRule.Size = New System.Drawing.Size(220, 21)
        Me.cboArmedRule.Name = "cboArmedRule"
        Me.cboArmedRule.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboArmedRule.TabIndex = 7
        Me.lblTradeRule.Location = New System.Drawing.Point(8, 119)
        Me.lblTradeRule.Size = New System.Drawing.Size(150, 16)
        Me.lblTradeRule.Name = "lblTradeRule"
        Me.cboTradeRule.Location = New System.Drawing.Point(160, 116)
        Me.cboTradeRule.Size = New System.Drawing.Size(220, 21)
        Me.cboTradeRule.Name = "cboTradeRule"
        Me.cboTradeRule.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTradeRule.TabIndex = 8
        Me.lblTradeCondition.Location = New System.Drawing.Point(8, 146)
        Me.lblTradeCondition.Size = New System.Drawing.Size(150, 16)
        Me.lblTradeCondition.Name = "lblTradeCondition"
        Me.cboTradeCondition.Location = New System.Drawing.Point(160, 143)
        Me.cboTradeCondition.Size = New System.Drawing.Size(156, 21)
        Me.cboTradeCondition.Name = "cboTradeCondition"
        Me.cboTradeCondition.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTradeCondition.TabIndex = 9
        Me.lblPeriods.Location = New System.Drawing.Point(8, 173)
        Me.lblPeriods.Size = New System.Drawing.Size(150, 16)
        Me.lblPeriods.Name = "lblPeriods"
        Me.txtPeriods.Location = New System.Drawing.Point(160, 170)
        Me.txtPeriods.Size = New System.Drawing.Size(60, 20)
        Me.txtPeriods.Name = "txtPeriods"
        Me.txtPeriods.TabIndex = 10
        Me.chkAlwaysActive.Location = New System.Drawing.Point(226, 170)
        Me.chkAlwaysActive.Size = New System.Drawing.Size(154, 20)
        Me.chkAlwaysActive.Name = "chkAlwaysActive"
        Me.chkAlwaysActive.TabIndex = 11
        Me.lblReactivate.Location = New System.Drawing.Point(8, 200)
        Me.lblReactivate.Size = New System.Drawing.Size(150, 16)
        Me.lblReactivate.Name = "lblReactivate"
        Me.txtReactivate.Location = New System.Drawing.Point(160, 197)
        Me.txtReactivate.Size = New System.Drawing.Size(60, 20)
        Me.txtReactivate.Name = "txtReactivate"
        Me.txtReactivate.TabIndex = 12
        Me.chkAdjustPosition.Location = New System.Drawing.Point(8, 224)
        Me.chkAdjustPosition.Size = New System.Drawing.Size(372, 20)
        Me.chkAdjustPosition.Name = "chkAdjustPosition"
        Me.chkAdjustPosition.TabIndex = 13
        Me.chkRespectDirection.Location = New System.Drawing.Point(8, 248)
        Me.chkRespectDirection.Size = New System.Drawing.Size(372, 20)
        Me.chkRespectDirection.Name = "chkRespectDirection"
        Me.chkRespectDirection.TabIndex = 14
        Me.chkArmWithinZone.Location = New System.Drawing.Point(8, 272)
        Me.chkArmWithinZone.Size = New System.Drawing.Size(372, 20)
        Me.chkArmWithinZone.Name = "chkArmWithinZone"
        Me.chkArmWithinZone.TabIndex = 15
        Me.lblPositionLong.Location = New System.Drawing.Point(8, 302)
        Me.lblPositionLong.Size = New System.Drawing.Size(150, 16)
        Me.lblPositionLong.Name = "lblPositionLong"
        Me.txtPositionLong.Location = New System.Drawing.Point(160, 299)
        Me.txtPositionLong.Size = New System.Drawing.Size(220, 20)
        Me.txtPositionLong.Name = "txtPositionLong"
        Me.txtPositionLong.TabIndex = 16
        Me.lblPositionShort.Location = New System.Drawing.Point(8, 329)
        Me.lblPositionShort.Size = New System.Drawing.Size(150, 16)
        Me.lblPositionShort.Name = "lblPositionShort"
        Me.txtPositionShort.Location = New System.Drawing.Point(160, 326)
        Me.txtPositionShort.Size = New System.Drawing.Size(220, 20)
        Me.txtPositionShort.Name = "txtPositionShort"
        Me.txtPositionShort.TabIndex = 17
        Me.lblQuantity.Location = New System.Drawing.Point(8, 356)
        Me.lblQuantity.Size = New System.Drawing.Size(150, 16)
        Me.lblQuantity.Name = "lblQuantity"
        Me.txtQuantity.Location = New System.Drawing.Point(160, 353)
        Me.txtQuantity.Size = New System.Drawing.Size(60, 20)
        Me.txtQuantity.Name = "txtQuantity"
        Me.txtQuantity.TabIndex = 18
        Me.lblTemplate.Location = New System.Drawing.Point(8, 383)
        Me.lblTemplate.Size = New System.Drawing.Size(150, 16)
        Me.lblTemplate.Name = "lblTemplate"
        Me.cboTemplate.Location = New System.Drawing.Point(160, 380)
        Me.cboTemplate.Size = New System.Drawing.Size(220, 21)
        Me.cboTemplate.Name = "cboTemplate"
        Me.cboTemplate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTemplate.TabIndex = 19
        Me.cmdTradePlan.Location = New System.Drawing.Point(160, 379)
        Me.cmdTradePlan.Size = New System.Drawing.Size(120, 24)
        Me.cmdTradePlan.Name = "cmdTradePlan"
        Me.cmdTradePlan.TabIndex = 20
        Me.cmdOK.Location = New System.Drawing.Point(196, 414)
        Me.cmdOK.Size = New System.Drawing.Size(90, 24)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.TabIndex = 21
        Me.cmdCancel.Location = New System.Drawing.Point(290, 414)
        Me.cmdCancel.Size = New System.Drawing.Size(90, 24)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.TabIndex = 22
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        '
        'frmFulcrumSettings
        '
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(388, 446)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.chkTradingCushion, Me.txtTradingCushion, Me.cboTradingUnit, Me.chkFulcrumCushion, Me.txtFulcrumCushion, Me.cboFulcrumUnit, Me.lblATR, Me.txtATR, Me.lblArmedRule, Me.cboArmedRule, Me.lblTradeRule, Me.cboTradeRule, Me.lblTradeCondition, Me.cboTradeCondition, Me.lblPeriods, Me.txtPeriods, Me.chkAlwaysActive, Me.lblReactivate, Me.txtReactivate, Me.chkAdjustPosition, Me.chkRespectDirection, Me.chkArmWithinZone, Me.lblPositionLong, Me.txtPositionLong, Me.lblPositionShort, Me.txtPositionShort, Me.lblQuantity, Me.txtQuantity, Me.lblTemplate, Me.cboTemplate, Me.cmdTradePlan, Me.cmdOK, Me.cmdCancel})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmFulcrumSettings"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents chkTradingCushion As System.Windows.Forms.CheckBox
    Friend WithEvents txtTradingCushion As System.Windows.Forms.TextBox
    Friend WithEvents cboTradingUnit As System.Windows.Forms.ComboBox
    Friend WithEvents chkFulcrumCushion As System.Windows.Forms.CheckBox
    Friend WithEvents txtFulcrumCushion As System.Windows.Forms.TextBox
    Friend WithEvents cboFulcrumUnit As System.Windows.Forms.ComboBox
    Friend WithEvents lblATR As System.Windows.Forms.Label
    Friend WithEvents txtATR As System.Windows.Forms.TextBox
    Friend WithEvents lblArmedRule As System.Windows.Forms.Label
    Friend WithEvents cboArmedRule As System.Windows.Forms.ComboBox
    Friend WithEvents lblTradeRule As System.Windows.Forms.Label
    Friend WithEvents cboTradeRule As System.Windows.Forms.ComboBox
    Friend WithEvents lblTradeCondition As System.Windows.Forms.Label
    Friend WithEvents cboTradeCondition As System.Windows.Forms.ComboBox
    Friend WithEvents lblPeriods As System.Windows.Forms.Label
    Friend WithEvents txtPeriods As System.Windows.Forms.TextBox
    Friend WithEvents chkAlwaysActive As System.Windows.Forms.CheckBox
    Friend WithEvents lblReactivate As System.Windows.Forms.Label
    Friend WithEvents txtReactivate As System.Windows.Forms.TextBox
    Friend WithEvents chkAdjustPosition As System.Windows.Forms.CheckBox
    Friend WithEvents chkRespectDirection As System.Windows.Forms.CheckBox
    Friend WithEvents chkArmWithinZone As System.Windows.Forms.CheckBox
    Friend WithEvents lblPositionLong As System.Windows.Forms.Label
    Friend WithEvents txtPositionLong As System.Windows.Forms.TextBox
    Friend WithEvents lblPositionShort As System.Windows.Forms.Label
    Friend WithEvents txtPositionShort As System.Windows.Forms.TextBox
    Friend WithEvents lblQuantity As System.Windows.Forms.Label
    Friend WithEvents txtQuantity As System.Windows.Forms.TextBox
    Friend WithEvents lblTemplate As System.Windows.Forms.Label
    Friend WithEvents cboTemplate As System.Windows.Forms.ComboBox
    Friend WithEvents cmdTradePlan As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
End Class
