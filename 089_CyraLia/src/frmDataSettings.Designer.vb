<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDataSettings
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.cmbDataServices = New System.Windows.Forms.ComboBox
        Me.lblDatafeed = New System.Windows.Forms.Label
        Me.lblUsername = New System.Windows.Forms.Label
        Me.lblPassword = New System.Windows.Forms.Label
        Me.txtUsername = New System.Windows.Forms.TextBox
        Me.lblMaxSymbols = New System.Windows.Forms.Label
        Me.fraomniData = New System.Windows.Forms.GroupBox
        Me.lblMinutes = New System.Windows.Forms.Label
        Me.txtMinutes = New System.Windows.Forms.TextBox
        Me.chkDownloadEOD = New System.Windows.Forms.CheckBox
        Me.chkOnDemand = New System.Windows.Forms.CheckBox
        Me.cmbBatchSymbolTypes = New System.Windows.Forms.ComboBox
        Me.optOmnidataEOD = New System.Windows.Forms.RadioButton
        Me.optOmnidataRT = New System.Windows.Forms.RadioButton
        Me.cmdOk = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.txtPassword = New System.Windows.Forms.TextBox
        Me.txtMaxNumSymbols = New System.Windows.Forms.TextBox
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.fraomniData.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmbDataServices
        '
        Me.cmbDataServices.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDataServices.FormattingEnabled = True
        Me.cmbDataServices.Location = New System.Drawing.Point(155, 3)
        Me.cmbDataServices.Name = "cmbDataServices"
        Me.cmbDataServices.Size = New System.Drawing.Size(132, 21)
        Me.cmbDataServices.TabIndex = 1
        '
        'lblDatafeed
        '
        Me.lblDatafeed.AutoSize = True
        Me.lblDatafeed.Location = New System.Drawing.Point(1, 6)
        Me.lblDatafeed.Name = "lblDatafeed"
        Me.lblDatafeed.Size = New System.Drawing.Size(60, 13)
        Me.lblDatafeed.TabIndex = 0
        Me.lblDatafeed.Text = "Data Feed:"
        '
        'lblUsername
        '
        Me.lblUsername.AutoSize = True
        Me.lblUsername.Location = New System.Drawing.Point(1, 29)
        Me.lblUsername.Name = "lblUsername"
        Me.lblUsername.Size = New System.Drawing.Size(58, 13)
        Me.lblUsername.TabIndex = 2
        Me.lblUsername.Text = "Username:"
        '
        'lblPassword
        '
        Me.lblPassword.AutoSize = True
        Me.lblPassword.Location = New System.Drawing.Point(1, 53)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(56, 13)
        Me.lblPassword.TabIndex = 4
        Me.lblPassword.Text = "Password:"
        '
        'txtUsername
        '
        Me.txtUsername.Location = New System.Drawing.Point(155, 29)
        Me.txtUsername.Name = "txtUsername"
        Me.txtUsername.Size = New System.Drawing.Size(76, 20)
        Me.txtUsername.TabIndex = 3
        '
        'lblMaxSymbols
        '
        Me.lblMaxSymbols.AutoSize = True
        Me.lblMaxSymbols.Location = New System.Drawing.Point(1, 79)
        Me.lblMaxSymbols.Name = "lblMaxSymbols"
        Me.lblMaxSymbols.Size = New System.Drawing.Size(144, 13)
        Me.lblMaxSymbols.TabIndex = 6
        Me.lblMaxSymbols.Text = "Maximum number of symbols:"
        '
        'fraomniData
        '
        Me.fraomniData.Controls.Add(Me.lblMinutes)
        Me.fraomniData.Controls.Add(Me.txtMinutes)
        Me.fraomniData.Controls.Add(Me.chkDownloadEOD)
        Me.fraomniData.Controls.Add(Me.chkOnDemand)
        Me.fraomniData.Controls.Add(Me.cmbBatchSymbolTypes)
        Me.fraomniData.Controls.Add(Me.optOmnidataEOD)
        Me.fraomniData.Controls.Add(Me.optOmnidataRT)
        Me.fraomniData.Location = New System.Drawing.Point(4, 102)
        Me.fraomniData.Name = "fraomniData"
        Me.fraomniData.Size = New System.Drawing.Size(290, 115)
        Me.fraomniData.TabIndex = 8
        Me.fraomniData.TabStop = False
        Me.fraomniData.Text = "OmniData"
        '
        'lblMinutes
        '
        Me.lblMinutes.AutoSize = True
        Me.lblMinutes.Location = New System.Drawing.Point(240, 88)
        Me.lblMinutes.Name = "lblMinutes"
        Me.lblMinutes.Size = New System.Drawing.Size(43, 13)
        Me.lblMinutes.TabIndex = 6
        Me.lblMinutes.Text = "minutes"
        '
        'txtMinutes
        '
        Me.txtMinutes.Location = New System.Drawing.Point(211, 85)
        Me.txtMinutes.Name = "txtMinutes"
        Me.txtMinutes.Size = New System.Drawing.Size(27, 20)
        Me.txtMinutes.TabIndex = 5
        '
        'chkDownloadEOD
        '
        Me.chkDownloadEOD.AutoSize = True
        Me.chkDownloadEOD.Location = New System.Drawing.Point(24, 87)
        Me.chkDownloadEOD.Name = "chkDownloadEOD"
        Me.chkDownloadEOD.Size = New System.Drawing.Size(190, 17)
        Me.chkDownloadEOD.TabIndex = 4
        Me.chkDownloadEOD.Text = "&Automatically download data every"
        Me.chkDownloadEOD.UseVisualStyleBackColor = True
        '
        'chkOnDemand
        '
        Me.chkOnDemand.AutoSize = True
        Me.chkOnDemand.Location = New System.Drawing.Point(24, 65)
        Me.chkOnDemand.Name = "chkOnDemand"
        Me.chkOnDemand.Size = New System.Drawing.Size(148, 17)
        Me.chkOnDemand.TabIndex = 3
        Me.chkOnDemand.Text = "On-Demand Downloading"
        Me.chkOnDemand.UseVisualStyleBackColor = True
        '
        'cmbBatchSymbolTypes
        '
        Me.cmbBatchSymbolTypes.FormattingEnabled = True
        Me.cmbBatchSymbolTypes.Location = New System.Drawing.Point(151, 39)
        Me.cmbBatchSymbolTypes.Name = "cmbBatchSymbolTypes"
        Me.cmbBatchSymbolTypes.Size = New System.Drawing.Size(132, 21)
        Me.cmbBatchSymbolTypes.TabIndex = 2
        '
        'optOmnidataEOD
        '
        Me.optOmnidataEOD.AutoSize = True
        Me.optOmnidataEOD.Location = New System.Drawing.Point(6, 42)
        Me.optOmnidataEOD.Name = "optOmnidataEOD"
        Me.optOmnidataEOD.Size = New System.Drawing.Size(104, 17)
        Me.optOmnidataEOD.TabIndex = 1
        Me.optOmnidataEOD.Text = "Batch Download"
        Me.optOmnidataEOD.UseVisualStyleBackColor = True
        '
        'optOmnidataRT
        '
        Me.optOmnidataRT.AutoSize = True
        Me.optOmnidataRT.Checked = True
        Me.optOmnidataRT.Location = New System.Drawing.Point(6, 19)
        Me.optOmnidataRT.Name = "optOmnidataRT"
        Me.optOmnidataRT.Size = New System.Drawing.Size(73, 17)
        Me.optOmnidataRT.TabIndex = 0
        Me.optOmnidataRT.TabStop = True
        Me.optOmnidataRT.Text = "Real Time"
        Me.optOmnidataRT.UseVisualStyleBackColor = True
        '
        'cmdOk
        '
        Me.cmdOk.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOk.Location = New System.Drawing.Point(226, 223)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.Size = New System.Drawing.Size(68, 23)
        Me.cmdOk.TabIndex = 10
        Me.cmdOk.Text = "&OK"
        Me.cmdOk.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(155, 223)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(68, 23)
        Me.cmdCancel.TabIndex = 9
        Me.cmdCancel.Text = "&Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(155, 53)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(76, 20)
        Me.txtPassword.TabIndex = 5
        Me.txtPassword.UseSystemPasswordChar = True
        '
        'txtMaxNumSymbols
        '
        Me.txtMaxNumSymbols.Location = New System.Drawing.Point(155, 79)
        Me.txtMaxNumSymbols.Name = "txtMaxNumSymbols"
        Me.txtMaxNumSymbols.Size = New System.Drawing.Size(76, 20)
        Me.txtMaxNumSymbols.TabIndex = 7
        '
        'frmDataSettings
        '
        Me.AcceptButton = Me.cmdOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(298, 248)
        Me.Controls.Add(Me.txtMaxNumSymbols)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.fraomniData)
        Me.Controls.Add(Me.lblMaxSymbols)
        Me.Controls.Add(Me.txtUsername)
        Me.Controls.Add(Me.lblPassword)
        Me.Controls.Add(Me.lblUsername)
        Me.Controls.Add(Me.lblDatafeed)
        Me.Controls.Add(Me.cmbDataServices)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "frmDataSettings"
        Me.Text = "Data Settings"
        Me.fraomniData.ResumeLayout(False)
        Me.fraomniData.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmbDataServices As System.Windows.Forms.ComboBox
    Friend WithEvents lblDatafeed As System.Windows.Forms.Label
    Friend WithEvents lblUsername As System.Windows.Forms.Label
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents txtUsername As System.Windows.Forms.TextBox
    Friend WithEvents lblMaxSymbols As System.Windows.Forms.Label
    Friend WithEvents fraomniData As System.Windows.Forms.GroupBox
    Friend WithEvents optOmnidataRT As System.Windows.Forms.RadioButton
    Friend WithEvents lblMinutes As System.Windows.Forms.Label
    Friend WithEvents txtMinutes As System.Windows.Forms.TextBox
    Friend WithEvents chkDownloadEOD As System.Windows.Forms.CheckBox
    Friend WithEvents chkOnDemand As System.Windows.Forms.CheckBox
    Friend WithEvents cmbBatchSymbolTypes As System.Windows.Forms.ComboBox
    Friend WithEvents optOmnidataEOD As System.Windows.Forms.RadioButton
    Friend WithEvents cmdOk As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents txtMaxNumSymbols As System.Windows.Forms.TextBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
End Class
