<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTradePlanEditor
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
        Me.lblName = New System.Windows.Forms.Label
        Me.txtName = New System.Windows.Forms.TextBox
        Me.lblTarget = New System.Windows.Forms.Label
        Me.cboTarget = New System.Windows.Forms.ComboBox
        Me.lblEntry = New System.Windows.Forms.Label
        Me.cboEntry = New System.Windows.Forms.ComboBox
        Me.lblSide = New System.Windows.Forms.Label
        Me.cboSide = New System.Windows.Forms.ComboBox
        Me.chkCopyLong = New System.Windows.Forms.CheckBox
        Me.lblSteps = New System.Windows.Forms.Label
        Me.lstSteps = New System.Windows.Forms.ListBox
        Me.cmdAddStep = New System.Windows.Forms.Button
        Me.cmdRemoveStep = New System.Windows.Forms.Button
        Me.lblConditions = New System.Windows.Forms.Label
        Me.lstConditions = New System.Windows.Forms.ListBox
        Me.cmdAddCondition = New System.Windows.Forms.Button
        Me.cmdRemoveCondition = New System.Windows.Forms.Button
        Me.lblConditionType = New System.Windows.Forms.Label
        Me.cboConditionType = New System.Windows.Forms.ComboBox
        Me.lblStop = New System.Windows.Forms.Label
        Me.cboStop = New System.Windows.Forms.ComboBox
        Me.grdStopParams = New System.Windows.Forms.DataGridView
        Me.lblNextStep = New System.Windows.Forms.Label
        Me.cboNextStep = New System.Windows.Forms.ComboBox
        Me.lblOrders = New System.Windows.Forms.Label
        Me.lstOrders = New System.Windows.Forms.ListBox
        Me.cmdAddOrder = New System.Windows.Forms.Button
        Me.cmdRemoveOrder = New System.Windows.Forms.Button
        Me.lblAction = New System.Windows.Forms.Label
        Me.cboAction = New System.Windows.Forms.ComboBox
        Me.lblOrderType = New System.Windows.Forms.Label
        Me.cboOrderType = New System.Windows.Forms.ComboBox
        Me.lblQuantityPercent = New System.Windows.Forms.Label
        Me.txtQuantityPercent = New System.Windows.Forms.TextBox
        Me.lblStopOffset = New System.Windows.Forms.Label
        Me.txtStopOffset = New System.Windows.Forms.TextBox
        Me.lblLimitOffset = New System.Windows.Forms.Label
        Me.txtLimitOffset = New System.Windows.Forms.TextBox
        Me.lblOffsetUnit = New System.Windows.Forms.Label
        Me.cboOffsetUnit = New System.Windows.Forms.ComboBox
        Me.lblTIF = New System.Windows.Forms.Label
        Me.cboTIF = New System.Windows.Forms.ComboBox
        Me.cmdOK = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        CType(Me.grdStopParams, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'the template's settings
        '
        Me.lblName.Location = New System.Drawing.Point(8, 11)
        Me.lblName.Size = New System.Drawing.Size(60, 16)
        Me.lblName.Name = "lblName"
        Me.txtName.Location = New System.Drawing.Point(70, 8)
        Me.txtName.Size = New System.Drawing.Size(170, 20)
        Me.txtName.Name = "txtName"
        Me.txtName.TabIndex = 0
        Me.lblTarget.Location = New System.Drawing.Point(252, 11)
        Me.lblTarget.Size = New System.Drawing.Size(50, 16)
        Me.lblTarget.Name = "lblTarget"
        Me.cboTarget.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTarget.Location = New System.Drawing.Point(304, 8)
        Me.cboTarget.Size = New System.Drawing.Size(120, 21)
        Me.cboTarget.Name = "cboTarget"
        Me.cboTarget.TabIndex = 1
        Me.lblEntry.Location = New System.Drawing.Point(436, 11)
        Me.lblEntry.Size = New System.Drawing.Size(50, 16)
        Me.lblEntry.Name = "lblEntry"
        Me.cboEntry.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboEntry.Location = New System.Drawing.Point(488, 8)
        Me.cboEntry.Size = New System.Drawing.Size(150, 21)
        Me.cboEntry.Name = "cboEntry"
        Me.cboEntry.TabIndex = 2
        Me.lblSide.Location = New System.Drawing.Point(8, 41)
        Me.lblSide.Size = New System.Drawing.Size(60, 16)
        Me.lblSide.Name = "lblSide"
        Me.cboSide.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboSide.Location = New System.Drawing.Point(70, 38)
        Me.cboSide.Size = New System.Drawing.Size(170, 21)
        Me.cboSide.Name = "cboSide"
        Me.cboSide.TabIndex = 3
        Me.chkCopyLong.Location = New System.Drawing.Point(252, 39)
        Me.chkCopyLong.Size = New System.Drawing.Size(330, 20)
        Me.chkCopyLong.Name = "chkCopyLong"
        Me.chkCopyLong.TabIndex = 4
        '
        'steps
        '
        Me.lblSteps.Location = New System.Drawing.Point(8, 70)
        Me.lblSteps.Size = New System.Drawing.Size(150, 16)
        Me.lblSteps.Name = "lblSteps"
        Me.lstSteps.IntegralHeight = False
        Me.lstSteps.Location = New System.Drawing.Point(8, 88)
        Me.lstSteps.Size = New System.Drawing.Size(150, 250)
        Me.lstSteps.Name = "lstSteps"
        Me.lstSteps.TabIndex = 5
        Me.cmdAddStep.Location = New System.Drawing.Point(8, 344)
        Me.cmdAddStep.Size = New System.Drawing.Size(72, 24)
        Me.cmdAddStep.Name = "cmdAddStep"
        Me.cmdAddStep.TabIndex = 6
        Me.cmdRemoveStep.Location = New System.Drawing.Point(86, 344)
        Me.cmdRemoveStep.Size = New System.Drawing.Size(72, 24)
        Me.cmdRemoveStep.Name = "cmdRemoveStep"
        Me.cmdRemoveStep.TabIndex = 7
        '
        'the step's conditions
        '
        Me.lblConditions.Location = New System.Drawing.Point(168, 70)
        Me.lblConditions.Size = New System.Drawing.Size(230, 16)
        Me.lblConditions.Name = "lblConditions"
        Me.lstConditions.IntegralHeight = False
        Me.lstConditions.Location = New System.Drawing.Point(168, 88)
        Me.lstConditions.Size = New System.Drawing.Size(230, 100)
        Me.lstConditions.Name = "lstConditions"
        Me.lstConditions.TabIndex = 8
        Me.cmdAddCondition.Location = New System.Drawing.Point(168, 192)
        Me.cmdAddCondition.Size = New System.Drawing.Size(112, 24)
        Me.cmdAddCondition.Name = "cmdAddCondition"
        Me.cmdAddCondition.TabIndex = 9
        Me.cmdRemoveCondition.Location = New System.Drawing.Point(286, 192)
        Me.cmdRemoveCondition.Size = New System.Drawing.Size(112, 24)
        Me.cmdRemoveCondition.Name = "cmdRemoveCondition"
        Me.cmdRemoveCondition.TabIndex = 10
        Me.lblConditionType.Location = New System.Drawing.Point(168, 227)
        Me.lblConditionType.Size = New System.Drawing.Size(70, 16)
        Me.lblConditionType.Name = "lblConditionType"
        Me.cboConditionType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboConditionType.Location = New System.Drawing.Point(240, 224)
        Me.cboConditionType.Size = New System.Drawing.Size(158, 21)
        Me.cboConditionType.Name = "cboConditionType"
        Me.cboConditionType.TabIndex = 11
        Me.lblStop.Location = New System.Drawing.Point(168, 254)
        Me.lblStop.Size = New System.Drawing.Size(70, 16)
        Me.lblStop.Name = "lblStop"
        Me.cboStop.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboStop.Location = New System.Drawing.Point(240, 251)
        Me.cboStop.Size = New System.Drawing.Size(158, 21)
        Me.cboStop.Name = "cboStop"
        Me.cboStop.TabIndex = 12
        Me.grdStopParams.AllowUserToAddRows = False
        Me.grdStopParams.AllowUserToDeleteRows = False
        Me.grdStopParams.RowHeadersVisible = False
        Me.grdStopParams.Location = New System.Drawing.Point(168, 278)
        Me.grdStopParams.Size = New System.Drawing.Size(230, 158)
        Me.grdStopParams.Name = "grdStopParams"
        Me.grdStopParams.TabIndex = 13
        Me.lblNextStep.Location = New System.Drawing.Point(168, 445)
        Me.lblNextStep.Size = New System.Drawing.Size(70, 16)
        Me.lblNextStep.Name = "lblNextStep"
        Me.cboNextStep.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboNextStep.Location = New System.Drawing.Point(240, 442)
        Me.cboNextStep.Size = New System.Drawing.Size(158, 21)
        Me.cboNextStep.Name = "cboNextStep"
        Me.cboNextStep.TabIndex = 14
        '
        'the condition's orders
        '
        Me.lblOrders.Location = New System.Drawing.Point(408, 70)
        Me.lblOrders.Size = New System.Drawing.Size(230, 16)
        Me.lblOrders.Name = "lblOrders"
        Me.lstOrders.IntegralHeight = False
        Me.lstOrders.Location = New System.Drawing.Point(408, 88)
        Me.lstOrders.Size = New System.Drawing.Size(230, 100)
        Me.lstOrders.Name = "lstOrders"
        Me.lstOrders.TabIndex = 15
        Me.cmdAddOrder.Location = New System.Drawing.Point(408, 192)
        Me.cmdAddOrder.Size = New System.Drawing.Size(112, 24)
        Me.cmdAddOrder.Name = "cmdAddOrder"
        Me.cmdAddOrder.TabIndex = 16
        Me.cmdRemoveOrder.Location = New System.Drawing.Point(526, 192)
        Me.cmdRemoveOrder.Size = New System.Drawing.Size(112, 24)
        Me.cmdRemoveOrder.Name = "cmdRemoveOrder"
        Me.cmdRemoveOrder.TabIndex = 17
        Me.lblAction.Location = New System.Drawing.Point(408, 227)
        Me.lblAction.Size = New System.Drawing.Size(80, 16)
        Me.lblAction.Name = "lblAction"
        Me.cboAction.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboAction.Location = New System.Drawing.Point(490, 224)
        Me.cboAction.Size = New System.Drawing.Size(148, 21)
        Me.cboAction.Name = "cboAction"
        Me.cboAction.TabIndex = 18
        Me.lblOrderType.Location = New System.Drawing.Point(408, 254)
        Me.lblOrderType.Size = New System.Drawing.Size(80, 16)
        Me.lblOrderType.Name = "lblOrderType"
        Me.cboOrderType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboOrderType.Location = New System.Drawing.Point(490, 251)
        Me.cboOrderType.Size = New System.Drawing.Size(148, 21)
        Me.cboOrderType.Name = "cboOrderType"
        Me.cboOrderType.TabIndex = 19
        Me.lblQuantityPercent.Location = New System.Drawing.Point(408, 281)
        Me.lblQuantityPercent.Size = New System.Drawing.Size(80, 16)
        Me.lblQuantityPercent.Name = "lblQuantityPercent"
        Me.txtQuantityPercent.Location = New System.Drawing.Point(490, 278)
        Me.txtQuantityPercent.Size = New System.Drawing.Size(60, 20)
        Me.txtQuantityPercent.Name = "txtQuantityPercent"
        Me.txtQuantityPercent.TabIndex = 20
        Me.lblTIF.Location = New System.Drawing.Point(556, 281)
        Me.lblTIF.Size = New System.Drawing.Size(30, 16)
        Me.lblTIF.Name = "lblTIF"
        Me.cboTIF.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTIF.Location = New System.Drawing.Point(588, 278)
        Me.cboTIF.Size = New System.Drawing.Size(50, 21)
        Me.cboTIF.Name = "cboTIF"
        Me.cboTIF.TabIndex = 21
        Me.lblStopOffset.Location = New System.Drawing.Point(408, 308)
        Me.lblStopOffset.Size = New System.Drawing.Size(80, 16)
        Me.lblStopOffset.Name = "lblStopOffset"
        Me.txtStopOffset.Location = New System.Drawing.Point(490, 305)
        Me.txtStopOffset.Size = New System.Drawing.Size(60, 20)
        Me.txtStopOffset.Name = "txtStopOffset"
        Me.txtStopOffset.TabIndex = 22
        Me.lblLimitOffset.Location = New System.Drawing.Point(408, 335)
        Me.lblLimitOffset.Size = New System.Drawing.Size(80, 16)
        Me.lblLimitOffset.Name = "lblLimitOffset"
        Me.txtLimitOffset.Location = New System.Drawing.Point(490, 332)
        Me.txtLimitOffset.Size = New System.Drawing.Size(60, 20)
        Me.txtLimitOffset.Name = "txtLimitOffset"
        Me.txtLimitOffset.TabIndex = 23
        Me.lblOffsetUnit.Location = New System.Drawing.Point(556, 308)
        Me.lblOffsetUnit.Size = New System.Drawing.Size(82, 16)
        Me.lblOffsetUnit.Name = "lblOffsetUnit"
        Me.cboOffsetUnit.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboOffsetUnit.Location = New System.Drawing.Point(556, 332)
        Me.cboOffsetUnit.Size = New System.Drawing.Size(82, 21)
        Me.cboOffsetUnit.Name = "cboOffsetUnit"
        Me.cboOffsetUnit.TabIndex = 24
        '
        'OK and Cancel
        '
        Me.cmdOK.Location = New System.Drawing.Point(452, 442)
        Me.cmdOK.Size = New System.Drawing.Size(90, 24)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.TabIndex = 25
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(548, 442)
        Me.cmdCancel.Size = New System.Drawing.Size(90, 24)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.TabIndex = 26
        '
        'frmTradePlanEditor
        '
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(646, 474)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblName, Me.txtName, Me.lblTarget, Me.cboTarget, Me.lblEntry, Me.cboEntry, Me.lblSide, Me.cboSide, Me.chkCopyLong,
            Me.lblSteps, Me.lstSteps, Me.cmdAddStep, Me.cmdRemoveStep, Me.lblConditions, Me.lstConditions, Me.cmdAddCondition, Me.cmdRemoveCondition,
            Me.lblConditionType, Me.cboConditionType, Me.lblStop, Me.cboStop, Me.grdStopParams, Me.lblNextStep, Me.cboNextStep,
            Me.lblOrders, Me.lstOrders, Me.cmdAddOrder, Me.cmdRemoveOrder, Me.lblAction, Me.cboAction, Me.lblOrderType, Me.cboOrderType,
            Me.lblQuantityPercent, Me.txtQuantityPercent, Me.lblTIF, Me.cboTIF, Me.lblStopOffset, Me.txtStopOffset, Me.lblLimitOffset, Me.txtLimitOffset,
            Me.lblOffsetUnit, Me.cboOffsetUnit, Me.cmdOK, Me.cmdCancel})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmTradePlanEditor"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        CType(Me.grdStopParams, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents lblTarget As System.Windows.Forms.Label
    Friend WithEvents cboTarget As System.Windows.Forms.ComboBox
    Friend WithEvents lblEntry As System.Windows.Forms.Label
    Friend WithEvents cboEntry As System.Windows.Forms.ComboBox
    Friend WithEvents lblSide As System.Windows.Forms.Label
    Friend WithEvents cboSide As System.Windows.Forms.ComboBox
    Friend WithEvents chkCopyLong As System.Windows.Forms.CheckBox
    Friend WithEvents lblSteps As System.Windows.Forms.Label
    Friend WithEvents lstSteps As System.Windows.Forms.ListBox
    Friend WithEvents cmdAddStep As System.Windows.Forms.Button
    Friend WithEvents cmdRemoveStep As System.Windows.Forms.Button
    Friend WithEvents lblConditions As System.Windows.Forms.Label
    Friend WithEvents lstConditions As System.Windows.Forms.ListBox
    Friend WithEvents cmdAddCondition As System.Windows.Forms.Button
    Friend WithEvents cmdRemoveCondition As System.Windows.Forms.Button
    Friend WithEvents lblConditionType As System.Windows.Forms.Label
    Friend WithEvents cboConditionType As System.Windows.Forms.ComboBox
    Friend WithEvents lblStop As System.Windows.Forms.Label
    Friend WithEvents cboStop As System.Windows.Forms.ComboBox
    Friend WithEvents grdStopParams As System.Windows.Forms.DataGridView
    Friend WithEvents lblNextStep As System.Windows.Forms.Label
    Friend WithEvents cboNextStep As System.Windows.Forms.ComboBox
    Friend WithEvents lblOrders As System.Windows.Forms.Label
    Friend WithEvents lstOrders As System.Windows.Forms.ListBox
    Friend WithEvents cmdAddOrder As System.Windows.Forms.Button
    Friend WithEvents cmdRemoveOrder As System.Windows.Forms.Button
    Friend WithEvents lblAction As System.Windows.Forms.Label
    Friend WithEvents cboAction As System.Windows.Forms.ComboBox
    Friend WithEvents lblOrderType As System.Windows.Forms.Label
    Friend WithEvents cboOrderType As System.Windows.Forms.ComboBox
    Friend WithEvents lblQuantityPercent As System.Windows.Forms.Label
    Friend WithEvents txtQuantityPercent As System.Windows.Forms.TextBox
    Friend WithEvents lblStopOffset As System.Windows.Forms.Label
    Friend WithEvents txtStopOffset As System.Windows.Forms.TextBox
    Friend WithEvents lblLimitOffset As System.Windows.Forms.Label
    Friend WithEvents txtLimitOffset As System.Windows.Forms.TextBox
    Friend WithEvents lblOffsetUnit As System.Windows.Forms.Label
    Friend WithEvents cboOffsetUnit As System.Windows.Forms.ComboBox
    Friend WithEvents lblTIF As System.Windows.Forms.Label
    Friend WithEvents cboTIF As System.Windows.Forms.ComboBox
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
End Class
