<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAccountSetup
    Inherits ZenveLor.frmBase

    Friend WithEvents fraCommissions As System.Windows.Forms.GroupBox
    Private WithEvents ctlCommissions As New VelnoMex.ctlCommissions
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <Global.System.Diagnostics.DebuggerStepThrough()> _
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents fraAccountDetails As System.Windows.Forms.GroupBox
    Friend WithEvents lblAccountName As System.Windows.Forms.Label
    Friend WithEvents txtAccountName As System.Windows.Forms.TextBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents optAccountTypeTaxable As System.Windows.Forms.RadioButton
    Friend WithEvents optAccountTypeTaxDef As System.Windows.Forms.RadioButton
    Friend WithEvents optAccountTypePaper As System.Windows.Forms.RadioButton
    Friend WithEvents fraType As System.Windows.Forms.GroupBox
    Friend WithEvents fraAccountInfo As System.Windows.Forms.GroupBox
    Friend WithEvents lblMaxMargin As System.Windows.Forms.Label
    Friend WithEvents lblOpenBalance As System.Windows.Forms.Label
    Friend WithEvents cmdOk As System.Windows.Forms.Button
    Friend WithEvents txtMaxMargin As System.Windows.Forms.TextBox
    Friend WithEvents txtOpeningBalance As System.Windows.Forms.TextBox
    Friend WithEvents lblMargin As System.Windows.Forms.Label
    Friend WithEvents txtAccountNumber As System.Windows.Forms.TextBox
    Friend WithEvents lblAccountNumber As System.Windows.Forms.Label
    Friend WithEvents chkManualCheck As System.Windows.Forms.CheckBox
    Friend WithEvents lblctlCommissions As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.fraAccountDetails = New System.Windows.Forms.GroupBox
        Me.txtAccountNumber = New System.Windows.Forms.TextBox
        Me.lblAccountNumber = New System.Windows.Forms.Label
        Me.txtAccountName = New System.Windows.Forms.TextBox
        Me.lblAccountName = New System.Windows.Forms.Label
        Me.cmdOk = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.fraType = New System.Windows.Forms.GroupBox
        Me.optAccountTypePaper = New System.Windows.Forms.RadioButton
        Me.optAccountTypeTaxDef = New System.Windows.Forms.RadioButton
        Me.optAccountTypeTaxable = New System.Windows.Forms.RadioButton
        Me.lblctlCommissions = New System.Windows.Forms.Label
        Me.fraAccountInfo = New System.Windows.Forms.GroupBox
        Me.chkManualCheck = New System.Windows.Forms.CheckBox
        Me.lblMargin = New System.Windows.Forms.Label
        Me.txtMaxMargin = New System.Windows.Forms.TextBox
        Me.lblMaxMargin = New System.Windows.Forms.Label
        Me.txtOpeningBalance = New System.Windows.Forms.TextBox
        Me.lblOpenBalance = New System.Windows.Forms.Label
        Me.fraCommissions = New System.Windows.Forms.GroupBox
        Me.fraAccountDetails.SuspendLayout()
        Me.fraType.SuspendLayout()
        Me.fraAccountInfo.SuspendLayout()
        Me.fraCommissions.SuspendLayout()
        Me.SuspendLayout()
        '
        'fraAccountDetails
        '
        Me.fraAccountDetails.Controls.Add(Me.txtAccountNumber)
        Me.fraAccountDetails.Controls.Add(Me.lblAccountNumber)
        Me.fraAccountDetails.Controls.Add(Me.txtAccountName)
        Me.fraAccountDetails.Controls.Add(Me.lblAccountName)
        Me.fraAccountDetails.Location = New System.Drawing.Point(4, 4)
        Me.fraAccountDetails.Name = "fraAccountDetails"
        Me.fraAccountDetails.Size = New System.Drawing.Size(216, 76)
        Me.fraAccountDetails.TabIndex = 0
        Me.fraAccountDetails.TabStop = False
        Me.fraAccountDetails.Text = "Account Details"
        '
        'txtAccountNumber
        '
        Me.txtAccountNumber.Location = New System.Drawing.Point(96, 48)
        Me.txtAccountNumber.Name = "txtAccountNumber"
        Me.txtAccountNumber.Size = New System.Drawing.Size(112, 20)
        Me.txtAccountNumber.TabIndex = 3
        '
        'lblAccountNumber
        '
        Me.lblAccountNumber.Location = New System.Drawing.Point(4, 50)
        Me.lblAccountNumber.Name = "lblAccountNumber"
        Me.lblAccountNumber.Size = New System.Drawing.Size(92, 16)
        Me.lblAccountNumber.TabIndex = 2
        Me.lblAccountNumber.Text = "Account Number:"
        '
        'txtAccountName
        '
        Me.txtAccountName.Location = New System.Drawing.Point(96, 20)
        Me.txtAccountName.Name = "txtAccountName"
        Me.txtAccountName.Size = New System.Drawing.Size(112, 20)
        Me.txtAccountName.TabIndex = 1
        '
        'lblAccountName
        '
        Me.lblAccountName.Location = New System.Drawing.Point(4, 22)
        Me.lblAccountName.Name = "lblAccountName"
        Me.lblAccountName.Size = New System.Drawing.Size(84, 16)
        Me.lblAccountName.TabIndex = 0
        Me.lblAccountName.Text = "Account Name:"
        '
        'cmdOk
        '
        Me.cmdOk.Location = New System.Drawing.Point(361, 336)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.Size = New System.Drawing.Size(64, 24)
        Me.cmdOk.TabIndex = 6
        Me.cmdOk.Text = "&OK"
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(289, 336)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(64, 24)
        Me.cmdCancel.TabIndex = 5
        Me.cmdCancel.Text = "&Cancel"
        '
        'fraType
        '
        Me.fraType.Controls.Add(Me.optAccountTypePaper)
        Me.fraType.Controls.Add(Me.optAccountTypeTaxDef)
        Me.fraType.Controls.Add(Me.optAccountTypeTaxable)
        Me.fraType.Location = New System.Drawing.Point(4, 80)
        Me.fraType.Name = "fraType"
        Me.fraType.Size = New System.Drawing.Size(216, 44)
        Me.fraType.TabIndex = 2
        Me.fraType.TabStop = False
        Me.fraType.Text = "Type"
        '
        'optAccountTypePaper
        '
        Me.optAccountTypePaper.AutoSize = True
        Me.optAccountTypePaper.Checked = True
        Me.optAccountTypePaper.Location = New System.Drawing.Point(160, 20)
        Me.optAccountTypePaper.Name = "optAccountTypePaper"
        Me.optAccountTypePaper.Size = New System.Drawing.Size(53, 17)
        Me.optAccountTypePaper.TabIndex = 2
        Me.optAccountTypePaper.TabStop = True
        Me.optAccountTypePaper.Text = "Paper"
        '
        'optAccountTypeTaxDef
        '
        Me.optAccountTypeTaxDef.Location = New System.Drawing.Point(68, 20)
        Me.optAccountTypeTaxDef.Name = "optAccountTypeTaxDef"
        Me.optAccountTypeTaxDef.Size = New System.Drawing.Size(92, 16)
        Me.optAccountTypeTaxDef.TabIndex = 1
        Me.optAccountTypeTaxDef.Text = "Tax-Deferred"
        '
        'optAccountTypeTaxable
        '
        Me.optAccountTypeTaxable.Location = New System.Drawing.Point(4, 20)
        Me.optAccountTypeTaxable.Name = "optAccountTypeTaxable"
        Me.optAccountTypeTaxable.Size = New System.Drawing.Size(64, 16)
        Me.optAccountTypeTaxable.TabIndex = 0
        Me.optAccountTypeTaxable.Text = "Taxable"
        '
        'lblctlCommissions
        '
        Me.lblctlCommissions.Location = New System.Drawing.Point(5, 13)
        Me.lblctlCommissions.Name = "lblctlCommissions"
        Me.lblctlCommissions.Size = New System.Drawing.Size(410, 187)
        Me.lblctlCommissions.TabIndex = 1
        Me.lblctlCommissions.Text = "ctlCommissions"
        Me.lblctlCommissions.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblctlCommissions.Visible = False
        '
        'fraAccountInfo
        '
        Me.fraAccountInfo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraAccountInfo.Controls.Add(Me.chkManualCheck)
        Me.fraAccountInfo.Controls.Add(Me.lblMargin)
        Me.fraAccountInfo.Controls.Add(Me.txtMaxMargin)
        Me.fraAccountInfo.Controls.Add(Me.lblMaxMargin)
        Me.fraAccountInfo.Controls.Add(Me.txtOpeningBalance)
        Me.fraAccountInfo.Controls.Add(Me.lblOpenBalance)
        Me.fraAccountInfo.Location = New System.Drawing.Point(224, 4)
        Me.fraAccountInfo.Name = "fraAccountInfo"
        Me.fraAccountInfo.Size = New System.Drawing.Size(200, 120)
        Me.fraAccountInfo.TabIndex = 1
        Me.fraAccountInfo.TabStop = False
        Me.fraAccountInfo.Text = "Account Information"
        '
        'chkManualCheck
        '
        Me.chkManualCheck.Location = New System.Drawing.Point(6, 96)
        Me.chkManualCheck.Name = "chkManualCheck"
        Me.chkManualCheck.Size = New System.Drawing.Size(192, 16)
        Me.chkManualCheck.TabIndex = 12
        Me.chkManualCheck.Text = "Require Order Confirmation"
        '
        'lblMargin
        '
        Me.lblMargin.Location = New System.Drawing.Point(176, 52)
        Me.lblMargin.Name = "lblMargin"
        Me.lblMargin.Size = New System.Drawing.Size(16, 16)
        Me.lblMargin.TabIndex = 4
        Me.lblMargin.Text = "%"
        '
        'txtMaxMargin
        '
        Me.txtMaxMargin.Location = New System.Drawing.Point(108, 50)
        Me.txtMaxMargin.MaxLength = 15
        Me.txtMaxMargin.Name = "txtMaxMargin"
        Me.txtMaxMargin.Size = New System.Drawing.Size(64, 20)
        Me.txtMaxMargin.TabIndex = 3
        Me.txtMaxMargin.Text = "50"
        Me.txtMaxMargin.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblMaxMargin
        '
        Me.lblMaxMargin.Location = New System.Drawing.Point(4, 52)
        Me.lblMaxMargin.Name = "lblMaxMargin"
        Me.lblMaxMargin.Size = New System.Drawing.Size(80, 16)
        Me.lblMaxMargin.TabIndex = 2
        Me.lblMaxMargin.Text = "Max Margin:"
        '
        'txtOpeningBalance
        '
        Me.txtOpeningBalance.Location = New System.Drawing.Point(108, 20)
        Me.txtOpeningBalance.MaxLength = 15
        Me.txtOpeningBalance.Name = "txtOpeningBalance"
        Me.txtOpeningBalance.Size = New System.Drawing.Size(64, 20)
        Me.txtOpeningBalance.TabIndex = 1
        Me.txtOpeningBalance.Text = "100000"
        Me.txtOpeningBalance.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblOpenBalance
        '
        Me.lblOpenBalance.Location = New System.Drawing.Point(4, 22)
        Me.lblOpenBalance.Name = "lblOpenBalance"
        Me.lblOpenBalance.Size = New System.Drawing.Size(96, 16)
        Me.lblOpenBalance.TabIndex = 0
        Me.lblOpenBalance.Text = "Opening Balance:"
        '
        'fraCommissions
        '
        Me.fraCommissions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.fraCommissions.Controls.Add(Me.lblctlCommissions)
        Me.fraCommissions.Location = New System.Drawing.Point(3, 124)
        Me.fraCommissions.Name = "fraCommissions"
        Me.fraCommissions.Size = New System.Drawing.Size(421, 206)
        Me.fraCommissions.TabIndex = 7
        Me.fraCommissions.TabStop = False
        Me.fraCommissions.Text = "Commissions"
        '
        'frmAccountSetup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.ClientSize = New System.Drawing.Size(427, 361)
        Me.Controls.Add(Me.fraCommissions)
        Me.Controls.Add(Me.fraAccountInfo)
        Me.Controls.Add(Me.fraType)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.fraAccountDetails)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmAccountSetup"
        Me.Text = ""
        Me.fraAccountDetails.ResumeLayout(False)
        Me.fraAccountDetails.PerformLayout()
        Me.fraType.ResumeLayout(False)
        Me.fraType.PerformLayout()
        Me.fraAccountInfo.ResumeLayout(False)
        Me.fraAccountInfo.PerformLayout()
        Me.fraCommissions.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
