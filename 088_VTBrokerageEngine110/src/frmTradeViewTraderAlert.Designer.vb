<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTradeViewTraderAlert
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTradeViewTraderAlert))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.lblSeconds = New System.Windows.Forms.Label
        Me.numAutoCloseSeconds = New System.Windows.Forms.NumericUpDown
        Me.lstWAVFile = New System.Windows.Forms.ComboBox
        Me.cmdTestWAV = New System.Windows.Forms.Button
        Me.cmdBrowseSoundFile = New System.Windows.Forms.Button
        Me.chkPlaySound = New System.Windows.Forms.CheckBox
        Me.chkDisplayMessage = New System.Windows.Forms.CheckBox
        Me.cmdOk = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.OpenFileDialog = New System.Windows.Forms.OpenFileDialog
        Me.chkAutoClose = New System.Windows.Forms.CheckBox
        Me.GroupBox1.SuspendLayout()
        CType(Me.numAutoCloseSeconds, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.lblSeconds)
        Me.GroupBox1.Controls.Add(Me.numAutoCloseSeconds)
        Me.GroupBox1.Controls.Add(Me.lstWAVFile)
        Me.GroupBox1.Controls.Add(Me.cmdTestWAV)
        Me.GroupBox1.Controls.Add(Me.cmdBrowseSoundFile)
        Me.GroupBox1.Controls.Add(Me.chkPlaySound)
        Me.GroupBox1.Controls.Add(Me.chkAutoClose)
        Me.GroupBox1.Controls.Add(Me.chkDisplayMessage)
        Me.GroupBox1.Location = New System.Drawing.Point(7, 6)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(389, 124)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Alert Settings"
        '
        'lblSeconds
        '
        Me.lblSeconds.AutoSize = True
        Me.lblSeconds.Location = New System.Drawing.Point(241, 51)
        Me.lblSeconds.Name = "lblSeconds"
        Me.lblSeconds.Size = New System.Drawing.Size(47, 13)
        Me.lblSeconds.TabIndex = 13
        Me.lblSeconds.Text = "seconds"
        '
        'numAutoCloseSeconds
        '
        Me.numAutoCloseSeconds.Location = New System.Drawing.Point(189, 49)
        Me.numAutoCloseSeconds.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.numAutoCloseSeconds.Name = "numAutoCloseSeconds"
        Me.numAutoCloseSeconds.Size = New System.Drawing.Size(46, 20)
        Me.numAutoCloseSeconds.TabIndex = 12
        '
        'lstWAVFile
        '
        Me.lstWAVFile.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstWAVFile.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.lstWAVFile.Location = New System.Drawing.Point(129, 85)
        Me.lstWAVFile.Name = "lstWAVFile"
        Me.lstWAVFile.Size = New System.Drawing.Size(193, 21)
        Me.lstWAVFile.TabIndex = 11
        '
        'cmdTestWAV
        '
        Me.cmdTestWAV.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdTestWAV.Image = CType(resources.GetObject("cmdTestWAV.Image"), System.Drawing.Image)
        Me.cmdTestWAV.Location = New System.Drawing.Point(325, 85)
        Me.cmdTestWAV.Name = "cmdTestWAV"
        Me.cmdTestWAV.Size = New System.Drawing.Size(20, 21)
        Me.cmdTestWAV.TabIndex = 10
        '
        'cmdBrowseSoundFile
        '
        Me.cmdBrowseSoundFile.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdBrowseSoundFile.Location = New System.Drawing.Point(346, 85)
        Me.cmdBrowseSoundFile.Name = "cmdBrowseSoundFile"
        Me.cmdBrowseSoundFile.Size = New System.Drawing.Size(25, 21)
        Me.cmdBrowseSoundFile.TabIndex = 2
        Me.cmdBrowseSoundFile.Text = "..."
        Me.cmdBrowseSoundFile.UseVisualStyleBackColor = True
        '
        'chkPlaySound
        '
        Me.chkPlaySound.AutoSize = True
        Me.chkPlaySound.Location = New System.Drawing.Point(23, 88)
        Me.chkPlaySound.Name = "chkPlaySound"
        Me.chkPlaySound.Size = New System.Drawing.Size(80, 17)
        Me.chkPlaySound.TabIndex = 0
        Me.chkPlaySound.Text = "Play Sound"
        Me.chkPlaySound.UseVisualStyleBackColor = True
        '
        'chkDisplayMessage
        '
        Me.chkDisplayMessage.AutoSize = True
        Me.chkDisplayMessage.Location = New System.Drawing.Point(23, 28)
        Me.chkDisplayMessage.Name = "chkDisplayMessage"
        Me.chkDisplayMessage.Size = New System.Drawing.Size(106, 17)
        Me.chkDisplayMessage.TabIndex = 0
        Me.chkDisplayMessage.Text = "Display Message"
        Me.chkDisplayMessage.UseVisualStyleBackColor = True
        '
        'cmdOk
        '
        Me.cmdOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOk.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOk.Location = New System.Drawing.Point(268, 136)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.Size = New System.Drawing.Size(61, 22)
        Me.cmdOk.TabIndex = 1
        Me.cmdOk.Text = "OK"
        Me.cmdOk.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(335, 136)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(61, 22)
        Me.cmdCancel.TabIndex = 1
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'OpenFileDialog
        '
        Me.OpenFileDialog.FileName = "OpenFileDialog"
        '
        'chkAutoClose
        '
        Me.chkAutoClose.AutoSize = True
        Me.chkAutoClose.Location = New System.Drawing.Point(42, 50)
        Me.chkAutoClose.Name = "chkAutoClose"
        Me.chkAutoClose.Size = New System.Drawing.Size(141, 17)
        Me.chkAutoClose.TabIndex = 0
        Me.chkAutoClose.Text = "Close Automatically after"
        Me.chkAutoClose.UseVisualStyleBackColor = True
        '
        'frmTradeViewTraderAlert
        '
        Me.AcceptButton = Me.cmdOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(403, 164)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmTradeViewTraderAlert"
        Me.Text = "TradeView Trader Alert"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.numAutoCloseSeconds, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdBrowseSoundFile As System.Windows.Forms.Button
    Friend WithEvents chkPlaySound As System.Windows.Forms.CheckBox
    Friend WithEvents chkDisplayMessage As System.Windows.Forms.CheckBox
    Friend WithEvents cmdOk As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents OpenFileDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents cmdTestWAV As System.Windows.Forms.Button
    Friend WithEvents lstWAVFile As System.Windows.Forms.ComboBox
    Friend WithEvents lblSeconds As System.Windows.Forms.Label
    Friend WithEvents numAutoCloseSeconds As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkAutoClose As System.Windows.Forms.CheckBox
End Class
